' Builds the marker lists that the AI uses to place one operational group's units, and holds the
' log buffers and teardown used when the AI finishes. AddMarkers creates MarkerList,
' ArtMarkerList, AirMarkerList and EngineerMarkerList anew. It fills them by scanning the map
' against the MoveMatrix units, the area and supply matrices and the group HQ's orders.
' AddExtraMarkers must run after AddMarkers, because it reads and appends to the lists AddMarkers
' created. Screenshot, Screenshotgrid and Screenshot1 draw an integer map matrix over the hex grid
' into a JPEG in the logs folder. CloseAI saves the narrow area matrix into the current regime,
' clears temporary unit and hex fields, and writes both logs, which AddLog and AddLog2 fill
' through their counters.
Partial Public Class NewAIClass
    ''' <summary>
    ''' Markers for regular units, created by AddMarkers and extended by AddExtraMarkers.
    ''' Data1/Data2 hold the marker hex; kind-1 entries also carry, as the fifth and sixth Add
    ''' arguments, the hostile hex they face.
    ''' </summary>
    Public MarkerList As SimpleList
    ''' <summary>
    ''' Markers for artillery: scaled copies of the regular attack markers, hexes two away from
    ''' hostile targets, and hold or defend hexes.
    ''' </summary>
    Public ArtMarkerList As SimpleList
    ''' <summary>
    ''' Airfield hexes from AddMarkers' ranked airfield list, each paired with a hostile target hex
    ''' or with -1,-1 when it has no target.
    ''' </summary>
    Public AirMarkerList As SimpleList
    ''' <summary>
    ''' Each entry stores a hex and its neighbour across a road side that has a river but no bridge,
    ''' with a fixed weight of 100.
    ''' </summary>
    Public EngineerMarkerList As SimpleList

    Public MoveAndAttackRound As Integer

    ''' <summary>
    ''' The last area index AddMarkers scans, inclusive; it must fit the 0..999 range of
    ''' AreaInTarget.
    ''' </summary>
    Public AreaCount As Integer
    ''' <summary>
    ''' CloseAI keeps only narrow-area values above this number.
    ''' </summary>
    Public RealAreaCount As Integer

    Private TempPowerAbove As SimpleList
    Public Const ROLETRANSPORTER As Integer = 16

    ''' <summary>
    ''' Index of the last line written to LogTxt; AddLog increments it before writing, so a counter
    ''' starting at zero leaves slot 0 unused.
    ''' </summary>
    Public LogCounter As Integer
    ''' <summary>
    ''' Same role as LogCounter, but for LogTxt2.
    ''' </summary>
    Public LogCounter2 As Integer

    ''' <summary>
    ''' Reads MoveMatrixUnit/MoveMatrixCounter, BottleNeckMatrix, tArea, the supply and area
    ''' matrices and the HQ's AIAttack/AIDefend/AIFallback orders, so these must be current before
    ''' the call. uHex, uArtHex and AirHex record where the group's units stand. MarkerHex,
    ''' ArtMarkerHex and AirMarkerHex count the markers already placed on each hex, so later steps
    ''' can skip hexes that already have one. r supplies the running ids passed to Add.
    ''' </summary>
    Public Sub AddMarkers()
        Dim s As SimpleList
        Dim Averagestance As Coordinate, TempCoord2 As Coordinate, TempCoord As Coordinate
        Dim uArtHex(,) As Integer, AirHex(,) As Integer, MarkerHex(,) As Integer, uHex(,) As Integer
        Dim loweststrat As Integer, dist As Integer, r As Integer, x As Integer, y As Integer, match As Integer
        Dim AnyHere As Integer, good As Integer
        Dim ArtMarkerHex(,) As Integer
        Dim AirMarkerHex(,) As Integer
        Dim SetTarget As Integer
        Dim airfieldcount As Integer
        Dim ArtCount As Integer
        Dim AirCount As Integer
        Dim units As Integer
        Dim stancehex As Integer
        Dim HQOne As Integer
        Dim area As Integer
        Dim AreaInTarget() As Boolean
        ' ReDim bounds are inclusive, so each grid accepts x from 0 to MapWidth and y from 0 to
        ' MapHeight, matching the scan loops below.
        ReDim uArtHex(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) : ReDim AirHex(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) : ReDim MarkerHex(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) : ReDim uHex(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim ArtMarkerHex(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) : ReDim AirMarkerHex(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)

        s = New SimpleList
        MarkerList = New SimpleList
        ArtMarkerList = New SimpleList
        AirMarkerList = New SimpleList
        EngineerMarkerList = New SimpleList

        ' Reference point for airfield distances; its onmap flag decides whether that distance is
        ' counted a second time.
        Averagestance = GetAverageCorpsUnitCoord(OpGroup, -1, False)

        ' The code below treats -1 as "no HQ"; in that case the airfield scan is skipped and the
        ' HQ-order tests all fail.
        HQOne = GetGroupHQ(OpGroup)

        'establish some matrices, artillery, regular and air
        For p1 = 1 To MoveMatrixCounter
            ' MoveMatrix slots start at 1. Category 2 marks uArtHex and raises ArtCount, while
            ' category 5 marks uArtHex only, so the artillery-ring step later depends on
            ' category-2 units alone.
            If game.Data.UnitObj(MoveMatrixUnit(p1)).TempCategory = 1 Then
                uHex(game.Data.UnitObj(MoveMatrixUnit(p1)).X, game.Data.UnitObj(MoveMatrixUnit(p1)).Y) = 1
            ElseIf game.Data.UnitObj(MoveMatrixUnit(p1)).TempCategory = 2 Then
                uArtHex(game.Data.UnitObj(MoveMatrixUnit(p1)).X, game.Data.UnitObj(MoveMatrixUnit(p1)).Y) = 1
                ArtCount += 1
            ElseIf game.Data.UnitObj(MoveMatrixUnit(p1)).TempCategory = 5 Then
                uArtHex(game.Data.UnitObj(MoveMatrixUnit(p1)).X, game.Data.UnitObj(MoveMatrixUnit(p1)).Y) = 1
            ElseIf game.Data.UnitObj(MoveMatrixUnit(p1)).TempCategory = 3 Then
                AirHex(game.Data.UnitObj(MoveMatrixUnit(p1)).X, game.Data.UnitObj(MoveMatrixUnit(p1)).Y) = 1
                AirCount += 1
            End If
        Next

        'find AirUnit markers
        airfieldcount = 0
        ' Without air units this whole step is skipped and s stays empty; the long-range air step
        ' below then adds nothing, because it is guarded by s.Counter > -1.
        If AirCount > 0 Then

            If HQOne > -1 Then

                ReDim AreaInTarget(999)
                match = -1
                ' The later checks override the earlier ones, so the priority is fallback, then
                ' defend, then attack. For example, an HQ with both a defend and a fallback order
                ' targets the fallback area.
                If game.Data.UnitObj(HQOne).AIAttack > -1 Then
                    SetTarget = game.Data.UnitObj(HQOne).AIAttack
                End If
                If game.Data.UnitObj(HQOne).AIDefend > -1 Then
                    SetTarget = game.Data.UnitObj(HQOne).AIDefend
                End If
                If game.Data.UnitObj(HQOne).AIFallback > -1 Then
                    SetTarget = game.Data.UnitObj(HQOne).AIFallback
                End If
                If SetTarget > -1 Then
                    ' Marks every area that borders the target area. Here match only counts those
                    ' areas; it is reset for each hex in the scan below.
                    For area = 0 To AreaCount
                        If AreaBorder(SetTarget, area) > 0 Then
                            match += 1
                            AreaInTarget(area) = True
                        End If
                    Next
                End If
                airfieldcount = 0
                For x = 0 To game.Data.MapObj(0).MapWidth
                    For y = 0 To game.Data.MapObj(0).MapHeight
                        match = 0
                        ' Only airfields held by the current regime are considered.
                        If game.HandyFunctionsObj.IsHexAirfield(x, y, 0) = True And GetRegime(game.Data.MapObj(0).HexObj(x, y).Regime) = GetGameDataTurn() Then
                            If GetRegime(game.Data.MapObj(0).HexObj(x, y).Regime) = GetGameDataTurn() Then
                                If AreaMatrixNarrow(x, y) = game.Data.UnitObj(HQOne).AIDefend Then
                                    match = 1
                                End If
                                If AreaMatrixNarrow(x, y) = game.Data.UnitObj(HQOne).AIAttack Then
                                    match = 1
                                End If
                                If AreaMatrixNarrow(x, y) = game.Data.UnitObj(HQOne).AIFallback Then
                                    match = 1
                                End If
                                If AirHex(x, y) > 0 Then
                                    match = 1
                                End If
                                ' A hex counts if its narrow area borders the order target. A
                                ' value of -1 is kept out of the AreaInTarget lookup.
                                If AreaMatrixNarrow(x, y) > -1 Then
                                    If AreaInTarget(AreaMatrixNarrow(x, y)) = True Then
                                        match = 1
                                    End If
                                End If
                                If AreaMatrixNarrow(x, y) < 0 Then
                                    match = 0
                                End If
                                ' Areas within two AreaSteps of the defend area also qualify; the
                                ' > 0 test leaves area 0 out of this rule.
                                If AreaMatrixNarrow(x, y) > 0 And game.Data.UnitObj(HQOne).AIDefend > -1 Then
                                    If AreaSteps(AreaMatrixNarrow(x, y), game.Data.UnitObj(HQOne).AIDefend) <= 2 Then
                                        match = 1
                                    End If
                                End If
                                If match = 1 Or AirHex(x, y) > 0 Then
                                    TempCoord2 = Averagestance
                                    ' The weight is the distance to the average position, raised
                                    ' to at least 20, plus 1000 for each step the nearest enemy is
                                    ' closer than 10 (applied when under 9), plus the distance
                                    ' again when the average is on the map. Example: distance 12
                                    ' and AreaClosestEnemy 3 give 20 + 7000 + 12 = 7032, while
                                    ' distance 30 with no close enemy gives 60.
                                    dist = game.HandyFunctionsObj.Distance(x, y, 0, TempCoord2.x, TempCoord2.y, 0, 9999)
                                    If dist <= 20 Then
                                        dist = 20
                                    End If
                                    If AreaMatrixNarrow(x, y) > -1 Then
                                        If AreaClosestEnemy(AreaMatrixNarrow(x, y)) < 9 Then
                                            dist = dist + ((10 - AreaClosestEnemy(AreaMatrixNarrow(x, y))) * 1000)
                                        End If
                                    End If
                                    TempCoord2 = Averagestance
                                    If TempCoord2.onmap = True Then
                                        dist = dist + game.HandyFunctionsObj.Distance(x, y, 0, TempCoord2.x, TempCoord2.y, 0, 9999)
                                    End If
                                    airfieldcount = airfieldcount + 1
                                    ' The airfield's x,y are stored in Data1/Data2, which are read
                                    ' back after sorting.
                                    s.Add(airfieldcount, dist, x, y, 0, 0, 0, True, False)
                                End If
                            End If
                        End If
                    Next
                Next


            End If
            s.Sort()

            ' Counter is the last index, -1 when empty, so this takes at most the first six sorted
            ' airfields and does nothing for an empty list.
            For p1 = 0 To System.Math.Min(5, s.Counter)
                r = r + 1
                AnyHere = GetTscore(s.Data1(p1), s.Data2(p1), -1, False, False)
                AirMarkerList.Add(r, 1, s.Data1(p1), s.Data2(p1), -1, -1, AnyHere, True, False)
            Next

        End If

        'find engineer markers
        If CorpsEngineer(OpGroup) = True Then
            ' A candidate hex is either the group's own supply source (SupplyMatrixDistance 0) or
            ' any hex on the advance axis.
            For x = 0 To game.Data.MapObj(0).MapWidth
                For y = 0 To game.Data.MapObj(0).MapHeight
                    match = 0
                    If SupplyMatrix(x, y) = OpGroup And SupplyMatrixDistance(x, y) = 0 Then
                        match = 1
                    End If
                    If AdvanceAxisMatrix(x, y) >= 0 Then
                        match = 1
                    End If
                    If match = 1 Then
                        ' Direction p1+1 for HexNeighbour matches side index p1 in RoadType,
                        ' RiverType and Bridge, so directions 1..6 map to sides 0..5; GetTscore
                        ' below uses the same offset through p1 - 1.
                        For p1 = 0 To 5
                            TempCoord2 = game.HandyFunctionsObj.HexNeighbour(x, y, 0, p1 + 1)
                            If TempCoord2.onmap = True Then
                                ' One marker is added per side where both a road and a river are
                                ' present (index > -1) and no bridge exists, so a hex can yield up
                                ' to six markers.
                                If game.Data.MapObj(0).HexObj(x, y).RoadType(p1) > -1 And game.Data.MapObj(0).HexObj(x, y).RiverType(p1) > -1 Then
                                    If game.Data.MapObj(0).HexObj(x, y).Bridge(p1) = False Then
                                        match = 0
                                        If SupplyMatrix(x, y) = OpGroup And SupplyMatrixDistance(x, y) = 0 Then
                                            match = 1
                                        End If
                                        If AdvanceAxisMatrix(x, y) >= 0 Then
                                            match = 1
                                        End If
                                        If match = 1 Then
                                            r = r + 1
                                            EngineerMarkerList.Add(r, 6, x, y, TempCoord2.x, TempCoord2.y, 100, True, False)
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If
                Next
            Next
        End If


        'find defend and attack markers
        For stancehex = 0 To 1
            For x = 0 To game.Data.MapObj(0).MapWidth
                For y = 0 To game.Data.MapObj(0).MapHeight
                    ' Only bottleneck hexes, tArea hexes and hexes holding the group's own
                    ' regular, artillery or air units are examined.
                    If BottleNeckMatrix(x, y) > 0 Or tArea(x, y) > 0 Or uHex(x, y) > 0 Or uArtHex(x, y) > 0 Or AirHex(x, y) > 0 Then
                        'first find long range markers
                        If game.Data.MapObj(0).HexObj(x, y).UnitCounter > -1 And stancehex = 0 Then
                            If game.HandyFunctionsObj.IsHostileNotSelf2(game.Data.Turn, game.Data.MapObj(0).HexObj(x, y).Regime) = True Then
                                If s.Counter > -1 Then
                                    ' When the hostile hex has recon, up to three of the best
                                    ' airfields are paired with it as target, and the first
                                    ' airfield is counted in AirMarkerHex. Without recon, only the
                                    ' third airfield is added, with no target, and only once per
                                    ' airfield.
                                    If game.Data.MapObj(0).HexObj(x, y).MaxRecon > 0 Then
                                        r = r + 1
                                        AnyHere = GetTscore(x, y, -1, False, False)
                                        AirMarkerList.Add(r, 1, s.Data1(0), s.Data2(0), x, y, AnyHere, True, False)
                                        If s.Counter > 0 Then
                                            r = r + 1
                                            AirMarkerList.Add(r, 1, s.Data1(1), s.Data2(1), x, y, AnyHere, True, False)
                                        End If
                                        If s.Counter > 1 Then
                                            r = r + 1
                                            AirMarkerList.Add(r, 1, s.Data1(2), s.Data2(2), x, y, AnyHere, True, False)
                                        End If
                                        AirMarkerHex(s.Data1(0), s.Data2(0)) = AirMarkerHex(s.Data1(0), s.Data2(0)) + 1
                                    Else
                                        If s.Counter > 1 AndAlso AirMarkerHex(s.Data1(2), s.Data2(2)) = 0 Then
                                            AirMarkerList.Add(r, 1, s.Data1(2), s.Data2(2), -1, -1, AnyHere, True, False)
                                            AirMarkerHex(s.Data1(2), s.Data2(2)) = AirMarkerHex(s.Data1(2), s.Data2(2)) + 1
                                        End If
                                    End If

                                End If
                                For p1 = 1 To 6
                                    TempCoord2 = game.HandyFunctionsObj.HexNeighbour(x, y, 0, p1)
                                    If TempCoord2.onmap = True Then
                                        ' Each land neighbour that is empty or own-held becomes a
                                        ' kind-1 marker aimed at the hostile hex.
                                        If game.Data.MapObj(0).HexObj(TempCoord2.x, TempCoord2.y).UnitCounter = -1 Or GetRegime(game.Data.MapObj(0).HexObj(TempCoord2.x, TempCoord2.y).Regime) = GetGameDataTurn() Then
                                            If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(TempCoord2.x, TempCoord2.y).LandscapeType).IsSea = False Then
                                                ' The weight is the mean of the hostile hex's score
                                                ' across side p1-1 and the neighbour's own score.
                                                ' Example: 40 and 21 give CInt(30.5) = 30, since
                                                ' CInt rounds halves to even; the artillery copy
                                                ' gets CInt(30 * 0.66) = 20.
                                                AnyHere = CInt((GetTscore(x, y, p1 - 1, False, False) + GetTscore(TempCoord2.x, TempCoord2.y, -1, False, False)) / 2)
                                                If AnyHere > 0 Then
                                                    r = r + 1
                                                    MarkerList.Add(r, 1, TempCoord2.x, TempCoord2.y, x, y, AnyHere, True, False)
                                                    MarkerHex(x, y) = MarkerHex(x, y) + 1
                                                    ArtMarkerList.Add(r, 1, TempCoord2.x, TempCoord2.y, x, y, CInt(AnyHere * 0.66), True, False)
                                                    ArtMarkerHex(x, y) = ArtMarkerHex(x, y) + 1
                                                    ' The artillery ring below is weighted by the
                                                    ' directional score alone, not by the averaged
                                                    ' value.
                                                    AnyHere = GetTscore(x, y, p1 - 1, False, False)
                                                    If ArtCount > 0 Then
                                                        'now find artillery markers around regular. a unit gets an artillery marker if 2 hexes away from the regular marker
                                                        For p2 = 1 To 6
                                                            TempCoord = game.HandyFunctionsObj.HexNeighbour(TempCoord2.x, TempCoord2.y, 0, p2)
                                                            If TempCoord.onmap = True Then
                                                                ' Picks hexes next to the attack hex that lie
                                                                ' exactly two from the hostile hex, which keeps
                                                                ' artillery one step behind the attackers. Such a
                                                                ' hex can be added once per neighbouring attack hex;
                                                                ' ArtMarkerHex counts the repeats.
                                                                If game.HandyFunctionsObj.Distance(x, y, 0, TempCoord.x, TempCoord.y, 0, 9999) = 2 Then
                                                                    If GetRegime(game.Data.MapObj(0).HexObj(TempCoord.x, TempCoord.y).Regime) = GetGameDataTurn() Or game.Data.MapObj(0).HexObj(TempCoord.x, TempCoord.y).UnitCounter = -1 Then
                                                                        If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(TempCoord.x, TempCoord.y).LandscapeType).IsSea = False Then
                                                                            r = r + 1
                                                                            ArtMarkerList.Add(r, 1, TempCoord.x, TempCoord.y, x, y, AnyHere, True, False)
                                                                            ArtMarkerHex(TempCoord.x, TempCoord.y) = ArtMarkerHex(TempCoord.x, TempCoord.y) + 1
                                                                        End If
                                                                    End If
                                                                End If
                                                            End If
                                                        Next
                                                    End If

                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                            Else
                                ' Only the first unit listed on the hex is tested.
                                units = game.Data.MapObj(0).HexObj(x, y).UnitList(0)
                                If game.Data.UnitObj(units).AIGroup = OpGroup Or game.Data.UnitObj(units).HQ = HQOne Or units = HQOne Or (AirHex(x, y) > 0 And uHex(x, y) > 0) Or uArtHex(x, y) > 0 Then
                                    AnyHere = GetTscore(x, y, -1, False, False)
                                    ' The hold weight is the score plus twice the bottleneck
                                    ' value: score 10 with bottleneck 3 gives 16. The artillery
                                    ' entry halves this to 8, and each list gets a kind-5 entry
                                    ' only if the hex has no marker yet.
                                    AnyHere = AnyHere + (BottleNeckMatrix(x, y) * 2)
                                    If uHex(x, y) > 0 And MarkerHex(x, y) = 0 Then
                                        r = r + 1
                                        MarkerList.Add(r, 5, x, y, -1, -1, AnyHere, True, False)
                                        MarkerHex(x, y) = MarkerHex(x, y) + 1
                                    End If
                                    If uArtHex(x, y) > 0 And ArtMarkerHex(x, y) = 0 Then
                                        AnyHere = CInt(AnyHere / 2)
                                        r = r + 1
                                        ArtMarkerList.Add(r, 5, x, y, -1, -1, AnyHere, True, False)
                                        ArtMarkerHex(x, y) = ArtMarkerHex(x, y) + 1
                                    End If
                                End If
                            End If
                        ElseIf stancehex = 1 Then
                            ' In pass 1, loweststrat = 1 means skip the hex. good = 1 lets a
                            ' friendly hex get a kind-3 marker even when the attack style is not
                            ' 1.
                            loweststrat = 0
                            good = 0
                            ' Locations, bridges, roads, frontline hexes and bottleneck hexes are
                            ' never skipped; only other open hexes can be.
                            If game.Data.MapObj(0).HexObj(x, y).Location > -1 Or game.HandyFunctionsObj.HasHexBridge(x, y, 0) = True Then
                                loweststrat = 0
                            ElseIf game.HandyFunctionsObj.HasHexRoad(x, y, 0) = True Then
                                loweststrat = 0
                            Else
                                If FrontlineArea(x, y) = 1 Then
                                    loweststrat = 0
                                ElseIf BottleNeckMatrix(x, y) > 0 Then
                                    loweststrat = 0
                                Else

                                    loweststrat = 0
                                    If game.Data.MapObj(0).HexObj(x, y).LandscapeType = 6 Then
                                        loweststrat = 1
                                    End If
                                    If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(x, y).LandscapeType).IsSea = True Then
                                        loweststrat = 1
                                    End If
                                    ' An open hex next to a hex that already has a regular marker
                                    ' is skipped. A neighbour with VP under attack style 1 cancels
                                    ' the skip and ends the scan, even if an earlier neighbour had
                                    ' set it.
                                    For p1 = 1 To 6
                                        TempCoord2 = game.HandyFunctionsObj.HexNeighbour(x, y, 0, p1)
                                        If TempCoord2.onmap = True Then
                                            If game.Data.MapObj(0).HexObj(TempCoord2.x, TempCoord2.y).VP > 0 AndAlso HQOne > -1 AndAlso game.Data.UnitObj(HQOne).AIAttackStyle = 1 Then
                                                loweststrat = 0
                                                Exit For
                                            End If

                                            If MarkerHex(TempCoord2.x, TempCoord2.y) > 0 Then
                                                loweststrat = 1
                                                For p2 = 1 To 6
                                                    TempCoord = game.HandyFunctionsObj.HexNeighbour(TempCoord2.x, TempCoord2.y, 0, p2)
                                                    If TempCoord.onmap = True Then
                                                        If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(TempCoord.x, TempCoord.y).LandscapeType).IsSea = False Then
                                                            If MarkerHex(TempCoord.x, TempCoord.y) > 0 Then
                                                                loweststrat = 1
                                                            End If
                                                        End If
                                                    End If
                                                Next
                                            End If
                                        End If
                                    Next

                                End If
                            End If

                            ' The center of the HQ's defend or fallback area is always kept when
                            ' it has no marker yet.
                            If HQOne > -1 Then
                                If game.Data.UnitObj(HQOne).AIDefend > -1 Then
                                    If x = AreaCenter(game.Data.UnitObj(HQOne).AIDefend).x Then
                                        If y = AreaCenter(game.Data.UnitObj(HQOne).AIDefend).y Then
                                            If MarkerHex(x, y) = 0 Then
                                                loweststrat = 0
                                                good = 1
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                            If HQOne > -1 Then
                                If game.Data.UnitObj(HQOne).AIFallback > -1 Then
                                    If x = AreaCenter(game.Data.UnitObj(HQOne).AIFallback).x Then
                                        If y = AreaCenter(game.Data.UnitObj(HQOne).AIFallback).y Then
                                            If MarkerHex(x, y) = 0 Then
                                                loweststrat = 0
                                                good = 1
                                            End If
                                        End If
                                    End If
                                End If
                            End If


                            If loweststrat = 0 Then
                                ' CInt rounds halves to even, so a score of 15 gives 8 and 13
                                ' gives 6; a bottleneck then adds twice its value and sets good.
                                AnyHere = CInt(GetTscore(x, y, -1, False, False) / 2)
                                If BottleNeckMatrix(x, y) > 0 Then
                                    good = 1
                                    AnyHere = AnyHere + (BottleNeckMatrix(x, y) * 2)
                                End If
                                If AnyHere > 0 Then
                                    r = r + 1
                                    ' AndAlso binds tighter than OrElse, so the test below reads
                                    ' good = 1 OrElse (HQOne > -1 AndAlso AIAttackStyle = 1). A
                                    ' friendly or neutral hex gets a kind-3 entry in both lists
                                    ' only if it has no marker yet.
                                    If game.HandyFunctionsObj.IsHostileNotSelf2(game.Data.Turn, game.Data.MapObj(0).HexObj(x, y).Regime) = False Then
                                        If MarkerHex(x, y) = 0 AndAlso (good = 1 OrElse HQOne > -1 AndAlso game.Data.UnitObj(HQOne).AIAttackStyle = 1) Then
                                            MarkerList.Add(r, 3, x, y, -1, -1, AnyHere, True, False)
                                            MarkerHex(x, y) = MarkerHex(x, y) + 1
                                            ArtMarkerList.Add(r, 3, x, y, -1, -1, AnyHere, True, False)
                                            ArtMarkerHex(x, y) = ArtMarkerHex(x, y) + 1
                                        End If
                                    Else
                                        ' A hostile hex gets a kind-2 regular marker when it has
                                        ' no artillery marker yet; the artillery copy is added
                                        ' only under attack style 3.
                                        If ArtMarkerHex(x, y) = 0 Then
                                            MarkerList.Add(r, 2, x, y, -1, -1, AnyHere, True, False)
                                            MarkerHex(x, y) = MarkerHex(x, y) + 1
                                            If HQOne > -1 AndAlso game.Data.UnitObj(HQOne).AIAttackStyle = 3 Then
                                                ArtMarkerList.Add(r, 2, x, y, -1, -1, AnyHere, True, False)
                                                ArtMarkerHex(x, y) = ArtMarkerHex(x, y) + 1
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
            Next
        Next

    End Sub

    ''' <summary>
    ''' Marks every hex already in MarkerList or ArtMarkerList, then adds hexes each unit can reach.
    ''' For category-1 units it adds a kind-2 regular marker on each unmarked hex whose MoveMatrix
    ''' value is at least the unit's GetLowestAp, and category-2 units do the same for
    ''' ArtMarkerList. A hex is marked as soon as it is tested, so each list gains at most one entry
    ''' per hex across all units. Hexes whose score is 0 or less are marked but not added.
    ''' </summary>
    Public Sub AddExtraMarkers()
        Dim enHex(,) As Integer, uHex(,) As Integer, avHex(,) As Integer, lowestrange As Integer, s As SimpleList, x As Integer, y As Integer
        Dim unit As Integer, temp As Integer
        Dim uArtHex(,) As Integer, stratdata1 As Integer
        Dim enArtHex(,) As Integer, avArtHex(,) As Integer

        ReDim uHex(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) : ReDim enHex(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) : ReDim uArtHex(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim avHex(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) : ReDim enArtHex(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) : ReDim avArtHex(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        s = New SimpleList

        For p1 = 0 To MarkerList.Counter
            uHex(MarkerList.Data1(p1), MarkerList.Data2(p1)) = 1
        Next
        For p1 = 0 To ArtMarkerList.Counter
            uArtHex(ArtMarkerList.Data1(p1), ArtMarkerList.Data2(p1)) = 1
        Next


        SetTArea()

        ' Ids start at 10000 and rise with every newly marked hex, including hexes that are not
        ' added, so the ids in the lists can have gaps.
        lowestrange = 9999
        For p1 = 1 To MoveMatrixCounter
            unit = MoveMatrixUnit(p1)
            If unit > -1 Then
                If game.Data.UnitObj(unit).TempCategory = 1 Then
                    stratdata1 = game.HandyFunctionsObj.GetLowestAp(unit, False)
                    For x = 0 To game.Data.MapObj(0).MapWidth
                        For y = 0 To game.Data.MapObj(0).MapHeight
                            If uHex(x, y) = 0 Then
                                ' Row p1 of MoveMatrix belongs to MoveMatrixUnit(p1), the same
                                ' unit whose category and AP were just read.
                                If MoveMatrix(p1, x, y) >= stratdata1 Then
                                    uHex(x, y) = 1
                                    lowestrange = lowestrange + 1
                                    temp = GetTscore(x, y, -1, False, False)
                                    If temp > 0 Then

                                        MarkerList.Add(lowestrange, 2, x, y, -1, -1, temp, True, False)
                                    End If
                                End If
                            End If
                        Next
                    Next
                End If
            End If
        Next

        For p1 = 1 To MoveMatrixCounter
            unit = MoveMatrixUnit(p1)
            If unit > -1 Then
                If game.Data.UnitObj(unit).TempCategory = 2 Then
                    stratdata1 = game.HandyFunctionsObj.GetLowestAp(unit, False)
                    For x = 0 To game.Data.MapObj(0).MapWidth
                        For y = 0 To game.Data.MapObj(0).MapHeight
                            If uArtHex(x, y) = 0 Then
                                If MoveMatrix(p1, x, y) >= stratdata1 Then

                                    uArtHex(x, y) = 1
                                    lowestrange = lowestrange + 1
                                    temp = GetTscore(x, y, -1, False, False)
                                    If temp > 0 Then
                                        ArtMarkerList.Add(lowestrange, 2, x, y, -1, -1, temp, True, False)
                                    End If
                                End If
                            End If
                        Next
                    Next
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Writes AppPath/logs/screenshot_typ&lt;typ&gt;_pl&lt;turn&gt;&lt;fileextension&gt;.jpg. If
    ''' creating that file throws, it retries once with "name error" as the suffix, and an error on
    ''' the retry propagates. Only typ 1 draws anything; any other typ saves the bitmap undrawn.
    ''' </summary>
    Public Sub Screenshot(ByVal typ As Integer, ByVal fileextension As String, ByRef tObj(,) As Integer)
        Dim g As Graphics
        Dim f1 As System.IO.FileStream
        Dim world As Bitmap = Nothing
        Try

            f1 = New System.IO.FileStream(game.AppPath & "logs/screenshot_typ" & Trim(Str(typ)) & "_pl" & Trim(Str(game.Data.Turn)) & fileextension & ".jpg", IO.FileMode.Create)
        Catch
            fileextension = "name error"
            f1 = New System.IO.FileStream(game.AppPath & "logs/screenshot_typ" & Trim(Str(typ)) & "_pl" & Trim(Str(game.Data.Turn)) & fileextension & ".jpg", IO.FileMode.Create)
        End Try

        Try
        ' Each column is 40 px wide and each row 32 px high; the extra pixels cover the last
        ' column, the half-row shift of odd columns and the caption. Example: MapWidth 49 and
        ' MapHeight 29 give 2040 x 996.
        world = New Bitmap((game.Data.MapObj(0).MapWidth * 40) + 80, (game.Data.MapObj(0).MapHeight * 32) + 68, Imaging.PixelFormat.Format24bppRgb)
        world.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
        g = Graphics.FromImage(world)
        If typ = 1 Then
            ' Pixel offsets: x 10, and 15 px
            ' above the bottom edge.
            DrawMod.DrawText(g, "Matrix", New Font("Times New Roman", 11, FontStyle.Bold, GraphicsUnit.Pixel), 10,
                world.Height - 15)


            Screenshotgrid(g)
            Screenshot1(g, tObj)
        End If


        ' The Graphics object is released before saving. The Finally block disposes the bitmap and
        ' closes the file even if drawing throws.
        If IsNothing(g) = False Then
            g.Dispose()
            g = Nothing
        End If
        world.Save(f1, Imaging.ImageFormat.Jpeg)
        Finally
            If IsNothing(world) = False Then
                world.Dispose()
            End If
            f1.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Draws every hex tile scaled to 40x32 with a white outline, in the same layout Screenshot1
    ''' uses for text.
    ''' </summary>
    Public Sub Screenshotgrid(ByRef g As Graphics)
        Dim i As Integer, j As Integer, miniTile1 As Bitmap
        For i = 0 To game.Data.MapObj(0).MapWidth
            For j = 0 To game.Data.MapObj(0).MapHeight
                miniTile1 = game.CustomBitmapObj.DrawHex(i, j, 0, False, False, False, Nothing, 0, 0, 255, 0, False, True, False, Nothing, False)
                ' Odd columns are shifted down by 16 px, half a row, to follow
                ' the hex layout.
                If i = 0 Or i Mod 2 = 0 Then
                    DrawMod.DrawScaled(g, miniTile1, (i * 40), (j * 32), 40, 32, False)
                    DrawMod.DrawRectangle(g, (i * 40), (j * 32), 40, 32, 255, 255, 255, 255, 1)
                Else
                    DrawMod.DrawScaled(g, miniTile1, (i * 40), (j * 32) + 16, 40, 32, False)
                    DrawMod.DrawRectangle(g, (i * 40), (j * 32) + 16, 40, 32, 255, 255, 255, 255, 1)
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Writes each tObj value of -1 or more as outlined text 2 px inside its hex; values below -1
    ''' are skipped. tObj must cover the whole map. Example: hex (3,2) is in an odd column, so its
    ''' text goes at (122, 82).
    ''' </summary>
    Public Sub Screenshot1(ByRef g As Graphics, ByRef tObj(,) As Integer)
        Dim i As Integer, j As Integer, twotiles(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) As Integer
        Dim tFont As New Font("Times New Roman", 13, FontStyle.Bold, GraphicsUnit.Pixel)
        For i = 0 To game.Data.MapObj(0).MapWidth
            For j = 0 To game.Data.MapObj(0).MapHeight
                If tObj(i, j) > -1 Then
                    If i = 0 Or i Mod 2 = 0 Then
                        DrawMod.DrawTextOutline(g, Str(tObj(i, j)), tFont, (i * 40) + 2, (j * 32) + 2)
                    Else
                        DrawMod.DrawTextOutline(g, Str(tObj(i, j)), tFont, (i * 40) + 2, (j * 32) + 2 + 16)
                    End If
                End If
            Next
        Next
        tFont.Dispose()
    End Sub

    ''' <summary>
    ''' Replaces the regime's OldAINarrow(0) with a fresh matrix, then keeps narrow-area values
    ''' above RealAreaCount and writes 0 elsewhere. It also clears the per-hex TempPower fields, the
    ''' historical-unit temp orders and targets, unit selectability and the editor target, and
    ''' writes both logs last.
    ''' </summary>
    Public Sub CloseAI()
        game.Data.RegimeObj(GetGameDataTurn()).OldAINarrow(0) = New MapMatrix2(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                ' Example: with RealAreaCount 12, a narrow value of 15 is stored and a value of 7
                ' becomes 0.
                If AreaMatrixNarrow(x, y) > RealAreaCount Then
                    game.Data.RegimeObj(GetGameDataTurn()).OldAINarrow(0).Value(x, y) = AreaMatrixNarrow(x, y)
                Else
                    game.Data.RegimeObj(GetGameDataTurn()).OldAINarrow(0).Value(x, y) = 0
                End If
                game.Data.MapObj(0).HexObj(x, y).TempPowerAbove = 0
                game.Data.MapObj(0).HexObj(x, y).TempPowerMulti = 0
            Next
        Next

        ' Every temp order and target coordinate is reset to -1, the same "none" value this class
        ' tests with > -1.
        For u = 0 To game.Data.HistoricalUnitCounter
            game.Data.HistoricalUnitObj(u).TempAttack = -1
            game.Data.HistoricalUnitObj(u).TempDefend = -1
            game.Data.HistoricalUnitObj(u).TempStance = -1
            game.Data.HistoricalUnitObj(u).TempTargetX = -1
            game.Data.HistoricalUnitObj(u).TempTargetY = -1
            game.Data.HistoricalUnitObj(u).TempTargetAttackX = -1
            game.Data.HistoricalUnitObj(u).TempTargetAttackY = -1
        Next
        For u = 0 To game.Data.UnitCounter
            game.Data.UnitObj(u).TempUnitSelectable = False
        Next

        game.EditObj.TargetX = -1
        game.EditObj.TargetY = -1


        WriteLog()
        WriteLog2()

    End Sub
    ''' <summary>
    ''' Grows LogTxt2 by exactly one slot per call, copying the array each time. The first entry
    ''' lands at index 1 when the counter starts at zero.
    ''' </summary>
    Public Sub AddLog2(ByVal s As String)
        LogCounter2 += 1
        ReDim Preserve LogTxt2(LogCounter2)
        LogTxt2(LogCounter2) = s
    End Sub
    Public Sub AddLog(ByVal s As String)
        LogCounter += 1
        ' Grows LogTxt in blocks: with upper bound 500 and LogCounter 501 it resizes to 1501, and
        ' the next 1000 calls need no copy.
        If LogTxt.GetUpperBound(0) < LogCounter Then
            ReDim Preserve LogTxt(LogCounter + 1000)
        End If
        LogTxt(LogCounter) = s
    End Sub


    ''' <summary>
    ''' Returns False for -1; otherwise it checks whether the hex's AreaCode at the area's Slot
    ''' equals the area's Code.
    ''' </summary>
    Public Function IsDefinedArea(ByVal ix As Integer, ByVal iy As Integer, ByVal area As Integer) As Boolean
        If area = -1 Then
            Return False
        Else
            If game.Data.AreaObj(area).Code = game.Data.MapObj(0).HexObj(ix, iy).AreaCode(game.Data.AreaObj(area).Slot) Then
                Return True
            Else
                Return False
            End If
        End If

    End Function
    ''' <summary>
    ''' Returns False for -1 even where AreaMatrixWide holds -1; otherwise it checks the hex's entry
    ''' in the wide matrix, not the narrow one.
    ''' </summary>
    Public Function IsAIArea(ByVal ix As Integer, ByVal iy As Integer, ByVal area As Integer) As Boolean
        If area = -1 Then
            Return False
        Else
            If AreaMatrixWide(ix, iy) = area Then
                Return True
            Else
                Return False
            End If
        End If
    End Function
End Class
