' Renders one action card as a bitmap in one of three sizes, or hands the whole job to
' DrawActionCardDC4interface when rule variable 701 is positive. The card's colour scheme selects
' a background frame. An event, alternate, small or NATO picture is then scaled into a fixed
' window, chosen by round, regime setting and which picture indices are set. The card text passes
' through two substitution loops, first for game, temporary and regime values and then for regime,
' unit and hex names. Title, cost and body text are drawn on the two larger sizes, while the
' smallest gets coloured blocks, an optional percentage and optional shading.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Drawing.Imaging
Imports System.Windows.Forms
Imports System.Math
Imports System.Runtime.Serialization.Formatters.Binary
Imports ICSharpCode.SharpZipLib
Imports ICSharpCode.SharpZipLib.Zip
Imports PdfSharp
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf
Imports System.Web

Partial Public Class CustomBitmapClass

    ''' <summary>
    ''' Returns a new bitmap that belongs to the caller; the Graphics used to draw on it is disposed
    ''' before returning. size 1 gives 190x266, size 2 gives 105x147 and any other value 33x46, but
    ''' only size 3 receives the overlay blocks, so size 0, for example, yields just the small frame
    ''' and picture. regnr may be -1, which is read as regime 0.
    ''' </summary>
    Function DrawActionCardBradatro2(regnr As Integer, nr As Integer, Optional roundnr As Integer = -1, Optional size As Integer = 1, Optional Shaded As Boolean = False, Optional Percent As Integer = 0) As Bitmap
        ' Delegation happens before any bitmap is created, so none of the drawing below runs in
        ' that mode.
        If game.Data.RuleVar(701) > 0 Then
            Return DrawActionCardDC4interface(regnr, nr, roundnr, size, Shaded, Percent)
        End If
        Dim bm As Bitmap
        If size = 1 Then
            bm = New Bitmap(190, 266, PixelFormat.Format32bppPArgb)
        ElseIf size = 2 Then
            bm = New Bitmap(105, 147, PixelFormat.Format32bppPArgb)
        Else
            bm = New Bitmap(33, 46, PixelFormat.Format32bppPArgb)
        End If
        ' The resolution is set before the Graphics is created, so every later MeasureString
        ' width, and with it all centring and title truncation, depends on DPIx and DPIy.
        bm.SetResolution(DPIx, DPIy)
        Dim g As Graphics = Graphics.FromImage(bm)
        ' Every branch below assigns white, so the title and the size 3 top stripe are white
        ' whatever the colour scheme.
        Dim ca As Color
        If game.Data.ActionCardObj(nr).ColorScheme <= 0 Then
            ca = Color.White
        ElseIf game.Data.ActionCardObj(nr).ColorScheme = 1 Then
            ca = Color.White
        ElseIf game.Data.ActionCardObj(nr).ColorScheme = 2 Then
            ca = Color.White
        ElseIf game.Data.ActionCardObj(nr).ColorScheme = 3 Then
            ca = Color.White
        ElseIf game.Data.ActionCardObj(nr).ColorScheme = 4 Then
            ca = Color.White
        Else
            ca = Color.White
        End If
        ' Schemes 0 to 5 select MARCCARD1 to MARCCARD6 with the size letter A, B or C. Negative
        ' schemes share the first frame and schemes above 5 reuse the fifth.
        If size = 1 Then
            If game.Data.ActionCardObj(nr).ColorScheme <= 0 Then
                DrawSimple(g, BitmapStore.GetBitmap(game.MARCCARD1A, 0), 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 1 Then
                DrawSimple(g, BitmapStore.GetBitmap(game.MARCCARD2A, 0), 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 2 Then
                DrawSimple(g, BitmapStore.GetBitmap(game.MARCCARD3A, 0), 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 3 Then
                DrawSimple(g, BitmapStore.GetBitmap(game.MARCCARD4A, 0), 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 4 Then
                DrawSimple(g, BitmapStore.GetBitmap(game.MARCCARD5A, 0), 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 5 Then
                DrawSimple(g, BitmapStore.GetBitmap(game.MARCCARD6A, 0), 0, 0)
            Else
                DrawSimple(g, BitmapStore.GetBitmap(game.MARCCARD5A, 0), 0, 0)
            End If
        ElseIf size = 2 Then
            If game.Data.ActionCardObj(nr).ColorScheme <= 0 Then
                DrawSimple(g, BitmapStore.GetBitmap(game.MARCCARD1B, 0), 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 1 Then
                DrawSimple(g, BitmapStore.GetBitmap(game.MARCCARD2B, 0), 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 2 Then
                DrawSimple(g, BitmapStore.GetBitmap(game.MARCCARD3B, 0), 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 3 Then
                DrawSimple(g, BitmapStore.GetBitmap(game.MARCCARD4B, 0), 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 4 Then
                DrawSimple(g, BitmapStore.GetBitmap(game.MARCCARD5B, 0), 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 5 Then
                DrawSimple(g, BitmapStore.GetBitmap(game.MARCCARD6B, 0), 0, 0)
            Else
                DrawSimple(g, BitmapStore.GetBitmap(game.MARCCARD5B, 0), 0, 0)
            End If
        Else
            If game.Data.ActionCardObj(nr).ColorScheme <= 0 Then
                DrawSimple(g, BitmapStore.GetBitmap(game.MARCCARD1C, 0), 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 1 Then
                DrawSimple(g, BitmapStore.GetBitmap(game.MARCCARD2C, 0), 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 2 Then
                DrawSimple(g, BitmapStore.GetBitmap(game.MARCCARD3C, 0), 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 3 Then
                DrawSimple(g, BitmapStore.GetBitmap(game.MARCCARD4C, 0), 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 4 Then
                DrawSimple(g, BitmapStore.GetBitmap(game.MARCCARD5C, 0), 0, 0)
            ElseIf game.Data.ActionCardObj(nr).ColorScheme = 5 Then
                DrawSimple(g, BitmapStore.GetBitmap(game.MARCCARD6C, 0), 0, 0)
            Else
                DrawSimple(g, BitmapStore.GetBitmap(game.MARCCARD5C, 0), 0, 0)
            End If
        End If
        ' RegimeObj is indexed with regnr in the picture tests below, so -1 has to be mapped to 0
        ' before that lookup.
        If regnr = -1 Then
            regnr = 0
        End If
        ' done records that a picture has been drawn so later branches skip theirs; at most one
        ' picture is drawn, and none when EventPicNr is -1 and the alternate branch does not
        ' apply.
        Dim done As Boolean = False
        ' Usual case: a regime that does not use alternates shows the card's own picture once the
        ' round is past 0.
        If game.Data.ActionCardObj(nr).EventPicNr > -1 AndAlso game.Data.Round > 0 AndAlso game.Data.RegimeObj(regnr).UseAlternateActionCardPics = False Then
            done = True
            If size = 1 Then
                DrawScaled(g, BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).EventPicNr), 0), 8, 37, 165, 76, False)
            ElseIf size = 2 Then
                DrawScaled(g, BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).EventPicNr), 0), 4, 21, 92, 41, False)
            Else
                ' The smallest card prefers SmallGfx, then a NATO symbol, and falls back to the
                ' event picture only when both indices are -1.
                If game.Data.ActionCardObj(nr).SmallGfx > -1 Then
                    DrawScaled(g, BitmapStore.GetBitmap(game.Data.SmallPicNr(game.Data.ActionCardObj(nr).SmallGfx), 0), 1, 6, 29, 14, False)
                ElseIf game.Data.ActionCardObj(nr).Nato > -1 Then
                    DrawScaled(g, BitmapStore.GetBitmap(game.NATO(game.Data.ActionCardObj(nr).Nato), 0), 1, 6, 29, 14, False)
                Else
                    DrawScaled(g, BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).EventPicNr), 0), 1, 6, 29, 14, False)
                End If
            End If
        End If
        ' Used when the regime asks for alternate pictures and the card has one. This branch sets
        ' done.
        If game.Data.Round > 0 AndAlso done = False And game.Data.ActionCardObj(nr).AlternateEventPicNr > -1 And game.Data.RegimeObj(regnr).UseAlternateActionCardPics = True Then
            done = True
            If size = 1 Then
                DrawScaled(g, BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).AlternateEventPicNr), 0), 8, 37, 165, 76, False)
            ElseIf size = 2 Then
                DrawScaled(g, BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).AlternateEventPicNr), 0), 4, 21, 92, 41, False)
            Else
                If game.Data.ActionCardObj(nr).SmallGfx > -1 Then
                    DrawScaled(g, BitmapStore.GetBitmap(game.Data.SmallPicNr(game.Data.ActionCardObj(nr).SmallGfx), 0), 1, 6, 29, 14, False)
                ElseIf game.Data.ActionCardObj(nr).Nato > -1 Then
                    DrawScaled(g, BitmapStore.GetBitmap(game.NATO(game.Data.ActionCardObj(nr).Nato), 0), 1, 6, 29, 14, False)
                Else
                    DrawScaled(g, BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).AlternateEventPicNr), 0), 1, 6, 29, 14, False)
                End If
            End If
        End If
        ' Draws the primary picture whenever neither branch above did, for example in round 0 or
        ' when the regime wants alternates but the card has none.
        If done = False And game.Data.ActionCardObj(nr).EventPicNr > -1 Then
            done = True
            If size = 1 Then
                DrawScaled(g, BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).EventPicNr), 0), 8, 37, 165, 76, False)
            ElseIf size = 2 Then
                DrawScaled(g, BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).EventPicNr), 0), 4, 21, 92, 41, False)
            Else
                If game.Data.ActionCardObj(nr).SmallGfx > -1 Then
                    DrawScaled(g, BitmapStore.GetBitmap(game.Data.SmallPicNr(game.Data.ActionCardObj(nr).SmallGfx), 0), 1, 6, 29, 14, False)
                ElseIf game.Data.ActionCardObj(nr).Nato > -1 Then
                    DrawScaled(g, BitmapStore.GetBitmap(game.NATO(game.Data.ActionCardObj(nr).Nato), 0), 1, 6, 29, 14, False)
                Else
                    DrawScaled(g, BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).EventPicNr), 0), 1, 6, 29, 14, False)
                End If
            End If
        End If

        ' s starts as the card text and is rewritten by the two loops below; the final string is
        ' the body text drawn on the larger cards.
        Dim s As String = game.Data.ActionCardObj(nr).Text
        Dim i1, i2, i3, i4, i5, i6 As Integer
        Dim s1, s2, s3 As String
        Dim repeatflag As Integer = 1
        ' Each pass replaces at most the first tag of each kind and sets repeatflag, so the loop
        ' runs until no complete gamevar, tempvar or regimevar tag is left. For example "Gold:
        ' [gamevar]3[/gamevar]" with GameSlot(3) = 12 becomes "Gold: 12"; Trim removes the leading
        ' space Str puts before non-negative numbers.
        While repeatflag = 1
            repeatflag = 0
            'handles text variables BEGIN
            i1 = InStr(s, "[gamevar]")
            If i1 > 0 Then
                i2 = InStr(s, "[/gamevar]")
                ' The closing marker found is the first one anywhere in the string; if it lies
                ' before the opening marker the tag stays as plain text and causes no further
                ' pass.
                If i2 > i1 And i2 > 0 Then
                    s2 = Mid(s, i1 + Len("[gamevar]"), i2 - (i1 + Len("[gamevar]")))
                    ' Val reads the leading number and gives 0 when the text starts with no
                    ' digits, so [gamevar]x[/gamevar] reads slot 0.
                    i4 = CInt(Val(s2))
                    s3 = Trim(Str(game.Data.GameSlot(i4)))
                    s1 = Left(s, i1 - 1) + s3 + Mid(s, i2 + Len("[/gamevar]"))
                    s = s1
                    repeatflag = 1
                End If
            End If
            i1 = InStr(s, "[tempvar]")
            If i1 > 0 Then
                i2 = InStr(s, "[/tempvar]")
                If i2 > i1 And i2 > 0 Then
                    s2 = Mid(s, i1 + Len("[tempvar]"), i2 - (i1 + Len("[tempvar]")))
                    i4 = CInt(Val(s2))
                    s3 = Trim(Str(game.Data.TempVar(i4)))
                    s1 = Left(s, i1 - 1) + s3 + Mid(s, i2 + Len("[/tempvar]"))
                    s = s1
                    repeatflag = 1
                End If
            End If
            i1 = InStr(s, "[regimevar]")
            If i1 > 0 Then
                i2 = InStr(s, "[/regimevar]")
                If i2 > i1 And i2 > 0 Then
                    s2 = Mid(s, i1 + Len("[regimevar]"), i2 - (i1 + Len("[regimevar]")))
                    ' A regimevar tag needs "regime,slot", e.g. "[regimevar]2,5[/regimevar]" reads
                    ' RegimeObj(2).RegimeSlot(5); a tag without a comma is left as text and does
                    ' not trigger another pass.
                    i5 = InStr(s2, ",")
                    If i5 > 0 Then
                        s3 = Left(s2, i5 - 1)
                        i4 = CInt(Val(s3))
                        s3 = Mid(s2, i5 + 1)
                        i6 = CInt(Val(s3))
                        s3 = Trim(Str(game.Data.RegimeObj(i4).RegimeSlot(i6)))
                        s1 = Left(s, i1 - 1) + s3 + Mid(s, i2 + Len("[/regimevar]"))
                        s = s1
                        repeatflag = 1
                    End If
                End If
            End If
            'handles text variables END
        End While
        ' Name tags are handled only after every numeric tag is resolved, so text inserted by this
        ' loop is never scanned for gamevar, tempvar or regimevar tags.
        repeatflag = 1
        While repeatflag = 1
            repeatflag = 0
            'handles text variables BEGIN
            i1 = InStr(s, "[regimename]")
            If i1 > 0 Then
                i2 = InStr(s, "[/regimename]")
                If i2 > i1 And i2 > 0 Then
                    s2 = Mid(s, i1 + Len("[regimename]"), i2 - (i1 + Len("[regimename]")))
                    i4 = CInt(Val(s2))
                    s3 = game.Data.RegimeObj(i4).Name
                    s1 = Left(s, i1 - 1) + s3 + Mid(s, i2 + Len("[/regimename]"))
                    s = s1
                    repeatflag = 1
                End If
            End If
            i1 = InStr(s, "[unitname]")
            If i1 > 0 Then
                i2 = InStr(s, "[/unitname]")
                If i2 > i1 And i2 > 0 Then
                    s2 = Mid(s, i1 + Len("[unitname]"), i2 - (i1 + Len("[unitname]")))
                    i4 = CInt(Val(s2))
                    s3 = game.Data.UnitObj(i4).Name
                    s1 = Left(s, i1 - 1) + s3 + Mid(s, i2 + Len("[/unitname]"))
                    s = s1
                    repeatflag = 1
                End If
            End If
            ' Hex tags take "x,y", passed as the first two arguments of GetHexName; as with
            ' regimevar, a tag without a comma stays as text.
            i1 = InStr(s, "[hexname]")
            If i1 > 0 Then
                i2 = InStr(s, "[/hexname]")
                If i2 > i1 And i2 > 0 Then
                    s2 = Mid(s, i1 + Len("[hexname]"), i2 - (i1 + Len("[hexname]")))
                    i5 = InStr(s2, ",")
                    If i5 > 0 Then
                        s3 = Left(s2, i5 - 1)
                        i4 = CInt(Val(s3))
                        s3 = Mid(s2, i5 + 1)
                        i6 = CInt(Val(s3))
                        s3 = game.HandyFunctionsObj.GetHexName(i4, i6, 0, False)
                        s1 = Left(s, i1 - 1) + s3 + Mid(s, i2 + Len("[/hexname]"))
                        s = s1
                        repeatflag = 1
                    End If
                End If
            End If
        End While
        'handles text variables END
        Dim siz As SizeF
        Dim ir As Integer
        ' Large card: upper-case title, cost label and wrapped body text.
        If size = 1 Then
            siz = New SizeF
            s1 = UCase(game.Data.ActionCardObj(nr).Title)
            siz = g.MeasureString(s1, game.BradatroFont16)
            ir = 0
            ' The title loses one character per step until its measured width is 160 or less.
            ' "..." is added only if anything was cut, and the centring below uses the width of
            ' the title as drawn.
            While siz.Width > 160
                s1 = Left(s1, Len(s1) - 1)
                siz = g.MeasureString(s1, game.BradatroFont16)
                ir = 1
            End While
            If ir = 1 Then
                s1 = s1 & "..."
            End If
            siz = g.MeasureString(s1, game.BradatroFont16)
            ' Centres the title on x = 92; a title 100 wide starts at 4 + 88 - 50 = 42.
            ir = CInt(4 + (88 - siz.Width / 2))
            DrawTextColouredBradatro(g, s1, game.BradatroFont16, ir, 13, ca, False)
            ' PPCost is shown as a number, -1 as "N/A", and 0 as "FREE" unless HisVarCostType is
            ' above -1, in which case HisVarCostQty is shown instead, so PPCost 0 with a quantity
            ' of 5 reads "5".
            s1 = Trim(Str(game.Data.ActionCardObj(nr).PPCost))
            If game.Data.ActionCardObj(nr).PPCost = -1 Then
                s1 = "N/A"
            End If
            If game.Data.ActionCardObj(nr).PPCost = 0 Then
                s1 = "FREE"
                If game.Data.ActionCardObj(nr).HisVarCostType > -1 Then
                    s1 = game.Data.ActionCardObj(nr).HisVarCostQty.ToString
                End If
            End If
            ' Products below 6 use the plain text renderer, and later ones use the Bradatro
            ' variant.
            If game.Data.Product < 6 Then
                siz = g.MeasureString(s1, game.BradatroFont7)
                ' Centres the cost on x = 91; a label 20 wide starts at 72 + 19 - 10 = 81.
                ir = CInt(72 + (19 - siz.Width / 2))
                DrawTextColoured(g, s1, game.BradatroFont7, ir, 109, Color.White)
            Else
                siz = g.MeasureString(s1, game.BradatroFont7)
                ir = CInt(72 + (19 - siz.Width / 2))
                DrawTextColouredBradatro(g, s1, game.BradatroFont7, ir, 109, Color.White, False)
            End If
            s1 = s
            ' The substituted body text is laid out by TextAreaClass and painted into its own
            ' bitmap, which is copied onto the card at (-5, 130), the same offset the text area is
            ' given; the text area is disposed once its bitmap has been drawn.
            Dim ta As New TextAreaClass(game, CInt(200 / 1), CInt(8 / 1), game.BradatroFont8c, "", False, s1, Color.Black, 0, 13, bm, -5, 130, True, True, 0, True)
            Dim bm2 As Bitmap = ta.Paint
            DrawSimple(g, bm2, -5, 130)
            ta.Dispose()
        ElseIf size = 2 Then
            ' Only the medium card upper-cases its body text.
            s = UCase(s)
            Dim siz2 As SizeF = New SizeF
            s1 = UCase(game.Data.ActionCardObj(nr).Title)
            ir = 0
            siz2 = g.MeasureString(s1, game.BradatroFont16)
            ' The fit test uses BradatroFont16, but the title is drawn in BradatroFont5. The 122
            ' limit therefore applies to Font16 widths, and the width is measured again in Font5
            ' for centring.
            While siz2.Width > 122
                s1 = Left(s1, Len(s1) - 1)
                siz2 = g.MeasureString(s1, game.BradatroFont16)
                ir = 1
            End While
            If ir = 1 Then
                s1 = s1 & "..."
            End If
            siz2 = g.MeasureString(s1, game.BradatroFont5)
            ' Centres the title on x = 49; a title 40 wide starts at 3 + 46 - 20 = 29.
            ir = CInt(3 + (46 - siz2.Width / 2))
            DrawTextColouredBradatro(g, s1, game.BradatroFont5, ir, 6, ca, False)
            ' Same cost rules as on the large card, including the HisVarCostQty case for a zero
            ' cost.
            s1 = Trim(Str(game.Data.ActionCardObj(nr).PPCost))
            If game.Data.ActionCardObj(nr).PPCost = -1 Then
                s1 = "N/A"
            End If
            If game.Data.ActionCardObj(nr).PPCost = 0 Then
                s1 = "FREE"
                If game.Data.ActionCardObj(nr).HisVarCostType > -1 Then
                    s1 = game.Data.ActionCardObj(nr).HisVarCostQty.ToString
                End If
            End If
            siz2 = g.MeasureString(s1, game.BradatroFont10)
            ' Centres the cost on x = 50. On the Product >= 6 path the text is drawn in
            ' BradatroFont11b but was measured in BradatroFont10.
            ir = CInt(39 + (11 - siz2.Width / 2))
            If game.Data.Product < 6 Then
                DrawTextColoured(g, s1, game.BradatroFont10, ir, 59, Color.White)
            Else
                DrawTextColouredBradatro(g, s1, game.BradatroFont11b, ir, 59, Color.White, False)
            End If
            Dim ta2 As TextAreaClass
            s1 = s
            ' Body text goes through the same text-area path as the large card, here in
            ' BradatroFont11 and placed at (-13, 68).
            ta2 = New TextAreaClass(game, 136, 6, game.BradatroFont11, "", False, s1, Color.Black, 0, 10, bm, -13, 68, True, True, 0, True)
            Dim bm2 As Bitmap = ta2.Paint
            DrawSimple(g, bm2, -13, 68)
            ta2.Dispose()
            ' Shaded overlays a black gradient running from alpha 100 to alpha 200 across a
            ' 100x145 area from the top-left corner.
            If Shaded Then
                DrawBlockGradient2(g, 0, 0, 100, 145, Color.FromArgb(100, 0, 0, 0), Color.FromArgb(200, 0, 0, 0))
            End If
        ElseIf size = 3 Then
            DrawBlock(g, 3, 25, 25, 1, 0, 0, 0, 195)
            DrawBlock(g, 3, 29, 18, 1, 0, 0, 0, 185)
            DrawBlock(g, 3, 3, 16, 1, ca.R, ca.G, ca.B, 200)
            ' For example Percent 40 shows "40%"; zero or a negative value shows nothing.
            If Percent > 0 Then
                DrawTextColoured(g, Trim(Str(Percent)) & "%", game.BradatroFont9, 3, 31, Color.Black)
            End If
            If Shaded Then
                DrawBlockGradient2(g, 0, 0, 33, 46, Color.FromArgb(100, 0, 0, 0), Color.FromArgb(200, 0, 0, 0))
            End If
        End If
        ' Only the Graphics is released here; bm is returned to the caller, who is responsible for
        ' disposing it.
        If IsNothing(g) = False Then
            g.Dispose()
            g = Nothing
        End If
        Return bm
    End Function

End Class
