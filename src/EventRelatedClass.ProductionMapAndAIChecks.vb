' Integer helpers for event scripts that read game.Data and, for one check, game.AIObj: unit and
' subformation totals, location production, area lookups, road, river and bridge sides of a hex,
' and AI strength and entrenchment estimates around a location. Every Check function takes four
' Integer arguments and returns an Integer, and many ignore their last one or two arguments. The
' three AI estimators first mark the hexes in range and then sum subformation power over them, so
' each works only from the current map and the regime whose turn it is (game.Data.Turn).
' ExecGiveRegimeResP is the only member here that writes game state.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Partial Public Class EventRelatedClass
	
	''' <summary>
	''' Adds a fixed per-subformation fuel figure for all non-predefined units of regime regnr, on
	''' or off the map. The figure comes from the subformation type alone and is not multiplied by
	''' Qty. For example, FuelForMove 2, FuelForAttack 3 and FuelForAttackDef 1 give 2*5 + 3*5 + 1*3
	''' = 28. Passing fueltyp = -1 counts every fuel slot, and subformations whose slot resolves to
	''' -1 are skipped.
	''' </summary>
	Public Function CheckMaxFuelUsed(ByVal regnr As Integer, ByVal fueltyp As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer
		
		Dim a, b As Integer
		Dim i As Integer
		Dim h, ua, ub As Integer
		Dim j As Integer
		Dim k As Integer
		Dim fuelreg As Integer
		Dim fuelamount As Integer
		
		
		CheckMaxFuelUsed = 0
		
		For a = 0 To game.Data.UnitCounter
			If game.Data.UnitObj(a).PreDef = -1 And game.Data.UnitObj(a).Regime = regnr Then
				For b = 0 To game.Data.UnitObj(a).SFCount
					
					i = game.Data.UnitObj(a).SFList(b)
					j = game.Data.SFObj(i).Type
					fuelreg = game.Data.SFTypeObj(j).FuelRegimeVar
					' When rule variable 949 is positive, the fuel slot is resolved again from the
					' unit's real map position, so the same subformation type can count toward a
					' different slot depending on where the unit stands.
					If game.Data.RuleVar(949) > 0 Then fuelreg = game.HandyFunctionsObj.GetFuelSlot949(fuelreg, game.Data.UnitObj(a).RealX(game), game.Data.UnitObj(a).RealY(game))
					
					If fuelreg > -1 And (fueltyp = -1 Or fueltyp = fuelreg) Then
						fuelamount = game.Data.SFTypeObj(j).FuelForMove * 5
						fuelamount = fuelamount + game.Data.SFTypeObj(j).FuelForAttack * 5
						fuelamount = fuelamount + game.Data.SFTypeObj(j).FuelForAttackDef * 3
						
						
						CheckMaxFuelUsed = CheckMaxFuelUsed + fuelamount
						
					End If
					
					
				Next 
			End If
		Next 
		
	End Function
	
	''' <summary>
	''' Reads the location on the hex at game.EditObj.AreaX/AreaY of map 0, not at any passed
	''' coordinate. what = 0, 1 or 2 picks Production, ProdPercent or ProdPointRemainder for slot 0
	''' to 3. It returns 0 when no hex is selected, the hex has no location, or what or slot is out
	''' of range.
	''' </summary>
	Function CheckProduction(ByVal slot As Integer, ByVal what As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer
		
		Dim vloc As Integer
		
		
		CheckProduction = 0
		
		If game.EditObj.AreaX > -1 And game.EditObj.AreaY > -1 Then
			vloc = game.Data.MapObj(0).HexObj(game.EditObj.AreaX, game.EditObj.AreaY).Location
			If vloc > -1 Then
				If what = 0 And slot >= 0 And slot <= 3 Then
					CheckProduction = game.Data.LocObj(vloc).Production(slot)
				ElseIf what = 1 And slot >= 0 And slot <= 3 Then 
					CheckProduction = game.Data.LocObj(vloc).ProdPercent(slot)
				ElseIf what = 2 And slot >= 0 And slot <= 3 Then 
					CheckProduction = game.Data.LocObj(vloc).ProdPointRemainder(slot)
					
				End If
			End If
		End If
		
		
	End Function
	
	''' <summary>
	''' Returns the ID of the first area whose Slot and Code both match, scanning in index order, so
	''' if several areas match only the lowest-indexed one is seen. It returns -1 when none match.
	''' </summary>
	Function CheckDefinedArea(ByVal slot As Integer, ByVal code As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer
		
		Dim b As Integer
		
		
		CheckDefinedArea = -1
		
		For b = 0 To game.Data.AreaCounter
			If game.Data.AreaObj(b).Slot = slot And game.Data.AreaObj(b).Code = code Then
				CheckDefinedArea = game.Data.AreaObj(b).ID
				Exit Function
				
			End If
		Next 
		
	End Function
	
	''' <summary>
	''' Unlike the other hex checks here, which read map 0, this one reads the map selected by
	''' game.EditObj.EventMap. It returns -1 when the hex has no location.
	''' </summary>
	Function CheckHexPeople(ByVal x As Integer, ByVal y As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer
		
		Dim vloc As Integer = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Location
		If vloc = -1 Then Return -1
		
		Return game.Data.LocObj(vloc).People
		
	End Function
	
	Function CheckDrawGame(ByVal x As Integer, ByVal y As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer
		
		If game.Data.PbemDrawGame > 0 Then
			CheckDrawGame = 1
		Else
			CheckDrawGame = 0
		End If
		
	End Function
	
	''' <summary>
	''' Counts non-sleeping regimes whose index is above the current game.Data.Turn. The count is 0
	''' when the current regime has the highest index.
	''' </summary>
	Function CheckNonSleepReg(ByVal x As Integer, ByVal y As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer
		
		Dim a As Integer
		
		CheckNonSleepReg = 0
		
		For a = game.Data.Turn + 1 To game.Data.RegimeCounter
			If game.Data.RegimeObj(a).Sleep = False Then
				CheckNonSleepReg = CheckNonSleepReg + 1
			End If
		Next 
		
	End Function
	
	''' <summary>
	''' x * 100 / y is computed as a Double and rounded by CInt, which rounds halves to even: x = 1,
	''' y = 3 gives 33, and x = 1, y = 8 gives 12.5, which rounds to 12. A y of 0 is treated as 1,
	''' so x = 5, y = 0 returns 500 instead of failing.
	''' </summary>
	Function CheckCalcPercent(ByVal x As Integer, ByVal y As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer
		
		If y = 0 Then y = 1
		
		CheckCalcPercent = CInt(x * 100 / y)
		
	End Function
	
	Function CheckLocCounter(ByVal x As Integer, ByVal y As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer
		
		CheckLocCounter = game.Data.LocCounter
		
	End Function
	
	''' <summary>
	''' x is a location index, and -1 passes straight through as -1 so that chained lookups on "no
	''' location" stay at -1.
	''' </summary>
	Function CheckLocX(ByVal x As Integer, ByVal y As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer
		
		If x = -1 Then
			CheckLocX = -1
		Else
			CheckLocX = game.Data.LocObj(x).X
		End If
		
	End Function
	
	Function CheckLocY(ByVal x As Integer, ByVal y As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer
		
		If x = -1 Then
			CheckLocY = -1
		Else
			CheckLocY = game.Data.LocObj(x).Y
		End If
		
	End Function
	
	''' <summary>
	''' f selects one hex side from 0 to 5, or -1 for any side. The result is the road type on the
	''' lowest-numbered matching side that has a road (value above -1), or -1 if none does.
	''' </summary>
	Function CheckRoadType(ByVal x As Integer, ByVal y As Integer, ByVal f As Integer, ByVal y2 As Integer) As Integer
		
		Dim a, b As Integer
		
		
		For a = 0 To 5
			If f = -1 Or f = a Then
				b = game.Data.MapObj(0).HexObj(x, y).RoadType(a)
				If b > -1 Then
					CheckRoadType = b
					
					Exit Function
				End If
			End If
		Next 
		
		CheckRoadType = -1
		
	End Function
	
	''' <summary>
	''' Returns 1 if any of the six sides of the map-0 hex has road type rt. Because a side without
	''' a road holds -1 here, passing rt = -1 returns 1 whenever at least one side lacks a road.
	''' </summary>
	Function CheckRoadTypeSpecific(ByVal x As Integer, ByVal y As Integer, ByVal rt As Integer, ByVal y2 As Integer) As Integer
		
		Dim a, b As Integer
		
		
		For a = 0 To 5
			b = game.Data.MapObj(0).HexObj(x, y).RoadType(a)
			If b = rt Then
				CheckRoadTypeSpecific = 1
				
				Exit Function
			End If
		Next 
		
		CheckRoadTypeSpecific = 0
		
	End Function
	
	''' <summary>
	''' Gives the percentage of a regime's non-HQ power, limited to subformations with People =
	''' unitppl, that sits under qualifying HQs. Qualifying HQs are non-predefined, regime-owned,
	''' historical HQs whose historical Type equals 4 + hqlevel and whose historical People equals
	''' hqppl. For example, a total of 200 power points with 50 of them in such chains gives 25.
	''' </summary>
	Function CheckPeopleUnderHQ(ByVal hqlevel As Integer, ByVal unitppl As Integer, ByVal hqppl As Integer, ByVal regnr As Integer) As Integer
		
		Dim a, b, c, i As Integer
		Dim j, h, ua As Integer
		Dim ub, uc As Integer
		' Both flag arrays have one slot per unit index, from 0 to UnitCounter.
		Dim ok(game.Data.UnitCounter) As Boolean
		Dim inchain(game.Data.UnitCounter) As Boolean
		Dim x As Integer
		Dim y As Integer
		Dim q As Integer
		
		For a = 0 To game.Data.UnitCounter
			If game.Data.UnitObj(a).IsHQ = True And game.Data.UnitObj(a).Historical > -1 Then
				If game.Data.UnitObj(a).PreDef = -1 And game.Data.UnitObj(a).Regime = regnr Then
					If game.Data.HistoricalUnitObj(game.Data.UnitObj(a).Historical).Type = 4 + hqlevel Then
						
						c = 0
						If game.Data.HistoricalUnitObj(game.Data.UnitObj(a).Historical).People = hqppl Then c = 1
						If c = 1 Then ok(a) = True
						
						
					End If
				End If
			End If
		Next 
		
		' Marks every non-HQ regime unit that IsUnitInHQChain places under any flagged HQ. A unit
		' under two flagged HQs is still marked only once.
		For a = 0 To game.Data.UnitCounter
			If ok(a) = True Then
				For b = 0 To game.Data.UnitCounter
					If game.Data.UnitObj(b).IsHQ = False And game.Data.UnitObj(b).PreDef = -1 And game.Data.UnitObj(b).Regime = regnr Then
						If game.HandyFunctionsObj.IsUnitInHQChain(b, a) = True Then
							inchain(b) = True
						End If
					End If
				Next 
			End If
		Next 
		
		
		x = 0
		y = 0
		
		
		For a = 0 To game.Data.UnitCounter
			If game.Data.UnitObj(a).IsHQ = False And game.Data.UnitObj(a).PreDef = -1 And game.Data.UnitObj(a).Regime = regnr Then
				
				For b = 0 To game.Data.UnitObj(a).SFCount
					
					i = game.Data.UnitObj(a).SFList(b)
					
					If game.Data.SFObj(i).People = unitppl Then
						' Power here is Qty times the type's PowerPts. The same product goes into
						' the overall total x and, for units marked as in a chain, into y.
						q = game.Data.SFObj(i).Qty * game.Data.SFTypeObj(game.Data.SFObj(i).Type).PowerPts
						x = x + q
						If inchain(a) = True Then y = y + q
					End If
				Next 
			End If
		Next 
		
		
		' A regime with no matching subformations returns 0, which also avoids dividing by zero.
		If x = 0 Then
			Return 0
		Else
			Return CInt(y * 100 / x)
		End If
		
	End Function
	
	''' <summary>
	''' Same side selection as CheckRoadType (f = -1 means any side), applied to RiverType. It
	''' returns -1 when no selected side has a river.
	''' </summary>
	Function CheckRiverType(ByVal x As Integer, ByVal y As Integer, ByVal f As Integer, ByVal y2 As Integer) As Integer
		
		Dim a, b As Integer
		
		For a = 0 To 5
			If f = -1 Or f = a Then
				b = game.Data.MapObj(0).HexObj(x, y).RiverType(a)
				If b > -1 Then
					CheckRiverType = b
					Exit Function
				End If
			End If
		Next 
		
		CheckRiverType = -1
		
	End Function
	
	''' <summary>
	''' Returns 1 if any selected side of the map-0 hex has a bridge, where f = -1 means all six
	''' sides, and 0 otherwise.
	''' </summary>
	Public Function CheckBridgeType(ByVal x As Integer, ByVal y As Integer, ByVal f As Integer, ByVal y2 As Integer) As Integer
		
		Dim a As Integer
		
		
		For a = 0 To 5
			If (f = -1 Or f = a) Then
				If game.Data.MapObj(0).HexObj(x, y).Bridge(a) = True Then
					CheckBridgeType = 1
					
					Exit Function
				End If
			End If
		Next 
		
		CheckBridgeType = 0
		
	End Function
	
	''' <summary>
	''' Sums Qty * BasicSupplyNeed over non-predefined units of regime regnr. Unlike
	''' CheckMaxFuelUsed, it counts only units placed on the map (X &gt; -1).
	''' </summary>
	Public Function CheckTotalSupplyUse(ByVal regnr As Integer, ByVal y As Integer, ByVal f As Integer, ByVal y2 As Integer) As Integer
		
		Dim s, u, w, el As Integer
		Dim ua, ub, i As Integer
		Dim unr, sfnr As Integer
		Dim s2 As Integer
		Dim uc, j, e As Integer
		Dim sftype As Integer
		
		CheckTotalSupplyUse = 0
		
		For u = 0 To game.Data.UnitCounter
			If game.Data.UnitObj(u).X > -1 Then
				If game.Data.UnitObj(u).PreDef = -1 And game.Data.UnitObj(u).Regime = regnr Then
					For s = 0 To game.Data.UnitObj(u).SFCount
						sfnr = game.Data.UnitObj(u).SFList(s)
						sftype = game.Data.SFObj(sfnr).Type
						CheckTotalSupplyUse = CheckTotalSupplyUse + game.Data.SFObj(sfnr).Qty * game.Data.SFTypeObj(sftype).BasicSupplyNeed
						
					Next 
				End If
			End If
		Next 
		
	End Function
	
	
	
	
	
	''' <summary>
	''' Estimates enemy power near location loc for the regime whose turn it is. Hexes within
	''' Manhattan grid distance dist of the location are seeded at level 1, and dist &gt;= 999 seeds
	''' the whole map. AreaCheck then grows by up to dist2 rings through non-sea hexes only, while
	''' AreaCheckPlus grows by dist2 rings across any terrain. Units on AreaCheck hexes count in
	''' full, and units on hexes only AreaCheckPlus reached count only for subformation types with
	''' Theater &gt; 0. When aigroup is above 49, the function returns 0 after marking.
	''' </summary>
	Function CheckAIGetEnemyStrength(ByVal loc As Integer, ByVal aigroup As Integer, ByVal dist As Integer, ByVal dist2 As Integer) As Integer
		
		Dim i As Integer
		Dim ua, ub, uc, j, k, h, ud As Integer
		Dim lvl, num, unskewedstr As Integer
		Dim f, g, l As Integer
		Dim vl, vk, m As Integer
		Dim n As Integer
		Dim ue, uf As Integer
		
		Dim AreaCheck()() As Integer
		Dim AreaCheckPlus()() As Integer
		Dim point As Coordinate
		
		Dim unr, sfnr As Integer
		
		
		CheckAIGetEnemyStrength = 0
		
		vl = game.Data.LocObj(loc).X
		vk = game.Data.LocObj(loc).Y
		
		
		
		num = 0
		
		'Change distance
		ReDim AreaCheck(game.Data.MapObj(0).MapWidth)
		For f = 0 To game.Data.MapObj(0).MapWidth
			ReDim AreaCheck(f)(game.Data.MapObj(0).MapHeight)
		Next 
		
		ReDim AreaCheckPlus(game.Data.MapObj(0).MapWidth)
		For f = 0 To game.Data.MapObj(0).MapWidth
			ReDim AreaCheckPlus(f)(game.Data.MapObj(0).MapHeight)
		Next 
		
		
		'Change distance
		
		lvl = 0
		
		' g caps the number of flood rings. Seeds hold 1, ring n holds n + 1, and a g of 0 or less
		' adds no ring.
		g = dist2
		
		
		
		For f = 0 To game.Data.MapObj(0).MapWidth
			For h = 0 To game.Data.MapObj(0).MapHeight
				
				AreaCheck(f)(h) = 0
				AreaCheckPlus(f)(h) = 0
				
				'Change distance
				If Math.Abs(vl - f) + Math.Abs(vk - h) <= dist Then
					AreaCheck(f)(h) = 1
					AreaCheckPlus(f)(h) = 1
				End If
				
				If dist >= 999 Then
					AreaCheck(f)(h) = 1
					AreaCheckPlus(f)(h) = 1
				End If
				
				
			Next 
		Next 
		
		
		k = 1
		lvl = 0
		
		' Each pass expands from the hexes stamped in the previous pass, and only into hexes still
		' at 0, so a hex keeps the lowest level that reaches it. The loop stops when a pass stamps
		' nothing or lvl passes g. The land flood does not enter sea hexes, but a sea hex seeded
		' by distance can still spread to its land neighbours.
		Do Until k = 0
			
			k = 0
			lvl = lvl + 1
			If lvl <= g Then
				For f = 0 To game.Data.MapObj(0).MapWidth
					For h = 0 To game.Data.MapObj(0).MapHeight
						If AreaCheck(f)(h) = lvl Then
							
							For m = 1 To 6
								point = game.HandyFunctionsObj.HexNeighbour(f, h, 0, m)
								If point.onmap = True Then
									If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(point.x, point.y).LandscapeType).IsSea = False Then
										If AreaCheck(point.x)(point.y) = 0 Then
											AreaCheck(point.x)(point.y) = lvl + 1
											k = 1
											
										End If
									End If
								End If
							Next 
							
						End If
					Next 
				Next 
				
			End If
			
		Loop 
		
		'deep water
		k = 1
		lvl = 0
		
		Do Until k = 0
			
			k = 0
			lvl = lvl + 1
			If lvl <= g Then
				For f = 0 To game.Data.MapObj(0).MapWidth
					For h = 0 To game.Data.MapObj(0).MapHeight
						If AreaCheckPlus(f)(h) = lvl Then
							
							For m = 1 To 6
								point = game.HandyFunctionsObj.HexNeighbour(f, h, 0, m)
								If point.onmap = True Then
									If AreaCheckPlus(point.x)(point.y) = 0 Then
										AreaCheckPlus(point.x)(point.y) = lvl + 1
										k = 1
										
									End If
								End If
							Next 
							
						End If
					Next 
				Next 
				
			End If
			
		Loop 
		
		'end of find
		If aigroup > 49 Then Exit Function
		
		'calculate base strength
		Dim basestrength As Integer = 0
		
		For f = 0 To game.Data.MapObj(0).MapWidth
			For h = 0 To game.Data.MapObj(0).MapHeight
				
				If AreaCheck(f)(h) > 0 Then
					'land
					For i = 0 To game.Data.MapObj(0).HexObj(f, h).UnitCounter
						unr = game.Data.MapObj(0).HexObj(f, h).UnitList(i)
						If game.Data.UnitObj(unr).Regime <> game.Data.Turn Then
							For j = 0 To game.Data.UnitObj(unr).SFCount
								sfnr = game.Data.UnitObj(unr).SFList(j)
								uc = game.Data.SFObj(sfnr).Type
								lvl = 0
								' aigroup < 0 counts raw PowerPts * Qty. Otherwise the power is
								' scaled by AIRoleScore(aigroup) / 100, and types with a zero or
								' negative score add nothing. For example, PowerPts 10, Qty 3 and
								' score 50 give 15. The Double product is narrowed back into the
								' Integer lvl on assignment, which Option Strict Off allows.
								If aigroup < 0 Then
									lvl = game.Data.SFTypeObj(uc).PowerPts * game.Data.SFObj(sfnr).Qty
								ElseIf game.Data.SFTypeObj(uc).AIRoleScore(aigroup) > 0 Then 
									lvl = game.Data.SFTypeObj(uc).PowerPts * game.Data.SFObj(sfnr).Qty * (game.Data.SFTypeObj(uc).AIRoleScore(aigroup) / 100)
								End If
								
								' Units of every other regime are visited, and the relation of the
								' current regime to the owner decides their weight: relation 2
								' drops the unit to 0, and relation 1 scales it by rule variable
								' 246.
								If game.Data.RegimeObj(game.Data.Turn).RegimeRel(game.Data.UnitObj(unr).Regime) = 2 Then
									lvl = 0
								ElseIf game.Data.RegimeObj(game.Data.Turn).RegimeRel(game.Data.UnitObj(unr).Regime) = 1 Then 
									lvl = CInt(lvl * game.Data.RuleVar(246))
								End If
								
								' While rule variable 263 is below 1, subformations of sleeping
								' regimes count as zero.
								If game.Data.RuleVar(263) < 1 And game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).Sleep = True Then lvl = 0
								
								
								basestrength = basestrength + lvl
								
							Next 
						End If
					Next 
				ElseIf AreaCheckPlus(f)(h) > 0 Then 
					'sea
					For i = 0 To game.Data.MapObj(0).HexObj(f, h).UnitCounter
						unr = game.Data.MapObj(0).HexObj(f, h).UnitList(i)
						If game.Data.UnitObj(unr).Regime <> game.Data.Turn Then
							For j = 0 To game.Data.UnitObj(unr).SFCount
								sfnr = game.Data.UnitObj(unr).SFList(j)
								uc = game.Data.SFObj(sfnr).Type
								' In hexes reached only by the any-terrain flood, only
								' subformation types with Theater above 0 are counted.
								If game.Data.SFTypeObj(uc).Theater > 0 Then
									
									lvl = 0
									If aigroup < 0 Then
										lvl = lvl + game.Data.SFTypeObj(uc).PowerPts * game.Data.SFObj(sfnr).Qty
									ElseIf game.Data.SFTypeObj(uc).AIRoleScore(aigroup) > 0 Then 
										lvl = lvl + game.Data.SFTypeObj(uc).PowerPts * game.Data.SFObj(sfnr).Qty * (game.Data.SFTypeObj(uc).AIRoleScore(aigroup) / 100)
									End If
									
									
									
									If game.Data.RegimeObj(game.Data.Turn).RegimeRel(game.Data.UnitObj(unr).Regime) = 2 Then
										lvl = 0
									ElseIf game.Data.RegimeObj(game.Data.Turn).RegimeRel(game.Data.UnitObj(unr).Regime) = 1 Then 
										lvl = CInt(lvl * game.Data.RuleVar(246))
									End If
									
									If game.Data.RuleVar(263) < 1 And game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).Sleep = True Then lvl = 0
									
									
									basestrength = basestrength + lvl
									
								End If
								
							Next 
						End If
					Next 
				End If
			Next 
		Next 
		
		Return basestrength
		
	End Function
	
	''' <summary>
	''' Uses the same range marking and per-subformation weighting as CheckAIGetEnemyStrength, but
	''' sums only hexes with AreaCheck above 0. It returns the enemy CurrentEntrench averaged over
	''' subformations and weighted by each one's counted power. If aigroup is above 49, it returns
	''' the Integer default of 0 after the marking.
	''' </summary>
	Function CheckAIGetEnemyEntrench(ByVal loc As Integer, ByVal aigroup As Integer, ByVal dist As Integer, ByVal dist2 As Integer) As Integer
		
		Dim i As Integer
		Dim ua, ub, ec, j, k, h, ud As Integer
		Dim lvl, num, unskewedstr As Integer
		Dim f, g, l As Integer
		Dim vl, vk, m As Integer
		Dim n As Integer
		Dim ue, uf As Integer
		
		Dim AreaCheck()() As Integer
		Dim AreaCheckPlus()() As Integer
		Dim point As Coordinate
		
		Dim unr, sfnr As Integer
		Dim ep As Double
		
		
		vl = game.Data.LocObj(loc).X
		vk = game.Data.LocObj(loc).Y
		
		
		
		num = 0
		
		'Change distance
		ReDim AreaCheck(game.Data.MapObj(0).MapWidth)
		For f = 0 To game.Data.MapObj(0).MapWidth
			ReDim AreaCheck(f)(game.Data.MapObj(0).MapHeight)
		Next 
		
		ReDim AreaCheckPlus(game.Data.MapObj(0).MapWidth)
		For f = 0 To game.Data.MapObj(0).MapWidth
			ReDim AreaCheckPlus(f)(game.Data.MapObj(0).MapHeight)
		Next 
		
		
		'Change distance
		
		lvl = 0
		
		g = dist2
		
		
		
		For f = 0 To game.Data.MapObj(0).MapWidth
			For h = 0 To game.Data.MapObj(0).MapHeight
				
				AreaCheck(f)(h) = 0
				AreaCheckPlus(f)(h) = 0
				
				'Change distance
				If Math.Abs(vl - f) + Math.Abs(vk - h) <= dist Then
					AreaCheck(f)(h) = 1
					AreaCheckPlus(f)(h) = 1
				End If
				
				If dist >= 999 Then
					AreaCheck(f)(h) = 1
					AreaCheckPlus(f)(h) = 1
				End If
				
				
			Next 
		Next 
		
		
		k = 1
		lvl = 0
		
		Do Until k = 0
			
			k = 0
			lvl = lvl + 1
			If lvl <= g Then
				For f = 0 To game.Data.MapObj(0).MapWidth
					For h = 0 To game.Data.MapObj(0).MapHeight
						If AreaCheck(f)(h) = lvl Then
							
							For m = 1 To 6
								point = game.HandyFunctionsObj.HexNeighbour(f, h, 0, m)
								If point.onmap = True Then
									If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(point.x, point.y).LandscapeType).IsSea = False Then
										If AreaCheck(point.x)(point.y) = 0 Then
											AreaCheck(point.x)(point.y) = lvl + 1
											k = 1
											
										End If
									End If
								End If
							Next 
							
						End If
					Next 
				Next 
				
			End If
			
		Loop 
		
		'deep water
		k = 1
		lvl = 0
		
		Do Until k = 0
			
			k = 0
			lvl = lvl + 1
			If lvl <= g Then
				For f = 0 To game.Data.MapObj(0).MapWidth
					For h = 0 To game.Data.MapObj(0).MapHeight
						If AreaCheckPlus(f)(h) = lvl Then
							
							For m = 1 To 6
								point = game.HandyFunctionsObj.HexNeighbour(f, h, 0, m)
								If point.onmap = True Then
									If AreaCheckPlus(point.x)(point.y) = 0 Then
										AreaCheckPlus(point.x)(point.y) = lvl + 1
										k = 1
										
									End If
								End If
							Next 
							
						End If
					Next 
				Next 
				
			End If
			
		Loop 
		
		'end of find
		If aigroup > 49 Then Exit Function
		
		'calculate base strength
		Dim basestrength As Integer = 0
		'calculate improved entrenchment
		Dim improvedentrench As Integer = 0
		
		For f = 0 To game.Data.MapObj(0).MapWidth
			For h = 0 To game.Data.MapObj(0).MapHeight
				
				If AreaCheck(f)(h) > 0 Then
					'land
					For i = 0 To game.Data.MapObj(0).HexObj(f, h).UnitCounter
						unr = game.Data.MapObj(0).HexObj(f, h).UnitList(i)
						If game.Data.UnitObj(unr).Regime <> game.Data.Turn Then
							For j = 0 To game.Data.UnitObj(unr).SFCount
								sfnr = game.Data.UnitObj(unr).SFList(j)
								ec = game.Data.SFObj(sfnr).Type
								lvl = 0
								If aigroup < 0 Then
									lvl = game.Data.SFTypeObj(ec).PowerPts * game.Data.SFObj(sfnr).Qty
								ElseIf game.Data.SFTypeObj(ec).AIRoleScore(aigroup) > 0 Then 
									lvl = game.Data.SFTypeObj(ec).PowerPts * game.Data.SFObj(sfnr).Qty * (game.Data.SFTypeObj(ec).AIRoleScore(aigroup) / 100)
								End If
								
								If game.Data.RegimeObj(game.Data.Turn).RegimeRel(game.Data.UnitObj(unr).Regime) = 2 Then
									lvl = 0
								ElseIf game.Data.RegimeObj(game.Data.Turn).RegimeRel(game.Data.UnitObj(unr).Regime) = 1 Then 
									lvl = CInt(lvl * game.Data.RuleVar(246))
								End If
								
								If game.Data.RuleVar(263) < 1 And game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).Sleep = True Then lvl = 0
								
								basestrength = basestrength + lvl
								' Each subformation's entrenchment is weighted by its counted
								' power. For example, weights 20 and 10 with entrenchment 50 and
								' 20 give (1000 + 200) / 30 = 40.
								improvedentrench = improvedentrench + lvl * game.Data.SFObj(sfnr).CurrentEntrench
							Next
						End If
					Next 
					
				End If
			Next 
		Next 
		
		' When nothing in range has counted power, the result is 0 rather than a division by zero.
		If basestrength = 0 Then Return 0
		
		Return CInt(improvedentrench / basestrength)
		
	End Function
	
	
	''' <summary>
	''' Sums the current regime's own power near loc without any flood fill. Land hexes count when
	''' they lie within Manhattan grid distance dist, or anywhere when dist &gt;= 999. Each scaled
	''' contribution is rounded with CInt before it is added. If aigroup is above 49, the function
	''' returns 0.
	''' </summary>
	Function CheckAIGetFriendlyStrength(ByVal loc As Integer, ByVal aigroup As Integer, ByVal dist As Integer, ByVal y2 As Integer) As Integer
		
		Dim ua, ub, ec As Integer
		Dim b, c, e As Integer
		Dim vl, vk As Integer
		Dim hqlocation, m As Integer
		Dim i, uc, ud, ue As Integer
		Dim f, g, h, j As Integer
		Dim uf, ug As Integer
		Dim uh, k As Integer
		
		vl = game.Data.LocObj(loc).X
		vk = game.Data.LocObj(loc).Y
		
		CheckAIGetFriendlyStrength = 0
		
		m = 0
		If aigroup = 10 Then aigroup = 10
		
		If aigroup > 49 Then Exit Function
		
		For b = 0 To game.Data.MapObj(0).MapWidth
			For c = 0 To game.Data.MapObj(0).MapHeight
				
				If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(b, c).LandscapeType).IsSea = False Then
					
					If Math.Abs(vl - b) + Math.Abs(vk - c) <= dist Or dist >= 999 Then
						
						For j = 0 To game.Data.MapObj(0).HexObj(b, c).UnitCounter
							k = game.Data.MapObj(0).HexObj(b, c).UnitList(j)
							If game.Data.UnitObj(k).Regime = game.Data.Turn Then
								For e = 0 To game.Data.UnitObj(k).SFCount
									f = game.Data.UnitObj(k).SFList(e)
									g = game.Data.SFObj(f).Type
									If aigroup < 0 Then
										m = m + game.Data.SFTypeObj(g).PowerPts * game.Data.SFObj(f).Qty
									ElseIf game.Data.SFTypeObj(g).AIRoleScore(aigroup) > 0 Then 
										m = m + CInt(game.Data.SFTypeObj(g).PowerPts * game.Data.SFObj(f).Qty * (game.Data.SFTypeObj(g).AIRoleScore(aigroup) / 100))
									End If
								Next
							End If
						Next 
						
					End If
					
				ElseIf game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(b, c).LandscapeType).IsSea = True Then 
					
					For j = 0 To game.Data.MapObj(0).HexObj(b, c).UnitCounter
						k = game.Data.MapObj(0).HexObj(b, c).UnitList(j)
						If game.Data.UnitObj(k).Regime = game.Data.Turn Then
							' A unit on a sea hex counts only if it has an HQ (HQ > -1) placed on
							' the map and the hex is within range. i records whether the unit has
							' already added anything, so the later fallback does not count it
							' twice.
							hqlocation = game.Data.UnitObj(k).HQ
							i = 0
							If hqlocation > -1 Then
								If game.Data.UnitObj(hqlocation).X > -1 Then
									If Math.Abs(vl - b) + Math.Abs(vk - c) <= dist Or dist >= 999 Then
										For e = 0 To game.Data.UnitObj(k).SFCount
											f = game.Data.UnitObj(k).SFList(e)
											g = game.Data.SFObj(f).Type
											If aigroup < 0 Then
												m = m + game.Data.SFTypeObj(g).PowerPts * game.Data.SFObj(f).Qty
												i = 1
											ElseIf game.Data.SFTypeObj(g).AIRoleScore(aigroup) > 0 Then 
												m = m + CInt(game.Data.SFTypeObj(g).PowerPts * game.Data.SFObj(f).Qty * (game.Data.SFTypeObj(g).AIRoleScore(aigroup) / 100))
												i = 1
											End If
										Next 
									End If
								End If
							End If
							
							' With dist >= 999, a sea unit not yet counted is added anyway, which
							' covers units whose HQ is missing or off the map.
							If i = 0 And dist >= 999 Then
								For e = 0 To game.Data.UnitObj(k).SFCount
									f = game.Data.UnitObj(k).SFList(e)
									g = game.Data.SFObj(f).Type
								If aigroup < 0 Then
									m = m + game.Data.SFTypeObj(g).PowerPts * game.Data.SFObj(f).Qty
									i = 1
								ElseIf game.Data.SFTypeObj(g).AIRoleScore(aigroup) > 0 Then 
									m = m + CInt(game.Data.SFTypeObj(g).PowerPts * game.Data.SFObj(f).Qty * (game.Data.SFTypeObj(g).AIRoleScore(aigroup) / 100))
									i = 1
								End If
								Next
							End If
						End If
					Next 
					
				End If
				
			Next 
		Next 
		
		Return m
		
	End Function
	
	''' <summary>
	''' Returns 1 only when the current regime is AI-controlled and some AI plan from 1 to
	''' TPlanCount has a positive SeaTarget. That plan's FromArea hex must also carry the same HexSA
	''' value as the hex of location loc. A HexSA value below 1 at loc returns 0.
	''' </summary>
	Function CheckAISeaTarget(ByVal loc As Integer, ByVal y As Integer, ByVal dat As Integer, ByVal y2 As Integer) As Integer
		
		Dim i As Integer
		Dim ua, j, uc, ub As Integer
		
		If game.Data.RegimeObj(game.Data.Turn).AI = False Then
			CheckAISeaTarget = 0
			Return 0
		End If
		' Any exception raised while reading the AI tables is swallowed, and the function then
		' falls through to return 0.
		Try
			
			
			
			
			j = game.AIObj.HexSA(game.Data.LocObj(loc).X, game.Data.LocObj(loc).Y)
			
			
			
			If j < 1 Then
				CheckAISeaTarget = 0
				Return 0
				
			End If
			
			
			ub = 1
			uc = game.AIObj.TPlanCount
			For i = ub To uc
				If game.AIObj.TPlanObj(i).FromArea.X > -1 Then
					If game.AIObj.HexSA(game.AIObj.TPlanObj(i).FromArea.X, game.AIObj.TPlanObj(i).FromArea.Y) = j Then
						If game.AIObj.TPlanObj(i).SeaTarget > 0 Then
							CheckAISeaTarget = 1
							Return 1
						End If
					End If
				End If
				
			Next 
		Catch
		End Try
		
		
		
		CheckAISeaTarget = 0
		Return 0
		
		
	End Function
	
	''' <summary>
	''' Adds pp, which may be negative, to regime regnr's ResPts and raises any result below 0 to 0.
	''' For example, 30 + (-50) leaves 0. A regnr of -1 or below is ignored.
	''' </summary>
	Sub ExecGiveRegimeResP(ByVal regnr As Integer, ByVal pp As Integer, ByVal data3 As Integer, ByVal data4 As Integer, ByVal datastring As String)
		
		If regnr > -1 Then
			game.Data.RegimeObj(regnr).ResPts = game.Data.RegimeObj(regnr).ResPts + pp
			If 0 > game.Data.RegimeObj(regnr).ResPts Then game.Data.RegimeObj(regnr).ResPts = 0
		End If
		
		
	End Sub
	
End Class
