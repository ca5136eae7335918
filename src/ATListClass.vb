''' <summary>
''' The list model the list parts show: each add appends one row (a name, its data and up to four
''' value columns, a colour, an icon and an optional RGB backing). Rows run 0 to ListCount; an
''' empty list has ListCount -1.
''' </summary>
Public Class ATListClass
    Public ListCount As Integer = -1
    Public ListName() As String
    Public ListData() As Integer
    Public ListValue() As String
    Public ListValue2() As String
    Public ListValue3() As String
    Public ListValue4() As String
    ''' <summary>-1 draws the name in the default colour; any other value marks the row.</summary>
    Public ListColor() As Integer
    Public ListBmp() As Bitmap
    ''' <summary>Colour behind the row's icon; ListR -1 means none.</summary>
    Public ListR() As Integer
    Public ListG() As Integer
    Public ListB() As Integer

    Public Sub add(ByVal tname As String, Optional ByVal tdata As Integer = -1, Optional ByVal tvalue As String = "", Optional ByVal tvalue2 As String = "", Optional ByVal tvalue3 As String = "", Optional ByVal tvalue4 As String = "", Optional ByVal tcolor As Integer = -1, Optional ByVal tbmp As Bitmap = Nothing, Optional ByVal tr As Integer = -1, Optional ByVal tg As Integer = -1, Optional ByVal tb As Integer = -1)
        ListCount = ListCount + 1
        ReDim Preserve ListName(ListCount), ListData(ListCount), ListValue(ListCount), ListValue2(ListCount), ListValue3(ListCount), ListValue4(ListCount)
        ReDim Preserve ListColor(ListCount), ListBmp(ListCount), ListR(ListCount), ListG(ListCount), ListB(ListCount)
        ListName(ListCount) = tname
        ListData(ListCount) = tdata
        ListValue(ListCount) = tvalue
        ListValue2(ListCount) = tvalue2
        ListValue3(ListCount) = tvalue3
        ListValue4(ListCount) = tvalue4
        ListColor(ListCount) = tcolor
        ListBmp(ListCount) = tbmp
        ListR(ListCount) = tr
        ListG(ListCount) = tg
        ListB(ListCount) = tb
    End Sub
End Class
