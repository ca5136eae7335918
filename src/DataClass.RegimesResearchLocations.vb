' Keeps parallel object tables (regimes, historical units, string lists, research fields, location
' types, locations, events) in arrays whose Counter holds the highest valid index, and keeps every
' cross-reference to those indices consistent. Each Add method grows its array by one and fills
' the new slot. Each Remove method detaches the entry by calling its Change...Nr method with -1,
' shifts later entries down one slot, and calls Change...Nr(a + 1, a) for each shifted entry so
' hexes, units, lib vars and string-list cells follow. It then shrinks the array. The Find methods
' map a library name plus library id back to a current index, returning -1 when nothing matches.
Imports ICSharpCode.SharpZipLib.Zip

Partial Public Class DataClass
    Implements System.Runtime.Serialization.ISerializable

    ''' <summary>
    ''' Rewrites every stored reference to historical unit index Oldnr so it points at Newnr. A
    ''' Newnr of -1 means the unit is going away, so lib vars tied to it are deleted instead of
    ''' retargeted. QuickMode skips the string-list and lib-var passes and updates only history
    ''' grids, units and model links.
    ''' </summary>
    Sub ChangeHistoricalUnitNr(ByVal Oldnr As Integer, ByVal Newnr As Integer, Optional ByVal QuickMode As Boolean = False)
        Dim a, b, c As Integer
        If QuickMode = False Then
            For c = 0 To StringListCounter
                For b = 0 To StringListObj(c).Width
                    ' Only columns typed as historical unit, model or officer ids are touched; the
                    ' cells hold numbers as text.
                    If StringListObj(c).ColValueType(b) = NewEnums.LibVarValueType.HistoricalUnitId Or StringListObj(c).ColValueType(b) = NewEnums.LibVarValueType.HistoricalUnitModelId Or StringListObj(c).ColValueType(b) = NewEnums.LibVarValueType.OfficerId Then
                        For a = 0 To StringListObj(c).Length
                            ' Empty cells are skipped so they stay empty rather than becoming "0".
                            ' Every other cell in the column is rewritten through Val. For
                            ' example, "12" with Oldnr 12 and Newnr 5 becomes "5", and " 07" with
                            ' no match is written back as "7".
                            If StringListObj(c).Data(a, b).Length > 0 Then
                                Dim tInt As Integer = Val(StringListObj(c).Data(a, b))
                                If tInt = Oldnr Then tInt = Newnr
                                StringListObj(c).Data(a, b) = tInt.ToString
                                StringListObj(c).Data(a, b) = tInt.ToString
                            End If
                        Next
                    End If

                Next
            Next

            ' Walks lib vars from the top index down, so removing one does not move entries that
            ' have yet to be checked.
            For c = LibVarCounter To 0 Step -1
                ' Lib vars attached to a library-sourced unit are matched by its library id and
                ' slot. These are only deleted, because a library id does not change when the
                ' array index does. Lib vars of a local unit (libSlot -1) are matched by the array
                ' index itself, so they must be renumbered.
                If HistoricalUnitObj(Oldnr).LibId.libSlot > -1 And (LibVarObj(c).type = NewEnums.LibVarType.HistoricalUnit Or LibVarObj(c).type = NewEnums.LibVarType.HistoricalUnitModel Or LibVarObj(c).type = NewEnums.LibVarType.Officer) And LibVarObj(c).instanceId.id = HistoricalUnitObj(Oldnr).LibId.id And LibVarObj(c).instanceId.libSlot = HistoricalUnitObj(Oldnr).LibId.libSlot Then
                    If Newnr = -1 Then
                        RemoveLibVar(c)
                    End If
                End If
                If HistoricalUnitObj(Oldnr).LibId.libSlot = -1 And (LibVarObj(c).type = NewEnums.LibVarType.HistoricalUnit Or LibVarObj(c).type = NewEnums.LibVarType.HistoricalUnitModel Or LibVarObj(c).type = NewEnums.LibVarType.Officer) And LibVarObj(c).instanceId.id = Oldnr And LibVarObj(c).instanceId.libSlot = -1 Then
                    If Newnr = -1 Then
                        RemoveLibVar(c)
                    Else
                        LibVarObj(c).instanceId.id = Newnr
                    End If
                End If
            Next

            For c = LibVarCounter To 0 Step -1
                ' This second pass covers lib vars whose value, not their owner, is a historical
                ' unit, model or officer id.
                If LibVarObj(c).instanceId.id > -1 And (LibVarObj(c).valueType = NewEnums.LibVarValueType.HistoricalUnitId Or LibVarObj(c).valueType = NewEnums.LibVarValueType.HistoricalUnitModelId Or LibVarObj(c).valueType = NewEnums.LibVarValueType.OfficerId) And LibVarObj(c).value = Oldnr Then
                    If Newnr = -1 Then
                        RemoveLibVar(c)
                    Else
                        LibVarObj(c).value = Newnr
                    End If
                End If
            Next
        End If

        ' Only when Product is 7, the history layer 0 of each non-AI regime is remapped over every
        ' hex of map 0.
        If Product = 7 Then
            For c = 0 To RegimeCounter
                If RegimeObj(c).AI = False Then
                    For a = 0 To MapObj(0).MapWidth
                        For b = 0 To MapObj(0).MapHeight
                            If RegimeObj(c).HistoryHis(0).Value(a, b) = Oldnr Then RegimeObj(c).HistoryHis(0).Value(a, b) = Newnr
                        Next
                    Next
                End If
            Next
        End If
        ' Units and the model links of other historical units are retargeted. When Newnr is -1,
        ' these fields simply become -1.
        For a = UnitCounter To 0 Step -1
            If UnitObj(a).Historical = Oldnr Then UnitObj(a).Historical = Newnr
        Next

        For a = HistoricalUnitCounter To 0 Step -1
            If HistoricalUnitObj(a).ModelMaster = Oldnr Then HistoricalUnitObj(a).ModelMaster = Newnr
            If HistoricalUnitObj(a).UseModelCounter = Oldnr Then HistoricalUnitObj(a).UseModelCounter = Newnr
        Next
    End Sub

    ''' <summary>
    ''' Matches on library name plus library-local id. Regimes that did not come from a library
    ''' (libSlot -1) never match. Returns the first hit or -1.
    ''' </summary>
    Function FindRegime(ByRef reg As RegimeClass, ByVal libName As String) As Integer
        Dim rc As Integer
        For rc = 0 To RegimeCounter
            If RegimeObj(rc).libId.libSlot > -1 AndAlso
                LibraryObj(RegimeObj(rc).libId.libSlot).name = libName AndAlso
                RegimeObj(rc).libId.id = reg.id Then
                Return rc
            End If
        Next
        Return -1 'not found
    End Function
    ''' <summary>
    ''' Matches only on Name; the libName argument plays no part in the test. Returns the first
    ''' regime with that name or -1.
    ''' </summary>
    Function FindRegimeFromSameLib(ByRef reg As RegimeClass, ByVal libName As String) As Integer
        Dim rc As Integer
        For rc = 0 To RegimeCounter
            If RegimeObj(rc).Name = reg.Name Then
                Return rc
            End If
        Next
        Return -1 'not found
    End Function
    ''' <summary>
    ''' Appends a regime and grows every per-hex and per-regime table so each has a slot for the new
    ''' index, all between ThreadBlock and ThreadRelease. tMinimumDataUsage goes to the constructor,
    ''' and noRedimNecc is passed on to the hexes.
    ''' </summary>
    Sub AddRegime(Optional ByVal noRedimNecc As Boolean = False, Optional ByVal tMinimumDataUsage As Boolean = False)
        ThreadBlock()
        Dim a As Integer
        Dim x As Integer
        Dim y As Integer
        Dim m As Integer
        Dim c As Integer
        Dim prevReg As Integer = -1

        RegimeCounter += 1
        ReDim Preserve RegimeObj(RegimeCounter)
        RegimeObj(RegimeCounter) = New RegimeClass(0, RegimeCounter, ResearchCounter, Me, tMinimumDataUsage)
        RegimeObj(RegimeCounter).LoadSprites()
        ' The id comes from a running counter, separate from the array index, which changes
        ' whenever regimes are removed or moved.
        RegimeIdCounter += 1
        RegimeObj(RegimeCounter).id = RegimeIdCounter

        'Hexobjs ebenfalls folgen lassen (nicht zwingend)
        For a = 0 To RegimeCounter
            If RegimeObj(a).minimumDataUsage = False Then prevReg = a
        Next

        For m = 0 To MapCounter
            For x = 0 To MapObj(m).MapWidth
                For y = 0 To MapObj(m).MapHeight
                    ' Each hex is topped up one regime at a time until its RegimeCount reaches
                    ' RegimeCounter. For example, a hex at RegimeCount 2 with RegimeCounter 4 gets
                    ' calls for 3 and then 4. The boolean tells the hex whether that regime keeps
                    ' full data.
                    While MapObj(m).HexObj(x, y).RegimeCount < RegimeCounter
                        MapObj(m).HexObj(x, y).UNUSED_addnewregime(MapObj(m).HexObj(x, y).RegimeCount + 1, RegimeObj(MapObj(m).HexObj(x, y).RegimeCount + 1).minimumDataUsage = False, noRedimNecc)
                    End While

                    ' The new regime's last-seen land type, regime and sprite start at -1 on every
                    ' hex.
                    MapObj(m).HexObj(x, y).set_LastLT(RegimeCounter, -1)
                    MapObj(m).HexObj(x, y).set_LastReg(RegimeCounter, -1)
                    MapObj(m).HexObj(x, y).set_LastSpr(RegimeCounter, -1)
                Next
            Next
        Next

        ' Only the regimes that existed before are told about the new index; the new one is
        ' excluded from the loop.
        If RegimeCounter > 0 Then
            For a = 0 To RegimeCounter - 1
                RegimeObj(a).AddRegime()
            Next
        End If

        ' With noRedimNecc set, every last-seen entry of every regime is reset to -1, not only the
        ' new one's.
        If noRedimNecc = True Then
            For m = 0 To MapCounter
                For x = 0 To MapObj(m).MapWidth
                    For y = 0 To MapObj(m).MapHeight

                        For c = 0 To MapObj(0).HexObj(x, y).RegimeFullCount
                            MapObj(m).HexObj(x, y).set_LastLT(c, -1)
                            MapObj(m).HexObj(x, y).set_LastReg(c, -1)
                            MapObj(m).HexObj(x, y).set_LastSpr(c, -1)
                        Next
                    Next
                Next
            Next
        End If

        ThreadRelease()
    End Sub
    ''' <summary>
    ''' Swaps regime regnr with regnr + 1. AddRegime appends a spare slot as swap space, so
    ''' ChangeRegimeNr never merges two live regimes onto one index. Trace with regimes 0..3 and
    ''' regnr 1: the spare is slot 4; regime 2 goes to 4 and its references 2→4; references 1→2 and
    ''' regime 1 goes to slot 2; references 4→1 and the spare goes to slot 1. RemoveRegime then
    ''' drops slot 4.
    ''' </summary>
    Sub MoveRegimeHigher(ByVal regnr As Integer)
        Dim a As Integer
        Dim b As Integer

        AddRegime()
        ' RegimeCounter already includes the spare here, so the swap runs only when regnr is below
        ' the last real regime.
        If regnr < RegimeCounter - 1 Then
            RegimeObj(RegimeCounter) = RegimeObj(regnr + 1)
            ChangeRegimeNr(regnr + 1, RegimeCounter)

            ChangeRegimeNr(regnr, regnr + 1)
            RegimeObj(regnr + 1) = RegimeObj(regnr)
            ChangeRegimeNr(RegimeCounter, regnr)
            RegimeObj(regnr) = RegimeObj(RegimeCounter)
        End If

        ' The spare slot is removed again, returning RegimeCounter to its earlier value.
        RemoveRegime(RegimeCounter)

        RegimeObj(regnr).LoadSprites()
        RegimeObj(regnr + 1).LoadSprites()

        ' RegimeRel is indexed by regime number, so in every regime the entries for the two
        ' swapped positions are exchanged by hand.
        For a = 0 To RegimeCounter
            b = RegimeObj(a).RegimeRel(regnr + 1)
            RegimeObj(a).RegimeRel(regnr + 1) = RegimeObj(a).RegimeRel(regnr)
            RegimeObj(a).RegimeRel(regnr) = b
        Next
    End Sub
    ''' <summary>
    ''' Mirror of MoveRegimeHigher: swaps regnr with regnr - 1 through the same spare slot, and
    ''' swaps only when regnr is above 0.
    ''' </summary>
    Sub MoveRegimeLower(ByVal regnr As Integer)
        Dim a As Integer
        Dim b As Integer

        AddRegime()

        If regnr > 0 Then
            RegimeObj(RegimeCounter) = RegimeObj(regnr - 1)
            ChangeRegimeNr(regnr - 1, RegimeCounter)

            ChangeRegimeNr(regnr, regnr - 1)
            RegimeObj(regnr - 1) = RegimeObj(regnr)
            ChangeRegimeNr(RegimeCounter, regnr)
            RegimeObj(regnr) = RegimeObj(RegimeCounter)
        End If

        RemoveRegime(RegimeCounter)

        RegimeObj(regnr).LoadSprites()
        RegimeObj(regnr - 1).LoadSprites()

        For a = 0 To RegimeCounter
            b = RegimeObj(a).RegimeRel(regnr - 1)
            RegimeObj(a).RegimeRel(regnr - 1) = RegimeObj(a).RegimeRel(regnr)
            RegimeObj(a).RegimeRel(regnr) = b
        Next
    End Sub

    ''' <summary>
    ''' The minimumDataUsage flag is read before Kill, because the hexes need it to know which
    ''' per-regime data to drop. ChangeRegimeNr(nr, -1) first detaches references, which deletes the
    ''' regime's units, historical units and lib vars. Later regimes then shift down with their
    ''' references renumbered. For example, removing 1 of 0..3 maps 1→-1, then 2→1, then 3→2.
    ''' </summary>
    Sub RemoveRegime(ByVal nr As Integer)
        ThreadBlock()
        Dim a As Integer
        Dim b As Integer
        Dim m As Integer
        Dim mm As Integer
        Dim mmm As Integer
        Dim d As Boolean

        d = RegimeObj(nr).minimumDataUsage

        RegimeObj(nr).Kill()
        ChangeRegimeNr(nr, -1)
        If nr < RegimeCounter Then
            For a = nr To RegimeCounter - 1
                RegimeObj(a) = RegimeObj(a + 1)
                ChangeRegimeNr(a + 1, a)
            Next
        End If

        For m = 0 To MapCounter
            For mm = 0 To MapObj(m).MapWidth
                For mmm = 0 To MapObj(m).MapHeight
                    ' Every hex on every map drops its per-regime entry for nr.
                    MapObj(m).HexObj(mm, mmm).removeregime(d = False, nr)
                Next
            Next
        Next

        ' Surviving regimes drop their per-regime entry for nr. The top slot is excluded because
        ' after the shift it duplicates the one below it.
        For b = 0 To RegimeCounter - 1
            RegimeObj(b).Removeregime(nr)
        Next


        RegimeCounter -= 1
        ' When the last regime is removed the counter becomes -1 and the array is left as it is.
        If RegimeCounter <> -1 Then ReDim Preserve RegimeObj(RegimeCounter)
        ThreadRelease()
    End Sub
    ''' <summary>
    ''' Same pattern as ChangeHistoricalUnitNr, but for regime indices; QuickMode skips only the
    ''' string-list pass here. Newnr -1 deletes units and historical units that belonged to the
    ''' regime.
    ''' </summary>
    Sub ChangeRegimeNr(ByVal Oldnr As Integer, ByVal Newnr As Integer, Optional ByVal QuickMode As Boolean = False)
        Dim a As Integer
        Dim b As Integer
        Dim c As Integer
        Dim m As Integer
        Dim x As Integer
        Dim y As Integer

        If QuickMode = False Then

            For c = 0 To StringListCounter
                For b = 0 To StringListObj(c).Width
                    For a = 0 To StringListObj(c).Length
                        If StringListObj(c).ColValueType(b) = NewEnums.LibVarValueType.RegimeId AndAlso StringListObj(c).Data(a, b).Length > 0 Then
                            Dim tInt As Integer = Val(StringListObj(c).Data(a, b))
                            If tInt = Oldnr Then tInt = Newnr
                            StringListObj(c).Data(a, b) = tInt.ToString
                        End If
                    Next
                Next
            Next
        End If

        For c = LibVarCounter To 0 Step -1
            ' Lib vars attached to the regime are matched by its library id and slot, and are only
            ' removed on deletion.
            If LibVarObj(c).type = NewEnums.LibVarType.Regime And LibVarObj(c).instanceId.id = RegimeObj(Oldnr).libId.id And LibVarObj(c).instanceId.libSlot = RegimeObj(Oldnr).libId.libSlot Then
                If Newnr = -1 Then
                    RemoveLibVar(c)
                End If
            End If
        Next

        For c = LibVarCounter To 0 Step -1
            If LibVarObj(c).instanceId.id > -1 And LibVarObj(c).valueType = NewEnums.LibVarValueType.RegimeId And LibVarObj(c).value = Oldnr Then
                If Newnr = -1 Then
                    RemoveLibVar(c)
                Else
                    LibVarObj(c).value = Newnr
                End If
            End If
        Next

        For m = 0 To MapCounter
            For x = 0 To MapObj(m).MapWidth
                For y = 0 To MapObj(m).MapHeight

                    ' On deletion, a location on a hex owned by the regime has its HQ cleared.
                    If MapObj(m).HexObj(x, y).Regime = Oldnr And Newnr = -1 AndAlso
                        MapObj(m).HexObj(x, y).Location > -1 Then
                        LocObj(MapObj(m).HexObj(x, y).Location).HQ = -1
                    End If

                    If MapObj(m).HexObj(x, y).Regime = Oldnr Then MapObj(m).HexObj(x, y).Regime = Newnr

                    ' From Product 6 and after round 0, each hex's last-known-regime table is
                    ' updated. Oldnr's own entry is copied to Newnr's slot, then any entry whose
                    ' stored value is Oldnr is changed to Newnr.
                    If Product >= 6 And Round > 0 Then
                        a = MapObj(m).HexObj(x, y).get_LastReg(Oldnr)

                        If Newnr = -1 Then
                        Else
                            MapObj(m).HexObj(x, y).set_LastReg(Newnr, a)
                        End If

                        For c = 0 To RegimeCounter
                            If MapObj(m).HexObj(x, y).get_LastReg(c) = Oldnr Then MapObj(m).HexObj(x, y).set_LastReg(c, Newnr)
                        Next
                    End If

                Next
            Next
        Next

        ' The editor's ownership history layer 0 is remapped over map 0; any exception stops the
        ' remap without failing the call.
        If Product >= 6 And Round > 0 AndAlso IsNothing(TGame.EditObj.HisOwner(0)) = False Then
            Try
                For a = 0 To MapObj(0).MapWidth
                    For b = 0 To MapObj(0).MapHeight
                        If TGame.EditObj.HisOwner(0).Value(a, b) = Oldnr Then TGame.EditObj.HisOwner(0).Value(a, b) = Newnr
                    Next
                Next
            Catch
                b = b

            End Try
        End If

        ' Each hex's per-regime storage is resized to the current RegimeCounter. It is passed the
        ' highest index of a regime that keeps full data, or -1 when there is none.
        If Product >= 6 And Round > 0 Then

            Dim minimumDataUsageReg As Integer = -1

            For c = 0 To RegimeCounter
                If RegimeObj(c).minimumDataUsage = False Then minimumDataUsageReg = c
            Next
            For m = 0 To MapCounter
                For x = 0 To MapObj(m).MapWidth
                    For y = 0 To MapObj(m).MapHeight
                        MapObj(m).HexObj(x, y).redimRegime(RegimeCounter, minimumDataUsageReg)
                    Next
                Next
            Next
        End If


        ' From round 1 on, each regime's overlord link, ownership history grid and history steps
        ' are remapped. Each regime has its own Try, so a failure in one does not stop the rest.
        For a = RegimeCounter To 0 Step -1

            If Round > 0 Then
                If RegimeObj(a).UberRegime = Oldnr Then RegimeObj(a).UberRegime = Newnr
                Try
                    If Not IsNothing(RegimeObj(a).HistoryOwner(0)) Then
                        For b = 0 To MapObj(0).MapWidth
                            For c = 0 To MapObj(0).MapHeight
                                If RegimeObj(a).HistoryOwner(0).Value(b, c) = Oldnr Then RegimeObj(a).HistoryOwner(0).Value(b, c) = Newnr
                            Next
                        Next
                    End If

                    For b = 0 To RegimeObj(a).HistoryStepCounter
                        If RegimeObj(a).HistoryStep(b).Ownership = Oldnr Then RegimeObj(a).HistoryStep(b).Ownership = Newnr
                        If RegimeObj(a).HistoryStep(b).LossAttReg = Oldnr Then RegimeObj(a).HistoryStep(b).LossAttReg = Newnr
                        If RegimeObj(a).HistoryStep(b).LossDefReg = Oldnr Then RegimeObj(a).HistoryStep(b).LossDefReg = Newnr
                    Next
                Catch
                    a = a
                End Try
            End If
        Next

        ' Walks units from the top down so RemoveUnit on a deleted regime's unit does not disturb
        ' units not yet visited.
        For a = UnitCounter To 0 Step -1
            If UnitObj(a).Regime = Oldnr Then
                If Newnr = -1 Then
                    RemoveUnit(a, Nothing, True)
                Else
                    UnitObj(a).Regime = Newnr
                End If
            End If
        Next


        ' Item types with RegimeSpecific -1 are skipped by the first test.
        For a = 0 To ItemTypeCounter
            If ItemTypeObj(a).RegimeSpecific > -1 And ItemTypeObj(a).RegimeSpecific = Oldnr Then ItemTypeObj(a).RegimeSpecific = Newnr
        Next

        ' Historical units are walked downward because a regime deletion removes those whose
        ' TempRegime pointed at it.
        For a = HistoricalUnitCounter To 0 Step -1
            If HistoricalUnitObj(a).TempRegime = Oldnr Then
                If Newnr = -1 Then
                    RemoveHistoricalUnit(a)
                Else
                    HistoricalUnitObj(a).TempRegime = Newnr
                End If

            End If
        Next

        For a = 0 To PeopleCounter
            If PeopleObj(a).RegCol = Oldnr Then PeopleObj(a).RegCol = Newnr
        Next
    End Sub
    ''' <summary>
    ''' Requires a library-sourced list whose library name, list Name and library id all match;
    ''' returns its index or -1.
    ''' </summary>
    Function FindStringList(ByRef e As StringListClass, ByVal libname As String) As Integer
        Dim a As Integer
        For a = 0 To StringListCounter
            If StringListObj(a).LibId.libSlot > -1 AndAlso
                LibraryObj(StringListObj(a).LibId.libSlot).name = libname AndAlso
                StringListObj(a).Name = e.Name And
                StringListObj(a).LibId.id = e.ID Then
                Return a
            End If
        Next
        Return -1
    End Function
    ''' <summary>
    ''' The new ID starts one past StringIDCounter and is bumped above any existing list ID. For
    ''' example, a counter of 5 gives 6, but an existing list with ID 9 raises it to 10.
    ''' </summary>
    Sub AddStringList()
        Dim a As Integer

        StringListCounter += 1
        StringIDCounter += 1

        For a = 0 To StringListCounter - 1
            If StringListObj(a).ID >= StringIDCounter Then StringIDCounter = StringListObj(a).ID + 1
        Next
        ReDim Preserve StringListObj(StringListCounter)
        StringListObj(StringListCounter) = New StringListClass(StringIDCounter)
    End Sub
    ''' <summary>
    ''' OfficerPool stores the list's ID rather than its index, so clearing matches is enough and
    ''' the shift below needs no renumbering.
    ''' </summary>
    Sub RemoveStringList(ByVal nr As Integer)
        Dim a As Integer

        For a = 0 To RegimeCounter
            If RegimeObj(a).OfficerPool = StringListObj(nr).ID Then
                RegimeObj(a).OfficerPool = -1
            End If
        Next


        If nr < StringListCounter Then
            For a = nr To StringListCounter - 1
                StringListObj(a) = StringListObj(a + 1)
            Next
        End If
        StringListCounter -= 1
        If StringListCounter <> -1 Then ReDim Preserve StringListObj(StringListCounter)
    End Sub
    ''' <summary>
    ''' Appends a research field and gives every regime and SF type a slot for it.
    ''' </summary>
    Sub AddResearch()
        Dim a As Integer
        Dim x As Integer

        ResearchCounter += 1
        ReDim Preserve ResearchObj(ResearchCounter)
        ResearchObj(ResearchCounter) = New ResearchClass(0)
        ResearchObj(ResearchCounter).LoadSprites()

        For a = 0 To RegimeCounter
            RegimeObj(a).AddResField()
        Next

        For x = 0 To SFTypeCounter
            SFTypeObj(x).AddResField()
        Next
    End Sub
    ''' <summary>
    ''' Detaches and renumbers references as in RemoveRegime. Then every regime and SF type drops
    ''' its field slot nr.
    ''' </summary>
    Sub RemoveResearch(ByVal nr As Integer)
        Dim a As Integer
        Dim b As Integer

        ResearchObj(nr).Kill()
        ChangeResearchNr(nr, -1)
        If nr < ResearchCounter Then
            For a = nr To ResearchCounter - 1
                ResearchObj(a) = ResearchObj(a + 1)
                ChangeResearchNr(a + 1, a)
            Next
        End If
        ResearchCounter -= 1

        For b = 0 To RegimeCounter
            RegimeObj(b).RemoveResField(nr)
        Next

        For b = 0 To SFTypeCounter
            SFTypeObj(b).RemoveResField(nr)
        Next


        If ResearchCounter <> -1 Then ReDim Preserve ResearchObj(ResearchCounter)
    End Sub
    ''' <summary>
    ''' The slot counts are fixed: five required-research entries on item and location types, and
    ''' ten model-research entries on SF types. Both prerequisites of each research field are
    ''' remapped too.
    ''' </summary>
    Sub ChangeResearchNr(ByVal Oldnr As Integer, ByVal Newnr As Integer)
        Dim b As Integer
        Dim a As Integer


        For a = 0 To ItemTypeCounter
            For b = 0 To 4
                If ItemTypeObj(a).ResFieldNeeded(b) = Oldnr Then ItemTypeObj(a).ResFieldNeeded(b) = Newnr
            Next
        Next

        For a = 0 To LocTypeCounter
            For b = 0 To 4
                If LocTypeObj(a).Research(b) = Oldnr Then LocTypeObj(a).Research(b) = Newnr
            Next
        Next

        For a = 0 To ResearchCounter
            If ResearchObj(a).PreReq = Oldnr Then ResearchObj(a).PreReq = Newnr
            If ResearchObj(a).PreReq2 = Oldnr Then ResearchObj(a).PreReq2 = Newnr
        Next

        For a = 0 To SFTypeCounter
            For b = 0 To 9
                If SFTypeObj(a).ModelResearch(b) = Oldnr Then SFTypeObj(a).ModelResearch(b) = Newnr
            Next
        Next
    End Sub
    ''' <summary>
    ''' Appends a location type with default contents and loaded sprites.
    ''' </summary>
    Sub AddLocType()
        LocTypeCounter += 1
        ReDim Preserve LocTypeObj(LocTypeCounter)
        LocTypeObj(LocTypeCounter) = New LocationTypeClass(0)
        LocTypeObj(LocTypeCounter).LoadSprites()
    End Sub
    ''' <summary>
    ''' Deleting a type also deletes every location of that type, through ChangeLocTypeNr.
    ''' </summary>
    Sub RemoveLocType(ByVal nr As Integer)
        Dim a As Integer

        LocTypeObj(nr).Kill()
        ChangeLocTypeNr(nr, -1)
        If nr < LocTypeCounter Then
            For a = nr To LocTypeCounter - 1
                LocTypeObj(a) = LocTypeObj(a + 1)
                ChangeLocTypeNr(a + 1, a)
            Next
        End If
        LocTypeCounter -= 1
        If LocTypeCounter <> -1 Then ReDim Preserve LocTypeObj(LocTypeCounter)
    End Sub
    Sub ChangeLocTypeNr(ByVal Oldnr As Integer, ByVal Newnr As Integer)
        Dim a As Integer
        Dim b As Integer
        Dim c As Integer

        For c = 0 To StringListCounter
            For b = 0 To StringListObj(c).Width
                For a = 0 To StringListObj(c).Length
                    If StringListObj(c).ColValueType(b) = NewEnums.LibVarValueType.LocationTypeId AndAlso StringListObj(c).Data(a, b).Length > 0 Then
                        Dim tInt As Integer = Val(StringListObj(c).Data(a, b))
                        If tInt = Oldnr Then tInt = Newnr
                        StringListObj(c).Data(a, b) = tInt.ToString
                    End If
                Next
            Next
        Next

        ' Location-type lib vars are matched by raw array index, so they are retargeted on a
        ' shift, not only removed on deletion.
        For c = LibVarCounter To 0 Step -1
            If LibVarObj(c).type = NewEnums.LibVarType.LocationType And LibVarObj(c).instanceId.id = Oldnr Then
                If Newnr = -1 Then
                    RemoveLibVar(c)
                Else
                    LibVarObj(c).instanceId.id = Newnr
                End If
            End If
        Next

        For c = LibVarCounter To 0 Step -1
            If LibVarObj(c).instanceId.id > -1 And LibVarObj(c).valueType = NewEnums.LibVarValueType.LocationTypeId And LibVarObj(c).value = Oldnr Then
                If Newnr = -1 Then
                    RemoveLibVar(c)
                Else
                    LibVarObj(c).value = Newnr
                End If
            End If
        Next
        
        ' Walks downward because RemoveLoc shifts later locations. Any location whose type ends up
        ' as -1 is removed, including one that already held -1.
        For a = LocCounter To 0 Step -1
            If LocObj(a).Type = Oldnr Then LocObj(a).Type = Newnr
            If LocObj(a).Type = -1 Then RemoveLoc(a)
        Next
    End Sub
    ''' <summary>
    ''' Each location gets a fresh ID from LocIdCounter and an empty ItemList, under the thread
    ''' block.
    ''' </summary>
    Sub AddLoc(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer)
        ThreadBlock()
        LocIdCounter += 1

        LocCounter += 1
        ReDim Preserve LocObj(LocCounter)
        LocObj(LocCounter) = New LocationClass(0)
        LocObj(LocCounter).LoadSprites()
        LocObj(LocCounter).X = x
        LocObj(LocCounter).Y = y
        LocObj(LocCounter).Map = map
        LocObj(LocCounter).ID = LocIdCounter
        LocObj(LocCounter).items = New ItemList

        ThreadRelease()
    End Sub
    ''' <summary>
    ''' Differs from AddLoc in setting LocSlot to 2 and in not creating an ItemList.
    ''' </summary>
    Sub AddLoc2(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer)
        ThreadBlock()
        LocIdCounter += 1

        LocCounter += 1
        ReDim Preserve LocObj(LocCounter)
        LocObj(LocCounter) = New LocationClass(0)
        LocObj(LocCounter).LoadSprites()
        LocObj(LocCounter).X = x
        LocObj(LocCounter).Y = y
        LocObj(LocCounter).LocSlot = 2
        LocObj(LocCounter).Map = map
        LocObj(LocCounter).ID = LocIdCounter

        ThreadRelease()
    End Sub

    ''' <summary>
    ''' Renumbering touches only hex Location and Location2 fields.
    ''' </summary>
    Sub RemoveLoc(ByVal nr As Integer)
        ThreadBlock()
        Dim a As Integer

        LocObj(nr).Kill()
        ChangeLocNr(nr, -1)
        If nr < LocCounter Then
            For a = nr To LocCounter - 1
                LocObj(a) = LocObj(a + 1)
                ChangeLocNr(a + 1, a)
            Next
        End If
        LocCounter -= 1
        If LocCounter <> -1 Then ReDim Preserve LocObj(LocCounter)

        ThreadRelease()
    End Sub
    Sub ChangeLocNr(ByVal Oldnr As Integer, ByVal Newnr As Integer)
        Dim a As Integer
        Dim b As Integer
        Dim c As Integer

        For c = 0 To MapCounter
            For a = 0 To MapObj(c).MapWidth
                For b = 0 To MapObj(c).MapHeight
                    If MapObj(c).HexObj(a, b).Location = Oldnr Then MapObj(c).HexObj(a, b).Location = Newnr
                    ' Location2 exists from Product 6, so it is remapped only then.
                    If Product >= 6 AndAlso MapObj(c).HexObj(a, b).Location2 = Oldnr Then MapObj(c).HexObj(a, b).Location2 = Newnr
                Next
            Next
        Next
    End Sub
    ''' <summary>
    ''' Requires a library-sourced event whose library name, Name and library id all match.
    ''' </summary>
    Function FindEvent(ByRef e As EventClass, ByVal libname As String) As Integer
        Dim a As Integer
        For a = 0 To EventCounter
            If EventObj(a).LibId.libSlot > -1 AndAlso
                LibraryObj(EventObj(a).LibId.libSlot).name = libname AndAlso
                EventObj(a).Name = e.Name And
                EventObj(a).LibId.id = e.Id Then
                Return a
            End If
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Like FindEvent, but looks up by library name and id alone.
    ''' </summary>
    Function FindEvent2(ByVal libname As String, ByVal id As Integer) As Integer
        Dim a As Integer
        For a = 0 To EventCounter
            If EventObj(a).LibId.libSlot > -1 AndAlso
                LibraryObj(EventObj(a).LibId.libSlot).name = libname AndAlso
                EventObj(a).LibId.id = id Then
                Return a
            End If
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Appends an event, or places it right after index insert. Entries above are shifted up from
    ''' the top down, each renumbered with ChangeEventNr2, so no index is shared mid-way.
    ''' </summary>
    Sub AddEvent(Optional ByVal insert As Integer = -1)
        Dim a As Integer

        ' Raises EventIdCounter to the highest existing Id before the increment. For example, Ids
        ' 3 and 7 with a counter of 5 give 7, so the new Id is 8.
        For a = 0 To EventCounter
            If EventObj(a).Id >= EventIdCounter Then EventIdCounter = EventObj(a).Id
        Next
        EventCounter += 1
        ReDim Preserve EventObj(EventCounter)
        EventObj(EventCounter) = New EventClass(0)
        EventIdCounter += 1
        EventObj(EventCounter).Id = EventIdCounter
        ' Example: with the counter now 5 and insert 1, events 4→5, 3→4 and 2→3 move, and the new
        ' event lands at 2. An insert of -1, or of the last old index, leaves the event appended
        ' at the end.
        If insert > -1 AndAlso insert < EventCounter - 1 Then
            For a = EventCounter To insert + 2 Step -1
                EventObj(a) = EventObj(a - 1)
                ChangeEventNr2(a - 1, a)
            Next
            EventObj(insert + 1) = New EventClass(0)
            EventObj(insert + 1).Id = EventIdCounter
        End If
    End Sub
End Class
