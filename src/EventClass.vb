Imports System.IO
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary

''' <summary>A scripted event: its command lines (CommandList 0..CommandCounter) and when it runs.</summary>
<Serializable()> Public Class EventClass
    Implements ISerializable

    Public Name As String
    Public Id As Integer
    Public LibId As LibIdClass
    Public Category As Integer
    Public CheckMode As Integer
    Public Priority As Integer
    Public Blocked As Boolean
    Public CommandCounter As Integer
    ''' <summary>
    ''' The list starts with one empty slot while New sets CommandCounter to -1, so the number of
    ''' real commands is CommandCounter + 1, not the array length.
    ''' </summary>
    Public CommandList() As CommandClass = New CommandClass(0) {}

    Public Sub New(ByVal hardcoded As Integer)
        Name = "New Event"
        Id = -1
        LibId = New LibIdClass
        CommandCounter = -1
    End Sub

#Region "Serialization"
    ''' <summary>
    ''' The key names written here must match those read by the protected constructor below. LibId
    ''' and CommandList are serialized as whole object graphs.
    ''' </summary>
    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("Name", Name)
        info.AddValue("Id", Id)
        info.AddValue("LibId", LibId)
        info.AddValue("Category", Category)
        info.AddValue("CheckMode", CheckMode)
        info.AddValue("Priority", Priority)
        info.AddValue("Blocked", Blocked)
        info.AddValue("CommandCounter", CommandCounter)
        info.AddValue("CommandList", CommandList)
    End Sub

    ''' <summary>
    ''' The formatter calls this constructor on deserialization. A key missing from the data makes
    ''' the info.Get calls throw SerializationException.
    ''' </summary>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Name = info.GetString("Name")
        Id = info.GetInt32("Id")
        LibId = DirectCast(info.GetValue("LibId", GetType(LibIdClass)), LibIdClass)
        Category = info.GetInt32("Category")
        CheckMode = info.GetInt32("CheckMode")
        Priority = info.GetInt32("Priority")
        Blocked = info.GetBoolean("Blocked")
        CommandCounter = info.GetInt32("CommandCounter")
        CommandList = DirectCast(info.GetValue("CommandList", GetType(CommandClass())), CommandClass())
    End Sub

    ''' <summary>
    ''' Round-tripping through BinaryFormatter gives a deep copy: LibId and the commands come back
    ''' as new objects, not shared with the original.
    ''' </summary>
    Public Function Clone() As EventClass
        Dim bf As New BinaryFormatter
        Dim ms As New MemoryStream
        bf.Serialize(ms, Me)
        ' The stream must be rewound after writing, or Deserialize would start reading at the end
        ' of the data.
        ms.Position = 0
        Return DirectCast(bf.Deserialize(ms), EventClass)
    End Function
#End Region
End Class
