' Builds and runs a full-screen editor for the game data's editable string tables, with two views:
' a grid of the whole table (mode 1) and a record view that shows one row at a time as
' column-name/value pairs. DoStuff rebuilds the whole screen: it clears the old sub-parts, draws
' the library and table pick lists, draws the matrix for the selected table and its description,
' then calls Tabby for the button row and RefreshCellInfo for the cell summary line. The fields
' strId, detailx (row) and detaily (column) hold the selection and are shared by every method.
' HandleKeyPress moves that selection, and in grid mode it redraws only the matrix and the info
' line.
Partial Public Class SimpleEditTableWindowClass
    Inherits WindowClass

    ''' <summary>
    ''' Handles of the sub-parts returned by AddSubPart; the code treats a value of 0 or less as "no
    ''' such part", so only positive handles are removed before a rebuild.
    ''' </summary>
    Private listId As Integer
    Private listObj As ListClass
    Private libListObj As ListClass
    Private libTableId As Integer
    Private tableId As Integer
    Private text1id As Integer
    Private addId As Integer
    Private remId As Integer
    Private remIdb As Integer
    Private editId As Integer
    Private editidb As Integer
    Private importCsv As Integer
    Private exportCsv As Integer
    ''' <summary>
    ''' Index into game.Data.StringListObj of the table being shown; -1 means no table is selected,
    ''' and then most of the screen and every key press are skipped.
    ''' </summary>
    Private strId As Integer = -1
    ''' <summary>
    ''' Selected row index in the shown table, or -1; it can reach the table's Length, which the
    ''' loops here treat as the last row index.
    ''' </summary>
    Private detailx As Integer = -1
    ''' <summary>
    ''' Selected column index in the original table, or -1; in record view it is the highlighted row
    ''' of the transposed column/value list.
    ''' </summary>
    Private detaily As Integer = -1
    Private cellinfoid As Integer
    ''' <summary>
    ''' Library slot used to filter the table list; -1 means "All" and shows editable tables from
    ''' every library.
    ''' </summary>
    Private libSelect As Integer = -1
    Private switchId As Integer
    Private fullForwardId As Integer
    Private forwardId As Integer
    Private backwardId As Integer
    Private fullBackwardId As Integer
    ''' <summary>
    ''' View mode: 1 shows the whole table as a grid, and any other value shows the single-record
    ''' view with paging buttons.
    ''' </summary>
    Private mode As Integer = 1
    Private pageNumberId As Integer

    Public Sub New(ByRef tGame As GameClass)
        ' The window is sized to the full screen minus 50 pixels of height, and its content is
        ' built at once by DoStuff.
        MyBase.New(tGame, tGame.ScreenWidth, tGame.ScreenHeight - 50, 9, -1, False, 1, True, "Tables", True, Nothing, -1, -1, False)
        DoStuff()
    End Sub

    ''' <summary>
    ''' Replaces the one-line summary under the title with the selected cell's position, its column
    ''' name in upper case and its raw data, read straight from the table at (detailx, detaily).
    ''' </summary>
    Public Sub RefreshCellInfo()
        If cellinfoid > 0 Then
            RemoveSubPart(cellinfoid)
            cellinfoid = 0
        End If
        Dim str3 As String = Nothing
        ' If either index is -1, the summary line says no cell is selected instead of reading the
        ' table.
        If (detaily = -1) Or (detailx = -1) Then
            str3 = "No cell selected"
        Else
            If strId > -1 Then
                str3 = "(row" & detailx.ToString & ",col" & detaily.ToString & ")             "
                str3 = str3 & game.Data.StringListObj(strId).ColumnName(detaily).ToUpper
                str3 = str3 & "                "
                str3 = str3 & game.Data.StringListObj(strId).Data(detailx, detaily)
            End If
        End If
        ' The old text part was removed above, so exactly one summary part exists after each call.
        cellinfoid = AddSubPart(New TextPartClass(str3, game.BradatroFont4, game.ScreenWidth - 23, 20, False, -1, "", False, False, -1, True), 12, 49, game.ScreenWidth - 32, 20, 0)
    End Sub

    Public Overrides Sub DoRefresh()
        ' Any external refresh request rebuilds the entire screen rather than updating single
        ' parts.
        DoStuff()
    End Sub

    ''' <summary>
    ''' Handles Windows virtual key codes: 13/32 (Enter/Space) trigger the edit button, 38/40
    ''' (Up/Down) move the row, and 37/39 (Left/Right) move the column in grid mode only. The
    ''' returned object's flag is set only when a key was acted on.
    ''' </summary>
    Public Overrides Function HandleKeyPress(ByVal nr As Integer, Optional ByVal fromTimer As Boolean = False) As WindowReturnClass
        Dim returner As New WindowReturnClass
        ' With no table selected no key has an effect, and the returned flag stays unset.
        If strId = -1 Then Return returner

        ' Enter or Space is turned into a mouse click one pixel inside the enabled edit button, so
        ' it follows the same path as clicking that button; it does nothing unless a row is
        ' selected and the button exists.
        If ((nr = 32) Or (nr = 13)) And (detailx > -1) And (editId > 0) Then
            returner = HandleMouseClick(SubPartX(SubpartNr(editId)) + 1, SubPartY(SubpartNr(editId)) + 1, 1)
            returner.SetFlag(True)
            Return returner
        End If

        ' Up arrow. In grid mode the matrix is refreshed in place instead of calling DoStuff, so the
        ' screen is not rebuilt on every key press.
        If (nr = 38) And (detailx > 0) Then
            detailx = detailx - 1
            ' The record view shows a different row for each value of detailx, so it must be fully
            ' rebuilt by DoStuff rather than refreshed in place.
            If mode <> 1 Then
                DoStuff()
                returner.SetFlag(True)
                Return returner
            End If
            RefreshCellInfo()
            Dim nr2 As Integer = SubpartNr(tableId)
            If nr2 > -1 Then SubPartFlag(nr2) = True
            If nr2 > -1 Then SubPartList(nr2).Refresh(game.Data.StringListObj(strId), detailx, detaily)
            returner.SetFlag(True)
            Return returner
        End If
        ' Length is the last row index, so for a 5-row table (Length 4) Down stops once detailx is
        ' 4.
        If (nr = 40) And (detailx < game.Data.StringListObj(strId).Length) Then
            detailx = detailx + 1
            If mode <> 1 Then
                DoStuff()
                returner.SetFlag(True)
                Return returner
            End If
            RefreshCellInfo()
            Dim nr2 As Integer = SubpartNr(tableId)
            If nr2 > -1 Then SubPartFlag(nr2) = True
            If nr2 > -1 Then SubPartList(nr2).Refresh(game.Data.StringListObj(strId), detailx, detaily)
            returner.SetFlag(True)
            Return returner
        End If

        ' Left and Right are ignored in record view, where the column is chosen in the list
        ' instead.
        If mode = 1 Then
            If (nr = 37) And (detaily > 0) Then
                detaily = detaily - 1
                RefreshCellInfo()
                Dim nr2 As Integer = SubpartNr(tableId)
                If nr2 > -1 Then SubPartFlag(nr2) = True
                If nr2 > -1 Then SubPartList(nr2).Refresh(game.Data.StringListObj(strId), detailx, detaily)
                returner.SetFlag(True)
                Return returner
            End If
            ' Width is the last column index, matching the 0 To Width loop in DoStuff.
            If (nr = 39) And (detaily < game.Data.StringListObj(strId).Width) Then
                detaily = detaily + 1
                RefreshCellInfo()
                Dim nr2 As Integer = SubpartNr(tableId)
                If nr2 > -1 Then SubPartFlag(nr2) = True
                If nr2 > -1 Then SubPartList(nr2).Refresh(game.Data.StringListObj(strId), detailx, detaily)
                returner.SetFlag(True)
                Return returner
            End If
        End If
        Return returner
    End Function

    ''' <summary>
    ''' Rebuilds every sub-part and redraws the background; it must run after any change of table,
    ''' library filter, mode or record-view row.
    ''' </summary>
    Public Sub DoStuff()
        ' extrax centres a 1024-wide layout: a 1920-wide screen gives (1920-1024)/2 = 448, and a
        ' 1024-wide screen gives 0.
        Dim extrax As Integer = CInt((game.ScreenWidth - 1024) / 2)
        Dim extray As Integer = game.ScreenHeight - 768

        If addId > 0 Then RemoveSubPart(addId)
        If remId > 0 Then RemoveSubPart(remId)
        If remIdb > 0 Then RemoveSubPart(remIdb)
        If editId > 0 Then RemoveSubPart(editId)
        If editidb > 0 Then RemoveSubPart(editidb)
        If tableId > 0 Then RemoveSubPart(tableId)
        If importCsv > 0 Then RemoveSubPart(importCsv)
        If exportCsv > 0 Then RemoveSubPart(exportCsv)
        If text1id > 0 Then RemoveSubPart(text1id)
        If listId > 0 Then
            RemoveSubPart(listId)
            listId = 0
        End If
        If libTableId > 0 Then
            RemoveSubPart(libTableId)
            libTableId = 0
        End If

        If cellinfoid > 0 Then
            RemoveSubPart(cellinfoid)
            cellinfoid = 0
        End If

        ' Text such as the headers is drawn straight onto the window bitmap through this Graphics
        ' object, which is disposed at the end.
        Dim gr As Graphics = Drawing.Graphics.FromImage(OwnBitmap)
        gr.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        gr.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
        gr.TextContrast = 1
        NewBackGroundAndClearAll(DrawMod.TGame.ScreenWidth, DrawMod.TGame.ScreenHeight - 50, -1)

        Dim extrarows As Integer
        ' A third of the extra height above 10 pixels is turned into 16-pixel list rows: at 1080
        ' high, extray = 312 gives CInt(302*0.33/16) = 6 extra rows.
        If extray > 10 Then
            extrarows = CInt(((extray - 10) * 0.33) / 16)
        Else
            extrarows = 0
        End If

        Dim counter1 As Integer
        Dim counter2 As Integer
        Dim counter3 As Integer = -1
        Dim headerstring As String = ""

        ' The "All" entry always sits at list position 0 with data -2, so selsdrawx starts at 0
        ' when no library filter is set.
        libListObj = New ListClass
        libListObj.add("All", -2, "", "", "", "", -1, Nothing, -1)
        Dim selsdrawx As Integer = -1
        If libSelect = -1 Then selsdrawx = 0
        counter3 = 0
        ' The library list is placed 256 pixels left of the table list, so it is drawn only when
        ' extrax is at least 256, that is on screens at least 1536 pixels wide.
        If extrax >= 256 Then
            DrawMod.DrawTextColouredBradatro(gr, "Libraries:", game.BradatroFont4, 10 + extrax - 256, 72 + (15 + CInt((extray * 0.66)) / 24) * 24 + 55 + 30, Color.White, False)
            For counter1 = 0 To game.Data.LibraryCounter
                Dim intable1 As Boolean = False
                ' A library is listed only if at least one editable table belongs to its slot; the
                ' inner loop stops at the first match.
                For counter2 = 0 To game.Data.StringListCounter
                    If (game.Data.StringListObj(counter2).LibId.libSlot = counter1) AndAlso game.Data.StringListObj(counter2).Editable Then
                        intable1 = True
                        Exit For
                    End If
                Next
                If intable1 Then
                    counter3 = counter3 + 1
                    libListObj.add(Str(counter1) & ") " & game.Data.LibraryObj(counter1).name, counter1, "", "", "", "", -1, Nothing, -1)
                    ' counter3 counts the listed libraries after "All", so it gives the list
                    ' position that should be highlighted for the current filter.
                    If libSelect = counter1 Then selsdrawx = counter3
                End If
            Next
            If libListObj.ListCount > 0 Then
                libTableId = AddSubPart(New ListSubPartClass(libListObj, 9 + extrarows, 250, selsdrawx, game, True, "Tables", True, True, 0, False, 0, False, OwnBitmap, 10 + extrax - 256, 72 + (15 + CInt((extray * 0.66)) / 24) * 24 + 55 + 50, True, Nothing, 16), 10 + extrax - 256, 72 + (15 + CInt((extray * 0.66)) / 24) * 24 + 55 + 50, 250, (12 + extrarows) * 16, 0)
            End If
        End If

        headerstring = "Tables:"
        ' With extray = 0 the header's y is 72 + 15*24 + 55 + 30 = 517, just below the
        ' 360-pixel-high matrix area that starts at y 72.
        DrawMod.DrawTextColouredBradatro(gr, headerstring, game.BradatroFont4, 10 + extrax, 72 + (15 + CInt((extray * 0.66)) / 24) * 24 + 55 + 30, Color.White, False)
        counter3 = -1
        selsdrawx = -1
        listObj = New ListClass
        For counter1 = 0 To game.Data.StringListCounter
            ' A table is listed when it is editable and either belongs to the selected library
            ' slot or no filter is set.
            If (game.Data.StringListObj(counter1).Editable) AndAlso ((game.Data.StringListObj(counter1).LibId.libSlot = libSelect) Or (libSelect = -1)) Then
                counter3 = counter3 + 1
                listObj.add(Str(counter1) & ") " & game.Data.StringListObj(counter1).Name, counter1, "", "", "", "", -1, Nothing, -1)
                If selsdrawx = -1 Then selsdrawx = 0
                ' If no table was selected yet, the first listed table becomes the selection.
                If strId = -1 Then strId = counter1

                If strId = counter1 Then selsdrawx = counter3
            End If
        Next
        If selsdrawx > counter3 Then selsdrawx = 0
        ' If the filter leaves no tables, the selection is cleared so nothing table-specific is
        ' drawn.
        If selsdrawx = -1 Then strId = -1
        If game.Data.StringListCounter > -1 Then
            listId = AddSubPart(New ListSubPartClass(listObj, 9 + extrarows, 250, selsdrawx, game, True, "Tables", True, True, 0, False, 0, False, OwnBitmap, 10 + extrax, 72 + (15 + CInt((extray * 0.66)) / 24) * 24 + 55 + 50, True, Nothing, 16), 10 + extrax, 72 + (15 + CInt((extray * 0.66)) / 24) * 24 + 55 + 50, 250, (12 + extrarows) * 16, 0)
        End If
        If strId > -1 Then
            ' Grid mode passes the real table with detailx/detaily as the highlighted cell,
            ' together with the table's library slot.
            If mode = 1 Then
                tableId = AddSubPart(New MatrixSubPartClass(game.Data.StringListObj(strId), 13 + CInt((extray * 0.66) / 24), Math.Max(1000, game.ScreenWidth - 24), detailx, detaily, game, False, True, 0, BackBitmap, 10, 72, 24, 16, 4, False, True, -1, 0, game.Data.StringListObj(strId).LibId.libSlot), 10, 72, Math.Max(1000, game.ScreenWidth - 24), (15 + CInt(extray * 0.66) / 24) * 24, 0)
            Else
                ' In record view the row is put back to 0 when it is past the end, or when none is
                ' selected and the table has rows; an empty table keeps -1 and shows "No rows in
                ' table".
                If (detailx > game.Data.StringListObj(strId).Length) Or ((detailx = -1) And (game.Data.StringListObj(strId).Length > -1)) Then
                    detailx = 0
                End If
                If (detailx > -1) And (detailx <= game.Data.StringListObj(strId).Length) Then
                    ' Record view builds a temporary two-column table with one row per original
                    ' column: the column name and that cell's value text as returned by GetValue.
                    Dim stringlistobj1 As New StringListClass(-9999)
                    stringlistobj1.AddCol(0, "Column Name")
                    stringlistobj1.AddCol(1, "Value")
                    For counter1 = 0 To game.Data.StringListObj(strId).Width
                        Dim valueobj As LibVarClass = game.Data.StringListObj(strId).GetValue(game.Data, detailx, counter1, -1)
                        stringlistobj1.AddRowWithData(game.Data.StringListObj(strId).ColumnName(counter1), valueobj.valueText)
                    Next
                    ' The highlighted row here is detaily, so in this view the chosen column of
                    ' the original table is picked by the list row.
                    tableId = AddSubPart(New MatrixSubPartClass(stringlistobj1, 13 + CInt((extray * 0.66) / 24), Math.Max(1000, game.ScreenWidth - 24), detaily, 1, game, False, True, 0, BackBitmap, 10, 72, 24, 16, 4, False, True, -1, 200, -1), 10, 72, Math.Max(1000, game.ScreenWidth - 24), (15 + CInt(extray * 0.66) / 24) * 24, 0)
                Else
                    DrawMod.DrawTextColouredBradatroCenter(gr, "No rows in table", game.BradatroFont4, 512 + extrax, 256 + CInt((extray * 0.33)), Color.White, False)
                End If
            End If
            Dim ExtraId As String = " (Id " & game.Data.StringListObj(strId).ID.ToString
            If game.Data.StringListObj(strId).LibId.libSlot > -1 Then
                ExtraId = ExtraId & ", LibId " & game.Data.StringListObj(strId).ID.ToString
            End If
            ExtraId = ExtraId & ")"
            DrawMod.DrawTextColouredBradatro(gr, game.Data.StringListObj(strId).Name & ExtraId & " information:", game.BradatroFont3, 310 + extrax, 72 + (15 + CInt((extray * 0.66) / 24)) * 24 + 55 + 30, Color.White, False)

            ' The text area's width is at least 700 and its height at least 120 pixels, and both
            ' grow with the screen size.
            text1id = AddSubPart(New TextAreaClass2(game, Math.Max(700, game.ScreenWidth / 2 - 324), 4 + CInt((extray * 0.33) / 27), game.BradatroFont4, game.Data.StringListObj(strId).Description, 27, OwnBitmap, 310 + extrax, 72 + (15 + CInt(extray * 0.66) / 24) * 24 + 62 + 30, False, False, 0, False, 0, 0, 0, 0, True, False, False, True, False), 310 + extrax, 72 + (15 + CInt(extray * 0.66) / 24) * 24 + 62 + 30, Math.Max(700, game.ScreenWidth / 2 - 324), Math.Max(120, game.ScreenHeight - 648), 0)
            ' The buttons depend on strId, mode and selection, so Tabby runs only after those have
            ' been settled above.
            Tabby()
            If (detailx > -1) And (detaily > -1) And (Not IsNothing(tableId)) Then RefreshCellInfo()
        End If
        gr.Dispose()
    End Sub

    ''' <summary>
    ''' Rebuilds the button row below the matrix. Its contents depend on mode (switch and CSV
    ''' buttons in grid mode, paging buttons and a row counter in record view) and on the selection
    ''' (edit and remove buttons enabled or shown disabled with a hint).
    ''' </summary>
    Public Sub Tabby()
        If addId > 0 Then RemoveSubPart(addId)
        If remId > 0 Then RemoveSubPart(remId)
        If remIdb > 0 Then RemoveSubPart(remIdb)
        If editId > 0 Then RemoveSubPart(editId)
        If editidb > 0 Then RemoveSubPart(editidb)
        If importCsv > 0 Then RemoveSubPart(importCsv)
        If exportCsv > 0 Then RemoveSubPart(exportCsv)
        If switchId > 0 Then RemoveSubPart(switchId)
        If forwardId > 0 Then RemoveSubPart(forwardId)
        If backwardId > 0 Then RemoveSubPart(backwardId)
        If fullForwardId > 0 Then RemoveSubPart(fullForwardId)
        If fullBackwardId > 0 Then RemoveSubPart(fullBackwardId)
        If pageNumberId > 0 Then RemoveSubPart(pageNumberId)

        Dim extrax As Integer = CInt((game.ScreenWidth - 1024) / 2)
        Dim extray As Integer = game.ScreenHeight - 768
        ' The old buttons are removed even when no table is selected, so none remain on screen.
        If strId < 0 Then Return
        Dim str1 As String
        ' With extray = 0 the button row sits at y 72 + 360 + 28 = 460.
        Dim ycoor As Integer = 72 + (15 + CInt(extray * 0.66) / 24) * 24 + 28
        If mode = 1 Then
            str1 = ""
            switchId = AddSubPart(New TextButtonPartClass("=> Records", 150, str1, OwnBitmap, 330 + extrax, ycoor, False, False, 35, 13, game.BradatroFont3, True, True, "", Nothing, False, 0, 0, 0, 0), 330 + extrax, ycoor, 150, 35, 1)
        Else
            str1 = ""
            switchId = AddSubPart(New TextButtonPartClass("=> Table", 150, str1, OwnBitmap, 330 + extrax, ycoor, False, False, 35, 13, game.BradatroFont3, True, True, "", Nothing, False, 0, 0, 0, 0), 330 + extrax, ycoor, 150, 35, 1)
            str1 = ""
            fullBackwardId = AddSubPart(New TextButtonPartClass("<<", 40, str1, OwnBitmap, 10 + extrax, ycoor, False, False, 35, 13, game.BradatroFont3, True, True, "", Nothing, False, 0, 0, 0, 0), 10 + extrax, ycoor, 40, 35, 1)
            backwardId = AddSubPart(New TextButtonPartClass("<", 40, str1, OwnBitmap, 50 + extrax, ycoor, False, False, 35, 13, game.BradatroFont3, True, True, "", Nothing, False, 0, 0, 0, 0), 50 + extrax, ycoor, 40, 35, 1)
            forwardId = AddSubPart(New TextButtonPartClass(">", 40, str1, OwnBitmap, 230 + extrax, ycoor, False, False, 35, 13, game.BradatroFont3, True, True, "", Nothing, False, 0, 0, 0, 0), 230 + extrax, ycoor, 40, 35, 1)
            fullForwardId = AddSubPart(New TextButtonPartClass(">>", 40, str1, OwnBitmap, 270 + extrax, ycoor, False, False, 35, 13, game.BradatroFont3, True, True, "", Nothing, False, 0, 0, 0, 0), 270 + extrax, ycoor, 40, 35, 1)
            ' The counter shows the current row index against the last row index, for example "2 /
            ' 4" for row 2 of a five-row table.
            str1 = detailx.ToString & " / " & game.Data.StringListObj(strId).Length.ToString
            If game.Data.StringListObj(strId).Length = -1 Then str1 = "No rows"
            pageNumberId = AddSubPart(New TextPartClass(str1, game.BradatroFont4, 120, 35, True, -1, "", True, False, -1, True), 100 + extrax, ycoor, 120, 35, 0)
        End If
        ' The enabled edit button is stored in editId and the disabled one in editidb, and only
        ' editId is used by the Enter/Space shortcut.
        If (detailx > -1) And (detaily > -1) Then
            str1 = ""
            editId = AddSubPart(New TextButtonPartClass("Edit cell", 150, str1, OwnBitmap, 830 + extrax, ycoor, False, False, 35, 13, game.BradatroFont3, True, True, "", Nothing, False, 0, 0, 0, 0), 830 + extrax, ycoor, 150, 35, 1)
        Else
            str1 = "First select a cell you want to edit the value of"
            editidb = AddSubPart(New TextButtonPartClass("Edit cell", 150, str1, OwnBitmap, 830 + extrax, ycoor, True, False, 35, 13, game.BradatroFont3, True, True, "", Nothing, False, 0, 0, 0, 0), 830 + extrax, ycoor, 150, 35, 1)
        End If

        str1 = ""
        addId = AddSubPart(New TextButtonPartClass("Add row", 150, str1, OwnBitmap, 510 + extrax, ycoor, False, False, 35, 13, game.BradatroFont3, True, True, "", Nothing, False, 0, 0, 0, 0), 510 + extrax, ycoor, 150, 35, 1)
        ' Remove needs only a row, so in grid mode it is enabled before a column has been chosen.
        If detailx > -1 Then
            str1 = ""
            remId = AddSubPart(New TextButtonPartClass("Remove row", 150, str1, OwnBitmap, 670 + extrax, ycoor, False, False, 35, 13, game.BradatroFont3, True, True, "", Nothing, False, 0, 0, 0, 0), 670 + extrax, ycoor, 150, 35, 1)
        Else
            str1 = "First select a row you want to remove"
            remIdb = AddSubPart(New TextButtonPartClass("Remove row", 150, str1, OwnBitmap, 670 + extrax, ycoor, True, False, 35, 13, game.BradatroFont3, True, True, "", Nothing, False, 0, 0, 0, 0), 670 + extrax, ycoor, 150, 35, 1)
        End If
        ' The CSV buttons take the x positions 10 and 170, which the paging buttons use in record
        ' view, so they appear only in grid mode.
        If mode = 1 Then
            str1 = ""
            importCsv = AddSubPart(New TextButtonPartClass("Import Csv", 150, str1, OwnBitmap, 10 + extrax, ycoor, False, False, 35, 13, game.BradatroFont3, True, True, "", Nothing, False, 0, 0, 0, 0), 10 + extrax, ycoor, 150, 35, 1)
            str1 = ""
            exportCsv = AddSubPart(New TextButtonPartClass("Export Csv", 150, str1, OwnBitmap, 170 + extrax, ycoor, False, False, 35, 13, game.BradatroFont3, True, True, "", Nothing, False, 0, 0, 0, 0), 170 + extrax, ycoor, 150, 35, 1)
        End If
    End Sub
End Class
