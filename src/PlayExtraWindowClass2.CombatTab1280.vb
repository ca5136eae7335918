' Draws the combat tab's two unit panels at the right side of the window: one for the units in the
' target hex and one for the attacking units. Each panel gets a leather, gradient and frame
' background, then up to two rows of unit icons with hover areas. Each target-hex unit is first
' checked with CanWeSeeUnit for the current turn. Attacking units come from EditObj.TempUnitList
' with no such check.
Partial Public Class PlayExtraWindowClass2
    Inherits WindowClass
    Sub CombatTab1280(ByVal g As Graphics)
        Dim t As Integer
        Dim unitcounter As Integer
        Dim i As Integer
        Dim x As Integer
        Dim Temp As Integer
        Dim LandID As Integer
        Dim t2 As Single
        Dim TextSpeed As Single
        Dim NameS As String
        Dim LineAt As Integer

        Dim xco As Integer
        Dim yco As Integer
        Dim c As Integer
        Dim sz As New SizeF
        Dim pic As Integer
        Dim OK As Boolean
        Dim MyCoord As Coordinate
        Dim loc As Integer
        Dim cx As Integer
        Dim cy As Integer

        Dim Col As Integer
        Dim y2 As Integer

        Dim c2 As Integer
        ' ww is the horizontal anchor: both panels start at ww + 20 (810) and are 400 pixels wide,
        ' while the captions sit left of them.
        Dim ww As Integer = 790
        Dim y As Integer = 0
        DrawMod.DrawTextColouredBradatro(g, "TARGET", game.BradatroFont4, ww - 90, 35, Color.White, False)
        DrawMod.DrawTextColouredBradatro(g, "HEX", game.BradatroFont4, ww - 80, 55, Color.White, False)

        DrawMod.DrawTextColouredBradatro(g, "ATTACKING", game.BradatroFont4, ww - 105, 140, Color.White, False)
        DrawMod.DrawTextColouredBradatro(g, "UNITS", game.BradatroFont4, ww - 85, 160, Color.White, False)

        ' The landscape type and sprite of the target hex on the selected map decide whether the
        ' icon branch below runs.
        c2 = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.TargetX, game.EditObj.TargetY).LandscapeType
        pic = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.TargetX, game.EditObj.TargetY).SpriteNr
        Temp = -1
        unitcounter = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.TargetX, game.EditObj.TargetY).UnitCounter
        ' The loop is inclusive, so UnitCounter acts as the last index and -1 means an empty hex.
        ' Temp starts at -1, so it ends as the visible count minus one: three visible units leave
        ' 2.
        For i = 0 To unitcounter

            x = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.TargetX, game.EditObj.TargetY).UnitList(i)

            'is This a visible unit?
            If game.HandyFunctionsObj.CanWeSeeUnit(x, game.Data.Turn) > 0 Then
                Temp += 1
            End If

        Next

        ' Icons are drawn only when landscape type and sprite are valid and at least one unit is
        ' visible. Otherwise only the empty panel background is drawn.
        If c2 > -1 And pic > -1 And Temp > -1 Then
            LandID = game.Data.LandscapeTypeObj(c2).BasicPicID(pic)
            DrawMod.DrawLeather(g, ww + 20, 5, 410, 110)
            DrawMod.DrawBlockGradient2(g, ww + 20, 5, 399, 99, game.BradatroCol1, game.BradatroCol2)
            DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, ww + 20, 5, 400, 100, -1, -1)

            unitcounter = Temp
            Temp = -1

            unitcounter = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.TargetX, game.EditObj.TargetY).UnitCounter
            ' The visibility test is repeated so that Temp numbers only visible units, keeping
            ' icon slots contiguous even when hidden units sit between them.
            For i = 0 To unitcounter
                x = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.TargetX, game.EditObj.TargetY).UnitList(i)
                'is This a visible unit?
                If game.HandyFunctionsObj.CanWeSeeUnit(x, game.Data.Turn) > 0 Then
                    Temp += 1
                    ' Slots 0 to 7 fill the top row and later slots start a second row 45 pixels
                    ' lower, each slot 48 pixels wide. For example, Temp 9 gives xco 790 + 30 + 48
                    ' = 868 and yco 55.
                    If Temp <= 7 Then
                        xco = ww + 30 + Temp * 48
                        yco = 10
                    Else
                        xco = ww + 30 + (Temp - 8) * 48
                        yco = 55
                    End If

                    OK = False
                    ' OK is passed to DrawUnit as True only for the unit held in
                    ' EditObj.UnitSelected.
                    If game.EditObj.UnitSelected = x Then
                        OK = True

                    End If
                    game.CustomBitmapObj.DrawUnit(x, OK, g, xco, yco, True, -1, -1, -1, False, -1)

                    ' The 37-pixel hover area matches the icon. The selected unit gets code 0,
                    ' while others get 10000 plus their unit number, so unit 42 carries 10042.
                    If game.EditObj.UnitSelected = x Then
                        AddMouse(New Rectangle(xco, yco, 37, 37), "TARGET UNIT", "You are currently viewing this unit.", 0, -1)
                    Else
                        AddMouse(New Rectangle(xco, yco, 37, 37), "TARGET UNIT", "Click for details.", 10000 + x, -1)

                    End If

                End If

            Next
        Else
            If c2 > -1 And pic > -1 Then
                LandID = game.Data.LandscapeTypeObj(c2).BasicPicID(pic)
            End If
            DrawMod.DrawLeather(g, ww + 20, 5, 410, 110)
            DrawMod.DrawBlockGradient2(g, ww + 20, 5, 399, 99, game.BradatroCol1, game.BradatroCol2)
            DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, ww + 20, 5, 400, 100, -1, -1)

        End If

        ww = 790
        y = 0
        Temp = -1

        ' Every TempUnitList entry counts here, since no visibility test is applied to attacking
        ' units.
        unitcounter = game.EditObj.TempUnitList.counter
        For i = 0 To unitcounter
            x = game.EditObj.TempUnitList.unr(i)
            Temp += 1


        Next
        ' The attacking panel background is drawn whether or not the list is empty, 105 pixels
        ' below the target panel.
        DrawMod.DrawLeather(g, ww + 20, 110, 410, 110)
        DrawMod.DrawBlockGradient2(g, ww + 20, 110, 399, 99, game.BradatroCol1, game.BradatroCol2)

        DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, ww + 20, 110, 400, 100, -1, -1)

        If Temp > -1 Then
            unitcounter = Temp
            Temp = -1

            unitcounter = game.EditObj.TempUnitList.counter
            For i = 0 To unitcounter
                x = game.EditObj.TempUnitList.unr(i)

                Temp += 1
                ' This uses the same two-row layout as the target panel, shifted down to rows at
                ' 115 and 160.
                If Temp <= 7 Then
                    xco = ww + 30 + Temp * 48
                    yco = 115
                Else
                    xco = ww + 30 + (Temp - 8) * 48
                    yco = 160
                End If

                OK = False
                If game.EditObj.UnitSelected = x Then
                    OK = True

                End If
                game.CustomBitmapObj.DrawUnit(x, OK, g, xco, yco, True, -1, -1, -1, False, -1)

                ' The hover codes follow the target panel's rule, with the title changed to
                ' ATTACKING UNIT.
                If game.EditObj.UnitSelected = x Then
                    AddMouse(New Rectangle(xco, yco, 37, 37), "ATTACKING UNIT", "You are currently viewing this unit.", 0, -1)
                Else
                    AddMouse(New Rectangle(xco, yco, 37, 37), "ATTACKING UNIT", "Click for details.", 10000 + x, -1)

                End If

            Next

        End If
    End Sub
End Class
