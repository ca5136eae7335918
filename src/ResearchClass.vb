' Holds one research field's name, description, point costs, prerequisites and level values, and
' makes it serializable by writing each field under a named key and reading it back in the
' protected constructor. The public constructor fills defaults only when passed zero; any other
' value leaves every field at its type default.
Imports System.Runtime.Serialization

<Serializable()> _
Public Class ResearchClass
    Implements System.Runtime.Serialization.ISerializable

    Public Name As String
    Public Text As String
    ''' <summary>
    ''' Declares 100 entries, indexes 0 to 99.
    ''' </summary>
    Public PointCost(99) As Integer
    Public SFTypePic As Integer
    Public PreReq As Integer
    Public PreReq2 As Integer
    Public Blocks As Integer
    Public TechLevel As Integer
    Public CostType As Integer
    Public UpgradeCost As Integer


    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData

        info.AddValue("Name", Name)
        info.AddValue("Text", Text)
        info.AddValue("PointCost", PointCost)
        info.AddValue("SFTypePic", SFTypePic)
        info.AddValue("PreReq", PreReq)
        info.AddValue("PreReq2", PreReq2)
        info.AddValue("Blocks", Blocks)
        info.AddValue("TechLevel", TechLevel)
        info.AddValue("CostType", CostType)
        info.AddValue("UpgradeCost", UpgradeCost)
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)

        Name = info.GetString("Name")
        Text = info.GetString("Text")

        PointCost = info.GetValue("PointCost", PointCost.GetType())
        ' Resizes the loaded array to 100 entries while keeping its values, so a stored array of
        ' 120 loses its last 20 and one of 50 gains 50 zeros.
        ReDim Preserve PointCost(99)

        SFTypePic = info.GetInt32("SFTypePic")
        PreReq = info.GetInt32("PreReq")
        PreReq2 = info.GetInt32("PreReq2")
        Blocks = info.GetInt32("Blocks")
        TechLevel = info.GetInt32("TechLevel")

        ' GetInt32 throws when a key is absent, so a stream lacking CostType or UpgradeCost still
        ' loads, with -1 in that field.
        Try
            CostType = info.GetInt32("CostType")
        Catch
            CostType = -1
        End Try

        Try
            UpgradeCost = info.GetInt32("UpgradeCost")
        Catch
            UpgradeCost = -1
        End Try

    End Sub


    Public Sub New(ByVal hardcoded As Integer)


        If hardcoded = 0 Then
            Name = "A default Research Field"
            Text = "Description..."

            ' Only indexes 0 to 19 become 10; indexes 20 to 99 stay 0.
            For i As Integer = 0 To 19
                PointCost(i) = 10
            Next

            ' These start at -1, the same value the deserializer gives an absent CostType or
            ' UpgradeCost.
            SFTypePic = -1
            UpgradeCost = -1
            PreReq = -1
            PreReq2 = -1
            CostType = -1
            Blocks = -1
            TechLevel = -1
        End If

    End Sub

    Public Sub Kill()

    End Sub


    Public Sub LoadSprites()

    End Sub


End Class
