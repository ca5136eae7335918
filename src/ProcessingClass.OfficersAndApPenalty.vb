' Manages officer data kept in the historical-unit table, and one regime's per-hex action point
' penalties. SwapOfficer either attaches a pooled record to a unit or has two records trade their
' officer contents in place, charging the regime resource points and possibly removing a nameless
' leftover record. RecruitOfficer builds an officer from a random row of the regime's officer-pool
' string list and follows that row's ID columns into more string lists for portraits, deck cards,
' auto events and name parts. It then loads the officer's sprites and may trigger an event set by
' a rule variable. InitialAPPenalty walks every hex of every map, can first clear the regime's
' battle counters, and then sets or caps its AP penalty at RuleVar(4) by ownership and terrain;
' all three methods change the shared game.Data tables directly.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports Microsoft.VisualBasic.FileIO

Partial Public Class ProcessingClass

    ''' <summary>
    ''' Puts the officer from record his2 on unit unr. When his1 is -1 the unit is simply pointed at
    ''' his2. Otherwise the two records trade contents in place, so the unit keeps record index his1
    ''' while his2 ends up holding what his1 held.
    ''' </summary>
    Public Sub SwapOfficer(ByVal regnr As Integer, ByVal his1 As Integer, ByVal his2 As Integer, ByVal unr As Integer)
        Dim remove As Boolean
        ' remove flags a nameless his1. The Nothing test has its own branch ahead of the Length
        ' test, so Length is never read on a null name.
        If his1 > -1 AndAlso IsNothing(game.Data.HistoricalUnitObj(his1).CommanderName) = True Then
            remove = True
        ElseIf his1 > -1 AndAlso game.Data.HistoricalUnitObj(his1).CommanderName.Length < 1 Then
            remove = True
        End If
        ' The charge and the promote-count reset run only while Round is above 0.
        If game.Data.Round > 0 Then
            ' The charge is skipped only when the regime whose turn it is (game.Data.Turn, not
            ' regnr) is AI and RuleVar(914) equals 1.
            If game.Data.RegimeObj(game.Data.Turn).AI = False Or game.Data.RuleVar(914) <> 1 Then

                ' Example: with RuleVar(904) = 10, his1.PP = -3 and his2.PP = 5, ResPts drops by
                ' 10 + 3 + 5 = 18. A positive his1.PP or a negative his2.PP adds nothing.
                game.Data.RegimeObj(regnr).ResPts -= game.Data.RuleVar(904)

                If his1 > -1 AndAlso game.Data.HistoricalUnitObj(his1).PP < 0 Then
                    game.Data.RegimeObj(regnr).ResPts -= Math.Abs(game.Data.HistoricalUnitObj(his1).PP)
                End If
                If his2 > -1 Then
                    If game.Data.HistoricalUnitObj(his2).PP > 0 Then
                        game.Data.RegimeObj(regnr).ResPts -= Math.Abs(game.Data.HistoricalUnitObj(his2).PP)
                    End If
                End If
            End If
            'reset promote count if such rule variable exists
            If game.Data.RuleVar(907) > 0 Then
                ' Each HisVar entry whose type equals RuleVar(907) is zeroed on both records
                ' before the swap, so neither officer carries that count across. This runs even
                ' when the charge above was skipped.
                If his1 > -1 Then
                    For i As Integer = 0 To game.Data.HistoricalUnitObj(his1).HisVarCount
                        If game.Data.HistoricalUnitObj(his1).HisVarType(i) = game.Data.RuleVar(907) Then
                            game.Data.HistoricalUnitObj(his1).HisVarValue(i) = 0
                        End If
                    Next
                End If
                If his2 > -1 Then
                    For i As Integer = 0 To game.Data.HistoricalUnitObj(his2).HisVarCount
                        If game.Data.HistoricalUnitObj(his2).HisVarType(i) = game.Data.RuleVar(907) Then
                            game.Data.HistoricalUnitObj(his2).HisVarValue(i) = 0
                        End If
                    Next
                End If
            End If
        End If
        ' With no current record there is nothing to exchange: the unit takes his2 directly and
        ' his2 leaves the pool.
        If his1 = -1 Then
            game.Data.UnitObj(unr).Historical = his2
            game.Data.HistoricalUnitObj(his2).Pool = False
        Else
            ' Scalar fields are exchanged one at a time through stemp and itemp. Pool is not among
            ' them, so each record keeps its own pool flag, as does any field not listed here.
            Dim stemp As String
            Dim itemp As Integer
            stemp = game.Data.HistoricalUnitObj(his1).CommanderName
            game.Data.HistoricalUnitObj(his1).CommanderName = game.Data.HistoricalUnitObj(his2).CommanderName
            game.Data.HistoricalUnitObj(his2).CommanderName = stemp
            stemp = game.Data.HistoricalUnitObj(his1).Descript
            game.Data.HistoricalUnitObj(his1).Descript = game.Data.HistoricalUnitObj(his2).Descript
            game.Data.HistoricalUnitObj(his2).Descript = stemp
            stemp = game.Data.HistoricalUnitObj(his1).CommanderFileName
            game.Data.HistoricalUnitObj(his1).CommanderFileName = game.Data.HistoricalUnitObj(his2).CommanderFileName
            game.Data.HistoricalUnitObj(his2).CommanderFileName = stemp
            itemp = game.Data.HistoricalUnitObj(his1).CommanderSpriteID
            game.Data.HistoricalUnitObj(his1).CommanderSpriteID = game.Data.HistoricalUnitObj(his2).CommanderSpriteID
            game.Data.HistoricalUnitObj(his2).CommanderSpriteID = itemp
            stemp = game.Data.HistoricalUnitObj(his1).OverdrawFileName
            game.Data.HistoricalUnitObj(his1).OverdrawFileName = game.Data.HistoricalUnitObj(his2).OverdrawFileName
            game.Data.HistoricalUnitObj(his2).OverdrawFileName = stemp
            itemp = game.Data.HistoricalUnitObj(his1).OverdrawSpriteID
            game.Data.HistoricalUnitObj(his1).OverdrawSpriteID = game.Data.HistoricalUnitObj(his2).OverdrawSpriteID
            game.Data.HistoricalUnitObj(his2).OverdrawSpriteID = itemp

            itemp = game.Data.HistoricalUnitObj(his1).StaffSize
            game.Data.HistoricalUnitObj(his1).StaffSize = game.Data.HistoricalUnitObj(his2).StaffSize
            game.Data.HistoricalUnitObj(his2).StaffSize = itemp
            itemp = game.Data.HistoricalUnitObj(his1).CombatMod
            game.Data.HistoricalUnitObj(his1).CombatMod = game.Data.HistoricalUnitObj(his2).CombatMod
            game.Data.HistoricalUnitObj(his2).CombatMod = itemp
            itemp = game.Data.HistoricalUnitObj(his1).MoraleMod
            game.Data.HistoricalUnitObj(his1).MoraleMod = game.Data.HistoricalUnitObj(his2).MoraleMod
            game.Data.HistoricalUnitObj(his2).MoraleMod = itemp
            itemp = game.Data.HistoricalUnitObj(his1).Xp
            game.Data.HistoricalUnitObj(his1).Xp = game.Data.HistoricalUnitObj(his2).Xp
            game.Data.HistoricalUnitObj(his2).Xp = itemp
            itemp = game.Data.HistoricalUnitObj(his1).TempVar1
            game.Data.HistoricalUnitObj(his1).TempVar1 = game.Data.HistoricalUnitObj(his2).TempVar1
            game.Data.HistoricalUnitObj(his2).TempVar1 = itemp
            itemp = game.Data.HistoricalUnitObj(his1).TempVar2
            game.Data.HistoricalUnitObj(his1).TempVar2 = game.Data.HistoricalUnitObj(his2).TempVar2
            game.Data.HistoricalUnitObj(his2).TempVar2 = itemp
            itemp = game.Data.HistoricalUnitObj(his1).TempVar3
            game.Data.HistoricalUnitObj(his1).TempVar3 = game.Data.HistoricalUnitObj(his2).TempVar3
            game.Data.HistoricalUnitObj(his2).TempVar3 = itemp
            itemp = game.Data.HistoricalUnitObj(his1).PP
            game.Data.HistoricalUnitObj(his1).PP = game.Data.HistoricalUnitObj(his2).PP
            game.Data.HistoricalUnitObj(his2).PP = itemp
            itemp = game.Data.HistoricalUnitObj(his1).People
            game.Data.HistoricalUnitObj(his1).People = game.Data.HistoricalUnitObj(his2).People
            game.Data.HistoricalUnitObj(his2).People = itemp
            itemp = game.Data.HistoricalUnitObj(his1).TempRegime
            game.Data.HistoricalUnitObj(his1).TempRegime = game.Data.HistoricalUnitObj(his2).TempRegime
            game.Data.HistoricalUnitObj(his2).TempRegime = itemp
            ' Each variable-length list is swapped in the same order: copy his1's entries to
            ' temps, swap the counters, rebuild his1 from his2's still-intact arrays, then rebuild
            ' his2 from the temps. His1 must be refilled before his2 is ReDimmed, because ReDim
            ' without Preserve discards the old contents. The temps are Object arrays so one set
            ' serves every list; values convert back on assignment under Option Strict Off.
            Dim t1(0) As Object
            Dim t2(0) As Object
            Dim t3(0) As Object
            Dim t4(0) As Object
            ' A counter of -1 means an empty list. The temps then keep their single slot and the
            ' copy loop runs zero times.
            If game.Data.HistoricalUnitObj(his1).AutoEventCounter > -1 Then
                ReDim t1(game.Data.HistoricalUnitObj(his1).AutoEventCounter)
                ReDim t2(game.Data.HistoricalUnitObj(his1).AutoEventCounter)
            End If
            For i As Integer = 0 To game.Data.HistoricalUnitObj(his1).AutoEventCounter
                t1(i) = game.Data.HistoricalUnitObj(his1).AutoEvent(i)
                t2(i) = game.Data.HistoricalUnitObj(his1).AutoChance(i)
            Next
            itemp = game.Data.HistoricalUnitObj(his1).AutoEventCounter
            game.Data.HistoricalUnitObj(his1).AutoEventCounter = game.Data.HistoricalUnitObj(his2).AutoEventCounter
            game.Data.HistoricalUnitObj(his2).AutoEventCounter = itemp
            ' An empty list is rebuilt with one unused slot at index 0, not left without an array.
            If game.Data.HistoricalUnitObj(his1).AutoEventCounter > -1 Then
                ReDim game.Data.HistoricalUnitObj(his1).AutoEvent(game.Data.HistoricalUnitObj(his1).AutoEventCounter)
                ReDim game.Data.HistoricalUnitObj(his1).AutoChance(game.Data.HistoricalUnitObj(his1).AutoEventCounter)
            Else
                ReDim game.Data.HistoricalUnitObj(his1).AutoEvent(0)
                ReDim game.Data.HistoricalUnitObj(his1).AutoChance(0)
            End If
            For i As Integer = 0 To game.Data.HistoricalUnitObj(his1).AutoEventCounter
                game.Data.HistoricalUnitObj(his1).AutoEvent(i) = game.Data.HistoricalUnitObj(his2).AutoEvent(i)
                game.Data.HistoricalUnitObj(his1).AutoChance(i) = game.Data.HistoricalUnitObj(his2).AutoChance(i)
            Next
            If game.Data.HistoricalUnitObj(his2).AutoEventCounter > -1 Then
                ReDim game.Data.HistoricalUnitObj(his2).AutoEvent(game.Data.HistoricalUnitObj(his2).AutoEventCounter)
                ReDim game.Data.HistoricalUnitObj(his2).AutoChance(game.Data.HistoricalUnitObj(his2).AutoEventCounter)
            Else
                ReDim game.Data.HistoricalUnitObj(his2).AutoEvent(0)
                ReDim game.Data.HistoricalUnitObj(his2).AutoChance(0)
            End If
            For i As Integer = 0 To game.Data.HistoricalUnitObj(his2).AutoEventCounter
                game.Data.HistoricalUnitObj(his2).AutoEvent(i) = t1(i)
                game.Data.HistoricalUnitObj(his2).AutoChance(i) = t2(i)
            Next


            ' Deck cards use the same copy, swap-counter, rebuild sequence on the paired DeckCard
            ' and DeckChance arrays.
            ReDim t1(game.Data.HistoricalUnitObj(his1).DeckCardCounter)
            ReDim t2(game.Data.HistoricalUnitObj(his1).DeckCardCounter)

            For i As Integer = 0 To game.Data.HistoricalUnitObj(his1).DeckCardCounter
                t1(i) = game.Data.HistoricalUnitObj(his1).DeckCard(i)
                t2(i) = game.Data.HistoricalUnitObj(his1).DeckChance(i)
            Next
            itemp = game.Data.HistoricalUnitObj(his1).DeckCardCounter
            game.Data.HistoricalUnitObj(his1).DeckCardCounter = game.Data.HistoricalUnitObj(his2).DeckCardCounter
            game.Data.HistoricalUnitObj(his2).DeckCardCounter = itemp


            ReDim game.Data.HistoricalUnitObj(his1).DeckCard(game.Data.HistoricalUnitObj(his1).DeckCardCounter)
            ReDim game.Data.HistoricalUnitObj(his1).DeckChance(game.Data.HistoricalUnitObj(his1).DeckCardCounter)
            For i As Integer = 0 To game.Data.HistoricalUnitObj(his1).DeckCardCounter
                game.Data.HistoricalUnitObj(his1).DeckCard(i) = game.Data.HistoricalUnitObj(his2).DeckCard(i)
                game.Data.HistoricalUnitObj(his1).DeckChance(i) = game.Data.HistoricalUnitObj(his2).DeckChance(i)
            Next

            ReDim game.Data.HistoricalUnitObj(his2).DeckCard(game.Data.HistoricalUnitObj(his2).DeckCardCounter)
            ReDim game.Data.HistoricalUnitObj(his2).DeckChance(game.Data.HistoricalUnitObj(his2).DeckCardCounter)
            For i As Integer = 0 To game.Data.HistoricalUnitObj(his2).DeckCardCounter
                game.Data.HistoricalUnitObj(his2).DeckCard(i) = t1(i)
                game.Data.HistoricalUnitObj(his2).DeckChance(i) = t2(i)
            Next

            ' The four HisVar arrays are parallel and indexed 0 to HisVarCount. They move together
            ' so each entry's type stays with its value and its other columns.
            ReDim t1(game.Data.HistoricalUnitObj(his1).HisVarCount)
            ReDim t2(game.Data.HistoricalUnitObj(his1).HisVarCount)
            ReDim t3(game.Data.HistoricalUnitObj(his1).HisVarCount)
            ReDim t4(game.Data.HistoricalUnitObj(his1).HisVarCount)

            For i As Integer = 0 To game.Data.HistoricalUnitObj(his1).HisVarCount
                t1(i) = game.Data.HistoricalUnitObj(his1).HisVarType(i)
                t2(i) = game.Data.HistoricalUnitObj(his1).HisVarValue(i)
                t3(i) = game.Data.HistoricalUnitObj(his1).HisVarNato(i)
                t4(i) = game.Data.HistoricalUnitObj(his1).HisVarSmall(i)
            Next
            itemp = game.Data.HistoricalUnitObj(his1).HisVarCount
            game.Data.HistoricalUnitObj(his1).HisVarCount = game.Data.HistoricalUnitObj(his2).HisVarCount
            game.Data.HistoricalUnitObj(his2).HisVarCount = itemp

            ReDim game.Data.HistoricalUnitObj(his1).HisVarType(game.Data.HistoricalUnitObj(his1).HisVarCount)
            ReDim game.Data.HistoricalUnitObj(his1).HisVarValue(game.Data.HistoricalUnitObj(his1).HisVarCount)
            ReDim game.Data.HistoricalUnitObj(his1).HisVarNato(game.Data.HistoricalUnitObj(his1).HisVarCount)
            ReDim game.Data.HistoricalUnitObj(his1).HisVarSmall(game.Data.HistoricalUnitObj(his1).HisVarCount)

            For i As Integer = 0 To game.Data.HistoricalUnitObj(his1).HisVarCount
                game.Data.HistoricalUnitObj(his1).HisVarType(i) = game.Data.HistoricalUnitObj(his2).HisVarType(i)
                game.Data.HistoricalUnitObj(his1).HisVarValue(i) = game.Data.HistoricalUnitObj(his2).HisVarValue(i)
                game.Data.HistoricalUnitObj(his1).HisVarNato(i) = game.Data.HistoricalUnitObj(his2).HisVarNato(i)
                game.Data.HistoricalUnitObj(his1).HisVarSmall(i) = game.Data.HistoricalUnitObj(his2).HisVarSmall(i)
            Next


            ReDim game.Data.HistoricalUnitObj(his2).HisVarType(game.Data.HistoricalUnitObj(his2).HisVarCount)
            ReDim game.Data.HistoricalUnitObj(his2).HisVarValue(game.Data.HistoricalUnitObj(his2).HisVarCount)
            ReDim game.Data.HistoricalUnitObj(his2).HisVarNato(game.Data.HistoricalUnitObj(his2).HisVarCount)
            ReDim game.Data.HistoricalUnitObj(his2).HisVarSmall(game.Data.HistoricalUnitObj(his2).HisVarCount)
            For i As Integer = 0 To game.Data.HistoricalUnitObj(his2).HisVarCount
                game.Data.HistoricalUnitObj(his2).HisVarType(i) = t1(i)
                game.Data.HistoricalUnitObj(his2).HisVarValue(i) = t2(i)
                game.Data.HistoricalUnitObj(his2).HisVarNato(i) = t3(i)
                game.Data.HistoricalUnitObj(his2).HisVarSmall(i) = t4(i)
            Next


            ' RuleVar(355) decides what happens to hand cards: 0 empties both hands, 1 swaps them
            ' like the lists above, and any other value leaves each hand with its record index.
            If game.Data.RuleVar(355) = 0 Then
                game.Data.HistoricalUnitObj(his1).HandCardCounter = -1
                ReDim game.Data.HistoricalUnitObj(his1).HandCard(0)

                game.Data.HistoricalUnitObj(his2).HandCardCounter = -1
                ReDim game.Data.HistoricalUnitObj(his2).HandCard(0)



            ElseIf game.Data.RuleVar(355) = 1 Then
                ReDim t1(game.Data.HistoricalUnitObj(his1).HandCardCounter)
                For i As Integer = 0 To game.Data.HistoricalUnitObj(his1).HandCardCounter
                    t1(i) = game.Data.HistoricalUnitObj(his1).HandCard(i)
                Next
                itemp = game.Data.HistoricalUnitObj(his1).HandCardCounter
                game.Data.HistoricalUnitObj(his1).HandCardCounter = game.Data.HistoricalUnitObj(his2).HandCardCounter
                game.Data.HistoricalUnitObj(his2).HandCardCounter = itemp

                ReDim game.Data.HistoricalUnitObj(his1).HandCard(game.Data.HistoricalUnitObj(his1).HandCardCounter)
                For i As Integer = 0 To game.Data.HistoricalUnitObj(his1).HandCardCounter
                    game.Data.HistoricalUnitObj(his1).HandCard(i) = game.Data.HistoricalUnitObj(his2).HandCard(i)
                Next
                ReDim game.Data.HistoricalUnitObj(his2).HandCard(game.Data.HistoricalUnitObj(his2).HandCardCounter)
                For i As Integer = 0 To game.Data.HistoricalUnitObj(his2).HandCardCounter
                    game.Data.HistoricalUnitObj(his2).HandCard(i) = t1(i)
                Next
            End If
            ' remove was computed before the swap. If his1 was nameless, those contents now sit in
            ' his2, and that record is the one removed.
            If remove = True Then
                game.Data.RemoveHistoricalUnit(his2)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Creates or fills an officer record from a string list. With OverWriteHis = -1 a new pooled
    ''' record is appended; otherwise record OverWriteHis is reused and marked not pooled. If
    ''' OverWritePool is above -1, it replaces the regime's OfficerPool list ID.
    ''' </summary>
    Public Sub RecruitOfficer(ByVal regnr As Integer, ByVal MakePay As Boolean, Optional ByVal OverWriteHis As Integer = -1, Optional ByVal OverWritePool As Integer = -1)
        ' The RuleVar(345) charge is taken before any lookup, so it still applies when the method
        ' exits early below.
        If MakePay = True And game.Data.Round > 0 Then
            game.Data.RegimeObj(regnr).ResPts -= game.Data.RuleVar(345)
        End If
        Dim s1 As Integer
        s1 = game.Data.RegimeObj(regnr).OfficerPool
        If OverWritePool > -1 Then
            s1 = OverWritePool
        End If
        ' Pool values are list IDs. GetStringListByID turns an ID into an index into
        ' StringListObj, and -1 means no such list.
        s1 = game.HandyFunctionsObj.GetStringListByID(s1)
        If s1 = -1 Then Exit Sub
        Dim s2 As Integer
        Dim s3 As Integer
        Dim nr As Integer
        ' s2 is one random row of the pool list, and its columns drive everything below. Column 1
        ' is the overdraw file and 2–5 are PP, staff size, combat mod and morale mod. Column 6 is
        ' the portrait list, 7/8 the deck list and draw count, 9/10 the event list and draw count,
        ' 11/12 the name lists, 13 the description and 14–16 TempVar1–3.
        s2 = GetRandomFromStringList(s1, 0)
        If s2 = -1 Then Exit Sub
        Dim his As Integer
        If OverWriteHis = -1 Then
            ' The new record is taken to be the one at HistoricalUnitCounter right after
            ' AddHistoricalUnit.
            game.Data.AddHistoricalUnit()
            his = game.Data.HistoricalUnitCounter
            game.Data.HistoricalUnitObj(his).Pool = True
        Else
            ' A reused record keeps its existing deck cards and auto events. The loops below
            ' append to them rather than replace them.
            his = OverWriteHis
            game.Data.HistoricalUnitObj(his).Pool = False
        End If
        game.Data.HistoricalUnitObj(his).TempRegime = regnr

        game.Data.HistoricalUnitObj(his).OverdrawFileName = game.Data.StringListObj(s1).Data(s2, 1)
        ' Val reads the leading number of the text and yields 0 when there is none, so "12x"
        ' becomes 12 and non-numeric text becomes 0.
        game.Data.HistoricalUnitObj(his).PP = CInt(Val(game.Data.StringListObj(s1).Data(s2, 2)))
        game.Data.HistoricalUnitObj(his).StaffSize = CInt(Val(game.Data.StringListObj(s1).Data(s2, 3)))
        game.Data.HistoricalUnitObj(his).CombatMod = CInt(Val(game.Data.StringListObj(s1).Data(s2, 4)))
        game.Data.HistoricalUnitObj(his).MoraleMod = CInt(Val(game.Data.StringListObj(s1).Data(s2, 5)))
        game.Data.HistoricalUnitObj(his).Descript = game.Data.StringListObj(s1).Data(s2, 13)
        game.Data.HistoricalUnitObj(his).TempVar1 = CInt(Val(game.Data.StringListObj(s1).Data(s2, 14)))
        game.Data.HistoricalUnitObj(his).TempVar2 = CInt(Val(game.Data.StringListObj(s1).Data(s2, 15)))
        game.Data.HistoricalUnitObj(his).TempVar3 = CInt(Val(game.Data.StringListObj(s1).Data(s2, 16)))

        ' Column 6 names a portrait list. Its random row sets CommanderFileName and, when its
        ' column 2 has more than one character, replaces the overdraw file taken from the pool
        ' row.
        s3 = CInt(Val(game.Data.StringListObj(s1).Data(s2, 6)))
        s3 = game.HandyFunctionsObj.GetStringListByID(s3)
        If s3 > -1 Then
            nr = GetRandomFromStringList(s3, 0)
            game.Data.HistoricalUnitObj(his).CommanderFileName = game.Data.StringListObj(s3).Data(nr, 1)
            If game.Data.StringListObj(s3).Data(nr, 2).Length > 1 Then
                game.Data.HistoricalUnitObj(his).OverdrawFileName = game.Data.StringListObj(s3).Data(nr, 2)
            End If
        End If

        Dim j As Integer
        Dim x As Integer
        ' Column 8 gives how many cards to draw from the list in column 7. For example, "3" runs
        ' three independent draws, so the same card can be added more than once. Each draw grows
        ' DeckCard and DeckChance by one slot with ReDim Preserve, which keeps earlier entries.
        j = CInt(Val(game.Data.StringListObj(s1).Data(s2, 8)))
        For i As Integer = 1 To j
            s3 = CInt(Val(game.Data.StringListObj(s1).Data(s2, 7)))
            s3 = game.HandyFunctionsObj.GetStringListByID(s3)
            If s3 > -1 Then
                nr = GetRandomFromStringList(s3, 0)
                game.Data.HistoricalUnitObj(his).DeckCardCounter += 1
                ReDim Preserve game.Data.HistoricalUnitObj(his).DeckCard(game.Data.HistoricalUnitObj(his).DeckCardCounter)
                ReDim Preserve game.Data.HistoricalUnitObj(his).DeckChance(game.Data.HistoricalUnitObj(his).DeckCardCounter)
                ' Card IDs go through CInt without Val, so this column must hold text CInt can
                ' convert, or the conversion throws.
                game.Data.HistoricalUnitObj(his).DeckCard(game.Data.HistoricalUnitObj(his).DeckCardCounter) = CInt(game.Data.StringListObj(s3).Data(nr, 1))
                game.Data.HistoricalUnitObj(his).DeckChance(game.Data.HistoricalUnitObj(his).DeckCardCounter) = CInt(Val(game.Data.StringListObj(s3).Data(nr, 2)))
                ' Column 3 text is appended to the description only when InStr returns 0 (not
                ' found), so repeated draws do not repeat it.
                x = InStr(game.Data.HistoricalUnitObj(his).Descript, game.Data.StringListObj(s3).Data(nr, 3))
                If x <= 0 Then
                    game.Data.HistoricalUnitObj(his).Descript += " " & game.Data.StringListObj(s3).Data(nr, 3)
                End If
            End If
        Next
        ' Auto events use column 9 (list ID) and column 10 (draw count) the same way deck cards
        ' use columns 7 and 8.
        j = CInt(Val(game.Data.StringListObj(s1).Data(s2, 10)))
        For i As Integer = 1 To j
            s3 = CInt(Val(game.Data.StringListObj(s1).Data(s2, 9)))
            s3 = game.HandyFunctionsObj.GetStringListByID(s3)
            If s3 > -1 Then
                nr = GetRandomFromStringList(s3, 0)
                game.Data.HistoricalUnitObj(his).AutoEventCounter += 1
                ReDim Preserve game.Data.HistoricalUnitObj(his).AutoEvent(game.Data.HistoricalUnitObj(his).AutoEventCounter)
                ReDim Preserve game.Data.HistoricalUnitObj(his).AutoChance(game.Data.HistoricalUnitObj(his).AutoEventCounter)
                game.Data.HistoricalUnitObj(his).AutoEvent(game.Data.HistoricalUnitObj(his).AutoEventCounter) = CInt(game.Data.StringListObj(s3).Data(nr, 1))
                game.Data.HistoricalUnitObj(his).AutoChance(game.Data.HistoricalUnitObj(his).AutoEventCounter) = CInt(Val(game.Data.StringListObj(s3).Data(nr, 2)))
                x = InStr(game.Data.HistoricalUnitObj(his).Descript, game.Data.StringListObj(s3).Data(nr, 3))
                If x <= 0 Then
                    game.Data.HistoricalUnitObj(his).Descript += " " & game.Data.StringListObj(s3).Data(nr, 3)
                End If
            End If
        Next
        ' The name comes from two lists: column 11 gives the first part and column 12 is appended
        ' after a space. If column 11's list does not resolve, column 12's part is appended to
        ' whatever name the record already had.
        s3 = CInt(Val(game.Data.StringListObj(s1).Data(s2, 11)))
        s3 = game.HandyFunctionsObj.GetStringListByID(s3)
        If s3 > -1 Then
            nr = GetRandomFromStringList(s3, 0)
            game.Data.HistoricalUnitObj(his).CommanderName = game.Data.StringListObj(s3).Data(nr, 1)
        End If

        s3 = CInt(Val(game.Data.StringListObj(s1).Data(s2, 12)))
        s3 = game.HandyFunctionsObj.GetStringListByID(s3)
        If s3 > -1 Then
            nr = GetRandomFromStringList(s3, 0)
            game.Data.HistoricalUnitObj(his).CommanderName += " " & game.Data.StringListObj(s3).Data(nr, 1)
        End If


        ' Sprites are loaded only after all file names above are final. A positive RuleVar(843) is
        ' the ID of an event checked once per recruitment.
        game.Data.HistoricalUnitObj(his).LoadSprites()
        If game.Data.RuleVar(843) > 0 Then
            game.EventRelatedObj.DoCheckSpecificEvent(CInt(game.Data.RuleVar(843)), 0, 0, 0, 0, 0, 0, 0, 0, False)
        End If


    End Sub

    ''' <summary>
    ''' Sets regnr's AP penalty on every hex of every map, from index 0 through MapWidth and
    ''' MapHeight inclusive. With resetAP, the regime's five per-hex battle values are cleared
    ''' first.
    ''' </summary>
    Public Sub InitialAPPenalty(ByVal regnr As Integer, ByVal resetAP As Boolean)
        Dim bluep As Integer
        For z1 As Integer = 0 To game.Data.MapCounter
            For x1 As Integer = 0 To game.Data.MapObj(z1).MapWidth
                For y1 As Integer = 0 To game.Data.MapObj(z1).MapHeight
                    ' Each reset clears only the regnr slot, so other regimes' values on the hex
                    ' are untouched.
                    If resetAP = True Then
                        game.Data.MapObj(z1).HexObj(x1, y1).APPenalty(regnr) = 0
                    End If
                    If resetAP = True Then
                        game.Data.MapObj(z1).HexObj(x1, y1).BattleStack(regnr) = 0
                    End If
                    If resetAP = True Then
                        game.Data.MapObj(z1).HexObj(x1, y1).BattleStackAir(regnr) = 0
                    End If
                    If resetAP = True Then
                        game.Data.MapObj(z1).HexObj(x1, y1).BattleStackArt(regnr) = 0
                    End If
                    If resetAP = True Then
                        game.Data.MapObj(z1).HexObj(x1, y1).BattlePenalty(regnr) = 0
                    End If


                    ' Foreign or unowned land hexes get the full RuleVar(4) penalty unless regnr's
                    ' relation to the owner is 2. Foreign sea hexes are not touched at all.
                    If game.Data.MapObj(z1).HexObj(x1, y1).Regime <> regnr Then
                        If game.Data.LandscapeTypeObj(game.Data.MapObj(z1).HexObj(x1, y1).LandscapeType).IsSea = False Then
                            bluep = 0
                            If game.Data.MapObj(z1).HexObj(x1, y1).Regime > -1 Then
                                If game.Data.RegimeObj(regnr).RegimeRel(game.Data.MapObj(z1).HexObj(x1, y1).Regime) = 2 Then
                                    bluep = 1
                                End If
                                ' On a hex owned by regnr's UberRegime the penalty is first capped
                                ' at RuleVar(4). With relation 2 that cap is the final value;
                                ' otherwise the assignment below sets it to RuleVar(4) anyway.
                                If game.Data.RegimeObj(regnr).UberRegime > -1 And game.Data.MapObj(z1).HexObj(x1, y1).Regime = game.Data.RegimeObj(regnr).UberRegime Then
                                    If game.Data.MapObj(z1).HexObj(x1, y1).APPenalty(regnr) > game.Data.RuleVar(4) Then
                                        game.Data.MapObj(z1).HexObj(x1, y1).APPenalty(regnr) = CInt(game.Data.RuleVar(4))
                                    End If
                                End If

                            End If
                            ' Example with RuleVar(4) = 3: an unowned land hex, or a foreign land
                            ' hex whose relation is not 2, gets 3. A relation-2 hex keeps its
                            ' current value, which is 0 after a reset.
                            If bluep = 0 Then
                                game.Data.MapObj(z1).HexObj(x1, y1).APPenalty(regnr) = CInt(game.Data.RuleVar(4))
                            End If

                        End If
                    Else
                        ' Own hexes are only capped, never raised. With RuleVar(4) = 3, a penalty
                        ' of 5 drops to 3 and a penalty of 1 stays 1.
                        If game.Data.MapObj(z1).HexObj(x1, y1).APPenalty(regnr) > game.Data.RuleVar(4) Then
                            game.Data.MapObj(z1).HexObj(x1, y1).APPenalty(regnr) = CInt(game.Data.RuleVar(4))
                        End If

                    End If
                Next
            Next
        Next

    End Sub

End Class
