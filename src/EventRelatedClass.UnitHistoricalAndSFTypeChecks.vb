' Provides lookup functions that turn a few integer or string arguments into one Integer or String
' taken from the loaded game: unit and regime statistics, historical-unit records,
' subformation-type properties, area-code statistics, hex data and text-flag substitution. Every
' function takes four parameters and ignores those it does not need. The functions read game.Data
' without changing it. Area-code and hex-special checks use the map in game.EditObj.EventMap, the
' distance and enemy-power scans use game.EditObj.MapSelected, and the water-level, hex-owner and
' location checks always use map 0. CheckReplaceFlags calls CheckLookupValue for any bracketed
' flag its string list cannot resolve.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Returns GetAverageMor for the unit index in id; the other three arguments are ignored.
    ''' </summary>
    Public Function CheckUnitmor(id As Integer, dat2 As Integer, dat3 As Integer, y2 As Integer) As Integer
        CheckUnitmor = game.HandyFunctionsObj.GetAverageMor(id)
    End Function

    ''' <summary>
    ''' Returns GetAverageEntrench for the unit index in id; the other three arguments are ignored.
    ''' </summary>
    Public Function CheckUnitEntr(id As Integer, dat2 As Integer, dat3 As Integer, y2 As Integer) As Integer
        CheckUnitEntr = game.HandyFunctionsObj.GetAverageEntrench(id)
    End Function

    ''' <summary>
    ''' Finds the area-code level in the given slot that a body of water reaches when waterLevel
    ''' units per hex are poured over map 0 and fill the lowest codes first. It builds a histogram
    ''' of the codes, then raises the level one histogram entry at a time until the water budget
    ''' runs out.
    ''' </summary>
    Public Function CheckAreaslotWaterLevel(ByVal slot As Integer, ByVal waterLevel As Integer, dat3 As Integer, y2 As Integer) As Integer
        Dim i As Integer
        Dim minto, maxto, mintoo, maxtoo, mincode, maxcode, pxc As Integer
        Dim done As Boolean
        Dim st As String
        Dim list As New SimpleList
        Dim s, p, x, calc As Integer
        Dim t As Integer()
        Dim xx As Integer
        Dim xx2 As Integer
        Dim totalwater As Integer

        CheckAreaslotWaterLevel = 0

        ' The water budget is waterLevel times MapWidth times MapHeight, so waterLevel 0 gives a
        ' zero budget and the result is the lowest bucket value.
        totalwater = waterLevel * game.Data.MapObj(0).MapWidth * game.Data.MapObj(0).MapHeight
        mincode = 9999999
        maxcode = -9999999

        ' The first pass only finds the smallest and largest code in the slot, so that t can be
        ' sized to cover every code offset.
        For x = 0 To game.Data.MapObj(0).MapWidth

            For p = 0 To game.Data.MapObj(0).MapHeight
                s = game.Data.MapObj(0).HexObj(x, p).AreaCode(slot)
                If s > maxcode Then maxcode = s
                If s < mincode Then mincode = s
            Next
        Next

        calc = maxcode - mincode
        ' t maps a bucket value's offset from mincode to its index in list; -1 marks a bucket that
        ' has no list entry yet.
        ReDim t(calc + 1)
        For xx = 0 To calc
            t(xx) = -1
        Next

        For x = 0 To game.Data.MapObj(0).MapWidth
            For p = 0 To game.Data.MapObj(0).MapHeight
                s = game.Data.MapObj(0).HexObj(x, p).AreaCode(slot)
                ' Codes are grouped into bands 10 wide, and each band is stored as mincode plus
                ' its rounded band number. With mincode 3, code 17 gives 3 + CInt(1.4) = 4, so
                ' neighbouring bands differ by 1 in the bucket value, not by 10.
                s = mincode + CInt((s - mincode) / 10)
                ' The first hex in a bucket creates a list entry with a count of 1 and records its
                ' index in t. Later hexes in the same bucket add 1 to that entry's Data1, so Data1
                ' holds the hex count and Weight holds the bucket value.
                If t(s - mincode) = -1 Then
                    list.Add(s, s, 1, 0, 0, 0, 0, False, False)
                    t(s - mincode) = list.Counter
                Else
                    list.Data1(t(s - mincode)) = list.Data1(t(s - mincode)) + 1
                End If
            Next
        Next

        done = True

        i = 0
        ' Each pass either fills the current entry up to the next entry and moves on (done stays
        ' True), or stops partway. The pass index i always points at the entry the water surface
        ' currently rests on.
        Do While done = True
            ' The list is sorted on every pass before the entries are read in index order.
            list.SortHighSpeed()
            done = False

            If list.Counter > -1 Then
                If list.Counter > i Then

                    ' The cost of raising the surface from entry i to entry i+1 is the number of
                    ' hexes already under water times the height step between them.
                    calc = list.Data1(i) * (list.Weight(i + 1) - list.Weight(i))
                    ' If the budget covers the step, the hexes of entry i are merged into entry
                    ' i+1 so the next step lifts both groups. For example, with buckets 0 (40
                    ' hexes) and 10 (60 hexes) and a budget of 500, the step costs 400, leaving
                    ' 100 and 100 hexes at level 10.
                    If calc <= totalwater Then
                        totalwater = totalwater - calc
                        list.Data1(i + 1) = list.Data1(i + 1) + list.Data1(i)
                        pxc = list.Weight(i + 1)
                        i = i + 1
                        done = True
                    Else
                        ' If the budget cannot cover the step, the level is interpolated: with
                        ' buckets 0 (40 hexes) and 10 (60 hexes) and a budget of 200, it is 0 +
                        ' CInt(10 * 200 / 400) = 5.
                        pxc = list.Weight(i) + CInt((list.Weight(i + 1) - list.Weight(i)) * (totalwater / calc))
                        totalwater = 0
                        done = False
                    End If
                Else
                    ' At the highest entry no further step exists, so the rest of the budget is
                    ' spread over MapWidth times MapHeight. In the 500 example the remaining 100
                    ' over a 10 by 10 map raises level 10 to 11.
                    pxc = list.Weight(i) + CInt(totalwater / (game.Data.MapObj(0).MapWidth * game.Data.MapObj(0).MapHeight))
                    totalwater = 0
                    done = False
                End If
            End If
            ' A budget used up exactly by a full step also ends the loop, leaving pxc at that
            ' entry's value.
            If totalwater <= 0 Then done = False
        Loop

        ' pxc stays 0 only if the list has no entries.
        CheckAreaslotWaterLevel = pxc

    End Function


    ''' <summary>
    ''' Returns a maximum, minimum or rounded average of the codes in slot over the event map's
    ''' hexes. When slot2 is not -1, only hexes whose slot2 code equals val2 count. Any special
    ''' other than 1 to 3 returns 0.
    ''' </summary>
    Public Function CheckAreaslotSpecial(ByVal slot As Integer, ByVal special As Integer, slot2 As Integer, val2 As Integer) As Integer
        'specials 1..3 are highest, lowest, and average value found in slot

        Dim qty As Integer = 0
        Dim i As Integer
        Dim maxcode As Integer = -999999
        Dim mincode As Integer = 999999
        Dim avg As Integer = 0
        Dim x, y, s As Integer

        For x = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For y = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                ' slot2 = -1 means every hex counts, with no second filter.
                If slot2 = -1 Then
                    s = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).AreaCode(slot)
                    If s > maxcode Then maxcode = s
                    If s < mincode Then mincode = s
                    avg = avg + s
                    qty = qty + 1
                Else
                    If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).AreaCode(slot2) = val2 Or slot2 = -1 Then
                        s = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).AreaCode(slot)
                        If s > maxcode Then maxcode = s
                        If s < mincode Then mincode = s
                        avg = avg + s
                        qty = qty + 1
                    End If
                End If
            Next
        Next

        ' When no hex passes the filter there is nothing to report, so 0 is returned for every
        ' special instead of the untouched sentinel extremes.
        If qty = 0 Then
            CheckAreaslotSpecial = 0
            Exit Function
        End If

        If special = 1 Then CheckAreaslotSpecial = maxcode
        If special = 2 Then CheckAreaslotSpecial = mincode
        If special = 3 Then
            ' CInt rounds halves to the nearest even number: a sum of 7 over 2 hexes gives 4, a
            ' sum of 5 over 2 gives 2.
            s = CInt(avg / qty)
            CheckAreaslotSpecial = s
        End If

    End Function

    ''' <summary>
    ''' Counts event-map hexes whose code in slot lies in the inclusive range fromy to too; val2 is
    ''' ignored.
    ''' </summary>
    Public Function CheckAreaCount(ByVal slot As Integer, ByVal fromy As Integer, too As Integer, val2 As Integer) As Integer
        Dim qty As Integer = 0
        Dim i, j As Integer
        For i = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For j = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                If game.Data.MapObj(game.EditObj.EventMap).HexObj(i, j).AreaCode(slot) >= fromy And game.Data.MapObj(game.EditObj.EventMap).HexObj(i, j).AreaCode(slot) <= too Then qty = qty + 1
            Next
        Next

        CheckAreaCount = qty

    End Function

    ''' <summary>
    ''' Returns a coordinate of the neighbouring hex on map 0 in the given direction: mode 1 gives
    ''' its x, mode 2 its y. An off-map neighbour or any other mode gives -1.
    ''' </summary>
    Public Function CheckNeighbour(x As Integer, y As Integer, direction As Integer, mode As Integer) As Integer
        Dim c As Coordinate
        c = game.HandyFunctionsObj.HexNeighbour(x, y, 0, direction)
        If c.onmap = False Then CheckNeighbour = -1 : Exit Function
        If mode = 1 Then CheckNeighbour = c.x : Exit Function
        If mode = 2 Then CheckNeighbour = c.y : Exit Function

        CheckNeighbour = -1
    End Function

    ''' <summary>
    ''' Returns party as a rounded percentage of total, so 1 of 3 gives 33 and 2 of 3 gives 67; a
    ''' total below 1 gives 0 so there is never a division by zero.
    ''' </summary>
    Public Function CheckPercentage(party As Integer, total As Integer, too As Integer, val2 As Integer) As Integer
        If total < 1 Then CheckPercentage = 0 : Exit Function

        CheckPercentage = CInt((100 * party) / total)
    End Function

    ''' <summary>
    ''' Expresses the unit's current power points as a percentage of its start power, capped at 100.
    ''' For example, 45 current over 60 start gives 75.
    ''' </summary>
    Public Function CheckUnitIntegrity(unr As Integer, dat2 As Integer, dat3 As Integer, y2 As Integer) As Integer
        Dim maxpower, myperc, p2, myP As Single
        maxpower = game.HandyFunctionsObj.GetBreakPercent(unr)
        p2 = game.HandyFunctionsObj.GetPowerPtsAbsolute(unr, False, True)
        myP = game.HandyFunctionsObj.GetStartPower(unr)
        ' A unit with no positive start power reports full integrity, which also avoids dividing
        ' by zero.
        If myP <= 0 Then CheckUnitIntegrity = 100 : Exit Function
        CheckUnitIntegrity = Math.Min(100, CInt((p2 / myP) * 100))
    End Function

    ''' <summary>
    ''' Selects a supply figure by dat2: 1 or less gives SupplyConsume, 2 the supply store, 3 the
    ''' maximum fuel reserve. Any higher value returns 0.
    ''' </summary>
    Public Function CheckUnitSupplyConsumption(ByVal unr As Integer, ByVal dat2 As Integer, dat3 As Integer, y2 As Integer) As Integer
        If dat2 <= 1 Then CheckUnitSupplyConsumption = game.Data.UnitObj(unr).SupplyConsume : Exit Function
        If dat2 = 2 Then CheckUnitSupplyConsumption = game.HandyFunctionsObj.UnitSupplyStore(unr, -1) : Exit Function
        If dat2 = 3 Then CheckUnitSupplyConsumption = game.HandyFunctionsObj.UnitMaximumFuelReserve(unr) : Exit Function
        CheckUnitSupplyConsumption = 0
    End Function


    ''' <summary>
    ''' Returns the lowest Ap among the unit's subformations, so the slowest subformation sets the
    ''' unit's action points.
    ''' </summary>
    Public Function CheckUnitAP(ByVal id As Integer, dat2 As Integer, dat3 As Integer, y2 As Integer) As Integer
        Dim apx, i, s As Integer
        apx = 9999
        For i = 0 To game.Data.UnitObj(id).SFCount
            s = game.Data.UnitObj(id).SFList(i)
            If game.Data.SFObj(s).Ap < apx Then apx = game.Data.SFObj(s).Ap
        Next i
        ' With no subformations the loop runs zero times and apx would stay 9999, so the empty
        ' case is forced to 0.
        If game.Data.UnitObj(id).SFCount = -1 Then apx = 0
        CheckUnitAP = apx
    End Function

    ''' <summary>
    ''' Returns the highest Xp among the unit's subformations. It returns 0 when the unit has none,
    ''' or when onlyifstaff is 1 or more and none of its subformation types has StaffPts above 0.
    ''' </summary>
    Public Function CheckUnitXP(id As Integer, onlyifstaff As Integer, dat3 As Integer, y2 As Integer) As Integer
        Dim apx, i, s As Integer
        apx = 0
        For i = 0 To game.Data.UnitObj(id).SFCount
            s = game.Data.UnitObj(id).SFList(i)
            ' onlyifstaff below 1 disables the staff filter; otherwise only subformations whose
            ' type has StaffPts greater than 0 are compared.
            If (onlyifstaff < 1 Or game.Data.SFTypeObj(game.Data.SFObj(s).Type).StaffPts > 0) And game.Data.SFObj(s).Xp > apx Then apx = game.Data.SFObj(s).Xp
        Next i
        If game.Data.UnitObj(id).SFCount = -1 Then apx = 0
        CheckUnitXP = apx
    End Function

    ''' <summary>
    ''' Reports a unit's activity this turn by code: 1 offensive combat, 2 defensive combat, 3
    ''' movement AP spent, 4 both combats, 5 all three summed. Code 6 is a 0/1 moved flag, and any
    ''' other code gives 0.
    ''' </summary>
    Public Function CheckUnitActivity(ByVal slot As Integer, ByVal activity As Integer, dat3 As Integer, y2 As Integer) As Integer
        If activity = 1 Then CheckUnitActivity = game.Data.UnitObj(slot).offensiveCombat : Exit Function
        If activity = 2 Then CheckUnitActivity = game.Data.UnitObj(slot).defensiveCombat : Exit Function
        If activity = 3 Then CheckUnitActivity = game.Data.UnitObj(slot).MoveAPSpent : Exit Function
        If activity = 4 Then CheckUnitActivity = game.Data.UnitObj(slot).defensiveCombat + game.Data.UnitObj(slot).offensiveCombat : Exit Function
        If activity = 5 Then CheckUnitActivity = game.Data.UnitObj(slot).defensiveCombat + game.Data.UnitObj(slot).MoveAPSpent + game.Data.UnitObj(slot).offensiveCombat : Exit Function
        If activity = 6 Then
            ' The unit counts as moved if it spent movement AP or its DidMove flag is set, so
            ' either signal alone is enough.
            If game.Data.UnitObj(slot).MoveAPSpent > 0 Then CheckUnitActivity = 1 : Exit Function
            If game.Data.UnitObj(slot).DidMove = True Then CheckUnitActivity = 1 : Exit Function
            CheckUnitActivity = 0
            Exit Function
        End If
        CheckUnitActivity = 0
    End Function

    ''' <summary>
    ''' Sums the Qty of the unit's subformations whose type is in unit group dat2 and whose type
    ''' index equals dat3, with -1 in either argument matching anything.
    ''' </summary>
    Public Function CheckUnitSFType(ByVal id As Integer, dat2 As Integer, dat3 As Integer, y2 As Integer) As Integer
        Dim qty, s, i, z As Integer
        qty = 0
        For i = 0 To game.Data.UnitObj(id).SFCount
            s = game.Data.UnitObj(id).SFList(i)
            z = game.Data.SFObj(s).Type
            ' Both conditions must hold, because the inner If only runs when the group test
            ' passes.
            If game.Data.SFTypeObj(z).UnitGroup = dat2 Or dat2 = -1 Then If z = dat3 Or dat3 = -1 Then qty = qty + game.Data.SFObj(s).Qty
        Next i
        CheckUnitSFType = qty
    End Function

    ''' <summary>
    ''' Returns a carriage return plus line feed pair so event text can contain a line break.
    ''' </summary>
    Public Function ReturnCRLF(id As Integer, dat2 As Integer, dat3 As Integer, y2 As Integer) As String
        ReturnCRLF = Chr(13) & Chr(10)
    End Function

    ''' <summary>
    ''' Returns the Name of the unit at index id; the other three arguments are ignored.
    ''' </summary>
    Public Function CheckUnitName(id As Integer, dat2 As Integer, dat3 As Integer, y2 As Integer) As String
        CheckUnitName = game.Data.UnitObj(id).Name
    End Function

    ''' <summary>
    ''' Weights each unit's average morale by its power points, so large units count more. A regime
    ''' with no qualifying power returns 0.
    ''' </summary>
    Public Function CheckRegimeUnitsMorale(ByVal reg As Integer, dat2 As Integer, dat3 As Integer, y2 As Integer) As Integer
        'returns average morale of regime's units
        Dim i, tot, tots As Integer

        For i = 0 To game.Data.UnitCounter
            ' Only units whose PreDef is -1 are included; units carrying a PreDef number are
            ' skipped.
            If game.Data.UnitObj(i).Regime = reg And game.Data.UnitObj(i).PreDef = -1 Then
                tot = tot + (game.HandyFunctionsObj.GetAverageMor(i) * game.HandyFunctionsObj.GetPowerPtsAbsolute(i, False, True))
                tots = tots + game.HandyFunctionsObj.GetPowerPtsAbsolute(i, False, True)
            End If
        Next i
        ' For morale 80 with power 30 and morale 50 with power 10, this gives 2900 / 40 = 72.5,
        ' which CInt rounds to the even 72.
        If tots > 0 Then CheckRegimeUnitsMorale = CInt(tot / tots) Else CheckRegimeUnitsMorale = 0
    End Function

    ''' <summary>
    ''' Uses the same power-weighted averaging and PreDef = -1 filter as CheckRegimeUnitsMorale, but
    ''' with GetAverageXp.
    ''' </summary>
    Public Function CheckRegimeUnitsExperience(ByVal reg As Integer, dat2 As Integer, dat3 As Integer, y2 As Integer) As Integer
        'returns average experience of regime's units
        Dim i, tot, tots As Integer

        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).Regime = reg And game.Data.UnitObj(i).PreDef = -1 Then
                tot = tot + (game.HandyFunctionsObj.GetAverageXp(i) * game.HandyFunctionsObj.GetPowerPtsAbsolute(i, False, True))
                tots = tots + game.HandyFunctionsObj.GetPowerPtsAbsolute(i, False, True)
            End If
        Next i
        If tots > 0 Then CheckRegimeUnitsExperience = CInt(tot / tots) Else CheckRegimeUnitsExperience = 0
    End Function

    ''' <summary>
    ''' Returns the index of the first unit whose PreDef equals the argument, or -1 when no unit
    ''' carries it.
    ''' </summary>
    Public Function CheckPreDef(ByVal predef As Integer, dat2 As Integer, dat3 As Integer, y2 As Integer) As Integer
        Dim i As Integer
        CheckPreDef = -1
        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).PreDef = predef Then Return i
        Next i
    End Function

    ''' <summary>
    ''' Returns the unit's PreDef number when it is 0 or more; any negative PreDef is reported as
    ''' -1.
    ''' </summary>
    Public Function CheckIsUnitAPreDef(ByVal unr As Integer, dat2 As Integer, dat3 As Integer, y2 As Integer) As Integer
        If game.Data.UnitObj(unr).PreDef > -1 Then Return game.Data.UnitObj(unr).PreDef Else Return -1
    End Function

    ''' <summary>
    ''' Despite the parameter's name, the value is passed to GetPowerPtsAbsolute in the unit-index
    ''' position.
    ''' </summary>
    Public Function CheckUnitPower(ByVal predef As Integer, dat2 As Integer, dat3 As Integer, y2 As Integer) As Integer
        CheckUnitPower = game.HandyFunctionsObj.GetPowerPtsAbsolute(predef, False, True)
    End Function

    ''' <summary>
    ''' Finds the historical unit with ID his and returns the value of its first variable whose type
    ''' equals dat2. An unknown unit or a missing variable type returns 0.
    ''' </summary>
    Public Function CheckHisVar(his As Integer, dat2 As Integer, dat3 As Integer, y2 As Integer) As Integer
        Dim hid, i As Integer
        ' Exit Function here leaves the Integer result at its default of 0.
        If his = -1 Then Exit Function
        hid = game.HandyFunctionsObj.GetHistoricalUnitByID(his)
        If hid = -1 Then Return 0
        For i = 0 To game.Data.HistoricalUnitObj(hid).HisVarCount
            If game.Data.HistoricalUnitObj(hid).HisVarType(i) = dat2 Then Return game.Data.HistoricalUnitObj(hid).HisVarValue(i)
        Next i
        Return 0
    End Function


    ''' <summary>
    ''' The lookups here loop 0 To HistoricalUnitCounter, so the value returned is the last valid
    ''' slot index, not a count.
    ''' </summary>
    Public Function CheckTotalHistoricalUnits(dat1 As Integer, dat2 As Integer, dat3 As Integer, y2 As Integer) As Integer
        CheckTotalHistoricalUnits = game.Data.HistoricalUnitCounter
    End Function

    ''' <summary>
    ''' Converts a slot index into the historical unit's ID; a negative slot returns -1.
    ''' </summary>
    Public Function CheckGetHistoricalUnit(dat1 As Integer, dat2 As Integer, dat3 As Integer, y2 As Integer) As Integer
        If dat1 < 0 Then Return -1
        CheckGetHistoricalUnit = game.Data.HistoricalUnitObj(dat1).ID
    End Function

    ''' <summary>
    ''' This is the reverse of CheckGetHistoricalUnit: a linear scan from slot to ID. It returns -1
    ''' for a negative or unmatched ID.
    ''' </summary>
    Public Function CheckGetHistoricalUnitSlot(dat1 As Integer, dat2 As Integer, dat3 As Integer, y2 As Integer) As Integer
        'gets slot for given unique historical unit id
        Dim i As Integer
        If dat1 < 0 Then Return -1
        For i = 0 To game.Data.HistoricalUnitCounter
            If game.Data.HistoricalUnitObj(i).ID = dat1 Then Return i
        Next i
        Return -1
    End Function

    ''' <summary>
    ''' Returns 1 when the historical unit with ID dat1 exists and is marked as in the pool,
    ''' otherwise 0.
    ''' </summary>
    Public Function CheckGetCommanderPool(dat1 As Integer, dat2 As Integer, dat3 As Integer, y2 As Integer) As Integer
        Dim hisID As Integer
        hisID = game.HandyFunctionsObj.GetHistoricalUnitByID(dat1)

        If hisID > -1 Then
            If game.Data.HistoricalUnitObj(hisID).Pool = True Then Return 1
        End If
        Return 0
    End Function

    Public Function CheckSpecialType(x As Integer, y As Integer, dat3 As Integer, y2 As Integer) As Integer
        'returns the special type of a hex
        CheckSpecialType = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).SpecialType
    End Function

    ''' <summary>
    ''' Searches through units rather than the historical list, so a commander is found only while
    ''' some unit references its historical record. Returns that record's ID, not its slot, or -1
    ''' when none matches.
    ''' </summary>
    Public Function CheckFindCommanderName(namy As String, y As Integer, dat3 As Integer, y2 As Integer) As Integer
        Dim i, r As Integer

        For i = 0 To game.Data.UnitCounter
            r = game.Data.UnitObj(i).Historical
            If r > -1 Then
                If game.Data.HistoricalUnitObj(r).CommanderName = namy Then Return game.Data.HistoricalUnitObj(r).ID
            End If
        Next i
        Return -1

    End Function

    ''' <summary>
    ''' Returns the commander name of the historical unit with ID hisID, or an empty string when no
    ''' such unit exists.
    ''' </summary>
    Public Function CheckGetCommanderName(hisID As Integer, y As Integer, dat3 As Integer, y2 As Integer) As String
        Dim ub As Integer

        ub = game.HandyFunctionsObj.GetHistoricalUnitByID(hisID)
        If ub > -1 Then Return game.Data.HistoricalUnitObj(ub).CommanderName
        Return ""

    End Function

    ''' <summary>
    ''' Reads SpecialSprite of hex (x, y) on the event map.
    ''' </summary>
    Public Function CheckSpecialsprite(x As Integer, y As Integer, dat3 As Integer, y2 As Integer) As Integer
        CheckSpecialsprite = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).SpecialSprite
    End Function


    Public Function CheckUnitSelectable(ByVal x As Integer, ByVal y As Integer, ByVal dat3 As Integer, y2 As Integer) As Integer
        'returns whether a unit can be selected at the moment or not
        If game.Data.UnitObj(x).TempUnitSelectable = True Then CheckUnitSelectable = 1 Else CheckUnitSelectable = 0
    End Function

    ''' <summary>
    ''' The search uses the current turn's regime as the viewpoint. It returns 9999 when no hostile
    ''' hex qualifies.
    ''' </summary>
    Public Function CheckDistanceClosestEnemyHex(ByVal aivp As Integer, ByVal x As Integer, ByVal y As Integer, ByVal maxdis As Integer) As Integer
        'finds distance to closest hex with an enemy regime present, aivp or vp higher or equal to aivp, within maxdis of x,y
        Dim dis As Integer = 9999
        Dim mindis As Integer = 9999
        Dim i, j, d As Integer
        Dim x1, y1, x2, y2 As Integer
        CheckDistanceClosestEnemyHex = 9999


        ' maxdis -1 scans the whole selected map with no distance limit.
        If maxdis = -1 Then
            x1 = 0
            x2 = game.Data.MapObj(game.EditObj.MapSelected).MapWidth
            y1 = 0
            y2 = game.Data.MapObj(game.EditObj.MapSelected).MapHeight
        Else
            ' The scan box reaches one hex beyond maxdis on each side and is clipped to the map
            ' below. For x 10 and maxdis 3, columns 6 to 14 are scanned, and the dis <= maxdis
            ' test is the real limit.
            x1 = x - maxdis - 1
            x2 = x + maxdis + 1
            y1 = y - maxdis - 1
            y2 = y + maxdis + 1
        End If

        For i = x1 To x2
            For j = y1 To y2
                If i >= 0 And i <= game.Data.MapObj(game.EditObj.MapSelected).MapWidth And j >= 0 And j <= game.Data.MapObj(game.EditObj.MapSelected).MapHeight Then
                    If game.Data.MapObj(game.EditObj.MapSelected).HexObj(i, j).Regime > -1 Then
                        ' A hex qualifies if either the current regime's AIVP value there or the
                        ' hex's own VP reaches the aivp threshold.
                        If game.Data.RegimeObj(game.Data.Turn).AIVP(game.EditObj.MapSelected).Value(i, j) >= aivp Or game.Data.MapObj(game.EditObj.MapSelected).HexObj(i, j).VP >= aivp Then
                            If game.HandyFunctionsObj.IsHostileNotSelf(game.Data.Turn, game.Data.MapObj(game.EditObj.MapSelected).HexObj(i, j).Regime) = True Then
                                dis = game.HandyFunctionsObj.Distance(x, y, game.EditObj.MapSelected, i, j, game.EditObj.MapSelected, 9999)
                                ' Only distances within maxdis are kept, unless maxdis is -1, and
                                ' mindis tracks the smallest one.
                                If (dis <= maxdis Or maxdis = -1) And dis < mindis Then mindis = dis

                            End If
                        End If
                    End If
                End If
            Next j
        Next i

        CheckDistanceClosestEnemyHex = mindis
    End Function

    ''' <summary>
    ''' Hostility is judged by each hex's owning regime, and then the power of every unit stacked in
    ''' that hex is summed.
    ''' </summary>
    Public Function CheckEnemyTroopsCloseBy(ByVal maxdis As Integer, ByVal x As Integer, ByVal y As Integer, ByVal dismod As Integer) As Integer
        'returns amount of enemy attack power within maxdis of x, y
        Dim pw As Integer = 0
        Dim i, j, dis As Integer
        Dim unr As Integer
        Dim id As Integer
        Dim apt As Integer
        Dim sx, sy, ex, ey As Integer

        CheckEnemyTroopsCloseBy = 0

        If maxdis = -1 Then
            sx = 0
            ex = game.Data.MapObj(game.EditObj.MapSelected).MapWidth
            sy = 0
            ey = game.Data.MapObj(game.EditObj.MapSelected).MapHeight
        Else
            sx = x - maxdis - 1
            ex = x + maxdis + 1
            sy = y - maxdis - 1
            ey = y + maxdis + 1
        End If

        For i = sx To ex
            For j = sy To ey
                If i >= 0 And i <= game.Data.MapObj(game.EditObj.MapSelected).MapWidth And j >= 0 And j <= game.Data.MapObj(game.EditObj.MapSelected).MapHeight Then
                    ' Units in a hostile hex count whatever their own regime is, because only the
                    ' hex's Regime is tested.
                    If game.HandyFunctionsObj.IsHostileNotSelf(game.Data.Turn, game.Data.MapObj(game.EditObj.MapSelected).HexObj(i, j).Regime) = True Then
                        apt = 0
                        For unr = 0 To game.Data.MapObj(game.EditObj.MapSelected).HexObj(i, j).UnitCounter
                            id = game.Data.MapObj(game.EditObj.MapSelected).HexObj(i, j).UnitList(unr)
                            apt = apt + game.HandyFunctionsObj.GetPowerPtsAbsolute(id, True, True)
                        Next unr
                        dis = game.HandyFunctionsObj.Distance(x, y, game.EditObj.MapSelected, i, j, game.EditObj.MapSelected, 9999)
                        If (dis <= maxdis Or maxdis = -1) And apt > 0 Then
                            ' With dismod above 0, each hex's power is divided by distance times
                            ' dismod and truncated: 100 power at distance 2 with dismod 3 gives
                            ' Int(100 / 6) = 16. A hex at distance 0 keeps its full power.
                            If dismod > 0 Then
                                dis = dis * dismod
                                If dis > 0 Then apt = Int(apt / dis)
                            End If
                            pw = pw + apt
                        End If
                    End If
                End If
            Next j
        Next i

        CheckEnemyTroopsCloseBy = pw
    End Function

    ''' <summary>
    ''' Despite the name, this returns the type's DefPower.
    ''' </summary>
    Public Function CheckSFTypeAllHP(ByVal nr As Integer, y As Integer, dat3 As Integer, y2 As Integer) As Integer
        CheckSFTypeAllHP = game.Data.SFTypeObj(nr).DefPower
    End Function

    ''' <summary>
    ''' dat 1 reads AttackPower against target index tar, dat 2 reads AttackPowerDef; any other dat
    ''' returns 0.
    ''' </summary>
    Public Function CheckSFTypePower(ByVal nr As Integer, ByVal tar As Integer, ByVal dat As Integer, y2 As Integer) As Integer
        Dim power As Integer
        If dat = 1 Then power = game.Data.SFTypeObj(nr).AttackPower(tar)
        If dat = 2 Then power = game.Data.SFTypeObj(nr).AttackPowerDef(tar)
        CheckSFTypePower = power
    End Function

    Public Function CheckSFTypedescription(ByVal nr As Integer, ByVal tar As Integer, ByVal dat As Integer, y2 As Integer) As String
        CheckSFTypedescription = game.Data.SFTypeObj(nr).description
    End Function

    ''' <summary>
    ''' Returns 1 when the type is shown in lists and 0 when its DontShowInList flag is set.
    ''' </summary>
    Public Function CheckSFTypeVisible(ByVal nr As Integer, ByVal tar As Integer, ByVal dat As Integer, y2 As Integer) As Integer
        If game.Data.SFTypeObj(nr).DontShowInList = True Then Return 0 Else Return 1
    End Function

    ''' <summary>
    ''' mode 1 returns the type's theater, mode 2 its unit group, and any other mode returns -1.
    ''' </summary>
    Public Function CheckSFTypeTheaterOrGroup(nr As Integer, mode As Integer, dat As Integer, y2 As Integer) As Integer
        If mode = 1 Then Return game.Data.SFTypeObj(nr).theater
        If mode = 2 Then Return game.Data.SFTypeObj(nr).unitGroup
        Return -1
    End Function

    ''' <summary>
    ''' Returns SFTypeCounter and ignores all four arguments.
    ''' </summary>
    Public Function CheckSFTypeCounter(ByVal nr As Integer, ByVal tar As Integer, ByVal dat As Integer, y2 As Integer) As Integer
        CheckSFTypeCounter = game.Data.SFTypeCounter
    End Function

    Public Function CheckSFTypeName(ByVal nr As Integer, ByVal tar As Integer, ByVal dat As Integer, y2 As Integer) As String
        CheckSFTypeName = game.Data.SFTypeObj(nr).Name
    End Function

    Public Function CheckSFTypelogo(ByVal nr As Integer, ByVal tar As Integer, ByVal dat As Integer, y2 As Integer) As String
        ' tar selects which LogoString entry is returned.
        CheckSFTypelogo = game.Data.SFTypeObj(nr).LogoString(tar)
    End Function

    Public Function CheckSFTypeMark(ByVal nr As Integer, y As Integer, dat3 As Integer, y2 As Integer) As Integer
        CheckSFTypeMark = game.Data.SFTypeObj(nr).ModelMark
    End Function

    ''' <summary>
    ''' dat 1 reads HitPoints for target index tar, dat 2 reads HitPointsDef; any other dat returns
    ''' 0.
    ''' </summary>
    Public Function CheckSFTypeHP(ByVal nr As Integer, ByVal tar As Integer, ByVal dat As Integer, y2 As Integer) As Integer
        Dim hit As Integer
        If dat = 1 Then hit = game.Data.SFTypeObj(nr).HitPoints(tar)
        If dat = 2 Then hit = game.Data.SFTypeObj(nr).HitPointsDef(tar)
        CheckSFTypeHP = hit
    End Function

    Public Function CheckSFTypeMoveType(ByVal nr As Integer, ByVal tar As Integer, ByVal dat As Integer, y2 As Integer) As Integer
        CheckSFTypeMoveType = game.Data.SFTypeObj(nr).MoveType
    End Function

    Public Function CheckSFTypeRatio(ByVal nr As Integer, ByVal tar As Integer, ByVal dat As Integer, y2 As Integer) As Integer
        CheckSFTypeRatio = game.Data.SFTypeObj(nr).Ratio
    End Function

    Public Function CheckSFTypeMoveRedux(ByVal nr As Integer, ByVal tar As Integer, ByVal dat As Integer, y2 As Integer) As Integer
        CheckSFTypeMoveRedux = game.Data.SFTypeObj(nr).MoveRedux
    End Function

    Public Function CheckSFTypeModelLastState(ByVal nr As Integer, ByVal tar As Integer, ByVal dat As Integer, y2 As Integer) As Integer
        ' tar selects which ModelLastState entry is returned.
        CheckSFTypeModelLastState = game.Data.SFTypeObj(nr).ModelLastState(tar)
    End Function

    ''' <summary>
    ''' Averages experience over every unit sharing unr's historical record, unr included, weighted
    ''' by power points like the regime averages. A non-historical unit or zero total power returns
    ''' 0.
    ''' </summary>
    Public Function CheckHistoricalUnitAverageXP(ByVal unr As Integer, dat3 As Integer, dat As Integer, y2 As Integer) As Integer
        Dim i, t, tt As Integer

        If game.Data.UnitObj(unr).Historical > -1 Then
            For i = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(i).Historical = game.Data.UnitObj(unr).Historical Then
                    t = t + (game.HandyFunctionsObj.GetAverageXp(i) * game.HandyFunctionsObj.GetPowerPtsAbsolute(i, False, True))
                    tt = tt + game.HandyFunctionsObj.GetPowerPtsAbsolute(i, False, True)
                End If
            Next i
        End If
        If tt < 1 Then Return 0
        CheckHistoricalUnitAverageXP = CInt(t / tt)
    End Function

    ''' <summary>
    ''' Returns TempRegime of the historical unit with the given ID, or -1 when the ID is unknown.
    ''' </summary>
    Public Function CheckHistoricalUnitRegime(ByVal id As Integer, dat3 As Integer, dat As Integer, y2 As Integer) As Integer
        'gets the regime tag of a historical unit
        Dim i As Integer
        i = game.HandyFunctionsObj.GetHistoricalUnitByID(id)
        If i > -1 Then Return game.Data.HistoricalUnitObj(i).TempRegime
        Return -1
    End Function

    ''' <summary>
    ''' ModelMaster holds a slot index, so it is used to index HistoricalUnitObj again and that
    ''' slot's ID is returned. The result is an ID, like the input.
    ''' </summary>
    Public Function CheckHistoricalModel(ByVal slotty As Integer, dat3 As Integer, dat As Integer, y2 As Integer) As Integer
        'gets an ID and returns the modelmaster if exists. else returns -1..
        Dim z As Integer

        z = game.HandyFunctionsObj.GetHistoricalUnitByID(slotty)
        If z > -1 Then
            If game.Data.HistoricalUnitObj(z).ModelMaster > -1 Then Return game.Data.HistoricalUnitObj(game.Data.HistoricalUnitObj(z).ModelMaster).ID Else Return -1
        Else
            Return -1
        End If

    End Function

    ''' <summary>
    ''' Returns -1 when no historical unit has the given ID.
    ''' </summary>
    Public Function CheckHistoricalUnitPeople(id As Integer, dat3 As Integer, dat As Integer, y2 As Integer) As Integer
        'gets ID, returns historical unit's people
        Dim i As Integer
        i = game.HandyFunctionsObj.GetHistoricalUnitByID(id)
        If i > -1 Then Return game.Data.HistoricalUnitObj(i).People
        Return -1
    End Function

    ''' <summary>
    ''' Resolves a single lookup flag to text. "[turn]" and "[round]" must match the whole
    ''' lowercased string, while "[hexowner" and "[random" take comma or dollar separated numbers.
    ''' Any unrecognised flag is returned unchanged in its original case, which is how
    ''' CheckReplaceFlags detects that no value was found.
    ''' </summary>
    Public Function CheckLookupValue(s As String, dat3 As Integer, dat As Integer, y2 As Integer) As String
        Dim ch As String
        Dim i As Integer
        Dim t, par2, par3, par4, par5 As String
        Dim v1, v2, v3, v4 As Integer
        Dim parx As String()

        ch = s.ToLower

        ' Val reads leading digits and stops at the first other character, so "[hexowner,4,7]"
        ' splits into "[hexowner", "4" and "7]", giving t "[hexowner", v1 4 and v2 7.
        If InStr(ch, ",") > 0 Then
            Dim sepy(2) As String
            sepy(0) = ","
            sepy(1) = "$"
            parx = ch.Split(sepy, StringSplitOptions.None)
            t = parx(0)
            If parx.GetUpperBound(0) >= 1 Then v1 = CInt(Val(parx(1)))
            If parx.GetUpperBound(0) >= 2 Then v2 = CInt(Val(parx(2)))
            If parx.GetUpperBound(0) >= 3 Then v3 = CInt(Val(parx(3)))
        End If

        ' The string is lowercased first, so "[TURN]" matches too.
        If ch = "[turn]" Then CheckLookupValue = game.Data.Turn.ToString : Exit Function
        If ch = "[round]" Then CheckLookupValue = game.Data.Round.ToString : Exit Function


        ' Returns the Regime of hex (v1, v2) on map 0.
        If t = "[hexowner" Then
            If v1 >= 0 And v1 <= game.Data.MapObj(0).MapWidth Then
                If v2 >= 0 And v2 <= game.Data.MapObj(0).MapHeight Then
                    i = game.Data.MapObj(0).HexObj(v1, v2).Regime
                    Return i.ToString
                End If
            End If
            ' A coordinate off map 0 exits with the String result still Nothing. CheckReplaceFlags
            ' then sees it as different from the flag, and the flag is spliced out as empty text.
            Exit Function
        End If

        ' v1 and v2 are the lower and upper numbers written in the flag, and v2 + 1 is passed as
        ' the upper argument to Next.
        If t = "[random" Then
            i = DrawMod.RandyNumber.Next(v1, v2 + 1)
            Return i.ToString
        End If
        ' Returning the input unchanged signals to CheckReplaceFlags that the flag was not
        ' resolved.
        CheckLookupValue = s

    End Function


    ''' <summary>
    ''' Each bracketed key is first looked up in column 0 of the string list whose ID is dat3, then
    ''' passed to CheckLookupValue. Matched flags are replaced and the scan restarts from the
    ''' beginning of the text. If the string list ID is unknown, the text is returned untouched.
    ''' </summary>
    Public Function CheckReplaceFlags(ByVal datastring As String, dat3 As Integer, dat As Integer, y2 As Integer) As String
        'this function will replace the flags enclosed in brackets with something else...
        '[turn] will be replaced with turn number
        '[command] will be replaced with stringlist [command]
        Dim i, g, k As Integer
        Dim s, t As Integer
        Dim u, v, w As String
        Dim stl As Integer
        stl = game.HandyFunctionsObj.GetStringListByID(dat3)
        i = 0


        If stl > -1 Then
            g = 1
            Do While g = 1
                g = 0
                ' Only the first "[" and the first "]" in the text are used. If "]" comes before
                ' "[", the loop ends and any remaining flags stay in place.
                s = InStr(datastring, "[")
                If s > 0 Then
                    t = InStr(datastring, "]")
                    If t > s And t > 0 Then
                        ' For "Turn [turn]", s is 6 and t is 11, so u is the 4 characters "turn".
                        u = Mid$(datastring, s + Len("["), t - (s + Len("[")))
                        i = 0
                        For k = 0 To game.Data.StringListObj(stl).Length
                            ' Keys are compared case-insensitively; column 1 holds the replacement
                            ' text, and i = 1 records a match.
                            If game.Data.StringListObj(stl).Data(k, 0).ToLower = u.ToLower Then
                                v = game.Data.StringListObj(stl).Data(k, 1)
                                i = 1
                                Exit For
                            End If
                        Next k
                        ' The key is rebuilt with its brackets because CheckLookupValue expects
                        ' the full flag. Any result that differs from the flag counts as a match.
                        If i = 0 Then
                            v = "[" & u & "]"
                            w = CheckLookupValue(v, 0, 0, 0)
                            If v <> w Then
                                v = w
                                i = 1
                            End If
                        End If

                        ' An unresolved flag leaves g at 0, so the loop stops there and later
                        ' flags are not examined.
                        If i = 1 Then
                            ' The bracketed flag is spliced out and replaced. With turn 3, "Turn
                            ' [turn]" becomes "Turn 3", and g = 1 rescans for the next flag.
                            datastring = Left(datastring, s - 1) & v & Mid$(datastring, t + Len("]"))
                            g = 1
                        End If
                    End If
                End If
            Loop
        End If

        CheckReplaceFlags = datastring
    End Function


    ''' <summary>
    ''' Returns the Type of the historical unit with the given ID, or -1 when no such unit exists.
    ''' </summary>
    Public Function CheckHistoricalUnitType(id As Integer, dat3 As Integer, dat As Integer, y2 As Integer) As Integer
        'gets ID, returns historical unit's type
        Dim i As Integer
        i = game.HandyFunctionsObj.GetHistoricalUnitByID(id)
        If i > -1 Then Return game.Data.HistoricalUnitObj(i).Type
        Return -1
    End Function

    ''' <summary>
    ''' A historical unit has 10 subpart slots, 0 to 9; slots holding -1 are empty and are not
    ''' counted. An unknown ID returns 0.
    ''' </summary>
    Public Function CheckHistoricalUnitSubparts(id As Integer, dat3 As Integer, dat As Integer, y2 As Integer) As Integer
        'gets ID, returns amount of valid subparts
        Dim i, qty, z As Integer
        qty = 0
        i = game.HandyFunctionsObj.GetHistoricalUnitByID(id)
        If i > -1 Then
            For z = 0 To 9
                If game.Data.HistoricalUnitObj(i).Subparts(z) > -1 Then qty = qty + 1
            Next z
        End If
        Return qty
    End Function

    Public Function CheckHistoricalUnitName(id As Integer, dat3 As Integer, dat As Integer, y2 As Integer) As String
        'gets ID, returns historical unit's name
        Dim i As Integer
        i = game.HandyFunctionsObj.GetHistoricalUnitByID(id)
        If i > -1 Then Return game.Data.HistoricalUnitObj(i).Name
        Return "--nohisunitfound--"
    End Function

    ''' <summary>
    ''' Each subpart holds a PreDef number that GetPreDef turns into a unit index. The function
    ''' returns 1 as soon as any subformation of those units has theater 1 while nav is 1, or
    ''' theater 2 while air is 1.
    ''' </summary>
    Public Function CheckHistoricalUnitAirNavy(id As Integer, air As Integer, nav As Integer, y2 As Integer) As Integer
        'gets ID, air (1 or 0) and nav (1 or 0)
        'returns 1 if unit has either of the subparts from the designated groups (actually we support sfgroup=theater)

        Dim x, z, s, y As Integer
        z = game.HandyFunctionsObj.GetHistoricalUnitByID(id)
        If z > -1 Then
            For x = 0 To 9
                ' Only subpart values above 0 are followed here.
                If game.Data.HistoricalUnitObj(z).Subparts(x) > 0 Then
                    y = game.HandyFunctionsObj.GetPreDef(game.Data.HistoricalUnitObj(z).Subparts(x))
                    If y > -1 Then
                        For s = 0 To game.Data.UnitObj(y).SFCount
                            ' The id parameter is reused as the subformation index; its original
                            ' value is no longer needed after the lookup above.
                            id = game.Data.UnitObj(y).SFList(s)
                            If game.Data.SFTypeObj(game.Data.SFObj(id).Type).Theater = 1 And nav = 1 Then Return 1
                            If game.Data.SFTypeObj(game.Data.SFObj(id).Type).Theater = 2 And air = 1 Then Return 1
                        Next s
                    End If
                End If
            Next x
        End If
        Return 0
    End Function

    ''' <summary>
    ''' A unit counts as an officer only when its commander name has at least 2 characters; an
    ''' empty, single-character or Nothing name gives 0.
    ''' </summary>
    Public Function CheckHistoricalUnitOfficer(id As Integer, dat3 As Integer, dat As Integer, y2 As Integer) As Integer
        'gets ID; returns whether this is an officer or not
        Dim i As Integer
        i = game.HandyFunctionsObj.GetHistoricalUnitByID(id)
        If i > -1 Then
            If IsNothing(game.Data.HistoricalUnitObj(i).CommanderName) Then Return 0
            If game.Data.HistoricalUnitObj(i).CommanderName.Length > 1 Then Return 1          'not nothing? 1
        End If
        Return 0
    End Function

    ''' <summary>
    ''' tar 0 returns ProdWeight. tar 1 to 5 returns RegimeSlotsCostQty at index tar - 1, so tar 3
    ''' reads index 2. Any other tar returns -1.
    ''' </summary>
    Public Function CheckItemTypeCost(ByVal nr As Integer, ByVal tar As Integer, ByVal dat As Integer, y2 As Integer) As Integer
        If tar = 0 Then CheckItemTypeCost = game.Data.ItemTypeObj(nr).ProdWeight : Exit Function
        If tar > 0 And tar < 6 Then CheckItemTypeCost = game.Data.ItemTypeObj(nr).RegimeSlotsCostQty(tar - 1) : Exit Function
        CheckItemTypeCost = -1
    End Function

    ''' <summary>
    ''' Reads the location on hex (x, y) of map 0; a hex without a location, or a prop other than 1
    ''' or 2, returns 0.
    ''' </summary>
    Public Function CheckHexLocationProperty(x As Integer, y As Integer, prop As Integer, y2 As Integer) As Integer
        'supports certain location properties of a hex (like isairfield)
        'prop=1 -> isAirfield
        'prop=2 -> IsPort
        Dim i, z As Integer
        Dim c As Coordinate

        CheckHexLocationProperty = 0

        z = game.Data.MapObj(0).HexObj(x, y).Location
        If z < 0 Then CheckHexLocationProperty = 0 : Exit Function

        ' A hex counts as an airfield when either its location type or the location itself is
        ' flagged as an airfield.
        If game.Data.LocTypeObj(game.Data.LocObj(z).Type).IsAirfield = True And prop = 1 Then CheckHexLocationProperty = 1 : Exit Function
        If game.Data.LocObj(z).isAirfield = True And prop = 1 Then CheckHexLocationProperty = 1 : Exit Function

        ' A port location counts only if at least one on-map neighbour, checked in directions 1 to
        ' 6, has a sea landscape. A port location with no sea neighbour returns 0.
        If game.Data.LocTypeObj(game.Data.LocObj(z).Type).IsPort = True And prop = 2 Then
            For i = 1 To 6
                c = game.HandyFunctionsObj.HexNeighbour(x, y, 0, i)
                If c.onmap = True Then
                    z = game.Data.MapObj(0).HexObj(c.x, c.y).LandscapeType
                    If game.Data.LandscapeTypeObj(z).IsSea = True Then
                        CheckHexLocationProperty = 1
                        Exit For
                    End If
                End If
            Next i

            Exit Function
        End If
    End Function

    ''' <summary>
    ''' tar 1 returns FuelForMove; any other tar returns FuelForAttack.
    ''' </summary>
    Public Function CheckSFTypeFuelUse(ByVal nr As Integer, ByVal tar As Integer, ByVal dat As Integer, y2 As Integer) As Integer
        If tar = 1 Then CheckSFTypeFuelUse = game.Data.SFTypeObj(nr).FuelForMove Else CheckSFTypeFuelUse = game.Data.SFTypeObj(nr).FuelForAttack
    End Function

    ''' <summary>
    ''' Returns game slot nr; the remaining arguments are ignored, as in the plain getters that
    ''' follow.
    ''' </summary>
    Public Function CheckGameVar(ByVal nr As Integer, ByVal tar As Integer, ByVal dat As Integer, y2 As Integer) As Integer
        CheckGameVar = game.Data.GameSlot(nr)
    End Function

    Public Function CheckTempVar(ByVal nr As Integer, ByVal tar As Integer, ByVal dat As Integer, y2 As Integer) As Integer
        CheckTempVar = game.Data.TempVar(nr)
    End Function

    Public Function CheckGetTempString(ByVal nr As Integer, ByVal tar As Integer, ByVal dat As Integer, y2 As Integer) As String
        CheckGetTempString = game.Data.RealTempString(nr)
    End Function

    Public Function CheckRegimePeople(ByVal nr As Integer, ByVal tar As Integer, ByVal dat As Integer, y2 As Integer) As Integer
        CheckRegimePeople = game.Data.RegimeObj(nr).people
    End Function

    Public Function CheckPbemPlayer(ByVal nr As Integer, ByVal tar As Integer, ByVal dat As Integer, y2 As Integer) As Integer
        CheckPbemPlayer = game.Data.RegimeObj(nr).PbemPlayer
    End Function

    Public Function CheckSFTypeVar(ByVal nr As Integer, ByVal var As Integer, ByVal dat As Integer, y2 As Integer) As Integer
        CheckSFTypeVar = game.Data.SFTypeObj(nr).SFTypeVar(var)
    End Function

    Public Function CheckSFTypeItem(ByVal nr As Integer, ByVal var As Integer, ByVal dat As Integer, y2 As Integer) As Integer
        CheckSFTypeItem = game.Data.SFTypeObj(nr).ModelItemType
    End Function

    ''' <summary>
    ''' Returns the VP of hex (nr, var) on the selected map, not the event map.
    ''' </summary>
    Public Function Checkhexvp(ByVal nr As Integer, ByVal var As Integer, ByVal dat As Integer, y2 As Integer) As Integer
        Checkhexvp = game.Data.MapObj(game.EditObj.MapSelected).HexObj(nr, var).VP
    End Function

    ''' <summary>
    ''' Reads RegimeOffer of regime from at index too.
    ''' </summary>
    Public Function CheckDipOffer(ByVal from As Integer, ByVal too As Integer, ByVal dat As Integer, y2 As Integer) As Integer
        CheckDipOffer = game.Data.RegimeObj(from).RegimeOffer(too)
    End Function

End Class
