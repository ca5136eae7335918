' Builds a bitmap of one action card in one of three sizes from the card's record in game.Data.
' The canvas size and background picture come from the size and the card's ColorScheme, and a
' picture is placed on top when the card has one. The card text then goes through two loops that
' replace bracketed tags with live values from game slots, temp vars, regime slots and regime,
' unit and hex names. The big and small sizes then draw the title, the cost and the wrapped body
' text. The tiny size draws only a few blocks and an optional percentage. The big card is never
' shaded, while the small and tiny cards can be darkened with a gradient.
Option Strict Off
Option Explicit On

Imports System
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Windows.Forms

Partial Public Class CustomBitmapClass

    ''' <summary>
    ''' Returns a new bitmap that is not disposed here, so the caller owns it. nr indexes
    ''' game.Data.ActionCardObj. Only size values 1 and 2 are treated specially; any other value
    ''' gets the tiny canvas and tiny background, and only size 3 gets the tiny overlay drawing.
    ''' </summary>
    Public Function DrawActionCardBradatro(ByVal nr As Integer, Optional ByVal roundnr As Integer = -1, Optional ByVal size As Integer = 1, Optional ByVal Shaded As Boolean = False, Optional ByVal Percent As Integer = 0) As System.Drawing.Bitmap
        'size:  1 = big, on main game screen
        '       2 = small
        '       3 = tiny

        'shaded means greyscale
        Dim img As Bitmap
        Dim h, w As Integer
        ' Pixel sizes per card size: 190x266 for big, 105x147 for small and 33x46 for every other
        ' value.
        If size = 1 Then
            w = 190
            h = 266
        ElseIf size = 2 Then
            w = 105
            h = 147
        Else
            w = 33
            h = 46
        End If
        ' The resolution is set to DrawMod's DPI before the Graphics object is made, so text
        ' measured and drawn on this bitmap uses the same DPI as DrawMod.
        img = New Bitmap(w, h, PixelFormat.Format32bppPArgb)
        img.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
        Dim g As Graphics
        g = Drawing.Graphics.FromImage(img)

        Dim a As Integer
        Dim b As Integer
        Dim txt As String
        Dim gamevar, txt2 As String
        Dim varnr As Integer
        Dim hisvar2 As Integer
        Dim regimevarnr As Integer
        Dim slotnr As Integer
        Dim escapeclause As Integer
        Dim col As Color
        Dim pos As Integer
        Dim textsize As SizeF
        Dim xposition As Integer
        Dim bmp As Bitmap
        Dim targettextarea As TextAreaClass
        Dim targettextarea2 As TextAreaClass

        ' Each branch picks white, so the title colour and the tiny card's colour bar are white
        ' whatever the ColorScheme.
        If game.Data.ActionCardObj(nr).ColorScheme <= 0 Then
            col = Color.White
        ElseIf game.Data.ActionCardObj(nr).ColorScheme = 1 Then
            col = Color.White
        ElseIf game.Data.ActionCardObj(nr).ColorScheme = 2 Then
            col = Color.White
        ElseIf game.Data.ActionCardObj(nr).ColorScheme = 3 Then
            col = Color.White
        ElseIf game.Data.ActionCardObj(nr).ColorScheme = 4 Then
            col = Color.White
        Else
            col = Color.White
        End If

        ' The background is chosen by size (A, B or C art) and ColorScheme 0 to 5, with scheme 0
        ' and below using the first art. Schemes above 5 reuse scheme 4's art.
        If size = 1 Then
            If game.Data.ActionCardObj(nr).ColorScheme <= 0 Then
                bmp = BitmapStore.GetBitmap(game.MARCCARD1A, 0)
                DrawMod.DrawSimple(g, bmp, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 1 Then
                bmp = BitmapStore.GetBitmap(game.MARCCARD2A, 0)
                DrawMod.DrawSimple(g, bmp, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 2 Then
                bmp = BitmapStore.GetBitmap(game.MARCCARD3A, 0)
                DrawMod.DrawSimple(g, bmp, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 3 Then
                bmp = BitmapStore.GetBitmap(game.MARCCARD4A, 0)
                DrawMod.DrawSimple(g, bmp, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 4 Then
                bmp = BitmapStore.GetBitmap(game.MARCCARD5A, 0)
                DrawMod.DrawSimple(g, bmp, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 5 Then
                bmp = BitmapStore.GetBitmap(game.MARCCARD6A, 0)
                DrawMod.DrawSimple(g, bmp, 0, 0)
            Else
                bmp = BitmapStore.GetBitmap(game.MARCCARD5A, 0)
                DrawMod.DrawSimple(g, bmp, 0, 0)
            End If
        ElseIf size = 2 Then
            If game.Data.ActionCardObj(nr).ColorScheme <= 0 Then
                bmp = BitmapStore.GetBitmap(game.MARCCARD1B, 0)
                DrawMod.DrawSimple(g, bmp, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 1 Then
                bmp = BitmapStore.GetBitmap(game.MARCCARD2B, 0)
                DrawMod.DrawSimple(g, bmp, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 2 Then
                bmp = BitmapStore.GetBitmap(game.MARCCARD3B, 0)
                DrawMod.DrawSimple(g, bmp, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 3 Then
                bmp = BitmapStore.GetBitmap(game.MARCCARD4B, 0)
                DrawMod.DrawSimple(g, bmp, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 4 Then
                bmp = BitmapStore.GetBitmap(game.MARCCARD5B, 0)
                DrawMod.DrawSimple(g, bmp, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 5 Then
                bmp = BitmapStore.GetBitmap(game.MARCCARD6B, 0)
                DrawMod.DrawSimple(g, bmp, 0, 0)
            Else
                bmp = BitmapStore.GetBitmap(game.MARCCARD5B, 0)
                DrawMod.DrawSimple(g, bmp, 0, 0)
            End If
        Else
            If game.Data.ActionCardObj(nr).ColorScheme <= 0 Then
                bmp = BitmapStore.GetBitmap(game.MARCCARD1C, 0)
                DrawMod.DrawSimple(g, bmp, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 1 Then
                bmp = BitmapStore.GetBitmap(game.MARCCARD2C, 0)
                DrawMod.DrawSimple(g, bmp, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 2 Then
                bmp = BitmapStore.GetBitmap(game.MARCCARD3C, 0)
                DrawMod.DrawSimple(g, bmp, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 3 Then
                bmp = BitmapStore.GetBitmap(game.MARCCARD4C, 0)
                DrawMod.DrawSimple(g, bmp, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 4 Then
                bmp = BitmapStore.GetBitmap(game.MARCCARD5C, 0)
                DrawMod.DrawSimple(g, bmp, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 5 Then
                bmp = BitmapStore.GetBitmap(game.MARCCARD6C, 0)
                DrawMod.DrawSimple(g, bmp, 0, 0)
            Else
                bmp = BitmapStore.GetBitmap(game.MARCCARD5C, 0)
                DrawMod.DrawSimple(g, bmp, 0, 0)
            End If
        End If

        ' A picture is drawn only when EventPicNr is set, and the tiny branch's SmallGfx and Nato
        ' choices sit inside this check too.
        If game.Data.ActionCardObj(nr).EventPicNr > -1 Then
            If size = 1 Then
                bmp = BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).EventPicNr), 0)
                DrawMod.DrawScaled(g, bmp, 8, 37, 165, 76, False)
            ElseIf size = 2 Then
                bmp = BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).EventPicNr), 0)
                DrawMod.DrawScaled(g, bmp, 4, 21, 92, 41, False)
            Else

                ' The tiny card prefers SmallGfx, then the NATO symbol, and falls back to the
                ' event picture, all drawn into the same 29x14 box.
                If game.Data.ActionCardObj(nr).SmallGfx > -1 Then
                    bmp = BitmapStore.GetBitmap(game.Data.SmallPicNr(game.Data.ActionCardObj(nr).SmallGfx), 0)
                    DrawMod.DrawScaled(g, bmp, 1, 6, 29, 14, False)
                ElseIf game.Data.ActionCardObj(nr).Nato > -1 Then
                    bmp = BitmapStore.GetBitmap(game.NATO(game.Data.ActionCardObj(nr).Nato), 0)
                    DrawMod.DrawScaled(g, bmp, 1, 6, 29, 14, False)
                Else
                    bmp = BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).EventPicNr), 0)
                    DrawMod.DrawScaled(g, bmp, 1, 6, 29, 14, False)
                End If
            End If
        End If

        '###REGIMEUNIT
        txt = game.Data.ActionCardObj(nr).Text

        'convert in gamevars
        escapeclause = 1
        ' Each pass expands at most the first pair of each tag kind and sets escapeclause again
        ' whenever anything changed. The loop therefore repeats until no complete pair is left. An
        ' opening tag without a closing tag after it is left in the text unchanged.
        Do While escapeclause = 1
            escapeclause = 0
            a = InStr(txt, "[gamevar]")
            If a > 0 Then
                b = InStr(txt, "[/gamevar]")
                If b > a And b > 0 Then
                    ' The number between the tags is taken out. For "Gold: [gamevar]12[/gamevar]",
                    ' a=7, so the number starts at 16 and b=18, giving Mid(txt,16,2)="12". With
                    ' GameSlot(12)=40, the text becomes "Gold: " + "40" + Mid(txt,28).
                    gamevar = Mid(txt, a + Len("[gamevar]"), b - (a + Len("[gamevar]")))
                    varnr = CInt(Val(gamevar))
                    ' Str puts a leading space before non-negative numbers, so Trim is needed to
                    ' keep the inserted value flush with the text around it.
                    txt2 = Trim(Str(game.Data.GameSlot(varnr)))
                    gamevar = Left(txt, a - 1) + txt2 + Mid(txt, b + Len("[/gamevar]"))
                    txt = gamevar
                    escapeclause = 1
                End If
            End If
            a = InStr(txt, "[tempvar]")
            If a > 0 Then
                b = InStr(txt, "[/tempvar]")
                If b > a And b > 0 Then
                    gamevar = Mid(txt, a + Len("[tempvar]"), b - (a + Len("[tempvar]")))
                    varnr = CInt(Val(gamevar))
                    txt2 = Trim(Str(game.Data.TempVar(varnr)))
                    gamevar = Left(txt, a - 1) + txt2 + Mid(txt, b + Len("[/tempvar]"))
                    txt = gamevar
                    escapeclause = 1
                End If
            End If
            a = InStr(txt, "[regimevar]")
            If a > 0 Then
                b = InStr(txt, "[/regimevar]")
                If b > a And b > 0 Then
                    gamevar = Mid(txt, a + Len("[regimevar]"), b - (a + Len("[regimevar]")))

                    'we now search for a comma
                    pos = InStr(gamevar, ",")
                    ' A regimevar needs a "regime,slot" pair. For "2,5", the value is
                    ' RegimeObj(2).RegimeSlot(5). Without a comma the tag is left as it is and
                    ' this pass does not count as a change.
                    If pos > 0 Then
                        txt2 = Left(gamevar, pos - 1)
                        varnr = CInt(Val(txt2))
                        txt2 = Mid(gamevar, pos + 1)
                        regimevarnr = CInt(Val(txt2))

                        txt2 = Trim(Str(game.Data.RegimeObj(varnr).RegimeSlot(regimevarnr)))
                        gamevar = Left(txt, a - 1) + txt2 + Mid(txt, b + Len("[/regimevar]"))
                        txt = gamevar
                        escapeclause = 1
                    End If
                End If
            End If
        Loop

        'now convert into ... (increases gfx compat)

        escapeclause = 1
        ' This loop runs only after every number tag has been expanded and works the same way,
        ' inserting names instead of numbers.
        Do While escapeclause = 1
            escapeclause = 0
            a = InStr(txt, "[regimename]")
            If a > 0 Then
                b = InStr(txt, "[/regimename]")
                If b > a And b > 0 Then
                    gamevar = Mid(txt, a + Len("[regimename]"), b - (a + Len("[regimename]")))
                    varnr = CInt(Val(gamevar))
                    txt2 = game.Data.RegimeObj(varnr).Name
                    gamevar = Left(txt, a - 1) + txt2 + Mid(txt, b + Len("[/regimename]"))
                    txt = gamevar
                    escapeclause = 1
                End If
            End If
            a = InStr(txt, "[unitname]")
            If a > 0 Then
                b = InStr(txt, "[/unitname]")
                If b > a And b > 0 Then
                    gamevar = Mid(txt, a + Len("[unitname]"), b - (a + Len("[unitname]")))
                    varnr = CInt(Val(gamevar))
                    txt2 = game.Data.UnitObj(varnr).Name
                    gamevar = Left(txt, a - 1) + txt2 + Mid(txt, b + Len("[/unitname]"))
                    txt = gamevar
                    escapeclause = 1
                End If
            End If
            a = InStr(txt, "[hexname]")
            If a > 0 Then
                b = InStr(txt, "[/hexname]")
                If b > a And b > 0 Then
                    gamevar = Mid(txt, a + Len("[hexname]"), b - (a + Len("[hexname]")))

                    'we now search for a comma
                    pos = InStr(gamevar, ",")
                    ' Like regimevar, a hexname needs two comma-separated numbers, and both are
                    ' passed to GetHexName. Without a comma the tag stays in the text.
                    If pos > 0 Then
                        txt2 = Left(gamevar, pos - 1)
                        varnr = CInt(Val(txt2))
                        txt2 = Mid(gamevar, pos + 1)
                        regimevarnr = CInt(Val(txt2))

                        txt2 = game.HandyFunctionsObj.GetHexName(varnr, regimevarnr, 0, False)
                        gamevar = Left(txt, a - 1) + txt2 + Mid(txt, b + Len("[/hexname]"))
                        txt = gamevar
                        escapeclause = 1
                    End If

                End If
            End If
        Loop

        '###END REGIMEUNIT

        If size = 1 Then
            textsize = New SizeF()

            gamevar = UCase(game.Data.ActionCardObj(nr).Title)
            textsize = g.MeasureString(gamevar, game.BradatroFont16)
            ' The title is centred on x=92. For example, a width of 100 gives 4+(88-50)=42.
            xposition = CInt(4.0! + (88.0! - textsize.Width / 2.0!))

            DrawMod.DrawTextColouredBradatro(g, gamevar, game.BradatroFont16, xposition, 13, col, False)

            ' PPCost -1 shows "N/A". PPCost 0 shows "FREE", unless a HisVar cost type is set, in
            ' which case that cost's quantity is shown instead. Any other value is printed as a
            ' number.
            gamevar = Trim(Str(game.Data.ActionCardObj(nr).PPCost))
            If game.Data.ActionCardObj(nr).PPCost = -1 Then gamevar = "N/A"
            If game.Data.ActionCardObj(nr).PPCost = 0 Then
                gamevar = "FREE"
                If game.Data.ActionCardObj(nr).HisVarCostType > -1 Then
                    gamevar = game.Data.ActionCardObj(nr).HisVarCostQty.ToString
                End If
            End If

            textsize = g.MeasureString(gamevar, game.BradatroFont7)
            ' The cost is centred on x=91.
            xposition = CInt(72.0! + (19.0! - textsize.Width / 2.0!))
            DrawMod.DrawTextColoured(g, gamevar, game.BradatroFont7, xposition, 109, Color.White)

            gamevar = txt
            ' The body text is painted by a TextAreaClass into its own bitmap. That bitmap is
            ' copied onto the card at the same -5,130 offset passed to the constructor, and the
            ' text area is disposed right away.
            targettextarea = New TextAreaClass(game, 200, 8, game.BradatroFont8c, "", False, gamevar, Color.Black, 0, 13, img, -5, 130, True, True, 0, True)
            bmp = targettextarea.Paint
            DrawMod.DrawSimple(g, bmp, -5, 130)
            targettextarea.Dispose()
        ElseIf size = 2 Then
            ' Small cards show the body text in upper case, after all tags have been expanded.
            txt = UCase(txt)


            textsize = New SizeF()

            gamevar = UCase(game.Data.ActionCardObj(nr).Title)
            textsize = g.MeasureString(gamevar, game.BradatroFont5)
            ' The title is centred on x=49 in the smaller font.
            xposition = CInt(3.0! + (46.0! - textsize.Width / 2.0!))
            DrawMod.DrawTextColouredBradatro(g, gamevar, game.BradatroFont5, xposition, 6, col, False)

            gamevar = Trim(Str(game.Data.ActionCardObj(nr).PPCost))
            If game.Data.ActionCardObj(nr).PPCost = -1 Then gamevar = "N/A"
            If game.Data.ActionCardObj(nr).PPCost = 0 Then
                gamevar = "FREE"
                If game.Data.ActionCardObj(nr).HisVarCostType > -1 Then
                    gamevar = game.Data.ActionCardObj(nr).HisVarCostQty.ToString
                End If
            End If
            textsize = g.MeasureString(gamevar, game.BradatroFont10)
            xposition = CInt(39.0! + (11.0! - textsize.Width / 2.0!))
            DrawMod.DrawTextColoured(g, gamevar, game.BradatroFont10, xposition, 58, Color.White)

            gamevar = txt
            ' Same approach as the big card, with a narrower area and a different font, pasted at
            ' -13,68.
            targettextarea2 = New TextAreaClass(game, 136, 6, game.BradatroFont11, "", False, gamevar, Color.Black, 0, 10, img, -13, 68, True, True, 0, True)
            bmp = targettextarea2.Paint
            DrawMod.DrawSimple(g, bmp, -13, 68)
            targettextarea2.Dispose()

            ' Shading lays a dark translucent gradient over the finished card, from alpha 100 to
            ' alpha 200.
            If Shaded = True Then DrawMod.DrawBlockGradient2(g, 0, 0, 100, 145, Color.FromArgb(100, 0, 0, 0), Color.FromArgb(200, 0, 0, 0))

        ElseIf size = 3 Then 'size = 3
            'lets draw tyny size
            DrawMod.DrawBlock(g, 3, 25, 25, 1, 0, 0, 0, 195)
            DrawMod.DrawBlock(g, 3, 29, 18, 1, 0, 0, 0, 185)
            ' A bar in the scheme colour, which is always white.
            DrawMod.DrawBlock(g, 3, 3, 16, 1, col.R, col.G, col.B, 200)

            ' The percentage is drawn only when it is positive, so 0 and negative values show
            ' nothing.
            If Percent > 0 Then
                DrawMod.DrawTextColoured(g, Trim(Str(Percent)) + "%", game.BradatroFont9, 3, 31, Color.Black)
            End If

            ' On the tiny card the gradient covers the full 33x46 canvas.
            If Shaded = True Then DrawMod.DrawBlockGradient2(g, 0, 0, 33, 46, Color.FromArgb(100, 0, 0, 0), Color.FromArgb(200, 0, 0, 0))
        End If

        ' Only the Graphics object is released; img stays alive for the caller.
        If IsNothing(g) = False Then
            g.Dispose()
            g = Nothing
        End If

        Return img

    End Function

End Class
