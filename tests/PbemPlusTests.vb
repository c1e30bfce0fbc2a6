''' <summary>
''' PBEM++ games from the first screen: the menu's PBEM++ entry (mouse region 1004) shows the PBEM++
''' window (PbemPlusWindowClass, window 91), whose commands run in the server pop-up against the
''' stand-in server in stubs/, driven through Form1 as a player would. Accounts are made on the
''' stand-in and the tests play behind its serial check with the session it keeps for them.
''' </summary>
Public Class PbemPlusTests

    ''' <summary>
    ''' A Steam account made on the stand-in; returns the session cookie a login would give.
    ''' </summary>
    Private Shared Function Account(g As GameClass, port As Integer, p As PbemPlusServer.PbemPlusServerClass, user As String) As String
        Dim c As New ServerClass(g)
        Threading.SynchronizationContext.SetSynchronizationContext(Nothing)
        c.baseurl = "http://127.0.0.1:" & port.ToString & "/"
        g.EditObj.PbemSteam = True
        g.EditObj.PbemUserName = user
        g.EditObj.PbemPassword = "pw " & user
        g.EditObj.PbemEmail = user & "@example.org"
        g.EditObj.ServerCommand = ServerCommandType.Register
        c.Go()
        Return "PBEMSESSION=" & p.UserObj(p.UserCounter).Token & ";"
    End Function

    Private Shared Sub Tick(f As Form1)
        GetType(Form1).GetMethod("Timer1_Tick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(f, New Object() {Nothing, EventArgs.Empty})
    End Sub

    ''' <summary>
    ''' Clicks the button of the top window whose tooltip is tip.
    ''' </summary>
    Private Shared Sub Press(f As Form1, tip As String)
        Dim s As ScreenClass = f.Screeny
        Dim w As WindowClass = s.WindowList(s.WindowCounter)
        Dim i As Integer
        For i = 0 To w.SubPartCounter
            If TypeOf w.SubPartList(i) Is TextButtonPartClass AndAlso CType(w.SubPartList(i), TextButtonPartClass).Descript = tip Then
                StartTests.MouseDown(f, s.WindowX(s.WindowCounter) + w.SubPartX(i) + 5, s.WindowY(s.WindowCounter) + w.SubPartY(i) + 5)
                Return
            End If
        Next
        Throw New Exception("no button " & tip)
    End Sub

    ''' <summary>
    ''' Clicks the screen's mouse region with data d (the menu's entries).
    ''' </summary>
    Private Shared Sub PressRegion(f As Form1, d As Integer)
        Dim i As Integer
        For i = 0 To f.Screeny.MouseCounter
            If f.Screeny.MouseData(i) = d Then
                StartTests.MouseDown(f, f.Screeny.MouseRect(i).X + 5, f.Screeny.MouseRect(i).Y + 5)
                Return
            End If
        Next
        Throw New Exception("no region " & d.ToString)
    End Sub

    ''' <summary>
    ''' The server pop-up Form1 shows now: its client is pointed at the stand-in before its first
    ''' tick, it runs its command, and CLOSE leads back. Returns what it showed.
    ''' </summary>
    Private Shared Function RunPopup(f As Form1, g As GameClass, port As Integer) As String
        Dim w As ServerPopupWindowClass = CType(f.Screeny.WindowList(0), ServerPopupWindowClass)
        Dim n As Integer
        w.ServerObj.baseurl = "http://127.0.0.1:" & port.ToString & "/"
        Tick(f)
        Do While g.EditObj.ServerStatus <> ServerStatusType.Completed And n < 1500
            Threading.Thread.Sleep(10)
            n += 1
        Loop
        Tick(f)
        StartTests.MouseDown(f, f.Screeny.WindowX(0) + 210, f.Screeny.WindowY(0) + 420)
        Return w.ShownText
    End Function

    ''' <summary>
    ''' A two-regime scenario for two humans in the scenario folder; returns its menu region.
    ''' </summary>
    Private Shared Function SaveScenario(g As GameClass, ByRef file As String) As Integer
        Dim dir As String = g.AppPath & "scenarios/"
        Dim files() As String
        If Len(g.ModScenarioDir) > 0 Then dir = g.AppPath & g.ModScenarioDir
        IO.Directory.CreateDirectory(dir)
        file = dir & "0pbemduel.se1"
        g.Data.Name = "Duel at the ford"
        g.Data.RegimeObj(1).AI = False
        g.Data.serialize(file)
        g.HandyFunctionsObj.ZipFile(file)
        files = IO.Directory.GetFiles(dir, "*.se1")
        Array.Sort(files)
        Return Array.IndexOf(files, file) + 1
    End Function

    ''' <summary>
    ''' NEW CHALLENGE, the scenario from the menu, CHALLENGE in its set-up: the window uploads it.
    ''' </summary>
    Private Shared Function IssueChallenge(f As Form1, g As GameClass, port As Integer, scenario As Integer) As String
        Dim x0 As Integer = CInt((g.ScreenWidth - 1024) / 2)
        Dim y0 As Integer = CInt((g.ScreenHeight - 768) / 2)
        Press(f, "Pick a scenario and set up a challenge.")
        PressRegion(f, scenario)
        Assert.Equal(PbemGameSetupPhase.MakingChallenge, g.EditObj.PbemGameSetup)
        StartTests.MouseDown(f, x0 + 700, y0 + 730)
        Assert.IsType(Of PbemPlusWindowClass)(f.Screeny.WindowList(0))
        Tick(f)
        Return RunPopup(f, g, port)
    End Function

    <Fact>
    Public Sub NewUserRegistersFromThePbemWindowAndTheLoginIsRefused()
        Dim g As GameClass = TestGame.MakeGame()
        Dim f As Form1 = g.FormRef
        Dim port As Integer = OnlineTests.FreePort()
        Dim p As New PbemPlusServer.PbemPlusServerClass
        Dim text As String

        IO.Directory.CreateDirectory(g.AppPath & "logs")
        p.Start(port)
        Try
            g.EditObj.PbemSteam = True
            StartTests.StartedForm(f)
            f.Screeny = New FirstScreenClass2(g, f, True)
            PressRegion(f, 1004)
            Press(f, "Register a new account.")
            Assert.IsType(Of RegisterPopup)(f.Screeny.WindowList(0))
            ' Username (80,100), password (80,180) and email (80,340) take the keys at the next tick.
            For Each field As Tuple(Of Integer, String) In {Tuple.Create(110, "dana"), Tuple.Create(190, "pw d"), Tuple.Create(350, "dana@example.org")}
                StartTests.MouseDown(f, f.Screeny.WindowX(0) + 90, f.Screeny.WindowY(0) + field.Item1)
                g.EditObj.TextInputString = field.Item2
                Tick(f)
            Next
            StartTests.MouseDown(f, f.Screeny.WindowX(0) + 330, f.Screeny.WindowY(0) + 420)
            text = RunPopup(f, g, port)
            Assert.Contains("Registration succeeded.", text)
            Assert.Equal("dana@example.org", p.UserObj(0).Email)

            Assert.IsType(Of PbemPlusWindowClass)(f.Screeny.WindowList(0))
            Press(f, "Log in with the account.")
            text = RunPopup(f, g, port)
            Assert.Contains("Command: Login", text)
            Assert.Contains("Login failed.", text)
            Assert.Contains("Server code: 5", text)
            Assert.Equal("", g.EditObj.ServerCookieValue)
        Finally
            p.Stop()
            IO.File.Delete(AppDomain.CurrentDomain.BaseDirectory & "editobj.txt")
            f.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub LogoutEndsTheSession()
        Dim g As GameClass = TestGame.MakeGame()
        Dim f As Form1 = g.FormRef
        Dim port As Integer = OnlineTests.FreePort()
        Dim p As New PbemPlusServer.PbemPlusServerClass

        IO.Directory.CreateDirectory(g.AppPath & "logs")
        p.Start(port)
        Try
            g.EditObj.ServerCookieValue = Account(g, port, p, "erin")
            StartTests.StartedForm(f)
            f.Screeny = New FirstScreenClass2(g, f, True)
            PressRegion(f, 1004)
            Press(f, "Log out.")
            Assert.Contains("The server carried out the command.", RunPopup(f, g, port))
            Assert.Equal("", p.UserObj(0).Token)
            Assert.Equal("", g.EditObj.ServerCookieValue)
        Finally
            p.Stop()
            f.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Alice challenges with a scenario from the set-up, Bob accepts and looks at the game (the
    ''' set-up in Inspecting), Alice downloads it, starts it from the set-up in PlayTurn, plays her
    ''' turn and at Bob's login SAVE + QUIT brings her back to the PBEM++ window, which uploads the
    ''' turn: the stand-in's serial check, the upload's first step, refuses it.
    ''' </summary>
    <Fact>
    Public Sub ChallengeAcceptedTurnDownloadedPlayedAndUploaded()
        Dim g As GameClass = TurnTests.MakeNewGame()
        Dim f As Form1 = g.FormRef
        Dim port As Integer = OnlineTests.FreePort()
        Dim p As New PbemPlusServer.PbemPlusServerClass
        Dim alice, bob, text As String
        Dim file As String = ""
        Dim scenario, i As Integer
        Dim x0 As Integer = CInt((g.ScreenWidth - 1024) / 2)
        Dim y0 As Integer = CInt((g.ScreenHeight - 768) / 2)

        scenario = SaveScenario(g, file)
        p.Start(port)
        Try
            bob = Account(g, port, p, "bob")
            alice = Account(g, port, p, "alice")
            g.EditObj.ServerCookieValue = alice
            StartTests.StartedForm(f)
            f.Screeny = New FirstScreenClass2(g, f, True)
            PressRegion(f, 1004)
            Assert.Contains("The server carried out the command.", IssueChallenge(f, g, port, scenario))
            Assert.Equal("Duel at the ford", p.ChallengeObj(0).GameName)
            ' Regime 0 is player 1 (the challenger's side), regime 1 player 2, regimes 2 to 7 none.
            Assert.Equal("23111111", Mid(p.ChallengeObj(0).MiscData, 57))

            g.EditObj.PbemUserName = "bob"
            g.EditObj.ServerCookieValue = bob
            Press(f, "Get the open challenges and your games.")
            RunPopup(f, g, port)
            Press(f, "Accept this challenge.")
            Assert.Contains("The server carried out the command.", RunPopup(f, g, port))
            Press(f, "Get the open challenges and your games.")
            RunPopup(f, g, port)
            Press(f, "Download the game and look at its set-up.")
            RunPopup(f, g, port)
            Assert.IsType(Of IntroWindowClass2)(f.Screeny.WindowList(0))
            Assert.Equal(PbemGameSetupPhase.Inspecting, g.EditObj.PbemGameSetup)
            StartTests.MouseDown(f, x0 + 35, y0 + 725)
            Assert.IsType(Of PbemPlusWindowClass)(f.Screeny.WindowList(0))

            g.EditObj.PbemUserName = "alice"
            g.EditObj.ServerCookieValue = alice
            Press(f, "Get the open challenges and your games.")
            RunPopup(f, g, port)
            Press(f, "Download the game and play your turn.")
            RunPopup(f, g, port)
            Assert.Equal(PbemGameSetupPhase.PlayTurn, g.EditObj.PbemGameSetup)
            Assert.Equal(1, g.Data.PbemGameID)
            Assert.Equal("bob", g.Data.PbemPlayer2)
            ' START PBEM++, then LOGIN and START TURN for regime 0, END TURN on the map.
            StartTests.MouseDown(f, x0 + 700, y0 + 730)
            Assert.IsType(Of GameLoopScreenClass2)(f.Screeny)
            Tick(f)
            StartTests.MouseDown(f, x0 + 450, y0 + 727)
            StartTests.MouseDown(f, x0 + 505, y0 + 727)
            Assert.IsType(Of PlayScreenClass2)(f.Screeny)
            StartTests.MouseDown(f, g.ScreenWidth - 100, g.ScreenHeight - 20)
            For i = 1 To 100
                Tick(f)
                If g.Data.Turn = 1 Then Exit For
            Next
            ' Bob's login: SAVE + QUIT.
            StartTests.MouseDown(f, x0 + 580, y0 + 727)
            Assert.IsType(Of PbemPlusWindowClass)(f.Screeny.WindowList(0))
            Tick(f)
            text = RunPopup(f, g, port)
            Assert.Contains("Command: UploadInstance", text)
            Assert.Contains("Serial is not registered.", text)
            Assert.Equal(1, g.Data.Round)
            Assert.Equal(0, p.InstanceObj(0).TurnNo)
        Finally
            p.Stop()
            IO.File.Delete(file)
            IO.File.Delete(IO.Path.Combine(g.AppPath_SAVEGAMES, "pbemplus.se1"))
            f.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub ChallengerCancelsTheOpenChallenge()
        Dim g As GameClass = TurnTests.MakeNewGame()
        Dim f As Form1 = g.FormRef
        Dim port As Integer = OnlineTests.FreePort()
        Dim p As New PbemPlusServer.PbemPlusServerClass
        Dim file As String = ""
        Dim scenario As Integer

        scenario = SaveScenario(g, file)
        p.Start(port)
        Try
            g.EditObj.ServerCookieValue = Account(g, port, p, "carl")
            StartTests.StartedForm(f)
            f.Screeny = New FirstScreenClass2(g, f, True)
            PressRegion(f, 1004)
            IssueChallenge(f, g, port, scenario)
            Press(f, "Get the open challenges and your games.")
            RunPopup(f, g, port)
            Press(f, "Withdraw your challenge.")
            Assert.Contains("The server carried out the command.", RunPopup(f, g, port))
            Assert.Equal(2, p.ChallengeObj(0).Status)
        Finally
            p.Stop()
            IO.File.Delete(file)
            IO.File.Delete(IO.Path.Combine(g.AppPath_SAVEGAMES, "pbemplus.se1"))
            f.Dispose()
        End Try
    End Sub

End Class
