Imports System.IO

Partial Public Class SimpleEditTableWindowClass
    ''' <summary>
    ''' The library and table lists choose what is shown, a click in the grid selects a cell (in
    ''' record mode a line selects the column), and the buttons switch the view, page through the
    ''' records, edit the cell, add or remove a row and move the table to or from a CSV file.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim ret As New WindowReturnClass
        Dim i, v As Integer
        Dim s As String
        ' Each sub part is tested, and the first whose rectangle holds the click is handled. The
        ' inequalities are strict, so a click on an edge hits none.
        For i = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                Dim sl As StringListClass = Nothing
                ' sl stays Nothing while no table is chosen (strId -1).
                If strId > -1 Then sl = game.Data.StringListObj(strId)
                Select Case SubPartID(i)
                    Case libTableId, listId
                        ' The click is passed to the list in coordinates relative to the list's
                        ' corner.
                        v = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), b)
                        SubPartFlag(i) = True
                        ' -1 is a scroll; the "All" entry of the library list carries -2.
                        If v <> -1 Then
                            If SubPartID(i) = libTableId Then
                                ' Picking "All" (-2) stores libSelect -1. Changing the library
                                ' also clears the chosen table.
                                libSelect = If(v = -2, -1, v)
                                strId = -1
                            Else
                                strId = v
                            End If
                            ' The cell selection is reset before DoStuff rebuilds the view for the
                            ' new table.
                            detailx = -1
                            detaily = -1
                            DoStuff()
                        End If
                    Case tableId
                        v = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), b)
                        SubPartFlag(i) = True
                        If v > -1 Then
                            ' In mode 1 the clicked line gives the row (detailx) and the list's
                            ' own selection gives the column. In the other mode a line is a column
                            ' of the record at detailx.
                            If mode = 1 Then
                                detailx = v
                                detaily = SubPartList(i).GetSelect()
                            Else
                                detaily = v
                            End If
                            RefreshCellInfo()
                            Tabby()
                        End If
                    Case text1id
                        Dim f As New Form2(game.FormRef)
                        f.Initialize(game.Data, 12, strId)
                    Case switchId
                        ' Toggles between modes 1 and 2; any other value becomes 1.
                        mode = If(mode = 1, 2, 1)
                        DoStuff()
                    Case fullBackwardId, backwardId, forwardId, fullForwardId
                        ' Paging keeps detailx between 0 and sl.Length, the last row index. With
                        ' Length 4 and detailx 4, forward stays at 4.
                        If SubPartID(i) = fullBackwardId Then detailx = 0
                        If SubPartID(i) = backwardId Then detailx = Math.Max(0, detailx - 1)
                        If SubPartID(i) = forwardId Then detailx = Math.Min(sl.Length, detailx + 1)
                        If SubPartID(i) = fullForwardId Then detailx = sl.Length
                        DoStuff()
                    Case editId
                        s = InputBox("New value for " & sl.ColumnName(detaily) & ":", "Edit cell", sl.Data(detailx, detaily))
                        ' An empty answer leaves the cell as it was.
                        If s <> "" Then sl.SetItem(detailx, detaily, s)
                        DoStuff()
                    Case addId
                        sl.AddRow(sl.Length)
                        ' The new row is appended at sl.Length, so after AddRow the same
                        ' expression is its index and selects it.
                        detailx = sl.Length
                        DoStuff()
                    Case remId
                        If detailx > -1 Then sl.RemoveRow(detailx)
                        ' Removing row 5 of rows 0 to 5 leaves Length 4, so the selection moves
                        ' back to 4.
                        detailx = Math.Min(detailx, sl.Length)
                        DoStuff()
                    Case exportCsv
                        s = game.HandyFunctionsObj.SaveSomething("CSV file (*.csv)|*.csv", "Give file name...", game.AppPath, True)
                        ' An empty string from SaveSomething means no file name was given.
                        If s <> "" Then
                            Using w As New StreamWriter(s)
                                ' The first line holds the column names, then one line per row 0
                                ' to Length, each with columns 0 to Width.
                                w.WriteLine(String.Join(",", sl.ColumnName))
                                For v = 0 To sl.Length
                                    Dim row(sl.Width) As String
                                    For c As Integer = 0 To sl.Width
                                        row(c) = sl.Data(v, c)
                                    Next
                                    w.WriteLine(String.Join(",", row))
                                Next
                            End Using
                        End If
                    Case importCsv
                        ' The first line is the header; every further line replaces the rows.
                        Using d As New OpenFileDialog
                            d.Filter = "CSV file (*.csv)|*.csv"
                            d.InitialDirectory = game.AppPath
                            If d.ShowDialog() = DialogResult.OK Then
                                Dim lines() As String = File.ReadAllLines(d.FileName)
                                ' Rows are removed from the end until Length reaches -1, which
                                ' means the table is empty.
                                Do While sl.Length > -1
                                    sl.RemoveRow(sl.Length)
                                Loop
                                For v = 1 To lines.GetUpperBound(0)
                                    sl.AddRowWithData(lines(v).Split(","c))
                                Next
                                detailx = -1
                                DoStuff()
                            End If
                        End Using
                    Case Else
                        ' Parts with no action return without the flag.
                        Return ret
                End Select
                ' Every handled part returns a flagged result at once, so later parts are not
                ' tested.
                ret.SetFlag(True)
                Return ret
            End If
        Next
        Return ret
    End Function
End Class
