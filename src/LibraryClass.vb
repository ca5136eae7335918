Imports System.Runtime.Serialization

''' <summary>A library loaded into the scenario: its name, version and information text.</summary>
<Serializable()> Public Class LibraryClass
    Implements ISerializable

    Public name As String
    Public version As Integer
    Public information As String

    ''' <summary>
    ''' name and information start empty, and version starts at 0.
    ''' </summary>
    Public Sub New()
        name = ""
        information = ""
    End Sub

#Region "Serialization"
    ''' <summary>
    ''' The three keys must match the ones read in the deserialization constructor.
    ''' </summary>
    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("name", name)
        info.AddValue("version", version)
        info.AddValue("information", information)
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        name = info.GetString("name")
        version = info.GetInt32("version")
        information = info.GetString("information")
    End Sub

#End Region
End Class
