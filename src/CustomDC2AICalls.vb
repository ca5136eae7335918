''' <summary>
''' Holds the hook functions that a DC2AIClass instance can consult to adjust its decisions, keeping
''' that instance in the shared field ai from the constructor onward. Most hooks return a neutral
''' value (1, 0, False, True or their input unchanged), so they leave the caller's result as it is.
''' The working hooks read global game data through DrawMod.TGame or ai.game. One tops up fuel at
''' the current regime's supply sources, one scores units for strategic reserve, and one derives the
''' garrison and fortress thresholds on ai from counts of units and VP hexes.
''' </summary>
Public Class CustomDC2AICalls
    'change ModScript to CUSTOMSCRIPT
    'to make this class active

    Public ai As DC2AIClass
    ''' <summary>
    ''' Every method that reads or writes the VAR_ fields or ai.game depends on this reference, so
    ''' it must be set before those methods run.
    ''' </summary>
    Public Sub New(ByRef tai As DC2AIClass)
        ai = tai
    End Sub

    Function TargetRegimeRelationIsActuallyNotWar(regnr As Integer, targetregnr As Integer, Optional isMove As Boolean = False) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Gives 1 only when VAR_ZONES_TYPE is 1, and 2 for every other value, including 0.
    ''' </summary>
    Function CustomStrategicReserveMultiplier() As Integer
        If ai.VAR_ZONES_TYPE = 1 Then
            Return 1
        Else
            Return 2
        End If
    End Function
    ''' <summary>
    ''' Passes the value through untouched, so forRegimeNr has no effect.
    ''' </summary>
    Function CustomHelpCombatModifier(tHelpCombat As Integer, forRegimeNr As Integer) As Integer
        Return tHelpCombat
    End Function
    ''' <summary>
    ''' A weight of 1 leaves any ratio it multiplies unchanged for every unit.
    ''' </summary>
    Function CustomRuleInitFrontlines_UnitRatioWeightModifier(unr As Integer) As Single
        Return 1
    End Function
    Function CustomRuleInitFrontlines_MLAalreadySet() As Boolean
        'Return True if CustomRuleInitFrontlines_ResetMatrixes is excuted.
        Return False
    End Function
    ''' <summary>
    ''' Returns True for every phase, and the phase argument is never read.
    ''' </summary>
    Function CustomStrategicReserveDelegateToFrontline(phase As Integer) As Boolean
        '23, 27
        Return True
    End Function
    Function CustomRuleHQtoFrontAssign_AllowHQGroupsWithoutHQ(unr As Integer) As Boolean
        Return False
    End Function
    Function CustomDoStrategicIterations() As Boolean
        Return True
    End Function
    ''' <summary>
    ''' A factor of 1 leaves unit power unchanged.
    ''' </summary>
    Function GetUnitPowerModifier(unr As Integer) As Single
        Return 1.0F
    End Function
    Function HasCustumCalls() As Boolean
        Return True
    End Function
    Function StrategicReserveModForUnit(unr As Integer) As Single
        Return 1.0F
    End Function
    Sub CustomAfterInitialization()
        'add fuel to supply sources near dump in city
        Dim sumfuel As Integer = 0
        Dim i As Integer
        ' First pass adds FuelRequested plus Fuel over the current regime's units whose PreDef is
        ' -1. The loop bound includes UnitCounter itself.
        For i = 0 To DrawMod.TGame.Data.UnitCounter
            If DrawMod.TGame.Data.UnitObj(i).PreDef = -1 And DrawMod.TGame.Data.UnitObj(i).Regime = DrawMod.TGame.Data.Turn Then
                sumfuel += DrawMod.TGame.Data.UnitObj(i).FuelRequested + DrawMod.TGame.Data.UnitObj(i).Fuel
            End If
        Next
        ' Second pass raises each supply source on a hex owned by the current regime to the full
        ' total and never lowers it. With a total of 500, a source holding 300 becomes 500 and one
        ' holding 800 stays at 800. Each qualifying source receives the whole total, not a share
        ' of it.
        For i = 0 To DrawMod.TGame.Data.LocCounter
            Dim x As Integer = DrawMod.TGame.Data.LocObj(i).X
            Dim y As Integer = DrawMod.TGame.Data.LocObj(i).Y
            If DrawMod.TGame.Data.MapObj(0).HexObj(x, y).Regime = DrawMod.TGame.Data.Turn Then
                Dim loctype As Integer = DrawMod.TGame.Data.LocObj(i).Type
                If DrawMod.TGame.Data.LocTypeObj(loctype).isSupplySource Then
                    If sumfuel > DrawMod.TGame.Data.LocObj(i).fuel Then
                        DrawMod.TGame.Data.LocObj(i).fuel = sumfuel
                    End If
                End If
            End If
        Next
    End Sub
    'NOT ON AI CALL COMMUNIST GUERILA AI
    Function CustomRuleHQtoFrontAssign_UnitInCorrectFront_SeeSSHQasSeperateHQ(unr As Integer) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Parameterless overload of the earlier per-unit function; both return False.
    ''' </summary>
    Function CustomRuleHQtoFrontAssign_AllowHQGroupsWithoutHQ() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' A score factor of 1 is neutral, and none of the parameters are read.
    ''' </summary>
    Function CustomRuleHQtoFrontAssign_ModifyScore1(ByRef frontlines As AIMatrix, ByRef tempFront As AIFront, hq As Integer, sshq As Integer, curEnm As Integer, curFr As Integer) As Single
        Return 1
    End Function

    Function CustomRuleTheaterModifiers_VpModifier(x As Integer, y As Integer) As Single
        Return 1
    End Function
    ''' <summary>
    ''' Leaves hqlist and fronts exactly as passed.
    ''' </summary>
    Sub CustomRuleHQtoFrontAssign_CustomScripting_BeforeHqsToFrontAssigns(ByRef hqlist As AIUnitList, ByRef fronts As AIFrontList)
    End Sub

    'remove only after custom initialization/strategy
    Sub CustomRuleInitFrontlines_ResetMatrixes()
    End Sub

    'always NEEDS CUSTOM STRATEGY ROUTINE
    Function CustomRule_MakeFrontsFromDefensiveZones_NoUnitsAssignedNeeded() As Boolean
        Return False
    End Function

    Function CustomRuleHQtoFrontAssign_howmanySSHQperDefensiveZone(defZoneNr As Integer) As Integer
        'return 0 if not defensive front
        'return x for officer start setup
        Return 0
    End Function
    ''' <summary>
    ''' Returns 1 whatever currentMinimal is, rather than echoing it.
    ''' </summary>
    Function CustomRuleTheater_MinimalAttackModifier(x As Integer, y As Integer, currentMinimal As Single) As Single
        Return 1
    End Function
    Function CustomRuleWorld_ExtraTroopsOnHex(x As Integer, y As Integer, curTroops As Integer) As Integer
        Return 0
    End Function

    ''' <summary>
    ''' Keeps totalScore, so score1, score2 and score3 are ignored.
    ''' </summary>
    Function CustomRuleHQToFrontAssign_SetScore(totalScore As Integer, score1 As Single, score2 As Single, score3 As Single) As Integer
        Return totalScore
    End Function
    Function CustomAllowedAsStrategicReserve(unr As Integer) As Single
        ' The rules apply in order, so a later line overrides an earlier one. A unit with a
        ' multi-subunit historical gets 0.1, and categories 5, 2 and 4 and top units then drop to
        ' 0.
        Dim factor As Single = 1
        If DrawMod.TGame.HandyFunctionsObj.GetHistoricalsSubUnitCount(DrawMod.TGame.Data.UnitObj(unr).Historical) > 1 Then factor = 0.1F 'don't move historicals to move heavy units
        If DrawMod.TGame.Data.UnitObj(unr).TempCategory = 5 Then factor = 0
        If DrawMod.TGame.Data.UnitObj(unr).TempCategory = 2 Then factor = 0
        If DrawMod.TGame.Data.UnitObj(unr).TempCategory = 4 Then factor = 0
        If DrawMod.TGame.Data.UnitObj(unr).TempTopUnit = True Then factor = 0

        ' Tripling comes last, so 0 stays 0, 0.1 becomes about 0.3 and 1 becomes 3.
        If DrawMod.TGame.Data.UnitObj(unr).Historical > -1 AndAlso DrawMod.TGame.Data.HistoricalUnitObj(DrawMod.TGame.Data.UnitObj(unr).Historical).BattleGroup = -1 Then factor *= 3
        Return factor
    End Function
    Function CustomRuleInitVars()
        ' // // // // // // // // // // // // // // // // // //
        ' // // // Autosetting Garrison Rules / Local  // // // BEGIN
        ' // // // Changing these variables to influence AI decisions // // //

        ' // Theater defensive mode gets set if enemy VP < x% of friendly VP ;divider or multiplier
        If DrawMod.TGame.Data.RuleVar(602) < 1 Then CustomRuleInitVars_Gar() 'only dc1.3

        ' For defensive zones, SSHQ size 1 is fixed at 6 after the optional garrison setup above
        ' has run.
        If ai.VAR_ZONES_TYPE = 1 Then
            ai.VAR_SSHQ_SIZE1 = 6
            ai.VAR_ALLOW_OPPORTUNITY_ENCIRCLE = ai.VAR_ALLOW_OPPORTUNITY_ENCIRCLE
            ai.VAR_ALLOW_THREAT_ENCIRCLE = ai.VAR_ALLOW_THREAT_ENCIRCLE

        End If
    End Function

    Function CustomRuleInitVars_Gar()
        Dim x As Integer, y As Integer
        Dim countAllunits As Integer = 0
        Dim countVpHigh As Integer 'hexes 20 VP
        Dim countVpMedium As Integer 'hexes 10 VP
        Dim countVpLow As Integer 'hexes 5 VP
        Dim countVpLowest As Integer 'hexes 2 VP

        countVpHigh = 0
        countVpMedium = 0
        countVpLow = 0
        countVpLowest = 0
        '-- count all units
        For x = 0 To ai.game.Data.UnitCounter
            ' Only units placed on the map (X > -1), owned by the regime whose turn it is and with
            ' PreDef -1 are counted.
            If ai.game.Data.UnitObj(x).X > -1 And ai.game.Data.UnitObj(x).Regime = ai.game.Data.Turn AndAlso ai.game.Data.UnitObj(x).PreDef = -1 Then
                countAllunits += 1
            End If
        Next

        '-- count hexes VP
        For x = 0 To ai.game.Data.MapObj(0).MapWidth
            For y = 0 To ai.game.Data.MapObj(0).MapHeight
                If ai.game.Data.MapObj(0).HexObj(x, y).VP >= 20 Then
                    countVpHigh += 1
                ElseIf ai.game.Data.MapObj(0).HexObj(x, y).VP >= 10 Then
                    countVpMedium += 1
                ElseIf ai.game.Data.MapObj(0).HexObj(x, y).VP >= 5 Then
                    countVpLow += 1
                ElseIf ai.game.Data.MapObj(0).HexObj(x, y).VP >= 2 Then
                    countVpLowest += 1
                End If
            Next
        Next

        'reset values
        ai.VAR_GARRISON_RULE1_MIN_VP = 0
        ' These are cleared so that a value from an earlier call cannot survive when no branch
        ' below matches. VAR_FORTRESSMODE_MIN_VP is not cleared here.
        ai.VAR_GARRISON_RULE1_MAX_ENEMY_DISTANCE = 0
        ai.VAR_GARRISON_RULE2_MIN_VP = 0
        ai.VAR_GARRISON_RULE2_MAX_ENEMY_DISTANCE = 0
        ai.VAR_GARRISON_MIN_VP_ALWAYS = 0

        'decrease ammount of units if we have regions - these reduce the need for so many units dedicated to garisoned roles
        If ai.VAR_ZONES_TYPE = 2 Then 'regions
            ' Scaling happens before the comparisons below: 90 units become 135 for regions and
            ' CInt(59.4) = 59 for defensive zones.
            countAllunits = CInt(countAllunits * 1.5)
        ElseIf ai.VAR_ZONES_TYPE = 1 Then 'defensive zones
            countAllunits = CInt(countAllunits * 0.66)
        End If

        Dim bvar As Boolean = False
        ' Rule 1 takes the first tier that matches, testing the broadest VP set against the
        ' tightest ratio first. With 135 units, CInt(135/9) = 15, so 12 hexes of 2 to 19 VP give
        ' min VP 2 and distance 12.
        If countVpLowest + countVpLow + countVpMedium <= CInt(countAllunits / 9) Then
            ai.VAR_GARRISON_RULE1_MIN_VP = 2
            ai.VAR_GARRISON_RULE1_MAX_ENEMY_DISTANCE = 12
            bvar = True
        ElseIf countVpLowest + countVpLow + countVpMedium <= CInt(countAllunits / 7) Then
            ai.VAR_GARRISON_RULE1_MIN_VP = 2
            ai.VAR_GARRISON_RULE1_MAX_ENEMY_DISTANCE = 10
            bvar = True
        ElseIf countVpLowest + countVpLow + countVpMedium <= CInt(countAllunits / 5) Then
            ai.VAR_GARRISON_RULE1_MIN_VP = 2
            ai.VAR_GARRISON_RULE1_MAX_ENEMY_DISTANCE = 8
            bvar = True
        ElseIf countVpLow + countVpMedium <= CInt(countAllunits / 5) Then
            ai.VAR_GARRISON_RULE1_MIN_VP = 5
            ai.VAR_GARRISON_RULE1_MAX_ENEMY_DISTANCE = 12
            bvar = True
        ElseIf countVpMedium <= CInt(countAllunits / 5) Then
            ai.VAR_GARRISON_RULE1_MIN_VP = 10
            ai.VAR_GARRISON_RULE1_MAX_ENEMY_DISTANCE = 12
            bvar = True
        End If

        ' Rule 2 distance is the larger of a fixed floor and a fraction of the map width. With
        ' MapWidth 180, 180/4.5 = 40 beats 22; with width 80, 17.8 rounds to 18 and the floor 22
        ' wins.
        If countVpLow + countVpMedium <= CInt(countAllunits / 11) Then
            ai.VAR_GARRISON_RULE2_MIN_VP = 5
            ai.VAR_GARRISON_RULE2_MAX_ENEMY_DISTANCE = System.Math.Max(22, CInt(ai.game.Data.MapWidth / 4.5))
            bvar = True
        ElseIf countVpLow + countVpMedium <= CInt(countAllunits / 9) Then
            ai.VAR_GARRISON_RULE2_MIN_VP = 5
            ai.VAR_GARRISON_RULE2_MAX_ENEMY_DISTANCE = System.Math.Max(18, CInt(ai.game.Data.MapWidth / 5.5))
            bvar = True
        ElseIf countVpLow + countVpMedium <= CInt(countAllunits / 7) Then
            ai.VAR_GARRISON_RULE2_MIN_VP = 5
            ai.VAR_GARRISON_RULE2_MAX_ENEMY_DISTANCE = System.Math.Max(16, CInt(ai.game.Data.MapWidth / 8))
            bvar = True
        ElseIf countVpMedium <= CInt(countAllunits / 11) Then
            ai.VAR_GARRISON_RULE2_MIN_VP = 10
            ai.VAR_GARRISON_RULE2_MAX_ENEMY_DISTANCE = System.Math.Max(18, CInt(ai.game.Data.MapWidth / 5.5))
            bvar = True
        ElseIf countVpMedium <= CInt(countAllunits / 8) Then
            ai.VAR_GARRISON_RULE2_MIN_VP = 10
            ai.VAR_GARRISON_RULE2_MAX_ENEMY_DISTANCE = System.Math.Max(16, CInt(ai.game.Data.MapWidth / 8))
            bvar = True
        End If

        ' Theater defensive mode gets set if enemy VP < x% of friendly VP ;divider or multiplier
        If ai.VAR_ZONES_TYPE = 2 Then 'regions
            ' The highest VP band with at least one hex and fewer hexes than units/35 sets
            ' fortress mode. This division is not rounded, so 135 units give 3.86 and one to three
            ' 20-VP hexes yield 20.
            If countVpHigh > 0 And countVpHigh < countAllunits / 35 Then
                ai.VAR_FORTRESSMODE_MIN_VP = 20
            ElseIf countVpMedium > 0 And countVpMedium < countAllunits / 35 Then
                ai.VAR_FORTRESSMODE_MIN_VP = 10
            ElseIf countVpLow > 0 And countVpLow < countAllunits / 35 Then
                ai.VAR_FORTRESSMODE_MIN_VP = 5
            End If
        Else
            'set max distances to be less strict with all regime units spread out
            If ai.VAR_GARRISON_RULE2_MAX_ENEMY_DISTANCE > 20 Then
                ai.VAR_GARRISON_RULE2_MAX_ENEMY_DISTANCE = 20
            End If

            If ai.VAR_GARRISON_RULE1_MAX_ENEMY_DISTANCE > 10 Then
                ai.VAR_GARRISON_RULE1_MAX_ENEMY_DISTANCE = 10
            End If


            ' The stricter divisor needs 100 units per hex. With 59 units the limit is 0.59, so no
            ' band qualifies and the fortress value keeps whatever it held.
            If countVpHigh > 0 And countVpHigh < countAllunits / 100 Then
                ai.VAR_FORTRESSMODE_MIN_VP = 20
            ElseIf countVpMedium > 0 And countVpMedium < countAllunits / 100 Then
                ai.VAR_FORTRESSMODE_MIN_VP = 10
            ElseIf countVpLow > 0 And countVpLow < countAllunits / 100 Then
                ai.VAR_FORTRESSMODE_MIN_VP = 5
            End If
        End If
        ' // // // Autosetting Garrison Rules / Local  // // // END
        ' // // // // // // // // // // // // // // // // // //

    End Function
End Class
