' Builds and queries the AI's per-unit movement matrices, and uses them to gather the units of the
' current group (OpGroup) that can join a land, artillery or air attack on a target hex.
' MakeMoveMatrix gives each selected own unit a 1-based slot holding full-map AP-cost and
' came-from grids. IsUnitPartOfMarker links a slot to a target through its marker index, so the
' move matrix must be filled before any attack query. MakeEnemyMoveMatrix first clears enemy
' slots, then lets SetEnemyMatrixUnits pick enemies near the group by a hex flood fill, then
' stores two predictions per picked enemy. The attack-power queries leave their chosen units in
' game.EditObj.TempUnitList, while the Join methods add units to a list the caller passes in.
Imports System.Math

Partial Public Class NewAIClass
    '==== Global Var for AI ==============


    Public Function GetRealLandAttackStackOn(ByVal x As Integer, ByVal y As Integer, Optional ByVal adjustedforap As Boolean = False) As Coordinate
        ' Gathers the group's land units (category 1) next to (x, y) that are assigned to this
        ' target, are ready enough and can afford the step into it. It returns a pair rather than
        ' a map position: x holds their stack points plus the stack already fighting on the hex
        ' this turn, and y holds the maxAttackStackPrognosis result for them. It also leaves
        ' EditObj.TargetX, TargetY and TempUnitList set to this target and these units.
        Dim f As Single
        Dim h As Integer
        Dim hex As Coordinate
        Dim tFriendStack As Integer
        Dim tPow As Integer
        Dim toap As Integer
        Dim tPow2 As Integer
        Dim tUnitList As New UnitList
        tPow = 0
        tUnitList = New UnitList
        ' Directions 1 to 6 of HexNeighbour cover the six adjacent hexes; off-map ones are
        ' skipped.
        h = 1
        Do
            hex = game.HandyFunctionsObj.HexNeighbour(x, y, 0, h)
            If hex.onmap = True Then
                For u As Int32 = 0 To game.Data.UnitCounter
                    With game.Data.UnitObj(u)
                        If .PreDef = -1 AndAlso .x = hex.x And .Y = hex.y AndAlso .tempslot > -1 AndAlso IsUnitPartOfMarker(u, x, y) And Not .IsHQ And .aigroup = OpGroup And .TempCategory = 1 Then
                            f = game.Data.RegimeObj(GetGameDataTurn).AIConservative
                            If game.Data.RuleVar(813) = 0 Or game.Data.RuleVar(813) = 2 Then f = 1
                            ' The readiness bar is 70 scaled by (1 + Min(1, f)) / 2, where f is
                            ' AIConservative: f = 1 gives 70, f = 0.5 gives 52.5 and f = 0 gives
                            ' 35. RuleVar(813) at 0 or 2 forces f = 1, so the full 70 applies. A
                            ' unit with SupplyIn = 0 passes regardless of readiness.
                            If game.HandyFunctionsObj.GetAverageRdn(u) >= 70 * ((1 + Min(1, f)) / 2) Or .SupplyIn = 0 Then
                                ' The unit must hold at least the AP cost previewed for stepping
                                ' from its own hex into the target, taken from the x field of the
                                ' preview result.
                                If game.HandyFunctionsObj.GetLowestAp(u, False) >= game.HandyFunctionsObj.MoveApCostPreview(u, hex.x, hex.y, hex.x, hex.y, 0, x, y, 0, True, False, False, False, False, False, False, False, -1, 0, 0, False, 0, -1, False).x Then
                                    tUnitList.add(u, -1, -1, -1)
                                    tPow2 = GetUnitPower(u, True, x, y, h - 1, -1, False, 5, False, False, False)
                                    tFriendStack += game.HandyFunctionsObj.GetUnitStackPts(u)
                                    ' With adjustedforap, 10 AP are treated as spent on the
                                    ' attack. Power 200 with 40 AP becomes 200 * 30 / 40 = 150,
                                    ' and 10 AP or less gives 0.
                                    If adjustedforap = True Then
                                        toap = game.HandyFunctionsObj.GetLowestAp(u, False)
                                        If toap <= 10 Then
                                            tPow2 = 0
                                        Else
                                            tPow2 = CInt(tPow2 * ((toap - 10) / toap))
                                        End If
                                    End If
                                    tPow += tPow2
                                End If
                            End If
                        End If
                    End With
                Next
            End If
            h = h + 1
        Loop Until h > 6
        ' maxAttackStackPrognosis takes no target or unit arguments, so the target and the
        ' collected units are handed to it through EditObj just before the call.
        game.EditObj.TargetX = x
        game.EditObj.TargetY = y
        game.EditObj.TempUnitList = tUnitList
        tPow2 = game.HandyFunctionsObj.maxAttackStackPrognosis(False)
        ' Stack points already committed to battle on the target hex this turn count toward the
        ' total.
        tFriendStack += game.Data.MapObj(0).HexObj(x, y).BattleStack(game.Data.Turn)
        ' The Coordinate is reused as a return pair; its x and y are not a hex here.
        hex.x = tFriendStack
        hex.y = tPow2
        Return hex
    End Function

    ''' <summary>
    ''' Estimates artillery power against (x, y) from the planned positions (TempX, TempY) of
    ''' move-matrix units within two hex steps of the target. FullAp takes the unit's SupplyConsume
    ''' as its AP instead of subtracting the cost of reaching its hex. The counted units are left in
    ''' EditObj.TempUnitList.
    ''' </summary>
    Public Function GetPrognosedLandArtAttackPowerPointsOn(ByVal x As Integer, ByVal y As Integer, Optional ByVal AdjustedForAp As Boolean = False, Optional ByVal FullAp As Boolean = False, Optional ByVal ForContainment As Boolean = False) As Integer
        Dim defPow As Integer
        Dim i As Integer
        Dim i2 As Integer
        Dim h As Integer
        Dim h2 As Integer
        Dim a As Integer
        Dim a2 As Integer
        Dim unap As Integer
        Dim uplus As Integer
        Dim uFriendStack As Integer
        Dim upow As Integer
        Dim upow2 As Integer
        Dim toap As Integer
        Dim maxStack As Integer
        Dim hex As Coordinate
        Dim nHex As Coordinate
        Dim oHex As Coordinate
        Dim tUnitList As New UnitList
        oHex.onmap = True
        oHex.x = x
        oHex.y = y


        upow = 0
        ' ptempb is not declared in this method and may hold marks from an earlier call, so it is
        ' reset here; it must have at least UnitCounter + 1 entries.
        For u As Int32 = 0 To game.Data.UnitCounter
            ptempb(u) = False
        Next
        h = 1
        Do
            nHex = game.HandyFunctionsObj.HexNeighbour(x, y, 0, h)
            If nHex.onmap = True Then
                h2 = 1
                Do
                    ' The inner ring walks the neighbours of each neighbour, so the target and the
                    ' hexes next to it are reached from several directions. Marking a unit in
                    ' ptempb keeps it from being counted again.
                    hex = game.HandyFunctionsObj.HexNeighbour(nHex.x, nHex.y, 0, h2)
                    If hex.onmap = True Then
                        ' Move-matrix slots are numbered from 1, matching how MakeMoveMatrix fills
                        ' them; an entry of -1 is skipped.
                        For i2 = 1 To MoveMatrixCounter
                            i = MoveMatrixUnit(i2)
                            If i > -1 AndAlso (game.Data.UnitObj(i).TempX = hex.x And game.Data.UnitObj(i).TempY = hex.y Or game.Data.UnitObj(i).TempX = nHex.x And game.Data.UnitObj(i).TempY = nHex.y) AndAlso ptempb(i) = False AndAlso IsUnitPartOfMarker(i, x, y) And game.Data.UnitObj(i).TempSlot > -1 And game.Data.UnitObj(i).TempCategory = 2 AndAlso game.Data.UnitObj(i).aigroup = OpGroup And game.HandyFunctionsObj.CanDoArtAttack(i, oHex, True) = True Then
                                If FullAp = False Then
                                    ' Remaining AP is the lowest land-artillery AP at the unit's
                                    ' maximum range, minus the matrix cost from the hex the matrix
                                    ' was built from to the ring hex hex. That ring hex is used
                                    ' even when the unit matched on nHex.
                                    unap = game.HandyFunctionsObj.GetLowestlandartAp(i, game.HandyFunctionsObj.GetMaxArtRange(i, 0)) - MoveMatrix(game.Data.UnitObj(i).TempSlot, hex.x, hex.y)
                                Else
                                    unap = game.Data.UnitObj(i).SupplyConsume
                                End If
                                ' A unit needs at least 10 remaining AP to be counted.
                                uplus = 10
                                If unap >= uplus Then
                                    upow2 = GetUnitPower(i, True, x, y, -1, -1, True, 5, False, False, False)
                                    ptempb(i) = True
                                    ' Scaling is by unap / 100, so power 300 with 60 AP counts as
                                    ' 180.
                                    If AdjustedForAp = True Then upow2 = CInt(upow2 * (unap / 100))
                                    upow += upow2
                                    tUnitList.add(i, -1, -1, -1)
                                    uFriendStack += game.HandyFunctionsObj.GetUnitartStackPts(i)

                                End If
                            End If
                        Next
                    End If
                    h2 = h2 + 1
                Loop Until h2 > 6
            End If
            h = h + 1
        Loop Until h > 6

        defPow = GetCurrentDefendingPowerPointsOn(x, y, False, False, False)
        defPow = CInt(defPow / 2)
        ' When RuleVar(834) sets an artillery stack cap, the collected stack plus the artillery
        ' already used on the hex this turn is compared with it. If the total exceeds the cap,
        ' only 70 percent of the power shrinks with the ratio: power 1000, cap 10 and total 20
        ' give 300 + 700 * 0.5 = 650.
        If upow > 0 And uFriendStack > 0 And game.Data.RuleVar(834) > 0 Then
            maxStack = CInt(game.Data.RuleVar(834))
            uFriendStack += game.Data.MapObj(0).HexObj(x, y).BattleStackArt(game.Data.Turn)
            If uFriendStack > maxStack Then
                upow = CInt(0.3 * upow + 0.7 * upow * (maxStack / uFriendStack))
            End If
        End If
        game.EditObj.TempUnitList = tUnitList
        Return upow

    End Function

    ''' <summary>
    ''' Uses the same two-ring search and stack cap as the prognosed version, but by the units'
    ''' current positions rather than planned ones. It also uses current lowest AP with no movement
    ''' cost subtracted. Its local marker array is created by ReDim with all entries False, so no
    ''' reset is needed.
    ''' </summary>
    Public Function GetRealLandArtAttackPowerPointsOn(ByVal x As Integer, ByVal y As Integer, Optional ByVal adjustedforap As Boolean = False) As Integer
        Dim defPow As Integer
        Dim h2 As Integer
        Dim i2 As Integer
        Dim h As Integer
        Dim uFriendStack As Integer
        Dim upow As Integer
        Dim maxStack As Integer
        Dim utempb() As Boolean
        Dim hex As Coordinate
        Dim oHex As Coordinate
        Dim unchk As Integer
        Dim unap As Integer
        Dim uplus As Integer
        Dim tempArt As Integer
        Dim gotArt As Boolean
        Dim tUnitList As New UnitList
        ReDim utempb(game.Data.UnitCounter)
        h = 1
        Do
            oHex = game.HandyFunctionsObj.HexNeighbour(x, y, 0, h)
            If oHex.onmap = True Then
                h2 = 1
                Do
                    hex = game.HandyFunctionsObj.HexNeighbour(oHex.x, oHex.y, 0, h2)
                    If hex.onmap = True Then
                        For i2 = 0 To game.Data.UnitCounter
                            With game.Data.UnitObj(i2)
                                If .PreDef = -1 AndAlso .x = hex.x And .Y = hex.y AndAlso .TempSlot > -1 And .TempCategory = 2 AndAlso IsUnitPartOfMarker(i2, x, y) And utempb(i2) = False AndAlso .aigroup = OpGroup Then
                                    ' Units need at least 10 AP and must stand within distance 2
                                    ' of the target.
                                    If game.HandyFunctionsObj.GetLowestAp(i2, False) >= 10 And game.HandyFunctionsObj.Distance(x, y, 0, hex.x, hex.y, 0, 9999) <= 2 Then
                                        unap = game.HandyFunctionsObj.GetLowestAp(i2, False)
                                        uplus = 10
                                        If unap >= uplus Then
                                            utempb(i2) = True
                                            tempArt = GetUnitPower(i2, True, x, y, -1, -1, True, 5, False, False, False)
                                            uFriendStack += game.HandyFunctionsObj.GetUnitartStackPts(i2)

                                            ' The same unap / 100 scaling applies here; for
                                            ' example, 50 AP halves the power.
                                            If adjustedforap = True Then tempArt = CInt(tempArt * (unap / 100))

                                            upow += tempArt
                                            tUnitList.add(i2, -1, -1, -1)
                                        End If
                                    End If

                                End If
                            End With
                        Next
                    End If
                    h2 = h2 + 1
                Loop Until h2 > 6
            End If
            h = h + 1
        Loop Until h > 6
        defPow = GetCurrentDefendingPowerPointsOn(x, y, False, False, False)
        defPow = CInt(defPow / 2)
        ' This is the same cap formula as the prognosed version: power 400, cap 12 and total 16
        ' give 120 + 280 * 0.75 = 330.
        If upow > 0 And uFriendStack > 0 And game.Data.RuleVar(834) > 0 Then
            maxStack = CInt(game.Data.RuleVar(834))
            uFriendStack += game.Data.MapObj(0).HexObj(x, y).BattleStackArt(game.Data.Turn)
            If uFriendStack > maxStack Then
                upow = CInt(0.3 * upow + 0.7 * upow * (maxStack / uFriendStack))
            End If
        End If
        ' EditObj.TempUnitList is replaced with this call's list.
        game.EditObj.TempUnitList = tUnitList
        Return upow
    End Function

    ''' <summary>
    ''' Adds to the caller's list each category 1 unit of the group that is adjacent to (x, y),
    ''' assigned to this target and able to pay the step into it. Unlike GetRealLandAttackStackOn,
    ''' it applies no readiness check, no HQ filter and no CheckIfPresent. The chosen units come
    ''' back through TempUnitList.
    ''' </summary>
    Public Function JoinUnitsInLandAttack(ByVal x As Integer, ByVal y As Integer, ByRef TempUnitList As UnitList) As Integer
        Dim tFriendStack As Integer
        Dim h As Integer
        Dim hex As Coordinate
        For h = 1 To 6
            hex = game.HandyFunctionsObj.HexNeighbour(x, y, 0, h)

            If hex.onmap = True Then
                For u As Int32 = 0 To game.Data.UnitCounter
                    With game.Data.UnitObj(u)
                        If .PreDef = -1 AndAlso .x = hex.x And .Y = hex.y AndAlso IsUnitPartOfMarker(u, x, y) And .TempSlot > -1 AndAlso .aigroup = OpGroup AndAlso .TempCategory = 1 Then
                            If game.HandyFunctionsObj.GetLowestAp(u, False) >= game.HandyFunctionsObj.MoveApCostPreview(u, hex.x, hex.y, hex.x, hex.y, 0, x, y, 0, True, False, False, False, False, False, False, False, -1, 0, 0, False, 0, -1, False).x Then

                                TempUnitList.add(u, -1, -1, -1)
                            End If
                        End If
                    End With
                Next
            End If
        Next
        Return tFriendStack
    End Function

    ''' <summary>
    ''' Adds to the caller's list the group's artillery units (category 2) that are assigned to this
    ''' target, stand within two hex steps of it and have at least 10 AP. CheckIfPresent is needed
    ''' because hexes near the target are reached from several neighbours. It also keeps out units
    ''' already in the list from an earlier call.
    ''' </summary>
    Public Function JoinUnitsArtilleryAttack(ByVal x As Integer, ByVal y As Integer, ByRef TempUnitList As UnitList) As Integer
        Dim t As Integer
        Dim h2 As Integer
        Dim h As Integer
        Dim tempArt As Integer
        Dim gotArt As Boolean
        Dim hex As Coordinate
        Dim oHex As Coordinate
        For h = 1 To 6
            oHex = game.HandyFunctionsObj.HexNeighbour(x, y, 0, h)
            If oHex.onmap = True Then
                For h2 = 1 To 6
                    hex = game.HandyFunctionsObj.HexNeighbour(oHex.x, oHex.y, 0, h2)
                    If hex.onmap = True Then
                        For u As Int32 = 0 To game.Data.UnitCounter
                            With game.Data.UnitObj(u)
                                If .PreDef = -1 AndAlso .x = hex.x And .Y = hex.y AndAlso IsUnitPartOfMarker(u, x, y) And .TempSlot > -1 AndAlso .aigroup = OpGroup AndAlso .TempCategory = 2 Then
                                    ' The distance test is measured from the intermediate
                                    ' neighbour oHex, not from the unit's own hex.
                                    If game.HandyFunctionsObj.GetLowestAp(u, False) >= 10 And game.HandyFunctionsObj.Distance(oHex.x, oHex.y, 0, x, y, 0, 9999) <= 2 AndAlso TempUnitList.CheckIfPresent(u) = False Then
                                        TempUnitList.add(u, -1, -1, -1)
                                    End If
                                End If
                            End With
                        Next
                    End If
                Next
            End If
        Next
        Return t
    End Function

    ''' <summary>
    ''' Adds the group's air units (category 3) assigned to this target, from anywhere on the map.
    ''' Their lowest air AP must cover distance times slowest air speed: 5 hexes at speed 12 need 60
    ''' AP.
    ''' </summary>
    Public Function JoinUnitsAirAttack(ByVal x As Integer, ByVal y As Integer, ByRef TempUnitList As UnitList) As Integer
        Dim t As Integer
        For u As Int32 = 0 To game.Data.UnitCounter
            With game.Data.UnitObj(u)
                If .PreDef = -1 AndAlso IsUnitPartOfMarker(u, x, y) And .TempSlot > -1 AndAlso .aigroup = OpGroup AndAlso .TempCategory = 3 Then
                    If game.HandyFunctionsObj.GetLowestAirAp(u) >= (game.HandyFunctionsObj.Distance(.x, .y, 0, x, y, 0, 9999) * GetSlowestAirSpeed(u)) AndAlso TempUnitList.CheckIfPresent(u) = False Then
                        TempUnitList.add(u, -1, -1, -1)
                    End If
                End If
            End With
        Next

        Return t
    End Function

    ''' <summary>
    ''' Tells whether unit unr belongs to the regime whose turn it is and has a move-matrix slot
    ''' whose marker targets (x, y). The target is read from Data3/Data4 of the marker list chosen
    ''' by the unit's TempCategory, and categories outside 1 to 5 never match.
    ''' </summary>
    Public Function IsUnitPartOfMarker(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer) As Boolean
        Dim i As Integer
        If game.Data.UnitObj(unr).Regime <> game.Data.Turn Then Return False
        ' Every slot is scanned; a slot whose marker is -1 has none and is passed over.
        For i = 1 To MoveMatrixCounter
            If MoveMatrixUnit(i) = unr Then
                If MoveMatrixUnitMarker(i) > -1 Then
                    If game.Data.UnitObj(unr).TempCategory = 1 Then
                        ' A marker index beyond the list's Counter ends the search with False at
                        ' once, even if a later slot could match.
                        If MoveMatrixUnitMarker(i) > MarkerList.Counter Then Return False
                        If MarkerList.Data3(MoveMatrixUnitMarker(i)) = x AndAlso MarkerList.Data4(MoveMatrixUnitMarker(i)) = y Then
                            Return True
                        End If
                    ElseIf game.Data.UnitObj(unr).TempCategory = 2 Or game.Data.UnitObj(unr).tempcategory = 5 Then
                        If MoveMatrixUnitMarker(i) > ArtMarkerList.Counter Then Return False
                        If ArtMarkerList.Data3(MoveMatrixUnitMarker(i)) = x AndAlso ArtMarkerList.Data4(MoveMatrixUnitMarker(i)) = y Then
                            Return True
                        End If
                    ElseIf game.Data.UnitObj(unr).TempCategory = 3 Then
                        If MoveMatrixUnitMarker(i) > AirMarkerList.Counter Then Return False
                        If AirMarkerList.Data3(MoveMatrixUnitMarker(i)) = x AndAlso AirMarkerList.Data4(MoveMatrixUnitMarker(i)) = y Then
                            Return True

                        End If
                    ElseIf game.Data.UnitObj(unr).tempcategory = 4 Then
                        ' Category 4 uses EngineerMarkerList only when that list has entries. When
                        ' its Counter is -1, the marker index is read from MarkerList instead.
                        If EngineerMarkerList.Counter > -1 Then
                            If MoveMatrixUnitMarker(i) > EngineerMarkerList.Counter Then Return False
                            If EngineerMarkerList.Data3(MoveMatrixUnitMarker(i)) = x AndAlso EngineerMarkerList.Data4(MoveMatrixUnitMarker(i)) = y Then
                                Return True
                            End If
                        Else
                            If MoveMatrixUnitMarker(i) > markerlist.Counter Then Return False
                            If MarkerList.Data3(MoveMatrixUnitMarker(i)) = x AndAlso MarkerList.Data4(MoveMatrixUnitMarker(i)) = y Then
                                Return True
                            End If
                        End If

                    End If
                End If

            End If

        Next
        Return False
    End Function
    ''' <summary>
    ''' Returns the Data1/Data2 coordinate of the marker assigned to a move-matrix slot, using the
    ''' same category-to-list mapping as IsUnitPartOfMarker. onmap is False for slot -1, for a slot
    ''' without a marker and for categories outside 1 to 5. No check against the list's Counter is
    ''' made here, so the slot's marker index must be valid for its list.
    ''' </summary>
    Public Function MarkerHasCoord(ByVal slot As Integer) As Coordinate
        Dim unr As Int32
        Dim tCoord As Coordinate
        tCoord.onmap = False
        If slot = -1 Then
            Return tCoord
        Else
            unr = MoveMatrixUnit(slot)
            If MoveMatrixUnitMarker(slot) > -1 Then
                If game.Data.UnitObj(unr).TempCategory = 1 Then
                    tCoord.x = MarkerList.Data1(MoveMatrixUnitMarker(slot))
                    tCoord.y = MarkerList.Data2(MoveMatrixUnitMarker(slot))
                    tCoord.onmap = True
                    Return tCoord
                ElseIf game.Data.UnitObj(unr).TempCategory = 2 Or game.Data.UnitObj(unr).TempCategory = 5 Then
                    tCoord.x = ArtMarkerList.Data1(MoveMatrixUnitMarker(slot))
                    tCoord.y = ArtMarkerList.Data2(MoveMatrixUnitMarker(slot))
                    tCoord.onmap = True
                    Return tCoord
                ElseIf game.Data.UnitObj(unr).TempCategory = 3 Then
                    tCoord.x = AirMarkerList.Data1(MoveMatrixUnitMarker(slot))
                    tCoord.y = AirMarkerList.Data2(MoveMatrixUnitMarker(slot))
                    tCoord.onmap = True
                    Return tCoord
                ElseIf game.Data.UnitObj(unr).tempcategory = 4 Then
                    If EngineerMarkerList.Counter > -1 Then
                        tCoord.x = EngineerMarkerList.Data1(MoveMatrixUnitMarker(slot))
                        tCoord.y = EngineerMarkerList.Data2(MoveMatrixUnitMarker(slot))
                        tCoord.onmap = True
                        Return tCoord
                    Else
                        tCoord.x = MarkerList.Data1(MoveMatrixUnitMarker(slot))
                        tCoord.y = MarkerList.Data2(MoveMatrixUnitMarker(slot))
                        tCoord.onmap = True
                        Return tCoord
                    End If
                End If
            End If
        End If
        tCoord.onmap = False
        Return tCoord
    End Function

    ''' <summary>
    ''' Rebuilds the move matrix for the group's own on-map units. Each chosen unit gets the next
    ''' slot, its TempSlot is set to that slot and its marker is cleared to -1. A movement
    ''' prediction from its current hex is then copied into MoveMatrix and MoveMatrixCameFrom for
    ''' the whole map.
    ''' </summary>
    Public Sub MakeMoveMatrix(ByVal OnlyOutside As Boolean, ByVal OnlyInside As Boolean)
        Dim n As Integer
        Dim u As Integer
        Dim x As Integer
        Dim y As Integer
        Dim i As Integer
        Dim tempCoord As Coordinate
        n = 0
        Dim MaxE As Int32 = MoveMatrixUnit.GetUpperBound(0)
        MoveMatrixCounter = 0
        For u = 0 To game.Data.UnitCounter
            With game.Data.UnitObj(u)
                If .PreDef = -1 AndAlso .aigroup = OpGroup And .Regime = game.Data.Turn And .X > -1 Then

                    '-----------
                    i = 1
                    ' Units with AIAttack -1 that stand in their defend area count as inside; all
                    ' others are outside. OnlyInside keeps only inside units, OnlyOutside keeps
                    ' only outside units, neither flag keeps all, and both together keep none.
                    If OnlyInside = True Then i = 0
                    If .AIAttack = -1 And .aidefend > -1 Then
                        If AreaMatrixNarrow(.x, .y) = .AIDefend Then
                            i = 0

                            If OnlyOutside = False Then

                                i = 1
                            End If
                        End If
                    End If

                    '----------------------
                    If i = 1 Then
                        ' Slots run from 1 up to the upper bound of MoveMatrixUnit; units past
                        ' that get no slot and their TempSlot is not touched.
                        If n < MaxE Then
                            n += 1
                            MoveMatrixCounter += 1
                            MoveMatrixUnit(n) = u
                            .TempSlot = n
                            MoveMatrixUnitMarker(n) = -1

                            tempCoord = New Coordinate
                            ' Only TempStrategic units get a close friendly road hex; other units
                            ' store an empty Coordinate.
                            If .TempStrategic = True Then tempCoord = GetCloseFriendlyRoadHex(.X, .Y, 4, -1)

                            MoveMatrixCloseRoad(n) = tempCoord
                            ' The prediction is read back from EditObj.TempValue(0) and
                            ' TempCameFrom(0), so nothing may overwrite those buffers between this
                            ' call and the copy.
                            game.HandyFunctionsObj.MakeMovePrediction3(u, .X, .Y, 0, True, False, False, False, False, 0, False, True, False, False, False, False, False, -1, 0, Nothing, 9999, Nothing)
                            For x = 0 To game.Data.MapObj(0).MapWidth
                                For y = 0 To game.Data.MapObj(0).MapHeight
                                    MoveMatrix(n, x, y) = game.EditObj.TempValue(0).Value(x, y)
                                    ' Came-from coordinates are stored as bytes, so each must lie
                                    ' in 0 to 255; otherwise CByte throws OverflowException.
                                    MoveMatrixCameFrom(n, x, y).x = CByte(game.EditObj.TempCameFrom(0).Value(x, y).x)
                                    MoveMatrixCameFrom(n, x, y).y = CByte(game.EditObj.TempCameFrom(0).Value(x, y).y)
                                    MoveMatrixCameFrom(n, x, y).map = CByte(game.EditObj.TempCameFrom(0).Value(x, y).map)
                                    MoveMatrixCameFrom(n, x, y).onmap = game.EditObj.TempCameFrom(0).Value(x, y).onmap
                                Next
                            Next
                            ' CompleteMoveMatrix runs only for units without air subformations.
                            If game.HandyFunctionsObj.HasUnitAirSF(u, False, False, False) = False Then
                                CompleteMoveMatrix(n)
                            End If
                        End If
                    End If
                End If
            End With
        Next
    End Sub

    Public Sub MakeEnemyMoveMatrix()
        Dim n As Integer
        Dim u As Integer
        Dim x As Integer
        Dim y As Integer
        Dim i As Integer
        Dim sf As Integer
        n = 0
        Dim MaxE As Int32 = EnemyMatrixUnit.GetUpperBound(0)
        ' EnemyMatrixCounter is reset before SetEnemyMatrixUnits, which counts up from it.
        EnemyMatrixCounter = 0
        For u = 0 To game.Data.UnitCounter
            With game.Data.UnitObj(u)
                ' Clearing these fields first means that TempSlot > -1 marks exactly the enemies
                ' picked in this call.
                If .PreDef = -1 AndAlso GetRegime(.Regime) <> GetGameDataTurn() Then

                    .TempSlot = -1
                    .TempX = -1
                    .TempY = -1
                End If
            End With
        Next

        ' Picks the search radius in hexes: 4 for group types 5 and up with at most one own unit
        ' in the move matrix, 16 or 10 by ProdBonus, otherwise 8.
        If GroupType(OpGroup) >= 5 And MoveMatrixCounter <= 1 Then
            SetEnemyMatrixUnits(4)
        ElseIf game.Data.RegimeObj(game.Data.Turn).ProdBonus >= 250 Then
            SetEnemyMatrixUnits(16)
        ElseIf game.Data.RegimeObj(game.Data.Turn).ProdBonus >= 100 Then
            SetEnemyMatrixUnits(10)
        Else
            SetEnemyMatrixUnits(8)
        End If
        For u = 0 To game.Data.UnitCounter
            With game.Data.UnitObj(u)
                If .PreDef = -1 AndAlso GetRegime(.Regime) <> GetGameDataTurn() AndAlso .TempSlot > -1 Then
                    n = .TempSlot
                    ' Every subformation of the enemy unit has its AP set to 0 in game.Data itself
                    ' before the prediction.
                    For sf = 0 To .SFCount
                        game.Data.SFObj(.sflist(sf)).AP = 0
                    Next
                    game.HandyFunctionsObj.MakeMovePrediction3(u, .X, .Y, 0, True, False, False, False, True, Min(.SupplyConsume, game.HandyFunctionsObj.GetAverageRdn(u)), False, False, False, False, False, False, False, 999999, 0, Nothing, 9999, Nothing)
                    For x = 0 To game.Data.MapObj(0).MapWidth
                        For y = 0 To game.Data.MapObj(0).MapHeight
                            EnemyMatrix(n, x, y) = game.EditObj.TempValue(0).Value(x, y)
                            EnemyMatrixCameFrom(n, x, y).x = CByte(game.EditObj.TempCameFrom(0).Value(x, y).x)
                            EnemyMatrixCameFrom(n, x, y).y = CByte(game.EditObj.TempCameFrom(0).Value(x, y).y)
                            EnemyMatrixCameFrom(n, x, y).map = CByte(game.EditObj.TempCameFrom(0).Value(x, y).map)
                            EnemyMatrixCameFrom(n, x, y).onmap = game.EditObj.TempCameFrom(0).Value(x, y).onmap
                        Next
                    Next
                    CompleteEnemyMoveMatrix(n)

                    ' The second prediction differs from the first only by 15 in place of 0 in one
                    ' argument. It fills EnemyMatrix2, which, unlike EnemyMatrix, is not passed
                    ' through CompleteEnemyMoveMatrix.
                    game.HandyFunctionsObj.MakeMovePrediction3(u, .X, .Y, 0, True, False, False, False, True, Min(.SupplyConsume, game.HandyFunctionsObj.GetAverageRdn(u)), False, False, False, False, False, False, False, 999999, 15, Nothing, 9999, Nothing)
                    For x = 0 To game.Data.MapObj(0).MapWidth
                        For y = 0 To game.Data.MapObj(0).MapHeight
                            EnemyMatrix2(n, x, y) = game.EditObj.TempValue(0).Value(x, y)
                            EnemyMatrix2CameFrom(n, x, y).x = CByte(game.EditObj.TempCameFrom(0).Value(x, y).x)
                            EnemyMatrix2CameFrom(n, x, y).y = CByte(game.EditObj.TempCameFrom(0).Value(x, y).y)
                            EnemyMatrix2CameFrom(n, x, y).map = CByte(game.EditObj.TempCameFrom(0).Value(x, y).map)
                            EnemyMatrix2CameFrom(n, x, y).onmap = game.EditObj.TempCameFrom(0).Value(x, y).onmap
                        Next
                    Next
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Picks the enemy units to track by flooding hex distances outward from the group. It returns
    ''' True, with no enemy picked, when the group has no HQ.
    ''' </summary>
    Public Function SetEnemyMatrixUnits(ByVal dist As Integer) As Boolean
        Dim move() As Integer
        Dim h As Integer
        Dim d As Integer
        Dim h2 As Integer
        Dim dist2 As Integer
        Dim n As Integer
        Dim slot As Integer
        Dim hex As Coordinate
        Dim noobserver As Boolean
        Dim tempdist As Integer
        Dim MaxE As Int32
        Dim x As Integer
        Dim y As Integer
        Dim u As Integer
        Dim tempt(,) As Integer

        ' tempt holds each hex's step distance from the nearest seed, with -1 meaning unreached.
        ReDim tempt(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim move(99)
        MaxE = EnemyMatrixUnit.GetUpperBound(0)
        n = 0
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                tempt(x, y) = -1
            Next
        Next
        For u = 0 To game.Data.UnitCounter
            ' Seeds at distance 0 are the hexes of the group's own on-map units that are HQs or
            ' stand where tArea is positive.
            If game.Data.UnitObj(u).PreDef = -1 And game.Data.UnitObj(u).X > -1 And GetRegime(game.Data.UnitObj(u).Regime) = GetGameDataTurn() AndAlso game.Data.UnitObj(u).aigroup = OpGroup Then
                If game.Data.UnitObj(u).IsHQ = True Or tArea(game.Data.UnitObj(u).X, game.Data.UnitObj(u).Y) > 0 Then
                    tempt(game.Data.UnitObj(u).X, game.Data.UnitObj(u).Y) = 0

                End If
            End If

        Next
        ' Without a group HQ the method stops here, so EnemyMatrixCounter keeps the caller's value
        ' and no enemy gets a TempSlot.
        slot = GetGroupHQ(OpGroup)
        If slot = -1 Then
            noobserver = True
            Return noobserver
        End If
        ' The centres of the HQ's defend and fallback areas are also seeds.
        If game.Data.UnitObj(slot).AIDefend > -1 Then
            tempt(AreaCenter(game.Data.UnitObj(slot).AIDefend).x, AreaCenter(game.Data.UnitObj(slot).AIDefend).y) = 0
        End If
        If game.Data.UnitObj(slot).AIFallback > -1 Then
            tempt(AreaCenter(game.Data.UnitObj(slot).AIFallback).x, AreaCenter(game.Data.UnitObj(slot).AIFallback).y) = 0
        End If
        ' h is a progress flag: each pass lowers it, and any newly labelled hex sets it back to 1,
        ' so the loop ends after two passes that label nothing. It also ends once tempdist reaches
        ' dist. Each pass gives the unreached neighbours of ring tempdist the label tempdist + 1,
        ' so with dist 4 hexes are labelled up to 5.
        h = 1
        tempdist = -1
        Do While h >= 0 And tempdist < dist
            h -= 1
            tempdist += 1
            For x = 0 To game.Data.MapObj(0).MapWidth
                For y = 0 To game.Data.MapObj(0).MapHeight
                    If tempt(x, y) = tempdist Then

                        d = 1
                        Do

                            hex = game.HandyFunctionsObj.HexNeighbour(x, y, 0, d)
                            If hex.onmap = True AndAlso tempt(hex.x, hex.y) = -1 Then
                                ' Road and non-road steps get the same distance.
                                If game.Data.MapObj(0).HexObj(x, y).RoadType(d - 1) > -1 Then

                                    tempt(hex.x, hex.y) = tempdist + 1
                                Else

                                    tempt(hex.x, hex.y) = tempdist + 1
                                End If
                                h = 1
                            End If
                            d += 1
                        Loop Until d > 6
                    End If
                Next
            Next
        Loop
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                ' Seed hexes (0) and unreached hexes (-1) are skipped, so enemies standing on a
                ' seed hex are never picked.
                If tempt(x, y) > 0 Then
                    For d2 As Integer = 0 To game.Data.MapObj(0).HexObj(x, y).UnitCounter
                        u = game.Data.MapObj(0).HexObj(x, y).UnitList(d2)
                        If GetRegime(game.Data.UnitObj(u).Regime) <> GetGameDataTurn() And game.HandyFunctionsObj.HasUnitAirSF(u, False, False, False) = False Then

                            ' Enemy slots fill from 1 up to the upper bound of EnemyMatrixUnit;
                            ' further enemies are ignored.
                            If EnemyMatrixCounter < MaxE And game.Data.UnitObj(u).TempType > -1 Then
                                If game.Data.UnitObj(u).IsVirtual = True Then MakeTempMovementType(u)
                                ' tempdist is reused for the move cost of landscape type
                                ' RuleVar(38) for the unit's move type, and dist2 = 60 + dist * 5
                                ' / cost; dist 8 with cost 20 gives 62. Virtual units first get a
                                ' movement type from MakeTempMovementType.
                                tempdist = game.Data.LandscapeTypeObj(CInt(game.Data.RuleVar(38))).MoveCost(game.Data.SFTypeObj(game.Data.UnitObj(u).TempType).MoveType)
                                dist2 = CInt(60 + (dist * 5) / tempdist)

                                ' A picked unit's slot number goes into its TempSlot, which
                                ' MakeEnemyMoveMatrix then reads to know where to store its
                                ' predictions.
                                If tempt(x, y) <= dist2 Then
                                    EnemyMatrixCounter += 1
                                    EnemyMatrixUnit(EnemyMatrixCounter) = u
                                    game.Data.UnitObj(u).TempSlot = EnemyMatrixCounter
                                End If
                            End If
                        End If
                    Next
                End If
            Next
        Next
        Return noobserver
    End Function


End Class
