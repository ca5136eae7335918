Imports System.IO

''' <summary>
''' The interface and editor state of the running program: what is selected, the order being
''' given, the scratch matrices of path and range searches, popup arguments and results, and the
''' PBEM++ exchange with the server. The preferences in SavedFields are kept between runs in a
''' plain text file (editobj.txt, one "Name=Value" per line): New(path) reads it, Save(path)
''' writes it. Everything else starts fresh.
''' </summary>
Public Class EditClass
    ''' <summary>Called by Form1 after every popup closes.</summary>
    Public Delegate Sub AfterPopUpRefresh()
    ''' <summary>
    ''' MyDelegate is pointed at the empty NothingToRefresh in New, so calling it before anything
    ''' else is assigned does nothing. MyDelegateMap gets no value in New and stays Nothing until it
    ''' is assigned.
    ''' </summary>
    Public MyDelegate As AfterPopUpRefresh
    Public MyDelegateMap As AfterPopUpRefresh

#Region "Preferences (saved)"
    ''' <summary>
    ''' Fields in this region are kept between runs only if their name appears in SavedFields. The
    ''' initial values here are what the program uses when the file, or that field's line, is
    ''' missing or unreadable.
    ''' </summary>
    Public FullScreen As Boolean = False
    Public windowsTxtFormPlease As Boolean = True
    Public windowsFormWidth As Integer = 1280
    Public windowsFormHeight As Integer = 800
    Public doubleSize As Boolean = False
    ''' <summary>75, 150 or 200: the window's size relative to the game's pixels when doubleSize is on.</summary>
    Public DoubleSizePercentage As Integer = 200
    Public highGfxSpeedOn As Boolean = True
    Public SoundOn As Boolean = True
    Public IntroSoundOn As Boolean = True
    Public Volume2 As Integer = 100
    Public ShowMouseOver As Boolean = True
    Public mouseScreenLock As Boolean = False
    Public PrefMinimalistCounter As Boolean = False
    Public useLeftRightClickMode As Boolean = True
    Public quickInterceptCombat As Boolean = False
    Public AutoCombat As Boolean = False
    Public CombatNumbers As Boolean = False
    Public CombatTextual As Boolean = False
    Public HexRasterOn As Boolean = False
    Public HideAS As Boolean = False
    Public ShowSameHistorical As Boolean = True
    Public ShowUnderHQ As Boolean = True
    Public Layout As Integer = 0
    Public dontShowAImoves As Boolean = False
    Public allowMetrics As Boolean = False
    ''' <summary>
    ''' New splits each line at its first "=" and keeps the rest of the line as the value, so a
    ''' string here may itself contain "=" and still reads back unchanged.
    ''' </summary>
    Public PbemUserName As String = ""
    Public PbemPassword As String = ""
    Public PbemEmail As String = ""
    Public PbemSerial As String = ""
    ''' <summary>
    ''' Save writes Booleans as "True" or "False". New reads them back through Convert.ChangeType,
    ''' which accepts either word in any letter case.
    ''' </summary>
    Public PbemSteam As Boolean = False
    ''' <summary>Base address of the PBEM++ server, ending in "/"; "defaultURL" until set.</summary>
    Public PbemServerUrl As String = "defaultURL"
    ''' <summary>
    ''' Each entry must be the exact, case-sensitive name of a public field of this class, because
    ''' New and Save find fields by this name through GetField. Save writes the lines in this order.
    ''' New ignores file lines whose name is not in this list, so only these fields can be set from
    ''' the file.
    ''' </summary>
    Private Shared ReadOnly SavedFields() As String = {"FullScreen", "windowsTxtFormPlease", "windowsFormWidth", "windowsFormHeight", "doubleSize", "DoubleSizePercentage", "highGfxSpeedOn", "SoundOn", "IntroSoundOn", "Volume2", "ShowMouseOver", "mouseScreenLock", "PrefMinimalistCounter", "useLeftRightClickMode", "quickInterceptCombat", "AutoCombat", "CombatNumbers", "CombatTextual", "HexRasterOn", "HideAS", "ShowSameHistorical", "ShowUnderHQ", "Layout", "dontShowAImoves", "allowMetrics", "PbemUserName", "PbemPassword", "PbemEmail", "PbemSerial", "PbemSteam", "PbemServerUrl"}
#End Region

#Region "Selection, orders and map state"
    ''' <summary>
    ''' Like most of the state below, this starts fresh each run because it is not in SavedFields.
    ''' </summary>
    Public UnitSelected As Integer = -1
    Public MapSelected As Integer = 0
    Public SFSelected As Integer = -1
    Public OldUnit As Integer = -1
    Public EventMap As Integer = 0
    Public OrderType As Integer = 0
    Public OrderSubType As Integer
    Public OrderUnit As Integer = -1
    Public OrderTarget As Integer = -1
    Public OrderX As Integer = -1
    Public OrderY As Integer = -1
    Public OrderMap As Integer = -1
    Public OrderLoc As Integer = -1
    Public OrderData As Integer = -1
    Public OrderBombMode As Integer
    Public TargetX As Integer = -1
    Public TargetY As Integer = -1
    Public TargetMap As Integer
    Public AreaX As Integer = -1
    Public AreaY As Integer = -1
    Public AreaMap As Integer = -1
    Public AreaSlot As Integer = -1
    Public AreaValue As Integer = -1
    Public RightClickX As Integer = -1
    Public RightCLickY As Integer = -1
    Public RightClickMap As Integer = -1
    Public MouseOverX As Integer = -1
    Public MouseOverY As Integer = -1
    Public mouseOverActive As Boolean
    Public MouseOverVisible As Boolean
    Public udsUnitOrderMode As Integer
    Public udsOrderPossible As Boolean
    Public udsReturnFromPopup As Boolean
    Public attackTypeOption As Integer
    Public DoCardSlot As Integer = -1
    Public HandCard As Integer = -1
    Public HideUnit As Integer
    Public SpreadUnit As Boolean
    Public Zoom As Integer = 0
    Public ScrollDir As Integer
    Public MouseWheel As Integer
    Public MouseWheelWait As Integer
    Public CounterAlpha As Integer = 255
    Public CounterAlpha2 As Integer
    Public InsideSlotty As Boolean
    Public LayerSupplyOn As Boolean
    Public LayerSupplyHQ As Integer = -1
    Public ShowAirRange As Boolean
    Public ShowLISRange As Boolean
    Public ShowHQPower As Boolean
    Public HideDetail As Boolean
    Public PurelyOrderRedrawRefresh As Boolean
    Public CurrentDescript As String = ""
    Public FeedBackString As String = ""
    Public PencilType As Integer
    Public PencilMode As Integer
    Public PencilData1 As Integer
    Public PencilData2 As Integer
    Public InEditor As Boolean
    Public inSimpleEditor As Boolean
    Public SimpleEditWindow As Integer
#End Region

#Region "Scratch lists and matrices (one matrix per map)"
    ''' <summary>
    ''' TempUnitList and TempCoordList are created here, while TempPossibleUnitList and the other
    ''' lists in this region are Nothing until assigned.
    ''' </summary>
    Public TempUnitList As New UnitList
    Public TempPossibleUnitList As UnitList
    Public TempCoordList As New CoordList
    Public TempCoordListLastMove As CoordList
    Public TempMovePathList As CoordList
    Public tempDidInterceptList As CoordList
    Public SupplyPath As CoordList
    Public tempGroupMoveCounter As Integer = -1
    ''' <summary>
    ''' Arrays declared with (0) have one slot, index 0, and that element is Nothing until assigned.
    ''' Arrays declared with () are Nothing until they are ReDim'd or assigned.
    ''' </summary>
    Public tempGroupMovePath(0) As CoordList
    Public tempGroupMoveCameFrom(0) As CoordList
    ''' <summary>
    ''' The supply exec routines first call MakeMovePrediction2, then read each hex's move cost from
    ''' here as TempValue(map).Value(x, y). ExecGiveSupplyDisperse treats a cost of 999 or more as
    ''' out of reach. The second supply routine skips any cost above its AP budget.
    ''' </summary>
    Public TempValue(0) As MapMatrix2
    Public TempValue2(0) As MapMatrix2
    Public TempValue3() As MapMatrix2
    Public TempValue4() As MapMatrix2
    Public TempValueSpecial(0) As MapMatrix2
    Public TempValueSpecial2(0) As MapMatrix2
    Public TempLos() As MapMatrix2
    Public TempObstruct() As MapMatrix2
    Public airRangeTempLos As MapMatrix2
    Public airRangeMaxObstruct As MapMatrix2
    Public TempSup(0) As MapMatrix2
    Public TempCameFrom(0) As MapMatrix2Coordinate
    Public TempSupCameFrom(0) As MapMatrix2Coordinate
    Public TempAttack(0) As MapMatrix2Plus6
    Public TempString(0) As MapMatrix2String
    Public TempProdList1 As Integer
    Public TempProdList2 As Integer
    Public TempProdList3 As Integer
    Public MiniMap As Bitmap
#End Region

#Region "Windows, tabs and popups"
    Public PopupValue As Integer
    Public MapPopupMode As Boolean
    Public systemPopup As Boolean
    Public ShowInitialMenu As Boolean
    Public CameFrom As Integer = -1
    Public ProdFlap As Boolean
    Public form3windowClass As RightSideBar
    Public rightSideBarMode As Integer
    Public SetViewMode As Integer
    Public SetViewMode2 As Integer
    Public SetViewMode4 As Integer
    Public SetSubViewMode As Integer
    Public SetViewModeExtraNr As Integer
    Public SubformationListMode As Boolean
    Public interfaceCue As Integer
    Public GuiDown As Boolean
    ''' <summary>
    ''' In a declaration list that ends with "As Boolean", every name in the list is a Boolean.
    ''' </summary>
    Public Dc4_RightWindow_Expand1, Dc4_RightWindow_Expand2, Dc4_RightWindow_Expand3, Dc4_RightWindow_Expand4 As Boolean
    Public Dc4_RightWindow_Expand5, Dc4_RightWindow_Expand6, Dc4_RightWindow_Expand7 As Boolean
    Public Dc4_temp_cardtab_cache As Boolean
    Public Dc4_Card_Select_Feedback As String = ""
    Public dc4_card_select_feedback_short As String = ""
    Public dc4_card_select_feedback_Color As Color
    Public dc4_temp_warning1done As Boolean
    Public dc4_temp_warning2done As Boolean
    Public warningshown As Boolean
    Public SkippedPreSelectPopup As Boolean
    Public TipText As String = ""
    Public TipTitle As String = ""
    Public TipButton As Boolean
    Public TipColor As Integer
    Public TextInputString As String = ""
    Public QuestionText As String = ""
    Public AnswerCount As Integer
    ''' <summary>
    ''' AnswerText(3) and AnswerTextMouseOver(3) each hold four entries, indices 0 to 3.
    ''' </summary>
    Public AnswerText(3) As String
    Public AnswerTextMouseOver(3) As String
    Public AnswerChosen As Integer
    Public FromMessage As Integer = -1
    Public UDSbottomText As String = ""
    Public UDStabText As String = ""
    Public UDSpopupText As String = ""
    Public UDSpushedPopupText As String = ""
    Public UDSpopupMode As Integer
    ''' <summary>
    ''' The counter holds the last used index of UDSinputKey and UDSinputValue, so -1 means no
    ''' inputs. UDSAddInput raises it before writing, so the first input goes into the single slot
    ''' that already exists.
    ''' </summary>
    Public UDSinputCounter As Integer = -1
    Public UDSinputKey(0) As String
    Public UDSinputValue(0) As String
    ''' <summary>
    ''' The Temp set has the same shape as the UDS input set: a counter starting at -1 and one-slot
    ''' key and value arrays.
    ''' </summary>
    Public TempUDSinputCounter As Integer = -1
    Public TempUDSinputKey(0) As String
    Public TempUDSinputValue(0) As String
    ''' <summary>
    ''' uds_subtab has nine entries (0 to 8) and uds_page has 9 × 19 (0 to 8 by 0 to 18). New sets
    ''' every entry to -1, and its loop bounds must match these bounds.
    ''' </summary>
    Public uds_subtab(8) As Integer
    Public uds_page(8, 18) As Integer
    Public statsTab_tab As Integer = -1
    Public statsTab_item As Integer = -1
    Public CampaignRoomBitmap As Integer = -1
    Public CampaignRoomTitle As String = ""
    Public dssLastDominant As Integer
    Public pdfGenerated As String = ""
    Public TestEarlyCinematics As Integer
    Public Screenshoton As Boolean
    Public DoQuit As Boolean
    Public Test As Integer
    Public Phase As Integer
    Public TutMode As Boolean
    Public TutStep As Integer
    Public TutOrder As Integer = -1
    Public TutX As Integer = -1
    Public TutY As Integer = -1
#End Region

#Region "Combat, events, transfers and the AI"
    Public BattleTimerActive As Boolean
    Public BattleTimer As Date
    Public BattleAnimNr As Integer
    Public battleTimerInterceptFire As Boolean
    Public battleTimerPopupRefreshDoesntStartIt As Boolean
    Public CombatSim As Boolean
    Public CombatOneSentence As String = ""
    Public CombatOneSentenceCustom As String = ""
    Public OddsCalcStarted As Boolean
    Public OddsCalcFinished As Boolean
    ''' <summary>
    ''' Each of these four arrays has two entries, indices 0 and 1.
    ''' </summary>
    Public StartRdn(1), StartXp(1), StartMor(1), StartEntr(1) As Integer
    Public TransferLostQty As Integer
    Public TransferLostType As Integer = -1
    Public TransferLostTransports As Integer
    ''' <summary>
    ''' 100 entries, indices 0 to 99.
    ''' </summary>
    Public RemoveReinforce(99) As Integer
    Public TempHisUnit As Integer = -1
    Public TempEventWav As String = ""
    Public MessageStyle As Integer
    Public MessageNote As String = ""
    Public MessageNote2 As String = ""
    Public MessageGroup As Integer
    Public MessageName As String = ""
    Public MessageHideFromStart As Boolean
    Public MessageHideFromTab As Boolean
    Public AIMoving As Boolean
    Public AIProgressNow As Integer
    Public AIProgressMax As Integer
    Public TempAIString As String = ""
    Public TempAIWatch As Boolean
    Public HumanPlayer As Integer = -1
    Public StartWithHistory As Boolean
#End Region

#Region "History replay"
    Public LastHistoryStep As Integer = -1
    Public HisOwner(0) As MapMatrix2
    Public HisForce() As MapMatrix2
    Public HisSFType() As MapMatrix2
    Public HisHis() As MapMatrix2
    Public HisDepth() As MapMatrix2
    Public HisInfoString As String = ""
    Public HisAttackType As Integer = -1
    Public HisHotX As Integer = -1
    Public HisHotY As Integer = -1
    Public HisHotMap As Integer = -1
    Public HisNeighbour As Neighbours
    Public HisRegimeWon As Integer = -1
    Public HisLossAttReg As Integer = -1
    Public HisLossDefReg As Integer = -1
    Public HisLossCounter As Integer = -1
    ''' <summary>
    ''' The four HisLoss arrays start with one slot each, while HisLossCounter starts at -1.
    ''' </summary>
    Public HisLossAttacker(0) As Integer
    Public HisLossDEAD(0) As Integer
    Public HisLossOK(0) As Integer
    Public HisLossSFType(0) As Integer
#End Region

#Region "PBEM++ (ServerClass)"
    Public PbemGameSetup As PbemGameSetupPhase = PbemGameSetupPhase.None
    Public PbemTitle As String = ""
    Public PbemPrivatePassword As String = ""
    Public PbemChallengeID As Integer
    Public PbemGameID As Integer
    Public PbemChallengeMiscData As String = ""
    Public PbemMiscString As String = ""
    Public PbemPlayer2 As String = ""
    Public PbemCheckPlayer As String = ""
    Public PbemAlreadyAccount As Boolean
    Public donequest As Integer
    Public ServerCommand As ServerCommandType
    Public ServerCommandStep As Integer
    Public ServerCommandMaxStep As Integer
    Public ServerCommandMaxStepOrig As Integer
    Public ServerStatus As ServerStatusType
    Public ServerStatusStartTime As Date
    Public ServerTextBuffer As String = ""
    Public ServerMessages As MessageList
    Public ServerOrderCancel As Boolean
    Public ServerLostConnect As Boolean
    Public ServerCookieValue As String = ""
    Public ServerExactErrorCode As Integer
    Public ServerGenericReply As ServerGenericReplyType
    Public ServerAuthReply As ServerAuthReplyType
    Public ServerSerialReply As ServerSerialReplyType
    Public ServerRegisterReply As ServerRegisterReplyType
    Public ServerRegisterUserNameReply As String = ""
    ''' <summary>
    ''' These arrays and the upload and download buffers are Nothing until assigned.
    ''' </summary>
    Public ServerChallengeList() As ChallengeClass
    Public ServerRunningGameList() As RunningGameClass
    Public ServerUploadFile() As Byte
    Public ServerUploadSize As Long
    Public ServerUploadDone As Integer
    Public ServerDownloadFile() As Byte
    Public ServerDownloadDone As Integer
#End Region

    ''' <summary>
    ''' The delegate and the UDS tab defaults are set before the file is read, so they are in place
    ''' even when the file is missing. A line of the form Name=Value overwrites the matching field's
    ''' initial value, and when a name appears twice the later line wins.
    ''' </summary>
    Public Sub New(ByVal path As String)
        MyDelegate = AddressOf NothingToRefresh
        For x As Integer = 0 To 8
            uds_subtab(x) = -1
            For y As Integer = 0 To 18
                uds_page(x, y) = -1
            Next
        Next
        ' With no file, every preference keeps its initial value. File.Exists and ReadAllLines
        ' resolve a relative path against the current directory, whereas Save resolves it against
        ' the program's folder.
        If Not File.Exists(path) Then Exit Sub
        For Each line As String In File.ReadAllLines(path)
            ' InStr counts from 1 and returns 0 when there is no "=". A value below 2 therefore
            ' skips lines without "=" and lines that start with it. Example: in "Volume2=80", p is
            ' 8, the name is Left(line, 7), "Volume2", and the value is Mid(line, 9), "80".
            Dim p As Integer = InStr(line, "=")
            If p < 2 Then Continue For
            Dim name As String = Left(line, p - 1)
            ' Array.IndexOf compares names with ordinal, case-sensitive equality, so "volume2"
            ' would be ignored.
            If Array.IndexOf(SavedFields, name) < 0 Then Continue For
            Dim f As Reflection.FieldInfo = GetType(EditClass).GetField(name)
            Try
                ' Invariant culture matches how Save writes numbers. A value that cannot be
                ' parsed, such as "abc" for an Integer, throws FormatException; that line is
                ' skipped and the field keeps its previous value. Other exceptions, such as
                ' OverflowException for a number too large for an Integer, are not caught and
                ' leave New.
                f.SetValue(Me, Convert.ChangeType(Mid(line, p + 1), f.FieldType, Globalization.CultureInfo.InvariantCulture))
            Catch ex As FormatException
            End Try
        Next
    End Sub

    ''' <summary>Writes the preferences; a relative path is taken from the program's folder.</summary>
    Public Sub Save(ByVal path As String)
        ' BaseDirectory normally ends with a directory separator, so plain concatenation produces
        ' a path inside the program's folder.
        If Not IO.Path.IsPathRooted(path) Then path = AppDomain.CurrentDomain.BaseDirectory & path
        ' There is one line per entry of SavedFields, in the same order, because the upper bounds
        ' match.
        Dim lines(SavedFields.GetUpperBound(0)) As String
        For i As Integer = 0 To SavedFields.GetUpperBound(0)
            ' Example output: "windowsFormWidth=1280" or "SoundOn=True". A field holding Nothing
            ' is written as "Name=" and reads back as an empty string.
            lines(i) = SavedFields(i) & "=" & Convert.ToString(GetType(EditClass).GetField(SavedFields(i)).GetValue(Me), Globalization.CultureInfo.InvariantCulture)
        Next
        ' WriteAllLines replaces any existing file completely.
        File.WriteAllLines(path, lines)
    End Sub

    ''' <summary>Adds a UDS input key with its value (SetUDSKey calls it for a key not yet present).</summary>
    Public Sub UDSAddInput(ByVal key As String, ByVal value As String)
        ' Raising the counter first and then resizing both arrays to it keeps the counter equal to
        ' the last index and keeps keys and values parallel. ReDim Preserve copies the existing
        ' entries each time.
        UDSinputCounter += 1
        ReDim Preserve UDSinputKey(UDSinputCounter)
        ReDim Preserve UDSinputValue(UDSinputCounter)
        UDSinputKey(UDSinputCounter) = key
        UDSinputValue(UDSinputCounter) = value
    End Sub

    ''' <summary>
    ''' An empty target, so a refresh through MyDelegate is harmless when no screen has set one.
    ''' </summary>
    Private Sub NothingToRefresh()
    End Sub
End Class
