' Provides the lookups that event code calls to read game data. It covers string-list cells and
' sizes, library variables attached to hexes, units, regimes, people and other objects, the slots
' of library-owned items, commander fields and DLC presence. Most methods scan a game.Data array
' from 0 up to its counter inclusive and return the first hit. Library names and variable names
' are compared after Trim and LCase, so " MyLib" and "mylib" match. Integer lookups return -1 and
' string lookups return "" when nothing matches. Many by-library lookups fall back to a slot or
' own id when an item's library id is -1.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Returns the first row index whose cell in column col equals finds and whose cell in column
    ''' col2biggerThan0 parses to an integer above 0, or -1. For example, with row 2 = ("Iron", "0")
    ''' and row 5 = ("Iron", "3"), searching "Iron" in column 0 with flag column 1 gives 5.
    ''' </summary>
    Function CheckFindInStringlist2(ByVal id As Integer, ByVal col As Integer, ByVal finds As String, ByVal col2biggerThan0 As Integer) As Integer
        Dim tID As Integer
        Dim d As Integer
        tID = game.HandyFunctionsObj.GetStringListByID(id)
        If id = 14 Then
            id = id
        End If
        ' GetStringListByID gives -1 when no string list has this ID.
        If tID = -1 Then Return -1
        ' A Length below 0 means the list has no rows, so the scan is skipped.
        If game.Data.StringListObj(tID).Length < 0 Then Return -1
        ' A column past Width is rejected here before any cell is read.
        If game.Data.StringListObj(tID).Width < col Then Return -1
        ' Rows run from 0 to Length inclusive, so Length is the last row index, not a row count.
        For d = 0 To game.Data.StringListObj(tID).Length
            ' Empty (Nothing) cells are skipped rather than compared, so they never match finds.
            If Not IsNothing(game.Data.StringListObj(tID).Data(d, col)) Then
                If Not IsNothing(game.Data.StringListObj(tID).Data(d, col2biggerThan0)) Then
                    ' Val reads only leading numeric text, so "abc" gives 0 and the row is
                    ' skipped. CInt rounds, so "0.4" becomes 0 and is skipped, while "0.6" becomes
                    ' 1 and qualifies.
                    If CInt(Val(game.Data.StringListObj(tID).Data(d, col2biggerThan0))) > 0 Then
                        ' This compares whole cell text, not a substring, and it runs only after
                        ' the flag test has passed.
                        If game.Data.StringListObj(tID).Data(d, col) = finds Then
                            Return d
                        End If
                    End If
                End If
            End If
        Next d
        Return -1
    End Function
    ''' <summary>
    ''' Replaces every occurrence of s2 in s1 with s3 through String.Replace. An empty s2 makes that
    ''' call throw ArgumentException.
    ''' </summary>
    Public Function CheckStringReplace(s1 As String, s2 As String, s3 As String, y2 As Integer) As String
        Return s1.Replace(s2, s3)
    End Function
    ''' <summary>
    ''' Reads the regime-slot value dat2 of the regime at array slot dat1, with no range check on
    ''' either index.
    ''' </summary>
    Public Function CheckRegimeVar(dat1 As Integer, dat2 As Integer, dat3 As Integer, y2 As Integer) As Integer
        Return game.Data.RegimeObj(dat1).RegimeSlot(dat2)
    End Function
    ''' <summary>
    ''' Finds a commander-type library variable (HistoricalUnit, HistoricalUnitModel or Officer) by
    ''' library name and variable name. It returns the value of the first one whose instance belongs
    ''' to the historical unit at slot, or "" if none does.
    ''' </summary>
    Public Function CheckLibVarCommander(ByVal slot As Integer, ByVal libName As String, ByVal varName As String, ByVal y2 As Integer) As String
        Dim i As Integer
        For i = 0 To game.Data.LibVarCounter
            ' The libSlot > -1 test keeps the LibraryObj index below non-negative. VB's And
            ' evaluates both sides, but both sides are plain field reads.
            If game.Data.LibVarObj(i).libId.libSlot > -1 And (game.Data.LibVarObj(i).type = NewEnums.LibVarType.HistoricalUnit Or game.Data.LibVarObj(i).type = NewEnums.LibVarType.HistoricalUnitModel Or game.Data.LibVarObj(i).type = NewEnums.LibVarType.Officer) Then
                If Trim(LCase(game.Data.LibraryObj(game.Data.LibVarObj(i).libId.libSlot).name)) = Trim(LCase(libName)) Then
                    ' Variables without an instance id are not tied to any unit and are passed
                    ' over.
                    If game.Data.LibVarObj(i).instanceId.id > -1 Then
                        If Trim(LCase(game.Data.LibVarObj(i).name)) = Trim(LCase(varName)) Then
                            ' The variable matches when its instance equals the unit's officer
                            ' library id, in both id and libSlot.
                            If game.Data.LibVarObj(i).instanceId.id = game.Data.HistoricalUnitObj(slot).OffLibId.id Then
                                If game.Data.LibVarObj(i).instanceId.libSlot = game.Data.HistoricalUnitObj(slot).OffLibId.libSlot Then
                                    Return game.Data.LibVarObj(i).GetValue(game.Data, True)
                                End If
                            End If
                            ' If the officer identity did not match, the unit's own library id is
                            ' tried. So one variable can belong to either identity of the same
                            ' unit.
                            If game.Data.LibVarObj(i).instanceId.id = game.Data.HistoricalUnitObj(slot).LibId.id Then
                                If game.Data.LibVarObj(i).instanceId.libSlot = game.Data.HistoricalUnitObj(slot).LibId.libSlot Then
                                    Return game.Data.LibVarObj(i).GetValue(game.Data, True)
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next i
        Return ""
    End Function
    ''' <summary>
    ''' Finds the first Hex-type library variable with this library and variable name. It returns
    ''' that variable's value on hex (x, y) of map 0 as text.
    ''' </summary>
    Public Function CheckLibVarHex(ByVal x As Integer, ByVal y As Integer, ByVal libName As String, ByVal varName As String) As String
        Dim i As Integer
        Dim s As String
        For i = 0 To game.Data.LibVarCounter
            If game.Data.LibVarObj(i).libId.libSlot > -1 And game.Data.LibVarObj(i).type = NewEnums.LibVarType.Hex Then
                If Trim(LCase(game.Data.LibraryObj(game.Data.LibVarObj(i).libId.libSlot).name)) = Trim(LCase(libName)) Then
                    If Trim(LCase(game.Data.LibVarObj(i).name)) = Trim(LCase(varName)) Then
                        ' Hex values are stored on each hex and indexed by the library variable's
                        ' slot i. So no instance matching is needed, and x and y must be inside
                        ' map 0.
                        s = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(i).ToString
                        Return s
                    End If
                End If
            End If
        Next i
        Return ""
    End Function
    ''' <summary>
    ''' Looks up an SFtype-type library variable whose instance id and libSlot equal the library id
    ''' of the SF type at slot.
    ''' </summary>
    Public Function CheckLibVarSFType(ByVal slot As Integer, ByVal libName As String, ByVal varName As String, ByVal y2 As Integer) As String
        Dim i As Integer
        For i = 0 To game.Data.LibVarCounter
            If game.Data.LibVarObj(i).libId.libSlot > -1 And game.Data.LibVarObj(i).type = NewEnums.LibVarType.SFtype Then
                If Trim(LCase(game.Data.LibraryObj(game.Data.LibVarObj(i).libId.libSlot).name)) = Trim(LCase(libName)) Then
                    If Trim(LCase(game.Data.LibVarObj(i).name)) = Trim(LCase(varName)) Then

                        ' There is no fallback for an SF type whose LibId.id is -1. Because
                        ' instance ids must be above -1, such a type never matches and "" is
                        ' returned.
                        If game.Data.LibVarObj(i).instanceId.id > -1 Then
                            If game.Data.LibVarObj(i).instanceId.id = game.Data.SFTypeObj(slot).LibId.id Then
                                If game.Data.LibVarObj(i).instanceId.libSlot = game.Data.SFTypeObj(slot).LibId.libSlot Then
                                    Return game.Data.LibVarObj(i).GetValue(game.Data, True)
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next i
        Return ""
    End Function
    ''' <summary>
    ''' For location types the instance id is compared directly with the slot number, and the
    ''' instance's libSlot is not checked.
    ''' </summary>
    Public Function CheckLibVarLocType(ByVal slot As Integer, ByVal libName As String, ByVal varName As String, ByVal y2 As Integer) As String
        Dim i As Integer
        For i = 0 To game.Data.LibVarCounter
            If game.Data.LibVarObj(i).libId.libSlot > -1 And game.Data.LibVarObj(i).type = NewEnums.LibVarType.LocationType Then
                If Trim(LCase(game.Data.LibraryObj(game.Data.LibVarObj(i).libId.libSlot).name)) = Trim(LCase(libName)) Then
                    If Trim(LCase(game.Data.LibVarObj(i).name)) = Trim(LCase(varName)) Then
                        If game.Data.LibVarObj(i).instanceId.id = slot Then
                            Return game.Data.LibVarObj(i).GetValue(game.Data, True)
                        End If
                    End If
                End If
            End If
        Next i
        Return ""
    End Function
    ''' <summary>
    ''' Road variables are matched like location types: the instance id must equal the road slot.
    ''' </summary>
    Public Function CheckLibVarRoad(ByVal slot As Integer, ByVal libName As String, ByVal varName As String, ByVal y2 As Integer) As String
        Dim i As Integer
        For i = 0 To game.Data.LibVarCounter
            If game.Data.LibVarObj(i).libId.libSlot > -1 And game.Data.LibVarObj(i).type = NewEnums.LibVarType.Road Then
                If Trim(LCase(game.Data.LibraryObj(game.Data.LibVarObj(i).libId.libSlot).name)) = Trim(LCase(libName)) Then
                    If Trim(LCase(game.Data.LibVarObj(i).name)) = Trim(LCase(varName)) Then
                        If game.Data.LibVarObj(i).instanceId.id = slot Then
                            Return game.Data.LibVarObj(i).GetValue(game.Data, True)
                        End If
                    End If
                End If
            End If
        Next i
        Return ""
    End Function
    ''' <summary>
    ''' River variables are matched like location types: the instance id must equal the river slot.
    ''' </summary>
    Public Function CheckLibVarRiver(ByVal slot As Integer, ByVal libName As String, ByVal varName As String, ByVal y2 As Integer) As String
        Dim i As Integer
        For i = 0 To game.Data.LibVarCounter
            If game.Data.LibVarObj(i).libId.libSlot > -1 And game.Data.LibVarObj(i).type = NewEnums.LibVarType.River Then
                If Trim(LCase(game.Data.LibraryObj(game.Data.LibVarObj(i).libId.libSlot).name)) = Trim(LCase(libName)) Then
                    If Trim(LCase(game.Data.LibVarObj(i).name)) = Trim(LCase(varName)) Then
                        If game.Data.LibVarObj(i).instanceId.id = slot Then
                            Return game.Data.LibVarObj(i).GetValue(game.Data, True)
                        End If
                    End If
                End If
            End If
        Next i
        Return ""
    End Function
    ''' <summary>
    ''' Looks up a People-type library variable belonging to the people entry at slot. It matches by
    ''' that entry's library id, or by slot when the entry has no library id yet.
    ''' </summary>
    Public Function CheckLibVarPeople(ByVal slot As Integer, ByVal libName As String, ByVal varName As String, ByVal y2 As Integer) As String
        Dim i As Integer
        For i = 0 To game.Data.LibVarCounter
            If game.Data.LibVarObj(i).libId.libSlot > -1 And game.Data.LibVarObj(i).type = NewEnums.LibVarType.People Then
                If Trim(LCase(game.Data.LibraryObj(game.Data.LibVarObj(i).libId.libSlot).name)) = Trim(LCase(libName)) Then
                    If Trim(LCase(game.Data.LibVarObj(i).name)) = Trim(LCase(varName)) Then
                        If game.Data.LibVarObj(i).instanceId.id > -1 Then
                            ' Fallback example: a variable with instance (id 4, libSlot L) matches
                            ' slot 4 when PeopleObj(4).LibId is (-1, L). It does not match if that
                            ' entry's LibId.id were 9.
                            If game.Data.LibVarObj(i).instanceId.id = game.Data.PeopleObj(slot).LibId.id Or (game.Data.LibVarObj(i).instanceId.id = slot And game.Data.PeopleObj(slot).LibId.id = -1) Then    '(in event context, sometimes the libID may not be set yet)
                                ' The libSlot must agree in both the direct case and the fallback
                                ' case, so an instance from another library never matches.
                                If game.Data.LibVarObj(i).instanceId.libSlot = game.Data.PeopleObj(slot).LibId.libSlot Then
                                    Return game.Data.LibVarObj(i).GetValue(game.Data, True)
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next i
        Return ""
    End Function
    ''' <summary>
    ''' Same pattern as the people lookup, applied to the regime at slot. It uses
    ''' RegimeObj(slot).libId, with the slot fallback when libId.id is -1.
    ''' </summary>
    Public Function CheckLibVarRegime(ByVal slot As Integer, ByVal libName As String, ByVal varName As String, ByVal y2 As Integer) As String
        Dim i As Integer
        For i = 0 To game.Data.LibVarCounter
            If game.Data.LibVarObj(i).libId.libSlot > -1 And game.Data.LibVarObj(i).type = NewEnums.LibVarType.Regime Then
                If Trim(LCase(game.Data.LibraryObj(game.Data.LibVarObj(i).libId.libSlot).name)) = Trim(LCase(libName)) Then
                    If Trim(LCase(game.Data.LibVarObj(i).name)) = Trim(LCase(varName)) Then
                        If game.Data.LibVarObj(i).instanceId.id > -1 Then
                            If game.Data.LibVarObj(i).instanceId.id = game.Data.RegimeObj(slot).libId.id Or (game.Data.RegimeObj(slot).libId.id = -1 And game.Data.LibVarObj(i).instanceId.id = slot) Then    '(in event context, sometimes the libID may not be set yet)
                                If game.Data.LibVarObj(i).instanceId.libSlot = game.Data.RegimeObj(slot).libId.libSlot Then
                                    Return game.Data.LibVarObj(i).GetValue(game.Data, True)
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next i
        Return ""
    End Function
    ''' <summary>
    ''' Landscape variables are matched like location types: the instance id must equal the
    ''' landscape slot.
    ''' </summary>
    Public Function CheckLibVarLandscape(ByVal slot As Integer, ByVal libName As String, ByVal varName As String, ByVal y2 As Integer) As String
        Dim i As Integer
        For i = 0 To game.Data.LibVarCounter
            If game.Data.LibVarObj(i).libId.libSlot > -1 And game.Data.LibVarObj(i).type = NewEnums.LibVarType.Landscape Then
                If Trim(LCase(game.Data.LibraryObj(game.Data.LibVarObj(i).libId.libSlot).name)) = Trim(LCase(libName)) Then
                    If Trim(LCase(game.Data.LibVarObj(i).name)) = Trim(LCase(varName)) Then
                        If game.Data.LibVarObj(i).instanceId.id = slot Then
                            Return game.Data.LibVarObj(i).GetValue(game.Data, True)
                        End If
                    End If
                End If
            End If
        Next i
        Return ""
    End Function
    ''' <summary>
    ''' Looks up a commander-type variable for the historical unit at slot, matching only on the
    ''' unit's LibId (with the slot fallback) and not on OffLibId. The cheap instance comparisons
    ''' come first and the string comparisons last.
    ''' </summary>
    Public Function CheckLibVarHistorical(ByVal slot As Integer, ByVal libName As String, ByVal varName As String, ByVal y2 As Integer) As String
        Dim i As Integer
        For i = 0 To game.Data.LibVarCounter
            If game.Data.LibVarObj(i).libId.libSlot > -1 Then
                ' The instance libSlot is compared first, so variables from other libraries drop
                ' out before any name is lowercased.
                If game.Data.LibVarObj(i).instanceId.libSlot = game.Data.HistoricalUnitObj(slot).LibId.libSlot Then
                    If game.Data.LibVarObj(i).instanceId.id = game.Data.HistoricalUnitObj(slot).LibId.id Or (game.Data.HistoricalUnitObj(slot).LibId.id = -1 And game.Data.LibVarObj(i).instanceId.id = slot) Then          'used for a commander or officer that has slot=ID and lib=ID2, or lib=-1
                        If game.Data.LibVarObj(i).type = NewEnums.LibVarType.HistoricalUnit Or game.Data.LibVarObj(i).type = NewEnums.LibVarType.HistoricalUnitModel Or game.Data.LibVarObj(i).type = NewEnums.LibVarType.Officer Then
                            ' This rejects the fallback case where both ids are -1. Without it, a
                            ' variable with no instance could match a unit whose LibId.id is -1.
                            If game.Data.LibVarObj(i).instanceId.id > -1 Then
                                If Trim(LCase(game.Data.LibraryObj(game.Data.LibVarObj(i).libId.libSlot).name)) = Trim(LCase(libName)) Then
                                    If Trim(LCase(game.Data.LibVarObj(i).name)) = Trim(LCase(varName)) Then


                                        Return game.Data.LibVarObj(i).GetValue(game.Data, True)
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next i
        Return ""
    End Function
    ''' <summary>
    ''' Returns the first General-type variable with this library and variable name. General
    ''' variables are not tied to an instance, so no slot is involved.
    ''' </summary>
    Public Function CheckLibVarGlobal(ByVal libName As String, ByVal varName As String, ByVal dat3 As Integer, ByVal y2 As Integer) As String
        Dim i As Integer
        For i = 0 To game.Data.LibVarCounter
            If game.Data.LibVarObj(i).libId.libSlot > -1 And game.Data.LibVarObj(i).type = NewEnums.LibVarType.General Then
                If Trim(LCase(game.Data.LibraryObj(game.Data.LibVarObj(i).libId.libSlot).name)) = Trim(LCase(libName)) Then
                    If Trim(LCase(game.Data.LibVarObj(i).name)) = Trim(LCase(varName)) Then
                        Return game.Data.LibVarObj(i).GetValue(game.Data, True)
                    End If
                End If
            End If
        Next i
        Return ""
    End Function
    ''' <summary>
    ''' Returns the event picture slot whose library name matches and whose library id equals id.
    ''' For a picture with library id -1, the slot index itself must equal id.
    ''' </summary>
    Public Function CheckGetEventPic(ByVal libName As String, ByVal id As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Dim i As Integer
        For i = 0 To game.Data.EventPicCounter
            If game.Data.eventPicLibId(i).libSlot > -1 Then
                If Trim(LCase(game.Data.LibraryObj(game.Data.eventPicLibId(i).libSlot).name)) = Trim(LCase(libName)) Then
                    ' Fallback example: picture slot 7 with eventPicLibId(7).id = -1 is found by
                    ' id 7.
                    If game.Data.eventPicLibId(i).id = id Or (game.Data.eventPicLibId(i).id = -1 And i = id) Then
                        Return i
                    End If
                End If
            End If
        Next i
        Return -1
    End Function
    ''' <summary>
    ''' Same scheme as the event picture lookup, over action cards: it returns the card slot,
    ''' falling back to slot = id when the card's library id is -1.
    ''' </summary>
    Public Function CheckGetCardByLib(ByVal libName As String, ByVal id As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Dim i As Integer
        For i = 0 To game.Data.ActionCardCounter
            If game.Data.ActionCardObj(i).LibId.libSlot > -1 Then
                If Trim(LCase(game.Data.LibraryObj(game.Data.ActionCardObj(i).LibId.libSlot).name)) = Trim(LCase(libName)) Then
                    If game.Data.ActionCardObj(i).LibId.id = id Or (game.Data.ActionCardObj(i).LibId.id = -1 And i = id) Then
                        Return i
                    End If
                End If
            End If
        Next i
        Return -1
    End Function
    ''' <summary>
    ''' Returns the stored, untrimmed library name of card cardnr, or "" when the card has no
    ''' library. cardnr is not range-checked.
    ''' </summary>
    Public Function CheckGetCardLib(ByVal cardnr As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As String
        If game.Data.ActionCardObj(cardnr).LibId.libSlot > -1 Then
            Return game.Data.LibraryObj(game.Data.ActionCardObj(cardnr).LibId.libSlot).name
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Returns 1 or 0 for whether DLC nr counts as available. Number 999 instead reports
    ''' game.UserTestMode.
    ''' </summary>
    Public Function CheckDLC(ByVal nr As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        If nr = 999 Then
            If game.UserTestMode Then
                Return 1
            Else
                Return 0
            End If
        End If
        ' When the DLC is absent the result is 0 without further checks.
        If game.CheckDLCpresent(nr) Then
            ' Only for Product 7 and DLC 1 does presence alone not settle the result.
            If game.Data.Product = 7 And nr = 1 Then
                ' Before round 1 the DLC counts as available without reading the string list.
                If game.Data.Round < 1 Then
                    Return 1
                End If
                Dim tf As Integer
                ' CheckStringlistID turns the key ("SE_Data", 156) into a string-list ID, and
                ' GetStringListByID turns that ID into a slot.
                tf = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 156, 0, 0))
                ' tf < 1 rejects both -1 (not found) and slot 0.
                If tf < 1 Then Return 0
                Dim t4 As Integer
                ' The cell read by GetData(0, 55, 2) must parse to at least 1. For example, "2"
                ' gives 1, while "" or "0" gives 0.
                t4 = CInt(Val(game.Data.StringListObj(tf).GetData(0, 55, 2)))
                If t4 < 1 Then Return 0
                Return 1
            End If
            Return 1
        End If
        Return 0
    End Function
    ''' <summary>
    ''' Returns the untrimmed library name of the SF type at slot nr, or "" when it has no library.
    ''' </summary>
    Public Function CheckGetSFTypeLib(ByVal nr As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As String
        If game.Data.SFTypeObj(nr).LibId.libSlot > -1 Then
            Return game.Data.LibraryObj(game.Data.SFTypeObj(nr).LibId.libSlot).name
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Returns the library name of event enr. A negative enr gives "" before any array access.
    ''' </summary>
    Public Function CheckGetEventLib(ByVal enr As Integer) As String
        If enr < 0 Then Return ""
        If game.Data.EventObj(enr).LibId.libSlot > -1 Then
            Return game.Data.LibraryObj(game.Data.EventObj(enr).LibId.libSlot).name
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Returns the people slot whose library id equals id. For an entry with library id -1, the
    ''' fallback compares the entry's own id field, not its slot.
    ''' </summary>
    Public Function CheckGetPeopleByLib(ByVal libName As String, ByVal id As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Dim i As Integer
        For i = 0 To game.Data.PeopleCounter
            If game.Data.PeopleObj(i).LibId.libSlot > -1 Then
                If Trim(LCase(game.Data.LibraryObj(game.Data.PeopleObj(i).LibId.libSlot).name)) = Trim(LCase(libName)) Then
                    If game.Data.PeopleObj(i).LibId.id = id Or (game.Data.PeopleObj(i).LibId.id = -1 And game.Data.PeopleObj(i).id = id) Then
                        Return i
                    End If
                End If
            End If
        Next i
        Return -1
    End Function
    ''' <summary>
    ''' Returns the SF type slot matching by library id, with a fallback to the type's own Id when
    ''' its library id is -1.
    ''' </summary>
    Public Function CheckGetSFTypeByLib(ByVal libName As String, ByVal id As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Dim i As Integer
        For i = 0 To game.Data.SFTypeCounter
            If game.Data.SFTypeObj(i).LibId.libSlot > -1 Then
                If Trim(LCase(game.Data.LibraryObj(game.Data.SFTypeObj(i).LibId.libSlot).name)) = Trim(LCase(libName)) Then
                    If game.Data.SFTypeObj(i).LibId.id = id Or (game.Data.SFTypeObj(i).LibId.id = -1 And game.Data.SFTypeObj(i).Id = id) Then
                        Return i
                    End If
                End If
            End If
        Next i
        Return -1
    End Function
    ''' <summary>
    ''' ReinfLibId and ReinfId are parallel arrays indexed by the same slot i, so the fallback reads
    ''' the plain id of the same entry.
    ''' </summary>
    Public Function CheckGetReinfByLib(ByVal libName As String, ByVal id As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Dim i As Integer
        For i = 0 To game.Data.ReinfCounter
            If game.Data.ReinfLibId(i).libSlot > -1 Then
                If Trim(LCase(game.Data.LibraryObj(game.Data.ReinfLibId(i).libSlot).name)) = Trim(LCase(libName)) Then
                    If game.Data.ReinfLibId(i).id = id Or (game.Data.ReinfLibId(i).id = -1 And game.Data.ReinfId(i) = id) Then
                        Return i
                    End If
                End If
            End If
        Next i
        Return -1
    End Function
    ''' <summary>
    ''' Returns the unit's PreDef number, not its slot. The fallback treats id as a PreDef number
    ''' when the unit's library id is -1.
    ''' </summary>
    Public Function CheckGetPreDefByLib(ByVal libName As String, ByVal id As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Dim i As Integer
        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).LibId.libSlot > -1 Then
                If Trim(LCase(game.Data.LibraryObj(game.Data.UnitObj(i).LibId.libSlot).name)) = Trim(LCase(libName)) Then
                    If game.Data.UnitObj(i).LibId.id = id Or (game.Data.UnitObj(i).LibId.id = -1 And game.Data.UnitObj(i).PreDef = id) Then
                        Return game.Data.UnitObj(i).PreDef
                    End If
                End If
            End If
        Next i
        Return -1
    End Function
    ''' <summary>
    ''' Returns the regime slot. The fallback compares the regime's own id field when libId.id is
    ''' -1.
    ''' </summary>
    Public Function CheckGetRegimeByLib(ByVal libName As String, ByVal id As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Dim i As Integer
        For i = 0 To game.Data.RegimeCounter
            If game.Data.RegimeObj(i).libId.libSlot > -1 Then
                If Trim(LCase(game.Data.LibraryObj(game.Data.RegimeObj(i).libId.libSlot).name)) = Trim(LCase(libName)) Then
                    If game.Data.RegimeObj(i).libId.id = id Or (game.Data.RegimeObj(i).libId.id = -1 And game.Data.RegimeObj(i).id = id) Then
                        Return i
                    End If
                End If
            End If
        Next i
        Return -1
    End Function
    ''' <summary>
    ''' Returns the event slot. The fallback compares the event's own Id when its library id is -1.
    ''' </summary>
    Public Function CheckGetEventByLib(ByVal libName As String, ByVal id As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Dim i As Integer
        For i = 0 To game.Data.EventCounter
            If game.Data.EventObj(i).LibId.libSlot > -1 Then
                If Trim(LCase(game.Data.LibraryObj(game.Data.EventObj(i).LibId.libSlot).name)) = Trim(LCase(libName)) Then
                    If game.Data.EventObj(i).LibId.id = id Or (game.Data.EventObj(i).LibId.id = -1 And game.Data.EventObj(i).Id = id) Then
                        Return i
                    End If
                End If
            End If
        Next i
        Return -1
    End Function
    ''' <summary>
    ''' Returns the historical unit's ID field rather than its slot, so callers receive an ID.
    ''' </summary>
    Public Function CheckGetHistoricalIdByLib(ByVal libName As String, ByVal id As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Dim i As Integer
        For i = 0 To game.Data.HistoricalUnitCounter
            If game.Data.HistoricalUnitObj(i).LibId.libSlot > -1 Then
                If Trim(LCase(game.Data.LibraryObj(game.Data.HistoricalUnitObj(i).LibId.libSlot).name)) = Trim(LCase(libName)) Then
                    If game.Data.HistoricalUnitObj(i).LibId.id = id Or (game.Data.HistoricalUnitObj(i).LibId.id = -1 And game.Data.HistoricalUnitObj(i).ID = id) Then
                        Return game.Data.HistoricalUnitObj(i).ID
                    End If
                End If
            End If
        Next i
        Return -1
    End Function
    ''' <summary>
    ''' For each unit, the officer library id is tried first with an exact match only, then the unit
    ''' library id with the -1 fallback.
    ''' </summary>
    Public Function CheckGetHistoricalIdForCommanderByLib(ByVal libName As String, ByVal id As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Dim i As Integer
        For i = 0 To game.Data.HistoricalUnitCounter
            If game.Data.HistoricalUnitObj(i).OffLibId.libSlot > -1 Then
                If Trim(LCase(game.Data.LibraryObj(game.Data.HistoricalUnitObj(i).OffLibId.libSlot).name)) = Trim(LCase(libName)) Then
                    If game.Data.HistoricalUnitObj(i).OffLibId.id = id Then
                        Return game.Data.HistoricalUnitObj(i).ID
                    End If
                End If
            End If
            ' Because both tests run per unit in slot order, an earlier unit matching by LibId
            ' wins over a later unit matching by OffLibId.
            If game.Data.HistoricalUnitObj(i).LibId.libSlot > -1 Then
                If Trim(LCase(game.Data.LibraryObj(game.Data.HistoricalUnitObj(i).LibId.libSlot).name)) = Trim(LCase(libName)) Then
                    If game.Data.HistoricalUnitObj(i).LibId.id = id Or (game.Data.HistoricalUnitObj(i).LibId.id = -1 And game.Data.HistoricalUnitObj(i).ID = id) Then
                        Return game.Data.HistoricalUnitObj(i).ID
                    End If
                End If
            End If
        Next i
        Return -1
    End Function
    ''' <summary>
    ''' Same scheme as the event picture lookup, over small pictures: it returns the slot, falling
    ''' back to slot = id when the library id is -1.
    ''' </summary>
    Public Function CheckGetSmallPic(ByVal libName As String, ByVal id As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Dim i As Integer
        For i = 0 To game.Data.SmallPicCounter
            If game.Data.SmallLibId(i).libSlot > -1 Then
                If Trim(LCase(game.Data.LibraryObj(game.Data.SmallLibId(i).libSlot).name)) = Trim(LCase(libName)) Then
                    If game.Data.SmallLibId(i).id = id Or (game.Data.SmallLibId(i).id = -1 And i = id) Then
                        Return i
                    End If
                End If
            End If
        Next i
        Return -1
    End Function
    ''' <summary>
    ''' Reads a temporary field from a historical unit. dat1 = -1 selects the unit by historical ID
    ''' dat3, and otherwise the Historical slot of unit dat1 is used.
    ''' </summary>
    Public Function CheckCommanderTempVar(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Dim t As Integer
        If dat1 = -1 Then
            t = game.HandyFunctionsObj.GetHistoricalUnitByID(dat3)

        Else
            t = game.Data.UnitObj(dat1).Historical
        End If
        If t = -1 Then Return -1
        ' dat2 values 1 to 5 pick TempVar1 to TempVar5, 6 picks AIlist, and anything else gives
        ' -1. A stored -1 cannot be told apart from "not found".
        If dat2 = 1 Then Return game.Data.HistoricalUnitObj(t).TempVar1
        If dat2 = 2 Then Return game.Data.HistoricalUnitObj(t).TempVar2
        If dat2 = 3 Then Return game.Data.HistoricalUnitObj(t).TempVar3
        If dat2 = 4 Then Return game.Data.HistoricalUnitObj(t).TempVar4
        If dat2 = 5 Then Return game.Data.HistoricalUnitObj(t).TempVar5
        If dat2 = 6 Then Return game.Data.HistoricalUnitObj(t).AIlist
        Return -1
    End Function
    ''' <summary>
    ''' Here the historical ID path is chosen only when dat3 &gt; 0. So historical ID 0 cannot be
    ''' selected this way, and unit dat1 is used instead.
    ''' </summary>
    Public Function CheckCommanderDescript(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As String
        Dim t As Integer
        If dat3 > 0 Then
            t = game.HandyFunctionsObj.GetHistoricalUnitByID(dat3)
        Else
            t = game.Data.UnitObj(dat1).Historical
        End If
        If t = -1 Then Return ""
        ' dat2 = 1 gives the commander name; every other dat2 gives Descript.
        If dat2 = 1 Then Return game.Data.HistoricalUnitObj(t).CommanderName
        Return game.Data.HistoricalUnitObj(t).Descript
    End Function
    ''' <summary>
    ''' Picks the historical unit from unit unr when unr &gt; -1, and otherwise by historical ID
    ''' hisid.
    ''' </summary>
    Public Function CheckCommanderXP(ByVal unr As Integer, ByVal hisid As Integer, ByVal typ As Integer, ByVal dat As Integer) As Integer
        'If typ=0 xp 
        'If typ=1 cardcount ignores dat
        'If typ=2 cardnr dat:card (for cards this gives CARDNR, so -1 if not existing of course)
        Dim t As Integer
        If unr > -1 Then
            t = game.Data.UnitObj(unr).Historical
        Else
            t = game.HandyFunctionsObj.GetHistoricalUnitByID(hisid)
        End If
        If t = -1 Then Return -1
        If typ = 0 Then Return game.Data.HistoricalUnitObj(t).Xp
        If typ = 1 Then Return game.Data.HistoricalUnitObj(t).DeckCardCounter
        If typ = 2 Then Return game.Data.HistoricalUnitObj(t).DeckCard(dat)
        ' typ 3 gives the auto-event count, and typ 4 gives auto event number dat, again with no
        ' range check on dat.
        If typ = 3 Then Return game.Data.HistoricalUnitObj(t).AutoEventCounter
        If typ = 4 Then Return game.Data.HistoricalUnitObj(t).AutoEvent(dat)
        Return -1
    End Function
    ''' <summary>
    ''' Returns the Length of the string list with this ID, which is its last row index. So -1 can
    ''' mean either a missing list or an empty one.
    ''' </summary>
    Public Function CheckStringListRows(ByVal id As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Dim t As Integer
        If id = 15 Or t = 16 Then
            id = id
        End If
        t = game.HandyFunctionsObj.GetStringListByID(id)
        If t > -1 Then Return game.Data.StringListObj(t).Length
        Return -1
    End Function
    ''' <summary>
    ''' Returns the Width of the string list with this ID, or -1 if no list has that ID.
    ''' </summary>
    Public Function CheckStringListCols(ByVal id As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Dim t As Integer
        t = game.HandyFunctionsObj.GetStringListByID(id)
        If t > -1 Then Return game.Data.StringListObj(t).Width
        Return -1
    End Function
    ''' <summary>
    ''' The result depends only on StringListCounter: it is the ID of the string list at the highest
    ''' slot, or -1 when there are none.
    ''' </summary>
    Public Function CheckStringListLastID(ByVal id As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Dim t As Integer
        t = game.Data.StringListCounter
        If t > -1 Then Return game.Data.StringListObj(t).ID
        Return -1
    End Function
    ''' <summary>
    ''' Returns what GetAverageRdn gives for id.
    ''' </summary>
    Public Function CheckUnitRdn(ByVal id As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Return game.HandyFunctionsObj.GetAverageRdn(id)
    End Function
End Class
