' Holds the AI's shared working state and the top-level routines that carry out one regime's AI
' turn. The state is map-sized scratch grids, per-area and per-corps arrays, and tuning values.
' ExecuteAI plays hand cards, builds temporary categories and fighter coverage, and caches each
' group's HQ. It then ranks corps by power and runs MoveAndAttackCorps for each corps that can
' still move, then does strategic transfers, restores temp groups and rebuilds the supply matrix.
' The smaller routines set air-intercept thresholds, lay roads from owned locations, score areas
' by the strength around them, and repeatedly build the best-weighted location type. Routines and
' scenario events pass choices to each other through game.EditObj.AreaX and AreaY, with -1 meaning
' nothing was chosen.
Partial Public Class NewAIClass
    Inherits Object

    ''' <summary>
    ''' VB array bounds are inclusive, so each of these map grids has 161 by 151 cells.
    ''' </summary>
    Public ptemp(160, 150) As Integer
    Public ptemp2(160, 150) As Integer
    Public ptemp3(160, 150) As Integer
    ''' <summary>
    ''' These per-item buffers have 9000 slots each, indexes 0 to 8999.
    ''' </summary>
    Public atemp(8999) As Integer
    Public atemp2(8999) As Integer
    Public ptempb(8999) As Boolean
    Public stemp(8999) As Integer
    ''' <summary>
    ''' A map-sized boolean grid with the same 160 by 150 bounds as the integer scratch grids above.
    ''' </summary>
    Public pmatrix As New MapMatrix2Boolean(160, 150)
    Public TscoreMatrix(160, 150) As Integer
    Public TscoreCounterMatrix(160, 150) As Integer
    ''' <summary>
    ''' Arrays declared with bound 0 or 1 start at their smallest size; per-group ones are grown
    ''' with ReDim Preserve before use, as ExecuteAI does for TempGroupHQ and CorpsLoc.
    ''' </summary>
    Public AreaClosestEnemy(0) As Integer
    Public SupplyMatrix(1, 1) As Integer
    Public SupplyCounterMatrix(1, 1) As Integer
    Public SupplyTempOwnerMatrix(1, 1) As Integer
    Public SupplyMatrixReal(1, 1) As Integer
    Public SupplyMatrixPrognosis(1, 1) As Integer
    Public SupplyMatrixPrognosisEasyRoads(1, 1) As Integer
    Public DistanceFromSuppliedHex(1, 1) As Integer
    Public BottleNeckMatrix(1, 1) As Integer
    Public SupplyMatrixRealCameFrom(1, 1) As Coordinate
    Public SupplyMatrixPrognosisCameFrom(1, 1) As Coordinate
    Public SupplyMatrixOpHQReal(1, 1) As Integer
    Public SupplyMatrixOpHQPrognosis(1, 1) As Integer
    Public SupplyMatrixOpHQRealCameFrom(1, 1) As Coordinate
    Public SupplyMatrixOpHQPrognosisCameFrom(1, 1) As Coordinate
    Public DistFromFrontline(1, 1) As Integer
    Public FullAdvanceMatrix(160, 150) As Integer
    Public SupplyMatrixEnemyReal(1, 1) As Integer
    Public SupplyMatrixEnemyPrognosis(1, 1) As Integer
    Public SupplyMatrixEnemyRealCameFrom(1, 1) As Coordinate
    Public SupplyMatrixEnemyPrognosisCameFrom(1, 1) As Coordinate
    Public SupplyMatrixDistance(1, 1) As Integer
    Public AdvanceAxisMatrix(160, 150) As Integer
    Public HexOccupyMatrix(1, 1) As Integer
    Public FighterMatrix(1, 1) As Integer
    ''' <summary>
    ''' Each of these three-dimensional grids holds 91 map layers of 161 by 151 cells, which is 91 *
    ''' 24311 = 2,212,301 entries. The six such arrays are all allocated when the object is
    ''' constructed.
    ''' </summary>
    Public MoveMatrix(90, 160, 150) As Integer
    Public MoveMatrixCameFrom(90, 160, 150) As sCoordinate
    Public MoveMatrixUnit(90) As Integer
    Public MoveMatrixCloseRoad(90) As Coordinate
    Public AreaSupplyBorderCount(0) As Integer
    Public AreaSupplyBorder(0, 0) As Integer
    Public AreaSupplyBorderEither(0, 0) As Integer
    Public AreasupplyborderSea(0, 0) As Integer
    Public RandomAreaNeighbourCount(0) As Integer
    Public RandomAreaNeighbour(0, 0) As Integer
    Public EnemyMatrix(90, 160, 150) As Integer
    Public EnemyMatrixCameFrom(90, 160, 150) As sCoordinate
    Public EnemyMatrixUnit(90) As Integer
    Public EnemyMatrix2CameFrom(90, 160, 150) As sCoordinate
    Public EnemyMatrix2(90, 160, 150) As Integer
    Public FriendlyPowerDispersed(1, 1) As Integer
    Public EnemyPowerDispersed(1, 1) As Integer
    Public MoveMatrixUnitMarker(90) As Integer
    Public TempMoveMatrixUnitMarker(90) As Integer
    Public HistoryMove(8999) As SimpleList
    Public CombatMatrix(1, 1) As Single
    Public tArea(1, 1) As Integer
    Public DistToTArea(1, 1) As Integer
    Public DistFromTArea(1, 1) As Integer
    Public FrontlineArea(1, 1) As Integer
    Public EnemyFrontlineArea(1, 1) As Integer
    Public TempOwner(1, 1) As Integer
    Public TempCounterOwner(1, 1) As Integer
    Public AreaGroup(1) As Integer
    Public AreaExtraVP(1) As Integer
    Public OldExtraVP(1) As Integer
    Public AreaMatrixNarrow(1, 1) As Integer
    Public AreaMatrixWide(1, 1) As Integer
    Public AreaBorderNoBridge(1, 1) As Integer
    Public AreaIsExtra(1) As Boolean
    Public AreaBroadBorder(1, 1) As Integer
    Public AreaNarrowBorder(1, 1) As Integer
    Public AreaBorder(1, 1) As Integer
    Public AreaWideBorder(1, 1) As Integer
    Public HisAreaDistance(1, 1) As Integer
    Public HisAreaDistanceFriendly(1, 1) As Integer
    Public AreaCenter(1) As Coordinate
    Public AreaBridges(1) As SimpleList
    Public AreaFuzzyVP(1) As Integer
    Public AreaDefensive(1) As Integer
    Public CorpsStrength(1) As Integer
    Public AreaStrength(1) As Integer
    Public CounterAttackPossible(1, 1) As Integer
    Public CorpsStrategic(1) As Boolean
    Public CorpsLoc(1) As Integer
    Public CorpsTarget(1) As Integer
    Public CorpsSource(1) As Integer
    Public CorpsMove(1) As Integer
    Public CorpsTopGroup(1) As Integer
    Public CorpsEngineer(1) As Boolean
    Public AreaOwner(1) As Integer
    Public AreaEnemy(1) As Integer
    Public AreaStartEnemy(1) As Integer
    Public AreaIsHistoricalArea(1) As Integer
    Public AreaCounterPower(1) As Integer
    Public AreaCounterDirections(1, 9) As Integer
    Public AreaCounterRegime(1, 9) As Integer
    Public AreaCounterStep(1) As Integer
    Public AverageAreaEntrench(1) As Integer
    Public CorpsMoveProgress(1) As Integer
    Public CorpsStance(1) As Integer
    Public CorpsStartLoc(1) As Integer
    Public CorpsFirstAreaBattle(1) As Integer
    Public CorpsTopRatio(1) As Single
    Public CorpsBottleneck(1) As Integer
    Public CorpsOldDefend(1) As Integer
    Public TempGroupHQ(1) As Integer
    Public CorpsTempStrength(1) As Integer
    Public FriendlySupply(1) As Integer
    Public StartFriendlySupply(1) As Integer
    Public EnemySupply(1) As Integer
    Public AreaSteps(1, 1) As Integer
    Public CorpsEntrench(1) As Integer
    Public EnemySupplyGone(1) As Integer
    Public StartEnemySupplyGone(1) As Integer
    Public CorpsAirStrength(1) As Integer
    Public CorpsTempAirStrength(1) As Integer
    Public CorpsAirEffect(1) As Integer
    Public corpsstartStrength(1) As Integer
    Public CorpsLandStrength(1) As Integer
    Public CorpsPowerLeft(1) As Integer
    Public CorpsAttack(1) As Integer
    Public CorpsDefend(1) As Integer
    Public GroupType(1) As Integer
    Public GroupHis(1) As Integer
    Public GroupName(1) As String
    Public GroupAttack(1) As Integer
    Public GroupDefend(1) As Integer
    Public GroupFallBack(1) As Integer
    Public GroupFollowUp(1) As Integer
    Public TempGroupTarget(1) As Integer
    Public GroupHQNeed(1) As Integer
    Public SeaBorder(1, 1) As Integer
    Public SeaMatrix(1, 1) As Integer
    ''' <summary>
    ''' These are ordinary public fields, not Const declarations, so their values can be changed at
    ''' run time despite the naming.
    ''' </summary>
    Public DIFFICULTY_LEVEL_MOVES_FOR_BEST_MOVE As Integer = 50
    Public DIFFICULTY_LEVEL_STRATEGY_MOVES As Integer = 500
    Public CONST_ARTMULTI As Single = 2.0F
    Public CONST_AIRMULTI As Single = 1.5F
    Public CONST_LANDDEFMULTI As Single = 2.0F
    Public StrTempCorps(0) As Integer
    Public StrTempCorpsMod(0) As Single
    Public StrCurSides(0) As Integer
    Public StrCounterAttack(0, 0) As Integer
    Public StrLandEnemySupply(0) As Integer
    Public StartStrLandEnemySupply(0) As Integer
    Public StrOrigAreaOwner(0) As Integer
    Public StrAreaEntrench(0) As Integer
    Public StrAreaNegPow(0) As Integer
    Public LogTxt(0) As String
    Public LogTxt2(0) As String

    ''' <summary>
    ''' Keeps the game reference that every routine here reads and writes through.
    ''' </summary>
    Public Sub New(ByVal tgame As GameClass)
        game = tgame

        ' -1 is the "none" marker, the same value used for unset areas, units and coordinates
        ' throughout this class.
        LastRegime = -1

    End Sub

    ''' <summary>
    ''' For every unit of the regime whose turn it is that has a historical record, this tries each
    ''' of its hand cards. A card is skipped unless both its variable cost and its PP cost can be
    ''' paid. The target is chosen by the card's AI advice event if it has one, otherwise at random.
    ''' </summary>
    Sub PlayCards(ByVal eventgroup As Integer, ByVal alllog As Boolean)

        If alllog = True Then AddLog("PLAY HAND CARDS OF UNITS?")
        If alllog = True Then AddLog("")

        Dim q As Integer = 0

        Dim z As Integer = 0
        Dim i As Integer = 0
        Dim ii As Integer = 0
        Dim uindex As Integer = 0

        Dim k As Integer = game.Data.UnitCounter
        For m As Integer = q To k
            If game.Data.UnitObj(m).PreDef = -1 And game.Data.UnitObj(m).Historical > -1 And game.Data.UnitObj(m).Regime = game.Data.Turn Then
                uindex = game.Data.UnitObj(m).Historical
                ' The hand is walked from the last card to the first. If playing a card removes it
                ' from the hand, the lower indices still to be visited keep their positions.
                For i = game.Data.HistoricalUnitObj(uindex).HandCardCounter To 0 Step -1
                    z = game.Data.HistoricalUnitObj(uindex).HandCard(i)
                    Dim fl As Integer = 1

                    ' If the unit has no variable of the cost type at all, fl stays 1 and the card
                    ' counts as affordable. The check fails only when a matching variable holds
                    ' less than the required quantity.
                    If game.Data.ActionCardObj(z).HisVarCostType > -1 Then
                        For ii = 0 To game.Data.HistoricalUnitObj(uindex).HisVarCount
                            If game.Data.HistoricalUnitObj(uindex).HisVarType(ii) = game.Data.ActionCardObj(z).HisVarCostType Then
                                If game.Data.HistoricalUnitObj(uindex).HisVarValue(ii) < game.Data.ActionCardObj(z).HisVarCostQty Then
                                    fl = 0
                                End If
                            End If
                        Next
                    End If

                    ' The PP cost is compared against the regime's current ResPts, which earlier
                    ' plays in this same loop may already have lowered.
                    If game.Data.ActionCardObj(z).PPCost > game.Data.RegimeObj(game.Data.Turn).ResPts Then
                        fl = 0
                    End If
                    If fl = 1 Then
                        If game.Data.ActionCardObj(z).PreExecuteEvent > -1 Then
                            If alllog = True Then AddLog("")
                            If alllog = True Then AddLog(game.Data.UnitObj(m).Name & " has card with pre-execute event: " & game.Data.ActionCardObj(z).Title)
                            ' The owning unit is selected before the pre-event runs, so the event
                            ' acts in the context of the card's owner.
                            game.EditObj.UnitSelected = m
                            game.ProcessingObj.PlayCardPreEvent(z)
                        Else
                            If alllog = True Then AddLog(game.Data.UnitObj(m).Name & " has card: " & game.Data.ActionCardObj(z).Title)
                        End If

                        If game.Data.ActionCardObj(z).AILabel > 0 Then

                            If alllog = True Then AddLog("Calling event for advice on what to play: " & game.Data.EventObj(game.Data.ActionCardObj(z).AILabel).Name & ". event either sets areax=unit# to play on or areax,areay=hex to play on.")

                            ' AreaX and AreaY are cleared first, so a value left over from an
                            ' earlier call cannot be mistaken for the event's choice.
                            game.EditObj.AreaX = -1
                            game.EditObj.AreaY = -1
                            game.EventRelatedObj.DoCheckSpecificEvent(game.Data.ActionCardObj(z).AILabel, game.Data.ActionCardObj(z).TempVar0, game.Data.ActionCardObj(z).TempVar1, m, 0, 0, 0, 0, 0, False)
                            ' A hex target is accepted only if the event set both coordinates and
                            ' the card is tied to an area slot and value.
                            If game.EditObj.AreaX > -1 And game.EditObj.AreaY > -1 And game.Data.ActionCardObj(z).AreaSlot > -1 And game.Data.ActionCardObj(z).AreaValue > -1 Then
                                If alllog = True Then AddLog("PLAYED!!! target hex selected = " & game.EditObj.AreaX.ToString & "," & game.EditObj.AreaY.ToString)
                                game.ProcessingObj.PlayCardByUnit(m, z)

                            Else
                                ' When only AreaX is set and the card targets units, AreaX is read
                                ' as a unit index. It is cleared again before playing so it is not
                                ' taken for a hex.
                                If game.EditObj.AreaX > -1 And game.Data.ActionCardObj(z).UnitSelect = True Then
                                    game.EditObj.UnitSelected = game.EditObj.AreaX
                                    If alllog = True Then AddLog("PLAYED!!! unit target selected = " & game.Data.UnitObj(game.EditObj.UnitSelected).Name)
                                    game.EditObj.AreaX = -1
                                    game.EditObj.AreaY = -1
                                    game.ProcessingObj.PlayCardByUnit(m, z)
                                Else
                                    If alllog = True Then AddLog("event has returned AreaX=-1 indicating we should hold playing the card.")
                                End If
                            End If
                        Else
                            If alllog = True Then AddLog("card has no AIlabel set for instructions event.")

                            ' With no advice event, a unit-target card picks among units flagged
                            ' TempUnitSelectable. Each unit's weight is a random fraction of its
                            ' divisional power, so power 100 draws from 0 to 100 while power 20
                            ' draws only from 0 to 20. After Sort, the last entry is taken.
                            If game.Data.ActionCardObj(z).UnitSelect = True Then
                                Dim plist As New SimpleList()
                                Dim k2 As Integer = game.Data.UnitCounter
                                For ii = 0 To k2
                                    If game.Data.UnitObj(ii).TempUnitSelectable = True Then
                                        plist.Add(ii, CInt(Rnd() * GetDivisionalPower(ii, -1)), 0, 0, 0, 0, 0, True, False)
                                    End If
                                Next

                                If plist.Counter > -1 Then
                                    plist.Sort()
                                    game.EditObj.UnitSelected = plist.Id(plist.Counter)
                                    If alllog = True Then AddLog("PLAYED!!! unit target selected = " & game.Data.UnitObj(game.EditObj.UnitSelected).Name)
                                    game.ProcessingObj.PlayCardByUnit(m, z)
                                End If
                            ElseIf game.Data.ActionCardObj(z).AreaSlot > -1 And game.Data.ActionCardObj(z).AreaValue > -1 Then

                                ' Every hex whose code in the card's area slot equals the card's
                                ' area value becomes a candidate. The id packs x * 1000 + y, so
                                ' hex (12, 34) gives 12034, and Data1 and Data2 carry the
                                ' coordinates. A random weight from 0 to 5000 then makes the first
                                ' entry after Sort a random pick.
                                Dim plist As New SimpleList()
                                For x = 0 To game.Data.MapObj(0).MapWidth
                                    For y = 0 To game.Data.MapObj(0).MapHeight
                                        If game.Data.MapObj(0).HexObj(x, y).AreaCode(game.Data.ActionCardObj(z).AreaSlot) = game.Data.ActionCardObj(z).AreaValue Then
                                            plist.Add(x * 1000 + y, CInt(Rnd() * 5000), x, y, 0, 0, 0, True, False)
                                        End If
                                    Next
                                Next
                                If plist.Counter > -1 Then
                                    plist.Sort()
                                    game.EditObj.AreaX = plist.Data1(0)
                                    game.EditObj.AreaY = plist.Data2(0)
                                    If alllog = True Then AddLog("PLAYED!!!  target hex selected = " & game.EditObj.AreaX.ToString & "," & game.EditObj.AreaY.ToString)
                                    game.ProcessingObj.PlayCardByUnit(m, z)
                                End If
                            Else
                                ' Reached when the card needs neither a unit nor an area target,
                                ' so it is played with whatever selection state is current.
                                If alllog = True Then AddLog("PLAYED!!! card played without any settings <not good>")
                                game.ProcessingObj.PlayCardByUnit(m, z)
                            End If
                        End If
                    End If
                Next
            End If
        Next

    End Sub
    ''' <summary>
    ''' Runs the execution half of the AI turn. The order matters: categories, fighter coverage and
    ''' group HQs are prepared before any corps moves, and the supply matrix is rebuilt only after
    ''' all movement and transfers.
    ''' </summary>
    Sub ExecuteAI()
        Dim plist As SimpleList
        Dim i As Integer
        Dim ii As Integer
        Dim unr As Integer
        Dim pts As Integer
        Dim higherhq As Integer
        Dim fl As Integer

        For i = 0 To MoveMatrixCounter
            ' Clears the bottleneck marker on the turn regime's units before corps processing
            ' begins.
            If game.Data.UnitObj(i).Regime = game.Data.Turn Then game.Data.UnitObj(i).AIBottleneck = 0
        Next

        ' With no groups there is nothing to execute, so the AI is just flagged as finished.
        If GroupCounter < 0 Then
            game.AIRunning = False
        Else
            game.EditObj.TempAIString = "Setting up Execution"
            game.EditObj.AIProgressNow = 0
            game.EditObj.AIProgressMax = 100

            ' LogCounter is reset before each phase, so each WriteLog call gets only that phase's
            ' lines.
            LogCounter = -1
            PlayCards(0, FullLog)
            If FullLog = True Then WriteLog("20_PlayCards")
            LogCounter = -1
            MakeTempCategories(FullLog)
            If FullLog = True Then WriteLog("21_MakeTempCategories")
            LogCounter = -1
            MakeFighterCoverage(FullLog)
            If FullLog = True Then WriteLog("22_MakeFighterCoverage")
            LogCounter = -1

            ' Each group's HQ is computed once here into TempGroupHQ, so later steps can read it
            ' without searching again.
            ReDim Preserve TempGroupHQ(GroupCounter)
            For i = 0 To GroupCounter
                TempGroupHQ(i) = GetGroupHQ(i)
            Next

            'order the corps by their power
            plist = New SimpleList()
            ' ReDim Preserve keeps existing CorpsLoc values, and any newly added groups start at
            ' 0.
            ReDim Preserve CorpsLoc(GroupCounter)
            ' Each corps is scored by land power plus air power scaled by STRATEGY_MOVEDIVIDER.
            ' For each unit whose defend area differs from CorpsLoc, 26000 is added. For each unit
            ' on attack style 3 whose follow-up matches its attack area or is unset, 9000 is added
            ' instead. Example: two units of 3000 power that both differ from CorpsLoc give 6000 +
            ' 52000 = 58000.
            For i = 0 To GroupCounter
                pts = 0
                For unr = 0 To game.Data.UnitCounter
                    If game.Data.UnitObj(unr).Regime = game.Data.Turn And game.Data.UnitObj(unr).AIGroup = i Then
                        pts += game.HandyFunctionsObj.GetPowerPtsAbsolute(unr, True, True)
                        pts += game.HandyFunctionsObj.GetPowerPtsAbsoluteForAirOnly(unr) * STRATEGY_MOVEDIVIDER
                        If CorpsLoc(i) <> game.Data.UnitObj(unr).AIDefend Then
                            pts += 26000
                        ElseIf game.Data.UnitObj(unr).AIAttackStyle = 3 AndAlso (game.Data.UnitObj(unr).AIAttack = game.Data.UnitObj(unr).AIFollowup Or game.Data.UnitObj(unr).AIFollowup = -1) Then
                            pts += 9000
                        End If
                    End If
                Next
                plist.Add(i, pts, 0, 0, 0, 0, 0, True, False)
            Next
            ' ReverseSort puts the highest scores first, so the corps with the most committed or
            ' most powerful units act before the others.
            plist.ReverseSort()

            For ii = 0 To plist.Counter
                i = plist.Id(ii)
                pts = 0
                ' A corps is processed only if at least one of its own units is not predefined, is
                ' on the map and has action points left. The loop stops at the first such unit.
                For unr = 0 To game.Data.UnitCounter
                    If game.Data.UnitObj(unr).Regime = game.Data.Turn And game.Data.UnitObj(unr).AIGroup = i And game.Data.UnitObj(unr).PreDef = -1 And game.Data.UnitObj(unr).X > -1 AndAlso game.HandyFunctionsObj.GetLowestAp(unr, False) > 0 Then
                        pts += 1
                        Exit For
                    End If
                Next
                If pts > 0 Then
                    ' OpGroup is the shared field through which the corps being handled is passed
                    ' to MoveAndAttackCorps.
                    OpGroup = i
                    AddLog("")
                    AddLog("Move And Attack for Corps = " & GroupName(OpGroup))
                    unr = GetGroupHQ(OpGroup)
                    ' When any of rule variables 891 to 893 is set, a corps runs only if its HQ,
                    ' or the HQ's own higher HQ, has a historical ID equal to one of them.
                    ' Otherwise unr becomes -1 and the corps is skipped.
                    If (game.Data.RuleVar(891) > 0 Or game.Data.RuleVar(892) > 0 Or game.Data.RuleVar(893) > 0) AndAlso unr > -1 Then
                        fl = 0
                        higherhq = game.Data.UnitObj(unr).HQ
                        If game.Data.UnitObj(unr).Historical > -1 Then
                            If game.Data.HistoricalUnitObj(game.Data.UnitObj(unr).Historical).ID = game.Data.RuleVar(891) Then fl = 1
                            If game.Data.HistoricalUnitObj(game.Data.UnitObj(unr).Historical).ID = game.Data.RuleVar(892) Then fl = 1
                            If game.Data.HistoricalUnitObj(game.Data.UnitObj(unr).Historical).ID = game.Data.RuleVar(893) Then fl = 1
                        End If
                        If higherhq > -1 Then
                            If game.Data.UnitObj(higherhq).Historical > -1 Then
                                If game.Data.HistoricalUnitObj(game.Data.UnitObj(higherhq).Historical).ID = game.Data.RuleVar(891) Then fl = 1
                                If game.Data.HistoricalUnitObj(game.Data.UnitObj(higherhq).Historical).ID = game.Data.RuleVar(892) Then fl = 1
                                If game.Data.HistoricalUnitObj(game.Data.UnitObj(higherhq).Historical).ID = game.Data.RuleVar(893) Then fl = 1
                            End If
                        End If
                        If fl = 0 Then unr = -1
                    End If
                    ' Rule variable 894 further excludes corps whose HQ's historical type is above
                    ' 7.
                    If unr > -1 And game.Data.RuleVar(894) > 0 AndAlso game.Data.UnitObj(unr).Historical > -1 AndAlso game.Data.HistoricalUnitObj(game.Data.UnitObj(unr).Historical).Type > 7 Then unr = -1
                    If unr > -1 Then
                        AddLog("Fallback = " & GetAreaName(game.Data.UnitObj(unr).AIFallback, True))
                        AddLog("Defend = " & GetAreaName(game.Data.UnitObj(unr).AIDefend, True))
                        AddLog("Attack = " & GetAreaName(game.Data.UnitObj(unr).AIAttack, True))
                        AddLog("Followup = " & GetAreaName(game.Data.UnitObj(unr).AIFollowup, True))
                        AddLog("AttackStyle = " & Str(game.Data.UnitObj(unr).AIAttackStyle))
                        AddLog("--*||*--")
                        MoveAndAttackCorps()
                    Else
                        AddLog("EMPTY CORPS / disabled processing this corps")
                    End If
                End If
            Next

            LogCounter = -1
            ' Strategic transfers run only for a regime whose UberRegime is -1.
            If game.Data.RegimeObj(game.Data.Turn).UberRegime = -1 Then ExecuteStrategicTransfers(FullLog)
            If FullLog = True Then WriteLog("51_ExecuteStrategicTransfers")
            LogCounter = -1
            SetBackTempGroups(FullLog)
            If FullLog = True Then WriteLog("52_SetBackTempGroups")
            LogCounter = -1
            ' The supply matrix is recomputed with both flags false, once every unit has finished
            ' moving.
            MakeSupplyMatrix(False, False)
            game.AIRunning = False
        End If

    End Sub
    ''' <summary>
    ''' Rule variable 842 is both the on/off switch (0 disables) and the multiplier applied to
    ''' friendly air power before it is compared with enemy air power.
    ''' </summary>
    Sub InitSetAirIntercept(ByVal alllog As Boolean)

        If game.Data.RuleVar(842) = 0 Then Exit Sub

        Dim eintrate As Integer
        Dim fintrate As Integer
        Dim intrate As Integer
        Dim instattest As Boolean

        Dim i As Integer = 0
        Dim ua As Integer = 0

        eintrate = 0
        fintrate = 0

        ' Predefined units are skipped. Air power of units that are allied with or belong to the
        ' turn regime goes into the friendly sum, and all other air power goes into the enemy sum.
        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).PreDef = -1 Then
                ua = game.HandyFunctionsObj.GetPowerPtsAbsoluteForAirOnly(i)
                If ua > 0 Then
                    If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.Turn, game.Data.UnitObj(i).Regime, False) = True Then
                        fintrate += ua
                    Else
                        eintrate += ua
                    End If
                End If
            End If
        Next

        fintrate = fintrate * game.Data.RuleVar(842)

        'we set it all to intercept when superior
        If fintrate >= eintrate Then
            intrate = 100
        Else
            ' The intercept chance is proportional. Example: friendly 300 after the multiplier
            ' against enemy 600 gives 100 * 300 / 600 = 50.
            intrate = 100 * fintrate / eintrate
        End If
        ' A single random roll decides for the whole regime, so every own air unit gets the same
        ' stance this turn.
        Dim rv As Single = Rnd() * 100
        If intrate > rv Then
            instattest = True
        Else
            instattest = False
        End If

        If alllog = True Then AddLog("friendly airpower = " & fintrate.ToString & ", enemy airpower = " & eintrate.ToString & " intercept = " & instattest.ToString)

        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).PreDef = -1 Then
                ua = game.HandyFunctionsObj.GetPowerPtsAbsoluteForAirOnly(i)
                If ua > 0 Then
                    ' Only the turn regime's own units are changed here; allies counted in the
                    ' friendly sum are left alone.
                    If game.Data.Turn = game.Data.UnitObj(i).Regime Then
                        'just intercept -> in every stance
                        If instattest = True Then

                            'if we intercept then intercept as soon as possible
                            If Rnd() > 0.5 Then
                                ' When intercepting, the readiness stop is set at random to 75 or
                                ' 50.
                                game.Data.UnitObj(i).SOInterceptRdnStop = 75
                            Else
                                game.Data.UnitObj(i).SOInterceptRdnStop = 50
                            End If

                        Else
                            'we have a defensive stance
                            game.Data.UnitObj(i).SOInterceptRdnStop = 100
                        End If
                        If alllog = True Then AddLog(game.Data.UnitObj(i).Name & " => intercept stop at rdn <= " & game.Data.UnitObj(i).SOInterceptRdnStop.ToString)
                    End If
                End If
            End If
        Next

    End Sub
    ''' <summary>
    ''' Adds up AreaStartEnemy over every area whose AreaBorder entry with the given area lies
    ''' between 1 and 98. Entries of 0 and of 99 or more do not count. Negative AreaStartEnemy
    ''' values are ignored, and the area itself counts if its own border entry falls in that range.
    ''' </summary>
    Function GetEnemyOnArea(ByVal area As Integer) As Integer
        Dim ii As Integer = 0
        Dim a As Integer = 0
        Dim ua As Integer = 0
        Dim iii As Integer = 0

        Dim uaa As Integer = 0
        Dim ub As Integer = 0
        Dim uab As Integer = 0
        Dim uac As Integer = 0
        Dim uad As Integer = 0
        Dim uae As Integer = 0

        Dim x As Integer = AreaCount

        For ii = 0 To x
            If AreaBorder(ii, area) > 0 And AreaBorder(ii, area) < 99 Then
                If AreaStartEnemy(ii) > 0 Then a = a + AreaStartEnemy(ii)
            End If
        Next

        Return a

    End Function
    Function GetRatioOnArea(ByVal area As Integer) As Single
        Dim ii As Integer = 0
        Dim g As Integer = 0
        Dim a As Integer = 0
        Dim hq As Integer = 0
        Dim bestre As Single = 0
        Dim b As Integer = 0
        Dim naf As Integer = 0
        Dim nad As Integer = 0
        Dim naa As Integer = 0
        Dim naff As Integer = 0
        Dim sum As Integer = 0
        Dim sum2 As Integer = 0

        Dim uaa As Integer = 0
        Dim ub As Integer = 0
        Dim uac As Integer = 0

        If game.Data.UnitObj(hq).AIDefend > AreaCount Then
            Return 1
        End If

        ' Each corps adds its CorpsStrength at most once. The defend, attack and fallback areas of
        ' its HQ are checked in that order, and naff stops the later checks once one of them
        ' narrow-borders the area.
        For a = 0 To GroupCounter

            hq = GetGroupHQ(a)
            If hq > -1 Then
                naff = 0
                If game.Data.UnitObj(hq).AIDefend > -1 Then
                    If AreaNarrowBorder(game.Data.UnitObj(hq).AIDefend, area) > 0 And AreaNarrowBorder(game.Data.UnitObj(hq).AIDefend, area) < 99 Then
                        sum = sum + CorpsStrength(a)
                        naff = 1
                    End If
                End If
                If game.Data.UnitObj(hq).AIAttack > -1 And naff = 0 Then
                    If AreaNarrowBorder(game.Data.UnitObj(hq).AIAttack, area) > 0 And AreaNarrowBorder(game.Data.UnitObj(hq).AIAttack, area) < 99 Then
                        sum = sum + CorpsStrength(a)
                        naff = 1
                    End If
                End If
                If game.Data.UnitObj(hq).AIFallback > -1 And naff = 0 Then
                    If AreaNarrowBorder(game.Data.UnitObj(hq).AIFallback, area) > 0 And AreaNarrowBorder(game.Data.UnitObj(hq).AIFallback, area) < 99 Then
                        sum = sum + CorpsStrength(a)
                        naff = 1
                    End If
                End If
            End If
        Next
        ' The result is friendly strength divided by AreaStrength. For example, 3000 against 1500
        ' returns 2.0. With no friendly strength it returns 0, and with friendly but zero area
        ' strength it returns 999.
        b = AreaStrength(area)
        If sum > 0 Then
            If b = 0 Then
                Return 999
            Else
                AddLog("Area = " & GetAreaName(area, True) & ", Ratio = " & Str(CSng(sum / b)))
                Return sum / b
            End If
        Else
            Return 0
        End If

    End Function
    Function HasThisHQNoSplit(ByVal unr As Integer) As Boolean
        'gives back true if HQ can not split among other corps....

        If unr = -1 Then Return False
        ' A unit with no historical record returns False before its group type is considered.
        If game.Data.UnitObj(unr).Historical = -1 Then Return False

        If game.Data.UnitObj(unr).AIGroup > -1 Then
            ' Group type 5 counts as no-split only when rule variable 888 equals 1.
            If GroupType(game.Data.UnitObj(unr).AIGroup) = 5 And game.Data.RuleVar(888) = 1 Then Return True
        End If

        If game.Data.HistoricalUnitObj(game.Data.UnitObj(unr).Historical).NoSplit = True Then Return True

        Return False

    End Function
    ''' <summary>
    ''' For each location held by the turn regime, this predicts movement from the centre of the
    ''' location's area. If the location is far enough away, it walks the came-from trail back,
    ''' writing road type RuleVar(32) on both sides of each hex edge crossed. A value of -1 for that
    ''' variable disables the routine.
    ''' </summary>
    Sub InitFreeRoads()

        Dim ii As Integer
        Dim ua As Integer
        Dim ij As Integer
        Dim f As Integer
        Dim cantr As Integer
        Dim fac As Integer
        Dim area As Integer
        Dim t As Coordinate
        Dim iii As Integer
        Dim cx As Integer
        Dim cy As Integer
        Dim b As Integer
        Dim c As Integer
        Dim cont As Integer

        If game.Data.RuleVar(32) = -1 Then Exit Sub

        For ii = 0 To game.Data.LocCounter

            cx = game.Data.LocObj(ii).X
            cy = game.Data.LocObj(ii).Y
            f = game.Data.MapObj(0).HexObj(cx, cy).Regime
            If f = game.Data.Turn Then

                'found location of my side
                cantr = 0
                ' Locations outside any narrow area are skipped, since there is no centre to route
                ' from.
                area = AreaMatrixNarrow(cx, cy) 'area of connected hex
                If area > -1 Then

                    ' The prediction fills game.EditObj.TempValue(0) with move costs and
                    ' TempCameFrom(0) with back-pointers, and the following lines read both.
                    game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, game.Data.RuleVar(99), 99, game.Data.RuleVar(3), AreaCenter(area).x, AreaCenter(area).y, 0, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1.0F, 0, 0, False, 0)
                    ' Only locations whose cost from the centre exceeds RuleVar(51) get a road;
                    ' costs of 999 or more are skipped.
                    If game.EditObj.TempValue(0).Value(cx, cy) > game.Data.RuleVar(51) Then
                        If game.EditObj.TempValue(0).Value(cx, cy) < 999 Then

                            cont = 1
                            ' The loop follows the back-pointers until one is off the map, which
                            ' marks the prediction's start point. cx and cy are overwritten on the
                            ' way and reloaded for the next location.
                            Do While cont = 1
                                cont = 0
                                t = game.EditObj.TempCameFrom(0).Value(cx, cy)

                                If t.onmap = True Then
                                    'first follow the AI movement decision back to the starting point

                                    'make the road
                                    cantr = game.HandyFunctionsObj.HexFacing(cx, cy, 0, t.x, t.y, 0) - 1
                                    game.Data.MapObj(0).HexObj(cx, cy).RoadType(cantr) = game.Data.RuleVar(32)

                                    ' The neighbour's matching slot is the opposite side, three
                                    ' steps around. Slot 4 gives 4 + 3 - 6 = 1, while slot 1 gives
                                    ' 4.
                                    cantr = cantr + 3
                                    If cantr > 5 Then cantr = cantr - 6
                                    game.Data.MapObj(0).HexObj(t.x, t.y).RoadType(cantr) = game.Data.RuleVar(32)
                                    cont = 1
                                    cx = t.x
                                    cy = t.y
                                End If
                            Loop
                        End If
                    End If
                End If
            End If

        Next

    End Sub
    ''' <summary>
    ''' Builds location types in rounds. Each round gathers every buildable type that has a usable
    ''' location and a positive weight, then builds only the last entry after sorting. Rounds repeat
    ''' until one finds no candidate, and each build spends PP, which can rule types out in later
    ''' rounds.
    ''' </summary>
    Sub InitDecisions()

        Dim categ As Integer
        Dim ii As Integer
        Dim ua As Integer
        Dim possible As Boolean
        Dim weight As Integer
        Dim ff As Integer
        Dim ux As Integer
        Dim uy As Integer
        Dim test As Boolean
        Dim tderef As Integer = 0
        Dim decnr As Integer = 0

        Dim plist As SimpleList

        Dim do1 As Integer
        Dim do2 As Integer
        Dim do3 As Integer
        Dim do4 As Integer
        Dim tcoor As Coordinate
        Dim iii As Integer

        Dim lastdecision As Integer

        'stop doing results once you havent made any headway

        Do
            tderef += 1
            Call AddLog("INIT DECISION ROUND " & Str(tderef))

            'check if we still want to do decisions and do them
            '==================================================
            lastdecision = 0
            plist = New SimpleList()
            For categ = 0 To game.Data.LocTypeCounter
                If game.Data.LocTypeObj(categ).AICanBuild = True Then

                    'check if we can build this
                    possible = True

                    'PP
                    If game.Data.RegimeObj(game.Data.Turn).ResPts < game.Data.LocTypeObj(categ).PPCost Then possible = False

                    'VARIABLES
                    For ii = 0 To 4
                        If game.Data.LocTypeObj(categ).VarType(ii) > -1 Then
                            If game.Data.RegimeObj(game.Data.Turn).RegimeSlot(game.Data.LocTypeObj(categ).VarType(ii)) < game.Data.LocTypeObj(categ).VarQty(ii) Then possible = False
                        End If

                        'RESEARCH
                        If game.Data.LocTypeObj(categ).Research(ii) > -1 Then
                            If game.Data.RegimeObj(game.Data.Turn).ResField(game.Data.LocTypeObj(categ).Research(ii)) = False Then possible = False
                        End If

                    Next

                    'LAST CHANCE, LETS FIND OUT IF A LOCATION IS AVAILABLE
                    '======================================================
                    If possible = True Then

                        game.EditObj.AreaX = -1 'to establish it has been used
                        game.EditObj.AreaY = -1

                        ' The location comes either from the type's location event, which reports
                        ' it through AreaX and AreaY, or from AutoFindLocationForLocType.
                        If game.Data.LocTypeObj(categ).AILocEvent > -1 Then
                            game.EventRelatedObj.DoCheckSpecificEvent(game.Data.LocTypeObj(categ).AILocEvent, categ, 0, 0, 0, 0, 0, 0, 0, False)
                            tcoor.x = game.EditObj.AreaX
                            tcoor.y = game.EditObj.AreaY
                        Else
                            tcoor = AutoFindLocationForLocType(categ)
                        End If

                        uy = tcoor.y
                        ux = tcoor.x

                        If ux > -1 Then
                            ' The chosen hex must be marked 1 in game.EditObj.TempValue(0);
                            ' anything else drops the candidate.
                            If game.EditObj.TempValue(0).Value(ux, uy) = 1 Then

                                '===============================
                                'now we have found a category and a location before any legality is done we do a overdrive check that could stop doing anything
                                '===============================

                                'weighting of this categories=is to be placed on the overdrive event
                                ff = game.Data.LocTypeObj(categ).AIPriority
                                ' The weight starts at the type's AIPriority, and the AI event
                                ' adds whatever it leaves in AreaX.
                                If game.Data.LocTypeObj(categ).AIEvent > -1 Then
                                    game.EventRelatedObj.DoCheckSpecificEvent(game.Data.LocTypeObj(categ).AIEvent, categ, 0, 0, 0, 0, 0, 0, 0, False)

                                    ff = ff + game.EditObj.AreaX
                                End If

                                'GET WEIGHT OF DECISION - THEN THEY ARE ALL PUT IN A BIG LIST
                                '===========================================================
                                If ff > 0 Then
                                    decnr += 1
                                    ' Data1 = 1 marks the entry as a build, Data2 holds the
                                    ' location type, and Data3 and Data4 hold the hex.
                                    plist.Add(decnr, ff, 1, categ, ux, uy, 0, True, False)
                                    lastdecision = 1

                                End If

                            End If
                        End If

                    End If

                End If

            Next

            plist.Sort()

            For iii = 0 To plist.Counter
                Call AddLog(Str(plist.Id(iii)) & ", weight=" & Str(plist.Weight(iii)) & " data= " & Str(plist.Data1(iii)) & "," & Str(plist.Data2(iii)) & "," & Str(plist.Data3(iii)) & ",")

            Next


            ' After Sort the last entry is taken, and only entries marked as builds are acted on.
            If plist.Counter > -1 Then

                do1 = plist.Data1(plist.Counter)
                do2 = plist.Data2(plist.Counter)
                do3 = plist.Data3(plist.Counter)
                do4 = plist.Data4(plist.Counter)

                If do1 = 1 Then
                    ' Build is given the hex from Data3 and Data4 and the location type from
                    ' Data2, for the regime whose turn it is.
                    game.ProcessingObj.Build(-1, do3, do4, 0, do2, game.Data.Turn)
                End If

            End If

        Loop Until lastdecision = 0

    End Sub

End Class
