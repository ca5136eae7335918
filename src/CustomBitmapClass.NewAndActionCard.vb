' Builds the scratch bitmaps, graphics contexts and pixel-sized fonts the class keeps, and renders
' an action card from game.Data.ActionCardObj into a new bitmap. DrawActionCard first paints a
' background chosen by the card's color scheme, then the event picture, or on the miniature an
' icon with bars. On a full-size card it then prints the title, the PP cost and the body text.
' Before printing, it resolves bracketed tags in the body text into live slot values and names in
' two passes. Every lookup goes through the game reference stored by the constructor, and each
' call returns a fresh bitmap after disposing its own Graphics.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Drawing.Imaging
Imports System.Math
Imports System.Web

Partial Public Class CustomBitmapClass


    ''' <summary>
    ''' Stores the game reference and creates three premultiplied ARGB buffers (38x38, 76x76, 64x48)
    ''' at the DrawMod DPI; g2 draws into tmpbmp2 and g3 into tmpbmp3, while tmpbmp2b gets no
    ''' Graphics here.
    ''' </summary>
    Sub New(ByVal tgame As GameClass)
        game = tgame

        tmpbmp2 = New Bitmap(38, 38, Imaging.PixelFormat.Format32bppPArgb)
        tmpbmp2.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
        tmpbmp2b = New Bitmap(76, 76, Imaging.PixelFormat.Format32bppPArgb)
        tmpbmp2b.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
        g2 = Graphics.FromImage(tmpbmp2)

        tmpbmp3 = New Bitmap(64, 48, Imaging.PixelFormat.Format32bppPArgb)
        tmpbmp3.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
        g3 = Graphics.FromImage(tmpbmp3)


        ' Either branch yields an 11 pixel bold face from family index 1 of FontCol;
        ' GraphicsUnit.Pixel keeps all these sizes independent of the resolution set above.
        If game.IsWin10 = True Then
            stdFont1 = New System.Drawing.Font(game.FontCol.Families(1), 11, FontStyle.Bold, GraphicsUnit.Pixel)
        Else
            stdFont1 = New System.Drawing.Font(game.FontCol.Families(1), 11, FontStyle.Bold, GraphicsUnit.Pixel)
        End If
        stdFont1b = New System.Drawing.Font(game.FontCol.Families(1), 10, FontStyle.Bold, GraphicsUnit.Pixel)
        stdFont2 = New System.Drawing.Font(game.FontCol.Families(1), 9, FontStyle.Regular, GraphicsUnit.Pixel)
        Stdfont3 = New System.Drawing.Font(game.FontCol.Families(1), 16, FontStyle.Bold, GraphicsUnit.Pixel)
        Stdfont4 = New System.Drawing.Font(game.FontCol.Families(1), 14, FontStyle.Bold, GraphicsUnit.Pixel)
    End Sub

    ''' <summary>
    ''' nr indexes ActionCardObj and must be a valid index; small selects a 40x60 miniature instead
    ''' of the 300x450 card; roundnr is not read in this method.
    ''' </summary>
    Public Function DrawActionCard(ByVal nr As Integer, Optional ByVal roundnr As Integer = -1, Optional ByVal small As Boolean = False) As Bitmap
        Dim newbmp As Bitmap
        If small = False Then
            newbmp = New Bitmap(300, 450, Imaging.PixelFormat.Format32bppPArgb)
        Else
            newbmp = New Bitmap(40, 60, Imaging.PixelFormat.Format32bppPArgb)
        End If
        newbmp.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
        Dim g As Graphics
        g = Graphics.FromImage(newbmp)
        'copy background
        If small = False Then
            ' Scheme zero or below maps to CARD1, 1 to 3 map to CARD2 to CARD4, and 4 or anything
            ' higher maps to CARD5, so scheme 7 also gets CARD5.
            If game.Data.ActionCardObj(nr).ColorScheme <= 0 Then
                DrawMod.DrawSimple(g, game.CARD1, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 1 Then
                DrawMod.DrawSimple(g, game.CARD2, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 2 Then
                DrawMod.DrawSimple(g, game.CARD3, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 3 Then
                DrawMod.DrawSimple(g, game.CARD4, 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 4 Then
                DrawMod.DrawSimple(g, game.CARD5, 0, 0)
            Else
                DrawMod.DrawSimple(g, game.CARD5, 0, 0)
            End If
        Else
            ' Same scheme-to-background mapping as the full card, but stretched to the 40x60
            ' miniature.
            If game.Data.ActionCardObj(nr).ColorScheme <= 0 Then
                DrawMod.DrawScaled(g, game.CARD1, 0, 0, 40, 60, False)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 1 Then
                DrawMod.DrawScaled(g, game.CARD2, 0, 0, 40, 60, False)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 2 Then
                DrawMod.DrawScaled(g, game.CARD3, 0, 0, 40, 60, False)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 3 Then
                DrawMod.DrawScaled(g, game.CARD4, 0, 0, 40, 60, False)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 4 Then
                DrawMod.DrawScaled(g, game.CARD5, 0, 0, 40, 60, False)
            Else
                DrawMod.DrawScaled(g, game.CARD5, 0, 0, 40, 60, False)
            End If
        End If

        ' An EventPicNr of -1 means no picture, which on the miniature also skips the icon and the
        ' four bars.
        If game.Data.ActionCardObj(nr).EventPicNr > -1 Then
            If small = False Then
                ' The card's EventPicNr is an index into game.Data.EventPicNr, whose entry is the
                ' BitmapStore id; the picture is stretched into 260x194 at 17,66 and the frame is
                ' drawn afterwards at the same origin so it lies on top.
                Dim bmp As Bitmap = BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).EventPicNr), 0)
                DrawMod.DrawScaled(g, bmp, 17, 66, 260, 194, False)
                bmp = BitmapStore.GetBitmap(game.ACTIONFRAME, 0)
                DrawMod.DrawSimple(g, bmp, 17, 66)
            Else 'NATO symbol and a bar
                Dim bmp As Bitmap
                ' A NATO index above -1 takes precedence over the event picture; either image is
                ' scaled into the same 34x22 box at 3,11.
                If game.Data.ActionCardObj(nr).Nato > -1 Then
                    bmp = BitmapStore.GetBitmap(game.NATO(game.Data.ActionCardObj(nr).Nato), 0)
                    DrawMod.DrawScaled(g, bmp, 3, 11, 34, 22, False)
                Else
                    bmp = BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).EventPicNr), 0)
                    DrawMod.DrawScaled(g, bmp, 3, 11, 34, 22, False)
                End If
                ' One white bar above the icon and three black bars below it, 29, 27 and 14 pixels
                ' long at y 37, 41 and 45.
                DrawMod.DrawRectangle(g, 4, 4, 12, 1, 255, 255, 255, 255, 1)
                DrawMod.DrawRectangle(g, 4, 37, 29, 1, 0, 0, 0, 255, 1)
                DrawMod.DrawRectangle(g, 4, 41, 27, 1, 0, 0, 0, 255, 1)
                DrawMod.DrawRectangle(g, 4, 45, 14, 1, 0, 0, 0, 255, 1)
            End If
        End If
        If small = False Then
            Dim size As SizeF
            size = New SizeF
            ' The title font is picked by fit: VicFont1 if it measures under 200 pixels, else
            ' VicFont2 if that does, else VicFont3 without measuring.
            size = g.MeasureString(game.Data.ActionCardObj(nr).Title, game.VicFont1)
            If size.Width < 200 Then 'Small
                DrawMod.DrawTextVic2(g, game.Data.ActionCardObj(nr).Title, game.VicFont1, 21, 30, game.VicColor2, game.VicColor2Shade)
            Else
                size = g.MeasureString(game.Data.ActionCardObj(nr).Title, game.VicFont2)
                If size.Width < 200 Then 'Small
                    DrawMod.DrawTextVic2(g, game.Data.ActionCardObj(nr).Title, game.VicFont2, 21, 30, game.VicColor2, game.VicColor2Shade)
                Else
                    DrawMod.DrawTextVic2(g, game.Data.ActionCardObj(nr).Title, game.VicFont3, 21, 30, game.VicColor2, game.VicColor2Shade)
                End If
            End If

            'Pp cost       
            Dim tmptext As String
            ' Str puts a leading space before non-negative numbers, which Trim removes; a cost of
            ' exactly -1 prints N/A instead.
            tmptext = Trim(Str(game.Data.ActionCardObj(nr).PPCost))
            If game.Data.ActionCardObj(nr).PPCost = -1 Then tmptext = "N/A"
            DrawMod.DrawTextVic2(g, tmptext, game.VicFont1, 223, 30, game.VicColor2, game.VicColor2Shade)
            'Text
            Dim h As String
            ' h and tmptext both hold the working text; every replacement builds h and copies it
            ' into tmptext.
            h = game.Data.ActionCardObj(nr).Text
            tmptext = h

            'insert game variables instead of tags
            Dim pos1 As Integer, pos2 As Integer
            Dim tmptop As String, tmpshop As String
            Dim tmpi As Integer
            Dim Found As Integer
            Dim i As Integer, comma As Integer
            ' Each pass replaces only the first occurrence of each tag kind, and the loop repeats
            ' until a pass changes nothing, so "[gamevar]3[/gamevar] and [gamevar]3[/gamevar]"
            ' takes two passes to become two copies of GameSlot(3).
            Found = 1
            While Found = 1
                Found = 0

                'unit or other game vars
                pos1 = InStr(tmptext, "[gamevar]")
                If pos1 > 0 Then
                    pos2 = InStr(tmptext, "[/gamevar]")
                    ' Only the first opening tag is examined, so when its closing tag is missing
                    ' or comes earlier, that tag and any later tags of the same kind stay in the
                    ' text and Found stays 0.
                    If pos2 > pos1 And pos2 > 0 Then
                        tmptop = Mid(tmptext, pos1 + Len("[gamevar]"), pos2 - (pos1 + Len("[gamevar]")))
                        ' Val reads leading digits only, so empty or non-numeric content selects
                        ' slot 0.
                        i = Val(tmptop)
                        tmpshop = Trim(Str(game.Data.GameSlot(i)))
                        h = Left(tmptext, pos1 - 1) & tmpshop & Mid(tmptext, pos2 + Len("[/gamevar]"))
                        tmptext = h
                        Found = 1
                    End If
                End If
                'temporary vars
                pos1 = InStr(tmptext, "[tempvar]")
                If pos1 > 0 Then
                    pos2 = InStr(tmptext, "[/tempvar]")
                    If pos2 > pos1 And pos2 > 0 Then
                        tmptop = Mid(tmptext, pos1 + Len("[tempvar]"), pos2 - (pos1 + Len("[tempvar]")))
                        i = Val(tmptop)
                        tmpshop = Trim(Str(game.Data.TempVar(i)))
                        h = Left(tmptext, pos1 - 1) & tmpshop & Mid(tmptext, pos2 + Len("[/tempvar]"))
                        tmptext = h
                        Found = 1
                    End If
                End If
                'regime vars
                pos1 = InStr(tmptext, "[regimevar]")
                If pos1 > 0 Then
                    pos2 = InStr(tmptext, "[/regimevar]")
                    If pos2 > pos1 And pos2 > 0 Then
                        tmptop = Mid(tmptext, pos1 + Len("[regimevar]"), pos2 - (pos1 + Len("[regimevar]")))
                        ' Content must be "regime,slot", for example "[regimevar]2,5[/regimevar]"
                        ' becomes RegimeObj(2).RegimeSlot(5); without a comma the tag is left
                        ' untouched.
                        comma = InStr(tmptop, ",")
                        If comma > 0 Then
                            tmpshop = Left(tmptop, comma - 1)
                            i = Val(tmpshop)
                            tmpshop = Mid(tmptop, comma + 1)
                            tmpi = Val(tmpshop)
                            tmpshop = Trim(Str(game.Data.RegimeObj(i).RegimeSlot(tmpi)))
                            h = Left(tmptext, pos1 - 1) & tmpshop & Mid(tmptext, pos2 + Len("[/regimevar]"))
                            tmptext = h
                            Found = 1
                        End If
                    End If
                End If
            End While

            'second run to add names
            Found = 1
            While Found = 1
                Found = 0
                'regime name
                pos1 = InStr(tmptext, "[regimename]")
                If pos1 > 0 Then
                    pos2 = InStr(tmptext, "[/regimename]")
                    If pos2 > pos1 And pos2 > 0 Then
                        tmptop = Mid(tmptext, pos1 + Len("[regimename]"), pos2 - (pos1 + Len("[regimename]")))
                        i = Val(tmptop)
                        tmpshop = game.Data.RegimeObj(i).Name
                        h = Left(tmptext, pos1 - 1) & tmpshop & Mid(tmptext, pos2 + Len("[/regimename]"))
                        tmptext = h
                        Found = 1
                    End If
                End If
                'unit name
                pos1 = InStr(tmptext, "[unitname]")
                If pos1 > 0 Then
                    pos2 = InStr(tmptext, "[/unitname]")
                    If pos2 > pos1 And pos2 > 0 Then
                        tmptop = Mid(tmptext, pos1 + Len("[unitname]"), pos2 - (pos1 + Len("[unitname]")))
                        i = Val(tmptop)
                        tmpshop = game.Data.UnitObj(i).Name
                        h = Left(tmptext, pos1 - 1) & tmpshop & Mid(tmptext, pos2 + Len("[/unitname]"))
                        tmptext = h
                        Found = 1
                    End If
                End If
                'hex name
                pos1 = InStr(tmptext, "[hexname]")
                If pos1 > 0 Then
                    pos2 = InStr(tmptext, "[/hexname]")
                    If pos2 > pos1 And pos2 > 0 Then
                        tmptop = Mid(tmptext, pos1 + Len("[hexname]"), pos2 - (pos1 + Len("[hexname]")))
                        ' Content is "x,y" and is passed as the first two arguments of GetHexName;
                        ' a missing comma leaves the tag in place.
                        comma = InStr(tmptop, ",")
                        If comma > 0 Then
                            tmpshop = Left(tmptop, comma - 1)
                            i = Val(tmpshop)
                            tmpshop = Mid(tmptop, comma + 1)
                            tmpi = Val(tmpshop)
                            tmpshop = game.HandyFunctionsObj.GetHexName(i, tmpi, 0, False)
                            h = Left(tmptext, pos1 - 1) & tmpshop & Mid(tmptext, pos2 + Len("[/hexname]"))
                            tmptext = h
                            Found = 1
                        End If
                    End If
                End If
            End While
            ' h already equals tmptext at this point, because every replacement sets both, and
            ' with no tags h still holds the original text.
            tmptext = h


            'Print the text using a font that is as large as possible
            Dim ta As TextAreaClass
            ' The three bands under 200 characters build identical text areas with VicFont2 and 20
            ' in that argument slot; only 200 characters or more switch to VicFont3 with 16.
            If Len(tmptext) < 75 Then
                ta = New TextAreaClass(game, 282, 10, game.VicFont2, "", False, tmptext, Color.Black, 0, 20, newbmp, 15, 275, False, True, 0, False)
            ElseIf Len(tmptext) < 125 Then
                ta = New TextAreaClass(game, 282, 10, game.VicFont2, "", False, tmptext, Color.Black, 0, 20, newbmp, 15, 275, False, True, 0, False)
            ElseIf Len(tmptext) < 200 Then
                ta = New TextAreaClass(game, 282, 10, game.VicFont2, "", False, tmptext, Color.Black, 0, 20, newbmp, 15, 275, False, True, 0, False)
            Else
                ta = New TextAreaClass(game, 282, 10, game.VicFont3, "", False, tmptext, Color.Black, 0, 16, newbmp, 15, 275, False, True, 0, False)
            End If
            Dim tmpbmp As Bitmap
            ' The text area renders to its own bitmap, which is copied onto the card at 15,275.
            tmpbmp = ta.Paint
            DrawMod.DrawSimple(g, tmpbmp, 15, 275)
        End If

        ' Only the Graphics is released here; newbmp is returned undisposed and becomes the
        ' caller's to keep or dispose.
        If IsNothing(g) = False Then
            g.Dispose()
            g = Nothing
        End If

        Return newbmp
    End Function
End Class
