' Script-event handlers that edit game state in place through the shared game object. Each takes
' up to four numeric parameters plus a string; many treat -1 as "any" or "none" and return early
' when an ID lookup gives -1. One group keeps per-commander lists of automatic events and chances
' on historical units, and another builds and trims string lists by rows and columns. A third
' marks string-list rows, or clears the officer pool, by matching commander names, regimes and
' peoples. A fourth moves units or changes their regime, then either claims the target hex or
' starts a single-unit battle; the rest set tab slots, AI defense values, movement costs and
' percentage scaling of unit stats, and send an optional metrics request over HTTP.
Imports System.Math
Imports ICSharpCode.SharpZipLib.Zip
Imports System.Net

Imports WindowsApplication1.HandyFunctionsClass


Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Gives the historical unit behind unit dat1 one new auto event drawn at random from the
    ''' string list whose ID is dat2. Column 1 of the drawn row supplies the event, column 2 its
    ''' chance (read with Val) and column 3 a text tag added to the description. Units with no
    ''' historical record (-1) are skipped.
    ''' </summary>
    Public Sub ExecCommanderAddAutoEvent(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim hisunit As Integer = game.Data.UnitObj(dat1).Historical
        Dim trg As Integer
        Dim st = dat2
        Dim y As Integer
        Dim ev, i, x As Integer
        Dim destT As Coordinate
        Dim vartyp As Integer
        Dim xtra As String = ""
        Dim xtra2 As String = ""
        Dim h As Integer
        Dim plus As String = ""
        Dim ok As Integer
        Dim ok2 As Integer

        If hisunit = -1 Then Exit Sub
        trg = hisunit

        ' Caps the number of random draws, so a list whose rows are all rejected ends after 100
        ' tries instead of looping forever.
        Const aantal As Integer = 100
        Dim stl As Integer = game.HandyFunctionsObj.GetStringListByID(st)
        If stl > -1 Then
            Dim a As Integer = 0
            Do While a < aantal
                Dim chosen_one As Integer

                a += 1
                chosen_one = game.ProcessingObj.GetRandomFromStringList(stl, 0)

                ' A draw is accepted only when no stored entry from index 0 through
                ' AutoEventCounter equals the row number returned by GetRandomFromStringList.
                ok = 1
                For h = 0 To game.Data.HistoricalUnitObj(trg).AutoEventCounter
                    If game.Data.HistoricalUnitObj(trg).AutoEvent(h) = chosen_one Then ok = 0
                Next h

                If ok = 1 Then
                    ' Setting the counter to 200 ends the Do loop after this pass, because 200 is
                    ' not below 100, so at most one event is added per call.
                    a = 200
                    ' AutoEventCounter is the last valid index, not a count: it is raised first,
                    ' and both arrays are then resized with Preserve so the new slot exists while
                    ' the earlier entries are kept.
                    game.Data.HistoricalUnitObj(trg).AutoEventCounter += 1
                    ReDim Preserve game.Data.HistoricalUnitObj(trg).AutoEvent(game.Data.HistoricalUnitObj(trg).AutoEventCounter)
                    ReDim Preserve game.Data.HistoricalUnitObj(trg).AutoChance(game.Data.HistoricalUnitObj(trg).AutoEventCounter)
                    game.Data.HistoricalUnitObj(trg).AutoEvent(game.Data.HistoricalUnitObj(trg).AutoEventCounter) = CInt(game.Data.StringListObj(stl).Data(chosen_one, 1))
                    game.Data.HistoricalUnitObj(trg).AutoChance(game.Data.HistoricalUnitObj(trg).AutoEventCounter) = Val(game.Data.StringListObj(stl).Data(chosen_one, 2))

                    ' The tag is appended with a leading space only when InStr does not already
                    ' find it in the description, so repeated draws of rows with the same tag do
                    ' not duplicate the text.
                    If (InStr(game.Data.HistoricalUnitObj(trg).Descript, game.Data.StringListObj(stl).Data(chosen_one, 3)) <= 0) Then
                        game.Data.HistoricalUnitObj(trg).Descript += " " & game.Data.StringListObj(stl).Data(chosen_one, 3)
                    End If

                End If
            Loop
        End If
    End Sub

    ''' <summary>
    ''' Adds or removes one auto event on a historical unit. The unit is taken from unit dat1 when
    ''' dat1 &gt; -1, otherwise from historical ID dat4. A dat3 of 0 or more appends event dat2 with
    ''' chance dat3; a negative dat3 removes the first entry equal to dat2.
    ''' </summary>
    Public Sub ExecCommanderAddAutoEvent2(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim hisunit As Integer = -1
        Dim trg As Integer
        Dim y, ev, i, x, h, ok, ok2 As Integer
        Dim destT As Coordinate
        Dim vartyp As Integer
        Dim xtra As String = ""
        Dim xtra2 As String = ""
        Dim k As Integer

        If dat1 > -1 Then
            hisunit = game.Data.UnitObj(dat1).Historical
        ElseIf dat4 > -1 Then
            hisunit = game.HandyFunctionsObj.GetHistoricalUnitByID(dat4)
        End If
        If hisunit = -1 Then Exit Sub
        trg = hisunit

        If dat3 > -1 Then
            game.Data.HistoricalUnitObj(trg).AutoEventCounter += 1
            ReDim Preserve game.Data.HistoricalUnitObj(trg).AutoEvent(game.Data.HistoricalUnitObj(trg).AutoEventCounter)
            ReDim Preserve game.Data.HistoricalUnitObj(trg).AutoChance(game.Data.HistoricalUnitObj(trg).AutoEventCounter)
            game.Data.HistoricalUnitObj(trg).AutoEvent(game.Data.HistoricalUnitObj(trg).AutoEventCounter) = dat2
            game.Data.HistoricalUnitObj(trg).AutoChance(game.Data.HistoricalUnitObj(trg).AutoEventCounter) = dat3
        Else
            ' Removal shifts every later entry down one slot and lowers the counter without
            ' shrinking the arrays. For example, with events 5,7,9 and counter 2, removing 7
            ' copies 9 into slot 1 and sets the counter to 1; slot 2 still holds 9 but falls
            ' outside the range that is read.
            Dim foundpos As Integer = -1
            For i = 0 To game.Data.HistoricalUnitObj(hisunit).AutoEventCounter
                If game.Data.HistoricalUnitObj(hisunit).AutoEvent(i) = dat2 Then
                    foundpos = i
                    Exit For
                End If
            Next i
            If foundpos > -1 Then
                For i = foundpos To game.Data.HistoricalUnitObj(hisunit).AutoEventCounter - 1
                    game.Data.HistoricalUnitObj(hisunit).AutoEvent(i) = game.Data.HistoricalUnitObj(hisunit).AutoEvent(i + 1)
                    game.Data.HistoricalUnitObj(hisunit).AutoChance(i) = game.Data.HistoricalUnitObj(hisunit).AutoChance(i + 1)
                Next i
                game.Data.HistoricalUnitObj(trg).AutoEventCounter -= 1
            End If
        End If
    End Sub

    ''' <summary>
    ''' Creates a new string list, then grows it by dat1 rows and dat2 columns. Zero or negative
    ''' counts add nothing.
    ''' </summary>
    Public Sub ExecAddStringList(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim stl As Integer
        Dim y As Integer
        Dim ev, i, x As Integer
        Dim destT As Coordinate
        Dim vartyp As Integer
        Dim xtra As String = ""
        Dim xtra2 As String = ""
        Dim h As Integer
        Dim plus As String = ""
        Dim ok As Integer
        Dim ok2 As Integer

        ' The new list is addressed through StringListCounter, so this relies on AddStringList
        ' leaving the new list at the highest index.
        game.Data.AddStringList()
        Do While dat1 > 0
            dat1 -= 1
            ' Each row is inserted at the current Length, so it lands at the end; Length is read
            ' again on every pass, which makes the position move along as the list grows.
            game.Data.StringListObj(game.Data.StringListCounter).AddRow(game.Data.StringListObj(game.Data.StringListCounter).Length)
        Loop
        Do While dat2 > 0
            dat2 -= 1
            ' Columns are likewise appended at the current Width, each one headed "New Col".
            game.Data.StringListObj(game.Data.StringListCounter).AddCol(game.Data.StringListObj(game.Data.StringListCounter).Width, "New Col")
        Loop

    End Sub
    ''' <summary>
    ''' Grows the existing string list with ID dat1 by dat2 rows and dat3 columns, appending each at
    ''' the end just as ExecAddStringList does. An unknown ID does nothing.
    ''' </summary>
    Public Sub ExecAddStringListCells(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim stl As Integer = game.HandyFunctionsObj.GetStringListByID(dat1)
        Dim y As Integer
        Dim ev, i, x As Integer
        Dim destT As Coordinate
        Dim vartyp As Integer
        Dim xtra As String = ""
        Dim xtra2 As String = ""
        Dim h As Integer
        Dim plus As String = ""
        Dim ok As Integer
        Dim ok2 As Integer
        If stl = -1 Then Exit Sub
        Do While dat2 > 0
            dat2 -= 1
            game.Data.StringListObj(stl).AddRow(game.Data.StringListObj(stl).Length)
        Loop
        Do While dat3 > 0
            dat3 -= 1
            game.Data.StringListObj(stl).AddCol(game.Data.StringListObj(stl).Width, "New Col")
        Loop
    End Sub

    ''' <summary>
    ''' Removes row dat2 from the string list with ID dat1.
    ''' </summary>
    Public Sub ExecRemoveStringListRow(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim stl As Integer = game.HandyFunctionsObj.GetStringListByID(dat1)
        Dim y As Integer
        Dim ev, i, x As Integer
        Dim destT As Coordinate
        Dim vartyp As Integer
        Dim xtra As String = ""
        Dim xtra2 As String = ""
        Dim h As Integer
        Dim plus As String = ""
        Dim ok As Integer
        Dim ok2 As Integer
        If stl = -1 Then Exit Sub
        ' Accepts indexes 0 through Length inclusive, matching the 0-to-Length loops used
        ' elsewhere in this class.
        If dat2 < 0 Or dat2 > game.Data.StringListObj(stl).Length Then Exit Sub

        game.Data.StringListObj(stl).RemoveRow(dat2)
    End Sub
    ''' <summary>
    ''' Removes column dat2 from the string list with ID dat1. The index must lie in 0 through Width
    ''' inclusive.
    ''' </summary>
    Public Sub ExecRemoveStringListCol(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim stl As Integer = game.HandyFunctionsObj.GetStringListByID(dat1)
        Dim y As Integer
        Dim ev, i, x As Integer
        Dim destT As Coordinate
        Dim vartyp As Integer
        Dim xtra As String = ""
        Dim xtra2 As String = ""
        Dim h As Integer
        Dim plus As String = ""
        Dim ok As Integer
        Dim ok2 As Integer
        If stl = -1 Then Exit Sub
        If dat2 < 0 Or dat2 > game.Data.StringListObj(stl).Width Then Exit Sub

        game.Data.StringListObj(stl).RemoveCol(dat2)
    End Sub

    ''' <summary>
    ''' Binds event ev and caption name to one of four extra tab slots. Any tabNr of 1 or less,
    ''' including 0 and negative values, selects the first slot, and values above 4 change nothing.
    ''' </summary>
    Public Sub ExecSetExtraTab(ByVal name As String, ByVal ev As Integer, ByVal tabNr As Integer, ByVal pow As Integer, ByVal datastring As String)
        If tabNr <= 1 Then
            game.Data.ExtraTabEvent = ev
            game.Data.ExtraTabName = name
        ElseIf tabNr = 2 Then
            game.Data.ExtraTabEvent2 = ev
            game.Data.ExtraTabName2 = name
        ElseIf tabNr = 3 Then
            game.Data.ExtraTabEvent3 = ev
            game.Data.ExtraTabName3 = name
        ElseIf tabNr = 4 Then
            game.Data.ExtraTabEvent4 = ev
            game.Data.ExtraTabName4 = name
        End If
    End Sub

    ''' <summary>
    ''' Writes AI defense value pow at hex x,y for regime reg. The matrix is created on first use,
    ''' sized from map 0, so later calls reuse and update the same matrix.
    ''' </summary>
    Public Sub ExecChangeAIDefense(ByVal reg As Integer, ByVal x As Integer, ByVal y As Integer, ByVal pow As Integer, ByVal datastring As String)
        If IsNothing(game.Data.RegimeObj(reg).AIDefense(0)) Then game.Data.RegimeObj(reg).AIDefense(0) = New MapMatrix2(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)

        game.Data.RegimeObj(reg).AIDefense(0).Value(x, y) = pow

    End Sub

    ''' <summary>
    ''' Adds dat2 to the experience of the commander behind unit dat1, clamping at zero. For
    ''' example, Xp 30 with dat2 -50 gives -20, which is then set to 0.
    ''' </summary>
    Public Sub ExecGiveCommanderXP(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim hisunit As Integer
        Dim trg As Integer
        Dim y, ev, i, x, h As Integer
        Dim destT As Coordinate
        Dim vartyp As Integer
        Dim xtra As String = ""
        Dim xtra2 As String = ""
        Dim plus As String = ""
        Dim ok As Integer
        Dim ok2 As Integer

        hisunit = game.Data.UnitObj(dat1).Historical
        If hisunit = -1 Then Exit Sub
        trg = hisunit

        game.Data.HistoricalUnitObj(hisunit).Xp += dat2
        If 0 > game.Data.HistoricalUnitObj(hisunit).Xp Then game.Data.HistoricalUnitObj(hisunit).Xp = 0
    End Sub

    ''' <summary>
    ''' Passes dat1 and dat2 through to RecruitOfficer as its first and fourth arguments, with False
    ''' and -1 fixed in between.
    ''' </summary>
    Public Sub ExecCreateCommander(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        game.ProcessingObj.RecruitOfficer(dat1, False, -1, dat2)
    End Sub
    ''' <summary>
    ''' Marks rows of string list strlid whose commander is already active. Column 0 holds a
    ''' historical unit ID, and column 1 is set to 1 for a row whose flag is 0 and whose commander
    ''' name is shared by a pool officer of regime reg (any regime when reg is -1) or by the
    ''' commander of any HQ unit.
    ''' </summary>
    Public Sub ExecRemoveActiveOfficersFromStringlist(ByVal reg As Integer, ByVal strlid As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim sl As Integer = game.HandyFunctionsObj.GetStringListByID(strlid)
        Dim hisunit, y, x As Integer
        If sl = -1 Then Exit Sub
        Dim k As Integer
        Dim ok As Integer

        ' Replaces Nothing names with empty strings so the Length checks and name comparisons
        ' below never meet a null reference.
        For k = 0 To game.Data.HistoricalUnitCounter
            If IsNothing(game.Data.HistoricalUnitObj(k).CommanderName) Then game.Data.HistoricalUnitObj(k).CommanderName = ""
        Next k

        For y = 0 To game.Data.StringListObj(sl).Length
            hisunit = game.Data.StringListObj(sl).Data(y, 0)
            hisunit = game.HandyFunctionsObj.GetHistoricalUnitByID(hisunit)
            ' Rows already flagged, and commanders with an empty name, are passed over. Matching
            ' is by name alone, so every officer with that name counts as active.
            If hisunit > -1 AndAlso CInt(game.Data.StringListObj(sl).Data(y, 1)) = 0 _
                                                                                 AndAlso (game.Data.HistoricalUnitObj(hisunit).CommanderName.Length > 0) Then
                ok = 0
                For k = 0 To game.Data.HistoricalUnitCounter
                    If game.Data.HistoricalUnitObj(k).CommanderName = game.Data.HistoricalUnitObj(hisunit).CommanderName AndAlso game.Data.HistoricalUnitObj(k).Pool AndAlso (game.Data.HistoricalUnitObj(k).TempRegime = reg Or reg = -1) Then ok = 1
                Next k
                For ph = 0 To game.Data.UnitCounter
                    If game.Data.UnitObj(ph).Historical > -1 AndAlso game.Data.UnitObj(ph).IsHQ Then
                        k = game.Data.UnitObj(ph).Historical
                        If game.Data.HistoricalUnitObj(k).CommanderName = game.Data.HistoricalUnitObj(hisunit).CommanderName Then ok = 1
                    End If
                Next ph

                If ok = 1 Then game.Data.StringListObj(sl).Data(y, 1) = 1

            End If
        Next y
    End Sub
    ''' <summary>
    ''' Same marking as the method above, but a row is flagged when any historical unit with the
    ''' same commander name belongs to people ppl. Because the scan includes the row's own unit, a
    ''' ppl of -1 flags every unflagged row whose commander has a non-empty name.
    ''' </summary>
    Public Sub ExecRemovePeopleOfficersFromStringlist(ByVal ppl As Integer, ByVal strlid As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim sl As Integer = game.HandyFunctionsObj.GetStringListByID(strlid)
        Dim hisunit, y, x As Integer
        If sl = -1 Then Exit Sub
        Dim k As Integer
        Dim ok As Integer

        For k = 0 To game.Data.HistoricalUnitCounter
            If IsNothing(game.Data.HistoricalUnitObj(k).CommanderName) Then game.Data.HistoricalUnitObj(k).CommanderName = ""
        Next k

        For y = 0 To game.Data.StringListObj(sl).Length
            hisunit = game.Data.StringListObj(sl).Data(y, 0)
            hisunit = game.HandyFunctionsObj.GetHistoricalUnitByID(hisunit)
            If hisunit > -1 AndAlso (hisunit > -1 And CInt(game.Data.StringListObj(sl).Data(y, 1)) = 0 _
                                                                                 And (game.Data.HistoricalUnitObj(hisunit).CommanderName.Length > 0)) Then
                ok = 0
                For k = 0 To game.Data.HistoricalUnitCounter
                    If game.Data.HistoricalUnitObj(k).CommanderName = game.Data.HistoricalUnitObj(hisunit).CommanderName AndAlso (game.Data.HistoricalUnitObj(k).People = ppl Or ppl = -1) Then
                        ok = 1
                    End If
                Next k

                If ok = 1 Then game.Data.StringListObj(sl).Data(y, 1) = 1

            End If
        Next y
    End Sub
    ''' <summary>
    ''' Takes officers out of the pool by clearing their Pool flag. An officer is cleared only if it
    ''' is in the pool of regime reg and belongs to people ppl (either may be -1 for any), and, when
    ''' vartyp is not -1, only if GiveHisVarValue(vartyp) equals varqty.
    ''' </summary>
    Public Sub ExecRemoveOfficerFromPool(ByVal reg As Integer, ByVal ppl As Integer, ByVal vartyp As Integer, ByVal varqty As Integer, ByVal datastring As String)
        Dim y As Integer
        Dim ev, i, x, k As Integer
        Dim destT As Coordinate
        Dim deletechance As Integer
        Dim plus As String = ""
        Dim ok As Integer
        Dim ok2 As Integer
        For k = 0 To game.Data.HistoricalUnitCounter
            If IsNothing(game.Data.HistoricalUnitObj(k).CommanderName) Then game.Data.HistoricalUnitObj(k).CommanderName = ""
        Next k

        For y = 0 To game.Data.HistoricalUnitCounter
            deletechance = 0
            If game.Data.HistoricalUnitObj(y).Pool AndAlso (game.Data.HistoricalUnitObj(y).TempRegime = reg Or reg = -1) Then
                If game.Data.HistoricalUnitObj(y).People = ppl Or ppl = -1 Then
                    If vartyp = -1 Then
                        deletechance = 1
                    ElseIf game.Data.HistoricalUnitObj(y).GiveHisVarValue(vartyp) = varqty Then
                        deletechance = 1
                    End If
                End If
                If deletechance = 1 Then game.Data.HistoricalUnitObj(y).Pool = False
            End If
        Next y
    End Sub

    ''' <summary>
    ''' Moves unit dat1 to hex dat2,dat3 on the event map; dat4 is not read. After the move, either
    ''' a single-unit battle is fought or the hex is taken over. A unit of -1 or an x of -1 does
    ''' nothing.
    ''' </summary>
    Public Sub ExecMoveUnit(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim unt As Integer
        Dim destT As Coordinate
        Dim TempVarInt As Integer
        Dim xtra As String = ""
        Dim xtra2 As String = ""
        Dim reg As Integer
        Dim ok As Integer
        Dim ok2 As Boolean

        unt = dat1

        If unt = -1 Or dat2 = -1 Then Exit Sub

        Dim x2 As Integer = dat2
        Dim y2 As Integer = dat3
        reg = game.Data.UnitObj(unt).Regime
        ' Recon and ZOC are updated while the unit still carries its old X, Y and Map, which are
        ' passed as the origin along with the destination.
        game.HandyFunctionsObj.SetHexReconAndZOCUnitMoves(game.Data.UnitObj(unt).X, game.Data.UnitObj(unt).Y, game.Data.UnitObj(unt).Map, x2, y2, game.EditObj.EventMap, reg, unt, False, False, True, 0)

        ' The old hex list and the removal history entry must use X and Y before the lines below
        ' overwrite them; otherwise the unit would stay listed in its old hex.
        game.Data.MapObj(game.EditObj.EventMap).HexObj(game.Data.UnitObj(unt).X, game.Data.UnitObj(unt).Y).RemoveUnitFromList(unt)
        game.HandyFunctionsObj.HistoryAddHex(game.Data.UnitObj(unt).X, game.Data.UnitObj(unt).Y, game.EditObj.EventMap, -1, -1, -1, -1, Nothing, -1, "Unit is removed from hex", -1, -1, False, "", "")
        game.Data.MapObj(game.EditObj.EventMap).HexObj(x2, y2).AddUnitToList(unt)
        game.Data.UnitObj(unt).X = x2
        game.Data.UnitObj(unt).Y = y2
        game.Data.UnitObj(unt).Map = game.EditObj.EventMap

        ' If the hex already belongs to the unit's regime, or the regime's relation value to the
        ' hex owner is 2, the move ends here: there is no battle, no change of owner and no step
        ' increment.
        If game.Data.MapObj(game.EditObj.EventMap).HexObj(x2, y2).Regime > -1 AndAlso game.Data.RegimeObj(reg).RegimeRel(game.Data.MapObj(game.EditObj.EventMap).HexObj(x2, y2).Regime) = 2 Then ok2 = True
        If game.Data.MapObj(game.EditObj.EventMap).HexObj(x2, y2).Regime = reg Or ok2 = True Then Exit Sub
        ' A battle starts only when enemy units in the hex are visible to the moving regime. The
        ' combat list holds just this unit, and the edit target is reset to -1,-1 afterwards.
        If game.HandyFunctionsObj.VisibleEnemyUnitsInHex(x2, y2, game.EditObj.EventMap, reg, True, False, False) Then
            game.TempCombat = New CombatClass(game, False)
            destT = New Coordinate()
            destT.x = x2
            destT.y = y2

            game.EditObj.TempUnitList = New UnitList()
            game.EditObj.TempUnitList.add(unt, -1, -1, -1)

            game.TempCombat.Init(destT, 1, game.EditObj.TempUnitList, 31, False, False)
            game.TempCombat.DoBattle()
            game.TempCombat.EndBattle()

            game.EditObj.TargetX = -1
            game.EditObj.TargetY = -1
        Else
            ' Land hexes change owner to the mover, while sea hexes keep their owner. StepNr is
            ' raised whether or not the owner changed.
            If Not game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(x2, y2).LandscapeType).IsSea Then game.Data.MapObj(game.EditObj.EventMap).HexObj(x2, y2).Regime = reg
            game.Data.StepNr += 1
            game.HandyFunctionsObj.HistoryAddHex(x2, y2, game.EditObj.EventMap, -1, -1, -1, -1, Nothing, -1, "Unit is moved to this hex", -1, -1, False, "", "")
        End If
    End Sub

    ''' <summary>
    ''' Moves several units at once to hex dat2,dat3 on the event map. The historical IDs his and
    ''' dat4 are first turned into indexes. A unit qualifies if its historical matches his or dat4
    ''' and its PreDef is -1, or if its HQ unit's historical matches dat4, which carries along units
    ''' under that HQ whatever their PreDef.
    ''' </summary>
    Public Sub ExecMoveHistoricalUnit(ByVal his As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim unt As Integer
        Dim destT As Coordinate
        Dim TempVarInt As Integer
        Dim xtra As String = ""
        Dim xtra2 As String = ""
        Dim reg As Integer
        Dim ok As Integer
        Dim ok3 As Integer
        Dim ok2 As Boolean

        Dim x2 As Integer = dat2
        Dim y2 As Integer = dat3
        If his > -1 Then his = game.HandyFunctionsObj.GetHistoricalUnitByID(his)
        If dat4 > -1 Then dat4 = game.HandyFunctionsObj.GetHistoricalUnitByID(dat4)
        For unt = 0 To game.Data.UnitCounter
            ok = 0
            ' The his > -1 test keeps units without a historical record (Historical = -1) from
            ' matching when his is -1.
            If game.Data.UnitObj(unt).Historical = his And his > -1 AndAlso game.Data.UnitObj(unt).PreDef = -1 Then ok = 1
            If game.Data.UnitObj(unt).Historical = dat4 And dat4 > -1 AndAlso game.Data.UnitObj(unt).PreDef = -1 Then ok = 1
            If game.Data.UnitObj(unt).HQ > -1 AndAlso dat4 > -1 Then
                If game.Data.UnitObj(game.Data.UnitObj(unt).HQ).Historical = dat4 Then ok = 1
            End If
            If ok = 1 Then
                ok3 = unt
                reg = game.Data.UnitObj(ok3).Regime
                game.HandyFunctionsObj.SetHexReconAndZOCUnitMoves(game.Data.UnitObj(ok3).X, game.Data.UnitObj(ok3).Y, game.Data.UnitObj(ok3).Map, x2, y2, game.EditObj.EventMap, reg, ok3, False, False, True, 0)
                game.Data.MapObj(game.EditObj.EventMap).HexObj(game.Data.UnitObj(ok3).X, game.Data.UnitObj(ok3).Y).RemoveUnitFromList(ok3)
                game.HandyFunctionsObj.HistoryAddHex(game.Data.UnitObj(ok3).X, game.Data.UnitObj(ok3).Y, game.EditObj.EventMap, -1, -1, -1, -1, Nothing, -1, "Unit is removed from hex", -1, -1, False, "", "")
                game.Data.MapObj(game.EditObj.EventMap).HexObj(x2, y2).AddUnitToList(ok3)
                game.Data.UnitObj(ok3).X = x2
                game.Data.UnitObj(ok3).Y = y2
                game.Data.UnitObj(ok3).Map = game.EditObj.EventMap
                If game.Data.MapObj(game.EditObj.EventMap).HexObj(x2, y2).Regime > -1 AndAlso game.Data.RegimeObj(reg).RegimeRel(game.Data.MapObj(game.EditObj.EventMap).HexObj(x2, y2).Regime) = 2 Then ok2 = True
                ' Continue For skips only the battle and hex claim for this unit; the loop goes on
                ' to the remaining candidates.
                If game.Data.MapObj(game.EditObj.EventMap).HexObj(x2, y2).Regime = reg Or ok2 = True Then
                    Continue For
                End If
                If game.HandyFunctionsObj.VisibleEnemyUnitsInHex(x2, y2, game.EditObj.EventMap, reg, True, False, False) Then
                    game.TempCombat = New CombatClass(game, False)
                    destT = New Coordinate()
                    destT.x = x2
                    destT.y = y2
                    game.EditObj.TempUnitList = New UnitList()
                    game.EditObj.TempUnitList.add(ok3, -1, -1, -1)
                    game.TempCombat.Init(destT, 1, game.EditObj.TempUnitList, 31, False, False)
                    game.TempCombat.DoBattle()
                    game.TempCombat.EndBattle()
                Else
                    ' Each unit that takes a hex without battle raises StepNr and adds a history
                    ' entry, so moving three units adds up to three steps.
                    If Not game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(x2, y2).LandscapeType).IsSea Then game.Data.MapObj(game.EditObj.EventMap).HexObj(x2, y2).Regime = reg
                    game.Data.StepNr += 1
                    game.HandyFunctionsObj.HistoryAddHex(x2, y2, game.EditObj.EventMap, -1, -1, -1, -1, Nothing, -1, "Unit is moved to this hex", -1, -1, False, "", "")
                End If
            End If
        Next unt
    End Sub

    ''' <summary>
    ''' Gives unit dat1 to regime dat2 without moving it, then handles its own hex as if it had just
    ''' arrived. The hex stays with its current owner if that is the new regime or a regime related
    ''' by value 2, a battle starts if enemies visible to the new regime share the hex, and
    ''' otherwise the hex is claimed.
    ''' </summary>
    Public Sub ExecChangeUnitRegime(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim unt As Integer
        Dim destT As Coordinate
        Dim TempVarInt As Integer
        Dim xtra As String = ""
        Dim xtra2 As String = ""
        Dim reg As Integer
        Dim ok As Integer
        Dim ok2 As Boolean

        Dim x2 As Integer = game.Data.UnitObj(dat1).X
        Dim y2 As Integer = game.Data.UnitObj(dat1).Y
        unt = dat1
        reg = game.Data.UnitObj(unt).Regime
        ' ZOC points are removed under the old regime before Regime is overwritten; doing it
        ' afterwards would remove them from the wrong regime.
        game.HandyFunctionsObj.RemoveZOCPts(game.Data.UnitObj(unt).X, game.Data.UnitObj(unt).Y, game.Data.UnitObj(unt).Map, game.HandyFunctionsObj.GetUnitZOC(unt), reg)
        game.Data.UnitObj(unt).Regime = dat2
        reg = dat2
        ' Passing -1 as the origin adds recon and ZOC for the new regime at the current hex only.
        game.HandyFunctionsObj.SetHexReconAndZOCUnitMoves(-1, -1, -1, x2, y2, game.Data.UnitObj(unt).Map, dat2, unt, False, False, True, 0)

        ' The hex checks read the event map at the unit's coordinates, although the ZOC update
        ' above used the unit's own Map.
        If game.Data.MapObj(game.EditObj.EventMap).HexObj(x2, y2).Regime > -1 AndAlso game.Data.RegimeObj(reg).RegimeRel(game.Data.MapObj(game.EditObj.EventMap).HexObj(x2, y2).Regime) = 2 Then ok2 = True
        If game.Data.MapObj(game.EditObj.EventMap).HexObj(x2, y2).Regime = reg Or ok2 = True Then Exit Sub
        If game.HandyFunctionsObj.VisibleEnemyUnitsInHex(x2, y2, game.EditObj.EventMap, reg, True, False, False) Then
            game.TempCombat = New CombatClass(game, False)
            destT = New Coordinate()
            destT.x = x2
            destT.y = y2

            game.EditObj.TempUnitList = New UnitList()
            game.EditObj.TempUnitList.add(unt, -1, -1, -1)

            game.TempCombat.Init(destT, 1, game.EditObj.TempUnitList, 31, False, False)
            game.TempCombat.DoBattle()
            game.TempCombat.EndBattle()
        Else
            If Not game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(x2, y2).LandscapeType).IsSea Then game.Data.MapObj(game.EditObj.EventMap).HexObj(x2, y2).Regime = reg
            game.Data.StepNr += 1
            game.HandyFunctionsObj.HistoryAddHex(x2, y2, game.EditObj.EventMap, -1, -1, -1, -1, Nothing, -1, "Unit changes regime", -1, -1, False, "", "")

        End If
    End Sub


    ''' <summary>
    ''' Sets movement cost entry dat2 of landscape type dat1 to dat3; neither index is checked.
    ''' </summary>
    Public Sub ExecChangeLandscapeMovementCost(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        game.Data.LandscapeTypeObj(dat1).MoveCost(dat2) = dat3
    End Sub

    Public Sub ExecMetric(ByVal dat1 As String, ByVal dat2 As String, ByVal dat3 As String, ByVal dat4 As String, ByVal datastring As String)
        Dim st As String
        Dim tp As String
        Dim ok As Boolean = False
        If IsNothing(game.EditObj) Then Exit Sub
        If IsNothing(game.Metrics2URL) Then Exit Sub
        ' The earlier IsNothing checks make it safe to read Metrics2URL.Length here even though
        ' And evaluates both sides.
        If game.EditObj.allowMetrics And game.Metrics2URL.Length > 4 AndAlso InStr(game.Metrics2URL, "http://") > 0 Then
            Try
                tp = "?"
                tp += "t2=" & game.HandyFunctionsObj.Encrypt(game.EditObj.PbemSerial)
                tp += "&t3=" & 100.ToString
                tp += "&t4=" & game.Data.Name
                tp += "&t5=" & game.Data.scenarioVersionMaster
                tp += "&t6=" & game.Data.GameID.ToString
                tp += "&t7=" & game.Data.Round.ToString
                tp += "&t8=" & game.Data.Turn.ToString
                tp += "&t9=" & game.Data.Winner.ToString
                tp += "&t10=" & dat1.ToString
                tp += "&t11=" & dat2.ToString
                tp += "&t12=" & dat3.ToString
                tp += "&t13=" & dat4.ToString
                ' Builds a 12-character flag string, one character per variant slot 0 to 11. For
                ' example, if Variants(0) = 3 and GameSlot(3) = 5 the first character is 1, while
                ' a negative Variants(1) gives 0 for the second.
                Dim str As String = ""
                For i As Integer = 0 To 11
                    If game.Data.Variants(i) >= 0 Then
                        If game.Data.GameSlot(game.Data.Variants(i)) > 0 Then str += "1" Else str += "0"
                    Else
                        str += "0"
                    End If
                Next i
                tp += "&t14=" & str
                tp += "&t15=.01"
                tp += "&t16=" & game.Data.Product.ToString
                Dim request As System.Net.WebRequest = System.Net.WebRequest.Create(game.Metrics2URL & tp)
                Dim response As System.Net.WebResponse
                Try
                    response = request.GetResponse()
                    Dim dataStream As System.IO.Stream = response.GetResponseStream()
                    Dim reader As New System.IO.StreamReader(dataStream, System.Text.Encoding.ASCII)
                    st = reader.ReadToEnd()
                    reader.Close()
                    response.Close()
                    ' The reply is read as ASCII in full. Only the exact text CLOSED disables
                    ' metrics; any other reply leaves them on.
                    If st = "CLOSED" Then
                        game.EditObj.allowMetrics = False
                        ok = True
                    End If
                Catch
                    game.EditObj.allowMetrics = False
                    ok = True
                End Try


                request = Nothing : response = Nothing
            Catch
                game.EditObj.allowMetrics = False
                ok = True
            End Try

        End If
        ' Saving happens only when metrics were switched off, so the allowMetrics change is
        ' written to editobj.txt in AppPath.
        If ok = True Then game.EditObj.Save(game.AppPath & "editobj.txt")
    End Sub

    ''' <summary>
    ''' Sets the movement cost overrule entry dat2 of road type dat1 to dat3.
    ''' </summary>
    Public Sub ExecChangeRoadTypeMovementCost(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        game.Data.RoadTypeObj(dat1).MoveCostOverrule(dat2) = dat3
    End Sub

    ''' <summary>
    ''' Scales DefPower by dat3 percent for each SF type matching dat1 and unit group dat2, where -1
    ''' means all. For example, 40 at 150 becomes 60. CInt rounds halves to even, so 45 at 50 gives
    ''' 22.5, which becomes 22. Repeated calls compound.
    ''' </summary>
    Public Sub ExecModifyHitPoints(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim vb As Integer
        For vb = 0 To game.Data.SFTypeCounter
            If (vb = dat1 Or dat1 = -1) AndAlso (dat2 = -1 Or game.Data.SFTypeObj(vb).UnitGroup = dat2) Then
                game.Data.SFTypeObj(vb).DefPower = CInt(game.Data.SFTypeObj(vb).DefPower * (dat3 / 100))
            End If
        Next vb
    End Sub
    ''' <summary>
    ''' Scales the HitPoints and HitPointsDef entries of SF type dat1 (-1 for all) by dat3 percent,
    ''' either for column dat2 alone or for all 100 columns when dat2 is -1. The / operator divides
    ''' in floating point, so 7 at 50 gives 3.5, which CInt rounds to 4.
    ''' </summary>
    Public Sub ExecModifyHitPoints2(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim vb As Integer
        Dim vb2 As Integer
        For vb = 0 To game.Data.SFTypeCounter
            If vb = dat1 Or dat1 = -1 Then
                For vb2 = 0 To 99
                    If dat2 = -1 OrElse vb2 = dat2 Then
                        game.Data.SFTypeObj(vb).HitPoints(vb2) = CInt(game.Data.SFTypeObj(vb).HitPoints(vb2) * dat3 / 100)
                        game.Data.SFTypeObj(vb).HitPointsDef(vb2) = CInt(game.Data.SFTypeObj(vb).HitPointsDef(vb2) * dat3 / 100)
                    End If
                Next vb2
            End If
        Next vb
    End Sub
    ''' <summary>
    ''' Scales AirAPRule by dat3 percent for SF types filtered by type and unit group in the same
    ''' way as ExecModifyHitPoints, so 0 stays 0 and the results round as CInt does.
    ''' </summary>
    Public Sub ExecModifyAirOverrule(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim vb As Integer
        For vb = 0 To game.Data.SFTypeCounter
            If (vb = dat1 Or dat1 = -1) AndAlso (dat2 = -1 Or game.Data.SFTypeObj(vb).UnitGroup = dat2) Then
                game.Data.SFTypeObj(vb).AirAPRule = CInt(game.Data.SFTypeObj(vb).AirAPRule * (dat3 / 100))
            End If
        Next vb
    End Sub

End Class
