' Evaluates event-script conditions and carries out event-script actions against the shared game
' data, reading and writing game.Data through the global game object. GetVarValue turns a command
' operand (a mode code plus one or two arguments) into a string, and the Check functions each
' return one value such as the turn, a hex owner, a relation flag or summed unit power.
' ExecHardcodedDC dispatches on a numeric mode to routines that write a per-regime loss report
' into a temp string, prune string-list rows when enemy units come near, and set up or toggle
' variant options held in game slots. The variant routines share state: Initialize fills
' game.Data.Variants and VariantEvent for each variant row, and Click later reads those slot
' numbers, so Initialize must run first.
Partial Public Class EventRelatedClass
    
    ''' <summary>
    ''' Reads the mode code from column 1+dataplus of the given item and its arguments from the
    ''' following columns, so one command row can hold several operands offset by dataplus. Numeric
    ''' results pass through Str and then Trim to drop the leading space Str gives non-negative
    ''' numbers, e.g. a temp variable holding 5 yields "5", not " 5". Any mode not handled below
    ''' returns the string "-1".
    ''' </summary>
    Function GetVarValue(ByVal enr As Integer, ByVal linenr As Integer, ByVal itemnr As Integer, ByVal dataplus As Integer) As String
        Dim ccmd As CommandClass = game.Data.EventObj(enr).CommandList(linenr)
        ' Mode 1 reads TempVar at the index in column 2+dataplus; mode 2 reads a regime slot with
        ' the regime in column 2 and the slot in column 3; mode 3 reads a game slot.
        If CInt(Val(ccmd.Data(itemnr, 1 + dataplus))) = 1 Then
            Return Trim(Str(game.Data.TempVar(Val(ccmd.Data(itemnr, 2 + dataplus)))))
        ElseIf CInt(Val(ccmd.Data(itemnr, 1 + dataplus))) = 2 Then
            Return Trim(Str(game.Data.RegimeObj(Val(ccmd.Data(itemnr, 2 + dataplus))).RegimeSlot(Val(ccmd.Data(itemnr, 3 + dataplus)))))
        ElseIf CInt(Val(ccmd.Data(itemnr, 1 + dataplus))) = 3 Then
            Return Trim(Str(game.Data.GameSlot(Val(ccmd.Data(itemnr, 2 + dataplus)))))
        ElseIf CInt(Val(ccmd.Data(itemnr, 1 + dataplus))) = 4 Then
            ' Modes 4 to 6 all return the stored argument itself rather than looking anything up.
            Return Trim(Str(ccmd.Data(itemnr, 2 + dataplus)))
        ElseIf CInt(Val(ccmd.Data(itemnr, 1 + dataplus))) = 5 Then
            Return Trim(Str(ccmd.Data(itemnr, 2 + dataplus)))
        ElseIf CInt(Val(ccmd.Data(itemnr, 1 + dataplus))) = 6 Then
            Return Trim(Str(ccmd.Data(itemnr, 2 + dataplus)))
        ElseIf CInt(Val(ccmd.Data(itemnr, 1 + dataplus))) = 7 Then
            ' Mode 7 returns the RealTempString at the index held in the argument column, while
            ' mode 8 returns the argument text without numeric conversion.
            Return game.Data.RealTempString(ccmd.Data(itemnr, 2 + dataplus))
        ElseIf CInt(Val(ccmd.Data(itemnr, 1 + dataplus))) = 8 Then
            Return ccmd.Data(itemnr, 2 + dataplus) 'basic string
        Else
            ccmd = Nothing
            Return "-1"
        End If
    End Function

    Function CheckTurn(ByVal data1 As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        'checks turn
        Return game.Data.Turn
    End Function

    ''' <summary>
    ''' Returns -1 when x or y is negative or greater than the MapWidth or MapHeight of the map
    ''' chosen by game.EditObj.EventMap; otherwise returns the regime stored on that hex.
    ''' </summary>
    Function CheckHexOwner(ByVal x As Integer, ByVal y As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        'checks hex owner
        If x < 0 Or y < 0 Or x > game.Data.MapObj(game.EditObj.EventMap).MapWidth Or y > game.Data.MapObj(game.EditObj.EventMap).MapHeight Then
            Return -1
        Else
            Return game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime
        End If
    End Function

    Function CheckRound(ByVal data1 As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        'checks round
        Return game.Data.Round
    End Function
    Function CheckRegimeMorale(ByVal regnr As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        'checks morale
        Return game.Data.RegimeObj(regnr).BaseMorale
    End Function

    Function CheckWinner(ByVal regnr As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        Return game.Data.Winner
    End Function

    ''' <summary>
    ''' Returns 1 only when the relation value between the two regimes is 0, and 0 for any other
    ''' value; CheckPeace does the same for the value 1.
    ''' </summary>
    Function CheckWar(ByVal regnr As Integer, ByVal withregnr As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        If game.Data.RegimeObj(regnr).RegimeRel(withregnr) = 0 Then Return 1
        Return 0
    End Function

    Function CheckPeace(ByVal regnr As Integer, ByVal withregnr As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As Integer
        If game.Data.RegimeObj(regnr).RegimeRel(withregnr) = 1 Then Return 1
        Return 0
    End Function

    Function CheckRegimeName(ByVal regnr As Integer, ByVal withregnr As Integer, ByVal data3 As Integer, ByVal data4 As Integer) As String
        Return game.Data.RegimeObj(regnr).Name
    End Function

    ''' <summary>
    ''' Sums PowerPts times Qty over each subformation whose People equals notpplnr, counting units
    ''' on hexes owned by regnr whose AreaCode in slot areaslot equals areacode. The loops run to
    ''' the counters inclusively, so a hex with UnitCounter -1 adds nothing. Example: a matching
    ''' subformation of Qty 3 whose type is worth 4 power points adds 12.
    ''' </summary>
    Function CheckUnitsFrom(ByVal areaslot As Integer, ByVal areacode As Integer, ByVal regnr As Integer, ByVal notpplnr As Integer) As Integer
        Dim totpow As Integer = 0
        For x As Integer = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For y As Integer = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime = regnr Then
                    If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).AreaCode(areaslot) = areacode Then
                        For uc As Integer = 0 To game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitCounter
                            Dim unr As Integer = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).UnitList(uc)
                            For usf As Integer = 0 To game.Data.UnitObj(unr).SFCount
                                Dim sfnr As Integer = game.Data.UnitObj(unr).SFList(usf)
                                If game.Data.SFObj(sfnr).People = notpplnr Then totpow += game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).PowerPts * game.Data.SFObj(sfnr).Qty
                            Next
                        Next
                    End If
                End If
            Next
        Next
        Return totpow
    End Function

    ''' <summary>
    ''' When dat2 is -1 or lower, dat3 and dat4 are written to all 100 target entries, 0 to 99;
    ''' otherwise only entry dat2 changes.
    ''' </summary>
    Sub ExecSFTypeFav(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        If dat2 > -1 Then
            game.Data.SFTypeObj(dat1).FavTarget(dat2) = dat3
            game.Data.SFTypeObj(dat1).FavArtTarget(dat2) = dat4
        Else
            For uc As Integer = 0 To 99
                game.Data.SFTypeObj(dat1).FavTarget(uc) = dat3
                game.Data.SFTypeObj(dat1).FavArtTarget(uc) = dat4
            Next
        End If
    End Sub

    ''' <summary>
    ''' dat picks the table: 1 reads FavTarget, 2 reads FavArtTarget; any other value reaches the
    ''' end without a Return, so the function gives the Integer default 0.
    ''' </summary>
    Function CheckSFTypeFav(ByVal nr As Integer, ByVal tar As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer
        If dat = 1 Then
            Return game.Data.SFTypeObj(nr).FavTarget(tar)
        ElseIf dat = 2 Then
            Return game.Data.SFTypeObj(nr).FavArtTarget(tar)
        End If
    End Function


    ''' <summary>
    ''' Follows the same single-entry versus all-100-entries rule as ExecSFTypeFav, applied to
    ''' AttackArt with the value dat3.
    ''' </summary>
    Sub ExecSFTypeArtPower(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        If dat2 > -1 Then
            game.Data.SFTypeObj(dat1).AttackArt(dat2) = dat3
        Else
            For uc As Integer = 0 To 99
                game.Data.SFTypeObj(dat1).AttackArt(uc) = dat3
            Next
        End If
    End Sub

    ''' <summary>
    ''' Only strings longer than one character are applied, so an empty or single-character argument
    ''' keeps the old name or model name. A new name is also copied to the linked item type when
    ''' ModelItemType is above -1.
    ''' </summary>
    Sub ExecSFTypeSetName(ByVal dat1 As Integer, ByVal dat2 As String, ByVal dat3 As String, ByVal dat4 As Integer, ByVal datastring As String)
        If dat2.Length > 1 Then game.Data.SFTypeObj(dat1).Name = dat2
        If dat3.Length > 1 Then game.Data.SFTypeObj(dat1).ModelName = dat3
        If dat2.Length > 1 Then
            If game.Data.SFTypeObj(dat1).ModelItemType > -1 Then
                game.Data.ItemTypeObj(game.Data.SFTypeObj(dat1).ModelItemType).Name = game.Data.SFTypeObj(dat1).Name
            End If
        End If
    End Sub

    ''' <summary>
    ''' Dispatches on the numeric value of dat1; modes 1 to 11 call the routines below with dat2 and
    ''' dat3 converted as each needs, and any other mode does nothing. Mode 4 passes -1 as the
    ''' second argument whatever dat3 holds.
    ''' </summary>
    Sub ExecHardcodedDC(ByVal dat1 As String, ByVal dat2 As String, ByVal dat3 As String, ByVal dat4 As String, ByVal datastring As String)
        Dim modenr As Integer = Val(dat1)
        If modenr = 1 Then
            ExecHardcodedDC_VRWeatherLibrary(dat2, Val(dat3))
        ElseIf modenr = 2 Then
            'used with vr operational library
            ExecHardcodedDC_OperationalCard_PreEvent(dat2, Val(dat3))
        ElseIf modenr = 3 Then
            'used with vr operational library
            ExecHardcodedDC_OperationalCard_PlayCard(dat2, Val(dat3))
        ElseIf modenr = 4 Then
            'used with vr operational library
            ExecHardcodedDC_OperationalCard_Assign(dat2, -1)
        ElseIf modenr = 5 Then
            ExecHardcodedDC_Variant_Initialize(dat2)
        ElseIf modenr = 6 Then
            ExecHardcodedDC_Variant_Click(dat2, Val(dat3))
        ElseIf modenr = 7 Then
            ExecHardcodedDC_UnitToTable_Remove(dat2)
        ElseIf modenr = 8 Then
            ExecHardcodedDC_UnitToTable_PreEvent(dat2, Val(dat3))
        ElseIf modenr = 9 Then
            ExecHardcodedDC_UnitToTable_PlayCard(dat2, Val(dat3))
        ElseIf modenr = 10 Then
            ExecHardcodedDC_APReductionTable_EnemyDistance(Val(dat2))
        ElseIf modenr = 11 Then
            ExecHardcodedDC_WriteLossesInRealTempString(Val(dat2), Val(dat3))
        End If
    End Sub

    
    ''' <summary>
    ''' Appends a loss report to the RealTempString at index realTempStrSlot, starting on a new line
    ''' when that string already has text. The first pass sums SLoss per subformation type over
    ''' rounds 1 to the current round for each awake regime, and the second pass writes the text.
    ''' </summary>
    Sub ExecHardcodedDC_WriteLossesInRealTempString(ByVal mode As Integer, ByVal realTempStrSlot As Integer)
        Dim g As Integer = realTempStrSlot
        Dim rt As String = game.Data.RealTempString(g)
        If rt.Length > 0 Then rt += vbCrLf
        ' One list per regime index; sleeping regimes keep an empty list so the second loop can
        ' index every entry.
        Dim slist(game.Data.RegimeCounter + 1) As SimpleList
        For uk As Integer = 0 To game.Data.RegimeCounter
            slist(uk) = New SimpleList
            If game.Data.RegimeObj(uk).Sleep = False Then
                For ut As Integer = 0 To game.Data.SFTypeCounter
                    Dim losses As Integer = 0
                    For uu As Integer = 1 To game.Data.Round
                        losses += game.Data.RegimeObj(uk).SLoss(ut, uu)
                    Next
                    If losses > 0 Then
                        ' Data1 holds the raw summed loss count; the weight, losses times Ratio,
                        ' only decides the sort order, and the reverse sort lists the heaviest
                        ' types first.
                        slist(uk).AddWeight(ut, losses * game.Data.SFTypeObj(ut).Ratio, losses, 0, 0, 0, 0, True, False, False)
                    End If
                Next
            End If
            slist(uk).ReverseSortHighSpeed(False)
        Next
        ' Writes a header for each awake regime, then one line per type. Example: 10 losses of a
        ' type with Ratio 2 and PowerPts 3 prints "20x Name (PowPts=30)" and adds 30 to the regime
        ' total.
        For uk As Integer = 0 To game.Data.RegimeCounter
            If game.Data.RegimeObj(uk).Sleep = False Then
                rt += vbCrLf
                rt += (game.Data.RegimeObj(uk).Name + " Losses:").ToUpper + vbCrLf
                Dim totloss As Integer = 0
                Dim totpow As Integer = 0
                Dim wrotedata As Boolean = False
                For ut As Integer = 0 To slist(uk).Counter
                    Dim loss As Integer = 0
                    Dim pow As Integer = 0
                    loss += slist(uk).Data1(ut) * game.Data.SFTypeObj(slist(uk).Id(ut)).Ratio
                    pow += slist(uk).Data1(ut) * game.Data.SFTypeObj(slist(uk).Id(ut)).PowerPts
                    totloss += loss
                    totpow += pow
                    If loss > 0 Then
                        wrotedata = True
                        rt += loss.ToString + "x " + game.Data.SFTypeObj(slist(uk).Id(ut)).Name + " (PowPts=" + pow.ToString + ")" + vbCrLf
                    End If
                Next
                ' Shown when no type had a positive scaled loss, which includes the empty-list
                ' case.
                If wrotedata = False Then rt += "No losses" + vbCrLf
                rt += "Total losses in power points=" + totpow.ToString + vbCrLf
            End If
        Next
        game.Data.RealTempString(g) = rt
    End Sub
    
    ''' <summary>
    ''' Scans the string list whose ID is passed in slot and removes each row scheduled for the
    ''' current turn once an enemy unit is found within reach of the row's unit or its HQ-chain
    ''' subordinates. Neighbour data in DC2AIObj is created first if it does not exist yet.
    ''' </summary>
    Sub ExecHardcodedDC_APReductionTable_EnemyDistance(ByVal slot As Integer)
        If IsNothing(game.DC2AIObj.TempHexNeighbour) Then game.DC2AIObj.SetTempHexNeighbours()
        ' The parameter arrives as a list ID and is replaced by that list's index in
        ' StringListObj.
        slot = game.HandyFunctionsObj.GetStringListByID(slot)
        Dim exeid As Integer
        Dim id As Integer
        Dim delayturns As Integer
        Dim randomap As Integer
        ' Walks rows from last to first so that RemoveRow does not shift rows not yet visited.
        ' Column 0 holds the turn the row applies to, column 1 a historical unit ID, and columns 8
        ' and 9 a fixed and a random delay.
        For uz As Integer = game.Data.StringListObj(slot).Length To 0 Step -1
            exeid = Val(game.Data.StringListObj(slot).Data(uz, 0))
            id = Val(game.Data.StringListObj(slot).Data(uz, 1))
            delayturns = Val(game.Data.StringListObj(slot).Data(uz, 8))
            randomap = Val(game.Data.StringListObj(slot).Data(uz, 9))
            If exeid = game.Data.Turn Then
                ' Rows whose two delays sum to 0 or less are never removed here.
                If delayturns + randomap > 0 Then
                    Dim submit As Boolean = False
                    If randomap > 0 Then
                        ' Random.Next excludes its upper bound, so this adds 0 to randomap
                        ' inclusive; e.g. delayturns 1 and randomap 2 give a final delay of 1 to
                        ' 3.
                        delayturns += DrawMod.RandyNumber.Next(0, randomap + 1)
                    End If
                    Dim unr As Integer = game.HandyFunctionsObj.GetUnitByHistorical(id)
                    Dim ai As AIMatrix = New AIMatrix(game.DC2AIObj)
                    ai.SetAllValuesTo(0)
                    ' Seeds the matrix with 1 on the hex of the resolved unit and on the hex of
                    ' each non-predefined unit of the current regime that lies in its HQ chain.
                    For tu As Integer = 0 To game.Data.UnitCounter
                        If game.Data.UnitObj(tu).PreDef = -1 And game.Data.UnitObj(tu).Regime = game.Data.Turn Then
                            If game.HandyFunctionsObj.IsUnitInHQChain(tu, unr) Or tu = unr Then
                                ai.Value(game.Data.UnitObj(tu).X, game.Data.UnitObj(tu).Y) = 1
                            End If
                        End If
                    Next
                    ' Expands the seeds up to delayturns+1 steps; the scan below then checks only
                    ' hexes on map 0 whose value lies from 1 to delayturns+1.
                    ai.ExpandAllNonZeroValuesForAnyRegime(delayturns + 1)
                    For tux As Integer = 0 To game.Data.MapObj(0).MapWidth
                        For tuy As Integer = 0 To game.Data.MapObj(0).MapHeight
                            If ai.Value(tux, tuy) > 0 And ai.Value(tux, tuy) <= delayturns + 1 Then
                                If game.Data.MapObj(0).HexObj(tux, tuy).UnitCounter > -1 Then
                                    ' Only the first unit on a hex decides whether it is hostile,
                                    ' and one hostile hex in range is enough to remove the row.
                                    If game.Data.UnitObj(game.Data.MapObj(0).HexObj(tux, tuy).UnitList(0)).Regime <> game.Data.Turn Then
                                        submit = True
                                    End If
                                End If
                            End If
                        Next
                    Next
                    If submit = True Then
                        game.Data.StringListObj(slot).RemoveRow(uz)
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Loads the variant rows from the list that CheckStringlistID gives for libName and 75, binds
    ''' each named row to a game slot and runs a script from vr_logic_lib for it. The 12 Variants
    ''' and VariantEvent entries are cleared to -1 first, and row uc is stored at index uc.
    ''' </summary>
    Sub ExecHardcodedDC_Variant_Initialize(ByVal libName As String)
        Dim varlist As Integer = Val(game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 75, 0, 0)))
        Dim vr_logic_lib As Integer = Val(game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("vr_logic_lib", 1, 0, 0)))
        Dim vr_logic_script As Integer = Val(game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("vr_logic_lib", 5, 0, 0)))
        Dim varname As String
        Dim defaultval As Integer
        Dim varid As String
        Dim vartab As String
        Dim vargroup As String
        Dim varspecial As String
        Dim varorder As Integer
        Dim varset As Integer
        ' Indexed by a row's order value; marks orders whose variant starts enabled, so later
        ' disabled rows of the same order skip their script.
        Dim tendisabled(9999) As Boolean
        For x As Integer = 0 To 11
            game.Data.VariantEvent(x) = -1
            game.Data.Variants(x) = -1
        Next
        Dim eventnr As Integer = game.Data.FindEvent2("VR Basic Lib", 149)
        If game.Data.StringListObj(varlist).Length >= 0 Then
            For uc As Integer = 0 To game.Data.StringListObj(varlist).Length
                varname = game.Data.StringListObj(varlist).Data(uc, 0)
                defaultval = Val(game.Data.StringListObj(varlist).Data(uc, 1))
                varid = game.Data.StringListObj(varlist).Data(uc, 2)
                vartab = game.Data.StringListObj(varlist).Data(uc, 3)
                vargroup = game.Data.StringListObj(varlist).Data(uc, 4)
                varspecial = game.Data.StringListObj(varlist).Data(uc, 5)
                varorder = Val(game.Data.StringListObj(varlist).Data(uc, 6))
                varset = Val(game.Data.StringListObj(varlist).Data(uc, 7))
                ' Rows whose name has one character or fewer are skipped.
                If varname.Length > 1 Then
                    Dim gslot As Integer = -1
                    ' Reuses the game slot already carrying this name among the 400 slots,
                    ' otherwise takes the first slot whose name is empty or contains "empty" in
                    ' any case; if neither exists the row is left unbound.
                    For uty As Integer = 0 To 399
                        If game.Data.GameSlotName(uty) = varname Then gslot = uty : Exit For
                    Next
                    If gslot = -1 Then
                        For uty As Integer = 0 To 399
                            If game.Data.GameSlotName(uty) = "" Or InStr(game.Data.GameSlotName(uty).ToLower, "empty") > 0 Then gslot = uty : Exit For
                        Next
                    End If
                    If gslot > -1 Then
                        game.Data.VariantEvent(uc) = eventnr
                        game.Data.Variants(uc) = gslot
                        game.Data.GameSlotName(gslot) = varname
                        game.Data.GameSlot(gslot) = defaultval
                        ' A positive default runs the row's id script; otherwise the tab script
                        ' runs unless an earlier enabled row with the same order above 0 exists.
                        ' Example: row A with order 3 and default 1 runs its id script and marks
                        ' order 3, so a later row B with order 3 and default 0 runs nothing. Row
                        ' order matters, since a disabled row listed before an enabled one still
                        ' runs.
                        If defaultval > 0 Then
                            If varorder > 0 Then
                                tendisabled(varorder) = True
                            End If
                            ExecSetLogic(game.Data.StringListObj(vr_logic_lib).ID, game.Data.StringListObj(vr_logic_script).ID, varid, 0, "")
                        Else
                            If varorder < 1 Or tendisabled(varorder) = False Then
                                ExecSetLogic(game.Data.StringListObj(vr_logic_lib).ID, game.Data.StringListObj(vr_logic_script).ID, vartab, 0, "")
                            End If

                        End If
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Handles a click on variant row varSlot, reading column 6 as the row's set and column 7 as
    ''' its step, and uses game.Data.Variants as filled by ExecHardcodedDC_Variant_Initialize. Five
    ''' passes over the same rows find the clicked row's set, count that set, decide whether the
    ''' click may change anything, reset rows and finally run the clicked row's enable script.
    ''' </summary>
    Sub ExecHardcodedDC_Variant_Click(ByVal libName As String, ByVal varSlot As Integer)
        Dim vr_logic_lib As Integer = Val(game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("vr_logic_lib", 1, 0, 0)))
        Dim vr_logic_script As Integer = Val(game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("vr_logic_lib", 5, 0, 0)))
        Dim varlist As Integer = Val(game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 75, 0, 0)))
        Dim eventnr As Integer = game.Data.FindEvent2("VR Basic Lib", 149)
        Dim reservedSlot As Integer = -1
        reservedSlot = varSlot
        Dim selSet As Integer = 0
        Dim newState As Integer = 0
        Dim stp As Integer = 0
        Dim varSet As Integer = 0
        Dim varspecial As String
        Dim varstep As Integer = 0
        Dim varname As String
        Dim defaultval As Integer
        Dim varid As String
        Dim vartab As String
        Dim vargroup As String
        If game.Data.StringListObj(varlist).Length >= 0 Then
            For uc As Integer = 0 To game.Data.StringListObj(varlist).Length
                varname = game.Data.StringListObj(varlist).Data(uc, 0)
                defaultval = Val(game.Data.StringListObj(varlist).Data(uc, 1))
                varid = game.Data.StringListObj(varlist).Data(uc, 2)
                vartab = game.Data.StringListObj(varlist).Data(uc, 3)
                vargroup = game.Data.StringListObj(varlist).Data(uc, 4)
                varspecial = game.Data.StringListObj(varlist).Data(uc, 5)
                varSet = Val(game.Data.StringListObj(varlist).Data(uc, 6))
                varstep = Val(game.Data.StringListObj(varlist).Data(uc, 7))
                ' Remembers the set of the clicked row; a set of 0 or less skips the counting and
                ' reset passes.
                If reservedSlot = uc Then
                    selSet = varSet
                    If varstep = 0 Then
                        newState = 1
                    Else
                        newState = 0
                    End If
                End If
            Next
        End If
        Dim count As Integer = 0
        Dim count2 As Integer = 0
        ' count becomes the number of rows in the clicked set, count2 the number of other rows in
        ' it whose game slot is above 0.
        If selSet > 0 Then
            If game.Data.StringListObj(varlist).Length >= 0 Then
                For uc As Integer = 0 To game.Data.StringListObj(varlist).Length
                    varname = game.Data.StringListObj(varlist).Data(uc, 0)
                    defaultval = Val(game.Data.StringListObj(varlist).Data(uc, 1))
                    varid = game.Data.StringListObj(varlist).Data(uc, 2)
                    vartab = game.Data.StringListObj(varlist).Data(uc, 3)
                    vargroup = game.Data.StringListObj(varlist).Data(uc, 4)
                    varspecial = game.Data.StringListObj(varlist).Data(uc, 5)
                    varSet = Val(game.Data.StringListObj(varlist).Data(uc, 6))
                    varstep = Val(game.Data.StringListObj(varlist).Data(uc, 7))
                    If varSet = selSet Then
                        count += 1
                        If reservedSlot <> uc Then
                            Dim varState As Integer = game.Data.Variants(uc)
                            If game.Data.GameSlot(varState) > 0 Then
                                count2 += 1
                            End If
                        End If
                    End If
                Next
            End If
        End If
        Dim enableVar As Boolean = False
        If game.Data.StringListObj(varlist).Length >= 0 Then
            For uc As Integer = 0 To game.Data.StringListObj(varlist).Length
                varname = game.Data.StringListObj(varlist).Data(uc, 0)
                defaultval = Val(game.Data.StringListObj(varlist).Data(uc, 1))
                varid = game.Data.StringListObj(varlist).Data(uc, 2)
                vartab = game.Data.StringListObj(varlist).Data(uc, 3)
                vargroup = game.Data.StringListObj(varlist).Data(uc, 4)
                varspecial = game.Data.StringListObj(varlist).Data(uc, 5)
                varSet = Val(game.Data.StringListObj(varlist).Data(uc, 6))
                varstep = Val(game.Data.StringListObj(varlist).Data(uc, 7))
                ' stp 0 blocks the change: when the clicked row has step below 1, its slot is 0,
                ' the set has more than one row and none of the others is on, the slot is set to 1
                ' instead and the later passes are skipped. Otherwise enableVar records whether
                ' the clicked variant's slot is currently non-zero.
                If reservedSlot = uc Then
                    stp = 1
                    If varstep < 1 AndAlso game.Data.GameSlot(game.Data.Variants(varSlot)) = 0 Then
                        If count > 1 And count2 < 1 Then
                            stp = 0
                        End If
                    End If
                    If stp = 1 Then
                        Dim othervarstate As Integer = game.Data.GameSlot(game.Data.Variants(uc))
                        If othervarstate = 0 Then
                        Else
                            enableVar = True
                        End If
                    Else
                        game.Data.GameSlot(game.Data.Variants(varSlot)) = 1
                    End If
                End If
            Next
        End If
        If selSet > 0 And stp > 0 AndAlso selSet > 0 Then
            If game.Data.StringListObj(varlist).Length >= 0 Then
                For uc As Integer = 0 To game.Data.StringListObj(varlist).Length
                    varname = game.Data.StringListObj(varlist).Data(uc, 0)
                    defaultval = Val(game.Data.StringListObj(varlist).Data(uc, 1))
                    varid = game.Data.StringListObj(varlist).Data(uc, 2)
                    vartab = game.Data.StringListObj(varlist).Data(uc, 3)
                    vargroup = game.Data.StringListObj(varlist).Data(uc, 4)
                    varspecial = game.Data.StringListObj(varlist).Data(uc, 5)
                    varSet = Val(game.Data.StringListObj(varlist).Data(uc, 6))
                    varstep = Val(game.Data.StringListObj(varlist).Data(uc, 7))
                    ' With enableVar set, every other row of the set is reset; without it, only
                    ' the clicked row is. A reset runs the row's tab script, sets library variable
                    ' vargroup/varspecial to "0" and zeroes its game slot; the script name is
                    ' stored in RealTempString(901) before ExecSetLogic is called.
                    If varSet = selSet AndAlso ((reservedSlot = uc And enableVar = False) Or (reservedSlot <> uc And enableVar = True)) Then
                        Dim lbname As String = vartab
                        If lbname.Length > 1 Then
                            Dim lbslot As Integer = game.Data.FindLibrary("vr_logic_lib")
                            If lbslot > -1 Then
                                game.Data.RealTempString(901) = lbname
                                ExecSetLogic(game.Data.StringListObj(vr_logic_lib).ID, game.Data.StringListObj(vr_logic_script).ID, lbname, 0, "")
                            Else
                                MsgBox("vr_logic_lib is not present.", vbOKOnly, "Decisive Campaigns : Ardennes")
                            End If
                        End If
                        If vargroup.Length > 1 And varspecial.Length > 0 Then
                            ExecSetLibvar(vargroup, varspecial, "0".ToLower, 0, "")
                        End If
                        game.Data.GameSlot(game.Data.Variants(uc)) = 0
                    End If
                Next
            End If
        End If
        ' Runs the clicked row's id script and sets its library variable to "1". Example: in a set
        ' of 3 rows with the clicked row on and the others off, count is 3, count2 0, stp 1 and
        ' enableVar True, so the reset pass zeroes the two other rows and this pass runs the
        ' clicked row's script.
        If enableVar = True And selSet > 0 And stp > 0 AndAlso selSet > 0 Then
            If game.Data.StringListObj(varlist).Length >= 0 Then
                For uc As Integer = 0 To game.Data.StringListObj(varlist).Length
                    varname = game.Data.StringListObj(varlist).Data(uc, 0)
                    defaultval = Val(game.Data.StringListObj(varlist).Data(uc, 1))
                    varid = game.Data.StringListObj(varlist).Data(uc, 2)
                    vartab = game.Data.StringListObj(varlist).Data(uc, 3)
                    vargroup = game.Data.StringListObj(varlist).Data(uc, 4)
                    varspecial = game.Data.StringListObj(varlist).Data(uc, 5)
                    varSet = Val(game.Data.StringListObj(varlist).Data(uc, 6))
                    varstep = Val(game.Data.StringListObj(varlist).Data(uc, 7))
                    If reservedSlot = uc Then
                        Dim lbname As String = varid
                        If lbname.Length > 1 Then
                            Dim lbslot As Integer = game.Data.FindLibrary("vr_logic_lib")
                            If lbslot > -1 Then
                                game.Data.RealTempString(901) = lbname
                                ExecSetLogic(game.Data.StringListObj(vr_logic_lib).ID, game.Data.StringListObj(vr_logic_script).ID, lbname, 0, "")
                            Else
                                MsgBox("vr_logic_lib is not present.", vbOKOnly, "Decisive Campaigns : Ardennes")
                            End If
                        End If
                        If vargroup.Length > 1 And varspecial.Length > 0 Then
                            ExecSetLibvar(vargroup, varspecial, "1".ToLower, 0, "")
                        End If

                    End If
                Next
            End If
        End If
    End Sub

End Class
