' Draws the detail tab of the selected unit's panel onto a Graphics object and registers its
' clickable areas. After an optional hand-off to DetailTab1280, it draws a framed background and a
' strip of up to four tab buttons whose mouse codes 101 to 104 select the sub-view. Depending on
' game.EditObj.SetSubViewMode, it then shows one of four contents: supply, stats and movement
' lists, requested replacements, sent replacements, or items. Mode 0 paints its lists straight
' onto g through ListSubPartClass. Modes 1 to 3 register one list each through AddSubPart and keep
' its id in the class fields rlistid, rlist2id and rlist4id.
Partial Public Class PlayExtraWindowClass2
    Inherits WindowClass
    ''' <summary>
    ''' Everything is drawn for game.EditObj.UnitSelected, using the window width w for horizontal
    ''' centring. Units that are neither own nor allied under fog of war get only the frame and
    ''' tabs.
    ''' </summary>
    Public Sub DetailTab(ByVal g As Graphics)
        Dim BasicDetail As Integer
        Dim i As Integer, p As Integer, t As Integer, twidth As Single, tx2 As Single, ty2 As Single
        Dim tstring As String, tstring2 As String
        Dim tgw As Integer, txpos As Integer, type As Integer, txpos2 As Integer
        Dim numprin As Integer, q As Integer, r As Integer, s As Integer, u As Integer, x As Integer
        Dim y As Integer, z As Integer, v As Integer, sf As Integer, xpos As Integer
        Dim ic2 As Coordinate, xoff As Integer, xoff2 As Integer, xoff3 As Integer
        Dim prop As Single
        Dim lt, y2, SSMod, wsize As Integer
        Dim tlistobj As ListClass, subpart As ListSubPartClass
        Dim sfn() As Integer, numsf() As Integer, n As Integer, m As Integer, e As Integer
        Dim count As Integer
        Dim nr As Integer, v2 As Integer, itemdelreq As Integer, nritemsgot As Integer, delivered As Integer
        Dim placepres As Integer, itemtype As Integer
        Dim xoffsethalf As Integer
        Dim bm As Bitmap


        'limit drawing to custom screen size
        If game.Data.RuleVar(701) > 0 And game.EditObj.useLeftRightClickMode = True Then
            DetailTab1280(g)
            Exit Sub
        End If

        Dim p2 As System.Drawing.SizeF

        p2 = New SizeF

        xoff2 = 0
        ' xoff2 widens the background frame by 128 pixels in empire style; the items list in mode
        ' 3 is widened by the same amount.
        If game.EmpireStyle = True Then xoff2 = 128
        Dim unitindex As Integer = game.EditObj.UnitSelected
        ' Centres a 1024-wide layout in the window and then moves 440 pixels right; for w = 1280
        ' this gives 128 + 440 = 568.
        xoff = CInt((w - 1024) / 2)
        xoff += 440


        'topdata
        DrawBlockGradient2(g, xoff, 35, 580 + xoff2, 175, game.BradatroCol1, game.BradatroCol2)
        ' The frame is drawn one pixel shorter than the gradient block under it (174 against 175).
        DrawFrame(OwnBitmap, BackBitmap, g, xoff, 35, 580 + xoff2, 174, -1, -1)

        '-----basic detail
        'draw background bmp 1
        If game.EditObj.SetSubViewMode = 3 Then
            bm = BitmapStore.GetBitmap(game.MARCLARGETAB, 0)
            Draw(g, bm, xoff + 20, 11, -0.1F, -0.1F, -0.1F, 1.0F)
            tstring = "BASIC DETAIL"
            p2 = g.MeasureString(tstring, game.BradatroFont16)
            ' 91 is half the 182-pixel tab width, so the label is centred on the tab; a label 80
            ' pixels wide starts at xoff + 20 + 91 - 40 = xoff + 71.
            txpos = (xoff + 20 + 91) - (p2.Width / 2)
            ' type is reused here as the tab's top y (11); the label is drawn 4 pixels lower.
            type = 11
            DrawTextColouredBradatro(g, tstring, game.BradatroFont16, txpos, type + 4, Color.White, False)
            ' Registers the 182x24 tab rectangle with code 101, which selects the basic detail
            ' view.
            AddMouse(New System.Drawing.Rectangle(xoff + 20, type, 182, 24), "", "Click to inspect basic details like supply and carry statistics.", 101, -1)

            ' Both replacement tabs exist only when RuleVar(337) is positive.
            If game.Data.RuleVar(337) > 0 Then
                bm = BitmapStore.GetBitmap(game.MARCLARGETAB, 0)
                Draw(g, bm, xoff + 20 + 170, 11, -0.1F, -0.1F, -0.1F, 1.0F)
                tstring = "REPL RECEIVED"
                p2 = g.MeasureString(tstring, game.BradatroFont16)
                txpos = (xoff + 20 + 170 + 91) - (p2.Width / 2)
                type = 11
                DrawTextColouredBradatro(g, tstring, game.BradatroFont16, txpos, type + 4, Color.White, False)
                AddMouse(New System.Drawing.Rectangle(xoff + 20 + 170, type, 182, 24), "", "Click to inspect the replacement logs.", 102, -1)

                ' The sent-out tab is only for HQ units. With RuleVar(887) = 0 any HQ qualifies;
                ' with 1, only an HQ whose own HQ field is -1 qualifies; any other value hides it.
                If (game.Data.UnitObj(unitindex).IsHQ = True And game.Data.RuleVar(887) = 0) Or (game.Data.UnitObj(unitindex).IsHQ = True And game.Data.RuleVar(887) = 1 And game.Data.UnitObj(unitindex).HQ = -1) Then
                    bm = BitmapStore.GetBitmap(game.MARCLARGETAB, 0)
                    Draw(g, bm, xoff + 20 + 340, 11, -0.1F, -0.1F, -0.1F, 1.0F)
                    tstring = "REPL SENT OUT"
                    p2 = g.MeasureString(tstring, game.BradatroFont16)
                    txpos = (xoff + 20 + 340 + 91) - (p2.Width / 2)
                    type = 11
                    DrawTextColouredBradatro(g, tstring, game.BradatroFont16, txpos, type + 4, Color.White, False)
                    AddMouse(New System.Drawing.Rectangle(xoff + 20 + 340, type, 182, 24), "", "Click to inspect the replacement logs.", 103, -1)
                End If
            End If
            ' The items tab, code 104, appears only when RuleVar(403) is positive.
            If game.Data.RuleVar(403) > 0 Then
                bm = BitmapStore.GetBitmap(game.MARCLARGETAB, 0)
                DrawSimple(g, bm, xoff + 20 + 510, 11)
                tstring = "ITEMS"
                p2 = g.MeasureString(tstring, game.BradatroFont16)
                txpos = (xoff + 20 + 510 + 91) - (p2.Width / 2)
                type = 11
                DrawTextColouredBradatro(g, tstring, game.BradatroFont16, txpos, type + 4, Color.White, False)
                AddMouse(New System.Drawing.Rectangle(xoff + 20 + 510, type, 182, 24), "", "Click to inspect the items and item logs.", 104, -1)
            End If
        ElseIf game.EditObj.SetSubViewMode = 2 Then
            If game.Data.RuleVar(403) > 0 Then
                bm = BitmapStore.GetBitmap(game.MARCLARGETAB, 0)
                Draw(g, bm, xoff + 20 + 510, 11, -0.1F, -0.1F, -0.1F, 1.0F)
                tstring = "ITEMS"
                p2 = g.MeasureString(tstring, game.BradatroFont16)
                txpos = (xoff + 20 + 510 + 91) - (p2.Width / 2)
                type = 11
                DrawTextColouredBradatro(g, tstring, game.BradatroFont16, txpos, type + 4, Color.White, False)
                AddMouse(New System.Drawing.Rectangle(xoff + 20 + 510, type, 182, 24), "", "Click to inspect the items and item logs.", 104, -1)
            End If
            bm = BitmapStore.GetBitmap(game.MARCLARGETAB, 0)
            Draw(g, bm, xoff + 20, 11, -0.1F, -0.1F, -0.1F, 1.0F)
            tstring = "BASIC DETAIL"
            p2 = g.MeasureString(tstring, game.BradatroFont16)
            txpos = (xoff + 20 + 91) - (p2.Width / 2)
            type = 11
            DrawTextColouredBradatro(g, tstring, game.BradatroFont16, txpos, type + 4, Color.White, False)
            AddMouse(New System.Drawing.Rectangle(xoff + 20, type, 182, 24), "", "Click to inspect basic details like supply and carry statistics.", 101, -1)

            If game.Data.RuleVar(337) > 0 Then
                bm = BitmapStore.GetBitmap(game.MARCLARGETAB, 0)
                Draw(g, bm, xoff + 20 + 170, 11, -0.1F, -0.1F, -0.1F, 1.0F)
                tstring = "REPL RECEIVED"
                p2 = g.MeasureString(tstring, game.BradatroFont16)
                txpos = (xoff + 20 + 170 + 91) - (p2.Width / 2)
                type = 11
                DrawTextColouredBradatro(g, tstring, game.BradatroFont16, txpos, type + 4, Color.White, False)
                AddMouse(New System.Drawing.Rectangle(xoff + 20 + 170, type, 182, 24), "", "Click to inspect the replacement logs.", 102, -1)

                If (game.Data.UnitObj(unitindex).IsHQ = True And game.Data.RuleVar(887) = 0) Or (game.Data.UnitObj(unitindex).IsHQ = True And game.Data.RuleVar(887) = 1 And game.Data.UnitObj(unitindex).HQ = -1) Then
                    bm = BitmapStore.GetBitmap(game.MARCLARGETAB, 0)
                    DrawSimple(g, bm, xoff + 20 + 340, 11)
                    tstring = "REPL SENT OUT"
                    p2 = g.MeasureString(tstring, game.BradatroFont16)
                    txpos = (xoff + 20 + 340 + 91) - (p2.Width / 2)
                    type = 11
                    DrawTextColouredBradatro(g, tstring, game.BradatroFont16, txpos, type + 4, Color.White, False)
                    AddMouse(New System.Drawing.Rectangle(xoff + 20 + 340, type, 182, 24), "", "Click to inspect the replacement logs.", 103, -1)
                End If

            End If


        ElseIf game.EditObj.SetSubViewMode = 1 Then
            If game.Data.RuleVar(403) > 0 Then
                bm = BitmapStore.GetBitmap(game.MARCLARGETAB, 0)
                Draw(g, bm, xoff + 20 + 510, 11, -0.1F, -0.1F, -0.1F, 1.0F)
                tstring = "ITEMS"
                p2 = g.MeasureString(tstring, game.BradatroFont16)
                txpos = (xoff + 20 + 510 + 91) - (p2.Width / 2)
                type = 11
                DrawTextColouredBradatro(g, tstring, game.BradatroFont16, txpos, type + 4, Color.White, False)
                AddMouse(New System.Drawing.Rectangle(xoff + 20 + 510, type, 182, 24), "", "Click to inspect the items and item logs.", 104, -1)
            End If
            'draw background bmp 1
            bm = BitmapStore.GetBitmap(game.MARCLARGETAB, 0)
            Draw(g, bm, xoff + 20, 11, -0.1F, -0.1F, -0.1F, 1.0F)
            tstring = "BASIC DETAIL"
            p2 = g.MeasureString(tstring, game.BradatroFont16)
            txpos = (xoff + 20 + 91) - (p2.Width / 2)
            type = 11
            DrawTextColouredBradatro(g, tstring, game.BradatroFont16, txpos, type + 4, Color.White, False)
            AddMouse(New System.Drawing.Rectangle(xoff + 20, type, 182, 24), "", "Click to inspect basic details like supply and carry statistics.", 101, -1)


            If game.Data.RuleVar(337) > 0 Then
                If (game.Data.UnitObj(unitindex).IsHQ = True And game.Data.RuleVar(887) = 0) Or (game.Data.UnitObj(unitindex).IsHQ = True And game.Data.RuleVar(887) = 1 And game.Data.UnitObj(unitindex).HQ = -1) Then
                    bm = BitmapStore.GetBitmap(game.MARCLARGETAB, 0)
                    Draw(g, bm, xoff + 20 + 340, 11, -0.1F, -0.1F, -0.1F, 1.0F)
                    tstring = "REPL SENT OUT"
                    p2 = g.MeasureString(tstring, game.BradatroFont16)
                    txpos = (xoff + 20 + 340 + 91) - (p2.Width / 2)
                    type = 11
                    DrawTextColouredBradatro(g, tstring, game.BradatroFont16, txpos, type + 4, Color.White, False)
                    AddMouse(New System.Drawing.Rectangle(xoff + 20 + 340, type, 182, 24), "", "Click to inspect the replacement logs.", 103, -1)
                End If

                bm = BitmapStore.GetBitmap(game.MARCLARGETAB, 0)
                DrawSimple(g, bm, xoff + 20 + 170, 11)
                tstring = "REPL RECEIVED"
                p2 = g.MeasureString(tstring, game.BradatroFont16)
                txpos = (xoff + 20 + 170 + 91) - (p2.Width / 2)
                type = 11
                DrawTextColouredBradatro(g, tstring, game.BradatroFont16, txpos, type + 4, Color.White, False)
                AddMouse(New System.Drawing.Rectangle(xoff + 20 + 170, type, 182, 24), "", "Click to inspect the replacement logs.", 102, -1)
            End If

        ElseIf game.EditObj.SetSubViewMode = 0 Then
            If game.Data.RuleVar(403) > 0 Then
                bm = BitmapStore.GetBitmap(game.MARCLARGETAB, 0)
                Draw(g, bm, xoff + 20 + 510, 11, -0.1F, -0.1F, -0.1F, 1.0F)
                tstring = "ITEMS"
                p2 = g.MeasureString(tstring, game.BradatroFont16)
                txpos = (xoff + 20 + 510 + 91) - (p2.Width / 2)
                type = 11
                DrawTextColouredBradatro(g, tstring, game.BradatroFont16, txpos, type + 4, Color.White, False)
                AddMouse(New System.Drawing.Rectangle(xoff + 20 + 510, type, 182, 24), "", "Click to inspect the items and item logs.", 104, -1)
            End If
            If game.Data.RuleVar(337) > 0 Then

                If (game.Data.UnitObj(unitindex).IsHQ = True And game.Data.RuleVar(887) = 0) Or (game.Data.UnitObj(unitindex).IsHQ = True And game.Data.RuleVar(887) = 1 And game.Data.UnitObj(unitindex).HQ = -1) Then
                    bm = BitmapStore.GetBitmap(game.MARCLARGETAB, 0)
                    Draw(g, bm, xoff + 20 + 340, 11, -0.1F, -0.1F, -0.1F, 1.0F)
                    tstring = "REPL SENT OUT"
                    p2 = g.MeasureString(tstring, game.BradatroFont16)
                    txpos = (xoff + 20 + 340 + 91) - (p2.Width / 2)
                    type = 11
                    DrawTextColouredBradatro(g, tstring, game.BradatroFont16, txpos, type + 4, Color.White, False)
                    AddMouse(New System.Drawing.Rectangle(xoff + 20 + 340, type, 182, 24), "", "Click to inspect the replacement logs.", 103, -1)
                End If
                bm = BitmapStore.GetBitmap(game.MARCLARGETAB, 0)
                Draw(g, bm, xoff + 20 + 170, 11, -0.1F, -0.1F, -0.1F, 1.0F)
                tstring = "REPL RECEIVED"
                p2 = g.MeasureString(tstring, game.BradatroFont16)
                txpos = (xoff + 20 + 170 + 91) - (p2.Width / 2)
                type = 11
                DrawTextColouredBradatro(g, tstring, game.BradatroFont16, txpos, type + 4, Color.White, False)
                AddMouse(New System.Drawing.Rectangle(xoff + 20 + 170, type, 182, 24), "", "Click to inspect the replacement logs.", 102, -1)
            End If
            'draw background bmp 1
            bm = BitmapStore.GetBitmap(game.MARCLARGETAB, 0)
            DrawSimple(g, bm, xoff + 20, 11)
            tstring = "BASIC DETAIL"
            p2 = g.MeasureString(tstring, game.BradatroFont16)
            txpos = (xoff + 20 + 91) - (p2.Width / 2)
            type = 11
            DrawTextColouredBradatro(g, tstring, game.BradatroFont16, txpos, type + 4, Color.White, False)
            AddMouse(New System.Drawing.Rectangle(xoff + 20, type, 182, 24), "", "Click to inspect basic details like supply and carry statistics.", 101, -1)
        End If


        unitindex = game.EditObj.UnitSelected


        'get info of unit behind hide/spy object
        If game.Data.UnitObj(unitindex).Regime = game.Data.Turn Or game.Data.Round = 0 Or game.Data.FOWOn = False Then
            ic2.x = 3 : GoTo 1
        End If
        ic2 = game.HandyFunctionsObj.GetReconMinusHide(unitindex, game.Data.Turn, False)


1:      xoff += 16

        ' Under fog of war, a unit of a regime that is neither the current turn's regime nor
        ' allied to it skips all content by jumping to label 200, so no figures are revealed.
        If Not game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.UnitObj(unitindex).Regime, game.Data.Turn, False) And game.Data.FOWOn = True Then GoTo 200

        'topdata
        If game.EditObj.SetSubViewMode = 0 Then


            tlistobj = New ListClass
            ' A positive RuleVar(434) selects the combined list with stock/max figures and attack
            ' and defence modifiers; otherwise each figure gets its own row.
            If game.Data.RuleVar(434) > 0 Then 'new supply mod 1.70b20
                If game.Data.UnitObj(unitindex).IsHQ = True Then
                    tstring = Trim(Str(game.HandyFunctionsObj.GetRealHQSupplyPts(unitindex)))
                Else
                    tstring = Trim(Str(game.Data.UnitObj(unitindex).Supply))
                End If
                ' Whatever the HQ branch above computed, the stock shown is the unit's own Supply
                ' value.
                tstring = Trim(Str(game.Data.UnitObj(unitindex).Supply))
                ' The maximum is taken from UnitSupplyStore with -1 as its second argument.
                tstring2 = Trim(Str(game.HandyFunctionsObj.UnitSupplyStore(unitindex, -1)))
                tlistobj.add("Supply Stock", -1, tstring + "/" + tstring2, "", "", "", -1, Nothing, -1) 'current supply/max supply
                If game.Data.UnitObj(unitindex).IsHQ = False Then
                    ' Rounds of upkeep is Supply divided by per-round use, rounded to one decimal
                    ' and capped at 99; Supply 250 with use 30 gives 8.3. Zero use shows ">99" and
                    ' avoids a division by zero.
                    If game.HandyFunctionsObj.UnitSupplyUse(unitindex, False, -1) > 0 Then
                        prop = (game.Data.UnitObj(unitindex).Supply) / (game.HandyFunctionsObj.UnitSupplyUse(unitindex, False, -1))

                        prop = Math.Round(prop, 1)
                        If prop > 99 Then prop = 99
                        tstring = Trim(Str(prop))
                    Else
                        tstring = ">99" 'GetUnitSupplyRounds cant give an accurate info here as the use will be zero when just massive replacements have arrived or the units sitting still.
                    End If
                    tlistobj.add("Rounds of Upkeep", -1, tstring, "", "", "", -1, Nothing, -1)
                End If
                tstring = Trim(Str(game.Data.UnitObj(unitindex).SupplyIn)) + "/" + Trim(Str(game.Data.UnitObj(unitindex).SupplyInReq))
                tlistobj.add("Supply In/Req", -1, tstring, "", "", "", -1, Nothing, -1)
                ' Only HQ units get the outgoing supply row, shown as delivered/requested.
                If game.Data.UnitObj(unitindex).IsHQ = True Then
                    tstring = Trim(Str(game.Data.UnitObj(unitindex).SupplyOut)) + "/" + Trim(Str(game.Data.UnitObj(unitindex).SupplyReq))
                    tlistobj.add("Supply Out/Req", -1, tstring, "", "", "", -1, Nothing, -1)
                End If
                ' Fuel rows need RuleVar(435) positive and a maximum fuel reserve above zero, so
                ' units without fuel capacity show none.
                If game.Data.RuleVar(435) > 0 Then
                    If game.HandyFunctionsObj.UnitMaximumFuelReserve(unitindex) > 0 Then
                        tstring = Trim(Str(game.Data.UnitObj(unitindex).Fuel))
                        tstring2 = Trim(Str(game.HandyFunctionsObj.UnitMaximumFuelReserve(unitindex)))
                        tlistobj.add("Fuel Stock", -1, tstring + "/" + tstring2, "", "", "", -1, Nothing, -1)
                        tstring = Trim(Str(game.Data.UnitObj(unitindex).FuelReceived)) + "/" + Trim(Str(game.Data.UnitObj(unitindex).FuelRequested))
                        tlistobj.add("Fuel In/Req", -1, tstring, "", "", "", -1, Nothing, -1)
                    End If
                End If

                ' Supply base rows, shown when RuleVar(462) is positive, list what the unit took
                ' in from supply bases.
                If game.Data.RuleVar(462) > 0 Then 'supplybases
                    tstring = Trim(Str(game.Data.UnitObj(unitindex).supplyBaseSupplyIn))
                    tlistobj.add("SupBase Supply", -1, tstring, "", "", "", -1, Nothing, -1)
                    tstring = Trim(Str(game.Data.UnitObj(unitindex).supplyBaseFuelIn))
                    tlistobj.add("SupBase Fuel", -1, tstring, "", "", "", -1, Nothing, -1)
                End If

                ' Attack and defence cost figures are computed only for non-HQ units.
                If game.Data.UnitObj(unitindex).IsHQ = False Then
                    'Display offensive and defensive ratios per hex (assuming no roads) at 100% command radius, and 100% action points
                    p = 0 'supply cost of 100 AP offense
                    r = 0 'fuel cost of 100 AP offense
                    s = 0 'supply cost of 100 AP defence
                    u = 0 'fuel cost of 100 AP defence
                    v = 0 'supply cost to move out of the map and back again
                    x = 0 'fuel cost to move out of the map and back again
                    y = 0 'spare carry capacity for supply
                    z = 0 'spare carry capacity for fuel

                    'this is used to get 100% AP attack only but the AP multiplier can be increased up to 10 to increase the seriousness of action
                    n = 10 '10 = 100% attack, 20 = 200% attack
                    'hybrid yet realistic default
                    m = game.HandyFunctionsObj.GetLowestAP(unitindex, False)
                    ' If the unit's lowest AP m is below 100, n = Floor(m / 10) with a floor of 1.
                    ' For example, m = 45 gives n = 4, and m = 5 gives 0, raised to 1. When m is
                    ' 100 or more, n stays 10.
                    If m < 100 Then
                        'rarely would you rarely attack with all AP! 1.51 changed this to 1 not 0
                        n = Math.Floor(m / 10)
                        If n < 1 Then n = 1
                    End If

                    'go through every subf, adding to the ratios 'Attack only costed for 100% AP (averaged)
                    For q = 0 To game.Data.UnitObj(unitindex).SFCount
                        sf = game.Data.UnitObj(unitindex).SFList(q)
                        'twice normal cost for attack
                        p += game.Data.SFTypeObj(game.Data.SFObj(sf).Type).SupplyForAttack * n / 10 * game.Data.SFObj(sf).Qty
                        r += game.Data.SFTypeObj(game.Data.SFObj(sf).Type).FuelForAttack * n * game.Data.SFObj(sf).Qty
                        s += game.Data.SFTypeObj(game.Data.SFObj(sf).Type).SupplyForAttackDef * 2 * game.Data.SFObj(sf).Qty
                        u += game.Data.SFTypeObj(game.Data.SFObj(sf).Type).FuelForAttackDef * 10 * game.Data.SFObj(sf).Qty
                        'twice normal cost to move out of map and back again, in 100% AP. Change so multiplier is 1
                        v += game.Data.SFTypeObj(game.Data.SFObj(sf).Type).SupplyForAttack * 1 * game.Data.SFObj(sf).Qty
                        x += game.Data.SFTypeObj(game.Data.SFObj(sf).Type).FuelForAttack * 10 * game.Data.SFObj(sf).Qty
                        'spare carry capacity
                        y += game.Data.SFTypeObj(game.Data.SFObj(sf).Type).SupplyCarry * game.Data.SFObj(sf).Qty
                        z += game.Data.SFTypeObj(game.Data.SFObj(sf).Type).FuelCarry * game.Data.SFObj(sf).Qty
                    Next q

                    'attack, offensive
                    'modify for 'Suppl Use = 0 when these 'bring AP bonuses'
                    SSMod = 100

                    If v > 0 Then
                        ' SSMod is 100 times the share of v covered by Supply, capped at 100;
                        ' Supply 40 against v 80 gives 50.
                        SSMod = 100 * Math.Min(1, (game.Data.UnitObj(unitindex).Supply / v))
                    Else
                        v = 100
                    End If
                    If game.Data.RuleVar(435) > 0 And x > 0 Then SSMod = SSMod * CInt(100 * Math.Min(1, (game.Data.UnitObj(unitindex).Fuel / x))) / 100
                    ' The percentage in the attack row is whatever GetAverageOffensiveMod returns
                    ' for the unit.
                    SSMod = game.HandyFunctionsObj.GetAverageOffensiveMod(unitindex)
                    tstring = SSMod.ToString & "%"

                    'changed to match odds calcs. Shortage is charged as having 100-(average lack?)%
                    tlistobj.add("100 AP Att. Mod", -1, tstring, "", "", "", -1, Nothing, -1)

                    If s > 0 Then
                        ' This maps supply coverage onto a range from 33 to 100. Supply 50 against
                        ' s 100 gives CInt(33.5), which rounds to even as 34, plus 33, giving 67.
                        SSMod = CInt(67 * Math.Min(1, (game.Data.UnitObj(unitindex).Supply / s))) + 33
                    Else
                        SSMod = 100
                    End If
                    If game.Data.RuleVar(435) > 0 And u > 0 Then SSMod = SSMod * CInt(100 * Math.Min(1, (game.Data.UnitObj(unitindex).Fuel / u))) / 100
                    ' The percentage in the defence row is whatever GetAverageDefensiveMod returns
                    ' for the unit.
                    SSMod = game.HandyFunctionsObj.GetAverageDefensiveMod(unitindex)
                    tstring = SSMod.ToString & "%"

                    tlistobj.add("100 AP Def. Mod", -1, tstring, "", "", "", -1, Nothing, -1)
                End If 'Is HQ

                ' The list is painted once into a bitmap and copied onto g below at the same xoff,
                ' 59 position. Unlike modes 1 to 3, it is not registered through AddSubPart.
                subpart = New ListSubPartClass(tlistobj, 8, 150, -1, game, False, "", False, False, 0, True, 60, False, OwnBitmap, xoff, 59, True, Nothing, 16)
            Else
                'basic supply list without the modifiers
                If game.Data.UnitObj(unitindex).IsHQ = True Then
                    tstring = Trim(Str(game.HandyFunctionsObj.GetRealHQSupplyPts(unitindex)))
                Else
                    tstring = Trim(Str(game.Data.UnitObj(unitindex).Supply))
                End If
                tstring = Trim(Str(game.Data.UnitObj(unitindex).Supply))
                tlistobj.add("Supply Stock", -1, tstring, "", "", "", -1, Nothing, -1)
                If game.Data.UnitObj(unitindex).IsHQ = False Then
                    If game.HandyFunctionsObj.UnitSupplyUse(unitindex, False, -1) > 0 Then
                        prop = (game.Data.UnitObj(unitindex).Supply) / (game.HandyFunctionsObj.UnitSupplyUse(unitindex, False, -1))

                        prop = Math.Round(prop, 1)
                        If prop > 99 Then prop = 99
                        tstring = Trim(Str(prop))

                    Else
                        tstring = ">99" 'GetUnitSupplyRounds cant give an accurate info here as the use will be zero when just massive replacements have arrived or the units sitting still.
                    End If
                    tlistobj.add("Rounds of Stock", -1, tstring, "", "", "", -1, Nothing, -1)
                End If
                ' The stockpile row appears only when per-round use is positive. Its format is
                ' current/max (rounds), with Int truncating; a current of 130, max 200 and use 40
                ' show as 130/200 (3).
                If game.HandyFunctionsObj.GetStockpileUsePerRound(unitindex) > 0 Then
                    tstring = Trim(Str(Int(game.Data.UnitObj(unitindex).StockpileCurrent))) + "/" + game.HandyFunctionsObj.GetMaxStockpile(unitindex).ToString
                    tstring += " ("
                    tstring += Trim(Str(Int(game.Data.UnitObj(unitindex).StockpileCurrent / game.HandyFunctionsObj.GetStockpileUsePerRound(unitindex))))
                    tstring += ")"
                    tlistobj.add("Stockpile", -1, tstring, "", "", "", -1, Nothing, -1)
                End If
                tstring = Trim(Str(game.Data.UnitObj(unitindex).SupplyInReq))
                tlistobj.add("Supply In Req", -1, tstring, "", "", "", -1, Nothing, -1)
                tstring = Trim(Str(game.Data.UnitObj(unitindex).SupplyIn))
                tlistobj.add("Supply In", -1, tstring, "", "", "", -1, Nothing, -1)
                tstring = Trim(Str(game.Data.UnitObj(unitindex).SupplyLost))
                tlistobj.add("Supply Lost", -1, tstring, "", "", "", -1, Nothing, -1)

                If game.Data.UnitObj(unitindex).IsHQ = True Then

                    tstring = Trim(Str(game.Data.UnitObj(unitindex).SupplyReq))
                    tlistobj.add("Supply Out Req", -1, tstring, "", "", "", -1, Nothing, -1)
                    tstring = Trim(Str(game.Data.UnitObj(unitindex).SupplyOut))
                    tlistobj.add("Supply Out", -1, tstring, "", "", "", -1, Nothing, -1)
                End If

                If game.Data.RuleVar(435) > 0 Then
                    If game.HandyFunctionsObj.UnitMaximumFuelReserve(unitindex) > 0 Then
                        tstring = Trim(Str(game.Data.UnitObj(unitindex).Fuel))
                        tlistobj.add("Fuel Stock", -1, tstring, "", "", "", -1, Nothing, -1)
                        tstring = Trim(Str(game.Data.UnitObj(unitindex).FuelRequested))
                        tlistobj.add("Fuel In Req", -1, tstring, "", "", "", -1, Nothing, -1)
                        tstring = Trim(Str(game.Data.UnitObj(unitindex).FuelReceived))
                        tlistobj.add("Fuel In", -1, tstring, "", "", "", -1, Nothing, -1)
                    End If
                End If
                subpart = New ListSubPartClass(tlistobj, 7, 150, -1, game, False, "", False, False, 0, True, 60, False, OwnBitmap, xoff, 59, True, Nothing, 16)
            End If

            ' Column headers sit at y 41 and their lists at y 59.
            DrawTextColouredBradatro(g, "SUPPLY STATS", game.BradatroFont8b, xoff + 7, 41, Color.White, False)
            bm = subpart.Paint()
            DrawSimple(g, bm, xoff, 59)

            tlistobj = New ListClass

            tstring = Trim(Str(game.HandyFunctionsObj.GetPowerPtsAbsolute(unitindex, False, True)))
            tlistobj.add("Power points", -1, tstring, "", "", "", -1, Nothing, -1)
            ' Weight shown is non-sea weight plus excess weight.
            tstring = Trim(Str(game.HandyFunctionsObj.GetUnitNonSeaWeight(unitindex, True) + game.HandyFunctionsObj.GetUnitExcessWeight(unitindex)))
            tlistobj.add("Weight", -1, tstring, "", "", "", -1, Nothing, -1)
            tstring = Trim(Str(game.HandyFunctionsObj.GetUnitStackPts(unitindex)))
            tlistobj.add("Stack points", -1, tstring, "", "", "", -1, Nothing, -1)

            ' Non-HQ units get their HQ's power and the staff modifiers derived from their
            ' superior, hq23.
            If game.Data.UnitObj(unitindex).IsHQ = False Then
                tstring = Trim(Str(game.HandyFunctionsObj.Gethqpow(unitindex, False))) + "%"
                tlistobj.add("HQ Power", -1, tstring, "", "", "", -1, Nothing, -1)


                Dim combatmod As Integer, moralemod As Integer, hq23 As Integer

                hq23 = game.Data.UnitObj(game.EditObj.UnitSelected).HQ
                'combat
                combatmod = game.HandyFunctionsObj.GetStaffPercent(hq23, True, 0, 0)
                moralemod = game.HandyFunctionsObj.GetStaffPercent(hq23, True, 0, 0)
                i = game.HandyFunctionsObj.GetStaffPercent(hq23, False, 0, 0)
                count = game.HandyFunctionsObj.GetStaffPercent(hq23, False, 0, 0)

                'limit reps to 100% maximum
                If combatmod > 100 Then combatmod = 100
                If moralemod > 100 Then moralemod = 100
                If i > 100 Then i = 100
                If count > 100 Then count = 100


                combatmod = combatmod * game.HandyFunctionsObj.GetStaffCombatMod(hq23) * (game.HandyFunctionsObj.Gethqpow(game.EditObj.UnitSelected, False) / 100) 'rec 34.33

                'combat specialists help with supply by passing supply limitations... not well, but a bit
                combatmod = combatmod + i * game.Data.RuleVar(140) * (game.HandyFunctionsObj.Gethqpow(game.EditObj.UnitSelected, False) / 100) 'rec 34.33

                moralemod = moralemod * game.HandyFunctionsObj.GetStaffMoraleMod(hq23) * (game.HandyFunctionsObj.Gethqpow(game.EditObj.UnitSelected, False) / 100) 'rec 34.33
                'morale specialists continue to sort out their troubles at a reduced rate
                moralemod = moralemod + count * game.Data.RuleVar(141) * (game.HandyFunctionsObj.Gethqpow(game.EditObj.UnitSelected, False) / 100) 'rec 34.33

                tstring = Trim(Str(combatmod)) & "%"
                tlistobj.add("HQ Combat mod", -1, tstring, "", "", "", -1, Nothing, -1)
                tstring = Trim(Str(moralemod)) & "%"
                tlistobj.add("HQ Morale mod", -1, tstring, "", "", "", -1, Nothing, -1)

            End If

            ' The subunit count is shown only for units linked to a historical unit, whose
            ' StartSize it reports.
            If game.Data.UnitObj(unitindex).Historical > -1 Then
                tstring = Trim(Str(game.Data.HistoricalUnitObj(game.Data.UnitObj(unitindex).Historical).StartSize))
                tlistobj.add("Div Subunits", -1, tstring, "", "", "", -1, Nothing, -1)
            End If

            ' Naval carry rows appear only when the unit has a navy subformation. Used capacity is
            ' the GetUnitCarryCap result with False minus the result with True.
            If game.HandyFunctionsObj.HasUnitNavySF(unitindex) = True Then
                tstring = Trim(Str(game.HandyFunctionsObj.GetUnitCarryCap(unitindex, 1, False)))
                tlistobj.add("Nav.carry", -1, tstring, "", "", "", -1, Nothing, -1)
                tstring = Trim(Str(game.HandyFunctionsObj.GetUnitCarryCap(unitindex, 1, False) - game.HandyFunctionsObj.GetUnitCarryCap(unitindex, 1, True)))
                tlistobj.add("Nav.carry used ", -1, tstring, "", "", "", -1, Nothing, -1)
            End If

            ' HQ units instead list staff points needed against staff points present.
            If game.Data.UnitObj(unitindex).IsHQ = True Then
                tstring = Trim(Str(game.HandyFunctionsObj.GetStaffNeeded(unitindex)))
                tlistobj.add("Staff pts needed", -1, tstring, "", "", "", -1, Nothing, -1)
                tstring = Trim(Str(game.HandyFunctionsObj.GetStaffPoints(unitindex)))
                tlistobj.add("Staff points", -1, tstring, "", "", "", -1, Nothing, -1)
            End If
            subpart = New ListSubPartClass(tlistobj, 7, 150, -1, game, False, "", False, False, 0, True, 60, False, OwnBitmap, xoff + 175, 59, True, Nothing, 16)

            DrawTextColouredBradatro(g, "   STATS", game.BradatroFont8b, xoff + 7 + 175, 41, Color.White, False)
            bm = subpart.Paint()
            DrawSimple(g, bm, xoff + 175, 59)


            'regime & people
            tlistobj = New ListClass


            tstring = game.Data.RegimeObj(game.Data.UnitObj(unitindex).Regime).Name
            tlistobj.add("Regime", -1, tstring, "", "", "", -1, Nothing, -1)

            tstring = game.Data.PeopleObj(game.HandyFunctionsObj.GetUnitPeople(unitindex)).Name 'rec 25.16
            tlistobj.add("People", -1, tstring, "", "", "", -1, Nothing, -1)


            ' One row is shown, 200 pixels wide, in the third column.
            subpart = New ListSubPartClass(tlistobj, 1, 200, -1, game, False, "", False, False, 0, True, 130, False, OwnBitmap, xoff + 350, 59, True, Nothing, 16)

            DrawTextColouredBradatro(g, "REGIME & PEOPLE", game.BradatroFont8b, xoff + 7 + 350, 41, Color.White, False)
            bm = subpart.Paint()
            DrawSimple(g, bm, xoff + 350, 59)

            'movement details
            tlistobj = New ListClass
            ' Both arrays are indexed by the subformation type's MoveType, so MoveType must lie
            ' from 0 to 99. sfn sums weight and numsf sums carry capacity.
            ReDim numsf(99)
            ReDim sfn(99)
            tlistobj.add("MOVETYPE", -1, "WEIGHT", "CARRY", "", "", -1, Nothing, -1)


            For m = 0 To game.Data.UnitObj(unitindex).SFCount
                i = game.Data.UnitObj(unitindex).SFList(m)
                q = game.Data.SFObj(i).Type
                ' For example, three subformations of weight 5 and carry 2 on move type 1 add 15
                ' to sfn(1) and 6 to numsf(1).
                sfn(game.Data.SFTypeObj(q).MoveType) += game.Data.SFObj(i).Qty * game.Data.SFTypeObj(q).Weight
                numsf(game.Data.SFTypeObj(q).MoveType) += game.Data.SFObj(i).Qty * game.Data.SFTypeObj(q).CarryCap
            Next
            p = 0
            ' Only move types with positive total weight get a row, labelled from TempString at
            ' that index; p counts those rows.
            For m = 0 To 99
                If sfn(m) > 0 Then
                    p += 1
                    tlistobj.add(game.Data.TempString(m), -1, Trim(Str(sfn(m))), Trim(Str(numsf(m))), "", "", -1, Nothing, -1)
                End If
            Next
            ' With no rows the table is not drawn; otherwise it is sized for the header plus at
            ' most three rows.
            If p > 0 Then
                If p > 3 Then p = 3
                subpart = New ListSubPartClass(tlistobj, p + 1, 200, -1, game, False, "", False, False, 0, True, 100, False, OwnBitmap, xoff + 350, 123, True, Nothing, 16)


                DrawTextColouredBradatro(g, "MOVEMENT DETAILS", game.BradatroFont8b, xoff + 7 + 350, 105, Color.White, False)
                bm = subpart.Paint()
                DrawSimple(g, bm, xoff + 350, 123)
            End If
        ElseIf game.EditObj.SetSubViewMode = 1 Then


            'current
            rlistobj = New ListClass
            rlistobj.add("REPLACEMENT TYPE", -1, "REQ", "IN", "RET", "D-RET", -1, Nothing, -1)
            For m = 0 To game.Data.PeopleCounter
                For n = 0 To game.Data.ReinfCounter
                    q = 0 : r = 0 : s = 0 : u = 0 : y = 0 : z = 0 'out,ret,destr,delreq,delin
                    ' Row label is the replacement type name with the first three letters of the
                    ' people name.
                    tstring = game.Data.ReinfName(n) + " (" + Left(game.Data.PeopleObj(m).Name, 3) + ")"

                    For i = 0 To game.Data.UnitObj(unitindex).LogCounter
                        If game.Data.UnitObj(unitindex).LogData1(i) = n And game.Data.UnitObj(unitindex).LogData2(i) = m Then
                            If game.Data.UnitObj(unitindex).LogType(i) = 1 Then q += game.Data.UnitObj(unitindex).LogData3(i) * game.Data.ReinfRatio(n)
                            If game.Data.UnitObj(unitindex).LogType(i) = 2 Then r += game.Data.UnitObj(unitindex).LogData3(i) * game.Data.ReinfRatio(n)
                            If game.Data.UnitObj(unitindex).LogType(i) = 3 Then s += game.Data.UnitObj(unitindex).LogData3(i) * game.Data.ReinfRatio(n)
                            If game.Data.UnitObj(unitindex).LogType(i) = 4 Then u += game.Data.UnitObj(unitindex).LogData3(i) * game.Data.ReinfRatio(n)
                            If game.Data.UnitObj(unitindex).LogType(i) = 9 Then y += game.Data.UnitObj(unitindex).LogData3(i) * game.Data.ReinfRatio(n)
                            If game.Data.UnitObj(unitindex).LogType(i) = 10 Then z += game.Data.UnitObj(unitindex).LogData3(i) * game.Data.ReinfRatio(n)
                        End If
                    Next
                    ' A row is added only when a summed value is positive. REQ shows q with y in
                    ' parentheses, then r, s and u fill IN, RET and D-RET.
                    If q > 0 Or r > 0 Or s > 0 Or u > 0 Or y > 0 Then



                        rlistobj.add(tstring, -1, q.ToString + "(" + y.ToString + ")", r.ToString, s.ToString, u.ToString, -1, Nothing, -1)

                    End If

                Next
            Next
            ' The list is registered as a sub-part over a 540x144 area, and its id is kept in
            ' rlistid.
            rlistid = AddSubPart(New ListSubPartClass(rlistobj, 8, 540, -1, game, False, "", False, False, 0, True, 360, False, OwnBitmap, xoff, 59, True, Nothing, 16), xoff, 59, 540, 144, 0)
            DrawTextColouredBradatro(g, "REPLACEMENTS REQUESTED", game.BradatroFont8b, xoff + 7, 41, Color.White, False)

        ElseIf game.EditObj.SetSubViewMode = 2 Then

            'Delivered List
            rlist2obj = New ListClass
            rlist2obj.add("REPLACEMENT TYPE", -1, "REQ", "OUT", "D-OUT", "RET", -1, Nothing, -1)
            For m = 0 To game.Data.PeopleCounter
                For n = 0 To game.Data.ReinfCounter
                    q = 0 : r = 0 : s = 0 : u = 0 'used,req,received,retire
                    tstring = game.Data.ReinfName(n) + " (" + Left(game.Data.PeopleObj(m).Name, 3) + ")"
                    For i = 0 To game.Data.UnitObj(unitindex).LogCounter
                        If game.Data.UnitObj(unitindex).LogData1(i) = n And game.Data.UnitObj(unitindex).LogData2(i) = m Then
                            If game.Data.UnitObj(unitindex).LogType(i) = 5 Then q += game.Data.UnitObj(unitindex).LogData3(i) * game.Data.ReinfRatio(n)
                            If game.Data.UnitObj(unitindex).LogType(i) = 6 Then r += game.Data.UnitObj(unitindex).LogData3(i) * game.Data.ReinfRatio(n)
                            If game.Data.UnitObj(unitindex).LogType(i) = 7 Then s += game.Data.UnitObj(unitindex).LogData3(i) * game.Data.ReinfRatio(n)
                            If game.Data.UnitObj(unitindex).LogType(i) = 8 Then u += game.Data.UnitObj(unitindex).LogData3(i) * game.Data.ReinfRatio(n)
                        End If
                    Next
                    If q > 0 Or r > 0 Or s > 0 Or u > 0 Then
                        rlist2obj.add(tstring, -1, q.ToString, r.ToString, s.ToString, u.ToString, -1, Nothing, -1)
                    End If
                Next
            Next
            ' The sent list is registered like the requested one, with its id kept in rlist2id.
            rlist2id = AddSubPart(New ListSubPartClass(rlist2obj, 8, 540, -1, game, False, "", False, False, 0, True, 360, False, OwnBitmap, xoff, 59, True, Nothing, 16), xoff, 59, 540, 144, 0)
            DrawTextColouredBradatro(g, "REPLACEMENTS SENT", game.BradatroFont8b, xoff + 7, 41, Color.White, False)
        ElseIf game.EditObj.SetSubViewMode = 3 Then
            ' Item types come from the string list whose ID is RuleVar(404); GetStringListByID
            ' turns that into an index into StringListObj.
            itemtype = game.Data.RuleVar(404)
            i = game.HandyFunctionsObj.GetStringListByID(itemtype)
            rlist4obj = New ListClass
            rlist4obj.add("ITEM TYPE", -1, "PRESENT", "ZONE REQ", "ZONE DELIVER", "CONSUMED", -1, Nothing, -1)
            ' The loop runs from 0 to Length inclusive, and each row's number nr is the numeric
            ' value of column 0.
            For m = 0 To game.Data.StringListObj(i).Length
                nr = Val(game.Data.StringListObj(i).Data(m, 0))
                ' A unit with no item list gets an empty ItemList here, which changes the unit's
                ' data as a side effect of drawing.
                If IsNothing(game.Data.UnitObj(unitindex).items) Then
                    game.Data.UnitObj(unitindex).items = New ItemList
                End If
                ' FindNr gives the item's index or -1; a missing item counts as 0 present.
                v = game.Data.UnitObj(unitindex).items.list.FindNr(nr, -1, -1, -1, -1, -1)
                p = 0
                If v > -1 Then
                    p = game.Data.UnitObj(unitindex).items.list.Weight(v)
                End If
                Dim received As Integer = 0
                Dim reqd As Integer = 0
                ' Log type 101 adds to delivered and 102 to requested, for entries whose LogData1
                ' is the item number.
                For e = 0 To game.Data.UnitObj(unitindex).LogCounter
                    If game.Data.UnitObj(unitindex).LogType(e) = 101 And game.Data.UnitObj(unitindex).LogData1(e) = nr Then received += game.Data.UnitObj(unitindex).LogData3(e)
                    If game.Data.UnitObj(unitindex).LogType(e) = 102 And game.Data.UnitObj(unitindex).LogData1(e) = nr Then reqd += game.Data.UnitObj(unitindex).LogData3(e)
                Next
                ' The item name is read with GetData(0, nr, 1).
                tstring = game.Data.StringListObj(i).GetData(0, nr, 1)
                ' These fill the columns PRESENT with the held weight, ZONE REQ with requested,
                ' ZONE DELIVER with received, and CONSUMED always with 0. The values pass through
                ' strings back into Integer variables.
                q = p.ToString
                s = received.ToString
                r = reqd.ToString
                u = 0
                ' Items with all columns at zero get no row.
                If q > 0 Or r > 0 Or s > 0 Or u > 0 Then
                    rlist4obj.add(tstring, -1, q.ToString, r.ToString, s.ToString, u.ToString, -1, Nothing, -1)
                End If
            Next
            ' The items list is widened by xoff2, and its id is kept in rlist4id.
            rlist4id = AddSubPart(New ListSubPartClass(rlist4obj, 8, 540 + xoff2, -1, game, False, "", False, False, 0, True, 360 + xoff2, False, OwnBitmap, xoff, 59, True, Nothing, 16), xoff, 59, 540 + xoff2, 144, 0)
            DrawTextColouredBradatro(g, "ITEMS", game.BradatroFont8b, xoff + 7, 41, Color.White, False)
        End If

200: 'don't update
    End Sub
End Class
