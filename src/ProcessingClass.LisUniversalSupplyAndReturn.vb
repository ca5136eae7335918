' Moves items between LIS locations and the HQ units they are assigned to. Return mode sends items
' from a location to its HQ, and supply mode sends them from the HQ to the location. Each transfer
' is paid for with logistics points taken from the hex trajectory traced by MakeMovePredictionLIS.
' LIS_UniversalSupplyAndReturn drives the run: it raises a global share in five steps and, inside
' that, a per-location share in steps of ten percent, which spreads the available points over all
' of an HQ's locations in small slices. LIS_RemovePointsFromTrajectory follows the TempCameFrom
' chain left by the latest prediction, so the prediction for the same HQ must run first.
' LIS_AddOrganicPointsToTrajectory keeps points-weighted average percentages along a unit's stored
' path, and the two selection functions pick a subformation by a weighted random draw.
Partial Public Class ProcessingClass

  ''' <summary>
  ''' Returns the SFList entry of unit shqNr that can take reinforcement type reinfType for people
  ''' ppl, or -1 when none qualifies. A candidate's people must match ppl: either the same tv0 with
  ''' both tv1 values in 1..8 or both in 11..18, or a people whose name contains "robotic" in any
  ''' letter case, with the same tv1 ranges and tv0 ignored.
  ''' </summary>
  Public Function LIS_GetSHQSFObjNr(ByVal shqNr As Integer, ByVal quality2 As Boolean, ByVal quality3 As Boolean, ByVal quality4 As Boolean, ByVal quality5 As Boolean, ByVal reinfType As Integer, ByVal ppl As Integer)
    Dim in_quality As Integer
    Dim in_nation As Integer
    Dim in_row As Integer
    Dim in_nation_ix As Integer
    Dim in_qualities As SimpleList = New SimpleList
    Dim in_qualities_row As Integer
    Dim sf As Integer
    Dim type As Integer
    Dim reinfTypeIx As Integer
    Dim people As Integer
    Dim qty As Integer
    Dim ix As Integer
    Dim in_unitSFlist As SimpleList
    Dim in_nationId As Integer
    'NO NEED for linear QTY table!

    in_qualities_row = game.HandyFunctionsObj.GetStringListByID(game.Data.RuleVar(412))
    ' The nation id is the id field of the owning regime, not the regime's index, because the
    ' quality table is keyed by that id.
    in_nationId = game.Data.RegimeObj(game.Data.UnitObj(shqNr).Regime).id
    in_unitSFlist = New SimpleList

    ' The loop runs from 0 through SFCount inclusive, so SFCount is treated as the last index of
    ' SFList.
    For ix = 0 To game.Data.UnitObj(shqNr).SFCount
      sf = game.Data.UnitObj(shqNr).SFList(ix)
      type = game.Data.SFObj(sf).Type
      qty = game.Data.SFObj(sf).Qty
      reinfTypeIx = game.Data.SFTypeObj(type).ReinforcementType
      people = game.Data.SFObj(sf).People

      Dim samePL As Boolean = False
      ' Both tv1 values must fall in the same band. For example, 3 and 7 match, but 3 and 12 do
      ' not, and a tv1 of 0, 9, 10 or 19 and above never matches here.
      If game.Data.PeopleObj(people).tv0 = game.Data.PeopleObj(ppl).tv0 Then
        If game.Data.PeopleObj(people).tv1 > 0 And game.Data.PeopleObj(ppl).tv1 > 0 And game.Data.PeopleObj(people).tv1 < 9 And game.Data.PeopleObj(ppl).tv1 < 9 Then
          samePL = True
        ElseIf game.Data.PeopleObj(people).tv1 > 10 And game.Data.PeopleObj(ppl).tv1 > 10 And game.Data.PeopleObj(people).tv1 < 19 And game.Data.PeopleObj(ppl).tv1 < 19 Then
          samePL = True
        End If
      End If
      ' This check does not require tv0 to match, so a robotic people is compatible with ppl
      ' whenever the tv1 bands agree.
      If InStr(game.Data.PeopleObj(people).Name.ToLower, "robotic") > 0 Then
        If game.Data.PeopleObj(people).tv1 > 0 And game.Data.PeopleObj(ppl).tv1 > 0 And game.Data.PeopleObj(people).tv1 < 9 And game.Data.PeopleObj(ppl).tv1 < 9 Then
          samePL = True
        ElseIf game.Data.PeopleObj(people).tv1 > 10 And game.Data.PeopleObj(ppl).tv1 > 10 And game.Data.PeopleObj(people).tv1 < 19 And game.Data.PeopleObj(ppl).tv1 < 19 Then
          samePL = True
        End If
      End If

      If samePL Then

        If reinfTypeIx = reinfType Then
          'ok SF can reinforce
          Dim isquality As Boolean = False
          ' Reads the quality for this subformation type and nation from the string list found
          ' through RuleVar(412). The type Id is matched in column 0, the nation id in column 1,
          ' and column 2 is returned.
          in_quality = game.Data.StringListObj(in_qualities_row).GetData2(0, game.Data.SFTypeObj(type).Id, 1, in_nationId, 2)
          ' Quality 0 always qualifies. Qualities 2 to 5 qualify only when their flag is True, so
          ' with only quality3 True, a type of quality 4 is skipped. Any other value qualifies
          ' only through the rule on the next check.
          If in_quality = 0 Then isquality = True 'universal
          If in_quality = 2 And quality2 = True Then isquality = True
          If in_quality = 3 And quality3 = True Then isquality = True
          If in_quality = 4 And quality4 = True Then isquality = True
          If in_quality = 5 And quality5 = True Then isquality = True
          ' When both people have tv1 in 11..18, the quality result is ignored and the
          ' subformation is accepted.
          If game.Data.PeopleObj(people).tv1 > 10 And game.Data.PeopleObj(ppl).tv1 > 10 And game.Data.PeopleObj(people).tv1 < 19 And game.Data.PeopleObj(ppl).tv1 < 19 Then isquality = True

          If isquality Then
            in_nation_ix = game.Data.ReinfId(reinfTypeIx)
            Dim in_Weight As Integer = game.Data.SFTypeObj(type).Weight
            ' The weight is a random draw from 0 to qty inclusive, because Next's upper bound is
            ' exclusive. A stack of 10 draws 0..10 and a stack of 2 draws 0..2, so larger stacks
            ' usually win but small ones can still be picked, and a qty of 0 always draws 0.
            in_qualities.AddWeight(sf, DrawMod.RandyNumber.Next(0, qty + 1), 0, 0, 0, 0, 0, True, False, False) 'NO LINEAR QTY > NOW, FIRST ITEM IN in_qualities in qty with sim. rnd. nr.
          End If
        End If
      End If
    Next
    ' Index 0 after the reverse sort is the entry returned. Counter stays -1 when no subformation
    ' passed the filters, which gives the -1 result.
    in_qualities.ReverseSortHighSpeed(False)
    If in_qualities.Counter = -1 Then Return -1
    Return in_qualities.Id(0)
  End Function

  ''' <summary>
  ''' Picks a subformation of unit unr with reinforcement type reinfType to send back. It uses the
  ''' same weighted random draw as LIS_GetSHQSFObjNr, but it does no people check and reverses the
  ''' quality filter, so a flag set to True excludes that quality instead of admitting it.
  ''' </summary>
  Public Function LIS_GetUnitSFObjNrForReturn(ByVal unr As Integer, ByVal quality2 As Boolean, ByVal quality3 As Boolean, ByVal quality4 As Boolean, ByVal quality5 As Boolean, ByVal reinfType As Integer, ByVal checkQuality As Boolean)
    Dim in_quality As Integer
    Dim in_nation As Integer
    Dim in_row As Integer
    Dim in_nation_ix As Integer
    Dim in_qualities As SimpleList = New SimpleList
    Dim in_qualities_row As Integer
    Dim sf As Integer
    Dim type As Integer
    Dim reinfTypeIx As Integer
    Dim qty As Integer
    Dim ix As Integer
    Dim in_unitSFlist As SimpleList
    Dim in_nationId As Integer
    'NO NEED for linear QTY table!

    in_qualities_row = game.HandyFunctionsObj.GetStringListByID(game.Data.RuleVar(412))
    in_nationId = game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).id
    in_unitSFlist = New SimpleList

    For ix = 0 To game.Data.UnitObj(unr).SFCount
      sf = game.Data.UnitObj(unr).SFList(ix)
      type = game.Data.SFObj(sf).Type
      qty = game.Data.SFObj(sf).Qty
      reinfTypeIx = game.Data.SFTypeObj(type).ReinforcementType
      If reinfTypeIx = reinfType Then
        'ok SF can reinforce
        Dim isquality As Boolean = True
        ' Same lookup as in LIS_GetSHQSFObjNr: type Id in column 0, nation id in column 1, quality
        ' read from column 2.
        in_quality = game.Data.StringListObj(in_qualities_row).GetData2(0, game.Data.SFTypeObj(type).Id, 1, in_nationId, 2)
        ' Each candidate starts accepted and is rejected when its quality is 0 or matches a flag
        ' that is True. For example, with only quality3 True, types of quality 2, 4 and 5 stay
        ' eligible and quality 3 is excluded.
        If in_quality = 0 Then isquality = False 'sf has no quality value for the nation id
        If in_quality = 2 And quality2 = True Then isquality = False
        If in_quality = 3 And quality3 = True Then isquality = False
        If in_quality = 4 And quality4 = True Then isquality = False
        If in_quality = 5 And quality5 = True Then isquality = False
        ' With checkQuality False, every quality rejection above is cancelled, and only the
        ' reinforcement type decides eligibility.
        If Not checkQuality Then isquality = True

        If isquality Then
          in_nation_ix = game.Data.ReinfId(reinfTypeIx)
          Dim in_Weight As Integer = game.Data.SFTypeObj(type).Weight
          ' This is the same 0..qty draw as in LIS_GetSHQSFObjNr, so the pick favours larger
          ' stacks.
          in_qualities.AddWeight(sf, DrawMod.RandyNumber.Next(0, qty + 1), 0, 0, 0, 0, 0, True, False, False) 'NO LINEAR QTY > NOW, FIRST ITEM IN in_qualities in qty with sim. rnd. nr.
        End If
      End If
    Next
    ' Returns -1 when the list stayed empty; otherwise returns the entry at index 0 after the
    ' reverse sort.
    in_qualities.ReverseSortHighSpeed(False)
    If in_qualities.Counter = -1 Then Return -1
    Return in_qualities.Id(0)
  End Function

  ''' <summary>
  ''' Runs the universal routine in mode 1, where items flow from each location to its HQ.
  ''' </summary>
  Public Sub LIS_LocationReturns(ByVal freeOfCost As Boolean)
    LIS_UniversalSupplyAndReturn(1, freeOfCost)
  End Sub
  ''' <summary>
  ''' Performs every return (mode 1) or supply (mode 2) transfer for the regime whose turn it is.
  ''' When freeOfCost is True, the following are all skipped: the prediction used to spend points,
  ''' point removal from trajectories, the per-item request and transfer logs, and the final network
  ''' recalculation.
  ''' </summary>
  Public Sub LIS_UniversalSupplyAndReturn(ByVal mode As Integer, ByVal freeOfCost As Boolean)
    'Mode
    '1 = LIS_LocationReturns
    '2 = LIS_LocationSupply

    Dim trajectoryLis As CoordList
    Dim checklis As Integer
    Dim repeatLoc As Boolean
    Dim repeatShq As Boolean
    Dim repeatLis As Boolean
    Dim shq As Integer
    Dim returnPoints As Integer
    Dim tempReturnPoints As Integer
    Dim returnTransferPoints As Integer
    Dim k As Integer
    Dim itemMultiplier As Integer() 'Will receive the ItemLIV where 1= no multiplication, 2= x2, 3=x3 etc
    Dim pointsPerPerson As Integer
    Dim transferPercentage As Integer
    Dim wghtmult As Integer
    Dim i As Integer
    Dim j As Integer
    Dim shqNr As Integer
    Dim alreadyhandled As Integer
    Dim itemCostList As Integer
    Dim tq As Integer
    Dim x As Integer
    Dim y As Integer
    Dim tr As Integer
    Dim qty As Integer
    Dim baseCost As Integer
    Dim pointsNeeded As Integer
    Dim flag1 As Boolean
    Dim alreadyTransfered As Integer
    Dim repeatsForShq As Integer
    Dim addToPercentage As Integer = 20
    Dim percentage As Integer = 0
    Dim repeatsForLoc As Integer
    Dim locPercentage As Integer
    Dim factor As Integer
    Dim repeatsSuperLoop As Integer
    Dim flag2 As Boolean
    Dim nationId As Integer
    Dim itemWeight As Integer
    Dim points As Integer
    Dim tempqty As Integer
    Dim tempSHQweight As Integer
    Dim isReturn As Boolean = False
    Dim isSupply As Boolean = False
    If mode = 1 Then isReturn = True
    If mode = 2 Then isSupply = True

    Dim itemCostListId As Integer

    ' The item cost list is the string list whose id is RuleVar(404).
    itemCostListId = game.Data.RuleVar(404)

    'first load values in array
    itemCostList = game.HandyFunctionsObj.GetStringListByID(itemCostListId)
    ' The array is sized to the highest item id in column 0 plus spare, so any listed id can be
    ' used as an index. Items not in the list keep a multiplier of 0 and are treated as weightless
    ' during transfers.
    ReDim itemMultiplier(game.Data.StringListObj(itemCostList).GetHighestValue(0, False) + 1)

    ' Length is used as the last row index. Column 3 becomes the point cost per unit. For example,
    ' a row with id 7 and multiplier 3 makes moving 5 of item 7 cost 15 points.
    For tr = 0 To game.Data.StringListObj(itemCostList).Length
      itemMultiplier(Val(game.Data.StringListObj(itemCostList).Data(tr, 0))) = Val(game.Data.StringListObj(itemCostList).Data(tr, 3))
    Next


    ' Clears the process log buffer so this run's log starts empty.
    plogcounter = -1
    If isReturn Then AddPLog("LIS_LocationReturns")
    If isSupply Then AddPLog("LIS_LocationSupply")
    AddPLog("")
    If game.Data.Turn = 2 Then i = i
    Dim LocList As SimpleList = New SimpleList 'SHQs that have locations assigned
    'First check what shq have available points for transfer
    For i = 0 To game.Data.UnitCounter
      ' An HQ is processed only when it belongs to the current turn's regime, is linked to a
      ' historical unit of Type 8, and has at least one location whose HQ field points to it.
      If game.Data.UnitObj(i).IsHQ = True And game.Data.UnitObj(i).Regime = game.Data.Turn Then
        nationId = game.Data.UnitObj(i).Historical
        If nationId > -1 Then
          If game.Data.HistoricalUnitObj(nationId).Type = 8 Then
            Dim hasLdmLocation As Boolean = False
            For j = 0 To game.Data.LocCounter
              If game.Data.LocObj(j).HQ = i Then
                hasLdmLocation = True
                Exit For
              End If
            Next
            If hasLdmLocation Then
              ' Transfers add to and remove from this list, so it must exist before the loops
              ' start.
              If IsNothing(game.Data.UnitObj(i).items) Then game.Data.UnitObj(i).items = New ItemList

              ' Snapshots the HQ hex's LIShistory(6) before anything moves. LIShistory rises as
              ' points are spent, so its increase over this snapshot is the number of points this
              ' run has used at the HQ.
              game.Data.UnitObj(i).tempLisStartHistory = game.Data.MapObj(0).HexObj(game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y).LIShistory(6)
              LocList.Add(i, 1, 0, 0, 0, 0, 0, True, False)
            End If
          End If
        End If
      End If
    Next
    ' tempHandledItems keeps, per location, how much of each item has already been sent in this
    ' run. Later passes use it to send only the remaining difference.
    For i = 0 To game.Data.LocCounter
      game.Data.LocObj(i).tempHandledItems = New SimpleList
    Next

    ' The superloop raises percentage by 20 each pass, giving 20, 40, 60, 80 and 100. It stops
    ' after exactly five passes because it repeats only while percentage is below 100.
    repeatLis = True
    repeatsSuperLoop = 0
    percentage = 0
    Do While repeatLis = True
      repeatsSuperLoop += 1
      percentage += addToPercentage
      repeatLis = False
      repeatShq = True
      AddPLog(repeatsSuperLoop.ToString & ".Superloop. CurMaxPercent=" & percentage.ToString)
      repeatsForShq = 0
      Do While repeatShq = True
        repeatShq = False
        repeatsForShq += 1
        AddPLog("ShqLoop")
        For i = 0 To LocList.Counter 'ok all shq's
          shqNr = LocList.Id(i)

          ' The budget base is the HQ hex's remaining points plus its history. When a trajectory
          ' ends at the HQ hex, removal lowers LISpoints(6) and raises LIShistory(6) by the same
          ' amount, so this sum stays put during the run. Points already used are subtracted
          ' separately below.
          returnPoints = game.Data.MapObj(0).HexObj(game.Data.UnitObj(shqNr).X, game.Data.UnitObj(shqNr).Y).LISpoints(6)
          returnPoints += game.Data.MapObj(0).HexObj(game.Data.UnitObj(shqNr).X, game.Data.UnitObj(shqNr).Y).LIShistory(6)
          If game.Data.Turn = 2 And isReturn Then wghtmult = wghtmult
          Dim shqMaxPercentage As Integer = 0
          ' The HQ's ceiling comes from its lisInstructions weights. Supply reads key 2, and
          ' return adds keys 2, 3 and 5. The total is capped at 100 on the next check.
          If isSupply Then
            shqMaxPercentage = game.Data.UnitObj(shqNr).lisInstructions.FindWeight(2, -1, -1, -1, -1, -1)
          End If
          If isReturn Then
            shqMaxPercentage = game.Data.UnitObj(shqNr).lisInstructions.FindWeight(2, -1, -1, -1, -1, -1) + game.Data.UnitObj(shqNr).lisInstructions.FindWeight(3, -1, -1, -1, -1, -1) + game.Data.UnitObj(shqNr).lisInstructions.FindWeight(5, -1, -1, -1, -1, -1)
          End If
          If shqMaxPercentage > 100 Then shqMaxPercentage = 100
          Dim shqLisInitiative As Integer = 0
          ' The initiative key is 14 for supply and 15 for return. Air transfer also needs air to
          ' be enabled and an initiative of at least 1.
          If mode = 2 Then shqLisInitiative = game.Data.UnitObj(shqNr).lisInstructions.FindWeight(14, -1, -1, -1, -1, -1)
          If mode = 1 Then shqLisInitiative = game.Data.UnitObj(shqNr).lisInstructions.FindWeight(15, -1, -1, -1, -1, -1)
          Dim canXferByAir As Boolean = False 'init only

          If game.EventRelatedObj.Helper_AirEnabled() Then canXferByAir = True
          If shqLisInitiative < 1 Then canXferByAir = False

          Dim initiative As Integer = 0
          ' The key 12 weight is passed as the range limit of the air-capable prediction.
          initiative = game.Data.UnitObj(shqNr).lisInstructions.FindWeight(12, -1, -1, -1, -1, -1)

          AddPLog("SHQ Max Percentage Allowed " & shqMaxPercentage.ToString & "%")
          ' Worked example: 300 remaining plus 100 history gives 400, and a 50% ceiling cuts it to
          ' 200. If 40 points were already used this run, 160 remain, and in the 40% superloop the
          ' slice available is 64.
          returnPoints = returnPoints * shqMaxPercentage / 100
          'return = shq points - already moved points
          tempReturnPoints = game.Data.MapObj(0).HexObj(game.Data.UnitObj(shqNr).X, game.Data.UnitObj(shqNr).Y).LIShistory(6) - game.Data.UnitObj(shqNr).tempLisStartHistory
          ' This is the history growth since the snapshot, meaning points already spent by earlier
          ' passes of this run for this HQ.
          returnPoints -= tempReturnPoints
          If returnPoints < 1 Then returnPoints = 0
          ' The HQ's starting budget is logged only once, on the very first pass for that HQ.
          If repeatsForShq = 1 And repeatsSuperLoop = 1 Then 'first time actual LIS use
            If game.Data.Turn = 2 Then i = i
            'LOG: items moved
            If isReturn Then
              game.Data.UnitObj(shqNr).AddLog(605, 1, 0, returnPoints)
            Else
              game.Data.UnitObj(shqNr).AddLog(602, 1, 0, returnPoints)
            End If
          End If

          If 0 > returnPoints Then returnPoints = 0
          ' Only the current superloop's share of the remaining budget is offered in this pass, so
          ' each pass can spend at most that share.
          returnPoints = returnPoints * percentage / 100

          ' The first prediction, with its last argument True, fills TempValue(0). The result is
          ' copied into lismap because later predictions overwrite it. Check 393 uses lismap as a
          ' reachability fallback for weightless items.
          Dim lismap(,) As Integer
          ReDim lismap(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
          game.HandyFunctionsObj.MakeMovePredictionLIS(game.Data.UnitObj(shqNr).X, game.Data.UnitObj(shqNr).Y, game.Data.UnitObj(shqNr).Map, -1, False, False, False, 0, 999, False, True)

          For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
              lismap(x, y) = game.EditObj.TempValue(0).Value(x, y)
            Next
          Next

          ' This prediction sets up the TempCameFrom chain that the trajectory helpers follow. The
          ' air-capable form, limited by the key 12 range, is used only when the HQ's initiative
          ' is exactly 1. In free mode no points are spent, so this prediction is skipped.
          If canXferByAir And shqLisInitiative = 1 Then 'initiative 1 = this shq can use air
            If Not freeOfCost Then
              game.HandyFunctionsObj.MakeMovePredictionLIS(game.Data.UnitObj(shqNr).X, game.Data.UnitObj(shqNr).Y, game.Data.UnitObj(shqNr).Map, -1, False, False, True, 0, initiative, False, False) 'initiative
            Else
              'nothing for free of cost transfers: they are free of cost
            End If
          Else
            If Not freeOfCost Then
              game.HandyFunctionsObj.MakeMovePredictionLIS(game.Data.UnitObj(shqNr).X, game.Data.UnitObj(shqNr).Y, game.Data.UnitObj(shqNr).Map, -1, False, False, False, 0, 999, False, False)
            Else
              'nothing for free of cost transfers: they are free of cost
            End If
          End If
          AddPLog(repeatsSuperLoop.ToString & "." & repeatsForShq.ToString & ".Shq: " & game.Data.UnitObj(shqNr).Name & ", CurrentLisAvailable: " & returnPoints.ToString)
          repeatLoc = True
          repeatsForLoc = 0
          locPercentage = 0
          ' The location pass raises locPercentage by 10 up to 100, so there are at least ten
          ' passes. It continues beyond 100 as long as any transfer happens, and it ends on the
          ' first full-share pass that moves nothing.
          Do While repeatLoc = True

            repeatLoc = False
            repeatsForLoc += 1
            locPercentage += 10
            If locPercentage > 100 Then locPercentage = 100
            If locPercentage < 100 Then repeatLoc = True
            For j = 0 To game.Data.LocCounter

              ' Only locations assigned to this HQ are handled in this HQ's pass.
              If game.Data.LocObj(j).HQ = shqNr Then 'the transfer
                flag1 = False
                ' flag1 marks a location on the HQ's own hex. Such transfers cost no points and
                ' skip every trajectory check.
                If game.Data.UnitObj(shqNr).X = game.Data.LocObj(j).X And game.Data.UnitObj(shqNr).Y = game.Data.LocObj(j).Y Then flag1 = True
                AddPLog(repeatsSuperLoop.ToString & "." & repeatsForShq.ToString & "." & repeatsForLoc.ToString & ".Loc: " & game.Data.LocObj(j).Name)
                If Not IsNothing(game.Data.LocObj(j).tempRequestItems) Then
                  If game.Data.Turn = 2 Then i = i
                  For x = 0 To game.Data.LocObj(j).tempRequestItems.Counter
                    'NOTE: tempRequestItems is a SimpleList variable in the LocType class. It is filled with all the items missing for the units full
                    'LIS Item allowance.

                    If Not freeOfCost And repeatsForLoc = 1 And repeatsForShq = 1 And repeatsSuperLoop = 1 Then ' this is the first time this loop comes around - only log if not free of cost!
                      ' On the very first pass, the full missing quantity of each requested item
                      ' is logged for both the location and the HQ.
                      tq = game.Data.LocObj(j).tempRequestItems.Id(x) 'tq = item nr
                      qty = game.Data.LocObj(j).tempRequestItems.Weight(x) 'weight
                      itemWeight = itemMultiplier(tq)
                      If isReturn = True Then
                        game.Data.LocObj(j).AddLog(202, tq, 0, qty)
                        game.Data.UnitObj(shqNr).AddLog(212, tq, 0, qty)
                      Else
                        game.Data.LocObj(j).AddLog(201, tq, 0, qty)
                        game.Data.UnitObj(shqNr).AddLog(211, tq, 0, qty)
                      End If

                    End If
                    itemWeight = itemMultiplier(game.Data.LocObj(j).tempRequestItems.Id(x))
                    ' An item is tried only if one unit of it is affordable, or the run is free,
                    ' or the location shares the HQ hex. Weightless items always pass because
                    ' returnPoints never drops below 0 here.
                    If returnPoints >= itemWeight Or freeOfCost Or flag1 Then

                      tq = game.Data.LocObj(j).tempRequestItems.Id(x) 'tq = item nr
                      qty = game.Data.LocObj(j).tempRequestItems.Weight(x) 'weight
                      itemWeight = itemMultiplier(tq)
                      ' alreadyTransfered here temporarily holds the position of the item in
                      ' tempHandledItems, and returnTransferPoints receives the amount already
                      ' sent.
                      alreadyTransfered = game.Data.LocObj(j).tempHandledItems.FindNr(tq, -1, -1, -1, -1, -1)
                      returnTransferPoints = 0
                      If alreadyTransfered > -1 Then returnTransferPoints = game.Data.LocObj(j).tempHandledItems.Weight(alreadyTransfered)
                      ' Target amount: qty times both shares, rounded up, minus what was already
                      ' sent. For example, qty 25 at 40% and 30% gives ceil(3.0) = 3; with 2
                      ' already sent, k = 1. A k of 0 or less moves nothing.
                      k = Math.Ceiling(qty * (percentage / 100) * (locPercentage / 100))
                      If qty > 0 And k = 0 Then k = 1
                      k = k - returnTransferPoints
                      If canXferByAir And flag1 = False Then
                        ' A weightless item whose trajectory has an air bridge costs 1 point per
                        ' unit instead of 0. Items for which IsItemMaximizer is True are set to 0
                        ' so they do not fly.
                        If itemWeight < 1 AndAlso LIS_HasAirBridgeOnTrajectory(game.Data.LocObj(j).X, game.Data.LocObj(j).Y, game.Data.UnitObj(shqNr).X, game.Data.UnitObj(shqNr).Y, False) Then
                          itemWeight = 1 'direct pick up by air
                          If IsItemMaximizer(tq) Then 'so prevent maximizer items from being flown
                            k = 0
                          End If
                        End If
                      End If

                      ' points counts the units to be charged, so the cost is points times
                      ' itemWeight. A same-hex transfer is charged nothing.
                      points = k
                      If flag1 Then points = 0
                      If Not freeOfCost Then
                        If points * itemWeight > returnPoints Then 'trajectory is too long for all the remaining points
                          If itemWeight > 0 Then
                            ' Shrinks k to fit the budget. For example, k 10 at weight 3 with 20
                            ' points available gives floor(10*20/30) = 6, which costs 18.
                            k = Math.Floor((k * returnPoints) / (itemWeight * points))    'then reduce the item amount to the amount of points available.
                          Else
                            k = qty - returnTransferPoints
                          End If
                          points = k
                        End If
                      End If
                      'reduce supply item amount by what is available in the shq
                      If Not isReturn Then
                        ' In supply mode, k is also capped by the HQ's stock of the item. Negative
                        ' stock counts as 0, and an item absent from the HQ list means nothing can
                        ' be sent.
                        alreadyTransfered = game.Data.UnitObj(shqNr).items.list.FindNr(tq, -1, -1, -1, -1, -1)
                        If alreadyTransfered > -1 Then
                          tempqty = game.Data.UnitObj(shqNr).items.list.Weight(alreadyTransfered)
                          If tempqty < 0 Then tempqty = 0
                          If k > tempqty Then
                            k = tempqty
                          End If

                        Else
                          k = 0
                        End If
                      End If

                      ' Before anything moves, the route is checked with
                      ' LIS_GetLowestPointsOnTrajectory. A negative result means there is no
                      ' route. For weightless items, that negative result is overridden to 1 when
                      ' lismap shows the location as reachable.
                      If Not freeOfCost And k > 0 Then
                        If Not flag1 Then 'not is shq
                          'check if ground path is still OK
                          alreadyTransfered = LIS_GetLowestPointsOnTrajectory(game.Data.LocObj(j).X, game.Data.LocObj(j).Y, game.Data.UnitObj(shqNr).X, game.Data.UnitObj(shqNr).Y, True)
                          If itemWeight < 1 Or flag1 Then
                            If alreadyTransfered < 0 Then
                              If lismap(game.Data.LocObj(j).X, game.Data.LocObj(j).Y) > 0 Then
                                alreadyTransfered = 1 'this OK
                              End If
                            End If
                          End If

                          ' Without a route, the item is skipped on this pass. A later pass may
                          ' try again, since the next location pass recomputes everything.
                          If alreadyTransfered < 0 Then
                            'cannot access the cloud from this loc by any means
                            alreadyTransfered = 0
                            If itemWeight = 0 Then alreadyTransfered = alreadyTransfered
                            k = 0 'no action as this step
                          ElseIf alreadyTransfered < points * itemWeight Then
                            ' When the route allows less than the cost, k is scaled the same way
                            ' as the budget cap. For example, k 6 at weight 3 with a lowest value
                            ' of 12 gives floor(6*12/18) = 4, which costs 12.
                            If itemWeight > 0 Then
                              ' Applies the same scaling against the lowest remaining points on
                              ' the path, so the cost stays within that value.
                              k = Math.Floor((k * alreadyTransfered) / (itemWeight * points))
                              If itemWeight = 0 Then alreadyTransfered = alreadyTransfered
                            Else
                              k = k
                            End If
                            points = k 'it cannot transfer more than what is available through this "shortest" trajectory to this particular location to the shq
                          ElseIf itemWeight > 0 And flag1 = False And alreadyTransfered < 1 Then
                            alreadyTransfered = 0
                            k = 0
                          End If
                        End If
                      End If
                      ' Any real transfer sets repeatLoc, which guarantees another location pass
                      ' after this one.
                      If k > 0 Then
                        If game.Data.Turn = 2 And mode = 2 Then i = i
                        AddPLog("Item: ID" & tq.ToString & ", Qty=" & k.ToString & ", Already transferred: " & returnTransferPoints.ToString & "/" & qty.ToString & ", LogPtsNeed: " & points.ToString)
                        '***transfer***
                        repeatLoc = True

                        If game.Data.Turn = 1 Then alreadyTransfered = alreadyTransfered

                        If game.Data.LocObj(j).X = 14 And game.Data.LocObj(j).Y = 3 Then j = j

                        '***release the items from the tile at x = game.Data.LocObj(j).X, y = game.Data.LocObj(j).Y ***
                        Dim maxTempSHQweight As Integer = k
                        ' maxTempSHQweight is the amount that arrives and can be cut by air
                        ' losses, while k is the amount that leaves.
                        tempSHQweight = 0

                        ' Points are removed from the trajectory only for off-hex, non-free
                        ' transfers of items that weigh at least 1. Weightless items move without
                        ' reducing trajectory points.
                        If Not (flag1 Or itemWeight < 1 Or freeOfCost) Then
                          'Real transfer from
                          If canXferByAir Then 'airbridge check
                            'might be with airbridge
                            Dim airBridge As OrderResult = LIS_RemovePointsFromTrajectory(game.Data.LocObj(j).X, game.Data.LocObj(j).Y, points * itemWeight)
                            flag2 = airBridge.OK
                            ' Data carries the combined air-bridge damage percentage. The lost
                            ' units, as given by Air_GetRandomizedRoundingDam, are taken off the
                            ' arriving amount and logged for both ends.
                            If airBridge.Data > 0 Then 'damage
                              tempSHQweight = game.HandyFunctionsObj.Air_GetRandomizedRoundingDam(maxTempSHQweight, airBridge.Data)
                              maxTempSHQweight -= tempSHQweight
                              'Log: damage
                              If isSupply Then
                                game.Data.LocObj(j).AddLog(107, tq, 0, tempSHQweight)
                                game.Data.UnitObj(shqNr).AddLog(108, tq, 0, tempSHQweight)
                              ElseIf isReturn Then
                                game.Data.LocObj(j).AddLog(108, tq, 0, tempSHQweight)
                                game.Data.UnitObj(shqNr).AddLog(109, tq, 0, tempSHQweight)
                              End If

                            End If
                          Else
                            flag2 = LIS_RemovePointsFromTrajectory(game.Data.LocObj(j).X, game.Data.LocObj(j).Y, points * itemWeight).OK
                          End If
                        End If

                        'Lower from shq/loc, place in loc/shq
                        If isReturn Then
                          'loc shq supply
                          game.Data.UnitObj(shqNr).items.list.AddWeight(tq, maxTempSHQweight, 0, 0, 0, 0, 0, True, False, False)
                          ' The location gives up the full k while the HQ receives only the
                          ' arriving amount, so air losses come out of transit.
                          game.Data.LocObj(j).items.list.RemoveWeight(tq, k, 0, 0, 0, 0, 0, True, False)
                          If Not freeOfCost Then game.Data.UnitObj(shqNr).AddLog(101, tq, 0, maxTempSHQweight) 'received lisP...
                          If Not freeOfCost Then game.Data.LocObj(j).AddLog(102, tq, 0, k) 'send lisP
                          If Not freeOfCost Then game.Data.LocObj(j).AddLog(505, 1, 0, points * itemWeight)
                        ElseIf isSupply Then
                          'shq loc supply
                          game.Data.UnitObj(shqNr).items.list.RemoveWeight(tq, k, 0, 0, 0, 0, 0, True, False)
                          ' In supply mode the HQ loses the full k and the location gains only
                          ' what arrived.
                          game.Data.LocObj(j).items.list.AddWeight(tq, maxTempSHQweight, 0, 0, 0, 0, 0, True, False, False)
                          If Not freeOfCost Then game.Data.UnitObj(shqNr).AddLog(102, tq, 0, k) 'send lisP
                          If Not freeOfCost Then game.Data.LocObj(j).AddLog(101, tq, 0, maxTempSHQweight) 'received lisP...
                          If Not freeOfCost Then game.Data.LocObj(j).AddLog(502, 1, 0, points * itemWeight)
                        End If
                        ' The full k is recorded rather than the arrived amount, so units lost in
                        ' transit are not sent again on later passes.
                        game.Data.LocObj(j).tempHandledItems.AddWeight(tq, k, 0, 0, 0, 0, 0, True, False, False)

                        If Not freeOfCost Then
                          ' Deducting the cost here is what stops later items and passes from
                          ' spending beyond this superloop's slice.
                          returnPoints = returnPoints - (points * itemWeight)
                          flag2 = False 'not 0-1 LIS pts left

                          AddPLog("--Removed " & (points * itemWeight).ToString & " from trajectory " & game.Data.LocObj(j).Name & " > " & game.Data.UnitObj(shqNr).Name)
                          If flag2 = True And points > 0 Then 'no more lis pts left on trajectory
                            AddPLog("--0 reached--")
                            If canXferByAir Then
                              game.HandyFunctionsObj.MakeMovePredictionLIS(game.Data.UnitObj(shqNr).X, game.Data.UnitObj(shqNr).Y, game.Data.UnitObj(shqNr).Map, -1, False, False, True, 0, initiative, False, False) 'initiative
                            Else
                              game.HandyFunctionsObj.MakeMovePredictionLIS(game.Data.UnitObj(shqNr).X, game.Data.UnitObj(shqNr).Y, game.Data.UnitObj(shqNr).Map, -1, False, False, False, 0, 999, False, False)
                            End If
                          End If
                        End If
                      End If
                    End If
                  Next x
                End If
              End If
            Next j
          Loop 'when a loop does not achieve 100% of the aimed transfer because not all locations have the max LIS amount on this shq
        Next i
        If repeatLoc Then repeatShq = True
      Loop
      If percentage < 100 Then repeatLis = True
    Loop 'when a loop does not achieve 100% of the aimed transfer because not all locations are at 100% transfer percentage for this shq in a previous superloop

    ' After all passes, the total points each HQ used is its history growth since the snapshot.
    For i = 0 To LocList.Counter
      shqNr = LocList.Id(i)
      returnPoints = game.Data.MapObj(0).HexObj(game.Data.UnitObj(shqNr).X, game.Data.UnitObj(shqNr).Y).LIShistory(6) - game.Data.UnitObj(shqNr).tempLisStartHistory
      AddPLog("SHQ " & game.Data.UnitObj(shqNr).Name & " total LIS use " & returnPoints.ToString & " pts.")
      If isSupply Then game.Data.UnitObj(shqNr).AddLog(502, 1, 0, returnPoints)
      If isReturn Then game.Data.UnitObj(shqNr).AddLog(505, 1, 0, returnPoints)
    Next
    If isSupply Then WritePLog("LIS_LocationSupply_Log")
    If isReturn And Not freeOfCost Then WritePLog("LIS_LocationReturns_Log")
    If isReturn And freeOfCost Then WritePLog("LIS_LocationReturns_Free_Log")
    ' Point removal changed the hex values, so the network is recomputed after a run that was not
    ' free.
    If Not freeOfCost Then LIS_SetNetwork(True, False, -1)
  End Sub

  ''' <summary>
  ''' Adds pts organic points along unit unr's stored path to hex (ox, oy). Each touched hex center
  ''' and side keeps a percentage that is the points-weighted average of everything added so far.
  ''' The sub exits without change when the hex is missing from either tempComplexCoords or
  ''' tempCoords.
  ''' </summary>
  Public Sub LIS_AddOrganicPointsToTrajectory(ByVal ox As Integer, ByVal oy As Integer, ByVal pts As Integer, ByVal percentageWholeTrajectory As Integer, ByVal unr As Integer)
    Dim i As Integer
    Dim a As Integer
    Dim hexsum As Integer
    Dim tempval As Integer
    Dim newHexPercentage As Integer
    Dim oldValue As Coordinate
    Dim value As Coordinate
    Dim firstFlag As Boolean
    Dim newPercentage As Integer

    Dim flag1 As Boolean = False 'not yet in use


    firstFlag = True
    Dim facIx As Integer
    Dim check As Integer
    Dim temp As Integer
    Dim i2 As Integer
    Dim ipos As Integer
    Dim ipos2 As Integer

    ipos = game.Data.UnitObj(unr).tempComplexCoords.FindSlot(ox, oy, 0)
    ipos2 = game.Data.UnitObj(unr).tempCoords.FindSlot(ox, oy, 0)

    If ipos = -1 Then Exit Sub
    If ipos2 = -1 Then Exit Sub
    Dim output As CoordList = New CoordList
    ' The stored path is copied in reverse order, and the target hex is appended with the data2
    ' value taken from tempCoords.
    For i = game.Data.UnitObj(unr).tempComplexCoords.coordList(ipos).counter To 0 Step -1
      output.AddCoord(game.Data.UnitObj(unr).tempComplexCoords.coordList(ipos).coord(i).x, game.Data.UnitObj(unr).tempComplexCoords.coordList(ipos).coord(i).y, game.Data.UnitObj(unr).tempComplexCoords.coordList(ipos).coord(i).map, game.Data.UnitObj(unr).tempComplexCoords.coordList(ipos).coord(i).data1, game.Data.UnitObj(unr).tempComplexCoords.coordList(ipos).coord(i).data2)
    Next
    output.AddCoord(ox, oy, 0, 0, game.Data.UnitObj(unr).tempCoords.coord(ipos2).data2)
    ' Swapping data2 end to end reverses only the data2 sequence and leaves the coordinates in
    ' order. For example, with counter 4 the pairs (0,4) and (1,3) swap, and index 2 swaps with
    ' itself.
    For i = 0 To Math.Floor(output.counter / 2)
      i2 = output.counter - i
      temp = output.coord(i).data2
      output.coord(i).data2 = output.coord(i2).data2
      output.coord(i2).data2 = temp
    Next
    ' The first hex and the first step's sides use percentageWholeTrajectory. After that, sides
    ' use the previous hex's data2 and each entered hex's center uses its own data2.
    newPercentage = percentageWholeTrajectory
    oldValue.x = output.coord(0).x
    oldValue.y = output.coord(0).y
    oldValue.map = 0
    oldValue.onmap = True
    If game.Data.Turn = 2 Then i = i
    For i = 1 To output.counter
      value = output.coord(i)
      newHexPercentage = value.data2
      If value.onmap Then
        ' HexFacing is reduced by one to give a side index of 0..5. check is the opposite side on
        ' the neighbour, so facIx 4 maps to 7, which becomes 1.
        facIx = game.HandyFunctionsObj.HexFacing(oldValue.x, oldValue.y, 0, value.x, value.y, 0) - 1
        check = facIx + 3
        If check > 5 Then check -= 6
        If firstFlag Then
          ' Only the first hex's center is updated here, and only once. Example: 100 points at 50%
          ' plus 50 points at 80% gives (5000+4000)/150 = 60, and the point total becomes 150.
          a = game.Data.MapObj(0).HexObj(oldValue.x, oldValue.y).LISorganic(6) * game.Data.MapObj(0).HexObj(oldValue.x, oldValue.y).LISorganicPercentage(6)
          hexsum = pts * newPercentage
          tempval = (a + hexsum) / (pts + game.Data.MapObj(0).HexObj(oldValue.x, oldValue.y).LISorganic(6))
          game.Data.MapObj(0).HexObj(oldValue.x, oldValue.y).LISorganicPercentage(6) = tempval
          game.Data.MapObj(0).HexObj(oldValue.x, oldValue.y).LISorganic(6) += pts
        End If
        ' Uses the same weighted average on the side of the old hex that faces the step.
        a = game.Data.MapObj(0).HexObj(oldValue.x, oldValue.y).LISorganic(facIx) * game.Data.MapObj(0).HexObj(oldValue.x, oldValue.y).LISorganicPercentage(facIx)
        hexsum = pts * newPercentage
        tempval = (a + hexsum) / (pts + game.Data.MapObj(0).HexObj(oldValue.x, oldValue.y).LISorganic(facIx))
        game.Data.MapObj(0).HexObj(oldValue.x, oldValue.y).LISorganicPercentage(facIx) = tempval
        game.Data.MapObj(0).HexObj(oldValue.x, oldValue.y).LISorganic(facIx) += pts

        ' The neighbour's matching opposite side gets the same update, keeping both sides of the
        ' shared edge in step.
        a = game.Data.MapObj(0).HexObj(value.x, value.y).LISorganic(check) * game.Data.MapObj(0).HexObj(value.x, value.y).LISorganicPercentage(check)
        hexsum = pts * newPercentage
        tempval = (a + hexsum) / (pts + game.Data.MapObj(0).HexObj(value.x, value.y).LISorganic(check))
        game.Data.MapObj(0).HexObj(value.x, value.y).LISorganicPercentage(check) = tempval
        game.Data.MapObj(0).HexObj(value.x, value.y).LISorganic(check) += pts

        ' The entered hex's center is averaged with that hex's own percentage, not the one carried
        ' from the previous hex.
        a = game.Data.MapObj(0).HexObj(value.x, value.y).LISorganic(6) * game.Data.MapObj(0).HexObj(value.x, value.y).LISorganicPercentage(6)
        hexsum = pts * newHexPercentage
        tempval = (a + hexsum) / (pts + game.Data.MapObj(0).HexObj(value.x, value.y).LISorganic(6))
        game.Data.MapObj(0).HexObj(value.x, value.y).LISorganicPercentage(6) = tempval
        game.Data.MapObj(0).HexObj(value.x, value.y).LISorganic(6) += pts

        firstFlag = False
        oldValue = value
        newPercentage = newHexPercentage
      Else
        ' The walk stops at the first off-map coordinate, leaving the rest of the path unchanged.
        Exit For
      End If
    Next
  End Sub

  ''' <summary>
  ''' Spends pts along the TempCameFrom chain, starting at (ox, oy) and ending where the chain
  ''' leaves the map. OK is True when any touched center or side reaches zero or less, or when an
  ''' air bridge reports it is exhausted. Data holds the combined air damage percentage.
  ''' </summary>
  Public Function LIS_RemovePointsFromTrajectory(ByVal ox As Integer, ByVal oy As Integer, ByVal pts As Integer, Optional ByVal unrForDam As Integer = -1) As OrderResult
    Dim oldValue As Coordinate
    Dim value As Coordinate
    Dim firstFlag As Boolean
    Dim noMoreLISpoints As Boolean = False

    firstFlag = True
    Dim facIx As Integer
    Dim tempDam As Integer = 0
    Dim result As OrderResult = New OrderResult
    result.OK = False
    result.Data = 0

    ' With zero or negative pts nothing changes, and the result is OK False with Data 0.
    If pts <= 0 Then Return result

    oldValue.x = ox
    oldValue.y = oy
    oldValue.onmap = True

    Do While oldValue.onmap = True

      ' Each step moves one link back along the chain toward the hex the latest prediction started
      ' from.
      value = game.EditObj.TempCameFrom(0).Value(oldValue.x, oldValue.y)
      If value.onmap Then
        facIx = game.HandyFunctionsObj.HexFacing(oldValue.x, oldValue.y, 0, value.x, value.y, 0) - 1
        Dim isAir As Boolean = False
        Dim facIx2 As Integer
        Dim dam As Integer
        ' A facing outside 0..5 after subtracting one is handled as an air-bridge hop. No hex
        ' sides are charged for that hop; only the centers are.
        If facIx >= 0 And facIx <= 5 Then
          facIx2 = facIx + 3
          If facIx2 > 5 Then facIx2 -= 6
        Else
          isAir = True
          ' The damage is returned in Data for item transfers too; only a unit given in
          ' unrForDam loses troops to it here.
          dam = game.HandyFunctionsObj.Air_GetDamForAirBridge(value.x, value.y, oldValue.x, oldValue.y)
          ' The damage is always added to Data. Troops are lost only when a unit is given in
          ' unrForDam.
          If unrForDam > -1 Then game.HandyFunctionsObj.Air_applyDamToUnit(unrForDam, dam)
          ' Later hops hit only the part not yet damaged. For example, 20 and then 30 combine to
          ' 20 + 80*30/100 = 44.
          If tempDam > 0 Then
            tempDam += (100 - tempDam) * dam / 100
          Else
            tempDam += dam
          End If
          If game.HandyFunctionsObj.Air_removeLisFromAirBridge(value.x, value.y, oldValue.x, oldValue.y, pts) Then
            noMoreLISpoints = True
          End If

        End If

        ' The starting hex's center is charged once, each later hex's center is charged as it is
        ' entered, and both ends of every ground edge are charged.
        If firstFlag Then game.Data.MapObj(0).HexObj(oldValue.x, oldValue.y).LISpoints(6) -= pts

        If Not isAir Then game.Data.MapObj(0).HexObj(oldValue.x, oldValue.y).LISpoints(facIx) -= pts
        If Not isAir Then game.Data.MapObj(0).HexObj(value.x, value.y).LISpoints(facIx2) -= pts
        game.Data.MapObj(0).HexObj(value.x, value.y).LISpoints(6) -= pts

        'SHQ history
        If firstFlag Then game.Data.MapObj(0).HexObj(oldValue.x, oldValue.y).LIShistory(6) += pts

        ' History mirrors every removal with an equal increase, which keeps points plus history
        ' constant on each touched value.
        If Not isAir Then game.Data.MapObj(0).HexObj(oldValue.x, oldValue.y).LIShistory(facIx) += pts
        If Not isAir Then game.Data.MapObj(0).HexObj(value.x, value.y).LIShistory(facIx2) += pts
        game.Data.MapObj(0).HexObj(value.x, value.y).LIShistory(6) += pts

        ' Any touched value at or below zero marks the trajectory as exhausted. The walk still
        ' finishes, so the whole amount is removed from every hex.
        If firstFlag And game.Data.MapObj(0).HexObj(oldValue.x, oldValue.y).LISpoints(6) <= 0 Then noMoreLISpoints = True
        If Not isAir AndAlso game.Data.MapObj(0).HexObj(oldValue.x, oldValue.y).LISpoints(facIx) <= 0 Then noMoreLISpoints = True
        If Not isAir AndAlso game.Data.MapObj(0).HexObj(value.x, value.y).LISpoints(facIx2) <= 0 Then noMoreLISpoints = True
        If game.Data.MapObj(0).HexObj(value.x, value.y).LISpoints(6) <= 0 Then noMoreLISpoints = True


        firstFlag = False
        oldValue = value
      Else
        Exit Do
      End If

    Loop
    result = New OrderResult
    ' A new result is returned that carries the exhaustion flag and the combined damage.
    result.OK = noMoreLISpoints
    result.Data = tempDam
    Return result
  End Function

End Class
