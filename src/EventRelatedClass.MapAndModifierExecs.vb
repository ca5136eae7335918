' Carries out single scripted event actions, each a Sub with the same five-argument shape (four
' integers and a string), and applies one change directly to the shared game state reached through
' game.Data and game.EditObj. Hex changes target the map chosen by game.EditObj.EventMap, though
' some steps read map 0 directly. Many routines are one-line setters for flags, names, colour
' slots or modifier tables. ExecJoinArea and ExecChangeLocType do the heavier work: they move hex
' ownership, units and production, and they create or retype locations together with their supply,
' name and the entrenchment of units standing there. ExecSetSprite checks its value against the
' landscape already on the hex, so when an event sets both, ExecSetLT must run first.
Partial Public Class EventRelatedClass
    ''' <summary>
    ''' Marks the event at index eventnr as blocked; the other arguments are ignored.
    ''' </summary>
    Sub ExecBlockEvent(ByVal eventnr As Integer, ByVal val2 As Integer, ByVal val3 As Integer, ByVal data4 As Integer, ByVal datastring As String)
        game.Data.EventObj(eventnr).Blocked = True
    End Sub

    ''' <summary>
    ''' Sets the regime's name to datastring exactly as given; the integer arguments after regnr are
    ''' ignored.
    ''' </summary>
    Sub ExecChangeRegimeName(ByVal regnr As Integer, ByVal val2 As Integer, ByVal val3 As Integer, ByVal data4 As Integer, ByVal datastring As String)
        game.Data.RegimeObj(regnr).Name = datastring
    End Sub

    ''' <summary>
    ''' Hands every non-sea hex not owned by toregnr to toregnr; areaslot -1 selects all hexes,
    ''' otherwise only hexes whose AreaCode(areaslot) equals areacode. Enemy units there are removed
    ''' when unitstoareacode is -1, moved towards hexes with that code still held by the hex's old
    ''' owner when it is above -1, and switched to toregnr when it is below -1. Allied or own units
    ''' always stay.
    ''' </summary>
    Sub ExecJoinArea(ByVal areaslot As Integer, ByVal areacode As Integer, ByVal toregnr As Integer, ByVal unitstoareacode As Integer, ByVal datastring As String)

        Dim y As Integer
        Dim x As Integer
        Dim z As Integer
        Dim a As Integer
        Dim b As Integer
        Dim c As Integer
        Dim e As Integer
        Dim f As Integer
        Dim g As Integer
        Dim h As Integer
        Dim i As Integer
        Dim j As Integer
        Dim m As Integer
        Dim n As Integer
        Dim loc As Integer
        Dim applies As Boolean
        Dim sf As Integer
        Dim stack As Integer
        Dim terr As Integer
        Dim value As Integer
        Dim pplcounter As Integer
        Dim unitnamecounter As Integer
        Dim unit As Integer
        Dim templist As SimpleList
        Dim count2 As Integer
        Dim term As Integer
        'AGGREGATION OF SCRIPTS ARE ALLOWED - DONT RESET IF NECCESARY
        Dim startpoint As Integer = 0

        ' Both loops include MapWidth and MapHeight themselves, so hexes are indexed from 0
        ' through those values inclusive.
        For x = startpoint To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For y = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                ' Hexes already owned by toregnr are skipped entirely, so their units, recon and
                ' locations stay as they are.
                If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime <> toregnr Then
                    applies = False
                    '1. Check if Area Applies

                    If areaslot > -1 Then
                        If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).AreaCode(areaslot) = areacode Then applies = True
                    Else
                        applies = True
                    End If

                    ' Sea hexes never change owner here, even inside the area, and their units are
                    ' left alone.
                    If applies = True And game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).LandscapeType).IsSea = False Then

                        '2. If so Iterate through units on the hex
                        If unitstoareacode = -1 Then
                            'NORMAL EVACUATE UNIT PROCESSING
                            For c = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitCounter To 0 Step -1
                                '2a. When unit is not at last captured by the moved regime
                                If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.UnitObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitList(c)).Regime, toregnr, False) = False Then
                                    ' The enclosing loop runs from the last unit down, so if
                                    ' RemoveUnit shortens the hex's list, the entries not yet
                                    ' visited keep their index. Each subformation's quantity is
                                    ' booked as a loss for the unit's own regime, under its type
                                    ' and the current round, before the unit is discarded.
                                    For e = 0 To game.Data.UnitObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitList(c)).SFCount
                                        'Subform destroyed, so increase the regiimes losses
                                        sf = game.Data.UnitObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitList(c)).SFList(e)
                                        game.Data.RegimeObj(game.Data.UnitObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitList(c)).Regime).SLoss(game.Data.SFObj(sf).Type, game.Data.Round) += game.Data.SFObj(sf).Qty
                                    Next


                                    'Map stuff
                                    If game.EditObj.UnitSelected = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitList(c) Then game.EditObj.UnitSelected = -1
                                    ' UnitSelected is cleared just before the removal so the
                                    ' editor is not left holding the index of a removed unit.
                                    game.Data.RemoveUnit(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitList(c), game, False)
                                    game.HandyFunctionsObj.HistoryAddHex(x, y, game.EditObj.EventMap, -1, -1, -1, -1, Nothing, -1, "Unit removed", -1, -1, False, "", "")

                                End If
                            Next
                        ElseIf unitstoareacode > -1 Then
                            'COPY UNITS TO CLOSES AREACODE
                            templist = New SimpleList
                            ' count2 only gives each candidate a running id for SimpleList.Add;
                            ' nothing in this method reads it to pick the destination.
                            count2 = 0

                            'Get the closest valid location
                            For i = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
                                For j = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                                    ' The whole map is scanned again for every qualifying hex. A
                                    ' candidate must carry unitstoareacode in the same slot and
                                    ' still belong to this hex's current (old) owner. With
                                    ' areaslot -1 this test can never pass, so the list stays
                                    ' empty and units are removed instead.
                                    If areaslot > -1 AndAlso game.Data.MapObj(game.EditObj.EventMap).HexObj(i, j).AreaCode(areaslot) = unitstoareacode Then
                                        If game.Data.MapObj(game.EditObj.EventMap).HexObj(i, j).Regime = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime Then
                                            value = game.HandyFunctionsObj.Distance(x, y, game.EditObj.EventMap, i, j, game.EditObj.EventMap, 9999)

                                            ' Weight is the distance plus 10 for every unit
                                            ' already on the candidate (UnitCounter + 1 units).
                                            ' Example: a hex 3 away holding 2 units weighs 3 + 20
                                            ' = 23, so an empty hex 12 away, weighing 12, ranks
                                            ' ahead of it.
                                            If game.Data.MapObj(0).HexObj(i, j).UnitCounter > -1 Then value += 10 * (game.Data.MapObj(0).HexObj(i, j).UnitCounter + 1)


                                            count2 += 1
                                            templist.Add(count2, value, i, j, 0, 0, 0, True, False)
                                        End If
                                    End If
                                Next
                            Next
                            ' After sorting, the code takes entry 0 as the default destination for
                            ' each unit.
                            templist.Sort()

                            ' With no hex of the old owner carrying the target code there is nowhere
                            ' to move units, so they are removed as in the -1 case.
                            If templist.Counter > -1 Then
                                i = templist.Data1(0)
                                j = templist.Data2(0)
                                term = 0

                                ' Walking backwards keeps the positions not yet visited stable
                                ' while RemoveUnitFromList takes units off this hex.
                                For c = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitCounter To 0 Step -1

                                    ' The destination is reset to the top entry for every unit, so
                                    ' a historical match found for one unit does not carry over to
                                    ' the next.
                                    i = templist.Data1(0)
                                    j = templist.Data2(0)
                                    term = 0

                                    unit = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitList(c)

                                    ' Allied and own units are not moved and stay on the hex as it
                                    ' changes hands.
                                    If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.UnitObj(unit).Regime, toregnr, False) = False Then
                                        'if unit is historical we try to place it as close to the historical line as possible
                                        'First search for available form on historical line
                                        If game.Data.UnitObj(unit).Historical > -1 Then
                                            ' Candidates are checked in weight order, and the
                                            ' first one holding any unit with the same Historical
                                            ' value wins. Setting stack past Counter together with
                                            ' Exit For leaves both loops. term records which list
                                            ' entry was chosen so its weight can be raised
                                            ' afterwards. In this search, sf is a position in the
                                            ' hex list and unitnamecounter is a unit index.
                                            For stack = 0 To templist.Counter
                                                For sf = 0 To game.Data.MapObj(game.EditObj.EventMap).HexObj(templist.Data1(stack), templist.Data2(stack)).UnitCounter
                                                    unitnamecounter = game.Data.MapObj(game.EditObj.EventMap).HexObj(templist.Data1(stack), templist.Data2(stack)).UnitList(sf)
                                                    If game.Data.UnitObj(unitnamecounter).Historical = game.Data.UnitObj(unit).Historical Then
                                                        i = templist.Data1(stack)
                                                        j = templist.Data2(stack)
                                                        term = stack
                                                        stack = templist.Counter + 1
                                                        Exit For
                                                    End If
                                                Next
                                            Next
                                        End If

                                        'Highly simplyfied (wrong) subformation
                                        game.HandyFunctionsObj.SetHexReconAndZOCUnitMoves(game.Data.UnitObj(unit).X, game.Data.UnitObj(unit).Y, game.Data.UnitObj(unit).Map, i, j, game.EditObj.EventMap, game.Data.UnitObj(unit).Regime, unit, False, False, True, 0)

                                        ' Recon and zone-of-control effects for the move are set
                                        ' while the unit is still listed here. The unit is then
                                        ' taken off this hex, added to the destination and given
                                        ' the new X and Y, so the hex lists and the unit's own
                                        ' coordinates agree.
                                        game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).RemoveUnitFromList(unit)
                                        game.HandyFunctionsObj.HistoryAddHex(x, y, game.EditObj.EventMap, -1, -1, -1, -1, Nothing, -1, "Unit removed", -1, -1, False, "", "")

                                        game.Data.MapObj(game.EditObj.EventMap).HexObj(i, j).AddUnitToList(unit)
                                        game.HandyFunctionsObj.HistoryAddHex(i, j, game.EditObj.EventMap, -1, -1, -1, -1, Nothing, -1, "Unit added", -1, -1, False, "", "")

                                        game.Data.UnitObj(unit).X = i
                                        game.Data.UnitObj(unit).Y = j

                                        ' Clearing the AI plan and goal drops any plan made for
                                        ' the old position.
                                        game.Data.UnitObj(unit).AIPlanRef = Nothing
                                        game.Data.UnitObj(unit).AIUnitGoal = 0

                                        ' Each placed unit adds 10 to its destination's weight,
                                        ' the same charge per unit as in the scoring above.
                                        ' Re-sorting lets the next unit go elsewhere once that hex
                                        ' becomes heavier. Example: with candidates at 5 and 12,
                                        ' one unit placed at the first raises it to 15, so after
                                        ' sorting the next unit goes to the hex weighing 12.
                                        templist.Weight(term) += 10
                                        templist.Sort()
                                    End If
                                Next
                            Else
                                'When not termainal do the usual removal part

                                'NORMAL EVACUATE UNIT PROCESSING
                                For c = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitCounter To 0 Step -1
                                    '2a. When unit is not at last captured by the moved regime
                                    If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.UnitObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitList(c)).Regime, toregnr, False) = False Then
                                        ' The same removal as the unitstoareacode -1 case, used
                                        ' whenever no candidate hex exists, including every call
                                        ' with areaslot -1.
                                        For e = 0 To game.Data.UnitObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitList(c)).SFCount
                                            'Subform destroyed, so increase the regiimes losses
                                            sf = game.Data.UnitObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitList(c)).SFList(e)
                                            game.Data.RegimeObj(game.Data.UnitObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitList(c)).Regime).SLoss(game.Data.SFObj(sf).Type, game.Data.Round) += game.Data.SFObj(sf).Qty
                                        Next

                                        'Map stuff
                                        If game.EditObj.UnitSelected = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitList(c) Then game.EditObj.UnitSelected = -1
                                        game.Data.RemoveUnit(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitList(c), game, False)
                                        game.HandyFunctionsObj.HistoryAddHex(x, y, game.EditObj.EventMap, -1, -1, -1, -1, Nothing, -1, "Unit removed", -1, -1, False, "", "")

                                    End If
                                Next
                            End If
                        Else
                            'NORMAL EVACUATE UNIT PROCESSING
                            For b = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitCounter To 0 Step -1
                                ' Any unit not allied with toregnr changes side where it stands.
                                ' Its position and subformations are untouched, and no loss is
                                ' recorded.
                                e = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitList(b)
                                If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.UnitObj(e).Regime, toregnr, False) = False Then
                                    'Fraction changes to new regime (occupied by indepandant)
                                    game.Data.UnitObj(e).Regime = toregnr
                                End If
                            Next
                        End If

                        'ChangeRegimes
                        '3. Change hex owner to new regnr & Recon to 999

                        game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime = toregnr
                        ' The new owner gets full recon (999) on the hex. MaxRecon is raised as
                        ' well only when it is currently that regime's turn.
                        game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).ReconPts(toregnr) = 999
                        If game.Data.Turn = toregnr And toregnr <> -1 Then game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).MaxRecon = 999

                        '4. Change ProductionSpots
                        loc = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Location
                        ' A captured location has all four production slots (0 to 3) wiped:
                        ' percentages and remainders go to 0 and Production to -1, meaning no
                        ' item. Its HQ link is also removed.
                        If loc > -1 Then
                            g = 0
                            Do
                                game.Data.LocObj(loc).ProdPercent(g) = 0
                                game.Data.LocObj(loc).ProdPointRemainder(g) = 0
                                game.Data.LocObj(loc).ProdPercent(g) = 0
                                game.Data.LocObj(loc).Production(g) = -1
                                g += 1
                            Loop Until g > 3
                            game.Data.LocObj(loc).HQ = -1
                        End If

                    End If
                End If
            Next
        Next

        'Adjust Prod
        For loc = 0 To game.Data.LocCounter
            ' After all hexes have changed hands, every location on map 0 that toregnr now owns is
            ' rechecked, including ones it held before. Any slot whose item CanProduceItem rejects
            ' for toregnr is cleared the same way, and slots already at -1 are skipped.
            If game.Data.MapObj(0).HexObj(game.Data.LocObj(loc).X, game.Data.LocObj(loc).Y).Regime = toregnr Then
                g = 0
                Do
                    If game.Data.LocObj(loc).Production(g) > -1 Then
                        If game.HandyFunctionsObj.CanProduceItem(loc, toregnr, game.Data.LocObj(loc).Production(g), -1, False, True).result = False Then
                            game.Data.LocObj(loc).ProdPercent(g) = 0
                            game.Data.LocObj(loc).ProdPointRemainder(g) = 0
                            game.Data.LocObj(loc).ProdPercent(g) = 0
                            game.Data.LocObj(loc).Production(g) = -1
                        End If
                    End If
                    g += 1
                Loop Until g > 3
            End If
        Next
    End Sub


    ''' <summary>
    ''' Removes the subformations of regnr's units whose PreDef is -1. Only those of people pplnr
    ''' are removed, or all of them when pplnr is -1, and each is booked as a loss for the current
    ''' round.
    ''' </summary>
    Sub ExecDisbandUnits(ByVal regnr As Integer, ByVal pplnr As Integer, ByVal val3 As Integer, ByVal data4 As Integer, ByVal datastring As String)
        Dim a As Integer
        Dim b As Integer
        Dim c As Integer
        Dim d As Integer

        ' Units are walked from the highest index down, so if RemoveUnit renumbers units above the
        ' removed one, only units already visited are affected.
        For c = game.Data.UnitCounter To 0 Step -1
            If game.Data.UnitObj(c).Regime = regnr And game.Data.UnitObj(c).PreDef = -1 Then
                d = game.Data.UnitObj(c).SFCount
                If d > -1 Then
                    ' Subformations are also taken from the last index down, for the same reason.
                    For b = game.Data.UnitObj(c).SFCount To 0 Step -1
                        a = game.Data.UnitObj(c).SFList(b)
                        If game.Data.SFObj(a).People = pplnr Or pplnr = -1 Then
                            game.Data.RegimeObj(regnr).SLoss(game.Data.SFObj(a).Type, game.Data.Round) += game.Data.SFObj(a).Qty
                            game.Data.RemoveSF(a)
                        End If
                    Next
                End If
                ' This test relies on RemoveSF taking each subformation out of the unit's list, so
                ' SFCount reaches -1 once all are gone. Because d holds the count from before this
                ' call, a unit that already had no subformations is kept; only units emptied here
                ' are removed.
                If d > -1 And game.Data.UnitObj(c).SFCount = -1 Then

                    If game.EditObj.UnitSelected = c Then game.EditObj.UnitSelected = -1
                    game.Data.RemoveUnit(c, game, False)
                End If
            End If
        Next
    End Sub

    Sub ExecChangeDipBlock(ByVal regnr As Integer, ByVal val2 As Integer, ByVal val3 As Integer, ByVal data4 As Integer, ByVal datastring As String)
        ' Flips the flag, so running this event twice restores the original value.
        game.Data.RegimeObj(regnr).DipBlock = Not (game.Data.RegimeObj(regnr).DipBlock)
    End Sub

    Sub ExecDoStructuralDammage(ByVal x As Integer, ByVal y As Integer, ByVal dammpts As Integer, ByVal data4 As Integer, ByVal datastring As String)
        Dim loc As Integer
        ' Coordinates beyond map 0's width or height end the call without effect.
        If x > game.Data.MapObj(0).MapWidth Or y > game.Data.MapObj(0).MapHeight Then Exit Sub
        loc = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Location

        If loc > -1 Then
            ' A positive amount goes through DoStrucPtsDammage. Zero or a negative amount is added
            ' back as repair, and zero leaves the points unchanged.
            If dammpts > 0 Then
                'DO STRUCTURAL DAMMAGE
                game.HandyFunctionsObj.DoStrucPtsDammage(x, y, game.EditObj.EventMap, dammpts, True, False)
            Else
                'REPAIR STRUCTURAL DAMMAGE
                game.Data.LocObj(loc).StructuralPts += Math.Abs(dammpts)
            End If
            ' The location index is read again after the damage or repair step, and only a hex
            ' that still has a location is capped at its type's maximum. Example: with a maximum
            ' of 100 and a current value of 90, a repair of -30 gives 120, which is capped to 100.
            loc = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Location
            If loc > -1 Then
                If game.Data.LocTypeObj(game.Data.LocObj(loc).Type).StructuralPts < game.Data.LocObj(loc).StructuralPts Then game.Data.LocObj(loc).StructuralPts = game.Data.LocTypeObj(game.Data.LocObj(loc).Type).StructuralPts
            End If

        End If

    End Sub

    Sub ExecSetLT(ByVal x As Integer, ByVal y As Integer, ByVal v As Integer, ByVal data4 As Integer, ByVal datastring As String)
        Dim c As Integer
        Dim m As Integer
        ' Values outside 0..LandscapeTypeCounter are ignored and leave the hex unchanged.
        If v > -1 And v <= game.Data.LandscapeTypeCounter Then
            game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).LandscapeType = v
            'DELETE raodtypes if at sea
            If game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).LandscapeType).IsSea = True Then
                ' Turning a hex to sea clears roads, rivers and bridges on all six sides, plus the
                ' matching side of each neighbour on the map. HexNeighbour takes a 1-based
                ' direction, hence c + 1.
                For c = 0 To 5
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).RoadType(c) = -1
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).RiverType(c) = -1
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Bridge(c) = False
                    Dim newcoordinate As Coordinate = game.HandyFunctionsObj.HexNeighbour(x, y, game.EditObj.EventMap, c + 1)
                    If newcoordinate.onmap Then
                        ' The neighbour's side that faces back is the opposite one, (c + 3) mod 6.
                        ' Example: side 4 gives 7, which wraps to 1.
                        m = c + 3
                        If m > 5 Then m -= 6
                        game.Data.MapObj(newcoordinate.map).HexObj(newcoordinate.x, newcoordinate.y).RoadType(m) = -1
                        game.Data.MapObj(newcoordinate.map).HexObj(newcoordinate.x, newcoordinate.y).RiverType(m) = -1
                        game.Data.MapObj(newcoordinate.map).HexObj(newcoordinate.x, newcoordinate.y).Bridge(m) = False
                    End If
                Next
            End If
        End If
    End Sub

    Sub ExecSetSprite(ByVal x As Integer, ByVal y As Integer, ByVal v As Integer, ByVal data4 As Integer, ByVal datastring As String)
        ' The sprite number must lie in 0..BasicSpriteCounter of the landscape type now on the
        ' hex; other values are ignored.
        If v > -1 And v <= game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).LandscapeType).BasicSpriteCounter Then
            game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).SpriteNr = v
        End If
    End Sub

    Sub ExecSetSlot(ByVal x As Integer, ByVal y As Integer, ByVal code As Integer, ByVal v As Integer, ByVal datastring As String)
        ' No range check is made: code selects the area-code slot and v is stored as given.
        game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).AreaCode(code) = v
    End Sub

    Sub ExecChangecombatMod(ByVal pplnr As Integer, ByVal pplgroup As Integer, ByVal newpercent As Integer, ByVal data4 As Integer, ByVal datastring As String)
        ' VB's / is floating division, so a newpercent of 150 yields 1.5 and 75 yields 0.75 before
        ' storage.
        game.Data.PeopleObj(pplnr).BattleForMod(pplgroup) = newpercent / 100
    End Sub

    Sub ExecMoveModifier(ByVal movetype As Integer, ByVal percent As Integer, ByVal val3 As Integer, ByVal data4 As Integer, ByVal datastring As String)
        Dim a As Integer
        ' All 100 move-type slots (0 to 99) are visited. movetype -1 writes percent into every
        ' slot; any other value writes only its own slot.
        For a = 0 To 99
            If a = movetype Or movetype = -1 Then game.Data.MoveTypePenalty(a) = percent
        Next
    End Sub

    Sub ExecMoveTypeTransportType(ByVal movetype As Integer, ByVal val2 As Integer, ByVal val3 As Integer, ByVal data4 As Integer, ByVal datastring As String)
        Dim a As Integer
        ' Same pattern as ExecMoveModifier: movetype -1 sets each of the 100 slots to val2.
        For a = 0 To 99
            If a = movetype Or movetype = -1 Then game.Data.transportMovementType(a) = val2
        Next
    End Sub

    Sub ExecCombatModifier(ByVal unittype As Integer, ByVal percent As Integer, ByVal val3 As Integer, ByVal data4 As Integer, ByVal datastring As String)
        ' Unlike the move modifiers, there is no -1 meaning all; exactly one unit-type slot is
        ' set.
        game.Data.UnitTypePenalty(unittype) = percent
    End Sub

    Sub ExecWheater(ByVal r As Integer, ByVal g As Integer, ByVal b As Integer, ByVal data4 As Integer, ByVal datastring As String)
        ' Slots 0, 1 and 2 receive r, g and b in that order.
        game.Data.WheaterColor(0) = r
        game.Data.WheaterColor(1) = g
        game.Data.WheaterColor(2) = b
    End Sub


    Sub ExecChangeRiver(ByVal x As Integer, ByVal y As Integer, ByVal oldriver As Integer, ByVal newriver As Integer, ByVal datastring As String)
        Dim c As Integer
        Dim d As Integer
        For c = 0 To 5
            ' Every side carrying oldriver is switched, not just the first. The neighbour across
            ' that side is updated too. HexFacing gives the neighbour's side facing back as a
            ' 1-based number, hence d - 1, so both hexes agree on the river.
            If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).RiverType(c) = oldriver Then
                game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).RiverType(c) = newriver

                Dim newcoordinate As Coordinate = game.HandyFunctionsObj.HexNeighbour(x, y, game.EditObj.EventMap, c + 1)

                If newcoordinate.onmap = True Then
                    d = game.HandyFunctionsObj.HexFacing(newcoordinate.x, newcoordinate.y, game.EditObj.EventMap, x, y, game.EditObj.EventMap)
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(newcoordinate.x, newcoordinate.y).RiverType(d - 1) = newriver
                End If
            End If
        Next
    End Sub

    Sub ExecChangeRoad(ByVal x As Integer, ByVal y As Integer, ByVal oldroad As Integer, ByVal newroad As Integer, ByVal datastring As String)
        Dim c As Integer
        Dim d As Integer
        For c = 0 To 5
            ' Only this hex's sides change; unlike ExecChangeRiver, neighbours keep their road
            ' values.
            If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).RoadType(c) = oldroad Then game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).RoadType(c) = newroad
        Next
    End Sub

    Sub ExecChangeBridge(ByVal x As Integer, ByVal y As Integer, ByVal direction As Integer, ByVal bridge As Integer, ByVal datastring As String)
        Dim c As Integer
        Dim d As Integer

        ' direction is 0-based here and is passed to HexNeighbour as direction + 1.
        Dim newcoordinate As Coordinate = game.HandyFunctionsObj.HexNeighbour(x, y, game.EditObj.EventMap, direction + 1)

        If newcoordinate.onmap = True Then
            ' HexFacing returns the neighbour's side facing back, 1-based, so it is reduced by one
            ' before indexing Bridge.
            d = game.HandyFunctionsObj.HexFacing(newcoordinate.x, newcoordinate.y, game.EditObj.EventMap, x, y, game.EditObj.EventMap)
            d = d - 1
            ' A bridge value of -1 removes the bridge; any other value places one.
            If bridge = -1 Then
                game.Data.MapObj(game.EditObj.EventMap).HexObj(newcoordinate.x, newcoordinate.y).Bridge(d) = False
            Else
                game.Data.MapObj(game.EditObj.EventMap).HexObj(newcoordinate.x, newcoordinate.y).Bridge(d) = True
            End If
        End If
        ' This hex's own side is set even when the neighbour lies off the map.
        If bridge = -1 Then
            game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Bridge(direction) = False
        Else
            game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Bridge(direction) = True
        End If

    End Sub

    Sub ExecChangeAIVP(ByVal x As Integer, ByVal y As Integer, ByVal regnr As Integer, ByVal aivp As Integer, ByVal datastring As String)
        Dim i As Integer
        ' regnr -1 writes aivp into this hex's value for every regime from 0 to RegimeCounter.
        ' Only layer 0 of AIVP is ever changed.
        If regnr = -1 Then
            For i = 0 To game.Data.RegimeCounter
                game.Data.RegimeObj(i).AIVP(0).Value(x, y) = aivp
            Next
        Else
            game.Data.RegimeObj(regnr).AIVP(0).Value(x, y) = aivp
        End If
    End Sub

    ''' <summary>
    ''' Removes, adds or retypes the location on hex (x, y). loctype -1 removes it; otherwise ppl
    ''' becomes the location's people and datastring can supply a name.
    ''' </summary>
    Sub ExecChangeLocType(ByVal x As Integer, ByVal y As Integer, ByVal loctype As Integer, ByVal ppl As Integer, ByVal datastring As String)
        Dim c As Integer
        Dim r As Boolean
        Dim e As Integer
        Dim i As Integer
        Dim j As Integer
        Dim sf As Integer
        Dim u As Integer
        Dim l As Integer
        Dim regnr As Integer
        Dim p As Single
        Dim loc As Integer

        'INSERT TEMPSTRING REPLACEMENT ROUTINES
        Dim result As Boolean = True
        ' Each [tempstring]n[/tempstring] pair is replaced by RealTempString(n), and the loop
        ' repeats until no complete pair remains, so a replacement that itself holds a pair is
        ' expanded too. Example: in "A[tempstring]2[/tempstring]B" the opening tag is at 2 and the
        ' closing tag at 15. The number is read from position 14 with length 1, and the result is
        ' "A" & RealTempString(2) & "B".
        While result = True
            result = False
            Dim position As Integer = InStr(datastring, "[tempstring]")
            If position > 0 Then
                Dim position2 As Integer = InStr(datastring, "[/tempstring]")
                ' A closing tag found before the opening one ends the loop and leaves the text as
                ' it is.
                If position2 > position And position2 > 0 Then
                    Dim tempstring As String = Mid(datastring, position + Len("[tempstring]"), position2 - (position + Len("[tempstring]")))
                    Dim stringnr As Integer
                    ' Val reads text that does not start with a number as 0.
                    stringnr = Val(tempstring)
                    Dim replacestring As String = game.Data.RealTempString(stringnr)
                    Dim newstring As String = Left(datastring, position - 1) & replacestring & Mid(datastring, position2 + Len("[/tempstring]"))
                    datastring = newstring
                    result = True
                End If
            End If
        End While


        regnr = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime

        ' With loctype -1, any existing location is removed and unit entrenchment is not
        ' recalculated.
        If loctype = -1 Then
            'Remove Loc
            If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Location > -1 Then game.Data.RemoveLoc(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Location)
        Else
            'Add/Change Loc

            If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Location = -1 Then
                ' The new location is taken to be the last one, at LocCounter, once AddLoc
                ' returns.
                game.Data.AddLoc(x, y, 0)


                game.Data.LocObj(game.Data.LocCounter).Type = loctype
                game.Data.LocObj(game.Data.LocCounter).People = ppl
                ' Supply bases start full with mode 1; any other type starts empty with mode 0.
                If game.Data.LocTypeObj(loctype).isSupplyBase = True Then
                    game.Data.LocObj(game.Data.LocCounter).supply = game.Data.LocTypeObj(loctype).maxSupply
                    game.Data.LocObj(game.Data.LocCounter).fuel = game.Data.LocTypeObj(loctype).maxFuel
                    game.Data.LocObj(game.Data.LocCounter).supplyBaseMode = 1
                    game.Data.LocObj(game.Data.LocCounter).supplyBaseFixed = 0
                Else
                    game.Data.LocObj(game.Data.LocCounter).supply = 0
                    game.Data.LocObj(game.Data.LocCounter).fuel = 0
                    game.Data.LocObj(game.Data.LocCounter).supplyBaseMode = 0
                    game.Data.LocObj(game.Data.LocCounter).supplyBaseFixed = 0
                End If
                game.Data.LocObj(game.Data.LocCounter).StructuralPts = game.Data.LocTypeObj(loctype).StructuralPts
                game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Location = game.Data.LocCounter


                'OverdrawLT
                If game.Data.LocTypeObj(loctype).OverdrawLTNr > -1 Then
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).LandscapeType = game.Data.LocTypeObj(loctype).OverdrawLTNr
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).SpriteNr = game.Data.LocTypeObj(loctype).OverdrawSpriteNr
                End If

                'Add Picture
                If game.Data.LocTypeObj(loctype).PictureLT > -1 And game.Data.LocTypeObj(loctype).PictureSprite > -1 Then
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).SpecialType = game.Data.LocTypeObj(loctype).PictureLT
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).SpecialSprite = game.Data.LocTypeObj(loctype).PictureSprite
                End If


                ' The hex's own name is the default. Any datastring longer than one character
                ' overrides it, including a "random..." command, which is then replaced below.
                game.Data.LocObj(game.Data.LocCounter).Name = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Name
                If Len(datastring) > 1 Then game.Data.LocObj(game.Data.LocCounter).Name = datastring


                ' AutoProd puts that item in slot 0 at 100 percent. LocationProductionPrognosis
                ' then runs with the new location in place.
                If game.Data.LocTypeObj(loctype).AutoProd > -1 Then
                    game.Data.LocObj(game.Data.LocCounter).ProdPercent(0) = 100
                    game.Data.LocObj(game.Data.LocCounter).Production(0) = game.Data.LocTypeObj(loctype).AutoProd
                End If
                game.ProcessingObj.LocationProductionPrognosis()

                ' LCase makes the match case-insensitive and it may occur anywhere, but the list
                ' ID is read from the seventh character on, so the text is expected to begin with
                ' those six letters. Example: "random12" gives ID 12.
                If InStr(LCase(datastring), "random", CompareMethod.Binary) > 0 Then
                    Dim stingent As Integer = 0

                    Dim sourcelistid As Integer
                    Dim listrow As Integer


                    Dim rnd As Integer
                    Dim newname As String = ""
                    Dim checkname As Integer = 0 'Shows if the new name to test already exists

                    ' Up to 1000 draws are tried, and a name already used by any location, the new
                    ' one included, is drawn again. If no unique name appears, the last drawn name
                    ' is kept even when repeated, or the name is empty if no row was ever drawn.
                    While stingent < 1000

                        stingent += 1

                        sourcelistid = Val(Mid(datastring, 7, datastring.Length - 6))
                        Dim sourcelistnr As Integer = game.HandyFunctionsObj.GetStringListByID(sourcelistid)
                        listrow = -1
                        ' A list index below 0 leaves listrow at -1, so that draw takes nothing.
                        ' Names come from column 1 of the drawn row.
                        If sourcelistnr > -1 Then listrow = game.ProcessingObj.GetRandomFromStringList(sourcelistnr, 0)


                        If listrow > -1 Then
                            newname = game.Data.StringListObj(sourcelistnr).Data(listrow, 1)
                            ' Check for Uniqueness
                            checkname = 0
                            For rnd = 0 To game.Data.LocCounter
                                If game.Data.LocObj(rnd).Name = newname Then
                                    checkname = 1
                                End If
                            Next

                            If checkname = 0 Then
                                Exit While

                            End If
                        End If

                    End While

                    game.Data.LocObj(game.Data.LocCounter).Name = newname

                End If

                ' loc is set in both branches so the entrenchment pass below sees the location.
                loc = game.Data.LocCounter

            Else

                loc = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Location

                ' The fraction of structure left is carried over to the new type. Example: 30 of
                ' 60 gives 0.5, so a new type with 200 points starts at 100.
                p = game.Data.LocObj(loc).StructuralPts / game.Data.LocTypeObj(game.Data.LocObj(loc).Type).StructuralPts

                game.Data.LocObj(loc).Type = loctype
                game.Data.LocObj(loc).People = ppl
                game.Data.LocObj(loc).StructuralPts = p * game.Data.LocTypeObj(loctype).StructuralPts

                ' On retyping, both overdraw numbers must be valid before the hex's landscape and
                ' sprite change.
                If game.Data.LocTypeObj(loctype).OverdrawLTNr > -1 And game.Data.LocTypeObj(loctype).OverdrawSpriteNr > -1 Then
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).LandscapeType = game.Data.LocTypeObj(loctype).OverdrawLTNr
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).SpriteNr = game.Data.LocTypeObj(loctype).OverdrawSpriteNr
                End If

                'Add Picture
                If game.Data.LocTypeObj(loctype).PictureLT > -1 And game.Data.LocTypeObj(loctype).PictureSprite > -1 Then
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).SpecialType = game.Data.LocTypeObj(loctype).PictureLT
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).SpecialSprite = game.Data.LocTypeObj(loctype).PictureSprite
                End If

                ' Retyping refills or empties supply and fuel exactly as for a new location.
                If game.Data.LocTypeObj(loctype).isSupplyBase = True Then
                    game.Data.LocObj(loc).supply = game.Data.LocTypeObj(loctype).maxSupply
                    game.Data.LocObj(loc).fuel = game.Data.LocTypeObj(loctype).maxFuel
                    game.Data.LocObj(loc).supplyBaseMode = 1
                    game.Data.LocObj(loc).supplyBaseFixed = 0
                Else
                    game.Data.LocObj(loc).supply = 0
                    game.Data.LocObj(loc).fuel = 0
                    game.Data.LocObj(loc).supplyBaseMode = 0
                    game.Data.LocObj(loc).supplyBaseFixed = 0
                End If
                ' Without a datastring of two or more characters, the existing name is kept.
                If Len(datastring) > 1 Then game.Data.LocObj(loc).Name = datastring

            End If

            ' For each unit on the hex (read from map 0), every subformation's entrenchment is
            ' clamped between a floor and a ceiling for its type's unit group. The bounds come
            ' from the hex's landscape, read after any overdraw, plus the location picture's
            ' landscape. Here sf holds a unit index.
            For e = 0 To game.Data.MapObj(0).HexObj(x, y).UnitCounter
                sf = game.Data.MapObj(0).HexObj(x, y).UnitList(e)

                For i = 0 To game.Data.UnitObj(sf).SFCount

                    u = game.Data.UnitObj(sf).SFList(i)
                    l = game.Data.MapObj(0).HexObj(x, y).LandscapeType
                    j = game.Data.SFTypeObj(game.Data.SFObj(u).Type).UnitGroup

                    c = game.Data.LandscapeTypeObj(l).DefBonus(j)
                    If loc > -1 Then
                        If game.Data.LocTypeObj(game.Data.LocObj(loc).Type).PictureLT > -1 Then
                            c += CInt(game.Data.LandscapeTypeObj(game.Data.LocTypeObj(game.Data.LocObj(loc).Type).PictureLT).DefBonus(j))
                        End If
                    End If
                    ' The floor is applied first. Example: DefBonus 20 plus a picture bonus of 10
                    ' gives 30, so a subformation at 10 is lifted to 30.
                    If c > game.Data.SFObj(u).CurrentEntrench Then game.Data.SFObj(u).CurrentEntrench = c

                    c = game.Data.LandscapeTypeObj(l).DefBonusMax(j)
                    If loc > -1 Then
                        If game.Data.LocTypeObj(game.Data.LocObj(loc).Type).PictureLT > -1 Then
                            c += CInt(game.Data.LandscapeTypeObj(game.Data.LocTypeObj(game.Data.LocObj(loc).Type).PictureLT).DefBonusMax(j))
                        End If
                    End If
                    ' The ceiling is applied after the floor and wins if the two conflict.
                    ' Example: DefBonusMax 50 plus 25 gives 75, so a value of 100 drops to 75.
                    ' 9999 is the absolute cap.
                    If c < game.Data.SFObj(u).CurrentEntrench Then game.Data.SFObj(u).CurrentEntrench = c
                    If 9999 < game.Data.SFObj(u).CurrentEntrench Then game.Data.SFObj(u).CurrentEntrench = 9999

                Next

            Next

        End If
    End Sub
End Class
