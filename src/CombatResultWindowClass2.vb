' Builds and drives the combat result window for the battle held in game.TempCombat. dostuff
' repaints everything from that combat: header art and regime roundels, the round number and the
' status text from GetCombatDescription, and the recon and structural readouts with tooltips. It
' then draws either graphical rows per unit or a fixed-width text table, and finally adds the
' buttons that suit the battle state. Clicks, SPACE/ESC and the timer advance rounds through
' TempCombat.DoRound and then call dostuff again. Finishing goes through EndTheBattle, which may
' play a pending action card. Round-0 averages are kept in EditObj so that later rounds can still
' show them.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.Collections.Generic
Public Class CombatResultWindowClass2
    Inherits WindowClass
    Dim okid As Int32 'button on combatresult indicating end of combat
    Dim tbacknr As Int32 'backup of textline
    Dim typeid As Int32 'to toggle alternate graphical presentations
    Dim oktextid As Int32
    ''' <summary>
    ''' Sub-part ids returned by AddSubPart. A value above 0 means the part is on screen. dostuff
    ''' removes each button, text area and table part and resets its id to 0 before drawing again,
    ''' so HandleMouseClick and HandleKeyup only match parts from the latest draw.
    ''' </summary>
    Dim detailid As Int32
    Dim noteid As Int32
    Dim note2id As Int32
    Dim cloudid As Int32
    Dim Pic1Id As Int32
    Dim TAid As Int32
    ''' <summary>
    ''' 0 draws the graphical rows and any other value draws the text table. It is seeded from
    ''' EditObj.CombatTextual in the constructor and flipped by the type button, which also writes
    ''' the new mode back to EditObj.
    ''' </summary>
    Dim showdetail As Int32 = 0
    ''' <summary>
    ''' Time of the last round run by a click or by the timer. handleTimer waits until more than 250
    ''' ms have passed since this moment before it runs the next automatic round.
    ''' </summary>
    Dim lasttime As Date

    Dim FromMessage As Int32
    ''' <summary>
    ''' HandleKeyup clears this before it forwards a key as a button click. Its battle-ended branch
    ''' closes the window only while this is False.
    ''' </summary>
    Dim ForwardKey As Boolean
    Dim LastDrawAfterEnd As Boolean
    ''' <summary>
    ''' Window height passed to the constructor. The background, the frame and the bottom button row
    ''' at Hn - 40 are all placed from it.
    ''' </summary>
    Dim Hn As Int32
    ''' <summary>
    ''' Id of the DynamicArea that shows the text table. Clicks on it are passed through to that
    ''' area.
    ''' </summary>
    Dim resolveId As Int32
    ''' <summary>
    ''' Per-side averages of readiness, entrenchment, morale and experience at round 0. Index 1 is
    ''' the attacker and index 0 the defender, as everywhere in this class. They are filled at round
    ''' 0 and copied to EditObj, then read back from EditObj on later rounds.
    ''' </summary>
    Dim StartRdn(1) As Int32
    Dim StartEntr(1) As Int32
    Dim StartMor(1) As Int32
    Dim StartXp(1) As Int32
    Dim playId As Int32
    Dim roundId As Int32
    ''' <summary>
    ''' Set by the AUTOPLAY button. While True, handleTimer runs rounds on its own and dostuff no
    ''' longer adds the NEXT ROUND and AUTOPLAY buttons.
    ''' </summary>
    Dim playBattle As Boolean

    ''' <summary>
    ''' Opens the window on the combat in game.TempCombat and paints it at once; thn is the window
    ''' height.
    ''' </summary>
    Sub New(ByRef tGame As GameClass, ByVal thn As Int32)
        ' Width 1010 matches the frame width and all x positions hard-coded in dostuff.
        MyBase.New(tGame, 1010, thn, 8, -1, False, 0, True, "", True, Nothing, -1, -1, False)

        FromMessage = tGame.EditObj.FromMessage

        lasttime = VB.DateAndTime.Now
        Hn = thn
        ' Clears any pending action card slot, so EndTheBattle plays no card unless the slot is
        ' set again before the battle ends.
        game.EditObj.DoCardSlot = -1
        ' Reopens in the same mode, graphical or text, that was chosen last time, because the mode
        ' toggle writes its choice to CombatTextual.
        showdetail = CInt(game.EditObj.CombatTextual)
        game.EditObj.battleTimerInterceptFire = False

        ' Everything on screen, buttons included, is created by dostuff; the window stays empty
        ' until it runs.
        Call dostuff()
    End Sub
    ''' <summary>
    ''' Builds a 1010 by 700 window without calling dostuff, so no combat content or buttons exist
    ''' until dostuff is called.
    ''' </summary>
    Sub New(ByRef tGame As GameClass, ByVal tUseWidth As Int32, ByVal tUseHeight As Int32)
        MyBase.New(tGame, 1010, 700, 8, -1, False, 0, True, "", True, Nothing, -1, -1, False)

        game.EditObj.battleTimerInterceptFire = False
    End Sub
    ''' <summary>
    ''' Shows a tooltip for the point under the cursor. Sub-parts are tried first, and the first one
    ''' that reports a non-empty description ends the search. Only after that are the rectangles
    ''' registered with AddMouse checked, meaning the recon and structural readouts, where the first
    ''' hit sets the title and text. Points on an edge never match, because both tests use strict
    ''' comparisons.
    ''' </summary>
    Public Overrides Sub HandleToolTip(ByVal x As Int32, ByVal y As Int32)
        MyBase.HandleToolTip(x, y)

        Dim i As Int32
        Dim j As Int32

        If SubPartCounter > -1 Then
            For i = 0 To SubPartCounter
                If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) Then
                    If y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                        ' Coordinates are made local to the sub-part before it is asked for its
                        ' description.
                        Call SubPartList(i).DescriptInfo(x - SubPartX(i), y - SubPartY(i))
                        ' In VB a Nothing string compares as empty here, so a part without a
                        ' description falls through to the next one.
                        If SubPartList(i).Descript > "" Then
                            game.EditObj.TipButton = True
                            game.EditObj.TipTitle = ""
                            game.EditObj.TipText = SubPartList(i).Descript
                            Exit Sub
                        End If
                    End If
                End If
            Next i
        End If

        ' When no mouse rectangles exist, MouseCounter is -1 and this loop does not run.
        For j = 0 To MouseCounter
            If x > MouseRect(j).X And x < MouseRect(j).X + MouseRect(j).Width Then
                If y > MouseRect(j).Y And y < MouseRect(j).Y + MouseRect(j).Height Then
                    If MouseData(j) > 0 Then
                        game.EditObj.TipButton = True
                    End If
                    game.EditObj.TipTitle = MouseTitle(j)
                    game.EditObj.TipText = MouseText(j)
                    Exit For
                End If
            End If
        Next j

    End Sub

    ''' <summary>
    ''' Returns the headline text shown under the round number. AttackerAP is 0 when there is no
    ''' attacking unit, 1 when every attacking unit has retreated or died, and 2 when at least one
    ''' is still in the fight. Only the BattleEnded-2 branches read it. The text depends on
    ''' CombatType and BattleEnded together, and any pair not listed falls through to Nothing.
    ''' </summary>
    Public Function GetCombatDescription() As String
        Dim ui As Int32
        Dim AttackerAP As Int32 = 0
        For ui = 0 To game.TempCombat.UCounter
            If game.TempCombat.UList(ui).Uattacker = 1 Then
                ' This line only raises 0 to 1, so once a fighting attacker has set 2, a later
                ' retreated or dead one cannot lower it. Example: attackers that are retreated,
                ' then active, then dead give 1, then 2, and the value stays 2.
                If AttackerAP = 0 Then AttackerAP = 1
                If game.TempCombat.UList(ui).URetreat = 0 And game.TempCombat.UList(ui).UDead = 0 Then AttackerAP = 2
            End If
        Next

        If game.TempCombat.CombatType = 11 Then 'AMBUSH
            If game.TempCombat.BattleEnded = 0 Then Return "AMBUSH ONGOING"
            If game.TempCombat.BattleEnded = 1 Then Return "AMBUSH FAILED"
            ' The same BattleEnded value reads differently by type: 2 here is a successful ambush,
            ' while for assaults it means the defender held. With AttackerAP 1 all attackers are
            ' gone, so the text names action points instead.
            If game.TempCombat.BattleEnded = 2 Then
                Dim tmpStr As String = "AMBUSH SUCCES"
                If AttackerAP = 1 Then tmpStr = "AMBUSH OUT OF AP"
                Return tmpStr
            End If
            If game.TempCombat.BattleEnded = 3 Then Return "STANDOFF"

        ElseIf game.TempCombat.CombatType = 1 Or game.TempCombat.CombatType = 2 Or game.TempCombat.CombatType = 10 Or game.TempCombat.CombatType = 9 Then ' NORMAL ASSAULT/SURPRISE ASSAULT/Naval/Garrison
            If game.TempCombat.BattleEnded = 0 Then Return "BATTLE ONGOING"
            If game.TempCombat.BattleEnded = 1 Then Return "ATTACKER WON"
            If game.TempCombat.BattleEnded = 2 Then
                Dim tmpStr As String = "DEFENDER HELD"
                If AttackerAP = 1 Then tmpStr = "ATTACK OUT OF AP"
                Return tmpStr
            End If
            If game.TempCombat.BattleEnded = 3 Then Return "STANDOFF"

        ElseIf game.TempCombat.CombatType = 3 Or game.TempCombat.CombatType = 4 Then ' Bombard/Artillery
            ' Bombardment and artillery are worded according to whether this is intercept fire.
            ' Ended values 1, 2 and 3 all share one closing text.
            If game.TempCombat.InterceptFire = True Then
                If game.TempCombat.BattleEnded = 0 Then Return "INTERCEPT FIRE"
                If game.TempCombat.BattleEnded = 1 Then Return "INTERCEPT FIRE FINISHED"
                If game.TempCombat.BattleEnded = 2 Then Return "INTERCEPT FIRE FINISHED"
                If game.TempCombat.BattleEnded = 3 Then Return "INTERCEPT FIRE FINISHED"
            Else
                If game.TempCombat.BattleEnded = 0 Then Return "ARTILLERY BOMBARDMENT"
                If game.TempCombat.BattleEnded = 1 Then Return "END OF BOMBARDMENT"
                If game.TempCombat.BattleEnded = 2 Then Return "END OF BOMBARDMENT"
                If game.TempCombat.BattleEnded = 3 Then Return "END OF BOMBARDMENT"
            End If
        ElseIf game.TempCombat.CombatType = 5 Or game.TempCombat.CombatType = 6 Then ' Airstrikes
            If game.TempCombat.BattleEnded = 0 Then Return "AIRSTRIKE"
            If game.TempCombat.BattleEnded = 1 Then Return "END OF AIRSTRIKE"
            If game.TempCombat.BattleEnded = 2 Then Return "END OF AIRSTRIKE"
            If game.TempCombat.BattleEnded = 3 Then Return "END OF AIRSTRIKE"
        ElseIf game.TempCombat.CombatType = 13 Then ' Recon
            If game.TempCombat.BattleEnded = 0 Then Return "AIRRECON"
            If game.TempCombat.BattleEnded = 1 Then Return "END OF AIRRECON"
            If game.TempCombat.BattleEnded = 2 Then Return "END OF AIRRECON"
            If game.TempCombat.BattleEnded = 3 Then Return "END OF AIRRECON"
        End If


        Return Nothing
    End Function

    ''' <summary>
    ''' Rebuilds the whole window from game.TempCombat and is called after every round, mode switch
    ''' and popup refresh. It removes the previous buttons, text area and table, clears mouse
    ''' tooltips, and repaints the frame and header. It then gathers per-unit and per-type counts
    ''' from the combat's unit list (UList) and item list (IList) and draws them in the current
    ''' mode. The only things carried over from the last call are the fields reset at its start and
    ''' the round-0 averages kept in EditObj.
    ''' </summary>
    Public Sub dostuff()
        If okid > 0 Then
            Call RemoveSubPart(okid)
            okid = 0
        End If
        If typeid > 0 Then
            Call RemoveSubPart(typeid)
            typeid = 0
        End If

        If TAid > 0 Then
            Call RemoveSubPart(TAid)
            TAid = 0
        End If

        If detailid > 0 Then
            Call RemoveSubPart(detailid)
            detailid = 0
        End If

        If resolveId > 0 Then
            Call RemoveSubPart(resolveId)
            resolveId = 0
        End If
        If roundId > 0 Then
            Call RemoveSubPart(roundId)
            roundId = 0
        End If
        If playId > 0 Then
            Call RemoveSubPart(playId)
            playId = 0
        End If
        ' Tooltip rectangles are registered again below, so the old ones must be dropped;
        ' otherwise stale tips would stay at their positions.
        Call ClearMouse()

        Dim i As Int32
        Dim f1 As System.Drawing.Graphics
        Dim j As Int32
        Dim j2 As Int32
        Dim j3 As Int32
        Dim j4 As Int32
        Dim unr As Int32
        Dim i2 As Int32
        Dim i3 As Int32
        Dim mt As String
        Dim mt2 As String
        Dim ui As Int32
        Dim u As Int32
        Dim sf As Int32
        Dim tmpStr As String
        Dim tmpStr2 As String
        Dim t As Int32
        Dim tmat As System.Drawing.Drawing2D.Matrix
        Dim bb As System.Drawing.Bitmap
        Dim textSize As New SizeF
        ' Starts from a fresh background 1010 wide and Hn high.
        NewBackGroundAndClearAll(1010, Hn, -1)

        f1 = System.Drawing.Graphics.FromImage(OwnBitmap)
        Call DrawMessFrame(OwnBitmap, f1, 0, 0, 1010, Hn, -1)
        ' Snapshot of the frame, taken before any combat content is drawn on it.
        BackBitmap = CType(OwnBitmap.Clone, System.Drawing.Bitmap)

        Dim u1 As Int32
        Dim sqty As Int32
        Dim ident As Int32
        Dim k As Int32
        Dim x As Int32
        Dim y As Int32
        Dim pts As Int32
        Dim nActive As Int32
        Dim nRetreat As Int32
        Dim nLost As Int32
        Dim k4 As Int32
        Dim k5 As Int32
        Dim sfRatio As Int32

        Dim fulllc(,,,)
        Dim b2(,)
        Dim b3(,)
        Dim unrlist(,,) As Int32
        Dim su() As Int32

        Dim active(,) As Int32
        Dim killed(,) As Int32
        Dim retreated(,) As Int32
        Dim estimated(,) As Int32
        Dim tstat() As Int32
        Dim talive() As Int32
        Dim trdn() As Int32
        Dim txp() As Int32
        Dim tmor() As Int32
        Dim tentr() As Int32
        Dim tkill2() As Int32
        Dim tret2() As Int32
        Dim tactive2() As Int32

        Dim tl As Coordinate
        Dim tl1 As Coordinate
        Dim tl2 As Coordinate
        Dim tv As Single
        Dim tm As Single
        Dim tm2 As Single

        bb = BitmapStore.GetBitmap(game.COMBATART2, 0)
        Call DrawSimple(f1, bb, 180, 10)

        ' Two thin bars in BradatroCol4 flank the central round and status area.
        Call DrawBlock(f1, 249, 105, 140, 2, game.BradatroCol4.R, game.BradatroCol4.G, game.BradatroCol4.B, game.BradatroCol4.A)
        Call DrawBlock(f1, 608, 105, 140, 2, game.BradatroCol4.R, game.BradatroCol4.G, game.BradatroCol4.B, game.BradatroCol4.A)
        Dim roun As Int32
        Dim l As Int32
        Dim l2 As Int32

        ' RuleVar(701) picks how the regime roundels appear. When it is above 0, the attacker
        ' roundel is drawn whole at the top left and the defender's whole at the top right,
        ' mirrored. Otherwise a 130-wide sprite is split: its left 65 px are used for the attacker
        ' and its right 65 px for the defender, each scaled into a 41 by 82 box beside the central
        ' art.
        If game.Data.RuleVar(701) > 0 Then
            If game.Data.RegimeObj(game.TempCombat.AttackerRegime).RoundelIconSprite > -1 Then
                bb = BitmapStore.GetBitmap(game.Data.RegimeObj(game.TempCombat.AttackerRegime).RoundelIconSprite, 0)
                Call DrawSimple(f1, bb, 5, 5)
            End If
            ' A DefenderRegime of -1 means there is no defending regime, so no defender roundel is
            ' drawn.
            If game.TempCombat.DefenderRegime > -1 Then
                If game.Data.RegimeObj(game.TempCombat.DefenderRegime).RoundelIconSprite > -1 Then
                    l = BitmapStore.GetWidth(game.Data.RegimeObj(game.TempCombat.DefenderRegime).RoundelIconSprite, 0)
                    ' Right-aligns the roundel with a 15 px margin. Example: a width of 100 gives
                    ' l2 = 1010 - 115 = 895, so the roundel covers x 895 to 995.
                    l2 = 1010 - (l + 15)

                    roun = 5
                    tmat = New Drawing2D.Matrix
                    tmat.Scale(-1, 1)
                    ' Because the translation is prepended to the scale, a point p maps to 2*l2 +
                    ' l - p. That mirrors the span l2 to l2 + l onto itself: in the example above,
                    ' 895 lands on 995 and 995 on 895, so the flipped roundel stays in place.
                    tmat.Translate(-(2 * l2 + l), 0)
                    f1.Transform = tmat
                    bb = BitmapStore.GetBitmap(game.Data.RegimeObj(game.TempCombat.DefenderRegime).RoundelIconSprite, 0)
                    Call DrawSimple(f1, bb, l2, roun)

                    ' Later drawing must not inherit the mirror transform.
                    f1.ResetTransform()
                End If
            End If
        Else
            If game.Data.RegimeObj(game.TempCombat.AttackerRegime).RoundelIconSprite > -1 Then
                bb = BitmapStore.GetBitmap(game.Data.RegimeObj(game.TempCombat.AttackerRegime).RoundelIconSprite, 0)
                Call DrawSimplePart2(f1, bb, New Rectangle(0, 0, 65, 135), New Rectangle(349, 45, 41, 82))
            End If

            If game.TempCombat.DefenderRegime > -1 Then
                If game.Data.RegimeObj(game.TempCombat.DefenderRegime).RoundelIconSprite > -1 Then
                    bb = BitmapStore.GetBitmap(game.Data.RegimeObj(game.TempCombat.DefenderRegime).RoundelIconSprite, 0)
                    Call DrawSimplePart2(f1, bb, New Rectangle(65, 0, 65, 135), New Rectangle(619, 45, 41, 82))
                End If
            End If
        End If

        bb = BitmapStore.GetBitmap(game.COMBATART1, 0)
        Call DrawSimple(f1, bb, 362, 0)

        mt = VB.Trim(Str(game.TempCombat.CombatRound))
        textSize = f1.MeasureString(mt, game.BradatroFont1)
        ' Both the round number and the status text centre on x 502 (462 + 40 and 397 + 105), each
        ' shifted left by half its measured width.
        Call DrawTextColouredBradatro(f1, mt, game.BradatroFont1, 462 + (40 - textSize.Width / 2), 40, Color.White, False)

        mt = GetCombatDescription()
        textSize = f1.MeasureString(mt, game.BradatroFont4)
        Call DrawTextColouredBradatro(f1, mt, game.BradatroFont4, 397 + (105 - textSize.Width / 2), 75, Color.White, False)

        ' Per-side tables, with side 0 the defender and 1 the attacker, and room for 100 units a
        ' side. b2 holds unit numbers and b3 each unit's index in UList, for every unit. unrlist
        ' holds the up to 8 subformation ids of each shown unit. fulllc counts items per side,
        ' row, subformation slot and state (0 active, 1 retreated, 2 lost).
        ReDim b2(1, 99)
        ReDim b3(1, 99)
        ReDim unrlist(1, 99, 8)

        ReDim fulllc(1, 99, 8, 2)

        ' i2 and i3 end as the last row index of shown attacker and defender units. j4 and j3 end
        ' as the last index over all attacker and defender units. A value of -1 means there are
        ' none.
        i2 = -1
        i3 = -1

        j3 = -1
        j4 = -1

        For ui = 0 To game.TempCombat.UCounter
            Dim show1 As Boolean = True
            ' When RuleVar(431) is above 0, units not belonging to the regime whose turn it is
            ' start hidden. Such a unit is revealed if any of its items is visible by this round,
            ' or if the unit itself is spotted.
            If game.Data.RuleVar(431) > 0 And game.Data.UnitObj(game.TempCombat.UList(ui).UNr).Regime <> game.Data.Turn Then
                show1 = False

                For k = 0 To game.TempCombat.ICounter
                    If game.TempCombat.IList(k).IUlistNr = ui Then
                        If game.TempCombat.IList(k).IvisibleFromRound <= game.TempCombat.CombatRound Then
                            show1 = True
                        End If
                    End If
                Next
                If game.Data.UnitObj(game.TempCombat.UList(ui).UNr).Spotted = True Then show1 = True
            End If

            ' Every unit enters b2 and b3 whether shown or not, but only shown units get an
            ' unrlist row, so the counters j4 and i2 (and j3 and i3) differ when some units are
            ' hidden.
            If game.TempCombat.UList(ui).Uattacker = 1 Then
                j4 = j4 + 1
                b2(1, j4) = game.TempCombat.UList(ui).UNr
                b3(1, j4) = ui
            Else
                j3 = j3 + 1
                b2(0, j3) = game.TempCombat.UList(ui).UNr
                b3(0, j3) = ui
            End If

            If show1 = True Then
                If game.TempCombat.UList(ui).Uattacker = 1 Then
                    i2 += 1

                    unr = game.TempCombat.UList(ui).UNr
                    ' Slots start at -1 so that empty slots are skipped when drawing.
                    For sf = 0 To 7
                        unrlist(1, i2, sf) = -1
                    Next sf
                    ' Only the first 8 subformations fit. SFCount is the last index, so a unit
                    ' with SFCount 10 shows slots 0 to 7, and a unit with SFCount -1 shows none.
                    For sf = 0 To Math.Min(7, game.Data.UnitObj(unr).SFCount)
                        ident = game.Data.UnitObj(unr).SFList(sf)
                        unrlist(1, i2, sf) = ident
                    Next sf
                Else
                    i3 += 1
                    unr = game.TempCombat.UList(ui).UNr
                    For sf = 0 To 7
                        unrlist(0, i3, sf) = -1
                    Next sf
                    For sf = 0 To Math.Min(7, game.Data.UnitObj(unr).SFCount)
                        ident = game.Data.UnitObj(unr).SFList(sf)
                        unrlist(0, i3, sf) = ident
                    Next sf
                End If
            End If
        Next ui

        ' Gives each item a state t. Capitulated items count as lost (2), items neither retreated
        ' nor killed count as active (0), and the rest count as retreated (1) unless killed.
        For i = 0 To game.TempCombat.ICounter
            If game.TempCombat.IList(i).ICapitulate = True Then
                t = 2
            Else
                If game.TempCombat.IList(i).IRetreated = 0 And game.TempCombat.IList(i).IKilled = 0 Then
                    t = 0
                ElseIf (game.TempCombat.IList(i).IRetreated > 0 Or (game.TempCombat.IList(i).IRetreat > 0 And game.TempCombat.IList(i).IRetreatMode <> 2)) And game.TempCombat.IList(i).IKilled = 0 Then
                    t = 1
                ElseIf game.TempCombat.IList(i).IKilled > 0 Then
                    t = 2
                Else
                    t = 1
                End If
            End If

            ' IAttacker is used directly as the side index, and u1 bounds the row search by the
            ' count of all units on that side.
            u = game.TempCombat.IList(i).IAttacker
            If u = 0 Then u1 = j3
            If u = 1 Then u1 = j4

            Dim show As Boolean = True
            ' Item visibility under RuleVar(431) differs from the unit rule above. It looks only
            ' at the item's own visibility round and at whether its unit belongs to the regime
            ' whose turn it is; spotting is not considered.
            If game.Data.RuleVar(431) > 0 Then
                show = False
                If game.TempCombat.IList(i).IvisibleFromRound <= game.TempCombat.CombatRound Then
                    show = True
                ElseIf game.Data.UnitObj(game.TempCombat.UList(game.TempCombat.IList(i).IUlistNr).UNr).Regime = game.Data.Turn Then
                    show = True
                Else
                    show = False
                End If
            End If
            If show = True Then

                ' Finds the row whose unit number matches the item's unit, then the slot holding
                ' the item's subformation, and counts the item in that slot's state bin.
                For ui = 0 To u1
                    If b2(u, ui) = game.TempCombat.IList(i).IUnr Then
                        For sf = 0 To 7
                            If unrlist(u, ui, sf) = game.TempCombat.IList(i).ISFNr Then
                                fulllc(u, ui, sf, t) += 1
                            End If

                        Next sf
                    End If
                Next ui
            End If
        Next i

        ' Tallies per subformation type and side, used by the text table. estimated holds the
        ' quantity estimates made when Product is 6.
        ReDim killed(Game.Data.SFTypeCounter, 1)
        ReDim retreated(Game.Data.SFTypeCounter, 1)
        ReDim active(Game.Data.SFTypeCounter, 1)
        ReDim estimated(Game.Data.SFTypeCounter, 1)

        ReDim trdn(1)
        ReDim txp(1)
        ReDim tmor(1)
        ReDim tentr(1)

        ReDim tkill2(1)
        ReDim tret2(1)
        ReDim tactive2(1)
        ReDim tstat(1)
        ReDim talive(1)


        ' With Data.Product 6, each unit's subformation quantities are summed per type and side,
        ' and estimated for enemy units. A tl1.x of 3 means the exact quantity is used: for own
        ' units, before round 1, or with fog of war off. Otherwise GetReconMinusHide decides: x 2
        ' gives a randomised estimate, and any other value below 3 adds 0.
        If game.Data.Product = 6 Then
            For ui = 0 To Game.TempCombat.UCounter
                unr = Game.TempCombat.UList(ui).UNr
                If game.Data.UnitObj(unr).Regime = game.Data.Turn Or game.Data.Round < 1 Or Game.Data.FOWOn = False Then
                    tl1.x = 3
                Else
                    tl1 = game.HandyFunctionsObj.GetReconMinusHide(unr, Game.Data.Turn, False)
                End If

                For sf = 0 To Game.Data.UnitObj(unr).SFCount
                    ident = Game.Data.UnitObj(unr).SFList(sf)
                    k = Game.Data.SFObj(ident).Type
                    sqty = Game.Data.SFObj(ident).Qty


                    k4 = -1
                    k4 = Game.Data.SFObj(ident).Qty

                    If tl1.x < 3 And Game.Data.FOWOn = True And Not Game.Data.UnitObj(unr).Regime = Game.Data.Turn Then
                        If tl1.x = 2 Then
                            game.HandyFunctionsObj.RandomizeForUnit(unr, ident)

                            ' The estimate multiplies the true quantity by a factor in [tv, 2 -
                            ' tv), where tv = y / (RuleVar(56) - RuleVar(55)). Example: y of 5 and
                            ' a gap of 10 give tv 0.5 and a factor between 0.5 and 1.5, so a
                            ' quantity of 20 becomes 10 to 29. The result is never below 1.
                            tv = tl1.y / (Game.Data.RuleVar(56) - Game.Data.RuleVar(55))
                            tm = 1 - tv
                            tm2 = 2 * tm

                            Dim tmatrix As Single = VB.Rnd() * tm2 + tv

                            k4 = Int(tmatrix * k4)
                            If k4 < 1 Then k4 = 1

                            ' RandomizeForUnit is called just before Rnd. Randomize with no
                            ' argument reseeds from the system timer afterwards.
                            Randomize()
                        Else
                            k4 = 0
                        End If
                    End If

                    estimated(k, Game.TempCombat.UList(ui).Uattacker) = estimated(k, Game.TempCombat.UList(ui).Uattacker) + k4
                Next sf
            Next ui
        End If


        u = 0
        ui = 0

        tstat(0) = 0
        tstat(1) = 0

        talive(0) = 0
        talive(1) = 0

        trdn(0) = 0
        trdn(1) = 0

        txp(0) = 0
        txp(1) = 0

        tmor(0) = 0
        tmor(1) = 0

        tentr(0) = 0
        tentr(1) = 0

        tkill2(0) = 0
        tkill2(1) = 0
        tret2(0) = 0
        tret2(1) = 0

        tactive2(0) = 0
        tactive2(1) = 0

        ' ReDim gives fresh zeroed arrays on every redraw. The Start values are then rebuilt
        ' below, either from the round-0 items or from EditObj.
        ReDim StartRdn(1)
        ReDim StartXp(1)
        ReDim StartMor(1)
        ReDim StartEntr(1)

        ' Classifies every visible item again by SF type: killed first, then IRetreat above 0,
        ' else active, adding the type's PowerPts to the matching side total. Visibility here
        ' exempts items whose own unit belongs to the regime whose turn it is.
        For i = 0 To Game.TempCombat.ICounter
            u = Game.TempCombat.IList(i).IAttacker
            sf = Game.TempCombat.IList(i).ISFType

            Dim show As Boolean = True
            If game.Data.RuleVar(431) > 0 And game.Data.UnitObj(game.TempCombat.IList(i).IUnr).Regime <> game.Data.Turn Then
                show = False
                If game.TempCombat.IList(i).IvisibleFromRound <= game.TempCombat.CombatRound Then
                    show = True
                End If
            End If

            If show = True Then
                If Game.TempCombat.IList(i).IKilled > 0 Then
                    killed(sf, u) = killed(sf, u) + 1
                    tkill2(u) = tkill2(u) + Game.Data.SFTypeObj(sf).PowerPts
                ElseIf Game.TempCombat.IList(i).IRetreat > 0 Then
                    retreated(sf, u) = retreated(sf, u) + 1
                    tret2(u) = tret2(u) + Game.Data.SFTypeObj(sf).PowerPts
                Else
                    active(sf, u) = active(sf, u) + 1
                    tactive2(u) = tactive2(u) + Game.Data.SFTypeObj(sf).PowerPts
                End If

                ' Only surviving items feed the averages. At round 0 they go into the Start sums
                ' and afterwards into the current sums; talive counts them per side to serve as
                ' the divisor.
                If Game.TempCombat.IList(i).IKilled <= 0 Then
                    If Game.TempCombat.CombatRound = 0 Then
                        tstat(u) = tstat(u) + Game.Data.SFTypeObj(sf).PowerPts

                        StartRdn(u) += game.TempCombat.IList(i).IRdn
                        StartXp(u) += game.TempCombat.IList(i).IXp
                        StartMor(u) += game.TempCombat.IList(i).IMor
                        StartEntr(u) += game.TempCombat.IList(i).IEntrench

                    Else
                        trdn(u) = trdn(u) + game.TempCombat.IList(i).IRdn
                        txp(u) = txp(u) + game.TempCombat.IList(i).IXp
                        tmor(u) = tmor(u) + game.TempCombat.IList(i).IMor
                        tentr(u) = tentr(u) + game.TempCombat.IList(i).IEntrench
                    End If

                    If u = 1 Then
                        talive(1) = talive(1) + 1
                    Else
                        talive(0) = talive(0) + 1
                    End If
                End If
            End If
        Next i
        ' Floors the divisor at 1, so a side with no surviving visible items divides 0 by 1
        ' instead of by zero.
        If talive(1) < 1 Then talive(1) = 1
        If talive(0) < 1 Then talive(0) = 1

        ' At round 0 the averages are computed and saved into EditObj. On later rounds the current
        ' averages are computed and the round-0 values are read back, so the INITIAL column relies
        ' on round 0 having been drawn by this window. Example: readiness 80, 70 and 61 over three
        ' items averages 211 / 3, which Int keeps as 70.
        If Game.TempCombat.CombatRound = 0 Then
            StartRdn(0) = Int(StartRdn(0) / talive(0))
            StartXp(0) = Int(StartXp(0) / talive(0))
            StartMor(0) = Int(StartMor(0) / talive(0))
            StartEntr(0) = Int(StartEntr(0) / talive(0))

            StartRdn(1) = Int(StartRdn(1) / talive(1))
            StartXp(1) = Int(StartXp(1) / talive(1))
            StartMor(1) = Int(StartMor(1) / talive(1))
            StartEntr(1) = Int(StartEntr(1) / talive(1))

            For unr = 0 To 1
                game.EditObj.StartRdn(unr) = StartRdn(unr)
                game.EditObj.StartXp(unr) = StartXp(unr)
                game.EditObj.StartMor(unr) = StartMor(unr)
                game.EditObj.StartEntr(unr) = StartEntr(unr)
            Next unr
        Else
            trdn(0) = Int(trdn(0) / talive(0))
            txp(0) = Int(txp(0) / talive(0))
            tmor(0) = Int(tmor(0) / talive(0))
            tentr(0) = Int(tentr(0) / talive(0))
            trdn(1) = Int(trdn(1) / talive(1))
            txp(1) = Int(txp(1) / talive(1))
            tmor(1) = Int(tmor(1) / talive(1))
            tentr(1) = Int(tentr(1) / talive(1))

            For unr = 0 To 1
                StartRdn(unr) = game.EditObj.StartRdn(unr)
                StartXp(unr) = game.EditObj.StartXp(unr)
                StartMor(unr) = game.EditObj.StartMor(unr)
                StartEntr(unr) = game.EditObj.StartEntr(unr)
            Next unr
        End If

        ' Recon readout on the left, capped at RuleVar(56) and left out for intercept fire. Its
        ' tooltip rectangle spans x 150 to 287.
        If Game.Data.RuleVar(431) > 0 And Not game.TempCombat.InterceptFire Then
            j = 300
            j2 = 50
            pts = game.HandyFunctionsObj.GetEffectiveRecon(Game.Data.MapObj(0).HexObj(Game.TempCombat.TargetX, Game.TempCombat.TargetY).MaxRecon)
            If pts > CInt(Game.Data.RuleVar(56)) Then pts = CInt(Game.Data.RuleVar(56))
            mt = "Recon Points: " + pts.ToString
            Call DrawTextColouredBradatroCenter(f1, mt, game.BradatroFont4, j - 90, j2 + 11, Color.LightGray, False)
            mt = "Recon on target Hex"
            mt2 = "As long as you have less than " & CInt(Game.Data.RuleVar(56)).ToString & " Recon Points on the Hex you are attacking you'll not be sure to spot all enemy sub formations."
            Call AddMouse(New Rectangle(j - 150, j2, 137, 39), mt, mt2, -1, -1)
        End If

        ' Structural readout on the right, for a location in the target hex. u1 is the damage
        ' taken during this combat, initialStrucDam minus the present points: 100 before and 85
        ' now shows 85 (-15). Invincible location types show (Invinc.) instead. With effective
        ' recon below RuleVar(55), both the label and the tooltip hide the numbers.
        If Game.Data.RuleVar(431) > 0 And Game.Data.MapObj(0).HexObj(Game.TempCombat.TargetX, Game.TempCombat.TargetY).Location > -1 Then
            j = 900
            j2 = 50
            pts = 0
            If Game.Data.MapObj(0).HexObj(Game.TempCombat.TargetX, Game.TempCombat.TargetY).Location > -1 Then


                pts = Game.Data.LocObj(Game.Data.MapObj(0).HexObj(Game.TempCombat.TargetX, Game.TempCombat.TargetY).Location).StructuralPts

                u1 = Game.TempCombat.initialStrucDam - pts

                mt = "Structural Points: " + pts.ToString

                If Game.Data.LocTypeObj(Game.Data.LocObj(Game.Data.MapObj(0).HexObj(Game.TempCombat.TargetX, Game.TempCombat.TargetY).Location).Type).Invincible = True Then
                    mt += " (Invinc.)"
                Else
                    If u1 > 0 Then mt += " (-" + u1.ToString + ")"
                End If

                ' u is reused here as a scratch value; the side loops that used it as an index
                ' have finished.
                u = game.HandyFunctionsObj.GetEffectiveRecon(Game.Data.MapObj(0).HexObj(Game.TempCombat.TargetX, Game.TempCombat.TargetY).MaxRecon)
                If u < CInt(Game.Data.RuleVar(55)) Then
                    mt = "Structural Points: ?"
                End If


                Call DrawTextColouredBradatroCenter(f1, mt, game.BradatroFont4, j - 90, j2 + 11, Color.LightGray, False)
                mt = "Structural points of location in hex"
                mt2 = "There is a location of the type '" & Game.Data.LocTypeObj(Game.Data.LocObj(Game.Data.MapObj(0).HexObj(Game.TempCombat.TargetX, Game.TempCombat.TargetY).Location).Type).Name & "' with " & pts.ToString & " structural points of " & Game.Data.LocTypeObj(Game.Data.LocObj(Game.Data.MapObj(0).HexObj(Game.TempCombat.TargetX, Game.TempCombat.TargetY).Location).Type).StructuralPts.ToString & "." & vbNewLine & "Damage caused during combat: " & u1.ToString & "."
                If Game.Data.LocTypeObj(Game.Data.LocObj(Game.Data.MapObj(0).HexObj(Game.TempCombat.TargetX, Game.TempCombat.TargetY).Location).Type).Invincible = True Then
                    mt2 += vbNewLine & "Invincible location type. Will never lose structural points"
                End If

                u = game.HandyFunctionsObj.GetEffectiveRecon(Game.Data.MapObj(0).HexObj(Game.TempCombat.TargetX, Game.TempCombat.TargetY).MaxRecon)
                If u < CInt(Game.Data.RuleVar(55)) Then
                    mt2 = "Not enough recon points to observe structural damage"
                End If
                Call AddMouse(New Rectangle(j - 170, j2, 157, 39), mt, mt2, -1, -1)
            End If
        End If
        ' Graphical mode draws one row 37 px high per unit index, the first at y 129, with the
        ' attacker left of centre and the defender right. At most 16 rows are drawn, bounded by
        ' the larger side: j3 of 2 and j4 of 5 draw rows 0 to 5. diceoffset lifts the state labels
        ' by 10 px to leave room for the dice boxes.
        If showdetail = 0 Then
            ' hidden and supportinterceptfire make the unknown-source note appear once per side,
            ' on the first row past the last shown unit.
            Dim hidden As Boolean = False
            Dim supportinterceptfire As Boolean = False
            y = 92
            Dim diceoffset As Int32 = 0
            If game.Data.UncertaintyOn = True Then diceoffset = -10
            For i = 0 To Math.Min(15, Math.Max(j3, j4))
                y = y + 37
                If i <= i2 Then
                    Dim iAlive As Int32 = 0
                    Dim iCapitulated As Int32 = 0
                    ' iAlive counts items of this unit still fighting (not killed, broken or
                    ' capitulated), and iCapitulated counts those that gave up. Together they
                    ' decide the CAPITUL. label.
                    For k = 0 To Game.TempCombat.ICounter
                        If game.TempCombat.IList(k).IUlistNr = b3(1, i) Then
                            If Game.TempCombat.IList(k).IKilled < 1 And Game.TempCombat.IList(k).IBroken = False And game.TempCombat.IList(k).ICapitulate = False Then
                                iAlive += 1
                            End If
                            If Game.TempCombat.IList(k).ICapitulate = True Then
                                iCapitulated += 1
                            End If
                        End If
                    Next

                    ' A tl.x of 3 means exact quantities, as in the estimation loop above.
                    If Game.Data.UnitObj(Game.TempCombat.UList(b3(1, i)).UNr).Regime = Game.Data.Turn Or game.Data.Round < 1 Or Game.Data.FOWOn = False Then
                        tl.x = 3
                    Else
                        tl = game.HandyFunctionsObj.GetReconMinusHide(Game.TempCombat.UList(b3(1, i)).UNr, Game.Data.Turn, False)
                    End If


                    x = 80
                    If game.Data.RuleVar(431) < 1 Then
                        bb = game.CustomBitmapObj.DrawUnit(b2(1, i), False, Nothing, 0, 0, False, -1, -1, -1, True, -1)
                        Call DrawSimple(f1, bb, x, y)
                    Else
                        bb = game.CustomBitmapObj.DrawUnit(b2(1, i), False, Nothing, 0, 0, False, -1, -1, -1, False, -1)
                        Call DrawSimple(f1, bb, x, y)
                    End If

                    x = 10
                    ' Label chain, where the first match wins. Capitulated needs Product 6 or
                    ' later, nothing alive and at least one capitulated item. Then come still
                    ' retreating (mode 1, not yet retreated), retreated (mode 1), retreat modes 2
                    ' to 4 shown as 0 AP, panicked (mode 5 without breaking), broken, and finally
                    ' the AP state. Text is right-aligned to x 75 by subtracting its measured
                    ' width.
                    If Game.Data.Product >= 6 And Game.TempCombat.UList(b3(1, i)).URetreat > 0 And iAlive < 1 And iCapitulated > 0 Then
                        Call DrawBlockGradient(f1, x, y, 69, 37, Color.FromArgb(0, 255, 0, 0), Color.FromArgb(155, 255, 0, 0))
                        mt = "CAPITUL."
                        textSize = f1.MeasureString(mt, game.BradatroFont5)
                        Call DrawTextColoured(f1, mt, game.BradatroFont5, 75 - textSize.Width, y + 12 + diceoffset, Color.FromArgb(255, 55, 0, 0))

                    Else

                        If Game.TempCombat.UList(b3(1, i)).URetreat > 0 And Game.TempCombat.UList(b3(1, i)).URetreatMode = 1 And Game.TempCombat.UList(b3(1, i)).URetreated < 1 Then
                            Call DrawBlockGradient(f1, x, y, 69, 37, Color.FromArgb(0, 175, 255, 0), Color.FromArgb(155, 175, 255, 0))
                            mt = "RETR-ING"
                            textSize = f1.MeasureString(mt, game.BradatroFont5)
                            Call DrawTextColoured(f1, mt, game.BradatroFont5, 75 - textSize.Width, y + 12 + diceoffset, Color.FromArgb(255, 75, 75, 0))
                        ElseIf Game.TempCombat.UList(b3(1, i)).URetreat > 0 And Game.TempCombat.UList(b3(1, i)).URetreatMode = 1 Then
                            Call DrawBlockGradient(f1, x, y, 69, 37, Color.FromArgb(0, 255, 255, 0), Color.FromArgb(155, 255, 255, 0))
                            mt = "RETR-ED"
                            textSize = f1.MeasureString(mt, game.BradatroFont5)
                            Call DrawTextColoured(f1, mt, game.BradatroFont5, 75 - textSize.Width, y + 12 + diceoffset, Color.FromArgb(255, 75, 75, 0))
                            'Offmap retreat
                        ElseIf Game.TempCombat.UList(b3(1, i)).URetreat > 0 And Game.TempCombat.UList(b3(1, i)).URetreatMode >= 2 And Game.TempCombat.UList(b3(1, i)).URetreatMode < 5 Then
                            Call DrawBlockGradient(f1, x, y, 69, 37, Color.FromArgb(0, 0, 0, 0), Color.FromArgb(155, 0, 0, 0))
                            mt = "0 AP"
                            textSize = f1.MeasureString(mt, game.BradatroFont5)
                            Call DrawTextColoured(f1, mt, game.BradatroFont5, 75 - textSize.Width, y + 12 + diceoffset, Color.FromArgb(255, 98, 98, 98))
                        ElseIf Not Game.TempCombat.UList(b3(1, i)).UBreaks And Game.TempCombat.UList(b3(1, i)).URetreat > 0 And Game.TempCombat.UList(b3(1, i)).URetreatMode = 5 Then
                            Call DrawBlockGradient(f1, x, y, 69, 37, Color.FromArgb(0, 255, 128, 0), Color.FromArgb(155, 255, 128, 0))
                            mt = "PANICK."
                            textSize = f1.MeasureString(mt, game.BradatroFont5)
                            Call DrawTextColoured(f1, mt, game.BradatroFont5, 75 - textSize.Width, y + 12 + diceoffset, Color.FromArgb(255, 75, 50, 0))

                        ElseIf Game.TempCombat.UList(b3(1, i)).UBreaks Then
                            Call DrawBlockGradient(f1, x, y, 69, 37, Color.FromArgb(0, 255, 0, 0), Color.FromArgb(155, 255, 0, 0))
                            mt = "BROKEN"
                            textSize = f1.MeasureString(mt, game.BradatroFont5)
                            Call DrawTextColoured(f1, mt, game.BradatroFont5, 75 - textSize.Width, y + 12 + diceoffset, Color.FromArgb(255, 55, 0, 0))
                        ElseIf game.TempCombat.UList(b3(1, i)).UBreaks And Game.TempCombat.UList(b3(1, i)).URetreatMode = 5 Then
                            Call DrawBlockGradient(f1, x, y, 69, 37, Color.FromArgb(0, 175, 0, 0), Color.FromArgb(155, 175, 0, 0))
                            mt = "BROKEN"
                            textSize = f1.MeasureString(mt, game.BradatroFont5)
                            Call DrawTextColoured(f1, mt, game.BradatroFont5, 75 - textSize.Width, y + 12 + diceoffset, Color.FromArgb(255, 55, 0, 0))
                        ElseIf game.TempCombat.BattleEnded > 0 Then

                            Call DrawBlockGradient(f1, x, y, 69, 37, Color.FromArgb(0, 0, 255, 0), Color.FromArgb(155, 0, 255, 0))

                            If Game.TempCombat.BattleEnded > 0 Then
                                mt = Trim(Str(game.HandyFunctionsObj.GetLowestAp(Game.TempCombat.UList(b3(1, i)).UNr, False))) & "AP"
                            Else
                                mt = Trim(Str(game.HandyFunctionsObj.GetLowestAp(Game.TempCombat.UList(b3(1, i)).UNr, False) - Game.TempCombat.UList(b3(1, i)).UApSpend)) & "AP"
                            End If
                            textSize = f1.MeasureString(mt, game.BradatroFont5)
                            Call DrawTextColoured(f1, mt, game.BradatroFont5, 75 - textSize.Width, y + 12 + diceoffset, Color.FromArgb(155, 0, 100, 0))
                        Else

                            ' While the battle runs, the grey block shows the lowest AP minus what
                            ' was spent in this combat: a lowest AP of 20 with 6 spent shows 14AP.
                            Call DrawBlockGradient(f1, x, y, 69, 37, Color.FromArgb(0, 128, 128, 128), Color.FromArgb(155, 148, 148, 148))

                            If Game.TempCombat.BattleEnded > 0 Then
                                mt = Trim(Str(game.HandyFunctionsObj.GetLowestAp(Game.TempCombat.UList(b3(1, i)).UNr, False))) & "AP"
                            Else
                                mt = Trim(Str(game.HandyFunctionsObj.GetLowestAp(Game.TempCombat.UList(b3(1, i)).UNr, False) - Game.TempCombat.UList(b3(1, i)).UApSpend)) & "AP"
                            End If
                            textSize = f1.MeasureString(mt, game.BradatroFont5)
                            Call DrawTextColoured(f1, mt, game.BradatroFont5, 75 - textSize.Width, y + 12 + diceoffset, Color.FromArgb(155, 200, 200, 200))
                        End If
                    End If

                    ' With uncertainty on, two small dice boxes show the attacker's shared dice
                    ' and this unit's own dice.
                    If game.Data.UncertaintyOn = True Then
                        Call DrawBlock(f1, 38, y + 15, 16, 2, 60, 20, 20, 255)
                        Call DrawBlock(f1, 38, y + 17, 16, 16, 120, 50, 50, 255)
                        mt = Game.TempCombat.AttackerDice.ToString
                        Call DrawTextColouredBradatroCenter(f1, mt, game.BradatroFont4, 46, y + 16, Color.FromArgb(255, 255, 255, 255), False)

                        Call DrawBlock(f1, 58, y + 15, 16, 2, 60, 60, 30, 255)
                        Call DrawBlock(f1, 58, y + 17, 16, 16, 120, 120, 60, 255)
                        mt = Game.TempCombat.UList(b3(1, i)).UDice.ToString
                        Call DrawTextColouredBradatroCenter(f1, mt, game.BradatroFont4, 66, y + 16, Color.FromArgb(255, 255, 255, 255), False)
                    End If

                    ' Losses strip for the attacker, filled right to left from x 281, moving 23 px
                    ' for each slot that has losses. su records losses per slot so that the active
                    ' strip can subtract them from the estimated quantity.
                    x = 281
                    ReDim su(99)
                    Call DrawBlock(f1, 119, y, 187, 36, 0, 0, 0, 100)

                    For sf = 0 To 7
                        If unrlist(1, i, sf) > -1 Then
                            ident = unrlist(1, i, sf)
                            nRetreat = fulllc(1, i, sf, 1)
                            nLost = fulllc(1, i, sf, 2)

                            sqty = -1
                            If Game.Data.Product = 6 Then
                                sqty = Game.Data.SFObj(ident).Qty
                                If tl.x < 3 And Game.Data.FOWOn = True And Not Game.Data.UnitObj(Game.TempCombat.UList(b3(1, i)).UNr).Regime = Game.Data.Turn Then
                                    If tl.x = 2 Then
                                        game.HandyFunctionsObj.RandomizeForUnit(Game.TempCombat.UList(b3(1, i)).UNr, ident)

                                        tv = tl.y / (Game.Data.RuleVar(56) - Game.Data.RuleVar(55))

                                        tm = 1 - tv
                                        tm2 = 2 * tm

                                        Dim t5 As Single = VB.Rnd() * tm2 + tv
                                        sqty = Int(t5 * sqty)
                                        If sqty < 1 Then sqty = 1

                                        Randomize()
                                    Else
                                        sqty = 0
                                    End If
                                End If
                            End If
                            sqty = -1
                            k = GetSfNrBitmap(ident, 1)
                            If nRetreat + nLost > 0 Then
                                ' With RuleVar(492) above 0, the art-coded icon is mirrored by a
                                ' matrix that maps p to 2x + 34 - p, a flip about x + 17.
                                ' Otherwise the plain bitmap is drawn unflipped, 10 px left of x.
                                If Game.Data.RuleVar(492) > 0 Then
                                    If nRetreat + nLost > 0 Then
                                        su(sf) += nRetreat + nLost
                                        tmat = New Drawing2D.Matrix
                                        tmat.Scale(-1, 1)
                                        tmat.Translate(-(2 * x + 34 * 1), 0)
                                        f1.Transform = tmat

                                        bb = BitmapStore.GetBitmap(k, 0)
                                        Call DrawWithArtCode(f1, bb, 34 * 1, 17 * 1, Game.Data.SFObj(ident).Type, Game.Data.SFObj(ident).People, x + 4, y + 3, -1, -1)

                                        f1.ResetTransform()

                                        ' Retreated items are counted in white and lost items in
                                        ' red, under the icon.
                                        If nRetreat + nLost > 0 Then Call DrawBlockies(nRetreat, nLost, Color.FromArgb(255, 255, 255, 255), Color.FromArgb(255, 255, 0, 0), f1, x + 2, y + 25, sqty)

                                        x -= 23
                                    End If
                                Else
                                    If nRetreat + nLost > 0 Then
                                        bb = BitmapStore.GetBitmap(k, 0)
                                        Call DrawSimple(f1, bb, x - 10, y)
                                    End If
                                    If nRetreat + nLost > 0 Then Call DrawBlockies(nRetreat, nLost, Color.FromArgb(255, 255, 255, 255), Color.FromArgb(255, 255, 0, 0), f1, x + 2, y + 25, sqty)
                                    x -= 23
                                End If
                            End If
                        End If
                    Next sf
                    ' Active strip for the attacker, filled right to left from x 471 in the same
                    ' slot order.
                    x = 471
                    Call DrawBlock(f1, 307, y, 195, 36, 0, 0, 0, 50)
                    For sf = 0 To 7
                        If unrlist(1, i, sf) > -1 Then
                            ident = unrlist(1, i, sf)
                            nActive = fulllc(1, i, sf, 0)

                            sqty = -1
                            If Game.Data.Product = 6 Then
                                sqty = Game.Data.SFObj(ident).Qty
                                If tl.x < 3 And Game.Data.FOWOn = True And Not Game.Data.UnitObj(Game.TempCombat.UList(b3(1, i)).UNr).Regime = Game.Data.Turn Then
                                    If tl.x = 2 Then
                                        game.HandyFunctionsObj.RandomizeForUnit(Game.TempCombat.UList(b3(1, i)).UNr, ident)

                                        tv = tl.y / (Game.Data.RuleVar(56) - Game.Data.RuleVar(55))

                                        tm = 1 - tv
                                        tm2 = 2 * tm

                                        Dim t5 As Single = VB.Rnd() * tm2 + tv
                                        sqty = Int(t5 * sqty)
                                        If sqty < 1 Then sqty = 1

                                        Randomize()
                                    Else
                                        sqty = 0
                                    End If
                                End If
                                ' Removes this slot's losses from the estimate and floors the
                                ' result at 0, so an estimate of 12 with 5 losses leaves 7.
                                ' DrawBlockies then pads the active count up to that number when
                                ' fewer items are seen.
                                sqty -= su(sf)
                                If sqty < 0 Then sqty = 0
                            End If
                            k = GetSfNrBitmap(ident, 1)
                            If nActive > 0 Then
                                If Game.Data.RuleVar(492) > 0 Then
                                    If nActive > 0 Then
                                        tmat = New Drawing2D.Matrix
                                        tmat.Scale(-1, 1)
                                        tmat.Translate(-(2 * x + 34 * 1), 0)
                                        f1.Transform = tmat

                                        bb = BitmapStore.GetBitmap(k, 0)
                                        Call DrawWithArtCode(f1, bb, 34 * 1, 17 * 1, Game.Data.SFObj(ident).Type, Game.Data.SFObj(ident).People, x + 4, y + 3, -1, -1)

                                        f1.ResetTransform()

                                        If nActive > 0 Then Call DrawBlockies(nActive, 0, Color.White, Color.White, f1, x + 2, y + 25, sqty)

                                        x -= 23

                                    End If
                                Else

                                    If nActive > 0 Then
                                        bb = BitmapStore.GetBitmap(k, 0)
                                        Call DrawSimple(f1, bb, x - 10, y)
                                    End If
                                    If nActive > 0 Then Call DrawBlockies(nActive, 0, Color.White, Color.White, f1, x + 2, y + 25, sqty)

                                    x -= 23
                                End If
                            End If
                        End If
                    Next sf

                ElseIf i <= j4 And i > i2 And hidden = False Then
                    hidden = True
                    If Game.TempCombat.InterceptFire Then
                        mt = "Intercept Fire from Unknown source"
                    Else
                        If Game.TempCombat.CombatType = 11 Then
                            mt = "Ambush from Unknown source"
                        Else
                            mt = "Fire from Unknown source"
                        End If
                    End If
                    Call DrawTextColouredBradatro(f1, mt, game.BradatroFont4, 75, y + 4, Color.FromArgb(255, 255, 255, 255), False)
                    ' Weighs hidden attacker items (IvisibleFromRound above 999) that have fired,
                    ' grouped by reinforcement type, and names the type at Id(0) after the reverse
                    ' sort. A Counter of 0 means a single type, hence "It concerns" rather than
                    ' "It concerns mostly".
                    Dim s3 As New SimpleList
                    For j = 0 To Game.TempCombat.ICounter
                        If Game.TempCombat.IList(j).IAttacker = 1 Then
                            If Game.TempCombat.IList(j).IvisibleFromRound > 999 Then
                                unr = Game.TempCombat.IList(j).ILastAttackDone
                                If unr > 0 Then
                                    sf = Game.TempCombat.IList(j).ISFType
                                    t = Game.Data.SFTypeObj(sf).ReinforcementType
                                    If t > -1 Then
                                        s3.AddWeight(t, unr, 0, 0, 0, 0, 0, True, False, False)
                                    End If
                                End If
                            End If
                        End If
                    Next
                    If s3.Counter > -1 Then
                        s3.ReverseSortHighSpeed(False)
                        unr = s3.Id(0)
                        tmpStr2 = game.data.ReinfName(unr)
                        If s3.Counter = 0 Then
                            mt = "It concerns '" + tmpStr2 + "' fire."
                        Else
                            mt = "It concerns mostly '" + tmpStr2 + "' fire."
                        End If
                        Call DrawTextColouredBradatro(f1, mt, game.BradatroFont4, 75, y + 24, Color.FromArgb(255, 255, 255, 255), False)
                    End If
                End If
                ' Defender row, mirroring the attacker row: the unit sits at x 890 and the state
                ' block at 928, with labels left-aligned at x + 5 and gradients running the other
                ' way.
                If i <= i3 Then
                    If Game.Data.UnitObj(Game.TempCombat.UList(b3(0, i)).UNr).Regime = Game.Data.Turn Or game.Data.Round < 1 Or Game.Data.FOWOn = False Then
                        tl2.x = 3
                    Else
                        tl2 = game.HandyFunctionsObj.GetReconMinusHide(Game.TempCombat.UList(b3(0, i)).UNr, Game.Data.Turn, False)
                    End If

                    Dim iAlive As Int32 = 0
                    Dim iCapitulated As Int32 = 0
                    For k = 0 To Game.TempCombat.ICounter
                        If Game.TempCombat.IList(k).IUlistNr = b3(0, i) Then
                            If Game.TempCombat.IList(k).IKilled < 1 And Game.TempCombat.IList(k).IBroken = False And Game.TempCombat.IList(k).ICapitulate = False Then
                                iAlive += 1
                            End If
                            If Game.TempCombat.IList(k).ICapitulate = True Then
                                iCapitulated += 1
                            End If

                        End If
                    Next

                    x = 890
                    If game.Data.RuleVar(431) < 1 Then
                        bb = game.CustomBitmapObj.DrawUnit(b2(0, i), False, Nothing, 0, 0, False, -1, -1, -1, True, -1)
                        Call DrawSimple(f1, bb, x, y)
                    Else
                        bb = game.CustomBitmapObj.DrawUnit(b2(0, i), False, Nothing, 0, 0, False, -1, -1, -1, False, -1)
                        Call DrawSimple(f1, bb, x, y)
                    End If

                    x = 890 + 38

                    ' Same label chain as for the attacker, plus DESTROYED for a dead unit and
                    ' HELD once the battle has ended. While the battle runs, it shows DEF.INTCP
                    ' for a defensive-intercept unit and HOLDING otherwise.
                    If Game.Data.Product >= 6 And Game.TempCombat.UList(b3(0, i)).URetreat > 0 And iAlive < 1 And iCapitulated > 0 Then
                        Call DrawBlockGradient(f1, x, y, 69, 37, Color.FromArgb(155, 255, 0, 0), Color.FromArgb(0, 255, 0, 0))

                        mt = "CAPITUL."
                        textSize = f1.MeasureString(mt, game.BradatroFont5)
                        Call DrawTextColoured(f1, mt, game.BradatroFont5, x + 5, y + 12 + diceoffset, Color.FromArgb(255, 55, 0, 0))

                    Else
                        If Game.TempCombat.UList(b3(0, i)).URetreat > 0 And Game.TempCombat.UList(b3(0, i)).URetreatMode = 1 And Game.TempCombat.UList(b3(0, i)).URetreated < 1 Then
                            Call DrawBlockGradient(f1, x, y, 69, 37, Color.FromArgb(155, 175, 255, 0), Color.FromArgb(0, 175, 255, 0))
                            mt = "RTR-ING"
                            Call DrawTextColoured(f1, mt, game.BradatroFont5, x + 5, y + 12 + diceoffset, Color.FromArgb(255, 75, 75, 0))
                        ElseIf Game.TempCombat.UList(b3(0, i)).URetreat > 0 And Game.TempCombat.UList(b3(0, i)).URetreatMode = 1 Then
                            Call DrawBlockGradient(f1, x, y, 69, 37, Color.FromArgb(155, 255, 255, 0), Color.FromArgb(0, 255, 255, 0))
                            mt = "RETR-ED"

                            Call DrawTextColoured(f1, mt, game.BradatroFont5, x + 5, y + 12 + diceoffset, Color.FromArgb(255, 75, 75, 0))
                            'Offmap retreat
                        ElseIf Game.TempCombat.UList(b3(0, i)).URetreat > 0 And Game.TempCombat.UList(b3(0, i)).URetreatMode >= 2 And Game.TempCombat.UList(b3(0, i)).URetreatMode < 5 Then
                            Call DrawBlockGradient(f1, x, y, 69, 37, Color.FromArgb(155, 0, 0, 0), Color.FromArgb(0, 0, 0, 0))

                            mt = "OUT OF AP"

                            Call DrawTextColoured(f1, mt, game.BradatroFont5, x + 5, y + 12 + diceoffset, Color.FromArgb(255, 180, 180, 180))

                        ElseIf Not Game.TempCombat.UList(b3(0, i)).UBreaks And Game.TempCombat.UList(b3(0, i)).URetreat > 0 And Game.TempCombat.UList(b3(0, i)).URetreatMode = 5 Then
                            Call DrawBlockGradient(f1, x, y, 69, 37, Color.FromArgb(155, 255, 128, 0), Color.FromArgb(0, 255, 128, 0))
                            mt = "PANICK."

                            Call DrawTextColoured(f1, mt, game.BradatroFont5, x + 5, y + 12 + diceoffset, Color.FromArgb(255, 75, 50, 0))
                        ElseIf Game.TempCombat.UList(b3(0, i)).UBreaks Then
                            Call DrawBlockGradient(f1, x, y, 69, 37, Color.FromArgb(155, 255, 0, 0), Color.FromArgb(0, 255, 0, 0))
                            mt = "BROKEN"

                            Call DrawTextColoured(f1, mt, game.BradatroFont5, x + 5, y + 12 + diceoffset, Color.FromArgb(255, 55, 0, 0))
                        ElseIf Game.TempCombat.UList(b3(0, i)).UBreaks And Game.TempCombat.UList(b3(0, i)).URetreatMode = 5 Then
                            Call DrawBlockGradient(f1, x, y, 69, 37, Color.FromArgb(155, 175, 0, 0), Color.FromArgb(0, 175, 0, 0))
                            mt = "BROKEN"

                            Call DrawTextColoured(f1, mt, game.BradatroFont5, x + 5, y + 12 + diceoffset, Color.FromArgb(255, 55, 0, 0))
                        ElseIf Game.TempCombat.UList(b3(0, i)).UDead = 1 Then
                            Call DrawBlockGradient(f1, x, y, 69, 37, Color.FromArgb(155, 175, 0, 0), Color.FromArgb(0, 175, 0, 0))
                            mt = "DESTROYED"
                            Call DrawTextColoured(f1, mt, game.BradatroFont5, x + 5, y + 12 + diceoffset, Color.FromArgb(255, 55, 0, 0))
                        ElseIf game.TempCombat.BattleEnded > 0 Then
                            mt = "HELD"
                            Call DrawBlockGradient(f1, x, y, 69, 37, Color.FromArgb(155, 0, 255, 0), Color.FromArgb(0, 0, 255, 0))

                            Call DrawTextColoured(f1, mt, game.BradatroFont5, x + 5, y + 12 + diceoffset, Color.FromArgb(255, 255, 255, 255))
                        Else
                            If game.TempCombat.UList(b3(0, i)).UDefIntercept Then
                                mt = "DEF.INTCP"
                            Else
                                mt = "HOLDING"
                            End If
                            Call DrawBlockGradient(f1, x, y, 69, 37, Color.FromArgb(155, 128, 128, 128), Color.FromArgb(0, 128, 128, 128))

                            Call DrawTextColoured(f1, mt, game.BradatroFont5, x + 5, y + 12 + diceoffset, Color.FromArgb(255, 180, 180, 180))
                        End If
                    End If

                    ' Dice boxes in the opposite order: the unit's own dice first, then the
                    ' defender's shared dice.
                    If game.Data.UncertaintyOn = True Then
                        Call DrawBlock(f1, x + 5, y + 15, 16, 2, 60, 60, 30, 255)
                        Call DrawBlock(f1, x + 5, y + 17, 16, 16, 120, 120, 60, 255)
                        mt = Game.TempCombat.UList(b3(0, i)).UDice.ToString
                        Call DrawTextColouredBradatroCenter(f1, mt, game.BradatroFont4, x + 5 + 8, y + 16, Color.FromArgb(255, 255, 255, 255), False)


                        Call DrawBlock(f1, x + 5 + 20, y + 15, 16, 2, 20, 60, 20, 255)
                        Call DrawBlock(f1, x + 5 + 20, y + 17, 16, 16, 50, 120, 50, 255)
                        mt = Game.TempCombat.DefenderDice.ToString
                        Call DrawTextColouredBradatroCenter(f1, mt, game.BradatroFont4, x + 5 + 20 + 8, y + 16, Color.FromArgb(255, 255, 255, 255), False)
                    End If


                    ' Defender losses strip, filled left to right from x 695.
                    x = 700
                    ReDim su(99)
                    Call DrawBlock(f1, x - 2, y, 190, 36, 0, 0, 0, 100)
                    x = 695
                    For sf = 0 To 7
                        If unrlist(0, i, sf) > -1 Then
                            ident = unrlist(0, i, sf)
                            nRetreat = fulllc(0, i, sf, 1)
                            nLost = fulllc(0, i, sf, 2)

                            sqty = -1
                            If Game.Data.Product = 6 Then
                                sqty = Game.Data.SFObj(ident).Qty
                                If tl2.x < 3 And Game.Data.FOWOn = True And Not Game.Data.UnitObj(Game.TempCombat.UList(b3(0, i)).UNr).Regime = Game.Data.Turn Then
                                    If tl2.x = 2 Then
                                        game.HandyFunctionsObj.RandomizeForUnit(Game.TempCombat.UList(b3(0, i)).UNr, ident)

                                        tv = tl2.y / (Game.Data.RuleVar(56) - Game.Data.RuleVar(55))

                                        tm = 1 - tv
                                        tm2 = 2 * tm

                                        Dim t5 As Single = VB.Rnd() * tm2 + tv
                                        sqty = Int(t5 * sqty)
                                        If sqty < 1 Then sqty = 1

                                        Randomize()
                                    Else
                                        sqty = 0
                                    End If
                                End If
                            End If
                            sqty = -1
                            k = GetSfNrBitmap(ident, 0)
                            ' Here the mirroring is the other way round. With RuleVar(492) above 0
                            ' the art-coded icon is drawn as it is; otherwise the plain bitmap is
                            ' flipped about x + 21, since the matrix maps p to 2x + 42 - p.
                            If game.Data.RuleVar(492) > 0 Then
                                If nRetreat + nLost > 0 Then
                                    su(sf) += nRetreat + nLost
                                    bb = BitmapStore.GetBitmap(k, 0)
                                    Call DrawWithArtCode(f1, bb, 34 * 1, 17 * 1, Game.Data.SFObj(ident).Type, Game.Data.SFObj(ident).People, x + 1, y + 3, -1, -1)
                                    If nRetreat + nLost > 0 Then Call DrawBlockies(nRetreat, nLost, Color.FromArgb(255, 255, 255, 255), Color.FromArgb(255, 255, 0, 0), f1, x + 10, y + 25, sqty)
                                    x += 23
                                End If
                            Else

                                tmat = New Drawing2D.Matrix
                                tmat.Scale(-1, 1)
                                tmat.Translate(-(2 * x + 34 * 1 + 8 * 1), 0)
                                If nRetreat + nLost > 0 Then
                                    su(sf) += nRetreat + nLost
                                    f1.Transform = tmat
                                    If nRetreat + nLost > 0 Then
                                        bb = BitmapStore.GetBitmap(k, 0)
                                        Call DrawSimple(f1, bb, x, y)
                                    End If

                                    f1.ResetTransform()

                                    If nRetreat + nLost > 0 Then Call DrawBlockies(nRetreat, nLost, Color.FromArgb(255, 255, 255, 255), Color.FromArgb(255, 255, 0, 0), f1, x + 10, y + 25, sqty)

                                    x += 23
                                End If
                            End If
                        End If
                    Next sf

                    ' Defender active strip, filled left to right from x 510. The estimate is
                    ' reduced by the losses recorded in su, as for the attacker.
                    x = 510
                    Call DrawBlock(f1, x - 7, y, 194, 36, 0, 0, 0, 50)
                    For sf = 0 To 7
                        If unrlist(0, i, sf) > -1 Then
                            ident = unrlist(0, i, sf)
                            nActive = fulllc(0, i, sf, 0)

                            ' nLost is 0 in this strip, so the nActive + nLost tests below depend
                            ' on nActive alone.
                            nLost = 0

                            sqty = -1
                            If Game.Data.Product = 6 Then
                                sqty = Game.Data.SFObj(ident).Qty
                                If tl2.x < 3 And Game.Data.FOWOn = True And Not Game.Data.UnitObj(Game.TempCombat.UList(b3(0, i)).UNr).Regime = Game.Data.Turn Then
                                    If tl2.x = 2 Then
                                        game.HandyFunctionsObj.RandomizeForUnit(Game.TempCombat.UList(b3(0, i)).UNr, ident)

                                        tv = tl2.y / (Game.Data.RuleVar(56) - Game.Data.RuleVar(55))

                                        tm = 1 - tv
                                        tm2 = 2 * tm

                                        Dim t5 As Single = VB.Rnd() * tm2 + tv
                                        sqty = Int(t5 * sqty)
                                        If sqty < 1 Then sqty = 1

                                        Randomize()
                                    Else
                                        sqty = 0
                                    End If
                                End If
                                sqty -= su(sf)
                                If sqty < 0 Then sqty = 0
                            End If
                            k = GetSfNrBitmap(ident, 0)
                            If game.Data.RuleVar(492) > 0 Then
                                If nActive + nLost > 0 Then
                                    bb = BitmapStore.GetBitmap(k, 0)
                                    Call DrawWithArtCode(f1, bb, 34 * 1, 17 * 1, Game.Data.SFObj(ident).Type, Game.Data.SFObj(ident).People, x + 1, y + 3, -1, -1)
                                    Call DrawBlockies(nActive, 0, Color.FromArgb(255, 255, 255, 255), Color.FromArgb(255, 255, 0, 0), f1, x + 10, y + 25, sqty)
                                    x += 23
                                End If
                            Else

                                tmat = New Drawing2D.Matrix
                                tmat.Scale(-1, 1)
                                ' Flips about x + 17.5, since the matrix maps p to 2x + 35 - p.
                                tmat.Translate(-(2 * x + 34 * 1 + 1 * 1), 0)
                                If nActive + nLost > 0 Then
                                    f1.Transform = tmat

                                    If nActive > 0 Then
                                        bb = BitmapStore.GetBitmap(k, 0)
                                        Call DrawSimple(f1, bb, x, y)
                                    End If

                                    f1.ResetTransform()
                                    If nActive > 0 Then Call DrawBlockies(nActive, 0, Color.White, Color.White, f1, x + 2, y + 25, sqty)

                                    x += 23
                                End If
                            End If
                        End If
                    Next sf

                ElseIf i <= j3 And i > i3 And Not supportinterceptfire Then
                    x = 700
                    supportinterceptfire = True
                    If Game.TempCombat.UList(b3(0, i)).USupportInterceptFire Then
                        mt = "Supporting Intercept Fire from Unknown source"
                    Else
                        mt = "Fire from Unknown source"
                    End If

                    Call DrawTextColouredBradatro(f1, mt, game.BradatroFont4, x + 5, y + 4, Color.FromArgb(255, 255, 255, 255), False)
                    Dim s3 As New SimpleList
                    For j = 0 To Game.TempCombat.ICounter
                        If Game.TempCombat.IList(j).IAttacker = 0 Then
                            If Game.TempCombat.IList(j).IvisibleFromRound > 999 Then
                                unr = Game.TempCombat.IList(j).ILastAttackDone
                                If unr > 0 Then
                                    sf = Game.TempCombat.IList(j).ISFType
                                    t = Game.Data.SFTypeObj(sf).ReinforcementType
                                    If t > -1 Then
                                        s3.AddWeight(t, unr, 0, 0, 0, 0, 0, True, False, False)
                                    End If
                                End If
                            End If
                        End If
                    Next
                    If s3.Counter > -1 Then
                        s3.ReverseSortHighSpeed(False)
                        unr = s3.Id(0)
                        tmpStr2 = game.data.ReinfName(unr)
                        If s3.Counter = 0 Then
                            mt = "It concerns '" + tmpStr2 + "' fire."
                        Else
                            mt = "It concerns mostly '" + tmpStr2 + "' fire."
                        End If
                        Call DrawTextColouredBradatro(f1, mt, game.BradatroFont4, x + 5, y + 24, Color.FromArgb(255, 255, 255, 255), False)

                    End If
                End If
            Next i

            ' Separator above the bottom button row.
            Call DrawBlock(f1, 335, Hn - 50, 350, 2, game.BradatroCol4.R, game.BradatroCol4.G, game.BradatroCol4.B, game.BradatroCol4.A)


        Else
            'text summaries
            mt = "ATTACKER TOTALS"
            ' Text mode builds a fixed-width table for a courier font. Columns are padded with
            ' Space to 35, 10, 9, 8, 9 and 6 characters; a negative pad is clamped to 0, so a long
            ' value just pushes the next column along. The heading KIA/WIA/ starts at character
            ' 54, directly above the MIA/POW column.
            mt = mt + Space(39) + "KIA/WIA/"
            mt = mt + vbNewLine

            tmpStr = "SUBFORMATIONTYPE"
            u = 35 - Len(tmpStr)
            If u < 0 Then u = 0
            mt = mt + tmpStr + Space(u)

            tmpStr = "INITIAL"
            u = 10 - Len(tmpStr)
            If u < 0 Then u = 0
            mt = mt + tmpStr + Space(u)

            tmpStr = "@FRONT"
            u = 9 - Len(tmpStr)
            If u < 0 Then u = 0
            mt = mt + tmpStr + Space(u)

            tmpStr = "MIA/POW"
            u = 8 - Len(tmpStr)
            If u < 0 Then u = 0
            mt = mt + tmpStr + Space(u)

            tmpStr = "RETREAT"
            u = 9 - Len(tmpStr)
            If u < 0 Then u = 0
            mt = mt + tmpStr + Space(u)

            tmpStr = "ALIVE"
            u = 6 - Len(tmpStr)
            If u < 0 Then u = 0
            mt = mt + tmpStr + Space(u)

            mt = mt + vbNewLine

            Dim j5 As Int32 = 0
            Dim j6 As Int32 = 0
            For i = 0 To Game.Data.SFTypeCounter
                ' Counts are multiplied by the type's Ratio when it is positive. Example: a ratio
                ' of 10 with 3 active, 1 killed, 0 retreated and no estimate gives INITIAL 40,
                ' @FRONT 30, MIA/POW 10, RETREAT 0 and ALIVE 30.
                sfRatio = 1

                If game.Data.SFTypeObj(i).Ratio > 0 Then
                    sfRatio = game.Data.SFTypeObj(i).Ratio
                End If

                If active(i, 1) > 0 Or killed(i, 1) > 0 Or retreated(i, 1) > 0 Then
                    tmpStr = Game.Data.SFTypeObj(i).Name

                    ' j5 counts attacker type rows. With none, the stat table below shows ? for
                    ' the attacker.
                    j5 = j5 + 1

                    ' Names are cut to 29 characters, so at least 6 spaces of padding remain
                    ' before the next column.
                    If Len(tmpStr) > 29 Then
                        tmpStr = Left(tmpStr, 29)
                    End If

                    u = 35 - Len(tmpStr)
                    If u < 0 Then u = 0

                    mt = mt + tmpStr + Space(u)

                    k4 = 0
                    ' With Product 6, k4 is the part of the estimate not seen as items: an
                    ' estimate of 10 with 6 seen gives 4, which is added to INITIAL, @FRONT and
                    ' ALIVE. It is never negative.
                    If Game.Data.Product = 6 Then
                        If estimated(i, 1) > active(i, 1) + killed(i, 1) + retreated(i, 1) Then
                            k4 = estimated(i, 1) - (active(i, 1) + killed(i, 1) + retreated(i, 1))
                        End If
                    End If

                    tmpStr = Trim(Str(sfRatio * (k4 + active(i, 1) + killed(i, 1) + retreated(i, 1))))
                    u = 10 - Len(tmpStr)
                    If u < 0 Then u = 0

                    mt = mt + tmpStr + Space(u)

                    tmpStr = Trim(Str(sfRatio * (k4 + active(i, 1))))
                    u = 9 - Len(tmpStr)
                    If u < 0 Then u = 0

                    mt = mt + tmpStr + Space(u)

                    tmpStr = Trim(Str(sfRatio * (killed(i, 1))))
                    u = 8 - Len(tmpStr)
                    If u < 0 Then u = 0

                    mt = mt + tmpStr + Space(u)

                    tmpStr = Trim(Str(sfRatio * (retreated(i, 1))))
                    u = 9 - Len(tmpStr)
                    If u < 0 Then u = 0

                    mt = mt + tmpStr + Space(u)

                    tmpStr = Trim(Str(sfRatio * (k4 + retreated(i, 1) + active(i, 1))))
                    u = 6 - Len(tmpStr)
                    If u < 0 Then u = 0

                    mt = mt + tmpStr + Space(u)

                    mt = mt + vbNewLine

                End If
            Next i

            mt = mt + vbNewLine
            mt = mt + "DEFENDERS TOTALS"
            mt = mt + Space(38) + "KIA/WIA/"
            mt = mt + vbNewLine

            tmpStr = "SUBFORMATIONTYPE"
            u = 35 - Len(tmpStr)
            If u < 0 Then u = 0
            mt = mt + tmpStr + Space(u)

            tmpStr = "INITIAL"
            u = 10 - Len(tmpStr)
            If u < 0 Then u = 0
            mt = mt + tmpStr + Space(u)

            tmpStr = "@FRONT"
            u = 9 - Len(tmpStr)
            If u < 0 Then u = 0
            mt = mt + tmpStr + Space(u)

            tmpStr = "MIA/POW"
            u = 8 - Len(tmpStr)
            If u < 0 Then u = 0
            mt = mt + tmpStr + Space(u)

            tmpStr = "RETREAT"
            u = 9 - Len(tmpStr)
            If u < 0 Then u = 0
            mt = mt + tmpStr + Space(u)

            tmpStr = "ALIVE"
            u = 6 - Len(tmpStr)
            If u < 0 Then u = 0
            mt = mt + tmpStr + Space(u)

            mt = mt + vbNewLine

            For i = 0 To Game.Data.SFTypeCounter
                sfRatio = 1
                If game.Data.SFTypeObj(i).Ratio > 0 Then
                    sfRatio = game.Data.SFTypeObj(i).Ratio
                End If

                If active(i, 0) > 0 Or killed(i, 0) > 0 Or retreated(i, 0) > 0 Then
                    tmpStr = Game.Data.SFTypeObj(i).Name

                    If Len(tmpStr) > 29 Then
                        tmpStr = Left(tmpStr, 29)
                    End If

                    u = 35 - Len(tmpStr)
                    If u < 0 Then u = 0

                    mt = mt + tmpStr + Space(u)
                    ' j6 does for defender rows what j5 does for attacker rows.
                    j6 = j6 + 1
                    k5 = 0

                    If Game.Data.Product = 6 Then
                        If estimated(i, 0) > active(i, 0) + killed(i, 0) + retreated(i, 0) Then
                            k5 = estimated(i, 0) - (active(i, 0) + killed(i, 0) + retreated(i, 0))
                        End If
                    End If

                    tmpStr = Trim(Str(sfRatio * (k5 + active(i, 0) + killed(i, 0) + retreated(i, 0))))
                    u = 10 - Len(tmpStr)
                    If u < 0 Then u = 0

                    mt = mt + tmpStr + Space(u)

                    tmpStr = Trim(Str(sfRatio * (k5 + active(i, 0))))
                    u = 9 - Len(tmpStr)
                    If u < 0 Then u = 0

                    mt = mt + tmpStr + Space(u)

                    tmpStr = Trim(Str(sfRatio * (killed(i, 0))))
                    u = 8 - Len(tmpStr)
                    If u < 0 Then u = 0

                    mt = mt + tmpStr + Space(u)

                    tmpStr = Trim(Str(sfRatio * (retreated(i, 0))))
                    u = 9 - Len(tmpStr)
                    If u < 0 Then u = 0

                    mt = mt + tmpStr + Space(u)

                    tmpStr = Trim(Str(sfRatio * (k5 + retreated(i, 0) + active(i, 0))))
                    u = 6 - Len(tmpStr)
                    If u < 0 Then u = 0

                    mt = mt + tmpStr + Space(u)

                    mt = mt + vbNewLine

                End If
            Next i

            mt = mt + vbNewLine
            mt = mt + vbNewLine

            ' Side-by-side stat table. For each of readiness, experience, morale and entrenchment
            ' it shows the attacker's INITIAL (round-0 average) and CURRENT values, then the same
            ' for the defender.
            tmpStr = "ATTACKER"

            u = 10 - Len(tmpStr)
            If u < 0 Then u = 0

            mt = mt + Space(20) + tmpStr + Space(u)

            tmpStr = "DEFENDER"

            u = 10 - Len(tmpStr)
            If u < 0 Then u = 0

            mt = mt + Space(20) + tmpStr + Space(u + 50)

            mt = mt + vbNewLine

            tmpStr = "STAT"
            u = 20 - Len(tmpStr)
            If u < 0 Then u = 0
            mt = mt + tmpStr + Space(u)

            tmpStr = "INITIAL"
            u = 10 - Len(tmpStr)
            If u < 0 Then u = 0
            mt = mt + tmpStr + Space(u)

            tmpStr = "CURRENT"
            u = 20 - Len(tmpStr)
            If u < 0 Then u = 0
            mt = mt + tmpStr + Space(u)

            tmpStr = "INITIAL"
            u = 10 - Len(tmpStr)
            If u < 0 Then u = 0
            mt = mt + tmpStr + Space(u)

            tmpStr = "CURRENT"
            u = 10 - Len(tmpStr)
            If u < 0 Then u = 0
            mt = mt + tmpStr + Space(u)

            mt = mt + vbNewLine

            tmpStr = "Readiness"


            If Len(tmpStr) > 29 Then
                tmpStr = Left(mt, 29)
            End If

            u = 20 - Len(tmpStr)
            If u < 0 Then u = 0

            mt = mt + tmpStr + Space(u)

            ' Replaced by ? when the attacker had no visible type rows; the padding is computed
            ' from the number before that swap.
            tmpStr = Trim(Str(StartRdn(1)))
            u = 10 - Len(tmpStr)
            If u < 0 Then u = 0
            If j5 < 1 Then tmpStr = "?"
            mt = mt + tmpStr + Space(u)

            tmpStr = Trim(Str(trdn(1)))
            u = 20 - Len(tmpStr)
            If u < 0 Then u = 0
            If j5 < 1 Then tmpStr = "?"
            mt = mt + tmpStr + Space(u)

            tmpStr = Trim(Str(StartRdn(0)))
            u = 10 - Len(tmpStr)
            If u < 0 Then u = 0
            If j6 < 1 Then tmpStr = "?"
            mt = mt + tmpStr + Space(u)

            tmpStr = Trim(Str(trdn(0)))
            u = 10 - Len(tmpStr)
            If u < 0 Then u = 0
            If j6 < 1 Then tmpStr = "?"
            mt = mt + tmpStr + Space(u)

            mt = mt + vbNewLine

            tmpStr = "Experience"


            If Len(tmpStr) > 29 Then
                tmpStr = Left(mt, 29)
            End If

            u = 20 - Len(tmpStr)
            If u < 0 Then u = 0

            mt = mt + tmpStr + Space(u)

            tmpStr = Trim(Str(StartXp(1)))
            u = 10 - Len(tmpStr)
            If u < 0 Then u = 0
            If j5 < 1 Then tmpStr = "?"
            mt = mt + tmpStr + Space(u)

            tmpStr = Trim(Str(txp(1)))
            u = 20 - Len(tmpStr)
            If u < 0 Then u = 0
            If j5 < 1 Then tmpStr = "?"
            mt = mt + tmpStr + Space(u)

            tmpStr = Trim(Str(StartXp(0)))
            u = 10 - Len(tmpStr)
            If u < 0 Then u = 0
            If j6 < 1 Then tmpStr = "?"
            mt = mt + tmpStr + Space(u)

            tmpStr = Trim(Str(txp(0)))
            u = 10 - Len(tmpStr)
            If u < 0 Then u = 0
            If j6 < 1 Then tmpStr = "?"
            mt = mt + tmpStr + Space(u)

            mt = mt + vbNewLine

            tmpStr = "Morale"


            If Len(tmpStr) > 29 Then
                tmpStr = Left(mt, 29)
            End If

            u = 20 - Len(tmpStr)
            If u < 0 Then u = 0

            mt = mt + tmpStr + Space(u)

            tmpStr = Trim(Str(StartMor(1)))
            u = 10 - Len(tmpStr)
            If u < 0 Then u = 0
            If j5 < 1 Then tmpStr = "?"
            mt = mt + tmpStr + Space(u)

            tmpStr = Trim(Str(tmor(1)))
            u = 20 - Len(tmpStr)
            If u < 0 Then u = 0
            If j5 < 1 Then tmpStr = "?"
            mt = mt + tmpStr + Space(u)

            tmpStr = Trim(Str(StartMor(0)))
            u = 10 - Len(tmpStr)
            If u < 0 Then u = 0
            If j6 < 1 Then tmpStr = "?"
            mt = mt + tmpStr + Space(u)

            tmpStr = Trim(Str(tmor(0)))
            u = 10 - Len(tmpStr)
            If u < 0 Then u = 0
            If j6 < 1 Then tmpStr = "?"
            mt = mt + tmpStr + Space(u)

            mt = mt + vbNewLine

            tmpStr = "Entrenchment"


            If Len(tmpStr) > 29 Then
                tmpStr = Left(mt, 29)
            End If

            u = 20 - Len(tmpStr)
            If u < 0 Then u = 0

            mt = mt + tmpStr + Space(u)

            tmpStr = Trim(Str(StartEntr(1)))
            u = 10 - Len(tmpStr)
            If u < 0 Then u = 0
            If j5 < 1 Then tmpStr = "?"
            mt = mt + tmpStr + Space(u)

            tmpStr = Trim(Str(tentr(1)))
            u = 20 - Len(tmpStr)
            If u < 0 Then u = 0
            If j5 < 1 Then tmpStr = "?"
            mt = mt + tmpStr + Space(u)

            tmpStr = Trim(Str(StartEntr(0)))
            u = 10 - Len(tmpStr)
            If u < 0 Then u = 0
            If j6 < 1 Then tmpStr = "?"
            mt = mt + tmpStr + Space(u)

            tmpStr = Trim(Str(tentr(0)))
            u = 10 - Len(tmpStr)
            If u < 0 Then u = 0
            If j6 < 1 Then tmpStr = "?"
            mt = mt + tmpStr + Space(u)

            mt = mt + vbNewLine
            mt = mt + vbNewLine

            ' Wraps the table in the markup that DynamicArea reads: position, a courier font at
            ' size 12, a 14 px line height, and colour.
            mt = "[element][type]text[/type][pos]20,0,800,500,1[/pos][fontname]courier.ttf[/fontname][fontsize]12[/fontsize][text]" + mt + "[/text][lineheight]14[/lineheight][color]0,0,0,255][/color][/element]"

            ' No table is added in quick intercept combat, because that mode is run and ended by
            ' handleTimer without player input.
            If resolveId = 0 And Not (game.TempCombat.InterceptFire And game.EditObj.quickInterceptCombat) Then
                resolveId = AddSubPart(New DynamicArea(game, 850, 540, mt, OwnBitmap, 20 + 65, 130, False, False, True), 20 + 65, 130, 850, 540, 0)
            End If

        End If

        ' Quick intercept combat gets no buttons; handleTimer runs it and closes it.
        If game.TempCombat.InterceptFire And game.EditObj.quickInterceptCombat Then

        Else
            ' An ended battle gets OK, DETAIL, and a mode switch whose label names the other mode.
            If game.TempCombat.BattleEnded > 0 Then
                okid = AddSubPart(New TextButtonPartClass("OK", 100, "Click to return to main screen." & vbNewLine & "Or press SPACE/ESC instead.", OwnBitmap, 580, Hn - 40, False, False, 20, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0), 580, Hn - 40, 100, 20, 1)

                detailid = AddSubPart(New TextButtonPartClass("DETAIL", 100, "Click to get deepest detail level.", OwnBitmap, 460, Hn - 40, False, False, 20, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0), 460, Hn - 40, 100, 20, 1)
                If showdetail = 0 Then
                    typeid = AddSubPart(New TextButtonPartClass("TEXTUAL", 100, "Click to switch to a numerical combat overview.", OwnBitmap, 340, Hn - 40, False, False, 20, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0), 340, Hn - 40, 100, 20, 1)
                Else
                    typeid = AddSubPart(New TextButtonPartClass("GRAPHIC", 100, "Click to switch to a graphical combat overview.", OwnBitmap, 340, Hn - 40, False, False, 20, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0), 340, Hn - 40, 100, 20, 1)
                End If

            Else
                ' A running battle gets NEXT ROUND and AUTOPLAY, but only under manual control.
                ' After AUTOPLAY, or with AutoCombat on, only the timer advances rounds.
                If playBattle = False And Not game.EditObj.AutoCombat Then
                    roundId = AddSubPart(New TextButtonPartClass("NEXT ROUND", 200, "Click to initiate next Combat Round." & vbNewLine & "Or press SPACE instead.", OwnBitmap, 580 - 290, Hn - 40, False, False, 20, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0), 580 - 290, Hn - 40, 200, 20, 1)

                    playId = AddSubPart(New TextButtonPartClass("AUTOPLAY", 200, "Click to resolve the battle." & vbNewLine & "Or press ESC instead.", OwnBitmap, 580 - 70, Hn - 40, False, False, 20, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0), 580 - 70, Hn - 40, 200, 20, 1)
                End If
            End If
        End If


        ' Drawing on OwnBitmap through f1 ends here; the summary text area added below draws
        ' itself.
        f1.Dispose()

        Dim str4 As String
        ' Summary sentence for the header. The custom sentence is appended after a space when one
        ' exists, and a Nothing custom sentence is first turned into an empty string so its Length
        ' can be read. The area is added only for text longer than one character, at x 696 on the
        ' top strip.
        str4 = game.EditObj.CombatOneSentence
        If IsNothing(game.EditObj.CombatOneSentenceCustom) Then
            game.EditObj.CombatOneSentenceCustom = ""
        End If
        If game.EditObj.CombatOneSentenceCustom.Length > 0 Then
            str4 += " " + game.EditObj.CombatOneSentenceCustom
        Else
            str4 = game.EditObj.CombatOneSentence
        End If

        If str4.Length > 1 Then
            TAid = AddSubPart(New TextAreaClass2(game, 290, 3, game.BradatroFont5, str4, 15, OwnBitmap, 580 + 116, 0, False, False, 0, False, 0, 0, 0, 0, True, False, False, True, False), 580 + 116, 0, 290, 60, 0)
        End If
    End Sub


    ''' <summary>
    ''' Draws two quantities under a subformation icon: qty1 in col1 and qty2 in col2. With
    ''' CombatNumbers on they appear as numbers in outlined boxes; otherwise they appear as small
    ''' blocks. When estQty is above 0, it raises qty1 so the total reaches estQty: 3 and 1 with
    ''' estQty 7 draw 6 and 1.
    ''' </summary>
    Sub DrawBlockies(ByVal qty1 As Int32, ByVal qty2 As Int32, ByVal col1 As Color, ByVal col2 As Color, ByVal g As System.Drawing.Graphics, ByVal x As Int32, ByVal y As Int32, Optional ByVal estQty As Int32 = -1)
        Dim totwidth As Int32
        Dim xoff As Int32
        Dim tstr As String
        Dim textsize As New SizeF

        If game.EditObj.CombatNumbers = True Then
            Dim j10 As Int32 = 0
            If qty1 > 0 Then
                tstr = Trim(Str(qty1))
                textsize = g.MeasureString(tstr, game.BradatroFont11)
                totwidth += textsize.Width
            End If
            If qty2 > 0 Then
                tstr = Trim(Str(qty2))
                textsize = g.MeasureString(tstr, game.BradatroFont11)
                totwidth += textsize.Width
            End If

            ' Centres the numbers within 20 px: a total width of 12 shifts them 4 px right. Widths
            ' are measured with BradatroFont11, while the text itself is drawn in BradatroFont11b.
            If totwidth < 20 Then xoff = (20 - totwidth) / 2
            x += xoff

            If estQty > 0 And qty1 + qty2 < estQty Then
                qty1 += (estQty - (qty1 + qty2))
            End If

            If qty1 > 0 Then
                tstr = Trim(Str(qty1))
                textsize = g.MeasureString(tstr, game.BradatroFont11)
                Call DrawTextColouredBradatro(g, tstr, game.BradatroFont11b, x - 1, y - 1, col1, False)
                Call DrawRectangle(g, x - 1, y - 1, (textsize.Width + 1), textsize.Height + 0, col1.R, col1.G, col1.B, col1.A, 1)
                ' The second number starts after the first number's width plus 2 px.
                j10 = j10 + (2 + textsize.Width)
            End If
            If qty2 > 0 Then
                tstr = Trim(Str(qty2))
                textsize = g.MeasureString(tstr, game.BradatroFont11)
                Call DrawTextColouredBradatro(g, tstr, game.BradatroFont11b, x + j10 - 1, y - 1, col2, False)
                Call DrawRectangle(g, x + j10 - 1, y - 1, (textsize.Width + 1), textsize.Height + 0, col2.R, col2.G, col2.B, col2.A, 1)
            End If
        Else
            ' Block mode caps each quantity at 100, then splits it greedily into blocks of 50, 10
            ' and 1. A pair of 5 and 5 is combined into one half-and-half 10-block, and a
            ' second-colour amount of 50 or more is taken off in blocks of 10. sq1 holds each
            ' block's size and c1 its colour (1 first, 2 second, 3 both).
            Dim sq1(99) As Int32
            Dim c1(99) As Int32

            Dim co2 As Int32 = -1
            If qty1 >= 100 Then qty1 = 100
            If qty2 >= 100 Then qty2 = 100

            Do Until qty1 < 1 And qty2 < 1
                If qty1 >= 50 Then
                    co2 += 1
                    sq1(co2) = 50
                    c1(co2) = 1
                    qty1 -= 50
                ElseIf qty2 >= 50 Then
                    co2 += 1
                    sq1(co2) = 10
                    c1(co2) = 2
                    qty2 -= 10
                ElseIf qty1 >= 10 Then
                    co2 += 1
                    sq1(co2) = 10
                    c1(co2) = 1
                    qty1 -= 10
                ElseIf qty2 >= 10 Then
                    co2 += 1
                    sq1(co2) = 10
                    c1(co2) = 2
                    qty2 -= 10
                ElseIf qty1 >= 5 And qty2 >= 5 Then
                    co2 += 1
                    sq1(co2) = 10
                    c1(co2) = 3
                    qty1 -= 5
                    qty2 -= 5
                ElseIf qty1 >= 1 Then
                    co2 += 1
                    sq1(co2) = 1
                    c1(co2) = 1
                    qty1 -= 1
                ElseIf qty2 >= 1 Then
                    co2 += 1
                    sq1(co2) = 1
                    c1(co2) = 2
                    qty2 -= 1
                End If
            Loop

            Dim j21 As Int32 = 0
            Dim j31 As Int32 = 0

            Dim y21 As Int32 = 0
            Dim x2 As Int32 = -1

            Dim col3 As Int32 = 0
            Dim ptotal As Int32 = 0
            Dim k2 As Int32

            Do Until col3 > 2
                For k2 = 0 To co2
                    If (sq1(k2) = 50 And col3 = 0) Or (sq1(k2) = 10 And col3 = 1) Or (sq1(k2) = 1 And col3 = 2) Then
                        If sq1(k2) = 50 Then
                            If c1(k2) = 1 Then
                                Call DrawBlock(g, x + j21, y + y21, 5, 4, col1.R, col1.G, col1.B, col1.A)
                            End If
                            If c1(k2) = 2 Then
                                Call DrawBlock(g, x + j21, y + y21, 5, 4, col2.R, col2.G, col2.B, col2.A)
                            End If
                            j21 = j21 + 6
                            ptotal = y21 + 5
                        End If
                        If sq1(k2) = 10 Then
                            If c1(k2) = 1 Then
                                Call DrawBlock(g, x + j21, y + y21, 2, 4, col1.R, col1.G, col1.B, col1.A)
                            End If
                            If c1(k2) = 2 Then
                                Call DrawBlock(g, x + j21, y + y21, 2, 4, col2.R, col2.G, col2.B, col2.A)
                            End If
                            If c1(k2) = 3 Then
                                Call DrawBlock(g, x + j21, y + y21, 1, 4, col1.R, col1.G, col1.B, col1.A)
                                Call DrawBlock(g, x + j21 + 1, y + y21, 1, 4, col2.R, col2.G, col2.B, col2.A)
                            End If
                            j21 = j21 + 3
                            ptotal = y21 + 5
                        End If
                        If sq1(k2) = 1 Then
                            If y21 = 0 And j31 = 0 And j21 > 0 Then
                                y21 = ptotal
                                j21 = 0
                            End If
                            j31 += 1
                            If c1(k2) = 1 Then
                                Call DrawBlock(g, x + j21, y + y21, 2, 2, col1.R, col1.G, col1.B, col1.A)
                            End If
                            If c1(k2) = 2 Then
                                Call DrawBlock(g, x + j21, y + y21, 2, 2, col2.R, col2.G, col2.B, col2.A)
                            End If
                            If x2 = -1 Then x2 = j21
                            j21 = j21 + 3
                            ptotal = y21 + 3
                        End If
                        If j21 > 15 Then
                            j21 = 0
                            y21 = ptotal
                            If x2 <> -1 Then j21 = x2
                        End If
                    End If
                Next k2
                col3 += 1
            Loop
        End If
    End Sub
    ''' <summary>
    ''' Returns the symbol sprite for a subformation, with SymbolSprite2ID of its type as the
    ''' default. When the regime of the given side (att 0 defender, 1 attacker) has an
    ''' ExtraGraphicUse, the type's extra sprite with that code replaces the default. Only if the
    ''' regime has none is the subformation's people checked the same way. The last matching extra
    ''' code wins, and any other att value, or a side with regime -1, keeps the default.
    ''' </summary>
    Function GetSfNrBitmap(ByVal sfnr As Int32, ByVal att As Int32) As Int32
        Dim uType As Int32 = game.Data.SFObj(sfnr).Type
        Dim symbolSprite2ID As Int32 = game.Data.SFTypeObj(uType).SymbolSprite2ID
        Dim k2 As Int32

        Dim c As Int32 = -1
        If att = 0 Then c = game.TempCombat.DefenderRegime
        If att = 1 Then c = game.TempCombat.AttackerRegime
        If c > -1 Then
            If game.Data.RegimeObj(c).ExtraGraphicUse > -1 Then
                For k2 = 0 To Game.Data.SFTypeObj(uType).ExtraCounter
                    If game.Data.SFTypeObj(uType).ExtraCode(k2) = game.Data.RegimeObj(c).ExtraGraphicUse Then
                        symbolSprite2ID = game.Data.SFTypeObj(uType).ExtraSymbolSprite2ID(k2)
                    End If
                Next
            ElseIf game.Data.PeopleObj(game.Data.SFObj(sfnr).People).ExtraGraphicUse > -1 Then
                For k2 = 0 To Game.Data.SFTypeObj(uType).ExtraCounter
                    If game.Data.SFTypeObj(uType).ExtraCode(k2) = game.Data.PeopleObj(game.Data.SFObj(sfnr).People).ExtraGraphicUse Then
                        symbolSprite2ID = game.Data.SFTypeObj(uType).ExtraSymbolSprite2ID(k2)
                    End If
                Next
            End If
        End If
        Return symbolSprite2ID
    End Function
    ''' <summary>
    ''' Handles only ESC (27) and SPACE (32). Either key first clicks OK when that button exists. An
    ''' ended battle then clears the order state and adds command 3,11; while the battle runs, SPACE
    ''' clicks NEXT ROUND and ESC clicks AUTOPLAY. Any exception is swallowed, and the return built
    ''' so far is handed back.
    ''' </summary>
    Public Overloads Overrides Function HandleKeyup(ByVal nr As Int32) As WindowReturnClass
        Dim ret2 As New WindowReturnClass
        Try
            If nr = 27 Or nr = 32 Then
                If nr > 0 Then
                    If okid > 0 Then
                        ForwardKey = False
                        ' A key becomes a click one pixel inside the button's top-left corner,
                        ' which passes the strict bounds test in HandleMouseClick.
                        ret2 = HandleMouseClick(SubPartX(SubpartNr(okid)) + 1, SubPartY(SubpartNr(okid)) + 1, 1)
                        ret2.SetFlag(True)
                    End If
                End If

                ' When OK was clicked above, ret2 already holds that click's return, and the
                ' command added here is appended to it.
                If game.TempCombat.BattleEnded > 0 Then
                    If Not ForwardKey Then
                        game.EditObj.TempCoordList.DeActivate()

                        game.EditObj.CombatOneSentence = ""
                        game.EditObj.OrderType = 0
                        game.EditObj.TargetX = -1
                        game.EditObj.TargetY = -1
                        game.EditObj.OrderBombMode = 0

                        ret2.AddCommand(3, 11)
                        ret2.SetFlag(True)
                        Return ret2
                    End If
                Else
                    If nr = 32 Then
                        If roundId > 0 Then
                            ForwardKey = False
                            ret2 = HandleMouseClick(SubPartX(SubpartNr(roundId)) + 1, SubPartY(SubpartNr(roundId)) + 1, 1)
                            ret2.SetFlag(True)
                            Return ret2
                        End If
                    End If
                    If nr = 27 Then
                        If playId > 0 Then
                            ForwardKey = False
                            ret2 = HandleMouseClick(SubPartX(SubpartNr(playId)) + 1, SubPartY(SubpartNr(playId)) + 1, 1)
                            ret2.SetFlag(True)
                            Return ret2
                        End If
                    End If
                End If
            End If
        Catch : End Try
        Return ret2
    End Function
    ''' <summary>
    ''' Finds the sub-part under the point using strict bounds and acts on its id. dostuff has reset
    ''' the ids of removed parts to 0. A click that hits no handled part returns with the flag set
    ''' to False.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Int32, ByVal y As Int32, ByVal b As Int32) As WindowReturnClass
        Dim h As Int32
        Dim j1 As Int32
        Dim ret2 As New WindowReturnClass
        Dim ret3 As New WindowReturnClass

        If SubPartCounter > -1 Then
            For h = 0 To SubPartCounter
                If x > SubPartX(h) And x < SubPartX(h) + SubPartW(h) Then
                    If y > SubPartY(h) And y < SubPartY(h) + SubPartH(h) Then
                        Dim tWord As Int32 = SubPartID(h)
                        ' The mode toggle stores the choice in EditObj.CombatTextual so it
                        ' persists, then returns PopupValue 7 with command 5,14 instead of
                        ' redrawing here.
                        If tWord = typeid Then
                            If showdetail = 0 Then
                                showdetail = 1

                                game.EditObj.CombatTextual = True
                            Else
                                showdetail = 0
                                game.EditObj.CombatTextual = False

                            End If

                            game.EditObj.PopupValue = 7
                            ret2.AddCommand(5, 14)
                            ret2.SetFlag(True)
                            Return ret2
                        ElseIf tWord = playId Then
                            ' For AUTOPLAY, redrawing with playBattle set drops the round buttons,
                            ' and handleTimer then runs the rounds.
                            playBattle = True
                            Call dostuff()

                            ret2.SetFlag(True)
                            Return ret2

                        ElseIf tWord = roundId Then
                            ' Runs one round, then redraws. lasttime is reset so that an automatic
                            ' round waits its full 250 ms after this one.
                            Call game.TempCombat.DoRound()
                            Call dostuff()
                            lasttime = VB.DateAndTime.Now
                            ret2.SetFlag(True)
                            Return ret2

                        ElseIf tWord = detailid Then
                            game.EditObj.PopupValue = 8
                            ret2.AddCommand(5, 14)
                            ret2.SetFlag(True)
                            Return ret2
                        ElseIf tWord = resolveId Then
                            ' Forwards the click to the text table in the table's own coordinates
                            ' and flags that sub-part.
                            j1 = SubPartList(h).Click(x - SubPartX(h), y - SubPartY(h), 1)

                            SubPartFlag(h) = True
                            ret2.SetFlag(True)
                            Return ret2

                        ElseIf tWord = okid Then
                            ' EndTheBattle runs before the order state is cleared. When it returns
                            ' a command, such as a card popup or a loaded game, that return
                            ' replaces the default 6,0 one.
                            ret3 = EndTheBattle()

                            game.EditObj.TempCoordList.DeActivate()

                            game.EditObj.CombatOneSentence = ""

                            game.EditObj.OrderType = 0
                            game.EditObj.TargetX = -1
                            game.EditObj.TargetY = -1

                            SoundMod.STopEventWave()

                            ret2.AddCommand(6, 0)
                            If Not IsNothing(ret3) Then
                                ret2 = ret3
                            End If
                            ret2.SetFlag(True)
                            Return ret2

                        End If
                    End If
                End If
            Next h
            ret2.SetFlag(False)
            Return ret2
        Else
            ret2.SetFlag(False)
            Return ret2

        End If
    End Function

    ''' <summary>
    ''' Ends the combat, then plays the action card pending in EditObj.DoCardSlot, if there is one.
    ''' Cards with an area slot or with unit selection only run their pre-event and hand over to a
    ''' popup, with PopUpRefresh as the callback; other cards are played at once. The function
    ''' returns Nothing when no popup or reload is needed, and callers then keep their own return.
    ''' </summary>
    Function EndTheBattle() As WindowReturnClass
        game.TempCombat.EndBattle()
        Dim j As Int32
        Dim mt As String
        Dim i2 As Int32
        Dim genRet As New WindowReturnClass

        If game.EditObj.DoCardSlot > -1 Then
            If game.Data.ActionCardObj(game.EditObj.DoCardSlot).AreaSlot > -1 Then
                Call game.ProcessingObj.PlayCardPreEvent(game.EditObj.DoCardSlot)
                game.EditObj.AreaSlot = game.Data.ActionCardObj(game.EditObj.DoCardSlot).AreaSlot
                game.EditObj.AreaValue = game.Data.ActionCardObj(game.EditObj.DoCardSlot).AreaValue
                game.EditObj.PopupValue = 1
                genRet.AddCommand(5, 10)
                game.EditObj.MyDelegate = New EditClass.AfterPopUpRefresh(AddressOf Me.PopUpRefresh)
                genRet.SetFlag(True)
                Return genRet
            ElseIf game.Data.ActionCardObj(game.EditObj.DoCardSlot).UnitSelect = True Then
                game.ProcessingObj.PlayCardPreEvent(game.EditObj.DoCardSlot)
                game.EditObj.PopupValue = 3
                genRet.AddCommand(5, 10)
                game.EditObj.MyDelegate = New EditClass.AfterPopUpRefresh(AddressOf Me.PopUpRefresh)
                genRet.SetFlag(True)
                Return genRet
            Else

                ' Message count before the card is played, compared afterwards to see whether the
                ' card produced messages.
                Dim oldCounter As Int32 = game.data.RegimeObj(game.data.turn).messcounter
                Call game.ProcessingObj.PlayCard(game.EditObj.DoCardSlot)

                ' A non-empty LoadGame after the card means a game must be loaded now. FormRef is
                ' saved before loading and written back afterwards, with a wait cursor shown in
                ' between.
                If Len(game.Data.LoadGame) > 0 Then
                    game.FormRef.Cursor = Cursors.WaitCursor
                    Dim theForm As System.Windows.Forms.Form = game.FormRef
                    Call game.HandyFunctionsObj.LoadGameNow()
                    game.FormRef = theForm
                    game.FormRef.Cursor = Cursors.Default
                    genRet.AddCommand(3, 4)
                    Return genRet
                End If
                Dim tloc As Int32

                i2 = 0
                ' Each production slot at locations the current regime holds on the selected map
                ' is checked after the card is played, and cleared when CanProduceItem reports
                ' False. Example: two cleared slots report " 2 production lines...", because Str
                ' puts a leading space before positive numbers.
                For tloc = 0 To Game.Data.LocCounter
                    If Game.Data.MapObj(Game.EditObj.MapSelected).HexObj(Game.Data.LocObj(tloc).X, Game.Data.LocObj(tloc).Y).Regime = Game.Data.Turn Then
                        For j = 0 To 3
                            If Game.Data.LocObj(tloc).Production(j) > -1 Then
                                If game.HandyFunctionsObj.CanProduceItem(tloc, Game.Data.Turn, Game.Data.LocObj(tloc).Production(j), -1, False, True).result = False Then

                                    i2 += 1
                                    Game.Data.LocObj(tloc).Production(j) = -1
                                    Game.Data.LocObj(tloc).ProdPointRemainder(j) = 0
                                    Game.Data.LocObj(tloc).ProdPercent(j) = 0
                                End If
                            End If
                        Next j
                    End If
                Next tloc
                If i2 > 0 Then
                    mt = Str(i2) + " production lines have been cancelled due to this action card being played."

                    MsgBox(mt, MsgBoxStyle.OkOnly, "Decisive Campaigns : Ardennes")
                End If

                ' New messages open the message popup starting at the new message count.
                If game.Data.RegimeObj(game.Data.Turn).MessCounter > oldCounter Then
                    game.EditObj.PopupValue = 0
                    game.EditObj.FromMessage = game.Data.RegimeObj(game.Data.Turn).MessCounter
                    genRet.AddCommand(5, 10)
                    game.EditObj.MyDelegate = New EditClass.AfterPopUpRefresh(AddressOf Me.PopUpRefresh)
                    genRet.SetFlag(True)
                    Return genRet
                End If


            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Runs automatic rounds and closes quick intercept combats. A round runs only when the combat
    ''' is not a simulation and has not ended, and when AutoCombat, playBattle, or intercept fire
    ''' with quick intercept is on. Because And binds tighter than Or, the last condition means
    ''' intercept fire and quick intercept together.
    ''' </summary>
    Public Overrides Function handleTimer() As WindowReturnClass
        Dim dt2 As Date
        Dim ts2 As TimeSpan
        Dim ret As New WindowReturnClass


        If IsNothing(game.TempCombat) Then
            ret.SetFlag(False)
            Return ret
        Else
            If game.EditObj.CombatSim = False AndAlso game.TempCombat.BattleEnded = 0 And (game.EditObj.AutoCombat Or playBattle Or game.TempCombat.InterceptFire And game.EditObj.quickInterceptCombat) Then
                dt2 = Now()
                ts2 = dt2.Subtract(lasttime)
                ' Elapsed time counts only the milliseconds and seconds of the span, so a gap of
                ' 0.3 s gives 300 and runs a round. Quick intercept skips the wait and runs one
                ' round per tick.
                If (ts2.Milliseconds + ts2.Seconds * 1000) > 250 Or (game.TempCombat.InterceptFire And game.EditObj.quickInterceptCombat) Then
                    Call game.TempCombat.DoRound()
                    Call dostuff()

                    lasttime = VB.DateAndTime.Now
                    ret.SetFlag(True)

                    Return ret
                End If
            End If

            ' A quick intercept combat that has ended is closed here in the same way as the OK
            ' button closes it.
            If game.TempCombat.BattleEnded > 0 AndAlso game.TempCombat.InterceptFire And game.EditObj.quickInterceptCombat Then
                Dim retWr As WindowReturnClass = EndTheBattle()

                game.EditObj.TempCoordList.DeActivate()

                game.EditObj.CombatOneSentence = ""

                game.EditObj.OrderType = 0
                game.EditObj.TargetX = -1
                game.EditObj.TargetY = -1

                SoundMod.STopEventWave()

                Dim RetWr2 As New WindowReturnClass
                RetWr2.AddCommand(6, 0)
                If Not IsNothing(retWr) Then
                    RetWr2 = retWr
                End If
                RetWr2.SetFlag(True)
                Return RetWr2
            End If

            ret.SetFlag(False)
            Return ret
        End If

    End Function


    ''' <summary>
    ''' Callback after a card popup. It clears the area selection fields to -1 and repaints the
    ''' window.
    ''' </summary>
    Public Sub PopUpRefresh()
        game.EditObj.AreaSlot = -1
        game.EditObj.AreaX = -1
        game.EditObj.AreaY = -1
        game.EditObj.AreaMap = -1
        game.EditObj.AreaValue = -1

        Call dostuff()
    End Sub


End Class
