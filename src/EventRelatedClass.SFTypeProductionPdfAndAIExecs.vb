' Implements a set of event exec commands. Each method takes five arguments and writes straight
' into the game's data objects (SF types, locations, units, regimes, peoples, location types) or
' into the editor state. The methods keep no fields of their own; they work only through game and
' BitmapStore. ExecWritePDF is the largest: it parses a dynamic-data description, lays out text
' and pictures on A4 pages with PdfSharp, adds a title, a frame and a page number to every page,
' and saves the file. ExecAIAutoChangeProd picks new production for a location by a weighted
' random draw over the units under that location's HQ.
Imports System.Windows.Forms
Imports System.Drawing.Imaging
Imports System.Drawing
Imports IrrKlang

Partial Public Class EventRelatedClass

    'exec section
    Public Sub ExecSetSFTypeVar(ByVal sft As Int32, ByVal var As Int32, ByVal dat3 As Int32, ByVal dat4 As Int32, ByVal datastring As String)
        ' Stores dat3 into the chosen variable slot of the SF type with no range check, so sft and
        ' var must be valid indexes.
        game.Data.SFTypeObj(sft).SFTypeVar(var) = dat3
    End Sub
    ''' <summary>
    ''' Changes one production slot of the location on the hex currently selected in the editor
    ''' (AreaX, AreaY on map 0). Nothing happens when no hex is selected, when the hex has no
    ''' location, or when slot is outside 0 to 3.
    ''' </summary>
    Public Sub ExecSetProduction(ByVal slot As Int32, ByVal prod As Int32, ByVal perc As Int32, ByVal rema As Int32, ByVal datastring As String)
        If game.EditObj.AreaX > -1 And game.EditObj.AreaY > -1 Then
            Dim loc As Int32 = game.Data.MapObj(0).HexObj(game.EditObj.AreaX, game.EditObj.AreaY).Location
            If loc > -1 AndAlso (slot >= 0 And slot <= 3) Then
                game.Data.LocObj(loc).Production(slot) = prod
                game.Data.LocObj(loc).ProdPercent(slot) = perc
                ' Any rema below 1 clears the production points already built up in the slot; a
                ' rema of 1 or more keeps them, so a change of item can either restart or carry
                ' over progress.
                If rema < 1 Then game.Data.LocObj(loc).ProdPointRemainder(slot) = 0
            End If
        End If
    End Sub
    
    ''' <summary>
    ''' Each of the three percentages is applied only if it lies in 0 to 100, so passing -1 or any
    ''' other out-of-range value leaves that order unchanged.
    ''' </summary>
    Public Sub ExecSetUnitStandingOrders(ByVal unr As Int32, ByVal dat2 As Int32, ByVal dat3 As Int32, ByVal dat4 As Int32, ByVal datastring As String)
        If dat2 >= 0 And dat2 <= 100 Then
            ' dat2 is inverted before it is stored: dat2 = 30 gives SODefendPercent = 70.
            game.Data.UnitObj(unr).SODefendPercent = 100 - dat2
        End If
        If dat3 >= 0 And dat3 <= 100 Then
            game.Data.UnitObj(unr).SOSupReqPercent = dat3
        End If
        If dat4 >= 0 And dat4 <= 100 Then
            game.Data.UnitObj(unr).SOReplacementPercent = dat4
        End If
    End Sub
    ''' <summary>
    ''' Renames the unit. If the unit is linked to a historical unit, it also renames every other
    ''' unit sharing that historical entry, renames the historical record itself and sets that
    ''' record's counter string from dat3.
    ''' </summary>
    Public Sub ExecSetUnitName(ByVal unr As Int32, ByVal nam As String, ByVal dat3 As String, ByVal dat4 As Int32, ByVal datastring As String)
        Dim nr As Int32
        Dim hist As Int32
        hist = game.Data.UnitObj(unr).Historical
        For nr = 0 To game.Data.UnitCounter
            ' And binds tighter than Or, so this reads (same historical And hist > -1) Or nr =
            ' unr. A unit without a historical link (hist = -1) therefore renames only itself.
            If game.Data.UnitObj(nr).Historical = hist And hist > -1 Or nr = unr Then
                game.Data.UnitObj(nr).Name = nam
            End If
        Next
        If hist > -1 Then
            game.Data.HistoricalUnitObj(hist).Name = nam
            game.Data.HistoricalUnitObj(hist).CounterString = dat3
        End If
    End Sub
    ''' <summary>
    ''' Builds a PDF from the dynamic-data string dat1, saves it as dat2.pdf and puts useTitle at
    ''' the top of every page. Layout uses a running cursor: Elementrow is the y position and
    ''' restarts at boret (80) on each new page, while Elementcolumn is border (60) plus the
    ''' element's x. New pages come from explicit PageBreak elements and from text or pictures that
    ''' would run past Page.Height - 80.
    ''' </summary>
    Public Sub ExecWritePDF(ByVal dat1 As String, ByVal dat2 As String, ByVal useTitle As String, ByVal dat4 As Int32, ByVal datastring As String)
        Dim elementcounter As Int32
        Dim WritePDF As String
        Dim pdfname As String
        WritePDF = dat1
        pdfname = dat2 + ".pdf"

        ' PaperScale enlarges the width and height handed to the text layout and scales the
        ' line-height margin used in the overflow test.
        Dim PaperScale As Single = 1.1
        Dim FontScale As Single = 1.3

        Dim border, boret, Elementrow, Elementcolumn As Int32
        Dim Document As PdfSharp.Pdf.PdfDocument
        Dim Page As PdfSharp.Pdf.PdfPage
        Dim gfx As PdfSharp.Drawing.XGraphics
        border = 60
        boret = 80
        Elementrow = boret
        Document = New PdfSharp.Pdf.PdfDocument
        Page = Document.AddPage
        Page.Size = PdfSharp.PageSize.A4
        gfx = PdfSharp.Drawing.XGraphics.FromPdfPage(Page)

        Dim dd As New DynamicData(WritePDF)

        ' bmp and loadedbackimage cache the current background. A new bitmap is loaded only when
        ' the requested image name differs from the last one, and the same bitmap is redrawn on
        ' every following page until a later PageBreak names a different image.
        Dim bmp As System.Drawing.Bitmap = Nothing
        Dim loadedbackimage As String = ""
        Dim backimage As String = ""
        If dd.elementCounter > -1 Then
            ' A PageBreak as the very first element does not add a page; it only supplies the
            ' background for page 1. Image names of one character or less count as no image.
            If dd.element(0).type = DynamicType.PageBreak Then
                If dd.element(0).image.Length > 1 Then
                    backimage = dd.element(0).image
                End If
            End If
        End If
        If backimage <> loadedbackimage Then
            Try
                If backimage.Length > 1 Then
                    bmp = BitmapStore.LoadBitmap(game.AppPath + backimage)
                Else
                    bmp = Nothing
                End If
            Catch

            End Try
            ' If loading throws, bmp keeps its previous value (Nothing on page 1), but
            ' loadedbackimage still records the new name, so that name is not retried.
            loadedbackimage = backimage
        End If

        ' PdfImage turns the bitmap into an XImage, which is stretched over the whole page.
        If Not IsNothing(bmp) Then
            Dim im As PdfSharp.Drawing.XImage
            im = PdfImage(bmp)
            gfx.DrawImage(im, 0, 0, Page.Width.Point, Page.Height.Point)
        End If
        'write page no 1
        Dim PageNo As Int32 = 1
        Dim fonto As PdfSharp.Drawing.XPdfFontOptions = New PdfSharp.Drawing.XPdfFontOptions(PdfSharp.Pdf.PdfFontEncoding.Unicode, PdfSharp.Pdf.PdfFontEmbedding.Default)
        Dim brusho As New PdfSharp.Drawing.XSolidBrush(PdfColor(Drawing.Color.Gray))
        Dim pen As New PdfSharp.Drawing.XPen(PdfColor(Drawing.Color.LightGray))
        ' Every page gets the same decoration: a double light-gray frame inset 40 and 42 points at
        ' the sides and 60 and 62 points at top and bottom, the title centred at y 40, and the
        ' page number centred just above the bottom 60 points, all in ARIAL.TTF at size 10.
        gfx.DrawRectangle(pen, New PdfSharp.Drawing.XRect(40, 60, Page.Width - 80, Page.Height - 120))
        gfx.DrawRectangle(pen, New PdfSharp.Drawing.XRect(42, 62, Page.Width - 84, Page.Height - 124))
        Dim FontNumber As Int32 = game.AddDynFont("ARIAL.TTF", 10, 0, True)
        brusho = New PdfSharp.Drawing.XSolidBrush(PdfColor(Drawing.Color.LightGray))
        Dim fo As PdfSharp.Drawing.XFont = PdfFont(game.DynFont(FontNumber), fonto)
        gfx.DrawString(useTitle, fo, brusho, New PdfSharp.Drawing.XRect(0, 40, Page.Width, Page.Height), PdfSharp.Drawing.XStringFormats.TopCenter)
        gfx.DrawString("Page 1", fo, brusho, New PdfSharp.Drawing.XRect(0, Page.Height - 60, Page.Width, 20), PdfSharp.Drawing.XStringFormats.BottomCenter)

        'loop all documents
        For elementcounter = 0 To dd.elementCounter
            ' Each later PageBreak element starts a new page, which may have a new background. It
            ' then redraws the decoration and resets the cursor to the top margin.
            If dd.element(elementcounter).type = DynamicType.PageBreak And elementcounter > 0 Then
                Page = Document.AddPage
                PageNo += 1
                Page.Size = PdfSharp.PageSize.A4
                gfx = PdfSharp.Drawing.XGraphics.FromPdfPage(Page)
                backimage = dd.element(elementcounter).image
                If backimage <> loadedbackimage Then
                    Try
                        If backimage.Length > 1 Then
                            bmp = BitmapStore.LoadBitmap(game.AppPath + backimage)
                        Else
                            bmp = Nothing
                        End If
                    Catch

                    End Try
                    loadedbackimage = backimage
                End If

                If Not IsNothing(bmp) Then
                    Dim im2 As PdfSharp.Drawing.XImage
                    im2 = PdfImage(bmp)
                    gfx.DrawImage(im2, 0, 0, Page.Width.Point, Page.Height.Point)
                End If

                pen = New PdfSharp.Drawing.XPen(PdfColor(Drawing.Color.LightGray))
                gfx.DrawRectangle(pen, New PdfSharp.Drawing.XRect(40, 60, Page.Width - 80, Page.Height - 120))
                gfx.DrawRectangle(pen, New PdfSharp.Drawing.XRect(42, 62, Page.Width - 84, Page.Height - 124))
                FontNumber = game.AddDynFont("ARIAL.TTF", 10, 0, True)
                brusho = New PdfSharp.Drawing.XSolidBrush(PdfColor(Drawing.Color.LightGray))
                fo = PdfFont(game.DynFont(FontNumber), fonto)
                gfx.DrawString(useTitle, fo, brusho, New PdfSharp.Drawing.XRect(0, 40, Page.Width, Page.Height), PdfSharp.Drawing.XStringFormats.TopCenter)
                gfx.DrawString("Page " + PageNo.ToString, fo, brusho, New PdfSharp.Drawing.XRect(0, Page.Height - 60, Page.Width, 20), PdfSharp.Drawing.XStringFormats.BottomCenter)
                Elementrow = boret
            End If

            ' A text field is wrapped into lines by TextAreaClass2 and then drawn line by line.
            ' The font is looked up once with the last AddDynFont argument False to build the
            ' lines, then again with True before PdfFont converts it, in the same way as the
            ' header font.
            If dd.element(elementcounter).type = DynamicType.TextField Then
                'line
                FontNumber = game.AddDynFont(dd.element(elementcounter).fontName, dd.element(elementcounter).fontSize, dd.element(elementcounter).fontStyle, False)
                ' A FontNumber of -1 skips the whole field, including its text.
                If FontNumber > -1 Then
                    Elementcolumn = (border + CInt(dd.element(elementcounter).x)) 
                    ' y is relative: it moves the cursor down from where the previous element
                    ' ended, not from the top of the page.
                    Elementrow += (dd.element(elementcounter).y) 
                    Dim w, h As Int32
                    ' The wrap width is what remains to the right of the column minus one more
                    ' border. On A4 (about 595 points wide), x = 5 gives Elementcolumn 65, w = 470
                    ' and a layout width of CInt(470 * 1.1) = 517.
                    w = Page.Width - (border + Elementcolumn)
                    h = 600

                    Dim ListObj As New TextAreaClass2(game, CInt(w * PaperScale), CInt(h * PaperScale / dd.element(elementcounter).lineHeight), game.DynFont(FontNumber), dd.element(elementcounter).texty, CInt(dd.element(elementcounter).lineHeight * PaperScale), Nothing, -1, -1, True, True, 0, _
                            False, dd.element(elementcounter).color.R, dd.element(elementcounter).color.G, dd.element(elementcounter).color.B, dd.element(elementcounter).color.A, False, True, False, True, False)
                    FontNumber = game.AddDynFont(dd.element(elementcounter).fontName, dd.element(elementcounter).fontSize, dd.element(elementcounter).fontStyle, True)
                    fo = PdfFont(game.DynFont(FontNumber), fonto)
                    brusho = New PdfSharp.Drawing.XSolidBrush(PdfColor(dd.element(elementcounter).color))
                    ' Each wrapped line is checked before it is drawn. With lineHeight 20 on a
                    ' page about 842 points tall, a line starting below 842 - 80 - 22 = 740 moves
                    ' to a fresh page. The cursor then advances by the unscaled lineHeight.
                    For linenr As Int32 = 0 To ListObj.ListObj(0).ListCount
                        If Elementrow > Page.Height - boret * 1 - dd.element(elementcounter).lineHeight * PaperScale Then
                            ' The overflow page repeats the current background and the page
                            ' decoration. Afterwards it restores the field's own font and colour,
                            ' because the decoration code overwrote fo and brusho.
                            Page = Document.AddPage
                            Page.Size = PdfSharp.PageSize.A4
                            PageNo += 1
                            gfx = PdfSharp.Drawing.XGraphics.FromPdfPage(Page)
                            If Not IsNothing(bmp) Then
                                Dim im2 As PdfSharp.Drawing.XImage
                                im2 = PdfImage(bmp)
                                gfx.DrawImage(im2, 0, 0, Page.Width.Point, Page.Height.Point)
                            End If
                            pen = New PdfSharp.Drawing.XPen(PdfColor(Drawing.Color.LightGray))
                            gfx.DrawRectangle(pen, New PdfSharp.Drawing.XRect(40, 60, Page.Width - 80, Page.Height - 120))
                            gfx.DrawRectangle(pen, New PdfSharp.Drawing.XRect(42, 62, Page.Width - 84, Page.Height - 124))

                            FontNumber = game.AddDynFont("ARIAL.TTF", 10, 0, True)
                            brusho = New PdfSharp.Drawing.XSolidBrush(PdfColor(Drawing.Color.LightGray))
                            fo = PdfFont(game.DynFont(FontNumber), fonto)
                            gfx.DrawString(useTitle, fo, brusho, New PdfSharp.Drawing.XRect(0, 40, Page.Width, Page.Height), PdfSharp.Drawing.XStringFormats.TopCenter)
                            gfx.DrawString("Page " + PageNo.ToString, fo, brusho, New PdfSharp.Drawing.XRect(0, Page.Height - 60, Page.Width, 20), PdfSharp.Drawing.XStringFormats.BottomCenter)

                            FontNumber = game.AddDynFont(dd.element(elementcounter).fontName, dd.element(elementcounter).fontSize, dd.element(elementcounter).fontStyle, True)
                            fo = PdfFont(game.DynFont(FontNumber), fonto)
                            brusho = New PdfSharp.Drawing.XSolidBrush(PdfColor(dd.element(elementcounter).color))
                            Elementrow = boret
                        End If
                        Dim newrow As String
                        newrow = ListObj.ListObj(0).ListName(linenr)

                        gfx.DrawString(newrow, fo, brusho, New PdfSharp.Drawing.XRect(Elementcolumn, Elementrow, Page.Width, Page.Height), PdfSharp.Drawing.XStringFormats.TopLeft)
                        Elementrow += dd.element(elementcounter).lineHeight
                    Next

                End If


            End If

            ' A picture comes from an event picture index or from a historical unit portrait; when
            ' both are given, the portrait wins because it is checked second. An element with
            ' neither draws nothing and does not move the cursor.
            If dd.element(elementcounter).type = DynamicType.PictureField Then
                Dim found As Boolean = False
                Dim pic, picw, pich As Int32

                Elementcolumn = (border + CInt(dd.element(elementcounter).x)) 
                If dd.element(elementcounter).eventPicture > -1 Then
                    found = True
                    pic = game.Data.EventPicNr(dd.element(elementcounter).eventPicture)
                End If
                ' historicalUnitPortrait holds an ID that is mapped to a historical unit index.
                ' IDs of 0 or less are ignored even if the lookup succeeds.
                Dim portraitnr As Integer = game.HandyFunctionsObj.GetHistoricalUnitByID(dd.element(elementcounter).historicalUnitPortrait)
                If dd.element(elementcounter).historicalUnitPortrait > 0 AndAlso portraitnr > -1 Then
                    found = True
                    pic = game.Data.HistoricalUnitObj(portraitnr).CommanderSpriteID
                End If
                If found = True Then
                    ' The size starts from the stored sprite and is rescaled in three steps, each
                    ' keeping the aspect ratio: to the element's w, then to fit the page width,
                    ' then to fit the page height. Example: a 400 x 300 sprite with w = 200
                    ' becomes 200 x 150. At Elementcolumn 300 it would end at 500, past 595 - 120
                    ' = 475, so it becomes 475 x 356.
                    picw = BitmapStore.GetWidth(pic, 0)
                    pich = BitmapStore.Getheight(pic, 0)
                    If dd.element(elementcounter).w <> picw Then
                        Dim oldw As Int32
                        oldw = picw
                        picw = dd.element(elementcounter).w
                        pich = CInt(pich * (picw / oldw))
                    End If
                    If Elementcolumn + picw > Page.Width - border * 2 Then
                        Dim oldw As Int32
                        oldw = picw
                        picw = Page.Width - border * 2
                        pich = CInt(pich * (picw / oldw))
                    End If

                    If pich > Page.Height - boret * 2 Then
                        Dim oldh As Int32
                        oldh = pich
                        pich = Page.Height - boret * 2
                        picw = CInt(picw * (pich / oldh))
                    End If


                    ' A picture that would end more than 5 points below Page.Height - 80 starts a
                    ' new page with the same background and decoration, and the picture is drawn
                    ' at the top margin.
                    If Elementrow + pich - 5 > Page.Height - boret * 1 Then
                        Page = Document.AddPage
                        Page.Size = PdfSharp.PageSize.A4
                        gfx = PdfSharp.Drawing.XGraphics.FromPdfPage(Page)
                        If Not IsNothing(bmp) Then
                            Dim im2 As PdfSharp.Drawing.XImage
                            im2 = PdfImage(bmp)
                            gfx.DrawImage(im2, 0, 0, Page.Width.Point, Page.Height.Point)
                        End If

                        PageNo += 1
                        pen = New PdfSharp.Drawing.XPen(PdfColor(Drawing.Color.LightGray))
                        gfx.DrawRectangle(pen, New PdfSharp.Drawing.XRect(40, 60, Page.Width - 80, Page.Height - 120))
                        gfx.DrawRectangle(pen, New PdfSharp.Drawing.XRect(42, 62, Page.Width - 84, Page.Height - 124))

                        FontNumber = game.AddDynFont("ARIAL.TTF", 10, 0, True)
                        brusho = New PdfSharp.Drawing.XSolidBrush(PdfColor(Drawing.Color.LightGray))
                        fo = PdfFont(game.DynFont(FontNumber), fonto)
                        gfx.DrawString(useTitle, fo, brusho, New PdfSharp.Drawing.XRect(0, 40, Page.Width, Page.Height), PdfSharp.Drawing.XStringFormats.TopCenter)
                        gfx.DrawString("Page " + PageNo.ToString, fo, brusho, New PdfSharp.Drawing.XRect(0, Page.Height - 60, Page.Width, 20), PdfSharp.Drawing.XStringFormats.BottomCenter)

                        Elementrow = boret
                    End If
                    ' The picture is drawn at its scaled size directly under the previous element,
                    ' and the cursor moves below it; the element's own y is not read for pictures.
                    Dim img As PdfSharp.Drawing.XImage = PdfImage(BitmapStore.GetBitmap(pic, 0))
                    gfx.DrawImage(img, Elementcolumn, Elementrow, picw, pich)
                    Elementrow += pich
                End If

            End If
        Next

        ' Saving happens only after every element is laid out. On success the file name is
        ' recorded in EditObj.pdfGenerated; on any failure a message box is shown and pdfGenerated
        ' keeps its old value. The document is disposed in both cases.
        Try
            Document.Save(game.AppPath + "documentation/" + pdfname)
            game.EditObj.pdfGenerated = pdfname
        Catch
            MsgBox("Did not manage to write a PDF to your system, but please check the reports tab in-game for your game evaluation.", , "Decisive Campaigns : Ardennes")
        End Try
        Document.Dispose()
    End Sub
    ''' <summary>
    ''' dat1 = 0 turns alternate round dating off by clearing both fields. dat1 = 1 sets
    ''' AlternateRound to dat2 and clears AlternateRound2. Any other dat1 changes nothing.
    ''' </summary>
    Public Sub ExecDateMode(ByVal dat1 As Int32, ByVal dat2 As Int32, ByVal dat3 As Int32, ByVal dat4 As Int32, ByVal datastring As String)
        If dat1 = 0 Then
            game.Data.AlternateRound = -1
            game.Data.AlternateRound2 = -1
        ElseIf dat1 = 1 Then
            game.Data.AlternateRound = dat2
            game.Data.AlternateRound2 = -1
        End If
    End Sub
    ''' <summary>
    ''' Reassigns the people of the unit's SFs: only those whose People equals pplold, or all of
    ''' them when pplold is -1. Unit numbers outside 0 to UnitCounter are ignored.
    ''' </summary>
    Public Sub ExecUnitPeopleModify(ByVal unr As Int32, ByVal pplold As Int32, ByVal pplnew As Int32, ByVal dat4 As Int32, ByVal datastring As String)
        If unr < 0 Or unr > game.Data.UnitCounter Then Exit Sub
        Dim SFCounter, SF As Int32
        For SFCounter = 0 To game.Data.UnitObj(unr).SFCount
            SF = game.Data.UnitObj(unr).SFList(SFCounter)
            If game.Data.SFObj(SF).People = pplold Or pplold = -1 Then
                game.Data.SFObj(SF).People = pplnew
            End If
        Next
    End Sub
    Public Sub ExecSetUnitSelected(ByVal unr As Int32, ByVal pplold As Int32, ByVal pplnew As Int32, ByVal dat4 As Int32, ByVal datastring As String)
        game.EditObj.UnitSelected = unr
    End Sub
    ''' <summary>
    ''' Chooses new production for location loc based on the units under its HQ. When fromitemtyp
    ''' and fromaigroup are both -1, or when all four slots are empty, it picks one item for slot 0
    ''' and gives it 100 percent. Otherwise it revisits each filled slot that produces fromitemtyp,
    ''' or an SF type with a positive AIRoleScore for fromaigroup, and replaces only that slot's
    ''' item. Locations without an HQ are left alone.
    ''' </summary>
    Public Sub ExecAIAutoChangeProd(ByVal loc As Int32, ByVal fromitemtyp As Int32, ByVal fromaigroup As Int32, ByVal tooaigroup As Int32, ByVal datastring As String)
        Dim slot, b, u, fit As Int32
        If game.Data.LocObj(loc).HQ = -1 Then Exit Sub

        If game.Data.LocObj(loc).Production(0) = -1 AndAlso game.Data.LocObj(loc).Production(1) = -1 _
        AndAlso game.Data.LocObj(loc).Production(2) = -1 AndAlso game.Data.LocObj(loc).Production(3) = -1 Then
            fromitemtyp = -1
            fromaigroup = -1
        End If
        If fromitemtyp = -1 And fromaigroup = -1 Then
            Dim tmp As New SimpleList
            Dim totalpts, pts, unitstot, resulta, fittype As Int32
            totalpts = 0
            ' The candidates are units of the regime whose turn it is that sit in the HQ chain and
            ' have positive power points; each candidate is weighted by those points.
            For u = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(u).Regime = game.Data.Turn Then
                    If game.HandyFunctionsObj.IsUnitInHQChain(u, game.Data.LocObj(loc).HQ) = True Then
                        pts = game.HandyFunctionsObj.GetPowerPtsAbsolute(u, False, True)
                        If pts > 0 Then
                            totalpts += pts
                            tmp.Add(u, pts, 0, 0, 0, 0, 0, True, False)
                        End If
                    End If
                End If
            Next

            If totalpts > 0 Then
                ' Weighted draw: a random number in 0 to the total is compared with running sums,
                ' and the first unit whose sum plus 1 reaches it is chosen. With weights 30 and
                ' 50, a draw of 31 still picks the first unit (31 <= 30 + 1), and a draw of 40
                ' picks the second.
                totalpts = CInt(Rnd() * totalpts)
                'find unit type to rebuild
                resulta = -1
                unitstot = 0
                For u = 0 To tmp.Counter
                    unitstot += tmp.Weight(u)
                    If totalpts <= unitstot + 1 Then
                        ' A tooaigroup of -1 hands the choice to ProdGetPPItem for the location.
                        ' Otherwise FindBestSuitedItemType matches the chosen unit against the
                        ' target AI group, with the slot's percent times the location type's
                        ' MaxProd as capacity. slot is never assigned in this branch, so it is 0
                        ' here.
                        If tooaigroup = -1 Then
                            resulta = game.AIObj.ProdGetPPItem(loc)
                        Else
                            resulta = game.AIObj.FindBestSuitedItemType(tmp.Id(u), tooaigroup, game.Data.LocObj(loc).ProdPercent(slot) * game.Data.LocTypeObj(game.Data.LocObj(loc).Type).MaxProd, loc, True, 30)
                        End If
                        Exit For
                    End If
                Next
                If resulta > -1 Then
                    ' Only SF types or supply items are accepted; any other result leaves
                    ' production unchanged.
                    If game.Data.ItemTypeObj(resulta).IsSFType > -1 Or game.Data.ItemTypeObj(resulta).IsSupply = True Then
                        game.Data.LocObj(loc).Production(0) = resulta
                        game.Data.LocObj(loc).ProdPercent(0) = 100
                        game.Data.LocObj(loc).ProdPercent(1) = 0
                        game.Data.LocObj(loc).ProdPercent(2) = 0
                        game.Data.LocObj(loc).ProdPercent(3) = 0
                    End If
                End If
            End If
        Else
            ' In slot mode a slot qualifies if its item is exactly fromitemtyp, or, when
            ' fromaigroup is set, if the item is an SF type that scores above 0 in that AI role.
            For slot = 0 To 3
                fit = game.Data.LocObj(loc).Production(slot)
                If fit > -1 Then
                    b = 0
                    If fit = fromitemtyp Then
                        b = 1
                    ElseIf fromaigroup > -1
                        Dim sftype As Int32 = game.Data.ItemTypeObj(fit).IsSFType
                        If sftype > -1 AndAlso game.Data.SFTypeObj(sftype).AIRoleScore(fromaigroup) > 0 Then
                            b = 1
                        End If
                    End If
                    If b = 1 Then
                        ' Each qualifying slot runs its own fresh weighted draw, so two slots can
                        ' end up with different items.
                        Dim tmp As New SimpleList
                        Dim totalpts, pts, unitstot, resulta, fittype As Int32
                        totalpts = 0
                        For u = 0 To game.Data.UnitCounter
                            If game.Data.UnitObj(u).Regime = game.Data.Turn Then
                                If game.HandyFunctionsObj.IsUnitInHQChain(u, game.Data.LocObj(loc).HQ) = True Then
                                    pts = game.HandyFunctionsObj.GetPowerPtsAbsolute(u, False, True)
                                    If pts > 0 Then
                                        totalpts += pts
                                        tmp.Add(u, pts, 0, 0, 0, 0, 0, True, False)
                                    End If
                                End If
                            End If
                        Next
                        'create the weights
                        If totalpts > 0 Then
                            totalpts = CInt(Rnd() * totalpts)
                            'find unit type to rebuild
                            resulta = -1
                            unitstot = 0
                            For u = 0 To tmp.Counter
                                unitstot += tmp.Weight(u)
                                If totalpts <= unitstot + 1 Then
                                    If tooaigroup = -1 Then
                                        resulta = game.AIObj.ProdGetPPItem(loc)
                                    Else
                                        resulta = game.AIObj.FindBestSuitedItemType(tmp.Id(u), tooaigroup, game.Data.LocObj(loc).ProdPercent(slot) * game.Data.LocTypeObj(game.Data.LocObj(loc).Type).MaxProd, loc, True, 30)
                                    End If
                                    Exit For
                                End If
                            Next
                            If resulta > -1 Then
                                ' Only SF type results are accepted here, whereas the single-slot
                                ' branch also accepts supply; the slot keeps its current percent.
                                If game.Data.ItemTypeObj(resulta).IsSFType > -1 Then
                                    game.Data.LocObj(loc).Production(slot) = resulta
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' A value of -1 or below leaves the matching AI help value of the regime unchanged.
    ''' </summary>
    Public Sub ExecAICombatMoveMod(ByVal t1 As Int32, ByVal t2 As Int32, ByVal t3 As Int32, ByVal dat4 As Int32, ByVal datastring As String)
        If t2 > -1 Then game.Data.RegimeObj(t1).AIHelpCombat = t2
        If t3 > -1 Then game.Data.RegimeObj(t1).AIHelpMove = t3
    End Sub
    Public Sub ExecAIChangeRoleScore(ByVal t1 As Int32, ByVal t2 As Int32, ByVal t3 As Int32, ByVal dat4 As Int32, ByVal datastring As String)
        game.Data.SFTypeObj(t1).AIRoleScore(t2) = t3
    End Sub
    ''' <summary>
    ''' Swaps graphics at run time: every stored bitmap whose path contains s1 is reloaded from that
    ''' path with s1 replaced by s2. Both strings are first normalised to forward slashes so
    ''' backslash and slash paths match. For example, s1 units\old and s2 units\new turn
    ''' gfx/units/old/a.png into gfx/units/new/a.png.
    ''' </summary>
    Public Sub ExecChangeSystemGfx(ByVal s1 As String, ByVal s2 As String, ByVal t3 As Int32, ByVal dat4 As Int32, ByVal datastring As String)
        Dim a As Int32 
        Dim s As String 
        Dim sonly1 As String = s1.Replace("\", "/")
        Dim sonly2 As String = s2.Replace("\", "/")

        For a = 0 To BitmapStore.Counter
            s = BitmapStore.tmpFileName(a).Replace("\", "/")
            If InStr(s, sonly1) > 0 Then
                BitmapStore.ReloadFile(a, s.Replace(sonly1, sonly2), BitmapStore.tmpIsSystem(a), BitmapStore.tmpIsBig(a), True, False)
            End If
        Next
    End Sub
    Public Sub ExecAIResourceComplient(ByVal t1 As Int32, ByVal t2 As Int32, ByVal t3 As Int32, ByVal dat4 As Int32, ByVal datastring As String)
        game.AIObj.ExecResourceComplient()
    End Sub
    Public Sub ExecChangeDipOffer(ByVal r1 As Int32, ByVal r2 As Int32, ByVal offer As Int32, ByVal dat4 As Int32, ByVal datastring As String)
        game.Data.RegimeObj(r1).RegimeOffer(r2) = offer
    End Sub
    ''' <summary>
    ''' dat4 values 1 to 4 pick which of the four people production modifier arrays receives entry
    ''' r2, and other dat4 values do nothing. r3 is a percentage stored as a fraction, so 150
    ''' becomes 1.5.
    ''' </summary>
    Public Sub ExecChangeProdMod2(ByVal r1 As Int32, ByVal r2 As Int32, ByVal r3 As Int32, ByVal dat4 As Int32, ByVal datastring As String)
        If dat4 = 1 Then
            game.Data.PeopleObj(r1).ProdMod(r2) = CSng(r3 / 100.0R)
        End If
        If dat4 = 2 Then
            game.Data.PeopleObj(r1).ProdMod2(r2) = CSng(r3 / 100.0R)
        End If
        If dat4 = 3 Then
            game.Data.PeopleObj(r1).ProdMod3(r2) = CSng(r3 / 100.0R)
        End If
        If dat4 = 4 Then
            game.Data.PeopleObj(r1).ProdMod4(r2) = CSng(r3 / 100.0R)
        End If
    End Sub
    ''' <summary>
    ''' Any argument of -1 or below leaves that stat alone. A new StructuralPts is also copied onto
    ''' every existing location of type r1, while MaxProd and AutoRecoverPts change only the type.
    ''' </summary>
    Public Sub ExecLocTypeStats(ByVal r1 As Int32, ByVal r2 As Int32, ByVal r3 As Int32, ByVal r4 As Int32, ByVal datastring As String)
        Dim nr As Int32
        If r2 > -1 Then
            game.Data.LocTypeObj(r1).MaxProd = r2
        End If
        If r3 > -1 Then
            game.Data.LocTypeObj(r1).StructuralPts = r3
            For nr = 0 To game.Data.LocCounter
                If game.Data.LocObj(nr).Type = r1 Then
                    game.Data.LocObj(nr).StructuralPts = r3
                End If
            Next
        End If
        If r4 > -1 Then
            game.Data.LocTypeObj(r1).AutoRecoverPts = r4
        End If
    End Sub
    ''' <summary>
    ''' r2 selects the field: 1 supply, 2 fuel, 3 supplyBaseMode, 4 supplyBaseFixed. For supply and
    ''' fuel, an r3 of 1 or less scales the current amount by r4 percent, and r3 = 2 sets it to r4.
    ''' For example, supply 400 with r4 = 50 becomes 200.
    ''' </summary>
    Public Sub ExecLocStats(ByVal r1 As Int32, ByVal r2 As Int32, ByVal r3 As Int32, ByVal r4 As Int32, ByVal datastring As String)
        If r1 < 0 Then Exit Sub

        Dim t, d As Int32
        t = game.Data.LocObj(r1).Type
        If r2 = 1 Then
            If r3 <= 1 Then
                game.Data.LocObj(r1).supply = CInt(game.Data.LocObj(r1).supply * r4 / 100.0R)
            ElseIf r3 = 2 Then
                game.Data.LocObj(r1).supply = r4
            End If
        ElseIf r2 = 2 Then
            If r3 <= 1 Then
                game.Data.LocObj(r1).fuel = CInt(game.Data.LocObj(r1).fuel * r4 / 100.0R)
            ElseIf r3 = 2 Then
                game.Data.LocObj(r1).fuel = r4
            End If
        ElseIf r2 = 3 Then
            game.Data.LocObj(r1).supplyBaseMode = r4
        ElseIf r2 = 4 Then
            game.Data.LocObj(r1).supplyBaseFixed = r4
        End If


    End Sub
End Class
