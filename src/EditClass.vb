Imports System.IO

''' <summary>
''' The state of the interface that is not part of the scenario: what is selected, the order being
''' given, the scratch matrices of path finding and supply, the history and battle replay, the
''' pop-up questions, the UDS script input, the PBEM++ client and the player's preferences. The
''' preferences and the PBEM++ account are kept in editobj.txt (see Save); everything else starts
''' anew with every EditClass.
''' </summary>
Public Class EditClass
    ''' <summary>
    ''' Called when a pop-up screen closes (Form1 invokes MyDelegate, and MyDelegateMap for
    ''' Product 7 and up), so the window that opened it can refresh.
    ''' </summary>
    Public Delegate Sub AfterPopUpRefresh()

    ''' <summary>
    ''' MyDelegate and MyDelegateMap are not set by the constructor, so each is Nothing until a
    ''' caller assigns a method to it.
    ''' </summary>
    Public MyDelegate As AfterPopUpRefresh
    Public MyDelegateMap As AfterPopUpRefresh

    '----------------------------------------------------------------------------------------------
    ' Preferences (saved in editobj.txt)
    '----------------------------------------------------------------------------------------------
    Public SoundOn As Boolean = True
    ''' <summary>
    ''' Intro and background music.
    ''' </summary>
    Public IntroSoundOn As Boolean = True
    ''' <summary>
    ''' Volume of the sound effects in percent.
    ''' </summary>
    Public Volume2 As Integer = 100
    ''' <summary>
    ''' Saved and loaded like the other preferences. DoubleSizePercentage gets one extra rule when
    ''' loaded: a value below 1, such as 0 from text that is not a number, is reset to 100 at the
    ''' end of New.
    ''' </summary>
    Public DoubleSize As Boolean = False
    Public DoubleSizePercentage As Integer = 100
    ''' <summary>
    ''' Boolean preferences like this one are written by Save as the text True or False. New treats
    ''' a value as True only when it trims and lowercases to "true", so "TRUE" reads as True, while
    ''' "yes" or "1" read as False.
    ''' </summary>
    Public AutoDpiCheckDone As Boolean = False
    ''' <summary>
    ''' A display mode to switch to at start (both at least 1280 by 768 to be used), 0 for none.
    ''' </summary>
    Public overruleScreenResWidth As Integer = 0
    ''' <summary>
    ''' Saved and loaded as a whole number through Val, so "1920px" in the file reads back as 1920,
    ''' and text that is not a number reads back as 0.
    ''' </summary>
    Public overruleScreenResHeight As Integer = 0
    ''' <summary>
    ''' This preference and those below it through Layout keep their declared defaults whenever the
    ''' file is missing or lacks the key. A preference that defaults to True reads back as False
    ''' only when its line is present and holds something other than "true".
    ''' </summary>
    Public highGfxSpeedOn As Boolean = True
    Public ShowMouseOver As Boolean = True
    Public prefsEdgeScrollDisable As Boolean = False
    Public prefsNewGfxVidcom As Boolean = True
    Public prefsNewGfxStratagems As Boolean = True
    Public PrefMinimalistCounter As Boolean = False
    Public useLeftRightClickMode As Boolean = False
    Public dontShowAImoves As Boolean = False
    Public showAdvice As Boolean = True
    Public AutoCombat As Boolean = False
    Public CombatTextual As Boolean = False
    Public CombatNumbers As Boolean = False
    Public FullCounter As Boolean = False
    Public HideAS As Boolean = False
    ''' <summary>
    ''' Read back with CInt(Val(value)), so a fractional value in the file is rounded to a whole
    ''' number. For example, "2.7" becomes 3.
    ''' </summary>
    Public Layout As Integer = 0

    '----------------------------------------------------------------------------------------------
    ' PBEM++ account (saved in editobj.txt) and challenge set-up
    '----------------------------------------------------------------------------------------------
    Public PbemUserName As String = ""
    ''' <summary>
    ''' Save writes this value exactly as it stands. New takes everything after the first "="
    ''' without trimming, so spaces and any further "=" signs survive a save and reload. For
    ''' example, "PbemPassword=a=b " reads back as "a=b ".
    ''' </summary>
    Public PbemPassword As String = ""
    Public PbemSerial As String = ""
    Public PbemEmail As String = ""
    Public PbemSteam As Boolean = False
    Public PbemAlreadyAccount As Boolean = False
    ''' <summary>
    ''' This field and the remaining challenge fields are not in the file, so each new EditClass
    ''' starts them at None, 0 or "".
    ''' </summary>
    Public PbemGameSetup As PbemGameSetupPhase = PbemGameSetupPhase.None
    Public PbemGameID As Integer = 0
    Public PbemChallengeID As Integer = 0
    Public PbemTitle As String = ""
    Public PbemPrivatePassword As String = ""
    Public PbemChallengeMiscData As String = ""
    Public PbemMiscString As String = ""
    Public PbemCheckPlayer As String = ""
    Public PbemPlayer2 As String = ""

    '----------------------------------------------------------------------------------------------
    ' PBEM++ client (ServerClass)
    '----------------------------------------------------------------------------------------------
    ''' <summary>
    ''' The command ServerClass.Go runs next (saved in editobj.txt).
    ''' </summary>
    Public ServerCommand As ServerCommandType = ServerCommandType.None
    ''' <summary>
    ''' Among the ServerClass fields, only ServerCommand is written by Save. The step counters and
    ''' everything else below it start at 0, Nothing or "" in every new EditClass.
    ''' </summary>
    Public ServerCommandStep As Integer
    Public ServerCommandMaxStep As Integer
    Public ServerCommandMaxStepOrig As Integer
    Public ServerCookieValue As String = ""
    Public ServerStatus As ServerStatusType
    ''' <summary>
    ''' The constructor sets this to the time the EditClass was created, so it is never left at the
    ''' default Date value.
    ''' </summary>
    Public ServerStatusStartTime As Date
    Public ServerTextBuffer As String = ""
    Public ServerLostConnect As Boolean
    Public ServerOrderCancel As Boolean
    Public ServerAuthReply As ServerAuthReplyType
    Public ServerSerialReply As ServerSerialReplyType
    Public ServerRegisterReply As ServerRegisterReplyType
    Public ServerGenericReply As ServerGenericReplyType
    Public ServerRegisterUserNameReply As String = ""
    Public ServerExactErrorCode As Integer
    ''' <summary>
    ''' Created by the constructor before the file is read, so it exists even when New returns
    ''' early.
    ''' </summary>
    Public ServerMessages As MessageList
    ''' <summary>
    ''' The list arrays and byte buffers here are not allocated by the constructor and stay Nothing
    ''' until filled.
    ''' </summary>
    Public ServerChallengeList() As ChallengeClass
    Public ServerRunningGameList() As RunningGameClass
    Public ServerUploadFile() As Byte
    Public ServerUploadSize As Long
    Public ServerUploadDone As Integer
    Public ServerDownloadFile() As Byte
    Public ServerDownloadDone As Integer
    Public donequest As Integer

    '----------------------------------------------------------------------------------------------
    ' Screens, map view and mouse
    '----------------------------------------------------------------------------------------------
    Public MapSelected As Integer = 0
    Public Zoom As Integer = 0
    Public UnitSelected As Integer = -1
    Public OldUnit As Integer = -1
    Public SFSelected As Integer = -1
    Public HideUnit As Integer = 0
    Public SpreadUnit As Boolean = False
    Public ShowSameHistorical As Boolean = False
    Public ShowUnderHQ As Boolean = False
    Public ShowHQPower As Boolean = False
    Public ShowAirRange As Boolean = False
    Public ShowLISRange As Boolean = False
    Public LayerSupplyOn As Boolean = False
    Public LayerSupplyHQ As Integer = -1
    Public layerUnits As Boolean = True
    Public layerLisPreview As Boolean = False
    Public layerLisOnlyAssetId_isSupplyBase As Boolean = False
    Public OverlayMode As Integer = 0
    Public OverlayOffsetX As Integer = 0
    Public overlayOffsetY As Integer = 0
    ''' <summary>
    ''' No bitmap is created here; MiniMap is Nothing until assigned.
    ''' </summary>
    Public MiniMap As Bitmap
    Public MiniMapOffset As Integer = 0
    Public GuiDown As Boolean = False
    Public ScrollDir As Integer = 0
    Public MouseOverX As Integer = -1
    Public MouseOverY As Integer = -1
    Public mouseOverActive As Boolean = False
    Public MouseOverVisible As Boolean = False
    Public mouseScreenLock As Boolean = False
    Public MouseWheel As Integer = 0
    Public MouseWheelWait As Integer = 0
    Public RightClickX As Integer = -1
    Public RightCLickY As Integer = -1
    Public RightClickMap As Integer = -1
    Public CounterAlpha As Integer = 127
    Public CounterAlpha2 As Integer = 0
    Public TipText As String = ""
    Public TipTitle As String = ""
    Public TipButton As Boolean = False
    Public TipColor As Integer = 0
    Public CurrentDescript As String = ""
    Public FeedBackString As String = ""
    Public TextInputString As String = ""
    Public PopupValue As Integer = 0
    Public MapPopupMode As Boolean = False
    Public systemPopup As Boolean = False
    Public CameFrom As Integer = -1
    Public ShowInitialMenu As Boolean = True
    Public ShownWelcome As Boolean = False
    Public InEditor As Boolean = False
    Public inSimpleEditor As Boolean = False
    Public SimpleEditWindow As Integer = 0
    Public PurelyOrderRedrawRefresh As Boolean = False
    Public InsideSlotty As Boolean = False
    Public ProdFlap As Boolean = False
    Public TempProdList1 As Integer = -1
    Public TempProdList2 As Integer = -1
    Public TempProdList3 As Integer = -1
    Public TempSFType As Integer = -1
    Public Phase As Integer = 0
    Public Test As Integer = 0
    Public TestEarlyCinematics As Integer = 0
    Public Screenshoton As Boolean = False
    Public StartWithHistory As Boolean = False
    Public DoQuit As Boolean = False
    Public SkippedPreSelectPopup As Boolean = False
    Public CampaignRoomBitmap As Integer = -1
    Public CampaignRoomTitle As String = ""
    Public pdfGenerated As String = ""
    Public RealTurn As Integer = -1
    Public RealRound As Integer = 0
    Public randoallied As Integer = 0
    Public delegateMode As FormMain.ModeEnum
    Public HumanPlayer As Integer = -1

    '----------------------------------------------------------------------------------------------
    ' Tutorial
    '----------------------------------------------------------------------------------------------
    Public TutMode As Boolean = False
    Public TutStep As Integer = 0
    Public TutOrder As Integer = -1
    Public TutX As Integer = -1
    Public TutY As Integer = -1

    '----------------------------------------------------------------------------------------------
    ' Orders
    '----------------------------------------------------------------------------------------------
    ''' <summary>
    ''' The order being given, 0 for none (a property: callers also read it as OrderType()).
    ''' </summary>
    Public Property OrderType As Integer = 0
    ''' <summary>
    ''' The coordinate and index fields below start at -1. OrderMap, TargetMap and EventMap start at
    ''' 0, which is a valid array index, so only the -1 fields tell an unset value apart from a real
    ''' one.
    ''' </summary>
    Public OrderSubType As Integer = 0
    Public OrderUnit As Integer = -1
    Public OrderTarget As Integer = -1
    Public OrderData As Integer = -1
    Public OrderX As Integer = -1
    Public OrderY As Integer = -1
    Public OrderMap As Integer = 0
    Public OrderLoc As Integer = -1
    Public OrderBombMode As Integer = 0
    Public TargetX As Integer = -1
    Public TargetY As Integer = -1
    Public TargetMap As Integer = 0
    Public AreaX As Integer = -1
    Public AreaY As Integer = -1
    Public AreaMap As Integer = -1
    Public AreaSlot As Integer = -1
    Public AreaValue As Integer = -1
    Public DoCardSlot As Integer = -1
    Public HandCard As Integer = -1
    Public OfficerHisOverrule As Integer = -1
    Public EventMap As Integer = 0
    Public PencilType As Integer = 0
    Public PencilMode As Integer = 0
    Public PencilMode2 As Integer = 0
    Public PencilData1 As Integer = 0
    Public PencilData2 As Integer = -1
    ''' <summary>
    ''' New creates TempUnitList and TempCoordList. TempCoordListLastMove, TempMovePathList and
    ''' SupplyPath are not created there and stay Nothing until assigned.
    ''' </summary>
    Public TempUnitList As UnitList
    Public TempCoordList As CoordList
    Public TempCoordListLastMove As CoordList
    Public TempMovePathList As CoordList
    Public SupplyPath As CoordList
    Public tempGroupMoveCounter As Integer = -1
    ''' <summary>
    ''' Each of these holds a single slot, index 0, whose element is Nothing. The constructor
    ''' neither resizes it nor fills it.
    ''' </summary>
    Public tempGroupMovePath(0) As CoordList
    Public tempGroupMoveCameFrom(0) As CoordList
    Public TransferLostQty As Integer = 0
    Public TransferLostType As Integer = -1
    Public TransferLostTransports As Integer = 0
    Public se1_lastStrategicMoveWasNaval As Boolean = False

    '----------------------------------------------------------------------------------------------
    ' Scratch matrices per map (path finding, supply, events)
    '----------------------------------------------------------------------------------------------
    Public TempValue(0) As MapMatrix2
    Public TempValue2(0) As MapMatrix2
    Public TempValue3(0) As MapMatrix2
    Public TempValueSpecial(0) As MapMatrix2
    Public TempValueSpecial2(0) As MapMatrix2
    Public TempSup(0) As MapMatrix2
    Public TempCameFrom(0) As MapMatrix2Coordinate
    Public TempSupCameFrom(0) As MapMatrix2Coordinate
    Public TempAttack(0) As MapMatrix2Plus6
    Public TempString(0) As MapMatrix2String
    Public TempString2(0) As MapMatrix2String
    ''' <summary>
    ''' The multi-dimensional arrays here and the tempOtherTest arrays are not allocated by the
    ''' constructor and stay Nothing until dimensioned.
    ''' </summary>
    Public tempZoneTest(,) As Integer
    Public PossiblePull(,,) As Integer
    Public origPossiblePull(,,) As Integer
    Public usePullUnits As Boolean = True
    Public usePullAssets As Boolean = True
    Public usePullCities As Boolean = True
    Public tempOtherTest() As Integer
    Public tempOtherTestText() As String
    Public Dc4_temp_cardtab_cache As Boolean = False
    Public Dc4_Card_Select_Feedback As String = ""
    Public dc4_card_select_feedback_short As String = ""
    ''' <summary>
    ''' The constructor sets this to Color.FromArgb(0, 0, 0, 0), black with an alpha of 0.
    ''' </summary>
    Public dc4_card_select_feedback_Color As Color
    Public se1_map_data3cache_set As Boolean = False
    Public tempRenameString As String = ""
    Public tempRenameString2 As String = ""
    Public tempRenameString3 As String = ""

    '----------------------------------------------------------------------------------------------
    ' Battles
    '----------------------------------------------------------------------------------------------
    Public BattleTimer As Date
    Public BattleTimerActive As Boolean = False
    Public battleTimerPopupRefreshDoesntStartIt As Boolean = False
    Public BattleAnimNr As Integer = 0
    Public CombatSim As Boolean = False
    Public CombatOneSentence As String = ""
    Public CombatOneSentenceCustom As String = ""
    ''' <summary>
    ''' Each of these arrays has two entries, indexes 0 and 1, both starting at 0.
    ''' </summary>
    Public StartRdn(1) As Integer
    Public StartXp(1) As Integer
    Public StartMor(1) As Integer
    Public StartEntr(1) As Integer
    Public battleReport_Mode As Integer = 0
    Public battleReport_Side As Integer = 0

    '----------------------------------------------------------------------------------------------
    ' History replay
    '----------------------------------------------------------------------------------------------
    Public LastHistoryStep As Integer = -1
    ''' <summary>
    ''' As with the scratch matrices, each array has one slot holding Nothing until it is resized
    ''' and filled.
    ''' </summary>
    Public HisForce(0) As MapMatrix2
    Public HisSFType(0) As MapMatrix2
    Public HisOwner(0) As MapMatrix2
    Public HisHis(0) As MapMatrix2
    Public HisDepth(0) As MapMatrix2
    Public HisHotX As Integer = -1
    Public HisHotY As Integer = -1
    Public HisHotMap As Integer = -1
    ''' <summary>
    ''' Created by the constructor, so it is not Nothing after New.
    ''' </summary>
    Public HisNeighbour As Neighbours
    Public HisAttackType As Integer = -1
    Public HisInfoString As String = ""
    Public HisRegimeWon As Integer = -1
    Public HisLossAttReg As Integer = -1
    Public HisLossDefReg As Integer = -1
    Public HisLossCounter As Integer = -1
    ''' <summary>
    ''' Each of these loss arrays starts with a single entry of 0 at index 0.
    ''' </summary>
    Public HisLossAttacker(0) As Integer
    Public HisLossDEAD(0) As Integer
    Public HisLossOK(0) As Integer
    Public HisLossSFType(0) As Integer
    Public HisAttBattleReport As BattleReportClass
    ''' <summary>
    ''' The defender's BattleReportClass of the battle shown, or Nothing (callers also clear it with
    ''' vbNullString, hence Object).
    ''' </summary>
    Public HisDefBattleReport As Object
    ''' <summary>
    ''' Typed as BattleReportClass, unlike HisDefBattleReport, which is declared As Object.
    ''' </summary>
    Public HisDefBattleReportForHisWindow As BattleReportClass
    Public TempAIWatch As Boolean = False
    Public AIMoving As Boolean = False
    Public TempAIString As String = ""
    Public AIProgressNow As Integer = 0
    Public AIProgressMax As Integer = 0

    '----------------------------------------------------------------------------------------------
    ' Messages, questions and events
    '----------------------------------------------------------------------------------------------
    Public QuestionText As String = ""
    Public AnswerCount As Integer = 0
    Public AnswerChosen As Integer = 0
    ''' <summary>
    ''' Both arrays have ten entries, 0 to 9. The constructor sets every entry to "", so reading any
    ''' index in that range gives a string, never Nothing.
    ''' </summary>
    Public AnswerText(9) As String
    Public AnswerTextMouseOver(9) As String
    Public MessageStyle As Integer = 0
    Public MessageNote As String = ""
    Public MessageNote2 As String = ""
    Public MessageName As String = ""
    Public MessageGroup As Integer = 0
    Public MessageHideFromTab As Boolean = False
    Public MessageHideFromStart As Boolean = False
    Public FromMessage As Integer = -1
    Public TempHisUnit As Integer = -1
    Public TempEventWav As String = ""
    ''' <summary>
    ''' One hundred entries, 0 to 99, all starting at 0.
    ''' </summary>
    Public RemoveReinforce(99) As Integer
    Public TempBlockAdvice As Boolean = False
    Public nextEventSlot As Integer = -1

    '----------------------------------------------------------------------------------------------
    ' Dynamic soundtrack (SoundMod.dssTimer)
    '----------------------------------------------------------------------------------------------
    ''' <summary>
    ''' The music group the scenario's events last set as dominant (exec 330), 0 for none.
    ''' </summary>
    Public dssLastDominant As Integer = 0
    ''' <summary>
    ''' The second music group: the regime's political system (RepublicaClass), -1 for none.
    ''' </summary>
    Public dssCustom1 As Integer = -1
    ''' <summary>
    ''' Extra weight of the dssCustom1 tracks after the system changed.
    ''' </summary>
    Public dssWeightMulti As Integer = 0

    '----------------------------------------------------------------------------------------------
    ' UDS scripts, management screens and cards
    '----------------------------------------------------------------------------------------------
    ''' <summary>
    ''' The key/value input a UDS decision passes to its script; UDSinputCounter is the last index,
    ''' -1 when empty.
    ''' </summary>
    Public UDSinputCounter As Integer = -1
    ''' <summary>
    ''' Row 0 always exists and is set to "" by the constructor, even while UDSinputCounter is -1.
    ''' UDSAddInput resizes the key and value arrays together, so they always have the same length.
    ''' </summary>
    Public UDSinputKey(0) As String
    Public UDSinputValue(0) As String
    ''' <summary>
    ''' Input kept apart from UDSinput (check 259/264); TempUDSinputCounter is -1 when empty.
    ''' </summary>
    Public TempUDSinputCounter As Integer = -1
    ''' <summary>
    ''' The constructor sets row 0 to "". UDSAddInput and UDSClearInput change only the UDSinput
    ''' arrays, never these.
    ''' </summary>
    Public TempUDSinputKey(0) As String
    Public TempUDSinputValue(0) As String
    Public UDStabText As String = ""
    Public UDSbottomText As String = ""
    Public UDSpopupText As String = ""
    Public UDSpopupMode As Integer = 0
    Public UDSpushedPopupText As String = ""
    Public UdsInsideTabOpenMode As Boolean = False
    ''' <summary>
    ''' Created by the constructor, so it is not Nothing after New.
    ''' </summary>
    Public udsInsideTabOpenModeList As SimpleList
    Public udsLastCalledPopupEventNr As Integer = -1
    Public udsManagementTabOverrideId As Integer = -1
    Public udsViewMode2Override As Integer = 0
    Public udsUnitOrderMode As Integer = 0
    Public udsOrderPossible As Boolean = False
    Public udsOrderBarFeedbackString As String = ""
    Public udsOrderBarFeedbackColor As Integer = 0
    Public udsReturnFromPopup As Boolean = False
    ''' <summary>
    ''' Nine entries, 0 to 8. The constructor sets each one to -1.
    ''' </summary>
    Public uds_subtab(8) As Integer
    ''' <summary>
    ''' A 9 by 19 grid, [0..8, 0..18]. The constructor sets every cell to -1.
    ''' </summary>
    Public uds_page(8, 18) As Integer
    Public statsTab_tab As Integer = -1
    Public statsTab_item As Integer = -1
    Public SetViewMode2 As Integer = 0
    Public interfaceCue As Integer = 0
    Public se1_ManagementMode As Boolean = False
    Public se1_StrategyTab As Integer = -1
    Public se1_CardsCategory As Integer = 0
    ''' <summary>
    ''' These card view and page fields start at 1, while the other se1 selections start at -1 or 0.
    ''' </summary>
    Public se1_CardsViewMode As Integer = 1
    Public se1_CardsPage As Integer = 1
    Public se1_CardsCard As Integer = -1
    Public se1_CardsTarget As Integer = -1
    Public se1_CardsSelectX As Integer = -1
    Public se1_CardsSelectY As Integer = -1
    Public se1_SelectAssetButton As Integer = -1
    Public se1_adviceWindowPage As Integer = 0
    Public se1_blueprintID As Integer = -1
    Public se1_blueprintModelTypeID As Integer = -1
    Public se1_leaderGeneratedId As Integer = -1
    Public se1_leaderGeneratedForCurrentTurn As Boolean = False
    Public se1_ExecReturnValue As Integer = 0
    Public se1_DthAverage As Boolean = False
    Public se1_skillRollTempText As String = ""
    Public se1_skillRollTempTextGroup As String = ""
    Public se1_skillRollTempTextGroupInUse As Boolean = False
    ''' <summary>
    ''' Vidcom collection preferences (HandyFunctionsClass reads them from vidcomprefs.txt).
    ''' </summary>
    Public se1_vidcomPrefs As SimpleStringList

    ''' <summary>
    ''' Starts with the defaults and then reads the saved preferences from tFileName (relative
    ''' names are taken from the game folder). A missing file keeps the defaults. The file has one
    ''' key=value line per setting, as Save writes it; keys are matched without regard to case,
    ''' unknown keys and lines without "=" are skipped, Boolean values are True or False.
    ''' </summary>
    Public Sub New(ByVal tFileName As String)
        ' These locals hold the reader and the pieces of each parsed line.
        Dim sr As StreamReader
        Dim line As String
        Dim p As Integer
        Dim key As String
        Dim value As String
        Dim j As Integer
        Dim k As Integer

        ' The objects, timers and arrays are set up before the file name is checked. That way the
        ' instance is fully initialised even when New returns early because tFileName is Nothing
        ' or the file does not exist.
        TempUnitList = New UnitList
        TempCoordList = New CoordList
        udsInsideTabOpenModeList = New SimpleList
        ServerMessages = New MessageList
        HisNeighbour = New Neighbours
        dc4_card_select_feedback_Color = Color.FromArgb(0, 0, 0, 0)
        ' BattleTimer and ServerStatusStartTime both start at the moment of construction.
        BattleTimer = Now
        ServerStatusStartTime = Now
        For j = 0 To 9
            AnswerText(j) = ""
            AnswerTextMouseOver(j) = ""
        Next
        ' Sets all 9 entries of uds_subtab and all 171 cells of uds_page (9 times 19) to -1.
        For j = 0 To 8
            uds_subtab(j) = -1
            For k = 0 To 18
                uds_page(j, k) = -1
            Next
        Next
        ' The single row of each UDS input array gets an empty key and value. This matches the
        ' state UDSClearInput restores.
        UDSinputKey(0) = ""
        UDSinputValue(0) = ""
        TempUDSinputKey(0) = ""
        TempUDSinputValue(0) = ""

        ' With no file name, the defaults set above are kept and nothing is read.
        If IsNothing(tFileName) Then Exit Sub
        ' A relative name is joined to BaseDirectory by plain concatenation, with no separator
        ' added. For example, "editobj.txt" becomes BaseDirectory & "editobj.txt".
        If Not Path.IsPathRooted(tFileName) Then tFileName = AppDomain.CurrentDomain.BaseDirectory & tFileName
        If Not File.Exists(tFileName) Then Exit Sub
        ' The Catch has no body. Any exception while reading or converting, such as an
        ' OverflowException from CInt on a number too large for an Integer, ends the loop
        ' silently. Values parsed before that line are kept, and later lines are ignored.
        Try
            sr = File.OpenText(tFileName)
            Do While sr.EndOfStream = False
                line = sr.ReadLine
                ' InStr is 1-based and finds the first "=". The check p > 1 needs at least one
                ' character before it. A line such as "=5" gives p = 1 and "abc" gives p = 0, so
                ' both are skipped.
                p = InStr(line, "=")
                If p > 1 Then
                    ' The key is trimmed and lowercased, so "  SoundOn =True" matches "soundon".
                    ' The value starts right after the first "=" and is not trimmed here. The
                    ' Boolean cases trim it themselves, while the string cases keep it exactly as
                    ' written.
                    key = LCase(Trim(Mid(line, 1, p - 1)))
                    value = Mid(line, p + 1)
                    Select Case key
                        Case "soundon" : SoundOn = (LCase(Trim(value)) = "true")
                        Case "introsoundon" : IntroSoundOn = (LCase(Trim(value)) = "true")
                        ' Val reads the leading number of the text and ignores the rest, so "75%"
                        ' gives 75 and "loud" gives 0. CInt then rounds any fraction, so "50.5"
                        ' gives 50 under banker's rounding.
                        Case "volume2" : Volume2 = CInt(Val(value))
                        Case "doublesize" : DoubleSize = (LCase(Trim(value)) = "true")
                        Case "doublesizepercentage" : DoubleSizePercentage = CInt(Val(value))
                        Case "autodpicheckdone" : AutoDpiCheckDone = (LCase(Trim(value)) = "true")
                        Case "overrulescreenreswidth" : overruleScreenResWidth = CInt(Val(value))
                        Case "overrulescreenresheight" : overruleScreenResHeight = CInt(Val(value))
                        Case "highgfxspeedon" : highGfxSpeedOn = (LCase(Trim(value)) = "true")
                        Case "showmouseover" : ShowMouseOver = (LCase(Trim(value)) = "true")
                        Case "prefsedgescrolldisable" : prefsEdgeScrollDisable = (LCase(Trim(value)) = "true")
                        Case "prefsnewgfxvidcom" : prefsNewGfxVidcom = (LCase(Trim(value)) = "true")
                        Case "prefsnewgfxstratagems" : prefsNewGfxStratagems = (LCase(Trim(value)) = "true")
                        Case "prefminimalistcounter" : PrefMinimalistCounter = (LCase(Trim(value)) = "true")
                        Case "useleftrightclickmode" : useLeftRightClickMode = (LCase(Trim(value)) = "true")
                        Case "dontshowaimoves" : dontShowAImoves = (LCase(Trim(value)) = "true")
                        Case "showadvice" : showAdvice = (LCase(Trim(value)) = "true")
                        Case "autocombat" : AutoCombat = (LCase(Trim(value)) = "true")
                        Case "combattextual" : CombatTextual = (LCase(Trim(value)) = "true")
                        Case "combatnumbers" : CombatNumbers = (LCase(Trim(value)) = "true")
                        Case "fullcounter" : FullCounter = (LCase(Trim(value)) = "true")
                        Case "hideas" : HideAS = (LCase(Trim(value)) = "true")
                        Case "layout" : Layout = CInt(Val(value))
                        ' The PBEM++ strings are taken as written. Surrounding spaces are kept,
                        ' and so is the rest of the line after the first "=".
                        Case "pbemusername" : PbemUserName = value
                        Case "pbempassword" : PbemPassword = value
                        Case "pbemserial" : PbemSerial = value
                        Case "pbememail" : PbemEmail = value
                        Case "pbemsteam" : PbemSteam = (LCase(Trim(value)) = "true")
                        Case "pbemalreadyaccount" : PbemAlreadyAccount = (LCase(Trim(value)) = "true")
                        ' The integer is cast straight to ServerCommandType without checking it
                        ' against the defined members. A number with no matching member is stored
                        ' as it is.
                        Case "servercommand" : ServerCommand = CType(CInt(Val(value)), ServerCommandType)
                    End Select
                End If
            Loop
            ' The reader is closed only after the whole file has been read.
            sr.Close()
        Catch
        End Try
        ' This runs only when the file existed and was read, since both early exits leave the
        ' default of 100. Example: "DoubleSizePercentage=abc" gives Val = 0, which is then reset
        ' to 100.
        If DoubleSizePercentage < 1 Then DoubleSizePercentage = 100
    End Sub

    ''' <summary>
    ''' Writes the preferences and the PBEM++ account to tFileName (relative names go to the game
    ''' folder), one key=value line each in the order below. A file that cannot be written is left
    ''' as it was.
    ''' </summary>
    Public Sub Save(ByVal tFileName As String)
        Dim sw As StreamWriter
        ' Relative names are resolved the same way as in New, so Save and New refer to the same
        ' file for the same name.
        If Not Path.IsPathRooted(tFileName) Then tFileName = AppDomain.CurrentDomain.BaseDirectory & tFileName
        Try
            ' The second argument, False, overwrites the file rather than appending to it, so each
            ' save replaces every line.
            sw = New StreamWriter(tFileName, False)
            ' Keys are written with their field casing, for example "SoundOn=True". New lowercases
            ' keys and compares Boolean text without regard to case, so every line written here
            ' reads back into the same field.
            sw.WriteLine("SoundOn=" & SoundOn.ToString)
            sw.WriteLine("IntroSoundOn=" & IntroSoundOn.ToString)
            sw.WriteLine("Volume2=" & Volume2.ToString)
            sw.WriteLine("DoubleSize=" & DoubleSize.ToString)
            sw.WriteLine("DoubleSizePercentage=" & DoubleSizePercentage.ToString)
            sw.WriteLine("AutoDpiCheckDone=" & AutoDpiCheckDone.ToString)
            sw.WriteLine("overruleScreenResWidth=" & overruleScreenResWidth.ToString)
            sw.WriteLine("overruleScreenResHeight=" & overruleScreenResHeight.ToString)
            sw.WriteLine("highGfxSpeedOn=" & highGfxSpeedOn.ToString)
            sw.WriteLine("ShowMouseOver=" & ShowMouseOver.ToString)
            sw.WriteLine("prefsEdgeScrollDisable=" & prefsEdgeScrollDisable.ToString)
            sw.WriteLine("prefsNewGfxVidcom=" & prefsNewGfxVidcom.ToString)
            sw.WriteLine("prefsNewGfxStratagems=" & prefsNewGfxStratagems.ToString)
            sw.WriteLine("PrefMinimalistCounter=" & PrefMinimalistCounter.ToString)
            sw.WriteLine("useLeftRightClickMode=" & useLeftRightClickMode.ToString)
            sw.WriteLine("dontShowAImoves=" & dontShowAImoves.ToString)
            sw.WriteLine("showAdvice=" & showAdvice.ToString)
            sw.WriteLine("AutoCombat=" & AutoCombat.ToString)
            sw.WriteLine("CombatTextual=" & CombatTextual.ToString)
            sw.WriteLine("CombatNumbers=" & CombatNumbers.ToString)
            sw.WriteLine("FullCounter=" & FullCounter.ToString)
            sw.WriteLine("HideAS=" & HideAS.ToString)
            sw.WriteLine("Layout=" & Layout.ToString)
            ' Each string is written on one line with nothing escaped. New reads a value only up
            ' to the end of its line, so text after a line break inside a value is read as a
            ' separate line.
            sw.WriteLine("PbemUserName=" & PbemUserName)
            sw.WriteLine("PbemPassword=" & PbemPassword)
            sw.WriteLine("PbemSerial=" & PbemSerial)
            sw.WriteLine("PbemEmail=" & PbemEmail)
            sw.WriteLine("PbemSteam=" & PbemSteam.ToString)
            sw.WriteLine("PbemAlreadyAccount=" & PbemAlreadyAccount.ToString)
            ' The command is written as its integer value, the same form that New converts back
            ' with CType.
            sw.WriteLine("ServerCommand=" & CInt(ServerCommand).ToString)
            ' Closing the writer flushes the buffered lines to the file. The empty Catch ignores
            ' any failure to open or write.
            sw.Close()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Sets UDS input key to value. With tReplace an existing key (matched without regard to case)
    ''' gets the new value; otherwise, or when the key is new, a row is appended.
    ''' </summary>
    Public Sub UDSAddInput(ByVal key As String, ByVal value As String, Optional ByVal tReplace As Boolean = True)
        Dim i As Integer
        ' With tReplace, the rows are scanned in order and the first key equal to key, ignoring
        ' case, takes the new value. With tReplace False, duplicate keys can build up, and a later
        ' replacing call updates only the first of them.
        If tReplace Then
            ' When the input is empty (counter -1), the loop runs zero times and the call falls
            ' through to append.
            For i = 0 To UDSinputCounter
                If LCase(UDSinputKey(i)) = LCase(key) Then
                    UDSinputValue(i) = value
                    Exit Sub
                End If
            Next
        End If
        ' Each append grows both arrays by exactly one row. Example: starting empty (counter -1),
        ' the first call sets the counter to 0 and ReDim Preserve keeps the single row, which is
        ' then overwritten. The second call sets the counter to 1 and makes two rows.
        UDSinputCounter = UDSinputCounter + 1
        ' Both arrays are resized together, so UDSinputKey and UDSinputValue stay parallel with
        ' index UDSinputCounter as their last row.
        ReDim Preserve UDSinputKey(UDSinputCounter)
        ReDim Preserve UDSinputValue(UDSinputCounter)
        UDSinputKey(UDSinputCounter) = key
        UDSinputValue(UDSinputCounter) = value
    End Sub

    ''' <summary>
    ''' Empties the UDS input.
    ''' </summary>
    Public Sub UDSClearInput()
        ' Setting the counter to -1 makes every loop over 0 To UDSinputCounter run zero times.
        UDSinputCounter = -1
        ' ReDim without Preserve throws away all entries and shrinks each array back to one row.
        ' Row 0 is then reset to "", the same state the constructor leaves.
        ReDim UDSinputKey(0)
        ReDim UDSinputValue(0)
        UDSinputKey(0) = ""
        UDSinputValue(0) = ""
    End Sub
End Class
