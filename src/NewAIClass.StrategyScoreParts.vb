' Estimates supply networks and projected troop shifts for the AI strategy scorer. Enemy and
' friendly supply are found by flood-filling outward from supply source areas through bordering
' areas of the same regime, with atemp2 holding the ring number of each reached area. The results
' are stored in EnemySupply, StrLandEnemySupply and FriendlySupply, and they feed the later
' routines, which adjust AreaEnemy, entrenchment and corps strength.
' GetStrategyScore_Prepare_TroopsPlace must fill TempTroops before GetStrategyScore_TroopsPlace
' reads it. GetStrategyScore_TroopsPlace and GetStrategyScore_MoveEnemy read the EnemySupply and
' StrLandEnemySupply arrays that GetStrategyScore_EnemySupply leaves behind.
Imports ICSharpCode.SharpZipLib.Zip
Imports ICSharpCode.SharpZipLib.Checksums
Imports System.Drawing.Drawing2D
Imports System.Net.Mail

Partial Public Class NewAIClass

    ''' <summary>
    ''' Projected troop entries rebuilt by GetStrategyScore_Prepare_TroopsPlace.
    ''' GetStrategyScore_TroopsPlace reads them back with Data1/Data2 as the hex x/y, Data3 as the
    ''' kind (1 enemy reinforcement, 2 friendly reinforcement, 3 own negative power) and Data4 as
    ''' the amount.
    ''' </summary>
    Public TempTroops As SimpleList
    ''' <summary>
    ''' Upper index of the sea loop in AreaSeaConnect and AreaSeaConnectSeaNumber, which scan seas 1
    ''' to SeaCount of SeaBorder's first dimension.
    ''' </summary>
    Public SeaCount As Integer

    ''' <summary>
    ''' Round-1 tallies from GetStrategyScore_CorpsTarget of corps whose HQ AI orders agree or
    ''' disagree with the computed target. They are only incremented here and never reset.
    ''' </summary>
    Public StrConsistSame As Integer
    Public StrConsistDifferent As Integer

    ''' <summary>
    ''' Returns True as soon as one sea borders both areas, meaning SeaBorder is positive for each
    ''' of them. With SeaCount 0 the loop does not run and the result is False.
    ''' </summary>
    Function AreaSeaConnect(ByVal nr As Integer, ByVal nr2 As Integer) As Boolean
        Dim a As Integer, ua As Integer
        For a = 1 To SeaCount
            If SeaBorder(a, nr) > 0 And SeaBorder(a, nr2) > 0 Then
                Return True
            End If
        Next a
        Return False
    End Function
    ''' <summary>
    ''' Same search as AreaSeaConnect, but returns the index of the first shared sea, or -1 if there
    ''' is none. GetStrategyScore_EnemySupply stores this index as the network label of an area
    ''' reached by sea.
    ''' </summary>
    Function AreaSeaConnectSeaNumber(ByVal nr As Integer, ByVal nr2 As Integer) As Integer
        Dim a As Integer, ua As Integer
        For a = 1 To SeaCount
            If SeaBorder(a, nr) > 0 And SeaBorder(a, nr2) > 0 Then
                Return a
            End If
        Next a
        Return -1
    End Function
    ''' <summary>
    ''' Runs two flood fills for every enemy regime. The first pass labels StrLandEnemySupply by
    ''' network: sources get 9999, land neighbours copy the label, and areas reached over sea get
    ''' the sea number. The second pass marks EnemySupply = 1 for every area reachable over narrow
    ''' borders or shared seas. Last, enemy strength in unsupplied areas decays.
    ''' </summary>
    Sub GetStrategyScore_EnemySupply()
        ' Makes index AreaCount valid in EnemySupply before the reset loop writes to it. A larger
        ' array is not shrunk.
        If EnemySupply.GetUpperBound(0) <= AreaCount Then ReDim Preserve EnemySupply(AreaCount)
        Dim a As Integer, ua As Integer, b As Integer, c As Integer, supplyarea As Integer, ub As Integer, d As Integer, ur As Integer, supply1 As Boolean
        Dim destinationarea As Integer
        ' atemp2 value 0 means unreached. A source gets 1, and each further step adds 1.
        For c = 0 To AreaCount
            atemp(c) = 0
            atemp2(c) = 0
            StrLandEnemySupply(c) = 0
            EnemySupply(c) = 0
        Next c

        ' Skips the regime whose turn it is, by comparing GetRegime(ur) with GetGameDataTurn().
        For ur = 0 To game.Data.RegimeCounter
            If GetRegime(ur) <> GetGameDataTurn() Then
                OpGroup = -1
                d = GetRegime(ur)
                ' Custom sources come from four groups of regime slots, each starting at
                ' RuleVar(335) + 4*c. Slot +0 is x, slot +1 is y, and slot +3 must be positive. A
                ' source counts only if the area at that hex is owned by the regime itself.
                If game.Data.RuleVar(335) > 0 Then
                    supply1 = False
                    For c = 0 To 3
                        If game.Data.RegimeObj(d).RegimeSlot(game.Data.RuleVar(335) + 3 + c * 4) > 0 And game.Data.RegimeObj(d).RegimeSlot(game.Data.RuleVar(335) + 0 + c * 4) > -1 Then
                            supplyarea = AreaMatrixWide(game.Data.RegimeObj(d).RegimeSlot(game.Data.RuleVar(335) + 0 + c * 4), game.Data.RegimeObj(d).RegimeSlot(game.Data.RuleVar(335) + 1 + c * 4))
                            If supplyarea > 0 AndAlso GetRegime(AreaOwner(supplyarea)) = d Then
                                supply1 = True
                                atemp2(supplyarea) = 1
                                StrLandEnemySupply(supplyarea) = 9999  'doesnt matter value as long > 0 (different sources yield different strengths)
                            End If
                            supplyarea = 0
                        End If
                    Next c
                Else
                    ' Without custom slots, every area passing IsAreaSupplySource for this regime
                    ' becomes a ring-1 source.
                    For c = 0 To AreaCount
                        If IsAreaSupplySource(c, ur) Then
                            supply1 = True
                            atemp2(c) = 1
                            StrLandEnemySupply(c) = 9999  'doesnt matter value as long > 0 (different sources yield different strengths)
                        End If
                    Next c
                End If
                'Enemy Supply
                supplyarea = 0
                ' Breadth-first expansion by rings. Each pass handles the areas whose atemp2
                ' equals the current ring and stamps new areas with ring + 1. The loop stops after
                ' a pass that stamps nothing. Example: source A is ring 1, its neighbour B becomes
                ' ring 2 on the first pass, and B's neighbour C becomes ring 3 on the second pass.
                While supply1 = True
                    supply1 = False
                    supplyarea = supplyarea + 1
                    For a = 1 To AreaCount
                        If atemp2(a) = supplyarea Then
                            For b = 0 To AreaSupplyBorderCount(a)
                                If AreaSupplyBorder(a, b) > 0 And a <> AreaSupplyBorder(a, b) Then

                                    destinationarea = AreaSupplyBorder(a, b)
                                    ' A land step enters an unreached area of the same regime. It
                                    ' also re-enters an area that already carries a sea label
                                    ' (between 0 and 9999) different from the current area's
                                    ' label, so a later label overwrites an earlier sea label
                                    ' there. The second case does not check owner or atemp2.
                                    If (GetRegime(AreaOwner(destinationarea)) = d And atemp2(destinationarea) = 0) Or (StrLandEnemySupply(destinationarea) < 9999 And StrLandEnemySupply(destinationarea) > 0 And StrLandEnemySupply(destinationarea) <> StrLandEnemySupply(a)) Then
                                        atemp2(destinationarea) = atemp2(a) + 1
                                        supply1 = True

                                        StrLandEnemySupply(destinationarea) = StrLandEnemySupply(a)  'determine value
                                    End If
                                End If
                                ' A sea step is taken only where the land border entry is 0, a sea
                                ' border entry exists, and the current area carries the 9999
                                ' label, so sea hops start only from land directly connected to a
                                ' source.
                                If AreaSupplyBorder(a, b) = 0 And AreasupplyborderSea(a, b) > 0 And StrLandEnemySupply(a) = 9999 And a <> destinationarea Then

                                    destinationarea = AreasupplyborderSea(a, b)
                                    If GetRegime(AreaOwner(destinationarea)) = d And atemp2(destinationarea) = 0 Then

                                        atemp2(destinationarea) = atemp2(a) + 1
                                        supply1 = True
                                        ' Example: an area reached over sea 3 is labelled 3, and
                                        ' its land neighbours then copy 3.
                                        ' GetStrategyScore_MoveEnemy only moves strength between
                                        ' areas with equal labels.
                                        StrLandEnemySupply(destinationarea) = AreaSeaConnectSeaNumber(a, destinationarea)  'determine value
                                    End If
                                End If
                            Next b
                        End If
                    Next a
                End While

            End If


        Next ur
        '******************************************************
        'second EnemySupply calculation (regime method)
        '*****

        For c = 0 To AreaCount
            ' StrLandEnemySupply is not cleared here, so the first pass's labels survive for later
            ' routines.
            atemp(c) = 0
            atemp2(c) = 0
            EnemySupply(c) = 0
        Next c
        ' Second pass: a single EnemySupply = 1 mark for all enemy regimes. Steps follow
        ' AreaSupplyBorderEither entries that have a narrow border or a shared sea.
        For ur = 0 To game.Data.RegimeCounter
            ' Here the skip test compares game.Data.Turn with the index ur directly.
            If game.Data.Turn <> ur Then
                OpGroup = -1
                d = GetRegime(ur)
                If game.Data.RuleVar(335) > 0 Then
                    supply1 = False
                    For c = 0 To 3
                        If game.Data.RegimeObj(d).RegimeSlot(game.Data.RuleVar(335) + 3 + c * 4) > 0 And game.Data.RegimeObj(d).RegimeSlot(game.Data.RuleVar(335) + 0 + c * 4) > -1 Then
                            supplyarea = AreaMatrixWide(game.Data.RegimeObj(d).RegimeSlot(game.Data.RuleVar(335) + 0 + c * 4), game.Data.RegimeObj(d).RegimeSlot(game.Data.RuleVar(335) + 1 + c * 4))
                            If supplyarea > 0 AndAlso GetRegime(AreaOwner(supplyarea)) = d Then
                                supply1 = True
                                atemp2(supplyarea) = 1
                                EnemySupply(supplyarea) = 1
                            End If
                            supplyarea = 0
                        End If
                    Next c
                Else
                    If game.Data.Turn <> ur Then
                        For c = 0 To AreaCount
                            If IsAreaSupplySource(c, ur) Then
                                supply1 = True
                                atemp2(c) = 1
                                EnemySupply(c) = 1
                            End If
                        Next c
                    End If
                End If
                'Enemy Supply
                supplyarea = 0
                While supply1 = True
                    supply1 = False
                    supplyarea = supplyarea + 1
                    For a = 1 To AreaCount
                        If atemp2(a) = supplyarea Then
                            For b = 0 To AreaSupplyBorderCount(a)
                                destinationarea = AreaSupplyBorderEither(a, b)

                                ' AndAlso stops the test before the ownership check when the area
                                ' is its own neighbour or has no connection.
                                If (AreaNarrowBorder(a, destinationarea) > 0 Or AreaSeaConnect(a, destinationarea)) And a <> destinationarea AndAlso (GetRegime(AreaOwner(destinationarea)) = d And atemp2(destinationarea) = 0) Then
                                    atemp2(destinationarea) = atemp2(a) + 1
                                    supply1 = True
                                    EnemySupply(destinationarea) = 1
                                End If

                            Next b
                        End If
                    Next a
                End While

            End If
        Next ur
        ' For each area with enemy strength, EnemySupplyGone counts consecutive calls without
        ' enemy supply and is reset to 0 once supply returns. From the second such call on,
        ' AreaEnemy halves on every call. Example: 1000 stays 1000 on the first call, then becomes
        ' 500, then 250. Areas without enemy strength keep their counter unchanged.
        For c = 0 To AreaCount
            If AreaEnemy(c) > 0 Then
                If EnemySupply(c) = 0 Then
                    EnemySupplyGone(c) += 1
                    If EnemySupplyGone(c) > 1 Then
                        AreaEnemy(c) = 0.5 * AreaEnemy(c)
                    End If
                Else
                    EnemySupplyGone(c) = 0
                End If

            End If


        Next c

    End Sub
    ''' <summary>
    ''' Flood-fills supply for the regime whose turn it is, setting FriendlySupply to 1 on every
    ''' reachable own area. When tround &gt; 0, it cuts CorpsTempStrength for corps left outside
    ''' supply. When tlog is True, it logs each area's flag.
    ''' </summary>
    Sub GetStrategyScore_FriendlySupply(ByVal tlog As Boolean, ByVal tround As Integer)
        If tlog = True Then
            AddLog("")
            AddLog("FRIENDLY SUPPLY")
            AddLog("")
        End If
        Dim c As Integer, a As Integer, supplyarea As Integer, b As Integer, ua As Integer, supply1 As Boolean, destinationarea As Integer
        For a = 0 To AreaCount
            atemp(a) = 0
            FriendlySupply(a) = 0
        Next a
        ' ReDim without Preserve resizes atemp2 and zeroes it, clearing the rings left by the
        ' enemy pass.
        ReDim atemp2(AreaCount)

        'Friendly supply
        If game.Data.RuleVar(335) > 0 Then
            'LOOK AT PLAYER SUPPLY SOURCES
            supply1 = False
            For c = 0 To 3
                ' Uses the same four-group slot layout as the enemy pass, read from the current
                ' regime's slots.
                If game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot(game.Data.RuleVar(335) + 3 + c * 4) > 0 AndAlso game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot(game.Data.RuleVar(335) + 0 + c * 4) > -1 Then
                    supplyarea = AreaMatrixWide(game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot(game.Data.RuleVar(335) + 0 + c * 4), game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot(game.Data.RuleVar(335) + 1 + c * 4))
                    If supplyarea > 0 AndAlso (supplyarea > 0 And GetRegime(AreaOwner(supplyarea)) = GetGameDataTurn()) Then
                        supply1 = True
                        atemp2(supplyarea) = 1
                        FriendlySupply(supplyarea) = 1
                    End If
                    supplyarea = 0
                End If
            Next c
        Else
            'GET STANDARD SUPPLY SOURCES
            For c = 0 To AreaCount
                ' Standard sources are tested against game.Data.Turn.
                If IsAreaSupplySource(c, game.Data.Turn) Then
                    supply1 = True
                    atemp2(c) = 1
                    FriendlySupply(c) = 1
                End If
            Next c
        End If
        'Friendly supply
        While supply1 = True
            supply1 = False
            supplyarea = supplyarea + 1
            For a = 1 To AreaCount
                If atemp2(a) = supplyarea Then
                    For b = 0 To AreaSupplyBorderCount(a)
                        destinationarea = AreaSupplyBorderEither(a, b)
                        ' AndAlso skips the border and sea checks for areas already stamped. Only
                        ' areas owned by the current regime are then entered.
                        If atemp2(destinationarea) = 0 AndAlso ((AreaNarrowBorder(a, destinationarea) > 0 Or AreaSeaConnect(a, destinationarea)) And Not (a = destinationarea)) Then
                            'CONTINUE WITH CURRENT PLAYER
                            If GetRegime(AreaOwner(destinationarea)) = GetGameDataTurn() Then
                                atemp2(destinationarea) = atemp2(a) + 1
                                supply1 = True
                                FriendlySupply(destinationarea) = 1
                            End If
                        End If
                    Next b
                End If
            Next a
        End While

        ' A corps outside supply is exempt if its target is a supplied area. Otherwise tround 1
        ' leaves strength unchanged, tround 2 multiplies it by 0.66, tround 3 by 0.5, and later
        ' rounds by 0.33. Example: 900 becomes 594 in round 2.
        If tround > 0 Then
            'DECREASE TEMP STRENGTH IF NO FRIENDLY SUPPLY
            For a = 0 To GroupCounter
                supply1 = False
                If FriendlySupply(CorpsLoc(a)) = 0 AndAlso CorpsTarget(a) > 0 AndAlso FriendlySupply(CorpsTarget(a)) = 1 Then
                    supply1 = True
                End If
                If supply1 = False Then
                    If tround < 2 Then
                    ElseIf tround = 2 Then
                        If FriendlySupply(CorpsLoc(a)) = 0 Then
                            CorpsTempStrength(a) = CorpsTempStrength(a) * 0.66
                        End If
                    ElseIf tround = 3 Then
                        If FriendlySupply(CorpsLoc(a)) = 0 Then
                            CorpsTempStrength(a) = CorpsTempStrength(a) * 0.5
                        End If
                    Else
                        If FriendlySupply(CorpsLoc(a)) = 0 Then
                            CorpsTempStrength(a) = CorpsTempStrength(a) * 0.33
                        End If
                    End If
                Else
                    ' Exempt corps keep their current strength.
                    If tround < 3 Then
                        Continue For
                    End If
                    If tround = 2 AndAlso FriendlySupply(CorpsLoc(a)) = 0 Then
                        CorpsTempStrength(a) = CorpsTempStrength(a) * 0.8
                    End If
                End If
            Next a
        End If

        ' Logs each area's name with its 0/1 supply flag.
        If tlog = True Then
            For c = 1 To AreaCount
                AddLog(GetAreaName(c, True) + " = " + FriendlySupply(c).ToString)
            Next c
        End If

    End Sub
    ''' <summary>
    ''' Raises entrenchment of supplied enemy areas when attacking. It then applies each TempTroops
    ''' entry: kind 1 adds projected enemy reinforcements, kind 2 spreads friendly reinforcements
    ''' over the nearest corps, and kind 3 records own negative power per area.
    ''' </summary>
    Sub GetStrategyScore_TroopsPlace(ByVal round As Integer, ByVal makelog As Boolean)
        Dim value As Integer, area As Integer, ua As Integer, X As Integer, Y As Integer, value2 As Integer
        Dim ic As Integer, shortestdistance As Integer, shortestcorps As Integer
        Dim countshortest As Integer, uf As Integer

        For ua = 1 To AreaCount
            ' StrAreaNegPow is cleared on every call, so only this call's kind-3 entries count.
            StrAreaNegPow(ua) = 0
            ' Example: with Attacker True, a supplied enemy area at entrenchment 180 rises to 220,
            ' which is capped to 200.
            If AreaEnemy(ua) > 0 And Attacker = True AndAlso EnemySupply(ua) > 0 Then
                StrAreaEntrench(ua) += 40
                If StrAreaEntrench(ua) > 200 Then
                    StrAreaEntrench(ua) = 200
                End If
            End If
        Next ua


        'TROOPS PLACE  1=enemy reinforcements, 2= friendly reinforcements, 3 = own negative power

        For ic = 0 To TempTroops.Counter
            X = TempTroops.Data1(ic)
            Y = TempTroops.Data2(ic)
            If X > -1 And Y > -1 Then
                area = AreaMatrixWide(X, Y)
                If area > -1 AndAlso AreaOwner(area) > -1 Then
                    ' Kind 1 applies only where the hex's area belongs to a regime other than the
                    ' current one.
                    If TempTroops.Data3(ic) = 1 And AreaOwner(area) > -1 And GetRegime(AreaOwner(area)) <> GetGameDataTurn() Then
                        value = TempTroops.Data4(ic)
                        If value > 0 Then
                            If makelog = True Then AddLog(GetAreaName(area, True) + " RECEIVES " & Str(value) & " REINFORCEMENTS (1PROJECTED)")
                            ' Weighted average in which the new troops count with entrenchment 1.
                            ' Example: 300 strength at 100 plus 100 reinforcements gives (30000 +
                            ' 100) / 400, about 75.
                            StrAreaEntrench(area) = ((AreaEnemy(area) * StrAreaEntrench(area)) + value) / (AreaEnemy(area) + value)
                            AreaEnemy(area) = AreaEnemy(area) + value
                            AreaStartEnemy(area) = AreaStartEnemy(area) + value
                        End If
                    ElseIf TempTroops.Data3(ic) = 2 And AreaOwner(area) > -1 And GetRegime(AreaOwner(area)) = GetGameDataTurn() And game.Data.RegimeObj(GetRegime(AreaOwner(area))).AIPower(0).Value(X, Y) > 0 Then
                        ' Nearest-corps score: steps from the corps to the area (0 if already
                        ' there), plus 9 when GroupType > 5, plus 3 when the corps' target has no
                        ' enemy strength. Example: a corps 2 steps away with GroupType 7 scores
                        ' 11. The lowest score wins.
                        shortestdistance = 999
                        shortestcorps = -1
                        For uf = 0 To GroupCounter
                            If CorpsLoc(uf) = area Then
                                value = 0
                            Else
                                value = AreaSteps(CorpsLoc(uf), area)
                            End If
                            If GroupType(uf) > 5 Then
                                value += 9
                            End If
                            If CorpsTarget(uf) > -1 AndAlso AreaEnemy(CorpsTarget(uf)) <= 0 Then
                                value += 3
                            End If
                            If value < shortestdistance Then
                                shortestdistance = value
                                shortestcorps = uf
                            End If
                        Next uf
                        'locate how many equal nearest. Each is given an equal reinforcement
                        countshortest = 0
                        ' Counts the corps tied at the best score. The share is Data4 /
                        ' countshortest, and it is handed out in the next loop.
                        For uf = 0 To GroupCounter
                            If CorpsLoc(uf) = area Then
                                value = 0
                            Else
                                value = AreaSteps(CorpsLoc(uf), area)
                            End If
                            If CorpsTarget(uf) > -1 AndAlso AreaEnemy(CorpsTarget(uf)) <= 0 Then
                                value += 3
                            End If
                            If GroupType(uf) > 5 Then
                                value += 9
                            End If
                            If value = shortestdistance Then
                                countshortest += 1
                            End If
                        Next uf
                        If shortestcorps > -1 Then
                            'reinforcements
                            value = TempTroops.Data4(ic)
                            If value > 0 Then
                                ' Only tied corps with CorpsPowerLeft > 0 receive a share, while
                                ' the divisor counts all tied corps.
                                For uf = 0 To GroupCounter
                                    If CorpsPowerLeft(uf) > 0 Then
                                        If CorpsLoc(uf) = area Then
                                            value2 = 0
                                        Else
                                            value2 = AreaSteps(CorpsLoc(uf), area)
                                        End If
                                        If CorpsTarget(uf) > -1 AndAlso AreaEnemy(CorpsTarget(uf)) <= 0 Then
                                            value2 += 3
                                        End If
                                        If GroupType(uf) > 5 Then
                                            value2 += 9
                                        End If
                                        If value2 = shortestdistance Then
                                            shortestcorps = uf
                                            If makelog = True Then AddLog(GroupName(shortestcorps) + " RECEIVES " & Str(CInt(value / countshortest)) & " REINFORCEMENTS (2PROJECTED)")
                                            ' New troops dilute entrenchment as if they had none.
                                            ' Example: strength 600 at entrenchment 50 plus a
                                            ' share of 200 gives 600*50/800 = 37.5. CorpsPowerLeft
                                            ' is reduced by the same share.
                                            CorpsEntrench(shortestcorps) = (CorpsTempStrength(shortestcorps) * CorpsEntrench(shortestcorps)) / (CorpsTempStrength(shortestcorps) + CInt(value / countshortest))
                                            CorpsTempStrength(shortestcorps) = CorpsTempStrength(shortestcorps) + CInt(value / countshortest)
                                            corpsstartStrength(shortestcorps) = corpsstartStrength(shortestcorps) + CInt(value / countshortest)
                                            CorpsPowerLeft(shortestcorps) = CorpsPowerLeft(shortestcorps) - CInt(value / countshortest)
                                        End If
                                    End If
                                Next uf
                            End If
                        End If
                    ElseIf TempTroops.Data3(ic) = 3 And AreaOwner(area) > -1 And GetRegime(AreaOwner(area)) = GetGameDataTurn() And game.Data.RegimeObj(GetRegime(AreaOwner(area))).AIPower(0).Value(X, Y) < 0 Then
                        value = TempTroops.Data4(ic)
                        If makelog = True Then AddLog(GetAreaName(area, True) & " GETS" & Str(Math.Abs(value)) & " NEGATIVE POWER.")
                        ' Assignment rather than addition, so the last kind-3 entry for an area
                        ' decides its value.
                        StrAreaNegPow(area) = Math.Abs(value)

                    End If
                End If
            End If
        Next ic
    End Sub
    ''' <summary>
    ''' Scans every hex from 0 to MapWidth by 0 to MapHeight inclusive. It reads the AIPower(0)
    ''' value at that hex from the regime owning the hex's area. A positive value on another
    ''' regime's area becomes a kind-1 entry, a positive value on an own area becomes kind 2, and a
    ''' negative value on an own area becomes kind 3. Negative values on enemy areas are ignored.
    ''' </summary>
    Sub GetStrategyScore_Prepare_TroopsPlace()
        Dim counter As Integer, ua As Integer, b As Integer, c As Integer, ub As Integer, area As Integer, e As Integer, uc As Integer, ud As Integer, ue As Integer, uf As Integer
        ' A fresh list on every call, so entries from earlier calls never carry over.
        TempTroops = New SimpleList
        For b = 0 To game.Data.MapObj(0).MapWidth
            For c = 0 To game.Data.MapObj(0).MapHeight
                area = AreaMatrixWide(b, c)
                If area > -1 AndAlso AreaOwner(area) > -1 Then
                    If AreaOwner(area) > -1 And GetRegime(AreaOwner(area)) <> GetGameDataTurn() Then
                        e = game.Data.RegimeObj(GetRegime(AreaOwner(area))).AIPower(0).Value(b, c)
                        If e > 0 Then
                            ' enemy reinforcements are added here
                            counter += 1
                            TempTroops.Add(counter, 1, b, c, 1, e, 0, True, False)
                        End If
                    ElseIf AreaOwner(area) > -1 And GetRegime(AreaOwner(area)) = GetGameDataTurn() And game.Data.RegimeObj(GetRegime(AreaOwner(area))).AIPower(0).Value(b, c) > 0 Then
                        e = game.Data.RegimeObj(GetRegime(AreaOwner(area))).AIPower(0).Value(b, c)
                        ' friendly reinforcements are added here
                        If e > 0 Then
                            counter += 1
                            TempTroops.Add(counter, 1, b, c, 2, e, 0, True, False)
                        End If
                    ElseIf AreaOwner(area) > -1 And GetRegime(AreaOwner(area)) = GetGameDataTurn() And game.Data.RegimeObj(GetRegime(AreaOwner(area))).AIPower(0).Value(b, c) < 0 Then
                        ' own negative power is added here
                        e = game.Data.RegimeObj(GetRegime(AreaOwner(area))).AIPower(0).Value(b, c)
                        counter += 1

                        ' Stores the magnitude, so Data4 is always positive for kind 3.
                        TempTroops.Add(counter, 1, b, c, 3, Math.Abs(e), 0, True, False)
                    End If
                End If
            Next c
        Next b
    End Sub
    ''' <summary>
    ''' For each corps starting in the current area group, it looks up the corps' planned path in
    ''' straty, whose Data1 to Data5 are successive areas. It sets CorpsTarget, tallies HQ agreement
    ''' in round 1, adjusts entrenchment and adds move progress.
    ''' </summary>
    Sub GetStrategyScore_CorpsTarget(ByRef straty As SimpleList, ByVal round As Integer, ByVal makelog As Boolean)
        'find target that is closest to each corps (some corps may not be used)
        Dim a As Integer, b As Integer, c As Integer, ua As Integer, e As Integer, f As Integer, g As Integer
        Dim corpshq As Integer
        For a = 0 To GroupCounter
            If CurrentAreaGroup = AreaGroup(CorpsStartLoc(a)) Then
                ' Target stays 0 when straty has no entry for this corps.
                CorpsTarget(a) = 0
                c = straty.FindNr(a, -1, -1, -1, -1, -1)
                If c > -1 Then
                    e = 0
                    f = 0
                    g = 0
                    '*** NEXTTARGET = e , HOLD FOR MOVING NEXT TURN = f, Hold fot moving 2 turn ahead = g
                    '*** determine target for this turn
                    If CorpsMove(a) = 1 Then
                        e = straty.Data1(c)
                        f = CorpsStartLoc(a)
                        g = -1
                    End If
                    If CorpsMove(a) = 2 Then
                        e = straty.Data2(c)
                        f = straty.Data1(c)
                        g = CorpsStartLoc(a)
                    End If
                    If CorpsMove(a) = 3 Then
                        e = straty.Data3(c)
                        f = straty.Data2(c)
                        g = straty.Data1(c)
                    End If
                    If CorpsMove(a) = 4 Then
                        e = straty.Data4(c)
                        f = straty.Data3(c)
                        g = straty.Data2(c)
                    End If
                    If CorpsMove(a) = 5 Then
                        e = straty.Data5(c)
                        f = straty.Data4(c)
                        g = straty.Data3(c)
                    End If
                    If f = e Then
                        e = -1
                    End If
                    If g = f Then
                        e = -1
                    End If
                    CorpsTarget(a) = e
                    f = 0
                    corpshq = TempGroupHQ(a)
                    ' Checked only in round 1 for corps with CorpsMove 1 whose HQ has an attack or
                    ' defend order no greater than AreaCount. The pick counts as the same when the
                    ' HQ's attack area equals the target, the HQ has no attack area, its followup
                    ' equals the target, or its attack area is already owned by the current
                    ' regime.
                    If ((corpshq > -1 And round = 1) AndAlso (game.Data.UnitObj(corpshq).AIAttack > -1 Or game.Data.UnitObj(corpshq).AIDefend > -1)) AndAlso (CorpsMove(a) = 1 And game.Data.UnitObj(corpshq).AIAttack <= AreaCount And game.Data.UnitObj(corpshq).AIDefend <= AreaCount) Then

                        c = 0
                        If game.Data.UnitObj(corpshq).AIAttack = CorpsTarget(a) Then
                            c = 1
                        ElseIf game.Data.UnitObj(corpshq).AIAttack = -1 Then
                            c = 1
                        ElseIf game.Data.UnitObj(corpshq).AIFollowup = CorpsTarget(a) Then
                            c = 1
                        End If
                        If game.Data.UnitObj(corpshq).AIAttack > -1 AndAlso GetRegime(AreaOwner(game.Data.UnitObj(corpshq).AIAttack)) = GetGameDataTurn() Then
                            c = 1
                        End If
                        If c = 1 Then
                            If makelog = True Then
                                AddLog(GroupName(a) + " IS SAME")
                            End If
                            StrConsistSame += 1
                        End If
                        If c = 0 Then
                            If makelog = True Then AddLog(GroupName(a) + " IS DIFFERENT")
                            StrConsistDifferent += 1
                        End If
                    End If

                    'Entrench if no target
                    If CorpsTarget(a) <= 0 And Attacker = False Then
                        CorpsEntrench(a) += 15
                        If CorpsEntrench(a) > 100 Then
                            CorpsEntrench(a) = 100
                        End If
                    End If


                    'entrench if target already own
                    If CorpsMove(a) > 0 And CorpsTarget(a) > 0 Then
                        If GetRegime(AreaOwner(CorpsTarget(a))) = GetGameDataTurn() Then
                            If CorpsStance(a) = 2 Then
                                'load
                                CorpsMoveProgress(a) += Math.Max(2, CInt(GetAverageHexSpeedofCorpsUnit(a, True) * 0.33))
                            Else
                                'overloaded
                                CorpsMoveProgress(a) += Math.Max(3, GetAverageHexSpeedofCorpsUnit(a, True))

                                'reduce speed if behind enemy front
                                c = 0
                                For b = 1 To AreaCount
                                    If AreaBorder(b, CorpsTarget(a)) > 0 AndAlso GetRegime(AreaOwner(b)) = GetGameDataTurn() Then
                                        If GetAreaEnemyNeighbourCount(b) > 0 Then
                                            c += 1
                                        End If
                                    End If
                                Next b
                                If c = 0 Then
                                    CorpsMoveProgress(a) += Math.Min(2, CInt(GetAverageHexSpeedofCorpsUnit(a, True) / 3))
                                End If

                                'enfilade
                                If game.Data.RuleVar(811) > 0 Then
                                    CorpsMoveProgress(a) += CInt(game.Data.RuleVar(811) * Math.Max(5, GetAverageHexSpeedofCorpsUnit(a, True)))
                                End If

                            End If
                            CorpsEntrench(a) = 0
                        Else
                            ' An unowned target (regime -1) adds max(5, speed) plus half of it.
                            ' Example: speed 9 gives 9 + CInt(4.5) = 9 + 4 = 13, since CInt rounds
                            ' half to even. An enemy target adds max(4, speed) from the False
                            ' speed variant.
                            If GetRegime(AreaOwner(CorpsTarget(a))) = -1 Then
                                CorpsMoveProgress(a) += Math.Max(5, GetAverageHexSpeedofCorpsUnit(a, True))
                                CorpsMoveProgress(a) += CInt(Math.Max(5, GetAverageHexSpeedofCorpsUnit(a, True)) / 2)
                            Else
                                CorpsMoveProgress(a) += Math.Max(4, GetAverageHexSpeedofCorpsUnit(a, False))
                            End If
                            CorpsEntrench(a) = 0
                        End If
                    End If
                    If makelog = True Then
                        AddLog(GroupName(a) + " ENTRENCH = " & Str(CorpsEntrench(a)))
                    End If
                End If
            End If
        Next a


    End Sub
    ''' <summary>
    ''' Simulates how enemy strength redistributes among enemy-supplied areas of the current area
    ''' group. The first phase runs for a defender or after round 2 and moves strength toward
    ''' same-owner areas with more enemy neighbours. The second phase pushes strength from rear
    ''' areas without friendly neighbours to same-network areas that have them, in proportion to
    ''' AreaFuzzyVP.
    ''' </summary>
    Sub GetStrategyScore_MoveEnemy(ByVal round As Integer, ByVal makelog As Boolean)

        'local variables
        Dim a As Integer, value As Integer, ua As Integer, value2 As Integer, b As Integer, ub As Integer, enemymove As Integer
        Dim uc As Integer, ud As Integer, c As Integer
        Dim e As Single
        Dim areaenemyswitch() As Integer
        Dim areaenemyneighbours() As Integer
        Dim areafriendlyneighbours() As Integer
        ' Neighbour counts and the switch pool (a third of each supplied area's strength) are
        ' computed once, before any move.
        ReDim areaenemyswitch(AreaCount), areaenemyneighbours(AreaCount), areafriendlyneighbours(AreaCount)

        For a = 1 To AreaCount
            If AreaGroup(a) = CurrentAreaGroup Then
                If EnemySupply(a) = 1 Then
                    areaenemyswitch(a) = CInt(AreaEnemy(a) * 0.33)
                    areaenemyneighbours(a) = GetAreaEnemyNeighbourCountFuzzyVP(a)
                    areafriendlyneighbours(a) = GetAreaFriendlyNeighbourCount2(a)
                End If
            End If
        Next a

        If Attacker = False Or round > 2 Then
            'MOVE ENEMY STRENGTH TO AREAS WITH MORE ENEMY NEIGHBOURS
            For a = 1 To AreaCount
                If AreaGroup(a) = CurrentAreaGroup Then
                    If GetRegime(AreaOwner(a)) <> GetGameDataTurn() And EnemySupply(a) = 1 And AreaEnemy(a) > 0 Then

                        value = areaenemyneighbours(a)
                        If value > 0 Then
                            For b = 1 To AreaCount

                                'ENEMY
                                If AreaGroup(b) = CurrentAreaGroup AndAlso (Attacker = False Or Meeting = True Or (AreaBroadBorder(a, b) > 0 And AreaBroadBorder(a, b) < 99)) AndAlso (GetRegime(AreaOwner(b)) <> GetGameDataTurn() And AreaOwner(b) = AreaOwner(a) And EnemySupply(b) = 1 And StrLandEnemySupply(b) = StrLandEnemySupply(a)) AndAlso areaenemyneighbours(b) > areaenemyneighbours(a) Then
                                    ' Moves only if the receiver is short by more than 300*(1 +
                                    ' RuleVar(828)) against the source scaled by the neighbour
                                    ' ratio. Example: source 3000 with pool 990, neighbours 2
                                    ' versus 4, receiver 1000: 1300 < 6000, so 198 moves and the
                                    ' pool drops to 792.
                                    e = areaenemyneighbours(b) / value
                                    If AreaEnemy(b) + (300 * (1 + game.Data.RuleVar(828))) < CInt(AreaEnemy(a) * e) Then
                                        c = CInt(areaenemyswitch(a) * 0.2)
                                        If game.Data.RuleVar(828) > 0 Then c = c / game.Data.RuleVar(828)
                                        ' Math.Max(1, ...) keeps the divisor above zero when the
                                        ' receiver has no strength.
                                        StrAreaEntrench(b) = ((AreaEnemy(b) * StrAreaEntrench(b)) + c) / Math.Max(1, AreaEnemy(b) + c)
                                        AreaEnemy(b) = AreaEnemy(b) + c
                                        areaenemyswitch(a) -= c
                                        AreaEnemy(a) = AreaEnemy(a) - c
                                        If makelog = True Then AddLog("ENEMY AREA " & GetAreaName(a, True) & " TRANSFER TO " & GetAreaName(b, True) & " " & Str(c) & " pts")
                                    End If
                                End If
                            Next b
                        End If
                    End If
                End If
            Next a
        End If

        'FRIENDLY VOLUME IF ENEMY CONCENTRATION
        For a = 1 To AreaCount
            ' Only supplied areas that are neither own nor allied to the current regime act as
            ' sources.
            If AreaGroup(a) = CurrentAreaGroup And EnemySupply(a) = 1 AndAlso GetRegime(AreaOwner(a)) <> GetGameDataTurn() AndAlso game.HandyFunctionsObj.IsAlliedOrSelf(AreaOwner(a), GetGameDataTurn(), False) = False Then

                value = areafriendlyneighbours(a)
                ' value2 totals AreaFuzzyVP over the candidate receivers: 1 to 98 steps away, same
                ' network label, with friendly neighbours, and either a defender, a meeting,
                ' RuleVar(830) = 1, or higher VP than the source.
                If value = 0 And AreaEnemy(a) > 0 Then
                    value2 = 0
                    For c = 1 To AreaCount

                        If (AreaGroup(c) = CurrentAreaGroup And a <> c) AndAlso (AreaSteps(a, c) > 0 And AreaSteps(a, c) < 99 And (Attacker = False Or (Meeting = True Or game.Data.RuleVar(830) = 1) Or AreaFuzzyVP(c) > AreaFuzzyVP(a))) AndAlso (EnemySupply(c) = 1 And StrLandEnemySupply(c) = StrLandEnemySupply(a)) AndAlso areafriendlyneighbours(c) > 0 Then
                            value2 += AreaFuzzyVP(c)
                        End If
                    Next c
                    If value2 > 0 Then
                        ' Each receiver's share is a fraction of the source's current strength
                        ' times VP / value2. Because the source shrinks as earlier receivers take
                        ' their share, later ones get less. Example: a defender in round 3 with
                        ' 1000 strength and VPs of 30 and 10 gives 750, then 62.
                        For c = 1 To AreaCount
                            If (AreaGroup(c) = CurrentAreaGroup And a <> c And EnemySupply(c) = 1) AndAlso (AreaSteps(a, c) > 0 And AreaSteps(a, c) < 99 And (Attacker = False Or (Meeting = True Or game.Data.RuleVar(830) = 1) Or AreaFuzzyVP(c) > AreaFuzzyVP(a))) Then
                                If game.HandyFunctionsObj.IsAlliedOrSelf(AreaOwner(c), AreaOwner(a), False) = True And StrLandEnemySupply(c) = StrLandEnemySupply(a) AndAlso areafriendlyneighbours(c) > 0 Then
                                    ' An attacker moves 20% only after round 2 and never more than
                                    ' the source has left. A defender moves 66% up to round 2 and
                                    ' 100% later.
                                    If Attacker = True Then
                                        If round > 2 Then
                                            enemymove = Int(AreaEnemy(a) * 0.2) * (AreaFuzzyVP(c) / value2)
                                            If game.Data.RuleVar(828) > 0 Then enemymove = enemymove / game.Data.RuleVar(828)
                                            If enemymove > 0 And enemymove <= AreaEnemy(a) Then
                                                StrAreaEntrench(c) = ((AreaEnemy(c) * StrAreaEntrench(c)) + enemymove) / (AreaEnemy(c) + enemymove)
                                                AreaEnemy(c) = AreaEnemy(c) + enemymove
                                                AreaEnemy(a) = AreaEnemy(a) - enemymove
                                            End If
                                        End If
                                    Else
                                        If round <= 2 Then
                                            enemymove = Int(AreaEnemy(a) * 0.66) * (AreaFuzzyVP(c) / value2)
                                            If game.Data.RuleVar(828) > 0 Then enemymove = enemymove / game.Data.RuleVar(828)
                                            If enemymove > 0 Then
                                                StrAreaEntrench(c) = ((AreaEnemy(c) * StrAreaEntrench(c)) + enemymove) / (AreaEnemy(c) + enemymove)
                                                AreaEnemy(c) = AreaEnemy(c) + enemymove
                                                AreaEnemy(a) = AreaEnemy(a) - enemymove
                                            End If
                                        Else
                                            enemymove = Int(AreaEnemy(a) * 1) * (AreaFuzzyVP(c) / value2)
                                            If game.Data.RuleVar(828) > 0 Then enemymove = enemymove / game.Data.RuleVar(828)
                                            If enemymove > 0 Then
                                                StrAreaEntrench(c) = ((AreaEnemy(c) * StrAreaEntrench(c)) + enemymove) / (AreaEnemy(c) + enemymove)
                                                AreaEnemy(c) = AreaEnemy(c) + enemymove
                                                AreaEnemy(a) = AreaEnemy(a) - enemymove
                                            End If
                                        End If
                                    End If
                                End If
                                ' Clamps the source at 0 after each receiver, because rounding can
                                ' overshoot.
                                If AreaEnemy(a) < 0 Then
                                    AreaEnemy(a) = 0
                                End If
                            End If
                        Next c
                    End If
                End If
            End If
        Next a
    End Sub

End Class
