Partial Public Class NewAIClass

    ''' <summary>Writes LogTxt(0..LogCounter) to logs\AI_turn_round_name.txt.</summary>
    Public Sub WriteLog(Optional ByVal name As String = "AILog")
        WriteLogFile(name, LogTxt, LogCounter)
    End Sub

    ''' <summary>Writes the second log, LogTxt2(0..LogCounter2), and empties it.</summary>
    Public Sub WriteLog2()
        WriteLogFile("AILog2", LogTxt2, LogCounter2)
        LogCounter2 = -1
    End Sub

    Private Sub WriteLogFile(ByVal name As String, ByVal lines() As String, ByVal counter As Integer)
        If counter > -1 Then game.HandyFunctionsObj.WriteLogLines("AI_" & game.Data.Turn & "_" & game.Data.Round & "_" & name, lines, counter)
    End Sub

    ''' <summary>
    ''' TempTheater (0 land, 1 navy, 2 air) of unit u, and of its SFs of that theater TempType, the
    ''' type moving slowest over the RuleVar(38) landscape, and TempTypeRoad, the slowest on roads
    ''' (-1 when the unit has no SF).
    ''' </summary>
    Public Sub MakeTempMovementType(ByVal u As Integer)
        With game.Data.UnitObj(u)
            .TempTheater = 0
            If Not game.HandyFunctionsObj.HasUnitlandSF(u) Then
                If game.HandyFunctionsObj.HasUnitNavySF(u) Then .TempTheater = 1 Else If game.HandyFunctionsObj.HasUnitAirSF(u) Then .TempTheater = 2
            End If
            .TempType = -1
            .TempTypeRoad = -1
            Dim cost, roadCost As Integer
            cost = -1 : roadCost = -1
            For i As Integer = 0 To .SFCount
                Dim t As Integer = game.Data.SFObj(.SFList(i)).Type
                Dim mt As Integer = game.Data.SFTypeObj(t).MoveType
                If game.Data.SFTypeObj(t).Theater = .TempTheater Or .TempTheater = 2 Then
                    If game.Data.LandscapeTypeObj(CInt(game.Data.RuleVar(38))).MoveCost(mt) > cost Then cost = game.Data.LandscapeTypeObj(CInt(game.Data.RuleVar(38))).MoveCost(mt) : .TempType = t
                    If game.Data.RoadTypeObj(0).MoveCostOverrule(mt) > roadCost Then roadCost = game.Data.RoadTypeObj(0).MoveCostOverrule(mt) : .TempTypeRoad = t
                End If
            Next
        End With
    End Sub

    ''' <summary>
    ''' FighterMatrix: on every hex the fighter power of the hostile air units that can reach it
    ''' (air power times their fighter share, reach = lowest air AP / slowest air speed).
    ''' </summary>
    Public Sub MakeFighterCoverage(ByVal tlog As Boolean)
        Dim w As Integer = game.Data.MapObj(0).MapWidth, h As Integer = game.Data.MapObj(0).MapHeight
        ReDim FighterMatrix(w, h)
        If tlog Then AddLog("MAKEFIGHTERCOVERAGE")
        For u As Integer = 0 To game.Data.UnitCounter
            With game.Data.UnitObj(u)
                If .PreDef = -1 And .X > -1 AndAlso game.HandyFunctionsObj.IsHostileNotSelf(GetGameDataTurn(), GetRegime(.Regime)) AndAlso game.HandyFunctionsObj.HasUnitAirSF(u) Then
                    Dim power As Integer = CInt(game.HandyFunctionsObj.GetPowerPtsAbsoluteForAirOnly(u) * GetAIRolePercent(u, ROLEFIGHTER) / 100)
                    If power > 0 Then
                        Dim range As Integer = CInt(game.HandyFunctionsObj.GetLowestAirAp(u) / Math.Max(1, GetSlowestAirSpeed(u)))
                        If tlog Then AddLog(.Name & " covers " & range & " hexes with fighter power " & power)
                        For x As Integer = Math.Max(0, .X - range) To Math.Min(w, .X + range)
                            For y As Integer = Math.Max(0, .Y - range) To Math.Min(h, .Y + range)
                                If game.HandyFunctionsObj.Distance(.X, .Y, 0, x, y, 0, 9999) <= range Then FighterMatrix(x, y) += power
                            Next
                        Next
                    End If
                End If
            End With
        Next
    End Sub

    ''' <summary>EnemyPowerDispersed: on every hex the land power of the enemy matrix units that can reach it (EnemyMatrix below 9999).</summary>
    Public Sub MakeEnemyPowerDispersed()
        ReDim EnemyPowerDispersed(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        For n As Integer = 1 To EnemyMatrixCounter
            Dim power As Integer = game.HandyFunctionsObj.GetPowerPtsAbsolute(EnemyMatrixUnit(n), True, False)
            For x As Integer = 0 To game.Data.MapObj(0).MapWidth
                For y As Integer = 0 To game.Data.MapObj(0).MapHeight
                    If EnemyMatrix(n, x, y) < 9999 Then EnemyPowerDispersed(x, y) += power
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' FriendlyPowerDispersed: the land power of own units on the hex they are planned to hold
    ''' (TempX/TempY, else where they stand), half of it on the hexes around.
    ''' </summary>
    Public Sub MakeFriendlyPowerDispersed()
        ReDim FriendlyPowerDispersed(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        For u As Integer = 0 To game.Data.UnitCounter
            With game.Data.UnitObj(u)
                If .PreDef = -1 And .X > -1 AndAlso GetRegime(.Regime) = GetGameDataTurn() Then
                    Dim power As Integer = game.HandyFunctionsObj.GetPowerPtsAbsolute(u, True, False)
                    Dim x As Integer = If(.TempX > -1, .TempX, .X), y As Integer = If(.TempX > -1, .TempY, .Y)
                    FriendlyPowerDispersed(x, y) += power
                    For d As Integer = 1 To 6
                        Dim c As Coordinate = game.HandyFunctionsObj.HexNeighbour(x, y, 0, d)
                        If c.onmap Then FriendlyPowerDispersed(c.x, c.y) += CInt(power / 2)
                    Next
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' The weight of OpGroup's units that would be cut off: from each unit's hex (its planned
    ''' TempX/TempY unless bottleneckCheck) the real supply route is followed back to its source
    ''' over hexes still ours in TempCounterOwner; a unit whose route is blocked counts. With
    ''' bottleneckCheck a unit weighs as in MakeBottleNeckMatrix (600, more when short of supply,
    ''' triple for an HQ), else 45 x its power over the group's average power.
    ''' </summary>
    Public Function GetOurSelvesEncircledScore(ByRef tempMove As SimpleList, ByVal makelog As Boolean, ByVal bottleneckCheck As Boolean) As Integer
        Dim score, total, count As Integer
        If makelog Then AddLog("Get Ourselves Encircled Score")
        For u As Integer = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(u).AIGroup = OpGroup And game.Data.UnitObj(u).Regime = game.Data.Turn And game.Data.UnitObj(u).X > -1 And game.Data.UnitObj(u).PreDef = -1 Then
                total += game.HandyFunctionsObj.GetPowerPtsAbsolute(u, False, True)
                count += 1
            End If
        Next
        For u As Integer = 0 To game.Data.UnitCounter
            With game.Data.UnitObj(u)
                If .AIGroup = OpGroup And .Regime = game.Data.Turn And .X > -1 And .PreDef = -1 Then
                    Dim c As Coordinate
                    c.x = If(Not bottleneckCheck And .TempX > -1, .TempX, .X)
                    c.y = If(Not bottleneckCheck And .TempX > -1, .TempY, .Y)
                    c.onmap = True
                    Dim steps As Integer
                    Do While c.onmap AndAlso SupplyMatrixReal(c.x, c.y) > 0 AndAlso GetRegime(TempCounterOwner(c.x, c.y)) = GetGameDataTurn() AndAlso steps < 999
                        c = SupplyMatrixRealCameFrom(c.x, c.y)
                        steps += 1
                    Loop
                    If Not c.onmap OrElse SupplyMatrixReal(c.x, c.y) > 0 OrElse GetRegime(TempCounterOwner(c.x, c.y)) <> GetGameDataTurn() Then
                        Dim l As Integer
                        If bottleneckCheck Then
                            l = 600
                            If .SupplyIn < .SupplyInReq * 0.25 Then l = CInt(l * 2.5)
                            If .Supply < .SupplyInReq * 0.1 Then l = CInt(l * 1.5)
                            If .IsHQ Then l *= 3
                        Else
                            l = CInt(45 * game.HandyFunctionsObj.GetPowerPtsAbsolute(u, False, True) / Math.Max(1, total / Math.Max(1, count)))
                        End If
                        If makelog Then AddLog("OURSELVES encircled: " & .Name & ". Penalty pts =" & Str(l))
                        score += l
                    End If
                End If
            End With
        Next
        Return score
    End Function
End Class
