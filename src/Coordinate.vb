''' <summary>
''' A hex position (x, y on map) with onmap telling whether it is set, and two data values
''' (path cost and reach percentage in the movement lists). A map click also returns the pixel
''' inside the hex in data1 and penalty. A value type: callers declare and fill it without New.
''' </summary>
<Serializable()> Public Structure Coordinate
    Public x As Integer
    Public y As Integer
    Public map As Integer
    Public onmap As Boolean
    Public data1 As Integer
    Public data2 As Integer
    Public penalty As Integer

    Public Sub New(ByVal tx As Integer, ByVal ty As Integer)
        x = tx
        y = ty
    End Sub
End Structure
