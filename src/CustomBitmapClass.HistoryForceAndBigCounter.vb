' Renders unit counter bitmaps for regimes: a standard counter carrying a special force type
' symbol and a force number, and a large 80 by 80 counter. Both methods start from the regime's
' cached counter image, building it on first use, or from a default sprite when the regime number
' is -1. Both draw through the g2 graphics member and dispose it before returning.
' DrawHistoryForce draws into and returns tmpbmp2, which is not declared locally, so each call
' overwrites the image a previous call returned, while DrawBigCounter allocates a fresh bitmap
' every time.
Option Strict Off
Option Explicit On
Partial Public Class CustomBitmapClass

    Function DrawHistoryForce(ByVal regnr As Integer, ByVal force As Integer, ByVal sftype As Integer, Optional ByVal overruleHis As Integer = -1) As Bitmap

        Dim i As Integer, xpos As Integer
        Dim rev As Boolean

        Dim spriteNr As Integer
        Dim xf, yf As Integer, dec As SizeF
        Dim x1, y1 As Single
        Dim r, g, b As Integer
        Dim rad As Single
        Dim tmpSpr As Integer
        Dim frc As Integer
        Dim n As Integer
        Dim hisforce() As Integer

        Dim Offset As Integer


        ' When rule variable 492 is positive and the product value is at least 6, drawing is
        ' handed entirely to DrawUnit_DC4 and nothing below runs; every zoom branch passes the
        ' same arguments, forwarding the current zoom, overruleHis, force, regnr and sftype.
        If game.Data.RuleVar(492) > 0 And game.Data.Product >= 6 Then

            If game.EditObj.Zoom = 1 Then
                Return Me.DrawUnit_DC4(-1, game.EditObj.Zoom, False, Nothing, 0, 0, False, False, overruleHis, force, regnr, sftype, False)
            ElseIf game.EditObj.Zoom = 0 Then
                Return Me.DrawUnit_DC4(-1, game.EditObj.Zoom, False, Nothing, 0, 0, False, False, overruleHis, force, regnr, sftype, False)
            Else
                Return Me.DrawUnit_DC4(-1, game.EditObj.Zoom, False, Nothing, 0, 0, False, False, overruleHis, force, regnr, sftype, False)
            End If

        End If

        dec = New SizeF
        ReDim hisforce(0)

        If game.Data.SFTypeCounter < 101 Then
            ReDim hisforce(100)
        Else
            ReDim hisforce(game.Data.SFTypeCounter)

        End If

        g2 = Graphics.FromImage(tmpbmp2)

        ' A regnr of -1 draws the default counter sprite; otherwise the regime's TempCounter is
        ' built on first use and then drawn at the origin as the base layer.
        If regnr = -1 Then
            DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTER, 0), 0, 0)
        Else

            If IsNothing(game.Data.RegimeObj(regnr).TempCounter) Then
                game.Data.RegimeObj(regnr).DoTempCounter()
            End If

            If rev = False Then
                DrawMod.DrawSimple(g2, game.Data.RegimeObj(regnr).TempCounter, 0, 0)
            Else
                DrawMod.DrawSimple(g2, game.Data.RegimeObj(regnr).TempCounterHigh, 0, 0)
            End If

        End If


        ' NEW SF COUNTER


        If force <> -9999 Then


            ' counter symbol
            If sftype > -1 Then

                ' A force of -9999 skips both symbol and number, while an sftype of -1 skips only
                ' the symbol.
                spriteNr = game.Data.SFTypeObj(sftype).SymbolSpriteID

                ' check for extra graphic code
                If regnr > -1 Then
                    If game.Data.RegimeObj(regnr).ExtraGraphicUse > -1 Then
                        ' Each ExtraCode entry from 0 to ExtraCounter inclusive is checked and the
                        ' loop does not stop on a match, so if several entries equal the regime's
                        ' ExtraGraphicUse, the last one's sprite wins.
                        For n = 0 To game.Data.SFTypeObj(sftype).ExtraCounter
                            If game.Data.SFTypeObj(sftype).ExtraCode(n) = game.Data.RegimeObj(regnr).ExtraGraphicUse Then
                                spriteNr = game.Data.SFTypeObj(sftype).ExtraSymbolSpriteID(n)
                            End If
                        Next
                    End If
                End If

                If regnr > -1 Then

                    If game.Data.RegimeObj(regnr).Mirror Then
                        ' With the matrix's default prepend order the translation applies first,
                        ' so a point x maps to 38 - x, flipping the symbol horizontally;
                        ' ResetTransform after drawing keeps the flip off the force number.
                        Dim m As New System.Drawing.Drawing2D.Matrix
                        m.Scale(-1, 1)
                            m.Translate(-38, 0)
                            g2.Transform = m

                        End If

                    ' Each colour argument is the channel divided by 256, minus one: a Red2 of 128
                    ' gives -0.5, and SymbolOverrule sets all three to 1, giving 0.
                    If game.Data.SFTypeObj(sftype).SymbolOverrule = True Then
                        x1 = 1
                        y1 = 1
                        rad = 1
                    Else
                        x1 = game.Data.RegimeObj(regnr).Red2 / 256
                        y1 = game.Data.RegimeObj(regnr).Green2 / 256
                        rad = game.Data.RegimeObj(regnr).Blue2 / 256


                    End If
                    DrawMod.Draw(g2, BitmapStore.GetBitmap(spriteNr, 0), -3, 0, -1 + x1, -1 + y1, -1 + rad, 1)
                    g2.ResetTransform()
                Else
                    ' Without a regime the symbol is drawn unmodified at the same x offset of -3.
                    DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(spriteNr, 0), -3, 0)
                End If
            End If

            ' Only forces of zero or more print a number; other negative values still get the
            ' symbol.
            If force > -1 Then
                ' force level

                If regnr > -1 Then
                    x1 = game.Data.RegimeObj(regnr).Red2
                    y1 = game.Data.RegimeObj(regnr).Green2
                    rad = game.Data.RegimeObj(regnr).Blue2
                Else
                    x1 = 255
                    y1 = 255
                    rad = 255
                End If
                r = 0 : g = 0 : b = 0
                ' The outline is white only when all three regime channels are below 128 (for
                ' example 100, 50, 20), otherwise black; with no regime the text is white on a
                ' black outline.
                If x1 < 128 And y1 < 128 And rad < 128 Then
                    r = 255 : g = 255 : b = 255
                End If

                ' Capping at 9999 keeps the number to at most four digits.
                If force > 9999 Then
                    force = 9999
                End If

                frc = force

                Dim fnt As New Font("Times New Roman", 11, FontStyle.Bold, GraphicsUnit.Pixel)
                dec = g2.MeasureString(Trim(Str(frc)), fnt)
                ' Trim drops the leading space Str adds to positive numbers, and the text is
                ' centred on x 18: a string measuring 20 pixels starts at 8.
                xf = CInt(18 - (dec.Width / 2))

                ' Four copies shifted one pixel left, right, up and down form the outline before
                ' the copy at y 23 is drawn on top in the regime colour.
                DrawMod.DrawTextColoured(g2, Trim(Str(frc)), fnt, xf - 1, 23, Color.FromArgb(255, r, b, g))
                DrawMod.DrawTextColoured(g2, Trim(Str(frc)), fnt, xf + 1, 23, Color.FromArgb(255, r, b, g))
                DrawMod.DrawTextColoured(g2, Trim(Str(frc)), fnt, xf, 22, Color.FromArgb(255, r, b, g))
                DrawMod.DrawTextColoured(g2, Trim(Str(frc)), fnt, xf, 24, Color.FromArgb(255, r, b, g))
                DrawMod.DrawTextColoured(g2, Trim(Str(frc)), fnt, xf, 23, Color.FromArgb(255, CInt(x1), CInt(y1), CInt(rad)))
                fnt.Dispose()


            End If

        Else
            ' get colour
            If regnr > -1 Then
                x1 = game.Data.RegimeObj(regnr).Red2
                y1 = game.Data.RegimeObj(regnr).Green2
                rad = game.Data.RegimeObj(regnr).Blue2
                r = 0 : g = 0 : b = 0
                If x1 < 128 And y1 < 128 And rad < 128 Then
                    r = 255 : g = 255 : b = 255
                End If
            Else
                x1 = 255
                y1 = 255
                rad = 255
            End If

        End If

        ' Disposing g2 releases only the graphics object; the returned bitmap remains usable.
        g2.Dispose()
        Return tmpbmp2

    End Function


    Function DrawBigCounter(ByVal regnr As Integer) As Bitmap


        Dim x, yf As Integer
        Dim dec As SizeF

        dec = New SizeF

        Dim tmpbmp2 As Bitmap
        Dim sft(0) As Integer

        ' This local bitmap hides the tmpbmp2 member, so every call returns a new premultiplied
        ' ARGB image cleared to transparent.
        tmpbmp2 = New Bitmap(80, 80, Imaging.PixelFormat.Format32bppPArgb)
        g2 = Graphics.FromImage(tmpbmp2)
        g2.Clear(Color.Transparent)

            If regnr = -1 Then
            DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERBIG, 0), 0, 0)
        Else

            ' The big counter image is built lazily the first time this regime needs it.
            If IsNothing(game.Data.RegimeObj(regnr).TempCounterBig) Then
                game.Data.RegimeObj(regnr).DoTempCounterBig()
            End If

            DrawMod.DrawSimple(g2, game.Data.RegimeObj(regnr).TempCounterBig, 0, 0)

        End If

        g2.Dispose()
        Return tmpbmp2


    End Function


End Class
