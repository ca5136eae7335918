' Runs the per-turn production step for every location owned by the regime whose turn it is. It
' also holds a forecast of that step that leaves regime slots unchanged, and a helper that
' switches a unit into march mode. LocationProduction makes three passes over a sorted SimpleList
' of location indices. The first collects eligible locations, the second measures each one's move
' cost and supply interdiction from its HQ unit, and the third turns each of the four production
' slots into supplies, research points, regime slot resources or new troops, keeping unspent
' production points as a remainder. The list's Data1, Data2 and Data3 fields carry the second
' pass's results into the third, so the passes must run in that order. LocationProductionPrognosis
' repeats the slot arithmetic without distance penalties, records predicted output and regime slot
' balances, then restores the regime slots it spent.
Option Strict Off
Option Explicit On
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
Imports System.Math
Imports ICSharpCode.SharpZipLib.Zip

Partial Public Class ProcessingClass

    ''' <summary>
    ''' Works only for the regime in game.Data.Turn: every location, regime slot, research point and
    ''' unit it changes belongs to that regime. Each location spends regime slots before the next
    ''' one is handled, so the sorted order of the list decides which locations are served first
    ''' when slots run short.
    ''' </summary>
    Sub LocationProduction()
        'simulate production
        Dim i, j, k, m, n, Count, Count2, OldNav1Count, OldNav2Count, Id As Integer
        Dim t, x, y, sfCount, sfType, Xp, SRdn, Rdn, XpMod, sfn, sf, Mp As Integer
        Dim p, q, r, PeopleMod, PeopleGroup, MorMod, MoveTypeMod, SlotCost As Integer
        Dim Rg, OldProduction, Truncation As Single
        Dim MoveRnd As Integer
        Dim Regime1, Regime2, X0, Y0, Onmap As Integer
        Dim RegimeId, LocId As Integer
        Dim blnZeroUsable, blnPercentageReady As Boolean
        Dim Checked, Amount, Amount2, LostU As Integer
        Dim mcp As CoordList
        Dim MoveList As SimpleList = New SimpleList
        Dim AntiSupplyKills As Integer
        Dim GrowthFactor As Single
        Dim NewProduction As Single

        Dim SpentItems As Integer
        Dim TempProd As Integer
        Dim RegLocIsHQLoc As Integer
        Dim z, Count3, PtsNeeded, B As Integer
        Dim StaffPt_SFType, StaffPts1, StaffPts2, StaffPts3, StaffPartAllowed As Integer
        Dim StaffTransmit, XpFraction As Single
        Dim Xp2 As Integer

        ' Defaults for the move prediction. Both are read again inside the distance pass, where Mp
        ' may be zeroed for human regimes, and the production pass keeps whatever value Mp holds
        ' by then.
        MoveRnd = CInt(game.Data.RuleVar(99))

        Mp = CInt(game.Data.RuleVar(3))

        'reset production 
        MoveList = New SimpleList

        ' LocCounter is the last valid location index, so -1 means there are no locations; nothing
        ' is produced and the closing event check is skipped as well.
        If game.Data.LocCounter = -1 Then Exit Sub
        Count = 0
        Do Until Count > game.Data.LocCounter

            ' Ownership comes from the hex under the location, not from a field of the location
            ' itself.
            Regime1 = game.Data.MapObj(game.Data.LocObj(Count).Map).HexObj(game.Data.LocObj(Count).X, game.Data.LocObj(Count).Y).Regime
            LocId = game.Data.LocObj(Count).Type

            ' A location is listed when its hex belongs to the current regime and it has an HQ
            ' assigned, or its type needs no HQ, or RuleVar(332) is 1. Both branches add the same
            ' entry; the second only catches HQ-less NoHQ types.
            If Regime1 = game.Data.Turn And (game.Data.LocObj(Count).HQ > -1 Or game.Data.RuleVar(332) = 1) Then
                ' The location index becomes the list Id, with the location type's ZOrder as the
                ' second value; Data1 to Data3 start at 0 and are filled by the next pass.
                MoveList.Add(Count, game.Data.LocTypeObj(LocId).ZOrder, 0, 0, 0, 0, 0, True, False)

            ElseIf Regime1 = game.Data.Turn And (game.Data.LocTypeObj(game.Data.LocObj(Count).Type).NoHQ Or game.Data.RuleVar(332) = 1) Then
                MoveList.Add(Count, game.Data.LocTypeObj(LocId).ZOrder, 0, 0, 0, 0, 0, True, False)

            End If

            Count += 1
        Loop

        'order move list
        If MoveList.Counter = -1 Then Exit Sub

        ' Sorted once, before distances are measured, so the Data fields written below stay
        ' aligned with the sorted entries and both later passes walk the same order.
        MoveList.Sort()

        'get distance to unit for each location
        Count = 0
        ' For each entry this pass sets Data2 to the move cost from the HQ to the location and
        ' Data3 to the GetAntiSupply result. It sets Data1 to 1 when the location must produce
        ' nothing this turn.
        Do Until Count > MoveList.Counter
            LocId = MoveList.Id(Count)

            X0 = game.Data.LocObj(LocId).X
            Y0 = game.Data.LocObj(LocId).Y
            Onmap = game.Data.LocObj(LocId).Map
            Id = game.Data.LocObj(LocId).HQ

            Regime1 = game.Data.MapObj(game.Data.LocObj(LocId).Map).HexObj(game.Data.LocObj(LocId).X, game.Data.LocObj(LocId).Y).Regime
            ' Only locations whose type needs an HQ are measured; NoHQ types fall to the Else
            ' branch even when an HQ index is stored.
            If Id > -1 And game.Data.LocTypeObj(game.Data.LocObj(LocId).Type).NoHQ = False Then
                'check if hq unit has moved into location
                If game.Data.UnitObj(Id).X = -1 Then
                    ' An HQ with X = -1 gets no prediction. In the production pass, Data1 = 1
                    ' forces Amount to zero for every slot of this location.
                    MoveList.Data1(Count) = 1 'make sure to place last
                Else
                    'get move prediction from this unit to target loc
                    MoveRnd = CInt(game.Data.RuleVar(99))
                    Mp = CInt(game.Data.RuleVar(3))
                    'can't use movepoints when moving towards your own units

                    If game.Data.RegimeObj(game.Data.Turn).AI = False And game.Data.RuleVar(312) = 1 Then
                        Mp = 0
                    End If
                    ' The prediction starts at the HQ's hex. The cost for the location's hex is
                    ' then read from game.EditObj.TempValue of the location's map, so that grid
                    ' must be filled by this call before it is read.
                    mcp = game.HandyFunctionsObj.MakeMovePrediction2( _
                    game.Data.Turn, MoveRnd, 99, Mp, game.Data.UnitObj(Id).X, game.Data.UnitObj(Id).Y, game.Data.UnitObj(Id).Map, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1, 0, 0, False, 0)

                    ' A cost below 9999 counts as in range. For example, a cost of 7 is stored in
                    ' Data2 and later compared with RuleVar(51) to RuleVar(53) to pick the
                    ' production rate.
                    If game.EditObj.TempValue(Onmap).Value(X0, Y0) < 9999 Then
                        MoveList.Data2(Count) = game.EditObj.TempValue(Onmap).Value(X0, Y0)

                        'GetAntiSupply
                        AntiSupplyKills = game.HandyFunctionsObj.GetAntiSupply(game.Data.UnitObj(Id).X, game.Data.UnitObj(Id).Y, game.Data.UnitObj(Id).Map, X0, Y0, Onmap)
                        MoveList.Data3(Count) = AntiSupplyKills
                    Else
                        ' Data2 = 9999 sends the estimate down the reduced-rate path and the
                        ' accumulating remainder rule whenever RuleVar(51) is below 9999.
                        MoveList.Data1(Count) = 1 'make sure to place last
                        MoveList.Data2(Count) = 9999
                    End If
                End If
            Else
                'no hq - no problem (recruit center etc.)

                If game.Data.LocTypeObj(game.Data.LocObj(LocId).Type).NoHQ = True Then
                    ' NoHQ locations produce at full rate, with neither distance nor interdiction
                    ' applied.
                    MoveList.Data2(Count) = 0
                    MoveList.Data3(Count) = 0
                Else
                    'no HQ? skip anyway for now (until we add territory production)
                    If game.Data.RuleVar(332) = 1 Then
                        'Territory mode
                        Count += 1
                        ' In territory mode, an HQ-needing location without an HQ keeps Data1 = 0
                        ' and Data2 = 0, so it still produces at full rate. Count is advanced here
                        ' because Continue Do skips the increment at the bottom of the loop.
                        Continue Do
                    Else
                        ' Outside territory mode, an HQ-needing location without an HQ is flagged
                        ' to produce nothing.
                        MoveList.Data1(Count) = 1
                    End If
                End If
            End If

            Count += 1
        Loop

        'next create new production
        Count = 0
        ' Production pass: the four slots of each listed location are handled in sorted order,
        ' using the Data fields set above.
        Do Until Count > MoveList.Counter
            LocId = MoveList.Id(Count)
            X0 = game.Data.LocObj(LocId).X
            Y0 = game.Data.LocObj(LocId).Y
            Onmap = game.Data.LocObj(LocId).Map
            ' Id is the location's HQ unit index, -1 when none is assigned.
            Id = game.Data.LocObj(LocId).HQ

            'create move prediction for HQ unit
            If game.Data.RegimeObj(game.Data.Turn).AI = False And game.Data.RuleVar(312) = 1 Then
                Mp = 0
            End If

            q = game.Data.LocObj(LocId).Type
            ' The prediction is repeated only outside territory mode and only for location types
            ' that need an HQ.
            If game.Data.RuleVar(332) = 0 And (game.Data.LocTypeObj(q).NoHQ = False) Then
                mcp = game.HandyFunctionsObj.MakeMovePrediction2( _
                game.Data.Turn, MoveRnd, 99, _
                Mp, game.Data.UnitObj(Id).X, game.Data.UnitObj(Id).Y, game.Data.UnitObj(Id).Map, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1, 0, 0, False, 0)
            End If

            'check top slots first
            Count2 = 0
            Do

                ' SlotCost holds the item type index from Production(slot). A value of -1 marks an
                ' empty slot, which is skipped and keeps its stored remainder.
                SlotCost = game.Data.LocObj(LocId).Production(Count2)
                If SlotCost > -1 Then

                    ' Beyond a movement cost of RuleVar(51) the estimate is requested with its
                    ' third argument False, otherwise True; the distance tiers below then cut
                    ' Amount further.
                    If MoveList.Data2(Count) > game.Data.RuleVar(51) Then
                        'if true means there is a penalty
                        Amount = Int(game.HandyFunctionsObj.GetEstimatedProduction(Count2, LocId, False, False, False))

                        'transmit the amount before it is reduced, in order to figure out how much slots to lose
                        Amount2 = Int(game.HandyFunctionsObj.GetEstimatedProduction(Count2, LocId, False, False, True))
                    Else
                        'if full production level, then prod rate from
                        Amount = Int(game.HandyFunctionsObj.GetEstimatedProduction(Count2, LocId, True, False, False))

                        'transmit the amount before it is reduced, in order to figure out how much slots to lose
                        Amount2 = Int(game.HandyFunctionsObj.GetEstimatedProduction(Count2, LocId, True, False, True))
                    End If

                    ' blnPercentageReady marks a slot that cannot be fully delivered this turn.
                    ' When it is set, the remainder is rebuilt from full-rate points instead of
                    ' accumulated.
                    blnPercentageReady = False

                    'block if cant be produced
                    If SlotCost > -1 Then
                        ' Items the regime cannot produce at this location yield nothing and set
                        ' the flag.
                        If game.HandyFunctionsObj.CanProduceItem(LocId, game.Data.Turn, SlotCost, -1, False, True).result = False Then 'can auto add 
                            Amount = 0
                            blnPercentageReady = True
                        End If
                    End If

                    'check if need to lower due to short supplies
                    GrowthFactor = 1
                    ' Tiers are tested from the largest threshold down. Example with RuleVar(51) =
                    ' 5, RuleVar(52) = 10, RuleVar(53) = 15 and Data2 = 12: the half tier applies,
                    ' and an Amount of 5 becomes CInt(2.5) = 2, since CInt rounds halves to even.
                    ' Territory mode skips the tiers. GrowthFactor feeds the HQ troop delivery
                    ' below.
                    If game.Data.RuleVar(332) = 0 Then
                        If MoveList.Data2(Count) > game.Data.RuleVar(53) Then
                            Amount = CInt(Amount * 0.25)
                            GrowthFactor = 0.25
                        ElseIf MoveList.Data2(Count) > game.Data.RuleVar(52) Then
                            Amount = CInt(Amount * 0.5)
                            GrowthFactor = 0.5
                        ElseIf MoveList.Data2(Count) > game.Data.RuleVar(51) Then
                            Amount = CInt(Amount * 0.75)
                            GrowthFactor = 0.75
                        End If
                    End If
                    ' Applied after the tiers, so flagged locations produce nothing whatever their
                    ' estimate.
                    If MoveList.Data1(Count) = 1 Then Amount = 0


                    x = Amount
                    If x > 0 Then
                        ' x is the count actually delivered: the estimate times the item type's
                        ' Multiplier, so 3 with a Multiplier of 2 gives 6.
                        x = x * game.Data.ItemTypeObj(SlotCost).Multiplier
                    End If

                    LostU = 0

                    'take away if lacking regime slots

                    Count3 = 0
                    ' Each item type has up to five regime slot costs, indices 0 to 4, each
                    ' pairing a slot index with a per-item quantity; -1 marks an unused cost. If
                    ' the regime holds less than Amount2 times the quantity of any cost, the slot
                    ' is marked as not fully payable, but production still goes ahead.
                    Do
                        If game.Data.ItemTypeObj(SlotCost).RegimeSlotsCost(Count3) > -1 Then
                            If game.Data.RegimeObj(game.Data.Turn).RegimeSlot(game.Data.ItemTypeObj(SlotCost).RegimeSlotsCost(Count3)) < Amount2 * game.Data.ItemTypeObj(SlotCost).RegimeSlotsCostQty(Count3) Then blnPercentageReady = True
                        End If
                        Count3 += 1
                    Loop Until Count3 > 4


                    ' Interdiction applies only when the distance pass found a positive Data3 and
                    ' something is being produced. Items with an SF type lose units unless that SF
                    ' type's Theater is 1; other items lose units only when they are supplies.
                    If MoveList.Data3(Count) > 0 And x <> 0 Then

                        If game.Data.ItemTypeObj(SlotCost).IsSFType > -1 Then
                            If game.Data.SFTypeObj(game.Data.ItemTypeObj(SlotCost).IsSFType).Theater <> 1 Then

                                m = x
                                ' Data3 is used as a percentage and the result is floored.
                                ' Example: x = 10 and Data3 = 25 give Int(7.5) = 7, so 3 units are
                                ' lost; they are added to SASProdLost for this item and passed to
                                ' SetAntiSupplyKills.
                                x = CInt(Int(x * (1 - (MoveList.Data3(Count) / 100))))

                                ' When flooring removes nothing, one unit is still dropped with
                                ' probability Data3 / 100.
                                If m = x Then
                                    If Rnd() < MoveList.Data3(Count) / 100 Then
                                        x = x - 1
                                        LostU = 1
                                    End If
                                End If

                                If m > x Then
                                    LostU = m - x

                                    game.Data.RegimeObj(game.Data.Turn).SASProdLost(SlotCost) += m - x
                                    ' Lost supply goes in SetAntiSupplyKills' first count
                                    ' argument; lost troops, with their SF type, go in the last
                                    ' two.
                                    If game.Data.ItemTypeObj(SlotCost).IsSupply Then game.HandyFunctionsObj.SetAntiSupplyKills(game.Data.UnitObj(Id).X, game.Data.UnitObj(Id).Y, game.Data.UnitObj(Id).Map, X0, Y0, Onmap, m - x, 0, 0) 'add kills
                                    If game.Data.ItemTypeObj(SlotCost).IsSFType > -1 Then game.HandyFunctionsObj.SetAntiSupplyKills(game.Data.UnitObj(Id).X, game.Data.UnitObj(Id).Y, game.Data.UnitObj(Id).Map, X0, Y0, Onmap, 0, game.Data.ItemTypeObj(SlotCost).IsSFType, m - x) 'add kills
                                End If
                            End If
                        Else
                            ' The same reduction for supply items that have no SF type.
                            If game.Data.ItemTypeObj(SlotCost).IsSupply Then
                                m = x
                                x = CInt(Int(x * (1 - (MoveList.Data3(Count) / 100))))

                                If m = x Then
                                    If Rnd() < MoveList.Data3(Count) / 100 Then
                                        x = x - 1
                                        LostU = 1
                                    End If
                                End If

                                If m > x Then
                                    LostU = m - x

                                    game.Data.RegimeObj(game.Data.Turn).SASProdLost(SlotCost) += m - x
                                    If game.Data.ItemTypeObj(SlotCost).IsSupply Then game.HandyFunctionsObj.SetAntiSupplyKills(game.Data.UnitObj(Id).X, game.Data.UnitObj(Id).Y, game.Data.UnitObj(Id).Map, X0, Y0, Onmap, m - x, 0, 0) 'add kills
                                    If game.Data.ItemTypeObj(SlotCost).IsSFType > -1 Then game.HandyFunctionsObj.SetAntiSupplyKills(game.Data.UnitObj(Id).X, game.Data.UnitObj(Id).Y, game.Data.UnitObj(Id).Map, X0, Y0, Onmap, 0, game.Data.ItemTypeObj(SlotCost).IsSFType, m - x) 'add kills
                                End If
                            End If
                        End If
                    End If

                    'place units in matching or adjecent locations         
                    If x > 0 Then
                        ' TempProd ensures the item is added to this round's SProd at most once
                        ' per slot, even when it matches several delivery branches.
                        TempProd = 0

                        'decide regime and add
                        XpMod = 0
                        ' XpMod comes from the item type and is clamped to the range 0 to
                        ' RuleVar(81).
                        XpMod += game.Data.ItemTypeObj(SlotCost).XpMod
                        If XpMod < 0 Then XpMod = 0
                        If XpMod > game.Data.RuleVar(81) Then XpMod = CInt(game.Data.RuleVar(81))

                        ' PeopleMod defaults to the location's people. An item PeopleMod of 0 or
                        ' more overrides it, and -2 selects the regime's people.
                        PeopleMod = game.Data.LocObj(LocId).People
                        If game.Data.ItemTypeObj(SlotCost).PeopleMod > -1 Then PeopleMod = game.Data.ItemTypeObj(SlotCost).PeopleMod
                        If game.Data.ItemTypeObj(SlotCost).PeopleMod = -2 Then PeopleMod = game.Data.RegimeObj(game.Data.Turn).People

                        ' PeopleGroup ends up holding a morale value: the location people's
                        ' BaseMorale toward the regime people's group, raised by a positive MorMod
                        ' and capped at 100.
                        PeopleGroup = game.Data.PeopleObj(game.Data.LocObj(LocId).People).BaseMorale(game.Data.PeopleObj(game.Data.RegimeObj(game.Data.Turn).People).PeopleGroup)
                        MorMod = game.Data.ItemTypeObj(SlotCost).MorMod
                        If MorMod > 0 Then
                            PeopleGroup += MorMod
                            If PeopleGroup > 100 Then PeopleGroup = 100
                        End If

                        MoveTypeMod = game.Data.ItemTypeObj(SlotCost).MoveTypeMod

                        'ADD RESOURCE
                        If game.Data.ItemTypeObj(SlotCost).IsRegimeSlot > -1 Then
                            ' Items that produce a regime slot add x straight to the regime's
                            ' stock of that slot.
                            game.Data.RegimeObj(game.Data.Turn).RegimeSlot(game.Data.ItemTypeObj(SlotCost).IsRegimeSlot) += x
                            If TempProd = 0 Then
                                game.Data.RegimeObj(Regime1).SProd(SlotCost, game.Data.Round) += x
                                TempProd = 1
                            End If

                        End If

                        ' Research points from NoHQ locations are credited here. HQ-backed
                        ' locations credit them in the delivery block further down, so each case
                        ' is credited once.
                        If game.Data.LocTypeObj(q).NoHQ = True And game.Data.ItemTypeObj(SlotCost).IsResPt = True Then
                            game.Data.RegimeObj(game.Data.Turn).ResPts += x
                            If TempProd = 0 Then
                                game.Data.RegimeObj(Regime1).SProd(SlotCost, game.Data.Round) += x
                                TempProd = 1
                            End If
                        End If

                        'deduct regime slots
                        Count3 = 0
                        ' The same five costs are charged at x times each quantity, the delivered
                        ' count rather than the Amount2 used in the check above.
                        Do
                            If game.Data.ItemTypeObj(SlotCost).RegimeSlotsCost(Count3) > -1 Then
                                game.Data.RegimeObj(game.Data.Turn).RegimeSlot(game.Data.ItemTypeObj(SlotCost).RegimeSlotsCost(Count3)) -= x * game.Data.ItemTypeObj(SlotCost).RegimeSlotsCostQty(Count3)
                            End If
                            Count3 += 1
                        Loop Until Count3 > 4

                        ' Everything below hands output to the HQ or other units, so it runs only
                        ' for location types that need an HQ.
                        If game.Data.LocTypeObj(q).NoHQ = False Then
                            If game.Data.ItemTypeObj(SlotCost).IsSupply Then
                                'add supplies
                                If Id > -1 Then game.Data.UnitObj(Id).Supply += x
                                If Id > -1 Then game.Data.UnitObj(Id).SupplyIn += x

                                If TempProd = 0 Then
                                    game.Data.RegimeObj(Regime1).SProd(SlotCost, game.Data.Round) += x
                                    TempProd = 1
                                End If
                            ElseIf game.Data.ItemTypeObj(SlotCost).IsResPt = True Then
                                game.Data.RegimeObj(game.Data.Turn).ResPts += x
                                If TempProd = 0 Then
                                    game.Data.RegimeObj(Regime1).SProd(SlotCost, game.Data.Round) += x
                                    TempProd = 1
                                End If
                            ElseIf game.Data.ItemTypeObj(SlotCost).IsSFType > -1 Then

                                'bypass for no hq locs                                                                            
                                If game.Data.RuleVar(332) = 0 Then
                                    'check if can enter staff        
                                    PtsNeeded = game.HandyFunctionsObj.GetPowerPtsAbsolute(Id, True, True)

                                    ' Experience is diluted only for SF types with Theater 0 and
                                    ' fewer than 1 staff point, and only for human regimes.
                                    If game.Data.SFTypeObj(game.Data.ItemTypeObj(SlotCost).IsSFType).Theater = 0 Then
                                        If game.Data.SFTypeObj(game.Data.ItemTypeObj(SlotCost).IsSFType).StaffPts < 1 And game.Data.RegimeObj(game.Data.Turn).AI = 0 Then
                                            StaffPt_SFType = game.Data.ItemTypeObj(SlotCost).IsSFType
                                            StaffPts1 = game.HandyFunctionsObj.GetStaffPoints(Id)
                                            StaffPts2 = game.HandyFunctionsObj.GetGroupPowerPoints(Id)

                                            If game.Data.SFTypeObj(StaffPt_SFType).Theater = 0 Then
                                                ' StaffPts3 is the group power points after adding
                                                ' PowerPts for x new units. StaffPartAllowed is that
                                                ' increase minus any amount by which StaffPts3
                                                ' exceeds StaffPts1. Example: StaffPts1 = 100,
                                                ' StaffPts2 = 80, PowerPts = 5 and x = 6 give
                                                ' StaffPts3 = 110 and StaffPartAllowed = 30 - 10 =
                                                ' 20.
                                                StaffPts3 = StaffPts2 + (game.Data.SFTypeObj(StaffPt_SFType).PowerPts * x)
                                            Else 'else no reduces due to naval carriers
                                                StaffPts3 = StaffPts2
                                            End If

                                            StaffPartAllowed = StaffPts3 - StaffPts2 'how many of the new unit would be paid for instantly
                                            If StaffPts3 > StaffPts1 Then StaffPartAllowed = StaffPartAllowed - (StaffPts3 - StaffPts1)

                                            'adjust for instantly paid part:
                                            If StaffPartAllowed > 0 And StaffPts1 > 0 Then
                                                ' StaffTransmit is StaffPartAllowed as a share of
                                                ' StaffPts1, times RuleVar(36), capped at
                                                ' RuleVar(36). With the numbers above and
                                                ' RuleVar(36) = 0.5 it is 20 / 100 * 0.5 = 0.1. A
                                                ' part of zero or less, or a StaffPts1 of 0, gives
                                                ' 0, leaving experience unchanged and avoiding a
                                                ' division by zero.
                                                StaffTransmit = StaffPartAllowed / StaffPts1 * game.Data.RuleVar(36) 'based on percentage allowed   
                                                If game.Data.RuleVar(36) < StaffTransmit Then StaffTransmit = game.Data.RuleVar(36) 'make sure no supertraining
                                            Else
                                                StaffTransmit = 0
                                            End If

                                            ' Only the HQ's subformations whose SF type has staff
                                            ' points lose experience. The loop runs to SFCount
                                            ' inclusive, so SFCount is the last list index.
                                            For Count3 = 0 To game.Data.UnitObj(Id).SFCount 'update xp boost for all
                                                sf = game.Data.UnitObj(Id).SFList(Count3)
                                                If game.Data.SFTypeObj(game.Data.SFObj(sf).Type).StaffPts > 0 Then

                                                    Xp = game.Data.SFObj(sf).Xp
                                                    Xp2 = Xp

                                                    ' Experience is scaled by 1 - StaffTransmit with
                                                    ' random rounding. Xp = 47 and StaffTransmit = 0.1
                                                    ' give 42.3; Ceiling makes it 43, and a draw above
                                                    ' the fraction 0.3 drops it to 42, which happens in
                                                    ' about 70 percent of runs. Whole results, such as
                                                    ' 50 becoming 45, are kept as they are.
                                                    Xp = CInt(System.Math.Ceiling(Xp * (1 - (StaffTransmit))))
                                                    XpFraction = (Xp2 * (1 - StaffTransmit)) Mod 1
                                                    If XpFraction > 0 Then
                                                        If DrawMod.RandyNumber.Next(0, 100) / 100 > XpFraction Then Xp = Xp - 1
                                                    End If

                                                    If Xp < 0 Then Xp = 0
                                                    game.Data.SFObj(sf).Xp = Xp
                                                End If
                                            Next Count3
                                        End If

                                    End If

                                    ' Naval SF types (Theater 1) produced away from the HQ's hex
                                    ' must go into a naval unit found at the location; produced at
                                    ' the HQ's hex, they join the HQ like other troops.
                                    If game.Data.SFTypeObj(game.Data.ItemTypeObj(SlotCost).IsSFType).Theater = 1 And (game.Data.LocObj(LocId).X <> game.Data.UnitObj(Id).X Or game.Data.LocObj(LocId).Y <> game.Data.UnitObj(Id).Y) Then

                                        'get available naval unit if any
                                        B = game.HandyFunctionsObj.GetNavyUnitForProduction(game.Data.LocObj(LocId).X, game.Data.LocObj(LocId).Y, game.Data.LocObj(LocId).Map, game.Data.ItemTypeObj(SlotCost).IsSFType, game.Data.LocObj(LocId).People, MoveTypeMod)
                                        If B > -1 Then
                                            ' This call passes fixed values of 100 and 100 where
                                            ' the HQ delivery passes CInt(100 * GrowthFactor) and
                                            ' 0, so the distance tier does not change those
                                            ' arguments here.
                                            game.HandyFunctionsObj.AddTroops3(B, game.Data.ItemTypeObj(SlotCost).IsSFType, PeopleMod, x, XpMod, 100, 100, PeopleGroup, -1, 0, 0, 0, MoveTypeMod, 0, 100)

                                            'add carry supply if ai
                                            If game.Data.RegimeObj(game.Data.Turn).AI Then
                                                ' AI regimes also get the SF type's SupplyCarry for
                                                ' each new unit, added to the receiving unit's
                                                ' supply.
                                                game.Data.UnitObj(B).Supply += game.Data.SFTypeObj(game.Data.ItemTypeObj(SlotCost).IsSFType).SupplyCarry * x
                                            End If

                                            If TempProd = 0 Then
                                                game.Data.RegimeObj(Regime1).SProd(SlotCost, game.Data.Round) += x
                                                TempProd = 1
                                            End If

                                        Else
                                            'no ship available, halt production here
                                            Amount = 0
                                            ' With no receiving ship, x becomes 0, so SProd
                                            ' records 0 and the remainder step keeps accumulating
                                            ' this slot's points.
                                            x = 0

                                            If TempProd = 0 Then
                                                game.Data.RegimeObj(Regime1).SProd(SlotCost, game.Data.Round) += x
                                                TempProd = 1
                                            End If

                                        End If
                                    Else
                                        'ADD TROOPS

                                        'add carry supply if ai
                                        If game.Data.RegimeObj(game.Data.Turn).AI Then
                                            ' The same SupplyCarry bonus for AI regimes, credited
                                            ' to the HQ itself.
                                            game.Data.UnitObj(Id).Supply += game.Data.SFTypeObj(game.Data.ItemTypeObj(SlotCost).IsSFType).SupplyCarry * x
                                        End If

                                        'special rule add for interceptors
                                        If game.Data.SFTypeObj(game.Data.ItemTypeObj(SlotCost).IsSFType).Theater = 2 Then
                                            ' Theater 2 types set the HQ's SOInterceptRdnStop to
                                            ' 100 before the troops are added.
                                            game.Data.UnitObj(Id).SOInterceptRdnStop = 100
                                        End If

                                        ' GrowthFactor scales the sixth argument: a quarter-rate
                                        ' location passes 25, a full-rate one 100.
                                        game.HandyFunctionsObj.AddTroops3(Id, game.Data.ItemTypeObj(SlotCost).IsSFType, PeopleMod, x, XpMod, CInt(100 * GrowthFactor), 0, PeopleGroup, -1, 0, 0, 0, MoveTypeMod, 0, 100)

                                        If TempProd = 0 Then
                                            game.Data.RegimeObj(Regime1).SProd(SlotCost, game.Data.Round) += x
                                            TempProd = 1
                                        End If
                                    End If
                                Else
                                    'get available unit if any (attach supportborne units to facilities)

                                    B = game.HandyFunctionsObj.GetAnyUnitForProduction(game.Data.LocObj(LocId).X, game.Data.LocObj(LocId).Y, game.Data.LocObj(LocId).Map, game.Data.ItemTypeObj(SlotCost).IsSFType, game.Data.LocObj(LocId).People, MoveTypeMod)
                                    If B > -1 Then
                                        game.HandyFunctionsObj.AddTroops3(B, game.Data.ItemTypeObj(SlotCost).IsSFType, PeopleMod, x, XpMod, 100, 0, PeopleGroup, -1, 0, 0, 0, MoveTypeMod, 0, 100)

                                        If game.Data.RegimeObj(game.Data.Turn).AI Then
                                            game.Data.UnitObj(B).Supply += game.Data.SFTypeObj(game.Data.ItemTypeObj(SlotCost).IsSFType).SupplyCarry * x
                                        End If

                                        If TempProd = 0 Then
                                            game.Data.RegimeObj(Regime1).SProd(SlotCost, game.Data.Round) += x
                                            TempProd = 1
                                        End If
                                    Else
                                        'no unit available, halt production here
                                        Amount = 0
                                        ' With no receiving unit nothing is built, and the slot's
                                        ' points carry over through the remainder step.
                                        x = 0

                                        If TempProd = 0 Then
                                            game.Data.RegimeObj(Regime1).SProd(SlotCost, game.Data.Round) += x
                                            TempProd = 1
                                        End If
                                    End If
                                End If

                            Else
                                If TempProd = 0 Then
                                    game.Data.RegimeObj(Regime1).SProd(SlotCost, game.Data.Round) += x
                                    TempProd = 1
                                End If

                            End If
                        End If
                    End If


                    ' z keeps the delivered count before x is adjusted for slots that are not
                    ' fully payable.
                    z = x

                    If blnPercentageReady = True Then
                        If Amount2 > Amount Then
                            x = x + (Amount2 - Amount)
                        End If
                    End If

                    'if there are any remainder then save it for a use in the next round
                    If blnPercentageReady = False Then
                        ' Normal slots beyond RuleVar(51), or with nothing estimated, add their
                        ' unspent points to the stored remainder, so points build up over turns.
                        ' Otherwise the remainder is replaced by the full-rate points less what
                        ' was used. Example: 25 points, ProdWeight 10, x = 2 and LostU = 0 leave a
                        ' remainder of 5.
                        If Amount = 0 Or MoveList.Data2(Count) > game.Data.RuleVar(51) Then
                            game.Data.LocObj(LocId).ProdPointRemainder(Count2) = game.Data.LocObj(LocId).ProdPointRemainder(Count2) + (((game.HandyFunctionsObj.GetProdPtsForLoc(LocId, Count2, False)) - ((x + LostU) * game.Data.ItemTypeObj(SlotCost).ProdWeight)))
                        Else
                            game.Data.LocObj(LocId).ProdPointRemainder(Count2) = (game.HandyFunctionsObj.GetProdPtsForLoc(LocId, Count2, True)) - ((x + LostU) * game.Data.ItemTypeObj(SlotCost).ProdWeight)
                        End If
                    Else
                        ' Slots marked not fully payable always rebuild the remainder from
                        ' full-rate points, charging both delivered and lost units.
                        game.Data.LocObj(LocId).ProdPointRemainder(Count2) = (game.HandyFunctionsObj.GetProdPtsForLoc(LocId, Count2, True)) - ((z + LostU) * game.Data.ItemTypeObj(SlotCost).ProdWeight)
                    End If


                    ' The remainder is floored at zero, for example when lost units push the
                    ' charge past the available points.
                    If 0 > game.Data.LocObj(LocId).ProdPointRemainder(Count2) Then game.Data.LocObj(LocId).ProdPointRemainder(Count2) = 0

                End If



                ' Exactly four slots are handled per location, 0 to 3.
                Count2 += 1
            Loop Until Count2 > 3

            Count += 1

        Loop


        ' After all locations are processed, a positive RuleVar(843) is passed to
        ' DoCheckSpecificEvent once.
        If game.Data.RuleVar(843) > 0 Then
            game.EventRelatedObj.DoCheckSpecificEvent(CInt(game.Data.RuleVar(843)), 0, 0, 0, 0, 0, 0, 0, 0, False)
        End If

    End Sub

    ''' <summary>
    ''' Forecasts production for the current regime without creating anything. It writes per-slot
    ''' TempProdPredict, per-regime TempPPIncrease and regime slot predictions, and puts back the
    ''' regime slots it spends. No distance or interdiction penalty is applied.
    ''' </summary>
    Sub LocationProductionPrognosis()
        'simulate production
        Dim i, j, k, m, n, Count, Count2, OldNav1Count, OldNav2Count, Id As Integer
        Dim t, x, y, sfCount, sfType, Xp, SRdn, Rdn, XpMod, sfn, sf, Mp As Integer
        Dim p, q, r, PeopleMod, PeopleGroup, MorMod, MoveTypeMod, SlotCost As Integer
        Dim Rg, OldProduction, Truncation As Single
        Dim MoveRnd As Integer
        Dim Regime1, Regime2, X0, Y0, Onmap As Integer
        Dim RegimeId, LocId As Integer
        Dim blnZeroUsable, blnPercentageReady As Boolean
        Dim Checked, Amount, Amount2, LostU As Integer
        Dim mcp As CoordList
        Dim MoveList As SimpleList = New SimpleList
        Dim AntiSupplyKills As Integer
        Dim GrowthFactor As Single
        Dim NewProduction As Single
        Dim Count3 As Integer

        MoveRnd = CInt(game.Data.RuleVar(0))

        Mp = CInt(game.Data.RuleVar(3))

        MoveList = New SimpleList


        'reset all temp prodpoints in order to count the new one
        For Count = 0 To game.Data.RegimeCounter
            ' TempPPIncrease is cleared for every regime, not only the current one, before any
            ' forecast is added.
            game.Data.RegimeObj(Count).TempPPIncrease = 0
        Next Count


        If game.Data.LocCounter = -1 Then Exit Sub
        For Count = 0 To game.Data.LocCounter
            'NOTES: generate a list to sort
            Regime1 = game.Data.MapObj(game.Data.LocObj(Count).Map).HexObj(game.Data.LocObj(Count).X, game.Data.LocObj(Count).Y).Regime
            LocId = game.Data.LocObj(Count).Type

            ' Same eligibility rule as LocationProduction; the extra Regime1 <> -1 test keeps out
            ' unowned hexes.
            If Regime1 = game.Data.Turn And (game.Data.LocObj(Count).HQ > -1 Or game.Data.RuleVar(332) = 1) Then
                If Regime1 <> -1 Then MoveList.Add(Count, game.Data.LocTypeObj(LocId).ZOrder, 0, 0, 0, 0, 0, True, False)
            ElseIf Regime1 = game.Data.Turn And (game.Data.LocTypeObj(game.Data.LocObj(Count).Type).NoHQ Or game.Data.RuleVar(332) = 1) Then
                If Regime1 <> -1 Then MoveList.Add(Count, game.Data.LocTypeObj(LocId).ZOrder, 0, 0, 0, 0, 0, True, False)
            End If
        Next Count


        'order move list
        If MoveList.Counter = -1 Then Exit Sub
        MoveList.Sort()


        'store current number of units
        Dim tmpRegimeSlotIncrease(499) As Integer
        Dim tmpRegimeSlot(499) As Integer

        ' The snapshot is taken only when a round has started and a regime holds the turn; the
        ' restore at the end uses the same condition, so the two always pair.
        If game.Data.Round > 0 And game.Data.Turn > -1 Then
            For Count = 0 To 499
                tmpRegimeSlot(Count) = game.Data.RegimeObj(game.Data.Turn).RegimeSlot(Count)
            Next Count
        End If

        'next get the distance to unit for each location
        For Count = 0 To MoveList.Counter
            LocId = MoveList.Id(Count)

            X0 = game.Data.LocObj(LocId).X
            Y0 = game.Data.LocObj(LocId).Y
            Onmap = game.Data.LocObj(LocId).Map
            Id = game.Data.LocObj(LocId).HQ

            Regime1 = game.Data.MapObj(game.Data.LocObj(LocId).Map).HexObj(game.Data.LocObj(LocId).X, game.Data.LocObj(LocId).Y).Regime

            ' Data2 and Data3 are zeroed and Data1 stays 0, so every listed location is forecast
            ' at full rate with no interdiction.
            MoveList.Data2(Count) = 0
            AntiSupplyKills = 0
            MoveList.Data3(Count) = 0
        Next Count

        'next create new production
        For Count = 0 To MoveList.Counter
            LocId = MoveList.Id(Count)

            ' Unlike LocationProduction, ownership is read again for each location here and used
            ' for CanProduceItem and TempPPIncrease.
            Regime1 = game.Data.MapObj(game.Data.LocObj(LocId).Map).HexObj(game.Data.LocObj(LocId).X, game.Data.LocObj(LocId).Y).Regime 'current ownership of the location


            X0 = game.Data.LocObj(LocId).X
            Y0 = game.Data.LocObj(LocId).Y
            Onmap = game.Data.LocObj(LocId).Map
            Id = game.Data.LocObj(LocId).HQ

            q = game.Data.LocObj(LocId).Type

            'check top slots first
            For Count2 = 0 To 3

                ' Cleared for every slot, so empty slots forecast 0.
                game.Data.LocObj(LocId).TempProdPredict(Count2) = 0

                SlotCost = game.Data.LocObj(LocId).Production(Count2)


                If SlotCost > -1 Then

                    ' Always the full-rate estimate.
                    Amount = Int(game.HandyFunctionsObj.GetEstimatedProduction(Count2, LocId, True, False, False))

                    'transmit the amount before it is reduced, in order to figure out how much slots to lose
                    Amount2 = Int(game.HandyFunctionsObj.GetEstimatedProduction(Count2, LocId, True, False, True))


                    'block if cant be produced
                    If SlotCost > -1 Then
                        If game.HandyFunctionsObj.CanProduceItem(LocId, Regime1, SlotCost, -1, False, True).result = False Then 'can auto add 
                            Amount = 0
                            blnPercentageReady = True
                        End If
                    End If


                    If MoveList.Data1(Count) = 1 Then Amount = 0


                    x = Amount 'temp amount
                    ' The delivered count after the Multiplier, computed as in LocationProduction.
                    If x > 0 Then
                        x = x * game.Data.ItemTypeObj(SlotCost).Multiplier
                    End If



                    'If the amount is larger than 0 then we have to check the troops
                    If x > 0 Then
                        'update the tmpregimeslotincrease in order to compare the changes to the actual usable number
                        game.Data.LocObj(LocId).TempProdPredict(Count2) = x

                        If game.Data.ItemTypeObj(SlotCost).IsRegimeSlot > -1 Then
                            ' The forecast slot output is tallied in tmpRegimeSlotIncrease rather
                            ' than added to RegimeSlot, so the restored balances are not affected.
                            tmpRegimeSlotIncrease(game.Data.ItemTypeObj(SlotCost).IsRegimeSlot) += x
                        End If


                        If game.Data.ItemTypeObj(SlotCost).IsResPt = True Then
                            ' Research point output is added to the location owner's
                            ' TempPPIncrease.
                            game.Data.RegimeObj(Regime1).TempPPIncrease += x
                        End If


                    End If

                    'deduct regime slots
                    If Regime1 = game.Data.Turn And Amount2 > 0 Then
                        ' Costs are charged on the real RegimeSlot using the unreduced Amount2,
                        ' whether or not anything is forecast, so the balance after all locations
                        ' can be recorded before the restore.
                        Count3 = 0
                        Do
                            If game.Data.ItemTypeObj(SlotCost).RegimeSlotsCost(Count3) > -1 Then
                                game.Data.RegimeObj(game.Data.Turn).RegimeSlot(game.Data.ItemTypeObj(SlotCost).RegimeSlotsCost(Count3)) -= Amount2 * game.Data.ItemTypeObj(SlotCost).RegimeSlotsCostQty(Count3)
                            End If
                            Count3 += 1
                        Loop Until Count3 > 4
                    End If
                End If
            Next Count2
        Next Count

        'set back units
        If game.Data.Round > 0 And game.Data.Turn > -1 Then
            For Count = 0 To 499
                ' TempRegimeSlotPredict and LastTempRegimeSlotPredict receive the balances after
                ' all forecast costs, and TempRegimeSlotIncrease receives the forecast slot
                ' output; RegimeSlot is then reset from the snapshot. Example: a slot at 40
                ' charged 10 by each of two locations predicts 20 and is restored to 40.
                game.Data.RegimeObj(game.Data.Turn).TempRegimeSlotPredict(Count) = game.Data.RegimeObj(game.Data.Turn).RegimeSlot(Count)
                game.Data.RegimeObj(game.Data.Turn).TempRegimeSlotIncrease(Count) = tmpRegimeSlotIncrease(Count)

                game.Data.RegimeObj(game.Data.Turn).RegimeSlot(Count) = tmpRegimeSlot(Count)
                game.Data.RegimeObj(game.Data.Turn).LastTempRegimeSlotPredict(Count) = game.Data.RegimeObj(game.Data.Turn).TempRegimeSlotPredict(Count)
            Next Count
        End If
    End Sub

    ''' <summary>
    ''' Switches a unit to march mode by charging AP and readiness on each of its subformations,
    ''' then setting moveMode to 1.
    ''' </summary>
    Sub GoToMarchMode(ByVal unr As Integer)
        Dim i, j As Integer
        ' SFCount is the last index in SFList; a value of -1 skips the loop, and only the mode
        ' changes.
        For i = 0 To game.Data.UnitObj(unr).SFCount
            j = game.Data.UnitObj(unr).SFList(i)
            ' AP drops by 25 and is floored at 0, so a subformation with 10 AP ends at 0.
            game.Data.SFObj(j).Ap -= 25
            If game.Data.SFObj(j).Ap < 0 Then game.Data.SFObj(j).Ap = 0
            ' Readiness is cut to three quarters with CInt, which rounds halves to even: 50 gives
            ' 37.5 and then 38, while 30 gives 22.5 and then 22.
            game.Data.SFObj(j).Rdn = CInt(0.75 * game.Data.SFObj(j).Rdn)
        Next
        game.Data.UnitObj(unr).moveMode = 1
    End Sub

End Class
