' Holds event actions that remove troops, rescale supply and anti-supply range, set hex labels and
' overwrite combat modifiers. Most of them walk either the unit list of one hex on
' game.EditObj.EventMap or every unit, visit each unit's subformations from last to first, and
' apply filters in which -1 matches anything. The removal methods roll each individual of a
' matching subformation against percentage and pass the count to HandyFunctionsObj.RemoveTroops. A
' non-HQ unit left with no subformations is then deselected, taken out of its hex list and
' deleted. ExecReadinessLossByArea leaves its count of hit units in TempVar(999), and ExecSetLabel
' appends that count to its label text, so the readiness action must run before the label action
' for the number to appear.
Partial Public Class EventRelatedClass


    ''' <summary>
    ''' Scales AntiSupplyRange of each subformation type whose MoveType equals movtyp, or of all
    ''' types when movtyp is -1, by percent/100. Repeated calls compound, because each one
    ''' multiplies the current value and not a stored base value.
    ''' </summary>
    Sub ExecChangeASRange(ByVal movtyp As Integer, ByVal percent As Integer, ByVal val3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim ct As Integer
        Dim ii As Integer
        Dim newasrange As Integer
        Dim ua, ub As Integer

        ' SFTypeCounter is the highest valid index, so the loop includes it.
        For ii = 0 To game.Data.SFTypeCounter
            If game.Data.SFTypeObj(ii).MoveType = movtyp Or movtyp = -1 Then
                ' The product is a Double assigned back to an Integer field, so VB rounds to
                ' nearest with halves to even. For example, range 5 at 50 gives 2.5 and becomes 2,
                ' while range 3 at 50 gives 1.5 and becomes 2.
                game.Data.SFTypeObj(ii).AntiSupplyRange = game.Data.SFTypeObj(ii).AntiSupplyRange * (percent / 100)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Stores newpercent/100 as the modifier that people pplnr uses against people group pplgroup.
    ''' It replaces the earlier value instead of combining with it.
    ''' </summary>
    Sub ExecChangecombatModVS(ByVal pplnr As Integer, ByVal pplgroup As Integer, ByVal newpercent As Integer, ByVal data4 As Integer, ByVal datastring As String)
        game.Data.PeopleObj(pplnr).BattleVSMod(pplgroup) = newpercent / 100
        Dim ua As String
    End Sub



    ''' <summary>
    ''' Removes a random share of troops from units in hex ix, iy, and then from units carried by a
    ''' unit standing on that hex. sftypegroup filters on the subformation type's UnitGroup (-1 for
    ''' any), and percentage is the chance per individual.
    ''' </summary>
    Sub ExecRemoveTroops(ByVal ix As Integer, ByVal iy As Integer, ByVal sftypegroup As Integer, ByVal percentage As Integer, ByVal datastring As String)
        Dim sfxp As Integer
        Dim sfrdn As Integer
        Dim sfap As Integer
        Dim sfmor As Integer
        Dim sferst As Integer

        Dim ct As Integer
        Dim ctt As Integer
        Dim x As Integer

        Dim unumber As Integer
        Dim cunit As Integer
        Dim csf As Integer
        Dim sfnumber As Integer
        Dim reinftype As Integer
        Dim ctr As Integer
        Dim checksupply As Boolean = False
        Dim csftodelete As SimpleList
        Dim ua, ub As Integer


        ' UnitCounter is the index of the last entry in the hex list. The list is walked downwards
        ' because the body may take the current unit out of this list.
        ct = game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).UnitCounter
        While ct >= 0
            unumber = game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).UnitList(ct)
            csftodelete = New SimpleList
            ' RemoveTroops can empty a unit, as the SFCount = -1 check below relies on, so
            ' subformations are visited from last to first.
            For ctt = game.Data.UnitObj(unumber).SFCount To 0 Step -1
                sfnumber = game.Data.UnitObj(unumber).SFList(ctt)
                ctr += 1
                cunit = game.Data.SFObj(sfnumber).Type
                csf = game.Data.SFObj(sfnumber).People
                sfxp = game.Data.SFObj(sfnumber).Xp
                sfrdn = game.Data.SFObj(sfnumber).Rdn
                sfap = game.Data.SFObj(sfnumber).Ap
                sfmor = game.Data.SFObj(sfnumber).Mor
                sferst = game.Data.SFObj(sfnumber).CurrentEntrench
                x = 0

                ' Only types whose UnitGroup equals sftypegroup are hit; -1 matches every group.
                If game.Data.SFTypeObj(cunit).UnitGroup = sftypegroup Or sftypegroup = -1 Then
                    ' Each individual in Qty gets its own roll, so losses vary around the
                    ' percentage and are not an exact share. For example, Qty 10 at percentage 30
                    ' removes three on average but can remove none or all ten. Any percentage
                    ' above 99 skips the roll and takes every individual.
                    For ub = 1 To game.Data.SFObj(sfnumber).Qty
                        If RandyNumber.Next(1, 100) <= percentage Or percentage > 99 Then
                            x += 1
                        End If
                    Next ub
                End If
                If x > 0 Then
                    ' RemoveTroops receives the unit, the subformation type and people, the number
                    ' to remove and the subformation's MoveType. No call is made when every roll
                    ' fails.
                    game.HandyFunctionsObj.RemoveTroops(unumber, cunit, csf, x, game.Data.SFObj(sfnumber).MoveType)
                End If
            Next
            ' SFCount of -1 means the unit has no subformations left. The selection is cleared
            ' first so EditObj does not keep a number for a deleted unit. The unit then leaves the
            ' hex list and the game data, in that order.
            If game.Data.UnitObj(unumber).SFCount = -1 And game.Data.UnitObj(unumber).IsHQ = False Then
                If game.EditObj.UnitSelected = unumber Then
                    game.EditObj.UnitSelected = -1
                End If
                game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).RemoveUnitFromList(unumber)
                game.Data.RemoveUnit(unumber)
            End If
            ct -= 1
        End While

        ' Second pass for carried units: X = -1 with OnBoard holding the carrier's number. These
        ' units are reached through their carrier's position rather than through the hex list.
        For ct = 0 To game.Data.UnitCounter
            ' Only units with PreDef = -1 are considered, here and in the other methods below that
            ' scan every unit.
            If game.Data.UnitObj(ct).PreDef = -1 Then
                If game.Data.UnitObj(ct).X = -1 AndAlso game.Data.UnitObj(ct).OnBoard > -1 Then
                    If game.Data.UnitObj(game.Data.UnitObj(ct).OnBoard).X = ix Then
                        If game.Data.UnitObj(game.Data.UnitObj(ct).OnBoard).Y = iy Then
                            unumber = ct
                            csftodelete = New SimpleList
                            ' Same per-individual roll and RemoveTroops call as the hex pass,
                            ' applied to the carried unit.
                            For ctt = game.Data.UnitObj(unumber).SFCount To 0 Step -1
                                sfnumber = game.Data.UnitObj(unumber).SFList(ctt)
                                ctr += 1
                                cunit = game.Data.SFObj(sfnumber).Type
                                csf = game.Data.SFObj(sfnumber).People
                                sfxp = game.Data.SFObj(sfnumber).Xp
                                sfrdn = game.Data.SFObj(sfnumber).Rdn
                                sfap = game.Data.SFObj(sfnumber).Ap
                                sfmor = game.Data.SFObj(sfnumber).Mor
                                sferst = game.Data.SFObj(sfnumber).CurrentEntrench
                                x = 0

                                If game.Data.SFTypeObj(cunit).UnitGroup = sftypegroup Or sftypegroup = -1 Then
                                    For ub = 1 To game.Data.SFObj(sfnumber).Qty
                                        If RandyNumber.Next(1, 100) <= percentage Or percentage > 99 Then
                                            x += 1
                                        End If
                                    Next ub
                                End If
                                If x > 0 Then
                                    game.HandyFunctionsObj.RemoveTroops(unumber, cunit, csf, x, game.Data.SFObj(sfnumber).MoveType)
                                End If
                            Next
                        End If
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Applies the removal roll to every unit, filtered by the type's UnitGroup, the subformation's
    ''' People and the type's ReinforcementType, each matching anything when -1. Units emptied by
    ''' the removal are deleted. A percentage of 999 or more also deletes emptied HQ units, which
    ''' the other removal methods here never delete.
    ''' </summary>
    Sub ExecRemoveTroopsGlobal(ByVal sftypegroup As Integer, ByVal people As Integer, ByVal reinftype As Integer, ByVal percentage As Integer, ByVal datastring As String)
        Dim sfxp As Integer
        Dim sfrdn As Integer
        Dim sfap As Integer
        Dim sfmor As Integer
        Dim sferst As Integer


        Dim ct As Integer
        Dim ctt As Integer
        Dim x As Integer

        Dim unumber As Integer
        Dim cunit As Integer
        Dim csf As Integer
        Dim sfnumber As Integer
        Dim cplace As Integer
        Dim crfg As Integer
        Dim csfnr As Integer
        Dim creinf As Integer
        Dim checksupply As Boolean = False
        Dim ctr As Integer
        Dim csftodelete As SimpleList
        Dim ua, ub As Integer

        ' Units are walked from the highest number down, since RemoveUnit can delete the current
        ' one during the loop.
        For unumber = game.Data.UnitCounter To 0 Step -1
            If game.Data.UnitObj(unumber).PreDef = -1 Then
                ' The position is saved before any removal so the unit can still be taken off the
                ' right hex once its subformations are gone.
                x = game.Data.UnitObj(unumber).X
                ub = game.Data.UnitObj(unumber).Y
                ' cplace keeps the starting subformation count. A unit that was already empty (-1)
                ' before the call is left in place rather than deleted.
                cplace = game.Data.UnitObj(unumber).SFCount
                csftodelete = New SimpleList
                For sfnumber = game.Data.UnitObj(unumber).SFCount To 0 Step -1

                    csfnr = game.Data.UnitObj(unumber).SFList(sfnumber)
                    ctr += 1
                    cunit = game.Data.SFObj(csfnr).Type
                    csf = game.Data.SFObj(csfnr).People
                    sfxp = game.Data.SFObj(csfnr).Xp
                    sfrdn = game.Data.SFObj(csfnr).Rdn
                    sfap = game.Data.SFObj(csfnr).Ap
                    sfmor = game.Data.SFObj(csfnr).Mor
                    sferst = game.Data.SFObj(csfnr).CurrentEntrench
                    crfg = 0

                    If game.Data.SFTypeObj(cunit).UnitGroup = sftypegroup Or sftypegroup = -1 Then
                        If game.Data.SFObj(csfnr).People = people Or people = -1 Then
                            If game.Data.SFTypeObj(cunit).ReinforcementType = reinftype Or reinftype = -1 Then
                                ' Here ct counts individuals and crfg collects how many of them
                                ' are removed.
                                For ct = 1 To game.Data.SFObj(csfnr).Qty
                                    If RandyNumber.Next(1, 100) <= percentage Or percentage > 99 Then
                                        crfg += 1
                                    End If
                                Next ct
                            End If
                        End If
                    End If
                    If crfg > 0 Then
                        game.HandyFunctionsObj.RemoveTroops(unumber, cunit, csf, crfg, game.Data.SFObj(csfnr).MoveType)
                    End If
                Next
                ' Below 999, an emptied HQ is kept; at 999 or more, it is deleted like any other
                ' unit.
                If cplace > -1 And game.Data.UnitObj(unumber).SFCount = -1 And (game.Data.UnitObj(unumber).IsHQ = False Or percentage >= 999) Then
                    If game.EditObj.UnitSelected = unumber Then
                        game.EditObj.UnitSelected = -1
                    End If
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(x, ub).RemoveUnitFromList(unumber)
                    game.Data.RemoveUnit(unumber)
                End If
            End If
        Next
    End Sub


    ''' <summary>
    ''' Removes troops from units whose direct HQ, or that HQ's own HQ, links to a historical unit
    ''' whose ID field equals his; the comparison uses the ID field, not the index into
    ''' HistoricalUnitObj. The UnitGroup and ReinforcementType filters and the roll work as in
    ''' ExecRemoveTroopsGlobal, without the People filter.
    ''' </summary>
    Sub ExecRemoveTroopsHistorical(ByVal sftypegroup As Integer, ByVal his As Integer, ByVal reinftype As Integer, ByVal percentage As Integer, ByVal datastring As String)
        Dim sfxp As Integer
        Dim sfrdn As Integer
        Dim sfap As Integer
        Dim sfmor As Integer
        Dim sferst As Integer


        Dim ct As Integer
        Dim ctt As Integer
        Dim x As Integer

        Dim unumber As Integer
        Dim cunit As Integer
        Dim csf As Integer
        Dim sfnumber As Integer
        Dim cplace As Integer
        Dim crfg As Integer
        Dim csfnr As Integer
        Dim creinf As Integer
        Dim checksupply As Boolean = False
        Dim ctr As Integer
        Dim csftodelete As SimpleList
        Dim wok As Boolean
        Dim ua, ub As Integer


        For unumber = game.Data.UnitCounter To 0 Step -1

            ' A unit with no HQ (-1) can never match.
            If game.Data.UnitObj(unumber).PreDef = -1 And game.Data.UnitObj(unumber).HQ > -1 Then
                wok = False
                ' The grandparent HQ is checked only inside this block. A match two levels up
                ' therefore counts only when the direct HQ also has a historical link.
                If game.Data.UnitObj(game.Data.UnitObj(unumber).HQ).Historical > -1 Then

                    If game.Data.HistoricalUnitObj(game.Data.UnitObj(game.Data.UnitObj(unumber).HQ).Historical).ID = his Then
                        wok = True
                    End If
                    ' AndAlso keeps the grandparent lookup from running when the direct HQ has no
                    ' HQ of its own.
                    If game.Data.UnitObj(game.Data.UnitObj(unumber).HQ).HQ > -1 AndAlso game.Data.UnitObj(game.Data.UnitObj(game.Data.UnitObj(unumber).HQ).HQ).Historical > -1 Then
                        If game.Data.HistoricalUnitObj(game.Data.UnitObj(game.Data.UnitObj(game.Data.UnitObj(unumber).HQ).HQ).Historical).ID = his Then
                            wok = True
                        End If
                    End If
                    If wok = True Then
                        x = game.Data.UnitObj(unumber).X
                        ub = game.Data.UnitObj(unumber).Y
                        csftodelete = New SimpleList
                        For sfnumber = game.Data.UnitObj(unumber).SFCount To 0 Step -1

                            csfnr = game.Data.UnitObj(unumber).SFList(sfnumber)
                            ctr += 1
                            cunit = game.Data.SFObj(csfnr).Type
                            csf = game.Data.SFObj(csfnr).People
                            sfxp = game.Data.SFObj(csfnr).Xp
                            sfrdn = game.Data.SFObj(csfnr).Rdn
                            sfap = game.Data.SFObj(csfnr).Ap
                            sfmor = game.Data.SFObj(csfnr).Mor
                            sferst = game.Data.SFObj(csfnr).CurrentEntrench
                            crfg = 0

                            If game.Data.SFTypeObj(cunit).UnitGroup = sftypegroup Or sftypegroup = -1 Then
                                If game.Data.SFTypeObj(cunit).ReinforcementType = reinftype Or reinftype = -1 Then
                                    For ct = 1 To game.Data.SFObj(csfnr).Qty
                                        If RandyNumber.Next(1, 100) <= percentage Or percentage > 99 Then
                                            crfg += 1
                                        End If
                                    Next ct
                                End If
                            End If
                            If crfg > 0 Then
                                game.HandyFunctionsObj.RemoveTroops(unumber, cunit, csf, crfg, game.Data.SFObj(csfnr).MoveType)
                            End If
                        Next
                        ' There is no starting-count check here as in ExecRemoveTroopsGlobal, so a
                        ' matching non-HQ unit that was already empty is deleted too.
                        If game.Data.UnitObj(unumber).SFCount = -1 And game.Data.UnitObj(unumber).IsHQ = False Then
                            If game.EditObj.UnitSelected = unumber Then
                                game.EditObj.UnitSelected = -1
                            End If
                            game.Data.MapObj(game.EditObj.EventMap).HexObj(x, ub).RemoveUnitFromList(unumber)
                            game.Data.RemoveUnit(unumber)
                        End If
                    End If
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Scales Supply of every unit whose direct HQ links to historical ID his by percentage/100,
    ''' and sets its SupplyConsume to data1. Only the direct HQ is checked, not the HQ above it. For
    ''' example, Supply 200 at percentage 25 becomes 50, percentage 0 empties it, and values above
    ''' 100 increase it.
    ''' </summary>
    Sub ExecRemoveSupplyHistorical(ByVal his As Integer, ByVal percentage As Integer, ByVal data1 As Integer, ByVal data2 As Integer, ByVal datastring As String)
        Dim unumber As Integer
        Dim x As Integer
        Dim ii As Integer
        Dim csftodelete As SimpleList
        Dim ty As Integer
        Dim ua As Integer
        For unumber = game.Data.UnitCounter To 0 Step -1

            If game.Data.UnitObj(unumber).PreDef = -1 And game.Data.UnitObj(unumber).HQ > -1 Then
                ' AndAlso skips the HistoricalUnitObj lookup when the HQ has no historical link
                ' (-1).
                If game.Data.UnitObj(game.Data.UnitObj(unumber).HQ).Historical > -1 AndAlso game.Data.HistoricalUnitObj(game.Data.UnitObj(game.Data.UnitObj(unumber).HQ).Historical).ID = his Then
                    x = game.Data.UnitObj(unumber).X
                    ty = game.Data.UnitObj(unumber).Y
                    csftodelete = New SimpleList
                    ' The Double result is rounded back into Supply, so small supplies can round
                    ' to zero at low percentages.
                    game.Data.UnitObj(unumber).Supply = game.Data.UnitObj(unumber).Supply * (percentage / 100)
                    ' SupplyConsume is replaced outright for every matching unit, whatever
                    ' percentage is.
                    game.Data.UnitObj(unumber).SupplyConsume = data1
                End If
            End If
        Next
    End Sub


    ''' <summary>
    ''' Removes troops by the type's ReinforcementType (rgroup, -1 for any). When ix &gt; -1 it
    ''' works like ExecRemoveTroops: units in hex ix, iy, then units carried by a unit there. When
    ''' ix is -1, iy is read as a unit number and that unit is processed directly.
    ''' </summary>
    Sub ExecRemoveTroopsByReinforcementType(ByVal ix As Integer, ByVal iy As Integer, ByVal rgroup As Integer, ByVal percentage As Integer, ByVal datastring As String)
        Dim sfxp As Integer
        Dim sfrdn As Integer
        Dim sfap As Integer
        Dim sfmor As Integer
        Dim sferst As Integer


        Dim ct As Integer
        Dim ctt As Integer
        Dim x As Integer

        Dim unumber As Integer
        Dim cunit As Integer
        Dim csf As Integer
        Dim sfnumber As Integer
        Dim cplace As Integer
        Dim checksupply As Boolean = False
        Dim ctr As Integer
        Dim csftodelete As SimpleList
        Dim ua, ub As Integer

        ' The hex pass runs only when ix names a real column.
        If ix > -1 Then
            ct = game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).UnitCounter
            While ct >= 0
                unumber = game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).UnitList(ct)
                csftodelete = New SimpleList
                For ctt = game.Data.UnitObj(unumber).SFCount To 0 Step -1
                    sfnumber = game.Data.UnitObj(unumber).SFList(ctt)
                    ctr += 1
                    cunit = game.Data.SFObj(sfnumber).Type
                    csf = game.Data.SFObj(sfnumber).People
                    sfxp = game.Data.SFObj(sfnumber).Xp
                    sfrdn = game.Data.SFObj(sfnumber).Rdn
                    sfap = game.Data.SFObj(sfnumber).Ap
                    sfmor = game.Data.SFObj(sfnumber).Mor
                    sferst = game.Data.SFObj(sfnumber).CurrentEntrench
                    x = 0

                    If game.Data.SFTypeObj(cunit).ReinforcementType = rgroup Or rgroup = -1 Then
                        For ub = 1 To game.Data.SFObj(sfnumber).Qty
                            If RandyNumber.Next(1, 100) <= percentage Or percentage > 99 Then
                                x += 1
                            End If
                        Next ub
                    End If
                    If x > 0 Then
                        game.HandyFunctionsObj.RemoveTroops(unumber, cunit, csf, x, game.Data.SFObj(sfnumber).MoveType)
                    End If
                Next
                If game.Data.UnitObj(unumber).SFCount = -1 And game.Data.UnitObj(unumber).IsHQ = False Then
                    If game.EditObj.UnitSelected = unumber Then
                        game.EditObj.UnitSelected = -1
                    End If
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).RemoveUnitFromList(unumber)
                    game.Data.RemoveUnit(unumber)
                End If
                ct -= 1
            End While
        End If

        For ct = 0 To game.Data.UnitCounter
            ' VB's And binds tighter than Or, so this reads (PreDef = -1 And X = -1) Or (ix = -1
            ' And iy = ct). It selects either a placed unit without its own hex, or the unit named
            ' by iy when ix is -1.
            If game.Data.UnitObj(ct).PreDef = -1 And game.Data.UnitObj(ct).X = -1 Or (ix = -1 And iy = ct) Then
                ' x first serves as a flag, where 1 means the unit is processed.
                x = 0
                If (ix = -1 And iy = ct) Then
                    x = 1
                End If
                ' A carried unit qualifies when its carrier stands on ix, iy.
                If game.Data.UnitObj(ct).OnBoard > -1 Then
                    If game.Data.UnitObj(game.Data.UnitObj(ct).OnBoard).X = ix Then
                        If game.Data.UnitObj(game.Data.UnitObj(ct).OnBoard).Y = iy Then
                            x = 1
                        End If
                    End If
                End If
                If x = 1 Then

                    unumber = ct
                    csftodelete = New SimpleList
                    For ctt = game.Data.UnitObj(unumber).SFCount To 0 Step -1
                        sfnumber = game.Data.UnitObj(unumber).SFList(ctt)
                        ctr += 1
                        cunit = game.Data.SFObj(sfnumber).Type
                        csf = game.Data.SFObj(sfnumber).People
                        sfxp = game.Data.SFObj(sfnumber).Xp
                        sfrdn = game.Data.SFObj(sfnumber).Rdn
                        sfap = game.Data.SFObj(sfnumber).Ap
                        sfmor = game.Data.SFObj(sfnumber).Mor
                        sferst = game.Data.SFObj(sfnumber).CurrentEntrench
                        ' x is then reused to count removed individuals and is reset for each
                        ' subformation.
                        x = 0

                        If game.Data.SFTypeObj(cunit).ReinforcementType = rgroup Or rgroup = -1 Then
                            For ub = 1 To game.Data.SFObj(sfnumber).Qty
                                If RandyNumber.Next(1, 100) <= percentage Or percentage > 99 Then
                                    x += 1
                                End If
                            Next ub
                        End If
                        If x > 0 Then
                            game.HandyFunctionsObj.RemoveTroops(unumber, cunit, csf, x, game.Data.SFObj(sfnumber).MoveType)
                        End If
                    Next
                End If
            End If
        Next
    End Sub


    ''' <summary>
    ''' Removes troops in hex ix, iy only from subformations whose People equals ppl2 exactly; -1 is
    ''' not a wildcard in this filter. Carried units are not reached. Emptied non-HQ units are
    ''' deleted as in ExecRemoveTroops.
    ''' </summary>
    Sub ExecRemoveTroopsByPeople(ByVal ix As Integer, ByVal iy As Integer, ByVal ppl2 As Integer, ByVal percentage As Integer, ByVal datastring As String)
        Dim sfxp As Integer
        Dim sfrdn As Integer
        Dim sfap As Integer
        Dim sfmor As Integer
        Dim sferst As Integer


        Dim ct As Integer
        Dim ctt As Integer
        Dim x As Integer

        Dim unumber As Integer
        Dim cunit As Integer
        Dim csf As Integer
        Dim sfnumber As Integer
        Dim cplace As Integer

        Dim audi As Boolean
        Dim ua, ub As Integer

        Dim ctr As Integer
        Dim csftodelete As SimpleList
        ct = game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).UnitCounter
        While ct >= 0
            unumber = game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).UnitList(ct)
            csftodelete = New SimpleList
            For ctt = game.Data.UnitObj(unumber).SFCount To 0 Step -1
                sfnumber = game.Data.UnitObj(unumber).SFList(ctt)
                ctr += 1
                cunit = game.Data.SFObj(sfnumber).Type
                csf = game.Data.SFObj(sfnumber).People
                sfxp = game.Data.SFObj(sfnumber).Xp
                sfrdn = game.Data.SFObj(sfnumber).Rdn
                sfap = game.Data.SFObj(sfnumber).Ap
                sfmor = game.Data.SFObj(sfnumber).Mor
                sferst = game.Data.SFObj(sfnumber).CurrentEntrench
                ' The People test is on the subformation itself, so one unit can lose some
                ' subformations and keep others.
                If csf = ppl2 Then
                    x = 0
                    For ub = 1 To game.Data.SFObj(sfnumber).Qty
                        If RandyNumber.Next(1, 100) <= percentage Or percentage > 99 Then
                            x += 1
                        End If
                    Next ub
                    If x > 0 Then
                        game.HandyFunctionsObj.RemoveTroops(unumber, cunit, csf, x, game.Data.SFObj(sfnumber).MoveType)
                    End If
                End If
            Next
            If game.Data.UnitObj(unumber).SFCount = -1 And game.Data.UnitObj(unumber).IsHQ = False Then
                If game.EditObj.UnitSelected = unumber Then
                    game.EditObj.UnitSelected = -1
                End If
                game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).RemoveUnitFromList(unumber)
                game.Data.RemoveUnit(unumber)
            End If
            ct -= 1
        End While
    End Sub


    ''' <summary>
    ''' Removes troops in hex ix, iy from subformations whose Mor is at or below mor2, using the
    ''' same per-individual roll. For example, mor2 of 40 hits a subformation at 40 but not one at
    ''' 41. Carried units are not reached.
    ''' </summary>
    Sub ExecRemoveTroopsByLowMorale(ByVal ix As Integer, ByVal iy As Integer, ByVal mor2 As Integer, ByVal percentage As Integer, ByVal datastring As String)
        Dim sfxp As Integer
        Dim sfrdn As Integer
        Dim sfap As Integer
        Dim sfmor As Integer
        Dim sferst As Integer


        Dim ct As Integer
        Dim ctt As Integer
        Dim x As Integer

        Dim unumber As Integer
        Dim cunit As Integer
        Dim csf As Integer
        Dim sfnumber As Integer
        Dim cplace As Integer

        Dim audi As Boolean
        Dim ua, ub As Integer

        Dim ctr As Integer
        Dim csftodelete As SimpleList
        ct = game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).UnitCounter
        While ct >= 0
            unumber = game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).UnitList(ct)
            csftodelete = New SimpleList
            For ctt = game.Data.UnitObj(unumber).SFCount To 0 Step -1
                sfnumber = game.Data.UnitObj(unumber).SFList(ctt)
                ctr += 1
                cunit = game.Data.SFObj(sfnumber).Type
                csf = game.Data.SFObj(sfnumber).People
                sfxp = game.Data.SFObj(sfnumber).Xp
                sfrdn = game.Data.SFObj(sfnumber).Rdn
                sfap = game.Data.SFObj(sfnumber).Ap
                sfmor = game.Data.SFObj(sfnumber).Mor
                sferst = game.Data.SFObj(sfnumber).CurrentEntrench
                ' sfmor holds the morale read just above, before any removal in this subformation.
                If sfmor <= mor2 Then
                    x = 0
                    For ub = 1 To game.Data.SFObj(sfnumber).Qty
                        If RandyNumber.Next(1, 100) <= percentage Or percentage > 99 Then
                            x += 1
                        End If
                    Next ub
                    If x > 0 Then
                        game.HandyFunctionsObj.RemoveTroops(unumber, cunit, csf, x, game.Data.SFObj(sfnumber).MoveType)
                    End If
                End If
            Next
            ' Emptied non-HQ units are deselected, taken off the hex list and deleted.
            If game.Data.UnitObj(unumber).SFCount = -1 And game.Data.UnitObj(unumber).IsHQ = False Then
                If game.EditObj.UnitSelected = unumber Then
                    game.EditObj.UnitSelected = -1
                End If
                game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).RemoveUnitFromList(unumber)
                game.Data.RemoveUnit(unumber)
            End If
            ct -= 1
        End While
    End Sub
    ''' <summary>
    ''' Sets the quick-button mode and small flag on one action card. There is no range check, so
    ''' card must index an existing entry in ActionCardObj.
    ''' </summary>
    Sub ExecSetCardQuickButton(ByVal card As Integer, ByVal quickmode As Integer, ByVal smally As Integer, ByVal slot As Integer, ByVal datastring As String)
        game.Data.ActionCardObj(card).quickButton = quickmode
        game.Data.ActionCardObj(card).quickSmall = smally
    End Sub
    ''' <summary>
    ''' Writes a hex label on map 0 or through MakeSpecificAutoLabels. Types up to 10 are passed to
    ''' MakeSpecificAutoLabels for game.EditObj.MapSelected. Above 10, type minus 10 goes into
    ''' LabelType2 with datastring as LabelText2, so type 13 stores 3.
    ''' </summary>
    Sub ExecSetLabel(ByVal x As Integer, ByVal y As Integer, ByVal type As Integer, ByVal slot As Integer, ByVal datastring As String)
        Dim ua, ub, ii, ct, find As Integer
        Dim showlabel As Integer
        Dim audi As Boolean
        Dim tempstr, tempstr0, tempstr2, tempstr4, town, tstrain, occupant As String
        ' TempVar(999) holds the count left by ExecReadinessLossByArea and is appended only when
        ' positive. Str gives positive numbers a leading space, which Trim removes, so a count of
        ' 3 turns "Units hit: " into "Units hit: 3".
        If game.Data.TempVar(999) > 0 Then
            datastring &= Trim(Str(game.Data.TempVar(999)))
        End If

        If type <= 10 Then
            game.HandyFunctionsObj.MakeSpecificAutoLabels(x, y, game.EditObj.MapSelected, type, datastring, True)
        Else
            type -= 10
            ' This branch always writes map 0, whatever EventMap or MapSelected hold.
            game.Data.MapObj(0).HexObj(x, y).LabelText2 = datastring
            game.Data.MapObj(0).HexObj(x, y).LabelType2 = type
        End If
    End Sub


    ''' <summary>
    ''' Replaces the SmallLabel text and SmallLabelType on hex x, y of map 0.
    ''' </summary>
    Sub ExecSetSmallLabel(ByVal x As Integer, ByVal y As Integer, ByVal texty As String, ByVal dat4 As Integer, ByVal datastring As String)
        game.Data.MapObj(0).HexObj(x, y).SmallLabel = texty
        game.Data.MapObj(0).HexObj(x, y).SmallLabelType = dat4
    End Sub
    ''' <summary>
    ''' Same split at type 10 as ExecSetLabel, but the text comes from stringy and TempVar(999) is
    ''' never appended.
    ''' </summary>
    Sub ExecSetLabel2(ByVal x As Integer, ByVal y As Integer, ByVal type As Integer, ByVal stringy As String, ByVal datastring As String)
        Dim ua, ub, ii, ct, find As Integer
        Dim showlabel As Integer
        Dim audi As Boolean
        Dim tempstr, tempstr0, tempstr2, tempstr4, town, tstrain, occupant As String
        If type <= 10 Then
            game.HandyFunctionsObj.MakeSpecificAutoLabels(x, y, game.EditObj.MapSelected, type, stringy, True)
        Else
            type -= 10
            game.Data.MapObj(0).HexObj(x, y).LabelText2 = stringy
            game.Data.MapObj(0).HexObj(x, y).LabelType2 = type
        End If
    End Sub
    ''' <summary>
    ''' Cuts readiness for placed units in hexes whose AreaCode(areaslot) equals areavalue and whose
    ''' regime is not asleep. Each eligible unit passes one chance roll, after which each of its
    ''' subformations loses rdnloss percent of its current Rdn. The number of hit units with at
    ''' least one subformation is left in TempVar(999) for ExecSetLabel.
    ''' </summary>
    Sub ExecReadinessLossByArea(ByVal areaslot As Integer, ByVal areavalue As Integer, ByVal rdnloss As Integer, ByVal chance As Integer, ByVal datastring As String)
        Dim unumber, csfnr As Integer
        Dim cp, loopass, unitelig As Integer
        Dim ua As Integer
        cp = 0
        loopass = 0
        For unumber = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(unumber).PreDef = -1 Then
                ' X = -1 marks a unit without a hex of its own, which has no area code to test.
                If game.Data.UnitObj(unumber).X > -1 Then
                    If game.Data.MapObj(game.EditObj.EventMap).HexObj(game.Data.UnitObj(unumber).X, game.Data.UnitObj(unumber).Y).AreaCode(areaslot) = areavalue Then
                        If game.Data.RegimeObj(game.Data.UnitObj(unumber).Regime).Sleep = False Then
                            ' Rnd() returns a value in [0, 1), so a chance of 100 always passes
                            ' and 50 passes about half the time. The roll is made once per unit,
                            ' not once per subformation.
                            If Rnd() * 100 <= chance Then
                                unitelig = 0
                                For csfnr = 0 To game.Data.UnitObj(unumber).SFCount
                                    cp = game.Data.UnitObj(unumber).SFList(csfnr)
                                    ' The loss is rounded with CInt, halves to even, before it is
                                    ' subtracted. For example, Rdn 80 at 25 loses 20 and ends at
                                    ' 60, while Rdn 5 at 10 would lose 0.5, which rounds to 0 and
                                    ' leaves the value unchanged.
                                    game.Data.SFObj(cp).Rdn -= CInt(game.Data.SFObj(cp).Rdn * (rdnloss / 100))
                                    unitelig += 1
                                Next
                                ' A hit unit with no subformations adds nothing to the count.
                                If unitelig > 0 Then
                                    loopass += 1
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next
        ' The value is written on every call, so a run that hits no unit sets 0 and ExecSetLabel
        ' then appends nothing.
        game.Data.TempVar(999) = loopass

    End Sub
    ''' <summary>
    ''' Sets OffMod to tmod on each subformation of units in hex ix, iy whose type UnitGroup equals
    ''' sftypegroup, or on all when -1. The value replaces any earlier modifier instead of adding to
    ''' it. Carried units are not reached.
    ''' </summary>
    Sub ExecOffensiveMod(ByVal ix As Integer, ByVal iy As Integer, ByVal sftypegroup As Integer, ByVal tmod As Integer, ByVal datastring As String)
        Dim sfxp As Integer
        Dim sfrdn As Integer
        Dim sfap As Integer
        Dim sfmor As Integer
        Dim sferst As Integer


        Dim ct As Integer
        Dim ctt As Integer
        Dim x As Integer

        Dim unumber As Integer
        Dim cunit As Integer
        Dim csf As Integer
        Dim sfnumber As Integer
        Dim cplace As Integer

        Dim audi As Boolean
        Dim ua As Integer

        Dim ctr As Integer
        Dim csftodelete As SimpleList
        ct = game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).UnitCounter
        While ct >= 0
            unumber = game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).UnitList(ct)
            csftodelete = New SimpleList
            For ctt = game.Data.UnitObj(unumber).SFCount To 0 Step -1
                sfnumber = game.Data.UnitObj(unumber).SFList(ctt)
                ctr += 1
                cunit = game.Data.SFObj(sfnumber).Type
                csf = game.Data.SFObj(sfnumber).People
                sfxp = game.Data.SFObj(sfnumber).Xp
                sfrdn = game.Data.SFObj(sfnumber).Rdn
                sfap = game.Data.SFObj(sfnumber).Ap
                sfmor = game.Data.SFObj(sfnumber).Mor
                sferst = game.Data.SFObj(sfnumber).CurrentEntrench
                ' The group test is per subformation, so mixed units are changed only in their
                ' matching parts.
                If game.Data.SFTypeObj(cunit).UnitGroup = sftypegroup Or sftypegroup = -1 Then
                    game.Data.SFObj(sfnumber).OffMod = tmod
                End If
            Next
            ct -= 1
        End While
    End Sub
    ''' <summary>
    ''' Sets DefMod with the same hex walk and UnitGroup filter that ExecOffensiveMod uses for
    ''' OffMod. It overwrites and does not add.
    ''' </summary>
    Sub ExecDefensiveMod(ByVal ix As Integer, ByVal iy As Integer, ByVal sftypegroup As Integer, ByVal tmod As Integer, ByVal datastring As String)
        Dim sfxp As Integer
        Dim sfrdn As Integer
        Dim sfap As Integer
        Dim sfmor As Integer
        Dim sferst As Integer


        Dim ct As Integer
        Dim ctt As Integer
        Dim x As Integer

        Dim unumber As Integer
        Dim cunit As Integer
        Dim csf As Integer
        Dim sfnumber As Integer
        Dim cplace As Integer

        Dim audi As Boolean
        Dim ua As Integer

        Dim ctr As Integer
        Dim csftodelete As SimpleList
        ct = game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).UnitCounter
        While ct >= 0
            unumber = game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).UnitList(ct)
            csftodelete = New SimpleList
            For ctt = game.Data.UnitObj(unumber).SFCount To 0 Step -1
                sfnumber = game.Data.UnitObj(unumber).SFList(ctt)
                ctr += 1
                cunit = game.Data.SFObj(sfnumber).Type
                csf = game.Data.SFObj(sfnumber).People
                sfxp = game.Data.SFObj(sfnumber).Xp
                sfrdn = game.Data.SFObj(sfnumber).Rdn
                sfap = game.Data.SFObj(sfnumber).Ap
                sfmor = game.Data.SFObj(sfnumber).Mor
                sferst = game.Data.SFObj(sfnumber).CurrentEntrench
                If (game.Data.SFTypeObj(cunit).UnitGroup = sftypegroup Or sftypegroup = -1) Then
                    game.Data.SFObj(sfnumber).DefMod = tmod
                End If
            Next
            ct -= 1
        End While
    End Sub
    ''' <summary>
    ''' Handles only type 1 of the per-regime settings. Type 1 turns UseAlternateActionCardPics off
    ''' when vally is 0 or below and on for any positive vally. An out-of-range regNr or any other
    ''' type changes nothing.
    ''' </summary>
    Sub ExecRegimeSetting(ByVal regNr As Integer, ByVal type As Integer, ByVal vally As Integer, ByVal data4 As Integer, ByVal datastring As String)
        Dim ct, ctt As Integer
        Dim ua As Integer
        If regNr > -1 And regNr <= game.Data.RegimeCounter Then
            If type = 1 Then
                If vally <= 0 Then
                    game.Data.RegimeObj(regNr).UseAlternateActionCardPics = False
                Else
                    game.Data.RegimeObj(regNr).UseAlternateActionCardPics = True
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Sets OffMod to tmod on subformations in hex ix, iy whose People equals people, with -1
    ''' matching all of them.
    ''' </summary>
    Sub ExecOffensiveModByPeople(ByVal ix As Integer, ByVal iy As Integer, ByVal people As Integer, ByVal tmod As Integer, ByVal datastring As String)
        Dim sfxp As Integer
        Dim sfrdn As Integer
        Dim sfap As Integer
        Dim sfmor As Integer
        Dim sferst As Integer


        Dim ct As Integer
        Dim ctt As Integer
        Dim x As Integer

        Dim unumber As Integer
        Dim cunit As Integer
        Dim csf As Integer
        Dim sfnumber As Integer
        Dim cplace As Integer

        Dim audi As Boolean
        Dim ua As Integer

        Dim ctr As Integer
        Dim csftodelete As SimpleList
        ct = game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).UnitCounter
        While ct >= 0
            unumber = game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).UnitList(ct)
            csftodelete = New SimpleList
            For ctt = game.Data.UnitObj(unumber).SFCount To 0 Step -1
                sfnumber = game.Data.UnitObj(unumber).SFList(ctt)
                ctr += 1
                cunit = game.Data.SFObj(sfnumber).Type
                csf = game.Data.SFObj(sfnumber).People
                sfxp = game.Data.SFObj(sfnumber).Xp
                sfrdn = game.Data.SFObj(sfnumber).Rdn
                sfap = game.Data.SFObj(sfnumber).Ap
                sfmor = game.Data.SFObj(sfnumber).Mor
                sferst = game.Data.SFObj(sfnumber).CurrentEntrench
                If csf = people Or people = -1 Then
                    game.Data.SFObj(sfnumber).OffMod = tmod
                End If
            Next
            ct -= 1
        End While
    End Sub
    ''' <summary>
    ''' Sets DefMod to tmod on subformations in hex ix, iy whose People equals people, with -1
    ''' matching all of them.
    ''' </summary>
    Sub ExecDefensiveModByPeople(ByVal ix As Integer, ByVal iy As Integer, ByVal people As Integer, ByVal tmod As Integer, ByVal datastring As String)
        Dim sfxp As Integer
        Dim sfrdn As Integer
        Dim sfap As Integer
        Dim sfmor As Integer
        Dim sferst As Integer


        Dim ct As Integer
        Dim ctt As Integer
        Dim x As Integer

        Dim unumber As Integer
        Dim cunit As Integer
        Dim csf As Integer
        Dim sfnumber As Integer
        Dim cplace As Integer

        Dim audi As Boolean
        Dim ua As Integer

        Dim ctr As Integer
        Dim csftodelete As SimpleList
        ct = game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).UnitCounter
        While ct >= 0
            unumber = game.Data.MapObj(game.EditObj.EventMap).HexObj(ix, iy).UnitList(ct)
            csftodelete = New SimpleList
            For ctt = game.Data.UnitObj(unumber).SFCount To 0 Step -1
                sfnumber = game.Data.UnitObj(unumber).SFList(ctt)
                ctr += 1
                cunit = game.Data.SFObj(sfnumber).Type
                csf = game.Data.SFObj(sfnumber).People
                sfxp = game.Data.SFObj(sfnumber).Xp
                sfrdn = game.Data.SFObj(sfnumber).Rdn
                sfap = game.Data.SFObj(sfnumber).Ap
                sfmor = game.Data.SFObj(sfnumber).Mor
                sferst = game.Data.SFObj(sfnumber).CurrentEntrench
                If csf = people Or people = -1 Then
                    game.Data.SFObj(sfnumber).DefMod = tmod
                End If
            Next
            ct -= 1
        End While
    End Sub
    ''' <summary>
    ''' Sets OffMod to tmod across the whole event map. A subformation is changed when the unit's
    ''' Regime equals regnr, its People equals pplnr and its type's UnitGroup equals sftypegroup,
    ''' each filter being -1 for any. Units are found through each hex's unit list, so only units
    ''' standing on a hex change.
    ''' </summary>
    Sub ExecOffensiveModByRegime(ByVal regnr As Integer, ByVal pplnr As Integer, ByVal sftypegroup As Integer, ByVal tmod As Integer, ByVal datastring As String)
        Dim sfxp As Integer
        Dim sfrdn As Integer
        Dim sfap As Integer
        Dim sfmor As Integer
        Dim sferst As Integer


        Dim ct As Integer
        Dim ctt As Integer
        Dim x As Integer

        Dim unumber As Integer
        Dim cunit As Integer
        Dim csf As Integer
        Dim sfnumber As Integer
        Dim cplace As Integer

        Dim audi As Boolean
        Dim ua As Integer
        Dim ctr As Integer
        Dim csftodelete As SimpleList
        ' MapWidth and MapHeight serve as inclusive upper indices.
        For x = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For ctt = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                ct = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, ctt).UnitCounter
                While ct >= 0
                    unumber = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, ctt).UnitList(ct)
                    csftodelete = New SimpleList
                    ' The regime test is per unit, so all subformations of a non-matching unit are
                    ' skipped.
                    If game.Data.UnitObj(unumber).Regime = regnr Or regnr = -1 Then
                        For cplace = game.Data.UnitObj(unumber).SFCount To 0 Step -1
                            sfnumber = game.Data.UnitObj(unumber).SFList(cplace)
                            ctr += 1
                            cunit = game.Data.SFObj(sfnumber).Type
                            csf = game.Data.SFObj(sfnumber).People
                            sfxp = game.Data.SFObj(sfnumber).Xp
                            sfrdn = game.Data.SFObj(sfnumber).Rdn
                            sfap = game.Data.SFObj(sfnumber).Ap
                            sfmor = game.Data.SFObj(sfnumber).Mor
                            sferst = game.Data.SFObj(sfnumber).CurrentEntrench
                            If csf = pplnr Or pplnr = -1 Then


                                If game.Data.SFTypeObj(cunit).UnitGroup = sftypegroup Or sftypegroup = -1 Then
                                    game.Data.SFObj(sfnumber).OffMod = tmod
                                End If
                            End If
                        Next
                    End If

                    ct -= 1
                End While
            Next
        Next
    End Sub
    ''' <summary>
    ''' Sets DefMod across the whole event map with the same regime, people and UnitGroup filters
    ''' that ExecOffensiveModByRegime uses for OffMod. It reaches only units standing on a hex.
    ''' </summary>
    Sub ExecDefensiveModByRegime(ByVal regnr As Integer, ByVal pplnr As Integer, ByVal sftypegroup As Integer, ByVal tmod As Integer, ByVal datastring As String)
        Dim sfxp As Integer
        Dim sfrdn As Integer
        Dim sfap As Integer
        Dim sfmor As Integer
        Dim sferst As Integer


        Dim ct As Integer
        Dim ctt As Integer
        Dim x As Integer

        Dim unumber As Integer
        Dim cunit As Integer
        Dim csf As Integer
        Dim sfnumber As Integer
        Dim cplace As Integer

        Dim audi As Boolean
        Dim ua As Integer
        Dim ctr As Integer
        Dim csftodelete As SimpleList
        For x = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For ctt = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                ct = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, ctt).UnitCounter
                While ct >= 0
                    unumber = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, ctt).UnitList(ct)
                    csftodelete = New SimpleList
                    ' A regnr of -1 lets units of every regime through to the subformation
                    ' filters.
                    If game.Data.UnitObj(unumber).Regime = regnr Or regnr = -1 Then
                        For cplace = game.Data.UnitObj(unumber).SFCount To 0 Step -1
                            sfnumber = game.Data.UnitObj(unumber).SFList(cplace)
                            ctr += 1
                            cunit = game.Data.SFObj(sfnumber).Type
                            csf = game.Data.SFObj(sfnumber).People
                            sfxp = game.Data.SFObj(sfnumber).Xp
                            sfrdn = game.Data.SFObj(sfnumber).Rdn
                            sfap = game.Data.SFObj(sfnumber).Ap
                            sfmor = game.Data.SFObj(sfnumber).Mor
                            sferst = game.Data.SFObj(sfnumber).CurrentEntrench
                            If csf = pplnr Or pplnr = -1 Then

                                If game.Data.SFTypeObj(cunit).UnitGroup = sftypegroup Or sftypegroup = -1 Then
                                    game.Data.SFObj(sfnumber).DefMod = tmod
                                End If
                            End If
                        Next
                    End If

                    ct -= 1
                End While
            Next
        Next
    End Sub
End Class
