Imports System.IO
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary

''' <summary>Where an entry came from: the library slot (-1 = not from a library) and its id there.</summary>
<Serializable()> Public Class LibIdClass
    Implements ISerializable

    Public libSlot As Integer
    Public id As Integer

    ''' <summary>
    ''' Both fields start at -1, which marks an entry that does not come from a library.
    ''' </summary>
    Public Sub New()
        libSlot = -1
        id = -1
    End Sub

#Region "Serialization"
    ''' <summary>
    ''' The keys must match the ones read back in the deserialization constructor.
    ''' </summary>
    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("libSlot", libSlot)
        info.AddValue("id", id)
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        libSlot = info.GetInt32("libSlot")
        id = info.GetInt32("id")
    End Sub

    ''' <summary>
    ''' Makes a deep copy through an in-memory BinaryFormatter round trip. The stream is rewound
    ''' after writing so that Deserialize reads from its start.
    ''' </summary>
    Public Function Clone() As LibIdClass
        Dim bf As New BinaryFormatter
        Dim ms As New MemoryStream
        bf.Serialize(ms, Me)
        ms.Position = 0
        Return DirectCast(bf.Deserialize(ms), LibIdClass)
    End Function
#End Region
End Class
