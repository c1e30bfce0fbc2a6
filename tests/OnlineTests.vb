Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Online play (the PBEM3 client Pbem3Class and the PBEM++ client ServerClass) against the stand-in
''' servers in stubs/, on 127.0.0.1 and a free port per test.
''' </summary>
Public Class OnlineTests

    ''' <summary>
    ''' Binding to port 0 on loopback lets the operating system pick an unused port, which is read
    ''' back and released so a server can bind it next.
    ''' </summary>
    Friend Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        Dim port As Integer
        l.Start()
        ' LocalEndpoint is typed EndPoint, so it is cast to IPEndPoint to read Port; this is read
        ' only after Start, once port 0 has been replaced by the assigned one.
        port = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return port
    End Function

    ' The token the registry would give user n after a login (a login needs a licence server).
    Private Shared Sub GiveToken(c As Pbem3Class, s As Pbem3Server.Pbem3ServerClass, n As Integer)
        c.SetAuthToken(s.UserObj(n).Token)
        c.VAR_AuthToken = s.UserObj(n).Token
        ' The expiry is set an hour after now so the token counts as current for the rest of the
        ' test.
        c.VAR_TokenExpirationDate = DateTimeOffset.UtcNow.AddHours(1)
        c.VAR_userId = s.UserObj(n).UserID
        c.VAR_username = s.UserObj(n).Username
    End Sub

    ' The game runs the Task_* and ServerClass.Go on a worker thread and polls the status (the
    ' status object, EditObj.ServerStatus): a worker has no window's SynchronizationContext, so the
    ' test thread gives up the one its Form1 installed.
    Private Shared Function Pbem3Client(g As GameClass, port As Integer) As Pbem3Class
        Dim c As New Pbem3Class(g)
        ' The setting applies to the calling thread only, so it also covers every other client the
        ' test thread drives afterwards.
        Threading.SynchronizationContext.SetSynchronizationContext(Nothing)
        ' The PBEM3 client takes a URL ending in /ws, while PlusClient points ServerClass at the
        ' server root.
        c._baseUrl = "http://127.0.0.1:" & port.ToString & "/ws"
        Return c
    End Function

    ''' <summary>
    ''' Each call creates an empty temp file and fills it with size bytes from a seeded Random, so
    ''' one seed gives the same bytes on every run and files made with different seeds differ. This
    ''' lets the byte comparisons detect a mixed-up file, and size 0 gives an empty array and an
    ''' empty file.
    ''' </summary>
    Private Shared Function TempFile(size As Integer, seed As Integer) As String
        Dim path As String = IO.Path.GetTempFileName()
        Dim data(size - 1) As Byte
        Dim r As New Random(seed)
        r.NextBytes(data)
        IO.File.WriteAllBytes(path, data)
        Return path
    End Function

    ''' <summary>
    ''' Two clients share one game and one server: both register, the first creates a challenge, the
    ''' second accepts it, and then each uploads a turn and the other downloads it.
    ''' </summary>
    <Fact>
    Public Sub Pbem3SerialRefusedThenChallengeAcceptedAndTurnsPassed()
        Dim g As GameClass = TestGame.MakeGame()
        Dim port As Integer = FreePort()
        Dim s As New Pbem3Server.Pbem3ServerClass
        Dim a, b As Pbem3Class
        Dim st As Pbem3StatusClass
        Dim scenario, turn1, turn2, got As String
        Dim inst As Integer
        Dim n As Integer

        ' The server starts before Try, so the Finally stops it even when an assertion throws
        ' partway through.
        s.Start(port)
        Try
            ' The game's own client is game.pbem3 (Task_Authenticate sends through it).
            a = g.pbem3
            ' The game's own client is pointed at the server by hand. The context is cleared on
            ' the next line, inside Pbem3Client, before any task of this client runs.
            a._baseUrl = "http://127.0.0.1:" & port.ToString & "/ws"
            b = Pbem3Client(g, port)
            ' The password contains a literal quote mark (written "" in VB), so it has to travel
            ' escaped both here and when it is matched during authentication.
            st = New Pbem3StatusClass : a.Task_RegisterUser(st, "alice", "pw ""a""", "alice@example.org", "1111-2222-3333-4444")
            ' errorString is passed as the assertion message so that a failure shows the server's
            ' text.
            Assert.True(st.finishOccured, st.errorString)
            st = New Pbem3StatusClass : b.Task_RegisterUser(st, "bob", "pw b", "bob@example.org", "5555-6666-7777-8888")
            Assert.True(st.finishOccured, st.errorString)

            ' The serial checks are a licence server's: refused (5, after the password, quote and all,
            ' matched), and the client stays logged out.
            st = New Pbem3StatusClass : a.Task_Authenticate(st)
            Assert.True(st.errorOccured)
            Assert.Contains("Serial is not registered. [5]", st.errorString)
            st = New Pbem3StatusClass : a.Task_Login(st)
            Assert.True(st.errorOccured)
            ' The server's code 5 is kept on the client after the task ends.
            Assert.Equal(5, a.VAR_LastPBEMErrorCode)
            Assert.False(a.Has_ValidAuthToken())
            s.MinimumGameVersion = "3.04.01"
            st = New Pbem3StatusClass : a.Task_GetMinimumGameVersion(st)
            ' The server's three-part version "3.04.01" is expected to come back as the Decimal
            ' 3.04.
            Assert.Equal(3.04D, a.VAR_MinimumGameVersion)

            ' Users 0 and 1 are the two accounts in registration order.
            GiveToken(a, s, 0)
            GiveToken(b, s, 1)
            scenario = TempFile(3000, 1)
            ' The title contains quote marks so that the check at the listing confirms it survives
            ' the round trip unchanged.
            st = New Pbem3StatusClass : a.Task_CreateChallenge(st, scenario, "The ""Duel""")
            Assert.True(st.finishOccured, st.errorString)

            st = New Pbem3StatusClass : b.Task_ListChallenges(st)
            Assert.Equal(1, b.VAR_ChallengesCount)
            Assert.Equal("The ""Duel""", b.VAR_Challenges(0).Title)
            st = New Pbem3StatusClass : b.Task_AcceptChallenge(st, b.VAR_Challenges(0).ChallengeID)
            Assert.True(st.finishOccured, st.errorString)

            ' Alice (side 1) moves first: a small turn goes up whole.
            st = New Pbem3StatusClass : a.Task_ListInstances(st)
            Assert.Equal(1, a.VAR_InstancesCount)
            inst = a.VAR_Instances(0).InstanceID
            ' The first client plays side 1, so the instance is waiting for its turn before any
            ' file has been uploaded.
            Assert.True(a.IsPlayerAwaitingTurn(a.Get_MyPlayerInInstance(inst)))
            turn1 = TempFile(5000, 2)
            st = New Pbem3StatusClass : a.Task_UploadInstanceFileIgougo(st, inst, turn1, "", False, Pbem3GameEndType.None, 0, 1, 1, 10)
            Assert.True(st.finishOccured, st.errorString)
            ' The 5000-byte turn is expected to go up in a single call, so no chunked upload is
            ' left active.
            Assert.False(a.VAR_ChunkUploadActive)

            got = IO.Path.GetTempFileName()
            st = New Pbem3StatusClass : b.Task_ListInstances(st)
            Assert.True(b.IsPlayerAwaitingTurn(b.Get_MyPlayerInInstance(inst)))
            st = New Pbem3StatusClass : b.Task_DownloadInstanceFileIgougo(st, inst, got)
            Assert.True(st.finishOccured, st.errorString)
            Assert.Equal(IO.File.ReadAllBytes(turn1), IO.File.ReadAllBytes(got))
            ' The misc data that came with the first upload is returned by the download and holds
            ' GameRound 1.
            Assert.Contains("""GameRound"":1", b.VAR_LastDownloadedMiscDataText)

            ' Bob's turn is above the straight-upload limit: it goes up in chunks.
            turn2 = TempFile(b.VAR_StraightUploadMaxBytes + 1, 3)
            ' This call only opens the chunked upload: it finishes with the chunk count known, and
            ' every chunk after that needs its own task call.
            st = New Pbem3StatusClass : b.Task_UploadInstanceFileIgougo(st, inst, turn2)
            Assert.True(st.finishOccured, st.errorString)
            Assert.True(b.VAR_ChunkUploadActive)
            Assert.Equal(15, b.VAR_ChunkUploadChunksTotal)
            n = 0
            ' The bound of 20 stops the loop if completion is never reported, and the following
            ' assert expects exactly one call per chunk.
            Do While b.VAR_ChunkUploadComplete = False And n < 20
                st = New Pbem3StatusClass : b.Task_UploadNextInstanceFileIgougoChunk(st)
                Assert.False(st.errorOccured, st.errorString)
                n += 1
            Loop
            Assert.Equal(15, n)

            st = New Pbem3StatusClass : a.Task_ListInstances(st)
            ' Two uploaded turns move the instance to step 2.
            Assert.Equal(2, a.VAR_Instances(0).StepNum)
            st = New Pbem3StatusClass : a.Task_DownloadInstanceFileIgougo(st, inst, got)
            Assert.True(st.finishOccured, st.errorString)
            Assert.Equal(IO.File.ReadAllBytes(turn2), IO.File.ReadAllBytes(got))
            IO.File.Delete(turn2)
            IO.File.Delete(got)
        Finally
            ' Runs even after a failed assertion, so the port is released for the next test.
            s.Stop()
        End Try
    End Sub

    ' An error envelope ends the task with the client's text for the code; a wrong turn is refused.
    <Fact>
    Public Sub Pbem3ErrorEnvelopeBecomesTheTaskError()
        Dim g As GameClass = TestGame.MakeGame()
        Dim port As Integer = FreePort()
        Dim s As New Pbem3Server.Pbem3ServerClass
        Dim a As Pbem3Class
        Dim st As Pbem3StatusClass

        s.Start(port)
        Try
            a = Pbem3Client(g, port)
            st = New Pbem3StatusClass : a.Task_RegisterUser(st, "alice", "pw", "alice@example.org", "1111")
            ' The second name differs only in case and uses another email, yet it is refused as an
            ' existing login.
            st = New Pbem3StatusClass : a.Task_RegisterUser(st, "Alice", "pw2", "other@example.org", "1111")
            Assert.True(st.errorOccured)
            ' The status records only the error outcome, never both.
            Assert.False(st.finishOccured)
            Assert.Equal(7, a.VAR_LastPBEMErrorCode)
            ' The message joins a fixed prefix, the code, the client's own text for that code and
            ' the server's message.
            Assert.Equal("PBEM3 registration failed: error #7 [" & a.GetExactErrorString(7) & "]: Login already exists.", st.errorString)
        Finally
            s.Stop()
        End Try
    End Sub

    Private Shared Function PlusClient(g As GameClass, port As Integer) As ServerClass
        Dim c As New ServerClass(g)
        Threading.SynchronizationContext.SetSynchronizationContext(Nothing)
        ' Both the main URL and the exchange URL go to the same server, so every step of Go
        ' reaches it.
        c.baseurl = "http://127.0.0.1:" & port.ToString & "/"
        c.exchangebaseurl = "http://127.0.0.1:" & port.ToString & "/"
        Return c
    End Function

    ''' <summary>
    ''' Go takes its command and session cookie from EditObj, so both must be set before the call.
    ''' Here Go runs on the test thread and returns when it has finished.
    ''' </summary>
    Private Shared Sub Run(g As GameClass, c As ServerClass, command As ServerCommandType, session As String)
        g.EditObj.ServerCookieValue = session
        g.EditObj.ServerCommand = command
        c.Go()
    End Sub

    ''' <summary>
    ''' The password and email are built from the user name, so every registered account is
    ''' distinct; registering needs no session.
    ''' </summary>
    Private Shared Sub SteamRegister(g As GameClass, c As ServerClass, user As String)
        g.EditObj.PbemSteam = True
        g.EditObj.PbemUserName = user
        g.EditObj.PbemPassword = "pw " & user
        g.EditObj.PbemEmail = user & "@example.org"
        Run(g, c, ServerCommandType.Register, "")
    End Sub

    <Fact>
    Public Sub PbemPlusRegisterChallengeAcceptAndDownload()
        Dim g As GameClass = TestGame.MakeGame()
        Dim e As EditClass = g.EditObj
        Dim port As Integer = FreePort()
        Dim p As New PbemPlusServer.PbemPlusServerClass
        Dim c As ServerClass
        Dim file() As Byte
        Dim alice, bob As String

        ' The program's logs/ folder, where ServerClass writes its log.
        IO.Directory.CreateDirectory(g.AppPath & "logs")
        ' The challenge listing later shows this regime's name as the army name.
        g.Data = New DataClass(4, 4)
        g.Data.AddRegime()
        g.Data.RegimeObj(0).Name = "Red"
        p.Start(port)
        Try
            c = PlusClient(g, port)
            ' Steam registration: the account is made, the serial part of the login is refused.
            SteamRegister(g, c, "alice")
            Assert.Equal(ServerRegisterReplyType.RegisterationSucces, e.ServerRegisterReply)
            Assert.Equal(ServerAuthReplyType.AuthFailure, e.ServerAuthReply)
            Assert.Equal(5, e.ServerExactErrorCode)
            SteamRegister(g, c, "bob")
            ' A session is the cookie text PBEMSESSION=token; built from the token the server gave
            ' the user at index 0 or 1.
            alice = "PBEMSESSION=" & p.UserObj(0).Token & ";"
            bob = "PBEMSESSION=" & p.UserObj(1).Token & ";"

            file = IO.File.ReadAllBytes(TempFile(4000, 4))
            e.PbemTitle = "Duel"
            e.PbemMiscString = "m1"
            e.ServerUploadFile = file
            ' Challenge sends the file, title and misc string placed in EditObj beforehand.
            Run(g, c, ServerCommandType.Challenge, alice)
            Assert.Equal(ServerGenericReplyType.Succes, e.ServerGenericReply)

            Run(g, c, ServerCommandType.Refresh, bob)
            Assert.Equal(ServerGenericReplyType.Succes, e.ServerGenericReply)
            Assert.Single(e.ServerChallengeList)
            Assert.Equal("alice", e.ServerChallengeList(0).challengerUserName)
            Assert.Equal("Duel", e.ServerChallengeList(0).gameName)
            Assert.Equal("Red", e.ServerChallengeList(0).armyName)
            ' AcceptChallenge identifies the challenge by the ID taken from the refresh.
            e.PbemChallengeID = e.ServerChallengeList(0).challengeID
            Run(g, c, ServerCommandType.AcceptChallenge, bob)
            Assert.Equal(ServerGenericReplyType.Succes, e.ServerGenericReply)

            Run(g, c, ServerCommandType.Refresh, alice)
            ' After acceptance the challenge leaves the open list and appears as a running game,
            ' with the challenger as the player to move.
            Assert.Empty(e.ServerChallengeList)
            Assert.Single(e.ServerRunningGameList)
            Assert.Equal("alice", e.ServerRunningGameList(0).playerToUserName)
            Assert.Equal("bob", e.ServerRunningGameList(0).Player2UserName)
            e.PbemGameID = e.ServerRunningGameList(0).gameInstanceID
            Run(g, c, ServerCommandType.PlayTurn, alice)
            Assert.Equal(ServerGenericReplyType.Succes, e.ServerGenericReply)
            ' PlayTurn returns exactly the bytes uploaded with the challenge.
            Assert.Equal(file, e.ServerDownloadFile)

            ' Sending the turn back starts with the serial check, which stays refused.
            e.PbemSteam = False
            e.PbemSerial = "1111-2222-3333-4444"
            e.ServerUploadFile = file
            Run(g, c, ServerCommandType.UploadInstance, alice)
            Assert.Equal(ServerSerialReplyType.SerialNotRegistered, e.ServerSerialReply)
            ' A max step of 1 shows that Go stopped after the serial step.
            Assert.Equal(1, e.ServerCommandMaxStep)
        Finally
            p.Stop()
        End Try
    End Sub

    ' The first line's code: 00 ok, 05 serial not registered, 06 a failure that skips the later
    ' steps, no answer (99, cancelled) 900 no connection.
    <Fact>
    Public Sub PbemPlusReplyCodesThroughGoSteps()
        Dim g As GameClass = TestGame.MakeGame()
        Dim e As EditClass = g.EditObj
        Dim port As Integer = FreePort()
        Dim p As New PbemPlusServer.PbemPlusServerClass
        Dim c As ServerClass

        IO.Directory.CreateDirectory(g.AppPath & "logs")
        p.Start(port)
        c = PlusClient(g, port)
        e.PbemSerial = "1111-2222-3333-4444"
        ' No session is sent; the serial check refuses with code 5 and Go goes no further than
        ' step 1.
        Run(g, c, ServerCommandType.Initialize, "")
        Assert.Equal(5, e.ServerExactErrorCode)
        Assert.Equal(ServerSerialReplyType.SerialNotRegistered, e.ServerSerialReply)
        Assert.Equal(1, e.ServerCommandMaxStep)

        ' A refresh with an empty session fails with code 6, which also stops Go at step 1.
        Run(g, c, ServerCommandType.Refresh, "")
        Assert.Equal(6, e.ServerExactErrorCode)
        Assert.Equal(ServerGenericReplyType.Failure, e.ServerGenericReply)
        Assert.Equal(1, e.ServerCommandMaxStep)

        ' Registering leaves PbemSteam on, and CheckPlayer then succeeds for the name just
        ' registered.
        SteamRegister(g, c, "carol")
        e.PbemCheckPlayer = "carol"
        Run(g, c, ServerCommandType.CheckPlayer, "")
        Assert.Equal(0, e.ServerExactErrorCode)
        Assert.Equal(ServerGenericReplyType.Succes, e.ServerGenericReply)

        ' The server is stopped inside the test itself, because the final Initialize has to find
        ' no listener on the port.
        p.Stop()
        ' With PbemSteam off, Initialize goes through the serial step again, and with no
        ' connection that gives code 900 and sets the lost-connection flag.
        e.PbemSteam = False
        Run(g, c, ServerCommandType.Initialize, "")
        Assert.Equal(900, e.ServerExactErrorCode)
        Assert.Equal(ServerSerialReplyType.NoConnection, e.ServerSerialReply)
        Assert.True(e.ServerLostConnect)
    End Sub

End Class
