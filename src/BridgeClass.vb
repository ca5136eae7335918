Imports System.Runtime.Serialization

''' <summary>The bridge type: engineering points to build one and its sprite.</summary>
<Serializable()> Public Class BridgeClass
    Implements ISerializable

    ''' <summary>
    ''' Set by the constructors and written to saves by GetObjectData.
    ''' </summary>
    Public EPCost As Integer
    Public SpriteFileName As String
    ''' <summary>
    ''' Not saved: after construction or loading it is only filled by LoadSprites, which must run
    ''' before the sprite is drawn.
    ''' </summary>
    Public SpriteID As Integer ' runtime

    ''' <summary>
    ''' Gives the built-in bridge: 10 EP and the sprite file below; the argument is not read.
    ''' </summary>
    Public Sub New(ByVal hardcoded As Integer)
        EPCost = 10
        SpriteFileName = "systemgraphics/trans.bmp"
    End Sub

    Public Sub LoadSprites()
        SpriteID = BitmapStore.AddFile(SpriteFileName, False, True, False)
    End Sub

#Region "Serialization"
    ''' <summary>
    ''' The keys written here must match those read by the loading constructor below; SpriteID is
    ''' left out, so LoadSprites has to follow a load.
    ''' </summary>
    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("EPCost", EPCost)
        info.AddValue("SpriteFileName", SpriteFileName)
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        EPCost = info.GetInt32("EPCost")
        SpriteFileName = info.GetString("SpriteFileName")
    End Sub

#End Region
End Class
