' Holds one people's data: name and group, 100-slot arrays of morale and modifiers, colours,
' sprite file names and the sprite ids loaded from them. Serialization is custom: GetObjectData
' writes each field under a string key, and the protected constructor reads the same keys back,
' falling back to defaults inside Try/Catch blocks when a key is not in the stream. Clone passes
' the object through both methods in memory. Sprite ids are never serialized; LoadSprites and the
' Replace methods fill them from BitmapStore, and Kill releases them.
Imports System.IO
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary


<Serializable()> Public Class PeopleClass
    Implements ISerializable


    Public Name As String
    Public PeopleGroup As Integer
    ''' <summary>
    ''' Each array is declared with upper bound 99, so it has 100 slots, indexed 0 to 99.
    ''' </summary>
    Public BaseMorale(99) As Integer
    Public ProdMod(99) As Single
    Public ProdMod2(99) As Single
    Public ProdMod3(99) As Single
    Public ProdMod4(99) As Single
    Public BattleForMod(99) As Single
    Public BattleVSMod(99) As Single

    Public PolPts As Integer
    Public RegCol As Integer
    Public Red As Integer
    Public Blue As Integer
    Public Green As Integer
    Public artCode As Integer
    Public Description As String
    Public BreakAt As Integer
    Public ExtraGraphicUse As Integer

    Public SidewaysFileName As String
    ''' <summary>
    ''' None of the sprite id fields is written by GetObjectData, so after deserialization or Clone
    ''' they stay 0 until LoadSprites or a Replace method sets them.
    ''' </summary>
    Public SidewaysSpriteID As Integer
    Public SidewaysFileName2 As String
    Public SidewaysSpriteID2 As Integer
    Public SidewaysFileName3 As String
    Public SidewaysSpriteID3 As Integer
    Public SidewaysFileName4 As String
    Public SidewaysSpriteID4 As Integer
    Public NationalFileName As String
    Public NationalSpriteID As Integer
    Public SFIll As Integer
    Public SFExtra As Integer

    Public LibId As LibIdClass

    Public id As Integer

    Public tv0 As Integer
    Public tv1 As Integer
    Public tv2 As Integer

    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, _
                                         ByVal context As StreamingContext) _
      Implements ISerializable.GetObjectData
        ' Every key here must match the key the protected constructor reads. A mismatch makes that
        ' read throw, and the value is lost or replaced by the Catch default.
        info.AddValue("Name", Name)
        info.AddValue("PeopleGroup", PeopleGroup)
        info.AddValue("BaseMorale", BaseMorale)
        info.AddValue("ProdMod", ProdMod)
        info.AddValue("ProdMod2", ProdMod2)
        info.AddValue("ProdMod3", ProdMod3)
        info.AddValue("ProdMod4", ProdMod4)
        info.AddValue("PolPts", PolPts)
        info.AddValue("BattleForMod", BattleForMod)
        info.AddValue("BattleVSMod", BattleVSMod)
        info.AddValue("RegCol", RegCol)
        info.AddValue("Red", Red)
        info.AddValue("Blue", Blue)
        info.AddValue("Green", Green)
        info.AddValue("BreakAt", BreakAt)
        info.AddValue("ExtraGraphicUse", ExtraGraphicUse)
        info.AddValue("SidewaysFileName", SidewaysFileName)
        info.AddValue("NationalFileName", NationalFileName)
        info.AddValue("Description", Description)
        info.AddValue("SFIll", SFIll)
        info.AddValue("SFExtra", SFExtra)

        info.AddValue("LibId", LibId)

        ' The field is named id but is stored under the key "Id".
        info.AddValue("Id", id)

        info.AddValue("SidewaysFileName2", SidewaysFileName2)
        info.AddValue("SidewaysFileName3", SidewaysFileName3)
        info.AddValue("SidewaysFileName4", SidewaysFileName4)
        info.AddValue("tv0", tv0)
        info.AddValue("tv1", tv1)
        info.AddValue("tv2", tv2)
        info.AddValue("artCode", artCode)
    End Sub
    ''' <summary>
    ''' Gives a deep copy by serializing into a MemoryStream and deserializing, so the arrays and
    ''' LibId in the copy are new objects. The copy's sprite ids are 0, because they are not
    ''' serialized.
    ''' </summary>
    Public Function Clone() As PeopleClass
        Dim bf As New BinaryFormatter
        Dim ms As New MemoryStream
        bf.Serialize(ms, Me)
        ' Rewinds the stream, since Serialize leaves the position at the end and Deserialize reads
        ' from the current position.
        ms.Position = 0
        Return DirectCast(bf.Deserialize(ms), PeopleClass)
    End Function
    Protected Sub New(ByVal info As SerializationInfo, _
                      ByVal context As StreamingContext)
        Name = info.GetString("Name")
        PeopleGroup = info.GetInt32("PeopleGroup")
        ' BaseMorale still holds the array from the field initializer here, so GetType gives
        ' Integer(). ReDim Preserve then forces 100 slots: a stored array of 50 is padded with
        ' zeros in slots 50 to 99, and a longer one is cut.
        BaseMorale = DirectCast(info.GetValue("BaseMorale", BaseMorale.GetType), Integer())
        ReDim Preserve BaseMorale(99)
        ProdMod = DirectCast(info.GetValue("ProdMod", ProdMod.GetType), Single())
        ReDim Preserve ProdMod(99)
        ' A missing key throws. The Catch then sets all three arrays to 1.0 in slots 0 to 99.
        ' These arrays get no ReDim, so their length is whatever was stored.
        Try
            ProdMod2 = DirectCast(info.GetValue("ProdMod2", ProdMod2.GetType), Single())
            ProdMod3 = DirectCast(info.GetValue("ProdMod3", ProdMod3.GetType), Single())
            ProdMod4 = DirectCast(info.GetValue("ProdMod4", ProdMod4.GetType), Single())
        Catch
            For i As Integer = 0 To 99
                ProdMod2(i) = 1.0!
                ProdMod3(i) = 1.0!
                ProdMod4(i) = 1.0!
            Next i
        End Try
        PolPts = info.GetInt32("PolPts")
        BattleForMod = DirectCast(info.GetValue("BattleForMod", BattleForMod.GetType), Single())
        ReDim Preserve BattleForMod(99)
        BattleVSMod = DirectCast(info.GetValue("BattleVSMod", BattleVSMod.GetType), Single())
        ReDim Preserve BattleVSMod(99)
        RegCol = info.GetInt32("RegCol")
        ' When any colour key is missing, all three become -1, the same value the hardcoded
        ' constructor uses.
        Try
            Red = info.GetInt32("Red")
            Green = info.GetInt32("Green")
            Blue = info.GetInt32("Blue")
        Catch ex As Exception
            Red = -1
            Green = -1
            Blue = -1
        End Try

        BreakAt = info.GetInt32("BreakAt")
        Try
            ExtraGraphicUse = info.GetInt32("ExtraGraphicUse")
        Catch
            ExtraGraphicUse = -1
        End Try
        Try
            SidewaysFileName = info.GetString("SidewaysFileName")
        Catch
            ' A missing file name falls back to this transparent bitmap path, the same default
            ' used elsewhere in the class.
            SidewaysFileName = "systemgraphics/trans.bmp"
        End Try
        Try
            NationalFileName = info.GetString("NationalFileName")
        Catch ex As Exception
            NationalFileName = "systemgraphics/trans.bmp"
        End Try


        Try
            Description = info.GetString("Description")
        Catch
            Description = ""
        End Try
        Try
            SFIll = info.GetInt32("SFIll")
            SFExtra = info.GetInt32("SFExtra")
        Catch
            SFIll = -1
            SFExtra = -1
        End Try

        Try
            ' An instance is created first so that GetType can supply the type; the stored LibId
            ' then replaces it. If the read fails, a fresh LibIdClass is used instead.
            LibId = New LibIdClass
            LibId = DirectCast(info.GetValue("LibId", LibId.GetType), LibIdClass)

        Catch ex As Exception
            LibId = New LibIdClass
        End Try

        Try
            id = info.GetInt32("Id")
        Catch ex As Exception
            id = -1
        End Try


        ' These six keys are read as one group. If any one is missing, the Catch resets all six,
        ' including any already read.
        Try
            SidewaysFileName2 = info.GetString("SidewaysFileName2")
            SidewaysFileName3 = info.GetString("SidewaysFileName3")
            SidewaysFileName4 = info.GetString("SidewaysFileName4")
            tv0 = info.GetInt32("tv0")
            tv1 = info.GetInt32("tv1")
            tv2 = info.GetInt32("tv2")
        Catch
            SidewaysFileName2 = "systemgraphics/trans.bmp"
            SidewaysFileName3 = "systemgraphics/trans.bmp"
            SidewaysFileName4 = "systemgraphics/trans.bmp"
            tv0 = 0
            tv1 = 0
            tv2 = 0
        End Try
        Try
            artCode = info.GetInt32("artCode")
        Catch ex As Exception
            artCode = 0
        End Try
    End Sub
    ''' <summary>
    ''' Only hardcoded = 0 sets anything. Any other value leaves strings and LibId as Nothing and
    ''' every array slot at 0.
    ''' </summary>
    Public Sub New(ByVal hardcoded As Integer)
        If hardcoded = 0 Then
            Name = "Universals"
            SFIll = -1
            SFExtra = -1
            SidewaysFileName = "systemgraphics/trans.bmp"
            SidewaysFileName2 = "systemgraphics/trans.bmp"
            SidewaysFileName3 = "systemgraphics/trans.bmp"
            SidewaysFileName4 = "systemgraphics/trans.bmp"
            NationalFileName = "systemgraphics/trans.bmp"
            PeopleGroup = 0
            ' Only slots 0 to 19 are filled. For example, BaseMorale(5) is 50 and ProdMod(5) is
            ' 1.0, but BaseMorale(20) and ProdMod(20) stay 0.
            For z As Integer = 0 To 19
                BaseMorale(z) = 50
                ProdMod(z) = 1.0!
                BattleForMod(z) = 1.0!
                BattleVSMod(z) = 1.0!
                ProdMod2(z) = 1.0!
                ProdMod3(z) = 1.0!
                ProdMod4(z) = 1.0!
            Next
            RegCol = -1
            Red = -1
            Green = -1
            Blue = -1
            BreakAt = 0
            ExtraGraphicUse = -1
            LibId = New LibIdClass
            tv0 = 0
            tv1 = 0
            tv2 = 0
            artCode = 0
        End If
    End Sub
    ''' <summary>
    ''' Releases each sprite whose id is above 0 and then sets that id to -1, so a second Kill
    ''' removes nothing again. Ids of 0 or below are treated as not loaded.
    ''' </summary>
    Public Sub Kill()
        If Me.SidewaysSpriteID > 0 Then
            BitmapStore.RemoveBitmapNr(Me.SidewaysSpriteID)
            SidewaysSpriteID = -1
        End If
        If Me.SidewaysSpriteID2 > 0 Then
            BitmapStore.RemoveBitmapNr(Me.SidewaysSpriteID2)
            SidewaysSpriteID2 = -1
        End If
        If Me.SidewaysSpriteID3 > 0 Then
            BitmapStore.RemoveBitmapNr(Me.SidewaysSpriteID3)
            SidewaysSpriteID3 = -1
        End If
        If Me.SidewaysSpriteID4 > 0 Then
            BitmapStore.RemoveBitmapNr(Me.SidewaysSpriteID4)
            SidewaysSpriteID4 = -1
        End If
        If Me.NationalSpriteID > 0 Then
            BitmapStore.RemoveBitmapNr(Me.NationalSpriteID)
            NationalSpriteID = -1
        End If

    End Sub

    Public Sub ReplaceSidewaysSprite(ByVal filename As String)
        SidewaysFileName = filename
        ' Passes the current id together with the new name to ReloadFile and keeps the id it
        ' returns.
        SidewaysSpriteID = BitmapStore.ReloadFile(SidewaysSpriteID, SidewaysFileName, False, False, False, False)

    End Sub
    Public Sub ReplaceSidewaysSprite2(ByVal filename As String)
        SidewaysFileName2 = filename
        SidewaysSpriteID2 = BitmapStore.ReloadFile(SidewaysSpriteID2, SidewaysFileName2, False, False, False, False)

    End Sub
    Public Sub ReplaceSidewaysSprite3(ByVal filename As String)
        SidewaysFileName3 = filename
        SidewaysSpriteID3 = BitmapStore.ReloadFile(SidewaysSpriteID3, SidewaysFileName3, False, False, False, False)

    End Sub
    Public Sub ReplaceSidewaysSprite4(ByVal filename As String)
        SidewaysFileName4 = filename
        SidewaysSpriteID4 = BitmapStore.ReloadFile(SidewaysSpriteID4, SidewaysFileName4, False, False, False, False)

    End Sub
    Public Sub ReplaceNationalSprite(ByVal filename As String)
        NationalFileName = filename
        ' Unlike the sideways variants, this passes True as the second flag, matching the national
        ' call in LoadSprites.
        NationalSpriteID = BitmapStore.ReloadFile(NationalSpriteID, NationalFileName, False, True, False, False)

    End Sub

    ''' <summary>
    ''' Sets only SidewaysSpriteID and NationalSpriteID. SidewaysSpriteID2 to 4 are set only by
    ''' ReplaceSidewaysSprite2 to 4.
    ''' </summary>
    Public Sub LoadSprites()
        SidewaysSpriteID = BitmapStore.AddFile(SidewaysFileName, False, False, False)
        NationalSpriteID = BitmapStore.AddFile(NationalFileName, False, True, False)


    End Sub
End Class
