' Event commands that edit shared game state held in game.Data and game.EditObj. They add, remove
' and reorder regimes, move units and hexes between regimes, and set global, temporary and
' per-regime slots and strings. They also treat string lists as key/value tables and change
' historical units' skill values, temp fields, deck and hand cards. String-list handlers first
' resolve a list ID with GetStringListByID and do nothing when it returns -1. Commander handlers
' get a historical index either from UnitObj(dat1).Historical or from GetHistoricalUnitByID, and
' stop on -1. GetDisperseHex returns a random same-owner hex within a distance of a centre hex on
' the event map.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Adds a regime as a copy of reg1, named datastring and with UberRegime set to uber. After
    ''' AddRegime, RegimeCounter is the index of the new regime, which every later line addresses.
    ''' </summary>
    Public Sub ExecAddRegime(ByVal reg1 As Integer, ByVal uber As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim a As Integer
        game.Data.AddRegime(False, False)
        ' The clone replaces the blank regime that AddRegime created, so the new regime starts
        ' with reg1's settings, including reg1's own RegimeRel values.
        game.Data.RegimeObj(game.Data.RegimeCounter) = game.Data.RegimeObj(reg1).Clone
        game.Data.RegimeObj(game.Data.RegimeCounter).Name = datastring
        game.Data.RegimeObj(game.Data.RegimeCounter).UberRegime = uber
        ' Each older regime gets the same relation to the new regime that it has to reg1, mirrored
        ' on the new regime's side. For example, if regime 3 has relation 1 with reg1, then regime
        ' 3 and the new regime get relation 1 with each other. When a equals reg1, the new
        ' regime's relation to reg1 becomes reg1's value toward itself.
        For a = 0 To game.Data.RegimeCounter - 1
            game.Data.RegimeObj(a).RegimeRel(game.Data.RegimeCounter) = game.Data.RegimeObj(a).RegimeRel(reg1)
            game.Data.RegimeObj(game.Data.RegimeCounter).RegimeRel(a) = game.Data.RegimeObj(a).RegimeRel(reg1)
        Next
        game.Data.RegimeObj(game.Data.RegimeCounter).LoadSprites()
        ' Runs to RegimeCounter inclusive, so the new regime's TempCounter and TempCounterHigh are
        ' reset along with every older regime's.
        For a = 0 To game.Data.RegimeCounter
            game.Data.RegimeObj(a).TempCounter = Nothing
            game.Data.RegimeObj(a).TempCounterHigh = Nothing
        Next
        ' Runs after the copy loop, so an uber index of 0 or more overrides the copied relation
        ' with 2 in both directions.
        If uber > -1 Then
            game.Data.RegimeObj(game.Data.RegimeCounter).RegimeRel(uber) = 2
            game.Data.RegimeObj(uber).RegimeRel(game.Data.RegimeCounter) = 2
        End If
    End Sub

    ''' <summary>
    ''' Removes regime reg1, or the regime named datastring when reg1 is -1. When dat2 is 0 or more,
    ''' everything reg1 owns is first handed to dat2.
    ''' </summary>
    Public Sub ExecRemoveRegime(ByVal reg1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim a As Integer
        Dim b As Integer
        Dim c As Integer

        Dim d As Integer
        Dim e As Integer
        Dim f As Integer
        ' Name lookup keeps the last match. If no regime matches, reg1 stays -1 and the whole call
        ' does nothing.
        If reg1 = -1 Then
            b = -1
            For a = 0 To game.Data.RegimeCounter
                If game.Data.RegimeObj(a).Name = datastring Then b = a
            Next
            reg1 = b
        End If

        If reg1 > -1 Then
            ' Reassignment happens before RemoveRegime, while reg1 still names the regime being
            ' removed. With dat2 = -1, hexes and units keep their old regime value.
            If dat2 > -1 Then
                ' Map, width, height and unit bounds are all inclusive, following the
                ' counter-as-last-index convention used throughout.
                For d = 0 To game.Data.MapCounter
                    For e = 0 To game.Data.MapObj(d).MapWidth
                        For f = 0 To game.Data.MapObj(d).MapHeight
                            a = game.Data.MapObj(d).HexObj(e, f).Regime
                            If a = reg1 Then game.Data.MapObj(d).HexObj(e, f).Regime = dat2
                        Next
                    Next
                Next
                For a = 0 To game.Data.UnitCounter

                    b = game.Data.UnitObj(a).Regime
                    If b = reg1 Then game.Data.UnitObj(a).Regime = dat2
                Next
            End If
            game.Data.RemoveRegime(reg1)
        End If

    End Sub

    ''' <summary>
    ''' his arrives as a historical ID and is turned into an index. par is the unit carrying that
    ''' historical.
    ''' </summary>
    Public Sub ExecAddOOB(ByVal reg As Integer, ByVal his As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim un As Integer
        Dim par As Integer
        Dim i As Integer
        his = game.HandyFunctionsObj.GetHistoricalUnitByID(his)
        par = game.HandyFunctionsObj.GetUnitByHistorical(his)
        ' Without a unit for the historical, no regime changes.
        If par > -1 Then
            game.Data.UnitObj(par).Regime = reg
            ' Each unit sharing the historical, and each unit in par's HQ chain, is moved to
            ' regime reg. par itself is skipped in the chain test because it was already set
            ' above.
            For i = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(i).Historical = his Then
                    game.Data.UnitObj(i).Regime = reg
                End If
                If game.HandyFunctionsObj.IsUnitInHQChain(i, par) = True And par <> i Then
                    game.Data.UnitObj(i).Regime = reg
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Each of r, g and b is written only when it is 0 or more, so -1 leaves that channel
    ''' unchanged. For example, (5, -1, 200, -1, "") sets only Blue of regime 5 to 200.
    ''' </summary>
    Public Sub ExecSetRegimeColor(ByVal reg1 As Integer, ByVal r As Integer, ByVal g As Integer, ByVal b As Integer, ByVal datastring As String)
        Dim un As Integer
        Dim ave As Double

        If r > -1 Then game.Data.RegimeObj(reg1).Red = r
        If g > -1 Then game.Data.RegimeObj(reg1).Green = g
        If b > -1 Then game.Data.RegimeObj(reg1).Blue = b
        ' A one-character datastring is ignored as well as an empty one. The name changes only for
        ' two or more characters.
        If Len(datastring) > 1 Then game.Data.RegimeObj(reg1).Name = datastring
    End Sub

    ''' <summary>
    ''' Collects every hex on the event map whose Regime equals that of hex (cx, cy) and whose
    ''' Distance from it is at most disperse, then picks one at random.
    ''' </summary>
    Public Function GetDisperseHex(ByVal cx As Integer, ByVal cy As Integer, ByVal disperse As Integer) As Coordinate
        Dim mx As Integer
        Dim my As Integer
        Dim avehex As Coordinate
        Dim m As Integer = game.EditObj.EventMap
        Dim CList As New CoordList
        For mx = 0 To game.Data.MapObj(m).MapWidth
            For my = 0 To game.Data.MapObj(m).MapHeight
                If game.Data.MapObj(m).HexObj(mx, my).Regime = game.Data.MapObj(m).HexObj(cx, cy).Regime Then
                    If game.HandyFunctionsObj.Distance(mx, my, m, cx, cy, m, 9999) <= disperse Then CList.AddCoord(mx, my, m)
                End If
            Next
        Next
        If CList.counter > -1 Then
            ' Rnd is in [0, 1), so Int((counter + 1) * Rnd()) gives an index from 0 to counter.
            ' With counter 4 and Rnd 0.73, Int(3.65) = 3 picks the fourth candidate.
            GetDisperseHex = CList.coord(Int((CList.counter + 1) * Rnd()))
        Else : GetDisperseHex = Nothing
        End If
    End Function

    Public Sub ExecSetGameVar(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim a As String
        Dim un As Integer

        If dat1 = 426 Then dat1 = dat1
        a = a
        ' GameSlot index dat1 gets value dat2.
        game.Data.GameSlot(dat1) = dat2
    End Sub
    Public Sub ExecSetTempVar(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        game.Data.TempVar(dat1) = dat2
    End Sub
    ''' <summary>
    ''' The name is stored in TempString, a separate array from the RealTempString that
    ''' ExecSetTempString and ExecAppendTempString use.
    ''' </summary>
    Public Sub ExecSetGroupName(ByVal dat1 As Integer, ByVal dat2 As String, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        game.Data.TempString(dat1) = dat2
    End Sub
    ''' <summary>
    ''' Sets slot dat2 of regime dat1 to dat3.
    ''' </summary>
    Public Sub ExecSetRegimeVar(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        game.Data.RegimeObj(dat1).RegimeSlot(dat2) = dat3
    End Sub
    Public Sub ExecSetTempString(ByVal dat1 As Integer, ByVal dat2 As String, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        game.Data.RealTempString(dat1) = dat2
    End Sub
    Public Sub ExecAppendTempString(ByVal dat1 As Integer, ByVal dat2 As String, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        ' A negative slot index is ignored. An unset slot is made an empty string first, so the
        ' first append leaves exactly dat2.
        If dat1 < 0 Then Exit Sub
        If IsNothing(game.Data.RealTempString(dat1)) = True Then game.Data.RealTempString(dat1) = ""
        game.Data.RealTempString(dat1) += dat2
    End Sub
    ''' <summary>
    ''' Writes dat4 into cell (row dat2, column dat3) of the list with ID dat1. The list grows
    ''' first, so that cell exists.
    ''' </summary>
    Public Sub ExecSetStringList(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As String, ByVal datastring As String)
        Dim un As Integer
        Dim lis As Integer = game.HandyFunctionsObj.GetStringListByID(dat1)
        If lis = -1 Then Exit Sub
        ' Length and Width act as highest indexes, so growth stops once they equal dat2 and dat3.
        ' For example, Length 2 and dat2 5 add three rows. New columns are titled "New Col".
        While game.Data.StringListObj(lis).Length < dat2
            game.Data.StringListObj(lis).AddRow(game.Data.StringListObj(lis).Length)
        End While
        While game.Data.StringListObj(lis).Width < dat3
            game.Data.StringListObj(lis).AddCol(game.Data.StringListObj(lis).Width, "New Col")
        End While
        game.Data.StringListObj(lis).Data(dat2, dat3) = dat4
    End Sub

    ''' <summary>
    ''' Unlike ExecKey, this matches column 0 case-sensitively and updates every matching row, not
    ''' just the first. When nothing matches, no row is added.
    ''' </summary>
    Public Sub ExecSetStringListQuick(ByVal dat1 As Integer, ByVal dat2 As String, ByVal dat3 As Integer, ByVal dat4 As String, ByVal datastring As String)
        Dim un As Integer
        Dim a As Integer
        Dim lis As Integer = game.HandyFunctionsObj.GetStringListByID(dat1)
        If lis = -1 Then Exit Sub

        For a = 0 To game.Data.StringListObj(lis).Length
            If game.Data.StringListObj(lis).Data(a, 0) = dat2 Then
                ' Columns are widened only when a row matches, and only up to index dat3.
                While game.Data.StringListObj(lis).Width < dat3
                    game.Data.StringListObj(lis).AddCol(game.Data.StringListObj(lis).Width, "New Col")
                End While
                game.Data.StringListObj(lis).Data(a, dat3) = dat4
            End If
        Next

    End Sub
    Public Sub ExecSetDssDominant(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        game.EditObj.dssLastDominant = dat1
    End Sub


    ''' <summary>
    ''' Key/value upsert. The first row whose column 0 equals keyname, ignoring case, has column 1
    ''' replaced by tvalue. Without a match, a new row is appended.
    ''' </summary>
    Sub ExecKey(ByVal stringlistid As Integer, ByVal keyname As String, ByVal tvalue As String, ByVal unused As String, ByVal datastring As String)
        Dim a As Integer
        Dim lis As Integer = game.HandyFunctionsObj.GetStringListByID(stringlistid)
        If lis = -1 Then Exit Sub

        For a = 0 To game.Data.StringListObj(lis).Length
            If LCase(game.Data.StringListObj(lis).Data(a, 0)) = LCase(keyname) Then
                game.Data.StringListObj(lis).Data(a, 1) = tvalue
                Exit Sub
            End If
        Next
        ' After AddRow, Length is the new last index, so a addresses the row just added.
        game.Data.StringListObj(lis).AddRow(game.Data.StringListObj(lis).Length)
        a = game.Data.StringListObj(lis).Length
        game.Data.StringListObj(lis).Data(a, 0) = keyname
        game.Data.StringListObj(lis).Data(a, 1) = tvalue
    End Sub

    ''' <summary>
    ''' Composite key: column 0 read as an integer and column 1 compared ignoring case; column 2
    ''' receives dat4. Val turns blank or non-numeric text into 0, so dat2 = 0 also matches rows
    ''' whose column 0 is empty.
    ''' </summary>
    Sub ExecDoubleKey(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As String, ByVal dat4 As String, ByVal datastring As String)
        Dim a As Integer
        Dim lis As Integer = game.HandyFunctionsObj.GetStringListByID(dat1)
        If lis = -1 Then Exit Sub

        For a = 0 To game.Data.StringListObj(lis).Length
            If CInt(Val(game.Data.StringListObj(lis).Data(a, 0))) = dat2 Then
                If LCase(game.Data.StringListObj(lis).Data(a, 1)) = LCase(dat3) Then
                    game.Data.StringListObj(lis).Data(a, 2) = dat4
                    Exit Sub
                End If
            End If
        Next
        game.Data.StringListObj(lis).AddRow(game.Data.StringListObj(lis).Length)
        a = game.Data.StringListObj(lis).Length
        ' dat2 is stored as text so that the Val parse in later lookups matches it again.
        game.Data.StringListObj(lis).Data(a, 0) = dat2.ToString
        game.Data.StringListObj(lis).Data(a, 1) = dat3
        game.Data.StringListObj(lis).Data(a, 2) = dat4
    End Sub

    Public Sub ExecSetUDStabText(ByVal dat1 As String, ByVal dat2 As String, ByVal dat3 As String, ByVal dat4 As String, ByVal datastring As String)
        game.EditObj.UDStabText = dat1
    End Sub
    Public Sub ExecSetUDSbottomText(ByVal dat1 As String, ByVal dat2 As String, ByVal dat3 As String, ByVal dat4 As String, ByVal datastring As String)
        game.EditObj.UDSbottomText = dat1
    End Sub
    ''' <summary>
    ''' Sets the popup text together with its mode, both taken straight from the parameters.
    ''' </summary>
    Public Sub ExecSetUDSpopupText(ByVal dat1 As String, ByVal dat2 As Integer, ByVal dat3 As String, ByVal dat4 As String, ByVal datastring As String)
        game.EditObj.UDSpopupText = dat1
        game.EditObj.UDSpopupMode = dat2
    End Sub

    ''' <summary>
    ''' Like ExecKey, but the value is appended to the existing column 1 as text. "ab" plus "cd"
    ''' gives "abcd". A new key takes dat3 as it is.
    ''' </summary>
    Sub ExecKeyAdd(ByVal dat1 As Integer, ByVal dat2 As String, ByVal dat3 As String, ByVal dat4 As String, ByVal datastring As String)
        Dim a As Integer
        Dim lis As Integer = game.HandyFunctionsObj.GetStringListByID(dat1)
        If lis = -1 Then Exit Sub

        For a = 0 To game.Data.StringListObj(lis).Length
            If LCase(game.Data.StringListObj(lis).Data(a, 0)) = LCase(dat2) Then
                game.Data.StringListObj(lis).Data(a, 1) += dat3
                Exit Sub
            End If
        Next
        game.Data.StringListObj(lis).AddRow(game.Data.StringListObj(lis).Length)
        a = game.Data.StringListObj(lis).Length
        game.Data.StringListObj(lis).Data(a, 0) = dat2
        game.Data.StringListObj(lis).Data(a, 1) = dat3
    End Sub
    ''' <summary>
    ''' Like ExecDoubleKey, but adds dat4 to the existing column 2, numerically or as text depending
    ''' on how that cell reads.
    ''' </summary>
    Sub ExecDoubleKeyAdd(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As String, ByVal dat4 As String, ByVal datastring As String)
        Dim a As Integer
        Dim lis As Integer = game.HandyFunctionsObj.GetStringListByID(dat1)
        If lis = -1 Then Exit Sub

        For a = 0 To game.Data.StringListObj(lis).Length
            If CInt(Val(game.Data.StringListObj(lis).Data(a, 0))) = dat2 Then
                If LCase(game.Data.StringListObj(lis).Data(a, 1)) = LCase(dat3) Then
                    Dim b As Integer = CInt(Val(game.Data.StringListObj(lis).Data(a, 2)))
                    ' The cell counts as numeric only when it round-trips through CInt(Val). "7"
                    ' plus "5" gives "12". "7.5" becomes 8, whose text differs, so "7.5" plus "5"
                    ' gives "7.55". An empty cell becomes "0", which also differs, so it just
                    ' receives dat4.
                    If b.ToString = game.Data.StringListObj(lis).Data(a, 2) Then
                        game.Data.StringListObj(lis).Data(a, 2) = (CInt(Val(game.Data.StringListObj(lis).Data(a, 2))) + CInt(Val(dat4))).ToString
                    Else
                        game.Data.StringListObj(lis).Data(a, 2) += dat4
                    End If

                    Exit Sub
                End If
            End If
        Next
        game.Data.StringListObj(lis).AddRow(game.Data.StringListObj(lis).Length)
        a = game.Data.StringListObj(lis).Length
        game.Data.StringListObj(lis).Data(a, 0) = dat2.ToString
        game.Data.StringListObj(lis).Data(a, 1) = dat3
        game.Data.StringListObj(lis).Data(a, 2) = dat4
    End Sub

    ''' <summary>
    ''' Always adds numerically. Val reads non-numeric text as 0 and CInt rounds, so "10" plus "-3"
    ''' gives "7". A new row stores valueToAdd as given, without that normalising.
    ''' </summary>
    Sub ExecKeyAddNumeric(ByVal stringlistID As Integer, ByVal keyName As String, ByVal valueToAdd As String, ByVal empty As String, ByVal datastring As String)
        Dim a As Integer
        Dim tlist As Integer = game.HandyFunctionsObj.GetStringListByID(stringlistID)
        If tlist = -1 Then Exit Sub

        For a = 0 To game.Data.StringListObj(tlist).Length
            If LCase(game.Data.StringListObj(tlist).Data(a, 0)) = LCase(keyName) Then
                game.Data.StringListObj(tlist).Data(a, 1) = (CInt(Val(game.Data.StringListObj(tlist).Data(a, 1))) + CInt(Val(valueToAdd))).ToString
                Exit Sub
            End If
        Next
        game.Data.StringListObj(tlist).AddRow(game.Data.StringListObj(tlist).Length)
        a = game.Data.StringListObj(tlist).Length
        game.Data.StringListObj(tlist).Data(a, 0) = keyName
        game.Data.StringListObj(tlist).Data(a, 1) = valueToAdd
    End Sub

    Public Sub ExecClearStringList(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As String, ByVal datastring As String)
        Dim lis As Integer = game.HandyFunctionsObj.GetStringListByID(dat1)
        If lis = -1 Then Exit Sub
        ' Removes the last row until Length is -1. Columns are left as they are.
        While game.Data.StringListObj(lis).Length > -1
            game.Data.StringListObj(lis).RemoveRow(game.Data.StringListObj(lis).Length)
        End While
    End Sub
    ''' <summary>
    ''' Resolves the regime by name when dat1 is -1, keeping the last match and stopping if none is
    ''' found. It then calls MoveRegimeHigher once for each index from dat1 up to RegimeCounter - 1.
    ''' For example, dat1 2 with RegimeCounter 5 makes calls with 2, 3 and 4.
    ''' </summary>
    Public Sub ExecMoveRegimeUp(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim a As Integer
        Dim b As Integer
        If dat1 = -1 Then
            b = -1
            For a = 0 To game.Data.RegimeCounter
                If game.Data.RegimeObj(a).Name = datastring Then b = a
            Next
            dat1 = b
            If dat1 = -1 Then Exit Sub
        End If
        While dat1 < game.Data.RegimeCounter
            game.Data.MoveRegimeHigher(dat1)
            dat1 += 1
        End While
    End Sub
    ''' <summary>
    ''' dat1 is a unit index, and dat2, dat3 and dat4 are deltas to the unit's historical CombatMod,
    ''' MoraleMod and StaffSize.
    ''' </summary>
    Sub ExecChangeCommanderSkill(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim un As Integer
        Dim his As Integer = game.Data.UnitObj(dat1).Historical
        If his = -1 Then Exit Sub
        game.Data.HistoricalUnitObj(his).CombatMod += dat2
        game.Data.HistoricalUnitObj(his).MoraleMod += dat3
        game.Data.HistoricalUnitObj(his).StaffSize += dat4
        ' Each value is clamped at 0 from below only. CombatMod 2 with delta -5 ends at 0, not -3.
        ' There is no upper limit.
        If 0 > game.Data.HistoricalUnitObj(his).CombatMod Then game.Data.HistoricalUnitObj(his).CombatMod = 0
        If 0 > game.Data.HistoricalUnitObj(his).MoraleMod Then game.Data.HistoricalUnitObj(his).MoraleMod = 0
        If 0 > game.Data.HistoricalUnitObj(his).StaffSize Then game.Data.HistoricalUnitObj(his).StaffSize = 0
    End Sub
    ''' <summary>
    ''' Unlike ExecChangeCommanderSkill, dat1 is a historical ID and the three values are set
    ''' absolutely, without clamping.
    ''' </summary>
    Sub ExecChangeCommanderSkill2(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim un As Integer
        Dim his As Integer = game.HandyFunctionsObj.GetHistoricalUnitByID(dat1)
        If his = -1 Then Exit Sub
        game.Data.HistoricalUnitObj(his).CombatMod = dat2
        game.Data.HistoricalUnitObj(his).MoraleMod = dat3
        game.Data.HistoricalUnitObj(his).StaffSize = dat4
    End Sub
    Public Sub ExecChangeCommanderTemp(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim un As Integer
        Dim his As Integer
        ' dat1 of 0 or more is a unit index. Otherwise dat4 is taken as the historical ID, so dat4
        ' then cannot carry anything else.
        If dat1 > -1 Then
            his = game.Data.UnitObj(dat1).Historical
        Else
            his = game.HandyFunctionsObj.GetHistoricalUnitByID(dat4)
        End If
        If his = -1 Then Exit Sub
        ' dat2 selects the field: 1 to 5 are TempVar1 to TempVar5 and 6 is AIlist. Any other dat2
        ' changes nothing.
        If dat2 = 1 Then game.Data.HistoricalUnitObj(his).TempVar1 = dat3
        If dat2 = 2 Then game.Data.HistoricalUnitObj(his).TempVar2 = dat3
        If dat2 = 3 Then game.Data.HistoricalUnitObj(his).TempVar3 = dat3
        If dat2 = 4 Then game.Data.HistoricalUnitObj(his).TempVar4 = dat3
        If dat2 = 5 Then game.Data.HistoricalUnitObj(his).TempVar5 = dat3
        If dat2 = 6 Then game.Data.HistoricalUnitObj(his).AIlist = dat3
    End Sub
    Public Sub ExecChangeCommanderDescript(ByVal dat1 As Integer, ByVal dat2 As String, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim un As Integer
        Dim his As Integer = game.HandyFunctionsObj.GetHistoricalUnitByID(dat1)
        If his = -1 Then Exit Sub
        game.Data.HistoricalUnitObj(his).Descript = dat2
    End Sub

    Sub ExecChangeCommanderOverlay(ByVal dat1 As Integer, ByVal dat2 As String, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim un As Integer
        Dim his As Integer = game.Data.UnitObj(dat1).Historical
        If his = -1 Then Exit Sub
        ' Sprites are reloaded after the file name changes so the new overlay is picked up.
        game.Data.HistoricalUnitObj(his).OverdrawFileName = dat2
        game.Data.HistoricalUnitObj(his).LoadSprites()
    End Sub

    ''' <summary>
    ''' Draws random rows from string list dat2 and adds the first card not already in the deck.
    ''' Column 1 holds the card, column 2 its chance and column 3 text for Descript.
    ''' </summary>
    Sub ExecCommanderAddDeckCard(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim un As Integer
        Dim his As Integer = game.Data.UnitObj(dat1).Historical
        If his = -1 Then Exit Sub
        Dim a As Integer
        Dim r As Integer
        Dim c As Integer
        Dim l As Integer = game.HandyFunctionsObj.GetStringListByID(dat2)
        If l > -1 Then
            a = 0
            ' At most 100 draws. Setting a to 200 after a success ends the loop, so at most one
            ' card is added. If every draw is a duplicate, nothing is added.
            While a < 100
                a += 1
                r = game.ProcessingObj.GetRandomFromStringList(l, 0)
                c = 1
                ' With an empty deck (counter -1) this loop is skipped and c stays 1, so the first
                ' draw is always accepted.
                For un = 0 To game.Data.HistoricalUnitObj(his).DeckCardCounter
                    If game.Data.HistoricalUnitObj(his).DeckCard(un) = CInt(game.Data.StringListObj(l).Data(r, 1)) Then c = 0
                Next
                If c = 1 Then
                    a = 200
                    game.Data.HistoricalUnitObj(his).DeckCardCounter += 1
                    ReDim Preserve game.Data.HistoricalUnitObj(his).DeckCard(game.Data.HistoricalUnitObj(his).DeckCardCounter)
                    ReDim Preserve game.Data.HistoricalUnitObj(his).DeckChance(game.Data.HistoricalUnitObj(his).DeckCardCounter)
                    game.Data.HistoricalUnitObj(his).DeckCard(game.Data.HistoricalUnitObj(his).DeckCardCounter) = CInt(game.Data.StringListObj(l).Data(r, 1))
                    game.Data.HistoricalUnitObj(his).DeckChance(game.Data.HistoricalUnitObj(his).DeckCardCounter) = Val(game.Data.StringListObj(l).Data(r, 2))
                    ' The text is appended only if Descript does not already contain it. InStr
                    ' returns 1 for an empty search string, so an empty column 3 is never
                    ' appended.
                    If InStr(game.Data.HistoricalUnitObj(his).Descript, game.Data.StringListObj(l).Data(r, 3)) <= 0 Then
                        game.Data.HistoricalUnitObj(his).Descript += " " + game.Data.StringListObj(l).Data(r, 3)
                    End If
                End If
            End While
        End If
    End Sub


    ''' <summary>
    ''' Edits a historical's cards. The historical comes from unit dat1, or from ID dat2 when dat1
    ''' is -1. dat3 is a card and dat4 picks the action: -1 to -6 are special modes, and any other
    ''' value appends dat3 with chance dat4.
    ''' </summary>
    Sub ExecCommanderAddDeckCard2(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim un As Integer
        Dim h As Integer
        Dim his As Integer
        If dat1 > -1 Then
            his = game.Data.UnitObj(dat1).Historical
        Else : his = game.HandyFunctionsObj.GetHistoricalUnitByID(dat2)
        End If
        If his = -1 Then Exit Sub
        Dim a As Integer
        Dim e As Integer

        h = his

        If h = 464 Then h = h

        If dat4 = -1 Then
            ' Walks backward so shifting later entries down never skips one. For example, deck [4,
            ' 9, 4] with dat3 4 ends as [9]. Only the counter shrinks; the array keeps its size,
            ' so the counter marks the end.
            For a = game.Data.HistoricalUnitObj(h).DeckCardCounter To 0 Step -1
                If game.Data.HistoricalUnitObj(h).DeckCard(a) = dat3 Then
                    If a < game.Data.HistoricalUnitObj(h).DeckCardCounter Then
                        For e = a To game.Data.HistoricalUnitObj(h).DeckCardCounter - 1
                            game.Data.HistoricalUnitObj(h).DeckCard(e) = game.Data.HistoricalUnitObj(h).DeckCard(e + 1)
                            game.Data.HistoricalUnitObj(h).DeckChance(e) = game.Data.HistoricalUnitObj(h).DeckChance(e + 1)
                        Next
                    End If
                    game.Data.HistoricalUnitObj(h).DeckCardCounter -= 1
                End If
            Next
        ElseIf dat4 = -2 Then
            ' -2 empties the deck. -3 also empties the hand.
            game.Data.HistoricalUnitObj(h).DeckCardCounter = -1
            ReDim game.Data.HistoricalUnitObj(h).DeckCard(0)
            ReDim game.Data.HistoricalUnitObj(h).DeckChance(0)
        ElseIf dat4 = -3 Then
            game.Data.HistoricalUnitObj(h).DeckCardCounter = -1
            ReDim game.Data.HistoricalUnitObj(h).DeckCard(0)
            ReDim game.Data.HistoricalUnitObj(h).DeckChance(0)

            game.Data.HistoricalUnitObj(h).HandCardCounter = -1
            ReDim game.Data.HistoricalUnitObj(h).HandCard(0)
        ElseIf dat4 = -4 Then
            ' -4 removes every hand card equal to dat3, or the whole hand when dat3 is -1,
            ' shifting entries the same way as deck removal.
            If game.Data.HistoricalUnitObj(h).HandCardCounter > -1 Then
                For a = game.Data.HistoricalUnitObj(h).HandCardCounter To 0 Step -1
                    If game.Data.HistoricalUnitObj(h).HandCard(a) = dat3 Or dat3 = -1 Then
                        If a < game.Data.HistoricalUnitObj(h).HandCardCounter Then
                            For e = a To game.Data.HistoricalUnitObj(h).HandCardCounter - 1
                                game.Data.HistoricalUnitObj(h).HandCard(e) = game.Data.HistoricalUnitObj(h).HandCard(e + 1)
                            Next
                        End If
                        game.Data.HistoricalUnitObj(h).HandCardCounter -= 1
                    End If
                Next
            End If
        ElseIf dat4 = -5 Then
            ' -5 sets the chance of each matching deck card to 0 and -6 sets it to 100. The cards
            ' themselves stay in the deck.
            For a = game.Data.HistoricalUnitObj(h).DeckCardCounter To 0 Step -1
                If game.Data.HistoricalUnitObj(h).DeckCard(a) = dat3 Then game.Data.HistoricalUnitObj(h).DeckChance(a) = 0
            Next
        ElseIf dat4 = -6 Then
            For a = game.Data.HistoricalUnitObj(h).DeckCardCounter To 0 Step -1
                If game.Data.HistoricalUnitObj(h).DeckCard(a) = dat3 Then game.Data.HistoricalUnitObj(h).DeckChance(a) = 100
            Next
        Else
            ' Reached for 0 or more and for negatives other than -1 to -6. The card is appended
            ' even if the deck already holds it.
            game.Data.HistoricalUnitObj(h).DeckCardCounter += 1
            ReDim Preserve game.Data.HistoricalUnitObj(h).DeckCard(game.Data.HistoricalUnitObj(h).DeckCardCounter)
            ReDim Preserve game.Data.HistoricalUnitObj(h).DeckChance(game.Data.HistoricalUnitObj(h).DeckCardCounter)
            game.Data.HistoricalUnitObj(h).DeckCard(game.Data.HistoricalUnitObj(h).DeckCardCounter) = dat3
            game.Data.HistoricalUnitObj(h).DeckChance(game.Data.HistoricalUnitObj(h).DeckCardCounter) = dat4
        End If
    End Sub
    ''' <summary>
    ''' dat1 is a historical ID. dat2, dat3 and dat4 are independent flags, each acting only when
    ''' exactly 1: they clear the hand, the deck, and the auto-events along with the three skill
    ''' values.
    ''' </summary>
    Sub ExecClearCommander(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim un As Integer
        Dim his As Integer = game.HandyFunctionsObj.GetHistoricalUnitByID(dat1)
        If his = -1 Then Exit Sub
        Dim h As Integer
        h = his

        If dat2 = 1 Then
            game.Data.HistoricalUnitObj(h).HandCardCounter = -1
            ' ReDim Preserve to (0) keeps element 0's old value, but the counter of -1 marks the
            ' list as empty.
            ReDim Preserve game.Data.HistoricalUnitObj(h).HandCard(0)
        End If

        If dat3 = 1 Then
            game.Data.HistoricalUnitObj(h).DeckCardCounter = -1
            ReDim Preserve game.Data.HistoricalUnitObj(h).DeckCard(0)
            ReDim Preserve game.Data.HistoricalUnitObj(h).DeckChance(0)
        End If

        If dat4 = 1 Then
            game.Data.HistoricalUnitObj(h).AutoEventCounter = -1
            ReDim Preserve game.Data.HistoricalUnitObj(h).AutoEvent(0)
            ReDim Preserve game.Data.HistoricalUnitObj(h).AutoChance(0)
            game.Data.HistoricalUnitObj(h).CombatMod = 0
            game.Data.HistoricalUnitObj(h).MoraleMod = 0
            game.Data.HistoricalUnitObj(h).StaffSize = 0
        End If
    End Sub

End Class
