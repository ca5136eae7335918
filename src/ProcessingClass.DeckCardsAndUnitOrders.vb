' Holds the turn-start card and event rolls for historical units, plus the order routines that
' move units between hexes and carriers, assign HQs and create units. All of them work on the
' shared game.Data arrays, which are indexed by unit, historical unit, hex, location and
' subformation numbers. DoDeckCards and DoAutoEvents look only at units of the regime whose turn
' it is that have a historical record and a PreDef of -1. For each deck or event entry of that
' record they roll a 1–100 percent chance. LoadUnit, unLoadUnit and paradropUnit keep three things
' in step: the hex unit lists, the unit's X/Y/Map/OnBoard fields and the carrier's passenger list.
' They then reset AP, EP and entrenchment of the moved subformations and run the event held in
' RuleVar(843). SetUnitHq charges resource points and an HQ variable, and can recurse over all
' units that share one historical record; NewUnit adds a unit, charges its cost and gives it an
' ordinal name.
Partial Public Class ProcessingClass


'this is called at the start of a new turn (add cards to hand). After hand cards are allocated, 
    'the unit can use them
    Function DoDeckCards()
        Dim hisunr, counter, x, deckcard, HandCardExtant, deckchance As Integer

        ' When RuleVar(817) is 1 the whole step is skipped, so no hand changes this turn.
        If game.Data.RuleVar(817) = 1 Then Exit Function

        ' UnitCounter is the last valid index, so the loop bound is inclusive; the same holds for
        ' every ...Counter bound in this class.
        For counter = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(counter).Historical > -1 Then
                If game.Data.UnitObj(counter).Regime = game.Data.Turn Then
                    If game.Data.UnitObj(counter).PreDef = -1 Then
                        hisunr = game.Data.UnitObj(counter).Historical
                        ' DeckCardCounter is the last index of the deck arrays; -1 means the
                        ' commander has an empty deck and nothing is rolled.
                        If game.Data.HistoricalUnitObj(hisunr).DeckCardCounter > -1 Then
                            For x = 0 To game.Data.HistoricalUnitObj(hisunr).DeckCardCounter
                                'check here for the chance
                                deckcard = game.Data.HistoricalUnitObj(hisunr).DeckCard(x)
                                deckchance = game.Data.HistoricalUnitObj(hisunr).DeckChance(x)
                                ' Int(Rnd() * 100) + 1 gives 1 to 100, so a chance of 100 always
                                ' adds the card and 0 never does; with a chance of 30 the card is
                                ' added when the roll is 1 to 30.
                                If Int(Rnd() * 100) + 1 <= deckchance Then
                                    'first check whether the card is not already in the hand
                                    HandCardExtant = 1 'signifies card not there, so add it
                                    ' With HandCardCounter at -1 (empty hand) this loop does not
                                    ' run, the flag stays 1 and the card is added.
                                    For i = 0 To game.Data.HistoricalUnitObj(hisunr).HandCardCounter
                                        If game.Data.HistoricalUnitObj(hisunr).HandCard(i) = deckcard Then HandCardExtant = 0
                                    Next
                                    ' This keeps each card number at most once in a hand, however
                                    ' many turns roll it.
                                    If HandCardExtant = 1 Then
                                        'so we use the historical unit as the hand is specific per commander
                                        game.Data.HistoricalUnitObj(hisunr).HandCardCounter += 1
                                        ' The counter is raised first, so it is the new last
                                        ' index: a hand whose counter was 2 is resized to slots
                                        ' 0..3 with its old cards kept by Preserve, and the new
                                        ' card goes into slot 3.
                                        ReDim Preserve game.Data.HistoricalUnitObj(hisunr).HandCard(game.Data.HistoricalUnitObj(hisunr).HandCardCounter)
                                        game.Data.HistoricalUnitObj(hisunr).HandCard(game.Data.HistoricalUnitObj(hisunr).HandCardCounter) = deckcard
                                    End If
                                End If
                            Next
                        End If

                    End If
                End If
            End If
        Next
    End Function

    'this is called at the start of a new turn (add neutral event to unit's eventlist)
    Function DoAutoEvents()
        Dim hisunr, counter, x, autoevent, autoeventchance As Integer

        ' Uses the same RuleVar(817) switch as DoDeckCards, so deck cards and auto events are
        ' turned off together.
        If game.Data.RuleVar(817) = 1 Then Exit Function

        For counter = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(counter).Historical > -1 Then
                If game.Data.UnitObj(counter).Regime = game.Data.Turn Then
                    If game.Data.UnitObj(counter).PreDef = -1 Then
                        hisunr = game.Data.UnitObj(counter).Historical
                        If game.Data.HistoricalUnitObj(hisunr).AutoEventCounter > -1 Then
                            ' Each entry is rolled on its own, so several events can fire for one
                            ' unit in a single turn, and the same entry can fire again on later
                            ' turns.
                            For x = 0 To game.Data.HistoricalUnitObj(hisunr).AutoEventCounter
                                'check here for the chance
                                autoevent = game.Data.HistoricalUnitObj(hisunr).AutoEvent(x)
                                autoeventchance = game.Data.HistoricalUnitObj(hisunr).AutoChance(x)
                                ' Same 1–100 roll as DoDeckCards: a chance of 100 fires every
                                ' turn, 0 never fires.
                                If Int(Rnd() * 100) + 1 <= autoeventchance Then
                                    'historical units is used as events are unit-specific
                                    game.EventRelatedObj.DoCheckSpecificEvent(autoevent, -1, -1, counter, -1, 0, 0, 0, 0, False)
                                End If
                            Next
                        End If
                    End If
                End If
            End If
        Next
    End Function

#Region "Editor functions"
''' <summary>
''' Moves a unit straight from one hex to another with no AP, recon, history or conquest handling;
''' it returns 0 on every path because no return value is assigned.
''' </summary>
Function EditorMovement(ByVal unr As Integer, ByVal x1 As Integer, ByVal y1 As Integer, ByVal map1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal map2 As Integer) As Integer
        ' Only X and Y are compared, so a move to the same coordinates on another map also leaves
        ' the unit where it is.
        If (x1 = x2) And (y1 = y2) Then Exit Function
        ' An X of -1 is how LoadUnit marks a unit that is off the map aboard a carrier; in that
        ' case neither the hex lists nor the unit's fields are touched.
        If x1 = -1 Or x2 = -1 Then GoTo Skiprest

        ' The hex lists and the unit's own X, Y and Map are changed together, so anything that
        ' finds units through either view sees the same position.
        game.Data.MapObj(map1).HexObj(x1, y1).RemoveUnitFromList(unr)
        game.Data.MapObj(map2).HexObj(x2, y2).AddUnitToList(unr)
        game.Data.UnitObj(unr).X = x2
        game.Data.UnitObj(unr).Y = y2
        game.Data.UnitObj(unr).Map = map2

Skiprest:

    End Function

    ''' <summary>
    ''' Puts Unr aboard OnUnr: the unit leaves its hex list, its X and Y become -1 while Map is
    ''' kept, and the carrier lists it as a passenger through OnBoard.
    ''' </summary>
    Function LoadUnit(ByVal Unr As Integer, ByVal OnUnr As Integer) As OrderResult
        Dim SFNr, counter As Integer
        Dim result As New OrderResult
        Dim PortFlag As Boolean
        Dim location As Integer

        ' Works from the unit's present X and Y, which are cleared to -1 a few lines below.
        If game.Data.Turn > -1 Then game.HandyFunctionsObj.SetHexReconAndZOCUnitMoves(game.Data.UnitObj(Unr).X, game.Data.UnitObj(Unr).Y, game.Data.UnitObj(Unr).Map, -1, -1, -1, game.Data.Turn, Unr, True, False, True, 0) 'must happen before removal.
        game.Data.MapObj(game.Data.UnitObj(Unr).Map).HexObj(game.Data.UnitObj(Unr).X, game.Data.UnitObj(Unr).Y).RemoveUnitFromList(Unr)
        game.Data.UnitObj(Unr).X = -1
        game.Data.UnitObj(Unr).Y = -1

        game.Data.UnitObj(OnUnr).AddPassenger(Unr)
        game.Data.UnitObj(Unr).OnBoard = OnUnr

        ' The port test must use the carrier's hex, because the loaded unit no longer has
        ' coordinates.
        If game.Data.MapObj(game.Data.UnitObj(OnUnr).Map).HexObj(game.Data.UnitObj(OnUnr).X, game.Data.UnitObj(OnUnr).Y).Location > -1 Then
            location = game.Data.MapObj(game.Data.UnitObj(OnUnr).Map).HexObj(game.Data.UnitObj(OnUnr).X, game.Data.UnitObj(OnUnr).Y).Location
            If game.Data.LocTypeObj(game.Data.LocObj(location).Type).IsPort = True Then PortFlag = True
        End If

        result.OK = True
        If game.Data.UnitObj(Unr).SFCount > -1 Then
            For SFNr = 0 To game.Data.UnitObj(Unr).SFCount
                counter = game.Data.UnitObj(Unr).SFList(SFNr)
                ' AP is kept only when RuleVar(880) is at least 1 and the carrier sits in a port;
                ' entrenchment and EP are reset in every case.
                If game.Data.RuleVar(880) < 1 Or PortFlag = False Then game.Data.SFObj(counter).Ap = 0
                game.Data.SFObj(counter).CurrentEntrench = 0
                game.Data.SFObj(counter).initialEntrench = 0
                game.Data.SFObj(counter).EP = 0
            Next
        End If
        ' Outside a port, and only when RuleVar(882) is above 0, loading also costs the carrier
        ' all of its AP.
        If PortFlag = False And game.Data.RuleVar(882) > 0 Then
            If game.Data.UnitObj(OnUnr).SFCount > -1 Then
                For SFNr = 0 To game.Data.UnitObj(OnUnr).SFCount
                    counter = game.Data.UnitObj(OnUnr).SFList(SFNr)
                    game.Data.SFObj(counter).Ap = 0
                Next
            End If
        End If

        ' A positive RuleVar(843) names an event that runs after every load, unload and paradrop.
        If game.Data.RuleVar(843) > 0 Then game.EventRelatedObj.DoCheckSpecificEvent(CInt(game.Data.RuleVar(843)), 0, 0, 0, 0, 0, 0, 0, 0, False)

        ' There is no failure path; OK is always True.
        Return result
    End Function

    ''' <summary>
    ''' Places a passenger onto hex x,y on map, takes it off the carrier and may seize the hex for
    ''' its side when the hex belongs to a non-allied regime.
    ''' </summary>
    Function unLoadUnit(ByVal Unr As Integer, ByVal OnUnr As Integer, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As OrderResult
        Dim result As New OrderResult
        Dim counter, ConcurrentEnemyCombat, XP, SFCounter, cc, oL As Integer
        Dim message As String
        ' Clears the subformation selection in the edit state.
        game.EditObj.SFSelected = -1

        ConcurrentEnemyCombat = 0
        ' Ownership changes only when the hex is held by another regime that is not allied; if
        ' that hex has units in it, the owner stays and ConcurrentEnemyCombat is set instead.
        If game.Data.MapObj(map).HexObj(x, y).Regime <> game.Data.UnitObj(Unr).Regime Then
            If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.UnitObj(Unr).Regime, game.Data.MapObj(map).HexObj(x, y).Regime, False) = False Then
                If game.Data.MapObj(map).HexObj(x, y).UnitCounter < 0 Then
                    ' With RuleVar(840) at 1, a hex that first belonged to the unit's own side or
                    ' an ally is handed back to that owner. LastReg is indexed by the owner from
                    ' before the change, as in ExecuteMovement.
                    If game.Data.RuleVar(840) = 1 And game.Data.MapObj(map).HexObj(x, y).OrigOwner > -1 And game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.UnitObj(Unr).Regime, game.Data.MapObj(map).HexObj(x, y).OrigOwner, False) = True Then
                        game.Data.MapObj(map).HexObj(x, y).LastReg(game.Data.MapObj(map).HexObj(x, y).Regime) = game.Data.MapObj(map).HexObj(x, y).Regime
                        game.Data.MapObj(map).HexObj(x, y).Regime = game.Data.MapObj(map).HexObj(x, y).OrigOwner
                    Else
                        ' A regime with an UberRegime hands conquered hexes to that regime rather
                        ' than keeping them itself.
                        If game.Data.RegimeObj(game.Data.UnitObj(Unr).Regime).UberRegime > -1 Then
                            game.Data.MapObj(map).HexObj(x, y).Regime = game.Data.RegimeObj(game.Data.UnitObj(Unr).Regime).UberRegime
                        Else
                            game.Data.MapObj(map).HexObj(x, y).Regime = game.Data.UnitObj(Unr).Regime
                        End If
                    End If
                    ' A seized location loses its HQ link and all four production slots (set to
                    ' -1, with zero percent and remainder); StructuralPts is zeroed only when
                    ' RuleVar(898) is above 0.
                    If game.Data.MapObj(map).HexObj(x, y).Location > -1 Then
                        game.Data.LocObj(game.Data.MapObj(map).HexObj(x, y).Location).HQ = -1
                        If game.Data.RuleVar(898) > 0 Then game.Data.LocObj(game.Data.MapObj(map).HexObj(x, y).Location).StructuralPts = 0
                        For counter = 0 To 3
                            game.Data.LocObj(game.Data.MapObj(map).HexObj(x, y).Location).Production(counter) = -1
                            game.Data.LocObj(game.Data.MapObj(map).HexObj(x, y).Location).ProdPercent(counter) = 0
                            game.Data.LocObj(game.Data.MapObj(map).HexObj(x, y).Location).ProdPointRemainder(counter) = 0
                        Next
                    End If
                Else
                    ' With this flag set, the history entry, entrenchment, conquest card and
                    ' map-wide ZOC conquest pass below are all skipped.
                    ConcurrentEnemyCombat = 1
                End If
            End If
        End If

        ' The unit is placed on the hex even when enemy units are present there.
        game.Data.MapObj(map).HexObj(x, y).AddUnitToList(Unr)
        game.Data.UnitObj(OnUnr).RemovePassenger(Unr)
        game.Data.UnitObj(Unr).X = x
        game.Data.UnitObj(Unr).Y = y
        game.Data.UnitObj(Unr).Map = map
        game.Data.UnitObj(Unr).OnBoard = -1
        ' With SFCount at -1 the loop does not run; AP and EP are zeroed only when Round is above
        ' 0, so in round 0 they are left as they are.
        For SFCounter = 0 To game.Data.UnitObj(Unr).SFCount
            If game.Data.Round > 0 Then game.Data.SFObj(game.Data.UnitObj(Unr).SFList(SFCounter)).Ap = 0
            If game.Data.Round > 0 Then game.Data.SFObj(game.Data.UnitObj(Unr).SFList(SFCounter)).EP = 0
        Next
        ' Same carrier AP penalty as in LoadUnit, but the port test here goes through IsHexPort on
        ' the carrier's hex.
        If game.HandyFunctionsObj.IsHexPort(game.Data.UnitObj(OnUnr).X, game.Data.UnitObj(OnUnr).Y, game.Data.UnitObj(OnUnr).Map) = False And game.Data.RuleVar(882) > 0 Then
            If game.Data.UnitObj(OnUnr).SFCount > -1 Then
                For SFCounter = 0 To game.Data.UnitObj(OnUnr).SFCount
                    counter = game.Data.UnitObj(OnUnr).SFList(SFCounter)
                    If game.Data.Round > 0 Then game.Data.SFObj(counter).Ap = 0
                Next
            End If
        End If

        If ConcurrentEnemyCombat = 0 Then
            game.Data.StepNr = game.Data.StepNr + 1
            message = game.Data.UnitObj(Unr).Name & " disembarks..."
            For SFCounter = 0 To game.Data.UnitObj(Unr).SFCount
                counter = game.Data.UnitObj(Unr).SFList(SFCounter)
                ' Current and initial entrenchment both start at the minimum that
                ' GetMinimumEntrench gives for this hex and the subformation type's unit group.
                game.Data.SFObj(counter).CurrentEntrench = game.HandyFunctionsObj.GetMinimumEntrench(x, y, map, game.Data.SFTypeObj(game.Data.SFObj(counter).Type).UnitGroup)
                game.Data.SFObj(counter).initialEntrench = game.Data.SFObj(counter).CurrentEntrench
            Next
            game.HandyFunctionsObj.HistoryAddHex(x, y, map, game.Data.UnitObj(Unr).Regime, -1, -1, -1, Nothing, -1, message, -1, -1, False, "", "")


            ' This runs whenever no enemy units were met, whether or not the hex changed owner.
            ' AreaX/Y/Map are set first so the card knows its hex; an AI regime plays it at once,
            ' while a human regime gets it in DoCardSlot.
            If game.Data.MapObj(map).HexObj(x, y).CardUponConquest > -1 Then
                game.EditObj.AreaX = x
                game.EditObj.AreaY = y
                game.EditObj.AreaMap = map

                If game.Data.RegimeObj(game.Data.Turn).AI = True Then
                    PlayCard(game.Data.MapObj(map).HexObj(x, y).CardUponConquest)
                Else
                    game.EditObj.DoCardSlot = game.Data.MapObj(map).HexObj(x, y).CardUponConquest
                End If
            End If
        End If

        ' Recon and ZOC are set only when Round is above 0, and only around the landing hex.
        If game.Data.Round > 0 Then game.HandyFunctionsObj.SetOnlyReconAround(x, y, map, game.Data.UnitObj(Unr).Regime, Unr)

        If game.Data.Round > 0 Then game.HandyFunctionsObj.SetOnlyZOCAround(x, y, map, game.Data.UnitObj(Unr).Regime, Unr)
        ' After a landing with no enemy units, DoZOCConquest runs on every hex of every map for
        ' the current turn's regime; cc walks columns 0..MapWidth and XP walks rows 0..MapHeight,
        ' so the cost grows with total map area.
        If game.Data.Turn > -1 Then
            If ConcurrentEnemyCombat = 0 Then
                For oL = 0 To game.Data.MapCounter
                    For cc = 0 To game.Data.MapObj(oL).MapWidth
                        For XP = 0 To game.Data.MapObj(oL).MapHeight
                            game.HandyFunctionsObj.DoZOCConquest(cc, XP, oL, game.Data.Turn, -1, -1, -1)
                        Next
                    Next
                Next
            End If
        End If

        If game.Data.RuleVar(843) > 0 Then game.EventRelatedObj.DoCheckSpecificEvent(CInt(game.Data.RuleVar(843)), 0, 0, 0, 0, 0, 0, 0, 0, False)

        ' Always OK; enemy presence is shown only by which steps were skipped.
        result.OK = True
        Return result
    End Function

    ''' <summary>
    ''' Moves Unr from its current hex straight to x,y. Air subformations of carrier OnUnr pay the
    ''' path cost in AP; there is no conquest step, and the only failure is an unreachable target.
    ''' </summary>
    Function paradropUnit(ByVal Unr As Integer, ByVal OnUnr As Integer, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As OrderResult
        Dim result As New OrderResult
        Dim AirportPresent As Boolean = False
        Dim SFcounter As Integer

        ' A landing zone counts as an airfield only when its hex belongs to the regime whose turn
        ' it is; the flag can come from the location type or from the location itself.
        If game.Data.MapObj(map).HexObj(x, y).Regime = game.Data.Turn And game.Data.MapObj(game.EditObj.OrderMap).HexObj(x, y).Location > -1 Then
            If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(game.EditObj.OrderMap).HexObj(x, y).Location).Type).IsAirfield Then AirportPresent = True
            If game.Data.LocObj(game.Data.MapObj(game.EditObj.OrderMap).HexObj(x, y).Location).isAirfield Then AirportPresent = True
        End If

        ' The two prediction calls differ only in the twelfth argument, which is True when an
        ' airfield is present.
        If AirportPresent = True Then
            game.HandyFunctionsObj.MakeMovePrediction(OnUnr, game.Data.UnitObj(OnUnr).X, game.Data.UnitObj(OnUnr).Y, game.Data.UnitObj(OnUnr).Map, False, False, True, True, False, 0, False, True, False, False, False, False, False, -1, False, False)
        Else
            game.HandyFunctionsObj.MakeMovePrediction(OnUnr, game.Data.UnitObj(OnUnr).X, game.Data.UnitObj(OnUnr).Y, game.Data.UnitObj(OnUnr).Map, False, False, True, True, False, 0, False, False, False, False, False, False, False, -1, False, False) 'check whether dest hex is reachable
        End If
        ' TempValue holds the path cost per hex for the map; 9999 marks a hex that cannot be
        ' reached, and the function returns before any state has changed.
        If game.EditObj.TempValue(map).Value(x, y) = 9999 Then 'set in movepredic
            result.OK = False
            result.ErrorString = "Not enough AP"
            Return result
        End If

        Dim message As String
        If game.Data.UnitObj(OnUnr).SFCount > -1 Then
            For SFCounter = 0 To game.Data.UnitObj(OnUnr).SFCount
                Dim counter As Integer
                counter = game.Data.UnitObj(OnUnr).SFList(SFCounter)
                ' Only subformations whose type has Theater 2 pay; with 50 AP and a path cost of
                ' 20 such a subformation keeps 30, while the others keep all their AP.
                If game.Data.SFTypeObj(game.Data.SFObj(counter).Type).Theater = 2 Then game.Data.SFObj(counter).Ap = game.Data.SFObj(counter).Ap - game.EditObj.TempValue(map).Value(x, y)
            Next
        End If

        game.Data.StepNr = game.Data.StepNr + 1
        ' The unit is added to the target list before the old X, Y and Map are used to remove it
        ' from its origin hex.
        game.Data.MapObj(map).HexObj(x, y).AddUnitToList(Unr)
        game.Data.MapObj(game.Data.UnitObj(Unr).Map).HexObj(game.Data.UnitObj(Unr).X, game.Data.UnitObj(Unr).Y).RemoveUnitFromList(Unr)
        ' This history entry is written for the origin hex, so it has to come before X, Y and Map
        ' are overwritten.
        game.HandyFunctionsObj.HistoryAddHex(game.Data.UnitObj(Unr).X, game.Data.UnitObj(Unr).Y, game.Data.UnitObj(Unr).Map, game.Data.UnitObj(Unr).Regime, -1, -1, -1, Nothing, -1, "", -1, -1, False, "", "")

        game.Data.UnitObj(Unr).X = x
        game.Data.UnitObj(Unr).Y = y
        game.Data.UnitObj(Unr).Map = map

        ' After the drop the unit has no AP, EP or entrenchment left.
        For SFcounter = 0 To game.Data.UnitObj(Unr).SFCount
            game.Data.SFObj(game.Data.UnitObj(Unr).SFList(SFcounter)).Ap = 0
            game.Data.SFObj(game.Data.UnitObj(Unr).SFList(SFcounter)).EP = 0
            game.Data.SFObj(game.Data.UnitObj(Unr).SFList(SFcounter)).CurrentEntrench = 0
            game.Data.SFObj(game.Data.UnitObj(Unr).SFList(SFcounter)).initialEntrench = 0
        Next
        message = game.Data.UnitObj(Unr).Name & " paradrops without opposition...."
        game.HandyFunctionsObj.HistoryAddHex(x, y, map, game.Data.UnitObj(Unr).Regime, -1, -1, -1, Nothing, -1, message, -1, -1, False, "", "")

        ' Recon and ZOC are set around the target only after the unit's coordinates point there.
        game.HandyFunctionsObj.SetHexReconAndZOCAround(x, y, map, game.Data.UnitObj(Unr).Regime)

        If game.Data.RuleVar(843) > 0 Then game.EventRelatedObj.DoCheckSpecificEvent(CInt(game.Data.RuleVar(843)), 0, 0, 0, 0, 0, 0, 0, 0, False)

        result.OK = True
        Return result
    End Function

    ''' <summary>
    ''' Puts Unr under HQ Hqnr (-1 removes its HQ) and charges the switch costs. A top-level call
    ''' (recurse False) may also re-run itself for every unit with the same historical record.
    ''' </summary>
    Function SetUnitHq(ByVal Unr As Integer, ByVal Hqnr As Integer, Optional recurse As Boolean = False) As OrderResult
        Dim a, b, c, g, SFCounter, i, CostFlag, CostAmountFlavor, CostAmountFlavorNeg, CostFlavorNeg, CostFlavor As Integer
        Dim ControllerPts, TotalUnitPoints, ControllerPtsEfficientAbsolute, NewAbsoluteEfficiency As Integer, Baf, Baft As Single, counter As Integer

        Dim result As New OrderResult

        ' A unit cannot be its own HQ; the fresh result comes back without OK being set and
        ' nothing changes.
        If Unr = Hqnr Then
            Return result
        End If

        i = 1

        CostAmountFlavorNeg = 0
        CostFlavorNeg = 0
        CostFlavor = 0
        ' Both cost figures are computed before any recursive call changes HQ links; the True
        ' variant is charged when the whole group switches and the False variant when a single
        ' unit switches.
        If game.Data.Round > 0 And game.Data.RuleVar(814) <> 1 Then CostAmountFlavorNeg = game.HandyFunctionsObj.ExtraHQSwitchPPCost(Unr, True)
        If game.Data.Round > 0 And game.Data.RuleVar(814) <> 1 Then CostFlavorNeg = game.HandyFunctionsObj.ExtraHQSwitchPPCost(Unr, False)
        If game.Data.Round > 0 And game.Data.RuleVar(907) > 0 Then CostAmountFlavor = game.HandyFunctionsObj.AddUnitToHQIsHowMuchPercentage(Hqnr, Unr, True)
        If game.Data.Round > 0 And game.Data.RuleVar(907) > 0 Then CostFlavor = game.HandyFunctionsObj.AddUnitToHQIsHowMuchPercentage(Hqnr, Unr, False)


        ' Only the top-level call asks the question and starts the cascade; inner calls pass
        ' recurse True, so they neither ask again nor pay the regime or HQ costs.
        If recurse = False Then
            a = 0
            If game.Data.Turn > -1 Then
                If game.Data.RegimeObj(game.Data.Turn).AI = False Then
                    If game.Data.UnitObj(Unr).Historical > -1 Then
                        ' Counts the filled SubParts slots 0–9 of the historical record; the
                        ' question is offered only when more than one slot is filled.
                        For b = 0 To 9
                            If game.Data.HistoricalUnitObj(game.Data.UnitObj(Unr).Historical).SubParts(b) > -1 Then a = a + 1
                        Next
                        ' The offer is made only when the regime can pay the group cost; otherwise
                        ' CostFlag stays 0 and only this unit switches.
                        If game.Data.RegimeObj(game.Data.Turn).ResPts >= game.HandyFunctionsObj.ExtraHQSwitchPPCost(Unr, True) Then
                            If a > 1 And game.EditObj.TutMode = False Then
                                If MsgBox("Set for all subunits of unit?", MsgBoxStyle.YesNo, "Decisive Campaigns : Ardennes") = MsgBoxResult.Yes Then CostFlag = 1
                            End If
                        End If
                    End If
                End If
                If CostFlag = 1 Then
                    For c = 0 To game.Data.UnitCounter
                        If game.Data.UnitObj(c).Historical = game.Data.UnitObj(Unr).Historical Then
                            ' This counter is reused as the number of units moved in the cascade
                            ' (Unr itself included, since it shares the record) and becomes the
                            ' minimum deduction from the HQ variable below.
                            ControllerPtsEfficientAbsolute += 1
                            SetUnitHq(c, Hqnr, True)
                        End If
                    Next
                End If
            ElseIf game.Data.Round = 0 Then
                If game.Data.UnitObj(Unr).Historical > -1 Then
                    For b = 0 To 9
                        If game.Data.HistoricalUnitObj(game.Data.UnitObj(Unr).Historical).SubParts(b) > -1 Then a = a + 1
                    Next
                    If a > 1 And game.EditObj.TutMode = False Then
                        If MsgBox("Set for all subunits of unit?", MsgBoxStyle.YesNo, "Decisive Campaigns : Ardennes") = MsgBoxResult.Yes Then CostFlag = 1
                    Else
                        ' In round 0, with zero or one sub-part or in tutorial mode, the cascade
                        ' runs without asking.
                        CostFlag = 1
                    End If
                    If CostFlag = 1 Then
                        For c = 0 To game.Data.UnitCounter
                            If game.Data.UnitObj(c).Historical = game.Data.UnitObj(Unr).Historical Then
                                ControllerPtsEfficientAbsolute += 1
                                SetUnitHq(c, Hqnr, True)
                            End If
                        Next
                    End If
                End If
            End If
        End If

        ' Unless RuleVar(897) is nonzero, the new HQ and every HQ above it lose their hand cards.
        ' The walk stops at the first unit without a historical record or at an HQ of -1;
        ' DoDeckCards refills the hands on later turns.
        b = Hqnr
                If game.Data.RuleVar(897) = 0 Then
                While b > -1
                    If game.Data.UnitObj(b).Historical > -1 Then
                        game.Data.HistoricalUnitObj(game.Data.UnitObj(b).Historical).HandCardCounter = -1
                        ' The array keeps one slot, but a HandCardCounter of -1 already marks the
                        ' hand as empty.
                        ReDim game.Data.HistoricalUnitObj(game.Data.UnitObj(b).Historical).HandCard(0)
                        b = game.Data.UnitObj(b).HQ
                    Else
                        b = -1
                    End If
                End While
        End If

        ' AI regimes are exempt when RuleVar(914) is 1. A top-level group switch pays the group
        ' cost once and a single switch pays the single cost; recursive calls fall through both
        ' branches and pay nothing.
        If game.Data.Turn > -1 AndAlso Not (game.Data.RegimeObj(game.Data.Turn).AI = True And game.Data.RuleVar(914) = 1) Then
            If game.Data.Round > 0 And game.Data.RuleVar(814) <> 1 Then
                If CostFlag = 1 Then
                    game.Data.RegimeObj(game.Data.Turn).ResPts = game.Data.RegimeObj(game.Data.Turn).ResPts - CostAmountFlavorNeg
                ElseIf recurse = False Then
                    game.Data.RegimeObj(game.Data.Turn).ResPts = game.Data.RegimeObj(game.Data.Turn).ResPts - CostFlavorNeg
                End If
            End If
        End If

        'each HQ PP are reduced with PPCost per other unit under its command
        If game.Data.Round > 0 And game.Data.RuleVar(907) > 0 Then
            If Hqnr > -1 Then
                a = game.Data.UnitObj(Hqnr).Historical
                If a > -1 Then
                    For b = 0 To game.Data.HistoricalUnitObj(a).HisVarCount
                        If game.Data.HistoricalUnitObj(a).HisVarType(b) = game.Data.RuleVar(907) Then
                            If CostFlag = 1 Then
                                ' The deduction is the larger of the unit count and the percentage
                                ' share: a value of 40 with CostAmountFlavor 25 and 3 units moved
                                ' loses max(3, Int(0.25 * 40) = 10) = 10 and drops to 30. A single
                                ' switch always loses at least 1.
                                game.Data.HistoricalUnitObj(a).HisVarValue(b) = game.Data.HistoricalUnitObj(a).HisVarValue(b) - Math.Max(ControllerPtsEfficientAbsolute, Int(CostAmountFlavor / 100 * game.Data.HistoricalUnitObj(a).HisVarValue(b)))
                            ElseIf recurse = False Then
                                game.Data.HistoricalUnitObj(a).HisVarValue(b) = game.Data.HistoricalUnitObj(a).HisVarValue(b) - Math.Max(1, Int(CostFlavor / 100 * game.Data.HistoricalUnitObj(a).HisVarValue(b)))
                            End If
                            ' The HQ variable is clamped so it never goes below 0.
                            If game.Data.HistoricalUnitObj(a).HisVarValue(b) < 0 Then game.Data.HistoricalUnitObj(a).HisVarValue(b) = 0
                        End If
                    Next
                End If
            End If
        End If

        If i = 1 And game.Data.RuleVar(814) <> 1 Then
            If game.Data.UnitObj(Unr).IsHQ = False Then
                If Hqnr > -1 Then
                    If game.Data.UnitObj(Unr).SFCount > -1 Then
                        ' Unr.HQ still holds the old HQ here because the new one is stored only at
                        ' the end, so the penalty applies only when moving from one HQ to a
                        ' different one, not to a first assignment.
                        If game.Data.UnitObj(Unr).HQ <> -1 Then
                            If game.Data.UnitObj(Unr).HQ <> Hqnr Then
                                For SFCounter = 0 To game.Data.UnitObj(Unr).SFCount
                                    counter = game.Data.UnitObj(Unr).SFList(SFCounter)
                                    If game.Data.SFTypeObj(game.Data.SFObj(counter).Type).Theater < 1 Then
                                        'if no theater is commanded, or that theater is not commanded, reduce personnel. 
                                        game.Data.SFObj(counter).Rdn = game.Data.SFObj(counter).Rdn * game.Data.RuleVar(48)
                                        'when replacements flow in from the new HQ, this will be corrected.
                                    End If
                                Next
                            End If
                        End If
                    End If

                    If game.Data.Turn > -1 Then
                        If game.Data.RegimeObj(game.Data.Turn).AI = False Then
                            If game.Data.RegimeObj(game.Data.Turn).AI = False Then
                                ' TotalUnitPoints is the unit's power less any excess over staff
                                ' capacity: staff 100, group 90 and unit 20 give a new total of
                                ' 110, so 20 - 10 = 10, and Baf = 10 / 100 * RuleVar(36), capped
                                ' at RuleVar(36).
                                ControllerPts = game.HandyFunctionsObj.GetStaffPoints(Hqnr)
                                ControllerPtsEfficientAbsolute = game.HandyFunctionsObj.GetGroupPowerPoints(Hqnr)
                                NewAbsoluteEfficiency = ControllerPtsEfficientAbsolute + game.HandyFunctionsObj.GetPowerPtsAbsolute(Unr, True, False)
                                TotalUnitPoints = NewAbsoluteEfficiency - ControllerPtsEfficientAbsolute
                                If NewAbsoluteEfficiency > ControllerPts Then TotalUnitPoints = TotalUnitPoints - (NewAbsoluteEfficiency - ControllerPts)
                                If TotalUnitPoints > 0 And ControllerPts > 0 Then
                                    Baf = TotalUnitPoints / ControllerPts * game.Data.RuleVar(36)
                                    If game.Data.RuleVar(36) < Baf Then Baf = game.Data.RuleVar(36)
                                Else
                                    Baf = 0
                                End If
                                ' Each staff subformation's Xp is scaled by (1 - Baf) and rounded
                                ' at random: Xp 47 with Baf 0.1 gives 42.3, g starts at the
                                ' ceiling 43 and the fraction is 0.3, so g drops to 42 when the
                                ' draw (0.00–0.99) is above 0.3, about 70% of the time, giving
                                ' 42.3 on average.
                                For b = 0 To game.Data.UnitObj(Hqnr).SFCount
                                    a = game.Data.UnitObj(Hqnr).SFList(b)
                                    If game.Data.SFTypeObj(game.Data.SFObj(a).Type).StaffPts > 0 Then
                                        g = game.Data.SFObj(a).Xp
                                        Baft = g
                                        g = Math.Ceiling(g * (1 - Baf))
                                        Baft = Baft * (1 - Baf) Mod 1
                                        If Baft > 0 Then
                                            If DrawMod.RandyNumber.Next(100) / 100 > Baft Then g = g - 1
                                        End If
                                        ' The Xp is clamped so it never goes below 0.
                                        If (0 > g) Then g = 0
                                        game.Data.SFObj(a).Xp = g
                                    End If
                                Next
                            End If
                        End If
                    End If
                Else
                    ' When the HQ is removed (Hqnr of -1) a unit that had an HQ takes the same
                    ' personnel penalty, but no experience change applies.
                    If game.Data.UnitObj(Unr).SFCount > -1 Then
                        If game.Data.UnitObj(Unr).HQ <> -1 Then
                            If game.Data.UnitObj(Unr).HQ <> Hqnr Then
                                For SFCounter = 0 To game.Data.UnitObj(Unr).SFCount
                                    counter = game.Data.UnitObj(Unr).SFList(SFCounter)
                                    If game.Data.SFTypeObj(game.Data.SFObj(counter).Type).Theater < 1 Then
                                        'if no theater is commanded, or that theater is not commanded, reduce personnel. 
                                        game.Data.SFObj(counter).Rdn = game.Data.SFObj(counter).Rdn * game.Data.RuleVar(48)
                                        'when replacements flow in from the new HQ, this will be corrected.
                                    End If
                                Next
                            End If
                        End If
                    End If
                End If
            End If
        End If

        ' The HQ is stored last so that every check above compares against the previous HQ; DidHQ
        ' marks that this unit's HQ was set.
        game.Data.UnitObj(Unr).HQ = Hqnr
        game.Data.UnitObj(Unr).DidHQ = True

        result.OK = True
        Return result
    End Function

    ''' <summary>
    ''' Links a location to an HQ with no checks or costs; the result is always OK.
    ''' </summary>
    Function SetProdHq(ByVal locnr As Integer, ByVal Hqnr As Integer) As OrderResult
        Dim result As New OrderResult
        game.Data.LocObj(locnr).HQ = Hqnr
        result.OK = True
        Return result
    End Function


    Function NewUnit(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal hq As Boolean, ByVal regime As Integer, Optional ByVal WithoutOfficerPlease As Boolean = False) As OrderResult
        Dim result As New OrderResult
        Dim counter As String
        Dim unr As Integer

        ' In round 0 the hex owner overrides the regime argument; on an unowned hex a regime of -1
        ' makes the call fail before any unit is created.
        If game.Data.Round = 0 Then
            If game.Data.MapObj(map).HexObj(x, y).Regime > -1 Then
                regime = game.Data.MapObj(map).HexObj(x, y).Regime
            ElseIf regime = -1 Then
                result.OK = False : Return result
            End If
        End If

        ' AddUnit returns the new unit's index, which every later line and result.Data use.
        unr = game.Data.AddUnit(x, y, map)
        game.Data.UnitObj(unr).Regime = regime

        'how many PP new units cost.
        If game.Data.Round <> 0 AndAlso Not (game.Data.RegimeObj(regime).AI = True And game.Data.RuleVar(863) = 1) AndAlso Not (game.Data.RegimeObj(regime).AI = True And game.Data.RuleVar(914) = 1) Then
            If hq = False Then game.Data.RegimeObj(regime).ResPts = game.Data.RegimeObj(regime).ResPts - game.Data.RuleVar(46)
            If hq = True Then game.Data.RegimeObj(regime).ResPts = game.Data.RegimeObj(regime).ResPts - game.Data.RuleVar(47)
        End If
        game.Data.UnitObj(unr).IsHQ = hq
        game.Data.UnitObj(unr).LastSupplyPercent = -1
        game.Data.UnitObj(unr).SODefendPercent = 50
        game.Data.UnitObj(unr).SOSupReqPercent = 100
        game.Data.UnitObj(unr).SOReplacementPercent = 100
        game.Data.UnitObj(unr).SOInterceptRdnStop = 100
        ' SupplyConsume starts at 100 when RuleVar(434) is positive, otherwise at 0.
        If game.Data.RuleVar(434) > 0 Then
            game.Data.UnitObj(unr).SupplyConsume = 100
        Else
            game.Data.UnitObj(unr).SupplyConsume = 0
        End If
        If hq = False Then
            ' The regime's running number is raised before naming, so its first unit is "1st" and
            ' numbers are never reused by this code.
            game.Data.RegimeObj(regime).UnitNumber = game.Data.RegimeObj(regime).UnitNumber + 1
            counter = Trim(Str(game.Data.RegimeObj(regime).UnitNumber))
            ' The suffix comes from the last one and two digits: 21 gives "21st", 11 and 111 give
            ' "th" because their last two digits are 11, and 112 gives "112th". IEEERemainder with
            ' divisor 10 can return negative values (for example -5 for 5), and any value other
            ' than 1, 2 or 3 falls through to "th".
            If Math.IEEERemainder(game.Data.RegimeObj(regime).UnitNumber + 10, 10) = 1 And Math.IEEERemainder(game.Data.RegimeObj(regime).UnitNumber + 100, 100) <> 11 Then
                counter = counter & "st"
            ElseIf Math.IEEERemainder(game.Data.RegimeObj(regime).UnitNumber + 10, 10) = 2 And Math.IEEERemainder(game.Data.RegimeObj(regime).UnitNumber + 100, 100) <> 12 Then
                counter = counter & "nd"
            ElseIf Math.IEEERemainder(game.Data.RegimeObj(regime).UnitNumber + 10, 10) = 3 And Math.IEEERemainder(game.Data.RegimeObj(regime).UnitNumber + 100, 100) <> 13 Then
                counter = counter & "rd"
            Else
                counter = counter & "th"
            End If
            counter = counter & " " & game.Data.RegimeObj(regime).UnitName
            game.Data.UnitObj(unr).Name = counter
        Else
            ' HQs keep their own counter and name, separate from regular units, so the first HQ is
            ' "1st" followed by HQName even after many regular units.
            game.Data.RegimeObj(regime).HQNumber = game.Data.RegimeObj(regime).HQNumber + 1
            counter = Trim(Str(game.Data.RegimeObj(regime).HQNumber))
            If Math.IEEERemainder(game.Data.RegimeObj(regime).HQNumber + 10, 10) = 1 And Math.IEEERemainder(game.Data.RegimeObj(regime).HQNumber + 100, 100) <> 11 Then
                counter = counter & "st"
            ElseIf Math.IEEERemainder(game.Data.RegimeObj(regime).HQNumber + 10, 10) = 2 And Math.IEEERemainder(game.Data.RegimeObj(regime).HQNumber + 100, 100) <> 12 Then
                counter = counter & "nd"
            ElseIf Math.IEEERemainder(game.Data.RegimeObj(regime).HQNumber + 10, 10) = 3 And Math.IEEERemainder(game.Data.RegimeObj(regime).HQNumber + 100, 100) <> 13 Then
                counter = counter & "rd"
            Else
                counter = counter & "th"
            End If
            counter = counter & " " & game.Data.RegimeObj(regime).HQName
            game.Data.UnitObj(unr).Name = counter
            ' Only new HQs can get an officer, and only when RuleVar(343) is 1, the caller did not
            ' opt out and the regime's OfficerPool is set.
            If game.Data.RuleVar(343) = 1 And WithoutOfficerPlease = False And game.Data.RegimeObj(regime).OfficerPool > -1 Then

                game.Data.AddHistoricalUnit()
                'RECRUIT THE OFFICER AS NEWCOMER UNIT
                game.Data.UnitObj(unr).Historical = game.Data.HistoricalUnitCounter
                game.Data.HistoricalUnitObj(game.Data.HistoricalUnitCounter).TempRegime = regime
                game.ProcessingObj.RecruitOfficer(regime, False, game.Data.HistoricalUnitCounter, -1)
            End If
        End If


        result.OK = True
        ' Data carries the new unit index back to the caller.
        result.Data = unr
        Return result
    End Function
#End Region

End Class
