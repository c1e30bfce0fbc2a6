' Stand-in for the game's PBEM3 registry server, which is not part of this project. It serves plain
' HTTP on 127.0.0.1, keeps what the client (Pbem3Class) sends in memory (users, challenges, games
' with the file of every step, messages, ratings) and answers from that in the
' {"Message":{"ErrorCode":0,"ErrorComment":""},"Result":...} envelope the client parses.
' Serial checks belong to a licence server: they are always refused here.
Imports System.IO
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json.Linq

Public Class Pbem3ServerClass
    Public GameID As Integer = 371
    Public ServerType As Integer = 2
    ''' <summary>
    ''' The answer to about/gameversion. "0.00" asks for no minimum version.
    ''' </summary>
    Public MinimumGameVersion As String = "0.00"

    ' Records are never removed, so an id is its index + 1.
    Public UserCounter As Integer = -1
    Public UserObj(0) As UserClass
    Public ChallengeCounter As Integer = -1
    Public ChallengeObj(0) As ChallengeClass
    Public InstanceCounter As Integer = -1
    Public InstanceObj(0) As InstanceClass
    Public MessageCounter As Integer = -1
    Public MessageObj(0) As MessageClass

    Dim TransactionCounter As Integer
    Dim listener As HttpListener
    Dim worker As Threading.Thread

    ''' <summary>
    ''' Serves http://127.0.0.1:port/ (the client's base URL is then http://127.0.0.1:port/ws).
    ''' </summary>
    Public Sub Start(port As Integer)
        listener = New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & port.ToString & "/")
        listener.Start()
        worker = New Threading.Thread(AddressOf Listen)
        worker.IsBackground = True
        worker.Start()
    End Sub

    Public Sub [Stop]()
        listener.Close()
        worker.Join()
    End Sub

    ' One request at a time, so the records need no locking.
    Private Sub Listen()
        Dim ctx As HttpListenerContext
        Do
            Try
                ctx = listener.GetContext()
            Catch ex As Exception
                ' The listener was closed.
                Exit Sub
            End Try
            Handle(ctx)
        Loop
    End Sub

    Private Sub Handle(ctx As HttpListenerContext)
        Dim route As String
        Dim body As String
        Dim req As JObject
        Dim reply As String
        Dim data() As Byte

        route = ctx.Request.Url.AbsolutePath.Trim("/"c)
        If route.StartsWith("ws/") Then route = route.Substring(3)
        Using sr As New StreamReader(ctx.Request.InputStream, Encoding.UTF8)
            body = sr.ReadToEnd()
        End Using
        Try
            req = New JObject
            ' Bodies are JSON whatever content type the client declares. Text stays text (no dates).
            If body.Trim.Length > 0 Then
                Using jr As New Newtonsoft.Json.JsonTextReader(New StringReader(body))
                    jr.DateParseHandling = Newtonsoft.Json.DateParseHandling.None
                    req = JObject.Load(jr)
                End Using
            End If
            reply = Answer(ctx, route, req)
            If reply = "" Then ctx.Response.StatusCode = 404
        Catch ex As Newtonsoft.Json.JsonException
            reply = Envelope(54, "Data not valid.", Nothing)
        Catch ex As Exception
            ctx.Response.StatusCode = 500
            reply = ex.Message
        End Try
        data = Encoding.UTF8.GetBytes(reply)
        ctx.Response.ContentType = "application/json"
        ctx.Response.ContentLength64 = data.Length
        ctx.Response.OutputStream.Write(data, 0, data.Length)
        ctx.Response.Close()
    End Sub

    ' The routes Pbem3Class calls. Gives "" for any other route.
    Private Function Answer(ctx As HttpListenerContext, route As String, req As JObject) As String
        Dim parts() As String = route.Split("/"c)
        Dim u As UserClass = GetUserByToken(ctx.Request.Headers("X-AUTH-TOKEN"))

        If route = "websites/domains" Then Return ListDomains(ctx.Request.Url.Authority)
        If parts.Length = 3 AndAlso route.StartsWith("about/gameversion/") Then Return GetGameVersion(CInt(Val(parts(2))))
        If route = "user/serial/registeruser" Then Return RegisterUser(req)
        ' A licence server's check.
        If route = "user/serial/authenticate" Then Return Envelope(5, "Serial is not registered.", Nothing)
        If route = "authentication/login" Then Return Login(req)
        If route = "messages/list/public" Then Return ListMessages(0)

        Select Case route
            Case "challenges/list", "instances/list", "challenge/create", "challenges/accept", "challenges/leave", "instance/file/download",
                 "instance/file/upload/igougo", "instance/file/upload/igougo/chunk", "leave/instance/igougo", "elos/ratings/list", "messages/list/active"
            Case Else
                If Not (parts.Length = 6 AndAlso route.StartsWith("message/set/viewed/request/")) Then Return ""
        End Select
        If IsNothing(u) Then Return Envelope(6, "User not logged in.", Nothing)

        Select Case route
            Case "challenges/list" : Return ListChallenges()
            Case "instances/list" : Return ListInstances(u)
            Case "challenge/create" : Return CreateChallenge(u, req)
            Case "challenges/accept" : Return AcceptChallenge(u, req)
            Case "challenges/leave" : Return LeaveChallenge(u, req)
            Case "instance/file/download" : Return DownloadFile(u, CInt(Val(ctx.Request.QueryString("InstanceID"))), CInt(Val(ctx.Request.QueryString("StepNum"))))
            Case "instance/file/upload/igougo" : Return UploadFile(u, req)
            Case "instance/file/upload/igougo/chunk" : Return UploadChunk(u, req)
            Case "leave/instance/igougo" : Return LeaveInstance(u, req)
            Case "elos/ratings/list" : Return ListRatings()
            Case "messages/list/active" : Return ListMessages(u.UserID)
        End Select
        Return SetMessageViewed(u, CInt(Val(parts(4))), LCase(parts(5)) = "true")
    End Function

    Private Function Envelope(errorCode As Integer, errorComment As String, result As JToken) As String
        Dim root As New JObject
        Dim msg As New JObject
        msg("ErrorCode") = errorCode
        msg("ErrorComment") = errorComment
        root("Message") = msg
        If IsNothing(result) Then result = JValue.CreateNull
        root("Result") = result
        Return root.ToString(Newtonsoft.Json.Formatting.None)
    End Function

    ' This stand-in is the only domain of the game.
    Private Function ListDomains(authority As String) As String
        Dim arr As New JArray
        Dim dom As New JObject
        dom("FQDN") = authority
        dom("GameID") = GameID
        dom("ServerType") = ServerType
        arr.Add(dom)
        Return Envelope(0, "", arr)
    End Function

    Private Function GetGameVersion(tGameID As Integer) As String
        Dim result As New JObject
        If tGameID <> GameID Then Return Envelope(21, "Game does not exist.", Nothing)
        result("Version") = MinimumGameVersion
        Return Envelope(0, "", result)
    End Function

    Private Function RegisterUser(req As JObject) As String
        Dim loginName As String = JsonText(req, "LoginName").Trim
        Dim password As String = JsonText(req, "Password")
        Dim email As String = JsonText(req, "Email").Trim
        Dim result As New JObject
        Dim u As UserClass
        Dim i As Integer

        If loginName = "" Or password = "" Or email = "" Then Return Envelope(1, "Not enough data.", Nothing)
        If email.IndexOf("@") < 1 Then Return Envelope(13, "Email is not correct.", Nothing)
        For i = 0 To UserCounter
            If LCase(UserObj(i).Username) = LCase(loginName) Then Return Envelope(7, "Login already exists.", Nothing)
            If LCase(UserObj(i).Email) = LCase(email) Then Return Envelope(12, "Email already exists.", Nothing)
        Next
        u = New UserClass
        u.UserID = UserCounter + 2
        u.Username = loginName
        u.Password = password
        u.Email = email
        u.Token = Guid.NewGuid.ToString("N")
        u.Rating = 1500
        u.RatingDate = DateTimeOffset.UtcNow
        UserCounter += 1
        ReDim Preserve UserObj(UserCounter)
        UserObj(UserCounter) = u
        result("UserID") = u.UserID
        Return Envelope(0, "", result)
    End Function

    ' Name and password are checked; the serial part is a licence server's check and is refused.
    Private Function Login(req As JObject) As String
        Dim i As Integer
        For i = 0 To UserCounter
            If LCase(UserObj(i).Username) = LCase(JsonText(req, "Login").Trim) Then
                If UserObj(i).Password <> JsonText(req, "Password") Then Return Envelope(10, "Wrong credentials.", Nothing)
                Return Envelope(5, "Serial is not registered.", Nothing)
            End If
        Next
        Return Envelope(8, "Login is not correct.", Nothing)
    End Function

    ' Open challenges, the caller's own included.
    Private Function ListChallenges() As String
        Dim arr As New JArray
        Dim i As Integer
        For i = 0 To ChallengeCounter
            If ChallengeObj(i).Status = 0 Then arr.Add(ChallengeJson(ChallengeObj(i)))
        Next
        Return Envelope(0, "", arr)
    End Function

    Private Function ChallengeJson(c As ChallengeClass) As JObject
        Dim obj As New JObject
        Dim players As New JArray
        Dim p As JObject
        Dim side As Integer

        obj("ChallengeID") = c.ChallengeID
        obj("PlayersNum") = c.SidesNum
        obj("SidesNum") = c.SidesNum
        obj("Title") = c.Title
        obj("Private") = (c.Password <> "")
        obj("MiscDataB64") = c.MiscDataB64
        obj("Status") = c.Status
        obj("CreatedDateTime") = c.CreatedDateTime
        obj("Ranked") = c.Ranked
        obj("NextTransactionUID") = c.NextTransactionUID
        For side = 1 To c.SidesNum
            If c.SideUserID(side) > 0 Then
                p = New JObject
                p("SideNum") = side
                p("UserID") = c.SideUserID(side)
                p("Username") = GetUser(c.SideUserID(side)).Username
                p("JoinDateTime") = c.SideJoinDateTime(side)
                p("IsChallenger") = (side = c.ChallengerSideNum)
                p("MiscDataB64") = c.SideMiscDataB64(side)
                p("RatingScore") = GetUser(c.SideUserID(side)).Rating
                players.Add(p)
            End If
        Next
        obj("Players") = players
        Return obj
    End Function

    Private Function CreateChallenge(u As UserClass, req As JObject) As String
        Dim c As New ChallengeClass
        Dim result As New JObject
        Dim side As Integer = CInt(Val(JsonText(req, "ChallengerSideNum")))

        ' Every game here is a two-player IGOUGO game.
        c.SidesNum = 2
        If side < 1 Or side > c.SidesNum Then Return Envelope(50, "Wrong side.", Nothing)
        Try
            c.FileData = Convert.FromBase64String(JsonText(req, "scenariofileB64"))
        Catch ex As FormatException
            Return Envelope(54, "Data not valid.", Nothing)
        End Try
        If c.FileData.Length = 0 Then Return Envelope(1, "Not enough data.", Nothing)
        c.ChallengeID = ChallengeCounter + 2
        c.Title = JsonText(req, "Title")
        c.MiscDataB64 = JsonText(req, "MiscDataB64")
        c.Ranked = (LCase(JsonText(req, "Ranked")) = "true")
        c.Password = JsonText(req, "ChallengePassword")
        c.ChallengerSideNum = side
        c.CreatedDateTime = DateTimeOffset.UtcNow
        ReDim c.SideUserID(c.SidesNum)
        ReDim c.SideJoinDateTime(c.SidesNum)
        ReDim c.SideMiscDataB64(c.SidesNum)
        c.SideUserID(side) = u.UserID
        c.SideJoinDateTime(side) = c.CreatedDateTime
        c.SideMiscDataB64(side) = ""
        c.NextTransactionUID = NewTransactionUID(c.ChallengeID)
        ChallengeCounter += 1
        ReDim Preserve ChallengeObj(ChallengeCounter)
        ChallengeObj(ChallengeCounter) = c
        result("ChallengeID") = c.ChallengeID
        result("InstanceID") = JValue.CreateNull
        Return Envelope(0, "", result)
    End Function

    Private Function AcceptChallenge(u As UserClass, req As JObject) As String
        Dim c As ChallengeClass = GetChallenge(CInt(Val(JsonText(req, "ChallengeID"))))
        Dim side As Integer = CInt(Val(JsonText(req, "SideNum")))
        Dim s As Integer

        If IsNothing(c) OrElse c.Status = 2 Then Return Envelope(53, "Data not found.", Nothing)
        If c.Status = 1 Then Return Envelope(58, "Challenge already started.", Nothing)
        If SideOf(c.SideUserID, u.UserID) > 0 Then Return Envelope(28, "Challenge already accepted.", Nothing)
        If c.Password <> "" And JsonText(req, "Password") <> c.Password Then Return Envelope(34, "Invalid Password.", Nothing)
        If side < 1 OrElse side > c.SidesNum OrElse c.SideUserID(side) > 0 Then Return Envelope(50, "Wrong side.", Nothing)
        If JsonText(req, "NextTransactionUID") <> "" And JsonText(req, "NextTransactionUID") <> c.NextTransactionUID Then Return Envelope(54, "Data not valid.", Nothing)

        c.SideUserID(side) = u.UserID
        c.SideJoinDateTime(side) = DateTimeOffset.UtcNow
        c.SideMiscDataB64(side) = JsonText(req, "UserMiscDataB64")
        c.NextTransactionUID = NewTransactionUID(c.ChallengeID)
        If LCase(JsonText(req, "SkipNotification")) <> "true" Then
            AddMessage(c.SideUserID(c.ChallengerSideNum), "Challenge accepted", u.Username & " accepted your challenge """ & c.Title & """.")
        End If
        ' With every side taken the game starts.
        For s = 1 To c.SidesNum
            If c.SideUserID(s) = 0 Then Return Envelope(0, "", New JValue(True))
        Next
        StartInstance(c)
        Return Envelope(0, "", New JValue(True))
    End Function

    Private Sub StartInstance(c As ChallengeClass)
        Dim inst As New InstanceClass
        Dim side As Integer

        inst.InstanceID = InstanceCounter + 2
        inst.ChallengeID = c.ChallengeID
        inst.Title = c.Title
        inst.Ranked = c.Ranked
        inst.Status = 1
        inst.CreatedDateTime = DateTimeOffset.UtcNow
        inst.LastPlayDateTime = inst.CreatedDateTime
        inst.MiscDataB64 = c.MiscDataB64
        ' Side 1 plays the first step, on the challenge's scenario file.
        inst.PlayingSide = 1
        inst.StepNum = 0
        ReDim inst.StepFile(0)
        ReDim inst.StepMiscDataB64(0)
        inst.StepFile(0) = c.FileData
        inst.StepMiscDataB64(0) = c.MiscDataB64
        inst.SidesNum = c.SidesNum
        ReDim inst.SideUserID(inst.SidesNum)
        ReDim inst.SideStatus(inst.SidesNum)
        ReDim inst.SideLastPlayDateTime(inst.SidesNum)
        ReDim inst.SideViewed(inst.SidesNum)
        ReDim inst.SideInitialRating(inst.SidesNum)
        For side = 1 To inst.SidesNum
            inst.SideUserID(side) = c.SideUserID(side)
            inst.SideStatus(side) = 1
            inst.SideInitialRating(side) = GetUser(c.SideUserID(side)).Rating
        Next
        inst.NextTransactionUID = NewTransactionUID(inst.InstanceID)
        inst.ChunkStepNum = -1
        InstanceCounter += 1
        ReDim Preserve InstanceObj(InstanceCounter)
        InstanceObj(InstanceCounter) = inst
        c.Status = 1
        c.InstanceID = inst.InstanceID
    End Sub

    Private Function LeaveChallenge(u As UserClass, req As JObject) As String
        Dim c As ChallengeClass = GetChallenge(CInt(Val(JsonText(req, "ChallengeID"))))
        Dim side As Integer = CInt(Val(JsonText(req, "SideNum")))

        If IsNothing(c) OrElse c.Status = 2 Then Return Envelope(53, "Data not found.", Nothing)
        If c.Status = 1 Then Return Envelope(58, "Challenge already started.", Nothing)
        If side < 1 OrElse side > c.SidesNum OrElse c.SideUserID(side) <> u.UserID Then Return Envelope(29, "You are not in this challenge.", Nothing)
        c.SideUserID(side) = 0
        c.NextTransactionUID = NewTransactionUID(c.ChallengeID)
        ' A challenge left by its challenger is cancelled.
        If side = c.ChallengerSideNum Then c.Status = 2
        Return Envelope(0, "", New JValue(True))
    End Function

    ' The games the caller plays or played.
    Private Function ListInstances(u As UserClass) As String
        Dim arr As New JArray
        Dim i As Integer
        For i = 0 To InstanceCounter
            If SideOf(InstanceObj(i).SideUserID, u.UserID) > 0 Then arr.Add(InstanceJson(InstanceObj(i)))
        Next
        Return Envelope(0, "", arr)
    End Function

    Private Function InstanceJson(inst As InstanceClass) As JObject
        Dim obj As New JObject
        Dim players As New JArray
        Dim p As JObject
        Dim side As Integer

        obj("InstanceID") = inst.InstanceID
        obj("ChallengeID") = inst.ChallengeID
        obj("SidesNum") = inst.SidesNum
        obj("Title") = inst.Title
        obj("StepNum") = inst.StepNum
        obj("MiscDataB64") = inst.MiscDataB64
        obj("Status") = inst.Status
        obj("CreatedDateTime") = inst.CreatedDateTime
        obj("StartDateTime") = inst.CreatedDateTime
        obj("LastPlayDateTime") = inst.LastPlayDateTime
        If inst.Status = 2 Then obj("FinishDateTime") = inst.FinishDateTime
        obj("NextTransactionUID") = inst.NextTransactionUID
        obj("Ranked") = inst.Ranked
        obj("FinishedBy") = inst.FinishedBy
        For side = 1 To inst.SidesNum
            p = New JObject
            p("SideNum") = side
            p("UserID") = inst.SideUserID(side)
            p("Username") = GetUser(inst.SideUserID(side)).Username
            p("Status") = inst.SideStatus(side)
            If inst.SideLastPlayDateTime(side) <> DateTimeOffset.MinValue Then p("LastPlayDateTime") = inst.SideLastPlayDateTime(side)
            ' 1 marks the player who holds the file.
            If side = inst.PlayingSide Then p("PlayingStatus") = 1 Else p("PlayingStatus") = 0
            p("InstanceViewed") = inst.SideViewed(side)
            p("RatingScore") = GetUser(inst.SideUserID(side)).Rating
            p("InitialRatingScore") = inst.SideInitialRating(side)
            players.Add(p)
        Next
        obj("Players") = players
        Return obj
    End Function

    Private Function DownloadFile(u As UserClass, instanceID As Integer, stepNum As Integer) As String
        Dim inst As InstanceClass = GetInstance(instanceID)
        Dim result As New JObject
        Dim side As Integer

        If IsNothing(inst) Then Return Envelope(53, "Data not found.", Nothing)
        side = SideOf(inst.SideUserID, u.UserID)
        If side = 0 Then Return Envelope(29, "You are not in this challenge.", Nothing)
        If stepNum < 0 Or stepNum > inst.StepNum Then Return Envelope(53, "Data not found.", Nothing)
        If stepNum = inst.StepNum Then inst.SideViewed(side) = True
        result("FileB64") = Convert.ToBase64String(inst.StepFile(stepNum))
        result("MiscDataB64") = inst.StepMiscDataB64(stepNum)
        result("NextTransactionUID") = inst.NextTransactionUID
        Return Envelope(0, "", result)
    End Function

    ' Gives "" when the caller may upload the next step of the game.
    Private Function CheckTurn(u As UserClass, inst As InstanceClass, req As JObject) As String
        Dim side As Integer
        If IsNothing(inst) Then Return Envelope(53, "Data not found.", Nothing)
        side = SideOf(inst.SideUserID, u.UserID)
        If side = 0 Then Return Envelope(29, "You are not in this challenge.", Nothing)
        If inst.Status = 2 Then Return Envelope(30, "Challenge already finished.", Nothing)
        If side <> inst.PlayingSide OrElse CInt(Val(JsonText(req, "ThisSideNum"))) <> side OrElse CInt(Val(JsonText(req, "StepNum"))) <> inst.StepNum Then Return Envelope(23, "Wrong Turn.", Nothing)
        If JsonText(req, "NextTransactionUID") <> "" And JsonText(req, "NextTransactionUID") <> inst.NextTransactionUID Then Return Envelope(23, "Wrong Turn.", Nothing)
        Return ""
    End Function

    Private Function UploadFile(u As UserClass, req As JObject) As String
        Dim inst As InstanceClass = GetInstance(CInt(Val(JsonText(req, "InstanceID"))))
        Dim answer As String = CheckTurn(u, inst, req)
        Dim data() As Byte

        If answer <> "" Then Return answer
        Try
            data = Convert.FromBase64String(JsonText(req, "FileB64"))
        Catch ex As FormatException
            Return Envelope(54, "Data not valid.", Nothing)
        End Try
        If data.Length = 0 Then Return Envelope(1, "Not enough data.", Nothing)
        Return PlayStep(u, inst, req, data)
    End Function

    ' Chunks may come in any order; the step is played once all of them are in.
    Private Function UploadChunk(u As UserClass, req As JObject) As String
        Dim inst As InstanceClass = GetInstance(CInt(Val(JsonText(req, "InstanceID"))))
        Dim answer As String = CheckTurn(u, inst, req)
        Dim chunkNum As Integer = CInt(Val(JsonText(req, "ChunkNum")))
        Dim chunksTotal As Integer = CInt(Val(JsonText(req, "ChunksTotal")))
        Dim data() As Byte
        Dim i As Integer

        If answer <> "" Then Return answer
        If chunksTotal < 1 Or chunkNum < 0 Or chunkNum >= chunksTotal Then Return Envelope(54, "Data not valid.", Nothing)
        Try
            data = Convert.FromBase64String(JsonText(req, "ChunkB64"))
        Catch ex As FormatException
            Return Envelope(54, "Data not valid.", Nothing)
        End Try
        ' A chunk for another step, or with another chunk count, starts the file afresh.
        If inst.ChunkStepNum <> inst.StepNum OrElse IsNothing(inst.ChunkPart) OrElse inst.ChunkPart.Length <> chunksTotal Then
            inst.ChunkStepNum = inst.StepNum
            inst.ChunkPart = New Byte(chunksTotal - 1)() {}
        End If
        inst.ChunkPart(chunkNum) = data
        For i = 0 To chunksTotal - 1
            If IsNothing(inst.ChunkPart(i)) Then Return Envelope(0, "", New JValue(True))
        Next
        Using ms As New MemoryStream
            For i = 0 To chunksTotal - 1
                ms.Write(inst.ChunkPart(i), 0, inst.ChunkPart(i).Length)
            Next
            data = ms.ToArray
        End Using
        inst.ChunkPart = Nothing
        inst.ChunkStepNum = -1
        Return PlayStep(u, inst, req, data)
    End Function

    ' Stores the uploaded file as the next step and hands the game to the next side, or ends it.
    Private Function PlayStep(u As UserClass, inst As InstanceClass, req As JObject, data() As Byte) As String
        Dim side As Integer = SideOf(inst.SideUserID, u.UserID)
        Dim nextSide As Integer = CInt(Val(JsonText(req, "NextSideNum")))
        Dim points As JArray
        Dim s As Integer

        If nextSide < 1 OrElse nextSide > inst.SidesNum OrElse inst.SideUserID(nextSide) <> CInt(Val(JsonText(req, "NextUserID"))) Then Return Envelope(50, "Wrong side.", Nothing)
        inst.StepNum += 1
        ReDim Preserve inst.StepFile(inst.StepNum)
        ReDim Preserve inst.StepMiscDataB64(inst.StepNum)
        inst.StepFile(inst.StepNum) = data
        If JsonText(req, "MiscDataB64") <> "" Then inst.MiscDataB64 = JsonText(req, "MiscDataB64")
        inst.StepMiscDataB64(inst.StepNum) = inst.MiscDataB64
        inst.LastPlayDateTime = DateTimeOffset.UtcNow
        inst.SideLastPlayDateTime(side) = inst.LastPlayDateTime
        inst.NextTransactionUID = NewTransactionUID(inst.InstanceID)

        If LCase(JsonText(req, "GameOver")) = "true" Then
            FinishInstance(inst, u.UserID)
            points = TryCast(req("PlayerPoints"), JArray)
            If inst.Ranked And LCase(JsonText(req, "SkipELORatingCalculations")) <> "true" AndAlso Not IsNothing(points) AndAlso points.Count = 2 Then
                RateGame(GetUser(CInt(points(0)("UserID"))), CDbl(points(0)("PointsPercentage")) / 100, GetUser(CInt(points(1)("UserID"))))
            End If
            For s = 1 To inst.SidesNum
                If s <> side Then AddMessage(inst.SideUserID(s), "Game over", """" & inst.Title & """ is over.")
            Next
        Else
            inst.PlayingSide = nextSide
            inst.SideViewed(nextSide) = False
            If LCase(JsonText(req, "SkipNotification")) <> "true" Then AddMessage(inst.SideUserID(nextSide), "Your turn", "It is your turn in """ & inst.Title & """.")
        End If
        Return Envelope(0, "", New JValue(True))
    End Function

    ' Leaving gives the game up: it ends with the leaver losing to the next side.
    Private Function LeaveInstance(u As UserClass, req As JObject) As String
        Dim inst As InstanceClass = GetInstance(CInt(Val(JsonText(req, "InstanceID"))))
        Dim side As Integer
        Dim nextSide As Integer = CInt(Val(JsonText(req, "NextSideNum")))

        If IsNothing(inst) Then Return Envelope(53, "Data not found.", Nothing)
        side = SideOf(inst.SideUserID, u.UserID)
        If side = 0 Then Return Envelope(29, "You are not in this challenge.", Nothing)
        If inst.Status = 2 Then Return Envelope(30, "Challenge already finished.", Nothing)
        If CInt(Val(JsonText(req, "ThisSideNum"))) <> side OrElse nextSide < 1 OrElse nextSide > inst.SidesNum OrElse nextSide = side OrElse inst.SideUserID(nextSide) <> CInt(Val(JsonText(req, "NextUserID"))) Then Return Envelope(50, "Wrong side.", Nothing)
        inst.SideStatus(side) = 2
        inst.NextTransactionUID = NewTransactionUID(inst.InstanceID)
        FinishInstance(inst, u.UserID)
        If inst.Ranked Then RateGame(GetUser(inst.SideUserID(nextSide)), 1, u)
        If LCase(JsonText(req, "SkipNotification")) <> "true" Then AddMessage(inst.SideUserID(nextSide), "Game over", u.Username & " left """ & inst.Title & """.")
        Return Envelope(0, "", New JValue(True))
    End Function

    Private Sub FinishInstance(inst As InstanceClass, byUserID As Integer)
        inst.Status = 2
        inst.FinishedBy = byUserID
        inst.FinishDateTime = DateTimeOffset.UtcNow
        inst.PlayingSide = 0
    End Sub

    ' Elo with K = 32: scoreA is 1 for a win of a, 0.5 for a draw, 0 for a loss.
    Private Sub RateGame(a As UserClass, scoreA As Double, b As UserClass)
        Dim change As Integer
        If IsNothing(a) Or IsNothing(b) Then Exit Sub
        change = CInt(Math.Round(32 * (scoreA - 1 / (1 + 10 ^ ((b.Rating - a.Rating) / 400)))))
        a.Rating += change
        b.Rating -= change
        a.RatingDate = DateTimeOffset.UtcNow
        b.RatingDate = a.RatingDate
    End Sub

    Private Function ListRatings() As String
        Dim arr As New JArray
        Dim r As JObject
        Dim i As Integer
        For i = 0 To UserCounter
            r = New JObject
            r("UserID") = UserObj(i).UserID
            r("Username") = UserObj(i).Username
            r("LastChangeDateTime") = UserObj(i).RatingDate
            r("Rating") = UserObj(i).Rating
            r("GameID") = GameID
            arr.Add(r)
        Next
        Return Envelope(0, "", arr)
    End Function

    ' The messages of a user (0: the public ones) that have not expired.
    Private Function ListMessages(userID As Integer) As String
        Dim arr As New JArray
        Dim m As JObject
        Dim i As Integer
        For i = 0 To MessageCounter
            If MessageObj(i).UserID = userID AndAlso (MessageObj(i).ExpiryDateTime = DateTimeOffset.MinValue OrElse MessageObj(i).ExpiryDateTime > DateTimeOffset.UtcNow) Then
                m = New JObject
                m("MessageID") = MessageObj(i).MessageID
                m("IssueDateTime") = MessageObj(i).IssueDateTime
                If MessageObj(i).ExpiryDateTime <> DateTimeOffset.MinValue Then m("ExpiryDateTime") = MessageObj(i).ExpiryDateTime
                m("Subject") = MessageObj(i).Subject
                m("MessageText") = MessageObj(i).MessageText
                m("Viewed") = MessageObj(i).Viewed
                arr.Add(m)
            End If
        Next
        Return Envelope(0, "", arr)
    End Function

    Private Function SetMessageViewed(u As UserClass, messageID As Integer, viewed As Boolean) As String
        If messageID < 1 OrElse messageID > MessageCounter + 1 OrElse MessageObj(messageID - 1).UserID <> u.UserID Then Return Envelope(53, "Data not found.", Nothing)
        MessageObj(messageID - 1).Viewed = viewed
        Return Envelope(0, "", Nothing)
    End Function

    Private Sub AddMessage(userID As Integer, subject As String, text As String)
        Dim m As New MessageClass
        m.MessageID = MessageCounter + 2
        m.UserID = userID
        m.IssueDateTime = DateTimeOffset.UtcNow
        m.ExpiryDateTime = DateTimeOffset.MinValue
        m.Subject = subject
        m.MessageText = text
        MessageCounter += 1
        ReDim Preserve MessageObj(MessageCounter)
        MessageObj(MessageCounter) = m
    End Sub

    ' Changes with every change of the challenge or game, e.g. "12_3_2025-01-31 14:42:10Z".
    Private Function NewTransactionUID(id As Integer) As String
        TransactionCounter += 1
        Return id.ToString & "_" & TransactionCounter.ToString & "_" & DateTime.UtcNow.ToString("u")
    End Function

    Private Function GetUser(userID As Integer) As UserClass
        If userID < 1 Or userID > UserCounter + 1 Then Return Nothing
        Return UserObj(userID - 1)
    End Function

    Private Function GetUserByToken(token As String) As UserClass
        Dim i As Integer
        If String.IsNullOrEmpty(token) Then Return Nothing
        For i = 0 To UserCounter
            If UserObj(i).Token = token Then Return UserObj(i)
        Next
        Return Nothing
    End Function

    Private Function GetChallenge(challengeID As Integer) As ChallengeClass
        If challengeID < 1 Or challengeID > ChallengeCounter + 1 Then Return Nothing
        Return ChallengeObj(challengeID - 1)
    End Function

    Private Function GetInstance(instanceID As Integer) As InstanceClass
        If instanceID < 1 Or instanceID > InstanceCounter + 1 Then Return Nothing
        Return InstanceObj(instanceID - 1)
    End Function

    ' The side (1 to the last) a user holds, 0 if none.
    Private Function SideOf(sideUserID() As Integer, userID As Integer) As Integer
        Dim side As Integer
        For side = 1 To sideUserID.GetUpperBound(0)
            If sideUserID(side) = userID Then Return side
        Next
        Return 0
    End Function

    ' A field's text, "" when it is missing or null.
    Private Function JsonText(obj As JObject, fieldName As String) As String
        If IsNothing(obj(fieldName)) OrElse obj(fieldName).Type = JTokenType.Null Then Return ""
        Return obj(fieldName).ToString
    End Function
End Class
