Imports System.Runtime.Serialization

''' <summary>One map: MapWidth+1 by MapHeight+1 hexes (bounds inclusive).</summary>
<Serializable()> Public Class MapClass
    Implements ISerializable

    Public Name As String
    Public MapWidth As Integer
    Public MapHeight As Integer
    Public MapLoop As Boolean
    Public CanSee As Boolean
    ''' <summary>
    ''' Declared as a one-hex array; the public constructor ReDims it to (w+1) by (h+1), and
    ''' deserialization replaces it with the saved array.
    ''' </summary>
    Public HexObj(0, 0) As HexClass

    ''' <summary>A map of w by h (inclusive) hexes for regimes 0..regimeCounter.</summary>
    Public Sub New(ByVal hardcoded As Integer, ByVal regimeCounter As Integer, ByVal w As Integer, ByVal h As Integer)
        Name = "New Map"
        MapWidth = w
        MapHeight = h
        CanSee = True
        ' Bounds are inclusive: w 3 and h 2 give 4 by 3, that is 12 hexes, and the loops below
        ' fill each one so no slot is left Nothing.
        ReDim HexObj(w, h)
        For x As Integer = 0 To w
            For y As Integer = 0 To h
                HexObj(x, y) = New HexClass(0, regimeCounter, 0)
            Next
        Next
    End Sub

#Region "Serialization"
    ''' <summary>
    ''' Each field is stored under its own name, and the protected constructor reads the same keys
    ''' back, so a renamed or added key must change in both places.
    ''' </summary>
    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("Name", Name)
        info.AddValue("MapWidth", MapWidth)
        info.AddValue("MapHeight", MapHeight)
        info.AddValue("MapLoop", MapLoop)
        info.AddValue("CanSee", CanSee)
        info.AddValue("HexObj", HexObj)
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Name = info.GetString("Name")
        MapWidth = info.GetInt32("MapWidth")
        MapHeight = info.GetInt32("MapHeight")
        MapLoop = info.GetBoolean("MapLoop")
        CanSee = info.GetBoolean("CanSee")
        ' The whole two-dimensional array is restored as saved; MapWidth and MapHeight are read
        ' separately and not checked against its bounds, so the two must agree in the stream.
        HexObj = DirectCast(info.GetValue("HexObj", GetType(HexClass(,))), HexClass(,))
    End Sub

#End Region
End Class
