' Carries out diplomacy and construction orders by changing the shared game.Data model in place
' and returning an OrderResult whose OK flag reports success. MakePeace and MakeAlliance set the
' relation between two regimes to 1 or 2, and a top-level call first extends that relation to the
' regimes whose UberRegime is either side. Build, RepairLocation, BuildInfra and BlowBridge charge
' a unit for its work in the same way: they lower the action points of its subformations and take
' a fraction of their engineer points. Build and RepairLocation then call
' LocationProductionPrognosis. SetInitialPeek seeds a regime's last-seen hex data, and
' MaxReadinessRule caps the readiness of sea and air subformations at damaged ports or airfields.
Partial Public Class ProcessingClass
#Region "Order core"
#Region "Unit diplomacy"
    ''' <summary>
    ''' Relation code 1 means peace, as the message shows. Example: if A has vassal A1 and B has
    ''' vassal B1, MakePeace(A, B) first makes peace for A1–B, A1–B1 and A–B1, and then for A–B.
    ''' Each recursive call passes Recurse = True, so propagation goes only one level deep.
    ''' </summary>
    Public Function MakePeace(ByVal regnr As Integer, ByVal onregnr As Integer, Optional ByVal HideMessage As Boolean = False, Optional ByVal Recurse As Boolean = False) As OrderResult

        Dim result As New OrderResult
        If Recurse = False Then
            Dim r As Integer
            Dim R2 As Integer
            'Link vassals
            For r = 0 To game.Data.RegimeCounter
                ' The inner vassal-to-vassal loop runs only for a vassal that is not yet at peace
                ' with onregnr.
                If game.Data.RegimeObj(r).UberRegime = regnr And game.Data.RegimeObj(r).RegimeRel(onregnr) <> 1 Then 'Vassal of player 1
                    ' Recurse = True makes the nested call skip these loops and only set the
                    ' single pair.
                    MakePeace(r, onregnr, HideMessage, True) 'Vassal->Lord
                    For R2 = 0 To game.Data.RegimeCounter
                        If game.Data.RegimeObj(R2).UberRegime = onregnr _
                        And game.Data.RegimeObj(r).RegimeRel(R2) <> 1 Then '2 nd regime is Vassal of player 2
                            MakePeace(r, R2, HideMessage, True) 'Vassal->Vassal 2
                        End If
                    Next
                End If
            Next
            'Make peace with the vassals of reg 2
            For R2 = 0 To game.Data.RegimeCounter
                If game.Data.RegimeObj(R2).UberRegime = onregnr _
                And game.Data.RegimeObj(regnr).RegimeRel(R2) <> 1 Then '2 nd regime is Vassal of player 2
                    MakePeace(regnr, R2, HideMessage, True) 'Lord->Vassal 2
                End If
            Next
        End If
        ' This check comes after the vassal propagation, so vassals are still linked when the two
        ' lords were already at peace; only the lord pair reports the error.
        If game.Data.RegimeObj(regnr).RegimeRel(onregnr) = 1 Then
            result.ErrorString = "Already at peace"
            result.OK = False
            Return result
        End If
        If HideMessage = False Then game.HandyFunctionsObj.AddMessageForAll(game.Data.RegimeObj(regnr).Name & " makes peace with " & game.Data.RegimeObj(onregnr).Name, -1, 1, "")
        ' The relation is written on both sides so the pair stays symmetric. Pending offers in
        ' both directions are cleared because the relation has now changed.
        game.Data.RegimeObj(regnr).RegimeRel(onregnr) = 1
        game.Data.RegimeObj(onregnr).RegimeRel(regnr) = 1
        game.Data.RegimeObj(regnr).RegimeOffer(onregnr) = 0
        game.Data.RegimeObj(onregnr).RegimeOffer(regnr) = 0
        result.OK = True
        Return result

    End Function
    ''' <summary>
    ''' Mirrors MakePeace with relation code 2 (alliance). Recursive calls jump straight to gta,
    ''' which skips vassal propagation, so it reaches only one level of vassals.
    ''' </summary>
    Public Function MakeAlliance(ByVal regnr As Integer, ByVal onregnr As Integer, Optional ByVal HideMessage As Boolean = False, Optional ByVal recurse As Boolean = False) As OrderResult
        Dim result As New OrderResult
        If recurse Then GoTo gta
        Dim r As Integer
        Dim R2 As Integer
        'Link vassals
        For r = 0 To game.Data.RegimeCounter
            If game.Data.RegimeObj(r).UberRegime = regnr And game.Data.RegimeObj(r).RegimeRel(onregnr) <> 2 Then 'Vassal of player 1
                MakeAlliance(r, onregnr, HideMessage, True) 'Vassal->Lord
                For R2 = 0 To game.Data.RegimeCounter
                    If game.Data.RegimeObj(R2).UberRegime = onregnr _
                    And game.Data.RegimeObj(r).RegimeRel(R2) <> 2 Then '2 nd regime is Vassal of player 2
                        MakeAlliance(r, R2, HideMessage, True) 'Vassal->Vassal 2
                    End If
                Next
            End If
        Next
        'Build alliance with the vassals of reg 2
        For R2 = 0 To game.Data.RegimeCounter
            If game.Data.RegimeObj(R2).UberRegime = onregnr _
            And game.Data.RegimeObj(regnr).RegimeRel(R2) <> 2 Then '2 nd regime is Vassal of player 2
                MakeAlliance(regnr, R2, HideMessage, True) 'Lord->Vassal 2
            End If
        Next
gta:
        ' As in MakePeace, the already-allied check runs after propagation, so vassal pairs can
        ' still change when the lords are already allied.
        If game.Data.RegimeObj(regnr).RegimeRel(onregnr) = 2 Then
            result.ErrorString = "Already Allied"
            result.OK = False
            Return result
        End If
        If HideMessage = False Then game.HandyFunctionsObj.AddMessageForAll(game.Data.RegimeObj(regnr).Name & " makes alliance with " & game.Data.RegimeObj(onregnr).Name, -1, 1, "")
        game.Data.RegimeObj(regnr).RegimeRel(onregnr) = 2
        game.Data.RegimeObj(onregnr).RegimeRel(regnr) = 2
        game.Data.RegimeObj(regnr).RegimeOffer(onregnr) = 0
        game.Data.RegimeObj(onregnr).RegimeOffer(regnr) = 0
        result.OK = True
        Return result
    End Function
#End Region
#Region "Location manip"
    ''' <summary>
    ''' Builds a location of type loctype on the hex and replaces any location already there. A unit
    ''' index of -1 means no unit builds it, and the regime is then the regime whose turn it is. The
    ''' unit's HQ, or the unit itself when it is an HQ, becomes the location's HQ and pays the
    ''' supply cost.
    ''' </summary>
    Public Function Build(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal loctype As Integer, Optional ByVal regnr As Integer = -1) As OrderResult
        Dim result As New OrderResult
        result.OK = True
        If unr > -1 Then
            ' An explicit regnr is used only when a unit is given; without a unit the current turn
            ' always wins, even if regnr was passed.
            If regnr = -1 Then regnr = game.Data.UnitObj(unr).Regime
        Else
            regnr = game.Data.Turn
        End If
        Dim cp As Integer = -1
        Dim loc2 As Integer
        If unr > -1 Then
            If game.Data.UnitObj(unr).IsHQ Then
                cp = unr
            Else
                cp = game.Data.UnitObj(unr).HQ
            End If
        End If
        Dim u As Integer
        Dim xpea As Integer
        xpea = game.Data.MapObj(map).HexObj(x, y).Location
        Dim ppl As Integer
        ppl = -1
        ' The people of the old location are kept in ppl, and they later override the people
        ' chosen below.
        If xpea > -1 Then
            ppl = game.Data.LocObj(xpea).People
            game.Data.RemoveLoc(xpea)
        End If
        xpea = 0
        ' The new location is the one AddLoc leaves at index LocCounter, and the hex is pointed at
        ' it.
        game.Data.AddLoc(x, y, map)
        loc2 = game.Data.LocCounter
        game.Data.MapObj(map).HexObj(x, y).Location = loc2
        'Overdraw landscape type.
        If game.Data.LocTypeObj(loctype).OverdrawLTNr > -1 Then
            game.Data.MapObj(map).HexObj(x, y).LandscapeType = game.Data.LocTypeObj(loctype).OverdrawLTNr
            game.Data.MapObj(map).HexObj(x, y).SpriteNr = game.Data.LocTypeObj(loctype).OverdrawSpriteNr
        End If
        game.Data.LocObj(loc2).Type = loctype
        game.Data.LocObj(loc2).StructuralPts = game.Data.LocTypeObj(loctype).StructuralPts
        ' When rule variable 819 is positive, new locations start with 0 structural points instead
        ' of the type's full value.
        If game.Data.RuleVar(819) > 0 Then game.Data.LocObj(loc2).StructuralPts = 0
        If unr > -1 Then 'Set loc people
            game.Data.LocObj(loc2).People = game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).People
        Else
            game.Data.LocObj(loc2).People = game.Data.RegimeObj(regnr).People
        End If
        ' This is set before the supply walk below, which moves cp up the HQ chain; so the
        ' location gets the first HQ, not the one that ends up paying.
        game.Data.LocObj(loc2).HQ = cp
        If game.Data.LocTypeObj(loctype).NoHQ = True Then game.Data.LocObj(loc2).HQ = -1 'reset CP
        If game.Data.RegimeObj(regnr).AI = True Then game.Data.LocObj(loc2).HQ = -1
        Dim loc As Integer
        Dim temppp As Integer
        Dim rm As Integer
        ' AI regimes skip the supply, slot and production point costs. temppp then stays 0, so
        ' their builders lose no action or engineer points below.
        If game.Data.RegimeObj(regnr).AI Then GoTo jumpsk
        If unr > -1 Then
            ' Assigning the division to an Integer rounds the result. Example: SupplyCost 100 with
            ' rule variable 77 at 4 gives rm = 25.
            rm = game.Data.LocTypeObj(loctype).SupplyCost / game.Data.RuleVar(77)
            ' The cost climbs the HQ chain until one HQ can pay it all. Example: if the HQ has 10
            ' supply and its parent has 30, the parent pays 25. If no HQ can pay, nothing is
            ' deducted.
            Do While cp > -1 And rm > 0
                If game.Data.UnitObj(cp).Supply >= rm Then
                    game.Data.UnitObj(cp).Supply -= rm
                    rm = 0
                Else
                    cp = game.Data.UnitObj(cp).HQ
                End If
            Loop
        End If
        ' There are up to five regime-slot costs per location type; a VarType of -1 marks an
        ' unused entry.
        For loc = 0 To 4
            If game.Data.LocTypeObj(loctype).VarType(loc) > -1 Then
                game.Data.RegimeObj(regnr).RegimeSlot(game.Data.LocTypeObj(loctype).VarType(loc)) -= game.Data.LocTypeObj(loctype).VarQty(loc)
            End If
        Next
        game.Data.RegimeObj(regnr).ResPts -= game.Data.LocTypeObj(loctype).PPCost
        temppp = game.Data.LocTypeObj(loctype).EPCost
jumpsk:
        Dim totep As Integer
        game.Data.LocObj(game.Data.LocCounter).Name = game.Data.LocTypeObj(loctype).Name
        'Set people to slot x
        If game.Data.LocTypeObj(loctype).SetPeopleToSlotX > -1 Then
            Dim tppl As Integer
            ' The people index comes from the area code, at the slot named by the type, of the
            ' same hex on map 0. It is used only if it is a valid people index.
            tppl = game.Data.MapObj(0).HexObj(x, y).AreaCode(game.Data.LocTypeObj(loctype).SetPeopleToSlotX)
            If tppl > -1 And tppl <= game.Data.PeopleCounter Then
                game.Data.LocObj(game.Data.LocCounter).People = tppl
            End If
        End If
        If ppl > -1 Then game.Data.LocObj(game.Data.LocCounter).People = ppl
        ' Each builder subformation with engineer points loses action points equal to the type's
        ' EPCost. Engineer points are then taken in proportion. Example: EPCost 30 with total EP
        ' 60 gives ct = 0.5, so each subformation loses half its EP; ct is capped at 1.
        If unr > -1 Then
            Dim ct As Single
            For u = 0 To game.Data.UnitObj(unr).SFCount
                xpea = game.Data.UnitObj(unr).SFList(u)
                If game.Data.SFObj(xpea).EP > 0 Then
                    game.Data.SFObj(xpea).Ap -= temppp
                    If 0 > game.Data.SFObj(xpea).Ap Then game.Data.SFObj(xpea).Ap = 0
                    totep += game.Data.SFObj(xpea).EP
                End If
            Next
            If totep = 0 Then ct = 0 Else ct = temppp / totep
            If ct > 1 Then ct = 1
            For u = 0 To game.Data.UnitObj(unr).SFCount
                xpea = game.Data.UnitObj(unr).SFList(u)
                game.Data.SFObj(xpea).EP -= game.Data.SFObj(xpea).EP * ct
            Next
        End If
        ' Every unit in the hex has its subformations raised to at least the minimum entrenchment
        ' that now applies. The initial entrenchment is raised too, so the raise holds as the
        ' starting value.
        For u = 0 To game.Data.MapObj(map).HexObj(x, y).UnitCounter
            xpea = game.Data.MapObj(map).HexObj(x, y).UnitList(u)
            For loc = 0 To game.Data.UnitObj(xpea).SFCount
                temppp = game.Data.UnitObj(xpea).SFList(loc)
                If game.Data.SFObj(temppp).CurrentEntrench < game.HandyFunctionsObj.GetMinimumEntrench(x, y, map, game.Data.SFTypeObj(game.Data.SFObj(temppp).Type).UnitGroup) Then
                    game.Data.SFObj(temppp).CurrentEntrench = game.HandyFunctionsObj.GetMinimumEntrench(x, y, map, game.Data.SFTypeObj(game.Data.SFObj(temppp).Type).UnitGroup)
                    game.Data.SFObj(temppp).initialEntrench = game.Data.SFObj(temppp).CurrentEntrench
                End If
            Next
        Next
        ' Auto-producing types get slot 0 set to their product at 100%, and slots 1–3 are cleared
        ' before UpgradeProduction runs.
        If game.Data.LocTypeObj(game.Data.LocObj(game.Data.LocCounter).Type).AutoProd > -1 Then
            game.Data.LocObj(game.Data.LocCounter).Production(0) = game.Data.LocTypeObj(game.Data.LocObj(game.Data.LocCounter).Type).AutoProd
            game.Data.LocObj(game.Data.LocCounter).ProdPercent(0) = 100
            game.Data.LocObj(game.Data.LocCounter).Production(1) = -1
            game.Data.LocObj(game.Data.LocCounter).Production(2) = -1
            game.Data.LocObj(game.Data.LocCounter).Production(3) = -1
            game.Data.LocObj(game.Data.LocCounter).ProdPercent(1) = 0
            game.Data.LocObj(game.Data.LocCounter).ProdPercent(2) = 0
            game.Data.LocObj(game.Data.LocCounter).ProdPercent(3) = 0
            game.HandyFunctionsObj.UpgradeProduction(game.Data.LocCounter)
        End If
        LocationProductionPrognosis()
        Return result
    End Function
    ''' <summary>
    ''' Repairs the location on the hex with the unit's engineer points. Example: type SP 100,
    ''' current 40 → 60% damaged; EPCost 50 → rm 30; unit EP 20 → cpts 20, fraction 0.667; repaired
    ''' = 60 × 0.667 = 40 points.
    ''' </summary>
    Public Function RepairLocation(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As OrderResult
        Dim result As New OrderResult
        result.OK = True
        Dim loc As Integer
        loc = game.Data.MapObj(map).HexObj(x, y).Location
        Dim y0 As Integer = game.Data.LocObj(loc).Type
        Dim percentrepair As Single
        percentrepair = 1 - game.Data.LocObj(loc).StructuralPts / game.Data.LocTypeObj(y0).StructuralPts
        Dim rm As Integer = (game.Data.LocTypeObj(y0).EPCost * percentrepair)
        ' rm is kept at least 1, so the cpts / rm division below never divides by zero, even for a
        ' nearly intact location.
        If rm = 0 Then rm = 1
        Dim cpts As Integer = game.HandyFunctionsObj.GetUnitEP(unr)
        If cpts > rm Then cpts = rm
        percentrepair = cpts / rm
        Dim repairedPts As Integer
        repairedPts = (game.Data.LocTypeObj(y0).StructuralPts - game.Data.LocObj(loc).StructuralPts) * percentrepair
        game.EditObj.FeedBackString &= "We repaired " & Str(repairedPts) & " structural points of dammage."
        game.Data.LocObj(loc).StructuralPts += repairedPts
        ' The total is clamped so rounding can never push it past the type's maximum.
        If game.Data.LocObj(loc).StructuralPts > game.Data.LocTypeObj(y0).StructuralPts Then game.Data.LocObj(loc).StructuralPts = game.Data.LocTypeObj(y0).StructuralPts
        Dim v As Integer = cpts
        Dim loc2 As Integer
        Dim temppp As Integer
        ' loc is reused here as a loop index; the location index is no longer needed. Each
        ' subformation loses cpts action points.
        For loc = 0 To game.Data.UnitObj(unr).SFCount
            temppp = game.Data.UnitObj(unr).SFList(loc)
            game.Data.SFObj(temppp).Ap -= v
            If 0 > game.Data.SFObj(temppp).Ap Then game.Data.SFObj(temppp).Ap = 0
            loc2 += game.Data.SFObj(temppp).EP
        Next
        ' Engineer points are drained in proportion: cpts 20 against a summed EP of 40 takes half
        ' of each subformation's EP, capped at all of it.
        If loc2 = 0 Then percentrepair = 0 Else percentrepair = cpts / loc2
        If percentrepair > 1 Then percentrepair = 1
        For loc = 0 To game.Data.UnitObj(unr).SFCount
            temppp = game.Data.UnitObj(unr).SFList(loc)
            game.Data.SFObj(temppp).EP -= game.Data.SFObj(temppp).EP * percentrepair
        Next
        LocationProductionPrognosis()
        Return result
    End Function
#End Region
    ''' <summary>
    ''' Records, for regime regnr, every hex's current landscape, sprite and owner as its last-seen
    ''' state. Loops run inclusively to MapWidth and MapHeight. The owner is stored as -1 when
    ''' Product is 7 and the shroud is on, so the owner starts unknown.
    ''' </summary>
    Public Function SetInitialPeek(ByVal regnr As Integer)
        'Set peek
        Dim rmap As Integer
        Dim rx As Integer
        Dim ry As Integer
        For rmap = 0 To game.Data.MapCounter
            For rx = 0 To game.Data.MapObj(rmap).MapWidth
                For ry = 0 To game.Data.MapObj(rmap).MapHeight
                    game.Data.MapObj(rmap).HexObj(rx, ry).set_LastLT(regnr, game.Data.MapObj(rmap).HexObj(rx, ry).LandscapeType)
                    If game.Data.Product <> 7 Or Not game.Data.ShrowdOn Then
                        game.Data.MapObj(rmap).HexObj(rx, ry).set_LastReg(regnr, game.Data.MapObj(rmap).HexObj(rx, ry).Regime)
                    Else
                        game.Data.MapObj(rmap).HexObj(rx, ry).set_LastReg(regnr, -1)
                    End If
                    game.Data.MapObj(rmap).HexObj(rx, ry).set_LastSpr(regnr, game.Data.MapObj(rmap).HexObj(rx, ry).SpriteNr)
                Next
            Next
        Next
    End Function
    ''' <summary>
    ''' Builds or upgrades a road across the hex side facing, or a bridge where a river crosses it.
    ''' facing is 0-based: the neighbour lookup takes facing + 1, and HexFacing − 1 gives the
    ''' matching side index on the neighbour hex.
    ''' </summary>
    Public Function BuildInfra(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal facing As Integer) As OrderResult
        Dim result As New OrderResult
        result.OK = True
        Dim rx As Integer 'cost in hex
        Dim pz As Boolean
        Dim pzbridge As Boolean
        Dim sfi As Integer
        Dim rt As Boolean
        Dim rv As Integer
        Dim lnr As Integer
        Dim tco As Integer
        Dim totalEP As Integer
        Dim yf As Single
        Dim rz As Coordinate
        rz = game.HandyFunctionsObj.HexNeighbourSameMap(x, y, map, facing + 1)
        lnr = game.Data.MapObj(map).HexObj(rz.x, rz.y).LandscapeType
        If game.Data.MapObj(map).HexObj(x, y).RiverType(facing) > -1 Then
            ' Bridge cost in engineer points is the neighbour's landscape road-cost modifier ×
            ' bridge EPCost × the river's bridge modifier, truncated by the Integer assignment.
            rx = game.Data.LandscapeTypeObj(lnr).RoadCostModifier * game.Data.BridgeObj(0).EPCost * (game.Data.RiverTypeObj(game.Data.MapObj(map).HexObj(x, y).RiverType(facing)).BridgeCostModifier)
            pz = True
        End If
        ' With no road, a road of type rule variable 32 is laid. An existing road of type rule
        ' variable 821 is upgraded to type 820 when 820 is set. Any other road leaves rt False, so
        ' only a bridge can be built. A bridge cost already set in rx takes precedence over the
        ' road cost.
        If game.Data.MapObj(map).HexObj(x, y).RoadType(facing) = -1 Then
            If rx = 0 Then
                rx = game.Data.LandscapeTypeObj(lnr).RoadCostModifier * game.Data.RoadTypeObj(game.Data.RuleVar(32)).EPCost
            End If
            rt = True
        ElseIf game.Data.RuleVar(821) = game.Data.MapObj(map).HexObj(x, y).RoadType(facing) And game.Data.RuleVar(820) > -1 Then
            If rx = 0 Then rx = game.Data.LandscapeTypeObj(lnr).RoadCostModifier * game.Data.RoadTypeObj(CInt(game.Data.RuleVar(820))).EPCost
            rt = True
        End If
        rz = game.HandyFunctionsObj.HexNeighbourSameMap(x, y, map, facing + 1)
        Dim uap As Integer 'action point cost
        ' uap is the move cost into the neighbour before the road or bridge exists; rv, taken
        ' below with a different mode argument, is taken after they exist.
        uap = game.HandyFunctionsObj.MoveApCostPreview(unr, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, x, y, map, rz.x, rz.y, rz.map, False, False, False, False, False, False, False, False, -1, 0, 1, False, 0, -1, False).x
        If pz Then
            Dim ac As Integer
            ac = game.HandyFunctionsObj.HexFacing(rz.x, rz.y, rz.map, x, y, map) - 1
            game.Data.MapObj(map).HexObj(x, y).Bridge(facing) = True
            game.Data.MapObj(map).HexObj(rz.x, rz.y).Bridge(ac) = True
            ' Bridge cost is charged to the current turn's regime slot: rule variable 825 scaled
            ' by the river's bridge modifier.
            If game.Data.RuleVar(822) > -1 Then
                'deduct bridge cost
                game.Data.RegimeObj(game.Data.Turn).RegimeSlot(CInt(game.Data.RuleVar(822))) -= game.Data.RuleVar(825) * game.Data.RiverTypeObj(game.Data.MapObj(map).HexObj(x, y).RiverType(facing)).BridgeCostModifier
            End If
        End If
        If rt Then
            'if road is upgraded then pay upgrade cost, otherwise free.
            Dim ac As Integer
            ac = game.HandyFunctionsObj.HexFacing(rz.x, rz.y, rz.map, x, y, map) - 1
            If game.Data.MapObj(map).HexObj(x, y).RoadType(facing) = -1 Then
                If game.Data.MapObj(map).HexObj(x, y).RoadType(facing) = -1 Then
                    game.Data.MapObj(map).HexObj(x, y).RoadType(facing) = game.Data.RuleVar(32)
                    game.Data.MapObj(map).HexObj(rz.x, rz.y).RoadType(ac) = game.Data.RuleVar(32)
                End If
                If game.Data.RuleVar(822) > -1 Then
                    'deduct road cost
                    game.Data.RegimeObj(game.Data.Turn).RegimeSlot(CInt(game.Data.RuleVar(822))) -= game.Data.RuleVar(823)
                End If
            Else
                'upgrade
                game.Data.MapObj(map).HexObj(x, y).RoadType(facing) = game.Data.RuleVar(820)
                game.Data.MapObj(map).HexObj(rz.x, rz.y).RoadType(ac) = game.Data.RuleVar(820)
                'deduct upgrade cost
                If game.Data.RuleVar(822) > -1 And pz = False Then
                    game.Data.RegimeObj(game.Data.Turn).RegimeSlot(CInt(game.Data.RuleVar(822))) -= game.Data.RuleVar(824)
                End If
            End If
        End If
        rv = game.HandyFunctionsObj.MoveApCostPreview(unr, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, x, y, map, rz.x, rz.y, rz.map, False, False, False, False, False, False, False, False, -1, 0, 2, False, 0, -1, False).x
        Dim sf As Integer
        For sfi = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(sfi)
            ' Subformation types with engineer points pay the pre-construction move cost uap; all
            ' others pay the post-construction cost rv.
            If game.Data.SFTypeObj(game.Data.SFObj(sf).Type).EP > 0 Then
                game.Data.SFObj(sf).Ap -= uap
            Else
                game.Data.SFObj(sf).Ap -= rv
            End If
            If 0 > game.Data.SFObj(sf).Ap Then game.Data.SFObj(sf).Ap = 0
            totalEP += game.Data.SFObj(sf).EP
        Next
        ' Engineer points are drained in proportion to rx over the unit's total EP, capped at
        ' 100%.
        If totalEP = 0 Then yf = 0 Else yf = CSng(rx / totalEP)
        If yf > 1 Then yf = 1
        For sfi = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(sfi)
            game.Data.SFObj(sf).EP -= game.Data.SFObj(sf).EP * yf
        Next
        ' In this mode the unit stays put and one history entry is logged at its position.
        ' Otherwise the unit is moved from (x, y) into the neighbour hex, with history at both
        ' hexes and recon/ZOC updated for the move.
        If game.Data.RuleVar(483) > 0 And game.Data.Product >= 6 Then
            game.Data.StepNr += 1
            Dim stc As String
            stc = game.Data.UnitObj(unr).Name & " Constructs road..."
            If pz Then stc = game.Data.UnitObj(unr).Name & " Constructs bridge..."
            game.HandyFunctionsObj.HistoryAddHex(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, map, game.Data.Turn, 2, 0, unr, Nothing, -1, stc, -1, -1, False, "", "")
        Else
            game.Data.MapObj(map).HexObj(x, y).RemoveUnitFromList(unr)
            game.Data.StepNr += 1
            Dim stc As String
            stc = game.Data.UnitObj(unr).Name & " Constructs road..."
            If pz Then stc = game.Data.UnitObj(unr).Name & " Constructs bridge..."
            game.HandyFunctionsObj.HistoryAddHex(x, y, map, game.Data.Turn, 2, 0, unr, Nothing, -1, stc, -1, -1, False, "", "")
            game.Data.MapObj(map).HexObj(rz.x, rz.y).AddUnitToList(unr)
            game.Data.UnitObj(unr).X = rz.x
            game.Data.UnitObj(unr).Y = rz.y
            stc = ""
            game.HandyFunctionsObj.HistoryAddHex(rz.x, rz.y, rz.map, game.Data.Turn, 2, 0, unr, Nothing, -1, stc, -1, -1, False, "", "")
            game.HandyFunctionsObj.SetHexReconAndZOCUnitMoves(x, y, map, rz.x, rz.y, rz.map, game.Data.UnitObj(unr).Regime, unr, True, True, True, 0)
        End If
        ' Earlier feedback is discarded; only bridge construction writes a message. A uap of 999
        ' or more is reported as "all" action points.
        game.EditObj.FeedBackString = ""
        If pz Then
            Dim apstring As String = uap.ToString
            If uap >= 999 Then apstring = "all"
            If game.Data.Product >= 6 Then
                game.EditObj.FeedBackString = "Bridge constructed! Cost was " & Trim(Str(rx)) & " engineer points."
            Else
                game.EditObj.FeedBackString = "Bridge constructed! Cost was " & apstring & " action points and " & Trim(Str(rx)) & " engineer points."
            End If
        End If
        ' A conquest card on the hex is played at once for AI regimes. For humans it is queued in
        ' DoCardSlot, with AreaX/Y/Map telling it where.
        If game.Data.MapObj(map).HexObj(x, y).CardUponConquest > -1 Then
            game.EditObj.AreaX = x
            game.EditObj.AreaY = y
            game.EditObj.AreaMap = map
            If game.Data.RegimeObj(game.Data.Turn).AI = True Then
                PlayCard(game.Data.MapObj(map).HexObj(x, y).CardUponConquest)
            Else
                game.EditObj.DoCardSlot = game.Data.MapObj(map).HexObj(x, y).CardUponConquest
            End If
        End If
        If game.Data.RuleVar(843) > 0 Then game.EventRelatedObj.DoCheckSpecificEvent(game.Data.RuleVar(843), 0, 0, 0, 0, 0, 0, 0, 0, False)
        Return result

    End Function
    ''' <summary>
    ''' Attempts to destroy the bridge across side facing. The roll is an attack score against a
    ''' defence score, each scaled by Rnd. Either way every subformation of the unit loses 50 action
    ''' points and all engineer points; OK reports whether the bridge fell.
    ''' </summary>
    Public Function BlowBridge(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal facing As Integer) As OrderResult
        Dim result As New OrderResult
        Dim u As Integer
        Dim ac As Integer
        Dim frc As Integer
        Dim rx As Coordinate
        rx = game.HandyFunctionsObj.HexNeighbourSameMap(x, y, map, facing + 1)
        ac = game.HandyFunctionsObj.HexFacing(rx.x, rx.y, rx.map, x, y, map) - 1
        frc = Int(game.HandyFunctionsObj.GetBlowBridgePts(unr))
        Dim dfs As Integer = Int(game.Data.RuleVar(7) * (game.Data.RiverTypeObj(game.Data.MapObj(map).HexObj(x, y).RiverType(facing)).BridgeCostModifier))
        game.EditObj.FeedBackString = ""
        Dim rt As Integer = 0
        Dim unss As Integer
        Dim a1 As Integer
        Dim a2 As Integer
        ' When an enemy owns the opposite hex, the defence grows by the ratio of power there to
        ' power on this side. Example: a1 200, a2 100 → rt 50, so a defence of 40 becomes 60. With
        ' no power on this side, rt is 1000, which multiplies the defence by 11.
        If game.Data.Product >= 6 And game.Data.MapObj(0).HexObj(rx.x, rx.y).Regime <> game.Data.Turn _
        And game.Data.MapObj(0).HexObj(rx.x, rx.y).Regime > -1 Then
            For unss = 0 To game.Data.MapObj(0).HexObj(x, y).UnitCounter
                a1 += game.HandyFunctionsObj.GetPowerPtsAbsolute(game.Data.MapObj(0).HexObj(x, y).UnitList(unss), False, True)
            Next
            For unss = 0 To game.Data.MapObj(0).HexObj(rx.x, rx.y).UnitCounter
                a2 += game.HandyFunctionsObj.GetPowerPtsAbsolute(game.Data.MapObj(0).HexObj(rx.x, rx.y).UnitList(unss), False, True)
            Next
            rt = 0
            If a1 > 0 Then rt = (100 * a2) / a1 Else rt = 1000
            If rt > 1000 Then rt = 1000
            a2 = a2
            If rt > 0 Then
                dfs += CInt(dfs * rt / 100)
                game.EditObj.FeedBackString = "Due to enemy troops on opposite side of the bridge def score increased with +" & rt.ToString & "%. "
            End If
        End If

        Dim frm As Integer = frc
        Dim dfr As Integer = dfs
        ' Both scores are uniform fractions of their maximums. Ties go to the blower, including
        ' when both round to 0.
        frc = Int(frc * Rnd())
        dfs = Int(dfs * Rnd())
        game.EditObj.FeedBackString &= "Blow attempt score = " & Str(frc) & " (max " & Trim(Str(frm)) & "), Bridge def score = " & Str(dfs) & " (max " & Trim(Str(dfr)) & ")"
        If frc >= dfs Then
            ' The bridge flag is cleared on both hexes so the two sides stay consistent.
            game.Data.MapObj(map).HexObj(x, y).Bridge(facing) = False
            game.Data.MapObj(map).HexObj(rx.x, rx.y).Bridge(ac) = False
            For ac = 0 To game.Data.UnitObj(unr).SFCount
                u = game.Data.UnitObj(unr).SFList(ac)
                game.Data.SFObj(u).Ap -= 50
                game.Data.SFObj(u).EP = 0
                If 0 > game.Data.SFObj(u).Ap Then game.Data.SFObj(u).Ap = 0
            Next
            game.EditObj.FeedBackString &= ". Bridge destroyed."
            result.OK = True
            game.Data.StepNr += 1
            game.HandyFunctionsObj.HistoryAddHex(x, y, map, game.Data.UnitObj(unr).Regime, -1, -1, -1, Nothing, -1, "Bridge is blown.", -1, -1, False, "", "")
        Else
            For ac = 0 To game.Data.UnitObj(unr).SFCount
                u = game.Data.UnitObj(unr).SFList(ac)
                game.Data.SFObj(u).Ap -= 50
                game.Data.SFObj(u).EP = 0
                If 0 > game.Data.SFObj(u).Ap Then game.Data.SFObj(u).Ap = 0
            Next
            game.EditObj.FeedBackString &= ". Bridge survives."
            result.OK = False
            game.Data.StepNr += 1
            game.HandyFunctionsObj.HistoryAddHex(x, y, map, game.Data.UnitObj(unr).Regime, -1, -1, -1, Nothing, -1, "Failed attempt to blow bridge.", -1, -1, False, "", "")
        End If
        Return result
    End Function
    ''' <summary>
    ''' Caps the readiness of a unit's sea subformations in a port, and of its air subformations in
    ''' an airfield, at the location's structural percentage. Units off the map (X or Y of -1) are
    ''' ignored.
    ''' </summary>
    Public Sub MaxReadinessRule(ByVal unr As Integer)
        Dim fx As Integer
        Dim fy As Integer
        Dim map As Integer
        fx = game.Data.UnitObj(unr).X
        fy = game.Data.UnitObj(unr).Y
        map = game.Data.UnitObj(unr).Map
        If fx = -1 Or fy = -1 Then Exit Sub
        Dim x As Integer
        Dim loc As Integer
        loc = game.Data.MapObj(map).HexObj(fx, fy).Location
        If loc > -1 Then
            Dim y As Integer
            y = game.Data.LocObj(loc).Type
            Dim sfe As Integer
            Dim trn As Integer
            Dim str As Integer = game.Data.LocObj(loc).StructuralPts
            Dim tss As Integer = game.Data.LocTypeObj(y).StructuralPts
            ' From Product 6 on, invincible location types count as undamaged. A type with 0
            ' structural points gives 100, so no cap.
            If game.Data.Product >= 6 AndAlso game.Data.LocTypeObj(y).Invincible Then str = tss
            Dim mrd As Integer
            If tss > 0 Then
                ' Example: 30 of 120 points gives 25. If rule variable 60 is 40, the floor raises
                ' the cap to 40, and a sea subformation at Rdn 70 drops to 40.
                mrd = Int(100 * (str / tss))
            Else
                mrd = 100
            End If
            If mrd < game.Data.RuleVar(60) Then mrd = game.Data.RuleVar(60)
            If mrd < 100 Then
                For x = 0 To game.Data.UnitObj(unr).SFCount
                    sfe = game.Data.UnitObj(unr).SFList(x)
                    trn = game.Data.SFObj(sfe).Type
                    If game.Data.LocTypeObj(y).IsPort = True Then
                        If game.Data.SFTypeObj(trn).Theater = TheaterTypeEnum.Sea Then
                            If game.Data.SFObj(sfe).Rdn > mrd Then game.Data.SFObj(sfe).Rdn = mrd
                        End If
                    End If
                    ' An airfield can come from either the location type or the individual
                    ' location's own flag.
                    If game.Data.LocTypeObj(y).IsAirfield Or game.Data.LocObj(loc).isAirfield Then
                        If game.Data.SFTypeObj(trn).Theater = TheaterTypeEnum.Air Then
                            If game.Data.SFObj(sfe).Rdn > mrd Then game.Data.SFObj(sfe).Rdn = mrd
                        End If
                    End If
                Next
            End If
            If mrd < game.Data.RuleVar(60) Then mrd = game.Data.RuleVar(60)
        End If
    End Sub
#End Region
End Class
