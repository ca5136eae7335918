Imports System.Runtime.Serialization

''' <summary>A river type: move penalties per move type, attack penalties (a fraction of the attack) per unit group, defence bonus, bridge cost and how deep it cuts into the height map.</summary>
<Serializable()> Public Class RiverTypeClass
    Implements ISerializable

    Public Name As String
    Public MovePenalty(99) As Integer
    Public AttackPenalty(99) As Single
    Public TempDefenseBonus As Integer
    Public BridgeCostModifier As Single
    Public RiverHeight As Integer
    Public drawInteriorOnly As Boolean
    Public SpriteFileName As String
    Public SpriteID As Integer ' runtime

    Public Sub New(ByVal hardcoded As Integer)
        Name = "New River"
        BridgeCostModifier = 1
        RiverHeight = 1
        SpriteFileName = "systemgraphics/trans.bmp"
    End Sub

    ''' <summary>How many height levels the river on side 'side' of hex x,y cuts (0 on a sea hex).</summary>
    Public Function GetRiverHeight(ByRef tgame As GameClass, ByVal x As Integer, ByVal y As Integer, ByVal side As Integer) As Integer
        If tgame.Data.LandscapeTypeObj(tgame.Data.MapObj(0).HexObj(x, y).LandscapeType).IsSea Then Return 0
        Return RiverHeight
    End Function

    Public Sub LoadSprites()
        SpriteID = BitmapStore.AddFile(SpriteFileName, False, True, False)
    End Sub

    Public Sub Kill()
        BitmapStore.RemoveBitmapNr(SpriteID)
    End Sub

#Region "Serialization"
    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("Name", Name)
        info.AddValue("MovePenalty", MovePenalty)
        info.AddValue("AttackPenalty", AttackPenalty)
        info.AddValue("TempDefenseBonus", TempDefenseBonus)
        info.AddValue("BridgeCostModifier", BridgeCostModifier)
        info.AddValue("RiverHeight", RiverHeight)
        info.AddValue("drawInteriorOnly", drawInteriorOnly)
        info.AddValue("SpriteFileName", SpriteFileName)
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Name = info.GetString("Name")
        MovePenalty = DirectCast(info.GetValue("MovePenalty", GetType(Integer())), Integer())
        AttackPenalty = DirectCast(info.GetValue("AttackPenalty", GetType(Single())), Single())
        TempDefenseBonus = info.GetInt32("TempDefenseBonus")
        BridgeCostModifier = info.GetSingle("BridgeCostModifier")
        RiverHeight = info.GetInt32("RiverHeight")
        drawInteriorOnly = info.GetBoolean("drawInteriorOnly")
        SpriteFileName = info.GetString("SpriteFileName")
    End Sub

#End Region
End Class
