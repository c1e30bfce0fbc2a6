Imports System.IO

''' <summary>
''' The start screen (screen 12; FirstScreenClass is its classic look, screen 1). With
''' EditObj.ShowInitialMenu it shows the menu: the scenarios of the scenario folder, LOAD GAME for a
''' saved game and QUIT. A chosen file is loaded: a game saved during a human turn (InTurn) goes on
''' in the play screen (3, or 11 with RuleVar(839) = 1), another game in progress (Round above 0)
''' to the turn loop (13), a scenario to its set-up, through the random screen (23) first when its
''' RuleVar(442) names a random screen event. Without ShowInitialMenu the set-up (IntroWindowClass2)
''' of the loaded scenario shows; its START leads to the loop (13), EDIT to 2, SIMPLE EDIT to 17,
''' BACK to the menu. Its PBEM back and its CHALLENGE hide the set-up (7, 55) and show the PBEM++
''' window (8, 91), which the menu's PBEM++ entry shows too, as does the return from a PBEM++ turn.
''' </summary>
Public Class FirstScreenClass2
    Inherits ScreenClass

    ''' <summary>
    ''' Window id of the set-up, 0 while the menu shows.
    ''' </summary>
    Dim WIntro As Integer
    ''' <summary>
    ''' Window id of the PBEM++ window (91), 0 while it is not shown.
    ''' </summary>
    Dim WPbem As Integer
    ''' <summary>
    ''' The scenario files of the menu; mouse region data i + 1 stands for ScenarioFile(i).
    ''' </summary>
    Dim ScenarioFile() As String
    Dim ScenarioCounter As Integer

    ''' <summary>
    ''' tNewGfx picks the new background over the classic one.
    ''' </summary>
    Public Sub New(ByRef tGame As GameClass, ByVal tformref As Form1, ByVal tNewGfx As Boolean)
        MyBase.New(tGame, If(tNewGfx, tGame.BACKGROUND1BRADATRO, tGame.BACKGROUND2BRADATRO), tformref)
        If Game.EditObj.ShowInitialMenu Then
            ShowMenu()
            ' Back from a PBEM++ turn: the PBEM++ window uploads it.
            If Game.EditObj.PbemGameSetup = PbemGameSetupPhase.PlayTurn Then
                ClearMouse()
                WPbem = AddWindow(New PbemPlusWindowClass(tGame), CInt((Game.ScreenWidth - 1024) / 2), CInt((Game.ScreenHeight - 768) / 2), 1024, 768)
            End If
        Else
            WIntro = AddWindow(New IntroWindowClass2(tGame), CInt((Game.ScreenWidth - 1024) / 2), CInt((Game.ScreenHeight - 768) / 2), 1024, 768)
        End If
    End Sub

    ''' <summary>
    ''' Draws the menu on the background: one button per scenario file (as many as fit), LOAD GAME
    ''' (mouse region 1001), QUIT (1002) and PBEM++ (1004), and CREDITS (1003) under the frame.
    ''' </summary>
    Private Sub ShowMenu()
        Dim g As Graphics
        Dim but As TextButtonPartClass
        Dim dir As String
        Dim files() As String
        Dim i As Integer
        Dim x As Integer
        Dim y As Integer
        Dim h As Integer
        Dim maxRows As Integer

        Game.EditObj.ShowInitialMenu = True
        dir = Game.AppPath & "scenarios/"
        If Len(Game.ModScenarioDir) > 0 Then dir = Game.AppPath & Game.ModScenarioDir
        ScenarioCounter = -1
        ReDim ScenarioFile(0)
        If Directory.Exists(dir) Then
            files = Directory.GetFiles(dir, "*.se1")
            Array.Sort(files)
            maxRows = Math.Max(1, CInt(Int((Game.ScreenHeight - 260) / 40)))
            For i = 0 To Math.Min(files.Length, maxRows) - 1
                ScenarioCounter += 1
                ReDim Preserve ScenarioFile(ScenarioCounter)
                ScenarioFile(ScenarioCounter) = files(i)
            Next
        End If

        h = 170 + (ScenarioCounter + 1) * 40
        x = CInt((Game.ScreenWidth - 600) / 2)
        y = CInt((Game.ScreenHeight - h) / 2)
        g = Graphics.FromImage(OwnBackground)
        DrawMessFrame(OwnBackground, g, x, y, 600, h)
        DrawTextColouredBradatroCenter(g, "SELECT A SCENARIO", Game.BradatroFont1, x + 300, y + 25, Color.White, True)
        If ScenarioCounter = -1 Then
            DrawTextColouredBradatroCenter(g, "No scenario found in " & dir, Game.BradatroFont4, x + 300, y + 70, Color.White, True)
        End If
        ClearMouse()
        For i = 0 To ScenarioCounter
            but = New TextButtonPartClass(Path.GetFileNameWithoutExtension(ScenarioFile(i)), 500, "Click to play this scenario.", OwnBackground, x + 50, y + 70 + i * 40)
            DrawSimple(g, but.Paint(), x + 50, y + 70 + i * 40)
            AddMouse(New Rectangle(x + 50, y + 70 + i * 40, 500, 35), "", "Click to play this scenario.", i + 1)
        Next
        but = New TextButtonPartClass("LOAD GAME", 200, "Click to load a saved game.", OwnBackground, x + 80, y + h - 60)
        DrawSimple(g, but.Paint(), x + 80, y + h - 60)
        AddMouse(New Rectangle(x + 80, y + h - 60, 200, 35), "", "Click to load a saved game.", 1001)
        but = New TextButtonPartClass("QUIT", 200, "Click to leave the game.", OwnBackground, x + 320, y + h - 60)
        DrawSimple(g, but.Paint(), x + 320, y + h - 60)
        AddMouse(New Rectangle(x + 320, y + h - 60, 200, 35), "", "Click to leave the game.", 1002)
        but = New TextButtonPartClass("PBEM++", 120, "Click to play against others over the PBEM++ server.", OwnBackground, x + 460, y + 20)
        DrawSimple(g, but.Paint(), x + 460, y + 20)
        AddMouse(New Rectangle(x + 460, y + 20, 120, 35), "", "Click to play against others over the PBEM++ server.", 1004)
        but = New TextButtonPartClass("CREDITS", 200, "Click to see who made the game.", OwnBackground, x + 200, y + h + 10)
        DrawSimple(g, but.Paint(), x + 200, y + h + 10)
        AddMouse(New Rectangle(x + 200, y + h + 10, 200, 35), "", "Click to see who made the game.", 1003)
        g.Dispose()
    End Sub

    ''' <summary>
    ''' Loads the file and says where it leads: the play screen for a game saved during a turn, 13
    ''' for another game in progress, 23 for a scenario with a random screen event, else 12 (its
    ''' set-up).
    ''' </summary>
    Private Function LoadFile(ByVal fileName As String) As ScreenReturnClass
        Dim sr As New ScreenReturnClass

        Game.FormRef.Cursor = Cursors.WaitCursor
        Game.Data.LoadGame = fileName
        Game.HandyFunctionsObj.LoadGameNow()
        Game.FormRef.Cursor = Cursors.Default
        Game.EditObj.ShowInitialMenu = False
        If Game.Data.Round > 0 And Game.Data.InTurn AndAlso Game.Data.Turn > -1 AndAlso Not Game.Data.RegimeObj(Game.Data.Turn).AI Then
            Game.EditObj.RealTurn = Game.Data.Turn
            Game.EditObj.RealRound = Game.Data.Round
            Game.HandyFunctionsObj.SetInitialXY(Game.Data.Turn)
            sr.NewScreen = 3
            If Game.Data.RuleVar(839) = 1 Then sr.NewScreen = 11
        ElseIf Game.Data.Round > 0 Then
            sr.NewScreen = 13
        ElseIf Game.Data.RuleVar(442) > 0 Then
            sr.NewScreen = 23
        Else
            sr.NewScreen = 12
        End If
        Return sr
    End Function

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As ScreenReturnClass
        Dim i As Integer
        Dim dialog As OpenFileDialog
        Dim nr As Integer
        Dim sr As ScreenReturnClass

        If WIntro > 0 Then
            nr = GetNr(WIntro)
            If x > WindowX(nr) And x < WindowX(nr) + WindowW(nr) And y > WindowY(nr) And y < WindowY(nr) + WindowH(nr) Then
                Return IntroReturn(WindowList(nr).HandleMouseClick(x - WindowX(nr), y - WindowY(nr), b))
            End If
            Return New ScreenReturnClass
        End If
        If WPbem > 0 Then Return MyBase.HandleMouseClick(x, y, b)

        For i = 0 To MouseCounter
            If MouseData(i) > 0 And MouseRect(i).Contains(x, y) Then
                If MouseData(i) <= ScenarioCounter + 1 Then Return LoadFile(ScenarioFile(MouseData(i) - 1))
                If MouseData(i) = 1001 Then
                    dialog = New OpenFileDialog
                    dialog.Filter = DataClass.CONSTFILEEXTENSIONSLOAD
                    dialog.InitialDirectory = Game.AppPath_SAVEGAMES
                    Game.EditObj.systemPopup = True
                    If dialog.ShowDialog() = DialogResult.OK Then
                        Game.EditObj.systemPopup = False
                        Return LoadFile(dialog.FileName)
                    End If
                    Game.EditObj.systemPopup = False
                End If
                If MouseData(i) = 1002 Then Game.FormRef.Close()
                If MouseData(i) = 1004 Then
                    ClearMouse()
                    WPbem = AddWindow(New PbemPlusWindowClass(Game), CInt((Game.ScreenWidth - 1024) / 2), CInt((Game.ScreenHeight - 768) / 2), 1024, 768)
                    sr = New ScreenReturnClass
                    sr.flag = True
                    Return sr
                End If
                If MouseData(i) = 1003 Then
                    Game.EditObj.PopupValue = 51
                    ' The pop-up then refreshes this screen when it closes, and no map's callback runs.
                    Game.EditObj.MyDelegate = Nothing
                    Game.EditObj.MyDelegateMap = Nothing
                    sr = New ScreenReturnClass
                    sr.OpenPopUp = True
                    sr.NewScreen = 14
                    Return sr
                End If
                Exit For
            End If
        Next
        Return New ScreenReturnClass
    End Function

    Public Overrides Function HandleKeyPress(ByVal nr As Integer) As ScreenReturnClass
        If WIntro > 0 Then Return IntroReturn(WindowList(GetNr(WIntro)).HandleKeyPress(nr, False))
        Return New ScreenReturnClass
    End Function

    ''' <summary>
    ''' The set-up's commands: a new screen (3), hiding the set-up (7) and showing the PBEM++
    ''' window (8).
    ''' </summary>
    Private Function IntroReturn(ByVal wr As WindowReturnClass) As ScreenReturnClass
        Dim sr As New ScreenReturnClass
        Dim c As Integer

        If wr.Flag Then
            WindowFlag(GetNr(WIntro)) = True
            sr.flag = True
        End If
        For c = 0 To wr.Counter
            If wr.CommandType(c) = WindowClass.WindowCommandClass.CommandType.FadeIntoNewWindow Then
                sr.NewScreen = wr.CommandData(c)
                Return sr
            ElseIf wr.CommandType(c) = WindowClass.WindowCommandClass.CommandType.HideWindow Then
                RemoveWindow(WIntro)
                WIntro = 0
                sr.flag = True
            ElseIf wr.CommandType(c) = WindowClass.WindowCommandClass.CommandType.UnHideWindow Then
                WPbem = AddWindow(New PbemPlusWindowClass(Game), CInt((Game.ScreenWidth - 1024) / 2), CInt((Game.ScreenHeight - 768) / 2), 1024, 768)
                sr.flag = True
            End If
        Next
        Return sr
    End Function
End Class
