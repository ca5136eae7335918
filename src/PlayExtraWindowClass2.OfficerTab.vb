' Draws the officer panel for the currently selected unit: staff ratios, the staff combat bonus
' with its breakdown tooltip, the officer portrait, biography and trait icons, and then the
' officer's action cards. Control passes through gates in order: the alternate layout, fog-of-war
' visibility, the officer being present, a commander sprite, and then card visibility. The card
' area reads the shared cardsel and cardhover fields. Those fields use the codes 5000+index for
' hand cards and 7000+index for deck cards, which are the same codes passed to AddMouse. A
' selected hand card adds a button whose id is kept in playcardid, fakeid or playcard2id for the
' click handling to read.
Partial Public Class PlayExtraWindowClass2
    Inherits WindowClass
    'suvar station2
    'card var

    Sub OfficerTab(ByVal g As Graphics)
        'player selects card
        'he chooses between play card and disply hand card
        'if play card, show large card + play cad button
        'if display hand card, display large card

        'display hand and deck cards
        'if chosen card is from hand, display option 1 and 2
        'display center card they select (1 or 2)
        'after they select card 1&2
        'large card shows up and button play card


        If game.Data.RuleVar(701) > 0 And game.EditObj.useLeftRightClickMode = True Then
            ' When RuleVar(701) is positive and left/right click mode is on, the whole tab is
            ' drawn by OfficerTab1280 instead, and none of the layout below runs.
            OfficerTab1280(g)
            Exit Sub
        End If

        ' The one-letter locals are reused for unrelated values: m and n start as staff needed and
        ' bar width, then become card x and y; o starts as officer staff size, then becomes the
        ' card slot counter; z is first the officer combat mod and later a card id.
        Dim pos As Integer
        Dim a As Integer
        Dim b As Integer
        Dim c As Integer
        Dim d As String
        Dim e As Integer
        Dim z As Integer
        Dim f As String
        Dim g2 As Integer
        Dim h As Single
        Dim i As SizeF
        Dim j As Integer
        Dim k As Integer
        Dim l As Integer
        Dim m As Integer
        Dim n As Integer
        Dim o As Integer
        Dim p As Coordinate
        Dim q As Integer
        Dim r As Integer
        Dim s As Integer
        Dim strSearch As String
        Dim t As Boolean
        Dim visp As Boolean
        Dim traitnr As Integer
        Dim OSIsDeck As Boolean
        Dim OSIsDeck2 As Boolean
        i = New SizeF
        'xcor plus details
        r = 440 + (w - 1024) / 2 ' 342 + 98 = 440

        'get unitid
        s = game.EditObj.UnitSelected
        'get attached officer
        If s > -1 Then a = game.Data.UnitObj(s).Historical Else a = -1
        'draw officer

        'check if under fow/see it
        'default set to be able to see officer details
        If s > -1 Then
            ' Details are visible without a recon check for the player's own unit, during round 0,
            ' or with fog of war off. Otherwise GetReconMinusHide decides, and anything shown
            ' below needs p.x above 1.
            If game.Data.UnitObj(s).Regime = game.Data.Turn Or (game.Data.Round = 0 Or game.Data.FOWOn = False) Then
                p.x = 3
            Else
                p = game.HandyFunctionsObj.GetReconMinusHide(s, game.Data.Turn)
            End If
        Else
            p.x = 3
        End If

        'make sure unit & officer present to show stuff

        If p.x > 1 Then
            ' Nothing is drawn unless the unit has an attached historical officer; a is -1 when no
            ' unit is selected.
            If a > -1 Then

                'check if commander present
                If game.Data.HistoricalUnitObj(a).CommanderSpriteID < 0 Then
                    'no commander

                    'get staff points under command
                    j = game.HandyFunctionsObj.GetStaffPoints(s)
                    ' m is forced to at least 1 so the j / m ratios below cannot divide by zero.
                    ' For example, j = 30 and m = 40 shows "S:T = 0.75".
                    m = game.HandyFunctionsObj.GetStaffNeeded(s)
                    ' Without a commander sprite, only the staff:troops box is drawn, at the same
                    ' spot the commander branch uses.
                    If m = 0 Then m = 1
                    DrawMod.DrawBlockGradient2(g, (r + 5), 190, 79, 20, game.BradatroCol1, game.BradatroCol2)
                    DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, (r + 5), 191, 80, 19)
                    ' Math.Round to two places followed by Str and Trim gives text such as "1.25"
                    ' with no leading space.
                    d = Trim(Str(Math.Round(j / m, 2)))
                    DrawMod.DrawTextColouredBradatro(g, "S:T = " + d, game.BradatroFont5, (r + 10), 195, Color.White)
                    AddMouse(New Rectangle(r + 10, 191, 80, 20), "STAFF : TROOPS RATIO", "If above 1 there is a full staff complement." + vbNewLine + "If below 1 there is not enough staff" + vbNewLine + "to command all troops. see details tab.")
                Else
                    'have commander
                    j = game.HandyFunctionsObj.GetStaffPoints(s)
                    m = game.HandyFunctionsObj.GetStaffNeeded(s)
                    If m = 0 Then m = 1

                    'calc staff bar
                    'staff bar size
                    n = 40 * (j / m)
                    If n > 80 Then n = 80
                    'how metre much staff you have befor maxing bar
                    o = game.Data.HistoricalUnitObj(a).StaffSize
                    'get x number for short card art
                    n = 40 * (o / m)
                    If n > 80 Then n = 80

                    'variables for calculations
                    Dim staffcost As Integer
                    Dim basecombatmod As Integer
                    Dim officerskillboostpercent As Integer
                    Dim officerskillboostcalc As Integer
                    Dim officerskillboost As Integer
                    Dim combatmodtotal As Integer
                    Dim staffcom As Integer
                    Dim staffperfect As Integer
                    Dim staffmax As Integer

                    'if officer present
                    If game.Data.UnitObj(s).Historical > -1 Then
                        'officer present
                        If game.Data.HistoricalUnitObj(a).StaffSize > 0 Then
                            'staff callable > 0
                            If game.Data.HistoricalUnitObj(a).Type < 6 Or game.Data.RuleVar(927) = 0 Then
                                'if officer is a na/ground/napald etc (officer)
                                If m > game.Data.HistoricalUnitObj(a).StaffSize Then
                                    'staff present < staff needed by officer
                                    z = game.Data.HistoricalUnitObj(a).CombatMod * Math.Min(1, game.Data.HistoricalUnitObj(a).StaffSize / m)
                                Else
                                    ' z is the officer CombatMod, scaled down when staff needed
                                    ' exceeds what the officer can handle. For example, CombatMod
                                    ' 20, StaffSize 30 and m 60 gives 20 * 0.5 = 10. Officers with
                                    ' Type 6 or higher get 0 unless RuleVar(927) is 0. z stays 0
                                    ' when StaffSize is 0.
                                    z = game.Data.HistoricalUnitObj(a).CombatMod
                                End If
                            Else
                                z = 0
                            End If
                        End If
                    End If

                    'calc staff experience
                    If game.Data.UnitObj(s).SFCount > -1 Then
                        ' Each staff formation adds StaffPts * Qty to staffmax. It adds the same
                        ' amount to staffcom, weighted by Xp/100, StaffCombatMod and the
                        ' staff:troops ratio capped at 1.
                        For c = 0 To game.Data.UnitObj(s).SFCount
                            staffmax += (game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(s).SFList(c)).Type).StaffPts * game.Data.SFObj(game.Data.UnitObj(s).SFList(c)).Qty)
                            staffcom += (game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(s).SFList(c)).Type).StaffPts * game.Data.SFObj(game.Data.UnitObj(s).SFList(c)).Qty * (game.Data.SFObj(game.Data.UnitObj(s).SFList(c)).Xp / 100) _
                            * game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(s).SFList(c)).Type).StaffCombatMod * Math.Min(1, j / m))
                        Next
                    End If

                    'staffperfect = 100% skill
                    'staffmax = max # of staff
                    If staffmax > 0 Then
                        ' This is the staff bonus as a percentage of the best possible. For
                        ' example, staffmax 20 and staffcom 10 gives 50. A unit with no staff
                        ' points gets 0, which avoids a divide by zero.
                        officerskillboost = 100 * (staffcom / staffmax)
                    Else
                        officerskillboost = 0
                    End If

                    'calc total staff bonus
                    officerskillboostcalc = officerskillboost * ((100 + z) / 100)

                    'add rule modifier
                    officerskillboost += CInt(100 * game.Data.RuleVar(140) * Math.Min(1, j / m))

                    ' Worked total: boost 50 and z 10 give 50 * 1.1 = 55. With RuleVar(140) = 0.2
                    ' and full staff (j >= m), the next line adds 20, so the panel shows "+75%".
                    q = game.HandyFunctionsObj.GetStaffCombatMod(s)

                    'add to  total
                    officerskillboostcalc += CInt(100 * game.Data.RuleVar(140) * Math.Min(1, j / m))

                    'draw % bar
                    If officerskillboostcalc > 0 Then
                        ' A "+" is prefixed only for positive totals, since Str already supplies
                        ' the minus sign for negative ones.
                        DrawMod.DrawTextColouredBradatro(g, "+" + Trim(Str(officerskillboostcalc)) + "%", game.BradatroFont12, r + 5, 103, Color.White)
                    Else
                        DrawMod.DrawTextColouredBradatro(g, Trim(Str(officerskillboostcalc)) + "%", game.BradatroFont12, r + 5, 103, Color.White)
                    End If

                    'set bar tips
                    basecombatmod = officerskillboost - CInt(100 * game.Data.RuleVar(140) * Math.Min(1, j / m))
                    officerskillboostpercent = (100 + z) / 100 * (officerskillboost - CInt(100 * game.Data.RuleVar(140) * Math.Min(1, j / m)))

                    ' The tooltip wording depends on RuleVar(976) and on the same officer Type /
                    ' RuleVar(927) test that produced z. The HQ text leaves out the officer-skill
                    ' line because z is 0 in that case.
                    If game.Data.RuleVar(976) < 1 Then
                        'use bonus
                        If game.Data.HistoricalUnitObj(game.Data.UnitObj(s).Historical).Type < 6 Or game.Data.RuleVar(927) = 0 Then
                            AddMouse(New Rectangle(r + 5, 103, 80, 30), "", "Total combat bonus for units" + vbNewLine + _
                           "under direct command of this officer." + vbNewLine + _
                           "Base bonus for full staff complement: " + Trim(Str(CInt(100 * game.Data.RuleVar(140) * Math.Min(1, j / m)))) + "%." + vbNewLine + _
                           "Staff bonus (based on staff XP) is: " + Trim(Str(basecombatmod)) + "%. " + vbNewLine + _
                           "Staff bonus is increased with " + Trim(Str(z)) + "% for officer skill." + vbNewLine + _
                           "Resulting in a modified staff bonus of " + Trim(Str(officerskillboostpercent)) + "%." + vbNewLine + _
                           "Base bonus and modified staff bonus are added up. " + vbNewLine + _
                           "And results in " + Trim(Str(officerskillboostcalc)) + "% total bonus.")
                        Else
                            AddMouse(New Rectangle(r + 5, 103, 80, 30), "", "Total combat bonus for units" + vbNewLine + _
                           "under direct command of this HQ." + vbNewLine + _
                           "Keep in mind that officers in HQs above the lowest level do not give any combat bonus." + vbNewLine + _
                           "Base bonus for full staff complement: " + Trim(Str(CInt(100 * game.Data.RuleVar(140) * Math.Min(1, j / m)))) + "%." + vbNewLine + _
                           "Staff bonus (based on staff XP) is: " + Trim(Str(basecombatmod)) + "%. " + vbNewLine + _
                           "Base bonus and staff bonus are added up. " + vbNewLine + _
                           "And results in " + Trim(Str(officerskillboostcalc)) + "% total bonus.")
                        End If
                    Else
                        'no bonus
                        AddMouse(New Rectangle(r + 5, 103, 80, 30), "", "Total combat bonus for units" + vbNewLine + _
                           "under direct command of this officer." + vbNewLine + _
                           "Base bonus for full staff complement: " + Trim(Str(CInt(100 * game.Data.RuleVar(140) * Math.Min(1, j / m)))) + "%." + vbNewLine + _
                           "Staff bonus (based on staff XP) is: " + Trim(Str(basecombatmod)) + "%. " + vbNewLine + _
                           "Base bonus and modified staff bonus are added up. " + vbNewLine + _
                           "And results in " + Trim(Str(officerskillboostcalc)) + "% total bonus.")


                    End If

                    ' The political value and officer:staff boxes are drawn only when RuleVar(976)
                    ' is below 1.
                    If game.Data.RuleVar(976) < 1 Then
                        'install rule, allow click rools when no rule
                        DrawMod.DrawBlockGradient2(g, (r + 5), 140, 79, 20, game.BradatroCol1, game.BradatroCol2)
                        DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, (r + 5), 141, 80, 19)
                        f = game.Data.HistoricalUnitObj(a).PP.ToString
                        DrawMod.DrawTextColouredBradatro(g, "POL = " + f, game.BradatroFont5, (r + 10), 145, Color.White)
                        'Handled by MC2
                        AddMouse(New Rectangle(r + 10, 141, 80, 20), "POLITICAL VALUE", "A negative political value is the cost in PP to replace this officer." + vbNewLine + "A positive political value is the cost to appoint the officer.")

                        'show staff bar
                        DrawMod.DrawBlockGradient2(g, (r + 5), 165, 79, 20, game.BradatroCol1, game.BradatroCol2)
                        DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, (r + 5), 166, 80, 19)
                        ' O:S divides the officer's StaffSize by the staff points present, with a
                        ' minimum of 1. For example, StaffSize 60 with j = 40 shows 1.5. With no
                        ' staff it shows the StaffSize itself.
                        d = Trim(Str(Math.Round(game.Data.HistoricalUnitObj(a).StaffSize / Math.Max(1, j), 2)))
                        DrawMod.DrawTextColouredBradatro(g, "O:S = " + d, game.BradatroFont5, (r + 10), 170, Color.White)
                        AddMouse(New Rectangle(r + 10, 166, 80, 20), "OFFICER : STAFF RATIO", "If above 1 the officer can command more staff without penalty." + vbNewLine + "If below 1 the officer has to much staff for his ability." + vbNewLine + "Maximum staff points officer can command = " + Trim(Str(game.Data.HistoricalUnitObj(a).StaffSize)) + "." + vbNewLine + "Current staff points under command = " + Trim(Str(j)))
                    End If

                    ' The staff:troops box is drawn in every commander case, at the same position
                    ' as the no-commander box.
                    DrawMod.DrawBlockGradient2(g, (r + 5), 190, 79, 20, game.BradatroCol1, game.BradatroCol2)
                    DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, (r + 5), 191, 80, 19)
                    d = Trim(Str(Math.Round(j / m, 2)))
                    DrawMod.DrawTextColouredBradatro(g, "S:T = " + d, game.BradatroFont5, (r + 10), 195, Color.White)
                    AddMouse(New Rectangle(r + 10, 191, 80, 20), "STAFF : TROOPS RATIO", "If above 1.0 ratio the minimum staff complement is present." + vbNewLine + "If below 1.0 there is not enough staff to command all troops. see details tab.")

                    'draw the officer name/pic
                    DrawMod.DrawOfficer(g, a, r, 5, 95, 105)
                    ' The portrait and the biography areas both register code 50, so a click on
                    ' either is handled the same way.
                    AddMouse(New Rectangle(r, 5, 95, 105), "OFFICER PORTRAIT", "Click to get full stats and biography", 50)

                    'work out if any traits etc loaded
                    Dim vis As Boolean
                    'assume no traits etc
                    t = False
                    'check all traits for the poss of visability
                    For b = 0 To game.Data.HistoricalUnitObj(a).HisVarCount
                        'make sure var bigger than 0
                        If game.Data.HistoricalUnitObj(a).HisVarCount >= b Then
                            ' A trait counts as displayable only if it has a NATO icon (above 0)
                            ' or a small picture (above -1). It is excluded when TempString(1400 +
                            ' type) is "1" for types up to 99, or when its small picture name
                            ' contains "trans.". t becomes True if any trait survives these tests.
                            If game.Data.HistoricalUnitObj(a).HisVarNato(b) > 0 Or game.Data.HistoricalUnitObj(a).HisVarSmall(b) > -1 Then
                                'assume vis
                                vis = True
                                'bypass activated traits
                                If game.Data.HistoricalUnitObj(a).HisVarType(b) <= 99 Then
                                    ' The TempString lookup applies only to types 0-99, so it
                                    ' always reads an entry in the 1400-1499 range.
                                    If game.Data.TempString(1400 + game.Data.HistoricalUnitObj(a).HisVarType(b)) = "1" Then vis = False
                                End If

                                'bypass types with small pics but no vis value as they are for view only
                                If game.Data.HistoricalUnitObj(a).HisVarSmall(b) > -1 Then
                                    If InStr(game.Data.SmallPicName(game.Data.HistoricalUnitObj(a).HisVarSmall(b)), "trans.") > 0 Then vis = False
                                End If

                                'if vis then set the flag to show there are traits etc
                                If vis = True Then
                                    t = True
                                End If

                            End If
                        End If
                    Next

                    'override check to display
                    If game.Data.Product < 4 And game.HandyFunctionsObj.GetVisibleHisVar(a) Then t = True

                    'draw bio
                    Dim oBit As Bitmap
                    Dim TextArea As TextAreaClass2

                    'no traits to show so draw big bio
                    If game.Data.RuleVar(879) < 1 Or game.HandyFunctionsObj.GetVisibleHisVar(a) < 1 Or t = False Then
                        ' Two leading blank lines push the description text below the commander
                        ' name, which is drawn over the same area at y 15.
                        d = vbNewLine + vbNewLine
                        d = d + game.Data.HistoricalUnitObj(a).Descript

                        TextArea = New TextAreaClass2(game, 340, 5, game.BradatroFont13, d, 12, BackBitmap, (r + 110), -7, True, False, , 0)
                        oBit = TextArea.Paint
                        DrawMod.DrawSimple(g, oBit, r + 110, -7)

                        AddMouse(New Rectangle(r + 105, 5, 280, 100), "OFFICER INFO", "Click to get full stats and biography", 50)
                        DrawMod.DrawTextColouredBradatro(g, game.Data.HistoricalUnitObj(a).CommanderName, game.BradatroFont6, r + 125, 15, Color.White)
                    Else
                        'draw small bio if traits are loaded
                        TextArea = New TextAreaClass2(game, 340, 5, game.BradatroFont13, "", 12, BackBitmap, (r + 110), -7, True, False, , 0)
                        oBit = TextArea.Paint
                        DrawMod.DrawSimple(g, oBit, r + 110, -7)

                        AddMouse(New Rectangle(r + 105, 5, 280, 45), "OFFICER INFO", "Click to get full stats and biography", 50)
                        DrawMod.DrawTextColouredBradatro(g, game.Data.HistoricalUnitObj(a).CommanderName, game.BradatroFont6, r + 125, 15, Color.White)

                        'go through officer traits and get the number to show on traits butt
                        'trait numbers
                        pos = 110
                        Dim iconcount As Integer
                        iconcount = 0
                        ' Each shown trait moves pos by 35 from 110, and the loop stops once pos
                        ' reaches 425, so at most nine icons fit: 110, 145, ..., 390. It also
                        ' stops as soon as traitnr passes HisVarCount.
                        While pos < 345 + 80

                            ' get more traits
                            If game.Data.HistoricalUnitObj(a).HisVarCount >= traitnr Then

                                'see if the trait should be visable
                                visp = True


                                'bypass activated traits (they dont exist)
                                If game.Data.HistoricalUnitObj(a).HisVarType(traitnr) <= 99 Then
                                    ' This is the same visibility test as the scan above, so the
                                    ' icons drawn match the traits that set t.
                                    If game.Data.TempString(1400 + game.Data.HistoricalUnitObj(a).HisVarType(traitnr)) = "1" Then visp = False
                                End If

                                'bypass types with small pics but no vis value
                                If game.Data.HistoricalUnitObj(a).HisVarSmall(traitnr) > -1 Then
                                    If InStr(game.Data.SmallPicName(game.Data.HistoricalUnitObj(a).HisVarSmall(traitnr)), "trans.") > 0 Then visp = False
                                End If

                                ''if visable proceed
                                If visp = True Then
                                    'only show nato or small

                                    If game.Data.HistoricalUnitObj(a).HisVarNato(traitnr) > 0 Or game.Data.HistoricalUnitObj(a).HisVarSmall(traitnr) > -1 Then

                                        'line seperation
                                        DrawMod.DrawBlockGradient2(g, (r + pos + 35), 51, 2, 41, game.BradatroCol3, game.BradatroCol2)

                                        'draw value
                                        d = Trim(Str(game.Data.HistoricalUnitObj(a).HisVarValue(traitnr)))
                                        i = g.MeasureString(d, game.BradatroFont8b)
                                        ' The value text is centred on the column midpoint r + pos
                                        ' + 18. The icon is then drawn from the same x k, just
                                        ' above it at y 54.
                                        k = r + pos + 18 - (i.Width / 2)
                                        DrawMod.DrawTextColouredBradatro(g, d, game.BradatroFont8b, k, 73, Color.White)

                                        If game.Data.HistoricalUnitObj(a).HisVarSmall(traitnr) > -1 Then
                                            oBit = BitmapStore.GetBitmap(game.Data.SmallPicNr(game.Data.HistoricalUnitObj(a).HisVarSmall(traitnr)), 0)
                                            DrawMod.DrawSimple(g, oBit, k, 54)
                                        Else
                                            'draw trait nato
                                            If game.Data.HistoricalUnitObj(a).HisVarNato(traitnr) <= game.NATO.GetUpperBound(0) Then
                                                oBit = BitmapStore.GetBitmap(game.NATO(game.Data.HistoricalUnitObj(a).HisVarNato(traitnr)), 0)
                                                DrawMod.DrawSimple(g, oBit, k, 54)
                                            End If
                                        End If


                                        If game.Data.Turn = game.Data.UnitObj(s).Regime Then
                                            ' Trait tooltips, taken from TempString(1200 + type),
                                            ' are added only when the viewing regime owns the
                                            ' unit.
                                            AddMouse(New Rectangle(k, 54, 35, 50), "", game.Data.TempString(1200 + game.Data.HistoricalUnitObj(a).HisVarType(traitnr)))
                                        End If

                                        'next trait pos
                                        pos += 35
                                        iconcount += 1

                                    End If
                                End If
                            Else

                                'no more traits to show
                                Exit While
                            End If
                            traitnr += 1
                        End While

                        'draw the line and box for the traits
                        pos = 110
                        DrawMod.DrawBlock(g, (r + pos), 50, (Math.Min(315, iconcount * 35)) + 2, 2, game.BradatroCol3.R, game.BradatroCol3.G, game.BradatroCol3.B, 255)
                    End If
                    TextArea = Nothing

                    'draw actioncards --------------------------------------

                    '-----------------------------------------------------

                    'loop through all hand cards
                    'see if hand card is in deck and display it if not

                    'x cor
                    ' - 342 + 98 = 440
                    ' - lh cards draw as those above -60 (these ones put the ofc traits button under the cards)
                    ' - left card should be 45 from the left, 60  + 45 = 105, so card cors are 440 - 70 = 370 , use 375 for extra button space

                    e = 0 'see card if pass
                    ' e = 1 allows the card area to be drawn. Cards are shown with fog off, for
                    ' own or allied units, for off-map units, or in round 0. Otherwise they stay
                    ' hidden.
                    If game.Data.FOWOn = False Then e = 1 'dont notice field if no fow
                    If s > -1 Then
                        If game.Data.Turn = game.Data.UnitObj(s).Regime Then e = 1
                        If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.Turn, game.Data.UnitObj(s).Regime) Then e = 1
                    End If
                    If s = -1 Then e = 1 'off map always pass
                    If game.Data.Round = 0 Then e = 1 'dont do it unless own round otherwise people could see enemy cards during setup phase 
                    If e = 1 Then

                        g2 = 0 'see if card in deck
                        o = 0

                        ' Hand slots are counted from 0 to o. An empty hand (counter -1) gives o =
                        ' -1, so the loop does not run and deck cards start at slot 0.
                        o = Math.Min(15, game.Data.HistoricalUnitObj(a).HandCardCounter) 'max 15 cards able to show

                        'get actions hand cards
                        For b = 0 To o 'max 15 hand cards, display one line only
                            'hand cards, dont care about deck, majority of decks are in hand anyway
                            'draw the card, if not the chosen card else nothing
                            'where to draw card?
                            If b <= 7 Then m = (b * 37) + r + 110
                            ' Slots 0-7 form the top row at y 110, 37 pixels apart starting at x r
                            ' + 110. Slots 8-15 form the second row at y 160. For example, slot 9
                            ' is drawn at x r + 147, y 160.
                            If b <= 7 Then n = 110
                            If b > 7 And o <= 15 Then m = ((b - 8) * 37) + r + 110
                            If b > 7 And o <= 15 Then n = 160
                            ' A card is dimmed to 20% brightness when it is selected, or when
                            ' nothing is selected and the mouse is over it. The 5000 + b code is
                            ' the value AddMouse registers for that card.
                            If cardsel = 5000 + b Or (cardsel = -1 And cardhover = 5000 + b) Then
                                'shadow if selected
                                oBit = game.CustomBitmapObj.DrawActionCardBradatro2(game.Data.UnitObj(s).Regime, game.Data.HistoricalUnitObj(a).HandCard(b), , 3, False, 0)
                                DrawMod.Draw(g, oBit, m, n, 0.2, 0.2, 0.2, 1)
                            Else
                                oBit = game.CustomBitmapObj.DrawActionCardBradatro2(game.Data.UnitObj(s).Regime, game.Data.HistoricalUnitObj(a).HandCard(b), , 3, False, 0)
                                DrawMod.DrawSimple(g, oBit, m, n)
                            End If
                            AddMouse(New Rectangle(m, n, 33, 46), "HAND CARD", game.Data.ActionCardObj(game.Data.HistoricalUnitObj(a).HandCard(b)).Title + vbNewLine + "Click it to select it.", 5000 + b)
                        Next

                        'now show deck cards
                        For b = 0 To game.Data.HistoricalUnitObj(a).DeckCardCounter
                            ' A deck card gets a slot only if it is not already in the hand and
                            ' its LimitedShow value allows it. LimitedShow 1 hides the card for
                            ' officer Type above 5, and LimitedShow 2 hides it for Type below 6.
                            g2 = 0
                            'check deck against hand cards to see if the deck card is in the hand 
                            For c = 0 To game.Data.HistoricalUnitObj(a).HandCardCounter
                                If game.Data.HistoricalUnitObj(a).DeckCard(b) = game.Data.HistoricalUnitObj(a).HandCard(c) Then g2 = 1
                            Next
                            'flag if cardonly can be in the hand for no leaderunits, nonleaderunits only flag cant handle yet
                            If game.Data.ActionCardObj(game.Data.HistoricalUnitObj(a).DeckCard(b)).LimitedShow = 1 And game.Data.HistoricalUnitObj(a).Type > 5 Then g2 = 1
                            If game.Data.ActionCardObj(game.Data.HistoricalUnitObj(a).DeckCard(b)).LimitedShow = 2 And game.Data.HistoricalUnitObj(a).Type < 6 Then g2 = 1

                            'deal with deck card if not found in hand
                            If g2 = 0 Then
                                'where to draw card?
                                o += 1
                                ' o carries on from the last hand slot, so deck cards fill the
                                ' slots after the hand cards. With a hand counter of 3, the first
                                ' shown deck card goes to slot 4 at x r + 258. Any deck card past
                                ' slot 15 is not drawn. The 7000 + b code keeps the deck index b,
                                ' not the slot number.
                                If o <= 15 Then
                                    If o <= 7 Then m = (o * 37) + r + 110
                                    If o <= 7 Then n = 110
                                    If o > 7 And o <= 15 Then m = ((o - 8) * 37) + r + 110
                                    If o > 7 And o <= 15 Then n = 160
                                    If cardsel = 7000 + b Or (cardsel = -1 And cardhover = 7000 + b) Then
                                        ' Deck cards are rendered with the deck flag and their
                                        ' DeckChance, which is also quoted as a percentage in
                                        ' their tooltip.
                                        oBit = game.CustomBitmapObj.DrawActionCardBradatro2(game.Data.UnitObj(s).Regime, game.Data.HistoricalUnitObj(a).DeckCard(b), , 3, True, game.Data.HistoricalUnitObj(a).DeckChance(b))
                                        DrawMod.Draw(g, oBit, m, n, 0.2, 0.2, 0.2, 1)
                                    Else
                                        oBit = game.CustomBitmapObj.DrawActionCardBradatro2(game.Data.UnitObj(s).Regime, game.Data.HistoricalUnitObj(a).DeckCard(b), , 3, True, game.Data.HistoricalUnitObj(a).DeckChance(b))
                                        DrawMod.DrawSimple(g, oBit, m, n)
                                    End If
                                    AddMouse(New Rectangle(m, n, 33, 46), "DECK CARD", game.Data.ActionCardObj(game.Data.HistoricalUnitObj(a).DeckCard(b)).Title + vbNewLine + Trim(Str(game.Data.HistoricalUnitObj(a).DeckChance(b))) + "% chance to get it as handcard.", 7000 + b)
                                End If
                            End If
                        Next

                        'if selected show big card
                        If cardsel >= 5000 Then
                            'show big card
                            m = r + 397 + 60
                            ' The large card is placed at x r + 457, y 10, to the right of the two
                            ' card rows.
                            n = 10
                            ' A selection below 7000 is a hand card. An index past the current
                            ' hand is clamped to the last hand card. When the hand is empty this
                            ' gives 4999, and the hand block is skipped.
                            If cardsel < 7000 Then
                                'hand card
                                If cardsel - 5000 > game.Data.HistoricalUnitObj(a).HandCardCounter Then cardsel = game.Data.HistoricalUnitObj(a).HandCardCounter + 5000
                                If cardsel >= 5000 Then

                                    'overides due to bug
                                    z = game.Data.HistoricalUnitObj(a).HandCard(cardsel - 5000)
                                    If IsNothing(game.Data.ActionCardObj(z).MouseOver) = False Then
                                        If game.Data.ActionCardObj(z).MouseOver.Length > 0 Then
                                            ' Clicking the large card registers cardsel + 4000,
                                            ' which is 9000 plus the hand index, so it stays
                                            ' separate from the small-card codes.
                                            AddMouse(New Rectangle(m, n, 105, 147), "HAND CARD", game.Data.ActionCardObj(z).MouseOver + vbNewLine + "Click to zoom into card", cardsel + 4000)
                                        Else
                                            AddMouse(New Rectangle(m, n, 105, 147), "HAND CARD", "Click to zoom into card", cardsel + 4000)
                                        End If
                                    End If
                                    OSIsDeck = False 'hand card
                                End If
                            Else
                                'deck card
                                z = game.Data.HistoricalUnitObj(a).DeckCard(cardsel - 7000)
                                AddMouse(New Rectangle(m, n, 105, 147), "DECK CARD", "This is a deck card. You cannot play it.")
                                OSIsDeck = True 'dont display choose ops
                            End If
                            'draw big card
                            oBit = game.CustomBitmapObj.DrawActionCardBradatro2(game.Data.UnitObj(s).Regime, z, , 2, OSIsDeck, 0)
                            DrawMod.DrawSimple(g, oBit, m, n)

                            'add in play card button if hand card
                            If OSIsDeck = False Then

                                ' A card is playable when the turn regime's ResPts covers PPCost
                                ' (or the cost is 0), and the officer's GiveHisVarValue for
                                ' HisVarCostType reaches HisVarCostQty (or the type is -1). Only
                                ' in that case is the button id stored in playcardid.
                                If (game.Data.RegimeObj(game.Data.Turn).ResPts >= game.Data.ActionCardObj(z).PPCost Or game.Data.ActionCardObj(z).PPCost = 0) And (game.Data.ActionCardObj(z).HisVarCostType = -1 Or game.Data.HistoricalUnitObj(a).GiveHisVarValue(game.Data.ActionCardObj(z).HisVarCostType) >= game.Data.ActionCardObj(z).HisVarCostQty) Then
                                    'draw the button and add mouseover properties
                                    Dim subpart1 As SubPartClass = New TextButtonPartClass("VIEW CARD", 105, "Click to play this actioncard", OwnBitmap, m, n + 152, False, , 40, 13, game.BradatroFont4, True)
                                    playcardid = AddSubPart(subpart1, m, n + 152, 105, 40)
                                Else
                                    ' Otherwise the same button is built with its flag set True
                                    ' and a tooltip listing each unmet condition. Both reasons can
                                    ' appear together. Its id goes to fakeid.
                                    d = "You cannot play this card yet."
                                    If game.Data.RegimeObj(game.Data.Turn).ResPts < game.Data.ActionCardObj(z).PPCost Then d += vbNewLine + "You do not have the PP to play card."
                                    If game.Data.HistoricalUnitObj(a).GiveHisVarValue(game.Data.ActionCardObj(z).HisVarCostType) < game.Data.ActionCardObj(z).HisVarCostQty Then d += vbNewLine + "The commander is missing points to play card."
                                    Dim subpart33 As SubPartClass = New TextButtonPartClass("VIEW CARD", 105, d, OwnBitmap, m, n + 152, True, , 40, 13, game.BradatroFont4, True)
                                    fakeid = AddSubPart(subpart33, m, n + 152, 105, 40)
                                End If

                            Else
                                ' Deck cards get a flagged button whose id is kept in playcard2id,
                                ' plus a tooltip saying they cannot be played.
                                Dim subpart333 As SubPartClass = New TextButtonPartClass("VIEW CARD", 105, "", OwnBitmap, m, n + 152, True, , 40, 13, game.BradatroFont4, True)
                                playcard2id = AddSubPart(subpart333, m, n + 152, 105, 40)
                                AddMouse(New Rectangle(m, n + 152, 105, 40), , "This is a deck card. You cannot play it.")
                            End If


                        Else
                            'end of is selected

                            'if hovered show big card
                            If cardhover >= 5000 Then
                                'show big card
                                m = r + 397 + 60
                                n = 10
                                If cardhover < 7000 Then
                                    'hand card
                                    If cardhover - 5000 > game.Data.HistoricalUnitObj(a).HandCardCounter Then cardhover = game.Data.HistoricalUnitObj(a).HandCardCounter + 5000
                                    If cardhover >= 5000 Then

                                        z = game.Data.HistoricalUnitObj(a).HandCard(cardhover - 5000)
                                        If IsNothing(game.Data.ActionCardObj(z).MouseOver) = False Then
                                            If game.Data.ActionCardObj(z).MouseOver.Length > 0 Then
                                                AddMouse(New Rectangle(m, n, 105, 147), "DECK CARD", game.Data.ActionCardObj(z).MouseOver)
                                            Else
                                                AddMouse(New Rectangle(m, n, 105, 147), "DECK CARD", "")
                                            End If
                                        End If
                                        OSIsDeck2 = False 'hand card
                                    End If
                                Else
                                    'deck card
                                    z = game.Data.HistoricalUnitObj(a).DeckCard(cardhover - 7000)
                                    AddMouse(New Rectangle(m, n, 105, 147), "DECK CARD", "This is a deck card. You cannot play it.")
                                    OSIsDeck2 = True 'dont display choose ops
                                End If
                                'draw big card
                                oBit = game.CustomBitmapObj.DrawActionCardBradatro2(game.Data.UnitObj(s).Regime, z, , 2, OSIsDeck2, 0)
                                ' The preview is drawn with the OSIsDeck2 flag, so deck cards keep
                                ' their deck rendering while only hovered.
                                DrawMod.DrawSimple(g, oBit, m, n)
                            End If
                        End If
                    End If
                End If

            End If


        End If

    End Sub

End Class
