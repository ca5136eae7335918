Option Strict Off
Option Explicit On

Partial Public Class AITheater

    ''' <summary>
    ''' Hexes for which passList, tempPassList or tryPassList reports Exists(x, y, 1) are never
    ''' chosen as the target. stimulateAttack is added to the damage a unit's departure would cause,
    ''' which makes units easier to commit, and is subtracted twice from the final Score.
    ''' forEncircled switches the target rating to bottleneck and reachability and relaxes several
    ''' thresholds. When no hex rates at zero or above, the returned list is empty and Score keeps
    ''' its previous value.
    ''' </summary>
    Public Function SetAttackMove(ByRef passList As PassHexList, ByRef tempPassList As PassHexList, ByRef tryPassList As PassHexList, stimulateAttack As Integer, Optional ByVal forEncircled As Boolean = False) As AIMoveList
        'stimulateAttack is a value given to the estimated power human units can generate through an attack on a spot

        MoveList = New AIMoveList
        Dim AttackRatio As Single
        Dim size1 As Integer
        Dim size2 As Integer
        Dim size3 As Integer
        Dim bestStrength As Integer
        Dim bestX As Integer
        Dim bestY As Integer
        Dim UnitAIid As Integer
        Dim tx As Integer
        Dim ty As Integer
        Dim tx2 As Integer
        Dim ty2 As Integer
        Dim BestLaunchSpot As Coordinate
        Dim BestLoopNr1 As Integer
        Dim BestLoopNr2 As Integer
        Dim BestUnitAIid As Integer
        Dim SelectedUnitAIid As Integer
        Dim ArtRight As Integer
        Dim StartX As Integer
        Dim StartY As Integer
        Dim RdnPowerSum As Integer
        Dim PowerSum As Integer
        Dim AverageLos As Integer
        Dim nr As Integer
        Dim x As Integer
        Dim y As Integer
        Dim n As Integer
        Dim m As Integer
        Dim Concentric As Single
        Dim Concentric2 As Single
        Dim AttackScore As Integer
        Dim tempNr As Integer
        Dim tempNr2 As Integer
        Dim SupportArtUnitCategory As Single
        Dim hex1 As Coordinate
        Dim hex2 As Coordinate
        Dim BasicCounter As Integer
        Dim TotalCounter As Integer
        Dim basicNeighbour As Neighbours
        Dim basicNeighbour2 As Neighbours
        Dim AvailableUnits As Integer
        Dim loopNr1 As Integer
        Dim loopNr2 As Integer
        Dim artList As SimpleList
        Dim supportartList As SimpleList
        Dim artInterceptList As SimpleList
        Dim DefendImportance As Integer
        Dim LowestLengthRoute As Integer
        Dim ConcentricPrognosis As Single
        Dim ConcentricPrognosis2 As Single
        Dim DirectArtPower As Single
        Dim CloseArtPower As Single
        Dim SumUnitPowerUnlimited As Integer
        Dim AttackStrength As Integer
        Dim AttackDirectRangePower As Integer
        Dim AttackStackPts As Integer
        Dim SFAttacks As Integer
        Dim FrontStackAmount As Integer
        Dim olddefendStrength As Integer
        Dim DefendRangePower As Integer
        Dim UnitStackPts As Integer
        Dim ArtLeft As Integer
        Dim SFQty As Integer
        Dim facing As Integer
        Dim attackHex As Coordinate
        Dim GotAttackSpot As Boolean
        Dim dirNr As Integer
        Dim EnemyUnitNr As Integer
        Dim EnemyUnitAIid As Integer
        Dim maxStack As Integer
        Dim GotAttack As Boolean
        Dim GotPreference As Boolean
        Dim GotOrder As Boolean
        Dim DefendedDamage As Integer
        Dim RiverTypeNr As Integer
        Dim BesdefendStrength As Integer
        Dim HexStackPts As Integer
        Dim tempHexStackPts(,) As Integer
        Dim tempHexUnitStackPts(,) As Integer
        Dim tempMove As AIMove
        Dim tempPwr As Integer
        Dim PrognoseStack As Integer
        Dim AttackDefCorrection As Single
        Dim AttackUnitList As UnitList
        Dim SFAIid As Integer
        Dim SFNr As Integer
        Dim SFNr2 As Integer
        Dim neighbourHex As Coordinate
        Dim ArtImprovement As Single
        Dim PowerPtsSum As Integer
        Dim MoveTypeNr As Integer
        Dim LandscapeTypeNr As Integer
        Dim random1 As Random
        Dim seed As Integer
        Dim HeightDifference As Integer
        Dim TransportBonus As Single
        Dim LaunchHeightDifference As Integer
        Dim HeightBonus As Single
        Dim attackSpot As Coordinate
        Dim ApCost As Integer
        Dim tSF As Integer
        Dim LandscapeNr As Integer
        Dim ArtRange As Integer
        Dim ArtRangeCapped As Integer
        Dim SupportArtRange As Integer
        Dim InterceptPower As Integer
        Dim MaxMovementPoints As Integer
        Dim AttackMargin As Single
        Dim AttackMargin2 As Single
        Dim Improvement As Single
        Dim HqCorrection As Single
        Dim moveNr As Integer
        Dim tempFactor As Single
        Dim moveUnitNr As Integer

        ' SupportArtNeeded and SupportArtUnitCategory get these starting values here, but both are
        ' overwritten once a target hex is chosen.
        Dim SupportArtNeeded As Single = 3
        SupportArtUnitCategory = 1.5
        AverageLos = 0
        ' A value of -1 in triedX/triedY means no target was picked in this call; both are set to
        ' the chosen hex only when a target is found.
        triedX = -1
        triedY = -1
        ' This sentinel is above the -9999999 given to excluded hexes. Such a hex can therefore
        ' never become the target, while any real rating, even a negative one, can.
        bestStrength = -999999
        ' Scans the whole matrix inclusive of Width and Height. Matrix indices become map
        ' coordinates through GetRealX(x) and y + Top throughout this method, and map positions
        ' come back through GetMatrixX and Y - Top.
        For x = 0 To Width
            For y = 0 To Height
                ' Only hexes with Owner value 2 are rated; all other hexes keep no rating and
                ' cannot win.
                If Owner.Value(x, y) = 2 Then
                    ' The hex must belong to this front's attack area and, unless forEncircled is
                    ' set, must have a positive TroopsReach value; otherwise it gets -9999999 in
                    ' the Else below.
                    If FrontAreaForAttack.Value(x, y) = front.FrontID And (forEncircled Or TroopsReach.Value(x, y) > 0) Then
                        If forEncircled = False Then
                            ' The base rating is the sum of attack opportunity and attack
                            ' importance for the hex.
                            AttackScore = HexAttackOpportunity(x, y)
                            tempNr = HexAttackImportance(x, y)
                            AttackScore = AttackScore + tempNr

                            ' A terrain with a defence bonus divides the rating by 1 + bonus/100.
                            ' For example, a rating of 300 on terrain with a bonus of 50 becomes
                            ' 300 / 1.5 = 200.
                            If ai.game.Data.LandscapeTypeObj(ai.map.HexObj(GetRealX(x), y + Top).LandscapeType).TempDefenseBonus > 0 Then
                                AttackScore = AttackScore / (1 + (ai.game.Data.LandscapeTypeObj(ai.map.HexObj(GetRealX(x), y + Top).LandscapeType).TempDefenseBonus / 100))
                            End If

                            ' Applies only to hexes with troop strength. Each of the six
                            ' neighbours that has a regime is counted in TotalCounter, and those
                            ' held by the regime whose turn it is are marked in basicNeighbour and
                            ' counted in BasicCounter.
                            If ai.VAR_EMPHASIS_FOR_CONCENTRIC And troopsstrength.Value(x, y) > 0 Then
                                basicNeighbour = New Neighbours
                                BasicCounter = 0
                                TotalCounter = 0
                                For n = 0 To 5
                                    hex1 = ai.TempHexNeighbour(GetRealX(x), y + Top, n)
                                    If hex1.onmap = True Then
                                        If ai.game.Data.MapObj(0).HexObj(hex1.x, hex1.y).Regime <> -1 Then
                                            TotalCounter = TotalCounter + 1
                                        End If
                                        If ai.game.Data.MapObj(0).HexObj(hex1.x, hex1.y).Regime = ai.game.Data.Turn Then
                                            basicNeighbour.data(n) = 1
                                            BasicCounter = BasicCounter + 1
                                        End If
                                    End If
                                Next n
                                ' GetConcentricBonus turns the neighbour pattern into a
                                ' multiplier, which is applied only when the rating is positive
                                ' and the multiplier exceeds 1.
                                Concentric = ai.game.HandyFunctionsObj.GetConcentricBonus(basicNeighbour, False, True)
                                If AttackScore > 0 And Concentric > 1 Then
                                    AttackScore = AttackScore * Concentric
                                End If
                                ' Concentric is reused here as the share of owned neighbours among
                                ' those with a regime. For example, 1 owned out of 5 gives 0.2, so
                                ' the rating is multiplied by 0.3; 0 owned gives 0.15; a share
                                ' above 0.4 leaves the rating unchanged.
                                If TotalCounter > 0 Then
                                    Concentric = BasicCounter / TotalCounter
                                    If Concentric <= 0 Then
                                        AttackScore = AttackScore * 0.15
                                    ElseIf Concentric <= 0.2F Then
                                        AttackScore = AttackScore * 0.3
                                    ElseIf Concentric <= 0.3F Then
                                        AttackScore = AttackScore * 0.52
                                    ElseIf Concentric <= 0.4F Then
                                        AttackScore = AttackScore * 0.75
                                    End If
                                End If
                            End If

                            ' For each neighbour held by another regime, builds the pattern of
                            ' hexes around that neighbour held by the current regime and keeps the
                            ' largest concentric bonus found, starting from 1.
                            If ai.VAR_EMPHASIS_AGAINST_CONCENTRIC And troopsstrength.Value(x, y) > 0 Then
                                Concentric2 = 1
                                For n = 0 To 5
                                    hex1 = ai.TempHexNeighbour(GetRealX(x), y + Top, n)
                                    If hex1.onmap = True AndAlso ai.game.Data.MapObj(0).HexObj(hex1.x, hex1.y).Regime <> ai.game.Data.Turn AndAlso ai.game.Data.MapObj(0).HexObj(hex1.x, hex1.y).Regime <> -1 Then
                                        basicNeighbour2 = New Neighbours
                                        For m = 0 To 5
                                            hex2 = ai.TempHexNeighbour(hex1.x, hex1.y, m)
                                            If hex2.onmap = True AndAlso ai.game.Data.MapObj(0).HexObj(hex2.x, hex2.y).Regime = ai.game.Data.Turn Then
                                                basicNeighbour2.data(m) = 1
                                            End If
                                        Next m
                                        Concentric = ai.game.HandyFunctionsObj.GetConcentricBonus(basicNeighbour2, False, True)

                                        If Concentric > Concentric2 Then
                                            Concentric2 = Concentric
                                        End If
                                    End If
                                Next n
                                ' A bonus above 1 both multiplies the rating and adds (bonus - 1)
                                ' * 100. For example, a rating of 400 with a bonus of 1.5 becomes
                                ' 600 + 50 = 650.
                                If AttackScore > 0 And Concentric2 > 1 Then
                                    AttackScore = CInt(AttackScore * Concentric2) + CInt((Concentric2 - 1) * 100)
                                End If
                            End If

                            ' The three supply-range penalties are checked separately and stack. A
                            ' hex beyond all three thresholds loses 250 + 110 + 40 = 400.
                            If friendlySupplyIdeal.Value(x, y) > ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                AttackScore = AttackScore - 250
                            End If
                            If friendlySupplyIdeal.Value(x, y) > ai.VAR_SUPPLY_50PERCENT_RANGE Then
                                AttackScore = AttackScore - 110
                            End If
                            If friendlySupplyIdeal.Value(x, y) > ai.VAR_SUPPLY_75PERCENT_RANGE Then
                                AttackScore = AttackScore - 40
                            End If
                        Else
                            'hier kommen die encircled Datas im voraus
                            AttackScore = HexAttackOpportunity(x, y)
                            ' In encircled mode, each point of own-front bottleneck value adds 200
                            ' to the attack opportunity.
                            AttackScore = AttackScore + (FriendlyBottleneckIdealOwnFrontOnly.Value(x, y) * 200)
                            ' A battle stack this regime already has on the hex divides the rating
                            ' by its square root. For example, a stack of 4 halves the rating.
                            If map.HexObj(GetRealX(x), y + Top).BattleStack(ai.game.Data.Turn) > 0 Then
                                AttackScore = AttackScore / Math.Sqrt(map.HexObj(GetRealX(x), y + Top).BattleStack(ai.game.Data.Turn))
                            End If
                            ' Counts front units that can reach the hex, either by attacking from
                            ' some direction or by moving onto it. Exit For makes each unit count
                            ' at most once.
                            AvailableUnits = 0
                            For nr = 0 To front.units.counter
                                UnitAIid = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(nr))
                                If UnitAIid > -1 Then
                                    For n = 0 To 5
                                        If ai.game.HandyFunctionsObj.GetLowestAp(UnitAIid, False) >= MoveCostAttack(nr, n).Value(x, y) Then
                                            AvailableUnits = AvailableUnits + 1
                                            Exit For
                                        End If
                                        If ai.game.HandyFunctionsObj.GetLowestAp(UnitAIid, False) >= MoveCostMove(nr).Value(x, y) Then
                                            AvailableUnits = AvailableUnits + 1
                                            Exit For
                                        End If
                                    Next n
                                End If
                            Next nr
                            ' The rating is scaled by half the count of reachable units. For
                            ' example, 3 units give a factor of 1.5; with no unit able to reach,
                            ' the hex is excluded.
                            If AvailableUnits > 0 Then
                                AttackScore = AttackScore * AvailableUnits / 2
                            Else
                                AttackScore = -9999999
                            End If
                        End If
                    Else
                        AttackScore = -9999999
                    End If
                    ' Only hexes with a location or units are checked for relations. A regime that
                    ' is not actually at war makes the hex unusable even if it rated well.
                    If ai.map.HexObj(GetRealX(x), y + Top).Location > -1 Or ai.map.HexObj(GetRealX(x), y + Top).UnitCounter > -1 Then
                        If ai.CustomCalls.TargetRegimeRelationIsActuallyNotWar(ai.game.Data.Turn, ai.map.HexObj(GetRealX(x), y + Top).Regime, False) = True Then
                            AttackScore = -9999999 'don't 'attack' non-hostile units or their stacks
                        End If
                    End If
                    ' Strict > keeps the first hex in scan order (x outer, y inner) when ratings
                    ' tie. Hexes already in any pass list are skipped here, not before rating.
                    If AttackScore > bestStrength AndAlso passList.Exists(x, y, 1) = False AndAlso tempPassList.Exists(x, y, 1) = False AndAlso tryPassList.Exists(x, y, 1) = False Then
                        bestStrength = AttackScore
                        bestX = x
                        bestY = y
                    End If
                End If
            Next y
        Next x

        ' A target is processed only when its rating is at least 0. A best rating below zero
        ' produces no orders.
        If bestStrength > -1 Then
            ' This block runs once, with loopNr1 = 1.
            For loopNr1 = 1 To 1 Step -1
                GotAttackSpot = False
                AttackScore = 0
                ' Counts the neighbours in directions 1 to 6 that lie inside the matrix and share
                ' the target's Owner value. A count of zero means the target is isolated from
                ' same-owner hexes.
                For dirNr = 1 To 6
                    attackHex = ai.game.HandyFunctionsObj.HexNeighbour(bestX, bestY, 0, dirNr)
                    If attackHex.onmap And attackHex.x <= Width And attackHex.y <= Height AndAlso Owner.Value(bestX, bestY) = Owner.Value(attackHex.x, attackHex.y) Then
                        AttackScore = AttackScore + 1
                    End If
                Next dirNr
                ' An isolated target inside the 25 percent enemy supply range is flagged as
                ' GotAttackSpot. That flag later fixes the thresholds, doubles the stack limit and
                ' tightens the readiness gates.
                If AttackScore = 0 AndAlso ai.enemySupplyMatrix.Value(GetRealX(bestX), bestY + Top) < ai.VAR_SUPPLY_25PERCENT_RANGE Then
                    GotAttackSpot = True
                    ' With siege simulation enabled, a sea-adjacent location gets the entrenchment
                    ' of every subformation of every unit on it lowered to the siege maximum. This
                    ' writes directly into the game's subformation data.
                    If ai.VAR_SIEGE_SIMULATION AndAlso ai.game.Data.MapObj(0).HexObj(GetRealX(bestX), bestY + Top).Location > -1 AndAlso ai.game.HandyFunctionsObj.IsHexNextToSea(GetRealX(bestX), bestY + Top, 0) Then
                        For EnemyUnitNr = 0 To ai.game.Data.MapObj(0).HexObj(GetRealX(bestX), bestY + Top).UnitCounter
                            EnemyUnitAIid = ai.game.Data.MapObj(0).HexObj(GetRealX(bestX), bestY + Top).UnitList(EnemyUnitNr)
                            For SFNr = 0 To ai.game.Data.UnitObj(EnemyUnitAIid).SFCount
                                SFAIid = ai.game.Data.UnitObj(EnemyUnitAIid).SFList(SFNr)
                                If ai.game.Data.SFObj(SFAIid).CurrentEntrench > ai.VAR_SIEGE_SIMULATION_MAX_ENTR Then
                                    ai.game.Data.SFObj(SFAIid).CurrentEntrench = ai.VAR_SIEGE_SIMULATION_MAX_ENTR
                                End If
                            Next SFNr
                        Next EnemyUnitNr
                    End If
                End If
                ' A target within reach of enemy supply (below 999) gains 100, which later feeds
                ' into Score.
                If enemySupply.Value(bestX, bestY) < 999 Then
                    bestStrength = bestStrength + 100
                End If

                'set starting attack parameters:
                triedX = bestX
                ' triedX/triedY now hold the chosen target. SupportArtNeeded and
                ' SupportArtUnitCategory restart from 12 and 2.75 before the stance-based
                ' adjustments.
                triedY = bestY
                SupportArtNeeded = 12
                SupportArtUnitCategory = 2.75
                ' Stance 2 starts from 3.75 and shifts by the front's average strength. For
                ' example, 3.0 falls in the > 2.7 band and gives 3.5, while 1.8 falls in the >
                ' 1.75 band and gives 4.75.
                If front.Stance = 2 Then
                    SupportArtUnitCategory = 3.75
                    'decrease artillery support need defense towards center of the front
                    If front.AverageStrength > 4 Then
                        SupportArtUnitCategory = SupportArtUnitCategory - 1
                    ElseIf front.AverageStrength > 3.2 Then
                        SupportArtUnitCategory = SupportArtUnitCategory - 0.5
                    ElseIf front.AverageStrength > 2.7 Then
                        SupportArtUnitCategory = SupportArtUnitCategory - 0.25
                    ElseIf front.AverageStrength > 2.3 Then
                        SupportArtUnitCategory = SupportArtUnitCategory + 0.25
                    ElseIf front.AverageStrength > 2.1 Then
                        SupportArtUnitCategory = SupportArtUnitCategory + 0.5
                    ElseIf front.AverageStrength > 1.9 Then
                        SupportArtUnitCategory = SupportArtUnitCategory + 0.75
                    ElseIf front.AverageStrength > 1.75 Then
                        SupportArtUnitCategory = SupportArtUnitCategory + 1
                    Else
                        SupportArtUnitCategory = SupportArtUnitCategory + 1.25
                    End If
                End If
                ' Stance 3 starts from 3.25 and shifts by average strength. For example, 4.4 falls
                ' in the > 4.2 band and gives 2.65, while 2.2 takes the last branch and gives
                ' 3.85.
                If front.Stance = 3 Then
                    SupportArtUnitCategory = 3.25
                    'decrease artillery support need defense towards center of the front
                    If front.AverageStrength > 4.6 Then
                        SupportArtUnitCategory = SupportArtUnitCategory - 0.8F
                    ElseIf front.AverageStrength > 4.2 Then
                        SupportArtUnitCategory = SupportArtUnitCategory - 0.6F
                    ElseIf front.AverageStrength > 3.8 Then
                        SupportArtUnitCategory = SupportArtUnitCategory - 0.4F
                    ElseIf front.AverageStrength > 3.4 Then
                        SupportArtUnitCategory = SupportArtUnitCategory - 0.2F
                    ElseIf front.AverageStrength > 3 Then
                        SupportArtUnitCategory = SupportArtUnitCategory + 0
                    ElseIf front.AverageStrength > 2.8 Then
                        SupportArtUnitCategory = SupportArtUnitCategory + 0.15F
                    ElseIf front.AverageStrength > 2.6 Then
                        SupportArtUnitCategory = SupportArtUnitCategory + 0.3F
                    ElseIf front.AverageStrength > 2.4 Then
                        SupportArtUnitCategory = SupportArtUnitCategory + 0.45F
                    Else
                        SupportArtUnitCategory = SupportArtUnitCategory + 0.6F
                    End If
                End If
                If loopNr1 = 3 Then
                    SupportArtNeeded = SupportArtNeeded * 3 'generous SupportArtNeeded can make all AI present at a hex nicely aiming; but also slows the process down
                    SupportArtUnitCategory = SupportArtUnitCategory * 2
                ElseIf loopNr1 = 2 Then
                    SupportArtNeeded = SupportArtNeeded * 2
                    SupportArtUnitCategory = SupportArtUnitCategory * 1.66
                End If
                ' Unit count ratios below 1.33 change nothing. From 1.33 upward, only stance 3
                ' raises the stop ratio and lowers the required ratio; for example, a ratio of 2.5
                ' gives SupportArtNeeded 12 * 1.4 = 16.8 and multiplies the category by 0.85.
                If front.UnitCountRatio < 0.33 Then
                ElseIf front.UnitCountRatio < 0.66 Then
                ElseIf front.UnitCountRatio < 1.33 Then
                ElseIf front.UnitCountRatio < 1.6 And front.Stance = 3 Then
                    SupportArtNeeded = SupportArtNeeded * 1.2
                    SupportArtUnitCategory = SupportArtUnitCategory * 0.95
                ElseIf front.UnitCountRatio < 2.1 And front.Stance = 3 Then
                    SupportArtNeeded = SupportArtNeeded * 1.3
                    SupportArtUnitCategory = SupportArtUnitCategory * 0.9
                ElseIf front.UnitCountRatio < 3.2 And front.Stance = 3 Then
                    SupportArtNeeded = SupportArtNeeded * 1.4
                    SupportArtUnitCategory = SupportArtUnitCategory * 0.85
                ElseIf front.UnitCountRatio < 5 And front.Stance = 3 Then
                    SupportArtNeeded = SupportArtNeeded * 1.5
                    SupportArtUnitCategory = SupportArtUnitCategory * 0.8
                ElseIf front.Stance = 3 Then
                    SupportArtNeeded = SupportArtNeeded * 1.75
                    SupportArtUnitCategory = SupportArtUnitCategory * 0.7
                End If

                ' In stance 3 with zone type 1, stronger fronts need a lower ratio; at 4.66 or
                ' more the category is multiplied by 0.66.
                If front.Stance = 3 And ai.VAR_ZONES_TYPE = 1 Then
                    If front.AverageStrength >= 4.66 Then
                        SupportArtUnitCategory = SupportArtUnitCategory * 0.66
                    ElseIf front.AverageStrength >= 4.3 Then
                        SupportArtUnitCategory = SupportArtUnitCategory * 0.75
                    ElseIf front.AverageStrength >= 4.1 Then
                        SupportArtUnitCategory = SupportArtUnitCategory * 0.85
                    End If
                End If

                ' Outside stance 3, a terrain defence bonus above 50 raises the required ratio by
                ' (bonus - 50) / 200 of itself. For example, a bonus of 100 multiplies it by 1.25.
                If front.Stance <> 3 AndAlso ai.game.Data.LandscapeTypeObj(ai.map.HexObj(GetRealX(bestX), bestY + Top).LandscapeType).TempDefenseBonus > 0 Then
                    SupportArtUnitCategory = SupportArtUnitCategory + (SupportArtUnitCategory * (Math.Max(ai.game.Data.LandscapeTypeObj(ai.map.HexObj(GetRealX(bestX), bestY + Top).LandscapeType).TempDefenseBonus - 50, 0) / 200))
                End If
                ' The bottleneck values raise SupportArtNeeded and lower SupportArtUnitCategory,
                ' with the strongest effect in stance 3 with zone type 1 and average strength of
                ' at least 4.2. Large bottleneck values can push the category toward zero or
                ' below, which the floor of 0.5 further down catches.
                If front.Stance = 3 Then
                    If ai.VAR_ZONES_TYPE = 1 And front.AverageStrength >= 4.2 Then
                        'for towers defense : do not allow extremely dense armor mass to be able to punch holes in the line
                        SupportArtNeeded = SupportArtNeeded + (SupportArtNeeded * 0.05 * (FriendlyBottleneckIdealOwnFrontOnly.Value(bestX, bestY) / 30))
                        SupportArtUnitCategory = SupportArtUnitCategory - (SupportArtUnitCategory * 0.4 * (FriendlyBottleneckIdealOwnFrontOnly.Value(bestX, bestY) / 100))
                        SupportArtNeeded = SupportArtNeeded + (SupportArtNeeded * 0.05 * (FriendlyBottleneckIdeal.Value(bestX, bestY) / 30))
                        SupportArtUnitCategory = SupportArtUnitCategory - (SupportArtUnitCategory * 0.3 * (FriendlyBottleneckIdeal.Value(bestX, bestY) / 50))
                    Else
                        'for weaker zones: allow stronger defenders to hit therougly to prevent formation of concentric blobs
                        SupportArtNeeded = SupportArtNeeded + (SupportArtNeeded * 0.05 * (FriendlyBottleneckIdealOwnFrontOnly.Value(bestX, bestY) / 30))
                        SupportArtUnitCategory = SupportArtUnitCategory - (SupportArtUnitCategory * 0.2 * (FriendlyBottleneckIdealOwnFrontOnly.Value(bestX, bestY) / 100))
                        SupportArtNeeded = SupportArtNeeded + (SupportArtNeeded * 0.05 * (FriendlyBottleneckIdeal.Value(bestX, bestY) / 30))
                        SupportArtUnitCategory = SupportArtUnitCategory - (SupportArtUnitCategory * 0.15 * (FriendlyBottleneckIdeal.Value(bestX, bestY) / 50))
                    End If
                Else
                    'for total all-out offensive mode
                    SupportArtNeeded = SupportArtNeeded + (SupportArtNeeded * 0.025 * (FriendlyBottleneckIdealOwnFrontOnly.Value(bestX, bestY) / 30))
                    SupportArtUnitCategory = SupportArtUnitCategory - (SupportArtUnitCategory * 0.1 * (FriendlyBottleneckIdealOwnFrontOnly.Value(bestX, bestY) / 100))
                    SupportArtNeeded = SupportArtNeeded + (SupportArtNeeded * 0.025 * (FriendlyBottleneckIdeal.Value(bestX, bestY) / 30))
                    SupportArtUnitCategory = SupportArtUnitCategory - (SupportArtUnitCategory * 0.075 * (FriendlyBottleneckIdeal.Value(bestX, bestY) / 50))
                End If

                ' A target beyond enemy supply (999 or more) lowers the required ratio: it is
                ' halved for zone type 1 and multiplied by 0.7 otherwise.
                If ai.VAR_ZONES_TYPE = 1 Then
                    If enemySupply.Value(bestX, bestY) >= 999 Then
                        SupportArtUnitCategory = SupportArtUnitCategory * 0.5
                    End If
                ElseIf enemySupply.Value(bestX, bestY) >= 999 Then
                    SupportArtUnitCategory = SupportArtUnitCategory * 0.7
                End If

                ' Encircled mode accepts a quarter of the usual ratio.
                If forEncircled = True Then
                    SupportArtUnitCategory = SupportArtUnitCategory / 4
                End If

                ' The floor of 0.5 holds only at this point; the modifiers applied below can take
                ' the category under it again.
                If SupportArtUnitCategory < 0.5 Then
                    SupportArtUnitCategory = 0.5
                End If

                ' An isolated target discards all adjustments so far and uses the fixed values 1.5
                ' and 16; only the modifiers that follow still apply.
                If GotAttackSpot = True Then
                    SupportArtUnitCategory = 1.5
                    SupportArtNeeded = 16
                End If

                ' VAR_MODIFY_MINIMUM_ATTACK acts as a plain multiplier on the required ratio when
                ' it is positive.
                If ai.VAR_MODIFY_MINIMUM_ATTACK > 0 Then
                    SupportArtUnitCategory = SupportArtUnitCategory * ai.VAR_MODIFY_MINIMUM_ATTACK
                End If
                ' A custom rule, when present, returns a factor for this hex that multiplies the
                ' required ratio.
                If ai.CustomCalls.HasCustumCalls() = True Then
                    SupportArtUnitCategory = SupportArtUnitCategory * ai.CustomCalls.CustomRuleTheater_MinimalAttackModifier(GetRealX(bestX), bestY + Top, SupportArtUnitCategory)
                End If

                ' A strength matrix value other than 100 scales the required ratio as a
                ' percentage. For example, 80 multiplies it by 0.8.
                If ai.VAR_STRENGTH_MOD_IS_ALSO_COMBAT_ADV_MOD = True AndAlso ai.VAR_MATRIX_STRENGTH.Value(GetRealX(bestX), bestY + Top) <> 100 Then
                    SupportArtUnitCategory = (SupportArtUnitCategory * ai.VAR_MATRIX_STRENGTH.Value(GetRealX(bestX), bestY + Top)) / 100
                End If

                'enforce a more generous all-out offensive policy when called for:
                If front.OffensiveZone > 0 Then
                    ' In offensive zones, all-out mode 1 or 2 lowers both thresholds, and mode 2
                    ' lowers them more.
                    If ai.VAR_OFFENSIVE_ZONE_IS_ALL_OUT_MODE = 1 Then
                        SupportArtUnitCategory = SupportArtUnitCategory * 0.85F
                        SupportArtNeeded = SupportArtNeeded * 0.7F
                    ElseIf ai.VAR_OFFENSIVE_ZONE_IS_ALL_OUT_MODE = 2 Then
                        SupportArtUnitCategory = SupportArtUnitCategory * 0.6F
                        SupportArtNeeded = SupportArtNeeded * 0.5F
                    End If
                End If

                ' Keeps the stop ratio at least 2 above the required ratio, so a few attackers are
                ' added even when the stop ratio was cut. For example, a category of 3 and a
                ' needed value of 4 make needed 5.
                If SupportArtNeeded <= SupportArtUnitCategory + 2 Then
                    SupportArtNeeded = SupportArtUnitCategory + 2
                End If

                ' These lists and arrays are fresh for the target. tempHexStackPts(x, y) holds
                ' power already planned to leave a start hex, and tempHexUnitStackPts holds stack
                ' points planned to arrive at a launch hex, so later candidates see earlier
                ' choices.
                AttackUnitList = New UnitList
                artList = New SimpleList
                artInterceptList = New SimpleList
                supportartList = New SimpleList
                olddefendStrength = troopsstrength.Value(bestX, bestY)
                ReDim tempHexStackPts(Width, Height)
                ReDim tempHexUnitStackPts(Width, Height)

                ' Attack and defence accumulators are reset before the defender units on the
                ' target are summed.
                AttackStrength = 0
                CloseArtPower = 0
                olddefendStrength = 0
                DefendRangePower = 0
                UnitStackPts = 0
                SFAttacks = 0
                FrontStackAmount = 0
                SFQty = 0
                SumUnitPowerUnlimited = 0
                AttackDirectRangePower = 0
                DirectArtPower = 0

                'first check if enough power to conquer; then check concentric
                For nr = 0 To ai.map.HexObj(GetRealX(bestX), bestY + Top).UnitCounter
                    UnitAIid = ai.map.HexObj(GetRealX(bestX), bestY + Top).UnitList(nr)
                    AttackScore = ai.game.Data.UnitObj(UnitAIid).TempUnitPowerAbs
                    AttackScore = CInt(AttackScore * 0.1) + CInt(AttackScore * 0.9 * ai.game.Data.UnitObj(UnitAIid).SupplyConsume / 100)
                    AttackScore = CInt(AttackScore * 1.0) + CInt(AttackScore * 1 * ai.game.HandyFunctionsObj.GetAverageXp(UnitAIid) / 60)
                    ' Front type 12 gets no entrenchment bonus. Stance 3 adds power * entrench /
                    ' 85 and other stances add power * entrench / 60, so the same entrenchment
                    ' weighs more outside stance 3.
                    If front.FrontType = 12 Then
                        'mobile combat
                    ElseIf front.Stance = 3 Then
                        AttackScore = AttackScore + CInt(AttackScore * ai.game.HandyFunctionsObj.GetAverageEntrench(UnitAIid) / 85)
                    Else
                        AttackScore = AttackScore + CInt(AttackScore * ai.game.HandyFunctionsObj.GetAverageEntrench(UnitAIid) / 60)
                    End If
                    ' Readiness counts for half. For example, a readiness of 60 multiplies the
                    ' rating by 0.5 + 0.3 = 0.8.
                    AttackScore = (AttackScore * 0.5) + (AttackScore * 0.5 * ai.game.HandyFunctionsObj.GetAverageRdn(UnitAIid) / 100)
                    AttackScore = (AttackScore * 0.1) + (AttackScore * 0.9 * (GetAverageDefensiveMod2(UnitAIid) + 100) / 100)
                    ' Stance 3 with zone type 1 re-weights defence modifier and readiness again.
                    ' Morale below 40 then scales the rating between 0.33 and 0.99 of its value.
                    If front.Stance = 3 And ai.VAR_ZONES_TYPE = 1 Then
                        AttackScore = (AttackScore * 0.22) + (AttackScore * 0.75 * (GetAverageDefensiveMod2(UnitAIid) + 100) / 100)
                        AttackScore = (AttackScore * 0.33) + (AttackScore * 0.66 * ai.game.HandyFunctionsObj.GetAverageRdn(UnitAIid) / 100)
                        tempNr = ai.game.HandyFunctionsObj.GetAverageMor(UnitAIid)
                        If tempNr < 40 Then
                            AttackScore = (AttackScore * 0.33) + (tempNr * AttackScore * 0.66 / 40)
                        End If
                    End If
                    ' Units that are not HQs and have an HQ gain that HQ's combat improvement
                    ' percentage, scaled by their HQ power percentage.
                    If ai.game.Data.UnitObj(UnitAIid).IsHQ = False And ai.game.Data.UnitObj(UnitAIid).HQ > -1 Then
                        AttackScore = AttackScore + CInt(AttackScore * ai.game.HandyFunctionsObj.GetRealHqCombatImprovementPercentage(ai.game.Data.UnitObj(UnitAIid).HQ) / 100 * (ai.game.HandyFunctionsObj.Gethqpow(UnitAIid, False) / 100))
                    End If
                    ' Units with no land subformation contribute no defending strength, although
                    ' their stack points and subformation counts are still added below.
                    If ai.game.HandyFunctionsObj.HasUnitlandSF(UnitAIid) = False Then
                        AttackScore = 0 'air units are not welcome
                    End If
                    olddefendStrength = olddefendStrength + AttackScore
                    ' DefendRangePower holds defender power weighted by the direct range modifier.
                    ' It is later compared with the attackers' equivalent to decide on intercept
                    ' fire.
                    DefendRangePower = DefendRangePower + (AttackScore * GetUnitDirectRangeModifier(UnitAIid, 1))
                    UnitStackPts = UnitStackPts + ai.game.HandyFunctionsObj.GetUnitStackPts(UnitAIid)
                    ' FrontStackAmount totals defender quantities, and SFAttacks totals quantity
                    ' times attacks per type; SFAttacks is used later in the attack/defence
                    ' correction.
                    For tempNr = 0 To ai.game.Data.UnitObj(UnitAIid).SFCount
                        tempNr2 = ai.game.Data.UnitObj(UnitAIid).SFList(tempNr)
                        FrontStackAmount = FrontStackAmount + ai.game.Data.SFObj(tempNr2).Qty
                        SFAttacks = SFAttacks + (ai.game.Data.SFObj(tempNr2).Qty * ai.game.Data.SFTypeObj(ai.game.Data.SFObj(tempNr2).Type).Attacks)
                    Next tempNr
                Next nr

                ' A stack over the regular limit has its strength scaled by limit/stack, and half
                ' of the required ratio is scaled the same way. For example, a limit of 10 and 15
                ' stack points give strength * 2/3 and category * 0.833.
                If UnitStackPts > ai.VAR_HEX_STACK_REGULAR Then
                    olddefendStrength = (olddefendStrength * ai.VAR_HEX_STACK_REGULAR) / UnitStackPts
                    SupportArtUnitCategory = CSng(SupportArtUnitCategory * 0.5) + CSng(SupportArtUnitCategory * 0.5 * ai.VAR_HEX_STACK_REGULAR / UnitStackPts)
                End If

                ' A stance 3 target outside enemy supply lowers the required ratio further, more
                ' so on strong fronts.
                If enemySupply.Value(bestX, bestY) >= 999 And front.Stance = 3 Then
                    If front.AverageStrength >= 4.5 Then
                        SupportArtUnitCategory = SupportArtUnitCategory * 0.5
                    ElseIf front.AverageStrength >= 4.2 Then
                        SupportArtUnitCategory = SupportArtUnitCategory * 0.66
                    Else
                        SupportArtUnitCategory = SupportArtUnitCategory * 0.78
                    End If
                End If
                ' A strength modifier between 1 and 99 scales the required ratio by that
                ' percentage, and the stop ratio by the midpoint to 100, never below half. For
                ' example, 80 gives category * 0.8 and needed * 0.9.
                If front.strengthModifier < 100 AndAlso front.strengthModifier > 0 Then
                    SupportArtUnitCategory = (SupportArtUnitCategory * front.strengthModifier) / 100
                    SupportArtNeeded = Math.Max(SupportArtNeeded / 2, SupportArtNeeded * ((front.strengthModifier + 100) / 2 / 100))
                End If

                ' Attacker stack points start from the stack this regime already has in battle on
                ' the target.
                AttackStackPts = ai.map.HexObj(GetRealX(bestX), bestY + Top).BattleStack(ai.game.Data.Turn)
                BesdefendStrength = AttackStackPts
                ' Each pass adds the single candidate unit and direction with the lowest cost
                ' score, PrognoseStack. The loop ends when no candidate scores below 9999, when
                ' the projected power reaches the stop ratio, or when the stack limit is passed.
                Do
                    GotAttack = False
                    LowestLengthRoute = 99999
                    For nr = 0 To front.units.counter
                        UnitAIid = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(nr))
                        If UnitAIid > -1 AndAlso AttackUnitList.CheckIfPresent(UnitAIid) = False Then
                            For n = 0 To 5
                                ' Excludes units with TempCategory 5 or 2 and units lacking the
                                ' action points to attack from direction n. Protector units are
                                ' also excluded once defender strength is 1 or less, unless the
                                ' target's retreatBackup value is 25.
                                If Not (ai.game.Data.UnitObj(UnitAIid).TempCategory = 5 Or ai.game.Data.UnitObj(UnitAIid).TempCategory = 2) And ai.game.HandyFunctionsObj.GetLowestAp(UnitAIid, False) >= MoveCostAttack(nr, n).Value(bestX, bestY) AndAlso Not (ai.game.Data.UnitObj(UnitAIid).TempProtector And olddefendStrength <= 1 And Not (retreatBackup.Value(bestX, bestY) = 25)) Then

                                    ' The cost starts at 20 plus the attack move cost, and falls
                                    ' by 16 for each unit with the same Historical already chosen.
                                    ' For example, a move cost of 30 with one such unit chosen
                                    ' gives 34.
                                    PrognoseStack = 20 + MoveCostAttack(nr, n).Value(bestX, bestY)
                                    'avoid doubling units with the same historical
                                    PrognoseStack = PrognoseStack - (16 * CountUnitsWithSameHistoricalPresent(ai.game.Data.UnitObj(UnitAIid).Historical, AttackUnitList))
                                    'apply distance factor effect on targeting choices
                                    StartX = GetMatrixX(ai.game.Data.UnitObj(UnitAIid).X)
                                    StartY = ai.game.Data.UnitObj(UnitAIid).Y - Top
                                    ' Units farther from the enemy get a lower cost, divided by
                                    ' their enemy distance when it exceeds 1.
                                    If enemyDistance.Value(StartX, StartY) > 1 Then
                                        PrognoseStack = PrognoseStack / enemyDistance.Value(StartX, StartY)
                                    End If
                                    'emphasis on reduced rdn
                                    PrognoseStack = PrognoseStack / (Math.Max(1, ai.game.HandyFunctionsObj.GetAverageRdn(UnitAIid)) / 100)
                                    ' This division is applied twice, so the cost is divided by
                                    ' readiness squared. For example, readiness 50 makes the cost
                                    ' four times larger; readiness is floored at 1 to avoid
                                    ' dividing by zero.
                                    PrognoseStack = PrognoseStack / (Math.Max(1, ai.game.HandyFunctionsObj.GetAverageRdn(UnitAIid)) / 100)
                                    ' Lower supply consumption raises the cost. For example, 50
                                    ' percent consumption doubles it.
                                    PrognoseStack = PrognoseStack / (ai.game.Data.UnitObj(UnitAIid).SupplyConsume / 100)
                                    PrognoseStack = (PrognoseStack * 0.1) + (PrognoseStack * 0.9 * ((100 + GetAverageOffensiveMod2(UnitAIid)) / 100))

                                    ' Action points left after moving next to the target are
                                    ' clamped to 20..50, and the cost is divided by that value
                                    ' over 50. For example, 20 points left multiply the cost by
                                    ' 2.5, while 50 or more leave it unchanged.
                                    neighbourHex = ai.game.HandyFunctionsObj.HexNeighbour(bestX, bestY, 0, n + 1)
                                    If neighbourHex.onmap And neighbourHex.x <= Width And neighbourHex.y <= Height Then
                                        PrognoseStack = PrognoseStack / (Math.Max(20, Math.Min(50, ai.game.HandyFunctionsObj.GetLowestAp(UnitAIid, False) - MoveCostMove(nr).Value(neighbourHex.x, neighbourHex.y))) / 50)
                                    End If
                                    ' Protector units have their cost cut twentyfold, which makes
                                    ' them far more likely to be picked once they pass the filter
                                    ' above.
                                    If ai.game.Data.UnitObj(UnitAIid).TempProtector Then
                                        PrognoseStack = PrognoseStack / 20
                                    End If

                                    ' ArtImprovement is the power-weighted average of the
                                    ' subformations' attack modifiers against the target
                                    ' landscape, inverted and squared. For example, an average of
                                    ' 1.25 gives 0.64 and lowers the cost, while 0.8 gives about
                                    ' 1.56 and raises it.
                                    ArtImprovement = 0
                                    PowerPtsSum = 0
                                    For SFNr2 = 0 To ai.game.Data.UnitObj(UnitAIid).SFCount
                                        ArtImprovement = ArtImprovement + (ai.game.Data.SFTypeObj(ai.game.Data.SFObj(ai.game.Data.UnitObj(UnitAIid).SFList(SFNr2)).Type).CombatModAtt(ai.game.Data.MapObj(0).HexObj(GetRealX(bestX), bestY + Top).LandscapeType) * ai.game.Data.SFObj(ai.game.Data.UnitObj(UnitAIid).SFList(SFNr2)).Qty * ai.game.Data.SFTypeObj(ai.game.Data.SFObj(ai.game.Data.UnitObj(UnitAIid).SFList(SFNr2)).Type).PowerPts)
                                        PowerPtsSum = PowerPtsSum + (ai.game.Data.SFTypeObj(ai.game.Data.SFObj(ai.game.Data.UnitObj(UnitAIid).SFList(SFNr2)).Type).PowerPts * ai.game.Data.SFObj(ai.game.Data.UnitObj(UnitAIid).SFList(SFNr2)).Qty)
                                    Next SFNr2
                                    ArtImprovement = ArtImprovement / PowerPtsSum
                                    ArtImprovement = 1 / ArtImprovement
                                    ArtImprovement = ArtImprovement ^ 2
                                    PrognoseStack = PrognoseStack * ArtImprovement

                                    ' A unit whose terrain factor does not raise its cost also
                                    ' loses 100 times its offensive modifier from the cost.
                                    If ArtImprovement <= 1 Then
                                        PrognoseStack = PrognoseStack - CInt(100 * UnitOffensiveModifier(UnitAIid))
                                    End If

                                    ' Fills the shared TempUnitList and target/order fields to
                                    ' measure the concentric bonus before and after adding this
                                    ' candidate from direction n. The list is then emptied again,
                                    ' so the shared state does not leak into the next candidate.
                                    ai.game.EditObj.TempUnitList = New UnitList
                                    For tempNr2 = 0 To AttackUnitList.counter
                                        ai.game.EditObj.TempUnitList.add(AttackUnitList.unr(tempNr2), -1, AttackUnitList.data2(tempNr2), -1)
                                    Next tempNr2
                                    ai.game.EditObj.TargetX = GetRealX(bestX)
                                    ai.game.EditObj.TargetY = bestY + Top
                                    ai.game.EditObj.OrderX = GetRealX(bestX)
                                    ai.game.EditObj.OrderY = bestY + Top
                                    ConcentricPrognosis = ai.game.HandyFunctionsObj.GetConcentricBonus2Prognosis(True, True)
                                    ai.game.EditObj.TempUnitList.add(UnitAIid, -1, n, -1)
                                    ConcentricPrognosis2 = ai.game.HandyFunctionsObj.GetConcentricBonus2Prognosis(True, True)
                                    ai.game.EditObj.TempUnitList = New UnitList

                                    ' A better encirclement lowers the cost by (gain * 100, capped
                                    ' at 90) / 50 of itself. For example, a gain of 0.2 takes away
                                    ' 40 percent, and gains above 0.5 can drive the cost negative.
                                    If ConcentricPrognosis2 > ConcentricPrognosis Then
                                        PrognoseStack = PrognoseStack - CInt(PrognoseStack * (Math.Min(90, (ConcentricPrognosis2 - ConcentricPrognosis) * 100) / 50))
                                    End If

                                    ' A top unit on terrain with a move cost of 33 or less for its
                                    ' move type is halved in cost. It is then divided again by 1.5
                                    ' to 3 according to the stimulus band; for example, a stimulus
                                    ' of 150 cuts the cost to a fifth.
                                    If ai.VAR_TOPUNIT_STIMULUS > 0 Then
                                        MoveTypeNr = ai.game.Data.UnitObj(UnitAIid).TempType
                                        If MoveTypeNr > -1 And ai.game.Data.UnitObj(UnitAIid).TempTopUnit Then
                                            MoveTypeNr = ai.game.Data.SFTypeObj(MoveTypeNr).MoveType
                                            LandscapeTypeNr = ai.game.Data.MapObj(0).HexObj(GetRealX(bestX), bestY + Top).LandscapeType
                                            If ai.game.Data.LandscapeTypeObj(LandscapeTypeNr).MoveCost(MoveTypeNr) <= 33 Then
                                                PrognoseStack = PrognoseStack / 2
                                                If ai.VAR_TOPUNIT_STIMULUS >= 200 Then
                                                    PrognoseStack = PrognoseStack / 3
                                                ElseIf ai.VAR_TOPUNIT_STIMULUS >= 150 Then
                                                    PrognoseStack = PrognoseStack / 2.5
                                                ElseIf ai.VAR_TOPUNIT_STIMULUS >= 100 Then
                                                    PrognoseStack = PrognoseStack / 2
                                                ElseIf ai.VAR_TOPUNIT_STIMULUS >= 50 Then
                                                    PrognoseStack = PrognoseStack / 1.5
                                                End If
                                            End If
                                        End If
                                    End If

                                    ' Outside encircled mode and front type 12, these gates set
                                    ' the cost to 99999999, which removes the unit from selection
                                    ' this pass. The seed depends only on game, front and round,
                                    ' so every unit of the front gets the same coin flip in that
                                    ' round.
                                    If Not forEncircled And Not (front.FrontType = 12) Then
                                        ' Against a defender stronger than a third of the unit's
                                        ' power, stance 3 excludes units below 60 or below 80
                                        ' readiness, depending on the coin flip.
                                        If olddefendStrength > CInt(ai.game.Data.UnitObj(UnitAIid).TempUnitPower / 3) Then
                                            seed = ai.game.Data.GameID + front.FrontID + ai.game.Data.Round
                                            random1 = New Random(seed)
                                            If random1.Next(0, 100) < 50 Then
                                                If ai.game.HandyFunctionsObj.GetAverageRdn(UnitAIid) < 60 And front.Stance = 3 Then
                                                    PrognoseStack = 99999999
                                                End If
                                            ElseIf ai.game.HandyFunctionsObj.GetAverageRdn(UnitAIid) < 80 And front.Stance = 3 Then
                                                PrognoseStack = 99999999
                                            End If
                                        ElseIf ai.game.HandyFunctionsObj.GetAverageRdn(UnitAIid) < 40 And front.Stance = 3 AndAlso olddefendStrength > CInt(ai.game.Data.UnitObj(UnitAIid).TempUnitPower / 15) Then
                                            PrognoseStack = 99999999
                                        End If
                                        'units with extreme low mob can not hold down ground and react slow
                                        If ai.game.Data.RuleVar(434) > 0 Then
                                            If GetAverageOffensiveMod2(UnitAIid) < -50 Then
                                                PrognoseStack = 99999999
                                            ElseIf GetAverageOffensiveMod2(UnitAIid) < -25 Then
                                                If olddefendStrength > CInt(ai.game.Data.UnitObj(UnitAIid).TempUnitPower / 12) Then
                                                    PrognoseStack = 99999999
                                                End If
                                            ElseIf GetAverageOffensiveMod2(UnitAIid) < -5 AndAlso olddefendStrength > CInt(ai.game.Data.UnitObj(UnitAIid).TempUnitPower / 6) Then
                                                PrognoseStack = 99999999
                                            End If
                                        End If
                                        ' Stance 2 excludes units below 75 readiness against
                                        ' defenders above a sixth of their power, and an isolated
                                        ' target does the same for units below 80.
                                        If ai.game.HandyFunctionsObj.GetAverageRdn(UnitAIid) < 75 And front.Stance = 2 AndAlso olddefendStrength > CInt(ai.game.Data.UnitObj(UnitAIid).TempUnitPower / 6) Then
                                            PrognoseStack = 99999999
                                        End If
                                        If ai.game.HandyFunctionsObj.GetAverageRdn(UnitAIid) < 80 And GotAttackSpot AndAlso olddefendStrength > CInt(ai.game.Data.UnitObj(UnitAIid).TempUnitPower / 6) Then
                                            PrognoseStack = 99999999
                                        End If
                                    End If

                                    ' This first check uses the cost before the terrain, river,
                                    ' help and height adjustments, which can only be added after
                                    ' the unit is accepted.
                                    If PrognoseStack < LowestLengthRoute Then
                                        GotPreference = False
                                        StartX = GetMatrixX(ai.game.Data.UnitObj(UnitAIid).X)
                                        StartY = ai.game.Data.UnitObj(UnitAIid).Y - Top
                                        SelectedUnitAIid = UnitAIid
                                        ' The launch hex must lie within the map height and the
                                        ' matrix width before it is evaluated.
                                        BestLaunchSpot = MoveFromAttack(nr, n).Value(bestX, bestY)
                                        If BestLaunchSpot.y + Top <= ai.game.Data.MapObj(0).MapHeight And BestLaunchSpot.x <= Width Then
                                            ' A unit already adjacent to an occupied target is
                                            ' accepted without weighing what its departure costs.
                                            ' Otherwise the damage of leaving its current hex
                                            ' decides acceptance.
                                            If ai.game.HandyFunctionsObj.HexFacing(bestX, bestY, 0, StartX, StartY, 0) = -1 Or map.HexObj(GetRealX(bestX), bestY + Top).UnitCounter = -1 Then
                                                ' Departure damage is the defended score of the
                                                ' start hex without this unit, taking into account
                                                ' power already planned to leave it, minus that
                                                ' hex's defend importance, plus stimulateAttack.
                                                DefendedDamage = HexDefendedScore(StartX, StartY, -1, UnitAIid, tempHexStackPts(StartX, StartY), 0, True)
                                                DefendedDamage = DefendedDamage - HexDefendImportance(StartX, StartY)
                                                DefendedDamage = DefendedDamage + stimulateAttack
                                                ' Damage above 300 is compressed. For example, 400
                                                ' becomes 300 + 10 * 3 = 330.
                                                If DefendedDamage > 300 Then
                                                    DefendedDamage = 300 + CInt(Math.Sqrt(DefendedDamage - 300) * 3)
                                                End If
                                                DefendImportance = HexAttackImportance(bestX, bestY)

                                                ' In stance 2, for regimes with a production bonus
                                                ' of at least 100, the target's defend importance is
                                                ' used instead when it is larger.
                                                If front.Stance = 2 And ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus >= 100 Then
                                                    AttackScore = HexDefendImportance(bestX, bestY)
                                                    If AttackScore > DefendImportance Then
                                                        DefendImportance = AttackScore
                                                    End If
                                                End If
                                                ' Stack points at the launch hex include units
                                                ' already there, arrivals planned earlier in this
                                                ' call and the candidate itself.
                                                HexStackPts = ai.game.HandyFunctionsObj.GetHexStackPts(GetRealX(BestLaunchSpot.x), BestLaunchSpot.y + Top, 0) + tempHexUnitStackPts(BestLaunchSpot.x, BestLaunchSpot.y) + ai.game.HandyFunctionsObj.GetUnitStackPts(SelectedUnitAIid)
                                                ' For a front's last unit on a contested start hex
                                                ' of this front, damage is reduced by a third (front
                                                ' type 1) or half of the importance.
                                                If IsLastUnit(UnitAIid, front) And ForceRatio.Value(StartX, StartY) > 0 And ForceRatio.Value(StartX, StartY) < 600 AndAlso FrontArea.Value(StartX, StartY) = front.FrontID Then
                                                    If front.FrontType = 1 Then
                                                        DefendedDamage = DefendedDamage - Math.Abs(CInt(DefendImportance / 3))
                                                    Else
                                                        DefendedDamage = DefendedDamage - Math.Abs(CInt(DefendImportance / 2))
                                                    End If
                                                End If

                                                ' Launch hexes above two thirds of the regular stack
                                                ' limit scale the damage down. For example, with a
                                                ' limit of 15 the cutoff is 9.9, and 14.85 stack
                                                ' points multiply the damage by 0.667.
                                                If HexStackPts > ai.VAR_HEX_STACK_REGULAR * 0.66 Then
                                                    DefendedDamage = DefendedDamage * ((ai.VAR_HEX_STACK_REGULAR * 0.66) / HexStackPts)
                                                End If

                                                ' Acceptance needs damage of at least 150 minus
                                                ' importance when the start hex is next to the
                                                ' enemy, and 100 minus importance otherwise. For
                                                ' example, an importance of 40 next to the enemy
                                                ' needs 110.
                                                If enemyDistance.Value(StartX, StartY) = 1 Then
                                                    If DefendedDamage >= 150 - DefendImportance Then
                                                        GotPreference = True
                                                    End If
                                                ElseIf DefendedDamage >= 100 - DefendImportance Then
                                                    GotPreference = True
                                                End If
                                                If GotPreference = False AndAlso retreatBackup.Value(bestX, bestY) = 25 Then
                                                    'sacrifice backup
                                                    GotPreference = True
                                                End If
                                            Else
                                                GotPreference = True
                                            End If
                                            ' Encircled mode accepts every candidate, but the
                                            ' supply check right after can still reject it.
                                            If forEncircled = True Then
                                                GotPreference = True
                                            End If
                                            ' The supply check applies only when the target is in
                                            ' friendly supply, the launch hex lies beyond the 75
                                            ' percent supply range, and the unit gets less than 60
                                            ' percent of its required supply.
                                            If forEncircled = False AndAlso friendlySupplyIdeal.Value(bestX, bestY) < 999 AndAlso friendlySupplyIdeal.Value(BestLaunchSpot.x, BestLaunchSpot.y) > ai.VAR_SUPPLY_75PERCENT_RANGE AndAlso ai.game.Data.UnitObj(UnitAIid).SupplyIn < (ai.game.Data.UnitObj(UnitAIid).SupplyInReq * 0.6) Then
                                                'do not use a unit to attack out of supply
                                                GotPreference = False
                                            End If
                                            If GotPreference = True Then
                                                ' Top units pay the full terrain defence bonus and
                                                ' river defence bonus of the attack side in cost.
                                                ' Other units pay them only when they have a
                                                ' positive offensive modifier, scaled by that
                                                ' modifier.
                                                If ai.game.Data.UnitObj(UnitAIid).TempTopUnit = True Then
                                                    PrognoseStack = PrognoseStack + CInt(PrognoseStack * (ai.game.Data.LandscapeTypeObj(ai.map.HexObj(GetRealX(bestX), bestY + Top).LandscapeType).TempDefenseBonus / 100))
                                                    If MoveFromAttack(nr, n).Value(bestX, bestY).onmap Then
                                                        facing = ai.game.HandyFunctionsObj.HexFacing(GetRealX(bestX), bestY + Top, 0, GetRealX(MoveFromAttack(nr, n).Value(bestX, bestY).x), MoveFromAttack(nr, n).Value(bestX, bestY).y + Top, 0)
                                                        RiverTypeNr = ai.game.Data.MapObj(0).HexObj(GetRealX(bestX), bestY + Top).RiverType(facing - 1)
                                                        If RiverTypeNr > -1 Then
                                                            PrognoseStack = PrognoseStack + CInt(PrognoseStack * (ai.game.Data.RiverTypeObj(RiverTypeNr).TempDefenseBonus / 100))
                                                        End If
                                                    End If
                                                ElseIf UnitOffensiveModifier(UnitAIid) > 0 Then
                                                    PrognoseStack = PrognoseStack + CInt(PrognoseStack * UnitOffensiveModifier(UnitAIid) * (ai.game.Data.LandscapeTypeObj(ai.map.HexObj(GetRealX(bestX), bestY + Top).LandscapeType).TempDefenseBonus / 100))
                                                    If MoveFromAttack(nr, n).Value(bestX, bestY).onmap Then
                                                        facing = ai.game.HandyFunctionsObj.HexFacing(bestX, bestY, 0, MoveFromAttack(nr, n).Value(bestX, bestY).x, MoveFromAttack(nr, n).Value(bestX, bestY).y, 0)
                                                        RiverTypeNr = ai.game.Data.MapObj(0).HexObj(GetRealX(bestX), bestY + Top).RiverType(facing - 1)
                                                        If RiverTypeNr > -1 Then
                                                            PrognoseStack = PrognoseStack + CInt(PrognoseStack * UnitOffensiveModifier(UnitAIid) * (ai.game.Data.RiverTypeObj(RiverTypeNr).TempDefenseBonus / 100))
                                                        End If
                                                    End If
                                                End If

                                                ' A regime with AIHelpCombat raises each accepted
                                                ' candidate's cost by that percentage.
                                                If ai.game.Data.RegimeObj(ai.game.Data.Turn).AIHelpCombat > 0 Then
                                                    PrognoseStack = PrognoseStack + CInt(PrognoseStack * (ai.game.Data.RegimeObj(ai.game.Data.Turn).AIHelpCombat / 100))
                                                End If

                                                ' Attacking uphill uses rule variable 424 and
                                                ' squares the result; for example, 2 levels at 10
                                                ' give 0.8 squared = 0.64, so the cost becomes about
                                                ' 1.56 times larger. Downhill uses rule variable 425
                                                ' and lowers the cost.
                                                HeightDifference = ai.game.Data.MapObj(0).HexObj(GetRealX(bestX), bestY + Top).HeightLevel - ai.game.Data.MapObj(0).HexObj(GetRealX(MoveFromAttack(nr, n).Value(bestX, bestY).x), MoveFromAttack(nr, n).Value(bestX, bestY).y + Top).HeightLevel
                                                TransportBonus = 1
                                                If HeightDifference > 0 Then
                                                    'attacking up hill
                                                    TransportBonus = 1 - (HeightDifference * ai.game.Data.RuleVar(424) / 100)
                                                    TransportBonus = TransportBonus * TransportBonus
                                                ElseIf HeightDifference < 0 Then
                                                    'attacking down hill
                                                    TransportBonus = 1 + (Math.Abs(HeightDifference) * ai.game.Data.RuleVar(425) / 100)
                                                End If
                                                PrognoseStack = PrognoseStack * (1 / TransportBonus)

                                                ' Keeps the lowest-cost accepted candidate together
                                                ' with its front index and direction, so its
                                                ' matrices can be found again after the scan.
                                                If PrognoseStack < LowestLengthRoute Then
                                                    LowestLengthRoute = PrognoseStack
                                                    BestUnitAIid = UnitAIid
                                                    BestLaunchSpot = MoveFromAttack(nr, n).Value(bestX, bestY)
                                                    BestLoopNr1 = nr
                                                    BestLoopNr2 = n
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            Next n
                        End If
                    Next nr

                    ' The 9999 cutoff rejects both the initial 99999 and the 99999999 gate values.
                    ' The chosen unit is stored with its front index and direction, and its
                    ' subformation quantities are added to SFQty.
                    If LowestLengthRoute < 9999 Then
                        SelectedUnitAIid = BestUnitAIid
                        AttackUnitList.add(SelectedUnitAIid, BestLoopNr1, BestLoopNr2, -1)
                        For tempNr = 0 To ai.game.Data.UnitObj(SelectedUnitAIid).SFCount
                            tempNr2 = ai.game.Data.UnitObj(SelectedUnitAIid).SFList(tempNr)
                            SFQty = SFQty + ai.game.Data.SFObj(tempNr2).Qty
                        Next tempNr
                        StartX = GetMatrixX(ai.game.Data.UnitObj(SelectedUnitAIid).X)
                        StartY = ai.game.Data.UnitObj(SelectedUnitAIid).Y - Top
                        ' When the unit must move to attack, the power leaving its start hex and
                        ' the stack points arriving at its launch hex are recorded. TempX/TempY
                        ' are then set to the launch hex in map coordinates; otherwise they stay
                        ' at the unit's position.
                        If Not (BestLaunchSpot.x = StartX And BestLaunchSpot.y = StartY) Then
                            'remember starting location to avoid combat units to be used to overstack that spot
                            tempHexStackPts(StartX, StartY) = tempHexStackPts(StartX, StartY) + ai.game.Data.UnitObj(SelectedUnitAIid).TempUnitPower
                            tempHexUnitStackPts(BestLaunchSpot.x, BestLaunchSpot.y) = tempHexUnitStackPts(BestLaunchSpot.x, BestLaunchSpot.y) + ai.game.HandyFunctionsObj.GetUnitStackPts(SelectedUnitAIid)
                            ai.game.Data.UnitObj(SelectedUnitAIid).TempX = GetRealX(MoveFromAttack(BestLoopNr1, BestLoopNr2).Value(bestX, bestY).x)
                            ai.game.Data.UnitObj(SelectedUnitAIid).TempY = MoveFromAttack(BestLoopNr1, BestLoopNr2).Value(bestX, bestY).y + Top
                        Else
                            'back on startlocation
                            ai.game.Data.UnitObj(SelectedUnitAIid).TempX = ai.game.Data.UnitObj(SelectedUnitAIid).X
                            ai.game.Data.UnitObj(SelectedUnitAIid).TempY = ai.game.Data.UnitObj(SelectedUnitAIid).Y
                        End If

                        'get final strenght of attacking unit after all assumed deductions
                        tempPwr = ai.game.Data.UnitObj(SelectedUnitAIid).TempUnitPowerAbs
                        ' The unit's projected power starts from its absolute power. A top unit on
                        ' easy terrain gains the stimulus percentage; for example, a stimulus of
                        ' 100 doubles it.
                        If ai.VAR_TOPUNIT_STIMULUS > 0 Then
                            tSF = ai.game.Data.UnitObj(SelectedUnitAIid).TempType
                            If tSF > -1 And ai.game.Data.UnitObj(SelectedUnitAIid).TempTopUnit Then
                                tSF = ai.game.Data.SFTypeObj(tSF).MoveType
                                LandscapeNr = ai.game.Data.MapObj(0).HexObj(GetRealX(bestX), bestY + Top).LandscapeType
                                If ai.game.Data.LandscapeTypeObj(LandscapeNr).MoveCost(tSF) <= 33 Then
                                    tempPwr = tempPwr + CInt(tempPwr * ai.VAR_TOPUNIT_STIMULUS / 100)
                                End If
                            End If
                        End If
                        ' Power is scaled by the combat matrix modifier of this unit against the
                        ' target hex.
                        tempPwr = tempPwr * ai.GetCombatMatrixModifierVersusHex(SelectedUnitAIid, GetRealX(bestX), bestY + Top)

                        If ai.game.Data.UnitObj(SelectedUnitAIid).IsHQ = False And ai.game.Data.UnitObj(SelectedUnitAIid).HQ > -1 Then
                            tempPwr = tempPwr + CInt(tempPwr * ai.game.HandyFunctionsObj.GetRealHqCombatImprovementPercentage(ai.game.Data.UnitObj(SelectedUnitAIid).HQ) / 100 * (ai.game.HandyFunctionsObj.Gethqpow(SelectedUnitAIid, False) / 100))
                        End If
                        ' Experience adds power * xp / 60.
                        tempPwr = (1 * tempPwr) + CInt(tempPwr * (ai.game.HandyFunctionsObj.GetAverageXp(SelectedUnitAIid) / 60)) 'minor factor experience; it helps but not too much
                        ' Readiness is applied twice. For example, readiness 50 gives 0.55 and
                        ' then 0.65, for a total of about 0.36.
                        tempPwr = (tempPwr * 0.1) + (tempPwr * 0.9 * (ai.game.HandyFunctionsObj.GetAverageRdn(SelectedUnitAIid) / 100))
                        tempPwr = (tempPwr * 0.3) + (tempPwr * 0.7 * (ai.game.HandyFunctionsObj.GetAverageRdn(SelectedUnitAIid) / 100))
                        ' The offensive modifier is weighted 90 percent.
                        tempPwr = (tempPwr * 0.1) + (tempPwr * 0.9 * ((100 + GetAverageOffensiveMod2(SelectedUnitAIid)) / 100))
                        ' The height effect uses the same formula as in the cost score, now
                        ' measured from the final launch hex.
                        LaunchHeightDifference = ai.game.Data.MapObj(0).HexObj(GetRealX(bestX), bestY + Top).HeightLevel - ai.game.Data.MapObj(0).HexObj(GetRealX(BestLaunchSpot.x), BestLaunchSpot.y + Top).HeightLevel
                        HeightBonus = 1
                        If LaunchHeightDifference > 0 Then
                            'attacking up hill
                            HeightBonus = 1 - (LaunchHeightDifference * ai.game.Data.RuleVar(424) / 100)
                            HeightBonus = HeightBonus * HeightBonus
                        ElseIf LaunchHeightDifference < 0 Then
                            'attacking down hill
                            HeightBonus = 1 + (Math.Abs(LaunchHeightDifference) * ai.game.Data.RuleVar(425) / 100)
                        End If
                        tempPwr = tempPwr * HeightBonus

                        ' AttackStrength takes the power before the action-point penalty below;
                        ' only SumUnitPowerUnlimited gets the penalised value.
                        AttackStrength = AttackStrength + tempPwr

                        ' Action points left after the attack move, plus the preview cost of the
                        ' attack capped at 80, set a penalty. For example, 10 left plus 25 gives
                        ' 35, which falls in the < 40 band and multiplies power by 0.4; 60 or more
                        ' leaves it unchanged.
                        AttackScore = ai.game.HandyFunctionsObj.GetLowestAp(SelectedUnitAIid, False) - MoveCostAttack(BestLoopNr1, BestLoopNr2).Value(bestX, bestY)
                        attackSpot = MoveFromAttack(BestLoopNr1, BestLoopNr2).Value(bestX, bestY)
                        ApCost = ai.game.HandyFunctionsObj.MoveApCostPreview(SelectedUnitAIid, GetRealX(attackSpot.x), attackSpot.y + Top, GetRealX(attackSpot.x), attackSpot.y + Top, 0, GetRealX(bestX), bestY + Top, 0, True, False, False, False, False, False, False, False, -1, 0, 0, False, 0, -1, False).x
                        If ApCost > 80 Then
                            ApCost = 80
                        End If
                        AttackScore = AttackScore + ApCost
                        If AttackScore < 30 Then
                            tempPwr = tempPwr * 0.2
                        ElseIf AttackScore < 40 Then
                            tempPwr = tempPwr * 0.4
                        ElseIf AttackScore < 50 Then
                            tempPwr = tempPwr * 0.7
                        ElseIf AttackScore < 60 Then
                            tempPwr = tempPwr * 0.9
                        End If
                        ' Both sums gain three quarters of the penalised power times the offensive
                        ' modifier. The ratios divide by defender strength floored at 0.25, so an
                        ' empty target gives large ratios rather than a division by zero.
                        SumUnitPowerUnlimited = SumUnitPowerUnlimited + tempPwr
                        AttackDirectRangePower = AttackDirectRangePower + (tempPwr * GetUnitDirectRangeModifier(SelectedUnitAIid, 1))
                        SumUnitPowerUnlimited = SumUnitPowerUnlimited + CInt((tempPwr * 3 / 4) * UnitOffensiveModifier(SelectedUnitAIid))
                        AttackStrength = AttackStrength + CInt((tempPwr * 3 / 4) * UnitOffensiveModifier(SelectedUnitAIid))
                        DirectArtPower = SumUnitPowerUnlimited / Math.Max(0.25, olddefendStrength)
                        CloseArtPower = AttackStrength / Math.Max(0.25, olddefendStrength)

                        AttackStackPts = AttackStackPts + ai.game.HandyFunctionsObj.GetUnitStackPts(SelectedUnitAIid)
                        GotAttack = True
                    End If

                    ' Re-runs the concentric prognosis for the whole current list and the attack
                    ' stack limit, using the same shared-list setup as the per-candidate check.
                    ai.game.EditObj.TempUnitList = New UnitList
                    For tempNr2 = 0 To AttackUnitList.counter
                        ai.game.EditObj.TempUnitList.add(AttackUnitList.unr(tempNr2), -1, AttackUnitList.data2(tempNr2), -1)
                    Next tempNr2
                    ai.game.EditObj.TargetX = GetRealX(bestX)
                    ai.game.EditObj.TargetY = bestY + Top
                    ai.game.EditObj.OrderX = GetRealX(bestX)
                    ai.game.EditObj.OrderY = bestY + Top
                    ConcentricPrognosis = ai.game.HandyFunctionsObj.GetConcentricBonus2Prognosis(False, True)
                    maxStack = ai.game.HandyFunctionsObj.maxAttackStackPrognosis(True)
                    ' An isolated target doubles the allowed stack, and a strength modifier below
                    ' 100 raises it. For example, 80 divides the limit by 0.8.
                    If GotAttackSpot Then
                        maxStack = maxStack * 2
                    End If
                    If front.strengthModifier < 100 AndAlso front.strengthModifier > 0 Then
                        maxStack = (maxStack * 100) / front.strengthModifier
                    End If
                    ai.game.EditObj.TempUnitList = New UnitList
                    ' Stops adding attackers once the projected direct ratio times the concentric
                    ' bonus reaches the stop ratio. For example, 10 * 1.2 = 12 meets a
                    ' SupportArtNeeded of 12. The unit that reached it stays in the list.
                    If ConcentricPrognosis * DirectArtPower >= SupportArtNeeded Then
                        GotAttack = False
                    End If
                    ' The normal stack limit grows with the square root of the unit count ratio;
                    ' for example, a ratio of 4 allows twice maxStack. All-out modes allow 1.4 or
                    ' 1.15 times, scaled up when the ratio is below 1.
                    If Not forEncircled And front.UnitCountRatio > 0 Then
                        If front.OffensiveZone > 0 And ai.VAR_OFFENSIVE_ZONE_IS_ALL_OUT_MODE > 0 Then
                            If ai.VAR_OFFENSIVE_ZONE_IS_ALL_OUT_MODE = 2 And AttackStackPts > maxStack * 1.4 * Math.Max(1, Math.Sqrt(1 / front.UnitCountRatio)) Then
                                GotAttack = False
                            End If
                            If ai.VAR_OFFENSIVE_ZONE_IS_ALL_OUT_MODE = 1 And AttackStackPts > maxStack * 1.15 * Math.Max(1, Math.Sqrt(1 / front.UnitCountRatio)) Then
                                GotAttack = False
                            End If
                        ElseIf AttackStackPts > maxStack * 1 * Math.Max(1, Math.Sqrt(front.UnitCountRatio / 1)) Then
                            GotAttack = False
                        End If
                    End If
                Loop While GotAttack

                'artillery in range of the target
                If olddefendStrength > 0 Then
                    ' Ranged artillery is gathered only when there is defender strength. The
                    ' default range of 2 is replaced by the unit's maximum art range when Product
                    ' is 6 or more, and units with TempLisItemPercentage below 75 get no range.
                    For nr = 0 To front.artUnits.counter
                        UnitAIid = ai.game.HandyFunctionsObj.GetUnitByAIid(front.artUnits.AIid(nr))
                        ArtRange = 2
                        If ai.game.Data.Product >= 6 And UnitAIid > -1 Then
                            ArtRange = ai.game.HandyFunctionsObj.GetMaxArtRange(UnitAIid, 0)
                        End If
                        If UnitAIid > -1 AndAlso ai.game.Data.UnitObj(UnitAIid).TempLisItemPercentage < 75 Then
                            ArtRange = 0
                        End If
                        ' Only ranges from 1 to 14 are searched, and each artillery unit is listed
                        ' at most once.
                        If UnitAIid > -1 And ArtRange > 0 And ArtRange < 15 AndAlso artList.FindNr(UnitAIid, -1, -1, -1, -1, -1) = -1 Then
                            ArtRangeCapped = ArtRange
                            ' The capped range is used only for the enemy distance test. For
                            ' example, a range of 6 still fires from 6 hexes away but needs an
                            ' enemy distance of at least 4.
                            If ArtRange > 4 Then
                                ArtRangeCapped = 4
                            End If
                            LowestLengthRoute = 9999
                            ' Searches a square of range + 1 around the target for the cheapest
                            ' reachable hex within hex range. The hex must leave at least 10
                            ' action points spare and must not be cheaper to reach than the best
                            ' so far.
                            For x = bestX - (ArtRange + 1) To bestX + (ArtRange + 1)
                                For y = bestY - (ArtRange + 1) To bestY + (ArtRange + 1)
                                    If x >= 0 And y >= 0 And x <= Width And y <= Height AndAlso MoveCostArtMove(nr).Value(x, y) < ai.game.HandyFunctionsObj.GetLowestAp(UnitAIid, False) - 10 AndAlso MoveCostArtMove(nr).Value(x, y) < LowestLengthRoute AndAlso ai.game.HandyFunctionsObj.Distance(bestX, bestY, 0, x, y, 0, 9999) <= ArtRange Then
                                        GotPreference = False
                                        If enemyDistance.Value(x, y) > ArtRangeCapped - 1 Then
                                            GotPreference = True
                                        End If
                                        If GotPreference = True Then
                                            LowestLengthRoute = MoveCostArtMove(nr).Value(x, y)
                                            tx = x
                                            ty = y
                                            SelectedUnitAIid = UnitAIid
                                            BestLaunchSpot = MoveFromArtMove(nr).Value(bestX, bestY)
                                            BestLoopNr1 = nr
                                        End If
                                    End If
                                Next y
                            Next x
                            ' Records the unit with its move cost and chosen firing position in
                            ' Data1/Data2 for the orders below.
                            If LowestLengthRoute < 9999 Then
                                artList.Add(UnitAIid, LowestLengthRoute, tx, ty, 0, 0, 0, True, False)
                            End If
                        End If
                    Next nr
                    artList.Sort()
                    GotPreference = False
                    ' After sorting, artillery is taken in list order, and its power is totalled
                    ' in ArtRight. Once the total passes scaled defender strength, scaled attacker
                    ' power, or the unit count passes the attackers count times sqrt(list size),
                    ' the remaining entries are dropped. The unit that crossed the limit stays.
                    For nr = 0 To artList.Counter
                        UnitAIid = artList.Id(nr)
                        ArtRight = ArtRight + ai.game.Data.UnitObj(UnitAIid).TempUnitPower
                        If ArtRight > (olddefendStrength + 10) * Math.Sqrt(artList.Counter + 1) / 3 Then
                            GotPreference = True
                        End If
                        If ArtRight > SumUnitPowerUnlimited * Math.Sqrt(artList.Counter + 1) / 2 Then
                            GotPreference = True
                        End If
                        If nr > AttackUnitList.counter * Math.Sqrt(artList.Counter + 1) Then
                            GotPreference = True
                        End If
                        If GotPreference = True Then
                            For loopNr2 = artList.Counter To nr + 1 Step -1
                                artList.RemoveNr(loopNr2)
                            Next loopNr2
                            Exit For
                        End If
                    Next nr
                    ' Ranged artillery counts double. For example, 100 attacker power plus 50
                    ' artillery power against 80 defence gives (100 + 100) / 80 = 2.5.
                    If ArtRight > 0 Then
                        DirectArtPower = (SumUnitPowerUnlimited + ArtRight * 2) / Math.Max(0.1, olddefendStrength)
                        CloseArtPower = (AttackStrength + ArtRight * 2) / Math.Max(0.1, olddefendStrength)
                    End If
                End If

                ArtLeft = 0 're-use as inrangecount
                ' Adjacent support artillery is gathered only when there are ground attackers and
                ' a positive ratio. It takes artillery units whose maximum art range is below 1,
                ' which must attack from a hex adjacent to the target.
                If DirectArtPower > 0 And olddefendStrength > 0 And AttackUnitList.counter > -1 Then
                    'adjacent support artillery
                    For nr = 0 To front.artUnits.counter
                        UnitAIid = ai.game.HandyFunctionsObj.GetUnitByAIid(front.artUnits.AIid(nr))
                        SupportArtRange = 2
                        SupportArtRange = ai.game.HandyFunctionsObj.GetMaxArtRange(UnitAIid, 0)
                        If UnitAIid > -1 And SupportArtRange < 1 AndAlso supportartList.FindNr(UnitAIid, -1, -1, -1, -1, -1) = -1 Then
                            LowestLengthRoute = 9999
                            For x = bestX - 1 To bestX + 1
                                For y = bestY - 1 To bestY + 1
                                    If x >= 0 And y >= 0 And x <= Width And y <= Height AndAlso ai.game.HandyFunctionsObj.Distance(bestX, bestY, 0, x, y, 0, 9999) = 1 Then
                                        ' HexFacing returns 1 to 6, so subtracting 1 gives the
                                        ' direction index used by MoveCostArtAttack.
                                        n = ai.game.HandyFunctionsObj.HexFacing(bestX, bestY, 0, x, y, 0) - 1
                                        If MoveCostArtAttack(nr, n).Value(bestX, bestY) <= ai.game.HandyFunctionsObj.GetLowestAp(UnitAIid, False) AndAlso MoveCostArtAttack(nr, n).Value(bestX, bestY) < LowestLengthRoute Then
                                            GotPreference = False
                                            If enemyDistance.Value(x, y) > SupportArtRange - 1 Then
                                                GotPreference = True
                                            End If
                                            If GotPreference = True Then
                                                LowestLengthRoute = MoveCostArtAttack(nr, n).Value(bestX, bestY)
                                                tx2 = x
                                                ty2 = y
                                                SelectedUnitAIid = UnitAIid
                                                BestLaunchSpot = MoveFromArtMove(nr).Value(bestX, bestY)
                                                BestLoopNr1 = nr
                                                BestLoopNr2 = n
                                            End If
                                        End If
                                    End If
                                Next y
                            Next x
                            ' Stores the unit with its front index and direction in Data1/Data2,
                            ' which select its MoveFromArtAttack matrix when the orders are
                            ' written.
                            If LowestLengthRoute < 9999 Then
                                supportartList.Add(UnitAIid, LowestLengthRoute, BestLoopNr1, BestLoopNr2, 0, 0, 0, True, False)
                                ArtLeft = ArtLeft + ai.game.Data.UnitObj(UnitAIid).TempUnitPower
                            End If
                        End If
                    Next nr
                    supportartList.Sort()
                    GotPreference = False
                    For nr = 0 To supportartList.Counter
                        UnitAIid = supportartList.Id(nr)
                        If nr > supportartList.Counter * Math.Sqrt(supportartList.Counter + 1) Then
                            GotPreference = True
                        End If
                        If GotPreference = True Then
                            For loopNr2 = supportartList.Counter To nr + 1 Step -1
                                supportartList.RemoveNr(loopNr2)
                            Next loopNr2
                            Exit For
                        End If
                    Next nr
                    ' Any adjacent support artillery doubles both ratios.
                    If supportartList.Counter > -1 Then
                        DirectArtPower = DirectArtPower * 2
                        CloseArtPower = CloseArtPower * 2
                    End If
                End If

                GotOrder = False
                ' Both ratios are scaled by the concentric prognosis from the last greedy pass.
                DirectArtPower = DirectArtPower * ConcentricPrognosis
                CloseArtPower = CloseArtPower * ConcentricPrognosis
                AttackDefCorrection = 0
                ' When attacker quantity exceeds three times the defenders' attacks, both ratios
                ' gain the square root of that excess, softened above 1.5. For example, 30 against
                ' 5 attacks gives sqrt(2) = 1.41, and 60 gives 1.5 + sqrt(0.5) = 2.21.
                If SFQty > 0 And SFAttacks > 0 AndAlso SFQty > SFAttacks * 3 Then
                    AttackDefCorrection = Math.Sqrt(CSng(SFQty / (SFAttacks * 3)))
                    If AttackDefCorrection > 1.5 Then
                        AttackDefCorrection = 1.5F + CSng(Math.Sqrt(AttackDefCorrection - 1.5F))
                    End If
                    DirectArtPower = DirectArtPower * AttackDefCorrection
                    CloseArtPower = CloseArtPower * AttackDefCorrection
                End If
                ' An encircled attack with a positive stimulus needs only a fifth of the required
                ' ratio.
                If forEncircled And stimulateAttack > 0 Then
                    SupportArtUnitCategory = SupportArtUnitCategory / 5
                End If

                ' When ground attackers fall short but ranged artillery was found, the attacker
                ' and support lists are emptied. Only the ranged artillery is then ordered through
                ' the branch below.
                If DirectArtPower < SupportArtUnitCategory And (AttackUnitList.counter > -1 And artList.Counter > -1) Then
                    AttackUnitList.counter = -1 'just leave them out
                    supportartList.Counter = -1
                End If

                ' When the direct ratio is not enough, the attackers are dropped and front units
                ' with intercept fire are collected instead. Each needs a range from 1 to 14, the
                ' target within that range, a MoveTempLos value of at least 20 and a non-negative
                ' offensive modifier.
                If Not (DirectArtPower > SupportArtUnitCategory) Then
                    AttackUnitList = New UnitList
                    InterceptPower = 0
                    If olddefendStrength > 0 Then
                        For nr = 0 To front.units.counter
                            UnitAIid = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(nr))
                            MaxMovementPoints = directInterceptFire(nr)
                            If UnitAIid > -1 And MaxMovementPoints > 0 And MaxMovementPoints < 15 AndAlso artInterceptList.FindNr(UnitAIid, -1, -1, -1, -1, -1) = -1 Then
                                x = GetMatrixX(ai.game.Data.UnitObj(UnitAIid).X)
                                y = ai.game.Data.UnitObj(UnitAIid).Y - Top
                                If ai.game.HandyFunctionsObj.Distance(bestX, bestY, 0, x, y, 0, 9999) <= MaxMovementPoints AndAlso MoveTempLos(nr).Value(bestX, bestY) >= 20 AndAlso GetAverageOffensiveMod2(UnitAIid) >= 0 Then
                                    artInterceptList.Add(UnitAIid, 0, 0, 0, 0, 0, 0, True, False)
                                    InterceptPower = InterceptPower + ai.game.Data.UnitObj(UnitAIid).TempUnitPower
                                End If
                            End If
                        Next nr
                    End If
                End If

                ' Orders are written when the direct ratio beats the requirement, or when only
                ' ranged artillery is left. AttackRatio keeps the margin for Score.
                If DirectArtPower > SupportArtUnitCategory Or (AttackUnitList.counter = -1 And artList.Counter > -1) Then
                    AttackRatio = DirectArtPower / SupportArtUnitCategory
                    loopNr1 = -1
                    ' For an occupied target, attackers and support artillery not already at their
                    ' launch hex are first moved there, so the attack orders that follow start
                    ' from the right place.
                    If map.HexObj(GetRealX(bestX), bestY + Top).UnitCounter > -1 Then
                        For nr = 0 To AttackUnitList.counter
                            UnitAIid = AttackUnitList.unr(nr)
                            BestLoopNr1 = AttackUnitList.data(nr)
                            BestLoopNr2 = AttackUnitList.data2(nr)
                            If Not (ai.game.Data.UnitObj(UnitAIid).X = GetRealX(MoveFromAttack(BestLoopNr1, BestLoopNr2).Value(bestX, bestY).x) And ai.game.Data.UnitObj(UnitAIid).Y = MoveFromAttack(BestLoopNr1, BestLoopNr2).Value(bestX, bestY).y + Top) Then
                                tempMove = New AIMove
                                tempMove.UnitAIid = ai.game.Data.UnitObj(UnitAIid).AIid
                                tempMove.MoveTo.x = GetRealX(MoveFromAttack(BestLoopNr1, BestLoopNr2).Value(bestX, bestY).x)
                                tempMove.MoveTo.y = MoveFromAttack(BestLoopNr1, BestLoopNr2).Value(bestX, bestY).y + Top
                                tempMove.MoveTo.onmap = True
                                MoveList.AddMove(tempMove)
                            End If
                        Next nr
                        'now force movement of art
                        For nr = 0 To supportartList.Counter
                            UnitAIid = supportartList.Id(nr)
                            BestLoopNr1 = supportartList.Data1(nr)
                            BestLoopNr2 = supportartList.Data2(nr)
                            If Not (ai.game.Data.UnitObj(UnitAIid).X = GetRealX(MoveFromArtAttack(BestLoopNr1, BestLoopNr2).Value(bestX, bestY).x) And ai.game.Data.UnitObj(UnitAIid).Y = MoveFromArtAttack(BestLoopNr1, BestLoopNr2).Value(bestX, bestY).y + Top) Then
                                tempMove = New AIMove
                                tempMove.UnitAIid = ai.game.Data.UnitObj(UnitAIid).AIid
                                tempMove.MoveTo.x = GetRealX(MoveFromArtAttack(BestLoopNr1, BestLoopNr2).Value(bestX, bestY).x)
                                tempMove.MoveTo.y = MoveFromArtAttack(BestLoopNr1, BestLoopNr2).Value(bestX, bestY).y + Top
                                tempMove.MoveTo.onmap = True
                                MoveList.AddMove(tempMove)
                            End If
                        Next nr
                    End If

                    'now add attackers
                    For nr = 0 To AttackUnitList.counter
                        ' An empty target is simply moved into. An occupied one gets an AttackOn
                        ' order, with isMode 4 in stance 3 when the margin times average strength
                        ' exceeds 5; for example, a ratio of 3 against 2 at strength 5.5 gives
                        ' 5.5.
                        If map.HexObj(GetRealX(bestX), bestY + Top).UnitCounter = -1 Then
                            UnitAIid = AttackUnitList.unr(nr)
                            tempMove = New AIMove
                            tempMove.UnitAIid = ai.game.Data.UnitObj(UnitAIid).AIid
                            tempMove.MoveTo.x = GetRealX(bestX)
                            tempMove.MoveTo.y = bestY + Top
                            tempMove.MoveTo.onmap = True
                            MoveList.AddMove(tempMove)
                        Else
                            UnitAIid = AttackUnitList.unr(nr)
                            GotOrder = True
                            tempMove = New AIMove
                            tempMove.UnitAIid = ai.game.Data.UnitObj(UnitAIid).AIid
                            tempMove.AttackOn.x = GetRealX(bestX)
                            tempMove.AttackOn.y = bestY + Top
                            tempMove.AttackOn.onmap = True
                            AttackMargin = (DirectArtPower - SupportArtUnitCategory) * front.AverageStrength
                            If AttackMargin > 5 And front.Stance = 3 Then
                                tempMove.isMode = 4
                            End If
                            MoveList.AddMove(tempMove)
                        End If
                    Next nr
                    ' Support artillery is ordered the same way as the attackers: it moves onto an
                    ' empty target or attacks an occupied one, with the same isMode 4 rule.
                    For nr = 0 To supportartList.Counter
                        If map.HexObj(GetRealX(bestX), bestY + Top).UnitCounter = -1 Then
                            UnitAIid = supportartList.Id(nr)
                            tempMove = New AIMove
                            tempMove.UnitAIid = ai.game.Data.UnitObj(UnitAIid).AIid
                            tempMove.MoveTo.x = GetRealX(bestX)
                            tempMove.MoveTo.y = bestY + Top
                            tempMove.MoveTo.onmap = True
                            MoveList.AddMove(tempMove)
                        Else
                            UnitAIid = supportartList.Id(nr)
                            GotOrder = True
                            tempMove = New AIMove
                            tempMove.UnitAIid = ai.game.Data.UnitObj(UnitAIid).AIid
                            tempMove.AttackOn.x = GetRealX(bestX)
                            tempMove.AttackOn.y = bestY + Top
                            tempMove.AttackOn.onmap = True
                            AttackMargin2 = (DirectArtPower - SupportArtUnitCategory) * front.AverageStrength
                            If AttackMargin2 > 5 And front.Stance = 3 Then
                                tempMove.isMode = 4
                            End If
                            MoveList.AddMove(tempMove)
                        End If
                    Next nr
                ElseIf CloseArtPower > SupportArtUnitCategory And AttackUnitList.counter > -1 Then
                    AttackRatio = CloseArtPower / SupportArtUnitCategory
                    loopNr1 = -1
                    If map.HexObj(GetRealX(bestX), bestY + Top).UnitCounter > -1 Then
                        For nr = 0 To AttackUnitList.counter
                            UnitAIid = AttackUnitList.unr(nr)
                            BestLoopNr1 = AttackUnitList.data(nr)
                            BestLoopNr2 = AttackUnitList.data2(nr)
                            If Not (ai.game.Data.UnitObj(UnitAIid).X = GetRealX(MoveFromAttack(BestLoopNr1, BestLoopNr2).Value(bestX, bestY).x) And ai.game.Data.UnitObj(UnitAIid).Y = MoveFromAttack(BestLoopNr1, BestLoopNr2).Value(bestX, bestY).y + Top) Then
                                tempMove = New AIMove
                                tempMove.UnitAIid = ai.game.Data.UnitObj(UnitAIid).AIid
                                tempMove.MoveTo.x = GetRealX(MoveFromAttack(BestLoopNr1, BestLoopNr2).Value(bestX, bestY).x)
                                tempMove.MoveTo.y = MoveFromAttack(BestLoopNr1, BestLoopNr2).Value(bestX, bestY).y + Top
                                tempMove.MoveTo.onmap = True
                                MoveList.AddMove(tempMove)
                            End If
                        Next nr
                    End If
                End If

                ' Each listed ranged artillery unit first moves to its recorded firing position if
                ' it is not already there, then always gets an attack order on the target. Both
                ' orders are flagged IsArt and mark the list as containing artillery.
                If DirectArtPower > SupportArtUnitCategory Or (AttackUnitList.counter = -1 And artList.Counter > -1) Then
                    For nr = 0 To artList.Counter
                        UnitAIid = artList.Id(nr)
                        x = artList.Data1(nr)
                        y = artList.Data2(nr)
                        If Not (ai.game.Data.UnitObj(UnitAIid).X = GetRealX(x) And ai.game.Data.UnitObj(UnitAIid).Y = y + Top) Then
                            tempMove = New AIMove
                            tempMove.UnitAIid = ai.game.Data.UnitObj(UnitAIid).AIid
                            tempMove.IsArt = True
                            tempMove.MoveTo.x = GetRealX(x)
                            tempMove.MoveTo.y = y + Top
                            tempMove.MoveTo.onmap = True
                            MoveList.ArtPresent = True
                            MoveList.AddMove(tempMove)
                        End If
                        tempMove = New AIMove
                        tempMove.UnitAIid = ai.game.Data.UnitObj(UnitAIid).AIid
                        tempMove.IsArt = True
                        tempMove.AttackOn.x = GetRealX(bestX)
                        tempMove.AttackOn.y = bestY + Top
                        tempMove.AttackOn.onmap = True
                        MoveList.ArtPresent = True
                        MoveList.AddMove(tempMove)
                    Next nr
                End If

                ' Intercept fire is ordered when the direct ratio fell short, or when it is the
                ' only source of fire left.
                If DirectArtPower < SupportArtUnitCategory Or (AttackUnitList.counter = -1 And artList.Counter = -1 And artInterceptList.Counter > -1) Then
                    AverageLos = 0
                    AttackScore = 0
                    tempNr = 0
                    If artInterceptList.Counter > -1 Then
                        ' The range-power improvement needed for intercept fire falls as front
                        ' average strength rises and is 0.33 higher outside stance 3. For example,
                        ' strength 2.8 in stance 3 needs 1.0, so 120 against 100 range power (1.2)
                        ' qualifies.
                        HqCorrection = 1
                        If front.AverageStrength <= 2 Then
                            HqCorrection = 2
                        ElseIf front.AverageStrength <= 2.3 Then
                            HqCorrection = 1.5
                        ElseIf front.AverageStrength <= 2.6 Then
                            HqCorrection = 1.25
                        ElseIf front.AverageStrength <= 3 Then
                            HqCorrection = 1
                        ElseIf front.AverageStrength <= 3.5 Then
                            HqCorrection = 0.8
                        ElseIf front.AverageStrength <= 4 Then
                            HqCorrection = 0.6
                        Else
                            HqCorrection = 0.4
                        End If
                        If front.Stance <> 3 Then
                            HqCorrection = HqCorrection + 0.33F
                        End If
                        Improvement = AttackDirectRangePower / Math.Max(1, DefendRangePower)
                        If Improvement >= HqCorrection Then
                            For nr = 0 To artInterceptList.Counter
                                UnitAIid = artInterceptList.Id(nr)
                                x = artInterceptList.Data1(nr)
                                y = artInterceptList.Data2(nr)
                                ' Intercept orders are flagged both IsArt and IsTransportAir.
                                ' Data1/Data2 were stored as 0 for these units and are not used by
                                ' the order.
                                tempMove = New AIMove
                                tempMove.UnitAIid = ai.game.Data.UnitObj(UnitAIid).AIid
                                tempMove.IsArt = True
                                tempMove.IsTransportAir = True
                                tempMove.AttackOn.x = GetRealX(bestX)
                                tempMove.AttackOn.y = bestY + Top
                                tempMove.AttackOn.onmap = True
                                MoveList.ArtPresent = True
                                MoveList.AddMove(tempMove)
                                ' Finds the unit's front index so its MoveTempLos value at the
                                ' target can be added to the sum that gives AverageLos.
                                tempNr2 = -1
                                For loopNr2 = 0 To front.units.counter
                                    If front.units.unr(loopNr2) = UnitAIid Then
                                        tempNr2 = loopNr2
                                        Exit For
                                    End If
                                Next loopNr2
                                AttackScore = AttackScore + MoveTempLos(tempNr2).Value(bestX, bestY)
                                tempNr = tempNr + 1
                            Next nr
                        End If
                    End If

                    If tempNr > 0 Then
                        AverageLos = AttackScore / tempNr
                    End If
                End If
                ' Records the three list sizes; the final Score uses them to tell art-only and
                ' intercept-only attacks apart.
                size1 = artList.Counter
                size2 = AttackUnitList.counter
                size3 = artInterceptList.Counter
            Next loopNr1
        End If
        'set final score to pass back
        If MoveList.Counter > -1 Then
            ' Score starts from two thirds of the target rating minus twice the stimulus. For
            ' example, 600 with a stimulus of 50 gives 400 - 100 = 300.
            Score = CInt(bestStrength / 1.5) - (stimulateAttack * 2)
            ' Moving into an empty hex and acting in stance 2 each divide Score by 1.5.
            If ai.map.HexObj(GetRealX(bestX), bestY + Top).UnitCounter = -1 Then
                Score = Score / 1.5
            End If
            If front.Stance = 2 Then
                Score = Score / 1.5
            End If
            ' A lower unit count ratio raises Score. For example, below 0.33 gives * 1.66, and 4.5
            ' or more gives * 0.7.
            If front.UnitCountRatio < 0.33 Then
                Score = Score * 1.66
            ElseIf front.UnitCountRatio < 0.66 Then
                Score = Score * 1.44
            ElseIf front.UnitCountRatio < 0.85 Then
                Score = Score * 1.25
            ElseIf front.UnitCountRatio < 1.5 Then
                Score = Score * 1.15
            ElseIf front.UnitCountRatio < 2.1 Then
                Score = Score * 1
            ElseIf front.UnitCountRatio < 3.5 Then
                Score = Score * 0.9
            ElseIf front.UnitCountRatio < 4.5 Then
                Score = Score * 0.8
            Else
                Score = Score * 0.7
            End If
            ' AttackRatio stays 0 when only intercept orders were issued, and then this scaling is
            ' skipped. Otherwise the bands run from * 0.4 below 1.1 up to * 1.3 at 3.5 or more.
            If AttackRatio > 0 Then
                If AttackRatio < 1.1 Then
                    Score = Score * 0.4
                ElseIf AttackRatio < 1.2 Then
                    Score = Score * 0.5
                ElseIf AttackRatio < 1.3 Then
                    Score = Score * 0.6
                ElseIf AttackRatio < 1.4 Then
                    Score = Score * 0.7
                ElseIf AttackRatio < 1.6 Then
                    Score = Score * 0.8
                ElseIf AttackRatio < 2 Then
                    Score = Score * 0.9
                ElseIf AttackRatio < 2.5 Then
                    Score = Score * 1
                ElseIf AttackRatio < 3 Then
                    Score = Score * 1.1
                ElseIf AttackRatio < 3.5 Then
                    Score = Score * 1.2
                Else
                    Score = Score * 1.3
                End If
            End If
            ' Computes the power-weighted average readiness of every unit in the move list.
            ' Duplicate entries for the same unit, such as a move followed by an attack, count
            ' again.
            For moveNr = 0 To MoveList.Counter
                moveUnitNr = MoveList.Move(moveNr).UnitAIid
                If moveUnitNr > -1 Then
                    moveUnitNr = ai.game.HandyFunctionsObj.GetUnitByAIid(moveUnitNr)
                    If moveUnitNr > -1 Then
                        RdnPowerSum = RdnPowerSum + (ai.game.HandyFunctionsObj.GetAverageRdn(moveUnitNr) * ai.game.Data.UnitObj(moveUnitNr).TempUnitPowerAbs)
                        PowerSum = PowerSum + ai.game.Data.UnitObj(moveUnitNr).TempUnitPowerAbs
                    End If
                End If
            Next moveNr
            ' Readiness is applied twice. For example, an average of 80 gives * 0.8 and then 0.33
            ' + 0.528, for about 0.69 overall.
            If PowerSum > 0 Then
                tempFactor = RdnPowerSum / PowerSum / 100
                Score = Score * tempFactor
                Score = CInt(Score * 0.33) + CInt(Score * 0.66 * tempFactor)
            End If

            ' Stance 3 doubles Score and adds 50 before the common division by 2.5.
            If front.Stance = 3 Then
                Score = (Score * 2) + 50
            End If

            Score = Score / 2.5

            ' Art-only attacks are reduced. Intercept-only attacks are scaled by average line of
            ' sight over 100; for example, an AverageLos of 50 in stance 2 gives 1.22 * 0.5 =
            ' 0.61.
            If front.Stance = 3 Then
                If size2 < 0 And size1 > -1 And size3 < 0 Then
                    Score = Score * 0.66
                ElseIf size2 < 0 And size3 > -1 Then
                    Score = Score * 0.66 * AverageLos / 100
                End If
            ElseIf front.Stance = 2 Then
                If size2 < 0 And size1 > -1 And size3 < 0 Then
                    Score = Score * 0.85
                ElseIf size2 < 0 And size3 > -1 Then
                    Score = Score * 1.22 * AverageLos / 100
                End If
            End If
            ' In stance 3 with zone type 1, a front with at least five times the enemy units in
            ' its area raises Score by the square root of that ratio. For example, 30 units
            ' against 5 gives 6, so Score is multiplied by about 2.45; a strength modifier of 80
            ' raises the ratio to 7.5.
            If front.Stance = 3 And ai.VAR_ZONES_TYPE = 1 Then
                If FrontAreaForAttack.Value(bestX, bestY) = front.FrontID And enemyUnitsInFrontArea > 0 Then
                    tempFactor = (front.units.counter + 1) / enemyUnitsInFrontArea
                    If front.strengthModifier < 100 AndAlso front.strengthModifier > 0 Then
                        'more units are needed to be able to afford this attack
                        tempFactor = tempFactor * 100 / front.strengthModifier
                    End If

                    If tempFactor >= 5 Then
                        Score = Score * Math.Sqrt(tempFactor)
                    End If
                End If
                'force more aggressive behaviour for the defender towers defense
                If front.AverageStrength >= 4.66 Then
                    ' Multiplies Score by 1.6 at average strength 4.66 or more, 1.4 at 4.3 or
                    ' more, and 1.2 at 4.1 or more.
                    Score = Score * 1.6
                ElseIf front.AverageStrength >= 4.3 Then
                    Score = Score * 1.4
                ElseIf front.AverageStrength >= 4.1 Then
                    Score = Score * 1.2
                End If
            End If
        End If
        ' The same list is stored in the MoveList field; Score was updated only if the list holds
        ' at least one move.
        Return MoveList
    End Function

End Class
