' Answers event-script queries about the running game: regime production and action cards, hex and
' location contents, unit ownership and HQ chains, calendar strings for rounds, stringlist and key
' lookups, and UDS input keys. Nearly every function takes four arguments and uses only some of
' them; -1 often acts as a wildcard filter, and string lookups that miss return "KEY_NOT_FOUND" or
' an empty string. Most functions only read game.Data and game.EditObj. Some write:
' CheckStringlistID builds and reuses a cached library/ID table held in tempStringListId and
' tempStringListSet, and may raise StringIDCounter; CheckStringlist and CheckStringlistQuick store
' "" into empty cells; SetUDSKey updates or adds UDS inputs.
Partial Public Class EventRelatedClass


    ''' <summary>
    ''' Sums SProd(type, round) for regime regnr over every round from 1 to the current round and
    ''' every type index from 0 to SFTypeCounter; type -1 and round -1 match all. With report 0 the
    ''' raw quantities are added; with report 1 each quantity is multiplied by PowerPts of the SF
    ''' type linked through ItemTypeObj(loopi).IsSFType, and types without a link (-1) are skipped.
    ''' Any other report value leaves the result at 0. Example: report 1, round 2, one type with
    ''' SProd 5 and PowerPts 3 gives 15.
    ''' </summary>
    Function CheckRegimeProduction(ByVal regnr As Integer, ByVal type As Integer, ByVal round As Integer, ByVal report As Integer) As Integer
        '0 = ap
        '1 = pp
        Dim loopi, loopz As Integer

        CheckRegimeProduction = 0

        ' Rounds run from 1, so a round argument of 0 or one above the current round matches
        ' nothing and contributes 0.
        For loopz = 1 To game.Data.Round
            For loopi = 0 To game.Data.SFTypeCounter

                If type = -1 Or type = loopi Then
                    If round = -1 Or loopz = round Then
                        If report = 0 Then
                            CheckRegimeProduction += game.Data.RegimeObj(regnr).SProd(loopi, loopz)
                        ElseIf report = 1 AndAlso game.Data.ItemTypeObj(loopi).IsSFType > -1 Then
                            CheckRegimeProduction += game.Data.RegimeObj(regnr).SProd(loopi, loopz) * game.Data.SFTypeObj(game.Data.ItemTypeObj(loopi).IsSFType).PowerPts
                        End If
                    End If
                End If

            Next
        Next

    End Function


    ''' <summary>
    ''' All four arguments are ignored; the counter is returned as stored, and other loops in this
    ''' file treat it as the last valid regime index (0 To RegimeCounter).
    ''' </summary>
    Function CheckRegimeCount(ByVal val1 As Integer, val2 As Integer, val3 As Integer, report As Integer) As Integer
        Return game.Data.RegimeCounter
    End Function

    Function CheckTotalActioncards(ByVal reg As Integer, ByVal cat As Integer, ByVal col As Integer, ByVal report As Integer) As Integer
        Dim loopi As Integer
        Dim temp As Integer

        ' With reg -1 the result counts every action card defined in the game (counter + 1,
        ' because counters here are inclusive upper indexes), and cat and col are ignored.
        If reg = -1 Then Return game.Data.ActionCardCounter + 1
        ' Walks the regime's held cards; a card counts when its Category equals cat and its
        ' ColorScheme equals col, each -1 acting as "any". Example: cat 2, col -1 counts every
        ' category-2 card in the hand regardless of colour. The total accumulates in the function
        ' name, which starts at 0.
        For loopi = 0 To game.Data.RegimeObj(reg).ActionCardCounter

            temp = game.Data.RegimeObj(reg).ActionCard(loopi)
            If game.Data.ActionCardObj(temp).Category = cat Or cat = -1 Then
                If game.Data.ActionCardObj(temp).ColorScheme = col Or col = -1 Then
                    CheckTotalActioncards += 1
                End If
            End If
        Next

    End Function


    ''' <summary>
    ''' Returns 1 when (x2, y2) is one of the six hexes adjacent to (x, y) on the event map, else 0.
    ''' Only the first hex is bounds-checked; the second is just compared.
    ''' </summary>
    Function CheckIfNeighbour(ByVal x As Integer, ByVal y As Integer, ByVal x2 As Integer, ByVal y2 As Integer) As Integer
        Dim temp As Coordinate
        Dim loopi As Integer

        If x < 0 Or y < 0 Then Return 0
        ' The test is ">" rather than ">=", so x = MapWidth and y = MapHeight pass, matching the 0
        ' To MapWidth loops used elsewhere.
        If x > game.Data.MapObj(game.EditObj.eventMap).MapWidth Or y > game.Data.MapObj(game.EditObj.eventMap).MapHeight Then Return 0

        ' Directions 1 through 6 are asked from HexNeighbour in turn; the first hit returns
        ' immediately.
        For loopi = 1 To 6
            temp = game.HandyFunctionsObj.HexNeighbour(x, y, game.EditObj.eventMap, loopi)
            If temp.x = x2 And temp.y = y2 Then Return 1
        Next

        Return 0
    End Function

    Function CheckDistance(ByVal x As Integer, ByVal y As Integer, ByVal x2 As Integer, ByVal y2 As Integer) As Integer
        Dim temp As Coordinate
        Dim loopi As Integer
        Dim hexnumber As Integer

        ' 999 is returned as the "off map" result when the first hex lies outside the event map;
        ' the second hex is handed to Distance unchecked.
        If x < 0 Or y < 0 Then Return 999
        If x > game.Data.MapObj(game.EditObj.eventMap).MapWidth Or y > game.Data.MapObj(game.EditObj.eventMap).MapHeight Then Return 999

        hexnumber = game.HandyFunctionsObj.Distance(x, y, game.EditObj.eventMap, x2, y2, game.EditObj.eventMap, 9999)

        Return hexnumber
    End Function

    ''' <summary>
    ''' Reads map 0, not the event map. When the hex holds a location, that location's name is
    ''' returned instead of the hex's own name. Coordinates must lie within map 0.
    ''' </summary>
    Function CheckHexName(ByVal x As Integer, ByVal y As Integer, ByVal x2 As Integer, ByVal y2 As Integer) As String
        If game.Data.MapObj(0).HexObj(x, y).Location > -1 Then
            Return game.Data.LocObj(game.Data.MapObj(0).HexObj(x, y).Location).Name
        Else
            Return game.Data.MapObj(0).HexObj(x, y).Name
        End If
    End Function

    Function CheckLocName(ByVal nr As Integer, ByVal y As Integer, ByVal x2 As Integer, ByVal y2 As Integer) As String
        Return game.Data.LocObj(nr).Name
    End Function


    ''' <summary>
    ''' Returns the raw primary location slot of the hex on map 0; -1 means no location, as the &gt;
    ''' -1 tests in this file show.
    ''' </summary>
    Function CheckHexLocNr(ByVal x As Integer, ByVal y As Integer, ByVal x2 As Integer, ByVal y2 As Integer) As Integer
        Return game.Data.MapObj(0).HexObj(x, y).Location
    End Function

    ''' <summary>
    ''' Same as CheckHexLocNr but for the secondary location slot, Location2.
    ''' </summary>
    Function CheckHexLocNr2(ByVal x As Integer, ByVal y As Integer, ByVal x2 As Integer, ByVal y2 As Integer) As Integer
        Return game.Data.MapObj(0).HexObj(x, y).Location2
    End Function

    Function CheckHexUnitCounter(ByVal x As Integer, ByVal y As Integer, ByVal x2 As Integer, ByVal y2 As Integer) As Integer
        Return game.Data.MapObj(0).HexObj(x, y).UnitCounter
    End Function

    ''' <summary>
    ''' slot indexes the hex's unit list, valid from 0 to the value CheckHexUnitCounter returns, and
    ''' the result is a unit slot in UnitObj.
    ''' </summary>
    Function CheckHexUnit(ByVal x As Integer, ByVal y As Integer, slot As Integer, ByVal y2 As Integer) As Integer
        Return game.Data.MapObj(0).HexObj(x, y).UnitList(slot)
    End Function

    ''' <summary>
    ''' Totals PowerPts × Qty over every subformation of every unit standing on hex (x, y) of the
    ''' event map, keeping units of regime and SF types of unit group sftypegroup; -1 in either
    ''' means any. Example: two SFs with Qty 3 and 2 and PowerPts 4 and 10 give 12 + 20 = 32.
    ''' </summary>
    Function Checksftypegroupinxy(ByVal x As Integer, ByVal y As Integer, sftypegroup As Integer, regime As Integer) As Integer
        Dim loopi, loopx, loopy As Integer
        Dim unitslot As Integer
        Dim sfslot_z As Integer
        Dim sfslot As Integer

        For loopx = 0 To game.Data.MapObj(game.EditObj.eventMap).MapWidth
            For loopy = 0 To game.Data.MapObj(game.EditObj.eventMap).MapHeight
                ' The whole map is scanned but only the matching hex is processed, so coordinates
                ' outside the map never match and the result stays 0.
                If loopx = x And loopy = y Then
                    For loopi = 0 To game.Data.MapObj(game.EditObj.eventMap).HexObj(loopx, loopy).UnitCounter
                        unitslot = game.Data.MapObj(game.EditObj.eventMap).HexObj(loopx, loopy).UnitList(loopi)
                        If game.Data.UnitObj(unitslot).Regime = regime Or regime = -1 Then
                            ' The subformation list is walked from SFCount down to 0; the order
                            ' does not change the sum.
                            For sfslot_z = game.Data.UnitObj(unitslot).SFCount To 0 Step -1
                                sfslot = game.Data.UnitObj(unitslot).SFList(sfslot_z)
                                If game.Data.SFTypeObj(game.Data.SFObj(sfslot).Type).UnitGroup = sftypegroup Or sftypegroup = -1 Then
                                    Checksftypegroupinxy += game.Data.SFTypeObj(game.Data.SFObj(sfslot).Type).PowerPts * game.Data.SFObj(sfslot).Qty
                                End If
                            Next
                        End If
                    Next
                End If
            Next
        Next
    End Function

    Function CheckResearch(ByVal reg As Integer, res As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        ' ResField holds one flag per research field; the flag is turned into 1 or 0 for script
        ' use.
        If game.Data.RegimeObj(reg).ResField(res) Then Return 1
        Return 0
    End Function

    Function CheckAISpeed(ByVal reg As Integer, res As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Return game.Data.RegimeObj(reg).ProdBonus
    End Function

    Function CheckTotalUnits(ByVal dat1 As Integer, dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Return game.Data.UnitCounter
    End Function

    ''' <summary>
    ''' A -1 unit passes straight through as -1, so callers can chain "no unit" results without
    ''' indexing UnitObj(-1).
    ''' </summary>
    Function CheckUnitOwner(ByVal dat1 As Integer, dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        If dat1 = -1 Then Return -1
        Return game.Data.UnitObj(dat1).Regime
    End Function

    Function CheckAICombatMod(ByVal dat1 As Integer, dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Return game.Data.RegimeObj(dat1).AIHelpCombat
    End Function


    ''' <summary>
    ''' Predefined units (PreDef &gt; -1) report -1. A unit with a regime reports its TempOwner when
    ''' one is set, otherwise its Regime.
    ''' </summary>
    Function CheckUnittempOwner(ByVal dat1 As Integer, dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        If game.Data.UnitObj(dat1).PreDef > -1 Then
            CheckUnittempOwner = -1
        ElseIf game.Data.UnitObj(dat1).Regime > -1 Then
            If game.Data.UnitObj(dat1).TempOwner = -1 Then
                CheckUnittempOwner = game.Data.UnitObj(dat1).Regime
            Else
                CheckUnittempOwner = game.Data.UnitObj(dat1).TempOwner
            End If
        End If

    End Function

    ''' <summary>
    ''' With dat2 = -1 asks whether the location can produce at all this turn; otherwise asks
    ''' whether it can produce item type dat2 this turn, passing -1, False and True as the remaining
    ''' arguments and reading the .result field. Answers 1 or 0.
    ''' </summary>
    Function CheckCanLocProduce(loc As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        If dat2 = -1 Then
            If game.HandyFunctionsObj.CanLocProduce(loc, game.Data.Turn) Then Return 1
        Else
            If game.HandyFunctionsObj.CanProduceItem(loc, game.Data.Turn, dat2, -1, False, True).result Then Return 1
        End If
        Return 0
    End Function

    Function CheckUnitX(ByVal dat1 As Integer, dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Return game.Data.UnitObj(dat1).X
    End Function

    Function CheckUnitY(ByVal dat1 As Integer, dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Return game.Data.UnitObj(dat1).Y
    End Function

    Function CheckUnitHQ(ByVal dat1 As Integer, dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Return game.Data.UnitObj(dat1).HQ
    End Function
    ''' <summary>
    ''' DidHQ is a per-unit flag read as is; the flag is converted to 1 or 0.
    ''' </summary>
    Function CheckUnitHQChanged(ByVal dat1 As Integer, dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        If game.Data.UnitObj(dat1).DidHQ = True Then Return 1
        Return 0
    End Function

    Function CheckUnithistorical(ByVal dat1 As Integer, dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        ' Returns the ID stored in the historical record, not the record's slot; units without a
        ' historical link give -1.
        If game.Data.UnitObj(dat1).Historical > -1 Then Return game.Data.HistoricalUnitObj(game.Data.UnitObj(dat1).Historical).ID
        Return -1
    End Function
    Function CheckUnitishq(ByVal dat1 As Integer, dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        If game.Data.UnitObj(dat1).IsHQ = True Then Return 1
        Return 0
    End Function

    Function CheckRelation(ByVal dat1 As Integer, dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        ' Reads the relation value from dat1's row of the RegimeRel table for regime dat2; the
        ' value is returned as stored.
        Return game.Data.RegimeObj(dat1).RegimeRel(dat2)
    End Function

    ''' <summary>
    ''' Walks the HQ links upward from dat1 and returns 1 when dat2 is reached, else 0. Example: A's
    ''' HQ is B and B's HQ is C; asking (A, C) checks A's HQ B, moves to B, finds B's HQ is C and
    ''' returns 1.
    ''' </summary>
    Function CheckUnitInHqChain(ByVal dat1 As Integer, dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Dim loopcounter As Integer
        loopcounter = 0
        While game.Data.UnitObj(dat1).HQ > -1
            loopcounter += 1
            ' The 100-step cap ends the walk so a cycle of HQ links returns 0 instead of looping
            ' forever.
            If loopcounter > 99 Then Return 0
            If dat1 = dat2 Then Return 1
            If game.Data.UnitObj(dat1).HQ = dat2 Then Return 1

            dat1 = game.Data.UnitObj(dat1).HQ
        End While

        Return 0
    End Function

    Function CheckStringLength(ByVal dat1 As String, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        ' VB's Len gives 0 for Nothing as well as for an empty string.
        Return Len(dat1)
    End Function


    Function CheckUnitHQPower(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Return game.HandyFunctionsObj.Gethqpow(dat1, False)
    End Function

    ''' <summary>
    ''' dat2, dat3 and dat4 act as switches: each one above 0 adds GetUnitRecon for kind 0, 1 or 2
    ''' respectively, the first two passing True and the third False. Example: (unit, 1, 0, 1) sums
    ''' kinds 0 and 2.
    ''' </summary>
    Function CheckUnitRecon(ByVal dat1 As Integer, dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer) As Integer
        CheckUnitRecon = 0
        If dat2 > 0 Then
            CheckUnitRecon += game.HandyFunctionsObj.GetUnitRecon(dat1, 0, True)
        End If
        If dat3 > 0 Then
            CheckUnitRecon += game.HandyFunctionsObj.GetUnitRecon(dat1, 1, True)
        End If
        If dat4 > 0 Then
            CheckUnitRecon += game.HandyFunctionsObj.GetUnitRecon(dat1, 2, False)
        End If
    End Function


    ''' <summary>
    ''' dat2 chooses the figure: 0 returns GetStaffPercent, 1 the staff combat modifier and 2 the
    ''' staff morale modifier, each of the last two multiplied by 100 before being returned as an
    ''' Integer; any other dat2 returns 0.
    ''' </summary>
    Function CheckUnitStaffPercent(ByVal dat1 As Integer, dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        If dat2 = 0 Then Return game.HandyFunctionsObj.GetStaffPercent(dat1, False, 0, 0)
        If dat2 = 1 Then Return 100 * game.HandyFunctionsObj.GetStaffCombatMod(dat1)
        If dat2 = 2 Then Return 100 * game.HandyFunctionsObj.GetStaffMoraleMod(dat1)
        Return 0
    End Function

    ''' <summary>
    ''' Builds the calendar date of round roundNr as text. New Date starts at year 1, month 1, day
    ''' 1, so adding Year-1, Month-1 and Day-1 lands on the scenario start. With AlternateRound2
    ''' above -1 each round is that many hours and the text includes the hour; otherwise each round
    ''' is AlternateRound days, or one calendar month when AlternateRound is 31.
    ''' </summary>
    Function CheckGetDateStringForRoundX(ByVal roundNr As Integer, dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer) As String
        Dim objDateX12 As Date

        If game.Data.AlternateRound2 > -1 Then
            objDateX12 = New Date
            objDateX12 = objDateX12.AddYears(game.Data.StartData.Year - 1)
            objDateX12 = objDateX12.AddMonths(game.Data.StartData.Month - 1)
            objDateX12 = objDateX12.AddDays(game.Data.StartData.Day - 1)
            objDateX12 = objDateX12.AddHours(game.Data.StartData.Hour)

            ' The four-argument TimeSpan is (days, hours, minutes, seconds), so the offset here is
            ' in hours. Example: AlternateRound2 6 and round 5 give (5-1)×6 = 24 hours, the next
            ' day at the start hour.
            Dim tSpanx = New TimeSpan(0, (roundNr - 1) * game.Data.AlternateRound2, 0, 0)
            objDateX12 = objDateX12.Add(tSpanx)


            ' Str puts a leading space before positive numbers, which Trim removes; the month is
            ' cut to the first three characters of GetMonth's text.
            CheckGetDateStringForRoundX = Trim(Str(objDateX12.Day)) & "." & Left(game.HandyFunctionsObj.GetMonth(objDateX12.Month), 3) & " " & Trim(Str(objDateX12.Year)) & " " & Trim(Str(objDateX12.Hour)) & ":00"
        Else
            objDateX12 = New Date
            objDateX12 = objDateX12.AddYears(game.Data.StartData.Year - 1)
            objDateX12 = objDateX12.AddMonths(game.Data.StartData.Month - 1)
            objDateX12 = objDateX12.AddDays(game.Data.StartData.Day - 1)

            If game.Data.AlternateRound = 31 Then
                ' Calendar months are added rather than a fixed day count, so month lengths are
                ' respected.
                objDateX12 = objDateX12.AddMonths((roundNr - 1) * 1)
            Else
                ' Here the offset is in days. Example: AlternateRound 7 and round 3 give (3-1)×7 =
                ' 14 days, so a start on day 1 shows day 15.
                Dim tSpanx = New TimeSpan((roundNr - 1) * game.Data.AlternateRound, 0, 0, 0)
                objDateX12 = objDateX12.Add(tSpanx)
            End If


            CheckGetDateStringForRoundX = Trim(Str(objDateX12.Day)) & "." & Left(game.HandyFunctionsObj.GetMonth(objDateX12.Month), 3) & "." & Trim(Str(objDateX12.Year))
        End If
    End Function

    ''' <summary>
    ''' Joins the parts as day/month/year with no zero padding; when month or year is 0 only the day
    ''' number is returned. Example: (5, 3, 12, 18) with AlternateRound2 above 0 gives "5/3/12
    ''' 18:00".
    ''' </summary>
    Function CheckGetDateString(ByVal day As Integer, ByVal month As Integer, ByVal year As Integer, ByVal hours As Integer) As String
        If month = 0 Or year = 0 Then Return day.ToString
        Dim fulldate As String

        fulldate = day.ToString
        fulldate = fulldate & "/"
        fulldate = fulldate & month.ToString
        fulldate = fulldate & "/"
        fulldate = fulldate & year.ToString

        If game.Data.AlternateRound2 > 0 Then
            fulldate = fulldate & " " & hours.ToString & ":00"
        End If

        Return fulldate
    End Function

    ''' <summary>
    ''' With AlternateRound below 1 the current round number is returned as text in both branches.
    ''' Otherwise the current round's date is computed the same way as the day/month branch of
    ''' CheckGetDateStringForRoundX and formatted by CheckGetDateString with hour 0, so an hourly
    ''' game appends " 0:00".
    ''' </summary>
    Function CheckGetCurrentDateString(ByVal dat1 As Integer, dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As String
        Dim objDate As Date = New Date
        Dim tSpan As TimeSpan = New TimeSpan

        If game.Data.AlternateRound < 1 Then
            If game.Data.AlternateRound2 > 0 Then

                Return game.Data.Round.ToString
            Else

                Return game.Data.Round.ToString
            End If
        Else
            objDate = objDate.AddYears(game.Data.StartData.Year - 1)
            objDate = objDate.AddMonths(game.Data.StartData.Month - 1)
            objDate = objDate.AddDays(game.Data.StartData.Day - 1)

            If game.Data.AlternateRound = 31 Then
                objDate = objDate.AddMonths((game.Data.Round - 1) * 1)
            Else
                tSpan = New TimeSpan((game.Data.Round - 1) * game.Data.AlternateRound, 0, 0, 0)
                objDate = objDate.Add(tSpan)
            End If

            Return CheckGetDateString(objDate.Day, objDate.Month, objDate.Year, 0)
        End If
    End Function

    ''' <summary>
    ''' Non-HQ units give 0. For an HQ with a historical record whose StaffSize is above 0, the
    ''' result is 100 × StaffSize ÷ group power points, capped at 100; Math.Max(1, …) keeps the
    ''' divisor from being 0. Example: StaffSize 30 and 120 points give 25; StaffSize 200 and 150
    ''' points give 133, capped to 100.
    ''' </summary>
    Function CheckUnitCommanderStaffPercent(ByVal dat1 As Integer, dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Dim temphist As Integer
        If game.Data.UnitObj(dat1).IsHQ = False Then Return 0
        If game.Data.UnitObj(dat1).Historical > -1 Then
            temphist = game.Data.UnitObj(dat1).Historical
            If game.Data.HistoricalUnitObj(temphist).StaffSize > 0 Then
                Return Math.Min(100, CInt(100 * (game.Data.HistoricalUnitObj(temphist).StaffSize / Math.Max(1, game.HandyFunctionsObj.GetGroupPowerPoints(dat1)))))
            End If
            Return 0
        End If
    End Function


    Function CheckFirstUnitWithHistoricalNr(ByVal dat1 As Integer, dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        Dim loopi As Integer
        ' The historical ID is first turned into a historical slot, because units store the slot
        ' in Historical.
        dat1 = game.HandyFunctionsObj.GetHistoricalUnitByID(dat1)
        For loopi = 0 To game.Data.UnitCounter
            ' Only non-predefined units count; the lowest matching unit slot wins.
            If (game.Data.UnitObj(loopi).PreDef = -1 And game.Data.UnitObj(loopi).Historical = dat1) Then Return loopi
        Next
        Return -1
    End Function

    Function CheckLocTypeXY(ByVal dat1 As Integer, dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        ' Reads the event map (unlike CheckHexName, which reads map 0) and returns the primary
        ' location's Type, or -1 when the hex has none.
        If game.Data.MapObj(game.EditObj.eventMap).HexObj(dat1, dat2).Location > -1 Then
            Return game.Data.LocObj(game.Data.MapObj(game.EditObj.eventMap).HexObj(dat1, dat2).Location).Type
        End If
        Return -1
    End Function

    Function CheckLocTypeXY2(ByVal dat1 As Integer, dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        ' Same lookup through the secondary location slot, Location2.
        If game.Data.MapObj(game.EditObj.eventMap).HexObj(dat1, dat2).Location2 > -1 Then
            Return game.Data.LocObj(game.Data.MapObj(game.EditObj.eventMap).HexObj(dat1, dat2).Location2).Type
        End If
        Return -1
    End Function

    Function CheckStrucPtsXY(ByVal dat1 As Integer, dat2 As Integer, ByVal dat3 As Integer, ByVal y2 As Integer) As Integer
        ' Hexes without a primary location report 0 structural points.
        If game.Data.MapObj(game.EditObj.eventMap).HexObj(dat1, dat2).Location > -1 Then
            Return game.Data.LocObj(game.Data.MapObj(game.EditObj.eventMap).HexObj(dat1, dat2).Location).StructuralPts
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Finds the nearest unit of regime reg that is non-predefined, an HQ, and linked to a
    ''' historical record with a non-empty CommanderName. Distance is measured from the unit's own
    ''' map to (x, y) on the event map. The strict "&lt;" keeps the lowest slot on ties, and only
    ''' distances below the starting 9999 can be chosen; -1 means no candidate.
    ''' </summary>
    Function CheckClosestCommanderUnit(ByVal x As Integer, ByVal y As Integer, reg As Integer, ByVal y2 As Integer) As Integer
        Dim hexdistance, loopi As Integer
        Dim mindistance As Integer = 9999
        Dim nearestunit As Integer = -1
        Dim tempunit As Integer

        For loopi = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(loopi).Regime = reg AndAlso game.Data.UnitObj(loopi).PreDef = -1 AndAlso game.Data.UnitObj(loopi).IsHQ = True AndAlso game.Data.UnitObj(loopi).Historical > -1 Then
                If Len(game.Data.HistoricalUnitObj(game.Data.UnitObj(loopi).Historical).CommanderName) > 0 Then
                    hexdistance = game.HandyFunctionsObj.Distance(game.Data.UnitObj(loopi).X, game.Data.UnitObj(loopi).Y, game.Data.UnitObj(loopi).Map, x, y, game.EditObj.eventMap, 9999)
                    If hexdistance < mindistance Then
                        mindistance = hexdistance
                        nearestunit = loopi
                    End If
                End If
            End If
        Next

        Return nearestunit
    End Function

    ''' <summary>
    ''' Resolves a library name plus an ID to a stringlist's own ID, or -1. A list matches when its
    ''' LibId.id equals id, or when LibId.id is -1 and its own ID equals id, and its library's name
    ''' equals libName after trimming and lowercasing. Before the first round, or when Product is
    ''' below 7, a plain scan is used; otherwise a cached [library slot, id] table is tried first
    ''' and the scan is the fallback.
    ''' </summary>
    Public Function CheckStringlistID(libName As String, id As Integer, dat3 As Integer, dat4 As Integer) As Integer
        Dim libslot, loopi, tempiix, realliblot As Integer
        Dim tstring As String
        Dim listid As Integer

        If game.Data.Product < 7 Or game.Data.Round < 1 Then
            ' Marking the table stale here makes it rebuild on the first lookup in the cached
            ' path, so stringlists present by then are included.
            tempStringListSet = False
            For loopi = 0 To game.Data.StringListCounter
                If game.Data.StringListObj(loopi).LibId.libSlot > -1 AndAlso (game.Data.StringListObj(loopi).LibId.id = id Or (game.Data.StringListObj(loopi).LibId.id = -1 And game.Data.StringListObj(loopi).ID = id)) Then
                    If Trim(LCase(game.Data.LibraryObj(game.Data.StringListObj(loopi).LibId.libSlot).name)) = Trim(LCase(libName)) Then Return game.Data.StringListObj(loopi).ID
                End If
            Next

        Else
            If tempStringListSet = False Then
                ' highestid becomes the largest of StringIDCounter, every LibId.id and every
                ' stringlist ID, so every id can index the table's second dimension.
                Dim highestid As Integer
                highestid = game.Data.StringIDCounter
                For loopi = 0 To game.Data.StringListCounter
                    If game.Data.StringListObj(loopi).LibId.id > highestid Then highestid = game.Data.StringListObj(loopi).LibId.id
                    If game.Data.StringListObj(loopi).ID > highestid Then highestid = game.Data.StringListObj(loopi).ID
                    ' Side effect: StringIDCounter is raised to the highest stringlist ID found.
                    If game.Data.StringListObj(loopi).ID > game.Data.StringIDCounter Then
                        game.Data.StringIDCounter = game.Data.StringListObj(loopi).ID
                    End If
                Next loopi

                ' ReDim without Preserve fills the table with zeros, and 0 is read as "empty";
                ' stringlist slot 0 is therefore never served from the table and is found by the
                ' scan below.
                ReDim tempStringListId(game.Data.LibraryCounter, highestid + 1)
                For loopi = 0 To game.Data.StringListCounter
                    If game.Data.StringListObj(loopi).LibId.libSlot > -1 Then
                        ' Entries with a library ID always overwrite, while entries keyed by their
                        ' own ID (LibId.id -1) only fill an empty cell, so library-ID entries take
                        ' precedence whatever their order. Lists with LibId.id 0 are not put in
                        ' the table.
                        If game.Data.StringListObj(loopi).LibId.id > 0 Then
                            tempStringListId(game.Data.StringListObj(loopi).LibId.libSlot, game.Data.StringListObj(loopi).LibId.id) = loopi
                        ElseIf game.Data.StringListObj(loopi).LibId.id = -1 AndAlso tempStringListId(game.Data.StringListObj(loopi).LibId.libSlot, game.Data.StringListObj(loopi).ID) < 1 Then
                            tempStringListId(game.Data.StringListObj(loopi).LibId.libSlot, game.Data.StringListObj(loopi).ID) = loopi
                        End If
                    End If
                Next loopi

                tempStringListSet = True
            End If

            ' The library name becomes a slot; -1 skips the table and goes straight to the scan.
            realliblot = game.Data.FindLibraryLowCase(libName)
            If realliblot > -1 Then

                ' An id outside the table's bounds, such as a negative one or one above highestid
                ' + 1, raises and is swallowed, sending the lookup to the scan.
                Try
                    listid = tempStringListId(realliblot, id)
                    If listid > 0 Then
                        Return game.Data.StringListObj(listid).ID
                    End If
                Catch
                End Try

            End If


            ' slow way
            For loopi = 0 To game.Data.StringListCounter
                If game.Data.StringListObj(loopi).LibId.libSlot > -1 AndAlso (game.Data.StringListObj(loopi).LibId.id = id Or (game.Data.StringListObj(loopi).LibId.id = -1 And game.Data.StringListObj(loopi).ID = id)) Then
                    If Trim(LCase(game.Data.LibraryObj(game.Data.StringListObj(loopi).LibId.libSlot).name)) = Trim(LCase(libName)) Then Return game.Data.StringListObj(loopi).ID
                End If
            Next
        End If

        Return -1
    End Function

    ''' <summary>
    ''' Returns the cell at (row, col) of the stringlist with this ID; valid rows run 0 to Length
    ''' and columns 0 to Width inclusive. A missing list or an out-of-range index gives "".
    ''' </summary>
    Function CheckStringlist(ByVal id As Integer, ByVal row As Integer, ByVal col As Integer, y2 As Integer) As String
        Dim tempid As Integer
        tempid = game.HandyFunctionsObj.GetStringListByID(id)
        If tempid > -1 Then
            If game.Data.StringListObj(tempid).Length < row Or row < 0 Then Return ""
            If game.Data.StringListObj(tempid).Width < col Or col < 0 Then Return ""
        Else
            Return ""
        End If

        ' A cell that was never set is replaced by "" in the stored data, so later readers see an
        ' empty string too.
        If IsNothing(game.Data.StringListObj(tempid).Data(row, col)) Then
            game.Data.StringListObj(tempid).Data(row, col) = ""
        End If

        Return game.Data.StringListObj(tempid).Data(row, col)
    End Function

    Function CheckLocationItem(ByVal locslot As Integer, ByVal itemId As Integer, ByVal colvalue As Integer, ByVal col2 As Integer) As Integer
        If IsNothing(game.Data.LocObj(locslot).items) Then Return 0
        ' Looks up itemId with -1 passed for the other five FindNr arguments; the matched entry's
        ' Weight is the result, and a missing items object or no match gives 0.
        Dim itNr As Integer = game.Data.LocObj(locslot).items.list.FindNr(itemId, -1, -1, -1, -1, -1)
        If itNr < 0 Then Return 0
        Return game.Data.LocObj(locslot).items.list.Weight(itNr)
    End Function

    Function CheckUnitItem(ByVal unitslot As Integer, ByVal itemId As Integer, ByVal colvalue As Integer, ByVal col2 As Integer) As Integer
        If IsNothing(game.Data.UnitObj(unitslot).items) Then Return 0
        ' Same lookup as CheckLocationItem, made on a unit's item list instead of a location's.
        Dim itNr As Integer = game.Data.UnitObj(unitslot).items.list.FindNr(itemId, -1, -1, -1, -1, -1)
        If itNr < 0 Then Return 0
        Return game.Data.UnitObj(unitslot).items.list.Weight(itNr)
    End Function

    Function CheckRegimeID(ByVal slot As Integer, ByVal col As Integer, ByVal colvalue As Integer, ByVal col2 As Integer) As Integer
        Return game.Data.RegimeObj(slot).id
    End Function
    Function CheckLocationID(ByVal slot As Integer, ByVal col As Integer, ByVal colvalue As Integer, ByVal col2 As Integer) As Integer
        Return game.Data.LocObj(slot).ID
    End Function

    ''' <summary>
    ''' Linear search from ID to location slot; the first slot with that ID wins and -1 means none.
    ''' </summary>
    Function CheckLocationSlot(ByVal id As Integer, ByVal col As Integer, ByVal colvalue As Integer, ByVal col2 As Integer) As Integer
        Dim loopi As Integer
        For loopi = 0 To game.Data.LocCounter
            If game.Data.LocObj(loopi).ID = id Then Return loopi
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Linear search from ID to regime slot, mirroring CheckLocationSlot.
    ''' </summary>
    Function CheckRegimeSlot(ByVal id As Integer, ByVal col As Integer, ByVal colvalue As Integer, ByVal col2 As Integer) As Integer
        Dim loopi As Integer
        For loopi = 0 To game.Data.RegimeCounter
            If game.Data.RegimeObj(loopi).id = id Then Return loopi
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Sums column col2 over the stringlist's rows, converting cells with Val, so non-numeric text
    ''' adds 0. With col -1 every row counts; otherwise only rows whose column col equals colvalue.
    ''' Example: rows (A,1,5), (B,2,7), (C,1,3) with col 1, colvalue 1, col2 2 give 5 + 3 = 8.
    ''' </summary>
    Public Function CheckStringlistTotal(ByVal id As Integer, ByVal col As Integer, ByVal colvalue As Integer, ByVal col2 As Integer) As Integer
        Dim tempid As Integer
        Dim loopi As Integer
        Dim total As Integer = 0

        tempid = game.HandyFunctionsObj.GetStringListByID(id)
        If tempid = -1 Then Return -1

        For loopi = 0 To game.Data.StringListObj(tempid).Length
            If col = -1 Then
                total += CInt(Val(game.Data.StringListObj(tempid).Data(loopi, col2)))
            ElseIf CInt(Val(game.Data.StringListObj(tempid).Data(loopi, col))) = colvalue Then
                total += CInt(Val(game.Data.StringListObj(tempid).Data(loopi, col2)))
            End If
        Next
        Return total
    End Function

    ''' <summary>
    ''' Finds the first row whose column 0 equals the row text and returns its column col; only col
    ''' is range-checked. No list, a bad column or no matching row gives "", and an unset matching
    ''' cell is stored as "" before being returned.
    ''' </summary>
    Function CheckStringlistQuick(ByVal id As Integer, ByVal row As String, ByVal col As Integer, y2 As Integer) As String
        Dim tempid, loopi As Integer
        tempid = game.HandyFunctionsObj.GetStringListByID(id)

        If tempid > -1 Then
            If game.Data.StringListObj(tempid).Width < col Or col < 0 Then Return ""
        Else
            Return ""
        End If

        For loopi = 0 To game.Data.StringListObj(tempid).Length
            If game.Data.StringListObj(tempid).Data(loopi, 0) = row Then
                If IsNothing(game.Data.StringListObj(tempid).Data(loopi, col)) Then
                    game.Data.StringListObj(tempid).Data(loopi, col) = ""
                End If

                Return game.Data.StringListObj(tempid).Data(loopi, col)
            End If

        Next

        Return ""
    End Function


    Function CheckTextHeight(ByVal s As String, dat2 As String, ByVal dat3 As Integer, ByVal dat4 As Integer) As Integer
        Dim area As UDSPartClass
        ' The text is measured by building a UDSPartClass around s with the fixed arguments shown
        ' and asking it only for its height; dat2 to dat4 are ignored.
        area = New UDSPartClass(game, 0, 0, s, Nothing, 0, 0, True, True, False, False, False, False)
        CheckTextHeight = area.DoJustCheckHeight(False)
    End Function
    Function CheckTextWidth(ByVal s As String, dat2 As String, ByVal dat3 As Integer, ByVal dat4 As Integer) As Integer
        Dim area As UDSPartClass
        area = New UDSPartClass(game, 0, 0, s, Nothing, 0, 0, True, True, False, False, False, False)
        ' Same construction as CheckTextHeight, asking for the width instead.
        CheckTextWidth = area.DoJustCheckWidth()
    End Function

    Function CheckDynamicTextHeight(ByVal s As String, dat2 As String, ByVal dat3 As Integer, ByVal dat4 As Integer) As Integer
        Dim area As DynamicArea
        ' DynamicArea is built with the fixed sizes 540 and 500 and asked only for the height its
        ' text would need.
        area = New DynamicArea(game, 540, 500, s, Nothing, 0, 0, True, True, False)
        CheckDynamicTextHeight = area.DoJustCheckHeight()
    End Function

    ''' <summary>
    ''' Case-insensitive lookup of keyname in column 0; the first match's column 1 is returned and a
    ''' miss gives "KEY_NOT_FOUND". An unknown list exits early and leaves the String result as
    ''' Nothing, not the sentinel.
    ''' </summary>
    Public Function CheckKey(ByVal id As Integer, ByVal keyname As String, ByVal col As Integer, y2 As Integer) As String
        Dim loopi, tempid As Integer
        tempid = game.HandyFunctionsObj.GetStringListByID(id)
        If tempid = -1 Then
            Exit Function
        End If

        keyname = LCase(keyname)
        For loopi = 0 To game.Data.StringListObj(tempid).Length
            If LCase(game.Data.StringListObj(tempid).Data(loopi, 0)) = keyname Then
                Return game.Data.StringListObj(tempid).Data(loopi, 1)
            End If
        Next

        Return "KEY_NOT_FOUND"
    End Function


    ''' <summary>
    ''' Same case-insensitive match as CheckKey, answering 1 or 0; an unknown list gives 0.
    ''' </summary>
    Public Function CheckKeyExists(ByVal id As Integer, ByVal keyname As String, ByVal col As Integer, y2 As Integer) As Integer
        Dim loopi, tempid As Integer
        tempid = game.HandyFunctionsObj.GetStringListByID(id)
        If tempid = -1 Then Return 0

        keyname = LCase(keyname)
        For loopi = 0 To game.Data.StringListObj(tempid).Length
            If LCase(game.Data.StringListObj(tempid).Data(loopi, 0)) = keyname Then
                Return 1
            End If
        Next

        Return 0
    End Function


    ''' <summary>
    ''' Matches rows whose column 0, read as a number, equals col0val and whose column 1 equals
    ''' keyname ignoring case, and returns column 2 of the first match. Example: row ("3", "Food",
    ''' "12") with col0val 3 and "FOOD" returns "12". An unknown list leaves the result as Nothing.
    ''' </summary>
    Public Function CheckDoubleKey(ByVal id As Integer, ByVal col0val As Integer, ByVal keyname As String, ByVal y2 As Integer) As String
        Dim loopi, tempid As Integer
        tempid = game.HandyFunctionsObj.GetStringListByID(id)
        If tempid = -1 Then
            Exit Function
        End If

        keyname = LCase(keyname)
        For loopi = 0 To game.Data.StringListObj(tempid).Length
            If CInt(Val(game.Data.StringListObj(tempid).Data(loopi, 0))) = col0val Then
                If LCase(game.Data.StringListObj(tempid).Data(loopi, 1)) = keyname Then
                    Return game.Data.StringListObj(tempid).Data(loopi, 2)
                End If
            End If
        Next

        Return "KEY_NOT_FOUND"
    End Function


    ''' <summary>
    ''' Same two-column test as CheckDoubleKey, answering 1 or 0.
    ''' </summary>
    Public Function CheckDoubleKeyExists(ByVal id As Integer, ByVal col0val As Integer, ByVal keyname As String, ByVal y2 As Integer) As Integer
        Dim loopi, tempid As Integer
        tempid = game.HandyFunctionsObj.GetStringListByID(id)
        If tempid = -1 Then Return 0

        keyname = LCase(keyname)
        For loopi = 0 To game.Data.StringListObj(tempid).Length

            If CInt(Val(game.Data.StringListObj(tempid).Data(loopi, 0))) = col0val Then
                If LCase(game.Data.StringListObj(tempid).Data(loopi, 1)) = keyname Then
                    Return 1
                End If
            End If
        Next

        Return 0
    End Function


    Public Function CheckUDSKey(ByVal keyname As String, something2 As String, ByVal col As Integer, y2 As Integer) As String
        Dim loopi As Integer

        ' Searches the UDS input key/value arrays on EditObj, ignoring case; the first match's
        ' value is returned, a miss gives "KEY_NOT_FOUND".
        For loopi = 0 To game.EditObj.UDSinputCounter
            If LCase(game.EditObj.UDSinputKey(loopi)) = LCase(keyname) Then
                Return game.EditObj.UDSinputValue(loopi)
            End If
        Next

        Return "KEY_NOT_FOUND"
    End Function

    ''' <summary>
    ''' Same search over the temporary UDS input arrays, but a miss returns "0", so numeric
    ''' conversion by the caller yields 0.
    ''' </summary>
    Public Function CheckTempUDSKey(ByVal keyname As String, something2 As String, ByVal col As Integer, y2 As Integer) As String
        Dim loopi As Integer

        For loopi = 0 To game.EditObj.TempUDSinputCounter
            If LCase(game.EditObj.TempUDSinputKey(loopi)) = LCase(keyname) Then
                Return game.EditObj.TempUDSinputValue(loopi)
            End If
        Next

        Return "0"
    End Function

    ''' <summary>
    ''' Updates the first key that matches ignoring case, keeping its stored spelling, and writes
    ''' the value as text; if no key matches, a new input is added through UDSAddInput.
    ''' </summary>
    Public Sub SetUDSKey(keyname As String, ByVal value As Integer)
        Dim loopi As Integer
        For loopi = 0 To game.EditObj.UDSinputCounter
            If LCase(game.EditObj.UDSinputKey(loopi)) = LCase(keyname) Then
                game.EditObj.UDSinputValue(loopi) = value.ToString
                Exit Sub
            End If
        Next

        game.EditObj.UDSAddInput(keyname, value)


    End Sub

    ''' <summary>
    ''' Unknown lists and lists with no rows (Length below 0) give -1; otherwise the result is
    ''' whatever GetRandomFromStringList returns for that slot and column.
    ''' </summary>
    Public Function CheckRandomStringlist(ByVal id As Integer, ByVal colweight As Integer, dat3 As Integer, dat4 As Integer) As Integer
        Dim tempid As Integer
        tempid = game.HandyFunctionsObj.GetStringListByID(id)
        If tempid = -1 Then Return -1
        If game.Data.StringListObj(tempid).Length < 0 Then Return -1
        Return game.ProcessingObj.GetRandomFromStringList(tempid, colweight)
    End Function

    ''' <summary>
    ''' Same guards as CheckRandomStringlist; the extra colblocked column is passed on to
    ''' GetRandomFromStringList2.
    ''' </summary>
    Public Function CheckRandomStringlist2(ByVal id As Integer, colweight As Integer, ByVal colblocked As Integer, dat4 As Integer) As Integer
        Dim tempid As Integer
        tempid = game.HandyFunctionsObj.GetStringListByID(id)
        If tempid = -1 Then Return -1
        If game.Data.StringListObj(tempid).Length < 0 Then Return -1
        Return game.ProcessingObj.GetRandomFromStringList2(tempid, colweight, colblocked)
    End Function


    ''' <summary>
    ''' Returns the index of the first row whose column col equals finds exactly, skipping unset
    ''' cells. An unknown list, a list with no rows, a col above Width or no match gives -1.
    ''' </summary>
    Public Function CheckFindInStringlist(ByVal id As Integer, ByVal col As Integer, ByVal finds As String, dat4 As Integer) As Integer
        Dim tempid, loopi As Integer
        tempid = game.HandyFunctionsObj.GetStringListByID(id)

        If tempid = -1 Then Return -1
        If game.Data.StringListObj(tempid).Length < 0 Then Return -1
        If game.Data.StringListObj(tempid).Width < col Then Return -1

        For loopi = 0 To game.Data.StringListObj(tempid).Length
            If Not IsNothing(game.Data.StringListObj(tempid).Data(loopi, col)) Then
                If game.Data.StringListObj(tempid).Data(loopi, col) = finds Then
                    Return loopi
                End If
            End If
        Next

        Return -1
    End Function

End Class
