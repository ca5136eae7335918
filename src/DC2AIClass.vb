''' <summary>
''' The DC2-style AI (Data.UseAI = 2). It keeps the settings (VAR_*, most read from the "DC2 AI"
''' rule vars) and the full-map matrices the fronts, theaters and world simulation read, builds
''' the planners' matrices (DC2AIClass.PlannerMatrices) and runs an AI regime's turn (DC2AIClass.Turn).
''' Matrices are full map (AIMatrix(ai)) unless a window (Left, Top, Width, Height) is given.
''' </summary>
Partial Public Class DC2AIClass
    Public game As GameClass
    Public CustomCalls As CustomDC2AICalls
    ''' <summary>The six neighbours (direction 0-5) of every hex of map 0.</summary>
    Public TempHexNeighbour(,,) As Coordinate

    Public frontMatrix As AIMatrix
    Public frontlinesMatrix As AIMatrix
    Public friendlySupplyMatrix As AIMatrix
    Public friendlySupplyMatrixCameFrom As AICoordinateMatrix
    Public enemySupplyMatrix As AIMatrix
    Public enemySupplyMatrixCameFrom As AICoordinateMatrix
    Public enemyBoostMatrix As AIMatrix
    Public probableOwner As AIMatrix
    Public friendlyDistance As AIMatrix

    Public VAR_MATRIX_ZONES As AIMatrix
    Public VAR_MATRIX_RETREAT As AIMatrix
    Public VAR_MATRIX_STRENGTH As AIMatrix
    Public VAR_MATRIX_SUPERFRONT As AIMatrix
    Public VAR_SUPPLY_ACTIVE(,) As Boolean
    Public VAR_SUPPLY_X(,) As Integer
    Public VAR_SUPPLY_Y(,) As Integer

    Public VAR_SUPPLY_MAXIMUM_RANGE, VAR_SUPPLY_25PERCENT_RANGE, VAR_SUPPLY_50PERCENT_RANGE, VAR_SUPPLY_75PERCENT_RANGE As Integer
    Public VAR_SUPPLY_FRIENDLY_MOVETYPE, VAR_SUPPLY_ENEMY_MOVETYPE As Integer
    Public VAR_MOVE_MAXIMUM_RANGE As Integer = 20
    Public VAR_HEX_STACK_REGULAR As Integer
    Public VAR_FRONTLINE_DEPTH As Integer = 3
    Public VAR_FRONTLINE_MAX_LENGTH As Integer = 12
    Public VAR_ZONES_TYPE As Integer
    Public VAR_ENEMYMOVE_PROGNOSIS_MODE As Integer
    Public VAR_OFFENSIVE_ZONE_IS_ALL_OUT_MODE As Integer
    Public VAR_TOPUNIT_STIMULUS As Integer
    Public VAR_SUPERFRONT_HQLEVEL As Integer
    Public VAR_SIEGE_SIMULATION_MAX_ENTR As Integer
    Public VAR_POWERPERENEMYHEX As Integer
    Public VAR_VP_AT_DEFEAT As Integer
    Public VAR_SSHQ_SIZE1 As Integer
    Public VAR_REINFORCEMENTS_FRIENDLY, VAR_REINFORCEMENTS_ENEMY As Integer
    Public VAR_GARRISON_RULE1_MIN_VP, VAR_GARRISON_RULE1_MAX_ENEMY_DISTANCE As Integer
    Public VAR_GARRISON_RULE2_MIN_VP, VAR_GARRISON_RULE2_MAX_ENEMY_DISTANCE As Integer
    Public VAR_GARRISON_MIN_VP_ALWAYS, VAR_FORTRESSMODE_MIN_VP As Integer
    Public VAR_MODIFY_MINIMUM_ATTACK As Single
    Public VAR_DEFENSIVE_WORLD_MODIFIER_FRIENDLY As Single = 1
    Public VAR_DEFENSIVE_WORLD_MODIFIER_ENEMY As Single = 1
    Public VAR_USE_SUPERFRONTS, VAR_DEBUG_ON, VAR_SIEGE_SIMULATION, VAR_HAMMER_OUT_POCKETS As Boolean
    Public VAR_EMPHASIS_FOR_CONCENTRIC, VAR_EMPHASIS_AGAINST_CONCENTRIC As Boolean
    Public VAR_STRATEGIC_WEAKNESS_AT_BOTTLENECK As Boolean = True
    Public VAR_STRENGTH_MOD_IS_ALSO_COMBAT_ADV_MOD, VAR_DC4_ATTACKUNIT_IS_IMPORTANT As Boolean
    Public VAR_ALLOW_OPPORTUNITY_ENCIRCLE As Boolean = True
    Public VAR_ALLOW_THREAT_ENCIRCLE As Boolean = True

    Private LogTxt As New List(Of String)

    ''' <summary>The map the AI plays on: map 0 of the current data.</summary>
    Public ReadOnly Property map As MapClass
        Get
            Return game.Data.MapObj(0)
        End Get
    End Property

    Public Sub New(ByVal tgame As GameClass)
        game = tgame
        CustomCalls = New CustomDC2AICalls(Me)
    End Sub

    ''' <summary>Reads the settings for the regime whose turn it is from the DC2 AI rule vars.</summary>
    Public Sub InitVars()
        Dim d As DataClass = game.Data
        VAR_SUPPLY_MAXIMUM_RANGE = CInt(d.RuleVar(3))
        VAR_SUPPLY_25PERCENT_RANGE = CInt(VAR_SUPPLY_MAXIMUM_RANGE * 0.75)
        VAR_SUPPLY_50PERCENT_RANGE = CInt(VAR_SUPPLY_MAXIMUM_RANGE * 0.5)
        VAR_SUPPLY_75PERCENT_RANGE = CInt(VAR_SUPPLY_MAXIMUM_RANGE * 0.25)
        VAR_SUPPLY_FRIENDLY_MOVETYPE = CInt(d.RuleVar(99))
        VAR_SUPPLY_ENEMY_MOVETYPE = CInt(d.RuleVar(99))
        VAR_HEX_STACK_REGULAR = Math.Max(1, CInt(d.RuleVar(30)))
        VAR_VP_AT_DEFEAT = CInt(d.RuleVar(265))
        VAR_GARRISON_RULE1_MIN_VP = CInt(d.RuleVar(919))
        VAR_GARRISON_RULE1_MAX_ENEMY_DISTANCE = CInt(d.RuleVar(920))
        VAR_GARRISON_MIN_VP_ALWAYS = CInt(d.RuleVar(922))
        VAR_GARRISON_RULE2_MIN_VP = CInt(d.RuleVar(923))
        VAR_GARRISON_RULE2_MAX_ENEMY_DISTANCE = CInt(d.RuleVar(924))
        VAR_REINFORCEMENTS_FRIENDLY = CInt(d.RuleVar(929))
        VAR_REINFORCEMENTS_ENEMY = CInt(d.RuleVar(930))
        VAR_FRONTLINE_DEPTH = If(d.RuleVar(932) > 0, CInt(d.RuleVar(932)), 3)
        VAR_FRONTLINE_MAX_LENGTH = If(d.RuleVar(933) > 0, CInt(d.RuleVar(933)), 12)
        VAR_FORTRESSMODE_MIN_VP = CInt(d.RuleVar(939))
        VAR_DEBUG_ON = d.RuleVar(941) = 1
        VAR_MODIFY_MINIMUM_ATTACK = d.RuleVar(942)
        VAR_USE_SUPERFRONTS = d.RuleVar(958) > 0
        VAR_SUPERFRONT_HQLEVEL = CInt(d.RuleVar(958))
        VAR_ENEMYMOVE_PROGNOSIS_MODE = CInt(d.RuleVar(962))
        VAR_ZONES_TYPE = CInt(d.RuleVar(963))
        VAR_SSHQ_SIZE1 = CInt(d.RuleVar(967))
        VAR_TOPUNIT_STIMULUS = CInt(d.RuleVar(982))
        VAR_STRENGTH_MOD_IS_ALSO_COMBAT_ADV_MOD = d.RuleVar(985) = 1
        VAR_OFFENSIVE_ZONE_IS_ALL_OUT_MODE = CInt(d.RuleVar(986))
        VAR_SIEGE_SIMULATION = d.RuleVar(991) > 0
        VAR_SIEGE_SIMULATION_MAX_ENTR = CInt(d.RuleVar(991))
        VAR_EMPHASIS_FOR_CONCENTRIC = d.RuleVar(993) = 1
        VAR_EMPHASIS_AGAINST_CONCENTRIC = d.RuleVar(994) = 1
        VAR_HAMMER_OUT_POCKETS = VAR_ZONES_TYPE <> 2

        VAR_MATRIX_ZONES = ReadSlotMatrix(If(VAR_ZONES_TYPE > 0, CInt(d.RuleVar(965)), -1), CInt(d.RuleVar(964)), 0, VAR_ZONES_TYPE > 0)
        VAR_MATRIX_RETREAT = ReadSlotMatrix(CInt(d.RuleVar(980)), CInt(d.RuleVar(964)), 100, False)
        VAR_MATRIX_STRENGTH = ReadSlotMatrix(CInt(d.RuleVar(981)), CInt(d.RuleVar(964)), 100, False)
        VAR_MATRIX_SUPERFRONT = ReadSlotMatrix(If(VAR_USE_SUPERFRONTS, CInt(d.RuleVar(959)), -1), CInt(d.RuleVar(960)), 0, VAR_USE_SUPERFRONTS)

        ' Enemy power per enemy hex holding units.
        Dim pow, hexes As Integer
        For x As Integer = 0 To map.MapWidth
            For y As Integer = 0 To map.MapHeight
                If map.HexObj(x, y).UnitCounter > -1 AndAlso IsEnemyRegime(map.HexObj(x, y).Regime) Then
                    hexes += 1
                    For i As Integer = 0 To map.HexObj(x, y).UnitCounter
                        pow += game.Data.UnitObj(map.HexObj(x, y).UnitList(i)).TempUnitPowerAbs
                    Next
                End If
            Next
        Next
        VAR_POWERPERENEMYHEX = CInt(pow / Math.Max(1, hexes))
        If CustomCalls.HasCustumCalls Then CustomCalls.CustomRuleInitVars()
    End Sub

    ''' <summary>
    ''' A full-map matrix of area slot slot, after event eventNr (when set, above 0) has set it;
    ''' without such an event every hex gets defaultValue unless readAnyway.
    ''' </summary>
    Private Function ReadSlotMatrix(ByVal eventNr As Integer, ByVal slot As Integer, ByVal defaultValue As Integer, ByVal readAnyway As Boolean) As AIMatrix
        Dim m As New AIMatrix(Me)
        Dim useEvent As Boolean = eventNr > 0 And eventNr <= game.Data.EventCounter
        If useEvent Then game.EventRelatedObj.DoCheckSpecificEvent(eventNr)
        For x As Integer = 0 To map.MapWidth
            For y As Integer = 0 To map.MapHeight
                m.Value(x, y) = If(useEvent Or readAnyway, map.HexObj(x, y).AreaCode(slot), defaultValue)
            Next
        Next
        Return m
    End Function

    ''' <summary>Fills TempHexNeighbour for map 0 (off-map neighbours are blank, onmap False).</summary>
    Public Sub SetTempHexNeighbours()
        Dim m As MapClass = game.Data.MapObj(0)
        ReDim TempHexNeighbour(m.MapWidth, m.MapHeight, 5)
        For x As Integer = 0 To m.MapWidth
            For y As Integer = 0 To m.MapHeight
                For d As Integer = 0 To 5
                    ' Off the map the neighbour is a blank (0,0) coordinate, so callers may read a
                    ' matrix at it before testing onmap.
                    Dim c As Coordinate = game.HandyFunctionsObj.HexNeighbour(x, y, 0, d + 1)
                    If c.onmap Then TempHexNeighbour(x, y, d) = c
                Next
            Next
        Next
    End Sub

    ''' <summary>Map column of column tx of a matrix starting at tleft (wraps on a looping map).</summary>
    Public Function GetRealX(ByVal tx As Integer, ByVal tleft As Integer) As Integer
        tx += tleft
        If map.MapLoop Then
            Do While tx > map.MapWidth
                tx -= map.MapWidth + 1
            Loop
        End If
        Return tx
    End Function

    ''' <summary>Column in a matrix starting at tleft of map column tx; the inverse of GetRealX.</summary>
    Public Function GetMatrixX(ByVal tx As Integer, ByVal tleft As Integer) As Integer
        If map.MapLoop And tx < tleft Then tx += map.MapWidth + 1
        Return tx - tleft
    End Function

    Public Function GetRegime(ByVal nr As Integer) As Integer
        Return game.HandyFunctionsObj.GetRegime(nr)
    End Function

    ''' <summary>The regime the AI plays for: the turn's regime, or its uber regime.</summary>
    Public Function GetGameDataTurn() As Integer
        Return GetRegime(game.Data.Turn)
    End Function

    ''' <summary>True for a regime at war with the regime whose turn it is.</summary>
    Public Function IsEnemyRegime(ByVal regnr As Integer) As Boolean
        If regnr < 0 Then Return False
        If CustomCalls.TargetRegimeRelationIsActuallyNotWar(game.Data.Turn, regnr) Then Return False
        Return game.HandyFunctionsObj.IsHostileNotSelf(game.Data.Turn, regnr)
    End Function

    Public Sub ClearLog()
        LogTxt.Clear()
    End Sub

    Public Sub AddLog(ByVal s As String)
        LogTxt.Add(s)
    End Sub

    ''' <summary>Writes the log to logs\DC2AI_turn_round_name.txt and empties it.</summary>
    Public Sub WriteLog(ByVal name As String)
        game.HandyFunctionsObj.WriteLogLines("DC2AI_" & game.Data.Turn & "_" & game.Data.Round & "_" & name, LogTxt, LogTxt.Count - 1)
        LogTxt.Clear()
    End Sub
End Class
