' Keeps the unit, subformation, subformation-type and landscape-type tables of the game data
' consistent as entries are added, removed or renumbered. Each table is a zero-based array paired
' with a counter holding its highest index, and -1 means empty. Removal follows one pattern: the
' entry is killed, every reference to its index is set to -1 or removed, later entries shift down
' one slot, references to each shifted index are rewritten, and the array shrinks. The Change*Nr
' methods do that reference rewriting across maps, units, library variables, string lists and
' other tables, so they must run before a slot is overwritten or dropped.
Option Strict On

Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Partial Public Class DataClass
    Implements System.Runtime.Serialization.ISerializable

    ''' <summary>
    ''' Blanks every TempString slot from 0 through StringCounter.
    ''' </summary>
    Public Sub SetDefaultTempStrings()
        Dim u As Integer
        For u = 0 To StringCounter
            TempString(u) = ""
        Next
    End Sub

    ''' <summary>
    ''' Makes a deep copy by serializing the whole object graph into memory with BinaryFormatter and
    ''' reading it back, so every object reachable from this instance must be serializable.
    ''' </summary>
    Public Function Clone() As DataClass
        Dim bin As BinaryFormatter
        Dim ms As MemoryStream
        bin = New BinaryFormatter
        ms = New MemoryStream
        bin.Serialize(ms, Me)
        ' The stream must be rewound after writing, or Deserialize would start reading at the end
        ' of the data.
        ms.Position = 0

        Return CType(bin.Deserialize(ms), DataClass)
    End Function

    ''' <summary>
    ''' Linear search for a unit whose library slot points to a library named libName and whose
    ''' library id equals the given unit's PreDef; returns the unit index, or -1 when none matches
    ''' or a unit has no library slot.
    ''' </summary>
    Public Function FindUnit(ByRef uni As UnitClass, libName As String) As Integer
        Dim q As Integer
        For q = 0 To UnitCounter
            If UnitObj(q).LibId.libSlot > -1 Then
                If LibraryObj(UnitObj(q).LibId.libSlot).name = libName Then
                    If UnitObj(q).LibId.id = uni.PreDef Then Return q
                End If
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Returns the first unit index whose PreDef equals id, or -1.
    ''' </summary>
    Public Function FindPredef(ByVal id As Integer) As Integer
        Dim i As Integer
        For i = 0 To UnitCounter
            If UnitObj(i).PreDef = id Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Appends a fresh unit, gives it the next AIid, and returns its index; x = -1 creates it off
    ''' the map, leaving its position unset and keeping it out of every hex list.
    ''' </summary>
    Public Function AddUnit(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As Integer
        UnitCounter += 1
        ' AIUnitCounter only grows here and RemoveUnit never lowers it, so AIids keep increasing
        ' even as unit indices are reused.
        AIUnitCounter += 1
        ReDim Preserve UnitObj(UnitCounter)
        UnitObj(UnitCounter) = New UnitClass(0S) With {.AIid = AIUnitCounter}
        If x > -1 Then
            UnitObj(UnitCounter).X = x
            UnitObj(UnitCounter).Y = y
            UnitObj(UnitCounter).Map = map
        End If
        UnitObj(UnitCounter).LoadSprites()
        If x > -1 Then
            ' The hex list holds unit indices, so the unit must already sit at UnitCounter before
            ' it is registered.
            MapObj(map).HexObj(x, y).AddUnitToList(UnitCounter)
        End If

        Return UnitCounter
    End Function

    ''' <summary>
    ''' Deletes unit nr and everything tied to it: its subformations, its references elsewhere and
    ''' its array slot. Later units move down one index, so any index held by a caller that is above
    ''' nr is stale afterwards.
    ''' </summary>
    Public Sub RemoveUnit(nr As Integer, Optional ByRef tgame As GameClass = Nothing, Optional ByVal deleteRegimeMod As Boolean = False)
        Dim u As Integer, s As Integer, x As Integer, y As Integer, m As Integer

        ' Recon and zone-of-control data is updated while the unit still has its position and
        ' regime, and only when it is on the map and a game object is supplied.
        If UnitObj(nr).X > -1 And Not IsNothing(tgame) Then tgame.HandyFunctionsObj.SetHexReconAndZOCUnitMoves(UnitObj(nr).X, UnitObj(nr).Y, UnitObj(nr).Map, -1, -1, -1, UnitObj(nr).Regime, nr, True, False, True, 0)
        x = UnitObj(nr).X
        y = UnitObj(nr).Y
        m = UnitObj(nr).Map
        ' A named, non-pooled historical commander returns to the pool. A negative PP cost is
        ' added to the points of the overall regime if there is one, otherwise the unit's own
        ' regime: with PP -20 and ResPts 100 the result is 80. TempRegime records that same
        ' regime.
        If UnitObj(nr).Historical > -1 Then
            If Not HistoricalUnitObj(UnitObj(nr).Historical).Pool Then
                If Len(HistoricalUnitObj(UnitObj(nr).Historical).CommanderName) > 0 Then
                    If HistoricalUnitObj(UnitObj(nr).Historical).PP < 0 Then
                        If RegimeObj(UnitObj(nr).Regime).UberRegime > -1 Then
                            RegimeObj(RegimeObj(UnitObj(nr).Regime).UberRegime).ResPts = RegimeObj(RegimeObj(UnitObj(nr).Regime).UberRegime).ResPts + HistoricalUnitObj(UnitObj(nr).Historical).PP
                        Else
                            RegimeObj(UnitObj(nr).Regime).ResPts = RegimeObj(UnitObj(nr).Regime).ResPts + HistoricalUnitObj(UnitObj(nr).Historical).PP
                        End If
                    End If
                    HistoricalUnitObj(UnitObj(nr).Historical).Pool = True

                    HistoricalUnitObj(UnitObj(nr).Historical).TempRegime = UnitObj(nr).Regime
                    If RegimeObj(UnitObj(nr).Regime).UberRegime > -1 Then HistoricalUnitObj(UnitObj(nr).Historical).TempRegime = RegimeObj(UnitObj(nr).Regime).UberRegime
                End If
            End If

        End If
        ' Subformations are removed from the last list entry down. RemoveSF drops the entry from
        ' this list and renumbers the others, so walking backward leaves each remaining position
        ' valid, and SFList(u) is reread on each pass to pick up the new numbers.
        If UnitObj(nr).SFCount > -1 Then
            u = UnitObj(nr).SFCount
            Do Until u < 0
                s = UnitObj(nr).SFList(u)
                RemoveSF(s)
                u = u - 1
            Loop
        End If
        UnitObj(nr).Kill()
        ' References to nr are cleared before the shift, so they cannot be mixed up with the unit
        ' that moves into slot nr.
        ChangeUnitNr(nr, -1, tgame, False, deleteRegimeMod)
        If nr < UnitCounter Then
            ' Shifting in ascending order rewrites references to u+1 as u only after references to
            ' u were already handled. With units 0..4 and nr = 1, units 2, 3 and 4 become 1, 2 and
            ' 3, and UnitCounter ends at 3.
            For u = nr To UnitCounter - 1
                UnitObj(u) = UnitObj(u + 1)
                ChangeUnitNr(u + 1, u, tgame, False, deleteRegimeMod)
            Next
        End If
        UnitCounter = UnitCounter - 1
        If UnitCounter < -1 Then UnitCounter = -1
        ' When the last unit goes, the counter is -1 and the array keeps its old size.
        If UnitCounter <> -1 Then
            ReDim Preserve UnitObj(UnitCounter)
        End If
    End Sub

    ''' <summary>
    ''' Rewrites every stored reference to unit index Oldnr as Newnr, and removes list entries for
    ''' it when Newnr is -1. skipmap skips the scan over every hex of every map, and
    ''' DeleteRegimeMode skips the AI plan and matrix references.
    ''' </summary>
    Public Sub ChangeUnitNr(Oldnr As Integer, Newnr As Integer, ByRef tgame As GameClass, skipmap As Boolean, Optional DeleteRegimeMode As Boolean = False)
        Dim u As Integer, t As Integer, s As Integer, z As Integer, i As Integer, o As Integer

        ' Editor selections that point at the unit follow it to its new index, or become -1.
        If Not IsNothing(tgame) Then
            If tgame.EditObj.UnitSelected > -1 Then
                If Oldnr = tgame.EditObj.UnitSelected Then
                    tgame.EditObj.UnitSelected = Newnr
                End If
            End If
            If tgame.EditObj.OrderUnit > -1 Then
                If Oldnr = tgame.EditObj.OrderUnit Then
                    tgame.EditObj.OrderUnit = Newnr
                End If
            End If
            If tgame.EditObj.OldUnit > -1 Then
                If Oldnr = tgame.EditObj.OldUnit Then
                    tgame.EditObj.OldUnit = Newnr
                End If
            End If
        End If
        ' Only on deletion are the unit's PreDef ids cleared from the ten SubParts slots of every
        ' historical unit.
        If UnitObj(Oldnr).PreDef > -1 And Newnr = -1 Then
            For i = 0 To HistoricalUnitCounter
                For o = 0 To 9
                    If HistoricalUnitObj(i).SubParts(o) = UnitObj(Oldnr).PreDef Then HistoricalUnitObj(i).SubParts(o) = -1
                Next
            Next
        End If
        If skipmap = False Then
            For z = 0 To MapCounter
                For t = 0 To MapObj(z).MapWidth
                    For s = 0 To MapObj(z).MapHeight
                        If t > -1 And s > -1 And z > -1 Then
                            If MapObj(z).HexObj(t, s).UnitCounter > -1 Then
                                For u = 0 To MapObj(z).HexObj(t, s).UnitCounter
                                    ' A hex lists a unit at most once here, so the loop stops at
                                    ' the first hit; it also has to stop after RemoveUnitFromList,
                                    ' because that changes the list being walked.
                                    If MapObj(z).HexObj(t, s).UnitList(u) = Oldnr Then
                                        If Newnr = -1 Then
                                            MapObj(z).HexObj(t, s).RemoveUnitFromList(Oldnr)
                                        Else
                                            MapObj(z).HexObj(t, s).UnitList(u) = Newnr
                                        End If
                                        Exit For
                                    End If
                                Next
                            End If
                        End If
                    Next
                Next
            Next
        End If
        ' Covers every unit-to-unit link: HQ, captured-HQ, carrier, passengers, attachment,
        ' transports and the unit's AI plan HQ.
        For u = 0 To UnitCounter
            If UnitObj(u).HQ = Oldnr Then UnitObj(u).HQ = Newnr
            If UnitObj(u).TempCapHQ = Oldnr Then UnitObj(u).TempCapHQ = Newnr
            If UnitObj(u).OnBoard = Oldnr Then UnitObj(u).OnBoard = Newnr
            If UnitObj(u).PassengerCounter > -1 Then
                For t = 0 To UnitObj(u).PassengerCounter
                    If UnitObj(u).PassengerList(t) = Oldnr Then
                        If Newnr = -1 Then
                            UnitObj(u).RemovePassenger(Oldnr)
                        Else
                            UnitObj(u).PassengerList(t) = Newnr
                        End If
                    End If
                Next
            End If

            If UnitObj(u).attachedTo = Oldnr Then UnitObj(u).attachedTo = Newnr
            If UnitObj(u).TransportCounter > -1 Then
                For t = 0 To UnitObj(u).TransportCounter
                    If UnitObj(u).TransportList(t) = Oldnr Then
                        If Newnr = -1 Then
                            UnitObj(u).RemoveTransport(Oldnr)
                        Else
                            UnitObj(u).TransportList(t) = Newnr
                        End If
                    End If
                Next
            End If

            If Not IsNothing(UnitObj(u).AIPlanRef) Then
                If UnitObj(u).AIPlanRef.HQ = Oldnr Then UnitObj(u).AIPlanRef.HQ = Newnr
            End If
        Next
        If DeleteRegimeMode = False Then
            If Not IsNothing(tgame) Then
                If Not IsNothing(tgame.AIObj) Then
                    For u = 0 To tgame.AIObj.TPlanCount
                        If Not IsNothing(tgame.AIObj.TPlanObj(u)) Then
                            If tgame.AIObj.TPlanObj(u).HQ = Oldnr Then tgame.AIObj.TPlanObj(u).HQ = Newnr
                        End If
                    Next
                End If

                ' The new AI keeps unit indices in fixed matrices whose entries 1 through 90 are
                ' checked.
                If tgame.Data.UseAI = 1 Then
                    For u = 1 To 90
                        If tgame.NewAIObj.MoveMatrixUnit(u) = Oldnr Then tgame.NewAIObj.MoveMatrixUnit(u) = Newnr
                        If tgame.NewAIObj.EnemyMatrixUnit(u) = Oldnr Then tgame.NewAIObj.EnemyMatrixUnit(u) = Newnr
                    Next
                End If
            End If
        End If
        ' Locations can also name a unit as their HQ.
        For u = 0 To LocCounter
            If LocObj(u).HQ = Oldnr Then
                LocObj(u).HQ = Newnr
            End If
        Next

    End Sub

    ''' <summary>
    ''' Appends a blank subformation, registers its index with unit unr, and returns that index.
    ''' </summary>
    Public Function AddSF(unr As Integer) As Integer
        SFCounter = SFCounter + 1

        ReDim Preserve SFObj(SFCounter)
        SFObj(SFCounter) = New SFClass(0S)
        SFObj(SFCounter).LoadSprites()
        UnitObj(unr).AddSF(SFCounter)

        Return SFCounter
    End Function

    ''' <summary>
    ''' Deletes subformation nr and moves every later one down one slot. MassChangeSFNr then
    ''' renumbers all unit lists in a single pass instead of one rename per shifted entry.
    ''' </summary>
    Public Sub RemoveSF(nr As Integer)
        Dim ai As Integer
        SFObj(nr).Kill()
        ChangeSFNr(nr, -1)
        If nr < SFCounter Then
            For ai = nr To SFCounter - 1
                SFObj(ai) = SFObj(ai + 1)
            Next
            ' With SFs 0..5 and nr = 2, slots 3..5 become 2..4 and every unit list entry of 3 or
            ' more is lowered by one.
            MassChangeSFNr(nr + 1)
        End If
        SFCounter = SFCounter - 1
        If SFCounter <> -1 Then
            ReDim Preserve SFObj(SFCounter)
        End If
    End Sub

    ''' <summary>
    ''' Lowers by one every unit subformation reference that is at or above FromNr; it assumes the
    ''' entry for the removed index is already gone.
    ''' </summary>
    Public Sub MassChangeSFNr(FromNr As Integer)
        Dim i As Integer, u As Integer
        If UnitCounter > -1 Then
            For i = 0 To UnitCounter
                If UnitObj(i).SFCount > -1 Then
                    For u = 0 To UnitObj(i).SFCount
                        If UnitObj(i).SFList(u) >= FromNr Then
                            UnitObj(i).SFList(u) = UnitObj(i).SFList(u) - 1
                        End If
                    Next
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Finds the one unit holding Oldnr and either renames the entry or drops it; it stops at the
    ''' first match because a subformation belongs to one unit.
    ''' </summary>
    Public Sub ChangeSFNr(Oldnr As Integer, Newnr As Integer)
        Dim i As Integer, u As Integer
        If UnitCounter > -1 Then
            For i = 0 To UnitCounter
                If UnitObj(i).SFCount > -1 Then
                    For u = 0 To UnitObj(i).SFCount
                        If UnitObj(i).SFList(u) = Oldnr Then
                            If Newnr = -1 Then
                                UnitObj(i).RemoveSF(Oldnr)
                            Else
                                UnitObj(i).SFList(u) = Newnr
                            End If
                            Exit Sub
                        End If
                    Next
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Finds a subformation type by library name and library id; returns its index or -1.
    ''' </summary>
    Public Function FindSFType(ByRef sft As SFTypeClass, libName As String, Optional thisIsHistoricalImport As Boolean = False) As Integer
        Dim q As Integer
        For q = 0 To SFTypeCounter
            If SFTypeObj(q).LibId.libSlot > -1 Then
                If LibraryObj(SFTypeObj(q).LibId.libSlot).name = libName Then
                    If thisIsHistoricalImport = True Then 'To fix that some documents were referencing the target lib-slot
                        If SFTypeObj(q).LibId.id = sft.LibId.id Then Return q
                    Else
                        ' Outside historical imports, the library id may match either the searched
                        ' type's own Id or its LibId.id.
                        If SFTypeObj(q).LibId.id = sft.Id Or SFTypeObj(q).LibId.id = sft.LibId.id Then Return q
                    End If
                End If
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Same search keyed directly by library name and library id.
    ''' </summary>
    Public Function FindSFType(libName As String, libId As Integer) As Integer
        Dim q As Integer
        For q = 0 To SFTypeCounter
            If SFTypeObj(q).LibId.libSlot > -1 Then
                If LibraryObj(SFTypeObj(q).LibId.libSlot).name = libName Then
                    If SFTypeObj(q).LibId.id = libId Then Return q
                End If
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Picks among all types matching the library name and id, favouring those whose SFTypeVar(7)
    ''' equals buildGround. A match gets weight 10000 and a mismatch 10, so with one of each the
    ''' matching type wins about 99.9% of the time. buildGround below 1 gives every candidate weight
    ''' 10000.
    ''' </summary>
    Public Function FindSFTypeAlien(libName As String, libId As Integer, buildGround As Integer) As Integer
        Dim tSFTypeNr As Integer = -1
        Dim i As Integer
        Dim sl As New SimpleList
        For i = 0 To SFTypeCounter
            If SFTypeObj(i).LibId.libSlot > -1 Then
                If LibraryObj(SFTypeObj(i).LibId.libSlot).name = libName Then
                    If SFTypeObj(i).LibId.id = libId Then
                        tSFTypeNr = i
                        If SFTypeObj(i).SFTypeVar(7) = buildGround Or buildGround < 1 Then
                            sl.AddWeight(i, 10000, 0, 0, 0, 0, 0, True, False, False)
                        Else
                            sl.AddWeight(i, 10, 0, 0, 0, 0, 0, True, False, False)
                        End If
                    End If
                End If
            End If
        Next
        ' Returns -1 when no type matched.
        If sl.Counter > -1 Then
            Return sl.GetRandomIdbasedOnWeight
        Else
            If tSFTypeNr > -1 Then
                Return tSFTypeNr
            Else
                Return -1
            End If
        End If
    End Function

    ''' <summary>
    ''' Appends a new subformation type with a fresh unique Id. Outside temporary use, once play has
    ''' started, it also widens each regime's per-type statistics to cover it.
    ''' </summary>
    Public Sub AddSFType(Optional temporary As Boolean = False)
        Dim t As Integer, i As Integer, x As Integer
        Dim a0(,) As Object, a1(,) As Object, a2(,) As Object
        Dim a3() As Object
        SFTypeCounter = SFTypeCounter + 1

        ReDim Preserve SFTypeObj(SFTypeCounter)
        SFTypeObj(SFTypeCounter) = New SFTypeClass(0S, LandscapeTypeCounter, ResearchCounter)
        SFTypeObj(SFTypeCounter).LoadSprites()
        ' ReDim Preserve can only resize the last dimension, so the kill, loss and present tables
        ' are copied out, reallocated one type wider, and copied back; the new type's row stays
        ' zero.
        If Round > 0 And temporary = False Then
            ReDim a0(SFTypeCounter, Round + 1)
            ReDim a1(SFTypeCounter, Round + 1)
            ReDim a2(SFTypeCounter, Round + 1)
            ReDim a3(SFTypeCounter)
            For x = 0 To RegimeCounter
                For i = 0 To RegimeObj(x).SKills.GetUpperBound(0)
                    For t = 0 To Round + 1
                        a0(i, t) = RegimeObj(x).SKills(i, t)
                        a1(i, t) = RegimeObj(x).SLoss(i, t)
                        a2(i, t) = RegimeObj(x).SPresent(i, t)
                    Next
                    a3(i) = RegimeObj(x).SASKilled(i)
                Next
                ReDim RegimeObj(x).SKills(SFTypeCounter, Round + 1)
                ReDim RegimeObj(x).SLoss(SFTypeCounter, Round + 1)
                ReDim RegimeObj(x).SPresent(SFTypeCounter, Round + 1)
                ReDim RegimeObj(x).SASKilled(SFTypeCounter)
                For i = 0 To SFTypeCounter - 1
                    For t = 0 To Round + 1
                        RegimeObj(x).SKills(i, t) = CType(a0(i, t), Integer)
                        RegimeObj(x).SLoss(i, t) = CType(a1(i, t), Integer)
                        RegimeObj(x).SPresent(i, t) = CType(a2(i, t), Integer)
                    Next
                    RegimeObj(x).SASKilled(i) = CType(a3(i), Integer)
                Next
            Next
        End If
        ' The new Id is one more than the highest Id seen, counting the stored counter: with
        ' counter 4 and Ids 3 and 7 it becomes 8.
        For x = 0 To SFTypeCounter
            If SFTypeObj(x).Id >= SFTypeIdCounter Then SFTypeIdCounter = SFTypeObj(x).Id
        Next
        SFTypeIdCounter = SFTypeIdCounter + 1
        SFTypeObj(SFTypeCounter).Id = SFTypeIdCounter
    End Sub

    ''' <summary>
    ''' Deletes a subformation type, including every subformation of that type, then shifts later
    ''' types down and renumbers references to each one.
    ''' </summary>
    Public Sub RemoveSFType(nr As Integer)
        Dim i As Integer
        SFTypeObj(nr).Kill()
        ' Runs while slot nr still holds the removed type, because ChangeSFTypeNr reads that
        ' slot's library id to match library variables.
        ChangeSFTypeNr(nr, -1)
        If nr < SFTypeCounter Then
            For i = nr To SFTypeCounter - 1
                SFTypeObj(i) = SFTypeObj(i + 1)
                ChangeSFTypeNr(i + 1, i)
            Next
        End If
        SFTypeCounter = SFTypeCounter - 1
        If SFTypeCounter <> -1 Then
            ReDim Preserve SFTypeObj(SFTypeCounter)
        End If
    End Sub

    ''' <summary>
    ''' Rewrites references to type index Oldnr as Newnr across string lists, library variables,
    ''' subformations, research, item types and other types; with Newnr = -1 it deletes dependent
    ''' variables and subformations.
    ''' </summary>
    Public Sub ChangeSFTypeNr(Oldnr As Integer, Newnr As Integer)
        Dim u As Integer, i As Integer, s As Integer, o As Integer

        For o = 0 To StringListCounter
            For u = 0 To StringListObj(o).Width
                For s = 0 To StringListObj(o).Length
                    ' String list cells in columns typed as type ids hold the index as text, so
                    ' they are parsed, remapped and written back.
                    If StringListObj(o).ColValueType(u) = NewEnums.LibVarValueType.SFTypeId And StringListObj(o).Data(s, u).Length > 0 Then
                        i = CInt(Val(StringListObj(o).Data(s, u)))
                        If i = Oldnr Then i = Newnr
                        StringListObj(o).Data(s, u) = i.ToString
                    End If
                Next
            Next
        Next

        ' Loops run backward because RemoveLibVar and RemoveSF shrink the arrays being walked.
        ' Variables attached to a type match it by library slot and id, not by array index.
        For o = LibVarCounter To 0 Step -1
            If LibVarObj(o).type = NewEnums.LibVarType.SFtype And LibVarObj(o).instanceId.id = SFTypeObj(Oldnr).LibId.id And LibVarObj(o).instanceId.libSlot = SFTypeObj(Oldnr).LibId.libSlot Then
                If Newnr = -1 Then
                    RemoveLibVar(o)
                Else
                    LibVarObj(o).instanceId.id = SFTypeObj(Newnr).LibId.id
                End If
            End If
        Next
        For o = LibVarCounter To 0 Step -1
            ' Variables whose value is a type index are matched by that index.
            If LibVarObj(o).instanceId.id > -1 And LibVarObj(o).valueType = NewEnums.LibVarValueType.SFTypeId And LibVarObj(o).value = Oldnr Then
                If Newnr = -1 Then
                    RemoveLibVar(o)
                Else
                    LibVarObj(o).value = Newnr
                End If
            End If
        Next

        For o = SFCounter To 0 Step -1
            If SFObj(o).Type = Oldnr Then
                If Newnr = -1 Then
                    RemoveSF(o)
                Else
                    SFObj(o).Type = Newnr
                End If
            End If
        Next
        ' For research pictures, item types, data sources, upgrade targets and art types the
        ' reference simply becomes Newnr, which is -1 on deletion.
        For o = ResearchCounter To 0 Step -1
            If ResearchObj(o).SFTypePic = Oldnr Then
                ResearchObj(o).SFTypePic = Newnr
            End If
        Next
        For o = ItemTypeCounter To 0 Step -1
            If ItemTypeObj(o).IsSFType = Oldnr Then
                ItemTypeObj(o).IsSFType = Newnr
            End If
        Next
        For o = SFTypeCounter To 0 Step -1
            If SFTypeObj(o).CopyDataFrom = Oldnr Then
                SFTypeObj(o).CopyDataFrom = Newnr
            End If
        Next
        For o = SFTypeCounter To 0 Step -1
            If SFTypeObj(o).UpgradeToo = Oldnr Then
                SFTypeObj(o).UpgradeToo = Newnr
            End If
            If SFTypeObj(o).ArtSFType = Oldnr Then
                SFTypeObj(o).ArtSFType = Newnr
            End If
        Next
    End Sub

    Public Sub ThreadBlock()

    End Sub

    Public Sub ThreadRelease()

    End Sub

    ''' <summary>
    ''' Adds a landscape type and gives every subformation type a matching column with neutral
    ''' values: attack and defence modifiers of 1 and extra recon of 0.
    ''' </summary>
    Public Sub AddLandscapeType()
        Dim t As Integer
        LandscapeTypeCounter = LandscapeTypeCounter + 1

        ReDim Preserve LandscapeTypeObj(LandscapeTypeCounter)
        LandscapeTypeObj(LandscapeTypeCounter) = New LandscapeTypeClass(0S)
        LandscapeTypeObj(LandscapeTypeCounter).LoadSprites()
        For t = 0 To SFTypeCounter
            ReDim Preserve SFTypeObj(t).CombatModAtt(LandscapeTypeCounter)
            ReDim Preserve SFTypeObj(t).CombatModDef(LandscapeTypeCounter)
            ReDim Preserve SFTypeObj(t).ExtraRecon(LandscapeTypeCounter)
            SFTypeObj(t).CombatModAtt(LandscapeTypeCounter) = 1
            SFTypeObj(t).CombatModDef(LandscapeTypeCounter) = 1
            SFTypeObj(t).ExtraRecon(LandscapeTypeCounter) = 0
        Next
    End Sub

    ''' <summary>
    ''' Deletes landscape type nr, moving later types down and renumbering them everywhere, then
    ''' shifts and trims each subformation type's per-landscape columns.
    ''' </summary>
    Public Sub RemoveLandscapeType(nr As Integer)
        Dim t As Integer, s As Integer, z As Integer, u As Integer
        LandscapeTypeObj(nr).Kill()
        ChangeLandscapeNr(nr, -1)
        If nr < LandscapeTypeCounter Then
            For t = nr To LandscapeTypeCounter - 1
                LandscapeTypeObj(t) = LandscapeTypeObj(t + 1)
                ChangeLandscapeNr(t + 1, t)
            Next
        End If
        ' Columns are shifted before the counter drops, so the loop still reaches the old last
        ' column.
        For u = 0 To SFTypeCounter
            If nr < LandscapeTypeCounter Then
                For t = nr To LandscapeTypeCounter - 1
                    SFTypeObj(u).CombatModAtt(t) = SFTypeObj(u).CombatModAtt(t + 1)
                    SFTypeObj(u).CombatModDef(t) = SFTypeObj(u).CombatModDef(t + 1)
                    SFTypeObj(u).ExtraRecon(t) = SFTypeObj(u).ExtraRecon(t + 1)
                Next
            End If
        Next

        LandscapeTypeCounter = LandscapeTypeCounter - 1
        For u = 0 To SFTypeCounter
            If LandscapeTypeCounter > -1 Then
                ReDim Preserve SFTypeObj(u).CombatModAtt(LandscapeTypeCounter)
                ReDim Preserve SFTypeObj(u).CombatModDef(LandscapeTypeCounter)
                ReDim Preserve SFTypeObj(u).ExtraRecon(LandscapeTypeCounter)
            End If
        Next

        If LandscapeTypeCounter <> -1 Then
            ReDim Preserve LandscapeTypeObj(LandscapeTypeCounter)
        End If

        ' Hexes whose landscape was removed were set to -1 and now fall back to type 0. With types
        ' 0..3 and nr = 1, such hexes become 0, while 2 and 3 become 1 and 2.
        For z = 0 To MapCounter
            For t = 0 To MapObj(z).MapWidth
                For s = 0 To MapObj(z).MapHeight
                    If MapObj(z).HexObj(t, s).LandscapeType = -1 Then
                        MapObj(z).HexObj(t, s).LandscapeType = 0
                    End If
                Next
            Next
        Next

    End Sub

    ''' <summary>
    ''' Rewrites references to landscape index Oldnr as Newnr in string lists, library variables,
    ''' hexes, location types and other landscape types. With Newnr = -1 it clears linked sprites
    ''' and removes variables and overrides.
    ''' </summary>
    Public Sub ChangeLandscapeNr(Oldnr As Integer, Newnr As Integer)
        Dim u As Integer, i As Integer, s As Integer, z As Integer, ox As Integer

        For z = 0 To StringListCounter
            For u = 0 To StringListObj(z).Width
                For s = 0 To StringListObj(z).Length
                    If StringListObj(z).ColValueType(u) = NewEnums.LibVarValueType.LandscapeId And StringListObj(z).Data(s, u).Length > 0 Then
                        i = CInt(Val(StringListObj(z).Data(s, u)))
                        If i = Oldnr Then i = Newnr
                        StringListObj(z).Data(s, u) = i.ToString
                    End If
                Next
            Next
        Next

        For z = LibVarCounter To 0 Step -1
            ' Unlike type variables, landscape variables store the landscape index itself as their
            ' instance id.
            If LibVarObj(z).type = NewEnums.LibVarType.Landscape And LibVarObj(z).instanceId.id = Oldnr Then
                If Newnr = -1 Then
                    RemoveLibVar(z)
                Else
                    LibVarObj(z).instanceId.id = Newnr
                End If
            End If
        Next
        For z = LibVarCounter To 0 Step -1
            If LibVarObj(z).instanceId.id > -1 And LibVarObj(z).valueType = NewEnums.LibVarValueType.LandscapeId And LibVarObj(z).value = Oldnr Then
                If Newnr = -1 Then
                    RemoveLibVar(z)
                Else
                    LibVarObj(z).value = Newnr
                End If
            End If
        Next

        For z = 0 To MapCounter
            For u = 0 To MapObj(z).MapWidth
                For s = 0 To MapObj(z).MapHeight
                    ' Base and special landscapes on a hex are checked separately; on deletion the
                    ' matching sprite number is reset to 0.
                    If MapObj(z).HexObj(u, s).LandscapeType = Oldnr Then
                        MapObj(z).HexObj(u, s).LandscapeType = Newnr
                        If Newnr = -1 Then
                            MapObj(z).HexObj(u, s).SpriteNr = 0
                        End If
                    End If
                    If MapObj(z).HexObj(u, s).SpecialType = Oldnr Then
                        MapObj(z).HexObj(u, s).SpecialType = Newnr
                        If Newnr = -1 Then
                            MapObj(z).HexObj(u, s).SpecialSprite = 0
                        End If
                    End If
                Next
            Next
        Next
        For u = 0 To LocTypeCounter
            If LocTypeObj(u).OverdrawLTNr = Oldnr Then
                LocTypeObj(u).OverdrawLTNr = Newnr
                If Newnr = -1 Then
                    LocTypeObj(u).OverdrawSpriteNr = 0
                End If
            End If
        Next
        For z = 0 To LandscapeTypeCounter
            ' Both override lists are walked backward because RemoveOverride and RemoveOverride2
            ' shorten them.
            For ox = LandscapeTypeObj(z).OverridesCount To 0 Step -1
                If LandscapeTypeObj(z).OverridesType(ox) = Oldnr Then
                    If Newnr = -1 Then
                        LandscapeTypeObj(z).RemoveOverride(ox)
                    Else
                        LandscapeTypeObj(z).OverridesType(ox) = Newnr
                    End If
                End If
            Next
            For ox = LandscapeTypeObj(z).OverridesCount2 To 0 Step -1
                If LandscapeTypeObj(z).OverridesType2(ox) = Oldnr Then
                    If Newnr = -1 Then
                        LandscapeTypeObj(z).RemoveOverride2(ox)
                    Else
                        LandscapeTypeObj(z).OverridesType2(ox) = Newnr
                    End If
                End If
            Next
        Next
        For z = 0 To LandscapeTypeCounter
            If LandscapeTypeObj(z).ExtraExterior = Oldnr Then
                LandscapeTypeObj(z).ExtraExterior = Newnr
            End If
            If LandscapeTypeObj(z).OverridesCount > -1 Then
                For ox = LandscapeTypeObj(z).OverridesCount To 0 Step -1
                    If LandscapeTypeObj(z).OverridesType(ox) = Oldnr Then
                        If Newnr = -1 Then
                            LandscapeTypeObj(z).RemoveOverride(ox)
                        Else
                            LandscapeTypeObj(z).OverridesType(ox) = Newnr
                        End If
                    End If
                Next
            End If
        Next
    End Sub

End Class
