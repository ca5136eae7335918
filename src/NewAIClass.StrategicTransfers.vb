' Plans and then carries out AI strategic transfers, which move the current regime's AI units by
' HQ-funded land, naval or air capacity toward the area each unit attacks or defends.
' InitStrategicTransfers runs a move-cost field out from each eligible HQ into SupplyMatrixReal
' and scores the candidate units. It then books units against that HQ's capacity, marking them
' with TempStrategic, TempCapHQ and TempCapType, and sets FinalX/FinalY. ExecuteStrategicTransfers
' reads those marks and coordinates, so it depends on Init having run first in the same turn. It
' rescores the booked units and issues the transfers through DoStrategicTransfer. Both methods
' borrow the EditObj target and order fields as scratch and set them back to -1 when each HQ's
' list is done.
Imports ICSharpCode.SharpZipLib.Zip
Imports ICSharpCode.SharpZipLib.Core
Imports System.Web
Imports System.Web.UI

Partial Public Class NewAIClass

    ''' <summary>
    ''' Planning pass: it issues no orders and only marks units and sets their FinalX/FinalY for
    ''' ExecuteStrategicTransfers to act on later.
    ''' </summary>
    Public Sub InitStrategicTransfers(ByVal makelog As Boolean)

        If makelog Then AddLog("INIT STRATEGIC TRANSFERS")

        Dim x As Integer
        Dim y As Integer
        Dim a As Integer

        ' Clears every unit's booking first, so marks left from an earlier run cannot carry over
        ' into this plan.
        For a = 0 To game.Data.UnitCounter
            game.Data.UnitObj(a).TempStrategic = False
        Next

        ' The capacity types run in the order land, naval, air, and a unit booked under an earlier
        ' type is skipped by later ones because of the TempStrategic check below.
        For CAPTYPE As Integer = 0 To 2
            'CAPTYPE 0 = land_cap (carryable units)
            'CAPTYPE 1 = naval_cap
            'CAPTYPE 2 = air_cap

            If makelog Then AddLog("==>CAPTYPE: " & Str(CAPTYPE))

            For shq = 0 To game.Data.UnitCounter
                ' Only non-predefined HQs of the regime whose turn it is can fund transfers.
                If (game.Data.UnitObj(shq).IsHQ And game.Data.UnitObj(shq).PreDef = -1 And game.Data.UnitObj(shq).Regime = game.Data.Turn) Then
                    Dim process1 As Integer = 0
                    Dim runtype As Integer
                    ' Land and air both run the prediction with runtype 0, and only naval uses
                    ' runtype 1; an HQ with zero capacity of the current type leaves process1 at 0
                    ' and is skipped.
                    If (CAPTYPE = 0 And game.Data.UnitObj(shq).LandCap > 0) Then
                        process1 = 1
                        runtype = 0
                    End If
                    If (CAPTYPE = 1 And game.Data.UnitObj(shq).NavyCap > 0) Then
                        process1 = 1
                        runtype = 1
                    End If
                    If (CAPTYPE = 2 And game.Data.UnitObj(shq).AirCap > 0) Then
                        process1 = 1
                        runtype = 0
                    End If

                    If (process1 = 1) Then

                        If makelog Then AddLog("==>INIT SHQ: " & game.Data.UnitObj(shq).Name)

                        ' Presets the whole matrix to 9999 before it is overwritten, so that value
                        ' serves as the "unreachable" mark tested against later.
                        For x = 0 To game.Data.MapObj(0).MapWidth
                            For y = 0 To game.Data.MapObj(0).MapHeight
                                SupplyMatrixReal(x, y) = 9999
                            Next
                        Next

                        ' Builds the move-cost field from the HQ's hex, using the movement type
                        ' held in RuleVar(CAPTYPE); the results land in EditObj.TempValue(0) and
                        ' TempCameFrom(0).
                        game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, game.Data.RuleVar(CAPTYPE), runtype,
                                                                   game.Data.RuleVar(78), game.Data.UnitObj(shq).X,
                                                                   game.Data.UnitObj(shq).Y, 0, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1, 0, 0, False, 0)

                        ' Copies the field out of EditObj, because the later per-unit predictions
                        ' overwrite TempValue(0).
                        For x = 0 To game.Data.MapObj(0).MapWidth
                            For y = 0 To game.Data.MapObj(0).MapHeight
                                SupplyMatrixReal(x, y) = game.EditObj.TempValue(0).Value(x, y)
                                SupplyMatrixRealCameFrom(x, y) = game.EditObj.TempCameFrom(0).Value(x, y)
                            Next
                        Next

                        ' Collects candidate unit ids with a priority weight for this HQ and
                        ' capacity type.
                        Dim list As New SimpleList

                        For destunit = 0 To game.Data.UnitCounter

                            ' Candidates are unbooked, on-map, non-predefined units in an AI group
                            ' of the current regime.
                            If game.Data.UnitObj(destunit).TempStrategic = False AndAlso (game.Data.UnitObj(destunit).AIGroup > 0 And
                    game.Data.UnitObj(destunit).X > -1 And game.Data.UnitObj(destunit).PreDef = -1 And
                                GetRegime(game.Data.UnitObj(destunit).Regime) = GetGameDataTurn()) Then

                                Dim currentarea As Integer
                                ' A unit whose AIAttackStyle is 3 heads for its attack area, and
                                ' any other unit heads for its defend area.
                                If game.Data.UnitObj(destunit).AIAttackStyle = 3 Then currentarea = game.Data.UnitObj(destunit).AIAttack Else currentarea = game.Data.UnitObj(destunit).AIDefend

                                ' FinalX/FinalY are set here for every unit with a valid area,
                                ' even one later rejected, and ExecuteStrategicTransfers reads
                                ' these coordinates.
                                If currentarea > -1 And currentarea <= AreaCount Then
                                    game.Data.UnitObj(destunit).FinalX = AreaCenter(currentarea).x
                                    game.Data.UnitObj(destunit).FinalY = AreaCenter(currentarea).y

                                    ' Excludes the HQ itself, units that hold air or naval
                                    ' subformations, units already standing on their area centre,
                                    ' and units whose target is off the map.
                                    If game.Data.UnitObj(destunit).PreDef = -1 AndAlso
            (game.Data.UnitObj(destunit).AIGroup > -1 And
                                GetRegime(game.Data.UnitObj(destunit).Regime) = GetGameDataTurn() And
                                game.Data.UnitObj(destunit).PreDef = -1 And
                                game.Data.UnitObj(destunit).X > -1) AndAlso
                               (destunit <> shq And
               Not game.HandyFunctionsObj.HasUnitAirSF(destunit, False, False, False) And
            Not game.HandyFunctionsObj.HasUnitNavySF(destunit)) AndAlso
           Not (game.Data.UnitObj(destunit).X = game.Data.UnitObj(destunit).FinalX And
           game.Data.UnitObj(destunit).Y = game.Data.UnitObj(destunit).FinalY) AndAlso
                               (game.Data.UnitObj(destunit).FinalX > -1 And game.Data.UnitObj(destunit).FinalY > -1) Then

                                        Dim check1 As Coordinate
                                        ' The unit must be within 3 hexes of a friendly road hex
                                        ' to be picked up at all.
                                        check1 = GetCloseFriendlyRoadHex(game.Data.UnitObj(destunit).X, game.Data.UnitObj(destunit).Y, 3, -1)
                                        If check1.onmap Then

                                            ' The drop-off is the friendly road hex within 4 hexes
                                            ' of the area centre, and check1 now holds that hex.
                                            check1 = GetCloseFriendlyRoadHex(game.Data.UnitObj(destunit).FinalX, game.Data.UnitObj(destunit).FinalY, 4, -1)

                                            If check1.onmap Then

                                                ' dist is the straight hex distance from the
                                                ' drop-off road hex to the unit, and it is used both
                                                ' for the speed test and as the divisor of the
                                                ' weight.
                                                Dim dist As Integer = game.HandyFunctionsObj.Distance(check1.x, check1.y, 0, game.Data.UnitObj(destunit).X, game.Data.UnitObj(destunit).Y, 0, 9999)
                                                Dim dist2 As Integer = SupplyMatrixReal(check1.x, check1.y)

                                                Dim dist3 As Integer = game.HandyFunctionsObj.Distance(game.Data.UnitObj(shq).X, game.Data.UnitObj(shq).Y, 0, game.Data.UnitObj(destunit).X, game.Data.UnitObj(destunit).Y, 0, 9999)
                                                ' dist2 and dist4 are the HQ field's costs at the
                                                ' drop-off and at the unit's own hex; either
                                                ' reaching 9999 means the HQ network does not reach
                                                ' it.
                                                Dim dist4 As Integer = SupplyMatrixReal(game.Data.UnitObj(destunit).X, game.Data.UnitObj(destunit).Y)

                                                If game.Data.UnitObj(destunit).AIAttackStyle = 3 Then currentarea = game.Data.UnitObj(destunit).AIAttack Else currentarea = game.Data.UnitObj(destunit).AIDefend

                                                ' The transfer must be worth more than plain
                                                ' marching: a unit with hex speed 6 needs 6 × 3.5 =
                                                ' 21 < dist, so dist must be at least 22.
                                                If currentarea > -1 And dist2 < 9999 And dist4 < 9999 And GetHexSpeedofUnit(destunit, True) * 3.5 < dist Then

                                                    ' The weight adds up three values for the area
                                                    ' centre: the fuzzy area value, the regime's AI VP
                                                    ' map and the hex's own VP.
                                                    Dim weight As Integer = AreaFuzzyVP(currentarea) + game.Data.RegimeObj(GetGameDataTurn()).AIVP(0).Value(AreaCenter(currentarea).x, AreaCenter(currentarea).y) + game.Data.MapObj(0).HexObj(AreaCenter(currentarea).x, AreaCenter(currentarea).y).VP

                                                    weight *= 1000
                                                    ' Divides by half the distance, so nearer units rank
                                                    ' higher: VP sum 10 gives 10000, and at dist 20 that
                                                    ' becomes 10000 / 10 = 1000.
                                                    weight = weight / (dist / 2)

                                                    list.Add(destunit, weight, 0, 0, 0, 0, 0, True, False)

                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next

                        If list.Counter > -1 Then

                            list.Sort()

                            ' Only logs the ranked list, walking it from the last index down as
                            ' the booking loop does.
                            For q2 = list.Counter To 0 Step -1
                                If makelog Then AddLog(game.Data.UnitObj(list.Id(q2)).Name & " , PRIORITY = " & Str(list.Weight(q2)))
                            Next

                            Dim caplevel As Integer

                            If CAPTYPE = 0 Then caplevel = game.Data.UnitObj(shq).LandCap
                            If CAPTYPE = 1 Then caplevel = game.Data.UnitObj(shq).NavyCap
                            If CAPTYPE = 2 Then caplevel = game.Data.UnitObj(shq).AirCap

                            ' When RuleVar(802) is 1, the HQ's real capacity is ignored and the
                            ' budget is treated as practically unlimited.
                            If game.Data.RuleVar(802) = 1 Then
                                caplevel = 9999999
                            End If

                            ' The failure count covers the whole list for this HQ, successes never
                            ' reset it, and the third unit that does not fit ends the loop.
                            Dim failcount As Integer = 0


                            For q = list.Counter To 0 Step -1

                                Dim targ As Integer = list.Id(q)

                                ' Recomputes the drop-off road hex near the area centre, and a
                                ' unit without one is skipped without counting as a failure.
                                Dim shac As Coordinate = GetCloseFriendlyRoadHex(game.Data.UnitObj(targ).FinalX, game.Data.UnitObj(targ).FinalY, 4, -1)

                                If shac.onmap Then

                                    ' Runs a second prediction from the unit's own hex, so
                                    ' TempValue(0) now gives this unit's path cost to the
                                    ' drop-off.
                                    DrawMod.TGame.HandyFunctionsObj.MakeMovePrediction2(game.Data.UnitObj(shq).Regime, game.Data.RuleVar(CAPTYPE), runtype, game.Data.RuleVar(78), game.Data.UnitObj(targ).X, game.Data.UnitObj(targ).Y, 0, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, 0, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1, 0, 0, False, 0)

                                    ' Fills the EditObj order fields the way a manual transfer
                                    ' order would; they are cleared again once the list is done.
                                    game.EditObj.TargetX = shac.x
                                    game.EditObj.TargetY = shac.y
                                    game.EditObj.OrderUnit = targ
                                    game.EditObj.OrderTarget = shq

                                    Dim calccap2 As Integer = game.EditObj.TempValue(0).Value(game.EditObj.TargetX, game.EditObj.TargetY)

                                    ' Cost = (path cost + the fixed surcharge in RuleVar(351)) ×
                                    ' unit weight; for example, path 12, surcharge 3 and weight 5
                                    ' give (12 + 3) × 5 = 75.
                                    calccap2 = calccap2 + CInt(game.Data.RuleVar(351))
                                    calccap2 = calccap2 * game.HandyFunctionsObj.GetUnitWeight(targ, True, False)

                                    If calccap2 <= caplevel Then

                                        If makelog Then AddLog(game.Data.UnitObj(targ).Name & " PROGNOSED MOVED FROM " & Str(game.Data.UnitObj(targ).X) & "," & Str(game.Data.UnitObj(targ).Y) & " TO " & Str(game.EditObj.TargetX) & "," & Str(game.EditObj.TargetY))

                                        ' The booking records which HQ and which capacity type
                                        ' will carry the unit, and ExecuteStrategicTransfers
                                        ' matches on both.
                                        game.Data.UnitObj(targ).TempStrategic = True
                                        game.Data.UnitObj(targ).TempCapHQ = shq
                                        game.Data.UnitObj(targ).TempCapType = CAPTYPE

                                        ' Only the local budget is reduced; the HQ's stored
                                        ' capacity is left untouched in this planning pass.
                                        caplevel -= calccap2

                                        If makelog Then AddLog("PROGNOSED RAIL CAP LEFT AT HIGHHQ = " & Str(caplevel))

                                    Else
                                        failcount += 1
                                        If failcount > 2 Then
                                            Exit For
                                        End If

                                    End If
                                End If
                            Next

                            ' Resets the borrowed EditObj order fields to -1 so they do not leak
                            ' into later order handling.
                            game.EditObj.TargetX = -1
                            game.EditObj.TargetY = -1
                            game.EditObj.OrderTarget = -1
                            game.EditObj.OrderUnit = -1

                        End If
                    End If
                End If
            Next
        Next
    End Sub
    ''' <summary>
    ''' Acts on the bookings from InitStrategicTransfers: it rescores each booked unit under
    ''' stricter road checks and issues the real transfers, which spend the HQ's capacity.
    ''' </summary>
    Public Sub ExecuteStrategicTransfers(ByVal makelog As Boolean)

        If makelog Then AddLog("EXECUTE STRATEGIC TRANSFERS")

        ' Caches the operational group's HQ, whose defend area is the fallback target when a
        ' unit's own target is not linked to the transferring HQ.
        TempGroupHQ(OpGroup) = GetGroupHQ(OpGroup)

        Dim failcount As Integer

        For CAPTYPE As Integer = 0 To 2
            'CAPTYPE 0 = land_cap (carryable units)
            'CAPTYPE 1 = naval_cap
            'CAPTYPE 2 = air_cap

            If makelog Then AddLog("==>CAPTYPE: " & Str(CAPTYPE))

            For shq = 0 To game.Data.UnitCounter
                If (game.Data.UnitObj(shq).IsHQ And game.Data.UnitObj(shq).PreDef = -1 And game.Data.UnitObj(shq).Regime = game.Data.Turn) Then
                    Dim process1 As Integer = 0
                    Dim runtype As Integer
                    If (CAPTYPE = 0 And game.Data.UnitObj(shq).LandCap > 0) Then
                        process1 = 1
                        runtype = 0
                    End If
                    If (CAPTYPE = 1 And game.Data.UnitObj(shq).NavyCap > 0) Then
                        process1 = 1
                        runtype = 1
                    End If
                    If (CAPTYPE = 2 And game.Data.UnitObj(shq).AirCap > 0) Then
                        process1 = 1
                        runtype = 0
                    End If

                    If (process1 = 1) Then

                        If makelog Then AddLog("==>SHQ: " & game.Data.UnitObj(shq).Name)

                        Dim list As New SimpleList

                        ' Rebuilds the HQ's cost field with the same settings as the planning
                        ' pass, because the map may have changed since then.
                        DrawMod.TGame.HandyFunctionsObj.MakeMovePrediction2(game.Data.UnitObj(shq).Regime, game.Data.RuleVar(CAPTYPE), runtype, game.Data.RuleVar(78), game.Data.UnitObj(shq).X, game.Data.UnitObj(shq).Y, 0, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1, 0, 0, False, 0)

                        ' Here the matrix is not preset to 9999 and TempCameFrom is not copied;
                        ' only the costs are used below.
                        For x = 0 To game.Data.MapObj(0).MapWidth
                            For y = 0 To game.Data.MapObj(0).MapHeight
                                SupplyMatrixReal(x, y) = game.EditObj.TempValue(0).Value(x, y)
                            Next
                        Next

                        For destunit = 0 To game.Data.UnitCounter
                            If game.Data.UnitObj(destunit).TempStrategic Then
                                ' Only units booked to this very HQ and capacity type are
                                ' considered.
                                If game.Data.UnitObj(destunit).TempCapType = CAPTYPE AndAlso game.Data.UnitObj(destunit).PreDef = -1 AndAlso game.Data.UnitObj(destunit).TempCapHQ = shq Then

                                    ' Besides the planning checks, both the unit's current hex and
                                    ' its FinalX/FinalY hex must themselves carry a road.
                                    If game.Data.UnitObj(destunit).AIGroup > -1 And
        game.Data.UnitObj(destunit).Regime = game.Data.Turn And
        game.Data.UnitObj(destunit).PreDef = -1 And
        game.Data.UnitObj(destunit).X > -1 AndAlso
        (destunit <> shq And
        Not game.HandyFunctionsObj.HasUnitAirSF(destunit, False, False, False) And
        Not game.HandyFunctionsObj.HasUnitNavySF(destunit)) AndAlso
        Not (game.Data.UnitObj(destunit).X = game.Data.UnitObj(destunit).FinalX And
        game.Data.UnitObj(destunit).Y = game.Data.UnitObj(destunit).FinalY) AndAlso
        game.HandyFunctionsObj.HasHexRoad(game.Data.UnitObj(destunit).X, game.Data.UnitObj(destunit).Y, 0) AndAlso
        (game.Data.UnitObj(destunit).FinalX > -1 And
        game.Data.UnitObj(destunit).FinalY > -1) AndAlso
        game.HandyFunctionsObj.HasHexRoad(game.Data.UnitObj(destunit).FinalX, game.Data.UnitObj(destunit).FinalY, 0) Then '' and tranferer is not on the same hex as current target!

                                        ' Starts from the area centre stored during planning, not
                                        ' from a nearby road hex.
                                        Dim finaltarget As New Coordinate

                                        finaltarget.x = game.Data.UnitObj(destunit).FinalX
                                        finaltarget.y = game.Data.UnitObj(destunit).FinalY

                                        Dim dist As Integer = game.HandyFunctionsObj.Distance(finaltarget.x, finaltarget.y, 0, game.Data.UnitObj(destunit).X, game.Data.UnitObj(destunit).Y, 0, 9999)
                                        Dim dist2 As Integer = SupplyMatrixReal(finaltarget.x, finaltarget.y)


                                        ' A cost of 999 or more at the target sends the unit to
                                        ' the group HQ's defend area instead, when that HQ has
                                        ' one; the new dist2 still has to pass the 9999 test
                                        ' below.
                                        If dist2 >= 999 Then '' not connected to HQ by rail, then target our original HQ

                                            If game.Data.UnitObj(TempGroupHQ(OpGroup)).AIDefend > -1 Then


                                                finaltarget.x = AreaCenter(game.Data.UnitObj(TempGroupHQ(OpGroup)).AIDefend).x
                                                finaltarget.y = AreaCenter(game.Data.UnitObj(TempGroupHQ(OpGroup)).AIDefend).y

                                                dist = game.HandyFunctionsObj.Distance(finaltarget.x, finaltarget.y, 0, game.Data.UnitObj(destunit).X, game.Data.UnitObj(destunit).Y, 0, 9999)
                                                dist2 = SupplyMatrixReal(finaltarget.x, finaltarget.y)

                                            End If
                                        End If

                                        Dim dist3 As Integer = game.HandyFunctionsObj.Distance(finaltarget.x, finaltarget.y, 0, game.Data.UnitObj(destunit).X, game.Data.UnitObj(destunit).Y, 0, 9999)
                                        ' dist4 checks that the unit's own hex is reached by the
                                        ' HQ's field.
                                        Dim dist4 As Integer = SupplyMatrixReal(game.Data.UnitObj(destunit).X, game.Data.UnitObj(destunit).Y)

                                        Dim currentarea As Integer

                                        If game.Data.UnitObj(destunit).AIAttackStyle = 3 Then currentarea = game.Data.UnitObj(destunit).AIAttack Else currentarea = game.Data.UnitObj(destunit).AIDefend

                                        ' The speed threshold here is twice the hex speed, looser
                                        ' than the 3.5 used in planning: speed 6 needs dist of at
                                        ' least 13. CanBeStrategiclyTransferred must also allow
                                        ' the unit.
                                        If currentarea > -1 And dist2 < 9999 And dist4 < 9999 And GetHexSpeedofUnit(destunit, True) * 2 < dist AndAlso CanBeStrategiclyTransferred(destunit) Then

                                            Dim weight As Integer = AreaFuzzyVP(currentarea) + game.Data.RegimeObj(GetGameDataTurn()).AIVP(0).Value(AreaCenter(currentarea).x, AreaCenter(currentarea).y) + game.Data.MapObj(0).HexObj(AreaCenter(currentarea).x, AreaCenter(currentarea).y).VP
                                            ' Only booked units get this far, so this tenfold
                                            ' boost applies to every weight on this list.
                                            If game.Data.UnitObj(destunit).TempStrategic Then weight *= 10

                                            weight *= 1000
                                            weight = weight / (dist / 2)

                                            ' The chosen destination travels with the entry in
                                            ' Data1/Data2, because the fallback may have changed
                                            ' it from FinalX/FinalY.
                                            list.Add(destunit, weight, finaltarget.x, finaltarget.y, 0, 0, 0, True, False)



                                        End If
                                    End If
                                End If
                            End If
                        Next

                        If list.Counter > -1 Then
                            list.Sort()
                            For q2 = list.Counter To 0 Step -1
                                If makelog Then AddLog(GroupName(game.Data.UnitObj(list.Id(q2)).AIGroup) & " : " & game.Data.UnitObj(list.Id(q2)).Name & " , PRIORITY = " & Str(list.Weight(q2)))
                            Next

                            ' Reset for each HQ, and as in planning the third unit that does not
                            ' fit ends this HQ's list.
                            failcount = 0
                            For q = list.Counter To 0 Step -1
                                Dim targ As Integer = list.Id(q)
                                ' Rebuilds the destination from the list entry; onmap is set true
                                ' by hand, so only the stacking test below can reject it.
                                Dim destination As New Coordinate
                                destination.x = list.Data1(q)
                                destination.y = list.Data2(q)
                                destination.map = 0
                                destination.onmap = True

                                ' Skips destinations whose hex UnitCounter is above 14, without
                                ' counting a failure.
                                If destination.onmap AndAlso game.Data.MapObj(0).HexObj(destination.x, destination.y).UnitCounter <= 14 Then
                                    ' Path cost is measured from the unit's hex to the
                                    ' destination, in the same way as the planning check.
                                    DrawMod.TGame.HandyFunctionsObj.MakeMovePrediction2(game.Data.UnitObj(shq).Regime, game.Data.RuleVar(CAPTYPE), runtype, game.Data.RuleVar(78), game.Data.UnitObj(targ).X, game.Data.UnitObj(targ).Y, 0, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1, 0, 0, False, 0)

                                    game.EditObj.TargetX = destination.x
                                    game.EditObj.TargetY = destination.y
                                    game.EditObj.OrderUnit = targ
                                    game.EditObj.OrderTarget = shq

                                    ' The same cost formula as in planning, but measured to the
                                    ' area centre or fallback hex rather than to the nearby road
                                    ' hex.
                                    Dim calccap2 As Integer = game.EditObj.TempValue(0).Value(game.EditObj.TargetX, game.EditObj.TargetY)

                                    calccap2 = calccap2 + CInt(game.Data.RuleVar(351))

                                    calccap2 = calccap2 * game.HandyFunctionsObj.GetUnitWeight(targ, True, False)

                                    ' Capacity is read fresh from the HQ for each unit, so
                                    ' transfers already made for this HQ are reflected in the next
                                    ' check.
                                    Dim caplevel As Integer
                                    If CAPTYPE = 0 Then caplevel = game.Data.UnitObj(shq).LandCap
                                    If CAPTYPE = 1 Then caplevel = game.Data.UnitObj(shq).NavyCap
                                    If CAPTYPE = 2 Then caplevel = game.Data.UnitObj(shq).AirCap
                                    ' With RuleVar(802) set, all three of the HQ's stored
                                    ' capacities are overwritten with the large value, not just
                                    ' the local budget.
                                    If game.Data.RuleVar(802) = 1 Then
                                        caplevel = 9999999
                                        game.Data.UnitObj(shq).LandCap = caplevel
                                        game.Data.UnitObj(shq).NavyCap = caplevel
                                        game.Data.UnitObj(shq).AirCap = caplevel
                                    End If


                                    If calccap2 <= caplevel Then
                                        If makelog Then AddLog(game.Data.UnitObj(targ).Name & " MOVED FROM " & Str(game.Data.UnitObj(targ).X) & "," & Str(game.Data.UnitObj(targ).Y) & " TO " & Str(game.EditObj.TargetX) & "," & Str(game.EditObj.TargetY))
                                        ' Carries out the transfer with the HQ as OrderTarget and
                                        ' the unit as OrderUnit, to the hex just placed in
                                        ' TargetX/TargetY.
                                        game.ProcessingObj.DoStrategicTransfer(game.EditObj.OrderTarget, game.EditObj.OrderUnit, 2, game.EditObj.TargetX, game.EditObj.TargetY, game.EditObj.TargetMap)
                                        If makelog Then
                                            If CAPTYPE = 0 Then AddLog("LAND-CAP LEFT AT HIGHHQ = " & Str(game.Data.UnitObj(shq).LandCap))
                                            If CAPTYPE = 1 Then AddLog("NAVY-CAP LEFT AT HIGHHQ = " & Str(game.Data.UnitObj(shq).NavyCap))
                                            If CAPTYPE = 2 Then AddLog("RAIL-CAP LEFT AT HIGHHQ = " & Str(game.Data.UnitObj(shq).AirCap))
                                        End If

                                    Else
                                        failcount += 1
                                        If failcount > 2 Then
                                            Exit For
                                        End If

                                    End If
                                End If
                            Next

                            ' Clears the scratch order fields, as in planning, once this HQ's list
                            ' has been processed.
                            game.EditObj.TargetX = -1
                            game.EditObj.TargetY = -1
                            game.EditObj.OrderTarget = -1
                            game.EditObj.OrderUnit = -1

                        End If
                    End If
                End If
            Next

        Next

    End Sub


End Class
