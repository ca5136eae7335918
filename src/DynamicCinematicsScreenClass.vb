' Plays a paged cinematic built from the string list whose ID is rule variable 971. Each row gives
' a page number (column 0), a render mode (column 1), an image path under graphics/ (column 2) and
' a kind (column 3): kind 1 is the page's full background and kind 2 an image put into one of the
' slots. The constructor finds the lowest positive page and loads it. Left clicks, the space key
' or an expired timer move to the next higher page number. When no higher page exists, the bitmaps
' are freed and the screen returns to winterstart or dynamicscreen. For product 7 and up, a popup
' window placed at udsX, udsY, udsW, udsH takes clicks, mouse moves and tooltips inside its
' rectangle.
Partial Public Class DynamicCinematicsScreenClass
    Inherits ScreenClass
    ''' <summary>
    ''' 9999999 means "no page". The constructor lowers it to the smallest positive page number, and
    ''' the page search treats a result of 9999999 or more as "no more pages".
    ''' </summary>
    Dim pagenr As Integer = 9999999
    ''' <summary>
    ''' The highest page number found in the list, set only by the constructor.
    ''' </summary>
    Dim lastpagenr As Integer = 0
    Dim fullBmp As Bitmap
    ''' <summary>
    ''' loadPageStuff fills these slots in row order, but its ibmp &lt; 19 test means it only fills
    ''' indices 0 to 18.
    ''' </summary>
    Dim bmp(19) As Bitmap 'max 20 slots
    ''' <summary>
    ''' For each list row, holds the slot index its image was loaded into, or -1.
    ''' </summary>
    Dim bmpLink() As Integer 'linking from datatable entries to slots
    ''' <summary>
    ''' Start of the current text-rotation interval; HandleTimer bumps textRotateNumber and resets
    ''' this once textdur has passed.
    ''' </summary>
    Dim lastTime As Date = Now
    Dim textRotateNumber As Integer = 1
    Dim textSize As Integer = 0
    ''' <summary>
    ''' While timerActive is set, HandleTimer compares the time since timerStart with timerMs and
    ''' advances the page once that time is exceeded.
    ''' </summary>
    Dim timerActive As Boolean
    Dim timerMs As Integer
    Dim timerStart As Date
    Dim udsActive As Boolean
    Dim firstRenderDone As Boolean
    ''' <summary>
    ''' The popup fields describe the open window and its screen rectangle. udsContainsButton
    ''' decides whether left clicks are routed into the window, and udsTv0 is passed as the first
    ''' value to DoCheckSpecificEvent.
    ''' </summary>
    Dim UdsId As Integer
    Dim UdsWindow As WindowClass
    Dim udsX, udsY, udsW, udsH As Integer
    ''' <summary>
    ''' Keeps the id of an event whose click produced popup text; it is reset to 0 whenever the
    ''' popup is closed.
    ''' </summary>
    Dim udsNewEvent As Integer
    Dim udsContainsButton As Boolean
    Dim udsTv0 As Integer
    ''' <summary>
    ''' The cursor the form had on entry, put back on every path that leaves the screen.
    ''' </summary>
    Dim tempCursor As Cursor
    Public Sub New(ByRef tGame As GameClass, ByVal tformref As Form1)
        MyBase.New(tGame, -1, tformref)
        tempCursor = Game.FormRef.Cursor
        Game.FormRef.Cursor = Cursors.Default

        Dim dc As Integer
        Dim i1 As Integer = Game.HandyFunctionsObj.GetStringListByID(Game.Data.RuleVar(971))

        ' ReDim with Length gives Length + 1 elements, which matches the inclusive 0 To Length
        ' loops used everywhere.
        ReDim bmpLink(Game.Data.StringListObj(i1).Length)

        For dc = 0 To Game.Data.StringListObj(i1).Length
            ' Example: with rows for pages 0, 2 and 5, lastpagenr becomes 5 and pagenr becomes 2,
            ' because the > 0 test skips page 0. If no page is positive, pagenr stays 9999999 and
            ' no row matches when the page is loaded.
            If CDbl(Game.Data.StringListObj(i1).Data(dc, 0)) > lastpagenr Then lastpagenr = CInt(Game.Data.StringListObj(i1).Data(dc, 0))
            If CDbl(Game.Data.StringListObj(i1).Data(dc, 0)) > 0 And CDbl(Game.Data.StringListObj(i1).Data(dc, 0)) < pagenr Then pagenr = CInt(Game.Data.StringListObj(i1).Data(dc, 0))
        Next

        timerActive = False
        udsActive = False
        loadPageStuff(pagenr)
    End Sub
    ''' <summary>
    ''' A left click on an open popup that has a button is handled by the window. If the click gives
    ''' no event, it is swallowed. If it gives an event, the popup is closed and the event is run.
    ''' Otherwise, including a click on a popup without a button, the popup is closed and the page
    ''' advances.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As ScreenReturnClass
        Dim i1 As Integer
        Dim dc As Integer
        Dim ScrR As New ScreenReturnClass

        Dim UDSR As WindowReturnClass

        ' Sentinel for the search for the smallest page number above the current one.
        i1 = 9999999

        Dim i2 As Integer = Game.HandyFunctionsObj.GetStringListByID(Game.Data.RuleVar(971))

        If Game.Data.Product >= 7 Then

            If (udsActive) Then
                If (b = eMouseButton.Left) Then
                    If (udsContainsButton) Then
                        If IsNothing(UdsWindow) = False Then
                            ' This local shadows the field of the same name, so the field is
                            ' reached through Me.
                            Dim udsNewEvent As Integer = 0
                            If (x >= udsX And y >= udsY And x < udsX + udsW And y < udsY + udsH) Then
                                udsNewEvent = UdsWindow.SubPartList(0).Click(x - udsX, y - udsY, b)
                            End If
                            If (udsNewEvent > 0) Then
                                If IsNothing(UdsWindow) = False Then
                                    UdsWindow.Dispose()
                                    UdsWindow = Nothing
                                    UdsId = 0
                                    udsActive = False
                                    Me.udsNewEvent = 0
                                End If
                                Game.EventRelatedObj.DoCheckSpecificEvent(udsNewEvent, udsTv0, 0, 0, 0, 0, 0, 0, 0, False)
                                ' Popup text left behind by the event is consumed here. When there
                                ' is text, the event id is kept and the method returns without
                                ' turning the page.
                                Dim ss As String = Game.EditObj.UDSpopupText
                                Game.EditObj.UDSpopupText = ""
                                If (ss.Length > 0) Then
                                    Me.udsNewEvent = udsNewEvent
                                    ScrR.flag = True
                                    Return ScrR
                                End If
                                ' -999 marks an event that was fully handled, so the check below
                                ' falls through to the page advance.
                                udsNewEvent = -999
                            End If
                            ' Any other value, which is 0 when the click missed the window or hit
                            ' nothing, returns an empty result so the click does nothing.
                            If (udsNewEvent = -999) Then
                            Else
                                Return ScrR
                            End If
                            If IsNothing(UdsWindow) = False Then
                                UdsWindow.Dispose()
                                UdsWindow = Nothing
                                UdsId = 0
                                udsActive = False
                                Me.udsNewEvent = 0
                            End If
                        End If
                    Else
                        If IsNothing(UdsWindow) = False Then
                            UdsWindow.Dispose()
                            UdsWindow = Nothing
                            UdsId = 0
                            udsActive = False
                            udsNewEvent = 0
                        End If
                    End If
                End If
            End If

        End If

        ' Example: with the current page 2 and rows for 0, 2, 5 and 7, i1 ends at 5. Unlike the
        ' space-key search, this loop has no > 0 test.
        For dc = 0 To Game.Data.StringListObj(i2).Length
            If (CDbl(Game.Data.StringListObj(i2).Data(dc, 0)) < i1 AndAlso CDbl(Game.Data.StringListObj(i2).Data(dc, 0)) > pagenr) Then i1 = CInt(Game.Data.StringListObj(i2).Data(dc, 0))
        Next
        pagenr = i1

        If (pagenr >= 9999999) Then
            Game.FormRef.Cursor = tempCursor
            If (Game.EditObj.TestEarlyCinematics = 1) Then
                ScrR.NewScreen = GameScreens.winterstart
            Else
                ScrR.NewScreen = GameScreens.dynamicscreen
            End If
            ScrR.flag = True

            unloadAnyStuff()
        Else
            ' Cleared so the next draw treats the newly loaded page as not yet rendered.
            firstRenderDone = False
            loadPageStuff(pagenr)
            ScrR.flag = True
        End If
        Return ScrR
    End Function
    Public Overrides Function HandleTimer() As ScreenReturnClass
        Dim ScrR As New ScreenReturnClass
        If Game.Data.Product < 7 Then
            Return ScrR
        Else
            ' Example: textSize 20 gives 1000 + 20 * 30 = 1600 ms per text step.
            Dim textdur As Integer = 1000 + textSize * 30
            ' A 1 ms interval makes this handler run as often as the form timer allows.
            Game.FormRef.Timer1.Interval = 1
            Dim nt As Date = Now
            Dim tsp As TimeSpan = nt.Subtract(lastTime)
            If (timerActive) Then
                Dim timerDur As TimeSpan = nt.Subtract(timerStart)
                ' Elapsed time is the total number of milliseconds since the timer started.
                If (timerDur.TotalMilliseconds > timerMs) Then
                    ' On expiry the popup is closed first, so the simulated click below skips the
                    ' popup branch and goes straight to the page advance.
                    timerActive = False
                    If IsNothing(UdsWindow) = False Then
                        UdsWindow.Dispose()
                        UdsWindow = Nothing
                        UdsId = 0
                        udsActive = False
                        udsNewEvent = 0
                    End If
                    udsActive = False
                    Return HandleMouseClick(0, 0, 1)
                End If
            End If

            ' Only the Seconds and Milliseconds parts of the span are summed, so whole minutes are
            ' not counted.
            If tsp.Milliseconds + tsp.Seconds * 1000 > textdur Then
                lastTime = Now
                textRotateNumber += 1
                ScrR.flag = True
                Return ScrR
            Else
                Return ScrR
            End If
        End If
    End Function
    Public Overrides Function HandleKeyPress(ByVal nr As Integer) As ScreenReturnClass
        Dim dc, i1 As Integer
        Dim ScrR As New ScreenReturnClass

        Dim UDSR As New WindowReturnClass

        ' Keys are ignored while a popup is shown, which leaves it to mouse clicks or the timer.
        If (udsActive) Then
            Return ScrR
        End If


        ' Any exception thrown while handling a key is caught, and the result built so far is
        ' returned.
        Try
            If (nr = Keys.Escape) Then
                Game.FormRef.Cursor = tempCursor
                If (Game.EditObj.TestEarlyCinematics = 1) Then
                    ScrR.NewScreen = GameScreens.winterstart
                Else
                    ScrR.NewScreen = GameScreens.dynamicscreen
                End If
                ScrR.flag = True
                unloadAnyStuff()
                Return ScrR
            End If
            If (nr = Keys.Space) Then
                i1 = 9999999

                Dim i2 As Integer = Game.HandyFunctionsObj.GetStringListByID(Game.Data.RuleVar(971))

                For dc = 0 To Game.Data.StringListObj(i2).Length
                    ' Same search as the mouse path but limited to positive pages. Example:
                    ' current page 2 and rows for 0, 3 and 4 gives 3.
                    If (CDbl(Game.Data.StringListObj(i2).Data(dc, 0)) > 0 And CDbl(Game.Data.StringListObj(i2).Data(dc, 0)) < i1 AndAlso CDbl(Game.Data.StringListObj(i2).Data(dc, 0)) > pagenr) Then i1 = CInt(Game.Data.StringListObj(i2).Data(dc, 0))
                Next
                pagenr = i1

                If (pagenr >= 9999999) Then
                    Game.FormRef.Cursor = tempCursor
                    If (Game.EditObj.TestEarlyCinematics = 1) Then
                        ScrR.NewScreen = GameScreens.winterstart
                    Else
                        ScrR.NewScreen = GameScreens.dynamicscreen
                    End If
                    ScrR.flag = True
                    unloadAnyStuff()
                    Return ScrR
                End If
                firstRenderDone = False
                ' Advancing by key closes any popup without running its event.
                If IsNothing(UdsWindow) = False Then
                    UdsWindow.Dispose()
                    UdsWindow = Nothing
                End If
                udsActive = False
                udsNewEvent = 0

                loadPageStuff(pagenr)
                ScrR.flag = True

            End If
        Catch

        End Try
        Return ScrR
    End Function
    ''' <summary>
    ''' Frees the background and all 20 slots. It runs before each page load and whenever the screen
    ''' is left.
    ''' </summary>
    Sub unloadAnyStuff()
        If IsNothing(fullBmp) = False Then
            fullBmp.Dispose()
            fullBmp = Nothing
        End If
        For dc = 0 To 19
            If IsNothing(bmp(dc)) = False Then
                bmp(dc).Dispose()
                bmp(dc) = Nothing
            End If
        Next
    End Sub
    ''' <summary>
    ''' Rows are matched against the field pagenr rather than nr; every shown caller passes pagenr.
    ''' </summary>
    Sub loadPageStuff(ByVal nr As Integer)
        Dim dc, bnr As Integer
        Dim s As String
        Dim ibmp As Integer = 0

        Dim rootPath As String = Game.AppPath + "graphics/"

        unloadAnyStuff()

        Dim i2 As Integer = Game.HandyFunctionsObj.GetStringListByID(Game.Data.RuleVar(971))
        ReDim bmpLink(Game.Data.StringListObj(i2).Length)

        For dc = 0 To Game.Data.StringListObj(i2).Length
            ' A kind 1 row of the current page becomes the background. If several match, each load
            ' disposes the previous one, so the last row wins.
            If (Val(Game.Data.StringListObj(i2).Data(dc, 3)) = 1 AndAlso Val(Game.Data.StringListObj(i2).Data(dc, 0)) = pagenr) Then
                s = rootPath + Game.Data.StringListObj(i2).Data(dc, 2)
                loadSpecificFullBmp(s)
            End If
        Next

        For dc = 0 To Game.Data.StringListObj(i2).Length
            ' Every row is reset to -1 first, so rows of other pages or kinds stay unlinked.
            bmpLink(dc) = -1
            If ((Val(Game.Data.StringListObj(i2).Data(dc, 3) = 2)) And (ibmp < 19) AndAlso Val(Game.Data.StringListObj(i2).Data(dc, 0)) = pagenr) Then
                ' Column 1 is passed as the render mode. Example: three kind 2 rows on a page take
                ' slots 0, 1 and 2, and a 20th such row gets no slot.
                bnr = CInt(Val(Game.Data.StringListObj(i2).Data(dc, 1)))
                s = rootPath + Game.Data.StringListObj(i2).Data(dc, 2)
                loadSpecificBmp(s, ibmp, bnr)
                bmpLink(dc) = ibmp
                ibmp += 1 'i can load 19 slots from within the datatable, so when we run out, the slot just wont be visible
            End If
        Next

    End Sub
    ''' <summary>
    ''' Reads the file, redraws it into a 32bpp premultiplied ARGB bitmap, optionally recolours it,
    ''' applies the DrawMod DPI and stores it in the slot after disposing the old one.
    ''' </summary>
    Sub loadSpecificBmp(ByVal s As String, ByVal slot As Integer, Optional ByVal specialRenderMode As Integer = -1)
        If IsNothing(bmp(slot)) = False Then
            bmp(slot).Dispose()
            bmp(slot) = Nothing
        End If
        Dim fileStream As New System.IO.FileStream(s, IO.FileMode.Open, IO.FileAccess.Read)
        Dim g As Graphics = Nothing
        Try
        Dim bm2 As Bitmap = CType(Bitmap.FromStream(fileStream), Bitmap)
        ' Bitmap.FromStream needs its stream for the image's lifetime. Drawing into a new bitmap
        ' lets both the stream and bm2 be disposed afterwards.
        Dim bm As New Bitmap(bm2.Width, bm2.Height, Imaging.PixelFormat.Format32bppPArgb)
        g = Graphics.FromImage(bm)

        g.DrawImage(bm2, New Rectangle(0, 0, bm2.Width, bm2.Height))

        If specialRenderMode = 1 Then
            SpecialRenderMode1(g, bm)
        End If
        If specialRenderMode = 2 Then
            SpecialRenderMode2(g, bm)
        End If
        g.Dispose()
        g = Nothing
        bm.SetResolution(DrawMod.DPIx, DrawMod.DPIy)

        fileStream.Close()
        fileStream.Dispose()
        fileStream = Nothing

        bm2.Dispose()
        bm2 = Nothing

        bmp(slot) = bm
        Finally
            ' These only matter when an exception skipped the disposal above, because the success
            ' path already set g and fileStream to Nothing.
            If IsNothing(g) = False Then g.Dispose()
            If IsNothing(fileStream) = False Then fileStream.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Turns the image into green monochrome pixel by pixel: green becomes the largest of R, G and
    ''' B, and alpha is kept. Example: ARGB (255, 200, 50, 100) becomes (255, 0, 200, 0).
    ''' </summary>
    Public Sub SpecialRenderMode1(ByRef g As Graphics, ByRef b As Bitmap)
        Dim c As Color
        Dim x, y As Integer, rr, gg, bb As Integer, x1, x2 As Integer, w, h As Integer, a As Integer
        x1 = 0
        x2 = b.Width - 1
        For y = 0 To b.Height - 1
            For x = x1 To x2
                c = b.GetPixel(x, y)
                gg = Math.Max(c.B, Math.Max(c.R, c.G))
                a = c.A
                b.SetPixel(x, y, Color.FromArgb(a, 0, gg, 0))
            Next
        Next
    End Sub
    Public Sub SpecialRenderMode2(ByRef g As Graphics, ByRef b As Bitmap)
        Dim c As Color
        Dim x, y As Integer, rr, gg, bb As Integer, x1, x2 As Integer, w, h As Integer, a As Integer
        x1 = 0
        x2 = b.Width - 1
        For y = 0 To b.Height - 1
            For x = x1 To x2
                c = b.GetPixel(x, y)
                gg = Math.Max(c.B, Math.Max(c.R, c.G))
                a = c.A

                ' Mode 2 also makes a 20 pixel border fully transparent. Example: at width 100, x2
                ' is 99, so columns 0 to 19 and 80 to 99 get alpha 0.
                If (x < 20) Or (x > x2 - 20) Or (y < 20) Or (y > b.Height - 1 - 20) Then a = 0

                b.SetPixel(x, y, Color.FromArgb(a, 0, gg, 0))
            Next
        Next
    End Sub

    ''' <summary>
    ''' Same load and copy steps as loadSpecificBmp, without recolouring, and the result goes into
    ''' fullBmp.
    ''' </summary>
    Sub loadSpecificFullBmp(ByVal s As String)
        If IsNothing(fullBmp) = False Then
            fullBmp.Dispose()
            fullBmp = Nothing
        End If

        Dim fileStream As New System.IO.FileStream(s, IO.FileMode.Open, IO.FileAccess.Read)
        Try
        Dim bm2 As Bitmap = CType(Bitmap.FromStream(fileStream), Bitmap)
        Dim bm As New Bitmap(bm2.Width, bm2.Height, Imaging.PixelFormat.Format32bppPArgb)
        Dim g As Graphics = Graphics.FromImage(bm)

        g.DrawImage(bm2, New Rectangle(0, 0, bm2.Width, bm2.Height))
        g.Dispose()
        g = Nothing
        bm.SetResolution(DrawMod.DPIx, DrawMod.DPIy)

        fileStream.Close()
        fileStream.Dispose()
        fileStream = Nothing

        bm2.Dispose()
        bm2 = Nothing

        fullBmp = bm
        Finally
            If IsNothing(fileStream) = False Then fileStream.Dispose()
        End Try
    End Sub
    Public Overrides Function HandleMouseMove(ByVal x As Integer, ByVal y As Integer) As ScreenReturnClass
        Dim ScrR As New ScreenReturnClass
        ScrR = MyBase.HandleMouseMove(x, y)

        If Game.Data.Product >= 7 AndAlso udsActive AndAlso IsNothing(UdsWindow) = False Then
            If (x >= udsX And y >= udsY And x < udsX + udsW And y < udsY + udsH) Then
                ' Coordinates are made relative to the popup. A redraw is flagged only when the
                ' window reports a change.
                If (UdsWindow.SubPartList(0).HandleMouseMove(x - udsX, y - udsY)) Then
                    ScrR.flag = True
                End If
            End If
        End If

        Return ScrR
    End Function
    Public Overrides Sub HandleTooltip(ByVal x As Integer, ByVal y As Integer, Optional ByVal skipReset As Boolean = False)
        If Game.Data.Product < 7 Then
            MyBase.HandleTooltip(x, y, skipReset)
            Exit Sub
        End If
        ' The tip fields are cleared here, the popup fills them if the pointer is over it, and
        ' then the base handler runs with skipReset set to True.
        Game.EditObj.TipColor = 0
        Game.EditObj.TipText = ""
        Game.EditObj.TipTitle = ""
        Game.EditObj.TipButton = False
        If udsActive AndAlso IsNothing(UdsWindow) = False Then
            If (x >= udsX And y >= udsY And x < udsX + udsW And y < udsY + udsH) Then
                UdsWindow.SubPartList(0).HandleToolTip(x - udsX, y - udsY)
            End If
        End If

        MyBase.HandleTooltip(x, y, True)

    End Sub

End Class
