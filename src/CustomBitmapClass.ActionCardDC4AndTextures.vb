' Renders an action card into a new bitmap at one of three sizes, and prepares cached byte data
' for landscape textures. The card is built in layers: an event picture goes down first, the
' colour-scheme frame is drawn over it, and then the title, the cost and the body text are added.
' Before the body text is drawn, tag markup in it is replaced with values from game slots, temp
' vars, regime slots, and regime, unit and hex names. InitializeTextureRelatedStuff does nothing
' unless rule variable 998 is 1. When it runs, it builds each SimpleByteCache once per bitmap ID,
' using the BitmapStore flag array to skip IDs that are already done.
Option Strict Off
Option Explicit On

Imports System.Math
Imports System.Drawing

Partial Public Class CustomBitmapClass

    ''' <summary>
    ''' Returns a bitmap for card nr as seen by regime regnr. Size 1 is 190x266, size 2 is 105x147,
    ''' and any other size gives a 33x46 bitmap that gets no picture, frame or text. Only size 2
    ''' applies Shaded. roundnr and Percent are not read here.
    ''' </summary>
    Function DrawActionCardDC4interface(ByVal regnr As Integer, ByVal nr As Integer, Optional ByVal roundnr As Integer = -1, Optional ByVal size As Integer = 1, Optional ByVal Shaded As Boolean = False, Optional ByVal Percent As Integer = 0) As Bitmap
        Dim holdtext As String
        Dim tWidth As Double
        Dim drawn As Boolean
        Dim screenX As Integer
        Dim screenY As Integer
        Dim sizeX As Integer
        Dim sizeY As Integer
        Dim tRectangle As Rectangle
        Dim fImage As Bitmap
        Dim nHeight As Integer
        Dim tScreenX() As Integer
        Dim tScreenY() As Integer
        Dim tScreenX2() As Integer
        Dim tScreenY2() As Integer
        Dim X As Integer
        Dim Y As Integer
        Dim i As Integer
        Dim tX As Integer
        Dim tY As Integer
        Dim c As Color
        Dim C1 As Color
        Dim C2 As Color
        Dim C4 As Color
        Dim C6 As Color
        Dim c8 As Color
        Dim mystring As String

        If size = 1 Then
            fImage = New Bitmap(190, 266, Imaging.PixelFormat.Format32bppPArgb)
        ElseIf size = 2 Then
            fImage = New Bitmap(105, 147, Imaging.PixelFormat.Format32bppPArgb)
        Else
            fImage = New Bitmap(33, 46, Imaging.PixelFormat.Format32bppPArgb)
        End If

        ' Sets the class DPI on the new bitmap before the Graphics object is taken from it and any
        ' drawing starts.
        fImage.SetResolution(DPIx, DPIy)

        Dim g As Graphics = Graphics.FromImage(fImage)

        ' Every branch assigns white, so the title colour c8 is white whatever the ColorScheme
        ' value is.
        If game.Data.ActionCardObj(nr).ColorScheme <= 0 Then
            c8 = Color.White
        ElseIf game.Data.ActionCardObj(nr).ColorScheme = 1 Then
            c8 = Color.White
        ElseIf game.Data.ActionCardObj(nr).ColorScheme = 2 Then
            c8 = Color.White
        ElseIf game.Data.ActionCardObj(nr).ColorScheme = 3 Then
            c8 = Color.White
        ElseIf game.Data.ActionCardObj(nr).ColorScheme = 4 Then
            c8 = Color.White
        Else
            c8 = Color.White
        End If

        ' Regime -1 is mapped to regime 0, so the RegimeObj lookups below always get a real index.
        If regnr = -1 Then
            regnr = 0
        End If

        ' The picture is chosen in three steps. After round 0, the main EventPicNr is used when
        ' the regime does not use alternate pictures. Otherwise the alternate picture is used if
        ' one exists. If neither of those drew anything, the main picture is the fallback.
        ' Example: round 3, the regime uses alternates, AlternateEventPicNr is -1 and EventPicNr
        ' is 5. The first two blocks are skipped and the third block draws picture 5. In round 0
        ' the regime flag is never checked.
        Dim drawn2 As Boolean = False
        If game.Data.ActionCardObj(nr).EventPicNr > -1 Then
            If game.Data.Round > 0 Then
                If game.Data.RegimeObj(regnr).UseAlternateActionCardPics = False Then
                    drawn2 = True
                    If size = 1 Then
                        ' Size 1 draws the picture unscaled at the origin. Size 2 scales it to
                        ' fill the whole 105x147 card.
                        DrawSimple(g, BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).EventPicNr), 0), 0, 0)
                    ElseIf size = 2 Then
                        DrawScaled(g, BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).EventPicNr), 0), 0, 0, 105, 147, False)
                    End If
                End If
            End If
        End If

        If game.Data.Round > 0 Then
            If drawn2 = False And game.Data.ActionCardObj(nr).AlternateEventPicNr > -1 And game.Data.RegimeObj(regnr).UseAlternateActionCardPics Then
                drawn2 = True
                If size = 1 Then
                    DrawSimple(g, BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).AlternateEventPicNr), 0), 0, 0)
                ElseIf size = 2 Then
                    DrawScaled(g, BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).AlternateEventPicNr), 0), 0, 0, 105, 147, False)
                End If
            End If
        End If

        If drawn2 = False And game.Data.ActionCardObj(nr).EventPicNr > -1 Then
            drawn2 = True
            If size = 1 Then
                DrawSimple(g, BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).EventPicNr), 0), 0, 0)
            ElseIf size = 2 Then
                DrawScaled(g, BitmapStore.GetBitmap(game.Data.EventPicNr(game.Data.ActionCardObj(nr).EventPicNr), 0), 0, 0, 105, 147, False)
            End If
        End If

        ' The frame is drawn after the picture so that it sits on top. Schemes 0 to 5 pick frames
        ' 1 to 6, and negative schemes pick frame 1. Schemes above 5 reuse frame 5. The A set is
        ' used for size 1 and the B set for size 2.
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
        End If

        'Copy the card text
        holdtext = game.Data.ActionCardObj(nr).Text

        'Execute Text Variables

        Dim changed As Integer = 1
        Dim start As Integer
        Dim holdstring2 As String
        Dim holdstring3 As String
        Dim trimmedstring As String
        Dim number As Integer
        Dim finish As Integer
        ' Each pass replaces only the first occurrence of each tag kind, and the loop repeats
        ' until a pass changes nothing. InStr is 1-based. Example: for "Gold:
        ' [gamevar]3[/gamevar]", start is 7 and finish is 17. Mid(holdtext, 16, 1) gives "3", and
        ' the result is Left(holdtext, 6), then the slot value, then the text after position 26.
        While changed = 1

            changed = 0
            start = InStr(holdtext, "[gamevar]")
            If start > 0 Then

                finish = InStr(holdtext, "[/gamevar]")
                ' The closing tag is searched for from the beginning of the text. If the first
                ' closing tag comes before the opening tag, this tag kind is left as it is and
                ' does not set changed.
                If finish > start And finish > 0 Then
                    'copy variable section
                    holdstring2 = Mid(holdtext, start + Len("[gamevar]"), finish - (start + Len("[gamevar]")))
                    ' Val reads only a leading number, so text that is not numeric selects index
                    ' 0.
                    number = CInt(Val(holdstring2))
                    ' Str puts a leading space before non-negative numbers, and Trim removes it
                    ' before the value is spliced in.
                    trimmedstring = Trim(Str(game.Data.GameSlot(number)))
                    holdstring3 = Left(holdtext, start - 1) + trimmedstring + Mid(holdtext, finish + Len("[/gamevar]"))
                    holdtext = holdstring3
                    changed = 1
                End If
            End If

            start = InStr(holdtext, "[tempvar]")
            If start > 0 Then

                finish = InStr(holdtext, "[/tempvar]")
                If finish > start And finish > 0 Then
                    'copy variable section
                    holdstring2 = Mid(holdtext, start + Len("[tempvar]"), finish - (start + Len("[tempvar]")))
                    number = CInt(Val(holdstring2))
                    trimmedstring = Trim(Str(game.Data.TempVar(number)))
                    holdstring3 = Left(holdtext, start - 1) + trimmedstring + Mid(holdtext, finish + Len("[/tempvar]"))
                    holdtext = holdstring3
                    changed = 1
                End If
            End If

            start = InStr(holdtext, "[regimevar]")
            If start > 0 Then

                finish = InStr(holdtext, "[/regimevar]")
                If finish > start And finish > 0 Then
                    'copy variable section
                    holdstring2 = Mid(holdtext, start + Len("[regimevar]"), finish - (start + Len("[regimevar]")))
                    Dim comma As Integer
                    ' The tag body must be "regime,slot". Without a comma the tag stays in the
                    ' text and does not set changed. Example: "2,7" reads RegimeSlot(7) of regime
                    ' 2.
                    comma = InStr(holdstring2, ",")
                    If comma > 0 Then
                        trimmedstring = Left(holdstring2, comma - 1)
                        Dim regimenr As Integer
                        Dim slotnr As Integer
                        regimenr = CInt(Val(trimmedstring))
                        trimmedstring = Mid(holdstring2, comma + 1)
                        slotnr = CInt(Val(trimmedstring))

                        trimmedstring = Trim(Str(game.Data.RegimeObj(regimenr).RegimeSlot(slotnr)))

                        holdstring3 = Left(holdtext, start - 1) + trimmedstring + Mid(holdtext, finish + Len("[/regimevar]"))
                        holdtext = holdstring3
                        changed = 1
                    End If
                End If
            End If

        End While


        'Execute Text Links
        changed = 1

        ' Names are expanded after every variable tag has been replaced, so nested markup works.
        ' For example, [regimename][gamevar]2[/gamevar][/regimename] first becomes
        ' [regimename]N[/regimename], where N is GameSlot(2), and is then replaced with regime N's
        ' name.
        While changed = 1

            changed = 0
            start = InStr(holdtext, "[regimename]")
            If start > 0 Then

                finish = InStr(holdtext, "[/regimename]")
                If finish > start And finish > 0 Then
                    'copy variable section
                    holdstring2 = Mid(holdtext, start + Len("[regimename]"), finish - (start + Len("[regimename]")))
                    Dim regimenr As Integer
                    regimenr = CInt(Val(holdstring2))
                    trimmedstring = game.Data.RegimeObj(regimenr).Name
                    holdstring3 = Left(holdtext, start - 1) + trimmedstring + Mid(holdtext, finish + Len("[/regimename]"))
                    holdtext = holdstring3
                    changed = 1
                End If
            End If

            start = InStr(holdtext, "[unitname]")
            If start > 0 Then

                finish = InStr(holdtext, "[/unitname]")
                If finish > start And finish > 0 Then
                    'copy variable section
                    holdstring2 = Mid(holdtext, start + Len("[unitname]"), finish - (start + Len("[unitname]")))
                    Dim unitnr As Integer
                    unitnr = CInt(Val(holdstring2))
                    trimmedstring = game.Data.UnitObj(unitnr).Name
                    holdstring3 = Left(holdtext, start - 1) + trimmedstring + Mid(holdtext, finish + Len("[/unitname]"))
                    holdtext = holdstring3
                    changed = 1
                End If
            End If

            start = InStr(holdtext, "[hexname]")
            If start > 0 Then

                finish = InStr(holdtext, "[/hexname]")
                If finish > start And finish > 0 Then
                    'copy variable section
                    holdstring2 = Mid(holdtext, start + Len("[hexname]"), finish - (start + Len("[hexname]")))
                    Dim comma As Integer
                    comma = InStr(holdstring2, ",")
                    ' The tag body must be "x,y". Without a comma the tag is left in place.
                    ' Otherwise the text is replaced with the hex name from HandyFunctionsObj for
                    ' that map position.
                    If comma > 0 Then
                        trimmedstring = Left(holdstring2, comma - 1)

                        Dim hexX As Integer
                        Dim hexY As Integer
                        hexX = CInt(Val(trimmedstring))
                        trimmedstring = Mid(holdstring2, comma + 1)
                        hexY = CInt(Val(trimmedstring))
                        trimmedstring = game.HandyFunctionsObj.GetHexName(hexX, hexY, 0, False)

                        holdstring3 = Left(holdtext, start - 1) + trimmedstring + Mid(holdtext, finish + Len("[/hexname]"))
                        holdtext = holdstring3
                        changed = 1
                    End If
                End If
            End If
        End While


        If size = 1 Then

            Dim tSized As SizeF
            tSized = New SizeF

            Dim textTooBig As Integer

            ' The upper-cased title loses one character at a time until it measures no more than
            ' 160 wide, and then "..." is added. The width of the ellipsis is not included in that
            ' limit. An empty title skips the loop.
            mystring = UCase(game.Data.ActionCardObj(nr).Title)

            tSized = g.MeasureString(mystring, game.BradatroFont16)

            textTooBig = 0
            Do Until tSized.Width <= 160
                mystring = Left$(mystring, Len(mystring) - 1)
                tSized = g.MeasureString(mystring, game.BradatroFont16)
                textTooBig = 1
            Loop
            If textTooBig = 1 Then
                mystring = mystring + "..."
            End If
            tSized = g.MeasureString(mystring, game.BradatroFont16)

            ' Centres the title in a 138-pixel band that starts at x=40. Example: a width of 100
            ' gives 40 + 69 - 50 = 59.
            screenX = CInt(40 + (138 / 2 - tSized.Width / 2))
            DrawTextColouredBradatro(g, mystring, game.BradatroFont16, screenX, 5, c8, False)

            ' Cost text: -1 shows "N/A". 0 shows "*", or HisVarCostQty when HisVarCostType is set
            ' (above -1). Any other value shows the number.
            mystring = Trim(Str(game.Data.ActionCardObj(nr).PPCost))
            'through HisVarCostType update PPCost:  
            If game.Data.ActionCardObj(nr).PPCost = -1 Then
                mystring = "N/A"
            End If
            If game.Data.ActionCardObj(nr).PPCost = 0 Then
                mystring = "*"
                If game.Data.ActionCardObj(nr).HisVarCostType > -1 Then
                    mystring = game.Data.ActionCardObj(nr).HisVarCostQty.ToString
                End If
            End If

            tSized = g.MeasureString(mystring, game.BradatroFont3)
            ' Centres the cost in a 34-pixel band that starts at x=4.
            screenX = CInt(4 + (34 / 2 - tSized.Width / 2))
            DrawTextColouredBradatro(g, mystring, game.BradatroFont3, screenX, 4, Color.White, False)

            Dim drawbit As Bitmap

            mystring = holdtext

            Dim Text8a As TextAreaClass
            ' The first TextAreaClass is only used to measure the height H that the text needs. It
            ' is then rebuilt with its top moved down by half of the space left in a 56-pixel
            ' band. Example: H=30 gives 196 + 13 = 209. If H is more than 56, the offset is
            ' negative and the text moves up.
            Text8a = New TextAreaClass(game, 220, 8, game.BradatroFont8c, "", False, mystring, Color.Black, 0, 13, fImage, -17, (196), True, True, 0, True)
            Dim H As Integer
            H = Text8a.HeightUsed()
            Text8a.Dispose()
            Text8a = Nothing
            Text8a = New TextAreaClass(game, 220, 8, game.BradatroFont8c, "", False, mystring, Color.Black, 0, 13, fImage, -17, (196 + CInt((56 - H) / 2)), True, True, 0, True)
            drawbit = Text8a.Paint()
            DrawSimple(g, drawbit, -17, (196 + CInt((56 - H) / 2)))
            Text8a.Dispose()
            Text8a = Nothing

        ElseIf size = 2 Then

            Dim tSized As SizeF
            tSized = New SizeF
            Dim textTooBig As Integer

            mystring = UCase(game.Data.ActionCardObj(nr).Title)

            textTooBig = 0
            tSized = g.MeasureString(mystring, game.BradatroFont16)
            ' The title is cut to fit against BradatroFont16 with a limit of 122, but it is
            ' measured again and drawn with BradatroFont5. It is centred in a 74-pixel band that
            ' starts at x=24.
            Do Until tSized.Width <= 122
                mystring = Left$(mystring, Len(mystring) - 1)
                tSized = g.MeasureString(mystring, game.BradatroFont16)
                textTooBig = 1
            Loop
            If textTooBig = 1 Then
                mystring = mystring + "..."
            End If

            tSized = g.MeasureString(mystring, game.BradatroFont5)
            screenX = CInt(24 + (74 / 2 - tSized.Width / 2))
            DrawTextColouredBradatro(g, mystring, game.BradatroFont5, screenX, 3, c8, True)

            mystring = Trim(Str(game.Data.ActionCardObj(nr).PPCost))

            'through HisVarCostType update PPCost:  
            If game.Data.ActionCardObj(nr).PPCost = -1 Then
                mystring = "N/A"
            End If
            ' Same cost rules as size 1, except that a zero cost shows "FREE" instead of "*". It
            ' is centred in a 20-pixel band at x=3.
            If game.Data.ActionCardObj(nr).PPCost = 0 Then
                mystring = "FREE"
                If game.Data.ActionCardObj(nr).HisVarCostType > -1 Then
                    mystring = game.Data.ActionCardObj(nr).HisVarCostQty.ToString
                End If
            End If

            tSized = g.MeasureString(mystring, game.BradatroFont7)
            screenX = CInt(3 + (20 / 2 - tSized.Width / 2))
            DrawTextColouredBradatro(g, mystring, game.BradatroFont7, screenX, 2, Color.White, False)

            Dim drawbit As Bitmap

            mystring = holdtext
            Dim Text13a As TextAreaClass
            Text13a = New TextAreaClass(game, 155, 9, game.BradatroFont13, "", False, mystring, Color.Black, 0, 9, fImage, -22, (99), True, True, 0, True)
            Dim H As Integer
            H = Text13a.HeightUsed()
            ' The body text is shortened until it fits in 35 pixels of height. Each pass keeps the
            ' smaller of 80% of the length and the length minus 4, with a minimum of 0, and then
            ' adds "...". Example: 100 characters are cut to 80, which gives 83 with the ellipsis.
            ' The ellipsis counts toward the length on the next pass.
            Do Until H <= 35
                Text13a.Dispose()
                Text13a = Nothing
                mystring = Left(mystring, Max(0, Min(CInt(0.8 * (mystring.Length)), mystring.Length - 4))) + "..."
                Text13a = New TextAreaClass(game, 155, 9, game.BradatroFont13, "", False, mystring, Color.Black, 0, 9, fImage, -22, (99), True, True, 0, True)
                H = Text13a.HeightUsed()
            Loop
            Text13a.Dispose()
            Text13a = Nothing
            ' The final text area is centred in a 45-pixel band that starts at y=99, using the
            ' height from the last measurement.
            Text13a = New TextAreaClass(game, 155, 9, game.BradatroFont13, "", False, mystring, Color.Black, 0, 9, fImage, -22, (99 + CInt((45 - H) / 2)), True, True, 0, True)
            drawbit = Text13a.Paint()
            DrawSimple(g, drawbit, -22, (99 + CInt((45 - H) / 2)))
            Text13a.Dispose()
            Text13a = Nothing

            If Shaded Then
                ' Darkens the card with a black gradient whose alpha runs from 100 to 200, over a
                ' 100x145 area inside the 105x147 bitmap.
                DrawBlockGradient2(g, 0, 0, 100, 145, Drawing.Color.FromArgb(100, 0, 0, 0), Drawing.Color.FromArgb(200, 0, 0, 0))
            End If

        ElseIf size = 3 Then
            'unneeded until now
        End If
        ' Only the Graphics object is released. fImage is returned still open for the caller to
        ' use.
        If Information.IsNothing(g) = False Then
            g.Dispose()
            g = Nothing
        End If
        Return fImage

    End Function

    ''' <summary>
    ''' Builds the texture byte caches and the scratch hex bitmaps. Nothing happens unless
    ''' RuleVar(998) is 1.
    ''' </summary>
    Public Sub InitializeTextureRelatedStuff()

        If game.Data.RuleVar(998) = 1 Then

            Try
                ' If the form or cursor cannot be reached, the Catch swallows the error and setup
                ' continues with the cursor unchanged.
                TGame.FormRef.Cursor = Cursors.WaitCursor
            Catch
            End Try

            ' The three scratch hex bitmaps (32x24, 64x48 and 128x96) are created together.
            ' Because of that, checking only tempHexSmall decides for all three, and calling this
            ' again does not replace them.
            If IsNothing(game.CustomBitmapObj.tempHexSmall) Then
                game.CustomBitmapObj.tempHexSmall = New Bitmap(32, 24, Imaging.PixelFormat.Format32bppPArgb)
                game.CustomBitmapObj.tempHexSmall.SetResolution(DPIx, DPIy)
                game.CustomBitmapObj.tempHexMed = New Bitmap(64, 48, Imaging.PixelFormat.Format32bppPArgb)
                game.CustomBitmapObj.tempHexMed.SetResolution(DPIx, DPIy)
                game.CustomBitmapObj.tempHexBig = New Bitmap(128, 96, Imaging.PixelFormat.Format32bppPArgb)
                game.CustomBitmapObj.tempHexBig.SetResolution(DPIx, DPIy)
            End If

        End If
        If game.Data.RuleVar(998) = 1 Then
            'LAND TYPES
            Dim i As Integer
            Dim tID As Integer
            Dim tID2 As Integer
            ' The loop bound includes LandscapeTypeCounter, so the last index is visited too. Only
            ' types that use a pre-hex texture or a pre-hex border texture are looked at.
            For i = 0 To game.Data.LandscapeTypeCounter
                'Get the Pre Hex Texture Bitmap ID
                If game.Data.LandscapeTypeObj(i).UsePreHexTexture = True _
                Or game.Data.LandscapeTypeObj(i).UsePreHexBorderTexture = True Then
                    tID = game.Data.LandscapeTypeObj(i).PreHexTextureID
                    tID2 = game.Data.LandscapeTypeObj(i).SheetSpriteID
                    ' The cache for PreHexTextureID is built at most once. The flag is set even
                    ' when only the border texture is used and no cache is built here, so a later
                    ' type with the same ID skips building it as well.
                    If BitmapStore.simpleByteCacheSet(tID) = False Then

                        If game.Data.LandscapeTypeObj(i).UsePreHexTexture Then
                            Dim tSBC As SimpleByteCache
                            BitmapStore.simpleByteCacheObj(tID) = New SimpleByteCache
                            tSBC = BitmapStore.simpleByteCacheObj(tID)
                            ' Variants 0, 1 and -1 of the same bitmap are passed, together with
                            ' the ID, to build a multi-channel RGB cache.
                            tSBC.SetMultiRGBCache(BitmapStore.GetBitmap(tID, 0), BitmapStore.GetBitmap(tID, 1), BitmapStore.GetBitmap(tID, -1), tID)
                        End If
                        BitmapStore.simpleByteCacheSet(tID) = True

                    End If
                    ' The SheetSpriteID cache is built only when the type both uses a sheet and
                    ' uses a border texture. The flag is set either way, so each sprite ID is
                    ' looked at only once.
                    If BitmapStore.simpleByteCacheSet(tID2) = False Then

                        If game.Data.LandscapeTypeObj(i).UseSheet = True Then
                            If game.Data.LandscapeTypeObj(i).UsePreHexBorderTexture Then
                                Dim tSBC As SimpleByteCache
                                BitmapStore.simpleByteCacheObj(tID2) = New SimpleByteCache
                                tSBC = BitmapStore.simpleByteCacheObj(tID2)
                                tSBC.SetSingleSolreniaAlphaCache(BitmapStore.GetBitmap(game.Data.LandscapeTypeObj(i).SheetSpriteID, 0), BitmapStore.GetBitmap(game.Data.LandscapeTypeObj(i).SheetSpriteID, 1), BitmapStore.GetBitmap(game.Data.LandscapeTypeObj(i).SheetSpriteID, -1), game.Data.LandscapeTypeObj(i).SheetSpriteID)
                            End If
                        End If
                        BitmapStore.simpleByteCacheSet(tID2) = True

                    End If

                End If
            Next

            ' The white hex gets a single alpha cache made from its three variants, built once and
            ' shared by all landscape types.
            If BitmapStore.simpleByteCacheSet(game.WHITEHEX) = False Then

                Dim tSBC As SimpleByteCache
                BitmapStore.simpleByteCacheObj(game.WHITEHEX) = New SimpleByteCache
                tSBC = BitmapStore.simpleByteCacheObj(game.WHITEHEX)
                tSBC.SetSingleAlphaCache(BitmapStore.GetBitmap(game.WHITEHEX, 0), BitmapStore.GetBitmap(game.WHITEHEX, 1), BitmapStore.GetBitmap(game.WHITEHEX, -1))
                BitmapStore.simpleByteCacheSet(game.WHITEHEX) = True

            End If


            ' Restores the default cursor, again ignoring any failure. This happens only inside
            ' the same rule check that set the wait cursor.
            Try
                TGame.FormRef.Cursor = Cursors.Default
            Catch
            End Try

        End If


    End Sub


End Class
