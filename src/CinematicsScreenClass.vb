''' <summary>
''' Plays a timed intro slideshow of background images with layered captions, then hands control to
''' screen 12. HandleTimer advances pagenr once the current page's time in pagespeed has passed, and
''' loadPageStuff swaps in a new background on certain pages. Paint draws that background scaled to
''' cover the screen, cross-faded from the previous image while fadenr climbs. Paint also sets
''' pagespeed for the page it is drawing, so a page's duration is read only after it has been
''' painted. A mouse click, Escape, Space or the end of the last page disposes both bitmaps and
''' returns screen 12.
''' </summary>
Public Class CinematicsScreenClass : Inherits ScreenClass

    ''' <summary>
    ''' Start time of the current page; HandleTimer compares the time elapsed since then with
    ''' pagespeed.
    ''' </summary>
    Private lasttime As Date = Now
    Private lastfadetime As Date
    ''' <summary>
    ''' Duration of the current page in milliseconds; the initial 500 covers the wait before page 0,
    ''' and Paint overwrites it on every page.
    ''' </summary>
    Private pagespeed As Integer = 500
    ''' <summary>
    ''' Milliseconds between fade steps, chosen in the constructor from the real screen width.
    ''' </summary>
    Private fadespeed As Integer
    Private pagenr As Integer
    ''' <summary>
    ''' The page after which the slideshow ends; page 20 runs its full 4500 ms before screen 12 is
    ''' returned.
    ''' </summary>
    Private lastpagenr As Integer
    ''' <summary>
    ''' Fade step counter, reset to 1 by each image load and raised by HandleTimer; Paint blends
    ''' only while it is between 1 and fadeFrameCap - 1.
    ''' </summary>
    Private fadenr As Integer
    ''' <summary>
    ''' Blend alpha is fadenr / fadeFrameCap, so the new image goes from 1/14 (about 0.07) to 13/14
    ''' (about 0.93) before it is drawn plainly.
    ''' </summary>
    Private fadeFrameCap As Integer = 14

    Private bmp As Bitmap
    Private lastbmp As Bitmap

    Public Sub New(ByRef tGame As GameClass, tformref As Form1)
        MyBase.New(tGame, -1, tformref)
        fadespeed = 10
        ' Wider real screens get longer fade steps: 10 ms up to 1920 pixels, 30 ms up to 2620, 60
        ' ms above that, so the 13 blend steps last at least about 130, 390 or 780 ms.
        If Game.RealScreenWidth > 2620 Then
            fadespeed = 60
        ElseIf Game.RealScreenWidth > 1920 Then
            fadespeed = 30
        End If

        ' Starting at -1 means loadPageStuff below loads nothing and Paint shows black until the
        ' first 500 ms pass and page 0 loads.
        pagenr = -1
        lastpagenr = 20

        'load introsoundtrack
        If Game.EditObj.IntroSoundOn Then
            SoundMod.PlayEventBackground(Game.AppPath & "sound/" & Game.ModOpeningSoundtrack, Game.EditObj)
        End If

        loadPageStuff(pagenr)

    End Sub

    Public Overrides Function Paint(Optional ByVal onlyToolTip As Boolean = False) As Bitmap
        ' Everything is drawn straight onto the screen's own background bitmap, which is also the
        ' value returned.
        Dim g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(CType(Me.OwnBackground, Image))
        If Not IsNothing(bmp) Then
            Dim nw As Integer = Game.ScreenWidth
            Dim nh As Integer = Game.ScreenHeight

            ' Only the top-left 1920x1080 region of each image is sampled as the source.
            Dim hw As Integer = 1920
            Dim hh As Integer = 1080

            ' These steps size the image to cover the screen at 16:9 with no bars. For a 1920x1200
            ' screen: pw 2133 and ph 1080 give 2134x1081; the height is too short, so the width
            ' scales by 1200/1081 to about 2369 and the height becomes 1200.
            Dim pw As Integer = CInt(16 / 9 * Game.ScreenHeight)
            Dim ph As Integer = CInt(9 / 16 * Game.ScreenWidth)
            nw = pw + 1
            nh = ph + 1
            If nw < Game.ScreenWidth Then
                nh *= Game.ScreenWidth / nw
                nw = Game.ScreenWidth
            End If
            If nh < Game.ScreenHeight Then
                nw *= Game.ScreenHeight / nh
                nh = Game.ScreenHeight
            End If
            Dim difx As Integer = 0
            Dim dify As Integer = 0
            ' The +1 slack keeps rounding noise from shifting the image a pixel; larger overflow
            ' is split evenly, so in the 1920x1200 case difx is about -224 and the image is
            ' centred.
            If nw > Game.ScreenWidth + 1 Then
                difx -= CInt((nw - Game.ScreenWidth) / 2)
            End If
            If nh > Game.ScreenHeight + 1 Then
                dify -= CInt((nh - Game.ScreenHeight) / 2)
            End If

            ' During a fade the old image is drawn fully opaque and the new one is laid over it at
            ' growing alpha.
            If Not IsNothing(lastbmp) And fadenr >= 1 And fadenr < fadeFrameCap Then 'fade old to new
                DrawMod.DrawSimplePart2(g, lastbmp, New Rectangle(0, 0, hw, hh), New Rectangle(difx, dify, nw, nh))
                DrawMod.DrawSimplePartAlpha(g, bmp, New Rectangle(0, 0, hw, hh), New Rectangle(difx, dify, nw, nh), CSng(fadenr) / CSng(fadeFrameCap))
            Else
                DrawMod.DrawSimplePart2(g, bmp, New Rectangle(0, 0, hw, hh), New Rectangle(difx, dify, nw, nh))
            End If
        Else
            g.Clear(Color.Black)
        End If

        ' Captions are placed as if inside a 768-pixel-high band centred on the screen; on a
        ' 1080-high screen startY is 156 + 120 = 276.
        Dim startY As Integer = CInt((Game.ScreenHeight - 768) / 2 + 120)

        'Page 0
        If pagenr = 0 Then pagespeed = 500

        'Page 1
        If pagenr = 1 Then pagespeed = 2000

        'Page 2
        If pagenr = 2 Then
            ' Each captioned page repeats the previous page's lines and adds more, so the text
            ' appears to build up; pages with no text show only the image for their pagespeed.
            introText(g, "Germany", 2, startY + 0)
            introText(g, "is losing the war", 2, startY + 70)
            pagespeed = 2500
        End If

        'Page 3
        If pagenr = 3 Then
            introText(g, "Germany", 2, startY + 0)
            introText(g, "is losing the war", 2, startY + 70)
            introText(g, "defeat has followed upon defeat...", 1, startY + 200)
            pagespeed = 4500
        End If

        'Page 4
        If pagenr = 4 Then pagespeed = 2500

        'Page 5
        If pagenr = 5 Then
            introText(g, "But there are last glimmers of hope...", 1, startY + 0)
            pagespeed = 2500
        End If

        'Page 6
        If pagenr = 6 Then
            introText(g, "But there are last glimmers of hope...", 1, startY + 0)
            introText(g, "Pushed back into the Reich", 2, startY + 60)
            introText(g, "the German Army regroups", 2, startY + 135)
            pagespeed = 5000
        End If

        'Page 7
        If pagenr = 7 Then pagespeed = 2500

        'Page 8
        If pagenr = 8 Then
            introText(g, "In the dark forests of the Ardennes", 1, startY + 0)
            introText(g, "German High Command secretly assembles...", 1, startY + 60)
            pagespeed = 2500
        End If

        'Page 9
        If pagenr = 9 Then
            introText(g, "In the dark forests of the Ardennes", 1, startY + 0)
            introText(g, "German High Command secretly assembles...", 1, startY + 60)
            introText(g, "A mighty panzer force", 2, startY + 40 + 60)
            pagespeed = 5000
        End If

        'Page 10
        If pagenr = 10 Then pagespeed = 2500

        'Page 11
        If pagenr = 11 Then
            ' opt1 = 1 draws this line as black text on a light plate instead of the shadowed
            ' white style.
            introText(g, "December 16th, 1944", 1, startY + 0, 1)
            introText(g, "Three German Armies launch", 2, startY + 60)
            introText(g, "a surprise panzer drive...", 2, startY + 135)
            pagespeed = 3000
        End If

        'Page 12
        If pagenr = 12 Then
            introText(g, "December 16th, 1944", 1, startY + 0, 1)
            introText(g, "Three German Armies launch", 2, startY + 60)
            introText(g, "a surprise panzer drive...", 2, startY + 135)
            ' Mode 3 uses the largest font with the deepest, red-tinted shadow for the title line.
            introText(g, "The Ardennes Offensive", 3, startY + 245)
            pagespeed = 5500
        End If

        'Page 13
        If pagenr = 13 Then pagespeed = 2500

        'Page 14
        If pagenr = 14 Then
            introText(g, "German panzers must blitz fast to", 2, startY + 0)
            introText(g, "exploit their temporary advantage", 2, startY + 70)
            pagespeed = 2500
        End If

        'Page 15
        If pagenr = 15 Then
            introText(g, "German panzers must blitz fast to", 2, startY + 0)
            introText(g, "exploit their temporary advantage", 2, startY + 70)
            introText(g, "and the weather must stay drizzly", 1, startY + 200)
            introText(g, "to keep the Allied airforce grounded", 1, startY + 260)
            pagespeed = 5000
        End If

        'Page 16
        If pagenr = 16 Then pagespeed = 2500

        'Page 17
        If pagenr = 17 Then
            introText(g, "A single last throw of the dice...", 1, startY + 0)
            pagespeed = 2000
        End If

        'Page 18
        If pagenr = 18 Then
            introText(g, "A single last throw of the dice...", 1, startY + 0)
            introText(g, "Against impossible odds...", 3, startY + 50)
            pagespeed = 2000
        End If

        'Page 19
        If pagenr = 19 Then
            introText(g, "A single last throw of the dice...", 1, startY + 0)
            introText(g, "Against impossible odds...", 3, startY + 50)
            introText(g, "Or are they?", 1, startY + 230)
            pagespeed = 2500
        End If

        'Page 20
        If pagenr = 20 Then
            introText(g, "A single last throw of the dice...", 1, startY + 0)
            introText(g, "Against impossible odds...", 3, startY + 50)
            introText(g, "Or are they?", 1, startY + 230)
            pagespeed = 4500
        End If

        If Not IsNothing(g) Then
            g.Dispose()
            g = Nothing
        End If

        ' The Graphics above was disposed, but the bitmap it drew into stays owned by the base
        ' screen.
        Return MyBase.OwnBackground
    End Function

    Public Sub introText(ByRef g As Graphics, ByVal s As String, ByVal mode As Integer, ByVal plusy As Integer, Optional ByVal opt1 As Integer = 0)
        ' Text is centred horizontally on the screen; modes 1, 2 and 3 set the base top at 30, 60
        ' and 60 plus plusy, and any other mode draws nothing.
        Dim tx As Integer = CInt(Game.ScreenWidth / 2)
        Dim ty As Integer = CInt(Game.ScreenHeight / 2)
        Dim addx1 As Integer = 3
        Dim addy1 As Integer = 3
        Dim addx2 As Integer = 5
        Dim addy2 As Integer = 5
        Dim addx3 As Integer = 7
        Dim addy3 As Integer = 7

        ' Mode 1 stacks translucent black copies offset 3 px, then a black copy 1 px up-left, then
        ' white text on top; later draws cover earlier ones, so this order gives the shadow and
        ' outline.
        If mode = 1 Then
            Dim stringSize As SizeF = g.MeasureString(s, Game.introfont1b)
            If opt1 = 1 Then
                ' The plate starts 7 px left of the text's left edge (10 back, 3 forward) and is
                ' 16 px wider than the measured text.
                DrawMod.DrawBlock(g, CInt(tx + addx1 - (10 + stringSize.Width / 2)), 30 + plusy + 3, CInt(stringSize.Width + 16), CInt(stringSize.Height - 14), 255, 255, 255, 228)
                DrawMod.DrawTextColouredBradatroCenterCinematic(g, s, Game.introfont1b, tx, 30 + plusy, Color.FromArgb(255, 0, 0, 0))
            Else
                DrawMod.DrawBlock(g, CInt(tx + addx1 - (10 + stringSize.Width / 2)), 30 + plusy + 3, CInt(stringSize.Width + 16), CInt(stringSize.Height - 14), 0, 0, 0, 128)
                DrawMod.DrawTextColouredBradatroCenterCinematic(g, s, Game.introfont1b, tx + addx1, 30 + plusy, Color.FromArgb(98, 0, 0, 0))
                DrawMod.DrawTextColouredBradatroCenterCinematic(g, s, Game.introfont1b, tx, 30 + addy1 + plusy, Color.FromArgb(98, 0, 0, 0))
                DrawMod.DrawTextColouredBradatroCenterCinematic(g, s, Game.introfont1b, tx + addx1, 30 + addy1 + plusy, Color.FromArgb(98, 0, 0, 0))

                DrawMod.DrawTextColouredBradatroCenterCinematic(g, s, Game.introfont1b, tx - 1, 29 + plusy, Color.FromArgb(255, 0, 0, 0))
                DrawMod.DrawTextColouredBradatroCenterCinematic(g, s, Game.introfont1b, tx, 30 + plusy, Color.FromArgb(255, 255, 255, 255))
            End If
        End If
        If mode = 2 Then
            'the blackest shadow
            Dim stringSize As SizeF = g.MeasureString(s, Game.introfont2b)
            ' Mode 2 draws a half-transparent black plate, then fainter 5 px shadows, darker 3 px
            ' shadows, a black outline and the white text, so the shadow darkens toward the
            ' letters.
            DrawMod.DrawBlock(g, CInt(tx + addx2 - (10 + stringSize.Width / 2)), plusy + 60 + 6, CInt(stringSize.Width + 20), CInt(stringSize.Height - 20), 0, 0, 0, 128)
            DrawMod.DrawTextColouredBradatroCenterCinematic(g, s, Game.introfont2b, tx + addx2, 60 + plusy, Color.FromArgb(78, 0, 0, 0))
            DrawMod.DrawTextColouredBradatroCenterCinematic(g, s, Game.introfont2b, tx, 60 + addy2 + plusy, Color.FromArgb(78, 0, 0, 0))
            DrawMod.DrawTextColouredBradatroCenterCinematic(g, s, Game.introfont2b, tx + addx2, 60 + addy2 + plusy, Color.FromArgb(78, 0, 0, 0))

            DrawMod.DrawTextColouredBradatroCenterCinematic(g, s, Game.introfont2b, tx + addx1, 60 + plusy, Color.FromArgb(126, 0, 0, 0))
            DrawMod.DrawTextColouredBradatroCenterCinematic(g, s, Game.introfont2b, tx, 60 + addy1 + plusy, Color.FromArgb(128, 0, 0, 0))
            DrawMod.DrawTextColouredBradatroCenterCinematic(g, s, Game.introfont2b, tx + addx1, 60 + addy1 + plusy, Color.FromArgb(126, 0, 0, 0))
            DrawMod.DrawTextColouredBradatroCenterCinematic(g, s, Game.introfont2b, tx - 1, 59 + plusy, Color.FromArgb(255, 0, 0, 0))

            DrawMod.DrawTextColouredBradatroCenterCinematic(g, s, Game.introfont2b, tx, 60 + plusy, Color.FromArgb(255, 255, 255, 255))
        End If
        If mode = 3 Then
            'the blackest shadow
            Dim stringSize As SizeF = g.MeasureString(s, Game.introfont3)
            ' Mode 3 adds a third shadow ring at 7 px with the lowest opacity, over a plate tinted
            ' dark red at alpha 128.
            DrawMod.DrawBlock(g, CInt(tx + addx3 - (15 + stringSize.Width / 2)), plusy + 60 + 6, CInt(stringSize.Width + 20), CInt(stringSize.Height - 32), 100, 0, 0, 128)
            DrawMod.DrawTextColouredBradatroCenterCinematic(g, s, Game.introfont3, tx + addx3, 60 + plusy, Color.FromArgb(68, 0, 0, 0))
            DrawMod.DrawTextColouredBradatroCenterCinematic(g, s, Game.introfont3, tx, 60 + addy3 + plusy, Color.FromArgb(68, 0, 0, 0))
            DrawMod.DrawTextColouredBradatroCenterCinematic(g, s, Game.introfont3, tx + addx3, 60 + addy3 + plusy, Color.FromArgb(68, 0, 0, 0))

            DrawMod.DrawTextColouredBradatroCenterCinematic(g, s, Game.introfont3, tx + addx2, 60 + plusy, Color.FromArgb(122, 0, 0, 0))
            DrawMod.DrawTextColouredBradatroCenterCinematic(g, s, Game.introfont3, tx, 60 + addy2 + plusy, Color.FromArgb(122, 0, 0, 0))
            DrawMod.DrawTextColouredBradatroCenterCinematic(g, s, Game.introfont3, tx + addx2, 60 + addy2 + plusy, Color.FromArgb(122, 0, 0, 0))

            DrawMod.DrawTextColouredBradatroCenterCinematic(g, s, Game.introfont3, tx + addx1, 60 + plusy, Color.FromArgb(189, 0, 0, 0))
            DrawMod.DrawTextColouredBradatroCenterCinematic(g, s, Game.introfont3, tx, 60 + addy1 + plusy, Color.FromArgb(189, 0, 0, 0))
            DrawMod.DrawTextColouredBradatroCenterCinematic(g, s, Game.introfont3, tx + addx1, 60 + addy1 + plusy, Color.FromArgb(189, 0, 0, 0))

            DrawMod.DrawTextColouredBradatroCenterCinematic(g, s, Game.introfont3, tx - 1, 59 + plusy, Color.FromArgb(255, 0, 0, 0))
            DrawMod.DrawTextColouredBradatroCenterCinematic(g, s, Game.introfont3, tx, 60 + plusy, Color.FromArgb(255, 255, 255, 255))
        End If
    End Sub

    Public Overrides Function HandleTimer() As ScreenReturnClass
        Dim k As New ScreenReturnClass
        ' Resets the form timer to 1 ms on each tick so fade steps can follow fadespeed as closely
        ' as the timer allows.
        Game.FormRef.Timer1.Interval = 1
        Dim tim As Date = Now
        Dim dif As TimeSpan = tim.Subtract(lasttime)
        ' Summing only the Seconds and Milliseconds parts equals the total elapsed milliseconds
        ' for gaps under a minute; for example, 2.3 s gives 300 + 2000 = 2300.
        If (dif.Milliseconds + dif.Seconds * 1000) > pagespeed Then
            If pagenr >= lastpagenr Then
                k.NewScreen = 12
                unloadAnyStuff()
            Else
                pagenr += 1
                ' Restarting the fade clock at the page change keeps the first fade step from
                ' firing at once.
                lastfadetime = Now
                loadPageStuff(pagenr)
            End If
            lasttime = Now
            ' flag is set both when the page changes and on every fade step below.
            k.flag = True
        End If
        dif = tim.Subtract(lastfadetime)
        If (dif.Milliseconds + dif.Seconds * 1000) > fadespeed Then
            lastfadetime = Now
            ' fadenr keeps rising on pages that load no image, so Paint stops blending once it
            ' reaches fadeFrameCap and draws only the current bitmap.
            fadenr += 1
            k.flag = True
        End If
        Return k
    End Function

    Public Overrides Function HandleMouseClick(x As Integer, y As Integer, b As Integer) As ScreenReturnClass
        Dim k As New ScreenReturnClass
        ' Any mouse button anywhere skips the rest of the intro.
        k.NewScreen = 12
        k.flag = True
        unloadAnyStuff()
        Return k
    End Function

    Public Overrides Function HandleKeyPress(nr As Integer) As ScreenReturnClass
        Dim rk As New WindowReturnClass
        Dim k As New ScreenReturnClass
        Try
            ' Key codes 27 and 32 are Escape and Space; any other key returns a result with no new
            ' screen.
            If nr = 27 Or nr = 32 Then
                k.NewScreen = 12
                k.flag = True
                unloadAnyStuff()
                Return k
            End If
        Catch : End Try
        Return k
    End Function

    ''' <summary>
    ''' After this both bitmaps are Nothing, so any later Paint clears to black instead of drawing a
    ''' disposed image.
    ''' </summary>
    Public Sub unloadAnyStuff()
        If Not IsNothing(bmp) Then
            bmp.Dispose()
            bmp = Nothing
        End If
        If Not IsNothing(lastbmp) Then
            lastbmp.Dispose()
            lastbmp = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Only pages 0, 1, 7, 13 and 16 change the background; every other page keeps the image
    ''' already shown.
    ''' </summary>
    Public Sub loadPageStuff(nr As Integer)
        If nr = 0 Then loadSpecificBmp(Game.AppPath & "intrographics/cin0.jpg")
        If nr = 1 Then
            loadSpecificBmp(Game.AppPath & "intrographics/cin1.jpg")
        End If
        'Page 7
        If nr = 7 Then
            loadSpecificBmp(Game.AppPath & "intrographics/cin2.jpg")
        End If
        'page 13
        If nr = 13 Then
            loadSpecificBmp(Game.AppPath & "intrographics/cin3.jpg")
        End If
        'page 16
        If nr = 16 Then
            loadSpecificBmp(Game.AppPath & "graphics/ardennesmodgraphics/cat1/background4marc.png")
        End If
    End Sub

    Public Sub loadSpecificBmp(ByVal s As String)
        ' Rotation order matters: the old lastbmp is freed first, then the current image is cloned
        ' into lastbmp before bmp is disposed, so the fade source does not share the disposed
        ' bitmap.
        If Not IsNothing(lastbmp) Then
            lastbmp.Dispose()
            lastbmp = Nothing
        End If
        If Not IsNothing(bmp) Then
            lastbmp = CType(bmp.Clone, Bitmap)
            bmp.Dispose()
            bmp = Nothing
        End If
        ' FileStream throws if the file is missing, and that exception is not caught here, in the
        ' constructor or in HandleTimer.
        Dim fs As New System.IO.FileStream(s, System.IO.FileMode.Open, System.IO.FileAccess.Read)
        Dim originBMP As Bitmap = CType(Bitmap.FromStream(fs), Bitmap)
        ' The decoded image is redrawn into a new 32-bit premultiplied ARGB bitmap so the stream
        ' and the decoded bitmap can be released; a bitmap read from a stream needs that stream to
        ' stay open.
        Dim img As New Bitmap(originBMP.Width, originBMP.Height, System.Drawing.Imaging.PixelFormat.Format32bppPArgb)
        Dim g As System.Drawing.Graphics = Graphics.FromImage(img)
        g.DrawImage(originBMP, New Rectangle(0, 0, originBMP.Width, originBMP.Height))
        g.Dispose()
        g = Nothing
        ' The copy takes DrawMod's DPI values as its resolution.
        img.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
        fs.Close()
        fs.Dispose()
        fs = Nothing
        originBMP.Dispose()
        originBMP = Nothing
        bmp = img
        ' Every new image starts its cross-fade from the first step.
        fadenr = 1
    End Sub

End Class
