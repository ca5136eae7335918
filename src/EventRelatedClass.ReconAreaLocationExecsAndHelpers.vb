Partial Public Class EventRelatedClass

    ''' <summary>The regime whose turn it is also sees what regime fromreg sees, hex by hex.</summary>
    Public Sub ExecGetReconFrom(ByVal fromreg As Integer, ByVal tempint2 As Integer, ByVal tempint3 As Integer, ByVal tempint4 As Integer, ByVal datastring As String)
        Dim x, y As Integer
        For x = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For y = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                With game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y)
                    If .ReconPts(fromreg) > .ReconPts(game.Data.Turn) Then .ReconPts(game.Data.Turn) = .ReconPts(fromreg)
                    If .ReconPts(fromreg) > .MaxRecon Then .MaxRecon = .ReconPts(fromreg)
                End With
            Next
        Next
    End Sub

    Public Sub ExecAddHistoricalUnit(ByVal x As Integer, ByVal y As Integer, ByVal hisid As Integer, ByVal dispersion As Integer, ByVal datastring As String)
        Helper_ExecAddHistoricalUnit2(x, y, hisid, dispersion, 100, True)
    End Sub

    ''' <summary>
    ''' Places historical unit hisid at x,y. A model (a template without units of its own) gets a
    ''' new formation built from it; any other historical unit gets its own subparts placed. x = -1
    ''' only creates the formation. percent is the share of the troops that arrives, dispersion
    ''' scatters the units over hexes of the same owner and sea/land type up to that distance, and
    ''' without fullAp the units arrive with no action points left. Returns a line for a message.
    ''' </summary>
    Public Function Helper_ExecAddHistoricalUnit2(ByVal x As Integer, ByVal y As Integer, ByVal hisid As Integer, ByVal dispersion As Integer, ByVal percent As Integer, ByVal fullAp As Boolean) As String
        Dim his As Integer = game.HandyFunctionsObj.GetHistoricalUnitByID(hisid)
        If his = -1 Then Return ""
        Dim map As Integer = game.EditObj.EventMap
        Dim reg As Integer = game.Data.Turn
        If x > -1 Then If game.Data.MapObj(map).HexObj(x, y).Regime > -1 Then reg = game.Data.MapObj(map).HexObj(x, y).Regime
        Dim first As Integer = game.Data.UnitCounter + 1
        Dim isModel As Boolean = game.Data.HistoricalUnitObj(his).ModelMaster = -1
        Dim u, s, sf As Integer
        For u = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(u).Historical = his Then isModel = False
        Next
        If isModel Then
            game.ProcessingObj.AddNewUnitBasedOnHistorical(x, y, map, reg, his, -1, -1, True, x = -1, True)
        Else
            game.Data.HistoricalUnitObj(his).TempRegime = reg
            For s = 0 To 9
                If game.Data.HistoricalUnitObj(his).SubParts(s) > -1 Then game.ProcessingObj.AddNewUnitBasedOnHistorical(x, y, map, reg, his, s, -1, True, x = -1, True)
            Next
        End If
        If x = -1 Or first > game.Data.UnitCounter Then Return ""
        Dim txt As String = game.Data.UnitObj(first).Name & " has arrived."
        For u = game.Data.UnitCounter To first Step -1
            For s = game.Data.UnitObj(u).SFCount To 0 Step -1
                sf = game.Data.UnitObj(u).SFList(s)
                game.Data.SFObj(sf).Qty = CInt(game.Data.SFObj(sf).Qty * percent / 100)
                If Not fullAp Then game.Data.SFObj(sf).Ap = 0
                If game.Data.SFObj(sf).Qty < 1 Then game.Data.RemoveSF(sf)
            Next
            If dispersion > 0 Then
                Dim cand As New List(Of Coordinate)
                Dim c As Coordinate
                Dim sea As Boolean = game.Data.LandscapeTypeObj(game.Data.MapObj(map).HexObj(x, y).LandscapeType).IsSea
                For tx As Integer = Math.Max(0, x - dispersion) To Math.Min(game.Data.MapObj(map).MapWidth, x + dispersion)
                    For ty As Integer = Math.Max(0, y - dispersion) To Math.Min(game.Data.MapObj(map).MapHeight, y + dispersion)
                        If game.HandyFunctionsObj.Distance(x, y, map, tx, ty, map, dispersion + 1) <= dispersion AndAlso game.Data.MapObj(map).HexObj(tx, ty).Regime = game.Data.MapObj(map).HexObj(x, y).Regime AndAlso game.Data.LandscapeTypeObj(game.Data.MapObj(map).HexObj(tx, ty).LandscapeType).IsSea = sea Then
                            c.x = tx : c.y = ty : c.map = map
                            cand.Add(c)
                        End If
                    Next
                Next
                If cand.Count > 0 Then
                    c = cand(DrawMod.RandyNumber.Next(0, cand.Count))
                    game.Data.MapObj(map).HexObj(x, y).RemoveUnitFromList(u)
                    game.Data.UnitObj(u).X = c.x
                    game.Data.UnitObj(u).Y = c.y
                    game.Data.MapObj(map).HexObj(c.x, c.y).AddUnitToList(u)
                End If
            End If
        Next
        If percent < 100 Then txt &= " " & percent.ToString & "% of its troops made it."
        Return txt
    End Function

    ''' <summary>All units assigned to this exact historical unit are removed.</summary>
    Public Sub ExecRemoveHistoricalUnit(ByVal hisid As Integer, ByVal tempint2 As Integer, ByVal tempint3 As Integer, ByVal tempint4 As Integer, ByVal datastring As String)
        Dim his As Integer = game.HandyFunctionsObj.GetHistoricalUnitByID(hisid)
        If his = -1 Then Exit Sub
        For u As Integer = game.Data.UnitCounter To 0 Step -1
            If game.Data.UnitObj(u).Historical = his Then
                If game.Data.UnitObj(u).X > -1 Then game.HandyFunctionsObj.HistoryAddHex(game.Data.UnitObj(u).X, game.Data.UnitObj(u).Y, game.Data.UnitObj(u).Map, -1, -1, -1, -1, Nothing, -1, "Unit removed", -1, -1, False, "", "")
                game.Data.RemoveUnit(u, game, False)
            End If
        Next
    End Sub

    ''' <summary>Sets the recon of one regime on one hex only.</summary>
    Public Sub ExecSetRecon(ByVal x As Integer, ByVal y As Integer, ByVal regnr As Integer, ByVal pts As Integer, ByVal datastring As String)
        game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).ReconPts(regnr) = pts
        If game.Data.Turn = regnr Then game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).MaxRecon = pts
    End Sub

    ''' <summary>
    ''' Spreads pts recon points for one regime from the hex over its surroundings, weakened per
    ''' hex of distance by the recon distance modifiers (RuleVar 11 to 14). Recon only rises.
    ''' </summary>
    Public Sub ExecSetRecon2(ByVal x As Integer, ByVal y As Integer, ByVal regnr As Integer, ByVal pts As Integer, ByVal datastring As String)
        Dim map As Integer = game.EditObj.EventMap
        game.HandyFunctionsObj.ForHexesAround(x, y, map, 10, Sub(hx, hy, md)
                                                                 Dim v As Integer = CInt(pts * md)
                                                                 With game.Data.MapObj(map).HexObj(hx, hy)
                                                                     If v > .ReconPts(regnr) Then .ReconPts(regnr) = v
                                                                     If game.Data.Turn = regnr And v > .MaxRecon Then .MaxRecon = v
                                                                 End With
                                                             End Sub)
    End Sub

    ''' <summary>Sets the start date of the game, so the current date moves with it.</summary>
    Public Sub ExecChangeDate(ByVal tday As Integer, ByVal tmonth As Integer, ByVal tyear As Integer, ByVal pts As Integer, ByVal datastring As String)
        game.Data.StartData = DateSerial(tyear, tmonth, tday)
    End Sub

    ''' <summary>
    ''' Saves a stringlist to metadata/filename (overwritten): one row per line, columns separated
    ''' by tabs. CheckImportStringList reads the same format.
    ''' </summary>
    Public Sub ExecExportStringList(ByVal id As Integer, ByVal filename As String, ByVal tempint3 As Integer, ByVal tempint4 As Integer, ByVal datastring As String)
        Dim lis As Integer = game.HandyFunctionsObj.GetStringListByID(id)
        If lis = -1 Then Exit Sub
        System.IO.Directory.CreateDirectory(game.AppPath & "metadata")
        Using sw As New System.IO.StreamWriter(game.AppPath & "metadata/" & filename, False)
            For r As Integer = 0 To game.Data.StringListObj(lis).Length
                Dim cols(game.Data.StringListObj(lis).Width) As String
                For c As Integer = 0 To game.Data.StringListObj(lis).Width
                    cols(c) = game.Data.StringListObj(lis).Data(r, c)
                Next
                sw.WriteLine(String.Join(vbTab, cols))
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Replaces the stringlist with the rows of metadata/filename. Returns 1 on success, -1 for a
    ''' missing file and -2 for a corrupt one (rows of different widths).
    ''' </summary>
    Public Function CheckImportStringList(ByVal id As Integer, ByVal filename As String, ByVal dat3 As Integer, ByVal dat4 As Integer) As Integer
        Dim lis As Integer = game.HandyFunctionsObj.GetStringListByID(id)
        If lis = -1 Then Return -1
        Dim fn As String = game.AppPath & "metadata/" & filename
        If Not System.IO.File.Exists(fn) Then Return -1
        Dim lines() As String = System.IO.File.ReadAllLines(fn)
        With game.Data.StringListObj(lis)
            Do While .Length > -1
                .RemoveRow(.Length)
            Loop
            Dim width As Integer = -1
            For r As Integer = 0 To lines.GetUpperBound(0)
                Dim cols() As String = lines(r).Split(CChar(vbTab))
                If r > 0 And cols.GetUpperBound(0) <> width Then Return -2
                width = cols.GetUpperBound(0)
                While .Width < cols.GetUpperBound(0)
                    .AddCol(.Width, "New Col")
                End While
                .AddRow(.Length)
                For c As Integer = 0 To cols.GetUpperBound(0)
                    .Data(r, c) = cols(c)
                Next
            Next
        End With
        Return 1
    End Function

    Public Sub ExecSetInterfaceCue(ByVal cue As Integer, ByVal tempint2 As Integer, ByVal tempint3 As Integer, ByVal tempint4 As Integer, ByVal datastring As String)
        game.EditObj.interfaceCue = cue
    End Sub

    ''' <summary>Copies the hex library variable libName/varName of every hex into area slot.</summary>
    Public Sub ExecCopyHextoArea(ByVal libName As String, ByVal varName As String, ByVal slot As Integer, ByVal tempint4 As Integer, ByVal datastring As String)
        Dim libvar As Integer = game.Data.FindLibVar(varName, libName)
        If libvar = -1 Then Exit Sub
        For x As Integer = 0 To game.Data.MapObj(0).MapWidth
            For y As Integer = 0 To game.Data.MapObj(0).MapHeight
                game.Data.MapObj(0).HexObj(x, y).AreaCode(slot) = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(libvar)
            Next
        Next
    End Sub

    ''' <summary>Copies area slot into slot2; with slot3 > -1 only where slot3 holds tval3.</summary>
    Public Sub ExecCopyAreaToArea(ByVal slot As Integer, ByVal slot2 As Integer, ByVal slot3 As Integer, ByVal tval3 As Integer, ByVal datastring As String)
        For x As Integer = 0 To game.Data.MapObj(0).MapWidth
            For y As Integer = 0 To game.Data.MapObj(0).MapHeight
                With game.Data.MapObj(0).HexObj(x, y)
                    If slot3 < 0 OrElse .AreaCode(slot3) = tval3 Then .AreaCode(slot2) = .AreaCode(slot)
                End With
            Next
        Next
    End Sub

    ''' <summary>Sets area slot to tval; with slot2 > -1 only where slot2 holds tval2.</summary>
    Public Sub ExecAreaSet(ByVal slot As Integer, ByVal tval As Integer, ByVal slot2 As Integer, ByVal tval2 As Integer, ByVal datastring As String)
        For x As Integer = 0 To game.Data.MapObj(0).MapWidth
            For y As Integer = 0 To game.Data.MapObj(0).MapHeight
                With game.Data.MapObj(0).HexObj(x, y)
                    If slot2 < 0 OrElse .AreaCode(slot2) = tval2 Then .AreaCode(slot) = tval
                End With
            Next
        Next
    End Sub

    ''' <summary>Joins area slot2 into slot: every hex keeps the higher of the two values.</summary>
    Public Sub ExecAreaJoin(ByVal slot As Integer, ByVal slot2 As Integer, ByVal tempint3 As Integer, ByVal tempint4 As Integer, ByVal datastring As String)
        For x As Integer = 0 To game.Data.MapObj(0).MapWidth
            For y As Integer = 0 To game.Data.MapObj(0).MapHeight
                With game.Data.MapObj(0).HexObj(x, y)
                    If .AreaCode(slot2) > .AreaCode(slot) Then .AreaCode(slot) = .AreaCode(slot2)
                End With
            Next
        Next
    End Sub

    ''' <summary>Smooths area slot: each pass a hex becomes the mean of itself and its neighbours.</summary>
    Public Sub ExecAreaBlur(ByVal slot As Integer, ByVal passes As Integer, ByVal tempint3 As Integer, ByVal tempint4 As Integer, ByVal datastring As String)
        AreaBlur(slot, passes, 1)
    End Sub

    ''' <summary>As ExecAreaBlur, but the hex itself weighs as much as its six neighbours together.</summary>
    Public Sub ExecAreaBlur2(ByVal slot As Integer, ByVal passes As Integer, ByVal tempint3 As Integer, ByVal tempint4 As Integer, ByVal datastring As String)
        AreaBlur(slot, passes, 6)
    End Sub

    Private Sub AreaBlur(ByVal slot As Integer, ByVal passes As Integer, ByVal selfWeight As Integer)
        Dim w As Integer = game.Data.MapObj(0).MapWidth
        Dim h As Integer = game.Data.MapObj(0).MapHeight
        Dim buf(w, h) As Integer
        Dim x, y, n, sum, cnt As Integer
        For p As Integer = 1 To Math.Max(1, passes)
            For x = 0 To w
                For y = 0 To h
                    sum = game.Data.MapObj(0).HexObj(x, y).AreaCode(slot) * selfWeight
                    cnt = selfWeight
                    For n = 1 To 6
                        Dim c As Coordinate = game.HandyFunctionsObj.HexNeighbour(x, y, 0, n)
                        If c.onmap Then
                            sum += game.Data.MapObj(0).HexObj(c.x, c.y).AreaCode(slot)
                            cnt += 1
                        End If
                    Next
                    buf(x, y) = CInt(sum / cnt)
                Next
            Next
            For x = 0 To w
                For y = 0 To h
                    game.Data.MapObj(0).HexObj(x, y).AreaCode(slot) = buf(x, y)
                Next
            Next
        Next
    End Sub

    ''' <summary>Causes a Windows popup that halts the events until OK is pressed.</summary>
    Public Sub ExecPopup(ByVal message As String, ByVal tempint2 As Integer, ByVal tempint3 As Integer, ByVal tempint4 As Integer, ByVal datastring As String)
        MsgBox(message, MsgBoxStyle.OkOnly)
    End Sub

    ''' <summary>Adds a random value from tmin to tmax to area slot on every hex.</summary>
    Public Sub ExecAreaRandomize(ByVal slot As Integer, ByVal tmin As Integer, ByVal tmax As Integer, ByVal tempint4 As Integer, ByVal datastring As String)
        For x As Integer = 0 To game.Data.MapObj(0).MapWidth
            For y As Integer = 0 To game.Data.MapObj(0).MapHeight
                game.Data.MapObj(0).HexObj(x, y).AreaCode(slot) += DrawMod.RandyNumber.Next(tmin, tmax + 1)
            Next
        Next
    End Sub

    Public Sub ExecLocationHQ(ByVal locnr As Integer, ByVal hqnr As Integer, ByVal tempint3 As Integer, ByVal tempint4 As Integer, ByVal datastring As String)
        game.ProcessingObj.SetProdHq(locnr, hqnr)
    End Sub

    ''' <summary>Empties the logistical points (items and their free AP) a location sends out.</summary>
    Public Sub ExecClearLIS(ByVal locnr As Integer, ByVal tempint2 As Integer, ByVal tempint3 As Integer, ByVal tempint4 As Integer, ByVal datastring As String)
        game.Data.LocObj(locnr).tempLIS = New SimpleList
        game.Data.LocObj(locnr).tempLISfreeAP = New SimpleList
    End Sub

    ''' <summary>Sets the points of item a location sends out.</summary>
    Public Sub ExecSetLIS(ByVal locnr As Integer, ByVal item As Integer, ByVal pts As Integer, ByVal tempint4 As Integer, ByVal datastring As String)
        If IsNothing(game.Data.LocObj(locnr).tempLIS) Then game.Data.LocObj(locnr).tempLIS = New SimpleList
        SetListWeight(game.Data.LocObj(locnr).tempLIS, item, pts)
    End Sub

    ''' <summary>Sets the free AP range over which a location sends item out.</summary>
    Public Sub ExecSetLISfreeAP(ByVal locnr As Integer, ByVal item As Integer, ByVal ap As Integer, ByVal tempint4 As Integer, ByVal datastring As String)
        If IsNothing(game.Data.LocObj(locnr).tempLISfreeAP) Then game.Data.LocObj(locnr).tempLISfreeAP = New SimpleList
        SetListWeight(game.Data.LocObj(locnr).tempLISfreeAP, item, ap)
    End Sub

    Private Sub SetListWeight(ByVal list As SimpleList, ByVal id As Integer, ByVal weight As Integer)
        Dim i As Integer = list.FindNr(id)
        If i > -1 Then list.Weight(i) = weight Else list.Add(id, weight, 0, 0, 0, 0, 0, True, False)
    End Sub

    ''' <summary>
    ''' ExecChangeLocType for the hex's second location slot (supply bases and sources): -1
    ''' removes it, otherwise it is created or changed to loctype of people ppl.
    ''' </summary>
    Public Sub ExecChangeLocType2(ByVal x As Integer, ByVal y As Integer, ByVal loctype As Integer, ByVal ppl As Integer, ByVal datastring As String)
        Dim map As Integer = game.EditObj.EventMap
        Dim loc As Integer = game.Data.MapObj(map).HexObj(x, y).Location2
        If loctype = -1 Then
            If loc > -1 Then game.Data.RemoveLoc(loc)
            Exit Sub
        End If
        If loc = -1 Then
            game.Data.AddLoc2(x, y, map)
            loc = game.Data.LocCounter
            game.Data.MapObj(map).HexObj(x, y).Location2 = loc
            game.Data.LocObj(loc).StructuralPts = game.Data.LocTypeObj(loctype).StructuralPts
            game.Data.LocObj(loc).Name = game.Data.MapObj(map).HexObj(x, y).Name
            If Len(datastring) > 1 Then game.Data.LocObj(loc).Name = datastring
        Else
            ' Keeps the damage ratio across the type change.
            game.Data.LocObj(loc).StructuralPts = CInt(game.Data.LocObj(loc).StructuralPts / Math.Max(1, game.Data.LocTypeObj(game.Data.LocObj(loc).Type).StructuralPts) * game.Data.LocTypeObj(loctype).StructuralPts)
        End If
        game.Data.LocObj(loc).Type = loctype
        game.Data.LocObj(loc).People = ppl
        game.Data.LocObj(loc).startTurnStructuralPts = game.Data.LocObj(loc).StructuralPts
        game.Data.LocObj(loc).supply = game.Data.LocTypeObj(loctype).maxSupply
        game.Data.LocObj(loc).fuel = game.Data.LocTypeObj(loctype).maxFuel
        game.Data.LocObj(loc).supplyBaseMode = If(game.Data.LocTypeObj(loctype).isSupplyBase, 1, 0)
        game.Data.LocObj(loc).supplyBaseFixed = 0
    End Sub

    ''' <summary>Writes the event log buffer to logs/name.txt.</summary>
    Private Sub WriteLog(ByVal name As String)
        game.HandyFunctionsObj.WriteLogLines(name, logTxt, logCounter)
    End Sub

    ''' <summary>
    ''' With profiling on (RuleVar 445 = 1) writes the time spent per exec, check and event (total
    ''' ticks and calls) to logs/profile_name.txt.
    ''' </summary>
    Private Sub Profiling_Write(ByVal name As String)
        If game.Data.RuleVar(445) <> 1 Then Exit Sub
        Dim lines As New List(Of String)
        Dim lists() As SimpleList = {profileExec, profileCheck, profileEvent}
        Dim titles() As String = {"EXEC", "CHECK", "EVENT"}
        For l As Integer = 0 To 2
            lines.Add(titles(l))
            lists(l).ReverseSort()
            For i As Integer = 0 To lists(l).Counter
                lines.Add(lists(l).Id(i).ToString & vbTab & lists(l).Weight(i).ToString & " ticks" & vbTab & lists(l).Data1(i).ToString & " calls")
            Next
        Next
        game.HandyFunctionsObj.WriteLogLines("profile_" & name, lines, lines.Count - 1)
    End Sub

    ' PDFsharp's core build takes no System.Drawing objects: these hand them over for ExecWritePDF.
    Private Function PdfImage(ByVal img As Image) As PdfSharp.Drawing.XImage
        Dim ms As New System.IO.MemoryStream
        img.Save(ms, System.Drawing.Imaging.ImageFormat.Png)
        ms.Position = 0
        Return PdfSharp.Drawing.XImage.FromStream(ms)
    End Function

    Private Function PdfFont(ByVal f As Font, ByVal options As PdfSharp.Drawing.XPdfFontOptions) As PdfSharp.Drawing.XFont
        ' Fonts come from Windows there, elsewhere from the fonts that ship with PDFsharp.
        PdfSharp.Fonts.GlobalFontSettings.UseWindowsFontsUnderWindows = True
        If IsNothing(PdfSharp.Fonts.GlobalFontSettings.FallbackFontResolver) Then PdfSharp.Fonts.GlobalFontSettings.FallbackFontResolver = New PdfSharp.Snippets.Font.FailsafeFontResolver
        Return New PdfSharp.Drawing.XFont(f.FontFamily.Name, f.SizeInPoints, CType(f.Style And 3, PdfSharp.Drawing.XFontStyleEx), options)
    End Function

    Private Function PdfColor(ByVal c As Color) As PdfSharp.Drawing.XColor
        Return PdfSharp.Drawing.XColor.FromArgb(c.A, c.R, c.G, c.B)
    End Function
End Class
