' Event actions that change game state: they queue messages for regimes, toggle diplomacy, set the
' winner, adjust morale, spawn units, request a scenario load and set regime sleep. Each action
' takes the same five-argument shape (two to four integers plus a string) and ignores the
' arguments it does not need. Several actions also read extra inputs that callers must place on
' game.EditObj beforehand, such as the message sound, style and notes, the event map and the
' historical unit. ExecAddUnit is the longest path: it expands tags in the name, clones a template
' unit, then names it, attaches it to an HQ and takes or fights for the hex.
Partial Public Class EventRelatedClass


    Public Sub ExecMessage(ByVal regnr1 As Integer, ByVal regnr2 As Integer, ByVal backpic As Integer, ByVal frontpic As Integer, ByVal datastring As String)
        'Execute a CheckMessage
        'Async mode: arrive a specific regime
        'Sync mode: arrive several regimes
        Dim i As Integer
        Dim nr As Integer
        Dim counter As Integer

        ' A regnr1 of -1 sends the message to every regime from 0 to RegimeCounter, and regnr2 is
        ' then ignored. Otherwise regnr1 gets the message, and regnr2 does too when it is not -1;
        ' if both are the same regime, that regime gets two entries.
        If regnr1 = -1 Then
            For i = 0 To game.Data.RegimeCounter
                game.Data.RegimeObj(i).MessCounter += 1
                nr = game.Data.RegimeObj(i).MessCounter
                ' MessCounter is raised first, so the new entry's index equals the counter; for
                ' example, counter 4 becomes 5 and every array is resized to hold index 5. All
                ' twelve parallel arrays are resized together so they stay the same length.
                ' MesChosen, MesHideFromStart and MesHideFromTab are not assigned below, so they
                ' keep their default values.
                ReDim Preserve game.Data.RegimeObj(i).MessString(nr), game.Data.RegimeObj(i).MessBackPic(nr), game.Data.RegimeObj(i).MessFrontPic(nr), game.Data.RegimeObj(i).MessWav(nr), game.Data.RegimeObj(i).MesStyle(nr), game.Data.RegimeObj(i).MesNote(nr), game.Data.RegimeObj(i).MesNote2(nr), game.Data.RegimeObj(i).MesGroup(nr), game.Data.RegimeObj(i).MesName(nr), game.Data.RegimeObj(i).MesChosen(nr), game.Data.RegimeObj(i).MesHideFromStart(nr), game.Data.RegimeObj(i).MesHideFromTab(nr)
                game.Data.RegimeObj(i).MessString(nr) = datastring
                game.Data.RegimeObj(i).MessBackPic(nr) = backpic
                game.Data.RegimeObj(i).MessFrontPic(nr) = frontpic
                game.Data.RegimeObj(i).MessWav(nr) = game.EditObj.TempEventWav
                game.Data.RegimeObj(i).MesStyle(nr) = game.EditObj.MessageStyle
                game.Data.RegimeObj(i).MesNote(nr) = game.EditObj.MessageNote
                game.Data.RegimeObj(i).MesNote2(nr) = game.EditObj.MessageNote2
                game.Data.RegimeObj(i).MesGroup(nr) = game.EditObj.MessageGroup
                game.Data.RegimeObj(i).MesName(nr) = game.EditObj.MessageName
            Next
        Else
            i = regnr1
            game.Data.RegimeObj(i).MessCounter += 1
            nr = game.Data.RegimeObj(i).MessCounter
            ReDim Preserve game.Data.RegimeObj(i).MessString(nr), game.Data.RegimeObj(i).MessBackPic(nr), game.Data.RegimeObj(i).MessFrontPic(nr), game.Data.RegimeObj(i).MessWav(nr), game.Data.RegimeObj(i).MesStyle(nr), game.Data.RegimeObj(i).MesNote(nr), game.Data.RegimeObj(i).MesNote2(nr), game.Data.RegimeObj(i).MesGroup(nr), game.Data.RegimeObj(i).MesName(nr), game.Data.RegimeObj(i).MesChosen(nr), game.Data.RegimeObj(i).MesHideFromStart(nr), game.Data.RegimeObj(i).MesHideFromTab(nr)
            game.Data.RegimeObj(i).MessString(nr) = datastring
            game.Data.RegimeObj(i).MessBackPic(nr) = backpic
            game.Data.RegimeObj(i).MessFrontPic(nr) = frontpic
            game.Data.RegimeObj(i).MessWav(nr) = game.EditObj.TempEventWav
            game.Data.RegimeObj(i).MesStyle(nr) = game.EditObj.MessageStyle
            game.Data.RegimeObj(i).MesNote(nr) = game.EditObj.MessageNote
            game.Data.RegimeObj(i).MesNote2(nr) = game.EditObj.MessageNote2
            game.Data.RegimeObj(i).MesGroup(nr) = game.EditObj.MessageGroup
            game.Data.RegimeObj(i).MesName(nr) = game.EditObj.MessageName
            If regnr2 > -1 Then
                i = regnr2
                game.Data.RegimeObj(i).MessCounter += 1
                nr = game.Data.RegimeObj(i).MessCounter
                ReDim Preserve game.Data.RegimeObj(i).MessString(nr), game.Data.RegimeObj(i).MessBackPic(nr), game.Data.RegimeObj(i).MessFrontPic(nr), game.Data.RegimeObj(i).MessWav(nr), game.Data.RegimeObj(i).MesStyle(nr), game.Data.RegimeObj(i).MesNote(nr), game.Data.RegimeObj(i).MesNote2(nr), game.Data.RegimeObj(i).MesGroup(nr), game.Data.RegimeObj(i).MesName(nr), game.Data.RegimeObj(i).MesChosen(nr), game.Data.RegimeObj(i).MesHideFromStart(nr), game.Data.RegimeObj(i).MesHideFromTab(nr)
                game.Data.RegimeObj(i).MessString(nr) = datastring
                game.Data.RegimeObj(i).MessBackPic(nr) = backpic
                game.Data.RegimeObj(i).MessFrontPic(nr) = frontpic
                game.Data.RegimeObj(i).MessWav(nr) = game.EditObj.TempEventWav
                game.Data.RegimeObj(i).MesStyle(nr) = game.EditObj.MessageStyle
                game.Data.RegimeObj(i).MesNote(nr) = game.EditObj.MessageNote
                game.Data.RegimeObj(i).MesNote2(nr) = game.EditObj.MessageNote2
                game.Data.RegimeObj(i).MesGroup(nr) = game.EditObj.MessageGroup
                game.Data.RegimeObj(i).MesName(nr) = game.EditObj.MessageName
            End If
        End If

        ' The sound is cleared after delivery, so a later message only plays a sound if the caller
        ' sets TempEventWav again.
        game.EditObj.TempEventWav = ""

    End Sub

    Public Sub ExecChangeDip(ByVal regnr1 As Integer, ByVal regnr2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer, ByVal datastring As String)
        ' Only the regnr1-to-regnr2 relation is read, but both directions are written below, so
        ' the two sides become equal even if they differed before.
        Dim reg As Integer = game.Data.RegimeObj(regnr1).RegimeRel(regnr2)
        Dim regnew As Integer
        ' Toggles 0 and 1. Any other value, such as 2, leaves regnew at its default of 0, so both
        ' directions end up as 0.
        If reg = 0 Then regnew = 1
        If reg = 1 Then regnew = 0

        game.Data.RegimeObj(regnr1).RegimeRel(regnr2) = regnew
        game.Data.RegimeObj(regnr2).RegimeRel(regnr1) = regnew
    End Sub

    Public Sub ExecSetWinner(ByVal regnr As Integer, ByVal data2 As Integer, ByVal data3 As Integer, ByVal data4 As Integer, ByVal datastring As String)
        Dim x As Integer
        Dim i As Integer
        game.Data.Winner = regnr
    End Sub

    Public Sub ExecAddRegimeMorale(ByVal regnr As Integer, ByVal mut As Integer, ByVal data3 As Integer, ByVal data4 As Integer, ByVal datastring As String)
        Dim x As Integer
        Dim i As Integer
        ' mut may be negative. The result is clamped at 0 but has no upper limit; for example, 10
        ' plus -15 gives -5, which is stored as 0.
        game.Data.RegimeObj(regnr).BaseMorale += mut
        If game.Data.RegimeObj(regnr).BaseMorale < 0 Then game.Data.RegimeObj(regnr).BaseMorale = 0
    End Sub
    Public Sub ExecAddUnit(ByVal predef As Integer, ByVal x As Integer, ByVal y As Integer, ByVal regnr As Integer, ByVal datastring As String)
        'Add a specific unit
        Dim found As Integer
        Dim i As Integer
        Dim n As Integer
        Dim k As Integer
        Dim j As Integer
        Dim c As Coordinate


        Dim asymmetric As Boolean

        Dim temps1 As String
        Dim temps2 As String
        Dim temps3 As String
        Dim t1 As Integer
        Dim t2 As Integer
        Dim t3 As Integer
        Dim t4 As Integer
        Dim t5 As Integer
        Dim loopagain As Integer

        Dim nr As Integer
        Dim slotnr As Integer
        Dim dist As Integer
        Dim mindist As Integer

        '########################################################## Find and Replace tags
        loopagain = 1
        ' Replaces [tempstring]n[/tempstring] with RealTempString(n) and keeps looping until no
        ' tag pair is left, handling only the first pair found on each pass. If the closing tag
        ' comes before the opening tag, the loop stops and the text is left as it is. A
        ' non-numeric index becomes 0 through Val.
        Do Until loopagain = 0
            loopagain = 0
            t1 = InStr(datastring, "[tempstring]")
            If t1 > 0 Then
                t2 = InStr(datastring, "[/tempstring]")
                If t2 > t1 And t2 > 0 Then
                    temps1 = Mid(datastring, t1 + Len("[tempstring]"), t2 - (t1 + Len("[tempstring]")))
                    nr = Val(temps1)
                    temps2 = game.Data.RealTempString(nr)
                    temps3 = Left(datastring, t1 - 1) & temps2 & Mid(datastring, t2 + Len("[/tempstring]"))
                    datastring = temps3
                    loopagain = 1
                End If
            End If
        Loop
        loopagain = 1
        Do Until loopagain = 0
            loopagain = 0
            t1 = InStr(datastring, "[tempvar]")
            If t1 > 0 Then
                t2 = InStr(datastring, "[/tempvar]")
                If t2 > t1 And t2 > 0 Then
                    temps1 = Mid(datastring, t1 + Len("[tempvar]"), t2 - (t1 + Len("[tempvar]")))
                    nr = Val(temps1)
                    ' Str puts a leading space before positive numbers, and Trim removes it; for
                    ' example, "Guard [tempvar]3[/tempvar]" with TempVar(3)=7 becomes "Guard 7".
                    temps2 = Trim(Str(game.Data.TempVar(nr)))
                    temps3 = Left(datastring, t1 - 1) & temps2 & Mid(datastring, t2 + Len("[/tempvar]"))
                    datastring = temps3
                    loopagain = 1
                End If
            End If
        Loop
        loopagain = 1
        Do Until loopagain = 0
            loopagain = 0
            t1 = InStr(datastring, "[gamevar]")
            If t1 > 0 Then
                t2 = InStr(datastring, "[/gamevar]")
                If t2 > t1 And t2 > 0 Then
                    temps1 = Mid(datastring, t1 + Len("[gamevar]"), t2 - (t1 + Len("[gamevar]")))
                    nr = Val(temps1)
                    temps2 = Trim(Str(game.Data.GameSlot(nr)))
                    temps3 = Left(datastring, t1 - 1) & temps2 & Mid(datastring, t2 + Len("[/gamevar]"))
                    datastring = temps3
                    loopagain = 1
                End If
            End If
        Loop
        ' Unlike the tags above, this one is replaced only once, because it is not inside a loop.
        ' The contents must have the form "regime,slot", such as "2,15"; if there is no comma, the
        ' tag stays in the text.
        t1 = InStr(datastring, "[regimevar]")
        If t1 > 0 Then
            t2 = InStr(datastring, "[/regimevar]")
            If t2 > t1 And t2 > 0 Then
                temps1 = Mid(datastring, t1 + Len("[regimevar]"), t2 - (t1 + Len("[regimevar]")))
                t3 = InStr(temps1, ",")
                If t3 > 0 Then
                    temps2 = Left(temps1, t3 - 1)
                    nr = Val(temps2)
                    temps2 = Mid(temps1, t3 + 1)
                    slotnr = Val(temps2)
                    temps2 = Trim(Str(game.Data.RegimeObj(nr).RegimeSlot(slotnr)))
                    temps3 = Left(datastring, t1 - 1) & temps2 & Mid(datastring, t2 + Len("[/regimevar]"))
                    datastring = temps3
                    loopagain = 1
                End If
            End If
        End If

        '##########################################################Find and Replace Tags

        nr = -1
        ' The unit whose PreDef equals predef is the template. If none exists, the action does
        ' nothing at all.
        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).PreDef = predef Then nr = i : Exit For
        Next
        If nr = -1 Then Exit Sub
        ' A new unit is created on the event map, and the template's contents are copied into it
        ' before ZOC and recon are applied around the hex.
        found = game.Data.AddUnit(x, y, game.EditObj.EventMap)
        game.HandyFunctionsObj.CopyUnit(found, nr, True)
        game.HandyFunctionsObj.SetOnlyZOCAround(x, y, game.EditObj.EventMap, regnr, found)
        game.HandyFunctionsObj.SetOnlyReconAround(x, y, game.EditObj.EventMap, regnr, found)

        If game.Data.RuleVar(343) = 1 And game.Data.UnitObj(found).IsHQ = True Then 'Make sure new officers can be replaced
            game.Data.AddHistoricalUnit()
            game.Data.UnitObj(found).Historical = game.Data.HistoricalUnitCounter
            game.Data.HistoricalUnitObj(game.Data.HistoricalUnitCounter).TempRegime = regnr
            ' functiontemp and functiontemps are class-level buffers. Indexes 0 to 999 are
            ' snapshotted here and written back after recruiting, so whatever RecruitOfficer
            ' leaves in TempVar and RealTempString is thrown away and the running event sees its
            ' values unchanged.
            For i = 0 To 999 'preserve temp vars during recruiting
                functiontemp(i) = game.Data.TempVar(i)
                functiontemps(i) = game.Data.RealTempString(i)
            Next
            game.ProcessingObj.RecruitOfficer(regnr, False, game.Data.HistoricalUnitCounter, -1)
            For i = 0 To 999 'restore temp vars after recruiting
                game.Data.TempVar(i) = functiontemp(i)
                game.Data.RealTempString(i) = functiontemps(i)
            Next
        End If
        If Len(datastring) > 0 Then game.Data.UnitObj(found).Name = datastring
        game.Data.UnitObj(found).Regime = regnr
        game.Data.UnitObj(found).TempOwner = regnr
        ' Setting PreDef to -1 keeps the clone from matching later template searches. It also lets
        ' the clone count as a live unit in the HQ search below.
        game.Data.UnitObj(found).PreDef = -1
        game.Data.UnitObj(found).SODefendPercent = 50
        game.Data.UnitObj(found).SOSupReqPercent = 100
        game.Data.UnitObj(found).SOInterceptRdnStop = 100
        game.Data.UnitObj(found).SOReplacementPercent = 100
        game.Data.UnitObj(found).SupplyConsume = 100
        ' A non-HQ unit's supply is set to exactly what it needs. An HQ instead adds its need on
        ' top of the supply copied from the template.
        If game.Data.UnitObj(found).IsHQ = False Then
            game.Data.UnitObj(found).Supply = game.HandyFunctionsObj.UnitSupplyNeed(found, False, True)
        Else
            game.Data.UnitObj(found).Supply += game.HandyFunctionsObj.UnitSupplyNeed(found, False, True)
        End If
        game.Data.UnitObj(found).X = x
        game.Data.UnitObj(found).Y = y

        ' Each subformation's entrenchment is set to the hex minimum for its unit group. If any
        ' subformation upgrades, the whole pass repeats, so chains such as A to B to C are fully
        ' applied and entrenchment is recomputed for the new type. The loop ends only after a pass
        ' with no upgrade.
        loopagain = 1
        Do Until loopagain = 0
            loopagain = 0
            For i = 0 To game.Data.UnitObj(found).SFCount
                k = game.Data.UnitObj(found).SFList(i)
                game.Data.SFObj(k).CurrentEntrench = game.HandyFunctionsObj.GetMinimumEntrench(game.Data.UnitObj(found).X, game.Data.UnitObj(found).Y, game.EditObj.EventMap, game.Data.SFTypeObj(game.Data.SFObj(k).Type).UnitGroup)
                If game.Data.SFTypeObj(game.Data.SFObj(k).Type).UpgradeToo > -1 Then
                    If game.HandyFunctionsObj.CanUpgrade(k, found, True) = True Then
                        loopagain = 1
                        game.Data.SFObj(k).Type = game.Data.SFTypeObj(game.Data.SFObj(k).Type).UpgradeToo
                    End If
                End If
            Next
        Loop

        ' This runs after the upgrades, so StartPower reflects the final subformation types.
        game.Data.UnitObj(found).StartPower = game.HandyFunctionsObj.GetPowerPtsAbsolute(found, True, True)

        ' Any name shorter than two characters, including an empty one, is replaced by a numbered
        ' name built from the regime's running unit or HQ counter.
        If Len(game.Data.UnitObj(found).Name) < 2 Then
            temps2 = ""
            j = regnr
            If game.Data.UnitObj(found).IsHQ = False Then
                game.Data.RegimeObj(j).UnitNumber += 1
                temps2 = Trim(Str(game.Data.RegimeObj(j).UnitNumber))
                ' Gives ordinal suffixes with the teens excluded; for example, 21 gives "21st", 11
                ' gives "11th", 112 gives "112th" and 103 gives "103rd". For non-negative
                ' counters, adding 10 or 100 does not change the remainder.
                If ((game.Data.RegimeObj(j).UnitNumber + 10) Mod 10 = 1) And ((game.Data.RegimeObj(j).UnitNumber + 100) Mod 100 <> 11) Then
                    temps2 = temps2 & "st"
                ElseIf ((game.Data.RegimeObj(j).UnitNumber + 10) Mod 10 = 2) And ((game.Data.RegimeObj(j).UnitNumber + 100) Mod 100 <> 12) Then
                    temps2 = temps2 & "nd"
                ElseIf ((game.Data.RegimeObj(j).UnitNumber + 10) Mod 10 = 3) And ((game.Data.RegimeObj(j).UnitNumber + 100) Mod 100 <> 13) Then
                    temps2 = temps2 & "rd"
                Else
                    temps2 = temps2 & "th"
                End If
                temps2 = temps2 & " " & game.Data.RegimeObj(j).UnitName
                game.Data.UnitObj(found).Name = temps2
            Else
                game.Data.RegimeObj(j).HQNumber += 1
                temps2 = Trim(Str(game.Data.RegimeObj(j).HQNumber))
                If ((game.Data.RegimeObj(j).HQNumber + 10) Mod 10 = 1) And ((game.Data.RegimeObj(j).HQNumber + 100) Mod 100 <> 11) Then
                    temps2 = temps2 & "st"
                ElseIf ((game.Data.RegimeObj(j).HQNumber + 10) Mod 10 = 2) And ((game.Data.RegimeObj(j).HQNumber + 100) Mod 100 <> 12) Then
                    temps2 = temps2 & "nd"
                ElseIf ((game.Data.RegimeObj(j).HQNumber + 10) Mod 10 = 3) And ((game.Data.RegimeObj(j).HQNumber + 100) Mod 100 <> 13) Then
                    temps2 = temps2 & "rd"
                Else
                    temps2 = temps2 & "th"
                End If
                temps2 = temps2 & " " & game.Data.RegimeObj(j).HQName
                game.Data.UnitObj(found).Name = temps2
            End If
        End If
        ' When a historical unit is set on EditObj, its name overrides the generated name, but
        ' only if no name text was passed in. The new unit is linked to it and its StartSize is
        ' raised by one.
        If game.EditObj.TempHisUnit > -1 Then
            If Len(datastring) < 1 Then
                game.Data.UnitObj(found).Name = game.Data.HistoricalUnitObj(game.EditObj.TempHisUnit).Name
            End If
            game.Data.UnitObj(found).Historical = game.EditObj.TempHisUnit
            game.Data.HistoricalUnitObj(game.EditObj.TempHisUnit).StartSize += 1
            game.Data.HistoricalUnitObj(game.EditObj.TempHisUnit).TempRegime = game.Data.UnitObj(found).Regime
        End If

        mindist = 9999
        n = -1
        For i = 0 To game.Data.UnitCounter
            ' The search looks for the nearest live HQ of the same regime, not counting the new
            ' unit itself. Because the test is strictly less than, a tie keeps the lower index. An
            ' HQ at distance 9999 or more is never chosen.
            If game.Data.UnitObj(i).Regime = regnr AndAlso game.Data.UnitObj(i).PreDef = -1 AndAlso (game.Data.UnitObj(i).IsHQ = True And i <> found) Then
                dist = game.HandyFunctionsObj.Distance(game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y, game.Data.UnitObj(i).Map, x, y, game.EditObj.EventMap, 9999)
                If dist < mindist Then
                    mindist = dist
                    n = i
                End If
            End If
        Next
        If n > -1 Then
            game.Data.UnitObj(found).HQ = n
            ' The filter above already requires the same regime, so this assignment leaves the
            ' regime at regnr.
            game.Data.UnitObj(found).Regime = game.Data.UnitObj(n).Regime
        End If
        If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime > -1 Then
            ' A relation value of 2 with the hex owner marks the placement as asymmetric, and the
            ' ownership and combat handling below is skipped. An unowned hex (-1) never sets this
            ' flag.
            If game.Data.RegimeObj(regnr).RegimeRel(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime) = 2 Then asymmetric = True
        End If
        If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime = regnr Or asymmetric = True Then
            'No need to check if regime is hexowner
        Else
            'If enemy-occupied, do battle, else, regime takes hex
            If game.HandyFunctionsObj.VisibleEnemyUnitsInHex(x, y, game.EditObj.EventMap, regnr, True, False, False) = True Then
                ' If visible enemy units are in the hex, the new unit alone fights an attack at
                ' its own coordinate. The target coordinates are reset afterwards.
                game.TempCombat = New CombatClass(game, False)

                c = New Coordinate
                c.x = x
                c.y = y
                game.EditObj.TempUnitList = New UnitList
                game.EditObj.TempUnitList.add(found, -1, -1, -1)
                game.TempCombat.Init(c, 1, game.EditObj.TempUnitList, Global.WindowsApplication1.CombatClass.CombatTypeEnum.IsAttack, False, False)
                game.TempCombat.DoBattle()
                game.TempCombat.EndBattle()
                game.EditObj.TargetX = -1
                game.EditObj.TargetY = -1
            Else
                ' Sea hexes keep their owner, but StepNr is still raised and a history entry is
                ' still added.
                If game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).LandscapeType).IsSea = False Then game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime = regnr
                game.Data.StepNr += 1
                ' When Product is 6, the history call passes 998 in place of -1.
                If game.Data.Product = 6 Then
                    'Cartesia
                    game.HandyFunctionsObj.HistoryAddHex(x, y, game.EditObj.EventMap, -1, -1, -1, -1, Nothing, 998, "Unit appears", -1, -1, False, "", "")
                Else
                    game.HandyFunctionsObj.HistoryAddHex(x, y, game.EditObj.EventMap, -1, -1, -1, -1, Nothing, -1, "Unit appears", -1, -1, False, "", "")
                End If
            End If
        End If
        ' A positive RuleVar(843) names an event to run after every unit placement, whichever
        ' branch was taken above.
        If game.Data.RuleVar(843) > 0 Then game.EventRelatedObj.DoCheckSpecificEvent(CInt(game.Data.RuleVar(843)), 0, 0, 0, 0, 0, 0, 0, 0, False)
    End Sub

    Public Sub ExecLoad(ByVal regnr As Integer, ByVal mut As Integer, ByVal data3 As Integer, ByVal data4 As Integer, ByVal datastring As String)
        'Loads a scenario. Need to be careful to avoid any possible crashes.
        Dim temps1 As String
        ' The default folder is "scenarios". ScenarioDir takes priority if it is longer than one
        ' character, then ModScenarioDir; for example, ScenarioDir "custom" with "a.se3" gives
        ' "custom\a.se3".
        temps1 = "scenarios\" & datastring
        If Len(game.Data.ScenarioDir) > 1 Then
            temps1 = game.Data.ScenarioDir & "\" & datastring
        ElseIf game.ModScenarioDir.Length > 1 Then
            temps1 = game.ModScenarioDir & "\" & datastring
        End If
        ' Existence is checked under AppPath, but LoadGame stores the path without AppPath. This
        ' action only records which file to load. If the file is missing, LoadGame is left
        ' unchanged and a message box is shown.
        If IO.File.Exists(game.AppPath & temps1) Then
            game.Data.LoadGame = temps1
        Else
            MsgBox("Load Exec specified file that does not exist: " & temps1)
        End If
    End Sub

    Public Sub ExecSetSleep(ByVal regnr As Integer, ByVal sleepset As Integer, ByVal data3 As Integer, ByVal data4 As Integer, ByVal datastring As String)
        ' Only a value of 1 puts the regime to sleep; any other value, including 0 or 2, wakes it.
        If sleepset = 1 Then game.Data.RegimeObj(regnr).Sleep = True Else game.Data.RegimeObj(regnr).Sleep = False
    End Sub

End Class
