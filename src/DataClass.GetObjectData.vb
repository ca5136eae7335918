' Writes the whole game state into a SerializationInfo for .NET serialization through
' ISerializable. Each value is stored under a string key. A few fields are refreshed on the object
' itself before they are written: Version from CONSTVERSION, MapWidth, MapHeight and MapLoop from
' the first map, and, without super admin rights, Product. Between the larger groups of object
' graphs, the method forces a garbage collection and lets the Windows Forms message loop run.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.Runtime.Serialization
Imports System

Partial Public Class DataClass
    Implements ISerializable

    'Tells which version this class is

    ' This method is called when serialising
    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        ' Version is overwritten with the constant before anything is stored, so the Version added
        ' further down always equals CONSTVERSION, whatever value was loaded earlier.
        Version = CONSTVERSION
        ' Each key string names a stored value, and a reader looks values up by that same string.
        ' Renaming a key therefore changes the stored format, even if the field name stays the
        ' same.
        info.AddValue("Name", Name)
        info.AddValue("Description", Description)
        info.AddValue("Turn", Turn)
        info.AddValue("StepNr", StepNr)
        info.AddValue("Round", Round)
        ' Width and height are copied from map 0 before they are written, so the stored size
        ' follows the first map rather than the old field values. If MapObj is Nothing or empty,
        ' this line throws and nothing after it runs.
        MapWidth = MapObj(0).MapWidth
        MapHeight = MapObj(0).MapHeight
        info.AddValue("MapWidth", MapWidth)
        info.AddValue("MapHeight", MapHeight)
        info.AddValue("ShrowdOn", ShrowdOn)
        info.AddValue("FOWOn", FOWOn)
        info.AddValue("UncertaintyOn", UncertaintyOn)
        info.AddValue("ResMod", ResMod)
        ' A full collection is forced, then pending window messages are processed. The same pair
        ' is repeated between the heavy groups below. It does not change which values are stored
        ' or in what form.
        GC.Collect()
        Application.DoEvents()
        ' AddValue with an object stores a reference to it, and the formatter then serializes the
        ' whole graph reachable from that object. The cost of these large arrays falls on the
        ' formatter, not on this call.
        info.AddValue("HexObj", HexObj)
        info.AddValue("LandscapeTypeCounter", LandscapeTypeCounter)
        info.AddValue("LandscapeTypeObj", LandscapeTypeObj)
        info.AddValue("RoadTypeCounter", RoadTypeCounter)
        info.AddValue("RoadTypeObj", RoadTypeObj)
        ' Counters are written next to their arrays, as in RegimeCounter with RegimeObj, and the
        ' two are stored as independent values. Nothing here checks that a counter matches the
        ' length of its array.
        info.AddValue("RegimeCounter", RegimeCounter)
        info.AddValue("RegimeObj", RegimeObj)

        GC.Collect()
        Application.DoEvents()
        info.AddValue("UnitCounter", UnitCounter)
        info.AddValue("UnitObj", UnitObj)
        info.AddValue("SFCounter", SFCounter)
        info.AddValue("SFObj", SFObj)
        GC.Collect()
        Application.DoEvents()
        info.AddValue("SFTypeCounter", SFTypeCounter)
        info.AddValue("SFTypeObj", SFTypeObj)
        info.AddValue("StringCounter", StringCounter)
        info.AddValue("TempString", TempString)
        info.AddValue("LocTypeCounter", LocTypeCounter)
        info.AddValue("LocTypeObj", LocTypeObj)
        info.AddValue("LocCounter", LocCounter)
        info.AddValue("LocObj", LocObj)
        GC.Collect()
        Application.DoEvents()
        info.AddValue("ItemTypeCounter", ItemTypeCounter)
        info.AddValue("ItemTypeObj", ItemTypeObj)
        info.AddValue("PeopleCounter", PeopleCounter)
        info.AddValue("PeopleObj", PeopleObj)
        info.AddValue("GameSlot", GameSlot)
        info.AddValue("GameSlotName", GameSlotName)
        info.AddValue("RegimeSlotName", RegimeSlotName)
        info.AddValue("RuleCounter", RuleCounter)
        info.AddValue("RuleVar", RuleVar)
        info.AddValue("RuleGroup", RuleGroup)
        info.AddValue("RiverTypeCounter", RiverTypeCounter)
        info.AddValue("RiverTypeObj", RiverTypeObj)

        info.AddValue("HistoricalUnitCounter", HistoricalUnitCounter)
        info.AddValue("HistoricalUnitObj", HistoricalUnitObj)
        info.AddValue("HistoricalIDCounter", HistoricalIDCounter)

        info.AddValue("AreaCounter", AreaCounter)
        info.AddValue("AreaObj", AreaObj)
        info.AddValue("AreaIDCounter", AreaIDCounter)

        info.AddValue("BridgeObj", BridgeObj)

        info.AddValue("ActionCardCounter", ActionCardCounter)
        info.AddValue("ActionCardObj", ActionCardObj)
        GC.Collect()
        Application.DoEvents()
        info.AddValue("MapCounter", MapCounter)
        info.AddValue("MapObj", MapObj)
        info.AddValue("ResearchCounter", ResearchCounter)
        info.AddValue("ResearchObj", ResearchObj)

        info.AddValue("EventCounter", EventCounter)
        info.AddValue("EventObj", EventObj)
        GC.Collect()
        Application.DoEvents()
        info.AddValue("EventPicCounter", EventPicCounter)
        info.AddValue("EventPicName", EventPicName)
        info.AddValue("EventPicNr", EventPicNr)
        ' The key keeps its capital E while the field is eventPicLibId. VB field names ignore
        ' case, but the key text is stored exactly as written.
        info.AddValue("EventPicLibId", eventPicLibId)
        info.AddValue("SmallPicCounter", SmallPicCounter)
        info.AddValue("SmallPicName", SmallPicName)
        info.AddValue("SmallPicNr", SmallPicNr)
        info.AddValue("SmallLibId", SmallLibId)

        info.AddValue("ReinfCounter", ReinfCounter)
        info.AddValue("ReinfName", ReinfName)
        info.AddValue("ReinfId", ReinfId)
        info.AddValue("ReinfLibId", ReinfLibId)
        info.AddValue("ReinfIdCounter", reinfIdCounter)
        info.AddValue("ReinfRatio", ReinfRatio)
        info.AddValue("LoadPass", LoadPass)
        info.AddValue("EditPass", EditPass)
        info.AddValue("MasterFile", MasterFile)
        info.AddValue("VPWin", VPWin)
        info.AddValue("Winner", Winner)
        info.AddValue("LastWinner", LastWinner)
        info.AddValue("PasswordsOn", PasswordsOn)
        info.AddValue("InTurn", InTurn)
        ' This writes the CONSTVERSION value assigned at the top of the method, not a version read
        ' from the data.
        info.AddValue("Version", Version)
        GC.Collect()
        Application.DoEvents()
        info.AddValue("AlternateRound", AlternateRound)
        info.AddValue("AlternateRound2", AlternateRound2)
        info.AddValue("StartData", StartData)
        info.AddValue("ResCostMod", ResCostMod)
        info.AddValue("SupplyMultiplier", SupplyMultiplier)
        info.AddValue("PPMultiplier", PPMultiplier)
        info.AddValue("AsOn", ASOn)
        info.AddValue("RegimeSlotShow", RegimeSlotShow)
        info.AddValue("RegimeSlotShow2", RegimeSlotShow2)
        ' The key is spelled with a lower-case n ("RegimeSlotnato"), unlike the field
        ' RegimeSlotNato. The stored key keeps this spelling.
        info.AddValue("RegimeSlotnato", RegimeSlotNato)
        info.AddValue("RegimeSlotSmallGfx", RegimeSlotSmallGfx)
        info.AddValue("GameSlotShow", GameSlotShow)
        info.AddValue("GameSlotShow2", GameSlotShow2)
        info.AddValue("GameSlotNato", GameSlotNato)
        info.AddValue("GameSlotSmallGfx", GameSlotSmallGfx)
        info.AddValue("NoPlayChoice", NoPlayChoice)
        info.AddValue("NoAIAdvice", NoAIAdvice)
        info.AddValue("PBEM", PBEM)
        info.AddValue("ScreenShotOn", ScreenShotOn)
        info.AddValue("CreatedWithShrowd", CreatedWithShrowd)
        info.AddValue("ShrowdPeek", ShrowdPeek)
        info.AddValue("Variants", Variants)
        info.AddValue("MoveTypePenalty", MoveTypePenalty)
        info.AddValue("UnitTypePenalty", UnitTypePenalty)
        info.AddValue("WheaterColor", WheaterColor)
        info.AddValue("Designer", Designer)
        info.AddValue("Designer2", Designer2)
        info.AddValue("MasterfileReadPeople", MasterfileReadPeople)
        info.AddValue("GameID", GameID)
        info.AddValue("AutoSave", AutoSave)
        ' MapLoop is refreshed from map 0 in the same way as width and height, so this line also
        ' depends on MapObj having an element at index 0.
        MapLoop = MapObj(0).MapLoop
        info.AddValue("MapLoop", MapLoop)
        info.AddValue("LoadGame", LoadGame)
        info.AddValue("UseAI", UseAI)
        info.AddValue("SystemGfx", SystemGfx)
        info.AddValue("ScenarioDir", ScenarioDir)
        info.AddValue("SoundDir", SoundDir)
        info.AddValue("CampaignRoom", CampaignRoom)
        info.AddValue("DontShowAIMove", DontShowAIMove)
        info.AddValue("StringListCounter", StringListCounter)
        info.AddValue("StringIDCounter", StringIDCounter)
        info.AddValue("StringListObj", StringListObj)
        info.AddValue("VariantEvent", VariantEvent)
        ' a always holds 6 by the time it is used, so the Else branch assigns the literal 6.
        Dim a As Integer = 0

        a = 6


        ' With rights, Product is assigned to itself and stays unchanged. Without rights, the
        ' field itself is overwritten, so the change outlasts the save. For example, if Product is
        ' 3 and SuperAdminRights is False, both the field and the stored "Product" become 6.
        If TGame.SuperAdminRights = True Then
            Product = Product

        Else
            Product = a
        End If

        ' Product is added only after the branch above, so the stored value reflects the override.
        info.AddValue("Product", Product)
        info.AddValue("SFModelIDCounter", SFModelIDCounter)
        info.AddValue("TurnString", TurnString)
        info.AddValue("Loadable", Loadable)
        info.AddValue("Verify1", Verify1)
        info.AddValue("Verify2", Verify2)
        info.AddValue("RuleSetName", RuleSetName)
        info.AddValue("DoAllied", DoAllied)
        info.AddValue("PermanentOverlayUse", PermanentOverlayUse)
        info.AddValue("PermanentOverlayName", PermanentOverlayName)
        info.AddValue("PbemGameID", PbemGameID)
        info.AddValue("PbemPlayer1", PbemPlayer1)
        info.AddValue("PbemPlayer2", PbemPlayer2)
        info.AddValue("PbemGameOver", PbemGameOver)
        info.AddValue("PbemDrawGame", PbemDrawGame)

        info.AddValue("LibraryCounter", LibraryCounter)
        info.AddValue("LibraryObj", LibraryObj)
        info.AddValue("LibVarCounter", LibVarCounter)
        info.AddValue("LibVarObj", LibVarObj)
        info.AddValue("SimpleEditor", SimpleEditor)

        ' The ID counters are stored separately from the element counters, for example
        ' RegimeIdCounter alongside RegimeCounter, so both values come back independently.
        info.AddValue("RegimeIdCounter", RegimeIdCounter)
        info.AddValue("SFTypeIdCounter", SFTypeIdCounter)
        info.AddValue("PeopleIdCounter", PeopleIdCounter)
        info.AddValue("EventIdCounter", EventIdCounter)
        info.AddValue("LocIdCounter", LocIdCounter)

        info.AddValue("ExtraTabName", ExtraTabName)
        info.AddValue("ExtraTabEvent", ExtraTabEvent)
        info.AddValue("ExtraTabName2", ExtraTabName2)
        info.AddValue("ExtraTabEvent2", ExtraTabEvent2)
        info.AddValue("ExtraTabName3", ExtraTabName3)
        info.AddValue("ExtraTabEvent3", ExtraTabEvent3)
        info.AddValue("ExtraTabName4", ExtraTabName4)
        info.AddValue("ExtraTabEvent4", ExtraTabEvent4)
        info.AddValue("MapName", MapName)
        info.AddValue("MapDesigner", MapDesigner)
        info.AddValue("MapVersion", MapVersion)
        info.AddValue("CombatLogId", CombatLogId)
        info.AddValue("scenarioVersion", scenarioVersion)
        info.AddValue("scenarioVersionMaster", scenarioVersionMaster)
        info.AddValue("transportMovementType", transportMovementType)
        ' Values are looked up by key, not by position, so the order of these calls does not
        ' matter to a name-based reader. specialSaveMode is the last value added.
        info.AddValue("specialSaveMode", specialSaveMode)
    End Sub

End Class
