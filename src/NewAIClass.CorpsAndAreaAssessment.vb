' Builds the AI's per-turn picture of its own unit groups and of every map area, storing the
' results in class-level arrays for other members to read. For each group it sums unit power, move
' points and EP growth, derives a bottleneck value and the most common defend area, then runs two
' move predictions from the group's average position and records the AP cost to each area centre.
' It then totals the power of units that do not belong to the current regime per area, grades
' their supply, shifts part of that strength onto neighbouring areas not held by the current
' regime, and builds supply-border lists and area step counts. It finishes with average VP, area
' entrenchment and group HQs; because most arrays are ReDim'd here, this must run before code that
' reads them.
Imports System.Math

Partial Public Class NewAIClass

    ''' <summary>
    ''' Mean of hex VP plus the regime's AIVP layer value over the hexes where either is positive,
    ''' for example 3 such hexes totalling 30 give 10, and 0 when no hex qualifies.
    ''' </summary>
    Public AverageVP As Integer

    ''' <summary>
    ''' tlog only switches the detailed logging; the "AREA STRENGTH ASSESMENT" header is logged
    ''' either way.
    ''' </summary>
    Public Sub MakeCorpsAndAreaAssesment(tlog As Boolean)

        Dim i, n As Integer
        Dim i2 As Integer
        Dim s As String
        Dim h As Integer
        Dim i3 As Integer
        Dim i4 As Integer
        Dim coord As Coordinate
        Dim GroupNum As Integer
        Dim Power As Integer
        Dim MovePoints As Integer
        Dim AirPower As Integer
        Dim Base As Integer
        Dim Epgrowth As Integer
        Dim StartEpGrowth As Integer
        Dim m As Integer
        Dim StartX As Integer
        Dim StartY As Integer
        Dim StartXY As Integer
        Dim DefendArea As Integer
        Dim SimpleListObj As SimpleList
        Dim CorpsUnitNr As Integer
        Dim DefendArea2 As Integer
        Dim index As Integer
        Dim tempvalue(AreaCount) As Integer
        Dim LastSupply As Integer
        Dim tempstrength() As Integer, tempsupply() As Integer

        ' Per-area strength shifts collected during the spill pass and added to AreaStrength only
        ' after every area has been processed.
        Dim tempemfi(AreaCount) As Integer

        ' Rows are groups 0..GroupCounter and columns are areas, of which only 1..AreaCount get
        ' filled.
        ReDim HisAreaDistance(GroupCounter, AreaCount)
        ReDim HisAreaDistanceFriendly(GroupCounter, AreaCount)
        ReDim CorpsStartLoc(GroupCounter)
        ReDim CorpsEngineer(GroupCounter)
        ReDim CorpsLandStrength(GroupCounter)
        ReDim CorpsAirStrength(GroupCounter)
        ReDim CorpsBottleneck(GroupCounter)
        ReDim CorpsOldDefend(GroupCounter)

        If tlog = True Then

            AddLog("")
            AddLog("CORPS STRENGTH ASSESMENT")

        End If

        For i = 0 To GroupCounter

            CorpsOldDefend(i) = -1

            Me.CorpsStrength(i) = 0
            MovePoints = 0
            EpGrowth = 0
            ' StartX collects AIBottleneck times boosted power and StartY collects raw land power;
            ' StartY starts at 1 so the ratio at the bottleneck bands never divides by zero.
            StartX = 0
            StartY = 1
            SimpleListObj = New SimpleList

            For CorpsUnitNr = 0 To Me.game.Data.UnitCounter
                ' Only non-HQ units with PreDef -1 that belong to the current turn's regime and to
                ' group i are counted.
                If Me.game.Data.UnitObj(CorpsUnitNr).PreDef = -1 AndAlso Me.game.Data.UnitObj(CorpsUnitNr).IsHQ = False And Me.GetRegime(Me.game.Data.UnitObj(CorpsUnitNr).Regime) = Me.GetGameDataTurn And Me.game.Data.UnitObj(CorpsUnitNr).AIGroup = i Then

                    Power = Me.GetUnitPower(CorpsUnitNr, True, -1, -1, -1, 0, False, 5, False, False, False)
                    ' Land units add their power to StartY before the role bonuses are applied.
                    If Me.game.Data.UnitObj(CorpsUnitNr).TempCategory = 1 Then StartY = StartY + Power
                    ' The armour role counts at half weight and role 8 at full weight,
                    ' compounding: power 100 with 40% armour becomes 120, and with 50% of role 8
                    ' becomes 180.
                    Power = Power + CInt(Power * (Me.GetAIRolePercent(CorpsUnitNr, ROLEARMOUR) / 200))
                    Power = Power + CInt(Power * (Me.GetAIRolePercent(CorpsUnitNr, 8) / 100))
                    Me.CorpsStrength(i) = Me.CorpsStrength(i) + Power

                    ' The summed move-point figure from mode 2 is what gets stored as
                    ' CorpsAirStrength further down.
                    MovePoints = MovePoints + Me.GetUnitPower(CorpsUnitNr, True, -1, -1, -1, 2, False, 5, False, False, False)
                    EpGrowth = EpGrowth + Me.game.HandyFunctionsObj.GetUnitEPGrowth(CorpsUnitNr)
                    If Me.game.Data.UnitObj(CorpsUnitNr).TempCategory = 1 Then Me.CorpsLandStrength(i) = Me.CorpsLandStrength(i) + Power
                    If Me.game.Data.UnitObj(CorpsUnitNr).AIBottleneck > 0 Then StartX = StartX + Me.game.Data.UnitObj(CorpsUnitNr).AIBottleneck * Power

                    ' 28.8.
                    DefendArea = Me.game.Data.UnitObj(CorpsUnitNr).AIDefend
                    ' Counts how many of the group's units name each defend area; FindNr returning
                    ' -1 means the area is new and gets a weight of 1.
                    If DefendArea > -1 Then
                        DefendArea2 = SimpleListObj.FindNr(DefendArea, -1, -1, -1, -1, -1)
                        If DefendArea2 = -1 Then
                            SimpleListObj.Add(DefendArea, 1, 0, 0, 0, 0, 0, True, False)
                        Else
                            SimpleListObj.Weight(DefendArea2) = SimpleListObj.Weight(DefendArea2) + 1
                        End If
                    End If
                End If
            Next
            ' With rule var 813 at 0 or 1, strength is divided by the regime's AIConservative, so
            ' 1000 with AIConservative 2 becomes 500.
            If Me.game.Data.RuleVar(813) = 0 Or Me.game.Data.RuleVar(813) = 1 Then CorpsStrength(i) = CInt(CorpsStrength(i) * (1 / Me.game.Data.RegimeObj(Me.game.Data.Turn).AIConservative))

            ' A ratio under 10 gives 0, and from there the value falls from 75 through 60, 40 and
            ' 25 to 15 as the ratio rises, with STRATEGY_MOVEDIVIDER as the second cut; StartX 500
            ' with StartY 101 gives CInt(4.95) = 5 and thus 0.
            If CInt(StartX / StartY) < 10 Then
                Me.CorpsBottleneck(i) = 0
            ElseIf CInt(StartX / StartY) < STRATEGY_MOVEDIVIDER Then
                Me.CorpsBottleneck(i) = 75
            ElseIf CInt(StartX / StartY) < 30 Then
                Me.CorpsBottleneck(i) = 60
            ElseIf CInt(StartX / StartY) < 50 Then
                Me.CorpsBottleneck(i) = 40
            ElseIf CInt(StartX / StartY) < 80 Then
                Me.CorpsBottleneck(i) = 25
            Else
                Me.CorpsBottleneck(i) = 15
            End If

            ' The entry left last after sorting becomes the group's old defend area; with no
            ' defend areas the value stays -1.
            SimpleListObj.Sort()

            Me.CorpsOldDefend(i) = -1
            If SimpleListObj.Counter > -1 Then Me.CorpsOldDefend(i) = SimpleListObj.Id(SimpleListObj.Counter)

            Me.CorpsAirStrength(i) = MovePoints

            ' CorpsEngineer otherwise keeps the False it got from the ReDim above.
            If EpGrowth >= 50 Then Me.CorpsEngineer(i) = True

            Me.CorpsStartLoc(i) = GetStartArea(i)

            ' This coordinate only feeds the log; the one used for the predictions is fetched
            ' again below with the third argument True.
            coord = Me.GetAverageCorpsUnitCoord(i, -1, False)

            If tlog = True Then
                AddLog("")
                AddLog(Me.GroupName(i) & " ==> STARTLOC = " & GetAreaName(Me.GetStartArea(i), True) & " ... CORPSSTRENGTH=" & Str(Me.CorpsStrength(i)) & ", CORPSAIRSTRENGTH=" & Str(Me.CorpsAirStrength(i)) & "  Engineer=" & Str(Me.CorpsEngineer(i)) & "   (avgloc=" & Str(coord.x) & "," & Str(coord.y) & ")")
            End If
            If tlog = True Then
                AddLog("")
                AddLog(Me.GroupName(i) & " ==> OLDDEFENDAREA = " & GetAreaName(CorpsOldDefend(i), True) & " ... BOTTLENECK=" & Str(CorpsBottleneck(i)))
            End If


            coord = Me.GetAverageCorpsUnitCoord(i, -1, True)

            h = GetAverageMoveTypeCorpsUnit(i)
            ' The prediction fills game.EditObj.TempValue(0), which is read back at each area
            ' centre right after, so it must be read before the second prediction overwrites it;
            ' 9999 acts as the cap and unreachable marker.
            Me.game.HandyFunctionsObj.MakeMovePrediction2(Me.game.Data.Turn, h, 0, 600, coord.x, coord.y, 0, True, False, False, True, False, False, False, False, False, False, False, 0, False, True, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1, 0, 0, False, 0)

            If tlog = True Then
                AddLog("")
                AddLog("HISAREADISTANCE:")
            End If
            For i2 = 1 To AreaCount
                Me.HisAreaDistance(i, i2) = game.EditObj.TempValue(0).Value(Me.AreaCenter(i2).X, Me.AreaCenter(i2).Y)
                If HisAreaDistance(i, i2) < 9999 Then
                    If tlog = True Then AddLog(GetAreaName(i2, True) & " => AP cost = " & Str(HisAreaDistance(i, i2)))
                End If
            Next

            ' Identical to the first prediction except for the ninth argument, giving the friendly
            ' variant of the AP costs.
            Me.game.HandyFunctionsObj.MakeMovePrediction2(Me.game.Data.Turn, h, 0, 600, coord.x, coord.y, 0, True, True, False, True, False, False, False, False, False, False, False, 0, False, True, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1, 0, 0, False, 0)

            If tlog = True Then
                AddLog("")
                AddLog("HISAREADISTANCE FRIENDLY:")
            End If
            For i2 = 1 To AreaCount
                Me.HisAreaDistanceFriendly(i, i2) = game.EditObj.TempValue(0).Value(Me.AreaCenter(i2).X, Me.AreaCenter(i2).Y)
                If HisAreaDistanceFriendly(i, i2) < 9999 Then
                    If tlog = True Then AddLog(GetAreaName(i2, True) & " => AP cost (friendly) = " & Str(HisAreaDistanceFriendly(i, i2)))
                End If
            Next
        Next

        ReDim AreaStrength(AreaCount)
        ReDim tempstrength(AreaCount)
        ReDim tempsupply(AreaCount)

        ' Hexes whose narrow area is 0 are skipped here; those gaps are filled from the wide
        ' matrix only later.
        For i3 = 0 To game.Data.MapObj(0).MapWidth
            For i4 = 0 To game.Data.MapObj(0).MapHeight
                n = AreaMatrixNarrow(i3, i4)
                If n > 0 Then
                    For h = 0 To Me.game.Data.MapObj(0).HexObj(i3, i4).UnitCounter
                        CorpsUnitNr = Me.game.Data.MapObj(0).HexObj(i3, i4).UnitList(h)
                        If GetRegime(Me.game.Data.UnitObj(CorpsUnitNr).Regime) <> GetGameDataTurn() Then

                            Power = Me.GetUnitPower(CorpsUnitNr, False, -1, -1, -1, -1, False, 5, True, False, False)
                            Me.AreaStrength(n) = Me.AreaStrength(n) + Power
                            ' Power weighted by supply percent, skipped when the percent is -1, so
                            ' the later division yields a power-weighted average supply.
                            If Me.game.Data.UnitObj(CorpsUnitNr).LastSupplyPercent > -1 Then tempstrength(n) = tempstrength(n) + Power * Me.game.Data.UnitObj(CorpsUnitNr).LastSupplyPercent
                        End If
                    Next
                End If
            Next
        Next
        ReDim StartEnemySupplyGone(Me.AreaCount)
        For i = 1 To AreaCount
            StartEnemySupplyGone(i) = 0
            ' Graded only after round 1: units of 100 power at 40% and 0% give 4000 / 200 = 20,
            ' which is grade 1, and under 10 gives grade 2; units with supply -1 still count in
            ' the divisor and pull the average down.
            If AreaStrength(i) > 0 And Me.game.Data.Round > 1 Then
                n = CInt(tempstrength(i) / Me.AreaStrength(i))
                If n < 10 Then
                    StartEnemySupplyGone(i) = 2
                ElseIf n < 50 Then
                    StartEnemySupplyGone(i) = 1
                End If
            End If
            ' For an area whose centre hex is not held by the current regime, a third of its
            ' strength is spread evenly over bordering areas that are also not held: 900 with 3
            ' such neighbours gives each +100 and the area -300.
            If GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(i).X, AreaCenter(i).Y).Regime) <> GetGameDataTurn() Then
                LastSupply = 0
                For n = 1 To Me.AreaCount
                    If AreaNarrowBorder(n, i) > 0 And AreaNarrowBorder(n, i) < 99 And n <> i Then
                        If GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(n).X, AreaCenter(n).Y).Regime) <> GetGameDataTurn() Then LastSupply = LastSupply + 1
                    End If
                Next
                If LastSupply > 0 Then
                    For n = 1 To Me.AreaCount
                        If AreaNarrowBorder(n, i) > 0 And AreaNarrowBorder(n, i) < 99 And n <> i Then
                            If GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(n).X, AreaCenter(n).Y).Regime) <> GetGameDataTurn() Then
                                tempemfi(n) = tempemfi(n) + CInt(((AreaStrength(i)) / 3) / LastSupply)
                                tempemfi(i) = tempemfi(i) - CInt(((AreaStrength(i)) / 3) / LastSupply)
                            End If
                        End If
                    Next
                End If
            End If
        Next

        ' Applying the shifts only now keeps each area's share based on unshifted strengths.
        For n = 1 To Me.AreaCount
            Me.AreaStrength(n) = Me.AreaStrength(n) + tempemfi(n)
        Next

        AddLog("AREA STRENGTH ASSESMENT")

        ' Border lists are per area and start at index 0 because the count starts at -1, so
        ' AreaSupplyBorderCount holds the last used index.
        ReDim AreaSupplyBorder(AreaCount, AreaCount)
        ReDim AreasupplyborderSea(AreaCount, AreaCount)
        ReDim AreaSupplyBorderEither(AreaCount, AreaCount)
        ReDim AreaSupplyBorderCount(Me.AreaCount)
        If tlog = True Then AddLog("SUPPLYBORDER:")

        For i = 1 To Me.AreaCount
            Me.AreaSupplyBorderCount(i) = -1
            For i2 = 1 To Me.AreaCount

                n = 0
                If AreaNarrowBorder(i, i2) > 0 Then
                    n = 1
                    AreaSupplyBorderCount(i) = AreaSupplyBorderCount(i) + 1
                    AreaSupplyBorder(i, AreaSupplyBorderCount(i)) = i2
                    AreaSupplyBorderEither(i, AreaSupplyBorderCount(i)) = i2
                    If tlog = True Then AddLog("SUPPLY BORDER: " & GetAreaName(i, True) & "," & GetAreaName(i2, True))
                End If

                If Me.AreaSeaConnect(i, i2) = True Then
                    ' An area linked by both land and sea shares one slot, since the count only
                    ' advances here when no land border was recorded.
                    If n = 0 Then AreaSupplyBorderCount(i) = AreaSupplyBorderCount(i) + 1
                    AreasupplyborderSea(i, AreaSupplyBorderCount(i)) = i2
                    AreaSupplyBorderEither(i, AreaSupplyBorderCount(i)) = i2
                    If tlog = True Then AddLog("SUPPLY BORDER SEA/ EITHER: " & GetAreaName(i, True) & "," & GetAreaName(i2, True))
                End If
            Next
        Next
        If tlog = True Then AddLog("AREASTRENGTH:")
        For i = 1 To Me.AreaStrength.GetUpperBound(0)
            s = Me.game.HandyFunctionsObj.GetHexName(Me.AreaCenter(i).X, Me.AreaCenter(i).Y, 0, False)
            If Me.AreaStrength(i) > 0 And tlog = True Then AddLog(Str(i) & ") " & s & " ==> " & Str(Me.AreaStrength(i)) & ", EnemySupplyGone = " & Str(Me.StartEnemySupplyGone(i)))
        Next

        ReDim AreaSteps(AreaCount, AreaCount)


        For i = 1 To AreaCount
            For i2 = 1 To AreaCount
                If i <> i2 Then
                    Me.AreaSteps(i, i2) = Me.GetAreaBorderSteps(i, i2, STRATEGY_MOVEDIVIDER)
                Else
                    ' An area's step count to itself is set to 9999.
                    Me.AreaSteps(i, i2) = 9999
                End If
            Next
        Next
        For i3 = 0 To game.Data.MapObj(0).MapWidth
            For i4 = 0 To game.Data.MapObj(0).MapHeight
                If game.Data.MapObj(0).HexObj(i3, i4).VP > 0 Or game.Data.RegimeObj(Me.GetGameDataTurn).AIVP(0).Value(i3, i4) > 0 Then
                    StartXY = StartXY + game.Data.MapObj(0).HexObj(i3, i4).VP + game.Data.RegimeObj(Me.GetGameDataTurn).AIVP(0).Value(i3, i4)
                    StartEpGrowth = StartEpGrowth + 1
                End If

                ' Filling narrow-matrix gaps from the wide matrix after the strength scan means
                ' those hexes never contributed to AreaStrength.
                If Me.AreaMatrixNarrow(i3, i4) = 0 Then AreaMatrixNarrow(i3, i4) = Me.AreaMatrixWide(i3, i4)
            Next
        Next

        ReDim AverageAreaEntrench(Me.AreaCount)
        For i = 1 To Me.AreaCount
            Me.AverageAreaEntrench(i) = Me.GetAverageAreaEntrench(i, -1)
        Next


        If StartEpGrowth = 0 Then
            Me.AverageVP = 0
        Else
            Me.AverageVP = CInt(StartXY / StartEpGrowth)
        End If

        ' Caches each group's HQ so later steps do not call GetGroupHQ again.
        ReDim TempGroupHQ(Me.GroupCounter)
        For i3 = 0 To Me.GroupCounter
            TempGroupHQ(i3) = Me.GetGroupHQ(i3)
        Next

    End Sub


End Class
