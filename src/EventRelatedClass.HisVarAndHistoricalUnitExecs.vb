' These event handlers each apply one scripted effect to the shared game.Data state: the variable
' list of a historical unit, a regime's ferry value, unit capacities, a model switch, people
' morale, tactical targets and intercept settings. A historical unit's variables are four parallel
' arrays (HisVarType, HisVarValue, HisVarNato, HisVarSmall) whose entries occupy indexes 0 through
' HisVarCount. The three HisVar handlers keep those arrays the same length and aligned by index,
' so a change to one array must be matched in the others. Handlers that take an ID first turn it
' into an array index with GetHistoricalUnitByID.
Option Strict Off
Option Explicit On
Partial Public Class EventRelatedClass
    ''' <summary>
    ''' Looks up the variable whose type equals r2. If it is found, the value is overwritten in
    ''' place, and the Nato field only when r4 is positive. Otherwise a new entry is appended.
    ''' Because of the Exit Sub, a duplicate type only ever updates its first match.
    ''' </summary>
    Sub ExecSetHisVar(ByVal his As Integer, ByVal r2 As Integer, ByVal r3 As Integer, ByVal r4 As Integer, ByVal datastring As String)
        Dim hh, i As Integer
        hh = game.HandyFunctionsObj.GetHistoricalUnitByID(his)
        For i = 0 To game.Data.HistoricalUnitObj(hh).HisVarCount
            If game.Data.HistoricalUnitObj(hh).HisVarType(i) = r2 Then
                game.Data.HistoricalUnitObj(hh).HisVarValue(i) = r3
                If r4 > 0 Then
                    game.Data.HistoricalUnitObj(hh).HisVarNato(i) = r4
                End If
                Exit Sub
            End If
        Next i
        ' Appending raises HisVarCount first and then resizes all four arrays to that new last
        ' index, so every array gets exactly one new slot. Here the new HisVarSmall slot is not
        ' assigned and keeps the Integer default of 0.
        game.Data.HistoricalUnitObj(hh).HisVarCount = game.Data.HistoricalUnitObj(hh).HisVarCount + 1
        ReDim Preserve game.Data.HistoricalUnitObj(hh).HisVarNato(game.Data.HistoricalUnitObj(hh).HisVarCount)
        ReDim Preserve game.Data.HistoricalUnitObj(hh).HisVarSmall(game.Data.HistoricalUnitObj(hh).HisVarCount)
        ReDim Preserve game.Data.HistoricalUnitObj(hh).HisVarType(game.Data.HistoricalUnitObj(hh).HisVarCount)
        ReDim Preserve game.Data.HistoricalUnitObj(hh).HisVarValue(game.Data.HistoricalUnitObj(hh).HisVarCount)
        ' A new entry with r4 of 0 or below stores -1 as its Nato value instead of r4.
        If r4 > 0 Then
            game.Data.HistoricalUnitObj(hh).HisVarNato(game.Data.HistoricalUnitObj(hh).HisVarCount) = r4
        Else
            game.Data.HistoricalUnitObj(hh).HisVarNato(game.Data.HistoricalUnitObj(hh).HisVarCount) = -1
        End If
        game.Data.HistoricalUnitObj(hh).HisVarType(game.Data.HistoricalUnitObj(hh).HisVarCount) = r2
        game.Data.HistoricalUnitObj(hh).HisVarValue(game.Data.HistoricalUnitObj(hh).HisVarCount) = r3
    End Sub
    ''' <summary>
    ''' This works like ExecSetHisVar, but r4 goes to HisVarSmall rather than HisVarNato. When an
    ''' entry is updated, any r4 of 0 or more is written. When an entry is appended, only a positive
    ''' r4 is kept and anything else becomes -1. The new HisVarNato slot keeps the default 0.
    ''' </summary>
    Sub ExecSetHisVar2(ByVal his As Integer, ByVal r2 As Integer, ByVal r3 As Integer, ByVal r4 As Integer, ByVal datastring As String)
        Dim hh, i As Integer
        hh = game.HandyFunctionsObj.GetHistoricalUnitByID(his)
        For i = 0 To game.Data.HistoricalUnitObj(hh).HisVarCount
            If game.Data.HistoricalUnitObj(hh).HisVarType(i) = r2 Then
                game.Data.HistoricalUnitObj(hh).HisVarValue(i) = r3
                If r4 > -1 Then
                    game.Data.HistoricalUnitObj(hh).HisVarSmall(i) = r4
                End If
                Exit Sub
            End If
        Next i
        game.Data.HistoricalUnitObj(hh).HisVarCount = game.Data.HistoricalUnitObj(hh).HisVarCount + 1
        ReDim Preserve game.Data.HistoricalUnitObj(hh).HisVarNato(game.Data.HistoricalUnitObj(hh).HisVarCount)
        ReDim Preserve game.Data.HistoricalUnitObj(hh).HisVarSmall(game.Data.HistoricalUnitObj(hh).HisVarCount)
        ReDim Preserve game.Data.HistoricalUnitObj(hh).HisVarType(game.Data.HistoricalUnitObj(hh).HisVarCount)
        ReDim Preserve game.Data.HistoricalUnitObj(hh).HisVarValue(game.Data.HistoricalUnitObj(hh).HisVarCount)
        If r4 > 0 Then
            game.Data.HistoricalUnitObj(hh).HisVarSmall(game.Data.HistoricalUnitObj(hh).HisVarCount) = r4
        Else
            game.Data.HistoricalUnitObj(hh).HisVarSmall(game.Data.HistoricalUnitObj(hh).HisVarCount) = -1
        End If
        game.Data.HistoricalUnitObj(hh).HisVarType(game.Data.HistoricalUnitObj(hh).HisVarCount) = r2
        game.Data.HistoricalUnitObj(hh).HisVarValue(game.Data.HistoricalUnitObj(hh).HisVarCount) = r3
    End Sub
    ''' <summary>
    ''' Deletes every entry whose type is r2 by shifting the later entries down one slot in all four
    ''' arrays. The scan runs from the top index downward, so a shift only moves entries that have
    ''' already been checked. Example: types [5,7,5] with count 2 and r2=5. Index 2 matches with
    ''' nothing to shift, and the count becomes 1. Index 0 then matches, 7 moves down, and the count
    ''' becomes 0.
    ''' </summary>
    Sub ExecRemoveHisVar(ByVal his As Integer, ByVal r2 As Integer, ByVal r3 As Integer, ByVal r4 As Integer, ByVal datastring As String)
        Dim hh, i, j As Integer
        hh = game.HandyFunctionsObj.GetHistoricalUnitByID(his)
        For i = game.Data.HistoricalUnitObj(hh).HisVarCount To 0 Step -1
            If game.Data.HistoricalUnitObj(hh).HisVarType(i) = r2 Then
                For j = i To game.Data.HistoricalUnitObj(hh).HisVarCount - 1
                    game.Data.HistoricalUnitObj(hh).HisVarType(j) = game.Data.HistoricalUnitObj(hh).HisVarType(j + 1)
                    game.Data.HistoricalUnitObj(hh).HisVarValue(j) = game.Data.HistoricalUnitObj(hh).HisVarValue(j + 1)
                    game.Data.HistoricalUnitObj(hh).HisVarNato(j) = game.Data.HistoricalUnitObj(hh).HisVarNato(j + 1)
                    game.Data.HistoricalUnitObj(hh).HisVarSmall(j) = game.Data.HistoricalUnitObj(hh).HisVarSmall(j + 1)
                Next j
                game.Data.HistoricalUnitObj(hh).HisVarCount = game.Data.HistoricalUnitObj(hh).HisVarCount - 1
                ' The arrays are trimmed only while HisVarCount stays above 0. Once the count
                ' reaches 0 or below, the arrays keep their old length and the stale slots after
                ' the count remain in them.
                If game.Data.HistoricalUnitObj(hh).HisVarCount > 0 Then
                    ReDim Preserve game.Data.HistoricalUnitObj(hh).HisVarType(game.Data.HistoricalUnitObj(hh).HisVarCount)
                    ReDim Preserve game.Data.HistoricalUnitObj(hh).HisVarValue(game.Data.HistoricalUnitObj(hh).HisVarCount)
                    ReDim Preserve game.Data.HistoricalUnitObj(hh).HisVarNato(game.Data.HistoricalUnitObj(hh).HisVarCount)
                    ReDim Preserve game.Data.HistoricalUnitObj(hh).HisVarSmall(game.Data.HistoricalUnitObj(hh).HisVarCount)
                End If
            End If
        Next i
    End Sub
    Sub ExecSetRegimeFerryEff(ByVal reg As Integer, ByVal fer As Integer, ByVal r3 As Integer, ByVal r4 As Integer, ByVal datastring As String)
        Dim ua As Integer
        Dim ub As Integer
        Dim uc As Integer
        game.Data.RegimeObj(reg).FerryEffectivity = fer
    End Sub
    ''' <summary>
    ''' Adds the signed deltas r1, r2 and r3 to the land, navy and air capacities, and clamps each
    ''' result at a floor of 0. Example: LandCap 3 with r1 = -5 gives -2, which is stored as 0.
    ''' </summary>
    Sub ExecSetUnitCap(ByVal unr As Integer, ByVal r1 As Integer, ByVal r2 As Integer, ByVal r3 As Integer, ByVal datastring As String)
        game.Data.UnitObj(unr).LandCap = game.Data.UnitObj(unr).LandCap + r1
        If game.Data.UnitObj(unr).LandCap < 0 Then
            game.Data.UnitObj(unr).LandCap = 0
        End If
        game.Data.UnitObj(unr).NavyCap = game.Data.UnitObj(unr).NavyCap + r2
        If game.Data.UnitObj(unr).NavyCap < 0 Then
            game.Data.UnitObj(unr).NavyCap = 0
        End If
        game.Data.UnitObj(unr).AirCap = game.Data.UnitObj(unr).AirCap + r3
        If game.Data.UnitObj(unr).AirCap < 0 Then
            game.Data.UnitObj(unr).AirCap = 0
        End If
    End Sub
    Sub ExecSwitchModel(ByVal unr As Integer, ByVal hisID As Integer, ByVal changename As Integer, ByVal r4 As Integer, ByVal datastring As String)
        Dim u, hu As Integer
        Dim ua As Integer
        Dim ub As Integer
        Dim uc As Integer
        Dim ud As Integer
        Dim ue As Integer
        Dim uf As Integer
        Dim ug As Integer
        ' The target model is given as a historical unit ID and is converted to its array index
        ' before the loop.
        hu = game.HandyFunctionsObj.GetHistoricalUnitByID(hisID)
        ' A call is made for each unit that shares unr's historical link, unr included. A link of
        ' -1 never matches, even when unr's own link is -1. The call's arguments come from unr,
        ' the edit order position and hu, so u only decides how many times it runs.
        For u = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(u).Historical > -1 And game.Data.UnitObj(u).Historical = game.Data.UnitObj(unr).Historical Then
                game.ProcessingObj.AddNewUnitBasedOnHistorical(game.EditObj.OrderX, game.EditObj.OrderY, game.EditObj.OrderMap, game.Data.UnitObj(unr).Regime, hu, -1, unr, True, False, False)
            End If
        Next
    End Sub
    Sub ExecSetPeopleMorale(ByVal ppl As Integer, ByVal ppgrp As Integer, ByVal newval As Integer, ByVal reset As Integer, ByVal datastring As String)
        Dim ua As Integer
        Dim u, usf, usfid, oldpguse As Integer
        Dim ub As Integer
        Dim uc As Integer
        Dim ud As Integer
        Dim ue As Integer
        Dim uf As Integer
        Dim ug As Integer
        ' The new value is stored whatever reset is. Existing subformations are recomputed only
        ' when reset is 1.
        game.Data.PeopleObj(ppl).BaseMorale(ppgrp) = newval
        If reset = 1 Then
            For u = 0 To game.Data.UnitCounter
                For usf = 0 To game.Data.UnitObj(u).SFCount
                    usfid = game.Data.UnitObj(u).SFList(usf)
                    ' Only subformations that belong to people ppl and sit in units whose PreDef
                    ' is -1 are changed. The SFList entries from 0 through SFCount are all
                    ' visited.
                    If game.Data.UnitObj(u).PreDef = -1 AndAlso game.Data.SFObj(usfid).People = ppl Then
                        ' The percentage is read from ppl's BaseMorale table, at the index of the
                        ' people group of the owning regime's own people. Example: regime
                        ' BaseMorale 80 with a looked-up value of 125 gives CInt(80*125/100) =
                        ' 100.
                        oldpguse = game.Data.PeopleObj(ppl).BaseMorale(game.Data.PeopleObj(game.Data.RegimeObj(game.Data.UnitObj(u).Regime).People).PeopleGroup)
                        game.Data.SFObj(usfid).Mor = CInt(game.Data.RegimeObj(game.Data.UnitObj(u).Regime).BaseMorale * oldpguse / 100)
                    End If
                Next
            Next
        End If
    End Sub
    Sub ExecSetTacticalScript(ByVal hisid As Integer, ByVal x As Integer, ByVal y As Integer, ByVal dir As Integer, ByVal datastring As String)
        Dim hu As Integer
        Dim b As Coordinate
        Dim ua As Integer
        Dim ub As Integer
        Dim uc As Integer
        Dim ud As Integer
        Dim ue As Integer
        Dim uf As Integer
        Dim ug As Integer
        Dim uh As Integer
        Dim ui As Integer
        ' The neighbour hex is computed only for a non-negative dir, and b is only read under that
        ' same condition.
        b = Nothing
        If dir > -1 Then
            b = game.HandyFunctionsObj.HexNeighbour(x, y, 0, dir)
        End If
        hu = game.HandyFunctionsObj.GetHistoricalUnitByID(hisid)
        ' An ID that resolves to -1 leaves all data unchanged.
        If hu > -1 Then
            game.Data.HistoricalUnitObj(hu).TempTargetX = x
            game.Data.HistoricalUnitObj(hu).TempTargetY = y
            ' The attack target is cleared to -1,-1 first, so it stays cleared when no direction
            ' is given or when the neighbour in direction dir is off the map.
            game.Data.HistoricalUnitObj(hu).TempTargetAttackX = -1
            game.Data.HistoricalUnitObj(hu).TempTargetAttackY = -1
            If dir > -1 AndAlso b.onmap = True Then
                game.Data.HistoricalUnitObj(hu).TempTargetAttackX = b.x
                game.Data.HistoricalUnitObj(hu).TempTargetAttackY = b.y
            End If
        End If
        Dim uj As Integer
    End Sub
    Sub ExecSetHistoricalUnitOwner(ByVal from As Integer, ByVal too As Integer, ByVal y As Integer, ByVal dir As Integer, ByVal datastring As String)
        Dim ua As Integer
        Dim ub As Integer
        Dim uc As Integer
        Dim ud As Integer
        Dim ue As Integer
        Dim uf As Integer
        Dim ug As Integer
        Dim uh As Integer
        Dim ui As Integer
        Dim uj As Integer
        Dim c As Coordinate
        Dim uk As Integer
        c = Nothing
    End Sub
    Sub ExecSetIntercept(ByVal reg As Integer, ByVal pct As Integer, ByVal y As Integer, ByVal dir As Integer, ByVal datastring As String)
        Dim ua As Integer
        Dim u As Integer
        Dim ub As Integer
        Dim uc As Integer
        Dim ud As Integer
        Dim ue As Integer
        Dim uf As Integer
        Dim ug As Integer
        Dim uh As Integer
        Dim ui As Integer
        Dim a As Coordinate
        Dim uj As Integer
        a = Nothing
        ' A reg of -1 applies pct to every unit. Otherwise only units owned by regime reg are
        ' changed.
        For u = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(u).Regime = reg Or reg = -1 Then
                game.Data.UnitObj(u).SOInterceptRdnStop = pct
            End If
        Next
    End Sub
    ''' <summary>
    ''' Returns 0 for any item, zone key and regime key.
    ''' </summary>
    Function GetEventPicSlotFor(ByVal itemId As Integer, ByVal zoneKey As String, ByVal regimeKey As String) As Integer
        Return 0
    End Function
End Class
