Imports System.IO
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary

''' <summary>
''' A troop type (subformation type): combat values per target group (0..99), terrain modifiers
''' per landscape type, model/research data per research field, and its symbols.
''' Sprite IDs are runtime handles into BitmapStore and are not saved.
''' </summary>
<Serializable()> Public Class SFTypeClass
    Implements ISerializable

    ''' <summary>
    ''' SFDesignWindowClass lists base types and models under Name. After MakeNewSFTypeModel it also
    ''' shows the Name of the entry at SFTypeCounter.
    ''' </summary>
    Public Name As String
    Public Description As String
    Public Id As Integer
    ''' <summary>
    ''' The constructor creates LibId fresh and GetObjectData saves it as a whole object. So a Clone
    ''' gets its own LibIdClass instance rather than sharing this one.
    ''' </summary>
    Public LibId As LibIdClass
    Public UnitGroup As Integer
    Public Theater As Integer
    Public MoveType As Integer
    Public Ratio As Integer
    Public PowerPts As Integer
    Public Weight As Integer
    Public CarryCap As Integer
    Public Cap As Integer
    Public RailCap As Integer
    Public manpower As Integer
    Public manpowerCarry As Integer
    Public StaffPts As Integer
    Public StaffCombatMod As Single
    Public StaffMoraleMod As Single
    Public ApMod As Single
    Public Unique As Boolean
    ''' <summary>
    ''' The three reinforcement fields start at -1. So do ArtSFType, UpgradeToo, UpgradeCost,
    ''' CopyDataFrom and FuelRegimeVar. Any of them used as an index must be checked for -1 first.
    ''' </summary>
    Public ReinforcementType As Integer
    Public ReinforcementType2 As Integer
    Public ReinforcementType3 As Integer
    ''' <summary>
    ''' SFTypeVar, AIRoleScore and LogoString are fixed at 0..99, and artCode at 0..9. Unlike the
    ''' landscape and research arrays, nothing here resizes them. Loading takes whatever length was
    ''' saved.
    ''' </summary>
    Public SFTypeVar(99) As Integer
    Public AIRoleScore(99) As Integer
    Public artCode(9) As Integer
    Public LogoString(99) As String

    ''' <summary>
    ''' The per-group combat arrays all span 0..99 and start at zero. A type built by the
    ''' parameterized constructor therefore has no attack power or hit points against any group
    ''' until they are filled in.
    ''' </summary>
    Public AttackPower(99) As Integer
    Public AttackPowerDef(99) As Integer
    Public AttackArt(99) As Integer
    Public HitPoints(99) As Integer
    Public HitPointsDef(99) As Integer
    Public FavTarget(99) As Integer
    Public FavArtTarget(99) As Integer
    ''' <summary>
    ''' These one-element initializers are placeholders. The parameterized constructor replaces
    ''' CombatModAtt, CombatModDef and ExtraRecon with arrays of landscapeCounter+1 entries, and the
    ''' deserialization constructor replaces them with the saved arrays.
    ''' </summary>
    Public CombatModAtt() As Single = New Single(0) {}
    Public CombatModDef() As Single = New Single(0) {}
    Public ExtraRecon() As Integer = New Integer(0) {}
    Public DefPower As Integer
    Public Attacks As Integer
    Public MaxAttacked As Integer
    Public KillPercent As Integer
    Public RetreatPercent As Integer
    Public EntrenchPower As Integer
    Public ArtRange As Integer
    Public ArtSFType As Integer
    Public AARange As Integer
    Public directRange As Integer
    Public directModFirstHex As Integer
    Public directModPerHex As Integer
    Public heightLevelDiff As Integer
    Public targettedByRangedChance As Integer
    Public Frontage As Integer
    Public Initiative As Integer
    Public InitiativeDef As Integer
    Public FavTargetTries As Integer
    Public StartCombatRound As Integer
    Public EndCombatRound As Integer
    Public DepletingHitpointRule As Integer
    Public OutOfFuelAttack As Single
    Public OutOfFuelDefense As Single
    Public OutOfSupplyDefense As Single
    Public TempAvgCombatMatrixAtt As Single
    Public TempAvgCombatMatrixDef As Single
    Public ChanceOnDeathIfMakeHit As Single
    ''' <summary>
    ''' PreventCounter starts at -1 while PreventChance keeps its one-element placeholder. Nothing
    ''' in this class resizes PreventChance to match the counter.
    ''' </summary>
    Public PreventCounter As Integer
    Public PreventChance() As Integer = New Integer(0) {}
    Public MaxPreventPointsUsed As Integer
    Public AntiStrucPts As Integer
    Public AntiSupply As Integer
    Public AntiSupplySea As Integer
    Public AntiSupplyRange As Integer
    Public BlowBridgePts As Integer
    Public ReconPts As Integer
    Public HidePts As Integer
    Public EP As Integer
    Public MoveRedux As Integer
    Public ReadinessLoss As Integer
    Public AirAPRule As Integer
    Public CanDoParadrop As Boolean
    Public BackBench As Boolean
    Public DontShowInList As Boolean
    Public DontReturnFromHQ As Boolean
    Public scrapable As Integer
    Public UpgradeToo As Integer
    Public UpgradeCost As Integer
    Public CopyDataFrom As Integer

    Public BasicSupplyNeed As Integer
    Public SupplyCarry As Integer
    Public SupplyMaxIn As Integer
    Public SupplyForAttack As Integer
    Public SupplyForAttackDef As Integer
    Public FuelForMove As Integer
    Public FuelForAttack As Integer
    Public FuelForAttackDef As Integer
    Public FuelCarry As Integer
    ''' <summary>
    ''' FuelRegimeVar starts at -1 in the constructor, while every other supply, fuel and stockpile
    ''' field starts at zero.
    ''' </summary>
    Public FuelRegimeVar As Integer
    Public StockpileMax As Integer
    Public StockpileMaxIn As Integer
    Public StockpileUsedPerRound As Integer

    ''' <summary>
    ''' SFDesignWindowClass reads this group. A type with ModelIsBase set and ModelNameList above -1
    ''' is listed as a base type. A non-base type whose ModelRegime equals the regime in turn is
    ''' listed as that regime's model. A new type is neither, because ModelIsBase is False and
    ''' ModelRegime is -1.
    ''' </summary>
    Public ModelID As Integer
    Public ModelName As String
    Public ModelNameList As Integer
    Public ModelRegime As Integer
    Public ModelMark As Integer
    Public ModelVersion As Integer
    Public ModelLevel As Integer
    Public ModelIsBase As Boolean
    Public ModelBaseModel As Integer
    Public ModelItemType As Integer
    ''' <summary>
    ''' A ModelCostType of -1 means the design panel charges political points (ResPts). Any other
    ''' value is an index into RegimeSlotName and the regime's RegimeSlot. For example, with
    ''' ModelCostType 3 and TempNewCost 20, CanPay tests RegimeSlot(3) &gt;= 20 and CostText shows
    ''' 20 followed by slot 3's name.
    ''' </summary>
    Public ModelCostType As Integer
    Public ModelSFTypeUpgrade As Integer
    Public ModelNewEvent As Integer
    Public ModelInitialEvent As Integer
    Public ModelInitialForAll As Boolean
    ''' <summary>
    ''' ModelResearch is fixed at ten entries, 0..9, all -1 in a new type. Unlike the
    ''' per-research-field arrays below, AddResField and RemoveResField leave it alone.
    ''' </summary>
    Public ModelResearch(9) As Integer
    Public ModelVariantCounter As Integer
    ''' <summary>
    ''' In a new type, ModelVariantCheck and ModelVariantExec keep their one-element placeholders
    ''' while ModelVariantCounter is -1.
    ''' </summary>
    Public ModelVariantCheck() As Integer = New Integer(0) {}
    Public ModelVariantExec() As Integer = New Integer(0) {}
    ''' <summary>
    ''' ModelLastState, ModelPossibleImp, ModelImproveEvent and ModelAutoImprovement are parallel
    ''' arrays with one entry per research field. AddResField and RemoveResField resize all four but
    ''' take the length from ModelLastState alone, so the four must stay the same length.
    ''' </summary>
    Public ModelLastState() As Integer = New Integer(0) {}
    Public ModelPossibleImp() As Integer = New Integer(0) {}
    Public ModelImproveEvent() As Integer = New Integer(0) {}
    Public ModelAutoImprovement() As Boolean = New Boolean(0) {}
    ''' <summary>
    ''' The Temp costs and levels are saved and loaded like any other field. SFDesignWindowClass
    ''' shows TempNewCost for base types and TempImproveCost for models, and checks the regime's
    ''' points against them before a new model or improvement.
    ''' </summary>
    Public TempUpgradeCost As Integer
    Public TempUpgradeLevels As Integer
    Public TempNewLevels As Integer
    Public TempNewCost As Integer
    Public TempImproveCost As Integer

    Public UsePeopleGraphics As Integer
    Public SymbolGroup As Integer
    Public SymbolWeight As Integer
    Public SymbolOverrule As Boolean
    Public BaseColor As Integer
    Public MoveWAV As String
    ''' <summary>
    ''' Every symbol, sideways and picture file name starts as the same default path. LoadSprites
    ''' turns each one into a BitmapStore ID kept in the matching runtime field below.
    ''' </summary>
    Public SymbolFileName As String
    Public SymbolFileName2 As String
    Public SymbolColBigFileName As String
    Public SymbolColBigFileName2 As String
    Public SidewaysFileName As String
    Public PicFileName As String
    ''' <summary>
    ''' ExtraCounter is the upper bound for every Extra array, and -1 in a new type means there are
    ''' none. LoadSprites loops 0 to ExtraCounter over the five Extra file name arrays, so each of
    ''' them needs at least ExtraCounter+1 entries.
    ''' </summary>
    Public ExtraCounter As Integer
    Public ExtraCode() As Integer = New Integer(0) {}
    Public ExtraName() As String = New String(0) {}
    Public ExtraSymbolFileName() As String = New String(0) {}
    Public ExtraSymbolFileName2() As String = New String(0) {}
    Public ExtraSymbolColBigFileName() As String = New String(0) {}
    Public ExtraSymbolColBigFileName2() As String = New String(0) {}
    Public ExtraPicFileName() As String = New String(0) {}
    ''' <summary>
    ''' GetObjectData writes none of the runtime sprite IDs. After loading or Clone they are 0 until
    ''' LoadSprites runs.
    ''' </summary>
    Public SymbolSpriteID As Integer ' runtime
    Public SymbolSprite2ID As Integer ' runtime
    Public SymbolColBigSpriteID As Integer ' runtime
    Public SymbolColBigSprite2ID As Integer ' runtime
    Public SidewaysSpriteID As Integer ' runtime
    Public PicSpriteID As Integer ' runtime
    ''' <summary>
    ''' Each LoadSprites call rebuilds these arrays with ExtraCounter+1 entries. Until then they
    ''' keep the one-element placeholder.
    ''' </summary>
    Public ExtraSymbolSpriteID() As Integer = New Integer(0) {} ' runtime
    Public ExtraSymbolSprite2ID() As Integer = New Integer(0) {} ' runtime
    Public ExtraSymbolColBigSpriteID() As Integer = New Integer(0) {} ' runtime
    Public ExtraSymbolColBigSprite2ID() As Integer = New Integer(0) {} ' runtime
    Public ExtraPicSpriteID() As Integer = New Integer(0) {} ' runtime

    ''' <summary>A default troop type with room for every landscape type and research field.</summary>
    Public Sub New(ByVal hardcoded As Integer, ByVal landscapeCounter As Integer, ByVal researchCounter As Integer)
        ' The hardcoded argument is not read. landscapeCounter and researchCounter are upper
        ' bounds, so the landscape arrays get landscapeCounter+1 entries and the research arrays
        ' researchCounter+1.
        Name = "New Troop Type"
        Description = ""
        MoveWAV = ""
        LibId = New LibIdClass
        ' These six fields start at 1 instead of zero. Every field not set in this constructor
        ' keeps its zero, False or Nothing default.
        Ratio = 1
        PowerPts = 1
        Weight = 1
        Attacks = 1
        ApMod = 1
        MaxAttacked = 1
        ' -1 marks a type reference or index as unset. Setting each one here keeps a new type from
        ' pointing at entry 0 of another list.
        ReinforcementType = -1
        ReinforcementType2 = -1
        ReinforcementType3 = -1
        ArtSFType = -1
        UpgradeToo = -1
        UpgradeCost = -1
        CopyDataFrom = -1
        FuelRegimeVar = -1
        ModelID = -1
        ModelName = ""
        ModelNameList = -1
        ModelRegime = -1
        ModelBaseModel = -1
        ModelItemType = -1
        ModelCostType = -1
        ModelNewEvent = -1
        ModelInitialEvent = -1
        ' With these counters at -1, any loop from 0 to the counter runs zero times.
        ModelVariantCounter = -1
        PreventCounter = -1
        ExtraCounter = -1
        ' All ten ModelResearch slots start at -1.
        For i As Integer = 0 To 9
            ModelResearch(i) = -1
        Next
        ' ReDim without Preserve throws away the one-element placeholders. With landscapeCounter =
        ' 7, each of these arrays gets eight entries, 0..7.
        ReDim CombatModAtt(landscapeCounter)
        ReDim CombatModDef(landscapeCounter)
        ReDim ExtraRecon(landscapeCounter)
        ' Both combat modifiers start at 1 for each landscape type. ExtraRecon keeps zero in every
        ' slot.
        For i As Integer = 0 To landscapeCounter
            CombatModAtt(i) = 1
            CombatModDef(i) = 1
        Next
        ' The four research arrays get researchCounter+1 entries. ModelLastState and
        ' ModelPossibleImp start at zero, and ModelAutoImprovement at False.
        ReDim ModelLastState(researchCounter)
        ReDim ModelPossibleImp(researchCounter)
        ReDim ModelImproveEvent(researchCounter)
        ReDim ModelAutoImprovement(researchCounter)
        ' ModelImproveEvent starts at -1 for each field. AddResField gives its new slot the same
        ' -1, so old and new fields start alike.
        For i As Integer = 0 To researchCounter
            ModelImproveEvent(i) = -1
        Next
        ' Every file name gets the same default, so LoadSprites always has a path to load.
        SymbolFileName = "systemgraphics/trans.bmp"
        SymbolFileName2 = "systemgraphics/trans.bmp"
        SymbolColBigFileName = "systemgraphics/trans.bmp"
        SymbolColBigFileName2 = "systemgraphics/trans.bmp"
        SidewaysFileName = "systemgraphics/trans.bmp"
        PicFileName = "systemgraphics/trans.bmp"
    End Sub

    ''' <summary>Room for one more research field at the end.</summary>
    Public Sub AddResField()
        ' n is the index of the new slot. With five fields (0..4), n = 5 and the arrays grow to
        ' 0..5. If ModelLastState is empty, GetUpperBound gives -1, so n = 0 and the arrays grow
        ' to one entry.
        Dim n As Integer = ModelLastState.GetUpperBound(0) + 1
        ' ReDim Preserve keeps the existing values. The new slot starts at 0 or False, which is
        ' why only ModelImproveEvent needs an explicit -1 below.
        ReDim Preserve ModelLastState(n)
        ReDim Preserve ModelPossibleImp(n)
        ReDim Preserve ModelImproveEvent(n)
        ReDim Preserve ModelAutoImprovement(n)
        ModelImproveEvent(n) = -1
    End Sub

    ''' <summary>Drops research field nr; later fields move down one.</summary>
    Public Sub RemoveResField(ByVal nr As Integer)
        ' n is the last index before removal. With fields 0..4 and nr = 2, the loop copies 3 into
        ' 2 and 4 into 3, then the arrays shrink to 0..3.
        Dim n As Integer = ModelLastState.GetUpperBound(0)
        ' When nr equals n, the loop runs zero times and the shrink below simply drops the last
        ' field.
        For i As Integer = nr To n - 1
            ModelLastState(i) = ModelLastState(i + 1)
            ModelPossibleImp(i) = ModelPossibleImp(i + 1)
            ModelImproveEvent(i) = ModelImproveEvent(i + 1)
            ModelAutoImprovement(i) = ModelAutoImprovement(i + 1)
        Next
        ' ReDim Preserve to n - 1 cuts off the last slot, which the loop has already copied down.
        ' Removing the only field (n = 0) gives ReDim to -1, an empty array.
        ReDim Preserve ModelLastState(n - 1)
        ReDim Preserve ModelPossibleImp(n - 1)
        ReDim Preserve ModelImproveEvent(n - 1)
        ReDim Preserve ModelAutoImprovement(n - 1)
    End Sub

    Public Sub LoadSprites()
        ' The four symbol files are loaded with the flags False, True, False. The sideways and
        ' picture files below use False, False, False.
        SymbolSpriteID = BitmapStore.AddFile(SymbolFileName, False, True, False)
        SymbolSprite2ID = BitmapStore.AddFile(SymbolFileName2, False, True, False)
        SymbolColBigSpriteID = BitmapStore.AddFile(SymbolColBigFileName, False, True, False)
        SymbolColBigSprite2ID = BitmapStore.AddFile(SymbolColBigFileName2, False, True, False)
        SidewaysSpriteID = BitmapStore.AddFile(SidewaysFileName, False, False, False)
        PicSpriteID = BitmapStore.AddFile(PicFileName, False, False, False)
        ' ReDim without Preserve replaces the ID arrays, sizing them to the current ExtraCounter.
        ' At -1 they become empty and the loop below is skipped.
        ReDim ExtraSymbolSpriteID(ExtraCounter)
        ReDim ExtraSymbolSprite2ID(ExtraCounter)
        ReDim ExtraSymbolColBigSpriteID(ExtraCounter)
        ReDim ExtraSymbolColBigSprite2ID(ExtraCounter)
        ReDim ExtraPicSpriteID(ExtraCounter)
        ' i indexes both the ID arrays and the five Extra file name arrays, so every file name
        ' array must reach index ExtraCounter.
        For i As Integer = 0 To ExtraCounter
            ExtraSymbolSpriteID(i) = BitmapStore.AddFile(ExtraSymbolFileName(i), False, True, False)
            ExtraSymbolSprite2ID(i) = BitmapStore.AddFile(ExtraSymbolFileName2(i), False, True, False)
            ExtraSymbolColBigSpriteID(i) = BitmapStore.AddFile(ExtraSymbolColBigFileName(i), False, True, False)
            ExtraSymbolColBigSprite2ID(i) = BitmapStore.AddFile(ExtraSymbolColBigFileName2(i), False, True, False)
            ExtraPicSpriteID(i) = BitmapStore.AddFile(ExtraPicFileName(i), False, False, False)
        Next
    End Sub

    ''' <summary>
    ''' Kill releases the IDs that LoadSprites stored. It must come after LoadSprites, with
    ''' ExtraCounter unchanged in between, because the loop below indexes the ID arrays that
    ''' LoadSprites sized.
    ''' </summary>
    Public Sub Kill()
        BitmapStore.RemoveBitmapNr(SymbolSpriteID)
        BitmapStore.RemoveBitmapNr(SymbolSprite2ID)
        BitmapStore.RemoveBitmapNr(SymbolColBigSpriteID)
        BitmapStore.RemoveBitmapNr(SymbolColBigSprite2ID)
        BitmapStore.RemoveBitmapNr(SidewaysSpriteID)
        BitmapStore.RemoveBitmapNr(PicSpriteID)
        ' With ExtraCounter at -1 the loop is skipped, and only the six fixed sprite IDs are
        ' released.
        For i As Integer = 0 To ExtraCounter
            BitmapStore.RemoveBitmapNr(ExtraSymbolSpriteID(i))
            BitmapStore.RemoveBitmapNr(ExtraSymbolSprite2ID(i))
            BitmapStore.RemoveBitmapNr(ExtraSymbolColBigSpriteID(i))
            BitmapStore.RemoveBitmapNr(ExtraSymbolColBigSprite2ID(i))
            BitmapStore.RemoveBitmapNr(ExtraPicSpriteID(i))
        Next
    End Sub

#Region "Serialization"
    ''' <summary>
    ''' Every saved key is the field's own name, and the runtime sprite IDs are left out. A new
    ''' field needs an AddValue here and a read under the same key in the protected constructor.
    ''' Data saved without that key throws SerializationException when read.
    ''' </summary>
    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("Name", Name)
        info.AddValue("Description", Description)
        info.AddValue("Id", Id)
        ' LibId is stored as a nested object, so LibIdClass must itself be serializable or saving
        ' fails.
        info.AddValue("LibId", LibId)
        info.AddValue("UnitGroup", UnitGroup)
        info.AddValue("Theater", Theater)
        info.AddValue("MoveType", MoveType)
        info.AddValue("Ratio", Ratio)
        info.AddValue("PowerPts", PowerPts)
        info.AddValue("Weight", Weight)
        info.AddValue("CarryCap", CarryCap)
        info.AddValue("Cap", Cap)
        info.AddValue("RailCap", RailCap)
        info.AddValue("manpower", manpower)
        info.AddValue("manpowerCarry", manpowerCarry)
        info.AddValue("StaffPts", StaffPts)
        info.AddValue("StaffCombatMod", StaffCombatMod)
        info.AddValue("StaffMoraleMod", StaffMoraleMod)
        info.AddValue("ApMod", ApMod)
        info.AddValue("Unique", Unique)
        info.AddValue("ReinforcementType", ReinforcementType)
        info.AddValue("ReinforcementType2", ReinforcementType2)
        info.AddValue("ReinforcementType3", ReinforcementType3)
        info.AddValue("SFTypeVar", SFTypeVar)
        info.AddValue("AIRoleScore", AIRoleScore)
        info.AddValue("artCode", artCode)
        info.AddValue("LogoString", LogoString)
        info.AddValue("AttackPower", AttackPower)
        info.AddValue("AttackPowerDef", AttackPowerDef)
        info.AddValue("AttackArt", AttackArt)
        info.AddValue("HitPoints", HitPoints)
        info.AddValue("HitPointsDef", HitPointsDef)
        info.AddValue("FavTarget", FavTarget)
        info.AddValue("FavArtTarget", FavArtTarget)
        ' The landscape arrays are saved at their current length, so loading restores the
        ' landscape count they were built for.
        info.AddValue("CombatModAtt", CombatModAtt)
        info.AddValue("CombatModDef", CombatModDef)
        info.AddValue("ExtraRecon", ExtraRecon)
        info.AddValue("DefPower", DefPower)
        info.AddValue("Attacks", Attacks)
        info.AddValue("MaxAttacked", MaxAttacked)
        info.AddValue("KillPercent", KillPercent)
        info.AddValue("RetreatPercent", RetreatPercent)
        info.AddValue("EntrenchPower", EntrenchPower)
        info.AddValue("ArtRange", ArtRange)
        info.AddValue("ArtSFType", ArtSFType)
        info.AddValue("AARange", AARange)
        info.AddValue("directRange", directRange)
        info.AddValue("directModFirstHex", directModFirstHex)
        info.AddValue("directModPerHex", directModPerHex)
        info.AddValue("heightLevelDiff", heightLevelDiff)
        info.AddValue("targettedByRangedChance", targettedByRangedChance)
        info.AddValue("Frontage", Frontage)
        info.AddValue("Initiative", Initiative)
        info.AddValue("InitiativeDef", InitiativeDef)
        info.AddValue("FavTargetTries", FavTargetTries)
        info.AddValue("StartCombatRound", StartCombatRound)
        info.AddValue("EndCombatRound", EndCombatRound)
        info.AddValue("DepletingHitpointRule", DepletingHitpointRule)
        info.AddValue("OutOfFuelAttack", OutOfFuelAttack)
        info.AddValue("OutOfFuelDefense", OutOfFuelDefense)
        info.AddValue("OutOfSupplyDefense", OutOfSupplyDefense)
        info.AddValue("TempAvgCombatMatrixAtt", TempAvgCombatMatrixAtt)
        info.AddValue("TempAvgCombatMatrixDef", TempAvgCombatMatrixDef)
        info.AddValue("ChanceOnDeathIfMakeHit", ChanceOnDeathIfMakeHit)
        info.AddValue("PreventCounter", PreventCounter)
        info.AddValue("PreventChance", PreventChance)
        info.AddValue("MaxPreventPointsUsed", MaxPreventPointsUsed)
        info.AddValue("AntiStrucPts", AntiStrucPts)
        info.AddValue("AntiSupply", AntiSupply)
        info.AddValue("AntiSupplySea", AntiSupplySea)
        info.AddValue("AntiSupplyRange", AntiSupplyRange)
        info.AddValue("BlowBridgePts", BlowBridgePts)
        info.AddValue("ReconPts", ReconPts)
        info.AddValue("HidePts", HidePts)
        info.AddValue("EP", EP)
        info.AddValue("MoveRedux", MoveRedux)
        info.AddValue("ReadinessLoss", ReadinessLoss)
        info.AddValue("AirAPRule", AirAPRule)
        info.AddValue("CanDoParadrop", CanDoParadrop)
        info.AddValue("BackBench", BackBench)
        info.AddValue("DontShowInList", DontShowInList)
        info.AddValue("DontReturnFromHQ", DontReturnFromHQ)
        info.AddValue("scrapable", scrapable)
        info.AddValue("UpgradeToo", UpgradeToo)
        info.AddValue("UpgradeCost", UpgradeCost)
        info.AddValue("CopyDataFrom", CopyDataFrom)
        info.AddValue("BasicSupplyNeed", BasicSupplyNeed)
        info.AddValue("SupplyCarry", SupplyCarry)
        info.AddValue("SupplyMaxIn", SupplyMaxIn)
        info.AddValue("SupplyForAttack", SupplyForAttack)
        info.AddValue("SupplyForAttackDef", SupplyForAttackDef)
        info.AddValue("FuelForMove", FuelForMove)
        info.AddValue("FuelForAttack", FuelForAttack)
        info.AddValue("FuelForAttackDef", FuelForAttackDef)
        info.AddValue("FuelCarry", FuelCarry)
        info.AddValue("FuelRegimeVar", FuelRegimeVar)
        info.AddValue("StockpileMax", StockpileMax)
        info.AddValue("StockpileMaxIn", StockpileMaxIn)
        info.AddValue("StockpileUsedPerRound", StockpileUsedPerRound)
        info.AddValue("ModelID", ModelID)
        info.AddValue("ModelName", ModelName)
        info.AddValue("ModelNameList", ModelNameList)
        info.AddValue("ModelRegime", ModelRegime)
        info.AddValue("ModelMark", ModelMark)
        info.AddValue("ModelVersion", ModelVersion)
        info.AddValue("ModelLevel", ModelLevel)
        info.AddValue("ModelIsBase", ModelIsBase)
        info.AddValue("ModelBaseModel", ModelBaseModel)
        info.AddValue("ModelItemType", ModelItemType)
        info.AddValue("ModelCostType", ModelCostType)
        info.AddValue("ModelSFTypeUpgrade", ModelSFTypeUpgrade)
        info.AddValue("ModelNewEvent", ModelNewEvent)
        info.AddValue("ModelInitialEvent", ModelInitialEvent)
        info.AddValue("ModelInitialForAll", ModelInitialForAll)
        info.AddValue("ModelResearch", ModelResearch)
        info.AddValue("ModelVariantCounter", ModelVariantCounter)
        info.AddValue("ModelVariantCheck", ModelVariantCheck)
        info.AddValue("ModelVariantExec", ModelVariantExec)
        ' The research arrays are saved at whatever length AddResField and RemoveResField left
        ' them.
        info.AddValue("ModelLastState", ModelLastState)
        info.AddValue("ModelPossibleImp", ModelPossibleImp)
        info.AddValue("ModelImproveEvent", ModelImproveEvent)
        info.AddValue("ModelAutoImprovement", ModelAutoImprovement)
        info.AddValue("TempUpgradeCost", TempUpgradeCost)
        info.AddValue("TempUpgradeLevels", TempUpgradeLevels)
        info.AddValue("TempNewLevels", TempNewLevels)
        info.AddValue("TempNewCost", TempNewCost)
        info.AddValue("TempImproveCost", TempImproveCost)
        info.AddValue("UsePeopleGraphics", UsePeopleGraphics)
        info.AddValue("SymbolGroup", SymbolGroup)
        info.AddValue("SymbolWeight", SymbolWeight)
        info.AddValue("SymbolOverrule", SymbolOverrule)
        info.AddValue("BaseColor", BaseColor)
        info.AddValue("MoveWAV", MoveWAV)
        info.AddValue("SymbolFileName", SymbolFileName)
        info.AddValue("SymbolFileName2", SymbolFileName2)
        info.AddValue("SymbolColBigFileName", SymbolColBigFileName)
        info.AddValue("SymbolColBigFileName2", SymbolColBigFileName2)
        info.AddValue("SidewaysFileName", SidewaysFileName)
        info.AddValue("PicFileName", PicFileName)
        ' ExtraCounter is saved next to the Extra name arrays, so the bound and the arrays are
        ' loaded together.
        info.AddValue("ExtraCounter", ExtraCounter)
        info.AddValue("ExtraCode", ExtraCode)
        info.AddValue("ExtraName", ExtraName)
        info.AddValue("ExtraSymbolFileName", ExtraSymbolFileName)
        info.AddValue("ExtraSymbolFileName2", ExtraSymbolFileName2)
        info.AddValue("ExtraSymbolColBigFileName", ExtraSymbolColBigFileName)
        info.AddValue("ExtraSymbolColBigFileName2", ExtraSymbolColBigFileName2)
        info.AddValue("ExtraPicFileName", ExtraPicFileName)
    End Sub

    ''' <summary>
    ''' The formatter calls this constructor. VB runs the field initializers before this body, so
    ''' fields not read here keep their initial values. In particular, the runtime sprite ID arrays
    ''' stay one-element placeholders until LoadSprites.
    ''' </summary>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Name = info.GetString("Name")
        Description = info.GetString("Description")
        Id = info.GetInt32("Id")
        ' GetValue returns Object, so each object or array read is cast with DirectCast to the
        ' type that GetObjectData wrote.
        LibId = DirectCast(info.GetValue("LibId", GetType(LibIdClass)), LibIdClass)
        UnitGroup = info.GetInt32("UnitGroup")
        Theater = info.GetInt32("Theater")
        MoveType = info.GetInt32("MoveType")
        Ratio = info.GetInt32("Ratio")
        PowerPts = info.GetInt32("PowerPts")
        Weight = info.GetInt32("Weight")
        CarryCap = info.GetInt32("CarryCap")
        Cap = info.GetInt32("Cap")
        RailCap = info.GetInt32("RailCap")
        manpower = info.GetInt32("manpower")
        manpowerCarry = info.GetInt32("manpowerCarry")
        StaffPts = info.GetInt32("StaffPts")
        StaffCombatMod = info.GetSingle("StaffCombatMod")
        StaffMoraleMod = info.GetSingle("StaffMoraleMod")
        ApMod = info.GetSingle("ApMod")
        Unique = info.GetBoolean("Unique")
        ReinforcementType = info.GetInt32("ReinforcementType")
        ReinforcementType2 = info.GetInt32("ReinforcementType2")
        ReinforcementType3 = info.GetInt32("ReinforcementType3")
        SFTypeVar = DirectCast(info.GetValue("SFTypeVar", GetType(Integer())), Integer())
        AIRoleScore = DirectCast(info.GetValue("AIRoleScore", GetType(Integer())), Integer())
        artCode = DirectCast(info.GetValue("artCode", GetType(Integer())), Integer())
        LogoString = DirectCast(info.GetValue("LogoString", GetType(String())), String())
        AttackPower = DirectCast(info.GetValue("AttackPower", GetType(Integer())), Integer())
        AttackPowerDef = DirectCast(info.GetValue("AttackPowerDef", GetType(Integer())), Integer())
        AttackArt = DirectCast(info.GetValue("AttackArt", GetType(Integer())), Integer())
        HitPoints = DirectCast(info.GetValue("HitPoints", GetType(Integer())), Integer())
        HitPointsDef = DirectCast(info.GetValue("HitPointsDef", GetType(Integer())), Integer())
        FavTarget = DirectCast(info.GetValue("FavTarget", GetType(Integer())), Integer())
        FavArtTarget = DirectCast(info.GetValue("FavArtTarget", GetType(Integer())), Integer())
        ' The saved landscape arrays replace the placeholders whole, taking their saved length.
        CombatModAtt = DirectCast(info.GetValue("CombatModAtt", GetType(Single())), Single())
        CombatModDef = DirectCast(info.GetValue("CombatModDef", GetType(Single())), Single())
        ExtraRecon = DirectCast(info.GetValue("ExtraRecon", GetType(Integer())), Integer())
        DefPower = info.GetInt32("DefPower")
        Attacks = info.GetInt32("Attacks")
        MaxAttacked = info.GetInt32("MaxAttacked")
        KillPercent = info.GetInt32("KillPercent")
        RetreatPercent = info.GetInt32("RetreatPercent")
        EntrenchPower = info.GetInt32("EntrenchPower")
        ArtRange = info.GetInt32("ArtRange")
        ArtSFType = info.GetInt32("ArtSFType")
        AARange = info.GetInt32("AARange")
        directRange = info.GetInt32("directRange")
        directModFirstHex = info.GetInt32("directModFirstHex")
        directModPerHex = info.GetInt32("directModPerHex")
        heightLevelDiff = info.GetInt32("heightLevelDiff")
        targettedByRangedChance = info.GetInt32("targettedByRangedChance")
        Frontage = info.GetInt32("Frontage")
        Initiative = info.GetInt32("Initiative")
        InitiativeDef = info.GetInt32("InitiativeDef")
        FavTargetTries = info.GetInt32("FavTargetTries")
        StartCombatRound = info.GetInt32("StartCombatRound")
        EndCombatRound = info.GetInt32("EndCombatRound")
        DepletingHitpointRule = info.GetInt32("DepletingHitpointRule")
        OutOfFuelAttack = info.GetSingle("OutOfFuelAttack")
        OutOfFuelDefense = info.GetSingle("OutOfFuelDefense")
        OutOfSupplyDefense = info.GetSingle("OutOfSupplyDefense")
        TempAvgCombatMatrixAtt = info.GetSingle("TempAvgCombatMatrixAtt")
        TempAvgCombatMatrixDef = info.GetSingle("TempAvgCombatMatrixDef")
        ChanceOnDeathIfMakeHit = info.GetSingle("ChanceOnDeathIfMakeHit")
        PreventCounter = info.GetInt32("PreventCounter")
        PreventChance = DirectCast(info.GetValue("PreventChance", GetType(Integer())), Integer())
        MaxPreventPointsUsed = info.GetInt32("MaxPreventPointsUsed")
        AntiStrucPts = info.GetInt32("AntiStrucPts")
        AntiSupply = info.GetInt32("AntiSupply")
        AntiSupplySea = info.GetInt32("AntiSupplySea")
        AntiSupplyRange = info.GetInt32("AntiSupplyRange")
        BlowBridgePts = info.GetInt32("BlowBridgePts")
        ReconPts = info.GetInt32("ReconPts")
        HidePts = info.GetInt32("HidePts")
        EP = info.GetInt32("EP")
        MoveRedux = info.GetInt32("MoveRedux")
        ReadinessLoss = info.GetInt32("ReadinessLoss")
        AirAPRule = info.GetInt32("AirAPRule")
        CanDoParadrop = info.GetBoolean("CanDoParadrop")
        BackBench = info.GetBoolean("BackBench")
        DontShowInList = info.GetBoolean("DontShowInList")
        DontReturnFromHQ = info.GetBoolean("DontReturnFromHQ")
        scrapable = info.GetInt32("scrapable")
        UpgradeToo = info.GetInt32("UpgradeToo")
        UpgradeCost = info.GetInt32("UpgradeCost")
        CopyDataFrom = info.GetInt32("CopyDataFrom")
        BasicSupplyNeed = info.GetInt32("BasicSupplyNeed")
        SupplyCarry = info.GetInt32("SupplyCarry")
        SupplyMaxIn = info.GetInt32("SupplyMaxIn")
        SupplyForAttack = info.GetInt32("SupplyForAttack")
        SupplyForAttackDef = info.GetInt32("SupplyForAttackDef")
        FuelForMove = info.GetInt32("FuelForMove")
        FuelForAttack = info.GetInt32("FuelForAttack")
        FuelForAttackDef = info.GetInt32("FuelForAttackDef")
        FuelCarry = info.GetInt32("FuelCarry")
        FuelRegimeVar = info.GetInt32("FuelRegimeVar")
        StockpileMax = info.GetInt32("StockpileMax")
        StockpileMaxIn = info.GetInt32("StockpileMaxIn")
        StockpileUsedPerRound = info.GetInt32("StockpileUsedPerRound")
        ModelID = info.GetInt32("ModelID")
        ModelName = info.GetString("ModelName")
        ModelNameList = info.GetInt32("ModelNameList")
        ModelRegime = info.GetInt32("ModelRegime")
        ModelMark = info.GetInt32("ModelMark")
        ModelVersion = info.GetInt32("ModelVersion")
        ModelLevel = info.GetInt32("ModelLevel")
        ModelIsBase = info.GetBoolean("ModelIsBase")
        ModelBaseModel = info.GetInt32("ModelBaseModel")
        ModelItemType = info.GetInt32("ModelItemType")
        ModelCostType = info.GetInt32("ModelCostType")
        ModelSFTypeUpgrade = info.GetInt32("ModelSFTypeUpgrade")
        ModelNewEvent = info.GetInt32("ModelNewEvent")
        ModelInitialEvent = info.GetInt32("ModelInitialEvent")
        ModelInitialForAll = info.GetBoolean("ModelInitialForAll")
        ' ModelResearch takes its saved length rather than the ten slots the constructor gives it.
        ModelResearch = DirectCast(info.GetValue("ModelResearch", GetType(Integer())), Integer())
        ModelVariantCounter = info.GetInt32("ModelVariantCounter")
        ModelVariantCheck = DirectCast(info.GetValue("ModelVariantCheck", GetType(Integer())), Integer())
        ModelVariantExec = DirectCast(info.GetValue("ModelVariantExec", GetType(Integer())), Integer())
        ModelLastState = DirectCast(info.GetValue("ModelLastState", GetType(Integer())), Integer())
        ModelPossibleImp = DirectCast(info.GetValue("ModelPossibleImp", GetType(Integer())), Integer())
        ModelImproveEvent = DirectCast(info.GetValue("ModelImproveEvent", GetType(Integer())), Integer())
        ModelAutoImprovement = DirectCast(info.GetValue("ModelAutoImprovement", GetType(Boolean())), Boolean())
        TempUpgradeCost = info.GetInt32("TempUpgradeCost")
        TempUpgradeLevels = info.GetInt32("TempUpgradeLevels")
        TempNewLevels = info.GetInt32("TempNewLevels")
        TempNewCost = info.GetInt32("TempNewCost")
        TempImproveCost = info.GetInt32("TempImproveCost")
        UsePeopleGraphics = info.GetInt32("UsePeopleGraphics")
        SymbolGroup = info.GetInt32("SymbolGroup")
        SymbolWeight = info.GetInt32("SymbolWeight")
        SymbolOverrule = info.GetBoolean("SymbolOverrule")
        BaseColor = info.GetInt32("BaseColor")
        MoveWAV = info.GetString("MoveWAV")
        SymbolFileName = info.GetString("SymbolFileName")
        SymbolFileName2 = info.GetString("SymbolFileName2")
        SymbolColBigFileName = info.GetString("SymbolColBigFileName")
        SymbolColBigFileName2 = info.GetString("SymbolColBigFileName2")
        SidewaysFileName = info.GetString("SidewaysFileName")
        PicFileName = info.GetString("PicFileName")
        ' ExtraCounter is read before the Extra arrays. LoadSprites later uses it to size the
        ' sprite ID arrays and loop over these name arrays.
        ExtraCounter = info.GetInt32("ExtraCounter")
        ExtraCode = DirectCast(info.GetValue("ExtraCode", GetType(Integer())), Integer())
        ExtraName = DirectCast(info.GetValue("ExtraName", GetType(String())), String())
        ExtraSymbolFileName = DirectCast(info.GetValue("ExtraSymbolFileName", GetType(String())), String())
        ExtraSymbolFileName2 = DirectCast(info.GetValue("ExtraSymbolFileName2", GetType(String())), String())
        ExtraSymbolColBigFileName = DirectCast(info.GetValue("ExtraSymbolColBigFileName", GetType(String())), String())
        ExtraSymbolColBigFileName2 = DirectCast(info.GetValue("ExtraSymbolColBigFileName2", GetType(String())), String())
        ExtraPicFileName = DirectCast(info.GetValue("ExtraPicFileName", GetType(String())), String())
    End Sub

    ''' <summary>
    ''' Clone makes a deep copy by a round trip through GetObjectData and the protected constructor.
    ''' Arrays and LibId in the copy are new objects, so editing the copy leaves this type
    ''' untouched.
    ''' </summary>
    Public Function Clone() As SFTypeClass
        Dim bf As New BinaryFormatter
        Dim ms As New MemoryStream
        ' BinaryFormatter serializes the whole object graph, including the nested LibIdClass.
        bf.Serialize(ms, Me)
        ' Rewinding is needed because Serialize leaves the position at the end. Deserialize would
        ' otherwise have nothing to read.
        ms.Position = 0
        ' The runtime sprite IDs are not copied, so the clone's IDs are 0 until LoadSprites is
        ' called on it.
        Return DirectCast(bf.Deserialize(ms), SFTypeClass)
    End Function
#End Region
End Class
