' Event actions that change unit subformations (SFObj entries reached through each unit's SFList),
' hand out troops, build message text and change relations between regimes, all by writing
' straight into the shared game.Data and game.EditObj state. The unit methods share one pattern:
' unr = -1 walks every unit whose PreDef is -1, any other value must be a valid unit index, and
' filter arguments of -1 act as wildcards. Execmessagestyle and Execmessagenote2 run the same
' tag-expansion passes over a template, replacing bracketed tags with strings, variables and names
' looked up by index, and store the result in MessageNote or MessageNote2.
' ExecSetMessageNameAndGroup fills the remaining message fields, and ExecSetRelation hands
' relation changes to game.ProcessingObj.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Adds moddy to the Ap of each matching subformation, clamps it at zero, then lowers the
    ''' owning unit's apReserve so it never exceeds that new Ap. A subformation matches when
    ''' movetype is -1 or equals either its type's MoveType or its own MoveType, and when
    ''' sftypegroup is -1 or equals its type's UnitGroup. Example: Ap 10 with moddy -15 gives -5,
    ''' clamped to 0, so an apReserve of 8 drops to 0; with moddy +5 the Ap becomes 15 and an
    ''' apReserve of 8 stays.
    ''' </summary>
    Sub ExecUnitApModifier(ByVal unr As Integer, ByVal moddy As Integer, ByVal movetype As Integer, ByVal sftypegroup As Integer, ByVal datastring As String)
        Dim sfcount As Integer
        Dim unitcount As Integer
        Dim a As Integer
        Dim b As Integer
        Dim e As Integer
        ' unr doubles as the loop variable here, so the -1 sentinel is overwritten; both branches
        ' apply the same per-subformation rule.
        If unr = -1 Then
            For unr = 0 To game.Data.UnitCounter
                ' Units whose PreDef is anything other than -1 are skipped, so a global modifier
                ' touches only units with PreDef -1.
                If game.Data.UnitObj(unr).PreDef = -1 Then
                    ' The loop runs from 0 through SFCount inclusive, so SFCount is used as the
                    ' last valid index into SFList.
                    For a = 0 To game.Data.UnitObj(unr).SFCount
                        b = game.Data.UnitObj(unr).SFList(a)
                        If game.Data.SFTypeObj(game.Data.SFObj(b).Type).MoveType = movetype Or movetype = -1 Or (game.Data.SFObj(b).MoveType = movetype) Then
                            If game.Data.SFTypeObj(game.Data.SFObj(b).Type).UnitGroup = sftypegroup Or sftypegroup = -1 Then
                                game.Data.SFObj(b).Ap += moddy
                                If game.Data.SFObj(b).Ap < 0 Then
                                    game.Data.SFObj(b).Ap = 0
                                End If
                                ' The reserve is only ever lowered, so after several matching
                                ' subformations it ends at or below the smallest of their new Ap
                                ' values.
                                If game.Data.UnitObj(unr).apReserve > game.Data.SFObj(b).Ap Then game.Data.UnitObj(unr).apReserve = game.Data.SFObj(b).Ap
                            End If
                        End If
                    Next
                End If
            Next
        Else
            ' Only this branch checks bounds; any negative other than -1, or an index past
            ' UnitCounter, exits without change.
            If unr < 0 Or unr > game.Data.UnitCounter Then Exit Sub
            For a = 0 To game.Data.UnitObj(unr).SFCount
                b = game.Data.UnitObj(unr).SFList(a)
                If game.Data.SFTypeObj(game.Data.SFObj(b).Type).MoveType = movetype Or movetype = -1 Or game.Data.SFObj(b).MoveType = movetype Then
                    If game.Data.SFTypeObj(game.Data.SFObj(b).Type).UnitGroup = sftypegroup Or sftypegroup = -1 Then
                        game.Data.SFObj(b).Ap += moddy
                        If game.Data.SFObj(b).Ap < 0 Then
                            game.Data.SFObj(b).Ap = 0
                        End If
                        If game.Data.UnitObj(unr).apReserve > game.Data.SFObj(b).Ap Then game.Data.UnitObj(unr).apReserve = game.Data.SFObj(b).Ap
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Copies each subformation of a predefined unit into unit unr by calling AddTroops3 with that
    ''' subformation's Type, People, Qty, Xp, Rdn and Mor and fixed values for the other arguments.
    ''' The source subformation is only read. predef must map to a valid unit, since only unr is
    ''' range-checked.
    ''' </summary>
    Sub ExecUnitGiveTroops(ByVal unr As Integer, ByVal predef As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim a As Integer
        Dim b As Integer
        If unr < 0 Or unr > game.Data.UnitCounter Then Exit Sub
        ' GetPreDef turns the predef argument into the UnitObj index whose subformations are
        ' copied; from here on predef holds that index.
        predef = game.HandyFunctionsObj.GetPreDef(predef)
        For a = 0 To game.Data.UnitObj(predef).SFCount
            b = game.Data.UnitObj(predef).SFList(a)

            ' Subformations that CanAddTroops rejects are skipped one by one, so only part of the
            ' predefined unit may be copied.
            If game.HandyFunctionsObj.CanAddTroops(unr, game.Data.SFObj(b).Type, game.Data.SFObj(b).People, game.Data.SFObj(b).MoveType) Then
                game.HandyFunctionsObj.AddTroops3(unr, game.Data.SFObj(b).Type, game.Data.SFObj(b).People, game.Data.SFObj(b).Qty, game.Data.SFObj(b).Xp, game.Data.SFObj(b).Rdn, 0, game.Data.SFObj(b).Mor, -1, 0, 0, 0, -1, 0, 100)

            End If
        Next

    End Sub


    ''' <summary>
    ''' Adds moddy to OffMod of each matching subformation of unit unr, or of every unit with PreDef
    ''' -1 when unr is -1. ppl must equal People (or be -1), and sftypegroup must equal the type's
    ''' UnitGroup after two encoded values are decoded first. A moddy of 0 is not a no-op: it resets
    ''' OffMod to 0 on every matching subformation, clearing bonuses stacked by earlier calls.
    ''' </summary>
    Sub ExecUnitOffensiveBonus(ByVal unr As Integer, ByVal moddy As Integer, ByVal ppl As Integer, ByVal sftypegroup As Integer, ByVal datastring As String)
        Dim sfcount As Integer
        Dim unitcount As Integer
        Dim a As Integer
        Dim b As Integer
        Dim center As Boolean = False
        Dim invunt As Integer = -1
        ' 9001 selects center mode: every group and type, but only subformations whose type has
        ' ArtRange above 0. This check must run before the >= 100 one; it sets sftypegroup to -1,
        ' so 9001 is not then read as type 8901.
        If sftypegroup = 9001 Then
            invunt = -1
            sftypegroup = -1
            center = True
        End If
        ' Values of 100 or more name one SF type index instead of a group: 105 filters on Type 5
        ' and turns the group test off.
        If sftypegroup >= 100 Then
            invunt = sftypegroup - 100
            sftypegroup = -1
        End If

        If unr = -1 Then
            For unr = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(unr).PreDef = -1 Then
                    For a = 0 To game.Data.UnitObj(unr).SFCount
                        b = game.Data.UnitObj(unr).SFList(a)
                        If game.Data.SFObj(b).People = ppl Or ppl = -1 Then
                            If game.Data.SFTypeObj(game.Data.SFObj(b).Type).UnitGroup = sftypegroup Or sftypegroup = -1 Then
                                ' Example: sftypegroup 9001 leaves invunt at -1, so only the
                                ' ArtRange test filters; sftypegroup 103 keeps center False, so
                                ' only Type 3 passes.
                                If (game.Data.SFObj(b).Type = invunt Or invunt = -1) AndAlso (center = False Or game.Data.SFTypeObj(game.Data.SFObj(b).Type).ArtRange > 0) Then
                                    game.Data.SFObj(b).OffMod += moddy
                                    If moddy = 0 Then
                                        game.Data.SFObj(b).OffMod = 0
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            Next
        Else
            ' Same bounds rule as the AP modifier: only -1 reaches the all-units branch.
            If unr < 0 Or unr > game.Data.UnitCounter Then Exit Sub
            For a = 0 To game.Data.UnitObj(unr).SFCount
                b = game.Data.UnitObj(unr).SFList(a)
                If game.Data.SFObj(b).People = ppl Or ppl = -1 Then
                    If game.Data.SFTypeObj(game.Data.SFObj(b).Type).UnitGroup = sftypegroup Or sftypegroup = -1 Then
                        If (game.Data.SFObj(b).Type = invunt Or invunt = -1) AndAlso (center = False Or game.Data.SFTypeObj(game.Data.SFObj(b).Type).ArtRange > 0) Then
                            game.Data.SFObj(b).OffMod += moddy
                            If moddy = 0 Then
                                game.Data.SFObj(b).OffMod = 0
                            End If
                        End If
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Same filtering and stacking as ExecUnitOffensiveBonus but on DefMod, and with no center
    ''' mode: sftypegroup 9001 here falls under the &gt;= 100 rule and filters on Type 8901. A moddy
    ''' of 0 again resets DefMod to 0 on every matching subformation.
    ''' </summary>
    Sub ExecUnitDefensiveBonus(ByVal unr As Integer, ByVal moddy As Integer, ByVal ppl As Integer, ByVal sftypegroup As Integer, ByVal datastring As String)
        Dim sfcount As Integer
        Dim unitcount As Integer
        Dim a As Integer
        Dim b As Integer
        Dim invunt As Integer = -1
        ' Example: 102 filters on SF type 2 and disables the UnitGroup test.
        If sftypegroup >= 100 Then
            invunt = sftypegroup - 100
            sftypegroup = -1
        End If

        If unr = -1 Then
            For unr = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(unr).PreDef = -1 Then
                    For a = 0 To game.Data.UnitObj(unr).SFCount
                        b = game.Data.UnitObj(unr).SFList(a)
                        If game.Data.SFObj(b).People = ppl Or ppl = -1 Then
                            If game.Data.SFTypeObj(game.Data.SFObj(b).Type).UnitGroup = sftypegroup Or sftypegroup = -1 Then
                                If game.Data.SFObj(b).Type = invunt Or invunt = -1 Then
                                    game.Data.SFObj(b).DefMod += moddy
                                    If moddy = 0 Then
                                        game.Data.SFObj(b).DefMod = 0
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            Next
        Else
            If unr < 0 Or unr > game.Data.UnitCounter Then Exit Sub
            For a = 0 To game.Data.UnitObj(unr).SFCount
                b = game.Data.UnitObj(unr).SFList(a)
                If game.Data.SFObj(b).People = ppl Or ppl = -1 Then
                    If game.Data.SFTypeObj(game.Data.SFObj(b).Type).UnitGroup = sftypegroup Or sftypegroup = -1 Then
                        If game.Data.SFObj(b).Type = invunt Or invunt = -1 Then
                            game.Data.SFObj(b).DefMod += moddy
                            If moddy = 0 Then
                                game.Data.SFObj(b).DefMod = 0
                            End If
                        End If
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Marks one unit, when unr is a valid index, with TempUnitSelectable = True; nothing in this
    ''' method sets it back to False.
    ''' </summary>
    Sub ExecUnitSelectable(ByVal unr As Integer, ByVal moddy As Integer, ByVal ppl As Integer, ByVal sftypegroup As Integer, ByVal datastring As String)
        Dim unitcount As Integer
        If unr < 0 Or unr > game.Data.UnitCounter Then Exit Sub
        game.Data.UnitObj(unr).TempUnitSelectable = True
    End Sub


    ''' <summary>
    ''' Expands bracketed tags in datastring, then stores the style and the expanded text in
    ''' game.EditObj. Tags resolve in three stages: all [tempstring] tags, then all [tempvar] tags,
    ''' then one combined loop for gamevar, regimename, unitname, hisname, commander, regimevar and
    ''' hexname. Because of that order a temp string may itself hold any later tag and it will be
    ''' expanded, while text added by a later stage is never revisited by an earlier stage. Each
    ''' pass replaces only the first occurrence of a tag.
    ''' </summary>
    Sub Execmessagestyle(ByVal style As Integer, ByVal moddy As Integer, ByVal ppl As Integer, ByVal sftypegroup As Integer, ByVal datastring As String)
        Dim unitcount As Integer
        Dim passer2 As Integer
        passer2 = 1
        Dim passer As Integer
        Dim tempstring As String
        Dim mynum As String
        Dim newstring As String
        Dim a As Integer
        Dim c As Integer
        Dim d As Integer
        Dim answer As Integer
        ' passer2 is cleared at the top of each pass and set to 1 only on a replacement, so the
        ' loop ends once a pass replaces nothing. A closing tag placed before the first opening
        ' tag makes c smaller than a, which stops this tag kind and leaves later pairs unexpanded.
        Do Until passer2 = 0
            passer2 = 0
            a = InStr(datastring, "[tempstring]", CompareMethod.Binary)
            If a > 0 Then
                c = InStr(datastring, "[/tempstring]", CompareMethod.Binary)
                If c > a And c > 0 Then
                    ' The text between the tags is cut out by position; Val reads its leading
                    ' digits and gives 0 for non-numeric text, so an empty pair reads index 0.
                    mynum = Mid(datastring, a + Len("[tempstring]"), c - (a + Len("[tempstring]")))
                    d = Val(mynum)
                    newstring = game.Data.RealTempString(d)
                    tempstring = Left(datastring, a - 1) + newstring + Mid(datastring, c + Len("[/tempstring]"))
                    datastring = tempstring
                    passer2 = 1
                End If
            End If
        Loop
        passer2 = 1
        Do Until passer2 = 0
            passer2 = 0
            a = InStr(datastring, "[tempvar]", CompareMethod.Binary)
            If a > 0 Then
                c = InStr(datastring, "[/tempvar]", CompareMethod.Binary)
                If c > a And c > 0 Then
                    ' Example: for "Hi [tempvar]3[/tempvar]!" a is 4, the number starts at 13 and
                    ' c is 14, so mynum is "3"; the rebuilt text is "Hi ", the value, then
                    ' everything from position 24, which is "!".
                    mynum = Mid(datastring, a + Len("[tempvar]"), c - (a + Len("[tempvar]")))
                    d = Val(mynum)
                    ' Str puts a leading space before non-negative numbers, which Trim removes: 42
                    ' becomes " 42" and then "42".
                    newstring = Trim(Str(game.Data.TempVar(d)))
                    tempstring = Left(datastring, a - 1) + newstring + Mid(datastring, c + Len("[/tempvar]"))
                    datastring = tempstring
                    passer2 = 1
                End If
            End If
        Loop
        passer2 = 1
        Do Until passer2 = 0
            passer2 = 0
            a = InStr(datastring, "[gamevar]", CompareMethod.Binary)
            If a > 0 Then
                c = InStr(datastring, "[/gamevar]", CompareMethod.Binary)
                If c > a And c > 0 Then
                    mynum = Mid(datastring, a + Len("[gamevar]"), c - (a + Len("[gamevar]")))
                    d = Val(mynum)
                    newstring = Trim(Str(game.Data.GameSlot(d)))
                    tempstring = Left(datastring, a - 1) + newstring + Mid(datastring, c + Len("[/gamevar]"))
                    datastring = tempstring
                    passer2 = 1
                End If
            End If
            ' In the combined loop every tag kind gets one replacement per pass and any success
            ' sends the loop round again, so a substituted name that contains one of these tags is
            ' expanded on a later pass.
            a = InStr(datastring, "[regimename]", CompareMethod.Binary)
            If a > 0 Then
                c = InStr(datastring, "[/regimename]", CompareMethod.Binary)
                If c > a And c > 0 Then
                    mynum = Mid(datastring, a + Len("[regimename]"), c - (a + Len("[regimename]")))
                    d = Val(mynum)
                    newstring = game.Data.RegimeObj(d).Name
                    tempstring = Left(datastring, a - 1) + newstring + Mid(datastring, c + Len("[/regimename]"))
                    datastring = tempstring
                    passer2 = 1
                End If
            End If
            a = InStr(datastring, "[unitname]", CompareMethod.Binary)
            If a > 0 Then
                c = InStr(datastring, "[/unitname]", CompareMethod.Binary)
                If c > a And c > 0 Then
                    mynum = Mid(datastring, a + Len("[unitname]"), c - (a + Len("[unitname]")))
                    d = Val(mynum)
                    newstring = game.Data.UnitObj(d).Name
                    tempstring = Left(datastring, a - 1) + newstring + Mid(datastring, c + Len("[/unitname]"))
                    datastring = tempstring
                    passer2 = 1
                End If
            End If
            a = InStr(datastring, "[hisname]", CompareMethod.Binary)
            If a > 0 Then
                c = InStr(datastring, "[/hisname]", CompareMethod.Binary)
                If c > a And c > 0 Then
                    mynum = Mid(datastring, a + Len("[hisname]"), c - (a + Len("[hisname]")))
                    d = Val(mynum)
                    ' A unit linked to a historical record (Historical above -1) shows that
                    ' record's Name; otherwise the unit's own Name is used.
                    If game.Data.UnitObj(d).Historical > -1 Then
                        d = game.Data.UnitObj(d).Historical
                        newstring = game.Data.HistoricalUnitObj(d).Name
                    Else
                        newstring = game.Data.UnitObj(d).Name
                    End If
                    tempstring = Left(datastring, a - 1) + newstring + Mid(datastring, c + Len("[/hisname]"))
                    datastring = tempstring
                    passer2 = 1
                End If
            End If
            a = InStr(datastring, "[commander]", CompareMethod.Binary)
            If a > 0 Then
                c = InStr(datastring, "[/commander]", CompareMethod.Binary)
                If c > a And c > 0 Then
                    mynum = Mid(datastring, a + Len("[commander]"), c - (a + Len("[commander]")))
                    d = Val(mynum)
                    ' Without a linked historical record this falls back to the unit's Name, not a
                    ' commander name.
                    If game.Data.UnitObj(d).Historical > -1 Then
                        d = game.Data.UnitObj(d).Historical
                        newstring = game.Data.HistoricalUnitObj(d).CommanderName
                    Else
                        newstring = game.Data.UnitObj(d).Name
                    End If
                    tempstring = Left(datastring, a - 1) + newstring + Mid(datastring, c + Len("[/commander]"))
                    datastring = tempstring
                    passer2 = 1
                End If
            End If
            a = InStr(datastring, "[regimevar]", CompareMethod.Binary)
            If a > 0 Then
                c = InStr(datastring, "[/regimevar]", CompareMethod.Binary)
                If c > a And c > 0 Then
                    mynum = Mid(datastring, a + Len("[regimevar]"), c - (a + Len("[regimevar]")))
                    ' The content must be "regime,slot": "[regimevar]2,7[/regimevar]" prints
                    ' RegimeSlot(7) of regime 2. Without a comma nothing is replaced, and because
                    ' InStr finds this same first tag again on every pass, any later regimevar
                    ' tags stay unexpanded too.
                    answer = InStr(mynum, ",")
                    If answer > 0 Then
                        newstring = Left(mynum, answer - 1)
                        d = Val(newstring)
                        newstring = Mid(mynum, answer + 1)
                        Dim d2 As Integer
                        d2 = Val(newstring)
                        newstring = Trim(Str(game.Data.RegimeObj(d).RegimeSlot(d2)))
                        tempstring = Left(datastring, a - 1) + newstring + Mid(datastring, c + Len("[/regimevar]"))
                        datastring = tempstring
                        passer2 = 1
                    End If
                End If
            End If
            ' Same "x,y" format and comma rule as regimevar; the two numbers go to GetHexName
            ' together with game.EditObj.EventMap.
            a = InStr(datastring, "[hexname]", CompareMethod.Binary)
            If a > 0 Then
                c = InStr(datastring, "[/hexname]", CompareMethod.Binary)
                If c > a And c > 0 Then
                    mynum = Mid(datastring, a + Len("[hexname]"), c - (a + Len("[hexname]")))
                    answer = InStr(mynum, ",")
                    If answer > 0 Then
                        newstring = Left(mynum, answer - 1)
                        d = Val(newstring)
                        newstring = Mid(mynum, answer + 1)
                        Dim d2 As Integer
                        d2 = Val(newstring)
                        newstring = game.HandyFunctionsObj.GetHexName(d, d2, game.EditObj.EventMap, False)
                        tempstring = Left(datastring, a - 1) + newstring + Mid(datastring, c + Len("[/hexname]"))
                        datastring = tempstring
                        passer2 = 1
                    End If
                End If
            End If
        Loop
        ' The style is stored only after the text is fully expanded.
        game.EditObj.MessageStyle = style
        game.EditObj.MessageNote = datastring
    End Sub


    ''' <summary>
    ''' Sets the message's name and group and rebuilds both hide flags from scratch: each is reset
    ''' to False and set True only when its argument is exactly 1, so 0, 2 or -1 all leave the
    ''' message shown.
    ''' </summary>
    Sub ExecSetMessageNameAndGroup(ByVal name As String, ByVal groupy As Integer, ByVal hideTab As Integer, ByVal hideStart As Integer, ByVal datastring As String)
        game.EditObj.MessageName = name
        game.EditObj.MessageGroup = groupy
        game.EditObj.MessageHideFromTab = False
        game.EditObj.MessageHideFromStart = False
        If hideTab = 1 Then game.EditObj.MessageHideFromTab = True
        If hideStart = 1 Then game.EditObj.MessageHideFromStart = True
    End Sub

    ''' <summary>
    ''' Runs the same three-stage tag expansion as Execmessagestyle on datastring but stores the
    ''' result only in MessageNote2, leaving MessageStyle and MessageNote as they were.
    ''' </summary>
    Sub Execmessagenote2(ByVal style As Integer, ByVal moddy As Integer, ByVal ppl As Integer, ByVal sftypegroup As Integer, ByVal datastring As String)
        Dim unitcount As Integer
        Dim passer2 As Integer
        passer2 = 1
        Dim passer As Integer
        Dim tempstring As String
        Dim mynum As String
        Dim newstring As String
        Dim a As Integer
        Dim c As Integer
        Dim d As Integer
        Dim answer As Integer
        ' Stage order and tag set match Execmessagestyle, so a change to either expansion needs
        ' the same change in the other to keep both notes consistent.
        Do Until passer2 = 0
            passer2 = 0
            a = InStr(datastring, "[tempstring]", CompareMethod.Binary)
            If a > 0 Then
                c = InStr(datastring, "[/tempstring]", CompareMethod.Binary)
                If c > a And c > 0 Then
                    mynum = Mid(datastring, a + Len("[tempstring]"), c - (a + Len("[tempstring]")))
                    d = Val(mynum)
                    newstring = game.Data.RealTempString(d)
                    tempstring = Left(datastring, a - 1) + newstring + Mid(datastring, c + Len("[/tempstring]"))
                    datastring = tempstring
                    passer2 = 1
                End If
            End If
        Loop
        passer2 = 1
        Do Until passer2 = 0
            passer2 = 0
            a = InStr(datastring, "[tempvar]", CompareMethod.Binary)
            If a > 0 Then
                c = InStr(datastring, "[/tempvar]", CompareMethod.Binary)
                If c > a And c > 0 Then
                    mynum = Mid(datastring, a + Len("[tempvar]"), c - (a + Len("[tempvar]")))
                    d = Val(mynum)
                    newstring = Trim(Str(game.Data.TempVar(d)))
                    tempstring = Left(datastring, a - 1) + newstring + Mid(datastring, c + Len("[/tempvar]"))
                    datastring = tempstring
                    passer2 = 1
                End If
            End If
        Loop
        passer2 = 1
        Do Until passer2 = 0
            passer2 = 0
            a = InStr(datastring, "[gamevar]", CompareMethod.Binary)
            If a > 0 Then
                c = InStr(datastring, "[/gamevar]", CompareMethod.Binary)
                If c > a And c > 0 Then
                    mynum = Mid(datastring, a + Len("[gamevar]"), c - (a + Len("[gamevar]")))
                    d = Val(mynum)
                    newstring = Trim(Str(game.Data.GameSlot(d)))
                    tempstring = Left(datastring, a - 1) + newstring + Mid(datastring, c + Len("[/gamevar]"))
                    datastring = tempstring
                    passer2 = 1
                End If
            End If
            a = InStr(datastring, "[regimename]", CompareMethod.Binary)
            If a > 0 Then
                c = InStr(datastring, "[/regimename]", CompareMethod.Binary)
                If c > a And c > 0 Then
                    mynum = Mid(datastring, a + Len("[regimename]"), c - (a + Len("[regimename]")))
                    d = Val(mynum)
                    newstring = game.Data.RegimeObj(d).Name
                    tempstring = Left(datastring, a - 1) + newstring + Mid(datastring, c + Len("[/regimename]"))
                    datastring = tempstring
                    passer2 = 1
                End If
            End If
            a = InStr(datastring, "[unitname]", CompareMethod.Binary)
            If a > 0 Then
                c = InStr(datastring, "[/unitname]", CompareMethod.Binary)
                If c > a And c > 0 Then
                    mynum = Mid(datastring, a + Len("[unitname]"), c - (a + Len("[unitname]")))
                    d = Val(mynum)
                    newstring = game.Data.UnitObj(d).Name
                    tempstring = Left(datastring, a - 1) + newstring + Mid(datastring, c + Len("[/unitname]"))
                    datastring = tempstring
                    passer2 = 1
                End If
            End If
            a = InStr(datastring, "[hisname]", CompareMethod.Binary)
            If a > 0 Then
                c = InStr(datastring, "[/hisname]", CompareMethod.Binary)
                If c > a And c > 0 Then
                    mynum = Mid(datastring, a + Len("[hisname]"), c - (a + Len("[hisname]")))
                    d = Val(mynum)
                    If game.Data.UnitObj(d).Historical > -1 Then
                        d = game.Data.UnitObj(d).Historical
                        newstring = game.Data.HistoricalUnitObj(d).Name
                    Else
                        newstring = game.Data.UnitObj(d).Name
                    End If
                    tempstring = Left(datastring, a - 1) + newstring + Mid(datastring, c + Len("[/hisname]"))
                    datastring = tempstring
                    passer2 = 1
                End If
            End If
            a = InStr(datastring, "[commander]", CompareMethod.Binary)
            If a > 0 Then
                c = InStr(datastring, "[/commander]", CompareMethod.Binary)
                If c > a And c > 0 Then
                    mynum = Mid(datastring, a + Len("[commander]"), c - (a + Len("[commander]")))
                    d = Val(mynum)
                    If game.Data.UnitObj(d).Historical > -1 Then
                        d = game.Data.UnitObj(d).Historical
                        newstring = game.Data.HistoricalUnitObj(d).CommanderName
                    Else
                        newstring = game.Data.UnitObj(d).Name
                    End If
                    tempstring = Left(datastring, a - 1) + newstring + Mid(datastring, c + Len("[/commander]"))
                    datastring = tempstring
                    passer2 = 1
                End If
            End If
            ' Same "regime,slot" rule as in Execmessagestyle: a tag without a comma stays in the
            ' text and blocks later regimevar tags.
            a = InStr(datastring, "[regimevar]", CompareMethod.Binary)
            If a > 0 Then
                c = InStr(datastring, "[/regimevar]", CompareMethod.Binary)
                If c > a And c > 0 Then
                    mynum = Mid(datastring, a + Len("[regimevar]"), c - (a + Len("[regimevar]")))
                    answer = InStr(mynum, ",")
                    If answer > 0 Then
                        newstring = Left(mynum, answer - 1)
                        d = Val(newstring)
                        newstring = Mid(mynum, answer + 1)
                        Dim d2 As Integer
                        d2 = Val(newstring)
                        newstring = Trim(Str(game.Data.RegimeObj(d).RegimeSlot(d2)))
                        tempstring = Left(datastring, a - 1) + newstring + Mid(datastring, c + Len("[/regimevar]"))
                        datastring = tempstring
                        passer2 = 1
                    End If
                End If
            End If
            a = InStr(datastring, "[hexname]", CompareMethod.Binary)
            If a > 0 Then
                c = InStr(datastring, "[/hexname]", CompareMethod.Binary)
                If c > a And c > 0 Then
                    mynum = Mid(datastring, a + Len("[hexname]"), c - (a + Len("[hexname]")))
                    answer = InStr(mynum, ",")
                    If answer > 0 Then
                        newstring = Left(mynum, answer - 1)
                        d = Val(newstring)
                        newstring = Mid(mynum, answer + 1)
                        Dim d2 As Integer
                        d2 = Val(newstring)
                        newstring = game.HandyFunctionsObj.GetHexName(d, d2, game.EditObj.EventMap, False)
                        tempstring = Left(datastring, a - 1) + newstring + Mid(datastring, c + Len("[/hexname]"))
                        datastring = tempstring
                        passer2 = 1
                    End If
                End If
            End If
        Loop

        ' Only the expanded text is written; no style is set by this method.
        game.EditObj.MessageNote2 = datastring
    End Sub

    ''' <summary>
    ''' Moves reg1's relation with reg2 to rel by calling DeclareWar for 0, MakePeace for 1 or
    ''' MakeAlliance for 2, and only when reg1's RegimeRel(reg2) is not already that value; any
    ''' other rel changes nothing. dat4 = 1 passes True as the third argument of the chosen call and
    ''' any other value passes False. Example: rel 1 while RegimeRel(reg2) is 0 calls MakePeace; rel
    ''' 1 while it is already 1 does nothing.
    ''' </summary>
    Sub ExecSetRelation(ByVal reg1 As Integer, ByVal reg2 As Integer, ByVal rel As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        ' Only reg1's entry for reg2 is compared; reg2's entry for reg1 is not consulted before
        ' the call.
        If rel = 0 And game.Data.RegimeObj(reg1).RegimeRel(reg2) <> 0 Then
            If dat4 = 1 Then
                game.ProcessingObj.DeclareWar(reg1, reg2, True, False, False)
            Else
                game.ProcessingObj.DeclareWar(reg1, reg2, False, False, False)
            End If
        ElseIf rel = 1 And game.Data.RegimeObj(reg1).RegimeRel(reg2) <> 1 Then
            If dat4 = 1 Then
                game.ProcessingObj.MakePeace(reg1, reg2, True, False)
            Else
                game.ProcessingObj.MakePeace(reg1, reg2, False, False)
            End If
        ElseIf rel = 2 And game.Data.RegimeObj(reg1).RegimeRel(reg2) <> 2 Then
            If dat4 = 1 Then
                game.ProcessingObj.MakeAlliance(reg1, reg2, True, False)
            Else
                game.ProcessingObj.MakeAlliance(reg1, reg2, False, False)
            End If
        End If
    End Sub
End Class
