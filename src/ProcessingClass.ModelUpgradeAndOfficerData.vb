' Creates an upgraded model of an SF type, turns regime ownership over to an uber regime and back,
' draws weighted random rows from string lists, and swaps officer data between historical units.
' MakeSFTypeModelUpgrade clones the source SF type and its linked item type into new slots at the
' end of their lists. It runs the model's build and improve events, renames every member of the
' model family and charges the upgrade cost. SetUberOn records original owners in TempOwner so
' that SetUberOff can restore them, so it must run first. SwapOfficerOtherData works on a passed
' DataClass rather than game.Data.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.Math
Partial Public Class ProcessingClass
    ''' <summary>
    ''' Expects TempUpgradeLevels and TempUpgradeCost to be set on the source type beforehand; both
    ''' are read from the source, never from the copy. The new type and item type are always the
    ''' last entries, at SFTypeCounter and ItemTypeCounter, right after the Add calls.
    ''' </summary>
    Sub MakeSFTypeModelUpgrade(ByVal sftypenr As Integer)
        Dim h As Integer
        Dim a As Integer
        Dim b As Integer
        Dim c As Integer
        Dim ad As Integer
        Dim ae As Integer
        Dim ac As Integer
        Dim tempstring As String
        Dim templong As Integer
        Dim newnr As Integer

        'store old name
        Dim oldname As String
        ' The base name is captured before any event runs so it can be written back after them,
        ' overriding any rename the scripts made to the copy.
        oldname = game.Data.SFTypeObj(sftypenr).ModelName
        'add blank class.
        game.Data.AddSFType(False)
        'copy SF data from current to new.
        game.Data.SFTypeObj(game.Data.SFTypeCounter) = game.Data.SFTypeObj(sftypenr).Clone

        'add item type
        newnr = -1
        ' ModelItemType of -1 means the model has no item type; then no item type is cloned and
        ' newnr stays -1 for the events and the naming below.
        If game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelItemType > -1 Then
            templong = game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelItemType
            game.Data.AddItemType()
            game.Data.ItemTypeObj(game.Data.ItemTypeCounter) = game.Data.ItemTypeObj(templong).Clone
            ' RegimeSpecific takes the Turn value, which this code also uses as the index of the
            ' acting regime in RegimeObj.
            game.Data.ItemTypeObj(game.Data.ItemTypeCounter).RegimeSpecific = game.Data.Turn
            game.Data.ItemTypeObj(game.Data.ItemTypeCounter).IsSFType = game.Data.SFTypeCounter
            ' Blocks records the previous model's item type index on the new item type.
            game.Data.ItemTypeObj(game.Data.ItemTypeCounter).Blocks = game.Data.SFTypeObj(sftypenr).ModelItemType
            'link item type to new sf type
            game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelItemType = game.Data.ItemTypeCounter
            ' newnr is handed to every event call below so scripts can act on the new item type.
            newnr = game.Data.ItemTypeCounter
        End If

        'execute OnBuild event/scripts.
        game.EventRelatedObj.DoCheckSpecificEvent(game.Data.SFTypeObj(sftypenr).ModelNewEvent, 0, 0, 0, 0, game.Data.SFTypeCounter, game.Data.SFTypeObj(sftypenr).TempUpgradeLevels, 0, newnr, False)
        'go thorugh every tech to test if we have an upgrade. This approach can give multiple upgrades if we get multiple techs immediately after each other. May want to reconsider?
        For a = 0 To game.Data.ResearchCounter
            ' ModelLastState is cloned from the source, so a research already marked 1 on an
            ' earlier model is skipped. Each improve event therefore applies once per model line.
            ' Example: research 3 known, ModelImproveEvent(3) = 12, state 0, so event 12 runs and
            ' state becomes 1.
            If game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelLastState(a) = 0 And game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelImproveEvent(a) > 0 Then
                ' Only researches the acting regime has completed trigger their improve event;
                ' unknown ones stay at 0 and can fire on a later upgrade.
                If game.Data.RegimeObj(game.Data.Turn).ResField(a) Then
                    game.EventRelatedObj.DoCheckSpecificEvent(game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelImproveEvent(a), 0, 0, 0, 0, game.Data.SFTypeCounter, 0, 0, newnr, False)
                    game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelLastState(a) = 1
                End If
            End If
        Next
        ' Both name fields are reset to the base name; the numbered display name is built in the
        ' loops below.
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelName = oldname
        game.Data.SFTypeObj(game.Data.SFTypeCounter).Name = oldname
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelIsBase = False
        ' Levels accumulate over upgrades: a copy at level 2 with TempUpgradeLevels 1 ends at
        ' level 3.
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelLevel += game.Data.SFTypeObj(sftypenr).TempUpgradeLevels
        ' Mark counts upgrades in a line: upgrading Mark 2 gives Mark 3, and the version restarts
        ' at 1 for the new mark.
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelMark = game.Data.SFTypeObj(sftypenr).ModelMark + 1
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelVersion = 1
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelRegime = game.Data.Turn
        ' Keeping the source's ModelID is what makes the loops below treat the new type as part of
        ' the same family.
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelID = game.Data.SFTypeObj(sftypenr).ModelID
        If newnr > -1 Then game.Data.ItemTypeObj(newnr).Name = oldname


        'now go through the sftypes and add names. get first if we are version higher than 1:
        ad = 1
        For a = 0 To game.Data.SFTypeCounter
            If game.Data.SFTypeObj(a).ModelID = game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelID Then
                If game.Data.SFTypeObj(a).ModelVersion > ad Then ad = game.Data.SFTypeObj(a).ModelVersion
            End If
        Next a
        ' Every family member is renamed, not just the new one, all using the source's base name.
        ' Example: base "X", mark 3 and every version 1 gives "X III". If any member has version
        ' 2, each name also gets the lowercased GetAlphabetLetter result for its own version.
        For a = 0 To game.Data.SFTypeCounter
            If game.Data.SFTypeObj(a).ModelID = game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelID Then
                tempstring = game.HandyFunctionsObj.GetRomanNumerical(game.Data.SFTypeObj(a).ModelMark)
                game.Data.SFTypeObj(a).Name = oldname & " " & tempstring
                If ad > 1 Then
                    game.Data.SFTypeObj(a).Name += LCase(game.HandyFunctionsObj.GetAlphabetLetter(game.Data.SFTypeObj(a).ModelVersion))
                End If
                ' Linked item types are renamed to match so the item and its SF type always show
                ' the same name.
                If game.Data.SFTypeObj(a).ModelItemType > -1 Then
                    game.Data.ItemTypeObj(game.Data.SFTypeObj(a).ModelItemType).Name = game.Data.SFTypeObj(a).Name
                End If
            End If
        Next a

        'preloading new sprites:
        game.Data.SFTypeObj(game.Data.SFTypeCounter).LoadSprites()
        'then deduce cost. note that if a new improvement was done last *but* in the same turn the cost reduction will not apply.
        If game.Data.SFTypeObj(sftypenr).ModelCostType = -1 Then
            game.Data.RegimeObj(game.Data.Turn).ResPts = game.Data.RegimeObj(game.Data.Turn).ResPts - game.Data.SFTypeObj(sftypenr).TempUpgradeCost
        Else
            game.Data.RegimeObj(game.Data.Turn).RegimeSlot(game.Data.SFTypeObj(sftypenr).ModelCostType) = game.Data.RegimeObj(game.Data.Turn).RegimeSlot(game.Data.SFTypeObj(sftypenr).ModelCostType) - game.Data.SFTypeObj(sftypenr).TempUpgradeCost
        End If
    End Sub
    ''' <summary>
    ''' Undoes SetUberOn: hexes and units with a TempOwner above -1 get that original regime back.
    ''' Maps are walked from 0 to MapWidth and MapHeight inclusive, so those values act as the last
    ''' index.
    ''' </summary>
    Public Sub SetUberOff()
        Dim a As Integer
        Dim b As Integer
        Dim c As Integer
        Dim e As Integer
        Dim ua As Integer
        For b = 0 To game.Data.MapCounter
            For c = 0 To game.Data.MapObj(b).MapWidth
                For e = 0 To game.Data.MapObj(b).MapHeight
                    ' TempOwner is not cleared here; SetUberOn resets it on its next run before
                    ' deciding which hexes to transfer.
                    If game.Data.MapObj(b).HexObj(c, e).TempOwner > -1 Then
                        game.Data.MapObj(b).HexObj(c, e).Regime = game.Data.MapObj(b).HexObj(c, e).TempOwner
                    End If
                Next
            Next
        Next
        For a = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(a).TempOwner > -1 Then
                game.Data.UnitObj(a).Regime = game.Data.UnitObj(a).TempOwner
            End If
        Next
    End Sub
    ''' <summary>
    ''' Hands every hex and unit owned by a regime whose UberRegime is the acting regime (Turn) over
    ''' to that acting regime, storing the true owner in TempOwner. Example: regime 4 with
    ''' UberRegime 2 during turn 2 has hex and unit Regime changed from 4 to 2, with TempOwner 4.
    ''' </summary>
    Public Sub SetUberOn()
        Dim a As Integer
        Dim b As Integer
        Dim c As Integer
        Dim e As Integer
        Dim h As Integer
        Dim tempregime As Integer
        For b = 0 To game.Data.MapCounter
            For c = 0 To game.Data.MapObj(b).MapWidth
                For e = 0 To game.Data.MapObj(b).MapHeight
                    ' Clearing TempOwner first for every hex keeps values left from an earlier
                    ' call from making SetUberOff reassign hexes that were not transferred this
                    ' time.
                    game.Data.MapObj(b).HexObj(c, e).TempOwner = -1
                    tempregime = game.Data.MapObj(b).HexObj(c, e).Regime
                    ' Unowned hexes (Regime -1) are skipped, since -1 cannot index RegimeObj.
                    If tempregime > -1 Then
                        If game.Data.RegimeObj(tempregime).UberRegime = game.Data.Turn Then
                            game.Data.MapObj(b).HexObj(c, e).TempOwner = game.Data.MapObj(b).HexObj(c, e).Regime
                            game.Data.MapObj(b).HexObj(c, e).Regime = game.Data.RegimeObj(tempregime).UberRegime
                        End If
                    End If
                Next
            Next
        Next
        For a = 0 To game.Data.UnitCounter
            tempregime = game.Data.UnitObj(a).Regime
            ' Units get the same reset-then-mark treatment as hexes, so SetUberOff restores only
            ' units moved by this call.
            game.Data.UnitObj(a).TempOwner = -1
            If tempregime > -1 Then
                If game.Data.RegimeObj(tempregime).UberRegime = game.Data.Turn And game.Data.RegimeObj(tempregime).UberRegime > -1 Then
                    game.Data.UnitObj(a).TempOwner = tempregime
                    game.Data.UnitObj(a).Regime = game.Data.RegimeObj(tempregime).UberRegime
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Picks a row of string list nr with probability proportional to the number in column coluse.
    ''' A coluse of -1 gives each row weight 1. The first pass sums the weights, rn is drawn
    ''' uniformly from 1 to that sum, and the second pass returns the first row whose running sum
    ''' reaches rn. Rows run from 0 to Length inclusive.
    ''' </summary>
    Public Function GetRandomFromStringList(ByVal nr As Integer, Optional ByVal coluse As Integer = 0) As Integer
        'used for random events: if coluse > 0 ten when parsing names, if column = 1 test for nr1, = 2 test for nr2. If = 3 then account for nr9
        'if individual column is 0 then it draws equally for all entries. Sum of colused must be >0 though
        Dim b As Integer
        Dim a As Integer
        Dim rn As Integer
        Dim totaln As Integer
        For a = 0 To game.Data.StringListObj(nr).Length
            If coluse = -1 Then
                totaln += 1
            Else
                ' Val turns non-numeric text into 0, so such rows add no weight and can never be
                ' chosen.
                totaln += Val(game.Data.StringListObj(nr).Data(a, coluse))
            End If
        Next a
        ' With a total below 1 no row can be drawn, so -1 signals no result to the caller.
        If totaln < 1 Then
            'no entries with prob > 0
            Return (-1)
        End If
        ' Int(Rnd() * totaln) yields 0 to totaln - 1, so rn covers 1 to totaln. Example: weights
        ' 2, 0, 3 give total 5; rn 1-2 returns row 0 and rn 3-5 returns row 2.
        rn = 1 + Int(Rnd() * totaln)
        totaln = 0
        b = -1
        ' The second pass must rebuild the running sum with exactly the same weights as the first,
        ' so that rn always lands on some row.
        For a = 0 To game.Data.StringListObj(nr).Length
            If coluse = -1 Then
                totaln += 1
            Else
                totaln += Val(game.Data.StringListObj(nr).Data(a, coluse))
            End If
            If rn <= totaln Then
                Return (a)
            End If
        Next a
        Return (-1)
    End Function
    ''' <summary>
    ''' Works like GetRandomFromStringList, but a row whose blockcoluse cell holds a number of 1 or
    ''' more is left out of both passes; blockcoluse -1 disables the check. Example: weights 2 and 3
    ''' with row 1 blocked give total 2, so row 0 is always returned.
    ''' </summary>
    Public Function GetRandomFromStringList2(ByVal nr As Integer, Optional ByVal coluse As Integer = 0, Optional ByVal blockcoluse As Integer = -1) As Integer
        'same as GetRandomFromStringList but with an extra block: random event can only happen if the current row in stringlist does not yet exist/have been triggered.
        'used for random events: if coluse > 0 ten when parsing names, if column = 1 test for nr1, = 2 test for nr2. If = 3 then account for nr9
        'if individual column is 0 then it draws equally for all entries. Sum of colused must be >0 though
        Dim b As Integer
        Dim a As Integer
        Dim rn As Integer
        Dim totaln As Integer
        Dim activate As Boolean
        For a = 0 To game.Data.StringListObj(nr).Length
            activate = True
            If blockcoluse > -1 Then
                If Val(game.Data.StringListObj(nr).Data(a, blockcoluse)) >= 1 Then
                    activate = False
                End If
            End If
            If activate Then
                If coluse = -1 Then
                    totaln += 1
                Else
                    totaln += Val(game.Data.StringListObj(nr).Data(a, coluse))
                End If
            End If
        Next a
        If totaln < 1 Then
            'no entries with prob > 0
            Return (-1)
        End If
        rn = 1 + Int(Rnd() * totaln)
        totaln = 0
        b = -1
        ' The block test is repeated here unchanged; if the passes treated rows differently, the
        ' running sum could miss rn.
        For a = 0 To game.Data.StringListObj(nr).Length
            activate = True
            If blockcoluse > -1 Then
                If Val(game.Data.StringListObj(nr).Data(a, blockcoluse)) >= 1 Then
                    activate = False
                End If
            End If
            If activate Then
                If coluse = -1 Then
                    totaln += 1
                Else
                    totaln += Val(game.Data.StringListObj(nr).Data(a, coluse))
                End If
                If rn <= totaln Then
                    Return (a)
                End If
            End If
        Next a
        Return (-1)
    End Function
    ''' <summary>
    ''' Swaps commander data, event and deck lists, variables and optionally hand cards between
    ''' historical units his1 and his2. When his1 is -1 it only assigns his2 to unit unr. Outside
    ''' round 0 it first charges regime regnr and can zero chosen variables.
    ''' </summary>
    Sub SwapOfficerOtherData(ByVal regnr As Integer, ByVal his1 As Integer, ByVal his2 As Integer, ByVal unr As Integer, ByRef tData As DataClass)
        'swaps the data between his1 and his2, except for actual rank and item assignments. 
        Dim ustart As Boolean
        Dim a As Integer
        Dim b As Integer
        Dim ua As Integer
        Dim tstr As String
        Dim tlong As Integer
        Dim objstore() As Object
        Dim objstore2() As Object

        ustart = False
        ' ustart marks his1 as an empty slot (name Nothing or blank). After the swap that
        ' emptiness ends up in his2, which is then removed.
        If his1 > -1 AndAlso IsNothing(tData.HistoricalUnitObj(his1).CommanderName) Then ustart = True Else If his1 > -1 AndAlso tData.HistoricalUnitObj(his1).CommanderName.Length < 1 Then ustart = True

        ' At Round 0 no costs are charged and no variables are reset.
        If tData.Round > 0 Then
            'if being in service and not AI: First make sure both have to pay PP consumption so that noone gets 'free buy-ins'
            'also check for a special rule variaber that forces leaders to re-place goods after having sat in the pool (looses buffs/debuffs)
            If tData.RegimeObj(tData.Turn).AI = False Or tData.RuleVar(914) <> 1 Then
                If regnr > -1 Then
                    'pay base swap cost
                    tData.RegimeObj(regnr).ResPts = tData.RegimeObj(regnr).ResPts - tData.RuleVar(904)
                    ' his1's PP counts only when negative and his2's only when positive, each
                    ' added by absolute value. Example: rule 904 = 5, his1 PP -3, his2 PP 4 lowers
                    ' ResPts by 12.
                    If his1 > -1 AndAlso tData.HistoricalUnitObj(his1).PP < 0 Then
                        tData.RegimeObj(regnr).ResPts = tData.RegimeObj(regnr).ResPts - Abs(tData.HistoricalUnitObj(his1).PP)
                    End If
                    'if his2<>0 then if he comes from pool then also pay his pp
                    If his2 > -1 Then
                        If tData.HistoricalUnitObj(his2).PP > 0 Then
                            tData.RegimeObj(regnr).ResPts = tData.RegimeObj(regnr).ResPts - Abs(tData.HistoricalUnitObj(his2).PP)
                        End If
                    End If
                End If
            End If

            'also check for a var if variables should be reset.
            If tData.RuleVar(907) > 0 Then
                'only reset variables in the 'real' officer in historical unit:
                If his1 > -1 Then
                For b = 0 To tData.HistoricalUnitObj(his1).HisVarCount
                    If tData.HistoricalUnitObj(his1).HisVarType(b) = tData.RuleVar(907) Then
                        tData.HistoricalUnitObj(his1).HisVarValue(b) = 0
                    End If
                Next
                End If
                If his2 > -1 Then
                    For b = 0 To tData.HistoricalUnitObj(his2).HisVarCount
                        If tData.HistoricalUnitObj(his2).HisVarType(b) = tData.RuleVar(907) Then
                            tData.HistoricalUnitObj(his2).HisVarValue(b) = 0
                        End If
                    Next
                End If
            End If

        End If
        ' In this case nothing is swapped and nobody is removed: his2 becomes unr's historical
        ' unit and leaves the pool.
        If his1 = -1 Then
            '-1 means take from unit and dump in pool
            tData.UnitObj(unr).Historical = his2
            tData.HistoricalUnitObj(his2).Pool = False

        Else
            ' Each scalar field is swapped through tstr or tlong; the order among the fields does
            ' not matter.
            tstr = tData.HistoricalUnitObj(his1).CommanderName
            tData.HistoricalUnitObj(his1).CommanderName = tData.HistoricalUnitObj(his2).CommanderName
            tData.HistoricalUnitObj(his2).CommanderName = tstr
            tstr = tData.HistoricalUnitObj(his1).Descript
            tData.HistoricalUnitObj(his1).Descript = tData.HistoricalUnitObj(his2).Descript
            tData.HistoricalUnitObj(his2).Descript = tstr
            tstr = tData.HistoricalUnitObj(his1).CommanderFileName
            tData.HistoricalUnitObj(his1).CommanderFileName = tData.HistoricalUnitObj(his2).CommanderFileName
            tData.HistoricalUnitObj(his2).CommanderFileName = tstr
            tlong = tData.HistoricalUnitObj(his1).CommanderSpriteID
            tData.HistoricalUnitObj(his1).CommanderSpriteID = tData.HistoricalUnitObj(his2).CommanderSpriteID
            tData.HistoricalUnitObj(his2).CommanderSpriteID = tlong
            tstr = tData.HistoricalUnitObj(his1).OverdrawFileName
            tData.HistoricalUnitObj(his1).OverdrawFileName = tData.HistoricalUnitObj(his2).OverdrawFileName
            tData.HistoricalUnitObj(his2).OverdrawFileName = tstr
            tlong = tData.HistoricalUnitObj(his1).OverdrawSpriteID
            tData.HistoricalUnitObj(his1).OverdrawSpriteID = tData.HistoricalUnitObj(his2).OverdrawSpriteID
            tData.HistoricalUnitObj(his2).OverdrawSpriteID = tlong
            tlong = tData.HistoricalUnitObj(his1).StaffSize
            tData.HistoricalUnitObj(his1).StaffSize = tData.HistoricalUnitObj(his2).StaffSize
            tData.HistoricalUnitObj(his2).StaffSize = tlong
            tlong = tData.HistoricalUnitObj(his1).CombatMod
            tData.HistoricalUnitObj(his1).CombatMod = tData.HistoricalUnitObj(his2).CombatMod
            tData.HistoricalUnitObj(his2).CombatMod = tlong
            tlong = tData.HistoricalUnitObj(his1).MoraleMod
            tData.HistoricalUnitObj(his1).MoraleMod = tData.HistoricalUnitObj(his2).MoraleMod
            tData.HistoricalUnitObj(his2).MoraleMod = tlong

            tlong = tData.HistoricalUnitObj(his1).Xp
            tData.HistoricalUnitObj(his1).Xp = tData.HistoricalUnitObj(his2).Xp
            tData.HistoricalUnitObj(his2).Xp = tlong
            tlong = tData.HistoricalUnitObj(his1).TempVar1
            tData.HistoricalUnitObj(his1).TempVar1 = tData.HistoricalUnitObj(his2).TempVar1
            tData.HistoricalUnitObj(his2).TempVar1 = tlong
            tlong = tData.HistoricalUnitObj(his1).TempVar2
            tData.HistoricalUnitObj(his1).TempVar2 = tData.HistoricalUnitObj(his2).TempVar2
            tData.HistoricalUnitObj(his2).TempVar2 = tlong
            tlong = tData.HistoricalUnitObj(his1).TempVar3
            tData.HistoricalUnitObj(his1).TempVar3 = tData.HistoricalUnitObj(his2).TempVar3
            tData.HistoricalUnitObj(his2).TempVar3 = tlong
            tlong = tData.HistoricalUnitObj(his1).PP
            tData.HistoricalUnitObj(his1).PP = tData.HistoricalUnitObj(his2).PP
            tData.HistoricalUnitObj(his2).PP = tlong
            tlong = tData.HistoricalUnitObj(his1).People
            tData.HistoricalUnitObj(his1).People = tData.HistoricalUnitObj(his2).People
            tData.HistoricalUnitObj(his2).People = tlong
            tlong = tData.HistoricalUnitObj(his1).TempRegime
            tData.HistoricalUnitObj(his1).TempRegime = tData.HistoricalUnitObj(his2).TempRegime
            tData.HistoricalUnitObj(his2).TempRegime = tlong
            ' Variable-length arrays are swapped in four steps. First his1's entries are buffered,
            ' then the counters are swapped and his1 is refilled from his2's still-untouched
            ' arrays. Last, his2 is reallocated and filled from the buffer. Reallocating his2
            ' before reading it would lose its entries.
            Dim oldintarr1() As Object = New Object(0) {}
            Dim oldintarr2() As Object = New Object(0) {}
            If tData.HistoricalUnitObj(his1).AutoEventCounter > -1 Then
                oldintarr1 = New Object(tData.HistoricalUnitObj(his1).AutoEventCounter) {}
                oldintarr2 = New Object(tData.HistoricalUnitObj(his1).AutoEventCounter) {}
            End If


            For a = 0 To tData.HistoricalUnitObj(his1).AutoEventCounter
                oldintarr1(a) = tData.HistoricalUnitObj(his1).AutoEvent(a)
                oldintarr2(a) = tData.HistoricalUnitObj(his1).AutoChance(a)
            Next
            tlong = tData.HistoricalUnitObj(his1).AutoEventCounter
            tData.HistoricalUnitObj(his1).AutoEventCounter = tData.HistoricalUnitObj(his2).AutoEventCounter
            tData.HistoricalUnitObj(his2).AutoEventCounter = tlong
            ' A counter of -1 means no entries; the arrays are then reset to one element and the
            ' copy loop does not run.
            If tData.HistoricalUnitObj(his1).AutoEventCounter > -1 Then
                tData.HistoricalUnitObj(his1).AutoEvent = New Integer(tData.HistoricalUnitObj(his1).AutoEventCounter) {}
                tData.HistoricalUnitObj(his1).AutoChance = New Integer(tData.HistoricalUnitObj(his1).AutoEventCounter) {}
            Else
                tData.HistoricalUnitObj(his1).AutoEvent = New Integer(0) {}
                tData.HistoricalUnitObj(his1).AutoChance = New Integer(0) {}
            End If
            For a = 0 To tData.HistoricalUnitObj(his1).AutoEventCounter
                tData.HistoricalUnitObj(his1).AutoEvent(a) = tData.HistoricalUnitObj(his2).AutoEvent(a)
                tData.HistoricalUnitObj(his1).AutoChance(a) = tData.HistoricalUnitObj(his2).AutoChance(a)
            Next
            If tData.HistoricalUnitObj(his2).AutoEventCounter > -1 Then
                tData.HistoricalUnitObj(his2).AutoEvent = New Integer(tData.HistoricalUnitObj(his2).AutoEventCounter) {}
                tData.HistoricalUnitObj(his2).AutoChance = New Integer(tData.HistoricalUnitObj(his2).AutoEventCounter) {}
            Else
                tData.HistoricalUnitObj(his2).AutoEvent = New Integer(0) {}
                tData.HistoricalUnitObj(his2).AutoChance = New Integer(0) {}
            End If
            For a = 0 To tData.HistoricalUnitObj(his2).AutoEventCounter
                tData.HistoricalUnitObj(his2).AutoEvent(a) = oldintarr1(a)
                tData.HistoricalUnitObj(his2).AutoChance(a) = oldintarr2(a)
            Next
            ' The deck lists use the same buffer pattern without the -1 guard; with a counter of
            ' -1 the New expressions make zero-length arrays and the loops are skipped.
            oldintarr1 = New Object(tData.HistoricalUnitObj(his1).DeckCardCounter) {}
            oldintarr2 = New Object(tData.HistoricalUnitObj(his1).DeckCardCounter) {}
            For a = 0 To tData.HistoricalUnitObj(his1).DeckCardCounter
                oldintarr1(a) = tData.HistoricalUnitObj(his1).DeckCard(a)
                oldintarr2(a) = tData.HistoricalUnitObj(his1).DeckChance(a)
            Next
            tlong = tData.HistoricalUnitObj(his1).DeckCardCounter
            tData.HistoricalUnitObj(his1).DeckCardCounter = tData.HistoricalUnitObj(his2).DeckCardCounter
            tData.HistoricalUnitObj(his2).DeckCardCounter = tlong
            tData.HistoricalUnitObj(his1).DeckCard = New Integer(tData.HistoricalUnitObj(his1).DeckCardCounter) {}
            tData.HistoricalUnitObj(his1).DeckChance = New Integer(tData.HistoricalUnitObj(his1).DeckCardCounter) {}
            For a = 0 To tData.HistoricalUnitObj(his1).DeckCardCounter
                tData.HistoricalUnitObj(his1).DeckCard(a) = tData.HistoricalUnitObj(his2).DeckCard(a)
                tData.HistoricalUnitObj(his1).DeckChance(a) = tData.HistoricalUnitObj(his2).DeckChance(a)
            Next
            tData.HistoricalUnitObj(his2).DeckCard = New Integer(tData.HistoricalUnitObj(his2).DeckCardCounter) {}
            tData.HistoricalUnitObj(his2).DeckChance = New Integer(tData.HistoricalUnitObj(his2).DeckCardCounter) {}
            For a = 0 To tData.HistoricalUnitObj(his2).DeckCardCounter
                tData.HistoricalUnitObj(his2).DeckCard(a) = oldintarr1(a)
                tData.HistoricalUnitObj(his2).DeckChance(a) = oldintarr2(a)
            Next

            ' The four HisVar arrays are parallel and share HisVarCount, so all four are buffered,
            ' reallocated and copied together.
            oldintarr1 = New Object(tData.HistoricalUnitObj(his1).HisVarCount) {}
            oldintarr2 = New Object(tData.HistoricalUnitObj(his1).HisVarCount) {}
            objstore = New Object(tData.HistoricalUnitObj(his1).HisVarCount) {}
            objstore2 = New Object(tData.HistoricalUnitObj(his1).HisVarCount) {}
            For a = 0 To tData.HistoricalUnitObj(his1).HisVarCount
                oldintarr1(a) = tData.HistoricalUnitObj(his1).HisVarType(a)
                oldintarr2(a) = tData.HistoricalUnitObj(his1).HisVarValue(a)
                objstore(a) = tData.HistoricalUnitObj(his1).HisVarNato(a)
                objstore2(a) = tData.HistoricalUnitObj(his1).HisVarSmall(a)
            Next
            tlong = tData.HistoricalUnitObj(his1).HisVarCount
            tData.HistoricalUnitObj(his1).HisVarCount = tData.HistoricalUnitObj(his2).HisVarCount
            tData.HistoricalUnitObj(his2).HisVarCount = tlong
            tData.HistoricalUnitObj(his1).HisVarType = New Integer(tData.HistoricalUnitObj(his1).HisVarCount) {}
            tData.HistoricalUnitObj(his1).HisVarValue = New Integer(tData.HistoricalUnitObj(his1).HisVarCount) {}
            tData.HistoricalUnitObj(his1).HisVarNato = New Integer(tData.HistoricalUnitObj(his1).HisVarCount) {}
            tData.HistoricalUnitObj(his1).HisVarSmall = New Integer(tData.HistoricalUnitObj(his1).HisVarCount) {}
            For a = 0 To tData.HistoricalUnitObj(his1).HisVarCount
                tData.HistoricalUnitObj(his1).HisVarType(a) = tData.HistoricalUnitObj(his2).HisVarType(a)
                tData.HistoricalUnitObj(his1).HisVarValue(a) = tData.HistoricalUnitObj(his2).HisVarValue(a)
                tData.HistoricalUnitObj(his1).HisVarNato(a) = tData.HistoricalUnitObj(his2).HisVarNato(a)
                tData.HistoricalUnitObj(his1).HisVarSmall(a) = tData.HistoricalUnitObj(his2).HisVarSmall(a)
            Next
            tData.HistoricalUnitObj(his2).HisVarType = New Integer(tData.HistoricalUnitObj(his2).HisVarCount) {}
            tData.HistoricalUnitObj(his2).HisVarValue = New Integer(tData.HistoricalUnitObj(his2).HisVarCount) {}
            tData.HistoricalUnitObj(his2).HisVarNato = New Integer(tData.HistoricalUnitObj(his2).HisVarCount) {}
            tData.HistoricalUnitObj(his2).HisVarSmall = New Integer(tData.HistoricalUnitObj(his2).HisVarCount) {}
            For a = 0 To tData.HistoricalUnitObj(his2).HisVarCount
                tData.HistoricalUnitObj(his2).HisVarType(a) = oldintarr1(a)
                tData.HistoricalUnitObj(his2).HisVarValue(a) = oldintarr2(a)
                tData.HistoricalUnitObj(his2).HisVarNato(a) = objstore(a)
                tData.HistoricalUnitObj(his2).HisVarSmall(a) = objstore2(a)
            Next
            ' Rule 355 = 0 empties both hands, rule 355 = 1 swaps them, and any other value leaves
            ' each hand with its unit.
            If tData.RuleVar(355) = 0 Then
                'dont handle cards at all when reentering pool.
                tData.HistoricalUnitObj(his1).HandCardCounter = -1
                tData.HistoricalUnitObj(his1).HandCard = New Integer(0) {}
                tData.HistoricalUnitObj(his2).HandCardCounter = -1
                tData.HistoricalUnitObj(his2).HandCard = New Integer(0) {}
            ElseIf tData.RuleVar(355) = 1 Then
                'switch cards: those in hand are swapped.
                oldintarr1 = New Object(tData.HistoricalUnitObj(his1).HandCardCounter) {}
                For a = 0 To tData.HistoricalUnitObj(his1).HandCardCounter
                    oldintarr1(a) = tData.HistoricalUnitObj(his1).HandCard(a)
                Next
                tlong = tData.HistoricalUnitObj(his1).HandCardCounter
                tData.HistoricalUnitObj(his1).HandCardCounter = tData.HistoricalUnitObj(his2).HandCardCounter
                tData.HistoricalUnitObj(his2).HandCardCounter = tlong
                tData.HistoricalUnitObj(his1).HandCard = New Integer(tData.HistoricalUnitObj(his1).HandCardCounter) {}
                For a = 0 To tData.HistoricalUnitObj(his1).HandCardCounter
                    tData.HistoricalUnitObj(his1).HandCard(a) = tData.HistoricalUnitObj(his2).HandCard(a)
                Next
                tData.HistoricalUnitObj(his2).HandCard = New Integer(tData.HistoricalUnitObj(his2).HandCardCounter) {}
                For a = 0 To tData.HistoricalUnitObj(his2).HandCardCounter
                    tData.HistoricalUnitObj(his2).HandCard(a) = oldintarr1(a)
                Next
            End If

            ' Removal comes last because his2 only holds the empty data after every swap above has
            ' finished.
            If ustart Then
                tData.RemoveHistoricalUnit(his2)
            End If

        End If
    End Sub

End Class
