''' <summary>
''' Counts the outcomes of the combat held in game.TempCombat, both per side and per unit, and then
''' decides for each unit whether to compose a loss message. analyse reads the combat entries first
''' and the units second, so TempCombat must already be filled when it runs. The counters are never
''' cleared, so repeated calls add up.
''' </summary>
Public Class CombatAnalysis
    ''' <summary>
    ''' Indexed by side (0 or 1), unit group and outcome slot. Group 40 holds the totals over all
    ''' groups, and slot 7 is a per-group count of tallies.
    ''' </summary>
    Public stats(1, 40, 7) As Integer
    ''' <summary>
    ''' Same layout, kept per unit number from 0 to 99; a higher unit number or a group above 40
    ''' throws.
    ''' </summary>
    Public ustats(99, 40, 7) As Integer
    Public game As GameClass
    Sub New(Optional ByVal tgame As GameClass = Nothing)
        game = tgame
    End Sub
    Sub analyse(ByVal attlog As Boolean, ByVal deflog As Boolean)
        Dim side As Integer
        Dim reg_ATT As Integer = game.TempCombat.AttackerRegime
        Dim reg_DEF As Integer = game.TempCombat.DefenderRegime
        Dim i, t As Integer
        Dim uid As Integer
        Dim j As Integer
        Dim gr As Integer
        Dim text As String
        Dim type As Integer
        Dim d1 As Integer = 0
        Dim d2 As Integer = game.TempCombat.ICounter
        For i = d1 To d2
            side = game.TempCombat.IList(i).IAttacker
            uid = game.TempCombat.IList(i).IUlistNr
            type = game.TempCombat.IList(i).ISFType
            gr = game.Data.SFTypeObj(type).UnitGroup

            ' Outcomes are taken in priority order: killed goes to slot 4, retreated to slot 1, a
            ' retreat that was flagged but not carried out to slot 5, and anything else to slot 6.
            If game.TempCombat.IList(i).IKilled > 0 Then
                stats(side, gr, 4) += 1
                stats(side, 40, 4) += 1
                stats(side, gr, 7) += 1

                ustats(uid, gr, 4) += 1
                ustats(uid, 40, 4) += 1
                ustats(uid, gr, 7) += 1
            ElseIf game.TempCombat.IList(i).IRetreated = 1 Then
                stats(side, gr, 1) += 1
                stats(side, 40, 1) += 1
                stats(side, gr, 7) += 1

                ustats(uid, gr, 1) += 1
                ustats(uid, 40, 1) += 1
                ustats(uid, gr, 7) += 1
            ElseIf game.TempCombat.IList(i).IRetreat > 0 And game.TempCombat.IList(i).IRetreated = 0 Then
                stats(side, gr, 5) += 1
                stats(side, 40, 5) += 1
                stats(side, gr, 7) += 1
                ustats(uid, gr, 5) += 1
                ustats(uid, 40, 5) += 1
                ustats(uid, gr, 7) += 1
            Else
                stats(side, gr, 6) += 1
                stats(side, 40, 6) += 1
                stats(side, gr, 7) += 1
                ustats(uid, gr, 6) += 1
                ustats(uid, 40, 6) += 1
                ustats(uid, gr, 7) += 1
            End If

            ' A breakthrough counts only for entries that fell into slot 6. Such an entry adds 1
            ' to slot 6, 1 to slot 0 and 2 to slot 7.
            If game.TempCombat.IList(i).IBreakTrough > 0 And game.TempCombat.IList(i).IRetreated = 0 And game.TempCombat.IList(i).IKilled = 0 And game.TempCombat.IList(i).IRetreat = 0 Then
                stats(side, gr, 0) += 1
                stats(side, 40, 0) += 1
                stats(side, gr, 7) += 1

                ustats(uid, gr, 0) += 1
                ustats(uid, 40, 0) += 1
                ustats(uid, gr, 7) += 1
            End If
        Next

        Dim u1 As Integer = 0
        Dim u2 As Integer = game.TempCombat.UCounter
        For i = u1 To u2
            j = 0
            ' j stays 0 only when logging is on for that unit's side and BattleEnded is above 0.
            If game.TempCombat.UList(i).Uattacker = 0 And deflog = False Then j = 1
            If game.TempCombat.UList(i).Uattacker = 1 And attlog = False Then j = 1
            If game.TempCombat.BattleEnded <= 0 Then j = 1

            If j = 0 Then
                ' ustats is read by UList position i, which matches the IUlistNr values written
                ' above. Str pads a non-negative number with a leading space, so 3 becomes " 3".
                t = ustats(i, 40, 4) + ustats(i, 40, 2)
                text = "Lost " & Str(t) & " troops in combat at " & Str(game.TempCombat.CombatTarget.x) & "," & Str(game.TempCombat.CombatTarget.y)
            End If
        Next
    End Sub
End Class
