Imports System.IO
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary

''' <summary>
''' One regime (side): colours, relations to every other regime (RegimeRel, indexed by regime),
''' researched fields, regime slots, messages, statistics per type and round, action cards, AI
''' layers and the history of its turns. The prebuilt counter bitmaps and sprite IDs are runtime only.
''' </summary>
<Serializable()> Public Class RegimeClass
    Implements ISerializable

    Public Name As String
    Public id As Integer
    Public libId As LibIdClass
    Public People As Integer
    Public UberRegime As Integer
    Public AI As Boolean
    Public Sleep As Boolean
    Public Mirror As Boolean
    Public DipBlock As Boolean
    Public minimumDataUsage As Boolean
    Public PbemPlayer As Integer
    Public PassWord As String
    Public RandomCode As Integer
    Public FirstRound As Integer
    Public Version As Integer
    Public subVersion As String
    Public ResPts As Integer
    Public ProdBonus As Integer
    Public BaseMorale As Integer
    Public OfficerPool As Integer
    Public FerryEffectivity As Integer
    Public ExtraGraphicUse As Integer
    Public UnitNumber As Integer
    Public HQNumber As Integer
    Public UnitName As String
    Public HQName As String
    Public Red As Integer
    Public Green As Integer
    Public Blue As Integer
    Public Red2 As Integer
    Public Green2 As Integer
    Public Blue2 As Integer
    Public Red3 As Integer
    Public Green3 As Integer
    Public Blue3 As Integer
    Public Red4 As Integer
    Public Green4 As Integer
    Public Blue4 As Integer
    Public HQSpriteOverrule As Boolean
    Public HQSpriteFileName As String
    Public NationalIconFileName As String
    Public RoundelIconFileName As String
    ''' <summary>
    ''' Set by LoadSprites from the three file names above and handed back to BitmapStore by Kill;
    ''' GetObjectData does not save them, so a loaded or cloned regime holds 0 here until
    ''' LoadSprites runs.
    ''' </summary>
    Public HQSpriteNr As Integer ' runtime
    Public NationalIconSprite As Integer ' runtime
    Public RoundelIconSprite As Integer ' runtime

    ''' <summary>
    ''' RegimeRel and RegimeOffer are always resized together (the constructor, AddRegime,
    ''' Removeregime), so index r names the same regime in both; the one-element start is replaced
    ''' by the constructor's ReDim.
    ''' </summary>
    Public RegimeRel() As Integer = New Integer(0) {}
    Public RegimeOffer() As Integer = New Integer(0) {}
    ''' <summary>
    ''' Indexed by research field; the constructor sizes it to researchCounter and
    ''' AddResField/RemoveResField keep it in step with the field list.
    ''' </summary>
    Public ResField() As Boolean = New Boolean(0) {}
    ''' <summary>
    ''' These four arrays start with a fixed 500 entries (0 to 499); the serialization constructor
    ''' replaces them with the stored arrays, so a loaded regime keeps whatever length was saved.
    ''' </summary>
    Public RegimeSlot(499) As Integer
    Public TempRegimeSlotPredict(499) As Integer
    Public TempRegimeSlotIncrease(499) As Integer
    Public LastTempRegimeSlotPredict(499) As Integer
    Public TempPPIncrease As Integer

    ''' <summary>
    ''' The constructor sets this to -1 for no messages but leaves the one-element message arrays as
    ''' they are, so loops over messages should stop at MessCounter rather than at an array's upper
    ''' bound.
    ''' </summary>
    Public MessCounter As Integer
    Public MessString() As String = New String(0) {}
    Public MessBackPic() As Integer = New Integer(0) {}
    Public MessFrontPic() As Integer = New Integer(0) {}
    Public MessWav() As String = New String(0) {}
    Public MesStyle() As Integer = New Integer(0) {}
    Public MesNote() As String = New String(0) {}
    Public MesNote2() As String = New String(0) {}
    Public MesGroup() As Integer = New Integer(0) {}
    Public MesName() As String = New String(0) {}
    Public MesChosen() As Integer = New Integer(0) {}
    Public MesHideFromStart() As Boolean = New Boolean(0) {}
    Public MesHideFromTab() As Boolean = New Boolean(0) {}

    ''' <summary>Statistics by SF type or item type (first index) and round (second index).</summary>
    Public SKills(0, 0) As Integer
    ''' <summary>
    ''' The constructor sizes SKills, SLoss and SPresent to SFTypeCounter+1 rows and Round+2
    ''' columns: with SFTypeCounter 9 and Round 5 each is 10 x 7; SProd uses ItemTypeCounter for its
    ''' rows instead.
    ''' </summary>
    Public SLoss(0, 0) As Integer
    Public SPresent(0, 0) As Integer
    Public SProd(0, 0) As Integer
    ''' <summary>
    ''' One entry per SF type for SASKilled and one per item type for SASProdLost, with no round
    ''' dimension.
    ''' </summary>
    Public SASKilled() As Integer = New Integer(0) {}
    Public SASProdLost() As Integer = New Integer(0) {}
    Public SASSupplyLost As Integer
    Public SASSupplyKilled As Integer
    ''' <summary>
    ''' Three fixed rows (0 to 2), with columns per round sized like the statistics above, so Round
    ''' 5 gives 3 x 7.
    ''' </summary>
    Public ExtraStat(2, 0) As Integer

    ''' <summary>
    ''' ActionCardCounter is the last used index of ActionCard, -1 for an empty hand; AddActionCard
    ''' and RemoveActionCard keep the array at ActionCardCounter+1 entries except when the hand
    ''' empties, where one stale entry is left.
    ''' </summary>
    Public ActionCardCounter As Integer
    Public ActionCard() As Integer = New Integer(0) {}
    Public UseAlternateActionCardPics As Boolean
    ''' <summary>
    ''' ActionCardHistory and ActionCardHistoryRound are parallel: entry i is a card and the round
    ''' it was recorded in, both grown by AddActionCardHistory.
    ''' </summary>
    Public ActionCardHistoryCounter As Integer
    Public ActionCardHistory() As Integer = New Integer(0) {}
    Public ActionCardHistoryRound() As Integer = New Integer(0) {}

    ''' <summary>
    ''' AIConservative starts at 1 in the constructor; the other AI settings start at 0.
    ''' </summary>
    Public AIConservative As Integer
    Public AIStance As Integer
    Public AIHelpMove As Integer
    Public AIHelpCombat As Integer
    Public AIHelpStrategic As Integer
    ''' <summary>
    ''' The constructor gives AIVP and AIPower one matrix each, sized to map 0; AIDefense and
    ''' OldAINarrow keep their single element at Nothing until other code fills them.
    ''' </summary>
    Public AIVP(0) As MapMatrix2
    Public AIPower(0) As MapMatrix2
    Public AIDefense(0) As MapMatrix2
    Public OldAINarrow(0) As MapMatrix2
    ''' <summary>
    ''' Set to -1 by the constructor; the AI group arrays below are not grown by any code in this
    ''' class.
    ''' </summary>
    Public AIGroupCounter As Integer
    Public AIGroupType() As Integer = New Integer(0) {}
    Public AIGroupName() As String = New String(0) {}
    Public AIGroupHis() As Integer = New Integer(0) {}
    Public AIGroupLastAttack() As Integer = New Integer(0) {}
    Public AIGroupLastDefend() As Integer = New Integer(0) {}
    Public AIGroupLastFollowUp() As Integer = New Integer(0) {}
    Public AIGroupLastFallBack() As Integer = New Integer(0) {}
    Public AICorpsTopGroup() As Integer = New Integer(0) {}
    Public LisPoints(0, 0, 0) As Integer

    ''' <summary>History of the turns, one matrix per map, and the recorded steps.</summary>
    Public HistoryForce() As MapMatrix2 = New MapMatrix2(0) {}
    ''' <summary>
    ''' All five history arrays hold one matrix per map and are sized, grown and shrunk together
    ''' (constructor, AddMap, RemoveMap), so index m is the same map in each.
    ''' </summary>
    Public HistorySFType() As MapMatrix2 = New MapMatrix2(0) {}
    Public HistoryOwner() As MapMatrix2 = New MapMatrix2(0) {}
    Public HistoryHis() As MapMatrix2 = New MapMatrix2(0) {}
    Public HistoryDepth() As MapMatrix2 = New MapMatrix2(0) {}
    ''' <summary>
    ''' -1 in a new regime; HistoryStep stays a one-element array until steps are recorded
    ''' elsewhere.
    ''' </summary>
    Public HistoryStepCounter As Integer
    Public HistoryStep() As HistoryStepClass = New HistoryStepClass(0) {}

    ''' <summary>
    ''' These settings are saved and restored with the regime; nothing in this class reads them.
    ''' </summary>
    Public LoadResearchTransfer As Boolean
    Public LoadTransferUnit As Boolean
    Public LoadTransferHistorical As Boolean
    Public LoadAreaSlot As Integer
    Public LoadPerHex As Integer

    ''' <summary>
    ''' Built by the DoTempCounter methods from the regime colour and never serialized, so a new,
    ''' loaded or cloned regime has them at Nothing until one of those methods runs.
    ''' </summary>
    Public TempCounter As Bitmap ' runtime
    Public TempCounterHigh As Bitmap ' runtime
    Public TempCounterBig As Bitmap ' runtime
    Public TempCounterBigHigh As Bitmap ' runtime
    Public TempCountersmall As Bitmap ' runtime
    Public TempCountersmallHigh As Bitmap ' runtime

    ''' <summary>A new regime with relations to regimes 0..regimeCounter, fields 0..researchCounter and the statistics of tdata.</summary>
    Public Sub New(ByVal hardcoded As Integer, ByVal regimeCounter As Integer, ByVal researchCounter As Integer, ByRef tdata As DataClass, Optional ByVal tMinimumDataUsage As Boolean = False)
        ' Defaults for a new regime: -1 marks the id, people, uber regime, officer pool and extra
        ' graphic as unset, and the three sprite files point at the same transparent system
        ' graphic.
        Name = "New Regime"
        AIConservative = 1
        libId = New LibIdClass
        id = -1
        People = -1
        UberRegime = -1
        OfficerPool = -1
        ExtraGraphicUse = -1
        PassWord = ""
        subVersion = ""
        UnitName = "Unit"
        HQName = "HQ"
        HQSpriteFileName = "systemgraphics/trans.bmp"
        NationalIconFileName = "systemgraphics/trans.bmp"
        RoundelIconFileName = "systemgraphics/trans.bmp"
        Red = 128
        Green = 128
        Blue = 128
        minimumDataUsage = tMinimumDataUsage
        ' ReDim to regimeCounter gives entries 0 to regimeCounter, all 0, so a game with 4 regimes
        ' (counter 3) gets 4 relation and 4 offer entries.
        ReDim RegimeRel(regimeCounter)
        ReDim RegimeOffer(regimeCounter)
        ReDim ResField(researchCounter)
        ' Every counter starts at -1, meaning its list is empty although its array keeps one
        ' element.
        MessCounter = -1
        ActionCardCounter = -1
        ActionCardHistoryCounter = -1
        AIGroupCounter = -1
        HistoryStepCounter = -1
        ' The Round+1 upper bound gives columns 0 to Round+1, so the current round and the next
        ' both have a slot; a game at round 0 gets two columns.
        ReDim SKills(tdata.SFTypeCounter, tdata.Round + 1)
        ReDim SLoss(tdata.SFTypeCounter, tdata.Round + 1)
        ReDim SPresent(tdata.SFTypeCounter, tdata.Round + 1)
        ReDim SASKilled(tdata.SFTypeCounter)
        ReDim SProd(tdata.ItemTypeCounter, tdata.Round + 1)
        ReDim SASProdLost(tdata.ItemTypeCounter)
        ReDim ExtraStat(2, tdata.Round + 1)
        ' Only map 0 gets AI matrices, sized from its width and height, whatever MapCounter is.
        AIVP(0) = New MapMatrix2(tdata.MapObj(0).MapWidth, tdata.MapObj(0).MapHeight)
        AIPower(0) = New MapMatrix2(tdata.MapObj(0).MapWidth, tdata.MapObj(0).MapHeight)
        ReDim HistoryForce(tdata.MapCounter)
        ReDim HistorySFType(tdata.MapCounter)
        ReDim HistoryOwner(tdata.MapCounter)
        ReDim HistoryHis(tdata.MapCounter)
        ReDim HistoryDepth(tdata.MapCounter)
        ' Each map m from 0 to MapCounter gets fresh history matrices of its own size, so maps of
        ' different sizes each have matching matrices.
        For m As Integer = 0 To tdata.MapCounter
            SetHistoryMap(m, tdata.MapObj(m).MapWidth, tdata.MapObj(m).MapHeight)
        Next
    End Sub

    ''' <summary>
    ''' Replaces all five history matrices at index m with new ones of w by h; both the constructor
    ''' and AddMap depend on the arrays already reaching index m.
    ''' </summary>
    Private Sub SetHistoryMap(ByVal m As Integer, ByVal w As Integer, ByVal h As Integer)
        HistoryForce(m) = New MapMatrix2(w, h)
        HistorySFType(m) = New MapMatrix2(w, h)
        HistoryOwner(m) = New MapMatrix2(w, h)
        HistoryHis(m) = New MapMatrix2(w, h)
        HistoryDepth(m) = New MapMatrix2(w, h)
    End Sub

    ''' <summary>Relation and offer entries for a regime added at the end.</summary>
    Public Sub AddRegime()
        ' n is one past the current upper bound: with 3 regimes (0 to 2) n is 3, and ReDim
        ' Preserve keeps entries 0 to 2 and adds entry 3 at 0.
        Dim n As Integer = RegimeRel.GetUpperBound(0) + 1
        ReDim Preserve RegimeRel(n)
        ReDim Preserve RegimeOffer(n)
    End Sub

    ''' <summary>Drops the entries of regime nr; the entries above move down one.</summary>
    Public Sub Removeregime(ByVal nr As Integer)
        ' Both arrays lose the same index, so relation and offer entries stay aligned for the
        ' regimes that remain.
        HexClass.RemoveAt(RegimeRel, nr)
        HexClass.RemoveAt(RegimeOffer, nr)
    End Sub

    Public Sub AddResField()
        ' Adds one research field at the end, starting as False, with the earlier fields kept.
        ReDim Preserve ResField(ResField.GetUpperBound(0) + 1)
    End Sub

    Public Sub RemoveResField(ByVal nr As Integer)
        ' Drops field nr so this array keeps matching the field numbering after a field is
        ' deleted.
        HexClass.RemoveAt(ResField, nr)
    End Sub

    Public Sub AddMap(ByVal w As Integer, ByVal h As Integer)
        ' m is the new map's index: with maps 0 and 1 it is 2; all five arrays grow to m before
        ' SetHistoryMap fills index m with w by h matrices.
        Dim m As Integer = HistoryForce.GetUpperBound(0) + 1
        ReDim Preserve HistoryForce(m)
        ReDim Preserve HistorySFType(m)
        ReDim Preserve HistoryOwner(m)
        ReDim Preserve HistoryHis(m)
        ReDim Preserve HistoryDepth(m)
        SetHistoryMap(m, w, h)
    End Sub

    Public Sub RemoveMap(ByVal nr As Integer)
        ' Each of the five arrays drops map nr, so index m keeps pointing at the same map in every
        ' history array.
        HexClass.RemoveAt(HistoryForce, nr)
        HexClass.RemoveAt(HistorySFType, nr)
        HexClass.RemoveAt(HistoryOwner, nr)
        HexClass.RemoveAt(HistoryHis, nr)
        HexClass.RemoveAt(HistoryDepth, nr)
    End Sub

    Public Sub AddActionCard(ByVal cardnr As Integer)
        ' The counter goes up first so the ReDim makes room at the new last index: from an empty
        ' hand (-1) the counter becomes 0, the array has one entry and the card goes in at 0.
        ActionCardCounter += 1
        ReDim Preserve ActionCard(ActionCardCounter)
        ActionCard(ActionCardCounter) = cardnr
    End Sub

    ''' <summary>Removes the card in hand position nr.</summary>
    Public Sub RemoveActionCard(ByVal nr As Integer)
        ' Shifts the later cards down one; nr must lie between 0 and ActionCardCounter. With cards
        ' 7, 3, 9 (counter 2) and nr 1, the loop gives 7, 9, 9, the counter becomes 1 and the
        ' ReDim trims to 7, 9.
        For i As Integer = nr To ActionCardCounter - 1
            ActionCard(i) = ActionCard(i + 1)
        Next
        ActionCardCounter -= 1
        ' When the last card goes the counter is -1 and the ReDim is skipped, because ReDim to -1
        ' would leave an empty array rather than the one-element array the rest of the class
        ' starts from.
        If ActionCardCounter > -1 Then ReDim Preserve ActionCard(ActionCardCounter)
    End Sub

    Public Sub AddActionCardHistory(ByVal cardnr As Integer, ByVal round As Integer)
        ' Both arrays grow to the same new index before being written, so card and round stay
        ' paired at each index.
        ActionCardHistoryCounter += 1
        ReDim Preserve ActionCardHistory(ActionCardHistoryCounter)
        ReDim Preserve ActionCardHistoryRound(ActionCardHistoryCounter)
        ActionCardHistory(ActionCardHistoryCounter) = cardnr
        ActionCardHistoryRound(ActionCardHistoryCounter) = round
    End Sub

    ''' <summary>The regime's counter: the default counter tinted with the regime colour; the high one lit up by 0.4.</summary>
    Private Function MakeCounter(ByVal bitmapNr As Integer, ByVal plus As Single) As Bitmap
        ' The counter keeps the size of the source bitmap; the new bitmap is made transparent
        ' before drawing, so pixels the source leaves empty stay see-through.
        Dim src As Bitmap = BitmapStore.GetBitmap(bitmapNr, 0)
        Dim b As New Bitmap(src.Width, src.Height)
        b.MakeTransparent()
        Dim g As Graphics = Graphics.FromImage(b)
        ' Each channel is passed as a value from -1 up to 0: Red 128 with plus 0 gives -1 +
        ' 128/256 = -0.5, and with plus 0.4 gives -1 + 128.4/256, about -0.498; a sum of 256 or
        ' more is capped at 0.
        DrawMod.Draw(g, src, 0, 0, -1 + Math.Min(1, (plus + Red) / 256), -1 + Math.Min(1, (plus + Green) / 256), -1 + Math.Min(1, (plus + Blue) / 256), 1)
        ' The Graphics object is released here; the returned bitmap belongs to the caller, which
        ' stores it in one of the TempCounter fields.
        g.Dispose()
        Return b
    End Function

    Public Sub DoTempCounter()
        ' Each DoTempCounter method builds one size of counter in a plain and a high variant from
        ' the current Red, Green and Blue, so it has to run again after those colours change.
        TempCounter = MakeCounter(TGame.DEFAULTCOUNTER, 0)
        TempCounterHigh = MakeCounter(TGame.DEFAULTCOUNTER, 0.4)
    End Sub

    Public Sub DoTempCounterBig()
        TempCounterBig = MakeCounter(TGame.DEFAULTCOUNTERBIG, 0)
        TempCounterBigHigh = MakeCounter(TGame.DEFAULTCOUNTERBIG, 0.4)
    End Sub

    Public Sub DoTempCounterSmall()
        TempCountersmall = MakeCounter(TGame.DEFAULTCOUNTERSMALL, 0)
        TempCountersmallHigh = MakeCounter(TGame.DEFAULTCOUNTERSMALL, 0.4)
    End Sub

    ''' <summary>Loads the sprites and drops the prebuilt counters so they follow the current colours.</summary>
    Public Sub LoadSprites()
        ' The returned numbers are kept so Kill can later remove the same three bitmaps from
        ' BitmapStore.
        HQSpriteNr = BitmapStore.AddFile(HQSpriteFileName, False, True, False)
        NationalIconSprite = BitmapStore.AddFile(NationalIconFileName, False, True, False)
        RoundelIconSprite = BitmapStore.AddFile(RoundelIconFileName, False, True, False)
        TempCounter = Nothing
        TempCounterBig = Nothing
        TempCountersmall = Nothing
    End Sub

    ''' <summary>
    ''' Frees only the three sprites loaded by LoadSprites; the counter bitmaps are left to the
    ''' regime's fields.
    ''' </summary>
    Public Sub Kill()
        BitmapStore.RemoveBitmapNr(HQSpriteNr)
        BitmapStore.RemoveBitmapNr(NationalIconSprite)
        BitmapStore.RemoveBitmapNr(RoundelIconSprite)
    End Sub

#Region "Serialization"
    ''' <summary>
    ''' Every field saved here is read back under the same key by the serialization constructor
    ''' below, so a field added to the class needs a line in both; the sprite numbers and counter
    ''' bitmaps are left out on purpose, as they are rebuilt at runtime.
    ''' </summary>
    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("Name", Name)
        info.AddValue("id", id)
        info.AddValue("libId", libId)
        info.AddValue("People", People)
        info.AddValue("UberRegime", UberRegime)
        info.AddValue("AI", AI)
        info.AddValue("Sleep", Sleep)
        info.AddValue("Mirror", Mirror)
        info.AddValue("DipBlock", DipBlock)
        info.AddValue("minimumDataUsage", minimumDataUsage)
        info.AddValue("PbemPlayer", PbemPlayer)
        info.AddValue("PassWord", PassWord)
        info.AddValue("RandomCode", RandomCode)
        info.AddValue("FirstRound", FirstRound)
        info.AddValue("Version", Version)
        info.AddValue("subVersion", subVersion)
        info.AddValue("ResPts", ResPts)
        info.AddValue("ProdBonus", ProdBonus)
        info.AddValue("BaseMorale", BaseMorale)
        info.AddValue("OfficerPool", OfficerPool)
        info.AddValue("FerryEffectivity", FerryEffectivity)
        info.AddValue("ExtraGraphicUse", ExtraGraphicUse)
        info.AddValue("UnitNumber", UnitNumber)
        info.AddValue("HQNumber", HQNumber)
        info.AddValue("UnitName", UnitName)
        info.AddValue("HQName", HQName)
        info.AddValue("Red", Red)
        info.AddValue("Green", Green)
        info.AddValue("Blue", Blue)
        info.AddValue("Red2", Red2)
        info.AddValue("Green2", Green2)
        info.AddValue("Blue2", Blue2)
        info.AddValue("Red3", Red3)
        info.AddValue("Green3", Green3)
        info.AddValue("Blue3", Blue3)
        info.AddValue("Red4", Red4)
        info.AddValue("Green4", Green4)
        info.AddValue("Blue4", Blue4)
        info.AddValue("HQSpriteOverrule", HQSpriteOverrule)
        info.AddValue("HQSpriteFileName", HQSpriteFileName)
        info.AddValue("NationalIconFileName", NationalIconFileName)
        info.AddValue("RoundelIconFileName", RoundelIconFileName)
        ' Arrays are saved whole, including any entries past the counters that track how much of
        ' them is in use.
        info.AddValue("RegimeRel", RegimeRel)
        info.AddValue("RegimeOffer", RegimeOffer)
        info.AddValue("ResField", ResField)
        info.AddValue("RegimeSlot", RegimeSlot)
        info.AddValue("TempRegimeSlotPredict", TempRegimeSlotPredict)
        info.AddValue("TempRegimeSlotIncrease", TempRegimeSlotIncrease)
        info.AddValue("LastTempRegimeSlotPredict", LastTempRegimeSlotPredict)
        info.AddValue("TempPPIncrease", TempPPIncrease)
        info.AddValue("MessCounter", MessCounter)
        info.AddValue("MessString", MessString)
        info.AddValue("MessBackPic", MessBackPic)
        info.AddValue("MessFrontPic", MessFrontPic)
        info.AddValue("MessWav", MessWav)
        info.AddValue("MesStyle", MesStyle)
        info.AddValue("MesNote", MesNote)
        info.AddValue("MesNote2", MesNote2)
        info.AddValue("MesGroup", MesGroup)
        info.AddValue("MesName", MesName)
        info.AddValue("MesChosen", MesChosen)
        info.AddValue("MesHideFromStart", MesHideFromStart)
        info.AddValue("MesHideFromTab", MesHideFromTab)
        ' The statistics tables are saved as two-dimensional arrays and read back with the same
        ' Integer(,) type.
        info.AddValue("SKills", SKills)
        info.AddValue("SLoss", SLoss)
        info.AddValue("SPresent", SPresent)
        info.AddValue("SProd", SProd)
        info.AddValue("SASKilled", SASKilled)
        info.AddValue("SASProdLost", SASProdLost)
        info.AddValue("SASSupplyLost", SASSupplyLost)
        info.AddValue("SASSupplyKilled", SASSupplyKilled)
        info.AddValue("ExtraStat", ExtraStat)
        info.AddValue("ActionCardCounter", ActionCardCounter)
        info.AddValue("ActionCard", ActionCard)
        info.AddValue("UseAlternateActionCardPics", UseAlternateActionCardPics)
        info.AddValue("ActionCardHistoryCounter", ActionCardHistoryCounter)
        info.AddValue("ActionCardHistory", ActionCardHistory)
        info.AddValue("ActionCardHistoryRound", ActionCardHistoryRound)
        info.AddValue("AIConservative", AIConservative)
        info.AddValue("AIStance", AIStance)
        info.AddValue("AIHelpMove", AIHelpMove)
        info.AddValue("AIHelpCombat", AIHelpCombat)
        info.AddValue("AIHelpStrategic", AIHelpStrategic)
        info.AddValue("AIVP", AIVP)
        info.AddValue("AIPower", AIPower)
        info.AddValue("AIDefense", AIDefense)
        info.AddValue("OldAINarrow", OldAINarrow)
        info.AddValue("AIGroupCounter", AIGroupCounter)
        info.AddValue("AIGroupType", AIGroupType)
        info.AddValue("AIGroupName", AIGroupName)
        info.AddValue("AIGroupHis", AIGroupHis)
        info.AddValue("AIGroupLastAttack", AIGroupLastAttack)
        info.AddValue("AIGroupLastDefend", AIGroupLastDefend)
        info.AddValue("AIGroupLastFollowUp", AIGroupLastFollowUp)
        info.AddValue("AIGroupLastFallBack", AIGroupLastFallBack)
        info.AddValue("AICorpsTopGroup", AICorpsTopGroup)
        info.AddValue("LisPoints", LisPoints)
        ' One matrix per map, in map order, so after loading index m still matches map m.
        info.AddValue("HistoryForce", HistoryForce)
        info.AddValue("HistorySFType", HistorySFType)
        info.AddValue("HistoryOwner", HistoryOwner)
        info.AddValue("HistoryHis", HistoryHis)
        info.AddValue("HistoryDepth", HistoryDepth)
        info.AddValue("HistoryStepCounter", HistoryStepCounter)
        info.AddValue("HistoryStep", HistoryStep)
        info.AddValue("LoadResearchTransfer", LoadResearchTransfer)
        info.AddValue("LoadTransferUnit", LoadTransferUnit)
        info.AddValue("LoadTransferHistorical", LoadTransferHistorical)
        info.AddValue("LoadAreaSlot", LoadAreaSlot)
        info.AddValue("LoadPerHex", LoadPerHex)
    End Sub

    ''' <summary>
    ''' Reads every value GetObjectData wrote; SerializationInfo throws when a key is missing, so
    ''' each name here must match the one used when saving.
    ''' </summary>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Name = info.GetString("Name")
        id = info.GetInt32("id")
        libId = DirectCast(info.GetValue("libId", GetType(LibIdClass)), LibIdClass)
        People = info.GetInt32("People")
        UberRegime = info.GetInt32("UberRegime")
        AI = info.GetBoolean("AI")
        Sleep = info.GetBoolean("Sleep")
        Mirror = info.GetBoolean("Mirror")
        DipBlock = info.GetBoolean("DipBlock")
        minimumDataUsage = info.GetBoolean("minimumDataUsage")
        PbemPlayer = info.GetInt32("PbemPlayer")
        PassWord = info.GetString("PassWord")
        RandomCode = info.GetInt32("RandomCode")
        FirstRound = info.GetInt32("FirstRound")
        Version = info.GetInt32("Version")
        subVersion = info.GetString("subVersion")
        ResPts = info.GetInt32("ResPts")
        ProdBonus = info.GetInt32("ProdBonus")
        BaseMorale = info.GetInt32("BaseMorale")
        OfficerPool = info.GetInt32("OfficerPool")
        FerryEffectivity = info.GetInt32("FerryEffectivity")
        ExtraGraphicUse = info.GetInt32("ExtraGraphicUse")
        UnitNumber = info.GetInt32("UnitNumber")
        HQNumber = info.GetInt32("HQNumber")
        UnitName = info.GetString("UnitName")
        HQName = info.GetString("HQName")
        Red = info.GetInt32("Red")
        Green = info.GetInt32("Green")
        Blue = info.GetInt32("Blue")
        Red2 = info.GetInt32("Red2")
        Green2 = info.GetInt32("Green2")
        Blue2 = info.GetInt32("Blue2")
        Red3 = info.GetInt32("Red3")
        Green3 = info.GetInt32("Green3")
        Blue3 = info.GetInt32("Blue3")
        Red4 = info.GetInt32("Red4")
        Green4 = info.GetInt32("Green4")
        Blue4 = info.GetInt32("Blue4")
        HQSpriteOverrule = info.GetBoolean("HQSpriteOverrule")
        HQSpriteFileName = info.GetString("HQSpriteFileName")
        NationalIconFileName = info.GetString("NationalIconFileName")
        RoundelIconFileName = info.GetString("RoundelIconFileName")
        ' Arrays are taken as stored, so their lengths come from the saved data and not from the
        ' regime or field counts of the game now loaded.
        RegimeRel = DirectCast(info.GetValue("RegimeRel", GetType(Integer())), Integer())
        RegimeOffer = DirectCast(info.GetValue("RegimeOffer", GetType(Integer())), Integer())
        ResField = DirectCast(info.GetValue("ResField", GetType(Boolean())), Boolean())
        RegimeSlot = DirectCast(info.GetValue("RegimeSlot", GetType(Integer())), Integer())
        TempRegimeSlotPredict = DirectCast(info.GetValue("TempRegimeSlotPredict", GetType(Integer())), Integer())
        TempRegimeSlotIncrease = DirectCast(info.GetValue("TempRegimeSlotIncrease", GetType(Integer())), Integer())
        LastTempRegimeSlotPredict = DirectCast(info.GetValue("LastTempRegimeSlotPredict", GetType(Integer())), Integer())
        TempPPIncrease = info.GetInt32("TempPPIncrease")
        MessCounter = info.GetInt32("MessCounter")
        MessString = DirectCast(info.GetValue("MessString", GetType(String())), String())
        MessBackPic = DirectCast(info.GetValue("MessBackPic", GetType(Integer())), Integer())
        MessFrontPic = DirectCast(info.GetValue("MessFrontPic", GetType(Integer())), Integer())
        MessWav = DirectCast(info.GetValue("MessWav", GetType(String())), String())
        MesStyle = DirectCast(info.GetValue("MesStyle", GetType(Integer())), Integer())
        MesNote = DirectCast(info.GetValue("MesNote", GetType(String())), String())
        MesNote2 = DirectCast(info.GetValue("MesNote2", GetType(String())), String())
        MesGroup = DirectCast(info.GetValue("MesGroup", GetType(Integer())), Integer())
        MesName = DirectCast(info.GetValue("MesName", GetType(String())), String())
        MesChosen = DirectCast(info.GetValue("MesChosen", GetType(Integer())), Integer())
        MesHideFromStart = DirectCast(info.GetValue("MesHideFromStart", GetType(Boolean())), Boolean())
        MesHideFromTab = DirectCast(info.GetValue("MesHideFromTab", GetType(Boolean())), Boolean())
        ' The two-dimensional statistics keep the row and round sizes they had when saved.
        SKills = DirectCast(info.GetValue("SKills", GetType(Integer(,))), Integer(,))
        SLoss = DirectCast(info.GetValue("SLoss", GetType(Integer(,))), Integer(,))
        SPresent = DirectCast(info.GetValue("SPresent", GetType(Integer(,))), Integer(,))
        SProd = DirectCast(info.GetValue("SProd", GetType(Integer(,))), Integer(,))
        SASKilled = DirectCast(info.GetValue("SASKilled", GetType(Integer())), Integer())
        SASProdLost = DirectCast(info.GetValue("SASProdLost", GetType(Integer())), Integer())
        SASSupplyLost = info.GetInt32("SASSupplyLost")
        SASSupplyKilled = info.GetInt32("SASSupplyKilled")
        ExtraStat = DirectCast(info.GetValue("ExtraStat", GetType(Integer(,))), Integer(,))
        ActionCardCounter = info.GetInt32("ActionCardCounter")
        ActionCard = DirectCast(info.GetValue("ActionCard", GetType(Integer())), Integer())
        UseAlternateActionCardPics = info.GetBoolean("UseAlternateActionCardPics")
        ActionCardHistoryCounter = info.GetInt32("ActionCardHistoryCounter")
        ActionCardHistory = DirectCast(info.GetValue("ActionCardHistory", GetType(Integer())), Integer())
        ActionCardHistoryRound = DirectCast(info.GetValue("ActionCardHistoryRound", GetType(Integer())), Integer())
        AIConservative = info.GetInt32("AIConservative")
        AIStance = info.GetInt32("AIStance")
        AIHelpMove = info.GetInt32("AIHelpMove")
        AIHelpCombat = info.GetInt32("AIHelpCombat")
        AIHelpStrategic = info.GetInt32("AIHelpStrategic")
        ' The AI matrix arrays are restored as they were saved, including any Nothing elements.
        AIVP = DirectCast(info.GetValue("AIVP", GetType(MapMatrix2())), MapMatrix2())
        AIPower = DirectCast(info.GetValue("AIPower", GetType(MapMatrix2())), MapMatrix2())
        AIDefense = DirectCast(info.GetValue("AIDefense", GetType(MapMatrix2())), MapMatrix2())
        OldAINarrow = DirectCast(info.GetValue("OldAINarrow", GetType(MapMatrix2())), MapMatrix2())
        AIGroupCounter = info.GetInt32("AIGroupCounter")
        AIGroupType = DirectCast(info.GetValue("AIGroupType", GetType(Integer())), Integer())
        AIGroupName = DirectCast(info.GetValue("AIGroupName", GetType(String())), String())
        AIGroupHis = DirectCast(info.GetValue("AIGroupHis", GetType(Integer())), Integer())
        AIGroupLastAttack = DirectCast(info.GetValue("AIGroupLastAttack", GetType(Integer())), Integer())
        AIGroupLastDefend = DirectCast(info.GetValue("AIGroupLastDefend", GetType(Integer())), Integer())
        AIGroupLastFollowUp = DirectCast(info.GetValue("AIGroupLastFollowUp", GetType(Integer())), Integer())
        AIGroupLastFallBack = DirectCast(info.GetValue("AIGroupLastFallBack", GetType(Integer())), Integer())
        AICorpsTopGroup = DirectCast(info.GetValue("AICorpsTopGroup", GetType(Integer())), Integer())
        LisPoints = DirectCast(info.GetValue("LisPoints", GetType(Integer(,,))), Integer(,,))
        ' The history arrays are restored with one matrix per saved map, so they only match the
        ' game's maps if the map list is unchanged since saving.
        HistoryForce = DirectCast(info.GetValue("HistoryForce", GetType(MapMatrix2())), MapMatrix2())
        HistorySFType = DirectCast(info.GetValue("HistorySFType", GetType(MapMatrix2())), MapMatrix2())
        HistoryOwner = DirectCast(info.GetValue("HistoryOwner", GetType(MapMatrix2())), MapMatrix2())
        HistoryHis = DirectCast(info.GetValue("HistoryHis", GetType(MapMatrix2())), MapMatrix2())
        HistoryDepth = DirectCast(info.GetValue("HistoryDepth", GetType(MapMatrix2())), MapMatrix2())
        HistoryStepCounter = info.GetInt32("HistoryStepCounter")
        ' The recorded steps come back as saved, alongside HistoryStepCounter read just above.
        HistoryStep = DirectCast(info.GetValue("HistoryStep", GetType(HistoryStepClass())), HistoryStepClass())
        LoadResearchTransfer = info.GetBoolean("LoadResearchTransfer")
        LoadTransferUnit = info.GetBoolean("LoadTransferUnit")
        LoadTransferHistorical = info.GetBoolean("LoadTransferHistorical")
        LoadAreaSlot = info.GetInt32("LoadAreaSlot")
        LoadPerHex = info.GetInt32("LoadPerHex")
    End Sub

    ''' <summary>
    ''' Makes a deep copy by serializing the regime into memory and reading it back, so the copy
    ''' shares no arrays or matrices with the original; runtime fields are not carried over, so the
    ''' copy needs LoadSprites and a DoTempCounter call before it can be drawn.
    ''' </summary>
    Public Function Clone() As RegimeClass
        Dim bf As New BinaryFormatter
        Dim ms As New MemoryStream
        bf.Serialize(ms, Me)
        ' The stream must be rewound to its start after writing, or Deserialize would begin
        ' reading at the end of the data.
        ms.Position = 0
        Return DirectCast(bf.Deserialize(ms), RegimeClass)
    End Function
#End Region
End Class
