' Lets the player move troop elements between two units on the selected hex, pour them into a
' newly created battlegroup, or scrap them for a replacement type. Window state lives in
' sourceUnr, targetUnr and the TL selection list, and View redraws everything from that state on
' every change. The mouse handlers follow one pattern: change the state, call View, then return a
' flagged WindowReturnClass. When the source or target changes, SetUnits must run and TL must be
' reset before View. Otherwise sliders from the old unit would stay in their slots, because View
' only fills empty ones.
Option Strict Off
Option Explicit On

Imports System.Math

''' <summary>
''' A modal transfer screen drawn into its own 1000x760 bitmap. It has five panels: source unit
''' list, source element column, target element column, target unit list, and a validation and
''' button strip. Sliders in the source column feed TL, and the Transfer/Scrap button applies TL to
''' the game data.
''' </summary>
Public Class BattlegroupWindowClass
    Inherits WindowClass

    ''' <summary>
    ''' Assigned nowhere in this class, so it stays 0.
    ''' </summary>
    Dim okid As Integer
    Dim cancelid As Integer
    ''' <summary>
    ''' Id of the enabled Transfer or Scrap button. It stays 0 whenever View creates the disabled
    ''' variant, and HandleMouseClick only acts on this id.
    ''' </summary>
    Dim transferid As Integer
    ''' <summary>
    ''' Id of the disabled Transfer or Scrap button. It is kept only so the next View can remove it.
    ''' </summary>
    Dim transfer2id As Integer
    Dim oktextid As Integer
    ''' <summary>
    ''' Unit whose elements are offered for transfer. A value of -1 means none, and View then adopts
    ''' the first unit on the hex.
    ''' </summary>
    Dim sourceUnr As Integer
    ''' <summary>
    ''' Receiving side: a unit number when 0 or higher, -1 for no target, -2 for a new battlegroup,
    ''' or -3 for scrapping. The negative codes come from the click regions View adds with
    ''' MouseData2 set to -2 or -3.
    ''' </summary>
    Dim targetUnr As Integer
    ''' <summary>
    ''' Pending selection, keyed by element number (sfnr). Its weight is the chosen quantity in raw
    ''' element count, not multiplied by the type's Ratio. At most one entry exists per sfnr,
    ''' because both slider handlers remove the old entry before adding the new one.
    ''' </summary>
    Dim TL As SimpleList

    Dim Pic1Id As Integer
    ''' <summary>
    ''' Subpart id of the slider in each visible source row slot, or 0 when the slot is empty. Slot
    ''' numbers restart at 0 on each source page, and a page holds 11 rows, so View only fills slots
    ''' 0 to 10.
    ''' </summary>
    Dim SlidersId(19) As Integer
    ''' <summary>
    ''' Element number bound to the slider in the same slot. This is how a slider click is turned
    ''' back into a TL entry.
    ''' </summary>
    Dim SlidersSfnr(19) As Integer
    Dim SourceNextId As Integer
    Dim SourcePrevId As Integer
    Dim TargetNextId As Integer
    Dim TargetPrevId As Integer
    ''' <summary>
    ''' Page numbers are 1-based. View clamps them to 1..max on every redraw, so the click handlers
    ''' can step them without checking bounds.
    ''' </summary>
    Dim SourcePage As Integer
    Dim TargetPage As Integer
    Dim SourcePageMax As Integer
    Dim TargetPageMax As Integer

    ''' <summary>
    ''' Starts with the unit currently selected on the map as the source and no target, then draws
    ''' immediately.
    ''' </summary>
    Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, 1000, 760, 8)

        TL = New SimpleList


        ' UnitSelected can be -1. In that case View picks the first unit listed on the selected
        ' hex.
        sourceUnr = game.EditObj.UnitSelected
        targetUnr = -1

        ' At construction every slot is still 0, so nothing is removed here. The call keeps the
        ' reset-then-draw order used everywhere else.
        SetUnits()

        View()

    End Sub

    ''' <summary>
    ''' Removes every source slider and zeroes its slot. This matters because View creates a slider
    ''' only in a slot whose id is below 1, so a slider left in place would keep showing the
    ''' previous element's value. SlidersSfnr is not cleared; it is overwritten when a new slider
    ''' takes the slot. The target page buttons do not call this, because sliders belong only to the
    ''' source column.
    ''' </summary>
    Sub SetUnits()
        For a As Integer = 0 To 19
            If SlidersId(a) > 0 Then
                RemoveSubPart(SlidersId(a))
                SlidersId(a) = 0
            End If
        Next

    End Sub

    ''' <summary>
    ''' Subparts get first chance at the tooltip through their own DescriptInfo/Descript. Only when
    ''' none under the cursor has text do the plain click regions supply the title and text.
    ''' </summary>
    Public Overrides Sub HandleToolTip(x As Integer, y As Integer)
        MyBase.HandleToolTip(x, y)

        Dim i As Integer

        If SubPartCounter > -1 Then
            For i = 0 To SubPartCounter
                ' The bounds tests are strict, so a point exactly on a subpart's edge is not
                ' inside it.
                If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then

                    SubPartList(i).DescriptInfo(x - SubPartX(i), y - SubPartY(i))
                    ' An empty Descript lets the search continue to the next subpart and then to
                    ' the click regions.
                    If SubPartList(i).Descript > "" Then
                        game.EditObj.TipButton = True
                        game.EditObj.TipTitle = ""
                        game.EditObj.TipText = SubPartList(i).Descript
                        Return
                    End If
                End If

            Next
        End If

        ' The first matching region wins. Regions added by View carry empty title and text, so for
        ' them this mainly clears the tip text. TipButton is set only for regions with positive
        ' MouseData.
        For i = 0 To MouseCounter
            If x > MouseRect(i).X And x < MouseRect(i).X + MouseRect(i).Width Then
                If y > MouseRect(i).Y And y < MouseRect(i).Y + MouseRect(i).Height Then
                    If MouseData(i) > 0 Then
                        game.EditObj.TipButton = True
                    End If
                    game.EditObj.TipTitle = MouseTitle(i)
                    game.EditObj.TipText = MouseText(i)
                    Exit For

                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Rebuilds the whole window from sourceUnr, targetUnr, TL and the two page numbers. It also
    ''' computes weight, carry and power totals, validates the selection, and decides whether the
    ''' action button is enabled. Buttons are removed and recreated on every call, but sliders are
    ''' not. An existing slider keeps its own value until SetUnits removes it.
    ''' </summary>
    Sub View()
        Dim i As Integer
        Dim m As Integer
        Dim Col As Color
        Dim g As Graphics
        Dim unr As Integer
        Dim hexx As Integer
        Dim hexy As Integer
        ' Stays -1 unless rule variable 486 names a string list. Source rows may only be offered
        ' for scrapping when it is found.
        Dim templistid As Integer = -1
        Dim posx As Integer
        Dim posy As Integer
        Dim wid As Integer
        Dim hei As Integer
        Dim tb As String
        Dim tb1 As String
        Dim tb2 As String
        Dim units As SimpleList
        Dim unitnr As Integer
        Dim hq As Integer
        Dim perpage As Integer
        Dim transferlist As SimpleList
        Dim toelist As SimpleList
        Dim currentlist As SimpleList
        Dim difflist As SimpleList
        Dim extralist As SimpleList
        Dim targethis As Integer
        Dim subpartnr As Integer
        Dim predefunr As Integer
        Dim slotnr As Integer
        Dim targetshown As Integer
        Dim sfnr As Integer
        Dim sftype As Integer
        Dim people As Integer
        Dim qty As Integer
        Dim reinftype As Integer
        Dim othersfnr As Integer
        Dim othertype As Integer
        Dim otherpeople As Integer
        Dim addqty As Integer
        Dim selectedqty As Integer
        Dim spriteid As Integer
        Dim bmp As Bitmap
        Dim val1 As Integer
        Dim val2 As Integer
        Dim nolimit As Integer
        Dim canselect As Boolean
        Dim tsubpart As SubPartClass
        Dim blocked As Boolean
        Dim errorlist As SimpleStringList
        Dim skiplimit As Integer
        Dim linecount As Integer
        Dim pos As Integer
        Dim sizeb As SizeF

        ' Running totals for the source as it would be after the transfer. They are locals, so
        ' every redraw starts them from zero.
        Dim sourcecarry As Integer
        Dim sourcemanpwgt As Integer
        Dim sourcemanpcar As Integer
        Dim sourcepower As Integer
        Dim sourceweight As Integer

        ' Running totals for the target as it would be after the transfer, including elements
        ' still only selected in TL.
        Dim targetcarry As Integer
        Dim targetmanpwgt As Integer
        Dim targetmanpcar As Integer
        Dim targetpower As Integer
        Dim targetweight As Integer

        ' Both unit lists are read from this hex, the one selected on the main map.
        hexx = game.SelectX
        hexy = game.SelectY

        ' Every button subpart is removed before being added again further down. Without this,
        ' each redraw would stack another copy with a new id, and the click handler would stop
        ' matching the ids stored in these fields.
        If cancelid > 0 Then
            RemoveSubPart(cancelid)
            cancelid = 0
        End If

        If transferid > 0 Then
            RemoveSubPart(transferid)
            transferid = 0
        End If

        If transfer2id > 0 Then
            RemoveSubPart(transfer2id)
            transfer2id = 0
        End If

        If SourceNextId > 0 Then
            RemoveSubPart(SourceNextId)
            SourceNextId = 0
        End If

        If SourcePrevId > 0 Then
            RemoveSubPart(SourcePrevId)
            SourcePrevId = 0
        End If

        If TargetNextId > 0 Then
            RemoveSubPart(TargetNextId)
            TargetNextId = 0
        End If

        If TargetPrevId > 0 Then
            RemoveSubPart(TargetPrevId)
            TargetPrevId = 0
        End If

        ' Drops selections whose quantity is 0 or less, such as a slider dragged back to zero. An
        ' empty TL then makes TL.Counter -1, which leaves the action button disabled.
        TL.removeWeight0orLower()

        Col = Color.FromArgb(255, 255, 255, 255)


        ' Click regions are rebuilt along with the drawing, so regions from a previous layout
        ' cannot linger over new rows.
        ClearMouse()

        NewBackGroundAndClearAll(1000, 760)

        g = Graphics.FromImage(OwnBitmap)


        DrawMod.DrawMessFrame(OwnBitmap, g, 0, 0, 1000, 760)


        ' BackBitmap is copied after only the frame is drawn, before any list, text or button is
        ' painted.
        BackBitmap = CType(OwnBitmap.Clone, Bitmap)


        ' Historical template for a new battlegroup for the current regime, or -1 when there is
        ' none. It supplies the new unit's label, its PP cost and the PP check.
        unr = game.HandyFunctionsObj.GetBattlegroupTemplate(game.Data.Turn)

        If game.Data.RuleVar(486) > 0 Then
            ' The scrap list's handle. Source rows test it per people before they can be scrapped.
            templistid = game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(486)))
        End If

        ' header blocks
        posx = 5
        wid = 980
        hei = 110
        posy = 10

        ' Four header blocks, left to right: the source list title (235 wide), the source summary
        ' (235), the target summary (255), and the target list title (235).
        DrawMod.DrawBlockGradient2(g, posx, posy, 235, 40, game.BradatroCol1, game.BradatroCol2)
        DrawMod.DrawBlockGradient2(g, posx + 240, posy, 235, hei, game.BradatroCol1, game.BradatroCol2)
        DrawMod.DrawBlockGradient2(g, posx + 480, posy, 255, hei, game.BradatroCol1, game.BradatroCol2)
        DrawMod.DrawBlockGradient2(g, posx + 740, posy, 235, 40, game.BradatroCol1, game.BradatroCol2)

        tb = "Source unit list"
        DrawMod.DrawTextColouredBradatroCenter(g, tb, game.BradatroFont3, posx + 120, posy + 10, Color.White, False)
        tb = "Target unit list"
        DrawMod.DrawTextColouredBradatroCenter(g, tb, game.BradatroFont3, posx + 840, posy + 10, Color.White, False)

        ' source unit list
        posx = 5
        posy = 52
        wid = 235
        hei = 37

        units = New SimpleList

        ' Collects every unit on the hex in hex order. If no source is set yet, the first unit
        ' becomes the source. For example, a hex holding units 12 and 40 with nothing selected
        ' makes 12 the source.
        For i = 0 To game.Data.MapObj(0).HexObj(hexx, hexy).UnitCounter
            unitnr = game.Data.MapObj(0).HexObj(hexx, hexy).UnitList(i)
            If sourceUnr = -1 Then
                sourceUnr = unitnr
            End If
            units.Add(unitnr, 1, 0, 0, 0, 0, 0, True, False)
        Next

        For i = 0 To units.Counter
            unitnr = units.Id(i)
            ' The source row is drawn lighter with a white outline. The current target is tinted
            ' red in this column. All other units get the plain dark block.
            If unitnr = sourceUnr Then
                DrawMod.DrawBlock(g, posx, posy, wid, hei, 0, 0, 0, 64)
                DrawMod.DrawRectangle(g, posx, posy - 1, wid, hei + 2, Col.R, Col.G, Col.B, Col.A, 1)
            ElseIf unitnr = targetUnr Then
                DrawMod.DrawBlock(g, posx, posy, wid, hei, 128, 0, 0, 128)
            Else
                DrawMod.DrawBlock(g, posx, posy, wid, hei, 0, 0, 0, 128)
            End If

            game.CustomBitmapObj.DrawUnit(unitnr, False, g, posx + 8, posy, False, -1, -1, -1, False, -1)

            tb = game.Data.UnitObj(unitnr).Name
            ' Long names are cut to 25 characters plus a period, so a 30-character name is shown
            ' as 26 characters.
            If tb.Length > 25 Then
                tb = Left(tb, 25) & "."
            End If
            DrawMod.DrawTextColouredBradatro(g, tb, game.BradatroFont4, posx + 50, posy + 5, Color.White, False)

            hq = game.Data.UnitObj(unitnr).HQ
            If hq > -1 Then
                tb = "HQ: " & game.Data.UnitObj(hq).Name
            Else
                tb = "no HQ"
            End If
            DrawMod.DrawTextColouredBradatro(g, tb, game.BradatroFont5, posx + 52, posy + 22, Color.LightGray, False)

            ' The current target gets no click region here, so the same unit can never be both
            ' source and target.
            If unitnr <> targetUnr Then
                AddMouse(New Rectangle(posx, posy, wid, hei), "", "", 1, unitnr)
            End If

            ' Each row is 37 pixels high with a 2-pixel gap. The unit lists have no paging.
            posy += 39
        Next

        ' target unit list
        posx = 745
        posy = 52
        wid = 235
        hei = 37

        ' Rebuilt from the hex instead of reusing the source list, because that list may have been
        ' consumed above.
        units = New SimpleList

        For i = 0 To game.Data.MapObj(0).HexObj(hexx, hexy).UnitCounter
            unitnr = game.Data.MapObj(0).HexObj(hexx, hexy).UnitList(i)
            units.Add(unitnr, 1, 0, 0, 0, 0, 0, True, False)
        Next

        ' The Scrap & Scuttle entry exists only while rule variable 486 is positive. Its click
        ' region passes -3 as the target code.
        If game.Data.RuleVar(486) > 0 Then
            If targetUnr = -3 Then
                DrawMod.DrawBlock(g, posx, posy, wid, hei, 0, 0, 0, 64)
                DrawMod.DrawRectangle(g, posx, posy - 1, wid, hei + 2, Col.R, Col.G, Col.B, Col.A, 1)
            Else
                DrawMod.DrawBlock(g, posx, posy, wid, hei, 0, 0, 0, 128)
            End If

            tb = "Scrap & Scuttle"
            DrawMod.DrawTextColouredBradatro(g, tb, game.BradatroFont4, posx + 50, posy + 5, Color.White, False)
            tb = "Destroys selected equipment"
            DrawMod.DrawTextColouredBradatro(g, tb, game.BradatroFont5, posx + 52, posy + 22, Color.LightGray, False)

            ' MouseData 2 marks a target-column click, and MouseData2 carries the target code
            ' handled in HandleMouseClick.
            AddMouse(New Rectangle(posx, posy, wid, hei), "", "", 2, -3)

            posy += 39
        End If

        ' The new-battlegroup entry appears only when a template exists for the regime. Its click
        ' region passes -2.
        If game.HandyFunctionsObj.GetBattlegroupTemplate(game.Data.Turn) > -1 Then
            If targetUnr = -2 Then
                DrawMod.DrawBlock(g, posx, posy, wid, hei, 0, 0, 0, 64)
                DrawMod.DrawRectangle(g, posx, posy - 1, wid, hei + 2, Col.R, Col.G, Col.B, Col.A, 1)
            Else
                DrawMod.DrawBlock(g, posx, posy, wid, hei, 0, 0, 0, 128)
            End If

            tb = "New Battlegroup"
            ' With a template, the label uses the template's name and appends its PP cost when the
            ' cost is positive, for example "New <name> [20pp]".
            If unr > -1 Then
                tb = "New " & game.Data.HistoricalUnitObj(unr).Name
                If game.Data.HistoricalUnitObj(unr).PP > 0 Then
                    tb = tb & " [" & game.Data.HistoricalUnitObj(unr).PP.ToString() & "pp]"
                End If
            End If
            DrawMod.DrawTextColouredBradatro(g, tb, game.BradatroFont4, posx + 50, posy + 5, Color.White, False)
            tb = "Newly created Battlegroup"
            DrawMod.DrawTextColouredBradatro(g, tb, game.BradatroFont5, posx + 52, posy + 22, Color.LightGray, False)

            AddMouse(New Rectangle(posx, posy, wid, hei), "", "", 2, -2)

            posy += 39
        End If

        ' Real units follow the optional Scrap and New entries, so their rows start lower when
        ' those entries are shown.
        For i = 0 To units.Counter
            unitnr = units.Id(i)
            If unitnr = targetUnr Then
                DrawMod.DrawBlock(g, posx, posy, wid, hei, 0, 0, 0, 64)
                DrawMod.DrawRectangle(g, posx, posy - 1, wid, hei + 2, Col.R, Col.G, Col.B, Col.A, 1)
            ElseIf unitnr = sourceUnr Then
                DrawMod.DrawBlock(g, posx, posy, wid, hei, 128, 0, 0, 128)
            Else
                DrawMod.DrawBlock(g, posx, posy, wid, hei, 0, 0, 0, 128)
            End If

            game.CustomBitmapObj.DrawUnit(unitnr, False, g, posx + 8, posy, False, -1, -1, -1, False, -1)

            tb = game.Data.UnitObj(unitnr).Name
            If tb.Length > 25 Then
                tb = Left(tb, 25) & "."
            End If
            DrawMod.DrawTextColouredBradatro(g, tb, game.BradatroFont4, posx + 50, posy + 5, Color.White, False)

            hq = game.Data.UnitObj(unitnr).HQ
            If hq > -1 Then
                tb = "HQ: " & game.Data.UnitObj(hq).Name
            Else
                tb = "no HQ"
            End If
            DrawMod.DrawTextColouredBradatro(g, tb, game.BradatroFont5, posx + 52, posy + 22, Color.LightGray, False)

            ' The source unit is listed in red but is not clickable as a target.
            If unitnr <> sourceUnr Then
                AddMouse(New Rectangle(posx, posy, wid, hei), "", "", 2, unitnr)
            End If

            posy += 39
        Next

        ' target troops
        perpage = 11
        posx = 485
        posy = 125
        wid = 255
        hei = 40

        ' Works on a copy because the target-row loop removes matched entries from it. TL itself
        ' must keep every selection for the sliders and for the transfer.
        transferlist = TL.Clone()
        toelist = New SimpleList
        currentlist = New SimpleList
        targethis = -1
        slotnr = -1

        ' toelist is the target's organisational template, built from the predefined unit of its
        ' historical subpart and keyed by reinforcement type with people as extra data. It stays
        ' empty when the target has no historical link or a subpart value of 0 or less.
        If targetUnr > -1 Then
            targethis = game.Data.UnitObj(targetUnr).Historical
            subpartnr = game.Data.UnitObj(targetUnr).HistoricalSubPart
            If targethis > -1 Then
                predefunr = game.Data.HistoricalUnitObj(targethis).SubParts(subpartnr)
                If predefunr > 0 Then
                    predefunr = game.HandyFunctionsObj.GetPreDef(predefunr)
                    For i = 0 To game.Data.UnitObj(predefunr).SFCount
                        sfnr = game.Data.UnitObj(predefunr).SFList(i)
                        sftype = game.Data.SFObj(sfnr).Type
                        people = game.Data.SFObj(sfnr).People
                        qty = game.Data.SFObj(sfnr).Qty
                        reinftype = game.Data.SFTypeObj(sftype).ReinforcementType
                        toelist.AddWeight(reinftype, qty, people, 0, 0, 0, 0, True, False, False)
                    Next
                End If
            End If

            ' currentlist starts with what the target already holds. The next loop adds the
            ' pending transfer, so together they give the target's size after the transfer,
            ' grouped the same way as toelist.
            For i = 0 To game.Data.UnitObj(targetUnr).SFCount
                sfnr = game.Data.UnitObj(targetUnr).SFList(i)
                sftype = game.Data.SFObj(sfnr).Type
                people = game.Data.SFObj(sfnr).People
                qty = game.Data.SFObj(sfnr).Qty
                reinftype = game.Data.SFTypeObj(sftype).ReinforcementType
                currentlist.AddWeight(reinftype, qty, people, 0, 0, 0, 0, True, False, False)
            Next
        End If

        ' TL weights are raw element counts, so selections are added to currentlist unscaled,
        ' matching the Qty values used for the existing elements.
        For i = 0 To transferlist.Counter
            sfnr = transferlist.Id(i)
            sftype = game.Data.SFObj(sfnr).Type
            people = game.Data.SFObj(sfnr).People
            reinftype = game.Data.SFTypeObj(sftype).ReinforcementType
            currentlist.AddWeight(reinftype, transferlist.Weight(i), people, 0, 0, 0, 0, True, False, False)
        Next

        ' TOE minus current. A negative weight means the transfer would push a reinforcement group
        ' past the template. For example, a template of 10, 8 already present and 3 selected
        ' leaves -1, which the validation step reports as exceeding the limit.
        difflist = toelist.Clone()
        difflist.RemoveWeight(currentlist)

        ' extralist holds the selected elements whose type and people match no element already in
        ' the target. These become extra rows, and the list is used only to size the target page
        ' count.
        extralist = transferlist.Clone()

        If targetUnr > -1 Then
            For i = 0 To game.Data.UnitObj(targetUnr).SFCount
                sfnr = game.Data.UnitObj(targetUnr).SFList(i)
                sftype = game.Data.SFObj(sfnr).Type
                people = game.Data.SFObj(sfnr).People
                ' Counting down keeps RemoveNr from shifting entries that are still to be visited.
                For m = transferlist.Counter To 0 Step -1
                    othersfnr = transferlist.Id(m)
                    othertype = game.Data.SFObj(othersfnr).Type
                    otherpeople = game.Data.SFObj(othersfnr).People
                    If othertype = sftype And otherpeople = people Then
                        extralist.RemoveNr(m)
                    End If
                Next
            Next
        End If

        If targetUnr > -1 Then
            ' One row per target element plus one per unmatched selection. For example, 15 target
            ' elements (SFCount 14) and 2 extras (Counter 1) give Ceiling(17/11) = 2 pages.
            TargetPageMax = CInt(Math.Ceiling((game.Data.UnitObj(targetUnr).SFCount + 1 + extralist.Counter + 1) / perpage))
        Else
            TargetPageMax = CInt(Math.Ceiling((0 + extralist.Counter + 1) / perpage))
        End If

        ' TargetPage is kept across target changes and page clicks, so it is pulled back into
        ' 1..TargetPageMax here. An empty target still shows page 1/1.
        If TargetPageMax < 1 Then
            TargetPageMax = 1
        End If
        If TargetPage < 1 Then
            TargetPage = 1
        End If
        If TargetPage > TargetPageMax Then
            TargetPage = TargetPageMax
        End If

        ' Every target element is processed for the totals, but only those on the current page are
        ' drawn. Matching selections are folded in as addqty and removed from transferlist, so the
        ' next section shows only unmatched selections.
        If targetUnr > -1 Then
            For i = 0 To game.Data.UnitObj(targetUnr).SFCount
                sfnr = game.Data.UnitObj(targetUnr).SFList(i)
                sftype = game.Data.SFObj(sfnr).Type
                reinftype = game.Data.SFTypeObj(sftype).ReinforcementType
                people = game.Data.SFObj(sfnr).People
                qty = game.Data.SFObj(sfnr).Qty
                addqty = 0

                ' A selection matches by element type and people, not by element number. Several
                ' selections of the same kind add up into one addqty.
                For m = transferlist.Counter To 0 Step -1
                    othersfnr = transferlist.Id(m)
                    othertype = game.Data.SFObj(othersfnr).Type
                    otherpeople = game.Data.SFObj(othersfnr).People
                    If othertype = sftype And otherpeople = people Then
                        addqty += transferlist.Weight(m)
                        transferlist.RemoveNr(m)
                    End If
                Next

                If addqty <= 0 Then
                    addqty = 0
                End If

                ' Elements with CarryCap below 1 and a movement type that maps to 2 count as load,
                ' both weight and manpower weight. Elements whose movement type does not map to 2
                ' count as lift, both carry and manpower carry. Power counts for every element.
                If game.Data.SFTypeObj(sftype).CarryCap < 1 And game.Data.transportMovementType(game.Data.SFTypeObj(sftype).MoveType) = 2 Then
                    targetweight += game.Data.SFTypeObj(sftype).Weight * (qty + addqty)
                End If
                If game.Data.SFTypeObj(sftype).CarryCap < 1 And game.Data.transportMovementType(game.Data.SFTypeObj(sftype).MoveType) = 2 Then
                    targetmanpwgt += game.Data.SFTypeObj(sftype).manpower * (qty + addqty)
                End If
                If game.Data.transportMovementType(game.Data.SFTypeObj(sftype).MoveType) <> 2 Then
                    targetcarry += game.Data.SFTypeObj(sftype).CarryCap * (qty + addqty)
                End If
                If game.Data.transportMovementType(game.Data.SFTypeObj(sftype).MoveType) <> 2 Then
                    targetmanpcar += game.Data.SFTypeObj(sftype).manpowerCarry * (qty + addqty)
                End If
                targetpower += game.Data.SFTypeObj(sftype).PowerPts * (qty + addqty)

                ' Row i is drawn when it falls inside the page window. Page 2, for example, shows
                ' rows 11 to 21.
                If i >= (TargetPage - 1) * perpage And i <= (TargetPage - 1) * perpage + (perpage - 1) Then
                    DrawMod.DrawBlock(g, posx, posy, wid, hei, 0, 0, 0, 128)
                    slotnr += 1

                    spriteid = game.Data.SFTypeObj(sftype).SymbolSpriteID
                    bmp = BitmapStore.GetBitmap(spriteid, 0)
                    DrawMod.DrawWithArtCode(g, bmp, 34, 17, sftype, people, posx + 3, posy + 7, -1, -1)

                    ' Quantities are shown multiplied by the type's Ratio. Three elements with
                    ' Ratio 10 and one more selected display as "40x" with "+10".
                    val1 = qty * game.Data.SFTypeObj(sftype).Ratio
                    val2 = addqty * game.Data.SFTypeObj(sftype).Ratio
                    tb = (val1 + val2).ToString() & "x " & game.Data.SFTypeObj(sftype).Name & "(" & Left(game.Data.PeopleObj(people).Name, 3) & ")"
                    DrawMod.DrawTextColouredBradatro(g, tb, game.BradatroFont4, posx + 65, posy + 2, Color.White, False)

                    If targetUnr = -3 Then
                        tb = game.Data.SFTypeObj(sftype).scrapable.ToString() & "%"
                        DrawMod.DrawTextColouredBradatro(g, tb, game.BradatroFont4, posx + wid - 40, posy + 15, Color.White, False)
                    ElseIf val2 > 0 Then
                        tb = "+" & val2.ToString()
                        DrawMod.DrawTextColouredBradatro(g, tb, game.BradatroFont4, posx + wid - 40, posy + 15, Color.White, False)
                    End If

                    ' The limit line needs a reinforcement type and a historical target. It
                    ' compares current against template, each scaled by ReinfRatio, and shows red
                    ' when current is larger.
                    If reinftype > -1 And targethis > -1 And targetUnr > -1 Then
                        val1 = currentlist.FindWeight(reinftype, people, -1, -1, -1, -1) * game.Data.ReinfRatio(reinftype)
                        val2 = toelist.FindWeight(reinftype, people, -1, -1, -1, -1) * game.Data.ReinfRatio(reinftype)
                        nolimit = 0
                        If targetUnr > -1 AndAlso game.Data.UnitObj(targetUnr).Historical > -1 AndAlso game.Data.HistoricalUnitObj(game.Data.UnitObj(targetUnr).Historical).Type = 8 Then
                            nolimit = 1
                        End If
                        ' Battlegroups and targets whose historical type is 8 are exempt, as is a
                        ' type with neither current nor template strength. These show the no-limit
                        ' text instead.
                        If (val1 > 0 Or val2 > 0) And Not game.HandyFunctionsObj.CheckIsBattlegroup(targetUnr) And nolimit = 0 Then
                            tb = "Reinf. max: " & val1.ToString() & "/" & val2.ToString()
                            If val1 > val2 Then
                                DrawMod.DrawTextColouredBradatro(g, tb, game.BradatroFont4, posx + 65, posy + 20, Color.Red, False)
                            Else
                                DrawMod.DrawTextColouredBradatro(g, tb, game.BradatroFont4, posx + 65, posy + 20, Color.Gray, False)
                            End If
                        Else
                            tb = "No organisational limit"
                            DrawMod.DrawTextColouredBradatro(g, tb, game.BradatroFont4, posx + 65, posy + 20, Color.Gray, False)
                        End If
                    Else
                        tb = "No organisational limit"
                        DrawMod.DrawTextColouredBradatro(g, tb, game.BradatroFont4, posx + 65, posy + 20, Color.Gray, False)
                    End If

                    posy += 42
                End If
            Next
        End If

        ' targetshown is the row index of the last target row, or -1 if none.
        ' The extra rows are positioned after it.
        targetshown = -1
        If targetUnr > -1 Then
            targetshown = game.Data.UnitObj(targetUnr).SFCount
        End If

        ' Unmatched selections are listed after the target's own rows for a real target, a new
        ' battlegroup or scrapping. With no target chosen (-1), neither these rows nor the target
        ' totals are computed.
        If targetUnr = -2 Or targetUnr = -3 Or targetUnr > -1 Then
            For i = 0 To transferlist.Counter
                sfnr = transferlist.Id(i)
                sftype = game.Data.SFObj(sfnr).Type
                reinftype = game.Data.SFTypeObj(sftype).ReinforcementType
                people = game.Data.SFObj(sfnr).People
                qty = game.Data.SFObj(sfnr).Qty
                addqty = transferlist.Weight(i)

                If addqty <= 0 Then
                    addqty = 0
                End If

                If game.Data.SFTypeObj(sftype).CarryCap < 1 And game.Data.transportMovementType(game.Data.SFTypeObj(sftype).MoveType) = 2 Then
                    targetweight += game.Data.SFTypeObj(sftype).Weight * addqty
                End If
                If game.Data.SFTypeObj(sftype).CarryCap < 1 And game.Data.transportMovementType(game.Data.SFTypeObj(sftype).MoveType) = 2 Then
                    targetmanpwgt += game.Data.SFTypeObj(sftype).manpower * addqty
                End If
                If game.Data.transportMovementType(game.Data.SFTypeObj(sftype).MoveType) <> 2 Then
                    targetcarry += game.Data.SFTypeObj(sftype).CarryCap * addqty
                End If
                If game.Data.transportMovementType(game.Data.SFTypeObj(sftype).MoveType) <> 2 Then
                    targetmanpcar += game.Data.SFTypeObj(sftype).manpowerCarry * addqty
                End If
                targetpower += game.Data.SFTypeObj(sftype).PowerPts * addqty

                ' Rows continue numbering after the target's elements. With 5 target elements
                ' (targetshown 4), the first extra is row 5. For a new battlegroup or scrap,
                ' targetshown is -1, so extras start at row 0.
                If i + targetshown + 1 >= (TargetPage - 1) * perpage And i + targetshown + 1 <= (TargetPage - 1) * perpage + (perpage - 1) Then
                    DrawMod.DrawBlock(g, posx, posy, wid, hei, 0, 0, 0, 128)
                    slotnr += 1

                    spriteid = game.Data.SFTypeObj(sftype).SymbolSpriteID
                    bmp = BitmapStore.GetBitmap(spriteid, 0)
                    DrawMod.DrawWithArtCode(g, bmp, 34, 17, sftype, people, posx + 3, posy + 7, -1, -1)

                    ' The target holds none of these yet, so the whole count is shown as the added
                    ' amount.
                    val1 = 0
                    val2 = addqty * game.Data.SFTypeObj(sftype).Ratio
                    tb = (val1 + val2).ToString() & "x " & game.Data.SFTypeObj(sftype).Name & "(" & Left(game.Data.PeopleObj(people).Name, 3) & ")"
                    DrawMod.DrawTextColouredBradatro(g, tb, game.BradatroFont4, posx + 65, posy + 2, Color.White, False)

                    If targetUnr = -3 Then
                        tb = game.Data.SFTypeObj(sftype).scrapable.ToString() & "%"
                        DrawMod.DrawTextColouredBradatro(g, tb, game.BradatroFont4, posx + wid - 40, posy + 15, Color.White, False)
                    ElseIf val2 > 0 Then
                        tb = "+" & val2.ToString()
                        DrawMod.DrawTextColouredBradatro(g, tb, game.BradatroFont4, posx + wid - 40, posy + 15, Color.White, False)
                    End If

                    ' The scrap target always gets this label. The organisational check below
                    ' applies only to a real unit with a historical link.
                    If targetUnr = -3 Then
                        tb = "Earmarked for scrapping"
                        DrawMod.DrawTextColouredBradatro(g, tb, game.BradatroFont4, posx + 65, posy + 20, Color.Gray, False)
                    ElseIf reinftype > -1 And targethis > -1 And targetUnr > -1 Then
                        val1 = currentlist.FindWeight(reinftype, people, -1, -1, -1, -1) * game.Data.ReinfRatio(reinftype)
                        val2 = toelist.FindWeight(reinftype, people, -1, -1, -1, -1) * game.Data.ReinfRatio(reinftype)
                        nolimit = 0
                        If targetUnr > -1 AndAlso game.Data.UnitObj(targetUnr).Historical > -1 AndAlso game.Data.HistoricalUnitObj(game.Data.UnitObj(targetUnr).Historical).Type = 8 Then
                            nolimit = 1
                        End If
                        If (val1 > 0 Or val2 > 0) And Not game.HandyFunctionsObj.CheckIsBattlegroup(targetUnr) And nolimit = 0 Then
                            tb = "Reinf. max: " & val1.ToString() & "/" & val2.ToString()
                            If val1 > val2 Then
                                DrawMod.DrawTextColouredBradatro(g, tb, game.BradatroFont4, posx + 65, posy + 20, Color.Red, False)
                            Else
                                DrawMod.DrawTextColouredBradatro(g, tb, game.BradatroFont4, posx + 65, posy + 20, Color.Gray, False)
                            End If
                        Else
                            tb = "No organisational limit"
                            DrawMod.DrawTextColouredBradatro(g, tb, game.BradatroFont4, posx + 65, posy + 20, Color.Gray, False)
                        End If
                    Else
                        tb = "No organisational limit"
                        DrawMod.DrawTextColouredBradatro(g, tb, game.BradatroFont4, posx + 65, posy + 20, Color.Gray, False)
                    End If

                    posy += 42
                End If
            Next
        End If

        ' The page bar sits at a fixed height, however many rows the page drew.
        posy = 125 + perpage * 42
        DrawMod.DrawBlock(g, posx, posy, wid, hei, 0, 0, 0, 128)

        ' Previous and next buttons are always created, in an enabled or a disabled form depending
        ' on whether another page exists. A step past the ends is undone by the clamp at the next
        ' View.
        If TargetPage > 1 Then
            tsubpart = New TextButtonPartClass(" < ", 50, "", OwnBitmap, posx + 10, posy + 4, False, False, 35, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0)
            TargetPrevId = AddSubPart(tsubpart, posx + 10, posy + 4, 50, 35, 1)
        Else
            tsubpart = New TextButtonPartClass(" < ", 50, "", OwnBitmap, posx + 10, posy + 4, True, False, 35, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0)
            TargetPrevId = AddSubPart(tsubpart, posx + 10, posy + 4, 50, 35, 0)
        End If

        If TargetPage < TargetPageMax Then
            tsubpart = New TextButtonPartClass(" > ", 50, "", OwnBitmap, posx + 200, posy + 4, False, False, 35, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0)
            TargetNextId = AddSubPart(tsubpart, posx + 200, posy + 4, 50, 35, 1)
        Else
            tsubpart = New TextButtonPartClass(" > ", 50, "", OwnBitmap, posx + 200, posy + 4, True, False, 35, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0)
            TargetNextId = AddSubPart(tsubpart, posx + 200, posy + 4, 50, 35, 0)
        End If

        tb = TargetPage.ToString() & "/" & TargetPageMax.ToString()
        DrawMod.DrawTextColouredBradatroCenter(g, tb, game.BradatroFont4, posx + 130, posy + 12, Color.White, False)

        ' source troops
        posx = 245
        posy = 125
        wid = 235
        hei = 40

        ' The source page count uses only the source's own elements, one row each.
        If sourceUnr > -1 Then
            SourcePageMax = CInt(Math.Ceiling((game.Data.UnitObj(sourceUnr).SFCount + 1) / perpage))
        Else
            SourcePageMax = CInt(Math.Ceiling(0 + extralist.Counter + 1) / perpage)
        End If

        If SourcePageMax < 1 Then
            SourcePageMax = 1
        End If
        If SourcePage < 1 Then
            SourcePage = 1
        End If
        If SourcePage > SourcePageMax Then
            SourcePage = SourcePageMax
        End If

        If sourceUnr > -1 Then
            slotnr = -1
            ' Totals show the source after the transfer: each element contributes its quantity
            ' minus the selected amount. A row with 6 elements of which 2 are selected counts as
            ' 4.
            For i = 0 To game.Data.UnitObj(sourceUnr).SFCount
                sfnr = game.Data.UnitObj(sourceUnr).SFList(i)
                sftype = game.Data.SFObj(sfnr).Type
                people = game.Data.SFObj(sfnr).People
                reinftype = game.Data.SFTypeObj(sftype).ReinforcementType
                qty = game.Data.SFObj(sfnr).Qty
                ' A value of 0 or less from FindWeight, including an element with no selection, is
                ' treated as nothing selected.
                selectedqty = TL.FindWeight(sfnr, -1, -1, -1, -1, -1)

                If selectedqty <= 0 Then
                    selectedqty = 0
                End If

                If game.Data.SFTypeObj(sftype).CarryCap < 1 And game.Data.transportMovementType(game.Data.SFTypeObj(sftype).MoveType) = 2 Then
                    sourcemanpwgt += game.Data.SFTypeObj(sftype).manpower * (qty - selectedqty)
                End If
                If game.Data.SFTypeObj(sftype).CarryCap < 1 And game.Data.transportMovementType(game.Data.SFTypeObj(sftype).MoveType) = 2 Then
                    sourceweight += game.Data.SFTypeObj(sftype).Weight * (qty - selectedqty)
                End If
                If game.Data.transportMovementType(game.Data.SFTypeObj(sftype).MoveType) <> 2 Then
                    sourcecarry += game.Data.SFTypeObj(sftype).CarryCap * (qty - selectedqty)
                End If
                If game.Data.transportMovementType(game.Data.SFTypeObj(sftype).MoveType) <> 2 Then
                    sourcemanpcar += game.Data.SFTypeObj(sftype).manpowerCarry * (qty - selectedqty)
                End If
                sourcepower += game.Data.SFTypeObj(sftype).PowerPts * (qty - selectedqty)

                If i >= (SourcePage - 1) * perpage And i <= (SourcePage - 1) * perpage + (perpage - 1) Then
                    ' Selectability is decided in layers. First, the element's reinforcement type
                    ' must exist in the target template, matching people as well unless
                    ' Data.Product is 7. Then a battlegroup target, or any negative target code,
                    ' lifts that requirement. Scrapping then imposes its own test, and a target of
                    ' historical type 8 lifts everything.
                    canselect = True

                    If reinftype > -1 Then
                        If game.Data.Product = 7 Then
                            If toelist.FindWeight(reinftype, -1, -1, -1, -1, -1) <= 0 Then
                                canselect = False
                            End If
                        ElseIf toelist.FindWeight(reinftype, people, -1, -1, -1, -1) <= 0 Then
                            canselect = False
                        End If
                    Else
                        canselect = False
                    End If

                    If targetUnr > -1 Then
                        If game.HandyFunctionsObj.CheckIsBattlegroup(targetUnr) Then
                            canselect = True
                        End If
                    Else
                        ' Covers no target, new battlegroup and scrap. For scrap, the block below
                        ' can still refuse the row.
                        canselect = True
                    End If

                    ' A scrap row needs the scrap list, a value of at least 1 from it for this
                    ' element's people, and a positive scrapable percentage on the element type.
                    If targetUnr = -3 Then
                        If templistid > -1 Then
                            val1 = CInt(game.Data.StringListObj(templistid).GetData(0, people, 1))
                            If val1 < 1 Then
                                canselect = False
                            End If
                            If game.Data.SFTypeObj(sftype).scrapable <= 0 Then
                                canselect = False
                            End If
                        Else
                            canselect = False
                        End If
                    End If

                    If targetUnr > -1 AndAlso game.Data.UnitObj(targetUnr).Historical > -1 AndAlso game.Data.HistoricalUnitObj(game.Data.UnitObj(targetUnr).Historical).Type = 8 Then
                        canselect = True
                    End If

                    ' Rows that cannot be selected get a red background and plain text instead of
                    ' a slider.
                    If canselect Then
                        DrawMod.DrawBlock(g, posx, posy, wid, hei, 0, 0, 0, 128)
                    Else
                        DrawMod.DrawBlock(g, posx, posy, wid, hei, 128, 0, 0, 128)
                    End If

                    slotnr += 1

                    spriteid = game.Data.SFTypeObj(sftype).SymbolSpriteID
                    bmp = BitmapStore.GetBitmap(spriteid, 0)
                    DrawMod.DrawWithArtCode(g, bmp, 34, 17, sftype, people, posx + 3, posy + 7, -1, -1)

                    val1 = qty * game.Data.SFTypeObj(sftype).Ratio
                    tb = val1.ToString() & "x " & game.Data.SFTypeObj(sftype).Name & "(" & Left(game.Data.PeopleObj(people).Name, 3) & ")"

                    ' The slider covers 0 to qty*Ratio in steps of Ratio and starts at the current
                    ' selection. It is created only in an empty slot, so a slider that already
                    ' exists keeps its value across redraws.
                    If canselect Or targetUnr = -2 Then
                        If SlidersId(slotnr) < 1 Then
                            tsubpart = New NumberSliderSubPartClass2(game, "", " of " & val1.ToString() & "x " & game.Data.SFTypeObj(sftype).Name & "(" & Left(game.Data.PeopleObj(people).Name, 3) & ")", 190, 0, qty * game.Data.SFTypeObj(sftype).Ratio, selectedqty * game.Data.SFTypeObj(sftype).Ratio, False, game.Data.SFTypeObj(sftype).Ratio, OwnBitmap, posx + 45, posy + 0, False)
                            SlidersId(slotnr) = AddSubPart(tsubpart, posx + 45, posy + 0, 190, 40, 0)
                            ' Binds the slot to this element, so the slider handlers know which TL
                            ' entry to replace.
                            SlidersSfnr(slotnr) = sfnr
                        End If
                    ElseIf targetUnr = -3 Then
                        DrawMod.DrawTextColouredBradatro(g, tb, game.BradatroFont4, posx + 65, posy + 2, Color.White, False)
                        DrawMod.DrawTextColouredBradatro(g, "Cannot be Scrapped", game.BradatroFont4, posx + 65, posy + 20, Color.Gray, False)
                    Else
                        DrawMod.DrawTextColouredBradatro(g, tb, game.BradatroFont4, posx + 65, posy + 2, Color.White, False)
                        DrawMod.DrawTextColouredBradatro(g, "No Target Unit TOE match", game.BradatroFont4, posx + 65, posy + 20, Color.Gray, False)
                    End If

                    posy += 42
                End If
            Next
        End If

        posy = 125 + perpage * 42
        DrawMod.DrawBlock(g, posx, posy, wid, hei, 0, 0, 0, 128)

        If SourcePage > 1 Then
            tsubpart = New TextButtonPartClass(" < ", 50, "", OwnBitmap, posx + 10, posy + 4, False, False, 35, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0)
            SourcePrevId = AddSubPart(tsubpart, posx + 10, posy + 4, 50, 35, 1)
        Else
            tsubpart = New TextButtonPartClass(" < ", 50, "", OwnBitmap, posx + 10, posy + 4, True, False, 35, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0)
            SourcePrevId = AddSubPart(tsubpart, posx + 10, posy + 4, 50, 35, 0)
        End If

        If SourcePage < SourcePageMax Then
            tsubpart = New TextButtonPartClass(" > ", 50, "", OwnBitmap, posx + 180, posy + 4, False, False, 35, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0)
            SourceNextId = AddSubPart(tsubpart, posx + 180, posy + 4, 50, 35, 1)
        Else
            tsubpart = New TextButtonPartClass(" > ", 50, "", OwnBitmap, posx + 180, posy + 4, True, False, 35, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0)
            SourceNextId = AddSubPart(tsubpart, posx + 180, posy + 4, 50, 35, 0)
        End If

        tb = SourcePage.ToString() & "/" & SourcePageMax.ToString()
        DrawMod.DrawTextColouredBradatroCenter(g, tb, game.BradatroFont4, posx + 120, posy + 12, Color.White, False)

        ' validation
        blocked = False
        errorlist = New SimpleStringList
        skiplimit = 0

        ' Only a specific non-battlegroup unit, not of historical type 8, is held to the template
        ' limits checked through difflist.
        If targetUnr < 0 Then
            skiplimit = 1
        End If
        If targetUnr > -1 AndAlso game.HandyFunctionsObj.CheckIsBattlegroup(targetUnr) Then
            skiplimit = 1
        End If
        If targetUnr > -1 AndAlso game.Data.UnitObj(targetUnr).Historical > -1 AndAlso game.Data.HistoricalUnitObj(game.Data.UnitObj(targetUnr).Historical).Type = 8 Then
            skiplimit = 1
        End If

        ' One error line is enough, however many reinforcement groups overflow.
        If skiplimit = 0 Then
            For i = 0 To difflist.Counter
                If difflist.Weight(i) < 0 Then
                    errorlist.Add("Exceeding Target Unit organisational limits.", 1, 0, 0, 0, 0, 0, True, False)
                    blocked = True
                    Exit For
                End If
            Next
        End If

        ' Except when scrapping, the source must keep at least the power in rule variable 476.
        ' Emptying it to exactly 0 is allowed when GetPowerPtsAbsolute reports power for it and it
        ' is not an HQ; the transfer then removes the emptied unit. With a minimum of 5 and a
        ' source power of 10, selecting 7 is refused and selecting all 10 is allowed.
        If Not targetUnr = -3 And sourceUnr > -1 AndAlso (sourcepower < CInt(game.Data.RuleVar(476)) And Not (sourcepower = 0 And game.HandyFunctionsObj.GetPowerPtsAbsolute(sourceUnr, False, True) > 0 And Not game.Data.UnitObj(sourceUnr).IsHQ)) Then
            blocked = True
            errorlist.Add("You cannot reduce Source Unit below " & CInt(game.Data.RuleVar(476)).ToString() & " power points.", 1, 0, 0, 0, 0, 0, True, False)
        End If

        ' A new battlegroup's total power must lie between rule variables 476 and 477.
        If targetUnr = -2 And targetpower < CInt(game.Data.RuleVar(476)) Then
            blocked = True
            errorlist.Add("You cannot create a new Battlegroup with less than " & CInt(game.Data.RuleVar(476)).ToString() & " power points.", 1, 0, 0, 0, 0, 0, True, False)
        End If

        If targetUnr = -2 And targetpower > CInt(game.Data.RuleVar(477)) Then
            blocked = True
            errorlist.Add("You cannot create a Battlegroup with more than " & CInt(game.Data.RuleVar(477)).ToString() & " power points.", 1, 0, 0, 0, 0, 0, True, False)
        End If

        If targetUnr = -1 Then
            blocked = True
            errorlist.Add("No Target Unit selected.", 1, 0, 0, 0, 0, 0, True, False)
        End If

        ' Creating a battlegroup also needs the template's PP cost in the regime's ResPts.
        If unr > -1 AndAlso (targetUnr = -2 And game.Data.RegimeObj(game.Data.Turn).ResPts < game.Data.HistoricalUnitObj(unr).PP) Then
            blocked = True
            errorlist.Add("You do not have the " & game.Data.HistoricalUnitObj(unr).PP.ToString() & " PP to create a new Battlegroup.", 1, 0, 0, 0, 0, 0, True, False)
        End If

        posx = 245
        posy = 125 + perpage * 42 + 42
        hei = 62
        wid = 495
        DrawMod.DrawBlock(g, posx, posy, wid, hei, 0, 0, 0, 128)

        ' The message block is 62 pixels high. The first line starts 30 - 10*lines below its top,
        ' with the count held to 1..3. Two errors, for example, start 10 pixels down.
        linecount = errorlist.Counter + 1
        If linecount < 1 Then
            linecount = 1
        End If
        If linecount > 3 Then
            linecount = 3
        End If
        posy += 30 - linecount * 10
        posx += 110

        For i = 0 To errorlist.Counter
            tb = errorlist.Id(i)
            DrawMod.DrawTextColouredBradatroCenter(g, tb, game.BradatroFont4, posx + 130, posy, Color.Red, False)
            posy += 18
        Next

        ' With no errors, the strip shows either a prompt for an empty selection or a
        ' confirmation, worded for scrapping or transferring.
        If errorlist.Counter = -1 Then
            If targetUnr = -3 Then
                If TL.Counter = -1 Then
                    tb = "Please select troops for Scrapping."
                    DrawMod.DrawTextColouredBradatroCenter(g, tb, game.BradatroFont4, posx + 130, posy, Color.White, False)
                Else
                    tb = "Transfer selection for Scrapping."
                    DrawMod.DrawTextColouredBradatroCenter(g, tb, game.BradatroFont4, posx + 130, posy, Color.White, False)
                End If
            Else
                If TL.Counter = -1 Then
                    tb = "Please select troops to transfer."
                    DrawMod.DrawTextColouredBradatroCenter(g, tb, game.BradatroFont4, posx + 130, posy, Color.White, False)
                Else
                    tb = "Transfer selection is valid."
                    DrawMod.DrawTextColouredBradatroCenter(g, tb, game.BradatroFont4, posx + 130, posy, Color.White, False)
                End If
            End If
        End If

        ' buttons
        posx = 245
        posy = 125 + perpage * 42 + 42
        posy += 64
        hei = 40
        DrawMod.DrawBlock(g, posx, posy, wid, hei, 0, 0, 0, 128)
        posy += 4
        posx += 45

        ' Cancel closes the window without touching the game data.
        tsubpart = New TextButtonPartClass("Cancel", 150, "Click to return to main screen.", OwnBitmap, posx, posy, False, False, 35, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0)
        cancelid = AddSubPart(tsubpart, posx, posy, 150, 35, 1)

        posx += 250

        ' The action button shows the template's PP cost only when creating a new battlegroup.
        tb = ""
        If targetUnr = -2 And unr > -1 Then
            tb = tb & " [" & game.Data.HistoricalUnitObj(unr).PP.ToString() & " PP]"
        End If

        ' The action is enabled only with a non-empty selection and no blocking error. Only then
        ' is its id stored in transferid, the field the click handler checks.
        If targetUnr = -3 Then
            If TL.Counter > -1 And Not blocked Then
                tsubpart = New TextButtonPartClass("Scrap" & tb, 150, "Go ahead and Scrap the selected equipment.", OwnBitmap, posx, posy, False, False, 35, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0)
                transferid = AddSubPart(tsubpart, posx, posy, 150, 35, 1)
            Else
                tsubpart = New TextButtonPartClass("Scrap" & tb, 150, "Not possible to Scrap.", OwnBitmap, posx, posy, True, False, 35, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0)
                transfer2id = AddSubPart(tsubpart, posx, posy, 150, 35, 0)
            End If
        Else
            If TL.Counter > -1 And Not blocked Then
                tsubpart = New TextButtonPartClass("Transfer" & tb, 150, "Go ahead and make the selected transfer.", OwnBitmap, posx, posy, False, False, 35, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0)
                transferid = AddSubPart(tsubpart, posx, posy, 150, 35, 1)
            Else
                tsubpart = New TextButtonPartClass("Transfer" & tb, 150, "Not possible to transfer.", OwnBitmap, posx, posy, True, False, 35, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0)
                transfer2id = AddSubPart(tsubpart, posx, posy, 150, 35, 0)
            End If
        End If

        ' header texts
        posx = 5
        wid = 980
        hei = 110
        posy = 10

        ' The source name is wrapped when it is wider than 230 pixels in the large font. It is
        ' split at the third space into two lines in the smaller font, so "Alpha Bravo Charlie
        ' Delta Echo" becomes "Alpha Bravo Charlie" over "Delta Echo". A name with fewer than
        ' three spaces is drawn on one line in the smaller font.
        tb = "No source unit selected"
        tb1 = ""
        tb2 = ""
        If sourceUnr > -1 Then
            tb = game.Data.UnitObj(sourceUnr).Name
        End If

        sizeb = g.MeasureString(tb, DrawMod.TGame.BradatroFont3)
        If sizeb.Width > 230 Then
            ' InStr is 1-based, so Left(tb, pos - 1) and Mid(tb, pos + 1) leave out the splitting
            ' space itself.
            pos = InStr(tb, " ")
            If pos > 0 Then
                pos = InStr(pos + 1, tb, " ")
                If pos > 0 Then
                    pos = InStr(pos + 1, tb, " ")
                    If pos > 0 Then
                        tb2 = Mid(tb, pos + 1)
                        tb1 = Left(tb, pos - 1)
                    End If
                End If
            End If
            If tb1.Length > 0 Then
                DrawMod.DrawTextColouredBradatroCenter(g, tb1, game.BradatroFont4, posx + 360, posy + 20, Color.White, False)
                DrawMod.DrawTextColouredBradatroCenter(g, tb2, game.BradatroFont4, posx + 360, posy + 35, Color.White, False)
            Else
                DrawMod.DrawTextColouredBradatroCenter(g, tb, game.BradatroFont4, posx + 360, posy + 30, Color.White, False)
            End If
        Else
            DrawMod.DrawTextColouredBradatroCenter(g, tb, game.BradatroFont3, posx + 360, posy + 30, Color.White, False)
        End If

        ' Source figures are after the transfer, since they subtract the selected quantities.
        ' Manpower figures appear only when either is positive.
        tb = "Wgt: " & sourceweight.ToString() & " Car: " & sourcecarry.ToString() & " Pow: " & sourcepower.ToString()
        DrawMod.DrawTextColouredBradatroCenter(g, tb, game.BradatroFont4, posx + 360, posy + 60, Color.White, False)

        If sourcemanpwgt > 0 Or sourcemanpcar > 0 Then
            tb = "ManpWgt: " & sourcemanpwgt.ToString() & " ManpCar: " & sourcemanpcar.ToString()
            DrawMod.DrawTextColouredBradatroCenter(g, tb, game.BradatroFont4, posx + 360, posy + 80, Color.White, False)
        End If

        ' The later assignments take precedence. A new-battlegroup target with a template ends as
        ' "New <template name>", and scrapping ends as "Selected for Scrapping".
        tb = "No target unit selected"
        If targetUnr > -1 Then
            tb = game.Data.UnitObj(targetUnr).Name
        End If
        If targetUnr = -2 Then
            tb = "New Battlegroup"
        End If
        If targetUnr = -3 Then
            tb = "Selected for Scrapping"
        End If
        If targetUnr = -2 AndAlso unr > -1 Then
            tb = "New " & game.Data.HistoricalUnitObj(unr).Name
        End If

        tb1 = ""
        tb2 = ""

        sizeb = g.MeasureString(tb, DrawMod.TGame.BradatroFont3)
        If sizeb.Width > 230 Then
            pos = InStr(tb, " ")
            If pos > 0 Then
                pos = InStr(pos + 1, tb, " ")
                If pos > 0 Then
                    pos = InStr(pos + 1, tb, " ")
                    If pos > 0 Then
                        tb2 = Mid(tb, pos + 1)
                        tb1 = Left(tb, pos - 1)
                    End If
                End If
            End If
            If tb1.Length > 0 Then
                DrawMod.DrawTextColouredBradatroCenter(g, tb1, game.BradatroFont4, posx + 600, posy + 20, Color.White, False)
                DrawMod.DrawTextColouredBradatroCenter(g, tb2, game.BradatroFont4, posx + 600, posy + 35, Color.White, False)
            Else
                DrawMod.DrawTextColouredBradatroCenter(g, tb, game.BradatroFont4, posx + 600, posy + 30, Color.White, False)
            End If
        Else
            DrawMod.DrawTextColouredBradatroCenter(g, tb, game.BradatroFont3, posx + 600, posy + 30, Color.White, False)
        End If

        ' Target figures include the target's elements, the matched additions and the unmatched
        ' selections.
        tb = "Wgt: " & targetweight.ToString() & " Car: " & targetcarry.ToString() & " Pow: " & targetpower.ToString()
        DrawMod.DrawTextColouredBradatroCenter(g, tb, game.BradatroFont4, posx + 600, posy + 60, Color.White, False)

        If targetmanpwgt > 0 Or targetmanpcar > 0 Then
            tb = "ManpWgt: " & targetmanpwgt.ToString() & " ManpCar: " & targetmanpcar.ToString()
            DrawMod.DrawTextColouredBradatroCenter(g, tb, game.BradatroFont4, posx + 600, posy + 80, Color.White, False)
        End If

        ' The Graphics object was created on OwnBitmap at the start of View and is released once
        ' everything is drawn.
        g.Dispose()

    End Sub

    ''' <summary>
    ''' Key codes 27 and 32 close the window the same way as the Cancel button. Any other key
    ''' returns an unflagged result.
    ''' </summary>
    Public Overrides Function HandleKeyPress(ByVal nr As Integer, Optional ByVal fromTimer As Boolean = False) As WindowReturnClass
        Dim ReturnObj As New WindowReturnClass

        ' Any exception in the key handling is swallowed, and the empty result is returned.
        Try


            If nr = 27 Or nr = 32 Then

                ReturnObj.AddCommand(6) 'Exit scroll command
                ReturnObj.SetFlag(True)
                Return ReturnObj

            End If

        Catch

        End Try

        Return ReturnObj
    End Function

    ''' <summary>
    ''' Ends a slider drag. The subpart with Scroller set by HandleMouseClick reads its final value.
    ''' That value is converted to elements and stored in TL, and the window is redrawn so totals
    ''' and validation follow.
    ''' </summary>
    Public Overrides Function HandleMouseUp(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass

        Dim i As Integer
        Dim ReturnObj As New WindowReturnClass

        If SubPartCounter > -1 Then

            For i = 0 To SubPartCounter
                ' Only a subpart still marked as scrolling is considered, and only when it is one
                ' of the 20 slider slots.
                If SubPartList(i).Scroller = True Then
                    Dim a As Integer = 0
                    Do
                        If SlidersId(a) = SubPartID(i) Then
                            Dim tnr As Integer = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), b)
                            Dim listid As Integer
                            ' The slider works in displayed units, which are multiples of Ratio.
                            ' Dividing gives the raw element count TL stores: 30 on a Ratio-10
                            ' slider becomes 3. With Option Strict Off, the division result is
                            ' rounded back to an Integer.
                            tnr /= game.Data.SFTypeObj(game.Data.SFObj(SlidersSfnr(a)).Type).Ratio

                            SubPartFlag(i) = True
                            FlagAll()
                            ReturnObj.SetFlag(True)
                            ' Clearing the flag ends the drag, so the next mouse-up is not taken
                            ' for this slider again.
                            SubPartList(i).Scroller = False

                            ' Removing the old entry before adding keeps a single TL entry per
                            ' element.
                            listid = TL.FindNr(SlidersSfnr(a))

                            If listid > -1 Then
                                TL.RemoveNr(listid)
                            End If

                            TL.Add(SlidersSfnr(a), tnr) 'add new amount value

                            View()

                            Return ReturnObj

                        End If
                        a = a + 1
                    Loop Until a > 19
                End If
            Next
            ' A mouse-up with no active slider needs no redraw.
            ReturnObj.SetFlag(False)
            Return ReturnObj
        Else
            ReturnObj.SetFlag(False)
            Return ReturnObj
        End If

    End Function

    ''' <summary>
    ''' Click regions from the unit lists are tested first. Sliders come next, then the page, Cancel
    ''' and Transfer/Scrap buttons. Each branch returns at once, so at most one action happens per
    ''' click.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass

        Dim i As Integer
        Dim ReturnObj As New WindowReturnClass
        Dim a As Integer

        For i = 0 To MouseCounter
            If MouseData(i) > 0 Then
                If x > MouseRect(i).X And x < MouseRect(i).X + MouseRect(i).Width Then
                    If y > MouseRect(i).Y And y < MouseRect(i).Y + MouseRect(i).Height Then

                        ' Choosing a new source discards the selection and sliders, because they
                        ' refer to the old unit's elements. SourcePage is kept and clamped by
                        ' View.
                        If MouseData(i) = 1 Then

                            SetUnits()
                            TL = New SimpleList
                            sourceUnr = MouseData2(i)
                            View()

                            ReturnObj.SetFlag(True)
                            Return ReturnObj

                        End If

                        ' Choosing a target also clears the selection, since which rows are
                        ' selectable and what they are checked against both depend on the target.
                        ' MouseData2 may be a unit number, -2 or -3.
                        If MouseData(i) = 2 Then

                            SetUnits()
                            TL = New SimpleList
                            targetUnr = MouseData2(i)
                            View()

                            ReturnObj.SetFlag(True)
                            Return ReturnObj

                        End If


                    End If
                End If
            End If
        Next

        If SubPartCounter > -1 Then

            For i = 0 To SubPartCounter
                If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) Then
                    If y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then


                        ' A click on a slider records its new value at once and sets Scroller, so
                        ' HandleMouseUp also records the value where the drag ends.
                        For a = 0 To 19

                            If SubPartID(i) = SlidersId(a) Then

                                Dim tnr As Integer = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), b)

                                Dim listid As Integer = TL.FindNr(SlidersSfnr(a))
                                ' Same conversion from displayed units to element count as in
                                ' HandleMouseUp.
                                tnr /= game.Data.SFTypeObj(game.Data.SFObj(SlidersSfnr(a)).Type).Ratio

                                If listid > -1 Then
                                    TL.RemoveNr(listid)
                                End If

                                TL.Add(SlidersSfnr(a), tnr) 'add new amount value

                                SubPartFlag(i) = True
                                FlagAll()
                                ReturnObj.SetFlag(True)
                                SubPartList(i).Scroller = True

                                View()

                                Return ReturnObj

                            End If
                        Next

                        Select Case SubPartID(i)

                            ' Source page buttons clear the sliders first, because the slots are
                            ' reused for the rows of the new page.
                            Case SourcePrevId

                                SetUnits()
                                SourcePage -= 1

                                FlagAll()

                                ReturnObj.SetFlag(True)

                                View()
                                Return ReturnObj

                            Case SourceNextId

                                SetUnits()
                                SourcePage += 1

                                FlagAll()

                                ReturnObj.SetFlag(True)

                                View()
                                Return ReturnObj

                            ' Target page changes leave the sliders alone, since only the target
                            ' column's rows change.
                            Case TargetPrevId

                                TargetPage -= 1

                                FlagAll()

                                ReturnObj.SetFlag(True)

                                View()
                                Return ReturnObj

                            Case TargetNextId

                                TargetPage += 1

                                FlagAll()

                                ReturnObj.SetFlag(True)

                                View()
                                Return ReturnObj

                            Case cancelid

                                ReturnObj.AddCommand(6) 'Exit scroll command
                                ReturnObj.SetFlag(True)
                                Return ReturnObj

                            ' Applies TL to the game data as a scrap or a transfer. It then clears
                            ' the selection and redraws, with the receiving unit kept as the
                            ' target.
                            Case transferid

                                ' The unit that receives the troops: the new battlegroup or the
                                ' existing target. It becomes -1 if the source is removed.
                                Dim tempunr As Integer = -1
                                Dim BGT As Integer = game.HandyFunctionsObj.GetBattlegroupTemplate(game.Data.Turn)
                                Dim c As Integer
                                Dim i2 As Integer
                                Dim sfnr As Integer
                                Dim sftype As Integer
                                Dim qty As Integer
                                Dim people As Integer
                                Dim tnr As Integer
                                Dim listid As Integer
                                Dim templistid As Integer
                                Dim tries As Integer
                                Dim pick As Integer
                                Dim pickname As String
                                Dim nameexists As Integer
                                Dim u4 As Integer
                                Dim u2 As Integer
                                Dim u3 As Integer
                                Dim replaceqty As Integer
                                Dim replaceqty2 As Integer
                                Dim replacexp As Integer
                                Dim replaceap As Integer
                                Dim replacerdn As Integer
                                Dim replacemor As Integer
                                Dim truesup As Integer
                                Dim replaceoff As Integer
                                Dim replacedef As Integer
                                Dim fuelmax As Integer
                                Dim supmax As Integer
                                Dim fuelmaxhq As Integer
                                Dim supmaxhq As Integer
                                Dim asforig As Integer
                                Dim templist2 As SimpleList
                                Dim refitlist As SimpleList
                                Dim refitelement As Integer
                                Dim refitamount As Integer
                                Dim refitavailable As SimpleList
                                Dim refitattached As SimpleList

                                ' The source's total supply and fuel lift, and the refit items
                                ' all its elements call for (refitavailable), are summed before
                                ' any troops move. The proportional splits further down divide by
                                ' these pre-transfer totals, so this loop must stay ahead of
                                ' RemoveTroops. refitattached is the source's item stock at that
                                ' moment.
                                refitavailable = New SimpleList
                                For i2 = 0 To game.Data.UnitObj(sourceUnr).SFCount
                                    sfnr = game.Data.UnitObj(sourceUnr).SFList(i2)
                                    qty = game.Data.SFObj(sfnr).Qty
                                    sftype = game.Data.SFObj(sfnr).Type
                                    fuelmaxhq += game.Data.SFTypeObj(sftype).FuelCarry * qty
                                    supmaxhq += game.Data.SFTypeObj(sftype).SupplyCarry * qty
                                    ' Each element type names up to three item kinds, in SFTypeVar
                                    ' 45, 47 and 50, with per-element amounts in SFTypeVar 52, 53
                                    ' and 54. Each sum is what the whole source would need of that
                                    ' item.
                                    refitavailable.AddWeight(game.Data.SFTypeObj(sftype).SFTypeVar(45), game.Data.SFTypeObj(sftype).SFTypeVar(52) * qty)
                                    refitavailable.AddWeight(game.Data.SFTypeObj(sftype).SFTypeVar(47), game.Data.SFTypeObj(sftype).SFTypeVar(53) * qty)
                                    refitavailable.AddWeight(game.Data.SFTypeObj(sftype).SFTypeVar(50), game.Data.SFTypeObj(sftype).SFTypeVar(54) * qty)
                                Next
                                ' Item lists are used only when rule variable 403 is 1.
                                ' refitattached stays Nothing otherwise and is read only under the
                                ' same rule.
                                If game.Data.RuleVar(403) = 1 Then
                                    If IsNothing(game.Data.UnitObj(sourceUnr).items) Then game.Data.UnitObj(sourceUnr).items = New ItemList
                                    refitattached = game.Data.UnitObj(sourceUnr).items.list.Clone()
                                End If

                                If targetUnr = -3 Then ' this is a SCRAP transfer

                                    ' Weight temporarily holds each element number, and Data5
                                    ' keeps the chosen quantity, so ReverseSort orders the entries
                                    ' by element number. The quantities are then restored from
                                    ' Data5.
                                    For i2 = 0 To TL.Counter
                                        TL.Data5(i2) = TL.Weight(i2)
                                        TL.Weight(i2) = TL.Id(i2)

                                    Next

                                    TL.ReverseSort()

                                    For i2 = 0 To TL.Counter
                                        TL.Weight(i2) = TL.Data5(i2)

                                    Next

                                    listid = -1

                                    ' Scrapping changes anything only when rule variable 486 names
                                    ' the scrap list. Without it, the selection is simply cleared
                                    ' below.
                                    If game.Data.RuleVar(486) > 0 Then
                                        listid = game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(486)))

                                        For i2 = 0 To TL.Counter

                                            sfnr = TL.Id(i2)
                                            qty = game.Data.SFObj(sfnr).Qty
                                            people = game.Data.SFObj(sfnr).People
                                            sftype = game.Data.SFObj(sfnr).Type

                                            replacexp = game.Data.SFObj(sfnr).Xp
                                            replaceap = game.Data.SFObj(sfnr).Ap
                                            replacerdn = game.Data.SFObj(sfnr).Rdn

                                            replacemor = game.Data.SFObj(sfnr).Mor
                                            truesup = game.Data.UnitObj(sourceUnr).SupplyConsume
                                            replaceoff = game.Data.SFObj(sfnr).OffMod
                                            replacedef = game.Data.SFObj(sfnr).DefMod

                                            ' This value is passed to AddTroops3 where the
                                            ' transfer branch passes an element type, so scrapping
                                            ' adds elements of the type the list gives for this
                                            ' people.
                                            replaceqty = Val(game.Data.StringListObj(listid).GetData(0, people, 1))
                                            replaceqty2 = 0

                                            ' Yield: at 100% or more, each scrapped element gives
                                            ' Floor(scrapable/100) new ones, so 250% and 4
                                            ' scrapped give 8. Between 2% and 99%, each scrapped
                                            ' element rolls once and counts when the roll is at
                                            ' most scrapable. At 1% or less, nothing is produced.
                                            If game.Data.SFTypeObj(sftype).scrapable >= 100 Then
                                                replaceqty2 = TL.Weight(i2) * CInt(Math.Floor(game.Data.SFTypeObj(sftype).scrapable / 100))
                                            ElseIf game.Data.SFTypeObj(sftype).scrapable > 1 Then
                                                For c = 1 To TL.Weight(i2)
                                                    If DrawMod.RandyNumber.Next(1, 100) <= game.Data.SFTypeObj(sftype).scrapable Then
                                                        replaceqty2 += 1
                                                    End If
                                                Next
                                            Else
                                                replaceqty2 = 0
                                            End If

                                            ' The replacement elements start with 25 less AP than
                                            ' the scrapped ones, but never below 0.
                                            replaceap -= 25

                                            If replaceap < 0 Then
                                                replaceap = 0
                                            End If

                                            ' The product is added before the scrapped elements
                                            ' are removed. It takes over their experience,
                                            ' readiness, morale and modifiers, with the source's
                                            ' SupplyConsume.
                                            game.HandyFunctionsObj.AddTroops3(sourceUnr, replaceqty, people, replaceqty2, replacexp, replacerdn, replaceap, replacemor, truesup, 0, replaceoff, replacedef, -1, 0, 100)

                                            game.HandyFunctionsObj.RemoveTroops(sourceUnr, sftype, people, TL.Weight(i2), -1)

                                        Next

                                        u3 = 0
                                        u2 = 0

                                        ' The source's supply and fuel lift is recomputed after
                                        ' scrapping, and any stock beyond the new lift is cut
                                        ' back.
                                        For i2 = 0 To game.Data.UnitObj(sourceUnr).SFCount
                                            sfnr = game.Data.UnitObj(sourceUnr).SFList(i2)
                                            qty = game.Data.SFObj(sfnr).Qty
                                            sftype = game.Data.SFObj(sfnr).Type
                                            u2 += game.Data.SFTypeObj(sftype).SupplyCarry * qty
                                            u3 += game.Data.SFTypeObj(sftype).FuelCarry * qty
                                        Next

                                        If u2 < game.Data.UnitObj(sourceUnr).Supply Then
                                            game.Data.UnitObj(sourceUnr).Supply = u2 ' reduce supply to max lift capability of remaining formation!
                                        End If

                                        If u3 < game.Data.UnitObj(sourceUnr).Fuel Then
                                            game.Data.UnitObj(sourceUnr).Fuel = u3 ' reduce fuel to max lift capability of remaining formation!
                                        End If

                                    End If


                                Else

                                    If targetUnr = -2 Then
                                        ' The new unit is placed on the selected hex from the
                                        ' regime's battlegroup template.
                                        game.ProcessingObj.AddNewUnitBasedOnHistorical(game.SelectX, game.SelectY, 0, game.Data.Turn, BGT, -1, -1, False, False, False)
                                        ' The code takes the new unit and its new historical
                                        ' record to be the last entries, UnitCounter and
                                        ' HistoricalUnitCounter.
                                        tempunr = game.Data.UnitCounter
                                        tnr = game.Data.HistoricalUnitCounter

                                        ' Under the item rule, the new historical record gets
                                        ' HisVar 71 set to 50 and HisVar 72 set to 10.
                                        If game.Data.RuleVar(403) = 1 Then
                                            game.Data.HistoricalUnitObj(tnr).SetHisVarValue(71, 50)
                                            game.Data.HistoricalUnitObj(tnr).SetHisVarValue(72, 10)
                                        End If


                                        ' The new unit reports to the source's HQ. When
                                        ' Data.Product is 7, it goes one level higher when that HQ
                                        ' has an HQ of its own.
                                        game.Data.UnitObj(tempunr).HQ = game.Data.UnitObj(sourceUnr).HQ
                                        If game.Data.Product = 7 Then
                                            If game.Data.UnitObj(sourceUnr).HQ > -1 Then
                                                If game.Data.UnitObj(game.Data.UnitObj(sourceUnr).HQ).HQ > -1 Then
                                                    game.Data.UnitObj(tempunr).HQ = game.Data.UnitObj(game.Data.UnitObj(sourceUnr).HQ).HQ
                                                End If
                                            End If
                                        End If


                                        game.Data.HistoricalUnitObj(tnr).BattleGroup = 1

                                        ' Name picking: up to 99 random rows of the list in rule
                                        ' variable 479 are tried. A row qualifies when its column
                                        ' 0 equals the current regime and its column 1 does not
                                        ' occur as a substring of any existing unit name. Setting
                                        ' tries to 99999 ends the loop on the first success.
                                        If game.Data.RuleVar(479) > 0 Then
                                            templistid = game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(479)))

                                            nameexists = 1
                                            For tries = 0 To 98

                                                ' pick random
                                                pick = DrawMod.RandyNumber.Next(0, game.Data.StringListObj(templistid).Length)

                                                ' if random is takeable
                                                If CInt(game.Data.StringListObj(templistid).Data(pick, 0)) = game.Data.Turn Then

                                                    ' check the name against existing units
                                                    pickname = game.Data.StringListObj(templistid).Data(pick, 1)

                                                    nameexists = 0

                                                    For u4 = 0 To game.Data.UnitCounter
                                                        If InStr(game.Data.UnitObj(u4).Name, pickname) > 0 Then
                                                            nameexists = 1
                                                        End If
                                                    Next

                                                    If nameexists = 0 Then
                                                        tries = 99999 ' end loop

                                                    End If
                                                End If

                                            Next

                                            ' nameexists = 1 here means no unused candidate was
                                            ' found. The unit keeps its default name,
                                            ' and the counter gets the template name's first five
                                            ' characters.
                                            If nameexists = 1 Then
                                                ' name already in use, keep the template name
                                                game.Data.HistoricalUnitObj(tnr).CounterString = Left(game.Data.HistoricalUnitObj(BGT).Name, 5)

                                            Else

                                                ' A successful pick gives the unit and its
                                                ' historical record the name "<template name>
                                                ' <pick>", for example "Group Hawk", and a counter
                                                ' string made of the pick's first five characters.
                                                game.Data.UnitObj(tempunr).Name = (game.Data.HistoricalUnitObj(BGT).Name & " " & pickname)

                                                game.Data.HistoricalUnitObj(tnr).Name = game.Data.UnitObj(tempunr).Name

                                                game.Data.HistoricalUnitObj(tnr).CounterString = Left(pickname, 5)
                                            End If
                                        End If
                                    Else
                                        ' Transfers into an existing unit reuse it directly.
                                        tempunr = targetUnr
                                    End If

                                    templist2 = New SimpleList

                                    ' Each selected element moves in the quantity chosen. fuelmax
                                    ' and supmax sum the fuel and supply lift that leaves the
                                    ' source, for the split further down.
                                    For i2 = 0 To TL.Counter
                                        sfnr = TL.Id(i2)
                                        replaceqty2 = game.Data.SFObj(sfnr).Qty
                                        people = game.Data.SFObj(sfnr).People
                                        sftype = game.Data.SFObj(sfnr).Type

                                        replacexp = game.Data.SFObj(sfnr).Xp
                                        replacerdn = game.Data.SFObj(sfnr).Rdn

                                        replacemor = game.Data.SFObj(sfnr).Mor
                                        truesup = game.Data.UnitObj(sourceUnr).SupplyConsume
                                        replaceoff = game.Data.SFObj(sfnr).OffMod
                                        replacedef = game.Data.SFObj(sfnr).DefMod

                                        fuelmax += game.Data.SFTypeObj(sftype).FuelCarry * TL.Weight(i2)
                                        supmax += game.Data.SFTypeObj(sftype).SupplyCarry * TL.Weight(i2)


                                        ' Items go with the moved elements. The need is the type's
                                        ' amount times the moved quantity, scaled by min(1,
                                        ' stock/need) for the whole source and rounded down.
                                        ' Example: 4 per element and 3 moved give 12. If the
                                        ' source needs 40 of that item but holds 20, 6 are moved.
                                        If game.Data.RuleVar(403) = 1 Then
                                            refitlist = New SimpleList

                                            refitelement = game.Data.SFTypeObj(sftype).SFTypeVar(45)
                                            refitamount = game.Data.SFTypeObj(sftype).SFTypeVar(52) * TL.Weight(i2)

                                            ' A missing item kind, or a zero total need, leaves
                                            ' the unscaled amount in place.
                                            If refitelement > 0 And refitavailable.FindWeight(refitelement, -1, -1, -1, -1, -1) > 0 Then
                                                refitamount = CInt(Math.Floor(refitamount * Math.Min(1, refitattached.FindWeight(refitelement, -1, -1, -1, -1, -1) / refitavailable.FindWeight(refitelement, -1, -1, -1, -1, -1))))
                                            End If

                                            If refitamount > 0 Then
                                                refitlist.Add(refitelement, refitamount, 0, 0, 0, 0, 0, True, False)
                                            End If

                                            refitelement = game.Data.SFTypeObj(sftype).SFTypeVar(47)
                                            refitamount = game.Data.SFTypeObj(sftype).SFTypeVar(53) * TL.Weight(i2)

                                            If refitelement > 0 And refitavailable.FindWeight(refitelement, -1, -1, -1, -1, -1) > 0 Then
                                                refitamount = CInt(Math.Floor(refitamount * Math.Min(1, refitattached.FindWeight(refitelement, -1, -1, -1, -1, -1) / refitavailable.FindWeight(refitelement, -1, -1, -1, -1, -1))))
                                            End If

                                            If refitamount > 0 Then
                                                refitlist.Add(refitelement, refitamount, 0, 0, 0, 0, 0, True, False)
                                            End If


                                            refitelement = game.Data.SFTypeObj(sftype).SFTypeVar(50)
                                            refitamount = game.Data.SFTypeObj(sftype).SFTypeVar(54) * TL.Weight(i2)

                                            If refitelement > 0 And refitavailable.FindWeight(refitelement, -1, -1, -1, -1, -1) > 0 Then
                                                refitamount = CInt(Math.Floor(refitamount * Math.Min(1, refitattached.FindWeight(refitelement, -1, -1, -1, -1, -1) / refitavailable.FindWeight(refitelement, -1, -1, -1, -1, -1))))
                                            End If

                                            If refitamount > 0 Then
                                                refitlist.Add(refitelement, refitamount, 0, 0, 0, 0, 0, True, False)
                                            End If

                                            If IsNothing(game.Data.UnitObj(tempunr).items) Then game.Data.UnitObj(tempunr).items = New ItemList
                                            ' All three item amounts for this element move
                                            ' together, or none do when the source cannot give the
                                            ' whole list.
                                            If game.Data.UnitObj(sourceUnr).items.List.CanRemoveWeight(refitlist) = True Then
                                                game.Data.UnitObj(sourceUnr).items.List.RemoveWeight(refitlist)
                                                game.Data.UnitObj(tempunr).items.List.AddWeight(refitlist)
                                            End If

                                        End If


                                        ' The target gets the elements with the source's
                                        ' experience, readiness, morale and modifiers, and with AP
                                        ' 0. The source then loses the same quantity.
                                        game.HandyFunctionsObj.AddTroops3(tempunr, sftype, people, TL.Weight(i2), replacexp, replacerdn, 0, replacemor, truesup, 0, replaceoff, replacedef, -1, 0, 100)

                                        game.HandyFunctionsObj.RemoveTroops(sourceUnr, sftype, people, TL.Weight(i2), -1)

                                    Next

                                    ' Without the item rule, supply and fuel are split in
                                    ' proportion to the lift moved. Example: a source holding 600
                                    ' supply, with total lift 300 of which 100 leaves, hands over
                                    ' 200. The source is kept at 0 or above.
                                    If game.Data.RuleVar(403) = 0 Then

                                        If supmaxhq > 0 Then
                                            asforig = game.Data.UnitObj(sourceUnr).Supply * supmax / supmaxhq
                                            game.Data.UnitObj(tempunr).Supply += asforig
                                            game.Data.UnitObj(sourceUnr).Supply -= asforig

                                            If game.Data.UnitObj(sourceUnr).Supply < 0 Then
                                                game.Data.UnitObj(sourceUnr).Supply = 0
                                            End If

                                        End If

                                        If fuelmaxhq > 0 Then
                                            asforig = game.Data.UnitObj(sourceUnr).Fuel * fuelmax / fuelmaxhq
                                            game.Data.UnitObj(tempunr).Fuel += asforig
                                            game.Data.UnitObj(sourceUnr).Fuel -= asforig

                                            If game.Data.UnitObj(sourceUnr).Fuel < 0 Then
                                                game.Data.UnitObj(sourceUnr).Fuel = 0
                                            End If
                                        End If

                                    End If

                                    ' A non-HQ source left with no elements is taken off the hex
                                    ' and out of the unit data, and map selection and orders are
                                    ' cleared. Both window codes then go to -1, so the next View
                                    ' adopts the first remaining unit as source.
                                    If game.Data.UnitObj(sourceUnr).SFCount = -1 Then
                                        If game.Data.UnitObj(sourceUnr).IsHQ = False Then
                                            game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).RemoveUnitFromList(sourceUnr)

                                            If game.EditObj.UnitSelected = sourceUnr Then
                                                game.EditObj.UnitSelected = -1
                                            End If

                                            If game.EditObj.OrderUnit = sourceUnr Then
                                                game.EditObj.OrderUnit = -1
                                            End If

                                            game.EditObj.UnitSelected = -1
                                            game.EditObj.OrderUnit = -1

                                            game.Data.RemoveUnit(sourceUnr, Nothing, False)
                                            game.EditObj.OldUnit = -1

                                            sourceUnr = -1
                                            targetUnr = -1
                                            tempunr = -1

                                        End If
                                    End If
                                End If

                                ' The source's elements have changed, so every slider is removed
                                ' and rebuilt for the new state.
                                SetUnits()

                                ' After a battlegroup is created, the new unit stays selected as
                                ' target, so a further transfer adds to it instead of creating
                                ' another. Scrapping keeps -3.
                                If targetUnr <> -3 Then ' set targetUnit to new unit created OR old target (resetting values...)
                                    targetUnr = tempunr
                                End If

                                ' The finished selection is discarded, since its element numbers
                                ' no longer describe the current units.
                                TL = New SimpleList

                                FlagAll()

                                ReturnObj.SetFlag(True)

                                View()
                                Return ReturnObj

                        End Select

                    End If
                End If
            Next
            ' A click that hits no region or button changes nothing and asks for no redraw.
            ReturnObj.SetFlag(False)
            Return ReturnObj
        Else
            ReturnObj.SetFlag(False)
            Return ReturnObj
        End If


    End Function


End Class
