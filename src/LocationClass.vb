Imports System.Runtime.Serialization

''' <summary>
''' A location on the map (town, airfield, port...): its type, production slots (0..3), stocks of
''' supply and fuel with the turn's flows, structural points and a log of what it handled.
''' </summary>
<Serializable()> Public Class LocationClass
    Implements ISerializable

    Public Name As String
    Public ID As Integer
    Public Type As Integer
    Public X As Integer
    Public Y As Integer
    Public Map As Integer
    Public LocSlot As Integer
    Public HQ As Integer
    Public People As Integer
    Public isAirfield As Boolean
    Public StructuralPts As Integer
    Public startTurnStructuralPts As Integer
    ''' <summary>
    ''' Four production slots, 0 to 3; the constructor marks each one -1. ProdPercent,
    ''' ProdPointRemainder and TempProdPredict share the same slot index.
    ''' </summary>
    Public Production(3) As Integer
    Public ProdPercent(3) As Integer
    Public ProdPointRemainder(3) As Integer
    Public TempProdPredict(3) As Integer
    ''' <summary>
    ''' Not created by the constructor, so it stays Nothing until it is assigned. It is serialized
    ''' as it stands.
    ''' </summary>
    Public items As ItemList
    Public supplyBaseMode As Integer
    Public supplyBaseFixed As Integer
    Public supply As Integer
    Public supplyIn As Integer
    Public supplyReq As Integer
    Public supplyOutUnits As Integer
    Public supplyOutBases As Integer
    Public supplyEvacuated As Integer
    Public supplyDestroyed As Integer
    Public supplyExcess As Integer
    Public fuel As Integer
    Public fuelIn As Integer
    Public fuelReq As Integer
    Public fuelOutUnits As Integer
    Public fuelOutBases As Integer
    Public fuelEvacuated As Integer
    Public fuelDestroyed As Integer
    Public fuelExcess As Integer
    ''' <summary>
    ''' LogCounter is the index of the last log entry, with -1 meaning no entries. The four log
    ''' arrays start with one unused element.
    ''' </summary>
    Public LogCounter As Integer
    ''' <summary>
    ''' LogType, LogData1, LogData2 and LogData3 are parallel: entry i of each array belongs to the
    ''' same log record.
    ''' </summary>
    Public LogType() As Integer = New Integer(0) {}
    Public LogData1() As Integer = New Integer(0) {}
    Public LogData2() As Integer = New Integer(0) {}
    Public LogData3() As Integer = New Integer(0) {}
    ''' <summary>
    ''' None of the four runtime lists is written by GetObjectData or read when loading, so they are
    ''' Nothing after deserialization until they are rebuilt.
    ''' </summary>
    Public tempLIS As SimpleList ' runtime
    Public tempLISfreeAP As SimpleList ' runtime
    Public tempRequestItems As SimpleList ' runtime
    Public tempHandledItems As SimpleList ' runtime

    ''' <summary>
    ''' Name starts empty, and ID, Type, HQ, People and all four production slots start at -1.
    ''' LogCounter = -1 marks the log as empty while the arrays keep their single element.
    ''' </summary>
    Public Sub New(ByVal hardcoded As Integer)
        Name = ""
        ID = -1
        Type = -1
        HQ = -1
        People = -1
        For i As Integer = 0 To 3
            Production(i) = -1
        Next
        LogCounter = -1
    End Sub

    ''' <summary>
    ''' Appends one record and grows all four arrays to LogCounter + 1 so they stay the same length.
    ''' From an empty log, LogCounter goes from -1 to 0, the arrays stay at size 1, and the record
    ''' lands at index 0. The next call resizes them to 2. Each call copies all four arrays, so the
    ''' cost grows with the length of the log.
    ''' </summary>
    Public Sub AddLog(ByVal ltype As Integer, ByVal data1 As Integer, ByVal data2 As Integer, ByVal data3 As Integer)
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
    ''' Every stored field is written under its own name, including the log arrays and counter. The
    ''' runtime lists are left out on purpose.
    ''' </summary>
    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("Name", Name)
        info.AddValue("ID", ID)
        info.AddValue("Type", Type)
        info.AddValue("X", X)
        info.AddValue("Y", Y)
        info.AddValue("Map", Map)
        info.AddValue("LocSlot", LocSlot)
        info.AddValue("HQ", HQ)
        info.AddValue("People", People)
        info.AddValue("isAirfield", isAirfield)
        info.AddValue("StructuralPts", StructuralPts)
        info.AddValue("startTurnStructuralPts", startTurnStructuralPts)
        info.AddValue("Production", Production)
        info.AddValue("ProdPercent", ProdPercent)
        info.AddValue("ProdPointRemainder", ProdPointRemainder)
        info.AddValue("TempProdPredict", TempProdPredict)
        info.AddValue("items", items)
        info.AddValue("supplyBaseMode", supplyBaseMode)
        info.AddValue("supplyBaseFixed", supplyBaseFixed)
        info.AddValue("supply", supply)
        info.AddValue("supplyIn", supplyIn)
        info.AddValue("supplyReq", supplyReq)
        info.AddValue("supplyOutUnits", supplyOutUnits)
        info.AddValue("supplyOutBases", supplyOutBases)
        info.AddValue("supplyEvacuated", supplyEvacuated)
        info.AddValue("supplyDestroyed", supplyDestroyed)
        info.AddValue("supplyExcess", supplyExcess)
        info.AddValue("fuel", fuel)
        info.AddValue("fuelIn", fuelIn)
        info.AddValue("fuelReq", fuelReq)
        info.AddValue("fuelOutUnits", fuelOutUnits)
        info.AddValue("fuelOutBases", fuelOutBases)
        info.AddValue("fuelEvacuated", fuelEvacuated)
        info.AddValue("fuelDestroyed", fuelDestroyed)
        info.AddValue("fuelExcess", fuelExcess)
        info.AddValue("LogCounter", LogCounter)
        info.AddValue("LogType", LogType)
        info.AddValue("LogData1", LogData1)
        info.AddValue("LogData2", LogData2)
        info.AddValue("LogData3", LogData3)
    End Sub

    ''' <summary>
    ''' The stored arrays replace the defaults, so their lengths come from the saved data.
    ''' LogCounter is read on its own, so it stays consistent with the arrays only if they were
    ''' saved together.
    ''' </summary>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Name = info.GetString("Name")
        ID = info.GetInt32("ID")
        Type = info.GetInt32("Type")
        X = info.GetInt32("X")
        Y = info.GetInt32("Y")
        Map = info.GetInt32("Map")
        LocSlot = info.GetInt32("LocSlot")
        HQ = info.GetInt32("HQ")
        People = info.GetInt32("People")
        isAirfield = info.GetBoolean("isAirfield")
        StructuralPts = info.GetInt32("StructuralPts")
        startTurnStructuralPts = info.GetInt32("startTurnStructuralPts")
        Production = DirectCast(info.GetValue("Production", GetType(Integer())), Integer())
        ProdPercent = DirectCast(info.GetValue("ProdPercent", GetType(Integer())), Integer())
        ProdPointRemainder = DirectCast(info.GetValue("ProdPointRemainder", GetType(Integer())), Integer())
        TempProdPredict = DirectCast(info.GetValue("TempProdPredict", GetType(Integer())), Integer())
        ' Rebuilds the stored ItemList as a nested object; it comes back as Nothing if it was
        ' saved as Nothing.
        items = DirectCast(info.GetValue("items", GetType(ItemList)), ItemList)
        supplyBaseMode = info.GetInt32("supplyBaseMode")
        supplyBaseFixed = info.GetInt32("supplyBaseFixed")
        supply = info.GetInt32("supply")
        supplyIn = info.GetInt32("supplyIn")
        supplyReq = info.GetInt32("supplyReq")
        supplyOutUnits = info.GetInt32("supplyOutUnits")
        supplyOutBases = info.GetInt32("supplyOutBases")
        supplyEvacuated = info.GetInt32("supplyEvacuated")
        supplyDestroyed = info.GetInt32("supplyDestroyed")
        supplyExcess = info.GetInt32("supplyExcess")
        fuel = info.GetInt32("fuel")
        fuelIn = info.GetInt32("fuelIn")
        fuelReq = info.GetInt32("fuelReq")
        fuelOutUnits = info.GetInt32("fuelOutUnits")
        fuelOutBases = info.GetInt32("fuelOutBases")
        fuelEvacuated = info.GetInt32("fuelEvacuated")
        fuelDestroyed = info.GetInt32("fuelDestroyed")
        fuelExcess = info.GetInt32("fuelExcess")
        LogCounter = info.GetInt32("LogCounter")
        LogType = DirectCast(info.GetValue("LogType", GetType(Integer())), Integer())
        LogData1 = DirectCast(info.GetValue("LogData1", GetType(Integer())), Integer())
        LogData2 = DirectCast(info.GetValue("LogData2", GetType(Integer())), Integer())
        LogData3 = DirectCast(info.GetValue("LogData3", GetType(Integer())), Integer())
    End Sub

#End Region
End Class
