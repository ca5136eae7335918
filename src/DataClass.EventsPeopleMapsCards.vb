' Keeps the scenario's numbered lists of events, peoples, maps, item types and action cards
' consistent as entries are added, removed or reordered. Each list is an array paired with a
' counter that holds its highest index, so -1 means empty. Removal follows one pattern: the
' matching Change...Nr method is called with -1 to clear or delete whatever points at the entry,
' then each later entry moves down one slot and index a+1 is renamed to a. Reordering swaps two
' slots and swaps every reference to them, directly for events and through a temporary extra slot
' for peoples.
Partial Public Class DataClass
    Implements System.Runtime.Serialization.ISerializable


    ''' <summary>
    ''' Rewrites every stored event index equal to fromnr into toonr across action cards, the ten
    ''' variant event slots, historical unit auto events, SF type model events and location type AI
    ''' events. It only changes one way: fields already holding toonr stay as they are, so two
    ''' events become indistinguishable if toonr is in use.
    ''' </summary>
    Public Sub ChangeEventNr2(fromnr As Integer, toonr As Integer)

        Dim a, i, j As Integer

        For a = 0 To ActionCardCounter
            If ActionCardObj(a).ExecuteEvent = fromnr Then
                ActionCardObj(a).ExecuteEvent = toonr
            End If
            If ActionCardObj(a).PreExecuteEvent = fromnr Then
                ActionCardObj(a).PreExecuteEvent = toonr
            End If
        Next

        For a = 0 To 9
            If VariantEvent(a) = fromnr Then VariantEvent(a) = toonr
        Next

        For a = 0 To HistoricalUnitCounter
            For i = 0 To HistoricalUnitObj(a).AutoEventCounter
                If HistoricalUnitObj(a).AutoEvent(i) = fromnr Then
                    HistoricalUnitObj(a).AutoEvent(i) = toonr
                End If
            Next
        Next

        For a = 0 To SFTypeCounter
            If SFTypeObj(a).ModelNewEvent = fromnr Then SFTypeObj(a).ModelNewEvent = toonr
            ' The improve-event array is walked to its own upper bound here, whatever its length.
            For i = 0 To SFTypeObj(a).ModelImproveEvent.GetUpperBound(0)
                If SFTypeObj(a).ModelImproveEvent(i) = fromnr Then
                    SFTypeObj(a).ModelImproveEvent(i) = toonr
                End If
            Next
            If SFTypeObj(a).ModelInitialEvent = fromnr Then SFTypeObj(a).ModelInitialEvent = toonr
            For j = 0 To SFTypeObj(a).ModelVariantCounter
                If SFTypeObj(a).ModelVariantCheck(j) = fromnr Then
                    SFTypeObj(a).ModelVariantCheck(j) = toonr
                End If
                If SFTypeObj(a).ModelVariantExec(j) = fromnr Then
                    SFTypeObj(a).ModelVariantExec(j) = toonr
                End If
            Next
        Next

        For a = 0 To LocTypeCounter
            If LocTypeObj(a).AIEvent = fromnr Then
                LocTypeObj(a).AIEvent = toonr
            End If
            If LocTypeObj(a).AILocEvent = fromnr Then
                LocTypeObj(a).AILocEvent = toonr
            End If
            If LocTypeObj(a).AIAfterBuildEvent = fromnr Then
                LocTypeObj(a).AIAfterBuildEvent = toonr
            End If
        Next



    End Sub

    ''' <summary>
    ''' Swaps two event indices everywhere ChangeEventNr2 looks. The ElseIf matters: with fromnr=3
    ''' and toonr=4, a field holding 3 becomes 4 and is not turned back to 3 by the second test,
    ''' while a field holding 4 becomes 3.
    ''' </summary>
    Sub ChangeEventSwitchNr(fromnr As Integer, toonr As Integer)
        Dim a, i, j As Integer

        For a = 0 To ActionCardCounter
            If ActionCardObj(a).ExecuteEvent = fromnr Then
                ActionCardObj(a).ExecuteEvent = toonr
            ElseIf ActionCardObj(a).ExecuteEvent = toonr Then
                ActionCardObj(a).ExecuteEvent = fromnr
            End If
            If ActionCardObj(a).PreExecuteEvent = fromnr Then
                ActionCardObj(a).PreExecuteEvent = toonr
            ElseIf ActionCardObj(a).PreExecuteEvent = toonr Then
                ActionCardObj(a).PreExecuteEvent = fromnr
            End If
        Next

        For a = 0 To 9
            If VariantEvent(a) = fromnr Then
                VariantEvent(a) = toonr
            ElseIf VariantEvent(a) = toonr Then
                VariantEvent(a) = fromnr
            End If
        Next

        For a = 0 To HistoricalUnitCounter
            For i = 0 To HistoricalUnitObj(a).AutoEventCounter
                If HistoricalUnitObj(a).AutoEvent(i) = fromnr Then
                    HistoricalUnitObj(a).AutoEvent(i) = toonr
                ElseIf HistoricalUnitObj(a).AutoEvent(i) = toonr Then
                    HistoricalUnitObj(a).AutoEvent(i) = fromnr
                End If
            Next
        Next

        For a = 0 To SFTypeCounter
            If SFTypeObj(a).ModelNewEvent = fromnr Then
                SFTypeObj(a).ModelNewEvent = toonr
            ElseIf SFTypeObj(a).ModelNewEvent = toonr Then
                SFTypeObj(a).ModelNewEvent = fromnr
            End If
            ' Unlike ChangeEventNr2, this walks to ResearchCounter, so every SF type's
            ' improve-event array must reach at least that index.
            For i = 0 To ResearchCounter
                If SFTypeObj(a).ModelImproveEvent(i) = fromnr Then
                    SFTypeObj(a).ModelImproveEvent(i) = toonr
                ElseIf SFTypeObj(a).ModelImproveEvent(i) = toonr Then
                    SFTypeObj(a).ModelImproveEvent(i) = fromnr
                End If
            Next
            If SFTypeObj(a).ModelInitialEvent = fromnr Then
                SFTypeObj(a).ModelInitialEvent = toonr
            ElseIf SFTypeObj(a).ModelInitialEvent = toonr Then
                SFTypeObj(a).ModelInitialEvent = fromnr
            End If
            For j = 0 To SFTypeObj(a).ModelVariantCounter
                If SFTypeObj(a).ModelVariantCheck(j) = fromnr Then
                    SFTypeObj(a).ModelVariantCheck(j) = toonr
                ElseIf SFTypeObj(a).ModelVariantCheck(j) = toonr Then
                    SFTypeObj(a).ModelVariantCheck(j) = fromnr
                End If
                If SFTypeObj(a).ModelVariantExec(j) = fromnr Then
                    SFTypeObj(a).ModelVariantExec(j) = toonr
                ElseIf SFTypeObj(a).ModelVariantExec(j) = toonr Then
                    SFTypeObj(a).ModelVariantExec(j) = fromnr
                End If
            Next
        Next

        For a = 0 To LocTypeCounter
            If LocTypeObj(a).AIEvent = fromnr Then
                LocTypeObj(a).AIEvent = toonr
            ElseIf LocTypeObj(a).AIEvent = toonr Then
                LocTypeObj(a).AIEvent = fromnr
            End If
            If LocTypeObj(a).AILocEvent = fromnr Then
                LocTypeObj(a).AILocEvent = toonr
            ElseIf LocTypeObj(a).AILocEvent = toonr Then
                LocTypeObj(a).AILocEvent = fromnr
            End If
            If LocTypeObj(a).AIAfterBuildEvent = fromnr Then
                LocTypeObj(a).AIAfterBuildEvent = toonr
            ElseIf LocTypeObj(a).AIAfterBuildEvent = toonr Then
                LocTypeObj(a).AIAfterBuildEvent = fromnr
            End If
        Next

    End Sub

    ''' <summary>
    ''' Deletes event nr and closes the gap. With EventCounter=4 and nr=1, references to 1 first
    ''' become -1; then events 2, 3 and 4 move to slots 1, 2 and 3 while references 2→1, 3→2 and 4→3
    ''' are renamed in ascending order. Each rename lands on an index that has just been vacated, so
    ''' nothing collides.
    ''' </summary>
    Sub RemoveEvent(ByVal nr As Integer)
        ChangeEventNr2(nr, -1)
        If nr < EventCounter Then
            For a = nr To EventCounter - 1
                EventObj(a) = EventObj(a + 1)
                ChangeEventNr2(a + 1, a)
            Next
        End If

        EventCounter -= 1

        ' When the last event is removed the counter drops to -1 and the array keeps its old
        ' element, so the counter, not the array length, says the list is empty.
        If EventCounter <> -1 Then
            ReDim Preserve EventObj(EventCounter)
        End If
    End Sub

    ''' <summary>
    ''' Moves event nr one place toward the end, which needs 0 &lt;= nr &lt; EventCounter. The first
    ''' event is cloned before its slot is overwritten, and then all references to the two indices
    ''' are swapped so that they still point at the same events.
    ''' </summary>
    Sub eventdown(nr As Integer)
        Dim i As Integer
        If nr < EventCounter And nr > -1 Then
            Dim Event0 As EventClass = EventObj(nr).Clone()
            EventObj(nr) = EventObj(nr + 1).Clone()
            EventObj(nr + 1) = Event0
            ChangeEventSwitchNr(nr, nr + 1)
        End If
    End Sub

    ''' <summary>
    ''' Moves event nr one place toward the start. Only nr &gt; 0 is checked, so the caller must
    ''' pass an index no higher than EventCounter.
    ''' </summary>
    Sub eventup(nr As Integer)
        Dim i As Integer
        If nr > 0 Then
            Dim Event0 As EventClass = EventObj(nr).Clone()
            EventObj(nr) = EventObj(nr - 1).Clone()
            EventObj(nr - 1) = Event0
            ChangeEventSwitchNr(nr, nr - 1)
        End If
    End Sub

    ''' <summary>
    ''' Finds the people entry imported from the library named libName whose library-side id equals
    ''' ppl.id, returning its slot or -1. AndAlso skips entries with libSlot -1 before LibraryObj
    ''' would be indexed with it.
    ''' </summary>
    Function FindPeople(ByRef ppl As PeopleClass, libName As String) As Integer
        Dim a As Integer
        For a = 0 To PeopleCounter
            If PeopleObj(a).LibId.libSlot > -1 AndAlso LibraryObj(PeopleObj(a).LibId.libSlot).name = libName AndAlso PeopleObj(a).LibId.id = ppl.id Then Return a
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Appends a blank people entry. Its id comes from PeopleIdCounter, which only grows, so ids
    ''' stay unique and independent of slot positions even after removals or moves.
    ''' </summary>
    Sub AddPeople()
        PeopleCounter += 1
        ReDim Preserve PeopleObj(PeopleCounter)
        PeopleObj(PeopleCounter) = New PeopleClass(0)
        PeopleObj(PeopleCounter).LoadSprites()
        PeopleIdCounter += 1
        PeopleObj(PeopleCounter).id = PeopleIdCounter
    End Sub

    ''' <summary>
    ''' The detaching call runs before any shifting because ChangePeopleNr reads
    ''' PeopleObj(Oldnr).LibId. In the loop the slot is copied before the rename, so slot a+1 still
    ''' holds the same object when it is read.
    ''' </summary>
    Sub RemovePeople(ByVal nr As Integer)
        PeopleObj(nr).Kill()
        ChangePeopleNr(nr, -1)
        If nr < PeopleCounter Then
            For a = nr To PeopleCounter - 1
                PeopleObj(a) = PeopleObj(a + 1)
                ChangePeopleNr(a + 1, a)
            Next
        End If
        PeopleCounter -= 1
        If PeopleCounter <> -1 Then
            ReDim Preserve PeopleObj(PeopleCounter)
        End If
    End Sub

    ''' <summary>
    ''' Replaces people index Oldnr with Newnr everywhere, where -1 means deletion. String list
    ''' cells in columns typed PeopleId hold numbers as text; each non-empty cell is parsed with Val
    ''' and written back, so it is re-formatted even when its value stays the same.
    ''' </summary>
    Sub ChangePeopleNr(Oldnr As Integer, Newnr As Integer)
        Dim a, b, i, c As Integer

        'literal value uses people ID
        For i = 0 To StringListCounter
            For b = 0 To StringListObj(i).Width
                For c = 0 To StringListObj(i).Length
                    If StringListObj(i).ColValueType(b) = NewEnums.LibVarValueType.PeopleId AndAlso StringListObj(i).Data(c, b).Length > 0 Then
                        a = Val(StringListObj(i).Data(c, b))
                        If a = Oldnr Then
                            a = Newnr
                        End If
                        StringListObj(i).Data(c, b) = a.ToString
                    End If
                Next
            Next
        Next

        ' On deletion, library variables of the People type attached to this people's library id
        ' are removed. The loop runs from the top down, so indices not yet visited stay valid if a
        ' removal shifts later entries.
        For i = LibVarCounter To 0 Step -1
            If LibVarObj(i).type = NewEnums.LibVarType.People And LibVarObj(i).instanceId.id = PeopleObj(Oldnr).LibId.id And LibVarObj(i).instanceId.libSlot = PeopleObj(Oldnr).LibId.libSlot Then
                If Newnr = -1 Then
                    'remove libvar
                    RemoveLibVar(i)
                End If
            End If
        Next
        ' Library variables whose value is this people index are deleted on removal and renumbered
        ' otherwise.
        For i = LibVarCounter To 0 Step -1
            If LibVarObj(i).instanceId.id > -1 And LibVarObj(i).valueType = NewEnums.LibVarValueType.PeopleId And LibVarObj(i).value = Oldnr Then
                If Newnr = -1 Then
                    'remove libvar
                    RemoveLibVar(i)
                Else
                    LibVarObj(i).value = Newnr
                End If
            End If
        Next

        ' Map objects cannot be left without a people, so on deletion they fall back to index 0
        ' while another people exists. From RemovePeople, PeopleCounter is still the old count. If
        ' people 0 itself is removed, these references become 0, and the later rename 1→0 leaves
        ' them pointing at the former people 1.
        If Newnr = -1 And PeopleCounter > 0 Then Newnr = 0

        For a = 0 To LocCounter
            If LocObj(a).People = Oldnr Then
                LocObj(a).People = Newnr
            End If
        Next
        For a = 0 To SFCounter
            If SFObj(a).People = Oldnr Then
                SFObj(a).People = Newnr
            End If
        Next
        For a = 0 To RegimeCounter
            If RegimeObj(a).People = Oldnr Then
                RegimeObj(a).People = Newnr
            End If
        Next
        For a = 0 To ItemTypeCounter
            If ItemTypeObj(a).PeopleMod = Oldnr Then
                ItemTypeObj(a).PeopleMod = Newnr
            End If
        Next
        For a = 0 To HistoricalUnitCounter
            If HistoricalUnitObj(a).People = Oldnr Then
                HistoricalUnitObj(a).People = Newnr
            End If
            If HistoricalUnitObj(a).UsePeopleGfx = Oldnr Then
                HistoricalUnitObj(a).UsePeopleGfx = Newnr
            End If
        Next
    End Sub
    ''' <summary>
    ''' Swaps people peopleNr with peopleNr+1 using a new scratch slot at the end. With peopleNr=2
    ''' and the counter at 6 after AddPeople: slot 6 gets object 3 and references 3→6; references
    ''' 2→3 and slot 3 gets object 2; references 6→2 and slot 2 gets the old object 3. The guard
    ''' means nothing is swapped when peopleNr was already last.
    ''' </summary>
    Sub MovePeopleHigher(peopleNr As Integer)
        Dim a, b As Integer

        AddPeople()

        If peopleNr < PeopleCounter - 1 Then
            PeopleObj(PeopleCounter) = PeopleObj(peopleNr + 1)
            ChangePeopleNr(peopleNr + 1, PeopleCounter)

            ChangePeopleNr(peopleNr, peopleNr + 1)
            PeopleObj(peopleNr + 1) = PeopleObj(peopleNr)

            ChangePeopleNr(PeopleCounter, peopleNr)
            PeopleObj(peopleNr) = PeopleObj(PeopleCounter)
        End If

        ' By now the scratch slot holds the same object as slot peopleNr, and RemovePeople kills
        ' it, so both swapped entries reload their sprites afterward. The id taken by AddPeople is
        ' not given back.
        RemovePeople(PeopleCounter)
        PeopleObj(peopleNr).LoadSprites()
        If peopleNr < PeopleCounter Then PeopleObj(peopleNr + 1).LoadSprites()

    End Sub
    ''' <summary>
    ''' Mirror of MovePeopleHigher: swaps PeopleNr with PeopleNr-1 through the scratch slot, doing
    ''' nothing for the first entry.
    ''' </summary>
    Sub MovePeopleLower(PeopleNr As Integer)
        Dim a, b As Integer

        AddPeople()

        If PeopleNr > 0 Then
            PeopleObj(PeopleCounter) = PeopleObj(PeopleNr - 1)
            ChangePeopleNr(PeopleNr - 1, PeopleCounter)

            ChangePeopleNr(PeopleNr, PeopleNr - 1)
            PeopleObj(PeopleNr - 1) = PeopleObj(PeopleNr)

            ChangePeopleNr(PeopleCounter, PeopleNr)
            PeopleObj(PeopleNr) = PeopleObj(PeopleCounter)
        End If

        RemovePeople(PeopleCounter)
        PeopleObj(PeopleNr).LoadSprites()
        If PeopleNr > 0 Then PeopleObj(PeopleNr - 1).LoadSprites()

    End Sub

    ''' <summary>
    ''' Each regime receives matching per-map data of the same size, so that data stays aligned with
    ''' MapObj indices.
    ''' </summary>
    Sub AddMap(ByVal w As Integer, ByVal h As Integer)
        MapCounter += 1
        ReDim Preserve MapObj(MapCounter)
        MapObj(MapCounter) = New MapClass(0, RegimeCounter, w, h)
        For a = 0 To RegimeCounter
            RegimeObj(a).AddMap(w, h)
        Next
    End Sub

    ''' <summary>
    ''' Same detach-then-shift pattern as the other lists, after which every regime drops its
    ''' per-map entry at nr to stay aligned with MapObj.
    ''' </summary>
    Sub RemoveMap(nr As Integer)
        ChangeMapNr(nr, -1)

        If nr < MapCounter Then
            For a As Integer = nr To MapCounter - 1
                MapObj(a) = MapObj(a + 1)
                ChangeMapNr(a + 1, a)
            Next
        End If
        MapCounter -= 1
        If MapCounter <> -1 Then
            ReDim Preserve MapObj(MapCounter)
        End If

        For a As Integer = 0 To RegimeCounter
            RegimeObj(a).RemoveMap(nr)
        Next

    End Sub

    ''' <summary>
    ''' Renumbers map references in units, locations and hex connections. When Newnr is -1, units
    ''' and locations on that map are deleted instead, walking downward so removals don't disturb
    ''' indices still to be visited.
    ''' </summary>
    Sub ChangeMapNr(Oldnr As Integer, Newnr As Integer)
        Dim a, b, c, i As Integer
        For a = UnitCounter To 0 Step -1
            If UnitObj(a).Map = Oldnr And Newnr > -1 Then
                UnitObj(a).Map = Newnr
            End If
            If Newnr = -1 AndAlso UnitObj(a).Map = Oldnr Then
                RemoveUnit(a, Nothing, False)
            End If
        Next
        For a = LocCounter To 0 Step -1
            If LocObj(a).Map = Oldnr And Newnr > -1 Then
                LocObj(a).Map = Newnr
            End If
            If Newnr = -1 AndAlso LocObj(a).Map = Oldnr Then
                RemoveLoc(a)
            End If
        Next

        ' During a removal the map being removed is still in MapObj and is scanned too.
        ' Connections are walked backward because RemoveConnection removes entry i, and width and
        ' height bounds are inclusive.
        For a = 0 To MapCounter
            For b = 0 To MapObj(a).MapWidth
                For c = 0 To MapObj(a).MapHeight
                    For i = MapObj(a).HexObj(b, c).ConnectionCount To 0 Step -1
                        If MapObj(a).HexObj(b, c).ConnectionMap(i) = Oldnr Then
                            If Newnr > -1 Then
                                MapObj(a).HexObj(b, c).ConnectionMap(i) = Newnr
                            Else
                                MapObj(a).HexObj(b, c).RemoveConnection(i)
                            End If

                        End If
                    Next
                Next
            Next
        Next


    End Sub


    ''' <summary>
    ''' Adds an item type and widens each regime's SProd table to (ItemTypeCounter, Round+1).
    ''' SASProdLost is first stretched to the old count and later to the new one.
    ''' </summary>
    Public Sub AddItemType()
        Dim a, b, c As Integer

        For a = 0 To RegimeCounter
            ReDim Preserve RegimeObj(a).SASProdLost(ItemTypeCounter)
        Next

        ItemTypeCounter += 1
        ReDim Preserve ItemTypeObj(ItemTypeCounter)
        ItemTypeObj(ItemTypeCounter) = New ItemTypeClass(0)
        ItemTypeObj(ItemTypeCounter).LoadSprites()

        ' ReDim Preserve can change only the last dimension of a multi-dimensional array, so SProd
        ' is copied into a temporary array, reallocated and copied back. Math.Min keeps the copy
        ' within the old bounds. With 3 item types and Round 5, SProd becomes 4×7, and the new row
        ' and any new rounds come from empty temporary cells.
        Dim oldsprod(,,) As Object
        ReDim oldsprod(RegimeCounter, ItemTypeCounter, Round + 1)

        For a = 0 To RegimeCounter
            For b = 0 To Math.Min(RegimeObj(a).SProd.GetUpperBound(0), ItemTypeCounter - 1)
                For c = 0 To Math.Min(Round, RegimeObj(a).SProd.GetUpperBound(1))
                    oldsprod(a, b, c) = RegimeObj(a).SProd(b, c)
                Next
            Next
        Next
        For a = 0 To RegimeCounter
            ReDim RegimeObj(a).SProd(ItemTypeCounter, Round + 1)
            ReDim Preserve RegimeObj(a).SASProdLost(ItemTypeCounter)
        Next
        For a = 0 To RegimeCounter
            For b = 0 To ItemTypeCounter
                For c = 0 To Round + 1
                    RegimeObj(a).SProd(b, c) = oldsprod(a, b, c)
                Next
            Next
        Next
    End Sub
    ''' <summary>
    ''' Kills the item type, clears references to it with -1, then shifts later types down while
    ''' renaming their indices.
    ''' </summary>
    Sub RemoveItemType(ByVal nr As Integer)
        ItemTypeObj(nr).Kill()
        ChangeItemTypeNr(nr, -1)
        If nr < ItemTypeCounter Then
            For a As Integer = nr To ItemTypeCounter - 1
                ItemTypeObj(a) = ItemTypeObj(a + 1)
                ChangeItemTypeNr(a + 1, a)
            Next
        End If
        ItemTypeCounter -= 1
        If ItemTypeCounter <> -1 Then
            ReDim Preserve ItemTypeObj(ItemTypeCounter)
        End If
    End Sub

    ''' <summary>
    ''' Only the Blocks field of item types and the model item type of SF types hold item type
    ''' indices here. On deletion they become -1, with no fallback as peoples have.
    ''' </summary>
    Sub ChangeItemTypeNr(Oldnr As Integer, Newnr As Integer)
        Dim a As Integer

        For a = 0 To ItemTypeCounter
            If ItemTypeObj(a).Blocks = Oldnr Then
                ItemTypeObj(a).Blocks = Newnr
            End If
        Next
        For a = 0 To SFTypeCounter
            If SFTypeObj(a).ModelItemType = Oldnr Then
                SFTypeObj(a).ModelItemType = Newnr
            End If
        Next
    End Sub

    ''' <summary>
    ''' Looks up the action card imported from library libname with library-side id origCardSlot,
    ''' returning its slot or -1. When a card e is supplied, its title must match as well.
    ''' </summary>
    Function FindActionCard(ByRef e As ActionCardClass, ByVal origCardSlot As Integer, ByVal libname As String) As Integer
        Dim a As Integer
        If IsNothing(e) Then
            For a = 0 To ActionCardCounter
                If ActionCardObj(a).LibId.libSlot > -1 AndAlso LibraryObj(ActionCardObj(a).LibId.libSlot).name = libname AndAlso ActionCardObj(a).LibId.id = origCardSlot Then Return a
            Next
        Else
            For a = 0 To ActionCardCounter
                If ActionCardObj(a).LibId.libSlot > -1 AndAlso LibraryObj(ActionCardObj(a).LibId.libSlot).name = libname AndAlso ActionCardObj(a).Title = e.Title And ActionCardObj(a).LibId.id = origCardSlot Then Return a
            Next
        End If


        Return -1
    End Function

    Sub AddActionCard()
        ActionCardCounter += 1
        ReDim Preserve ActionCardObj(ActionCardCounter)
        ActionCardObj(ActionCardCounter) = New ActionCardClass
    End Sub
    ''' <summary>
    ''' QuickMode is passed to every renumbering step so that a removal can leave string lists,
    ''' library variables and historical unit decks alone.
    ''' </summary>
    Sub RemoveActionCard(ByVal nr As Integer, Optional QuickMode As Boolean = False)
        ChangeActionCardNr(nr, -1, QuickMode)
        If nr < ActionCardCounter Then
            For a As Integer = nr To ActionCardCounter - 1
                ActionCardObj(a) = ActionCardObj(a + 1)
                ChangeActionCardNr(a + 1, a, QuickMode)
            Next
        End If
        ActionCardCounter -= 1
        If ActionCardCounter <> -1 Then
            ReDim Preserve ActionCardObj(ActionCardCounter)
        End If
    End Sub
    ''' <summary>
    ''' Replaces action card index Oldnr with Newnr, where -1 means deletion. Regime hands are
    ''' always updated, while QuickMode skips string list cells typed ActionCardId, library
    ''' variables and historical unit decks.
    ''' </summary>
    Sub ChangeActionCardNr(Oldnr As Integer, Newnr As Integer, Optional QuickMode As Boolean = False)
        Dim a As Integer
        Dim aa As Integer
        Dim b As Integer
        Dim a1 As Integer
        Dim z As Integer
        Dim c As Integer
        Dim b1 As Integer

        'literal value uses action card ID
        If QuickMode = False Then
            For a = 0 To StringListCounter
                For aa = 0 To StringListObj(a).Width
                    For z = 0 To StringListObj(a).Length
                        If StringListObj(a).ColValueType(aa) = NewEnums.LibVarValueType.ActionCardId AndAlso StringListObj(a).Data(z, aa).Length > 0 Then
                            b = Val(StringListObj(a).Data(z, aa))
                            If b = Oldnr Then
                                b = Newnr
                            End If
                            StringListObj(a).Data(z, aa) = b.ToString
                        End If
                    Next
                Next
            Next

            For a = LibVarCounter To 0 Step -1
                If LibVarObj(a).instanceId.id > -1 And LibVarObj(a).valueType = NewEnums.LibVarValueType.ActionCardId And LibVarObj(a).value = Oldnr Then
                    If Newnr = -1 Then
                        'remove libvar
                        RemoveLibVar(a)
                    Else
                        LibVarObj(a).value = Newnr
                    End If
                End If
            Next
        End If

        ' Hands are walked backward because removing a card from a regime's hand would otherwise
        ' skip the entry that moves into slot b.
        For a = 0 To RegimeCounter
            For b = RegimeObj(a).ActionCardCounter To 0 Step -1
                If Newnr > -1 Then
                    If RegimeObj(a).ActionCard(b) = Oldnr Then RegimeObj(a).ActionCard(b) = Newnr
                Else
                    If RegimeObj(a).ActionCard(b) = Oldnr Then RegimeObj(a).RemoveActionCard(b)
                End If
            Next
        Next
        If QuickMode = False Then
            For a = 0 To HistoricalUnitCounter
                ' A deleted card is cut out of each historical unit's deck by moving later entries
                ' down, keeping DeckCard and DeckChance parallel, and then shrinking both arrays.
                ' The backward walk keeps index b valid after each cut.
                For b = HistoricalUnitObj(a).DeckCardCounter To 0 Step -1
                    If HistoricalUnitObj(a).DeckCard(b) = Oldnr Then
                        If Newnr = -1 Then
                            a1 = a : b1 = b
                            If b1 < HistoricalUnitObj(a1).DeckCardCounter Then
                                For c = b1 To HistoricalUnitObj(a1).DeckCardCounter - 1
                                    HistoricalUnitObj(a1).DeckCard(c) = HistoricalUnitObj(a1).DeckCard(c + 1)
                                    HistoricalUnitObj(a1).DeckChance(c) = HistoricalUnitObj(a1).DeckChance(c + 1)
                                Next
                            End If
                            b1 -= 1
                            HistoricalUnitObj(a1).DeckCardCounter -= 1
                            If HistoricalUnitObj(a1).DeckCardCounter > -1 And b1 = -1 Then b1 = 0
                            If HistoricalUnitObj(a1).DeckCardCounter > -1 Then
                                ReDim Preserve HistoricalUnitObj(a1).DeckCard(HistoricalUnitObj(a1).DeckCardCounter)
                                ReDim Preserve HistoricalUnitObj(a1).DeckChance(HistoricalUnitObj(a1).DeckCardCounter)
                            End If
                        Else
                            HistoricalUnitObj(a).DeckCard(b) = Newnr
                        End If
                    End If
                Next

            Next
        End If
    End Sub


End Class
