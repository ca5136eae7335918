' Builds two AI maps for the regime whose turn it is. MakeBottleNeckMatrix scores each frontline
' hex by handing it and the two hex rings around it, one layer at a time, to the largest enemy in
' TempCounterOwner and calling GetOurSelvesEncircledScore after each layer. Each score is scaled
' by the weighted total of our group's units, and the map-wide maximum is written to units in the
' move matrix. MakeSupplyMatrix keeps per-hex minimum costs and came-from links from
' MakeMovePrediction2 runs started at each supply source. It then gives hexes to groups by walking
' those links back from each HQ, and measures how far unsupplied hexes are from supplied ones.
Option Strict Off
Option Explicit On

Partial Public Class NewAIClass

  ''' <summary>
  ''' Each scored hex and its rings are flipped in TempCounterOwner and then restored, so every hex
  ''' is measured against the real map and not against an earlier hex's changes.
  ''' </summary>
  Public Sub MakeBottleNeckMatrix()
    ' The array is resized and zeroed before the early exit below, so a turn with no enemy still
    ' leaves a map-sized matrix of zeros.
    ReDim BottleNeckMatrix(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)

    Dim EnemyRegime As Integer
    EnemyRegime = GetRegime(GetLargestEnemy())
    Dim LargestScore As Integer
    LargestScore = 0
    ' GetRegime gives -1 when there is no largest enemy. In that case the method exits here, and
    ' no unit's AIBottleneck is changed.
    If EnemyRegime = -1 Then Exit Sub

    ' MaxScore is the weighted size of our group, used below as the denominator. For example, a
    ' starved HQ scores 600 × 2.5 = 1500, then × 1.5 = 2250, then × 3 = 6750.
    Dim MaxScore = 0
    For UnitNr As Integer = 0 To game.Data.UnitCounter
      ' TempX and TempY are copied for every unit, not only for the units counted below.
      game.Data.UnitObj(UnitNr).TempX = game.Data.UnitObj(UnitNr).X
      game.Data.UnitObj(UnitNr).TempY = game.Data.UnitObj(UnitNr).Y
      ' Only units of this operation group that belong to the current regime and are on the map (X
      ' > -1) are counted.
      If game.Data.UnitObj(UnitNr).AIGroup = OpGroup And game.Data.UnitObj(UnitNr).Regime = game.Data.Turn And game.Data.UnitObj(UnitNr).X > -1 Then
        Dim UnitScore As Integer
        UnitScore = 600
        If game.Data.UnitObj(UnitNr).SupplyIn < game.Data.UnitObj(UnitNr).SupplyInReq * 0.25 Then UnitScore = UnitScore * 2.5
        If game.Data.UnitObj(UnitNr).Supply < game.Data.UnitObj(UnitNr).SupplyInReq * 0.1 Then UnitScore = UnitScore * 1.5
        If game.Data.UnitObj(UnitNr).IsHQ Then UnitScore = UnitScore * 3
        MaxScore = MaxScore + UnitScore
      End If
    Next


    Dim X, Y, i, j As Integer
    For X = 0 To game.Data.MapObj(0).MapWidth
      For Y = 0 To game.Data.MapObj(0).MapHeight
        ' Both owner maps start as copies of the real hex owners. The loop below changes
        ' TempCounterOwner and puts it back each time.
        TempOwner(X, Y) = game.Data.MapObj(0).HexObj(X, Y).Regime
        TempCounterOwner(X, Y) = game.Data.MapObj(0).HexObj(X, Y).Regime
        BottleNeckMatrix(X, Y) = 0
      Next
    Next

    For X = 0 To game.Data.MapObj(0).MapWidth
      For Y = 0 To game.Data.MapObj(0).MapHeight
        Dim Frontline As Integer
        Frontline = 0
        Dim tempcoord As Coordinate
        ' A hex is on the front if FrontlineArea marks it. A hex with tArea 2, 3 or 6 also counts
        ' if any neighbour belongs to a regime hostile to us.
        If FrontlineArea(X, Y) > 0 Then Frontline = 1
        If Frontline = 0 And (tArea(X, Y) = 2 Or tArea(X, Y) = 6 Or tArea(X, Y) = 3) Then
          For i = 1 To 6
            tempcoord = game.HandyFunctionsObj.HexNeighbour(X, Y, 0, i)
            If tempcoord.onmap Then
              If game.HandyFunctionsObj.IsHostileNotSelf(game.Data.Turn, game.Data.MapObj(0).HexObj(tempcoord.x, tempcoord.y).Regime) Then
                Frontline = 1
              End If
            End If
          Next
        End If
        ' When MaxScore is 0 (no counted units), nothing is scored and the whole matrix stays 0,
        ' which also avoids dividing by zero.
        If Frontline > 0 And MaxScore > 0 Then
          Dim SpecialCoordList As New CoordList
          SpecialCoordList.AddCoord(X, Y, 0)
          TempCounterOwner(X, Y) = EnemyRegime
          Dim EncircledScore As Integer
          ' The encirclement call takes no hex. Between the three calls, only the enemy-marked
          ' area in TempCounterOwner changes.
          EncircledScore = GetOurSelvesEncircledScore(New SimpleList, False, True) 'check center
          ' The centre hex carries a weight of 100. For example, with EncircledScore 3000 and
          ' MaxScore 6000, this adds 50.
          BottleNeckMatrix(X, Y) = ((EncircledScore * 100) / MaxScore)

          ' The centre hex stays flipped, so this call measures the centre together with its six
          ' neighbours. The result is weighted 33.
          For i = 1 To 6 ' check inner ring
            tempcoord = game.HandyFunctionsObj.HexNeighbour(X, Y, 0, i)
            If tempcoord.onmap Then
              SpecialCoordList.AddCoord(tempcoord.x, tempcoord.y, 0)
              TempCounterOwner(tempcoord.x, tempcoord.y) = EnemyRegime
            End If
          Next
          EncircledScore = GetOurSelvesEncircledScore(New SimpleList, False, True)  'check inner ring
          BottleNeckMatrix(X, Y) = BottleNeckMatrix(X, Y) + ((EncircledScore * 33) / MaxScore)

          ' This step adds the neighbours of each neighbour, so the flipped area now reaches two
          ' rings out. The same hex can be added to SpecialCoordList several times; restoring it
          ' again writes the same real owner.
          For i = 1 To 6
            tempcoord = game.HandyFunctionsObj.HexNeighbour(X, Y, 0, i)
            If tempcoord.onmap Then
              For j = 1 To 6
                Dim tempcoord2 As Coordinate
                tempcoord2 = game.HandyFunctionsObj.HexNeighbour(tempcoord.x, tempcoord.y, 0, j)
                If tempcoord2.onmap Then
                  SpecialCoordList.AddCoord(tempcoord2.x, tempcoord2.y, 0)
                  TempCounterOwner(tempcoord2.x, tempcoord2.y) = EnemyRegime
                End If
              Next
            End If
          Next
          EncircledScore = GetOurSelvesEncircledScore(New SimpleList, False, True)
          ' The outer area has the smallest weight, 12. In total, the score is 100, 33 and 12
          ' times each encirclement result, each divided by MaxScore.
          BottleNeckMatrix(X, Y) = BottleNeckMatrix(X, Y) + ((EncircledScore * 12) / MaxScore)

          If BottleNeckMatrix(X, Y) > LargestScore Then LargestScore = BottleNeckMatrix(X, Y)
          ' Every flipped hex gets its real owner back, so the next frontline hex starts from the
          ' real map.
          For i = 0 To SpecialCoordList.counter
            TempCounterOwner(SpecialCoordList.coord(i).x, SpecialCoordList.coord(i).y) = game.Data.MapObj(0).HexObj(SpecialCoordList.coord(i).x, SpecialCoordList.coord(i).y).Regime
          Next
        End If
      Next
    Next

    ' Every move-matrix unit of the current regime whose TempGroup is -1 or above gets the same
    ' map-wide maximum, not the score of its own hex.
    For i = 0 To MoveMatrixCounter
      If game.Data.UnitObj(MoveMatrixUnit(i)).Regime = game.Data.Turn And game.Data.UnitObj(MoveMatrixUnit(i)).TempGroup = -1 Then
        game.Data.UnitObj(MoveMatrixUnit(i)).AIBottleneck = LargestScore
      ElseIf game.Data.UnitObj(MoveMatrixUnit(i)).Regime = game.Data.Turn And game.Data.UnitObj(MoveMatrixUnit(i)).TempGroup > -1 Then
        game.Data.UnitObj(MoveMatrixUnit(i)).AIBottleneck = LargestScore
      End If
    Next
  End Sub
  ''' <summary>
  ''' When tlog is set and ScreenyLog is on, the maps are saved as screenshots. With OnlyReal, only
  ''' SupplyMatrixReal and its came-from map are built.
  ''' </summary>
  Public Sub MakeSupplyMatrix(ByVal tlog As Boolean, ByVal OnlyReal As Boolean)
    Dim D, X, Y, i As Integer
    Dim OK As Integer
    Dim Temp4(,) As Integer
    Dim Temp5(,) As Integer

    ReDim Temp4(game.data.MapObj(0).MapWidth, game.data.MapObj(0).MapHeight)
    ReDim Temp5(game.data.MapObj(0).MapWidth, game.data.MapObj(0).MapHeight)
    ReDim SupplyMatrix(game.data.MapObj(0).MapWidth, game.data.MapObj(0).MapHeight)
    ReDim SupplyMatrixPrognosis(game.data.MapObj(0).MapWidth, game.data.MapObj(0).MapHeight)
    ReDim SupplyMatrixPrognosisEasyRoads(game.data.MapObj(0).MapWidth, game.data.MapObj(0).MapHeight)
    ReDim SupplyMatrixReal(game.data.MapObj(0).MapWidth, game.data.MapObj(0).MapHeight)
    ReDim SupplyMatrixPrognosisCameFrom(game.data.MapObj(0).MapWidth, game.data.MapObj(0).MapHeight)
    ReDim SupplyMatrixRealCameFrom(game.data.MapObj(0).MapWidth, game.data.MapObj(0).MapHeight)
    ReDim DistanceFromSuppliedHex(game.data.MapObj(0).MapWidth, game.data.MapObj(0).MapHeight)
    ReDim SupplyMatrixDistance(game.data.MapObj(0).MapWidth, game.data.MapObj(0).MapHeight)
    ' 9999 means a hex no source has reached. -1 means the hex has no group or group distance yet.
    For X = 0 To game.data.MapObj(0).MapWidth
      For Y = 0 To game.data.MapObj(0).MapHeight
        SupplyMatrix(X, Y) = -1
        SupplyMatrixReal(X, Y) = 9999
        SupplyMatrixPrognosis(X, Y) = 9999
        SupplyMatrixPrognosisEasyRoads(X, Y) = 9999
        SupplyMatrixDistance(X, Y) = -1
        Temp4(X, Y) = 0
      Next
    Next

    ' When RuleVar(335) is above 0, up to four sources are read from regime slots. Each source
    ' uses four slots starting at RuleVar(335) + i × 4: +0 holds x, +1 holds y, and +3 must be
    ' above 0. A source is used only if its hex belongs to us or an ally.
    If game.data.RuleVar(335) > 0 Then
      For i = 0 To 3
        If game.data.RegimeObj(GetGameDataTurn).RegimeSlot(game.data.RuleVar(335) + 3 + i * 4) > 0 Then
          Dim tempreg As Integer
          tempreg = game.data.MapObj(0).HexObj(game.data.RegimeObj(GetGameDataTurn).RegimeSlot(game.data.RuleVar(335) + 0 + i * 4), game.data.RegimeObj(GetGameDataTurn).RegimeSlot(game.data.RuleVar(335) + 1 + i * 4)).Regime
          If game.HandyFunctionsObj.IsAlliedOrSelf(tempreg, GetGameDataTurn, False) Then
            ' After each prediction, its costs and came-from links are read from
            ' EditObj.TempValue(0) and TempCameFrom(0). Taking the minimum over all sources means
            ' each hex keeps the cost, and the link, of its cheapest source.
            game.HandyFunctionsObj.MakeMovePrediction2(GetGameDataTurn, game.data.RuleVar(99), 99, game.data.RuleVar(3), game.data.RegimeObj(GetGameDataTurn).RegimeSlot(game.data.RuleVar(335) + 0 + i * 4), game.data.RegimeObj(GetGameDataTurn).RegimeSlot(game.data.RuleVar(335) + 1 + i * 4), 0, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1.0F, 0, 0, False, 0)
            For X = 0 To game.data.MapObj(0).MapWidth
              For Y = 0 To game.data.MapObj(0).MapHeight
                If SupplyMatrixReal(X, Y) > game.EditObj.TempValue(0).Value(X, Y) Then
                  SupplyMatrixReal(X, Y) = game.EditObj.TempValue(0).Value(X, Y)
                  SupplyMatrixRealCameFrom(X, Y) = game.EditObj.TempCameFrom(0).Value(X, Y)
                End If
              Next
            Next
            ' With OnlyReal the other runs are skipped and the method returns after the loop, so
            ' the group, group-distance and supplied-distance maps keep their initial values.
            If OnlyReal = True Then Continue For
            ' The easy-roads cost map keeps only the minimum cost and stores no came-from link.
            game.HandyFunctionsObj.MakeMovePrediction2(GetGameDataTurn, game.data.RuleVar(99), 99, game.data.RuleVar(3), game.data.RegimeObj(GetGameDataTurn).RegimeSlot(game.data.RuleVar(335) + 0 + i * 4), game.data.RegimeObj(GetGameDataTurn).RegimeSlot(game.data.RuleVar(335) + 1 + i * 4), 0, True, False, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1.0F, 0, 0, False, 0)
            For X = 0 To game.data.MapObj(0).MapWidth
              For Y = 0 To game.data.MapObj(0).MapHeight
                If SupplyMatrixPrognosisEasyRoads(X, Y) > game.EditObj.TempValue(0).Value(X, Y) Then SupplyMatrixPrognosisEasyRoads(X, Y) = game.EditObj.TempValue(0).Value(X, Y)
              Next
            Next
            ' This call differs from the one above in one more flag. Its result fills the
            ' prognosis map, whose came-from links are used by the group flood fill below.
            game.HandyFunctionsObj.MakeMovePrediction2(GetGameDataTurn, game.data.RuleVar(99), 99, game.data.RuleVar(3), game.data.RegimeObj(GetGameDataTurn).RegimeSlot(game.data.RuleVar(335) + 0 + i * 4), game.data.RegimeObj(GetGameDataTurn).RegimeSlot(game.data.RuleVar(335) + 1 + i * 4), 0, True, False, False, True, False, False, False, False, False, False, False, 0, True, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1.0F, 0, 0, False, 0)
            For X = 0 To game.data.MapObj(0).MapWidth
              For Y = 0 To game.data.MapObj(0).MapHeight
                If SupplyMatrixPrognosis(X, Y) > game.EditObj.TempValue(0).Value(X, Y) Then
                  SupplyMatrixPrognosis(X, Y) = game.EditObj.TempValue(0).Value(X, Y)
                  SupplyMatrixPrognosisCameFrom(X, Y) = game.EditObj.TempCameFrom(0).Value(X, Y)
                End If
              Next
            Next
          End If
        End If
      Next i
    Else
      ' When no regime slots are configured, every area that IsAreaSupplySource accepts for this
      ' turn is used as a source, starting from its AreaCenter.
      For i = 0 To AreaCount
        If IsAreaSupplySource(i, game.Data.Turn) Then
          game.HandyFunctionsObj.MakeMovePrediction2(GetGameDataTurn, game.data.RuleVar(99), 99, game.data.RuleVar(3), AreaCenter(i).x, AreaCenter(i).y, 0, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1.0F, 0, 0, False, 0)
          For X = 0 To game.data.MapObj(0).MapWidth
            For Y = 0 To game.data.MapObj(0).MapHeight
              If SupplyMatrixReal(X, Y) > game.EditObj.TempValue(0).Value(X, Y) Then
                SupplyMatrixReal(X, Y) = game.EditObj.TempValue(0).Value(X, Y)
                SupplyMatrixRealCameFrom(X, Y) = game.EditObj.TempCameFrom(0).Value(X, Y)
              End If
            Next
          Next
          If OnlyReal = True Then Continue For
          game.HandyFunctionsObj.MakeMovePrediction2(GetGameDataTurn, game.data.RuleVar(99), 99, game.data.RuleVar(3), AreaCenter(i).x, AreaCenter(i).y, 0, True, False, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1.0F, 0, 0, False, 0)
          For X = 0 To game.data.MapObj(0).MapWidth
            For Y = 0 To game.data.MapObj(0).MapHeight
              If SupplyMatrixPrognosisEasyRoads(X, Y) > game.EditObj.TempValue(0).Value(X, Y) Then SupplyMatrixPrognosisEasyRoads(X, Y) = game.EditObj.TempValue(0).Value(X, Y)
            Next
          Next
          game.HandyFunctionsObj.MakeMovePrediction2(GetGameDataTurn, game.data.RuleVar(99), 99, game.data.RuleVar(3), AreaCenter(i).x, AreaCenter(i).y, 0, True, False, False, True, False, False, False, False, False, False, False, 0, True, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1.0F, 0, 0, False, 0)
          For X = 0 To game.data.MapObj(0).MapWidth
            For Y = 0 To game.data.MapObj(0).MapHeight
              If SupplyMatrixPrognosis(X, Y) > game.EditObj.TempValue(0).Value(X, Y) Then
                SupplyMatrixPrognosis(X, Y) = game.EditObj.TempValue(0).Value(X, Y)
                SupplyMatrixPrognosisCameFrom(X, Y) = game.EditObj.TempCameFrom(0).Value(X, Y)
              End If
            Next
          Next
        End If
      Next
    End If
    If OnlyReal = True Then Exit Sub
    Dim tempcoord As Coordinate

    ' Each group with an HQ and a GroupType of 5 or less is seeded at its HQ hex. If the HQ stands
    ' outside both its defend and attack areas, and AIDefend is between 1 and AreaCount, the seed
    ' moves to the centre of the defend area instead. When two groups seed the same hex, the later
    ' group wins.
    For i = 0 To GroupCounter
      Dim MyHQ As Integer
      MyHQ = GetGroupHQ(i)
      If MyHQ > -1 Then
        If GroupType(i) <= 5 Then
          X = game.data.UnitObj(MyHQ).X
          Y = game.data.UnitObj(MyHQ).Y
          If game.data.UnitObj(MyHQ).AIDefend > -1 Then
            If AreaMatrixWide(X, Y) <> game.data.UnitObj(MyHQ).AIDefend And AreaMatrixWide(X, Y) <> game.data.UnitObj(MyHQ).AIAttack Then
              If game.data.UnitObj(MyHQ).AIDefend > 0 And game.data.UnitObj(MyHQ).AIDefend <= AreaCount Then
                X = AreaCenter(game.data.UnitObj(MyHQ).AIDefend).x
                Y = AreaCenter(game.data.UnitObj(MyHQ).AIDefend).y
              End If
            End If
          End If
          SupplyMatrix(X, Y) = i
          Temp4(X, Y) = 1
          Temp5(X, Y) = 1
        End If

      End If
    Next i

    ' Starting from each seed, this walks back along the prognosis came-from links and numbers
    ' each step D + 1, tracing the supply path toward a source. The Temp4 = 0 check stops the walk
    ' at hexes already marked, so links that loop still end.
    D = 0
    Do
      OK = 0
      D = D + 1
      For X = 0 To game.data.MapObj(0).MapWidth
        For Y = 0 To game.data.MapObj(0).MapHeight
          If Temp4(X, Y) = D Then
            ' This reads the merged prognosis came-from map, which keeps for each hex the
            ' came-from of the source with the lowest cost.
            tempcoord = SupplyMatrixPrognosisCameFrom(X, Y)
            If tempcoord.onmap And Temp4(tempcoord.x, tempcoord.y) = 0 Then
              Temp4(tempcoord.x, tempcoord.y) = D + 1
              OK = 1
            End If
          End If
        Next
      Next
    Loop Until OK = 0
    ' The group number spreads from each seed to neighbouring hexes, but only onto hexes marked as
    ' part of a path. A hex on two groups' paths goes to whichever group reaches it at a lower
    ' step; ties go to scan order.
    D = 0
    Do
      OK = 0
      D = D + 1
      For X = 0 To game.data.MapObj(0).MapWidth
        For Y = 0 To game.data.MapObj(0).MapHeight
          If Temp5(X, Y) = D And Temp4(X, Y) > 0 Then
            For i = 1 To 6
              tempcoord = game.HandyFunctionsObj.HexNeighbour(X, Y, 0, i)
              If tempcoord.onmap And Temp4(tempcoord.x, tempcoord.y) > 0 And Temp5(tempcoord.x, tempcoord.y) = 0 Then
                Temp5(tempcoord.x, tempcoord.y) = D + 1
                SupplyMatrix(tempcoord.x, tempcoord.y) = SupplyMatrix(X, Y)
                OK = 1
              End If
            Next i
          End If
        Next
      Next
    Loop Until OK = 0
    ' Every hex that now has a group becomes a seed at distance 0 for the next spread.
    For X = 0 To game.data.MapObj(0).MapWidth
      For Y = 0 To game.data.MapObj(0).MapHeight
        Temp4(X, Y) = 0
        If SupplyMatrix(X, Y) > -1 Then
          Temp4(X, Y) = 1
          SupplyMatrixDistance(X, Y) = 0
        End If
      Next
    Next
    D = 0
    Do
      OK = 0
      D = D + 1
      For X = 0 To game.data.MapObj(0).MapWidth
        For Y = 0 To game.data.MapObj(0).MapHeight
          If Temp4(X, Y) = D Then
            For i = 1 To 6
              tempcoord = game.HandyFunctionsObj.HexNeighbour(X, Y, 0, i)
              If tempcoord.onmap Then
                With game.data.MapObj(0).HexObj(X, Y)
                  ' Only the source hex must belong to us, so a group reaches one hex into foreign
                  ' land but spreads no further from there.
                  If .Regime = GetGameDataTurn() And Temp4(tempcoord.x, tempcoord.y) = 0 Then
                    Temp4(tempcoord.x, tempcoord.y) = D + 1
                    SupplyMatrix(tempcoord.x, tempcoord.y) = SupplyMatrix(X, Y)
                    SupplyMatrixDistance(tempcoord.x, tempcoord.y) = D
                    OK = 1
                  End If
                End With
              End If
            Next i
          End If
        Next
      Next
    Loop Until OK = 0 Or D = 4

    For X = 0 To game.data.MapObj(0).MapWidth
      For Y = 0 To game.data.MapObj(0).MapHeight
        Temp4(X, Y) = 0
        ' A hex counts as supplied when we own it and its real cost is at most RuleVar(53). Every
        ' other hex starts at 9999.
        If SupplyMatrixReal(X, Y) <= game.data.RuleVar(53) And game.data.MapObj(0).HexObj(X, Y).Regime = GetGameDataTurn() Then
          Temp4(X, Y) = 1
          DistanceFromSuppliedHex(X, Y) = 1
        Else
          DistanceFromSuppliedHex(X, Y) = 9999
        End If
      Next
    Next
    D = 0
    Do
      OK = 0
      D = D + 1
      For X = 0 To game.data.MapObj(0).MapWidth
        For Y = 0 To game.data.MapObj(0).MapHeight

          If Temp4(X, Y) = D Then
            For i = 1 To 6
              tempcoord = game.HandyFunctionsObj.HexNeighbour(X, Y, 0, i)
              If tempcoord.onmap Then
                With game.data.MapObj(0).HexObj(tempcoord.x, tempcoord.y)
                  ' The spread enters only hexes we do not own, so our own unsupplied hexes stay
                  ' at 9999. A foreign hex next to a supplied hex also reads 1, and the largest
                  ' distance set is 6.
                  If .Regime <> GetGameDataTurn() And Temp4(tempcoord.x, tempcoord.y) = 0 Then
                    Temp4(tempcoord.x, tempcoord.y) = D + 1
                    DistanceFromSuppliedHex(tempcoord.x, tempcoord.y) = D
                    OK = 1
                  End If
                End With
              End If
            Next i
          End If
        Next
      Next
    Loop Until OK = 0 Or D = 6
    ' Screenshots are taken only when the caller passes tlog and ScreenyLog is on. With OnlyReal,
    ' the method has already returned before this point.
    If tlog = True And ScreenyLog = True Then
      AddLog("MAKE SUPPLY MATRIX")
      AddLog("")
      AddLog("Screenshots have been made")
      Screenshot(1, "MakeSupplyMatrix_Real", SupplyMatrixReal)
      Screenshot(1, "MakeSupplyMatrix_Prognosis", SupplyMatrixPrognosis)
      Screenshot(1, "MakeSupplyMatrix", SupplyMatrix)
      Screenshot(1, "MakeSupplyMatrix_Distance", SupplyMatrixDistance)
      Screenshot(1, "DistanceFromSuppliedHex", DistanceFromSuppliedHex)
    End If

  End Sub




End Class
