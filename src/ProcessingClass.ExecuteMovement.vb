' Moves a unit, together with the units in its TransportList, hex by hex along a path that was
' already found. The path is read from game.EditObj.TempCameFrom, and step costs are read from
' TempValue and TempAttack, so these must already hold the search result for this unit from (x1,
' y1, map1) before the call. During the step loop the unit takes hexes, writes history, updates
' recon and zone of control, and stops early on a visible enemy, an interception or a conquest
' card. After the loop every moved unit is charged for the path to the hex where it stopped: AP,
' item losses, fuel, readiness and a new entrenchment value. For human turns the result's
' coordinate list is then widened around the path, and on AI turns or with immediateBattleExecute
' any pending battle is fought before the result is returned.
Partial Public Class ProcessingClass
    ''' <summary>
    ''' OK is False when start and target share x and y (the map is not compared), or when the
    ''' came-from chain runs past 249 steps. Otherwise OK stays True and CList holds the entered
    ''' hexes, plus the hexes gathered after the loop on human turns. BattleUnit, BattleX, BattleY
    ''' and BattleMap are set when the move ends against an enemy or an interception.
    ''' </summary>
    Public Function ExecuteMovement(ByVal unr As Integer, ByVal x1 As Integer, ByVal y1 As Integer, ByVal map1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal map2 As Integer, Optional ByVal immediateBattleExecute As Boolean = False, Optional ByVal allowHistoryForOwnRegime As Boolean = False) As OrderResult 'moves unit along its path
        Dim r, w, rog, i, ii, j, previousOwner, x, y, apUsed As Integer
        Dim sLastA, sLast As Integer
        ' Holds the path in reverse: index 0 is the target and higher indices walk back towards
        ' the start, so it has room for 250 entries.
        Dim MoveToCoords(250) As Coordinate
        Dim s, sf, re, ownerChanged As Integer
        Dim x0, y0, map0, curX, curY, curMap As Integer
        Dim temp2, temp3, temp4 As Single
        Dim temp1 As OrderResult = New OrderResult
        Dim historyText As String

        temp1.OK = False
        If x1 = x2 And y1 = y2 Then Return temp1
        ' One scratch grid per map. Entered hexes get 0, the ring pass near the end writes
        ' distances 1 to 4 from the path, and 9999 means not reached.
        Dim ValueObj() As MapMatrix2 = New MapMatrix2(game.Data.MapCounter) {}
        Dim hiddenMovementSFgoing As Boolean = False
        ' Set only when the unit has an air SF and neither a land nor a navy SF. Such a move
        ' writes history only on leaving the start hex and on reaching the target, never for the
        ' hexes in between.
        If game.HandyFunctionsObj.HasUnitAirSF(unr, False, False, False) AndAlso Not game.HandyFunctionsObj.HasUnitlandSF(unr) AndAlso Not game.HandyFunctionsObj.HasUnitNavySF(unr) Then hiddenMovementSFgoing = True
        Dim HexEnemyAdjacent As Boolean
        Dim UsableRoadLevel, RoadSlot, w2, i1, n, tpx, attType, map As Integer
        Dim CPX As Coordinate
        Dim tempSL As SimpleList
        temp1.OK = True
        tempSL = New SimpleList
        Dim onSea As Boolean
        ' Taken from the unit's position before it moves and never recomputed per step. It gates
        ' the port passenger rule inside the loop.
        onSea = game.Data.LandscapeTypeObj(game.Data.MapObj(game.Data.UnitObj(unr).Map).HexObj(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y).LandscapeType).IsSea

        For i1 = 0 To game.Data.MapCounter
            ValueObj(i1) = New MapMatrix2(game.Data.MapObj(i1).MapWidth, game.Data.MapObj(i1).MapHeight)
            For w = 0 To game.Data.MapObj(i1).MapWidth
                For r = 0 To game.Data.MapObj(i1).MapHeight
                    ValueObj(i1).Value(w, r) = 9999
                Next
            Next
        Next
        x0 = x2 : y0 = y2 : map0 = map2
        MoveToCoords(0).x = x2 : MoveToCoords(0).y = y2 : MoveToCoords(0).map = map2
        r = 0
        rog = game.Data.UnitObj(unr).Regime
' Trace for the path S, A, T: MoveToCoords(0) = T, (1) = A, (2) = S. Reaching S lowers r back to
' 1, so the move loop visits index 1 (A) and then 0 (T). A one-step move ends with r = 0.
MarkAgain:  'collect the path from the target hex back to the start hex
        If x0 = x1 And y0 = y1 And map0 = map1 Then
            r -= 1
            GoTo MarkAgainContinue
        End If
        r += 1
        ' A chain that never reaches (x1, y1, map1) would loop without end. The cap ends it with
        ' OK False before MoveToCoords runs out of room.
        If r > 249 Then
            temp1.OK = False
            Return temp1
        End If
        ' TempCameFrom is only read here. It must already be filled for this unit and start hex.
        MoveToCoords(r) = game.EditObj.TempCameFrom(map0).Value(x0, y0)
        x0 = MoveToCoords(r).x : y0 = MoveToCoords(r).y : map0 = MoveToCoords(r).map 'get "came from"-coords of this hex and use them as "hexes to come from" to find their "came from"-coords
        GoTo MarkAgain
MarkAgainContinue:

        curX = x1 : curY = y1 : curMap = map1
        ' With RuleVar(814) = 1 only index 0, the target, is entered. The hexes in between get no
        ' ownership change, no history and no interception check.
        If game.Data.RuleVar(814) = 1 Then r = 0
        ' x and y always hold the hex the unit last stood on. They are passed as the origin to
        ' UnitCausesHexOwnershipChange.
        x = curX : y = curY

        'now make units move
        If (game.Data.Product = 6 Or game.Data.Product = 7) And game.Data.RegimeObj(game.Data.Turn).AI Then
            ' tempCoords collects the start hex here and each entered hex further down, only on AI
            ' turns of these products.
            If IsNothing(game.Data.UnitObj(unr).tempCoords) Then game.Data.UnitObj(unr).tempCoords = New CoordList
            game.Data.UnitObj(unr).tempCoords.AddCoord(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, 0)
        End If
        ' Each pass enters MoveToCoords(w). Exit For ends the move early, leaving curX, curY and
        ' curMap at the last hex actually entered.
        For w = r To 0 Step -1
            ownerChanged = 0
            'find new hex
            Dim LISfacing, LISfacing2 As Integer
            Dim LISpoints As Integer
            ' LIS bookkeeping for units with no air and no navy SF. The same point value is added
            ' to the side of the departure hex that faces the next hex, and to the opposite side
            ' of the next hex.
            If game.Data.RuleVar(459) > 0 And game.Data.Product >= 6 Then
                If Not game.HandyFunctionsObj.HasUnitAirSF(unr, False, False, False) AndAlso Not game.HandyFunctionsObj.HasUnitNavySF(unr) Then
                    'new: LOS block by moving into spotted for LIS-facing placement purposes
                    LISfacing = game.HandyFunctionsObj.HexFacing(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, 0, MoveToCoords(w).x, MoveToCoords(w).y, 0) - 1
                    ' The opposite side is three steps round: side 1 gives 4, and side 4 gives 7,
                    ' which wraps to 1.
                    LISfacing2 = LISfacing + 3
                    If LISfacing2 > 5 Then LISfacing2 -= 6
                    ' Unit weight divided by RuleVar(33), rounded up. Weight 250 with RuleVar(33)
                    ' = 100 gives ceil(2.5) = 3, and moveMode 1 doubles that to 6.
                    LISpoints = CInt(Math.Ceiling(game.HandyFunctionsObj.GetUnitWeight(unr, True, False) * 1 / game.Data.RuleVar(33)))
                    If game.Data.UnitObj(unr).moveMode = 1 Then LISpoints *= 2
                    ' Both writes use map 0 whatever map the unit is on.
                    game.Data.MapObj(0).HexObj(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y).LISpoints(LISfacing) += LISpoints
                    game.Data.MapObj(0).HexObj(MoveToCoords(w).x, MoveToCoords(w).y).LISpoints(LISfacing2) += LISpoints
                End If
            End If
            ' The hex is entered when no visible enemy is there, or always for a unit with an air
            ' SF and no navy SF. Otherwise the Else branch ends the move.
            If Not game.HandyFunctionsObj.VisibleEnemyUnitsInHex(MoveToCoords(w).x, MoveToCoords(w).y, MoveToCoords(w).map, rog, True, True, False) Or (game.HandyFunctionsObj.HasUnitAirSF(unr, False, False, False) And Not game.HandyFunctionsObj.HasUnitNavySF(unr)) Then
                'new regime-gain for first hex
                previousOwner = game.Data.MapObj(MoveToCoords(w).map).HexObj(MoveToCoords(w).x, MoveToCoords(w).y).Regime
                ' Ownership can change only for units with neither an air nor a navy SF, and only
                ' on hexes not held by the regime whose turn it is. ownerChanged becomes 1 for
                ' every such hex, even one that keeps its owner, and is passed to the arrival
                ' history entry.
                If Not game.HandyFunctionsObj.HasUnitAirSF(unr, False, False, False) AndAlso Not game.HandyFunctionsObj.HasUnitNavySF(unr) AndAlso game.Data.MapObj(MoveToCoords(w).map).HexObj(MoveToCoords(w).x, MoveToCoords(w).y).Regime <> game.Data.Turn Then
                    s = 0
                    If game.Data.MapObj(MoveToCoords(w).map).HexObj(MoveToCoords(w).x, MoveToCoords(w).y).Regime = -1 Then
                        s = 1
                    Else
                        ' The hex is taken when it is unowned or when the mover's RegimeRel
                        ' towards its owner is 0. Any other relation leaves the owner as it is.
                        If game.Data.RegimeObj(rog).RegimeRel(game.Data.MapObj(MoveToCoords(w).map).HexObj(MoveToCoords(w).x, MoveToCoords(w).y).Regime) = 0 Then s = 1
                    End If
                    If s = 1 Then
                        ' Under RuleVar(840), a hex whose OrigOwner is the mover or an ally goes
                        ' back to that OrigOwner instead. LastReg, indexed by the losing owner,
                        ' records the new owner.
                        If game.Data.RuleVar(840) = 1 And game.Data.MapObj(MoveToCoords(w).map).HexObj(MoveToCoords(w).x, MoveToCoords(w).y).OrigOwner > -1 And game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.UnitObj(unr).Regime, game.Data.MapObj(MoveToCoords(w).map).HexObj(MoveToCoords(w).x, MoveToCoords(w).y).OrigOwner, False) Then
                            If unr > -1 Then game.HandyFunctionsObj.UnitCausesHexOwnershipChange(game.Data.UnitObj(unr).Regime, MoveToCoords(w).x, MoveToCoords(w).y, x, y)
                            game.Data.MapObj(MoveToCoords(w).map).HexObj(MoveToCoords(w).x, MoveToCoords(w).y).LastReg(game.Data.MapObj(MoveToCoords(w).map).HexObj(MoveToCoords(w).x, MoveToCoords(w).y).Regime) = game.Data.MapObj(MoveToCoords(w).map).HexObj(MoveToCoords(w).x, MoveToCoords(w).y).OrigOwner
                            game.Data.MapObj(MoveToCoords(w).map).HexObj(MoveToCoords(w).x, MoveToCoords(w).y).Regime = game.Data.MapObj(MoveToCoords(w).map).HexObj(MoveToCoords(w).x, MoveToCoords(w).y).OrigOwner
                        Else
                            If unr > -1 Then game.HandyFunctionsObj.UnitCausesHexOwnershipChange(game.Data.UnitObj(unr).Regime, MoveToCoords(w).x, MoveToCoords(w).y, x, y)
                            ' Otherwise the hex goes to the turn regime's UberRegime when it has
                            ' one, else to the turn regime itself. A FuzzyBlock of 1 becomes 2.
                            If game.Data.RegimeObj(game.Data.Turn).UberRegime > -1 Then game.Data.MapObj(MoveToCoords(w).map).HexObj(MoveToCoords(w).x, MoveToCoords(w).y).Regime = game.Data.RegimeObj(game.Data.Turn).UberRegime Else game.Data.MapObj(MoveToCoords(w).map).HexObj(MoveToCoords(w).x, MoveToCoords(w).y).Regime = game.Data.Turn
                            If game.Data.MapObj(MoveToCoords(w).map).HexObj(MoveToCoords(w).x, MoveToCoords(w).y).FuzzyBlock = 1 Then game.Data.MapObj(MoveToCoords(w).map).HexObj(MoveToCoords(w).x, MoveToCoords(w).y).FuzzyBlock = 2
                        End If
                        ' A captured location loses its HQ and all four production slots. If its
                        ' type has AutoProd, slot 0 restarts on that item at 100 percent, and the
                        ' production forecast is then recomputed.
                        If game.Data.MapObj(MoveToCoords(w).map).HexObj(MoveToCoords(w).x, MoveToCoords(w).y).Location > -1 Then
                            game.Data.LocObj(game.Data.MapObj(MoveToCoords(w).map).HexObj(MoveToCoords(w).x, MoveToCoords(w).y).Location).HQ = -1
                            For ii = 0 To 3
                                game.Data.LocObj(game.Data.MapObj(MoveToCoords(w).map).HexObj(MoveToCoords(w).x, MoveToCoords(w).y).Location).Production(ii) = -1
                                game.Data.LocObj(game.Data.MapObj(MoveToCoords(w).map).HexObj(MoveToCoords(w).x, MoveToCoords(w).y).Location).ProdPercent(ii) = 0
                                game.Data.LocObj(game.Data.MapObj(MoveToCoords(w).map).HexObj(MoveToCoords(w).x, MoveToCoords(w).y).Location).ProdPointRemainder(ii) = 0
                            Next
                            If game.Data.RuleVar(898) > 0 Then game.Data.LocObj(game.Data.MapObj(MoveToCoords(w).map).HexObj(MoveToCoords(w).x, MoveToCoords(w).y).Location).StructuralPts = 0
                            If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(MoveToCoords(w).map).HexObj(MoveToCoords(w).x, MoveToCoords(w).y).Location).Type).AutoProd > -1 Then
                                game.Data.LocObj(game.Data.MapObj(MoveToCoords(w).map).HexObj(MoveToCoords(w).x, MoveToCoords(w).y).Location).Production(0) = game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(MoveToCoords(w).map).HexObj(MoveToCoords(w).x, MoveToCoords(w).y).Location).Type).AutoProd
                                game.Data.LocObj(game.Data.MapObj(MoveToCoords(w).map).HexObj(MoveToCoords(w).x, MoveToCoords(w).y).Location).ProdPercent(0) = 100
                                game.HandyFunctionsObj.UpgradeProduction(game.Data.MapObj(MoveToCoords(w).map).HexObj(MoveToCoords(w).x, MoveToCoords(w).y).Location)
                            End If
                            LocationProductionPrognosis()
                        End If
                    End If

                    ownerChanged = 1
                    '/end new: regime-gain for first hex

                End If

                'new: store apcost for every SF on their relative enter-cost for movement antimicromanagementscript-usage
                Dim apDiff As Integer
                ' SFCount and the other counters are inclusive upper indices, so -1 means empty
                ' and the loop does not run.
                For i = 0 To game.Data.UnitObj(unr).SFCount
                    sf = game.Data.UnitObj(unr).SFList(i)
                    ' The preview uses the unit's position before this step, so apDiff is the cost
                    ' of this single step for the SF's move type and theater. Only the x field of
                    ' the result is used.
                    apDiff = game.HandyFunctionsObj.MoveApCostPreview2(x1, y1, game.Data.Turn, game.Data.SFTypeObj(game.Data.SFObj(sf).Type).MoveType, game.Data.SFTypeObj(game.Data.SFObj(sf).Type).Theater, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, MoveToCoords(w).x, MoveToCoords(w).y, MoveToCoords(w).map, False, False, False, False, False, False, False, False, False, game.Data.SFTypeObj(game.Data.SFObj(sf).Type).MoveRedux, False, False, False, False, -1, 0, -1, 0, 0, -1, False, False, False, False, 0, 1.0F, 0, 0).x
                    If game.Data.SFTypeObj(game.Data.SFObj(sf).Type).Theater = 2 Then apDiff = CInt(apDiff / 2)
                    ' Theater 2 SFs record half the cost, and any result above 4000 is stored as
                    ' 0, so that step adds nothing to the value the fuel step reads.
                    If apDiff > 4000 Then apDiff = 0
                    ' tempSL is keyed by SF number. FindWeight reads it back per SF in the fuel
                    ' step after the loop.
                    tempSL.AddWeight(game.Data.UnitObj(unr).SFList(i), apDiff, 0, 0, 0, 0, 0, True, False, False)
                Next

                Dim trp As Integer
                ' SFs of transported units are recorded too, because those units are charged the
                ' same way after the loop.
                For trp = 0 To game.Data.UnitObj(unr).TransportCounter
                    tpx = game.Data.UnitObj(unr).TransportList(trp)
                    For i = 0 To game.Data.UnitObj(tpx).SFCount
                        sf = game.Data.UnitObj(tpx).SFList(i)
                        apDiff = game.HandyFunctionsObj.MoveApCostPreview2(x1, y1, game.Data.Turn, game.Data.SFTypeObj(game.Data.SFObj(sf).Type).MoveType, game.Data.SFTypeObj(game.Data.SFObj(sf).Type).Theater, game.Data.UnitObj(tpx).X, game.Data.UnitObj(tpx).Y, game.Data.UnitObj(tpx).Map, MoveToCoords(w).x, MoveToCoords(w).y, MoveToCoords(w).map, False, False, False, False, False, False, False, False, False, game.Data.SFTypeObj(game.Data.SFObj(sf).Type).MoveRedux, False, False, False, False, -1, 0, -1, 0, 0, -1, False, False, False, False, 0, 1.0F, 0, 0).x
                        If game.Data.SFTypeObj(game.Data.SFObj(sf).Type).Theater = 2 Then apDiff = CInt(apDiff / 2)
                        If apDiff > 4000 Then apDiff = 0
                        tempSL.AddWeight(game.Data.UnitObj(tpx).SFList(i), apDiff, 0, 0, 0, 0, 0, True, False, False)
                    Next
                Next
                '/end new: store apcost for every SF on their relative enter-cost for movement antimicromanagementscript-usage
                'update unit's position
                game.Data.MapObj(curMap).HexObj(curX, curY).RemoveUnitFromList(unr) 'take unit out of ex-hex
                For ii = 0 To game.Data.UnitObj(unr).TransportCounter  'take transported units out of ex-hex
                    game.Data.MapObj(curMap).HexObj(curX, curY).RemoveUnitFromList(game.Data.UnitObj(unr).TransportList(ii))
                Next

                game.Data.StepNr += 1 'compatibility to online play: each step gets a number as identifier
                historyText = game.Data.UnitObj(unr).Name & " moves..."
                ' Visible movers write departure history on every step. A hidden air-only mover
                ' writes it only on the first step, from (x1, y1, map1).
                If Not hiddenMovementSFgoing Or (curX = x1 And curY = y1 And curMap = map1) Then game.HandyFunctionsObj.HistoryAddHex(curX, curY, curMap, rog, 2, 0, unr, Nothing, -1, historyText, -1, -1, allowHistoryForOwnRegime, "Unknown unit moves...", "Unseen unit moves...")

                ' With RuleVar(881), passengers lose all AP when their carrier leaves a port hex,
                ' if the move began on a non-sea hex.
                If game.Data.UnitObj(unr).PassengerCounter > -1 AndAlso game.Data.RuleVar(881) > 0 AndAlso game.HandyFunctionsObj.IsHexPort(curX, curY, curMap) And Not onSea Then
                    ' PassengerList is separate from TransportList. Passengers are not moved by
                    ' this code; every SF they have only gets Ap set to 0.
                    For i = 0 To game.Data.UnitObj(unr).PassengerCounter
                        sf = game.Data.UnitObj(unr).PassengerList(i)
                        For ii = 0 To game.Data.UnitObj(sf).SFCount
                            game.Data.SFObj(game.Data.UnitObj(sf).SFList(ii)).Ap = 0
                        Next
                    Next
                End If
                ' Transported units leave the same old hex and enter the same new hex as the
                ' carrier, so the stack stays together.
                For ii = 0 To game.Data.UnitObj(unr).TransportCounter 'put unit into complete new hex
                    game.Data.MapObj(MoveToCoords(w).map).HexObj(MoveToCoords(w).x, MoveToCoords(w).y).AddUnitToList(game.Data.UnitObj(unr).TransportList(ii)) 'put another unit out of passenger list into the new hex (if it was in fact not a convoy-move)
                Next
                game.Data.MapObj(MoveToCoords(w).map).HexObj(MoveToCoords(w).x, MoveToCoords(w).y).AddUnitToList(unr)
                If (game.Data.Product = 6 Or game.Data.Product = 7) And game.Data.RegimeObj(game.Data.Turn).AI Then game.Data.UnitObj(unr).tempCoords.AddCoord(MoveToCoords(w).x, MoveToCoords(w).y, 0)

                'record old x and y, important for reccon and zoc-update
                Dim xold, yold As Integer
                ' The old coordinates must be read before X and Y are overwritten.
                ' SetHexReconAndZOCUnitMoves gets them together with curMap, which still names the
                ' map of the hex left.
                xold = game.Data.UnitObj(unr).X : yold = game.Data.UnitObj(unr).Y
                game.Data.UnitObj(unr).X = MoveToCoords(w).x : game.Data.UnitObj(unr).Y = MoveToCoords(w).y : game.Data.UnitObj(unr).Map = MoveToCoords(w).map
                game.HandyFunctionsObj.SetHexReconAndZOCUnitMoves(xold, yold, curMap, MoveToCoords(w).x, MoveToCoords(w).y, MoveToCoords(w).map, game.Data.UnitObj(unr).Regime, unr, True, True, True, 0)

                'reset airsf counter for 'fire rule'
                Dim cu As Integer
                ' Historical variables 55 to 59 are cleared on every step. A unit whose Historical
                ' is -1 is skipped.
                If game.EventRelatedObj.Helper_AirEnabled() Then
                    cu = game.Data.UnitObj(unr).Historical
                    If cu > -1 Then
                        game.Data.HistoricalUnitObj(cu).SetHisVarValue(55, 0)
                        game.Data.HistoricalUnitObj(cu).SetHisVarValue(56, 0)
                        game.Data.HistoricalUnitObj(cu).SetHisVarValue(57, 0)
                        game.Data.HistoricalUnitObj(cu).SetHisVarValue(58, 0)
                        game.Data.HistoricalUnitObj(cu).SetHisVarValue(59, 0)
                    End If
                End If

                ' Each transported unit gets its own position update and its own recon and
                ' zone-of-control refresh, using its own regime.
                For ii = 0 To game.Data.UnitObj(unr).TransportCounter 'put another unit out of passenger list into the new hex (if it was in fact not a convoy-move)
                    cu = game.Data.UnitObj(unr).TransportList(ii)
                    xold = game.Data.UnitObj(cu).X : yold = game.Data.UnitObj(cu).Y
                    game.Data.UnitObj(cu).X = MoveToCoords(w).x : game.Data.UnitObj(cu).Y = MoveToCoords(w).y : game.Data.UnitObj(cu).Map = MoveToCoords(w).map
                    game.HandyFunctionsObj.SetHexReconAndZOCUnitMoves(xold, yold, curMap, MoveToCoords(w).x, MoveToCoords(w).y, MoveToCoords(w).map, game.Data.UnitObj(cu).Regime, cu, True, True, True, 0)
                Next

                ' Visible movers write arrival history on every step. A hidden air-only mover
                ' writes it only on reaching (x2, y2, map2).
                If Not hiddenMovementSFgoing Or (MoveToCoords(w).x = x2 And MoveToCoords(w).y = y2 And MoveToCoords(w).map = map2) Then
                    historyText = game.Data.UnitObj(unr).Name & " moves..."
                    game.HandyFunctionsObj.HistoryAddHex(MoveToCoords(w).x, MoveToCoords(w).y, MoveToCoords(w).map, rog, 2, ownerChanged, unr, Nothing, -1, historyText, -1, -1, allowHistoryForOwnRegime, "Unknown unit moves...", "Unseen unit moves...")
                End If
                '-------------------------
                curX = MoveToCoords(w).x : curY = MoveToCoords(w).y : curMap = MoveToCoords(w).map
                ' The 0 seeds the ring pass near the end, which grows distances outward from every
                ' entered hex.
                ValueObj(curMap).Value(curX, curY) = 0
                temp1.CList.AddCoord(curX, curY, curMap)

                'check new battle-rule if moving stack gets attacked every hex by free-fire ('overwatch')
                If game.Data.RuleVar(428) > 0 AndAlso game.HandyFunctionsObj.CheckIfIntercepted(unr, MoveToCoords(w).x, MoveToCoords(w).y) Then
                    temp1.BattleUnit = unr
                    temp1.BattleX = MoveToCoords(w).x : temp1.BattleY = MoveToCoords(w).y : temp1.BattleMap = MoveToCoords(w).map
                    temp1.BattleIntercept = True 'stop moving 'through' free-fire intercepted hex
                    Exit For 'not go on moving in this case
                End If

                ' Land or navy units entering a card hex trigger the card. A human previous owner
                ' gets it queued in DoCardSlot. An AI previous owner is skipped here and handled
                ' after the battle block. An unowned hex queues nothing.
                If game.Data.MapObj(curMap).HexObj(curX, curY).CardUponConquest > -1 And (game.HandyFunctionsObj.HasUnitlandSF(unr) Or game.HandyFunctionsObj.HasUnitNavySF(unr)) Then  'play conquest-card automatically
                    game.EditObj.AreaX = curX : game.EditObj.AreaY = curY : game.EditObj.AreaMap = curMap
                    If previousOwner > -1 Then
                        If game.Data.RegimeObj(previousOwner).AI Then GoTo SkipConquestCard
                        game.EditObj.DoCardSlot = game.Data.MapObj(curMap).HexObj(curX, curY).CardUponConquest 'autoplayed cards mustnt immediately be called
                    End If
SkipConquestCard:
                    'directly initiate combat here, so the battlefield does not extend into the second hex
                    x2 = curX : y2 = curY : map2 = curMap
                    Exit For
                End If
            Else
                ' The unit stays on the hex before the blocked one: the start when the first step
                ' is blocked, otherwise MoveToCoords(w + 1), the hex entered on the previous pass.
                ' Later charges use that hex.
                If w = r Then
                    x2 = x1 : y2 = y1 : map2 = map1
                Else
                    x2 = MoveToCoords(w + 1).x : y2 = MoveToCoords(w + 1).y : map2 = MoveToCoords(w + 1).map
                End If
                ' This query differs from the first only in its fifth argument. When it finds
                ' nothing, the blocked hex becomes the battle target. On a sea hex with
                ' RuleVar(326) = 0, 25 is added to the stopping hex's cost instead and no battle
                ' is set.
                If Not game.HandyFunctionsObj.VisibleEnemyUnitsInHex(MoveToCoords(w).x, MoveToCoords(w).y, MoveToCoords(w).map, rog, False, True, False) Then 'not full stop for vissible enemies first hex: moves on until there is absolutely nothing visible in the way anymore, or in next hex
                    If game.Data.LandscapeTypeObj(game.Data.MapObj(MoveToCoords(w).map).HexObj(MoveToCoords(w).x, MoveToCoords(w).y).LandscapeType).IsSea And game.Data.RuleVar(326) = 0 Then
                        game.EditObj.TempValue(map2).Value(x2, y2) += 25
                    Else
                        temp1.BattleUnit = unr
                        temp1.BattleX = MoveToCoords(w).x : temp1.BattleY = MoveToCoords(w).y : temp1.BattleMap = MoveToCoords(w).map
                    End If
                    ' Unless RuleVar(431) is at least 1, the blocked hex's MaxRecon becomes 999.
                    ' Each allied regime other than the turn regime then has its ReconPts there
                    ' raised to MaxRecon.
                    If game.Data.RuleVar(431) < 1 Then game.Data.MapObj(MoveToCoords(w).map).HexObj(MoveToCoords(w).x, MoveToCoords(w).y).MaxRecon = 999
                    For i = 0 To game.Data.RegimeCounter
                        If i <> game.Data.Turn AndAlso game.HandyFunctionsObj.IsAlliedOrSelf(i, game.Data.Turn, True) AndAlso (game.Data.MapObj(MoveToCoords(w).map).HexObj(MoveToCoords(w).x, MoveToCoords(w).y).MaxRecon > game.Data.MapObj(MoveToCoords(w).map).HexObj(MoveToCoords(w).x, MoveToCoords(w).y).ReconPts(i)) Then
                            game.Data.MapObj(MoveToCoords(w).map).HexObj(MoveToCoords(w).x, MoveToCoords(w).y).ReconPts(i) = game.Data.MapObj(MoveToCoords(w).map).HexObj(MoveToCoords(w).x, MoveToCoords(w).y).MaxRecon
                        End If
                    Next
                    Exit For 'stop at first hex with visible enemy units
                End If
                ' A blocked hex always ends the move, whether or not a battle was set.
                Exit For
            End If
            ' Keeps x and y as the origin for the next step's ownership change.
            x = MoveToCoords(w).x : y = MoveToCoords(w).y
        Next w

        ' i = -1 charges the moving unit, saved in sLastA, and each later i charges one
        ' transported unit. unr is reassigned on each pass and restored after the loop.
        sLastA = unr
        For i = -1 To game.Data.UnitObj(sLastA).TransportCounter
            If i = -1 Then unr = sLastA
            If i > -1 Then unr = game.Data.UnitObj(sLastA).TransportList(i)

            game.Data.UnitObj(unr).DidMove = True
            game.Data.UnitObj(unr).apReserve = 0
            ' Every moved unit loses its AP reserve and its Spotted and Identified flags.
            game.Data.UnitObj(unr).Spotted = False
            game.Data.UnitObj(unr).Identified = False
            If game.Data.UnitObj(unr).SFCount > -1 Then
                ' TempValue at (x2, y2, map2) is the path cost to the hex the unit stopped on,
                ' which may have been moved back inside the loop. Every SF below is charged this
                ' same value.
                game.Data.UnitObj(unr).MoveAPSpent += game.EditObj.TempValue(map2).Value(x2, y2) 'Unit / convoy moves
                'load-on calculations for transport type convoy / standard unit and moving units
                Dim loadSL As SimpleList
                Dim s1, z, z1, sfType, sfNr As Integer
                loadSL = New SimpleList
                ' loadSL lists this unit's SFs with CarryCap above 0. As the cross-loading step
                ' reads it, Weight is the free capacity (CarryCap × Qty), Data1 the readiness loss
                ' (doubled on forced march) and Data3 the type. Empty entries are dropped and the
                ' rest ordered on Data5.
                If game.Data.Product >= 5 Then
                    For s = 0 To game.Data.UnitObj(unr).SFCount
                        s1 = game.Data.UnitObj(unr).SFList(s)
                        If s1 <> sLast Then
                            sfType = game.Data.SFObj(s1).Type
                            If game.Data.SFTypeObj(sfType).CarryCap > 0 Then
                                z1 = game.Data.SFTypeObj(sfType).ReadinessLoss
                                If game.Data.UnitObj(unr).moveMode = 1 Then z1 *= 2 'forced march
                                loadSL.Add(s1, game.Data.SFTypeObj(sfType).CarryCap * game.Data.SFObj(s1).Qty, z1, game.Data.SFTypeObj(sfType).CarryCap, sfType, 0, z1, False, False)    'add sftype with selected data
                            End If
                        End If
                    Next
                    loadSL.removeWeight0orLower()
                    loadSL.SortOnData5()
                End If

                ' SFs are charged in list order. Carrier capacity used up in loadSL by an earlier
                ' SF is not available to later ones.
                For sfNr = 0 To game.Data.UnitObj(unr).SFCount
                    sLast = game.Data.UnitObj(unr).SFList(sfNr)
                    ii = game.Data.SFObj(sLast).Type
                    HexEnemyAdjacent = True
                    ' The flag is reused here: a theater 2 SF in a unit that also has a navy SF
                    ' skips the AP, item, fuel and readiness charges, but still gets its
                    ' entrenchment reset.
                    If game.Data.SFTypeObj(ii).Theater = 2 AndAlso game.HandyFunctionsObj.HasUnitNavySF(unr) Then HexEnemyAdjacent = False
                    If HexEnemyAdjacent Then
                        ' Under RuleVar(321), any SF of a human regime that moves loses all EP.
                        If game.Data.RuleVar(321) = 1 And Not game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).AI Then
                            game.Data.SFObj(sLast).EP = 0
                        End If
                        game.Data.SFObj(sLast).Ap -= game.EditObj.TempValue(map2).Value(x2, y2)
                        'Item losses
                        If game.Data.RuleVar(407) > 0 Then
                            Dim travelTime, travelTimeLoss As Integer
                            Dim x3 As Coordinate = Nothing
                            travelTime = 0
                            x3.x = x2
                            x3.y = y2
                            x3 = game.EditObj.TempCameFrom(0).Value(x3.x, x3.y)
                            While x3.onmap
                                travelTime += 1
                                x3 = game.EditObj.TempCameFrom(0).Value(x3.x, x3.y)
                                If travelTime > 99 Then
                                    travelTime = 100
                                    Exit While
                                End If
                            End While
                            If travelTime > 0 Then
                                ' SFTypeVar at index RuleVar(407) gives the item type to remove,
                                ' and the next index gives the loss rate per item. UsableRoadLevel
                                ' and RoadSlot are reused to hold these two values.
                                UsableRoadLevel = game.Data.SFTypeObj(ii).SFTypeVar(CInt(game.Data.RuleVar(407)))
                                RoadSlot = game.Data.SFTypeObj(ii).SFTypeVar(CInt(game.Data.RuleVar(407) + 1))
                                If UsableRoadLevel > 0 And RoadSlot > 0 Then
                                    If game.Data.SFTypeObj(ii).Theater = 2 Then
                                        travelTimeLoss = CInt(Math.Ceiling(game.Data.SFObj(sLast).Qty * RoadSlot * travelTime / 20))
                                        temp2 = game.Data.SFObj(sLast).Qty * RoadSlot * travelTime / 20
                                    Else
                                        travelTimeLoss = CInt(Math.Ceiling(game.Data.SFObj(sLast).Qty * RoadSlot * travelTime / 10))
                                        temp2 = game.Data.SFObj(sLast).Qty * RoadSlot * travelTime / 10
                                    End If
                                    ' Random rounding. Qty 3, rate 1 and travelTime 5 give 1.5, so
                                    ' temp3 = 2 - 1.5 = 0.5. The unit loses 2 when Rnd is above
                                    ' 0.5, else 1, which averages 1.5. A whole value such as 2.0
                                    ' gives temp3 = 0 and almost always loses exactly 2.
                                    temp3 = travelTimeLoss - temp2
                                    If Rnd() > temp3 Then
                                        'lose
                                        If travelTimeLoss > 0 Then
                                            game.Data.UnitObj(unr).items.list.RemoveWeight(UsableRoadLevel, travelTimeLoss, 0, 0, 0, 0, 0, True, False)
                                        End If
                                    Else
                                        'lose
                                        travelTimeLoss = CInt(Math.Floor(temp2))
                                        If travelTimeLoss > 0 Then
                                            game.Data.UnitObj(unr).items.list.RemoveWeight(UsableRoadLevel, travelTimeLoss, 0, 0, 0, 0, 0, True, False)
                                        End If
                                    End If
                                End If
                            End If
                            If IsNothing(game.Data.UnitObj(unr).items) Then game.Data.UnitObj(unr).items = New ItemList
                            game.Data.UnitObj(unr).items.list.removeWeight0orLower()
                        End If
                        '/Item losses
                        w = tempSL.FindWeight(sLast, -1, -1, -1, -1, -1)
                        If game.Data.UnitObj(unr).FreeCombatX = x2 And game.Data.UnitObj(unr).FreeCombatY = y2 Then w = 0

                        'fuel consumption
                        If game.Data.SFTypeObj(ii).FuelForMove > 0 And game.Data.SFTypeObj(ii).FuelRegimeVar > -1 Then
                            If game.Data.RuleVar(435) > 0 Then
                                ' Under RuleVar(435) fuel comes from the unit's own Fuel. re is
                                ' FuelForMove × w / 10, raised to FuelForMove when w > 0, then
                                ' multiplied by Qty. FuelForMove 2 and w 30 give 6, times Qty 4
                                ' gives 24. w 3 gives CInt(0.6) = 1, raised to 2, so 8. w = 0
                                ' charges nothing, and Fuel is floored at 0.
                                re = CInt(game.Data.SFTypeObj(ii).FuelForMove * (w / 10))
                                x = game.Data.SFTypeObj(ii).FuelRegimeVar
                                If game.Data.SFTypeObj(ii).FuelForMove > re And w > 0 Then re = game.Data.SFTypeObj(ii).FuelForMove
                                re *= game.Data.SFObj(sLast).Qty
                                game.Data.UnitObj(unr).Fuel -= re
                                If game.Data.UnitObj(unr).Fuel < 0 Then game.Data.UnitObj(unr).Fuel = 0
                                game.Data.UnitObj(unr).FuelUsedMove += re
                            Else
                                ' Otherwise fuel comes from the regime's RegimeSlot j, only when w
                                ' > 0. Under RuleVar(949), j is remapped from the start hex. When
                                ' the stock is short, whatever remains is taken, so the slot ends
                                ' at 0 and FuelUsedMove records only what was taken.
                                If w > 0 Then
                                    re = CInt(game.Data.SFTypeObj(ii).FuelForMove * (w / 10))
                                    j = game.Data.SFTypeObj(ii).FuelRegimeVar
                                    If game.Data.RuleVar(949) > 0 Then
                                        j = game.HandyFunctionsObj.GetFuelSlot949(j, x1, y1)
                                    End If
                                    If game.Data.SFTypeObj(ii).FuelForMove > re Then re = game.Data.SFTypeObj(ii).FuelForMove
                                    re *= game.Data.SFObj(sLast).Qty
                                    If game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).RegimeSlot(j) >= re Then
                                        game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).RegimeSlot(j) -= re
                                        game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).TempRegimeSlotPredict(j) -= re
                                        game.Data.UnitObj(unr).FuelUsedMove += re
                                    Else
                                        re = game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).RegimeSlot(j)
                                        game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).RegimeSlot(j) -= re
                                        game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).TempRegimeSlotPredict(j) -= re
                                        game.Data.UnitObj(unr).FuelUsedMove += re
                                    End If
                                End If
                            End If
                        End If
                        '/fuel consumption

                        'readiness loss
                        temp4 = game.Data.SFTypeObj(game.Data.SFObj(sLast).Type).ReadinessLoss * (game.EditObj.TempValue(map2).Value(x2, y2) / 100)
                        If game.Data.UnitObj(unr).moveMode = 1 Then temp4 *= 2 'forced march

                        'cross-loading
                        apUsed = CInt(Int(temp4))
                        ' Cross-loading can lower the rate. re and x both start as this SF's total
                        ' weight, Weight × Qty.
                        If game.Data.Product >= 5 Then
                            z = 0
                            z1 = 0
                            re = game.Data.SFTypeObj(game.Data.SFObj(sLast).Type).Weight * game.Data.SFObj(sLast).Qty
                            x = game.Data.SFTypeObj(game.Data.SFObj(sLast).Type).Weight * game.Data.SFObj(sLast).Qty

                            ' For an attached unit, the rate becomes the Qty-weighted average
                            ' ReadinessLoss of the carrier SFs of the unit it is attached to,
                            ' doubled per item if that unit is on forced march. Two items at 4 and
                            ' one at 10 give (8 + 10) / 3 = 6, so cost 50 gives 3. This replaces
                            ' the SF's own rate even when it is higher; with no carriers nothing
                            ' changes.
                            If game.Data.UnitObj(unr).attachedTo > -1 Then
                                w2 = game.Data.UnitObj(unr).attachedTo

                                RoadSlot = 0
                                UsableRoadLevel = 0
                                For n = 0 To game.Data.UnitObj(w2).SFCount
                                    attType = game.Data.SFObj(game.Data.UnitObj(w2).SFList(n)).Type
                                    i1 = game.Data.SFObj(game.Data.UnitObj(w2).SFList(n)).Qty
                                    If game.Data.SFTypeObj(attType).CarryCap > 0 Then
                                        RoadSlot += game.Data.SFTypeObj(attType).ReadinessLoss * i1
                                        If game.Data.UnitObj(w2).moveMode = 1 Then RoadSlot += game.Data.SFTypeObj(attType).ReadinessLoss * i1 'forced march
                                        UsableRoadLevel += i1
                                    End If
                                Next
                                If UsableRoadLevel > 0 Then
                                    RoadSlot = CInt(RoadSlot / UsableRoadLevel)
                                    temp4 = RoadSlot * (game.EditObj.TempValue(map2).Value(x2, y2) / 100)
                                    apUsed = CInt(Int(temp4))
                                End If
                            Else
                                ' Otherwise a non-carrier SF is loaded onto this unit's carriers
                                ' that have free capacity, can carry at least one of its items,
                                ' and have a lower readiness loss than its own.
                                If game.Data.SFTypeObj(game.Data.SFObj(sLast).Type).CarryCap < 1 Then
                                    For n = 0 To loadSL.Counter
                                        If x > 0 And loadSL.Weight(n) > 0 And game.Data.SFTypeObj(loadSL.Data3(n)).CarryCap >= game.Data.SFTypeObj(game.Data.SFObj(sLast).Type).Weight Then
                                            RoadSlot = game.Data.SFTypeObj(game.Data.SFObj(sLast).Type).ReadinessLoss   'min. speed (alone)
                                            If game.Data.UnitObj(unr).moveMode = 1 Then RoadSlot *= 2 'forced march
                                            If RoadSlot > loadSL.Data1(n) Then

                                                If loadSL.Weight(n) < x Then   'e.g.1000 < 3000
                                                    'alles uebergeben 1000
                                                    z1 += loadSL.Weight(n) * loadSL.Data1(n) 'z1 = 2000 'readi * weight
                                                    z += loadSL.Weight(n)   'z 1000
                                                    x -= loadSL.Weight(n)   'x 2000
                                                    loadSL.Weight(n) = 0    'slist = 0 "fully loaded"
                                                Else    '2000 > 3000
                                                    'rest 3000 - 2000 = 1000 additional object
                                                    z1 += x * loadSL.Data1(n)
                                                    z += x
                                                    loadSL.Weight(n) -= x 'slist = 1000 remain freightspace
                                                    x = 0
                                                End If
                                            End If
                                        End If
                                    Next
                                    ' The loaded part's rate is the weighted carrier average z1 /
                                    ' z, used only if it is below the SF's own rate. With x = 3000
                                    ' and one carrier of 1000 at rate 2, z1 / z = 2000 / 1000 = 2.
                                    ' The 2000 left unloaded does not raise it.
                                    If z1 > 0 Then
                                        RoadSlot = CInt(z1 / z) 'weigth-load influence for loader
                                        UsableRoadLevel = game.Data.SFTypeObj(game.Data.SFObj(sLast).Type).ReadinessLoss
                                        If game.Data.UnitObj(unr).moveMode = 1 Then UsableRoadLevel *= 2 'forced march
                                        If RoadSlot < UsableRoadLevel Then
                                            temp4 = RoadSlot * (game.EditObj.TempValue(map2).Value(x2, y2) / 100)
                                            apUsed = CInt(Int(temp4))
                                        End If
                                    End If
                                End If
                            End If
                        End If

                        ' The leftover fraction becomes one more point with that probability, so
                        ' 3.5 gives 3, plus 1 half of the time.
                        temp4 -= apUsed
                        If temp4 > 0 Then
                            If Rnd() < temp4 Then apUsed += 1
                        End If

                        ' Humans, or every regime when RuleVar(995) = 0, lose the full amount. In
                        ' the Else branch the regime is AI, so the inner test always holds and the
                        ' loss is halved and rounded by CInt. Rdn 80 and loss 3 give 78.5, which
                        ' CInt rounds to the even 78.
                        If Not game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).AI Or game.Data.RuleVar(995) = 0 Then
                            game.Data.SFObj(sLast).Rdn -= apUsed
                        Else
                            If game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).AI Or game.Data.RuleVar(995) = 2 Then
                                game.Data.SFObj(sLast).Rdn = CInt(game.Data.SFObj(sLast).Rdn - apUsed / 2)
                            End If
                        End If

                        ' Readiness is floored at RuleVar(60) and Ap at 0.
                        If game.Data.SFObj(sLast).Rdn < game.Data.RuleVar(60) Then game.Data.SFObj(sLast).Rdn = CInt(game.Data.RuleVar(60))
                        If game.Data.SFObj(sLast).Ap < 0 Then game.Data.SFObj(sLast).Ap = 0
                        'entrench-bonus
                    End If
                    ' When the unit stopped on a hex other than its start and the cost there is
                    ' not negative, each SF's entrenchment is reset. The value is the landscape's
                    ' DefBonus for the SF's UnitGroup, plus the DefBonus of the location's picture
                    ' landscape if there is one. initialEntrench takes the same value.
                    If game.EditObj.TempValue(map2).Value(x2, y2) >= 0 And Not (x2 = x1 And y2 = y1 And map2 = map1) Then
                        j = game.Data.MapObj(map2).HexObj(x2, y2).LandscapeType
                        w = CInt(game.Data.LandscapeTypeObj(j).DefBonus(game.Data.SFTypeObj(ii).UnitGroup))
                        If game.Data.MapObj(map2).HexObj(x2, y2).Location > -1 Then
                            If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(map2).HexObj(x2, y2).Location).Type).PictureLT > -1 Then
                                w = CInt(w + game.Data.LandscapeTypeObj(game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(map2).HexObj(x2, y2).Location).Type).PictureLT).DefBonus(game.Data.SFTypeObj(ii).UnitGroup))
                            End If
                        End If
                        game.Data.SFObj(sLast).CurrentEntrench = w
                        game.Data.SFObj(sLast).initialEntrench = game.Data.SFObj(sLast).CurrentEntrench
                    End If
                Next sfNr
            End If
            ' The FreeCombat coordinates, read in the fuel step, are cleared for every moved unit.
            game.Data.UnitObj(unr).FreeCombatX = -1 : game.Data.UnitObj(unr).FreeCombatY = -1 : game.Data.UnitObj(unr).FreeCombatMap = -1
        Next i
        unr = sLastA

        ' Only human turns without immediate execution widen CList around the path.
        If game.Data.RegimeObj(game.Data.Turn).AI = False And immediateBattleExecute = False Then 'update only within a certain radius

            Dim maxrad As Integer = 3
            ' maxrad is 3 unless RuleVar(419) and RuleVar(422) are both positive, in which case it
            ' is RuleVar(422).
            If game.Data.RuleVar(419) > 0 Then If game.Data.RuleVar(422) > 0 Then maxrad = CInt(Val(game.Data.RuleVar(422)))
            Dim minX, maxX, minY, maxY As Integer
            minX = 9999 : maxX = 0 : minY = 9999 : maxY = 0
            For i = 0 To temp1.CList.counter
                If temp1.CList.coord(i).x < minX Then minX = temp1.CList.coord(i).x
                If temp1.CList.coord(i).x > maxX Then maxX = temp1.CList.coord(i).x
                If temp1.CList.coord(i).y < minY Then minY = temp1.CList.coord(i).y
                If temp1.CList.coord(i).y > maxY Then maxY = temp1.CList.coord(i).y
            Next
            ' The bounding box of the entered hexes is padded by maxrad + 1 and clamped to map 0's
            ' size. The same box is scanned on every map.
            minX -= maxrad + 1 : maxX += maxrad + 1 : minY -= maxrad + 1 : maxY += maxrad + 1
            If minX < 0 Then minX = 0
            If maxX > game.Data.MapObj(0).MapWidth Then maxX = game.Data.MapObj(0).MapWidth
            If minY < 0 Then minY = 0
            If maxY > game.Data.MapObj(0).MapHeight Then maxY = game.Data.MapObj(0).MapHeight
            ' Five passes over the box. Pass 0 adds hexes within maxrad of any entered hex. Passes
            ' 0 to 3 grow rings: each hex at distance i gives i + 1 to unmarked neighbours and
            ' adds them, so hexes up to 4 steps from the path are marked. Pass 4 adds unmarked
            ' hexes that the search reached (TempValue below 9999) or that carry any TempAttack
            ' flag.
            For i = 0 To 4
                For map = 0 To game.Data.MapCounter
                    'Coordinate circle
                    For w = minX To maxX
                        For w2 = minY To maxY

                            If i = 0 And maxrad > 0 Then
                                apUsed = 999
                                For n = 0 To temp1.CList.counter
                                    ' Distance is measured on map 0 with maxrad + 1 as its limit.
                                    ' The smallest value over all entered hexes decides.
                                    x = game.HandyFunctionsObj.Distance(w, w2, 0, temp1.CList.coord(n).x, temp1.CList.coord(n).y, 0, maxrad + 1)

                                    If x < apUsed Then apUsed = x
                                Next n
                                If apUsed <= maxrad Then temp1.CList.AddCoord(w, w2, 0)
                            End If
                            If i < 4 Then
                                If i = ValueObj(map).Value(w, w2) Then
                                    For n = 1 To 6
                                        CPX = game.HandyFunctionsObj.HexNeighbour(w, w2, map, n)
                                        If CPX.onmap Then
                                            ' A neighbour's value is only ever lowered, so each
                                            ' hex keeps its smallest ring number. Neighbours may
                                            ' lie outside the box.
                                            If i + 1 < ValueObj(CPX.map).Value(CPX.x, CPX.y) Then ValueObj(CPX.map).Value(CPX.x, CPX.y) = i + 1 : temp1.CList.AddCoord(CPX.x, CPX.y, CPX.map)
                                        End If
                                    Next
                                End If
                            Else
                                If ValueObj(map).Value(w, w2) = 9999 Then
                                    HexEnemyAdjacent = False
                                    If game.EditObj.TempValue(map).Value(w, w2) < 9999 Then HexEnemyAdjacent = True
                                    For n = 0 To 5
                                        If game.EditObj.TempAttack(map).Value(w, w2, n) = True Then HexEnemyAdjacent = True
                                    Next
                                    If HexEnemyAdjacent Then temp1.CList.AddCoord(w, w2, map)
                                End If
                            End If
                            'If hexes (i-1) marked, then add any hexes to movelist which are unmarked and adjacent

                        Next
                    Next
                Next
            Next
        End If

        '-------------------------------------------------------------------------
        If temp1.BattleUnit > -1 And (game.Data.RegimeObj(game.Data.Turn).AI Or immediateBattleExecute) Then
            ' Battles are fought here only on AI turns or with immediateBattleExecute. On other
            ' turns the battle fields in temp1 go back to the caller unresolved.
            game.TempCombat = New CombatClass(game, False)
            Dim tempCoordinate As Coordinate = Nothing
            tempCoordinate.x = temp1.BattleX
            tempCoordinate.y = temp1.BattleY
            tempCoordinate.map = temp1.BattleMap
            Dim tmp99 As OrderResult
            ' With immediateBattleExecute the move result is saved and restored after the battle,
            ' so the caller gets the move's CList and battle fields. On AI turns without it, temp1
            ' becomes the result of Init.
            If immediateBattleExecute Then tmp99 = temp1

            If temp1.BattleIntercept Then

                ' Interception battles involve the units from GetInterceptFireUnits and pass 99.
                ' Ordinary battles involve only the mover and pass 1.
                game.EditObj.TempUnitList = game.HandyFunctionsObj.GetInterceptFireUnits(temp1.BattleUnit, temp1.BattleX, temp1.BattleY)
                temp1 = game.TempCombat.Init(tempCoordinate, 1, game.EditObj.TempUnitList, 99, False, allowHistoryForOwnRegime)
            Else
                game.EditObj.TempUnitList = New UnitList
                game.EditObj.TempUnitList.add(temp1.BattleUnit, -1, -1, -1)
                temp1 = game.TempCombat.Init(tempCoordinate, 1, game.EditObj.TempUnitList, 1, False, allowHistoryForOwnRegime)
            End If
            game.TempCombat.DoBattle()
            game.TempCombat.EndBattle()
            game.TempCombat = Nothing
            If immediateBattleExecute Then temp1 = tmp99
        End If
        '-------------------------------------------------------------------------

        If unr > game.Data.UnitCounter Then unr = -1
        ' The follow-up only runs if unr is still within UnitCounter.
        If unr > -1 Then
            game.ProcessingObj.MaxReadinessRule(unr)
            ' A card skipped inside the loop because the previous owner is AI is played here
            ' directly, for the hex held in curX, curY and curMap.
            If game.Data.MapObj(curMap).HexObj(curX, curY).CardUponConquest > -1 And (game.HandyFunctionsObj.HasUnitlandSF(unr) Or game.HandyFunctionsObj.HasUnitNavySF(unr)) Then  'play conquest-card if AI
                If previousOwner > -1 Then
                    If game.Data.RegimeObj(previousOwner).AI Then
                        PlayCard(game.Data.MapObj(curMap).HexObj(curX, curY).CardUponConquest)
                    End If
                End If
            End If
        End If

        'Event-check - move 
        If game.Data.RuleVar(843) > 0 Then
            ' RuleVar(843) names an event that is checked after every move.
            game.EventRelatedObj.DoCheckSpecificEvent(CInt(game.Data.RuleVar(843)), 0, 0, 0, 0, 0, 0, 0, 0, False)
        End If
        Return temp1
    End Function

End Class
