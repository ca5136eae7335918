''' <summary>
''' Describes one landscape type: parallel per-sprite file-name arrays indexed
''' 0..BasicSpriteCounter, the BitmapStore IDs those files load into, two override lists, 100-entry
''' move-cost and defence-bonus tables, and many flags. GetObjectData writes names and settings
''' under string keys, and the protected constructor reads them back, sizing arrays from
''' BasicSpriteCounter and filling defaults where TGame.Data.Version or TGame.Data.Product rule a
''' key out or a read fails. Bitmap IDs are never written, so after loading or Clone, LoadSprites
''' must register the files; Kill releases the same IDs. The Add, Replace and Remove methods keep
''' arrays and counters in step.
''' </summary>
<Serializable()> Public Class LandscapeTypeClass
    Implements System.Runtime.Serialization.ISerializable

    Public Name As String

    ''' <summary>
    ''' Deep copy made by round-tripping through BinaryFormatter, so the copy passes through
    ''' GetObjectData and the deserialization constructor: only fields written there carry over,
    ''' while bitmap IDs, TempHexBitmap and TempDefenseBonus come back at their defaults. The
    ''' version checks in that constructor also apply, so the result depends on TGame.Data.Version
    ''' at the time of the call.
    ''' </summary>
    Public Function Clone() As LandscapeTypeClass

        Dim BinaryFormatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter

        Dim MemStream As New System.IO.MemoryStream

        BinaryFormatter.Serialize(MemStream, Me)

        ' Rewind after writing; without it Deserialize would start reading at the end of the
        ' stream.
        MemStream.Position = 0

        Return DirectCast(BinaryFormatter.Deserialize(MemStream), LandscapeTypeClass)

    End Function

    ''' <summary>
    ''' Highest valid index of all the per-sprite parallel arrays, not their length; -1 means no
    ''' sprites. Example: three sprites give 2, with every array at upper bound 2. Loading rejects
    ''' values below -1 or above the upper bound of BasicSpriteFileName.
    ''' </summary>
    Public BasicSpriteCounter As Integer

    ''' <summary>
    ''' The initializers give each per-sprite array one element (upper bound 0), so the constructors
    ''' can write index 0 at once; the loaders and AddBasicSprite resize them to BasicSpriteCounter.
    ''' </summary>
    Public BasicSpriteFileName() As String = New String(0) {}
    ''' <summary>
    ''' ID returned by BitmapStore for the matching file name; not serialized, filled by
    ''' LoadSprites, AddBasicSprite and the Replace methods.
    ''' </summary>
    Public BasicSpriteID() As Integer = New Integer(0) {}
    Public BasicSpriteFileName2() As String = New String(0) {}
    Public BasicSpriteFileName3() As String = New String(0) {}
    Public BasicSpriteID2() As Integer = New Integer(0) {}
    Public BasicSpriteID3() As Integer = New Integer(0) {}
    ''' <summary>
    ''' Filled with -1 when the saved data predates it or its key fails to read; AddBasicSprite
    ''' leaves a new entry at 0.
    ''' </summary>
    Public BasicSpriteRandom() As Integer = New Integer(0) {}

    Public BasicPicFileName() As String = New String(0) {}
    Public BasicPicID() As Integer = New Integer(0) {}
    Public PlotLast() As Boolean = New Boolean(0) {}
    Public PlotBeforeRiver() As Boolean = New Boolean(0) {}

    ''' <summary>
    ''' When UseSheet is True the 64 layer sprites are neither loaded nor released individually,
    ''' while the sheet itself is always loaded and released.
    ''' </summary>
    Public SheetFileName As String
    Public SheetSpriteID As Integer
    Public UseSheet As Boolean

    ''' <summary>
    ''' Three more per-sprite name arrays with their IDs, kept at the BasicSpriteCounter upper
    ''' bound; the default file is systemgraphics/trans.bmp.
    ''' </summary>
    Public SidewaysSpriteFileName1() As String = New String(0) {}
    Public SidewaysSPriteID1() As Integer = New Integer(0) {}
    Public SidewaysSpriteFileName2() As String = New String(0) {}
    Public SidewaysSPriteID2() As Integer = New Integer(0) {}
    Public SidewaysSpriteFileName3() As String = New String(0) {}
    Public SidewaysSPriteID3() As Integer = New Integer(0) {}

    ''' <summary>
    ''' When True and UseSheet is False, LoadSprites and Kill handle the layer sprites.
    ''' </summary>
    Public SpecialLayer As Boolean
    Public SpecialLayer6 As Boolean
    ''' <summary>
    ''' Only slots 1..64 are used by the loops here; slot 0 is never loaded. AutoLoadSpecial fills
    ''' the names, LoadSprites and ReloadSpecialSprites the IDs.
    ''' </summary>
    Public LayerSpriteID(64) As Integer
    Public LayerSpriteFileName(64) As String

    ''' <summary>
    ''' Highest used index in OverridesType, -1 when empty; OverridesType keeps at least one element
    ''' even then.
    ''' </summary>
    Public OverridesCount As Integer
    Public OverridesType() As Integer = New Integer(0) {}
    Public OverridesZ As Integer

    ''' <summary>
    ''' Second override list with the same -1-means-empty rule, checked by CheckOverride2; data
    ''' older than version 130 loads it empty.
    ''' </summary>
    Public OverridesCount2 As Integer
    Public OverridesType2() As Integer = New Integer(0) {}

    ''' <summary>
    ''' 100 entries (0..99); the presets fill only 0..19, and loading pads or cuts a saved table to
    ''' exactly 100.
    ''' </summary>
    Public MoveCost(99) As Integer

    Public BuildGround As Integer

    Public IsSea As Boolean

    ''' <summary>
    ''' Same fixed 100-entry layout as MoveCost, enforced the same way on load.
    ''' </summary>
    Public DefBonus(99) As Single
    Public DefBonusMax(99) As Single

    Public CanBuildRoad As Boolean

    Public CanParadrop As Boolean
    Public CanAmph As Boolean

    Public RoadCostModifier As Single

    ''' <summary>
    ''' Per-sprite flag; False for old data and for sprites added by AddBasicSprite.
    ''' </summary>
    Public OverIsTop() As Boolean = New Boolean(0) {}

    Public HidePts As Integer

    Public PreHexPicFileName As String
    Public PreHexPicID As Integer
    ''' <summary>
    ''' Not serialized, so it is Nothing after Clone or load.
    ''' </summary>
    Public TempHexBitmap As Bitmap

    Public PreHexTextureFileName As String
    ''' <summary>
    ''' Not serialized; New sets it to -1, as does the load fallback when the texture keys are
    ''' missing.
    ''' </summary>
    Public PreHexTextureID As Integer
    Public UsePreHexTexture As Boolean
    Public UsePreHexBorderTexture As Boolean
    Public UsePreHexTextureAndRegularPreHex As Boolean
    Public usePreHexBorderOwnZ As Boolean

    Public AIBlock As Integer

    ''' <summary>
    ''' Red, Green and Blue load as a group: if any of the three keys fails, all three become -1.
    ''' </summary>
    Public Red As Integer
    Public Blue As Integer
    Public Green As Integer

    Public Interior As Boolean

    Public ExtraExterior As Integer
    Public ExtraExteriorSame As Boolean

    Public BlackedOut As Boolean
    Public PreHexBorder As Integer

    Public Description As String

    Public DontShowInList As Boolean

    ''' <summary>
    ''' Both default to -1 and load as a pair, falling back to -1 together.
    ''' </summary>
    Public NavyOverride As Integer
    Public AirOverride As Integer

    Public Transparent As Boolean

    ''' <summary>
    ''' Not serialized; Clone and loading leave it at 0.
    ''' </summary>
    Public TempDefenseBonus As Integer

    Public NoPortReq As Boolean

    Public Obstruction As Integer

    Public FuzzyOwnerAssured As Boolean

    ''' <summary>
    ''' Fifteen values in five groups of event pic, X and Y; all default to -1, and on load one
    ''' missing key resets all fifteen to -1.
    ''' </summary>
    Public NewGfxSkyEventPic As Integer
    Public NewGfxSkyX As Integer
    Public NewGfxSkyY As Integer
    Public NewGfxBackgroundEventPic As Integer
    Public NewGfxBackgroundX As Integer
    Public NewGfxBackgroundY As Integer
    Public NewGfxForegroundEventPic As Integer
    Public NewGfxForegroundX As Integer
    Public NewGfxForegroundY As Integer
    Public NewGfxWeatherBackgroundEventPic As Integer
    Public NewGfxWeatherBackgroundX As Integer
    Public NewGfxWeatherBackgroundY As Integer
    Public NewGfxWeatherForegroundEventPic As Integer
    Public NewGfxWeatherForegroundX As Integer
    Public NewGfxWeatherForegroundY As Integer

    ''' <summary>
    ''' Writes each persisted field under a key matching its name; the deserialization constructor
    ''' looks up the same strings, so a renamed key either throws on load or falls back to a
    ''' default. Arrays are written whole, while the ID fields, SheetSpriteID, PreHexTextureID,
    ''' TempHexBitmap and TempDefenseBonus are left out. CanBuildRoad and FuzzyOwnerAssured are
    ''' written as Booleans but read back with GetInt32.
    ''' </summary>
    Public Overridable Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData

        info.AddValue("Name", Name)

        info.AddValue("BasicSpriteCounter", BasicSpriteCounter)

        info.AddValue("BasicSpriteFileName", BasicSpriteFileName)
        info.AddValue("BasicSpriteFileName2", BasicSpriteFileName2)
        info.AddValue("BasicSpriteFileName3", BasicSpriteFileName3)

        info.AddValue("BasicPicFileName", BasicPicFileName)
        info.AddValue("SpecialLayer", SpecialLayer)
        info.AddValue("SpecialLayer6", SpecialLayer6)
        info.AddValue("LayerSpriteFileName", LayerSpriteFileName)
        info.AddValue("OverridesCount", OverridesCount)
        info.AddValue("OverridesZ", OverridesZ)
        info.AddValue("OverridesType", OverridesType)
        info.AddValue("OverridesCount2", OverridesCount2)
        info.AddValue("OverridesType2", OverridesType2)
        info.AddValue("MoveCost", MoveCost)
        info.AddValue("BuildGround", BuildGround)
        info.AddValue("PlotLast", PlotLast)
        info.AddValue("IsSea", IsSea)
        info.AddValue("DefBonus", DefBonus)
        info.AddValue("DefBonusMax", DefBonusMax)
        info.AddValue("CanBuildRoad", CanBuildRoad)
        info.AddValue("HidePts", HidePts)
        info.AddValue("RoadCostModifier", RoadCostModifier)
        info.AddValue("PreHexPicFileName", PreHexPicFileName)
        info.AddValue("AIBlock", AIBlock)
        info.AddValue("CanParadrop", CanParadrop)
        info.AddValue("BasicSpriteRandom", BasicSpriteRandom)
        info.AddValue("CanAmph", CanAmph)
        info.AddValue("Red", Red)
        info.AddValue("Blue", Blue)
        info.AddValue("Green", Green)
        info.AddValue("Interior", Interior)
        info.AddValue("ExtraExterior", ExtraExterior)
        info.AddValue("ExtraExteriorSame", ExtraExteriorSame)
        info.AddValue("BlackedOut", BlackedOut)
        info.AddValue("PreHexBorder", PreHexBorder)
        info.AddValue("SidewaysSpriteFileName1", SidewaysSpriteFileName1)
        info.AddValue("SidewaysSpriteFileName2", SidewaysSpriteFileName2)
        info.AddValue("SidewaysSpriteFileName3", SidewaysSpriteFileName3)
        info.AddValue("Description", Description)
        info.AddValue("OverIsTop", OverIsTop)
        info.AddValue("DontShowInList", DontShowInList)
        info.AddValue("NavyOverride", NavyOverride)
        info.AddValue("AirOverride", AirOverride)
        info.AddValue("SheetFileName", SheetFileName)
        info.AddValue("UseSheet", UseSheet)
        info.AddValue("Transparent", Transparent)
        info.AddValue("NoPortReq", NoPortReq)
        info.AddValue("PlotBeforeRiver", PlotBeforeRiver)
        info.AddValue("PreHexTextureFileName", PreHexTextureFileName)
        info.AddValue("UsePreHexTexture", UsePreHexTexture)
        info.AddValue("UsePreHexBorderTexture", UsePreHexBorderTexture)
        ' The key starts with a capital U while the field starts lower-case; the reader uses the
        ' same capitalised key.
        info.AddValue("UsePreHexBorderOwnZ", usePreHexBorderOwnZ)
        info.AddValue("UsePreHexTextureAndRegularPreHex", UsePreHexTextureAndRegularPreHex)
        info.AddValue("Obstruction", Obstruction)
        info.AddValue("NewGfxSkyEventPic", NewGfxSkyEventPic)
        info.AddValue("NewGfxSkyX", NewGfxSkyX)
        info.AddValue("NewGfxSkyY", NewGfxSkyY)
        info.AddValue("NewGfxBackgroundEventPic", NewGfxBackgroundEventPic)
        info.AddValue("NewGfxBackgroundX", NewGfxBackgroundX)
        info.AddValue("NewGfxBackgroundY", NewGfxBackgroundY)
        info.AddValue("NewGfxForegroundEventPic", NewGfxForegroundEventPic)
        info.AddValue("NewGfxForegroundX", NewGfxForegroundX)
        info.AddValue("NewGfxForegroundY", NewGfxForegroundY)
        info.AddValue("NewGfxWeatherBackgroundEventPic", NewGfxWeatherBackgroundEventPic)
        info.AddValue("NewGfxWeatherBackgroundX", NewGfxWeatherBackgroundX)
        info.AddValue("NewGfxWeatherBackgroundY", NewGfxWeatherBackgroundY)
        info.AddValue("NewGfxWeatherForegroundEventPic", NewGfxWeatherForegroundEventPic)
        info.AddValue("NewGfxWeatherForegroundX", NewGfxWeatherForegroundX)
        info.AddValue("NewGfxWeatherForegroundY", NewGfxWeatherForegroundY)
        info.AddValue("FuzzyOwnerAssured", FuzzyOwnerAssured)

    End Sub


    ''' <summary>
    ''' Rebuilds the object from the keys written by GetObjectData. Keys read outside Try blocks
    ''' (Name, the counters, BasicSpriteFileName, SpecialLayer, LayerSpriteFileName, MoveCost,
    ''' DefBonus, BuildGround and others) must be present or loading fails; the rest are read in Try
    ''' blocks whose Catch supplies a default. TGame.Data.Version below 130 skips most optional keys
    ''' outright, and TGame.Data.Product below 6 skips Obstruction and FuzzyOwnerAssured.
    ''' </summary>
    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)

        Name = info.GetString("Name")

        BasicSpriteCounter = info.GetInt32("BasicSpriteCounter")
        ' The counter must lie in -1..upper bound of the loaded names, since the other per-sprite
        ' arrays are sized from it. Example: counter 4 with five names passes; counter 5 with five
        ' names throws SerializationException.
        BasicSpriteFileName = CType(info.GetValue("BasicSpriteFileName", BasicSpriteFileName.GetType), String())
        If BasicSpriteFileName Is Nothing OrElse BasicSpriteCounter < -1 OrElse BasicSpriteCounter > BasicSpriteFileName.GetUpperBound(0) Then
            Throw New System.Runtime.Serialization.SerializationException("BasicSpriteCounter does not match BasicSpriteFileName.")
        End If

        ' Sizes arrays before loading: the ID arrays stay zero until LoadSprites,
        ' BasicSpriteRandom needs counter+1 slots for the -1 fill loops below, and the rest are
        ' replaced by loaded arrays next. A counter of -1 gives empty arrays and the fill loops
        ' run zero times.
        ReDim BasicSpriteFileName2(BasicSpriteCounter)
        ReDim BasicPicFileName(BasicSpriteCounter)

        ReDim BasicSpriteID(BasicSpriteCounter)
        ReDim BasicSpriteID2(BasicSpriteCounter)
        ReDim BasicSpriteID3(BasicSpriteCounter)
        ReDim BasicPicID(BasicSpriteCounter)
        ReDim PlotLast(BasicSpriteCounter)
        ReDim BasicSpriteRandom(BasicSpriteCounter)

        PlotLast = CType(info.GetValue("PlotLast", PlotLast.GetType), Boolean())
        BasicSpriteFileName2 = CType(info.GetValue("BasicSpriteFileName2", BasicSpriteFileName2.GetType), String())
        BasicPicFileName = CType(info.GetValue("BasicPicFileName", BasicPicFileName.GetType), String())
        ' A saved array may be shorter than the counter; EnsureUpperBound pads it with Nothing or
        ' False so indexing 0..BasicSpriteCounter stays in range, and leaves a longer one
        ' untouched.
        PlotLast = EnsureUpperBound(PlotLast, BasicSpriteCounter)
        BasicSpriteFileName2 = EnsureUpperBound(BasicSpriteFileName2, BasicSpriteCounter)
        BasicPicFileName = EnsureUpperBound(BasicPicFileName, BasicSpriteCounter)

        ' Created before the version check so both the pre-130 fill and the Catch fallback below
        ' have a correctly sized array to write into.
        ReDim BasicSpriteFileName3(BasicSpriteCounter)

        ' Data older than version 130 has none of these keys, so every sprite gets defaults:
        ' BasicSpriteRandom -1, OverIsTop False, third file name systemgraphics/trans.bmp, and
        ' SpecialLayer6 False.
        If TGame.Data.Version < 130 Then
            ReDim OverIsTop(BasicSpriteCounter)
            Dim a As Integer
            For a = 0 To BasicSpriteCounter
                BasicSpriteRandom(a) = -1
                OverIsTop(a) = False
                BasicSpriteFileName3(a) = "systemgraphics/trans.bmp"
            Next
            SpecialLayer6 = False
        Else
            Try
                ' GetValue throws when the key is absent, so the Catch fills the array made above;
                ' the same pattern repeats for each optional key below.
                BasicSpriteFileName3 = CType(info.GetValue("BasicSpriteFileName3", BasicSpriteFileName3.GetType), String())
            Catch
                Dim a As Integer
                For a = 0 To BasicSpriteCounter
                    BasicSpriteFileName3(a) = "systemgraphics/trans.bmp"
                Next
            End Try

            ' Recreated because the Catch needs counter+1 elements; a successful read replaces it.
            ReDim OverIsTop(BasicSpriteCounter)
            Try
                OverIsTop = CType(info.GetValue("OverIsTop", OverIsTop.GetType), Boolean())
            Catch
                Dim a As Integer
                For a = 0 To BasicSpriteCounter
                    OverIsTop(a) = False
                Next
            End Try

            Try
                ' On failure BasicSpriteRandom is still the array sized at the top, so the -1 fill
                ' stays in range.
                BasicSpriteRandom = CType(info.GetValue("BasicSpriteRandom", BasicSpriteRandom.GetType), Integer())
            Catch ex As Exception
                Dim a As Integer
                For a = 0 To BasicSpriteCounter
                    BasicSpriteRandom(a) = -1
                Next
            End Try
            Try
                SpecialLayer6 = info.GetBoolean("SpecialLayer6")
            Catch
                SpecialLayer6 = False
            End Try
            ' Padding runs after the Try blocks so loaded and fallback arrays alike end with at
            ' least counter+1 elements.
            BasicSpriteFileName3 = EnsureUpperBound(BasicSpriteFileName3, BasicSpriteCounter)
            OverIsTop = EnsureUpperBound(OverIsTop, BasicSpriteCounter)
            BasicSpriteRandom = EnsureUpperBound(BasicSpriteRandom, BasicSpriteCounter)
        End If


        SpecialLayer = info.GetBoolean("SpecialLayer")

        LayerSpriteFileName = CType(info.GetValue("LayerSpriteFileName", LayerSpriteFileName.GetType), String())
        ' Must reach index 64 because the layer loops run 1..64; a shorter saved array is padded
        ' with Nothing.
        LayerSpriteFileName = EnsureUpperBound(LayerSpriteFileName, 64)
        OverridesCount = info.GetInt32("OverridesCount")
        OverridesZ = info.GetInt32("OverridesZ")

        ' A count of -1 means no overrides, so the saved array is ignored and replaced by one
        ' element; otherwise the count may not exceed the saved array's upper bound, e.g. count 2
        ' needs at least three saved types.
        If OverridesCount > -1 Then
            OverridesType = CType(info.GetValue("OverridesType", OverridesType.GetType), Integer())
            If OverridesType Is Nothing OrElse OverridesCount > OverridesType.GetUpperBound(0) Then
                Throw New System.Runtime.Serialization.SerializationException("OverridesCount does not match OverridesType.")
            End If

        Else
            ReDim OverridesType(0)

        End If

        If TGame.Data.Version < 130 Then
            OverridesCount2 = -1
            ReDim OverridesType2(0)
        Else

            ' Unlike the first list, a mismatch here is not fatal: the SerializationException
            ' thrown inside the Try is caught below, as is a missing key, and the list is reset to
            ' empty.
            Try
                OverridesCount2 = info.GetInt32("OverridesCount2")
                If OverridesCount2 > -1 Then
                    OverridesType2 = CType(info.GetValue("OverridesType2", OverridesType2.GetType), Integer())
                    If OverridesType2 Is Nothing OrElse OverridesCount2 > OverridesType2.GetUpperBound(0) Then
                        Throw New System.Runtime.Serialization.SerializationException("OverridesCount2 does not match OverridesType2.")
                    End If
                Else
                    ReDim OverridesType2(0)
                End If
            Catch
                ReDim OverridesType2(0)
                OverridesCount2 = -1
            End Try

        End If

        ' ReDim Preserve to 99 gives exactly 100 entries whatever was saved: a table saved with
        ' upper bound 19 gains zeros at 20..99, and a longer one is cut at 99.
        MoveCost = CType(info.GetValue("MoveCost", MoveCost.GetType), Integer())
        ReDim Preserve MoveCost(99)
        BuildGround = info.GetInt32("BuildGround")
        IsSea = info.GetBoolean("IsSea")
        DefBonus = CType(info.GetValue("DefBonus", DefBonus.GetType), Single())
        DefBonusMax = CType(info.GetValue("DefBonusMax", DefBonusMax.GetType), Single())
        ReDim Preserve DefBonus(99)
        ReDim Preserve DefBonusMax(99)
        ' The stored Boolean is converted to an Int32 by GetInt32 and back by CBool, so any
        ' nonzero value gives True.
        CanBuildRoad = CBool(info.GetInt32("CanBuildRoad"))
        HidePts = info.GetInt32("HidePts")
        RoadCostModifier = info.GetSingle("RoadCostModifier")
        PreHexPicFileName = info.GetString("PreHexPicFileName")
        AIBlock = info.GetInt32("AIBlock")
        CanParadrop = info.GetBoolean("CanParadrop")
        ' A missing CanAmph defaults to True, unlike most flags here, which default to False.
        Try
            CanAmph = info.GetBoolean("CanAmph")
        Catch ex As Exception
            CanAmph = True
        End Try

        ' One Try for all three channels: if any key fails, the colour becomes -1,-1,-1 even when
        ' earlier channels were read.
        Try
            Red = info.GetInt32("Red")
            Green = info.GetInt32("Green")
            Blue = info.GetInt32("Blue")
        Catch ex As Exception
            Red = -1
            Green = -1
            Blue = -1
        End Try
        ' These two keys are read only when TGame.Data.Product is 6 or more; otherwise both are
        ' forced to defaults whatever the stream holds.
        If TGame.Data.Product >= 6 Then
            Try
                Obstruction = info.GetInt32("Obstruction")
            Catch ex2 As Exception
                Obstruction = 0
            End Try
            Try
                ' Same Boolean-written, Int32-read conversion as CanBuildRoad.
                FuzzyOwnerAssured = CBool(info.GetInt32("FuzzyOwnerAssured"))
            Catch
                FuzzyOwnerAssured = False
            End Try
        Else
            Obstruction = 0
            FuzzyOwnerAssured = False
        End If
        ' Second version gate: pre-130 data gets fixed defaults for the display and override
        ' settings, with the sideways arrays sized to the counter and filled with
        ' systemgraphics/trans.bmp.
        If TGame.Data.Version < 130 Then
            DontShowInList = False
            NavyOverride = -1
            AirOverride = -1
            Description = ""
            ReDim SidewaysSpriteFileName1(BasicSpriteCounter)
            ReDim SidewaysSpriteFileName2(BasicSpriteCounter)
            ReDim SidewaysSpriteFileName3(BasicSpriteCounter)
            ReDim SidewaysSPriteID1(BasicSpriteCounter)
            ReDim SidewaysSPriteID2(BasicSpriteCounter)
            ReDim SidewaysSPriteID3(BasicSpriteCounter)
            Dim a As Integer
            For a = 0 To BasicSpriteCounter
                SidewaysSpriteFileName1(a) = "systemgraphics/trans.bmp"
                SidewaysSpriteFileName2(a) = "systemgraphics/trans.bmp"
                SidewaysSpriteFileName3(a) = "systemgraphics/trans.bmp"
            Next
            PreHexBorder = -1
            BlackedOut = False
            ExtraExterior = -1
            ExtraExteriorSame = False
            Interior = False
            SheetFileName = "systemgraphics/trans.bmp"
            UseSheet = False

            Transparent = False
        Else

            Try
                Interior = info.GetBoolean("Interior")
            Catch
                Interior = False
            End Try

            ' When the key fails, the array is sized to the counter, or one element when the
            ' counter is -1, then padded below like a loaded one.
            Try
                PlotBeforeRiver = CType(info.GetValue("PlotBeforeRiver", PlotBeforeRiver.GetType), Boolean())
            Catch
                If BasicSpriteCounter >= 0 Then
                    ReDim PlotBeforeRiver(BasicSpriteCounter)
                Else
                    ReDim PlotBeforeRiver(0)
                End If
            End Try
            PlotBeforeRiver = EnsureUpperBound(PlotBeforeRiver, BasicSpriteCounter)

            Try
                ExtraExterior = info.GetInt32("ExtraExterior")

            Catch
                ExtraExterior = -1

            End Try

            Try


                ExtraExteriorSame = info.GetBoolean("ExtraExteriorSame")
            Catch
                ExtraExteriorSame = False
            End Try

            Try
                BlackedOut = info.GetBoolean("BlackedOut")
            Catch
                BlackedOut = False
            End Try


            Try
                PreHexBorder = info.GetInt32("PreHexBorder")
            Catch
                PreHexBorder = -1
            End Try

            ' Sized first so both fallback paths below can index 0..BasicSpriteCounter.
            ReDim SidewaysSpriteFileName1(BasicSpriteCounter)
            ReDim SidewaysSpriteFileName2(BasicSpriteCounter)
            ReDim SidewaysSpriteFileName3(BasicSpriteCounter)
            ReDim SidewaysSPriteID1(BasicSpriteCounter)
            ReDim SidewaysSPriteID2(BasicSpriteCounter)
            ReDim SidewaysSPriteID3(BasicSpriteCounter)
            ' Three levels: whole arrays as GetObjectData writes them; else one string per key,
            ' copied from index 0 to every sprite; else systemgraphics/trans.bmp everywhere.
            ' Example: one saved name "x" with counter 2 gives {"x","x","x"}.
            Try
                SidewaysSpriteFileName1 = CType(info.GetValue("SidewaysSpriteFileName1", SidewaysSpriteFileName1.GetType), String())
                SidewaysSpriteFileName2 = CType(info.GetValue("SidewaysSpriteFileName2", SidewaysSpriteFileName1.GetType), String())
                SidewaysSpriteFileName3 = CType(info.GetValue("SidewaysSpriteFileName3", SidewaysSpriteFileName1.GetType), String())

            Catch
                Try
                    SidewaysSpriteFileName1(0) = info.GetString("SidewaysSpriteFileName1")
                    SidewaysSpriteFileName2(0) = info.GetString("SidewaysSpriteFileName2")
                    SidewaysSpriteFileName3(0) = info.GetString("SidewaysSpriteFileName3")
                    Dim a As Integer
                    For a = 1 To BasicSpriteCounter
                        SidewaysSpriteFileName1(a) = SidewaysSpriteFileName1(0)
                        SidewaysSpriteFileName2(a) = SidewaysSpriteFileName2(0)
                        SidewaysSpriteFileName3(a) = SidewaysSpriteFileName3(0)
                    Next
                Catch
                    Dim a As Integer
                    For a = 0 To BasicSpriteCounter
                        SidewaysSpriteFileName1(a) = "systemgraphics/trans.bmp"
                        SidewaysSpriteFileName2(a) = "systemgraphics/trans.bmp"
                        SidewaysSpriteFileName3(a) = "systemgraphics/trans.bmp"

                    Next
                End Try
            End Try
            SidewaysSpriteFileName1 = EnsureUpperBound(SidewaysSpriteFileName1, BasicSpriteCounter)
            SidewaysSpriteFileName2 = EnsureUpperBound(SidewaysSpriteFileName2, BasicSpriteCounter)
            SidewaysSpriteFileName3 = EnsureUpperBound(SidewaysSpriteFileName3, BasicSpriteCounter)


            ' Name and flag fall back together, so a missing UseSheet also resets a SheetFileName
            ' that was read.
            Try
                SheetFileName = info.GetString("SheetFileName")
                UseSheet = info.GetBoolean("UseSheet")
            Catch ex As Exception
                SheetFileName = "systemgraphics/trans.bmp"
                UseSheet = False
            End Try
            Try

                Description = info.GetString("Description")

            Catch
                Description = ""
            End Try

            Try

                DontShowInList = info.GetBoolean("DontShowInList")
            Catch
                DontShowInList = False
            End Try
            Try
                NavyOverride = info.GetInt32("NavyOverride")
                AirOverride = info.GetInt32("AirOverride")
            Catch
                NavyOverride = -1
                AirOverride = -1
            End Try

            Try

                Transparent = info.GetBoolean("Transparent")
            Catch ex As Exception
                Transparent = False
            End Try
            Try

                NoPortReq = info.GetBoolean("NoPortReq")
            Catch ex As Exception
                NoPortReq = False
            End Try

            ' Both texture fields fall back together, and the fallback also sets PreHexTextureID
            ' to -1.
            Try

                PreHexTextureFileName = info.GetString("PreHexTextureFileName")
                UsePreHexTexture = info.GetBoolean("UsePreHexTexture")
            Catch ex As Exception
                PreHexTextureFileName = "systemgraphics/trans.bmp"
                PreHexTextureID = -1
                UsePreHexTexture = False
            End Try

            Try

                UsePreHexBorderTexture = info.GetBoolean("UsePreHexBorderTexture")
            Catch
                UsePreHexBorderTexture = False
            End Try

            Try
                usePreHexBorderOwnZ = info.GetBoolean("UsePreHexBorderOwnZ")
            Catch
                usePreHexBorderOwnZ = False
            End Try


            Try


                UsePreHexTextureAndRegularPreHex = info.GetBoolean("UsePreHexTextureAndRegularPreHex")
            Catch
                UsePreHexTextureAndRegularPreHex = False
            End Try

            ' One Try for all fifteen values: a single missing key resets every one to -1,
            ' including those already read.
            Try
                NewGfxSkyEventPic = info.GetInt32("NewGfxSkyEventPic")
                NewGfxSkyX = info.GetInt32("NewGfxSkyX")
                NewGfxSkyY = info.GetInt32("NewGfxSkyY")

                NewGfxBackgroundEventPic = info.GetInt32("NewGfxBackgroundEventPic")
                NewGfxBackgroundX = info.GetInt32("NewGfxBackgroundX")
                NewGfxBackgroundY = info.GetInt32("NewGfxBackgroundY")

                NewGfxForegroundEventPic = info.GetInt32("NewGfxForegroundEventPic")
                NewGfxForegroundX = info.GetInt32("NewGfxForegroundX")
                NewGfxForegroundY = info.GetInt32("NewGfxForegroundY")

                NewGfxWeatherBackgroundEventPic = info.GetInt32("NewGfxWeatherBackgroundEventPic")
                NewGfxWeatherBackgroundX = info.GetInt32("NewGfxWeatherBackgroundX")
                NewGfxWeatherBackgroundY = info.GetInt32("NewGfxWeatherBackgroundY")

                NewGfxWeatherForegroundEventPic = info.GetInt32("NewGfxWeatherForegroundEventPic")
                NewGfxWeatherForegroundX = info.GetInt32("NewGfxWeatherForegroundX")
                NewGfxWeatherForegroundY = info.GetInt32("NewGfxWeatherForegroundY")


            Catch ex As Exception
                NewGfxSkyEventPic = -1
                NewGfxSkyX = -1
                NewGfxSkyY = -1


                NewGfxBackgroundEventPic = -1
                NewGfxBackgroundX = -1
                NewGfxBackgroundY = -1

                NewGfxForegroundEventPic = -1
                NewGfxForegroundX = -1
                NewGfxForegroundY = -1

                NewGfxWeatherBackgroundEventPic = -1
                NewGfxWeatherBackgroundX = -1
                NewGfxWeatherBackgroundY = -1

                NewGfxWeatherForegroundEventPic = -1
                NewGfxWeatherForegroundX = -1
                NewGfxWeatherForegroundY = -1
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Returns an array with upper bound at least upper: Nothing yields a new default-filled array
    ''' of upper+1 elements, a shorter array grows by ReDim Preserve with default new slots, and a
    ''' long enough one comes back unchanged, never shrunk. Example: bound 1 and upper 3 give bound
    ''' 3 with slots 2 and 3 default; Nothing with upper -1 gives an empty array.
    ''' </summary>
    Private Shared Function EnsureUpperBound(Of T)(ByVal values() As T, ByVal upper As Integer) As T()
        If values Is Nothing Then Return New T(upper) {}
        If values.GetUpperBound(0) < upper Then ReDim Preserve values(upper)
        Return values
    End Function


    ''' <summary>
    ''' True if lt appears anywhere in OverridesType(0..OverridesCount); the scan runs to the end
    ''' even after a match. Example: types {0,5}, count 1: lt 5 gives True, lt 3 False; count -1
    ''' gives False without reading the array.
    ''' </summary>
    Public Function CheckOverride(ByVal lt As Integer) As Boolean

        If OverridesCount > -1 Then
            Dim a As Integer
            Dim overridez As Integer = 0
            For a = 0 To OverridesCount
                If OverridesType(a) = lt Then
                    overridez = 1
                End If
            Next
            If overridez = 1 Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Same scan over OverridesType2 up to OverridesCount2.
    ''' </summary>
    Public Function CheckOverride2(ByVal lt As Integer) As Boolean

        If OverridesCount2 > -1 Then
            Dim a As Integer
            Dim overridez As Integer = 0
            For a = 0 To OverridesCount2
                If OverridesType2(a) = lt Then
                    overridez = 1
                End If
            Next
            If overridez = 1 Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Appends lt; a count below -1 is first clamped to -1, so the first value always lands at
    ''' index 0. Example: count -1 becomes 0 and the array is resized to one element holding lt.
    ''' Duplicates are not checked, so the same lt can be added twice.
    ''' </summary>
    Public Sub AddOverride(ByVal lt As Integer)
        If OverridesCount < -1 Then OverridesCount = -1
        OverridesCount = OverridesCount + 1
        ReDim Preserve OverridesType(OverridesCount)
        OverridesType(OverridesCount) = lt

    End Sub
    ''' <summary>
    ''' Removes index nr by shifting later entries down one, then shrinking the array. Example:
    ''' {3,7,9}, count 2, nr 0 gives {7,9,9} after the shift, count 1, then {7,9}. nr equal to the
    ''' count skips the shift and drops the last entry; at count -1 the array is left as is, since
    ''' -1 already marks it empty. nr is not range-checked.
    ''' </summary>
    Public Sub RemoveOverride(ByVal nr As Integer)

        If nr < OverridesCount Then
            Dim a As Integer
            For a = nr To OverridesCount - 1
                OverridesType(a) = OverridesType(a + 1)
            Next
        End If

        OverridesCount = OverridesCount - 1

        If OverridesCount > -1 Then
            ReDim Preserve OverridesType(OverridesCount)
        End If
    End Sub


    ''' <summary>
    ''' Same append rule as AddOverride, for the second list.
    ''' </summary>
    Public Sub AddOverride2(ByVal lt As Integer)
        If OverridesCount2 < -1 Then OverridesCount2 = -1
        OverridesCount2 = OverridesCount2 + 1
        ReDim Preserve OverridesType2(OverridesCount2)
        OverridesType2(OverridesCount2) = lt

    End Sub

    ''' <summary>
    ''' Same removal rule as RemoveOverride, for the second list.
    ''' </summary>
    Public Sub RemoveOverride2(ByVal nr As Integer)

        If nr < OverridesCount2 Then
            Dim a As Integer
            For a = nr To OverridesCount2 - 1
                OverridesType2(a) = OverridesType2(a + 1)
            Next
        End If

        OverridesCount2 = OverridesCount2 - 1

        If OverridesCount2 > -1 Then
            ReDim Preserve OverridesType2(OverridesCount2)
        End If
    End Sub

    ''' <summary>
    ''' Builds a preset: hardcoded 0 gives "Default Land" with one sprite, PreHexPicFileName
    ''' systemgraphics/blackhex.bmp and move cost 9999 for 0..19; 1 gives "Sea" with the special
    ''' layer, one override of type 0 at OverridesZ 100 and move cost 999 for 0..19; other values
    ''' get only the shared defaults, leaving Name Nothing and both counters 0. Index 0 writes are
    ''' valid because the initializers give each array one element. No bitmaps load here.
    ''' </summary>
    Public Sub New(ByVal hardcoded As Integer)
        ExtraExterior = -1
        ExtraExteriorSame = False
        OverridesCount2 = -1
        FuzzyOwnerAssured = False

        NavyOverride = -1
        AirOverride = -1

        PreHexBorder = -1
        SidewaysSpriteFileName1(0) = "systemgraphics/trans.bmp"
        SidewaysSpriteFileName2(0) = "systemgraphics/trans.bmp"
        SidewaysSpriteFileName3(0) = "systemgraphics/trans.bmp"

        If hardcoded = 0 Then
            SidewaysSpriteFileName1(0) = "systemgraphics/trans.bmp"
            SidewaysSpriteFileName2(0) = "systemgraphics/trans.bmp"
            SidewaysSpriteFileName3(0) = "systemgraphics/trans.bmp"

            Name = "Default Land"
            BasicSpriteCounter = 0
            BasicSpriteFileName(0) = "systemgraphics/trans.bmp"
            BasicSpriteFileName2(0) = "systemgraphics/trans.bmp"
            BasicSpriteFileName3(0) = "systemgraphics/trans.bmp"
            BasicPicFileName(0) = "systemgraphics/trans.bmp"
            PreHexPicFileName = "systemgraphics/blackhex.bmp"
            BasicSpriteRandom(0) = -1

            BasicSpriteID(0) = 0

            SpecialLayer = False
            OverridesCount = -1

            Dim a As Integer
            ' Only the first 20 of the 100 MoveCost entries are set; 20..99 stay 0.
            For a = 0 To 19

                MoveCost(a) = 9999

            Next

            CanParadrop = True

        End If

        If hardcoded = 1 Then
            Name = "Sea"
            CanParadrop = True
            BasicSpriteCounter = 0

            BasicSpriteFileName(0) = "systemgraphics/trans.bmp"
            BasicSpriteFileName2(0) = "systemgraphics/trans.bmp"
            BasicSpriteFileName3(0) = "systemgraphics/trans.bmp"

            BasicPicFileName(0) = "systemgraphics/trans.bmp"
            PreHexPicFileName = "systemgraphics/whitehex.bmp"
            BasicSpriteRandom(0) = -1

            BasicSpriteID(0) = 0
            ' Sea turns on the special layer and names slots 1..64 systemgraphics/trans.bmp; slot
            ' 0 stays Nothing.
            SpecialLayer = True
            Dim a As Integer
            For a = 1 To 64

                LayerSpriteFileName(a) = "systemgraphics/trans.bmp"

            Next
            ' One override entry, type 0, written into OverridesType's existing single element.
            OverridesCount = 0
            OverridesType(0) = 0
            NavyOverride = -1
            AirOverride = -1
            OverridesZ = 100
            RoadCostModifier = 1.0
            Dim a2 As Integer
            For a2 = 0 To 19

                MoveCost(a2) = 999

            Next
        End If

        ' Shared defaults applied after either preset, so they hold for every hardcoded value.
        SheetFileName = "systemgraphics/trans.bmp"
        UseSheet = False
        NoPortReq = False
        PreHexTextureFileName = "systemgraphics/trans.bmp"
        PreHexTextureID = -1
        UsePreHexTexture = False
        UsePreHexBorderTexture = False
        usePreHexBorderOwnZ = False



        NewGfxSkyEventPic = -1
        NewGfxSkyX = -1
        NewGfxSkyY = -1
        NewGfxBackgroundEventPic = -1
        NewGfxBackgroundX = -1
        NewGfxBackgroundY = -1

        NewGfxForegroundEventPic = -1
        NewGfxForegroundX = -1
        NewGfxForegroundY = -1

        NewGfxWeatherBackgroundEventPic = -1
        NewGfxWeatherBackgroundX = -1
        NewGfxWeatherBackgroundY = -1

        NewGfxWeatherForegroundEventPic = -1
        NewGfxWeatherForegroundX = -1
        NewGfxWeatherForegroundY = -1


    End Sub


    ''' <summary>
    ''' Fills layer slots 1..64 with dirstring + "/" + a fixed code + extstring, in groups a1,
    ''' b1-b6, c1-c15, d1-d20, e1-e15, f1-f6 and g1 (1+6+15+20+15+6+1 = 64). Example: dirstring
    ''' "tiles" and extstring ".png" put "tiles/c1.png" in slot 8. ReloadSpecialSprites then loads
    ''' them, reusing IDs already assigned.
    ''' </summary>
    Public Sub AutoLoadSpecial(ByVal dirstring As String, ByVal extstring As String)


        LayerSpriteFileName(1) = dirstring + "/a1" + extstring

        LayerSpriteFileName(2) = dirstring + "/b1" + extstring
        LayerSpriteFileName(3) = dirstring + "/b2" + extstring
        LayerSpriteFileName(4) = dirstring + "/b3" + extstring
        LayerSpriteFileName(5) = dirstring + "/b4" + extstring
        LayerSpriteFileName(6) = dirstring + "/b5" + extstring
        LayerSpriteFileName(7) = dirstring + "/b6" + extstring

        LayerSpriteFileName(8) = dirstring + "/c1" + extstring
        LayerSpriteFileName(9) = dirstring + "/c2" + extstring
        LayerSpriteFileName(10) = dirstring + "/c3" + extstring
        LayerSpriteFileName(11) = dirstring + "/c4" + extstring
        LayerSpriteFileName(12) = dirstring + "/c5" + extstring
        LayerSpriteFileName(13) = dirstring + "/c6" + extstring
        LayerSpriteFileName(14) = dirstring + "/c7" + extstring
        LayerSpriteFileName(15) = dirstring + "/c8" + extstring
        LayerSpriteFileName(16) = dirstring + "/c9" + extstring
        LayerSpriteFileName(17) = dirstring + "/c10" + extstring
        LayerSpriteFileName(18) = dirstring + "/c11" + extstring
        LayerSpriteFileName(19) = dirstring + "/c12" + extstring
        LayerSpriteFileName(20) = dirstring + "/c13" + extstring
        LayerSpriteFileName(21) = dirstring + "/c14" + extstring
        LayerSpriteFileName(22) = dirstring + "/c15" + extstring

        LayerSpriteFileName(23) = dirstring + "/d1" + extstring
        LayerSpriteFileName(24) = dirstring + "/d2" + extstring
        LayerSpriteFileName(25) = dirstring + "/d3" + extstring
        LayerSpriteFileName(26) = dirstring + "/d4" + extstring
        LayerSpriteFileName(27) = dirstring + "/d5" + extstring
        LayerSpriteFileName(28) = dirstring + "/d6" + extstring
        LayerSpriteFileName(29) = dirstring + "/d7" + extstring
        LayerSpriteFileName(30) = dirstring + "/d8" + extstring
        LayerSpriteFileName(31) = dirstring + "/d9" + extstring
        LayerSpriteFileName(32) = dirstring + "/d10" + extstring
        LayerSpriteFileName(33) = dirstring + "/d11" + extstring
        LayerSpriteFileName(34) = dirstring + "/d12" + extstring
        LayerSpriteFileName(35) = dirstring + "/d13" + extstring
        LayerSpriteFileName(36) = dirstring + "/d14" + extstring
        LayerSpriteFileName(37) = dirstring + "/d15" + extstring
        LayerSpriteFileName(38) = dirstring + "/d16" + extstring
        LayerSpriteFileName(39) = dirstring + "/d17" + extstring
        LayerSpriteFileName(40) = dirstring + "/d18" + extstring
        LayerSpriteFileName(41) = dirstring + "/d19" + extstring
        LayerSpriteFileName(42) = dirstring + "/d20" + extstring

        LayerSpriteFileName(43) = dirstring + "/e1" + extstring
        LayerSpriteFileName(44) = dirstring + "/e2" + extstring
        LayerSpriteFileName(45) = dirstring + "/e3" + extstring
        LayerSpriteFileName(46) = dirstring + "/e4" + extstring
        LayerSpriteFileName(47) = dirstring + "/e5" + extstring
        LayerSpriteFileName(48) = dirstring + "/e6" + extstring
        LayerSpriteFileName(49) = dirstring + "/e7" + extstring
        LayerSpriteFileName(50) = dirstring + "/e8" + extstring
        LayerSpriteFileName(51) = dirstring + "/e9" + extstring
        LayerSpriteFileName(52) = dirstring + "/e10" + extstring
        LayerSpriteFileName(53) = dirstring + "/e11" + extstring
        LayerSpriteFileName(54) = dirstring + "/e12" + extstring
        LayerSpriteFileName(55) = dirstring + "/e13" + extstring
        LayerSpriteFileName(56) = dirstring + "/e14" + extstring
        LayerSpriteFileName(57) = dirstring + "/e15" + extstring

        LayerSpriteFileName(58) = dirstring + "/f1" + extstring
        LayerSpriteFileName(59) = dirstring + "/f2" + extstring
        LayerSpriteFileName(60) = dirstring + "/f3" + extstring
        LayerSpriteFileName(61) = dirstring + "/f4" + extstring
        LayerSpriteFileName(62) = dirstring + "/f5" + extstring
        LayerSpriteFileName(63) = dirstring + "/f6" + extstring

        LayerSpriteFileName(64) = dirstring + "/g1" + extstring
        ReloadSpecialSprites()

    End Sub
    ''' <summary>
    ''' Releases the bitmap IDs LoadSprites assigns: seven per sprite, the 64 layer IDs only when
    ''' SpecialLayer is on and UseSheet off, then the sheet, pre-hex picture and pre-hex texture. A
    ''' new ID loaded in LoadSprites needs a matching release here. The ID values are left in the
    ''' fields afterwards.
    ''' </summary>
    Public Sub Kill()
        If BasicSpriteCounter > -1 Then
            Dim a As Integer
            For a = 0 To BasicSpriteCounter
                BitmapStore.RemoveBitmapNr(BasicSpriteID(a))
                BitmapStore.RemoveBitmapNr(BasicSpriteID2(a))
                BitmapStore.RemoveBitmapNr(BasicSpriteID3(a))
                BitmapStore.RemoveBitmapNr(BasicPicID(a))
                BitmapStore.RemoveBitmapNr(SidewaysSPriteID1(a))
                BitmapStore.RemoveBitmapNr(SidewaysSPriteID2(a))
                BitmapStore.RemoveBitmapNr(SidewaysSPriteID3(a))
            Next
        End If
        If SpecialLayer = True Then
            ' Empty branch: with a sheet, LoadSprites never loaded the layer IDs, so none are
            ' released.
            If UseSheet Then
            Else
                Dim a As Integer
                For a = 1 To 64
                    BitmapStore.RemoveBitmapNr(LayerSpriteID(a))
                Next
            End If
        End If
        BitmapStore.RemoveBitmapNr(SheetSpriteID)
        BitmapStore.RemoveBitmapNr(PreHexPicID)
        BitmapStore.RemoveBitmapNr(PreHexTextureID)
    End Sub


    ''' <summary>
    ''' Appends one sprite: grows all eighteen per-sprite arrays by one, stores filename and
    ''' picfilename, names the second, third and sideways files systemgraphics/trans.bmp, and
    ''' registers each file with BitmapStore at once, storing the IDs. PlotLast, PlotBeforeRiver and
    ''' BasicSpriteRandom keep the ReDim Preserve defaults False, False and 0. Example: counter 0
    ''' becomes 1 and every array gets upper bound 1.
    ''' </summary>
    Public Sub AddBasicSprite(ByVal filename As String, ByVal picfilename As String)


        ' The counter is raised first because every ReDim and assignment below uses it as the new
        ' index.
        BasicSpriteCounter = BasicSpriteCounter + 1


        ReDim Preserve BasicSpriteFileName(BasicSpriteCounter)
        ReDim Preserve BasicSpriteID(BasicSpriteCounter)
        ReDim Preserve BasicSpriteFileName2(BasicSpriteCounter)
        ReDim Preserve BasicSpriteID2(BasicSpriteCounter)
        ReDim Preserve BasicSpriteFileName3(BasicSpriteCounter)
        ReDim Preserve BasicSpriteID3(BasicSpriteCounter)
        ReDim Preserve BasicPicFileName(BasicSpriteCounter)
        ReDim Preserve BasicPicID(BasicSpriteCounter)

        ReDim Preserve PlotLast(BasicSpriteCounter)
        ReDim Preserve PlotBeforeRiver(BasicSpriteCounter)
        ReDim Preserve BasicSpriteRandom(BasicSpriteCounter)
        ReDim Preserve OverIsTop(BasicSpriteCounter)

        ReDim Preserve SidewaysSpriteFileName1(BasicSpriteCounter)
        ReDim Preserve SidewaysSpriteFileName2(BasicSpriteCounter)
        ReDim Preserve SidewaysSpriteFileName3(BasicSpriteCounter)

        ReDim Preserve SidewaysSPriteID1(BasicSpriteCounter)
        ReDim Preserve SidewaysSPriteID2(BasicSpriteCounter)
        ReDim Preserve SidewaysSPriteID3(BasicSpriteCounter)



        BasicSpriteFileName(BasicSpriteCounter) = filename
        BasicSpriteID(BasicSpriteCounter) = BitmapStore.AddFile(BasicSpriteFileName(BasicSpriteCounter), False, True, False)

        BasicSpriteFileName2(BasicSpriteCounter) = "systemgraphics/trans.bmp"
        BasicSpriteID2(BasicSpriteCounter) = BitmapStore.AddFile(BasicSpriteFileName2(BasicSpriteCounter), False, True, False)

        BasicSpriteFileName3(BasicSpriteCounter) = "systemgraphics/trans.bmp"
        BasicSpriteID3(BasicSpriteCounter) = BitmapStore.AddFile(BasicSpriteFileName3(BasicSpriteCounter), False, True, False)


        SidewaysSpriteFileName1(BasicSpriteCounter) = "systemgraphics/trans.bmp"
        SidewaysSPriteID1(BasicSpriteCounter) = BitmapStore.AddFile(SidewaysSpriteFileName1(BasicSpriteCounter), False, True, False)

        SidewaysSpriteFileName2(BasicSpriteCounter) = "systemgraphics/trans.bmp"
        SidewaysSPriteID2(BasicSpriteCounter) = BitmapStore.AddFile(SidewaysSpriteFileName2(BasicSpriteCounter), False, True, False)

        SidewaysSpriteFileName3(BasicSpriteCounter) = "systemgraphics/trans.bmp"
        SidewaysSPriteID3(BasicSpriteCounter) = BitmapStore.AddFile(SidewaysSpriteFileName3(BasicSpriteCounter), False, True, False)

        BasicPicFileName(BasicSpriteCounter) = picfilename
        OverIsTop(BasicSpriteCounter) = False
        BasicPicID(BasicSpriteCounter) = BitmapStore.AddFile(BasicPicFileName(BasicSpriteCounter), False, False, False)

    End Sub

    ''' <summary>
    ''' The Replace methods share one pattern: store the new name, pass the old ID to
    ''' BitmapStore.ReloadFile and keep the ID it returns, so name and ID stay paired.
    ''' </summary>
    Public Sub ReplaceSpriteSheet(ByVal filename As String)
        SheetFileName = filename
        SheetSpriteID = BitmapStore.ReloadFile(SheetSpriteID, SheetFileName, False, True, False, False)
    End Sub

    ''' <summary>
    ''' nr indexes the per-sprite arrays and is not checked, so it must lie in
    ''' 0..BasicSpriteCounter.
    ''' </summary>
    Public Sub ReplaceBasicSprite(ByVal nr As Integer, ByVal filename As String)

        BasicSpriteFileName(nr) = filename
        BasicSpriteID(nr) = BitmapStore.ReloadFile(BasicSpriteID(nr), filename, False, True, False, False)

    End Sub

    Public Sub ReplaceBasicSprite2(ByVal nr As Integer, ByVal filename As String)

        BasicSpriteFileName2(nr) = filename
        BasicSpriteID2(nr) = BitmapStore.ReloadFile(BasicSpriteID2(nr), filename, False, True, False, False)

    End Sub

    Public Sub ReplaceBasicSprite3(ByVal nr As Integer, ByVal filename As String)

        BasicSpriteFileName3(nr) = filename
        BasicSpriteID3(nr) = BitmapStore.ReloadFile(BasicSpriteID3(nr), filename, False, True, False, False)

    End Sub
    ''' <summary>
    ''' After reloading, clears the store's simple byte cache slot for the returned ID, setting its
    ''' object to Nothing and its flag to False.
    ''' </summary>
    Public Sub ReplacePreHexTexture(ByVal filename As String)

        PreHexTextureFileName = filename
        PreHexTextureID = BitmapStore.ReloadFile(PreHexTextureID, filename, False, True, False, False)
        BitmapStore.simpleByteCacheObj(PreHexTextureID) = Nothing
        BitmapStore.simpleByteCacheSet(PreHexTextureID) = False

    End Sub

    Public Sub ReplacePicSprite(ByVal nr As Integer, ByVal filename As String)

        BasicPicFileName(nr) = filename
        BasicPicID(nr) = BitmapStore.ReloadFile(BasicPicID(nr), filename, False, False, False, False)


    End Sub

    ''' <summary>
    ''' The arguments run (filename, nr), the reverse of the basic-sprite Replace methods.
    ''' </summary>
    Public Sub ReplaceSidewaysSprite1(ByVal filename As String, ByVal nr As Integer)

        SidewaysSpriteFileName1(nr) = filename
        SidewaysSPriteID1(nr) = BitmapStore.ReloadFile(SidewaysSPriteID1(nr), SidewaysSpriteFileName1(nr), False, False, False, False)


    End Sub
    Public Sub ReplaceSidewaysSprite2(ByVal filename As String, ByVal nr As Integer)

        SidewaysSpriteFileName2(nr) = filename
        SidewaysSPriteID2(nr) = BitmapStore.ReloadFile(SidewaysSPriteID2(nr), SidewaysSpriteFileName2(nr), False, False, False, False)


    End Sub
    Public Sub ReplaceSidewaysSprite3(ByVal filename As String, ByVal nr As Integer)

        SidewaysSpriteFileName3(nr) = filename
        SidewaysSPriteID3(nr) = BitmapStore.ReloadFile(SidewaysSPriteID3(nr), SidewaysSpriteFileName3(nr), False, False, False, False)


    End Sub

    Public Sub ReplacePreHexPicSprite(ByVal filename As String)

        PreHexPicFileName = filename
        PreHexPicID = BitmapStore.ReloadFile(PreHexPicID, filename, False, True, False, False)

    End Sub




    ''' <summary>
    ''' nr is a layer slot, 1..64 in the loops here.
    ''' </summary>
    Public Sub ReplaceSpecialSprite(ByVal nr As Integer, ByVal filename As String)
        LayerSpriteFileName(nr) = filename

        LayerSpriteID(nr) = BitmapStore.ReloadFile(LayerSpriteID(nr), filename, False, True, False, False)

    End Sub


    ''' <summary>
    ''' Registers every stored file name with BitmapStore and saves the returned IDs; required after
    ''' deserialization or Clone, since IDs are not serialized. Layer sprites are skipped when
    ''' UseSheet is set, while the sheet, pre-hex picture and pre-hex texture are always registered;
    ''' Kill releases the same set.
    ''' </summary>
    Public Sub LoadSprites()

        If BasicSpriteCounter > -1 Then
            Dim a As Integer
            For a = 0 To BasicSpriteCounter
                BasicSpriteID(a) = BitmapStore.AddFile(BasicSpriteFileName(a), False, True, False)
                BasicSpriteID2(a) = BitmapStore.AddFile(BasicSpriteFileName2(a), False, True, False)
                BasicSpriteID3(a) = BitmapStore.AddFile(BasicSpriteFileName3(a), False, True, False)
                BasicPicID(a) = BitmapStore.AddFile(BasicPicFileName(a), False, False, False)
                SidewaysSPriteID1(a) = BitmapStore.AddFile(SidewaysSpriteFileName1(a), False, False, False)
                SidewaysSPriteID2(a) = BitmapStore.AddFile(SidewaysSpriteFileName2(a), False, False, False)
                SidewaysSPriteID3(a) = BitmapStore.AddFile(SidewaysSpriteFileName3(a), False, False, False)
            Next
        End If
        If SpecialLayer = True Then
            ' Empty branch: with UseSheet set the layer slots are not loaded one by one.
            If UseSheet Then
            Else
                Dim a As Integer
                For a = 1 To 64
                    LayerSpriteID(a) = BitmapStore.AddFile(LayerSpriteFileName(a), False, True, False)
                Next
            End If
        End If

        PreHexPicID = BitmapStore.AddFile(PreHexPicFileName, False, True, False)
        SheetSpriteID = BitmapStore.AddFile(SheetFileName, False, True, False)

        PreHexTextureID = BitmapStore.AddFile(PreHexTextureFileName, False, True, False)
    End Sub

    ''' <summary>
    ''' For slots 1..64, an ID above 0 counts as already loaded and is reloaded in place with the
    ''' current name; 0 or less gets a fresh AddFile. AutoLoadSpecial calls it after renaming every
    ''' slot. Unlike LoadSprites, it ignores SpecialLayer and UseSheet.
    ''' </summary>
    Public Sub ReloadSpecialSprites()

        Dim a As Integer
        For a = 1 To 64
            If LayerSpriteID(a) > 0 Then
                LayerSpriteID(a) = BitmapStore.ReloadFile(LayerSpriteID(a), LayerSpriteFileName(a), False, True, False, False)
            Else
                LayerSpriteID(a) = BitmapStore.AddFile(LayerSpriteFileName(a), False, True, False)
            End If
        Next
    End Sub
End Class
