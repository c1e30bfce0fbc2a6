''' <summary>
''' The play screen of the new interface (screen 11, RuleVar(839) = 1): the standard frame with its
''' mode tabs, the map (MapWindowClass2) between the top and bottom bars and END TURN. The tabs lead
''' to the history (16), the vidcom cinematics (22, when RuleVar(971) names their list) and the
''' management screen (24). OFFICER opens the officer pool pop-up (45) for the selected own unit,
''' CARDS the regime's cards in hand (pop-up 14). The order buttons left of them (codes 100 + the
''' mode) pick the map's EditObj.udsUnitOrderMode, the current one marked. END TURN hands
''' the turn back to the loop (13); in a PBEM game the chat (ChatWindowClass in its end-turn mode)
''' comes first and its END TURN or BACK decides.
''' </summary>
Public Class PlayScreenClass2
    Inherits ScreenClass

    Dim WMap As Integer
    ''' <summary>
    ''' Window id of the end-turn chat, 0 while it is not shown. While shown it takes all input.
    ''' </summary>
    Dim WChat As Integer
    ''' <summary>
    ''' The order modes MapWindowClass2 carries out, with their buttons' names and tooltips; the
    ''' road mode (36) is left to the road choice that sets it.
    ''' </summary>
    Dim OrderMode() As Integer = {0, 1, 48, 11, 14, 33, 55, 18, 53, 54}
    Dim OrderName() As String = {"SELECT", "MOVE", "GROUP MOVE", "ARTILLERY", "AIR STRIKE", "AIR RECON", "AIR BRIDGE", "TRANSFER", "BATTLE GROUP", "ZONES"}
    Dim OrderTip() As String = {"Click to only select units and hexes.", "Click to move the selected unit, or to attack an adjacent enemy hex with it.", "Click to move the selected unit with the units of its group.", "Click to fire the selected unit's artillery at an enemy hex in range.", "Click to strike an enemy hex in range with the selected unit's air units.", "Click to fly the selected unit's air units on reconnaissance over a hex in range.", "Click to set an air bridge from the selected unit's hex to a hex in range.", "Click to transfer the selected unit over the logistics network, landing on the hex.", "Click, then click the selected unit again, to see its battlegroup.", "Click to redraw own zones: a right click picks a hex's zone, a left click gives it a bordering hex."}
    ''' <summary>
    ''' The bottom bar under the order buttons as drawn before them, the buttons' spacing and the
    ''' mode marked on them.
    ''' </summary>
    Dim OrderBack As Bitmap
    Dim OrderW As Integer
    Dim MarkedMode As Integer

    Public Sub New(ByRef tgame As GameClass, ByVal tformref As Form1)
        MyBase.New(tgame, tgame.BACKGROUND1BRADATRO, tformref)
        Dim g As Graphics
        Dim but As TextButtonPartClass
        Dim i As Integer

        AllowRightMouse = True
        Game.AIThreadRunning = False

        ' The frame's tabs sit 68 pixels apart from x 312 (MAP, HIS, VID, MNG) between y 36 and 75.
        g = Graphics.FromImage(OwnBackground)
        Game.CustomBitmapObj.DrawStandardShadowEmpireFrame(g, 0, 0, False, False)
        AddMouse(New Rectangle(380, 36, 68, 39), "HIS", "Click to go to HISTORY mode.", 16)
        If Game.Data.RuleVar(971) > 0 Then AddMouse(New Rectangle(448, 36, 68, 39), "VID", "Click to go to VIDCOM mode.", 22)
        AddMouse(New Rectangle(516, 36, 68, 39), "MNG", "Click to go to MANAGEMENT SCREEN mode.", 24)
        but = New TextButtonPartClass("END TURN", 150, "Click to end your turn.", OwnBackground, Game.ScreenWidth - 160, Game.ScreenHeight - 36, False, False, 35, 13, Game.BradatroFont4)
        DrawSimple(g, but.Paint(), Game.ScreenWidth - 160, Game.ScreenHeight - 36)
        AddMouse(New Rectangle(Game.ScreenWidth - 160, Game.ScreenHeight - 36, 150, 35), "END TURN", "Click to end your turn.", 13)
        but = New TextButtonPartClass("OFFICER", 150, "Click to see the officer of the selected HQ and the officer pool.", OwnBackground, Game.ScreenWidth - 320, Game.ScreenHeight - 36, False, False, 35, 13, Game.BradatroFont4)
        DrawSimple(g, but.Paint(), Game.ScreenWidth - 320, Game.ScreenHeight - 36)
        AddMouse(New Rectangle(Game.ScreenWidth - 320, Game.ScreenHeight - 36, 150, 35), "OFFICER", "Click to see the officer of the selected HQ and the officer pool.", 45)
        but = New TextButtonPartClass("CARDS", 150, "Click to see your action cards.", OwnBackground, Game.ScreenWidth - 480, Game.ScreenHeight - 36, False, False, 35, 13, Game.BradatroFont4)
        DrawSimple(g, but.Paint(), Game.ScreenWidth - 480, Game.ScreenHeight - 36)
        AddMouse(New Rectangle(Game.ScreenWidth - 480, Game.ScreenHeight - 36, 150, 35), "CARDS", "Click to see your action cards.", 14)
        g.Dispose()
        ' The order buttons share the bar left of CARDS (80 pixels apart on a 1280 pixel screen).
        OrderW = CInt(Math.Floor((Game.ScreenWidth - 480) / 10))
        OrderBack = OwnBackground.Clone(New Rectangle(0, Game.ScreenHeight - 36, 10 * OrderW, 35), OwnBackground.PixelFormat)
        For i = 0 To 9
            AddMouse(New Rectangle(OrderW * i, Game.ScreenHeight - 36, OrderW - 4, 35), OrderName(i), OrderTip(i), 100 + OrderMode(i))
        Next
        PaintOrderButtons()

        ' The map fills the space between the 75 pixel top bar and the 37 pixel bottom bar.
        WMap = AddWindow(New MapWindowClass2(tgame, 112, 0, -2), 0, 75, Game.ScreenWidth, Game.ScreenHeight - 112)
    End Sub

    ''' <summary>
    ''' The minimize and quit zones, then the chat while it shows, the tabs and buttons, then the map.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As ScreenReturnClass
        Dim sr As New ScreenReturnClass
        Dim i As Integer
        Dim wr As WindowReturnClass

        If x > Game.ScreenWidth - 52 And x < Game.ScreenWidth - 28 And y < 25 Then
            Game.FormRef.WindowState = FormWindowState.Minimized
        End If
        If x > Game.ScreenWidth - 28 And x < Game.ScreenWidth - 4 And y < 25 Then
            If MsgBox("Are you sure you want to exit your current game?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                Game.Data = New DataClass(25, 25, False)
                Game.EditObj = New EditClass(Game.AppPath & "editobj.txt")
                Game.NewAIObj.LastRegime = -1
                Game.EditObj.ShowInitialMenu = True
                sr.NewScreen = 1
                Return sr
            End If
        End If

        If WChat > 0 Then
            i = GetNr(WChat)
            If x > WindowX(i) And x < WindowX(i) + WindowW(i) And y > WindowY(i) And y < WindowY(i) + WindowH(i) Then
                Return ChatReturn(WindowList(i).HandleMouseClick(x - WindowX(i), y - WindowY(i), b))
            End If
            Return sr
        End If

        For i = 0 To MouseCounter
            If MouseData(i) > 0 And MouseRect(i).Contains(x, y) Then
                If MouseData(i) = 13 Then Return EndTurn()
                If MouseData(i) = 45 Or MouseData(i) = 14 Then Return PopUp(MouseData(i))
                If MouseData(i) >= 100 Then Return PickOrder(MouseData(i) - 100)
                If MouseData(i) = 24 Then Game.EditObj.se1_ManagementMode = True
                sr.NewScreen = MouseData(i)
                Return sr
            End If
        Next

        i = GetNr(WMap)
        If x > WindowX(i) And x < WindowX(i) + WindowW(i) And y > WindowY(i) And y < WindowY(i) + WindowH(i) Then
            wr = WindowList(i).HandleMouseClick(x - WindowX(i), y - WindowY(i), b)
            WindowFlag(i) = wr.Flag
            Return MapReturn(wr, WMap)
        End If
        Return sr
    End Function

    Public Overrides Function HandleKeyPress(ByVal nr As Integer) As ScreenReturnClass
        Dim i As Integer
        Dim wr As WindowReturnClass

        If WChat > 0 Then
            i = GetNr(WChat)
            Return ChatReturn(WindowList(i).HandleKeyPress(nr, False))
        End If
        i = GetNr(WMap)
        wr = WindowList(i).HandleKeyPress(nr, False)
        If wr.Flag Then WindowFlag(i) = True
        Return MapReturn(wr, WMap)
    End Function

    Public Overrides Function HandleTimer() As ScreenReturnClass
        Dim i As Integer
        Dim wr As WindowReturnClass
        Dim sr As New ScreenReturnClass

        If WChat > 0 Then
            i = GetNr(WChat)
            wr = WindowList(i).handleTimer()
            If wr.Flag Then
                WindowFlag(i) = True
                sr.flag = True
            End If
            Return sr
        End If
        ' The mark follows a mode set elsewhere: the road choice sets 36 and 0 in its own pop-up.
        If MarkedMode <> Game.EditObj.udsUnitOrderMode Then
            PaintOrderButtons()
            sr.flag = True
        End If
        i = GetNr(WMap)
        wr = WindowList(i).handleTimer()
        If Not wr.Flag And Not wr.alwaysExecuteWR Then Return sr
        If wr.Flag Then WindowFlag(i) = True
        Return MapReturn(wr, WMap)
    End Function

    ''' <summary>
    ''' The turn goes back to the loop, in a PBEM game after the chat.
    ''' </summary>
    Private Function EndTurn() As ScreenReturnClass
        Dim sr As New ScreenReturnClass

        If Game.Data.PBEM Then
            Game.EditObj.QuestionText = "ENDTURN"
            WChat = AddWindow(New ChatWindowClass(Game), CInt((Game.ScreenWidth - 1200) / 2), CInt((Game.ScreenHeight - 700) / 2), 1200, 700)
            sr.flag = True
            Return sr
        End If
        sr.NewScreen = 13
        Return sr
    End Function

    ''' <summary>
    ''' The map takes order mode mode; select only (0) also drops the order, as the road choice's
    ''' Abort does. The map then builds the mode's preview for the selected unit as it does after
    ''' a pop-up, anew: the hexes of an earlier preview are not kept. Where the map reads no order
    ''' mode (RuleVar 701 below 1), MOVE and GROUP MOVE give the selected own unit the move order
    ''' as the classic order bar's Move does, which the map's next left click carries out; the
    ''' prediction's hexes are then the preview kept.
    ''' </summary>
    Private Function PickOrder(ByVal mode As Integer) As ScreenReturnClass
        Dim sr As New ScreenReturnClass
        Dim i, u As Integer

        Game.EditObj.udsUnitOrderMode = mode
        If mode = 0 Then Game.EditObj.OrderType = 0
        Game.EditObj.TempCoordListLastMove = Nothing
        u = Game.EditObj.UnitSelected
        If Game.Data.RuleVar(701) < 1 And (mode = 1 Or mode = 48) AndAlso u > -1 AndAlso Game.Data.UnitObj(u).Regime = Game.Data.Turn Then
            Game.EditObj.OrderType = mode
            Game.EditObj.OrderUnit = u
            If mode = 1 Then Game.EditObj.TempCoordListLastMove = Game.HandyFunctionsObj.MakeMovePrediction(u, Game.Data.UnitObj(u).X, Game.Data.UnitObj(u).Y, Game.Data.UnitObj(u).Map, True, False, False, False, False, 0, True, True, False, False, False, False, False, -1, False, False)
            If mode = 48 Then Game.EditObj.TempCoordListLastMove = Game.HandyFunctionsObj.MakeMovePredictionGroup(u, Game.Data.UnitObj(u).X, Game.Data.UnitObj(u).Y, Game.Data.UnitObj(u).Map, True, False, False, False, False, 0, True, True, False, False, False, False, False, -1)
        End If
        Game.EditObj.udsReturnFromPopup = True
        i = GetNr(WMap)
        WindowList(i).DoRefresh()
        WindowFlag(i) = True
        PaintOrderButtons()
        sr.flag = True
        Return sr
    End Function

    ''' <summary>
    ''' Paints the order buttons over the bottom bar, the one of the current order mode marked; a
    ''' name of two words takes two lines.
    ''' </summary>
    Private Sub PaintOrderButtons()
        Dim g As Graphics
        Dim but As TextButtonPartClass
        Dim i As Integer

        g = Graphics.FromImage(OwnBackground)
        For i = 0 To 9
            but = New TextButtonPartClass(OrderName(i).Replace(" ", vbLf), OrderW - 4, OrderTip(i), OrderBack, OrderW * i, 0, False, OrderMode(i) = Game.EditObj.udsUnitOrderMode, 35, 13, Game.BradatroFont4)
            DrawSimple(g, but.Paint(), OrderW * i, Game.ScreenHeight - 36)
        Next
        g.Dispose()
        MarkedMode = Game.EditObj.udsUnitOrderMode
    End Sub

    ''' <summary>
    ''' Pop-up nr over this screen; the officer pool (45) shows the officer of the selected unit, so
    ''' it needs an own unit selected, which becomes the order unit.
    ''' </summary>
    Private Function PopUp(ByVal nr As Integer) As ScreenReturnClass
        Dim sr As New ScreenReturnClass

        If nr = 45 Then
            If Game.EditObj.UnitSelected = -1 Then Return sr
            If Game.Data.UnitObj(Game.EditObj.UnitSelected).Regime <> Game.Data.Turn Then Return sr
            Game.EditObj.OrderUnit = Game.EditObj.UnitSelected
        End If
        Game.EditObj.PopupValue = nr
        ' The pop-up then refreshes this screen when it closes, and no map's callback runs.
        Game.EditObj.MyDelegate = Nothing
        Game.EditObj.MyDelegateMap = Nothing
        sr.OpenPopUp = True
        sr.NewScreen = 14
        Return sr
    End Function

    ''' <summary>
    ''' The chat closes (6) with EditObj.AnswerChosen 1 for END TURN and 0 for BACK.
    ''' </summary>
    Private Function ChatReturn(ByVal wr As WindowReturnClass) As ScreenReturnClass
        Dim sr As New ScreenReturnClass
        Dim c As Integer

        If wr.Flag Then WindowFlag(GetNr(WChat)) = True
        sr.flag = True
        For c = 0 To wr.Counter
            If wr.CommandType(c) = 6 Then
                RemoveWindow(WChat)
                WChat = 0
                Game.EditObj.QuestionText = ""
                FlagAll()
                If Game.EditObj.AnswerChosen = 1 Then sr.NewScreen = 13
                Return sr
            End If
        Next
        Return sr
    End Function
End Class
