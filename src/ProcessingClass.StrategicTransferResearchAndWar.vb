' Moves units across the map by strategic transfer, buys research fields and declares war, and
' each of these returns an OrderResult whose OK flag reports success. Both transfer functions
' follow the same core order. They take the unit out of its old hex list, rewrite its X, Y and
' Map, add it to the target hex, and update recon and ZOC from the origin. Then they write
' history, reset every subformation's AP, EP, entrenchment and readiness, and finally call
' MaxReadinessRule and LocationProductionPrognosis. DoStrategicTransfer also charges capacity to a
' second unit and can destroy part of the moved unit and its transports, reporting the losses
' through EditObj's TransferLost fields. DeclareWar cascades through regimes linked by UberRegime
' and then resolves every hex where the new enemies meet.
Partial Public Class ProcessingClass

    ''' <summary>
    ''' Moves unit unrS to (tarx, tary, tarmap) and charges the cost to unit unrH's capacity. The
    ''' theater argument selects the capacity: 0 is LandCap, 1 is NavyCap and 2 is AirCap. Any other
    ''' theater value still moves the unit but deducts nothing.
    ''' </summary>
    Public Function DoStrategicTransfer(ByVal unrH As Integer, ByVal unrS As Integer, ByVal theater As Integer, ByVal tarx As Integer, _
                                        ByVal tary As Integer, ByVal tarmap As Integer)
        Dim eh As Integer
        Dim tmr As Integer
        Dim order2 As New OrderResult
        Dim r, s, i, j, k As Integer
        Dim u() As Coordinate
        ReDim u(250)
        Dim n, p, reginr, tmp, rs As Integer

        If game.HandyFunctionsObj.VisibleEnemyUnitsInHex(tarx, tary, 0, 1, True, False, False) Then
            p = p
        End If
        ' Only AI turns clear the loss report here. On other turns, the first interception leg
        ' overwrites TransferLostQty and TransferLostTransports only when it finds losses, while
        ' the second leg always adds to whatever those fields already hold.
        If game.Data.RegimeObj(game.Data.Turn).AI = True Then
            game.EditObj.TransferLostQty = 0
            game.EditObj.TransferLostType = -1
            game.EditObj.TransferLostTransports = 0
        End If
        ' With this rule set, AI transfers skip cost, interception and capacity deduction
        ' entirely, so eh stays 0. The fuel deduction further down is then skipped as well,
        ' because it needs eh > 0.
        If game.Data.RegimeObj(game.Data.Turn).AI = True And game.Data.RuleVar(253) = 1 Then GoTo skip
        Dim num1 As Single
        Dim num2 As Single
        Dim num3 As Single
        ' When RuleVar(350) is 0, the prediction starts at unrH's hex and eh sums the values at
        ' the target hex and at unrS's hex. Otherwise the prediction starts at unrS's hex and only
        ' the target value counts. In every branch, theater decides which RuleVar (1, 2 or 0) is
        ' passed, and only theater 1 passes 1 as the third argument.
        If game.Data.RuleVar(350) = 0 Then
            If theater = 1 Then
                game.HandyFunctionsObj.MakeMovePrediction2(game.Data.UnitObj(unrH).Regime, game.Data.RuleVar(1), _
                                      1, game.Data.RuleVar(78), game.Data.UnitObj(unrH).X, game.Data.UnitObj(unrH).Y, game.Data.UnitObj(unrH).Map, _
                                      True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1.0#, 0, 0, False, 0)
                ' eh is read from EditObj.TempValue right after the prediction call, so the
                ' prediction must run first. These values are shared state, and any other
                ' prediction run in between would change what is read here.
                eh = game.EditObj.TempValue(tarmap).Value(tarx, tary)
                eh = eh + game.EditObj.TempValue(game.Data.UnitObj(unrS).Map).Value(game.Data.UnitObj(unrS).X, game.Data.UnitObj(unrS).Y)
            ElseIf theater = 2 Then
                game.HandyFunctionsObj.MakeMovePrediction2(game.Data.UnitObj(unrH).Regime, game.Data.RuleVar(2), _
                                      0, game.Data.RuleVar(78), game.Data.UnitObj(unrH).X, game.Data.UnitObj(unrH).Y, game.Data.UnitObj(unrH).Map, _
                                      True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1.0#, 0, 0, False, 0)
                eh = game.EditObj.TempValue(tarmap).Value(tarx, tary)
                eh = eh + game.EditObj.TempValue(game.Data.UnitObj(unrS).Map).Value(game.Data.UnitObj(unrS).X, game.Data.UnitObj(unrS).Y)
            Else
                game.HandyFunctionsObj.MakeMovePrediction2(game.Data.UnitObj(unrH).Regime, game.Data.RuleVar(0), _
                                      0, game.Data.RuleVar(78), game.Data.UnitObj(unrH).X, game.Data.UnitObj(unrH).Y, game.Data.UnitObj(unrH).Map, _
                                      True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1.0#, 0, 0, False, 0)
                eh = game.EditObj.TempValue(tarmap).Value(tarx, tary)
                eh = eh + game.EditObj.TempValue(game.Data.UnitObj(unrS).Map).Value(game.Data.UnitObj(unrS).X, game.Data.UnitObj(unrS).Y)
            End If
        Else
            If theater = 1 Then
                game.HandyFunctionsObj.MakeMovePrediction2(game.Data.UnitObj(unrH).Regime, game.Data.RuleVar(1), _
                                      1, game.Data.RuleVar(78), game.Data.UnitObj(unrS).X, game.Data.UnitObj(unrS).Y, game.Data.UnitObj(unrS).Map, _
                                      True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1.0#, 0, 0, False, 0)
                eh = game.EditObj.TempValue(tarmap).Value(tarx, tary)
            ElseIf theater = 2 Then
                game.HandyFunctionsObj.MakeMovePrediction2(game.Data.UnitObj(unrH).Regime, game.Data.RuleVar(2), _
                                      0, game.Data.RuleVar(78), game.Data.UnitObj(unrS).X, game.Data.UnitObj(unrS).Y, game.Data.UnitObj(unrS).Map, _
                                      True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1.0#, 0, 0, False, 0)
                eh = game.EditObj.TempValue(tarmap).Value(tarx, tary)
            Else
                game.HandyFunctionsObj.MakeMovePrediction2(game.Data.UnitObj(unrH).Regime, game.Data.RuleVar(0), _
                                      0, game.Data.RuleVar(78), game.Data.UnitObj(unrS).X, game.Data.UnitObj(unrS).Y, game.Data.UnitObj(unrS).Map, _
                                      True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1.0#, 0, 0, False, 0)
                eh = game.EditObj.TempValue(tarmap).Value(tarx, tary)
            End If
        End If
        ' A flat RuleVar(351) is added, then the sum is scaled by the moved unit's weight and
        ' truncated. Example: hex values 12 + 8 = 20, plus RuleVar(351) of 5, gives 25. A weight
        ' of 40 then makes eh = Int(25 * 40) = 1000.
        eh = eh + game.Data.RuleVar(351)
        eh = Int(eh * game.HandyFunctionsObj.GetUnitWeight(unrS, True, False))
        tmr = eh

        ' Scattering of transports
        Dim x, targetLegPercent As Integer
        ' Interception is checked for theater 1, and for theater 0 only when RuleVar(309) is 1.
        ' Air transfers (theater 2) are never intercepted. Both legs are measured from unrH's
        ' position.
        If theater = 1 Or (theater = 0 And game.Data.RuleVar(309) = 1) Then
            ' Two legs are checked: carrier to target and carrier to unrS's origin. Each leg's
            ' value is kept in targetLegPercent or rs for the transport losses below.
            x = game.HandyFunctionsObj.GetAntiSupply(game.Data.UnitObj(unrH).X, game.Data.UnitObj(unrH).Y, game.Data.UnitObj(unrH).Map, tarx, tary, tarmap)
            targetLegPercent = x
            If x > 0 Then
                ' DoDestroyRandom receives the first leg's value x together with the leg's
                ' endpoints, and what it returns is recorded as the quantity of unrS that was
                ' lost.
                game.EditObj.TransferLostQty = game.HandyFunctionsObj.DoDestroyRandom(unrS, -1, x, _
                                      game.Data.UnitObj(unrH).X, game.Data.UnitObj(unrH).Y, game.Data.UnitObj(unrH).Map, tarx, tary, tarmap)
            End If
            x = game.HandyFunctionsObj.GetAntiSupply(game.Data.UnitObj(unrH).X, game.Data.UnitObj(unrH).Y, game.Data.UnitObj(unrH).Map, _
                                  game.Data.UnitObj(unrS).X, game.Data.UnitObj(unrS).Y, game.Data.UnitObj(unrS).Map)
            rs = x
            If x > 0 Then
                ' The origin leg adds its losses to the total, so the report covers both legs.
                game.EditObj.TransferLostQty = game.EditObj.TransferLostQty + game.HandyFunctionsObj.DoDestroyRandom(unrS, -1, x, _
                                      game.Data.UnitObj(unrH).X, game.Data.UnitObj(unrH).Y, game.Data.UnitObj(unrH).Map, _
                                      game.Data.UnitObj(unrS).X, game.Data.UnitObj(unrS).Y, game.Data.UnitObj(unrS).Map)
            End If
        End If

        ' The full eh is deducted after interception. Transport losses below are computed from
        ' this same eh, not from what remains of the capacity.
        If theater = 0 Then
            game.Data.UnitObj(unrH).LandCap = game.Data.UnitObj(unrH).LandCap - eh
        ElseIf theater = 1 Then
            game.Data.UnitObj(unrH).NavyCap = game.Data.UnitObj(unrH).NavyCap - eh
        ElseIf theater = 2 Then
            game.Data.UnitObj(unrH).AirCap = game.Data.UnitObj(unrH).AirCap - eh
        End If


        ' targetLegPercent and rs act as percentages of eh. Example: eh 200 with targetLegPercent 15 loses Int(200 * 0.15)
        ' = 30 transports, and the rs leg adds to that total. Both stay 0 when interception was
        ' not checked.
        If targetLegPercent > 0 Then
            game.EditObj.TransferLostTransports = game.HandyFunctionsObj.DoDestroyTransporters( _
                                  unrH, theater, Int(eh * (targetLegPercent / 100)), _
                                  game.Data.UnitObj(unrH).X, game.Data.UnitObj(unrH).Y, game.Data.UnitObj(unrH).Map, _
                                  tarx, tary, tarmap)
        End If
        ' The second leg adds to TransferLostTransports, while the first leg assigns it.
        If rs > 0 Then
            game.EditObj.TransferLostTransports = game.EditObj.TransferLostTransports + game.HandyFunctionsObj.DoDestroyTransporters( _
                                  unrH, theater, Int(eh * (rs / 100)), _
                                  game.Data.UnitObj(unrH).X, game.Data.UnitObj(unrH).Y, game.Data.UnitObj(unrH).Map, _
                                  game.Data.UnitObj(unrS).X, game.Data.UnitObj(unrS).Y, game.Data.UnitObj(unrS).Map)
        End If

skip:
        ' Removal uses the unit's current coordinates, so it must happen before X, Y and Map are
        ' reassigned. Otherwise the entry would stay in the origin hex's list.
        game.Data.MapObj(game.Data.UnitObj(unrS).Map).HexObj(game.Data.UnitObj(unrS).X, game.Data.UnitObj(unrS).Y).RemoveUnitFromList(unrS)

        ' j, k and i keep the origin so that the recon and ZOC update and the first history entry
        ' can still refer to it after the unit's coordinates change.
        j = game.Data.UnitObj(unrS).X
        k = game.Data.UnitObj(unrS).Y
        i = game.Data.UnitObj(unrS).Map
        game.Data.UnitObj(unrS).X = tarx
        game.Data.UnitObj(unrS).Y = tary
        game.Data.UnitObj(unrS).Map = tarmap
        game.Data.MapObj(tarmap).HexObj(tarx, tary).AddUnitToList(unrS)

        ' The origin hex is passed as the first three arguments, with -1 for the other three. The
        ' unit already stands at the target when this runs.
        game.HandyFunctionsObj.SetHexReconAndZOCUnitMoves(j, k, i, -1, -1, -1, game.Data.UnitObj(unrS).Regime, unrS, False, False, True, 0)
        '**** Cleaning up any air missions related to the unit that is moving
        If game.EventRelatedObj.Helper_AirEnabled Then
            ' A Historical value of -1 means no historical unit is linked, and then no HisVar
            ' slots are cleared.
            Dim airRebase As Integer = game.Data.UnitObj(unrS).Historical
            If airRebase > -1 Then
                game.Data.HistoricalUnitObj(airRebase).SetHisVarValue(55, 0)
                game.Data.HistoricalUnitObj(airRebase).SetHisVarValue(56, 0)
                game.Data.HistoricalUnitObj(airRebase).SetHisVarValue(57, 0)
                game.Data.HistoricalUnitObj(airRebase).SetHisVarValue(58, 0)
                game.Data.HistoricalUnitObj(airRebase).SetHisVarValue(59, 0)
            End If
        End If
        ' StepNr is advanced once, and both history entries below share that step.
        game.Data.StepNr = game.Data.StepNr + 1
        game.HandyFunctionsObj.HistoryAddHex(j, k, i, game.Data.UnitObj(unrS).Regime, -1, -1, -1, Nothing, -1, "Strategic Transfer...", _
                                        -1, -1, False, "", "")
        game.HandyFunctionsObj.HistoryAddHex(tarx, tary, tarmap, game.Data.UnitObj(unrS).Regime, -1, -1, -1, Nothing, -1, "Strategic Transfer...", _
                                       -1, -1, False, "", "")

        ' An SFCount of -1 means the unit has no subformations, and the loop includes index
        ' SFCount. Readiness is scaled by RuleVar(131) and rounded with CInt, which rounds halves
        ' to even. Example: Rdn 75 with a factor of 0.5 gives 37.5, which becomes 38.
        If game.Data.UnitObj(unrS).SFCount > -1 Then
            For r = 0 To game.Data.UnitObj(unrS).SFCount
                p = game.Data.UnitObj(unrS).SFList(r)
                game.Data.SFObj(p).Ap = 0
                game.Data.SFObj(p).EP = 0
                ' Entrenchment is reset to the minimum for the target hex and the subformation
                ' type's unit group. initialEntrench is set to the same value so the two agree.
                game.Data.SFObj(p).CurrentEntrench = game.HandyFunctionsObj.GetMinimumEntrench(tarx, tary, tarmap, game.Data.SFTypeObj(game.Data.SFObj(p).Type).UnitGroup)
                game.Data.SFObj(p).initialEntrench = game.Data.SFObj(p).CurrentEntrench
                game.Data.SFObj(p).Rdn = CInt(game.Data.SFObj(p).Rdn * game.Data.RuleVar(131))
            Next
        End If

        ' After the move the unit is marked spotted and identified. Its own three capacities are
        ' zeroed, and its free combat position is cleared to -1.
        game.Data.UnitObj(unrS).Spotted = True
        game.Data.UnitObj(unrS).Identified = True
        game.Data.UnitObj(unrS).LandCap = 0
        game.Data.UnitObj(unrS).NavyCap = 0
        game.Data.UnitObj(unrS).AirCap = 0
        game.Data.UnitObj(unrS).FreeCombatX = -1
        game.Data.UnitObj(unrS).FreeCombatY = -1
        game.ProcessingObj.MaxReadinessRule(unrS)
        ' A CardUponConquest of -1 means the hex has no card. The area fields are set before the
        ' card is played or queued. An AI regime plays the card at once, while a human regime gets
        ' it queued in DoCardSlot.
        If game.Data.MapObj(tarmap).HexObj(tarx, tary).CardUponConquest > -1 Then
            game.EditObj.AreaX = tarx
            game.EditObj.AreaY = tary
            game.EditObj.AreaMap = tarmap
            If game.Data.RegimeObj(game.Data.Turn).AI = True Then
                PlayCard(game.Data.MapObj(tarmap).HexObj(tarx, tary).CardUponConquest)
            Else
                game.EditObj.DoCardSlot = game.Data.MapObj(tarmap).HexObj(tarx, tary).CardUponConquest
            End If
        End If

        ' Fuel is charged only to non-AI regimes and only when eh > 0. eh / 1000 is rounded with
        ' CInt before the per-theater rate is applied, and the result is at least 1. Example: eh
        ' 2600 gives CInt(2.6) = 3, and a rate of 2 charges 6. eh 400 gives 0, which is then
        ' raised to 1.
        If game.Data.RegimeObj(game.Data.Turn).AI = False Then
            If game.Data.RuleVar(852) > 0 And theater = 0 And eh > 0 Then
                n = Math.Max(1, Int(CInt(eh / 1000) * game.Data.RuleVar(852)))
                ' All three theaters take their slot index from RuleVar(851). When RuleVar(949) >
                ' 0, GetFuelSlot949 can replace that index using unrH's real map position.
                num1 = game.Data.RuleVar(851)
                If game.Data.RuleVar(949) > 0 Then
                    num1 = game.HandyFunctionsObj.GetFuelSlot949(num1, game.Data.UnitObj(unrH).RealX(game), game.Data.UnitObj(unrH).RealY(game))
                End If
                game.Data.RegimeObj(game.Data.Turn).RegimeSlot(num1) = game.Data.RegimeObj(game.Data.Turn).RegimeSlot(num1) - n
            End If
            If game.Data.RuleVar(854) > 0 And theater = 1 And eh > 0 Then
                n = Math.Max(1, Int(CInt(eh / 1000) * game.Data.RuleVar(854)))
                num2 = game.Data.RuleVar(851)
                If game.Data.RuleVar(949) > 0 Then
                    num2 = game.HandyFunctionsObj.GetFuelSlot949(num2, game.Data.UnitObj(unrH).RealX(game), game.Data.UnitObj(unrH).RealY(game))
                End If
                game.Data.RegimeObj(game.Data.Turn).RegimeSlot(num2) = game.Data.RegimeObj(game.Data.Turn).RegimeSlot(num2) - n
            End If
            If game.Data.RuleVar(856) > 0 And theater = 2 And eh > 0 Then
                n = Math.Max(1, Int(CInt(eh / 1000) * game.Data.RuleVar(856)))
                num3 = game.Data.RuleVar(851)
                If game.Data.RuleVar(949) > 0 Then
                    num3 = game.HandyFunctionsObj.GetFuelSlot949(num3, game.Data.UnitObj(unrH).RealX(game), game.Data.UnitObj(unrH).RealY(game))
                End If
                game.Data.RegimeObj(game.Data.Turn).RegimeSlot(num3) = game.Data.RegimeObj(game.Data.Turn).RegimeSlot(num3) - n
            End If
        End If
        ' When RuleVar(843) is set, it names an event that runs after every completed transfer.
        If game.Data.RuleVar(843) > 0 Then game.EventRelatedObj.DoCheckSpecificEvent(game.Data.RuleVar(843), 0, 0, 0, 0, 0, 0, 0, 0, False)

        ' No path in this function reports failure, so OK is always True here.
        order2.OK = True

        LocationProductionPrognosis()
        Return order2
    End Function

    ''' <summary>
    ''' Transfers unrS without a carrier unit or a theater. Its cost is the unit's weight, computed
    ''' with different flags than in DoStrategicTransfer, and that weight is removed from the points
    ''' along the path to the target. There is no interception, spotting, card or fuel step. Unlike
    ''' DoStrategicTransfer, it marks the unit as having moved.
    ''' </summary>
    Public Function LIS_DoStrategicTransfer(ByVal unrS As Integer, _
                                        ByVal tarx As Integer, ByVal tary As Integer, ByVal tarmap As Integer)
        Dim j, k As Integer
        Dim order2 As New OrderResult
        Dim a, r, s, ressum, reginr, rs As Integer
        Dim u() As Coordinate
        ReDim u(250)
        Dim n, p, tmp As Integer

        If game.Data.RegimeObj(game.Data.Turn).AI = True Then

            game.EditObj.TransferLostQty = 0
            game.EditObj.TransferLostType = -1
            game.EditObj.TransferLostTransports = 0

        End If

        ressum = game.HandyFunctionsObj.GetUnitWeight(unrS, False, True)

        ' This runs before the unit's coordinates change, so any use of unrS's position inside it
        ' still sees the origin.
        game.ProcessingObj.LIS_RemovePointsFromTrajectory(tarx, tary, ressum, unrS)


        ' Hex list bookkeeping must precede the coordinate update, as in DoStrategicTransfer.
        game.Data.MapObj(game.Data.UnitObj(unrS).Map).HexObj(game.Data.UnitObj(unrS).X, game.Data.UnitObj(unrS).Y).RemoveUnitFromList(unrS)

        r = game.Data.UnitObj(unrS).X
        s = game.Data.UnitObj(unrS).Y
        a = game.Data.UnitObj(unrS).Map
        game.Data.UnitObj(unrS).X = tarx
        game.Data.UnitObj(unrS).Y = tary
        game.Data.UnitObj(unrS).Map = tarmap
        game.Data.MapObj(tarmap).HexObj(tarx, tary).AddUnitToList(unrS)

        game.HandyFunctionsObj.SetHexReconAndZOCUnitMoves(r, s, a, -1, -1, -1, game.Data.UnitObj(unrS).Regime, unrS, False, False, True, 0)


        game.Data.StepNr = game.Data.StepNr + 1

        game.HandyFunctionsObj.HistoryAddHex(r, s, a, game.Data.UnitObj(unrS).Regime, -1, -1, -1, Nothing, -1, "Strategic Transfer...", _
                                        -1, -1, False, "", "")
        ' The origin is always logged. The destination is logged only when the hex read here
        ' belongs to the unit's regime.
        If game.Data.MapObj(0).HexObj(tarx, tary).Regime = game.Data.UnitObj(unrS).Regime Then
            game.HandyFunctionsObj.HistoryAddHex(tarx, tary, tarmap, game.Data.UnitObj(unrS).Regime, -1, -1, -1, Nothing, -1, "Strategic Transfer...", _
                                            -1, -1, False, "", "")
        End If

        ' Each subformation is reset the same way as in DoStrategicTransfer: no AP or EP, minimum
        ' entrenchment at the target, and readiness scaled by RuleVar(131).
        If game.Data.UnitObj(unrS).SFCount > -1 Then
            For r = 0 To game.Data.UnitObj(unrS).SFCount
                p = game.Data.UnitObj(unrS).SFList(r)
                game.Data.SFObj(p).Ap = 0
                game.Data.SFObj(p).EP = 0
                game.Data.SFObj(p).CurrentEntrench = game.HandyFunctionsObj.GetMinimumEntrench(tarx, tary, tarmap, game.Data.SFTypeObj(game.Data.SFObj(p).Type).UnitGroup)
                game.Data.SFObj(p).initialEntrench = game.Data.SFObj(p).CurrentEntrench
                game.Data.SFObj(p).Rdn = CInt(game.Data.SFObj(p).Rdn * game.Data.RuleVar(131))
            Next
        End If


        ' Clearing all three capacities and setting DidMove keeps the unit from acting further as
        ' a mover or carrier through these fields.
        game.Data.UnitObj(unrS).LandCap = 0
        game.Data.UnitObj(unrS).NavyCap = 0
        game.Data.UnitObj(unrS).AirCap = 0
        game.Data.UnitObj(unrS).FreeCombatX = -1
        game.Data.UnitObj(unrS).FreeCombatY = -1
        game.Data.UnitObj(unrS).DidMove = True

        game.ProcessingObj.MaxReadinessRule(unrS)


        If game.Data.RuleVar(843) > 0 Then game.EventRelatedObj.DoCheckSpecificEvent(game.Data.RuleVar(843), 0, 0, 0, 0, 0, 0, 0, 0, False)

        order2.OK = True

        ' The production forecast is refreshed after the unit has moved.
        LocationProductionPrognosis()
        Return order2
    End Function


    ''' <summary>
    ''' Buys research field resnr for regime regnr. The price depends on the people group of pplnr.
    ''' Example: a PointCost of 120 with ResCostMod 1.25 gives Int(150) = 150.
    ''' </summary>
    Public Function BuyResearch(ByVal pplnr As Integer, ByVal regnr As Integer, ByVal resnr As Integer) As OrderResult
        Dim cost, unrA As Integer

        Dim orderr As New OrderResult
        Dim reg As Integer

        reg = regnr


        cost = Int(game.Data.ResearchObj(resnr).PointCost(game.Data.PeopleObj(pplnr).PeopleGroup) * game.Data.ResCostMod)
        ' A CostType of -1 pays from ResPts; any other value names the RegimeSlot to pay from. A
        ' cost exactly equal to the stock is accepted. A failed check returns before anything has
        ' changed.
        If game.Data.ResearchObj(resnr).CostType = -1 Then
            If cost > game.Data.RegimeObj(regnr).ResPts Then
                orderr.ErrorString = "Not enough Research Pts."
                orderr.OK = False
                Return orderr
            End If
        Else
            If cost > game.Data.RegimeObj(regnr).RegimeSlot(game.Data.ResearchObj(resnr).CostType) Then
                orderr.ErrorString = "Not enough Research Pts."
                orderr.OK = False
                Return orderr
            End If
        End If
        If game.Data.ResearchObj(resnr).CostType = -1 Then
            game.Data.RegimeObj(regnr).ResPts = game.Data.RegimeObj(regnr).ResPts - cost
        Else
            game.Data.RegimeObj(regnr).RegimeSlot(game.Data.ResearchObj(resnr).CostType) = game.Data.RegimeObj(regnr).RegimeSlot(game.Data.ResearchObj(resnr).CostType) - cost
        End If
        ' The field is marked as owned only after payment, and everything after this point runs
        ' only on success.
        game.Data.RegimeObj(reg).ResField(resnr) = True
        orderr.OK = True

        'Check ModelAutoImprovement
        Dim UGr As Integer
        Dim UtT As Integer
        Dim unitct As Integer
        Dim everyone As Integer
        ' Scans every subformation type owned by this regime that has a ModelID of 0 or more. If
        ' the type auto-improves with this field, its ModelLastState for the field is 0, and an
        ' improvement event is set, the event fires with the type index and ModelItemType. Setting
        ' ModelLastState to 1 afterwards keeps the event from firing again for the same type and
        ' field.
        For unitct = 0 To game.Data.SFTypeCounter
            If game.Data.SFTypeObj(unitct).ModelID >= 0 And game.Data.SFTypeObj(unitct).ModelRegime = reg Then
                UtT = game.Data.SFTypeObj(unitct).ModelItemType
                everyone = unitct
                UGr = 0
                unrA = 0
                If game.Data.SFTypeObj(unitct).ModelAutoImprovement(resnr) = True Then
                    If game.Data.SFTypeObj(unitct).ModelLastState(resnr) = 0 And game.Data.SFTypeObj(unitct).ModelImproveEvent(resnr) > 0 Then
                        If game.Data.RegimeObj(reg).ResField(resnr) = True Then
                            game.EventRelatedObj.DoCheckSpecificEvent(game.Data.SFTypeObj(unitct).ModelImproveEvent(resnr), 0, 0, 0, 0, everyone, UGr, unrA, UtT, False)
                            game.Data.SFTypeObj(unitct).ModelLastState(resnr) = 1
                        End If
                    End If
                End If
            End If
        Next
        Return orderr
    End Function

    ''' <summary>
    ''' Sets regnr and onregnr at war, using a RegimeRel of 0 for war; a value of 2 counts as
    ''' allied. Recurse marks a cascaded call, which skips the penalty and any further cascade.
    ''' HideMessage is passed on to every cascaded call.
    ''' </summary>
    Public Function DeclareWar(ByVal regnr As Integer, ByVal onregnr As Integer, Optional ByVal HideMessage As Boolean = False, Optional ByVal Recurse As Boolean = False, Optional ByVal conciousChoice As Boolean = False) As OrderResult
        Dim i, k, u, l As Integer

        Dim ordr As New OrderResult
        Dim hex As Coordinate
        Dim c, d, e, f, g, tmp, uu, pp As Integer
        ' The research point penalty, clamped at 0, and the cascade both run before the
        ' already-at-war check, so they happen even when this call then returns "Already at war".
        ' Subordinates of regnr that are not yet at war declare on onregnr and on onregnr's
        ' subordinates, and regnr then declares on onregnr's subordinates.
        If Recurse = False Then
            Dim a, h As Integer
            If game.Data.RuleVar(818) > 0 Then
                game.Data.RegimeObj(regnr).ResPts = game.Data.RegimeObj(regnr).ResPts - game.Data.RuleVar(818)
                If 0 > game.Data.RegimeObj(regnr).ResPts Then
                    game.Data.RegimeObj(regnr).ResPts = 0
                End If
            End If
            For a = 0 To game.Data.RegimeCounter
                If game.Data.RegimeObj(a).UberRegime = regnr AndAlso game.Data.RegimeObj(a).RegimeRel(onregnr) <> 0 Then
                    DeclareWar(a, onregnr, HideMessage, True, False)
                    For h = 0 To game.Data.RegimeCounter
                        If game.Data.RegimeObj(h).UberRegime = onregnr AndAlso game.Data.RegimeObj(a).RegimeRel(h) <> 0 Then
                            DeclareWar(a, h, HideMessage, True, False)
                        End If
                    Next
                End If
            Next
            For h = 0 To game.Data.RegimeCounter
                If game.Data.RegimeObj(h).UberRegime = onregnr AndAlso game.Data.RegimeObj(regnr).RegimeRel(h) <> 0 Then
                    DeclareWar(regnr, h, HideMessage, True, False)

                End If
            Next
        End If
        ' A second declaration on the same regime fails with OK False, and nothing below runs.
        If game.Data.RegimeObj(regnr).RegimeRel(onregnr) = 0 Then
            ordr.ErrorString = "Already at war"
            ordr.OK = False
            Return ordr
        End If

        ' The alliance state must be read before the relation is overwritten, because the message
        ' depends on it.
        Dim wasAllied As Boolean = game.Data.RegimeObj(regnr).RegimeRel(onregnr) = 2

        ' The relation is set in both directions and pending offers are cleared both ways, so the
        ' two regimes stay symmetric.
        game.Data.RegimeObj(regnr).RegimeRel(onregnr) = 0
        game.Data.RegimeObj(onregnr).RegimeRel(regnr) = 0
        game.Data.RegimeObj(regnr).RegimeOffer(onregnr) = 0
        game.Data.RegimeObj(onregnr).RegimeOffer(regnr) = 0

        If HideMessage = False Then
            If wasAllied Then
                game.HandyFunctionsObj.AddMessageForAll(game.Data.RegimeObj(regnr).Name & " backstabs its ally " & game.Data.RegimeObj(onregnr).Name & " and declares war.", -1, 1, "")
            Else
                game.HandyFunctionsObj.AddMessageForAll(game.Data.RegimeObj(regnr).Name & " declares war on " & game.Data.RegimeObj(onregnr).Name, -1, 1, "")
            End If
        End If

        Dim tmr As Integer = 0
        Dim da As Integer

        ' Every hex on every map is visited after the declaration. For a hex not owned by regnr
        ' that is unowned or owned by an enemy, tmp records the last enemy unit in it. The first
        ' unit of regnr found there either starts a battle or takes the hex. Hexes owned by regnr
        ' are handled the same way from the side of the first unit at war with regnr.
        For f = 0 To game.Data.MapCounter
            For e = 0 To game.Data.MapObj(f).MapWidth
                For g = 0 To game.Data.MapObj(f).MapHeight
                    If game.Data.MapObj(f).HexObj(e, g).Regime <> regnr Then
                        da = 0
                        If game.Data.MapObj(f).HexObj(e, g).Regime > -1 Then
                            If game.Data.RegimeObj(regnr).RegimeRel(game.Data.MapObj(f).HexObj(e, g).Regime) = 0 Then da = 1
                        Else
                            da = 1
                        End If
                        If da = 1 Then
                            tmp = -1
                            For u = 0 To game.Data.MapObj(f).HexObj(e, g).UnitCounter
                                c = game.Data.MapObj(f).HexObj(e, g).UnitList(u)
                                If regnr <> game.Data.UnitObj(c).Regime Then
                                    If game.Data.RegimeObj(regnr).RegimeRel(game.Data.UnitObj(c).Regime) = 0 Then
                                        tmp = c
                                    End If
                                End If
                            Next

                            For d = 0 To game.Data.MapObj(f).HexObj(e, g).UnitCounter
                                c = game.Data.MapObj(f).HexObj(e, g).UnitList(d)
                                If game.Data.UnitObj(c).Regime = regnr Then
                                    ' A battle needs both visible enemies and an enemy unit found
                                    ' in tmp. All regnr units at war with tmp's regime become the
                                    ' unit list passed to CombatClass. Otherwise the hex changes
                                    ' owner, but only on land, and the change is written to
                                    ' history.
                                    If game.HandyFunctionsObj.VisibleEnemyUnitsInHex(e, g, f, regnr, True, False, False) = True And tmp > -1 Then
                                        game.TempCombat = New CombatClass(game, False)
                                        hex = Nothing
                                        hex.x = e
                                        hex.y = g
                                        hex.map = f
                                        game.EditObj.TempUnitList = New UnitList
                                        For u = 0 To game.Data.MapObj(f).HexObj(e, g).UnitCounter
                                            c = game.Data.MapObj(f).HexObj(e, g).UnitList(u)
                                            If regnr = game.Data.UnitObj(c).Regime Then
                                                If game.Data.RegimeObj(game.Data.UnitObj(c).Regime).RegimeRel(game.Data.UnitObj(tmp).Regime) = 0 Then
                                                    game.EditObj.TempUnitList.add(c, -1, -1, -1)
                                                End If
                                            End If
                                        Next

                                        game.TempCombat.Init(hex, 1, game.EditObj.TempUnitList, 31, False, False)

                                        game.TempCombat.DoBattle()

                                        game.TempCombat.EndBattle()
                                        tmr = tmr + 1
                                    Else
                                        If game.Data.LandscapeTypeObj(game.Data.MapObj(f).HexObj(e, g).LandscapeType).IsSea = False Then
                                            game.Data.MapObj(f).HexObj(e, g).Regime = regnr
                                        End If
                                        game.Data.StepNr = game.Data.StepNr + 1
                                        game.HandyFunctionsObj.HistoryAddHex(e, g, f, -1, -1, -1, -1, Nothing, -1, "Hex occupied after declaration of war", _
                                                        -1, -1, False, "", "")
                                    End If
                                    ' Only the first qualifying unit is handled, so each hex
                                    ' causes at most one battle or one ownership change.
                                    Exit For
                                End If
                            Next
                        End If
                    Else
                        For d = 0 To game.Data.MapObj(f).HexObj(e, g).UnitCounter
                            c = game.Data.MapObj(f).HexObj(e, g).UnitList(d)
                            If game.Data.RegimeObj(regnr).RegimeRel(game.Data.UnitObj(c).Regime) = 0 Then

                                ' Visibility is checked for the enemy unit's regime. All units at
                                ' war with regnr form the unit list for the battle.
                                If game.HandyFunctionsObj.VisibleEnemyUnitsInHex(e, g, f, game.Data.UnitObj(c).Regime, True, False, False) = True Then
                                    game.TempCombat = New CombatClass(game, False)
                                    hex = Nothing
                                    hex.x = e
                                    hex.y = g
                                    hex.map = f
                                    game.EditObj.TempUnitList = New UnitList
                                    For u = 0 To game.Data.MapObj(f).HexObj(e, g).UnitCounter
                                        c = game.Data.MapObj(f).HexObj(e, g).UnitList(u)
                                        If regnr <> game.Data.UnitObj(c).Regime Then
                                            If game.Data.RegimeObj(game.Data.UnitObj(c).Regime).RegimeRel(regnr) = 0 Then
                                                game.EditObj.TempUnitList.add(c, -1, -1, -1)
                                            End If
                                        End If
                                    Next

                                    game.TempCombat.Init(hex, 1, game.EditObj.TempUnitList, 31, False, False)

                                    game.TempCombat.DoBattle()

                                    game.TempCombat.EndBattle()
                                    ' tmr counts the battles fought across all hexes.
                                    tmr = tmr + 1
                                Else
                                    If game.Data.LandscapeTypeObj(game.Data.MapObj(f).HexObj(e, g).LandscapeType).IsSea = False Then
                                        game.Data.MapObj(f).HexObj(e, g).Regime = game.Data.UnitObj(c).Regime
                                    End If
                                    game.Data.StepNr = game.Data.StepNr + 1
                                    game.HandyFunctionsObj.HistoryAddHex(e, g, f, -1, -1, -1, -1, Nothing, -1, "Hex occupied after declaration of war", _
                                                    -1, -1, False, "", "")
                                End If
                                Exit For
                            End If
                        Next
                    End If
                Next
            Next
        Next

        ' After all battles and ownership changes, DoZOCConquest runs on every hex once for each
        ' regime index from 0 to RegimeCounter.
        For f = 0 To game.Data.MapCounter
            For e = 0 To game.Data.MapObj(f).MapWidth
                For g = 0 To game.Data.MapObj(f).MapHeight
                    For regnr = 0 To game.Data.RegimeCounter
                        game.HandyFunctionsObj.DoZOCConquest(e, g, f, regnr, -1, -1, -1)
                    Next
                Next
            Next
        Next

        ' On success, ErrorString carries the number of battles as text, for example "2", or ""
        ' when no battle was fought.
        If tmr > 0 Then
            ordr.ErrorString = Trim(Str(tmr))
        Else
            ordr.ErrorString = ""
        End If
        ordr.OK = True
        Return ordr
    End Function

End Class
