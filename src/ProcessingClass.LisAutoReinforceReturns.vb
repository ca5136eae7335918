' Returns SF entries from the current regime's units to an HQ of historical Type 8 (an SHQ),
' paying LIS points for each move. When normal is set this is a plain transfer; when swappy is set
' it is an exchange for one of the SHQ's SFs. Each pass first builds per-unit tempRequestItems
' (reinforcement types and counts to give back) and tempMaxItems (per-type ceilings). It then
' collects the SHQs and gives each subordinate a predicted map of reachable hexes with pickup
' trajectories. A transfer loop raises a percentage cap up to 100 and, per SHQ, walks its chain
' moving one SF at a time while budget, trajectory and request counts allow; these UnitObj temp
' fields must be filled in that order.
Option Strict Off
Option Explicit On

Partial Public Class ProcessingClass

    ''' <summary>
    ''' normal runs both passes: pass 1 is rule-driven, and pass 2 also returns surplus over the
    ''' template unit. swappy runs pass 1 only. If both are False no pass runs, yet the log is still
    ''' written and LIS_SetNetwork still called. If both are True, both passes run; swappy wins
    ''' wherever it is tested first (rule flags, cost, transfers), while request logging follows
    ''' normal.
    ''' </summary>
    Sub LIS_UnitAutoReinforceReturns(ByVal normal As Boolean, ByVal swappy As Boolean)
        Dim a As Integer
        Dim b As Integer
        Dim c As Integer
        Dim e As Integer
        Dim f As Integer
        Dim g As Integer
        Dim h As Integer
        Dim i As Integer
        Dim j As Integer
        Dim m As Integer
        Dim n As Integer
        Dim o As Integer
        Dim p As Integer
        Dim q As Integer
        Dim r As Integer
        Dim s As Boolean
        Dim t As Integer
        Dim u As Boolean
        Dim v As Integer
        Dim w As Integer

        Dim x As Integer
        Dim y As Integer
        Dim z As Integer
        Dim aa As Boolean
        Dim ab As Boolean
        Dim ac As Boolean
        Dim ad As Boolean
        Dim ae As Integer
        Dim af As Integer
        Dim ag As Integer
        Dim ah As Integer
        Dim ai As Integer
        Dim aj As Integer
        Dim ak As Integer
        Dim al As Integer
        Dim am As Integer
        Dim an As SimpleList
        Dim ao As Integer
        Dim ap As Boolean
        Dim aq As Integer
        Dim ar As Integer
        Dim aw As Integer
        Dim ax As Boolean
        Dim ay As Integer
        Dim az As Integer
        Dim ba As Integer
        Dim bb As Integer
        Dim bc As Coordinate
        Dim bd As Integer
        Dim be1 As Boolean
        Dim bf As Integer
        Dim be As Boolean
        Dim bd1 As Integer
        Dim bg As Boolean
        Dim bh As Coordinate
        Dim bi As SimpleList
        Dim bj As SimpleList
        Dim bk As SimpleList
        Dim bl As CoordList
        Dim bm As Integer
        Dim bn As Integer
        Dim bo As Boolean
        Dim bp As Integer
        Dim bq As Integer
        Dim br As SimpleList
        Dim bs As Integer
        Dim bt As Integer
        Dim bu As Integer
        Dim bv As Integer
        Dim b0 As String
        Dim bx As Integer
        Dim by As Integer
        Dim bz As Integer
        Dim ca As Integer
        Dim cb As Integer
        Dim cc As Integer
        Dim cd As Integer
        Dim ce As Integer
        Dim cf As Integer
        Dim cg As Integer
        Dim ch As Integer
        Dim ci As Integer
        Dim cf0 As String
        Dim cj As Integer
        Dim ck As Integer

        ' Step by which the cap a rises each superloop round: 20, 40, 60, 80, 100, so five rounds
        ' run per pass.
        t = 20
        Dim um As Integer
        a = 0
        ' Regime id of the side whose turn it is; it keys the rule string list, while unit
        ' ownership is tested against game.Data.Turn directly.
        ag = game.Data.RegimeObj(game.Data.Turn).id

        ' Resolved once: the string list whose id is stored in rule variable 412. Its column 2,
        ' looked up by regime id and SF type id, gives the category af that decides whether an SF
        ' may be returned in pass 1.
        Dim rulevar0412 As Integer = game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(412)))

        ' Starts a fresh process log for this run; AddPLog entries from both passes are written
        ' out once at the end.
        plogcounter = -1
        Call AddPLog("LIS_AutoReinforceRETURNS")
        Call AddPLog("")

        ' y is the pass number. Pass 1 returns SFs the rule categories allow; pass 2 returns
        ' everything above the template unit's strength. Several checks below branch on y.
        For y = 1 To 2

            ' Swappy exchanges are limited to pass 1; normal runs both passes.
            Dim domyloop As Boolean = False
            If normal = True Then domyloop = True
            If swappy = True And y = 1 Then domyloop = True
            If domyloop = True Then

                If normal = True Then AddPLog("NORMAL PHASE " & y.ToString)
                If swappy = True Then AddPLog("SWAPPY PHASE " & y.ToString)
                AddPLog("")

                'loop units
                For f = 0 To game.Data.UnitCounter

                    ' Cleared for every unit, owned or not, so requests left from the previous
                    ' pass cannot be acted on. The transfer loop reads these lists for every unit
                    ' in an SHQ chain.
                    game.Data.UnitObj(f).tempRequestItems = New SimpleList
                    game.Data.UnitObj(f).tempMaxItems = New SimpleList

                    'check if owner, if unit is activated for LIS and if it is no battlegroup
                    If game.Data.UnitObj(f).Regime = game.Data.Turn And game.Data.UnitObj(f).PreDef = -1 And game.HandyFunctionsObj.LIS_AutoReinforceRulesValid(f) = True And (game.HandyFunctionsObj.CheckIsBattlegroup(f) = False Or game.Data.UnitObj(f).SOReplacementPercent = 0) Then

                        c = game.Data.UnitObj(f).Historical
                        ' An HQ whose historical TempVar1 is 1 is skipped in normal mode only; in
                        ' swappy mode it can still return SFs.
                        If c > -1 Then If game.Data.UnitObj(f).IsHQ = True And game.Data.HistoricalUnitObj(c).TempVar1 = 1 Then If normal = True Then c = -1
                        'check if substreagths are opertional first
                        If c > -1 Then
                            ' Only units whose historical variable 11 is below 1 build requests;
                            ' others keep the empty lists set above, so the transfer loop finds
                            ' nothing to move for them.
                            If game.Data.HistoricalUnitObj(c).GiveHisVarValue(11) < 1 Then

                                ' The first subpart of the historical unit gives the template: z
                                ' is its predefined unit, whose SFs define the strength the unit
                                ' keeps in pass 2. When z is -1 both lists stay empty and nothing
                                ' is requested.
                                x = game.Data.HistoricalUnitObj(c).SubParts(0)
                                z = game.HandyFunctionsObj.GetPreDef(x)

                                'get parent
                                aq = -1
                                ' aq ends as the nearest of the first two HQ levels whose
                                ' historical Type is 8 or more, or -1. It only receives the code
                                ' 18 request log here; the actual receiver is chosen per SHQ
                                ' later.
                                If game.Data.UnitObj(f).HQ > -1 Then aq = game.Data.UnitObj(f).HQ
                                If aq > -1 Then
                                    If game.Data.HistoricalUnitObj(game.Data.UnitObj(aq).Historical).Type < 8 Then
                                        If game.Data.UnitObj(aq).HQ > -1 Then
                                            aq = game.Data.UnitObj(aq).HQ
                                            If game.Data.HistoricalUnitObj(game.Data.UnitObj(aq).Historical).Type < 8 Then aq = -1
                                        Else
                                            aq = -1
                                        End If
                                    End If
                                End If

                                ' bk collects returnable quantities per reinforcement type and bi
                                ' the ceiling per type, counting ReinforcementType2 too. bj holds
                                ' the template quantities in pass 2 and is then reused for the
                                ' final request list.
                                bj = New SimpleList
                                bi = New SimpleList
                                bk = New SimpleList

                                r = game.Data.UnitObj(f).Historical

                                'rules
                                aa = False
                                ab = False
                                ac = False
                                ad = False
                                'add rules
                                If r > -1 Then
                                    ' Flags aa..ad mirror historical variables 42..45. In swappy
                                    ' mode a flag is set when the variable is anything but 1; in
                                    ' normal mode it is set when the variable is 1 or less. So a
                                    ' value of 1 sets it only in normal mode, values above 1 only
                                    ' in swappy mode, and 0 or less in both.
                                    If swappy = True Then
                                        If game.Data.HistoricalUnitObj(r).GiveHisVarValue(42) <> 1 Then aa = True
                                        If game.Data.HistoricalUnitObj(r).GiveHisVarValue(43) <> 1 Then ab = True
                                        If game.Data.HistoricalUnitObj(r).GiveHisVarValue(44) <> 1 Then ac = True
                                        If game.Data.HistoricalUnitObj(r).GiveHisVarValue(45) <> 1 Then ad = True

                                    ElseIf normal = True Then
                                        If game.Data.HistoricalUnitObj(r).GiveHisVarValue(42) <= 1 Then aa = True
                                        If game.Data.HistoricalUnitObj(r).GiveHisVarValue(43) <= 1 Then ab = True
                                        If game.Data.HistoricalUnitObj(r).GiveHisVarValue(44) <= 1 Then ac = True
                                        If game.Data.HistoricalUnitObj(r).GiveHisVarValue(45) <= 1 Then ad = True
                                    End If
                                End If

                                'subunit 1 reinf types
                                If z > -1 Then
                                    For p = 0 To game.Data.UnitObj(f).SFCount
                                        aj = game.Data.UnitObj(f).SFList(p)
                                        al = game.Data.SFObj(aj).Type
                                        ah = game.Data.SFTypeObj(al).ReinforcementType
                                        ai = game.Data.SFTypeObj(al).ReinforcementType2
                                        ae = game.Data.SFObj(aj).Qty
                                        ' af is the rule category of this SF type for the current
                                        ' regime; the stored text goes through CInt, so it must be
                                        ' numeric.
                                        af = CInt(game.Data.StringListObj(rulevar0412).GetData2(1, ag, 0, game.Data.SFTypeObj(al).Id, 2))

                                        'adjust rtypes with rules
                                        u = False
                                        ' Pass 2 counts every SF. Pass 1 counts category 1 always,
                                        ' and categories 2..5 only while the matching flag aa..ad
                                        ' is False; any other category is left out. Example: af=3
                                        ' in normal mode with variable 43 = 0 sets ab, so that SF
                                        ' is kept.
                                        If y = 2 Then u = True
                                        If y = 1 And af = 1 Then u = True
                                        If y = 1 And af = 2 And aa = False Then u = True
                                        If y = 1 And af = 3 And ab = False Then u = True
                                        If y = 1 And af = 4 And ac = False Then u = True
                                        If y = 1 And af = 5 And ad = False Then u = True

                                        If u = True Then
                                            ' Only SFs with a reinforcement type and a positive
                                            ' quantity count; bk also passes the SF type's Weight
                                            ' as an extra value alongside the quantity.
                                            If ah > -1 And ae > 0 Then bk.AddWeight(ah, ae, game.Data.SFTypeObj(al).Weight, 0, 0, 0, 0, True, False, False)
                                            If ah > -1 And ae > 0 Then bi.AddWeight(ah, ae, 0, 0, 0, 0, 0, True, False, False)
                                            ' A second reinforcement type raises the ceiling for
                                            ' that type too but adds no request; ai equal to ah is
                                            ' skipped so the same quantity is not counted twice.
                                            If ai > -1 And ai <> ah And ae > 0 Then bi.AddWeight(ai, ae, 0, 0, 0, 0, 0, True, False, False)
                                        End If
                                    Next
                                End If


                                'subunit 1 reinf types
                                If z > -1 And y = 2 Then
                                    ' Pass 2 only: the template's SFs are what the unit keeps, so
                                    ' they are collected in bj and subtracted from the ceilings.
                                    For p = 0 To game.Data.UnitObj(z).SFCount
                                        aj = game.Data.UnitObj(z).SFList(p)
                                        al = game.Data.SFObj(aj).Type
                                        ah = game.Data.SFTypeObj(al).ReinforcementType
                                        ai = game.Data.SFTypeObj(al).ReinforcementType2
                                        ae = game.Data.SFObj(aj).Qty
                                        ' With SOReplacementPercent 0 the template contributes
                                        ' nothing, so the whole current strength becomes
                                        ' returnable. This matches the earlier filter, which lets
                                        ' battlegroups through only when that value is 0.
                                        If game.Data.UnitObj(f).SOReplacementPercent = 0 Then ae = 0

                                        If ah > -1 And ae > 0 Then bj.AddWeight(ah, ae, 0, 0, 0, 0, 0, True, False, False)
                                        If ah > -1 And ae > 0 Then bi.RemoveWeight(ah, ae, 0, 0, 0, 0, 0, True, False)
                                        If ai > -1 And ai <> ah And ae > 0 Then bi.RemoveWeight(ai, ae, 0, 0, 0, 0, 0, True, False)
                                    Next
                                End If


                                ' Surplus is current minus template per reinforcement type, and
                                ' entries at 0 or below are dropped. Example: holding 12 of type 5
                                ' with 8 in the template requests 4, while holding 6 requests
                                ' nothing. In pass 1 bj is empty, so every rule-allowed SF is
                                ' requested.
                                bk.RemoveWeight(bj)
                                Call bk.removeWeight0orLower()
                                Call bi.removeWeight0orLower()


                                ' bj now holds a copy of the surplus, so later changes to bk do
                                ' not reach tempRequestItems.
                                bj = bk.Clone

                                'temp req items

                                If bj.Counter > -1 Then
                                    ' Stored only when non-empty; otherwise the fresh empty list
                                    ' from the start of the pass stays and the unit is not served.
                                    game.Data.UnitObj(f).tempRequestItems = bj
                                    For p = 0 To bj.Counter
                                        If normal = True Then
                                            ' Normal mode logs each requested type and quantity on
                                            ' the unit (code 10) and on the qualifying parent HQ
                                            ' (code 18). Swappy logs nothing here and instead logs
                                            ' once per completed exchange.
                                            game.Data.UnitObj(f).AddLog(10, bj.Id(p), 0, bj.Weight(p))
                                            If aq > -1 Then game.Data.UnitObj(aq).AddLog(18, bj.Id(p), 0, bj.Weight(p))
                                        ElseIf swappy = True Then

                                        End If
                                    Next
                                End If
                                'temp max items

                                If bi.Counter > -1 Then
                                    ' Consulted for each candidate SF later: an SF whose own
                                    ' reinforcement type has a ceiling below 1 here is not moved.
                                    game.Data.UnitObj(f).tempMaxItems = bi
                                End If

                            End If
                        End If

                    End If
                Next

                'loop units
                'get avalaible shqs with item swap part
                For p = 0 To game.Data.UnitCounter
                    ' All coordinate maps are cleared first, so only units in a qualifying SHQ
                    ' chain get pickup hexes; the rest keep Nothing.
                    game.Data.UnitObj(p).tempCoords = Nothing
                    game.Data.UnitObj(p).tempComplexCoords = Nothing
                Next
                ' an lists the participating SHQs, with the unit index kept in Id.
                an = New SimpleList
                For f = 0 To game.Data.UnitCounter

                    If game.Data.UnitObj(f).IsHQ = True And game.Data.UnitObj(f).Regime = game.Data.Turn Then


                        'avaible shq with item removing option
                        e = game.Data.UnitObj(f).Historical
                        If e > -1 Then
                            ' An SHQ here is an HQ of the current regime whose historical Type is
                            ' exactly 8, unlike the parent search above, which accepted 8 or more.
                            If game.Data.HistoricalUnitObj(e).Type = 8 Then
                                u = False
                                For p = 0 To game.Data.UnitCounter
                                    ' Every unit with a historical record in this HQ's chain,
                                    ' other than the HQ itself, gets its own reachable-hex data. A
                                    ' unit in the chains of several SHQs is overwritten by the
                                    ' last SHQ scanned.
                                    If game.HandyFunctionsObj.IsUnitInHQChain(p, f) = True And game.Data.UnitObj(p).Historical > -1 And p <> f Then
                                        u = True

                                        c = game.Data.UnitObj(p).Historical
                                        ' Historical variables 71 and 72 feed the move prediction:
                                        ' v sets the range, searched out to v*2, and w is passed
                                        ' as its second argument.
                                        v = game.Data.HistoricalUnitObj(c).GiveHisVarValue(71)
                                        w = game.Data.HistoricalUnitObj(c).GiveHisVarValue(72)

                                        game.Data.UnitObj(p).tempCoords = New CoordList
                                        game.Data.UnitObj(p).tempComplexCoords = New ComplexCoordList
                                        ' The prediction fills game.EditObj.TempValue(0) with
                                        ' costs and TempCameFrom(0) with predecessor hexes. Both
                                        ' are read straight away, before the next unit's
                                        ' prediction replaces them.
                                        Call game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, w, 0, v * 2, game.Data.UnitObj(p).X, game.Data.UnitObj(p).Y, game.Data.UnitObj(p).Map, False, True, False, True, False, True, True, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1.0F, 0, 0, False, 0)

                                        'save avilable coords for unit
                                        For n = 0 To game.Data.MapObj(0).MapWidth
                                            For o = 0 To game.Data.MapObj(0).MapHeight
                                                ' Every hex of map 0 reachable at cost v*2 or less
                                                ' becomes a candidate pickup hex for this unit.
                                                If game.EditObj.TempValue(0).Value(n, o) <= v * 2 Then

                                                    Dim g2M As Integer = game.EditObj.TempValue(0).Value(n, o)
                                                    Dim g2A As Integer = 0
                                                    ' Availability in percent: full up to cost v, then
                                                    ' falling linearly toward 0 at 2v. Example with
                                                    ' v=10: cost 8 gives 100, cost 15 gives 100-50=50,
                                                    ' and cost 20 is not below 2v so it stays 0.
                                                    If g2M <= v Then
                                                        g2A = 100
                                                    ElseIf g2M < v * 2 Then
                                                        g2A = 100 - CInt(100 * (g2M - v) / v)
                                                    End If
                                                    Dim g2Trajectory As New CoordList(True)
                                                    bh.onmap = True
                                                    bh.x = n
                                                    bh.y = o
                                                    ' The walk starts at the predecessor of the hex, so
                                                    ' the hex itself is not part of its own trajectory;
                                                    ' it follows TempCameFrom back until a hex off the
                                                    ' map is reached.
                                                    bh = game.EditObj.TempCameFrom(0).Value(n, o)
                                                    While bh.onmap = True
                                                        Dim g2M2 As Integer = game.EditObj.TempValue(0).Value(bh.x, bh.y)
                                                        Dim g2A2 As Integer = 0
                                                        If g2M2 <= v Then
                                                            g2A2 = 100
                                                        ElseIf g2M2 < v * 2 Then
                                                            g2A2 = 100 - CInt(100 * (g2M2 - v) / v)
                                                        End If

                                                        ' A hex already on the trajectory ends the walk, so
                                                        ' a cycle in the predecessor data cannot loop
                                                        ' forever.
                                                        If g2Trajectory.FindSlot(bh.x, bh.y, bh.map) = -1 Then
                                                            Call g2Trajectory.AddCoord(bh.x, bh.y, bh.map, g2M2, g2A2)
                                                            bh = game.EditObj.TempCameFrom(0).Value(bh.x, bh.y)
                                                        Else
                                                            bh.onmap = False
                                                        End If
                                                    End While
                                                    ' Both lists get the hex with its cost and
                                                    ' percentage; only the complex list keeps the
                                                    ' trajectory, and only tempCoords is used to choose
                                                    ' pickups below.
                                                    game.Data.UnitObj(p).tempComplexCoords.AddCoord(n, o, 0, game.EditObj.TempValue(0).Value(n, o), g2A, g2Trajectory)
                                                    game.Data.UnitObj(p).tempCoords.AddCoord(n, o, 0, game.EditObj.TempValue(0).Value(n, o), g2A)
                                                End If

                                            Next
                                        Next


                                    End If
                                Next
                                ' The SHQ joins only if at least one chain member got coordinates.
                                If u = True Then

                                    'check if already used
                                    If IsNothing(game.Data.UnitObj(f).items) = True Then game.Data.UnitObj(f).items = New ItemList
                                    ' The SHQ gets an item list first if it has none, since items
                                    ' are added to it during transfers. The hex's LIShistory(6) is
                                    ' taken as the baseline; growth from it later gives the LIS
                                    ' points this SHQ has used during the pass.
                                    game.Data.UnitObj(f).tempLisStartHistory = game.Data.MapObj(0).HexObj(game.Data.UnitObj(f).X, game.Data.UnitObj(f).Y).LIShistory(6)

                                    an.Add(f, 1, 0, 0, 0, 0, 0, True, False)
                                End If
                            End If
                        End If
                    End If
                Next

                For f = 0 To game.Data.UnitCounter
                    ' Per-unit counts of SFs already moved per reinforcement type start at zero
                    ' for each pass.
                    game.Data.UnitObj(f).tempHandledItems = New SimpleList
                Next


                ' Each superloop round raises the cap a by t, so early rounds let each unit return
                ' only part of its request, spreading budgets across units before the final round
                ' at 100.
                ax = True
                aw = 0
                a = 0
                Do While ax <> False
                    aw = aw + 1
                    a = a + t
                    ax = False
                    ap = True
                    Call AddPLog(aw.ToString & ".Superloop. CurMaxPercent=" & a.ToString)
                    ao = 0
                    Do While ap = True
                        ap = False
                        ao = ao + 1

                        Call AddPLog("ShqLoop")


                        'flag reaches?
                        For f = 0 To an.Counter
                            aq = an.Id(f)
                            ' Budget for this SHQ: the LIS points at its hex, scaled by its
                            ' instruction share, minus points already used since the baseline,
                            ' then scaled by the current cap.
                            b = game.Data.MapObj(0).HexObj(game.Data.UnitObj(aq).X, game.Data.UnitObj(aq).Y).LISpoints(6)

                            bm = 0
                            ' Instruction weights for ids 2, 3, 5 and 6 are summed into a
                            ' percentage; the uncapped sum is what gets logged.
                            bm = game.Data.UnitObj(aq).lisInstructions.FindWeight(2, -1, -1, -1, -1, -1) + game.Data.UnitObj(aq).lisInstructions.FindWeight(3, -1, -1, -1, -1, -1) + game.Data.UnitObj(aq).lisInstructions.FindWeight(5, -1, -1, -1, -1, -1) + game.Data.UnitObj(aq).lisInstructions.FindWeight(6, -1, -1, -1, -1, -1)
                            Call AddPLog("SHQ Max Percentage Allowed " & bm.ToString & "%")
                            If bm > 100 Then bm = 100
                            b = CInt(CDbl(b) * CDbl(bm) / CDbl(100))

                            'old lislog
                            ay = game.Data.MapObj(0).HexObj(game.Data.UnitObj(aq).X, game.Data.UnitObj(aq).Y).LIShistory(6) - game.Data.UnitObj(aq).tempLisStartHistory
                            ' Points already used this pass are deducted, and anything below 1
                            ' becomes 0.
                            b = b - ay
                            If b < 1 Then b = 0
                            If 0 > b Then b = 0


                            ' Example: 500 points with bm 60 gives 300; 50 already used leaves
                            ' 250; with a=40 the budget for this round is 100.
                            b = CInt(CDbl(b) * CDbl(a) / CDbl(100))
                            ' Recomputed from the SHQ's hex before its chain is served, and again
                            ' whenever a trajectory removal below reports OK.
                            Call game.HandyFunctionsObj.MakeMovePredictionLIS(game.Data.UnitObj(aq).X, game.Data.UnitObj(aq).Y, game.Data.UnitObj(aq).Map, -1, False, False, False, 0, 999, False, False)

                            If game.Data.Turn = 2 Then f = f
                            Call AddPLog(aw.ToString & "." & ao.ToString & ".Shq: " & game.Data.UnitObj(aq).Name & ", CurrentLisAvailable: " & b.ToString)

                            'loop subunits untill we get reinforcement point or subunits stop requesting

                            be = True
                            bd = 0
                            bf = 0
                            ' bf rises by 10 per round up to 100 and scales each request further.
                            ' Rounds with bf below 100 always repeat; at 100 the loop repeats only
                            ' while some SF was moved, so it ends after the first round at 100
                            ' that moves nothing.
                            Do While be = True

                                be = False
                                bd = bd + 1

                                bf = bf + 10
                                If bf > 100 Then bf = 100
                                If bf < 100 Then be = True
                                For bn = 0 To game.Data.UnitCounter
                                    ' Same eligibility as when requests were built: battlegroups
                                    ' count only with SOReplacementPercent 0.
                                    If game.HandyFunctionsObj.IsUnitInHQChain(bn, aq) = True And (game.HandyFunctionsObj.CheckIsBattlegroup(bn) = False Or game.Data.UnitObj(bn).SOReplacementPercent = 0) Then

                                        bo = False
                                        ' A unit on the SHQ's own hex gets a cost estimate of 0
                                        ' and may be served even when the budget is 0.
                                        If game.Data.UnitObj(aq).X = game.Data.UnitObj(bn).X And game.Data.UnitObj(aq).Y = game.Data.UnitObj(bn).Y Then bo = True

                                        Call AddPLog(aw.ToString & "." & ao.ToString & "." & bd.ToString & ".Unit: " & game.Data.UnitObj(bn).Name)
                                        For q = 0 To game.Data.UnitObj(bn).tempRequestItems.Counter
                                            If bd = 1 And ao = 1 And aw = 1 Then
                                                m = game.Data.UnitObj(bn).tempRequestItems.Id(q)
                                                j = game.Data.UnitObj(bn).tempRequestItems.Weight(q)
                                            End If

                                            ' Units away from the SHQ hex are skipped once the
                                            ' budget reaches 0.
                                            If b > 0 Or bo = True Then

                                                m = game.Data.UnitObj(bn).tempRequestItems.Id(q)
                                                j = game.Data.UnitObj(bn).tempRequestItems.Weight(q)
                                                ' Data1 of the request entry, at least 1, is the
                                                ' first cost estimate per move; g is how many SFs of
                                                ' type m were already moved this pass.
                                                bp = Math.Max(1, game.Data.UnitObj(bn).tempRequestItems.Data1(q))
                                                ay = game.Data.UnitObj(bn).tempHandledItems.FindNr(m, -1, -1, -1, -1, -1)
                                                g = 0
                                                If ay > -1 Then g = game.Data.UnitObj(bn).tempHandledItems.Weight(ay)

                                                ' Target so far: request j scaled by both caps and
                                                ' rounded up, at least 1 for a positive request,
                                                ' minus what was already moved. Example: j=7, a=40,
                                                ' bf=50 gives ceil(1.4)=2, and with g=1 this leaves
                                                ' i=1.
                                                i = CInt(Math.Ceiling(CDbl(j) * (CDbl(a) / CDbl(100)) * (CDbl(bf) / CDbl(100))))
                                                If j > 0 And i = 0 Then i = 1

                                                i = i - g

                                                h = bp
                                                If bo = True Then h = 0


                                                ' If one move costs more than the budget, the count
                                                ' is scaled to what the budget covers and the cost
                                                ' is cut to the budget. Example: i=3, h=30, b=10
                                                ' gives floor(30/30)=1 with h=10.
                                                If h > b Then
                                                    i = CInt(Math.Floor(CDbl(i * b) / h))
                                                    h = b
                                                End If

                                                bq = -1

                                                If i > 0 Then

                                                    'rules
                                                    aa = False
                                                    ab = False
                                                    ac = False
                                                    ad = False
                                                    Dim aaa As Boolean = False
                                                    Dim bbb As Boolean = False
                                                    Dim ccc As Boolean = False
                                                    Dim ddd As Boolean = False


                                                    ' Flags are rebuilt per unit with the same meaning
                                                    ' as before. In swappy mode aaa..ddd are also set
                                                    ' when variables 42..45 are exactly 0, and they are
                                                    ' passed to LIS_GetSHQSFObjNr for the exchange
                                                    ' partner.
                                                    r = game.Data.UnitObj(bn).Historical
                                                    If game.Data.Turn = 2 Then aa = aa
                                                    If r > -1 Then
                                                        If swappy = True Then
                                                            If game.Data.HistoricalUnitObj(r).GiveHisVarValue(42) <> 1 Then aa = True
                                                            If game.Data.HistoricalUnitObj(r).GiveHisVarValue(43) <> 1 Then ab = True
                                                            If game.Data.HistoricalUnitObj(r).GiveHisVarValue(44) <> 1 Then ac = True
                                                            If game.Data.HistoricalUnitObj(r).GiveHisVarValue(45) <> 1 Then ad = True

                                                            If game.Data.HistoricalUnitObj(r).GiveHisVarValue(42) = 0 Then aaa = True
                                                            If game.Data.HistoricalUnitObj(r).GiveHisVarValue(43) = 0 Then bbb = True
                                                            If game.Data.HistoricalUnitObj(r).GiveHisVarValue(44) = 0 Then ccc = True
                                                            If game.Data.HistoricalUnitObj(r).GiveHisVarValue(45) = 0 Then ddd = True
                                                        ElseIf normal = True Then
                                                            If game.Data.HistoricalUnitObj(r).GiveHisVarValue(42) <= 1 Then aa = True
                                                            If game.Data.HistoricalUnitObj(r).GiveHisVarValue(43) <= 1 Then ab = True
                                                            If game.Data.HistoricalUnitObj(r).GiveHisVarValue(44) <= 1 Then ac = True
                                                            If game.Data.HistoricalUnitObj(r).GiveHisVarValue(45) <= 1 Then ad = True
                                                        End If
                                                    End If


                                                    'get compatible sfs
                                                    ay = -1
                                                    az = -1

                                                    ' The two passes differ only in the last argument,
                                                    ' True in pass 1 and False in pass 2; -1 back means
                                                    ' no SF of unit bn was found for type m.
                                                    If y = 1 Then
                                                        ay = CInt(LIS_GetUnitSFObjNrForReturn(bn, aa, ab, ac, ad, m, True))
                                                    ElseIf y = 2 Then
                                                        ay = CInt(LIS_GetUnitSFObjNrForReturn(bn, aa, ab, ac, ad, m, False))
                                                    End If


                                                    'get shq sf
                                                    If swappy = True Then
                                                        ' An exchange needs a partner, looked up on the SHQ
                                                        ' with the unit SF's People; without one the unit SF
                                                        ' is dropped too.
                                                        If ay > -1 Then az = CInt(LIS_GetSHQSFObjNr(aq, aaa, bbb, ccc, ddd, m, game.Data.SFObj(ay).People)) Else az = -1
                                                        If az = -1 Then ay = -1
                                                    End If

                                                    'remove sfs that have wrong rtype
                                                    If ay > -1 Then
                                                        ' The candidate is refused when its own
                                                        ' reinforcement type has a ceiling below 1 in
                                                        ' tempMaxItems.
                                                        If game.Data.UnitObj(bn).tempMaxItems.FindWeight(game.Data.SFTypeObj(game.Data.SFObj(ay).Type).ReinforcementType, -1, -1, -1, -1, -1) < 1 Then
                                                            ay = -1
                                                        End If

                                                    End If

                                                    aj = ay
                                                    ak = az


                                                    'get weights
                                                    If aj > -1 Then bq = game.Data.SFObj(aj).Type
                                                    If ak > -1 Then am = game.Data.SFObj(ak).Type

                                                    'get required points
                                                    If swappy = True Then
                                                        ' The cost h is now an SF type's Weight: the SHQ
                                                        ' SF's type in swappy mode, or the unit SF's type in
                                                        ' normal mode.
                                                        If am > -1 Then h = game.Data.SFTypeObj(am).Weight * 1

                                                    ElseIf normal = True Then

                                                        If bq > -1 Then h = game.Data.SFTypeObj(bq).Weight * 1
                                                    End If

                                                    'nogo
                                                    If ay > -1 Then
                                                        ' Whatever count was computed, a found SF with a
                                                        ' positive request means exactly one move; no SF
                                                        ' means no move.
                                                        i = 1
                                                        If j < 1 Then i = 0
                                                    Else
                                                        i = 0
                                                    End If

                                                End If


                                                'get hex with enough points
                                                If i > 0 Then
                                                    ' A pickup hex is chosen from the unit's reachable
                                                    ' hexes for quantity i relative to the SHQ's
                                                    ' position. The move goes ahead only if the lowest
                                                    ' LIS value along the trajectory from that hex to
                                                    ' the SHQ is at least h.
                                                    bc = LIS_GetUnitBestCoordinate(game.Data.UnitObj(bn).tempCoords, i, True, game.Data.UnitObj(aq).X, game.Data.UnitObj(aq).Y)
                                                    If bc.onmap = True Then
                                                        Call AddPLog("Pickup adress: " & bc.x.ToString & "," & bc.y.ToString)
                                                        ay = LIS_GetLowestPointsOnTrajectory(bc.x, bc.y, game.Data.UnitObj(aq).X, game.Data.UnitObj(aq).Y, False)
                                                        If ay < h Then i = 0
                                                    Else
                                                        Call AddPLog("No pickup hex found for unit.")
                                                        i = 0
                                                    End If

                                                End If

                                                If i > 0 Then


                                                    Call AddPLog("ReinfType: ID" & m.ToString & ", Qty=" & i.ToString & ", Already transferred: " & g.ToString & "/" & j.ToString & ", LogPtsNeed: " & h.ToString)
                                                    ' A completed move keeps the inner loop going, so
                                                    ' more SFs can follow in the same or later bf
                                                    ' rounds.
                                                    be = True

                                                    'add rtype psf to log
                                                    game.Data.UnitObj(aq).AddLog(8, m, 0, 1)
                                                    'add rtype superior unit to log
                                                    game.Data.UnitObj(bn).AddLog(3, m, 0, 1)

                                                    If swappy = True Then
                                                        game.Data.UnitObj(aq).AddLog(18, m, 0, 1)
                                                        game.Data.UnitObj(bn).AddLog(10, m, 0, 1)

                                                        game.Data.UnitObj(bn).AddLog(1, m, 0, 1)
                                                        game.Data.UnitObj(bn).AddLog(2, m, 0, 1)

                                                        game.Data.UnitObj(aq).AddLog(11, m, 0, 1)
                                                        game.Data.UnitObj(aq).AddLog(12, m, 0, 1)

                                                    End If
                                                    'move units over

                                                    If swappy = False Then

                                                        ' Plain return: the SHQ receives one SF of type bq
                                                        ' carrying the unit SF's People, Xp, Rdn, Mor and
                                                        ' Vigor values, and the same People are removed from
                                                        ' the unit.
                                                        Call game.HandyFunctionsObj.AddTroops3(aq, bq, game.Data.SFObj(aj).People, 1, game.Data.SFObj(aj).Xp, game.Data.SFObj(aj).Rdn, 0, game.Data.SFObj(aj).Mor, -1, 0, 0, 0, -1, 0, game.Data.SFObj(aj).Vigor)
                                                        Call game.HandyFunctionsObj.RemoveTroops(bn, bq, game.Data.SFObj(aj).People, 1, -1)

                                                    ElseIf swappy = True Then

                                                        ' Exchange: each side receives the other's SF type
                                                        ' but keeps its own values. The SHQ gets type bq
                                                        ' with the SHQ SF's People, Xp, Rdn, Mor and Vigor;
                                                        ' the unit gets type am with the unit SF's values.
                                                        Call game.HandyFunctionsObj.AddTroops3(aq, bq, game.Data.SFObj(ak).People, 1, game.Data.SFObj(ak).Xp, game.Data.SFObj(ak).Rdn, 0, game.Data.SFObj(ak).Mor, -1, 0, 0, 0, -1, 0, game.Data.SFObj(ak).Vigor)
                                                        Call game.HandyFunctionsObj.RemoveTroops(bn, bq, game.Data.SFObj(aj).People, 1, -1)

                                                        Call game.HandyFunctionsObj.AddTroops3(bn, am, game.Data.SFObj(aj).People, 1, game.Data.SFObj(aj).Xp, game.Data.SFObj(aj).Rdn, 0, game.Data.SFObj(aj).Mor, -1, 0, 0, 0, -1, 0, game.Data.SFObj(aj).Vigor)
                                                        Call game.HandyFunctionsObj.RemoveTroops(aq, am, game.Data.SFObj(ak).People, 1, -1)
                                                    End If

                                                    'move items over
                                                    br = New SimpleList
                                                    ' Items tied to SF type bq are up to three item id
                                                    ' and quantity pairs, from SF type variables 45/52,
                                                    ' 47/53 and 50/54; pairs with quantity 0 or less are
                                                    ' left out.
                                                    bs = game.Data.SFTypeObj(bq).SFTypeVar(45)
                                                    bt = game.Data.SFTypeObj(bq).SFTypeVar(52)
                                                    If bt > 0 Then br.Add(bs, bt, 0, 0, 0, 0, 0, True, False)
                                                    bs = game.Data.SFTypeObj(bq).SFTypeVar(47)
                                                    bt = game.Data.SFTypeObj(bq).SFTypeVar(53)
                                                    If bt > 0 Then br.Add(bs, bt, 0, 0, 0, 0, 0, True, False)
                                                    bs = game.Data.SFTypeObj(bq).SFTypeVar(50)
                                                    bt = game.Data.SFTypeObj(bq).SFTypeVar(54)
                                                    If bt > 0 Then br.Add(bs, bt, 0, 0, 0, 0, 0, True, False)

                                                    ' Items move all together or not at all: if the unit
                                                    ' cannot give the whole list, none move, but the SF
                                                    ' transfer above still stands.
                                                    If game.Data.UnitObj(bn).items.list.CanRemoveWeight(br) = True Then
                                                        game.Data.UnitObj(bn).items.list.RemoveWeight(br)
                                                        game.Data.UnitObj(aq).items.list.AddWeight(br)
                                                    End If

                                                    ' In an exchange the items of the SHQ's SF type am
                                                    ' travel the other way under the same all-or-nothing
                                                    ' rule.
                                                    If swappy = True Then
                                                        br = New SimpleList
                                                        bs = game.Data.SFTypeObj(am).SFTypeVar(45)
                                                        bt = game.Data.SFTypeObj(am).SFTypeVar(52)
                                                        If bt > 0 Then br.Add(bs, bt, 0, 0, 0, 0, 0, True, False)
                                                        bs = game.Data.SFTypeObj(am).SFTypeVar(47)
                                                        bt = game.Data.SFTypeObj(am).SFTypeVar(53)
                                                        If bt > 0 Then br.Add(bs, bt, 0, 0, 0, 0, 0, True, False)
                                                        bs = game.Data.SFTypeObj(am).SFTypeVar(50)
                                                        bt = game.Data.SFTypeObj(am).SFTypeVar(54)
                                                        If bt > 0 Then br.Add(bs, bt, 0, 0, 0, 0, 0, True, False)

                                                        If game.Data.UnitObj(aq).items.list.CanRemoveWeight(br) = True Then
                                                            game.Data.UnitObj(aq).items.list.RemoveWeight(br)
                                                            game.Data.UnitObj(bn).items.list.AddWeight(br)
                                                        End If
                                                    End If

                                                    ' Counts one moved SF against type m (i is 1 here),
                                                    ' which raises g and so lowers the next target for
                                                    ' that type.
                                                    game.Data.UnitObj(bn).tempHandledItems.AddWeight(m, i, 0, 0, 0, 0, 0, True, False, False)

                                                    'get points
                                                    b = b - h
                                                    'Log travel allowance(load regs)
                                                    game.Data.UnitObj(bn).AddLog(506, 1, 0, h)

                                                    ' h points are taken off the trajectory from the
                                                    ' pickup hex to the SHQ, then h organic points are
                                                    ' added along it for unit bn, using the pickup
                                                    ' coordinate's data2.
                                                    s = LIS_RemovePointsFromTrajectory(bc.x, bc.y, h, -1).OK
                                                    Call LIS_AddOrganicPointsToTrajectory(bc.x, bc.y, h, bc.data2, bn)
                                                    Call AddPLog("--Removed " & h.ToString & " from trajectory " & bc.x.ToString & "," & bc.y.ToString & " <> " & game.Data.UnitObj(aq).Name)

                                                    ' When the removal reports OK and points were
                                                    ' actually taken, the SHQ's LIS prediction is
                                                    ' recomputed before the next pickup check.
                                                    If s = True And h > 0 Then
                                                        'to 0 reached
                                                        Call AddPLog("--0 reached--")
                                                        Call game.HandyFunctionsObj.MakeMovePredictionLIS(game.Data.UnitObj(aq).X, game.Data.UnitObj(aq).Y, game.Data.UnitObj(aq).Map, -1, False, False, False, 0, 999, False, False)
                                                    End If


                                                End If
                                            End If

                                        Next


                                    End If

                                Next

                            Loop

                        Next

                        'no more shqs can give away points
                        If be = True Then ap = True
                    Loop
                    'end loop avalaible marker(shq bottom)
                    If a < 100 Then ax = True
                Loop

                'log total LIS use per shq
                For f = 0 To an.Counter
                    ' After the five rounds, each SHQ's total use this pass is the growth of
                    ' LIShistory(6) at its hex since the baseline; it is logged and stored on the
                    ' SHQ as code 506.
                    aq = an.Id(f)
                    ay = game.Data.MapObj(0).HexObj(game.Data.UnitObj(aq).X, game.Data.UnitObj(aq).Y).LIShistory(6) - game.Data.UnitObj(aq).tempLisStartHistory

                    Call AddPLog("SHQ " & game.Data.UnitObj(aq).Name & " total LIS use " & ay.ToString & " pts.")
                    game.Data.UnitObj(aq).AddLog(506, 1, 0, ay)

                Next

            End If
        Next

        'send log to file
        Call WritePLog("LIS_AutoReinforceRETURNS_Log")


        'set lis network
        Call LIS_SetNetwork(True, False, -1)
        ' Only the complex coordinates, which hold the trajectory lists, are released; tempCoords
        ' and the other temp lists stay on the units.
        For f = 0 To game.Data.UnitCounter
            game.Data.UnitObj(f).tempComplexCoords = Nothing
        Next


    End Sub

End Class
