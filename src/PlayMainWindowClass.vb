''' <summary>
''' The right-hand column of the classic play screen (PlayScreenClass, 220 wide, from the top down to
''' the info bar). The top 25 pixels hold the minimize and quit marks the screen answers to. Below
''' them the regime and round, the main menu and, unless Layout 1 puts the stack in the left-hand
''' column (PlaySecondMainWindowClass), the units in the selected hex. The menu answers with the
''' panel codes of PlayScreenClass: a bottom panel is swapped with remove 5 and add nn, the map slot
''' other screens with command 3.
''' </summary>
Public Class PlayMainWindowClass
    Inherits WindowClass

    Dim endTurnId As Integer
    Dim researchId As Integer
    Dim modelsId As Integer
    Dim troopsId As Integer
    Dim dipId As Integer
    Dim prefsId As Integer
    Dim historyId As Integer
    Dim statsId As Integer
    Dim unitListId As Integer
    Dim UnitListObj As ListClass
    ''' <summary>
    ''' These hold the size passed to the base window in New: 220 wide and screen height minus 270
    ''' high. A 1024 high screen gives 754.
    ''' </summary>
    Dim w As Integer
    Dim h As Integer

    ''' <summary>
    ''' tMode is accepted for the callers' argument list (they all pass 0).
    ''' </summary>
    Public Sub New(ByRef tGame As GameClass, ByVal tMode As Integer)
        MyBase.New(tGame, 220, tGame.ScreenHeight - 270)
        w = 220
        h = tGame.ScreenHeight - 270
        View()
    End Sub

    Public Overrides Sub DoRefresh()
        View()
    End Sub

    Public Sub View()
        Dim g As Graphics
        Dim y As Integer
        Dim i As Integer
        Dim unr As Integer
        Dim sel As Integer
        Dim rows As Integer
        Dim s As String

        RemoveAllSubParts()
        NewBackGroundAndClearAll(w, h)
        g = Graphics.FromImage(OwnBitmap)
        DrawBlock(g, 0, 0, w, h, 20, 20, 25, 255)
        DrawRectangle(g, 0, 0, w - 1, h - 1, 90, 90, 100, 255, 1)
        ' The marks of the screen's minimize (x 168 to 192) and quit (192 to 216) zones.
        DrawTextColouredBradatro(g, "_", game.BradatroFont3, 175, 2, Color.White)
        DrawTextColouredBradatro(g, "X", game.BradatroFont3, 199, 4, Color.White)

        ' The regime name is drawn only when Turn is a valid regime index.
        If game.Data.Turn > -1 And game.Data.Turn <= game.Data.RegimeCounter Then
            DrawTextColouredBradatro(g, game.Data.RegimeObj(game.Data.Turn).Name, game.BradatroFont3, 10, 28, Color.White, True)
        End If
        DrawTextColouredBradatro(g, "Round " & Trim(Str(game.Data.Round)), game.BradatroFont4, 10, 50, Color.LightGray)
        ' The copy holds the header before any button or list is added.
        BackBitmap = OwnBitmap.Clone

        ' The buttons are 26 high and start every 29 pixels from y 75. The eighth one starts at 75
        ' + 7 * 29 = 278, after which y moves on by 34 to 312.
        y = 75
        ' Round = 0 is passed to the End Turn button. HandleMouseClick also ignores that button in
        ' round 0.
        endTurnId = AddSubPart(New TextButtonPartClass("End Turn", 200, "End your turn.", OwnBitmap, 10, y, game.Data.Round = 0, False, 26, 13, game.BradatroFont4), 10, y, 200, 26, 1)
        y = y + 29
        researchId = AddSubPart(New TextButtonPartClass("Research", 200, "Buy research fields.", OwnBitmap, 10, y, False, False, 26, 13, game.BradatroFont4), 10, y, 200, 26, 1)
        y = y + 29
        modelsId = AddSubPart(New TextButtonPartClass("Models", 200, "Design new models of troop types.", OwnBitmap, 10, y, False, False, 26, 13, game.BradatroFont4), 10, y, 200, 26, 1)
        y = y + 29
        troopsId = AddSubPart(New TextButtonPartClass("Troop Types", 200, "The troop types and their details.", OwnBitmap, 10, y, False, False, 26, 13, game.BradatroFont4), 10, y, 200, 26, 1)
        y = y + 29
        dipId = AddSubPart(New TextButtonPartClass("Diplomacy", 200, "Relations with the other regimes.", OwnBitmap, 10, y, False, False, 26, 13, game.BradatroFont4), 10, y, 200, 26, 1)
        y = y + 29
        prefsId = AddSubPart(New TextButtonPartClass("Preferences", 200, "Sound, combat and display preferences.", OwnBitmap, 10, y, False, False, 26, 13, game.BradatroFont4), 10, y, 200, 26, 1)
        y = y + 29
        historyId = AddSubPart(New TextButtonPartClass("History", 200, "Replay what happened since your last turn.", OwnBitmap, 10, y, False, False, 26, 13, game.BradatroFont4), 10, y, 200, 26, 1)
        y = y + 29
        statsId = AddSubPart(New TextButtonPartClass("Statistics", 200, "Statistics of all regimes.", OwnBitmap, 10, y, False, False, 26, 13, game.BradatroFont4), 10, y, 200, 26, 1)
        y = y + 34

        ' A value of 0 means no unit list is shown, for example in Layout 1 or on a short screen.
        unitListId = 0
        ' The list is built only when more than 60 pixels remain below the buttons. With h 754 and
        ' y 312, 442 pixels remain.
        If game.EditObj.Layout <> 1 And h - y > 60 Then
            ' The units in the selected hex, as in the left-hand column of Layout 1.
            UnitListObj = New ListClass
            ' sel stays -1 unless the selected unit is among the rows. It is then set to ListCount
            ' right after its add, which is that row's index.
            sel = -1
            If game.SelectX > -1 And game.SelectY > -1 Then
                For i = 0 To game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitCounter
                    unr = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitList(i)
                    ' Own units are always listed, while other units are listed only when
                    ' CanWeSeeUnit returns above 0.
                    If game.Data.UnitObj(unr).Regime = game.Data.Turn Or game.HandyFunctionsObj.CanWeSeeUnit(unr, game.Data.Turn) > 0 Then
                        s = ""
                        If game.Data.UnitObj(unr).Regime > -1 Then s = game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).Name
                        UnitListObj.add(game.Data.UnitObj(unr).Name, unr, s)
                        If unr = game.EditObj.UnitSelected Then sel = UnitListObj.ListCount
                    End If
                Next i
            End If
            ' The row count is (754 - 312 - 10) / 16 = 27, minus 2, giving 25 rows. The hit box of
            ' (25 + 1) * 16 = 416 pixels starting at y 326 then ends at 742, inside the 754 pixel
            ' window.
            rows = Int((h - y - 10) / 16) - 2
            ' At least one row is kept even when the space is tight.
            If rows < 1 Then rows = 1
            ' The label is drawn 4 pixels above y, with the list 14 pixels below y.
            DrawTextColouredBradatro(g, "Units in hex", game.BradatroFont4, 10, y - 4, Color.LightGray)
            unitListId = AddSubPart(New ListSubPartClass(UnitListObj, rows, 200, sel, game, False, "", True, True, 0, False, 50, False, OwnBitmap, 10, y + 14), 10, y + 14, 200, (rows + 1) * 16)
        End If
        g.Dispose()
    End Sub

    ''' <summary>
    ''' Keys for the menu: R research (code 38, the key code of the research panel), D diplomacy,
    ''' P preferences and T troop types.
    ''' </summary>
    Public Overrides Function HandleKeyPress(ByVal nr As Integer, Optional ByVal fromTimer As Boolean = False) As WindowReturnClass
        Dim wr As New WindowReturnClass
        Select Case nr
            Case Keys.R
                game.EditObj.OrderType = 0
                wr.AddCommand(1, 5)
                wr.AddCommand(2, 38)
            Case Keys.D
                game.EditObj.OrderType = 0
                wr.AddCommand(1, 5)
                wr.AddCommand(2, 39)
            ' Unlike the other keys, P leaves EditObj.OrderType as it is.
            Case Keys.P
                wr.AddCommand(1, 5)
                wr.AddCommand(2, 45)
            Case Keys.T
                game.EditObj.OrderType = 0
                wr.AddCommand(1, 5)
                wr.AddCommand(2, 65)
            Case Else
                ' Any other key returns an unflagged result, so the key counts as not handled
                ' here.
                Return wr
        End Select
        wr.SetFlag(True)
        Return wr
    End Function

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim wr As New WindowReturnClass
        Dim i As Integer
        Dim nr As Integer

        ' The same strict hit test as the panel's: clicks are compared with each sub-part's box in
        ' turn, and the first match returns.
        For i = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                Select Case SubPartID(i)
                    Case endTurnId
                        ' In round 0 the click does nothing and returns unflagged, without asking
                        ' the player.
                        If game.Data.Round = 0 Then Return wr
                        If MsgBox("Are you sure you want to end your turn?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                            ' The turn hand-over loop takes over from here; InTurn stays True, so
                            ' the loop closes this turn (as PlayScreenClass2's END TURN does).
                            game.EditObj.OrderType = 0
                            game.EditObj.UnitSelected = -1
                            wr.AddCommand(3, 4)
                        End If
                        ' The flag is set whether or not the player confirmed.
                        wr.SetFlag(True)
                        Return wr
                    Case researchId
                        game.EditObj.OrderType = 0
                        wr.AddCommand(1, 5)
                        wr.AddCommand(2, 37)
                        wr.SetFlag(True)
                        Return wr
                    Case modelsId
                        ' Models sets order type 47 and swaps the map slot to another screen,
                        ' instead of swapping the bottom panel.
                        game.EditObj.OrderType = 47
                        wr.AddCommand(3, 8)
                        wr.SetFlag(True)
                        Return wr
                    Case troopsId
                        game.EditObj.OrderType = 0
                        wr.AddCommand(1, 5)
                        wr.AddCommand(2, 65)
                        wr.SetFlag(True)
                        Return wr
                    Case dipId
                        game.EditObj.OrderType = 0
                        wr.AddCommand(1, 5)
                        wr.AddCommand(2, 39)
                        wr.SetFlag(True)
                        Return wr
                    Case prefsId
                        wr.AddCommand(1, 5)
                        wr.AddCommand(2, 45)
                        wr.SetFlag(True)
                        Return wr
                    Case historyId
                        game.EditObj.OrderType = 0
                        ' History and Statistics both reset the order type and use command 3, with
                        ' 6 and 9 respectively.
                        wr.AddCommand(3, 6)
                        wr.SetFlag(True)
                        Return wr
                    Case statsId
                        game.EditObj.OrderType = 0
                        wr.AddCommand(3, 9)
                        wr.SetFlag(True)
                        Return wr
                    Case unitListId
                        ' Click returns the data of the clicked row, which is the unit number
                        ' added when the list was built, or -1 when no row was hit.
                        nr = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), b)
                        SubPartFlag(i) = True
                        wr.SetFlag(True)
                        If nr > -1 Then
                            ' The new selection and the four type 4 commands are issued only when
                            ' a row was hit. Otherwise only the list repaints.
                            game.EditObj.UnitSelected = nr
                            wr.AddCommand(4, 18)
                            wr.AddCommand(4, 20)
                            wr.AddCommand(4, 44)
                            wr.AddCommand(4, 12)
                        End If
                        Return wr
                End Select
            End If
        Next i
        ' A click outside every sub-part returns an unflagged result.
        Return wr
    End Function
End Class
