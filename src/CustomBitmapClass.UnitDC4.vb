' Draws one unit counter as a stack of layers onto a Graphics surface and returns the shared
' temporary bitmap when it created that surface itself. The layers are the regime- or
' people-tinted background, a colour wash from the unit's HQ, a symbol or historical graphic, the
' national icon, a designation label and a strength number. For a unit seen with enough recon it
' then adds supply and fuel gauges, an action-point chip, a strength bar, the parent HQ icon and
' selection or attack frames. coor1.x, the recon level worked out near the start, decides how many
' of these layers appear. The Overrule parameters draw a preview for a historical unit or
' subformation type without a real unit, and that path returns right after the strength number.
' The class fields g2, tmpbmp2 and tmpbmp2b are shared by every call, so each call without toG
' clears and redraws the same bitmap.
Imports irrklang
Imports System.Drawing.Drawing2D
Partial Public Class CustomBitmapClass

    ''' <summary>
    ''' useZoom picks the size: 1 is the 76-pixel counter, 0 is the 38-pixel counter and -1 is the
    ''' small counter, which gets fewer layers. nr may be -1 only when a preview is drawn through
    ''' OverruleHis or overruleSfType. In that case OverruleRegime must be a valid regime index,
    ''' because the preview path reads RegimeObj(OverruleRegime) without checking it.
    ''' </summary>
    Public Function DrawUnit_DC4(ByVal nr As Integer, ByVal useZoom As Integer,
                                 Optional ByVal forcehighlight As Boolean = False, Optional ByVal toG As Graphics = Nothing, Optional ByVal tx As Integer = 0, Optional ByVal ty As Integer = 0,
                                    Optional ByVal ShowAttacker As Boolean = False, Optional ByVal FullRecon As Boolean = False, Optional ByVal OverruleHis As Integer = -1, Optional ByVal OverrulePower As Integer = -1,
                                    Optional ByVal OverruleRegime As Integer = -1, Optional ByVal overruleSfType As Integer = -1, Optional ByVal hideRectangles As Boolean = False) As Bitmap

        Dim resultBitmap As Bitmap
        ' Several of these integers are reused for unrelated values in later sections, so check
        ' the latest assignment before reading one. recon holds a people ID during symbol
        ' selection and a power value later. artNr2 holds a designation sprite and then a gauge
        ' frame index. i is used as a loop index, then as power, a supply percentage and an HQ
        ' index. nPower is a subformation quantity, then action points, then start power.
        Dim His, i, recon, LevelSelectedUnit, colorID2, nFriendly, flagID, artNr, artNr2, r, symbolGroup, symbolWeight, nPower, xDiff, yDiff, x, num, maxWeight As Integer
        Dim SFMovingPart As Integer = -1
        Dim SFMovingPartArtCode As Integer = -1
        Dim i2 As Integer
        Dim isAttacker As Boolean = False
        Dim labelxpos As Integer = 16
        Dim Red2, Green2, Blue2 As Single
        Dim HQbreak As Boolean
        Dim producesDmg As Boolean
        Dim txt, txtFrac2 As String
        Dim LabelSize1, LabelSize2 As SizeF
        Dim FrNr As Integer
        Dim Red, Green, Blue As Single
        Dim AlphaILU As Single
        Dim OverruleVisBetter As Boolean
        Dim coor1 As New Coordinate
        Dim SymbolBoundary As New Rectangle
        Dim useRegime As Integer
        Dim peopleID As Integer

        ' The array is sized to at least 0..100, or to 0..SFTypeCounter when that is larger. For
        ' example, SFTypeCounter 40 gives 0..100 and 250 gives 0..250. It is indexed first by
        ' symbol group and then, after a reset, by subformation type, so it must cover both
        ' ranges.
        Dim sftypecount2(0) As Integer
        If game.Data.SFTypeCounter < 101 Then
            ReDim sftypecount2(100)
        Else
            ReDim sftypecount2(game.Data.SFTypeCounter)
        End If

        ' When rule variable 344 is 0, HideUnit value 2 is forced back to 1. The
        ' historical-graphics branch further down therefore never runs under that rule.
        If game.Data.RuleVar(344) = 0 Then
            If game.EditObj.HideUnit = 2 Then
                game.EditObj.HideUnit = 1
            End If
        End If

        ' A caller-supplied surface is drawn on at tx,ty and is neither cleared nor disposed here.
        ' Without one, a Graphics object is opened on the shared temp bitmap: tmpbmp2b for zoom 1
        ' and tmpbmp2 for zoom 0 and -1. That surface is wiped to transparent and disposed before
        ' each return.
        If Not IsNothing(toG) Then
            g2 = toG
        Else
            If useZoom = 1 Then
                g2 = Graphics.FromImage(tmpbmp2b)
            Else
                g2 = Graphics.FromImage(tmpbmp2)
            End If
            g2.Clear(Color.FromArgb(0, 0, 0, 0))
        End If

        ' coor1.x acts as the visibility level for the rest of the method. 0 means no unit detail:
        ' previews and nr = -1. 2 makes GetPower use coor1.y. 3 or more also shows the supply,
        ' fuel, AP and strength layers. Any value above 1 shows the symbol and the label.
        If OverruleHis > -1 Or overruleSfType > -1 Or nr = -1 Then
            coor1.x = 0
        Else
            ' Full visibility (3) is given for the player's own units, before round 1, with fog of
            ' war off, or when FullRecon is requested. All other units get the level returned by
            ' GetReconMinusHide for the current turn.
            If (game.Data.UnitObj(nr).Regime = game.Data.Turn) Or game.Data.Round < 1 Or game.Data.FOWOn = False Or FullRecon = True Then
                coor1.x = 3
            Else
                coor1 = game.HandyFunctionsObj.GetReconMinusHide(nr, game.Data.Turn, False)
            End If


        End If


        ' This whole block needs a real unit, so nr must be a valid UnitObj index here.
        If OverruleHis = -1 And overruleSfType = -1 And nr > -1 Then

            ' An HQ uses its own colour for the wash drawn later, and any other unit uses its HQ's
            ' colour. A unit with HQ = -1 leaves LevelSelectedUnit at -1, and no wash is drawn for
            ' it.
            If game.Data.UnitObj(nr).IsHQ = True Then
                LevelSelectedUnit = nr
            Else
                LevelSelectedUnit = game.Data.UnitObj(nr).HQ
            End If

            HQbreak = False

            producesDmg = False

            ' The list is created empty when missing, so the CheckIfPresent calls below never run
            ' on Nothing.
            If IsNothing(game.EditObj.TempUnitList) Then
                game.EditObj.TempUnitList = New UnitList
            End If

            ' For order types 2, 11, 12, 13, 14 and 15, producesDmg is set, and units in
            ' TempUnitList are marked as attackers for the green frame. Only types 2 and 11 also
            ' look at TempPossibleUnitList. They give the white frame to units that are listed
            ' there but are not attackers.
            If game.EditObj.OrderType = 2 Then
                producesDmg = True
                If game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then
                    HQbreak = False
                    isAttacker = True
                End If
                If IsNothing(game.EditObj.TempPossibleUnitList) = False And isAttacker = False Then
                    If game.EditObj.TempPossibleUnitList.CheckIfPresent(nr) = True Then
                        OverruleVisBetter = True
                    End If
                End If
            End If

            If game.EditObj.OrderType = 12 Then
                producesDmg = True
                If game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then
                    HQbreak = False
                    isAttacker = True
                End If
            End If

            If game.EditObj.OrderType = 11 Then
                producesDmg = True
                If game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then
                    HQbreak = False
                    isAttacker = True
                End If
                If IsNothing(game.EditObj.TempPossibleUnitList) = False And isAttacker = False Then
                    If game.EditObj.TempPossibleUnitList.CheckIfPresent(nr) = True Then
                        OverruleVisBetter = True
                    End If
                End If
            End If


            If game.EditObj.OrderType = 13 Then
                producesDmg = True
                If game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then
                    HQbreak = False
                    isAttacker = True
                End If
            End If

            If game.EditObj.OrderType = 14 Then
                producesDmg = True
                If game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then
                    HQbreak = False
                    isAttacker = True
                End If
            End If

            If game.EditObj.OrderType = 15 Then
                producesDmg = True
                If game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then
                    HQbreak = False
                    isAttacker = True
                End If
            End If

            ' For order types 3, 9, 19 and 33, HQbreak marks the ordering unit, and for 9 and 19
            ' also the target. HQbreak swaps the background for its highlighted variant.
            If game.EditObj.OrderType = 9 Then
                If game.EditObj.OrderUnit = nr Then
                    HQbreak = True
                End If
                If game.EditObj.OrderTarget = nr Then
                    HQbreak = True
                End If
            End If

            If game.EditObj.OrderType = 3 Then
                If game.EditObj.OrderUnit = nr Then
                    HQbreak = True
                End If
            End If

            If game.EditObj.OrderType = 19 Then
                If game.EditObj.OrderUnit = nr Then
                    HQbreak = True
                End If
                If game.EditObj.OrderTarget = nr Then
                    HQbreak = True
                End If
            End If


            If game.EditObj.OrderType = 33 Then
                If game.EditObj.OrderUnit = nr Then
                    HQbreak = True
                End If
            End If

            ' HQbreak is also set for the selected unit when the caller forces a highlight. It is
            ' set as well for every unit whose HQ matches the HQ shown by the supply layer.
            If forcehighlight = True Then
                If game.EditObj.UnitSelected = nr Then
                    HQbreak = True
                End If
            End If

            If game.EditObj.LayerSupplyOn = True Then
                If game.EditObj.LayerSupplyHQ = game.Data.UnitObj(nr).HQ Then
                    HQbreak = True
                End If

            End If

            ' useRegime stays the unit's own regime and drives the symbol mirroring and transport
            ' box colours. FrNr may instead be the people's RegCol, and it is used for the counter
            ' images, the national icon and the Red2/Green2/Blue2 text colours. For example, a
            ' unit of regime 2 whose people has RegCol 5 gets regime 5's counter and icon.
            useRegime = game.Data.UnitObj(nr).Regime
            peopleID = game.HandyFunctionsObj.GetUnitPeople(nr)

            FrNr = useRegime
            If game.Data.PeopleObj(peopleID).RegCol > -1 Then
                FrNr = game.Data.PeopleObj(peopleID).RegCol
            End If

            ' The regime's prebuilt counter images are created on first use. The Draw and
            ' DrawSimple calls below read them without any further Nothing check.
            If IsNothing(game.Data.RegimeObj(FrNr).TempCounterBig) = True Then
                game.Data.RegimeObj(FrNr).DoTempCounterBig()
            End If
            If IsNothing(game.Data.RegimeObj(FrNr).TempCounter) = True Then
                game.Data.RegimeObj(FrNr).DoTempCounter()
            End If
            If IsNothing(game.Data.RegimeObj(FrNr).TempCountersmall) = True Then
                game.Data.RegimeObj(FrNr).DoTempCounterSmall()
            End If

            ' A unit without a regime gets the plain default counter with no tint.
            If game.Data.UnitObj(nr).Regime = -1 Then
                If useZoom = 1 Then
                    DrawSimple(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERBIG, 0), tx, ty)
                ElseIf useZoom = 0 Then
                    DrawSimple(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTER, 0), tx, ty)
                ElseIf useZoom = -1 Then
                    DrawSimple(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERSMALL, 0), tx, ty)
                End If

            Else
                Red2 = 0
                Green2 = 0
                Blue2 = 0
                ' Colour offsets from the historical unit are added only when rule variable 344 is
                ' 1. Otherwise Red2, Green2 and Blue2 stay 0 and add nothing.
                If game.Data.UnitObj(nr).Historical > -1 And game.Data.RuleVar(344) = 1 Then
                    Red2 = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Red
                    Green2 = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Green
                    Blue2 = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Blue
                End If

                ' A people Red of -1 means the people has no colour of its own. Then the regime
                ' colour is used, or the prebuilt regime counter when no historical offsets apply.
                If game.Data.PeopleObj(peopleID).Red > -1 Then
                    If HQbreak = False Then

                        ' Each share is (base + historical offset) / 256, clamped to 0..1, and
                        ' passed on minus 1. For example, Red 200 with offset 100 gives 300/256 ≈
                        ' 1.17, which clamps to 1 and passes 0. Red 128 with no offset gives 0.5
                        ' and passes -0.5. AlphaILU holds the share computed from the Red fields.
                        AlphaILU = (game.Data.PeopleObj(peopleID).Red + Red2) / 256
                        Green = (game.Data.PeopleObj(peopleID).Green + Green2) / 256
                        Blue = (game.Data.PeopleObj(peopleID).Blue + Blue2) / 256
                        If AlphaILU > 1 Then
                            AlphaILU = 1
                        End If
                        If Green > 1 Then
                            Green = 1
                        End If
                        If Blue > 1 Then
                            Blue = 1
                        End If
                        If 0 > AlphaILU Then
                            AlphaILU = 0
                        End If
                        If 0 > Green Then
                            Green = 0
                        End If
                        If 0 > Blue Then
                            Blue = 0
                        End If



                        If useZoom = 1 Then
                            Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERBIG, 0), tx, ty, -1 + AlphaILU, -1 + Green, -1 + Blue, 1)
                        ElseIf useZoom = 0 Then
                            Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTER, 0), tx, ty, -1 + AlphaILU, -1 + Green, -1 + Blue, 1)
                        ElseIf useZoom = -1 Then
                            Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERSMALL, 0), tx, ty, -1 + AlphaILU, -1 + Green, -1 + Blue, 1)
                        End If
                    Else
                        ' The highlighted variant adds 0.4 before dividing by 256. That raises
                        ' each share by only about 0.0016 before clamping.
                        AlphaILU = (0.4 + game.Data.PeopleObj(peopleID).Red + Red2) / 256
                        Green = (0.4 + game.Data.PeopleObj(peopleID).Green + Green2) / 256
                        Blue = (0.4 + game.Data.PeopleObj(peopleID).Blue + Blue2) / 256
                        If AlphaILU > 1 Then
                            AlphaILU = 1
                        End If
                        If Green > 1 Then
                            Green = 1
                        End If
                        If Blue > 1 Then
                            Blue = 1
                        End If
                        If 0 > AlphaILU Then
                            AlphaILU = 0
                        End If
                        If 0 > Green Then
                            Green = 0
                        End If
                        If 0 > Blue Then
                            Blue = 0
                        End If

                        If useZoom = 1 Then
                            Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERBIG, 0), tx, ty, -1 + AlphaILU, -1 + Green, -1 + Blue, 1)
                        ElseIf useZoom = 0 Then
                            Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTER, 0), tx, ty, -1 + AlphaILU, -1 + Green, -1 + Blue, 1)
                        ElseIf useZoom = -1 Then
                            Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERSMALL, 0), tx, ty, -1 + AlphaILU, -1 + Green, -1 + Blue, 1)
                        End If

                    End If
                Else
                    ' The regime's own colours are blended here only when the historical offsets
                    ' are nonzero. Otherwise the cached regime counters below are drawn as they
                    ' are.
                    If Red2 <> 0 Or Green2 <> 0 Or Blue2 <> 0 Then
                        If HQbreak = False Then

                            AlphaILU = (game.Data.RegimeObj(useRegime).Red + Red2) / 256
                            Green = (game.Data.RegimeObj(useRegime).Green + Green2) / 256
                            Blue = (game.Data.RegimeObj(useRegime).Blue + Blue2) / 256
                            If AlphaILU > 1 Then
                                AlphaILU = 1
                            End If
                            If Green > 1 Then
                                Green = 1
                            End If
                            If Blue > 1 Then
                                Blue = 1
                            End If
                            If 0 > AlphaILU Then
                                AlphaILU = 0
                            End If
                            If 0 > Green Then
                                Green = 0
                            End If
                            If 0 > Blue Then
                                Blue = 0
                            End If

                            If useZoom = 1 Then
                                Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERBIG, 0), tx, ty, -1 + AlphaILU, -1 + Green, -1 + Blue, 1)
                            ElseIf useZoom = 0 Then
                                Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTER, 0), tx, ty, -1 + AlphaILU, -1 + Green, -1 + Blue, 1)
                            ElseIf useZoom = -1 Then
                                Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERSMALL, 0), tx, ty, -1 + AlphaILU, -1 + Green, -1 + Blue, 1)
                            End If
                        Else
                            AlphaILU = (0.4 + game.Data.RegimeObj(useRegime).Red + Red2) / 256
                            Green = (0.4 + game.Data.RegimeObj(useRegime).Green + Green2) / 256
                            Blue = (0.4 + game.Data.RegimeObj(useRegime).Blue + Blue2) / 256
                            If AlphaILU > 1 Then
                                AlphaILU = 1
                            End If
                            If Green > 1 Then
                                Green = 1
                            End If
                            If Blue > 1 Then
                                Blue = 1
                            End If
                            If 0 > AlphaILU Then
                                AlphaILU = 0
                            End If
                            If 0 > Green Then
                                Green = 0
                            End If
                            If 0 > Blue Then
                                Blue = 0
                            End If

                            If useZoom = 1 Then
                                Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERBIG, 0), tx, ty, -1 + AlphaILU, -1 + Green, -1 + Blue, 1)
                            ElseIf useZoom = 0 Then
                                Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTER, 0), tx, ty, -1 + AlphaILU, -1 + Green, -1 + Blue, 1)
                            ElseIf useZoom = -1 Then
                                Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERSMALL, 0), tx, ty, -1 + AlphaILU, -1 + Green, -1 + Blue, 1)
                            End If
                        End If

                    Else
                        If HQbreak = False Then
                            If useZoom = 1 Then
                                DrawSimple(g2, game.Data.RegimeObj(FrNr).TempCounterBig, tx, ty)
                            ElseIf useZoom = 0 Then
                                DrawSimple(g2, game.Data.RegimeObj(FrNr).TempCounter, tx, ty)
                            ElseIf useZoom = -1 Then
                                DrawSimple(g2, game.Data.RegimeObj(FrNr).TempCountersmall, tx, ty)
                            End If
                        Else
                            ' Only the big and normal sizes have highlighted cached counters. At
                            ' zoom -1 the normal small counter is drawn even when HQbreak is set.
                            If useZoom = 1 Then
                                DrawSimple(g2, game.Data.RegimeObj(FrNr).TempCounterBigHigh, tx, ty)
                            ElseIf useZoom = 0 Then
                                DrawSimple(g2, game.Data.RegimeObj(FrNr).TempCounterHigh, tx, ty)
                            ElseIf useZoom = -1 Then
                                DrawSimple(g2, game.Data.RegimeObj(FrNr).TempCountersmall, tx, ty)
                            End If
                        End If
                    End If
                End If
            End If
        ElseIf OverruleRegime > -1 Then
            ' For a preview, the regime's counter is built if missing and then drawn. FrNr is set
            ' too, so the national icon and text colours follow OverruleRegime.
            FrNr = OverruleRegime
            If useZoom = 1 Then
                If IsNothing(game.Data.RegimeObj(OverruleRegime).TempCounterBig) = True Then
                    game.Data.RegimeObj(OverruleRegime).DoTempCounterBig()
                End If
                DrawSimple(g2, game.Data.RegimeObj(OverruleRegime).TempCounterBig, tx, ty)
            End If
            If useZoom = 0 Then
                If IsNothing(game.Data.RegimeObj(OverruleRegime).TempCounter) = True Then
                    game.Data.RegimeObj(OverruleRegime).DoTempCounter()
                End If
                DrawSimple(g2, game.Data.RegimeObj(OverruleRegime).TempCounter, tx, ty)
            End If
            If useZoom = -1 Then
                If IsNothing(game.Data.RegimeObj(OverruleRegime).TempCountersmall) = True Then
                    game.Data.RegimeObj(OverruleRegime).DoTempCounterSmall()
                End If
                DrawSimple(g2, game.Data.RegimeObj(OverruleRegime).TempCountersmall, tx, ty)
            End If

        End If

        If OverruleHis = -1 And overruleSfType = -1 Then
            If useZoom > -1 Then
                ' The HQ colour wash is drawn only for units seen with recon above 1, and only at
                ' zoom 0 and 1. Its source is a 76×76 cell at big zoom and a 38×38 cell at normal
                ' zoom. HQs take the second cell, starting at x 76 or 38, and other units take the
                ' first.
                If coor1.x > 1 And useRegime > -1 Then


                    If LevelSelectedUnit > -1 Then

                        Red2 = game.Data.UnitObj(LevelSelectedUnit).Red
                        Green2 = game.Data.UnitObj(LevelSelectedUnit).Green
                        Blue2 = game.Data.UnitObj(LevelSelectedUnit).Blue
                        ' The wash is drawn at 0.8 opacity on the player's own units and at 0.2 on
                        ' others. The HQ's Red/Green/Blue bytes are scaled to 0..1 by dividing by
                        ' 255.
                        AlphaILU = 0.8
                        If game.Data.UnitObj(nr).Regime <> game.Data.Turn Then
                            AlphaILU = 0.2
                        End If
                        If useZoom = 1 Then

                            If game.Data.UnitObj(nr).IsHQ = True Then
                                DrawSimplePart2ColouredNew(g2, BitmapStore.GetBitmap(game.DC4COUNTER, 1), New Rectangle(76, 0, 76, 76), New Rectangle(tx, ty, 76, 76), Red2 / 255, Green2 / 255, Blue2 / 255, AlphaILU)
                            Else
                                DrawSimplePart2ColouredNew(g2, BitmapStore.GetBitmap(game.DC4COUNTER, 1), New Rectangle(0, 0, 76, 76), New Rectangle(tx, ty, 76, 76), Red2 / 255, Green2 / 255, Blue2 / 255, AlphaILU)
                            End If
                        ElseIf useZoom = 0 Then
                            If game.Data.UnitObj(nr).IsHQ = True Then
                                DrawSimplePart2ColouredNew(g2, BitmapStore.GetBitmap(game.DC4COUNTER, 0), New Rectangle(38, 0, 38, 38), New Rectangle(tx, ty, 38, 38), Red2 / 255, Green2 / 255, Blue2 / 255, AlphaILU)
                            Else
                                DrawSimplePart2ColouredNew(g2, BitmapStore.GetBitmap(game.DC4COUNTER, 0), New Rectangle(0, 0, 38, 38), New Rectangle(tx, ty, 38, 38), Red2 / 255, Green2 / 255, Blue2 / 255, AlphaILU)
                            End If

                        End If

                    End If

                End If

            End If
        End If


        If OverruleHis = -1 And overruleSfType = -1 Then
            ' SymbolBoundary.X and SymbolBoundary.Width are used below only to hold sprite
            ' numbers, not geometry. Red2, Green2 and Blue2 are reset to white here.
            SymbolBoundary.X = -1
            maxWeight = -1

            Red2 = 255
            Green2 = 255
            Blue2 = 255

            ' Non-HQ units pick their symbol in two passes over their subformations. The first
            ' pass finds the heaviest symbol group and the second finds the heaviest type inside
            ' that group. HQs skip to the HQ sprite branch further down.
            If coor1.x > 1 Then
                If game.Data.UnitObj(nr).IsHQ = False Then
                    colorID2 = 0
                    nFriendly = game.Data.UnitObj(nr).SFCount
                    ' The loop runs from 0 to SFCount inclusive, so SFCount is treated as the last
                    ' valid index of SFList.
                    For i = colorID2 To nFriendly
                        artNr = game.Data.UnitObj(nr).SFList(i)
                        flagID = game.Data.SFObj(artNr).Type
                        nPower = game.Data.SFObj(artNr).Qty

                        ' When the unit is on the map and its hex is sea, every subformation type
                        ' whose Theater is not 1 is left out of the first pass. This filter is not
                        ' applied again in the second pass.
                        If game.Data.UnitObj(nr).X > -1 Then
                            If flagID > -1 Then
                                If game.Data.SFTypeObj(flagID).Theater <> 1 And game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.Data.UnitObj(nr).X, game.Data.UnitObj(nr).Y).LandscapeType).IsSea = True Then
                                    flagID = -1
                                End If
                            End If
                        End If

                        ' Each group's weight is SymbolWeight × Qty, summed over subformations.
                        ' For example, group 2 with weight 3 and quantity 4 totals 12, and group 5
                        ' with weight 1 and quantity 10 totals 10, so group 2 wins. The comparison
                        ' is strict, so on a tie the group that reached the maximum first is kept.
                        ' maxWeight starts at -1, so a group whose total is 0 can still win.
                        If flagID > -1 Then
                            symbolGroup = game.Data.SFTypeObj(flagID).SymbolGroup
                            symbolWeight = game.Data.SFTypeObj(flagID).SymbolWeight
                            If symbolGroup > -1 Then
                                sftypecount2(symbolGroup) = sftypecount2(symbolGroup) + symbolWeight * nPower
                                If sftypecount2(symbolGroup) > maxWeight Then
                                    maxWeight = sftypecount2(symbolGroup)
                                    SFMovingPart = symbolGroup
                                End If
                            End If
                        End If
                    Next

                    ' The symbol section continues when a group was found, when a historical unit
                    ' is in HideUnit mode 2, or when rule variable 344 is 0. In the last case the
                    ' check at the next condition still needs a group or a historical unit.
                    If SFMovingPart > -1 Or (game.Data.UnitObj(nr).Historical > -1 And game.EditObj.HideUnit = 2) Or game.Data.RuleVar(344) = 0 Then
                        r = SFMovingPart
                        SFMovingPart = -1


                        ' The counters are cleared because they are now reused, keyed by
                        ' subformation type instead of by group. maxWeight starts at 0 here, so a
                        ' type whose total stays 0 is never chosen.
                        maxWeight = 0
                        recon = -1
                        SFMovingPartArtCode = -1
                        For i2 = 0 To game.Data.SFTypeCounter
                            sftypecount2(i2) = 0
                        Next
                        For i2 = 0 To game.Data.UnitObj(nr).SFCount
                            artNr = game.Data.UnitObj(nr).SFList(i2)
                            flagID = game.Data.SFObj(artNr).Type
                            peopleID = game.Data.SFObj(artNr).People
                            nPower = game.Data.SFObj(artNr).Qty
                            symbolGroup = game.Data.SFTypeObj(flagID).SymbolGroup
                            symbolWeight = game.Data.SFTypeObj(flagID).SymbolWeight
                            ' Only types in the winning group r are counted. The type with the
                            ' largest SymbolWeight × Qty becomes SFMovingPart and its art code.
                            ' recon records the people of the subformation that last raised the
                            ' maximum, and that people's colouring is used for the symbol art.
                            If symbolGroup = r And r > -1 Then
                                sftypecount2(flagID) = sftypecount2(flagID) + symbolWeight * nPower
                                If sftypecount2(flagID) > maxWeight Then
                                    maxWeight = sftypecount2(flagID)
                                    SFMovingPart = flagID
                                    SFMovingPartArtCode = flagID
                                    recon = peopleID
                                End If
                            End If
                        Next

                        ' artNr starts as the sprite of the chosen type. In HideUnit mode 2 with
                        ' rule variable 344 set to 1, it is replaced by the historical unit's
                        ' SmallGfx picture.
                        If SFMovingPart > -1 Or (game.Data.UnitObj(nr).Historical > -1 And game.EditObj.HideUnit = 2) Then
                            artNr = -1
                            artNr2 = -1
                            If SFMovingPart > -1 Then
                                artNr = game.Data.SFTypeObj(SFMovingPart).SymbolSpriteID
                            End If
                            SymbolBoundary.Width = artNr

                            If game.EditObj.HideUnit = 2 Then
                                If game.Data.UnitObj(nr).Historical > -1 And game.Data.RuleVar(344) = 1 Then
                                    If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).SmallGfx > -1 Then
                                        artNr = game.Data.SmallPicNr(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).SmallGfx)
                                    Else
                                        artNr = -1
                                    End If
                                    ' When there is no SmallGfx picture, the historical Counter
                                    ' indexes the NATO table. This happens only when Counter is
                                    ' between 1 and the table's upper bound, so artNr stays -1 for
                                    ' other values.
                                    If artNr = -1 Then
                                        If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter > 0 Then 'um zu vermeiden, dass potentiell 0 genommen wird und garnichts kommt
                                            If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter <= game.NATO.GetUpperBound(0) Then
                                                artNr = game.NATO(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter)
                                            End If
                                        End If
                                    End If

                                    ' A sub-part designation picture goes into artNr2 and is drawn
                                    ' on top of the main graphic. A DesignationSmall entry is
                                    ' preferred, and the Designation entry looked up through the
                                    ' NATO table is the fallback.
                                    If game.Data.UnitObj(nr).HistoricalSubPart > -1 Then
                                        With game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical)
                                            If .DesignationSmall(game.Data.UnitObj(nr).HistoricalSubPart) > 0 Then
                                                artNr2 = game.Data.SmallPicNr(.DesignationSmall(game.Data.UnitObj(nr).HistoricalSubPart))
                                            ElseIf .Designation(game.Data.UnitObj(nr).HistoricalSubPart) > 0 Then
                                                artNr2 = game.NATO(.Designation(game.Data.UnitObj(nr).HistoricalSubPart))
                                            End If
                                        End With

                                    End If

                                End If
                            End If

                            SymbolBoundary.X = artNr

                            useRegime = game.Data.UnitObj(nr).Regime
                            xDiff = 0
                            yDiff = 0

                            ' Nothing is drawn unless a type was chosen and artNr is positive. A
                            ' historical unit whose subformations give no symbol group therefore
                            ' shows no graphic, even in HideUnit mode 2.
                            If useRegime > -1 And SFMovingPart > -1 Then
                                If artNr > 0 Then
                                    ' A mirrored regime flips the symbol horizontally, except when
                                    ' historical graphics are shown. Under GDI+'s default prepend
                                    ' order, Scale(-1,1) followed by Translate(-w,0) maps x to w -
                                    ' x. With a caller surface the offset becomes 2·tx + w. For
                                    ' example, tx 100 and w 76 map the span 100..176 onto
                                    ' 176..100, so the mirrored image stays in place.
                                    If game.Data.RegimeObj(useRegime).Mirror = True And Not (game.EditObj.HideUnit = 2 And game.Data.UnitObj(nr).Historical > -1) Then
                                        Dim myMatrix As New Drawing2D.Matrix
                                        myMatrix.Scale(-1, 1)
                                        If useZoom = 1 Then
                                            If IsNothing(toG) = True Then
                                                myMatrix.Translate(-76, 0)
                                            Else
                                                myMatrix.Translate(-(2 * tx + 76) * 1, 0)
                                            End If
                                        ElseIf useZoom = 0 Then
                                            If IsNothing(toG) = True Then
                                                myMatrix.Translate(-34, 0)
                                            Else
                                                myMatrix.Translate(-(2 * tx + 34) * 1, 0)
                                            End If
                                        ElseIf useZoom = -1 Then
                                            If IsNothing(toG) = True Then
                                                myMatrix.Translate(-18, 0)
                                            Else
                                                myMatrix.Translate(-(2 * tx + 18) * 1, 0)
                                            End If
                                        End If
                                        g2.Transform = myMatrix
                                    End If


                                    ' In mode 1 the type sprite is drawn through DrawWithArtCode
                                    ' with the chosen type and people. It is 76×38 at ty+19 for
                                    ' zoom 1, 34×17 at ty+11 for zoom 0 and 18×9 at ty+2 for zoom
                                    ' -1.
                                    If game.EditObj.HideUnit = 1 Then
                                        If useZoom = 1 Then
                                            DrawWithArtCode(g2, BitmapStore.GetBitmap(artNr, 1), 76, 38, SFMovingPartArtCode, recon, 0 + tx, 19 + ty, -1, -1)
                                        ElseIf useZoom = 0 Then
                                            DrawWithArtCode(g2, BitmapStore.GetBitmap(artNr, 0), 34, 17, SFMovingPartArtCode, recon, 0 + tx, 11 + ty, -1, -1)
                                        ElseIf useZoom = -1 Then
                                            DrawWithArtCode(g2, BitmapStore.GetBitmap(artNr, -1), 18, 9, SFMovingPartArtCode, recon, 0 + tx, 2 + ty, -1, -1)
                                        End If

                                        Dim unitMoveTypeLogo As Coordinate

                                        If useZoom = 1 Then

                                            ' At big zoom only, a second small symbol can be drawn
                                            ' at tx+2, ty+40, using the zoom-0 sprite size. This
                                            ' needs GetMoveTypeLogo to return a subformation (y >
                                            ' -1) whose own MoveType is -1 and whose type moves
                                            ' differently from the chosen type.
                                            unitMoveTypeLogo = game.HandyFunctionsObj.GetMoveTypeLogo(nr, coor1, True)

                                            If unitMoveTypeLogo.y > -1 Then
                                                If game.Data.SFObj(unitMoveTypeLogo.y).MoveType = -1 Then
                                                    If game.Data.SFTypeObj(SFMovingPart).MoveType <> game.Data.SFTypeObj(game.Data.SFObj(unitMoveTypeLogo.y).Type).MoveType Then
                                                        artNr = game.Data.SFTypeObj(game.Data.SFObj(unitMoveTypeLogo.y).Type).SymbolSpriteID
                                                        DrawWithArtCode(g2, BitmapStore.GetBitmap(artNr, 0), 34, 17, game.Data.SFObj(unitMoveTypeLogo.y).Type, game.Data.SFObj(unitMoveTypeLogo.y).People, 2 + tx, 40 + ty, -1, -1)
                                                    End If
                                                End If

                                            End If


                                        End If
                                        ' This reset is needed so that the mirror transform does
                                        ' not carry over to the gauges, labels and icons drawn
                                        ' later on g2.
                                        g2.ResetTransform()
                                    End If
                                    ' Historical graphics are drawn unmirrored. Only the
                                    ' designation overlay artNr2 is flipped for a mirrored regime,
                                    ' and its x offset is -1 when mirrored and 3 when not, at
                                    ' normal zoom. The small zoom gets no overlay.
                                    If game.EditObj.HideUnit = 2 Then

                                        If useZoom = 1 Then
                                            DrawSimple(g2, BitmapStore.GetBitmap(artNr, 1), -7 + tx, 13 + ty)
                                            If artNr2 > -1 Then
                                                If game.Data.RegimeObj(useRegime).Mirror = True Then
                                                    Dim myMatrix As New Drawing2D.Matrix
                                                    myMatrix.Scale(-1, 1)
                                                    If IsNothing(toG) = True Then
                                                        myMatrix.Translate(-76, 0)
                                                    Else
                                                        myMatrix.Translate(-(2 * tx + 76) * 1, 0)
                                                    End If
                                                    g2.Transform = myMatrix
                                                    DrawSimple(g2, BitmapStore.GetBitmap(artNr2, 1), -7 + tx, 13 + ty)
                                                    g2.ResetTransform()
                                                Else
                                                    DrawSimple(g2, BitmapStore.GetBitmap(artNr2, 1), -7 + tx, 13 + ty)
                                                End If
                                            End If

                                        ElseIf useZoom = 0 Then

                                            DrawSimple(g2, BitmapStore.GetBitmap(artNr, 0), -3 + tx, -4 + ty)
                                            If artNr2 > -1 Then
                                                If game.Data.RegimeObj(useRegime).Mirror = True Then
                                                    Dim myMatrix As New Drawing2D.Matrix
                                                    myMatrix.Scale(-1, 1)
                                                    If IsNothing(toG) = True Then
                                                        myMatrix.Translate(-34, 0)
                                                    Else
                                                        myMatrix.Translate(-(2 * tx + 34) * 1, 0)
                                                    End If
                                                    g2.Transform = myMatrix
                                                    DrawSimple(g2, BitmapStore.GetBitmap(artNr2, 0), -1 + tx, -4 + ty)
                                                    g2.ResetTransform()
                                                Else
                                                    DrawSimple(g2, BitmapStore.GetBitmap(artNr2, 0), 3 + tx, -4 + ty)
                                                End If
                                            End If

                                        ElseIf useZoom = -1 Then

                                            DrawSimple(g2, BitmapStore.GetBitmap(artNr, -1), tx - 2, ty - 6)

                                        End If
                                        g2.ResetTransform()
                                    End If

                                End If

                            End If
                        End If
                    End If
                Else
                    ' HQs show a sprite instead of a type symbol. It starts as the regime's
                    ' HQSpriteNr (taken from FrNr) and is replaced by the historical unit's
                    ' SmallGfx picture or NATO Counter graphic when one exists. At normal zoom the
                    ' small sprite is used, offset by 9,9.
                    xDiff = 0
                    yDiff = 0
                    SFMovingPart = -1

                    useRegime = game.Data.UnitObj(nr).Regime
                    If useRegime > -1 Then
                        artNr = game.Data.RegimeObj(FrNr).HQSpriteNr
                        If game.Data.UnitObj(nr).Historical > -1 Then
                            If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).SmallGfx > -1 Then
                                artNr = game.Data.SmallPicNr(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).SmallGfx)
                            Else
                                If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter > 0 Then 'um zu vermeiden, dass potentiell 0 genommen wird und garnichts kommt
                                    artNr = game.NATO(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter)
                                End If
                            End If
                        End If
                        If useZoom = 1 Then
                            DrawSimple(g2, BitmapStore.GetBitmap(artNr, 1), tx, ty)
                        ElseIf useZoom = 0 Then
                            DrawSimple(g2, BitmapStore.GetBitmap(artNr, -1), 9 + tx, 9 + ty)
                        ElseIf useZoom = -1 Then
                            DrawSimple(g2, BitmapStore.GetBitmap(artNr, -1), tx, ty)
                        End If

                    End If
                End If
            End If
        End If


        ' The preview path runs only when OverrulePower is 0 or more. Historical types below 5 get
        ' a unit symbol, and the rest get the HQ-style sprite branch.
        If OverruleHis > -1 And OverrulePower >= 0 Then
            If game.Data.HistoricalUnitObj(OverruleHis).Type < 5 Then
                ' A subformation type is previewed only in HideUnit mode 1. In all other cases the
                ' historical unit's own picture is used. recon ends up as the historical unit's
                ' people, replacing the regime's people read just before it.
                If overruleSfType > -1 And game.EditObj.HideUnit = 1 Then

                    SFMovingPart = overruleSfType
                    artNr = game.Data.SFTypeObj(SFMovingPart).SymbolSpriteID

                    recon = game.Data.RegimeObj(OverruleRegime).People
                    If OverruleHis > -1 Then
                        recon = game.Data.HistoricalUnitObj(OverruleHis).People
                    End If
                    useRegime = OverruleRegime
                    ' This mirror transform works the same way as the one used for a real unit's
                    ' symbol.
                    If game.Data.RegimeObj(useRegime).Mirror = True Then
                        Dim myMatrix As New Drawing2D.Matrix
                        myMatrix.Scale(-1, 1)
                        If useZoom = 1 Then
                            If IsNothing(toG) = True Then
                                myMatrix.Translate(-76, 0)
                            Else
                                myMatrix.Translate(-(2 * tx + 76) * 1, 0)
                            End If
                        End If
                        If useZoom = 0 Then
                            If IsNothing(toG) = True Then
                                myMatrix.Translate(-34, 0)
                            Else
                                myMatrix.Translate(-(2 * tx + 34) * 1, 0)
                            End If
                        End If
                        If useZoom = -1 Then
                            If IsNothing(toG) = True Then
                                myMatrix.Translate(-18, 0)
                            Else
                                myMatrix.Translate(-(2 * tx + 18) * 1, 0)
                            End If
                        End If

                        g2.Transform = myMatrix
                    End If


                    If useZoom = 1 Then
                        DrawWithArtCode(g2, BitmapStore.GetBitmap(artNr, 1), 76, 38, SFMovingPart, recon, 0 + tx, 19 + ty, -1, -1)
                    ElseIf useZoom = 0 Then
                        DrawWithArtCode(g2, BitmapStore.GetBitmap(artNr, 0), 34, 17, SFMovingPart, recon, 0 + tx, 11 + ty, -1, -1)
                    ElseIf useZoom = -1 Then
                        DrawWithArtCode(g2, BitmapStore.GetBitmap(artNr, -1), 18, 9, SFMovingPart, recon, 0 + tx, 2 + ty, -1, -1)
                    End If
                    g2.ResetTransform()
                Else
                    If game.Data.HistoricalUnitObj(OverruleHis).SmallGfx > -1 Then
                        artNr = game.Data.SmallPicNr(game.Data.HistoricalUnitObj(OverruleHis).SmallGfx)
                    Else
                        artNr = -1
                    End If
                    If artNr = -1 Then
                        If game.Data.HistoricalUnitObj(OverruleHis).Counter > 0 Then 'um zu vermeiden, dass potentiell 0 genommen wird und garnichts kommt
                            If game.Data.HistoricalUnitObj(OverruleHis).Counter <= game.NATO.GetUpperBound(0) Then
                                artNr = game.NATO(game.Data.HistoricalUnitObj(OverruleHis).Counter)
                            End If
                        End If
                    End If

                    If useZoom = 1 Then
                        DrawSimple(g2, BitmapStore.GetBitmap(artNr, 1), -7 + tx, 13 + ty)
                    ElseIf useZoom = 0 Then
                        DrawSimple(g2, BitmapStore.GetBitmap(artNr, 0), -3 + tx, -4 + ty)
                    ElseIf useZoom = -1 Then
                        DrawSimple(g2, BitmapStore.GetBitmap(artNr, -1), tx - 2, ty - 6)
                    End If
                End If
            Else

                xDiff = 0
                yDiff = 0
                SFMovingPart = -1

                useRegime = OverruleRegime
                If useRegime > -1 Then
                    artNr = game.Data.RegimeObj(useRegime).HQSpriteNr
                    If OverruleHis > -1 Then
                        If game.Data.HistoricalUnitObj(OverruleHis).SmallGfx > -1 Then
                            artNr = game.Data.SmallPicNr(game.Data.HistoricalUnitObj(OverruleHis).SmallGfx)
                        Else
                            If game.Data.HistoricalUnitObj(OverruleHis).Counter > 0 Then 'um zu vermeiden, dass potentiell 0 genommen wird und garnichts kommt
                                artNr = game.NATO(game.Data.HistoricalUnitObj(OverruleHis).Counter)
                            End If
                        End If
                    End If
                    If useZoom = 1 Then
                        DrawSimple(g2, BitmapStore.GetBitmap(artNr, 1), tx, ty)
                    ElseIf useZoom = 0 Then
                        DrawSimple(g2, BitmapStore.GetBitmap(artNr, -1), 9 + tx, 9 + ty)
                    ElseIf useZoom = -1 Then
                        DrawSimple(g2, BitmapStore.GetBitmap(artNr, -1), tx, ty)
                    End If
                End If
            End If
        End If


        ' The national icon sits top-right for mirrored regimes (56,3 at big zoom and 28,0 at
        ' normal) and top-left otherwise. In a preview it is drawn only for historical types below
        ' 9. For a real unit it comes from regime FrNr.
        If useZoom >= 0 Then
            If OverruleHis > -1 Then
                If game.Data.HistoricalUnitObj(OverruleHis).Type < 9 Then
                    If game.Data.RegimeObj(OverruleRegime).Mirror = True Then
                        If useZoom = 1 Then
                            DrawSimple(g2, BitmapStore.GetBitmap(game.Data.RegimeObj(OverruleRegime).NationalIconSprite, 1), 56 + tx, 3 + ty)
                        ElseIf useZoom = 0 Then
                            DrawSimple(g2, BitmapStore.GetBitmap(game.Data.RegimeObj(OverruleRegime).NationalIconSprite, 0), 28 + tx, 0 + ty)
                        End If
                    Else
                        If useZoom = 1 Then
                            DrawSimple(g2, BitmapStore.GetBitmap(game.Data.RegimeObj(OverruleRegime).NationalIconSprite, 1), 2 + tx, 3 + ty)
                        ElseIf useZoom = 0 Then
                            DrawSimple(g2, BitmapStore.GetBitmap(game.Data.RegimeObj(OverruleRegime).NationalIconSprite, 0), 0 + tx, 0 + ty)
                        End If
                    End If
                End If
            Else

                If game.Data.RegimeObj(FrNr).Mirror = True Then
                    If useZoom = 1 Then
                        DrawSimple(g2, BitmapStore.GetBitmap(game.Data.RegimeObj(FrNr).NationalIconSprite, 1), 56 + tx, 3 + ty)
                    ElseIf useZoom = 0 Then
                        DrawSimple(g2, BitmapStore.GetBitmap(game.Data.RegimeObj(FrNr).NationalIconSprite, 0), 28 + tx, 0 + ty)
                    End If
                Else
                    If useZoom = 1 Then
                        DrawSimple(g2, BitmapStore.GetBitmap(game.Data.RegimeObj(FrNr).NationalIconSprite, 1), 2 + tx, 3 + ty)
                    ElseIf useZoom = 0 Then
                        DrawSimple(g2, BitmapStore.GetBitmap(game.Data.RegimeObj(FrNr).NationalIconSprite, 0), 0 + tx, 0 + ty)
                    End If
                End If
            End If
        End If

        labelxpos = 16
        xDiff = 0

        ' From here a preview uses OverruleRegime for the later regime checks and colours.
        If OverruleRegime > -1 Then
            useRegime = OverruleRegime
        End If

        ' And binds tighter than Or, so the label is drawn when recon is above 1, or when a
        ' preview with a power value is requested. Both cases also need a regime and a size of
        ' zoom 0 or 1. In every other case the else branch draws a "?" or falls through.
        If (coor1.x > 1 Or OverruleHis > -1 And OverrulePower >= 0) And useRegime > -1 And useZoom >= 0 Then
            If OverruleHis > -1 Then
                His = OverruleHis
            Else
                His = game.Data.UnitObj(nr).Historical
            End If

            Red2 = game.Data.RegimeObj(useRegime).Red2
            Green2 = game.Data.RegimeObj(useRegime).Green2
            Blue2 = game.Data.RegimeObj(useRegime).Blue2

            If His > -1 And i <> -9999 Then
                ' The first letter of CounterString is upper-cased. The text counts as a plain
                ' number only if it equals Str(Val(txt)) once both are trimmed. "21" passes
                ' because Str gives " 21". "3rd Corps" fails because Val gives 3.
                txt = game.Data.HistoricalUnitObj(His).CounterString

                txt = UCase(Left(txt, 1)) & Mid(txt, 2)
                txtFrac2 = Str(Val(txt))
                yDiff = 0
                If Trim(txt) = Trim(txtFrac2) Then
                    txt = Trim(txt)
                    num = CInt(Val(txt))
                    txtFrac2 = ""
                    ' The ordinal suffix follows English rules: 21 gives st, 22 gives nd and 23
                    ' gives rd. The Mod 100 test sends 11, 12, 13, 111 and 112 to th. The +10 and
                    ' +100 keep Mod non-negative for numbers down to -10 and -100.
                    If (num + 10) Mod 10 = 1 And (num + 100) Mod 100 <> 11 Then
                        txtFrac2 = txtFrac2 & "st"
                    ElseIf (num + 10) Mod 10 = 2 And (num + 100) Mod 100 <> 12 Then
                        txtFrac2 = txtFrac2 & "nd"
                    ElseIf (num + 10) Mod 10 = 3 And (num + 100) Mod 100 <> 13 Then
                        txtFrac2 = txtFrac2 & "rd"
                    Else
                        txtFrac2 = txtFrac2 & "th"
                    End If

                    ' The number and its suffix are centred together on the 76-pixel counter. For
                    ' example, widths of 20 and 10 give (76 - 30) / 2 + 3 = 26. The suffix then
                    ' starts 2 pixels before the number's measured right edge.
                    If useZoom = 1 Then
                        LabelSize2 = g2.MeasureString(txtFrac2, stdFont2)
                        num = LabelSize2.Width
                        LabelSize1 = g2.MeasureString(txt, stdFont1)
                        num = num + LabelSize1.Width
                        labelxpos = CInt((76 - num) / 2) + 3
                        DrawTextColouredBradatroCounter(g2, Trim(txt),
                                                        stdFont1, tx + labelxpos, ty + 3 + yDiff, Color.FromArgb(255, CInt(Red2), CInt(Green2), CInt(Blue2)), False)
                        labelxpos = labelxpos + (LabelSize1.Width - 2)

                        DrawTextColouredBradatroCounter(g2, Trim(txtFrac2),
                                                        stdFont2, tx + labelxpos, ty + 3 + yDiff, Color.FromArgb(255, CInt(Red2), CInt(Green2), CInt(Blue2)), False)
                    ElseIf useZoom = 0 Then


                        LabelSize2 = g2.MeasureString(txtFrac2, stdFont2)
                        num = LabelSize2.Width
                        LabelSize1 = g2.MeasureString(txt, stdFont1b)
                        num = num + LabelSize1.Width
                        labelxpos = CInt((38 - num) / 2) + 1
                        DrawTextColouredBradatroCounter(g2, Trim(txt),
                                                        stdFont1b, tx + labelxpos, ty - 0 + yDiff, Color.FromArgb(255, CInt(Red2), CInt(Green2), CInt(Blue2)), False)
                        labelxpos = labelxpos + LabelSize1.Width

                        DrawTextColouredBradatroCounter(g2, Trim(txtFrac2),
                                                        stdFont2, tx + labelxpos, ty - 0 + yDiff, Color.FromArgb(255, CInt(Red2), CInt(Green2), CInt(Blue2)), False)

                    End If
                Else
                    If useZoom = 1 Then
                        LabelSize2 = g2.MeasureString(txt, stdFont1)
                        num = LabelSize2.Width
                        labelxpos = CInt((76 - num) / 2) + 1

                        DrawTextColouredBradatroCounter(g2, Trim(txt),
                                                        stdFont1, tx + labelxpos, ty + 3 + yDiff, Color.FromArgb(255, CInt(Red2), CInt(Green2), CInt(Blue2)), False)

                    ElseIf useZoom = 0 Then
                        ' Non-numeric labels at normal zoom lose characters from the end until
                        ' they measure 28 pixels or less. The shortened text is then centred on
                        ' the 38-pixel counter. At big zoom the full text is centred without
                        ' trimming.
                        LabelSize2 = g2.MeasureString(txt, stdFont2)
                        Do While LabelSize2.Width > 28
                            txt = Left(txt, txt.Length - 1)
                            LabelSize2 = g2.MeasureString(txt, stdFont2)
                        Loop

                        num = LabelSize2.Width

                        labelxpos = CInt((38 - num) / 2) - 1

                        DrawTextColouredBradatroCounter(g2, Trim(txt),
                                                        stdFont2, tx + labelxpos, ty - 0 + yDiff, Color.FromArgb(255, CInt(Red2), CInt(Green2), CInt(Blue2)), False)
                    End If
                End If
            End If
        Else

            ' A unit with too little recon gets a "?" centred on the counter at 205 alpha, and the
            ' method returns here. The strength, gauges and frames are therefore never drawn for
            ' it. At zoom -1 nothing is drawn and the method carries on.
            If useZoom >= 0 Then
                Red2 = game.Data.RegimeObj(useRegime).Red2
                Green2 = game.Data.RegimeObj(useRegime).Green2
                Blue2 = game.Data.RegimeObj(useRegime).Blue2

                If useZoom = 1 Then
                    LabelSize2 = g2.MeasureString("?", game.BradatroFont2)
                    labelxpos = CInt(38 - LabelSize2.Width / 2)
                    DrawTextColouredBradatro(g2, "?",
                                        game.BradatroFont2, tx + labelxpos, ty + 22, Color.FromArgb(205, CInt(Red2), CInt(Green2), CInt(Blue2)), False)
                ElseIf useZoom = 0 Then
                    LabelSize2 = g2.MeasureString("?", game.BradatroFont4)
                    labelxpos = CInt(19 - LabelSize2.Width / 2)
                    DrawTextColouredBradatro(g2, "?",
                                        game.BradatroFont4, tx + labelxpos, ty + 11, Color.FromArgb(205, CInt(Red2), CInt(Green2), CInt(Blue2)), False)
                End If

                If IsNothing(toG) Then
                    If useZoom = 1 Then
                        resultBitmap = tmpbmp2b
                    Else
                        resultBitmap = tmpbmp2
                    End If
                    g2.Dispose()
                End If
                Return resultBitmap
            End If
        End If

        ' For a real unit, power comes from GetPower for the current turn. A recon level of
        ' exactly 2 passes coor1.y to it, and other levels pass -1 with FullRecon. Rule variable
        ' 847 switches the last flag passed to GetPower.
        If OverrulePower = -1 Then
            useRegime = game.Data.UnitObj(nr).Regime
            Red2 = game.Data.RegimeObj(FrNr).Red2
            Green2 = game.Data.RegimeObj(FrNr).Green2
            Blue2 = game.Data.RegimeObj(FrNr).Blue2
            If coor1.x = 2 Then
                If game.Data.RuleVar(847) = 1 Then
                    i = game.HandyFunctionsObj.GetPower(nr, game.Data.Turn, False, False, True, coor1.y, False, True)
                Else
                    i = game.HandyFunctionsObj.GetPower(nr, game.Data.Turn, False, False, True, coor1.y, False, False)
                End If
            Else
                If game.Data.RuleVar(847) = 1 Then
                    i = game.HandyFunctionsObj.GetPower(nr, game.Data.Turn, False, False, True, -1, FullRecon, True)
                Else
                    i = game.HandyFunctionsObj.GetPower(nr, game.Data.Turn, False, False, True, -1, FullRecon, False)
                End If
            End If
        ElseIf OverrulePower >= 0 Then
            i = OverrulePower
            Red2 = game.Data.RegimeObj(FrNr).Red2
            Green2 = game.Data.RegimeObj(FrNr).Green2
            Blue2 = game.Data.RegimeObj(FrNr).Blue2
        End If
        recon = i
        ' Displayed strength is power / 5, rounded, capped at 99, and never 0 while power is
        ' positive. For example, power 3 is raised to 5 and shown as 1. Power 37 gives 7.4 and
        ' shows 7. Power 600 gives 120 and shows 99.
        If i >= 0 Then
            If i > 0 And i < 5 Then
                i = 5
            End If

            i = CInt(i / 5)

            If i > 99 Then
                i = 99
            End If

            ' Preview numbers are centred near x 39 at big zoom and near x 18 at normal zoom. At
            ' the small zoom they are drawn only for historical types below 5.
            If OverrulePower >= 0 Then
                If useZoom = 1 Then
                    labelxpos = 9
                End If
                If useZoom = 0 Then
                    labelxpos = 18
                End If
                If useZoom = -1 Then
                    labelxpos = 12
                End If

                If useZoom = 1 Then
                    LabelSize2 = g2.MeasureString(Trim(Str(i)), game.BradatroFont16)
                    labelxpos = labelxpos + (30 - LabelSize2.Width / 2)
                    xDiff = labelxpos
                    DrawTextColouredBradatro(g2, Trim(Str(i)),
                                                        game.BradatroFont16, tx + labelxpos, ty + 56, Color.FromArgb(255, CInt(Red2), CInt(Green2), CInt(Blue2)), False)
                ElseIf useZoom = 0 Then
                    LabelSize2 = g2.MeasureString(Trim(Str(i)), stdFont1)
                    labelxpos = labelxpos - LabelSize2.Width / 2
                    xDiff = labelxpos
                    DrawTextColouredBradatro(g2, Trim(Str(i)),
                                                        stdFont1, tx + labelxpos, ty + 26, Color.FromArgb(255, CInt(Red2), CInt(Green2), CInt(Blue2)), False)
                ElseIf useZoom = -1 And game.Data.HistoricalUnitObj(OverruleHis).Type < 5 Then
                    LabelSize2 = g2.MeasureString(Trim(Str(i)), game.BradatroFont15)
                    labelxpos = labelxpos - (LabelSize2.Width / 2 + 2)
                    xDiff = labelxpos
                    DrawTextColouredBradatro(g2, Trim(Str(i)),
                                                        game.BradatroFont15, tx + labelxpos, ty + 9, Color.FromArgb(255, CInt(Red2), CInt(Green2), CInt(Blue2)), True)
                End If

            Else
                ' An OverrulePower of -9999 leaves the strength area blank.
                If OverrulePower <> -9999 Then
                    ' The player's own units with a TransportCounter show 1 + TransportCounter,
                    ' for example 0 shows "1". It is drawn in white in a box filled and outlined
                    ' with the regime colour. This box is drawn in addition to the strength or AU
                    ' text below.
                    If game.Data.UnitObj(nr).Regime = game.Data.Turn And game.Data.UnitObj(nr).TransportCounter > -1 And useZoom = 1 Then
                        txt = Trim(Str(1 + game.Data.UnitObj(nr).TransportCounter))
                        LabelSize2 = g2.MeasureString(txt, game.BradatroFont3)
                        labelxpos = 10 + (30 - LabelSize2.Width / 2)
                        DrawBlock(g2, tx + labelxpos - 2, ty + 29, CInt(LabelSize2.Width + 4), CInt(LabelSize2.Height - 4), game.Data.RegimeObj(useRegime).Red, game.Data.RegimeObj(useRegime).Green, game.Data.RegimeObj(useRegime).Blue, 100)
                        DrawRectangle(g2, tx + labelxpos - 2, ty + 29, CInt(LabelSize2.Width + 4), CInt(LabelSize2.Height - 4), game.Data.RegimeObj(useRegime).Red, game.Data.RegimeObj(useRegime).Green, game.Data.RegimeObj(useRegime).Blue, 255, 1)
                        xDiff = labelxpos
                        DrawTextColouredBradatro(g2, txt,
                                                   game.BradatroFont3, tx + labelxpos, ty + 28, Color.White, False)
                    ElseIf game.Data.UnitObj(nr).Regime = game.Data.Turn And game.Data.UnitObj(nr).TransportCounter > -1 And useZoom = 0 Then
                        txt = Trim(Str(1 + game.Data.UnitObj(nr).TransportCounter))
                        LabelSize2 = g2.MeasureString(txt, game.BradatroFont4)
                        labelxpos = 3 + (16 - LabelSize2.Width / 2)
                        DrawBlock(g2, tx + labelxpos - 2, ty + 12, CInt(LabelSize2.Width + 2), CInt(LabelSize2.Height - 6), game.Data.RegimeObj(useRegime).Red, game.Data.RegimeObj(useRegime).Green, game.Data.RegimeObj(useRegime).Blue, 100)
                        DrawRectangle(g2, tx + labelxpos - 2, ty + 12, CInt(LabelSize2.Width + 2), CInt(LabelSize2.Height - 6), game.Data.RegimeObj(useRegime).Red, game.Data.RegimeObj(useRegime).Green, game.Data.RegimeObj(useRegime).Blue, 255, 1)
                        xDiff = labelxpos
                        DrawTextColouredBradatro(g2, txt,
                                                   game.BradatroFont4, tx + labelxpos, ty + 10, Color.White, False)
                    End If

                    ' The player's own units with an auto-move target (autoMoveX > -1) show "AU"
                    ' on a translucent white block. This replaces the strength number, because the
                    ' chain is ElseIf.
                    If game.Data.UnitObj(nr).Regime = game.Data.Turn And game.Data.UnitObj(nr).autoMoveX > -1 And useZoom = 1 Then
                        DrawBlock(g2, tx + 32, ty + 57, 30, 17, 255, 255, 255, 100)
                        txt = "AU"
                        LabelSize2 = g2.MeasureString(txt, game.BradatroFont4)
                        labelxpos = 18 + (30 - LabelSize2.Width / 2)
                        xDiff = labelxpos
                        DrawTextColouredBradatro(g2, txt,
                                                   game.BradatroFont4, tx + labelxpos, ty + 56, Color.White, False)
                    ElseIf game.Data.UnitObj(nr).Regime = game.Data.Turn And game.Data.UnitObj(nr).autoMoveX > -1 And useZoom = 0 Then
                        DrawBlock(g2, tx + 12, ty + 28, 15, 8, 255, 255, 255, 100)
                        txt = "AU"
                        LabelSize2 = g2.MeasureString(txt, game.bradatroFont18)
                        labelxpos = 3 + (16 - LabelSize2.Width / 2)
                        xDiff = labelxpos
                        DrawTextColouredBradatro(g2, txt,
                                                   game.bradatroFont18, tx + labelxpos, ty + 26, Color.White, False)
                    ElseIf useZoom = 1 Then
                        LabelSize2 = g2.MeasureString(Trim(Str(i)), game.BradatroFont16)
                        labelxpos = 17 + (30 - LabelSize2.Width / 2)
                        xDiff = labelxpos
                        DrawTextColouredBradatro(g2, Trim(Str(i)),
                                                            game.BradatroFont16, tx + labelxpos, ty + 56, Color.FromArgb(255, CInt(Red2), CInt(Green2), CInt(Blue2)), False)
                    ElseIf useZoom = 0 Then
                        LabelSize2 = g2.MeasureString(Trim(Str(i)), stdFont1)
                        labelxpos = 18 - LabelSize2.Width / 2
                        xDiff = labelxpos
                        DrawTextColouredBradatro(g2, Trim(Str(i)),
                                                            stdFont1, tx + labelxpos, ty + 27, Color.FromArgb(255, CInt(Red2), CInt(Green2), CInt(Blue2)), False)
                    ElseIf useZoom = -1 And game.Data.UnitObj(nr).IsHQ = False Then
                        LabelSize2 = g2.MeasureString(Trim(Str(i)), game.BradatroFont15)
                        labelxpos = 9 - LabelSize2.Width / 2 + 2
                        xDiff = labelxpos
                        DrawTextColouredBradatro(g2, Trim(Str(i)),
                                                            game.BradatroFont15, tx + labelxpos, ty + 9, Color.FromArgb(255, CInt(Red2), CInt(Green2), CInt(Blue2)), True)
                    End If
                End If
            End If
        End If


        ' Previews return here, because every layer below reads supply, AP, readiness and HQ data
        ' from a real unit nr.
        If OverruleHis > -1 Or overruleSfType > -1 Then
            If IsNothing(toG) Then
                If useZoom = 1 Then
                    resultBitmap = tmpbmp2b
                Else
                    resultBitmap = tmpbmp2
                End If
                g2.Dispose()
            End If
            Return resultBitmap
        End If


        'Fuel 1
        If useZoom >= 0 Then
            If coor1.x >= 3 Then
                ' This gauge is shown only for units that use supply. The frame is the percentage
                ' received, (SupplyIn + FuelReceived) × 100 / (SupplyInReq + FuelRequested). For
                ' example, 30 of 40 is 75 and gives frame 1. 10 of 40 is 25 and gives frame 3. 0
                ' gives frame 5. When nothing was requested, frame 1 is shown.
                If game.HandyFunctionsObj.UnitSupplyUse(nr, False, -1) > 0 Then
                    artNr2 = 0
                    If game.Data.UnitObj(nr).SupplyInReq + game.Data.UnitObj(nr).FuelRequested > 0 Then

                        i = Int(((game.Data.UnitObj(nr).SupplyIn + game.Data.UnitObj(nr).FuelReceived) * 100) / (game.Data.UnitObj(nr).SupplyInReq + game.Data.UnitObj(nr).FuelRequested))

                        If i >= 75 Then
                            artNr2 = 1
                        ElseIf i >= 50 Then
                            artNr2 = 2
                        ElseIf i >= 25 Then
                            artNr2 = 3
                        ElseIf i > 0 Then
                            artNr2 = 4
                        Else
                            artNr2 = 5
                        End If
                    Else
                        If game.Data.UnitObj(nr).HQ = -1 Or game.Data.UnitObj(nr).SupplyInReq + game.Data.UnitObj(nr).FuelRequested = 0 Then
                            artNr2 = 1
                        Else
                            artNr2 = 5
                        End If
                    End If


                    ' Each gauge draws frame artNr2 from a sprite row, tinted with the regime's
                    ' Red2/Green2/Blue2 colour. Column 0 of the same row is then drawn untinted on
                    ' top. At big zoom the frames are 17 pixels wide from x 153, and at normal
                    ' zoom 8 pixels wide from x 76. This gauge sits top-left for mirrored regimes
                    ' and top-right otherwise.
                    If game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Mirror = True Then
                        If useZoom = 1 Then
                            DrawSimplePart2ColouredNew(g2, BitmapStore.GetBitmap(game.DC4COUNTER, 1), New Rectangle(153 + artNr2 * 17, 34, 17, 17), New Rectangle(tx + 1, ty + 2, 17, 17), Red2 / 255, Green2 / 255, Blue2 / 255, 1)
                            DrawSimplePart2(g2, BitmapStore.GetBitmap(game.DC4COUNTER, 1), New Rectangle(153, 34, 17, 17), New Rectangle(tx + 1, ty + 2, 17, 17))
                        ElseIf useZoom = 0 Then
                            DrawSimplePart2ColouredNew(g2, BitmapStore.GetBitmap(game.DC4COUNTER, 0), New Rectangle(76 + artNr2 * 8, 16, 8, 8), New Rectangle(tx + 0, ty + 2, 8, 8), Red2 / 255, Green2 / 255, Blue2 / 255, 1)
                            DrawSimplePart2(g2, BitmapStore.GetBitmap(game.DC4COUNTER, 0), New Rectangle(76, 16, 8, 8), New Rectangle(tx + 0, ty + 2, 8, 8))
                        End If
                    Else
                        If useZoom = 1 Then
                            DrawSimplePart2ColouredNew(g2, BitmapStore.GetBitmap(game.DC4COUNTER, 1), New Rectangle(153 + artNr2 * 17, 34, 17, 17), New Rectangle(tx + 57, ty + 2, 17, 17), Red2 / 255, Green2 / 255, Blue2 / 255, 1)
                            DrawSimplePart2(g2, BitmapStore.GetBitmap(game.DC4COUNTER, 1), New Rectangle(153, 34, 17, 17), New Rectangle(tx + 57, ty + 2, 17, 17))
                        ElseIf useZoom = 0 Then
                            DrawSimplePart2ColouredNew(g2, BitmapStore.GetBitmap(game.DC4COUNTER, 0), New Rectangle(76 + artNr2 * 8, 16, 8, 8), New Rectangle(tx + 28, ty + 2, 8, 8), Red2 / 255, Green2 / 255, Blue2 / 255, 1)
                            DrawSimplePart2(g2, BitmapStore.GetBitmap(game.DC4COUNTER, 0), New Rectangle(76, 16, 8, 8), New Rectangle(tx + 28, ty + 2, 8, 8))
                        End If
                    End If
                End If
            End If
        End If

        'Fuel 2

        If useZoom >= 0 Then
            If coor1.x >= 3 Then
                If game.HandyFunctionsObj.DoesUnitUseFuel(nr) = True Then

                    ' The supply-only offensive modifier is offset by 100 and banded at 100, 75,
                    ' 50 and 25. For example, a modifier of -30 gives 70, which is frame 3. The
                    ' gauge uses the first sprite row and sits bottom-left.
                    i = 100 + game.HandyFunctionsObj.GetAverageOffensiveMod_SupplyOnly(nr, False, True)

                    artNr2 = 0
                    If i >= 100 Then
                        artNr2 = 1
                    ElseIf i >= 75 Then
                        artNr2 = 2
                    ElseIf i >= 50 Then
                        artNr2 = 3
                    ElseIf i >= 25 Then
                        artNr2 = 4
                    Else
                        artNr2 = 5
                    End If
                    If useZoom = 1 Then
                        DrawSimplePart2ColouredNew(g2, BitmapStore.GetBitmap(game.DC4COUNTER, 1), New Rectangle(153 + artNr2 * 17, 0, 17, 17), New Rectangle(tx + 2, ty + 58, 17, 17), Red2 / 255, Green2 / 255, Blue2 / 255, 1)
                        DrawSimplePart2(g2, BitmapStore.GetBitmap(game.DC4COUNTER, 1), New Rectangle(153, 0, 17, 17), New Rectangle(tx + 2, ty + 58, 17, 17))
                    ElseIf useZoom = 0 Then
                        DrawSimplePart2ColouredNew(g2, BitmapStore.GetBitmap(game.DC4COUNTER, 0), New Rectangle(76 + artNr2 * 8, 0, 8, 8), New Rectangle(tx + 2, ty + 29, 8, 8), Red2 / 255, Green2 / 255, Blue2 / 255, 1)
                        DrawSimplePart2(g2, BitmapStore.GetBitmap(game.DC4COUNTER, 0), New Rectangle(76, 0, 8, 8), New Rectangle(tx + 2, ty + 29, 8, 8))
                    End If


                End If
            End If
        End If


        If useZoom >= 0 Then
            If coor1.x >= 3 Then
                If game.HandyFunctionsObj.UnitSupplyUse(nr, False, -1) > 0 Then

                    ' The same banding is applied to the modifier with the other flag pair. This
                    ' gauge uses the second sprite row and sits bottom-right.
                    i = 100 + game.HandyFunctionsObj.GetAverageOffensiveMod_SupplyOnly(nr, True, False)

                    artNr2 = 0
                    If i >= 100 Then
                        artNr2 = 1
                    ElseIf i >= 75 Then
                        artNr2 = 2
                    ElseIf i >= 50 Then
                        artNr2 = 3
                    ElseIf i >= 25 Then
                        artNr2 = 4
                    Else
                        artNr2 = 5
                    End If

                    If useZoom = 1 Then
                        DrawSimplePart2ColouredNew(g2, BitmapStore.GetBitmap(game.DC4COUNTER, 1), New Rectangle(153 + artNr2 * 17, 17, 17, 17), New Rectangle(tx + 58, ty + 58, 17, 17), Red2 / 255, Green2 / 255, Blue2 / 255, 1)
                        DrawSimplePart2(g2, BitmapStore.GetBitmap(game.DC4COUNTER, 1), New Rectangle(153, 17, 17, 17), New Rectangle(tx + 58, ty + 58, 17, 17))
                    ElseIf useZoom = 0 Then
                        DrawSimplePart2ColouredNew(g2, BitmapStore.GetBitmap(game.DC4COUNTER, 0), New Rectangle(76 + artNr2 * 8, 8, 8, 8), New Rectangle(tx + 28, ty + 29, 8, 8), Red2 / 255, Green2 / 255, Blue2 / 255, 1)
                        DrawSimplePart2(g2, BitmapStore.GetBitmap(game.DC4COUNTER, 0), New Rectangle(76, 8, 8, 8), New Rectangle(tx + 28, ty + 29, 8, 8))
                    End If

                End If
            End If
        End If


        If useZoom >= 0 Then
            If useZoom = 1 Then
                If coor1.x >= 3 Then
                    'AP
                    nPower = game.HandyFunctionsObj.GetLowestAp(nr, False)
                    artNr2 = 0
                    If game.Data.UnitObj(nr).moveMode = 0 Then
                        Red2 = 255
                        Green2 = 255
                        Blue2 = 255
                        If game.Data.UnitObj(nr).DidAttack = True Or game.Data.UnitObj(nr).DidMove = True Then
                            artNr2 = 0
                        Else
                            artNr2 = 0
                        End If

                    ElseIf game.Data.UnitObj(nr).moveMode = 1 Then
                        Red2 = 000
                        Green2 = 000
                        Blue2 = 000

                        If game.Data.UnitObj(nr).DidAttack = True Or game.Data.UnitObj(nr).DidMove = True Then
                            artNr2 = 2
                        Else
                            artNr2 = 2
                        End If

                    End If


                    nPower = CInt(nPower / 10)

                    If nPower > 9 Then nPower = 9

                    i = 17 + tx + 4

                    DrawSimplePart2(g2, BitmapStore.GetBitmap(game.DC4COUNTER, 1), New Rectangle(153 + artNr2 * 17, 51, 17, 17), New Rectangle(i, ty + 58, 17, 17))

                    txtFrac2 = Trim(Str(nPower))

                    LabelSize2 = g2.MeasureString(txtFrac2, game.BradatroFont7)
                    labelxpos = i + 8 - CInt(LabelSize2.Width / 2)
                    DrawTextColouredNicely(g2, txtFrac2,
                                       game.BradatroFont7, labelxpos, ty + 58, Color.FromArgb(255, CInt(Red2), CInt(Green2), CInt(Blue2)), 8)


                End If


            End If
        End If


        If useZoom >= 0 Then
            ' The strength bar is shown only to the unit's owner, or to everyone with fog of war
            ' off, and only for non-HQ units. Its colour comes from average readiness: green from
            ' 75, yellow from 50, blue from 25, and red below that. The darker gradient end is
            ' each channel minus 85, floored at 0.
            If game.Data.Turn = game.Data.UnitObj(nr).Regime Or game.Data.FOWOn = False Then
                If game.Data.UnitObj(nr).IsHQ = False Then
                    i = game.HandyFunctionsObj.GetAverageRdn(nr)
                    nFriendly = game.HandyFunctionsObj.GetBreakPercent(nr)
                    colorID2 = game.HandyFunctionsObj.GetPowerPtsAbsolute(nr, True, True)
                    flagID = CInt(game.Data.RuleVar(307))
                    nPower = game.HandyFunctionsObj.GetStartPower(nr)
                    r = CInt(nPower * (nFriendly / 100))
                    If i >= 75 Then
                        Red2 = 000
                        Green2 = 255
                        Blue2 = 000
                    ElseIf i >= 50 Then
                        Red2 = 255
                        Green2 = 255
                        Blue2 = 000
                    ElseIf i >= 25 Then
                        Red2 = 000
                        Green2 = 170
                        Blue2 = 255
                    Else
                        Red2 = 255
                        Green2 = 000
                        Blue2 = 000
                    End If

                    Red = Math.Max(System.Convert.ToInt32(Red2) - 85, 0)
                    Green = Math.Max(System.Convert.ToInt32(Green2) - 85, 0)
                    Blue = Math.Max(System.Convert.ToInt32(Blue2) - 85, 0)

                    ' The bar sits near the right edge, at x 64 or 31, or near the left edge for
                    ' mirrored regimes, at x 8 or 3.
                    x = 64

                    If useZoom = 0 Then x = 31

                    If game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Mirror Then
                        x = 8
                        If useZoom = 0 Then x = 3
                    End If

                    If useZoom = 1 Then
                        ' The filled height is 22 × current power / start power, capped at 22. A
                        ' start power of 0 draws the bar full. For example, 50 of 100 gives 11:
                        ' the gradient starts 11 pixels lower and a dark block covers the empty
                        ' top.
                        If nPower > 0 Then
                            r = CInt(22 * colorID2 / nPower)
                        Else
                            r = 22
                        End If
                        If r > 22 Then r = 22
                        DrawBlockGradient2(g2, x + tx, ty + 31 + (22 - r), 4, 23 - (22 - r), Color.FromArgb(200, CInt(Red2), CInt(Green2), CInt(Blue2)), Color.FromArgb(200, CInt(Red), CInt(Green), CInt(Blue)))
                        If r < 21 Then
                            DrawBlock(g2, -1 + x + tx, ty + 30, 6, 22 - r, 0, 0, 0, 120)
                        End If
                        DrawRectangle(g2, -1 + x + tx, ty + 30, 6, 24, 0, 0, 0, 180, 1)
                    ElseIf useZoom = 0 Then
                        ' The same fill rule applies at normal zoom, with a 15-pixel scale and a
                        ' 2-pixel-wide bar.
                        If nPower > 0 Then
                            r = CInt(15 * colorID2 / nPower)
                        Else
                            r = 15
                        End If
                        If r > 15 Then r = 15
                        DrawBlockGradient2(g2, x + tx, ty + 10 + (15 - r), 2, 16 - (15 - r), Color.FromArgb(200, CInt(Red2), CInt(Green2), CInt(Blue2)), Color.FromArgb(220, CInt(Red), CInt(Green), CInt(Blue)))
                        If r < 21 Then
                            DrawBlock(g2, -1 + x + tx, ty + 9, 4, 15 - r, 0, 0, 0, 120)
                        End If
                        DrawRectangle(g2, -1 + x + tx, ty + 10, 4, 17, 0, 0, 0, 180, 1)
                    End If
                End If
            End If
        End If


        If useZoom >= 0 Then
            If useZoom = 1 Then
                ' At big zoom only, a non-HQ unit shows its parent HQ's historical picture as a
                ' small sprite. It sits at 1,15 for mirrored regimes and at 57,15 otherwise. A
                ' parent without a historical unit or a picture shows nothing.
                If game.Data.UnitObj(nr).IsHQ = False Then
                    i = game.Data.UnitObj(nr).HQ
                    If i > -1 Then
                        artNr = -1
                        If game.Data.UnitObj(i).Historical > -1 Then
                            If game.Data.HistoricalUnitObj(game.Data.UnitObj(i).Historical).SmallGfx > -1 Then
                                artNr = game.Data.SmallPicNr(game.Data.HistoricalUnitObj(game.Data.UnitObj(i).Historical).SmallGfx)
                            Else
                                If game.Data.HistoricalUnitObj(game.Data.UnitObj(i).Historical).Counter > 0 Then 'um zu vermeiden, dass potentiell 0 genommen wird und garnichts kommt
                                    artNr = game.NATO(game.Data.HistoricalUnitObj(game.Data.UnitObj(i).Historical).Counter)
                                End If
                            End If
                        End If


                        If artNr > -1 Then
                            If game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).Mirror = True Then
                                DrawSimple(g2, BitmapStore.GetBitmap(artNr, -1), 1 + tx, 15 + ty)
                            Else
                                DrawSimple(g2, BitmapStore.GetBitmap(artNr, -1), 57 + tx, 15 + ty)
                            End If
                        End If
                    End If

                End If
            End If

        End If

        ' hideRectangles suppresses only the two white selection frames. The attack frames further
        ' down are drawn regardless of it.
        If hideRectangles = False Then



            'selected Historical
            If useZoom >= 0 Then
                ' The player's own units sharing the selected unit's historical unit get a
                ' translucent white frame. This applies only when that historical unit is split
                ' into more than one sub-unit.
                If game.EditObj.ShowSameHistorical = True Then
                    If game.Data.Turn = game.Data.UnitObj(nr).Regime Then
                        If game.Data.UnitObj(nr).Historical > -1 And game.EditObj.UnitSelected > -1 Then
                            If game.Data.UnitObj(game.EditObj.UnitSelected).Historical > -1 Then
                                If game.Data.UnitObj(nr).Historical = game.Data.UnitObj(game.EditObj.UnitSelected).Historical Then
                                    If game.HandyFunctionsObj.GetHistoricalsSubUnitCount(game.Data.UnitObj(game.EditObj.UnitSelected).Historical) > 1 Then
                                        If useZoom = 1 Then
                                            DrawRectangle(g2, tx + 2, ty + 2, 71, 71, 255, 255, 255, 172, 4)
                                        ElseIf useZoom = 0 Then
                                            DrawRectangle(g2, tx + 1, ty + 1, 35, 35, 255, 255, 255, 172, 2)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If

            'choosed HQ

            If useZoom >= 0 Then
                ' With ShowUnderHQ on and an HQ selected, every unit of the player directly under
                ' that HQ gets the same translucent white frame.
                If game.Data.Turn = game.Data.UnitObj(nr).Regime Then
                    If game.EditObj.ShowUnderHQ = True Then
                        If game.EditObj.UnitSelected > -1 Then
                            If game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ = True Then
                                If game.Data.UnitObj(nr).HQ = game.EditObj.UnitSelected Then
                                    If useZoom = 1 Then
                                        DrawRectangle(g2, tx + 2, ty + 2, 71, 71, 255, 255, 255, 172, 4)
                                    ElseIf useZoom = 0 Then
                                        DrawRectangle(g2, tx + 1, ty + 1, 35, 35, 255, 255, 255, 172, 2)
                                    End If
                                End If
                            End If

                        End If
                    End If
                End If
            End If

        End If

        'If the attacker/dmged Unit is selected
        If OverruleVisBetter = True And ShowAttacker = True Then
            ' The frames are tested in order, so only one is drawn. A possible target gets white,
            ' then an attacker in TempUnitList gets green, then any other own unit gets red while
            ' a damage-producing order is active. All three need ShowAttacker.
            If useZoom = 1 Then
                DrawRectangle(g2, tx, ty, 74, 74, 255, 255, 255, 255, 3)
                DrawRectangle(g2, tx + 1, ty + 1, 72, 72, 000, 000, 000, 255, 1)
            ElseIf useZoom = 0 Then
                DrawRectangle(g2, tx, ty, 37, 37, 255, 255, 255, 255, 2)
                DrawRectangle(g2, tx + 1, ty + 1, 35, 35, 000, 000, 000, 255, 1)
            ElseIf useZoom = -1 Then
                DrawRectangle(g2, tx, ty, 18, 18, 255, 255, 255, 255, 1)
                DrawRectangle(g2, tx + 1, ty + 1, 16, 16, 000, 000, 000, 255, 1)
            End If
        ElseIf isAttacker = True And ShowAttacker = True Then
            If useZoom = 1 Then
                DrawRectangle(g2, tx, ty, 74, 74, 50, 255, 50, 255, 3)
                DrawRectangle(g2, tx + 1, ty + 1, 72, 72, 000, 000, 000, 255, 1)
            ElseIf useZoom = 0 Then
                DrawRectangle(g2, tx, ty, 37, 37, 50, 255, 50, 255, 2)
                DrawRectangle(g2, tx + 1, ty + 1, 35, 35, 000, 000, 000, 255, 1)
            ElseIf useZoom = -1 Then
                DrawRectangle(g2, tx, ty, 18, 18, 50, 255, 50, 255, 1)
                DrawRectangle(g2, tx + 1, ty + 1, 16, 16, 000, 000, 000, 255, 1)
            End If
        ElseIf ShowAttacker = True And game.Data.UnitObj(nr).Regime = game.Data.Turn And producesDmg = True Then
            If useZoom = 1 Then
                DrawRectangle(g2, tx, ty, 74, 74, 255, 50, 50, 255, 3)
                DrawRectangle(g2, tx + 1, ty + 1, 72, 72, 000, 000, 000, 255, 1)
            ElseIf useZoom = 0 Then
                DrawRectangle(g2, tx, ty, 37, 37, 255, 50, 50, 255, 2)
                DrawRectangle(g2, tx + 1, ty + 1, 35, 35, 000, 000, 000, 255, 1)

            ElseIf useZoom = -1 Then
                DrawRectangle(g2, tx, ty, 18, 18, 255, 50, 50, 255, 1)
                DrawRectangle(g2, tx + 1, ty + 1, 16, 16, 000, 000, 000, 255, 1)
            End If

        End If

        ' With toG given, resultBitmap stays Nothing, and Nothing is what is returned.
        If IsNothing(toG) Then
            ' The returned bitmap is the shared field, not a copy. The next call without toG
            ' clears and redraws it, so callers must use or copy it before drawing another unit.
            If useZoom = 1 Then
                resultBitmap = tmpbmp2b
            Else
                resultBitmap = tmpbmp2
            End If
            g2.Dispose()
        End If

        Return resultBitmap

    End Function

End Class
