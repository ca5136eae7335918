''' <summary>
''' Troops (adding, removing, copying, upgrading), production checks, conquest and damage,
''' interception, map clicks, history records and messages.
''' </summary>
Partial Public Class HandyFunctionsclass
    ''' <summary>Times each unit fired intercept fire this turn (cleared by ResetInterceptFireCache).</summary>
    Private interceptCount As New Dictionary(Of Integer, Integer)

    '--------------------------------------------------------------------- troops

    ''' <summary>
    ''' Adds qty troops of SF type sftype and people to unit unr. An SF of the same type, people
    ''' and move type takes them in, its values becoming Qty-weighted averages; else a new SF is
    ''' made. supplyConsume above -1 (the sending unit's SupplyConsume) is weighed into the unit's
    ''' SupplyConsume by troop count; ep is added to the SF's EP.
    ''' </summary>
    Public Sub AddTroops3(ByVal unr As Integer, ByVal sftype As Integer, ByVal people As Integer, ByVal qty As Integer, ByVal xp As Integer, ByVal rdn As Integer, ByVal ap As Integer, ByVal mor As Integer, ByVal supplyConsume As Integer, ByVal entrench As Integer, ByVal offMod As Integer, ByVal defMod As Integer, ByVal movetype As Integer, ByVal ep As Integer, ByVal vigor As Integer)
        If qty <= 0 Or sftype < 0 Then Exit Sub
        Dim had As Integer = CInt(SumSF(unr, Function(s) 1))
        If supplyConsume > -1 Then game.Data.UnitObj(unr).SupplyConsume = CInt((game.Data.UnitObj(unr).SupplyConsume * had + supplyConsume * qty) / (had + qty))
        Dim sf As Integer = FindSF(unr, sftype, people, movetype)
        If sf = -1 Then
            sf = game.Data.AddSF(unr)
            With game.Data.SFObj(sf)
                .Type = sftype : .People = people : .MoveType = movetype : .Qty = qty
                .Xp = xp : .Rdn = rdn : .Ap = ap : .Mor = mor : .CurrentEntrench = entrench
                .OffMod = offMod : .DefMod = defMod : .Vigor = vigor
            End With
        Else
            With game.Data.SFObj(sf)
                Dim t As Integer = .Qty + qty
                .Xp = CInt((.Xp * .Qty + xp * qty) / t)
                .Rdn = CInt((.Rdn * .Qty + rdn * qty) / t)
                .Ap = CInt((.Ap * .Qty + ap * qty) / t)
                .Mor = CInt((.Mor * .Qty + mor * qty) / t)
                .CurrentEntrench = CInt((.CurrentEntrench * .Qty + entrench * qty) / t)
                .Vigor = CInt((.Vigor * .Qty + vigor * qty) / t)
                .Qty = t
            End With
        End If
        game.Data.SFObj(sf).EP += ep
    End Sub

    ''' <summary>The unit's SF of this type and people (and move type when above -1), -1 when none.</summary>
    Private Function FindSF(ByVal unr As Integer, ByVal sftype As Integer, ByVal people As Integer, ByVal movetype As Integer) As Integer
        For i As Integer = 0 To game.Data.UnitObj(unr).SFCount
            Dim sf As Integer = game.Data.UnitObj(unr).SFList(i)
            If game.Data.SFObj(sf).Type = sftype And game.Data.SFObj(sf).People = people And (movetype = -1 Or game.Data.SFObj(sf).MoveType = movetype) Then Return sf
        Next
        Return -1
    End Function

    ''' <summary>The SF number RemoveTroops last removed and its type, for CanUpgradeCost (-1 = none).</summary>
    Private removedSF As Integer = -1, removedType As Integer

    ''' <summary>Takes qty troops of this type and people (and move type above -1) out of unit unr; SFs left empty are removed.</summary>
    Public Sub RemoveTroops(ByVal unr As Integer, ByVal sftype As Integer, ByVal people As Integer, ByVal qty As Integer, ByVal movetype As Integer)
        removedSF = -1
        Do While qty > 0
            Dim sf As Integer = FindSF(unr, sftype, people, movetype)
            If sf = -1 Then Exit Do
            Dim take As Integer = Math.Min(qty, game.Data.SFObj(sf).Qty)
            game.Data.SFObj(sf).Qty -= take
            qty -= take
            If game.Data.SFObj(sf).Qty < 1 Then removedSF = sf : removedType = sftype : game.Data.RemoveSF(sf)
        Loop
    End Sub

    ''' <summary>The unit can take these troops: it has a matching SF, or room for another (16 at most).</summary>
    Public Function CanAddTroops(ByVal unr As Integer, ByVal sftype As Integer, ByVal people As Integer, ByVal movetype As Integer) As Boolean
        Return FindSF(unr, sftype, people, movetype) > -1 Or game.Data.UnitObj(unr).SFCount < 15
    End Function

    ''' <summary>Gives unit toUnr the settings of fromUnr and, with withTroops, a copy of its troops.</summary>
    Public Sub CopyUnit(ByVal toUnr As Integer, ByVal fromUnr As Integer, ByVal withTroops As Boolean)
        If fromUnr < 0 Then Exit Sub
        Dim f As UnitClass = game.Data.UnitObj(fromUnr), t As UnitClass = game.Data.UnitObj(toUnr)
        t.IsHQ = f.IsHQ
        t.SupplyConsume = f.SupplyConsume
        t.SOSupReqPercent = f.SOSupReqPercent
        t.SOReplacementPercent = f.SOReplacementPercent
        t.SODefendPercent = f.SODefendPercent
        If withTroops Then
            For i As Integer = 0 To f.SFCount
                With game.Data.SFObj(f.SFList(i))
                    AddTroops3(toUnr, .Type, .People, .Qty, .Xp, .Rdn, .Ap, .Mor, -1, .CurrentEntrench, .OffMod, .DefMod, .MoveType, 0, .Vigor)
                End With
            Next
        End If
    End Sub

    ''' <summary>Seeds VB's random numbers from unit unr, ident and the round, so fog-of-war guesses stay the same while viewed.</summary>
    Public Sub RandomizeForUnit(ByVal unr As Integer, ByVal ident As Integer)
        Rnd(-1)
        Randomize(unr * 1009 + ident * 31 + game.Data.Round * 100003)
    End Sub

    ''' <summary>Seeds VB's random numbers from a hex, so per-hex random choices stay the same.</summary>
    Public Sub RandomizeHex(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer)
        Rnd(-1)
        Randomize(x * 7919 + y * 104729 + map * 31)
    End Sub

    ''' <summary>
    ''' The unit's SFs as cards: Id = SF, Weight = Qty, Data1 = card group (SFs of one type share
    ''' a group unless split), Data2 = 1 on the first SF of each group.
    ''' </summary>
    Public Function Get8Subformations(ByVal unr As Integer, ByVal f1 As Integer, ByVal split As Boolean) As SimpleList
        Dim sl As New SimpleList
        Dim u As UnitClass = game.Data.UnitObj(unr)
        Dim used(u.SFCount) As Boolean
        Dim group As Integer = -1
        For i As Integer = 0 To u.SFCount
            If Not used(i) Then
                group += 1
                For j As Integer = i To u.SFCount
                    If Not used(j) AndAlso (j = i OrElse (Not split AndAlso game.Data.SFObj(u.SFList(j)).Type = game.Data.SFObj(u.SFList(i)).Type)) Then
                        used(j) = True
                        sl.Add(u.SFList(j), game.Data.SFObj(u.SFList(j)).Qty, group, If(j = i, 1, 0), 0, 0, 0, False)
                    End If
                Next
            End If
        Next
        Return sl
    End Function

    Public Function CheckIsBattlegroup(ByVal unr As Integer) As Boolean
        Dim his As Integer = game.Data.UnitObj(unr).Historical
        Return his > -1 AndAlso game.Data.HistoricalUnitObj(his).BattleGroup = 1
    End Function

    ''' <summary>The historical model a regime makes battlegroups from: a model (ModelMaster -1, not built from another) marked as battlegroup, of the regime or of none; -1 when none.</summary>
    Public Function GetBattlegroupTemplate(ByVal regnr As Integer) As Integer
        For i As Integer = 0 To game.Data.HistoricalUnitCounter
            With game.Data.HistoricalUnitObj(i)
                If .ModelMaster = -1 And .BattleGroup = 1 And (.TempRegime = regnr Or .TempRegime = -1) Then Return i
            End With
        Next
        Return -1
    End Function

    ''' <summary>Auto reinforcement (RuleVar(337)) may serve the unit: it is placed, under an HQ (or is one) and asks for replacements.</summary>
    Public Function LIS_AutoReinforceRulesValid(ByVal unr As Integer) As Boolean
        Dim u As UnitClass = game.Data.UnitObj(unr)
        Return game.Data.RuleVar(337) > 0 And u.X > -1 And (u.HQ > -1 Or u.IsHQ) And u.SOReplacementPercent > 0
    End Function

    ''' <summary>The SF's type has an upgrade and the unit's HQ (which ProcessingClass.DoUpgrade charges; none pays nothing) has the supply for all its troops (or free).</summary>
    Public Function CanUpgrade(ByVal sf As Integer, ByVal unr As Integer, ByVal free As Boolean) As Boolean
        If sf < 0 Then Return False
        If SFT(sf).UpgradeToo < 0 Then Return False
        Dim hq As Integer = game.Data.UnitObj(unr).HQ
        Return free OrElse hq = -1 OrElse game.Data.UnitObj(hq).Supply >= CanUpgradeCost(sf, unr, game.Data.SFObj(sf).Qty)
    End Function

    ''' <summary>
    ''' Supply cost to upgrade qty troops of the SF: the type's UpgradeCost each.
    ''' DoUpgrade asks after RemoveTroops, so an SF number RemoveTroops just removed is priced by
    ''' the type it had.
    ''' </summary>
    Public Function CanUpgradeCost(ByVal sf As Integer, ByVal unr As Integer, ByVal qty As Integer) As Integer
        Dim t As Integer = If(sf = removedSF, removedType, game.Data.SFObj(sf).Type)
        removedSF = -1
        Return game.Data.SFTypeObj(t).UpgradeCost * qty
    End Function

    ''' <summary>Clears a location's production slots its (new) owner may not produce.</summary>
    Public Sub UpgradeProduction(ByVal loc As Integer)
        If loc < 0 Then Exit Sub
        Dim l As LocationClass = game.Data.LocObj(loc)
        Dim owner As Integer = game.Data.MapObj(l.Map).HexObj(l.X, l.Y).Regime
        For k As Integer = 0 To 3
            If l.Production(k) > -1 AndAlso (owner = -1 OrElse Not CanProduceItem(loc, owner, l.Production(k)).result) Then
                l.Production(k) = -1 : l.ProdPercent(k) = 0 : l.ProdPointRemainder(k) = 0
            End If
        Next
    End Sub

    ''' <summary>Sets the unit's land and navy capacity from its SFs' Cap x Qty per theater, and its air (rail) capacity from all its SFs' RailCap x Qty, as DoTransfer counts it.</summary>
    Public Sub SetCapForUnit(ByVal unr As Integer)
        Dim u As UnitClass = game.Data.UnitObj(unr)
        u.LandCap = CInt(SumSF(unr, Function(sf) SFT(sf).Cap, Function(sf) SFT(sf).Theater = 0))
        u.NavyCap = CInt(SumSF(unr, Function(sf) SFT(sf).Cap, Function(sf) SFT(sf).Theater = 1))
        u.AirCap = CInt(SumSF(unr, Function(sf) SFT(sf).RailCap))
    End Sub

    '--------------------------------------------------------------------- production

    Public Function CanLocProduce(ByVal loc As Integer, ByVal regnr As Integer) As Boolean
        Dim l As LocationClass = game.Data.LocObj(loc)
        Return game.Data.MapObj(l.Map).HexObj(l.X, l.Y).Regime = regnr And game.Data.LocTypeObj(l.Type).MaxProd > 0
    End Function

    ''' <summary>Whether location loc may produce item for regime regnr: the location produces, the item is not another regime's, its research is done and the location's people may make it.</summary>
    Public Function CanProduceItem(ByVal loc As Integer, ByVal regnr As Integer, ByVal item As Integer, Optional ByVal f3 As Integer = -1, Optional ByVal f4 As Boolean = False, Optional ByVal f5 As Boolean = False) As CanProduceItemClass
        Dim r As New CanProduceItemClass
        If item < 0 Or item > game.Data.ItemTypeCounter Or regnr < 0 Then r.reason = "Nothing to produce." : Return r
        Dim it As ItemTypeClass = game.Data.ItemTypeObj(item)
        Dim l As LocationClass = game.Data.LocObj(loc)
        If game.Data.LocTypeObj(l.Type).MaxProd <= 0 Then r.reason = "Location cannot produce." : Return r
        If it.RegimeSpecific > -1 And it.RegimeSpecific <> regnr Then r.reason = "Item belongs to another regime." : Return r
        For Each f As Integer In it.ResFieldNeeded
            If f > -1 AndAlso Not game.Data.RegimeObj(regnr).ResField(f) Then r.reason = "Research needed: " & game.Data.ResearchObj(f).Name : Return r
        Next
        If l.People > -1 AndAlso Not it.PeopleGroup(game.Data.PeopleObj(l.People).PeopleGroup) Then r.reason = "The location's people cannot produce this." : Return r
        r.result = True
        Return r
    End Function

    ''' <summary>Production points location loc gives slot this turn: MaxProd x ProdPercent (the regime's ProdBonus is its AI speed, not production), plus the slot's remainder with withRemainder.</summary>
    Public Function GetProdPtsForLoc(ByVal loc As Integer, ByVal slot As Integer, ByVal withRemainder As Boolean) As Integer
        Dim l As LocationClass = game.Data.LocObj(loc)
        Dim p As Integer = CInt(game.Data.LocTypeObj(l.Type).MaxProd * l.ProdPercent(slot) / 100)
        If withRemainder Then p += l.ProdPointRemainder(slot)
        Return p
    End Function

    ''' <summary>Items slot of location loc turns out this turn: its points (with remainder) over the item's ProdWeight, at 75% when not at full level unless beforeReduction.</summary>
    Public Function GetEstimatedProduction(ByVal slot As Integer, ByVal loc As Integer, ByVal fullLevel As Boolean, ByVal f3 As Boolean, ByVal beforeReduction As Boolean) As Single
        Dim item As Integer = game.Data.LocObj(loc).Production(slot)
        If item < 0 Then Return 0
        Dim w As Single = Math.Max(1, game.Data.ItemTypeObj(item).ProdWeight)
        Dim f As Single = If(fullLevel Or beforeReduction, 1.0F, 0.75F)
        Return CSng(Int(GetProdPtsForLoc(loc, slot, True) * f / w))
    End Function

    ''' <summary>An own navy unit at x,y or on a neighbouring sea hex that can take the produced SF, -1 when none.</summary>
    Public Function GetNavyUnitForProduction(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal sftype As Integer, ByVal people As Integer, ByVal movetype As Integer) As Integer
        For d As Integer = 0 To 6
            Dim c As Coordinate
            If d = 0 Then c.x = x : c.y = y : c.onmap = True Else c = HexNeighbour(x, y, map, d)
            If c.onmap Then
                Dim h As HexClass = game.Data.MapObj(map).HexObj(c.x, c.y)
                For i As Integer = 0 To h.UnitCounter
                    Dim u As Integer = h.UnitList(i)
                    If game.Data.UnitObj(u).Regime = game.Data.Turn AndAlso HasUnitNavySF(u) AndAlso Not game.Data.UnitObj(u).IsHQ AndAlso CanAddTroops(u, sftype, people, movetype) Then Return u
                Next
            End If
        Next
        Return -1
    End Function

    ''' <summary>An own non-HQ unit at x,y that can take the produced SF, -1 when none.</summary>
    Public Function GetAnyUnitForProduction(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal sftype As Integer, ByVal people As Integer, ByVal movetype As Integer) As Integer
        Dim h As HexClass = game.Data.MapObj(map).HexObj(x, y)
        For i As Integer = 0 To h.UnitCounter
            Dim u As Integer = h.UnitList(i)
            If game.Data.UnitObj(u).Regime = game.Data.Turn AndAlso Not game.Data.UnitObj(u).IsHQ AndAlso CanAddTroops(u, sftype, people, movetype) Then Return u
        Next
        Return -1
    End Function

    ''' <summary>Victory points of the hexes a regime holds.</summary>
    Public Function GetRegimeVP(ByVal regnr As Integer) As Integer
        Dim tot As Integer
        For m As Integer = 0 To game.Data.MapCounter
            For x As Integer = 0 To game.Data.MapObj(m).MapWidth
                For y As Integer = 0 To game.Data.MapObj(m).MapHeight
                    If game.Data.MapObj(m).HexObj(x, y).Regime = regnr Then tot += game.Data.MapObj(m).HexObj(x, y).VP
                Next
            Next
        Next
        Return tot
    End Function

    '--------------------------------------------------------------------- conquest and damage

    ''' <summary>
    ''' ZOC conquest: an empty hex held by a hostile regime (or nobody) passes to regnr when its
    ''' ZOC there reaches RuleVar(9) (RuleVar(10) for unowned hexes) and is RuleVar(40) times any
    ''' hostile ZOC; RuleVar(901) keeps locations (and roads when 2) from it.
    ''' </summary>
    Public Sub DoZOCConquest(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal regnr As Integer, ByVal f4 As Integer, ByVal f5 As Integer, ByVal f6 As Integer)
        Dim h As HexClass = game.Data.MapObj(map).HexObj(x, y)
        If regnr < 0 OrElse h.Regime = regnr OrElse h.UnitCounter > -1 Then Exit Sub
        If h.Regime > -1 AndAlso Not IsHostileNotSelf(regnr, h.Regime) Then Exit Sub
        If game.Data.LandscapeTypeObj(h.LandscapeType).IsSea Then Exit Sub
        If h.ZocPts(regnr) < If(h.Regime = -1, game.Data.RuleVar(10), game.Data.RuleVar(9)) Or h.ZocPts(regnr) <= 0 Then Exit Sub
        For r As Integer = 0 To game.Data.RegimeCounter
            If IsHostileNotSelf(regnr, r) AndAlso h.ZocPts(r) * game.Data.RuleVar(40) > h.ZocPts(regnr) Then Exit Sub
        Next
        If game.Data.RuleVar(901) >= 1 And h.Location > -1 Then Exit Sub
        If game.Data.RuleVar(901) = 2 AndAlso HasHexRoad(x, y, map) Then Exit Sub
        Dim old As Integer = h.Regime
        If old > -1 Then h.LastReg(old) = old
        h.Regime = GetRegime(regnr)
        If h.Location > -1 Then
            game.Data.LocObj(h.Location).HQ = -1
            UpgradeProduction(h.Location)
        End If
        HistoryAddHex(x, y, map, regnr, 2, 1, -1, Nothing, -1, "", -1, -1, False, "", "")
    End Sub

    ''' <summary>When unit units of regnr take hex x,y (coming from fx,fy), the new owner gets at least the free recon of an owned hex there.</summary>
    Public Sub UnitCausesHexOwnershipChange(ByVal regnr As Integer, ByVal x As Integer, ByVal y As Integer, ByVal fx As Integer, ByVal fy As Integer)
        Dim h As HexClass = game.Data.MapObj(0).HexObj(x, y)
        If regnr > -1 Then h.ReconPts(regnr) = Math.Max(h.ReconPts(regnr), CInt(game.Data.RuleVar(8)))
    End Sub

    ''' <summary>Damages the location at x,y by pts structural points; at 0 it becomes its type's OnDestructLT location type when allowDestruction.</summary>
    Public Sub DoStrucPtsDammage(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal pts As Integer, ByVal allowDestruction As Boolean, ByVal f5 As Boolean)
        Dim loc As Integer = game.Data.MapObj(map).HexObj(x, y).Location
        If loc < 0 Then Exit Sub
        Dim l As LocationClass = game.Data.LocObj(loc)
        If game.Data.LocTypeObj(l.Type).Invincible Then Exit Sub
        l.StructuralPts = Math.Max(0, l.StructuralPts - pts)
        If l.StructuralPts = 0 AndAlso allowDestruction AndAlso game.Data.LocTypeObj(l.Type).OnDestructLT > -1 Then
            l.Type = game.Data.LocTypeObj(l.Type).OnDestructLT
            UpgradeProduction(loc)
        End If
    End Sub

    ''' <summary>Removes pct% of each SF of unit unr (the fraction by chance), books the losses to anti-supply on the route and returns the troops lost.</summary>
    Public Function DoDestroyRandom(ByVal unr As Integer, ByVal onlyType As Integer, ByVal pct As Integer, ByVal x1 As Integer, ByVal y1 As Integer, ByVal map1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal map2 As Integer) As Integer
        Dim tot As Integer
        For i As Integer = game.Data.UnitObj(unr).SFCount To 0 Step -1
            Dim sf As Integer = game.Data.UnitObj(unr).SFList(i)
            If onlyType = -1 Or game.Data.SFObj(sf).Type = onlyType Then
                Dim exact As Double = game.Data.SFObj(sf).Qty * pct / 100.0
                Dim lost As Integer = CInt(Int(exact))
                If Rnd() < exact - lost Then lost += 1
                If lost > 0 Then
                    SetAntiSupplyKills(x1, y1, map1, x2, y2, map2, 0, game.Data.SFObj(sf).Type, lost)
                    game.Data.SFObj(sf).Qty -= lost
                    tot += lost
                    If game.Data.SFObj(sf).Qty < 1 Then game.Data.RemoveSF(sf)
                End If
            End If
        Next
        Return tot
    End Function

    ''' <summary>Destroys transports (SFs with Cap in theater) of unit unr worth capPts capacity points, books them as anti-supply losses and returns how many were lost.</summary>
    Public Function DoDestroyTransporters(ByVal unr As Integer, ByVal theater As Integer, ByVal capPts As Integer, ByVal x1 As Integer, ByVal y1 As Integer, ByVal map1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal map2 As Integer) As Integer
        Dim tot As Integer
        For i As Integer = game.Data.UnitObj(unr).SFCount To 0 Step -1
            If capPts <= 0 Then Exit For
            Dim sf As Integer = game.Data.UnitObj(unr).SFList(i)
            If SFT(sf).Theater = theater And SFT(sf).Cap > 0 Then
                Dim lost As Integer = Math.Min(game.Data.SFObj(sf).Qty, CInt(Math.Ceiling(capPts / SFT(sf).Cap)))
                capPts -= lost * SFT(sf).Cap
                SetAntiSupplyKills(x1, y1, map1, x2, y2, map2, 0, game.Data.SFObj(sf).Type, lost)
                game.Data.SFObj(sf).Qty -= lost
                tot += lost
                If game.Data.SFObj(sf).Qty < 1 Then game.Data.RemoveSF(sf)
            End If
        Next
        Return tot
    End Function

    '--------------------------------------------------------------------- intercept fire

    Public Sub ResetInterceptFireCache(ByVal regnr As Integer)
        interceptCount.Clear()
    End Sub

    ''' <summary>
    ''' Hostile units that fire at unit unr entering x,y (RuleVar(428)): intercept fire standing
    ''' order set, readiness above their stop level, fewer intercepts this turn than RuleVar(428),
    ''' direct-fire range reaching x,y and the mover visible to them.
    ''' </summary>
    Public Function GetInterceptFireUnits(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer) As UnitList
        Dim ul As New UnitList
        Dim reg As Integer = game.Data.UnitObj(unr).Regime
        For i As Integer = 0 To game.Data.UnitCounter
            Dim u As UnitClass = game.Data.UnitObj(i)
            If u.X > -1 AndAlso u.PreDef = -1 AndAlso u.SOInterceptFire > 0 AndAlso IsHostileNotSelf(reg, u.Regime) Then
                Dim fired As Integer = If(interceptCount.ContainsKey(i), interceptCount(i), 0)
                If fired < game.Data.RuleVar(428) AndAlso GetAverageRdn(i) > u.SOInterceptRdnStop Then
                    Dim r As Integer = CInt(Math.Max(GetMaxDirectRange(i, 1), Int(GetMaxArtRange(i, 1) * game.Data.RuleVar(147))))
                    If r > 0 AndAlso Distance(u.X, u.Y, u.Map, x, y, u.Map) <= r AndAlso CanWeSeeUnit(unr, u.Regime) > 0 Then ul.add(i)
                End If
            End If
        Next
        Return ul
    End Function

    ''' <summary>
    ''' Whether unr is intercepted entering x,y: some intercepting unit fires, each failing by the
    ''' RuleVar(838) to RuleVar(837) chance that grows with distance. The firers' turns are counted.
    ''' </summary>
    Public Function CheckIfIntercepted(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer) As Boolean
        Dim ul As UnitList = GetInterceptFireUnits(unr, x, y)
        Dim hit As Boolean = False
        For i As Integer = 0 To ul.counter
            Dim u As UnitClass = game.Data.UnitObj(ul.unr(i))
            Dim r As Integer = Math.Max(1, GetMaxDirectRange(ul.unr(i), 1))
            Dim d As Integer = Distance(u.X, u.Y, u.Map, x, y, u.Map)
            Dim fail As Single = game.Data.RuleVar(838) + (game.Data.RuleVar(837) - game.Data.RuleVar(838)) * Math.Min(1, d / r)
            If game.Data.RuleVar(837) <= 0 OrElse Rnd() * 100 >= fail Then
                interceptCount(ul.unr(i)) = If(interceptCount.ContainsKey(ul.unr(i)), interceptCount(ul.unr(i)), 0) + 1
                hit = True
            End If
        Next
        Return hit
    End Function

    '--------------------------------------------------------------------- map clicks and markers

    ''' <summary>
    ''' The unit a click on hex x,y selects: with newHex (the click moved to this hex) the first unit
    ''' the current regime can see, else the one after the selected unit (wrapping); -1 when there is none.
    ''' </summary>
    Public Function ClickOnHexGivesUnit(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal newHex As Boolean, ByVal button As Integer, ByVal px As Integer, ByVal py As Integer, Optional ByVal f7 As Boolean = False, Optional ByVal f8 As Boolean = False) As Integer
        Dim h As HexClass = game.Data.MapObj(map).HexObj(x, y)
        Dim seen As New List(Of Integer)
        For i As Integer = 0 To h.UnitCounter
            If CanWeSeeUnit(h.UnitList(i), game.Data.Turn) > 0 Then seen.Add(h.UnitList(i))
        Next
        If seen.Count = 0 Then Return -1
        If Not newHex Then
            Dim k As Integer = seen.IndexOf(game.EditObj.UnitSelected)
            If k > -1 Then Return seen((k + 1) Mod seen.Count)
        End If
        Return seen(0)
    End Function

    ''' <summary>What regnr sees on x,y: x = visible hostile units, y = their visible stack points.</summary>
    Public Sub MovementSpecialCoordSet(ByVal regnr As Integer, ByVal x As Integer, ByVal y As Integer, ByRef c As Coordinate)
        c.x = 0 : c.y = 0
        Dim h As HexClass = game.Data.MapObj(0).HexObj(x, y)
        For i As Integer = 0 To h.UnitCounter
            Dim u As Integer = h.UnitList(i)
            If IsHostileNotSelf(regnr, game.Data.UnitObj(u).Regime) AndAlso CanWeSeeUnit(u, regnr) > 0 Then
                c.x += 1
                c.y += GetStackWithFOW(u, regnr)
            End If
        Next
        c.onmap = c.x > 0
    End Sub

    ''' <summary>Marks in TempValue(map) the neighbours of x,y unit unr can build a bridge or road to (0), all other hexes 9999.</summary>
    Public Sub InfraHexHighlight(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal unr As Integer)
        RedimTempValue(9999)
        Dim route As New CoordList
        route.AddCoord(x, y, map)
        For d As Integer = 1 To 6
            Dim n As Coordinate = HexNeighbour(x, y, map, d)
            If n.onmap AndAlso (CanConstructBridge(unr, x, y, map, d - 1) OrElse CanAddRoadToHex(n.x, n.y, map, unr, route)) Then game.EditObj.TempValue(map).Value(n.x, n.y) = 0
        Next
    End Sub

    ''' <summary>A bridge can be blown at x,y: the hex has one, blowing is allowed (RuleVar(505)) and the selected unit has blow-bridge points.</summary>
    Public Function CanWeBlowBridge(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As Boolean
        If game.Data.RuleVar(505) = 1 Or game.EditObj.UnitSelected < 0 Then Return False
        Return HasHexBridge(x, y, map) AndAlso GetBlowBridgePts(game.EditObj.UnitSelected) > 0
    End Function

    ''' <summary>
    ''' Unit unr can bridge the river on side facing (0..5) of x,y: no bridge yet, engineers may
    ''' build (RuleVar(32)), roads on both sides when RuleVar(320), no enemy across unless
    ''' RuleVar(483), and enough EP for the river's bridge cost.
    ''' </summary>
    Public Function CanConstructBridge(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal facing As Integer) As Boolean
        If facing < 0 Or facing > 5 Or game.Data.RuleVar(32) < 0 Then Return False
        Dim h As HexClass = game.Data.MapObj(map).HexObj(x, y)
        If h.RiverType(facing) < 0 OrElse h.Bridge(facing) Then Return False
        Dim n As Coordinate = HexNeighbour(x, y, map, facing + 1)
        If Not n.onmap Then Return False
        If game.Data.RuleVar(320) = 1 AndAlso (Not HasHexRoad(x, y, map) Or Not HasHexRoad(n.x, n.y, map)) Then Return False
        If game.Data.RuleVar(483) < 1 AndAlso HasHostileUnits(game.Data.UnitObj(unr).Regime, n.x, n.y, map) Then Return False
        Dim cost As Single = game.Data.RiverTypeObj(h.RiverType(facing)).BridgeCostModifier * game.Data.BridgeObj(0).EPCost * game.Data.LandscapeTypeObj(game.Data.MapObj(map).HexObj(n.x, n.y).LandscapeType).RoadCostModifier
        Return cost <= GetUnitEP(unr)
    End Function

    ''' <summary>
    ''' Unit unr can extend the road it is building (route, the hexes so far) into x,y: the hex
    ''' neighbours the route's last hex, is not hostile or already on the route, and the unit's EP
    ''' cover the road type RuleVar(32) over the whole route.
    ''' </summary>
    Public Function CanAddRoadToHex(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal unr As Integer, ByVal route As CoordList) As Boolean
        If game.Data.RuleVar(32) < 0 Or game.Data.RuleVar(503) = 1 Then Return False
        Dim lx As Integer = game.Data.UnitObj(unr).X, ly As Integer = game.Data.UnitObj(unr).Y
        Dim cost As Single
        Dim rt As RoadTypeClass = game.Data.RoadTypeObj(CInt(game.Data.RuleVar(32)))
        If Not IsNothing(route) Then
            For i As Integer = 0 To route.counter
                If route.coord(i).x = x And route.coord(i).y = y Then Return False
                If i > 0 Then cost += rt.EPCost * game.Data.LandscapeTypeObj(game.Data.MapObj(map).HexObj(route.coord(i).x, route.coord(i).y).LandscapeType).RoadCostModifier
            Next
            If route.counter > -1 Then lx = route.coord(route.counter).x : ly = route.coord(route.counter).y
        End If
        If HexFacing(lx, ly, map, x, y, map) < 1 Then Return False
        If IsHostileNotSelf(game.Data.UnitObj(unr).Regime, game.Data.MapObj(map).HexObj(x, y).Regime) Then Return False
        cost += rt.EPCost * game.Data.LandscapeTypeObj(game.Data.MapObj(map).HexObj(x, y).LandscapeType).RoadCostModifier
        Return cost <= GetUnitEP(unr)
    End Function

    ''' <summary>A card played on a hex has a target: some hex in area slot areaSlot with value areaValue (any hex when no slot is set).</summary>
    Public Function CardSelectHexTestPossible(ByVal card As Integer, ByVal areaSlot As Integer, ByVal areaValue As Integer) As Boolean
        Dim m As MapClass = game.Data.MapObj(0)
        For x As Integer = 0 To m.MapWidth
            For y As Integer = 0 To m.MapHeight
                If areaSlot < 0 OrElse m.HexObj(x, y).AreaCode(areaSlot) = areaValue Then Return True
            Next
        Next
        Return False
    End Function

    ''' <summary>A card played on a unit has a target: its pre-event (run before) marked some unit TempUnitSelectable.</summary>
    Public Function CardSelectUnitTestPossible(ByVal card As Integer) As Boolean
        For u As Integer = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(u).TempUnitSelectable Then Return True
        Next
        Return False
    End Function

    ''' <summary>Number of the historical unit's variables that hold a value (shown as officer stats).</summary>
    Public Function GetVisibleHisVar(ByVal his As Integer) As Integer
        If his < 0 Then Return 0
        Dim n As Integer
        For i As Integer = 0 To game.Data.HistoricalUnitObj(his).HisVarCount
            If game.Data.HistoricalUnitObj(his).HisVarValue(i) <> 0 Then n += 1
        Next
        Return n
    End Function

    ''' <summary>Sets the automatic label of hex x,y (text, or the hex name when empty).</summary>
    Public Sub MakeSpecificAutoLabels(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal type As Integer, ByVal text As String, ByVal f5 As Boolean)
        If Len(text) = 0 Then text = GetHexName(x, y, map)
        game.Data.MapObj(map).HexObj(x, y).LabelText1 = text
        game.Data.MapObj(map).HexObj(x, y).LabelType1 = type
    End Sub

    '--------------------------------------------------------------------- combat preview

    ''' <summary>
    ''' Odds preview for the attack of EditObj.TempUnitList on x,y. Each entry: Id "title#text",
    ''' Data1 icon, Data2 value (% or troops), Data3 side (1 attacker, 0 defender), Data4 1 when
    ''' known. Icons 26 and 28 hold the attacker's and defender's troops.
    ''' </summary>
    Public Function CombatPreviewStats(ByVal x As Integer, ByVal y As Integer) As SimpleStringList
        Dim sl As New SimpleStringList
        Dim att, def As Single
        Dim rdn As Single, n As Integer
        If Not IsNothing(game.EditObj.TempUnitList) Then
            For i As Integer = 0 To game.EditObj.TempUnitList.counter
                Dim u As Integer = game.EditObj.TempUnitList.unr(i)
                att += SumSF(u, Function(sf) SFT(sf).Ratio)
                rdn += GetAverageRdn(u) : n += 1
            Next
        End If
        Dim known As Integer = 1
        Dim h As HexClass = game.Data.MapObj(0).HexObj(x, y)
        Dim ent As Single, entN As Integer
        For i As Integer = 0 To h.UnitCounter
            Dim u As Integer = h.UnitList(i)
            If CanWeSeeUnit(u, game.Data.Turn) < 3 Then known = 0
            def += SumSF(u, Function(sf) SFT(sf).Ratio)
            ent += GetAverageEntrench(u) : entN += 1
        Next
        game.EditObj.TargetX = x : game.EditObj.TargetY = y
        sl.Add("Attacking troops#Troops taking part in the attack.", 0, 26, CInt(att), 1, 1)
        sl.Add("Concentric attack#Bonus for attacking from several sides.", 0, 1, CInt((GetConcentricBonus2() - 1) * 100), 1, 1)
        sl.Add("Readiness#Average readiness of the attackers below 100.", 0, 2, If(n > 0, CInt(rdn / n) - 100, 0), 1, 1)
        sl.Add("Divisional bonus#Units of one division attacking together.", 0, 3, GetDivBonusForAttack(x, y, 0), 1, 1)
        sl.Add("Defending troops#Troops in the hex attacked.", 0, 28, CInt(def), 0, known)
        sl.Add("Entrenchment#Average entrenchment of the defenders.", 0, 4, If(entN > 0, CInt(ent / entN), 0), 0, known)
        sl.Add("Terrain#Defence bonus of the landscape.", 0, 5, CInt(game.Data.LandscapeTypeObj(h.LandscapeType).DefBonus(0)), 0, 1)
        Return sl
    End Function

    '--------------------------------------------------------------------- history and messages

    ''' <summary>
    ''' Records what happened on hex x,y (by regime regnr, unit unr) in the history of every
    ''' non-AI regime that sees it (its own only with allowOwn), for the replay at its next turn:
    ''' owner, the top visible unit, attack sides and text (unknownText when the unit is not
    ''' identified, unseenText when the hex is not seen; nothing when that text is empty).
    ''' </summary>
    Public Sub HistoryAddHex(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal regnr As Integer, ByVal kind As Integer, ByVal ownerChanged As Integer, ByVal unr As Integer, ByVal neighbours As Neighbours, ByVal attackType As Integer, ByVal text As String, ByVal f10 As Integer, ByVal f11 As Integer, ByVal allowOwn As Boolean, ByVal unknownText As String, ByVal unseenText As String)
        If x < 0 Then Exit Sub
        Dim h As HexClass = game.Data.MapObj(map).HexObj(x, y)
        For r As Integer = 0 To game.Data.RegimeCounter
            Dim reg As RegimeClass = game.Data.RegimeObj(r)
            If reg.AI OrElse (r = regnr And Not allowOwn) Then Continue For
            Dim seen As Boolean = game.Data.FOWOn = False OrElse IsAlliedOrSelf(h.Regime, r, False) OrElse h.ReconPts(r) >= game.Data.RuleVar(8)
            Dim txt As String = text
            If Not seen Then
                If Len(unseenText) = 0 Then Continue For
                txt = unseenText
            ElseIf unr > -1 AndAlso Len(unknownText) > 0 AndAlso CanWeSeeUnit(unr, r) < 3 Then
                txt = unknownText
            End If
            Dim st As New HistoryStepClass
            st.StepNr = If(reg.HistoryStepCounter > -1, reg.HistoryStep(reg.HistoryStepCounter).StepNr + 1, 1)
            st.Regime = regnr : st.Map = map : st.X = x : st.Y = y
            st.Ownership = h.Regime
            st.InfoString = txt
            st.AttackOtherType = attackType
            For b As Integer = 0 To 5
                st.AttackDirection(b) = If(IsNothing(neighbours), -1, neighbours.data(b))
            Next
            st.LossCounter = -1
            st.Force = 0 : st.SFType = -1 : st.His = -1 : st.Depth = 0
            If seen Then
                For i As Integer = 0 To h.UnitCounter
                    Dim u As Integer = h.UnitList(i)
                    If CanWeSeeUnit(u, r) > 0 Then
                        st.Force += 1 : st.Depth += 1
                        st.SFType = GetLowestSpeed(u) : st.His = game.Data.UnitObj(u).Historical
                    End If
                Next
            End If
            reg.HistoryStepCounter += 1
            ReDim Preserve reg.HistoryStep(reg.HistoryStepCounter)
            reg.HistoryStep(reg.HistoryStepCounter) = st
        Next
    End Sub

    ''' <summary>Number of replay steps in a regime's history.</summary>
    Public Function GetRegimeHistoryTotSteps(ByVal regnr As Integer) As Integer
        Dim reg As RegimeClass = game.Data.RegimeObj(regnr)
        If reg.HistoryStepCounter < 0 Then Return 0
        Return reg.HistoryStep(reg.HistoryStepCounter).StepNr - reg.HistoryStep(0).StepNr + 1
    End Function

    ''' <summary>Takes the first card card out of a regime's played-cards history.</summary>
    Public Sub RemoveHistoryActionCard(ByVal regnr As Integer, ByVal card As Integer)
        Dim reg As RegimeClass = game.Data.RegimeObj(regnr)
        reg.ActionCardHistoryCounter = UnitClass.RemoveFromList(reg.ActionCardHistory, reg.ActionCardHistoryCounter, card)
    End Sub

    ''' <summary>Takes every copy of card out of a regime's hand.</summary>
    Public Sub RemoveAllActionCardofType(ByVal regnr As Integer, ByVal card As Integer)
        For i As Integer = game.Data.RegimeObj(regnr).ActionCardCounter To 0 Step -1
            If game.Data.RegimeObj(regnr).ActionCard(i) = card Then game.Data.RegimeObj(regnr).RemoveActionCard(i)
        Next
    End Sub

    ''' <summary>Sends a message to regime regnr (as the message event does), with a sound when wav is given; with no back picture (-1) it is stored as plain text (-2), which the game loop shows in full.</summary>
    Public Sub AddMessageForOne(ByVal text As String, ByVal regnr As Integer, ByVal backpic As Integer, ByVal frontpic As Integer, ByVal wav As String)
        game.EditObj.TempEventWav = wav
        game.EventRelatedObj.ExecMessage(regnr, -1, If(backpic = -1, -2, backpic), frontpic, text)
    End Sub

    Public Sub AddMessageForAll(ByVal text As String, ByVal backpic As Integer, ByVal frontpic As Integer, ByVal wav As String)
        game.EditObj.TempEventWav = wav
        game.EventRelatedObj.ExecMessage(-1, -1, backpic, frontpic, text)
    End Sub

    '--------------------------------------------------------------------- air bridges (LIS)

    ''' <summary>LIS points an air bridge between two hexes can carry: the smaller hex total.</summary>
    Public Function Air_getLisFromAirBridge(ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer) As Integer
        Return Math.Min(game.Data.MapObj(0).HexObj(x1, y1).LISpoints(6), game.Data.MapObj(0).HexObj(x2, y2).LISpoints(6))
    End Function

    ''' <summary>Uses pts of an air bridge's LIS points at both ends; True when an end has none left.</summary>
    Public Function Air_removeLisFromAirBridge(ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal pts As Integer) As Boolean
        Dim a As HexClass = game.Data.MapObj(0).HexObj(x1, y1), b As HexClass = game.Data.MapObj(0).HexObj(x2, y2)
        a.LISpoints(6) = Math.Max(0, a.LISpoints(6) - pts)
        b.LISpoints(6) = Math.Max(0, b.LISpoints(6) - pts)
        Return a.LISpoints(6) = 0 Or b.LISpoints(6) = 0
    End Function

    ''' <summary>Damage (%) an air bridge suffers: the anti-supply between its ends.</summary>
    Public Function Air_GetDamForAirBridge(ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer) As Integer
        Return GetAntiSupply(x1, y1, 0, x2, y2, 0)
    End Function

    ''' <summary>dam% of value, the fraction rounded up by chance.</summary>
    Public Function Air_GetRandomizedRoundingDam(ByVal value As Double, ByVal dam As Integer) As Integer
        Dim exact As Double = value * dam / 100.0
        Dim r As Integer = CInt(Int(exact))
        If Rnd() < exact - r Then r += 1
        Return r
    End Function

    ''' <summary>Unit unr's air SFs lose dam% of their troops.</summary>
    Public Sub Air_applyDamToUnit(ByVal unr As Integer, ByVal dam As Integer)
        For i As Integer = game.Data.UnitObj(unr).SFCount To 0 Step -1
            Dim sf As Integer = game.Data.UnitObj(unr).SFList(i)
            If IsAirSF(sf) Then
                game.Data.SFObj(sf).Qty -= Air_GetRandomizedRoundingDam(game.Data.SFObj(sf).Qty, dam)
                If game.Data.SFObj(sf).Qty < 1 Then game.Data.RemoveSF(sf)
            End If
        Next
    End Sub
End Class
