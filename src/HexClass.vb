Imports System.Runtime.Serialization

''' <summary>
''' One hex: terrain, owner, location, the six sides (roads, rivers, bridges; index 0..5), the
''' units standing on it, area codes, hex library variables, supply (LIS) values and the values
''' kept per regime: recon, fog, ZOC, penalties, seen/shroud, damage, supply and power points lost/killed and battle stacks for every regime (0..RegimeCount),
''' and what a regime last saw (LastLT/LastReg/LastSpr) only for regimes 0..RegimeFullCount.
''' </summary>
<Serializable()> Public Class HexClass
    Implements ISerializable

    ''' <summary>
    ''' Holds the state of one map hex and keeps its variable-length lists in step with their
    ''' counters. The per-regime arrays are sized by redimRegime, shrunk by removeregime and indexed
    ''' by regime number, and the three last-seen arrays can cover fewer regimes than the rest. The
    ''' unit, connection and hex library variable lists share one convention: a counter of -1 means
    ''' empty, the arrays keep at least one slot, adds grow by exactly one, and removals go through
    ''' the shared RemoveAt. GetObjectData and the protected constructor write and read every field
    ''' under matching keys, so a new field must be added to both.
    ''' </summary>
    Public Name As String
    Public Regime As Integer
    Public OrigOwner As Integer
    Public LandscapeType As Integer
    Public SpriteNr As Integer
    Public SpecialType As Integer
    Public SpecialSprite As Integer
    Public HeightLevel As Integer
    Public Location As Integer
    Public Location2 As Integer
    Public VP As Integer
    Public CardUponConquest As Integer
    Public MaxRecon As Integer
    Public MaxLos As Integer
    Public DammageToInfra As Integer
    Public FuzzyBlock As Integer
    Public LabelText1 As String
    Public LabelType1 As Integer
    Public LabelText2 As String
    Public LabelType2 As Integer
    Public SmallLabel As String
    Public SmallLabelType As Integer
    ''' <summary>
    ''' Each index is one side, 0..5. The constructor sets every side of RoadType and RiverType to
    ''' -1, while Bridge entries stay False.
    ''' </summary>
    Public RoadType(5) As Integer
    Public RiverType(5) As Integer
    Public Bridge(5) As Boolean
    ''' <summary>
    ''' Ten area codes, indexes 0..9.
    ''' </summary>
    Public AreaCode(9) As Integer
    ''' <summary>
    ''' UnitCounter is the top used index of UnitList, not a count, so a hex with two units has
    ''' UnitCounter = 1. It is -1 when empty, and UnitList still keeps its one slot then.
    ''' </summary>
    Public UnitCounter As Integer
    Public UnitList() As Integer = New Integer(0) {}
    ''' <summary>
    ''' Follows the same top-index convention as UnitCounter, and RemoveConnection keeps the two in
    ''' step.
    ''' </summary>
    Public ConnectionCount As Integer
    Public ConnectionMap() As Integer = New Integer(0) {}
    ''' <summary>
    ''' HexLibVarSlotNr and HexLibVarValue are parallel arrays: entry i of one belongs to entry i of
    ''' the other. Both grow and shrink together, with HexLibVarCounter as their shared top index.
    ''' </summary>
    Public HexLibVarCounter As Integer
    Public HexLibVarSlotNr() As Integer = New Integer(0) {}
    Public HexLibVarValue() As Integer = New Integer(0) {}
    ''' <summary>
    ''' Each LIS array has nine entries, indexes 0..8.
    ''' </summary>
    Public LISpoints(8) As Integer
    Public LIShistory(8) As Integer
    Public LISorganic(8) As Integer
    Public LISorganicPercentage(8) As Integer
    Public LIStotalHistory(8) As Integer
    Public tempOldLISpoints(8) As Integer

    ''' <summary>
    ''' Both counts are top indexes. The per-regime arrays run 0..RegimeCount and
    ''' LastLT/LastReg/LastSpr run 0..RegimeFullCount, once redimRegime has set them.
    ''' </summary>
    Public RegimeCount As Integer
    Public RegimeFullCount As Integer
    Public ReconPts() As Integer = New Integer(0) {}
    Public ZocPts() As Integer = New Integer(0) {}
    Public APPenalty() As Integer = New Integer(0) {}
    Public BattlePenalty() As Integer = New Integer(0) {}
    Public BattleStack() As Integer = New Integer(0) {}
    Public BattleStackArt() As Integer = New Integer(0) {}
    Public BattleStackAir() As Integer = New Integer(0) {}
    Public FogObj() As Integer = New Integer(0) {}
    Public DammagePerRegime() As Integer = New Integer(0) {}
    Public SupplyLost() As Integer = New Integer(0) {}
    Public SupplyKilled() As Integer = New Integer(0) {}
    Public PowerPointsLost() As Integer = New Integer(0) {}
    Public PowerPointsKilled() As Integer = New Integer(0) {}
    Public SeenBy() As Integer = New Integer(0) {}
    Public Shroude() As Integer = New Integer(0) {}
    Public LastLT() As Integer = New Integer(0) {}
    Public LastReg() As Integer = New Integer(0) {}
    Public LastSpr() As Integer = New Integer(0) {}

    Public TempOwner As Integer
    Public TempPowerAbove As Integer
    Public TempPowerMulti As Integer

    ''' <summary>A hex of landscape type 0 with data for regimes 0..tregimes (full data for 0..tfull).</summary>
    Public Sub New(ByVal hardcoded As Integer, ByVal tregimes As Integer, ByVal tfull As Integer)
        ' A value of -1 marks the owner, location, card and counter fields as unset, and an empty
        ' string marks the labels as unset.
        Name = ""
        Regime = -1
        OrigOwner = -1
        Location = -1
        Location2 = -1
        CardUponConquest = -1
        LabelText1 = ""
        LabelText2 = ""
        SmallLabel = ""
        UnitCounter = -1
        ConnectionCount = -1
        HexLibVarCounter = -1
        For i As Integer = 0 To 5
            RoadType(i) = -1
            RiverType(i) = -1
        Next
        TempOwner = -1
        ' Called last, so it sets RegimeCount and RegimeFullCount and sizes every per-regime array
        ' from the one-slot defaults.
        redimRegime(tregimes, tfull)
    End Sub

    ''' <summary>Sizes the per-regime arrays to regimes 0..tregimes and the last-seen arrays to 0..tfull, keeping what is there.</summary>
    Public Sub redimRegime(ByVal tregimes As Integer, ByVal tfull As Integer)
        ' Math.Max keeps at least one slot in each array even for a negative argument, while
        ' RegimeCount and RegimeFullCount below still store the arguments as given.
        Dim r As Integer = Math.Max(tregimes, 0)
        Dim f As Integer = Math.Max(tfull, 0)
        ' ReDim Preserve keeps existing values up to the new bound, fills new slots with 0 and
        ' drops slots above the bound when shrinking.
        ReDim Preserve ReconPts(r)
        ReDim Preserve ZocPts(r)
        ReDim Preserve APPenalty(r)
        ReDim Preserve BattlePenalty(r)
        ReDim Preserve BattleStack(r)
        ReDim Preserve BattleStackArt(r)
        ReDim Preserve BattleStackAir(r)
        ReDim Preserve FogObj(r)
        ReDim Preserve DammagePerRegime(r)
        ReDim Preserve SupplyLost(r)
        ReDim Preserve SupplyKilled(r)
        ReDim Preserve PowerPointsLost(r)
        ReDim Preserve PowerPointsKilled(r)
        ReDim Preserve SeenBy(r)
        ReDim Preserve Shroude(r)
        ' The old bound must be read before the resize so that only new slots are marked -1. For
        ' example, with an old bound of 2 and f = 4, slots 3 and 4 become -1 and slots 0..2 keep
        ' their values; when shrinking, oldF + 1 exceeds f and the loop does nothing.
        Dim oldF As Integer = LastLT.GetUpperBound(0)
        ReDim Preserve LastLT(f)
        ReDim Preserve LastReg(f)
        ReDim Preserve LastSpr(f)
        For i As Integer = oldF + 1 To f
            LastLT(i) = -1
            LastReg(i) = -1
            LastSpr(i) = -1
        Next
        RegimeCount = tregimes
        RegimeFullCount = tfull
    End Sub

    ''' <summary>Adds data for regime regnr (= RegimeCount + 1); full says whether it keeps last-seen data.</summary>
    Public Sub UNUSED_addnewregime(ByVal regnr As Integer, ByVal full As Boolean, ByVal noRedimNecc As Boolean)
        ' With full, the last-seen arrays also grow to regnr; otherwise they keep their current
        ' size. For example, with RegimeCount 3 and RegimeFullCount 3, adding regime 4 without
        ' full sizes the per-regime arrays 0..4 and leaves the last-seen arrays at 0..3.
        If full Then redimRegime(regnr, regnr) Else redimRegime(regnr, RegimeFullCount)
    End Sub

    ''' <summary>Drops the data of regime nr; the regimes above move down one.</summary>
    Public Sub removeregime(ByVal full As Boolean, ByVal nr As Integer)
        ' Each array shifts down separately, so regime numbers stay aligned across arrays. With
        ' regimes 0..3, removing 1 moves the old data of 2 and 3 to indexes 1 and 2, and
        ' RegimeCount goes from 3 to 2.
        RemoveAt(ReconPts, nr)
        RemoveAt(ZocPts, nr)
        RemoveAt(APPenalty, nr)
        RemoveAt(BattlePenalty, nr)
        RemoveAt(BattleStack, nr)
        RemoveAt(BattleStackArt, nr)
        RemoveAt(BattleStackAir, nr)
        RemoveAt(FogObj, nr)
        RemoveAt(DammagePerRegime, nr)
        RemoveAt(SupplyLost, nr)
        RemoveAt(SupplyKilled, nr)
        RemoveAt(PowerPointsLost, nr)
        RemoveAt(PowerPointsKilled, nr)
        RemoveAt(SeenBy, nr)
        RemoveAt(Shroude, nr)
        RegimeCount -= 1
        ' The last-seen arrays shrink only when the caller asks for it and the removed regime lies
        ' within their range. A regime above RegimeFullCount has no last-seen entry to take out.
        If full And nr <= RegimeFullCount Then
            RemoveAt(LastLT, nr)
            RemoveAt(LastReg, nr)
            RemoveAt(LastSpr, nr)
            RegimeFullCount -= 1
        End If
    End Sub

    ''' <summary>Takes entry nr out of list; the entries above move down one (a last entry is reset instead).</summary>
    Friend Shared Sub RemoveAt(Of T)(ByRef list() As T, ByVal nr As Integer)
        ' The shift runs from nr up to the old top, then the array is cut by one. For example, {5,
        ' 7, 9} with nr = 1 becomes {5, 9}. An nr beyond the top changes nothing.
        Dim n As Integer = list.GetUpperBound(0)
        If nr > n Then Exit Sub
        For i As Integer = nr To n - 1
            list(i) = list(i + 1)
        Next
        ' An array is never resized to zero slots. A single remaining entry is reset to the
        ' default value (0 for Integer) instead, which matches the one-slot empty lists.
        If n > 0 Then ReDim Preserve list(n - 1) Else list(0) = Nothing
    End Sub

    ''' <summary>Last-seen data exists only for regimes 0..RegimeFullCount: others read -1 and their writes are dropped.</summary>
    Public Function get_LastReg(ByVal regnr As Integer) As Integer
        ' Reading -1 for regimes outside the last-seen range matches the -1 that redimRegime puts
        ' into newly added slots, so a missing entry and a never-set entry look the same.
        If regnr > RegimeFullCount Then Return -1
        Return LastReg(regnr)
    End Function

    Public Sub set_LastReg(ByVal regnr As Integer, ByVal value As Integer)
        ' The setters check the real array bound instead of RegimeFullCount, so a write just past
        ' the array is dropped rather than raising an error.
        If regnr <= LastReg.GetUpperBound(0) Then LastReg(regnr) = value
    End Sub

    Public Sub set_LastLT(ByVal regnr As Integer, ByVal value As Integer)
        If regnr <= LastLT.GetUpperBound(0) Then LastLT(regnr) = value
    End Sub

    Public Sub set_LastSpr(ByVal regnr As Integer, ByVal value As Integer)
        If regnr <= LastSpr.GetUpperBound(0) Then LastSpr(regnr) = value
    End Sub

    Public Sub AddUnitToList(ByVal unr As Integer)
        ' The counter is raised first and the array grows to match it. From empty (-1), the
        ' counter goes to 0, UnitList is sized 0..0 and the unit goes in slot 0.
        UnitCounter += 1
        ReDim Preserve UnitList(UnitCounter)
        UnitList(UnitCounter) = unr
    End Sub

    Public Sub RemoveUnitFromList(ByVal unr As Integer)
        ' The new top index comes back from UnitClass.RemoveFromList, which is handed the list,
        ' the current counter and the unit number.
        UnitCounter = UnitClass.RemoveFromList(UnitList, UnitCounter, unr)
    End Sub

    Public Sub RemoveConnection(ByVal nr As Integer)
        RemoveAt(ConnectionMap, nr)
        ' The counter drops after the shift so that it again names the top used index of the
        ' shortened map.
        ConnectionCount -= 1
    End Sub

    Public Sub AddHexLibVar(ByVal libvarSlot As Integer, ByVal value As Integer)
        ' Both parallel arrays are resized to the same new top index before the pair is written,
        ' which keeps slot and value aligned.
        HexLibVarCounter += 1
        ReDim Preserve HexLibVarSlotNr(HexLibVarCounter)
        ReDim Preserve HexLibVarValue(HexLibVarCounter)
        HexLibVarSlotNr(HexLibVarCounter) = libvarSlot
        HexLibVarValue(HexLibVarCounter) = value
    End Sub

    Public Sub RemoveHexLibVar(ByVal nr As Integer)
        ' Both arrays must lose the same index, or every later slot would pair with the wrong
        ' value.
        RemoveAt(HexLibVarSlotNr, nr)
        RemoveAt(HexLibVarValue, nr)
        HexLibVarCounter -= 1
    End Sub

    ''' <summary>The hex's value of library variable libvarSlot; the variable's own value when the hex has none.</summary>
    Public Function GetHexLibVarValue(ByVal libvarSlot As Integer) As Integer
        ' When HexLibVarCounter is -1 the loop runs zero times, so a hex with no entries falls
        ' straight through. If a slot appears twice, the first match wins.
        For i As Integer = 0 To HexLibVarCounter
            If HexLibVarSlotNr(i) = libvarSlot Then Return HexLibVarValue(i)
        Next
        ' Falls back to the value held by TGame.Data.LibVarObj for that slot, so hexes without
        ' their own entry share one value.
        Return TGame.Data.LibVarObj(libvarSlot).value
    End Function

    Public Sub SetHexLibVarValue(ByVal libvarSlot As Integer, ByVal value As Integer)
        ' Only the first matching entry is updated. When no entry exists, one is appended, so
        ' later calls to GetHexLibVarValue find it in the hex.
        For i As Integer = 0 To HexLibVarCounter
            If HexLibVarSlotNr(i) = libvarSlot Then HexLibVarValue(i) = value : Exit Sub
        Next
        AddHexLibVar(libvarSlot, value)
    End Sub

#Region "Serialization"
    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        ' Each key string here must match the one read in the protected constructor. The two
        ' methods are kept in the same field order to make that easy to check.
        info.AddValue("Name", Name)
        info.AddValue("Regime", Regime)
        info.AddValue("OrigOwner", OrigOwner)
        info.AddValue("LandscapeType", LandscapeType)
        info.AddValue("SpriteNr", SpriteNr)
        info.AddValue("SpecialType", SpecialType)
        info.AddValue("SpecialSprite", SpecialSprite)
        info.AddValue("HeightLevel", HeightLevel)
        info.AddValue("Location", Location)
        info.AddValue("Location2", Location2)
        info.AddValue("VP", VP)
        info.AddValue("CardUponConquest", CardUponConquest)
        info.AddValue("MaxRecon", MaxRecon)
        info.AddValue("MaxLos", MaxLos)
        info.AddValue("DammageToInfra", DammageToInfra)
        info.AddValue("FuzzyBlock", FuzzyBlock)
        info.AddValue("LabelText1", LabelText1)
        info.AddValue("LabelType1", LabelType1)
        info.AddValue("LabelText2", LabelText2)
        info.AddValue("LabelType2", LabelType2)
        info.AddValue("SmallLabel", SmallLabel)
        info.AddValue("SmallLabelType", SmallLabelType)
        ' Arrays are stored whole, at their current length, including the spare slot of an empty
        ' list.
        info.AddValue("RoadType", RoadType)
        info.AddValue("RiverType", RiverType)
        info.AddValue("Bridge", Bridge)
        info.AddValue("AreaCode", AreaCode)
        info.AddValue("UnitCounter", UnitCounter)
        info.AddValue("UnitList", UnitList)
        info.AddValue("ConnectionCount", ConnectionCount)
        info.AddValue("ConnectionMap", ConnectionMap)
        info.AddValue("HexLibVarCounter", HexLibVarCounter)
        info.AddValue("HexLibVarSlotNr", HexLibVarSlotNr)
        info.AddValue("HexLibVarValue", HexLibVarValue)
        info.AddValue("LISpoints", LISpoints)
        info.AddValue("LIShistory", LIShistory)
        info.AddValue("LISorganic", LISorganic)
        info.AddValue("LISorganicPercentage", LISorganicPercentage)
        info.AddValue("LIStotalHistory", LIStotalHistory)
        info.AddValue("tempOldLISpoints", tempOldLISpoints)
        ' The counts are stored beside their arrays, and the constructor reads both back as they
        ' are, so a stream where they disagree is not corrected.
        info.AddValue("RegimeCount", RegimeCount)
        info.AddValue("RegimeFullCount", RegimeFullCount)
        info.AddValue("ReconPts", ReconPts)
        info.AddValue("ZocPts", ZocPts)
        info.AddValue("APPenalty", APPenalty)
        info.AddValue("BattlePenalty", BattlePenalty)
        info.AddValue("BattleStack", BattleStack)
        info.AddValue("BattleStackArt", BattleStackArt)
        info.AddValue("BattleStackAir", BattleStackAir)
        info.AddValue("FogObj", FogObj)
        info.AddValue("DammagePerRegime", DammagePerRegime)
        info.AddValue("SupplyLost", SupplyLost)
        info.AddValue("SupplyKilled", SupplyKilled)
        info.AddValue("PowerPointsLost", PowerPointsLost)
        info.AddValue("PowerPointsKilled", PowerPointsKilled)
        info.AddValue("SeenBy", SeenBy)
        info.AddValue("Shroude", Shroude)
        info.AddValue("LastLT", LastLT)
        info.AddValue("LastReg", LastReg)
        info.AddValue("LastSpr", LastSpr)
        info.AddValue("TempOwner", TempOwner)
        info.AddValue("TempPowerAbove", TempPowerAbove)
        info.AddValue("TempPowerMulti", TempPowerMulti)
    End Sub

    ''' <summary>
    ''' The serialization formatter calls this constructor. GetString, GetInt32 and GetValue raise
    ''' SerializationException when a key is missing, so a stream lacking any of these fields cannot
    ''' be loaded.
    ''' </summary>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Name = info.GetString("Name")
        Regime = info.GetInt32("Regime")
        OrigOwner = info.GetInt32("OrigOwner")
        LandscapeType = info.GetInt32("LandscapeType")
        SpriteNr = info.GetInt32("SpriteNr")
        SpecialType = info.GetInt32("SpecialType")
        SpecialSprite = info.GetInt32("SpecialSprite")
        HeightLevel = info.GetInt32("HeightLevel")
        Location = info.GetInt32("Location")
        Location2 = info.GetInt32("Location2")
        VP = info.GetInt32("VP")
        CardUponConquest = info.GetInt32("CardUponConquest")
        MaxRecon = info.GetInt32("MaxRecon")
        MaxLos = info.GetInt32("MaxLos")
        DammageToInfra = info.GetInt32("DammageToInfra")
        FuzzyBlock = info.GetInt32("FuzzyBlock")
        LabelText1 = info.GetString("LabelText1")
        LabelType1 = info.GetInt32("LabelType1")
        LabelText2 = info.GetString("LabelText2")
        LabelType2 = info.GetInt32("LabelType2")
        SmallLabel = info.GetString("SmallLabel")
        SmallLabelType = info.GetInt32("SmallLabelType")
        ' Each array is replaced by the deserialized one, so its length comes from the stream and
        ' not from the size in the field declaration.
        RoadType = DirectCast(info.GetValue("RoadType", GetType(Integer())), Integer())
        RiverType = DirectCast(info.GetValue("RiverType", GetType(Integer())), Integer())
        Bridge = DirectCast(info.GetValue("Bridge", GetType(Boolean())), Boolean())
        AreaCode = DirectCast(info.GetValue("AreaCode", GetType(Integer())), Integer())
        UnitCounter = info.GetInt32("UnitCounter")
        UnitList = DirectCast(info.GetValue("UnitList", GetType(Integer())), Integer())
        ConnectionCount = info.GetInt32("ConnectionCount")
        ConnectionMap = DirectCast(info.GetValue("ConnectionMap", GetType(Integer())), Integer())
        HexLibVarCounter = info.GetInt32("HexLibVarCounter")
        HexLibVarSlotNr = DirectCast(info.GetValue("HexLibVarSlotNr", GetType(Integer())), Integer())
        HexLibVarValue = DirectCast(info.GetValue("HexLibVarValue", GetType(Integer())), Integer())
        LISpoints = DirectCast(info.GetValue("LISpoints", GetType(Integer())), Integer())
        LIShistory = DirectCast(info.GetValue("LIShistory", GetType(Integer())), Integer())
        LISorganic = DirectCast(info.GetValue("LISorganic", GetType(Integer())), Integer())
        LISorganicPercentage = DirectCast(info.GetValue("LISorganicPercentage", GetType(Integer())), Integer())
        LIStotalHistory = DirectCast(info.GetValue("LIStotalHistory", GetType(Integer())), Integer())
        tempOldLISpoints = DirectCast(info.GetValue("tempOldLISpoints", GetType(Integer())), Integer())
        RegimeCount = info.GetInt32("RegimeCount")
        RegimeFullCount = info.GetInt32("RegimeFullCount")
        ' The per-regime arrays are not resized to RegimeCount here; redimRegime has to be called
        ' separately if the loaded sizes need changing.
        ReconPts = DirectCast(info.GetValue("ReconPts", GetType(Integer())), Integer())
        ZocPts = DirectCast(info.GetValue("ZocPts", GetType(Integer())), Integer())
        APPenalty = DirectCast(info.GetValue("APPenalty", GetType(Integer())), Integer())
        BattlePenalty = DirectCast(info.GetValue("BattlePenalty", GetType(Integer())), Integer())
        BattleStack = DirectCast(info.GetValue("BattleStack", GetType(Integer())), Integer())
        BattleStackArt = DirectCast(info.GetValue("BattleStackArt", GetType(Integer())), Integer())
        BattleStackAir = DirectCast(info.GetValue("BattleStackAir", GetType(Integer())), Integer())
        FogObj = DirectCast(info.GetValue("FogObj", GetType(Integer())), Integer())
        DammagePerRegime = DirectCast(info.GetValue("DammagePerRegime", GetType(Integer())), Integer())
        SupplyLost = DirectCast(info.GetValue("SupplyLost", GetType(Integer())), Integer())
        SupplyKilled = DirectCast(info.GetValue("SupplyKilled", GetType(Integer())), Integer())
        PowerPointsLost = DirectCast(info.GetValue("PowerPointsLost", GetType(Integer())), Integer())
        PowerPointsKilled = DirectCast(info.GetValue("PowerPointsKilled", GetType(Integer())), Integer())
        SeenBy = DirectCast(info.GetValue("SeenBy", GetType(Integer())), Integer())
        Shroude = DirectCast(info.GetValue("Shroude", GetType(Integer())), Integer())
        LastLT = DirectCast(info.GetValue("LastLT", GetType(Integer())), Integer())
        LastReg = DirectCast(info.GetValue("LastReg", GetType(Integer())), Integer())
        LastSpr = DirectCast(info.GetValue("LastSpr", GetType(Integer())), Integer())
        ' TempOwner, TempPowerAbove and TempPowerMulti are restored like the other fields, so
        ' their saved values carry over after loading.
        TempOwner = info.GetInt32("TempOwner")
        TempPowerAbove = info.GetInt32("TempPowerAbove")
        TempPowerMulti = info.GetInt32("TempPowerMulti")
    End Sub

#End Region
End Class
