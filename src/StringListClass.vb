Imports System.Runtime.Serialization

''' <summary>
''' A table of strings: rows 0..Length, columns 0..Width, each column with a name and the kind of
''' value it holds (ColValueType). The Get/Set/Find routines look rows up by the value of one to
''' four key columns.
''' </summary>
<Serializable()> Public Class StringListClass
    Implements ISerializable

    Public Name As String
    Public Description As String
    Public ID As Integer
    Public LibId As LibIdClass
    Public Editable As Boolean
    Public Length As Integer
    Public Width As Integer
    Public Data(0, 0) As String
    Public ColumnName() As String = New String(0) {}
    Public ColValueType() As NewEnums.LibVarValueType = New NewEnums.LibVarValueType(0) {}

    Public Sub New(ByVal tid As Integer)
        Name = "New String List"
        Description = ""
        ID = tid
        LibId = New LibIdClass
        Editable = True
        Length = -1
        Width = -1
    End Sub

    ''' <summary>Makes room for rows 0..rows and columns 0..cols, keeping the cells that stay.</summary>
    Private Sub Resize(ByVal rows As Integer, ByVal cols As Integer)
        Dim n(Math.Max(rows, 0), Math.Max(cols, 0)) As String
        For r As Integer = 0 To Math.Min(rows, Length)
            For c As Integer = 0 To Math.Min(cols, Width)
                n(r, c) = Data(r, c)
            Next
        Next
        Data = n
        ReDim Preserve ColumnName(Math.Max(cols, 0))
        ReDim Preserve ColValueType(Math.Max(cols, 0))
        Length = rows
        Width = cols
    End Sub

    ''' <summary>Inserts an empty row after row nr (at the end when nr is the last row or beyond).</summary>
    Public Sub AddRow(ByVal nr As Integer)
        Dim at As Integer = Math.Min(nr + 1, Length + 1)
        Resize(Length + 1, Width)
        For r As Integer = Length To at + 1 Step -1
            For c As Integer = 0 To Width
                Data(r, c) = Data(r - 1, c)
            Next
        Next
        For c As Integer = 0 To Width
            Data(at, c) = ""
        Next
    End Sub

    ''' <summary>Adds a row at the end holding the given values, one per column.</summary>
    Public Sub AddRowWithData(ByVal ParamArray values() As String)
        AddRow(Length)
        For c As Integer = 0 To Math.Min(values.GetUpperBound(0), Width)
            Data(Length, c) = values(c)
        Next
    End Sub

    Public Sub RemoveRow(ByVal nr As Integer)
        If nr < 0 Or nr > Length Then Exit Sub
        For r As Integer = nr To Length - 1
            For c As Integer = 0 To Width
                Data(r, c) = Data(r + 1, c)
            Next
        Next
        Resize(Length - 1, Width)
    End Sub

    ''' <summary>Removes every row whose flag is set.</summary>
    Public Sub RemoveMultipleRow(ByVal remove() As Boolean)
        For r As Integer = Math.Min(Length, remove.GetUpperBound(0)) To 0 Step -1
            If remove(r) Then RemoveRow(r)
        Next
    End Sub

    ''' <summary>Inserts a column named colName after column nr (at the end when nr is the last column or beyond).</summary>
    Public Sub AddCol(ByVal nr As Integer, ByVal colName As String)
        Dim at As Integer = Math.Min(nr + 1, Width + 1)
        Resize(Length, Width + 1)
        For c As Integer = Width To at + 1 Step -1
            ColumnName(c) = ColumnName(c - 1)
            ColValueType(c) = ColValueType(c - 1)
            For r As Integer = 0 To Length
                Data(r, c) = Data(r, c - 1)
            Next
        Next
        ColumnName(at) = colName
        ColValueType(at) = NewEnums.LibVarValueType.Text
        For r As Integer = 0 To Length
            Data(r, at) = ""
        Next
    End Sub

    Public Sub RemoveCol(ByVal nr As Integer)
        If nr < 0 Or nr > Width Then Exit Sub
        For c As Integer = nr To Width - 1
            ColumnName(c) = ColumnName(c + 1)
            ColValueType(c) = ColValueType(c + 1)
            For r As Integer = 0 To Length
                Data(r, c) = Data(r, c + 1)
            Next
        Next
        Resize(Length, Width - 1)
    End Sub

    Public Sub SetItem(ByVal row As Integer, ByVal col As Integer, ByVal value As String)
        Data(row, col) = value
    End Sub

    ''' <summary>The first row whose key columns hold the key values (compared as text, case-insensitive), or -1.</summary>
    Private Function FindRowBy(ByVal cols() As Integer, ByVal keys() As Object) As Integer
        For r As Integer = 0 To Length
            Dim ok As Boolean = True
            For k As Integer = 0 To cols.GetUpperBound(0)
                If LCase(Data(r, cols(k))) <> LCase(CStr(keys(k))) Then ok = False : Exit For
            Next
            If ok Then Return r
        Next
        Return -1
    End Function

    Public Function FindRow(ByVal col As Integer, ByVal key As Object) As Integer
        Return FindRowBy({col}, {key})
    End Function

    ''' <summary>The value in column returnCol of the row where column col holds key; "" when there is none.</summary>
    Public Function GetData(ByVal col As Integer, ByVal key As Object, ByVal returnCol As Integer) As String
        Return GetCell(FindRowBy({col}, {key}), returnCol)
    End Function

    Public Function GetData2(ByVal col1 As Integer, ByVal key1 As Object, ByVal col2 As Integer, ByVal key2 As Object, ByVal returnCol As Integer) As String
        Return GetCell(FindRowBy({col1, col2}, {key1, key2}), returnCol)
    End Function

    Public Function GetData4(ByVal col1 As Integer, ByVal key1 As Object, ByVal col2 As Integer, ByVal key2 As Object, ByVal col3 As Integer, ByVal key3 As Object, ByVal col4 As Integer, ByVal key4 As Object, ByVal returnCol As Integer) As String
        Return GetCell(FindRowBy({col1, col2, col3, col4}, {key1, key2, key3, key4}), returnCol)
    End Function

    Private Function GetCell(ByVal row As Integer, ByVal col As Integer) As String
        If row = -1 Then Return ""
        Return Data(row, col)
    End Function

    ''' <summary>Writes value into column setCol of the row with the keys; with addIfMissing a missing row is added holding the keys.</summary>
    Public Sub SetData2(ByVal col1 As Integer, ByVal key1 As Object, ByVal col2 As Integer, ByVal key2 As Object, ByVal setCol As Integer, ByVal value As Object, Optional ByVal addIfMissing As Boolean = False)
        SetCell({col1, col2}, {key1, key2}, setCol, value, addIfMissing)
    End Sub

    Public Sub SetData4(ByVal col1 As Integer, ByVal key1 As Object, ByVal col2 As Integer, ByVal key2 As Object, ByVal col3 As Integer, ByVal key3 As Object, ByVal col4 As Integer, ByVal key4 As Object, ByVal setCol As Integer, ByVal value As Object, Optional ByVal addIfMissing As Boolean = False)
        SetCell({col1, col2, col3, col4}, {key1, key2, key3, key4}, setCol, value, addIfMissing)
    End Sub

    Private Sub SetCell(ByVal cols() As Integer, ByVal keys() As Object, ByVal setCol As Integer, ByVal value As Object, ByVal addIfMissing As Boolean)
        Dim r As Integer = FindRowBy(cols, keys)
        If r = -1 Then
            If Not addIfMissing Then Exit Sub
            AddRow(Length)
            r = Length
            For k As Integer = 0 To cols.GetUpperBound(0)
                Data(r, cols(k)) = CStr(keys(k))
            Next
        End If
        Data(r, setCol) = CStr(value)
    End Sub

    ''' <summary>The highest number in column col; with returnRow the row holding it instead (-1 when empty).</summary>
    Public Function GetHighestValue(ByVal col As Integer, ByVal returnRow As Boolean) As Integer
        Dim best As Integer = 0
        Dim bestRow As Integer = -1
        For r As Integer = 0 To Length
            If bestRow = -1 Or Val(Data(r, col)) > best Then best = CInt(Val(Data(r, col))) : bestRow = r
        Next
        If returnRow Then Return bestRow
        Return best
    End Function

    ''' <summary>Cell row,col as a library variable of the column's value type.</summary>
    Public Function GetValue(ByRef tdata As DataClass, ByVal row As Integer, ByVal col As Integer, ByVal libSlot As Integer) As LibVarClass
        Dim lv As New LibVarClass(libSlot)
        lv.name = ColumnName(col)
        lv.valueType = ColValueType(col)
        lv.valueText = Data(row, col)
        lv.value = CInt(Val(Data(row, col)))
        If lv.valueType <> NewEnums.LibVarValueType.Text And Len(Data(row, col)) > 0 Then lv.valueText = lv.GetValue(tdata, True)
        Return lv
    End Function

#Region "Serialization"
    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("Name", Name)
        info.AddValue("Description", Description)
        info.AddValue("ID", ID)
        info.AddValue("LibId", LibId)
        info.AddValue("Editable", Editable)
        info.AddValue("Length", Length)
        info.AddValue("Width", Width)
        info.AddValue("Data", Data)
        info.AddValue("ColumnName", ColumnName)
        info.AddValue("ColValueType", ColValueType)
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Name = info.GetString("Name")
        Description = info.GetString("Description")
        ID = info.GetInt32("ID")
        LibId = DirectCast(info.GetValue("LibId", GetType(LibIdClass)), LibIdClass)
        Editable = info.GetBoolean("Editable")
        Length = info.GetInt32("Length")
        Width = info.GetInt32("Width")
        Data = DirectCast(info.GetValue("Data", GetType(String(,))), String(,))
        ColumnName = DirectCast(info.GetValue("ColumnName", GetType(String())), String())
        ColValueType = DirectCast(info.GetValue("ColValueType", GetType(NewEnums.LibVarValueType())), NewEnums.LibVarValueType())
    End Sub

#End Region
End Class
