Imports System.Runtime.Serialization

''' <summary>
''' A library variable: a named value (number, text or the index of a game object) of a library,
''' either generic or, when instanceId is set, bound to one object of its type.
''' </summary>
<Serializable()> Public Class LibVarClass
    Implements ISerializable

    Public name As String
    Public information As String
    Public libId As LibIdClass
    Public instanceId As LibIdClass
    Public type As NewEnums.LibVarType
    Public valueType As NewEnums.LibVarValueType
    Public value As Integer
    Public valueText As String

    ''' <summary>
    ''' Only libId's slot is set here; its id stays -1. instanceId keeps -1/-1 from LibIdClass, so a
    ''' new variable is generic. The three strings start empty rather than Nothing, so GetValue on a
    ''' Text variable returns "".
    ''' </summary>
    Public Sub New(ByVal libSlot As Integer)
        name = ""
        information = ""
        valueText = ""
        libId = New LibIdClass
        libId.libSlot = libSlot
        instanceId = New LibIdClass
    End Sub

    ''' <summary>The value as text: the text itself, the number, or with descriptive set the name of the object an id points at.</summary>
    Public Function GetValue(ByRef tdata As DataClass, ByVal descriptive As Boolean) As String
        ' Text variables return their text whether or not descriptive is set.
        If valueType = NewEnums.LibVarValueType.Text Then Return valueText
        ' Non-descriptive calls and negative values return the plain number. For example, a value
        ' of -1 gives "-1" even for an id type.
        If Not descriptive Or value < 0 Then Return value.ToString
        ' Each case treats value as an index into a DataClass array, with the counter as the last
        ' valid index. With RegimeCounter = 2, a value of 2 returns the regime's name, but a value
        ' of 3 skips the Return and falls through to "3".
        Select Case valueType
            Case NewEnums.LibVarValueType.RegimeId : If value <= tdata.RegimeCounter Then Return tdata.RegimeObj(value).Name
            Case NewEnums.LibVarValueType.PeopleId : If value <= tdata.PeopleCounter Then Return tdata.PeopleObj(value).Name
            Case NewEnums.LibVarValueType.SFTypeId : If value <= tdata.SFTypeCounter Then Return tdata.SFTypeObj(value).Name
            Case NewEnums.LibVarValueType.LandscapeId : If value <= tdata.LandscapeTypeCounter Then Return tdata.LandscapeTypeObj(value).Name
            Case NewEnums.LibVarValueType.RiverId : If value <= tdata.RiverTypeCounter Then Return tdata.RiverTypeObj(value).Name
            Case NewEnums.LibVarValueType.LocationTypeId : If value <= tdata.LocTypeCounter Then Return tdata.LocTypeObj(value).Name
            ' Both historical-unit value types look up the same array and return the unit's name.
            Case NewEnums.LibVarValueType.HistoricalUnitId, NewEnums.LibVarValueType.HistoricalUnitModelId : If value <= tdata.HistoricalUnitCounter Then Return tdata.HistoricalUnitObj(value).Name
            ' Officer ids also index the historical units, but this case returns the commander's
            ' name instead of the unit name.
            Case NewEnums.LibVarValueType.OfficerId : If value <= tdata.HistoricalUnitCounter Then Return tdata.HistoricalUnitObj(value).CommanderName
            Case NewEnums.LibVarValueType.ActionCardId : If value <= tdata.ActionCardCounter Then Return tdata.ActionCardObj(value).Title
            Case NewEnums.LibVarValueType.EventPicId : If value <= tdata.EventPicCounter Then Return tdata.EventPicName(value)
            Case NewEnums.LibVarValueType.SmallGfxId : If value <= tdata.SmallPicCounter Then Return tdata.SmallPicName(value)
        End Select
        ' Reached by value types with no case above and by ids past their counter.
        Return value.ToString
    End Function

#Region "Serialization"
    ''' <summary>
    ''' The two LibIdClass members are stored as nested objects. The enums are read back with
    ''' GetInt32 and then cast.
    ''' </summary>
    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("name", name)
        info.AddValue("information", information)
        info.AddValue("libId", libId)
        info.AddValue("instanceId", instanceId)
        info.AddValue("type", type)
        info.AddValue("valueType", valueType)
        info.AddValue("value", value)
        info.AddValue("valueText", valueText)
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        name = info.GetString("name")
        information = info.GetString("information")
        ' The nested ids are rebuilt through LibIdClass's own deserialization constructor.
        libId = DirectCast(info.GetValue("libId", GetType(LibIdClass)), LibIdClass)
        instanceId = DirectCast(info.GetValue("instanceId", GetType(LibIdClass)), LibIdClass)
        type = CType(info.GetInt32("type"), NewEnums.LibVarType)
        valueType = CType(info.GetInt32("valueType"), NewEnums.LibVarValueType)
        value = info.GetInt32("value")
        valueText = info.GetString("valueText")
    End Sub

#End Region
End Class
