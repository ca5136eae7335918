' Answers AI planning questions for the side whose turn it is: where to place a new location,
' which unit heads or commands each AI group, which regime is strongest, which area route and road
' hex to use, and how fast a group moves. Regime numbers are folded onto their uber regime through
' GetRegime and GetGameDataTurn, so sub-regimes count as the side itself in most unit filters.
' Hex-wide results come from repeated relaxation passes over map-sized arrays, where each pass
' spreads halved values or ring numbers to the six neighbours until nothing changes. The
' class-level ptemp array is shared scratch: GetCloseFriendlyRoadHex reallocates it, while
' MakeTScoreMatrix reuses it without allocating it, so it must already have map dimensions.
' GetLargestArmy and GetLargestEnemy also leave a strength ratio in ATTACKERRATIO for later reads.
Option Explicit On

Imports ICSharpCode.SharpZipLib
Imports ICSharpCode.SharpZipLib.Zip
Imports PdfSharp
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf

Partial Public Class NewAIClass
    ''' <summary>
    ''' Written only by GetLargestArmy and GetLargestEnemy, and only when the current side has the
    ''' highest score; otherwise the previous value is kept. It holds the side's score divided by
    ''' the summed scores of hostile regimes, never below 1.
    ''' </summary>
    Public ATTACKERRATIO As Single

    ''' <summary>
    ''' Picks an own, empty hex for a new location of type loctyp, preferring hexes with the most
    ''' foreign or hostile pressure nearby. Pressure is seeded per hex by ownership, spread outward
    ''' with halving, then every legal candidate is compared. Also fills TempValue(0) with 1 on
    ''' every legal hex and 0 elsewhere, so callers can show all options, not only the chosen one.
    ''' </summary>
    Public Function AutoFindLocationForLocType(ByVal loctyp As Integer) As Coordinate
        Dim p As Coordinate
        Dim x As Integer
        Dim y As Integer
        Dim s As Integer
        Dim bestx As Integer
        Dim besty As Integer
        Dim dist As Single
        Dim bestdist As Single
        Dim changes As Integer
        Dim cycles As Integer
        Dim attempts As Integer
        Dim cx As Integer
        Dim ok As Boolean
        Dim groupnr As Integer
        Dim movetyp As Integer
        Dim locgroup As Integer
        Dim loc As Integer
        Dim minx As Integer
        Dim miny As Integer
        Dim maxx As Integer
        Dim maxy As Integer
        Dim d As Integer

        ' bestx -1 marks "nothing found"; bestdist starts below any tdone value (the lowest is 0),
        ' so the first legal hex always becomes the initial best.
        bestx = -1
        bestdist = -9999

        'Create a fitting matrix
        Dim tdone(,) As Integer 'Hex has been decided (with suboptimal score)
        ' Bounds are inclusive, so the matrix covers 0..MapWidth by 0..MapHeight, matching the
        ' loops below.
        ReDim tdone(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        game.HandyFunctionsObj.RedimTempValue(0)

        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                ' Seed values: hostile hexes 1000, regimes neither hostile nor allied 300,
                ' allied-but-other 100, own 0. Land without a regime keeps the ReDim default of 0.
                If game.Data.MapObj(0).HexObj(x, y).Regime > -1 Then
                    If game.HandyFunctionsObj.IsHostileNotSelf(game.Data.Turn, game.Data.MapObj(0).HexObj(x, y).Regime) Then
                        tdone(x, y) = 1000
                    ElseIf game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.Turn, game.Data.MapObj(0).HexObj(x, y).Regime, False) Then
                        If game.Data.Turn = game.Data.MapObj(0).HexObj(x, y).Regime Then
                            tdone(x, y) = 0
                        Else
                            tdone(x, y) = 100
                        End If
                    Else
                        tdone(x, y) = 300
                    End If
                Else
                    'no regime
                    If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(x, y).LandscapeType).IsSea Then
                        ' Sea without an owner counts like an allied hex, giving coastal own hexes
                        ' some pressure.
                        tdone(x, y) = 100
                    End If
                End If
            Next y
        Next x

        changes = 1
        cycles = 0
        ' Relaxation: each hex lifts its neighbours to half its own value until no hex changes or
        ' 999 passes are made. Values only rise and are capped by the largest seed, so it settles.
        ' Example from one hostile hex: 1000, then 500, 250, 125, 62, 31, 15, 7, 3, 1 along
        ' successive rings, so the value drops with hex distance and each hex keeps the strongest
        ' source.
        Do While changes = 1 And cycles < 999
            cycles = cycles + 1
            changes = 0
            For x = 0 To game.Data.MapObj(0).MapWidth
                For y = 0 To game.Data.MapObj(0).MapHeight
                    For d = 1 To 6
                        p = game.HandyFunctionsObj.HexNeighbour(x, y, 0, d)
                        If p.onmap Then
                            ' Int floors, so odd values lose the half: 125 gives 62, and 1 gives
                            ' 0, which ends the spread.
                            If tdone(p.x, p.y) < Int(tdone(x, y) / 2) Then
                                'dit hexmap is na sertieze berekening beter bereikbaar 
                                tdone(p.x, p.y) = Int(tdone(x, y) / 2)
                                changes = 1
                            End If
                        End If
                    Next d
                Next y
            Next x
        Loop

        'print matrix
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                ' changes is reused here as a per-hex flag meaning "this hex passed every test";
                ' it drives the TempValue(0) marking below.
                changes = 0
                If game.Data.MapObj(0).HexObj(x, y).Regime = game.Data.Turn Then
                    'Its my hex
                    If game.Data.MapObj(0).HexObj(x, y).Location = -1 Then
                        'No unit in hex
                        movetyp = game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(x, y).LandscapeType).BuildGround
                        ' The terrain must be allowed by the location type's BuildgroundType
                        ' table, indexed by the landscape's BuildGround value. Port types also
                        ' need a hex next to sea; non-port types pass this part regardless of sea.
                        ' Or (not OrElse) means IsHexNextToSea is called in both cases.
                        If game.Data.LocTypeObj(loctyp).BuildgroundType(movetyp) AndAlso (game.HandyFunctionsObj.IsHexNextToSea(x, y, 0) Or (Not game.Data.LocTypeObj(loctyp).IsPort)) Then
                            'This terraintype is allowed
                            ok = True

                            ' Full-map scan for every candidate, so the cost grows with the square
                            ' of the map size. The loop does not stop at the first failure; ok
                            ' just stays False.
                            For minx = 0 To game.Data.MapObj(0).MapWidth
                                For miny = 0 To game.Data.MapObj(0).MapHeight
                                    loc = game.Data.MapObj(0).HexObj(minx, miny).Location
                                    If loc > -1 Then
                                        'There is a location here
                                        locgroup = game.Data.LocTypeObj(game.Data.LocObj(loc).Type).LocTypeGroup
                                        d = game.HandyFunctionsObj.Distance(x, y, 0, minx, miny, 0, 9999)
                                        ' MinDistance is per location type group; -1 means no
                                        ' limit for that group. Example: MinDistance 3 against an
                                        ' existing location 2 hexes away rejects the hex, while
                                        ' exactly 3 hexes away passes.
                                        If game.Data.LocTypeObj(loctyp).MinDistance(locgroup) > -1 Then
                                            If game.Data.LocTypeObj(loctyp).MinDistance(locgroup) > d Then
                                                'This location is to close
                                                ok = False
                                            End If
                                        End If
                                    End If
                                Next miny
                            Next minx

                            ' When the type has a slot, the hex's area code in that slot must
                            ' equal SlotValue exactly; SlotType -1 skips this test.
                            If game.Data.LocTypeObj(loctyp).SlotType > -1 AndAlso game.Data.MapObj(0).HexObj(x, y).AreaCode(game.Data.LocTypeObj(loctyp).SlotType) <> game.Data.LocTypeObj(loctyp).SlotValue Then
                                ok = False
                            End If

                            If ok Then
                                'The place meets the criterium to build a location on
                                changes = 1
                                ' Strict comparison, so among equal scores the first hex in
                                ' x-then-y scan order is kept.
                                If tdone(x, y) > bestdist Then
                                    bestdist = tdone(x, y)
                                    bestx = x
                                    besty = y
                                End If
                            End If
                        End If
                    End If
                End If
                ' Every hex is written, so TempValue(0) holds no leftovers from earlier calls.
                If changes = 1 Then
                    game.EditObj.TempValue(0).Value(x, y) = 1
                Else
                    game.EditObj.TempValue(0).Value(x, y) = 0
                End If
            Next y
        Next x

        p.x = bestx
        p.y = besty
        p.map = 0
        p.onmap = True
        ' With no legal hex both x and y are -1 and onmap is False, which is what callers must
        ' test before using the coordinate.
        If bestx = -1 Then
            p.onmap = False
            p.y = -1
        End If
        AutoFindLocationForLocType = p
    End Function

    ''' <summary>
    ''' Attaches each AI group's on-map, own-side, non-HQ units to the group's headquarters. When
    ''' GetGroupHQ yields a true HQ, a unit only moves if its HQ power score would not drop and
    ''' stays positive, or if it has no HQ. When the group head is not a true HQ, units move to
    ''' GetRealGroupHQ's answer without any score check. Logging is always on because tlog is fixed
    ''' to True.
    ''' </summary>
    Public Sub InitUnitHQs()
        Dim u As Integer
        Dim hq As Integer
        Dim du As Integer
        Dim gr As Integer
        Dim oldsc As Integer
        Dim newsc As Integer
        Dim tlog As Boolean
        Dim realhq As Integer

        tlog = True

        If tlog Then AddLog("----------------------")
        If tlog Then AddLog("----------------------")
        If tlog Then AddLog("INITUNITHQ")

        For gr = 0 To GroupCounter
            hq = GetGroupHQ(gr)
            realhq = GetRealGroupHQ(gr)
            ' GetGroupHQ may fall back to an ordinary unit; such a result is discarded here so the
            ' group is handled by the GetRealGroupHQ branch below.
            If hq > -1 Then
                If game.Data.UnitObj(hq).IsHQ = False Then
                    hq = -1
                End If
            End If
            If hq > -1 Then
                If game.Data.UnitObj(hq).IsHQ Then
                    For u = 0 To game.Data.UnitCounter
                        ' PreDef -1 excludes predefined units, and GetRegime folds sub-regimes so
                        ' their units are treated as the side's own.
                        If game.Data.UnitObj(u).PreDef = -1 And GetRegime(game.Data.UnitObj(u).Regime) = GetGameDataTurn() Then
                            If game.Data.UnitObj(u).X > -1 And Not game.Data.UnitObj(u).IsHQ And game.Data.UnitObj(u).AIGroup = gr Then
                                If game.Data.UnitObj(u).HQ <> hq Or game.Data.UnitObj(u).HQ = -1 Then
                                    oldsc = game.HandyFunctionsObj.Gethqpow(u, False)
                                    newsc = game.HandyFunctionsObj.Gethqpowifhqis(u, hq, False)
                                    ' And binds tighter than Or, so this reads (newsc >= oldsc And
                                    ' newsc > 0) Or HQ = -1. Example: old 40 and new 40 reassigns;
                                    ' old 0 and new 0 reassigns only a unit that has no HQ.
                                    If newsc >= oldsc And newsc > 0 Or game.Data.UnitObj(u).HQ = -1 Then
                                        game.ProcessingObj.SetUnitHq(u, hq, False)
                                        If tlog Then AddLog("Set unit " + game.Data.UnitObj(u).Name + " to HQ " + game.Data.UnitObj(hq).Name)
                                    End If
                                End If
                            End If
                        End If
                    Next u
                End If
            Else
                For u = 0 To game.Data.UnitCounter
                    If game.Data.UnitObj(u).PreDef = -1 And GetRegime(game.Data.UnitObj(u).Regime) = GetGameDataTurn() Then
                        If game.Data.UnitObj(u).X > -1 And Not game.Data.UnitObj(u).IsHQ And game.Data.UnitObj(u).AIGroup = gr Then
                            ' Here any mismatch reassigns the unit; unlike the branch above, no
                            ' power comparison is made.
                            If game.Data.UnitObj(u).HQ <> realhq Or game.Data.UnitObj(u).HQ = -1 Then
                                If realhq <> -1 Then
                                    game.ProcessingObj.SetUnitHq(u, realhq, False)
                                    If tlog Then AddLog("Set unit " + game.Data.UnitObj(u).Name + " to HQ " + game.Data.UnitObj(realhq).Name)
                                End If
                            End If
                        End If
                    End If
                Next
            End If
        Next gr

    End Sub


    ''' <summary>
    ''' Sums power points of whole AI groups linked to hq: a group counts once any of its units
    ''' reports hq as its direct HQ, and then all of that group's units are added, including those
    ''' under other HQs. tl1 records groups already counted so none is added twice.
    ''' </summary>
    Public Function GetPowerPointsUnderCommand(ByVal hq As Integer) As Integer
        Dim tl1() As Boolean
        Dim ugr As Integer
        Dim u As Integer
        Dim uu As Integer

        GetPowerPointsUnderCommand = 0

        ReDim tl1(GroupCounter)
        For u = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(u).HQ = hq Then
                ugr = game.Data.UnitObj(u).AIGroup
                ' Units without a group or with a group number beyond GroupCounter are skipped,
                ' which also keeps tl1 within bounds.
                If ugr > -1 AndAlso ugr <= GroupCounter Then
                    If tl1(ugr) = False Then
                        tl1(ugr) = True
                        For uu = 0 To game.Data.UnitCounter
                            ' This filter compares the raw regime with game.Data.Turn, not the
                            ' folded side, so units of related sub-regimes are not added.
                            If game.Data.UnitObj(uu).Regime = game.Data.Turn And (game.Data.UnitObj(uu).AIGroup = ugr) Then
                                GetPowerPointsUnderCommand = GetPowerPointsUnderCommand + game.HandyFunctionsObj.GetPowerPtsAbsolute(uu, False, True)
                            End If
                        Next uu
                    End If
                End If
            End If
        Next u

    End Function

    ''' <summary>
    ''' Linear search of GroupHis; returns the first group whose historical number equals his, or -1
    ''' when none does.
    ''' </summary>
    Public Function GetGroup(ByVal his As Integer) As Integer
        Dim i As Integer

        'retruns group withg historical nr his

        For i = 0 To GroupCounter
            If GroupHis(i) = his Then
                GetGroup = i
                Exit Function
            End If
        Next i
        GetGroup = -1

    End Function

    ''' <summary>
    ''' Returns the group head when it is a true HQ, otherwise that unit's own HQ. Only one level is
    ''' climbed, and the climbed-to unit is returned without checking IsHQ. Returns -1 when the
    ''' group has no head or the head has no HQ.
    ''' </summary>
    Public Function GetRealGroupHQ(ByVal grp As Integer) As Integer
        Dim res As Integer

        res = GetGroupHQ(grp)
        If res > -1 Then
            If game.Data.UnitObj(res).IsHQ Then
                'real hq, we already have this hq
                GetRealGroupHQ = res
            Else
                'hq is not a real hq, return the his true hq (which will never be -1, since all units are in a hq chain)
                If game.Data.UnitObj(res).IsHQ = False And game.Data.UnitObj(res).HQ > -1 Then
                    res = game.Data.UnitObj(res).HQ
                Else
                    res = -1
                End If
                GetRealGroupHQ = res
            End If
        Else
            'no hq, always return -1
            GetRealGroupHQ = -1
        End If

    End Function

    ''' <summary>
    ''' Resolves a group's head unit in priority order: the unit for the group's historical number;
    ''' else the first on-map own-side HQ in the group; else the first such unit whose historical
    ''' entry has a TempAttack or TempDefend value above -1; else the first such unit at all.
    ''' Earlier unit indexes win within each step. Returns -1 when nothing matches.
    ''' </summary>
    Public Function GetGroupHQ(ByVal grp As Integer) As Integer
        Dim res As Integer
        Dim u As Integer

        'cycle through units in hierachy according to Boolean importance
        'is formation

        res = -1

        ' Guards the GroupHis(-1) lookup below.
        If grp = -1 Then
            GetGroupHQ = -1
            Exit Function
        End If

        ' Historical number 0 or below skips the direct lookup. A unit found here is returned
        ' without the map, regime or IsHQ checks the later steps apply.
        If GroupHis(grp) > 0 Then
            res = game.HandyFunctionsObj.GetUnitByHistorical(GroupHis(grp))
        End If

        ' Each fallback returns directly on a match, so res stays -1 through them; the final
        ' assignment only returns the first step's unit or -1.
        If res = -1 Then
            For u = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(u).PreDef = -1 AndAlso game.Data.UnitObj(u).X > -1 Then
                    If GetRegime(game.Data.UnitObj(u).Regime) = GetGameDataTurn() Then
                        If game.Data.UnitObj(u).IsHQ Then
                            If game.Data.UnitObj(u).AIGroup = grp Then
                                GetGroupHQ = u
                                Exit Function
                            End If
                        End If
                    End If
                End If
            Next u
        End If

        If res = -1 Then
            For u = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(u).PreDef = -1 AndAlso game.Data.UnitObj(u).X > -1 Then
                    If GetRegime(game.Data.UnitObj(u).Regime) = GetGameDataTurn() Then
                        If (game.Data.UnitObj(u).Historical > -1) AndAlso (((game.Data.HistoricalUnitObj(game.Data.UnitObj(u).Historical).TempAttack > -1) Or (game.Data.HistoricalUnitObj(game.Data.UnitObj(u).Historical).TempDefend > -1))) Then
                            If game.Data.UnitObj(u).AIGroup = grp Then
                                GetGroupHQ = u
                                Exit Function
                            End If
                        End If
                    End If
                End If
            Next u
        End If


        If res = -1 Then
            For u = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(u).PreDef = -1 AndAlso game.Data.UnitObj(u).X > -1 Then
                    If GetRegime(game.Data.UnitObj(u).Regime) = GetGameDataTurn() Then
                        If game.Data.UnitObj(u).AIGroup = grp Then
                            GetGroupHQ = u
                            Exit Function
                        End If
                    End If
                End If
            Next u
        End If

        GetGroupHQ = res

    End Function

    ''' <summary>
    ''' Counts the group's on-map, non-predefined units of the current side, HQs included. Returns 0
    ''' for group -1.
    ''' </summary>
    Public Function GetGroupUnits(ByVal grp As Integer) As Integer
        Dim res As Integer
        Dim u As Integer

        'cycle through units in hierachy according to Boolean importance
        'is formation

        res = 0

        If grp = -1 Then
            GetGroupUnits = 0
            Exit Function
        End If

        For u = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(u).PreDef = -1 AndAlso game.Data.UnitObj(u).X > -1 Then
                If GetRegime(game.Data.UnitObj(u).Regime) = GetGameDataTurn() Then
                    If game.Data.UnitObj(u).AIGroup = grp Then
                        res = res + 1
                    End If
                End If
            End If
        Next u

        GetGroupUnits = res

    End Function

    ''' <summary>
    ''' Scores each side and returns the strongest regime number. A unit adds CInt(pp x mor/50 x
    ''' 0.25) plus CInt(pp x xp/50 x 0.75); example: power 100, morale 50, experience 50 gives 25 +
    ''' 75 = 100. Sub-regime units are added under their uber regime's index.
    ''' </summary>
    Public Function GetLargestArmy() As Integer
        Dim u As Integer
        Dim regsc(game.Data.RegimeCounter) As Integer
        Dim sc As Integer
        Dim largestsc As Integer
        Dim largestreg As Integer
        Dim allied As Integer
        Dim r As Random
        Dim rnd As Single

        ' The seed depends only on map size, side and name length, so every call in the same turn
        ' draws the same factor. r.Next(0, 1000) gives 0..999, so rnd lies from 0.8 up to 1.1996.
        r = New Random(game.Data.MapWidth * game.Data.MapHeight * GetGameDataTurn() * Len(game.Data.Name))
        rnd = 0.8 + (r.Next(0, 1000) / 2500)

        For u = 0 To game.Data.UnitCounter
            If GetRegime(game.Data.UnitObj(u).Regime) > -1 And game.Data.UnitObj(u).PreDef = -1 And game.Data.UnitObj(u).X > -1 Then

                regsc(GetRegime(game.Data.UnitObj(u).Regime)) = regsc(GetRegime(game.Data.UnitObj(u).Regime)) + CInt(game.HandyFunctionsObj.GetPowerPtsAbsolute(u, False, True) * (game.HandyFunctionsObj.GetAverageMor(u) / 50) * 0.25)
                regsc(GetRegime(game.Data.UnitObj(u).Regime)) = regsc(GetRegime(game.Data.UnitObj(u).Regime)) + CInt(game.HandyFunctionsObj.GetPowerPtsAbsolute(u, False, True) * (game.HandyFunctionsObj.GetAverageXp(u) / 50) * 0.75)

            End If
        Next u

        allied = 0
        ' Starting at -1 means regime 0 wins when all scores are 0; strict comparison keeps the
        ' lowest index among ties.
        largestsc = -1
        For u = 0 To game.Data.RegimeCounter
            If GetRegime(u) = GetGameDataTurn() Then
                ' Only the current side's own score is scaled by rnd, adding uncertainty to how
                ' strong it judges itself.
                regsc(u) = CInt(regsc(u) * rnd)
            End If

            If regsc(u) > largestsc Then
                largestsc = regsc(u)
                largestreg = u
            End If

            ' allied collects the summed scores of hostile regimes, despite its name.
            If GetRegime(u) <> GetGameDataTurn() Then
                If game.HandyFunctionsObj.IsHostileNotSelf(game.Data.Turn, u) Then
                    allied = allied + regsc(u)
                End If
            End If
        Next u

        ' Integer / Integer yields a fractional result in VB. Example: own 1000 against hostile
        ' scores 600 and 700 gives 1000/1300, about 0.77, raised to 1; own 1500 against 1000 gives
        ' 1.5.
        If GetRegime(largestreg) = GetGameDataTurn() Then
            ATTACKERRATIO = regsc(GetGameDataTurn()) / allied

            If ATTACKERRATIO < 1 Then ATTACKERRATIO = 1
        End If

        GetLargestArmy = largestreg

    End Function

    ''' <summary>
    ''' Same scoring and ratio rules as GetLargestArmy, but only units of regimes hostile to the
    ''' current turn add score. Regimes with no such units score 0, so when no hostile unit is on
    ''' the map the result is regime 0.
    ''' </summary>
    Public Function GetLargestEnemy() As Integer
        Dim u As Integer
        Dim regsc(game.Data.RegimeCounter) As Integer
        Dim sc As Integer
        Dim largestsc As Integer
        Dim largestreg As Integer
        Dim allied As Integer
        Dim r As Random
        Dim rnd As Single

        r = New Random(game.Data.MapWidth * game.Data.MapHeight * GetGameDataTurn() * Len(game.Data.Name))
        rnd = 0.8 + (r.Next(0, 1000) / 2500)

        For u = 0 To game.Data.UnitCounter
            If GetRegime(game.Data.UnitObj(u).Regime) > -1 And game.Data.UnitObj(u).PreDef = -1 And game.Data.UnitObj(u).X > -1 Then
                If game.HandyFunctionsObj.IsHostileNotSelf(game.Data.Turn, game.Data.UnitObj(u).Regime) Then

                    regsc(GetRegime(game.Data.UnitObj(u).Regime)) = regsc(GetRegime(game.Data.UnitObj(u).Regime)) + CInt(game.HandyFunctionsObj.GetPowerPtsAbsolute(u, False, True) * (game.HandyFunctionsObj.GetAverageMor(u) / 50) * 0.25)
                    regsc(GetRegime(game.Data.UnitObj(u).Regime)) = regsc(GetRegime(game.Data.UnitObj(u).Regime)) + CInt(game.HandyFunctionsObj.GetPowerPtsAbsolute(u, False, True) * (game.HandyFunctionsObj.GetAverageXp(u) / 50) * 0.75)
                End If
            End If
        Next u

        allied = 0
        largestsc = -1
        For u = 0 To game.Data.RegimeCounter
            If GetRegime(u) = GetGameDataTurn() Then
                regsc(u) = CInt(regsc(u) * rnd)
            End If

            If regsc(u) > largestsc Then
                largestsc = regsc(u)
                largestreg = u
            End If

            If GetRegime(u) <> GetGameDataTurn() Then
                If game.HandyFunctionsObj.IsHostileNotSelf(game.Data.Turn, u) Then
                    allied = allied + regsc(u)
                End If
            End If
        Next u

        If GetRegime(largestreg) = GetGameDataTurn() Then
            ATTACKERRATIO = regsc(GetGameDataTurn()) / allied

            If ATTACKERRATIO < 1 Then ATTACKERRATIO = 1
        End If

        GetLargestEnemy = largestreg

    End Function

    ''' <summary>
    ''' Returns every unit, of any regime, with a temporary group to its stored group and clears
    ''' TempGroup to -1. The log line is written before the swap, so it names the temporary group
    ''' first.
    ''' </summary>
    Public Sub SetBackTempGroups(ByVal tlog As Boolean)
        Dim u As Integer

        If tlog Then AddLog("SET BACK TEMP GROUPS")
        If tlog Then AddLog("")

        For u = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(u).TempGroup > -1 Then
                If tlog Then AddLog(game.Data.UnitObj(u).Name + " from tempgroup " + GroupName(game.Data.UnitObj(u).AIGroup) + " back to group: " + GroupName(game.Data.UnitObj(u).TempGroup))
                game.Data.UnitObj(u).AIGroup = game.Data.UnitObj(u).TempGroup
                game.Data.UnitObj(u).TempGroup = -1
            End If
        Next u

    End Sub

    ''' <summary>
    ''' Returns True for every unit number; the argument is not read.
    ''' </summary>
    Public Function CanBeStrategiclyTransferred(ByVal unr As Integer) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Lists HQs of regime regnr (raw number, not folded) that are in supply and have air capacity,
    ''' weighted by AirCap. After sorting it returns the Id at the last index, or -1 when the list
    ''' is empty.
    ''' </summary>
    Public Function GetBestCapHQ(ByVal regnr As Integer) As Integer
        Dim u As Integer
        Dim sl As SimpleList

        sl = New SimpleList

        For u = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(u).Regime = regnr Then
                If game.Data.UnitObj(u).SupplyIn > 0 Then
                    'it is in supply
                    If game.Data.UnitObj(u).AirCap > 0 Then
                        'it has an aircapacity
                        If game.Data.UnitObj(u).IsHQ Then
                            'it is an hq
                            sl.Add(u, game.Data.UnitObj(u).AirCap, 0, 0, 0, 0, 0, True, False)
                        End If
                    End If
                End If
            End If
        Next u

        sl.Sort()

        If sl.Counter >= 0 Then
            GetBestCapHQ = sl.Id(sl.Counter)
        Else
            GetBestCapHQ = -1
        End If

    End Function

    ''' <summary>
    ''' Finds a route between areas, costing a step 1 into allied or own areas, 2 into hostile areas
    ''' and 100 into others, judged by the regime at each area's center hex. Distances grow outward
    ''' from too, and cameFrom records each area's neighbour one step closer to too. Area numbers
    ''' run 1..AreaCount; 0 in distance means unreached and 0 in cameFrom means no predecessor.
    ''' </summary>
    Public Function GetAreaToAreaPath(ByVal from As Integer, ByVal too As Integer) As SimpleList
        Dim distance() As Integer
        Dim changes As Integer
        Dim cycles As Integer
        Dim i As Integer
        Dim j As Integer
        Dim howdanger As Integer
        Dim cameFrom() As Integer
        Dim walk As Integer
        Dim sl As SimpleList

        ReDim distance(AreaCount)
        ReDim cameFrom(AreaCount)
        cycles = 0
        ' Distances start at 1 for the target. Any update needs a value of at least 2, so too is
        ' never relabelled and cameFrom(too) stays 0, ending the walk back.
        distance(too) = 1
        changes = 1
        'get distance
        Do While changes >= 0
            cycles = cycles + 1
            changes = changes - 1
            For i = 1 To AreaCount
                ' Only areas whose distance equals the current pass are expanded, so cycles acts
                ' as the cost level being processed.
                If distance(i) = cycles Then
                    For j = 1 To AreaCount
                        If AreaNarrowBorder(i, j) > 0 Then
                            If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.MapObj(0).HexObj(AreaCenter(j).x, AreaCenter(j).y).Regime, game.Data.Turn, False) Then
                                howdanger = 0
                            ElseIf game.HandyFunctionsObj.IsHostileNotSelf(game.Data.MapObj(0).HexObj(AreaCenter(j).x, AreaCenter(j).y).Regime, game.Data.Turn) Then
                                howdanger = 1
                            Else
                                howdanger = 99
                            End If
                            ' An area is set when unreached or when this route is cheaper.
                            ' Example: from too (1), a neutral neighbour gets 1 + 1 + 99 = 101 and
                            ' a hostile one 3.
                            If distance(j) = 0 Or distance(j) > (cycles + 1 + howdanger) Then
                                distance(j) = cycles + 1 + howdanger
                                cameFrom(j) = i
                                ' changes counts remaining passes; raising it to the step's cost
                                ' keeps the loop running until the pass equal to the new, larger
                                ' distance is reached, e.g. about 100 more passes after a neutral
                                ' step.
                                changes = Math.Max(changes, howdanger + 1)
                            End If
                        End If
                    Next j
                End If
            Next i
        Loop

        sl = New SimpleList
        ' An unreached from (distance 0) returns an empty list; from equal to too also yields an
        ' empty list because cameFrom(too) is 0.
        If distance(from) > 0 Then
            cycles = 0
            changes = 1
            Do While changes = 1
                cycles = cycles + 1

                changes = 0
                If cameFrom(from) > 0 Then
                    ' The first lookup only moves on without adding. Example: route A to B to C to
                    ' too, with from = A, yields the list C, too.
                    If cycles > 1 Then
                        sl.Add(cameFrom(from), 1, 0, 0, 0, 0, 0, True, False)
                    End If
                    changes = 1
                    from = cameFrom(from)
                End If
                If from = 0 Then
                    changes = 0
                End If
            Loop
        End If

        GetAreaToAreaPath = sl

    End Function

    ''' <summary>
    ''' -1 gives "-1", numbers above AreaCount give "OLD", otherwise the center hex's name. Str adds
    ''' a leading space to positive numbers, so area 5 centred at (12,7) reads " 5) name( 12, 7)".
    ''' </summary>
    Public Function GetAreaName(ByVal nr As Integer, Optional ByVal withnumber As Boolean = True) As String
        If nr = -1 Then
            Return "-1"
        ElseIf nr > AreaCount Then
            Return "OLD"
        ElseIf withnumber Then
            Return Str(nr) + ") " + game.HandyFunctionsObj.GetHexName(AreaCenter(nr).x, AreaCenter(nr).y, 0, False) + "(" + Str(AreaCenter(nr).x) + "," + Str(AreaCenter(nr).y) + ")"
        Else
            Return game.HandyFunctionsObj.GetHexName(AreaCenter(nr).x, AreaCenter(nr).y, 0, False)
        End If
    End Function

    ''' <summary>
    ''' Searches outward from (x, y) for the best hex that is in supply and has a RoadType entry of
    ''' 0. Without unitslot, nearer hexes score higher (50 minus the ring step). With unitslot,
    ''' search is limited to hexes within the unit's lowest AP on its move matrix, and hexes on the
    ''' unit's planned path score higher the closer they lie to the marker.
    ''' </summary>
    Public Function GetCloseFriendlyRoadHex(ByVal x As Integer, ByVal y As Integer, ByVal maxdistance As Integer, Optional ByVal unitslot As Integer = -1) As Coordinate
        Dim ds As Integer
        Dim i As Integer
        Dim ii As Integer
        Dim p As Coordinate
        Dim alreadydone As Boolean
        Dim mincost As Integer
        Dim abc As Integer
        Dim sl As SimpleList
        Dim rd As Integer
        Dim oldsupply As Integer
        Dim changes As Integer
        Dim cycles As Integer
        Dim usetimer As Integer
        Dim comeFrom As sCoordinate
        Dim un As Integer
        Dim dr As Integer

        ' ReDim clears both arrays. ptemp holds ring numbers (0 unvisited, 1 the start); ptemp2
        ' holds path scores for the unitslot case.
        ReDim ptemp(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim ptemp2(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        're-use ptemp to sign all hexes that have already been evaluated


        sl = New SimpleList
        ptemp(x, y) = 1

        ds = 0

        cycles = 0
        changes = 1

        If unitslot > -1 Then
            ' A unit slot without an on-map marker returns that coordinate at once, so callers get
            ' onmap False.
            p = MarkerHasCoord(unitslot)
            If Not p.onmap Then
                Return p
            Else
                un = MoveMatrixUnit(unitslot)
                usetimer = 1000
                ' Walks back from the marker to the unit via MoveMatrixCameFrom, giving 999 to the
                ' marker hex, 998 to the next, and so on; the unit's own hex and hexes off the
                ' path keep 0.
                Do Until p.x = game.Data.UnitObj(un).X And p.y = game.Data.UnitObj(un).Y
                    usetimer = usetimer - 1
                    ptemp2(p.x, p.y) = usetimer
                    comeFrom = MoveMatrixCameFrom(unitslot, p.x, p.y)
                    p.x = comeFrom.x
                    p.y = comeFrom.y
                    p.onmap = comeFrom.onmap
                    If p.onmap = False Then
                        Exit Do
                    End If
                Loop
            End If
        End If

        ' ii is a road direction here; the start hex gains one list entry per matching direction,
        ' all with the same score.
        For ii = 0 To 5
            If SupplyMatrixReal(x, y) < 9999 Then
                If game.Data.MapObj(0).HexObj(x, y).RoadType(ii) = 0 Then
                    ds = ds + 1
                    If unitslot = -1 Then
                        sl.Add(ds, 50, x, y, 0, 0, 0, True, False)
                    Else
                        sl.Add(ds, ptemp2(x, y), x, y, 0, 0, 0, True, False)
                    End If
                End If
            End If
        Next ii

        ' The loop runs while cycles is at most maxdistance before increment, so hexes up to
        ' maxdistance + 1 steps are reached. Example: maxdistance 2 marks rings at 1, 2 and 3
        ' steps, scored 49, 48 and 47 without a unit slot.
        Do While changes = 1 And cycles <= maxdistance
            cycles = cycles + 1
            changes = 0
            For i = 0 To game.Data.MapObj(0).MapWidth
                For ii = 0 To game.Data.MapObj(0).MapHeight
                    If ptemp(i, ii) = cycles Then
                        'elk neighbouring hex (whichever landscape) that is not marked, mark it with cycles+1
                        For dr = 1 To 6
                            p = game.HandyFunctionsObj.HexNeighbour(i, ii, 0, dr)
                            If p.onmap And ptemp(p.x, p.y) = 0 Then
                                abc = 0
                                If unitslot = -1 Then
                                    abc = 1
                                ElseIf MoveMatrix(unitslot, p.x, p.y) <= game.HandyFunctionsObj.GetLowestAp(MoveMatrixUnit(unitslot), False) Then
                                    abc = 1
                                End If
                                If abc = 1 Then
                                    ptemp(p.x, p.y) = cycles + 1
                                    changes = 1
                                    If SupplyMatrixReal(p.x, p.y) < 9999 Then
                                        For rd = 0 To 5
                                            If game.Data.MapObj(0).HexObj(p.x, p.y).RoadType(rd) = 0 Then
                                                ds = ds + 1
                                                If unitslot = -1 Then
                                                    sl.Add(ds, 50 - cycles, p.x, p.y, 0, 0, 0, True, False)
                                                Else
                                                    sl.Add(ds, ptemp2(p.x, p.y), p.x, p.y, 0, 0, 0, True, False)
                                                End If
                                            End If
                                        Next rd
                                    End If
                                End If
                            End If
                        Next dr
                    End If
                Next ii
            Next i
        Loop

        ' When nothing qualifies, only onmap is cleared; x and y keep whatever the last neighbour
        ' lookup left.
        If sl.Counter = -1 Then
            p.onmap = False
            Return p
        Else
            ' The entry at the last index after sorting is returned; Data1 and Data2 hold its x
            ' and y.
            sl.Sort()

            p.x = sl.Data1(sl.Counter)
            p.y = sl.Data2(sl.Counter)
            p.onmap = True

            Return p
        End If
    End Function

    ''' <summary>
    ''' The current side: the turn regime's uber regime when it has one, else the turn regime.
    ''' </summary>
    Public Function GetGameDataTurn() As Integer
        If game.Data.RegimeObj(game.Data.Turn).UberRegime > -1 Then
            Return game.Data.RegimeObj(game.Data.Turn).UberRegime
        Else
            Return game.Data.Turn
        End If
    End Function

    ''' <summary>
    ''' Folds any regime onto its uber regime; -1 passes through so unowned hexes and units can be
    ''' passed safely.
    ''' </summary>
    Public Function GetRegime(ByVal nr As Integer) As Integer
        If nr = -1 Then
            GetRegime = -1
        ElseIf game.Data.RegimeObj(nr).UberRegime > -1 Then
            GetRegime = game.Data.RegimeObj(nr).UberRegime
        Else
            GetRegime = nr
        End If
    End Function

    ''' <summary>
    ''' Builds two hex score maps from GetTScore2, one with its third argument True (counter) and
    ''' one False, then spreads each with the halving rule below. Both spreads start with every hex
    ''' as a source, because ptemp is 0 everywhere and the first pass processes ring 0.
    ''' </summary>
    Public Sub MakeTScoreMatrix()
        Dim u As Integer
        Dim x As Integer
        Dim xx As Integer
        Dim y As Integer
        Dim yy As Integer
        Dim cx As Integer
        Dim cy As Integer
        Dim p As Coordinate
        Dim i As Integer
        Dim cycles As Integer
        Dim changes As Integer
        Dim v As Integer


        ReDim TscoreMatrix(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim TscoreCounterMatrix(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)

        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                TscoreMatrix(x, y) = GetTScore2(x, y, False, False)
                TscoreCounterMatrix(x, y) = GetTScore2(x, y, True, False)
                ' ptemp is cleared but not allocated here, so it must already have map dimensions.
                ptemp(x, y) = 0
            Next y
        Next x

        changes = 1
        ' Starting at -1 makes the first pass process hexes marked 0, which is every hex; later
        ' passes only revisit hexes raised in the pass before.
        cycles = -1
        Do While changes = 1
            changes = 0
            cycles = cycles + 1
            For x = 0 To game.Data.MapObj(0).MapWidth
                For y = 0 To game.Data.MapObj(0).MapHeight
                    If ptemp(x, y) = cycles Then
                        ' A hex passes half its score to neighbours that have less, but only while
                        ' that half exceeds 10. Example: 100 gives 50, then 25, then
                        ' 12, and 12 would pass 6, so spreading stops. Raised hexes are marked for
                        ' the next cycle. Scores only rise, so the loop ends.
                        v = CInt(TscoreCounterMatrix(x, y) * 0.5)
                        If v > 10 Then
                            For i = 1 To 6
                                p = game.HandyFunctionsObj.HexNeighbour(x, y, 0, i)
                                If p.onmap Then
                                    If v > TscoreCounterMatrix(p.x, p.y) Then
                                        TscoreCounterMatrix(p.x, p.y) = v
                                        ptemp(p.x, p.y) = cycles + 1
                                        changes = 1
                                    End If
                                End If
                            Next i
                        End If
                    End If
                Next y
            Next x
        Loop

        ' Reset so the second spread again treats every hex as a source.
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                ptemp(x, y) = 0
            Next y
        Next x

        ' Same halving spread as above, applied to TscoreMatrix.
        changes = 1
        cycles = -1
        Do While changes = 1
            changes = 0
            cycles = cycles + 1
            For x = 0 To game.Data.MapObj(0).MapWidth
                For y = 0 To game.Data.MapObj(0).MapHeight
                    If ptemp(x, y) = cycles Then
                        v = CInt(TscoreMatrix(x, y) * 0.5)
                        If v > 10 Then
                            For i = 1 To 6
                                p = game.HandyFunctionsObj.HexNeighbour(x, y, 0, i)
                                If p.onmap Then
                                    If v > TscoreMatrix(p.x, p.y) Then
                                        TscoreMatrix(p.x, p.y) = v
                                        ptemp(p.x, p.y) = cycles + 1
                                        changes = 1
                                    End If
                                End If
                            Next i
                        End If
                    End If
                Next y
            Next x
        Loop

    End Sub

    ''' <summary>
    ''' Picks a random group among those with GroupType 5 or lower. Example: qualifying groups 1, 4
    ''' and 6 with Rnd giving 0.5: Int(1.5) = 1, plus 1 is ordinal 2, so group 4 is returned.
    ''' </summary>
    Public Function GetRandomCorpsGroup() As Integer
        Dim ugr As Integer
        Dim tot As Integer
        Dim possible As Integer

        tot = 0
        For ugr = 0 To GroupCounter
            If GroupType(ugr) <= 5 Then
                tot = tot + 1
            End If
        Next ugr

        ' Rnd lies in [0, 1), so the ordinal is 1..tot; the clamp below covers the upper edge.
        ' When tot is 0 the ordinal becomes 0, and the check below matches at ugr 0 before any
        ' count, so group 0 is returned.
        possible = Int((Rnd() * tot))
        possible = possible + 1

        If possible > tot Then
            possible = tot
        End If

        tot = 0
        For ugr = 0 To GroupCounter
            If GroupType(ugr) <= 5 Then
                tot = tot + 1
            End If
            ' Tested for every group, so the return happens at the qualifying group where the
            ' running count first reaches the chosen ordinal.
            If tot = possible Then
                GetRandomCorpsGroup = ugr
                Exit Function
            End If
        Next ugr

        GetRandomCorpsGroup = -1

    End Function

    ''' <summary>
    ''' Chooses which group forgroup should support: the group with GroupType 5 or lower, under the
    ''' same higher HQ, whose target area scores highest. Returns -1 when forgroup's HQ has
    ''' historical type 8, and forgroup itself when no group scores above 0.
    ''' </summary>
    Public Function GetHighestFuzzyVPGroup(ByVal forgroup As Integer) As Integer
        Dim thq As Integer
        Dim bestsc As Integer
        Dim bestgroup As Integer
        Dim g As Integer
        Dim thq2 As Integer
        Dim sc As Integer
        Dim targetarea As Integer
        Dim actualgroup As Integer
        Dim tarea As Integer

        bestsc = 0
        bestgroup = -1

        thq = TempGroupHQ(forgroup)
        thq2 = thq
        If thq > -1 Then
            ' For an HQ of type below 7, thq2 climbs to its HQ and then up to two more levels
            ' while the type stays below 7, stopping at the first ancestor of type 7 or more.
            ' Other types keep thq2 equal to thq. An HQ with no superior sets thq2 to -1, which
            ' admits every group below.
            If game.Data.UnitObj(thq).Historical > -1 Then
                If game.Data.HistoricalUnitObj(game.Data.UnitObj(thq).Historical).Type = 8 Then
                    'corps is an army, DO not allow higher hqs
                    'cancel if the group is commanded by an Army
                    Return -1
                ElseIf game.Data.HistoricalUnitObj(game.Data.UnitObj(thq).Historical).Type < 7 Then
                    'hq is below corps
                    'correct for corps and army hqs when you examine these
                    'so that we avoid overflow (to much different hqs in am area)
                    thq2 = game.Data.UnitObj(thq).HQ
                    If thq2 > -1 Then
                        If game.Data.UnitObj(thq2).Historical > -1 Then
                            If game.Data.HistoricalUnitObj(game.Data.UnitObj(thq2).Historical).Type < 7 Then
                                If game.Data.UnitObj(thq2).HQ > -1 Then
                                    thq2 = game.Data.UnitObj(thq2).HQ
                                End If
                            End If
                        End If
                        If thq2 > -1 Then
                            If game.Data.UnitObj(thq2).Historical > -1 Then
                                If game.Data.HistoricalUnitObj(game.Data.UnitObj(thq2).Historical).Type < 7 Then
                                    If game.Data.UnitObj(thq2).HQ > -1 Then
                                        thq2 = game.Data.UnitObj(thq2).HQ
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Else
            thq2 = -1
        End If

        For g = 0 To GroupCounter
            If GroupType(g) <= 5 Then
                'This is a Corps, as we are looking for, most likely.
                actualgroup = g
                ' Candidate groups need an HQ that is in thq2's chain, reports thq2 as its direct
                ' HQ, or thq2 is -1.
                thq = TempGroupHQ(actualgroup)
                If thq > -1 Then
                    'corps has a hq

                    If game.HandyFunctionsObj.IsUnitInHQChain(thq, thq2) Or thq2 = -1 Or thq2 = game.Data.UnitObj(thq).HQ Then
                        'corps is under the same, higher, hq OR ai has no hq (cos it is in combatmode)

                        If Attacker Then
                            ' Attackers are judged by their temporary target area, defenders by
                            ' their current corps location.
                            tarea = TempGroupTarget(g)
                        Else
                            tarea = CorpsLoc(g)
                        End If

                        If tarea > -1 Then
                            'the corps is allocated to an area
                            If GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(tarea).x, AreaCenter(tarea).y).Regime) <> GetGameDataTurn() Then
                                'the targetarea is not already mine
                                targetarea = tarea
                                ' Example: fuzzy VP 16, area strength 200, corps strength 25 gives
                                ' (1 + 4) x 20 = 100, then 100 x 5 = 500. CInt rounds to the
                                ' nearest whole number, halves to even.
                                sc = (1 + CInt(Math.Sqrt(CDbl(AreaFuzzyVP(targetarea))))) * CInt(AreaStrength(targetarea) / 10)
                                sc = CInt(sc * Math.Sqrt(CDbl(CorpsStrength(g))))
                                ' bestsc starts at 0, so a candidate needs a positive score; ties
                                ' keep the lower group number.
                                If sc > bestsc Then
                                    bestgroup = g
                                    bestsc = sc
                                End If
                            ElseIf Not Attacker Then
                                targetarea = tarea
                                'the targetarea IS already mine
                                'only used as defender
                                'this routine is also used to assist in delivering units to front
                                sc = (1 + CInt(Math.Sqrt(CDbl(AreaFuzzyVP(targetarea))))) * (CorpsStrength(g))
                                If sc > bestsc Then
                                    bestgroup = g
                                    bestsc = sc
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next g

        If bestgroup = -1 Then
            'return corps with no related action
            bestgroup = forgroup
        End If


        GetHighestFuzzyVPGroup = bestgroup

    End Function

    ''' <summary>
    ''' Returns hexes per 100 move points on road type 0, averaged over the group's non-HQ,
    ''' non-predefined units with TempTheater 0. Regime is not checked. Off friendly territory each
    ''' unit's cost rises by 10. Returns 0 when no unit qualifies.
    ''' </summary>
    Public Function GetAverageHexSpeedofCorpsUnit(ByVal grp As Integer, ByVal friendlyter As Boolean) As Integer
        Dim n As Integer
        Dim tot As Integer
        Dim i As Integer
        Dim c As Integer

        tot = 0
        n = 0

        'give speed of friendly unprepared territory
        'if it is a corps, a army or a group
        'is used to determine how fast a corps group moves
        'should use the unit type with the most units (testing this algorithm in forohar to dispot the isenels)
        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).PreDef = -1 AndAlso game.Data.UnitObj(i).AIGroup = grp AndAlso game.Data.UnitObj(i).TempTheater = 0 AndAlso Not game.Data.UnitObj(i).IsHQ Then
                'the unit is my own
                'this is machine that is already in game and not preplaced

                c = game.Data.UnitObj(i).TempType
                'get movetype
                c = game.Data.SFTypeObj(c).MoveType
                ' The per-movetype cost comes from road type 0's MoveCostOverrule table, indexed
                ' by the unit's TempType move type.
                tot = tot + game.Data.RoadTypeObj(0).MoveCostOverrule(c)
                If Not friendlyter Then
                    tot = tot + 10
                End If
                n = n + 1
            End If
        Next i

        If n = 0 Then
            GetAverageHexSpeedofCorpsUnit = 0
            Exit Function
        End If

        ' CInt rounds the average. Example: costs 20 and 30 on friendly ground give 25, so 100 /
        ' 25 = 4 hexes.
        tot = CInt(tot / n)

        ' Int floors: costs 30 and 40 off friendly ground (20 and 30 plus 10 each) average 35, and
        ' 100 / 35 gives 2.
        GetAverageHexSpeedofCorpsUnit = CInt(Int(100 / tot))

    End Function

    ''' <summary>
    ''' Returns the move type carrying the most unit power in the group, counting non-HQ,
    ''' non-predefined units with TempTheater 0. Move types index a 100-slot array, so they must lie
    ''' in 0..99. Ties keep the lower move type; with no unit or no positive power the result is 3.
    ''' </summary>
    Public Function GetAverageMoveTypeCorpsUnit(ByVal grp As Integer) As Integer
        Dim tot As Integer
        Dim i As Integer
        Dim c As Integer
        Dim d As Integer
        Dim v() As Integer
        Dim vv As Integer
        Dim above As Integer

        tot = 0
        i = 0

        'get movetype, the movetype of the largest power
        'so even and airdefence inf is green if mobile forces are the largest
        'part of the corpsgroup

        ReDim v(99)

        'give speed of friendly unprepared territory
        'if it is a corps, a army or a group
        'is used to determine how fast a corps group moves
        'should use the unit type with the most units (testing this algorithm in forohar to dispot the isenels)
        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).PreDef = -1 AndAlso game.Data.UnitObj(i).AIGroup = grp AndAlso game.Data.UnitObj(i).TempTheater = 0 AndAlso Not game.Data.UnitObj(i).IsHQ Then
                'the unit is my own
                'this is machine that is already in game and not preplaced

                c = game.Data.UnitObj(i).TempType
                'get movetype
                c = game.Data.SFTypeObj(c).MoveType
                v(c) = v(c) + GetUnitPower(i, True, -1, -1, -1, -1, False, 5.0F, False, False, False)
            End If
        Next i

        above = -1
        For i = 0 To 99
            ' tot starts at 0, so only a move type with positive summed power can be chosen.
            If v(i) > tot Then
                tot = v(i)
                above = i
            End If
        Next i

        If above = -1 Then
            above = 3
        End If

        GetAverageMoveTypeCorpsUnit = above

    End Function

    ''' <summary>
    ''' Single-unit form of the group speed: hexes per 100 move points on road type 0, 10 more cost
    ''' off friendly ground. Returns 0 when TempTheater is not 0 or TempType is -1. Example: cost 25
    ''' off friendly ground gives 35, and Int(100 / 35) = 2.
    ''' </summary>
    Public Function GetHexSpeedofUnit(ByVal i As Integer, ByVal friendlyter As Boolean) As Integer
        Dim n As Integer
        Dim tot As Integer
        Dim c As Integer

        tot = 0
        n = 0


        'give speed of friendly unprepared territory
        'if it is a corps, a army or a group
        'is used to determine how fast a corps group moves
        'should use the unit type with the most units (testing this algorithm in forohar to dispot the isenels)

        If game.Data.UnitObj(i).TempTheater = 0 Then
            c = game.Data.UnitObj(i).TempType
            If c > -1 Then
                'get movetype
                c = game.Data.SFTypeObj(c).MoveType
                tot = tot + game.Data.RoadTypeObj(0).MoveCostOverrule(c)
                If Not friendlyter Then
                    tot = tot + 10
                End If
                n = n + 1
            End If
        End If

        If n = 0 Then
            GetHexSpeedofUnit = 0
            Exit Function
        End If

        ' n is at most 1 here, so the averaging leaves tot unchanged.
        tot = CInt(tot / n)

        GetHexSpeedofUnit = CInt(Int(100 / tot))
    End Function
End Class
