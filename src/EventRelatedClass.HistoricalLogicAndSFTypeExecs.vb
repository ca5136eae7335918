' Event-script actions that write straight into game.Data: historical unit colours and HQs, unit
' readiness and supply, stockpiles, hex fields, landscape and SF type statistics, item costs,
' regime settings and string-list tables. Most are Subs with four numeric arguments and a data
' string, resolving IDs through HandyFunctionsObj, where -1 means not found. The logic path runs
' from ExecSetLogic or ExecSetLogicWithReturnList, which split a script on ';', to ExecSetLogic2
' for each statement. ExecSetLogic2 evaluates the right side with CheckLogicStringStart and stores
' the number in a global variable or a table cell, reporting each cell change in a
' SimpleStringList.
Imports System.Math

Partial Public Class EventRelatedClass
    Inherits Object


    ''' <summary>
    ''' dat1 is a historical unit ID, not an index; it is resolved first, and dat2, dat3 and dat4
    ''' become the red, green and blue components unchanged, with no range check.
    ''' </summary>
    Public Sub ExecSetHistoricalColor(ByVal dat1 As Int32, ByVal dat2 As Int32, ByVal dat3 As Int32, ByVal dat4 As Int32, ByVal datastring As String)

        Dim tgtHistUnit As Int32 = game.HandyFunctionsObj.GetHistoricalUnitByID(dat1)

        ' GetHistoricalUnitByID returns -1 when no historical unit has that ID, so nothing is
        ' changed.
        If tgtHistUnit = -1 Then
            Exit Sub
        End If

        game.Data.HistoricalUnitObj(tgtHistUnit).Red = dat2
        game.Data.HistoricalUnitObj(tgtHistUnit).Green = dat3
        game.Data.HistoricalUnitObj(tgtHistUnit).Blue = dat4

    End Sub
    ''' <summary>
    ''' Every unit whose Historical field equals the resolved index gets the same HQ. dat2 is used
    ''' directly as the HQ unit index unless dat3 is positive.
    ''' </summary>
    Public Sub ExecSetHistoricalUnitHQ(ByVal dat1 As Int32, ByVal dat2 As Int32, ByVal dat3 As Int32, ByVal dat4 As Int32, ByVal datastring As String)
        Dim tgtHistUnit As Int32 = game.HandyFunctionsObj.GetHistoricalUnitByID(dat1)
        If tgtHistUnit = -1 Then Exit Sub
        ' A positive dat3 is read as a second historical ID: it is turned into an index, then into
        ' a unit via GetUnitByHistorical, and that unit replaces dat2. Whatever the lookup
        ' returns, including -1, is written as the HQ.
        If dat3 > 0 Then dat2 = game.HandyFunctionsObj.GetUnitByHistorical(game.HandyFunctionsObj.GetHistoricalUnitByID(dat3)) Else dat2 = dat2
        ' UnitCounter is the last valid index, so the loop is inclusive; the same convention holds
        ' for SFCount, Length and the other counters in this class.
        For n = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(n).Historical = tgtHistUnit Then
                game.Data.UnitObj(n).HQ = dat2
            End If
        Next
    End Sub
    ''' <summary>
    ''' Damage accumulates on the hex of the event map, both in total and in the slot for regime
    ''' reg; a negative pts lowers both tallies.
    ''' </summary>
    Public Sub ExecAddAntiSupply(ByVal x As Int32, ByVal y As Int32, ByVal reg As Int32, ByVal pts As Int32, ByVal datastring As String)
        game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).DammageToInfra += pts
        game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).DammagePerRegime(reg) += pts
    End Sub
    ''' <summary>
    ''' The shifts are applied as days, then months, then years, and a zero amount skips its step.
    ''' Order matters because AddMonths clamps to month length: Jan 30 plus 1 day and 1 month gives
    ''' Jan 31, then Feb 28 in a non-leap year, whereas months first would give Feb 28, then Mar 1.
    ''' </summary>
    Public Sub ExecChangeDate2(ByVal tempint1 As Int32, ByVal tempint2 As Int32, ByVal tempint3 As Int32, ByVal pts As Int32, ByVal datastring As String)
        If tempint1 <> 0 Then game.Data.StartData = game.Data.StartData.AddDays(tempint1)
        If tempint2 <> 0 Then game.Data.StartData = game.Data.StartData.AddMonths(tempint2)
        If tempint3 <> 0 Then game.Data.StartData = game.Data.StartData.AddYears(tempint3)
    End Sub
    ''' <summary>
    ''' Only raises the DoQuit flag on EditObj; the quit itself happens wherever that flag is read.
    ''' </summary>
    Public Sub ExecQuit(ByVal tempint3 As Int32, ByVal tempint2 As Int32, ByVal tempint As Int32, ByVal pts As Int32, ByVal datastring As String)
        game.EditObj.DoQuit = True
    End Sub

    ''' <summary>
    ''' tempint3 indexes the regime and tempint2 is stored as its AIStance without validation.
    ''' </summary>
    Public Sub ExecAIStance(ByVal tempint3 As Int32, ByVal tempint2 As Int32, ByVal tempint As Int32, ByVal pts As Int32, ByVal datastring As String)
        game.Data.RegimeObj(tempint3).AIStance = tempint2
    End Sub
    ''' <summary>
    ''' Makes units of regime reg, or of every regime when reg is -1, fully ready in three passes
    ''' over all units. The passes must run in this order because the third overwrites the supply
    ''' set by the second.
    ''' </summary>
    Public Sub ExecSetAllUnitsReady(ByVal reg As Int32, ByVal tempint2 As Int32, ByVal tempint As Int32, ByVal pts As Int32, ByVal datastring As String)
        Dim sf As Int32
        Dim SFNr As Int32
        Dim r As Int32
        Dim sup As Int32
        For u = 0 To game.Data.UnitCounter
            ' reg = -1 acts as a wildcard matching every unit.
            If game.Data.UnitObj(u).Regime = reg Or reg = -1 Then
                For s = 0 To game.Data.UnitObj(u).SFCount
                    sf = game.Data.UnitObj(u).SFList(s)
                    ' Every subformation of a matching unit gets action points and readiness of
                    ' 100.
                    game.Data.SFObj(sf).Ap = 100
                    game.Data.SFObj(sf).Rdn = 100
                Next
            End If
        Next
        For u = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(u).Regime = reg Or reg = -1 Then
                ' Supply is rebuilt as a sum over subformations. Example: a Theater 1 type with
                ' Qty 10 and SupplyCarry 5 adds 50, and another type with Qty 20 and
                ' BasicSupplyNeed 2 adds 40, so Supply becomes 90.
                sup = 0
                game.Data.UnitObj(u).SODefendPercent = 50
                game.Data.UnitObj(u).SOSupReqPercent = 100
                For s = 0 To game.Data.UnitObj(u).SFCount
                    SFNr = game.Data.UnitObj(u).SFList(s)
                    ' Theater 1 types add what they can carry, all other types add what they need.
                    If game.Data.SFTypeObj(game.Data.SFObj(SFNr).Type).Theater = 1 Then
                        sup += game.Data.SFObj(SFNr).Qty * game.Data.SFTypeObj(game.Data.SFObj(SFNr).Type).SupplyCarry
                    Else
                        sup += game.Data.SFObj(SFNr).Qty * game.Data.SFTypeObj(game.Data.SFObj(SFNr).Type).BasicSupplyNeed
                    End If
                Next
                game.Data.UnitObj(u).Supply = sup
            End If
        Next
        ' For non-HQ units the summed supply is replaced by UnitSupplyStore(u, -1), and the
        ' stockpile is filled to GetMaxStockpile; HQ units keep the sum from the second pass.
        For u = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(u).Regime = reg Or reg = -1 Then
                If game.Data.UnitObj(u).IsHQ = False Then
                    game.Data.UnitObj(u).Supply = game.HandyFunctionsObj.UnitSupplyStore(u, -1)
                    game.Data.UnitObj(u).StockpileCurrent = game.HandyFunctionsObj.GetMaxStockpile(u)
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Scales the stockpile of every unit in the HQ chain of the unit tied to historical ID
    ''' underhis by moddy percent, clamped between 0 and the unit's maximum.
    ''' </summary>
    Public Sub ExecSetStockpile(ByVal underhis As Int32, ByVal moddy As Int32, ByVal tempint As Int32, ByVal pts As Int32, ByVal datastring As String)
        ' The parameter is reused: from here on it holds the historical index, not the ID.
        underhis = game.HandyFunctionsObj.GetHistoricalUnitByID(underhis)
        Dim someRelatedUnit As Int32 = game.HandyFunctionsObj.GetUnitByHistorical(underhis)
        ' -1 means no unit carries that historical, so nothing is changed.
        If someRelatedUnit = -1 Then Exit Sub
        For tgtUnit = 0 To game.Data.UnitCounter
            If game.HandyFunctionsObj.IsUnitInHQChain(tgtUnit, someRelatedUnit) Then
                ' moddy is a percentage: with a stockpile of 200, 50 gives 100 and 150 gives 300,
                ' which the next check cuts to the maximum if that is lower.
                game.Data.UnitObj(tgtUnit).StockpileCurrent = game.Data.UnitObj(tgtUnit).StockpileCurrent * moddy / 100
                ' 999 or more is a sentinel meaning fill to the maximum whatever the current
                ' stockpile is.
                If moddy >= 999 Then game.Data.UnitObj(tgtUnit).StockpileCurrent = game.HandyFunctionsObj.GetMaxStockpile(tgtUnit)
                If game.Data.UnitObj(tgtUnit).StockpileCurrent > game.HandyFunctionsObj.GetMaxStockpile(tgtUnit) Then
                    game.Data.UnitObj(tgtUnit).StockpileCurrent = game.HandyFunctionsObj.GetMaxStockpile(tgtUnit)
                End If
                ' A negative moddy gives a negative product, which this check resets to 0.
                If 0 > game.Data.UnitObj(tgtUnit).StockpileCurrent Then game.Data.UnitObj(tgtUnit).StockpileCurrent = 0
            End If
        Next
    End Sub
    ''' <summary>
    ''' Each ';'-separated statement is run through ExecSetLogic2 in order, so a later statement can
    ''' read a variable an earlier one just set; the change lists are dropped.
    ''' </summary>
    Public Sub ExecSetLogic(ByVal flagId As Int32, ByVal flagInstructionsId As Int32, ByVal logicString As String, ByVal dat4 As Int32, ByVal datastring As String)
        Dim i As Int32
        Dim tempSL() As String = {";"}
        ' A string ending in ';' yields an empty last piece, which ExecSetLogic2 returns from at
        ' once.
        If InStr(logicString, ";") > 0 Then
            Dim aStr() As String = logicString.Split(tempSL, System.StringSplitOptions.None)
            For i = 0 To aStr.GetUpperBound(0)
                ExecSetLogic2(flagId, flagInstructionsId, aStr(i))
            Next
        Else
            ExecSetLogic2(flagId, flagInstructionsId, logicString)
        End If
    End Sub
    ''' <summary>
    ''' Same splitting as ExecSetLogic, but the change records of every statement are gathered into
    ''' one list, and tempRA is passed through to the evaluator.
    ''' </summary>
    Function ExecSetLogicWithReturnList(ByVal flagId As Int32, ByVal flagInstructionsId As Int32, ByVal logicString As String, Optional ByRef tempRA As Random = Nothing) As SimpleStringList
        Dim i As Int32
        Dim l As New SimpleStringList
        If InStr(logicString, ";") > 0 Then
            Dim tempSL() As String = {";"}
            Dim aStr() As String = logicString.Split(tempSL, System.StringSplitOptions.None)
            For i = 0 To aStr.GetUpperBound(0)
                l.AddList(ExecSetLogic2(flagId, flagInstructionsId, aStr(i), tempRA), False)
            Next
        Else
            l.AddList(ExecSetLogic2(flagId, flagInstructionsId, logicString, tempRA), False)
        End If
        Return l
    End Function
    ''' <summary>
    ''' Runs one statement of the form name=expression or table.key=expression. flagId names the
    ''' table-definition list and flagInstructionsId the global variable list. The target is tried
    ''' as an existing global, then as a dotted table reference, then as a plain table reference,
    ''' and finally a new global is created. Every table cell written is recorded in the returned
    ''' list with its list ID, row, column, old numeric value and new value.
    ''' </summary>
    Function ExecSetLogic2(ByVal flagId As Int32, ByVal flagInstructionsId As Int32, ByVal logicString As String, Optional ByRef tempRA As Random = Nothing) As SimpleStringList
        Dim lsReturn As New SimpleStringList
        Dim tempName As String

        'the following variables relate to the left part, to the variable that is to be set in the destvariables
        Dim bvName As String
        Dim leftFlag As String
        Dim endFlag As String
        Dim searchString2 As String
        Dim bvFlagStartString As String
        Dim bvFlagStartInt As Int32 = -1
        Dim searchFlag As String
        Dim searchFlagInt As Int32 = -1
        Dim assignFlag As String
        Dim endFlagString As String
        Dim leftGlobal As Boolean
        Dim startFlagGhost As Boolean
        Dim existLeftFlagInStringList As Int32
        Dim existRightFlagInStringList As Int32
        Dim srcVariableType As Int32
        Dim destStringList As Int32 = game.HandyFunctionsObj.GetStringListByID(flagId)
        Dim destStringListGlobal As Int32 = game.HandyFunctionsObj.GetStringListByID(flagInstructionsId)
        Dim strID As Int32
        Dim strReturn As Int32

        'the following variables relating to numbers which are the result of checking a condition in the operator
        Dim checkNumVal1 As Int32
        Dim checkNumVal2 As Int32
        Dim useStartFlagGhost As Boolean
        Dim useStringFlagGhost As Boolean

        Dim existCheckLeftFlagInStringList As Int32 = -1
        Dim existCheckRightFlagInStringList As Int32 = -1
        Dim srcCheckVariableType As Int32

        Dim checkLeftFlagString As String
        Dim checkRightFlagString As String
        Dim leftValue As Int32 'LO
        Dim rightValue As Int32 'RO
        Dim leftContent As String 'LO
        Dim rightContent As String 'RO
        Dim rightValueString As String 'RO
        Dim compFlag As Boolean
        Dim isGlobal As Boolean
        Dim rowNr As Int32
        Dim sth As String
        Dim cellNr As Int32 'continuous cell nr instead of split to col/row
        Dim i As Int32
        Dim j As Int32
        Dim exitForNext As Boolean
        Dim checkLeftCol As Int32
        Dim checkRightCol As Int32
        Dim setLeftCellNrVal As Int32
        Dim setRightCellNrVal As Int32
        Dim setDestCol As Int32
        Dim setEndFlagString As Int32

        ' An empty statement, for example after a trailing ';', changes nothing.
        If logicString = "" Then
            Return lsReturn
        End If
        'remove all the spaces
        logicString = logicString.Replace(" ", "")
        'find the position of the equation
        Dim lsPos As Int32 = logicString.IndexOf("=")

        If lsPos > -1 Then
            leftFlag = Left(logicString, lsPos) 'LO - the left part of the flagstring, the variable to set
            ' Mid is 1-based while IndexOf is 0-based, so lsPos + 2 starts just after the '='.
            ' Example: "a=b+1" gives lsPos 1, a left part "a" and a right part "b+1".
            rightValueString = Mid(logicString, lsPos + 2)
            ' The target name is lowercased, so every name and text-key match below is
            ' case-insensitive.
            leftFlag = LCase(leftFlag)
        Else
            rightValueString = logicString
        End If

        Dim temporaryFlagReturn As Int32
        ' The right side, or the whole statement when there is no '=', is always evaluated to an
        ' integer; without an assignment target the result is discarded just below.
        temporaryFlagReturn = CheckLogicStringStart(flagId, flagInstructionsId, rightValueString, 0, tempRA)

        '###CSMOD_SETLOGIC2
        If lsPos < 0 Then
            Return lsReturn
        End If


        Dim lastPart() As String
        Dim addString As String = "."
        Dim tempSplitString() As String = {addString}
        ' The left part is split on '.', giving a table name and a key; text after a second dot is
        ' ignored.
        lastPart = leftFlag.Split(tempSplitString, System.StringSplitOptions.None)
        If lastPart.GetUpperBound(0) > 0 Then
            '0 is the first string
            '1 is the second string
            tempName = lastPart(0)
            endFlagString = lastPart(1)
        Else
            tempName = leftFlag
            endFlagString = ""
            ' compFlag marks a plain name without a dot.
            compFlag = True
        End If

        ' A plain name that already exists in column 0 of the global list just gets its column 1
        ' overwritten with the result.
        If compFlag Then
            'we do have to search
            For i = 0 To game.Data.StringListObj(destStringListGlobal).Length
                bvName = game.Data.StringListObj(destStringListGlobal).Data(i, 0)
                If LCase(bvName) = LCase(leftFlag) Then
                    game.Data.StringListObj(destStringListGlobal).Data(i, 1) = temporaryFlagReturn.ToString
                    Return lsReturn
                End If
            Next
        End If
        tempName = LCase(tempName)
        If Not compFlag Then
            ' A dotted name is looked up in column 0 of the definition list. On a hit, no further
            ' branch is tried: the function returns from inside this block.
            For i = 0 To game.Data.StringListObj(destStringList).Length
                bvName = game.Data.StringListObj(destStringList).Data(i, 0)
                bvName = LCase(bvName)
                If bvName = tempName Then

                    strID = destStringList
                    ' Definition row layout: column 1 is the ID of the target table, columns 2 and
                    ' 4 are key columns, each paired with the global variable named in column 3 or
                    ' 5, column 6 holds the column matched against the dotted key, and column 7 is
                    ' the column to write.
                    strReturn = game.HandyFunctionsObj.GetStringListByID(Val(game.Data.StringListObj(strID).Data(i, 1)))
                    checkLeftCol = Val(game.Data.StringListObj(strID).Data(i, 2))
                    checkRightCol = Val(game.Data.StringListObj(strID).Data(i, 4))
                    setDestCol = Val(game.Data.StringListObj(strID).Data(i, 6))
                    setEndFlagString = Val(game.Data.StringListObj(strID).Data(i, 7))
                    checkLeftFlagString = game.Data.StringListObj(strID).Data(i, 3)
                    checkRightFlagString = game.Data.StringListObj(strID).Data(i, 5)

                    '##SL
                    If checkLeftCol > -1 Then
                        'find the number of column, and then save the value
                        setLeftCellNrVal = Val(game.Data.StringListObj(destStringListGlobal).GetData(0, checkLeftFlagString, 1))
                    End If

                    ' For each key column in use, the current value of the paired global variable
                    ' is fetched once, before the scan.
                    If checkRightCol > -1 Then
                        'find the number of column, and then save the value
                        setRightCellNrVal = Val(game.Data.StringListObj(destStringListGlobal).GetData(0, checkRightFlagString, 1))
                    End If

                    '##SL '##SP
                    For j = 0 To game.Data.StringListObj(strReturn).Length
                        ' A row matches only if every key column in use holds the fetched global
                        ' value and, when setDestCol is set, the dotted key also matches.
                        exitForNext = True
                        '##SL
                        'the column value has to be the right one (from the operator)
                        If checkLeftCol > -1 Then
                            If CInt(Val(game.Data.StringListObj(strReturn).Data(j, checkLeftCol))) <> setLeftCellNrVal Then
                                exitForNext = False
                            End If
                        End If
                        If checkRightCol > -1 Then
                            If CInt(Val(game.Data.StringListObj(strReturn).Data(j, checkRightCol))) <> setRightCellNrVal Then
                                exitForNext = False
                            End If
                        End If
                        If setDestCol > -1 Then
                            ' The key counts as a number only when Val gives back the same text:
                            ' "5" compares numerically, while "abc" or "05" compare as lowercase
                            ' text.
                            If Val(endFlagString).ToString <> endFlagString Then
                                If LCase(game.Data.StringListObj(strReturn).Data(j, setDestCol)) <> endFlagString Then
                                    exitForNext = False
                                End If
                            ElseIf CInt(Val(game.Data.StringListObj(strReturn).Data(j, setDestCol))) <> CInt(Val(endFlagString)) Then
                                exitForNext = False
                            End If
                        End If

                        'if the column value does not match then don't do the script
                        '##SL '##SP
                        If exitForNext Then
                            ' A numeric key with no write column in the definition is itself the
                            ' column to write. Example: "units.3=9" writes 9 into column 3 of the
                            ' matching row.
                            If Val(endFlagString).ToString = endFlagString And setEndFlagString = -1 Then
                                ' The old cell value is recorded before it is overwritten, so the
                                ' caller can see what changed.
                                lsReturn.Add(game.Data.StringListObj(strReturn).ID.ToString, 0, j, Val(endFlagString), Val(game.Data.StringListObj(strReturn).Data(j, Val(endFlagString))), temporaryFlagReturn, 0, True, False)
                                game.Data.StringListObj(strReturn).Data(j, Val(endFlagString)) = temporaryFlagReturn.ToString
                            Else
                                lsReturn.Add(game.Data.StringListObj(strReturn).ID.ToString, 0, j, setEndFlagString, Val(game.Data.StringListObj(strReturn).Data(j, setEndFlagString)), temporaryFlagReturn, 0, True, False)
                                game.Data.StringListObj(strReturn).Data(j, setEndFlagString) = temporaryFlagReturn.ToString
                            End If
                            ' Only the first matching row is updated.
                            Return lsReturn
                        End If

                    Next


                    'add a row
                    game.Data.StringListObj(strReturn).AddRow(game.Data.StringListObj(strReturn).length)
                    ' No row matched, so the row just appended holds the value. After AddRow,
                    ' Length is that row's index, and its old value is recorded as 0. Example:
                    ' with key globals pointing to 2, "units.5=12" on an empty table appends a row
                    ' holding 2, 5 and 12.
                    If setEndFlagString > -1 Then
                        lsReturn.Add(game.Data.StringListObj(strReturn).ID.ToString, 0, game.Data.StringListObj(strReturn).Length, setEndFlagString, 0, temporaryFlagReturn, 0, True, False)
                    End If
                    '##SL
                    If checkLeftCol > -1 Then
                        ' The key cells are filled so that the next statement with the same keys
                        ' finds this row instead of appending another.
                        game.Data.StringListObj(strReturn).Data(game.Data.StringListObj(strReturn).Length, checkLeftCol) = setLeftCellNrVal.ToString
                    End If
                    '##SL
                    If checkRightCol > -1 Then
                        game.Data.StringListObj(strReturn).Data(game.Data.StringListObj(strReturn).Length, checkRightCol) = setRightCellNrVal.ToString
                    End If
                    If setDestCol > -1 Then
                        ' The dotted key is stored as lowercase text, matching how it is compared
                        ' on later lookups.
                        game.Data.StringListObj(strReturn).Data(game.Data.StringListObj(strReturn).Length, setDestCol) = endFlagString
                    End If
                    If setEndFlagString > -1 Then
                        game.Data.StringListObj(strReturn).Data(game.Data.StringListObj(strReturn).Length, setEndFlagString) = temporaryFlagReturn.ToString
                    End If
                    Return lsReturn
                End If
            Next
        End If


        If compFlag Then
            ' A plain name that is not a global but is a definition name addresses its table by
            ' the key columns alone.
            For i = 0 To game.Data.StringListObj(destStringList).Length
                bvName = game.Data.StringListObj(destStringList).Data(i, 0)
                If LCase(bvName) = LCase(leftFlag) Then
                    strID = destStringList
                    strReturn = game.HandyFunctionsObj.GetStringListByID(Val(game.Data.StringListObj(strID).Data(i, 1)))
                    checkLeftCol = Val(game.Data.StringListObj(strID).Data(i, 2))
                    checkRightCol = Val(game.Data.StringListObj(strID).Data(i, 4))
                    ' Here column 7 of the definition names the column written, and column 6 plays
                    ' no part.
                    setDestCol = Val(game.Data.StringListObj(strID).Data(i, 7))
                    checkLeftFlagString = game.Data.StringListObj(strID).Data(i, 3)
                    checkRightFlagString = game.Data.StringListObj(strID).Data(i, 5)

                    If checkLeftCol > -1 Then
                        'find the number of column, and then save the value
                        setLeftCellNrVal = Val(game.Data.StringListObj(destStringListGlobal).GetData(0, checkLeftFlagString, 1))
                    End If

                    If checkRightCol > -1 Then
                        'find the number of column, and then save the value
                        setRightCellNrVal = Val(game.Data.StringListObj(destStringListGlobal).GetData(0, checkRightFlagString, 1))
                    End If

                    ' Rows are matched on the key columns only, since a plain name carries no
                    ' dotted key.
                    For j = 0 To game.Data.StringListObj(strReturn).Length
                        exitForNext = True
                        If checkLeftCol > -1 Then
                            If CInt(Val(game.Data.StringListObj(strReturn).Data(j, checkLeftCol))) <> setLeftCellNrVal Then
                                exitForNext = False
                            End If
                        End If
                        If checkRightCol > -1 Then
                            If CInt(Val(game.Data.StringListObj(strReturn).Data(j, checkRightCol))) <> setRightCellNrVal Then
                                exitForNext = False
                            End If
                        End If

                        If exitForNext Then
                            lsReturn.Add(game.Data.StringListObj(strReturn).ID.ToString, 0, j, setDestCol, Val(game.Data.StringListObj(strReturn).Data(j, setDestCol)), temporaryFlagReturn, 0, True, False)
                            game.Data.StringListObj(strReturn).Data(j, setDestCol) = temporaryFlagReturn.ToString
                            Return lsReturn
                        End If
                    Next

                    ' With no match, a row is appended holding the key values and the result, in
                    ' the same way as the dotted case.
                    game.Data.StringListObj(strReturn).AddRow(game.Data.StringListObj(strReturn).length)
                    If setDestCol > -1 Then
                        lsReturn.Add(game.Data.StringListObj(strReturn).ID.ToString, 0, game.Data.StringListObj(strReturn).Length, setDestCol, 0, temporaryFlagReturn, 0, True, False)
                    End If
                    If checkLeftCol > -1 Then
                        game.Data.StringListObj(strReturn).Data(game.Data.StringListObj(strReturn).Length, checkLeftCol) = setLeftCellNrVal.ToString
                    End If
                    If checkRightCol > -1 Then
                        game.Data.StringListObj(strReturn).Data(game.Data.StringListObj(strReturn).Length, checkRightCol) = setRightCellNrVal.ToString
                    End If
                    If setDestCol > -1 Then
                        game.Data.StringListObj(strReturn).Data(game.Data.StringListObj(strReturn).Length, setDestCol) = temporaryFlagReturn.ToString
                    End If
                    Return lsReturn
                End If
            Next
        End If


        ' compFlag is only set when there is no dot, so a brand-new plain name becomes a global
        ' variable row with its value in column 1. A dotted name with no definition reaches the
        ' final return without storing anything.
        If compFlag And InStr(leftFlag, ".") < 1 Then
            game.Data.StringListObj(destStringListGlobal).AddRowWithData(leftFlag, temporaryFlagReturn.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
            Return lsReturn
        End If

        Return lsReturn
    End Function
    ''' <summary>
    ''' Scales every positive defence bonus of landscape type dat1, or of all types when dat1 is -1,
    ''' by dat2 percent, with CInt rounding half to even: 15 at 50% is 7.5, which becomes 8. Zero
    ''' and negative bonuses stay as they are.
    ''' </summary>
    Public Sub ExecReduceLandInitialEntrench(ByVal dat1 As Int32, ByVal dat2 As Int32, ByVal tempint As Int32, ByVal pts As Int32, ByVal datastring As String)
        For n = 0 To game.Data.LandscapeTypeCounter
            If n = dat1 Or dat1 = -1 Then
                For c = 0 To 99
                    If game.Data.LandscapeTypeObj(n).DefBonus(c) > 0 Then
                        game.Data.LandscapeTypeObj(n).DefBonus(c) = CInt(game.Data.LandscapeTypeObj(n).DefBonus(c) * (dat2 / 100))
                    End If
                Next
            End If
        Next
    End Sub
    ''' <summary>
    ''' Parameter order is type, sprite, x, y; the hex is taken from the event map.
    ''' </summary>
    Public Sub ExecSetSpecial(ByVal typ As Int32, ByVal spr As Int32, ByVal x As Int32, ByVal y As Int32, ByVal datastring As String)
        game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).SpecialType = typ
        game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).SpecialSprite = spr

    End Sub
    ''' <summary>
    ''' AntiStrucPts of SF type dat1, or of every type when dat1 is -1, is multiplied by dat2
    ''' percent.
    ''' </summary>
    Public Sub ExecReduceAntiStructural(ByVal dat1 As Int32, ByVal dat2 As Int32, ByVal tempint As Int32, ByVal pts As Int32, ByVal datastring As String)
        For n = 0 To game.Data.SFTypeCounter
            If n = dat1 Or dat1 = -1 Then
                game.Data.SFTypeObj(n).AntiStrucPts = game.Data.SFTypeObj(n).AntiStrucPts * (dat2 / 100)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Shrinks subformations in units whose PreDef is -1, filtered by type dat1 and people dat2,
    ''' with -1 as a wildcard for each. Each subformation draws its own loss r = dat3 plus a random
    ''' 0 to dat4 percent from VB's Rnd. Example: Qty 50, dat3 10, dat4 20 and Rnd 0.5 give r 20, so
    ''' Qty becomes 40.
    ''' </summary>
    Public Sub ExecReduceTroops(ByVal dat1 As Int32, ByVal dat2 As Int32, ByVal dat3 As Int32, ByVal dat4 As Int32, ByVal datastring As String)
        For u = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(u).PreDef = -1 Then
                For s = 0 To game.Data.UnitObj(u).SFCount
                    Dim SFNr As Int32 = game.Data.UnitObj(u).SFList(s)
                    If game.Data.SFObj(SFNr).Type = dat1 Or dat1 = -1 Then
                        If game.Data.SFObj(SFNr).People = dat2 Or dat2 = -1 Then
                            Dim r As Int32
                            r = dat3
                            r = r + CInt(Rnd() * dat4)
                            game.Data.SFObj(SFNr).Qty = game.Data.SFObj(SFNr).Qty * ((100 - r) / 100)
                            ' Qty never drops below 1, even when r reaches 100 or more.
                            If 1 > game.Data.SFObj(SFNr).Qty Then
                                game.Data.SFObj(SFNr).Qty = 1
                            End If
                        End If
                    End If
                Next
            End If
        Next
    End Sub
    ''' <summary>
    ''' Sets DefPower of SF type dat1 to dat2.
    ''' </summary>
    Public Sub ExecSFTypeAllHP(ByVal dat1 As Int32, ByVal dat2 As Int32, ByVal dat3 As Int32, ByVal dat4 As Int32, ByVal datastring As String)
        game.Data.SFTypeObj(dat1).DefPower = dat2
    End Sub
    ''' <summary>
    ''' dat2 selects one of the AttackPower and AttackPowerDef entries; any negative dat2 sets all
    ''' 100 entries (0 to 99) to dat3 and dat4.
    ''' </summary>
    Public Sub ExecSFTypePower(ByVal dat1 As Int32, ByVal dat2 As Int32, ByVal dat3 As Int32, ByVal dat4 As Int32, ByVal datastring As String)
        If dat2 > -1 Then
            game.Data.SFTypeObj(dat1).AttackPower(dat2) = dat3
            game.Data.SFTypeObj(dat1).AttackPowerDef(dat2) = dat4
        Else
            For n = 0 To 99
                game.Data.SFTypeObj(dat1).AttackPower(n) = dat3
                game.Data.SFTypeObj(dat1).AttackPowerDef(n) = dat4
            Next
        End If
    End Sub
    Public Sub ExecSFTypedescription(ByVal dat1 As Int32, ByVal dat2 As String, ByVal dat3 As Int32, ByVal dat4 As Int32, ByVal datastring As String)
        game.Data.SFTypeObj(dat1).Description = dat2
    End Sub
    Public Sub ExecSFTypelogo(ByVal dat1 As Int32, ByVal dat2 As Int32, ByVal dat3 As String, ByVal dat4 As Int32, ByVal datastring As String)
        game.Data.SFTypeObj(dat1).LogoString(dat2) = dat3
    End Sub

    ''' <summary>
    ''' Same one-or-all pattern as ExecSFTypePower, applied to HitPoints and HitPointsDef.
    ''' </summary>
    Public Sub ExecSFTypeHP(ByVal dat1 As Int32, ByVal dat2 As Int32, ByVal dat3 As Int32, ByVal dat4 As Int32, ByVal datastring As String)
        If dat2 > -1 Then
            game.Data.SFTypeObj(dat1).HitPoints(dat2) = dat3
            game.Data.SFTypeObj(dat1).HitPointsDef(dat2) = dat4
        Else
            For n = 0 To 99
                game.Data.SFTypeObj(dat1).HitPoints(n) = dat3
                game.Data.SFTypeObj(dat1).HitPointsDef(n) = dat4
            Next
        End If
    End Sub
    Public Sub ExecSFTypeMoveType(ByVal dat1 As Int32, ByVal dat2 As Int32, ByVal dat3 As Int32, ByVal dat4 As Int32, ByVal datastring As String)
        game.Data.SFTypeObj(dat1).MoveType = dat2
    End Sub
    Public Sub ExecSFTypeMoveRedux(ByVal dat1 As Int32, ByVal dat2 As Int32, ByVal dat3 As Int32, ByVal dat4 As Int32, ByVal datastring As String)
        game.Data.SFTypeObj(dat1).MoveRedux = dat2
    End Sub
    ''' <summary>
    ''' dat2 is given as a percentage and stored divided by 100.
    ''' </summary>
    Public Sub ExecSFTypeDeathOnMakeHit(ByVal dat1 As Int32, ByVal dat2 As Int32, ByVal dat3 As Int32, ByVal dat4 As Int32, ByVal datastring As String)
        game.Data.SFTypeObj(dat1).ChanceOnDeathIfMakeHit = dat2 / 100
    End Sub
    Public Sub ExecSFTypeModelLastState(ByVal dat1 As Int32, ByVal dat2 As Int32, ByVal dat3 As Int32, ByVal dat4 As Int32, ByVal datastring As String)
        game.Data.SFTypeObj(dat1).ModelLastState(dat2) = dat3
    End Sub
    ''' <summary>
    ''' dat2 0 sets ProdWeight to dat3. dat2 1 to 5 selects regime slot 0 to 4, whose quantity
    ''' becomes dat3 and whose cost ID becomes dat4 when it lies within 0 to 499. Example: dat2 3,
    ''' dat3 10, dat4 42 gives slot 2 a quantity of 10 and ID 42. Other dat2 values change nothing.
    ''' </summary>
    Public Sub ExecItemTypeCost(ByVal dat1 As Int32, ByVal dat2 As Int32, ByVal dat3 As Int32, ByVal dat4 As Int32, ByVal datastring As String)
        If dat2 = 0 Then
            game.Data.ItemTypeObj(dat1).ProdWeight = dat3
        ElseIf dat2 > 0 And dat2 < 6 Then
            dat2 = dat2 - 1
            game.Data.ItemTypeObj(dat1).RegimeSlotsCostQty(dat2) = dat3
            If dat4 > -1 And dat4 <= 499 Then
                game.Data.ItemTypeObj(dat1).RegimeSlotsCost(dat2) = dat4
            End If
            ' A quantity of 0 empties the slot by setting its ID to -1, whatever dat4 was.
            If dat3 = 0 Then game.Data.ItemTypeObj(dat1).RegimeSlotsCost(dat2) = -1
        End If
    End Sub
    Public Sub ExecSFTypeFuelUse(ByVal dat1 As Int32, ByVal dat2 As Int32, ByVal dat3 As Int32, ByVal dat4 As Int32, ByVal datastring As String)
        game.Data.SFTypeObj(dat1).FuelForMove = dat2
        game.Data.SFTypeObj(dat1).FuelForAttack = dat3
    End Sub
    ''' <summary>
    ''' A value of -1 or lower keeps the current People or OfficerPool.
    ''' </summary>
    Public Sub ExecSetRegimePeople(ByVal dat1 As Int32, ByVal dat2 As Int32, ByVal dat3 As Int32, ByVal dat4 As Int32, ByVal datastring As String)
        If dat2 > -1 Then
            game.Data.RegimeObj(dat1).People = dat2
        End If
        If dat3 > -1 Then
            game.Data.RegimeObj(dat1).OfficerPool = dat3
        End If
    End Sub
    ''' <summary>
    ''' If unit dat1 belongs to a historical unit, every unit sharing that historical, dat1
    ''' included, gets HQ dat2; otherwise only dat1 changes.
    ''' </summary>
    Public Sub ExecSetHQ(ByVal dat1 As Int32, ByVal dat2 As Int32, ByVal dat3 As Int32, ByVal dat4 As Int32, ByVal datastring As String)
        If game.Data.UnitObj(dat1).Historical > -1 Then
            For n = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(n).Historical = game.Data.UnitObj(dat1).Historical Then
                    game.Data.UnitObj(n).HQ = dat2
                End If
            Next
        Else
            game.Data.UnitObj(dat1).HQ = dat2
        End If
    End Sub
    ''' <summary>
    ''' Writes to map 0, unlike ExecAddAntiSupply and ExecSetSpecial, which use the event map.
    ''' </summary>
    Public Sub ExecSetHexOwner(ByVal dat1 As Int32, ByVal dat2 As Int32, ByVal dat3 As Int32, ByVal dat4 As Int32, ByVal datastring As String)
        game.Data.MapObj(0).HexObj(dat1, dat2).Regime = dat3
    End Sub
    Public Sub ExecSetPbemPlayer(ByVal dat1 As Int32, ByVal dat2 As Int32, ByVal dat3 As Int32, ByVal dat4 As Int32, ByVal datastring As String)
        game.Data.RegimeObj(dat1).PbemPlayer = dat2
    End Sub
    Public Sub ExecSetPbemDrawGame(ByVal dat1 As Int32, ByVal dat2 As Int32, ByVal dat3 As Int32, ByVal dat4 As Int32, ByVal datastring As String)
        ' All parameters are ignored; the flag is always set to 1.
        game.Data.PbemDrawGame = 1
    End Sub
    Public Sub ExecRewardPowerOn(ByVal dat1 As Int32, ByVal dat2 As Int32, ByVal dat3 As Int32, ByVal dat4 As Int32, ByVal datastring As String)
        ' Also targets map 0; dat3 and dat4 are stored as the hex's temporary power threshold and
        ' multiplier.
        game.Data.MapObj(0).HexObj(dat1, dat2).TempPowerAbove = dat3
        game.Data.MapObj(0).HexObj(dat1, dat2).TempPowerMulti = dat4
    End Sub
    Public Sub ExecRemoveSpecificUnit(ByVal dat1 As Int32, ByVal dat2 As Int32, ByVal dat3 As Int32, ByVal dat4 As Int32, ByVal datastring As String)
        ' The selection is cleared first so that EditObj does not keep the index of a removed
        ' unit.
        If game.EditObj.UnitSelected = dat1 Then
            game.EditObj.UnitSelected = -1
        End If
        game.Data.RemoveUnit(dat1, Nothing, False)
    End Sub
    Public Sub ExecSetRound(ByVal dat1 As Int32, ByVal dat2 As Int32, ByVal dat3 As Int32, ByVal dat4 As Int32, ByVal datastring As String)
        game.Data.Round = dat1
    End Sub
    Public Sub ExecSetTurnString(ByVal dat1 As String, ByVal dat2 As Int32, ByVal dat3 As Int32, ByVal dat4 As Int32, ByVal datastring As String)
        game.Data.TurnString = dat1
    End Sub

    Public Sub CheckCopyStringList(ByVal fromId As Int32, ByVal colnr As Int32, ByVal colvalue As Int32, ByVal col2 As Int32, ByVal datastring As String)
        Dim strfrom As Int32 = game.HandyFunctionsObj.GetStringListByID(fromId)
        If strfrom = -1 Then
        End If

    End Sub
    ''' <summary>
    ''' Copies every row of list fromId to the end of list tooId, or replaces its content when mode
    ''' is 1. colCount is the last column index copied, inclusive: 3 copies columns 0 to 3. It is
    ''' clamped to the width of both lists.
    ''' </summary>
    Public Sub ExecCopyStringList(ByVal fromId As Int32, ByVal tooId As Int32, ByVal colCount As Int32, ByVal mode As Int32, ByVal datastring As String)
        Dim rowStart As Int32
        Dim colStart As Int32
        Dim rowToo As Int32
        Dim sth As Int32 = game.HandyFunctionsObj.GetStringListByID(fromId)
        If sth = -1 Then
            Exit Sub
        End If

        Dim sthtoo As Int32 = game.HandyFunctionsObj.GetStringListByID(tooId)
        If sthtoo = -1 Then
            Exit Sub
        End If
        If colCount > game.Data.StringListObj(sth).Width Then colCount = game.Data.StringListObj(sth).Width
        If mode = 1 Then
            ' An empty list has Length -1, so row 0 is removed until nothing is left.
            Do While game.Data.StringListObj(sthtoo).Length > -1
                game.Data.StringListObj(sthtoo).RemoveRow(0)
            Loop
        End If
        For rowStart = 0 To game.Data.StringListObj(sth).Length
            game.Data.StringListObj(sthtoo).AddRow(game.Data.StringListObj(sthtoo).Length)
            ' After AddRow, Length is the index of the row just appended.
            rowToo = game.Data.StringListObj(sthtoo).Length
            ' This clamp lies inside the row loop but gives the same bound on every pass, since
            ' the target width does not change while copying.
            If game.Data.StringListObj(sthtoo).Width < colCount Then colCount = game.Data.StringListObj(sthtoo).Width
            For colStart = 0 To colCount
                game.Data.StringListObj(sthtoo).Data(rowToo, colStart) = game.Data.StringListObj(sth).Data(rowStart, colStart)
            Next
        Next
    End Sub
    Public Sub ExecSortStringList(ByVal id As Int32, ByVal col As Int32, ByVal sortMode As Int32, ByVal dat4 As Int32, ByVal datastring As String)
        Dim t1 As Int32
        Dim t2 As Int32
        Dim t3 As Int32
        Dim t4 As String
        Dim sth As Int32 = game.HandyFunctionsObj.GetStringListByID(id)
        If sth = -1 Then
            Exit Sub
        End If
        ' Bubble sort on column col that swaps whole rows (columns 0 to Width) and repeats passes
        ' until one pass makes no swap. sortMode 0 sorts descending, 1 ascending; any other value
        ' makes no swap, so one pass ends the loop. Example, descending on 3, 7, 5: pass one gives
        ' 7, 3, 5, then 7, 5, 3, and pass two makes no swap.
        t3 = 1
        Do While t3 = 1
            t3 = 0
            For t1 = 1 To game.Data.StringListObj(sth).Length
                ' Number columns compare by Val; all others compare as strings, so "10" sorts
                ' before "9" in text order. And binds tighter than Or in the condition below,
                ' giving (mode 0 and greater) or (mode 1 and smaller).
                If game.Data.StringListObj(sth).ColValueType(col) = NewEnums.LibVarValueType.Number Then
                    'mode=0 decreasing order
                    If sortMode = 0 And Val(game.Data.StringListObj(sth).Data(t1, col)) > Val(game.Data.StringListObj(sth).Data(t1 - 1, col)) Or sortMode = 1 And Val(game.Data.StringListObj(sth).Data(t1, col)) < Val(game.Data.StringListObj(sth).Data(t1 - 1, col)) Then
                        For t2 = 0 To game.Data.StringListObj(sth).Width
                            t4 = game.Data.StringListObj(sth).Data(t1 - 1, t2)
                            game.Data.StringListObj(sth).Data(t1 - 1, t2) = game.Data.StringListObj(sth).Data(t1, t2)
                            game.Data.StringListObj(sth).Data(t1, t2) = t4
                            t3 = 1
                        Next
                    End If
                Else
                    'mode=0 decreasing order
                    If sortMode = 0 And game.Data.StringListObj(sth).Data(t1, col) > game.Data.StringListObj(sth).Data(t1 - 1, col) Or sortMode = 1 And game.Data.StringListObj(sth).Data(t1, col) < game.Data.StringListObj(sth).Data(t1 - 1, col) Then
                        For t2 = 0 To game.Data.StringListObj(sth).Width
                            t4 = game.Data.StringListObj(sth).Data(t1 - 1, t2)
                            game.Data.StringListObj(sth).Data(t1 - 1, t2) = game.Data.StringListObj(sth).Data(t1, t2)
                            game.Data.StringListObj(sth).Data(t1, t2) = t4
                            t3 = 1
                        Next
                    End If
                End If
            Next
        Loop
    End Sub
    ''' <summary>
    ''' Adds entr to the entrenchment of each subformation of unit unr and clamps the result between
    ''' 0 and the maximum for its hex. Example: 40 plus -50 is -10, which becomes 0.
    ''' </summary>
    Public Sub ExecChangeUnitEntrenchment(ByVal unr As Int32, ByVal entr As Int32, ByVal dat3 As Int32, ByVal dat4 As Int32, ByVal datastring As String)
        Dim sfi As Int32
        Dim sf As Int32
        Dim he As Int32 = game.Data.MapObj(game.Data.UnitObj(unr).Map).HexObj(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y).LandscapeType
        Dim gr As Int32
        Dim mae As Int32
        For sfi = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(sfi)
            game.Data.SFObj(sf).CurrentEntrench += entr
            gr = game.Data.SFTypeObj(game.Data.SFObj(sf).Type).UnitGroup
            If 0 > game.Data.SFObj(sf).CurrentEntrench Then game.Data.SFObj(sf).CurrentEntrench = 0
            ' The maximum is fetched per subformation because it depends on that subformation's
            ' unit group.
            mae = game.HandyFunctionsObj.GetMaximumEntrench(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, gr)
            If game.Data.SFObj(sf).CurrentEntrench > mae Then game.Data.SFObj(sf).CurrentEntrench = mae
        Next
    End Sub
End Class
