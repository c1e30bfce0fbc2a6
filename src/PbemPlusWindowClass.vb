''' <summary>
''' The PBEM++ window of the first screen (window 91; FirstScreenClass2 shows it for its menu's
''' PBEM++ entry and for the set-up's UnHideWindow 91). It shows the account, whether a session
''' is open (EditObj.ServerCookieValue) and the challenges and games of the last reply
''' (EditObj.ServerChallengeList, ServerRunningGameList). Every command runs in the server pop-up
''' (PopupValue 15); REGISTER opens RegisterPopup (PopupValue 16). NEW CHALLENGE sends the player to
''' the menu to pick the scenario, whose set-up opens in MakingChallenge. At its ticks the window
''' takes up what the set-up and the turn loop left: a challenge made (ChallengeMade) is uploaded
''' with Challenge, a PBEM++ turn played (PlayTurn) with UploadInstance, both as the game saves a
''' file; a downloaded game (PlayTurn) is loaded and opened: the set-up in PlayTurn (round 0, the
''' player's move) or Inspecting (not the player's move), else the turn loop.
''' </summary>
Public Class PbemPlusWindowClass
    Inherits WindowClass

    ''' <summary>
    ''' Sub-part ids of the fixed buttons. Each View sets them and HandleMouseClick compares against
    ''' them.
    ''' </summary>
    Dim backid As Integer
    Dim registerid As Integer
    Dim loginid As Integer
    Dim refreshid As Integer
    Dim logoutid As Integer
    Dim challengeid As Integer
    ''' <summary>
    ''' The ACCEPT or CANCEL button of challenge i, the PLAY TURN or VIEW button of game i (0 for
    ''' none).
    ''' </summary>
    Dim ChallengeButId() As Integer
    ''' <summary>
    ''' Sized along with the game list in View. Slots past the fifth entry, and games without a
    ''' button, stay 0.
    ''' </summary>
    Dim GameButId() As Integer
    ''' <summary>
    ''' The game of ServerRunningGameList whose file PlayTurn downloads.
    ''' </summary>
    Dim GameNr As Integer
    ''' <summary>
    ''' EditObj.ServerStatusStartTime when the window was drawn; a command run since draws it again.
    ''' </summary>
    Dim ShownTime As Date

    ''' <summary>
    ''' The window is always 1024 by 768 over the first-screen background.
    ''' </summary>
    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, 1024, 768, -1, tGame.BACKGROUND1BRADATRO, False, 0, True, "", True, Nothing, -1, -1, False)
        View()
    End Sub

    Public Sub View()
        Dim e As EditClass = game.EditObj
        Dim gr As Graphics
        Dim tex As String
        Dim i As Integer
        Dim y As Integer

        ' Removes every sub-part, last first, so the ids kept in the fields and arrays from the
        ' last draw are replaced below.
        For i = SubPartCounter To 0 Step -1
            RemoveSubPart(SubPartID(i))
        Next
        NewBackGroundAndClearAll(1024, 768, game.BACKGROUND1BRADATRO)
        ' Recording the start time here lets handleTimer redraw once a newer command has run.
        ShownTime = e.ServerStatusStartTime
        gr = Graphics.FromImage(OwnBitmap)
        DrawMessFrame(OwnBitmap, gr, 0, 0, 1024, 768)
        DrawTextColouredBradatro(gr, "PBEM++ GAMES", game.BradatroFont1, 90, 30, Color.White)
        tex = "Account: " & e.PbemUserName
        ' The session counts as open while a cookie is held, and a successful logout clears it in
        ' handleTimer.
        If e.ServerCookieValue <> "" Then tex &= "   (logged in)" Else tex &= "   (not logged in)"
        DrawTextColouredBradatro(gr, tex, game.BradatroFont4, 90, 80, Color.White)
        registerid = AddSubPart(New TextButtonPartClass("REGISTER", 150, "Register a new account.", OwnBitmap, 90, 115, False, False, 35, 13, game.BradatroFont3, True, True, "", Nothing, False, 0, 0, 0, 0, ""), 90, 115, 150, 35, 1)
        loginid = AddSubPart(New TextButtonPartClass("LOGIN", 150, "Log in with the account.", OwnBitmap, 250, 115, False, False, 35, 13, game.BradatroFont3, True, True, "", Nothing, False, 0, 0, 0, 0, ""), 250, 115, 150, 35, 1)
        refreshid = AddSubPart(New TextButtonPartClass("REFRESH", 150, "Get the open challenges and your games.", OwnBitmap, 410, 115, False, False, 35, 13, game.BradatroFont3, True, True, "", Nothing, False, 0, 0, 0, 0, ""), 410, 115, 150, 35, 1)
        logoutid = AddSubPart(New TextButtonPartClass("LOGOUT", 150, "Log out.", OwnBitmap, 570, 115, False, False, 35, 13, game.BradatroFont3, True, True, "", Nothing, False, 0, 0, 0, 0, ""), 570, 115, 150, 35, 1)
        challengeid = AddSubPart(New TextButtonPartClass("NEW CHALLENGE", 200, "Pick a scenario and set up a challenge.", OwnBitmap, 730, 115, False, False, 35, 13, game.BradatroFont3, True, True, "", Nothing, False, 0, 0, 0, 0, ""), 730, 115, 200, 35, 1)

        DrawTextColouredBradatro(gr, "OPEN CHALLENGES", game.BradatroFont1, 90, 180, Color.White)
        ReDim ChallengeButId(0)
        If Not IsNothing(e.ServerChallengeList) Then
            ' Sized one slot larger than the list. Only the first five entries (index 0 to 4) get
            ' a row, at y 220, 260 and on up to 380, and the other slots stay 0. Example: seven
            ' challenges give slots 0 to 7, with buttons in slots 0 to 4.
            ReDim ChallengeButId(e.ServerChallengeList.GetUpperBound(0) + 1)
            For i = 0 To Math.Min(4, e.ServerChallengeList.GetUpperBound(0))
                y = 220 + i * 40
                With e.ServerChallengeList(i)
                    tex = .gameName & "  by " & .challengerUserName & "  (" & .armyName & ")"
                    If .challengePrivate = 1 Then tex &= "  password"
                    DrawTextColouredBradatro(gr, tex, game.BradatroFont4, 90, y + 8, Color.White)
                    ' Names are compared without case, just as HandleMouseClick does when it
                    ' chooses between cancel and accept.
                    If LCase(.challengerUserName) = LCase(e.PbemUserName) Then
                        ChallengeButId(i) = AddSubPart(New TextButtonPartClass("CANCEL", 160, "Withdraw your challenge.", OwnBitmap, 770, y, False, False, 35, 13, game.BradatroFont3, True, True, "", Nothing, False, 0, 0, 0, 0, ""), 770, y, 160, 35, 1)
                    Else
                        ChallengeButId(i) = AddSubPart(New TextButtonPartClass("ACCEPT", 160, "Accept this challenge.", OwnBitmap, 770, y, False, False, 35, 13, game.BradatroFont3, True, True, "", Nothing, False, 0, 0, 0, 0, ""), 770, y, 160, 35, 1)
                    End If
                End With
            Next
        End If

        DrawTextColouredBradatro(gr, "YOUR GAMES", game.BradatroFont1, 90, 430, Color.White)
        ReDim GameButId(0)
        If Not IsNothing(e.ServerRunningGameList) Then
            ReDim GameButId(e.ServerRunningGameList.GetUpperBound(0) + 1)
            ' Rows run from y 470 to 630 for the fifth game, clear of the status line at 680.
            For i = 0 To Math.Min(4, e.ServerRunningGameList.GetUpperBound(0))
                y = 470 + i * 40
                With e.ServerRunningGameList(i)
                    tex = .GameName & "  " & .Player1UserName & " vs " & .Player2UserName & "  turn " & .TurnNo.ToString
                    ' A finished game gets no button, and its slot stays 0.
                    If .GameOver Then
                        tex &= "  game over"
                    ElseIf LCase(.playerToUserName) = LCase(e.PbemUserName) Then
                        GameButId(i) = AddSubPart(New TextButtonPartClass("PLAY TURN", 160, "Download the game and play your turn.", OwnBitmap, 770, y, False, False, 35, 13, game.BradatroFont3, True, True, "", Nothing, False, 0, 0, 0, 0, ""), 770, y, 160, 35, 1)
                    Else
                        tex &= "  " & .playerToUserName & " to move"
                        GameButId(i) = AddSubPart(New TextButtonPartClass("VIEW", 160, "Download the game and look at its set-up.", OwnBitmap, 770, y, False, False, 35, 13, game.BradatroFont3, True, True, "", Nothing, False, 0, 0, 0, 0, ""), 770, y, 160, 35, 1)
                    End If
                    ' The text is drawn after the branches, because they append to tex.
                    DrawTextColouredBradatro(gr, tex, game.BradatroFont4, 90, y + 8, Color.White)
                End With
            Next
        End If

        ' Once any command has been sent, shows the last command together with the server's exact
        ' code.
        If e.ServerCommand <> ServerCommandType.None Then
            DrawTextColouredBradatro(gr, "Last command: " & e.ServerCommand.ToString & ", server code " & e.ServerExactErrorCode.ToString, game.BradatroFont4, 90, 680, Color.White)
        End If
        backid = AddSubPart(New TextButtonPartClass("BACK", 150, "Back to the scenarios.", OwnBitmap, 20, 718, False, False, 35, 13, game.BradatroFont3, True, True, "", Nothing, False, 0, 0, 0, 0, ""), 20, 718, 150, 35, 1)
        gr.Dispose()
    End Sub

    ''' <summary>
    ''' Asks for the server pop-up to run the command.
    ''' </summary>
    Private Function RunCommand(ByVal command As ServerCommandType) As WindowReturnClass
        Dim ReturnValue As New WindowReturnClass
        ' The pop-up takes its command from ServerCommand, and PopupValue 15 selects that pop-up.
        game.EditObj.ServerCommand = command
        game.EditObj.PopupValue = 15
        ' The pop-up then refreshes the screen below when it closes, and no map's callback runs.
        game.EditObj.MyDelegate = Nothing
        game.EditObj.MyDelegateMap = Nothing
        ReturnValue.AddCommand(5, 14)
        ReturnValue.SetFlag(True)
        Return ReturnValue
    End Function

    Public Overrides Function handleTimer() As WindowReturnClass
        Dim ReturnValue As New WindowReturnClass
        Dim e As EditClass = game.EditObj
        Dim file As String
        Dim misc As String
        Dim i As Integer

        ' One file serves both directions: the game is written here to upload it, and a downloaded
        ' game is written here to load it.
        file = IO.Path.Combine(game.AppPath_SAVEGAMES, "pbemplus.se1")
        ' Both phases serialize the current game, pass the file through ZipFile, and send whatever
        ' is at the path then as ServerUploadFile.
        If e.PbemGameSetup = PbemGameSetupPhase.ChallengeMade Or e.PbemGameSetup = PbemGameSetupPhase.PlayTurn Then
            game.Data.serialize(file)
            game.HandyFunctionsObj.ZipFile(file)
            e.ServerUploadFile = IO.File.ReadAllBytes(file)
            If e.PbemGameSetup = PbemGameSetupPhase.PlayTurn Then
                ' The phase is reset before returning, so the next tick does not upload the turn
                ' again.
                e.PbemGameSetup = PbemGameSetupPhase.None
                Return RunCommand(ServerCommandType.UploadInstance)
            End If
            ' The set-up's choices where IntroWindowClass2 reads them back: fog of war, passwords,
            ' PBEM protection and hidden AI moves at 41 to 44, the variants at 45 to 56 and one digit
            ' per regime from 57 (0 AI, 2 player 1, 3 player 2, 1 as it is).
            misc = New String("0"c, 40)
            If game.Data.FOWOn Then misc &= "1" Else misc &= "0"
            If game.Data.PasswordsOn Then misc &= "1" Else misc &= "0"
            If game.Data.PBEM Then misc &= "1" Else misc &= "0"
            If game.Data.DontShowAIMove Then misc &= "1" Else misc &= "0"
            For i = 0 To 11
                ' A variant counts as on when it points to a game slot above 0, and a variant of
                ' -1 counts as off.
                If game.Data.Variants(i) > -1 AndAlso game.Data.GameSlot(game.Data.Variants(i)) > 0 Then misc &= "1" Else misc &= "0"
            Next
            For i = 0 To 7
                ' Slots beyond RegimeCounter give 1.
                If i > game.Data.RegimeCounter Then
                    misc &= "1"
                ElseIf game.Data.RegimeObj(i).AI Then
                    misc &= "0"
                ElseIf game.Data.RegimeObj(i).PbemPlayer = 1 Then
                    misc &= "2"
                ElseIf game.Data.RegimeObj(i).PbemPlayer = 2 Then
                    misc &= "3"
                Else
                    misc &= "1"
                End If
            Next
            e.PbemMiscString = misc
            e.PbemGameSetup = PbemGameSetupPhase.None
            Return RunCommand(ServerCommandType.Challenge)
        End If
        ' Any other phase (a set-up left with Back, a challenge not made) ends here.
        e.PbemGameSetup = PbemGameSetupPhase.None

        ' Only a completed PlayTurn with bytes still held loads a game. Clearing
        ' ServerDownloadFile after writing keeps later ticks from loading it again.
        If e.ServerCommand = ServerCommandType.PlayTurn And e.ServerStatus = ServerStatusType.Completed And Not IsNothing(e.ServerDownloadFile) Then
            IO.File.WriteAllBytes(file, e.ServerDownloadFile)
            e.ServerDownloadFile = Nothing
            game.Data.LoadGame = file
            game.HandyFunctionsObj.LoadGameNow()
            ' GameNr is the row clicked in HandleMouseClick. These values are written after
            ' LoadGameNow, so they land on the game just loaded.
            With e.ServerRunningGameList(GameNr)
                game.Data.PbemGameID = .gameInstanceID
                game.Data.PbemPlayer1 = .Player1UserName
                game.Data.PbemPlayer2 = .Player2UserName
                e.PbemPlayer2 = .Player2UserName
                e.PbemChallengeMiscData = .MiscData
                ' The phase is Inspecting unless the list entry names this account as the player
                ' to move.
                e.PbemGameSetup = PbemGameSetupPhase.Inspecting
                If LCase(.playerToUserName) = LCase(e.PbemUserName) Then e.PbemGameSetup = PbemGameSetupPhase.PlayTurn
            End With
            e.ShowInitialMenu = False
            ' Example: the player's move in round 0 opens the set-up in PlayTurn, and in round 3
            ' it opens the turn loop. A game viewed while the other player moves opens the set-up
            ' in Inspecting.
            If e.PbemGameSetup = PbemGameSetupPhase.PlayTurn And game.Data.Round > 0 Then
                ReturnValue.AddCommand(3, 13)
            Else
                ReturnValue.AddCommand(3, 12)
            End If
            ReturnValue.SetFlag(True)
            Return ReturnValue
        End If
        ' A logout ends the session.
        If e.ServerCommand = ServerCommandType.Logout And e.ServerGenericReply = ServerGenericReplyType.Succes Then e.ServerCookieValue = ""
        ' A command run since the last draw changed the start time, so the lists and status are
        ' drawn again.
        If e.ServerStatusStartTime <> ShownTime Then
            View()
            ReturnValue.SetFlag(True)
        End If
        Return ReturnValue
    End Function

    Public Overrides Function HandleMouseClick(x As Integer, y As Integer, b As Integer) As WindowReturnClass
        Dim q As Integer
        Dim i As Integer
        Dim ReturnValue As New WindowReturnClass
        For q = 0 To SubPartCounter
            If x > SubPartX(q) And x < SubPartX(q) + SubPartW(q) AndAlso y > SubPartY(q) And y < SubPartY(q) + SubPartH(q) Then
                Select Case SubPartID(q)
                    Case backid
                        ' Returns to the scenario menu.
                        game.EditObj.ShowInitialMenu = True
                        ReturnValue.AddCommand(3, 12)
                        ReturnValue.SetFlag(True)
                        Return ReturnValue
                    Case registerid
                        ' Opens the register pop-up directly, without setting ServerCommand.
                        game.EditObj.PopupValue = 16
                        game.EditObj.MyDelegate = Nothing
                        game.EditObj.MyDelegateMap = Nothing
                        ReturnValue.AddCommand(5, 14)
                        ReturnValue.SetFlag(True)
                        Return ReturnValue
                    Case loginid
                        Return RunCommand(ServerCommandType.Login)
                    Case refreshid
                        Return RunCommand(ServerCommandType.Refresh)
                    Case logoutid
                        Return RunCommand(ServerCommandType.Logout)
                    Case challengeid
                        ' The phase tells the scenario set-up to make a challenge, and handleTimer
                        ' takes it up once the phase becomes ChallengeMade.
                        game.EditObj.PbemGameSetup = PbemGameSetupPhase.MakingChallenge
                        game.EditObj.ShowInitialMenu = True
                        ReturnValue.AddCommand(3, 12)
                        ReturnValue.SetFlag(True)
                        Return ReturnValue
                End Select
                ' Slot i of the button array stands for entry i of the challenge list.
                For i = 0 To ChallengeButId.GetUpperBound(0)
                    If ChallengeButId(i) = SubPartID(q) Then
                        game.EditObj.PbemChallengeID = game.EditObj.ServerChallengeList(i).challengeID
                        ' An own challenge is withdrawn. Any other is accepted, with a password
                        ' asked for only when the challenge is private and left empty otherwise.
                        If LCase(game.EditObj.ServerChallengeList(i).challengerUserName) = LCase(game.EditObj.PbemUserName) Then Return RunCommand(ServerCommandType.CancelChallenge)
                        game.EditObj.PbemPrivatePassword = ""
                        If game.EditObj.ServerChallengeList(i).challengePrivate = 1 Then game.EditObj.PbemPrivatePassword = InputBox("Password of the challenge:", "PBEM++")
                        Return RunCommand(ServerCommandType.AcceptChallenge)
                    End If
                Next
                For i = 0 To GameButId.GetUpperBound(0)
                    If GameButId(i) = SubPartID(q) Then
                        ' GameNr tells handleTimer which entry to read when the download arrives,
                        ' and the old download is cleared so that only this game's file is loaded.
                        GameNr = i
                        game.EditObj.PbemGameID = game.EditObj.ServerRunningGameList(i).gameInstanceID
                        game.EditObj.ServerDownloadFile = Nothing
                        Return RunCommand(ServerCommandType.PlayTurn)
                    End If
                Next
            End If
        Next
        Return ReturnValue
    End Function

End Class
