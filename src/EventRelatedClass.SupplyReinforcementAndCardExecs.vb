' Event actions that change supply, reinforcements, action cards, readiness, morale, rule
' variables and nested event calls, all by working directly on the shared game.Data and
' game.EditObj state. Every method takes up to four values plus a datastring. The supply and
' reinforcement methods share one pattern: MakeMovePrediction2 fills game.EditObj.TempValue with a
' cost per hex from the target hex, reachable HQs (cost below 9999) go into a SimpleList, the list
' is sorted, and each chosen HQ is climbed up its HQ links before receiving anything. The three
' methods that run another event save TempVar and related state, call DoCheckSpecificEvent, then
' write the saved values back. Several loss methods report how many units they affected through
' TempVar(999).
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Gives pts supply either to a supply-source location on the hex (when RuleVar(471) is set and
    ''' Product is 6 or higher) or, otherwise, to the top HQs of the hex owner's reachable armies,
    ''' split by each army's share of total power points. overrule, when positive, picks the
    ''' receiving regime instead of the hex owner.
    ''' </summary>
    Sub ExecGiveSupply(ByVal x As Integer, ByVal y As Integer, ByVal pts As Integer, ByVal overrule As Integer, ByVal datastring As String)
        Dim fromx As Integer
        Dim fromy As Integer
        Dim [variant] As Integer
        Dim u2 As Integer
        Dim skipall As Boolean
        Dim u As Integer
        Dim temp As SimpleList
        Dim newweight As Integer
        Dim lowestval As Integer
        Dim d As Integer
        Dim a As Integer
        Dim canreinforce As Boolean
        Dim x2 As Integer


        Dim weight As Integer
        Dim c As Integer
        Dim dummy As SimpleList
        Dim ArmyChainPts As Integer

        Dim tempa As Integer
        Dim tempb As Integer
        Dim tempc As Integer
        Dim tempd As Integer
        Dim tempe As Integer
        Dim tempf As Integer
        Dim tempg As Integer
        Dim temph As Integer


        Dim sourcer As Integer
        Dim z As Integer

        Dim ally_a As Integer
        Dim ally_b As Integer

        Dim ally_c As Integer
        Dim ally_d As Integer


        Dim t As Integer

        Dim ally_e As Integer


        Dim ally_f As Integer


        Dim ally_g As Integer

        Dim ally_h As Integer

        Dim ally_i As Integer



        temp = New SimpleList

        ' A unit whose HQ is itself, or whose HQ link IsUnitInHQChain flags against the unit, has
        ' its HQ set to -1. The upward climb further down has no step limit, so a unit pointing at
        ' itself would loop forever whenever its hex cost is within RuleVar(51).
        For tempa = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(tempa).HQ = tempa Then
                game.Data.UnitObj(tempa).HQ = -1
            Else
                If game.Data.UnitObj(tempa).HQ > -1 Then
                    If game.HandyFunctionsObj.IsUnitInHQChain(game.Data.UnitObj(tempa).HQ, tempa) = True Then
                        game.Data.UnitObj(tempa).HQ = -1
                    End If
                End If
            End If
        Next
        ' overrule is one-based, so overrule 3 selects regime 2, while 0 keeps the hex owner. A
        ' result of -1 means no receiving regime, and nothing happens.
        z = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime
        If overrule > 0 Then z = overrule - 1
        If z = -1 Then
            Exit Sub
        End If
        ' Supply-source mode. It looks up and edits hex (x, y) on map 0 rather than on
        ' game.EditObj.EventMap, and it puts the whole amount into the location instead of giving
        ' it to units.
        If game.Data.RuleVar(471) > 0 And game.Data.Product >= 6 Then

            sourcer = -1
            ' Location2 of -1 means the hex has no secondary location. The new one is taken to be
            ' the last index, LocCounter, right after AddLoc2, and is given the location type in
            ' RuleVar(471).
            If game.Data.MapObj(0).HexObj(x, y).Location2 = -1 Then
                'Add a new supply source at this hex if none exists yet
                game.Data.AddLoc2(x, y, 0)
                sourcer = game.Data.LocCounter
                game.Data.MapObj(0).HexObj(x, y).Location2 = sourcer
                game.Data.LocObj(sourcer).Type = game.Data.RuleVar(471)
                game.Data.LocObj(sourcer).Name = "Supply Source"
            Else
                sourcer = game.Data.MapObj(0).HexObj(x, y).Location2
                ' A secondary location whose type is not a supply source is removed and replaced,
                ' so the hex ends up with exactly one supply-source location that receives the
                ' points.
                If game.Data.LocTypeObj(game.Data.LocObj(sourcer).Type).isSupplySource = False Then
                    'Location at hex is something else : remove this and create a new source
                    game.Data.RemoveLoc(sourcer)
                    game.Data.AddLoc2(x, y, 0)
                    sourcer = game.Data.LocCounter
                    game.Data.MapObj(0).HexObj(x, y).Location2 = sourcer
                    game.Data.LocObj(sourcer).Type = game.Data.RuleVar(471)
                    game.Data.LocObj(sourcer).Name = "Supply Source"
                End If
            End If

            If sourcer > -1 Then
                ' Both the stock (supply) and the amount received this turn (supplyIn) go up by
                ' the same pts.
                game.Data.LocObj(sourcer).supply += pts
                game.Data.LocObj(sourcer).supplyIn += pts


                ' Statistics logging, which needs both RuleVar(957) (the string list ID) and
                ' RuleVar(499). Columns 0 to 3 form the key (row label, turn, source text, round)
                ' and column 4 holds a running total. The total is read, has pts added, and is
                ' written back: once for the global row and once for a per-hex row such as "Supply
                ' source 12,7 : Supply".
                If game.Data.RuleVar(957) > 0 And game.Data.RuleVar(499) > 0 Then
                    'Log global amount
                    tempg = game.HandyFunctionsObj.GetStringListByID(game.Data.RuleVar(957))
                    tempb = Val(game.Data.StringListObj(tempg).GetData4(0, "All supply source : Supply", 1, game.Data.Turn.ToString, 2, "Received from off-map", 3, game.Data.Round.ToString, 4))
                    tempb += pts
                    game.Data.StringListObj(tempg).SetData4(0, "All supply source : Supply", 1, game.Data.Turn.ToString, 2, "Received from off-map", 3, game.Data.Round.ToString, 4, tempb)

                    'Log hex
                    tempb = Val(game.Data.StringListObj(tempg).GetData4(0, "Supply source " & game.Data.LocObj(sourcer).X.ToString & "," & game.Data.LocObj(sourcer).Y.ToString & " : Supply", 1, game.Data.Turn.ToString, 2, "Received from off-map", 3, game.Data.Round.ToString, 4))
                    tempb += pts
                    game.Data.StringListObj(tempg).SetData4(0, "Supply source " & game.Data.LocObj(sourcer).X.ToString & "," & game.Data.LocObj(sourcer).Y.ToString & " : Supply", 1, game.Data.Turn.ToString, 2, "Received from off-map", 3, game.Data.Round.ToString, 4, tempb)


                End If
            End If

            ' In supply-source mode no HQ receives anything directly.
            Exit Sub

        End If

        'Give pts to all area HQ
        game.HandyFunctionsObj.MakeMovePrediction2(z, game.Data.RuleVar(99), 99, game.Data.RuleVar(3), x, y, game.EditObj.EventMap, True, True, True, True, , , , , , , , , , , , , , , , , , 9999)
        ' Collects reachable HQs that are on the map, are not predefined (PreDef = -1), and belong
        ' to z or to a regime whose UberRegime is z. When RuleVar(887) is 1 or more, only HQs
        ' without a parent HQ qualify. The hex cost is stored as the list weight.
        For tempa = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(tempa).X > -1 And game.Data.UnitObj(tempa).PreDef = -1 And game.Data.UnitObj(tempa).Regime > -1 Then
                If (game.Data.UnitObj(tempa).Regime = z Or game.Data.RegimeObj(game.Data.UnitObj(tempa).Regime).UberRegime = z) And game.Data.UnitObj(tempa).IsHQ = True Then
                    tempf = 0
                    If game.Data.RuleVar(887) < 1 Then
                        tempf = 1
                    Else
                        If game.Data.UnitObj(tempa).HQ = -1 Then tempf = 1
                    End If

                    If tempf = 1 Then
                        If game.EditObj.TempValue(game.Data.UnitObj(tempa).Map).Value(game.Data.UnitObj(tempa).X, game.Data.UnitObj(tempa).Y) < 9999 Then
                            temp.Add(tempa, game.EditObj.TempValue(game.Data.UnitObj(tempa).Map).Value(game.Data.UnitObj(tempa).X, game.Data.UnitObj(tempa).Y))
                        End If
                    End If

                End If
            End If
        Next

        ' Fallback for when no candidate was found, for example when RuleVar(887) excluded every
        ' HQ that has a parent. Every reachable HQ of z or its sub-regimes is accepted.
        If temp.Counter = -1 Then
            For tempa = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(tempa).X > -1 And game.Data.UnitObj(tempa).PreDef = -1 And game.Data.UnitObj(tempa).Regime > -1 Then
                    If (game.Data.UnitObj(tempa).Regime = z Or game.Data.RegimeObj(game.Data.UnitObj(tempa).Regime).UberRegime = z) And game.Data.UnitObj(tempa).IsHQ = True Then
                        tempf = 1
                        If tempf = 1 Then
                            If game.EditObj.TempValue(game.Data.UnitObj(tempa).Map).Value(game.Data.UnitObj(tempa).X, game.Data.UnitObj(tempa).Y) < 9999 Then
                                temp.Add(tempa, game.EditObj.TempValue(game.Data.UnitObj(tempa).Map).Value(game.Data.UnitObj(tempa).X, game.Data.UnitObj(tempa).Y))
                            End If
                        End If

                    End If
                End If
            Next
        End If


        ' Running total of power points over all distinct army chains. It is the divisor for each
        ' chain's share.
        ArmyChainPts = 0


        ' dummy maps each top HQ reached by the climb to that chain's power points, holding one
        ' entry per distinct top HQ.
        dummy = New SimpleList


        If temp.Counter > -1 Then
            temp.Sort()
            For tempe = 0 To temp.Counter
                tempa = temp.Id(tempe)


                'Get highest ally
                tempc = 1
                ' Climbs from the candidate to its parent, then to that parent's parent, for as
                ' long as the parent is on the map and its hex cost is at most RuleVar(51). The
                ' climb ends at the highest HQ within that range, which can be the candidate
                ' itself.
                Do Until tempc = 0
                    tempc = 0
                    If game.Data.UnitObj(tempa).HQ > -1 Then
                        tempb = game.Data.UnitObj(tempa).HQ
                        If game.Data.UnitObj(tempb).X > -1 Then
                            If game.EditObj.TempValue(game.Data.UnitObj(tempb).Map).Value(game.Data.UnitObj(tempb).X, game.Data.UnitObj(tempb).Y) <= game.Data.RuleVar(51) Then
                                tempa = tempb
                                tempc = 1
                            End If
                        End If
                    End If
                Loop


                ' Chain power is the top HQ's own absolute power points plus those of every unit
                ' that IsUnitInHQChain places under it.
                tempd = 0
                For tempc = 0 To game.Data.UnitCounter
                    If game.HandyFunctionsObj.IsUnitInHQChain(tempc, tempa) Or tempa = tempc Then
                        tempd += game.HandyFunctionsObj.GetPowerPtsAbsolute(tempc, False, True)
                    End If
                Next

                ' Several candidates can climb to the same top HQ, and that chain is counted only
                ' once. For example, if two corps HQs both reach one army HQ, that army appears
                ' once in dummy and adds its power to ArmyChainPts once.
                If dummy.FindNr(tempa) = -1 Then
                    ArmyChainPts += tempd
                    dummy.Add(tempa, tempd)
                End If
            Next


            'Get weight

            If dummy.Counter > -1 Then
                dummy.Sort()


                For t = 0 To dummy.Counter
                    tempa = dummy.Id(t)
                    If ArmyChainPts > 0 Then
                        ' Each chain gets pts times its share of the total, converted to Integer.
                        ' With pts 100 and chains of 300 and 100 points, the shares are 75 and 25.
                        ' With pts 10 and three equal chains, each gets 3, so the sum can fall
                        ' short of pts. When the total power is 0, every chain gets the full pts.
                        tempc = pts * (dummy.Weight(t) / ArmyChainPts)
                    Else
                        tempc = pts
                    End If

                    ' Supply and SupplyIn are both raised on the top HQ only. Subordinate units
                    ' are not credited here.
                    game.Data.UnitObj(tempa).Supply += tempc
                    game.Data.UnitObj(tempa).SupplyIn += tempc

                Next
            End If
        End If

    End Sub

    ''' <summary>
    ''' Writes newval into RuleVar(rulevar). When dec is positive, the stored value is then
    ''' rewritten as itself divided by 100, so an event can pass 150 to mean 150/100.
    ''' </summary>
    Sub ExecSetRulevar(ByVal rulevar As Integer, ByVal newval As Integer, ByVal dec As Integer, ByVal val4 As Integer, ByVal datastring As String)


        Dim tempb As Integer
        Dim tempc As Integer


        Dim s As Integer

        Dim tempd As Integer


        If rulevar = 603 Then
            newval = newval
        End If
        game.Data.RuleVar(rulevar) = newval
        If dec > 0 Then
            game.Data.RuleVar(rulevar) = game.Data.RuleVar(rulevar) / 100
        End If
    End Sub

    ''' <summary>
    ''' Sets the people of the primary location on the event-map hex. A hex without a location
    ''' (Location = -1) is left unchanged.
    ''' </summary>
    Sub ExecChangePeople(ByVal x As Integer, ByVal y As Integer, ByVal pplnr As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim locnr As Integer
        locnr = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Location
        If locnr > -1 Then
            game.Data.LocObj(locnr).People = pplnr
        End If

        Dim tempa As Integer

        Dim tempb As Integer

        Dim tempc As Integer

    End Sub


    ''' <summary>
    ''' Copies the subformations of a registry unit, found by its PreDef number, into the top
    ''' reachable HQ of the hex owner, with each quantity multiplied by multiplier. Only one HQ
    ''' receives the whole reinforcement.
    ''' </summary>
    Sub ExecGiveReinforcements(ByVal x As Integer, ByVal y As Integer, ByVal predefnr As Integer, ByVal multiplier As Integer, ByVal datastring As String)

        Dim fromx As Integer
        Dim fromy As Integer
        Dim [variant] As Integer
        Dim u As Integer
        Dim u2 As Integer
        Dim skipall As Boolean
        Dim temp As SimpleList
        Dim newweight As Integer
        Dim lowestval As Integer
        Dim maxpts As Integer
        Dim d As Integer
        Dim u3 As Integer
        Dim canreinforce As Boolean
        Dim sfregistry1 As Integer
        Dim id1 As Integer
        Dim a As Integer
        Dim weight As Integer
        Dim c As Integer
        Dim sourceu As Integer

        Dim tempa As Integer
        Dim tempb As Integer

        Dim tempc As Integer

        Dim tempd As Integer

        Dim tempe As Integer

        Dim tempf As Integer
        Dim tempg As Integer
        Dim temph As Integer
        Dim tempi As Integer

        temp = New SimpleList

        ' Caps the power points per subformation type written to the log. With PowerPts 5 and
        ' multiplier 3, the log records 15 normally but 3 when Product is 6.
        maxpts = 999
        If game.Data.Product = 6 Then
            'S6
            maxpts = 1
        End If

        sfregistry1 = -1
        ' The registry is the first unit, by index, whose PreDef equals predefnr. If no unit
        ' matches, nothing is given.
        For id1 = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(id1).PreDef = predefnr Then
                sfregistry1 = id1
                Exit For
            End If
        Next
        If sfregistry1 = -1 Then
            'No registry defined
            Exit Sub
        End If

        ' A multiplier of 0 or below is treated as 1.
        If multiplier < 1 Then
            multiplier = 1
        End If

        If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime = -1 Then
            'No regime : no reinforcements
            Exit Sub
        End If

        ' Uses a different set of flags from the supply prediction. The HQ filter below also needs
        ' an exact regime match, so HQs of sub-regimes are not candidates here.
        game.HandyFunctionsObj.MakeMovePrediction2(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime, game.Data.RuleVar(99), 99, game.Data.RuleVar(3), x, y, game.EditObj.EventMap, False, True, False, False, True, True, True, , , , , , , , , , , , , , , 9999)
        For tempa = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(tempa).X > -1 Then


                If game.Data.UnitObj(tempa).Regime = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime Then
                    If game.Data.UnitObj(tempa).IsHQ = True Then
                        If game.EditObj.TempValue(game.Data.UnitObj(tempa).Map).Value(game.Data.UnitObj(tempa).X, game.Data.UnitObj(tempa).Y) < 9999 Then
                            tempg = 1

                            If tempg = 1 Then
                                temp.Add(tempa, game.EditObj.TempValue(game.Data.UnitObj(tempa).Map).Value(game.Data.UnitObj(tempa).X, game.Data.UnitObj(tempa).Y))
                            End If
                        End If
                    End If
                End If
            End If
        Next


        'Get highest ally
        If temp.Counter > -1 Then
            ' After sorting by the stored hex cost, the entry at index 0 is the only starting HQ
            ' that is used.
            temp.Sort()
            tempa = temp.Id(0)
            tempc = 1
            ' This climb does not clear self-referencing HQ links first; it stops after 100 steps
            ' so a loop in the HQ links cannot hang it.
            tempd = 0
            Do Until tempc = 0
                tempc = 0
                tempd += 1
                If game.Data.UnitObj(tempa).HQ > -1 Then
                    tempb = game.Data.UnitObj(tempa).HQ
                    If game.Data.UnitObj(tempb).X > -1 Then
                        ' Unlike the supply climb, any reachable parent qualifies here. There is
                        ' no RuleVar(51) range check.
                        If game.EditObj.TempValue(game.Data.UnitObj(tempb).Map).Value(game.Data.UnitObj(tempb).X, game.Data.UnitObj(tempb).Y) < 9999 Then
                            tempa = tempb
                            tempc = 1
                        End If
                    End If
                End If
                If tempd > 99 Then Exit Do
            Loop

            'Add reinforcement

            If sfregistry1 > -1 Then
                ' SFCount is an inclusive upper index. Each registry subformation adds Qty ×
                ' multiplier troops of its type, people, experience, readiness, morale and move
                ' type to the receiving HQ.
                For tempe = 0 To game.Data.UnitObj(sfregistry1).SFCount
                    tempi = game.Data.UnitObj(sfregistry1).SFList(tempe)
                    tempg = game.Data.SFObj(tempi).Type
                    tempf = game.Data.SFObj(tempi).People

                    game.HandyFunctionsObj.AddTroops3(tempa, game.Data.SFObj(tempi).Type, game.Data.SFObj(tempi).People, game.Data.SFObj(tempi).Qty * multiplier, game.Data.SFObj(tempi).Xp, game.Data.SFObj(tempi).Rdn, 0, game.Data.SFObj(tempi).Mor, -1, 0, 0, 0, game.Data.SFObj(tempi).MoveType, 0, 100)
                    ' When RuleVar(337) is 1, a reinforcement entry is logged on the receiving HQ,
                    ' with the power points per type capped by maxpts.
                    If game.Data.RuleVar(337) = 1 Then
                        game.Data.UnitObj(tempa).AddLog(2, game.Data.SFTypeObj(tempg).ReinforcementType, tempf, multiplier * Math.Min(maxpts, game.Data.SFTypeObj(tempg).PowerPts))
                    End If

                Next
            End If
        End If
    End Sub
    ''' <summary>
    ''' Gives multiplier troops of a single subformation type sftyp and people ppl. The hex comes
    ''' from game.EditObj.AreaX and AreaY instead of parameters. The HQ is chosen exactly as in
    ''' ExecGiveReinforcements.
    ''' </summary>
    Sub ExecGiveReinforcements2(ByVal sftyp As Integer, ByVal ppl As Integer, ByVal xp As Integer, ByVal multiplier As Integer, ByVal datastring As String)
        Dim fromx As Integer
        Dim fromy As Integer
        Dim [variant] As Integer
        Dim u As Integer
        Dim u2 As Integer
        Dim skipall As Boolean
        Dim temp As SimpleList
        Dim newweight As Integer
        Dim lowestval As Integer
        Dim maxpts As Integer
        Dim d As Integer
        Dim u3 As Integer
        Dim canreinforce As Boolean
        Dim sfregistry1 As Integer
        Dim id1 As Integer
        Dim x As Integer
        Dim y As Integer
        Dim c As Integer
        Dim weight As Integer
        Dim z As Integer
        Dim sourceu As Integer


        Dim tempa As Integer
        Dim tempb As Integer

        Dim tempc As Integer

        Dim tempd As Integer

        Dim tempe As Integer

        Dim tempf As Integer
        Dim tempg As Integer
        Dim temph As Integer
        Dim tempi As Integer
        Dim tempj As Integer
        Dim tempk As Integer
        Dim templ As Integer
        Dim tempm As Integer
        Dim tempn As Integer
        temp = New SimpleList

        maxpts = 999
        If game.Data.Product = 6 Then
            'S6
            maxpts = 1
        End If


        ' Both area coordinates must be set, because either one at -1 ends the call with no
        ' effect.
        If game.EditObj.AreaX > -1 And game.EditObj.AreaY > -1 Then
            x = game.EditObj.AreaX
            y = game.EditObj.AreaY
        Else
            Exit Sub
        End If

        If multiplier < 1 Then
            multiplier = 1
        End If

        If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime = -1 Then
            'No regime : no reinforcements
            Exit Sub
        End If

        game.HandyFunctionsObj.MakeMovePrediction2(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime, game.Data.RuleVar(99), 99, game.Data.RuleVar(3), x, y, game.EditObj.EventMap, False, True, False, False, True, True, True, , , , , , , , , , , , , , , 9999)
        For tempa = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(tempa).X > -1 Then


                If game.Data.UnitObj(tempa).Regime = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime Then
                    If game.Data.UnitObj(tempa).IsHQ = True Then
                        If game.EditObj.TempValue(game.Data.UnitObj(tempa).Map).Value(game.Data.UnitObj(tempa).X, game.Data.UnitObj(tempa).Y) < 9999 Then
                            tempg = 1

                            If tempg = 1 Then
                                temp.Add(tempa, game.EditObj.TempValue(game.Data.UnitObj(tempa).Map).Value(game.Data.UnitObj(tempa).X, game.Data.UnitObj(tempa).Y))
                            End If
                        End If
                    End If
                End If
            End If
        Next

        tempf = 0

        'Get highest ally
        If temp.Counter > -1 Then
            temp.Sort()
            tempa = temp.Id(0)
            tempc = 1
            tempf = 0
            Do Until tempc = 0
                tempc = 0
                tempf += 1
                If game.Data.UnitObj(tempa).HQ > -1 Then
                    tempb = game.Data.UnitObj(tempa).HQ
                    If game.Data.UnitObj(tempb).X > -1 Then
                        If game.EditObj.TempValue(game.Data.UnitObj(tempb).Map).Value(game.Data.UnitObj(tempb).X, game.Data.UnitObj(tempb).Y) < 9999 Then
                            tempa = tempb
                            tempc = 1
                        End If
                    End If
                End If
                ' Stops the climb after 100 steps, so a cycle in the HQ links cannot hang it.
                If tempf > 99 Then Exit Do
            Loop

            'Add reinforcement
            game.HandyFunctionsObj.AddTroops3(tempa, sftyp, ppl, multiplier, xp, 100, 0, game.Data.PeopleObj(ppl).BaseMorale(game.Data.RegimeObj(game.Data.UnitObj(tempa).Regime).People), -1, 0, 0, 0, -1, 0, 100)
            If game.Data.RuleVar(337) = 1 Then
                game.Data.UnitObj(tempa).AddLog(2, game.Data.SFTypeObj(sftyp).ReinforcementType, ppl, multiplier * Math.Min(maxpts, game.Data.SFTypeObj(sftyp).PowerPts))
            End If
        End If
    End Sub



    ''' <summary>
    ''' Adds card cardnr to the hand of regime regimenr.
    ''' </summary>
    Sub ExecGiveActionCard(ByVal cardnr As Integer, ByVal regimenr As Integer, ByVal val3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        game.Data.RegimeObj(regimenr).AddActionCard(cardnr)

        Dim tempa As Integer

        Dim tempb As Integer

        Dim tempc As Integer
    End Sub

    ''' <summary>
    ''' Each non-predefined unit of regnr (-1 means every regime, including off-map units) gets one
    ''' chance roll. On success, every subformation of people pplnr (-1 means all) loses rdnloss
    ''' percent of its current readiness. TempVar(999) is set to the number of units that had at
    ''' least one matching subformation.
    ''' </summary>
    Sub ExecReadinessLoss(ByVal regnr As Integer, ByVal pplnr As Integer, ByVal rdnloss As Integer, ByVal chance As Integer, ByVal datastring As String)
        Dim u As Integer
        Dim u2 As Integer
        Dim tempa As Integer
        Dim found As Boolean
        Dim tempb As Integer
        Dim units As Integer
        Dim tempc As Integer
        Dim tempd As Integer
        Dim tempe As Integer
        units = 0
        For u = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(u).PreDef = -1 And (game.Data.UnitObj(u).Regime = regnr Or regnr = -1) Then
                ' Rnd returns values from 0 up to but not including 1, so a chance of 100 always
                ' passes and a chance of 0 passes only when Rnd returns exactly 0.
                If Rnd() * 100 <= chance Then
                    found = False
                    For u2 = 0 To game.Data.UnitObj(u).SFCount
                        tempa = game.Data.UnitObj(u).SFList(u2)
                        If game.Data.SFObj(tempa).People = pplnr Or pplnr = -1 Then
                            ' The loss is proportional. Readiness 80 with rdnloss 25 loses
                            ' CInt(20) and becomes 60, so repeated calls approach 0 without going
                            ' below it.
                            game.Data.SFObj(tempa).Rdn -= CInt(game.Data.SFObj(tempa).Rdn * (rdnloss / 100))
                            found = True
                        End If
                    Next
                    If found = True Then
                        units += 1
                    End If
                End If
            End If
        Next
        game.Data.TempVar(999) = units
    End Sub
    ''' <summary>
    ''' Records card cardnr in a regime's card history with the current round. regimenr -1 records
    ''' it for every regime.
    ''' </summary>
    Sub ExecAddHisActionCard(ByVal cardnr As Integer, ByVal regimenr As Integer, ByVal val3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim u As Integer

        Dim tempa As Integer

        Dim tempb As Integer

        Dim tempc As Integer


        If regimenr = -1 Then
            For u = 0 To game.Data.RegimeCounter
                game.Data.RegimeObj(u).AddActionCardHistory(cardnr, game.Data.Round)

            Next
        Else
            game.Data.RegimeObj(regimenr).AddActionCardHistory(cardnr, game.Data.Round)
        End If
    End Sub
    ''' <summary>
    ''' Removes history entries for card cardnr, or for every card index when cardnr is -1, from one
    ''' regime or, when regimenr is -1, from all regimes. It calls RemoveHistoryActionCard once per
    ''' regime and card pair.
    ''' </summary>
    Sub ExecRemoveHisActionCard(ByVal cardnr As Integer, ByVal regimenr As Integer, ByVal val3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim u As Integer

        Dim tempa As Integer

        Dim tempb As Integer
        If regimenr = -1 Then
            For u = 0 To game.Data.RegimeCounter
                For tempa = 0 To game.Data.ActionCardCounter
                    If cardnr = -1 Or tempa = cardnr Then
                        game.HandyFunctionsObj.RemoveHistoryActionCard(u, tempa)
                    End If
                Next
            Next
        Else
            For tempa = 0 To game.Data.ActionCardCounter
                If cardnr = -1 Or tempa = cardnr Then
                    game.HandyFunctionsObj.RemoveHistoryActionCard(regimenr, tempa)
                End If
            Next
        End If
    End Sub

    Sub ExecHQPeopleConflict(ByVal regnr As Integer, ByVal pplnr As Integer, ByVal morloss As Integer, ByVal chance As Integer, ByVal datastring As String)
        Dim tempa As Integer

        Dim tempb As Integer

        Dim tempc As Integer

        Dim tempd As Integer

        Dim tempe As Integer

        Dim tempf As Integer

        Dim tempg As Integer
        tempa = 0
    End Sub

    ''' <summary>
    ''' Same proportional readiness loss as ExecReadinessLoss, with two differences. There is no
    ''' chance roll, and only units on the map whose hex on game.EditObj.EventMap has landscape type
    ''' ltnr are affected. The count goes to TempVar(999).
    ''' </summary>
    Sub ExecLTReadinessLoss(ByVal regnr As Integer, ByVal pplnr As Integer, ByVal rdnloss As Integer, ByVal ltnr As Integer, ByVal datastring As String)
        Dim u As Integer
        Dim u2 As Integer
        Dim tempa As Integer
        Dim found As Boolean
        Dim tempb As Integer
        Dim units As Integer
        Dim tempc As Integer
        Dim tempd As Integer
        Dim tempe As Integer
        units = 0

        For u = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(u).PreDef = -1 And game.Data.UnitObj(u).X > -1 Then
                ' regnr -1 matches units of any regime. Otherwise the unit's regime must equal
                ' regnr.
                If (game.Data.UnitObj(u).PreDef = -1 And game.Data.UnitObj(u).Regime = regnr) Or regnr = -1 Then
                    If game.Data.MapObj(game.EditObj.EventMap).HexObj(game.Data.UnitObj(u).X, game.Data.UnitObj(u).Y).LandscapeType = ltnr Then
                        found = False
                        For u2 = 0 To game.Data.UnitObj(u).SFCount
                            tempa = game.Data.UnitObj(u).SFList(u2)
                            If game.Data.SFObj(tempa).People = pplnr Or pplnr = -1 Then
                                game.Data.SFObj(tempa).Rdn -= CInt(game.Data.SFObj(tempa).Rdn * (rdnloss / 100))
                                found = True
                            End If
                        Next
                        If found = True Then
                            units += 1
                        End If
                    End If
                End If
            End If
        Next
        game.Data.TempVar(999) = units
    End Sub
    ''' <summary>
    ''' Morale version of ExecLTReadinessLoss. Morale 50 with morloss 10 loses 5 and becomes 45, and
    ''' the count of affected units goes to TempVar(999).
    ''' </summary>
    Sub ExecLTMoraleLoss(ByVal regnr As Integer, ByVal pplnr As Integer, ByVal morloss As Integer, ByVal ltnr As Integer, ByVal datastring As String)
        Dim u As Integer
        Dim u2 As Integer
        Dim tempa As Integer
        Dim found As Boolean
        Dim tempb As Integer
        Dim units As Integer
        Dim tempc As Integer
        Dim tempd As Integer
        Dim tempe As Integer
        units = 0
        For u = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(u).PreDef = -1 And game.Data.UnitObj(u).X > -1 Then
                If (game.Data.UnitObj(u).PreDef = -1 And game.Data.UnitObj(u).Regime = regnr) Or regnr = -1 Then
                    If game.Data.MapObj(game.EditObj.EventMap).HexObj(game.Data.UnitObj(u).X, game.Data.UnitObj(u).Y).LandscapeType = ltnr Then
                        found = False
                        For u2 = 0 To game.Data.UnitObj(u).SFCount
                            tempa = game.Data.UnitObj(u).SFList(u2)
                            If game.Data.SFObj(tempa).People = pplnr Or pplnr = -1 Then
                                game.Data.SFObj(tempa).Mor -= CInt(game.Data.SFObj(tempa).Mor * (morloss / 100))
                                found = True
                            End If
                        Next
                        If found = True Then
                            units += 1
                        End If
                    End If
                End If
            End If
        Next

        game.Data.TempVar(999) = units
    End Sub
    ''' <summary>
    ''' Sets the production weight of item type itemnr to cost.
    ''' </summary>
    Sub ExecSetItemCost(ByVal itemnr As Integer, ByVal cost As Integer, ByVal val3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim tempa As Integer

        Dim tempb As Integer

        Dim tempc As Integer

        Dim tempd As Integer

        Dim tempe As Integer
        game.Data.ItemTypeObj(itemnr).ProdWeight = cost



    End Sub
    ''' <summary>
    ''' Changes the base morale of regnr and of every regime whose UberRegime is regnr. It then
    ''' scales the morale of every non-predefined subformation of those regimes by new base ÷ old
    ''' base of regnr.
    ''' </summary>
    Sub ExecSetBaseMorale(ByVal regnr As Integer, ByVal morale As Integer, ByVal val3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim r As Integer
        Dim u2 As Integer
        Dim tempa As Integer
        Dim tempb As Integer
        Dim mult As Single
        Dim tempc As Integer
        mult = morale / game.Data.RegimeObj(regnr).BaseMorale
        ' If the new base equals the current one, nothing changes, including sub-regimes whose own
        ' base may differ.
        If mult = 1 Then Exit Sub
        game.Data.RegimeObj(regnr).BaseMorale = morale
        For r = 0 To game.Data.RegimeCounter
            If game.Data.RegimeObj(r).UberRegime = regnr Then
                game.Data.RegimeObj(r).BaseMorale = morale
            End If
        Next

        For r = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(r).PreDef = -1 AndAlso (game.Data.UnitObj(r).Regime = regnr Or game.Data.RegimeObj(game.Data.UnitObj(r).Regime).UberRegime = regnr) Then
                For u2 = 0 To game.Data.UnitObj(r).SFCount
                    tempa = game.Data.UnitObj(r).SFList(u2)
                    ' Morale scales with the base. Going from base 50 to 60 gives mult 1.2, so
                    ' morale 40 becomes 48. Sub-regimes get the new absolute base, but their units
                    ' are scaled by the ratio taken from regnr's old base.
                    game.Data.SFObj(tempa).Mor = CInt(game.Data.SFObj(tempa).Mor * mult)
                Next
            End If
        Next
    End Sub
    ''' <summary>
    ''' Sets the victory points of hex (x, y) on the event map.
    ''' </summary>
    Sub ExecSetVP(ByVal x As Integer, ByVal y As Integer, ByVal vp As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim tempa As Integer

        Dim tempb As Integer

        Dim tempc As Integer

        Dim tempd As Integer

        Dim tempe As Integer
        game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).VP = vp
    End Sub
    ''' <summary>
    ''' Removes every copy of card cardnr, or of every card when cardnr is -1, from one regime's
    ''' hand or, when regimenr is -1, from every regime's hand.
    ''' </summary>
    Sub ExecRemoveActionCard(ByVal cardnr As Integer, ByVal regimenr As Integer, ByVal val3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim u As Integer

        Dim tempa As Integer

        Dim tempb As Integer
        If regimenr = -1 Then
            For u = 0 To game.Data.RegimeCounter
                For tempa = 0 To game.Data.ActionCardCounter
                    If tempa = cardnr Or cardnr = -1 Then
                        game.HandyFunctionsObj.RemoveAllActionCardofType(u, tempa)
                    End If
                Next
            Next
        Else
            For tempa = 0 To game.Data.ActionCardCounter
                If tempa = cardnr Or cardnr = -1 Then
                    game.HandyFunctionsObj.RemoveAllActionCardofType(regimenr, tempa)
                End If
            Next
        End If
    End Sub


    ''' <summary>
    ''' Stores percent divided by 100 as the regime's AI conservative value.
    ''' </summary>
    Sub ExecAIConservative(ByVal regnr As Integer, ByVal percent As Integer, ByVal val3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        game.Data.RegimeObj(regnr).AIConservative = percent / 100

        Dim tempa As Integer

        Dim tempb As Integer

        Dim tempc As Integer
    End Sub
    ''' <summary>
    ''' Plays card cardnr for regime regnr. If the card is in the regime's hand, its event runs with
    ''' the card's TempVar0 and TempVar1, the card's PPCost is charged, and that hand slot is
    ''' removed. If it is not in hand, the event still runs and is still charged for.
    ''' </summary>
    Sub ExecPlayActionCard(ByVal regnr As Integer, ByVal cardnr As Integer, ByVal val3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim c As Integer
        Dim g As Integer
        Dim e As EventRelatedClass
        e = New EventRelatedClass(game)
        ' Holds 1000 entries (indices 0 to 999), matching the TempVar range that is saved and
        ' restored.
        Dim temp(999) As Integer
        For c = 0 To game.Data.RegimeObj(regnr).ActionCardCounter
            If game.Data.RegimeObj(regnr).ActionCard(c) = cardnr Then
                If game.Data.ActionCardObj(cardnr).ExecuteEvent > -1 Then


                    'Deze code duplicaat in UnitProcClass (2) , EventRelatedClass en EventProcClass
                    For g = 0 To 999
                        ' TempVar is saved and then cleared, so the card event starts from zeros
                        ' apart from the two values passed in. It is restored afterwards, so
                        ' nothing the event writes to TempVar survives.
                        temp(g) = game.Data.TempVar(g)
                        game.Data.TempVar(g) = 0
                    Next
                    e.DoCheckSpecificEvent(game.Data.ActionCardObj(cardnr).ExecuteEvent, game.Data.ActionCardObj(cardnr).TempVar0, game.Data.ActionCardObj(cardnr).TempVar1, , , , , , , False)
                    game.Data.RegimeObj(regnr).ResPts -= game.Data.ActionCardObj(cardnr).PPCost
                    ' The cost is charged after the event runs, and resource points are clamped at
                    ' 0. With 30 points and a cost of 50, the regime is left with 0.
                    If 0 > game.Data.RegimeObj(regnr).ResPts Then game.Data.RegimeObj(regnr).ResPts = 0
                    For g = 0 To 999
                        game.Data.TempVar(g) = temp(g)
                    Next

                    ' Only the first matching slot c is removed, so duplicate copies of the card
                    ' stay in hand.
                    game.Data.RegimeObj(regnr).RemoveActionCard(c)
                    Exit Sub
                End If
            End If
        Next

        If game.Data.ActionCardObj(cardnr).ExecuteEvent > -1 Then

            'Deze code duplicaat in UnitProcClass (2) , EventRelatedClass en EventProcClass
            For g = 0 To 999
                ' On this path TempVar is saved but not cleared, so the event sees the caller's
                ' current values. No parameters are passed.
                temp(g) = game.Data.TempVar(g)
            Next
            e.DoCheckSpecificEvent(game.Data.ActionCardObj(cardnr).ExecuteEvent, , , , , , , , , False)
            game.Data.RegimeObj(regnr).ResPts -= game.Data.ActionCardObj(cardnr).PPCost
            If 0 > game.Data.RegimeObj(regnr).ResPts Then game.Data.RegimeObj(regnr).ResPts = 0
            For g = 0 To 999
                game.Data.TempVar(g) = temp(g)
            Next

        End If

        Dim tempa As Integer

        Dim tempb As Integer

        Dim tempc As Integer

        Dim tempd As Integer

    End Sub
    ''' <summary>
    ''' Runs event eventnr as a nested call, passing TempVar 0, 1, 4 and 5 as its four arguments.
    ''' Those values, the message settings, TempHisUnit, EventMap and all 1000 TempVar and
    ''' RealTempString slots are saved first and restored after, so the nested event leaves no trace
    ''' in that state.
    ''' </summary>
    Sub ExecExecuteEvent(ByVal eventnr As Integer, ByVal val2 As Integer, ByVal val3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim c As Integer
        Dim g As Integer
        Dim e As EventRelatedClass
        Dim temp(999) As Integer
        Dim tempstring(999) As String

        ' When Product is 7, a blocked event is skipped entirely.
        If game.Data.Product = 7 Then
            If game.Data.EventObj(eventnr).Blocked = True Then Exit Sub
        End If


        For c = 0 To 999
            temp(c) = game.Data.TempVar(c)
            tempstring(c) = game.Data.RealTempString(c)
        Next

        Dim ea2a As Integer = -1
        Dim eb2a As Integer = -1
        Dim ec2a As Integer = -1
        Dim ed2a As Integer = -1


        ' A negative TempVar is passed as -1 rather than as its own value.
        If game.Data.TempVar(0) > -1 Then ea2a = game.Data.TempVar(0)
        If game.Data.TempVar(1) > -1 Then eb2a = game.Data.TempVar(1)
        If game.Data.TempVar(4) > -1 Then ec2a = game.Data.TempVar(4)
        If game.Data.TempVar(5) > -1 Then ed2a = game.Data.TempVar(5)


        Dim style As Integer
        Dim hisunit As Integer
        Dim regime As Integer
        Dim hismap As Integer
        Dim mn As String
        Dim mn2 As String
        Dim mn3 As String
        Dim mg As Integer
        Dim mh As Boolean
        Dim ma As Boolean


        style = game.EditObj.MessageStyle
        hisunit = game.EditObj.TempHisUnit
        hismap = game.EditObj.EventMap
        mn = game.EditObj.MessageNote
        mn2 = game.EditObj.MessageNote2
        mn3 = game.EditObj.MessageName
        mg = game.EditObj.MessageGroup
        mh = game.EditObj.MessageHideFromStart
        ma = game.EditObj.MessageHideFromTab

        DoCheckSpecificEvent(eventnr, ea2a, eb2a, ec2a, ed2a, , , , , False)

        game.EditObj.MessageStyle = style
        game.EditObj.TempHisUnit = hisunit
        game.EditObj.EventMap = hismap
        game.EditObj.MessageNote = mn
        game.EditObj.MessageNote2 = mn2
        game.EditObj.MessageName = mn3
        game.EditObj.MessageGroup = mg
        game.EditObj.MessageHideFromStart = mh
        game.EditObj.MessageHideFromTab = ma

        For c = 0 To 999
            game.Data.TempVar(c) = temp(c)
            game.Data.RealTempString(c) = tempstring(c)
        Next

    End Sub
    ''' <summary>
    ''' Runs the event whose name matches eventname, ignoring case, as a function call. It saves
    ''' state like ExecExecuteEvent but restores only TempVar and RealTempString 0 to 899, so values
    ''' the function writes to slots 900 to 999 stay visible to the caller as return values.
    ''' </summary>
    Sub ExecCallFunction(ByVal eventname As String, ByVal val2 As Integer, ByVal val3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        Dim c As Integer
        Dim d As Integer



        Dim e As EventRelatedClass
        Dim temp(999) As Integer
        Dim tempstring(999) As String


        For d = 0 To 999
            temp(d) = game.Data.TempVar(d)
            tempstring(d) = game.Data.RealTempString(d)
            ' The caller's slots 900 to 999 are also copied into functiontemp and functiontemps
            ' before the call.
            If d >= 900 Then
                functiontemp(d) = temp(d)
                functiontemps(d) = tempstring(d)
            End If
        Next

        Dim ea2a As Integer = -1
        Dim eb2a As Integer = -1
        Dim ec2a As Integer = -1
        Dim ed2a As Integer = -1

        If game.Data.TempVar(0) > -1 Then ea2a = game.Data.TempVar(0)
        If game.Data.TempVar(1) > -1 Then eb2a = game.Data.TempVar(1)
        If game.Data.TempVar(4) > -1 Then ec2a = game.Data.TempVar(4)
        If game.Data.TempVar(5) > -1 Then ed2a = game.Data.TempVar(5)


        Dim style As Integer
        Dim hisunit As Integer
        Dim regime As Integer
        Dim hismap As Integer
        Dim mn As String
        Dim mn2 As String
        Dim mh As Boolean
        Dim ma As Boolean


        ' MessageName and MessageGroup are not saved here, unlike in ExecExecuteEvent, so changes
        ' the function makes to them remain after the call.
        style = game.EditObj.MessageStyle
        hisunit = game.EditObj.TempHisUnit
        hismap = game.EditObj.EventMap
        mn = game.EditObj.MessageNote
        mn2 = game.EditObj.MessageNote2
        mh = game.EditObj.MessageHideFromStart
        ma = game.EditObj.MessageHideFromTab

        c = -1
        ' The first event whose name matches wins. If none matches, a message box is shown and the
        ' call ends without touching any saved state.
        For d = 0 To game.Data.EventCounter
            If LCase(game.Data.EventObj(d).Name) = LCase(eventname) Then
                c = d
                Exit For
            End If
        Next

        If c = -1 Then
            MsgBox("Could not find function '" & eventname & "'")
            Exit Sub
        End If


        ' functioncall is raised around the call only when RuleVar(966) is positive, while
        ' profileFunctionCall is raised around every call.
        If game.Data.RuleVar(966) > 0 Then
            functioncall = True
        End If
        profileFunctionCall = True
        DoCheckSpecificEvent(c, ea2a, eb2a, ec2a, ed2a, , , , , False)
        profileFunctionCall = False
        If game.Data.RuleVar(966) > 0 Then
            functioncall = False
        End If

        game.EditObj.MessageStyle = style
        game.EditObj.TempHisUnit = hisunit
        game.EditObj.EventMap = hismap
        game.EditObj.MessageNote = mn
        game.EditObj.MessageNote2 = mn2
        game.EditObj.MessageHideFromStart = mh
        game.EditObj.MessageHideFromTab = ma

        For d = 0 To 899
            game.Data.TempVar(d) = temp(d)
            game.Data.RealTempString(d) = tempstring(d)

        Next
    End Sub
End Class
