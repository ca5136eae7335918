''' <summary>
''' A front of the DC2 AI: its id and type (FRONTTYPE_*), stance (FRONTSTANCE_*, 4 = full
''' retreat), its units, the hexes it holds (frontMatrix = FrontID) or targets (Coords) and the
''' strength figures and statistics the theater and world calculations keep on it.
''' </summary>
Public Class AIFront
    Public ai As DC2AIClass
    Public FrontID As Integer
    Public FrontType As Integer
    Public Stance As Integer
    Public StartStance As Integer
    Public TargetFrontID As Integer
    Public units As New AIUnitList
    Public artUnits As New AIUnitList
    Public orgUnits As New AIUnitList
    Public Coords(0) As Coordinate
    Public coordCount As Integer = -1
    Public targetX As Integer = -1
    Public targetY As Integer = -1
    Public Strength As Single
    Public AverageStrength As Single
    Public OrigAverageStrength As Single
    Public UnitCountRatio As Single
    Public strengthModifier As Integer = 100
    Public OffensiveModifier As Integer = 100
    Public enemyPower As Integer
    Public addedFictivePower As Integer
    Public FrontHexes As Integer
    Public Distance As Integer
    Public DefensiveZone As Integer
    Public OffensiveZone As Integer
    Public RealRetreat As Boolean
    Public receivedJoin As Integer
    Public hasSupplySource As Boolean
    Public vpScoreAveragePercent As Integer
    Public retreatAverageScore As Integer
    Public tempOrigAutomatonPower As Integer
    Public tempDelivered As Boolean
    Public StatIterationCount As Integer
    Public StatAvgPercentageOutOfSupply As Integer
    Public StatLastPercentageOutOfSupply As Integer
    Public statLastPowerPercentageRun1 As Integer
    Public StatLastPowerPercentageFullRun As Integer
    Public statsHexLeftPercentage As Integer

    Public Sub New(ByRef tai As DC2AIClass, ByVal tfrontid As Integer)
        ai = tai
        FrontID = tfrontid
    End Sub

    Public Function HasCoord(ByVal x As Integer, ByVal y As Integer) As Boolean
        For i As Integer = 0 To coordCount
            If Coords(i).x = x And Coords(i).y = y Then Return True
        Next
        Return False
    End Function

    ''' <summary>The average hex of Coords (zone -1) or of the hexes of defensive zone nr zone; onmap False when there are none.</summary>
    Public Function GetAverageFrontCoordinate(ByVal zone As Integer) As Coordinate
        Dim c As Coordinate
        Dim n, sx, sy As Integer
        If zone = -1 Then
            For i As Integer = 0 To coordCount
                sx += Coords(i).x
                sy += Coords(i).y
            Next
            n = coordCount + 1
        Else
            For x As Integer = 0 To ai.map.MapWidth
                For y As Integer = 0 To ai.map.MapHeight
                    If ai.VAR_MATRIX_ZONES.Value(x, y) = zone Then
                        sx += x
                        sy += y
                        n += 1
                    End If
                Next
            Next
        End If
        If n > 0 Then
            c.x = CInt(sx / n)
            c.y = CInt(sy / n)
            c.onmap = True
        End If
        Return c
    End Function

    ''' <summary>The power points of the front's units, artillery units included when withArt.</summary>
    Public Function GetPowerUnderFront(ByVal withArt As Boolean) As Integer
        Dim power As Integer
        For Each list As AIUnitList In If(withArt, {units, artUnits}, {units})
            For i As Integer = 0 To list.counter
                Dim unr As Integer = ai.game.HandyFunctionsObj.GetUnitByAIid(list.AIid(i))
                If unr > -1 Then power += ai.game.HandyFunctionsObj.GetPowerPtsAbsolute(unr, False, True)
            Next
        Next
        Return power
    End Function

    ''' <summary>The fronts bordering this front's hexes: Id = front id, Weight = bordering hex sides.</summary>
    Public Function GetNeighbourFrontList() As SimpleList
        Dim list As New SimpleList
        For x As Integer = 0 To ai.map.MapWidth
            For y As Integer = 0 To ai.map.MapHeight
                If ai.frontMatrix.Value(x, y) = FrontID Then
                    For d As Integer = 0 To 5
                        Dim nb As Coordinate = ai.TempHexNeighbour(x, y, d)
                        If nb.onmap AndAlso ai.frontMatrix.Value(nb.x, nb.y) > 0 AndAlso ai.frontMatrix.Value(nb.x, nb.y) <> FrontID Then
                            list.AddWeight(ai.frontMatrix.Value(nb.x, nb.y), 1)
                        End If
                    Next
                End If
            Next
        Next
        Return list
    End Function

    ''' <summary>True when a hex of this front borders an own hex that belongs to no front.</summary>
    Public Function HasFriendlyZeroBorder() As Boolean
        For x As Integer = 0 To ai.map.MapWidth
            For y As Integer = 0 To ai.map.MapHeight
                If ai.frontMatrix.Value(x, y) = FrontID Then
                    For d As Integer = 0 To 5
                        Dim nb As Coordinate = ai.TempHexNeighbour(x, y, d)
                        If nb.onmap AndAlso ai.frontMatrix.Value(nb.x, nb.y) = 0 AndAlso ai.map.HexObj(nb.x, nb.y).Regime = ai.game.Data.Turn Then Return True
                    Next
                End If
            Next
        Next
        Return False
    End Function
End Class
