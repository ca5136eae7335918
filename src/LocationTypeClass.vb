Imports System.Runtime.Serialization

''' <summary>A location type: what it costs to build and where, its supply/fuel capacity, production, structure and the sprites it puts on its hex.</summary>
<Serializable()> Public Class LocationTypeClass
    Implements ISerializable

    ''' <summary>
    ''' Name starts as "New Location Type" and Description starts empty.
    ''' </summary>
    Public Name As String
    Public Description As String
    Public StructuralPts As Integer
    Public AutoRecoverPts As Integer
    Public Invincible As Boolean
    ''' <summary>
    ''' OnDestructLT, OnDestructSpriteNr, OverdrawLTNr, OverdrawSpriteNr, PictureLT, PictureSprite
    ''' and SmallGraphic all start at -1 in the constructor.
    ''' </summary>
    Public OnDestructLT As Integer
    Public OnDestructSpriteNr As Integer
    Public OverdrawLTNr As Integer
    Public OverdrawSpriteNr As Integer
    Public PictureLT As Integer
    Public PictureSprite As Integer
    Public SmallGraphic As Integer
    Public ZOrder As Integer
    ''' <summary>
    ''' The supply and fuel fields (flags, range, maximums, evacuate and destroy limits) keep their
    ''' zero or False default until they are set.
    ''' </summary>
    Public isSupplyBase As Boolean
    Public isSupplySource As Boolean
    Public supplyRange As Integer
    Public maxSupply As Integer
    Public maxFuel As Integer
    Public maxEvacuate As Integer
    Public maxDestroy As Integer
    Public Logistical As Integer
    Public IsPort As Boolean
    Public IsAirfield As Boolean
    Public NoHQ As Boolean
    Public MaxProd As Integer
    Public AutoProd As Integer
    ''' <summary>
    ''' Research, VarType and VarQty each have five entries, 0 to 4. Research and VarType start at
    ''' -1, while VarQty keeps 0.
    ''' </summary>
    Public Research(4) As Integer
    Public VarType(4) As Integer
    Public VarQty(4) As Integer
    Public Buildable As Boolean
    ''' <summary>
    ''' PPCost, EPCost and SupplyCost start at 0. Buildable and AICanBuild start False, so a new
    ''' type stays that way until they are set.
    ''' </summary>
    Public PPCost As Integer
    Public EPCost As Integer
    Public SupplyCost As Integer
    Public needsCityLevel As Integer
    Public cityLevel As Integer
    Public LocTypeGroup As Integer
    ''' <summary>
    ''' MinDistance and BuildgroundType each have 100 entries, 0 to 99. The constructor sets every
    ''' MinDistance to -1, and every BuildgroundType entry keeps False.
    ''' </summary>
    Public MinDistance(99) As Integer
    Public BuildgroundType(99) As Boolean
    ''' <summary>
    ''' SlotType and SetPeopleToSlotX start at -1, and SlotValue starts at 0.
    ''' </summary>
    Public SlotType As Integer
    Public SlotValue As Integer
    Public SetPeopleToSlotX As Integer
    ''' <summary>
    ''' The three AI event fields start at -1, and AIPriority starts at 0.
    ''' </summary>
    Public AIEvent As Integer
    Public AILocEvent As Integer
    Public AIAfterBuildEvent As Integer
    Public AICanBuild As Boolean
    Public AIPriority As Integer

    ''' <summary>
    ''' Reference fields start at -1, including AutoProd, SlotType, the three AI events and every
    ''' Research, VarType and MinDistance entry. Counts, costs and flags keep their zero or False
    ''' default.
    ''' </summary>
    Public Sub New(ByVal hardcoded As Integer)
        Name = "New Location Type"
        Description = ""
        OnDestructLT = -1
        OnDestructSpriteNr = -1
        OverdrawLTNr = -1
        OverdrawSpriteNr = -1
        PictureLT = -1
        PictureSprite = -1
        SmallGraphic = -1
        AutoProd = -1
        SlotType = -1
        SetPeopleToSlotX = -1
        AIEvent = -1
        AILocEvent = -1
        AIAfterBuildEvent = -1
        For i As Integer = 0 To 4
            Research(i) = -1
            VarType(i) = -1
        Next
        For i As Integer = 0 To 99
            MinDistance(i) = -1
        Next
    End Sub

    Public Sub LoadSprites()
    End Sub

    Public Sub Kill()
    End Sub

#Region "Serialization"
    ''' <summary>
    ''' Writes each field under a key equal to its name, with the arrays stored whole. The keys must
    ''' match the reads in the deserialization constructor; a key that is renamed or dropped on only
    ''' one side makes loading throw.
    ''' </summary>
    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("Name", Name)
        info.AddValue("Description", Description)
        info.AddValue("StructuralPts", StructuralPts)
        info.AddValue("AutoRecoverPts", AutoRecoverPts)
        info.AddValue("Invincible", Invincible)
        info.AddValue("OnDestructLT", OnDestructLT)
        info.AddValue("OnDestructSpriteNr", OnDestructSpriteNr)
        info.AddValue("OverdrawLTNr", OverdrawLTNr)
        info.AddValue("OverdrawSpriteNr", OverdrawSpriteNr)
        info.AddValue("PictureLT", PictureLT)
        info.AddValue("PictureSprite", PictureSprite)
        info.AddValue("SmallGraphic", SmallGraphic)
        info.AddValue("ZOrder", ZOrder)
        info.AddValue("isSupplyBase", isSupplyBase)
        info.AddValue("isSupplySource", isSupplySource)
        info.AddValue("supplyRange", supplyRange)
        info.AddValue("maxSupply", maxSupply)
        info.AddValue("maxFuel", maxFuel)
        info.AddValue("maxEvacuate", maxEvacuate)
        info.AddValue("maxDestroy", maxDestroy)
        info.AddValue("Logistical", Logistical)
        info.AddValue("IsPort", IsPort)
        info.AddValue("IsAirfield", IsAirfield)
        info.AddValue("NoHQ", NoHQ)
        info.AddValue("MaxProd", MaxProd)
        info.AddValue("AutoProd", AutoProd)
        info.AddValue("Research", Research)
        info.AddValue("VarType", VarType)
        info.AddValue("VarQty", VarQty)
        info.AddValue("Buildable", Buildable)
        info.AddValue("PPCost", PPCost)
        info.AddValue("EPCost", EPCost)
        info.AddValue("SupplyCost", SupplyCost)
        info.AddValue("needsCityLevel", needsCityLevel)
        info.AddValue("cityLevel", cityLevel)
        info.AddValue("LocTypeGroup", LocTypeGroup)
        info.AddValue("MinDistance", MinDistance)
        info.AddValue("BuildgroundType", BuildgroundType)
        info.AddValue("SlotType", SlotType)
        info.AddValue("SlotValue", SlotValue)
        info.AddValue("SetPeopleToSlotX", SetPeopleToSlotX)
        info.AddValue("AIEvent", AIEvent)
        info.AddValue("AILocEvent", AILocEvent)
        info.AddValue("AIAfterBuildEvent", AIAfterBuildEvent)
        info.AddValue("AICanBuild", AICanBuild)
        info.AddValue("AIPriority", AIPriority)
    End Sub

    ''' <summary>
    ''' The formatter calls this when loading a stored location type. Every key is read, so data
    ''' that lacks any one of them cannot be loaded.
    ''' </summary>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Name = info.GetString("Name")
        Description = info.GetString("Description")
        StructuralPts = info.GetInt32("StructuralPts")
        AutoRecoverPts = info.GetInt32("AutoRecoverPts")
        Invincible = info.GetBoolean("Invincible")
        OnDestructLT = info.GetInt32("OnDestructLT")
        OnDestructSpriteNr = info.GetInt32("OnDestructSpriteNr")
        OverdrawLTNr = info.GetInt32("OverdrawLTNr")
        OverdrawSpriteNr = info.GetInt32("OverdrawSpriteNr")
        PictureLT = info.GetInt32("PictureLT")
        PictureSprite = info.GetInt32("PictureSprite")
        SmallGraphic = info.GetInt32("SmallGraphic")
        ZOrder = info.GetInt32("ZOrder")
        isSupplyBase = info.GetBoolean("isSupplyBase")
        isSupplySource = info.GetBoolean("isSupplySource")
        supplyRange = info.GetInt32("supplyRange")
        maxSupply = info.GetInt32("maxSupply")
        maxFuel = info.GetInt32("maxFuel")
        maxEvacuate = info.GetInt32("maxEvacuate")
        maxDestroy = info.GetInt32("maxDestroy")
        Logistical = info.GetInt32("Logistical")
        IsPort = info.GetBoolean("IsPort")
        IsAirfield = info.GetBoolean("IsAirfield")
        NoHQ = info.GetBoolean("NoHQ")
        MaxProd = info.GetInt32("MaxProd")
        AutoProd = info.GetInt32("AutoProd")
        ' The stored arrays replace the ones made by the field declarations, so their lengths come
        ' from the saved data.
        Research = DirectCast(info.GetValue("Research", GetType(Integer())), Integer())
        VarType = DirectCast(info.GetValue("VarType", GetType(Integer())), Integer())
        VarQty = DirectCast(info.GetValue("VarQty", GetType(Integer())), Integer())
        Buildable = info.GetBoolean("Buildable")
        PPCost = info.GetInt32("PPCost")
        EPCost = info.GetInt32("EPCost")
        SupplyCost = info.GetInt32("SupplyCost")
        needsCityLevel = info.GetInt32("needsCityLevel")
        cityLevel = info.GetInt32("cityLevel")
        LocTypeGroup = info.GetInt32("LocTypeGroup")
        ' MinDistance and BuildgroundType are read back as whole arrays; any code that indexes
        ' them to 99 relies on the saved data having kept 100 entries.
        MinDistance = DirectCast(info.GetValue("MinDistance", GetType(Integer())), Integer())
        BuildgroundType = DirectCast(info.GetValue("BuildgroundType", GetType(Boolean())), Boolean())
        SlotType = info.GetInt32("SlotType")
        SlotValue = info.GetInt32("SlotValue")
        SetPeopleToSlotX = info.GetInt32("SetPeopleToSlotX")
        AIEvent = info.GetInt32("AIEvent")
        AILocEvent = info.GetInt32("AILocEvent")
        AIAfterBuildEvent = info.GetInt32("AIAfterBuildEvent")
        AICanBuild = info.GetBoolean("AICanBuild")
        AIPriority = info.GetInt32("AIPriority")
    End Sub

#End Region
End Class
