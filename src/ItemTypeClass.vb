Imports System.IO
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary

''' <summary>Something a location can produce: a troop type (IsSFType), supply, research points or a regime slot, with its costs and requirements.</summary>
<Serializable()> Public Class ItemTypeClass
    Implements ISerializable

    Public Name As String
    Public ItemGroup As Integer
    Public IsSFType As Integer
    Public IsSupply As Boolean
    Public IsResPt As Boolean
    Public IsRegimeSlot As Integer
    Public Multiplier As Integer
    Public ProdWeight As Integer
    Public Blocks As Integer
    Public RegimeSpecific As Integer
    Public PeopleMod As Integer
    ''' <summary>
    ''' Holds 100 flags, indexed 0 to 99, one per people group; the constructor sets all of them.
    ''' </summary>
    Public PeopleGroup(99) As Boolean
    Public XpMod As Integer
    Public MorMod As Integer
    Public MoveTypeMod As Integer
    ''' <summary>
    ''' ResFieldNeeded, RegimeSlotsCost and RegimeSlotsCostQty each have five entries, 0 to 4, and
    ''' share one index. The constructor fills the first two with -1 and leaves the quantities at 0.
    ''' </summary>
    Public ResFieldNeeded(4) As Integer
    Public RegimeSlotsCost(4) As Integer
    Public RegimeSlotsCostQty(4) As Integer

    ''' <summary>
    ''' Fields that hold an index or a reference start at -1, Multiplier and ProdWeight start at 1,
    ''' and all 100 PeopleGroup flags start True. XpMod, MorMod, IsSupply, IsResPt and every
    ''' RegimeSlotsCostQty entry keep their zero or False default.
    ''' </summary>
    Public Sub New(ByVal hardcoded As Integer)
        Name = "New Item Type"
        ItemGroup = -1
        IsSFType = -1
        IsRegimeSlot = -1
        Multiplier = 1
        ProdWeight = 1
        Blocks = -1
        RegimeSpecific = -1
        PeopleMod = -1
        MoveTypeMod = -1
        For i As Integer = 0 To 4
            ResFieldNeeded(i) = -1
            RegimeSlotsCost(i) = -1
        Next
        For i As Integer = 0 To 99
            PeopleGroup(i) = True
        Next
    End Sub

    Public Sub LoadSprites()
    End Sub

    Public Sub Kill()
    End Sub

#Region "Serialization"
    ''' <summary>
    ''' Each field is stored under a key equal to its name. These keys must match the ones read by
    ''' the deserialization constructor, so renaming a key here alone breaks loading of stored data.
    ''' </summary>
    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("Name", Name)
        info.AddValue("ItemGroup", ItemGroup)
        info.AddValue("IsSFType", IsSFType)
        info.AddValue("IsSupply", IsSupply)
        info.AddValue("IsResPt", IsResPt)
        info.AddValue("IsRegimeSlot", IsRegimeSlot)
        info.AddValue("Multiplier", Multiplier)
        info.AddValue("ProdWeight", ProdWeight)
        info.AddValue("Blocks", Blocks)
        info.AddValue("RegimeSpecific", RegimeSpecific)
        info.AddValue("PeopleMod", PeopleMod)
        info.AddValue("PeopleGroup", PeopleGroup)
        info.AddValue("XpMod", XpMod)
        info.AddValue("MorMod", MorMod)
        info.AddValue("MoveTypeMod", MoveTypeMod)
        info.AddValue("ResFieldNeeded", ResFieldNeeded)
        info.AddValue("RegimeSlotsCost", RegimeSlotsCost)
        info.AddValue("RegimeSlotsCostQty", RegimeSlotsCostQty)
    End Sub

    ''' <summary>
    ''' The formatter calls this constructor when loading. The arrays are replaced by the stored
    ''' ones, so their lengths come from the stored data and not from the declared bounds. A missing
    ''' key makes the Get call throw.
    ''' </summary>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Name = info.GetString("Name")
        ItemGroup = info.GetInt32("ItemGroup")
        IsSFType = info.GetInt32("IsSFType")
        IsSupply = info.GetBoolean("IsSupply")
        IsResPt = info.GetBoolean("IsResPt")
        IsRegimeSlot = info.GetInt32("IsRegimeSlot")
        Multiplier = info.GetInt32("Multiplier")
        ProdWeight = info.GetInt32("ProdWeight")
        Blocks = info.GetInt32("Blocks")
        RegimeSpecific = info.GetInt32("RegimeSpecific")
        PeopleMod = info.GetInt32("PeopleMod")
        PeopleGroup = DirectCast(info.GetValue("PeopleGroup", GetType(Boolean())), Boolean())
        XpMod = info.GetInt32("XpMod")
        MorMod = info.GetInt32("MorMod")
        MoveTypeMod = info.GetInt32("MoveTypeMod")
        ResFieldNeeded = DirectCast(info.GetValue("ResFieldNeeded", GetType(Integer())), Integer())
        RegimeSlotsCost = DirectCast(info.GetValue("RegimeSlotsCost", GetType(Integer())), Integer())
        RegimeSlotsCostQty = DirectCast(info.GetValue("RegimeSlotsCostQty", GetType(Integer())), Integer())
    End Sub

    ''' <summary>
    ''' Makes a deep copy by serializing into a memory stream and reading it back, so the copy gets
    ''' its own arrays.
    ''' </summary>
    Public Function Clone() As ItemTypeClass
        Dim bf As New BinaryFormatter
        Dim ms As New MemoryStream
        bf.Serialize(ms, Me)
        ' Serialize leaves the stream at its end, so it is rewound here before Deserialize reads
        ' from it.
        ms.Position = 0
        Return DirectCast(bf.Deserialize(ms), ItemTypeClass)
    End Function
#End Region
End Class
