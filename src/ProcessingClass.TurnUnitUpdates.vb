' Runs per-turn upkeep for a regime's units: it updates which foreign units are spotted and
' identified, sweeps zone-of-control conquest over every hex, adds entrenchment, recovers or
' drains morale, grants experience, builds an AP reserve, and turns supply into readiness, vigor
' and action points. Every method reads and writes the shared game.Data tables (units,
' subformations, hexes, regimes) and takes its tuning numbers from RuleVar. Several methods depend
' on flags that others set. DidMove, DidAttack and the combat counters cleared by
' ClearTempUnitVariables are read by GainApReserveRules and ApToSf_SimplifiedSupplyRules, and
' readiness set in the supply pass scales morale recovery in DoMorale.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Partial Public Class ProcessingClass
	
	''' <summary>
	''' Sets or clears the Spotted and Identified flags of units not owned by regnr, either for
	''' every unit on map 0 (tunr = -1) or for the single unit tunr. Nothing happens unless
	''' RuleVar(419) is positive, Product is at least 6 and Round is above zero. With improveOnly
	''' the flags can only be switched on, never off.
	''' </summary>
	Sub SpottedAndIdentifiedUpdate(ByVal regnr As Integer, Optional ByVal tunr As Integer = -1, Optional ByVal improveOnly As Boolean = False)
		
		Dim p As Integer
		Dim x As Integer
		Dim y As Integer
		Dim u As Integer
		Dim i As Integer
		Dim t As Integer
		Dim rec As Integer
		Dim r As Coordinate
		Dim tr As Integer
		Dim q As Integer
		Dim z As Integer
		
		If game.Data.RuleVar(419) > 0 And game.Data.Product >= 6 And game.Data.Round > 0 Then
			If tunr = -1 Then
				' Full sweep: visits each hex of map 0 and each unit listed in it, so a unit is
				' handled once per hex list it appears in.
				For x = 0 To game.Data.MapObj(0).MapWidth
					For y = 0 To game.Data.MapObj(0).MapHeight
						For t = 0 To game.Data.MapObj(0).HexObj(x, y).UnitCounter
							u = game.Data.MapObj(0).HexObj(x, y).UnitList(t)
							
							If game.Data.UnitObj(u).Regime <> regnr Then
								
								' tr holds the recon points regnr has on this hex. When regnr is
								' the regime whose turn it is, the hex's MaxRecon raises it. A tr
								' below 1 lets flags be cleared even if r.y still shows a
								' sighting.
								tr = game.Data.MapObj(0).HexObj(x, y).ReconPts(regnr)
								If game.Data.Turn = regnr Then tr = Math.Max(tr, game.Data.MapObj(0).HexObj(x, y).MaxRecon)
								
								' With fog of war off, r.y and tr are forced to 999, so the unit
								' is spotted, and it is identified whenever 999 reaches
								' RuleVar(55).
								If game.Data.Round = 0 Or game.Data.FOWOn = False Then
									r.x = 3
									r.y = 999
									tr = 999
								Else
                                    ' r.y is the recon-minus-hide value for this unit, computed
                                    ' against the regime whose turn it is. Only r.y is used below.
                                    r = game.HandyFunctionsObj.GetReconMinusHide(u, game.Data.Turn, False)
								End If
								
								' Spotting needs r.y of at least 1. The clearing branch runs only
								' for a unit that is already spotted, so a unit first spotted in
								' this call keeps the flag even when tr is below 1.
								If r.y >= 1 And Not game.Data.UnitObj(u).Spotted Then
									game.Data.UnitObj(u).Spotted = True
								ElseIf game.Data.UnitObj(u).Spotted And (r.y < 1 Or tr < 1) Then 
									If improveOnly = False Then
										game.Data.UnitObj(u).Spotted = False
									End If
								End If
								
								' Identification needs the higher threshold RuleVar(55). For
								' example, with RuleVar(55) = 5, r.y = 3 spots the unit but leaves
								' it unidentified, and r.y = 6 does both.
								If r.y >= game.Data.RuleVar(55) And Not game.Data.UnitObj(u).Identified Then
									game.Data.UnitObj(u).Identified = True
								ElseIf game.Data.UnitObj(u).Identified And (r.y < 1 Or tr < 1) Then 
									If improveOnly = False Then
										game.Data.UnitObj(u).Identified = False
									End If
								End If
							End If
						Next 
					Next 
				Next 
			ElseIf tunr > -1 Then 
				' Single-unit path: applies the same rules as the sweep, using the unit's own X
				' and Y on map 0.
				u = tunr
				x = game.Data.UnitObj(u).X
				y = game.Data.UnitObj(u).Y
				
				If game.Data.UnitObj(u).Regime <> regnr Then
					
					tr = game.Data.MapObj(0).HexObj(x, y).ReconPts(regnr)
					If game.Data.Turn = regnr Then tr = Math.Max(tr, game.Data.MapObj(0).HexObj(x, y).MaxRecon)
					
					If game.Data.Round = 0 Or game.Data.FOWOn = False Then
						r.x = 3
						r.y = 999
						tr = 999
					Else
						r = game.HandyFunctionsObj.GetReconMinusHide(u, game.Data.Turn, False)
					End If
					
					If r.y >= 1 And Not game.Data.UnitObj(u).Spotted Then
						game.Data.UnitObj(u).Spotted = True
					ElseIf game.Data.UnitObj(u).Spotted And (r.y < 1 Or tr < 1) Then 
						If improveOnly = False Then
							game.Data.UnitObj(u).Spotted = False
						End If
					End If
					
					If r.y >= game.Data.RuleVar(55) And Not game.Data.UnitObj(u).Identified Then
						game.Data.UnitObj(u).Identified = True
					ElseIf game.Data.UnitObj(u).Identified And (r.y < 1 Or tr < 1) Then 
						If improveOnly = False Then
							game.Data.UnitObj(u).Identified = False
						End If
					End If
				End If
			End If
		End If
	End Sub
    ''' <summary>
    ''' Calls DoZOCConquest on every hex of every map for regime regnr. The whole sweep runs four
    ''' times, and each pass works on the hex states left by the one before it.
    ''' </summary>
    Sub IntialZOCConquestCheck(ByVal regnr As Integer)

        Dim cnt As Integer
        Dim mo As Integer
        Dim x As Integer
        Dim y As Integer

        For cnt = 0 To 3

            For mo = 0 To game.Data.MapCounter
                For x = 0 To game.Data.MapObj(mo).MapWidth
                    For y = 0 To game.Data.MapObj(mo).MapHeight
                        game.HandyFunctionsObj.DoZOCConquest(x, y, mo, regnr, -1, -1, -1)
                    Next
                Next
            Next

        Next
    End Sub
	
	''' <summary>
	''' Grows CurrentEntrench of each land subformation in regnr's placed, non-PreDef units, then
	''' clamps it between the hex's terrain minimum and maximum. With onlyauto the growth is zero,
	''' so only the clamping applies.
	''' </summary>
	Sub DoEntrench(ByVal regnr As Integer, Optional ByVal onlyauto As Boolean = False)
		Dim y As Integer
		Dim code As Integer
		Dim x As Integer
		Dim t As Integer
		Dim loc As Integer
		Dim tp1 As Integer
		Dim tp2 As Integer
		Dim s As Integer
		Dim v As Integer
		Dim r As Integer
        Dim findlibvar As Integer
		
		' No units at all: the loop bounds below would be meaningless, so the method leaves at
		' once.
		If game.Data.UnitCounter < 0 Then Exit Sub
		
		For t = 0 To game.Data.UnitCounter
			If game.Data.UnitObj(t).Regime = regnr And game.Data.UnitObj(t).X > - 1 And game.Data.UnitObj(t).PreDef <= - 1 Then
				If game.Data.UnitObj(t).SFCount > - 1 Then
					For r = 0 To game.Data.UnitObj(t).SFCount
						v = game.Data.UnitObj(t).SFList(r)
						x = game.Data.SFObj(v).Ap
						y = game.Data.SFObj(v).Type
						code = game.Data.SFTypeObj(y).UnitGroup
						' Only Theater 0 types on a non-sea hex are entrenched. Other
						' subformations skip straight to the initialEntrench copy.
						If game.Data.SFTypeObj(y).Theater = 0 Then
							tp2 = game.Data.MapObj(game.Data.UnitObj(t).Map).HexObj(game.Data.UnitObj(t).X, game.Data.UnitObj(t).Y).LandscapeType
							loc = game.Data.MapObj(game.Data.UnitObj(t).Map).HexObj(game.Data.UnitObj(t).X, game.Data.UnitObj(t).Y).Location
							If Not game.Data.LandscapeTypeObj(tp2).IsSea Then
								' s is the entrenchment gained this turn, taken from the
								' subformation type's EntrenchPower.
								s = Int(game.Data.SFTypeObj(y).EntrenchPower)
								' When RuleVar(494) is positive, a hex whose Snow lib var is above
								' zero scales the gain to that percentage. For example, power 20
								' with RuleVar(494) = 50 gives 10, rounded to the nearest integer
								' on assignment.
								If game.Data.RuleVar(494) > 0 Then
                                    findlibvar = game.Data.FindLibVar("Snow", "")
                                    tp1 = game.Data.MapObj(0).HexObj(game.Data.UnitObj(t).X, game.Data.UnitObj(t).Y).GetHexLibVarValue(findlibvar)
									If tp1 > 0 Then
										s = s * game.Data.RuleVar(494) / 100
									End If
								End If
								If onlyauto Then
									s = 0
								End If
								game.Data.SFObj(v).CurrentEntrench = game.Data.SFObj(v).CurrentEntrench + s 'Add Entrenachment APs
								' The minimum is the terrain DefBonus for this unit group, plus
								' the DefBonus of the location's picture landscape when the hex
								' holds a location that has one. Entrenchment below it is raised
								' to it.
								tp1 = game.Data.LandscapeTypeObj(tp2).DefBonus(code)
								If loc > - 1 Then
									If game.Data.LocTypeObj(game.Data.LocObj(loc).Type).PictureLT > - 1 Then
										tp1 = tp1 + game.Data.LandscapeTypeObj(game.Data.LocTypeObj(game.Data.LocObj(loc).Type).PictureLT).DefBonus(code)
									End If
								End If
								If tp1 > game.Data.SFObj(v).CurrentEntrench Then
									game.Data.SFObj(v).CurrentEntrench = tp1
								End If
								' The maximum is built the same way from DefBonusMax and is
								' applied after the minimum, so it wins when the two overlap. For
								' example, CurrentEntrench 10 plus gain 10 gives 20, the minimum
								' of 30 raises it to 30, and a maximum of 25 then cuts it to 25.
								tp1 = game.Data.LandscapeTypeObj(tp2).DefBonusMax(code)
								If loc > - 1 Then
									If game.Data.LocTypeObj(game.Data.LocObj(loc).Type).PictureLT > - 1 Then
										tp1 = tp1 + game.Data.LandscapeTypeObj(game.Data.LocTypeObj(game.Data.LocObj(loc).Type).PictureLT).DefBonusMax(code)
									End If
								End If
								If tp1 < game.Data.SFObj(v).CurrentEntrench Then
									game.Data.SFObj(v).CurrentEntrench = tp1
								End If
								' Hard ceiling of 9999, whatever the terrain allows.
								If game.Data.SFObj(v).CurrentEntrench > 9999 Then
									game.Data.SFObj(v).CurrentEntrench = 9999
								End If
							End If
						End If
						' For Product 6 and above, the end-of-turn value is kept as
						' initialEntrench for every subformation, including those skipped above.
						If game.Data.Product >= 6 Then game.Data.SFObj(v).initialEntrench = game.Data.SFObj(v).CurrentEntrench
					Next 
				End If
			End If
		Next 
    End Sub

    ''' <summary>
    ''' Each turn, either recovers each subformation's morale toward a base value or, after a failed
    ''' supply roll, drains it toward one fifth of that base. Only regnr's non-PreDef units are
    ''' processed.
    ''' </summary>
    Sub DoMorale(ByVal regnr As Integer)
        '***In check entrenchment function below all sf get ap in charged hex replenished
        Dim x As Integer
        Dim tnn As Integer
        Dim t As Integer
        Dim y As Integer
        Dim r As Integer
        Dim z As Integer
        Dim code As Integer
        Dim m As Single
        Dim mp As Single
        Dim mi As Single
        Dim pc As Integer
        Dim s As Integer
        Dim p As Integer
        Dim v As Integer
        Dim [in] As Integer
        Dim temp1 As Integer
        Dim temp2 As Integer
        Dim temp3 As Integer
        Dim peop As Integer
        Dim x1 As Integer
        Dim tp1 As Integer
        Dim tp2 As Integer
        Dim sfdrop As Integer
        Dim didreset As Boolean

        ' peop is the people group of the regime's own people. It selects which column of each
        ' subformation people's BaseMorale table applies.
        peop = game.Data.PeopleObj(game.Data.RegimeObj(regnr).People).PeopleGroup
        If game.Data.UnitCounter < 0 Then Exit Sub
        For t = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(t).Regime = regnr And game.Data.UnitObj(t).PreDef <= - 1 Then
                didreset = False
                If game.Data.Product >= 6 Then
                    If game.Data.RuleVar(469) > 0 Then
                        ' Supply-driven morale loss check. Random.Next(0, 100) yields 0..99, so a
                        ' supply modifier of -30 gives 70, and the rolls 71..99 trigger the drain:
                        ' a 29% chance. A modifier of 0 or more can never trigger it. The roll is
                        ' made once per unit and applies to all of its subformations.
                        If 100 + game.HandyFunctionsObj.GetAverageDefensiveMod_SupplyOnly(t) < DrawMod.RandyNumber.Next(0, 100) Then

                            didreset = True
                        End If
                    End If
                End If
                If game.Data.UnitObj(t).SFCount > - 1 Then
                    For y = 0 To game.Data.UnitObj(t).SFCount
                        tnn = game.Data.UnitObj(t).SFList(y)
                        x = game.Data.SFObj(tnn).Ap
                        p = game.Data.SFObj(tnn).Mor
                        code = game.Data.SFObj(tnn).Type
                        [in] = game.Data.SFObj(tnn).People
                        s = game.Data.PeopleObj([in]).BaseMorale(peop)
                        ' The base morale is scaled by the regime's BaseMorale percentage. It is
                        ' both the recovery target and the source of the drain floor.
                        s = s * (game.Data.RegimeObj(regnr).BaseMorale / 100.0#)

                        If didreset = False Then
                            If p < s Then
                                ' Recovery starts at RuleVar(65) times the base. The staff of the
                                ' unit's HQ (the unit itself if it is an HQ) multiplies it, with
                                ' both staff percentages capped at 100 and weighted by Gethqpow.
                                v = game.Data.RuleVar(65) * s
                                If game.Data.UnitObj(t).IsHQ Then
                                    temp1 = t
                                Else
                                    temp1 = game.Data.UnitObj(t).HQ
                                End If
                                If temp1 > - 1 Then
                                    tp2 = game.HandyFunctionsObj.GetStaffPercent(temp1, True, 0, 0)
                                    If tp2 > 100 Then tp2 = 100
                                    tp1 = game.HandyFunctionsObj.GetStaffPercent(temp1, False, 0, 0)
                                    If tp1 > 100 Then tp1 = 100
                                    v = v * (1 + (game.Data.RuleVar(141) * (tp1 / 100) * (game.HandyFunctionsObj.Gethqpow(t, False) / 100)) + (game.HandyFunctionsObj.GetStaffMoraleMod(temp1) * (tp2 / 100) * (game.HandyFunctionsObj.Gethqpow(t, False) / 100)))
                                End If
                                ' Readiness scales the gain and Int truncates it. For example,
                                ' base 50 with RuleVar(65) = 0.1 gives 5, no HQ, and readiness 80
                                ' gives 4. The result is then capped at the base.
                                v = Int(v * (game.Data.SFObj(tnn).Rdn / 100)) 'Adjust by readiness
                                game.Data.SFObj(tnn).Mor = game.Data.SFObj(tnn).Mor + v
                                If game.Data.SFObj(tnn).Mor > s Then
                                    game.Data.SFObj(tnn).Mor = s
                                End If
                            End If
                        Else
                            ' Drain branch: the floor is one fifth of the base. The loss
                            ' RuleVar(469) is reduced by the subformation's Xp as a percentage, so
                            ' RuleVar(469) = 10 with Xp 30 loses 7. Xp of 100 or more gives no
                            ' loss.
                            sfdrop = s / 5
                            If p > sfdrop Then
                                temp1 = game.Data.RuleVar(469)
                                temp1 = temp1 - CInt(temp1 * game.Data.SFObj(tnn).Xp / 100)
                                If temp1 > 0 Then
                                    p = p - temp1
                                    If p < sfdrop Then p = sfdrop
                                    game.Data.SFObj(tnn).Mor = p
                                End If
                            End If
                        End If

                        v = 0
                    Next
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Adds experience to every subformation of regnr's non-PreDef units, in steps that shrink as
    ''' Xp nears RuleVar(63), scaled up by HQ staff and capped at RuleVar(81). It then clears
    ''' UnitIsGiven for the current turn's units.
    ''' </summary>
    Sub DoTraining(ByVal regnr As Integer)
        Dim x As Integer
        Dim t As Integer
        Dim y As Integer
        Dim r As Integer
        Dim z As Integer
        Dim v As Integer
        Dim p As Integer
        Dim s As Integer
        Dim peop As Integer
        Dim code As Integer
        Dim temp1 As Integer
        Dim temp2 As Integer
        Dim x1 As Integer

        peop = game.Data.PeopleObj(game.Data.RegimeObj(regnr).People).PeopleGroup
        If game.Data.UnitCounter < 0 Then Exit Sub
        For t = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(t).Regime = regnr And game.Data.UnitObj(t).PreDef <= - 1 Then
                If game.Data.UnitObj(t).SFCount > - 1 Then
                    For y = 0 To game.Data.UnitObj(t).SFCount
                        x = game.Data.UnitObj(t).SFList(y)
                        s = game.Data.SFObj(x).Mor
                        code = game.Data.SFObj(x).Type
                        r = game.Data.SFObj(x).People
                        v = game.Data.SFObj(x).Xp
                        temp2 = game.Data.SFTypeObj(code).UnitGroup

                        p = 0
                        If game.Data.UnitObj(t).IsHQ Then
                            temp1 = t
                        Else
                            temp1 = game.Data.UnitObj(t).HQ
                        End If
                        ' Gain tiers: below half of RuleVar(63) the gain is Int(RuleVar(64)),
                        ' below three quarters it is half of that, below RuleVar(63) it is a
                        ' quarter, and otherwise nothing. When the integer part is 0 in the two
                        ' middle tiers, Rnd() turns the fractional gain into a chance of gaining
                        ' 1.
                        If v < game.Data.RuleVar(63) * 0.5 Then
                            p = p + Int(game.Data.RuleVar(64))
                        ElseIf v < game.Data.RuleVar(63) * 0.75 Then 
                            p = p + Int(game.Data.RuleVar(64) / 2)
                            If p = 0 Then
                                If Rnd() < game.Data.RuleVar(64) / 2 Then
                                    p = 1
                                End If
                            End If
                        ElseIf v < game.Data.RuleVar(63) Then 
                            p = p + Int(game.Data.RuleVar(64) / 4)
                            If p = 0 Then
                                If Rnd() < game.Data.RuleVar(64) / 4 Then
                                    p = 1
                                End If
                            End If
                        End If
                        ' HQ staff (capped at 100%) weighted by Gethqpow raises the gain, rounded
                        ' on assignment. For example, RuleVar(63) = 40, RuleVar(64) = 3 and Xp 25
                        ' give Int(1.5) = 1, and full staff with hqpow 50 makes it 1.5, stored as
                        ' 2.
                        If temp1 > - 1 Then
                            temp2 = game.HandyFunctionsObj.GetStaffPercent(temp1, True, 0, 0)
                            If temp2 > 100 Then temp2 = 100
                            p = p * (1 + ((temp2 / 100) * (game.HandyFunctionsObj.Gethqpow(t, False) / 100)))
                        End If
                        game.Data.SFObj(x).Xp = game.Data.SFObj(x).Xp + p
                        If game.Data.SFObj(x).Xp > game.Data.RuleVar(81) Then game.Data.SFObj(x).Xp = game.Data.RuleVar(81)
                    Next
                End If
            End If
        Next

        ' This loop uses the regime whose turn it is, not regnr, and only units with PreDef
        ' exactly -1. ApToSf_SimplifiedSupplyRules leaves units with UnitIsGiven set out of
        ' readiness and AP refresh, so clearing the flag includes them again.
        For t = 0 To game.Data.UnitCounter
            If game.Data.Turn = game.Data.UnitObj(t).Regime And game.Data.UnitObj(t).PreDef = - 1 Then
                If game.Data.UnitObj(t).UnitIsGiven Then
                    game.Data.UnitObj(t).UnitIsGiven = False
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Resets the per-turn action flags and combat counters of every unit whose regime, as resolved
    ''' by GetRegime, is the one whose turn it is. GainApReserveRules and
    ''' ApToSf_SimplifiedSupplyRules read these values, so resetting them earlier would make every
    ''' unit look idle to those methods.
    ''' </summary>
    Sub ClearTempUnitVariables()
        Dim temp1 As Integer
        Dim r As Integer

        For temp1 = 0 To game.Data.UnitCounter
            If game.HandyFunctionsObj.GetRegime(game.Data.UnitObj(temp1).Regime) = game.Data.Turn Then
                game.Data.UnitObj(temp1).DidAttack = False
                game.Data.UnitObj(temp1).DidHQ = False
                game.Data.UnitObj(temp1).DidMove = False
                game.Data.UnitObj(temp1).defensiveCombat = 0
                game.Data.UnitObj(temp1).offensiveCombat = 0
                game.Data.UnitObj(temp1).MoveAPSpent = 0
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds an AP reserve for regNr's units that did not move, only when RuleVar(472) is at least
    ''' 1 and Product is at least 6. A unit that moved loses its whole reserve.
    ''' </summary>
    Sub GainApReserveRules(regNr As Integer)
        Dim t As Integer
        Dim r As Integer

        If game.Data.RuleVar(472) < 1 Then Exit Sub
        If game.Data.Product < 6 Then Exit Sub

        For t = 0 To game.Data.UnitCounter
            If game.HandyFunctionsObj.GetRegime(game.Data.UnitObj(t).Regime) = regNr Then
                If game.Data.UnitObj(t).DidMove Then
                    game.Data.UnitObj(t).apReserve = 0
                Else
                    ' The reserve grows by RuleVar(472) and is capped at RuleVar(473).
                    game.Data.UnitObj(t).apReserve += CInt(game.Data.RuleVar(472))
                    If game.Data.RuleVar(473) < game.Data.UnitObj(t).apReserve Then
                        game.Data.UnitObj(t).apReserve = game.Data.RuleVar(473)
                    End If

                    ' The unit's lowest subformation AP then limits it. At 0 or below the reserve
                    ' is wiped, and up to 50 it is scaled by AP/50. For example, a reserve of 20
                    ' with lowest AP 25 becomes 10.
                    r = game.HandyFunctionsObj.GetLowestAp(t, False)
                    If r <= 0 Then
                        game.Data.UnitObj(t).apReserve = 0
                    ElseIf r <= 50 Then
                        game.Data.UnitObj(t).apReserve = game.Data.UnitObj(t).apReserve * r / 50
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Converts supply into readiness, vigor and a per-unit SupplyConsume percentage for the
    ''' current turn's units, deducting the supply used. A second pass then turns readiness and
    ''' SupplyConsume into each subformation's AP and EP. The first pass must finish before the
    ''' second, because AP is computed from the SupplyConsume it sets.
    ''' </summary>
    Sub ApToSf_SimplifiedSupplyRules()
        'Allocate AP Points
        Dim change As Integer
        Dim rc As Single
        Dim tp2 As Single
        Dim x As Integer
        Dim [loop] As Integer
        Dim loop3 As Integer
        Dim r As Single
        Dim tp As Single
        Dim y As Integer
        Dim z As Integer
        Dim cnt As Integer
        Dim code As Integer
        Dim lmts As Integer
        Dim sup As Integer
        Dim tot As Single
        Dim p As Single
        Dim supplyNeed As Integer
        Dim supplyGiven As Integer
        Dim supplyConsumePerSF As Single
        Dim s As Integer
        Dim s1 As Integer
        Dim readChange As Integer
        Dim supplyGivenWeight As Single
        Dim safemod As Single
        Dim vproc As Single
        Dim vuse As Integer
        Dim vix As Integer
        Dim v As Integer
        Dim vchange As Integer

        If game.Data.UnitCounter > - 1 Then
            For [loop] = 0 To game.Data.UnitCounter
                If game.Data.UnitObj([loop]).Regime = game.Data.Turn And game.Data.UnitObj([loop]).PreDef <= - 1 Then
                    ' Only when RuleVar(333) is 0 and the unit was not given. Otherwise the else
                    ' branch sets SupplyConsume to 100.
                    If game.Data.RuleVar(333) = 0 And game.Data.UnitObj([loop]).UnitIsGiven = False Then

                        game.Data.UnitObj([loop]).LastAP = -1
                        p = 0
                        s = 0
                        If game.Data.UnitObj([loop]).SFCount > - 1 Then
                            For v = 0 To game.Data.UnitObj([loop]).SFCount
                                vix = game.Data.UnitObj([loop]).SFList(v)
                                If 0 > game.Data.SFObj(vix).Rdn Then game.Data.SFObj(vix).Rdn = 0
                                If 0 > game.Data.SFObj(vix).Ap Then game.Data.SFObj(vix).Ap = 0
                                cnt = game.Data.SFObj(vix).Type
                                loop3 = game.Data.SFObj(vix).Qty
                                ' s totals basic supply need (BasicSupplyNeed times quantity), and
                                ' p totals what SFSupplyUse asks for. Negative readiness and AP
                                ' are reset to 0 while summing.
                                s = s + game.Data.SFTypeObj(cnt).BasicSupplyNeed * loop3
                                If game.Data.SFTypeObj(cnt).BasicSupplyNeed > 0 And s = 0 Then s = 1

                                vuse = game.HandyFunctionsObj.SFSupplyUse(vix)
                                p = p + vuse
                            Next

                            ' Supply comes from the unit itself, or from the unit it is on board
                            ' of. rc is the share of demand p the pool covers, at most 1. For
                            ' example, supply 60 against demand 80 gives 0.75, and zero demand
                            ' gives 1.
                            If game.Data.UnitObj([loop]).OnBoard = -1 Then
                                If p > game.Data.UnitObj([loop]).Supply Then
                                    rc = game.Data.UnitObj([loop]).Supply / p
                                Else
                                    rc = 1
                                End If
                                If p > s Then
                                    If s < game.Data.UnitObj([loop]).Supply Then
                                        tp2 = (game.Data.UnitObj([loop]).Supply - s) / (p - s)
                                        If tp2 > 1 Then tp2 = 1
                                    Else
                                        tp2 = 0
                                    End If
                                Else
                                    tp2 = 1
                                End If
                            Else
                                If p > game.Data.UnitObj(game.Data.UnitObj([loop]).OnBoard).Supply Then
                                    rc = game.Data.UnitObj(game.Data.UnitObj([loop]).OnBoard).Supply / p
                                Else
                                    rc = 1
                                End If
                                If p > s Then
                                    If s < game.Data.UnitObj(game.Data.UnitObj([loop]).OnBoard).Supply Then
                                        tp2 = (game.Data.UnitObj(game.Data.UnitObj([loop]).OnBoard).Supply - s) / (p - s)
                                        If tp2 > 1 Then tp2 = 1
                                    Else
                                        tp2 = 0
                                    End If
                                Else
                                    tp2 = 1
                                End If
                            End If
                        End If


                        readChange = 0
                        supplyGivenWeight = 0
                        safemod = 0
                        If game.Data.UnitObj([loop]).SFCount > - 1 Then
                            For z = 0 To game.Data.UnitObj([loop]).SFCount
                                x = game.Data.UnitObj([loop]).SFList(z)
                                code = game.Data.SFObj(x).Type
                                loop3 = game.Data.SFObj(x).Qty
                                supplyGiven = game.HandyFunctionsObj.SFSupplyUse(x)
                                lmts = supplyGiven
                                supplyNeed = game.Data.SFTypeObj(code).BasicSupplyNeed * loop3
                                If game.Data.SFTypeObj(code).BasicSupplyNeed > 0 And supplyNeed = 0 Then
                                    supplyNeed = 1
                                    'Notice: a sf that does not need any supply could potentially get a surplus of supply for all units
                                    'However this would cost only min. 1 sf worth, so should not impact the game in a big way, and
                                    'support equipment is cheaper so will reduce this effect
                                End If
                                ' rc was fixed before this loop, so the deductions made per
                                ' subformation below do not shrink the share given to later ones.
                                r = rc

                                ' tp is the fraction of this subformation's basic need met by its
                                ' granted supply, capped at 1.
                                sup = Int(lmts * r)
                                If sup >= supplyNeed Then tp = 1 Else tp = sup / supplyNeed
                                readChange = readChange + loop3
                                supplyGivenWeight = supplyGivenWeight + sup
                                safemod = safemod + (loop3 * tp)
                                tot = game.Data.SFObj(x).Rdn

                                ' Readiness moves around the 0.5 point. tp = 1 with RuleVar(59) =
                                ' 10 adds 10, tp = 0.25 with RuleVar(61) = 20 removes 10, and
                                ' exactly 0.5 leaves it unchanged. RuleVar(60) is the floor.
                                If tp > 0.5 Then
                                    change = Math.Floor(game.Data.RuleVar(59) * 2 * (tp - 0.5))
                                    game.Data.SFObj(x).Rdn = game.Data.SFObj(x).Rdn + change
                                ElseIf tp < 0.5 Then
                                    change = Math.Floor(game.Data.RuleVar(61) * 2 * (0.5 - tp))
                                    game.Data.SFObj(x).Rdn = game.Data.SFObj(x).Rdn - change
                                End If
                                If game.Data.SFObj(x).Rdn < game.Data.RuleVar(60) Then
                                    game.Data.SFObj(x).Rdn = game.Data.RuleVar(60)
                                End If

                                If game.Data.RuleVar(399) > 0 Then
                                    ' And binds tighter than Or: vigor is lost if the unit
                                    ' attacked with offensive combat, or if it moved at all. The
                                    ' loss is RuleVar(398), with a floor of 1.
                                    If game.Data.UnitObj([loop]).DidAttack And game.Data.UnitObj([loop]).offensiveCombat > 0 Or game.Data.UnitObj([loop]).DidMove Then
                                        change = game.Data.RuleVar(398)
                                        game.Data.SFObj(x).Vigor = game.Data.SFObj(x).Vigor - change
                                        If game.Data.SFObj(x).Vigor < 1 Then game.Data.SFObj(x).Vigor = 1

                                    Else
                                        'Vigor
                                        vproc = 0
                                        If game.Data.UnitObj([loop]).X > -1 Then
                                            For v = 0 To game.Data.RegimeCounter
                                                ' vproc becomes 1 when any other regime has ZOC
                                                ' points on the unit's map 0 hex. It is forced back
                                                ' to 0 for AI regimes.
                                                If v <> game.Data.Turn AndAlso game.Data.MapObj(0).HexObj(game.Data.UnitObj([loop]).X, game.Data.UnitObj([loop]).Y).ZocPts(v) > 0 Then vproc = 1
                                            Next

                                        End If
                                        vchange = 100

                                        If game.Data.RegimeObj(game.Data.Turn).AI Then
                                            vproc = 0
                                        End If

                                        ' Each applicable factor multiplies the base 100 by 1.5:
                                        ' no enemy ZOC, RuleVar(393) = 1, and an AI regime.
                                        If 0 = vproc Then
                                            vchange = vchange * 1.5
                                        End If
                                        If CInt(Val(game.Data.RuleVar(393))) = 1 Then
                                            vchange = vchange * 1.5
                                        End If

                                        If game.Data.RegimeObj(game.Data.Turn).AI Then
                                            vchange = vchange * 1.5
                                        End If
                                        ' For a human unit that fought defensively, readiness cuts
                                        ' recovery twice: by min(50, Rdn/2)% and by Rdn%.
                                        ' Readiness 80 turns 150 into 60, then 48.
                                        If game.Data.UnitObj([loop]).defensiveCombat > 0 And Not game.Data.RegimeObj(game.Data.Turn).AI Then
                                            vchange = vchange * (Math.Min(50, Math.Min(100, game.Data.SFObj(x).Rdn) / 2) / 100)
                                            vchange = vchange * ((Math.Min(100, game.Data.SFObj(x).Rdn)) / 100)
                                            If vchange < 0 Then vchange = 0
                                        End If


                                        ' For a human regime, recovery is finally scaled by
                                        ' current vigor (at least 20). For example, 150 at
                                        ' RuleVar(399) = 20 gives 30, and vigor 50 gives
                                        ' Ceiling(15), so vigor rises to 65. Vigor is capped at
                                        ' 100.
                                        vchange = vchange * game.Data.RuleVar(399) / 100
                                        If Not game.Data.RegimeObj(game.Data.Turn).AI Then
                                            vchange = Math.Ceiling((vchange * Math.Max(20, game.Data.SFObj(x).Vigor) / 100))
                                        End If


                                        game.Data.SFObj(x).Vigor = game.Data.SFObj(x).Vigor + vchange
                                        If game.Data.SFObj(x).Vigor > 100 Then game.Data.SFObj(x).Vigor = 100
                                    End If
                                End If

                                vix = 100
                                If game.Data.RuleVar(399) > 0 Then
                                    ' Vigor limits readiness through Ceiling(Sqrt(vigor) * 10).
                                    ' Vigor 49 caps readiness at 70 and vigor 100 at 100. Without
                                    ' vigor rules the cap stays at 100.
                                    vix = Math.Ceiling(Math.Sqrt(game.Data.SFObj(x).Vigor) * 10)
                                    'Max vix of 90 at a vigor of 81
                                    If vix > 100 Then vix = 100
                                End If

                                If game.Data.SFObj(x).Rdn > vix Then
                                    game.Data.SFObj(x).Rdn = vix
                                End If
                                ' Unless RuleVar(814) is at least 1, the granted supply is taken
                                ' from the same pool it was measured against.
                                If game.Data.RuleVar(814) < 1 Then
                                    'Remove supply usage
                                    If game.Data.UnitObj([loop]).OnBoard = -1 Then
                                        game.Data.UnitObj([loop]).Supply = game.Data.UnitObj([loop]).Supply - sup
                                    Else
                                        game.Data.UnitObj(game.Data.UnitObj([loop]).OnBoard).Supply = game.Data.UnitObj(game.Data.UnitObj([loop]).OnBoard).Supply - sup
                                    End If
                                End If
                            Next

                            ' safemod becomes the quantity-weighted average of tp. Shortfall
                            ' lowers SupplyConsume by Round(RuleVar(437) * (1 - safemod)), with a
                            ' floor of 0, and full supply raises it by Round(RuleVar(437) * 2),
                            ' capped at 100. For example, RuleVar(437) = 20 and safemod 0.75 give
                            ' -5. Zero total quantity sets it to 0.
                            If readChange > 0 Then
                                safemod = safemod / readChange
                                If safemod < 1 Then
                                    change = Math.Round(game.Data.RuleVar(437) * (1 - safemod))
                                    game.Data.UnitObj([loop]).SupplyConsume = game.Data.UnitObj([loop]).SupplyConsume - change
                                    If 0 > game.Data.UnitObj([loop]).SupplyConsume Then game.Data.UnitObj([loop]).SupplyConsume = 0
                                Else
                                    change = Math.Round(game.Data.RuleVar(437) * 2)
                                    game.Data.UnitObj([loop]).SupplyConsume = game.Data.UnitObj([loop]).SupplyConsume + change
                                    If 100 < game.Data.UnitObj([loop]).SupplyConsume Then game.Data.UnitObj([loop]).SupplyConsume = 100
                                End If
                            Else
                                game.Data.UnitObj([loop]).SupplyConsume = 0
                            End If

                            MaxReadinessRule([loop])
                        End If
                    Else
                        'unit supply consume is set to 100
                        game.Data.UnitObj([loop]).SupplyConsume = 100
                    End If
                End If

            Next

        End If

        ' Second pass: covers all of the current turn's units that were not given, PreDef ones
        ' included, using whatever SupplyConsume they now hold.
        If game.Data.UnitCounter > - 1 Then
            For [loop] = 0 To game.Data.UnitCounter
                If game.Data.UnitObj([loop]).Regime = game.Data.Turn Then
                    If game.Data.UnitObj([loop]).UnitIsGiven = False Then
                        If game.Data.UnitObj([loop]).SFCount > - 1 Then
                            For z = 0 To game.Data.UnitObj([loop]).SFCount
                                x = game.Data.UnitObj([loop]).SFList(z)
                                ' AP is 50 plus half the readiness, scaled by SupplyConsume and
                                ' capped at 100 before the type's ApMod. For example, readiness 80
                                ' gives 90, or 45 at SupplyConsume 50.
                                game.Data.SFObj(x).Ap = 50
                                game.Data.SFObj(x).Ap = game.Data.SFObj(x).Ap + Math.Floor(game.Data.SFObj(x).Rdn * 0.5)
                                game.Data.SFObj(x).Ap = Math.Floor(game.Data.SFObj(x).Ap * game.Data.UnitObj([loop]).SupplyConsume / 100)
                                If game.Data.SFObj(x).Ap > 100 Then
                                    game.Data.SFObj(x).Ap = 100 'Make sure AP not more than 100
                                End If
                                game.Data.SFObj(x).Ap = game.Data.SFObj(x).Ap * game.Data.SFTypeObj(game.Data.SFObj(x).Type).ApMod
                                y = game.HandyFunctionsObj.GetSfEPGrowth(x)
                                ' EP grows by GetSfEPGrowth times the AP fraction and is capped at
                                ' that growth times RuleVar(42).
                                game.Data.SFObj(x).EP = game.Data.SFObj(x).EP + (y * (game.Data.SFObj(x).Ap / 100))
                                If y * game.Data.RuleVar(42) < game.Data.SFObj(x).EP Then
                                    game.Data.SFObj(x).EP = y * game.Data.RuleVar(42)
                                End If
                                ' Placed subformations of Theater 1 types, or any placed
                                ' subformation on a sea hex, get at least RuleVar(44) AP.
                                If game.Data.UnitObj([loop]).X >= 0 AndAlso (game.Data.SFTypeObj(game.Data.SFObj(x).Type).Theater = 1 Or game.Data.LandscapeTypeObj(game.Data.MapObj(game.Data.UnitObj([loop]).Map).HexObj(game.Data.UnitObj([loop]).X, game.Data.UnitObj([loop]).Y).LandscapeType).IsSea) Then
                                    If game.Data.RuleVar(44) > game.Data.SFObj(x).Ap Then
                                        game.Data.SFObj(x).Ap = game.Data.RuleVar(44)
                                    End If
                                End If
                                If game.Data.UnitObj([loop]).SetAPToZero = 1 Then game.Data.SFObj(x).Ap = 0
                            Next
                        End If
                    End If
                End If
                ' SetAPToZero is consumed here. It is reset for every unit in the list, including
                ' units of other regimes.
                game.Data.UnitObj([loop]).SetAPToZero = 0
            Next
        End If
        MaximumHQSuppliesRule()
    End Sub
End Class
