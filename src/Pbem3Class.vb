' Wraps the PBEM3 turn-exchange web service for the game. Public Task_ methods check their inputs
' and cached state, then call a synchronous wrapper that blocks on an Async HTTP method. The JSON
' reply is parsed through ParsePbemRootOrThrow, and the outcome is reported in the caller's
' Pbem3StatusClass as log lines, an error flag with text, or finishOccured. Results are cached in
' public VAR_ fields, so calls must come in order: a login that stores a token and expiry accepted
' by Has_ValidAuthToken comes first, and Task_ListChallenges or Task_ListInstances must fill the
' local lists before anything is accepted, cancelled, downloaded, uploaded or left by ID. Large
' turn files go in chunks: Task_UploadInstanceFileIgougo only records a plan in the
' VAR_ChunkUpload fields, and Task_UploadNextInstanceFileIgougoChunk must then be called once per
' chunk. Bodies shown in status JSON or written by AppendCommLog are first stripped of credentials
' and file payloads by SanitizeCommLogJson.
Imports System.IO
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports System.Net

Partial Public Class Pbem3Class

    '=================================
    '---------------------------------
    '    ##       ### ########  
    '    ##        ##  ##     ## 
    '    ##        ##  ##     ## 
    '    ##        ##  ##     ## 
    '    ##        ##  ##     ## 
    '    ##        ##  ##     ## 
    '    ######## ### ########  
    '---------------------------------
    '=================================

    '---------------------------------
    '====================================
    '     ######  ##          ###    ######   ######  
    '    ##    ## ##         ## ##  ##    ## ##    ## 
    '    ##       ##        ##   ## ##       ##       
    '    ##       ##       ##     ## ##        ######  
    '    ##       ##       ######### ##             ## 
    '    ##    ## ##       ##     ## ##    ## ##    ## 
    '     ######  ######## ##     ##  ######   ######  
    '====================================
    '---------------------------------

    Private game As GameClass
    Private e As EditClass

    Public VAR_FQDN As String = ""
    Public VAR_GotDomain As Boolean = False

    Public VAR_username As String = ""
    ''' <summary>
    ''' Server UserID of the logged-in player, 0 until a login or authentication succeeds. Player
    ''' lookups compare against it to find our side and the opponent's, and GetMyPlayerInInstance
    ''' returns Nothing while it is 0 or below.
    ''' </summary>
    Public VAR_userId As Integer = 0
    ''' <summary>
    ''' Set True as soon as a token arrives, even when Task_Login then fails on the expiry date.
    ''' Has_ValidAuthToken, not this flag, decides whether calls may go ahead.
    ''' </summary>
    Public VAR_GotAuthenticated As Boolean = False
    ''' <summary>
    ''' One of two token copies. Has_ValidAuthToken requires both this and _authToken to be
    ''' non-blank, while PrepareDefaultHeaders puts only _authToken into the request header.
    ''' </summary>
    Public VAR_AuthToken As String = ""
    ''' <summary>
    ''' Token expiry. DateTimeOffset.MinValue makes Has_ValidAuthToken return False; it is both the
    ''' default and the value a failed TryParse leaves here.
    ''' </summary>
    Public VAR_TokenExpirationDate As DateTimeOffset
    ''' <summary>
    ''' Expiry text exactly as the server sent it, stored by Task_Login before parsing so an
    ''' unparseable value can still be inspected.
    ''' </summary>
    Public VAR_TokenExpirationDateString As String = ""

    ''' <summary>
    ''' Challenge cache rebuilt by Task_ListChallenges. Accept, cancel and free-side lookups search
    ''' it by ChallengeID, so they fail with a not-found message until a list call has filled it.
    ''' </summary>
    Public VAR_Challenges As List(Of Pbem3ChallengeClass)
    ''' <summary>
    ''' Full reply of the last successful challenge list. It and the UTC time below change only
    ''' after the Result array was confirmed valid.
    ''' </summary>
    Public VAR_ChallengesLastRawJson As String = ""
    Public VAR_ChallengesLastUpdateUtc As DateTimeOffset = DateTimeOffset.MinValue
    Public VAR_ChallengesCount As Integer = 0

    ''' <summary>
    ''' Cache of games rebuilt by Task_ListInstances. Uploads, downloads and leave calls take
    ''' StepNum, NextTransactionUID and the player list from the entry found here, so an outdated
    ''' list sends outdated values to the server.
    ''' </summary>
    Public VAR_Instances As List(Of Pbem3InstanceClass)
    Public VAR_InstancesLastRawJson As String = ""
    Public VAR_InstancesLastUpdateUtc As DateTimeOffset = DateTimeOffset.MinValue
    Public VAR_InstancesCount As Integer = 0

    ''' <summary>
    ''' Snapshot of the last successful Task_DownloadInstanceFileIgougo, written only after the file
    ''' was saved. The game-over fields come from the cached instance, not from the download reply.
    ''' </summary>
    Public VAR_LastDownloadedInstanceID As Integer = 0
    Public VAR_LastDownloadedStepNum As Integer = 0
    Public VAR_LastDownloadedFilePath As String = ""
    Public VAR_LastDownloadedFileB64 As String = ""
    Public VAR_LastDownloadedMiscDataB64 As String = ""
    Public VAR_LastDownloadedMiscDataText As String = ""
    Public VAR_LastDownloadedNextTransactionUID As String = ""
    Public VAR_LastDownloadedGameOver As Boolean = False
    Public VAR_LastDownloadedFinishedBy As Integer = 0
    Public VAR_LastDownloadedFinishDateTime As DateTimeOffset = DateTimeOffset.MinValue
    Public VAR_LastDownloadedInstanceStatus As Integer = 0

    ''' <summary>
    ''' Snapshot of the last finished upload. It is written after a straight upload succeeds, or
    ''' after the final chunk of a chunked upload is accepted.
    ''' </summary>
    Public VAR_LastUploadedInstanceID As Integer = 0
    Public VAR_LastUploadedStepNum As Integer = 0
    Public VAR_LastUploadedFilePath As String = ""
    Public VAR_LastUploadedFileB64 As String = ""
    Public VAR_LastUploadedMiscDataB64 As String = ""
    Public VAR_LastUploadedMiscDataText As String = ""
    Public VAR_LastUploadedNextTransactionUID As String = ""

    ''' <summary>
    ''' When True, ShouldUseChunkUpload picks the chunked path for every file regardless of its
    ''' size.
    ''' </summary>
    Public VAR_ForceChunkUpload As Boolean = False
    ''' <summary>
    ''' Straight upload limit: 7 * 1024 * 1024 = 7,340,032 bytes. Files strictly larger go the
    ''' chunked way; a file of exactly this size is still sent straight.
    ''' </summary>
    Public VAR_StraightUploadMaxBytes As Integer = 7 * 1024 * 1024

    ''' <summary>
    ''' Requested chunk size, 512 * 1024 = 524,288 bytes. It is copied into
    ''' VAR_ChunkUploadChunkSizeBytesActual when an upload is planned, so changing it mid-upload
    ''' does not shift the offsets of chunks still to be sent.
    ''' </summary>
    Public VAR_ChunkUploadChunkSizeBytes As Integer = 512 * 1024
    ''' <summary>
    ''' Prepared and Active are both set True when an upload is planned. After the last chunk Active
    ''' turns False and Complete turns True. The next-chunk task refuses to run unless Prepared and
    ''' Active are both True.
    ''' </summary>
    Public VAR_ChunkUploadActive As Boolean = False
    Public VAR_ChunkUploadComplete As Boolean = False
    Public VAR_ChunkUploadPrepared As Boolean = False
    Public VAR_ChunkUploadInstanceID As Integer = 0
    Public VAR_ChunkUploadStepNum As Integer = 0
    Public VAR_ChunkUploadFilePath As String = ""
    Public VAR_ChunkUploadFileSizeBytes As Long = 0
    Public VAR_ChunkUploadChunkSizeBytesActual As Integer = 0
    ''' <summary>
    ''' Number of chunks, found by ceiling division of the file size by the actual chunk size when
    ''' the upload is planned.
    ''' </summary>
    Public VAR_ChunkUploadChunksTotal As Integer = 0
    ''' <summary>
    ''' Zero-based index of the chunk to send next. It advances only after the server accepted a
    ''' chunk, so a failed call resends the same chunk on the next call.
    ''' </summary>
    Public VAR_ChunkUploadNextChunkNum As Integer = 0
    ''' <summary>
    ''' Our side, the next user and the next side are copied at planning time and sent unchanged
    ''' with every chunk.
    ''' </summary>
    Public VAR_ChunkUploadThisSideNum As Integer = 0
    Public VAR_ChunkUploadNextUserID As Integer = 0
    Public VAR_ChunkUploadNextSideNum As Integer = 0
    Public VAR_ChunkUploadGameOver As Boolean = False
    ''' <summary>
    ''' Points per player for a game-over upload. They are built at planning time and repeated in
    ''' every chunk request.
    ''' </summary>
    Public VAR_ChunkUploadPlayerPoints As List(Of Pbem3PlayerPointsClass)
    ''' <summary>
    ''' Sent with each chunk. It stays True unless the upload ends a ranked game.
    ''' </summary>
    Public VAR_ChunkUploadSkipELORatingCalculations As Boolean = True
    ''' <summary>
    ''' Base64 of the UTF-8 misc text, computed once at planning time. It is left empty when the
    ''' text is blank, and each chunk then sends MiscDataB64 as JSON null.
    ''' </summary>
    Public VAR_ChunkUploadMiscDataB64 As String = ""
    Public VAR_ChunkUploadMiscDataText As String = ""
    ''' <summary>
    ''' Transaction UID copied from the cached instance when the upload is planned, and echoed back
    ''' with each chunk.
    ''' </summary>
    Public VAR_ChunkUploadNextTransactionUID As String = ""

    ''' <summary>
    ''' Stored by a successful Task_RegisterUser and read by Task_Login and Task_Authenticate. They
    ''' are checked for blankness only when those tasks run.
    ''' </summary>
    Public VAR_SerialCode As String
    Public VAR_LoginPassword As String
    Public VAR_LoginName As String

    ''' <summary>
    ''' Written into every uploaded misc-data JSON as MiscDataVersion by
    ''' UpdateMiscDataGameStatusText.
    ''' </summary>
    Public PBEM_MISC_DATA_VERSION As Integer = 1
    Public VAR_DataVersion = 0
    ''' <summary>
    ''' ParsePbemRootOrThrow sets the code from every parsed reply, using -999 when it is absent,
    ''' and fills the comment only for a non-zero code. Task_RegisterUser clears both before its
    ''' checks.
    ''' </summary>
    Public VAR_LastPBEMErrorCode As Integer = 0
    Public VAR_LastPBEMErrorComment As String = ""

    ''' <summary>
    ''' Rating cache rebuilt by Task_ListEloRatings, kept sorted from highest to lowest rating.
    ''' </summary>
    Public VAR_EloRatings As List(Of Pbem3EloRatingClass)
    Public VAR_EloRatingsLastRawJson As String = ""
    Public VAR_EloRatingsLastUpdateUtc As DateTimeOffset = DateTimeOffset.MinValue
    Public VAR_EloRatingsCount As Integer = 0

    ''' <summary>
    ''' Message lists rebuilt by the two message tasks. Each list is cleared only after its reply
    ''' proved to hold an array.
    ''' </summary>
    Public VAR_PublicServerMessages As List(Of Pbem3ServerMessageClass)
    Public VAR_PrivateServerMessages As List(Of Pbem3ServerMessageClass)

    ' This is our central fixed line to the pbem registry server
    ' =========================================================
    Public _baseUrl As String
    ''' <summary>
    ''' ReadOnly, so it is assigned once in the constructor and stays fixed for the life of the
    ''' object.
    ''' </summary>
    Private ReadOnly _serverType As Integer
    Private ReadOnly _gameId As Integer

    ' -----
    Private _timeoutSeconds_DEFAULT As Integer = 20
    ''' <summary>
    ''' In seconds, and applied to every GET and POST request.
    ''' </summary>
    Private _timeoutSeconds As Integer = 20
    ''' <summary>
    ''' Token that PrepareDefaultHeaders sends as X-AUTH-TOKEN, set by Task_Login and SetAuthToken.
    ''' AppendCommLog records only whether it is present, never its value.
    ''' </summary>
    Private _authToken As String
    '==

    Private lastUrlCalled As String
    ''' <summary>
    ''' Cleared at the start of the recording wrappers and filled from the exception they catch. The
    ''' Task_ methods add it to their error text when a wrapper returned Nothing.
    ''' </summary>
    Private lastExceptionText As String = ""

    ''' <summary>
    ''' In-memory list of every comm-log entry. With VAR_CommLogMirrorToFile True, each entry is
    ''' also appended to VAR_CommLogFilePath.
    ''' </summary>
    Public VAR_CommLog As SimpleStringList
    Public VAR_CommLogMirrorToFile As Boolean = True
    Public VAR_CommLogFilePath As String = ""
    ''' <summary>
    ''' Upper bound on lines kept in the log file. TrimCommLogFileIfNeeded drops the oldest entries
    ''' past it, and a value of 0 or less turns trimming off.
    ''' </summary>
    Public VAR_CommLogMaxFileLines As Integer = 4000
    ''' <summary>
    ''' Serializes the list add and the file append and trim in AppendCommLog, so entries from
    ''' concurrent requests are not interleaved in the file.
    ''' </summary>
    Private ReadOnly _commLogLock As New Object()
    ''' <summary>
    ''' Written as the first line of each entry. TrimCommLogFileIfNeeded searches for it so that,
    ''' when one is found, the trimmed file starts at an entry boundary.
    ''' </summary>
    Private Const COMM_LOG_SEPARATOR As String = "============================================================"

    ''' <summary>
    ''' Task_GetMinimumGameVersion sets this to 0 before asking the server, so a failed check leaves
    ''' 0 rather than this default.
    ''' </summary>
    Public VAR_MinimumGameVersion As Decimal = 0.3D 'If at some point, even the current version is outdated, remember to set value to 0.

    ' Must set before release!
    ' ========================
    Private Shared ReadOnly _httpClient As New HttpClient()
    ' ========================

#Region "init"

    ''' <summary>
    ''' tgame must be set, because its EditObj and AppPath are read here. The constructor fixes the
    ''' base URL and registry constants. It creates every cache list so the tasks can Clear and Add
    ''' without checking for Nothing, and points the comm log at logs/pbem3log.txt under the
    ''' application path.
    ''' </summary>
    Public Sub New(tgame As GameClass)

        'Goal here is to set the function of the class.
        game = tgame
        e = game.EditObj

        ' The important core of our central connection
        ' ========

        ' Webserver path of our Pbem3 REST api
        _baseUrl = "https://pbemregistry.slitherine.com/ws" ' Base URL

        ' This is determined by the PBEM3 agreement with Slitherine
        _serverType = 2


        ' The gameId that was issued to MelteTo when agreeing to the use of our games with the PBEM3 server
        _gameId = 371

        ' ========

        ' Timeout is an important value, some servers may respond very slowly.
        _timeoutSeconds = _timeoutSeconds_DEFAULT
        ' The slowest pbem3 server responses were more than 5 seconds.

        ' This is our challenge holding array/list
        VAR_Challenges = New List(Of Pbem3ChallengeClass)

        'Instances (games in progress)
        VAR_Instances = New List(Of Pbem3InstanceClass)

        ' ChunkUpload
        VAR_ChunkUploadPlayerPoints = New List(Of Pbem3PlayerPointsClass)

        'ELO ratings
        VAR_EloRatings = New List(Of Pbem3EloRatingClass)

        ' The message lists are created here because the message tasks call Clear on them
        ' directly.
        VAR_PublicServerMessages = New List(Of Pbem3ServerMessageClass)
        VAR_PrivateServerMessages = New List(Of Pbem3ServerMessageClass)

        ' ServicePointManager is process-wide, so this limits every connection made through it in
        ' the whole application to TLS 1.2, not only this client's connections.
        System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12

        VAR_CommLog = New SimpleStringList
        ' The log folder need not exist yet; AppendCommLog creates it on the first mirrored write.
        VAR_CommLogFilePath = game.AppPath & "logs/pbem3log.txt"

    End Sub

    ''' <summary>
    ''' Replaces only the header token. VAR_AuthToken and the expiry are left as they are, so
    ''' Has_ValidAuthToken also needs a login or authentication that set them.
    ''' </summary>
    Public Sub SetAuthToken(token As String)
        _authToken = token
    End Sub

    ''' <summary>
    ''' SafeExceptionForLog quotes this figure when it reports a timeout.
    ''' </summary>
    Public Sub SetTimeOut(seconds As Integer)
        ' The value must be positive: every GET and POST request times out after it (a zero
        ' value cancels the request at once).
        _timeoutSeconds = seconds
        'It is unlikely that we will ever call this, as the library default value works fine for now, but if it should ever chance then I put the function to change it in place. (via a menu for the player? There is nothing stopping us.)
    End Sub

#End Region

#Region "Tasks"

    ''' <summary>
    ''' Checks the four inputs in order and stops at the first blank one with its own message. The
    ''' serial code is only checked and stored, never sent. The login name and email are trimmed,
    ''' while the password is sent as typed. The credentials are kept only when the reply parses
    ''' without a server error and carries a Result, so Task_Login can then run without more input.
    ''' </summary>
    Public Sub Task_RegisterUser(ByRef status As Pbem3StatusClass, loginName As String, loginPassword As String, email As String, serialCode As String)

        status.logList.Add("Attempting PBEM3 account registration.")
        ' Cleared first so an early exit on blank input does not leave an earlier call's error
        ' code behind.
        VAR_LastPBEMErrorCode = 0
        VAR_LastPBEMErrorComment = ""

        If String.IsNullOrWhiteSpace(loginName) Then
            status.errorOccured = True
            status.errorString = "No PBEM3 username provided."
            Exit Sub
        End If

        If String.IsNullOrWhiteSpace(loginPassword) Then
            status.errorOccured = True
            status.errorString = "No PBEM3 password provided."
            Exit Sub
        End If

        If String.IsNullOrWhiteSpace(email) Then
            status.errorOccured = True
            status.errorString = "No email address provided."
            Exit Sub
        End If

        If String.IsNullOrWhiteSpace(serialCode) Then
            status.errorOccured = True
            status.errorString = "No serial number provided."
            Exit Sub
        End If

        Dim json As String = RegisterUser(loginName.Trim(), loginPassword, email.Trim())

        ' lastUrlCalled is a shared field, so the URL logged here is whatever the most recent
        ' request recorded.
        status.logList.Add("Call: " & lastUrlCalled)

        ' Nothing comes back only when the synchronous wrapper caught an exception. RegisterUser
        ' cleared lastExceptionText first, so any text in it belongs to this attempt.
        If IsNothing(json) Then
            status.errorOccured = True

            If Not String.IsNullOrWhiteSpace(lastExceptionText) Then
                status.errorString = "Registration returned nothing. Last exception: " + lastExceptionText
            Else
                status.errorString = "Registration returned nothing."
            End If

            Exit Sub
        End If

        ' A redacted copy of the reply goes into status.jsonList before any check, so failed
        ' replies can be inspected too.
        AddStatusJsonForDebug(status, json)

        Try
            ' Throws with the formatted server error when Message.ErrorCode is not 0, and the
            ' Catch below turns that into the status error.
            Dim root As JObject = ParsePbemRootOrThrow(json)

            If root("Result") Is Nothing Then
                status.errorOccured = True
                status.errorString = "Register response missing Result object."
                Exit Sub
            End If

        Catch ex As Exception
            status.errorOccured = True
            status.errorString = "PBEM3 registration failed: " & ex.Message
            Exit Sub
        End Try

        ' On valid response, save these values:
        VAR_LoginName = loginName.Trim()
        VAR_LoginPassword = loginPassword
        VAR_SerialCode = serialCode.Trim()

        status.logList.Add("PBEM3 account registered.")
        status.finishOccured = True

    End Sub

    ''' <summary>
    ''' Resigns from a running game by posting to leave/instance/igougo. The instance must be in
    ''' VAR_Instances and not yet finished. Our side, and the opponent's user and side, come from
    ''' its player list, and the opponent is notified.
    ''' </summary>
    Public Sub Task_LeaveInstanceIgougo(ByRef status As Pbem3StatusClass, instanceId As Integer)
        '20260515: Based on MESS_B64: "leave/instance/igougo" 'A crossgame way to resign an instance "IGOUGO" style

        status.logList.Add("Attempting to leave/resign PBEM3 instance " & instanceId.ToString & ".")

        If Has_ValidAuthToken() = False Then
            status.errorOccured = True
            status.errorString = "Not authenticated. Login first."
            Exit Sub
        End If

        'Find Instance
        Dim Inst As Pbem3InstanceClass = Get_InstanceById(instanceId)

        If Inst Is Nothing Then
            status.errorOccured = True
            status.errorString = "InstanceID not found in local instance list. Refresh running games first."
            Exit Sub
        End If

        ' FinishedBy above 0 is how this class recognizes a finished game here; FinishDateTime is
        ' not consulted.
        If Inst.FinishedBy > 0 Then
            status.errorOccured = True
            status.errorString = "This PBEM3 instance is already finished."
            Exit Sub
        End If

        'Find relevant playerside and next playerside
        Dim myPlayer As Pbem3InstancePlayerClass = GetMyPlayerInInstance(Inst)
        ' GetOtherPlayerInInstance returns the first player whose UserID differs from ours, which
        ' identifies the opponent only in a two-player instance.
        Dim otherPlayer As Pbem3InstancePlayerClass = GetOtherPlayerInInstance(Inst, VAR_userId)

        If myPlayer Is Nothing Then
            status.errorOccured = True
            status.errorString = "Could not find current user in instance player list."
            Exit Sub
        End If

        If otherPlayer Is Nothing Then
            status.errorOccured = True
            status.errorString = "Could not find opponent in instance player list."
            Exit Sub
        End If

        ' The final False is SkipNotification, so the server is asked to notify the other side.
        Dim json As String = LeaveInstanceIgougo(Inst.InstanceID, myPlayer.SideNum, otherPlayer.UserID, otherPlayer.SideNum, False)

        status.logList.Add("Call: " & lastUrlCalled)

        If IsNothing(json) Then
            status.errorOccured = True
            If Not String.IsNullOrWhiteSpace(lastExceptionText) Then
                status.errorString = "Leave instance returned nothing. Last exception: " + lastExceptionText
            Else
                status.errorString = "Leave instance returned nothing."
            End If
            Exit Sub
        End If

        AddStatusJsonForDebug(status, json)

        Try
            Dim root As JObject = ParsePbemRootOrThrow(json)

            If root("Result") Is Nothing Then
                status.errorOccured = True
                status.errorString = "Leave instance response missing Result object."
                Exit Sub
            End If

            status.logList.Add("PBEM3 instance leave/resign completed.")
            ' The Result is logged compactly as is, since its shape is not interpreted here.
            status.logList.Add("Leave instance result: " & root("Result").ToString(Newtonsoft.Json.Formatting.None))

        Catch ex As Exception
            status.errorOccured = True
            status.errorString = "Leave instance failed: " & ex.Message
            Exit Sub
        End Try

        status.finishOccured = True

        ' Important: Server has not agreed to set a short timeout for leaving a game. So expect up to 30 minutes or so, before next turn.
        ' Probably 30 minutes is most likely though.

    End Sub

    ''' <summary>
    ''' Sends one turn file for an instance. After checking inputs and the cached instance, it
    ''' derives our side and the next player's user and side. When gameOver is True it also builds
    ''' PlayerPoints and the ELO flag. Game state is merged into the misc-data JSON by
    ''' UpdateMiscDataGameStatusText, with finishedBy set to our own user ID. Files within
    ''' VAR_StraightUploadMaxBytes are posted at once. Larger files, or all files when chunking is
    ''' forced, are only planned into the VAR_ChunkUpload fields, and finishOccured then means
    ''' prepared, not sent.
    ''' </summary>
    Public Sub Task_UploadInstanceFileIgougo(ByRef status As Pbem3StatusClass,
                                            instanceId As Integer,
                                            uploadFilePath As String,
                                            Optional miscDataText As String = "",
                                            Optional gameOver As Boolean = False,
                                            Optional endType As Pbem3GameEndType = Pbem3GameEndType.None,
                                            Optional winnerUserID As Integer = 0,
                                            Optional gameRound As Integer = 0,
                                            Optional gameTurn As Integer = 0,
                                            Optional gameLastRound As Integer = 0,
                                            Optional baseScenarioNr As Integer = 0)
        'The baseScenarioNr was optional and added after launch, so support for PBEM games from before the implementation still exists, as the Misc data for base scenario was treacted scenario like the most recently played scenario.
        ' Valid file size range, up to 8 Mb, as reported by PBEM++ support
        status.logList.Add("Attempting to upload PBEM3 instance file. InstanceID=" & instanceId.ToString & ".")

        If Has_ValidAuthToken() = False Then
            status.errorOccured = True
            status.errorString = "Not authenticated. Login first."
            Exit Sub
        End If

        If instanceId <= 0 Then
            status.errorOccured = True
            status.errorString = "No valid InstanceID provided."
            Exit Sub
        End If

        If String.IsNullOrWhiteSpace(uploadFilePath) Then
            status.errorOccured = True
            status.errorString = "No upload file path provided."
            Exit Sub
        End If

        If System.IO.File.Exists(uploadFilePath) = False Then
            status.errorOccured = True
            status.errorString = "Upload file does not exist: " & uploadFilePath
            Exit Sub
        End If

        Dim Inst As Pbem3InstanceClass = Get_InstanceById(instanceId)

        If Inst Is Nothing Then
            status.errorOccured = True
            status.errorString = "InstanceID not found in local instance list. Refresh running games first."
            Exit Sub
        End If

        ' StepNum comes from the cached instance and is sent unchanged, so the instance list
        ' should be refreshed before uploading.
        If Inst.StepNum < 0 Then
            status.errorOccured = True
            status.errorString = "Invalid StepNum for InstanceID " & instanceId.ToString & "."
            Exit Sub
        End If
        '=========

        Dim myPlayer As Pbem3InstancePlayerClass = GetMyPlayerInInstance(Inst)

        If myPlayer Is Nothing Then
            status.errorOccured = True
            status.errorString = "Could not find current user in instance player list. UserID=" & VAR_userId.ToString
            Exit Sub
        End If

        Dim nextPlayer As Pbem3InstancePlayerClass = GetOtherPlayerInInstance(Inst, VAR_userId)

        If nextPlayer Is Nothing Then
            status.errorOccured = True
            status.errorString = "Could not find opponent/next player in instance player list."
            Exit Sub
        End If

        ' All three values must be positive. A zero means the player entry lacked the field,
        ' because JsonInt defaults to 0.
        Dim thisSideNum As Integer = myPlayer.SideNum
        Dim nextUserID As Integer = nextPlayer.UserID
        Dim nextSideNum As Integer = nextPlayer.SideNum

        If thisSideNum <= 0 Then
            status.errorOccured = True
            status.errorString = "Invalid ThisSideNum derived for current user."
            Exit Sub
        End If

        If nextUserID <= 0 Then
            status.errorOccured = True
            status.errorString = "Invalid NextUserID derived for opponent/final recipient."
            Exit Sub
        End If

        If nextSideNum <= 0 Then
            status.errorOccured = True
            status.errorString = "Invalid NextSideNum derived for opponent/final recipient."
            Exit Sub
        End If
        '=========
        Dim startUploadFileInfo As New FileInfo(uploadFilePath)

        ' The cached NextTransactionUID is echoed back with the upload, and a blank value is sent
        ' as JSON null.
        Dim uploadNextTransactionUID As String = Inst.NextTransactionUID
        Dim playerPointsList As New List(Of Pbem3PlayerPointsClass)

        ' ELO calculations are skipped unless the game ends now on a ranked instance. gameOver
        ' False keeps True, while gameOver True on a Ranked instance gives False.
        Dim skipEloRatingCalculations As Boolean = True

        If gameOver Then

            ' A game-over upload must say how the game ended, because PlayerPoints depend on it.
            If endType = Pbem3GameEndType.None Then
                status.errorOccured = True
                status.errorString = "GameOver=True but no PBEM game end type was provided."
                Exit Sub
            End If

            Try
                ' Throws unless the instance has exactly two players, and for victory or
                ' resignation unless winnerUserID is positive. The message becomes the status
                ' error.
                playerPointsList = BuildPlayerPointsForTwoPlayerGame(Inst, endType, winnerUserID)
            Catch ex As Exception
                status.errorOccured = True
                status.errorString = ex.Message
                Exit Sub
            End Try

            skipEloRatingCalculations = (Inst.Ranked = False)

        End If

        status.logList.Add("Upload file: " & uploadFilePath)
        status.logList.Add("Upload file size: " & startUploadFileInfo.Length.ToString & " bytes.")
        status.logList.Add("Upload StepNum: " & Inst.StepNum.ToString)
        status.logList.Add("ThisSideNum: " & thisSideNum.ToString)
        ' User IDs are masked in the status log unless the game has SuperAdminRights.
        If game.SuperAdminRights = False Then
            status.logList.Add("NextUserID: ***")
        Else
            status.logList.Add("NextUserID: " & nextUserID.ToString)
        End If

        status.logList.Add("NextSideNum: " & nextSideNum.ToString)
        status.logList.Add("GameOver: " & gameOver.ToString)
        status.logList.Add("EndType: " & endType.ToString)
        If game.SuperAdminRights = False Then
            status.logList.Add("WinnerUserID: ***")
        Else
            status.logList.Add("WinnerUserID: " & winnerUserID.ToString)
        End If

        status.logList.Add("GameRound: " & gameRound.ToString)
        status.logList.Add("GameTurn: " & gameTurn.ToString)
        status.logList.Add("GameLastRound: " & gameLastRound.ToString)
        status.logList.Add("Instance Ranked: " & Inst.Ranked.ToString)
        status.logList.Add("SkipELORatingCalculations: " & skipEloRatingCalculations.ToString)
        status.logList.Add("PlayerPoints count: " & playerPointsList.Count.ToString)
        status.logList.Add("Upload NextTransactionUID: " & uploadNextTransactionUID)
        '=========
        miscDataText = UpdateMiscDataGameStatusText(miscDataText, Inst, gameOver, endType, winnerUserID, VAR_userId, gameRound, gameTurn, gameLastRound, baseScenarioNr)
        '=========

        ' Normal files (<7 MB) can use the straight upload
        If ShouldUseChunkUpload(uploadFilePath) Then

            ' Prepare a chunked upload
            VAR_ChunkUploadActive = True
            ' Planning only. Active and Prepared go True and Complete goes False, and every value
            ' the chunk calls need is copied into fields. This is needed because
            ' Task_UploadNextInstanceFileIgougoChunk takes no arguments and reads everything from
            ' these fields.
            VAR_ChunkUploadComplete = False
            VAR_ChunkUploadPrepared = True

            VAR_ChunkUploadInstanceID = Inst.InstanceID
            VAR_ChunkUploadStepNum = Inst.StepNum
            VAR_ChunkUploadFilePath = uploadFilePath
            VAR_ChunkUploadFileSizeBytes = startUploadFileInfo.Length
            VAR_ChunkUploadChunkSizeBytesActual = VAR_ChunkUploadChunkSizeBytes

            ' Ceiling division. A 1,300,000-byte file with 524,288-byte chunks gives about 2.48,
            ' rounded up to 3 chunks, and the last chunk holds 251,424 bytes.
            VAR_ChunkUploadChunksTotal =
            CInt(Math.Ceiling(startUploadFileInfo.Length / VAR_ChunkUploadChunkSizeBytesActual))

            ' Chunk numbering starts at 0, the same as ChunkNum in the request.
            VAR_ChunkUploadNextChunkNum = 0
            VAR_ChunkUploadThisSideNum = thisSideNum
            VAR_ChunkUploadNextUserID = nextUserID
            VAR_ChunkUploadNextSideNum = nextSideNum
            VAR_ChunkUploadGameOver = gameOver
            VAR_ChunkUploadPlayerPoints = playerPointsList
            VAR_ChunkUploadSkipELORatingCalculations = skipEloRatingCalculations
            VAR_ChunkUploadMiscDataText = miscDataText
            VAR_ChunkUploadMiscDataB64 = ""

            If Not String.IsNullOrWhiteSpace(miscDataText) Then
                ' Encoded once here so every chunk carries identical misc data.
                VAR_ChunkUploadMiscDataB64 = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(miscDataText))
            End If

            VAR_ChunkUploadNextTransactionUID = uploadNextTransactionUID

            status.logList.Add("Chunk upload prepared.")
            status.logList.Add("Chunks total: " & VAR_ChunkUploadChunksTotal.ToString)
            status.logList.Add("Chunk size: " & VAR_ChunkUploadChunkSizeBytesActual.ToString & " bytes.")

            ' finishOccured here means the plan is ready; no bytes have been sent yet.
            status.finishOccured = True
            Exit Sub

        End If

        status.logList.Add("Using straight PBEM3 upload.")

        ' Straight path. UploadInstanceFileIgougoAsync base64-encodes the whole file through
        ' FileToBase64 and posts it with all turn data in one request.
        Dim json As String = UploadInstanceFileIgougo(
        Inst.InstanceID,
        Inst.StepNum,
        uploadFilePath,
        miscDataText,
        uploadNextTransactionUID,
        thisSideNum,
        nextUserID,
        nextSideNum,
        gameOver,
        playerPointsList,
        skipEloRatingCalculations
        )

        status.logList.Add("Call: " & lastUrlCalled)

        ' Nothing also covers a file read failure, because FileToBase64 runs inside the async call
        ' that the wrapper guards.
        If IsNothing(json) Then
            status.errorOccured = True

            If Not String.IsNullOrWhiteSpace(lastExceptionText) Then
                status.errorString = "Nothing returned. Last upload exception: " & lastExceptionText
            Else
                status.errorString = "Nothing returned. No exception details available."
            End If

            Exit Sub
        End If

        AddStatusJsonForDebug(status, json)

        Dim root As JObject = Nothing

        Try
            root = ParsePbemRootOrThrow(json)
        Catch ex As Exception
            status.errorOccured = True
            status.errorString = "Upload instance file failed: " & ex.Message
            Exit Sub
        End Try

        If root("Result") Is Nothing Then
            status.errorOccured = True
            status.errorString = "Upload instance file response missing Result object."
            Exit Sub
        End If


        ' The last-upload snapshot is written only after the reply parsed without a server error
        ' and had a Result.
        VAR_LastUploadedInstanceID = Inst.InstanceID
        VAR_LastUploadedStepNum = Inst.StepNum
        VAR_LastUploadedFilePath = uploadFilePath
        VAR_LastUploadedMiscDataText = miscDataText
        VAR_LastUploadedMiscDataB64 = ""

        If Not String.IsNullOrWhiteSpace(miscDataText) Then
            VAR_LastUploadedMiscDataB64 = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(miscDataText))
        End If

        VAR_LastUploadedNextTransactionUID = uploadNextTransactionUID


        status.logList.Add("PBEM3 instance file uploaded.")
        status.logList.Add("Uploaded file: " & uploadFilePath)
        status.logList.Add("Uploaded StepNum: " & Inst.StepNum.ToString)
        status.logList.Add("Upload result: " & root("Result").ToString(Newtonsoft.Json.Formatting.None))

        status.finishOccured = True

    End Sub

    ''' <summary>
    ''' Sends the next planned chunk of the upload prepared by Task_UploadInstanceFileIgougo, one
    ''' chunk per call. The caller repeats it until VAR_ChunkUploadComplete is True or an error is
    ''' reported. Every chunk repeats the full turn metadata alongside ChunkNum, ChunksTotal and
    ''' ChunkSize.
    ''' </summary>
    Public Sub Task_UploadNextInstanceFileIgougoChunk(ByRef status As Pbem3StatusClass)

        If Has_ValidAuthToken() = False Then
            status.errorOccured = True
            status.errorString = "Not authenticated. Login first."
            Exit Sub
        End If

        If VAR_ChunkUploadPrepared = False OrElse VAR_ChunkUploadActive = False Then
            status.errorOccured = True
            status.errorString = "No active PBEM3 chunk upload is prepared."
            Exit Sub
        End If

        ' Calling again after completion does nothing and reports success.
        If VAR_ChunkUploadComplete = True Then
            status.logList.Add("Chunk upload already complete.")
            status.finishOccured = True
            Exit Sub
        End If

        ' Also rejects a plan with zero chunks, which an empty file produces, since 0 >= 0.
        If VAR_ChunkUploadNextChunkNum < 0 OrElse VAR_ChunkUploadNextChunkNum >= VAR_ChunkUploadChunksTotal Then
            status.errorOccured = True
            status.errorString = "Invalid next chunk number: " & VAR_ChunkUploadNextChunkNum.ToString
            Exit Sub
        End If

        Dim chunkNum As Integer = VAR_ChunkUploadNextChunkNum

        status.logList.Add("Uploading chunk " & (chunkNum + 1).ToString & " / " & VAR_ChunkUploadChunksTotal.ToString & ".")

        ' Sends the copied plan fields, not live instance data, so refreshing the instance list
        ' during the upload does not change what later chunks carry.
        Dim json As String = UploadInstanceFileIgougoChunk(
        VAR_ChunkUploadInstanceID,
        VAR_ChunkUploadStepNum,
        VAR_ChunkUploadFilePath,
        VAR_ChunkUploadMiscDataB64,
        VAR_ChunkUploadNextTransactionUID,
        VAR_ChunkUploadThisSideNum,
        VAR_ChunkUploadNextUserID,
        VAR_ChunkUploadNextSideNum,
        VAR_ChunkUploadGameOver,
        VAR_ChunkUploadPlayerPoints,
        VAR_ChunkUploadSkipELORatingCalculations,
        chunkNum,
        VAR_ChunkUploadChunksTotal,
        VAR_ChunkUploadChunkSizeBytesActual
    )

        status.logList.Add("Call: " & lastUrlCalled)

        If IsNothing(json) Then
            status.errorOccured = True

            If Not String.IsNullOrWhiteSpace(lastExceptionText) Then
                status.errorString = "Chunk upload returned nothing. Last exception: " & lastExceptionText
            Else
                status.errorString = "Chunk upload returned nothing. No exception details available."
            End If

            Exit Sub
        End If

        AddStatusJsonForDebug(status, json)

        Dim root As JObject = Nothing

        Try
            root = ParsePbemRootOrThrow(json)
        Catch ex As Exception
            status.errorOccured = True
            status.errorString = "Chunk upload failed: " & ex.Message
            Exit Sub
        End Try

        ' Advanced only after the reply parsed without a server error. On any failure above, the
        ' index stays where it was and the next call resends the same chunk.
        VAR_ChunkUploadNextChunkNum += 1

        ' After the last chunk the plan is closed and its values copied into the last-upload
        ' snapshot; Prepared stays True.
        If VAR_ChunkUploadNextChunkNum >= VAR_ChunkUploadChunksTotal Then

            VAR_ChunkUploadComplete = True
            VAR_ChunkUploadActive = False

            VAR_LastUploadedInstanceID = VAR_ChunkUploadInstanceID
            VAR_LastUploadedStepNum = VAR_ChunkUploadStepNum
            VAR_LastUploadedFilePath = VAR_ChunkUploadFilePath
            VAR_LastUploadedMiscDataText = VAR_ChunkUploadMiscDataText
            VAR_LastUploadedMiscDataB64 = VAR_ChunkUploadMiscDataB64
            VAR_LastUploadedNextTransactionUID = VAR_ChunkUploadNextTransactionUID

            status.logList.Add("PBEM3 chunk upload complete.")
            status.logList.Add("Upload result: " & root("Result").ToString(Newtonsoft.Json.Formatting.None))

        Else

            status.logList.Add("Chunk " & (chunkNum + 1).ToString & " uploaded.")

        End If

        status.finishOccured = True

    End Sub

    ''' <summary>
    ''' Fetches public server messages and, unlike most tasks, needs no login. The list is replaced
    ''' only once Result proves to be an array, so a failed fetch keeps the previous messages.
    ''' </summary>
    Public Sub Task_ListPublicServerMessages(ByRef status As Pbem3StatusClass)

        status.logList.Add("Checking PBEM++ public messages.")

        Dim json As String = ListPublicServerMessages()

        status.logList.Add("Call: " & lastUrlCalled)

        If IsNothing(json) Then
            status.errorOccured = True

            If Not String.IsNullOrWhiteSpace(lastExceptionText) Then
                status.errorString = "Public messages returned nothing. " + lastExceptionText
            Else
                status.errorString = "Public messages returned nothing."
            End If

            Exit Sub
        End If

        AddStatusJsonForDebug(status, json)

        Try
            Dim root As JObject = ParsePbemRootOrThrow(json)

            If root("Result") Is Nothing OrElse root("Result").Type <> JTokenType.Array Then
                status.errorOccured = True
                status.errorString = "Public messages Result is not an array."
                Exit Sub
            End If

            VAR_PublicServerMessages.Clear()

            Dim arr As JArray = root("Result")

            For Each token In arr

                ' Non-object entries are skipped, and missing fields fall back to the defaults of
                ' the Json readers.
                If token.Type <> JTokenType.Object Then Continue For

                Dim obj As JObject = token
                Dim msg As New Pbem3ServerMessageClass

                msg.MessageID = JsonInt(obj, "MessageID", 0)
                msg.IssueDateTime = JsonDateOffset(obj, "IssueDateTime")
                msg.ExpiryDateTime = JsonDateOffset(obj, "ExpiryDateTime")
                msg.Subject = JsonString(obj, "Subject", "")
                msg.MessageText = JsonString(obj, "MessageText", "")
                msg.Viewed = JsonBool(obj, "Viewed", False)

                VAR_PublicServerMessages.Add(msg)

            Next

            status.logList.Add("Public PBEM++ messages received: " & VAR_PublicServerMessages.Count.ToString)
            status.finishOccured = True

        Catch ex As Exception
            status.errorOccured = True
            status.errorString = "Public message check failed: " & ex.Message
        End Try

    End Sub

    ''' <summary>
    ''' Same flow as the public list, but it requires a valid token and fills
    ''' VAR_PrivateServerMessages from the active message list.
    ''' </summary>
    Public Sub Task_ListPrivateServerMessages(ByRef status As Pbem3StatusClass)

        status.logList.Add("Checking PBEM++ private messages.")

        If Has_ValidAuthToken() = False Then
            status.errorOccured = True
            status.errorString = "Cannot retrieve private messages: not authenticated."
            Exit Sub
        End If

        Dim json As String = ListPrivateServerMessages()

        status.logList.Add("Call: " & lastUrlCalled)

        If IsNothing(json) Then
            status.errorOccured = True

            If Not String.IsNullOrWhiteSpace(lastExceptionText) Then
                status.errorString = "Private messages returned nothing. " + lastExceptionText
            Else
                status.errorString = "Private messages returned nothing."
            End If

            Exit Sub
        End If

        AddStatusJsonForDebug(status, json)

        Try
            Dim root As JObject = ParsePbemRootOrThrow(json)

            If root("Result") Is Nothing OrElse root("Result").Type <> JTokenType.Array Then
                status.errorOccured = True
                status.errorString = "Private messages Result is not an array."
                Exit Sub
            End If

            VAR_PrivateServerMessages.Clear()

            Dim arr As JArray = root("Result")

            For Each token In arr

                If token.Type <> JTokenType.Object Then Continue For

                Dim obj As JObject = token
                Dim msg As New Pbem3ServerMessageClass

                msg.MessageID = JsonInt(obj, "MessageID", 0)
                msg.IssueDateTime = JsonDateOffset(obj, "IssueDateTime")
                msg.ExpiryDateTime = JsonDateOffset(obj, "ExpiryDateTime")
                msg.Subject = JsonString(obj, "Subject", "")
                msg.MessageText = JsonString(obj, "MessageText", "")
                msg.Viewed = JsonBool(obj, "Viewed", False)

                VAR_PrivateServerMessages.Add(msg)

            Next

            status.logList.Add("Private PBEM++ messages received: " & VAR_PrivateServerMessages.Count.ToString)
            status.finishOccured = True

        Catch ex As Exception
            status.errorOccured = True
            status.errorString = "Private message check failed: " & ex.Message
        End Try

    End Sub

    ''' <summary>
    ''' Marks each listed message as viewed, one request per ID. A Nothing or empty list counts as
    ''' success before the login is even checked. Processing stops at the first failure, and
    ''' messages already marked stay marked.
    ''' </summary>
    Public Sub Task_SetServerMessagesViewed(ByRef status As Pbem3StatusClass, messageIds As List(Of Integer))

        If messageIds Is Nothing OrElse messageIds.Count = 0 Then
            status.finishOccured = True
            Exit Sub
        End If

        If Has_ValidAuthToken() = False Then
            status.errorOccured = True
            status.errorString = "Cannot mark messages viewed: not authenticated."
            Exit Sub
        End If

        For Each id As Integer In messageIds

            ' IDs of 0 or below are skipped without any message.
            If id <= 0 Then Continue For

            Dim json As String = SetServerMessageViewed(id, True)

            If IsNothing(json) Then
                status.errorOccured = True
                status.errorString = "Could not mark PBEM++ message " & id.ToString & " as viewed."
                Exit Sub
            End If

            ' The parsed root is discarded; parsing only serves to throw on a non-zero server
            ' error code.
            Try
                Dim root As JObject = ParsePbemRootOrThrow(json)
            Catch ex As Exception
                status.errorOccured = True
                status.errorString = "Could not mark PBEM++ message viewed: " & ex.Message
                Exit Sub
            End Try

        Next

        status.logList.Add("Private PBEM++ messages marked as viewed.")
        status.finishOccured = True

    End Sub

    ''' <summary>
    ''' Refreshes VAR_EloRatings from the ratings list. Only object entries are kept, and they are
    ''' sorted from highest to lowest rating.
    ''' </summary>
    Public Sub Task_ListEloRatings(ByRef status As Pbem3StatusClass)

        status.logList.Add("Attempting to list PBEM3 ELO ratings.")

        If Has_ValidAuthToken() = False Then
            status.errorOccured = True
            status.errorString = "Not authenticated. Login first."
            Exit Sub
        End If

        Dim json As String = ListEloRatings()

        status.logList.Add("Call: " & lastUrlCalled)

        If IsNothing(json) Then
            status.errorOccured = True

            If Not String.IsNullOrWhiteSpace(lastExceptionText) Then
                status.errorString = "Nothing returned. Last ELO exception: " & lastExceptionText
            Else
                status.errorString = "Nothing returned."
            End If

            Exit Sub
        End If

        AddStatusJsonForDebug(status, json)

        Dim root As JObject = Nothing
        Dim arr As JArray

        Try
            root = ParsePbemRootOrThrow(json)
        Catch ex As Exception
            status.errorOccured = True
            status.errorString = "List ELO ratings failed: " & ex.Message
            Exit Sub
        End Try

        If root("Result") Is Nothing Then
            status.errorOccured = True
            status.errorString = "List ELO ratings response missing Result object."
            Exit Sub
        End If

        If root("Result").Type <> JTokenType.Array Then
            status.errorOccured = True
            status.errorString = "List ELO ratings Result is not an array. Type: " & root("Result").Type.ToString
            Exit Sub
        End If

        ' The cache, its raw JSON and its timestamp change only after Result proved to be an
        ' array.
        VAR_EloRatings.Clear()
        VAR_EloRatingsLastRawJson = json
        VAR_EloRatingsLastUpdateUtc = DateTimeOffset.UtcNow

        arr = CType(root("Result"), JArray)

        For Each token In arr
            If token.Type = JTokenType.Object Then
                VAR_EloRatings.Add(ParseEloRating(CType(token, JObject)))
            End If
        Next

        ' Comparing b to a sorts in descending order: ratings 1500, 1620 and 1480 become 1620,
        ' 1500, 1480.
        VAR_EloRatings.Sort(Function(a, b) b.Rating.CompareTo(a.Rating))

        VAR_EloRatingsCount = VAR_EloRatings.Count

        status.logList.Add("PBEM3 ELO ratings received: " & VAR_EloRatingsCount.ToString)
        status.finishOccured = True

    End Sub

    ''' <summary>
    ''' Convenience overload. It looks the instance up in the cache and downloads its current
    ''' StepNum into outputFilePath through the other overload.
    ''' </summary>
    Public Sub Task_DownloadInstanceFileIgougo(ByRef status As Pbem3StatusClass, instanceId As Integer, outputFilePath As String)

        status.logList.Add("Preparing PBEM3 instance file download for InstanceID=" & instanceId.ToString & ".")

        If Has_ValidAuthToken() = False Then
            status.errorOccured = True
            status.errorString = "Not authenticated. Login first."
            Exit Sub
        End If

        If instanceId <= 0 Then
            status.errorOccured = True
            status.errorString = "No valid InstanceID provided."
            Exit Sub
        End If

        Dim Inst As Pbem3InstanceClass = Get_InstanceById(instanceId)

        If Inst Is Nothing Then
            status.errorOccured = True
            status.errorString = "InstanceID not found in local instance list. Refresh running games first."
            Exit Sub
        End If

        If Inst.StepNum < 0 Then
            status.errorOccured = True
            status.errorString = "Invalid StepNum for InstanceID " & instanceId.ToString & "."
            Exit Sub
        End If

        ' The cached StepNum is the step requested, so an outdated list asks for an outdated step.
        Task_DownloadInstanceFileIgougo(status, Inst.InstanceID, Inst.StepNum, outputFilePath)

    End Sub

    ''' <summary>
    ''' Downloads one step's file. The reply's Result must be an object with a non-empty FileB64,
    ''' which is decoded and written to outputFilePath; a missing folder is created and an existing
    ''' file is overwritten. The VAR_LastDownloaded snapshot is written only after the file is
    ''' saved.
    ''' </summary>
    Public Sub Task_DownloadInstanceFileIgougo(ByRef status As Pbem3StatusClass, instanceId As Integer, stepNum As Integer, outputFilePath As String)

        status.logList.Add("Attempting to download PBEM3 instance file. InstanceID=" & instanceId.ToString & ", StepNum=" & stepNum.ToString & ".")

        If Has_ValidAuthToken() = False Then
            status.errorOccured = True
            status.errorString = "Not authenticated. Login first."
            Exit Sub
        End If

        If instanceId <= 0 Then
            status.errorOccured = True
            status.errorString = "No valid InstanceID provided."
            Exit Sub
        End If

        If stepNum < 0 Then
            status.errorOccured = True
            status.errorString = "No valid StepNum provided."
            Exit Sub
        End If

        If String.IsNullOrWhiteSpace(outputFilePath) Then
            status.errorOccured = True
            status.errorString = "No output file path provided."
            Exit Sub
        End If

        Dim json As String = DownloadInstanceFileIgougo(instanceId, stepNum)

        status.logList.Add("Call: " & lastUrlCalled)

        ' DownloadInstanceFileIgougo returns Nothing on any exception without setting
        ' lastExceptionText, so only a generic message is available here.
        If IsNothing(json) Then
            status.errorOccured = True
            status.errorString = "Nothing returned."
            Exit Sub
        End If

        AddStatusJsonForDebug(status, json)

        Dim root As JObject = Nothing

        Try
            root = ParsePbemRootOrThrow(json)
        Catch ex As Exception
            status.errorOccured = True
            status.errorString = "Download instance file failed: " & ex.Message
            Exit Sub
        End Try

        If root("Result") Is Nothing Then
            status.errorOccured = True
            status.errorString = "Download instance file response missing Result object."
            Exit Sub
        End If

        If root("Result").Type <> JTokenType.Object Then
            status.errorOccured = True
            status.errorString = "Download instance file Result is not an object. Type: " & root("Result").Type.ToString
            Exit Sub
        End If

        Dim result As JObject = root("Result")

        ' Missing or null fields read as empty strings.
        Dim fileB64 As String = JsonString(result, "FileB64", "")
        Dim miscDataB64 As String = JsonString(result, "MiscDataB64", "")
        Dim nextTransactionUid As String = JsonString(result, "NextTransactionUID", "")

        If String.IsNullOrWhiteSpace(fileB64) Then
            status.errorOccured = True
            status.errorString = "Download instance file succeeded but FileB64 is empty."
            Exit Sub
        End If

        Try
            Base64ToFile(fileB64, outputFilePath)
        Catch ex As Exception
            status.errorOccured = True
            status.errorString = "Could not write downloaded PBEM3 file: " & ex.Message
            Exit Sub
        End Try

        VAR_LastDownloadedInstanceID = instanceId
        VAR_LastDownloadedStepNum = stepNum
        VAR_LastDownloadedFilePath = outputFilePath
        VAR_LastDownloadedFileB64 = fileB64
        VAR_LastDownloadedMiscDataB64 = miscDataB64
        ' Misc data is decoded from base64 to UTF-8 text; invalid base64 gives an empty string
        ' rather than an error.
        VAR_LastDownloadedMiscDataText = TryBase64ToUtf8(miscDataB64)
        VAR_LastDownloadedNextTransactionUID = nextTransactionUid
        ' Game-over fields start from neutral values and are filled from the cached instance when
        ' it is present. Either FinishedBy above 0 or a FinishDateTime other than MinValue marks
        ' the game as over.
        VAR_LastDownloadedGameOver = False
        VAR_LastDownloadedFinishedBy = 0
        VAR_LastDownloadedFinishDateTime = DateTimeOffset.MinValue
        VAR_LastDownloadedInstanceStatus = 0

        Dim Inst As Pbem3InstanceClass = Get_InstanceById(instanceId)

        If Inst IsNot Nothing Then
            VAR_LastDownloadedFinishedBy = Inst.FinishedBy
            VAR_LastDownloadedFinishDateTime = Inst.FinishDateTime
            VAR_LastDownloadedInstanceStatus = Inst.Status

            If Inst.FinishedBy > 0 Then
                VAR_LastDownloadedGameOver = True
            End If

            If Inst.FinishDateTime <> DateTimeOffset.MinValue Then
                VAR_LastDownloadedGameOver = True
            End If
        End If

        status.logList.Add("PBEM3 instance file downloaded.")
        status.logList.Add("Saved to: " & outputFilePath)

        If Not String.IsNullOrWhiteSpace(nextTransactionUid) Then
            status.logList.Add("NextTransactionUID: " & nextTransactionUid)
        End If

        status.finishOccured = True

    End Sub

    ''' <summary>
    ''' Joins a cached challenge on its lowest free side. The challenge must be in VAR_Challenges,
    ''' and a private one needs a non-blank password. The challenge's NextTransactionUID is sent
    ''' with the request.
    ''' </summary>
    Public Sub Task_AcceptChallenge(ByRef status As Pbem3StatusClass, challengeId As Integer, Optional password As String = "")
        '==============================

        status.logList.Add("Attempting to accept PBEM3 challenge " & challengeId.ToString & ".")

        If Has_ValidAuthToken() = False Then
            status.errorOccured = True
            status.errorString = "Not authenticated. Login first."
            Exit Sub
        End If

        If challengeId <= 0 Then
            status.errorOccured = True
            status.errorString = "No valid ChallengeID provided."
            Exit Sub
        End If

        Dim Ch As Pbem3ChallengeClass = GetChallengeById(challengeId)

        If Ch Is Nothing Then
            status.errorOccured = True
            status.errorString = "ChallengeID not found in local challenge list. Refresh challenges first."
            Exit Sub
        End If

        ' 20260508: Use the sideNumForChallenge, so we do not leave a game before we accept it.
        'Otherwise use this function to find an unused sideNumForChallenge

        Dim sideNumForChallenge As Integer = Get_FreeSideNumForChallenge(challengeId)

        ' 0 means no free side: every side from 1 to SidesNum is taken, SidesNum is 0, or the
        ' challenge is not cached. For example, SidesNum 2 with a player on side 1 yields side 2.
        If sideNumForChallenge <= 0 Then
            status.errorOccured = True
            status.errorString = "Could not find a free side for this challenge."
            Exit Sub
        End If

        If Ch.PrivateGame AndAlso String.IsNullOrWhiteSpace(password) Then
            status.errorOccured = True
            status.errorString = "This is a private challenge. Password required."
            Exit Sub
        End If

        Dim json As String = AcceptChallenge(challengeId, sideNumForChallenge, password, Ch.NextTransactionUID)

        status.logList.Add("Call: " & lastUrlCalled)

        If IsNothing(json) Then
            status.errorOccured = True
            status.errorString = "Nothing returned."
            Exit Sub
        End If

        AddStatusJsonForDebug(status, json)

        Dim root As JObject = Nothing

        Try
            root = ParsePbemRootOrThrow(json)
        Catch ex As Exception
            status.errorOccured = True
            status.errorString = "Accept challenge failed: " & ex.Message
            Exit Sub
        End Try

        If root("Result") Is Nothing Then
            status.errorOccured = True
            status.errorString = "Accept challenge response missing Result object."
            Exit Sub
        End If

        status.logList.Add("PBEM3 challenge accepted.")
        status.logList.Add("Accept challenge result: " & root("Result").ToString(Newtonsoft.Json.Formatting.None))
        status.finishOccured = True

        ' Note: Instance not created yet, it takes ~10 minutes or a /ws/web/notifications/instancecreating
    End Sub

    ''' <summary>
    ''' Finds our own side in the cached challenge and leaves on it through Task_LeaveChallenge;
    ''' without a cached entry for us it fails before any request.
    ''' </summary>
    Public Sub Task_CancelMyChallenge(ByRef status As Pbem3StatusClass, challengeId As Integer)

        Dim sideNum As Integer = GetMySideNumForChallenge(challengeId)

        If sideNum <= 0 Then
            status.errorOccured = True
            status.errorString = "Could not find your SideNum for ChallengeID " & challengeId.ToString & ". Refresh challenge list first."
            Exit Sub
        End If

        Task_LeaveChallenge(status, challengeId, sideNum)

    End Sub

    ''' <summary>
    ''' Leaves a challenge on the given side. Beyond the usual error-code check, the Result is read
    ''' as a Boolean. An explicit false is reported as an error, while a Result that cannot be
    ''' converted to a Boolean counts as success.
    ''' </summary>
    Public Sub Task_LeaveChallenge(ByRef status As Pbem3StatusClass, challengeId As Integer, sideNum As Integer)

        status.logList.Add("Attempting to leave/cancel PBEM3 challenge " & challengeId.ToString & ".")

        If Has_ValidAuthToken() = False Then
            status.errorOccured = True
            status.errorString = "Not authenticated. Login first."
            Exit Sub
        End If

        If challengeId <= 0 Then
            status.errorOccured = True
            status.errorString = "No valid ChallengeID provided."
            Exit Sub
        End If

        If sideNum <= 0 Then
            status.errorOccured = True
            status.errorString = "No valid SideNum provided."
            Exit Sub
        End If

        Dim json As String = LeaveChallenge(challengeId, sideNum)

        status.logList.Add("Call: " & lastUrlCalled)

        If IsNothing(json) Then
            status.errorOccured = True
            status.errorString = "Nothing returned."
            Exit Sub
        End If

        AddStatusJsonForDebug(status, json)

        Dim root As JObject = Nothing

        Try
            root = ParsePbemRootOrThrow(json)
        Catch ex As Exception
            status.errorOccured = True
            status.errorString = "Leave/cancel challenge failed: " & ex.Message
            Exit Sub
        End Try

        If root("Result") Is Nothing Then
            status.errorOccured = True
            status.errorString = "Leave challenge response missing Result object."
            Exit Sub
        End If

        Dim resultOk As Boolean = False
        Try
            resultOk = root("Result").Value(Of Boolean)()
        Catch
            resultOk = True
        End Try

        If resultOk = False Then
            status.errorOccured = True
            status.errorString = "Server returned false for leave/cancel challenge."
            Exit Sub
        End If

        status.logList.Add("PBEM3 challenge left/cancelled.")
        status.finishOccured = True

    End Sub

    ''' <summary>
    ''' Creates a challenge from a scenario file, which must exist. A blank title is replaced by a
    ''' default built from the file name. CreateChallengeAsync base64-encodes the file through
    ''' FileToBase64, so a file over 8 MiB makes the call return Nothing.
    ''' </summary>
    Public Sub Task_CreateChallenge(ByRef status As Pbem3StatusClass,
                               scenarioFilePath As String,
                               Optional challengeTitle As String = "",
                               Optional miscText As String = "",
                               Optional challengerSideNum As Integer = 1,
                               Optional ranked As Boolean = False,
                               Optional challengePassword As String = "")

        status.logList.Add("Attempting to create PBEM3 challenge.")

        If Has_ValidAuthToken() = False Then
            status.errorOccured = True
            status.errorString = "Not authenticated. Login first."
            Exit Sub
        End If

        If String.IsNullOrWhiteSpace(scenarioFilePath) Then
            status.errorOccured = True
            status.errorString = "No scenario file selected."
            Exit Sub
        End If

        If IO.File.Exists(scenarioFilePath) = False Then
            status.errorOccured = True
            status.errorString = "Scenario file does not exist: " & scenarioFilePath
            Exit Sub
        End If

        ' Empty is fine.
        ' Not sure what else we can use this misc. data for.

        If String.IsNullOrWhiteSpace(challengeTitle) Then
            ' For example, a path ending in map01.sav gives a title ending in map01.
            challengeTitle = "SE PBEM3 Test - " & IO.Path.GetFileNameWithoutExtension(scenarioFilePath)
        End If

        Dim json As String = CreateChallenge(scenarioFilePath, challengeTitle, miscText, challengerSideNum, ranked, challengePassword)

        status.logList.Add("Call: " & lastUrlCalled)

        If IsNothing(json) Then
            status.errorOccured = True
            status.errorString = "Nothing returned."
            Exit Sub
        End If

        AddStatusJsonForDebug(status, json)

        Dim root As JObject = Nothing

        Try
            root = ParsePbemRootOrThrow(json)
        Catch ex As Exception
            status.errorOccured = True
            status.errorString = "Create challenge failed: " & ex.Message
            Exit Sub
        End Try

        If root("Result") Is Nothing Then
            status.errorOccured = True
            status.errorString = "Create challenge response missing Result object."
            Exit Sub
        End If

        status.logList.Add("PBEM3 challenge created.")
        status.logList.Add("Create challenge result: " & root("Result").ToString(Newtonsoft.Json.Formatting.None))
        status.finishOccured = True

        ' The server response:
        ' Create challenge result: {
        '"ChallengeID": 2992700,
        '"InstanceID": null
        '}

    End Sub

    ''' <summary>
    ''' Asks the registry for domains and stores the FQDN of the first entry in Result. After
    ''' success VAR_GotDomain is True, and BuildUrl stops using _baseUrl.
    ''' </summary>
    Public Sub Task_Check_FQDN(ByRef status As Pbem3StatusClass)

        status.logList.Add("Attempting to get FQDN.")

        'We have this "Fully Qualified Domain Name" so we can make contact with the pbem registry server.
        Dim json As String = game.pbem3.GetDomains()

        status.logList.Add("Call: " & lastUrlCalled)

        If IsNothing(json) Then
            status.errorOccured = True
            status.errorString = "Nothing returned."
            Exit Sub
        End If

        'For some reason this output string looks like nonsense, I found a fix though.
        AddStatusJsonForDebug(status, json)

        ' Initiate our object to hold the jsonData
        Dim root As JObject = Nothing

        '-----------------------------------------
        'This sets int the value to check from the report - BEGIN
        '-----------------------------------------

        '################################################
        Try
            root = ParsePbemRootOrThrow(json)

        Catch ex As Exception
            status.errorOccured = True
            status.errorString = ex.Message
            Exit Sub
        End Try
        '################################################

        '-----------------------------------------
        'This sets int the value to check from the report - ENDL
        '-----------------------------------------


        Dim dom As JObject

        Try
            ' Any failure to take element 0 of Result as an object lands in the Catch: a missing
            ' Result, an empty array or a non-object entry.
            dom = root("Result")(0)
        Catch
            status.errorOccured = True
            status.errorString = "No Domain returned by registry server. :/"
            Exit Sub
        End Try

        ' Of the fields read here, only the FQDN is stored on the object.
        Dim fqdn As String = dom.Value(Of String)("FQDN")
        Dim gameId As Integer = dom.Value(Of Integer)("GameID")
        Dim serverType As Integer = dom.Value(Of Integer)("ServerType")
        Dim webServiceVersion As String = dom.Value(Of String)("WebServiceVersion")

        VAR_FQDN = fqdn
        VAR_GotDomain = True

        status.logList.Add("Found FQDN: " & VAR_FQDN)

        status.finishOccured = True
    End Sub

    ''' <summary>
    ''' Reads the server's minimum game version. Only the first two dot-separated fields are kept,
    ''' and they are parsed as an invariant-culture decimal into VAR_MinimumGameVersion.
    ''' </summary>
    Public Sub Task_GetMinimumGameVersion(ByRef status As Pbem3StatusClass)

        status.logList.Add("Checking minimum PBEM++ game version.")

        ' Reset first so any failure below leaves 0, not the previous or default value.
        VAR_MinimumGameVersion = 0D

        Dim json As String = GetMinimumGameVersion()

        status.logList.Add("Call: " & lastUrlCalled)

        If IsNothing(json) Then
            status.errorOccured = True

            If Not String.IsNullOrWhiteSpace(lastExceptionText) Then
                status.errorString = "Game version check returned nothing. " & lastExceptionText
            Else
                status.errorString = "Game version check returned nothing."
            End If

            Exit Sub
        End If

        AddStatusJsonForDebug(status, json)

        Try
            Dim root As JObject = ParsePbemRootOrThrow(json)

            If root("Result") Is Nothing OrElse root("Result").Type <> JTokenType.Object Then
                status.errorOccured = True
                status.errorString = "Game version response missing Result object."
                Exit Sub
            End If

            Dim result As JObject = root("Result")

            Dim versionText As String = JsonString(result, "Version", "").Trim()

            '' -----
            ' In PBEM servers, the 04 as in 3.04 means version of the base engine, the server is updated at the rate of the base engine, so the third digit is not needed
            ' Before we were comparing with 3.04, if we update the main SE game version, we might set it to 3.04.01 or something like that, a third minor version, but it would be hidden to PBEM
            ' if PBEM was 3.04, and we were 3.04.01, the player could be banned for declaring his 3.04.01 game version to PBEM.
            ' So we reformat what is provided from 3.1 to 3.01 which we know as the current version of the engine.

            Dim versionParts As String() = versionText.Split("."c)
            ' A version without a dot, such as 3, is rejected.
            If versionParts.Length < 2 Then
                ' Error!
                status.errorOccured = True
                status.errorString = "PBEM++ returned invalid minimum game version: " & versionText
                Exit Sub
            End If
            ' Example: 3.04.01 splits into 3, 04 and 01, becomes 3.04 and parses as 3.04; 3.1
            ' stays 3.1.
            Dim firstTwoFieldsText As String = versionParts(0) & "." & versionParts(1) ' we don't name this one str, we already have too many uneeded variables.
            Dim currentVersion As Decimal = 0D

            ' Invariant culture keeps the dot as the decimal separator on systems whose culture
            ' uses a comma.
            If Not Decimal.TryParse(firstTwoFieldsText, Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, currentVersion) Then
                status.errorOccured = True
                status.errorString = "PBEM++ returned invalid minimum game version: " & versionText
                Exit Sub

            End If

            VAR_MinimumGameVersion = currentVersion
            status.logList.Add("Minimum PBEM++ game version: " & VAR_MinimumGameVersion.ToString("0.00", Globalization.CultureInfo.InvariantCulture))
            status.finishOccured = True

        Catch ex As Exception
            status.errorOccured = True
            status.errorString = "Game version check failed: " & ex.Message
        End Try

    End Sub

    ''' <summary>
    ''' Authenticates by serial code alone and stores the returned token, user ID and name. It sets
    ''' VAR_AuthToken but not _authToken. Requests therefore carry a token header only after
    ''' SetAuthToken or Task_Login, and Has_ValidAuthToken needs both copies.
    ''' </summary>
    Public Sub Task_Authenticate(ByRef status As Pbem3StatusClass)

        status.logList.Add("Attempting PBEM3 authentication.")

        If String.IsNullOrWhiteSpace(VAR_SerialCode) Then
            status.errorOccured = True
            status.errorString = "No serial number provided."
            Exit Sub
        End If

        Dim json As String = game.pbem3.Authenticate(VAR_SerialCode)

        status.logList.Add("Call: " & lastUrlCalled)

        If IsNothing(json) Then
            status.errorOccured = True
            status.errorString = "Nothing returned."
            Exit Sub
        End If

        AddStatusJsonForDebug(status, json)

        Dim root As JObject = Nothing

        Try
            root = ParsePbemRootOrThrow(json)
        Catch ex As Exception
            status.errorOccured = True
            status.errorString = ex.Message
            Exit Sub
        End Try

        Dim authInfo As JObject = root("Result")

        Dim token As String = authInfo.Value(Of String)("Token")
        Dim expirationDate As String = authInfo.Value(Of String)("ExpirationDate")
        Dim secondsToExpiration As Integer = authInfo.Value(Of Integer)("secondsToExpiration")

        Dim userId As Integer = authInfo.Value(Of Integer)("UserID")
        Dim username As String = authInfo.Value(Of String)("Username")
        Dim isAnonymous As Boolean = authInfo.Value(Of Boolean)("IsAnonymous")
        Dim ratingScore As Integer = authInfo.Value(Of Integer)("RatingScore")

        ' A reply without a token is an error even though the server reported no error code.
        If String.IsNullOrWhiteSpace(token) Then
            status.errorOccured = True
            status.errorString = "Authentication succeeded but no token was returned."
            Exit Sub
        End If

        VAR_AuthToken = token
        VAR_userId = userId
        VAR_username = username
        VAR_GotAuthenticated = True

        If Not String.IsNullOrWhiteSpace(expirationDate) Then
            ' A missing expiry leaves VAR_TokenExpirationDate unchanged, and an unparseable one
            ' sets it to MinValue, which Has_ValidAuthToken rejects.
            DateTimeOffset.TryParse(expirationDate, VAR_TokenExpirationDate)
        End If

        If game.SuperAdminRights = False Then
            status.logList.Add("PBEM3 authentication succeeded. User: " & VAR_username)
        Else
            status.logList.Add("PBEM3 authentication succeeded. User: " & VAR_username & " / ID: " & VAR_userId.ToString)
        End If

        status.logList.Add("Token expires in " & secondsToExpiration.ToString & " seconds.")

        status.finishOccured = True

    End Sub

    ''' <summary>
    ''' Logs in with the stored name, password and serial code, and sends no request while
    ''' Has_ValidAuthToken still holds. On success both token copies, the user ID and the name are
    ''' stored, and only then is the expiry required and parsed.
    ''' </summary>
    Public Sub Task_Login(ByRef status As Pbem3StatusClass)
        '--------------------

        If Has_ValidAuthToken() = True Then
            status.logList.Add("PBEM3 token still valid. Skipping login.")
            status.finishOccured = True
            Exit Sub
        End If

        status.logList.Add("Attempting PBEM3 standalone login.")

        If String.IsNullOrWhiteSpace(VAR_LoginName) Then
            status.errorOccured = True
            status.errorString = "No PBEM3 username provided."
            Exit Sub
        End If

        If String.IsNullOrWhiteSpace(VAR_LoginPassword) Then
            status.errorOccured = True
            status.errorString = "No PBEM3 password provided."
            Exit Sub
        End If

        If String.IsNullOrWhiteSpace(VAR_SerialCode) Then
            status.errorOccured = True
            status.errorString = "No serial number provided."
            Exit Sub
        End If

        Dim json As String = Login(VAR_LoginName, VAR_LoginPassword, VAR_SerialCode)

        status.logList.Add("Call: " & lastUrlCalled)

        If IsNothing(json) Then
            status.errorOccured = True
            status.errorString = "Nothing returned."
            Exit Sub
        End If

        AddStatusJsonForDebug(status, json)

        Dim root As JObject = Nothing

        Try
            root = ParsePbemRootOrThrow(json)
        Catch ex As Exception
            status.errorOccured = True
            status.errorString = "PBEM3 login failed: " & ex.Message
            Exit Sub
        End Try

        If root("Result") Is Nothing Then
            status.errorOccured = True
            status.errorString = "Login response missing Result object."
            Exit Sub
        End If

        '===========

        Dim authInfo As JObject = root("Result")

        Dim token As String = authInfo.Value(Of String)("Token")
        Dim expirationDate As String = authInfo.Value(Of String)("ExpirationDate")

        Dim userId As Integer = authInfo.Value(Of Integer)("UserID")
        Dim username As String = authInfo.Value(Of String)("Username")
        Dim isAnonymous As Boolean = authInfo.Value(Of Boolean)("IsAnonymous")
        Dim ratingScore As Integer = authInfo.Value(Of Integer)("RatingScore")

        If String.IsNullOrWhiteSpace(token) Then
            status.errorOccured = True
            status.errorString = "Login succeeded but no token was returned."
            Exit Sub
        End If

        ' Both copies are set: VAR_AuthToken for the validity check and _authToken for the request
        ' header.
        VAR_AuthToken = token
        _authToken = token

        VAR_userId = userId
        VAR_username = username
        VAR_GotAuthenticated = True

        ' A missing expiry fails the task after the tokens were already stored, leaving the expiry
        ' as it was before.
        If String.IsNullOrWhiteSpace(expirationDate) Then
            status.errorOccured = True
            status.errorString = "Login succeeded but no ExpirationDate was returned."
            Exit Sub
        End If

        VAR_TokenExpirationDateString = expirationDate

        ' A failed TryParse sets the expiry to MinValue, which Has_ValidAuthToken rejects even
        ' though both tokens are already stored.
        If DateTimeOffset.TryParse(expirationDate, VAR_TokenExpirationDate) = False Then
            status.errorOccured = True
            status.errorString = "Login succeeded but ExpirationDate could not be parsed: " & expirationDate
            Exit Sub
        End If

        If game.SuperAdminRights = False Then
            status.logList.Add("PBEM3 login succeeded. User: " & VAR_username)
        Else
            status.logList.Add("PBEM3 login succeeded. User: " & VAR_username & " / ID: " & VAR_userId.ToString)
        End If

        status.logList.Add("Token expires at " & VAR_TokenExpirationDate.ToString("u"))
        status.finishOccured = True

    End Sub

    ''' <summary>
    ''' A token counts as valid only if both copies are non-blank and the expiry is set and more
    ''' than two minutes away. For example, an expiry of 12:00 UTC gives True until just before
    ''' 11:58 and False from 11:58 on.
    ''' </summary>
    Public Function Has_ValidAuthToken() As Boolean

        '20260427: Includes @2 minutes buffer
        If String.IsNullOrWhiteSpace(VAR_AuthToken) Then
            Return False
        End If

        If String.IsNullOrWhiteSpace(_authToken) Then
            Return False
        End If

        If VAR_TokenExpirationDate = DateTimeOffset.MinValue Then
            Return False
        End If

        ' DateTimeOffset comparison works on UTC instants, so the offset written in the server's
        ' expiry string does not change the result.
        If DateTimeOffset.UtcNow >= VAR_TokenExpirationDate.AddMinutes(-2) Then
            Return False
        End If

        'OK, all good.
        Return True

    End Function

    ''' <summary>
    ''' Replaces the challenge cache with the server's list, skipping non-object entries. The cache,
    ''' raw JSON and timestamp change only after Result proved to be an array.
    ''' </summary>
    Public Sub Task_ListChallenges(ByRef status As Pbem3StatusClass)
        '--------------------
        status.logList.Add("Attempting to list PBEM3 challenges.")

        If Has_ValidAuthToken() = False Then
            status.errorOccured = True
            status.errorString = "Not authenticated. Login first."
            Exit Sub
        End If

        Dim json As String = ListChallenges()

        status.logList.Add("Call: " & lastUrlCalled)

        If IsNothing(json) Then
            status.errorOccured = True
            status.errorString = "Nothing returned."
            Exit Sub
        End If

        AddStatusJsonForDebug(status, json)

        Dim root As JObject = Nothing
        Dim arr As JArray

        Try
            root = ParsePbemRootOrThrow(json)
        Catch ex As Exception
            status.errorOccured = True
            status.errorString = "List challenges failed: " & ex.Message
            Exit Sub
        End Try

        If root("Result") Is Nothing Then
            status.errorOccured = True
            status.errorString = "List challenges response missing Result object."
            Exit Sub
        End If

        If root("Result").Type <> JTokenType.Array Then
            status.errorOccured = True
            status.errorString = "List challenges Result is not an array. Type: " & root("Result").Type.ToString
            Exit Sub
        End If

        VAR_Challenges.Clear()
        VAR_ChallengesLastRawJson = json
        VAR_ChallengesLastUpdateUtc = DateTimeOffset.UtcNow

        arr = CType(root("Result"), JArray)

        For Each token In arr

            If token.Type <> JTokenType.Object Then
                Continue For
            End If

            Dim obj As JObject = CType(token, JObject)
            Dim chal As Pbem3ChallengeClass = ParseChallenge(obj)

            VAR_Challenges.Add(chal)

        Next

        VAR_ChallengesCount = VAR_Challenges.Count

        status.logList.Add("PBEM3 challenges received: " & VAR_ChallengesCount.ToString)
        status.finishOccured = True
    End Sub

    ''' <summary>
    ''' Same flow for games: each object in Result becomes a Pbem3InstanceClass through
    ''' ParseInstance and replaces the contents of VAR_Instances.
    ''' </summary>
    Public Sub Task_ListInstances(ByRef status As Pbem3StatusClass)
        '--------------------

        status.logList.Add("Attempting to list PBEM3 instances.")

        If Has_ValidAuthToken() = False Then
            status.errorOccured = True
            status.errorString = "Not authenticated. Login first."
            Exit Sub
        End If

        Dim json As String = ListInstances()

        status.logList.Add("Call: " & lastUrlCalled)

        If IsNothing(json) Then
            status.errorOccured = True
            status.errorString = "Nothing returned."
            Exit Sub
        End If

        AddStatusJsonForDebug(status, json)

        Dim root As JObject = Nothing
        Dim arr As JArray

        Try
            root = ParsePbemRootOrThrow(json)
        Catch ex As Exception
            status.errorOccured = True
            status.errorString = "List instances failed: " & ex.Message
            Exit Sub
        End Try

        If root("Result") Is Nothing Then
            status.errorOccured = True
            status.errorString = "List instances response missing Result object."
            Exit Sub
        End If

        If root("Result").Type <> JTokenType.Array Then
            status.errorOccured = True
            status.errorString = "List instances Result is not an array. Type: " & root("Result").Type.ToString
            Exit Sub
        End If

        VAR_Instances.Clear()
        VAR_InstancesLastRawJson = json
        VAR_InstancesLastUpdateUtc = DateTimeOffset.UtcNow

        arr = CType(root("Result"), JArray)

        For Each token In arr

            If token.Type <> JTokenType.Object Then
                Continue For
            End If

            Dim obj As JObject = CType(token, JObject)
            Dim inst As Pbem3InstanceClass = ParseInstance(obj)

            VAR_Instances.Add(inst)

        Next

        VAR_InstancesCount = VAR_Instances.Count

        status.logList.Add("PBEM3 instances received: " & VAR_InstancesCount.ToString)
        status.finishOccured = True
    End Sub

#End Region

#Region "Helper Functions"

    '============================
    '---------------------------
    '    ##   ##  ######  ##       ########  ######## ########  ######  
    '    ##   ## ##    ## ##       ##     ## ##       ##       ##    ## 
    '    ##   ## ##       ##       ##     ## ##       ##       ##       
    '    ##   ## ##       ##       ########  ######   ######    ######  
    '     ## ##  ##       ##       ##        ##       ##             ## 
    '      ###   ##    ## ##       ##        ##       ##       ##    ## 
    '       ###   ###### ######## ##        ######## ########  ######  
    '---------------------------
    '=============================================

    '---------------------------

    Private Function GetMinimumGameVersion() As String
        ' Blocks on GetGameVersionAsync. Any exception becomes Nothing, with a cleaned description
        ' left in lastExceptionText.
        Try
            lastExceptionText = ""
            Return GetGameVersionAsync().GetAwaiter().GetResult()
        Catch ex As TimeoutException
            lastExceptionText = "Timeout: " & ex.Message
            Return Nothing
        Catch ex As Exception
            lastExceptionText = SafeExceptionForLog(ex, "PBEM3", lastUrlCalled)
            Return Nothing
        End Try
    End Function
    '---------------------------

    Private Function UpdateMiscDataGameStatusText(
    miscDataText As String,
    Inst As Pbem3InstanceClass,
    gameOver As Boolean,
    endType As Pbem3GameEndType,
    winnerUserID As Integer,
    finishedByUserID As Integer,
    gameRound As Integer,
    gameTurn As Integer,
    gameLastRound As Integer,
    baseScenarioNr As Integer
) As String

        ' Merges game status into the misc-data JSON that goes with an upload, keeping every field
        ' already present. Blank input starts a new object, and text that is not a JSON object is
        ' kept under LegacyMiscData. GameStatusText, GameWinnerID, GameEndState, round, turn and
        ' MiscDataVersion are always overwritten. A non-positive baseScenarioNr keeps a stored
        ' value.
        Dim root As JObject = Nothing

        If String.IsNullOrWhiteSpace(miscDataText) Then
            root = New JObject()
        Else
            Try
                root = JObject.Parse(miscDataText)
            Catch ex As Exception
                ' Backwards-compatible fallback for earlier PBEM games where
                ' MiscDataText was not JSON but a plain debug string.
                root = New JObject()
                ' Example: the input turn 5 debug becomes an object whose LegacyMiscData is turn 5
                ' debug, with the status fields added beside it.
                root("LegacyMiscData") = miscDataText
            End Try
        End If

        Dim gameStatusText As String = "game in progress"
        Dim gameWinnerID As Integer = 0
        Dim gameEndState As Integer = Pbem3GameEndType.None

        ' Without gameOver the text stays game in progress, the winner 0 and the end state None,
        ' whatever endType says.
        If gameOver Then

            gameEndState = endType

            Select Case endType

                Case Pbem3GameEndType.Victory
                    gameWinnerID = winnerUserID
                    gameStatusText = "victory by " & GetPlayerNameByUserID(Inst, winnerUserID)

                ' Resignation names the player in finishedByUserID, which the upload passes as our
                ' own user ID, while GameWinnerID still holds winnerUserID.
                Case Pbem3GameEndType.Resignation
                    gameWinnerID = winnerUserID
                    gameStatusText = "resignation by " & GetPlayerNameByUserID(Inst, finishedByUserID)

                Case Pbem3GameEndType.Draw
                    gameWinnerID = 0
                    gameStatusText = "draw"

                Case Else
                    gameWinnerID = 0
                    gameStatusText = "game over"

            End Select

        End If

        root("GameStatusText") = gameStatusText
        root("GameWinnerID") = gameWinnerID
        root("GameEndState") = gameEndState
        root("GameRound") = gameRound
        root("GameTurn") = gameTurn
        root("GameLastRound") = gameLastRound
        root("MiscDataVersion") = PBEM_MISC_DATA_VERSION
        ' Example: a stored BaseScenarioNr of 5 with argument 0 keeps 5, and argument 7 replaces
        ' it. A stored value that is not an integer string resets to 0, because TryParse writes 0
        ' on failure.
        If baseScenarioNr <= 0 AndAlso root("BaseScenarioNr") IsNot Nothing Then
            ' Do not reset it to 0 if root does not provide it.
            Integer.TryParse(root("BaseScenarioNr").ToString, baseScenarioNr)
        End If
        root("BaseScenarioNr") = baseScenarioNr

        ' Compact JSON, which the upload code then base64-encodes as UTF-8.
        Return root.ToString(Newtonsoft.Json.Formatting.None)

    End Function

    ''' <summary>
    ''' Prefers the player's non-blank Username from the instance. Otherwise it returns UserID n for
    ''' a positive ID, and unknown for 0 or below.
    ''' </summary>
    Private Function GetPlayerNameByUserID(Inst As Pbem3InstanceClass, userID As Integer) As String

        If Inst IsNot Nothing AndAlso Inst.Players IsNot Nothing Then

            For Each p As Pbem3InstancePlayerClass In Inst.Players

                If p.UserID = userID AndAlso Not String.IsNullOrWhiteSpace(p.Username) Then
                    Return p.Username
                End If

            Next

        End If

        If userID > 0 Then
            Return "UserID " & userID.ToString
        End If

        Return "unknown"

    End Function

    ''' <summary>
    ''' Finds our own entry by VAR_userId. Returns Nothing when we are not logged in (ID 0 or below)
    ''' or are not in the instance.
    ''' </summary>
    Private Function GetMyPlayerInInstance(inst As Pbem3InstanceClass) As Pbem3InstancePlayerClass

        If inst Is Nothing Then
            Return Nothing
        End If

        If inst.Players Is Nothing Then
            Return Nothing
        End If

        If VAR_userId <= 0 Then
            Return Nothing
        End If

        For Each p As Pbem3InstancePlayerClass In inst.Players
            If p.UserID = VAR_userId Then
                Return p
            End If
        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' First player on the given side in list order, or Nothing.
    ''' </summary>
    Private Function GetPlayerBySideNum(inst As Pbem3InstanceClass, sideNum As Integer) As Pbem3InstancePlayerClass

        If inst Is Nothing Then
            Return Nothing
        End If

        If inst.Players Is Nothing Then
            Return Nothing
        End If

        For Each p As Pbem3InstancePlayerClass In inst.Players
            If p.SideNum = sideNum Then
                Return p
            End If
        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' Returns the first player whose UserID differs from myUserId, in list order. With more than
    ''' two players this is not necessarily the next player.
    ''' </summary>
    Private Function GetOtherPlayerInInstance(inst As Pbem3InstanceClass, myUserId As Integer) As Pbem3InstancePlayerClass

        If inst Is Nothing Then
            Return Nothing
        End If

        If inst.Players Is Nothing Then
            Return Nothing
        End If

        For Each p As Pbem3InstancePlayerClass In inst.Players
            If p.UserID <> myUserId Then
                Return p
            End If
        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' Builds the PlayerPoints sent with a game-ending upload and requires exactly two players.
    ''' None gives an empty list, and Draw gives 50 to each player with no winner. Any other end
    ''' type gives 100 and IsWinning to the player matching winnerUserID and 0 to the other.
    ''' </summary>
    Private Function BuildPlayerPointsForTwoPlayerGame(inst As Pbem3InstanceClass, endType As Pbem3GameEndType, winnerUserID As Integer) As List(Of Pbem3PlayerPointsClass)

        Dim lst As New List(Of Pbem3PlayerPointsClass)

        If inst Is Nothing Then
            Throw New Exception("Cannot build PlayerPoints: instance is Nothing.")
        End If

        If inst.Players Is Nothing OrElse inst.Players.Count <> 2 Then
            Throw New Exception("Cannot build PlayerPoints: expected exactly 2 players.")
        End If

        If endType = Pbem3GameEndType.None Then
            Return lst
        End If

        If endType = Pbem3GameEndType.Draw Then
            For Each p As Pbem3InstancePlayerClass In inst.Players
                lst.Add(New Pbem3PlayerPointsClass With {
            .UserID = p.UserID,
            .PointsPercentage = 50,
            .IsWinning = False
        })
            Next

            Return lst
        End If

        ' Victory and resignation need a positive winner. If winnerUserID matches neither player,
        ' both players get 0.
        If winnerUserID <= 0 Then
            Throw New Exception("Cannot build PlayerPoints: winnerUserID required for victory/resignation.")
        End If

        For Each p As Pbem3InstancePlayerClass In inst.Players

            Dim isWinner As Boolean = (p.UserID = winnerUserID)

            lst.Add(New Pbem3PlayerPointsClass With {
                .UserID = p.UserID,
                .PointsPercentage = If(isWinner, 100, 0),
                .IsWinning = isWinner
            })

        Next

        Return lst

    End Function

    ''' <summary>
    ''' Resigns through the normal upload: game over, end type Resignation and the opponent as
    ''' winner. BaseScenarioNr 0 is passed so a value already in the misc data is kept. The instance
    ''' must be cached and have a second player.
    ''' </summary>
    Public Sub Task_UploadInstanceFileIgougo_Resign(ByRef status As Pbem3StatusClass,
                                                   instanceId As Integer,
                                                   uploadFilePath As String,
                                                   Optional miscDataText As String = "",
                                                   Optional gameRound As Integer = 0,
                                                   Optional gameTurn As Integer = 0,
                                                   Optional gameLastRound As Integer = 0)

        Dim Inst As Pbem3InstanceClass = Get_InstanceById(instanceId)

        If Inst Is Nothing Then
            status.errorOccured = True
            status.errorString = "InstanceID not found in local instance list. Refresh running games first."
            Exit Sub
        End If

        Dim otherPlayer As Pbem3InstancePlayerClass = GetOtherPlayerInInstance(Inst, VAR_userId)

        If otherPlayer Is Nothing Then
            status.errorOccured = True
            status.errorString = "Could not find opponent for resignation."
            Exit Sub
        End If

        ' The opponent is passed as winnerUserID, while the misc text's resignation line names our
        ' own user.
        Task_UploadInstanceFileIgougo(
        status,
        instanceId,
        uploadFilePath,
        miscDataText,
        True,
        Pbem3GameEndType.Resignation,
        otherPlayer.UserID,
        gameRound,
        gameTurn,
        gameLastRound,
        0
    )

    End Sub

    ''' <summary>
    ''' A player is treated as holding the turn only when PlayingStatus is 1; every other value, and
    ''' Nothing, gives False.
    ''' </summary>
    Public Function IsPlayerAwaitingTurn(p As Pbem3InstancePlayerClass) As Boolean

        If p Is Nothing Then
            Return False
        End If

        ' Empirically: PlayingStatus = 1 means the player currently has the active file.
        If p.PlayingStatus = 1 Then
            Return True
        End If

        ' PlayingStatus = 0 from /instances/list appears to mean waiting for the other player.
        Return False

    End Function

    ''' <summary>
    ''' Text for the first player holding the turn, in the form name / SideNum n, with [YOU] added
    ''' when it is us. Returns an empty string when no player has PlayingStatus 1.
    ''' </summary>
    Public Function GetCurrentTurnPlayerText(Inst As Pbem3InstanceClass) As String

        If Inst Is Nothing Then
            Return ""
        End If

        If IsNothing(Inst.Players) Then
            Return ""
        End If

        For Each p As Pbem3InstancePlayerClass In Inst.Players

            If IsPlayerAwaitingTurn(p) Then

                Dim username As String = p.Username

                If String.IsNullOrWhiteSpace(username) Then
                    username = "unknown"
                End If

                Dim txt As String = username & " / SideNum " & p.SideNum.ToString

                ' Compares against the user ID of game.pbem3, not of this object directly.
                If Not IsNothing(game.pbem3) AndAlso p.UserID = game.pbem3.VAR_userId Then
                    txt = txt & " [YOU]"
                End If

                Return txt

            End If

        Next

        Return ""

    End Function


    ''' <summary>
    ''' True only when FinishedBy is not set, game.pbem3 has a logged-in user, and that user's own
    ''' entry has PlayingStatus 1. The first matching entry decides.
    ''' </summary>
    Public Function IsInstanceAwaitingCurrentPlayer(Inst As Pbem3InstanceClass) As Boolean

        If Inst Is Nothing Then
            Return False
        End If

        If Inst.FinishedBy > 0 Then
            Return False
        End If

        If IsNothing(game.pbem3) Then
            Return False
        End If

        If game.pbem3.VAR_userId <= 0 Then
            Return False
        End If

        If IsNothing(Inst.Players) Then
            Return False
        End If

        For Each p As Pbem3InstancePlayerClass In Inst.Players

            If p.UserID = game.pbem3.VAR_userId Then

                If p.PlayingStatus = 1 Then
                    Return True
                Else
                    Return False
                End If

            End If

        Next

        Return False

    End Function

    ''' <summary>
    ''' Linear search of the cached games by ID; the first match wins, and a missing list gives
    ''' Nothing.
    ''' </summary>
    Public Function Get_InstanceById(instanceId As Integer) As Pbem3InstanceClass

        If VAR_Instances Is Nothing Then
            Return Nothing
        End If

        For Each inst As Pbem3InstanceClass In VAR_Instances
            If inst.InstanceID = instanceId Then
                Return inst
            End If
        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' Public lookup by instance ID. Unlike GetMyPlayerInInstance it does not reject a VAR_userId
    ''' of 0.
    ''' </summary>
    Public Function Get_MyPlayerInInstance(instanceId As Integer) As Pbem3InstancePlayerClass

        Dim inst As Pbem3InstanceClass = Get_InstanceById(instanceId)

        If inst Is Nothing Then
            Return Nothing
        End If

        If inst.Players Is Nothing Then
            Return Nothing
        End If

        For Each p As Pbem3InstancePlayerClass In inst.Players
            If p.UserID = VAR_userId Then
                Return p
            End If
        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' Returns False for every instance ID.
    ''' </summary>
    Public Function Is_MyTurnInInstance(instanceId As Integer) As Boolean
        Return False

    End Function


    '============================
    '---------------------------
    ' ######## ##     ## ##    ##  ######  ######## ####  #######  ##    ## ######## ########  
    ' ##       ##     ## ###   ## ##    ##    ##     ##  ##     ## ###   ## ##       ##     ## 
    ' ##       ##     ## ####  ## ##          ##     ##  ##     ## ####  ## ##       ##     ## 
    ' ######   ##     ## ## ## ## ##          ##     ##  ##     ## ## ## ## ######   ##     ## 
    ' ##       ##     ## ##  #### ##          ##     ##  ##     ## ##  #### ##       ##     ## 
    ' ##       ##     ## ##   ### ##    ##    ##     ##  ##     ## ##   ### ##       ##     ## 
    ' ##        #######  ##    ##  ######     ##    ####  #######  ##    ## ######## ########  
    '---------------------------
    '=============================================


    Private Function GetChallengeById(challengeId As Integer) As Pbem3ChallengeClass

        ' First cached challenge with this ID, or Nothing when the list is empty or was never
        ' filled.
        If VAR_Challenges Is Nothing Then
            Return Nothing
        End If

        For Each ch As Pbem3ChallengeClass In VAR_Challenges
            If ch.ChallengeID = challengeId Then
                Return ch
            End If
        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' Scans side numbers 1 to SidesNum and returns the lowest one that no listed player occupies.
    ''' With no Players list every side is free, so side 1 is returned.
    ''' </summary>
    Private Function Get_FreeSideNumForChallenge(challengeId As Integer) As Integer

        If VAR_Challenges Is Nothing Then
            Return 0
        End If

        For Each ch As Pbem3ChallengeClass In VAR_Challenges

            If ch.ChallengeID <> challengeId Then
                Continue For
            End If

            For sideNum As Integer = 1 To ch.SidesNum

                Dim occupied As Boolean = False

                If ch.Players IsNot Nothing Then
                    For Each p As Pbem3ChallengePlayerClass In ch.Players
                        If p.SideNum = sideNum Then
                            occupied = True
                            Exit For
                        End If
                    Next
                End If

                If occupied = False Then
                    Return sideNum
                End If

            Next

        Next

        Return 0

    End Function

    ''' <summary>
    ''' Our side in a cached challenge, or 0 when the challenge, its player list or our entry is
    ''' missing.
    ''' </summary>
    Private Function GetMySideNumForChallenge(challengeId As Integer) As Integer

        If VAR_Challenges Is Nothing Then
            Return 0
        End If

        For Each ch As Pbem3ChallengeClass In VAR_Challenges

            If ch.ChallengeID <> challengeId Then
                Continue For
            End If

            If ch.Players Is Nothing Then
                Return 0
            End If

            For Each p As Pbem3ChallengePlayerClass In ch.Players
                If p.UserID = VAR_userId Then
                    Return p.SideNum
                End If
            Next

        Next

        Return 0

    End Function


    ''' <summary>
    ''' Maps one challenge player object. Every field falls back to a default, so a malformed entry
    ''' yields zeros and blanks instead of an error.
    ''' </summary>
    Private Function ParseChallengePlayer(playerObj As JObject) As Pbem3ChallengePlayerClass
        '==============

        Dim p As New Pbem3ChallengePlayerClass

        p.SideNum = JsonInt(playerObj, "SideNum", 0)
        p.UserID = JsonInt(playerObj, "UserID", 0)
        p.JoinDateTime = JsonDateOffset(playerObj, "JoinDateTime")
        p.NextPlayer = JsonBool(playerObj, "NextPlayer", False)
        p.IsChallenger = JsonBool(playerObj, "IsChallenger", False)
        p.Username = JsonString(playerObj, "Username", "")

        p.MiscDataB64 = JsonString(playerObj, "MiscDataB64", "")
        ' The decoded misc text is kept beside the base64 text, and invalid base64 decodes to an
        ' empty string.
        p.MiscDataText = TryBase64ToUtf8(p.MiscDataB64)

        p.RatingScore = JsonInt(playerObj, "RatingScore", 0)

        Return p

    End Function

    ''' <summary>
    ''' Maps one challenge object from the list reply; the JSON field Private feeds PrivateGame.
    ''' Players are added only when Players is an array, and non-object entries are skipped.
    ''' </summary>
    Private Function ParseChallenge(challengeObj As JObject) As Pbem3ChallengeClass

        Dim ch As New Pbem3ChallengeClass

        ch.ChallengeID = JsonInt(challengeObj, "ChallengeID", 0)
        ch.ParentProductID = JsonInt(challengeObj, "ParentProductID", 0)
        ch.PlayersNum = JsonInt(challengeObj, "PlayersNum", 0)
        ch.SidesNum = JsonInt(challengeObj, "SidesNum", 0)
        ch.Type = JsonInt(challengeObj, "Type", 0)

        ch.Title = JsonString(challengeObj, "Title", "")
        ch.PrivateGame = JsonBool(challengeObj, "Private", False)
        ch.Paired = JsonBool(challengeObj, "Paired", False)
        ch.RequiredProductID = JsonInt(challengeObj, "RequiredProductID", 0)

        ch.MiscDataB64 = JsonString(challengeObj, "MiscDataB64", "")
        ch.MiscDataText = TryBase64ToUtf8(ch.MiscDataB64)

        ch.Status = JsonInt(challengeObj, "Status", 0)
        ch.CreatedDateTime = JsonDateOffset(challengeObj, "CreatedDateTime")
        ch.StartDateTime = JsonDateOffset(challengeObj, "StartDateTime")
        ch.FinishDateTime = JsonDateOffset(challengeObj, "FinishDateTime")
        ch.StepMaxTime = JsonInt(challengeObj, "StepMaxTime", 0)

        ch.Quick = JsonBool(challengeObj, "Quick", False)
        ch.Ranked = JsonBool(challengeObj, "Ranked", False)
        ch.PBEMVersion = JsonInt(challengeObj, "PBEMVersion", 0)
        ch.NextTransactionUID = JsonString(challengeObj, "NextTransactionUID", "")

        Dim playersToken As JToken = challengeObj("Players")

        If playersToken IsNot Nothing AndAlso playersToken.Type = JTokenType.Array Then
            Dim arr As JArray = CType(playersToken, JArray)

            For Each token In arr
                If token.Type = JTokenType.Object Then
                    ch.Players.Add(ParseChallengePlayer(CType(token, JObject)))
                End If
            Next
        End If

        Return ch

    End Function

    ''' <summary>
    ''' Maps the Tournament sub-object. Nothing gives an empty tournament, and Round is read only
    ''' when it is an object.
    ''' </summary>
    Private Function ParseTournament(tournamentObj As JObject) As Pbem3TournamentClass

        Dim t As New Pbem3TournamentClass

        If tournamentObj Is Nothing Then
            Return t
        End If

        t.TournamentID = JsonInt(tournamentObj, "TournamentID", 0)
        t.Title = JsonString(tournamentObj, "Title", "")

        Dim roundToken As JToken = tournamentObj("Round")

        If roundToken IsNot Nothing AndAlso roundToken.Type = JTokenType.Object Then
            Dim roundObj As JObject = CType(roundToken, JObject)
            t.Round.RoundNum = JsonInt(roundObj, "RoundNum", 0)
            t.Round.RoundExpirationDateTime = JsonDateOffset(roundObj, "RoundExpirationDateTime")
        End If

        Return t

    End Function

    ''' <summary>
    ''' Maps one game player. RawJson keeps the compact source JSON so fields not mapped here stay
    ''' available.
    ''' </summary>
    Private Function ParseInstancePlayer(playerObj As JObject) As Pbem3InstancePlayerClass

        Dim p As New Pbem3InstancePlayerClass

        p.SideNum = JsonInt(playerObj, "SideNum", 0)
        p.UserID = JsonInt(playerObj, "UserID", 0)
        p.Status = JsonInt(playerObj, "Status", 0)
        p.LastPlayDateTime = JsonDateOffset(playerObj, "LastPlayDateTime")
        p.PlayingStatus = JsonInt(playerObj, "PlayingStatus", 0)
        p.Username = JsonString(playerObj, "Username", "")
        p.InstanceViewed = JsonBool(playerObj, "InstanceViewed", False)

        p.MiscDataB64 = JsonString(playerObj, "MiscDataB64", "")
        p.MiscDataText = TryBase64ToUtf8(p.MiscDataB64)

        p.RatingScore = JsonInt(playerObj, "RatingScore", 0)
        p.InitialRatingScore = JsonInt(playerObj, "InitialRatingScore", 0)

        p.RawJson = playerObj.ToString(Newtonsoft.Json.Formatting.None)

        Return p

    End Function

    ''' <summary>
    ''' Maps one UsersActions entry, again keeping its compact JSON.
    ''' </summary>
    Private Function ParseUserAction(actionObj As JObject) As Pbem3UserActionClass

        Dim act As New Pbem3UserActionClass

        act.UserID = JsonInt(actionObj, "UserID", 0)
        act.StepNum = JsonInt(actionObj, "StepNum", 0)
        act.Action = JsonInt(actionObj, "Action", 0)
        act.ItemDateTime = JsonDateOffset(actionObj, "ItemDateTime")
        act.RawJson = actionObj.ToString(Newtonsoft.Json.Formatting.None)

        Return act

    End Function

    ''' <summary>
    ''' Maps one rating row; Nothing gives an empty rating.
    ''' </summary>
    Private Function ParseEloRating(ratingObj As JObject) As Pbem3EloRatingClass

        Dim r As New Pbem3EloRatingClass

        If ratingObj Is Nothing Then Return r

        r.UserID = JsonInt(ratingObj, "UserID", 0)
        r.Username = JsonString(ratingObj, "Username", "")
        r.LastChangeDateTime = JsonDateOffset(ratingObj, "LastChangeDateTime")
        r.Rating = JsonInt(ratingObj, "Rating", 0)
        r.GameID = JsonInt(ratingObj, "GameID", 0)
        r.RawJson = ratingObj.ToString(Newtonsoft.Json.Formatting.None)

        Return r

    End Function

    ''' <summary>
    ''' Maps one game from the instances list, including its optional Tournament, Players and
    ''' UsersActions. Scalar fields use the tolerant Json readers, so a missing FinishedBy reads as
    ''' 0 and a missing FinishDateTime as MinValue. Those are the values the rest of the class
    ''' treats as an unfinished game.
    ''' </summary>
    Private Function ParseInstance(instanceObj As JObject) As Pbem3InstanceClass

        Dim inst As New Pbem3InstanceClass

        inst.ChallengeID = JsonInt(instanceObj, "ChallengeID", 0)
        inst.InstanceID = JsonInt(instanceObj, "InstanceID", 0)

        Dim tournamentToken As JToken = instanceObj("Tournament")

        ' Tournament is replaced only when the reply carries an object; otherwise the new instance
        ' keeps whatever its constructor set.
        If tournamentToken IsNot Nothing AndAlso tournamentToken.Type = JTokenType.Object Then
            inst.Tournament = ParseTournament(CType(tournamentToken, JObject))
        End If

        inst.ParentProductID = JsonInt(instanceObj, "ParentProductID", 0)
        inst.SidesNum = JsonInt(instanceObj, "SidesNum", 0)
        inst.Type = JsonInt(instanceObj, "Type", 0)
        inst.Title = JsonString(instanceObj, "Title", "")
        inst.StepNum = JsonInt(instanceObj, "StepNum", 0)
        inst.Paired = JsonBool(instanceObj, "Paired", False)
        inst.RequiredProductID = JsonInt(instanceObj, "RequiredProductID", 0)

        inst.MiscDataB64 = JsonString(instanceObj, "MiscDataB64", "")
        inst.MiscDataText = TryBase64ToUtf8(inst.MiscDataB64)

        inst.Status = JsonInt(instanceObj, "Status", 0)
        inst.CreatedDateTime = JsonDateOffset(instanceObj, "CreatedDateTime")
        inst.StartDateTime = JsonDateOffset(instanceObj, "StartDateTime")
        inst.FinishDateTime = JsonDateOffset(instanceObj, "FinishDateTime")
        inst.LastPlayDateTime = JsonDateOffset(instanceObj, "LastPlayDateTime")
        inst.StepMaxTime = JsonInt(instanceObj, "StepMaxTime", 0)
        inst.StepTimeoutDateTime = JsonDateOffset(instanceObj, "StepTimeoutDateTime")
        inst.NextTransactionUID = JsonString(instanceObj, "NextTransactionUID", "")
        inst.PBEMVersion = JsonInt(instanceObj, "PBEMVersion", 0)
        inst.Ranked = JsonBool(instanceObj, "Ranked", False)
        inst.FinishedBy = JsonInt(instanceObj, "FinishedBy", 0)

        inst.RawJson = instanceObj.ToString(Newtonsoft.Json.Formatting.None)

        Dim playersToken As JToken = instanceObj("Players")

        If playersToken IsNot Nothing AndAlso playersToken.Type = JTokenType.Array Then

            Dim arr As JArray = CType(playersToken, JArray)

            For Each token In arr
                If token.Type = JTokenType.Object Then
                    inst.Players.Add(ParseInstancePlayer(CType(token, JObject)))
                End If
            Next

        End If

        Dim actionsToken As JToken = instanceObj("UsersActions")

        If actionsToken IsNot Nothing AndAlso actionsToken.Type = JTokenType.Array Then

            Dim arr As JArray = CType(actionsToken, JArray)

            For Each token In arr
                If token.Type = JTokenType.Object Then
                    inst.UsersActions.Add(ParseUserAction(CType(token, JObject)))
                End If
            Next

        End If

        Return inst

    End Function

    ''' <summary>
    ''' Blocks on the async list call. Any exception, a timeout included, becomes Nothing without
    ''' setting lastExceptionText.
    ''' </summary>
    Private Function ListChallenges() As String

        Try
            Return ListChallengesAsync().GetAwaiter().GetResult()
        Catch ex As TimeoutException
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Same silent pattern for the game list.
    ''' </summary>
    Private Function ListInstances() As String

        Try
            Return ListInstancesAsync().GetAwaiter().GetResult()
        Catch ex As TimeoutException
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    '----------------------------
    '=====================================================
    'Exact Error Codes as documented by Slitherine
    '=====================================================
    'Returns 900 if connection dropped.

    Public Function GetExactErrorString(err As Integer) As String 'Night build - asking Slitherine for update of the list.

        ' Maps a server error code to display text with the code in brackets. Codes not listed,
        ' such as 55, end up as Unknown Error [55]. ParsePbemRootOrThrow calls this when a reply
        ' carries a non-zero ErrorCode.
        Dim str As String = ""

        If err = 900 Then str = "Lost connection with server."

        If err = -1 Then str = "Unknown Error [-1]"
        If err = 0 Then str = "OK [0]"
        If err = 1 Then str = "Not enough data. [1]"
        If err = 2 Then str = "Serial is in black list. [2]"
        If err = 3 Then str = "Serial does not exist. [3]"
        If err = 4 Then str = "Serial is already registered. [4]"
        If err = 5 Then str = "Serial is not registered. [5]"
        If err = 6 Then str = "User not logged in. [6]"
        If err = 7 Then str = "Login already exists. [7]"
        If err = 8 Then str = "Login is not correct. [8]"
        If err = 9 Then str = "Login is inactive. [9]"
        If err = 10 Then str = "Wrong credentials. [10]"
        If err = 11 Then str = "User has more than 1 serial. [11]"
        If err = 12 Then str = "Email already exists. [12]"
        If err = 13 Then str = "Email is not correct. [13]"
        If err = 14 Then str = "Input text length is too short. [14]"
        If err = 15 Then str = "Generic Error. [15]"

        If err = 20 Then str = "Game is undefined. [20]"
        If err = 21 Then str = "Game does not exist. [21]"
        If err = 22 Then str = "Serials are not enabled for this game. [22]" 'Why are these not enabled?
        If err = 23 Then str = "Wrong Turn. [23]"
        If err = 24 Then str = "IP address locked out. [24]"
        If err = 25 Then str = "Too many challenges issued. [25]" 'Currently set limit: 100
        If err = 26 Then str = "Too many challenges accepted today. [26]" 'Currently set limit: 100
        If err = 27 Then str = "Too many total challenges in progress. [27]" 'Currently set limit: 100
        If err = 28 Then str = "Challenge already accepted. [28]"
        If err = 29 Then str = "You are not in this challenge. [29]"
        If err = 30 Then str = "Challenge already finished. [30]"
        If err = 31 Then str = "Challenge not set as abandoned yet. [31]"
        If err = 32 Then str = "Challenge not finished. [32]"
        If err = 33 Then str = "Email not sent. [33]"
        If err = 34 Then str = "Invalid Password. [34]"
        If err = 35 Then str = "Input text length is too long. [35]"

        If err = 36 Then str = "File size mismatch. [36]" 'Is this the only one or were there several 36 errors?
        If err = 37 Then str = "Corrupted cookie. [37]"
        If err = 38 Then str = "Server could not write file. [38]"
        If err = 39 Then str = "File size limit exceeded. [39]"
        If err = 40 Then str = "User disk space limit exceeded. [40]"
        If err = 41 Then str = "CRC32 check failed. [41]"
        If err = 42 Then str = "CRC32 check failed while writing into the server. [42]"
        If err = 43 Then str = "Server could not write file. [43]"
        If err = 44 Then str = "CRC32 check failed while writing into the server. [44]"

        If err = 45 Then str = "Message not allowed. [45]"
        If err = 46 Then str = "Missing Authentication cookie. [46]"
        If err = 47 Then str = "Maximum custom parameters registered. [47]"
        If err = 48 Then str = "Error in internal array/object. [48]"
        If err = 49 Then str = "Maximum player number exceeded. [49]"
        If err = 50 Then str = "Wrong side. [50]"
        If err = 51 Then str = "Locked instance. [51]"
        If err = 52 Then str = "Scores not sent. [52]"
        If err = 53 Then str = "Data not found. [53]"
        If err = 54 Then str = "Data not valid. [54]"

        If err = 56 Then str = "MiscData size limit exceeded. [56]"
        If err = 57 Then str = "PBEM not enabled for this product. [57]"
        If err = 58 Then str = "Challenge already started. [58]"
        If err = 59 Then str = "You must have a Slitherine account to join the tournament. [59]"

        If str.Length < 1 Then str = "Unknown Error [" & err.ToString & "]"

        Return str

    End Function

    ' HELPER FUNCTIONS:
    Private Function ParsePbemRootOrThrow(json As String) As JObject

        ' Parses a reply and enforces the common envelope: a Message object whose ErrorCode must
        ' be 0. The code and comment are recorded in the VAR_LastPBEM fields, and a readable
        ' exception is thrown otherwise. Callers check Result themselves afterwards.
        If String.IsNullOrWhiteSpace(json) Then
            Throw New Exception("Empty PBEM response.")
        End If

        Dim root As JObject = JObject.Parse(json)

        ' TryCast gives Nothing when Message is missing or not an object, and both cases are
        ' rejected.
        Dim msg As JObject = TryCast(root("Message"), JObject)

        If msg Is Nothing Then
            Throw New Exception("PBEM response missing Message object: " & json)
        End If

        ' A missing or null ErrorCode becomes -999, which counts as an error.
        Dim errorCode As Integer = msg.Value(Of Integer?)("ErrorCode").GetValueOrDefault(-999)
        VAR_LastPBEMErrorCode = errorCode
        VAR_LastPBEMErrorComment = ""

        If errorCode <> 0 Then

            Dim errorComment As String = msg.Value(Of String)("ErrorComment")
            Dim debugMessage As String = msg.Value(Of String)("DebugMessage")

            If String.IsNullOrWhiteSpace(errorComment) Then
                errorComment = "PBEM error"
            End If

            ' Example: code 34 with the comment bad pw gives error #34 [Invalid Password. [34]]:
            ' bad pw, followed by / Debug: and the text when a debug message is present.
            errorComment = "error #" & errorCode.ToString & " [" & GetExactErrorString(errorCode) & "]: " & errorComment

            If Not String.IsNullOrWhiteSpace(debugMessage) Then
                errorComment = errorComment & " / Debug: " & debugMessage
            End If

            VAR_LastPBEMErrorComment = errorComment

            Throw New Exception(errorComment)

        End If

        Return root

    End Function

    ''' <summary>
    ''' Chooses chunked upload when it is forced, or when the file is larger than
    ''' VAR_StraightUploadMaxBytes. A blank path or a missing file returns False.
    ''' </summary>
    Private Function ShouldUseChunkUpload(uploadFilePath As String) As Boolean

        If VAR_ForceChunkUpload Then
            Return True
        End If

        If String.IsNullOrWhiteSpace(uploadFilePath) Then
            Return False
        End If

        If IO.File.Exists(uploadFilePath) = False Then
            Return False
        End If

        Dim fi As New IO.FileInfo(uploadFilePath)

        If fi.Length > VAR_StraightUploadMaxBytes Then
            ' Currently allows files of 7.0-8.0 Mb to be uploaded. Need chunks to go higher.

            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Reads chunk chunkNum of the file and returns it as base64. The last chunk may be shorter
    ''' than chunkSizeBytes, and a chunk starting at or past the end of the file throws.
    ''' </summary>
    Private Function ReadFileChunkBase64(filePath As String, chunkNum As Integer, chunkSizeBytes As Integer) As String

        If String.IsNullOrWhiteSpace(filePath) Then
            Throw New Exception("Chunk upload file path is empty.")
        End If

        If IO.File.Exists(filePath) = False Then
            Throw New Exception("Chunk upload file does not exist: " & filePath)
        End If

        If chunkNum < 0 Then
            Throw New Exception("Invalid ChunkNum: " & chunkNum.ToString)
        End If

        If chunkSizeBytes <= 0 Then
            Throw New Exception("Invalid chunk size.")
        End If

        Dim chunkBytes() As Byte
        Dim bytesToRead As Integer

        ' Widened to Long before multiplying: chunk 5000 at 524,288 bytes starts at 2,621,440,000,
        ' past Integer.MaxValue.
        Dim offset As Long = CLng(chunkNum) * chunkSizeBytes
        Dim fi As New IO.FileInfo(filePath)

        If offset >= fi.Length Then
            Throw New Exception("Chunk offset beyond file size. ChunkNum=" & chunkNum.ToString)
        End If

        Dim remaining As Long = fi.Length - offset
        ' Example: in a 1,300,000-byte file, chunk 2 of size 524,288 starts at 1,048,576 and reads
        ' the smaller of 524,288 and 251,424, so 251,424 bytes.
        bytesToRead = CInt(Math.Min(CLng(chunkSizeBytes), remaining))
        ReDim chunkBytes(bytesToRead - 1)

        ' FileShare.Read lets other readers keep the file open during this read.
        Using fs As New IO.FileStream(filePath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)

            fs.Seek(offset, IO.SeekOrigin.Begin)

            Dim totalRead As Integer = 0

            ' Stream.Read may return fewer bytes than asked for, so this loops until the chunk is
            ' full or the stream ends.
            While totalRead < bytesToRead
                Dim readNow As Integer = fs.Read(chunkBytes, totalRead, bytesToRead - totalRead)

                If readNow <= 0 Then
                    Exit While
                End If

                totalRead += readNow
            End While

            ' A short read, such as from a file truncated after its size was taken, throws instead
            ' of sending a partial chunk.
            If totalRead <> bytesToRead Then
                Throw New Exception("Could not read complete chunk. Expected " & bytesToRead.ToString & " bytes, got " & totalRead.ToString & " bytes.")
            End If

        End Using

        Return Convert.ToBase64String(chunkBytes)

    End Function

    ''' <summary>
    ''' Whole-file base64 with a 7 MiB ceiling (7,340,032 bytes), the same figure as the default
    ''' straight-upload threshold.
    ''' </summary>
    Private Function UploadFileToBase64(filePath As String) As String

        If String.IsNullOrWhiteSpace(filePath) Then
            Throw New Exception("Upload file path is empty.")
        End If

        If IO.File.Exists(filePath) = False Then
            Throw New Exception("Upload file does not exist: " & filePath)
        End If

        Dim scenarioBytes() As Byte = IO.File.ReadAllBytes(filePath)

        If scenarioBytes.Length > (7 * 1024 * 1024) Then

            ' Currently allows files of 7.0-8.0 Mb to be uploaded. Need chunks to go higher.

            Throw New Exception("Upload file is too large for straight PBEM3 upload: " & scenarioBytes.Length.ToString & " bytes. Chunk upload required.")
        End If

        Return Convert.ToBase64String(scenarioBytes)

    End Function

    ''' <summary>
    ''' Whole-file base64 for the straight upload and for challenge creation. It throws above 8 MiB
    ''' (8,388,608 bytes), a limit straight uploads stay under while VAR_StraightUploadMaxBytes is
    ''' lower.
    ''' </summary>
    Private Function FileToBase64(filePath As String) As String

        If String.IsNullOrWhiteSpace(filePath) Then
            Throw New Exception("Scenario file path is empty.")
        End If

        If IO.File.Exists(filePath) = False Then
            Throw New Exception("Scenario file does not exist: " & filePath)
        End If

        Dim scenarioBytes() As Byte = IO.File.ReadAllBytes(filePath)

        If scenarioBytes.Length > (8 * 1024 * 1024) Then
            ' Valid file size range, up to 8 Mb, as reported by PBEM++ support
            Throw New Exception("Scenario file too large for safe normal upload: " & scenarioBytes.Length.ToString & " bytes.")
        End If

        Return Convert.ToBase64String(scenarioBytes)

    End Function

    ''' <summary>
    ''' Decodes base64 to bytes and writes them, replacing any existing file, and creates a missing
    ''' folder first. Invalid base64 throws FormatException.
    ''' </summary>
    Private Sub Base64ToFile(b64 As String, outputFilePath As String)

        If String.IsNullOrWhiteSpace(b64) Then
            Throw New Exception("FileB64 is empty.")
        End If

        If String.IsNullOrWhiteSpace(outputFilePath) Then
            Throw New Exception("Output file path is empty.")
        End If

        ' For a bare file name GetDirectoryName returns an empty string, and the file is written
        ' relative to the current directory.
        Dim dirPath As String = IO.Path.GetDirectoryName(outputFilePath)

        If Not String.IsNullOrWhiteSpace(dirPath) AndAlso IO.Directory.Exists(dirPath) = False Then
            IO.Directory.CreateDirectory(dirPath)
        End If

        Dim bytes() As Byte = Convert.FromBase64String(b64)

        IO.File.WriteAllBytes(outputFilePath, bytes)

    End Sub

    ''' <summary>
    ''' Reads a field as text and returns the default when the object or field is missing or JSON
    ''' null. Other tokens come back in JToken.ToString form; a number 12, for example, comes back
    ''' as 12.
    ''' </summary>
    Private Function JsonString(obj As JObject, fieldName As String, Optional defaultValue As String = "") As String

        If obj Is Nothing Then
            Return defaultValue
        End If

        Dim t As JToken = obj(fieldName)

        If t Is Nothing OrElse t.Type = JTokenType.Null Then
            Return defaultValue
        End If

        Return t.ToString

    End Function

    ''' <summary>
    ''' Reads a field as an Integer by parsing its text form, so both the number 12 and the string
    ''' 12 give 12. A fraction such as 1.5, plain text, or a value outside Integer range gives the
    ''' default.
    ''' </summary>
    Private Function JsonInt(obj As JObject, fieldName As String, Optional defaultValue As Integer = 0) As Integer

        If obj Is Nothing Then
            Return defaultValue
        End If

        Dim t As JToken = obj(fieldName)

        If t Is Nothing OrElse t.Type = JTokenType.Null Then
            Return defaultValue
        End If

        Dim i As Integer = defaultValue

        If Integer.TryParse(t.ToString, i) = True Then
            Return i
        End If

        Return defaultValue

    End Function

    ''' <summary>
    ''' Parses the text form with Boolean.TryParse. JSON true renders as True and parses, as does
    ''' the string false, while a number such as 1 gives the default.
    ''' </summary>
    Private Function JsonBool(obj As JObject, fieldName As String, Optional defaultValue As Boolean = False) As Boolean

        If obj Is Nothing Then
            Return defaultValue
        End If

        Dim t As JToken = obj(fieldName)

        If t Is Nothing OrElse t.Type = JTokenType.Null Then
            Return defaultValue
        End If

        Dim b As Boolean = defaultValue

        If Boolean.TryParse(t.ToString, b) = True Then
            Return b
        End If

        Return defaultValue

    End Function

    ''' <summary>
    ''' Missing, null or unparseable dates give DateTimeOffset.MinValue, which the rest of the class
    ''' treats as not set. Parsing uses the current culture.
    ''' </summary>
    Private Function JsonDateOffset(obj As JObject, fieldName As String) As DateTimeOffset

        If obj Is Nothing Then
            Return DateTimeOffset.MinValue
        End If

        Dim t As JToken = obj(fieldName)

        If t Is Nothing OrElse t.Type = JTokenType.Null Then
            Return DateTimeOffset.MinValue
        End If

        Dim dt As DateTimeOffset = DateTimeOffset.MinValue

        If DateTimeOffset.TryParse(t.ToString, dt) = True Then
            Return dt
        End If

        Return DateTimeOffset.MinValue

    End Function

    ''' <summary>
    ''' Decodes base64 to UTF-8 text. Blank or invalid input returns an empty string, so callers
    ''' cannot tell absent data from undecodable data.
    ''' </summary>
    Private Function TryBase64ToUtf8(b64 As String) As String

        If String.IsNullOrWhiteSpace(b64) Then
            Return ""
        End If

        Try
            Dim bytes() As Byte = Convert.FromBase64String(b64)
            Return System.Text.Encoding.UTF8.GetString(bytes)
        Catch
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' The recording wrappers share one pattern. They clear lastExceptionText and block on the
    ''' async call with GetAwaiter().GetResult(), which rethrows the exception without wrapping it.
    ''' Any exception then becomes Nothing plus a cleaned message.
    ''' </summary>
    Private Function ListPublicServerMessages() As String

        Try
            lastExceptionText = ""
            Return ListPublicServerMessagesAsync().GetAwaiter().GetResult()
        Catch ex As TimeoutException
            lastExceptionText = "Timeout: " & ex.Message
            Return Nothing
        Catch ex As Exception
            lastExceptionText = SafeExceptionForLog(ex, "PBEM3", lastUrlCalled)
            Return Nothing
        End Try

    End Function

    Private Function ListPrivateServerMessages() As String

        Try
            lastExceptionText = ""
            Return ListPrivateServerMessagesAsync().GetAwaiter().GetResult()
        Catch ex As TimeoutException
            lastExceptionText = "Timeout: " & ex.Message
            Return Nothing
        Catch ex As Exception
            lastExceptionText = SafeExceptionForLog(ex, "PBEM3", lastUrlCalled)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Recording wrapper for registration.
    ''' </summary>
    Private Function RegisterUser(loginName As String, loginPassword As String, email As String) As String

        Try
            lastExceptionText = ""
            Return RegisterUserAsync(loginName, loginPassword, email).GetAwaiter().GetResult()
        Catch ex As TimeoutException
            lastExceptionText = "Timeout: " & ex.Message
            Return Nothing
        Catch ex As Exception
            lastExceptionText = SafeExceptionForLog(ex, "PBEM3", lastUrlCalled)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns Nothing on any exception without recording lastExceptionText.
    ''' </summary>
    Private Function DownloadInstanceFileIgougo(instanceId As Integer, stepNum As Integer) As String

        Try
            Return DownloadInstanceFileIgougoAsync(instanceId, stepNum).GetAwaiter().GetResult()
        Catch ex As TimeoutException
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    Private Function ListEloRatings() As String

        Try
            lastExceptionText = ""
            Return ListEloRatingsAsync().GetAwaiter().GetResult()
        Catch ex As TimeoutException
            lastExceptionText = "Timeout: " & ex.Message
            Return Nothing
        Catch ex As Exception
            lastExceptionText = SafeExceptionForLog(ex, "PBEM3", lastUrlCalled)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Same silent pattern: every exception becomes Nothing, and the task reports only that nothing
    ''' was returned.
    ''' </summary>
    Private Function AcceptChallenge(challengeId As Integer, sideNum As Integer, password As String, nextTransactionUid As String) As String

        Try
            Return AcceptChallengeAsync(challengeId, sideNum, password, nextTransactionUid).GetAwaiter().GetResult()
        Catch ex As TimeoutException
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    'Inherited Function, unchanged.
    Private Function GetDomains() As String

        ' Silent wrapper for the domain list read by Task_Check_FQDN.
        Try
            Return GetDomainsAsync().GetAwaiter().GetResult()
        Catch ex As TimeoutException
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    Private Function SetServerMessageViewed(messageId As Integer, viewed As Boolean) As String

        Try
            lastExceptionText = ""
            Return SetServerMessageViewedAsync(messageId, viewed).GetAwaiter().GetResult()
        Catch ex As TimeoutException
            lastExceptionText = "Timeout: " & ex.Message
            Return Nothing
        Catch ex As Exception
            lastExceptionText = SafeExceptionForLog(ex, "PBEM3", lastUrlCalled)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Wrapper for the straight upload. Because FileToBase64 runs inside the async call, a missing
    ''' or oversized file also surfaces here as Nothing, with its message in lastExceptionText.
    ''' </summary>
    Private Function UploadInstanceFileIgougo(instanceId As Integer,
                                          stepNum As Integer,
                                          uploadFilePath As String,
                                          miscDataText As String,
                                          nextTransactionUid As String,
                                          thisSideNum As Integer,
                                          nextUserId As Integer,
                                          nextSideNum As Integer,
                                          gameOver As Boolean,
                                          playerPoints As List(Of Pbem3PlayerPointsClass),
                                          skipEloRatingCalculations As Boolean) As String

        Try
            lastExceptionText = ""
            Return UploadInstanceFileIgougoAsync(
            instanceId,
            stepNum,
            uploadFilePath,
            miscDataText,
            nextTransactionUid,
            thisSideNum,
            nextUserId,
            nextSideNum,
            gameOver,
            playerPoints,
            skipEloRatingCalculations
        ).GetAwaiter().GetResult()

        Catch ex As TimeoutException
            lastExceptionText = "Timeout: " & ex.Message
            Return Nothing

        Catch ex As Exception
            lastExceptionText = SafeExceptionForLog(ex, "PBEM3", lastUrlCalled)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Wrapper for one chunk. A read error from ReadFileChunkBase64 ends up in lastExceptionText
    ''' the same way.
    ''' </summary>
    Private Function UploadInstanceFileIgougoChunk(instanceId As Integer,
                                               stepNum As Integer,
                                               uploadFilePath As String,
                                               miscDataB64 As String,
                                               nextTransactionUid As String,
                                               thisSideNum As Integer,
                                               nextUserId As Integer,
                                               nextSideNum As Integer,
                                               gameOver As Boolean,
                                               playerPoints As List(Of Pbem3PlayerPointsClass),
                                               skipEloRatingCalculations As Boolean,
                                               chunkNum As Integer,
                                               chunksTotal As Integer,
                                               chunkSizeBytes As Integer) As String

        Try
            lastExceptionText = ""
            Return UploadInstanceFileIgougoChunkAsync(
            instanceId,
            stepNum,
            uploadFilePath,
            miscDataB64,
            nextTransactionUid,
            thisSideNum,
            nextUserId,
            nextSideNum,
            gameOver,
            playerPoints,
            skipEloRatingCalculations,
            chunkNum,
            chunksTotal,
            chunkSizeBytes
        ).GetAwaiter().GetResult()

        Catch ex As TimeoutException
            lastExceptionText = "Timeout: " & ex.Message
            Return Nothing

        Catch ex As Exception
            lastExceptionText = SafeExceptionForLog(ex, "PBEM3", lastUrlCalled)
            Return Nothing

        End Try

    End Function

    '---------------------------
    '' Inherited Functions, unchanged.
    ' At some point, we might want to convert these functions into a similar style as used by the functions used afterwards from now.

    Private Function Authenticate(serialNumber As String) As String
        '==============
        Try
            ' Blocks on the serial authentication; failures become Nothing without any recorded
            ' exception text.
            Return AuthenticateAsync(serialNumber).GetAwaiter().GetResult()
        Catch ex As TimeoutException
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    '---------------------------

    Private Function Login(userName As String, password As String, serialNumber As String) As String
        '==============
        Try
            ' Same for login; Task_Login then reports only that nothing was returned.
            Return LoginAsync(userName, password, serialNumber).GetAwaiter().GetResult()
        Catch ex As TimeoutException
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    '=============================
    '------------------------------

    Private Function CreateChallenge(scenarioFilePath As String, challengeTitle As String, miscText As String, challengerSideNum As Integer, ranked As Boolean, challengePassword As String) As String

        Try
            Return CreateChallengeAsync(scenarioFilePath, challengeTitle, miscText, challengerSideNum, ranked, challengePassword).GetAwaiter().GetResult()
        Catch ex As TimeoutException
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    Private Function LeaveChallenge(challengeId As Integer, sideNum As Integer) As String

        Try
            Return LeaveChallengeAsync(challengeId, sideNum).GetAwaiter().GetResult()
        Catch ex As TimeoutException
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Recording wrapper for leaving a running game.
    ''' </summary>
    Private Function LeaveInstanceIgougo(instanceId As Integer, thisSideNum As Integer, nextUserId As Integer, nextSideNum As Integer, skipNotification As Boolean) As String

        Try
            lastExceptionText = ""
            Return LeaveInstanceIgougoAsync(instanceId, thisSideNum, nextUserId, nextSideNum, skipNotification).GetAwaiter().GetResult()

        Catch ex As TimeoutException
            lastExceptionText = "Timeout: " & ex.Message
            Return Nothing
        Catch ex As Exception
            lastExceptionText = SafeExceptionForLog(ex, "PBEM3", lastUrlCalled)
            Return Nothing

        End Try

    End Function

#End Region

#Region "Internet and HTTP"

    '############################
    '---------------------------
    ' ##     ## ######## ######## ########  
    ' ##     ##    ##    ##       ##     ## 
    ' ##     ##    ##    ##       ##     ## 
    ' #########    ##    ######   ########  
    ' ##     ##    ##    ##       ##        
    ' ##     ##    ##    ##       ##        
    ' ##     ##    ##    ######## ##        
    '---------------------------
    '=============================================

    '############################
    ' /ws/user/serial/SetMessageViewed
    ' GET
    ' Application/json
    ' REQ: MessageID,Viewed
    ' RET: Result object (null)
    Private Async Function SetServerMessageViewedAsync(messageId As Integer, viewed As Boolean) As Task(Of String)

        ' Example: marking message 17 as viewed gives message/set/viewed/request/17/true. IIf
        ' returns Object, which the concatenation turns back into text.
        Dim url As String = "message/set/viewed/request/" & messageId.ToString & "/" & IIf(viewed, "true", "false")

        Return Await GetJsonStringAsync(url)

    End Function

    '############################
    Private Async Function RegisterUserAsync(loginName As String, loginPassword As String, email As String) As Task(Of String)

        ' JsonConvert.ToString quotes and escapes each value, so quotes or backslashes in the
        ' name, password or email keep the JSON valid. The newsletter opt-in is sent as false
        ' every time.
        Dim payload As String =
        "{""Email"":" & JsonConvert.ToString(email) & "," &
        """LoginName"":" & JsonConvert.ToString(loginName) & "," &
        """Password"":" & JsonConvert.ToString(loginPassword) & "," &
        """AllowNewsLetter"":false}"

        Return Await PostJsonStringAsync("/user/serial/registeruser", payload)

    End Function

    '############################
    Private Async Function LeaveInstanceIgougoAsync(instanceId As Integer, thisSideNum As Integer, nextUserId As Integer, nextSideNum As Integer, skipNotification As Boolean) As Task(Of String)

        ' Every value is a number or a boolean, so nothing needs escaping.
        Dim payload As String =
        "{""InstanceID"":" & instanceId.ToString & "," &
        """ThisSideNum"":" & thisSideNum.ToString & "," &
        """NextUserID"":" & nextUserId.ToString & "," &
        """NextSideNum"":" & nextSideNum.ToString & "," &
        """SkipNotification"":" & If(skipNotification, "true", "false") & "}"

        Return Await PostJsonStringAsync("/leave/instance/igougo", payload)

    End Function

    ''' <summary>
    ''' Builds the straight-upload JSON by hand in this field order. The whole file is read into
    ''' memory and base64-encoded, and the misc text is UTF-8 encoded and then base64-encoded here,
    ''' or sent as null when blank. The chunk path instead receives the misc data already encoded.
    ''' </summary>
    Private Async Function UploadInstanceFileIgougoAsync(instanceId As Integer,
                                                     stepNum As Integer,
                                                     uploadFilePath As String,
                                                     miscDataText As String,
                                                     nextTransactionUid As String,
                                                     thisSideNum As Integer,
                                                     nextUserId As Integer,
                                                     nextSideNum As Integer,
                                                     gameOver As Boolean,
                                                     playerPoints As List(Of Pbem3PlayerPointsClass),
                                                     skipEloRatingCalculations As Boolean) As Task(Of String)

        Dim sb As New StringBuilder

        sb.Append("{")
        sb.Append("""InstanceID"":" & instanceId.ToString & ",")
        sb.Append("""StepNum"":" & stepNum.ToString & ",")
        ' Base64 uses only letters, digits, +, / and =, so it sits between quotes without
        ' escaping.
        sb.Append("""FileB64"":""" & FileToBase64(uploadFilePath) & """,")

        If String.IsNullOrWhiteSpace(miscDataText) Then
            sb.Append("""MiscDataB64"":null,")
        Else
            Dim miscDataB64 As String = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(miscDataText))
            sb.Append("""MiscDataB64"":""" & miscDataB64 & """,")
        End If

        ' The UID is inserted between quotes as it is, or as JSON null when blank.
        sb.Append("""NextTransactionUID"":" & If(String.IsNullOrWhiteSpace(nextTransactionUid), "null", """" & nextTransactionUid & """") & ",")
        sb.Append("""ThisSideNum"":" & thisSideNum.ToString & ",")
        sb.Append("""NextUserID"":" & nextUserId.ToString & ",")
        sb.Append("""NextSideNum"":" & nextSideNum.ToString & ",")
        sb.Append("""GameOver"":" & If(gameOver, "true", "false") & ",")

        sb.Append("""PlayerPoints"":[")

        ' A comma goes before every element but the first, so an empty list gives [].
        For i As Integer = 0 To playerPoints.Count - 1

            Dim p As Pbem3PlayerPointsClass = playerPoints(i)

            If i > 0 Then
                sb.Append(",")
            End If

            sb.Append("{")
            sb.Append("""UserID"":" & p.UserID.ToString & ",")
            sb.Append("""PointsPercentage"":" & p.PointsPercentage.ToString & ",")
            sb.Append("""IsWinning"":" & If(p.IsWinning, "true", "false"))
            sb.Append("}")

        Next

        sb.Append("],")
        sb.Append("""SkipELORatingCalculations"":" & If(skipEloRatingCalculations, "true", "false"))
        sb.Append("}")

        Return Await PostJsonStringAsync("/instance/file/upload/igougo", sb.ToString)

    End Function

    ''' <summary>
    ''' Builds one chunk request. Only this chunk is read from disk, and the full turn metadata is
    ''' repeated so each request carries the same context. ChunkSize is the planned size, not the
    ''' possibly shorter length of the last chunk.
    ''' </summary>
    Private Async Function UploadInstanceFileIgougoChunkAsync(instanceId As Integer,
                                                          stepNum As Integer,
                                                          uploadFilePath As String,
                                                          miscDataB64 As String,
                                                          nextTransactionUid As String,
                                                          thisSideNum As Integer,
                                                          nextUserId As Integer,
                                                          nextSideNum As Integer,
                                                          gameOver As Boolean,
                                                          playerPoints As List(Of Pbem3PlayerPointsClass),
                                                          skipEloRatingCalculations As Boolean,
                                                          chunkNum As Integer,
                                                          chunksTotal As Integer,
                                                          chunkSizeBytes As Integer) As Task(Of String)

        ' The read happens before any JSON is built, so a read failure throws out of this function
        ' and the wrapper returns Nothing.
        Dim chunkB64 As String = ReadFileChunkBase64(uploadFilePath, chunkNum, chunkSizeBytes)

        Dim sb As New StringBuilder

        sb.Append("{")
        sb.Append("""InstanceID"":" & instanceId.ToString & ",")
        sb.Append("""StepNum"":" & stepNum.ToString & ",")

        sb.Append("""ChunkB64"":""" & chunkB64 & """,")
        sb.Append("""ChunkNum"":" & chunkNum.ToString & ",")
        sb.Append("""ChunksTotal"":" & chunksTotal.ToString & ",")
        sb.Append("""ChunkSize"":" & chunkSizeBytes.ToString & ",")

        If String.IsNullOrWhiteSpace(miscDataB64) Then
            sb.Append("""MiscDataB64"":null,")
        Else
            sb.Append("""MiscDataB64"":""" & miscDataB64 & """,")
        End If

        sb.Append("""NextTransactionUID"":" & If(String.IsNullOrWhiteSpace(nextTransactionUid), "null", """" & nextTransactionUid & """") & ",")
        sb.Append("""ThisSideNum"":" & thisSideNum.ToString & ",")
        sb.Append("""NextUserID"":" & nextUserId.ToString & ",")
        sb.Append("""NextSideNum"":" & nextSideNum.ToString & ",")
        sb.Append("""GameOver"":" & If(gameOver, "true", "false") & ",")

        sb.Append("""PlayerPoints"":[")

        For i As Integer = 0 To playerPoints.Count - 1

            Dim p As Pbem3PlayerPointsClass = playerPoints(i)

            If i > 0 Then
                sb.Append(",")
            End If

            sb.Append("{")
            sb.Append("""UserID"":" & p.UserID.ToString & ",")
            sb.Append("""PointsPercentage"":" & p.PointsPercentage.ToString & ",")
            sb.Append("""IsWinning"":" & If(p.IsWinning, "true", "false"))
            sb.Append("}")

        Next

        sb.Append("],")
        sb.Append("""SkipELORatingCalculations"":" & If(skipEloRatingCalculations, "true", "false"))
        sb.Append("}")

        Return Await PostJsonStringAsync("/instance/file/upload/igougo/chunk", sb.ToString)

    End Function

    '############################
    ' /ws/instance/file/download
    ' GET
    ' Application/json
    ' REQ: InstanceID,StepNum
    ' RET: Result[FileB64,MiscDataB64,NextTransactionUID,tsv]
    Private Async Function DownloadInstanceFileIgougoAsync(instanceId As Integer, stepNum As Integer) As Task(Of String)

        ' Parameters go in the query string: instance 123 at step 4 gives
        ' instance/file/download?InstanceID=123&StepNum=4.
        Dim url As String = "instance/file/download?InstanceID=" & instanceId.ToString & "&StepNum=" & stepNum.ToString

        Return Await GetJsonStringAsync(url)

    End Function

    '############################
    Private Async Function ListInstancesAsync() As Task(Of String)
        ' Most likely the only place where games in progress can be retrieved, as Pbem1 and 2 are longer usable.
        Return Await GetJsonStringAsync("instances/list")

    End Function

    Private Async Function ListChallengesAsync() As Task(Of String)
        ' There are two requests, but we might not need them all right now
        ' ASK Challenges getting started/returns.
        Return Await GetJsonStringAsync("challenges/list")

    End Function

    ' /ws/elos/ratings/list
    ' GET
    ' Application/json
    ' RET: Result -> UserID,Username,LastChangeDateTime,Rating,GameID
    Private Async Function ListEloRatingsAsync() As Task(Of String)

        Return Await GetJsonStringAsync("elos/ratings/list")

    End Function

    ''' <summary>
    ''' Builds the create-challenge JSON. The scenario is base64-encoded through FileToBase64 with
    ''' its 8 MiB limit. Title and password are escaped with JsonConvert.ToString, and a blank misc
    ''' text is sent as null.
    ''' </summary>
    Private Async Function CreateChallengeAsync(scenarioFilePath As String,
                                 challengeTitle As String,
                                 miscText As String,
                                 challengerSideNum As Integer,
                                 ranked As Boolean,
                                 challengePassword As String) As Task(Of String)

        Dim sb As New StringBuilder

        sb.Append("{")
        ' The key scenariofileB64 is not in SanitizeCommLogJson's fixed list, but
        ' IsProbablyFilePayloadField still hides it, because the lowered name contains both file
        ' and b64.
        sb.Append("""scenariofileB64"":""" & FileToBase64(scenarioFilePath) & """,")
        sb.Append("""Title"":" & JsonConvert.ToString(challengeTitle) & ",")

        If String.IsNullOrWhiteSpace(miscText) Then
            sb.Append("""MiscDataB64"":null,")
        Else
            sb.Append("""MiscDataB64"":""" & Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(miscText)) & """,")
        End If

        sb.Append("""ChallengerSideNum"":" & challengerSideNum.ToString & ",")
        sb.Append("""Ranked"":" & If(ranked, "true", "false") & ",")
        ' With the default empty password, an empty JSON string is sent rather than null.
        sb.Append("""ChallengePassword"":" & JsonConvert.ToString(challengePassword))
        sb.Append("}")

        Return Await PostJsonStringAsync("/challenge/create", sb.ToString)

    End Function

    '' RET in JSON: Result,domain
    ''Testing real domains request
    '' Not the only place where this function is used
    Private Async Function GetDomainsAsync() As Task(Of String)

        Return Await GetJsonStringAsync("websites/domains")

    End Function

    '++++++++++++++++++++++++++++++

    '++++++++++++++++++++++++++++++
    '' This is a cleaned up, improved version
    '' Main change is to avoid the expired token in variables for stability
    '' SNIP START - Authenticate

    ' For authenticate and login
    ' This is an upgraded version of browser test (which just gets data)
    Private Async Function AuthenticateAsync(serialNumber As String) As Task(Of String)
        '==============
        Return Await PostJsonStringAsync("user/serial/authenticate", "{""SerialNum"":""" & serialNumber & """}")
    End Function

    '############################

    Private Async Function ListPublicServerMessagesAsync() As Task(Of String)

        Return Await GetJsonStringAsync("messages/list/public")

    End Function

    Private Async Function ListPrivateServerMessagesAsync() As Task(Of String)

        Return Await GetJsonStringAsync("messages/list/active")

    End Function

    '############################
    Private Async Function UNUSED_OLD_PostJsonStringAsync(endpoint As String, jsonPayload As String) As Task(Of String)

        ' Sets the headers, builds the URL and stores it in lastUrlCalled, then logs the request
        ' body. The payload is posted as UTF-8 application/json through the shared client, and the
        ' reply goes through ReadResponseOrThrowAsync.
        PrepareDefaultHeaders()

        Dim url As String = BuildUrl(endpoint)

        lastUrlCalled = url

        AppendCommLog("POST", endpoint, url, "REQUEST REQUESTING", jsonPayload)

        Dim content As New StringContent(jsonPayload, Encoding.UTF8, "application/json")
        Dim response As HttpResponseMessage = Await _httpClient.PostAsync(url, content)

        Return Await ReadResponseOrThrowAsync(response)

    End Function

#End Region

#Region "General Internet Commands"


    ' WE NEED A RELATIVE URL (we store the fqdn separately)
    '# PBEM3 #
    Private Sub PrepareDefaultHeaders()

        ' Rewrites the default headers of the Shared HttpClient, so they apply to every later
        ' request from any instance of this class. It sets a JSON Accept header and a fixed user
        ' agent, removes Authorization, and adds X-AUTH-TOKEN only when _authToken is set.
        _httpClient.DefaultRequestHeaders.Accept.Clear()
        _httpClient.DefaultRequestHeaders.Accept.Add(
        New MediaTypeWithQualityHeaderValue("application/json")
    )

        _httpClient.DefaultRequestHeaders.UserAgent.Clear()
        _httpClient.DefaultRequestHeaders.UserAgent.ParseAdd("MelteTo-PBEM3Client/1.0")

        ' The old token header is removed first, because DefaultRequestHeaders.Add would otherwise
        ' add a second value.
        _httpClient.DefaultRequestHeaders.Authorization = Nothing
        _httpClient.DefaultRequestHeaders.Remove("X-AUTH-TOKEN")

        ' Important: the server wants custom case "X-AUTH-TOKEN" for the Auth-Token.
        ' Here we add Auth-Token as default and customize the various api call cases later.
        ' Normally we would wait until the server confirms authentication of username and password, but here we default to sending the Auth-Token in most cases.
        ' As per the documentation and standards, Auth-Token is supposed to take the form of: "Auth-Token: Bearer xxx qwerty asdf 1234"

        If Not String.IsNullOrWhiteSpace(_authToken) Then
            _httpClient.DefaultRequestHeaders.Add("X-AUTH-TOKEN", _authToken)
        End If

    End Sub

    '# PBEM3 #
    Private Function BACKUP_OLD_BuildUrl(endpoint As String) As String

        ' Joins VAR_FQDN or _baseUrl with the endpoint, putting exactly one slash between them.
        ' Unlike BuildUrl it adds neither a scheme nor /ws to the FQDN.
        If String.IsNullOrEmpty(endpoint) Then
            Throw New ArgumentException("endpoint cannot be empty.")
        End If

        If VAR_GotDomain Then

            If endpoint.StartsWith("/") Then
                Return VAR_FQDN.TrimEnd("/"c) & endpoint
            End If

            Return VAR_FQDN.TrimEnd("/"c) & "/" & endpoint

        End If

        If endpoint.StartsWith("/") Then
            Return _baseUrl.TrimEnd("/"c) & endpoint
        End If

        Return _baseUrl.TrimEnd("/"c) & "/" & endpoint

    End Function

    '# PBEM3 #
    Private Function BuildUrl(endpoint As String) As String

        If String.IsNullOrWhiteSpace(endpoint) Then
            Throw New ArgumentException("endpoint cannot be empty.")
        End If

        ' Allow fully qualified URLs.
        If endpoint.StartsWith("http", StringComparison.OrdinalIgnoreCase) Then
            ' The test matches any endpoint that begins with the letters http, in any case.
            Return endpoint
        End If

        ' Ensure endpoint path begins with slash.
        If Not endpoint.StartsWith("/") Then
            endpoint = "/" & endpoint
        End If

        If VAR_GotDomain Then

            If String.IsNullOrWhiteSpace(VAR_FQDN) Then
                Throw New Exception("VAR_GotDomain is true but VAR_FQDN is empty.")
            End If

            Return "https://" & VAR_FQDN.TrimEnd("/"c) & "/ws" & endpoint

        End If

        Return _baseUrl.TrimEnd("/"c) & endpoint

    End Function


    '=============================================
    '# PBEM3 #
    Private Function CleanExceptionTextForDisplay(raw As String) As String

        ' Shortens exception text for display. It cuts at stack-trace markers, turns line breaks
        ' into spaces, collapses repeated spaces, and caps the result at 700 characters followed
        ' by three dots.
        If String.IsNullOrWhiteSpace(raw) Then
            Return ""
        End If

        Dim txt As String = raw

        Dim cutMarkers As String() = {
        vbCrLf & "   at ",
        vbLf & "   at ",
        vbCrLf & "at ",
        vbLf & "at ",
        " at System.",
        " at Microsoft.",
        " at Newtonsoft.",
        " at WindowsApplication",
        " at AdvancedTactics",
        "--- End of inner exception stack trace ---"
    }

        Dim cutPos As Integer

        ' Markers are applied in list order, each cutting the already shortened text, so the text
        ' ends before the earliest marker found.
        For Each marker As String In cutMarkers
            cutPos = txt.IndexOf(marker, StringComparison.OrdinalIgnoreCase)

            If cutPos >= 0 Then
                txt = txt.Substring(0, cutPos)
            End If
        Next

        txt = txt.Replace(vbCrLf, " ")
        txt = txt.Replace(vbCr, " ")
        txt = txt.Replace(vbLf, " ")

        ' Replace runs until no double space remains: four spaces become two, then one.
        Do While txt.Contains("  ")
            txt = txt.Replace("  ", " ")
        Loop

        txt = txt.Trim()

        If txt.Length > 700 Then
            txt = Left(txt, 700) & "..."
        End If

        Return txt

    End Function

    '# PBEM3 #
    Private Function SafeExceptionForLog(ex As Exception, method As String, url As String) As String

        ' Produces the one-line text stored in lastExceptionText. HttpClient reports its own
        ' timeout as TaskCanceledException; that and TimeoutException both give a timed-out
        ' message quoting _timeoutSeconds. Other exceptions give the cleaned message, or the type
        ' name when the message is blank. The url parameter is not included.
        If String.IsNullOrWhiteSpace(method) Then
            method = "HTTP"
        End If

        If ex Is Nothing Then
            Return method & " request failed."
        End If

        If TypeOf ex Is TaskCanceledException OrElse TypeOf ex Is TimeoutException Then
            Return method & " request timed out after " & _timeoutSeconds.ToString & " seconds."
        End If

        Dim msg As String = ex.Message

        If String.IsNullOrWhiteSpace(msg) Then
            msg = ex.GetType().Name
        End If

        msg = CleanExceptionTextForDisplay(msg)

        If String.IsNullOrWhiteSpace(msg) Then
            msg = "Unknown error."
        End If

        Return method & " request failed: " & msg

    End Function

    '# PBEM3 #
    Private Function GetMiscTopLevelInt(miscText As String, fieldName As String, defaultValue As Integer) As Integer

        ' Parses the misc JSON and reads one top-level integer field. Blank input, invalid JSON, a
        ' missing or null field, or a non-integer value all give the default, and the text is
        ' parsed again on every call.
        If String.IsNullOrWhiteSpace(miscText) Then
            Return defaultValue
        End If

        If String.IsNullOrWhiteSpace(fieldName) Then
            Return defaultValue
        End If

        Try
            Dim obj As JObject = JObject.Parse(miscText)
            Dim t As JToken = obj(fieldName)

            If t Is Nothing OrElse t.Type = JTokenType.Null Then
                Return defaultValue
            End If

            Dim i As Integer = defaultValue

            If Integer.TryParse(t.ToString, i) Then
                Return i
            End If

        Catch
        End Try

        Return defaultValue

    End Function

    '# PBEM3 #
    Private Function IsInstanceFinishedForUi(Inst As Pbem3InstanceClass) As Boolean

        ' A game counts as finished for display if FinishedBy is set, FinishDateTime is set, or
        ' the misc data's GameEndState is above 0. The last test covers games whose uploaded misc
        ' data records an end state.
        If Inst Is Nothing Then
            Return False
        End If

        If Inst.FinishedBy > 0 Then
            Return True
        End If

        If Inst.FinishDateTime <> DateTimeOffset.MinValue Then
            Return True
        End If

        If GetMiscTopLevelInt(Inst.MiscDataText, "GameEndState", 0) > 0 Then
            Return True
        End If

        Return False

    End Function

    '# PBEM3 #
    Private Function GetMiscTopLevelString(miscText As String, fieldName As String, defaultValue As String) As String

        ' String counterpart of GetMiscTopLevelInt; non-string tokens come back in ToString form.
        If String.IsNullOrWhiteSpace(miscText) Then
            Return defaultValue
        End If

        If String.IsNullOrWhiteSpace(fieldName) Then
            Return defaultValue
        End If

        Try
            Dim obj As JObject = JObject.Parse(miscText)
            Dim t As JToken = obj(fieldName)

            If t Is Nothing OrElse t.Type = JTokenType.Null Then
                Return defaultValue
            End If

            Return t.ToString

        Catch
        End Try

        Return defaultValue

    End Function

    '# PBEM3 #
    Public Function GetInstanceResultText(Inst As Pbem3InstanceClass) As String

        ' Prefers the GameStatusText written by UpdateMiscDataGameStatusText and falls back to
        ' Finished or In progress. Text over 28 characters is cut to 28 and followed by three
        ' dots, so resignation by and a long name gets shortened.
        If Inst Is Nothing Then
            Return "...."
        End If

        Dim txt As String = GetMiscTopLevelString(Inst.MiscDataText, "GameStatusText", "")

        If String.IsNullOrWhiteSpace(txt) Then
            If IsInstanceFinishedForUi(Inst) Then
                txt = "Finished"
            Else
                txt = "In progress"
            End If
        End If

        If txt.Length > 28 Then
            txt = Left(txt, 28) & "..."
        End If

        Return txt

    End Function

#End Region

#Region "Request/Response LOG"

    '# PBEM3 #
    Private Sub AppendCommLog(method As String, endpoint As String, url As String, phase As String, body As String, Optional statusCode As Integer = 0, Optional reasonPhrase As String = "")

        ' Formats one log entry: separator, UTC time and phase, method, endpoint, URL, optional
        ' HTTP status, token presence and redacted body. The entry is added to VAR_CommLog and,
        ' when mirroring is on, appended to the file, which is then trimmed. Every exception is
        ' swallowed.
        Try

            Dim sb As New StringBuilder

            sb.AppendLine(COMM_LOG_SEPARATOR)
            sb.AppendLine(DateTimeOffset.UtcNow.ToString("u") & " " & "PBEM3" & " " & phase)
            sb.AppendLine("Method: " & method)
            sb.AppendLine("Endpoint: " & endpoint)
            sb.AppendLine("URL: " & url)

            If statusCode > 0 Then
                sb.AppendLine("HTTP: " & statusCode.ToString & " " & reasonPhrase)
            End If

            ' Only the token's presence is logged, so its value never reaches the log.
            If Not String.IsNullOrWhiteSpace(_authToken) Then
                sb.AppendLine("AuthToken: present")
            Else
                sb.AppendLine("AuthToken: absent")
            End If

            If Not String.IsNullOrEmpty(body) Then
                sb.AppendLine("")
                sb.AppendLine("Body:")
                sb.AppendLine(PrepareJsonForCommLog(body))
            End If

            Dim logEntry As String = sb.ToString

            ' The entry is built outside the lock; only the list add and the file writes are
            ' serialized.
            SyncLock _commLogLock

                If VAR_CommLog IsNot Nothing Then
                    VAR_CommLog.Add(logEntry)
                End If

                If VAR_CommLogMirrorToFile AndAlso Not String.IsNullOrWhiteSpace(VAR_CommLogFilePath) Then

                    Dim commLogDir As String = Path.GetDirectoryName(VAR_CommLogFilePath)

                    If Not String.IsNullOrWhiteSpace(commLogDir) AndAlso Not Directory.Exists(commLogDir) Then
                        Directory.CreateDirectory(commLogDir)
                    End If

                    ' The trim runs after every append and rereads the whole file each time.
                    File.AppendAllText(VAR_CommLogFilePath, logEntry & Environment.NewLine, Encoding.UTF8)
                    TrimCommLogFileIfNeeded(VAR_CommLogFilePath)

                End If

            End SyncLock

        Catch
            ' Logging must never break PBEM transfer.
        End Try

    End Sub

    '# PBEM3 #
    Private Sub TrimCommLogFileIfNeeded(filePath As String)

        ' Keeps at most VAR_CommLogMaxFileLines of the newest lines. The kept part starts at the
        ' first entry separator in that range so no entry is cut in half; with no separator there,
        ' the cut is at the line count alone.
        Try

            If VAR_CommLogMaxFileLines <= 0 Then
                Exit Sub
            End If

            If String.IsNullOrWhiteSpace(filePath) Then
                Exit Sub
            End If

            If Not File.Exists(filePath) Then
                Exit Sub
            End If

            Dim lines As String() = File.ReadAllLines(filePath, Encoding.UTF8)

            If lines Is Nothing Then
                Exit Sub
            End If

            If lines.Length <= VAR_CommLogMaxFileLines Then
                Exit Sub
            End If

            Dim startIndex As Integer = lines.Length - VAR_CommLogMaxFileLines

            If startIndex < 0 Then
                startIndex = 0
            End If

            Dim i As Integer = startIndex

            While i < lines.Length
                If lines(i) = COMM_LOG_SEPARATOR Then
                    Exit While
                End If

                i += 1
            End While

            If i >= lines.Length Then
                i = startIndex
            End If

            Dim sb As New StringBuilder

            For j As Integer = i To lines.Length - 1
                sb.AppendLine(lines(j))
            Next

            File.WriteAllText(filePath, sb.ToString, Encoding.UTF8)

        Catch
            ' Logging must never break PBEM transfer.
        End Try

    End Sub

    '# PBEM3 #
    Private Function PrepareJsonForCommLog(raw As String) As String

        ' Prepares a body for the log. Valid JSON is redacted and re-indented. Non-JSON over 4,096
        ' characters is replaced by a length marker, and shorter non-JSON is kept as it is.
        If String.IsNullOrWhiteSpace(raw) Then
            Return ""
        End If

        Try

            Dim tok As JToken = JToken.Parse(raw)

            SanitizeCommLogJson(tok)

            Return tok.ToString(Newtonsoft.Json.Formatting.Indented)

        Catch
            ' Anti-freeze/corruption guard:
            ' If this is an unexpected non-JSON body, do not mirror huge/binary-looking
            ' raw content into the log. Save only a tiny safe marker.
            If raw.Length > 4096 Then
                Return "<NON-JSON BODY OMITTED, length=" & raw.Length.ToString & ">"
            End If

            Return raw
        End Try

    End Function

    '# PBEM3 #
    Private Sub SanitizeCommLogJson(token As JToken)

        ' Walks objects and arrays recursively and changes the tokens in place. Credential keys
        ' become [redacted], known and pattern-matched file payload keys become <FILE>, and every
        ' other property is walked into. Key matching ignores case because each name is lowered
        ' first.
        If token Is Nothing Then
            Exit Sub
        End If

        If token.Type = JTokenType.Object Then

            Dim obj As JObject = CType(token, JObject)

            For Each prop As JProperty In obj.Properties()

                Dim key As String = prop.Name.ToLowerInvariant

                ' Example: Password, SerialNum, Token and ChallengePassword become [redacted],
                ' FileB64 and ChunkB64 become <FILE>, and MiscDataB64 is kept.
                Select Case key

                    Case "password",
                     "serialnum",
                     "serialcode",
                     "token",
                     "authtoken",
                     "x-auth-token"

                        prop.Value = "[redacted]"

                    Case "challengepassword"

                        prop.Value = "[redacted]"

                    Case "fileb64",
                     "chunkb64",
                     "filechunkb64",
                     "scenariob64",
                     "savegameb64",
                     "gamefileb64"

                        prop.Value = "<FILE>"

                    Case Else

                        ' Names outside the fixed list are tested by pattern, so payload fields
                        ' with other names are still hidden.
                        If IsProbablyFilePayloadField(key) Then
                            prop.Value = "<FILE>"
                        Else
                            SanitizeCommLogJson(prop.Value)
                        End If

                End Select
            Next

        ElseIf token.Type = JTokenType.Array Then

            For Each t As JToken In CType(token, JArray)
                SanitizeCommLogJson(t)
            Next

        End If

    End Sub

    '# PBEM3 #
    Private Function IsProbablyFilePayloadField(key As String) As Boolean

        ' Pattern test for large base64 payloads: a name containing b64 together with file, chunk,
        ' scenario, save or blob counts as a file. miscdatab64 and usermiscdatab64 are exempt, so
        ' misc data stays readable in logs.
        If String.IsNullOrWhiteSpace(key) Then
            Return False
        End If

        key = key.ToLowerInvariant

        ' Keep important smaller/text/data fields OUT of the file-redaction net.
        If key = "miscdatab64" Then
            Return False
        End If

        If key = "usermiscdatab64" Then
            Return False
        End If

        ' For example, scenariofileb64 matches here through file plus b64.
        If key.Contains("file") AndAlso key.Contains("b64") Then
            Return True
        End If

        If key.Contains("chunk") AndAlso key.Contains("b64") Then
            Return True
        End If

        If key.Contains("scenario") AndAlso key.Contains("b64") Then
            Return True
        End If

        If key.Contains("save") AndAlso key.Contains("b64") Then
            Return True
        End If

        If key.Contains("blob") AndAlso key.Contains("b64") Then
            Return True
        End If

        Return False

    End Function

    '# PBEM3 #
    Private Sub AddStatusJsonForDebug(ByRef status As Pbem3StatusClass, json As String)

        ' Appends a redacted, indented copy of a reply to status.jsonList. A Nothing status or
        ' list is skipped instead of failing the task.
        If status Is Nothing Then
            Exit Sub
        End If

        If status.jsonList Is Nothing Then
            Exit Sub
        End If

        status.jsonList.Add(PrepareJsonForCommLog(json))

    End Sub

#End Region

End Class
