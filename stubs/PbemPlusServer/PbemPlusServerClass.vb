' Stand-in for the game's PBEM++ server, which is not part of this project. It serves plain HTTP on
' 127.0.0.1, keeps what the client (ServerClass) sends in memory (users, challenges, games with their
' latest file, ratings) and answers from that the way ServerClass reads it: a first line starting
' with a two-digit code (00 is success), then CSV lines for the lists, or the raw file for a
' download. The session travels in the cookie PBEMSESSION. Serial checks belong to a licence
' server: they are always refused here.
Imports System.IO
Imports System.Net
Imports System.Text

Public Class PbemPlusServerClass
    ''' <summary>
    ''' A game whose player to move has not uploaded for this many days can be claimed by the other.
    ''' </summary>
    Public AbandonDays As Integer = 14

    ' Records are never removed, so an id is its index + 1.
    Public UserCounter As Integer = -1
    Public UserObj(0) As UserClass
    Public ChallengeCounter As Integer = -1
    Public ChallengeObj(0) As ChallengeClass
    Public InstanceCounter As Integer = -1
    Public InstanceObj(0) As InstanceClass

    Dim listener As HttpListener
    Dim worker As Threading.Thread

    ''' <summary>
    ''' Serves http://127.0.0.1:port/ (the client's baseurl and exchangebaseurl are then
    ''' http://127.0.0.1:port/).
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
        Dim script As String
        Dim body() As Byte
        Dim reply As String
        Dim data() As Byte

        script = LCase(ctx.Request.Url.Segments(ctx.Request.Url.Segments.GetUpperBound(0)))
        Using ms As New MemoryStream
            ctx.Request.InputStream.CopyTo(ms)
            body = ms.ToArray
        End Using
        Try
            data = Nothing
            If script = "download_instance.php" Then data = Download(ctx)
            If IsNothing(data) Then
                reply = Answer(ctx, script, body)
                If reply = "" Then ctx.Response.StatusCode = 404
                data = Encoding.ASCII.GetBytes(reply)
                ctx.Response.ContentType = "text/plain"
            End If
        Catch ex As Exception
            ctx.Response.StatusCode = 500
            data = Encoding.ASCII.GetBytes(ex.Message)
        End Try
        ctx.Response.ContentLength64 = data.Length
        ctx.Response.OutputStream.Write(data, 0, data.Length)
        ctx.Response.Close()
    End Sub

    ' The scripts ServerClass calls. Gives "" for any other script.
    Private Function Answer(ctx As HttpListenerContext, script As String, body() As Byte) As String
        Dim q As Specialized.NameValueCollection = ctx.Request.QueryString
        Dim u As UserClass = GetUserByToken(ctx.Request.Cookies("PBEMSESSION"))

        Select Case script
            ' A licence server's checks.
            Case "serial_information.php" : Return "05 Serial is not registered."
            Case "register.php" : Return "03 Serial does not exist."
            Case "auth.php", "auth_steam.php" : Return Login(q("login"), q("password"))
            Case "register_steam.php" : Return RegisterUser(q("login"), q("password"), q("email"))
            Case "rankings.php" : Return Ranking(q("login"))
            Case "list_challenges.php", "games_list.php", "logout.php", "accept_challenge.php", "cancel_challenge.php", "claim_old_game.php",
                 "download_instance.php", "issue_challenge.php", "mark_game_viewed.php", "upload_instance.php"
                If IsNothing(u) Then Return "06 User not logged in."
            Case Else
                Return ""
        End Select

        Select Case script
            Case "list_challenges.php" : Return ListChallenges()
            Case "games_list.php" : Return ListGames(u)
            Case "logout.php"
                u.Token = ""
                Return "00"
            Case "accept_challenge.php" : Return AcceptChallenge(u, CInt(Val(q("ChallengeID"))), q("ChallengePassword"))
            Case "cancel_challenge.php" : Return CancelChallenge(u, CInt(Val(q("ChallengeID"))))
            Case "claim_old_game.php" : Return ClaimGame(u, CInt(Val(q("InstanceID"))))
            Case "issue_challenge.php" : Return IssueChallenge(u, q, body)
            ' Download answered with the file already when the game is the caller's.
            Case "download_instance.php" : Return "29 You are not in this challenge."
            Case "mark_game_viewed.php" : Return MarkViewed(u, CInt(Val(q("InstanceID"))), CInt(Val(q("Viewed"))))
        End Select
        Return UploadTurn(u, q, body)
    End Function

    ' Name and password are checked; the serial part is a licence server's check and is refused.
    Private Function Login(loginName As String, password As String) As String
        Dim u As UserClass = GetUserByLogin(loginName)
        If IsNothing(u) Then Return "08 Login is not correct."
        If u.Password <> password Then Return "10 Wrong credentials."
        Return "05 Serial is not registered."
    End Function

    Private Function RegisterUser(loginName As String, password As String, email As String) As String
        Dim u As UserClass
        Dim i As Integer

        If String.IsNullOrWhiteSpace(loginName) Or String.IsNullOrEmpty(password) Or String.IsNullOrWhiteSpace(email) Then Return "01 Not enough data."
        loginName = loginName.Trim
        email = email.Trim
        ' Names go into the CSV lists, so they may hold no comma or quote.
        If loginName.IndexOfAny(New Char() {","c, """"c}) >= 0 Then Return "08 Login is not correct."
        If email.IndexOf("@") < 1 Then Return "13 Email is not correct."
        If Not IsNothing(GetUserByLogin(loginName)) Then Return "07 Login already exists."
        For i = 0 To UserCounter
            If LCase(UserObj(i).Email) = LCase(email) Then Return "12 Email already exists."
        Next
        u = New UserClass
        u.UserID = UserCounter + 2
        u.Login = loginName
        u.Password = password
        u.Email = email
        u.Token = Guid.NewGuid.ToString("N")
        u.Rating = 1500
        UserCounter += 1
        ReDim Preserve UserObj(UserCounter)
        UserObj(UserCounter) = u
        Return "00"
    End Function

    ' login,rating,wins,losses,draws
    Private Function Ranking(loginName As String) As String
        Dim u As UserClass = GetUserByLogin(loginName)
        If IsNothing(u) Then Return "08 Login is not correct."
        Return "00" & vbLf & u.Login & "," & u.Rating.ToString & "," & u.Wins.ToString & "," & u.Losses.ToString & "," & u.Draws.ToString
    End Function

    ' id,"user",side,firstSide,"name",date,private,product,"army",points,show,misc
    Private Function ListChallenges() As String
        Dim s As New StringBuilder("00")
        Dim c As ChallengeClass
        Dim i As Integer
        For i = 0 To ChallengeCounter
            c = ChallengeObj(i)
            If c.Status = 0 Then
                s.Append(vbLf & c.ChallengeID.ToString & ",""" & GetUser(c.UserID).Login & """," & c.ChallengerSide.ToString & "," & c.FirstPlayerSide.ToString & ",""" & c.GameName & """," &
                         c.DateIssued.ToString("yyyy-MM-dd HH:mm:ss") & "," & If(c.Password <> "", "1", "0") & "," & c.ProductID.ToString & ",""" & c.ArmyName & """," &
                         c.ArmyPoints.ToString & "," & c.ShowName.ToString & "," & c.MiscData)
            End If
        Next
        Return s.ToString
    End Function

    ' id,paired,"playerTo","player1","player2",turn,name,issued,lastUploaded,gameOver,player1Losses,player2Losses,
    ' viewed,resigned,scorePlayer1,misc,lastTurnUploaded. There are no paired games here (0).
    Private Function ListGames(u As UserClass) As String
        Dim s As New StringBuilder("00")
        Dim g As InstanceClass
        Dim viewed As Integer
        Dim i As Integer
        For i = 0 To InstanceCounter
            g = InstanceObj(i)
            If g.Player1ID = u.UserID Or g.Player2ID = u.UserID Then
                If g.Player1ID = u.UserID Then viewed = g.Player1Viewed Else viewed = g.Player2Viewed
                s.Append(vbLf & g.InstanceID.ToString & ",0,""" & GetUser(g.PlayerToID).Login & """,""" & GetUser(g.Player1ID).Login & """,""" & GetUser(g.Player2ID).Login & """," &
                         g.TurnNo.ToString & "," & g.GameName & "," & g.DateIssued.ToString("yyyy-MM-dd HH:mm:ss") & "," & g.LastUploaded.ToString("yyyy-MM-dd HH:mm:ss") & "," &
                         If(g.GameOver, "1", "0") & "," & g.Player1Losses.ToString & "," & g.Player2Losses.ToString & "," & viewed.ToString & "," & g.Resigned.ToString & "," &
                         g.ScorePlayer1.ToString & "," & g.MiscData & "," & g.LastUploaded.ToString("yyyy-MM-dd HH:mm:ss"))
            End If
        Next
        Return s.ToString
    End Function

    ' The body is the game file; FileSize must match it.
    Private Function IssueChallenge(u As UserClass, q As Specialized.NameValueCollection, body() As Byte) As String
        Dim c As New ChallengeClass

        If body.Length = 0 Then Return "01 Not enough data."
        If CLng(Val(q("FileSize"))) <> body.Length Then Return "36 File size mismatch."
        c.GameName = q("GameName") & ""
        c.ArmyName = q("ArmyName") & ""
        c.MiscData = q("MiscData") & ""
        If (c.GameName & c.ArmyName & c.MiscData).IndexOfAny(New Char() {","c, """"c, ControlChars.Lf}) >= 0 Then Return "54 Data not valid."
        c.ChallengerSide = CInt(Val(q("ChallengerSide")))
        c.FirstPlayerSide = CInt(Val(q("FirstPlayerSide")))
        If c.ChallengerSide < 1 Or c.ChallengerSide > 2 Or c.FirstPlayerSide < 1 Or c.FirstPlayerSide > 2 Then Return "50 Wrong side."
        c.ChallengeID = ChallengeCounter + 2
        c.UserID = u.UserID
        c.DateIssued = Date.Now
        c.Password = q("ChallengePassword") & ""
        c.ProductID = CInt(Val(q("ProductID")))
        c.ArmyPoints = CInt(Val(q("ArmyPoints")))
        c.ShowName = CInt(Val(q("ShowName")))
        c.FileData = body
        ChallengeCounter += 1
        ReDim Preserve ChallengeObj(ChallengeCounter)
        ChallengeObj(ChallengeCounter) = c
        Return "00"
    End Function

    ' Starts the game: the challenge's file is its first file.
    Private Function AcceptChallenge(u As UserClass, challengeID As Integer, password As String) As String
        Dim c As ChallengeClass = GetChallenge(challengeID)
        Dim g As New InstanceClass

        If IsNothing(c) OrElse c.Status = 2 Then Return "53 Data not found."
        If c.Status = 1 Or c.UserID = u.UserID Then Return "28 Challenge already accepted."
        If c.Password <> "" And password <> c.Password Then Return "34 Invalid Password."
        c.Status = 1
        g.InstanceID = InstanceCounter + 2
        If c.ChallengerSide = 1 Then
            g.Player1ID = c.UserID
            g.Player2ID = u.UserID
        Else
            g.Player1ID = u.UserID
            g.Player2ID = c.UserID
        End If
        If c.FirstPlayerSide = 1 Then g.PlayerToID = g.Player1ID Else g.PlayerToID = g.Player2ID
        g.GameName = c.GameName
        g.DateIssued = c.DateIssued
        g.LastUploaded = Date.Now
        g.MiscData = c.MiscData
        g.FileData = c.FileData
        InstanceCounter += 1
        ReDim Preserve InstanceObj(InstanceCounter)
        InstanceObj(InstanceCounter) = g
        Return "00"
    End Function

    Private Function CancelChallenge(u As UserClass, challengeID As Integer) As String
        Dim c As ChallengeClass = GetChallenge(challengeID)
        If IsNothing(c) OrElse c.Status = 2 Then Return "53 Data not found."
        If c.UserID <> u.UserID Then Return "29 You are not in this challenge."
        If c.Status = 1 Then Return "28 Challenge already accepted."
        c.Status = 2
        Return "00"
    End Function

    ' The game's latest file as the raw body, or Nothing to answer with a code line.
    Private Function Download(ctx As HttpListenerContext) As Byte()
        Dim u As UserClass = GetUserByToken(ctx.Request.Cookies("PBEMSESSION"))
        Dim g As InstanceClass = GetInstance(CInt(Val(ctx.Request.QueryString("InstanceID"))))
        If IsNothing(u) OrElse IsNothing(g) OrElse (g.Player1ID <> u.UserID And g.Player2ID <> u.UserID) Then Return Nothing
        ctx.Response.ContentType = "application/octet-stream"
        Return g.FileData
    End Function

    ' The body is the new game file; FileSize must match it. The turn passes to PlayerToUserName.
    Private Function UploadTurn(u As UserClass, q As Specialized.NameValueCollection, body() As Byte) As String
        Dim g As InstanceClass = GetInstance(CInt(Val(q("GameInstanceID"))))
        Dim nextUser As UserClass = GetUserByLogin(q("PlayerToUserName"))

        If IsNothing(g) OrElse (g.Player1ID <> u.UserID And g.Player2ID <> u.UserID) Then Return "29 You are not in this challenge."
        If g.GameOver Then Return "30 Challenge already finished."
        If g.PlayerToID <> u.UserID Then Return "23 Wrong Turn."
        If body.Length = 0 Or CLng(Val(q("FileSize"))) <> body.Length Then Return "36 File size mismatch."
        If IsNothing(nextUser) OrElse (nextUser.UserID <> g.Player1ID And nextUser.UserID <> g.Player2ID) Then Return "08 Login is not correct."
        g.FileData = body
        g.TurnNo = CInt(Val(q("TurnNo")))
        g.LastUploaded = Date.Now
        g.PlayerToID = nextUser.UserID
        g.Player1Viewed = 0
        g.Player2Viewed = 0
        If Val(q("GameOver")) = 1 Then
            g.Player1Losses = CInt(Val(q("Player1Losses")))
            g.Player2Losses = CInt(Val(q("Player2Losses")))
            g.Resigned = CInt(Val(q("Resigned")))
            g.ScorePlayer1 = CInt(Val(q("ScorePlayer1")))
            EndGame(g)
        End If
        Return "00"
    End Function

    ' Ends a game once its loss flags are set: one loss each is a draw.
    Private Sub EndGame(g As InstanceClass)
        Dim p1 As UserClass = GetUser(g.Player1ID)
        Dim p2 As UserClass = GetUser(g.Player2ID)
        Dim change As Integer
        Dim score As Double

        g.GameOver = True
        If g.Player1Losses = g.Player2Losses Then
            score = 0.5
            p1.Draws += 1
            p2.Draws += 1
        ElseIf g.Player2Losses > 0 Then
            score = 1
            p1.Wins += 1
            p2.Losses += 1
        Else
            score = 0
            p1.Losses += 1
            p2.Wins += 1
        End If
        ' Elo with K = 32.
        change = CInt(Math.Round(32 * (score - 1 / (1 + 10 ^ ((p2.Rating - p1.Rating) / 400)))))
        p1.Rating += change
        p2.Rating -= change
    End Sub

    Private Function MarkViewed(u As UserClass, instanceID As Integer, viewed As Integer) As String
        Dim g As InstanceClass = GetInstance(instanceID)
        If IsNothing(g) OrElse (g.Player1ID <> u.UserID And g.Player2ID <> u.UserID) Then Return "29 You are not in this challenge."
        If g.Player1ID = u.UserID Then g.Player1Viewed = viewed Else g.Player2Viewed = viewed
        Return "00"
    End Function

    ' The other player may claim a game whose player to move has been silent for AbandonDays: he
    ' wins it.
    Private Function ClaimGame(u As UserClass, instanceID As Integer) As String
        Dim g As InstanceClass = GetInstance(instanceID)
        If IsNothing(g) OrElse (g.Player1ID <> u.UserID And g.Player2ID <> u.UserID) Then Return "29 You are not in this challenge."
        If g.GameOver Then Return "30 Challenge already finished."
        If g.PlayerToID = u.UserID Or g.LastUploaded.AddDays(AbandonDays) > Date.Now Then Return "31 Challenge not set as abandoned yet."
        If g.Player1ID = u.UserID Then g.Player2Losses = 1 Else g.Player1Losses = 1
        g.Resigned = 1
        EndGame(g)
        Return "00"
    End Function

    Private Function GetUser(userID As Integer) As UserClass
        If userID < 1 Or userID > UserCounter + 1 Then Return Nothing
        Return UserObj(userID - 1)
    End Function

    Private Function GetUserByLogin(loginName As String) As UserClass
        Dim i As Integer
        If IsNothing(loginName) Then Return Nothing
        For i = 0 To UserCounter
            If LCase(UserObj(i).Login) = LCase(loginName.Trim) Then Return UserObj(i)
        Next
        Return Nothing
    End Function

    Private Function GetUserByToken(cookie As Cookie) As UserClass
        Dim i As Integer
        If IsNothing(cookie) OrElse cookie.Value = "" Then Return Nothing
        For i = 0 To UserCounter
            If UserObj(i).Token = cookie.Value Then Return UserObj(i)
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
End Class
