' Handles action-card play and the creation of units from historical unit models. The card
' routines either charge the card's cost and take it out of a hand, or skip both, and then run the
' card's event through EventRelatedObj.DoCheckSpecificEvent; after the main event they reset
' LastAP on every unit. AddNewUnitBasedOnHistorical charges power points and finds the nearest
' higher HQ. For a whole formation it clones the model historical record under an ordinal name,
' then either re-slots the units of an existing formation into the new record's subparts or
' creates new units for them. AutoConquerNeutral grows a regime by one ring of neutral land hexes,
' and SetExtraStat resets the statistics tab selection and stores up to three regime slot values
' for the current round.
Imports WindowsApplication1.GameClass
Imports System.Math

Partial Public Class ProcessingClass

    ''' <summary>
    ''' Plays a card from a regime's hand. The card index is read first, because removing a card
    ''' from the hand shifts the later entries. When the card leaves the hand depends on
    ''' game.Data.Product: up to 6 it is removed before the event runs; above 6 it is removed after
    ''' the event, unless dontDelete is set.
    ''' </summary>
    Public Sub PlayCard(ByVal regnr As Integer, ByVal cardinhandnr As Integer, Optional ByVal dontDelete As Boolean = False)
        Dim x As Integer
        Dim c As Integer
        Dim executingUnit As Integer
        c = game.Data.RegimeObj(regnr).ActionCard(cardinhandnr)
        ' For products up to 6 the card is gone from the hand before its event runs, so the event
        ' sees the hand without it.
        If game.Data.Product <= 6 Then
            game.Data.RegimeObj(regnr).RemoveActionCard(cardinhandnr)
        End If
        ' In product 7 a card with customCostType 1 and a positive customCostQty is paid from the
        ' "fp" entry of a string list instead of ResPts. Every other card, in every product, pays
        ' its PPCost from regnr's ResPts.
        If game.Data.Product = 7 Then
            If game.Data.ActionCardObj(c).customCostType = 1 And game.Data.ActionCardObj(c).customCostQty > 0 Then
                ' The "fp" entry is keyed by the id of the regime whose turn it is, not by regnr.
                ' It is stored as text, read with Val, lowered and written back; for example, fp
                ' 10 and customCostQty 3 leave 7.
                Dim sl As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 210, 0, 0))
                Dim fp As Integer = Val(game.Data.StringListObj(sl).GetData2(0, game.Data.RegimeObj(game.Data.Turn).id, 1, "fp", 2))
                fp = fp - game.Data.ActionCardObj(c).customCostQty
                game.Data.StringListObj(sl).SetData2(0, game.Data.RegimeObj(game.Data.Turn).id, 1, "fp", 2, fp, True)
            Else
                game.Data.RegimeObj(regnr).ResPts = game.Data.RegimeObj(regnr).ResPts - game.Data.ActionCardObj(c).PPCost
            End If
        Else
            game.Data.RegimeObj(regnr).ResPts = game.Data.RegimeObj(regnr).ResPts - game.Data.ActionCardObj(c).PPCost
        End If
        ' A card with UnitSelect passes the currently selected unit to its event as the executing
        ' unit; any other card passes -1.
        If game.Data.ActionCardObj(c).UnitSelect = True Then
            executingUnit = game.EditObj.UnitSelected
        Else
            executingUnit = -1
        End If
        ' The fourth argument is -1 because no historical-unit owner is involved here;
        ' PlayCardByUnit passes its unit index in this slot.
        game.EventRelatedObj.DoCheckSpecificEvent(game.Data.ActionCardObj(c).ExecuteEvent, game.Data.ActionCardObj(c).TempVar0, game.Data.ActionCardObj(c).TempVar1, -1, executingUnit, 0, 0, 0, 0, False)

        ' Removing the card only after the event in later products lets the event still find the
        ' card in the hand; dontDelete keeps it there for good.
        If game.Data.Product > 6 And dontDelete = False Then
            game.Data.RegimeObj(regnr).RemoveActionCard(cardinhandnr)
        End If

        ' After the card's effects, LastAP is reset to -1 for every unit from 0 through
        ' UnitCounter, as the other non-pre-event card routines also do.
        For x = 0 To game.Data.UnitCounter
            game.Data.UnitObj(x).LastAP = -1
        Next
    End Sub

    ''' <summary>
    ''' Plays a card held by a unit's historical record rather than by its regime. The event runs
    ''' first, with unr as the owning unit. Then the first copy of cardnr is cut from the historical
    ''' hand, the regime pays PPCost, and any historical-variable cost is deducted. The result is
    ''' always OK = True, even when cardnr was not in the hand.
    ''' </summary>
    Public Function PlayCardByUnit(ByVal unr As Integer, ByVal cardnr As Integer) As TryActionCardUnitClass
        Dim x As Integer
        Dim c As Integer
        Dim cardinhandnr As Integer
        Dim executingUnit As Integer
        Dim regnr As Integer = game.Data.UnitObj(unr).Regime
        c = game.Data.UnitObj(unr).Historical
        If game.Data.ActionCardObj(cardnr).UnitSelect = True Then
            executingUnit = game.EditObj.UnitSelected
        Else
            executingUnit = -1
        End If
        game.EventRelatedObj.DoCheckSpecificEvent(game.Data.ActionCardObj(cardnr).ExecuteEvent, game.Data.ActionCardObj(cardnr).TempVar0, game.Data.ActionCardObj(cardnr).TempVar1, unr, executingUnit, 0, 0, 0, 0, False)

        ' Removes the first matching entry by shifting the later ones down by one. Example: hand
        ' [4,7,9] with HandCardCounter 2 and cardnr 7 matches at x=1, becomes [4,9] with counter
        ' 1, and the array is shrunk to two slots. Only the first copy of a duplicated card is
        ' removed.
        For x = 0 To game.Data.HistoricalUnitObj(c).HandCardCounter
            If game.Data.HistoricalUnitObj(c).HandCard(x) = cardnr Then
                For cardinhandnr = x To game.Data.HistoricalUnitObj(c).HandCardCounter - 1
                    game.Data.HistoricalUnitObj(c).HandCard(cardinhandnr) = game.Data.HistoricalUnitObj(c).HandCard(cardinhandnr + 1)
                Next
                game.Data.HistoricalUnitObj(c).HandCardCounter = game.Data.HistoricalUnitObj(c).HandCardCounter - 1
                ' When the last card is removed the counter drops to -1 and the array is not
                ' resized, so only the counter marks the hand as empty.
                If game.Data.HistoricalUnitObj(c).HandCardCounter > -1 Then
                    ReDim Preserve game.Data.HistoricalUnitObj(c).HandCard(game.Data.HistoricalUnitObj(c).HandCardCounter)
                End If

                Exit For
            End If
        Next
        game.Data.RegimeObj(regnr).ResPts = game.Data.RegimeObj(regnr).ResPts - game.Data.ActionCardObj(cardnr).PPCost
        ' A HisVarCostType of -1 means the card has no historical-variable cost. Otherwise every
        ' HisVar slot of that type is reduced by HisVarCostQty, not just the first one.
        If game.Data.ActionCardObj(cardnr).HisVarCostType > -1 Then
            For x = 0 To game.Data.HistoricalUnitObj(c).HisVarCount
                If game.Data.HistoricalUnitObj(c).HisVarType(x) = game.Data.ActionCardObj(cardnr).HisVarCostType Then
                    game.Data.HistoricalUnitObj(c).HisVarValue(x) = game.Data.HistoricalUnitObj(c).HisVarValue(x) - game.Data.ActionCardObj(cardnr).HisVarCostQty
                End If
            Next
        End If
        For x = 0 To game.Data.UnitCounter
            game.Data.UnitObj(x).LastAP = -1
        Next
        Return New TryActionCardUnitClass With {.OK = True}
    End Function

    ''' <summary>
    ''' Runs a card's event by card index alone. No hand is touched and no cost is charged; only the
    ''' event and the LastAP reset happen.
    ''' </summary>
    Public Sub PlayCard(ByVal cardnr As Integer)
        Dim a As Integer
        Dim executingUnit As Integer
        If game.Data.ActionCardObj(cardnr).UnitSelect = True Then
            executingUnit = game.EditObj.UnitSelected
        Else
            executingUnit = -1
        End If
        game.EventRelatedObj.DoCheckSpecificEvent(game.Data.ActionCardObj(cardnr).ExecuteEvent, game.Data.ActionCardObj(cardnr).TempVar0, game.Data.ActionCardObj(cardnr).TempVar1, -1, executingUnit, 0, 0, 0, 0, False)
        For a = 0 To game.Data.UnitCounter
            game.Data.UnitObj(a).LastAP = -1
        Next
    End Sub
    ''' <summary>
    ''' Prepares a card for play. Every unit's TempUnitSelectable is cleared first, so the
    ''' PreExecuteEvent starts from a state where no unit is selectable. The selected unit goes in
    ''' the fourth event argument and -1 in the fifth, the reverse of the slots PlayCard uses.
    ''' </summary>
    Public Sub PlayCardPreEvent(ByVal cardnr As Integer)
        Dim x As Integer
        Dim executingUnit As Integer
        If game.Data.ActionCardObj(cardnr).UnitSelect = True Then
            executingUnit = game.EditObj.UnitSelected
        Else
            executingUnit = game.EditObj.UnitSelected
        End If
        For x = 0 To game.Data.UnitCounter
            game.Data.UnitObj(x).TempUnitSelectable = False
        Next
        game.EventRelatedObj.DoCheckSpecificEvent(game.Data.ActionCardObj(cardnr).PreExecuteEvent, game.Data.ActionCardObj(cardnr).TempVar0, game.Data.ActionCardObj(cardnr).TempVar1, executingUnit, -1, 0, 0, 0, 0, False)
    End Sub

    ''' <summary>
    ''' Hand-based version of the pre-event step. It looks the card up in regnr's hand and runs
    ''' PreExecuteEvent only when it is set (&gt; -1), passing zeros for the unit arguments. Neither
    ''' the hand nor any resources change.
    ''' </summary>
    Public Sub PlayCardPreEvent(ByVal regnr As Integer, ByVal cardinhandnr As Integer)
        Dim x As Integer
        Dim cardnr As Integer
        For x = 0 To game.Data.UnitCounter
            game.Data.UnitObj(x).TempUnitSelectable = False
        Next
        cardnr = game.Data.RegimeObj(regnr).ActionCard(cardinhandnr)
        If game.Data.ActionCardObj(cardnr).PreExecuteEvent > -1 Then
            game.EventRelatedObj.DoCheckSpecificEvent(game.Data.ActionCardObj(cardnr).PreExecuteEvent, game.Data.ActionCardObj(cardnr).TempVar0, game.Data.ActionCardObj(cardnr).TempVar1, 0, 0, 0, 0, 0, 0, False)
        End If
    End Sub


    ''' <summary>
    ''' x, y and map place any new units. reg owns the new historical record, and his is the model.
    ''' subpart = -1 builds a whole formation; any other value adds the unit for that one slot of
    ''' his. OverWriteUnr names an existing unit to reuse instead of adding one. freePPnoUnit skips
    ''' the cost, DontCreateUnits skips all unit work, and populateUnit copies the slot's predefined
    ''' unit into each created unit.
    ''' </summary>
    Public Sub AddNewUnitBasedOnHistorical(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer,
                                    ByVal reg As Integer, ByVal his As Integer, Optional ByVal subpart As Integer = -1,
                                    Optional ByVal OverWriteUnr As Integer = -1, Optional ByVal freePPnoUnit As Boolean = False,
                                    Optional ByVal DontCreateUnits As Boolean = False, Optional ByVal populateUnit As Boolean = False)
        Dim e As Integer
        Dim eCount As Integer
        Dim newhis As Integer
        Dim newunr As Integer
        Dim dummyvalue As Integer
        Dim txt As String
        Dim newCounterString As String
        Dim NrInNewUnit As Integer
        Dim oldNumberReused As Integer
        Dim HisUnitModelCounterList As SimpleList
        Dim HisUnitModelCounterAvailable As SimpleList
        Dim HisUnitModelCounterSorted As SimpleList
        Dim CheckUnr As Integer
        Dim subpartCount As Integer
        Dim unitCount As Integer
        Dim j As Integer
        Dim distance As Integer
        Dim minDistance As Integer
        Dim HQunit As Integer
        Dim CheckHis As Integer
        Dim SubPartCopied As Integer
        Dim SoldierCount As Integer
        Dim allpartsexist As Boolean
        Dim a As Integer
        ' 9999 matches the range cap passed to Distance, so any HQ the search reaches can become
        ' the nearest.
        minDistance = 9999
        HQunit = -1

        If subpart = -1 Then
            ' The whole model's PP is charged to the regime whose turn it is. Nothing is charged
            ' when freePPnoUnit is set, or when reg is AI and RuleVar(914) is 1.
            If Not (game.Data.RegimeObj(reg).AI = True And game.Data.RuleVar(914) = 1) AndAlso Not freePPnoUnit Then
                game.Data.RegimeObj(game.Data.Turn).ResPts = game.Data.RegimeObj(game.Data.Turn).ResPts - game.Data.HistoricalUnitObj(his).PP
            End If
        Else
            newhis = his
            subpartCount = 0
            ' Counts the filled subpart slots of his; a slot holding -1 is empty.
            For eCount = 0 To 9
                If game.Data.HistoricalUnitObj(his).SubParts(eCount) > -1 Then subpartCount += 1
            Next
            If Not (game.Data.RegimeObj(game.Data.Turn).AI = True And game.Data.RuleVar(914) = 1) AndAlso Not freePPnoUnit Then
                ' A single subpart costs the master model's PP divided by the number of filled
                ' slots, rounded by CInt. For example, PP 100 over 3 slots costs 33.
                game.Data.RegimeObj(game.Data.Turn).ResPts = game.Data.RegimeObj(game.Data.Turn).ResPts - CInt(game.Data.HistoricalUnitObj(game.Data.HistoricalUnitObj(his).ModelMaster).PP / subpartCount)
            End If

        End If

        'Find nearest HQ unit to copy new unit location from
        newhis = his
        ' Searches the non-predefined HQ units of his's TempRegime whose own historical record has
        ' a higher Type than his. The search runs before any clone exists, so newhis is still his
        ' here. Because the comparison is strict, the first unit found wins a tie. With no
        ' candidate, HQunit stays -1.
        For eCount = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(eCount).Regime = game.Data.HistoricalUnitObj(newhis).TempRegime AndAlso _
                game.Data.UnitObj(eCount).PreDef = -1 AndAlso game.Data.UnitObj(eCount).IsHQ = True AndAlso _
                game.Data.UnitObj(eCount).Historical > -1 Then
                'Only the highest HQ in the unit should be chosen
                If game.Data.HistoricalUnitObj(game.Data.UnitObj(eCount).Historical).Type > game.Data.HistoricalUnitObj(newhis).Type Then
                    distance = game.HandyFunctionsObj.Distance(game.Data.UnitObj(eCount).X, game.Data.UnitObj(eCount).Y, game.Data.UnitObj(eCount).Map, x, y, game.EditObj.EventMap, 9999)
                    If distance < minDistance Then
                        minDistance = distance
                        HQunit = eCount
                    End If
                End If
            End If
        Next


        If subpart = -1 Then
            ' The cloned record is appended at the end, so its index is the new
            ' HistoricalUnitCounter.
            game.Data.AddHistoricalUnit()
            newhis = game.Data.HistoricalUnitCounter
            ' The record whose NameCounter numbers the clone is his itself, or the record named by
            ' its UseModelCounter.
            NrInNewUnit = his
            If game.Data.HistoricalUnitObj(his).UseModelCounter > -1 Then
                NrInNewUnit = game.Data.HistoricalUnitObj(his).UseModelCounter
            End If
            oldNumberReused = 0
            ' Reuse is tried only when the model already has issued numbers and the roll
            ' CInt(Rnd*100), from 0 to 100, is below PercentOldName. For example, with
            ' PercentOldName 30 any roll of 29 or lower tries reuse.
            If game.Data.HistoricalUnitObj(NrInNewUnit).PercentOldName > CInt(Rnd() * 100) And game.Data.HistoricalUnitObj(NrInNewUnit).NameCounter > 0 Then
                'This means that there is a chance to use an "old" name that have been deleted or a never used name
                HisUnitModelCounterList = New SimpleList
                ' Gathers the numbers already taken among the current turn's historical records
                ' that are built from this model or share its counter.
                For e = 0 To game.Data.HistoricalUnitCounter
                    If game.Data.HistoricalUnitObj(e).TempRegime = game.Data.Turn Then
                        'Get all current names
                        If game.Data.HistoricalUnitObj(e).ModelMaster > -1 AndAlso (game.Data.HistoricalUnitObj(game.Data.HistoricalUnitObj(e).ModelMaster).UseModelCounter = NrInNewUnit Or game.Data.HistoricalUnitObj(e).ModelMaster = NrInNewUnit) Then
                            'This includes all models using the same "base model" or if this units are used in a model
                            HisUnitModelCounterList.Add(game.Data.HistoricalUnitObj(e).NameCounter, 1, 0, 0, 0, 0, 0, True, False)
                            ' Val reads the leading digits of the counter string, so "12b" also
                            ' marks 12 as taken.
                            HisUnitModelCounterList.Add(Val(game.Data.HistoricalUnitObj(e).CounterString), 1, 0, 0, 0, 0, 0, True, False)
                        End If
                    End If
                Next
                HisUnitModelCounterAvailable = New SimpleList
                ' Every number from 1 to NameCounter missing from that list is a candidate, and
                ' one is picked with equal chance. With none free, oldNumberReused stays 0 and a fresh number
                ' is issued below.
                For e = 1 To game.Data.HistoricalUnitObj(NrInNewUnit).NameCounter
                    If HisUnitModelCounterList.FindNr(e, -1, -1, -1, -1, -1) = -1 Then
                        'We try to find all counter numbers that are available to use...
                        'We don't care to try and find identical counter numbers (can be different strings)
                        HisUnitModelCounterAvailable.Add(e, 1, 0, 0, 0, 0, 0, True, False)
                    End If
                Next
                If HisUnitModelCounterAvailable.Counter > -1 Then
                    ' Int(Rnd*(Counter+1)) gives an index from 0 to Counter, so each free number
                    ' is equally likely.
                    dummyvalue = HisUnitModelCounterAvailable.Id(Int(Rnd() * (HisUnitModelCounterAvailable.Counter + 1)))
                    oldNumberReused = 1
                Else
                    oldNumberReused = 0
                End If
            End If
            If oldNumberReused = 0 Then
                ' A NameCounter of -1 marks a model without numbering. It is never incremented,
                ' and the -1 leads to the plain-name branch below.
                If game.Data.HistoricalUnitObj(NrInNewUnit).NameCounter > -1 Then
                    game.Data.HistoricalUnitObj(NrInNewUnit).NameCounter += 1
                End If
                dummyvalue = game.Data.HistoricalUnitObj(NrInNewUnit).NameCounter
            End If
            game.Data.HistoricalUnitObj(newhis).Counter = dummyvalue

            e = 0
            If dummyvalue > -1 Then
                txt = Trim(Str(dummyvalue))
                ' Picks the English ordinal suffix, with 11 to 13 as exceptions: 1→1st, 2→2nd,
                ' 23→23rd, 11→11th, 112→112th, 21→21st.
                If (dummyvalue + 10) Mod 10 = 1 And (dummyvalue + 100) Mod 100 <> 11 Then
                    txt += "st"
                ElseIf (dummyvalue + 10) Mod 10 = 2 And (dummyvalue + 100) Mod 100 <> 12 Then
                    txt += "nd"
                ElseIf (dummyvalue + 10) Mod 10 = 3 And (dummyvalue + 100) Mod 100 <> 13 Then
                    txt += "rd"
                Else
                    txt += "th"
                End If
                ' With UseRomans the suffix is dropped and the name starts with the Roman numeral.
                ' The model's CounterString is added after a space, unless its Val is -1.
                If game.Data.HistoricalUnitObj(his).UseRomans = True Then
                    newCounterString = game.HandyFunctionsObj.GetRomanNumerical(dummyvalue)
                    txt = newCounterString
                    If Len(game.Data.HistoricalUnitObj(his).CounterString) > 0 Then
                        If Val(game.Data.HistoricalUnitObj(his).CounterString) <> -1 Then
                            newCounterString = newCounterString & " " & game.Data.HistoricalUnitObj(his).CounterString
                        End If
                    End If
                Else
                    ' Otherwise the counter string is the number with the model's CounterString
                    ' added directly after it, with no space.
                    newCounterString = Trim(Str(dummyvalue))
                    If Len(game.Data.HistoricalUnitObj(his).CounterString) > 0 Then
                        If Val(game.Data.HistoricalUnitObj(his).CounterString) <> -1 Then
                            newCounterString += game.Data.HistoricalUnitObj(his).CounterString
                        End If
                    End If
                End If
                txt = txt & " " & game.Data.HistoricalUnitObj(his).Name
            Else
                ' Without a number, the name and counter string are copied from the model
                ' unchanged.
                txt = game.Data.HistoricalUnitObj(his).Name
                newCounterString = game.Data.HistoricalUnitObj(his).CounterString
            End If
            game.Data.HistoricalUnitObj(newhis).Name = txt
            game.Data.HistoricalUnitObj(newhis).CounterString = newCounterString
            game.Data.HistoricalUnitObj(newhis).SmallGfx = game.Data.HistoricalUnitObj(his).SmallGfx
            game.Data.HistoricalUnitObj(newhis).Counter = game.Data.HistoricalUnitObj(his).Counter
            game.Data.HistoricalUnitObj(newhis).Green = game.Data.HistoricalUnitObj(his).Green
            game.Data.HistoricalUnitObj(newhis).Red = game.Data.HistoricalUnitObj(his).Red
            game.Data.HistoricalUnitObj(newhis).Blue = game.Data.HistoricalUnitObj(his).Blue
            game.Data.HistoricalUnitObj(newhis).TempVar1 = game.Data.HistoricalUnitObj(his).TempVar1
            game.Data.HistoricalUnitObj(newhis).TempVar2 = game.Data.HistoricalUnitObj(his).TempVar2
            game.Data.HistoricalUnitObj(newhis).TempVar3 = game.Data.HistoricalUnitObj(his).TempVar3
            game.Data.HistoricalUnitObj(newhis).People = game.Data.HistoricalUnitObj(his).People
            game.Data.HistoricalUnitObj(newhis).UsePeopleGfx = game.Data.HistoricalUnitObj(his).UsePeopleGfx
            game.Data.HistoricalUnitObj(newhis).Type = game.Data.HistoricalUnitObj(his).Type
            game.Data.HistoricalUnitObj(newhis).NoSplit = game.Data.HistoricalUnitObj(his).NoSplit
            ' TempRegime and ModelMaster tie the clone to its owner and its model. The
            ' number-reuse search above relies on ModelMaster to find existing siblings.
            game.Data.HistoricalUnitObj(newhis).TempRegime = reg
            game.Data.HistoricalUnitObj(newhis).ModelMaster = his
            game.Data.HistoricalUnitObj(newhis).NameCounter = game.Data.HistoricalUnitObj(his).NameCounter

            If game.Data.RuleVar(343) > 0 And game.Data.HistoricalUnitObj(newhis).Type >= 5 Then
                For e = 0 To game.Data.HistoricalUnitCounter
                Next
            End If
        End If

        ' Only a whole-formation call copies the slot tables. For a single subpart, newhis is his
        ' and already holds them.
        For e = 0 To 9
            If subpart = -1 Or (subpart = e And subpart = -1) Then
                game.Data.HistoricalUnitObj(newhis).SubParts(e) = game.Data.HistoricalUnitObj(his).SubParts(e)
                game.Data.HistoricalUnitObj(newhis).Designation(e) = game.Data.HistoricalUnitObj(his).Designation(e)
                game.Data.HistoricalUnitObj(newhis).DesignationSmall(e) = game.Data.HistoricalUnitObj(his).DesignationSmall(e)
            End If
        Next
        SubPartCopied = 0
        ' Both lists are reused from here on. The first holds the unit indices of the formation
        ' being overwritten; the second holds the subpart slots of newhis that have already been
        ' claimed.
        HisUnitModelCounterList = New SimpleList
        HisUnitModelCounterAvailable = New SimpleList

        'Creating a simple list of the current troops in the existing unit (can be 0)
        'Exception is if the Current unit is to disband (id = -1), then there is an extra test
        If OverWriteUnr > -1 Then
            ' A unit without a historical record is the only entry listed, and unitCount is set
            ' just so it is no longer 0.
            If game.Data.UnitObj(OverWriteUnr).Historical = -1 Then
                txt = "Unit is currently a to be disbanded formation."
                HisUnitModelCounterList.Add(OverWriteUnr, 0, 0, 0, 0, 0, 0, True, False)
                unitCount = 1 'Not important just enough to get it = 1
            Else
                ' A ModelMaster of -1 marks an ad-hoc formation. Either way, every non-predefined
                ' unit sharing OverWriteUnr's historical record is listed, and txt only describes
                ' the case.
                If game.Data.HistoricalUnitObj(game.Data.UnitObj(OverWriteUnr).Historical).ModelMaster = -1 Then
                    'This means that the unit is an ad-hoc unit
                    txt = "Unit is currently an ad hoc formation."
                    txt += " Current unit consists of " & Str(unitCount) & " subunits."
                    For e = 0 To game.Data.UnitCounter
                        If game.Data.UnitObj(e).PreDef = -1 Then
                            If game.Data.UnitObj(e).Historical = game.Data.UnitObj(OverWriteUnr).Historical Then
                                unitCount += 1
                                HisUnitModelCounterList.Add(e, 0, 0, 0, 0, 0, 0, True, False)
                            End If
                        End If
                    Next
                Else
                    'Unit is not an adhoc unit but a tested unit type
                    txt = "Current Model is " & game.Data.HistoricalUnitObj(game.Data.HistoricalUnitObj(game.Data.UnitObj(OverWriteUnr).Historical).ModelMaster).Name
                    For e = 0 To game.Data.UnitCounter
                        If game.Data.UnitObj(e).PreDef = -1 Then
                            If game.Data.UnitObj(e).Historical = game.Data.UnitObj(OverWriteUnr).Historical Then
                                unitCount += 1
                                HisUnitModelCounterList.Add(e, 0, 0, 0, 0, 0, 0, True, False)
                            End If
                        End If
                    Next
                    txt += " Current unit consists of " & Str(unitCount) & " subunits."
                End If
            End If
        End If

        'This is the first of two big loops
        'what we try to do is create a new unit by using the old unit as base where possible
        If subpart = -1 And OverWriteUnr > -1 And DontCreateUnits = False Then
            ' The list is walked from the end, because placed units are removed from it during the
            ' walk.
            For e = HisUnitModelCounterList.Counter To 0 Step -1
                CheckUnr = HisUnitModelCounterList.Id(e)
                CheckHis = game.Data.UnitObj(CheckUnr).Historical
                subpartCount = game.Data.UnitObj(CheckUnr).HistoricalSubPart
                SubPartCopied = 0

                'The first test tries to see if the troops in the current subpart is a 100% match
                For j = 0 To 9
                    ' A unit with no historical record or no subpart cannot match by troops or
                    ' designation; only the power-point test below can place it.
                    If CheckHis > -1 And subpartCount > -1 Then
                        ' FindNr returning -1 means slot j is still unclaimed, so each slot of
                        ' newhis receives at most one unit.
                        If HisUnitModelCounterAvailable.FindNr(j, -1, -1, -1, -1, -1) = -1 Then
                            If game.Data.HistoricalUnitObj(newhis).SubParts(j) > -1 Then
                                If game.Data.HistoricalUnitObj(CheckHis).SubParts(subpartCount) = game.Data.HistoricalUnitObj(newhis).SubParts(j) Then
                                    'There is a match!!!!
                                    game.Data.UnitObj(CheckUnr).HistoricalSubPart = j
                                    HisUnitModelCounterAvailable.Add(j, 0, 0, 0, 0, 0, 0, True, False)
                                    game.Data.UnitObj(CheckUnr).Historical = newhis
                                    HisUnitModelCounterList.Remove(CheckUnr)
                                    SubPartCopied = 1
                                    Exit For
                                End If
                            End If
                        End If
                    End If
                Next

                'The second test tries to see if the troops in the current subpart is connected
                'to a designation on the new historical unit.
                If SubPartCopied = 0 Then
                    For j = 0 To 9
                        If CheckHis > -1 And subpartCount > -1 Then
                            If HisUnitModelCounterAvailable.FindNr(j, -1, -1, -1, -1, -1) = -1 Then
                                If game.Data.HistoricalUnitObj(newhis).Designation(j) > -1 Then
                                    If game.Data.HistoricalUnitObj(CheckHis).Designation(subpartCount) = game.Data.HistoricalUnitObj(newhis).Designation(j) Then
                                        'There is a match!!!!
                                        game.Data.UnitObj(CheckUnr).HistoricalSubPart = j
                                        HisUnitModelCounterAvailable.Add(j, 0, 0, 0, 0, 0, 0, True, False)
                                        game.Data.UnitObj(CheckUnr).Historical = newhis
                                        HisUnitModelCounterList.Remove(CheckUnr)
                                        SubPartCopied = 1
                                        Exit For
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If

                'If subpart copied is still 0 then try to see if there is some free subpart with the "closest" power points...
                If SubPartCopied = 0 Then
                    ' Each free, filled slot is scored with PowerPointsDifferent between this unit
                    ' and the slot's predefined unit. The entry that Sort puts first is taken.
                    HisUnitModelCounterSorted = New SimpleList
                    'First place all wanted subparts into a simpleList with the preferences that a large subunit should go first, then test out placing all possible units
                    'First sort a list
                    For j = 0 To 9
                        If HisUnitModelCounterAvailable.FindNr(j, -1, -1, -1, -1, -1) = -1 Then
                            If game.Data.HistoricalUnitObj(newhis).SubParts(j) > -1 Then
                                HisUnitModelCounterSorted.Add(j, game.HandyFunctionsObj.PowerPointsDifferent(CheckUnr, game.HandyFunctionsObj.GetPreDef(game.Data.HistoricalUnitObj(newhis).SubParts(j))), 0, 0, 0, 0, 0, True, False)
                            End If
                        End If
                    Next
                    HisUnitModelCounterSorted.Sort()
                    If HisUnitModelCounterSorted.Counter > -1 Then
                        j = HisUnitModelCounterSorted.Id(0)
                        game.Data.UnitObj(CheckUnr).HistoricalSubPart = j
                        HisUnitModelCounterAvailable.Add(j, 0, 0, 0, 0, 0, 0, True, False)
                        game.Data.UnitObj(CheckUnr).Historical = newhis
                        HisUnitModelCounterList.Remove(CheckUnr)
                        SubPartCopied = 1
                    End If
                End If
                ' A placed unit takes the new record's name, its regime, and IsHQ and StartPower
                ' from the predefined unit of its slot. StartSize is recounted after each
                ' placement, so the last count includes every unit placed.
                If SubPartCopied = 1 Then
                    game.Data.UnitObj(CheckUnr).Name = game.Data.HistoricalUnitObj(newhis).Name
                    game.Data.UnitObj(CheckUnr).IsHQ = game.Data.UnitObj(game.HandyFunctionsObj.GetPreDef(game.Data.HistoricalUnitObj(newhis).SubParts(game.Data.UnitObj(CheckUnr).HistoricalSubPart))).IsHQ
                    game.Data.UnitObj(CheckUnr).StartPower = game.HandyFunctionsObj.GetPowerPtsAbsolute(game.HandyFunctionsObj.GetPreDef(game.Data.HistoricalUnitObj(newhis).SubParts(game.Data.UnitObj(CheckUnr).HistoricalSubPart)), True, True)
                    game.Data.UnitObj(CheckUnr).Regime = game.Data.HistoricalUnitObj(newhis).TempRegime
                    SoldierCount = 0
                    For a = 0 To game.Data.UnitCounter
                        If game.Data.UnitObj(a).Historical = game.Data.UnitObj(CheckUnr).Historical Then
                            SoldierCount += 1
                        End If
                    Next
                    game.Data.HistoricalUnitObj(game.Data.UnitObj(CheckUnr).Historical).StartSize = SoldierCount
                End If
            Next
        Else
            If DontCreateUnits = False Then
                ' The flag is true when at least one subpart slot is filled, and is always true
                ' for products below 6.
                allpartsexist = False
                For dummyvalue = 0 To 9
                    If game.Data.HistoricalUnitObj(newhis).SubParts(dummyvalue) > -1 Then
                        allpartsexist = True
                    End If
                Next
                If game.Data.Product < 6 Then
                    allpartsexist = True
                End If
                'No unit existing, a new unit(s) will be created.
                For dummyvalue = 0 To 9
                    ' And binds tighter than Or. A slot qualifies when it is filled, or, for
                    ' product 6 and above when no slot is filled, slot 0 qualifies alone as a
                    ' single placeholder unit.
                    If (subpart = -1 Or subpart = dummyvalue) AndAlso (game.Data.HistoricalUnitObj(newhis).SubParts(dummyvalue) > -1 Or dummyvalue = 0 And allpartsexist = False And game.Data.Product >= 6) Then
                        If OverWriteUnr = -1 Then
                            ' A new unit is appended at map position (x, y, map), so its index is
                            ' the new UnitCounter.
                            game.Data.AddUnit(x, y, map)
                            newunr = game.Data.UnitCounter
                        Else
                            ' With OverWriteUnr, every qualifying slot writes into the same unit,
                            ' so the last qualifying slot decides its settings.
                            newunr = OverWriteUnr
                        End If
                        If populateUnit = True Then
                            game.HandyFunctionsObj.CopyUnit(newunr, game.HandyFunctionsObj.GetPreDef(game.Data.HistoricalUnitObj(newhis).SubParts(dummyvalue)), True)
                        End If
                        'If it exists at least one unit in the his unit then treat the numbers normally
                        game.Data.UnitObj(newunr).Name = game.Data.HistoricalUnitObj(newhis).Name
                        game.Data.UnitObj(newunr).Historical = newhis
                        If allpartsexist = True Then
                            game.Data.UnitObj(newunr).IsHQ = game.Data.UnitObj(game.HandyFunctionsObj.GetPreDef(game.Data.HistoricalUnitObj(newhis).SubParts(dummyvalue))).IsHQ
                            game.Data.UnitObj(newunr).HistoricalSubPart = dummyvalue
                        Else
                            game.Data.UnitObj(newunr).IsHQ = False
                            game.Data.UnitObj(newunr).HistoricalSubPart = 0
                        End If
                        game.Data.UnitObj(newunr).Regime = game.Data.HistoricalUnitObj(newhis).TempRegime
                        game.Data.UnitObj(newunr).StartPower = game.HandyFunctionsObj.GetPowerPtsAbsolute(game.HandyFunctionsObj.GetPreDef(game.Data.HistoricalUnitObj(newhis).SubParts(dummyvalue)), True, True)

                        ' In product 6, from round 1 on, every SF of the new unit starts with 0
                        ' AP.
                        If game.Data.Product = 6 And game.Data.Round >= 1 Then
                            For e = 0 To game.Data.UnitObj(newunr).SFCount
                                game.Data.SFObj(game.Data.UnitObj(newunr).SFList(e)).Ap = 0
                            Next

                        End If
                        ' Only freshly added units get the nearest HQ found above; an overwritten
                        ' unit keeps its own HQ.
                        If OverWriteUnr = -1 Then
                            game.Data.UnitObj(newunr).HQ = HQunit
                        End If
                        If subpart > -1 Then
                            'If a specific subpart have been selected then try and see if the HQ unit in the existing unit can take control over this
                            'unit model (so the standing orders find the higher HQ
                            For e = 0 To game.Data.UnitCounter - 1 'UnitCounter -1 can never be a disbanded unit
                                If game.Data.UnitObj(e).Historical = newhis And game.Data.UnitObj(e).HQ > -1 Then
                                    'This is the first unit with the same historical unit - if this unit have a HQ than coppy data from there
                                    game.Data.UnitObj(newunr).SODefendPercent = game.Data.UnitObj(e).SODefendPercent
                                    game.Data.UnitObj(newunr).HQ = game.Data.UnitObj(e).HQ
                                    game.Data.UnitObj(newunr).SOSupReqPercent = game.Data.UnitObj(e).SOSupReqPercent
                                    game.Data.UnitObj(newunr).SOReplacementPercent = game.Data.UnitObj(e).SOReplacementPercent
                                    game.Data.UnitObj(newunr).SOInterceptRdnStop = game.Data.UnitObj(e).SOInterceptRdnStop
                                    Exit For
                                End If
                            Next
                        End If
                    End If
                Next
                ' StartSize counts all units now tied to newhis. For example, three filled slots
                ' with no earlier units give 3.
                SoldierCount = 0
                For a = 0 To game.Data.UnitCounter
                    If game.Data.UnitObj(a).Historical = newhis Then
                        SoldierCount += 1
                    End If
                Next
                game.Data.HistoricalUnitObj(newhis).StartSize = SoldierCount
            End If
        End If


    End Sub

    ''' <summary>
    ''' Claims for regnr every neutral (Regime -1) land hex next to one of its hexes. Marking
    ''' happens in a first pass and claiming in a second, so newly taken hexes do not spread further
    ''' in the same call; growth is exactly one ring. A hex next to several owned hexes is marked
    ''' and recorded only once.
    ''' </summary>
    Public Sub AutoConquerNeutral(ByVal regnr As Integer)
        Dim auto(game.Data.MapCounter) As MapMatrix2
        Dim x As Integer
        Dim x2 As Integer
        Dim y As Integer
        Dim a As Integer
        Dim newx As Coordinate
        For x = 0 To game.Data.MapCounter
            ' One marker grid per map; a value of 1 means the hex will be taken.
            auto(x) = New MapMatrix2(game.Data.MapObj(x).MapWidth, game.Data.MapObj(x).MapHeight)
        Next
        game.Data.StepNr += 1

        For x2 = 0 To game.Data.MapCounter
            For x = 0 To game.Data.MapObj(x2).MapWidth
                For y = 0 To game.Data.MapObj(x2).MapHeight
                    If game.Data.MapObj(x2).HexObj(x, y).Regime = regnr Then
                        For a = 1 To 6
                            ' Directions 1 to 6 are the hex's neighbours on the same map; onmap is
                            ' False for a neighbour beyond the map edge.
                            newx = game.HandyFunctionsObj.HexNeighbourSameMap(x, y, x2, a)
                            If newx.onmap = True Then
                                If game.Data.MapObj(x2).HexObj(newx.x, newx.y).Regime = -1 Then
                                    ' Sea hexes are skipped, so only land is claimed.
                                    If game.Data.LandscapeTypeObj(game.Data.MapObj(x2).HexObj(newx.x, newx.y).LandscapeType).IsSea = False Then
                                        auto(x2).Value(newx.x, newx.y) = 1
                                    End If
                                End If
                            End If
                        Next
                    End If
                Next
            Next
        Next

        For x2 = 0 To game.Data.MapCounter
            For x = 0 To game.Data.MapObj(x2).MapWidth
                For y = 0 To game.Data.MapObj(x2).MapHeight
                    If auto(x2).Value(x, y) = 1 Then
                        game.Data.MapObj(x2).HexObj(x, y).Regime = regnr
                        ' Each claimed hex gets a history entry crediting regnr.
                        game.HandyFunctionsObj.HistoryAddHex(x, y, x2, regnr, -1, -1, -1, Nothing, -1, "", -1, -1, False, "", "")
                    End If
                Next
            Next
        Next

    End Sub

    ''' <summary>
    ''' Clears the statistics tab selection: uds_subtab 0 to 8, uds_page 0 to 8 by 0 to 18, and both
    ''' statsTab fields are set to -1. It then stores up to three RegimeSlot values in ExtraStat
    ''' rows 0 to 2 for the current round.
    ''' </summary>
    Public Sub SetExtraStat(ByVal regnr As Integer)
        Dim x As Integer
        For x = 0 To 8
            game.EditObj.uds_subtab(x) = -1
            Dim i14 As Integer
            For i14 = 0 To 18
                game.EditObj.uds_page(x, i14) = -1
            Next i14
        Next
        game.EditObj.statsTab_tab = -1
        game.EditObj.statsTab_item = -1
        ' RuleVar 650, 651 and 652 each name a regime slot. A value of 0 or less leaves that row
        ' untouched; for example, RuleVar(650) = 12 stores RegimeSlot(12) in ExtraStat(0, Round).
        If game.Data.RuleVar(650) > 0 Then
            game.Data.RegimeObj(regnr).ExtraStat(0, game.Data.Round) = game.Data.RegimeObj(regnr).RegimeSlot(game.Data.RuleVar(650))
        End If
        If game.Data.RuleVar(651) > 0 Then
            game.Data.RegimeObj(regnr).ExtraStat(1, game.Data.Round) = game.Data.RegimeObj(regnr).RegimeSlot(game.Data.RuleVar(651))
        End If
        If game.Data.RuleVar(652) > 0 Then
            game.Data.RegimeObj(regnr).ExtraStat(2, game.Data.Round) = game.Data.RegimeObj(regnr).RegimeSlot(game.Data.RuleVar(652))
        End If
    End Sub


End Class
