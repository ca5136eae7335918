' Scores a candidate AI plan for the current regime and picks areas for it, working from per-area
' arrays (AreaCenter, AreaOwner, AreaGroup, AreaBorder and others) and per-group arrays
' (CorpsStrength, CorpsLoc, GroupType and others) that are filled elsewhere, filtered mostly by
' CurrentAreaGroup. GetStartArea takes a group's road-hex anchor from GetAverageCorpsUnitCoord,
' then falls back to GetClosestAreaThroughSupply, which walks the supply came-from chains. The
' strategy score functions compare start and current strength or ownership, and
' GetStrategyScoreForVP reads TempTotVP and TempCurVP, so those must be set before it runs.
' SetRandomAreaNeighbour_new must run before GetRandomAreaNeighbourFromPreSet_new, because it
' sizes and fills the neighbour tables. The other random pickers count their candidates in one
' pass and fetch the chosen one in a second pass.
Imports System.Math
Partial Public Class NewAIClass

    ''' <summary>
    ''' Total VP used as the divisor in GetStrategyScoreForVP. Nothing here assigns it, so it has to
    ''' be set before that function is called, and a value of 0 makes the VP score return 0.
    ''' </summary>
    Public TempTotVP As Integer
    ''' <summary>
    ''' Current VP. GetStrategyScoreForVP reads it into CurVP. It must be assigned by the caller
    ''' before scoring.
    ''' </summary>
    Public TempCurVP As Integer

    ''' <summary>
    ''' Used as a plain multiplier of 20 on the VP score when an attacking AI reaches the victory
    ''' threshold in GetStrategyScoreForVP.
    ''' </summary>
    Private Const STRATEGY_MOVEDIVIDER As Int32 = 20

    '-------------------------------------------------------------------------

    Public Function GetAverageCorpsUnitCoord(grp As Integer, Optional ByVal CatOnly As Integer = -1, Optional ByVal ReturnRoadHex As Boolean = False) As Coordinate
        Dim tPP As Integer
        Dim cc As Integer
        Dim AvgTotX As Integer
        Dim AvgTotY As Integer
        Dim TotPp As Integer
        Dim PP As Integer
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer

        Dim sl As New SimpleList()

        ' First pass builds a power-weighted centroid from units that are not predefined, belong
        ' to the current regime and to the group, are on the map (X > -1), and match TempCategory
        ' when CatOnly is not -1. For example, a unit at (10,4) with 100 power and one at (14,8)
        ' with 300 power give x = 5200/400 = 13 and y = 2800/400 = 7.
        cc = 0
        TotPp = 0
        AvgTotX = 0
        AvgTotY = 0
        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).PreDef = -1 AndAlso GetRegime(game.Data.UnitObj(i).Regime) = GetGameDataTurn() And game.Data.UnitObj(i).AIGroup = grp And game.Data.UnitObj(i).X > -1 AndAlso (game.Data.UnitObj(i).TempCategory = CatOnly Or CatOnly = -1) Then
                PP = game.HandyFunctionsObj.GetPowerPtsAbsolute(i, False, True)
                ' HQs count with a fifth of their power, so they pull the centroid less. The
                ' division result is rounded back into the Integer.
                If game.Data.UnitObj(i).IsHQ Then PP = PP / 5
                AvgTotX = AvgTotX + (game.Data.UnitObj(i).X * PP)
                AvgTotY = AvgTotY + (game.Data.UnitObj(i).Y * PP)
                cc = cc + 1
                ' Records each counted unit's hex in Data1/Data2, so that after the centroid is
                ' known the answer can be snapped to a hex a unit really occupies.
                sl.Add(cc, 0, game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y, 0, 0, 0, True, False)
                TotPp = TotPp + PP
            End If
        Next

        Dim ReturnValue As Coordinate
        ' onmap is only set True by the road-hex branch. Callers that do not ask for a road hex,
        ' or for which no road hex is found, get onmap False even when x and y hold a valid unit
        ' hex.
        ReturnValue.onmap = False
        ' With no matching units, or only units with zero power, the result keeps the default x
        ' and y of the structure and onmap False.
        If TotPp = 0 Then Return ReturnValue
        If sl.Counter = -1 Then Return ReturnValue
        ReturnValue.x = AvgTotX / TotPp
        ReturnValue.y = AvgTotY / TotPp
        ' Weights each unit hex by its Distance to the centroid. After the sort, entry 0 becomes
        ' the anchor hex, replacing the averaged coordinate.
        For j = 0 To sl.Counter
            sl.Weight(j) = game.HandyFunctionsObj.Distance(sl.Data1(j), sl.Data2(j), 0, ReturnValue.x, ReturnValue.y, 0, 9999)
        Next
        sl.Sort()
        ReturnValue.x = sl.Data1(0)
        ReturnValue.y = sl.Data2(0)

        ' Second pass: among the same units, keeps only those standing on a hex with a road in any
        ' of its six directions, weighted by their distance to the anchor. The first entry after
        ' sorting is returned with onmap True. If there is none, the anchor is returned unchanged.
        If ReturnRoadHex Then
            sl = New SimpleList()
            cc = 0

            For i = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(i).PreDef = -1 AndAlso game.Data.UnitObj(i).AIGroup = grp And game.Data.UnitObj(i).X > -1 AndAlso GetRegime(game.Data.UnitObj(i).Regime) = GetGameDataTurn() AndAlso (game.Data.UnitObj(i).TempCategory = CatOnly Or CatOnly = -1) Then
                    tPP = 0
                    cc = cc + 1

                    For k = 0 To 5
                        If game.Data.MapObj(0).HexObj(game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y).RoadType(k) > -1 Then tPP = 1
                    Next
                    If tPP = 1 Then sl.Add(cc, game.HandyFunctionsObj.Distance(game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y, 0, ReturnValue.x, ReturnValue.y, 0, 9999), game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y, 0, 0, 0, True, False)
                End If
            Next
            If sl.Counter > -1 Then
                sl.Sort()
                ReturnValue.x = sl.Data1(0)
                ReturnValue.y = sl.Data2(0)
                ReturnValue.onmap = True
                Return ReturnValue
            End If
        End If
        Return ReturnValue

    End Function

    Public Function GetStrategyScoreForKillRatio() As Single
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim StrengthatStart As Integer = 0
        Dim StrengthNow As Integer = 0
        Dim EnemyatStart As Integer = 0
        Dim EnemyNow As Integer = 0
        Dim tPP As Integer

        ' Areas are indexed from 1, and index 0 is skipped. The loop totals the start and current
        ' enemy strength held in the area arrays.
        For k = 1 To AreaCount
            StrengthatStart = StrengthatStart + AreaStartEnemy(k)
            StrengthNow = StrengthNow + AreaEnemy(k)

        Next k

        ' Group indices run from 0 to GroupCounter inclusive. The loop totals each corps' start
        ' strength and current temporary strength.
        For k = 0 To GroupCounter
            tPP = 0
            If GroupType(k) > 5 Then
            End If

            EnemyatStart = EnemyatStart + corpsstartStrength(k)
            EnemyNow = EnemyNow + CorpsTempStrength(k)

        Next k

        ' Clamps both current totals to their start totals, so gains count as zero loss and the
        ' ratio never goes negative.
        If EnemyNow > EnemyatStart Then EnemyNow = EnemyatStart

        If StrengthNow > StrengthatStart Then StrengthNow = StrengthatStart
        ' The ratio is area strength lost over corps strength lost, with a denominator of at least
        ' 1. For example, area totals going from 1000 to 700 and corps totals from 500 to 400 give
        ' 300/100 = 3.
        Dim ReturnValue As Single = (StrengthatStart - StrengthNow) / Max(1.0F, EnemyatStart - EnemyNow)

        ' A ratio of exactly 0 (nothing destroyed) is turned into a neutral 1, and the result is
        ' capped at 4.
        If ReturnValue = 0 Then ReturnValue = 1
        If ReturnValue < 0.25 Then ReturnValue = ReturnValue
        If ReturnValue > 4 Then ReturnValue = 4.0!
        Return ReturnValue
    End Function

    Public Function GetStrategyScoreForEnemyLeft() As Single
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim StrengthatStart As Integer = 0
        Dim StrengthNow As Integer = 0
        Dim EnemyatStart As Integer = 0
        Dim EnemyNow As Integer = 0
        Dim tPP As Integer

        ' Sums the start and current enemy strength over all areas, from 1 to AreaCount.
        For k = 1 To AreaCount
            StrengthatStart = StrengthatStart + AreaStartEnemy(k)
            StrengthNow = StrengthNow + AreaEnemy(k)

        Next k
        ' With no enemy at the start the score is 1. If the enemy grew, the score is 0.
        If StrengthatStart = 0 Then Return 1
        If StrengthNow > StrengthatStart Then Return 0

        ' Gives the fraction of the starting enemy that is gone. For example, 800 at the start and
        ' 200 now give 1 - 0.25 = 0.75.
        Return 1 - CSng(StrengthNow / StrengthatStart)

    End Function

    Public Function GetStrategyScoreForUnusedCorps(makelog As Boolean) As Single


        Dim i As Integer

        Dim StrengthUsed As Integer = 0
        Dim StrengthNotUsed As Integer = 0

        ' Only groups whose current location's area belongs to CurrentAreaGroup are counted.
        For i = 0 To GroupCounter
            If AreaGroup(CorpsLoc(i)) <> CurrentAreaGroup Then Continue For
            Dim fAdd As Integer = 0
            If CorpsStrength(i) > CorpsTempStrength(i) Or GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(CorpsLoc(i)).x, AreaCenter(CorpsLoc(i)).y).Regime) <> GetGameDataTurn() Then
            End If
            If CorpsLoc(i) > 0 Then
                If GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(CorpsLoc(i)).x, AreaCenter(CorpsLoc(i)).y).Regime) <> GetGameDataTurn() Then

                End If
            End If
            If CorpsTarget(i) > 0 Then
                If GetRegime(AreaOwner(CorpsTarget(i))) <> GetGameDataTurn() Then

                End If
            End If


            ' A group counts as not used in three cases: it is an air type (GroupType above 5)
            ' with no temporary air strength, its temporary strength is below its full
            ' CorpsStrength, or its start location had no friendly supply.
            If GroupType(i) > 5 AndAlso CorpsTempAirStrength(i) <= 0 Then
                fAdd = 1
            End If

            If CorpsStrength(i) > CorpsTempStrength(i) Then
                fAdd = 1
            End If
            If StartFriendlySupply(CorpsStartLoc(i)) = 0 Then
                fAdd = 1
            End If

            ' Groups not used add their raw strength. Groups in use add their strength plus ten
            ' times their temporary air strength, which weighs air power heavily in the
            ' denominator.
            If fAdd = 1 Then
                StrengthNotUsed = StrengthNotUsed + CorpsStrength(i)
            Else

                ' Used air strength is weighted by 10.
                StrengthUsed += (1 * CorpsStrength(i)) + (CorpsTempAirStrength(i) * 10)

                If makelog Then AddLog(GroupName(i) & " IS NOT USED")

            End If

        Next

        ' The score is the share of strength that goes unused, with the denominator kept at least
        ' 1. For example, 200 unused and 600 used give 0.25. A result of 0 is replaced by 1.
        Dim ReturnValue As Single = StrengthNotUsed / Max(1, StrengthNotUsed + StrengthUsed)
        If ReturnValue = 0 Then ReturnValue = 1
        Return ReturnValue
    End Function

    Public Function GetStrategyScoreForVP(makelog As Boolean, round As Integer) As Integer

        Dim i As Integer
        Dim z As Integer
        Dim k As Integer

        Dim StrengthatStart As Integer
        Dim StrengthNow As Integer

        Dim tPP As Integer
        Dim tText As String
        Dim EnemyVP As Integer = 0
        Dim temp As Integer

        ' Copies the externally set VP totals. Every VP share below is divided by TotVP.
        Dim TotVP As Integer = TempTotVP
        Dim CurVP As Integer = TempCurVP

        Dim CurVPasScore As Integer = 0
        Dim extrascore As Integer = 0
        Dim LostAreas As Integer = 0

        Dim x As Integer
        Dim y As Integer

        Dim ma As Boolean

        ' When the total VP is 0, no meaningful share exists, so the function returns 0 before
        ' doing any work.
        If TotVP > 0 Then
            For i = 1 To AreaCount
                If AreaGroup(i) <> CurrentAreaGroup Then Continue For

                x = AreaCenter(i).x
                y = AreaCenter(i).y
                ' Areas whose center hex is currently held by another regime add their AI VP
                ' value, hex VP and extra VP to EnemyVP.
                If GetRegime(game.Data.MapObj(0).HexObj(x, y).Regime) <> GetGameDataTurn() Then

                    EnemyVP = EnemyVP + game.Data.RegimeObj(game.Data.Turn).AIVP(0).Value(x, y)
                    EnemyVP = EnemyVP + game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).VP
                    EnemyVP = EnemyVP + AreaExtraVP(i)
                End If

                ' When the plan assigns the area to us but its center hex is not ours yet, the
                ' area's VP share is scaled to 1000 and added. For example, 5 extra VP plus 10 hex
                ' VP with TotVP 300 gives 1000*(15/300) = 50 points.
                If GetRegime(AreaOwner(i)) = GetGameDataTurn() Then
                    If GetRegime(game.Data.MapObj(0).HexObj(x, y).Regime) <> GetGameDataTurn() Then

                        extrascore = 1000 * ((AreaExtraVP(i) + game.Data.RegimeObj(GetGameDataTurn()).AIVP(0).Value(x, y) + game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).VP) / TotVP)
                        CurVPasScore = CurVPasScore + extrascore

                        If makelog Then AddLog(GetAreaName(i, True) & " = + " & Str(extrascore) & " pts. (VP) ( Extra VP= " & Str(AreaExtraVP(i)) & ")")

                    End If
                ElseIf GetRegime(game.Data.MapObj(0).HexObj(x, y).Regime) = GetGameDataTurn() Then
                    ' The opposite case: the hex is ours now, but the plan gives the area away, so
                    ' the same scaled share is subtracted.
                    If GetRegime(AreaOwner(i)) <> GetGameDataTurn() Then
                        extrascore = 1000 * ((AreaExtraVP(i) + game.Data.RegimeObj(GetGameDataTurn()).AIVP(0).Value(x, y) + game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).VP) / TotVP)
                        CurVPasScore = CurVPasScore - extrascore
                        If makelog Then AddLog(GetAreaName(i, True) & " = - " & Str(extrascore) & " pts. (VP) ( Extra VP= " & Str(AreaExtraVP(i)) & ")")
                    End If

                End If

            Next
        Else
            Return 0
        End If
        ' Compares the planned area strength with the current enemy strength in the current area
        ' group, to get a 0..1 factor a.
        For k = 1 To AreaCount
            If AreaGroup(k) <> CurrentAreaGroup Then Continue For

            StrengthatStart = StrengthatStart + AreaStrength(k)
            StrengthNow = StrengthNow + AreaEnemy(k)

        Next k
        Dim a As Single = 0.0
        If StrengthatStart > 0 Then
            a = 1.0 - (StrengthNow / StrengthatStart)
        Else
            a = 0.0
        End If
        If a > 1.0 Then a = 1.0
        If a < 0 Then a = 0.0
        extrascore = 350 * (EnemyVP / Max(1, (TotVP - CurVP))) * a
        extrascore = 0
        Dim OurVP As Integer = 0
        ' OurVP is the hex VP of every area in the current group that the plan assigns to us. It
        ' is tested against the scenario thresholds below.
        For i = 1 To AreaCount
            If AreaGroup(i) <> CurrentAreaGroup Then Continue For

            x = AreaCenter(i).x
            y = AreaCenter(i).y

            If GetRegime(AreaOwner(i)) = GetGameDataTurn() Then
                OurVP = OurVP + game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).VP
            End If

        Next
        If makelog Then AddLog("Our AI has " & Str(OurVP) & " VP prognosed.")

        ' An attacking AI whose prognosed VP reaches RuleVar(266), when that rule is positive, has
        ' its VP score multiplied by 20, and ma marks the outcome as decided.
        If Attacker = True AndAlso game.Data.RuleVar(266) > 0 And OurVP >= game.Data.RuleVar(266) Then
            CurVPasScore *= STRATEGY_MOVEDIVIDER
            ma = True
            If makelog Then AddLog("CONSIDERED VICTORY *20")
        End If

        ' A defending AI with only one area group, whose prognosed VP falls to RuleVar(265) or
        ' below (when that rule is positive), loses 2000 points and is marked decided.
        If Attacker = False AndAlso game.Data.RuleVar(265) > 0 And OurVP <= game.Data.RuleVar(265) And AreaGroupCount = 1 Then
            CurVPasScore -= 10 * 200
            ma = True
            If makelog Then AddLog("CONSIDER LOST. subtracted -2000. ")


        End If

        ' When the current round plus the look-ahead passes the scenario length in RuleVar(844)
        ' and no outcome is decided yet, an attacker loses 2000, and a defender returns a flat
        ' 2000 at once, skipping the area counting below.
        If game.Data.Round + round > game.Data.RuleVar(844) And game.Data.RuleVar(844) > 0 Then
            If Attacker = True And ma = False Then

                CurVPasScore -= 10 * 200
                ma = True
                If makelog Then AddLog("CONSIDER LOST DUE TO PAST END OF SCENARIO DURATION. subtracted -2000. ")


            End If
            If Attacker = False And ma = False Then
                Return 10 * 200
            End If

        End If
        OurVP = 0
        Dim LostVp As Integer = 0
        ' Counts areas that are not extra and that the plan takes from, or gives back to, their
        ' original owner. These tests compare AreaOwner with the turn regime directly, without
        ' GetRegime.
        For i = 1 To AreaCount
            If AreaIsExtra(i) = True Then Continue For
            If AreaOwner(i) = GetGameDataTurn() And StrOrigAreaOwner(i) <> GetGameDataTurn() Then
                OurVP = OurVP + 1
            End If
            If AreaOwner(i) <> GetGameDataTurn() And StrOrigAreaOwner(i) = GetGameDataTurn() Then
                LostVp = LostVp + 1

            End If

        Next
        If OurVP > 0 Or LostVp > 0 Then
            ' Each count is scaled by 1 + AverageVP/2. For example, 3 areas gained with AverageVP
            ' 4 give 3 + CInt(3*2) = 9 points.
            OurVP = OurVP + CInt(OurVP * (AverageVP / 2))
            LostVp = LostVp + CInt(LostVp * (AverageVP / 2))
            CurVPasScore = CurVPasScore + OurVP
            CurVPasScore = CurVPasScore - LostVp
            If makelog Then AddLog("Score for Areas Added " & Str(OurVP) & " Score for Areas Lost -" & Str(LostVp))
        End If

        Return CurVPasScore
    End Function

    Public Function GetClosestAreaThroughSupply(grp As Integer) As Integer

        Dim z As Integer

        Dim j As Integer
        Dim staHex As Integer
        Dim ma(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) As Integer
        Dim ma2(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) As Integer
        Dim mac(AreaCount) As Integer
        Dim dis As Integer
        Dim dis2 As Integer
        Dim ReturnHex As Integer = -1
        Dim RealHis As Integer = -1
        Dim cFromC As Coordinate
        Dim tHQ As Integer
        Dim aftervarHis As Integer
        Dim errorcode As Integer
        ' A SupplyMatrix whose first dimension has an upper bound below 2 means no supply data is
        ' available, so the function answers 0 (no area).
        If SupplyMatrix.GetUpperBound(0) < 2 Then Return 0
        ' Picks the group's representative unit: the unit with the group's historical id when one
        ' is set, otherwise the first non-predefined unit in the group.
        If GroupHis(grp) > -1 Then
            RealHis = game.HandyFunctionsObj.GetUnitByHistorical(GroupHis(grp))
        Else
            For i = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(i).PreDef = -1 AndAlso game.Data.UnitObj(i).AIGroup = grp Then
                    RealHis = i
                    Exit For
                End If
            Next
        End If
        If RealHis = -1 Then
            Return 0
        End If
        tHQ = game.Data.UnitObj(RealHis).HQ
        ' A unit without an HQ has no supply path to follow, so the result is 0.
        If tHQ = -1 Then Return 0

        If tHQ > -1 Then
            ReturnHex = -1
            cFromC.onmap = True
            cFromC.x = game.Data.UnitObj(RealHis).X
            cFromC.y = game.Data.UnitObj(RealHis).Y
            ' Walks backwards from the unit's hex along the real supply came-from chain and stops
            ' at the first hex whose wide area's center is held by the current regime. The walk
            ' ends only when a came-from coordinate has onmap False.
            Do While ReturnHex = -1 And cFromC.onmap
                aftervarHis = AreaMatrixWide(cFromC.x, cFromC.y)
                If aftervarHis > 0 AndAlso GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(aftervarHis).x, AreaCenter(aftervarHis).y).Regime) = GetGameDataTurn() Then
                    ReturnHex = aftervarHis
                End If
                cFromC = SupplyMatrixRealCameFrom(cFromC.x, cFromC.y)

            Loop
            ' If the real chain reaches no friendly area, the same walk is repeated on the
            ' prognosis came-from chain.
            If ReturnHex = -1 Then

                cFromC.onmap = True
                cFromC.x = game.Data.UnitObj(RealHis).X
                cFromC.y = game.Data.UnitObj(RealHis).Y
                Do While ReturnHex = -1 And cFromC.onmap
                    aftervarHis = AreaMatrixWide(cFromC.x, cFromC.y)
                    If aftervarHis > 0 AndAlso GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(aftervarHis).x, AreaCenter(aftervarHis).y).Regime) = GetGameDataTurn() Then
                        ReturnHex = aftervarHis
                    End If
                    cFromC = SupplyMatrixPrognosisCameFrom(cFromC.x, cFromC.y)

                Loop

            End If

        End If

        ' Callers treat 0 as "no area found", so -1 is folded into 0.
        If ReturnHex = -1 Then ReturnHex = 0

        Return ReturnHex

    End Function

    Public Function GetStartArea(grp As Integer) As Integer
        ' Uses the road-hex anchor of the whole group. When no unit qualifies, c keeps default
        ' coordinates with onmap False, and the lookups below still index with them.
        Dim c As Coordinate = GetAverageCorpsUnitCoord(grp, , True)
        Dim has As Integer

        If game.Data.Round = 1 Then
            Dim tHQ As Integer = GetGroupHQ(grp)
            If tHQ > -1 Then
                has = AreaMatrixNarrow(game.Data.UnitObj(tHQ).X, game.Data.UnitObj(tHQ).Y)
            End If
        End If
        has = 0
        ' Order of preference: the narrow area at the anchor, then the closest friendly area along
        ' the supply chains, then the wide area at the anchor.
        If has = 0 And AreaMatrixNarrow(c.x, c.y) > 0 Then has = AreaMatrixNarrow(c.x, c.y)
        If has = 0 Then
            has = GetClosestAreaThroughSupply(grp)
        End If
        If has = 0 Then
            has = AreaMatrixWide(c.x, c.y)
        End If
        Return has
    End Function

    Public Function GetHisAreaAsAIArea(hisarea As Integer) As Integer

        ' Linear search that returns the first AI area mapped to the given historical area, or -1
        ' if none is mapped.
        For i = 1 To AreaCount
            If AreaIsHistoricalArea(i) = hisarea Then Return i
        Next
        Return -1
    End Function
    Public Function GetTotalVPonMap(Optional ByVal OnlyVP As Boolean = False) As Integer
        Dim j As Integer

        Dim tString As String

        Dim tText As String
        Dim ReturnValue As Integer = 0
        ' Attackers, or any call with OnlyVP, sum hex VP (plus the regime's AI VP values unless
        ' OnlyVP) over every hex, x from 0 to MapWidth and y from 0 to MapHeight. When an area
        ' group is active, only hexes in its wide areas count.
        If Attacker Or OnlyVP Then 'attacking AI areas dont get VP
            For j = 0 To game.Data.MapObj(0).MapWidth
                For i = 0 To game.Data.MapObj(0).MapHeight
                    If CurrentAreaGroup > 0 Then
                        If AreaMatrixWide(j, i) > 0 AndAlso AreaGroup(AreaMatrixWide(j, i)) = CurrentAreaGroup Then
                            ReturnValue = ReturnValue + game.Data.MapObj(0).HexObj(j, i).VP

                            If OnlyVP = False Then ReturnValue = ReturnValue + game.Data.RegimeObj(GetGameDataTurn()).AIVP(0).Value(j, i)
                        End If
                    Else
                        ReturnValue = ReturnValue + game.Data.MapObj(0).HexObj(j, i).VP
                        If OnlyVP = False Then ReturnValue = ReturnValue + game.Data.RegimeObj(GetGameDataTurn()).AIVP(0).Value(j, i)
                    End If
                Next i
            Next j
        Else
            ' Defenders use the per-area fuzzy VP instead. This loop starts at index 0, so area 0
            ' is included in the total.
            If CurrentAreaGroup > 0 Then
                For j = 0 To AreaCount
                    If AreaGroup(j) <> CurrentAreaGroup Then Continue For
                    ReturnValue = ReturnValue + AreaFuzzyVP(j)
                Next
            Else
                For j = 0 To AreaCount

                    ReturnValue = ReturnValue + AreaFuzzyVP(j)
                Next
            End If

        End If
        ' Makes sure AreaExtraVP can be indexed up to AreaCount. ReDim without Preserve resets
        ' every entry to zero when it grows.
        If AreaExtraVP.GetUpperBound(0) < AreaCount Then
            ReDim AreaExtraVP(AreaCount)
        End If
        ' Extra VP is added only for areas in CurrentAreaGroup.
        If OnlyVP = False Then
            For j = 0 To AreaCount
                If AreaGroup(j) <> CurrentAreaGroup Then Continue For
                ReturnValue = ReturnValue + AreaExtraVP(j)

            Next
        End If
        Return ReturnValue
    End Function

    Public Function GetStartVPonMap(Optional ByVal OnlyVP As Boolean = False) As Integer
        Dim j As Integer

        Dim tString As String


        Dim tText As String
        Dim ReturnValue As Integer = 0

        ' Same sums as GetTotalVPonMap, but only hexes, or area centers, currently held by the
        ' turn regime count, which gives the VP we hold at the start.
        If Attacker Or OnlyVP Then 'attacking AI areas dont get VP
            For j = 0 To game.Data.MapObj(0).MapWidth
                For i = 0 To game.Data.MapObj(0).MapHeight
                    If GetRegime(game.Data.MapObj(0).HexObj(j, i).Regime) = GetGameDataTurn Then
                        If CurrentAreaGroup > 0 Then
                            If AreaMatrixWide(j, i) > 0 AndAlso AreaGroup(AreaMatrixWide(j, i)) = CurrentAreaGroup Then
                                ReturnValue = ReturnValue + game.Data.MapObj(0).HexObj(j, i).VP
                                If OnlyVP = False Then ReturnValue = ReturnValue + game.Data.RegimeObj(GetGameDataTurn()).AIVP(0).Value(j, i)
                            End If
                        Else
                            ReturnValue = ReturnValue + game.Data.MapObj(0).HexObj(j, i).VP
                            If OnlyVP = False Then ReturnValue = ReturnValue + game.Data.RegimeObj(GetGameDataTurn()).AIVP(0).Value(j, i)
                        End If
                    End If
                Next i
            Next j
        Else
            If CurrentAreaGroup > 0 Then
                For j = 0 To AreaCount


                    If AreaGroup(j) = CurrentAreaGroup AndAlso GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(j).x, AreaCenter(j).y).Regime) = GetGameDataTurn() Then

                        ReturnValue = ReturnValue + AreaFuzzyVP(j)
                    End If


                Next

            Else
                For j = 0 To AreaCount

                    If GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(j).x, AreaCenter(j).y).Regime) = GetGameDataTurn() Then


                        ReturnValue = ReturnValue + AreaFuzzyVP(j)
                    End If


                Next
            End If
        End If
        If OnlyVP = False Then
            For j = 0 To AreaCount


                ' Extra VP counts only for areas in the current group whose center is held by us.
                If AreaGroup(j) = CurrentAreaGroup AndAlso GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(j).x, AreaCenter(j).y).Regime) = GetGameDataTurn() Then

                    ReturnValue = ReturnValue + AreaExtraVP(j)
                End If

            Next
        End If
        Return ReturnValue
    End Function

    Public Function GetRandomFriendlyArea(nr As Integer, Optional ByVal not1 As Integer = -1, Optional ByVal not2 As Integer = -1, Optional ByVal not3 As Integer = -1, Optional ByVal not4 As Integer = -1, Optional ByVal not5 As Integer = -1, Optional ByVal grp As Integer = -1, Optional ByVal allowsame As Boolean = False, Optional ByVal tAreaGroup As Integer = -1) As Integer

        Dim i As Integer
        Dim j As Integer
        Dim k As Integer = 0
        Dim forbid As Integer
        Dim tarnr As Integer
        ' First pass counts candidates: areas whose center is ours, in tAreaGroup if one is given,
        ' and fewer than 4 steps from nr (And binds tighter than Or, so nr itself qualifies only
        ' when allowsame is set). Areas in not1..not5 are dropped, and so, when grp is given, are
        ' those at HisAreaDistance 999 or more, though nr itself is kept.
        For i = 1 To AreaCenter.GetUpperBound(0)
            If GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).Regime) = GetGameDataTurn AndAlso (tAreaGroup = -1 Or tAreaGroup = AreaGroup(i)) AndAlso (AreaSteps(nr, i) < 4 Or nr = i And allowsame = True) AndAlso Not (allowsame = False And nr = i) Then
                forbid = 1
                If not1 = i Or not2 = i Or not3 = i Or not4 = i Or not5 = i Then
                    forbid = 0

                End If
                If grp > -1 Then
                    If HisAreaDistance(grp, i) >= 999 Then forbid = 0
                    If (nr = i) Then forbid = 1

                End If
                If forbid = 1 Then
                    k = k + 1
                End If
            End If
        Next i
        If k > 0 Then

            ' Rnd returns a value in [0,1), so tarnr is uniform over 1..k. For example, k = 3 and
            ' Rnd 0.7 give Int(2.1)+1 = 3.
            tarnr = Int(k * Rnd()) + 1

            k = 0

            ' The second pass must repeat the first pass's tests exactly, so that the tarnr-th
            ' match is the same candidate that was counted. It returns 0 if nothing matches.
            For i = 1 To AreaCenter.GetUpperBound(0)
                If GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).Regime) = GetGameDataTurn AndAlso (tAreaGroup = -1 Or tAreaGroup = AreaGroup(i)) AndAlso (AreaSteps(nr, i) < 4 Or nr = i And allowsame = True) AndAlso Not (allowsame = False And nr = i) Then
                    forbid = 1
                    If not1 = i Or not2 = i Or not3 = i Or not4 = i Or not5 = i Then
                        forbid = 0
                    End If
                    If grp > -1 Then
                        If HisAreaDistance(grp, i) >= 999 Then forbid = 0
                        If (nr = i) Then forbid = 1
                    End If

                    If forbid = 1 Then
                        k = k + 1
                        If k = tarnr Then
                            GetRandomFriendlyArea = i
                            Exit Function
                        End If
                    End If
                End If
            Next i
            Return 0

        Else
            Return 0
        End If
    End Function

    Public Sub SetRandomAreaNeighbour_new(tareagroup As Integer)

        Dim i As Integer
        Dim j As Integer
        Dim tar As Integer
        ' Rebuilds both tables from scratch. A count of -1 means an area has no stored neighbours.
        ReDim RandomAreaNeighbourCount(AreaCount)
        ReDim RandomAreaNeighbour(AreaCount, AreaCount)

        For i = 1 To AreaCount
            RandomAreaNeighbourCount(i) = -1

            ' Candidates come from each area's supply-border list. Index 0 of that list is the
            ' first neighbour.
            For j = 0 To AreaSupplyBorderCount(i)
                If j = -1 Then


                    tar = i
                Else
                    tar = AreaSupplyBorder(i, j)
                End If

                If tar > 0 Then
                    If tareagroup = -1 Or tareagroup = AreaGroup(tar) Then
                        ' Skips a neighbour whose center regime is sleeping and not hostile to us,
                        ' and skips any pair whose two center regimes are neutral to each other.
                        If Not (game.Data.RegimeObj(game.Data.MapObj(0).HexObj(AreaCenter(tar).x, AreaCenter(tar).y).Regime).Sleep = True And game.HandyFunctionsObj.IsHostileNotSelf2(GetGameDataTurn(), game.Data.MapObj(0).HexObj(AreaCenter(tar).x, AreaCenter(tar).y).Regime) = False) Then

                            If Not (game.HandyFunctionsObj.IsNeutral(GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).Regime), GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(tar).x, AreaCenter(tar).y).Regime))) Then
                                RandomAreaNeighbourCount(i) += 1
                                RandomAreaNeighbour(i, RandomAreaNeighbourCount(i)) = tar
                            End If

                        End If
                    End If
                End If
            Next
        Next

    End Sub

    Public Function GetRandomAreaNeighbourFromPreSet_new(nr As Integer, Optional ByVal not1 As Integer = -1, Optional ByVal not2 As Integer = -1, Optional ByVal not3 As Integer = -1, Optional ByVal not4 As Integer = -1, Optional ByVal not5 As Integer = -1, Optional ByVal grp As Integer = -1, Optional ByVal allowsame As Boolean = False, Optional ByVal tAreaGroup As Integer = -1) As Integer
        Dim j As Integer
        If RandomAreaNeighbourCount(nr) > -1 Then

            ' The draw ranges over every stored neighbour, including those the filters below
            ' reject. When the drawn position falls past the allowed ones, the loop never reaches
            ' tarnr and the function returns 0.
            Dim tarnr As Integer = Int((RandomAreaNeighbourCount(nr) + 1) * Rnd()) + 1

            Dim k As Integer = 0
            Dim tar As Integer
            Dim forbid As Integer
            Dim i As Integer
            For i = 0 To RandomAreaNeighbourCount(nr)

                tar = RandomAreaNeighbour(nr, i)
                If tar > 0 Then

                    forbid = 1
                    If not1 = tar Or not2 = tar Or not3 = tar Or not4 = tar Or not5 = tar Then
                        forbid = 0
                    End If
                    If grp > -1 Then
                        If HisAreaDistance(grp, tar) >= 999 Then forbid = 0
                        ' Groups without engineers cannot use a border whose AreaBorderNoBridge
                        ' value is 0. Returning to nr itself is always allowed.
                        If CorpsEngineer(grp) = False And AreaBorderNoBridge(nr, tar) = 0 Then forbid = 0
                        If (nr = tar) Then forbid = 1
                    End If
                    If forbid = 1 Then
                        k = k + 1
                        If k = tarnr Then

                            Return tar
                        End If
                    End If
                End If
            Next i
            Return 0 'not found

        Else
            Return 0
        End If

    End Function

    Public Function GetRandomAreaNeighbour_broad(nr As Integer, Optional ByVal not1 As Integer = -1, Optional ByVal not2 As Integer = -1, Optional ByVal not3 As Integer = -1, Optional ByVal not4 As Integer = -1, Optional ByVal not5 As Integer = -1, Optional ByVal grp As Integer = -1, Optional ByVal allowsame As Boolean = False, Optional ByVal tAreaGroup As Integer = -1) As Integer

        Dim i As Integer
        Dim j As Integer
        Dim k As Integer = 0
        Dim forbid As Integer
        Dim tarnr As Integer
        For i = 1 To AreaCenter.GetUpperBound(0)

            ' Candidates are areas with an AreaBroadBorder value from 1 to 98 with nr, within
            ' tAreaGroup if one is given. Areas held by a sleeping, non-hostile regime are
            ' dropped, as are areas whose center regime is neutral to nr's. Here grp does not
            ' filter anything.
            If (tAreaGroup = -1 Or tAreaGroup = AreaGroup(i)) AndAlso (AreaBroadBorder(nr, i) > 0 And AreaBroadBorder(nr, i) < 99 Or nr = i And allowsame = True) AndAlso Not (allowsame = False And nr = i) AndAlso Not (game.HandyFunctionsObj.IsASleep(game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).Regime) = True And game.HandyFunctionsObj.IsHostileNotSelf2(GetGameDataTurn(), game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).Regime) = False) AndAlso Not (game.HandyFunctionsObj.IsNeutral(GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(nr).x, AreaCenter(nr).y).Regime), GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).Regime))) Then
                forbid = 1
                If not1 = i Or not2 = i Or not3 = i Or not4 = i Or not5 = i Then
                    forbid = 0

                End If
                If forbid = 1 Then
                    k = k + 1
                End If
            End If
        Next i
        If k > 0 Then

            ' Two-pass uniform pick, as in GetRandomFriendlyArea. Both passes' conditions must
            ' stay identical.
            tarnr = Int(k * Rnd()) + 1

            k = 0

            For i = 1 To AreaCenter.GetUpperBound(0)
                If (tAreaGroup = -1 Or tAreaGroup = AreaGroup(i)) AndAlso (AreaBroadBorder(nr, i) > 0 And AreaBroadBorder(nr, i) < 99 Or nr = i And allowsame = True) AndAlso Not (allowsame = False And nr = i) AndAlso Not (game.HandyFunctionsObj.IsASleep(game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).Regime) = True And game.HandyFunctionsObj.IsHostileNotSelf2(GetGameDataTurn(), game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).Regime) = False) AndAlso Not (game.HandyFunctionsObj.IsNeutral(GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(nr).x, AreaCenter(nr).y).Regime), GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).Regime))) Then
                    forbid = 1
                    If not1 = i Or not2 = i Or not3 = i Or not4 = i Or not5 = i Then
                        forbid = 0
                    End If


                    If forbid = 1 Then
                        k = k + 1
                        If k = tarnr Then
                            GetRandomAreaNeighbour_broad = i
                            Exit Function
                        End If
                    End If
                End If
            Next i
            Return 0

        Else
            Return 0
        End If
    End Function

    Public Function GetRandomAreaNeighbour(nr As Integer, Optional ByVal not1 As Integer = -1, Optional ByVal not2 As Integer = -1, Optional ByVal not3 As Integer = -1, Optional ByVal not4 As Integer = -1, Optional ByVal not5 As Integer = -1, Optional ByVal grp As Integer = -1, Optional ByVal allowsame As Boolean = False, Optional ByVal tAreaGroup As Integer = -1) As Integer

        Dim i As Integer
        Dim j As Integer
        Dim k As Integer = 0
        ' A group in an area owned by us or an ally that has no friendly supply uses the wider
        ' border table instead, and may also stay in nr.
        If grp > -1 AndAlso game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.Turn, AreaOwner(nr), False) AndAlso FriendlySupply(nr) = 0 Then
            Return GetRandomAreaNeighbour_broad(nr, not1, not2, not3, not4, not5, grp, True, tAreaGroup)
        End If
        Dim forbid As Integer
        Dim tarnr As Integer
        For i = 1 To AreaCenter.GetUpperBound(0)

            ' Direct neighbours: an AreaBorder value from 1 to 98, plus nr itself when allowsame
            ' is set, with the same sleeping-regime and neutrality exclusions as the broad
            ' version.
            If (tAreaGroup = -1 Or tAreaGroup = AreaGroup(i)) AndAlso (AreaBorder(nr, i) > 0 And AreaBorder(nr, i) < 99 Or nr = i And allowsame = True) AndAlso Not (allowsame = False And nr = i) AndAlso Not (game.HandyFunctionsObj.IsASleep(game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).Regime) = True And game.HandyFunctionsObj.IsHostileNotSelf2(GetGameDataTurn(), game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).Regime) = False) AndAlso Not (game.HandyFunctionsObj.IsNeutral(GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(nr).x, AreaCenter(nr).y).Regime), GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).Regime))) Then
                forbid = 1
                If not1 = i Or not2 = i Or not3 = i Or not4 = i Or not5 = i Then
                    forbid = 0

                End If
                If grp > -1 Then
                    ' HisAreaDistance is indexed only when its first dimension covers grp.
                    ' Non-engineer groups cannot cross borders where AreaBorderNoBridge is 0.
                    If HisAreaDistance.GetUpperBound(0) >= grp AndAlso HisAreaDistance(grp, i) >= 999 Then forbid = 0
                    If (CorpsEngineer(grp) = False And AreaBorderNoBridge(nr, i) = 0) Then forbid = 0
                    If (nr = i) Then forbid = 1

                End If
                If forbid = 1 Then
                    k = k + 1
                End If
            End If
        Next i
        If k > 0 Then

            tarnr = Int(k * Rnd()) + 1

            k = 0

            For i = 1 To AreaCenter.GetUpperBound(0)
                If (tAreaGroup = -1 Or tAreaGroup = AreaGroup(i)) AndAlso (AreaBorder(nr, i) > 0 And AreaBorder(nr, i) < 99 Or nr = i And allowsame = True) AndAlso Not (allowsame = False And nr = i) AndAlso Not (game.HandyFunctionsObj.IsASleep(game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).Regime) = True And game.HandyFunctionsObj.IsHostileNotSelf2(GetGameDataTurn(), game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).Regime) = False) AndAlso Not (game.HandyFunctionsObj.IsNeutral(GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(nr).x, AreaCenter(nr).y).Regime), GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).Regime))) Then
                    forbid = 1
                    If not1 = i Or not2 = i Or not3 = i Or not4 = i Or not5 = i Then
                        forbid = 0
                    End If
                    If grp > -1 Then
                        If HisAreaDistance.GetUpperBound(0) >= grp AndAlso HisAreaDistance(grp, i) >= 999 Then forbid = 0
                        If (CorpsEngineer(grp) = False And AreaBorderNoBridge(nr, i) = 0) Then forbid = 0
                        If (nr = i) Then forbid = 1

                    End If
                    If forbid = 1 Then
                        k = k + 1
                        If k = tarnr Then
                            Return i
                        End If
                    End If
                End If
            Next i
            Return 0

        Else
            Return 0
        End If
    End Function
    Public Function GetAreaNeighbourCount(nr As Integer) As Integer

        Dim i As Integer
        Dim j As Integer
        Dim k As Integer = 0
        For i = 1 To AreaCenter.GetUpperBound(0)
            ' Counts every area with a positive AreaBorder value, with no upper limit of 99 as the
            ' random pickers use.
            If AreaBorder(nr, i) > 0 Then
                k += 1
            End If
        Next
        Return k

    End Function

    Public Function GetAreaEnemyNeighbourCount(nr As Integer) As Integer

        Dim i As Integer
        Dim j As Integer
        Dim k As Integer = 0
        ' Walks nr's supply-border list and counts bordering areas whose owner differs from nr's
        ' owner and is hostile to it. A border counts only if the current regime owns one of the
        ' two sides, so a front between two other regimes is ignored. Owners are compared without
        ' GetRegime.
        For i = 0 To AreaSupplyBorderCount(nr)
            If AreaBorder(nr, AreaSupplyBorder(nr, i)) > 0 Then
                j = AreaSupplyBorder(nr, i)
                If AreaOwner(nr) <> AreaOwner(j) And game.HandyFunctionsObj.IsHostileNotSelf2(AreaOwner(nr), AreaOwner(j)) Then
                    If GetGameDataTurn() <> AreaOwner(nr) And GetGameDataTurn() <> AreaOwner(j) Then
                        k = k
                    Else
                        k = k + 1


                    End If

                End If


            End If
        Next
        Return k

    End Function

End Class
