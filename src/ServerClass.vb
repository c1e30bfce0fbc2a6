Imports System.Web
''' <summary>
''' Runs one server command as a sequence of HTTP steps. Status, progress, replies and results go
''' into the shared EditClass object, which a caller can watch while Go runs. Response and
''' ReadResponse run as asynchronous callbacks on other threads, while Go polls the request state
''' until it is marked completed.
''' </summary>
Public Class ServerClass
    ''' <summary>
    ''' Source of the edit object and of the game data that SetUrl reads for regimes, turn, winner
    ''' and game IDs.
    ''' </summary>
    Dim game As GameClass
    ''' <summary>
    ''' Same object as game.EditObj when the class is constructed. Every command input
    ''' (ServerCommand, credentials, upload bytes) is read from it, and every reply flag and list is
    ''' written back to it.
    ''' </summary>
    Dim e As EditClass

    ''' <summary>
    ''' Request for the current step. Go replaces it on every step, so it only ever refers to the
    ''' latest request.
    ''' </summary>
    Dim wr As System.Net.HttpWebRequest
    ''' <summary>
    ''' Built by SetUrl for the current step and read by Go just after. Go logs it before sending,
    ''' and WriteLog masks any password values in that log line.
    ''' </summary>
    Dim url As String
    ''' <summary>
    ''' Prefix for every endpoint except the rankings lookup. SetUrl appends a script name and query
    ''' string to it, so it is expected to end with a path separator.
    ''' </summary>
    Public baseurl As String = "defaultURL"
    ''' <summary>
    ''' Prefix used only for the CheckPlayer rankings query.
    ''' </summary>
    Public exchangebaseurl As String = "defaultExchangeURL"
    ''' <summary>
    ''' Appended as-is, without URL encoding, to the serial_information and logout queries.
    ''' </summary>
    Dim pbempassword As String = "defaultPass"
    ''' <summary>
    ''' When set, Go writes every sent URL and every received text to the server log.
    ''' </summary>
    Dim debug As Boolean = True

    ''' <summary>
    ''' Text handed from Go to ReadReceive for parsing. ReadResponse clears it on every callback, so
    ''' it only holds a final value once Go copies the accumulated text in after the poll loop.
    ''' </summary>
    Dim receive As String
    ''' <summary>
    ''' Created signaled by Go before each response begins. ReadResponse waits on it before touching
    ''' the buffers and sets it again before issuing the next read, so only one chunk is copied at a
    ''' time.
    ''' </summary>
    Dim auto As System.Threading.AutoResetEvent
    Dim manual As System.Threading.ManualResetEvent

    Public Sub New(ByVal tgame As GameClass)
        game = tgame
        e = game.EditObj
        ' Clears the lost-connection flag and the progress text, so a new server session starts
        ' without messages from an earlier one.
        e.ServerLostConnect = False
        e.ServerTextBuffer = ""

        If game.EditObj.donequest = 0 Then
            game.EditObj.donequest = 1
            game.EditObj.donequest = 2
        End If
    End Sub


    ''' <summary>
    ''' Per-request bundle passed as AsyncState through BeginGetResponse and BeginRead, so the
    ''' callbacks reach the request, stream, buffers and edit object without using this class's
    ''' fields. Go polls its completed and lastRead members.
    ''' </summary>
    Private Class WebRequestState
        Public Request As System.Net.WebRequest
        Public Response As System.Net.WebResponse
        Public RespStream As System.IO.Stream
        ''' <summary>
        ''' Receive buffer. VB arrays declare an upper bound, so this holds 131073 bytes, and each
        ''' BeginRead asks for at most 131072 of them.
        ''' </summary>
        Public buf(128 * 1024) As Byte
        Public headerRead As Boolean
        Public completed As Boolean
        ''' <summary>
        ''' Accumulated ASCII text for every command except PlayTurn. It stays Nothing if no text
        ''' chunk arrives, which ReadReceive turns into a reply of 99.
        ''' </summary>
        Public tempreceive As String
        ''' <summary>
        ''' Binary accumulator for PlayTurn downloads. The first PlayTurn chunk shrinks it to a
        ''' single element and then grows it in fixed steps.
        ''' </summary>
        Public upload(2048 * 1024 * 2) As Byte
        ''' <summary>
        ''' Count of valid bytes in upload. It is also the next write offset.
        ''' </summary>
        Public uploaddone As Long
        Public e As EditClass
        ''' <summary>
        ''' Marks that the PlayTurn buffers have been reset for this response, so the reset happens
        ''' once per request and not once per chunk.
        ''' </summary>
        Public responseStarted As Boolean

        ''' <summary>
        ''' Touched by every callback. While a cancel is pending, Go aborts the request only after
        ''' this timestamp is two seconds old.
        ''' </summary>
        Public lastRead As Date

        Public Sub New(ByVal newRequest As System.Net.WebRequest)
            Request = newRequest
            responseStarted = False
        End Sub

    End Class

    ''' <summary>
    ''' Callback for BeginGetResponse. On success it opens the response stream and starts the first
    ''' chunked read into state.buf, after which ReadResponse chains further reads. It never sets
    ''' completed itself: after a cancel or a WebException it leaves the cancel flag set, and Go's
    ''' poll loop ends the wait once lastRead is two seconds old.
    ''' </summary>
    Private Sub Response(ByVal ar As IAsyncResult)
        'Get the state object
        Dim j As Integer = 0
        Dim state As WebRequestState = CType(ar.AsyncState, WebRequestState)

        ' now do our work on the state object
        Dim req As System.Net.HttpWebRequest = CType(state.Request, System.Net.HttpWebRequest)
        state.lastRead = Now
        ' A cancel raised while the request was in flight is honoured before EndGetResponse, so no
        ' response stream is opened.
        If state.e.ServerOrderCancel Then
            If Not IsNothing(state.Response) Then state.Response.Close()
            req.Abort()
            state.e.ServerLostConnect = True
            Exit Sub
        End If

        'Get the response
        Try
            ' Only WebException is caught here. Connection failures and HTTP error statuses from
            ' EndGetResponse set the cancel flag, which makes Go report the step as cancelled.
            state.Response = req.EndGetResponse(ar)
            'Start reading the response
            state.RespStream = state.Response.GetResponseStream()
            state.RespStream.BeginRead(state.buf, 0, 128 * 1024, New AsyncCallback(AddressOf ReadResponse), state)
        Catch ex As System.Net.WebException
            state.e.ServerOrderCancel = True
            If Not IsNothing(state.Response) Then state.Response.Close()
            req.Abort()
            state.e.ServerLostConnect = True
        End Try
    End Sub


    ''' <summary>
    ''' Callback for each BeginRead. A positive byte count copies the chunk into state (as bytes for
    ''' PlayTurn, as ASCII text otherwise) and issues the next read. A zero count means the stream
    ''' has ended, so the state is marked completed. Completion is also reached when a text response
    ''' has delivered at least its ContentLength bytes, or when a read throws. Every exit path sets
    ''' auto or returns after setting it, so the next callback is never left blocked.
    ''' </summary>
    Private Sub ReadResponse(ByVal ar As IAsyncResult)
        receive = ""
        Dim j As Integer = 0
        Dim cl As Integer
        Dim state As WebRequestState = CType(ar.AsyncState, WebRequestState)
        Dim req As System.Net.HttpWebRequest = CType(state.Request, System.Net.HttpWebRequest)
        Dim resp As System.Net.WebResponse = state.Response

        Dim hasdata As Boolean
        Dim respStream As System.IO.Stream = state.RespStream
        Try
            state.lastRead = Now
            ' Zero means the server closed the stream. Any positive value is the number of bytes
            ' now valid at the start of state.buf.
            j = respStream.EndRead(ar)

            If j > 0 And state.completed = False Then
                ' Blocks until the previous callback has released the event. Go creates the event
                ' signaled, so the first chunk passes straight through.
                auto.WaitOne()

                ' PlayTurn responses carry a game file, so they are copied as raw bytes and skip
                ' the text accumulation below.
                If e.ServerCommand = ServerCommandType.PlayTurn Then
                    If state.responseStarted = False Then
                        state.e.ServerDownloadDone = 0
                        state.uploaddone = 0
                        ' Resets the binary buffer once per response. Together with the growth
                        ' rule below, a 131072-byte first chunk grows the buffer from upper bound
                        ' 0 to upper bound 1045876.
                        ReDim state.upload(0)
                        state.responseStarted = True
                    End If
                    ' The growth step of 1045876 exceeds the largest chunk (131072) plus the 32368
                    ' margin, so one growth per chunk always makes room. For example, with
                    ' uploaddone = 917504 and j = 131072 the sum 1080944 exceeds 1045876, and the
                    ' bound rises to 2091752.
                    If state.uploaddone + j + 32368 > state.upload.GetUpperBound(0) Then ReDim Preserve state.upload(state.upload.GetUpperBound(0) + 1045876)
                    state.e.ServerStatus = ServerStatusType.Receiving
                    For i As System.Int32 = 0 To j - 1
                        state.upload(state.uploaddone + i) = state.buf(i)
                    Next
                    state.uploaddone += j
                    ' Progress counter that callers can read while the download is running. It is
                    ' reset to zero on the first chunk.
                    state.e.ServerDownloadDone += j
                    GoTo finish
                End If

                If j > 0 Then
                    hasdata = True
                    e.ServerStatus = ServerStatusType.Receiving
                    ' Text replies are decoded as ASCII, so any byte above 127 becomes '?' in
                    ' tempreceive.
                    state.tempreceive += System.Text.Encoding.ASCII.GetString(state.buf, 0, j)
                    e = e
                End If
                GoTo finish

finish1step0:
                ' Backs off one millisecond while the stream reports it cannot be read, rechecking
                ' each time before reissuing a read.
                System.Threading.Thread.Sleep(1)
finish:
                If respStream.CanRead = False Then GoTo finish1step0
                ' now, we read again!
                auto.Set()
                respStream.BeginRead(state.buf, 0, 128 * 1024, New AsyncCallback(AddressOf ReadResponse), state)
                ' A cancel seen here closes the stream and aborts the request. The read already
                ' issued then fails or ends in its own callback.
                If e.ServerOrderCancel Then
                    state.e.ServerLostConnect = True
                    respStream.Close()
                    req.Abort()
                End If
                ' PlayTurn only finishes on a zero-byte read or a cancel, because its length is
                ' tracked in bytes and never compared with ContentLength.
                If e.ServerCommand = ServerCommandType.PlayTurn Then
                    If state.e.ServerOrderCancel Then
                        respStream.Close()
                        state.completed = True
                        state.Response = resp
                        state.e.ServerLostConnect = True
                        Exit Sub
                    End If
                Else
                    ' Text replies finish once the accumulated length reaches the header's
                    ' ContentLength. When the server sends no Content-Length header, ContentLength
                    ' is -1, so the first chunk already satisfies this test.
                    If resp.ContentLength <= state.tempreceive.Length Or e.ServerOrderCancel Then
                        respStream.Close()
                        state.completed = True
                        state.Response = resp
                        Exit Sub
                    End If
                End If

                Exit Sub
            Else
                ' done!

                respStream.Close()
                req.Abort()
                state.completed = True
                state.Response = resp
                state.e.ServerLostConnect = True

                auto.Set()
            End If

        Catch ex As Exception
            ' boom!
            e.ServerOrderCancel = True
            If Not IsNothing(respStream) Then respStream.Close()
            req.Abort()
            state.completed = True
            state.Response = resp
            auto.Set()
        End Try
    End Sub


    ''' <summary>
    ''' Runs the current ServerCommand step by step. Each step calls SetUrl, optionally posts
    ''' ServerUploadFile, sends the request asynchronously and polls until the callbacks mark it
    ''' completed. It then takes the text or binary result and any session cookie, and calls
    ''' ReadReceive, which sets the reply flags and may shorten the remaining steps. ServerStatus
    ''' moves through Sending, Receiving, Received and finally Completed.
    ''' </summary>
    Public Sub Go()
        e.ServerMessages = New MessageList
        ' Step counts per command: Refresh 2, Initialize 2, UploadInstance 3, Register 3,
        ' everything else 1.
        e.ServerCommandMaxStep = 1
        If e.ServerCommand = ServerCommandType.Refresh Then e.ServerCommandMaxStep = 2
        If e.ServerCommand = ServerCommandType.UploadInstance Then e.ServerCommandMaxStep = 3
        If e.ServerCommand = ServerCommandType.Initialize Then e.ServerCommandMaxStep = 2
        If e.ServerCommand = ServerCommandType.Register Then e.ServerCommandMaxStep = 3
        ' Keeps the planned step count, because SetUrl and ReadReceive lower ServerCommandMaxStep
        ' during the run.
        e.ServerCommandMaxStepOrig = e.ServerCommandMaxStep
        ' VB evaluates the To bound only once, when the loop starts, so lowering
        ' ServerCommandMaxStep later cannot shorten this loop by itself.
        For e.ServerCommandStep = 1 To e.ServerCommandMaxStep

            ' This guard is what actually skips the remaining steps. For example, a non-PbemSteam
            ' Register whose first reply is 0 sets the maximum to 1, and steps 2 and 3 then pass
            ' through without sending anything.
            If e.ServerCommandStep <= e.ServerCommandMaxStep Then
                receive = ""
                e.ServerStatus = ServerStatusType.Sending
                ' Must run before the upload block: SetUrl also fills in the step's progress text
                ' and failure defaults, and for a finished UploadInstance game it clears
                ' ServerUploadFile so that no POST is made.
                SetUrl()
                If debug Then WriteLog("SEND: " & url)
                e.ServerStatus = ServerStatusType.Sending
                e.ServerStatusStartTime = Date.Now
                wr = System.Net.HttpWebRequest.Create(url)
                wr.Timeout = 9000
                ' Echoes the cookie captured from an earlier Set-Cookie header, so every step
                ' after a login shares the server session.
                If e.ServerCookieValue <> "" Then wr.Headers.Add(Net.HttpRequestHeader.Cookie, e.ServerCookieValue)

                ' VB binds And tighter than Or, so the upload happens for every Challenge step,
                ' and for UploadInstance only on step 3.
                If e.ServerCommand = ServerCommandType.Challenge Or
            e.ServerCommand = ServerCommandType.UploadInstance And
            e.ServerCommandStep = 3 Then
                    If Not IsNothing(e.ServerUploadFile) Then

                        Dim boundary As String = "----------------------------" & DateTime.Now.Ticks.ToString("x")

                        wr.Method = "POST"
                        wr.ContentType = "myHttpWebRequest.ContentType = ""application/x-www-form-urlencoded"""
                        ' The POST uses a much longer timeout than the 9000 ms set for ordinary
                        ' requests.
                        wr.Timeout = 320000
                        Dim i As Integer
                        ' The body length is the array's upper bound plus one, which is the exact
                        ' byte count of ServerUploadFile.
                        wr.ContentLength = e.ServerUploadFile.GetUpperBound(0) + 1
                        e.ServerUploadSize = wr.ContentLength

                        Dim requestStream As System.IO.Stream = wr.GetRequestStream()
                        Dim bytesread As Integer
                        Dim uploadme(1024) As Byte

                        ' Writes the file in slices of at most 1024 bytes, updating
                        ' ServerUploadDone after each one. For a 2500-byte file the slices are
                        ' 1024, 1024 and 452, and bytesread ends at 2500.
                        Do While bytesread < e.ServerUploadFile.GetUpperBound(0) + 1
                            Dim k As Integer = 0
                            For i = bytesread To bytesread + 1023
                                ' The test uses bytesread + k, which equals i here, so the last
                                ' slice stops copying at the final byte of the file.
                                If bytesread + k <= e.ServerUploadFile.GetUpperBound(0) Then
                                    uploadme(k) = e.ServerUploadFile(i)
                                    k += 1
                                Else
                                    k = k
                                End If
                            Next
                            requestStream.Write(uploadme, 0, k)
                            bytesread += k
                            e.ServerUploadDone = bytesread

                            ' A cancel raised during the upload aborts the request and leaves the
                            ' request stream open. The check below then skips the response phase
                            ' entirely.
                            If e.ServerOrderCancel Then
                                wr.Abort()
                                Exit Do
                            End If
                        Loop

                        If e.ServerOrderCancel = False Then requestStream.Close()
                    End If
                End If


                receive = ""
                Dim buf(8192) As Byte

                Dim nBuf As Integer = 0
                Dim state As New WebRequestState(wr)
                state.e = e

                If e.ServerOrderCancel = False Then
                    ' A fresh signaled event per request ensures that an event left unsignaled by
                    ' an earlier request cannot block the first chunk of this one.
                    auto = New System.Threading.AutoResetEvent(True)
                    wr.BeginGetResponse(New AsyncCallback(AddressOf Response), state)
                    ' Starts the two-second cancel window from the moment the request is sent.
                    state.lastRead = Now

                    ' check for result
                    Do While state.completed = False
                        ' Busy-waits on completed, which is set by ReadResponse or by the cancel
                        ' branch below. 20000000 ticks of 100 ns each make two seconds without any
                        ' callback activity.
                        System.Threading.Thread.Sleep(1)
                        If e.ServerOrderCancel Then
                            If Now.Ticks - 20000000 > state.lastRead.Ticks Then
                                state.Request.Abort()
                                state.completed = True
                            End If
                        End If

                    Loop


                    ' Only text commands fill tempreceive. For PlayTurn this is Nothing, unless
                    ' the bytes are reinterpreted as text below.
                    receive = state.tempreceive

                    If (e.ServerCommand = ServerCommandType.PlayTurn And
                        e.ServerCommandStep = 1) Then

                        ' A PlayTurn download shorter than 99 bytes is treated as a text reply
                        ' from the server, not as a game file. For example, a 40-byte reply goes
                        ' to ReadReceive for its code, while a 500000-byte reply is copied into
                        ' ServerDownloadFile and leaves receive as Nothing.
                        If state.uploaddone < 99 Then
                            receive = System.Text.Encoding.ASCII.GetString(state.upload, 0, state.uploaddone)
                        Else
                            ReDim state.e.ServerDownloadFile(state.uploaddone - 1)
                            For i As Integer = 0 To state.uploaddone - 1
                                state.e.ServerDownloadFile(i) = state.upload(i)
                            Next
                        End If
                    End If

                    If Not e.ServerOrderCancel Then
                        Dim resp As System.Net.HttpWebResponse
                        resp = state.Response

                        ' Scans every response header by index, so if several Set-Cookie entries
                        ' occur the last one wins.
                        If resp.Headers.Count > 0 Then
                            Dim setCookieHeaderIndex As Integer
                            For setCookieHeaderIndex = 0 To resp.Headers.Count - 1
                                Dim KeyName As String = resp.Headers.Keys(setCookieHeaderIndex)
                                If KeyName = "Set-Cookie" Then
                                    Dim strCookieHeader As String = resp.Headers(setCookieHeaderIndex)
                                    ' Keeps the text up to and including the first semicolon. For
                                    ' example, "sid=abc; path=/" becomes "sid=abc;". With no
                                    ' semicolon, IndexOf gives -1, the length is 0, and the stored
                                    ' cookie becomes empty.
                                    Dim cookieVal As String = Mid(strCookieHeader, 1, strCookieHeader.IndexOf(";") + 1)
                                    e.ServerCookieValue = cookieVal
                                End If
                            Next
                        End If
                    Else
                        ' Code 99 is mapped to 900 by ReadReceive, so a cancel is reported in the
                        ' same way as a lost connection.
                        receive = "99 ***CANCELLED BY CLIENT***"
                    End If
                Else
                    receive = "99 ***CANCELLED BY CLIENT***"
                End If
                state = Nothing
                e.ServerStatus = ServerStatusType.Received
                If debug Then WriteLog("RECV: " & receive)

                ' ReadReceive runs on every step that sends, including cancelled ones. The flags
                ' it sets decide whether later steps are sent.
                ReadReceive()
            End If
        Next

        ' Drops the upload bytes after every run, so a later command never resends an old file.
        e.ServerUploadFile = Nothing
        e.ServerStatus = ServerStatusType.Completed
    End Sub

    ''' <summary>
    ''' Aborts the request held in a WebRequestState when its wait has timed out. It ignores the
    ''' call when the state is Nothing or when it did not time out.
    ''' </summary>
    Private Sub ScanTimeoutCallback(ByRef state As Object, ByVal timedOut As Boolean)
        If timedOut Then
            Dim myrequestState As WebRequestState
            myrequestState = CType(state, WebRequestState)

            If (myrequestState Is Nothing) = False Then
                myrequestState.Request.Abort()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds url for the current ServerCommand and ServerCommandStep, choosing the endpoint by
    ''' command, step and the PbemSteam flag. Each matched step appends a progress line to
    ''' ServerTextBuffer and presets the matching reply to failure, so ReadReceive only has to
    ''' switch it to success. A command step with no branch here leaves url as the bare base
    ''' address. A pending cancel overrides everything at the end.
    ''' </summary>
    Public Sub SetUrl()
        If game.EditObj.PbemSteam Then
            If e.ServerCommand = ServerCommandType.Initialize Then
                url = baseurl
                If e.ServerCommandStep = 1 Then
                    e.ServerTextBuffer &= "Checking username+password..." & vbCrLf
                    e.ServerAuthReply = ServerAuthReplyType.AuthFailure
                    ' A serial equal to this literal is not sent. The query uses
                    ' client_serial=new, so the server issues a serial, which ReadReceive then
                    ' stores.
                    If game.EditObj.PbemSerial = "0000-0000-0000-0000" Then
                        url &= "auth_steam.php?client_serial=new&login=" & System.Web.HttpUtility.UrlEncode(game.EditObj.PbemUserName) & "&password=" & System.Web.HttpUtility.UrlEncode(game.EditObj.PbemPassword)
                    Else
                        url &= "auth_steam.php?client_serial=" & System.Web.HttpUtility.UrlEncode(game.EditObj.PbemSerial) & "&login=" & System.Web.HttpUtility.UrlEncode(game.EditObj.PbemUserName) & "&password=" & System.Web.HttpUtility.UrlEncode(game.EditObj.PbemPassword)
                    End If
                End If
            End If
        End If
        If game.EditObj.PbemSteam = False Then
            If e.ServerCommand = ServerCommandType.Initialize Then
                url = baseurl
                If e.ServerCommandStep = 1 Then
                    e.ServerTextBuffer &= "Checking serial number..." & vbCrLf
                    e.ServerSerialReply = ServerSerialReplyType.SerialFailure
                    ' pbempassword goes in unencoded, while the serial and the user credentials
                    ' are URL-encoded.
                    url &= "serial_information.php?serial_num=" & System.Web.HttpUtility.UrlEncode(game.EditObj.PbemSerial) & "&password=" & pbempassword
                End If
                If e.ServerCommandStep = 2 Then
                    e.ServerTextBuffer &= "Checking username+password..." & vbCrLf
                    e.ServerAuthReply = ServerAuthReplyType.AuthFailure
                    url &= "auth_steam.php?client_serial=" & System.Web.HttpUtility.UrlEncode(game.EditObj.PbemSerial) & "&login=" & System.Web.HttpUtility.UrlEncode(game.EditObj.PbemUserName) & "&password=" & System.Web.HttpUtility.UrlEncode(game.EditObj.PbemPassword)
                End If
            End If
        End If

        ' With PbemSteam, Register takes two steps: create the account, then log in with
        ' client_serial=new to obtain a serial. ReadReceive caps the run at two steps.
        If game.EditObj.PbemSteam Then
            If e.ServerCommand = ServerCommandType.Register Then
                url = baseurl
                If e.ServerCommandStep = 1 Then
                    e.ServerTextBuffer &= "Registering serial number..." & vbCrLf
                    e.ServerRegisterReply = ServerRegisterReplyType.RegisterationFailure
                    url &= "register_steam.php?login=" & System.Web.HttpUtility.UrlEncode(game.EditObj.PbemUserName) & "&password=" & System.Web.HttpUtility.UrlEncode(game.EditObj.PbemPassword) & "&email=" & System.Web.HttpUtility.UrlEncode(game.EditObj.PbemEmail)
                ElseIf e.ServerCommandStep = 2 Then
                    e.ServerTextBuffer &= "Checking user/pass..." & vbCrLf
                    e.ServerAuthReply = ServerAuthReplyType.AuthFailure
                    url &= "auth_steam.php?client_serial=new&login=" & System.Web.HttpUtility.UrlEncode(game.EditObj.PbemUserName) & "&password=" & System.Web.HttpUtility.UrlEncode(game.EditObj.PbemPassword)
                End If
            End If
        End If
        ' Without PbemSteam, Register first checks the serial. Only a reply of 5 (serial not yet
        ' registered) lets steps 2 and 3 register and then log in.
        If game.EditObj.PbemSteam = False Then
            If e.ServerCommand = ServerCommandType.Register Then
                url = baseurl
                If e.ServerCommandStep = 1 Then
                    e.ServerTextBuffer &= "Checking serial number..." & vbCrLf
                    e.ServerSerialReply = ServerSerialReplyType.SerialFailure
                    url &= "serial_information.php?serial_num=" & System.Web.HttpUtility.UrlEncode(game.EditObj.PbemSerial) & "&password=" & pbempassword
                ElseIf e.ServerCommandStep = 2 Then
                    e.ServerTextBuffer &= "Registering serial number..." & vbCrLf
                    e.ServerRegisterReply = ServerRegisterReplyType.RegisterationFailure
                    url &= "register.php?serial_num=" & System.Web.HttpUtility.UrlEncode(game.EditObj.PbemSerial) & "&login=" & System.Web.HttpUtility.UrlEncode(game.EditObj.PbemUserName) & "&password=" & System.Web.HttpUtility.UrlEncode(game.EditObj.PbemPassword) & "&email=" & System.Web.HttpUtility.UrlEncode(game.EditObj.PbemEmail)
                ElseIf e.ServerCommandStep = 3 Then
                    e.ServerTextBuffer &= "Checking user/pass..." & vbCrLf
                    e.ServerAuthReply = ServerAuthReplyType.AuthFailure
                    url &= "auth_steam.php?client_serial=" & System.Web.HttpUtility.UrlEncode(game.EditObj.PbemSerial) & "&login=" & System.Web.HttpUtility.UrlEncode(game.EditObj.PbemUserName) & "&password=" & System.Web.HttpUtility.UrlEncode(game.EditObj.PbemPassword)
                End If
            End If
        End If

        If game.EditObj.PbemSteam Then
            If e.ServerCommand = ServerCommandType.Login Then
                url = baseurl
                If e.ServerCommandStep = 1 Then
                    e.ServerTextBuffer &= "Checking user/pass..." & vbCrLf
                    e.ServerAuthReply = ServerAuthReplyType.AuthFailure
                    If game.EditObj.PbemSerial = "0000-0000-0000-0000" Then
                        url &= "auth_steam.php?client_serial=new&login=" & System.Web.HttpUtility.UrlEncode(game.EditObj.PbemUserName) & "&password=" & System.Web.HttpUtility.UrlEncode(game.EditObj.PbemPassword)
                    Else
                        url &= "auth_steam.php?client_serial=" & System.Web.HttpUtility.UrlEncode(game.EditObj.PbemSerial) & "&login=" & System.Web.HttpUtility.UrlEncode(game.EditObj.PbemUserName) & "&password=" & System.Web.HttpUtility.UrlEncode(game.EditObj.PbemPassword)
                    End If
                End If
            End If
        End If
        If game.EditObj.PbemSteam = False Then
            If e.ServerCommand = ServerCommandType.Login Then
                url = baseurl
                If e.ServerCommandStep = 1 Then
                    e.ServerTextBuffer &= "Checking user/pass..." & vbCrLf
                    e.ServerAuthReply = ServerAuthReplyType.AuthFailure
                    url &= "auth.php?serial_num=" & System.Web.HttpUtility.UrlEncode(game.EditObj.PbemSerial) & "&login=" & System.Web.HttpUtility.UrlEncode(game.EditObj.PbemUserName) & "&password=" & System.Web.HttpUtility.UrlEncode(game.EditObj.PbemPassword)
                End If
            End If
        End If

        ' The only command served from exchangebaseurl and not from baseurl.
        If e.ServerCommand = ServerCommandType.CheckPlayer Then
            url = exchangebaseurl
            If e.ServerCommandStep = 1 Then
                e.ServerTextBuffer &= "Checking info on a player..." & vbCrLf
                e.ServerGenericReply = ServerGenericReplyType.Failure
                url &= "rankings.php?login=" & System.Web.HttpUtility.UrlEncode(game.EditObj.PbemCheckPlayer)
            End If
        End If


        If e.ServerCommand = ServerCommandType.Refresh Then
            url = baseurl
            If e.ServerCommandStep = 1 Then
                e.ServerTextBuffer &= "Updating challenges..." & vbCrLf
                e.ServerGenericReply = ServerGenericReplyType.Failure
                url &= "list_challenges.php"
            End If
            If e.ServerCommandStep = 2 Then
                e.ServerTextBuffer &= "Updating running games..." & vbCrLf
                e.ServerGenericReply = ServerGenericReplyType.Failure
                url &= "games_list.php"
            End If
        End If

        If e.ServerCommand = ServerCommandType.Logout Then
            url = baseurl
            If e.ServerCommandStep = 1 Then
                e.ServerTextBuffer &= "Logging out..." & vbCrLf
                e.ServerGenericReply = ServerGenericReplyType.Failure
                url &= "logout.php?password=" & pbempassword & "&serial_num=" & System.Web.HttpUtility.UrlEncode(game.EditObj.PbemSerial)
            End If
        End If

        If e.ServerCommand = ServerCommandType.AcceptChallenge Then
            url = baseurl
            If e.ServerCommandStep = 1 Then
                e.ServerTextBuffer &= "Accepting a challenge..." & vbCrLf
                e.ServerGenericReply = ServerGenericReplyType.Failure
                ' The challenge password is added only when one is set, so an empty password sends
                ' no ChallengePassword parameter.
                If game.EditObj.PbemPrivatePassword.Length > 0 Then
                    url &= "accept_challenge.php?ChallengeID=" & System.Web.HttpUtility.UrlEncode(game.EditObj.PbemChallengeID) & "&ChallengePassword=" & System.Web.HttpUtility.UrlEncode(game.EditObj.PbemPrivatePassword)
                Else
                    url &= "accept_challenge.php?ChallengeID=" & System.Web.HttpUtility.UrlEncode(game.EditObj.PbemChallengeID)
                End If
            End If
        End If
        If e.ServerCommand = ServerCommandType.CancelChallenge Then
            url = baseurl
            If e.ServerCommandStep = 1 Then
                e.ServerTextBuffer &= "Cancelling a challenge..." & vbCrLf
                e.ServerGenericReply = ServerGenericReplyType.Failure
                url &= "cancel_challenge.php?ChallengeID=" & System.Web.HttpUtility.UrlEncode(game.EditObj.PbemChallengeID)
            End If
        End If
        If e.ServerCommand = ServerCommandType.PlayTurn Then
            url = baseurl
            If e.ServerCommandStep = 1 Then
                e.ServerTextBuffer &= "Playing a turn (downloading game file)..." & vbCrLf
                e.ServerGenericReply = ServerGenericReplyType.Failure
                url &= "download_instance.php?InstanceID=" & System.Web.HttpUtility.UrlEncode(game.EditObj.PbemGameID)
            End If
        End If
        If e.ServerCommand = ServerCommandType.Claim Then
            url = baseurl
            If e.ServerCommandStep = 1 Then
                e.ServerTextBuffer &= "Claiming a game..." & vbCrLf
                e.ServerGenericReply = ServerGenericReplyType.Failure
                ' Reads the game ID from e and not from game.EditObj. The constructor makes these
                ' the same object.
                url &= "claim_old_game.php?InstanceID=" & System.Web.HttpUtility.UrlEncode(e.PbemGameID)
            End If
        End If
        If e.ServerCommand = ServerCommandType.Challenge Then
            url = baseurl
            If e.ServerCommandStep = 1 Then
                Dim ChallengerSide As Integer = 1
                Dim FirstPlayerSide As Integer = 1

                ' Takes the first awake, non-AI regime that has a PbemPlayer of 1 or 2, and makes
                ' that player move first. ChallengerSide is 1 in every case, and both values stay
                ' 1 if no regime matches.
                For i As Integer = 0 To game.Data.RegimeCounter
                    If game.Data.RegimeObj(i).Sleep = False And game.Data.RegimeObj(i).AI = False Then
                        If game.Data.RegimeObj(i).PbemPlayer = 1 Then
                            ChallengerSide = 1
                            FirstPlayerSide = 1
                            Exit For
                        ElseIf game.Data.RegimeObj(i).PbemPlayer = 2 Then
                            ChallengerSide = 1
                            FirstPlayerSide = 2
                            Exit For
                        End If
                    End If
                Next

                e.ServerTextBuffer &= "Issuing a challenge..." & vbCrLf
                e.ServerGenericReply = ServerGenericReplyType.Failure
                url &= "issue_challenge.php?"
                url &= "GameName=" & System.Web.HttpUtility.UrlEncode(game.EditObj.PbemTitle)
                If game.EditObj.PbemPrivatePassword.Length > 0 Then
                    url &= "&ChallengePassword=" & System.Web.HttpUtility.UrlEncode(game.EditObj.PbemPrivatePassword)
                End If
                url &= "&ChallengerSide=" & System.Web.HttpUtility.UrlEncode(ChallengerSide)
                url &= "&FirstPlayerSide=" & System.Web.HttpUtility.UrlEncode(FirstPlayerSide)
                url &= "&ProductID=" & System.Web.HttpUtility.UrlEncode("0")
                url &= "&ArmyName=" & System.Web.HttpUtility.UrlEncode(game.Data.RegimeObj(0).Name)
                url &= "&ArmyPoints=" & System.Web.HttpUtility.UrlEncode("0")
                url &= "&ShowName=" & System.Web.HttpUtility.UrlEncode("1")
                url &= "&MiscData=" & System.Web.HttpUtility.UrlEncode(game.EditObj.PbemMiscString)
                ' FileSize is computed the same way as the POST ContentLength in Go, so the
                ' declared size matches the body that is sent.
                url &= "&FileSize=" & System.Web.HttpUtility.UrlEncode(Trim(Str(game.EditObj.ServerUploadFile.GetUpperBound(0) + 1)))
            End If
        End If


        If e.ServerCommand = ServerCommandType.UploadInstance Then
            url = baseurl
            ' skip is always 0, so step numbers map directly onto the three phases: serial check,
            ' login, upload.
            Dim skip As Integer = 0

            If e.ServerCommandStep + skip = 1 Then
                e.ServerTextBuffer &= "Checking serial number..." & vbCrLf
                e.ServerSerialReply = ServerSerialReplyType.SerialFailure
                url &= "serial_information.php?serial_num=" & System.Web.HttpUtility.UrlEncode(game.EditObj.PbemSerial) & "&password=YOUR_EXCHANGE_PASSWORD"
            End If
            If e.ServerCommandStep + skip = 2 Then
                e.ServerTextBuffer &= "Checking username+password..." & vbCrLf
                e.ServerAuthReply = ServerAuthReplyType.AuthFailure
                ' Both branches build the same auth_steam query, so the PbemSteam flag does not
                ' change this step's URL.
                If game.EditObj.PbemSteam Then
                    url &= "auth_steam.php?client_serial=" & System.Web.HttpUtility.UrlEncode(game.EditObj.PbemSerial) & "&login=" & System.Web.HttpUtility.UrlEncode(game.EditObj.PbemUserName) & "&password=" & System.Web.HttpUtility.UrlEncode(game.EditObj.PbemPassword)
                Else
                    url &= "auth_steam.php?client_serial=" & System.Web.HttpUtility.UrlEncode(game.EditObj.PbemSerial) & "&login=" & System.Web.HttpUtility.UrlEncode(game.EditObj.PbemUserName) & "&password=" & System.Web.HttpUtility.UrlEncode(game.EditObj.PbemPassword)
                End If
            End If
            If e.ServerCommandStep + skip = 3 Then
                e.ServerGenericReply = ServerGenericReplyType.Failure
                If game.Data.PbemGameOver = 1 Then
                    e.ServerTextBuffer &= "Marking finished game as viewed..." & vbCrLf
                    url &= "mark_game_viewed.php?"
                    url &= "InstanceID=" & System.Web.HttpUtility.UrlEncode(game.Data.PbemGameID)
                    url &= "&Viewed=" & System.Web.HttpUtility.UrlEncode("1")
                    ' Clearing the upload here, before Go's upload block, makes the mark-viewed
                    ' step a plain request with no POST body.
                    e.ServerUploadFile = Nothing
                Else
                    e.ServerTextBuffer &= "Uploading turn..." & vbCrLf
                    url &= "upload_instance.php?"
                    url &= "GameInstanceID=" & System.Web.HttpUtility.UrlEncode(game.Data.PbemGameID)
                    ' The next player to receive the game is taken from the PbemPlayer value of
                    ' the current turn's regime: 1 selects PbemPlayer1, anything else PbemPlayer2.
                    If game.Data.RegimeObj(game.Data.Turn).PbemPlayer = 1 Then
                        url &= "&PlayerToUserName=" & System.Web.HttpUtility.UrlEncode(game.Data.PbemPlayer1)
                    Else
                        url &= "&PlayerToUserName=" & System.Web.HttpUtility.UrlEncode(game.Data.PbemPlayer2)
                    End If
                    url &= "&TurnNo=" & System.Web.HttpUtility.UrlEncode(game.Data.Round)
                    ' A game counts as over when there is a winner (LastWinner not -1) or a draw,
                    ' and the result fields below are then added as well.
                    If game.Data.LastWinner > -1 Or game.Data.PbemDrawGame = 1 Then
                        url &= "&GameOver=" & System.Web.HttpUtility.UrlEncode("1")
                    Else
                        url &= "&GameOver=" & System.Web.HttpUtility.UrlEncode("0")
                    End If

                    url &= "&AccepterArmyName=" & System.Web.HttpUtility.UrlEncode("n/a")
                    url &= "&FileSize=" & System.Web.HttpUtility.UrlEncode(Trim(Str(game.EditObj.ServerUploadFile.GetUpperBound(0) + 1)))
                    If game.Data.LastWinner > -1 Or game.Data.PbemDrawGame = 1 Then
                        ' A draw reports a loss for both players. Otherwise the side that did not
                        ' hold the winning regime's PbemPlayer number is given the loss.
                        If game.Data.PbemDrawGame = 1 Then
                            url &= "&Player1Losses=" & System.Web.HttpUtility.UrlEncode("1")
                            url &= "&Player2Losses=" & System.Web.HttpUtility.UrlEncode("1")
                        ElseIf game.Data.RegimeObj(game.Data.LastWinner).PbemPlayer = 1 Then
                            url &= "&Player1Losses=" & System.Web.HttpUtility.UrlEncode("0")
                            url &= "&Player2Losses=" & System.Web.HttpUtility.UrlEncode("1")
                        Else
                            url &= "&Player1Losses=" & System.Web.HttpUtility.UrlEncode("1")
                            url &= "&Player2Losses=" & System.Web.HttpUtility.UrlEncode("0")
                        End If
                        url &= "&Resigned=" & System.Web.HttpUtility.UrlEncode("0")
                        url &= "&ScorePlayer1=" & System.Web.HttpUtility.UrlEncode("0")
                    End If


                End If
            End If
        End If
        ' A cancel at this point sets the step limit to 0, so Go's guard skips every remaining
        ' step. The current step still sends to the bare base address.
        If e.ServerOrderCancel Then
            url = baseurl
            e.ServerCommandMaxStep = 0
        End If
    End Sub


    ''' <summary>
    ''' Parses the reply for the current step. The first line starts with a two-digit code, where 0
    ''' means success and 900 means a missing or unusable reply; later lines hold CSV records. It
    ''' maps the code onto EditClass reply flags, can save a newly issued serial, builds the
    ''' challenge and running-game lists, and lowers ServerCommandMaxStep so Go skips steps that no
    ''' longer make sense.
    ''' </summary>
    Public Sub ReadReceive()
        WriteLog("READING")
        ' Nothing arrives here when no text chunk was received. Non-PlayTurn commands then get a
        ' 99 code, while PlayTurn is treated as an empty reply, meaning its file went to
        ' ServerDownloadFile.
        If IsNothing(receive) Then
            receive = "99 ***ZERO LENGTH STRING RETURNED BY PBEM++ SERVER***"
            If e.ServerCommand = ServerCommandType.PlayTurn Then
                receive = ""
            End If
        End If

        ' A PlayTurn that carries no text has its binary file already in ServerDownloadFile, so it
        ' is reported as a success without further parsing.
        If e.ServerCommand = ServerCommandType.PlayTurn And receive = "" Then
            e.ServerStatus = ServerStatusType.Completed
            e.ServerGenericReply = ServerGenericReplyType.Succes
            Exit Sub
        End If


        Dim serverReply As Integer

        Dim strAr() As String = receive.Split(ControlChars.Lf)
        Dim strReply As String = strAr(0)  'two digits in first line are replycode

        ' A first character that is not a digit gives 900. Otherwise Val reads the first two
        ' characters: "05..." gives 5, and "0x..." gives 0, because Val stops at the first
        ' non-numeric character.
        If Microsoft.VisualBasic.AscW(Microsoft.VisualBasic.Left(strReply, 1)) < Microsoft.VisualBasic.AscW("0") Or Microsoft.VisualBasic.AscW(Microsoft.VisualBasic.Left(strReply, 1)) > Microsoft.VisualBasic.AscW("9") Then
            serverReply = 900
        Else
            serverReply = Val(Microsoft.VisualBasic.Left(strReply, 2))
        End If
        ' The 99 used for client cancels and empty replies is folded into 900, so callers test one
        ' code for every failed round trip.
        If serverReply = 99 Then serverReply = 900
        e.ServerExactErrorCode = serverReply


        Dim i, j As Integer
        'first see if the html contains information at all
        i = strAr.GetUpperBound(0)  'line count
        While strAr(i).Length = 0
            i -= 1
        End While

        WriteLog("READING: CODE: " & serverReply.ToString & ", MAXLINE: " & i.ToString & ", SERVERCOMMAND: " & e.ServerCommand.ToString & ", SERVERCOMMANDSTEP: " & e.ServerCommandStep.ToString)
        ' Clears the flag that ReadResponse raises at every end of stream, so only a 900 reply can
        ' leave it set.
        e.ServerLostConnect = False

        If e.ServerCommand = ServerCommandType.Initialize Then
            ' A PbemSteam user without an existing account authenticates in one step and receives
            ' a serial, so the run is capped at one step whatever the reply.
            If (game.EditObj.PbemSteam = True And game.EditObj.PbemAlreadyAccount = False) Then
                'steam
                If e.ServerCommandStep = 1 Then
                    If serverReply = 0 Then
                        e.ServerAuthReply = ServerAuthReplyType.AuthSucces
                        e.ServerSerialReply = ServerSerialReplyType.SerialRegistered
                        ' The serial is everything after the two-digit code on the first line. It
                        ' is persisted at once to editobj.txt.
                        game.EditObj.PbemSerial = Mid(strAr(0), 3)
                        game.EditObj.Save("editobj.txt")
                    Else
                        e.ServerAuthReply = ServerAuthReplyType.AuthFailure
                        e.ServerSerialReply = ServerSerialReplyType.SerialNotRegistered
                    End If
                End If

                e.ServerCommandMaxStep = 1
                'pbem
            Else
                If e.ServerCommandStep = 1 Then
                    If serverReply = 0 Then
                        e.ServerSerialReply = ServerSerialReplyType.SerialRegistered
                        e.ServerRegisterUserNameReply = Mid(strAr(0), 3)
                    ElseIf serverReply = 5 Then
                        e.ServerSerialReply = ServerSerialReplyType.SerialNotRegistered
                        e.ServerCommandMaxStep = 1
                    ElseIf serverReply = 900 Then
                        e.ServerSerialReply = ServerSerialReplyType.NoConnection
                        e.ServerLostConnect = True
                        e.ServerCommandMaxStep = 1
                    Else
                        If game.EditObj.PbemSteam Then
                            e.ServerSerialReply = ServerSerialReplyType.SerialNotRegistered
                        Else
                            e.ServerSerialReply = ServerSerialReplyType.SerialFailure
                        End If
                        e.ServerCommandMaxStep = 1
                    End If
                ElseIf e.ServerCommandStep = 2 Then
                    If serverReply = 0 Then
                        e.ServerAuthReply = ServerAuthReplyType.AuthSucces
                    Else
                        e.ServerAuthReply = ServerAuthReplyType.AuthFailure
                    End If
                End If
            End If
        End If

        ' ReadReceive mirrors the step plans built in SetUrl. Each failure lowers the step limit
        ' to 1, so the rest of the registration is skipped.
        If e.ServerCommand = ServerCommandType.Register Then
            If game.EditObj.PbemSteam Then
                If e.ServerCommandStep = 1 Then
                    If serverReply = 0 Then
                        e.ServerRegisterReply = ServerRegisterReplyType.RegisterationSucces
                    Else
                        e.ServerRegisterReply = ServerRegisterReplyType.RegisterationFailure
                        e.ServerAuthReply = ServerAuthReplyType.AuthFailure
                        e.ServerCommandMaxStep = 1
                    End If
                ElseIf e.ServerCommandStep = 2 Then
                    If serverReply = 0 Then
                        e.ServerAuthReply = ServerAuthReplyType.AuthSucces
                        game.EditObj.PbemSerial = Mid(strAr(0), 3)
                        game.EditObj.Save("editobj.txt")
                    Else
                        e.ServerAuthReply = ServerAuthReplyType.AuthFailure
                    End If
                    ' Two is the last PbemSteam Register step, so this stops Go from running a
                    ' third.
                    e.ServerCommandMaxStep = 2
                End If
            ElseIf game.EditObj.PbemSteam = False Then
                If e.ServerCommandStep = 1 Then
                    ' Under this branch, a serial that is already registered returns its user name
                    ' after the code, and registration stops after step 1.
                    If serverReply = 0 Then
                        e.ServerSerialReply = ServerSerialReplyType.SerialRegistered
                        e.ServerRegisterUserNameReply = Mid(strAr(0), 3)
                        e.ServerCommandMaxStep = 1
                    ElseIf serverReply = 5 Then
                        e.ServerSerialReply = ServerSerialReplyType.SerialNotRegistered
                    Else
                        e.ServerSerialReply = ServerSerialReplyType.SerialFailure
                        e.ServerCommandMaxStep = 1
                    End If
                ElseIf e.ServerCommandStep = 2 Then
                    If serverReply = 0 Then
                        e.ServerRegisterReply = ServerRegisterReplyType.RegisterationSucces
                    Else
                        e.ServerRegisterReply = ServerRegisterReplyType.RegisterationFailure
                        e.ServerAuthReply = ServerAuthReplyType.AuthFailure
                        e.ServerCommandMaxStep = 1
                    End If
                ElseIf e.ServerCommandStep = 3 Then
                    If serverReply = 0 Then
                        e.ServerAuthReply = ServerAuthReplyType.AuthSucces
                    Else
                        e.ServerAuthReply = ServerAuthReplyType.AuthFailure
                    End If
                End If
            End If
        End If


        If e.ServerCommand = ServerCommandType.Login Then
            If e.ServerCommandStep = 1 Then
                If serverReply = 0 Then
                    e.ServerAuthReply = ServerAuthReplyType.AuthSucces
                    If game.EditObj.PbemSteam Then
                        game.EditObj.PbemSerial = Mid(strAr(0), 3)
                        game.EditObj.Save("editobj.txt")
                    End If
                Else
                    e.ServerAuthReply = ServerAuthReplyType.AuthFailure
                End If
            End If
        End If

        If e.ServerCommand = ServerCommandType.Logout Then
            If e.ServerCommandStep = 1 Then
                If serverReply = 0 Then
                    e.ServerGenericReply = ServerGenericReplyType.Succes
                    e.ServerAuthReply = ServerAuthReplyType.AuthFailure
                    ' A successful logout clears the authentication and both lists, so nothing
                    ' from the old session remains visible.
                    e.ServerRunningGameList = Nothing
                    e.ServerChallengeList = Nothing
                Else
                    e.ServerGenericReply = ServerGenericReplyType.Failure
                End If
            End If
        End If

        If e.ServerCommand = ServerCommandType.CheckPlayer Then
            If e.ServerCommandStep = 1 Then
                If serverReply = 0 Then
                    e.ServerGenericReply = ServerGenericReplyType.Succes
                Else
                    e.ServerGenericReply = ServerGenericReplyType.Failure
                    e.ServerCommandMaxStep = 1
                End If
            End If
        End If

        If e.ServerCommand = ServerCommandType.Refresh Then
            If e.ServerCommandStep = 1 Then
                If serverReply = 0 Then
                    e.ServerGenericReply = ServerGenericReplyType.Succes
                    ' Sizes the list to the i record lines. A reply holding only the code line
                    ' gives i = 0, and ReDim (0 To -1) produces an empty list.
                    ReDim e.ServerChallengeList(0 To i - 1)
                    For j = 1 To i
                        e.ServerChallengeList(j - 1) = New ChallengeClass

                        ' Each record has at least 12 comma-separated fields. Quoted text fields
                        ' lose their first and last character through Mid, so "\"Bob\"" becomes
                        ' Bob, while miscData is kept whole.
                        Dim strAr2() As String = strAr(j).Split(",")
                        e.ServerChallengeList(j - 1).challengeID = CInt(strAr2(0))
                        e.ServerChallengeList(j - 1).challengerUserName = Mid(strAr2(1), 2, Strings.Len(strAr2(1)) - 2)
                        e.ServerChallengeList(j - 1).challengerSide = CInt(strAr2(2))
                        e.ServerChallengeList(j - 1).firstPlayerSide = CInt(strAr2(3))
                        e.ServerChallengeList(j - 1).gameName = Mid(strAr2(4), 2, Strings.Len(strAr2(4)) - 2)
                        e.ServerChallengeList(j - 1).dateIssued = CDate(strAr2(5))
                        e.ServerChallengeList(j - 1).challengePrivate = CInt(strAr2(6))
                        e.ServerChallengeList(j - 1).productID = CInt(strAr2(7))
                        e.ServerChallengeList(j - 1).armyName = Mid(strAr2(8), 2, Strings.Len(strAr2(8)) - 2)
                        e.ServerChallengeList(j - 1).armyPoints = CInt(strAr2(9))
                        e.ServerChallengeList(j - 1).showName = CInt(strAr2(10))
                        e.ServerChallengeList(j - 1).miscData = Mid(strAr2(11), 1, Strings.Len(strAr2(11)) - 0)

                    Next
                Else
                    e.ServerGenericReply = ServerGenericReplyType.Failure
                    e.ServerCommandMaxStep = 1
                End If
            End If

            If e.ServerCommandStep = 2 Then
                If serverReply = 0 Then
                    ' A parse error in any record is caught below and only logged. Records from
                    ' that one on stay Nothing, and the step is still reported as a success.
                    ReDim e.ServerRunningGameList(0 To i - 1)
                    Try
                        For j = 1 To i
                            WriteLog("READING LINE " & j.ToString)


                            e.ServerRunningGameList(j - 1) = New RunningGameClass
                            Dim strAr2() As String = strAr(j).Split(",")
                            e.ServerRunningGameList(j - 1).gameInstanceID = CInt(strAr2(0))
                            e.ServerRunningGameList(j - 1).pairedGameID = CInt(strAr2(1))
                            e.ServerRunningGameList(j - 1).playerToUserName = Mid(strAr2(2), 2, Strings.Len(strAr2(2)) - 2)

                            e.ServerRunningGameList(j - 1).Player1UserName = Mid(strAr2(3), 2, Strings.Len(strAr2(3)) - 2)
                            e.ServerRunningGameList(j - 1).Player2UserName = Mid(strAr2(4), 2, Strings.Len(strAr2(4)) - 2)
                            e.ServerRunningGameList(j - 1).TurnNo = CInt(strAr2(5))

                            ' GameName and MiscData are taken as-is, quotes included, unlike the
                            ' user-name fields, which are stripped.
                            e.ServerRunningGameList(j - 1).GameName = strAr2(6)
                            e.ServerRunningGameList(j - 1).DateIssued = CDate(strAr2(7))
                            e.ServerRunningGameList(j - 1).lastUploaded = CDate(strAr2(8))

                            e.ServerRunningGameList(j - 1).GameOver = CBool(strAr2(9))

                            e.ServerRunningGameList(j - 1).MiscData = strAr2(15)
                            WriteLog("." & j.ToString)

                            ' The result fields (losses, Viewed, lastTurnUploaded) are read only
                            ' for finished games. Only the first character of a loss field is
                            ' tested against "1".
                            If e.ServerRunningGameList(j - 1).GameOver = True Then
                                WriteLog(".." & j.ToString)
                                If Strings.Left(strAr2(10), 1) = "1" Then
                                    e.ServerRunningGameList(j - 1).Player1Losses = 1
                                Else
                                    e.ServerRunningGameList(j - 1).Player1Losses = 0
                                End If
                                If Strings.Left(strAr2(11), 1) = "1" Then
                                    e.ServerRunningGameList(j - 1).Player2Losses = 1
                                Else
                                    e.ServerRunningGameList(j - 1).Player2Losses = 0
                                End If
                                e.ServerRunningGameList(j - 1).Viewed = CInt(strAr2(12))
                                e.ServerRunningGameList(j - 1).lastTurnUploaded = CDate(strAr2(16))
                            End If
                            WriteLog("..." & j.ToString)
                        Next

                    Catch ex As Exception
                        WriteLog("Error: " & ex.Message)
                    End Try


                    e.ServerGenericReply = ServerGenericReplyType.Succes
                Else
                    e.ServerGenericReply = ServerGenericReplyType.Failure
                End If
                WriteLog("....")
            End If
        End If

        If e.ServerCommand = ServerCommandType.Challenge Then
            If e.ServerCommandStep = 1 Then
                If serverReply = 0 Then
                    e.ServerGenericReply = ServerGenericReplyType.Succes
                Else
                    e.ServerGenericReply = ServerGenericReplyType.Failure
                End If
            End If
        End If

        If e.ServerCommand = ServerCommandType.CancelChallenge Then
            If e.ServerCommandStep = 1 Then
                If serverReply = 0 Then
                    e.ServerGenericReply = ServerGenericReplyType.Succes
                Else
                    e.ServerGenericReply = ServerGenericReplyType.Failure
                End If
            End If
        End If

        If e.ServerCommand = ServerCommandType.UploadInstance Then
            Dim skip As Integer = 0

            If e.ServerCommandStep + skip = 1 Then
                If serverReply = 0 Then
                    e.ServerSerialReply = ServerSerialReplyType.SerialRegistered
                    e.ServerRegisterUserNameReply = Mid(strAr(0), 3)
                ElseIf serverReply = 5 Then
                    e.ServerSerialReply = ServerSerialReplyType.SerialNotRegistered
                    e.ServerCommandMaxStep = 1
                ElseIf serverReply = 900 Then
                    e.ServerSerialReply = ServerSerialReplyType.NoConnection
                    e.ServerLostConnect = True
                    e.ServerCommandMaxStep = 1
                Else
                    e.ServerSerialReply = ServerSerialReplyType.SerialFailure
                    e.ServerCommandMaxStep = 1
                End If
            ElseIf e.ServerCommandStep + skip = 2 Then
                If serverReply = 0 Then
                    e.ServerAuthReply = ServerAuthReplyType.AuthSucces
                Else
                    e.ServerAuthReply = ServerAuthReplyType.AuthFailure
                    e.ServerCommandMaxStep = 1
                End If
            ElseIf e.ServerCommandStep + skip = 3 Then
                If serverReply = 0 Then
                    e.ServerGenericReply = ServerGenericReplyType.Succes
                Else
                    e.ServerGenericReply = ServerGenericReplyType.Failure
                End If
                ' After the final upload step this has no effect on the loop, since step 3 is
                ' already the last.
                If game.EditObj.PbemSteam Then
                    e.ServerCommandMaxStep = 2
                End If
            End If
        End If

        If e.ServerCommand = ServerCommandType.Claim Then
            If e.ServerCommandStep = 1 Then
                If serverReply = 0 Then
                    e.ServerGenericReply = ServerGenericReplyType.Succes
                Else
                    e.ServerGenericReply = ServerGenericReplyType.Failure
                End If
            End If
        End If

        If e.ServerCommand = ServerCommandType.AcceptChallenge Then
            If e.ServerCommandStep = 1 Then
                If serverReply = 0 Then
                    e.ServerGenericReply = ServerGenericReplyType.Succes
                Else
                    e.ServerGenericReply = ServerGenericReplyType.Failure
                End If
            End If
        End If


        If e.ServerCommand = ServerCommandType.PlayTurn Then
            If e.ServerCommandStep = 1 Then
                If serverReply = 0 Then
                    e.ServerGenericReply = ServerGenericReplyType.Succes
                Else
                    e.ServerGenericReply = ServerGenericReplyType.Failure
                End If
            End If
        End If

        WriteLog("END READING. GENERICSERVERREPLY=" & e.ServerGenericReply.ToString)

    End Sub

    ''' <summary>
    ''' Appends a timestamp line and then the message to logs/ServerLog.txt under AppPath. Lines
    ''' starting with the SEND marker first have every password value masked.
    ''' </summary>
    Public Sub WriteLog(s As String)
        If InStr(s, "SEND:", vbBinaryCompare) > 0 Then
            Try
                If InStr(s, "serial_num=", vbBinaryCompare) > 0 Then
                End If
                If InStr(s, "password", vbBinaryCompare) > 0 Then
                    ' Masks each value up to the next '&': "login=x&password=abc&k=1" becomes
                    ' "login=x&password=***&k=1". The serial check's fixed password parameter is
                    ' masked too, because it uses the same key.
                    s = System.Text.RegularExpressions.Regex.Replace(s, "password=[^&]*", "password=***")
                End If
            Catch


            End Try

        End If
        ' Opens, writes and closes the log file on every call, so no handle stays open between
        ' calls. This also means every call pays the cost of opening the file.
        Dim sw As System.IO.StreamWriter = System.IO.File.AppendText(game.AppPath & "logs/ServerLog.txt")

        sw.WriteLine(DateTime.Now.ToString())
        sw.WriteLine(s)

        ' Close the stream.
        sw.Close()
    End Sub


End Class
