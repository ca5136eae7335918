' Event-script actions that change shared game state in game.Data and game.EditObj: research
' fields and costs, location production queues, action cards, historical units, AI settings,
' background sounds and the stats of subformations in units. Each action takes five arguments
' ending in a datastring, and many ignore some of them. Several actions rewrite datastring before
' storing it, replacing tags such as [tempvar]n[/tempvar] with current values from game.Data. Most
' map lookups go through game.EditObj.EventMap. ExecUnitOnTop is the exception and always works on
' map 0.
Option Strict Off
Option Explicit On

Partial Public Class EventRelatedClass
    
    ''' <summary>
    ''' With val = 1 this grants research field res to regime reg; any other val revokes it. In both
    ''' branches, production slots are only changed at locations on hexes owned by game.Data.Turn,
    ''' which may differ from reg. A grant also fires each model's improvement event at most once.
    ''' </summary>
    Public Sub ExecSetResearch(ByVal reg As Integer, ByVal res As Integer, ByVal val As Integer, ByVal slot As Integer, ByVal datastring As String)
        
        If val = 1 Then
            game.Data.RegimeObj(reg).ResField(res) = True
            Dim k As Integer
            Dim l As Integer
            For k = 0 To game.Data.ItemTypeCounter
                ' Item type k qualifies if res appears in any of its five ResFieldNeeded entries
                ' and it names a Blocks item type. For example, if item 7 needs res and has Blocks
                ' = 3, then slots producing item 3 switch to item 7.
                If ((game.Data.ItemTypeObj(k).ResFieldNeeded(0) = res) Or (game.Data.ItemTypeObj(k).ResFieldNeeded(1) = res) Or (game.Data.ItemTypeObj(k).ResFieldNeeded(2) = res) Or (game.Data.ItemTypeObj(k).ResFieldNeeded(3) = res) Or (game.Data.ItemTypeObj(k).ResFieldNeeded(4) = res)) And (game.Data.ItemTypeObj(k).Blocks > -1) Then
                    Dim blocknr As Integer = game.Data.ItemTypeObj(k).Blocks
                    Dim counter As Integer = 0
                    For l = 0 To game.Data.LocCounter
                        With game.Data.LocObj(l)
                            If game.Data.MapObj(game.EditObj.EventMap).HexObj(.X, .Y).Regime = game.Data.Turn Then
                                ' Each location has four production slots, indexed 0 to 3, and
                                ' each slot is checked on its own.
                                For z As Integer = 0 To 3
                                    If .Production(z) = game.Data.ItemTypeObj(k).Blocks Then
                                        ' The slot is switched only when CanProduceItem confirms
                                        ' that this location can build the new item for the
                                        ' current turn's regime. Otherwise it keeps producing the
                                        ' blocked item.
                                        If game.HandyFunctionsObj.CanProduceItem(l, game.Data.Turn, k, -1, False, True).result = True Then
                                            .Production(z) = k
                                            counter += 1
                                        End If
                                    End If
                                Next
                            End If
                        End With
                    Next
                End If
            Next
            Dim i As Integer
            Dim j As Integer
            Dim modeltype As Integer
            Dim lastType As Integer
            Dim Counter2 As Integer
            Dim maxcounter As Integer
            For i = 0 To game.Data.SFTypeCounter
                ' Only model subformation types (ModelID > 0) that belong to reg are checked for
                ' auto-improvement events.
                If (game.Data.SFTypeObj(i).ModelID > 0) And (game.Data.SFTypeObj(i).ModelRegime = reg) Then
                    maxcounter = game.Data.SFTypeCounter
                    modeltype = game.Data.SFTypeObj(i).ModelItemType
                    Counter2 = 0
                    lastType = 0
                    ' The event fires only when auto-improvement is on for res, the model's state
                    ' for res is still 0, and an event id is set. Setting ModelLastState to 1
                    ' afterwards stops a later re-grant of res from firing it again.
                    If (game.Data.SFTypeObj(i).ModelAutoImprovement(res) = True) Then
                        If (game.Data.SFTypeObj(i).ModelLastState(res) = 0) And (game.Data.SFTypeObj(i).ModelImproveEvent(res) > 0) Then
                            If game.Data.RegimeObj(reg).ResField(res) = True Then
                                ' The model's item type travels with the event call in modeltype.
                                ' The counters are reset to 0 for each model just before the call.
                                game.EventRelatedObj.DoCheckSpecificEvent(game.Data.SFTypeObj(i).ModelImproveEvent(res), 0, 0, 0, 0, maxcounter, Counter2, lastType, modeltype, False)
                                game.Data.SFTypeObj(i).ModelLastState(res) = 1
                            End If
                        End If
                    End If
                End If
            Next
        Else
            ' Revoking has no Blocks condition. Every slot producing an item that needs res is
            ' cleared to -1, but only where CanProduceItem now reports that the location cannot
            ' build it.
            game.Data.RegimeObj(reg).ResField(res) = False
            Dim k As Integer
            Dim l As Integer
            For k = 0 To game.Data.ItemTypeCounter
                If ((game.Data.ItemTypeObj(k).ResFieldNeeded(0) = res) Or (game.Data.ItemTypeObj(k).ResFieldNeeded(1) = res) Or (game.Data.ItemTypeObj(k).ResFieldNeeded(2) = res) Or (game.Data.ItemTypeObj(k).ResFieldNeeded(3) = res) Or (game.Data.ItemTypeObj(k).ResFieldNeeded(4) = res)) Then
                    Dim counter As Integer = 0
                    For l = 0 To game.Data.LocCounter
                        With game.Data.LocObj(l)
                            If game.Data.MapObj(game.EditObj.EventMap).HexObj(.X, .Y).Regime = game.Data.Turn Then
                                For z As Integer = 0 To 3
                                    If .Production(z) = k Then
                                        If game.HandyFunctionsObj.CanProduceItem(l, game.Data.Turn, k, -1, False, True).result = False Then
                                            .Production(z) = -1
                                        End If
                                    End If
                                Next
                            End If
                        End With
                    Next
                End If
            Next
        End If
        
        
    End Sub
    
    Public Sub ExecLoad_UnitTransfer(ByVal regnr As Integer, ByVal areaslot As Integer, ByVal perhex As Integer, ByVal tmod As Integer, ByVal datastring As String)
        ' Only these three regime fields are written; tmod and datastring are not read.
        game.Data.RegimeObj(regnr).LoadTransferUnit = True
        game.Data.RegimeObj(regnr).LoadAreaSlot = areaslot
        game.Data.RegimeObj(regnr).LoadPerHex = perhex
        
        
    End Sub
    
    Public Sub ExecLoad_ResearchTransfer(ByVal regnr As Integer, ByVal dat2 As Integer, ByVal perhex As Integer, ByVal tmod As Integer, ByVal datastring As String)
        game.Data.RegimeObj(regnr).LoadResearchTransfer = True
        
        
    End Sub
    
    ''' <summary>
    ''' Only sett = 1 makes the location type buildable; any other value clears the flag.
    ''' </summary>
    Public Sub ExecLoad_LocTypeBuildable(ByVal loctyp As Integer, ByVal sett As Integer, ByVal perhex As Integer, ByVal tmod As Integer, ByVal datastring As String)
        If (sett = 1) Then
            game.Data.LocTypeObj(loctyp).Buildable = True
        Else
            game.Data.LocTypeObj(loctyp).Buildable = False
        End If
        
        
        
    End Sub
    
    ''' <summary>
    ''' Does one spreading step for area slot `area`: each hex with a positive code raises its six
    ''' neighbours to at least Int(code / divider). For example, a code of 7 with divider 2 lifts
    ''' the neighbours to 3. A divider of zero or less leaves the map untouched, which also avoids
    ''' dividing by zero.
    ''' </summary>
    Public Sub ExecAreaSpreadOut(ByVal area As Integer, ByVal divider As Integer, ByVal val3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        
        ' VB array bounds are inclusive, so this buffer has one entry per hex, from 0 to MapWidth
        ' and from 0 to MapHeight.
        Dim check2(game.Data.MapObj(game.EditObj.EventMap).MapWidth, game.Data.MapObj(game.EditObj.EventMap).MapHeight) As Integer
        Dim rep As Integer
        Dim ch As Coordinate
        Dim Modder As Integer
        Dim Modder2 As Integer
        Dim x As Integer
        Dim y As Integer
        Dim Counter2 As Integer
        rep = 1
        If divider > 0 Then
            ' New values are read from HexObj but written to the check2 copy. Because of this, a
            ' value spread in this pass does not spread again within the same call.
            For x = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
                For y = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                    check2(x, y) = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).AreaCode(area)
                Next
            Next
            For x = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
                For y = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                    If game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).AreaCode(area) > 0 Then
                        Modder = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).AreaCode(area)
                        For Counter2 = 1 To 6
                            ch = game.HandyFunctionsObj.HexNeighbour(x, y, game.EditObj.EventMap, Counter2)
                            If ch.onmap = True Then
                                Modder2 = Int(Modder / divider)
                                ' Spreading only ever raises a hex, so each hex ends with the
                                ' larger of its own code and the strongest spread reaching it.
                                If Modder2 > check2(ch.x, ch.y) Then
                                    check2(ch.x, ch.y) = Modder2
                                    rep = 1
                                End If
                            End If
                        Next
                    End If
                Next
            Next
            ' The results are copied back only after all hexes have been processed.
            For x = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
                For y = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).AreaCode(area) = check2(x, y)
                Next
            Next
        End If
        
        
    End Sub
    
    Public Sub ExecLocDestruct(ByVal loctyp As Integer, ByVal lt As Integer, ByVal sp As Integer, ByVal val4 As Integer, ByVal datastring As String)
        
        
        Dim check(game.Data.MapObj(game.EditObj.EventMap).MapWidth, game.Data.MapObj(game.EditObj.EventMap).MapHeight) As Integer
        ' Stores lt and sp as the OnDestruct location type and sprite number of location type
        ' loctyp; nothing else is written.
        game.Data.LocTypeObj(loctyp).OnDestructLT = lt
        game.Data.LocTypeObj(loctyp).OnDestructSpriteNr = sp
        
        Dim ch As Coordinate
        Dim x As Integer
        Dim y As Integer
        Dim Counter2 As Integer
        
        
    End Sub
    
    Public Sub ExecSetResearchCost(ByVal res As Integer, ByVal ppg As Integer, ByVal v As Integer, ByVal val4 As Integer, ByVal datastring As String)
        
        Dim i As Integer
        ' People-group slots 0 to 99 are scanned. ppg = -1 sets the cost for all of them, and a
        ' ppg outside 0 to 99 changes nothing.
        For i = 0 To 99
            If (i = ppg) Or (ppg = -1) Then
                game.Data.ResearchObj(res).PointCost(i) = v
            End If
        Next
        
        
    End Sub
    
    Public Sub ExecSetItemPeopleGroup(ByVal itm As Integer, ByVal ppg As Integer, ByVal v As Integer, ByVal val4 As Integer, ByVal datastring As String)
        
        Dim i As Integer
        ' Scoped the same way as ExecSetResearchCost: ppg = -1 covers all 100 groups. Only v = 1
        ' allows the group; any other v disallows it.
        For i = 0 To 99
            If (ppg = -1) Or (ppg = i) Then
                If v = 1 Then
                    game.Data.ItemTypeObj(itm).PeopleGroup(i) = True
                Else
                    game.Data.ItemTypeObj(itm).PeopleGroup(i) = False
                End If
            End If
        Next
        
        
    End Sub
    
    Public Sub ExecCopyActionCard(ByVal fromy As Integer, ByVal too As Integer, ByVal val3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        
        ' Appends clones of card fromy until the counter reaches too. For example, with counter 5
        ' and too 7, cards 6 and 7 are both cloned from fromy. If too already exists, no card is
        ' added and only its title changes.
        Do While game.Data.ActionCardCounter < too
            game.Data.AddActionCard()
            game.Data.ActionCardObj(game.Data.ActionCardCounter) = game.Data.ActionCardObj(fromy).Clone
        Loop
        
        
        Dim x As Integer = 1
        Dim s1 As String
        Dim s2 As String
        Dim s3 As String
        Dim s4 As String
        Dim ss As String
        Dim a As Integer
        Dim b As Integer
        Dim c As Integer
        ' Repeats until no complete tag pair is left. Each pass takes the first [tempvar] and the
        ' first [/tempvar], reads the index between them with Val, and replaces the whole tag with
        ' that TempVar value. For example, "Gain [tempvar]3[/tempvar]" with TempVar(3) = 12
        ' becomes "Gain 12".
        Do While x = 1
            x = 0
            a = InStr(datastring, "[tempvar]")
            If a > 0 Then
                b = InStr(datastring, "[/tempvar]")
                ' If the first closing tag comes before the first opening tag, or is missing, the
                ' loop stops and the rest of the text stays unchanged.
                If (b > a) And (b > 0) Then
                    s1 = Mid(datastring, a + Len("[tempvar]"), b - (a + Len("[tempvar]")))
                    c = Val(s1)
                    ' Str puts a leading space before non-negative numbers; Trim removes it.
                    s3 = Trim(Str(game.Data.TempVar(c)))
                    s2 = Left(datastring, a - 1) + s3 + Mid(datastring, b + Len("[/tempvar]"))
                    datastring = s2
                    x = 1
                End If
            End If
        Loop
        game.Data.ActionCardObj(too).Title = datastring
        
        
    End Sub
    
    Public Sub ExecSetActionCard(ByVal nr As Integer, ByVal tv0 As Integer, ByVal tv1 As Integer, ByVal ev As Integer, ByVal datastring As String)
        
        game.Data.ActionCardObj(nr).TempVar0 = tv0
        game.Data.ActionCardObj(nr).TempVar1 = tv1
        ' An ev of -1 or lower keeps the card's current event picture.
        If ev > -1 Then
            game.Data.ActionCardObj(nr).EventPicNr = ev
        End If
        
        Dim x As Integer = 1
        Dim s1 As String
        Dim s2 As String
        Dim s3 As String
        Dim s4 As String
        Dim ss As String
        Dim a As Integer
        Dim b As Integer
        Dim c As Integer
        ' This is the same [tempvar] substitution as in ExecCopyActionCard, but the result is
        ' stored as the card's Text rather than its Title.
        Do While x = 1
            x = 0
            a = InStr(datastring, "[tempvar]")
            If a > 0 Then
                b = InStr(datastring, "[/tempvar]")
                If (b > a) And (b > 0) Then
                    s1 = Mid(datastring, a + Len("[tempvar]"), b - (a + Len("[tempvar]")))
                    c = Val(s1)
                    s3 = Trim(Str(game.Data.TempVar(c)))
                    s2 = Left(datastring, a - 1) + s3 + Mid(datastring, b + Len("[/tempvar]"))
                    datastring = s2
                    x = 1
                End If
            End If
        Loop
        game.Data.ActionCardObj(nr).Text = datastring
        
        
        
        
    End Sub
    
    Public Sub ExecFlagsAsEventPics(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        
        Dim i As Integer
        ' Adds one event picture per regime that has an HQ sprite, in regime order; regimes with
        ' HQSpriteNr = -1 are skipped.
        For i = 0 To game.Data.RegimeCounter
            If game.Data.RegimeObj(i).HQSpriteNr > -1 Then
                game.Data.AddEventPic(game.Data.RegimeObj(i).HQSpriteFileName)
            End If
        Next
        
        
    End Sub
    
    ''' <summary>
    ''' For every unit with PreDef = -1, adds dat2 experience to each subformation whose People
    ''' equals dat1 (all of them when dat1 = -1). The result is then clamped to between dat3 and
    ''' dat4. The lower bound is applied first, so if dat3 &gt; dat4 the result is dat4. For
    ''' example, Xp 40 + 10 with bounds 0 to 45 gives 45.
    ''' </summary>
    Public Sub ExecAddExperience(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        
        Dim i As Integer
        Dim j As Integer
        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).PreDef = -1 Then
                ' SFCount is an inclusive upper index, so the loop visits SFList entries 0 to
                ' SFCount.
                For j = 0 To game.Data.UnitObj(i).SFCount
                    Dim k As Integer = game.Data.UnitObj(i).SFList(j)
                    If (game.Data.SFObj(k).People = dat1) Or (dat1 = -1) Then
                        game.Data.SFObj(k).Xp += dat2
                        If dat3 > game.Data.SFObj(k).Xp Then
                            game.Data.SFObj(k).Xp = dat3
                        End If
                        If game.Data.SFObj(k).Xp > dat4 Then
                            game.Data.SFObj(k).Xp = dat4
                        End If
                    End If
                Next
            End If
        Next
        
        
    End Sub
    
    Public Sub ExecMaxResearch(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        
        Dim i As Integer
        Dim j As Integer
        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).PreDef = -1 Then
                For j = 0 To game.Data.UnitObj(i).SFCount
                    ' Upgrades repeat while CanUpgrade allows them, so a whole chain of UpgradeToo
                    ' steps is applied in one call. The loop ends only when CanUpgrade returns
                    ' false.
                    Do While game.HandyFunctionsObj.CanUpgrade(game.Data.UnitObj(i).SFList(j), i, True) = True
                        game.Data.SFObj(game.Data.UnitObj(i).SFList(j)).Type = game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(i).SFList(j)).Type).UpgradeToo
                    Loop
                Next
            End If
        Next
        
        
    End Sub
    
    Public Sub ExecHexActionCard(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        
        ' Sets the card granted on conquering hex (dat1, dat2) of the event map to card dat3.
        game.Data.MapObj(game.EditObj.EventMap).HexObj(dat1, dat2).CardUponConquest = dat3
        
        
    End Sub
    
    Public Sub ExecChangeAIPower(ByVal reg As Integer, ByVal x As Integer, ByVal y As Integer, ByVal pow As Integer, ByVal datastring As String)
        ' Writes only to the first AIPower layer, index 0, at cell (x, y).
        game.Data.RegimeObj(reg).AIPower(0).Value(x, y) = pow
    End Sub
    
    Public Sub ExecPlayEventWav(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        
        
        
        ' Only stores the file name in EditObj.TempEventWav; no sound is played here.
        game.EditObj.TempEventWav = datastring
        
        
    End Sub
    
    Public Sub ExecChangeCampaignRoomBackground(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        game.EditObj.CampaignRoomBitmap = dat1
    End Sub
    
    Public Sub ExecsetCampaignRoomtitle(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        game.EditObj.CampaignRoomTitle = datastring
    End Sub
    
    Public Sub ExecChangeAI(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        
        ' Only dat2 = 1 turns the AI on, and it also sets the production bonus to dat3. Turning
        ' the AI off resets the bonus to 0.
        If dat2 = 1 Then
            game.Data.RegimeObj(dat1).AI = True
            game.Data.RegimeObj(dat1).ProdBonus = dat3
        Else
            game.Data.RegimeObj(dat1).AI = False
            game.Data.RegimeObj(dat1).ProdBonus = 0
        End If
        
        
    End Sub
    
    Public Sub ExecPlayEventbackgroundWav(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        ' With intro sound on, the track in the sound folder plays at once. Otherwise its path is
        ' only stored in LastSong.
        If game.EditObj.IntroSoundOn = True Then
            PlayEventBackground(game.AppPath & "sound/" & datastring, game.EditObj)
        Else
            LastSong = game.AppPath & "sound/" & datastring
        End If
    End Sub
    
    Public Sub ExecPlayEventbackgroundWav2(ByVal dat1 As String, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal val4 As Integer, ByVal datastring As String)
        ' Unlike ExecPlayEventbackgroundWav, the path comes from dat1 relative to AppPath, with no
        ' sound folder added.
        If game.EditObj.IntroSoundOn = True Then
            PlayEventBackground(game.AppPath & dat1, game.EditObj)
        Else
            LastSong = game.AppPath & dat1
        End If
    End Sub
    
    Public Sub ExecHistoricalMove(ByVal his As Integer, ByVal def As Integer, ByVal att As Integer, ByVal stance As Integer, ByVal datastring As String)
        
        ' Historical units and areas are given by ID and resolved to list indexes before they are
        ' stored.
        Dim h As Integer = game.HandyFunctionsObj.GetHistoricalUnitByID(his)
        game.Data.HistoricalUnitObj(h).TempDefend = game.HandyFunctionsObj.GetAreaByID(def)
        game.Data.HistoricalUnitObj(h).TempAttack = game.HandyFunctionsObj.GetAreaByID(att)
        ' Only stances 1 to 3 are kept; any other value becomes 2. For example, 0 or 5 becomes 2.
        If (stance < 1) Or (stance > 3) Then
            stance = 2
        End If
        game.Data.HistoricalUnitObj(h).TempStance = stance
        
    End Sub
    
    Public Sub ExecHistoricalMaxRecruit(ByVal his As Integer, ByVal maxy As Integer, ByVal att As Integer, ByVal stance As Integer, ByVal datastring As String)
        
        Dim h As Integer = game.HandyFunctionsObj.GetHistoricalUnitByID(his)
        ' Sets MaxPresent of the historical unit with ID his to maxy.
        game.Data.HistoricalUnitObj(h).MaxPresent = maxy
        
        
    End Sub
    
    Public Sub ExecReplaceActionCardEventPic(ByVal cardnr As Integer, ByVal eventpicnr As Integer, ByVal att As Integer, ByVal stance As Integer, ByVal datastring As String)
        
        game.Data.ActionCardObj(cardnr).EventPicNr = eventpicnr
        
        
    End Sub
    
    Public Sub ExecDeleteActionCard(ByVal cardnr As Integer, ByVal maxy As Integer, ByVal att As Integer, ByVal stance As Integer, ByVal datastring As String)
        
        game.Data.RemoveActionCard(cardnr, False)
        
        
    End Sub
    
    Public Sub ExecHistoricalUnitType(ByVal his As Integer, ByVal maxy As Integer, ByVal att As Integer, ByVal stance As Integer, ByVal datastring As String)
        
        Dim h As Integer = game.HandyFunctionsObj.GetHistoricalUnitByID(his)
        ' Sets the Type of the historical unit with ID his to maxy.
        game.Data.HistoricalUnitObj(h).Type = maxy
        
        
    End Sub
    
    Public Sub ExecHistoricalToGroup(ByVal his As Integer, ByVal his2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        
        Dim group As Integer
        Dim h As Integer = game.HandyFunctionsObj.GetHistoricalUnitByID(his)
        Dim h2 As Integer = game.HandyFunctionsObj.GetHistoricalUnitByID(his2)
        Dim i As Integer
        ' Takes the AIGroup of a unit belonging to historical unit h2; if several units match, the
        ' last one in unit order wins. If either ID does not resolve, or no unit matches, group
        ' stays at its default of 0 and nothing is changed.
        If (h > -1) And (h2 > -1) Then
            For i = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(i).Historical = h2 Then
                    group = game.Data.UnitObj(i).AIGroup
                End If
            Next
        End If
        If group > 0 Then
            For i = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(i).Historical = h Then
                    game.Data.UnitObj(i).AIGroup = group
                End If
            Next
        End If
        
        
        
    End Sub
    
    ''' <summary>
    ''' A his below 1 clears TempHisUnit to -1. Otherwise datastring is filled in from tags and then
    ''' used either to name a new copy of the historical unit (cop = 1) or ignored while TempHisUnit
    ''' is set to the existing unit.
    ''' </summary>
    Public Sub ExecHistoricalUnitForAddUnit(ByVal his As Integer, ByVal cop As Integer, ByVal nr As Integer, ByVal val4 As Integer, ByVal datastring As String)
        
        If his < 1 Then
            game.EditObj.TempHisUnit = -1
        Else
            Dim h As Integer = game.HandyFunctionsObj.GetHistoricalUnitByID(his)
            Dim x As Integer = 1
            Dim s1 As String
            Dim s2 As String
            Dim s3 As String
            Dim s4 As String
            Dim ss As String
            Dim a As Integer
            Dim b As Integer
            Dim c As Integer
            ' Each [tempstring]n[/tempstring] is replaced with RealTempString(n), repeating until
            ' no complete pair is left. The [tempvar] and [gamevar] loops below work the same way
            ' on TempVar and GameSlot.
            Do While x = 1
                x = 0
                a = InStr(datastring, "[tempstring]")
                If a > 0 Then
                    b = InStr(datastring, "[/tempstring]")
                    If (b > a) And (b > 0) Then
                        s1 = Mid(datastring, a + Len("[tempstring]"), b - (a + Len("[tempstring]")))
                        c = Val(s1)
                        s3 = game.Data.RealTempString(c)
                        s2 = Left(datastring, a - 1) + s3 + Mid(datastring, b + Len("[/tempstring]"))
                        datastring = s2
                        x = 1
                    End If
                End If
            Loop
            x = 1
            Do While x = 1
                x = 0
                a = InStr(datastring, "[tempvar]")
                If a > 0 Then
                    b = InStr(datastring, "[/tempvar]")
                    If (b > a) And (b > 0) Then
                        s1 = Mid(datastring, a + Len("[tempvar]"), b - (a + Len("[tempvar]")))
                        c = Val(s1)
                        s3 = Trim(Str(game.Data.TempVar(c)))
                        s2 = Left(datastring, a - 1) + s3 + Mid(datastring, b + Len("[/tempvar]"))
                        datastring = s2
                        x = 1
                    End If
                End If
            Loop
            x = 1
            Do While x = 1
                x = 0
                a = InStr(datastring, "[gamevar]")
                If a > 0 Then
                    b = InStr(datastring, "[/gamevar]")
                    If (b > a) And (b > 0) Then
                        s1 = Mid(datastring, a + Len("[gamevar]"), b - (a + Len("[gamevar]")))
                        c = Val(s1)
                        s3 = Trim(Str(game.Data.GameSlot(c)))
                        s2 = Left(datastring, a - 1) + s3 + Mid(datastring, b + Len("[/gamevar]"))
                        datastring = s2
                        x = 1
                    End If
                End If
            Loop
            ' Only the first [regimevar]re,slot[/regimevar] tag is replaced, since this block is
            ' not inside a loop. A tag without a comma is left in the text unchanged.
            a = InStr(datastring, "[regimevar]")
            If a > 0 Then
                b = InStr(datastring, "[/regimevar]")
                If (b > a) And (b > 0) Then
                    s1 = Mid(datastring, a + Len("[regimevar]"), b - (a + Len("[regimevar]")))
                    c = InStr(s1, ",")
                    If c > 0 Then
                        s3 = Left(s1, c - 1)
                        Dim re As Integer = Val(s3)
                        s3 = Mid(s1, c + 1)
                        Dim slot As Integer = Val(s3)
                        s3 = Trim(Str(game.Data.RegimeObj(re).RegimeSlot(slot)))
                        s2 = Left(datastring, a - 1) + s3 + Mid(datastring, b + Len("[/regimevar]"))
                        datastring = s2
                        x = 1
                    End If
                End If
            End If
            If cop = 1 Then
                game.Data.AddHistoricalUnit()
                game.Data.HistoricalUnitObj(game.Data.HistoricalUnitCounter) = game.Data.HistoricalUnitObj(h).Clone
                ' The text is split at its first comma. The part before the comma becomes the
                ' name, and the part after it becomes the counter string placed after nr. For
                ' example, nr = 22 with "Rifle Division,.Div" gives the name "22nd Rifle Division"
                ' and the counter string "22.Div".
                a = InStr(datastring, ",")
                If a > 0 Then
                    If nr > 0 Then
                        s1 = Trim(Str(nr))
                        ' Numbers ending in 1, 2 or 3 get st, nd or rd, except those whose last
                        ' two digits are 11, 12 or 13. For example, 111 becomes "111th" and 101
                        ' becomes "101st".
                        If ((nr + 10) Mod 10 = 1) And ((nr + 100) Mod 100 <> 11) Then
                            s1 &= "st"
                        ElseIf ((nr + 10) Mod 10 = 2) And ((nr + 100) Mod 100 <> 12) Then
                            s1 &= "nd"
                        ElseIf ((nr + 10) Mod 10 = 3) And ((nr + 100) Mod 100 <> 13) Then
                            s1 &= "rd"
                        Else
                            s1 &= "th"
                        End If
                        s1 &= " " & Left(datastring, a - 1)
                        s3 = Trim(Str(nr)) & Mid(datastring, a + 1)
                    Else
                        ' With nr of 0 or less, no number is added; the name and counter string
                        ' are just the two halves of the text.
                        s1 = Left(datastring, a - 1)
                        s3 = Mid(datastring, a + 1)
                    End If
                Else
                    ' Without a comma, the name is the ordinal followed by the whole text, and the
                    ' counter string is just the number.
                    If nr > 0 Then
                        s1 = Trim(Str(nr))
                        If ((nr + 10) Mod 10 = 1) And ((nr + 100) Mod 100 <> 11) Then
                            s1 &= "st"
                        ElseIf ((nr + 10) Mod 10 = 2) And ((nr + 100) Mod 100 <> 12) Then
                            s1 &= "nd"
                        ElseIf ((nr + 10) Mod 10 = 3) And ((nr + 100) Mod 100 <> 13) Then
                            s1 &= "rd"
                        Else
                            s1 &= "th"
                        End If
                        s1 &= " " & datastring
                        s3 = Trim(Str(nr))
                    Else
                        s1 = datastring
                        s3 = datastring
                    End If
                End If
                ' TempHisUnit is set to the newly cloned unit, which is the last entry in the
                ' historical unit list.
                game.EditObj.TempHisUnit = game.Data.HistoricalUnitCounter
                game.Data.HistoricalUnitObj(game.Data.HistoricalUnitCounter).Name = s1
                game.Data.HistoricalUnitObj(game.Data.HistoricalUnitCounter).CounterString = s3
                ' Only a positive val4 overrides Counter; otherwise the clone keeps the source
                ' unit's Counter.
                If val4 > 0 Then
                    game.Data.HistoricalUnitObj(game.Data.HistoricalUnitCounter).Counter = val4
                End If
                
            Else
                game.EditObj.TempHisUnit = h
            End If
        End If
        
        
    End Sub
    
    Public Sub ExecUnitOnTop(ByVal unr As Integer, ByVal moddy As Integer, ByVal ppl As Integer, ByVal sftypegroup As Integer, ByVal datastring As String)
        
        ' Units not placed on the map (X or Y = -1) and units loaded on board another (OnBoard >
        ' -1) are left unchanged.
        If game.Data.UnitObj(unr).X = -1 Then
            Exit Sub
        End If
        If game.Data.UnitObj(unr).Y = -1 Then
            Exit Sub
        End If
        If game.Data.UnitObj(unr).OnBoard > -1 Then
            Exit Sub
        End If
        Dim i As Integer
        Dim unitz As Integer
        Dim X As Integer
        Dim Y As Integer
        X = game.Data.UnitObj(unr).X
        Y = game.Data.UnitObj(unr).Y
        For i = 0 To game.Data.MapObj(0).HexObj(X, Y).UnitCounter
            unitz = game.Data.MapObj(0).HexObj(X, Y).UnitList(i)
            If unitz = unr Then
                Dim j As Integer
                ' Entries in front of the unit each move back one place, so the others keep their
                ' order. For example, the list [4, 9, unr, 7] becomes [unr, 4, 9, 7].
                For j = i To 1 Step -1
                    game.Data.MapObj(0).HexObj(X, Y).UnitList(j) = game.Data.MapObj(0).HexObj(X, Y).UnitList(j - 1)
                Next
                game.Data.MapObj(0).HexObj(X, Y).UnitList(0) = unr
                Exit For
            End If
        Next
        
    End Sub
    
    Public Sub ExecUnitRdnModifier(ByVal unr As Integer, ByVal moddy As Integer, ByVal ppl As Integer, ByVal sftypegroup As Integer, ByVal datastring As String)
        
        ' An out-of-range unit index is ignored. In this and the next three actions, ppl and
        ' sftypegroup filter subformations by People and by their type's UnitGroup, and -1 matches
        ' any value.
        If unr < 0 Or unr > game.Data.UnitCounter Then
            Exit Sub
        End If
        Dim i As Integer
        Dim jj As Integer
        For i = 0 To game.Data.UnitObj(unr).SFCount
            jj = game.Data.UnitObj(unr).SFList(i)
            If (game.Data.SFObj(jj).People = ppl) Or (ppl = -1) Then
                If (game.Data.SFTypeObj(game.Data.SFObj(jj).Type).UnitGroup = sftypegroup) Or (sftypegroup = -1) Then
                    game.Data.SFObj(jj).Rdn +=  moddy
                    ' Readiness is kept between 0 and 100. For example, 95 + 10 gives 100.
                    If 0 > game.Data.SFObj(jj).Rdn Then
                        game.Data.SFObj(jj).Rdn = 0
                    End If
                    If game.Data.SFObj(jj).Rdn > 100 Then
                        game.Data.SFObj(jj).Rdn = 100
                    End If
                End If
            End If
        Next
        
    End Sub
    
    Public Sub ExecUnitMorModifier(ByVal unr As Integer, ByVal moddy As Integer, ByVal ppl As Integer, ByVal sftypegroup As Integer, ByVal datastring As String)
        
        If unr < 0 Or unr > game.Data.UnitCounter Then
            Exit Sub
        End If
        Dim i As Integer
        Dim jj As Integer
        For i = 0 To game.Data.UnitObj(unr).SFCount
            jj = game.Data.UnitObj(unr).SFList(i)
            If (game.Data.SFObj(jj).People = ppl) Or (ppl = -1) Then
                If (game.Data.SFTypeObj(game.Data.SFObj(jj).Type).UnitGroup = sftypegroup) Or (sftypegroup = -1) Then
                    game.Data.SFObj(jj).Mor +=  moddy
                    ' Morale is kept between 0 and 100, in the same way as readiness in
                    ' ExecUnitRdnModifier.
                    If 0 > game.Data.SFObj(jj).Mor Then
                        game.Data.SFObj(jj).Mor = 0
                    End If
                    If game.Data.SFObj(jj).Mor > 100 Then
                        game.Data.SFObj(jj).Mor = 100
                    End If
                End If
            End If
        Next
        
    End Sub
    
    Public Sub ExecUnitMorModifierPercentual(ByVal unr As Integer, ByVal moddy As Integer, ByVal ppl As Integer, ByVal sftypegroup As Integer, ByVal datastring As String)
        
        If unr < 0 Or unr > game.Data.UnitCounter Then
            Exit Sub
        End If
        Dim i As Integer
        Dim jj As Integer
        Dim modify As Integer
        For i = 0 To game.Data.UnitObj(unr).SFCount
            jj = game.Data.UnitObj(unr).SFList(i)
            If (game.Data.SFObj(jj).People = ppl) Or (ppl = -1) Then
                If (game.Data.SFTypeObj(game.Data.SFObj(jj).Type).UnitGroup = sftypegroup) Or (sftypegroup = -1) Then
                    ' The change is moddy percent of the current morale, so a subformation with
                    ' zero morale stays at zero. The division gives a fraction, and storing it in
                    ' an Integer rounds half to even. For example, 50 * -15 / 100 = -7.5 rounds to
                    ' -8, leaving morale at 42.
                    modify = game.Data.SFObj(jj).Mor * moddy / 100
                    game.Data.SFObj(jj).Mor +=  modify
                    If 0 > game.Data.SFObj(jj).Mor Then
                        game.Data.SFObj(jj).Mor = 0
                    End If
                    If game.Data.SFObj(jj).Mor > 100 Then
                        game.Data.SFObj(jj).Mor = 100
                    End If
                End If
            End If
        Next
        
    End Sub
    
    Public Sub ExecUnitXpModifier(ByVal unr As Integer, ByVal moddy As Integer, ByVal ppl As Integer, ByVal sftypegroup As Integer, ByVal datastring As String)
        
        If unr < 0 Or unr > game.Data.UnitCounter Then
            Exit Sub
        End If
        Dim i As Integer
        Dim jj As Integer
        For i = 0 To game.Data.UnitObj(unr).SFCount
            jj = game.Data.UnitObj(unr).SFList(i)
            If (game.Data.SFObj(jj).People = ppl) Or (ppl = -1) Then
                If (game.Data.SFTypeObj(game.Data.SFObj(jj).Type).UnitGroup = sftypegroup) Or (sftypegroup = -1) Then
                    game.Data.SFObj(jj).Xp +=  moddy
                    If 0 > game.Data.SFObj(jj).Xp Then
                        game.Data.SFObj(jj).Xp = 0
                    End If
                    ' The upper limit comes from RuleVar(81) and is converted with CInt when the
                    ' cap is applied; the lower limit is 0.
                    If game.Data.SFObj(jj).Xp > game.Data.RuleVar(81) Then
                        game.Data.SFObj(jj).Xp = CInt(game.Data.RuleVar(81))
                    End If
                End If
            End If
        Next
        
    End Sub
    
End Class
