Imports System.IO
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary

''' <summary>
''' A historical unit or commander: name and counter, its sub-part PreDefs, commander data, its
''' card deck and hand, automatic events and typed variables (HisVar*: type, value, nato, small gfx).
''' </summary>
<Serializable()> Public Class HistoricalUnitClass
    Implements ISerializable

    Public Name As String
    Public ID As Integer
    Public LibId As LibIdClass
    Public OffLibId As LibIdClass
    Public Type As Integer
    Public People As Integer
    Public TempRegime As Integer
    Public Pool As Boolean
    Public Counter As Integer
    Public CounterString As String
    Public SmallGfx As Integer
    Public NameCounter As Integer
    Public UseRomans As Boolean
    Public PercentOldName As Integer
    Public UseModelCounter As Integer
    Public ModelMaster As Integer
    Public UsePeopleGfx As Integer
    Public Red As Integer
    Public Green As Integer
    Public Blue As Integer
    ''' <summary>
    ''' SubParts, Designation and DesignationSmall each hold ten slots, indexes 0 to 9; the
    ''' constructor fills every slot with -1, so a slot that was never set reads -1 rather than 0.
    ''' </summary>
    Public SubParts(9) As Integer
    Public Designation(9) As Integer
    Public DesignationSmall(9) As Integer
    Public NoSplit As Boolean
    Public MaxPresent As Integer
    Public StartSize As Integer
    Public AIlist As Integer
    Public BattleGroup As Integer
    Public Descript As String

    Public CommanderName As String
    Public CommanderFileName As String
    Public OverdrawFileName As String
    ''' <summary>
    ''' CommanderSpriteID and OverdrawSpriteID are filled only by LoadSprites and are not written by
    ''' GetObjectData, so after loading or Clone they read 0 until LoadSprites runs again.
    ''' </summary>
    Public CommanderSpriteID As Integer ' runtime
    Public OverdrawSpriteID As Integer ' runtime
    Public StaffSize As Integer
    Public PP As Integer
    Public Xp As Integer
    Public CombatMod As Integer
    Public MoraleMod As Integer

    ''' <summary>
    ''' The card and event lists start as one-slot arrays with their counters at -1, so the arrays
    ''' are never Nothing even when a counter is -1; the arrays are saved and restored whole, and
    ''' the counters separately.
    ''' </summary>
    Public DeckCardCounter As Integer
    Public DeckCard() As Integer = New Integer(0) {}
    Public DeckChance() As Integer = New Integer(0) {}
    Public HandCardCounter As Integer
    Public HandCard() As Integer = New Integer(0) {}
    Public AutoEventCounter As Integer
    Public AutoEvent() As Integer = New Integer(0) {}
    Public AutoChance() As Integer = New Integer(0) {}
    ''' <summary>
    ''' HisVarCount is the highest used index into the four parallel HisVar arrays, -1 when the unit
    ''' has no variables; slot 0 exists even then, so loops must stop at HisVarCount and not at the
    ''' array length.
    ''' </summary>
    Public HisVarCount As Integer
    Public HisVarType() As Integer = New Integer(0) {}
    Public HisVarValue() As Integer = New Integer(0) {}
    Public HisVarNato() As Integer = New Integer(0) {}
    Public HisVarSmall() As Integer = New Integer(0) {}

    ''' <summary>
    ''' The Temp fields are saved and restored like every other field here, so their values carry
    ''' over through a saved game and through Clone.
    ''' </summary>
    Public TempVar1 As Integer
    Public TempVar2 As Integer
    Public TempVar3 As Integer
    Public TempVar4 As Integer
    Public TempVar5 As Integer
    Public TempAttack As Integer
    Public TempDefend As Integer
    Public TempStance As Integer
    Public TempTargetX As Integer
    Public TempTargetY As Integer
    Public TempTargetAttackX As Integer
    Public TempTargetAttackY As Integer

    ''' <summary>
    ''' A value of -1 is set for People, TempRegime, SmallGfx, the model fields, AIlist, BattleGroup
    ''' and the ten slots of each sub-part array instead of the default 0; string fields start empty
    ''' rather than Nothing, so Len checks and serialization always get a string.
    ''' </summary>
    Public Sub New()
        Name = ""
        LibId = New LibIdClass
        OffLibId = New LibIdClass
        People = -1
        TempRegime = -1
        CounterString = ""
        SmallGfx = -1
        UseModelCounter = -1
        ModelMaster = -1
        AIlist = -1
        BattleGroup = -1
        Descript = ""
        CommanderName = ""
        CommanderFileName = ""
        OverdrawFileName = ""
        For i As Integer = 0 To 9
            SubParts(i) = -1
            Designation(i) = -1
            DesignationSmall(i) = -1
        Next
        DeckCardCounter = -1
        HandCardCounter = -1
        AutoEventCounter = -1
        HisVarCount = -1
    End Sub

    ''' <summary>The value of the variable of type vartype, 0 when the unit has none.</summary>
    Public Function GiveHisVarValue(ByVal vartype As Integer) As Integer
        ' A linear search over entries 0 to HisVarCount returns the first match; with HisVarCount
        ' at -1 the loop runs zero times, so the placeholder slot 0 is never read. Example: types
        ' {3, 7}, values {10, 20} and HisVarCount 1 give 20 for type 7 and 0 for type 5, the same
        ' 0 that a stored zero would give.
        For i As Integer = 0 To HisVarCount
            If HisVarType(i) = vartype Then Return HisVarValue(i)
        Next
        Return 0
    End Function

    ''' <summary>Sets the variable of type vartype, adding it when the unit has none.</summary>
    Public Sub SetHisVarValue(ByVal vartype As Integer, ByVal value As Integer)
        ' An existing entry is overwritten in place; because a new entry is added only when no
        ' entry matches, this method never creates two entries of the same type.
        For i As Integer = 0 To HisVarCount
            If HisVarType(i) = vartype Then HisVarValue(i) = value : Exit Sub
        Next
        ' All four arrays grow together to keep them parallel. From an empty unit HisVarCount goes
        ' from -1 to 0 and the arrays stay one long, reusing slot 0; with two entries it goes from
        ' 1 to 2 and each array becomes three long.
        HisVarCount += 1
        ReDim Preserve HisVarType(HisVarCount)
        ReDim Preserve HisVarValue(HisVarCount)
        ReDim Preserve HisVarNato(HisVarCount)
        ReDim Preserve HisVarSmall(HisVarCount)
        HisVarType(HisVarCount) = vartype
        HisVarValue(HisVarCount) = value
        ' A new entry gets -1 for its small graphic, while its nato value stays at the 0 left by
        ' ReDim Preserve.
        HisVarSmall(HisVarCount) = -1
    End Sub

    ''' <summary>
    ''' Sprites are registered from the stored file names, and an empty name gives -1. Because the
    ''' IDs are not serialized, this has to run after construction, deserialization or Clone for the
    ''' IDs to be set.
    ''' </summary>
    Public Sub LoadSprites()
        If Len(CommanderFileName) > 0 Then CommanderSpriteID = BitmapStore.AddFile(CommanderFileName, False, False, False) Else CommanderSpriteID = -1
        If Len(OverdrawFileName) > 0 Then OverdrawSpriteID = BitmapStore.AddFile(OverdrawFileName, False, True, False) Else OverdrawSpriteID = -1
    End Sub

#Region "Serialization"
    ''' <summary>
    ''' Every field except the two sprite IDs is written under a key equal to its name; the
    ''' protected constructor reads the same keys, so a field that is added or renamed must change
    ''' in both places.
    ''' </summary>
    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("Name", Name)
        info.AddValue("ID", ID)
        info.AddValue("LibId", LibId)
        info.AddValue("OffLibId", OffLibId)
        info.AddValue("Type", Type)
        info.AddValue("People", People)
        info.AddValue("TempRegime", TempRegime)
        info.AddValue("Pool", Pool)
        info.AddValue("Counter", Counter)
        info.AddValue("CounterString", CounterString)
        info.AddValue("SmallGfx", SmallGfx)
        info.AddValue("NameCounter", NameCounter)
        info.AddValue("UseRomans", UseRomans)
        info.AddValue("PercentOldName", PercentOldName)
        info.AddValue("UseModelCounter", UseModelCounter)
        info.AddValue("ModelMaster", ModelMaster)
        info.AddValue("UsePeopleGfx", UsePeopleGfx)
        info.AddValue("Red", Red)
        info.AddValue("Green", Green)
        info.AddValue("Blue", Blue)
        info.AddValue("SubParts", SubParts)
        info.AddValue("Designation", Designation)
        info.AddValue("DesignationSmall", DesignationSmall)
        info.AddValue("NoSplit", NoSplit)
        info.AddValue("MaxPresent", MaxPresent)
        info.AddValue("StartSize", StartSize)
        info.AddValue("AIlist", AIlist)
        info.AddValue("BattleGroup", BattleGroup)
        info.AddValue("Descript", Descript)
        info.AddValue("CommanderName", CommanderName)
        info.AddValue("CommanderFileName", CommanderFileName)
        info.AddValue("OverdrawFileName", OverdrawFileName)
        info.AddValue("StaffSize", StaffSize)
        info.AddValue("PP", PP)
        info.AddValue("Xp", Xp)
        info.AddValue("CombatMod", CombatMod)
        info.AddValue("MoraleMod", MoraleMod)
        info.AddValue("DeckCardCounter", DeckCardCounter)
        info.AddValue("DeckCard", DeckCard)
        info.AddValue("DeckChance", DeckChance)
        info.AddValue("HandCardCounter", HandCardCounter)
        info.AddValue("HandCard", HandCard)
        info.AddValue("AutoEventCounter", AutoEventCounter)
        info.AddValue("AutoEvent", AutoEvent)
        info.AddValue("AutoChance", AutoChance)
        info.AddValue("HisVarCount", HisVarCount)
        info.AddValue("HisVarType", HisVarType)
        info.AddValue("HisVarValue", HisVarValue)
        info.AddValue("HisVarNato", HisVarNato)
        info.AddValue("HisVarSmall", HisVarSmall)
        info.AddValue("TempVar1", TempVar1)
        info.AddValue("TempVar2", TempVar2)
        info.AddValue("TempVar3", TempVar3)
        info.AddValue("TempVar4", TempVar4)
        info.AddValue("TempVar5", TempVar5)
        info.AddValue("TempAttack", TempAttack)
        info.AddValue("TempDefend", TempDefend)
        info.AddValue("TempStance", TempStance)
        info.AddValue("TempTargetX", TempTargetX)
        info.AddValue("TempTargetY", TempTargetY)
        info.AddValue("TempTargetAttackX", TempTargetAttackX)
        info.AddValue("TempTargetAttackY", TempTargetAttackY)
    End Sub

    ''' <summary>
    ''' The formatter uses this constructor to deserialize: each key written by GetObjectData is
    ''' read back, and SerializationInfo throws a SerializationException when a key is missing, so
    ''' saved data that lacks any of these keys cannot be loaded.
    ''' </summary>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Name = info.GetString("Name")
        ID = info.GetInt32("ID")
        LibId = DirectCast(info.GetValue("LibId", GetType(LibIdClass)), LibIdClass)
        OffLibId = DirectCast(info.GetValue("OffLibId", GetType(LibIdClass)), LibIdClass)
        Type = info.GetInt32("Type")
        People = info.GetInt32("People")
        TempRegime = info.GetInt32("TempRegime")
        Pool = info.GetBoolean("Pool")
        Counter = info.GetInt32("Counter")
        CounterString = info.GetString("CounterString")
        SmallGfx = info.GetInt32("SmallGfx")
        NameCounter = info.GetInt32("NameCounter")
        UseRomans = info.GetBoolean("UseRomans")
        PercentOldName = info.GetInt32("PercentOldName")
        UseModelCounter = info.GetInt32("UseModelCounter")
        ModelMaster = info.GetInt32("ModelMaster")
        UsePeopleGfx = info.GetInt32("UsePeopleGfx")
        Red = info.GetInt32("Red")
        Green = info.GetInt32("Green")
        Blue = info.GetInt32("Blue")
        ' Arrays are replaced by the saved ones, so their lengths come from the saved data and not
        ' from the field declarations.
        SubParts = DirectCast(info.GetValue("SubParts", GetType(Integer())), Integer())
        Designation = DirectCast(info.GetValue("Designation", GetType(Integer())), Integer())
        DesignationSmall = DirectCast(info.GetValue("DesignationSmall", GetType(Integer())), Integer())
        NoSplit = info.GetBoolean("NoSplit")
        MaxPresent = info.GetInt32("MaxPresent")
        StartSize = info.GetInt32("StartSize")
        AIlist = info.GetInt32("AIlist")
        BattleGroup = info.GetInt32("BattleGroup")
        Descript = info.GetString("Descript")
        CommanderName = info.GetString("CommanderName")
        CommanderFileName = info.GetString("CommanderFileName")
        OverdrawFileName = info.GetString("OverdrawFileName")
        StaffSize = info.GetInt32("StaffSize")
        PP = info.GetInt32("PP")
        Xp = info.GetInt32("Xp")
        CombatMod = info.GetInt32("CombatMod")
        MoraleMod = info.GetInt32("MoraleMod")
        DeckCardCounter = info.GetInt32("DeckCardCounter")
        DeckCard = DirectCast(info.GetValue("DeckCard", GetType(Integer())), Integer())
        DeckChance = DirectCast(info.GetValue("DeckChance", GetType(Integer())), Integer())
        HandCardCounter = info.GetInt32("HandCardCounter")
        HandCard = DirectCast(info.GetValue("HandCard", GetType(Integer())), Integer())
        AutoEventCounter = info.GetInt32("AutoEventCounter")
        AutoEvent = DirectCast(info.GetValue("AutoEvent", GetType(Integer())), Integer())
        AutoChance = DirectCast(info.GetValue("AutoChance", GetType(Integer())), Integer())
        HisVarCount = info.GetInt32("HisVarCount")
        HisVarType = DirectCast(info.GetValue("HisVarType", GetType(Integer())), Integer())
        HisVarValue = DirectCast(info.GetValue("HisVarValue", GetType(Integer())), Integer())
        HisVarNato = DirectCast(info.GetValue("HisVarNato", GetType(Integer())), Integer())
        HisVarSmall = DirectCast(info.GetValue("HisVarSmall", GetType(Integer())), Integer())
        TempVar1 = info.GetInt32("TempVar1")
        TempVar2 = info.GetInt32("TempVar2")
        TempVar3 = info.GetInt32("TempVar3")
        TempVar4 = info.GetInt32("TempVar4")
        TempVar5 = info.GetInt32("TempVar5")
        TempAttack = info.GetInt32("TempAttack")
        TempDefend = info.GetInt32("TempDefend")
        TempStance = info.GetInt32("TempStance")
        TempTargetX = info.GetInt32("TempTargetX")
        TempTargetY = info.GetInt32("TempTargetY")
        TempTargetAttackX = info.GetInt32("TempTargetAttackX")
        TempTargetAttackY = info.GetInt32("TempTargetAttackY")
    End Sub

    ''' <summary>
    ''' The copy is deep because it makes a full round trip through BinaryFormatter in memory: it
    ''' gets new arrays and new LibIdClass objects and shares none of them with Me, while its sprite
    ''' IDs come back as 0.
    ''' </summary>
    Public Function Clone() As HistoricalUnitClass
        Dim bf As New BinaryFormatter
        Dim ms As New MemoryStream
        bf.Serialize(ms, Me)
        ' The stream is rewound to the start because Serialize leaves it at the end, where
        ' Deserialize would find nothing to read.
        ms.Position = 0
        Return DirectCast(bf.Deserialize(ms), HistoricalUnitClass)
    End Function
#End Region
End Class
