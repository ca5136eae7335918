' Implements event commands that rewrite per-hex area code values across map 0, draw those values
' into a JPEG, resize the map, and hand out supply and fuel to the current regime's units, supply
' bases and supply sources. The area commands share one pattern: a sweep over every hex from 0 to
' MapWidth and 0 to MapHeight inclusive, reading and writing AreaCode(slot) in place.
' ExecScreenshot calls Screenshotgrid and then Screenshot1 on the same Graphics, so the labels are
' drawn over the grid. Both supply-dispersal routines call MakeMovePrediction2 from the source hex
' before reading game.EditObj.TempValue at each candidate's hex, and they depend on that order.
' Several commands also read or change shared state in game.Data: rule variables, string lists,
' library variables and locations.
Partial Public Class EventRelatedClass


    ''' <summary>
    ''' Switches fog of war, shroud, shroud peek, passwords or PBEM from a single code in vally; the
    ''' other parameters are not read. The exact codes 3, 4, 11, 12, 21, 22 and 2 are tested before
    ''' the range tests, so only other values fall through. Zero or below turns fog, shroud and peek
    ''' all off. Any other positive value, such as 1, 5 or 13, turns fog and shroud on with peek
    ''' off.
    ''' </summary>
    Public Sub ExecSetShrowd(ByVal vally As Integer, ByVal tmod As Integer, ByVal slot2 As Integer, ByVal tval2 As Integer, ByVal datastring As String)
        '39,3,0,0,0,,Set Fog Of War,3,
        '3 = Shrowd; Peek Disabled
        '4 = No Shrowd
        '11 = Passwords
        '12 = No Passwords
        '2 = normal, FOW Only with Shrowd Peek
        '1 advanced Normal + Shrowd Peek
        '3 shrowd + fow + no peek
        '11 passwords
        '12 no passwords
        If vally = 3 Then
            ' Code 3 turns fog, shroud and ShrowdPeek all on.
            game.Data.FOWOn = True
            game.Data.ShrowdOn = True
            game.Data.ShrowdPeek = True
        ElseIf vally = 4 Then
            ' Code 4 keeps fog on but clears both shroud and peek.
            game.Data.FOWOn = True
            game.Data.ShrowdOn = False
            game.Data.ShrowdPeek = False
        ElseIf vally = 11 Then
            ' Codes 11 and 12 change only PasswordsOn and leave the fog settings as they were; 21
            ' and 22 do the same for PBEM.
            game.Data.PasswordsOn = True
        ElseIf vally = 12 Then
            game.Data.PasswordsOn = False
        ElseIf vally = 21 Then
            game.Data.PBEM = True
        ElseIf vally = 22 Then
            game.Data.PBEM = False
        ElseIf vally = 2 Then
            ' Code 2 gives fog and shroud without peek, the same result as the catch-all positive
            ' branch below.
            game.Data.FOWOn = True
            game.Data.ShrowdOn = True
            game.Data.ShrowdPeek = False
        ElseIf vally <= 0 Then
            game.Data.ShrowdOn = False
            game.Data.FOWOn = False
            game.Data.ShrowdPeek = False
        ElseIf vally >= 1 Then
            game.Data.ShrowdOn = True
            game.Data.FOWOn = True
            game.Data.ShrowdPeek = False
        End If
    End Sub


    ''' <summary>
    ''' Divides AreaCode(slot) by tmod in every hex of map 0. When slot2 is zero or more, only hexes
    ''' whose AreaCode(slot2) equals tval2 are divided. The quotient is a Double that CInt rounds to
    ''' the nearest integer, with ties going to even, so 7 / 2 = 3.5 becomes 4 and 5 / 2 = 2.5
    ''' becomes 2. tmod must be nonzero: dividing by zero gives an infinite or NaN Double, and CInt
    ''' rejects that with an OverflowException.
    ''' </summary>
    Public Sub ExecAreaDivide(ByVal slot As Integer, ByVal tmod As Integer, ByVal slot2 As Integer, ByVal tval2 As Integer, ByVal datastring As String)
        '40,2,0,3,0,0,Division,OR/AND,Target Area Var,Hex Div,
        Dim aaa As Integer
        Dim g As Integer
        Dim uv As Integer
        Dim v As Integer
        Dim u As Integer
        Dim t As Integer

        'loop through all hexes
        For aaa = 0 To game.Data.MapObj(0).MapWidth
            ' Both bounds are inclusive, so MapWidth and MapHeight act as the highest column and
            ' row indices, not as counts.
            For g = 0 To game.Data.MapObj(0).MapHeight
                ' A negative slot2 means no condition. The ElseIf is evaluated only otherwise, so
                ' slot2 is used as an index only when it is zero or more.
                If slot2 < 0 Then
                    game.Data.MapObj(0).HexObj(aaa, g).AreaCode(slot) = CInt(game.Data.MapObj(0).HexObj(aaa, g).AreaCode(slot) / tmod)
                ElseIf game.Data.MapObj(0).HexObj(aaa, g).AreaCode(slot2) = tval2 Then
                    game.Data.MapObj(0).HexObj(aaa, g).AreaCode(slot) = CInt(game.Data.MapObj(0).HexObj(aaa, g).AreaCode(slot) / tmod)
                End If
            Next g
        Next aaa
    End Sub

    ''' <summary>
    ''' Clamps AreaCode(slot) in every hex of map 0 to the range tmin to tmax; tval2 and datastring
    ''' are not read. With tmin 2 and tmax 5, a 7 becomes 5, a -1 becomes 2 and a 3 stays 3.
    ''' </summary>
    Public Sub ExecAreaMinMax(ByVal slot As Integer, ByVal tmin As Integer, ByVal tmax As Integer, ByVal tval2 As Integer, ByVal datastring As String)
        '41,3,4,5,0,0,Min Max,,Target Area,Min,Max
        Dim aaa As Integer
        Dim g As Integer
        Dim uv As Integer
        Dim v As Integer
        Dim u As Integer
        Dim t As Integer

        'loop through all hexes
        For aaa = 0 To game.Data.MapObj(0).MapWidth
            For g = 0 To game.Data.MapObj(0).MapHeight
                'cap min and max area values
                game.Data.MapObj(0).HexObj(aaa, g).AreaCode(slot) = Math.Min(tmax, game.Data.MapObj(0).HexObj(aaa, g).AreaCode(slot))
                ' Max is applied after Min, so if tmin is above tmax every hex ends up at tmin.
                game.Data.MapObj(0).HexObj(aaa, g).AreaCode(slot) = Math.Max(tmin, game.Data.MapObj(0).HexObj(aaa, g).AreaCode(slot))
            Next g
        Next aaa
    End Sub

    ''' <summary>
    ''' Adds tmod to AreaCode(slot) using the same filter as ExecAreaDivide: every hex when slot2 is
    ''' negative, otherwise only hexes whose AreaCode(slot2) equals tval2. A negative tmod
    ''' subtracts. The results are not clamped to any range.
    ''' </summary>
    Public Sub ExecAreaAdd(ByVal slot As Integer, ByVal tmod As Integer, ByVal slot2 As Integer, ByVal tval2 As Integer, ByVal datastring As String)
        '42,3,1,0,0,0,Add,OR/AND,Target Area Var,Hex Add,
        Dim aaa As Integer
        Dim g As Integer
        Dim uv As Integer
        Dim v As Integer
        Dim u As Integer
        Dim t As Integer

        'loop through all hexes
        For aaa = 0 To game.Data.MapObj(0).MapWidth
            For g = 0 To game.Data.MapObj(0).MapHeight
                If slot2 < 0 Then
                    game.Data.MapObj(0).HexObj(aaa, g).AreaCode(slot) += tmod
                ElseIf game.Data.MapObj(0).HexObj(aaa, g).AreaCode(slot2) = tval2 Then
                    game.Data.MapObj(0).HexObj(aaa, g).AreaCode(slot) += tmod
                End If
            Next g
        Next aaa
    End Sub

    ''' <summary>
    ''' Replaces AreaCode(slot) with newVal in every hex whose current value lies between minVal and
    ''' maxVal, both ends included. With minVal 3, maxVal 5 and newVal 0, the values 3, 4 and 5
    ''' become 0 while 2 and 6 stay. If minVal is greater than maxVal, nothing changes.
    ''' </summary>
    Public Sub ExecAreaRangeChange(ByVal slot As Integer, ByVal minVal As Integer, ByVal maxVal As Integer, ByVal newVal As Integer, ByVal datastring As String)
        '54,2,@10,@5,0,@7,Range Change,Target Area Var,Rand Min,Rand Max,New Value
        'both ap related and not ap related variables can be used here
        Dim aaa As Integer
        Dim g As Integer
        Dim uv As Integer
        Dim v As Integer
        Dim u As Integer
        Dim t As Integer

        'loop through all hexes
        For aaa = 0 To game.Data.MapObj(0).MapWidth
            For g = 0 To game.Data.MapObj(0).MapHeight
                v = game.Data.MapObj(0).HexObj(aaa, g).AreaCode(slot)
                If v >= minVal And v <= maxVal Then
                    game.Data.MapObj(0).HexObj(aaa, g).AreaCode(slot) = newVal
                End If
            Next g
        Next aaa
    End Sub

    ''' <summary>
    ''' Writes a histogram of AreaCode(slot) over map 0 into the string list whose ID is
    ''' stringlistID. There is one row per distinct value: column 0 holds the value and column 1 the
    ''' number of hexes that have it. maxVal and newVal are not read. If no string list has that ID,
    ''' the method returns before changing anything.
    ''' </summary>
    Public Sub ExecAreaToStringlist(ByVal slot As Integer, ByVal stringlistID As Integer, ByVal maxVal As Integer, ByVal newVal As Integer, ByVal datastring As String)
        Dim aaa As Integer
        Dim g As Integer
        Dim uv As Integer
        Dim v As Integer
        Dim u As Integer
        Dim t As Integer
        '55,3,@5,3,@10,@7,Get Area stats,Target Area Var,Stringlist ID
        Dim index As Integer
        Dim currentvalue As Integer
        Dim tlist As SimpleList

        'find stringlist
        index = game.HandyFunctionsObj.GetStringListByID(stringlistID)
        If index = -1 Then Exit Sub

        'empty the stringlist
        Do While game.Data.StringListObj(index).Length > -1
            ' Length is treated as the last row index. Each pass removes that row until Length
            ' drops to -1, so the list is empty before the new rows are written.
            v = game.Data.StringListObj(index).Length
            game.Data.StringListObj(index).RemoveRow(v)
        Loop

        'collect statistics
        tlist = New SimpleList

        v = 0
        ' In this sweep g walks the columns and u walks the rows.
        For g = 0 To game.Data.MapObj(0).MapWidth
            For u = 0 To game.Data.MapObj(0).MapHeight
                aaa = game.Data.MapObj(0).HexObj(g, u).AreaCode(slot)
                ' tlist works as a value-to-count map. FindNr looks up the area value as an Id and
                ' returns its index, or -1 when the value has not been seen; a new value is added
                ' with weight 1, and a seen one has its Weight incremented. For 3 hexes at 0 and 2
                ' hexes at 5, the list ends as Id 0 with weight 3 and Id 5 with weight 2.
                currentvalue = tlist.FindNr(aaa)
                If currentvalue = -1 Then
                    'new area value found, put on the list
                    tlist.Add(aaa, 1)
                Else
                    tlist.Weight(currentvalue) += 1
                End If
            Next
        Next

        'sort the list
        tlist.Sort()
        'put in stringlist
        For t = 0 To tlist.Counter
            ' Row t receives the t-th entry in the order SimpleList.Sort leaves. Counter is the
            ' last index, so the loop writes exactly one row per distinct value.
            game.Data.StringListObj(index).SetItem(t, 0, tlist.Id(t).ToString)
            game.Data.StringListObj(index).SetItem(t, 1, tlist.Weight(t).ToString)
        Next t
    End Sub


    ''' <summary>
    ''' Renders map 0 as a JPEG of hex cells, with each hex's AreaCode(slot) printed on it, and
    ''' saves it as filename.jpg in the logs folder under game.AppPath. Nothing is written unless
    ''' rule variable 948 is at least 1. tval2, tmode and datastring are not read.
    ''' </summary>
    Public Sub ExecScreenshot(ByVal slot As Integer, ByVal filename As String, ByVal tval2 As Integer, ByVal tmode As Integer, ByVal datastring As String)
        '58,1,Matrix Phase 1,,,,Make Screenshot,Filename,
        Dim g As Graphics
        'image size
        'convert hexes to width times 40 pixels wide
        'convert hexes to heigth times 32 image size

        If game.Data.RuleVar(948) < 1 Then Exit Sub
        ' The stream is opened with FileMode.Create before the Try. Any existing file of that name
        ' is therefore truncated even if drawing fails later, and an error while opening it is not
        ' caught here.
        Dim sw As New System.IO.FileStream(game.AppPath & "logs/" & filename & ".jpg", System.IO.FileMode.Create)
        Dim testBmp As Bitmap = Nothing

        Try
            ' Each column is 40 pixels wide and each row 32 pixels high. Because MapWidth and
            ' MapHeight are highest indices, the extra 80 and 68 pixels cover the last column and
            ' row, the 16-pixel drop of odd columns, and the caption strip. A MapWidth of 19 and a
            ' MapHeight of 14 give an image of 19*40+80 = 840 by 14*32+68 = 516 pixels.
            testBmp = New Bitmap(game.Data.MapObj(0).MapWidth * 40 + 80, game.Data.MapObj(0).MapHeight * 32 + 68, Imaging.PixelFormat.Format24bppRgb)
            testBmp.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
            g = Graphics.FromImage(testBmp)

            ' The caption sits 15 pixels above the bottom edge, in the strip below the grid.
            DrawMod.DrawText(g, "Matrix : " & filename, New Font("Times New Roman", 11, FontStyle.Bold, GraphicsUnit.Pixel), 10, testBmp.Height - 15)

            'draw the battle hex grid with 100% zoom
            Screenshotgrid(g, game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight, 0, 0)

            'draw area values
            Screenshot1(g, slot, game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)

            ' The Graphics is disposed before Save, so all drawing is finished on the bitmap. g is
            ' set to Nothing so the Catch block does not dispose it a second time.
            If IsNothing(g) = False Then g.Dispose() : g = Nothing

            'save final CustomBitmap (gfxViewport)
            testBmp.Save(sw, Imaging.ImageFormat.Jpeg)
            sw.Close()
            testBmp.Dispose()

        Catch ex As Exception
            ' Any failure while drawing or saving is swallowed. The stream is closed and the
            ' objects are disposed, and the caller gets no sign of the error.
            sw.Close()
            If IsNothing(g) = False Then g.Dispose()
            If IsNothing(testBmp) = False Then testBmp.Dispose()
        End Try


    End Sub


    ''' <summary>
    ''' Draws one 40 by 32 cell per hex, from column 0 to width and row 0 to height. Each cell is
    ''' filled with the bitmap returned by game.CustomBitmapObj.DrawHex and outlined with a
    ''' one-pixel white rectangle. left and top shift the hex coordinates passed to DrawHex, not the
    ''' pixel positions, so the cell at pixel column aaa*40 shows hex aaa+left.
    ''' </summary>
    Public Sub Screenshotgrid(ByRef g As Graphics, ByVal width As Integer, ByVal height As Integer, ByVal left As Integer, ByVal top As Integer)
        Dim aaa As Integer
        Dim bbb As Integer
        Dim h As Integer
        Dim v As Integer
        Dim u As Integer

        Dim CurrentCustomBitmap As Bitmap

        u = width
        For aaa = 0 To u
            v = height
            For h = 0 To v
                'draw the grid: 100% zoom, 0 elev and clime
                CurrentCustomBitmap = game.CustomBitmapObj.DrawHex(aaa + left, h + top, 0, False, False, False, Nothing, 0, 0, 255, 0, False, True, False, Nothing, False)
                ' Even columns sit at h*32 and odd columns 16 pixels lower, half a cell, which
                ' gives the staggered hex layout. Screenshot1 uses the same offsets so that its
                ' labels land in the matching cells. For example, column 3, row 2 is drawn at x
                ' 120, y 80.
                If aaa = 0 Or aaa Mod 2 = 0 Then
                    DrawMod.DrawScaled(g, CurrentCustomBitmap, aaa * 40, h * 32, 40, 32, False)
                    'draw rectangle
                    DrawMod.DrawRectangle(g, aaa * 40, h * 32, 40, 32, 255, 255, 255, 255, 1)
                Else
                    DrawMod.DrawScaled(g, CurrentCustomBitmap, aaa * 40, h * 32 + 16, 40, 32, False)
                    'draw rectangle
                    DrawMod.DrawRectangle(g, aaa * 40, h * 32 + 16, 40, 32, 255, 255, 255, 255, 1)
                End If
            Next
        Next

    End Sub

    ''' <summary>
    ''' Prints AreaCode(areaslotnr) for every hex onto g in a 13-pixel bold outlined font, 2 pixels
    ''' in from the top-left corner of the hex's cell. Str puts a leading space before non-negative
    ''' numbers, so 5 is drawn as " 5" and -5 as "-5". The font is created here and disposed after
    ''' the loop.
    ''' </summary>
    Public Sub Screenshot1(ByRef g As Graphics, ByRef areaslotnr As Integer, ByVal width As Integer, ByVal height As Integer)
        Dim aaa As Integer
        Dim bbb As Integer
        Dim h As Integer
        Dim v As Integer
        Dim u As Integer
        Dim w As Integer
        Dim t As Integer

        Dim buffer(,) As Integer
        Dim displaytext As String
        Dim labelFont As New Font("Times New Roman", 13, FontStyle.Bold, GraphicsUnit.Pixel)


        'with level as stored value
        ReDim buffer(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)

        u = width
        v = height
        For aaa = 0 To u
            For h = 0 To v
                displaytext = Str(game.Data.MapObj(0).HexObj(aaa, h).AreaCode(areaslotnr))
                If aaa = 0 Or aaa Mod 2 = 0 Then
                    DrawMod.DrawTextOutline(g, displaytext, labelFont, aaa * 40 + 2, h * 32 + 2)
                Else
                    DrawMod.DrawTextOutline(g, displaytext, labelFont, aaa * 40 + 2, h * 32 + 2 + 16)
                End If
            Next
        Next
        labelFont.Dispose()

    End Sub


    ''' <summary>
    ''' Scans map 0 for adjacent hexes whose AreaCode(slot) values differ and marks them in a buffer
    ''' sized to the map. A hex qualifies as the home hex when its value equals tval1, or, when
    ''' tval1 is -1, when its value is positive. A neighbour qualifies the same way against tval2.
    ''' tmode 1 marks both hexes of a differing pair, tmode 2 marks only the home hex, and any other
    ''' tmode marks nothing.
    ''' </summary>
    Public Sub ExecAreaFindBorders(ByVal slot As Integer, ByVal tval1 As Integer, ByVal tval2 As Integer, ByVal tmode As Integer, ByVal datastring As String)
        '61,1,1,-1,-1,2,Matrix Phase 1,Source Value,Target Value,Mode
        Dim g As Integer
        Dim uv As Integer
        Dim aaa As Integer
        Dim bbb As Integer
        Dim h As Integer
        Dim v As Integer
        Dim u As Integer
        Dim w As Integer
        Dim t As Integer

        Dim buffer(,) As Integer
        Dim dx1 As Integer
        Dim dy1 As Integer
        Dim dx2 As Integer
        Dim dy2 As Integer
        Dim homehex As Integer
        Dim neighbourhex As Integer

        'with level as stored value 
        ReDim buffer(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)


        For aaa = 0 To game.Data.MapObj(0).MapWidth
            For bbb = 0 To game.Data.MapObj(0).MapHeight
                homehex = game.Data.MapObj(0).HexObj(aaa, bbb).AreaCode(slot)
                ' And binds tighter than Or, so this reads homehex = tval1 Or (tval1 = -1 And
                ' homehex > 0). With tval1 3, only hexes of value 3 qualify; with tval1 -1, any
                ' positive value does. VB's Or and And evaluate both sides.
                If homehex = tval1 Or tval1 = -1 And homehex > 0 Then
                    'cycle through all neighbours
                    For w = 0 To 5
                        ' Directions 0 to 5 are passed to HexNeighbour here. Its onmap flag guards
                        ' every lookup, so a hex on the edge tests only the neighbours that exist.
                        If game.HandyFunctionsObj.HexNeighbour(aaa, bbb, 0, w).onmap = True Then
                            neighbourhex = game.Data.MapObj(0).HexObj(game.HandyFunctionsObj.HexNeighbour(aaa, bbb, 0, w).x, game.HandyFunctionsObj.HexNeighbour(aaa, bbb, 0, w).y).AreaCode(slot)
                            If neighbourhex = tval2 Or tval2 = -1 And neighbourhex > 0 Then
                                'difference between tval1 and tval2 matrix
                                If homehex <> neighbourhex Then
                                    ' Equal values on both sides are not counted as a border. So
                                    ' with tval1 and tval2 both -1, only positive neighbours with
                                    ' a different value are counted.
                                    If tmode = 1 Then
                                        buffer(aaa, bbb) = 1
                                        buffer(game.HandyFunctionsObj.HexNeighbour(aaa, bbb, 0, w).x, game.HandyFunctionsObj.HexNeighbour(aaa, bbb, 0, w).y) = 1
                                    ElseIf tmode = 2 Then
                                        buffer(aaa, bbb) = 1
                                    End If

                                End If
                            End If
                        End If
                    Next w
                End If
            Next bbb
        Next aaa

    End Sub

    ''' <summary>
    ''' Grows positive AreaCode(slot) regions outward into neighbouring hexes whose value is 0, one
    ''' ring per pass. Each newly claimed hex receives the originating hex's value plus tmod. buffer
    ''' records the pass in which each hex was claimed, and condflag holds the current generation,
    ''' so only hexes claimed in the previous pass spread in the next one. slot2 selects an extra
    ''' test: -1 means none, 0 or more requires the originating hex's AreaCode(slot2) to equal
    ''' tval2, and -2 lets each claim fail at random with tval2 as the percentage.
    ''' </summary>
    Public Sub ExecAreaExpand(ByVal slot As Integer, ByVal tmod As Integer, ByVal slot2 As Integer, ByVal tval2 As Integer, ByVal datastring As String)
        '43,3,0,1,0,0,Area Expand,Source slot,+1,Condition slot or -2 for random; -1 no condition,condition value,10
        Dim a As Integer
        Dim q As Integer
        Dim g As Integer
        Dim uv As Integer
        Dim aaa As Integer
        Dim bbb As Integer
        Dim h As Integer
        Dim v As Integer
        Dim u As Integer
        Dim w As Integer
        Dim iteration As Integer
        Dim exe As Boolean
        Dim maxiteration As Integer
        Dim condflag, slotval2 As Integer
        Dim buffer(,) As Integer
        Dim sourceval As Integer

        ReDim buffer(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        'longest distance of path is max(x,y)

        maxiteration = Math.Max(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ' The pass limit is the larger map dimension, enough for a front moving one hex per pass
        ' to cross the map. Random mode gets three times as many passes because skipped claims
        ' slow the spread. A MapWidth of 40 and MapHeight of 30 allow 40 passes, or 120 in random
        ' mode.
        If slot2 = -2 Then maxiteration = maxiteration * 3

        Do
            ' q counts the claims made in this pass; a pass with no claims ends the loop.
            q = 0
            iteration += 1
            For aaa = 0 To game.Data.MapObj(0).MapWidth
                For bbb = 0 To game.Data.MapObj(0).MapHeight
                    ' On the first pass condflag is 0, so every positive hex not yet claimed acts
                    ' as a source. Later passes use only hexes whose buffer equals condflag, which
                    ' are the ones claimed in the pass before. The original sources keep buffer 0,
                    ' so they spread only in the first pass.
                    sourceval = game.Data.MapObj(0).HexObj(aaa, bbb).AreaCode(slot)
                    'if value > 0 then try to expand
                    If sourceval > 0 And buffer(aaa, bbb) = condflag Then
                        ' Directions 1 to 6 are passed to HexNeighbour here.
                        For a = 1 To 6
                            If game.HandyFunctionsObj.HexNeighbour(aaa, bbb, 0, a).onmap = True Then
                                'neighbour on map
                                If buffer(game.HandyFunctionsObj.HexNeighbour(aaa, bbb, 0, a).x, game.HandyFunctionsObj.HexNeighbour(aaa, bbb, 0, a).y) = 0 Then
                                    'neighbour not examined before
                                    v = game.Data.MapObj(0).HexObj(game.HandyFunctionsObj.HexNeighbour(aaa, bbb, 0, a).x, game.HandyFunctionsObj.HexNeighbour(aaa, bbb, 0, a).y).AreaCode(slot)
                                    ' Only empty neighbours whose buffer is 0 are claimed. Since v
                                    ' is 0 and sourceval is positive, the first test passes for
                                    ' any tmod of 0 or above. A negative tmod needs a sourceval of
                                    ' at least 2. So with tmod -1, a region of value 3 fills a
                                    ' ring of 2, then a ring of 1, and then stops.
                                    If v = 0 Then
                                        exe = False
                                        'target slot value 0 
                                        If tmod > 0 Then
                                            'caller wants to increase, target < originating area
                                            If v < sourceval Then exe = True
                                        ElseIf tmod < 0 Then
                                            If v < sourceval - 1 Then exe = True
                                        ElseIf tmod = 0 And v = 0 Then
                                            'caller wants to copy area code value
                                            exe = True
                                        End If
                                        ' The secondary condition is read from the originating hex
                                        ' (aaa, bbb), not from the neighbour being claimed. In
                                        ' random mode, Next(0, 101) yields 0 to 100, so a tval2 of
                                        ' 30 blocks a claim when the draw is 0 to 29: 30 chances
                                        ' in 101.
                                        If slot2 > -1 Then
                                            'check for secondary condition slot and val
                                            If game.Data.MapObj(0).HexObj(aaa, bbb).AreaCode(slot2) <> tval2 Then exe = False
                                        ElseIf slot2 = -2 Then
                                            'random condition mode
                                            'tval2 = random % to stop
                                            If DrawMod.RandyNumber.Next(0, 101) < tval2 Then exe = False
                                        End If
                                        If exe = True Then
                                            q += 1
                                            ' Marking the neighbour with condflag + 1 stops it
                                            ' from being claimed again and from spreading until
                                            ' the next pass. Its value is written from the current
                                            ' source, so when two sources reach the same hex in
                                            ' one pass, the one scanned first wins.
                                            buffer(game.HandyFunctionsObj.HexNeighbour(aaa, bbb, 0, a).x, game.HandyFunctionsObj.HexNeighbour(aaa, bbb, 0, a).y) = condflag + 1
                                            game.Data.MapObj(0).HexObj(game.HandyFunctionsObj.HexNeighbour(aaa, bbb, 0, a).x, game.HandyFunctionsObj.HexNeighbour(aaa, bbb, 0, a).y).AreaCode(slot) = game.Data.MapObj(0).HexObj(aaa, bbb).AreaCode(slot) + tmod
                                        End If
                                    End If
                                End If
                            End If
                        Next a
                    End If

                Next bbb
            Next aaa
            ' Advancing condflag moves the active front to the hexes just claimed. The iteration
            ' cap forces q to 0, so the loop also ends when claims are still being made.
            condflag += 1
            If iteration >= maxiteration Then q = 0
        Loop While q > 0

    End Sub

    ''' <summary>
    ''' Copies AreaCode(slot) of every hex on map 0 into the hex library variable named varName in
    ''' library libName. Each hex's existing entry for that variable is updated, or a new entry is
    ''' added. percentAp and datastring are not read. Names are compared case-insensitively after
    ''' trimming, and only variables whose library slot is set and whose type is Hex are considered.
    ''' </summary>
    Public Sub ExecCopyAreaToHex(ByVal slot As Integer, ByVal libName As String, ByVal varName As String, ByVal percentAp As Integer, ByVal datastring As String)
        '67,2,Matrix Phase 2,Matrix1,0,0,Copy Area Data to Hex Vars,Area slot,Lib VarName
        Dim foundFlag As Boolean = False
        Dim libvarSlot As Integer
        Dim firstIterationDone As Boolean = False
        Dim aa As Integer
        Dim bb As Integer
        Dim cc As Integer
        Dim dd As Integer
        Dim areaCodeValue As Integer

        For libvarSlot = 0 To game.Data.LibVarCounter
            If game.Data.LibVarObj(libvarSlot).libId.libSlot > -1 And game.Data.LibVarObj(libvarSlot).type = NewEnums.LibVarType.Hex Then
                If Trim(LCase(game.Data.LibraryObj(game.Data.LibVarObj(libvarSlot).libId.libSlot).name)) = Trim(LCase(libName)) Then
                    If Trim(LCase(game.Data.LibVarObj(libvarSlot).name)) = Trim(LCase(varName)) Then
                        ' Exit For leaves libvarSlot on the matching index. Without a match, the
                        ' loop runs out and leaves libvarSlot past LibVarCounter, which is why
                        ' foundFlag is checked below rather than libvarSlot.
                        foundFlag = True
                        Exit For
                    End If
                End If
            End If
        Next libvarSlot

        For aa = 0 To game.Data.MapObj(0).MapWidth
            For bb = 0 To game.Data.MapObj(0).MapHeight
                areaCodeValue = game.Data.MapObj(0).HexObj(aa, bb).AreaCode(slot)
                ' When nothing matched, ExecSetHexLibvar is called once with the first hex's
                ' value, and libvarSlot is then taken as LibVarCounter, the last LibVarObj index.
                ' This relies on that call having appended the variable. Setting foundFlag keeps
                ' the call from being repeated for later hexes.
                If foundFlag = False Then
                    ExecSetHexLibvar(libName, varName, areaCodeValue, 0, "")
                    libvarSlot = game.Data.LibVarCounter
                    foundFlag = True
                End If

                firstIterationDone = False
                ' Every entry on the hex that points to libvarSlot is overwritten, and
                ' firstIterationDone records whether any was. Only a hex with no such entry gets a
                ' new one through AddHexLibVar.
                For dd = 0 To game.Data.MapObj(0).HexObj(aa, bb).HexLibVarCounter
                    If game.Data.MapObj(0).HexObj(aa, bb).HexLibVarSlotNr(dd) = libvarSlot Then
                        game.Data.MapObj(0).HexObj(aa, bb).HexLibVarValue(dd) = areaCodeValue
                        firstIterationDone = True
                    End If
                Next dd
                If firstIterationDone = False Then
                    game.Data.MapObj(0).HexObj(aa, bb).AddHexLibVar(libvarSlot, areaCodeValue)
                End If
            Next bb
        Next aa
    End Sub


    ''' <summary>
    ''' Replaces map 0 with a new MapClass of w by h hexes; percentAp and datastring are not read. w
    ''' and h arrive as counts and are lowered by one because map dimensions are stored as highest
    ''' indices. A width of 30 therefore gives MapWidth 29 and columns 0 to 29. The previous map
    ''' object is replaced together with its hexes.
    ''' </summary>
    Public Sub ExecNewMapSize(ByVal w As Integer, ByVal h As Integer, ByVal maploop As Integer, ByVal percentAp As Integer, ByVal datastring As String)
        '69,3,@5,@7,0,0,New Map Size,Width,Height,Maploop
        w -= 1
        h -= 1
        game.Data.MapObj(0) = New MapClass(0, -1, w, h)
        ' Only 0 and 1 set MapLoop; any other value keeps whatever the MapClass constructor gave
        ' it.
        If maploop = 1 Then game.Data.MapObj(0).MapLoop = True
        If maploop = 0 Then game.Data.MapObj(0).MapLoop = False
    End Sub

    ''' <summary>
    ''' Shares pts supply among the current regime's units on map 0 that a movement prediction from
    ''' hex (x, y) can reach. Each unit's outstanding request is scaled down with distance and then
    ''' by a common factor, so the total handed out stays close to pts. percentAp is the percentage
    ''' of rule variable 3 used as the movement budget. It must be nonzero, because it later divides
    ''' the movement cost.
    ''' </summary>
    Public Sub ExecGiveSupplyDisperse(ByVal x As Integer, ByVal y As Integer, ByVal pts As Integer, ByVal percentAp As Integer, ByVal datastring As String)
        '71,3,@5,0,0,0,Give Supply Disperse,@xuntag0,@yuntag0,"Supply source";@pts
        'divide resources by sum of g(totalMaxSupplyReq*at) gives factor f
        'for all units: give f * (totalMaxSupplyReq*at) resources 
        Dim win As Integer
        Dim i As Integer
        Dim a As Integer
        Dim xx As Integer
        Dim yy As Integer
        Dim temp As Integer
        Dim unitLoad As Integer
        Dim loadPoints As SimpleList
        Dim totalLoad As Integer
        Dim factor As Single

        loadPoints = New SimpleList
        '/////////////////////////////////////
        'I. compute total(movePotential) of all units in accordance to their maxFuelReq in the function
        game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, game.Data.RuleVar(99), 99, CInt(game.Data.RuleVar(3) * percentAp / 100.0F), x, y, 0, True, True, True, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1.0F, 0, 0, False, 0)
        ' MakeMovePrediction2 must run first, because this loop reads each unit's hex in
        ' game.EditObj.TempValue and goes on only with values below 999. The cost is then scaled
        ' back to the full budget: with RuleVar(3) 20 and percentAp 50, a unit at cost 8 counts as
        ' 16 and is within 20. Each unit must belong to the turn's regime, have PreDef -1, have an
        ' X above -1 and be on map 0.
        For i = 0 To game.Data.UnitCounter
            'is it my own unit ?
            If game.Data.UnitObj(i).Regime = game.Data.Turn And game.Data.UnitObj(i).PreDef = -1 And game.Data.UnitObj(i).X > -1 And game.Data.UnitObj(i).Map = 0 Then
                'is it in range 
                '//////////////
                xx = game.Data.UnitObj(i).X
                yy = game.Data.UnitObj(i).Y
                win = game.Data.UnitObj(i).Map
                temp = game.EditObj.TempValue(win).Value(xx, yy)
                If temp < 999 Then
                    'converting movement into at possibility
                    temp = CInt(temp * 100 / percentAp)
                    If temp <= game.Data.RuleVar(3) Then
                        'does it need supplies
                        unitLoad = game.Data.UnitObj(i).SupplyInReq - game.Data.UnitObj(i).SupplyIn
                        If game.Data.UnitObj(i).IsHQ Then
                            unitLoad -= game.Data.UnitObj(i).SupplyReq - game.Data.UnitObj(i).SupplyOut
                        End If
                        If 0 > unitLoad Then unitLoad = 0
                        ' Rule variables 53, 52 and 51 are tested in that order against the scaled
                        ' cost. At or beyond them, the load is cut to 25%, 50% or 75%; nearer
                        ' units keep their full load. A load of 40 becomes 10, 20 or 30
                        ' respectively.
                        If temp >= CInt(game.Data.RuleVar(53)) Then
                            unitLoad = CInt(unitLoad * 0.25)
                        ElseIf temp >= CInt(game.Data.RuleVar(52)) Then
                            unitLoad = CInt(unitLoad * 0.5)
                        ElseIf temp >= CInt(game.Data.RuleVar(51)) Then
                            unitLoad = CInt(unitLoad * 0.75)
                        End If
                        ' totalLoad sums the scaled loads. Below, factor = pts / totalLoad, capped
                        ' at 1, gives each unit that share of its load. With pts 300 and loads of
                        ' 200 and 400, the factor is 0.5 and the grants are 100 and 200. With pts
                        ' 900, the factor caps at 1 and each unit gets exactly its load. A zero
                        ' totalLoad gives infinity or NaN, and both are replaced by 1.
                        totalLoad += unitLoad
                        ' The unit index is stored as Id and its load as Weight for the
                        ' distribution pass.
                        loadPoints.Add(i, unitLoad)
                    End If
                End If
            End If
        Next i

        '//////////////
        'II. Update supply of all units in list and SupplyReqThisTurn in UnitObjectDB
        If loadPoints.Counter > -1 Then
            'get factor
            factor = pts / totalLoad
            'don't give more supplies than requested
            If factor > 1 Or Single.IsNaN(factor) Then factor = 1

            'update each unit
            For i = 0 To loadPoints.Counter
                'get unit's id
                win = loadPoints.Id(i)
                'determine requested supply for the unit
                unitLoad = CInt(loadPoints.Weight(i) * factor)
                'update current supply 
                game.Data.UnitObj(win).Supply += unitLoad
                ' Supply is the unit's stock. SupplyIn rises as well, so the amount counts as
                ' received and lowers the request that the next dispersal computes.
                game.Data.UnitObj(win).SupplyIn += unitLoad
            Next i
        End If

    End Sub

    ''' <summary>
    ''' Disperses pts supply and fuelPts fuel from hex (x, y) with a movement budget of ap. It
    ''' serves the current regime's units on map 0 first, then supply bases on hexes the regime
    ''' owns, and returns a text report of how many of each received which share. Both phases draw
    ''' from the same remaining pools, ppts and ppfuel, so a base gets only what the units left.
    ''' </summary>
    Function Helper_ExecGiveSupplyDisperse2(x As Integer, y As Integer, pts As Integer, fuelPts As Integer, ap As Integer, datastring As String) As String
        '139,7,@5,@6,@7,0,0,0,0,Give Supply Disperse 2,@xtag0,@ytag0,@pts,@fuelpts,@movepts,"Supply source;@pts;@fuelpts"
        'update 0908.2007
        'give supplies by distance from the supply source
        '//////////////////////////////
        Dim win As Integer


        Dim i As Integer
        Dim a As Integer
        Dim xx As Integer
        Dim yy As Integer

        Dim temp As Integer
        Dim unitLoad As Integer
        Dim unitLoadFuel As Integer
        Dim loadPoints As SimpleList
        Dim totalLoad As Integer
        Dim totalLoadFuel As Integer
        Dim factor As Single
        Dim factorFuel As Single
        Dim status As Integer
        Dim status1, status2, status3, status4 As Integer
        Dim tempString As String
        Dim ppts, ppfuel As Integer
        Dim locType As Integer

        loadPoints = New SimpleList
        '/////////////////////////////////////
        'I. compute total(movePotential) of all units in accordance to their maxFuelReq in the function
        tempString = ""
        ' The prediction must come before the reads of game.EditObj.TempValue below. A unit or
        ' base counts as in range when the value at its hex is at most ap.
        game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, game.Data.RuleVar(99), 99, ap, x, y, 0, True, True, True, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, True, 0, 1.0F, 0, 0, False, 0)
        For i = 0 To game.Data.UnitCounter
            'is it my own unit ?
            If game.Data.UnitObj(i).Regime = game.Data.Turn And game.Data.UnitObj(i).PreDef = -1 And game.Data.UnitObj(i).X > -1 And game.Data.UnitObj(i).Map = 0 Then
                'is it in range 
                '//////////////
                xx = game.Data.UnitObj(i).X
                yy = game.Data.UnitObj(i).Y
                win = game.Data.UnitObj(i).Map
                temp = game.EditObj.TempValue(win).Value(xx, yy)
                ' After the range test, temp is rescaled to a percentage of ap when ap is
                ' positive. The bands further down compare that value with 75%, 50% and 25% of ap.
                If temp <= ap Then
                    'temp is now in division of ...% of ap (not anymore hold on ver)
                    If ap > 0 Then
                        temp = CInt((temp * 100) / ap)
                    End If
                    'supplies
                    'does it need supplies 
                    unitLoad = game.Data.UnitObj(i).SupplyInReq - (game.Data.UnitObj(i).SupplyIn + game.Data.UnitObj(i).supplyBaseSupplyIn)
                    ' The supply request counts both SupplyIn and supplyBaseSupplyIn as already
                    ' received. It is clamped at 0 both before and after the HQ deduction.
                    If unitLoad < 0 Then unitLoad = 0
                    If game.Data.UnitObj(i).IsHQ Then
                        unitLoad -= game.Data.UnitObj(i).SupplyReq - game.Data.UnitObj(i).SupplyOut
                    End If
                    If 0 > unitLoad Then unitLoad = 0

                    'Fuel
                    'does it need fuel 
                    unitLoadFuel = game.Data.UnitObj(i).FuelRequested - (game.Data.UnitObj(i).FuelReceived + game.Data.UnitObj(i).supplyBaseFuelIn)
                    ' Fuel is requested the same way: FuelRequested minus FuelReceived and
                    ' supplyBaseFuelIn, never below 0. HQs get no fuel deduction.
                    If unitLoadFuel < 0 Then unitLoadFuel = 0

                    ' The band also sets status to 4, 3, 2 or 1, which the report turns into 25%,
                    ' 50%, 75% or 100% of the request.
                    If temp >= CInt(ap * 0.75) Then
                        unitLoad = CInt(unitLoad * 0.25)
                        unitLoadFuel = CInt(unitLoadFuel * 0.25)
                        status = 4
                    ElseIf temp >= CInt(ap * 0.5) Then
                        unitLoad = CInt(unitLoad * 0.5)
                        unitLoadFuel = CInt(unitLoadFuel * 0.5)
                        status = 3
                    ElseIf temp >= CInt(ap * 0.25) Then
                        unitLoad = CInt(unitLoad * 0.75)
                        unitLoadFuel = CInt(unitLoadFuel * 0.75)
                        status = 2
                    Else
                        status = 1
                    End If
                    ' Each entry keeps the unit index as Id, supply as Weight, fuel as Data1 and
                    ' the band as Data2.
                    totalLoad += unitLoad
                    totalLoadFuel += unitLoadFuel
                    'data1 = fuel ; data2 = status
                    loadPoints.Add(i, unitLoad, unitLoadFuel, status)
                End If
            End If
        Next i

        ' ppts and ppfuel are the pools still left to hand out. Every grant below is taken from
        ' them, and both phases share them.
        ppts = pts
        ppfuel = fuelPts

        '//////////////
        'II. Update supply of all units in list and SupplyReqThisTurn in UnitObjectDB
        If loadPoints.Counter > -1 Then
            'get factor.
            factor = pts / totalLoad

            ' The factors are worked out as in ExecGiveSupplyDisperse, separately for supply and
            ' fuel, and capped at 1. A zero total yields infinity or NaN, which is also replaced
            ' by 1.
            factorFuel = fuelPts / totalLoadFuel

            'don't give more supplies than requested
            If factor > 1 Or Single.IsNaN(factor) Then factor = 1
            If factorFuel > 1 Or Single.IsNaN(factorFuel) Then factorFuel = 1

            'update each unit
            For i = 0 To loadPoints.Counter
                'get unit's id
                win = loadPoints.Id(i)
                'give supplies
                unitLoad = CInt(Math.Ceiling(loadPoints.Weight(i) * factor))
                ' Grants are rounded up with Ceiling and then capped by what is left, so earlier
                ' entries can use up the pool. With pts 5 and three loads of 3, the factor is 5/9
                ' and each share rounds up to 2, so the grants come out as 2, 2 and 1.
                If unitLoad > ppts Then unitLoad = ppts
                'update current supply
                game.Data.UnitObj(win).Supply += unitLoad
                game.Data.UnitObj(win).SupplyIn += unitLoad
                ppts = ppts - unitLoad

                'give fuel
                unitLoadFuel = CInt(Math.Ceiling(loadPoints.Data1(i) * factorFuel))
                If unitLoadFuel > ppfuel Then unitLoadFuel = ppfuel
                'update current supply
                game.Data.UnitObj(win).Fuel += unitLoadFuel
                ' FuelReceived rises together with Fuel, so a later dispersal sees a lower
                ' outstanding request.
                game.Data.UnitObj(win).FuelReceived += unitLoadFuel
                ppfuel = ppfuel - unitLoadFuel

                'get status
                status = loadPoints.Data2(i)
                ' Each entry is counted by its band whether or not anything was left to give it,
                ' so the report shows bands rather than amounts delivered.
                If status = 1 Then status1 += 1
                If status = 2 Then status2 += 1
                If status = 3 Then status3 += 1
                If status = 4 Then status4 += 1
            Next i
        End If

        If ppts < 0 Then ppts = 0
        If ppfuel < 0 Then ppfuel = 0

        'supply reporting

        If status1 + status2 + status3 + status4 > 0 Then
            ' When no unit was listed, the report starts with the no-units sentence instead. The
            ' base sentences are appended after it either way.
            If status1 > 0 Then tempString &= status1.ToString & " units received 100% of its request. "
            If status2 > 0 Then tempString &= status2.ToString & " units received 75% of its request. "
            If status3 > 0 Then tempString &= status3.ToString & " units received 50% of its request. "
            If status4 > 0 Then tempString &= status4.ToString & " units received 25% of its request. "
        Else
            tempString = "No Units have been supplied."
        End If
        '//////////////////////////////////////////////////////////////
        'and now the supply bases in supply range

        loadPoints = New SimpleList
        ' Supply bases are taken in LocObj order. A location qualifies when the map 0 hex at its
        ' X, Y belongs to the current regime, its type has isSupplyBase set, and TempValue for its
        ' map at that hex is within ap.
        For win = 0 To game.Data.LocCounter
            'within range and rules for supplying 
            If game.Data.MapObj(0).HexObj(game.Data.LocObj(win).X, game.Data.LocObj(win).Y).Regime = game.Data.Turn Then
                locType = game.Data.LocObj(win).Type
                'assume that it is a supplybase type
                If game.Data.LocTypeObj(locType).isSupplyBase = True Then
                    xx = game.Data.LocObj(win).X
                    yy = game.Data.LocObj(win).Y
                    ' status briefly holds the location's map index for the TempValue lookup
                    ' before it is reused for the band.
                    status = game.Data.LocObj(win).Map
                    temp = game.EditObj.TempValue(status).Value(xx, yy)
                    If temp <= ap Then
                        'temp is now in division of ...% of ap (not anymore hold on ver)
                        If ap > 0 Then
                            temp = CInt((temp * 100) / ap)
                        End If
                        ' A base's request is how far its supply and fuel fall below its type's
                        ' maxSupply and maxFuel, clamped at 0. It is then banded by distance in
                        ' the same way as the units.
                        unitLoad = game.Data.LocTypeObj(locType).maxSupply - game.Data.LocObj(win).supply
                        If unitLoad < 0 Then unitLoad = 0
                        unitLoadFuel = game.Data.LocTypeObj(locType).maxFuel - game.Data.LocObj(win).fuel
                        If unitLoadFuel < 0 Then unitLoadFuel = 0

                        If temp >= CInt(ap * 0.75) Then
                            unitLoad = CInt(unitLoad * 0.25)
                            unitLoadFuel = CInt(unitLoadFuel * 0.25)
                            status = 4
                        ElseIf temp >= CInt(ap * 0.5) Then
                            unitLoad = CInt(unitLoad * 0.5)
                            unitLoadFuel = CInt(unitLoadFuel * 0.5)
                            status = 3
                        ElseIf temp >= CInt(ap * 0.25) Then
                            unitLoad = CInt(unitLoad * 0.75)
                            unitLoadFuel = CInt(unitLoadFuel * 0.75)
                            status = 2
                        Else
                            status = 1
                        End If
                        ' totalLoad and totalLoadFuel are not reset after the unit phase, so the
                        ' base factors below divide pts and fuelPts by the unit and base loads
                        ' combined.
                        totalLoad += unitLoad
                        totalLoadFuel += unitLoadFuel
                        loadPoints.Add(win, unitLoad, unitLoadFuel, status)
                    End If
                End If
            End If
        Next win

        ' The band counters are reset so that the base report counts only bases.
        status1 = 0
        status2 = 0
        status3 = 0
        status4 = 0
        a = 0

        '//////////////
        'II. Update supply of all supply bases in list
        If loadPoints.Counter > -1 Then
            'get factor
            factor = pts / totalLoad
            factorFuel = fuelPts / totalLoadFuel

            'don't give more points than requested
            If factor > 1 Or Single.IsNaN(factor) Then factor = 1
            If factorFuel > 1 Or Single.IsNaN(factorFuel) Then factorFuel = 1
            'update each supply base
            For i = 0 To loadPoints.Counter
                'get location's id
                win = loadPoints.Id(i)
                'determine requested supply for the location
                unitLoad = CInt(Math.Ceiling(loadPoints.Weight(i) * factor))
                ' Base grants use the same Ceiling rounding and the same remaining pools. Bases
                ' late in the list can therefore receive nothing once units and earlier bases have
                ' taken everything.
                If unitLoad > ppts Then unitLoad = ppts
                'update current supply
                game.Data.LocObj(win).supply += unitLoad
                ' supplyIn and fuelIn on the location record what arrived, alongside the stock
                ' held in supply and fuel.
                game.Data.LocObj(win).supplyIn += unitLoad
                ppts = ppts - unitLoad

                'give fuel
                unitLoadFuel = CInt(Math.Ceiling(loadPoints.Data1(i) * factorFuel))
                If unitLoadFuel > ppfuel Then unitLoadFuel = ppfuel
                'update current supply
                game.Data.LocObj(win).fuel += unitLoadFuel
                game.Data.LocObj(win).fuelIn += unitLoadFuel
                ppfuel = ppfuel - unitLoadFuel

                'get status
                status = loadPoints.Data2(i)
                If status = 1 Then status1 += 1
                If status = 2 Then status2 += 1
                If status = 3 Then status3 += 1
                If status = 4 Then status4 += 1
            Next i

        End If

        If status1 + status2 + status3 + status4 > 0 Then
            If status1 > 0 Then tempString &= status1.ToString & " Supply Base received 100% of its request. "
            If status2 > 0 Then tempString &= status2.ToString & " Supply Base received 75% of its request. "
            If status3 > 0 Then tempString &= status3.ToString & " Supply Base received 50% of its request. "
            If status4 > 0 Then tempString &= status4.ToString & " Supply Base received 25% of its request. "
        Else
            tempString &= "No Supply Bases have been supplied. "
        End If

        ' Whatever is left in the pools after both phases is reported as not arriving, but only
        ' when the matching pts or fuelPts was positive.
        If ppts > 0 And pts > 0 Then tempString &= ppts.ToString & "Supplies did not arrive. "
        If ppfuel > 0 And fuelPts > 0 Then tempString &= ppfuel.ToString & "Fuel did not arrive. "

        Return tempString
    End Function

    ''' <summary>
    ''' Adds pts fuel to a supply-source location on hex (x, y) of map 0, creating or replacing that
    ''' location when needed, and can also record the amount in a statistics string list. This work
    ''' happens only when rule variable 471 is positive and game.Data.Product is at least 6. Before
    ''' that, the owning regime is taken from the hex on game.EditObj.EventMap, or from overrule - 1
    ''' when overrule is positive, and the method returns when the regime is -1.
    ''' </summary>
    Public Sub ExecGiveFuel(ByVal x As Integer, ByVal y As Integer, ByVal pts As Integer, ByVal overrule As Integer, ByVal datastring As String)
        '73,3,@5,@7,0,0,Give Fuel,@xuntag0,@yuntag0,@fuel;overrule
        'base the position x y, overrule value below with value 0 to make it the same as base hex regime
        'the plus 1 is used to make a difference between counting begining from 0, and saying that having regime one (real one) default or optional (0)
        'Declarations
        Dim win As Integer
        Dim xx As Integer
        Dim yy As Integer
        Dim counterd As Integer
        Dim a As Integer
        Dim j As Integer
        Dim k As Integer
        Dim m As Integer
        Dim n As Integer
        Dim p As Integer
        Dim q As Integer
        Dim um As Integer
        Dim sat As Integer
        Dim status As Integer
        Dim regime As Integer
        Dim loc As Integer
        Dim helpPointer As Integer
        Dim temp As Integer
        Dim desc As String
        Dim stringlistId As Integer
        Dim tempList As SimpleList


        Dim provinceHex(,) As Integer
        '////////////
        tempList = New SimpleList
        regime = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime
        ' overrule counts regimes from 1 so that 0 can mean the hex's own owner; an overrule of 3
        ' selects regime 2.
        If overrule > 0 Then regime = overrule - 1
        If regime = -1 Then Exit Sub
        '///////////////////////////////////////////////////////////////////////
        'produce stuff in location converted by International Solidarity
        '///////////////////////////////////////////////////////////////////////
        If game.Data.RuleVar(471) > 0 And game.Data.Product >= 6 Then
            loc = -1
            ' A hex with no Location2 gets a new location from AddLoc2, which is taken to be the
            ' one at LocCounter. That location is typed by rule variable 471, named Supply Source,
            ' and set as the hex's Location2.
            If game.Data.MapObj(0).HexObj(x, y).Location2 = -1 Then
                'units present but no location: make a village loc
                game.Data.AddLoc2(x, y, 0)
                loc = game.Data.LocCounter
                'set the hexpointer to Location2 to the added loc
                game.Data.MapObj(0).HexObj(x, y).Location2 = loc
                game.Data.LocObj(loc).Type = CInt(game.Data.RuleVar(471))
                game.Data.LocObj(loc).Name = "Supply Source"
            Else
                loc = game.Data.MapObj(0).HexObj(x, y).Location2
                'check if location is supply source
                If Not game.Data.LocTypeObj(game.Data.LocObj(loc).Type).isSupplySource Then
                    ' An existing location whose type is not a supply source is removed and
                    ' replaced by a new supply-source location in the same way.
                    game.Data.RemoveLoc(loc)
                    'units present but no supply source: make a village loc
                    game.Data.AddLoc2(x, y, 0)
                    loc = game.Data.LocCounter
                    'set the hexpointer to Location2 to the added loc
                    game.Data.MapObj(0).HexObj(x, y).Location2 = loc
                    game.Data.LocObj(loc).Type = CInt(game.Data.RuleVar(471))
                    game.Data.LocObj(loc).Name = "Supply Source"
                End If
            End If
            If loc > -1 Then
                'add fuel stockpile
                game.Data.LocObj(loc).fuel += pts
                ' fuel is the stockpile; fuelIn also rises so the amount shows as received.
                game.Data.LocObj(loc).fuelIn += pts

                '/////////////////////////
                'report in statistics
                If game.Data.RuleVar(957) > 0 And game.Data.RuleVar(499) > 0 Then

                    'first overall, then individually
                    stringlistId = game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(957)))

                    'get value in the current round 
                    counterd = CInt(Val(game.Data.StringListObj(stringlistId).GetData4(0, "All supply source : Fuel", 1, game.Data.Turn.ToString, 2, "Received from off-map", 3, game.Data.Round.ToString, 4)))
                    'increase stat
                    counterd += pts
                    ' The list is found by the ID in rule variable 957 and is written only when
                    ' rule variables 957 and 499 are both positive. counterd is the column-4 value
                    ' read with GetData4 from the row keyed in columns 0 to 3 by name, turn,
                    ' Received from off-map and round. It is increased by pts and written back
                    ' under the same keys.
                    game.Data.StringListObj(stringlistId).SetData4(0, "All supply source : Fuel", 1, game.Data.Turn.ToString, 2, "Received from off-map", 3, game.Data.Round.ToString, 4, counterd, True)

                    'individually
                    'get value in the current round
                    counterd = CInt(Val(game.Data.StringListObj(stringlistId).GetData4(0, "Supply source " & game.Data.LocObj(loc).X.ToString & "," & game.Data.LocObj(loc).Y.ToString & " : Fuel", 1, game.Data.Turn.ToString, 2, "Received from off-map", 3, game.Data.Round.ToString, 4)))
                    'increase stat
                    counterd += pts
                    ' The per-source row repeats this under a name built from the location's X and
                    ' Y, so a source at 12,7 is recorded as Supply source 12,7 : Fuel.
                    game.Data.StringListObj(stringlistId).SetData4(0, "Supply source " & game.Data.LocObj(loc).X.ToString & "," & game.Data.LocObj(loc).Y.ToString & " : Fuel", 1, game.Data.Turn.ToString, 2, "Received from off-map", 3, game.Data.Round.ToString, 4, counterd, True)

                End If

            End If
        End If
    End Sub

End Class
