' AI scoring helpers that estimate attack and defence strength on map hexes, mixing each unit's
' actual position (X, Y) with its planned position (TempX, TempY) and cached values such as
' TempUnitPower. The artillery and air scorers read defence through
' GetCurrentDefendingPowerPointsOn, spread their damage over the hex's units by adding to
' TempArtDam, and then read GetCurrentDefendingPowerPointstempdampercent. Damage booked by earlier
' calls therefore lowers the prognosed defence and raises the bonus seen by later calls.
' TempArtDam, TempAttacked and the planned positions are shared state, so results depend on the
' order in which a plan is scored. The stack limit in game.Data.RuleVar(30) caps summed defence,
' and OpGroup, AreaMatrixNarrow/Wide, MoveMatrix and MoveMatrixUnit tie several results to the
' operation group being planned.
Partial Public Class NewAIClass


    ''' <summary>
    ''' Returns a multiplier of 1 or 0. It is 0 only when the op HQ has a defend area and the hex
    ''' lies in a non-zero area that is neither that defend area nor the HQ's attack area. Each area
    ''' is resolved as the narrow-matrix id at its AreaCenter, falling back to the wide matrix when
    ''' the narrow id is 0. Example: with defend area 3 and attack area 5, hex area 5 gives 1, hex
    ''' area 7 gives 0, and a hex outside any area (0) gives 1.
    ''' </summary>
    Public Function IsMovingAtRightPlace(ByVal ophq As Integer, ByVal ix As Integer, ByVal iy As Integer) As Single
        Dim areaAttack As Integer
        Dim areadefend As Integer
        Dim hexarea As Integer

        ' An AIAttack or AIDefend of -1 leaves the matching area at 0, which the test below treats
        ' as having no area, so that check drops out.
        If game.Data.UnitObj(ophq).AIAttack > -1 Then
            areaAttack = AreaMatrixNarrow(AreaCenter(game.Data.UnitObj(ophq).AIAttack).x, AreaCenter(game.Data.UnitObj(ophq).AIAttack).y)
            If areaAttack = 0 Then areaAttack = AreaMatrixWide(AreaCenter(game.Data.UnitObj(ophq).AIAttack).x, AreaCenter(game.Data.UnitObj(ophq).AIAttack).y)
        End If
        If game.Data.UnitObj(ophq).AIDefend > -1 Then
            areadefend = AreaMatrixNarrow(AreaCenter(game.Data.UnitObj(ophq).AIDefend).x, AreaCenter(game.Data.UnitObj(ophq).AIDefend).y)
            If areadefend = 0 Then areadefend = AreaMatrixWide(AreaCenter(game.Data.UnitObj(ophq).AIDefend).x, AreaCenter(game.Data.UnitObj(ophq).AIDefend).y)
        End If
        hexarea = AreaMatrixNarrow(ix, iy)
        If hexarea = 0 Then hexarea = AreaMatrixWide(ix, iy)
        If areadefend > 0 And hexarea > 0 Then
            If hexarea <> areadefend And Not (hexarea = areaAttack And areaAttack > 0) Then
                'moving away from defense - bad idea
                Return 0
            End If
            Return 1
        Else
            Return 1
        End If

    End Function
    ''' <summary>
    ''' Scores an artillery strike on a hex. The score is 0 without attack power and a flat 100 when
    ''' the hex has no defending power. Otherwise it is the capped attack power, scaled by the
    ''' terrain score and the pending-damage bonus, then divided by 8 * CONST_ARTMULTI. As a side
    ''' effect it adds damage to each defender's TempArtDam and flags TempAttacked units, so scoring
    ''' the same hex twice books the damage twice.
    ''' </summary>
    Public Function GetScoreForArtAttack(ByVal ix As Integer, ByVal iy As Integer, ByVal Prognosis As Boolean, ByVal MakeLog As Boolean) As Integer
        'score  = art dam/defences str * terrene mod
        'cap art to fixed max

        Dim AttPower As Integer = 0
        Dim DefPower As Integer = 0
        Dim s As Integer
        Dim AttPower2 As Integer
        Dim ArtDam As Integer = 0
        Dim tempscore As Integer
        Dim tempscore2 As Integer
        If Prognosis = True Then
            ' Prognosis selects the planned artillery positions; otherwise the artillery as it
            ' currently stands is used.
            AttPower = AttPower + GetPrognosedLandArtAttackPowerPointsOn(ix, iy, True, False, False)
        ElseIf Prognosis = False Then
            AttPower2 = GetPrognosedLandArtAttackPowerPointsOn(ix, iy, True, False, False)

            AttPower = AttPower + GetRealLandArtAttackPowerPointsOn(ix, iy, True)
        End If
        ' With Prognosis, this defence already reflects TempArtDam booked by earlier scoring
        ' calls.
        DefPower = GetCurrentDefendingPowerPointsOn(ix, iy, Prognosis, False)
        If AttPower = 0 And AttPower2 > 0 Then AttPower = AttPower
        If AttPower = 0 Then Return 0

        If DefPower = 0 Then
            If MakeLog = True Then
                AddLog("ARTILLERY Attack on (" & Str(ix) & "," & Str(iy) & ") Attacker = " & Str(AttPower) & ", Defender =" & Str(DefPower))
            End If

            If MakeLog = True Then AddLog("No Defenders. Attack gives 100 pts.")
            Return 100
        End If

        ' Example: 40000 attack power is capped to 30000 damage points; 12000 stays 12000.
        ArtDam = Math.Min(AttPower, 30000)
        If ArtDam > 0 Then

            If MakeLog = True Then
                AddLog("ARTILLERY Attack on (" & Str(ix) & "," & Str(iy) & ") Attacker = " & Str(AttPower) & ", Defender =" & Str(DefPower))
            End If

            If MakeLog = True Then AddLog("ARTILLERY Attack gives " & Str(ArtDam) & " pts.")

            'secondaryy scores
            'Set Temp Arttyp

            s = 0
            ' ArtDam is split over the hex's units in proportion to GetUnitPower. With ArtDam
            ' 8000, units of power 300 and 100 get 6000 and 2000 added to TempArtDam. The loops
            ' run to UnitCounter inclusive, so UnitCounter is the last index.
            For j = 0 To game.Data.MapObj(0).HexObj(ix, iy).UnitCounter
                s = s + GetUnitPower(game.Data.MapObj(0).HexObj(ix, iy).UnitList(j), False, -1, -1, -1, -1, False, 5, False, False, False)
            Next
            For j = 0 To game.Data.MapObj(0).HexObj(ix, iy).UnitCounter
                AttPower = GetUnitPower(game.Data.MapObj(0).HexObj(ix, iy).UnitList(j), False, -1, -1, -1, -1, False, 5, False, False, False)
                game.Data.UnitObj(game.Data.MapObj(0).HexObj(ix, iy).UnitList(j)).TempArtDam += CInt(ArtDam * (AttPower / s))
                If MakeLog = True Then AddLog(Str(CInt(ArtDam * (AttPower / s))) & " dam on " & Str(ix) & "," & Str(iy))
            Next


            ' GetTscore acts as a percentage here: 50 halves the damage, 150 raises it by half,
            ' and 0 or less zeroes the score even though the damage above is already booked.
            tempscore = GetTscore(ix, iy, -1, False, False)
            If tempscore > 0 Then ArtDam = CInt(ArtDam * (tempscore / 100)) Else ArtDam = 0

            ' Flags every unit currently held in game.EditObj.TempUnitList, as that list was left
            ' by the preceding calls.
            For j = 0 To game.EditObj.TempUnitList.counter
                game.Data.UnitObj(game.EditObj.TempUnitList.unr(j)).TempAttacked = True
            Next
            ' This is read after this call's own damage was added to TempArtDam, so with Prognosis
            ' the bonus includes it. Only values over 100, meaning pending damage above half the
            ' hex's power, raise the score, by at most 1.6 times.
            tempscore2 = GetCurrentDefendingPowerPointstempdampercent(ix, iy, Prognosis)
            If tempscore2 > 100 Then
                ArtDam = CInt(ArtDam * (tempscore2 / 100))
                If MakeLog = True Then AddLog("Attack gets bonus for supporting an artillery/air attack " & Str(tempscore2) & "%")
            End If

        End If
        ' Worked example: 40000 power is capped to 30000, Tscore 50 gives 15000, a bonus of 120
        ' gives 18000, and that is divided by 8 * CONST_ARTMULTI.
        Return CInt(ArtDam / (8 * CONST_ARTMULTI))
    End Function
    ''' <summary>
    ''' Follows the same pipeline as artillery scoring, but uses air attack power, a 100000 cap and
    ''' CONST_AIRMULTI. It adds a fighter check, and it scores an undefended hex as 0.
    ''' </summary>
    Public Function GetScoreForAirAttack(ByVal ix As Integer, ByVal iy As Integer, ByVal Prognosis As Boolean, ByVal MakeLog As Boolean) As Integer
        'score  = art dam/defences str * terrene mod
        'cap art to fixed max

        Dim AttPower As Integer = 0
        Dim DefPower As Integer = 0

        Dim tempscore As Integer
        Dim tempscore2 As Integer
        ' A coordinate of -1 means there is no target hex, so the method returns before any map
        ' lookup.
        If ix = -1 Or iy = -1 Then Return 0

        If Prognosis = True Then
            AttPower = AttPower + GetPrognosedAirAttackPowerPointsOn(ix, iy, True, False, False)
        ElseIf Prognosis = False Then
            AttPower = AttPower + GetRealAirAttackPowerPointsOn(ix, iy, True, False, False)
        End If
        DefPower = GetCurrentDefendingPowerPointsOn(ix, iy, Prognosis, False, False)

        If AttPower > 0 Then MakeLog = MakeLog
        If AttPower = 0 Then Return 0
        Dim fighterdefense As Integer
        ' The hex is skipped when FighterMatrix there exceeds the fighter power reported for it.
        ' When Attacker is True only half of FighterMatrix is compared. Example: with
        ' FighterMatrix 100 and fighter power 60, an attacker goes on (50 is not above 60) while a
        ' defender stops (100 is above 60).
        fighterdefense = GetPrognosedorRealFighterPowerPointsOn(ix, iy, True, False, False, Prognosis)
        If Attacker = True Then
            If FighterMatrix(ix, iy) * 0.5 > fighterdefense Then
                'Do not interfere with objective
                Return 0
            End If
        Else
            If FighterMatrix(ix, iy) * 1 > fighterdefense Then
                'Do not interfere with objective
                Return 0
            End If
        End If
        ' Returns 0 for a hex without defending power, after optional logging.
        If DefPower = 0 Then
            If MakeLog = True Then
                AddLog("AIR Attack on (" & Str(ix) & "," & Str(iy) & ") Attacker = " & Str(AttPower) & ", Defender =" & Str(DefPower))
            End If

            If MakeLog = True Then AddLog("No Defenders. Attack gives 100 pts.")
            Return 0
        End If

        Dim ArtDam As Integer = 0
        ArtDam = Math.Min(AttPower, 100000)
        If ArtDam > 0 Then

            If MakeLog = True Then
                AddLog("AIR Attack on (" & Str(ix) & "," & Str(iy) & ") Attacker = " & Str(AttPower) & ", Defender =" & Str(DefPower))
            End If

            If MakeLog = True Then AddLog("AIR Attack gives " & Str(ArtDam) & " pts.")

            'secondaryy scores
            'Set Temp Arttyp
            Dim s As Integer
            Dim AttPower2 As Integer
            s = 0
            ' The damage is split over the hex's units by GetUnitPower share and accumulated in
            ' TempArtDam, the same as for artillery.
            For j = 0 To game.Data.MapObj(0).HexObj(ix, iy).UnitCounter
                s = s + GetUnitPower(game.Data.MapObj(0).HexObj(ix, iy).UnitList(j), False, -1, -1, -1, -1, False, 5, False, False, False)
            Next
            For j = 0 To game.Data.MapObj(0).HexObj(ix, iy).UnitCounter
                AttPower2 = GetUnitPower(game.Data.MapObj(0).HexObj(ix, iy).UnitList(j), False, -1, -1, -1, -1, False, 5, False, False, False)
                game.Data.UnitObj(game.Data.MapObj(0).HexObj(ix, iy).UnitList(j)).TempArtDam += CInt(ArtDam * (AttPower2 / s))
                If MakeLog = True Then AddLog(Str(CInt(ArtDam * (AttPower2 / s))) & " air dam on " & Str(ix) & "," & Str(iy))
            Next

            ' Here the Tscore divides rather than multiplies: 200 halves ArtDam, 50 doubles it,
            ' and 0 or less zeroes it.
            tempscore = GetTscore(ix, iy, -1, False, False)
            If tempscore > 0 Then ArtDam = CInt(ArtDam * (100 / tempscore)) Else ArtDam = 0

            For j = 0 To game.EditObj.TempUnitList.counter
                game.Data.UnitObj(game.EditObj.TempUnitList.unr(j)).TempAttacked = True
            Next
            tempscore2 = GetCurrentDefendingPowerPointstempdampercent(ix, iy, Prognosis)
            If tempscore2 > 100 Then
                ArtDam = CInt(ArtDam * (tempscore2 / 100))
                If MakeLog = True Then AddLog("Attack gets bonus for supporting an artillery/air attack " & Str(tempscore2) & "%")
            End If

        End If

        ' Example: 20000 damage with no Tscore change and no bonus becomes 20000 / (8 *
        ' CONST_AIRMULTI).
        Return CInt(ArtDam / (8 * CONST_AIRMULTI))
    End Function
    ''' <summary>
    ''' Averages the remaining action points of the current regime's non-predefined units in
    ''' OpGroup. A first pass finds the average power. A second pass takes each unit's lowest AP
    ''' less its move cost to the planned hex, optionally weighted by its power relative to that
    ''' average.
    ''' </summary>
    Public Function GetFreeAP(ByVal ModifiedForStrength As Boolean) As Integer
        Dim j As Integer
        Dim AvgPower As Integer
        Dim nro As Integer = 0

        Dim TotAP As Integer
        Dim LowAp As Integer

        Dim uid As Coordinate
        Dim distance As Integer
        Dim TotPower As Integer
        For k = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(k).PreDef = -1 Then
                If game.Data.UnitObj(k).AIGroup = OpGroup And game.Data.UnitObj(k).Regime = game.Data.Turn And game.Data.UnitObj(k).PreDef = -1 Then
                    TotPower += game.HandyFunctionsObj.GetPower(k, game.Data.Turn, False, False, True, -1, False, False)
                    nro += 1
                End If
            End If
        Next

        ' With no qualifying units it returns 0, so both divisions below always see a non-zero
        ' count.
        If nro < 1 Then Return 0
        ' Int truncates: 250 power over 3 units gives 83.
        AvgPower = Int(TotPower / nro)

        'deterine average AP langths

        TotAP = 0
        For k = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(k).PreDef = -1 Then
                If game.Data.UnitObj(k).AIGroup = OpGroup And game.Data.UnitObj(k).Regime = game.Data.Turn And game.Data.UnitObj(k).PreDef = -1 Then
                    LowAp = game.HandyFunctionsObj.GetLowestAp(k, False)
                    ' A unit with a planned hex (TempX > -1) loses the MoveMatrix cost for its
                    ' TempSlot to reach it. An unplanned unit keeps its full lowest AP.
                    If game.Data.UnitObj(k).TempX > -1 Then
                        LowAp = LowAp - MoveMatrix(game.Data.UnitObj(k).TempSlot, game.Data.UnitObj(k).TempX, game.Data.UnitObj(k).TempY)
                    Else
                        LowAp = LowAp

                    End If
                    ' Example: with AvgPower 100, a unit of power 150 with 20 AP left counts as
                    ' 30, and a unit of power 50 counts as 10.
                    If ModifiedForStrength = True Then LowAp = CInt(LowAp * CSng(game.HandyFunctionsObj.GetPower(k, game.Data.Turn, False, False, True, -1, False, False) / AvgPower))
                    TotAP += LowAp
                End If
            End If
        Next

        ' Divides by the count from the first pass; both passes use the same filters, so the
        ' counts match.
        Return CInt(Int(TotAP / nro))
    End Function
    ''' <summary>
    ''' Returns the power-weighted average of CombatMatrix(attsftype, defender subformation type),
    ''' where each subformation weighs Qty * PowerPts. The defenders are the hex's units, or, with
    ''' EnemyVersusTempLocs, the MoveMatrixUnit entries planned for x,y. Example: a 10 x 5 =
    ''' 50-point subformation at 1.5 gives 75, and a 20-point one at 0.5 gives 10, so the result is
    ''' 85 / 70 ≈ 1.21.
    ''' </summary>
    Public Function GetAverageCombatScore(ByVal attsftype As Integer, ByVal x As Integer, ByVal y As Integer, Optional ByVal isArtilleryattack As Boolean = False, Optional ByVal EnemyVersusTempLocs As Boolean = False) As Single
        Dim sf As Integer
        Dim j As Integer
        Dim a As Integer
        Dim Sftype As Integer
        Dim atts As Integer
        Dim TotAttPower As Single = 0
        Dim baseatts As Integer = 0
        Dim TotPower As Integer = 0
        If EnemyVersusTempLocs = False Then
            For k = 0 To game.Data.MapObj(0).HexObj(x, y).UnitCounter
                j = game.Data.MapObj(0).HexObj(x, y).UnitList(k)
                For s = 0 To game.Data.UnitObj(j).SFCount
                    sf = game.Data.UnitObj(j).SFList(s)
                    Sftype = game.Data.SFObj(sf).Type
                    If attsftype = 68 Then
                        sf = sf
                    End If
                    baseatts = game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(Sftype).PowerPts
                    atts = CInt(baseatts * CombatMatrix(attsftype, Sftype))
                    ' For artillery the weighted value is divided by (entrench + 70) / 70, so
                    ' entrenchment 70 halves it and 0 leaves it unchanged. Only the numerator is
                    ' reduced, which lowers the average. This applies only on the hex branch.
                    If isArtilleryattack = True Then
                        'division in entrenchment
                        atts = CInt(atts / ((game.Data.SFObj(sf).CurrentEntrench + 70) / 70))

                    End If
                    'get average modifications per powerpts!!! /BackbknchPowerpts
                    If game.Data.SFTypeObj(Sftype).BackBench = True Then
                        'only to 1/4
                        TotAttPower += CInt(atts / 4)
                        ' Backbench types count at a quarter in both sums, so they pull the
                        ' average only a quarter as hard as front-line types.
                        TotPower += CInt((game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(Sftype).PowerPts) / 4)
                    Else
                        TotAttPower += atts
                        TotPower += game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(Sftype).PowerPts
                    End If
                Next
            Next
        Else
            For k = 0 To MoveMatrixCounter
                j = MoveMatrixUnit(k)

                ' Entries of -1 in MoveMatrixUnit are empty slots.
                If j > -1 Then
                    If game.Data.UnitObj(j).TempX = x And game.Data.UnitObj(j).TempY = y Then
                        For s = 0 To game.Data.UnitObj(j).SFCount
                            sf = game.Data.UnitObj(j).SFList(s)
                            Sftype = game.Data.SFObj(sf).Type

                            baseatts = game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(Sftype).PowerPts
                            atts = CInt(baseatts * CombatMatrix(attsftype, Sftype))
                            'get average modifications per powerpts!!! /BackbknchPowerpts
                            If game.Data.SFTypeObj(Sftype).BackBench = True Then
                                'only to 1/4
                                TotAttPower += CInt(atts / 4)
                                TotPower += CInt((game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(Sftype).PowerPts) / 4)
                            Else
                                TotAttPower += atts
                                TotPower += game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(Sftype).PowerPts
                            End If
                        Next
                    End If
                End If
            Next
        End If
        ' An empty set, or no weighted value at all, returns the neutral multiplier 1.
        If TotPower = 0 Or TotAttPower = 0 Then Return 1
        Return TotAttPower / TotPower
    End Function

    ''' <summary>
    ''' Sums GetUnitPower over the current regime's non-predefined, on-map (X &gt; -1) units that
    ''' share unr's Historical value, including unr itself when it qualifies. A grp of -1 takes
    ''' every AIGroup; otherwise only units of that group count.
    ''' </summary>
    Public Function GetDivisionalPower(ByVal unr As Integer, ByVal grp As Integer) As Integer
        Dim tpower As Integer
        Dim i As Integer
        Dim uid As Integer

        tpower = 0
        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).Regime = game.Data.Turn And game.Data.UnitObj(i).PreDef = -1 And game.Data.UnitObj(i).X > -1 Then
                If game.Data.UnitObj(unr).Historical = game.Data.UnitObj(i).Historical Then
                    If game.Data.UnitObj(i).AIGroup = grp Or grp = -1 Then
                        tpower += GetUnitPower(i, False, -1, -1, -1, -1, False, 5, False, False, False)
                    End If
                End If
            End If
        Next i

        Return tpower
    End Function
    Public Function GetCurrentDefendingPowerPointsOn(ByVal x As Integer, ByVal y As Integer, Optional ByVal Prognosis As Boolean = False, Optional ByVal WithoutEntrench As Boolean = False, Optional ByVal DontCountAir As Boolean = False) As Integer
        Dim Str As Integer
        Dim j As Integer
        Dim s As Integer


        Dim TotDefPower As Integer = 0

        Dim artdaminteger As Integer
        Dim DefPower As Integer
        Dim tempartdam As Integer

        Dim Defstack As Integer = 0
        Dim tempstack As Integer
        For j = 0 To game.Data.MapObj(0).HexObj(x, y).UnitCounter
            s = game.Data.MapObj(0).HexObj(x, y).UnitList(j)
            ' With DontCountAir, units that have any air subformation are left out of both power
            ' and stack.
            If DontCountAir = False Or game.HandyFunctionsObj.HasUnitAirSF(s, False, False, False) = False Then

                If WithoutEntrench = True Then
                    DefPower = GetUnitPower(s, False, -1, -1, -1, -1, False, 5, WithoutEntrench, False, False)
                Else
                    ' Without the WithoutEntrench flag the cached TempUnitPower is used as it
                    ' stands.
                    DefPower = game.Data.UnitObj(s).TempUnitPower

                    artdaminteger = DefPower
                    ' artdaminteger is power with entrenchment removed. For example, 300 at an
                    ' average entrenchment of 50 gives 300 / 1.5 = 200. The floor of 1 keeps the
                    ' divisions below from dividing by 0.
                    artdaminteger = CInt(artdaminteger / (1 + (game.HandyFunctionsObj.GetAverageEntrench(s) / 100)))
                    If artdaminteger <= 0 Then artdaminteger = 1
                    If Prognosis = True Then
                        If game.Data.UnitObj(s).TempArtDam > 0 Then
                            tempartdam = game.Data.UnitObj(s).TempArtDam
                            tempartdam = CInt(tempartdam / (1 + (game.HandyFunctionsObj.GetAverageEntrench(s) / 100)))
                            ' Booked damage is also reduced by entrenchment and then blended in.
                            ' Trace: DefPower 300, artdaminteger 200, damage 100 gives a ratio of
                            ' 0.5, so (100 * 0.5 * 2 + 200) / 2 = 150. The result never falls
                            ' below a third of artdaminteger.
                            DefPower = (Math.Max(0, artdaminteger - tempartdam) * (tempartdam / artdaminteger) * 2 + Math.Max(0, DefPower - tempartdam) * 1) / (1 + 2 * (tempartdam / artdaminteger))
                            'under 33% strengh 1/3 str
                            If artdaminteger * 0.33 > DefPower Then DefPower = CInt(artdaminteger / 3)
                        End If
                    End If

                End If
                TotDefPower += DefPower

                ' Stack points are summed only for the units counted above.
                Defstack += game.HandyFunctionsObj.GetUnitStackPts(s)
            End If
        Next
        ' Above the stack limit, power is scaled by limit / stack. With limit 10 and stack 15, 900
        ' becomes 600.
        If Defstack > game.Data.RuleVar(30) Then TotDefPower = CInt(Int(TotDefPower * (game.Data.RuleVar(30) / Defstack))) 'Dams sturm 
        Return TotDefPower
    End Function
    ''' <summary>
    ''' Returns the power-weighted average SupplyConsume of the hex's units. Example: power 100
    ''' consuming 10 and power 300 consuming 20 give 7000 / 400 = 17.5, which CInt rounds to 18.
    ''' </summary>
    Public Function GetAverageSupplyConsume(ByVal x As Integer, ByVal y As Integer) As Integer
        Dim s As Integer
        Dim j As Integer
        Dim unr As Integer
        Dim TotConsume As Integer = 0
        Dim GrandTotConsume As Integer = 0
        Dim TotPower As Integer = 0
        Dim power As Integer
        For j = 0 To game.Data.MapObj(0).HexObj(x, y).UnitCounter
            unr = game.Data.MapObj(0).HexObj(x, y).UnitList(j)
            power = GetUnitPower(unr, False, -1, -1, -1, -1, False, 5, False, False, False)
            TotPower += power
            GrandTotConsume += power * game.Data.UnitObj(unr).SupplyConsume
        Next
        ' An empty hex returns 100. A hex with units but no total consumption returns 100 divided
        ' by their total power.
        If TotPower = 0 Then TotPower = 1
        If GrandTotConsume = 0 Then GrandTotConsume = 100
        Return CInt(GrandTotConsume / TotPower)
    End Function
    ''' <summary>
    ''' Returns the summed GetUnitStackPts of every unit in the hex, with no regime, air or
    ''' predefined filter.
    ''' </summary>
    Public Function GetCurrentDefendingStackOn(ByVal x As Integer, ByVal y As Integer, Optional ByVal Prognosis As Boolean = False, Optional ByVal WithoutEntrench As Boolean = False) As Integer

        Dim j As Integer
        Dim s As Integer


        Dim TotDefPower As Integer = 0

        Dim artdaminteger As Integer
        Dim DefPower As Integer
        Dim tempartdam As Integer

        Dim Defstack As Integer = 0
        Dim tempstack As Integer
        For j = 0 To game.Data.MapObj(0).HexObj(x, y).UnitCounter
            s = game.Data.MapObj(0).HexObj(x, y).UnitList(j)


            DefPower = GetUnitPower(s, False, -1, -1, -1, -1, False, 5, WithoutEntrench, False, False)

            artdaminteger = DefPower
            artdaminteger = CInt(artdaminteger / (1 + (game.HandyFunctionsObj.GetAverageEntrench(s) / 100)))
            If artdaminteger <= 1 Then artdaminteger = 1
            If Prognosis = True Then
                If game.Data.UnitObj(s).TempArtDam > 0 Then
                    tempartdam = game.Data.UnitObj(s).TempArtDam
                    If tempartdam > 80 Then
                        tempartdam = tempartdam
                    End If
                    tempartdam = CInt(tempartdam / (1 + ((game.HandyFunctionsObj.GetAverageEntrench(s) / 2) / 100)))
                    DefPower = (Math.Max(0, artdaminteger - tempartdam) * (tempartdam / artdaminteger) * 2 + Math.Max(0, DefPower - tempartdam) * 1) / (1 + 2 * (tempartdam / artdaminteger))
                    If artdaminteger * 0.5 > DefPower Then DefPower = CInt(artdaminteger / 2)
                End If
            End If

            TotDefPower += DefPower

            Defstack += game.HandyFunctionsObj.GetUnitStackPts(s)
        Next
        Return Defstack
    End Function
    ''' <summary>
    ''' Gives booked damage as a percentage of the hex's power: the sum of TempArtDam * 2 over the
    ''' sum of GetUnitPower, times 100, capped at 160. Without Prognosis, or for an empty hex, the
    ''' result is 0.
    ''' </summary>
    Public Function GetCurrentDefendingPowerPointstempdampercent(ByVal x As Integer, ByVal y As Integer, Optional ByVal Prognosis As Boolean = False) As Integer

        Dim j As Integer
        Dim s As Integer


        Dim TotDefPower As Integer = 0

        Dim artdaminteger As Integer
        Dim DefPower As Integer
        Dim tempartdam As Integer

        Dim ArtDam As Integer = 0
        Dim Totartdam As Integer
        For j = 0 To game.Data.MapObj(0).HexObj(x, y).UnitCounter
            s = game.Data.MapObj(0).HexObj(x, y).UnitList(j)
            DefPower = GetUnitPower(s, False, -1, -1, -1, -1, False, 5, False, False, False)
            artdaminteger = DefPower
            tempartdam = 0
            If Prognosis = True Then
                If game.Data.UnitObj(s).TempArtDam > 0 Then
                    tempartdam = CInt(game.Data.UnitObj(s).TempArtDam * 2)
                End If
            End If

            TotDefPower += artdaminteger

            Totartdam += tempartdam


        Next
        If TotDefPower = 0 Then
            Return 0
        Else
            ' Example: power 1000 with TempArtDam 300 gives 600 and so 60. TempArtDam 900 gives
            ' 180, which is capped to 160.
            ArtDam = 100 * (Totartdam / TotDefPower)
            If ArtDam > 160 Then ArtDam = 160
            Return ArtDam
        End If
    End Function
    ''' <summary>
    ''' Sums GetPowerPtsAbsolute for non-predefined OpGroup units whose regime, via GetRegime,
    ''' equals GetGameDataTurn and whose planned hex is x,y.
    ''' </summary>
    Public Function GetPrognosedDefendingPowerPointsOnOnlyPower(ByVal x As Integer, ByVal y As Integer) As Integer
        Dim s As Integer
        Dim power As Integer
        Dim TotPower As Integer = 0
        For j = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(j).PreDef = -1 Then
                If game.Data.UnitObj(j).TempX = x And game.Data.UnitObj(j).TempY = y Then
                    If game.Data.UnitObj(j).AIGroup = OpGroup And GetRegime(game.Data.UnitObj(j).Regime) = GetGameDataTurn() Then
                        s = j
                        power = game.HandyFunctionsObj.GetPowerPtsAbsolute(s, False, True)
                        TotPower += power
                    End If
                End If
            End If
        Next
        Return TotPower
    End Function
    ''' <summary>
    ''' Sums GetPowerPtsAbsolute for every non-predefined unit actually standing on x,y, with no
    ''' regime or group filter.
    ''' </summary>
    Public Function GetRealDefendingPowerPointsOnOnlyPower(ByVal x As Integer, ByVal y As Integer) As Integer
        Dim s As Integer
        Dim power As Integer
        Dim TotPower As Integer = 0
        For j = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(j).PreDef = -1 Then
                If game.Data.UnitObj(j).X = x And game.Data.UnitObj(j).Y = y Then

                    s = j
                    power = game.HandyFunctionsObj.GetPowerPtsAbsolute(s, False, True)
                    TotPower += power

                End If
            End If
        Next
        Return TotPower
    End Function


    ''' <summary>
    ''' Estimates defence from units either planned for the hex or standing on it, with no regime
    ''' filter. Each unit's power is raised by its GetDivBonusPrognosis percent, and the result is
    ''' optionally stack-limited. OnlyUnit restricts the count to a single unit index.
    ''' </summary>
    Public Function GetPrognosedDefendingPowerPointsOn(ByVal x As Integer, ByVal y As Integer, Optional ByVal WithStack As Boolean = True, Optional ByVal OnlyOpGroup As Boolean = False, Optional ByVal OnlyUnit As Integer = -1, Optional ByVal CounterAttack As Boolean = False) As Integer

        Dim s As Integer
        Dim power As Integer
        Dim sD As Integer
        Dim TotPower As Integer = 0
        Dim TotStack As Integer = 0
        Dim valid As Integer
        For j = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(j).PreDef = -1 Then
                If (game.Data.UnitObj(j).TempX = x And game.Data.UnitObj(j).TempY = y) Or (game.Data.UnitObj(j).X = x And game.Data.UnitObj(j).Y = y) Then
                    If OnlyUnit = -1 Or OnlyUnit = j Then
                        valid = 0
                        If OnlyOpGroup = False Then
                            valid = 1
                        ElseIf OnlyOpGroup = True Then
                            ' With OnlyOpGroup, an OpGroup unit counts only when it is planned for
                            ' this hex; one merely standing here while planned elsewhere gets
                            ' valid 0.
                            If game.Data.UnitObj(j).AIGroup = OpGroup And game.Data.UnitObj(j).TempX = x And game.Data.UnitObj(j).TempY = y Then
                                valid = 1
                            ElseIf game.Data.UnitObj(j).AIGroup <> OpGroup Then
                                'High defend means that this group has taken part in an attack --> then in may be attacked
                                If game.Data.UnitObj(j).AIDefend = AreaMatrixNarrow(x, y) Then
                                    valid = 1
                                Else
                                    valid = 2
                                End If
                                If game.Data.UnitObj(j).IsHQ = True Then valid = 0
                            End If
                        End If
                        If valid >= 1 Then
                            s = j
                            ' With CounterAttack, a unit that has a planned hex is re-evaluated
                            ' with GetUnitPower, last argument True; the others use TempUnitPower.
                            If CounterAttack = True Then
                                If game.Data.UnitObj(s).TempX > -1 Then
                                    'what can our opponent have as counter attack?
                                    power = GetUnitPower(s, False, -1, -1, -1, -1, False, 5, False, False, True)
                                Else
                                    power = game.Data.UnitObj(s).TempUnitPower
                                End If
                            Else
                                power = game.Data.UnitObj(s).TempUnitPower
                            End If
                            If valid = 2 Then
                                power = CInt(power / 3)
                            End If
                            ' Example: a division bonus of 20 turns 500 into 600.
                            power = CInt((power) * ((100 + game.HandyFunctionsObj.GetDivBonusPrognosis(s)) / 100))
                            TotPower += power
                            TotStack += game.HandyFunctionsObj.GetUnitStackPts(s)
                        End If
                    End If
                End If
            End If
        Next
        ' A third of the power is kept, and the other 0.66 is scaled by limit / stack. Example:
        ' 900 with limit 10 and stack 20 gives 297 + 297 = 594.
        If TotStack > game.Data.RuleVar(30) And WithStack = True Then
            TotPower = CInt(Int(TotPower * 0.33) + Int(TotPower * 0.66 * (game.Data.RuleVar(30) / TotStack))) 'Dams sturm is 50%, but use 66% here due to later applied modifications
        End If
        Return TotPower
    End Function
    ''' <summary>
    ''' Sums the current regime's defence for the hex from two passes: the MoveMatrixUnit entries,
    ''' then the units on the hex. Each counts when it is planned for x,y, or unplanned and standing
    ''' on x,y. Power gets the division bonus and the stack limit, as in
    ''' GetPrognosedDefendingPowerPointsOn.
    ''' </summary>
    Public Function GetPrognosedAndRealDefendingPowerPointsOn(ByVal x As Integer, ByVal y As Integer, Optional ByVal WithStack As Boolean = True, Optional ByVal CounterAttack As Boolean = False) As Integer

        Dim j As Integer
        Dim s As Integer
        Dim power As Integer
        Dim sD As Integer
        Dim TotPower As Integer = 0
        Dim TotStack As Integer = 0
        Dim valid As Integer
        For k = 0 To MoveMatrixCounter
            j = MoveMatrixUnit(k)
            ' Entries of -1 in MoveMatrixUnit are skipped here.
            If j > -1 AndAlso game.Data.UnitObj(j).PreDef = -1 Then
                If GetRegime(game.Data.UnitObj(j).Regime) = GetGameDataTurn() Then
                    If game.Data.UnitObj(j).TempX = x And game.Data.UnitObj(j).TempY = y Then
                        s = j
                        If CounterAttack = True Then
                            If game.Data.UnitObj(s).TempX > -1 Then
                                'what can our opponent have as counter attack?
                                power = GetUnitPower(s, False, -1, -1, -1, -1, False, 5, False, False, True)
                            Else
                                power = game.Data.UnitObj(s).TempUnitPower
                            End If
                        Else
                            power = game.Data.UnitObj(s).TempUnitPower
                        End If
                        power = CInt((power) * ((100 + game.HandyFunctionsObj.GetDivBonusPrognosis(s)) / 100))
                        TotPower += power
                        TotStack += game.HandyFunctionsObj.GetUnitStackPts(s)
                    ElseIf game.Data.UnitObj(j).TempX = -1 And (game.Data.UnitObj(j).X = x And game.Data.UnitObj(j).Y = y) Then
                        s = j
                        If CounterAttack = True Then
                            If game.Data.UnitObj(s).TempX > -1 Then
                                'what can our opponent have as counter attack?
                                power = GetUnitPower(s, False, -1, -1, -1, -1, False, 5, False, False, True)
                            Else
                                power = game.Data.UnitObj(s).TempUnitPower
                            End If
                        Else
                            power = game.Data.UnitObj(s).TempUnitPower
                        End If
                        power = CInt((power) * ((100 + game.HandyFunctionsObj.GetDivBonusPrognosis(s)) / 100))
                        TotPower += power
                        TotStack += game.HandyFunctionsObj.GetUnitStackPts(s)
                    End If
                End If
            End If

        Next

        ' The hex pass always uses TempUnitPower; CounterAttack has no effect here.
        For j = 0 To game.Data.MapObj(0).HexObj(x, y).UnitCounter
            s = game.Data.MapObj(0).HexObj(x, y).UnitList(j)

            If game.Data.UnitObj(s).PreDef = -1 Then
                If GetRegime(game.Data.UnitObj(s).Regime) = GetGameDataTurn() Then

                    If game.Data.UnitObj(s).TempX = x And game.Data.UnitObj(s).TempY = y Then
                        power = game.Data.UnitObj(s).TempUnitPower
                        power = CInt((power) * ((100 + game.HandyFunctionsObj.GetDivBonusPrognosis(s)) / 100))
                        TotPower += power
                        TotStack += game.HandyFunctionsObj.GetUnitStackPts(s)
                    ElseIf game.Data.UnitObj(s).TempX = -1 And (game.Data.UnitObj(s).X = x And game.Data.UnitObj(s).Y = y) Then
                        power = game.Data.UnitObj(s).TempUnitPower
                        power = CInt((power) * ((100 + game.HandyFunctionsObj.GetDivBonusPrognosis(s)) / 100))
                        TotPower += power
                        TotStack += game.HandyFunctionsObj.GetUnitStackPts(s)
                    End If
                End If
            End If
        Next
        ' Same stack reduction as in GetPrognosedDefendingPowerPointsOn: 33% kept plus 66% scaled
        ' by limit / stack.
        If TotStack > game.Data.RuleVar(30) And WithStack = True Then
            TotPower = CInt(Int(TotPower * 0.33) + Int(TotPower * 0.66 * (game.Data.RuleVar(30) / TotStack))) 'Dams sturm is 50%, but use 66% here due to later applied modifications
        End If
        Return TotPower
    End Function
    ''' <summary>
    ''' Returns the power-weighted average of (1 - AttackPenalty) for river type riv, taking each
    ''' subformation's unit group and weighting it by Qty * PowerPts. Example: two 100-point
    ''' subformations with penalties 0.5 and 0 give (50 + 100) / 200 = 0.75.
    ''' </summary>
    Public Function GetRiverMod(ByVal unr As Integer, ByVal riv As Integer) As Single
        Dim k As Integer
        Dim ug As Integer
        Dim mod2 As Single
        Dim tot As Integer = 0
        Dim TotPLusfromToday As Integer = 0
        Dim sf As Integer
        Dim total As Single = 0
        Dim tempresult As Single
        Dim tempresult2 As Single

        For k = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(k)
            ug = game.Data.SFTypeObj(game.Data.SFObj(sf).Type).UnitGroup
            mod2 = 1 - game.Data.RiverTypeObj(riv).AttackPenalty(ug)

            total += mod2 * game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(game.Data.SFObj(sf).Type).PowerPts
            TotPLusfromToday += game.Data.SFObj(sf).Qty * game.Data.SFTypeObj(game.Data.SFObj(sf).Type).PowerPts

        Next
        tempresult = (total / TotPLusfromToday)

        Return tempresult
    End Function
End Class
