' Wraps the game server's web API as async methods that each build a relative path and, for POSTs,
' a JSON body from anonymous objects or JObjects, then return the raw response text unparsed.
' Every call funnels into GetJsonStringAsync or PostJsonStringAsync, which resolve the path with
' BuildUrl, record it in lastUrlCalled, log the request, apply a _timeoutSeconds cancellation and
' hand the response to ReadResponseOrThrowAsync. That helper reads lastUrlCalled, so it must run
' after the caller has set it. Failures are logged, stored in lastExceptionText and rethrown as
' TimeoutException or a wrapping Exception.
Imports System.IO
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public Class Pbem3Class


    Public Async Function GetGameVersionAsync() As Task(Of String)
        ' The game id is appended as a path segment, so no request body is needed.
        Dim url As String = "/about/gameversion/" & _gameId.ToString
        Return Await GetJsonStringAsync(url).ConfigureAwait(False)
    End Function


    Public Async Function LeaveIgougoInstanceAsync(instanceID As Integer, thisSideNum As Integer, nextUserID As Integer, nextSideNum As Integer, skipNotification As Boolean) As Task(Of String)
        Dim url As String = "/instances/leave/igougo"
        ' SkipNotification is passed through from the caller here, unlike the upload and accept
        ' calls, which always send False.
        Dim payload = New With {.InstanceID = instanceID, .ThisSideNum = thisSideNum, .NextUserID = nextUserID, .NextSideNum = nextSideNum, .SkipNotification = skipNotification}
        Dim json As String = JsonConvert.SerializeObject(payload)
        Return Await PostJsonStringAsync(url, json).ConfigureAwait(False)
    End Function


    Public Async Function UploadIgougoFileAsync(instanceID As Integer, thisSideNum As Integer, nextUserID As Integer, nextSideNum As Integer, gameOver As Boolean, filePath As String, miscText As String, stepNum As Integer, playerPoints As List(Of Pbem3PlayerPointsClass), nextTransactionUID As String, skipELORatingCalculations As Boolean) As Task(Of String)
        Dim url As String = "/instances/file/upload/igougo"

        ' Null optional arguments become empty strings or an empty list, so the serialized body
        ' carries "" or [] rather than null for these fields.
        If nextTransactionUID Is Nothing Then
            nextTransactionUID = ""
        End If
        If miscText Is Nothing Then
            miscText = ""
        End If
        If playerPoints Is Nothing Then
            playerPoints = New List(Of Pbem3PlayerPointsClass)
        End If

        ' The whole file is encoded in one request; large files can instead go through
        ' UploadIgougoFileChunkAsync.
        Dim fileB64 As String = UploadFileToBase64(filePath)
        Dim miscDataB64 As String = ""
        ' Whitespace-only text is treated like no text and leaves MiscDataB64 empty; otherwise the
        ' text is UTF-8 encoded, e.g. "ab" becomes "YWI=".
        If Not String.IsNullOrWhiteSpace(miscText) Then
            miscDataB64 = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(miscText))
        End If

        ' Stored before the POST, so it still holds this file's encoding even if the request then
        ' fails.
        VAR_LastUploadedFileB64 = fileB64

        Dim payload = New With {.InstanceID = instanceID, .ThisSideNum = thisSideNum, .NextUserID = nextUserID, .NextSideNum = nextSideNum,
                                .GameOver = gameOver, .FileB64 = fileB64, .MiscDataB64 = miscDataB64, .StepNum = stepNum,
                                .PlayerPoints = playerPoints, .SkipNotification = False, .NextTransactionUID = nextTransactionUID,
                                .SkipELORatingCalculations = skipELORatingCalculations}
        Dim json As String = JsonConvert.SerializeObject(payload)
        Return Await PostJsonStringAsync(url, json).ConfigureAwait(False)
    End Function


    Public Async Function UploadIgougoFileChunkAsync(instanceID As Integer, thisSideNum As Integer, nextUserID As Integer, nextSideNum As Integer, gameOver As Boolean, filePath As String, chunkNum As Integer, chunkSize As Integer, chunksTotal As Integer, miscDataB64 As String, stepNum As Integer, playerPoints As List(Of Pbem3PlayerPointsClass), nextTransactionUID As String, skipELORatingCalculations As Boolean) As Task(Of String)
        Dim url As String = "/instances/file/upload/igougo/chunk"

        ' Unlike UploadIgougoFileAsync, this method receives misc data already Base64-encoded and
        ' forwards it unchanged.
        If miscDataB64 Is Nothing Then
            miscDataB64 = ""
        End If
        If nextTransactionUID Is Nothing Then
            nextTransactionUID = ""
        End If
        If playerPoints Is Nothing Then
            playerPoints = New List(Of Pbem3PlayerPointsClass)
        End If

        ' Only the chunk selected by chunkNum and chunkSize is read and sent; chunksTotal is just
        ' forwarded in the body.
        Dim chunkB64 As String = ReadFileChunkBase64(filePath, chunkNum, chunkSize)

        Dim payload = New With {.InstanceID = instanceID, .ThisSideNum = thisSideNum, .NextUserID = nextUserID, .NextSideNum = nextSideNum,
                                .GameOver = gameOver, .ChunkB64 = chunkB64, .ChunkNum = chunkNum, .ChunksTotal = chunksTotal,
                                .MiscDataB64 = miscDataB64, .StepNum = stepNum, .PlayerPoints = playerPoints, .SkipNotification = False,
                                .NextTransactionUID = nextTransactionUID, .SkipELORatingCalculations = skipELORatingCalculations}
        Dim json As String = JsonConvert.SerializeObject(payload)
        Return Await PostJsonStringAsync(url, json).ConfigureAwait(False)
    End Function


    Public Async Function GetIgougoFileAsync(instanceID As Integer, stepNum As Integer) As Task(Of String)
        ' Instance 12 and step 3 give "/instances/files/igougo/12/3".
        Dim url As String = String.Format("/instances/files/igougo/{0}/{1}", instanceID, stepNum)
        Return Await GetJsonStringAsync(url).ConfigureAwait(False)
    End Function


    Public Async Function GetInstancesListAsync() As Task(Of String)
        Dim url As String = "/instances/list"
        Return Await GetJsonStringAsync(url).ConfigureAwait(False)
    End Function


    Public Async Function GetChallengesListAsync() As Task(Of String)
        Dim url As String = "/challenges/list"
        Return Await GetJsonStringAsync(url).ConfigureAwait(False)
    End Function


    Public Async Function AcceptChallengeAsync(challengeID As Integer, sideNum As Integer, password As String, nextTransactionUID As String) As Task(Of String)
        Dim url As String = "/challenges/accept"

        ' Null password and transaction id become "", so the server always receives string fields.
        If password Is Nothing Then
            password = ""
        End If
        If nextTransactionUID Is Nothing Then
            nextTransactionUID = ""
        End If

        Dim payload = New With {.ChallengeID = challengeID, .SideNum = sideNum, .Password = password, .UserMiscDataB64 = "",
                                .SkipNotification = False, .NextTransactionUID = nextTransactionUID}
        Dim json As String = JsonConvert.SerializeObject(payload)
        Return Await PostJsonStringAsync(url, json).ConfigureAwait(False)
    End Function


    Public Async Function GetEloRatingsListAsync() As Task(Of String)
        Dim url As String = "/eloratings/list"
        Return Await GetJsonStringAsync(url).ConfigureAwait(False)
    End Function


    Public Async Function LeaveChallengeAsync(challengeID As Integer, sideNum As Integer) As Task(Of String)
        Dim url As String = "/challenges/leave"
        Dim payload = New With {.ChallengeID = challengeID, .SideNum = sideNum}
        Dim json As String = JsonConvert.SerializeObject(payload)
        Return Await PostJsonStringAsync(url, json).ConfigureAwait(False)
    End Function


    Public Async Function CreateChallengeAsync(challengeTitle As String, challengerSide As Integer, ranked As Boolean, scenarioPath As String, miscText As String, challengePassword As String) As Task(Of String)
        Dim url As String = "/challenges/create"

        ' A blank or whitespace title falls back to a fixed default so the challenge always has
        ' one.
        If String.IsNullOrWhiteSpace(challengeTitle) Then
            challengeTitle = "PBEM3 Challenge"
        End If

        Dim scenarioFile As String = Path.GetFileName(scenarioPath)
        Dim scenarioName As String = Path.GetFileNameWithoutExtension(scenarioPath)
        ' The scenario file travels in FileB64, while its name with and without extension goes
        ' into the misc data.
        Dim fileB64 As String = FileToBase64(scenarioPath)

        Dim miscJson As String = ""
        ' Caller-supplied misc text must be valid JSON; it is reparsed and rewritten compactly,
        ' e.g. "{ "a": 1 }" becomes {"a":1}, and parse errors are rethrown with a message naming
        ' MiscDataB64.
        If Not String.IsNullOrWhiteSpace(miscText) Then
            Try
                Dim token As JToken = JToken.Parse(miscText)
                miscJson = token.ToString(Formatting.None)
            Catch ex As Exception
                Throw New Exception("Invalid miscText JSON for challenge MiscDataB64: " & ex.Message, ex)
            End Try
        Else
            ' Without caller text a default misc object is built from the game id, scenario names
            ' and ranking flag.
            Dim miscObj As New JObject()
            miscObj("Game") = "DC5"
            miscObj("GameID") = _gameId
            miscObj("ScenarioName") = scenarioName
            miscObj("ScenarioFile") = scenarioFile
            miscObj("Compressed") = True
            miscObj("Compression") = "zip"
            miscObj("PlayersNum") = 2
            miscObj("SidesNum") = 2
            miscObj("MiscDataVersion") = PBEM_MISC_DATA_VERSION
            miscObj("Ranked") = ranked
            ' Only a true/false flag about the password goes into misc data; the password itself
            ' is sent in the request below.
            miscObj("ChallengePassword") = Not String.IsNullOrWhiteSpace(challengePassword)
            miscJson = miscObj.ToString(Formatting.None)
        End If

        ' Both branches end as compact JSON here, then UTF-8 bytes, then Base64.
        Dim miscDataB64 As String = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(miscJson))

        Dim request As New JObject()
        request("Title") = challengeTitle
        request("Paired") = False
        request("Type") = 0
        request("PlayersNum") = 2
        request("SidesNum") = 2
        request("ProductID") = _gameId
        request("ChallengerSide") = challengerSide
        request("StartingSide") = 1
        request("MiscDataB64") = miscDataB64
        request("UserMiscDataB64") = ""
        request("StepMaxTime") = 86400
        request("FileB64") = fileB64
        request("Ranked") = ranked
        request("SkipAntiCheatSystem") = True
        ' The password field is omitted entirely when blank, and surrounding spaces are trimmed
        ' when present.
        If Not String.IsNullOrWhiteSpace(challengePassword) Then
            request("ChallengePassword") = challengePassword.Trim
        End If

        Dim json As String = JsonConvert.SerializeObject(request)
        Return Await PostJsonStringAsync(url, json).ConfigureAwait(False)
    End Function


    Public Async Function GetDomainsListAsync() As Task(Of String)
        ' Both _serverType and _gameId become path segments, in that order.
        Dim url As String = String.Format("/domains/list/{0}/{1}", _serverType, _gameId)
        Return Await GetJsonStringAsync(url).ConfigureAwait(False)
    End Function


    Public Async Function PostJsonStringAsync(relativeUrl As String, data As String) As Task(Of String)
        ' lastUrlCalled is set before anything else because ReadResponseOrThrowAsync and the
        ' exception logging read it.
        Dim url As String = BuildUrl(relativeUrl)
        lastUrlCalled = url

        PrepareDefaultHeaders()

        Dim logData As String = data
        ' Request bodies for any path starting with "/authentication/" are logged as "[hidden]"
        ' instead of their content.
        If relativeUrl IsNot Nothing AndAlso relativeUrl.StartsWith("/authentication/", StringComparison.OrdinalIgnoreCase) Then
            logData = "[hidden]"
        End If

        AppendCommLog("POST", relativeUrl, url, "REQUEST", logData, 0, "")

        ' The token source cancels after _timeoutSeconds; with 30, a request still pending after
        ' 30 seconds ends in the TaskCanceledException branch below.
        Using cts As New Threading.CancellationTokenSource(TimeSpan.FromSeconds(_timeoutSeconds))
            Try
                Using content As New StringContent(data, System.Text.Encoding.UTF8, "application/json")
                    Dim response As HttpResponseMessage = Await _httpClient.PostAsync(url, content, cts.Token).ConfigureAwait(False)
                    ' Non-success status codes throw inside this Try, so they reach the general
                    ' Catch and come back wrapped as "POST request failed".
                    Dim resp4 As String = Await ReadResponseOrThrowAsync(response).ConfigureAwait(False)

                    Return resp4
                End Using

            Catch ex As TaskCanceledException
                ' The catch order matters: TaskCanceledException is handled first and turned into
                ' a TimeoutException, while every other failure falls to the general Catch.
                lastExceptionText = SafeExceptionForLog(ex, "PBEM3", lastUrlCalled)
                AppendCommLog("POST", relativeUrl, url, "EXCEPTION", "POST request timed out after " & _timeoutSeconds.ToString & " seconds." & System.Environment.NewLine & ex.ToString, 0, "")

                Throw New TimeoutException("POST request timed out after " & _timeoutSeconds.ToString & " seconds: " & url, ex)
            Catch ex As Exception
                ' This overwrites any lastExceptionText already set by ReadResponseOrThrowAsync
                ' with the logged exception text.
                lastExceptionText = SafeExceptionForLog(ex, "PBEM3", lastUrlCalled)
                AppendCommLog("POST", relativeUrl, url, "EXCEPTION", ex.ToString, 0, "")

                Throw New Exception("POST request failed: " & url & " | " & ex.Message, ex)
            End Try
        End Using
    End Function


    ''' <summary>
    ''' Posts with a fresh HttpClient disposed after the call, using a fixed 30-second timeout
    ''' rather than _timeoutSeconds, and without comm logging or lastExceptionText updates.
    ''' </summary>
    Public Async Function PostJsonStringNewClientAsync(relativeUrl As String, data As String) As Task(Of String)
        Dim url As String = BuildUrl(relativeUrl)
        lastUrlCalled = url

        PrepareDefaultHeaders()

        Using client As New HttpClient()
            client.Timeout = TimeSpan.FromSeconds(30)
            client.DefaultRequestHeaders.Accept.Clear()
            client.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))

            Using content As New StringContent(data, System.Text.Encoding.UTF8, "application/json")
                Dim response As HttpResponseMessage = Await client.PostAsync(url, content).ConfigureAwait(False)
                ' The body is read before the status check so an error message can include what
                ' the server returned.
                Dim body As String = Await response.Content.ReadAsStringAsync().ConfigureAwait(False)

                If Not response.IsSuccessStatusCode Then
                    Throw New Exception("HTTP error " & CInt(response.StatusCode).ToString & ": " & body)
                End If

                Return body
            End Using
        End Using
    End Function


    ''' <summary>
    ''' Follows the same steps as PostJsonStringAsync but without a body; GET request payloads are
    ''' logged as empty.
    ''' </summary>
    Public Async Function GetJsonStringAsync(relativeUrl As String) As Task(Of String)
        Dim url As String = BuildUrl(relativeUrl)
        lastUrlCalled = url

        PrepareDefaultHeaders()
        AppendCommLog("GET", relativeUrl, url, "REQUEST", "", 0, "")

        Using cts As New Threading.CancellationTokenSource(TimeSpan.FromSeconds(_timeoutSeconds))
            Try
                Dim response As HttpResponseMessage = Await _httpClient.GetAsync(url, cts.Token).ConfigureAwait(False)
                Dim resp4 As String = Await ReadResponseOrThrowAsync(response).ConfigureAwait(False)

                Return resp4

            Catch ex As TaskCanceledException
                ' A timeout is reported as TimeoutException carrying _timeoutSeconds and the full
                ' URL, with the original exception as inner exception.
                lastExceptionText = SafeExceptionForLog(ex, "PBEM3", lastUrlCalled)
                AppendCommLog("GET", relativeUrl, url, "EXCEPTION", "GET request timed out after " & _timeoutSeconds.ToString & " seconds." & System.Environment.NewLine & ex.ToString, 0, "")

                Throw New TimeoutException("GET request timed out after " & _timeoutSeconds.ToString & " seconds: " & url, ex)
            Catch ex As Exception
                lastExceptionText = SafeExceptionForLog(ex, "PBEM3", lastUrlCalled)
                AppendCommLog("GET", relativeUrl, url, "EXCEPTION", ex.ToString, 0, "")

                Throw New Exception("GET request failed: " & url & " | " & ex.Message, ex)
            End Try
        End Using
    End Function


    ''' <summary>
    ''' Reads the body, logs it with the status code, and returns it only on a success status;
    ''' otherwise throws with the code, reason phrase and any body text.
    ''' </summary>
    Private Async Function ReadResponseOrThrowAsync(response As HttpResponseMessage) As Task(Of String)
        Dim body As String = ""

        ' A response with no content yields an empty body rather than failing.
        If response.Content IsNot Nothing Then
            body = Await response.Content.ReadAsStringAsync().ConfigureAwait(False)
        End If

        Dim logBody As String = body
        ' Matched anywhere in lastUrlCalled, which is the full URL, so authentication responses
        ' are logged as "[hidden]".
        If lastUrlCalled IsNot Nothing AndAlso lastUrlCalled.IndexOf("/authentication/", StringComparison.OrdinalIgnoreCase) >= 0 Then
            logBody = "[hidden]"
        End If

        AppendCommLog("HTTP", "", lastUrlCalled, "RESPONSE", logBody, CInt(response.StatusCode), response.ReasonPhrase)

        If response.IsSuccessStatusCode = False Then
            Dim msg As String = "HTTP Error " & CInt(response.StatusCode).ToString & " - " & response.ReasonPhrase

            ' An empty body adds nothing, so the message is then just the code and reason, e.g.
            ' "HTTP Error 404 - Not Found".
            If String.IsNullOrEmpty(body) = False Then
                msg &= System.Environment.NewLine & body
            End If

            lastExceptionText = msg
            Throw New Exception(msg)
        End If

        Return body
    End Function


End Class
