Imports System.Runtime.Serialization

''' <summary>A named area: the hexes whose AreaCode(Slot) equals Code.</summary>
<Serializable()> Public Class AreaClass
    Implements ISerializable

    Public ID As Integer
    Public Slot As Integer
    Public Code As Integer

    ''' <summary>
    ''' This constructor is needed because declaring the protected constructor removes the implicit
    ''' default one. ID, Slot and Code stay 0 here.
    ''' </summary>
    Public Sub New()
    End Sub

#Region "Serialization"
    ''' <summary>
    ''' These keys must match the names read back in the protected constructor.
    ''' </summary>
    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("ID", ID)
        info.AddValue("Slot", Slot)
        info.AddValue("Code", Code)
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        ID = info.GetInt32("ID")
        Slot = info.GetInt32("Slot")
        Code = info.GetInt32("Code")
    End Sub

#End Region
End Class
