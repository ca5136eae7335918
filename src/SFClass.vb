Imports System.Runtime.Serialization

''' <summary>A subformation: Qty troops of SF type Type and people People, with their readiness, morale, experience, AP and entrenchment.</summary>
<Serializable()> Public Class SFClass
    Implements ISerializable

    ''' <summary>
    ''' Type, MoveType and People start at -1 in the parameterized constructor, so code that uses
    ''' them as an index must check for -1 first.
    ''' </summary>
    Public Type As Integer
    Public People As Integer
    Public Qty As Integer
    Public MoveType As Integer
    Public Ap As Integer
    Public EP As Integer
    Public Rdn As Integer
    Public Mor As Integer
    Public Xp As Integer
    Public Vigor As Integer
    Public CurrentEntrench As Integer
    Public initialEntrench As Integer
    Public OffMod As Integer
    Public DefMod As Integer

    ''' <summary>
    ''' The hardcoded argument is not read. Readiness, morale and vigor start at 100, and every
    ''' other count starts at zero.
    ''' </summary>
    Public Sub New(ByVal hardcoded As Integer)
        Type = -1
        MoveType = -1
        People = -1
        Rdn = 100
        Mor = 100
        Vigor = 100
    End Sub

    ''' <summary>
    ''' This method and Kill are empty, so SFClass offers the same LoadSprites and Kill pair as the
    ''' sprite-owning data classes without holding any sprites.
    ''' </summary>
    Public Sub LoadSprites()
    End Sub

    Public Sub Kill()
    End Sub

#Region "Serialization"
    ''' <summary>
    ''' All fourteen fields are written, each under its own name, and the protected constructor
    ''' reads exactly these keys. A new field needs a line in both places. Reading data saved
    ''' without a key throws SerializationException, because SerializationInfo's getters do not
    ''' supply defaults.
    ''' </summary>
    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("Type", Type)
        info.AddValue("People", People)
        info.AddValue("Qty", Qty)
        info.AddValue("MoveType", MoveType)
        info.AddValue("Ap", Ap)
        info.AddValue("EP", EP)
        info.AddValue("Rdn", Rdn)
        info.AddValue("Mor", Mor)
        info.AddValue("Xp", Xp)
        info.AddValue("Vigor", Vigor)
        info.AddValue("CurrentEntrench", CurrentEntrench)
        info.AddValue("initialEntrench", initialEntrench)
        info.AddValue("OffMod", OffMod)
        info.AddValue("DefMod", DefMod)
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Type = info.GetInt32("Type")
        People = info.GetInt32("People")
        Qty = info.GetInt32("Qty")
        MoveType = info.GetInt32("MoveType")
        Ap = info.GetInt32("Ap")
        EP = info.GetInt32("EP")
        Rdn = info.GetInt32("Rdn")
        Mor = info.GetInt32("Mor")
        Xp = info.GetInt32("Xp")
        Vigor = info.GetInt32("Vigor")
        CurrentEntrench = info.GetInt32("CurrentEntrench")
        initialEntrench = info.GetInt32("initialEntrench")
        OffMod = info.GetInt32("OffMod")
        DefMod = info.GetInt32("DefMod")
    End Sub

#End Region
End Class
