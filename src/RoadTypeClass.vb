Imports System.Runtime.Serialization

''' <summary>A road type: what it costs to build, its traffic points and move costs overruling the terrain per move type.</summary>
<Serializable()> Public Class RoadTypeClass
    Implements ISerializable

    ''' <summary>
    ''' Each road type appears to be held in an indexed list and referred to by position, so Name is
    ''' what people see when they pick one.
    ''' </summary>
    Public Name As String
    Public EPCost As Integer
    Public trafficPoints As Integer
    ''' <summary>
    ''' Indexes 0..99 are move types. The constructor sets every slot to -1, so a new road has no
    ''' set cost for any move type until one is entered.
    ''' </summary>
    Public MoveCostOverrule(99) As Integer
    Public SpriteFileName As String
    ''' <summary>
    ''' GetObjectData does not write SpriteID, so after loading it is 0 until LoadSprites runs.
    ''' </summary>
    Public SpriteID As Integer ' runtime

    ''' <summary>
    ''' The hardcoded argument is never read. It only separates this constructor from the protected
    ''' one that deserialization uses.
    ''' </summary>
    Public Sub New(ByVal hardcoded As Integer)
        Name = "New Road"
        EPCost = 10
        For i As Integer = 0 To 99
            MoveCostOverrule(i) = -1
        Next
        SpriteFileName = "systemgraphics/trans.bmp"
    End Sub

    ''' <summary>
    ''' Turns SpriteFileName into a BitmapStore handle. Kill releases that same handle, so Kill
    ''' should come after LoadSprites.
    ''' </summary>
    Public Sub LoadSprites()
        SpriteID = BitmapStore.AddFile(SpriteFileName, False, True, False)
    End Sub

    Public Sub Kill()
        BitmapStore.RemoveBitmapNr(SpriteID)
    End Sub

#Region "Serialization"
    ''' <summary>
    ''' Each key is the field's own name, and the protected constructor reads the same keys. To add
    ''' a field, add it in both places.
    ''' </summary>
    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("Name", Name)
        info.AddValue("EPCost", EPCost)
        info.AddValue("trafficPoints", trafficPoints)
        info.AddValue("MoveCostOverrule", MoveCostOverrule)
        info.AddValue("SpriteFileName", SpriteFileName)
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Name = info.GetString("Name")
        EPCost = info.GetInt32("EPCost")
        trafficPoints = info.GetInt32("trafficPoints")
        MoveCostOverrule = DirectCast(info.GetValue("MoveCostOverrule", GetType(Integer())), Integer())
        SpriteFileName = info.GetString("SpriteFileName")
    End Sub

#End Region
End Class
