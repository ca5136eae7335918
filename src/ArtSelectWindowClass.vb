''' <summary>
''' Shows a popup where the current side picks units to bombard the target hex, with clicks toggling
''' each unit in the edit object's temporary unit list. The constructor calls SetUnits once to build
''' the candidate list UL, then View draws it. Each unit is drawn as a clickable icon whose tooltip
''' lists its land artillery subformations and average readiness, and a stack total can appear
''' beneath the grid. A click on an icon toggles that unit in the list and redraws through View,
''' while the OK button, Escape or Space all return command 6 with the flag set.
''' </summary>
Public Class ArtSelectWindowClass
    Inherits WindowClass

    Private okid As Integer
    Private cancelid As Integer
    Private oktextid As Integer
    Private Pic1Id As Integer
    Private TAid As Integer
    Private His As Integer
    Private Card As Integer
    Private Unr As Integer
    Private UL As UnitList
    ''' <summary>
    ''' Subpart ids that View removes and resets to zero on every redraw.
    ''' </summary>
    Private Air(99) As Integer

    Public Sub New(ByRef tGame As GameClass)

        MyBase.New(tGame, 680, 380, 8)
        SetUnits()
        View()
    End Sub

    Public Sub SetUnits()
        Dim co As Coordinate, u As Integer
        UL = New UnitList

        ' The loop includes UnitCounter itself and keeps only units whose Regime matches the side
        ' to move.
        For u = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(u).Regime = game.Data.Turn Then
                ' A fresh coordinate is built per unit from the target hex's x and y; its map
                ' field is not set here.
                co = New Coordinate
                co.x = game.EditObj.TargetX
                co.y = game.EditObj.TargetY
                If game.HandyFunctionsObj.CanDoArtAttack(u, co, False) = True Then
                    ' A RuleVar(899) of 1 or more acts as a minimum attack percentage, so with 50
                    ' a unit at 40 is left out; below 1 every capable unit is kept.
                    If game.Data.RuleVar(899) >= 1# Then
                        If game.HandyFunctionsObj.GetArtPercent(u, True) >= game.Data.RuleVar(899) Then
                            UL.add(u, -1, -1, -1)
                        End If

                    Else
                        UL.add(u, -1, -1, -1)
                    End If
                ElseIf game.Data.RuleVar(419) > 0.0F AndAlso game.HandyFunctionsObj.CanDoDirectAttack(u, co, False) = True Then
                    If game.Data.RuleVar(899) >= 1# Then
                        If game.HandyFunctionsObj.GetDirectPercent(u, True) >= game.Data.RuleVar(899) Then
                            UL.add(u, -1, -1, -1)
                        End If

                    Else
                        UL.add(u, -1, -1, -1)
                    End If
                End If
            End If
        Next u

    End Sub

    Public Overrides Sub HandleToolTip(ByVal x As Integer, ByVal y As Integer)
        MyBase.HandleToolTip(x, y)
        Dim cc As Integer, i As Integer


        ' Subparts are checked before mouse regions, and the first subpart with a non-empty
        ' description sets the tip and stops the search.
        If SubPartCounter > -1 Then
            For i = 0 To SubPartCounter
                If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) AndAlso y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                    SubPartList(i).DescriptInfo(x - SubPartX(i), y - SubPartY(i))
                    If SubPartList(i).Descript > "" Then
                        game.EditObj.TipButton = True
                        game.EditObj.TipTitle = ""
                        game.EditObj.TipText = SubPartList(i).Descript
                        Exit Sub
                    End If
                End If
            Next i
        End If
        ' Bounds are strict, so a point exactly on a region's edge matches nothing.
        For cc = 0 To MouseCounter
            If x > MouseRect(cc).X And x < MouseRect(cc).X + MouseRect(cc).Width AndAlso y > MouseRect(cc).Y And y < MouseRect(cc).Y + MouseRect(cc).Height Then
                ' TipButton is set only for positive data, so a region holding unit 0 still shows
                ' its title and text without it.
                If MouseData(cc) > 0 Then game.EditObj.TipButton = True
                game.EditObj.TipTitle = MouseTitle(cc)
                game.EditObj.TipText = MouseText(cc)
                Return
            End If
        Next cc
    End Sub

    Public Sub View()
        Dim gr As Graphics
        Dim i As Integer, x As Integer, y As Integer, i3 As Integer
        Dim typ As Integer, a As Integer, b As Integer


        ' Old subparts are removed first because clicks call View again, and without this each
        ' redraw would stack another OK button.
        If cancelid > 0 Then
            RemoveSubPart(cancelid)
            cancelid = 0
        End If
        If TAid > 0 Then
            RemoveSubPart(TAid)
        End If
        For i = 0 To 99
            If Air(i) > 0 Then
                RemoveSubPart(Air(i))
                Air(i) = 0
            End If
        Next i


        ClearMouse()

        NewBackGroundAndClearAll(680, 380, -1)

        gr = Graphics.FromImage(OwnBitmap)


        DrawMod.DrawMessFrame(OwnBitmap, gr, 0, 0, 680, 380, -1)

        ' The back copy is taken after the outer frame but before the inner panel is drawn, and
        ' DrawFrame uses it on the next line.
        BackBitmap = DirectCast(OwnBitmap.Clone(), Bitmap)


        DrawMod.DrawBlockGradient2(gr, 160, 80, 359, 179, game.BradatroCol1, game.BradatroCol2)
        DrawMod.DrawFrame(OwnBitmap, BackBitmap, gr, 160, 80, 360, 180, -1, -1)

        Dim s1 As SizeF, gd As String
        s1 = New SizeF
        gd = "Select/deselect artillery units"
        s1 = gr.MeasureString(gd, game.BradatroFont4)
        DrawMod.DrawTextColouredBradatro(gr, gd, game.BradatroFont4, 160 + 175.0F - s1.Width / 2.0F, 40, Color.White, False)

        gd = ""
        ' The total adds stacked artillery from the current attack to what this side has already
        ' committed on the target hex, compared against the limit in RuleVar(834).
        If game.Data.RuleVar(834) > 0.0F Then
            gd += "Stack" & Str(game.HandyFunctionsObj.CurrentAttackStackart() + game.Data.MapObj(game.EditObj.TargetMap).HexObj(game.EditObj.TargetX, game.EditObj.TargetY).BattleStackArt(game.Data.Turn)) & "/" & Str(game.Data.RuleVar(834))
        End If
        s1 = gr.MeasureString(gd, game.BradatroFont4)
        DrawMod.DrawTextColouredBradatro(gr, gd, game.BradatroFont4, 160 + 175.0F - s1.Width / 2.0F, 80 + 198, Color.White, False)


        ' Icons sit 40 pixels apart from x=180, and any x past 480 wraps back 320 and drops 40,
        ' giving eight per row: i=7 keeps x=460, i=8 becomes x=180 at y=140, i=16 goes from 820 to
        ' 500 to 180 at y=180.
        For i = 0 To UL.counter
            x = 180 + i * 40
            y = 80 + 20
            Do Until x <= 480
                x -= 320
                y += 40
            Loop

            gd = ""
            b = 0

            For i3 = 0 To game.Data.UnitObj(UL.unr(i)).SFCount
                a = DrawMod.TGame.Data.UnitObj(UL.unr(i)).SFList(i3)
                typ = DrawMod.TGame.Data.SFObj(a).Type
                ' Only subformation types with theater 0 and a positive artillery range are
                ' listed, each shown as quantity times ratio.
                If DrawMod.TGame.Data.SFTypeObj(typ).Theater = 0 And DrawMod.TGame.Data.SFTypeObj(typ).ArtRange > 0 Then
                    b += 1
                    If b > 1 Then gd += ", "
                    gd += Trim(Str(DrawMod.TGame.Data.SFObj(a).Qty * DrawMod.TGame.Data.SFTypeObj(typ).Ratio)) & "x " & DrawMod.TGame.Data.SFTypeObj(typ).Name
                End If
            Next i3

            gd += vbCrLf & "Average Readiness: " & Trim(Str(game.HandyFunctionsObj.GetAverageRdn(UL.unr(i))))

            game.CustomBitmapObj.DrawUnit(UL.unr(i), False, gr, x, y, True, -1, -1, -1, False, -1)
            ' The unit number is stored as the region's data, which HandleMouseClick reads back to
            ' toggle that unit.
            AddMouse(New Rectangle(x, y, 38, 38), game.Data.UnitObj(UL.unr(i)).Name, gd, UL.unr(i), -1)
        Next i

        ' cancelid keeps this OK button's id so HandleMouseClick can recognise it and View can
        ' remove it.
        cancelid = AddSubPart(New TextButtonPartClass("OK", 150, "Click to return to main screen.", OwnBitmap, 265, 315, False, False, 40, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0), 265, 315, 150, 40, 1)
        gr.Dispose()

    End Sub

    Public Overrides Function HandleKeyPress(ByVal nr As Integer, Optional ByVal fromTimer As Boolean = False) As WindowReturnClass
        Dim RC As New WindowReturnClass
        Try
            ' Key codes 27 and 32 are Escape and Space; the battle timer flag is set only under
            ' the product, rule and click-mode conditions below.
            If nr = 27 Or nr = 32 Then
                If game.Data.Product >= 6 And game.Data.RuleVar(701) > 0.0F And game.EditObj.useLeftRightClickMode Then
                    game.EditObj.battleTimerPopupRefreshDoesntStartIt = True
                End If
                RC.AddCommand(6, 0)
                RC.SetFlag(True)
                Return RC
            End If
        Catch
        End Try
        Return RC
    End Function

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim t As Integer, w As Integer, e As Integer
        Dim RC As New WindowReturnClass

        ' Unit regions are tested before subparts, and regions with negative data are skipped.
        For w = 0 To MouseCounter
            If MouseData(w) >= 0 AndAlso x >
                MouseRect(w).X And x < MouseRect(w).X + MouseRect(w).Width AndAlso y > MouseRect(w).Y And y < MouseRect(w).Y + MouseRect(w).Height AndAlso MouseData(w) >= 0 Then
                ' Each click flips membership: a unit not in the list is added and one already
                ' there is removed.
                If game.EditObj.TempUnitList.CheckIfPresent(MouseData(w)) = False Then
                    game.EditObj.TempUnitList.add(MouseData(w), -1, -1, -1)
                Else
                    game.EditObj.TempUnitList.remove(MouseData(w))
                End If
                ' Redraw after the toggle so the window matches the list.
                View()
                RC.SetFlag(True)
                Return RC
            End If
        Next w

        If SubPartCounter > -1 Then
            For t = 0 To SubPartCounter
                If x > SubPartX(t) And x < SubPartX(t) + SubPartW(t) AndAlso y > SubPartY(t) And y < SubPartY(t) + SubPartH(t) Then
                    e = SubPartID(t)
                    If e = cancelid Then
                        ' Unlike the key path, the OK button sets the battle timer flag with no
                        ' further conditions.
                        game.EditObj.battleTimerPopupRefreshDoesntStartIt = True
                        RC.AddCommand(6, 0)
                        RC.SetFlag(True)
                        Return RC
                    End If
                End If
            Next t

            ' A click that hits neither a unit nor the OK button returns an unflagged result.
            RC.SetFlag(False)
            Return RC
        Else
            RC.SetFlag(False)
            Return RC
        End If
    End Function
End Class
