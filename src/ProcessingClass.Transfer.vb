' Moves a quantity of one subformation, or of supply when SfNr is -2, from unit unr to unit unrT,
' and settles every cost and side effect of that move in one pass. A move-range matrix is first
' built with MakeMovePrediction2, and the distance is read back from EditObj.TempValue at the
' target hex. That distance drives anti-supply losses, the transport load, the AP left on arrival
' and the fuel use. Troops and carried supply leave the source before the survivors are added to
' the target. The EditObj.TransferLost fields are reset at the start and filled as results for the
' caller to read afterwards.
Option Explicit On
Imports System.Math
Imports ICSharpCode.SharpZipLib.Zip
Partial Public Class ProcessingClass
    ''' <summary>
    ''' SfNr -2 selects a supply transfer; otherwise Qty items of subformation SfNr move. OwnPower
    ''' means the items move on their own AP instead of being carried. byHQ overrides the paying HQ.
    ''' MoveMatrixDone lets a caller skip rebuilding TempValue in branches that honour it. The
    ''' returned OrderResult always has OK set to True.
    ''' </summary>
    Function DoTransfer(ByVal unr As Integer, ByVal unrT As Integer, ByVal theater As Integer, ByVal SfNr As Integer, ByVal Qty As Integer, Optional ByVal OwnPower As Boolean = False, Optional ByVal AddtoHistory As Boolean = True, Optional ByVal byHQ As Integer = -1, Optional ByVal MoveMatrixDone As Boolean = False, Optional ByVal IsDisbandTransfer As Boolean = False)
        Dim qTra As Integer
        Dim eCost As Integer
        Dim sCost As Integer
        Dim mCost As Integer
        Dim typ As Integer
        Dim theater2 As Integer
        Dim sfTheater As Integer
        Dim MP As Integer
        Dim ra As Boolean
        Dim p As Integer
        Dim i4 As Integer
        Dim tE As Integer
        Dim tS As Integer
        Dim g As Integer
        Dim i2 As Integer
        Dim sf As Integer
        Dim Str1 As String
        Dim t As Integer
        Dim hq As Integer
        Dim trans As Integer
        Dim [or] As New OrderResult
        Dim ti As Integer
        Dim distance As Integer
        Dim price As Integer
        Dim TCost As Integer
        Dim eNr As Integer
        Dim qty1 As Integer
        Dim qty2 As Integer
        Dim rk As Integer
        Dim i6 As Integer
        Dim movetype As Integer
        Dim hexval1 As Integer
        Dim i7 As Integer
        Dim CBHs(250) As Coordinate
        Dim gnr As Integer
        Dim loss As Integer
        Dim attlostfuel As Integer
        Dim losses As Integer
        Dim i8 As Integer
        Dim extXP2 As Single
        Dim xpFraction As Single
        Dim i As Integer
        Dim staffXp As Integer
        Dim staffPercent As Integer
        Dim targetMap As Integer
        Dim fuelCost As Integer
        Dim landCap As Integer
        Dim navyCap As Integer
        Dim railCap As Integer
        Dim qty3 As Integer
        ' p2 is the amount of the source's supply that goes with the moved items; it stays 0 when
        ' the source has no carry capacity.
        Dim p2 As Integer = 0
        game.EditObj.SFSelected = -1
        p = -1
        ' These three outputs are cleared so that a caller reads only the losses from this call.
        game.EditObj.TransferLostQty = 0
        game.EditObj.TransferLostType = -1
        game.EditObj.TransferLostTransports = 0
        ' The HQ of the pair pays for transport, and the source pays when both are HQs; when
        ' neither is an HQ, p stays -1 until the fallback to unr further down.
        If OwnPower = False Then
            If game.Data.UnitObj(unr).IsHQ = True And game.Data.UnitObj(unrT).IsHQ = False Then p = unr
            If game.Data.UnitObj(unr).IsHQ = False And game.Data.UnitObj(unrT).IsHQ = True Then p = unrT
            If game.Data.UnitObj(unr).IsHQ = True And game.Data.UnitObj(unrT).IsHQ = True Then p = unr
        End If
        If byHQ > -1 Then p = byHQ
        ' typ -2 marks supply, so every later SFObj and SFTypeObj lookup is guarded by SfNr or
        ' typ.
        If SfNr = -2 Then
            typ = -2
        Else
            typ = game.Data.SFObj(SfNr).Type
        End If
        ' This call passes the unit's hex in the first three arguments and -1 in the second three;
        ' the call after the transfer swaps those positions, so the two calls bracket the changes
        ' to the unit.
        game.HandyFunctionsObj.SetHexReconAndZOCUnitMoves(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, -1, -1, -1, game.Data.UnitObj(unr).Regime, unr, False, False, True, 0)
        ' On an AI turn, a real subformation is first tested for reach on its own AP; if the
        ' target lies within that AP, the transfer switches to OwnPower and to the type's theater.
        ' Example: with Ap 30 and a predicted distance of 18, the items move on their own.
        If game.Data.RegimeObj(game.Data.Turn).AI = True And typ > -1 And Not OwnPower Then
            distance = 9999
            If game.Data.SFTypeObj(game.Data.SFObj(SfNr).Type).Theater = 2 Then
                If MoveMatrixDone = False Then game.HandyFunctionsObj.MakeMovePrediction2(game.Data.UnitObj(unr).Regime, game.Data.SFTypeObj(typ).MoveType, 2, game.Data.SFObj(SfNr).Ap, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, False, True, False, False, False, False, False, True, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1, 0, 0, False, 0)
                distance = game.EditObj.TempValue(game.Data.UnitObj(unrT).Map).Value(game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y)
            ElseIf game.Data.SFTypeObj(game.Data.SFObj(SfNr).Type).Theater = 1 Then
                ' Unlike the other two branches, the theater 1 branch rebuilds the matrix even
                ' when MoveMatrixDone is set.
                game.HandyFunctionsObj.MakeMovePrediction2(game.Data.UnitObj(unr).Regime, game.Data.SFTypeObj(typ).MoveType, 1, game.Data.SFObj(SfNr).Ap, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, False, True, False, False, False, False, False, True, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1, 0, 0, False, 0)
                distance = game.EditObj.TempValue(game.Data.UnitObj(unrT).Map).Value(game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y)
            Else
                If MoveMatrixDone = False Then game.HandyFunctionsObj.MakeMovePrediction2(game.Data.UnitObj(unr).Regime, game.Data.SFTypeObj(typ).MoveType, game.Data.SFTypeObj(typ).Theater, game.Data.SFObj(SfNr).Ap, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1, 0, 0, False, 0)
                distance = game.EditObj.TempValue(game.Data.UnitObj(unrT).Map).Value(game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y)
            End If
            If distance <= game.Data.SFObj(SfNr).Ap Then OwnPower = True : theater = game.Data.SFTypeObj(typ).Theater
        End If

        ' The transport range uses RuleVar(1), (2) or (0) as the move type and RuleVar(78) as the
        ' AP for theaters 1, 2 and other values. In the theater 2 branch, 0 is passed as the
        ' theater argument.
        If OwnPower = False Then
            If theater = 1 Then
                If MoveMatrixDone = False Then game.HandyFunctionsObj.MakeMovePrediction2(game.Data.UnitObj(unr).Regime, game.Data.RuleVar(1), 1, game.Data.RuleVar(78), game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, False, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1, 0, 0, False, 0)
                If byHQ = unrT Then
                    distance = game.EditObj.TempValue(game.Data.UnitObj(unrT).Map).Value(game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y)
                Else
                    distance = game.EditObj.TempValue(game.Data.UnitObj(unrT).Map).Value(game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y)
                End If
            ElseIf theater = 2 Then
                If MoveMatrixDone = False Then game.HandyFunctionsObj.MakeMovePrediction2(game.Data.UnitObj(unr).Regime, game.Data.RuleVar(2), 0, game.Data.RuleVar(78), game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1, 0, 0, False, 0)
                If byHQ = unrT Then
                    distance = game.EditObj.TempValue(game.Data.UnitObj(unrT).Map).Value(game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y)
                Else
                    distance = game.EditObj.TempValue(game.Data.UnitObj(unrT).Map).Value(game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y)
                End If
            Else
                If MoveMatrixDone = False Then game.HandyFunctionsObj.MakeMovePrediction2(game.Data.UnitObj(unr).Regime, game.Data.RuleVar(0), 0, game.Data.RuleVar(78), game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1, 0, 0, False, 0)
                distance = game.EditObj.TempValue(game.Data.UnitObj(unrT).Map).Value(game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y)
            End If
        Else
            ' Under own power, theater is replaced by the type's theater. The prediction is always
            ' rebuilt with the type's MoveRedux, typ and Qty, and MoveMatrixDone is not checked.
            theater = game.Data.SFTypeObj(typ).Theater
            If theater = 2 Then
                game.HandyFunctionsObj.MakeMovePrediction2(game.Data.UnitObj(unr).Regime, game.Data.SFTypeObj(typ).MoveType, 2, game.Data.SFObj(SfNr).Ap, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, False, True, False, False, False, False, False, True, False, False, False, game.Data.SFTypeObj(typ).MoveRedux, False, False, False, False, -1, -1, -1, -1, 0, 9999, typ, Qty, False, False, False, False, False, 0, 1, 0, 0, False, 0)
                distance = game.EditObj.TempValue(game.Data.UnitObj(unrT).Map).Value(game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y)
            Else
                game.HandyFunctionsObj.MakeMovePrediction2(game.Data.UnitObj(unr).Regime, game.Data.SFTypeObj(typ).MoveType, game.Data.SFTypeObj(typ).Theater, game.Data.SFObj(SfNr).Ap, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, True, True, False, True, False, False, False, False, False, False, False, game.Data.SFTypeObj(typ).MoveRedux, False, False, False, False, -1, -1, -1, -1, 0, 9999, typ, Qty, False, False, False, False, False, 0, 1, 0, 0, False, 0)
                distance = game.EditObj.TempValue(game.Data.UnitObj(unrT).Map).Value(game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y)
            End If
        End If

        ' sCost is used as a percentage of loss on the route from the source hex to the target
        ' hex.
        sCost = game.HandyFunctionsObj.GetAntiSupply(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y, game.Data.UnitObj(unrT).Map)
        If sCost > 0 And OwnPower = False Then
            ' And binds tighter than Or here, so supply and theater 1 always take losses, while
            ' theater 0 takes them only when RuleVar(309) is 1. Other theaters take none.
            If SfNr = -2 Or theater = 1 Or theater = 0 And game.Data.RuleVar(309) = 1 Then
                ' Example: Qty 7 at sCost 30 gives 2.1, so 2 losses. The fractional 0.1 then
                ' triggers a roll that adds a third loss with a chance of 0.30, the full
                ' percentage rather than the fraction.
                losses = Int(Qty * (sCost / 100))
                If Qty * (sCost / 100) Mod 1 > 0 Then If Rnd() < (sCost / 100) Then losses += 1
                qty3 = Qty - losses
                If SfNr = -2 Then
                    ' Supply losses go in the first count argument; subformation losses go in the
                    ' type and count arguments.
                    game.HandyFunctionsObj.SetAntiSupplyKills(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y, game.Data.UnitObj(unrT).Map, losses, 0, 0)
                Else
                    game.HandyFunctionsObj.SetAntiSupplyKills(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y, game.Data.UnitObj(unrT).Map, 0, game.Data.SFObj(SfNr).Type, losses)
                End If
                game.EditObj.TransferLostQty = losses
                If SfNr = -2 Then
                    game.EditObj.TransferLostType = -2
                Else
                    game.EditObj.TransferLostType = game.Data.SFObj(SfNr).Type
                End If
            Else
                losses = 0
                qty3 = Qty
            End If
        ElseIf SfNr > -1 And sCost > 0 And theater = 1 And OwnPower = True Then
            losses = Int(Qty * (sCost / 100))
            If Qty * (sCost / 100) Mod 1 > 0 Then If Rnd() < (sCost / 100) Then losses += 1
            qty3 = Qty - losses
            game.HandyFunctionsObj.SetAntiSupplyKills(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y, game.Data.UnitObj(unrT).Map, 0, game.Data.SFObj(SfNr).Type, losses)
            game.EditObj.TransferLostQty = losses
            game.EditObj.TransferLostType = game.Data.SFObj(SfNr).Type
        Else
            losses = 0
            qty3 = Qty
        End If
        If SfNr = -2 Then
            ' For supply, distance becomes the transport load. Example: distance 5, Qty 100 and a
            ' RuleVar(33) of 0.5 give a TCost of 250.
            distance = Int(distance * Qty * game.Data.RuleVar(33))
            TCost = distance
        Else
            ' These locals copy the moved items' attributes so that AddTroops3 can rebuild them in
            ' the target: People, Xp (scaled by RuleVar(926) on disband), Rdn, Mor, a share of EP,
            ' Ap, OffMod, DefMod and MoveType.
            price = game.Data.SFObj(SfNr).People
            i8 = game.Data.SFObj(SfNr).Xp
            If IsDisbandTransfer = True Then i8 = CInt(i8 * game.Data.RuleVar(926))
            qty1 = game.Data.SFObj(SfNr).Rdn
            eNr = game.Data.SFObj(SfNr).Mor
            ' hq holds the EP share in proportion to the quantity moved. Example: EP 50 with 2 of
            ' 5 moved gives Int(50 * 0.4) = 20, and that amount is taken from the source
            ' subformation.
            hq = Int(game.Data.SFObj(SfNr).EP * (Qty / game.Data.SFObj(SfNr).Qty))
            game.Data.SFObj(SfNr).EP -= hq
            rk = game.Data.SFObj(SfNr).Ap
            tS = game.Data.SFObj(SfNr).OffMod
            i4 = game.Data.SFObj(SfNr).DefMod
            MP = game.Data.SFObj(SfNr).MoveType
            ' On the same hex, entrenchment is kept. Otherwise the minimum for the target hex and
            ' the unit group applies. Own power keeps Ap minus distance, with a floor of 0;
            ' carried items arrive with no AP and no EP.
            If game.Data.UnitObj(unr).X = game.Data.UnitObj(unrT).X And game.Data.UnitObj(unr).Y = game.Data.UnitObj(unrT).Y Then
                tE = game.Data.SFObj(SfNr).CurrentEntrench
            Else
                tE = game.HandyFunctionsObj.GetMinimumEntrench(game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y, game.Data.UnitObj(unrT).Map, game.Data.SFTypeObj(game.Data.SFObj(SfNr).Type).UnitGroup)
                If OwnPower = True Then
                    rk -= distance
                    If rk < 0 Then rk = 0
                Else
                    hq = 0
                    rk = 0
                End If
            End If
            theater2 = game.Data.SFTypeObj(typ).Weight
            sfTheater = game.Data.SFTypeObj(typ).Theater
            ' theater2 holds the type's Weight here, so the load is distance × Qty × Weight.
            ' Example: 4 × 3 × 2 = 24.
            distance = Int(distance * Qty * theater2)
            mCost = game.Data.UnitObj(unr).SupplyConsume
            ' A theater 1 type carried by theater 1 transport to a hex that is not sea gives a
            ' load of 0. As a result, there are no capacity, fuel or transporter costs for it
            ' below.
            If theater = 1 And game.Data.SFTypeObj(game.Data.SFObj(SfNr).Type).Theater = 1 Then
                If game.Data.LandscapeTypeObj(game.Data.MapObj(game.Data.UnitObj(unrT).Map).HexObj(game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y).LandscapeType).IsSea = False Then
                    distance = 0
                End If
            End If
            TCost = distance
        End If

        If SfNr = -2 Then
            ' The target receives only the survivors, qty3, while the source loses the full Qty.
            game.Data.UnitObj(unrT).Supply += qty3
            game.Data.UnitObj(unr).Supply -= Qty
        Else
            ' ti sums carry capacity over the source's subformations before RemoveTroops runs, so
            ' the moved items are still counted in the total.
            For i2 = 0 To game.Data.UnitObj(unr).SFCount
                sf = game.Data.UnitObj(unr).SFList(i2)
                ti += Int(game.Data.SFTypeObj(game.Data.SFObj(sf).Type).SupplyCarry * game.Data.SFObj(sf).Qty)
            Next
            hexval1 = game.Data.SFTypeObj(typ).SupplyCarry * Qty
            ' Supply goes with the items in proportion to their share of carry capacity, capped at
            ' their own capacity. Example: Supply 600, hexval1 20 and ti 60 give 200, which is
            ' capped to 20.
            If ti > 0 Then p2 = Int(game.Data.UnitObj(unr).Supply * (hexval1 / ti))
            If p2 > hexval1 Then p2 = hexval1
            game.HandyFunctionsObj.RemoveTroops(unr, typ, price, Qty, MP)
            game.Data.UnitObj(unr).Supply -= p2
            ' When every item is lost, nothing reaches the target, but the troops and supply have
            ' already left the source.
            If qty3 > 0 Then
                ra = False
                ' ra holds when both units sit in the same chain, meaning they share an HQ or one
                ' is the other's HQ. Staff items sent into an HQ, and HQ-to-HQ moves, are treated
                ' as outside the chain.
                If game.Data.UnitObj(unrT).HQ = game.Data.UnitObj(unr).HQ Or game.Data.UnitObj(unr).HQ = unrT Or game.Data.UnitObj(unrT).HQ = unr Then ra = True
                If game.Data.SFTypeObj(typ).StaffPts > 0 And game.Data.UnitObj(unrT).IsHQ = True Then ra = False
                If game.Data.UnitObj(unr).IsHQ = True And game.Data.UnitObj(unrT).IsHQ = True Then ra = False

                If ra Then
                    ' qty1 holds the readiness. Theater 0 types scale it by RuleVar(49) inside the
                    ' chain and by RuleVar(50) outside it.
                    If sfTheater = 0 Then qty1 = CInt(qty1 * game.Data.RuleVar(49))
                    game.HandyFunctionsObj.AddTroops3(unrT, typ, price, qty3, i8, qty1, rk, eNr, mCost, tE, tS, i4, MP, hq, 100)
                Else
                    If sfTheater = 0 Then qty1 = CInt(qty1 * game.Data.RuleVar(50))
                    ' i7 is the HQ that receives the items: the target's HQ, or the target itself
                    ' when it is an HQ.
                    i7 = game.Data.UnitObj(unrT).HQ
                    If game.Data.UnitObj(unrT).IsHQ = True Then i7 = unrT
                    If i7 > -1 Then staffPercent = game.HandyFunctionsObj.GetStaffPercent(i7, False, 0, 0)
                    ' Experience penalties apply only on human turns.
                    If i7 > -1 And game.Data.RegimeObj(game.Data.Turn).AI = False Then
                        extXP2 = 0
                        ' For staff items sent into an HQ, i6 is the staff percent after they
                        ' join. If i6 is still within 100, the full RuleVar(36) penalty applies.
                        ' If the HQ was already above 99, there is no penalty. Otherwise part of
                        ' the penalty applies; for example, going from 80 to 120 gives RuleVar(36)
                        ' × (1 − 20/40), which is half.
                        If game.Data.SFTypeObj(typ).StaffPts > 0 And game.Data.UnitObj(unrT).IsHQ = True Then
                            i6 = game.HandyFunctionsObj.GetStaffPercent(i7, False, game.Data.SFTypeObj(typ).StaffPts * qty3, 0)
                            If i6 <= 100 Then
                                extXP2 = game.Data.RuleVar(36)
                            ElseIf staffPercent > 99 Then
                                extXP2 = 0
                            Else
                                movetype = i6 - staffPercent
                                i2 = i6 - 100
                                extXP2 = CSng(game.Data.RuleVar(36) * (1 - (i2 / movetype)))
                            End If
                            i = i8
                            ' Xp is rounded up and then may drop by one. Example: Xp 45 with a
                            ' penalty of 0.1 gives 40.5, which rounds up to 41, and a roll above
                            ' 0.5 brings it down to 40.
                            i8 = Ceiling(i8 * (1 - extXP2))
                            xpFraction = i * (1 - extXP2) Mod 1
                            If xpFraction > 0 Then
                                If DrawMod.RandyNumber.Next(0, 100) / 100 > xpFraction Then i8 -= 1
                                If i8 < 0 Then i8 = 0
                            End If
                        ElseIf game.Data.SFTypeObj(typ).StaffPts < 1 Then
                            movetype = game.HandyFunctionsObj.GetStaffPoints(i7)
                            hexval1 = game.HandyFunctionsObj.GetGroupPowerPoints(i7)
                            If game.Data.SFTypeObj(typ).Theater = 0 Then
                                g = hexval1 + game.Data.SFTypeObj(typ).PowerPts * qty3
                            Else
                                g = hexval1
                            End If
                            i2 = g - hexval1
                            If g > movetype Then i2 = i2 - (g - movetype)
                            If i2 > 0 And movetype > 0 Then
                                extXP2 = CSng((i2 / movetype) * game.Data.RuleVar(36))
                                If game.Data.RuleVar(36) < extXP2 Then extXP2 = game.Data.RuleVar(36)
                            Else
                                extXP2 = 0
                            End If
                            ' The penalty here falls on the Xp of each staff subformation in HQ
                            ' i7, not on the items being moved.
                            For i2 = 0 To game.Data.UnitObj(i7).SFCount
                                sf = game.Data.UnitObj(i7).SFList(i2)
                                If game.Data.SFTypeObj(game.Data.SFObj(sf).Type).StaffPts > 0 Then
                                    staffXp = game.Data.SFObj(sf).Xp
                                    i = staffXp
                                    staffXp = Ceiling(staffXp * (1 - extXP2))
                                    xpFraction = i * (1 - extXP2) Mod 1
                                    If xpFraction > 0 Then
                                        If DrawMod.RandyNumber.Next(0, 100) / 100 > xpFraction Then staffXp -= 1
                                    End If
                                    If staffXp < 0 Then staffXp = 0
                                    game.Data.SFObj(sf).Xp = staffXp
                                End If
                            Next
                        End If
                    End If
                    ' The items are added with i8, which has already been reduced by any staff
                    ' penalty above.
                    game.HandyFunctionsObj.AddTroops3(unrT, typ, price, qty3, i8, qty1, rk, eNr, mCost, tE, tS, i4, MP, hq, 100)
                End If
                ' Resetting LastAP on both units and the free-combat hex on the target clears
                ' their stored per-move values after the change in composition.
                game.Data.UnitObj(unr).LastAP = -1
                game.Data.UnitObj(unrT).LastAP = -1
                game.Data.UnitObj(unrT).FreeCombatX = -1
                game.Data.UnitObj(unrT).FreeCombatY = -1
                ' The carried supply is scaled by the survival rate. Example: p2 20 with 4 of 5
                ' arriving gives 16.
                game.Data.UnitObj(unrT).Supply += p2 * (qty3 / Qty)
            End If
            If AddtoHistory = True Then
                game.Data.StepNr += 1
                ' With fog of war on, the history text hides the type, the count and the target's
                ' name. Both entries use the source's regime.
                If game.Data.FOWOn = True Then
                    Str1 = "Transfer"
                Else
                    Str1 = "Transferred " & Str(Qty) & "x " & game.Data.SFTypeObj(typ).Name & " to " & game.Data.UnitObj(unrT).Name & "."
                End If
                game.HandyFunctionsObj.HistoryAddHex(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, game.Data.UnitObj(unr).Regime, 2, 0, unr, Nothing, -1, Str1, -1, -1, False, "", "")
                game.HandyFunctionsObj.HistoryAddHex(game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y, game.Data.UnitObj(unrT).Map, game.Data.UnitObj(unr).Regime, 2, 0, unrT, Nothing, -1, Str1, -1, -1, False, "", "")
            End If
        End If
        ' Transporters can be destroyed only for carried moves with a positive load. The load is
        ' scaled by the anti-supply percentage, so a zeroed naval-to-land load loses none.
        If OwnPower = False And sCost > 0 And distance > 0 Then game.EditObj.TransferLostTransports = game.HandyFunctionsObj.DoDestroyTransporters(unr, theater, distance * (sCost / 100), game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y, game.Data.UnitObj(unrT).Map)
        ' The load is taken from the paying HQ's capacity for the theater. With p at -1 here, no
        ' capacity is charged.
        If p > -1 And OwnPower = False Then
            If theater = 0 Then
                game.Data.UnitObj(p).LandCap -= distance
            ElseIf theater = 1 Then
                game.Data.UnitObj(p).NavyCap -= distance
            ElseIf theater = 2 Then
                game.Data.UnitObj(p).AirCap -= distance
            End If
        End If
        ' Fuel and transport fees are charged only on human turns.
        targetMap = game.Data.UnitObj(unrT).Map
        If game.Data.RegimeObj(game.Data.Turn).AI = False Then
            If OwnPower = True Then
                If game.Data.RuleVar(886) = 0 Then
                    If game.Data.SFTypeObj(typ).FuelForMove > 0 And game.Data.SFTypeObj(typ).FuelRegimeVar > -1 Then
                        If game.Data.RuleVar(435) > 0 Then
                            ' Fuel per item is FuelForMove scaled by the path cost over 10, with
                            ' at least FuelForMove whenever the path cost is positive, and then
                            ' multiplied by Qty. Example: FuelForMove 3 and a cost of 25 give
                            ' CInt(7.5) = 8, while a cost of 2 gives 1, which is raised to 3.
                            ' TempValue still holds the own-power prediction.
                            fuelCost = CInt(game.Data.SFTypeObj(typ).FuelForMove * (game.EditObj.TempValue(targetMap).Value(game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y) / 10))
                            If game.Data.SFTypeObj(typ).FuelForMove > fuelCost And game.EditObj.TempValue(targetMap).Value(game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y) > 0 Then fuelCost = game.Data.SFTypeObj(typ).FuelForMove
                            fuelCost = fuelCost * Qty
                            ' With RuleVar(435) set, fuel comes from the unit's own store, which
                            ' is floored at 0. Otherwise it is drawn from a regime slot.
                            game.Data.UnitObj(unr).Fuel -= fuelCost
                            If game.Data.UnitObj(unr).Fuel < 0 Then game.Data.UnitObj(unr).Fuel = 0
                            game.Data.UnitObj(unr).FuelUsedMove += fuelCost
                        Else
                            ti = game.Data.SFTypeObj(typ).FuelRegimeVar
                            ' With RuleVar(949) set, the fuel slot is remapped according to the
                            ' source unit's location.
                            If game.Data.RuleVar(949) > 0 Then ti = game.HandyFunctionsObj.GetFuelSlot949(ti, game.Data.UnitObj(unr).RealX(game), game.Data.UnitObj(unr).RealY(game))
                            fuelCost = CInt(game.Data.SFTypeObj(typ).FuelForMove * (game.EditObj.TempValue(targetMap).Value(game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y) / 10))
                            If game.Data.SFTypeObj(typ).FuelForMove > fuelCost And game.EditObj.TempValue(targetMap).Value(game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y) > 0 Then fuelCost = game.Data.SFTypeObj(typ).FuelForMove
                            fuelCost = fuelCost * Qty
                            ' When the slot cannot cover the cost, the fuel charged is reduced to
                            ' whatever the slot holds, and the slot is drained by that amount.
                            If game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).RegimeSlot(ti) >= fuelCost Then
                                game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).RegimeSlot(ti) -= fuelCost
                                game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).TempRegimeSlotPredict(ti) -= fuelCost
                                game.Data.UnitObj(unr).FuelUsedMove += fuelCost
                            Else
                                fuelCost = game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).RegimeSlot(ti)
                                game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).RegimeSlot(ti) -= fuelCost
                                game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).TempRegimeSlotPredict(ti) -= fuelCost
                                game.Data.UnitObj(unr).FuelUsedMove += fuelCost
                            End If
                        End If
                    End If
                End If
            Else
                ' The fallback makes the source pay when no paying HQ was chosen, so the location
                ' lookups below always have a unit.
                If p = -1 Then p = unr
                If game.Data.RuleVar(852) > 0 And theater = 0 And TCost > 0 Then
                    ' The fee is the load in thousands, rounded by CInt, times the theater's rate,
                    ' with a minimum of 1. Example: a TCost of 2600 gives 3 × RuleVar(852), while
                    ' a TCost of 400 rounds to 0 and is raised to 1.
                    qTra = Int(CInt(TCost / 1000) * game.Data.RuleVar(852))
                    If qTra < 1 Then qTra = 1
                    eCost = game.Data.RuleVar(851)
                    ' p is used here as the paying HQ. It is set from the HQ flags or byHQ,
                    ' and falls back to the source unit when neither unit is an HQ.
                    If game.Data.RuleVar(949) > 0 Then eCost = game.HandyFunctionsObj.GetFuelSlot949(eCost, game.Data.UnitObj(p).RealX(game), game.Data.UnitObj(p).RealY(game))
                    game.Data.RegimeObj(game.Data.Turn).RegimeSlot(eCost) -= qTra
                End If
                If game.Data.RuleVar(854) > 0 And theater = 1 And TCost > 0 Then
                    qTra = Int(CInt(TCost / 1000) * game.Data.RuleVar(854))
                    If qTra < 1 Then qTra = 1
                    ' Every theater charges slot RuleVar(851) and differs only by its rate: 852
                    ' for land, 854 for navy and 856 for air.
                    g = game.Data.RuleVar(851)
                    If game.Data.RuleVar(949) > 0 Then g = game.HandyFunctionsObj.GetFuelSlot949(g, game.Data.UnitObj(p).RealX(game), game.Data.UnitObj(p).RealY(game))
                    game.Data.RegimeObj(game.Data.Turn).RegimeSlot(g) -= qTra
                End If
                If game.Data.RuleVar(856) > 0 And theater = 2 And TCost > 0 Then
                    qTra = Int(CInt(TCost / 1000) * game.Data.RuleVar(856))
                    If qTra < 1 Then qTra = 1
                    ' From here on, sCost holds a slot index, not the anti-supply percentage; it
                    ' is not read as a percentage after this point.
                    sCost = game.Data.RuleVar(851)
                    If game.Data.RuleVar(949) > 0 Then sCost = game.HandyFunctionsObj.GetFuelSlot949(sCost, game.Data.UnitObj(p).RealX(game), game.Data.UnitObj(p).RealY(game))
                    game.Data.RegimeObj(game.Data.Turn).RegimeSlot(sCost) -= qTra
                End If
            End If
        End If
        ' The readiness limits are enforced on the target after the items have been added.
        game.ProcessingObj.MaxReadinessRule(unrT)
        ' The source's capacity limits are recomputed from the subformations that remain. Theater
        ' 0 Cap counts toward land and theater 1 Cap toward navy, while RailCap from every type
        ' counts toward the cap on AirCap.
        For i2 = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(i2)
            t = game.Data.SFObj(sf).Type
            qty2 = game.Data.SFObj(sf).Qty
            movetype = game.Data.SFTypeObj(t).Theater
            If movetype = 0 Then
                landCap += game.Data.SFTypeObj(t).Cap * qty2
            End If
            If movetype = 1 Then
                navyCap += game.Data.SFTypeObj(t).Cap * qty2
            End If
            railCap += game.Data.SFTypeObj(t).RailCap * qty2
        Next
        ' Capacities are only lowered, never raised. Example: a LandCap of 40 with 30 land
        ' capacity left becomes 30.
        If game.Data.UnitObj(unr).LandCap > landCap Then game.Data.UnitObj(unr).LandCap = landCap
        If game.Data.UnitObj(unr).AirCap > railCap Then game.Data.UnitObj(unr).AirCap = railCap
        If game.Data.UnitObj(unr).NavyCap > navyCap Then game.Data.UnitObj(unr).NavyCap = navyCap
        ' This is the counterpart of the opening call, now with the unit's hex in the second set
        ' of arguments.
        game.HandyFunctionsObj.SetHexReconAndZOCUnitMoves(-1, -1, 0, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, game.Data.UnitObj(unr).Regime, unr, False, False, True, 0)
        ' RuleVar(843), when positive, names an event that is checked after every transfer.
        If game.Data.RuleVar(843) > 0 Then game.EventRelatedObj.DoCheckSpecificEvent(CInt(game.Data.RuleVar(843)), 0, 0, 0, 0, 0, 0, 0, 0, False)
        ' The production forecast is recalculated because the units' contents and the regime slots
        ' may have changed.
        LocationProductionPrognosis()
        [or].OK = True
        Return [or]

    End Function


End Class
