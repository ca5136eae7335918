' Serializable command holding a type code, a 3-by-31 string grid and a free string, stored in a
' format chosen by the global TGame.Data.Version. Above 407 the grid is flattened into one
' marker-separated string; otherwise the array is stored as is. The reader also accepts an integer
' grid. Writer and reader must see the same version value, and Clone round-trips through this same
' path.
Imports System.Runtime.Serialization

<Serializable()> _
Public Class CommandClass
    Implements ISerializable
    Public type As Integer
    Public Data(,) As String
    Public DataString As String

    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        Dim i, j As Integer
        Dim s As String
        info.AddValue("Type", type)
        ' Above 407 the grid is written row by row, with each cell preceded by ®. s starts as
        ' Nothing, which concatenates as empty, so the cells a, empty, b begin ®a®®b.
        If TGame.Data.Version > 407 Then
            For i = 0 To 2
                For j = 0 To 30
                    s = s & "®"
                    s = s & Data(i, j)
                Next
            Next
            info.AddValue("s", s)
        Else
            info.AddValue("Data", Data)
        End If
        info.AddValue("DataString", DataString)
    End Sub
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Dim i, j As Integer
        Dim Temp(,) As Integer
        ' Temp and the ReDim supply the Integer(,) and String(,) types that GetValue is asked for.
        Temp = New Integer(2, 30) {}
        ReDim Data(2, 30)
        type = info.GetInt32("Type")

        Try
            If TGame.Data.Version > 407 Then
                Dim s As String
                Dim start As Integer
                Dim stopp As Integer
                s = info.GetString("s")
                start = 1
                For i = 0 To 2
                    For j = 0 To 30
                        Dim value As String
                        ' Each pass takes the text between the first marker and the next one, then
                        ' cuts s so it starts at that next marker. For example, ®a®®b yields a,
                        ' then empty, then b; once no marker is left, a cell is empty.
                        Dim first As Integer = InStr(start, s, "®", CompareMethod.Text)
                        stopp = InStr(first + 1, s, "®", CompareMethod.Text)
                        value = ""
                        If first > 0 Then
                            If stopp > 0 Then
                                value = Mid(s, first + 1, stopp - first - 1)
                                s = Mid(s, stopp)
                            Else
                                value = Mid(s, first + 1)
                                s = ""
                            End If
                        End If
                        Data(i, j) = value
                    Next
                Next
            Else
                ' Older data may be either a string grid or an integer grid. Str pads non-negative
                ' numbers with a space, hence the Trim.
                Try
                    Data = info.GetValue("Data", Data.GetType)
                Catch
                    Temp = info.GetValue("Data", Temp.GetType)
                    For i = 0 To 2
                        For j = 0 To 30
                            Data(i, j) = Trim(Str(Temp(i, j)))
                        Next
                    Next
                End Try

            End If
        Catch
            ' Any failure while reading the new format falls back to reading the old Data value.
            Try
                Data = info.GetValue("Data", Data.GetType)
            Catch
                Temp = info.GetValue("Data", Temp.GetType)
                For i = 0 To 2
                    For j = 0 To 30
                        Data(i, j) = Trim(Str(Temp(i, j)))
                    Next
                Next
            End Try
        End Try

        DataString = info.GetString("DataString")
    End Sub
    Public Function Clone() As CommandClass
        Dim b As New Runtime.Serialization.Formatters.Binary.BinaryFormatter()
        Dim s As New IO.MemoryStream()
        b.Serialize(s, Me)
        ' Rewind so deserialization reads from the start; the copy goes through the same
        ' version-dependent format.
        s.Position = 0
        Return CType(b.Deserialize(s), CommandClass)
    End Function
    ''' <summary>
    ''' Starts with type 0 and an empty 3-by-31 grid.
    ''' </summary>
    Public Sub New(ByVal hardcoded As Integer)
        ReDim Data(2, 30)
        type = 0
    End Sub
End Class
