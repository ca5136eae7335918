' Holds the whole state of a scenario as one serializable partial class: the file-dialog filters
' and extensions, many parallel arrays with their counters for maps, regimes, units, libraries,
' rules and events, plus scenario-wide settings. GetLibVarUseId maps a library variable and an
' object slot to the variable copy that belongs to that object, by searching LibVarObj. The
' constructor builds a blank scenario with one map of the requested size and empty collections,
' then fills default strings, rules and event names, optionally loads graphics, and finally writes
' fixed values into chosen RuleVar entries. Because those RuleVar assignments come after
' SetDefaultRules, they override whatever that call put at the same indexes.
Imports System.Runtime.Serialization

<Serializable()> Partial Public Class DataClass
    Implements ISerializable

#Region "Constants"
    ''' <summary>
    ''' The constructor copies this value into Version, so every new scenario starts with it.
    ''' </summary>
    Public Const CONSTVERSION As Integer = 424
    Public Const CONSTSUBVERSION As String = ".01"

    ''' <summary>
    ''' Filter strings use the file-dialog Filter format of "description|pattern" pairs; the load
    ''' and save filters are the same single pair.
    ''' </summary>
    Public Const CONSTFILEEXTENSIONSLOAD As String = "DC4 Scenario file (*.dc4)|*.dc4"
    Public Const CONSTFILEEXTENSIONSSAVE As String = "DC4 Scenario file (*.dc4)|*.dc4"
    Public Const CONSTFILEEXTENSIONAUTOSAVE As String = ".dc4"
    Public Const CONSTVERSIONDISPLAYMINUS As Integer = 324

    Public Const CONSTFILEEXTENSTIONLOADMAP As String = "DC4 Map file(*.dc4map)|*.dc4map"
    Public Const CONSTFILEEXTENSIONEVENTLIB As String = "DC4 Event library(*.dc4evlib)|*.dc4evlib"
    Public Const CONSTFILEEXTENSIONTROOPSLIB As String = "DC4 Troops&Equipment library(*.dc4troops)|*.dc4troops"
    Public Const CONSTFILEEXTENSIONHISTORICALLIB As String = "DC4 Historical library(*.dc4his)|*.dc4his"
    Public Const CONSTFILEEXTENSIONOFFICERLIB As String = "DC4 Officer library(*.dc4off)|*.dc4off"
    Public Const CONSTFILEEXTENSIONOFFICERCARDLIB As String = "DC4 Officer Card Library(*.dc4offcard)|*.dc4offcard"
    ''' <summary>
    ''' Each "description|pattern" pair in this string becomes one selectable entry, eight in all,
    ''' covering scenarios, maps, master files and every library kind.
    ''' </summary>
    Public Const CONSTFILEEXTENSIONLOADANYLIB As String = "DC4 Scenario file (*.dc4)|*.dc4|DC4 Map file(*.dc4map)|*.dc4map|DC4 Master file(*.dc4master)|*.dc4master|DC4 Event library(*.dc4evlib)|*.dc4evlib|DC4 Troops&Equipment library(*.dc4troops)|*.dc4troops|DC4 Historical library(*.dc4his)|*.dc4his|DC4 Officer Card Library(*.dc4offcard)|*.dc4offcard|DC4 Officer library(*.dc4off)|*.dc4off"
    Public Const CONSTFILEEXTENSIONLOADLIB As String = "DC4 Event library(*.dc4evlib)|*.dc4evlib|DC4 Troops&Equipment library(*.dc4troops)|*.dc4troops|DC4 Historical library(*.dc4his)|*.dc4his|DC4 Officer Card Library(*.dc4offcard)|*.dc4offcard|DC4 Officer library(*.dc4off)|*.dc4off"
    Public Const CONSTFILEEXTENSIONLOADMASTER As String = "DC4 Master file(*.dc4master)|*.dc4master"

    ''' <summary>
    ''' Bare suffixes with a leading dot, matching the patterns used in the filter strings above.
    ''' </summary>
    Public Const CONSTSHORTLOADMAP As String = ".dc4map"
    Public Const CONSTSHORTEVENTLIB As String = ".dc4evlib"
    Public Const CONSTSHORTTROOPSLIB As String = ".dc4troops"
    Public Const CONSTSHORTHISTORICALLIB As String = ".dc4his"
    Public Const CONSTSHORTOFFICERLIB As String = ".dc4off"
    Public Const CONSTSHORTOFFICERCARDLIB As String = ".dc4offcard"
    Public Const CONSTSHORTMASTER As String = ".dc4master"

    Public Const CONSTPREINSTALLEDGFXDIR As String = "ardennes"
#End Region

#Region "Vars"
    Public Name As String
    Public Product As Integer
    Public Description As String
    Public Designer As String
    Public Designer2 As String
    Public Round As Integer

    Public Version As Integer
    Public Turn As Integer
    Public InTurn As Boolean
    Public StepNr As Integer
    ''' <summary>
    ''' All slot arrays run 0..499, the same bound as Slotcounter; the constructor marks every game
    ''' slot as -1 and names it "Empty".
    ''' </summary>
    Public GameSlot(499) As Integer
    Public GameSlotName(499) As String
    Public GameSlotShow(499) As Boolean
    Public GameSlotShow2(499) As Boolean
    Public RegimeSlotName(499) As String
    Public RegimeSlotShow(499) As Boolean
    Public RegimeSlotShow2(499) As Integer
    Public RegimeSlotNato(499) As Integer
    Public RegimeSlotSmallGfx(499) As Integer
    Public RealTempString(999) As String
    Public GameSlotNato(499) As Integer
    Public GameSlotSmallGfx(499) As Integer

    ''' <summary>
    ''' Upper bound for the constructor's slot loop; it must stay equal to the slot arrays' upper
    ''' bound, or the loop overruns or leaves entries unset.
    ''' </summary>
    Public Const Slotcounter As Integer = 499

    Public ShrowdOn As Boolean
    Public FOWOn As Boolean
    Public UncertaintyOn As Boolean
    Public ASOn As Boolean
    Public ResMod As Integer
    Public LoadPass As String
    Public EditPass As String
    Public MasterFile As String
    Public Winner As Integer
    Public LastWinner As Integer
    Public VPWin As Integer
    Public PasswordsOn As Boolean
    Public PBEM As Boolean
    Public ScreenShotOn As Boolean
    Public CreatedWithShrowd As Boolean
    Public ShrowdPeek As Boolean
    Public AutoSave As Boolean
    Public Verify1 As Boolean
    Public Verify2 As Boolean
    ''' <summary>
    ''' Counters hold the highest used index, not a count: the constructor leaves MapCounter at 0
    ''' for its single map and sets LibraryCounter and LibVarCounter to -1 for none, while each
    ''' array is declared with one element.
    ''' </summary>
    Public MapCounter As Integer
    Public MapObj(0) As MapClass
    Public LibraryCounter As Integer
    Public LibraryObj(0) As LibraryClass
    Public LibVarCounter As Integer
    Public LibVarObj(0) As LibVarClass

    ''' <summary>
    ''' Finds which library variable applies to one object: it builds an instance key (libSlot1,
    ''' libId1) from the object at slotId according to the variable's type, then scans LibVarObj
    ''' 0..LibVarCounter for the first entry with the same library slot, the same name and that
    ''' instance key, returning its index or libVarId when none matches. Example: a Regime variable
    ''' with slotId 3 where RegimeObj(3).libId is (-1, -1) gives the key (-1, 3), so the copy whose
    ''' instanceId is (-1, 3) is returned.
    ''' </summary>
    Function GetLibVarUseId(ByVal libVarId As Integer, ByVal slotId As Integer) As Integer
        Dim libSlot2, slot As Integer
        slot = slotId

        ' Hex and General variables have no per-object copies, so they resolve to themselves at
        ' once.
        If LibVarObj(libVarId).type = NewEnums.LibVarType.Hex Then Return libVarId
        If LibVarObj(libVarId).type = NewEnums.LibVarType.General Then Return libVarId

        Dim libId1, libSlot1 As Integer
        ' A type handled by none of the branches below keeps the key (-1, -1), and the search can
        ' still match a variable with that instanceId.
        libSlot1 = -1
        libId1 = -1

        If LibVarObj(libVarId).type = NewEnums.LibVarType.HistoricalUnit Then
            libSlot1 = HistoricalUnitObj(slot).LibId.libSlot
            libId1 = HistoricalUnitObj(slot).LibId.Id
            ' An object not taken from a library has Id -1, so its own slot becomes the id part of
            ' the key.
            If libId1 = -1 Then libId1 = slot
        End If
        If LibVarObj(libVarId).type = NewEnums.LibVarType.HistoricalUnitModel Then
            libSlot1 = HistoricalUnitObj(slot).LibId.libSlot
            ' Unlike the HistoricalUnit case there is no fallback to the slot here, so an unlinked
            ' unit keeps id -1.
            libId1 = HistoricalUnitObj(slot).LibId.Id
        End If
        If LibVarObj(libVarId).type = NewEnums.LibVarType.Officer Then
            ' The officer library link wins when set; otherwise the unit's own library link is
            ' used.
            If HistoricalUnitObj(slot).OffLibId.Id > -1 Then
                libSlot1 = HistoricalUnitObj(slot).OffLibId.libSlot
                libId1 = HistoricalUnitObj(slot).OffLibId.Id
            Else
                libSlot1 = HistoricalUnitObj(slot).LibId.libSlot
                libId1 = HistoricalUnitObj(slot).LibId.Id
            End If
        End If

        If LibVarObj(libVarId).type = NewEnums.LibVarType.Landscape Then
            ' Landscape, LocationType, River and Road are keyed by slot alone, with libSlot -1.
            libSlot1 = -1
            libId1 = slot
        End If
        If LibVarObj(libVarId).type = NewEnums.LibVarType.LocationType Then
            libSlot1 = -1
            libId1 = slot
        End If
        If LibVarObj(libVarId).type = NewEnums.LibVarType.People Then
            libSlot1 = PeopleObj(slot).LibId.libSlot
            libId1 = PeopleObj(slot).LibId.Id
            If libId1 = -1 Then libId1 = slot
        End If
        If LibVarObj(libVarId).type = NewEnums.LibVarType.Regime Then
            libSlot1 = RegimeObj(slot).libId.libSlot
            libId1 = RegimeObj(slot).libId.Id
            If libId1 = -1 Then libId1 = slot
        End If
        If LibVarObj(libVarId).type = NewEnums.LibVarType.River Then
            libSlot1 = -1
            libId1 = slot
        End If
        If LibVarObj(libVarId).type = NewEnums.LibVarType.Road Then
            libSlot1 = -1
            libId1 = slot
        End If
        If LibVarObj(libVarId).type = NewEnums.LibVarType.SFtype Then
            libSlot1 = SFTypeObj(slot).LibId.libSlot
            libId1 = SFTypeObj(slot).LibId.Id
            If libId1 = -1 Then libId1 = slot
        End If
        'for any of these....must have a slot
        If slot > -1 Then
            ' The scan includes libVarId itself, so the base variable is returned when its own
            ' instanceId equals the key; the first match in index order wins.
            For libSlot2 = 0 To LibVarCounter
                If LibVarObj(libVarId).libId.libSlot = LibVarObj(libSlot2).libId.libSlot Then
                    ' The double negative is a plain name equality test.
                    If Not (LibVarObj(libVarId).name <> LibVarObj(libSlot2).name) Then
                        If libSlot1 = LibVarObj(libSlot2).instanceId.libSlot Then
                            If libId1 = LibVarObj(libSlot2).instanceId.Id Then Return libSlot2
                        End If
                    End If
                End If
            Next
        End If
        Return libVarId
    End Function

    ''' <summary>
    ''' These fields are still 0 when the constructor redimensions HexObj, so the class-level HexObj
    ''' becomes a single-cell array; the constructor fills the hex grid inside MapObj(0).
    ''' </summary>
    Public MapWidth As Integer
    Public MapHeight As Integer
    Public HexObj(0, 0) As HexClass
    Public LandscapeTypeCounter As Integer
    Public LandscapeTypeObj(0) As LandscapeTypeClass
    Public RoadTypeCounter As Integer
    Public RoadTypeObj(0) As RoadTypeClass
    Public RegimeCounter As Integer
    Public RegimeObj(0) As RegimeClass
    Public RegimeIdCounter As Integer
    Public UnitCounter As Integer
    Public UnitObj(0) As UnitClass
    Public SFCounter As Integer
    Public SFObj(0) As SFClass
    Public SFTypeCounter As Integer
    Public SFTypeObj(0) As SFTypeClass
    Public SFTypeIdCounter As Integer
    Public LocTypeCounter As Integer
    Public LocTypeObj(0) As LocationTypeClass
    Public LocCounter As Integer
    Public LocObj(0) As LocationClass
    Public ItemTypeCounter As Integer
    Public ItemTypeObj(0) As ItemTypeClass

    Public PeopleCounter As Integer
    Public PeopleObj(0) As PeopleClass
    Public PeopleIdCounter As Integer
    ''' <summary>
    ''' Both counters start equal to the upper bounds of their arrays, 1500 for TempString and 1000
    ''' for the Rule arrays.
    ''' </summary>
    Public StringCounter As Integer = 1500
    Public TempString(1500) As String
    Public RuleVar(1000) As Single
    Public RuleString(1000) As String
    Public RuleGroup(1000) As Integer
    Public RuleGroup2(1000) As Integer
    Public RuleCounter As Integer = 1000
    Public RiverTypeCounter As Integer
    Public RiverTypeObj(0) As RiverTypeClass
    Public AreaCounter As Integer
    Public AreaObj(0) As AreaClass
    Public AreaIDCounter As Integer
    Public HistoricalUnitCounter As Integer
    Public HistoricalUnitObj(0) As HistoricalUnitClass
    Public HistoricalIDCounter As Integer
    Public BridgeObj(0) As BridgeClass

    Public ActionCardCounter As Integer
    Public ActionCardObj(0) As ActionCardClass

    Public ResearchCounter As Integer
    Public ResearchObj(0) As ResearchClass

    Public EventCounter As Integer
    Public EventObj(0) As EventClass
    Public EventIdCounter As Integer
    Public EventPicCounter As Integer
    Public EventPicName(0) As String
    Public EventPicNr(0) As Integer
    Public eventPicLibId(0) As LibIdClass
    Public SmallPicCounter As Integer
    Public SmallPicName(0) As String
    Public SmallPicNr(0) As Integer
    Public SmallLibId(0) As LibIdClass
    Public reinfIdCounter As Integer
    Public ReinfCounter As Integer
    Public ReinfName(0) As String
    Public ReinfLibId(0) As LibIdClass
    Public ReinfId(0) As Integer
    Public StringListCounter As Integer
    Public StringListObj(0) As StringListClass
    Public StringIDCounter As Integer

    ''' <summary>
    ''' CheckTypeNames and the command tables hold indexes 0..399, the other check tables 0..299.
    ''' </summary>
    Public CheckTypeNames(399) As String
    Public ExecTypeNames(399) As String
    ''' <summary>
    ''' The second dimension 0..4 allows up to five variable names per check type, with the used
    ''' number in CheckTypeVarCount; exec types use the same layout.
    ''' </summary>
    Public CheckTypeVarName(299, 4) As String
    Public CheckTypeVarCount(299) As Integer
    Public CheckTypeCount As Integer

    Public CheckDesc(299) As String

    Public CheckCategory(299) As Integer
    Public CheckCategory2(299) As Integer
    Public ExecCategory(399) As Integer
    Public ExecCategory2(399) As Integer

    Public ExecTypeVarName(399, 4) As String
    Public ExecTypeVarCount(399) As Integer
    Public ExecDesc(399) As String
    Public ExecTypeCount As Integer
    Public ExecTypeString(399) As Integer

    Public TempVar(999) As Integer

    Public ExecCategoryName(99) As String
    Public CheckCategoryName(99) As String

    Public AlternateRound As Integer
    Public AlternateRound2 As Integer
    Public StartData As Date

    Public PPMultiplier As Single

    Public SupplyMultiplier As Single

    Public ResCostMod As Single
    Public NoPlayChoice As Boolean
    Public NoAIAdvice As Boolean
    Public Variants(11) As Integer
    Public VariantEvent(11) As Integer

    ''' <summary>
    ''' Each group covers 100 consecutive ids, e.g. landscape 100..199.
    ''' </summary>
    Public Const MoveGroup1 As Integer = 0
    Public Const MoveGroup2 As Integer = 99
    Public Const LandscapeGroup1 As Integer = 100
    Public Const LandscapeGroup2 As Integer = 199
    Public Const PeopleGroup1 As Integer = 200
    Public Const PeopleGroup2 As Integer = 299
    Public Const ItemGroup1 As Integer = 300
    Public Const ItemGroup2 As Integer = 399
    Public Const SFTypeGroup1 As Integer = 400
    Public Const SFTypeGroup2 As Integer = 499
    Public Const LocTypeGroup1 As Integer = 500
    Public Const LocTypeGroup2 As Integer = 599

    ''' <summary>
    ''' Indexed over the movement group 0..MoveGroup2 (100 entries); the constructor sets every
    ''' entry to 100.
    ''' </summary>
    Public MoveTypePenalty(MoveGroup2) As Integer
    Public UnitTypePenalty(MoveGroup2) As Integer

    Public WheaterColor(2) As Integer
    Public MasterfileReadPeople As Boolean
    Public MapLoop As Boolean
    ''' <summary>
    ''' Fifty entries, each set to 1 by the constructor.
    ''' </summary>
    Public ReinfRatio(49) As Integer
    Public GameID As Integer
    Public TerrorMode As Boolean
    Public DontShowAIMove As Boolean
    Public LoadGame As String
    Public UseAI As Integer
    Public CampaignRoom As Integer
    Public SystemGfx As String
    Public ScenarioDir As String
    Public SoundDir As String
    Public SFModelIDCounter As Integer
    Public TurnString As String
    Public Loadable As Boolean
    Public specialSaveMode As Integer

    Public RuleSetName As String

    Public DoAllied As Boolean

    Public PermanentOverlayUse As Boolean
    Public PermanentOverlayName As String
    Public PermanentOverlaySpriteID As Integer

    Public transportMovementType(MoveGroup2) As Integer

    Public PbemGameID As Integer
    Public PbemPlayer1 As String
    Public PbemPlayer2 As String
    Public PbemGameOver As Integer
    Public PbemDrawGame As Integer
    Public AIUnitCounter As Integer

    Public SimpleEditor As Boolean

    Public ExtraTabName As String
    Public ExtraTabEvent As Integer
    Public ExtraTabName2 As String
    Public ExtraTabEvent2 As Integer
    Public ExtraTabName3 As String
    Public ExtraTabEvent3 As Integer
    Public ExtraTabName4 As String
    Public ExtraTabEvent4 As Integer

    Public MapName As String
    Public MapVersion As Integer
    Public MapDesigner As String

    Public CombatLogId As Integer

    Public scenarioVersion As String
    Public scenarioVersionMaster As String

    ''' <summary>
    ''' The initializer and the constructor both set this to 0.
    ''' </summary>
    Public se1_earlyCinematicsLogin As Integer = 0

#End Region

    ''' <summary>
    ''' Builds a blank scenario; twidth and theight default to 25 and set the size of map 0, and
    ''' DontLoadGraphics lets a caller skip LoadGraphics.
    ''' </summary>
    Public Sub New(Optional ByVal twidth As Integer = 25, Optional ByVal theight As Integer = 25, Optional ByVal DontLoadGraphics As Boolean = False)

        Dim p As Integer
        UncertaintyOn = True
        Name = "New Scenario"
        Description = "This is a blank scenario."
        Round = 0
        Turn = 0
        scenarioVersion = ""
        scenarioVersionMaster = ""

        MapDesigner = "Unknown"
        MapName = "Unnamed"
        MapVersion = 1

        se1_earlyCinematicsLogin = 0

        ' Overlay path is prepared but starts disabled.
        PermanentOverlayName = "systemgraphics/" & "trans.bmp"
        PermanentOverlayUse = False
        Version = CONSTVERSION

        ExtraTabName = ""
        ExtraTabEvent = -1
        ExtraTabName2 = ""
        ExtraTabEvent2 = -1
        ExtraTabName3 = ""
        ExtraTabEvent3 = -1
        ExtraTabName4 = ""
        ExtraTabEvent4 = -1

        LandscapeTypeCounter = 0
        ' Leaves exactly one landscape type at index 0, with the counter 0 marking it as the
        ' highest index.
        ReDim LandscapeTypeObj(LandscapeTypeCounter)
        LandscapeTypeObj(0) = New LandscapeTypeClass(0)

        ReDim MapObj(0)
        MapCounter = 0

        ' The size is passed to the MapClass constructor and also written to the map's width and
        ' height fields afterwards.
        MapObj(0) = New MapClass(0, 0, twidth, theight)
        MapObj(0).MapWidth = twidth
        MapObj(0).MapHeight = theight

        ReDim HexObj(MapWidth, MapHeight)
        Dim loc1, loc2 As Integer
        ' The loops are inclusive, so a 25 x 25 request fills indexes 0..25 on each axis, 26 x 26
        ' hexes, all created with zero arguments.
        For loc1 = 0 To MapObj(0).MapWidth
            For loc2 = 0 To MapObj(0).MapHeight
                MapObj(0).HexObj(loc1, loc2) = New HexClass(0, 0, 0)
            Next
        Next

        RoadTypeCounter = 0
        ' Index 0 exists because the field is declared with one element, so no ReDim is needed
        ' before this assignment.
        RoadTypeObj(0) = New RoadTypeClass(0)


        LibraryCounter = -1
        LibVarCounter = -1

        ' -1 marks an empty collection; code that loops 0 To a counter then runs no iterations.
        RegimeCounter = -1
        UnitCounter = -1
        SFCounter = -1
        SFTypeCounter = -1
        LocTypeCounter = -1
        LocCounter = -1
        ItemTypeCounter = -1
        PeopleCounter = -1

        ActionCardCounter = -1
        ' The counter says no cards exist, and the single array cell holds no object.
        ActionCardObj(0) = Nothing

        RiverTypeCounter = 0
        RiverTypeObj(0) = New RiverTypeClass(0)

        BridgeObj(0) = New BridgeClass(0)

        StringListCounter = -1

        ' Each of the 500 slots gets -1 as its id and small graphic and "Empty" as its names.
        For loc1 = 0 To Slotcounter
            GameSlot(loc1) = -1
            GameSlotName(loc1) = "Empty"
            RegimeSlotName(loc1) = "Empty"
            GameSlotSmallGfx(loc1) = -1
            RegimeSlotSmallGfx(loc1) = -1
        Next

        ResearchCounter = -1
        EventCounter = -1
        EventPicCounter = -1
        SmallPicCounter = -1
        ReinfCounter = -1
        HistoricalUnitCounter = -1
        AreaCounter = -1

        Winner = -1
        LastWinner = -1
        VPWin = -1

        ASOn = True

        ResCostMod = 1
        SupplyMultiplier = 1
        PPMultiplier = 1
        AlternateRound = -1
        AlternateRound2 = -1
        ' This overrides the earlier Turn = 0, so a new scenario ends up with Turn -1.
        Turn = -1
        ' All twelve variant slots and their events start at -1.
        For loc1 = 0 To 11
            Variants(loc1) = -1
            VariantEvent(loc1) = -1
        Next


        For loc1 = 0 To MoveGroup2
            MoveTypePenalty(loc1) = 100
            UnitTypePenalty(loc1) = 100
        Next

        Designer = ""
        Designer2 = ""

        CampaignRoom = -1

        MasterfileReadPeople = False
        MapLoop = False
        ' Default strings, rules and event names are set before the optional graphics load, and
        ' all before the fixed RuleVar values below.
        SetDefaultTempStrings()
        SetDefaultRules(False)
        SetEventNames()
        ' Passing Nothing is the only argument this constructor gives LoadGraphics.
        If Not DontLoadGraphics Then
            LoadGraphics(Nothing)
        End If

        ' Runs after LoadGraphics, so ReinfRatio and transportMovementType hold 1 and 0 once
        ' construction ends, whatever was there before.
        For loc1 = 0 To 49
            ReinfRatio(loc1) = 1
        Next
        For loc1 = 0 To MoveGroup2
            transportMovementType(loc1) = 0
        Next

        ' Fixed overrides of individual rule values; since they follow SetDefaultRules(False),
        ' these are the values a new scenario starts with at these indexes.
        RuleVar(839) = 1
        RuleVar(501) = 1
        RuleVar(503) = 1
        RuleVar(504) = 1
        RuleVar(506) = 1

        RuleVar(509) = 0

        RuleVar(510) = 1
        RuleVar(517) = 1
        RuleVar(513) = 1

        RuleVar(847) = 1

        RuleVar(518) = 1
        RuleVar(519) = 1
        RuleVar(524) = 0
        RuleVar(307) = 1
        RuleVar(530) = 0
        RuleVar(861) = 0
        RuleVar(862) = 0

        RuleVar(316) = 1
        RuleVar(317) = 1
        RuleVar(344) = 1
        ' Two entries start at -1 rather than 0 or 1.
        RuleVar(843) = -1
        RuleVar(340) = -1

        RuleVar(337) = 1

        RuleVar(884) = 1

        ' Indexes 143 to 146 all start at 10.
        RuleVar(143) = 10

        RuleVar(144) = 10

        RuleVar(145) = 10

        RuleVar(146) = 10

        ' Index 339 starts at 250.
        RuleVar(339) = 250

        RuleVar(887) = 1

        UseAI = 1

        MasterFile = ""
        EditPass = ""
        LoadPass = ""

        PbemGameID = 0
        PbemPlayer1 = ""
        PbemPlayer2 = ""
        PbemGameOver = 0


        ' The first assignment is overwritten at once, so Product ends as 6.
        p = 0
        p = 6
        Product = p

        ' Historical unit ids start from 0 in a new scenario.
        HistoricalIDCounter = 0
    End Sub
End Class
