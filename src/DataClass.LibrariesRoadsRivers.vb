' Keeps the data store's slot arrays for landscape sprites, libraries, library variables, road
' types, river types, areas and historical units. Each array's upper bound follows a counter,
' where -1 means empty. Adding appends one slot at the end. Removing shifts every later entry down
' by one and shrinks the array. Most removals pair with a Change...Nr method that first reports
' the removed slot as -1 and then moves references from each shifted slot a+1 to a, so maps,
' string lists, library variables and other tables keep pointing at the right entries. Removing a
' library cascades: everything tied to it is deleted, and those deletions clean up their own
' references in turn.
Partial Public Class DataClass
    Implements System.Runtime.Serialization.ISerializable


    ''' <summary>
    ''' Removes sprite nr from landscape type ltnr, frees its bitmaps and sets hexes that used it
    ''' back to sprite 0. Higher sprites then move down one slot and the arrays are trimmed.
    ''' Example: counter 3, nr 1: entries 2 and 3 move to 1 and 2, hexes on sprite 2 become 1 and
    ''' hexes on sprite 3 become 2, and the counter ends at 2.
    ''' </summary>
    Sub RemoveLandscapeBasicSprite(ByVal ltnr As Integer, ByVal nr As Integer)
        Dim a As Integer

        LandscapeTypeObj(ltnr).BasicSpriteFileName(nr) = ""
        LandscapeTypeObj(ltnr).BasicSpriteFileName2(nr) = ""
        LandscapeTypeObj(ltnr).BasicPicFileName(nr) = ""

        'remove the bitmap
        RemoveBitmapNr(LandscapeTypeObj(ltnr).BasicSpriteID(nr))
        RemoveBitmapNr(LandscapeTypeObj(ltnr).BasicSpriteID2(nr))
        RemoveBitmapNr(LandscapeTypeObj(ltnr).BasicPicID(nr))
        ' The primary and picture IDs are set to -1 after their bitmaps are freed, so the cleared
        ' slot no longer refers to them.
        LandscapeTypeObj(ltnr).BasicSpriteID(nr) = -1
        LandscapeTypeObj(ltnr).BasicPicID(nr) = -1
        LandscapeTypeObj(ltnr).PlotLast(nr) = False

        ' now remove link in HexObjects
        ChangeLandscapeSpriteNr(ltnr, nr, -1)


        'now renumber 
        If nr < LandscapeTypeObj(ltnr).BasicSpriteCounter Then
            ' The loop runs in ascending order, so when references to a+1 are moved to a, the
            ' previous step has already moved the earlier references to a on down to a-1.
            For a = nr To LandscapeTypeObj(ltnr).BasicSpriteCounter - 1
                LandscapeTypeObj(ltnr).BasicSpriteFileName(a) = LandscapeTypeObj(ltnr).BasicSpriteFileName(a + 1)
                LandscapeTypeObj(ltnr).BasicSpriteFileName2(a) = LandscapeTypeObj(ltnr).BasicSpriteFileName2(a + 1)

                LandscapeTypeObj(ltnr).BasicSpriteID(a) = LandscapeTypeObj(ltnr).BasicSpriteID(a + 1)
                LandscapeTypeObj(ltnr).BasicSpriteID2(a) = LandscapeTypeObj(ltnr).BasicSpriteID2(a + 1)
                LandscapeTypeObj(ltnr).BasicPicFileName(a) = LandscapeTypeObj(ltnr).BasicPicFileName(a + 1)
                LandscapeTypeObj(ltnr).BasicPicID(a) = LandscapeTypeObj(ltnr).BasicPicID(a + 1)
                LandscapeTypeObj(ltnr).PlotLast(a) = LandscapeTypeObj(ltnr).PlotLast(a + 1)

                ' now renumber in HexObjects
                ChangeLandscapeSpriteNr(ltnr, a + 1, a)
            Next a
        End If
        ' The last slot now repeats the one before it. Shrinking every parallel array to the new
        ' counter drops it and keeps all seven arrays the same length.
        LandscapeTypeObj(ltnr).BasicSpriteCounter = LandscapeTypeObj(ltnr).BasicSpriteCounter - 1


        ReDim Preserve LandscapeTypeObj(ltnr).BasicSpriteFileName(LandscapeTypeObj(ltnr).BasicSpriteCounter)
        ReDim Preserve LandscapeTypeObj(ltnr).BasicSpriteFileName2(LandscapeTypeObj(ltnr).BasicSpriteCounter)

        ReDim Preserve LandscapeTypeObj(ltnr).BasicSpriteID(LandscapeTypeObj(ltnr).BasicSpriteCounter)
        ReDim Preserve LandscapeTypeObj(ltnr).BasicSpriteID2(LandscapeTypeObj(ltnr).BasicSpriteCounter)

        ReDim Preserve LandscapeTypeObj(ltnr).BasicPicFileName(LandscapeTypeObj(ltnr).BasicSpriteCounter)
        ReDim Preserve LandscapeTypeObj(ltnr).BasicPicID(LandscapeTypeObj(ltnr).BasicSpriteCounter)
        ReDim Preserve LandscapeTypeObj(ltnr).PlotLast(LandscapeTypeObj(ltnr).BasicSpriteCounter)
    End Sub

    ''' <summary>
    ''' Scans every hex of every map, then the location types. A reference matches only when both
    ''' the landscape type and the sprite number agree, because sprite numbers are local to each
    ''' landscape type. NewNr -1 stores 0 rather than -1, so affected hexes fall back to the type's
    ''' first sprite.
    ''' </summary>
    Sub ChangeLandscapeSpriteNr(ByVal LTnr As Integer, ByVal OldNr As Integer, ByVal NewNr As Integer)
        Dim m As Integer
        Dim x As Integer, Y As Integer, a As Integer
        For m = 0 To MapCounter
            For x = 0 To MapObj(m).MapWidth
                For Y = 0 To MapObj(m).MapHeight
                    If MapObj(m).HexObj(x, Y).LandscapeType = LTnr Then
                        If MapObj(m).HexObj(x, Y).SpriteNr = OldNr Then
                            If NewNr = -1 Then
                                MapObj(m).HexObj(x, Y).SpriteNr = 0
                            Else
                                MapObj(m).HexObj(x, Y).SpriteNr = NewNr
                            End If
                        End If
                    End If
                    ' The special layer on a hex numbers its sprites within a landscape type in
                    ' the same way, so it gets the same rewrite.
                    If MapObj(m).HexObj(x, Y).SpecialType = LTnr Then
                        If MapObj(m).HexObj(x, Y).SpecialSprite = OldNr Then
                            If NewNr = -1 Then
                                MapObj(m).HexObj(x, Y).SpecialSprite = 0
                            Else
                                MapObj(m).HexObj(x, Y).SpecialSprite = NewNr
                            End If
                        End If
                    End If
                Next Y
            Next x
        Next m
        ' Location types can overdraw a landscape sprite, so their reference is updated by the
        ' same rule.
        For a = 0 To LocTypeCounter
            If LocTypeObj(a).OverdrawLTNr = LTnr And LocTypeObj(a).OverdrawSpriteNr = OldNr Then
                If NewNr = -1 Then
                    LocTypeObj(a).OverdrawSpriteNr = 0
                Else
                    LocTypeObj(a).OverdrawSpriteNr = NewNr
                End If
            End If
        Next a

    End Sub


    ''' <summary>
    ''' Exact, case-sensitive name match. Returns the lowest matching slot, or -1 when there is no
    ''' match or no libraries (counter -1).
    ''' </summary>
    Function FindLibrary(ByVal libName As String) As Integer
        Dim a As Integer
        ' returns  " in the first slotnr of Libraryobj()
        For a = 0 To LibraryCounter
            If LibraryObj(a).name = libName Then
                Return a
            End If
        Next a
        ' found nothing
        Return -1
    End Function

    ''' <summary>
    ''' Same as FindLibrary, but case-insensitive: both sides go through LCase. libName is ByVal, so
    ''' the caller's string is not changed.
    ''' </summary>
    Function FindLibraryLowCase(ByVal libName As String) As Integer
        Dim a As Integer
        libName = LCase(libName)
        ' returns  " in the first slotnr of Libraryobj()
        For a = 0 To LibraryCounter
            If LCase(LibraryObj(a).name) = libName Then
                Return a
            End If
        Next a
        ' found nothing
        Return -1
    End Function

    ''' <summary>
    ''' Appends an empty library at slot LibraryCounter, where callers find it after this call.
    ''' </summary>
    Overloads Sub AddLibrary()
        LibraryCounter = LibraryCounter + 1
        ReDim Preserve LibraryObj(LibraryCounter)
        LibraryObj(LibraryCounter) = New LibraryClass
    End Sub

    ''' <summary>
    ''' First calls ChangeLibraryNr with -1 while all slots are still in place, which deletes
    ''' everything that belongs to library nr. Then each later library shifts down and references
    ''' are renumbered from a+1 to a.
    ''' </summary>
    Overloads Sub RemoveLibrary(ByVal nr As Integer)
        Dim a As Integer
        ChangeLibraryNr(nr, -1)

        If nr < LibraryCounter Then
            For a = nr To LibraryCounter - 1
                LibraryObj(a) = LibraryObj(a + 1)
                ChangeLibraryNr(a + 1, a)
            Next a
        End If
        LibraryCounter = LibraryCounter - 1
        ' When the last library is removed the counter becomes -1 and the array keeps its old
        ' size. Loops bounded by LibraryCounter then skip it.
        If LibraryCounter <> -1 Then ReDim Preserve LibraryObj(LibraryCounter)
    End Sub


    ''' <summary>
    ''' Rewrites or deletes everything that refers to library slot Oldnr. Most loops go from the top
    ''' down, because the Remove calls shift later entries down, and a top-down loop leaves the
    ''' indices still to be visited unchanged. A For loop reads its start bound once, so units
    ''' appended during a loop are not visited by that loop.
    ''' </summary>
    Sub ChangeLibraryNr(ByVal Oldnr As Integer, ByVal Newnr As Integer)
        Dim h As Integer, i As Integer, j As Integer

        ' historicalOrg
        For h = HistoricalUnitCounter To 0 Step -1
            ' Only on removal: if a unit of the removed library has an officer from another
            ' library, a unit is appended and passed to SwapOfficer with h. The new unit receives
            ' a copy of the officer's library id, so an entry tied to the officer's library
            ' remains after the third pass deletes unit h.
            If HistoricalUnitObj(h).LibId.libSlot = Oldnr Then
                If Newnr = -1 Then
                    If HistoricalUnitObj(h).OffLibId.libSlot > -1 And HistoricalUnitObj(h).OffLibId.libSlot <> Oldnr Then
                        AddHistoricalUnit()
                        DrawMod.TGame.ProcessingObj.SwapOfficer(HistoricalUnitObj(h).TempRegime, h, HistoricalUnitCounter, -1)
                        HistoricalUnitObj(HistoricalUnitCounter).LibId = HistoricalUnitObj(h).OffLibId.Clone
                    End If
                End If
            End If
        Next h

        ' historicalModel
        For h = HistoricalUnitCounter To 0 Step -1
            ' Same rescue for units whose ModelMaster belongs to the removed library, judged by
            ' the master's library rather than the unit's own. It must run before the third pass,
            ' while ModelMaster still indexes the original units.
            If HistoricalUnitObj(h).ModelMaster > -1 Then
                If HistoricalUnitObj(HistoricalUnitObj(h).ModelMaster).LibId.libSlot = Oldnr Then
                    If Newnr = -1 Then
                        If HistoricalUnitObj(h).OffLibId.libSlot > -1 And HistoricalUnitObj(h).OffLibId.libSlot <> Oldnr Then
                            AddHistoricalUnit()
                            DrawMod.TGame.ProcessingObj.SwapOfficer(HistoricalUnitObj(h).TempRegime, h, HistoricalUnitCounter, -1)
                            HistoricalUnitObj(HistoricalUnitCounter).LibId = HistoricalUnitObj(h).OffLibId.Clone
                        End If
                    End If
                End If
            End If
        Next h

        ' Deletes or renumbers the units whose own library id points at Oldnr. This runs after the
        ' two rescue passes have appended their copies.
        For h = HistoricalUnitCounter To 0 Step -1
            If HistoricalUnitObj(h).LibId.libSlot = Oldnr Then
                If Newnr = -1 Then
                    RemoveHistoricalUnit(h)
                Else
                    HistoricalUnitObj(h).LibId.libSlot = Newnr
                End If
            End If
        Next h


        ' On removal, a unit whose officer came from the removed library has its officer swapped
        ' into a temporary appended unit, which is removed at once. The unit itself stays.
        ' Otherwise only the officer's slot is renumbered.
        For h = HistoricalUnitCounter To 0 Step -1
            If HistoricalUnitObj(h).OffLibId.libSlot = Oldnr Then
                If Newnr = -1 Then
                    DrawMod.TGame.Data.AddHistoricalUnit()
                    DrawMod.TGame.ProcessingObj.SwapOfficer(HistoricalUnitObj(h).TempRegime, h, DrawMod.TGame.Data.HistoricalUnitCounter, -1)
                    DrawMod.TGame.Data.RemoveHistoricalUnit(DrawMod.TGame.Data.HistoricalUnitCounter)

                Else
                    HistoricalUnitObj(h).OffLibId.libSlot = Newnr
                End If
            End If
        Next h

        ' libvars on hexes
        For h = 0 To MapObj(0).MapWidth
            For i = 0 To MapObj(0).MapHeight
                ' Runs downward so that removing entry j leaves the lower, unvisited entries where
                ' they are.
                For j = MapObj(0).HexObj(h, i).HexLibVarCounter To 0 Step -1
                    If Newnr = -1 AndAlso LibVarObj(MapObj(0).HexObj(h, i).HexLibVarSlotNr(j)).libId.libSlot = Oldnr Then
                        MapObj(0).HexObj(h, i).RemoveHexLibVar(j)
                    End If
                Next j
            Next i
        Next h

        ' The following tables all follow the same rule: on removal the item is deleted, otherwise
        ' its libSlot is set to Newnr.
        For h = SFTypeCounter To 0 Step -1
            If SFTypeObj(h).LibId.libSlot = Oldnr Then
                If Newnr = -1 Then
                    RemoveSFType(h)
                Else
                    SFTypeObj(h).LibId.libSlot = Newnr
                End If
            End If
        Next h
        For h = PeopleCounter To 0 Step -1
            If PeopleObj(h).LibId.libSlot = Oldnr Then
                If Newnr = -1 Then
                    RemovePeople(h)
                Else
                    PeopleObj(h).LibId.libSlot = Newnr
                End If
            End If
        Next h
        For h = RegimeCounter To 0 Step -1
            If RegimeObj(h).libId.libSlot = Oldnr Then
                If Newnr = -1 Then
                    RemoveRegime(h)
                Else
                    RegimeObj(h).libId.libSlot = Newnr
                End If
            End If
        Next h

        For h = EventCounter To 0 Step -1
            If EventObj(h).LibId.libSlot = Oldnr Then
                If Newnr = -1 Then
                    RemoveEvent(h)
                Else
                    EventObj(h).LibId.libSlot = Newnr
                End If
            End If
        Next h

        For h = StringListCounter To 0 Step -1
            If StringListObj(h).LibId.libSlot = Oldnr Then
                If Newnr = -1 Then
                    RemoveStringList(h)
                Else
                    StringListObj(h).LibId.libSlot = Newnr
                End If
            End If
        Next h

        For h = EventPicCounter To 0 Step -1
            If eventPicLibId(h).libSlot = Oldnr Then
                If Newnr = -1 Then
                    RemoveEventPic(h)
                Else
                    eventPicLibId(h).libSlot = Newnr
                End If
            End If
        Next h
        For h = SmallPicCounter To 0 Step -1
            If SmallLibId(h).libSlot = Oldnr Then
                If Newnr = -1 Then
                    RemoveSmallPic(h)
                Else
                    SmallLibId(h).libSlot = Newnr
                End If
            End If
        Next h
        For h = ReinfCounter To 0 Step -1
            If ReinfLibId(h).libSlot = Oldnr Then
                If Newnr = -1 Then
                    RemoveReinf(h)
                Else
                    ReinfLibId(h).libSlot = Newnr
                End If
            End If
        Next h
        For h = ActionCardCounter To 0 Step -1
            If ActionCardObj(h).LibId.libSlot = Oldnr Then
                If Newnr = -1 Then
                    RemoveActionCard(h, False)
                Else
                    ActionCardObj(h).LibId.libSlot = Newnr
                End If
            End If
        Next h
        ' Only units with PreDef above -1 carry a library link that is checked here. Other units
        ' are left alone.
        For h = UnitCounter To 0 Step -1
            If UnitObj(h).PreDef > -1 Then
                If UnitObj(h).LibId.libSlot = Oldnr Then
                    If Newnr = -1 Then
                        RemoveUnit(h, Nothing, False)
                    Else
                        UnitObj(h).LibId.libSlot = Newnr
                    End If
                End If
            End If
        Next h
        ' Library variables come last. Each RemoveLibVar also runs ChangeLibVarNr, which shifts
        ' hex references on map 0 down to the new slots.
        For h = LibVarCounter To 0 Step -1
            If LibVarObj(h).libId.libSlot = Oldnr Then
                If Newnr = -1 Then
                    RemoveLibVar(h)
                Else
                    LibVarObj(h).libId.libSlot = Newnr
                End If
            End If
        Next h
    End Sub

    ''' <summary>
    ''' Case-insensitive match on both the library name and tlv's name. Every library variable's
    ''' libSlot must be a valid library index, because it is used directly to index LibraryObj.
    ''' </summary>
    Function FindLibVar(ByRef tlv As LibVarClass, ByVal libName As String) As Integer
        Dim a As Integer
        libName = LCase(libName)
        ' returns  " in the first slotnr of LibVarObj()
        For a = 0 To LibVarCounter
            If LCase(LibraryObj(LibVarObj(a).libId.libSlot).name) = libName AndAlso LCase(LibVarObj(a).name) = LCase(tlv.name) Then
                Return a
            End If
        Next a
        ' found nothing
        Return -1
    End Function
    ''' <summary>
    ''' libvarname is ByRef, so the caller's variable comes back lowercased. An empty libName
    ''' matches any library, giving the first variable with that name across all libraries.
    ''' </summary>
    Function FindLibVar(ByRef libvarname As String, ByVal libName As String) As Integer
        Dim a As Integer
        libvarname = LCase(libvarname)
        libName = LCase(libName)

        ' returns  " in the first slotnr of LibVarObj()
        For a = 0 To LibVarCounter
            If LCase(LibraryObj(LibVarObj(a).libId.libSlot).name) = libName Or libName = "" Then
                If LCase(LibVarObj(a).name) = libvarname Then
                    Return a
                End If
            End If
        Next a
        ' found nothing
        Return -1
    End Function


    ''' <summary>
    ''' Appends a new variable bound to library libSlot at slot LibVarCounter.
    ''' </summary>
    Overloads Sub AddLibVar(ByVal libSlot As Integer)
        LibVarCounter = LibVarCounter + 1
        ReDim Preserve LibVarObj(LibVarCounter)
        LibVarObj(LibVarCounter) = New LibVarClass(libSlot)
    End Sub

    ''' <summary>
    ''' Removes the variable's hex references first, then shifts later variables down and moves
    ''' their hex references from a+1 to a.
    ''' </summary>
    Overloads Sub RemoveLibVar(ByVal nr As Integer)
        Dim a As Integer
        ChangeLibVarNr(nr, -1)

        If nr < LibVarCounter Then
            For a = nr To LibVarCounter - 1
                LibVarObj(a) = LibVarObj(a + 1)
                ChangeLibVarNr(a + 1, a)
            Next a
        End If
        LibVarCounter = LibVarCounter - 1
        If LibVarCounter <> -1 Then ReDim Preserve LibVarObj(LibVarCounter)
    End Sub

    ''' <summary>
    ''' Hexes on map 0 list library-variable slots in HexLibVarSlotNr. Removal deletes the matching
    ''' entry, any other call rewrites it to Newnr. The list is walked downward so removals do not
    ''' move entries still to be checked.
    ''' </summary>
    Sub ChangeLibVarNr(ByVal Oldnr As Integer, ByVal Newnr As Integer)
        Dim h As Integer, i As Integer, j As Integer

        ' libvars on hexes
        For h = 0 To MapObj(0).MapWidth
            For i = 0 To MapObj(0).MapHeight
                For j = MapObj(0).HexObj(h, i).HexLibVarCounter To 0 Step -1
                    If MapObj(0).HexObj(h, i).HexLibVarSlotNr(j) = Oldnr Then
                        If Newnr = -1 Then
                            MapObj(0).HexObj(h, i).RemoveHexLibVar(j)
                        Else
                            MapObj(0).HexObj(h, i).HexLibVarSlotNr(j) = Newnr
                        End If
                    End If
                Next j
            Next i
        Next h


    End Sub


    ''' <summary>
    ''' The new road type loads its sprites right away, so it can be drawn as soon as it exists.
    ''' </summary>
    Overloads Sub AddRoadType()
        RoadTypeCounter = RoadTypeCounter + 1
        ReDim Preserve RoadTypeObj(RoadTypeCounter)
        RoadTypeObj(RoadTypeCounter) = New RoadTypeClass(0)
        RoadTypeObj(RoadTypeCounter).LoadSprites()
    End Sub

    ''' <summary>
    ''' Kill runs before the references are cleared, while slot nr still holds the type being
    ''' removed. The rest follows the usual remove, shift and renumber pattern.
    ''' </summary>
    Overloads Sub RemoveRoadType(ByVal nr As Integer)
        Dim a As Integer
        RoadTypeObj(nr).Kill()
        ChangeRoadNr(nr, -1)

        If nr < RoadTypeCounter Then
            For a = nr To RoadTypeCounter - 1
                RoadTypeObj(a) = RoadTypeObj(a + 1)
                ChangeRoadNr(a + 1, a)
            Next a
        End If
        RoadTypeCounter = RoadTypeCounter - 1
        If RoadTypeCounter <> -1 Then ReDim Preserve RoadTypeObj(RoadTypeCounter)
    End Sub


    ''' <summary>
    ''' Updates road-type references in string lists, library variables and hex edges.
    ''' </summary>
    Sub ChangeRoadNr(ByVal Oldnr As Integer, ByVal Newnr As Integer)
        Dim x As Integer, Y As Integer, h As Integer, i As Integer, a As Integer
        'stringlist
        For h = 0 To StringListCounter
            For x = 0 To StringListObj(h).Width
                For Y = 0 To StringListObj(h).Length
                    ' String-list columns typed RoadId hold ids as text. Each non-empty cell is
                    ' parsed with Val, swapped if it matches and written back. Example: "3" with
                    ' Oldnr 3 and Newnr 2 becomes "2". On removal it becomes "-1". Cells are
                    ' rewritten even when they do not match, so "3.0" is stored as "3".
                    If StringListObj(h).ColValueType(x) = NewEnums.LibVarValueType.RoadId Then
                        If StringListObj(h).Data(Y, x).Length > 0 Then
                            a = Val(StringListObj(h).Data(Y, x))
                            If a = Oldnr Then a = Newnr
                            StringListObj(h).Data(Y, x) = a.ToString
                        End If
                    End If
                Next Y
            Next x
        Next h
        ' Variables that are instances of road Oldnr are deleted on removal, otherwise they move
        ' to the new id. The loop runs downward because RemoveLibVar shifts later slots.
        For h = LibVarCounter To 0 Step -1
            If LibVarObj(h).type = NewEnums.LibVarType.Road And LibVarObj(h).instanceId.id = Oldnr Then
                If Newnr = -1 Then
                    RemoveLibVar(h)
                Else
                    LibVarObj(h).instanceId.id = Newnr
                End If
            End If
        Next h
        ' Variables whose value is a road id are updated as well. Only those with an instance id
        ' of 0 or more are checked.
        For h = LibVarCounter To 0 Step -1
            If LibVarObj(h).instanceId.id > -1 And LibVarObj(h).valueType = NewEnums.LibVarValueType.RoadId And LibVarObj(h).value = Oldnr Then
                If Newnr = -1 Then
                    RemoveLibVar(h)
                Else
                    LibVarObj(h).value = Newnr
                End If
            End If
        Next h
        ' Each hex keeps one road type per direction, six entries from 0 to 5. Newnr is written as
        ' is, so on removal those directions hold -1.
        For h = 0 To MapCounter
            For x = 0 To MapObj(h).MapWidth
                For Y = 0 To MapObj(h).MapHeight
                    For i = 0 To 5
                        If MapObj(h).HexObj(x, Y).RoadType(i) = Oldnr Then
                            MapObj(h).HexObj(x, Y).RoadType(i) = Newnr
                        End If
                    Next i
                Next Y
            Next x
        Next h
    End Sub

    ''' <summary>
    ''' Like AddRoadType: the new river type loads its sprites immediately.
    ''' </summary>
    Overloads Sub AddRiverType()
        RiverTypeCounter = RiverTypeCounter + 1
        ReDim Preserve RiverTypeObj(RiverTypeCounter)
        RiverTypeObj(RiverTypeCounter) = New RiverTypeClass(0)
        RiverTypeObj(RiverTypeCounter).LoadSprites()
    End Sub

    ''' <summary>
    ''' Kill runs while slot nr still holds the river type being removed. After that the usual shift
    ''' and renumber follows.
    ''' </summary>
    Overloads Sub RemoveRiverType(ByVal nr As Integer)
        Dim a As Integer
        RiverTypeObj(nr).Kill()
        ChangeRiverNr(nr, -1)

        If nr < RiverTypeCounter Then
            For a = nr To RiverTypeCounter - 1
                RiverTypeObj(a) = RiverTypeObj(a + 1)
                ChangeRiverNr(a + 1, a)
            Next a
        End If
        RiverTypeCounter = RiverTypeCounter - 1
        If RiverTypeCounter <> -1 Then ReDim Preserve RiverTypeObj(RiverTypeCounter)
    End Sub

    ''' <summary>
    ''' Mirrors ChangeRoadNr for rivers: RiverId string-list columns, River instance variables,
    ''' RiverId-valued variables and the six river directions of each hex.
    ''' </summary>
    Sub ChangeRiverNr(ByVal Oldnr As Integer, ByVal Newnr As Integer)
        Dim x As Integer, Y As Integer, h As Integer, i As Integer, a As Integer
        'stringlist
        For h = 0 To StringListCounter
            For x = 0 To StringListObj(h).Width
                For Y = 0 To StringListObj(h).Length
                    If StringListObj(h).ColValueType(x) = NewEnums.LibVarValueType.RiverId Then
                        ' Same text round-trip as for roads. Example: "4" with Oldnr 4 and Newnr 3
                        ' becomes "3", and non-empty cells are always rewritten through Val.
                        If StringListObj(h).Data(Y, x).Length > 0 Then
                            a = Val(StringListObj(h).Data(Y, x))
                            If a = Oldnr Then a = Newnr
                            StringListObj(h).Data(Y, x) = a.ToString
                        End If
                    End If
                Next Y
            Next x
        Next h

        ' Walks downward because RemoveLibVar shifts the variables above h.
        For h = LibVarCounter To 0 Step -1
            If LibVarObj(h).type = NewEnums.LibVarType.River And LibVarObj(h).instanceId.id = Oldnr Then
                If Newnr = -1 Then
                    RemoveLibVar(h)
                Else
                    LibVarObj(h).instanceId.id = Newnr
                End If
            End If
        Next h

        For h = LibVarCounter To 0 Step -1
            If LibVarObj(h).instanceId.id > -1 And LibVarObj(h).valueType = NewEnums.LibVarValueType.RiverId And LibVarObj(h).value = Oldnr Then
                If Newnr = -1 Then
                    RemoveLibVar(h)
                Else
                    LibVarObj(h).value = Newnr
                End If
            End If
        Next h
        ' On removal, hex directions that held river Oldnr hold -1.
        For h = 0 To MapCounter
            For x = 0 To MapObj(h).MapWidth
                For Y = 0 To MapObj(h).MapHeight
                    For i = 0 To 5
                        If MapObj(h).HexObj(x, Y).RiverType(i) = Oldnr Then
                            MapObj(h).HexObj(x, Y).RiverType(i) = Newnr
                        End If
                    Next i
                Next Y
            Next x
        Next h
    End Sub

    ''' <summary>
    ''' AreaIDCounter only ever goes up, so each area gets an ID that is never reused, whatever slot
    ''' it sits in.
    ''' </summary>
    Overloads Sub AddArea()
        AreaCounter = AreaCounter + 1
        ReDim Preserve AreaObj(AreaCounter)
        AreaObj(AreaCounter) = New AreaClass
        AreaIDCounter = AreaIDCounter + 1
        AreaObj(AreaCounter).ID = AreaIDCounter
    End Sub

    ''' <summary>
    ''' Only shifts and shrinks. The ID given by AddArea moves with each object, so it stays stable
    ''' while the object's slot changes.
    ''' </summary>
    Overloads Sub RemoveArea(ByVal nr As Integer)
        Dim a As Integer
        If nr < AreaCounter Then
            For a = nr To AreaCounter - 1
                AreaObj(a) = AreaObj(a + 1)
            Next a
        End If
        AreaCounter = AreaCounter - 1
        If AreaCounter <> -1 Then ReDim Preserve AreaObj(AreaCounter)
    End Sub


    ''' <summary>
    ''' Returns the first unit that comes from the library named libName and whose library id equals
    ''' his.ID. Units with libSlot -1 are skipped before LibraryObj is indexed.
    ''' </summary>
    Function FindHistorical(ByRef his As HistoricalUnitClass, ByVal libName As String) As Integer
        Dim a As Integer
        For a = 0 To HistoricalUnitCounter
            If HistoricalUnitObj(a).LibId.libSlot > -1 Then
                If LibraryObj(HistoricalUnitObj(a).LibId.libSlot).name = libName Then
                    If HistoricalUnitObj(a).LibId.id = his.ID Then
                        Return a
                    End If
                End If
            End If
        Next a
        Return -1
    End Function
    ''' <summary>
    ''' Like FindHistorical, but compares against his.LibId.id, the id that his carries from its own
    ''' library.
    ''' </summary>
    Function FindHistoricalFromSameLib(ByRef his As HistoricalUnitClass, ByVal libName As String) As Integer
        Dim a As Integer
        For a = 0 To HistoricalUnitCounter
            If HistoricalUnitObj(a).LibId.libSlot > -1 Then
                If LibraryObj(HistoricalUnitObj(a).LibId.libSlot).name = libName Then
                    If HistoricalUnitObj(a).LibId.id = his.LibId.id Then
                        Return a
                    End If
                End If
            End If
        Next a
        Return -1
    End Function


    ''' <summary>
    ''' Searches officer links: returns the first unit whose officer comes from library libName with
    ''' an id equal to his.ID.
    ''' </summary>
    Function FindOffHistorical(ByRef his As HistoricalUnitClass, ByVal libName As String) As Integer
        Dim a As Integer
        For a = 0 To HistoricalUnitCounter
            If HistoricalUnitObj(a).OffLibId.libSlot > -1 Then
                If LibraryObj(HistoricalUnitObj(a).OffLibId.libSlot).name = libName Then
                    If HistoricalUnitObj(a).OffLibId.id = his.ID Then
                        Return a
                    End If
                End If
            End If
        Next a
        Return -1
    End Function
    ''' <summary>
    ''' Returns the first unit from library libName whose own library id equals the id of his
    ''' officer, his.OffLibId.id.
    ''' </summary>
    Function FindOffHistoricalBySameLib(ByRef his As HistoricalUnitClass, ByVal libName As String) As Integer
        Dim a As Integer
        For a = 0 To HistoricalUnitCounter
            If HistoricalUnitObj(a).LibId.libSlot > -1 Then
                If LibraryObj(HistoricalUnitObj(a).LibId.libSlot).name = libName Then
                    If HistoricalUnitObj(a).LibId.id = his.OffLibId.id Then
                        Return a
                    End If
                End If
            End If
        Next a
        Return -1
    End Function


    ''' <summary>
    ''' The new ID is one more than the larger of HistoricalIDCounter and every ID present. Example:
    ''' counter 5 with existing IDs 2 and 9 gives a counter of 9 and a new ID of 10.
    ''' </summary>
    Overloads Sub AddHistoricalUnit()
        Dim a As Integer
        HistoricalUnitCounter = HistoricalUnitCounter + 1
        ReDim Preserve HistoricalUnitObj(HistoricalUnitCounter)
        HistoricalUnitObj(HistoricalUnitCounter) = New HistoricalUnitClass
        For a = 0 To HistoricalUnitCounter
            If HistoricalUnitObj(a).ID >= HistoricalIDCounter Then
                HistoricalIDCounter = HistoricalUnitObj(a).ID
            End If
        Next a
        HistoricalIDCounter = HistoricalIDCounter + 1
        HistoricalUnitObj(HistoricalUnitCounter).ID = HistoricalIDCounter
    End Sub

    ''' <summary>
    ''' The reference updates, the shift and the resize all run between ThreadBlock and
    ''' ThreadRelease. Any code that also uses ThreadBlock therefore sees the array and its counter
    ''' change together.
    ''' </summary>
    Overloads Sub RemoveHistoricalUnit(ByVal nr As Integer)
        ThreadBlock()
        Dim a As Integer
        ChangeHistoricalUnitNr(nr, -1, False) 'unit property is set to no longer exist
        If nr < HistoricalUnitCounter Then
            For a = nr To HistoricalUnitCounter - 1
                HistoricalUnitObj(a) = HistoricalUnitObj(a + 1)
                ChangeHistoricalUnitNr(a + 1, a, False)
            Next a
        End If
        HistoricalUnitCounter = HistoricalUnitCounter - 1
        If HistoricalUnitCounter <> -1 Then ReDim Preserve HistoricalUnitObj(HistoricalUnitCounter)
        ThreadRelease()


    End Sub


End Class
