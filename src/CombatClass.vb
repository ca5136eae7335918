''' <summary>
''' One battle on one hex. Init builds the unit list (UList) and the list of individual troops
''' (IList, one entry per man, gun or plane of every subformation), DoRound fights one round,
''' DoBattle fights rounds until BattleEnded is set and EndBattle writes the losses, retreats and
''' conquest back into the game. Uattacker/IAttacker 1 is the attacking side, 0 the defender.
''' BattleEnded: 0 running, 1 attacker won, 2 defender held, 3 standoff.
''' </summary>
Public Class CombatClass
    ''' <summary>
    ''' Init sets CombatType as a plain number: 1 attack, 2 surprise attack, 3 bombardment, 4
    ''' artillery or intercept fire, 5 airstrike, 6 air bombing, 9 shared hex, 10 naval, 11 ambush,
    ''' 13 air recon.
    ''' </summary>
    Public Enum CombatTypeEnum
        IsAttack = 2
    End Enum

    ''' <summary>
    ''' One entry per unit in the fight; every IndividualEntry points back to its entry through
    ''' IUlistNr.
    ''' </summary>
    Public Structure UnitEntry
        Public UNr As Integer
        Public Uattacker As Integer
        ''' <summary>Round in which the unit left the fight (0 = still in it).</summary>
        Public URetreat As Integer
        ''' <summary>1 retreat, 2 out of AP, 5 panic.</summary>
        Public URetreatMode As Integer
        ''' <summary>
        ''' 1 once the battle ended with this unit's retreat complete (not for a stop for lack of
        ''' AP), or after EndBattle moved it off the hex.
        ''' </summary>
        Public URetreated As Integer
        ''' <summary>
        ''' Set when more than half of the unit's remaining troops have panicked.
        ''' </summary>
        Public UBreaks As Boolean
        ''' <summary>
        ''' 1 when none of its troops is left alive, or when EndBattle removed or wiped out the
        ''' unit.
        ''' </summary>
        Public UDead As Integer
        ''' <summary>
        ''' AP the attacker pays for close fighting: 10 more per round in CheckEnd, taken from each
        ''' subformation in EndBattle.
        ''' </summary>
        Public UApSpend As Integer
        ''' <summary>
        ''' Per-unit die, 1 to 6, used only with uncertainty on.
        ''' </summary>
        Public UDice As Integer
        ''' <summary>
        ''' True for defenders added while InterceptFire was already set.
        ''' </summary>
        Public UDefIntercept As Boolean
        Public USupportInterceptFire As Boolean
    End Structure

    ''' <summary>
    ''' One entry per man, gun or plane; rdn, xp, morale and entrenchment start as copies of the
    ''' subformation's values, change during the fight and are averaged back in EndBattle.
    ''' </summary>
    Public Structure IndividualEntry
        Public IUnr As Integer
        Public ISFNr As Integer
        Public ISFType As Integer
        ''' <summary>
        ''' Index into UList of the unit this individual belongs to.
        ''' </summary>
        Public IUlistNr As Integer
        Public IAttacker As Integer
        Public IRdn As Integer
        Public IXp As Integer
        Public IMor As Integer
        Public IEntrench As Integer
        ''' <summary>Round killed (0 = alive).</summary>
        Public IKilled As Integer
        ''' <summary>Round the individual left the fight (0 = fighting).</summary>
        Public IRetreat As Integer
        ''' <summary>1 retreat, 2 out of AP, 5 panic.</summary>
        Public IRetreatMode As Integer
        ''' <summary>
        ''' 1 when the battle ended with this individual's retreat complete.
        ''' </summary>
        Public IRetreated As Integer
        Public IBroken As Boolean
        Public ICapitulate As Boolean
        ''' <summary>
        ''' 1 for attackers still fighting when the attacker won.
        ''' </summary>
        Public IBreakTrough As Integer
        ''' <summary>
        ''' With RuleVar(431), 9999 means unknown; Attack lowers it to the round in which the
        ''' individual is first seen.
        ''' </summary>
        Public IvisibleFromRound As Integer
        ''' <summary>Attacks made in the last round the individual fought.</summary>
        Public ILastAttackDone As Integer
        ''' <summary>
        ''' Times chosen as a target this round; reset at the start of each round and held below
        ''' MaxAttacked by PickTarget.
        ''' </summary>
        Public IAttacked As Integer
    End Structure

    Private game As GameClass
    Private simulation As Boolean
    Private custom As CustomCombatCalls
    ''' <summary>
    ''' Makes EndBattle run only once for this battle.
    ''' </summary>
    Private resultsApplied As Boolean
    Private allowHistory As Boolean
    ''' <summary>
    ''' Copied from the editor at Init; 1, 2 and 4 scale attack values, target hitpoints, the loss
    ''' threshold and the last round, and any other value leaves them as they are.
    ''' </summary>
    Private attackOption As Integer
    ''' <summary>
    ''' Fraction added to every attacker's attack value (1 + concentricBonus); stays 0 unless
    ''' attackers come from two or more hexsides.
    ''' </summary>
    Private concentricBonus As Single

    ''' <summary>
    ''' Grows by exactly one per AddUnit, so UCounter is its upper bound.
    ''' </summary>
    Public UList() As UnitEntry
    Public UCounter As Integer = -1
    ''' <summary>
    ''' Grows in steps of 100, so its upper bound can be past ICounter; loops must stop at ICounter.
    ''' </summary>
    Public IList() As IndividualEntry
    Public ICounter As Integer = -1
    Public BattleEnded As Integer
    Public CombatType As Integer
    Public CombatRound As Integer
    Public OrderType As Integer
    Public TargetX As Integer
    Public TargetY As Integer
    Public TargetMap As Integer
    Public CombatTarget As Coordinate
    Public AttackerRegime As Integer = -1
    Public DefenderRegime As Integer = -1
    Public InterceptFire As Boolean
    Public AttackerDice As Integer
    Public DefenderDice As Integer
    ''' <summary>
    ''' Structural points of the hex's location before the fight; stays 0 when there is no location.
    ''' </summary>
    Public initialStrucDam As Integer

    ''' <summary>With tSimulation the battle is fought but EndBattle changes nothing.</summary>
    Public Sub New(ByRef tgame As GameClass, Optional ByVal tSimulation As Boolean = False)
        game = tgame
        simulation = tSimulation
        custom = New CustomCombatCalls
        ' Both lists start with one slot so AddUnit can read their upper bounds.
        ReDim UList(0)
        ReDim IList(0)
    End Sub

    ''' <summary>
    ''' Order type 2 attack, 1 battle on moving into enemies (ambush), 31 battle inside a shared hex,
    ''' 11 artillery, 12 bombardment, 13 naval attack, 14 airstrike, 15 air bombing, 33 air recon,
    ''' 99 intercept fire. tSurprise makes an attack a surprise assault.
    ''' </summary>
    Public Function Init(ByVal target As Coordinate, ByVal tdepth As Integer, ByVal units As UnitList, ByVal tOrderType As Integer, Optional ByVal tSurprise As Boolean = False, Optional ByVal allowHistoryForOwnRegime As Boolean = False) As OrderResult
        Dim result As New OrderResult
        Dim i, k, u, q As Integer
        OrderType = tOrderType
        allowHistory = allowHistoryForOwnRegime
        TargetX = target.x : TargetY = target.y : TargetMap = target.map
        CombatTarget = target
        attackOption = game.EditObj.attackTypeOption
        ' CombatType must be set before AddUnit runs, because AddUnit asks IsRanged for the recon
        ' rule.
        Select Case tOrderType
            Case 1 : CombatType = 11
            Case 31 : CombatType = 9
            Case 11 : CombatType = 4
            Case 12 : CombatType = 3
            Case 13 : CombatType = 10
            Case 14 : CombatType = 5
            Case 15 : CombatType = 6
            Case 33 : CombatType = 13
            ' Intercept fire fights as artillery; the flag is set before AddUnit, so defenders get
            ' UDefIntercept.
            Case 99 : CombatType = 4 : InterceptFire = True
            Case Else : CombatType = If(tSurprise, 2, 1)
        End Select
        ' Fails before anything is added, leaving both counters at -1.
        If IsNothing(units) OrElse units.counter < 0 Then
            result.OK = False
            result.ErrorString = "No units take part in this battle."
            Return result
        End If
        ' The attacking regime is taken from the first unit of the list only.
        AttackerRegime = game.Data.UnitObj(units.unr(0)).Regime
        For i = 0 To units.counter
            AddUnit(units.unr(i), 1)
        Next
        With game.Data.MapObj(TargetMap).HexObj(TargetX, TargetY)
            For i = 0 To .UnitCounter
                u = .UnitList(i)
                ' Every unit in the target hex that is hostile to the attacker and not in the
                ' attacker list joins side 0, whatever its regime; DefenderRegime is the regime of
                ' the first one found.
                If game.HandyFunctionsObj.IsHostileNotSelf(AttackerRegime, game.Data.UnitObj(u).Regime) AndAlso units.CheckIfPresent(u) = False Then
                    If DefenderRegime = -1 Then DefenderRegime = game.Data.UnitObj(u).Regime
                    AddUnit(u, 0)
                End If
            Next
            ' With no hostile units found, the hex owner counts as defender when it is not the
            ' attacker.
            If DefenderRegime = -1 AndAlso .Regime <> AttackerRegime Then DefenderRegime = .Regime
            If .Location > -1 Then initialStrucDam = game.Data.LocObj(.Location).StructuralPts
        End With
        ' A defender unit whose subformations all have quantity 0 adds no individuals, so it can
        ' still leave side 0 empty and fail the battle here.
        If ICounter < 0 OrElse Not HasSide(0) Then
            result.OK = False
            result.ErrorString = "There are no enemy troops to fight."
            Return result
        End If
        ' Uncertainty: a die per side and per unit.
        If game.Data.UncertaintyOn Then
            ' Next(1, 7) gives 1 to 6.
            AttackerDice = DrawMod.RandyNumber.Next(1, 7)
            DefenderDice = DrawMod.RandyNumber.Next(1, 7)
            For i = 0 To UCounter
                UList(i).UDice = DrawMod.RandyNumber.Next(1, 7)
            Next
        End If
        ' Concentric attack: the number of hexsides the attackers come from.
        If IsRanged() = False Then
            ' Only close combat (not ranged) gets the bonus.
            q = 0
            For k = 1 To 6
                Dim n As Coordinate = game.HandyFunctionsObj.HexNeighbour(TargetX, TargetY, TargetMap, k)
                If n.onmap Then
                    For i = 0 To UCounter
                        ' Exit For counts each neighbour hex once, however many attackers stand on
                        ' it; only x and y are compared.
                        If UList(i).Uattacker = 1 AndAlso game.Data.UnitObj(UList(i).UNr).X = n.x AndAlso game.Data.UnitObj(UList(i).UNr).Y = n.y Then q += 1 : Exit For
                    Next
                End If
            Next
            ' Three hexsides give RuleVar(133); six or more give RuleVar(136); a single hexside
            ' gives no bonus.
            If q >= 2 Then concentricBonus = game.Data.RuleVar(130 + Math.Min(q, 6))
        End If
        ' Called after both lists are complete, so the custom code sees every unit and individual.
        custom.PreCombatCall(Me, game)
        result.OK = True
        Return result
    End Function

    ''' <summary>
    ''' Adds one unit entry, then an individual for each point of Qty in each subformation; a
    ''' subformation of Qty 5 gives five entries sharing ISFNr, all in a row.
    ''' </summary>
    Private Sub AddUnit(ByVal unr As Integer, ByVal side As Integer)
        Dim i, j, sf As Integer
        UCounter += 1
        ReDim Preserve UList(UCounter)
        UList(UCounter).UNr = unr
        UList(UCounter).Uattacker = side
        UList(UCounter).UDefIntercept = (side = 0 And InterceptFire)
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(i)
            For j = 1 To game.Data.SFObj(sf).Qty
                ICounter += 1
                ' Grows 100 slots past the need so most additions do not copy the array.
                If ICounter > IList.GetUpperBound(0) Then ReDim Preserve IList(ICounter + 100)
                ' Clears the slot, so every field not set below starts at 0 or False.
                IList(ICounter) = New IndividualEntry
                With IList(ICounter)
                    .IUnr = unr : .ISFNr = sf : .ISFType = game.Data.SFObj(sf).Type
                    .IUlistNr = UCounter : .IAttacker = side
                    .IRdn = game.Data.SFObj(sf).Rdn : .IXp = game.Data.SFObj(sf).Xp : .IMor = game.Data.SFObj(sf).Mor
                    .IEntrench = game.Data.SFObj(sf).CurrentEntrench
                    ' Combat recon: unspotted defenders and ranged attackers are unknown at first.
                    If game.Data.RuleVar(431) > 0 Then
                        ' Spotted defenders and close-combat attackers are visible from the start
                        ' (IvisibleFromRound 0).
                        If side = 0 And Not game.Data.UnitObj(unr).Spotted Then .IvisibleFromRound = 9999
                        If side = 1 And IsRanged() Then .IvisibleFromRound = 9999
                    End If
                End With
            Next
        Next
    End Sub

    Private Function HasSide(ByVal side As Integer) As Boolean
        For i As Integer = 0 To ICounter
            If IList(i).IAttacker = side Then Return True
        Next
        Return False
    End Function

    Private Function IsRanged() As Boolean
        Return CombatType = 3 Or CombatType = 4 Or CombatType = 5 Or CombatType = 6 Or CombatType = 13
    End Function

    Private Function Active(ByVal i As Integer) As Boolean
        Return IList(i).IKilled = 0 And IList(i).IRetreat = 0 And Not IList(i).ICapitulate
    End Function

    ''' <summary>Fights rounds until the battle has ended.</summary>
    Public Sub DoBattle()
        Do While BattleEnded = 0
            DoRound()
        Loop
    End Sub

    ''' <summary>
    ''' One round: every fighting individual makes its attacks in order of initiative, each on a
    ''' random enemy (its favourite target group when it finds one), and the target may fire back.
    ''' </summary>
    Public Sub DoRound()
        Dim i, k, n, tries, t, best As Integer
        ' No round is fought after the end, so extra calls change nothing.
        If BattleEnded > 0 Then Exit Sub
        CombatRound += 1
        custom.StartCombatRound(Me, game, CombatRound)
        ' Target counts restart each round; PickTarget and the counterattack check read them.
        For i = 0 To ICounter
            IList(i).IAttacked = 0
        Next
        ' Order of fire: a random roll weighted by the initiative of the type.
        Dim order(ICounter) As Integer
        ' Each key is minus a random fraction times the initiative (at least 1); sorting keys
        ' ascending moves order with it, largest product first, so initiative 10 rolling 0.5 (-5)
        ' fires before initiative 2 rolling 0.9 (-1.8).
        Dim keys(ICounter) As Single
        For i = 0 To ICounter
            order(i) = i
            With game.Data.SFTypeObj(IList(i).ISFType)
                keys(i) = -CSng(DrawMod.RandyNumber.NextDouble()) * Math.Max(1, If(IList(i).IAttacker = 1, .Initiative, .InitiativeDef))
            End With
        Next
        Array.Sort(keys, order)
        For n = 0 To ICounter
            i = order(n)
            ' Checked at the individual's turn, since earlier fire this round may already have
            ' killed or routed it.
            If Active(i) AndAlso CanFire(i) Then
                IList(i).ILastAttackDone = 0
                ' Every individual that can fire makes at least one attack, even with Attacks 0.
                For k = 1 To Math.Max(1, game.Data.SFTypeObj(IList(i).ISFType).Attacks)
                    If Not Active(i) Then Exit For
                    best = -1
                    ' Makes FavTargetTries + 1 random picks and keeps the one with the highest
                    ' FavScore; ties keep the earlier pick, and FavTargetTries 0 means a single
                    ' plain random pick.
                    For tries = 0 To game.Data.SFTypeObj(IList(i).ISFType).FavTargetTries
                        t = PickTarget(i)
                        If t > -1 AndAlso (best = -1 OrElse FavScore(i, t) > FavScore(i, best)) Then best = t
                    Next
                    ' No enemy left to target ends this individual's attacks for the round.
                    If best = -1 Then Exit For
                    Attack(i, best, False)
                    IList(i).ILastAttackDone += 1
                    ' Counterattack by the target, unless ruled out.
                    If game.Data.RuleVar(807) < 1 AndAlso Active(best) AndAlso CanFire(best) AndAlso (IList(best).IAttacked <= MaxAttacked(best) Or game.Data.RuleVar(925) > 0) Then
                        Attack(best, i, True)
                    End If
                Next
            End If
        Next
        CheckEnd()
        custom.EndCombatCall(Me, game)
    End Sub

    ''' <summary>
    ''' A type limit of 0 or less means no limit (9999).
    ''' </summary>
    Private Function MaxAttacked(ByVal i As Integer) As Integer
        Dim m As Integer = game.Data.SFTypeObj(IList(i).ISFType).MaxAttacked
        If m < 1 Then m = 9999
        Return m
    End Function

    ''' <summary>
    ''' Scores by the attacker type's FavTarget value for the target type's UnitGroup.
    ''' </summary>
    Private Function FavScore(ByVal i As Integer, ByVal t As Integer) As Integer
        Return game.Data.SFTypeObj(IList(i).ISFType).FavTarget(game.Data.SFTypeObj(IList(t).ISFType).UnitGroup)
    End Function

    ''' <summary>
    ''' Uniform pick among active enemies still under their MaxAttacked; -1 when there is none.
    ''' </summary>
    Private Function PickTarget(ByVal i As Integer) As Integer
        Dim cand As New List(Of Integer)
        For t As Integer = 0 To ICounter
            If IList(t).IAttacker <> IList(i).IAttacker AndAlso Active(t) AndAlso IList(t).IAttacked < MaxAttacked(t) Then cand.Add(t)
        Next
        If cand.Count = 0 Then Return -1
        Return cand(DrawMod.RandyNumber.Next(0, cand.Count))
    End Function

    ''' <summary>Whether an individual takes part in the fire of this round.</summary>
    Private Function CanFire(ByVal i As Integer) As Boolean
        ' StartCombatRound and EndCombatRound of 0 put no limit on that end of the window.
        Dim sft As Integer = IList(i).ISFType
        With game.Data.SFTypeObj(sft)
            If .StartCombatRound > 0 And CombatRound < .StartCombatRound Then Return False
            If .EndCombatRound > 0 And CombatRound > .EndCombatRound Then Return False
        End With
        ' An individual whose whole unit has left the fight no longer fires.
        If UList(IList(i).IUlistNr).URetreat > 0 Then Return False
        If IsRanged() Then
            If IList(i).IAttacker = 1 Then
                ' Attackers in bombardment or artillery need an artillery range.
                If CombatType = 3 Or CombatType = 4 Then Return game.Data.SFTypeObj(sft).ArtRange > 0
                ' Attackers on air recon never fire; on strikes and bombing only types of Theater
                ' 2 do.
                Return CombatType <> 13 And game.Data.SFTypeObj(sft).Theater = 2
            End If
            ' Defenders answer air missions (flak) and, with RuleVar(142), artillery.
            If CombatType = 5 Or CombatType = 6 Or CombatType = 13 Then Return True
            ' Outside air missions, defenders fire back at artillery and bombardment only with
            ' RuleVar(142) and an artillery range of their own.
            Return game.Data.RuleVar(142) > 0 And game.Data.SFTypeObj(sft).ArtRange > 0
        End If
        Return True
    End Function

    ''' <summary>One attack of individual a on individual d; hit, then kill, retreat or pin.</summary>
    Private Sub Attack(ByVal a As Integer, ByVal d As Integer, ByVal isCounter As Boolean)
        Dim ta As Integer = IList(a).ISFType
        Dim td As Integer = IList(d).ISFType
        Dim gd As Integer = game.Data.SFTypeObj(td).UnitGroup
        Dim ga As Integer = game.Data.SFTypeObj(ta).UnitGroup
        Dim land As Integer = game.Data.MapObj(TargetMap).HexObj(TargetX, TargetY).LandscapeType
        Dim att, def As Single
        Dim s9 As String = ""
        ' Chooses the counterattack rules: RuleVar 103/104 when the hex is sea or the attacker's
        ' type has a theater above 0, else 101/102.
        Dim sea As Boolean = game.Data.LandscapeTypeObj(land).IsSea Or game.Data.SFTypeObj(ta).Theater > 0
        ' Counted before any check, so the target uses up one of its MaxAttacked even when the
        ' attack value turns out 0.
        IList(d).IAttacked += 1
        If game.Data.RuleVar(431) > 0 Then
            ' A ranged attacker stays unknown when it fires; any other attacker and every target
            ' become known this round.
            If IList(a).IvisibleFromRound > CombatRound And Not (IsRanged() And IList(a).IAttacker = 1) Then IList(a).IvisibleFromRound = CombatRound
            If IList(d).IvisibleFromRound > CombatRound Then IList(d).IvisibleFromRound = CombatRound
        End If
        With game.Data.SFTypeObj(ta)
            ' Attackers in artillery or bombardment use AttackArt, other attackers AttackPower and
            ' defenders AttackPowerDef, each indexed by the target's UnitGroup.
            If IsRanged() And IList(a).IAttacker = 1 And (CombatType = 3 Or CombatType = 4) Then
                att = .AttackArt(gd)
            ElseIf IList(a).IAttacker = 1 Then
                att = .AttackPower(gd)
            Else
                att = .AttackPowerDef(gd)
            End If
            ' Only attackers get the landscape combat modifier on their attack.
            If IList(a).IAttacker = 1 Then att *= .CombatModAtt(land)
        End With
        ' With no attack value the target is neither hit nor pinned.
        If att <= 0 Then Exit Sub
        ' Readiness, experience and the subformation's own modifiers.
        att *= Math.Max(0.1F, 1 - If(IList(a).IAttacker = 1, game.Data.RuleVar(106), game.Data.RuleVar(107)) * (100 - IList(a).IRdn) / 100)
        ' Experience 40 with RuleVar(877) 50 gives 1 + 0.4 x 0.5 = 1.2.
        att *= 1 + IList(a).IXp / 100.0F * (1 - game.Data.RuleVar(877) / 100)
        If IList(a).IAttacker = 1 Then att *= 1 + game.Data.SFObj(IList(a).ISFNr).OffMod / 100.0F Else att *= 1 + game.Data.SFObj(IList(a).ISFNr).DefMod / 100.0F
        If IList(a).IAttacker = 1 Then att *= 1 + concentricBonus
        ' A river between the attacker and the hex takes its AttackPenalty share off (times RuleVar 5 over a bridge).
        If IList(a).IAttacker = 1 And Not IsRanged() Then
            ' HexFacing gives the hexside of the target hex facing the attacker's hex; 0 means no
            ' side, so no river check, and sides 1 to 6 index RiverType and Bridge from 0.
            Dim f As Integer = game.HandyFunctionsObj.HexFacing(TargetX, TargetY, TargetMap, game.Data.UnitObj(IList(a).IUnr).X, game.Data.UnitObj(IList(a).IUnr).Y, game.Data.UnitObj(IList(a).IUnr).Map)
            Dim riv As Integer = If(f > 0, game.Data.MapObj(TargetMap).HexObj(TargetX, TargetY).RiverType(f - 1), -1)
            ' A penalty of 0.5 with a bridge and RuleVar(5) 0.5 gives 1 - 0.25 = 0.75; without a
            ' bridge, 0.5.
            If riv > -1 Then att *= 1 - game.Data.RiverTypeObj(riv).AttackPenalty(ga) * If(game.Data.MapObj(TargetMap).HexObj(TargetX, TargetY).Bridge(f - 1), game.Data.RuleVar(5), 1)
        End If
        ' The second rule of each pair (102 or 104) applies when a defender fires back, the first
        ' when an attacker does.
        If isCounter Then att *= game.Data.RuleVar(If(sea, 103, 101) + If(IList(a).IAttacker = 0, 1, 0))
        ' In a surprise attack, attacks on defenders are scaled by RuleVar(108) when it is set.
        If CombatType = 2 And IList(d).IAttacker = 0 And game.Data.RuleVar(108) > 0 Then att *= game.Data.RuleVar(108)
        ' The early-round penalties apply only when the custom call returns 100.
        If IList(a).IAttacker = 1 And Not IsRanged() And custom.IndividualCombatCall_HasNoEarlyCombatRoundPenalties(Me, game, a, d, isCounter, s9) = 100 Then
            If CombatRound = 1 And game.Data.RuleVar(316) > 0 Then att *= game.Data.RuleVar(316)
            If CombatRound = 2 And game.Data.RuleVar(317) > 0 Then att *= game.Data.RuleVar(317)
        End If
        If IList(a).IAttacker = 1 Then
            ' Attack options 1, 2 and 4 scale only attackers' fire; any other option leaves it at
            ' 1.
            If attackOption = 1 Then att *= 0.34F
            If attackOption = 2 Then att *= 0.5F
            If attackOption = 4 Then att *= 1.66F
        End If
        ' The average of the side's die and the unit's die gives 0.9 to 1.15; dice 3 and 5 average
        ' 4, giving 1.05.
        If game.Data.UncertaintyOn Then att *= 0.85F + 0.05F * (If(IList(a).IAttacker = 1, AttackerDice, DefenderDice) + UList(IList(a).IUlistNr).UDice) / 2
        ' The custom modder gets the final word on the attack value.
        att = custom.IndividualCombatCall_AttValModder(0, Me, game, a, d, isCounter, att, s9)
        ' Hitpoints of the target.
        If IList(d).IAttacker = 0 Then
            ' Defenders get hitpoints by the attacker's group, the landscape's defence modifier,
            ' entrenchment as a percentage from the custom code, and readiness under RuleVar(116),
            ' never below 0.1 of the value.
            def = game.Data.SFTypeObj(td).HitPointsDef(ga) * game.Data.SFTypeObj(td).CombatModDef(land)
            def *= 1 + custom.EntrenchModifier(Me, d, TargetX, TargetY, IList(d).IEntrench) / 100.0F
            def *= Math.Max(0.1F, 1 - game.Data.RuleVar(116) * (100 - IList(d).IRdn) / 100)
        Else
            def = game.Data.SFTypeObj(td).HitPoints(ga)
            ' Attackers as targets get the inverse of the option's fire scaling: 2.5, 1.66 or 0.5.
            If attackOption = 1 Then def *= 2.5F
            If attackOption = 2 Then def *= 1.66F
            If attackOption = 4 Then def *= 0.5F
        End If
        ' Experience raises hitpoints as it raises attack, with RuleVar(876) taking its share.
        def *= 1 + IList(d).IXp / 100.0F * (1 - game.Data.RuleVar(876) / 100)
        def = custom.IndividualCombatCall_DefValModder(0, Me, game, a, d, isCounter, def, s9)
        ' At least 1, so the hit roll always has a positive scale.
        If def < 1 Then def = 1
        ' Hit when the attack roll beats the hitpoint roll.
        If DrawMod.RandyNumber.NextDouble() * att <= DrawMod.RandyNumber.NextDouble() * def Then
            Pinned(d)
            Exit Sub
        End If
        Dim kill As Integer = game.Data.SFTypeObj(ta).KillPercent
        Dim retr As Integer = game.Data.SFTypeObj(ta).RetreatPercent
        ' A type with neither share set kills or routs 50/50 and never just pins.
        If kill + retr = 0 Then kill = 50 : retr = 50
        ' With kill 30 and retreat 40, rolls 0 to 29 kill, 30 to 69 rout and 70 to 99 pin.
        Dim r As Integer = DrawMod.RandyNumber.Next(0, 100)
        If r < kill Then
            IList(d).IKilled = CombatRound
            ' RuleVar 119, 120 and 121 are the experience scores for a kill, a rout and a pin.
            GiveXp(a, game.Data.RuleVar(119))
            Stat(a, d)
        ElseIf r < kill + retr Then
            DoRetreat(d)
            GiveXp(a, game.Data.RuleVar(120))
        Else
            Pinned(d)
            GiveXp(a, game.Data.RuleVar(121))
        End If
        ' Structural damage to a location in the hex.
        If IList(a).IAttacker = 1 AndAlso game.Data.SFTypeObj(ta).AntiStrucPts > 0 Then
            Dim loc As Integer = game.Data.MapObj(TargetMap).HexObj(TargetX, TargetY).Location
            If loc > -1 AndAlso game.Data.LocTypeObj(game.Data.LocObj(loc).Type).Invincible = False Then
                Dim dam As Integer = game.Data.SFTypeObj(ta).AntiStrucPts
                ' Airstrikes scale the damage by RuleVar(128); bombardment and other types deal
                ' their full AntiStrucPts.
                If CombatType = 5 Then dam = CInt(dam * game.Data.RuleVar(128))
                game.Data.LocObj(loc).StructuralPts = Math.Max(0, game.Data.LocObj(loc).StructuralPts - dam)
                custom.DoStructuralDamageCall(Me, game, dam)
            End If
        End If
    End Sub

    ''' <summary>
    ''' With 50 points, experience 20 and a maximum of 100, the gain is 5 x 0.8 = 4; the result is
    ''' capped at RuleVar(81) after the custom modifier.
    ''' </summary>
    Private Sub GiveXp(ByVal i As Integer, ByVal pts As Single)
        ' Score points are tenths of an XP point, growing slower towards the maximum (RuleVar 81).
        Dim gain As Integer = CInt(pts / 10 * (1 - IList(i).IXp / Math.Max(1, game.Data.RuleVar(81))))
        IList(i).IXp = CInt(Math.Min(game.Data.RuleVar(81), IList(i).IXp + custom.IndividualXPMod(Me, i, gain, IList(i).ISFNr)))
    End Sub

    ''' <summary>
    ''' Counts a kill for the killer's regime and a loss for the victim's regime, in arrays indexed
    ''' by subformation type and game round.
    ''' </summary>
    Private Sub Stat(ByVal a As Integer, ByVal d As Integer)
        Dim ra As Integer = game.Data.UnitObj(IList(a).IUnr).Regime
        Dim rd As Integer = game.Data.UnitObj(IList(d).IUnr).Regime
        ' The per-round statistics exist once the regime has columns for this round.
        If IsNothing(game.Data.RegimeObj(ra).SKills) OrElse IsNothing(game.Data.RegimeObj(rd).SLoss) Then Exit Sub
        ' Only the loser's SLoss bounds are compared with the type and round.
        If game.Data.RegimeObj(rd).SLoss.GetUpperBound(1) < game.Data.Round Or game.Data.RegimeObj(rd).SLoss.GetUpperBound(0) < IList(d).ISFType Then Exit Sub
        game.Data.RegimeObj(ra).SKills(IList(d).ISFType, game.Data.Round) += 1
        game.Data.RegimeObj(rd).SLoss(IList(d).ISFType, game.Data.Round) += 1
    End Sub

    ''' <summary>
    ''' A hit that neither kills nor routs: readiness, morale and entrenchment drop by a tenth of
    ''' the pinned percentages (RuleVar 123, 125, 127), since an individual can be pinned often.
    ''' </summary>
    Private Sub Pinned(ByVal d As Integer)
        ' Readiness 80 with RuleVar(123) 50 loses 80 x 0.5 / 10 = 4; small values round to no
        ' loss.
        IList(d).IRdn -= CInt(IList(d).IRdn * game.Data.RuleVar(123) / 100 / 10)
        ' The morale loss passes through the custom modifier before it is taken off.
        IList(d).IMor -= custom.IndividualMORMod(Me, d, CInt(IList(d).IMor * game.Data.RuleVar(125) / 100 / 10), IList(d).ISFNr)
        IList(d).IEntrench -= CInt(IList(d).IEntrench * game.Data.RuleVar(127) / 100 / 10)
    End Sub

    ''' <summary>The target falls back: orderly, in panic (RuleVar 70) or it capitulates.</summary>
    Private Sub DoRetreat(ByVal d As Integer)
        With IList(d)
            ' Marks the round of retreat, so Active is False from here on.
            .IRetreat = CombatRound
            .IRetreatMode = 1
            .IRdn -= CInt(.IRdn * game.Data.RuleVar(122) / 100)
            .IMor -= custom.IndividualMORMod(Me, d, CInt(.IMor * game.Data.RuleVar(124) / 100), .ISFNr)
            .IEntrench -= CInt(.IEntrench * game.Data.RuleVar(126) / 100)
            Dim s9 As String = ""
            ' The panic chance is RuleVar(70) times the lost morale share: 0.5 with morale 40
            ' gives 0.3; a custom result of 1 or more prevents it.
            If DrawMod.RandyNumber.NextDouble() < game.Data.RuleVar(70) * (100 - .IMor) / 100 AndAlso custom.UnitCombatCall_AvoidPanic(game, .IUnr, s9) < 1 Then
                .IRetreatMode = 5
                .IBroken = True
                .IMor -= CInt(.IMor * game.Data.RuleVar(129) / 100)
            End If
            ' Surrender needs RuleVar(301), morale at or below RuleVar(37) and readiness under
            ' RuleVar(301); then its chance is 1 - readiness / RuleVar(301), so readiness 20
            ' against 50 gives 60%.
            If game.Data.RuleVar(301) > 0 AndAlso .IMor <= game.Data.RuleVar(37) AndAlso .IRdn < game.Data.RuleVar(301) AndAlso DrawMod.RandyNumber.NextDouble() > .IRdn / game.Data.RuleVar(301) Then
                .ICapitulate = True
            End If
        End With
    End Sub

    ''' <summary>
    ''' After a round: attacker units retreat at their loss threshold or when out of AP, units are
    ''' marked dead, broken or retreated, and the battle ends when one side is out of the fight.
    ''' </summary>
    Private Sub CheckEnd()
        Dim u, i, total, lost, broken, alive As Integer
        ' Share of a unit's troops, in percent, that an attacker may lose before it stops.
        Dim threshold As Integer = 50
        If attackOption = 1 Then threshold = 10
        If attackOption = 2 Then threshold = 25
        If attackOption = 4 Then threshold = 75
        For u = 0 To UCounter
            total = 0 : lost = 0 : broken = 0 : alive = 0
            ' Lost counts every inactive troop (killed, routed or surrendered); alive counts all
            ' not killed or surrendered, so routed troops stay alive.
            For i = 0 To ICounter
                If IList(i).IUlistNr = u Then
                    total += 1
                    If Not Active(i) Then lost += 1
                    If IList(i).IBroken Then broken += 1
                    If IList(i).IKilled = 0 And Not IList(i).ICapitulate Then alive += 1
                End If
            Next
            ' Set again every round; a unit once marked stays marked.
            If alive = 0 And total > 0 Then UList(u).UDead = 1
            If UList(u).URetreat = 0 Then
                ' Ranged missions other than all-AP ones charge no AP and never stop for losses.
                If UList(u).Uattacker = 1 And (Not IsRanged() Or FightsAllAp()) Then
                    UList(u).UApSpend += 10
                    ' With 20 troops, 9 lost (45%) goes on and 10 lost (50%) stops at the default
                    ' threshold.
                    If total > 0 AndAlso lost * 100 / total >= threshold Then
                        StopUnit(u, 1)
                    ElseIf game.HandyFunctionsObj.GetLowestAp(UList(u).UNr, False) - UList(u).UApSpend <= 0 Then
                        StopUnit(u, 2)
                    End If
                ElseIf alive > 0 And lost = total Then
                    UList(u).URetreat = CombatRound
                    UList(u).URetreatMode = 1
                End If
                ' Six alive with four panicked breaks the unit (8 > 6); with none alive it never
                ' breaks.
                If broken * 2 > alive And alive > 0 Then UList(u).UBreaks = True : UList(u).URetreatMode = 5 : UList(u).URetreat = CombatRound
            End If
        Next
        Dim attIn, defIn As Integer
        ' Attackers count only if they still can fire; any active defender counts, even one that
        ' cannot fire.
        For i = 0 To ICounter
            If Active(i) Then
                If IList(i).IAttacker = 1 Then
                    If CanFireSide(i) Then attIn += 1
                Else
                    defIn += 1
                End If
            End If
        Next
        Dim lastRound As Integer = custom.AlterCombatLastRound(Me)
        ' A negative custom result falls back to 2, 4 or 99 rounds by attack option.
        If lastRound < 0 Then lastRound = If(attackOption = 1, 2, If(attackOption = 2, 4, 99))
        ' Ranged missions override any of these: one round, RuleVar(428) rounds for intercept
        ' fire, or up to 99 when all AP is spent.
        If IsRanged() Then
            lastRound = 1
            If InterceptFire Then lastRound = Math.Max(1, CInt(game.Data.RuleVar(428)))
            If FightsAllAp() Then lastRound = 99
        End If
        ' Order matters: a defence with no one left is an attacker win even if the attackers are
        ' out as well; a ranged mission that reaches its last round counts as held.
        If defIn = 0 Then
            BattleEnded = 1
        ElseIf attIn = 0 Then
            BattleEnded = 2
        ElseIf CombatRound >= lastRound Then
            BattleEnded = If(IsRanged(), 2, 3)
        End If
        If BattleEnded > 0 Then
            ' With the battle over, the retreats under way are complete (a stop for lack of AP is none).
            For i = 0 To ICounter
                ' Only with an attacker win, and only for attackers still fighting.
                If BattleEnded = 1 And IList(i).IAttacker = 1 And Active(i) Then IList(i).IBreakTrough = 1
                If IList(i).IRetreat > 0 And IList(i).IRetreatMode <> 2 And IList(i).IKilled = 0 And Not IList(i).ICapitulate Then IList(i).IRetreated = 1
            Next
            For u = 0 To UCounter
                If UList(u).URetreat > 0 And UList(u).URetreatMode <> 2 Then UList(u).URetreated = 1
            Next
            ' Losses count killed and surrendered troops.
            game.EditObj.CombatOneSentence = "Attacker lost " & Losses(1).ToString & ", defender lost " & Losses(0).ToString & " troops."
        End If
    End Sub

    ''' <summary>Bombing, and airstrikes under RuleVar(341), go on until the AP are used up.</summary>
    Private Function FightsAllAp() As Boolean
        ' These missions spend AP per round like close combat and take part in the loss and AP
        ' checks of CheckEnd.
        Return CombatType = 6 Or (CombatType = 5 And game.Data.RuleVar(341) > 0)
    End Function

    ''' <summary>
    ''' Used only in the end check, so a ranged attacker that may not fire does not keep a battle
    ''' going.
    ''' </summary>
    Private Function CanFireSide(ByVal i As Integer) As Boolean
        If UList(IList(i).IUlistNr).URetreat > 0 Then Return False
        If IsRanged() Then Return CanFire(i)
        Return True
    End Function

    ''' <summary>
    ''' Marks the unit and its still-active troops with the same round and mode; troops already out
    ''' keep their own.
    ''' </summary>
    Private Sub StopUnit(ByVal u As Integer, ByVal mode As Integer)
        UList(u).URetreat = CombatRound
        UList(u).URetreatMode = mode
        For i As Integer = 0 To ICounter
            If IList(i).IUlistNr = u AndAlso Active(i) Then
                IList(i).IRetreat = CombatRound
                IList(i).IRetreatMode = mode
            End If
        Next
    End Sub

    ''' <summary>
    ''' Counts killed and surrendered troops of one side.
    ''' </summary>
    Private Function Losses(ByVal side As Integer) As Integer
        Dim n As Integer
        For i As Integer = 0 To ICounter
            If IList(i).IAttacker = side And (IList(i).IKilled > 0 Or IList(i).ICapitulate) Then n += 1
        Next
        Return n
    End Function

    ''' <summary>
    ''' Writes the battle into the game once: survivors' readiness, morale, experience and
    ''' entrenchment back into their subformations, dead troops removed, beaten defenders retreat
    ''' (or are lost when they cannot), and a won land attack takes the hex.
    ''' </summary>
    Public Sub EndBattle()
        Dim i, u, sf, n, k As Integer
        ' The flag is set before the simulation check, so a simulated battle is also finished only
        ' once.
        If resultsApplied Then Exit Sub
        resultsApplied = True
        ' A battle ended early counts as a standoff.
        If BattleEnded = 0 Then BattleEnded = 3
        ' A simulation returns here and writes nothing into the game.
        If simulation Then Exit Sub
        custom.EndBattleCall(Me, game)
        ' RuleVar(955) holds the ID of a string list that receives two rows per battle, k 0 for
        ' the defender and 1 for the attacker.
        If game.Data.RuleVar(955) > 0 Then
            Dim ana As New CombatAnalysis(game)
            ana.analyse(True, True)
            Dim sl As Integer = game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(955)))
            If sl > -1 Then
                For k = 0 To 1
                    ' Per side: round, hex, regimes, outcome, side, killed, retreated, holding.
                    game.Data.StringListObj(sl).AddRowWithData(game.Data.Round.ToString, TargetX.ToString, TargetY.ToString, AttackerRegime.ToString, DefenderRegime.ToString, BattleEnded.ToString, k.ToString, ana.stats(k, 40, 4).ToString, ana.stats(k, 40, 1).ToString, ana.stats(k, 40, 6).ToString, "", "", "", "", "", "", "", "", "", "", "")
                Next
            End If
        End If
        ' The hex remembers this turn's attacks on it (stack points unless RuleVar 859, and the AP
        ' penalty of RuleVar 325 per round fought with 100 stack points, at most 10 times it) and
        ' the power points each side lost and killed there.
        Dim stack As Integer
        Dim lost(1) As Integer
        ' Only attacker units count: artillery stack points for artillery and bombardment, air
        ' stack points for other ranged missions, normal ones otherwise.
        For u = 0 To UCounter
            If UList(u).Uattacker = 1 Then
                If CombatType = 3 Or CombatType = 4 Then
                    stack += game.HandyFunctionsObj.GetUnitartStackPts(UList(u).UNr)
                ElseIf IsRanged() Then
                    stack += game.HandyFunctionsObj.GetUnitairStackPts(UList(u).UNr)
                Else
                    stack += game.HandyFunctionsObj.GetUnitStackPts(UList(u).UNr)
                End If
            End If
        Next
        ' lost(0) holds the defender's lost power points, lost(1) the attacker's, as IAttacker
        ' indexes the array.
        For i = 0 To ICounter
            If IList(i).IKilled > 0 Or IList(i).ICapitulate Then lost(IList(i).IAttacker) += game.Data.SFTypeObj(IList(i).ISFType).PowerPts
        Next
        With game.Data.MapObj(TargetMap).HexObj(TargetX, TargetY)
            ' RuleVar(859) of 1 or more stops the stack counting; the penalty, losses and kills
            ' are still recorded.
            If game.Data.RuleVar(859) < 1 Then
                If CombatType = 3 Or CombatType = 4 Then
                    .BattleStackArt(AttackerRegime) += stack
                ElseIf IsRanged() Then
                    .BattleStackAir(AttackerRegime) += stack
                Else
                    .BattleStack(AttackerRegime) += stack
                End If
            End If
            ' RuleVar(325) of 2, three rounds and 50 stack points add 3, up to a total of 20.
            If Not IsRanged() Then .BattlePenalty(AttackerRegime) = CInt(Math.Min(10 * game.Data.RuleVar(325), .BattlePenalty(AttackerRegime) + game.Data.RuleVar(325) * CombatRound * stack / 100))
            ' What one side lost is what the other killed, so each value is written to both
            ' regimes.
            .PowerPointsLost(AttackerRegime) += lost(1)
            .PowerPointsKilled(AttackerRegime) += lost(0)
            If DefenderRegime > -1 Then
                .PowerPointsLost(DefenderRegime) += lost(0)
                .PowerPointsKilled(DefenderRegime) += lost(1)
            End If
        End With
        ' Survivors' averages back into the subformations.
        Dim done As New List(Of Integer)
        ' Each subformation is done once, at its first individual; AddUnit adds all of a
        ' subformation's individuals together, so scanning from i finds all of them.
        For i = 0 To ICounter
            sf = IList(i).ISFNr
            If Not done.Contains(sf) Then
                done.Add(sf)
                Dim cnt, dead, rdn, mor, xp, ent As Integer
                cnt = 0 : dead = 0 : rdn = 0 : mor = 0 : xp = 0 : ent = 0
                For k = i To ICounter
                    If IList(k).ISFNr = sf Then
                        If IList(k).IKilled > 0 Or IList(k).ICapitulate Then
                            dead += 1
                        Else
                            cnt += 1 : rdn += IList(k).IRdn : mor += IList(k).IMor : xp += IList(k).IXp : ent += IList(k).IEntrench
                        End If
                    End If
                Next
                ' Killed and surrendered troops leave the quantity; routed ones stay.
                game.Data.SFObj(sf).Qty -= dead
                ' Without survivors the subformation keeps its old values; CInt rounds the
                ' averages to whole numbers.
                If cnt > 0 Then
                    game.Data.SFObj(sf).Rdn = Math.Max(0, CInt(rdn / cnt))
                    game.Data.SFObj(sf).Mor = Math.Max(0, CInt(mor / cnt))
                    game.Data.SFObj(sf).Xp = CInt(xp / cnt)
                    game.Data.SFObj(sf).CurrentEntrench = Math.Max(0, CInt(ent / cnt))
                End If
            End If
        Next
        ' Attackers spend their AP and are marked as having attacked.
        For u = 0 To UCounter
            ' Attackers that stopped or were beaten are also marked and pay AP.
            If UList(u).Uattacker = 1 Then
                game.Data.UnitObj(UList(u).UNr).DidAttack = True
                For k = 0 To game.Data.UnitObj(UList(u).UNr).SFCount
                    sf = game.Data.UnitObj(UList(u).UNr).SFList(k)
                    ' Ranged missions use up all AP; others pay the rounds counted in UApSpend,
                    ' never going below 0.
                    game.Data.SFObj(sf).Ap = Math.Max(0, game.Data.SFObj(sf).Ap - If(IsRanged(), game.Data.SFObj(sf).Ap, UList(u).UApSpend))
                Next
            End If
        Next
        ' Only close combat on land takes the hex; naval and ranged battles never do.
        Dim land As Boolean = Not IsRanged() And CombatType <> 10
        ' A won land attack: beaten defenders retreat, attackers move in and take the hex.
        If BattleEnded = 1 And land Then
            For u = 0 To UCounter
                ' A defender with nowhere to go loses all its troops through KillAll, which the
                ' removal below then deletes.
                If UList(u).Uattacker = 0 And UList(u).UDead = 0 Then
                    If RetreatUnit(UList(u).UNr) Then UList(u).URetreated = 1 Else KillAll(u)
                End If
            Next
            ' The hex changes owner only on land, while the winning attackers move in even on sea.
            If game.Data.LandscapeTypeObj(game.Data.MapObj(TargetMap).HexObj(TargetX, TargetY).LandscapeType).IsSea = False Then TakeHex()
            For u = 0 To UCounter
                ' Attackers that stopped or fell back stay where they are.
                If UList(u).Uattacker = 1 And UList(u).URetreat = 0 And UList(u).UDead = 0 Then MoveUnit(UList(u).UNr, TargetX, TargetY)
            Next
        End If
        ' Dead subformations (highest number first, removal renumbers) and empty units.
        Dim sfs As New List(Of Integer)
        ' Collects each emptied subformation once, including those emptied by KillAll.
        For i = 0 To ICounter
            If Not sfs.Contains(IList(i).ISFNr) AndAlso game.Data.SFObj(IList(i).ISFNr).Qty < 1 Then sfs.Add(IList(i).ISFNr)
        Next
        sfs.Sort()
        For n = sfs.Count - 1 To 0 Step -1
            game.Data.RemoveSF(sfs(n))
        Next
        Dim units As New List(Of Integer)
        For u = 0 To UCounter
            ' A unit with no subformations left is removed and marked dead.
            If game.Data.UnitObj(UList(u).UNr).SFCount < 0 Then units.Add(UList(u).UNr) : UList(u).UDead = 1
        Next
        units.Sort()
        For n = units.Count - 1 To 0 Step -1
            ' The custom code sees the unit before it is removed, highest number first as with
            ' subformations.
            custom.UnitLost(Me, game, units(n))
            game.Data.RemoveUnit(units(n), game)
        Next
        ' Air recon gives the attacker full information on the hex.
        If CombatType = 13 Then
            ' The attacker's recon on the hex is raised to at least RuleVar(56), never lowered.
            game.Data.MapObj(TargetMap).HexObj(TargetX, TargetY).ReconPts(AttackerRegime) = Math.Max(game.Data.MapObj(TargetMap).HexObj(TargetX, TargetY).ReconPts(AttackerRegime), CInt(game.Data.RuleVar(56)))
            ' MaxRecon is raised only when the attacker is the regime whose turn it is.
            If AttackerRegime = game.Data.Turn Then game.Data.MapObj(TargetMap).HexObj(TargetX, TargetY).MaxRecon = Math.Max(game.Data.MapObj(TargetMap).HexObj(TargetX, TargetY).MaxRecon, CInt(game.Data.RuleVar(56)))
        End If
        ' History is written for the regime on turn, or for any attacker when Init allowed it.
        If allowHistory Or AttackerRegime = game.Data.Turn Then
            game.Data.StepNr += 1
            game.HandyFunctionsObj.HistoryAddHex(TargetX, TargetY, TargetMap, AttackerRegime, CombatType, -1, -1, Nothing, -1, game.EditObj.CombatOneSentence, -1, -1, False, "", "")
        End If
    End Sub

    ''' <summary>
    ''' The attacker takes the hex as a move into it does (ProcessingClass.ExecuteMovement): with
    ''' RuleVar(840) it goes back to an allied original owner, else to the attacker's uber regime
    ''' or the attacker; a location loses its HQ and production.
    ''' </summary>
    Private Sub TakeHex()
        ' h is changed in place, so the changes below land in the map's hex.
        Dim h As HexClass = game.Data.MapObj(TargetMap).HexObj(TargetX, TargetY)
        ' A hex the attacker already owns is left as it is, location included.
        If h.Regime = AttackerRegime Then Exit Sub
        ' UList(0) is the first attacker, since Init adds all attackers before any defender; its
        ' position is passed as the mover's.
        game.HandyFunctionsObj.UnitCausesHexOwnershipChange(AttackerRegime, TargetX, TargetY, game.Data.UnitObj(UList(0).UNr).X, game.Data.UnitObj(UList(0).UNr).Y)
        ' With RuleVar(840) set to 1 and an original owner allied to the attacker, the hex goes to
        ' that owner, and the LastReg entry of the regime that held it records that owner.
        If game.Data.RuleVar(840) = 1 And h.OrigOwner > -1 AndAlso game.HandyFunctionsObj.IsAlliedOrSelf(AttackerRegime, h.OrigOwner, False) Then
            h.LastReg(h.Regime) = h.OrigOwner
            h.Regime = h.OrigOwner
        Else
            ' A regime with an uber regime takes the hex for that regime.
            h.Regime = If(game.Data.RegimeObj(AttackerRegime).UberRegime > -1, game.Data.RegimeObj(AttackerRegime).UberRegime, AttackerRegime)
            If h.FuzzyBlock = 1 Then h.FuzzyBlock = 2
        End If
        ' Only a hex with a location loses HQ and production.
        If h.Location > -1 Then
            With game.Data.LocObj(h.Location)
                .HQ = -1
                For i As Integer = 0 To 3
                    .Production(i) = -1 : .ProdPercent(i) = 0 : .ProdPointRemainder(i) = 0
                Next
                ' RuleVar(898) wrecks the location when it changes hands.
                If game.Data.RuleVar(898) > 0 Then .StructuralPts = 0
                ' A type with AutoProd restarts that production at 100% in the first slot.
                If game.Data.LocTypeObj(.Type).AutoProd > -1 Then
                    .Production(0) = game.Data.LocTypeObj(.Type).AutoProd
                    .ProdPercent(0) = 100
                    game.HandyFunctionsObj.UpgradeProduction(h.Location)
                End If
            End With
            ' Production forecasts are rebuilt after the location's production changed.
            game.ProcessingObj.LocationProductionPrognosis()
        End If
    End Sub

    ''' <summary>
    ''' Sets every subformation to quantity 0; EndBattle's removal step then deletes them and the
    ''' empty unit.
    ''' </summary>
    Private Sub KillAll(ByVal u As Integer)
        For k As Integer = 0 To game.Data.UnitObj(UList(u).UNr).SFCount
            game.Data.SFObj(game.Data.UnitObj(UList(u).UNr).SFList(k)).Qty = 0
        Next
        UList(u).UDead = 1
    End Sub

    ''' <summary>Moves a beaten unit to a neighbouring land hex without enemies; False if none.</summary>
    Private Function RetreatUnit(ByVal unr As Integer) As Boolean
        ' Friendly land means any neighbour not held by a hostile regime and with no hostile units
        ' on it.
        Dim reg As Integer = game.Data.UnitObj(unr).Regime
        ' Neighbours are tried in order 1 to 6 and the first suitable one is taken.
        For k As Integer = 1 To 6
            Dim n As Coordinate = game.HandyFunctionsObj.HexNeighbour(TargetX, TargetY, TargetMap, k)
            If n.onmap Then
                With game.Data.MapObj(n.map).HexObj(n.x, n.y)
                    If game.Data.LandscapeTypeObj(.LandscapeType).IsSea = False AndAlso Not game.HandyFunctionsObj.IsHostileNotSelf(reg, .Regime) AndAlso Not game.HandyFunctionsObj.HasHostileUnits(reg, n.x, n.y, n.map) Then
                        MoveUnit(unr, n.x, n.y)
                        Return True
                    End If
                End With
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Used both for attackers moving in and for defenders falling back.
    ''' </summary>
    Private Sub MoveUnit(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer)
        With game.Data.UnitObj(unr)
            ' Moving onto the hex the unit already stands on changes nothing.
            If .X = x And .Y = y Then Exit Sub
            Dim xold As Integer = .X, yold As Integer = .Y, mapold As Integer = .Map
            game.Data.MapObj(.Map).HexObj(.X, .Y).RemoveUnitFromList(unr)
            ' The unit always ends on TargetMap; only x and y are passed in.
            .X = x : .Y = y : .Map = TargetMap
            game.Data.MapObj(TargetMap).HexObj(x, y).AddUnitToList(unr)
            ' Recon and zones of control are updated for both the hex left and the hex entered.
            game.HandyFunctionsObj.SetHexReconAndZOCUnitMoves(xold, yold, mapold, x, y, TargetMap, .Regime, unr, True, True, True, 0)
        End With
    End Sub
End Class
