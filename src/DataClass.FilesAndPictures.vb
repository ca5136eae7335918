Partial Public Class DataClass
    Implements System.Runtime.Serialization.ISerializable

    ''' <summary>
    ''' Last location ID handed out. When deserialize reads -1 here, it seeds the counter from the
    ''' highest LocObj ID and then numbers any location still at -1. It is declared As Object, so
    ''' the comparison with -1 and the increment in deserialize are resolved at run time.
    ''' </summary>
    Public LocIdCounter As Object

    ''' <summary>
    ''' Writes the whole DataClass object graph to fileloc with BinaryFormatter; deserialize is the
    ''' matching reader. FileMode.Create replaces any existing file, and ReadWrite sharing lets
    ''' other handles open it during the write.
    ''' </summary>
    Public Sub serialize(ByVal fileloc As String)
        Dim fsserial As IO.FileStream = New IO.FileStream(fileloc, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.ReadWrite)
        ' Forces a collection and pumps the Windows message queue before a write that can be long,
        ' so the form keeps repainting.
        GC.Collect()
        Application.DoEvents()
        Dim binaryformatter = New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
        Try
            binaryformatter.Serialize(fsserial, Me)
        Finally
            ' Close runs even when Serialize throws, so the handle is released before the
            ' exception propagates.
            fsserial.Close()
        End Try
        fsserial = Nothing
        binaryformatter = Nothing
        GC.Collect()
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Reads a DataClass from fileloc and upgrades it in place. It fills rule values absent from
    ''' older files and grows per-type arrays to match the research count. It gives IDs to objects
    ''' still holding -1, rebuilds the reinforcement list when the file has none, and resets rule
    ''' variables by product. The file is opened with FileShare.None, so no other handle can open it
    ''' during the read.
    ''' </summary>
    Public Shared Function deserialize(ByVal fileloc As String) As DataClass
        Dim fsserial2 As IO.FileStream = New IO.FileStream(fileloc, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.None)
        Dim binaryformatter2 = New Runtime.Serialization.Formatters.Binary.BinaryFormatter
        ' Every type name in the stream is resolved through this SerializationBinder before the
        ' object graph is built.
        binaryformatter2.Binder = New GameFileBinder
        Dim dataatload2 As DataClass
        GC.Collect()
        Application.DoEvents()
        Try
            ' The untyped result is cast to DataClass implicitly, so a stream holding another root
            ' type fails here; the Finally still closes the file.
            dataatload2 = binaryformatter2.Deserialize(fsserial2)
            fsserial2.Flush()
        Finally
            fsserial2.Close()
        End Try
        fsserial2 = Nothing
        binaryformatter2 = Nothing
        'create missing items in old scn
        If dataatload2.RuleVar(306) = 0 Then
            ' Example: a loaded RuleVar(306) of 0 becomes 0.3, while any nonzero value, negative
            ' included, is kept.
            dataatload2.RuleVar(306) = 0.3
        End If
        ' A second designer equal to the first is blanked, so the same name is not held twice.
        If dataatload2.Designer = dataatload2.Designer2 Then
            dataatload2.Designer2 = ""
        End If
        'legacy fix research model in SFType
        Dim index As Integer
        Dim i2 As Integer
        Dim index2 As Integer
        ' Each SFType's four model arrays need one slot per research (0..ResearchCounter). Only
        ' ModelLastState's bound is tested, and then all four are resized together. ReDim Preserve
        ' keeps existing entries, and new slots take the element default. Example: a bound of 9
        ' with ResearchCounter 12 grows all four arrays to 0..12.
        For i2 = 0 To dataatload2.SFTypeCounter
            If dataatload2.SFTypeObj(i2).ModelLastState.GetUpperBound(0) < dataatload2.ResearchCounter Then
                ReDim Preserve dataatload2.SFTypeObj(i2).ModelLastState(dataatload2.ResearchCounter)
                ReDim Preserve dataatload2.SFTypeObj(i2).ModelPossibleImp(dataatload2.ResearchCounter)
                ReDim Preserve dataatload2.SFTypeObj(i2).ModelImproveEvent(dataatload2.ResearchCounter)
                ReDim Preserve dataatload2.SFTypeObj(i2).ModelAutoImprovement(dataatload2.ResearchCounter)
            End If
        Next
        'legacy fix LocType research
        For i2 = 0 To dataatload2.LocTypeCounter
            ' Each loc type has five research slots. An index past ResearchCounter is set to -1,
            ' so it no longer points beyond the research list.
            For index2 = 0 To 4
                If dataatload2.LocTypeObj(i2).Research(index2) > dataatload2.ResearchCounter Then
                    dataatload2.LocTypeObj(i2).Research(index2) = -1
                End If
            Next
        Next

        ' The same two-step pattern repeats for regimes, people, events, locations and SF types. A
        ' counter of -1 is first raised to the highest existing ID, with 0 as the floor. Then
        ' every object still at -1 gets counter+1 in array order. The counter therefore holds the
        ' last ID used, not the next free one. Example: regime IDs 3, -1, 7 with a counter of -1
        ' give a counter of 7, then the second regime gets 8.
        If dataatload2.RegimeIdCounter = -1 Then
            dataatload2.RegimeIdCounter = 0
            For i2 = 0 To dataatload2.RegimeCounter
                If dataatload2.RegimeObj(i2).id >= dataatload2.RegimeIdCounter Then
                    dataatload2.RegimeIdCounter = dataatload2.RegimeObj(i2).id
                End If
            Next
        End If
        ' This pass runs even when the counter was already valid, so unnumbered objects in such a
        ' file still get IDs above it.
        For i2 = 0 To dataatload2.RegimeCounter
            If dataatload2.RegimeObj(i2).id = -1 Then
                dataatload2.RegimeIdCounter += 1
                dataatload2.RegimeObj(i2).id = dataatload2.RegimeIdCounter
            End If
        Next

        ' People follow the regime pattern, using PeopleIdCounter.
        If dataatload2.PeopleIdCounter = -1 Then
            dataatload2.PeopleIdCounter = 0
            For i2 = 0 To dataatload2.PeopleCounter
                If dataatload2.PeopleObj(i2).id >= dataatload2.PeopleIdCounter Then
                    dataatload2.PeopleIdCounter = dataatload2.PeopleObj(i2).id
                End If
            Next
        End If
        For i2 = 0 To dataatload2.PeopleCounter
            If dataatload2.PeopleObj(i2).id = -1 Then
                dataatload2.PeopleIdCounter += 1
                dataatload2.PeopleObj(i2).id = dataatload2.PeopleIdCounter
            End If
        Next

        ' Events follow the same pattern, using the Id property.
        If dataatload2.EventIdCounter = -1 Then
            dataatload2.EventIdCounter = 0
            For i2 = 0 To dataatload2.EventCounter
                If dataatload2.EventObj(i2).Id >= dataatload2.EventIdCounter Then
                    dataatload2.EventIdCounter = dataatload2.EventObj(i2).Id
                End If
            Next
        End If
        For i2 = 0 To dataatload2.EventCounter
            If dataatload2.EventObj(i2).Id = -1 Then
                dataatload2.EventIdCounter += 1
                dataatload2.EventObj(i2).Id = dataatload2.EventIdCounter
            End If
        Next

        ' Locations use ID and the Object-typed LocIdCounter.
        If dataatload2.LocIdCounter = -1 Then
            dataatload2.LocIdCounter = 0
            For i2 = 0 To dataatload2.LocCounter
                If dataatload2.LocObj(i2).ID >= dataatload2.LocIdCounter Then
                    dataatload2.LocIdCounter = dataatload2.LocObj(i2).ID
                End If
            Next
        End If
        For i2 = 0 To dataatload2.LocCounter
            If dataatload2.LocObj(i2).ID = -1 Then
                dataatload2.LocIdCounter += 1
                dataatload2.LocObj(i2).ID = dataatload2.LocIdCounter
            End If
        Next

        ' SF types follow the same pattern, using SFTypeIdCounter.
        If dataatload2.SFTypeIdCounter = -1 Then
            dataatload2.SFTypeIdCounter = 0
            For i2 = 0 To dataatload2.SFTypeCounter
                If dataatload2.SFTypeObj(i2).Id >= dataatload2.SFTypeIdCounter Then
                    dataatload2.SFTypeIdCounter = dataatload2.SFTypeObj(i2).Id
                End If
            Next
        End If
        For i2 = 0 To dataatload2.SFTypeCounter
            If dataatload2.SFTypeObj(i2).Id = -1 Then
                dataatload2.SFTypeIdCounter += 1
                dataatload2.SFTypeObj(i2).Id = dataatload2.SFTypeIdCounter
            End If
        Next

        ' Unlike the counters above, -1 here only becomes 0, and it is not seeded from existing
        ' objects in this step.
        If dataatload2.reinfIdCounter = -1 Then
            dataatload2.reinfIdCounter = 0
        End If

        ' This pass runs every time and raises the counter to the largest ReinfId, so AddReinf
        ' below never reuses an ID already in the list.
        For i2 = 0 To dataatload2.ReinfCounter
            If dataatload2.ReinfId(i2) > dataatload2.reinfIdCounter Then
                dataatload2.reinfIdCounter = dataatload2.ReinfId(i2)
            End If
        Next


        'legacy fix without reinforcement counter
        If dataatload2.ReinfCounter = -1 Then
            ' With no reinforcement list (ReinfCounter -1), each SFType's three reinforcement
            ' fields hold an offset into TempString from 750, and that text is the reinforcement
            ' name. Each name is looked up in ReinfName and added through AddReinf if it is
            ' absent. The field is then rewritten to the list index. Example: two types both with
            ' ReinforcementType 2 read TempString(752); the first adds entry 0, the second finds
            ' it, and both end at 0.
            For i2 = 0 To dataatload2.SFTypeCounter
                If dataatload2.SFTypeObj(i2).ReinforcementType > -1 Then
                    Dim lookString As String = dataatload2.TempString(750 + dataatload2.SFTypeObj(i2).ReinforcementType)
                    Dim isFound As Boolean = False
                    ' ReinfCounter grows as names are added, so this search also covers entries
                    ' created for earlier types and fields.
                    For index = 0 To dataatload2.ReinfCounter
                        If dataatload2.ReinfName(index) = lookString Then
                            isFound = True
                            dataatload2.SFTypeObj(i2).ReinforcementType = index
                            Exit For
                        End If
                    Next
                    If isFound = False Then
                        dataatload2.AddReinf(lookString)
                        ' AddReinf has just appended the name at the new ReinfCounter, so that
                        ' value is its index.
                        dataatload2.SFTypeObj(i2).ReinforcementType = dataatload2.ReinfCounter
                    End If
                End If
                If dataatload2.SFTypeObj(i2).ReinforcementType2 > -1 Then
                    Dim lookString As String = dataatload2.TempString(750 + dataatload2.SFTypeObj(i2).ReinforcementType2)
                    Dim isFound As Boolean = False
                    For index = 0 To dataatload2.ReinfCounter
                        If dataatload2.ReinfName(index) = lookString Then
                            isFound = True
                            dataatload2.SFTypeObj(i2).ReinforcementType2 = index
                            Exit For
                        End If
                    Next
                    If isFound = False Then
                        dataatload2.AddReinf(lookString)
                        dataatload2.SFTypeObj(i2).ReinforcementType2 = dataatload2.ReinfCounter
                    End If
                End If
                If dataatload2.SFTypeObj(i2).ReinforcementType3 > -1 Then
                    Dim lookString As String = dataatload2.TempString(750 + dataatload2.SFTypeObj(i2).ReinforcementType3)
                    Dim isFound As Boolean = False
                    For index = 0 To dataatload2.ReinfCounter
                        If dataatload2.ReinfName(index) = lookString Then
                            isFound = True
                            dataatload2.SFTypeObj(i2).ReinforcementType3 = index
                            Exit For
                        End If
                    Next
                    If isFound = False Then
                        dataatload2.AddReinf(lookString)
                        dataatload2.SFTypeObj(i2).ReinforcementType3 = dataatload2.ReinfCounter
                    End If
                End If
            Next
            ' These slots are blanked only after every SFType has been translated, because all
            ' three lookups read them.
            For i2 = 750 To 799
                dataatload2.TempString(i2) = ""
            Next
        End If
        ' A file with Product -1 and Version below 130 gets a fixed rule set name.
        If dataatload2.Product = -1 And dataatload2.Version < 130 Then
            dataatload2.RuleSetName = "Imported old AT scenario"
        End If

        ' The match is case-insensitive because Name is lower-cased before InStr. The flag set
        ' here lies outside the 401..499 range reset below, so it survives.
        If dataatload2.Product = 4 And InStr(dataatload2.Name.ToLower, "barbarossa") > 0 Then
            dataatload2.RuleVar(999) = 1
        End If
        ' Product -1 also satisfies this test, so the imported case above is reset too: variables
        ' 401 to 499 and 540 become 0.
        If dataatload2.Product <= 5 Then
            'reset vars for old scn
            For index = 401 To 499
                dataatload2.RuleVar(index) = 0
            Next
            dataatload2.RuleVar(540) = 0
        End If

        Return dataatload2
    End Function

    ''' <summary>
    ''' Rebuilds every scenario bitmap. The BitmapStore is flagged for deletion first. LoadSprites
    ''' then runs on each landscape, road, SF type, regime, river, people and historical-unit entry,
    ''' then on the first bridge, the event pics, the small pics and the overlay. Bitmaps still
    ''' flagged at the end are deleted. tformref may be Nothing, and progress text is then skipped,
    ''' while DoEvents still keeps the UI responsive.
    ''' </summary>
    Public Sub LoadGraphics(ByVal tformref As Form1)
        BitmapStore.FlagForDelete()
        If Not IsNothing(tformref) Then tformref.Label1.Text = "Loading Scn Gfx 4/6"
        Application.DoEvents()
        Dim i2 As Integer
        Dim teststr As String = ""
        If LandscapeTypeCounter > -1 Then
            For i2 = 0 To LandscapeTypeCounter
                LandscapeTypeObj(i2).LoadSprites()
                ' Example: step 3 of 12 shows "Loading Scn Gfx 4/6, step 3 of 12". Str puts a
                ' leading space before non-negative numbers, and Trim removes it.
                teststr = Trim(Str(i2)) + " of " + Trim(Str(LandscapeTypeCounter))
                If Not IsNothing(tformref) Then tformref.Label1.Text = "Loading Scn Gfx 4/6, step " + teststr
                Application.DoEvents()
            Next
        End If

        If RoadTypeCounter > -1 Then
            For i2 = 0 To RoadTypeCounter
                RoadTypeObj(i2).LoadSprites()
            Next
        End If
        If Not IsNothing(tformref) Then tformref.Label1.Text = "Loading Scn Gfx 5/6"
        Application.DoEvents()

        If SFTypeCounter > -1 Then
            For i2 = 0 To SFTypeCounter
                teststr = Trim(Str(i2)) + " of " + Trim(Str(SFTypeCounter))
                ' Here the progress text is updated before each SF type loads; for landscapes it
                ' is updated after.
                If Not IsNothing(tformref) Then tformref.Label1.Text = "Loading Scn Gfx 5/6, step " + teststr
                Application.DoEvents()
                SFTypeObj(i2).LoadSprites()
            Next
        End If

        If Not IsNothing(tformref) Then tformref.Label1.Text = "Loading Scn Gfx 6/6"
        Application.DoEvents()

        If RegimeCounter > -1 Then
            For i2 = 0 To RegimeCounter
                RegimeObj(i2).LoadSprites()
            Next
        End If

        If RiverTypeCounter > -1 Then
            For i2 = 0 To RiverTypeCounter
                RiverTypeObj(i2).LoadSprites()
            Next
        End If

        If PeopleCounter > -1 Then
            For i2 = 0 To PeopleCounter
                PeopleObj(i2).LoadSprites()
            Next
        End If

        If HistoricalUnitCounter > -1 Then
            For i2 = 0 To HistoricalUnitCounter
                HistoricalUnitObj(i2).LoadSprites()
            Next
        End If

        ' Only index 0 of BridgeObj is loaded.
        BridgeObj(0).LoadSprites()
        EventPicLoadSprites()
        SmallPicLoadSprites()
        LoadSprites()
        ' This runs last, after every reload above has had its chance to use the store.
        BitmapStore.DeleteFlaggedBitmaps()
    End Sub
    ''' <summary>
    ''' Loads the permanent overlay picture. An ID above 0 is reloaded in place so the number stays
    ''' valid. An ID of 0 or less counts as never loaded, and a new entry is added. When the overlay
    ''' is off, the ID becomes -1.
    ''' </summary>
    Public Sub LoadSprites()
        If PermanentOverlayUse Then
            If PermanentOverlaySpriteID > 0 Then
                BitmapStore.ReloadFile(PermanentOverlaySpriteID, PermanentOverlayName, False, False, False, False)
            Else
                PermanentOverlaySpriteID = BitmapStore.AddFile(PermanentOverlayName, False, False, False)
            End If
        Else
            PermanentOverlaySpriteID = -1
        End If
    End Sub

    ''' <summary>
    ''' Removes each event pic bitmap from the store, last first. Names, numbers and EventPicCounter
    ''' are left unchanged.
    ''' </summary>
    Public Sub EventPicKill()
        For i As Integer = EventPicCounter To 0 Step -1
            BitmapStore.RemoveBitmapNr(EventPicNr(i))
        Next
    End Sub
    ''' <summary>
    ''' Swaps the file behind event pic nr and keeps its list position, storing whatever number
    ''' ReloadFile returns.
    ''' </summary>
    Public Sub EventPicReplaceprite(ByVal nr As Integer, ByVal filename As String)
        EventPicName(nr) = filename
        EventPicNr(nr) = BitmapStore.ReloadFile(EventPicNr(nr), filename, False, False, False, False)
    End Sub

    ''' <summary>
    ''' Adds each event pic file to the store and overwrites the stored numbers; LoadGraphics calls
    ''' this after a load.
    ''' </summary>
    Public Sub EventPicLoadSprites()
        If EventPicCounter = -1 Then Exit Sub
        For i2 As Integer = 0 To EventPicCounter
            EventPicNr(i2) = BitmapStore.AddFile(EventPicName(i2), False, False, False)
        Next
    End Sub

    ''' <summary>
    ''' Deletes event pic nr and renumbers the rest. References to nr are first remapped to -1. Then
    ''' each later picture moves down one slot and its references follow, from i+1 to i. Remapping
    ''' first keeps old references to nr from being mistaken for the picture that moves into nr.
    ''' Example: removing 1 of 0..3 maps 1 to -1, 2 to 1 and 3 to 2, and the counter goes from 3 to
    ''' 2.
    ''' </summary>
    Public Sub RemoveEventPic(ByVal nr As Integer)
        EventChangeEventNr(nr, -1)
        If nr < EventPicCounter Then
            For i As Integer = nr To EventPicCounter - 1
                EventPicName(i) = EventPicName(i + 1)
                EventPicNr(i) = EventPicNr(i + 1)
                eventPicLibId(i) = eventPicLibId(i + 1)
                EventChangeEventNr(i + 1, i)
            Next
            EventPicCounter -= 1
            ReDim Preserve EventPicName(EventPicCounter)
            ReDim Preserve EventPicNr(EventPicCounter)
        Else
            ' For the last entry, the slot is blanked and the counter reduced, but the arrays keep
            ' their length.
            EventPicName(nr) = ""
            EventPicNr(nr) = -1
            EventPicCounter -= 1
        End If
    End Sub

    ''' <summary>
    ''' Finds the event pic imported from library libname with original id eventPicOrigSlot; an
    ''' empty name matches any name. Entries with libSlot -1 are skipped before LibraryObj is
    ''' indexed. Returns the first match, or -1.
    ''' </summary>
    Public Function FindEventPic(ByVal teventpicName As String, ByVal eventPicOrigSlot As Integer, ByVal libname As String) As Integer
        For i As Integer = 0 To EventPicCounter
            If eventPicLibId(i).libSlot > -1 AndAlso LibraryObj(eventPicLibId(i).libSlot).name = libname AndAlso (EventPicName(i) = teventpicName Or teventpicName = "") And eventPicLibId(i).id = eventPicOrigSlot Then
                Return i
            End If
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Same match as above, ignoring names entirely.
    ''' </summary>
    Public Function FindEventPic(ByVal eventPicOrigSlot As Integer, ByVal libname As String) As Integer
        For i As Integer = 0 To EventPicCounter
            If eventPicLibId(i).libSlot > -1 AndAlso LibraryObj(eventPicLibId(i).libSlot).name = libname AndAlso eventPicLibId(i).id = eventPicOrigSlot Then
                Return i
            End If
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Appends a picture with a new LibIdClass and loads its bitmap at once, so the new index is
    ''' usable right away.
    ''' </summary>
    Public Sub AddEventPic(ByVal filename As String)
        EventPicCounter += 1
        ReDim Preserve EventPicName(EventPicCounter)
        ReDim Preserve EventPicNr(EventPicCounter)
        ReDim Preserve eventPicLibId(EventPicCounter)
        EventPicName(EventPicCounter) = filename
        eventPicLibId(EventPicCounter) = New LibIdClass
        EventPicNr(EventPicCounter) = BitmapStore.AddFile(filename, False, False, False)
    End Sub
    ''' <summary>
    ''' Rewrites every stored event pic number equal to oldnr as newnr. It covers string-list cells
    ''' in EventPicId columns, library variables of that type and both action card picture slots.
    ''' Each non-empty cell is reparsed with Val and written back as integer text, even when its
    ''' value is unchanged.
    ''' </summary>
    Public Sub EventChangeEventNr(ByVal oldnr As Integer, ByVal newnr As Integer)
        Dim tid As Integer
        For i As Integer = 0 To StringListCounter
            For i2 As Integer = 0 To StringListObj(i).Width
                For i3 As Integer = 0 To StringListObj(i).Length
                    If StringListObj(i).ColValueType(i2) = NewEnums.LibVarValueType.EventPicId AndAlso StringListObj(i).Data(i3, i2).Length > 0 Then
                        tid = Val(StringListObj(i).Data(i3, i2))
                        If tid = oldnr Then
                            tid = newnr
                        End If
                        StringListObj(i).Data(i3, i2) = tid.ToString
                    End If
                Next
            Next
        Next
        ' Walks from the end because RemoveLibVar may run inside the loop. When newnr is -1,
        ' matching variables are removed instead of changed.
        For i As Integer = LibVarCounter To 0 Step -1
            If LibVarObj(i).valueType = NewEnums.LibVarValueType.EventPicId And LibVarObj(i).value = oldnr Then
                If newnr = -1 Then
                    RemoveLibVar(i)
                Else
                    LibVarObj(i).value = newnr
                End If
            End If
        Next
        For i As Integer = 0 To ActionCardCounter
            If ActionCardObj(i).EventPicNr = oldnr Then ActionCardObj(i).EventPicNr = newnr
            If ActionCardObj(i).AlternateEventPicNr = oldnr Then ActionCardObj(i).AlternateEventPicNr = newnr
        Next
    End Sub

    ''' <summary>
    ''' Removes each small pic bitmap from the store, last first, and leaves the lists as they are.
    ''' </summary>
    Public Sub SmallPicKill()
        For i As Integer = SmallPicCounter To 0 Step -1
            BitmapStore.RemoveBitmapNr(SmallPicNr(i))
        Next
    End Sub
    ''' <summary>
    ''' Works like the event version but passes True as the second flag to ReloadFile.
    ''' </summary>
    Public Sub SmallPicReplaceprite(ByVal nr As Integer, ByVal filename As String)
        SmallPicName(nr) = filename
        SmallPicNr(nr) = BitmapStore.ReloadFile(SmallPicNr(nr), filename, False, True, False, False)
    End Sub
    ''' <summary>
    ''' Adds each small pic file to the store, with True as the second AddFile flag, and overwrites
    ''' the stored numbers.
    ''' </summary>
    Public Sub SmallPicLoadSprites()
        If SmallPicCounter = -1 Then Exit Sub
        For i2 As Integer = 0 To SmallPicCounter
            SmallPicNr(i2) = BitmapStore.AddFile(SmallPicName(i2), False, True, False)
        Next
    End Sub

    ''' <summary>
    ''' Uses the same renumbering order as RemoveEventPic, through SmallChangeEventNr, and also
    ''' shrinks SmallLibId.
    ''' </summary>
    Public Sub RemoveSmallPic(ByVal nr As Integer)
        SmallChangeEventNr(nr, -1)
        If nr < SmallPicCounter Then
            For i As Integer = nr To SmallPicCounter - 1
                SmallPicName(i) = SmallPicName(i + 1)
                SmallPicNr(i) = SmallPicNr(i + 1)
                SmallLibId(i) = SmallLibId(i + 1)
                SmallChangeEventNr(i + 1, i)
            Next
            SmallPicCounter -= 1
            ReDim Preserve SmallPicName(SmallPicCounter)
            ReDim Preserve SmallPicNr(SmallPicCounter)
            ReDim Preserve SmallLibId(SmallPicCounter)
        Else
            SmallPicName(nr) = ""
            SmallPicNr(nr) = -1
            SmallPicCounter -= 1
        End If
    End Sub
    ''' <summary>
    ''' SF types refer to reinforcements by list index. So references to nr first become -1, and
    ''' each later index is shifted down as its entry moves. ReinfId values travel with their
    ''' entries and are not renumbered.
    ''' </summary>
    Public Sub RemoveReinf(ByVal nr As Integer)
        ReinfChangeEventNr(nr, -1)
        If nr < ReinfCounter Then
            For i As Integer = nr To ReinfCounter - 1
                ReinfName(i) = ReinfName(i + 1)
                ReinfId(i) = ReinfId(i + 1)
                ReinfLibId(i) = ReinfLibId(i + 1)
                ReinfRatio(i) = ReinfRatio(i + 1)
                ReinfChangeEventNr(i + 1, i)
            Next
            ReinfCounter -= 1
            ReDim Preserve ReinfName(ReinfCounter)
            ReDim Preserve ReinfId(ReinfCounter)
            ReDim Preserve ReinfLibId(ReinfCounter)
            ReDim Preserve ReinfRatio(ReinfCounter)
        Else
            ' For the last entry, the slot is reset to a blank name, id -1, a fresh LibIdClass and
            ' ratio 1.
            ReinfName(nr) = ""
            ReinfId(nr) = -1
            ReinfLibId(nr) = New LibIdClass
            ReinfCounter -= 1
            ReinfRatio(nr) = 1
        End If
    End Sub

    ''' <summary>
    ''' Unlike FindEventPic, the name must match exactly here, so an empty name matches only blank
    ''' entries.
    ''' </summary>
    Public Function FindSmallPic(ByVal tsmallpicName As String, ByVal smallId As Integer, ByVal libname As String) As Integer
        For i As Integer = 0 To SmallPicCounter
            If SmallLibId(i).libSlot > -1 AndAlso LibraryObj(SmallLibId(i).libSlot).name = libname AndAlso SmallPicName(i) = tsmallpicName And SmallLibId(i).id = smallId Then
                Return i
            End If
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Matches on library name and small id only.
    ''' </summary>
    Public Function FindSmallPic(ByVal smallId As Integer, ByVal libname As String) As Integer
        For i As Integer = 0 To SmallPicCounter
            If SmallLibId(i).libSlot > -1 AndAlso LibraryObj(SmallLibId(i).libSlot).name = libname AndAlso SmallLibId(i).id = smallId Then
                Return i
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Finds a reinforcement imported from library libname with id reinfId; an empty treinfName
    ''' matches any name. Returns the first match, or -1.
    ''' </summary>
    Public Function FindReinf(ByVal treinfName As String, ByVal reinfId As Integer, ByVal libname As String) As Integer
        For i As Integer = 0 To ReinfCounter
            If ReinfLibId(i).libSlot > -1 AndAlso LibraryObj(ReinfLibId(i).libSlot).name = libname Then
                If (treinfName = "" Or ReinfName(i) = treinfName) And ReinfLibId(i).id = reinfId Then
                    Return i
                ElseIf treinfName = "" And ReinfLibId(i).id = reinfId Then
                    Return i
                End If
            End If
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Appends a small pic with a new LibIdClass and loads its bitmap immediately.
    ''' </summary>
    Public Sub AddSmallPic(ByVal filename As String)
        SmallPicCounter += 1
        ReDim Preserve SmallPicName(SmallPicCounter)
        ReDim Preserve SmallPicNr(SmallPicCounter)
        ReDim Preserve SmallLibId(SmallPicCounter)
        SmallLibId(SmallPicCounter) = New LibIdClass
        SmallPicName(SmallPicCounter) = filename
        SmallPicNr(SmallPicCounter) = BitmapStore.AddFile(filename, False, True, False)
    End Sub
    ''' <summary>
    ''' New entries take the next reinfIdCounter value and a ratio of 1. IDs stay unique as long as
    ''' the counter is at least the largest ReinfId, which deserialize ensures.
    ''' </summary>
    Public Sub AddReinf(ByVal name As String)
        ReinfCounter += 1
        ReDim Preserve ReinfName(ReinfCounter)
        ReDim Preserve ReinfId(ReinfCounter)
        ReDim Preserve ReinfLibId(ReinfCounter)
        ReDim Preserve ReinfRatio(ReinfCounter)
        ReinfLibId(ReinfCounter) = New LibIdClass
        reinfIdCounter += 1
        ReinfRatio(ReinfCounter) = 1
        ReinfName(ReinfCounter) = name
        ReinfId(ReinfCounter) = reinfIdCounter
    End Sub
    ''' <summary>
    ''' Replaces small pic number oldnr with newnr everywhere one is stored: string-list SmallGfxId
    ''' cells, library variables, historical units, regime and game slots, action cards and loc
    ''' types. When rule 947 is 1, it also updates a TempString block.
    ''' </summary>
    Public Sub SmallChangeEventNr(ByVal oldnr As Integer, ByVal newnr As Integer)
        Dim tid As Integer
        Dim index As Integer
        For i As Integer = 0 To StringListCounter
            For i2 As Integer = 0 To StringListObj(i).Width
                For i3 As Integer = 0 To StringListObj(i).Length
                    If StringListObj(i).ColValueType(i2) = NewEnums.LibVarValueType.SmallGfxId AndAlso StringListObj(i).Data(i3, i2).Length > 0 Then
                        tid = Val(StringListObj(i).Data(i3, i2))
                        If tid = oldnr Then
                            tid = newnr
                        End If
                        StringListObj(i).Data(i3, i2) = tid.ToString
                    End If
                Next
            Next
        Next
        For i As Integer = LibVarCounter To 0 Step -1
            ' Only variables whose instanceId.id is above -1 are changed or removed.
            If LibVarObj(i).instanceId.id > -1 And LibVarObj(i).valueType = NewEnums.LibVarValueType.SmallGfxId And LibVarObj(i).value = oldnr Then
                If newnr = -1 Then
                    RemoveLibVar(i)
                Else
                    LibVarObj(i).value = newnr
                End If
            End If
        Next
        For i As Integer = 0 To HistoricalUnitCounter
            If HistoricalUnitObj(i).SmallGfx = oldnr Then HistoricalUnitObj(i).SmallGfx = newnr
            ' Each historical unit has ten designation slots and HisVarCount+1 variable slots to
            ' check.
            For index = 0 To 9
                If HistoricalUnitObj(i).DesignationSmall(index) = oldnr Then HistoricalUnitObj(i).DesignationSmall(index) = newnr
            Next
            For index = 0 To HistoricalUnitObj(i).HisVarCount
                If HistoricalUnitObj(i).HisVarSmall(index) = oldnr Then HistoricalUnitObj(i).HisVarSmall(index) = newnr
            Next
        Next
        ' Both slot tables are scanned over their first 500 entries.
        For index = 0 To 499
            If RegimeSlotSmallGfx(index) = oldnr Then RegimeSlotSmallGfx(index) = newnr
            If GameSlotSmallGfx(index) = oldnr Then GameSlotSmallGfx(index) = newnr
        Next
        For i As Integer = 0 To ActionCardCounter
            If ActionCardObj(i).SmallGfx = oldnr Then ActionCardObj(i).SmallGfx = newnr
        Next
        For i As Integer = 0 To LocTypeCounter
            If LocTypeObj(i).SmallGraphic = oldnr Then LocTypeObj(i).SmallGraphic = newnr
        Next
        If RuleVar(947) = 1 Then
            For index = 1000 To 1099
                ' Here small pic numbers are stored as text; a removed reference is blanked rather
                ' than set to "-1".
                If TempString(index).Length > 0 AndAlso Val(TempString(index)) = oldnr Then
                    If newnr = -1 Then
                        TempString(index) = ""
                    Else
                        TempString(index) = newnr.ToString
                    End If
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Only the three reinforcement fields of each SFType are remapped.
    ''' </summary>
    Public Sub ReinfChangeEventNr(ByVal oldnr As Integer, ByVal newnr As Integer)
        For i As Integer = 0 To SFTypeCounter
            If SFTypeObj(i).ReinforcementType = oldnr Then SFTypeObj(i).ReinforcementType = newnr
            If SFTypeObj(i).ReinforcementType2 = oldnr Then SFTypeObj(i).ReinforcementType2 = newnr
            If SFTypeObj(i).ReinforcementType3 = oldnr Then SFTypeObj(i).ReinforcementType3 = newnr
        Next
    End Sub

End Class
