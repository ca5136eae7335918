' Paints the detail tab of the selected unit's panel onto a Graphics surface: a framed gradient
' block, a row of tab buttons, and a body chosen by game.EditObj.SetSubViewMode. Which tabs appear
' depends on rule variables 337 and 403 and, for the sent-out tab, on whether the unit is an HQ.
' Each tab registers a 182 by 24 mouse region with a code from 101 to 104. The body is drawn only
' for the player's own or allied units, or when fog of war is off. Mode 0 builds several ListClass
' tables and paints them straight into g through ListSubPartClass, while modes 1 to 3 build log or
' item tables and register them with AddSubPart, keeping the ids in rlistid, rlist2id and
' rlist4id.
Imports System.Math

Partial Public Class PlayExtraWindowClass2
    Inherits WindowClass

    ''' <summary>
    ''' Reads the unit index from game.EditObj.UnitSelected, so that must be a valid index into
    ''' game.Data.UnitObj before the call. Apart from drawing, the only state it writes is the rlist
    ''' fields, the sub part ids, and an empty items list on a unit that had none.
    ''' </summary>
    Public Sub DetailTab1280(ByVal g As Graphics)
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim z As Integer
        Dim name As String
        Dim values As String
        Dim othervalues As String

        Dim sf As Integer

        Dim text As String
        Dim letterpos As Integer
        Dim pictureid As Integer

        Dim statsub As ListSubPartClass

        Dim stringlistid As Integer
        Dim tempi As Integer
        Dim tempr As Integer
        Dim tempstockpile As Integer
        Dim tempAPval As Integer
        Dim tempDPval As Integer
        Dim tempother As Integer
        Dim tempround As Single

        Dim tempbmp As Bitmap

        Dim movetypearray As Integer()
        Dim movetypecaps As Integer()

        Dim apmod As Integer

        Dim tdefsupplytemp As Integer
        Dim tdeffueltemp As Integer
        Dim tapsupplytemp As Integer
        Dim tapfueltemp As Integer

        Dim matrixy As Integer

        Dim hqnr As Integer
        Dim tempstaffcombat As Integer
        Dim tempstaffmorale As Integer

        Dim statlistobj As ListClass

        Dim itemstringmatch As Single
        Dim theitem As Integer
        Dim theweight As Integer
        Dim theitemid As Integer
        Dim tempgetgain As Integer
        Dim tempgetdest As Integer

        ' tempsize receives each MeasureString result so that tab captions can be centred.
        Dim tempsize As SizeF = New SizeF
        ' In EmpireStyle the background block and the item table are widened by 128 pixels.
        Dim tempaddition As Integer = 0
        If game.EmpireStyle Then tempaddition = 128
        Dim proddog As Integer

        Dim unitnr As Integer
        unitnr = game.EditObj.UnitSelected

        Dim visres As Coordinate


        ' proddog is the left x of the whole panel. Every tab and table position is an offset from
        ' it, and it moves right by 16 at the start of the body.
        proddog = 650
        ' The gradient block is 175 high and the frame is drawn 174 high over it, both 580 wide
        ' plus the EmpireStyle addition.
        DrawMod.DrawBlockGradient2(g, proddog, 35, 580 + tempaddition, 175, game.BradatroCol1, game.BradatroCol2)
        DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, proddog, 35, 580 + tempaddition, 174, -1, -1)

        ' All four branches place the same tabs at offsets 0, 170, 340 and 510 from proddog + 20.
        ' Only the tab that matches the mode is drawn with DrawSimple; the others go through Draw
        ' with the -0.1 arguments. Because each tab is 182 wide, neighbours overlap by 12 pixels.
        ' In every branch the matching tab is drawn and registered last, so it sits on top of that
        ' overlap.
        If game.EditObj.SetSubViewMode = 3 Then
            tempbmp = BitmapStore.GetBitmap(game.MARCLARGETAB, 0)

            DrawMod.Draw(g, tempbmp, proddog + 20, 11, -0.1, -0.1, -0.1, 1)
            text = "BASIC DETAIL"
            tempsize = g.MeasureString(text, game.BradatroFont16)
            ' Centres the caption 91 pixels into the tab. For example, a caption 80 wide gives 650
            ' + 20 + 91 - 40 = 721, and the Single result is rounded when stored in the Integer.
            letterpos = proddog + 20 + 91 - tempsize.Width / 2
            pictureid = 11

            DrawMod.DrawTextColouredBradatro(g, text, game.BradatroFont16, letterpos, pictureid + 4, Color.White, False)
            AddMouse(New Rectangle(proddog + 20, pictureid, 182, 24), "", "Click to inspect basic details like supply and carry statistics.", 101, -1)

            ' The received tab needs rule variable 337 to be positive, and the sent-out tab is
            ' nested inside the same test, so it never shows without the received tab.
            If game.Data.RuleVar(337) > 0 Then
                tempbmp = BitmapStore.GetBitmap(game.MARCLARGETAB, 0)
                DrawMod.Draw(g, tempbmp, proddog + 20 + 170, 11, -0.1, -0.1, -0.1, 1)
                text = "REPL RECEIVED"
                tempsize = g.MeasureString(text, game.BradatroFont16)
                letterpos = proddog + 20 + 170 + 91 - tempsize.Width / 2
                pictureid = 11

                DrawMod.DrawTextColouredBradatro(g, text, game.BradatroFont16, letterpos, pictureid + 4, Color.White, False)
                AddMouse(New Rectangle(proddog + 20 + 170, pictureid, 182, 24), "", "Click to inspect the replacement logs.", 102, -1)

                ' And binds tighter than Or, so this reads (IsHQ and rule 887 = 0) or (IsHQ and
                ' rule 887 = 1 and HQ = -1). Under rule 887 = 1, an HQ that itself has a parent HQ
                ' gets no sent-out tab. With any other value of rule 887, no unit gets one.
                If game.Data.UnitObj(unitnr).IsHQ And game.Data.RuleVar(887) = 0 Or game.Data.UnitObj(unitnr).IsHQ And game.Data.RuleVar(887) = 1 And game.Data.UnitObj(unitnr).HQ = -1 Then
                    tempbmp = BitmapStore.GetBitmap(game.MARCLARGETAB, 0)
                    DrawMod.Draw(g, tempbmp, proddog + 20 + 340, 11, -0.1, -0.1, -0.1, 1)
                    text = "REPL SENT OUT"
                    tempsize = g.MeasureString(text, game.BradatroFont16)
                    letterpos = proddog + 20 + 340 + 91 - tempsize.Width / 2
                    pictureid = 11

                    DrawMod.DrawTextColouredBradatro(g, text, game.BradatroFont16, letterpos, pictureid + 4, Color.White, False)
                    AddMouse(New Rectangle(proddog + 20 + 340, pictureid, 182, 24), "", "Click to inspect the replacement logs.", 103, -1)

                End If
            End If
            ' The items tab at offset 510 depends only on rule variable 403 being positive,
            ' independent of the replacement rules.
            If game.Data.RuleVar(403) > 0 Then
                tempbmp = BitmapStore.GetBitmap(game.MARCLARGETAB, 0)
                DrawMod.DrawSimple(g, tempbmp, proddog + 20 + 510, 11)
                text = "ITEMS"
                tempsize = g.MeasureString(text, game.BradatroFont16)
                letterpos = proddog + 20 + 510 + 91 - tempsize.Width / 2
                pictureid = 11

                DrawMod.DrawTextColouredBradatro(g, text, game.BradatroFont16, letterpos, pictureid + 4, Color.White, False)
                AddMouse(New Rectangle(proddog + 20 + 510, pictureid, 182, 24), "", "Click to inspect the items and item logs.", 104, -1)
            End If

        ElseIf game.EditObj.SetSubViewMode = 2 Then

            ' ITEMS is drawn first here so that the selected REPL SENT OUT tab, drawn last in this
            ' branch, overlaps it.
            If game.Data.RuleVar(403) > 0 Then
                tempbmp = BitmapStore.GetBitmap(game.MARCLARGETAB, 0)
                DrawMod.Draw(g, tempbmp, proddog + 20 + 510, 11, -0.1, -0.1, -0.1, 1)
                text = "ITEMS"
                tempsize = g.MeasureString(text, game.BradatroFont16)
                letterpos = proddog + 20 + 510 + 91 - tempsize.Width / 2
                pictureid = 11

                DrawMod.DrawTextColouredBradatro(g, text, game.BradatroFont16, letterpos, pictureid + 4, Color.White, False)
                AddMouse(New Rectangle(proddog + 20 + 510, pictureid, 182, 24), "", "Click to inspect the items and item logs.", 104, -1)
            End If

            tempbmp = BitmapStore.GetBitmap(game.MARCLARGETAB, 0)

            DrawMod.Draw(g, tempbmp, proddog + 20, 11, -0.1, -0.1, -0.1, 1)
            text = "BASIC DETAIL"
            tempsize = g.MeasureString(text, game.BradatroFont16)
            letterpos = proddog + 20 + 91 - tempsize.Width / 2
            pictureid = 11

            DrawMod.DrawTextColouredBradatro(g, text, game.BradatroFont16, letterpos, pictureid + 4, Color.White, False)
            AddMouse(New Rectangle(proddog + 20, pictureid, 182, 24), "", "Click to inspect basic details like supply and carry statistics.", 101, -1)

            If game.Data.RuleVar(337) > 0 Then
                tempbmp = BitmapStore.GetBitmap(game.MARCLARGETAB, 0)
                DrawMod.Draw(g, tempbmp, proddog + 20 + 170, 11, -0.1, -0.1, -0.1, 1)
                text = "REPL RECEIVED"
                tempsize = g.MeasureString(text, game.BradatroFont16)
                letterpos = proddog + 20 + 170 + 91 - tempsize.Width / 2
                pictureid = 11

                DrawMod.DrawTextColouredBradatro(g, text, game.BradatroFont16, letterpos, pictureid + 4, Color.White, False)
                AddMouse(New Rectangle(proddog + 20 + 170, pictureid, 182, 24), "", "Click to inspect the replacement logs.", 102, -1)

                If game.Data.UnitObj(unitnr).IsHQ And game.Data.RuleVar(887) = 0 Or game.Data.UnitObj(unitnr).IsHQ And game.Data.RuleVar(887) = 1 And game.Data.UnitObj(unitnr).HQ = -1 Then
                    tempbmp = BitmapStore.GetBitmap(game.MARCLARGETAB, 0)
                    DrawMod.DrawSimple(g, tempbmp, proddog + 20 + 340, 11)
                    text = "REPL SENT OUT"
                    tempsize = g.MeasureString(text, game.BradatroFont16)
                    letterpos = proddog + 20 + 340 + 91 - tempsize.Width / 2
                    pictureid = 11

                    DrawMod.DrawTextColouredBradatro(g, text, game.BradatroFont16, letterpos, pictureid + 4, Color.White, False)
                    AddMouse(New Rectangle(proddog + 20 + 340, pictureid, 182, 24), "", "Click to inspect the replacement logs.", 103, -1)

                End If
            End If

        ElseIf game.EditObj.SetSubViewMode = 1 Then
            ' In mode 1 the sent-out tab is drawn before REPL RECEIVED so that the selected
            ' received tab ends up on top.
            If game.Data.RuleVar(403) > 0 Then
                tempbmp = BitmapStore.GetBitmap(game.MARCLARGETAB, 0)
                DrawMod.Draw(g, tempbmp, proddog + 20 + 510, 11, -0.1, -0.1, -0.1, 1)
                text = "ITEMS"
                tempsize = g.MeasureString(text, game.BradatroFont16)
                letterpos = proddog + 20 + 510 + 91 - tempsize.Width / 2
                pictureid = 11

                DrawMod.DrawTextColouredBradatro(g, text, game.BradatroFont16, letterpos, pictureid + 4, Color.White, False)
                AddMouse(New Rectangle(proddog + 20 + 510, pictureid, 182, 24), "", "Click to inspect the items and item logs.", 104, -1)
            End If

            tempbmp = BitmapStore.GetBitmap(game.MARCLARGETAB, 0)

            DrawMod.Draw(g, tempbmp, proddog + 20, 11, -0.1, -0.1, -0.1, 1)
            text = "BASIC DETAIL"
            tempsize = g.MeasureString(text, game.BradatroFont16)
            letterpos = proddog + 20 + 91 - tempsize.Width / 2
            pictureid = 11

            DrawMod.DrawTextColouredBradatro(g, text, game.BradatroFont16, letterpos, pictureid + 4, Color.White, False)
            AddMouse(New Rectangle(proddog + 20, pictureid, 182, 24), "", "Click to inspect basic details like supply and carry statistics.", 101, -1)


            If game.Data.RuleVar(337) > 0 Then
                If game.Data.UnitObj(unitnr).IsHQ And game.Data.RuleVar(887) = 0 Or game.Data.UnitObj(unitnr).IsHQ And game.Data.RuleVar(887) = 1 And game.Data.UnitObj(unitnr).HQ = -1 Then
                    tempbmp = BitmapStore.GetBitmap(game.MARCLARGETAB, 0)
                    DrawMod.Draw(g, tempbmp, proddog + 20 + 340, 11, -0.1, -0.1, -0.1, 1)
                    text = "REPL SENT OUT"
                    tempsize = g.MeasureString(text, game.BradatroFont16)
                    letterpos = proddog + 20 + 340 + 91 - tempsize.Width / 2
                    pictureid = 11

                    DrawMod.DrawTextColouredBradatro(g, text, game.BradatroFont16, letterpos, pictureid + 4, Color.White, False)
                    AddMouse(New Rectangle(proddog + 20 + 340, pictureid, 182, 24), "", "Click to inspect the replacement logs.", 103, -1)

                End If

                tempbmp = BitmapStore.GetBitmap(game.MARCLARGETAB, 0)
                DrawMod.DrawSimple(g, tempbmp, proddog + 20 + 170, 11)
                text = "REPL RECEIVED"
                tempsize = g.MeasureString(text, game.BradatroFont16)
                letterpos = proddog + 20 + 170 + 91 - tempsize.Width / 2
                pictureid = 11

                DrawMod.DrawTextColouredBradatro(g, text, game.BradatroFont16, letterpos, pictureid + 4, Color.White, False)
                AddMouse(New Rectangle(proddog + 20 + 170, pictureid, 182, 24), "", "Click to inspect the replacement logs.", 102, -1)
            End If
        ElseIf game.EditObj.SetSubViewMode = 0 Then
            ' In mode 0 every other tab is drawn first and BASIC DETAIL last, keeping the selected
            ' tab on top.
            If game.Data.RuleVar(403) > 0 Then
                tempbmp = BitmapStore.GetBitmap(game.MARCLARGETAB, 0)
                DrawMod.Draw(g, tempbmp, proddog + 20 + 510, 11, -0.1, -0.1, -0.1, 1)
                text = "ITEMS"
                tempsize = g.MeasureString(text, game.BradatroFont16)
                letterpos = proddog + 20 + 510 + 91 - tempsize.Width / 2
                pictureid = 11

                DrawMod.DrawTextColouredBradatro(g, text, game.BradatroFont16, letterpos, pictureid + 4, Color.White, False)
                AddMouse(New Rectangle(proddog + 20 + 510, pictureid, 182, 24), "", "Click to inspect the items and item logs.", 104, -1)
            End If

            If game.Data.RuleVar(337) > 0 Then
                If game.Data.UnitObj(unitnr).IsHQ And game.Data.RuleVar(887) = 0 Or game.Data.UnitObj(unitnr).IsHQ And game.Data.RuleVar(887) = 1 And game.Data.UnitObj(unitnr).HQ = -1 Then
                    tempbmp = BitmapStore.GetBitmap(game.MARCLARGETAB, 0)
                    DrawMod.Draw(g, tempbmp, proddog + 20 + 340, 11, -0.1, -0.1, -0.1, 1)
                    text = "REPL SENT OUT"
                    tempsize = g.MeasureString(text, game.BradatroFont16)
                    letterpos = proddog + 20 + 340 + 91 - tempsize.Width / 2
                    pictureid = 11

                    DrawMod.DrawTextColouredBradatro(g, text, game.BradatroFont16, letterpos, pictureid + 4, Color.White, False)
                    AddMouse(New Rectangle(proddog + 20 + 340, pictureid, 182, 24), "", "Click to inspect the replacement logs.", 103, -1)

                End If

                tempbmp = BitmapStore.GetBitmap(game.MARCLARGETAB, 0)
                DrawMod.Draw(g, tempbmp, proddog + 20 + 170, 11, -0.1, -0.1, -0.1, 1)
                text = "REPL RECEIVED"
                tempsize = g.MeasureString(text, game.BradatroFont16)
                letterpos = proddog + 20 + 170 + 91 - tempsize.Width / 2
                pictureid = 11

                DrawMod.DrawTextColouredBradatro(g, text, game.BradatroFont16, letterpos, pictureid + 4, Color.White, False)
                AddMouse(New Rectangle(proddog + 20 + 170, pictureid, 182, 24), "", "Click to inspect the replacement logs.", 102, -1)

            End If
            tempbmp = BitmapStore.GetBitmap(game.MARCLARGETAB, 0)

            DrawMod.DrawSimple(g, tempbmp, proddog + 20, 11)
            text = "BASIC DETAIL"
            tempsize = g.MeasureString(text, game.BradatroFont16)
            letterpos = proddog + 20 + 91 - tempsize.Width / 2
            pictureid = 11

            DrawMod.DrawTextColouredBradatro(g, text, game.BradatroFont16, letterpos, pictureid + 4, Color.White, False)
            AddMouse(New Rectangle(proddog + 20, pictureid, 182, 24), "", "Click to inspect basic details like supply and carry statistics.", 101, -1)

        End If


        ' Re-reads the selection; it is the same value loaded at the start, since nothing in
        ' between changes it.
        unitnr = game.EditObj.UnitSelected

        ' visres.x is set to 3 for the player's own units, on round 0, or when fog of war is off.
        ' Any other unit takes the result of GetReconMinusHide for the current turn's regime.
        If game.Data.UnitObj(unitnr).Regime = game.Data.Turn Or game.Data.Round = 0 Or game.Data.FOWOn = False Then
            visres.x = 3
        Else
            visres = game.HandyFunctionsObj.GetReconMinusHide(unitnr, game.Data.Turn, False)
        End If

        ' The body tables start 16 pixels right of the tab row's base x.
        proddog += 16
        ' For a foreign unit under fog of war the method ends after the tabs, leaving the body
        ' empty.
        If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.UnitObj(unitnr).Regime, game.Data.Turn, False) = True Or game.Data.FOWOn = False Then
            If game.EditObj.SetSubViewMode = 0 Then

                ' One ListClass is built per table and replaced before the next one, so each
                ' ListSubPartClass gets its own rows.
                statlistobj = New ListClass
                ' A positive rule 434 selects the compact layout with stock/capacity fractions and
                ' attack and defence modifiers. Otherwise separate requested, received and lost
                ' rows are listed along with a stockpile row.
                If game.Data.RuleVar(434) > 0 Then
                    If game.Data.UnitObj(unitnr).IsHQ = True Then
                        values = Trim(Str(game.HandyFunctionsObj.GetRealHQSupplyPts(unitnr)))
                    Else
                        values = Trim(Str(game.Data.UnitObj(unitnr).Supply))
                    End If

                    values = Trim(Str(game.Data.UnitObj(unitnr).Supply))
                    ' The capacity comes from UnitSupplyStore with -1 as its second argument. Str
                    ' puts a leading space before non-negative numbers, which is why every value
                    ' is passed through Trim.
                    othervalues = Trim(Str(game.HandyFunctionsObj.UnitSupplyStore(unitnr, -1)))

                    statlistobj.add("Supply Stock", -1, values & "/" & othervalues, "", "", "", -1, Nothing, -1)

                    If game.Data.UnitObj(unitnr).IsHQ = False Then
                        ' Rounds of upkeep is stock divided by per-round use, rounded to one
                        ' decimal and capped at 99. For example, supply 250 and use 30 give 8.333,
                        ' shown as 8.3. Zero use shows ">99" and so never divides by zero.
                        If game.HandyFunctionsObj.UnitSupplyUse(unitnr, False, -1) > 0 Then
                            tempround = game.Data.UnitObj(unitnr).Supply / game.HandyFunctionsObj.UnitSupplyUse(unitnr, False, -1)
                            tempround = Math.Round(tempround, 1)
                            If tempround > 99 Then tempround = 99
                            values = Trim(Str(tempround))
                        Else
                            values = ">99"
                        End If

                        statlistobj.add("Rounds of Upkeep", -1, values, "", "", "", -1, Nothing, -1)
                    End If
                    ' Shows received and required supply as "in/req".
                    values = Trim(Str(game.Data.UnitObj(unitnr).SupplyIn)) & "/" & Trim(Str(game.Data.UnitObj(unitnr).SupplyInReq))

                    statlistobj.add("Supply In/Req", -1, values, "", "", "", -1, Nothing, -1)
                    ' Only HQs show supply sent out to their subordinates against what was
                    ' required of them.
                    If game.Data.UnitObj(unitnr).IsHQ = True Then
                        values = Trim(Str(game.Data.UnitObj(unitnr).SupplyOut)) & "/" & Trim(Str(game.Data.UnitObj(unitnr).SupplyReq))
                        statlistobj.add("Supply Out/Req", -1, values, "", "", "", -1, Nothing, -1)
                    End If

                    ' Fuel rows need rule variable 435 to be positive and a positive maximum fuel
                    ' reserve for the unit. Units that carry no fuel get no fuel rows.
                    If game.Data.RuleVar(435) > 0 Then
                        If game.HandyFunctionsObj.UnitMaximumFuelReserve(unitnr) > 0 Then
                            values = Trim(Str(game.Data.UnitObj(unitnr).Fuel))
                            othervalues = Trim(Str(game.HandyFunctionsObj.UnitMaximumFuelReserve(unitnr)))
                            statlistobj.add("Fuel Stock", -1, values & "/" & othervalues, "", "", "", -1, Nothing, -1)

                            values = Trim(Str(game.Data.UnitObj(unitnr).FuelReceived)) & "/" & Trim(Str(game.Data.UnitObj(unitnr).FuelRequested))
                            statlistobj.add("Fuel In/Req", -1, values, "", "", "", -1, Nothing, -1)
                        End If
                    End If

                    ' Rule variable 462 adds the supply and fuel received from a supply base as
                    ' two plain values.
                    If game.Data.RuleVar(462) > 0 Then
                        values = Trim(Str(game.Data.UnitObj(unitnr).supplyBaseSupplyIn))
                        statlistobj.add("SupBase Supply", -1, values, "", "", "", -1, Nothing, -1)

                        values = Trim(Str(game.Data.UnitObj(unitnr).supplyBaseFuelIn))
                        statlistobj.add("SupBase Fuel", -1, values, "", "", "", -1, Nothing, -1)

                    End If

                    'below is for stats on attack power:
                    If game.Data.UnitObj(unitnr).IsHQ = False Then
                        ' These accumulators are reset here because they are reused later in the
                        ' method as unrelated counters.
                        tempi = 0
                        tempr = 0
                        tempstockpile = 0
                        tempDPval = 0
                        tdefsupplytemp = 0
                        tdeffueltemp = 0
                        tapsupplytemp = 0
                        tapfueltemp = 0

                        ' matrixy scales the attack supply cost by the unit's lowest AP. It is 10
                        ' at 100 AP or more, and otherwise floor(AP / 10) with a floor of 1. For
                        ' example, lowest AP 45 gives 4, and lowest AP 5 gives 0, which is raised
                        ' to 1.
                        matrixy = 10
                        apmod = game.HandyFunctionsObj.GetLowestAp(unitnr, False)
                        If apmod < 100 Then
                            matrixy = Math.Floor(apmod / 10)
                            If matrixy < 1 Then matrixy = 1
                        End If
                        ' The loop runs to SFCount inclusive, so SFCount is treated as the last
                        ' index of SFList. Every / here yields a Double, which is rounded back to
                        ' Integer on each +=. For example, SupplyForAttack 3, matrixy 4 and
                        ' quantity 5 add 3 * 4 / 10 * 5 = 6 to tempi.
                        For i = 0 To game.Data.UnitObj(unitnr).SFCount
                            k = game.Data.UnitObj(unitnr).SFList(i)

                            tempi += game.Data.SFTypeObj(game.Data.SFObj(k).Type).SupplyForAttack * matrixy / 10 * game.Data.SFObj(k).Qty
                            tempr += game.Data.SFTypeObj(game.Data.SFObj(k).Type).FuelForAttack * matrixy * game.Data.SFObj(k).Qty
                            tempstockpile += game.Data.SFTypeObj(game.Data.SFObj(k).Type).SupplyForAttackDef * 2 * game.Data.SFObj(k).Qty
                            tempDPval += game.Data.SFTypeObj(game.Data.SFObj(k).Type).FuelForAttackDef * 10 * game.Data.SFObj(k).Qty
                            tdefsupplytemp += game.Data.SFTypeObj(game.Data.SFObj(k).Type).SupplyForAttack * 1 * game.Data.SFObj(k).Qty
                            tdeffueltemp += game.Data.SFTypeObj(game.Data.SFObj(k).Type).FuelForAttack * 10 * game.Data.SFObj(k).Qty
                            tapsupplytemp += game.Data.SFTypeObj(game.Data.SFObj(k).Type).SupplyCarry * game.Data.SFObj(k).Qty
                            tapfueltemp += game.Data.SFTypeObj(game.Data.SFObj(k).Type).FuelCarry * game.Data.SFObj(k).Qty
                        Next i
                        tempAPval = 100
                        ' Expresses stock as a percentage of the summed attack supply need, capped
                        ' at 100. For example, supply 30 against a need of 60 gives 50.
                        If tdefsupplytemp > 0 Then
                            tempAPval = 100 * Min(1, game.Data.UnitObj(unitnr).Supply / tdefsupplytemp)
                        Else
                            tdefsupplytemp = 100
                        End If

                        If game.Data.RuleVar(435) > 0 And tdeffueltemp > 0 Then
                            ' The fuel ratio is turned into a whole percent by CInt before it
                            ' scales the supply percentage.
                            tempAPval = tempAPval * CInt(100 * Min(1, game.Data.UnitObj(unitnr).Fuel / tdeffueltemp)) / 100
                        End If

                        ' The percentage shown in the row is the result of
                        ' GetAverageOffensiveMod_SupplyOnly with both flags True.
                        tempAPval = game.HandyFunctionsObj.GetAverageOffensiveMod_SupplyOnly(unitnr, True, True)

                        values = tempAPval.ToString & "%"
                        statlistobj.add("100 AP Att. Mod", -1, values, "", "", "", -1, Nothing, -1)


                        ' This form gives 33 as a floor and scales the other 67 by stock over
                        ' need. For example, supply 50 against a need of 100 gives CInt(33.5) =
                        ' 34, since banker's rounding picks the even value, so 34 + 33 = 67. No
                        ' need at all gives 100.
                        If tempstockpile > 0 Then
                            tempAPval = CInt(67 * Min(1, game.Data.UnitObj(unitnr).Supply / tempstockpile)) + 33
                        Else
                            tempAPval = 100
                        End If
                        If game.Data.RuleVar(435) > 0 And tempDPval > 0 Then
                            tempAPval = tempAPval * CInt(100 * Min(1, game.Data.UnitObj(unitnr).Fuel / tempDPval)) / 100
                        End If

                        ' The defence row shows the result of GetAverageDefensiveMod_SupplyOnly.
                        tempAPval = game.HandyFunctionsObj.GetAverageDefensiveMod_SupplyOnly(unitnr)

                        values = tempAPval.ToString & "%"
                        statlistobj.add("100 AP Def. Mod", -1, values, "", "", "", -1, Nothing, -1)

                    End If

                    ' The table is built against OwnBitmap at (proddog, 59), the same point where
                    ' its painted bitmap is drawn later. It is not registered through AddSubPart,
                    ' unlike the tables of modes 1 to 3.
                    statsub = New ListSubPartClass(statlistobj, 8, 150, -1, game, False, "", False, False, 0, True, 60, False, OwnBitmap, proddog, 59, True, Nothing, 16)

                Else

                    If game.Data.UnitObj(unitnr).IsHQ = True Then
                        values = Trim(Str(game.HandyFunctionsObj.GetRealHQSupplyPts(unitnr)))
                    Else
                        values = Trim(Str(game.Data.UnitObj(unitnr).Supply))
                    End If

                    values = Trim(Str(game.Data.UnitObj(unitnr).Supply))
                    ' In this layout the stock row shows only the raw Supply value, with no
                    ' capacity.
                    statlistobj.add("Supply Stock", -1, values, "", "", "", -1, Nothing, -1)
                    If game.Data.UnitObj(unitnr).IsHQ = False Then
                        If game.HandyFunctionsObj.UnitSupplyUse(unitnr, False, -1) > 0 Then
                            tempround = game.Data.UnitObj(unitnr).Supply / game.HandyFunctionsObj.UnitSupplyUse(unitnr, False, -1)
                            tempround = Math.Round(tempround, 1)
                            If tempround > 99 Then tempround = 99
                            values = Trim(Str(tempround))
                        Else
                            values = ">99"
                        End If

                        ' This uses the same rounds calculation as the compact layout, under the
                        ' label "Rounds of Stock".
                        statlistobj.add("Rounds of Stock", -1, values, "", "", "", -1, Nothing, -1)

                    End If

                    ' The row appears only when per-round stockpile use is positive, so the
                    ' division below never sees zero. For example, current 120.7, maximum 200 and
                    ' use 25 show "120/200 (4)", because Int truncates both 120.7 and 4.828.
                    If game.HandyFunctionsObj.GetStockpileUsePerRound(unitnr) > 0 Then
                        values = Trim(Str(Int(game.Data.UnitObj(unitnr).StockpileCurrent))) & "/" & game.HandyFunctionsObj.GetMaxStockpile(unitnr).ToString
                        values = values & " (" & Trim(Str((Int(game.Data.UnitObj(unitnr).StockpileCurrent / game.HandyFunctionsObj.GetStockpileUsePerRound(unitnr)))))
                        values = values & ")"
                        statlistobj.add("Stockpile", -1, values, "", "", "", -1, Nothing, -1)
                    End If

                    values = Trim(Str(game.Data.UnitObj(unitnr).SupplyInReq))
                    statlistobj.add("Supply In Req", -1, values, "", "", "", -1, Nothing, -1)

                    values = Trim(Str(game.Data.UnitObj(unitnr).SupplyIn))
                    statlistobj.add("Supply In", -1, values, "", "", "", -1, Nothing, -1)

                    values = Trim(Str(game.Data.UnitObj(unitnr).SupplyLost))
                    statlistobj.add("Supply Lost", -1, values, "", "", "", -1, Nothing, -1)

                    If game.Data.UnitObj(unitnr).IsHQ = True Then

                        values = Trim(Str(game.Data.UnitObj(unitnr).SupplyReq))
                        statlistobj.add("Supply Out Req", -1, values, "", "", "", -1, Nothing, -1)

                        values = Trim(Str(game.Data.UnitObj(unitnr).SupplyOut))
                        statlistobj.add("Supply Out", -1, values, "", "", "", -1, Nothing, -1)

                    End If

                    If game.Data.RuleVar(435) > 0 Then
                        If game.HandyFunctionsObj.UnitMaximumFuelReserve(unitnr) > 0 Then
                            values = Trim(Str(game.Data.UnitObj(unitnr).Fuel))
                            statlistobj.add("Fuel Stock", -1, values, "", "", "", -1, Nothing, -1)

                            values = Trim(Str(game.Data.UnitObj(unitnr).FuelRequested))
                            statlistobj.add("Fuel In Req", -1, values, "", "", "", -1, Nothing, -1)

                            values = Trim(Str(game.Data.UnitObj(unitnr).FuelReceived))
                            statlistobj.add("Fuel In", -1, values, "", "", "", -1, Nothing, -1)
                        End If
                    End If

                    statsub = New ListSubPartClass(statlistobj, 7, 150, -1, game, False, "", False, False, 0, True, 60, False, OwnBitmap, proddog, 59, True, Nothing, 16)

                End If

                ' The heading and painting follow both layouts, so both supply tables land under
                ' the same heading at the same place.
                DrawMod.DrawTextColouredBradatro(g, "SUPPLY STATS", game.BradatroFont8b, proddog + 7, 41, Color.White, False)
                tempbmp = statsub.Paint()
                DrawMod.DrawSimple(g, tempbmp, proddog, 59)

                statlistobj = New ListClass


                ' The second column starts 175 pixels right of the supply table.
                values = Trim(Str(game.HandyFunctionsObj.GetPowerPtsAbsolute(unitnr, False, True)))
                statlistobj.add("Power points", -1, values, "", "", "", -1, Nothing, -1)

                ' Weight is the sum of GetUnitNonSeaWeight and GetUnitExcessWeight.
                values = Trim(Str(game.HandyFunctionsObj.GetUnitNonSeaWeight(unitnr, True) + game.HandyFunctionsObj.GetUnitExcessWeight(unitnr)))
                statlistobj.add("Weight", -1, values, "", "", "", -1, Nothing, -1)

                values = Trim(Str(game.HandyFunctionsObj.GetUnitStackPts(unitnr)))
                statlistobj.add("Stack points", -1, values, "", "", "", -1, Nothing, -1)

                If game.Data.UnitObj(unitnr).IsHQ = False Then
                    values = Trim(Str(game.HandyFunctionsObj.Gethqpow(unitnr, False))) & "%"
                    statlistobj.add("HQ Power", -1, values, "", "", "", -1, Nothing, -1)

                    ' Staff values come from the selected unit's own HQ index. Gethqpow is read
                    ' for the same selected unit.
                    hqnr = game.Data.UnitObj(game.EditObj.UnitSelected).HQ

                    tempi = game.HandyFunctionsObj.GetStaffPercent(hqnr, True, 0, 0)
                    tempr = game.HandyFunctionsObj.GetStaffPercent(hqnr, True, 0, 0)
                    tempstaffcombat = game.HandyFunctionsObj.GetStaffPercent(hqnr, False, 0, 0)
                    tempstaffmorale = game.HandyFunctionsObj.GetStaffPercent(hqnr, False, 0, 0)

                    ' Staff percentages are capped at 100 before any modifier is applied.
                    If tempi > 100 Then tempi = 100
                    If tempr > 100 Then tempr = 100

                    If tempstaffcombat > 100 Then tempstaffcombat = 100
                    If tempstaffmorale > 100 Then tempstaffmorale = 100

                    ' The combat modifier is capped staff% × GetStaffCombatMod × HQ power/100,
                    ' plus staff% × rule 140 × HQ power/100. For example, staff 80, mod 1, rule
                    ' value 0.2 and HQ power 50 give 40 + 8 = 48. Each result is stored back into
                    ' an Integer.
                    tempi = tempi * game.HandyFunctionsObj.GetStaffCombatMod(hqnr) * (game.HandyFunctionsObj.Gethqpow(game.EditObj.UnitSelected, False) / 100)
                    tempi = tempi + tempstaffcombat * game.Data.RuleVar(140) * (game.HandyFunctionsObj.Gethqpow(game.EditObj.UnitSelected, False) / 100)
                    ' The morale modifier uses the same formula, with GetStaffMoraleMod and rule
                    ' variable 141 in place of the combat terms.
                    tempr = tempr * game.HandyFunctionsObj.GetStaffMoraleMod(hqnr) * (game.HandyFunctionsObj.Gethqpow(game.EditObj.UnitSelected, False) / 100)
                    tempr = tempr + tempstaffmorale * game.Data.RuleVar(141) * (game.HandyFunctionsObj.Gethqpow(game.EditObj.UnitSelected, False) / 100)

                    values = Trim(Str(tempi)) & "%"
                    statlistobj.add("HQ Combat mod", -1, values, "", "", "", -1, Nothing, -1)
                    values = Trim(Str(tempr)) & "%"
                    statlistobj.add("HQ Morale mod", -1, values, "", "", "", -1, Nothing, -1)
                End If


                ' A Historical index of -1 means no historical entry, so the Div Subunits row is
                ' skipped.
                If game.Data.UnitObj(unitnr).Historical > -1 Then
                    values = Trim(Str(game.Data.HistoricalUnitObj(game.Data.UnitObj(unitnr).Historical).StartSize))
                    statlistobj.add("Div Subunits", -1, values, "", "", "", -1, Nothing, -1)

                End If
                ' Only units with naval subformations get carry rows. The "used" value is the
                ' difference between GetUnitCarryCap called with False and called with True.
                If game.HandyFunctionsObj.HasUnitNavySF(unitnr) = True Then
                    values = Trim(Str(game.HandyFunctionsObj.GetUnitCarryCap(unitnr, 1, False)))
                    statlistobj.add("Nav.carry", -1, values, "", "", "", -1, Nothing, -1)

                    values = Trim(Str(game.HandyFunctionsObj.GetUnitCarryCap(unitnr, 1, False) - game.HandyFunctionsObj.GetUnitCarryCap(unitnr, 1, True)))
                    statlistobj.add("Nav.carry used ", -1, values, "", "", "", -1, Nothing, -1)

                End If
                ' Staff requirement and staff points appear only for HQs.
                If game.Data.UnitObj(unitnr).IsHQ = True Then

                    values = Trim(Str(game.HandyFunctionsObj.GetStaffNeeded(unitnr)))
                    statlistobj.add("Staff pts needed", -1, values, "", "", "", -1, Nothing, -1)

                    values = Trim(Str(game.HandyFunctionsObj.GetStaffPoints(unitnr)))
                    statlistobj.add("Staff points", -1, values, "", "", "", -1, Nothing, -1)

                End If

                ' The leading spaces in the heading are part of the drawn text and shift it right
                ' within the column.
                statsub = New ListSubPartClass(statlistobj, 7, 150, -1, game, False, "", False, False, 0, True, 60, False, OwnBitmap, proddog + 175, 59, True, Nothing, 16)

                DrawMod.DrawTextColouredBradatro(g, "   STATS", game.BradatroFont8b, proddog + 7 + 175, 41, Color.White, False)
                tempbmp = statsub.Paint()
                DrawMod.DrawSimple(g, tempbmp, proddog + 175, 59)


                statlistobj = New ListClass

                ' The regime and people table sits in the third column at proddog + 350. It is
                ' wider than the other columns and has a row count of 1.
                values = game.Data.RegimeObj(game.Data.UnitObj(unitnr).Regime).Name
                statlistobj.add("Regime", -1, values, "", "", "", -1, Nothing, -1)

                values = game.Data.PeopleObj(game.HandyFunctionsObj.GetUnitPeople(unitnr)).Name
                statlistobj.add("People", -1, values, "", "", "", -1, Nothing, -1)

                statsub = New ListSubPartClass(statlistobj, 1, 200, -1, game, False, "", False, False, 0, True, 130, False, OwnBitmap, proddog + 350, 59, True, Nothing, 16)

                DrawMod.DrawTextColouredBradatro(g, "REGIME & PEOPLE", game.BradatroFont8b, proddog + 7 + 350, 41, Color.White, False)
                tempbmp = statsub.Paint()

                DrawMod.DrawSimple(g, tempbmp, proddog + 350, 59)

                statlistobj = New ListClass
                ' ReDim gives zero-filled arrays indexed by move type, so every MoveType in the
                ' data must lie between 0 and 99.
                ReDim movetypearray(99)
                ReDim movetypecaps(99)

                statlistobj.add("MOVETYPE", -1, "WEIGHT", "CARRY", "", "", -1, Nothing, -1)


                For i = 0 To game.Data.UnitObj(unitnr).SFCount
                    k = game.Data.UnitObj(unitnr).SFList(i)
                    sf = game.Data.SFObj(k).Type

                    ' For each move type, weight sums quantity × Weight and capacity sums quantity
                    ' × CarryCap across all subformations.
                    movetypearray(game.Data.SFTypeObj(sf).MoveType) += game.Data.SFObj(k).Qty * game.Data.SFTypeObj(sf).Weight
                    movetypecaps(game.Data.SFTypeObj(sf).MoveType) += game.Data.SFObj(k).Qty * game.Data.SFTypeObj(sf).CarryCap

                Next i

                ' tempstockpile is reused here to count listed move types. A type is listed only
                ' if its weight is positive, so a type with carry but no weight gets no row. The
                ' row name is taken from game.Data.TempString at the move type index.
                tempstockpile = 0
                For i = 0 To 99
                    If movetypearray(i) > 0 Then
                        tempstockpile += 1
                        name = game.Data.TempString(i)
                        values = Trim(Str(movetypearray(i)))
                        othervalues = Trim(Str(movetypecaps(i)))
                        statlistobj.add(name, -1, values, othervalues, "", "", -1, Nothing, -1)

                    End If

                Next i
                If tempstockpile > 0 Then
                    ' The table height counts at most 3 data rows plus the header row. For
                    ' example, 5 move types give 4 rows. It sits under the regime table at y 123.
                    If tempstockpile > 3 Then tempstockpile = 3
                    statsub = New ListSubPartClass(statlistobj, tempstockpile + 1, 200, -1, game, False, "", False, False, 0, True, 100, False, OwnBitmap, proddog + 350, 123, True, Nothing, 16)
                    DrawMod.DrawTextColouredBradatro(g, "MOVEMENT DETAILS", game.BradatroFont8b, proddog + 7 + 350, 105, Color.White, False)
                    tempbmp = statsub.Paint()
                    DrawMod.DrawSimple(g, tempbmp, proddog + 350, 123)

                End If

            ElseIf game.EditObj.SetSubViewMode = 1 Then
                ' The table is kept in the rlistobj field because it is registered as an
                ' interactive sub part, unlike the mode 0 tables.
                rlistobj = New ListClass

                rlistobj.add("REPLACEMENT TYPE", -1, "REQ", "IN", "RET", "D-RET", -1, Nothing, -1)

                ' Every people and replacement-type pair scans the whole unit log, so the cost is
                ' people × types × log entries. Log entries are matched when LogData1 equals the
                ' replacement type and LogData2 equals the people.
                For i = 0 To game.Data.PeopleCounter
                    For j = 0 To game.Data.ReinfCounter
                        tempi = 0
                        tempr = 0
                        tempstockpile = 0
                        tempAPval = 0
                        tempDPval = 0
                        tempother = 0

                        ' The label is the replacement name followed by the first three letters of
                        ' the people name in parentheses.
                        name = game.Data.ReinfName(j) & " (" & Left(game.Data.PeopleObj(i).Name, 3) & ")"

                        For z = 0 To game.Data.UnitObj(unitnr).LogCounter

                            If game.Data.UnitObj(unitnr).LogData1(z) = j And game.Data.UnitObj(unitnr).LogData2(z) = i Then
                                ' Each matching amount is LogData3 × ReinfRatio of the type. Log
                                ' types 1 to 4 fill the REQ, IN, RET and D-RET columns. Type 9 is
                                ' shown in parentheses after REQ, and type 10 is summed into
                                ' tempother.
                                If game.Data.UnitObj(unitnr).LogType(z) = 1 Then tempi += game.Data.UnitObj(unitnr).LogData3(z) * game.Data.ReinfRatio(j)
                                If game.Data.UnitObj(unitnr).LogType(z) = 2 Then tempr += game.Data.UnitObj(unitnr).LogData3(z) * game.Data.ReinfRatio(j)
                                If game.Data.UnitObj(unitnr).LogType(z) = 3 Then tempstockpile += game.Data.UnitObj(unitnr).LogData3(z) * game.Data.ReinfRatio(j)
                                If game.Data.UnitObj(unitnr).LogType(z) = 4 Then tempDPval += game.Data.UnitObj(unitnr).LogData3(z) * game.Data.ReinfRatio(j)
                                If game.Data.UnitObj(unitnr).LogType(z) = 9 Then tempAPval += game.Data.UnitObj(unitnr).LogData3(z) * game.Data.ReinfRatio(j)
                                If game.Data.UnitObj(unitnr).LogType(z) = 10 Then tempother += game.Data.UnitObj(unitnr).LogData3(z) * game.Data.ReinfRatio(j)
                            End If

                        Next z

                        ' Only pairs with a positive total in a shown column get a row, which
                        ' keeps the list to the replacements this unit actually logged.
                        If tempi > 0 Or tempr > 0 Or tempstockpile > 0 Or tempDPval > 0 Or tempAPval > 0 Then
                            rlistobj.add(name, -1, tempi.ToString & "(" & tempAPval.ToString & ")", tempr.ToString, tempstockpile.ToString, tempDPval.ToString, -1, Nothing, -1)
                        End If

                    Next j
                Next i

                ' The list is registered at (proddog, 59) with size 540 by 144, and AddSubPart's
                ' id is stored in rlistid.
                rlistid = AddSubPart(New ListSubPartClass(rlistobj, 8, 540, -1, game, False, "", False, False, 0, True, 360, False, OwnBitmap, proddog, 59, True, Nothing, 16), proddog, 59, 540, 144, 0)

                DrawMod.DrawTextColouredBradatro(g, "REPLACEMENTS REQUESTED", game.BradatroFont8b, proddog + 7, 41, Color.White, False)

            ElseIf game.EditObj.SetSubViewMode = 2 Then
                rlist2obj = New ListClass

                ' The sent-out view follows the same scan as mode 1 but reads log types 5 to 8 for
                ' the REQ, OUT, D-OUT and RET columns.
                rlist2obj.add("REPLACEMENT TYPE", -1, "REQ", "OUT", "D-OUT", "RET", -1, Nothing, -1)

                For i = 0 To game.Data.PeopleCounter
                    For j = 0 To game.Data.ReinfCounter
                        tempi = 0
                        tempr = 0
                        tempstockpile = 0
                        tempAPval = 0

                        name = game.Data.ReinfName(j) & " (" & Left(game.Data.PeopleObj(i).Name, 3) & ")"

                        For z = 0 To game.Data.UnitObj(unitnr).LogCounter

                            If game.Data.UnitObj(unitnr).LogData1(z) = j And game.Data.UnitObj(unitnr).LogData2(z) = i Then
                                If game.Data.UnitObj(unitnr).LogType(z) = 5 Then tempi += game.Data.UnitObj(unitnr).LogData3(z) * game.Data.ReinfRatio(j)
                                If game.Data.UnitObj(unitnr).LogType(z) = 6 Then tempr += game.Data.UnitObj(unitnr).LogData3(z) * game.Data.ReinfRatio(j)
                                If game.Data.UnitObj(unitnr).LogType(z) = 7 Then tempstockpile += game.Data.UnitObj(unitnr).LogData3(z) * game.Data.ReinfRatio(j)
                                If game.Data.UnitObj(unitnr).LogType(z) = 8 Then tempAPval += game.Data.UnitObj(unitnr).LogData3(z) * game.Data.ReinfRatio(j)

                            End If

                        Next z

                        If tempi > 0 Or tempr > 0 Or tempstockpile > 0 Or tempAPval > 0 Then
                            rlist2obj.add(name, -1, tempi.ToString, tempr.ToString, tempstockpile.ToString, tempAPval.ToString, -1, Nothing, -1)
                        End If

                    Next j
                Next i

                ' The id is stored in rlist2id, and the list has the same position and size as the
                ' received list.
                rlist2id = AddSubPart(New ListSubPartClass(rlist2obj, 8, 540, -1, game, False, "", False, False, 0, True, 360, False, OwnBitmap, proddog, 59, True, Nothing, 16), proddog, 59, 540, 144, 0)

                DrawMod.DrawTextColouredBradatro(g, "REPLACEMENTS SENT", game.BradatroFont8b, proddog + 7, 41, Color.White, False)

            ElseIf game.EditObj.SetSubViewMode = 3 Then
                ' Rule variable 404 holds the ID of the string list of item types, which
                ' GetStringListByID turns into an index.
                itemstringmatch = game.Data.RuleVar(404)
                stringlistid = game.HandyFunctionsObj.GetStringListByID(itemstringmatch)

                rlist4obj = New ListClass

                rlist4obj.add("ITEM TYPE", -1, "PRESENT", "ZONE REQ", "ZONE DELIVER", "CONSUMED", -1, Nothing, -1)

                ' Runs from 0 to Length inclusive, with column 0 of each row parsed by Val into an
                ' item ID.
                For i = 0 To game.Data.StringListObj(stringlistid).Length

                    theitemid = Val(game.Data.StringListObj(stringlistid).Data(i, 0))
                    ' A unit with no item list gets an empty ItemList here, so painting this tab
                    ' can change unit data. After this, FindNr can always be called.
                    If IsNothing(game.Data.UnitObj(unitnr).items) Then game.Data.UnitObj(unitnr).items = New ItemList
                    ' FindNr gives -1 when the unit holds no such item, which leaves the PRESENT
                    ' weight at 0.
                    theitem = game.Data.UnitObj(unitnr).items.list.FindNr(theitemid, -1, -1, -1, -1, -1)

                    theweight = 0
                    If theitem > -1 Then theweight = game.Data.UnitObj(unitnr).items.list.Weight(theitem)

                    tempgetgain = 0
                    tempgetdest = 0
                    ' Log type 101 entries for this item ID are summed into tempgetgain, and type
                    ' 102 entries into tempgetdest.
                    For j = 0 To game.Data.UnitObj(unitnr).LogCounter
                        If game.Data.UnitObj(unitnr).LogType(j) = 101 And game.Data.UnitObj(unitnr).LogData1(j) = theitemid Then tempgetgain += game.Data.UnitObj(unitnr).LogData3(j)
                        If game.Data.UnitObj(unitnr).LogType(j) = 102 And game.Data.UnitObj(unitnr).LogData1(j) = theitemid Then tempgetdest += game.Data.UnitObj(unitnr).LogData3(j)
                    Next j

                    ' The display name is looked up by item ID through GetData, not by the row
                    ' index i.
                    name = game.Data.StringListObj(stringlistid).GetData(0, theitemid, 1)

                    ' Values pass through strings and are converted back to Integer. ZONE REQ
                    ' shows the type 102 sum and ZONE DELIVER the type 101 sum, while CONSUMED is
                    ' always 0.
                    tempi = theweight.ToString
                    tempstockpile = tempgetgain.ToString
                    tempr = tempgetdest.ToString
                    tempAPval = 0

                    ' Items with no weight and no logged gain or delivery are left out of the
                    ' table.
                    If tempi > 0 Or tempr > 0 Or tempstockpile > 0 Or tempAPval > 0 Then
                        rlist4obj.add(name, -1, tempi.ToString, tempr.ToString, tempstockpile.ToString, tempAPval.ToString, -1, Nothing, -1)
                    End If

                Next i

                ' The item table grows by the EmpireStyle addition, matching the wider background
                ' block drawn at the top.
                rlist4id = AddSubPart(New ListSubPartClass(rlist4obj, 8, 540 + tempaddition, -1, game, False, "", False, False, 0, True, 360 + tempaddition, False, OwnBitmap, proddog, 59, True, Nothing, 16), proddog, 59, 540 + tempaddition, 144, 0)

                DrawMod.DrawTextColouredBradatro(g, "ITEMS", game.BradatroFont8b, proddog + 7, 41, Color.White, False)

            End If


        End If
    End Sub

End Class
