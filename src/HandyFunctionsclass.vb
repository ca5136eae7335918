Imports System.IO
Imports ICSharpCode.SharpZipLib.Zip

''' <summary>
''' Result of CanProduceItem: result is True when the location may produce the item, reason says
''' why not.
''' </summary>
Public Class CanProduceItemClass
    Public result As Boolean
    Public reason As String = ""
End Class

''' <summary>
''' The game's rule toolbox: hex geometry, lookups, movement prediction, recon/ZOC, unit values,
''' supply, combat helpers, HQ rules, production, history and file i/o. Split over Partial parts.
''' Hexes are in columns; odd columns sit half a hex lower. Directions 1..6 run clockwise from
''' north; hex side arrays (RoadType, RiverType, Bridge) use direction - 1.
''' </summary>
Partial Public Class HandyFunctionsclass
    Public game As GameClass
    Public Shared MonthName() As String = {"", "January", "February", "March", "April", "May", "June", "July", "August", "September", "October", "November", "December"}

    Public Sub New(ByVal tgame As GameClass)
        game = tgame
    End Sub

    '--------------------------------------------------------------------- hex geometry

    ''' <summary>The neighbour of x,y in direction 1..6 (1 = north, clockwise). onmap is False off the map.</summary>
    Public Function HexNeighbour(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal direction As Integer) As Coordinate
        Dim c As Coordinate
        Dim odd As Boolean = (x Mod 2 <> 0)
        c.x = x : c.y = y : c.map = map
        Select Case direction
            Case 1 : c.y = y - 1
            Case 2 : c.x = x + 1 : If Not odd Then c.y = y - 1
            Case 3 : c.x = x + 1 : If odd Then c.y = y + 1
            Case 4 : c.y = y + 1
            Case 5 : c.x = x - 1 : If odd Then c.y = y + 1
            Case 6 : c.x = x - 1 : If Not odd Then c.y = y - 1
            Case Else
                c.onmap = False
                Return c
        End Select
        Dim m As MapClass = game.Data.MapObj(map)
        If m.MapLoop Then
            If c.x < 0 Then c.x += m.MapWidth + 1
            If c.x > m.MapWidth Then c.x -= m.MapWidth + 1
        End If
        c.onmap = c.x >= 0 And c.y >= 0 And c.x <= m.MapWidth And c.y <= m.MapHeight
        ' Off the map the neighbour is a blank (0,0) coordinate, so callers may read a matrix at it
        ' before testing onmap (If c.onmap And matrix(c.x, c.y) ...), as TempHexNeighbour does.
        If Not c.onmap Then c.x = 0 : c.y = 0
        Return c
    End Function

    Public Function HexNeighbourSameMap(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal direction As Integer) As Coordinate
        Return HexNeighbour(x, y, map, direction)
    End Function

    ''' <summary>Direction 1..6 from hex 1 to its neighbour hex 2, -1 when they are not neighbours.</summary>
    Public Function HexFacing(ByVal x1 As Integer, ByVal y1 As Integer, ByVal map1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal map2 As Integer) As Integer
        If map1 <> map2 Then Return -1
        For d As Integer = 1 To 6
            Dim c As Coordinate = HexNeighbour(x1, y1, map1, d)
            If c.onmap AndAlso c.x = x2 AndAlso c.y = y2 Then Return d
        Next
        Return -1
    End Function

    ''' <summary>Hex steps between two hexes (wrapping on looping maps). The distance is worked out directly, so maxrange caps nothing.</summary>
    Public Function Distance(ByVal x1 As Integer, ByVal y1 As Integer, ByVal map1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal map2 As Integer, Optional ByVal maxrange As Integer = 9999) As Integer
        Dim best As Integer = CubeDistance(x1, y1, x2, y2)
        If game.Data.MapObj(map1).MapLoop Then
            Dim w As Integer = game.Data.MapObj(map1).MapWidth + 1
            best = Math.Min(best, Math.Min(CubeDistance(x1, y1, x2 + w, y2), CubeDistance(x1, y1, x2 - w, y2)))
        End If
        Return best
    End Function

    Private Shared Function CubeDistance(ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer) As Integer
        ' Offset columns to cube coordinates: odd columns are shifted down.
        Dim z1 As Integer = y1 - (x1 - (x1 And 1)) \ 2
        Dim z2 As Integer = y2 - (x2 - (x2 And 1)) \ 2
        Dim dx As Integer = x2 - x1, dz As Integer = z2 - z1
        Return Math.Max(Math.Abs(dx), Math.Max(Math.Abs(dz), Math.Abs(dx + dz)))
    End Function

    '--------------------------------------------------------------------- map view

    ''' <summary>Puts x,y in the middle of the map view. Without force it only moves when x,y is near the edge.</summary>
    Public Sub CenterOnXY(ByVal x As Integer, ByVal y As Integer, ByVal force As Boolean, ByVal w As Integer, ByVal h As Integer)
        Dim zoomf As Double = Math.Pow(2, game.EditObj.Zoom)
        If w < 1 Then w = CInt(Int(game.ScreenWidth / (53 * zoomf)))
        If h < 1 Then h = CInt(Int((game.ScreenHeight - 265) / (48 * zoomf)))
        If Not force AndAlso x > game.CornerX AndAlso x < game.CornerX + w - 2 AndAlso y > game.CornerY AndAlso y < game.CornerY + h - 2 Then Exit Sub
        Dim m As MapClass = game.Data.MapObj(game.EditObj.MapSelected)
        game.CornerX = x - w \ 2
        game.CornerY = y - h \ 2
        If game.CornerX > m.MapWidth - w + 2 Then game.CornerX = m.MapWidth - w + 2
        If game.CornerY > m.MapHeight - h + 1 Then game.CornerY = m.MapHeight - h + 1
        If game.CornerX < 0 Then game.CornerX = If(m.MapLoop, game.CornerX + m.MapWidth + 1, 0)
        If game.CornerY < 0 Then game.CornerY = 0
    End Sub

    ''' <summary>Centres on x,y, or on the selected hex when x is -1.</summary>
    Public Sub SetcornerXY2(ByVal x As Integer, ByVal y As Integer, ByVal force As Boolean)
        If x = -1 Then x = game.SelectX : y = game.SelectY
        CenterOnXY(x, y, force, -1, -1)
    End Sub

    ''' <summary>At the start of a turn: select the regime's first unit (else its first hex) and centre on it.</summary>
    Public Sub SetInitialXY(ByVal regnr As Integer)
        game.EditObj.UnitSelected = -1
        For u As Integer = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(u).Regime = regnr And game.Data.UnitObj(u).PreDef = -1 And game.Data.UnitObj(u).X > -1 Then
                game.SelectX = game.Data.UnitObj(u).X : game.SelectY = game.Data.UnitObj(u).Y
                game.EditObj.MapSelected = game.Data.UnitObj(u).Map
                CenterOnXY(game.SelectX, game.SelectY, True, -1, -1)
                Exit Sub
            End If
        Next
        For x As Integer = 0 To game.Data.MapObj(0).MapWidth
            For y As Integer = 0 To game.Data.MapObj(0).MapHeight
                If game.Data.MapObj(0).HexObj(x, y).Regime = regnr Then
                    game.SelectX = x : game.SelectY = y : game.EditObj.MapSelected = 0
                    CenterOnXY(x, y, True, -1, -1)
                    Exit Sub
                End If
            Next
        Next
    End Sub

    '--------------------------------------------------------------------- temp matrices

    Private Function NewMatrices(ByVal value As Integer) As MapMatrix2()
        Dim a(game.Data.MapCounter) As MapMatrix2
        For m As Integer = 0 To game.Data.MapCounter
            a(m) = New MapMatrix2(game.Data.MapObj(m).MapWidth, game.Data.MapObj(m).MapHeight)
            If value <> 0 Then
                For x As Integer = 0 To game.Data.MapObj(m).MapWidth
                    For y As Integer = 0 To game.Data.MapObj(m).MapHeight
                        a(m).Value(x, y) = value
                    Next
                Next
            End If
        Next
        Return a
    End Function

    ''' <summary>Makes TempValue, TempCameFrom, TempValue2 and TempString exist for every map (a new game or map count leaves them unset).</summary>
    Private Sub EnsureTempMatrices()
        Dim tv() As MapMatrix2 = game.EditObj.TempValue
        If IsNothing(tv) OrElse tv.GetUpperBound(0) < game.Data.MapCounter OrElse IsNothing(tv(0)) OrElse tv(0).Value.GetUpperBound(0) <> game.Data.MapObj(0).MapWidth Then RedimTempValue(9999)
        Dim cf() As MapMatrix2Coordinate = game.EditObj.TempCameFrom
        If IsNothing(cf) OrElse cf.GetUpperBound(0) < game.Data.MapCounter OrElse IsNothing(cf(0)) OrElse cf(0).Value.GetUpperBound(0) <> game.Data.MapObj(0).MapWidth Then RedimTempCameFrom()
        ' TempValue2 (a move's refusal cost per hex) and TempString (texts the map shows for a hex
        ' while an order is given) too, empty.
        Dim t2() As MapMatrix2 = game.EditObj.TempValue2
        If IsNothing(t2) OrElse t2.GetUpperBound(0) < game.Data.MapCounter OrElse IsNothing(t2(0)) OrElse t2(0).Value.GetUpperBound(0) <> game.Data.MapObj(0).MapWidth Then RedimTempValue2(0)
        Dim ts() As MapMatrix2String = game.EditObj.TempString
        If IsNothing(ts) OrElse ts.GetUpperBound(0) < game.Data.MapCounter OrElse IsNothing(ts(0)) OrElse ts(0).Value.GetUpperBound(0) <> game.Data.MapObj(0).MapWidth Then
            ReDim ts(game.Data.MapCounter)
            For m As Integer = 0 To game.Data.MapCounter
                ts(m) = New MapMatrix2String(game.Data.MapObj(m).MapWidth, game.Data.MapObj(m).MapHeight)
            Next
            game.EditObj.TempString = ts
        End If
    End Sub

    Public Sub RedimTempValue(ByVal value As Integer)
        game.EditObj.TempValue = NewMatrices(value)
    End Sub

    Public Sub RedimTempValue2(ByVal value As Integer)
        game.EditObj.TempValue2 = NewMatrices(value)
    End Sub

    Public Sub RedimTempValue3(ByVal value As Integer)
        game.EditObj.TempValue3 = NewMatrices(value)
    End Sub

    Public Sub RedimTempValue4(ByVal value As Integer)
        game.EditObj.TempValue4 = NewMatrices(value)
    End Sub

    Public Sub RedimTempValueSpecial(ByVal value As Integer)
        game.EditObj.TempValueSpecial = NewMatrices(value)
    End Sub

    Public Sub RedimTempValueSpecial2(ByVal value As Integer)
        game.EditObj.TempValueSpecial2 = NewMatrices(value)
    End Sub

    Public Sub RedimTempLosValue(ByVal value As Integer)
        game.EditObj.TempLos = NewMatrices(value)
    End Sub

    Public Sub RedimTempObstructValue(ByVal value As Integer)
        game.EditObj.TempObstruct = NewMatrices(value)
    End Sub

    Public Sub RedimTempCameFrom()
        ReDim game.EditObj.TempCameFrom(game.Data.MapCounter)
        For m As Integer = 0 To game.Data.MapCounter
            game.EditObj.TempCameFrom(m) = New MapMatrix2Coordinate(game.Data.MapObj(m).MapWidth, game.Data.MapObj(m).MapHeight)
        Next
    End Sub

    ''' <summary>TempAttack(map).Value(x,y,side) marks the hex sides an attack may come through; value is the start value.</summary>
    Public Sub RedimTempAttack(ByVal value As Boolean)
        ReDim game.EditObj.TempAttack(game.Data.MapCounter)
        For m As Integer = 0 To game.Data.MapCounter
            game.EditObj.TempAttack(m) = New MapMatrix2Plus6(game.Data.MapObj(m).MapWidth, game.Data.MapObj(m).MapHeight)
            If value Then
                For x As Integer = 0 To game.Data.MapObj(m).MapWidth
                    For y As Integer = 0 To game.Data.MapObj(m).MapHeight
                        For s As Integer = 0 To 5
                            game.EditObj.TempAttack(m).Value(x, y, s) = True
                        Next
                    Next
                Next
            End If
        Next
    End Sub

    '--------------------------------------------------------------------- lookups by id

    Public Function GetStringListByID(ByVal id As Integer) As Integer
        For i As Integer = 0 To game.Data.StringListCounter
            If game.Data.StringListObj(i).ID = id Then Return i
        Next
        Return -1
    End Function

    Public Function GetHistoricalUnitByID(ByVal id As Integer) As Integer
        For i As Integer = 0 To game.Data.HistoricalUnitCounter
            If game.Data.HistoricalUnitObj(i).ID = id Then Return i
        Next
        Return -1
    End Function

    Public Function GetAreaByID(ByVal id As Integer) As Integer
        For i As Integer = 0 To game.Data.AreaCounter
            If game.Data.AreaObj(i).ID = id Then Return i
        Next
        Return -1
    End Function

    Public Function GetUnitByAIid(ByVal aiid As Integer) As Integer
        For i As Integer = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).AIid = aiid Then Return i
        Next
        Return -1
    End Function

    ''' <summary>The unit of historical unit his (-1 none); with subpart the unit holding that subpart.</summary>
    Public Function GetUnitByHistorical(ByVal his As Integer, Optional ByVal subpart As Integer = -1) As Integer
        If his < 0 Then Return -1
        For i As Integer = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).Historical = his And game.Data.UnitObj(i).PreDef = -1 Then
                If subpart = -1 Or game.Data.UnitObj(i).HistoricalSubPart = subpart Then Return i
            End If
        Next
        Return -1
    End Function

    ''' <summary>Number of live units that belong to historical unit his.</summary>
    Public Function GetHistoricalsSubUnitCount(ByVal his As Integer) As Integer
        If his < 0 Then Return 0
        Dim n As Integer
        For i As Integer = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).Historical = his And game.Data.UnitObj(i).PreDef = -1 And game.Data.UnitObj(i).X > -1 Then n += 1
        Next
        Return n
    End Function

    ''' <summary>The predefined unit whose PreDef id is nr, -1 when none.</summary>
    Public Function GetPreDef(ByVal nr As Integer) As Integer
        If nr < 0 Then Return -1
        For i As Integer = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).PreDef = nr Then Return i
        Next
        Return -1
    End Function

    ''' <summary>Folds a sub-regime into its uber regime; -1 stays -1.</summary>
    Public Function GetRegime(ByVal nr As Integer) As Integer
        If nr = -1 Then Return -1
        If game.Data.RegimeObj(nr).UberRegime > -1 Then Return game.Data.RegimeObj(nr).UberRegime
        Return nr
    End Function

    Public Function GetHumanPlayers() As Integer
        Dim n As Integer
        For r As Integer = 0 To game.Data.RegimeCounter
            If game.Data.RegimeObj(r).AI = False And game.Data.RegimeObj(r).Sleep = False Then n += 1
        Next
        Return n
    End Function

    Public Function IsHexArea(ByVal x As Integer, ByVal y As Integer, ByVal area As Integer) As Boolean
        If area < 0 Or area > game.Data.AreaCounter Then Return False
        Return game.Data.MapObj(0).HexObj(x, y).AreaCode(game.Data.AreaObj(area).Slot) = game.Data.AreaObj(area).Code
    End Function

    '--------------------------------------------------------------------- text helpers

    Public Function GetMonth(ByVal nr As Integer) As String
        If nr < 1 Or nr > 12 Then Return ""
        Return MonthName(nr)
    End Function

    Public Function GetRomanNumerical(ByVal nr As Integer) As String
        Dim vals() As Integer = {1000, 900, 500, 400, 100, 90, 50, 40, 10, 9, 5, 4, 1}
        Dim syms() As String = {"M", "CM", "D", "CD", "C", "XC", "L", "XL", "X", "IX", "V", "IV", "I"}
        Dim s As String = ""
        For i As Integer = 0 To vals.Length - 1
            Do While nr >= vals(i)
                s &= syms(i) : nr -= vals(i)
            Loop
        Next
        Return s
    End Function

    ''' <summary>1 = A, 2 = B ... 26 = Z, then AA, AB ...; 0 or less gives "".</summary>
    Public Function GetAlphabetLetter(ByVal nr As Integer) As String
        Dim s As String = ""
        Do While nr > 0
            s = Chr(65 + (nr - 1) Mod 26) & s
            nr = (nr - 1) \ 26
        Loop
        Return s
    End Function

    ''' <summary>Hex name: the location's name, else the hex's own name, else its coordinates.</summary>
    Public Function GetHexName(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, Optional ByVal withCoordinates As Boolean = False) As String
        Dim h As HexClass = game.Data.MapObj(map).HexObj(x, y)
        Dim s As String = ""
        If h.Location > -1 Then s = game.Data.LocObj(h.Location).Name
        If Len(s) = 0 AndAlso Len(h.Name) > 0 Then s = h.Name
        If Len(s) = 0 Then Return Trim(Str(x)) & "," & Trim(Str(y))
        If withCoordinates Then s &= " (" & Trim(Str(x)) & "," & Trim(Str(y)) & ")"
        Return s
    End Function

    ''' <summary>Mouse-over text for the selected hex's landscape: name, move costs per move type and defence bonus.</summary>
    Public Function GetLandscapeMouseOverText() As String
        Dim h As HexClass = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY)
        Dim lt As LandscapeTypeClass = game.Data.LandscapeTypeObj(h.LandscapeType)
        Dim s As String = lt.Name
        If Len(lt.Description) > 0 Then s &= vbCrLf & lt.Description
        If game.EditObj.UnitSelected > -1 Then
            s &= vbCrLf & "Move cost: " & Trim(Str(lt.MoveCost(GetMoveType(game.EditObj.UnitSelected))))
        End If
        If lt.DefBonus(0) <> 0 Then s &= vbCrLf & "Defence bonus: " & Trim(Str(lt.DefBonus(0))) & "%"
        Return s
    End Function

    ''' <summary>Obscures a string for the metrics request (not a key): shifted, reversed, hex encoded.</summary>
    Public Function Encrypt(ByVal s As String) As String
        Dim sb As New System.Text.StringBuilder
        For i As Integer = Len(s) To 1 Step -1
            sb.Append(Hex((AscW(Mid(s, i, 1)) + i * 7) Mod 256).PadLeft(2, "0"c))
        Next
        Return sb.ToString
    End Function

    '--------------------------------------------------------------------- files

    ''' <summary>Compresses file s in place into a zip with one entry.</summary>
    Public Sub ZipFile(ByVal s As String)
        Dim tmp As String = s & ".ziptmp"
        Using zs As New ZipOutputStream(File.Create(tmp))
            zs.SetLevel(6)
            zs.PutNextEntry(New ZipEntry(Path.GetFileName(s)))
            Using fs As FileStream = File.OpenRead(s)
                fs.CopyTo(zs)
            End Using
            zs.CloseEntry()
        End Using
        File.Delete(s)
        File.Move(tmp, s)
    End Sub

    ''' <summary>Writes lines(0..counter) to logs\name.txt under AppPath; characters a file name cannot hold become _.</summary>
    Public Sub WriteLogLines(ByVal name As String, ByVal lines As IList(Of String), ByVal counter As Integer)
        Directory.CreateDirectory(game.AppPath & "logs")
        For Each c As Char In Path.GetInvalidFileNameChars()
            name = name.Replace(c, "_"c)
        Next
        File.WriteAllLines(game.AppPath & "logs/" & name & ".txt", lines.Take(counter + 1))
    End Sub

    ''' <summary>Replaces zip file s by its first entry.</summary>
    Public Sub Unzip(ByVal s As String)
        Dim tmp As String = s & ".ziptmp"
        Using zs As New ZipInputStream(File.OpenRead(s))
            If IsNothing(zs.GetNextEntry()) Then Exit Sub
            Using fs As FileStream = File.Create(tmp)
                zs.CopyTo(fs)
            End Using
        End Using
        File.Delete(s)
        File.Move(tmp, s)
    End Sub

    ''' <summary>Loads the game named by Data.LoadGame (relative to AppPath or a full path, zipped) as the current game.</summary>
    Public Sub LoadGameNow()
        Dim tmp As String = Path.GetTempFileName()
        File.Copy(If(Path.IsPathRooted(game.Data.LoadGame), "", game.AppPath) & game.Data.LoadGame, tmp, True)
        Unzip(tmp)
        game.Data = DataClass.deserialize(tmp)
        File.Delete(tmp)
        game.Data.LoadGame = ""
        game.Data.LoadGraphics(Nothing)
        game.EditObj.UnitSelected = -1
        game.EditObj.MapSelected = 0
        game.SelectX = 0 : game.SelectY = 0
    End Sub

    ''' <summary>Asks for a file name to save to; "" when cancelled.</summary>
    Public Function SaveSomething(ByVal filter As String, ByVal title As String, ByVal initialDir As String, ByVal overwritePrompt As Boolean) As String
        Using d As New SaveFileDialog
            d.Filter = filter
            d.Title = title
            d.InitialDirectory = initialDir
            d.OverwritePrompt = overwritePrompt
            If d.ShowDialog() = DialogResult.OK Then Return d.FileName
        End Using
        Return ""
    End Function

    ''' <summary>Saves the current screen as logs/screenshot_[name]_[round]_[regime].png.</summary>
    Public Sub doscreenshot(ByVal name As String)
        Dim f As Form = game.FormRef
        Using bmp As New Bitmap(f.ClientSize.Width, f.ClientSize.Height)
            f.DrawToBitmap(bmp, New Rectangle(0, 0, bmp.Width, bmp.Height))
            bmp.Save(game.AppPath & "logs/screenshot_" & name & "_" & Trim(Str(game.Data.Round)) & "_" & Trim(Str(game.Data.Turn)) & ".png", Imaging.ImageFormat.Png)
        End Using
    End Sub
End Class
