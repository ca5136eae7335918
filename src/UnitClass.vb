Imports System.IO
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary

''' <summary>
''' One unit on the map: its place, owner, subformations (SFList), log of received items and
''' the AI and temporary values the turn routines use.
''' </summary>
<Serializable()> Public Class UnitClass
    Implements ISerializable

    ''' <summary>
    ''' Name starts as "" and is the text the transfer panel lists receiving units by.
    ''' </summary>
    Public Name As String
    Public Regime As Integer
    ''' <summary>
    ''' X and Y are -1 when the unit is not placed on the map itself; RealX and RealY then ask the
    ''' carrier named by OnBoard.
    ''' </summary>
    Public X As Integer
    Public Y As Integer
    Public Map As Integer
    ''' <summary>
    ''' Historical and HistoricalSubPart start at -1, the "none" value used by most unit references
    ''' in this class.
    ''' </summary>
    Public Historical As Integer
    Public HistoricalSubPart As Integer
    ''' <summary>
    ''' PreDef starts at -1, and the transfer panel only offers units whose PreDef is still -1 as
    ''' receivers.
    ''' </summary>
    Public PreDef As Integer
    Public HQ As Integer
    Public IsHQ As Boolean
    Public IsVirtual As Boolean
    ''' <summary>
    ''' The constructor gives LibId a fresh LibIdClass, so a new unit never has it as Nothing; it is
    ''' saved and restored as an object.
    ''' </summary>
    Public LibId As LibIdClass
    Public Red As Integer
    Public Green As Integer
    Public Blue As Integer

    ''' <summary>
    ''' SFCount is the index of the last entry in SFList, not a count: -1 means no subformations and
    ''' 0 means one. Loops over it run 0 To SFCount.
    ''' </summary>
    Public SFCount As Integer
    ''' <summary>
    ''' SFList starts with one slot, so it is never Nothing; while SFCount is -1 that slot holds
    ''' nothing meaningful. Entries are indices into the game's SFObj array.
    ''' </summary>
    Public SFList() As Integer = New Integer(0) {}

    ''' <summary>
    ''' OnBoard holds the carrying unit's index or -1; RealX and RealY follow it whenever X or Y is
    ''' -1.
    ''' </summary>
    Public OnBoard As Integer
    Public attachedTo As Integer
    Public TransportCounter As Integer
    ''' <summary>
    ''' TransportList and PassengerList follow the SFList rule: their counter is the last used
    ''' index, -1 when empty, and the Add and Remove methods keep counter and array in step.
    ''' </summary>
    Public TransportList() As Integer = New Integer(0) {}
    Public PassengerCounter As Integer
    Public PassengerList() As Integer = New Integer(0) {}

    ''' <summary>
    ''' LogCounter is the last index shared by the four Log arrays, so log entry i is LogType(i)
    ''' with LogData1(i), LogData2(i) and LogData3(i).
    ''' </summary>
    Public LogCounter As Integer
    Public LogType() As Integer = New Integer(0) {}
    Public LogData1() As Integer = New Integer(0) {}
    Public LogData2() As Integer = New Integer(0) {}
    Public LogData3() As Integer = New Integer(0) {}

    Public Supply As Integer
    Public Fuel As Integer
    Public SupplyConsume As Integer
    Public SupplyIn As Integer
    Public SupplyInReq As Integer
    Public SupplyReq As Integer
    Public SupplyOut As Integer
    Public SupplyLost As Integer
    Public supplyBaseSupplyIn As Integer
    Public supplyBaseFuelIn As Integer
    Public FuelRequested As Integer
    Public FuelReceived As Integer
    Public FuelUsedMove As Integer
    Public Reserve As Integer
    Public StockpileCurrent As Integer
    ''' <summary>
    ''' LastSupplyPercent, LastAP, supplyX and supplyY start at -1, not 0, so 0 remains a real value
    ''' for them.
    ''' </summary>
    Public LastSupplyPercent As Integer
    Public LastAP As Integer
    Public supplyX As Integer
    Public supplyY As Integer
    ''' <summary>
    ''' items is not set by the constructor, so it stays Nothing until other code assigns it, and it
    ''' is saved and restored as it stands, Nothing included.
    ''' </summary>
    Public items As ItemList
    Public lisInstructions As SimpleList

    ''' <summary>
    ''' The SO values start at 100, 100, 50, 100 and 100 in the constructor; every other number in
    ''' this group starts at 0.
    ''' </summary>
    Public SOReplacementPercent As Integer
    Public SOSupReqPercent As Integer
    Public SODefendPercent As Integer
    Public SOInterceptRdnStop As Integer
    Public SOInterceptFire As Integer

    Public DidMove As Boolean
    Public DidAttack As Boolean
    Public DidHQ As Boolean
    Public UnitIsGiven As Boolean
    Public Identified As Boolean
    Public Spotted As Boolean
    Public AirCap As Integer
    Public LandCap As Integer
    Public NavyCap As Integer
    Public moveMode As Integer
    Public apReserve As Integer
    ''' <summary>
    ''' autoMoveX/Y and FreeCombatX/Y/Map start at -1, while the combat counters after them start at
    ''' 0.
    ''' </summary>
    Public autoMoveX As Integer
    Public autoMoveY As Integer
    Public FreeCombatX As Integer
    Public FreeCombatY As Integer
    Public FreeCombatMap As Integer
    Public offensiveCombat As Integer
    Public defensiveCombat As Integer
    Public MoveAPSpent As Integer
    Public SetAPToZero As Integer
    Public StartPower As Integer
    Public uncertaintyRolls As Integer
    Public uncertaintyRollsCount As Integer
    Public OldX As Integer
    Public OldY As Integer

    ''' <summary>
    ''' AIGroup, AIDefend, AIAttack, AIFallback, AIFollowup and the two flank fields start at -1;
    ''' AIid, AIAttackStyle, AIBottleneck and AIUnitGoal start at 0.
    ''' </summary>
    Public AIid As Integer
    Public AIGroup As Integer
    Public AIDefend As Integer
    Public AIAttack As Integer
    Public AIFallback As Integer
    Public AIFollowup As Integer
    Public AIAttackStyle As Integer
    Public AILeftFlank As Integer
    Public AIRightFlank As Integer
    Public AIBottleneck As Integer
    Public AIUnitGoal As Integer
    Public FinalX As Integer
    Public FinalY As Integer
    ''' <summary>
    ''' AIPlanRef and the temp lists marked runtime are left out of GetObjectData, so after a load
    ''' or a Clone they are Nothing until set again.
    ''' </summary>
    Public AIPlanRef As AIPlanClass ' runtime

    ''' <summary>
    ''' Unlike the runtime fields, these Temp values are written and read with the rest, so whatever
    ''' a turn routine left in them survives a save and a Clone.
    ''' </summary>
    Public TempCategory As Integer
    Public TempX As Integer
    Public TempY As Integer
    Public TempGroup As Integer
    Public TempSlot As Integer
    Public TempType As Integer
    Public TempTypeRoad As Integer
    Public TempOwner As Integer
    Public TempCapHQ As Integer
    Public TempCapType As Integer
    Public TempTheater As Integer
    Public TempEncircled As Integer
    Public TempArtDam As Integer
    Public TempUnitPower As Integer
    Public TempUnitPowerAbs As Integer
    Public TempCategory2 As Integer
    Public TempLisItemPercentage As Integer
    Public TempProtector As Boolean
    Public TempJustArrivedFromReserve As Boolean
    Public TempCombatImprovePercent As Integer
    Public TempTopUnit As Boolean
    Public TempUnitSelectable As Boolean
    Public TempStrategic As Boolean
    Public TempAttacked As Boolean
    Public tempCanAttack As Boolean
    Public TempAIString As String
    Public tempLisStartHistory As Integer
    Public tempRequestItems As SimpleList ' runtime
    Public tempMaxItems As SimpleList ' runtime
    Public tempHandledItems As SimpleList ' runtime
    Public tempCoords As CoordList ' runtime
    Public tempComplexCoords As ComplexCoordList ' runtime

    ''' <summary>
    ''' Fields not set here keep their language defaults (0, False or Nothing), so Regime and Map
    ''' start at 0 and items at Nothing.
    ''' </summary>
    Public Sub New(ByVal hardcoded As Integer)
        Name = ""
        X = -1
        Y = -1
        Historical = -1
        HistoricalSubPart = -1
        PreDef = -1
        HQ = -1
        LibId = New LibIdClass
        ' The counters start at -1, so the first Add call lands at index 0 of the one-slot
        ' starting array.
        SFCount = -1
        OnBoard = -1
        attachedTo = -1
        TransportCounter = -1
        PassengerCounter = -1
        LogCounter = -1
        LastSupplyPercent = -1
        LastAP = -1
        supplyX = -1
        supplyY = -1
        ' lisInstructions gets an empty SimpleList, so it is never Nothing on a new unit, unlike
        ' items.
        lisInstructions = New SimpleList
        SOReplacementPercent = 100
        SOSupReqPercent = 100
        SODefendPercent = 50
        SOInterceptRdnStop = 100
        SOInterceptFire = 100
        autoMoveX = -1
        autoMoveY = -1
        FreeCombatX = -1
        FreeCombatY = -1
        FreeCombatMap = -1
        AIGroup = -1
        AIDefend = -1
        AIAttack = -1
        AIFallback = -1
        AIFollowup = -1
        AILeftFlank = -1
        AIRightFlank = -1
        FinalX = -1
        FinalY = -1
        TempGroup = -1
        TempSlot = -1
        TempType = -1
        TempTypeRoad = -1
        TempOwner = -1
        TempCapHQ = -1
        TempAIString = ""
    End Sub

    ''' <summary>Where the unit stands, its carrier's hex when it is carried (X = -1).</summary>
    Public Function RealX(ByRef tgame As GameClass) As Integer
        ' RealX recurses through the carrier chain. For unit 5 with X = -1 and OnBoard = 2, where
        ' unit 2 has X = 10, the result is 10; if unit 2 is carried too, its carrier is asked in
        ' turn. With X = -1 and OnBoard = -1 the result is -1.
        If X = -1 And OnBoard > -1 Then Return tgame.Data.UnitObj(OnBoard).RealX(tgame)
        Return X
    End Function

    Public Function RealY(ByRef tgame As GameClass) As Integer
        ' RealY tests Y on its own, independently of X.
        If Y = -1 And OnBoard > -1 Then Return tgame.Data.UnitObj(OnBoard).RealY(tgame)
        Return Y
    End Function

    Public Sub AddSF(ByVal sfnr As Integer)
        ' AddSF grows the array by exactly one and appends: SFCount -1 becomes 0 and SFList(0) =
        ' sfnr. Nothing checks for duplicates, so adding the same subformation twice lists it
        ' twice.
        SFCount += 1
        ReDim Preserve SFList(SFCount)
        SFList(SFCount) = sfnr
    End Sub

    Public Sub RemoveSF(ByVal sfnr As Integer)
        ' RemoveFromList takes SFList ByRef, so its shrunken array replaces this field; the
        ' returned counter must be stored back, as done here.
        SFCount = RemoveFromList(SFList, SFCount, sfnr)
    End Sub

    Public Sub AddPassenger(ByVal unr As Integer)
        ' This uses the same append rule as AddSF, keeping PassengerList at PassengerCounter + 1
        ' slots.
        PassengerCounter += 1
        ReDim Preserve PassengerList(PassengerCounter)
        PassengerList(PassengerCounter) = unr
    End Sub

    Public Sub RemovePassenger(ByVal unr As Integer)
        PassengerCounter = RemoveFromList(PassengerList, PassengerCounter, unr)
    End Sub

    Public Sub AddTransport(ByVal unr As Integer)
        ' This uses the same append rule as AddSF, keeping TransportList at TransportCounter + 1
        ' slots.
        TransportCounter += 1
        ReDim Preserve TransportList(TransportCounter)
        TransportList(TransportCounter) = unr
    End Sub

    Public Sub RemoveTransport(ByVal unr As Integer)
        TransportCounter = RemoveFromList(TransportList, TransportCounter, unr)
    End Sub

    ''' <summary>Takes the first entry equal to nr out of list(0..counter); returns the new counter.</summary>
    Friend Shared Function RemoveFromList(ByRef list() As Integer, ByVal counter As Integer, ByVal nr As Integer) As Integer
        ' The loop scans 0 To counter and removes only the first match. For example, with list {4,
        ' 7, 9}, counter 2 and nr 7, the 9 moves into slot 1, the counter becomes 1 and the array
        ' is cut to {4, 9}. If nr is absent, both list and counter come back unchanged.
        For i As Integer = 0 To counter
            If list(i) = nr Then
                For j As Integer = i To counter - 1
                    list(j) = list(j + 1)
                Next
                counter -= 1
                ' When the only entry is removed, the counter becomes -1 and the array keeps its
                ' single slot, matching the one-slot start of the list fields.
                If counter > -1 Then ReDim Preserve list(counter)
                Exit For
            End If
        Next
        Return counter
    End Function

    ''' <summary>Logs what the unit received or lost this turn: a type (1-4 reinforcement and supply kinds, 2xx/6xx events) and three data values.</summary>
    Public Sub AddLog(ByVal ltype As Integer, ByVal data1 As Integer, ByVal data2 As Integer, ByVal data3 As Integer)
        ' All four arrays are resized to the same bound before any of them is written, which keeps
        ' them the same length. Each call copies all four arrays, so the cost grows with the size
        ' of the log.
        LogCounter += 1
        ReDim Preserve LogType(LogCounter)
        ReDim Preserve LogData1(LogCounter)
        ReDim Preserve LogData2(LogCounter)
        ReDim Preserve LogData3(LogCounter)
        LogType(LogCounter) = ltype
        LogData1(LogCounter) = data1
        LogData2(LogCounter) = data2
        LogData3(LogCounter) = data3
    End Sub

    Public Sub LoadSprites()
    End Sub

    Public Sub Kill()
    End Sub

#Region "Serialization"
    ''' <summary>
    ''' Each field is written under its own name as key. The protected constructor reads the same
    ''' keys back, so a field added to one of them needs the same key and type in the other; the
    ''' runtime fields are deliberately absent.
    ''' </summary>
    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("Name", Name)
        info.AddValue("Regime", Regime)
        info.AddValue("X", X)
        info.AddValue("Y", Y)
        info.AddValue("Map", Map)
        info.AddValue("Historical", Historical)
        info.AddValue("HistoricalSubPart", HistoricalSubPart)
        info.AddValue("PreDef", PreDef)
        info.AddValue("HQ", HQ)
        info.AddValue("IsHQ", IsHQ)
        info.AddValue("IsVirtual", IsVirtual)
        ' LibId, items and lisInstructions are written as objects, so the BinaryFormatter requires
        ' their types to be serialisable as well.
        info.AddValue("LibId", LibId)
        info.AddValue("Red", Red)
        info.AddValue("Green", Green)
        info.AddValue("Blue", Blue)
        info.AddValue("SFCount", SFCount)
        ' Arrays are written whole, spare slots included, so each counter and its array come back
        ' exactly as they were paired when saved.
        info.AddValue("SFList", SFList)
        info.AddValue("OnBoard", OnBoard)
        info.AddValue("attachedTo", attachedTo)
        info.AddValue("TransportCounter", TransportCounter)
        info.AddValue("TransportList", TransportList)
        info.AddValue("PassengerCounter", PassengerCounter)
        info.AddValue("PassengerList", PassengerList)
        info.AddValue("LogCounter", LogCounter)
        info.AddValue("LogType", LogType)
        info.AddValue("LogData1", LogData1)
        info.AddValue("LogData2", LogData2)
        info.AddValue("LogData3", LogData3)
        info.AddValue("Supply", Supply)
        info.AddValue("Fuel", Fuel)
        info.AddValue("SupplyConsume", SupplyConsume)
        info.AddValue("SupplyIn", SupplyIn)
        info.AddValue("SupplyInReq", SupplyInReq)
        info.AddValue("SupplyReq", SupplyReq)
        info.AddValue("SupplyOut", SupplyOut)
        info.AddValue("SupplyLost", SupplyLost)
        info.AddValue("supplyBaseSupplyIn", supplyBaseSupplyIn)
        info.AddValue("supplyBaseFuelIn", supplyBaseFuelIn)
        info.AddValue("FuelRequested", FuelRequested)
        info.AddValue("FuelReceived", FuelReceived)
        info.AddValue("FuelUsedMove", FuelUsedMove)
        info.AddValue("Reserve", Reserve)
        info.AddValue("StockpileCurrent", StockpileCurrent)
        info.AddValue("LastSupplyPercent", LastSupplyPercent)
        info.AddValue("LastAP", LastAP)
        info.AddValue("supplyX", supplyX)
        info.AddValue("supplyY", supplyY)
        info.AddValue("items", items)
        info.AddValue("lisInstructions", lisInstructions)
        info.AddValue("SOReplacementPercent", SOReplacementPercent)
        info.AddValue("SOSupReqPercent", SOSupReqPercent)
        info.AddValue("SODefendPercent", SODefendPercent)
        info.AddValue("SOInterceptRdnStop", SOInterceptRdnStop)
        info.AddValue("SOInterceptFire", SOInterceptFire)
        info.AddValue("DidMove", DidMove)
        info.AddValue("DidAttack", DidAttack)
        info.AddValue("DidHQ", DidHQ)
        info.AddValue("UnitIsGiven", UnitIsGiven)
        info.AddValue("Identified", Identified)
        info.AddValue("Spotted", Spotted)
        info.AddValue("AirCap", AirCap)
        info.AddValue("LandCap", LandCap)
        info.AddValue("NavyCap", NavyCap)
        info.AddValue("moveMode", moveMode)
        info.AddValue("apReserve", apReserve)
        info.AddValue("autoMoveX", autoMoveX)
        info.AddValue("autoMoveY", autoMoveY)
        info.AddValue("FreeCombatX", FreeCombatX)
        info.AddValue("FreeCombatY", FreeCombatY)
        info.AddValue("FreeCombatMap", FreeCombatMap)
        info.AddValue("offensiveCombat", offensiveCombat)
        info.AddValue("defensiveCombat", defensiveCombat)
        info.AddValue("MoveAPSpent", MoveAPSpent)
        info.AddValue("SetAPToZero", SetAPToZero)
        info.AddValue("StartPower", StartPower)
        info.AddValue("uncertaintyRolls", uncertaintyRolls)
        info.AddValue("uncertaintyRollsCount", uncertaintyRollsCount)
        info.AddValue("OldX", OldX)
        info.AddValue("OldY", OldY)
        info.AddValue("AIid", AIid)
        info.AddValue("AIGroup", AIGroup)
        info.AddValue("AIDefend", AIDefend)
        info.AddValue("AIAttack", AIAttack)
        info.AddValue("AIFallback", AIFallback)
        info.AddValue("AIFollowup", AIFollowup)
        info.AddValue("AIAttackStyle", AIAttackStyle)
        info.AddValue("AILeftFlank", AILeftFlank)
        info.AddValue("AIRightFlank", AIRightFlank)
        info.AddValue("AIBottleneck", AIBottleneck)
        info.AddValue("AIUnitGoal", AIUnitGoal)
        info.AddValue("FinalX", FinalX)
        info.AddValue("FinalY", FinalY)
        info.AddValue("TempCategory", TempCategory)
        info.AddValue("TempX", TempX)
        info.AddValue("TempY", TempY)
        info.AddValue("TempGroup", TempGroup)
        info.AddValue("TempSlot", TempSlot)
        info.AddValue("TempType", TempType)
        info.AddValue("TempTypeRoad", TempTypeRoad)
        info.AddValue("TempOwner", TempOwner)
        info.AddValue("TempCapHQ", TempCapHQ)
        info.AddValue("TempCapType", TempCapType)
        info.AddValue("TempTheater", TempTheater)
        info.AddValue("TempEncircled", TempEncircled)
        info.AddValue("TempArtDam", TempArtDam)
        info.AddValue("TempUnitPower", TempUnitPower)
        info.AddValue("TempUnitPowerAbs", TempUnitPowerAbs)
        info.AddValue("TempCategory2", TempCategory2)
        info.AddValue("TempLisItemPercentage", TempLisItemPercentage)
        info.AddValue("TempProtector", TempProtector)
        info.AddValue("TempJustArrivedFromReserve", TempJustArrivedFromReserve)
        info.AddValue("TempCombatImprovePercent", TempCombatImprovePercent)
        info.AddValue("TempTopUnit", TempTopUnit)
        info.AddValue("TempUnitSelectable", TempUnitSelectable)
        info.AddValue("TempStrategic", TempStrategic)
        info.AddValue("TempAttacked", TempAttacked)
        info.AddValue("tempCanAttack", tempCanAttack)
        info.AddValue("TempAIString", TempAIString)
        info.AddValue("tempLisStartHistory", tempLisStartHistory)
    End Sub

    ''' <summary>
    ''' The formatter calls this when loading and when cloning. SerializationInfo getters throw a
    ''' SerializationException for a key that is absent, so data lacking any of these keys cannot be
    ''' read by this constructor as it stands.
    ''' </summary>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Name = info.GetString("Name")
        Regime = info.GetInt32("Regime")
        X = info.GetInt32("X")
        Y = info.GetInt32("Y")
        Map = info.GetInt32("Map")
        Historical = info.GetInt32("Historical")
        HistoricalSubPart = info.GetInt32("HistoricalSubPart")
        PreDef = info.GetInt32("PreDef")
        HQ = info.GetInt32("HQ")
        IsHQ = info.GetBoolean("IsHQ")
        IsVirtual = info.GetBoolean("IsVirtual")
        ' LibId comes back as a new object built from the stream and cast to its stored type, not
        ' as the instance that was saved.
        LibId = DirectCast(info.GetValue("LibId", GetType(LibIdClass)), LibIdClass)
        Red = info.GetInt32("Red")
        Green = info.GetInt32("Green")
        Blue = info.GetInt32("Blue")
        SFCount = info.GetInt32("SFCount")
        ' SFCount and SFList are each taken straight from the stream, and nothing here checks that
        ' the array has SFCount + 1 slots.
        SFList = DirectCast(info.GetValue("SFList", GetType(Integer())), Integer())
        OnBoard = info.GetInt32("OnBoard")
        attachedTo = info.GetInt32("attachedTo")
        TransportCounter = info.GetInt32("TransportCounter")
        TransportList = DirectCast(info.GetValue("TransportList", GetType(Integer())), Integer())
        PassengerCounter = info.GetInt32("PassengerCounter")
        PassengerList = DirectCast(info.GetValue("PassengerList", GetType(Integer())), Integer())
        LogCounter = info.GetInt32("LogCounter")
        LogType = DirectCast(info.GetValue("LogType", GetType(Integer())), Integer())
        LogData1 = DirectCast(info.GetValue("LogData1", GetType(Integer())), Integer())
        LogData2 = DirectCast(info.GetValue("LogData2", GetType(Integer())), Integer())
        LogData3 = DirectCast(info.GetValue("LogData3", GetType(Integer())), Integer())
        Supply = info.GetInt32("Supply")
        Fuel = info.GetInt32("Fuel")
        SupplyConsume = info.GetInt32("SupplyConsume")
        SupplyIn = info.GetInt32("SupplyIn")
        SupplyInReq = info.GetInt32("SupplyInReq")
        SupplyReq = info.GetInt32("SupplyReq")
        SupplyOut = info.GetInt32("SupplyOut")
        SupplyLost = info.GetInt32("SupplyLost")
        supplyBaseSupplyIn = info.GetInt32("supplyBaseSupplyIn")
        supplyBaseFuelIn = info.GetInt32("supplyBaseFuelIn")
        FuelRequested = info.GetInt32("FuelRequested")
        FuelReceived = info.GetInt32("FuelReceived")
        FuelUsedMove = info.GetInt32("FuelUsedMove")
        Reserve = info.GetInt32("Reserve")
        StockpileCurrent = info.GetInt32("StockpileCurrent")
        LastSupplyPercent = info.GetInt32("LastSupplyPercent")
        LastAP = info.GetInt32("LastAP")
        supplyX = info.GetInt32("supplyX")
        supplyY = info.GetInt32("supplyY")
        ' items is restored as Nothing if it was Nothing when saved, so readers of a loaded unit
        ' still have to allow for that.
        items = DirectCast(info.GetValue("items", GetType(ItemList)), ItemList)
        lisInstructions = DirectCast(info.GetValue("lisInstructions", GetType(SimpleList)), SimpleList)
        SOReplacementPercent = info.GetInt32("SOReplacementPercent")
        SOSupReqPercent = info.GetInt32("SOSupReqPercent")
        SODefendPercent = info.GetInt32("SODefendPercent")
        SOInterceptRdnStop = info.GetInt32("SOInterceptRdnStop")
        SOInterceptFire = info.GetInt32("SOInterceptFire")
        DidMove = info.GetBoolean("DidMove")
        DidAttack = info.GetBoolean("DidAttack")
        DidHQ = info.GetBoolean("DidHQ")
        UnitIsGiven = info.GetBoolean("UnitIsGiven")
        Identified = info.GetBoolean("Identified")
        Spotted = info.GetBoolean("Spotted")
        AirCap = info.GetInt32("AirCap")
        LandCap = info.GetInt32("LandCap")
        NavyCap = info.GetInt32("NavyCap")
        moveMode = info.GetInt32("moveMode")
        apReserve = info.GetInt32("apReserve")
        autoMoveX = info.GetInt32("autoMoveX")
        autoMoveY = info.GetInt32("autoMoveY")
        FreeCombatX = info.GetInt32("FreeCombatX")
        FreeCombatY = info.GetInt32("FreeCombatY")
        FreeCombatMap = info.GetInt32("FreeCombatMap")
        offensiveCombat = info.GetInt32("offensiveCombat")
        defensiveCombat = info.GetInt32("defensiveCombat")
        MoveAPSpent = info.GetInt32("MoveAPSpent")
        SetAPToZero = info.GetInt32("SetAPToZero")
        StartPower = info.GetInt32("StartPower")
        uncertaintyRolls = info.GetInt32("uncertaintyRolls")
        uncertaintyRollsCount = info.GetInt32("uncertaintyRollsCount")
        OldX = info.GetInt32("OldX")
        OldY = info.GetInt32("OldY")
        AIid = info.GetInt32("AIid")
        AIGroup = info.GetInt32("AIGroup")
        AIDefend = info.GetInt32("AIDefend")
        AIAttack = info.GetInt32("AIAttack")
        AIFallback = info.GetInt32("AIFallback")
        AIFollowup = info.GetInt32("AIFollowup")
        AIAttackStyle = info.GetInt32("AIAttackStyle")
        AILeftFlank = info.GetInt32("AILeftFlank")
        AIRightFlank = info.GetInt32("AIRightFlank")
        AIBottleneck = info.GetInt32("AIBottleneck")
        AIUnitGoal = info.GetInt32("AIUnitGoal")
        FinalX = info.GetInt32("FinalX")
        FinalY = info.GetInt32("FinalY")
        TempCategory = info.GetInt32("TempCategory")
        TempX = info.GetInt32("TempX")
        TempY = info.GetInt32("TempY")
        TempGroup = info.GetInt32("TempGroup")
        TempSlot = info.GetInt32("TempSlot")
        TempType = info.GetInt32("TempType")
        TempTypeRoad = info.GetInt32("TempTypeRoad")
        TempOwner = info.GetInt32("TempOwner")
        TempCapHQ = info.GetInt32("TempCapHQ")
        TempCapType = info.GetInt32("TempCapType")
        TempTheater = info.GetInt32("TempTheater")
        TempEncircled = info.GetInt32("TempEncircled")
        TempArtDam = info.GetInt32("TempArtDam")
        TempUnitPower = info.GetInt32("TempUnitPower")
        TempUnitPowerAbs = info.GetInt32("TempUnitPowerAbs")
        TempCategory2 = info.GetInt32("TempCategory2")
        TempLisItemPercentage = info.GetInt32("TempLisItemPercentage")
        TempProtector = info.GetBoolean("TempProtector")
        TempJustArrivedFromReserve = info.GetBoolean("TempJustArrivedFromReserve")
        TempCombatImprovePercent = info.GetInt32("TempCombatImprovePercent")
        TempTopUnit = info.GetBoolean("TempTopUnit")
        TempUnitSelectable = info.GetBoolean("TempUnitSelectable")
        TempStrategic = info.GetBoolean("TempStrategic")
        TempAttacked = info.GetBoolean("TempAttacked")
        tempCanAttack = info.GetBoolean("tempCanAttack")
        TempAIString = info.GetString("TempAIString")
        ' This is the last key written by GetObjectData; the runtime fields declared after the
        ' Temp block keep their default of Nothing.
        tempLisStartHistory = info.GetInt32("tempLisStartHistory")
    End Sub

    ''' <summary>
    ''' Clone makes a deep copy by a BinaryFormatter round trip through memory: GetObjectData writes
    ''' the unit and the protected constructor builds the copy. Its arrays, LibId, items and
    ''' lisInstructions are separate copies, so changing them on the clone leaves the original
    ''' untouched, and its runtime fields are Nothing.
    ''' </summary>
    Public Function Clone() As UnitClass
        Dim bf As New BinaryFormatter
        Dim ms As New MemoryStream
        bf.Serialize(ms, Me)
        ' Rewinding to 0 lets Deserialize read from the start of what Serialize just wrote, since
        ' the stream is left positioned at its end.
        ms.Position = 0
        Return DirectCast(bf.Deserialize(ms), UnitClass)
    End Function
#End Region
End Class
