Imports System.IO
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary

''' <summary>An action card: its texts and pictures, what playing it costs and the events it runs.</summary>
<Serializable()> Public Class ActionCardClass
    Implements ISerializable

    Public Title As String
    Public Text As String
    Public MouseOver As String
    Public LibId As LibIdClass
    Public Category As Integer
    Public ColorScheme As Integer
    Public EventPicNr As Integer
    Public AlternateEventPicNr As Integer
    Public SmallGfx As Integer
    Public Nato As Integer
    Public PPCost As Integer
    Public HisVarCostType As Integer
    Public HisVarCostQty As Integer
    Public customCostType As Integer
    Public customCostQty As Integer
    ''' <summary>
    ''' New sets both of these to -1, not 0.
    ''' </summary>
    Public PreExecuteEvent As Integer
    Public ExecuteEvent As Integer
    Public UnitSelect As Boolean
    Public AreaSlot As Integer
    Public AreaValue As Integer
    Public LimitedShow As Integer
    Public quickButton As Integer
    Public quickSmall As Integer
    Public AILabel As Integer
    Public AILabel2 As Integer
    Public aILabel3 As Integer
    ''' <summary>
    ''' These are serialized like every other field, so their values survive a save and a Clone.
    ''' </summary>
    Public TempVar0 As Integer
    Public TempVar1 As Integer

    ''' <summary>
    ''' New sets the picture, graphic, Nato, cost-type, event and AreaSlot fields to -1. The other
    ''' integers stay 0 and UnitSelect stays False. LibId gets a new object, so a new card never has
    ''' it as Nothing.
    ''' </summary>
    Public Sub New()
        Title = "New Card"
        Text = ""
        MouseOver = ""
        LibId = New LibIdClass
        EventPicNr = -1
        AlternateEventPicNr = -1
        SmallGfx = -1
        Nato = -1
        HisVarCostType = -1
        customCostType = -1
        PreExecuteEvent = -1
        ExecuteEvent = -1
        AreaSlot = -1
    End Sub

#Region "Serialization"
    ''' <summary>
    ''' Each field is written under a name key. These keys must match those read in the protected
    ''' constructor exactly, including case, as with "aILabel3". A field added to the class but left
    ''' out here or there is lost on save and on Clone.
    ''' </summary>
    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("Title", Title)
        info.AddValue("Text", Text)
        info.AddValue("MouseOver", MouseOver)
        ' LibId is stored as a nested object, so LibIdClass must itself be serializable for this
        ' call to succeed.
        info.AddValue("LibId", LibId)
        info.AddValue("Category", Category)
        info.AddValue("ColorScheme", ColorScheme)
        info.AddValue("EventPicNr", EventPicNr)
        info.AddValue("AlternateEventPicNr", AlternateEventPicNr)
        info.AddValue("SmallGfx", SmallGfx)
        info.AddValue("Nato", Nato)
        info.AddValue("PPCost", PPCost)
        info.AddValue("HisVarCostType", HisVarCostType)
        info.AddValue("HisVarCostQty", HisVarCostQty)
        info.AddValue("customCostType", customCostType)
        info.AddValue("customCostQty", customCostQty)
        info.AddValue("PreExecuteEvent", PreExecuteEvent)
        info.AddValue("ExecuteEvent", ExecuteEvent)
        info.AddValue("UnitSelect", UnitSelect)
        info.AddValue("AreaSlot", AreaSlot)
        info.AddValue("AreaValue", AreaValue)
        info.AddValue("LimitedShow", LimitedShow)
        info.AddValue("quickButton", quickButton)
        info.AddValue("quickSmall", quickSmall)
        info.AddValue("AILabel", AILabel)
        info.AddValue("AILabel2", AILabel2)
        info.AddValue("aILabel3", aILabel3)
        info.AddValue("TempVar0", TempVar0)
        info.AddValue("TempVar1", TempVar1)
    End Sub

    ''' <summary>
    ''' Each key is read back with the getter for its written type. A key absent from the stored
    ''' data makes SerializationInfo throw, so older data that lacks a newer field cannot be read by
    ''' this constructor.
    ''' </summary>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Title = info.GetString("Title")
        Text = info.GetString("Text")
        MouseOver = info.GetString("MouseOver")
        LibId = DirectCast(info.GetValue("LibId", GetType(LibIdClass)), LibIdClass)
        Category = info.GetInt32("Category")
        ColorScheme = info.GetInt32("ColorScheme")
        EventPicNr = info.GetInt32("EventPicNr")
        AlternateEventPicNr = info.GetInt32("AlternateEventPicNr")
        SmallGfx = info.GetInt32("SmallGfx")
        Nato = info.GetInt32("Nato")
        PPCost = info.GetInt32("PPCost")
        HisVarCostType = info.GetInt32("HisVarCostType")
        HisVarCostQty = info.GetInt32("HisVarCostQty")
        customCostType = info.GetInt32("customCostType")
        customCostQty = info.GetInt32("customCostQty")
        PreExecuteEvent = info.GetInt32("PreExecuteEvent")
        ExecuteEvent = info.GetInt32("ExecuteEvent")
        UnitSelect = info.GetBoolean("UnitSelect")
        AreaSlot = info.GetInt32("AreaSlot")
        AreaValue = info.GetInt32("AreaValue")
        LimitedShow = info.GetInt32("LimitedShow")
        quickButton = info.GetInt32("quickButton")
        quickSmall = info.GetInt32("quickSmall")
        AILabel = info.GetInt32("AILabel")
        AILabel2 = info.GetInt32("AILabel2")
        aILabel3 = info.GetInt32("aILabel3")
        TempVar0 = info.GetInt32("TempVar0")
        TempVar1 = info.GetInt32("TempVar1")
    End Sub

    ''' <summary>
    ''' Clone makes a deep copy by serializing the card into memory and reading it back. The copy
    ''' gets its own LibId instead of sharing the original's.
    ''' </summary>
    Public Function Clone() As ActionCardClass
        Dim bf As New BinaryFormatter
        Dim ms As New MemoryStream
        bf.Serialize(ms, Me)
        ' Serialize leaves the stream at its end. Without rewinding, Deserialize would find
        ' nothing to read.
        ms.Position = 0
        Return DirectCast(bf.Deserialize(ms), ActionCardClass)
    End Function
#End Region
End Class
