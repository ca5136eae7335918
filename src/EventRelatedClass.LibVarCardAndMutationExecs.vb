' Executes event commands against game.Data and game.EditObj: find-or-create writes of library
' variables (general, per historical unit and per hex), running a library event as a function with
' its temporary variables saved and restored, edits of action cards, a landscape sprite swap,
' clearing item type PeopleGroup flags, and several ways of converting SF entries from one type to
' another across the event map. The SF methods share one pattern: gather matching SF ids per unit,
' call RemoveTroops and optionally AddTroops3 with the copied stats, take units left empty off the
' map, and report a count in TempVar(999). The hex method depends on EditObj.AreaX and AreaY, and
' the SF methods on EditObj.EventMap, having been set before the call.
Partial Public Class EventRelatedClass


    ''' <summary>
    ''' Finds the first General libvar whose library name matches libname after trimming and
    ''' lowercasing and whose own name matches libvarname, then writes libValue into it: as text for
    ''' Text-typed variables, otherwise through CInt, which throws for non-numeric text such as
    ''' "abc". When nothing matches, a new Text-typed General variable is appended to the named
    ''' library, so a first write always stores text even if the value looks numeric.
    ''' </summary>
    Public Sub ExecSetLibvar(ByVal libname As String, ByVal libvarname As String, ByVal libValue As String, ByVal val4 As Integer, ByVal datastring As String)
        Dim i, c As Integer
        c = game.Data.LibVarCounter
        For i = 0 To c
            ' Entries with libSlot -1 are skipped before the library name lookup, so LibraryObj is
            ' never indexed with -1 in this test.
            If game.Data.LibVarObj(i).libId.libSlot > -1 And game.Data.LibVarObj(i).type = NewEnums.LibVarType.General Then
                If Trim(LCase(game.Data.LibraryObj(game.Data.LibVarObj(i).libId.libSlot).name)) = Trim(LCase(libname)) Then
                    ' From Product 5 on the variable name match ignores case; for earlier products
                    ' it must match exactly, so "Score" and "score" are separate variables there.
                    If game.Data.Product >= 5 Then
                        'something changed insidet the libvar system I think
                        If LCase(game.Data.LibVarObj(i).name) = LCase(libvarname) Then
                            If game.Data.LibVarObj(i).valueType = NewEnums.LibVarValueType.Text Then
                                game.Data.LibVarObj(i).valueText = libValue
                            Else
                                game.Data.LibVarObj(i).value = CInt(libValue)
                            End If
                            ' Only the first match is written; later entries with the same library
                            ' and name keep their old values.
                            Exit Sub
                        End If
                    Else
                        If game.Data.LibVarObj(i).name = libvarname Then
                            If game.Data.LibVarObj(i).valueType = NewEnums.LibVarValueType.Text Then
                                game.Data.LibVarObj(i).valueText = libValue
                            Else
                                game.Data.LibVarObj(i).value = CInt(libValue)
                            End If
                            Exit Sub
                        End If
                    End If
                End If
            End If
        Next
        ' FindLibrary's result becomes the new variable's libSlot. The new entry is read back at
        ' index LibVarCounter, so AddLibVar must leave the counter pointing at the entry it added.
        c = game.Data.FindLibrary(libname)
        game.Data.AddLibVar(c)
        i = game.Data.LibVarCounter
        game.Data.LibVarObj(i).valueType = NewEnums.LibVarValueType.Text
        game.Data.LibVarObj(i).valueText = libValue
        game.Data.LibVarObj(i).name = libvarname
        game.Data.LibVarObj(i).type = NewEnums.LibVarType.General
        ' Both parts of instanceId are set to -1, so the new variable is tied to no historical
        ' unit.
        game.Data.LibVarObj(i).instanceId.libSlot = -1
        game.Data.LibVarObj(i).instanceId.id = -1
        game.Data.LibVarObj(i).libId.libSlot = c
        game.Data.LibVarObj(i).libId.id = -1
    End Sub

    ''' <summary>
    ''' Same find-or-create flow as ExecSetLibvar, but the variable must belong to the historical
    ''' unit in slot hisSlot: its type must be HistoricalUnit or HistoricalUnitModel and its
    ''' instanceId must point at that unit. The variable name comparison here is always
    ''' case-sensitive, whatever the Product; only the library name ignores case and surrounding
    ''' spaces.
    ''' </summary>
    Public Sub ExecSetHisLibVar(ByVal libname As String, ByVal hisSlot As Integer, ByVal libvarname As String, ByVal libValue As String, ByVal datastring As String)
        'iterates through all libvars
        Dim i, c As Integer
        Dim locHisSlot As Integer
        locHisSlot = hisSlot
        c = game.Data.LibVarCounter
        For i = 0 To c
            If game.Data.LibVarObj(i).libId.libSlot > -1 Then
                If game.Data.LibVarObj(i).name = libvarname Then
                    If game.Data.LibVarObj(i).type = NewEnums.LibVarType.HistoricalUnit Or game.Data.LibVarObj(i).type = NewEnums.LibVarType.HistoricalUnitModel Then
                        ' A unit that came from a library is matched by its library id; a unit
                        ' whose LibId.id is -1 is matched by its slot number instead. Example: the
                        ' unit in slot 7 with LibId (-1, -1) matches a variable whose instanceId
                        ' is (-1, 7).
                        If game.Data.LibVarObj(i).instanceId.id = game.Data.HistoricalUnitObj(locHisSlot).LibId.id Or (game.Data.HistoricalUnitObj(locHisSlot).LibId.id = -1 And game.Data.LibVarObj(i).instanceId.id = locHisSlot) Then
                            If game.Data.LibVarObj(i).instanceId.libSlot = game.Data.HistoricalUnitObj(locHisSlot).LibId.libSlot Then
                                If Trim(LCase(game.Data.LibraryObj(game.Data.LibVarObj(i).libId.libSlot).name)) = Trim(LCase(libname)) Then
                                    If game.Data.LibVarObj(i).valueType = NewEnums.LibVarValueType.Text Then
                                        game.Data.LibVarObj(i).valueText = libValue
                                    Else
                                        game.Data.LibVarObj(i).value = CInt(libValue)
                                    End If
                                    Exit Sub
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next
        c = game.Data.FindLibrary(libname)
        game.Data.AddLibVar(c)
        i = game.Data.LibVarCounter
        game.Data.LibVarObj(i).valueType = NewEnums.LibVarValueType.Text
        game.Data.LibVarObj(i).valueText = libValue
        game.Data.LibVarObj(i).name = libvarname
        ' New variables are always created as HistoricalUnit with a Text value, never as
        ' HistoricalUnitModel.
        game.Data.LibVarObj(i).type = NewEnums.LibVarType.HistoricalUnit
        game.Data.LibVarObj(i).instanceId.libSlot = game.Data.HistoricalUnitObj(locHisSlot).LibId.libSlot
        ' Keys a unit without a library slot by its slot number and any other unit by its library
        ' id, following the two branches of the lookup above.
        If game.Data.HistoricalUnitObj(locHisSlot).LibId.libSlot = -1 Then
            game.Data.LibVarObj(i).instanceId.id = locHisSlot
        Else
            game.Data.LibVarObj(i).instanceId.id = game.Data.HistoricalUnitObj(locHisSlot).LibId.id
        End If
        game.Data.LibVarObj(i).libId.libSlot = c
        game.Data.LibVarObj(i).libId.id = -1
    End Sub

    ''' <summary>
    ''' Sets a Hex-type libvar for the hex at EditObj.AreaX, AreaY on map 0. The LibVarObj entry
    ''' only defines the variable; the value for a hex lives in that hex's
    ''' HexLibVarSlotNr/HexLibVarValue pairs, where the slot number is the LibVarObj index. If the
    ''' definition is missing it is created first, and the hex value is then set the same way.
    ''' </summary>
    Public Sub ExecSetHexLibvar(ByVal libname As String, ByVal libvarname As String, ByVal libValue As Integer, ByVal val4 As Integer, ByVal datastring As String)
        'val4 added, but not sure yet what value can be given
        Dim i, c, libId As Integer
        Dim updated As Boolean
        c = game.Data.LibVarCounter
        For i = 0 To c
            If game.Data.LibVarObj(i).libId.libSlot > -1 And game.Data.LibVarObj(i).type = NewEnums.LibVarType.Hex Then
                If Trim(LCase(game.Data.LibraryObj(game.Data.LibVarObj(i).libId.libSlot).name)) = Trim(LCase(libname)) Then
                    ' The variable name must match exactly here, while the library name ignores
                    ' case and surrounding spaces.
                    If game.Data.LibVarObj(i).name = libvarname Then
                        'we can change its value
                        updated = False
                        ' Every pair in the hex that points at this definition is overwritten; the
                        ' loop does not stop at the first, so duplicates all receive libValue.
                        For j = 0 To game.Data.MapObj(0).HexObj(game.EditObj.AreaX, game.EditObj.AreaY).HexLibVarCounter
                            If game.Data.MapObj(0).HexObj(game.EditObj.AreaX, game.EditObj.AreaY).HexLibVarSlotNr(j) = i Then
                                game.Data.MapObj(0).HexObj(game.EditObj.AreaX, game.EditObj.AreaY).HexLibVarValue(j) = CInt(libValue)
                                updated = True
                            End If
                        Next
                        ' A new pair is appended only when the hex had none for this definition.
                        If updated = False Then
                            'we add it
                            game.Data.MapObj(0).HexObj(game.EditObj.AreaX, game.EditObj.AreaY).AddHexLibVar(i, CInt(libValue))
                        End If
                        Exit Sub
                    End If
                End If
            End If
        Next
        'not found, so we create it
        libId = game.Data.FindLibrary(libname)
        game.Data.AddLibVar(libId)
        c = game.Data.LibVarCounter
        ' The definition itself gets value -1 and valueType Text; the actual value for this hex
        ' goes into the hex pair below.
        game.Data.LibVarObj(c).valueType = NewEnums.LibVarValueType.Text
        game.Data.LibVarObj(c).value = -1
        game.Data.LibVarObj(c).name = libvarname
        game.Data.LibVarObj(c).type = NewEnums.LibVarType.Hex
        game.Data.LibVarObj(c).instanceId.libSlot = -1
        game.Data.LibVarObj(c).instanceId.id = -1
        game.Data.LibVarObj(c).libId.libSlot = libId
        game.Data.LibVarObj(c).libId.id = -1
        updated = False
        ' Same update-or-add step as above, now keyed by the new definition's index c.
        For j = 0 To game.Data.MapObj(0).HexObj(game.EditObj.AreaX, game.EditObj.AreaY).HexLibVarCounter
            If game.Data.MapObj(0).HexObj(game.EditObj.AreaX, game.EditObj.AreaY).HexLibVarSlotNr(j) = c Then
                game.Data.MapObj(0).HexObj(game.EditObj.AreaX, game.EditObj.AreaY).HexLibVarValue(j) = CInt(libValue)
                updated = True
            End If
        Next
        If updated = False Then
            'we add it
            game.Data.MapObj(0).HexObj(game.EditObj.AreaX, game.EditObj.AreaY).AddHexLibVar(c, CInt(libValue))
        End If
    End Sub

    ''' <summary>
    ''' Runs the event named eventname from library libname as a function. All 1000 TempVar and
    ''' RealTempString slots are saved before the call; afterwards slots 0 to 899 and the message
    ''' and event-map fields of EditObj are put back, so the caller sees them unchanged, while slots
    ''' 900 to 999 keep whatever the event left there and act as its return values.
    ''' </summary>
    Public Sub ExecCallFunctionByLibrary(ByVal libname As String, ByVal eventname As String, ByVal val3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim preMessageHideFromStart As Boolean
        Dim preMessageHideFromTab As Boolean
        Dim i, resetI, c As Integer
        Dim prereserveNote, prereserveNote2 As String
        Dim preMessageStyle, preTempHisUnit, preEventMap As Integer
        Dim prereserveTempVar(999) As Integer
        Dim prereserveTempString(999) As String
        For i = 0 To 999
            prereserveTempVar(i) = game.Data.TempVar(i)
            prereserveTempString(i) = game.Data.RealTempString(i)
            ' Slots 900 and above are also copied into functiontemp and functiontemps before the
            ' event runs.
            If i >= 900 Then
                functiontemp(i) = prereserveTempVar(i)
                functiontemps(i) = prereserveTempString(i)
            End If
        Next
        Dim xc, yc, xcr, ycr As Integer
        xc = -1
        yc = -1
        xcr = -1
        ycr = -1
        ' TempVar 0, 1, 4 and 5 are handed to the event as coordinates; any negative value is
        ' passed as -1.
        If game.Data.TempVar(0) > -1 Then xc = game.Data.TempVar(0)
        If game.Data.TempVar(1) > -1 Then yc = game.Data.TempVar(1)
        If game.Data.TempVar(4) > -1 Then xcr = game.Data.TempVar(4)
        If game.Data.TempVar(5) > -1 Then ycr = game.Data.TempVar(5)
        preMessageStyle = game.EditObj.MessageStyle
        preTempHisUnit = game.EditObj.TempHisUnit
        preEventMap = game.EditObj.EventMap
        prereserveNote = game.EditObj.MessageNote
        prereserveNote2 = game.EditObj.MessageNote2
        preMessageHideFromStart = game.EditObj.MessageHideFromStart
        preMessageHideFromTab = game.EditObj.MessageHideFromTab
        resetI = -1
        ' Takes the first event whose library name and event name both match after trimming and
        ' lowercasing; events with libSlot -1 are skipped.
        For i = 0 To game.Data.EventCounter
            If game.Data.EventObj(i).LibId.libSlot > -1 Then
                If Trim(LCase(game.Data.LibraryObj(game.Data.EventObj(i).LibId.libSlot).name)) = Trim(LCase(libname)) Then
                    If Trim(LCase(game.Data.EventObj(i).Name)) = Trim(LCase(eventname)) Then
                        resetI = i
                        Exit For
                    End If
                End If
            End If
        Next
        ' On failure a second scan ignores the library, only to tell the user whether the name
        ' exists at all, for example under another library or under none. Nothing needs restoring
        ' on this path because nothing was changed.
        If resetI = -1 Then
            MsgBox("Could not find function '" + eventname + "'") 'ship
            Dim rc As Boolean = False
            For c = 0 To game.Data.EventCounter
                If Trim(LCase(game.Data.EventObj(c).Name)) = Trim(LCase(eventname)) Then
                    rc = True
                    Exit For
                End If
            Next
            If rc = True Then
                MsgBox("Eventname was found though. So probably misspelled library name or event is not assigned to library.") 'ship
            Else
                MsgBox("Eventname/functionname called was not found. Check your code") 'ship
            End If
        Else
            ' functioncall is raised for the call only when RuleVar 966 is above 0, while
            ' profileFunctionCall is raised for every call; both are lowered again once
            ' DoCheckSpecificEvent returns.
            If game.Data.RuleVar(966) > 0 Then
                functioncall = True
            End If
            profileFunctionCall = True
            DoCheckSpecificEvent(resetI, xc, yc, xcr, ycr, 0, 0, 0, 0, False)
            profileFunctionCall = False
            If game.Data.RuleVar(966) > 0 Then
                functioncall = False
            End If
            ' Restoring these fields after the call keeps the caller's message style, notes, hide
            ' flags, historical unit and event map, whatever the called event set them to.
            game.EditObj.MessageStyle = preMessageStyle
            game.EditObj.TempHisUnit = preTempHisUnit
            game.EditObj.EventMap = preEventMap
            game.EditObj.MessageNote = prereserveNote
            game.EditObj.MessageNote2 = prereserveNote2
            game.EditObj.MessageHideFromStart = preMessageHideFromStart
            game.EditObj.MessageHideFromTab = preMessageHideFromTab
            'first 900 vars should reset, last 100 not, to give function a return value
            For i = 0 To 899
                game.Data.TempVar(i) = prereserveTempVar(i)
                game.Data.RealTempString(i) = prereserveTempString(i)
            Next
        End If
    End Sub

    ''' <summary>
    ''' cardnr is used directly as the ActionCardObj index; the title becomes datastring as given.
    ''' </summary>
    Public Sub ExecChangeActionCardName(ByVal cardnr As Integer, ByVal val2 As Integer, ByVal val3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        With game.Data.ActionCardObj(cardnr)
            .Title = datastring
        End With
    End Sub

    ''' <summary>
    ''' Title and text are always replaced. The mouse-over text changes only for Product 6 and only
    ''' when datastring has more than two characters, so a shorter or empty datastring leaves the
    ''' existing mouse-over in place.
    ''' </summary>
    Public Sub ExecActionCardText(ByVal cardnr As Integer, ByVal tit As String, ByVal txt As String, ByVal val4 As Integer, ByVal datastring As String)
        With game.Data.ActionCardObj(cardnr)
            .Title = tit
            .Text = txt
            If (game.Data.Product = 6) Then
                If datastring.Length > 2 Then
                    .MouseOver = datastring
                End If
            End If
        End With
    End Sub

    Public Sub ExecActionCardCategory(ByVal cardnr As Integer, ByVal catnr As Integer, ByVal dat3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        With game.Data.ActionCardObj(cardnr)
            .Category = catnr
        End With
    End Sub

    ''' <summary>
    ''' Applies up to three changes in a fixed order: an absolute cost when newcost is 0 or more,
    ''' then a percentage of the resulting cost, then a flat modcost, clamping at 0 after each
    ''' change. Example: cost 10, newcost -1, modcostpercentual 50, modcost -20 gives 10 + 5 = 15,
    ''' then 15 - 20 = -5, clamped to 0.
    ''' </summary>
    Public Sub ExecChangeActionCardCost(ByVal cardnr As Integer, ByVal newcost As Integer, ByVal modcost As Integer, ByVal modcostpercentual As Integer, ByVal datastring As String)
        Dim num As Integer
        With game.Data
            If newcost > -1 Then
                .ActionCardObj(cardnr).PPCost = newcost
            End If
            If modcostpercentual <> 0 Then
                ' CInt rounds half to even, so 25 at 10% gives 2.5, which becomes 2. A non-zero
                ' percentage always moves the cost by at least 1 in its direction: cost 3 at +10%
                ' gives 0.3, rounded to 0 and forced to 1, so the cost becomes 4; cost 0 at +10%
                ' becomes 1.
                num = CInt(.ActionCardObj(cardnr).PPCost * (modcostpercentual / 100.0#))
                If num = 0 And modcostpercentual > 0 Then
                    num = 1
                End If
                If num = 0 And modcostpercentual < 0 Then
                    num = -1
                End If
                .ActionCardObj(cardnr).PPCost = .ActionCardObj(cardnr).PPCost + num
                If .ActionCardObj(cardnr).PPCost < 0 Then
                    .ActionCardObj(cardnr).PPCost = 0
                End If
            End If
            If modcost <> 0 Then
                .ActionCardObj(cardnr).PPCost = .ActionCardObj(cardnr).PPCost + modcost
                If .ActionCardObj(cardnr).PPCost < 0 Then
                    .ActionCardObj(cardnr).PPCost = 0
                End If
            End If
        End With
    End Sub

    ''' <summary>
    ''' The file must exist in the graphics folder under AppPath; only then is the relative name in
    ''' datastring passed to the landscape type. Otherwise the user is shown the bad name and
    ''' nothing changes.
    ''' </summary>
    Public Sub ExecReplaceLandscapeSprite(ByVal ltnr As Integer, ByVal val2 As Integer, ByVal val3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        If IO.File.Exists(game.AppPath & "graphics/" & datastring) Then
            game.Data.LandscapeTypeObj(ltnr).ReplacePreHexPicSprite(datastring)
        Else
            MsgBox("Faulty file name in event: " + datastring)
        End If
    End Sub

    ''' <summary>
    ''' Clears all 100 PeopleGroup flags of every item type whose ItemGroup equals the itemtype
    ''' argument, so the argument is compared with the group, not with an item type index.
    ''' </summary>
    Public Sub ExecDisableItemType(ByVal itemtype As Integer, ByVal val2 As Integer, ByVal val3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim j As Integer

        With game.Data
            For i = 0 To .ItemTypeCounter
                If .ItemTypeObj(i).ItemGroup = itemtype Then
                    For j = 0 To 99
                        .ItemTypeObj(i).PeopleGroup(j) = False
                    Next
                End If
            Next
        End With

    End Sub

    ''' <summary>
    ''' Converts every SF of type from, in units on hexes of EditObj.EventMap whose AreaCode in slot
    ''' areaslot equals areacode, into type too, keeping people, xp, rdn, ap, morale, entrenchment
    ''' and move type; too = -1 removes them instead. TempVar(999) receives the total Qty converted
    ''' or removed.
    ''' </summary>
    Public Sub ExecMutateSFType(ByVal areaslot As Integer, ByVal areacode As Integer, ByVal from As Integer, ByVal too As Integer, ByVal datastring As String)
        Dim moral, rdn, ap, xp, people, qty, mt As Integer
        Dim x, y, i, j, k, n, sfID, unit As Integer
        Dim SList As SimpleList
        Dim SFToo As Integer
        With game.Data
            For x = 0 To .MapObj(game.EditObj.EventMap).MapWidth
                For y = 0 To .MapObj(game.EditObj.EventMap).MapHeight
                    If .MapObj(game.EditObj.EventMap).HexObj(x, y).AreaCode(areaslot) = areacode Then
                        ' Units are walked from the end of the hex list, so removing an emptied
                        ' unit does not shift the entries still to be visited.
                        For i = .MapObj(game.EditObj.EventMap).HexObj(x, y).UnitCounter To 0 Step -1
                            unit = .MapObj(game.EditObj.EventMap).HexObj(x, y).UnitList(i)
                            SList = New SimpleList
                            ' Matching SF ids are gathered before any change, so RemoveTroops and
                            ' AddTroops3 never run while SFList is being walked.
                            For j = .UnitObj(unit).SFCount To 0 Step -1
                                sfID = .UnitObj(unit).SFList(j)
                                If .SFObj(sfID).Type = from Then
                                    If .Turn = .UnitObj(unit).Regime Then
                                        SList.Add(sfID, -99000 + .SFObj(sfID).Qty)
                                    Else
                                        SList.Add(sfID, .SFObj(sfID).Qty)
                                    End If
                                End If
                            Next
                            For k = 0 To SList.Counter
                                sfID = SList.Id(k)
                                SFToo += .SFObj(sfID).Qty
                                qty = .SFObj(sfID).Qty
                                people = .SFObj(sfID).People
                                xp = .SFObj(sfID).Xp
                                rdn = .SFObj(sfID).Rdn
                                ap = .SFObj(sfID).Ap
                                moral = .SFObj(sfID).Mor
                                mt = .SFObj(sfID).CurrentEntrench
                                'indi-army
                                n = .SFObj(sfID).MoveType
                                If too = -1 Then
                                    ' The stats are read from the entry before RemoveTroops runs;
                                    ' when too is not -1, the same quantity is then added back as
                                    ' type too with those stats.
                                    game.HandyFunctionsObj.RemoveTroops(unit, from, people, qty, n)
                                Else
                                    game.HandyFunctionsObj.RemoveTroops(unit, from, people, qty, n)
                                    game.HandyFunctionsObj.AddTroops3(unit, too, people, qty, xp, rdn, ap, moral, -1, mt, 0, 0, n, 0, 100)
                                End If
                            Next
                            ' SFCount -1 means the unit has no SF left, so it is deselected if it
                            ' was selected and taken off the hex and out of the game data.
                            If .UnitObj(unit).SFCount = -1 Then
                                If game.EditObj.UnitSelected = unit Then
                                    game.EditObj.UnitSelected = -1
                                End If
                                .MapObj(game.EditObj.EventMap).HexObj(x, y).RemoveUnitFromList(unit)
                                .RemoveUnit(unit, Nothing)
                            End If
                        Next
                    End If
                Next
            Next
            ' Written once after the whole map is processed; SFToo starts at 0, so a map with no
            ' matches yields 0.
            .TempVar(999) = SFToo
        End With
    End Sub

    ''' <summary>
    ''' Walks every hex of EditObj.EventMap, with no area filter, and converts a random share of
    ''' each SF of type from whose People equals people (any people when people is -1).
    ''' </summary>
    Public Sub ExecMutateRandomSFType(ByVal people As Integer, ByVal randomy As Integer, ByVal from As Integer, ByVal too As Integer, ByVal datastring As String)
        'skilltoo, will change a fraction of SF. so when a SF got 6 SKi MG some will be 2 and some 3
        Dim moral, rdn, ap, xp, qty As Integer
        Dim x, y, i, j, k, n, Sf, sfID, unit As Integer
        Dim SList As SimpleList
        Dim SFToo As Integer
        Dim randomgen As System.Random
        Dim mt, tempint1, people2 As Integer
        randomgen = New System.Random
        With game.Data
            For x = 0 To .MapObj(game.EditObj.EventMap).MapWidth
                For y = 0 To .MapObj(game.EditObj.EventMap).MapHeight
                    For i = .MapObj(game.EditObj.EventMap).HexObj(x, y).UnitCounter To 0 Step -1
                        unit = .MapObj(game.EditObj.EventMap).HexObj(x, y).UnitList(i)
                        ' tempint1 records whether the unit had any SF before the changes; only a
                        ' unit that had some and now has none is removed.
                        tempint1 = .UnitObj(unit).SFCount
                        SList = New SimpleList
                        For j = .UnitObj(unit).SFCount To 0 Step -1
                            sfID = .UnitObj(unit).SFList(j)
                            If .SFObj(sfID).Type = from And (.SFObj(sfID).People = people Or people = -1) Then
                                If .Turn = .UnitObj(unit).Regime Then
                                    SList.Add(sfID, -99000 + .SFObj(sfID).Qty)
                                Else
                                    SList.Add(sfID, .SFObj(sfID).Qty)
                                End If
                            End If
                        Next
                        For k = 0 To SList.Counter
                            sfID = SList.Id(k)
                            ' SFToo adds the full Qty before the random cut, so TempVar(999)
                            ' reports the matched quantity, not the number actually converted.
                            SFToo += .SFObj(sfID).Qty
                            qty = .SFObj(sfID).Qty
                            ' Each of the Qty items stays in the converted count with chance
                            ' (randomy + 1) / 100, because Next(0, 100) yields 0 to 99 and only
                            ' draws above randomy drop one. Example: Qty 6 with randomy 49 drops
                            ' on draws of 50 to 99, so about 3 are converted; randomy 99 or more
                            ' converts all of them, and a negative randomy converts none.
                            For n = 1 To qty
                                If randomgen.Next(0, 100) > randomy Then
                                    qty -= 1
                                End If
                            Next
                            people2 = .SFObj(sfID).People
                            xp = .SFObj(sfID).Xp
                            rdn = .SFObj(sfID).Rdn
                            ap = .SFObj(sfID).Ap
                            moral = .SFObj(sfID).Mor
                            mt = .SFObj(sfID).CurrentEntrench
                            Sf = .SFObj(sfID).MoveType
                            If too = -1 Then
                                game.HandyFunctionsObj.RemoveTroops(unit, from, people2, qty, Sf)
                            Else
                                game.HandyFunctionsObj.RemoveTroops(unit, from, people2, qty, Sf)
                                game.HandyFunctionsObj.AddTroops3(unit, too, people2, qty, xp, rdn, ap, moral, -1, mt, 0, 0, Sf, 0, 100)
                            End If
                        Next
                        If tempint1 > -1 And .UnitObj(unit).SFCount = -1 Then
                            If game.EditObj.UnitSelected = unit Then
                                game.EditObj.UnitSelected = -1
                            End If
                            .MapObj(game.EditObj.EventMap).HexObj(x, y).RemoveUnitFromList(unit)
                            .RemoveUnit(unit, Nothing)
                        End If
                    Next
                Next
            Next
            .TempVar(999) = SFToo
        End With
    End Sub

    ''' <summary>
    ''' Converts a rounded randomy percent of each matching SF in every unit on EditObj.EventMap
    ''' attached to the historical unit with id hisID; from = -1 matches any type. Carrying types
    ''' may have their converted amount cut so the unit keeps its move type. TempVar(999) receives
    ''' the number actually converted.
    ''' </summary>
    Public Sub ExecMutateRandomSFTypeUnderHis(ByVal hisID As Integer, ByVal randomy As Integer, ByVal from As Integer, ByVal too As Integer, ByVal datastring As String)
        'skilltoo, will change a fraction of SF. so when a SF got 6 SKi MG some will be 2 and some 3
        Dim moral, rdn, ap, xp As Integer
        Dim x, y, i, j, k, Sf, sfID, unit, hisUnit, [type] As Integer
        Dim SList As SimpleList
        Dim SFToo As Integer
        Dim randomgen As System.Random
        Dim mt, people2 As Integer
        Dim tempint2, tempint3, tempint4, movetype, maxLoad As Integer
        Dim tempint5, tempint6, tempint7, tempint8, tempint9, tempsng As Integer
        randomgen = New System.Random
        hisUnit = game.HandyFunctionsObj.GetHistoricalUnitByID(hisID)
        With game.Data
            For x = 0 To .MapObj(game.EditObj.EventMap).MapWidth
                For y = 0 To .MapObj(game.EditObj.EventMap).MapHeight
                    For i = .MapObj(game.EditObj.EventMap).HexObj(x, y).UnitCounter To 0 Step -1
                        unit = .MapObj(game.EditObj.EventMap).HexObj(x, y).UnitList(i)
                        If .UnitObj(unit).Historical = hisUnit Then
                            ' Capacity, weight and move type are taken once per unit, before
                            ' either pass, and serve as the baseline for the carrier check below.
                            tempint3 = game.HandyFunctionsObj.GetCarryCapPts(unit, 0)
                            tempint4 = CInt(Val(game.HandyFunctionsObj.GetUnitWeightWithoutLandCarryCap(unit, False)))
                            movetype = game.HandyFunctionsObj.GetMoveType(unit)
                            ' Pass 1 handles SF types with CarryCap below 1 and pass 2 those above
                            ' 0, so the carrier check in pass 2 sees the unit after its
                            ' non-carrying SF have already been converted.
                            For [type] = 1 To 2
                                SList = New SimpleList
                                For j = .UnitObj(unit).SFCount To 0 Step -1
                                    sfID = .UnitObj(unit).SFList(j)
                                    ' VB's And binds tighter than Or, so the second test reads
                                    ' (carrier and pass 2) or (non-carrier and pass 1).
                                    If (.SFObj(sfID).Type = from Or from = -1) AndAlso (.SFTypeObj(.SFObj(sfID).Type).CarryCap > 0 And [type] = 2 Or .SFTypeObj(.SFObj(sfID).Type).CarryCap < 1 And [type] = 1) Then
                                        If .Turn = .UnitObj(unit).Regime Then
                                            SList.Add(sfID, -99000 + .SFObj(sfID).Qty)
                                        Else
                                            SList.Add(sfID, .SFObj(sfID).Qty)
                                        End If
                                    End If
                                Next
                                For k = 0 To SList.Counter
                                    sfID = SList.Id(k)
                                    ' The share is Qty * randomy / 100; when it is fractional, the
                                    ' floor is raised by one when a draw of 0 to 99 is not above
                                    ' randomy. Example: Qty 7 with randomy 30 gives 2.1, so 2, or
                                    ' 3 with a chance of 31 in 100.
                                    tempint2 = Math.Floor(.SFObj(sfID).Qty * randomy / 100)
                                    tempint7 = Math.Ceiling(.SFObj(sfID).Qty * randomy / 100)
                                    If tempint2 < tempint7 Then
                                        'case 28: sp 5 and randomy 50 => 2.5
                                        If randomgen.Next(0, 100) <= randomy Then
                                            tempint2 += 1
                                        End If
                                    End If
                                    ' From Product 6 on, a carrier's Qty is lowered by the planned
                                    ' amount as a trial. If the baseline capacity covered the
                                    ' baseline weight, the amount is cut one at a time until
                                    ' GetMoveType returns the baseline move type again or nothing
                                    ' is left to convert. Qty is then put back, because the real
                                    ' change is made by RemoveTroops below.
                                    If [type] = 2 And .Product >= 6 Then
                                        tempint8 = game.HandyFunctionsObj.GetCarryCapPts(unit, 0)
                                        tempint9 = CInt(Val(game.HandyFunctionsObj.GetUnitWeightWithoutLandCarryCap(unit, False)))
                                        tempint5 = .SFObj(sfID).Qty
                                        .SFObj(sfID).Qty -= tempint2
                                        tempint6 = game.HandyFunctionsObj.GetMoveType(unit)
                                        If tempint3 >= tempint4 Then
                                            'we make sure we lessen whatever we do so the eventmade unit does not suddenly gets alarmed by transport loss
                                            tempsng = tempint8 - (.SFTypeObj(.SFObj(sfID).Type).CarryCap * tempint2)
                                            Do Until tempint6 = movetype Or tempint2 <= 0
                                                tempint2 -= 1
                                                .SFObj(sfID).Qty += 1
                                                tempsng = tempint8 - (.SFTypeObj(.SFObj(sfID).Type).CarryCap * tempint2)
                                                tempint6 = game.HandyFunctionsObj.GetMoveType(unit)
                                            Loop
                                        End If
                                        .SFObj(sfID).Qty = tempint5
                                    End If
                                    ' Unlike ExecMutateRandomSFType, SFToo here counts the amount
                                    ' actually converted.
                                    SFToo += tempint2
                                    people2 = .SFObj(sfID).People
                                    xp = .SFObj(sfID).Xp
                                    rdn = .SFObj(sfID).Rdn
                                    ap = .SFObj(sfID).Ap
                                    moral = .SFObj(sfID).Mor
                                    mt = .SFObj(sfID).CurrentEntrench
                                    Sf = .SFObj(sfID).MoveType
                                    If too = -1 Then
                                        ' The SF's own type is passed rather than from, which
                                        ' matters when from is -1 and the entry could be of any
                                        ' type.
                                        game.HandyFunctionsObj.RemoveTroops(unit, .SFObj(sfID).Type, people2, tempint2, Sf)
                                    Else
                                        game.HandyFunctionsObj.RemoveTroops(unit, .SFObj(sfID).Type, people2, tempint2, Sf)
                                        game.HandyFunctionsObj.AddTroops3(unit, too, people2, tempint2, xp, rdn, ap, moral, -1, mt, 0, 0, Sf, 0, 100)
                                    End If
                                Next
                            Next
                            If .UnitObj(unit).SFCount = -1 Then
                                If game.EditObj.UnitSelected = unit Then
                                    game.EditObj.UnitSelected = -1
                                End If
                                .MapObj(game.EditObj.EventMap).HexObj(x, y).RemoveUnitFromList(unit)
                                .RemoveUnit(unit, Nothing)
                            End If
                            ' When RuleVars 434 and 435 are both above 0 on Product 6 or later,
                            ' fuel is lowered to whatever UnitMaximumFuelReserve now reports; it
                            ' is never raised.
                            If .RuleVar(434) > 0 And .RuleVar(435) > 0 And .Product >= 6 Then
                                maxLoad = game.HandyFunctionsObj.UnitMaximumFuelReserve(unit)
                                If maxLoad < .UnitObj(unit).Fuel Then
                                    .UnitObj(unit).Fuel = maxLoad
                                End If
                            End If
                        End If
                    Next
                Next
            Next
            .TempVar(999) = SFToo
        End With
    End Sub

    ''' <summary>
    ''' Converts exactly one item of Qty from type from to too, or removes it when too is -1, in the
    ''' first unit in the area that holds such an SF, scanning x, then y, then units from last to
    ''' first. TempVar(999) is 1 after a conversion and 0 when nothing matched.
    ''' </summary>
    Public Sub ExecSingleMutateSFType(ByVal areaslot As Integer, ByVal areacode As Integer, ByVal from As Integer, ByVal too As Integer, ByVal datastring As String)
        Dim moral, rdn, ap, xp, people, mt As Integer
        Dim x, y, i, j, n, sfID, unit As Integer
        Dim SList As SimpleList
        Dim SFToo As Integer
        With game.Data
            For x = 0 To .MapObj(game.EditObj.EventMap).MapWidth
                For y = 0 To .MapObj(game.EditObj.EventMap).MapHeight
                    If .MapObj(game.EditObj.EventMap).HexObj(x, y).AreaCode(areaslot) = areacode Then
                        For i = .MapObj(game.EditObj.EventMap).HexObj(x, y).UnitCounter To 0 Step -1
                            unit = .MapObj(game.EditObj.EventMap).HexObj(x, y).UnitList(i)
                            SList = New SimpleList
                            For j = .UnitObj(unit).SFCount To 0 Step -1
                                sfID = .UnitObj(unit).SFList(j)
                                If .SFObj(sfID).Type = from Then
                                    If .Turn = .UnitObj(unit).Regime Then
                                        SList.Add(sfID, -99000 + .SFObj(sfID).Qty)
                                    Else
                                        SList.Add(sfID, .SFObj(sfID).Qty)
                                    End If
                                End If
                            Next
                            ' All weights in one list come from the same unit and so share the
                            ' same -99000 offset or none; the offset therefore leaves the order by
                            ' Qty unchanged, and the entry Sort places first is the one converted.
                            If SList.Counter > -1 Then
                                SList.Sort()
                                sfID = SList.Id(0)
                                SFToo += 1
                                people = .SFObj(sfID).People
                                xp = .SFObj(sfID).Xp
                                rdn = .SFObj(sfID).Rdn
                                ap = .SFObj(sfID).Ap
                                moral = .SFObj(sfID).Mor
                                mt = .SFObj(sfID).CurrentEntrench
                                'indi-army
                                n = .SFObj(sfID).MoveType
                                If too = -1 Then
                                    game.HandyFunctionsObj.RemoveTroops(unit, from, people, 1, n)
                                Else
                                    game.HandyFunctionsObj.RemoveTroops(unit, from, people, 1, n)
                                    game.HandyFunctionsObj.AddTroops3(unit, too, people, 1, xp, rdn, ap, moral, -1, mt, 0, 0, n, 0, 100)
                                End If
                            End If
                            ' The empty-unit check runs before the early exit, so a unit whose
                            ' last item was converted is still removed.
                            If .UnitObj(unit).SFCount = -1 Then
                                If game.EditObj.UnitSelected = unit Then
                                    game.EditObj.UnitSelected = -1
                                End If
                                .MapObj(game.EditObj.EventMap).HexObj(x, y).RemoveUnitFromList(unit)
                                .RemoveUnit(unit, Nothing)
                            End If
                            ' The method ends after the first unit that yielded a conversion, so
                            ' at most one item changes per call.
                            If SFToo > 0 Then
                                .TempVar(999) = SFToo
                                Exit Sub
                            End If
                        Next
                    End If
                Next
            Next
            .TempVar(999) = SFToo
        End With
    End Sub

    ''' <summary>
    ''' Same single conversion as ExecSingleMutateSFType, limited to the hex at x, y; the full map
    ''' scan only reaches that hex, so coordinates outside the map change nothing and leave
    ''' TempVar(999) at 0. The weights here are plain Qty, with no regime offset.
    ''' </summary>
    Public Sub ExecSingleMutateSFTypexy(ByVal x As Integer, ByVal y As Integer, ByVal from As Integer, ByVal too As Integer, ByVal datastring As String)
        Dim moral, rdn, ap, xp, people, mt As Integer
        Dim loopx, loopy, i, j, n, sfID, unit As Integer
        Dim SList As SimpleList
        Dim SFToo As Integer
        With game.Data
            For loopx = 0 To .MapObj(game.EditObj.EventMap).MapWidth
                For loopy = 0 To .MapObj(game.EditObj.EventMap).MapHeight
                    If loopx = x And loopy = y Then
                        For i = .MapObj(game.EditObj.EventMap).HexObj(loopx, loopy).UnitCounter To 0 Step -1
                            unit = .MapObj(game.EditObj.EventMap).HexObj(loopx, loopy).UnitList(i)
                            SList = New SimpleList
                            For j = .UnitObj(unit).SFCount To 0 Step -1
                                sfID = .UnitObj(unit).SFList(j)
                                If .SFObj(sfID).Type = from Then
                                    SList.Add(sfID, .SFObj(sfID).Qty)
                                End If
                            Next
                            ' Only the first unit on the hex, counted from the end of its list,
                            ' that holds a matching SF is changed.
                            If SList.Counter > -1 Then
                                SList.Sort()
                                sfID = SList.Id(0)
                                SFToo += 1
                                people = .SFObj(sfID).People
                                xp = .SFObj(sfID).Xp
                                rdn = .SFObj(sfID).Rdn
                                ap = .SFObj(sfID).Ap
                                moral = .SFObj(sfID).Mor
                                mt = .SFObj(sfID).CurrentEntrench
                                'indi-army
                                n = .SFObj(sfID).MoveType
                                If too = -1 Then
                                    game.HandyFunctionsObj.RemoveTroops(unit, from, people, 1, n)
                                Else
                                    game.HandyFunctionsObj.RemoveTroops(unit, from, people, 1, n)
                                    game.HandyFunctionsObj.AddTroops3(unit, too, people, 1, xp, rdn, ap, moral, -1, mt, 0, 0, n, 0, 100)
                                End If
                            End If
                            If .UnitObj(unit).SFCount = -1 Then
                                If game.EditObj.UnitSelected = unit Then
                                    game.EditObj.UnitSelected = -1
                                End If
                                .MapObj(game.EditObj.EventMap).HexObj(loopx, loopy).RemoveUnitFromList(unit)
                                .RemoveUnit(unit, Nothing)
                            End If
                            If SFToo > 0 Then
                                .TempVar(999) = SFToo
                                Exit Sub
                            End If
                        Next
                    End If
                Next
            Next
            .TempVar(999) = SFToo
        End With
    End Sub

End Class
