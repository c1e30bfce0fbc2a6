''' <summary>
''' The turn loop (screen 13; GameLoopScreenClass is its classic look, screen 4). It carries the game
''' from regime to regime: it closes the turn just played, opens the turn of the next awake regime
''' (and a new round after the last one), lets the AI play the AI regimes and stops at a human
''' regime, whose player logs in and starts the turn in GameLoopMainWindowClass. The state lives in
''' the data: Round 0 is a game just set up, InTurn True means the regime in Turn has played (or is
''' playing) its turn, InTurn False with Round above 0 means its turn is opened but not yet entered.
''' One regime is handled per timer tick, so the screen shows progress between regimes.
''' </summary>
Public Class GameLoopScreenClass2
    Inherits ScreenClass

    Dim LoopObj As GameLoopClass2
    Dim NewGfx As Boolean
    ''' <summary>
    ''' Window id of the GameLoopMainWindowClass.
    ''' </summary>
    Dim WMain As Integer
    ''' <summary>
    ''' True once the loop has stopped at a human regime and the window shows its login.
    ''' </summary>
    Dim AtHuman As Boolean
    ''' <summary>
    ''' Set by the AI thread when the AI failed; the AI is then not closed.
    ''' </summary>
    Dim AIFailed As Boolean

    ''' <summary>
    ''' tNewGfx picks the new interface (background, frame and window look) over the classic one.
    ''' </summary>
    Public Sub New(ByRef tGame As GameClass, ByVal tformref As Form1, ByVal tNewGfx As Boolean)
        MyBase.New(tGame, If(tNewGfx, tGame.BACKGROUND1BRADATRO, tGame.BACKGROUND2BRADATRO), tformref)
        Dim g As Graphics

        NewGfx = tNewGfx
        ' The window comes first: its Setup clears EditObj.Test, which the loop's Setup then sets.
        If NewGfx Then
            WMain = AddWindow(New GameLoopMainWindowClass(tGame, True), CInt((Game.ScreenWidth - 1024) / 2), CInt((Game.ScreenHeight - 768) / 2), 1024, 768)
        Else
            WMain = AddWindow(New GameLoopMainWindowClass(tGame), CInt((Game.ScreenWidth - 1024) / 2), CInt((Game.ScreenHeight - 768) / 2), 1024, 768)
        End If
        LoopObj = New GameLoopClass2(tGame)
        LoopObj.Setup()

        If NewGfx Then
            g = Graphics.FromImage(OwnBackground)
            Game.CustomBitmapObj.DrawStandardShadowEmpireFrame(g, 0, 0, True, False)
            g.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' While the loop runs, each tick handles one regime; an AI playing in its thread is waited
    ''' for. Once a human regime is reached the window gets the ticks.
    ''' </summary>
    Public Overrides Function HandleTimer() As ScreenReturnClass
        Dim sr As ScreenReturnClass

        If AtHuman Then Return MyBase.HandleTimer()
        sr = New ScreenReturnClass
        sr.flag = True
        If Game.AIThreadRunning Then
            If Game.aiThread.IsAlive Then Return sr
            Game.AIThreadRunning = False
            Game.AIRunning = False
            If Game.Data.UseAI = 1 And Not AIFailed Then Game.NewAIObj.CloseAI()
        End If
        sr.NewScreen = RunLoop()
        Return sr
    End Function

    ''' <summary>
    ''' Closes the turn just played or starts the game, opens the next regime's turn and lets that
    ''' regime act. Returns the screen to go to, 0 to stay.
    ''' </summary>
    Private Function RunLoop() As Integer
        Game.se1Running = True
        If Game.Data.Round = 0 Then
            ' A game just set up: models are made once, then round 1 begins.
            Game.ProcessingObj.MakeInitialModels()
            Game.Data.Turn = -1
            NewRound()
            NextRegime()
        ElseIf Game.Data.Turn = -1 Then
            NextRegime()
        ElseIf Game.Data.InTurn Then
            EndTurn()
            NextRegime()
        End If

        If Game.Data.Turn = -1 Then
            LoopObj.ExitTheLoopSub("No regime is awake to play.")
            Return 0
        End If
        If Game.Data.RegimeObj(Game.Data.Turn).AI Then Return StartAI()
        Return EnterHuman()
    End Function

    Private Sub NewRound()
        Game.Data.Round += 1
        Game.HandyFunctionsObj.RedimStats()
        LoopObj.DoPresentStats()
    End Sub

    ''' <summary>
    ''' Moves Turn to the next awake regime, beginning a new round after the last regime, and opens
    ''' its turn. Turn becomes -1 when no regime is awake.
    ''' </summary>
    Private Sub NextRegime()
        Dim t As Integer
        Dim i As Integer

        t = -1
        For i = 0 To Game.Data.RegimeCounter
            If Game.Data.RegimeObj(i).Sleep = False Then t = i
        Next
        If t = -1 Then
            Game.Data.Turn = -1
            Exit Sub
        End If
        t = Game.Data.Turn
        Do
            t += 1
            If t > Game.Data.RegimeCounter Then
                t = 0
                NewRound()
            End If
        Loop Until Game.Data.RegimeObj(t).Sleep = False
        Game.Data.Turn = t
        StartTurn()
    End Sub

    ''' <summary>
    ''' The start of the turn of the regime in Turn: recon, ZOC and AP penalties, locations,
    ''' production, supply, readiness, morale, training and entrenchment, then the cards and automatic
    ''' events of its units. Units of its vassals take part through SetUberOn.
    ''' </summary>
    Private Sub StartTurn()
        Dim reg As Integer

        reg = Game.Data.Turn
        Game.Data.InTurn = False
        With Game.ProcessingObj
            .ClearTempUnitVariables()
            .SetUberOn()
            .SetInitialReconAndZOC(reg)
            If Game.Data.RuleVar(79) = 1 Then .AutoConquerNeutral(reg)
            .IntialZOCConquestCheck(reg)
            .InitialAPPenalty(reg, True)
            .DoAutoRecoverLocations(reg)
            .LocationProduction()
            .DoSupplySystem()
            .DoAutoReinforce()
            .ApToSf()
            .SetCapForUnitS()
            .DoMorale(reg)
            .DoTraining(reg)
            .DoEntrench(reg)
            .SetUberOff()
            .DoDeckCards()
            .DoAutoEvents()
            .SetExtraStat(reg)
            .CheckForWinner()
        End With
    End Sub

    ''' <summary>
    ''' The end of the turn of the regime in Turn. Its history starts again from the map it leaves,
    ''' so its next turn can replay what the others did.
    ''' </summary>
    Private Sub EndTurn()
        Dim reg As Integer

        reg = Game.Data.Turn
        Game.ProcessingObj.SetRedeployerEndTurn(reg)
        Game.ProcessingObj.GainApReserveRules(reg)
        Game.HandyFunctionsObj.ClearHistory(reg)
        Game.Data.InTurn = False
        Game.ProcessingObj.CheckForWinner()
    End Sub

    ''' <summary>
    ''' An AI regime plays its turn after its start-of-turn events. The DC1 AI (UseAI 1) moves in
    ''' Game.aiThread; with one human player and AI moves shown, that player watches it in the
    ''' history screen, which comes back here when the AI is done. The DC2 AI (UseAI 2) runs the AI
    ''' turn events, the SE AI's strategy and economy and its military turn (DC2AIClass.ExecuteTurn).
    ''' The turn counts as played at once, so the next tick closes it.
    ''' </summary>
    Private Function StartAI() As Integer
        Dim strategic As Shadow_Strategic_AI
        Dim economic As Shadow_Economic_AI

        Game.Data.InTurn = True
        Game.EditObj.TempAIString = "AI " & Game.Data.RegimeObj(Game.Data.Turn).Name & " is thinking and moving"
        Game.EventRelatedObj.DoCheckEvents(4)
        If Game.Data.UseAI = 1 Then
            Game.AIRunning = True
            Game.AIThreadRunning = True
            Game.aiThread = New System.Threading.Thread(AddressOf RunAI)
            Game.aiThread.IsBackground = True
            Game.aiThread.Start()
            If Game.Data.DontShowAIMove = False And Game.HandyFunctionsObj.GetHumanPlayers = 1 Then
                Game.EditObj.TempAIWatch = True
                Game.se1Running = False
                If NewGfx Then Return 16
                Return 6
            End If
        ElseIf Game.Data.UseAI = 2 Then
            Game.EventRelatedObj.DoCheckEvents(6)
            ' The SE AI: the strategic view (kept in DC2AIObj.se1ai), then the economy of each SHQ:
            ' Run1 sets up the SHQ areas and key variables, the DC2 AI's military turn moves and
            ' attacks, and Run2 acts on the economy.
            If IsNothing(Game.DC2AIObj) Then Game.DC2AIObj = New DC2AIClass(Game)
            Game.DC2AIObj.map = Game.Data.MapObj(0)
            Game.DC2AIObj.SetTempHexNeighbours()
            strategic = New Shadow_Strategic_AI(Game.DC2AIObj)
            strategic.GetSHQgroupsAndStagesAndOobAndSHQchanges()
            economic = New Shadow_Economic_AI(Game.DC2AIObj, strategic)
            economic.Run1()
            Game.DC2AIObj.ExecuteTurn()
            economic.Run2()
        End If
        Return 0
    End Function

    ''' <summary>
    ''' The AI thread. AIRunning is cleared when the AI is done, also when it fails; the failure is
    ''' shown in EditObj.TempAIString and the turn goes on without the AI's moves.
    ''' </summary>
    Private Sub RunAI()
        AIFailed = False
        Try
            ' The AI's log must be dimensioned before its first AddLog.
            ReDim Game.NewAIObj.LogTxt(1000)
            Game.NewAIObj.InitAI()
            ' InitAI clears AIRunning on every exit; it planned for this regime when LastRegime is
            ' the regime in turn (a vassal of the regime just played is skipped).
            If Game.NewAIObj.LastRegime = Game.Data.Turn Then
                Game.AIRunning = True
                Game.NewAIObj.ExecuteAI()
            End If
        Catch ex As Exception
            AIFailed = True
            Game.EditObj.TempAIString = "AI error: " & ex.Message
        End Try
        Game.AIRunning = False
    End Sub

    ''' <summary>
    ''' The loop stops at a human regime: the window shows its login. With EditObj.Test 3 (early
    ''' cinematics) the turn is opened as the login would and the cinematics (22) play first.
    ''' </summary>
    Private Function EnterHuman() As Integer
        Dim nr As Integer

        LoopObj.ExitTheLoopSub("")
        If Game.EditObj.Test = 3 Then
            Game.Data.InTurn = True
            Game.EventRelatedObj.DoCheckEvents(4)
            Game.HandyFunctionsObj.SetInitialXY(Game.Data.Turn)
            Game.ProcessingObj.LocationProductionPrognosis()
            Return 22
        End If
        AtHuman = True
        nr = GetNr(WMain)
        CType(WindowList(nr), GameLoopMainWindowClass).EnterTurn()
        WindowFlag(nr) = True
        Return 0
    End Function

    ''' <summary>
    ''' The minimize and quit zones at the top right, as on the play screen; quitting is refused
    ''' while the AI moves. Other clicks go to the window.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As ScreenReturnClass
        Dim sr As ScreenReturnClass

        If x > Game.ScreenWidth - 52 And x < Game.ScreenWidth - 28 And y < 25 Then
            Game.FormRef.WindowState = FormWindowState.Minimized
        End If
        If x > Game.ScreenWidth - 28 And x < Game.ScreenWidth - 4 And y < 25 And Not Game.AIThreadRunning Then
            If MsgBox("Are you sure you want to exit your current game?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                Game.se1Running = False
                Game.Data = New DataClass(25, 25, False)
                Game.EditObj = New EditClass(Game.AppPath & "editobj.txt")
                Game.NewAIObj.LastRegime = -1
                Game.EditObj.ShowInitialMenu = True
                sr = New ScreenReturnClass
                sr.NewScreen = 1
                Return sr
            End If
        End If
        If Not AtHuman Then Return New ScreenReturnClass
        Return MyBase.HandleMouseClick(x, y, b)
    End Function

    Public Overrides Function HandleKeyPress(ByVal nr As Integer) As ScreenReturnClass
        If Not AtHuman Then Return New ScreenReturnClass
        Return MyBase.HandleKeyPress(nr)
    End Function

    ''' <summary>
    ''' Until the login shows, the loop's state (EditObj.TempAIString, with the AI's progress while
    ''' it moves) is written over the screen.
    ''' </summary>
    Public Overrides Function Paint(Optional ByVal onlyToolTip As Boolean = False) As Bitmap
        Dim g As Graphics
        Dim s As String

        MyBase.Paint(onlyToolTip)
        If AtHuman Or onlyToolTip Then Return OwnBitmap
        s = Game.EditObj.TempAIString
        If Game.AIThreadRunning And Game.EditObj.AIProgressMax > 0 Then
            s = s & " (" & Trim(Str(Int(100 * Game.EditObj.AIProgressNow / Game.EditObj.AIProgressMax))) & "%)"
        End If
        g = Graphics.FromImage(OwnBitmap)
        DrawTextColouredBradatroCenter(g, s, Game.BradatroFont1, CInt(Game.ScreenWidth / 2), CInt(Game.ScreenHeight / 2), Color.White, True)
        g.Dispose()
        Return OwnBitmap
    End Function
End Class
