' Enums of the library variables (LibVarClass.type / .valueType, StringListClass.ColValueType).
Public Class NewEnums
    ''' <summary>
    ''' Members take implicit values counting from 0 in declaration order, so General is 0 and
    ''' SFtype is 11; inserting or reordering a member shifts every later number.
    ''' </summary>
    Public Enum LibVarType
        General
        Hex
        HistoricalUnit
        HistoricalUnitModel
        Officer
        Landscape
        LocationType
        People
        Regime
        River
        Road
        SFtype
    End Enum

    ''' <summary>
    ''' Also numbered implicitly from 0, so Number is 0 and SmallGfxId is 14.
    ''' </summary>
    Public Enum LibVarValueType
        Number
        Text
        RegimeId
        PeopleId
        SFTypeId
        LandscapeId
        LocationTypeId
        RoadId
        RiverId
        HistoricalUnitId
        HistoricalUnitModelId
        OfficerId
        ActionCardId
        EventPicId
        SmallGfxId
    End Enum
End Class
