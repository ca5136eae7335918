' Computes theater-local supply distance matrices and estimates which friendly hexes the enemy
' could overrun. Local matrices are indexed 0..Width by 0..Height, and global map and matrix
' values are read at GetRealX(x), Top + y. Setsupplymatrix seeds a local matrix from the global
' friendly or enemy supply matrix, chosen by owner, and then expands it across tOwner.
' SetsupplymatrixIdeal seeds from the global friendly matrix and expands with the ideal-route
' routine, which also takes enemy supply and troops. GetEnemyMove first sums the enemy strength
' that can reach each owner-1 hex, then compares that sum with a terrain-adjusted defence and
' flips beaten hexes to owner 2 in tOwner and tTroops.
Imports VB = Microsoft.VisualBasic
Imports System.Math

Partial Public Class AITheater


    ''' <summary>
    ''' Fills tSupply with local supply costs for USEOWNER, using 9999 as "not reached". Owner 1
    ''' reads the friendly global matrices and any other owner reads the enemy ones. Seeds are the
    ''' highest-VP source hex, owned border hexes whose global route arrives from outside the
    ''' theater, and, for front type 11 and owner 1, the highest-VP owned hex.
    ''' ExpandAsSimplifiedSupplyRouteMatrix then spreads costs from those seeds over tOwner.
    ''' onlyForFrontID -1 means the whole theater; any other value limits seeding to that front and
    ''' walls off other fronts during expansion.
    ''' </summary>
    Public Sub Setsupplymatrix(ByRef tSupply As AIMatrix, ByRef tOwner As AIMatrix, ByVal USEOWNER As Integer, Optional ByVal enterEnemy As Boolean = False, Optional ByVal riverExtraAP As Integer = 0, Optional ByVal onlyForFrontID As Integer = -1)
        Dim x As Integer
        Dim y As Integer

        'set default supply matrix
        tSupply.SetAllValuesTo(9999)

        'set all source as 0.  Special : we first find the source with highest VP.  For defense front, supply source
        'with highest VP will be the center.  everything else will be braided to that source
        Dim maxSourceVP As Integer = -999
        ' Stays -1 unless some owned hex has global supply 0, so it is only used behind the
        ' foundBestSource check.
        Dim bestVPsourceX As Integer = -1
        Dim bestVPsourceY As Integer = -1
        Dim foundBestSource As Boolean = False
        ' Starts at 0, so only a hex with VP above 0 can become the city seed.
        Dim highestCityVP As Integer = 0
        Dim bestCityX As Integer = -1
        Dim bestCityY As Integer = -1
        ' The first pass looks for seeds inside the chosen front. Because the comparison is strict
        ' and the scan runs x, then y, the first hex found wins a tie in VP. maxSourceVP starts at
        ' -999, so a global source with VP 0 still qualifies.
        For x = 0 To Me.Width Step 1
            For y = 0 To Me.Height Step 1
                If Me.FrontArea.Value(x, y) = onlyForFrontID Or onlyForFrontID = -1 Then
                    If tOwner.Value(x, y) = USEOWNER Then
                        If USEOWNER = 1 Then
                            ' A global value of 0 marks the hex as a supply source in the owner's
                            ' global matrix. Only such hexes compete for the best-source seed.
                            If Me.ai.friendlySupplyMatrix.Value(GetRealX(x), Me.Top + y) = 0 And maxSourceVP < ai.map.HexObj(GetRealX(x), y + Me.Top).VP Then
                                bestVPsourceX = x
                                bestVPsourceY = y
                                foundBestSource = True
                                maxSourceVP = ai.map.HexObj(GetRealX(x), y + Me.Top).VP
                            End If
                        Else
                            If Me.ai.enemySupplyMatrix.Value(GetRealX(x), Me.Top + y) = 0 And maxSourceVP < ai.map.HexObj(GetRealX(x), y + Me.Top).VP Then
                                bestVPsourceX = x
                                bestVPsourceY = y
                                foundBestSource = True
                                maxSourceVP = ai.map.HexObj(GetRealX(x), y + Me.Top).VP
                            End If
                        End If
                        ' For front type 11, every owned hex competes on VP, whether or not it is
                        ' a source. This is independent of the source search above.
                        If front.FrontType = 11 Then
                            If ai.map.HexObj(GetRealX(x), y + Me.Top).VP > highestCityVP Then
                                highestCityVP = ai.map.HexObj(GetRealX(x), y + Me.Top).VP
                                bestCityX = x
                                bestCityY = y
                            End If
                        End If
                    End If
                End If
            Next y
        Next x

        tSupply.SetAllValuesTo(9999)

        ' The city seed applies only to owner 1. A later border pass may overwrite it if the city
        ' lies on the theater edge.
        If bestCityX > -1 And USEOWNER = 1 Then
            tSupply.Value(bestCityX, bestCityY) = 0
        End If

        'then we use the global supply matrix
        Dim foundSource As Boolean = False
        ' Holds the global came-from hex of a border hex. Its x is global and is mapped back with
        ' GetMatrixX, while its y is shifted by Top.
        Dim PrevPos As Coordinate
        ' Border hexes (x or y at 0 or at its maximum) of the chosen front copy their global
        ' supply cost. For owner 1, a border hex keeps its cost only when its global predecessor
        ' lies outside the local rectangle. Routes that come from inside are rebuilt by the local
        ' expansion under local ownership.
        For x = 0 To Me.Width Step 1
            For y = 0 To Me.Height Step 1
                If (x = 0 Or y = 0 Or x = Me.Width Or y = Me.Height) Then
                    If (Me.FrontArea.Value(x, y) = onlyForFrontID Or onlyForFrontID = -1) Then
                        If tOwner.Value(x, y) = USEOWNER Then
                            ' Set for any owned border hex, even one whose copied value is 9999.
                            ' The fallback below therefore runs only when the front has no owned
                            ' border hex at all.
                            foundSource = True
                            If USEOWNER = 1 Then
                                tSupply.Value(x, y) = Me.ai.friendlySupplyMatrix.Value(GetRealX(x), Me.Top + y)
                                PrevPos = Me.ai.friendlySupplyMatrixCameFrom.Value(GetRealX(x), Me.Top + y)
                                If PrevPos.onmap And tSupply.Value(x, y) < 9999 Then
                                    If Me.GetMatrixX(PrevPos.x) >= 0 And PrevPos.y - Me.Top >= 0 And Me.GetMatrixX(PrevPos.x) <= Me.Width And PrevPos.y - Me.Top <= Me.Height Then
                                        'this hex supply itself may be ok but the way to it from PrevPos may not OK, for example PrevPos may have enemy
                                        'occupied when we go back.
                                        tSupply.Value(x, y) = 9999
                                    End If
                                End If
                            Else
                                ' The enemy branch copies the cost without the came-from test
                                ' here. That test is applied to both owners in the pass further
                                ' down.
                                tSupply.Value(x, y) = Me.ai.enemySupplyMatrix.Value(GetRealX(x), Me.Top + y)
                            End If
                        End If
                    End If
                End If
            Next y
        Next x

        ' Fallback: when the front filter left no owned border hex, the same seeding runs over
        ' every owned border hex of the theater, ignoring FrontArea.
        If onlyForFrontID > -1 And foundSource = False Then
            For x = 0 To Me.Width Step 1
                For y = 0 To Me.Height Step 1
                    If (x = 0 Or y = 0 Or x = Me.Width Or y = Me.Height) Then
                        If tOwner.Value(x, y) = USEOWNER Then
                            foundSource = True
                            If USEOWNER = 1 Then
                                tSupply.Value(x, y) = Me.ai.friendlySupplyMatrix.Value(GetRealX(x), Me.Top + y)
                                PrevPos = Me.ai.friendlySupplyMatrixCameFrom.Value(GetRealX(x), Me.Top + y)
                                If PrevPos.onmap And tSupply.Value(x, y) < 9999 Then
                                    If Me.GetMatrixX(PrevPos.x) >= 0 And PrevPos.y - Me.Top >= 0 And Me.GetMatrixX(PrevPos.x) <= Me.Width And PrevPos.y - Me.Top <= Me.Height Then
                                        'this hex supply itself may be ok but the way to it from PrevPos may not OK, for example PrevPos may have enemy
                                        'occupied when we go back.
                                        tSupply.Value(x, y) = 9999
                                    End If
                                End If
                            Else
                                tSupply.Value(x, y) = Me.ai.enemySupplyMatrix.Value(GetRealX(x), Me.Top + y)
                            End If
                        End If
                    End If
                Next y
            Next x
        End If

        ' Final filter on seeded border hexes, for both owners. If the global came-from hex is on
        ' the map and inside the rectangle, the seed is dropped. If no predecessor is on the map,
        ' the hex is its own global origin, and it stays a seed only when Location or Location2
        ' holds a location type flagged isSupplySource.
        For x = 0 To Me.Width Step 1
            For y = 0 To Me.Height Step 1
                If (x = 0 Or y = 0 Or x = Me.Width Or y = Me.Height) Then
                    If tSupply.Value(x, y) < 9999 Then
                        If USEOWNER = 1 Then
                            If Me.ai.friendlySupplyMatrixCameFrom.Value(Me.GetRealX(x), y + Me.Top).onmap Then
                                ' theX is converted to matrix columns but theY stays global. This
                                ' is why the rectangle test compares theY with Top and Top +
                                ' Height.
                                Dim theX As Integer = GetMatrixX(Me.ai.friendlySupplyMatrixCameFrom.Value(Me.GetRealX(x), y + Me.Top).x)
                                Dim theY As Integer = Me.ai.friendlySupplyMatrixCameFrom.Value(Me.GetRealX(x), y + Me.Top).y
                                ' A predecessor outside the rectangle leaves the seed unchanged.
                                ' For example, with Top 10 and Height 20, a predecessor at global
                                ' y 35 keeps the seed, while one at y 15 with an in-range column
                                ' resets it to 9999.
                                If theX < 0 Or theY < Me.Top Or theX > Me.Width Or theY > Me.Top + Me.Height Then
                                    theX = theX
                                Else
                                    tSupply.Value(x, y) = 9999
                                End If
                            Else
                                Dim haveSupplySource As Boolean = False
                                ' A hex can carry two locations. Either one being a supply-source
                                ' type is enough.
                                If Me.ai.game.Data.MapObj(0).HexObj(Me.GetRealX(x), y + Me.Top).Location > -1 Then
                                    If Me.ai.game.Data.LocTypeObj(Me.ai.game.Data.LocObj(Me.ai.game.Data.MapObj(0).HexObj(Me.GetRealX(x), y + Me.Top).Location).Type).isSupplySource Then
                                        haveSupplySource = True
                                    End If
                                End If
                                If Me.ai.game.Data.MapObj(0).HexObj(Me.GetRealX(x), y + Me.Top).Location2 > -1 Then
                                    If Me.ai.game.Data.LocTypeObj(Me.ai.game.Data.LocObj(Me.ai.game.Data.MapObj(0).HexObj(Me.GetRealX(x), y + Me.Top).Location2).Type).isSupplySource Then
                                        haveSupplySource = True
                                    End If
                                End If
                                If haveSupplySource = False Then
                                    tSupply.Value(x, y) = 9999
                                End If
                            End If
                        Else
                            If Me.ai.enemySupplyMatrixCameFrom.Value(Me.GetRealX(x), y + Me.Top).onmap Then
                                Dim theX As Integer = GetMatrixX(Me.ai.enemySupplyMatrixCameFrom.Value(Me.GetRealX(x), y + Me.Top).x)
                                Dim theY As Integer = Me.ai.enemySupplyMatrixCameFrom.Value(Me.GetRealX(x), y + Me.Top).y
                                If theX < 0 Or theY < Me.Top Or theX > Me.Width Or theY > Me.Top + Me.Height Then
                                    theX = theX
                                Else
                                    tSupply.Value(x, y) = 9999
                                End If
                            Else
                                Dim haveSupplySource As Boolean = False
                                If Me.ai.game.Data.MapObj(0).HexObj(Me.GetRealX(x), y + Me.Top).Location > -1 Then
                                    If Me.ai.game.Data.LocTypeObj(Me.ai.game.Data.LocObj(Me.ai.game.Data.MapObj(0).HexObj(Me.GetRealX(x), y + Me.Top).Location).Type).isSupplySource Then
                                        haveSupplySource = True
                                    End If
                                End If
                                If Me.ai.game.Data.MapObj(0).HexObj(Me.GetRealX(x), y + Me.Top).Location2 > -1 Then
                                    If Me.ai.game.Data.LocTypeObj(Me.ai.game.Data.LocObj(Me.ai.game.Data.MapObj(0).HexObj(Me.GetRealX(x), y + Me.Top).Location2).Type).isSupplySource Then
                                        haveSupplySource = True
                                    End If
                                End If
                                If haveSupplySource = False Then
                                    tSupply.Value(x, y) = 9999
                                End If
                            End If
                        End If
                    End If
                End If
            Next y
        Next x

        ' Applied last so that the best source is 0 even if a border pass reset it to 9999.
        If foundBestSource Then
            tSupply.Value(bestVPsourceX, bestVPsourceY) = 0
        End If

        ' Keeps the pre-overwrite owner matrix so the caller's tOwner can be pointed back to it
        ' after expansion.
        Dim oldOwner As AIMatrix
        ' Hexes that belong to another front (FrontArea above 0 and not onlyForFrontID) are marked
        ' as the opposing owner, so the expansion cannot route through them. Hexes with FrontArea
        ' 0 keep their owner.
        If onlyForFrontID > -1 Then
            oldOwner = tOwner.Clone
            For x = 0 To Me.Width Step 1
                For y = 0 To Me.Height Step 1
                    If Me.FrontArea.Value(x, y) > 0 And Me.FrontArea.Value(x, y) <> onlyForFrontID Then
                        If USEOWNER = 1 Then
                            tOwner.Value(x, y) = 2
                        Else
                            tOwner.Value(x, y) = 1
                        End If
                    End If
                Next y
            Next x
        End If

        ' The four calls differ only in the owner value (1 for USEOWNER 1, 2 otherwise), the
        ' fourth argument (True when enterEnemy) and the multiplier, which is 1.0 with enterEnemy
        ' and 3.0 without. riverExtraAP is passed through unchanged.
        If enterEnemy Then
            If USEOWNER = 1 Then
                tSupply.ExpandAsSimplifiedSupplyRouteMatrix(ai.VAR_SUPPLY_FRIENDLY_MOVETYPE, tOwner, 1, True, False, True, 0, False, 1.0, riverExtraAP, Nothing)
            Else
                tSupply.ExpandAsSimplifiedSupplyRouteMatrix(ai.VAR_SUPPLY_ENEMY_MOVETYPE, tOwner, 2, True, False, True, 0, False, 1.0, riverExtraAP, Nothing)
            End If
        Else
            If USEOWNER = 1 Then
                tSupply.ExpandAsSimplifiedSupplyRouteMatrix(ai.VAR_SUPPLY_FRIENDLY_MOVETYPE, tOwner, 1, False, False, True, 0, False, 3.0, riverExtraAP, Nothing)
            Else
                tSupply.ExpandAsSimplifiedSupplyRouteMatrix(ai.VAR_SUPPLY_ENEMY_MOVETYPE, tOwner, 2, False, False, True, 0, False, 3.0, riverExtraAP, Nothing)
            End If
        End If

        ' Points the caller's tOwner variable back at the object saved before the front overwrite.
        If onlyForFrontID > -1 Then
            tOwner = oldOwner
        End If

    End Sub

    ''' <summary>
    ''' Builds an idealised supply cost matrix. Seeding always reads the global friendly matrix, and
    ''' the expansion always runs for owner 1, whatever USEOWNER is. Owned hexes with global cost 0
    ''' are seeds, and every owned border hex copies its global cost. The expansion also receives
    ''' tenemysupply, ttroops and blockSea.
    ''' </summary>
    Public Sub SetsupplymatrixIdeal(ByRef tSupply As AIMatrix, ByRef tOwner As AIMatrix, ByVal USEOWNER As Integer, ByRef tenemysupply As AIMatrix, ByRef ttroops As AIMatrix, Optional ByVal blockSea As Boolean = False)
        Dim x As Integer
        Dim y As Integer

        'set default supply matrix
        tSupply.SetAllValuesTo(9999)


        For x = 0 To Me.Width Step 1
            For y = 0 To Me.Height Step 1
                ' Copies the 0, so any interior global source owned by USEOWNER becomes a local
                ' seed.
                If Me.ai.friendlySupplyMatrix.Value(GetRealX(x), Me.Top + y) = 0 And tOwner.Value(x, y) = USEOWNER Then
                    tSupply.Value(x, y) = Me.ai.friendlySupplyMatrix.Value(GetRealX(x), Me.Top + y)
                End If
                ' Owned border hexes take their global cost as entry points, with no came-from
                ' filtering, unlike Setsupplymatrix.
                If (x = 0 Or y = 0 Or x = Me.Width Or y = Me.Height) And tOwner.Value(x, y) = USEOWNER Then
                    tSupply.Value(x, y) = Me.ai.friendlySupplyMatrix.Value(GetRealX(x), Me.Top + y)
                End If
            Next y
        Next x

        tSupply.ExpandAsSupplyIdealRouteMatrix(ai.VAR_SUPPLY_FRIENDLY_MOVETYPE, ai.VAR_SUPPLY_ENEMY_MOVETYPE, tOwner, 1, tenemysupply, ttroops, blockSea)

        ' After expansion, with blockSea set, every hex whose owner is 0 is forced back to 9999,
        ' whatever cost the expansion gave it.
        If blockSea Then
            For x = 0 To Me.Width Step 1
                For y = 0 To Me.Height Step 1
                    If tOwner.Value(x, y) = 0 Then
                        tSupply.Value(x, y) = 9999
                    End If
                Next y
            Next x
        End If


    End Sub

    ''' <summary>
    ''' Simulates an enemy move against owner-1 hexes. The first pass accumulates in tempMove the
    ''' weighted enemy strength within RANGE of each friendly hex. The second pass compares that sum
    ''' with RatioNeeded times a defence strength built from troops, hex value, stacking,
    ''' entrenchment and terrain. Beaten hexes are flipped to owner 2 in tOwner and tTroops,
    ''' surrounding enemy troops are reduced, and nearby friendly hexes get enemyDistance 1. Weights
    ''' divide by RANGE, so RANGE is expected to be positive.
    ''' </summary>
    Public Sub GetEnemyMove(ByVal RatioNeeded As Single, ByVal DiminishForMultipleTarget As Boolean, ByRef tOwner As AIMatrix, ByRef tTroops As AIMatrix, ByVal RANGE As Integer, ByVal onlyOverRoad As Boolean, Optional ByVal notAdjustedForEnemyMoveMatrix As Boolean = False)

        Dim tempvar As Single
        Dim x As Integer
        Dim y As Integer
        Dim i As Integer
        Dim ii As Integer
        Dim xx As Integer
        Dim yy As Integer
        Dim targetdist As Integer
        Dim friendlyStrength As Integer
        Dim enemyStrength As Integer
        Dim Face As Integer
        Dim roadCount As Integer
        Dim defBonus As Integer
        Dim ratio As Single
        Dim tempStrength As Integer
        Dim DiminishFactor As Single
        Dim temppos As Coordinate
        Dim temppos2 As Coordinate

        Dim terrainDominate As Boolean = False

        ' Integer accumulator per local hex. Each contribution is rounded to an Integer in
        ' tempStrength before it is added.
        Dim tempMove(Me.Width, Me.Height) As Integer
        ' Reset for every friendly hex below, because the bottleneck test can switch it off per
        ' hex.
        Dim doDiminish As Boolean = DiminishForMultipleTarget

        For x = 0 To Me.Width Step 1
            For y = 0 To Me.Height Step 1
                If tOwner.Value(x, y) = 1 Then
                    doDiminish = DiminishForMultipleTarget
                    ' A hex with a bottleneck value of 66 or more never diminishes attacking
                    ' strength by local friendly support.
                    If Me.FriendlyBottleneck.Value(x, y) >= 66 Then
                        doDiminish = False
                    End If
                    If Me.enemyDistance.Value(x, y) = 1 Or 1 = 1 Then
                        friendlyStrength = 0
                        DiminishFactor = 1.0
                        enemyStrength = 0
                        terrainDominate = False

                        ' The diminish step weighs enemy and friendly troops in the square window
                        ' around the hex, keeping only hexes within RANGE by hex distance. The
                        ' weight is (RANGE + 1 - d) / RANGE. With RANGE 2, 10 enemy troops at
                        ' distance 1 give CInt(10 * 2 / 2) = 10, and at distance 2 they give 5.
                        If doDiminish Then
                            For xx = x - (RANGE + 0) To x + (RANGE + 0)
                                For yy = y - (RANGE + 0) To y + (RANGE + 0)
                                    If xx <= Me.Width And xx >= 0 And yy <= Me.Height And yy >= 0 Then
                                        If tTroops.Value(xx, yy) > 0 Then
                                            targetdist = ai.game.HandyFunctionsObj.Distance(x, y, 0, xx, yy, 0, RANGE)
                                            If targetdist <= RANGE Then
                                                If tOwner.Value(xx, yy) = 2 Then
                                                    enemyStrength = enemyStrength + CInt(tTroops.Value(xx, yy) * ((RANGE + 1 - targetdist) / RANGE))
                                                ElseIf tOwner.Value(xx, yy) = 1 Then

                                                    ' Troops in the defended hex itself count at full
                                                    ' weight. Supporting friendly hexes count less,
                                                    ' depending on the defended hex's road count.
                                                    If targetdist = 0 Then
                                                        friendlyStrength = friendlyStrength + CInt(tTroops.Value(xx, yy) * ((RANGE + 1 - targetdist) / RANGE))
                                                    Else
                                                        roadCount = ai.game.HandyFunctionsObj.HexRoadCount(Me.GetRealX(x), y + Me.Top, 0)
                                                        ' A VP hex, a hex with Location2, or a hex with 4 or
                                                        ' more roads sets terrainDominate as soon as any
                                                        ' supporting friendly hex is found. From then on,
                                                        ' supporting troops are not added and enemy strength
                                                        ' is counted on every face.
                                                        If ai.game.Data.MapObj(0).HexObj(Me.GetRealX(x), y + Me.Top).VP > 0 Then
                                                            'assume defend in city, we can't diminish
                                                            terrainDominate = True
                                                        Else
                                                            If ai.game.Data.MapObj(0).HexObj(Me.GetRealX(x), y + Me.Top).Location2 > -1 Then
                                                                'assume defend in depot, we can't diminish
                                                                terrainDominate = True
                                                            Else
                                                                If roadCount >= 4 Then
                                                                    terrainDominate = True
                                                                ElseIf roadCount = 3 Then
                                                                    ' Road count 3 divides the weight by 12, 1 or 2
                                                                    ' roads by 4 and no roads by 2. For example, RANGE 2
                                                                    ' with 12 troops at distance 1 and 3 roads gives
                                                                    ' CInt(12 * 2 / 24) = 1.
                                                                    friendlyStrength = friendlyStrength + CInt(tTroops.Value(xx, yy) * ((RANGE + 1 - targetdist) / (RANGE * 12)))
                                                                ElseIf roadCount > 0 Then
                                                                    friendlyStrength = friendlyStrength + CInt(tTroops.Value(xx, yy) * ((RANGE + 1 - targetdist) / (RANGE * 4)))
                                                                Else
                                                                    friendlyStrength = friendlyStrength + CInt(tTroops.Value(xx, yy) * ((RANGE + 1 - targetdist) / (RANGE * 2)))
                                                                End If
                                                            End If
                                                        End If
                                                    End If

                                                End If
                                            End If
                                        End If
                                    End If
                                Next yy
                            Next xx

                            ' DiminishFactor is the enemy-to-friendly ratio, clamped to 0.3..1.
                            ' Enemy 15 against friendly 20 gives 0.75, and enemy 3 against 20
                            ' gives 0.3. With no friendly weight it stays 1.
                            If friendlyStrength > 0 Then
                                DiminishFactor = enemyStrength / friendlyStrength
                                If DiminishFactor > 1 Then
                                    DiminishFactor = 1
                                End If
                                If DiminishFactor < 0.3 Then
                                    DiminishFactor = 0.3
                                End If
                            End If

                        End If

                        ' With diminishing on, a hex that has no weighted enemy in range gets no
                        ' attack sum.
                        If enemyStrength > 0 Or doDiminish = False Then
                            For xx = x - (RANGE + 0) To x + (RANGE + 0)
                                For yy = y - (RANGE + 0) To y + (RANGE + 0)
                                    If xx <= Me.Width And xx >= 0 And yy <= Me.Height And yy >= 0 Then
                                        If tOwner.Value(xx, yy) = 2 Then
                                            targetdist = ai.game.HandyFunctionsObj.Distance(x, y, 0, xx, yy, 0, RANGE)
                                            If targetdist <= RANGE Then
                                                ' HexFacing is made 0-based so it can index
                                                ' enemyMoveFrom and RiverType. A result of -1 goes
                                                ' to the fallback branch below.
                                                Face = ai.game.HandyFunctionsObj.HexFacing(x, y, 0, xx, yy, 0) - 1
                                                If Face > -1 Then
                                                    ' An enemy hex counts along this face only if the
                                                    ' stance is 2, the enemy move matrix says the enemy
                                                    ' can come from that side, the caller disabled that
                                                    ' check, or terrainDominate is set.
                                                    If front.Stance = 2 Or Me.enemyMoveFrom(Face).Value(x, y) > 0 Or notAdjustedForEnemyMoveMatrix Or terrainDominate Then
                                                        ' Assigning to the Integer rounds. With RANGE 3, 7
                                                        ' troops at distance 2 give 7 * 2 / 3 = 4.67, which
                                                        ' becomes 5.
                                                        tempStrength = tTroops.Value(xx, yy) * ((RANGE + 1 - targetdist) / RANGE)
                                                        tempStrength = tempStrength * DiminishFactor
                                                        If terrainDominate = False Then
                                                            ' Scales by EnemyMoveLimit of the attacking hex
                                                            ' times (EnemyUnitCounter + 1) ^ 0.3, used as a
                                                            ' percentage clamped to 0..100. roadCount only
                                                            ' serves as scratch here. With a limit of 50 and
                                                            ' EnemyUnitCounter 7, 8 ^ 0.3 ≈ 1.866 gives 93, so
                                                            ' 93% of the strength counts.
                                                            If EnemyUnitCounter > -1 And notAdjustedForEnemyMoveMatrix = False Then
                                                                '1/2 if we expect enemy can move twice, 2/3 if we expect enemy can move thrice, 3/3 if we expect enemy can move 4 times...
                                                                'it jumps to 50% when enemy can move twice,  between 2 and 3 AP, 2 turns = 50% worth troops
                                                                '2 turns x 3 AP, = 66% worth troops.

                                                                roadCount = Me.EnemyMoveLimit.Value(xx, yy) * ((EnemyUnitCounter + 1) ^ 0.3)
                                                                If roadCount < 0 Then roadCount = 0
                                                                If roadCount > 100 Then roadCount = 100
                                                                tempStrength = tempStrength * roadCount / 100
                                                            End If
                                                        Else
                                                            roadCount = roadCount
                                                        End If

                                                        ' A river on the attacked side of the defended hex
                                                        ' cuts the attack only if more than 4 troops defend
                                                        ' it. The higher the river's TempDefenseBonus, the
                                                        ' smaller the share kept: a bonus of 120 keeps 33%,
                                                        ' and 300 or more keeps 5%.
                                                        Dim riverType As Integer = ai.game.Data.MapObj(0).HexObj(Me.GetRealX(x), y + Me.Top).RiverType(Face)
                                                        If riverType > -1 And tTroops.Value(x, y) > 4 Then
                                                            Dim tempDef As Integer = ai.game.Data.RiverTypeObj(riverType).TempDefenseBonus
                                                            If tempDef >= 300 Then
                                                                tempStrength = tempStrength * 0.05
                                                            ElseIf tempDef >= 225 Then
                                                                tempStrength = tempStrength * 0.1
                                                            ElseIf tempDef >= 150 Then
                                                                tempStrength = tempStrength * 0.2
                                                            ElseIf tempDef >= 100 Then
                                                                tempStrength = tempStrength * 0.33
                                                            ElseIf tempDef >= 50 Then
                                                                tempStrength = tempStrength * 0.5
                                                            ElseIf tempDef >= 25 Then
                                                                tempStrength = tempStrength * 0.66
                                                            ElseIf tempDef > 0 Then
                                                                tempStrength = tempStrength * 0.75
                                                            End If
                                                        End If

                                                        tempMove(x, y) += tempStrength
                                                    End If
                                                Else
                                                    ' When no facing is available, only enemies further
                                                    ' than distance 1 count. They get only the distance
                                                    ' and diminish weighting, with no move-limit or
                                                    ' river cuts.
                                                    If targetdist > 1 Then
                                                        tempStrength = tTroops.Value(xx, yy) * ((RANGE + 1 - targetdist) / RANGE)
                                                        tempStrength = tempStrength * DiminishFactor
                                                        tempMove(x, y) += tempStrength
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                Next yy
                            Next xx
                        End If


                    End If
                End If
            Next y
        Next x
        x = x

        ' Second pass, in x then y order. Hexes flipped earlier in the pass already count as owner
        ' 2 for later hexes, both in the killer-hole neighbour count and in the troop reductions.
        For x = 0 To Me.Width Step 1
            For y = 0 To Me.Height Step 1
                If x = 15 And y = 14 Then
                    xx = xx
                End If
                If tOwner.Value(x, y) = 1 And tempMove(x, y) > 0 Then
                    ' tempvar is the required attack-to-defence ratio for this hex and can only be
                    ' lowered by the killer-hole adjustment.
                    tempvar = RatioNeeded
                    Dim terrainKillerHoleWillHelp As Boolean = False

                    'killer hole adjustment
                    If ai.VAR_EMPHASIS_AGAINST_CONCENTRIC Then
                        'count how many hexes are occupied, as these create killer hole
                        Dim nei As New Neighbours
                        For i = 0 To 5
                            temppos = ai.TempHexNeighbour(x, y, i)
                            If temppos.onmap And temppos.x <= Width And temppos.y <= Height Then
                                If tOwner.Value(temppos.x, temppos.y) = 2 Then
                                    nei.data(i) = 1
                                    If ai.game.HandyFunctionsObj.HasHexRoad(temppos.x, temppos.y, 0) Then
                                        terrainKillerHoleWillHelp = True
                                    End If
                                End If
                            End If
                        Next i
                        Dim killerHoleMultiplier As Single = ai.game.HandyFunctionsObj.GetConcentricBonus(nei, False, False)
                        If killerHoleMultiplier > 1 Then
                            If killerHoleMultiplier >= 1.5 Then
                                killerHoleMultiplier = killerHoleMultiplier
                            End If
                            tempvar = tempvar / killerHoleMultiplier
                        End If
                    End If
                    ' Defence starts from the hex's own troops. The first match among VP (×4),
                    ' Location2 (×3) and 4 or more roads (×2) applies.
                    tempStrength = tTroops.Value(x, y)

                    If ai.game.Data.MapObj(0).HexObj(Me.GetRealX(x), y + Me.Top).VP > 0 Then
                        tempStrength = tempStrength * 4
                    ElseIf ai.game.Data.MapObj(0).HexObj(Me.GetRealX(x), y + Me.Top).Location2 > -1 Then
                        tempStrength = tempStrength * 3
                    ElseIf ai.game.HandyFunctionsObj.HexRoadCount(Me.GetRealX(x), y + Me.Top, 0) >= 4 Then
                        tempStrength = tempStrength * 2
                    End If

                    ' Adds a flat bonus by comparing allTroops with multiples of RuleVar(476),
                    ' taking the first tier that matches. With RuleVar 10 and allTroops 25, 25 >
                    ' 20 adds 20.
                    If allTroops.Value(x, y) > CInt(ai.game.Data.RuleVar(476) * 3) Then
                        tempStrength = tempStrength + CInt(ai.game.Data.RuleVar(476) * 2.2)
                    ElseIf allTroops.Value(x, y) > CInt(ai.game.Data.RuleVar(476) * 2) Then
                        tempStrength = tempStrength + CInt(ai.game.Data.RuleVar(476) * 2)
                    ElseIf allTroops.Value(x, y) > CInt(ai.game.Data.RuleVar(476) * 1) Then
                        tempStrength = tempStrength + CInt(ai.game.Data.RuleVar(476) * 1.66)
                    ElseIf allTroops.Value(x, y) > CInt(ai.game.Data.RuleVar(476) * 0.5) Then
                        tempStrength = tempStrength + CInt(ai.game.Data.RuleVar(476))
                    End If

                    'entrenchment adjustment
                    If Owner.Value(x, y) = 1 Then
                        If ai.game.Data.MapObj(0).HexObj(Me.GetRealX(x), y + Me.Top).UnitCounter > -1 Then
                            If ai.game.Data.UnitObj(ai.game.Data.MapObj(0).HexObj(Me.GetRealX(x), y + Me.Top).UnitList(0)).Regime = ai.game.Data.Turn Then
                                Dim avgEntrench As Integer = ai.game.HandyFunctionsObj.HexAverageEntrenchment(Me.GetRealX(x), y + Me.Top)
                                defBonus = tempStrength * (avgEntrench) / 100
                                If front.Stance = 2 And avgEntrench > 50 Then
                                    defBonus = defBonus + CInt(((avgEntrench - 50) / 60) * tempStrength)
                                End If

                                ' Each planned move whose unit stands in this hex scales the bonus
                                ' by n / (n + 1), where n is UnitCounter. The scaling compounds
                                ' per match, so two moving units out of UnitCounter 2 give ×2/3
                                ' twice, about 0.44.
                                For i = 0 To MoveList.Counter Step 1
                                    Dim m As AIMove = MoveList.Move(i)
                                    For xx = 0 To ai.game.Data.MapObj(0).HexObj(Me.GetRealX(x), y + Me.Top).UnitCounter Step 1
                                        If m.UnitAIid = ai.game.Data.UnitObj(ai.game.Data.MapObj(0).HexObj(Me.GetRealX(x), y + Me.Top).UnitList(xx)).AIid Then
                                            If ai.game.Data.MapObj(0).HexObj(Me.GetRealX(x), y + Me.Top).UnitCounter > 0 Then
                                                defBonus = (defBonus * ai.game.Data.MapObj(0).HexObj(Me.GetRealX(x), y + Me.Top).UnitCounter) / (ai.game.Data.MapObj(0).HexObj(Me.GetRealX(x), y + Me.Top).UnitCounter + 1)
                                            Else
                                                defBonus = 0
                                            End If

                                        End If
                                    Next xx
                                Next i
                                tempStrength = tempStrength + defBonus
                            End If
                        End If
                    End If

                    'terrain defensive bonus
                    If allTroops.Value(x, y) > 0 Then
                        ' The terrain bonus is strength × TempDefenseBonus / 66. With stance 2 and
                        ' a bonus above 100, (bonus - 100) / 16 × strength is added. Strength 60
                        ' on a bonus of 50 gains 45, giving 105.
                        If ai.game.Data.LandscapeTypeObj(ai.game.Data.MapObj(0).HexObj(Me.GetRealX(x), y + Me.Top).LandscapeType).TempDefenseBonus > 0 Then
                            Dim terrainDefBonus As Integer = ai.game.Data.LandscapeTypeObj(ai.game.Data.MapObj(0).HexObj(Me.GetRealX(x), y + Me.Top).LandscapeType).TempDefenseBonus
                            defBonus = tempStrength * (terrainDefBonus) / 66
                            If front.Stance = 2 And terrainDefBonus > 100 Then
                                defBonus = defBonus + CInt(((terrainDefBonus - 100) / 16) * tempStrength)
                            End If
                            tempStrength = tempStrength + defBonus
                        End If
                    End If

                    ' The hex falls when the accumulated attack exceeds the rounded required ratio
                    ' times the defence. With onlyOverRoad, a road-bearing enemy neighbour must
                    ' also have been found.
                    If tempMove(x, y) > CInt(tempvar * tempStrength) And (onlyOverRoad = False Or terrainKillerHoleWillHelp = True) Then
                        'simulate battle now, adjust enemy, move strength
                        'after battle, probably will leave 1 strong enemy back
                        enemyStrength = 0
                        friendlyStrength = 0
                        ratio = 1
                        For i = 0 To 5 Step 1
                            temppos = ai.TempHexNeighbour(x, y, i)
                            If temppos.onmap And temppos.x <= Me.Width And temppos.y <= Me.Height Then
                                If tOwner.Value(temppos.x, temppos.y) = 1 Then
                                    enemyDistance.Value(temppos.x, temppos.y) = 1
                                ElseIf tOwner.Value(temppos.x, temppos.y) = 2 And tTroops.Value(temppos.x, temppos.y) > 0 Then
                                    enemyStrength = enemyStrength + tTroops.Value(temppos.x, temppos.y)
                                    friendlyStrength = friendlyStrength + 1
                                End If
                                For ii = 0 To 5 Step 1
                                    temppos2 = ai.TempHexNeighbour(temppos.x, temppos.y, ii)
                                    If temppos2.onmap And temppos2.x <= Me.Width And temppos2.y <= Me.Height Then
                                        If tOwner.Value(temppos2.x, temppos2.y) = 2 And tTroops.Value(temppos2.x, temppos2.y) > 0 Then
                                            enemyStrength = enemyStrength + tTroops.Value(temppos2.x, temppos2.y)
                                            friendlyStrength = friendlyStrength + 1
                                        End If
                                    End If
                                Next ii
                            End If
                        Next i

                        ' ratio becomes the share of surrounding enemy troops that stays after the
                        ' battle. Attack 30 against counted enemy 60 gives 0.5, so 0.5 is kept. If
                        ' no enemy was counted, the division gives infinity, which is clamped to
                        ' 1, so ratio is 0.
                        ratio = tempMove(x, y) / enemyStrength 'attacker win ratio
                        If ratio > 1 Then ratio = 1
                        ratio = 1 - ratio
                        ' The hex is flipped to owner 2 and holds half the attack sum. Being owner
                        ' 2, it is no longer tested in later iterations.
                        tOwner.Value(x, y) = 2
                        tTroops.Value(x, y) = tempMove(x, y) / 2
                        'we adjust all susrrounds by this ratio
                        For i = 0 To 5 Step 1
                            temppos = ai.TempHexNeighbour(x, y, i)
                            If temppos.onmap And temppos.x <= Me.Width And temppos.y <= Me.Height Then
                                If tOwner.Value(temppos.x, temppos.y) = 2 And tTroops.Value(temppos.x, temppos.y) > 0 And ((temppos.x = x And temppos.y = y) = False) Then
                                    tTroops.Value(temppos.x, temppos.y) = tTroops.Value(temppos.x, temppos.y) * ratio
                                End If
                                For ii = 0 To 5 Step 1
                                    temppos2 = ai.TempHexNeighbour(temppos.x, temppos.y, ii)
                                    If temppos2.onmap And temppos2.x <= Me.Width And temppos2.y <= Me.Height Then
                                        If tOwner.Value(temppos2.x, temppos2.y) = 2 And tTroops.Value(temppos2.x, temppos2.y) > 0 And ((temppos2.x = x And temppos2.y = y) = False) Then
                                            tTroops.Value(temppos2.x, temppos2.y) = tTroops.Value(temppos2.x, temppos2.y) * ratio
                                        End If
                                    End If
                                Next ii
                            End If
                        Next i
                    End If
                End If

            Next y
        Next x
    End Sub




End Class
