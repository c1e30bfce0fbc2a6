''' <summary>
''' Hosts one full-size map part and turns timer ticks, key presses, mouse clicks and mouse moves on
''' it into changes to shared game state. It answers each event with a WindowReturnClass whose flag
''' and queued command pairs tell the caller what to redraw or which popup to open. Most state lives
''' on game.EditObj and game.Data: the selected hex, the corner offset, the order type, the pencil
''' settings and the path tables filled by move predictions. In round 0, clicks paint the scenario
''' with pencils and wave fills. In later rounds they select units and run orders; a move or timer
''' that leads to combat hands off to CombatClass.
''' </summary>
Public Class MapWindowClass
    Inherits WindowClass

    ''' <summary>
    ''' Id returned by AddSubPart for the map part. Every paint, shift or hit test turns it into an
    ''' index of SubPartList through SubpartNr, so it has to keep the value set in the constructor.
    ''' </summary>
    Dim MapId As Integer

    ''' <summary>
    ''' Pixels of screen height kept free of this window. The window and its map part are both
    ''' ScreenHeight minus this value tall; the default is 0, which gives the full screen height.
    ''' </summary>
    Dim minheight As Integer
    ''' <summary>
    ''' Pixels of screen width kept free of this window. With the default of 200 on a 1920-wide
    ''' screen, the window and its map part are 1720 pixels wide.
    ''' </summary>
    Dim minwidth As Integer
    ''' <summary>
    ''' Tick counter that handleTimer uses only at zoom level 1. It goes from 0 to 1 on one tick,
    ''' which then returns at once, and back to 0 on the next, so at that zoom the rest of the timer
    ''' logic runs on every second tick only.
    ''' </summary>
    Dim ZoomTimer As Integer
    Dim LastZoom As Single
    ''' <summary>
    ''' Builds the window and its single map part at the same reduced size, then paints the part
    ''' once. tZoomLevel is passed unchanged to the new MapPartClass. The order matters: the part
    ''' must be added before SubpartNr(MapId) can find it for the first Paint, and the overlay list
    ''' is emptied before that paint so no highlight from earlier use is drawn.
    ''' </summary>
    Sub New(ByRef tGame As GameClass, Optional ByVal tminheight As Integer = 0, Optional ByVal tminwidth As Integer = 200, Optional ByVal tZoomLevel As Integer = -2)
        ' Call MyBase class
        MyBase.New(tGame, tGame.ScreenWidth - tminwidth, tGame.ScreenHeight - tminheight)

        minheight = tminheight
        minwidth = tminwidth
        'Now get this party started 
        MapId = AddSubPart(New MapPartClass(tGame.ScreenWidth - tminwidth, tGame.ScreenHeight - tminheight, tGame, False, tZoomLevel, False), 0, 0, tGame.ScreenWidth - tminwidth, tGame.ScreenHeight - tminheight)
        ' The overlay coordinate list starts empty before the first paint. The handlers below
        ' clear it the same way, by assigning a new CoordList, whenever they repaint after bulk
        ' edits.
        game.EditObj.TempCoordList = New CoordList()
        SubPartList(SubpartNr(MapId)).Paint()
        mapframe = True

    End Sub

    ''' <summary>
    ''' Overrides the base handler with an empty body, so hovering the map produces no tooltip from
    ''' this window. Hex descriptions come from HandleMouseMove, which writes CurrentDescript
    ''' instead.
    ''' </summary>
    Public Overrides Sub HandleToolTip(ByVal x As Integer, ByVal y As Integer)

        
    End Sub
    ''' <summary>
    ''' Called once per timer tick. The checks run in a fixed order: zoom-1 throttling, then the
    ''' minimized window, then one pending scroll step, then the battle animation. Early exits
    ''' return the fresh WindowReturnClass untouched. The final fallthrough clears the flag
    ''' explicitly, so the caller redraws only when a scroll or a battle step actually happened.
    ''' </summary>
    Public Overrides Function handleTimer() As WindowReturnClass
        Dim tempreturn As New WindowReturnClass

        ' Throttle at zoom 1. The first tick sets ZoomTimer to 1 and leaves. The second tick makes
        ' it 2, resets it to 0 and goes on processing. At every other zoom level each tick is
        ' processed and ZoomTimer is not touched.
        If game.EditObj.Zoom = 1 Then
            ZoomTimer = ZoomTimer + 1
            If ZoomTimer = 1 Then Return tempreturn
            ZoomTimer = 0
        End If

        ' A minimized window does nothing unless a battle animation is pending. A combat whose
        ' deadline passes while the form is minimized is still resolved.
        If game.FormRef.WindowState = FormWindowState.Minimized And Not game.EditObj.BattleTimerActive Then
            Return tempreturn
        End If
        ' ScrollDir codes 1 to 4 become Up, Right, Down and Left key presses. ScrollDir is reset
        ' to 0 before the call, so each request moves the view at most one step. Routing through
        ' HandleKeyPress reuses its edge clamping and map wrapping. Scroll requests wait while a
        ' battle animation runs.
        If game.EditObj.ScrollDir = 1 And Not game.EditObj.BattleTimerActive Then
            game.EditObj.ScrollDir = 0
            tempreturn = HandleKeyPress(Keys.Up, False)
            Return tempreturn
        End If
        If game.EditObj.ScrollDir = 2 And Not game.EditObj.BattleTimerActive Then
            game.EditObj.ScrollDir = 0
            tempreturn = HandleKeyPress(Keys.Right, False)
            Return tempreturn
        End If
        If game.EditObj.ScrollDir = 3 And Not game.EditObj.BattleTimerActive Then
            game.EditObj.ScrollDir = 0
            tempreturn = HandleKeyPress(Keys.Down, False)
            Return tempreturn
        End If
        If game.EditObj.ScrollDir = 4 And Not game.EditObj.BattleTimerActive Then
            game.EditObj.ScrollDir = 0
            tempreturn = HandleKeyPress(Keys.Left, False)
            Return tempreturn
        End If

        ' Battle animation phase; it is skipped while the AI thread is running. On the first tick,
        ' when BattleAnimNr is 0, the attack sound plays if sound is on. The counter grows on
        ' later ticks, so the sound plays only once per battle.
        If Not game.AIThreadRunning AndAlso game.EditObj.BattleTimerActive Then
            If game.EditObj.BattleAnimNr = 0 AndAlso game.EditObj.SoundOn Then
                PlayAWave(game.AppPath & "sound/att_arm3.wav", game.EditObj)
            End If

            ' Once the current time is past BattleTimer, the animation stops. A new combat is set
            ' up at the stored target hex with the unit list and order type held in EditObj.
            ' BattleAnimNr goes back to 0, so the next battle plays its sound again.
            If DateTime.Compare(DateTime.Now, game.EditObj.BattleTimer) > 0 Then
                game.EditObj.BattleTimerActive = False
                game.EditObj.BattleAnimNr = 0
                game.TempCombat = New CombatClass(game, False)
                Dim tempCoord As New Coordinate()
                tempCoord.x = game.EditObj.TargetX
                tempCoord.y = game.EditObj.TargetY
                tempCoord.map = game.EditObj.TargetMap
                Dim tempresult As OrderResult = game.TempCombat.Init(tempCoord, 1, game.EditObj.TempUnitList, game.EditObj.OrderType(), False, False, False)
                ' On success, rule variable 839 picks the follow-up. A value of 1 sets popup 7,
                ' queues command (5,10) and installs PopUpRefresh as the delegate that runs after
                ' the popup. Any other value queues command (3,5). A failed Init only sets the
                ' flag.
                If tempresult.OK Then
                    If game.Data.RuleVar(839) = 1 Then
                        game.EditObj.PopupValue = 7

                        tempreturn.AddCommand(5, 10)
                        game.EditObj.MyDelegate = New EditClass.AfterPopUpRefresh(AddressOf PopUpRefresh)
                        tempreturn.SetFlag(True)
                        Return tempreturn
                    End If

                    tempreturn.AddCommand(3, 5)
                    tempreturn.SetFlag(True)
                    Return tempreturn

                Else
                    tempreturn.SetFlag(True)
                    Return tempreturn
                End If


            End If
            ' Before the deadline, each tick adds 2 to BattleAnimNr, capped at 32. Starting from 0
            ' it reads 2, 4, 6 and so on, reaches the cap after 16 ticks and stays there until the
            ' deadline. Only the target hex is repainted, followed by PaintCurrentBitmap for the
            ' map part, instead of a full Paint.
            game.EditObj.BattleAnimNr += 2
            If game.EditObj.BattleAnimNr > 32 Then game.EditObj.BattleAnimNr = 32
            SubPartList(SubpartNr(MapId)).PaintCoordinate(, game.EditObj.TargetX, game.EditObj.TargetY, game.EditObj.MapSelected)
            PaintCurrentBitmap(MapId)
            tempreturn.SetFlag(True)
            ' The queued refresh commands depend on rule variable 839: one command when it is 0
            ' and three for any other value. The same split recurs throughout the key, click and
            ' hover handlers below.
            If game.Data.RuleVar(839) = 0 Then 'edit comphase
                tempreturn.AddCommand(4, 66)
            Else
                tempreturn.AddCommand(4, 67)
                tempreturn.AddCommand(4, 68)
                tempreturn.AddCommand(4, 9)

            End If
            Return tempreturn


        End If
        ' No scroll or battle work happened on this tick, so the flag is cleared and the caller
        ' skips redrawing.
        tempreturn.SetFlag(False)
        Return tempreturn
    End Function
    ''' <summary>
    ''' Handles one key code and does nothing while a battle animation runs. The steps run in order:
    ''' overlay nudging, the Delete memory report, arrow moves of the corner, the round-0 editor
    ''' shortcuts, then clamping and wrapping of the corner against the visible hex count, and
    ''' finally a shift of the map image with refresh commands. Shortcuts that change data mostly
    ''' return early; view moves return through the final shift step.
    ''' </summary>
    Public Overrides Function HandleKeyPress(ByVal nr As Integer, Optional ByVal fromTimer As Boolean = False) As WindowReturnClass
        Dim tempreturn As New WindowReturnClass
        If game.EditObj.BattleTimerActive Then Return tempreturn
        Dim x2 As Boolean
        Dim Movedback As Boolean = False
        Dim msg As String

        ' The corner is saved before any change. Later steps can then undo a move that goes past
        ' the map edge, and can tell whether the view moved at all.
        Dim OldCornerx As Integer = game.CornerX
        Dim OldCornery As Integer = game.CornerY
        ' Before the first round, when a permanent overlay is used, digits 8, 4, 6 and 2 (top row
        ' or keypad) move the overlay by 20 pixels: 8 adds to Y, 2 subtracts from it, 4 adds to X
        ' and 6 subtracts. VB names ignore case, so overlayOffsetY and OverlayOffsetY are the same
        ' member. The early return keeps these digits from reaching the unit shortcuts further
        ' down, where D8 also has a meaning.
        If game.Data.Round < 1 AndAlso game.Data.PermanentOverlayUse Then
            If nr = Keys.D8 Or nr = Keys.NumPad8 Then game.EditObj.overlayOffsetY += 20 : Movedback = True
            If nr = Keys.D4 Or nr = Keys.NumPad4 Then game.EditObj.OverlayOffsetX += 20 : Movedback = True
            If nr = Keys.D6 Or nr = Keys.NumPad6 Then game.EditObj.OverlayOffsetX -= 20 : Movedback = True
            If nr = Keys.D2 Or nr = Keys.NumPad2 Then game.EditObj.OverlayOffsetY -= 20 : Movedback = True
            If Movedback Then
                game.EditObj.TempCoordList = New CoordList()
                DoRefresh()
                tempreturn.SetFlag(True)
                Return tempreturn
            End If
        End If
        ' Delete shows memory use and writes two graphics logs. The total in MB is (GUI KB +
        ' bitmap KB) / 1000, rounded by CInt; for example, 350000 + 150000 gives 500. There is no
        ' return here, so the key then runs through the later checks, none of which act on Delete,
        ' and the method ends with an empty result.
        If nr = Keys.Delete Then
            Dim tempval As Integer = game.FormRef.GetMemorySize()
            Dim tempbmp As Integer = BitmapStore.GetMemorySize()
            MsgBox("Memory Used Right Now by GUI (" & Str(tempval) & "KB) + Bitmapstore (" & Str(tempbmp) & "KB) =" & Str(CInt((tempval + tempbmp) / 1000)) & "MB. (Will write log files after you press OK)", , "Shadow Empire : Planetary Conquest")
            Dim Sw As System.IO.StreamWriter
            ' First log: system bitmaps whose stored size is 1 by 1, one name per line. Each name
            ' is written after a newline, so the file starts with an empty line. CreateText
            ' replaces any older file of the same name, which is built from the scenario name, in
            ' the logs folder.
            Sw = System.IO.File.CreateText(game.AppPath & "logs/" & game.Data.Name & "_missingsystemgraphics.txt")
            For tempX = 0 To BitmapStore.Counter
                If BitmapStore.tmpIsSystem(tempX) Then
                    If BitmapStore.GetWidth(tempX) = 1 And BitmapStore.Getheight(tempX) = 1 Then
                        Sw.Write(ControlChars.NewLine)
                        Sw.Write(BitmapStore.tmpFileName(tempX))
                    End If
                End If
            Next tempX
            Sw.Close()

            ' Second log: every bitmap that is not flagged as a system bitmap, in the same layout
            ' as the first file.
            Sw = System.IO.File.CreateText(game.AppPath & "logs/" & game.Data.Name & "_presentscenariographics.txt")
            For tempX = 0 To BitmapStore.Counter
                If Not BitmapStore.tmpIsSystem(tempX) Then
                    Sw.Write(ControlChars.NewLine)
                    Sw.Write(BitmapStore.tmpFileName(tempX))
                End If
            Next tempX
            Sw.Close()
        End If
        ' Right always moves the corner one column. Whether that goes past the map edge is decided
        ' only after the visible column count is known, and the old value may be put back then.
        If nr = Keys.Right Then
            game.CornerX = game.CornerX + 1
            x2 = True
        End If

        ' Left is taken when the corner is above 0, or when the map loops and either rule 329 is 0
        ' or the round is above 0. The clamp that follows puts a negative corner back to 0 unless
        ' the map loops, rule 329 is 0 and the round is above 0; the wrap step later turns exactly
        ' that case into MapWidth. Example: on a looping map with rule 1 in round 3, the move to
        ' -1 is allowed here but reset to 0.
        If nr = Keys.Left And (game.CornerX > 0 Or (game.Data.MapObj(game.EditObj.MapSelected).MapLoop And (game.Data.RuleVar(329) = 0 Or game.Data.Round > 0))) Then
            game.CornerX = game.CornerX - 1
            If 0 > game.CornerX And (Not (game.Data.MapObj(game.EditObj.MapSelected).MapLoop) Or (game.Data.RuleVar(329) = 1 Or game.Data.Round = 0)) Then game.CornerX = 0
            x2 = True
        End If
        ' Down always moves one row. The bottom limit is checked only after the visible row count
        ' has been computed.
        If nr = Keys.Down Then
            game.CornerY = game.CornerY + 1
            x2 = True
        End If

        ' The topmost corner row allowed is -1, one row above row 0, so Up does nothing once the
        ' corner is there.
        If nr = Keys.Up And (game.CornerY > -1) Then
            game.CornerY = game.CornerY - 1
            If game.CornerY < -1 Then game.CornerY = -1
            x2 = True
        End If
        ' Round 0 editor shortcuts. D1 cycles OverlayMode through 0, 1, 2 and back to 0. It also
        ' sets Movedback, which later forces a full repaint even though the corner did not change.
        If game.Data.Round = 0 Then
            If nr = Keys.D1 Then
                game.EditObj.OverlayMode += 1 : If game.EditObj.OverlayMode > 2 Then game.EditObj.OverlayMode = 0
                Movedback = True
            End If
            ' K steps randomOverrule of the selected hex on map 0 through 2 to 9 and then 1. A
            ' value below 1 first becomes 1; each press then adds 1, and anything above 9 wraps to
            ' 1. Examples: 0 becomes 2, 9 becomes 1, 1 becomes 2. Hexes with landscape type -1 are
            ' left alone, and the key then falls through.
            If nr = Keys.K AndAlso game.SelectX > -1 And game.SelectY > -1 Then
                'cycle how many sprites are assigned to that hex.
                Dim htype As Integer = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).LandscapeType
                Dim spr As Integer = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).SpriteNr
                If htype > -1 Then
                    If game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).randomOverrule < 1 Then
                        game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).randomOverrule = 1
                    End If
                    game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).randomOverrule += 1
                    If game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).randomOverrule > 9 Then
                        game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).randomOverrule = 1
                    End If
                    game.EditObj.TempCoordList = New CoordList()
                    DoRefresh()
                    tempreturn.SetFlag(True)
                    Return tempreturn
                End If
            End If




        End If
        ' Round 0 shortcuts for the selected hex. Home and PageUp open a Form3 dialog, initialised
        ' with codes 47 and 87 for that hex, and return flagged. End asks for a new VP value.
        If game.Data.Round = 0 And game.SelectX > -1 Then
            If nr = Keys.Home Then
                Dim testtest As New Form3(formref)
                testtest.Initialize(game.Data, 47, game.SelectX, game.SelectY, DrawMod.TGame)
                tempreturn.SetFlag(True)
                Return tempreturn
            End If
            If nr = Keys.PageUp Then
                Dim testtest As New Form3(formref)
                testtest.Initialize(game.Data, 87, game.SelectX, game.SelectY, DrawMod.TGame)
                tempreturn.SetFlag(True)
                Return tempreturn
            End If
            If nr = Keys.End AndAlso game.SelectX > -1 Then
                ' Val turns a cancelled or non-numeric reply into 0, which is then stored as the
                ' hex's VP. No early return follows, so with the corner unchanged the method ends
                ' with an empty result.
                Dim temp1 As Integer = Val(InputBox("Give new VP for hex", "Shadow Empire : Planetary Conquest"))
                game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).VP = temp1
            End If
        End If

        ' Round 0 shortcuts for the selected unit. D7 opens Form3 code 37 for the unit itself. D0,
        ' D9 and D8 act only on units linked to a historical unit (Historical above -1): they open
        ' that entry's Form3 code 36 dialog, set its short name, or set its counter number.
        If game.Data.Round = 0 And game.EditObj.UnitSelected > -1 Then
            If nr = Keys.D7 Then
                Dim testtest As New Form3(formref)
                testtest.Initialize(game.Data, 37, game.EditObj.UnitSelected, -1, Nothing)
                tempreturn.SetFlag(True)
                Return tempreturn

            End If
            If nr = Keys.D0 And game.Data.UnitObj(game.EditObj.UnitSelected).Historical > -1 Then
                Dim testtest As New Form3(formref)
                testtest.Initialize(game.Data, 36, game.Data.UnitObj(game.EditObj.UnitSelected).Historical, -1, Nothing)
                tempreturn.SetFlag(True)
                Return tempreturn

            End If
            If nr = Keys.D9 And game.Data.UnitObj(game.EditObj.UnitSelected).Historical > -1 Then

                ' InputBox returns an empty string on cancel, so cancelling clears the short name.
                ' The full map repaint then shows the change at once.
                msg = InputBox("Give Shortname for this historical unit")
                game.Data.HistoricalUnitObj(game.Data.UnitObj(game.EditObj.UnitSelected).Historical).CounterString = msg
                SubPartList(SubpartNr(MapId)).Paint()
                tempreturn.SetFlag(True)
                Return tempreturn

            End If
            If nr = Keys.D8 And game.Data.UnitObj(game.EditObj.UnitSelected).Historical > -1 Then

                ' Val gives 0 for a cancelled or non-numeric answer, and that 0 becomes the
                ' counter number.
                msg = InputBox("Give NATO counter # for this historical unit. (see systemgraphics/nato directory for numbers and pictures)")
                game.Data.HistoricalUnitObj(game.Data.UnitObj(game.EditObj.UnitSelected).Historical).Counter = Val(msg)
                SubPartList(SubpartNr(MapId)).Paint()
                tempreturn.SetFlag(True)
                Return tempreturn


            End If
            ' Insert creates a historical unit for a selected unit that has none. If the unit's
            ' hex is owned, the unit first takes that owner's regime, so the new entry's
            ' TempRegime follows the hex. The new entry is read at HistoricalUnitCounter right
            ' after AddHistoricalUnit.
            If nr = Keys.Insert And game.Data.UnitObj(game.EditObj.UnitSelected).Historical = -1 Then
                Dim tempval2 As Integer = game.EditObj.UnitSelected

                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.Data.UnitObj(tempval2).X, game.Data.UnitObj(tempval2).Y).Regime > -1 Then game.Data.UnitObj(tempval2).Regime = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.Data.UnitObj(tempval2).X, game.Data.UnitObj(tempval2).Y).Regime
                ' For an HQ, the type is 5 plus the count from HowmanyHQsBelow, there is no
                ' counter (-1), and the short name is the first word cut to at most 6 characters.
                ' Example: 'North Army' has its space at position 6, which gives Left(name, 5) =
                ' 'North'. 'Headquarters' has no space, which gives 'Headqu'.
                If game.Data.UnitObj(tempval2).IsHQ Then
                    game.Data.AddHistoricalUnit()
                    Dim tempval3 As Integer = game.Data.HistoricalUnitCounter
                    game.Data.HistoricalUnitObj(tempval3).Name = game.Data.UnitObj(tempval2).Name
                    game.Data.HistoricalUnitObj(tempval3).Type = 5 + game.HandyFunctionsObj.HowmanyHQsBelow(tempval2)
                    game.Data.HistoricalUnitObj(tempval3).Counter = -1
                    game.Data.HistoricalUnitObj(tempval3).TempRegime = game.Data.UnitObj(tempval2).Regime
                    If InStr(game.Data.UnitObj(tempval2).Name, " ") > 0 Then
                        game.Data.HistoricalUnitObj(tempval3).CounterString = Left(game.Data.UnitObj(tempval2).Name, Math.Min(6, InStr(game.Data.UnitObj(tempval2).Name, " ") - 1))
                    Else
                        game.Data.HistoricalUnitObj(tempval3).CounterString = Left(game.Data.UnitObj(tempval2).Name, 6)
                    End If
                    game.Data.UnitObj(tempval2).Historical = tempval3

                Else

                    ' Other units get type 1 and are asked for a counter number and a short name.
                    ' The typed short name is then replaced by the first positive number found by
                    ' applying Val to the name from each start position in turn. Examples: '23rd
                    ' Rifles' gives '23' at position 1. For 'Div 5 Bde', nothing is found until '
                    ' 5 Bde' at position 4, where Val skips the space and gives 5. Names without
                    ' digits keep the typed text.
                    game.Data.AddHistoricalUnit()
                    Dim tempval3 As Integer = game.Data.HistoricalUnitCounter
                    game.Data.HistoricalUnitObj(tempval3).TempRegime = game.Data.UnitObj(tempval2).Regime
                    game.Data.HistoricalUnitObj(tempval3).Name = game.Data.UnitObj(tempval2).Name
                    game.Data.HistoricalUnitObj(tempval3).Type = 1
                    game.Data.HistoricalUnitObj(tempval3).Counter = Val(InputBox("NATO counter #"))
                    game.Data.HistoricalUnitObj(tempval3).CounterString = InputBox("Shortname")
                    For x = 1 To game.Data.UnitObj(tempval2).Name.Length
                        Dim temp As Integer = Val(Mid(game.Data.UnitObj(tempval2).Name, x))
                        If temp > 0 Then
                            game.Data.HistoricalUnitObj(tempval3).CounterString = Trim(Str(temp))
                            Exit For
                        End If
                    Next
                    ' The link is written last, after the new entry has been filled in. Insert has
                    ' no early return, so the method goes on into the view code and, with the
                    ' corner unchanged, returns a result with no commands.
                    game.Data.UnitObj(tempval2).Historical = tempval3

                End If

            End If
            ' Backspace detaches the selected unit from its historical unit. Only units with
            ' PreDef -1 are counted. If exactly one of them carries the link, the user is asked
            ' whether to delete the historical unit itself; answering No changes nothing. If
            ' several carry it, or none because the selected unit is predefined, only this unit's
            ' link is cleared.
            If nr = Keys.Back And game.Data.UnitObj(game.EditObj.UnitSelected).Historical > -1 Then
                Dim tempval3 As Integer = 0
                For t = 0 To game.Data.UnitCounter
                    If game.Data.UnitObj(t).PreDef = -1 Then
                        If game.Data.UnitObj(t).Historical = game.Data.UnitObj(game.EditObj.UnitSelected).Historical Then tempval3 += 1
                    End If
                Next


                If tempval3 = 1 Then
                    If MsgBox("This is last unit attached to this historical unit. Delete Historical Unit? ", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                        game.Data.RemoveHistoricalUnit(game.Data.UnitObj(game.EditObj.UnitSelected).Historical)
                    End If
                Else
                    game.Data.UnitObj(game.EditObj.UnitSelected).Historical = -1

                End If
                SubPartList(SubpartNr(MapId)).Paint()
                tempreturn.SetFlag(True)
                Return tempreturn

            End If
        End If

        ' Visible hex counts. Columns are the bitmap width divided by 30 times (Zoom + 2). Rows
        ' are the height divided by 24 times (Zoom + 2), or (Zoom + 3) at zoom 1. Int truncates
        ' both. Example at 1720 by 1080: zoom 0 gives 28 columns and 22 rows, zoom 1 gives 19 and
        ' 11, and zoom -1 gives 57 and 45, before the adjustments below.
        Dim ydiff As Integer
        ydiff = 0

        Dim xnr, ynr As Integer
        xnr = CInt(Int(OwnBitmap.Width / (30 * (game.EditObj.Zoom + 2))))
        If game.EditObj.Zoom = 1 Then
            ynr = CInt(Int((OwnBitmap.Height - ydiff) / (24 * (game.EditObj.Zoom + 3))))
        Else
            ynr = CInt(Int((OwnBitmap.Height - ydiff) / (24 * (game.EditObj.Zoom + 2))))

        End If
        Dim BoxX As Integer
        Dim BoxY As Integer

        ' Hexes left between the corner and the far edges, plus a margin: BoxX = MapWidth -
        ' CornerX + 2 and BoxY = MapHeight - CornerY + 3, with 2 extra rows when rule 839 is 1.
        ' Example: MapWidth 99 and CornerX 75 give BoxX 26.
        BoxX = game.Data.MapObj(game.EditObj.MapSelected).MapWidth - game.CornerX + 2
        If game.Data.RuleVar(839) = 1 Then
            BoxY = game.Data.MapObj(game.EditObj.MapSelected).MapHeight + 2 - game.CornerY + 3

        Else
            BoxY = game.Data.MapObj(game.EditObj.MapSelected).MapHeight - game.CornerY + 3

        End If


        ' Zoom 1 counts three columns fewer and zoom -1 three more; the row count stays the same.
        ' Examples: 19 columns at zoom 1 become 16, and 57 at zoom -1 become 60.
        If game.EditObj.Zoom = 1 Then
            xnr -= 3
            ynr = ynr

        End If
        If game.EditObj.Zoom = -1 Then

            xnr += 3
            ynr = ynr

        End If

        'check wether this cornerx exceeds maxx and fixes it if it does.

        If game.CornerX > OldCornerx Then
            ' A move right is undone when more columns are visible than remain (xnr above BoxX).
            ' The exception is a looping map while wrapping is active, that is, rule 329 is 0 and
            ' the round is above 0. Example: with 28 visible columns and BoxX 26, CornerX goes
            ' back. x2 is set here but is cleared again below, because the corner no longer
            ' differs from its old value.
            If xnr > BoxX And (Not (game.Data.MapObj(game.EditObj.MapSelected).MapLoop) Or (game.Data.RuleVar(329) = 1 Or game.Data.Round = 0)) Then
                x2 = True
                game.CornerX = OldCornerx
            End If
        End If
        ' Wrapping on looping maps when rule 329 is 0 and the round is above 0 keeps CornerX
        ' within 0..MapWidth. Example with MapWidth 99: -1 becomes 99 + (-1) + 1 = 99, and 100
        ' becomes 100 - 100 = 0.
        If game.Data.RuleVar(329) = 0 And game.Data.Round > 0 Then
            If game.Data.MapObj(game.EditObj.MapSelected).MapLoop And 0 > game.CornerX Then
                game.CornerX = game.Data.MapObj(game.EditObj.MapSelected).MapWidth + game.CornerX + 1
            End If
            If game.Data.MapObj(game.EditObj.MapSelected).MapLoop And game.CornerX > game.Data.MapObj(game.EditObj.MapSelected).MapWidth Then
                game.CornerX = game.CornerX - (game.Data.MapObj(game.EditObj.MapSelected).MapWidth + 1)
            End If
        End If
        If game.CornerY > OldCornery Then

            ' The same undo applies to moving down. With 22 visible rows, MapHeight 79 and rule
            ' 839 at 0: CornerY 60 gives BoxY 22 and is kept, while CornerY 61 gives 21 and is put
            ' back to 60.
            If ynr > BoxY Then
                x2 = True
                game.CornerY = OldCornery
            End If
        End If

        ' Any path that leaves the corner where it started, including both undo steps, skips the
        ' shift.
        If game.CornerX = OldCornerx And game.CornerY = OldCornery Then x2 = False


        ' Movedback reaches this point set only after D1, and it still forces the redraw branch.
        If Movedback Then x2 = True
        If x2 Then

            ' Each arrow calls the map part's shift named for the opposite direction: moving the
            ' view right moves the picture left. For Movedback, a full Paint is done instead.
            If nr = Keys.Right Then SubPartList(SubpartNr(MapId)).ShiftLeft()
            If nr = Keys.Left Then SubPartList(SubpartNr(MapId)).ShiftRight()
            If nr = Keys.Down Then SubPartList(SubpartNr(MapId)).ShiftUp()
            If nr = Keys.Up Then SubPartList(SubpartNr(MapId)).ShiftDown()
            If Movedback Then SubPartList(SubpartNr(MapId)).Paint()
            tempreturn.SetFlag(True)
            ' Order type 9 gets the flag but no refresh commands. For every other order type, rule
            ' 839 picks the command set; when the rule is not 0, purelyOrderRedrawRefresh is
            ' raised before the commands are queued.
            If game.EditObj.OrderType <> 9 Then
                If game.Data.RuleVar(839) = 0 Then 'edit comphase
                    tempreturn.AddCommand(4, 18)
                    tempreturn.AddCommand(4, 66)
                Else
                    game.EditObj.purelyOrderRedrawRefresh = True
                    tempreturn.AddCommand(4, 67)
                    tempreturn.AddCommand(4, 68)
                    tempreturn.AddCommand(4, 9)

                End If
            End If
            Return tempreturn

        End If

        Return tempreturn
    End Function
    ''' <summary>
    ''' Full repaint of the map part. The overlay keys, the pencils, the wave fills and PopUpRefresh
    ''' call it after changes that touch many hexes.
    ''' </summary>
    Public Overrides Sub DoRefresh()
        SubPartList(SubpartNr(MapId)).Paint()
    End Sub

    ''' <summary>
    ''' Handles a click at window coordinates with button b; 1 is the left button and 2 the right.
    ''' The map part converts the point to a hex. The old selection is kept, and the clicked hex and
    ''' the unit that ClickOnHexGivesUnit picks become selected. The button, round, pencil type and
    ''' order type then choose what changes. Paths that finish an order return at once; the rest
    ''' reach a shared step that repaints the old and new hexes and queues a final refresh.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim tempreturn As New WindowReturnClass
        ' With no sub-parts there is nothing to hit, so the result goes back unflagged.
        If SubPartCounter = -1 Then
            tempreturn.SetFlag(False)
            Return tempreturn
        End If

        For tempcounter As Integer = 0 To SubPartCounter
            ' The bounds are strict, so pixels exactly on a part's border hit nothing. A part at x
            ' 0 with width 1720 accepts x from 1 to 1719.
            If x > SubPartX(tempcounter) And x < SubPartX(tempcounter) + SubPartW(tempcounter) _
               AndAlso y > SubPartY(tempcounter) And y < SubPartY(tempcounter) + SubPartH(tempcounter) Then
                Dim Sub_Id As Integer = SubPartID(tempcounter)
                Select Case Sub_Id
                    Case MapId
                        Dim tempsel, tempsel2 As Integer

                        Dim tempsel4 As Integer

                        ' The old selection and map are kept for two uses: repainting the
                        ' previously selected hex at the end, and restoring the selection when a
                        ' move is refused.
                        tempsel = game.SelectX
                        tempsel2 = game.SelectY
                        tempsel4 = game.EditObj.MapSelected

                        Dim SelectedCoord As Coordinate = SubPartList(tempcounter).ClickMap(x - SubPartX(tempcounter), y - SubPartY(tempcounter))
                        'Kijk of er 'on the map' geklikt is; zo niet, ga terug.

                        If Not SelectedCoord.onmap Then Continue For
                        ' Tutorial lock. While an order of type 1 to 9998 is active and a tutorial
                        ' hex is set (TutX above -1), a click on any other hex returns before the
                        ' selection changes.
                        If game.EditObj.TutMode = True And game.EditObj.OrderType > 0 And game.EditObj.OrderType < 9999 Then
                            If game.EditObj.TutX > -1 AndAlso Not (game.EditObj.TutX = SelectedCoord.x And game.EditObj.TutY = SelectedCoord.y) Then
                                Return tempreturn
                            End If
                        End If

                        'gooi het originele coordinaat in de overlay coordinatenlijst
                        game.EditObj.TempCoordList = New CoordList()
                        game.EditObj.TempCoordList.AddCoord(game.SelectX, game.SelectY)
                        'set het nieuwe selectedhex
                        game.SelectX = SelectedCoord.x
                        game.SelectY = SelectedCoord.y
                        'Voeg dit coordinaat toe aan de coordinatenlijst.
                        game.EditObj.TempCoordList.AddCoord(game.SelectX, game.SelectY)


                        'klik op de hex om er een unit uit te halen
                        Dim tempval As Integer
                        ' ClickOnHexGivesUnit is told whether this is a new hex (True) or a repeat
                        ' click on the hex already selected (False). It also receives the button
                        ' and the data1 and penalty values that ClickMap returned for the point.
                        If tempsel = game.SelectX And tempsel2 = game.SelectY Then
                            tempval = game.HandyFunctionsObj.ClickOnHexGivesUnit(game.SelectX, game.SelectY, game.EditObj.MapSelected, False, b, SelectedCoord.data1, SelectedCoord.penalty)
                        Else
                            tempval = game.HandyFunctionsObj.ClickOnHexGivesUnit(game.SelectX, game.SelectY, game.EditObj.MapSelected, True, b, SelectedCoord.data1, SelectedCoord.penalty)

                        End If

                        ' SFSelected is reset to -1 only when the selected unit actually changes,
                        ' so repeat clicks on the same unit keep it.
                        If game.EditObj.UnitSelected <> tempval Then game.EditObj.SFSelected = -1
                        game.EditObj.UnitSelected = tempval
                        If game.SelectX > -1 And game.SelectY > -1 AndAlso game.SelectX <= game.Data.MapObj(game.EditObj.MapSelected).MapWidth AndAlso game.SelectY <= game.Data.MapObj(game.EditObj.MapSelected).MapHeight Then
                            If game.Data.PermanentOverlayUse Then

                            End If
                        End If
                        'regel voor rechterklik
                        If b = 2 Then
                            If game.Data.Round = 0 Then 'edit comphase
                                ' In round 0, a right click makes the hex the anchor, RightClickX
                                ' and RightCLickY. The left-click pencils that work between two
                                ' hexes start from it: path painting, roads, rivers and bridges.
                                game.EditObj.RightClickX = game.SelectX
                                game.EditObj.RightCLickY = game.SelectY
                                'regel voor veranderen van bergen en depressies
                                If game.EditObj.PencilType = 12 AndAlso game.EditObj.PencilMode = 0 And game.EditObj.PencilData1 = 1 Then
                                    Dim tempheightlevel As Integer
                                    tempheightlevel = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).HeightLevel - 1
                                    If tempheightlevel < 0 Then tempheightlevel = 0
                                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).HeightLevel = tempheightlevel
                                    Dim templowestlevel, temphighestlevel As Integer
                                    templowestlevel = tempheightlevel
                                    temphighestlevel = tempheightlevel

                                    For hh As Integer = 1 To 6
                                        Dim newhex As Coordinate = game.HandyFunctionsObj.HexNeighbour(game.SelectX, game.SelectY, 0, hh)
                                        If newhex.onmap Then
                                            If game.Data.MapObj(0).HexObj(newhex.x, newhex.y).HeightLevel + 3 < temphighestlevel Then temphighestlevel = game.Data.MapObj(0).HexObj(newhex.x, newhex.y).HeightLevel + 3
                                            If game.Data.MapObj(0).HexObj(newhex.x, newhex.y).HeightLevel - 3 > templowestlevel Then templowestlevel = game.Data.MapObj(0).HexObj(newhex.x, newhex.y).HeightLevel - 3

                                        End If
                                    Next hh
                                    If templowestlevel < 0 Then templowestlevel = 0
                                    If temphighestlevel > 19 Then temphighestlevel = 19
                                    If templowestlevel > tempheightlevel Then
                                        game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).HeightLevel = templowestlevel

                                    ElseIf temphighestlevel < tempheightlevel Then
                                        game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).HeightLevel = temphighestlevel
                                    End If
                                End If


                                ' In the simple editor a right click ends here with its own
                                ' commands, so the partial repaint at the end of the method is
                                ' skipped.
                                If game.Data.SimpleEditor Then
                                    tempreturn.AddCommand(4, 12)
                                    tempreturn.AddCommand(4, 69)
                                    tempreturn.SetFlag(True)
                                    Return tempreturn
                                End If
                            End If


                            If game.Data.Round > 0 Then
                                ' Right click while an order of type 9 is active. Clicking a unit
                                ' of the current regime that is neither the ordering unit nor the
                                ' current target makes it the target and queues command (4,30).
                                If game.EditObj.OrderType = 9 Then
                                    If game.EditObj.UnitSelected > -1 Then
                                        If game.EditObj.OrderTarget <> game.EditObj.UnitSelected Then
                                            If game.EditObj.UnitSelected <> game.EditObj.OrderUnit AndAlso game.Data.Round > 0 And game.Data.UnitObj(game.EditObj.UnitSelected).Regime = game.Data.Turn Then
                                                game.EditObj.OrderTarget = game.EditObj.UnitSelected
                                                tempreturn.AddCommand(4, 30)
                                            End If

                                        End If

                                    End If

                                End If
                                ' Supply layer. A right click on a new hex rebuilds SupplyPath by
                                ' following TempSupCameFrom links from that hex until a link is
                                ' off-map; the hex whose link is off-map is not added. A second
                                ' right click on the same hex and map clears the anchor and the
                                ' path. Example: if A links to B and B's link is off-map, the path
                                ' holds only A.
                                If game.EditObj.LayerSupplyOn Then
                                    If Not (game.EditObj.RightClickX = game.SelectX And game.EditObj.RightCLickY = game.SelectY And game.EditObj.RightClickMap = game.EditObj.MapSelected) Then

                                        game.EditObj.SupplyPath = New CoordList()
                                        game.EditObj.RightClickX = game.SelectX
                                        game.EditObj.RightCLickY = game.SelectY
                                        game.EditObj.RightClickMap = game.EditObj.MapSelected
                                        Dim tempX, tempY, tempMap As Integer
                                        tempX = game.EditObj.RightClickX
                                        tempY = game.EditObj.RightCLickY
                                        tempMap = game.EditObj.RightClickMap
                                        game.EditObj.TempCoordList = New CoordList()
                                        While game.EditObj.TempSupCameFrom(tempMap).Value(tempX, tempY).onmap
                                            game.EditObj.SupplyPath.AddCoord(tempX, tempY, tempMap)
                                            Dim tempx2, tempy2, tempmap2 As Integer
                                            tempx2 = game.EditObj.TempSupCameFrom(tempMap).Value(tempX, tempY).x
                                            tempy2 = game.EditObj.TempSupCameFrom(tempMap).Value(tempX, tempY).y
                                            tempmap2 = game.EditObj.TempSupCameFrom(tempMap).Value(tempX, tempY).map
                                            tempX = tempx2
                                            tempY = tempy2
                                            tempMap = tempmap2

                                        End While
                                    Else
                                        game.EditObj.RightClickX = -1
                                        game.EditObj.RightCLickY = -1
                                        game.EditObj.SupplyPath = Nothing

                                    End If
                                End If
                                ' Every right click past round 0 ends here with five refresh
                                ' commands, so the partial repaint at the end runs only for right
                                ' clicks in round 0.
                                tempreturn.AddCommand(4, 44)
                                tempreturn.AddCommand(4, 18)
                                tempreturn.AddCommand(4, 20)
                                tempreturn.AddCommand(4, 66)
                                tempreturn.AddCommand(4, 12)
                                tempreturn.SetFlag(True)
                                Return tempreturn

                            End If

                        End If
                        If b = 1 Then
                            'linkerklik

                            If game.Data.Round = 0 Then
                                'regel voor pencil drawing in round 0.
                                If game.EditObj.PencilType = 1 Then
                                    If game.EditObj.PencilMode = 0 Then
                                        ' Landscape pencil in path mode. If the anchor is less
                                        ' than 100 hexes away, MakeMovePrediction2 runs from it
                                        ' with dist * 80, dist + 5 and the landscape number; for a
                                        ' distance of 4 these are 320 and 9. If the clicked hex
                                        ' then holds a value below 9999, the TempCameFrom chain is
                                        ' walked from it, painting each hex. This includes the
                                        ' last hex, whose link is off-map. A successful walk makes
                                        ' the clicked hex the new anchor, so further clicks extend
                                        ' the same path.
                                        If game.EditObj.PencilMode2 = 1 AndAlso game.EditObj.PencilMode = 0 AndAlso game.EditObj.PencilData2 > -1 Then
                                            Dim dist As Integer = game.HandyFunctionsObj.Distance(game.SelectX, game.SelectY, 0, game.EditObj.RightClickX, game.EditObj.RightCLickY, 0, 1200)
                                            Dim lnr As Integer = game.EditObj.PencilData1
                                            If dist < 100 Then
                                                game.HandyFunctionsObj.MakeMovePrediction2(0, 1, 0, dist * 80, game.EditObj.RightClickX, game.EditObj.RightCLickY, 0, False, False, False, False, False, True, True, False, False, False, False, 0, False, False, False, False, lnr, -1, -1, -1, 0, dist + 5)
                                                If game.EditObj.TempValue(0).Value(game.SelectX, game.SelectY) < 9999 Then
                                                    Dim tempcoord2 As New Coordinate
                                                    Dim tempcoord3 As New Coordinate
                                                    tempcoord2.x = game.SelectX
                                                    tempcoord2.y = game.SelectY
                                                    tempcoord2.onmap = True
                                                    While tempcoord2.onmap
                                                        tempcoord3 = game.EditObj.TempCameFrom(0).Value(tempcoord2.x, tempcoord2.y)
                                                        game.Data.MapObj(game.EditObj.MapSelected).HexObj(tempcoord2.x, tempcoord2.y).LandscapeType = game.EditObj.PencilData1
                                                        game.Data.MapObj(game.EditObj.MapSelected).HexObj(tempcoord2.x, tempcoord2.y).SpriteNr = game.EditObj.PencilData2
                                                        game.HandyFunctionsObj.RandomizeHex(tempcoord2.x, tempcoord2.y, game.EditObj.MapSelected)
                                                        If game.Data.LandscapeTypeObj(game.EditObj.PencilData1).IsSea Then game.Data.MapObj(game.EditObj.MapSelected).HexObj(tempcoord2.x, tempcoord2.y).Regime = -1
                                                        tempcoord2 = tempcoord3
                                                    End While
                                                    game.EditObj.TempCoordList = New CoordList()
                                                    DoRefresh()
                                                    game.EditObj.RightClickX = game.SelectX
                                                    game.EditObj.RightCLickY = game.SelectY
                                                End If
                                            End If
                                        ElseIf game.EditObj.PencilMode2 < 1 Then
                                            ' Single-hex painting. The default 6 equals
                                            ' MsgBoxResult.Yes, so the hex is painted unless it
                                            ' holds a location and the user answers No.
                                            Dim tempval2 As Integer = 6
                                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Location > -1 Then
                                                tempval2 = MsgBox("There is a location in this hex. Are you sure to change landscape?", MsgBoxStyle.YesNo, "Shadow Empire : Planetary Conquest")
                                            End If
                                            If tempval2 = 6 Then

                                                game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType = game.EditObj.PencilData1
                                                game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SpriteNr = game.EditObj.PencilData2
                                                game.HandyFunctionsObj.RandomizeHex(game.SelectX, game.SelectY, game.EditObj.MapSelected)
                                                If game.Data.LandscapeTypeObj(game.EditObj.PencilData1).IsSea Then game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime = -1
                                            End If

                                        End If

                                    Else
                                        ' Any non-zero PencilMode fills the whole connected area
                                        ' of matching landscape with the new landscape and sprite,
                                        ' then repaints everything.
                                        landscapeFill(game.EditObj.PencilData1, game.EditObj.PencilData2)
                                        game.EditObj.TempCoordList = New CoordList()
                                        DoRefresh()

                                    End If
                                ElseIf game.EditObj.PencilType = 10 Then
                                    ' Special-type pencil. Mode 0 sets the type and sprite on one
                                    ' hex; any other mode fills the connected hexes that share the
                                    ' start hex's special type and sprite.
                                    If game.EditObj.PencilMode = 0 Then
                                        Dim tempval2 As Integer = 6
                                        game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SpecialType = game.EditObj.PencilData1
                                        game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SpecialSprite = game.EditObj.PencilData2
                                        DoRefresh()
                                    Else
                                        specialFill(game.EditObj.PencilData1, game.EditObj.PencilData2)
                                        game.EditObj.TempCoordList = New CoordList()
                                        DoRefresh()

                                    End If

                                ElseIf game.EditObj.PencilType = 9 Then
                                    ' Area code pencil: PencilData1 picks the slot and PencilData2
                                    ' the code. The single-hex case does not repaint here; only
                                    ' the fill clears the overlay and repaints.
                                    If game.EditObj.PencilMode = 0 Then
                                        game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).AreaCode(game.EditObj.PencilData1) = (game.EditObj.PencilData2)

                                    Else
                                        areacodeFill(game.EditObj.PencilData1, game.EditObj.PencilData2)
                                        game.EditObj.TempCoordList = New CoordList()
                                        DoRefresh()
                                    End If

                                ElseIf game.EditObj.PencilType = 11 Then
                                    ' Hex library variable pencil, following the same pattern: the
                                    ' slot is in PencilData1 and the value in PencilData2.
                                    If game.EditObj.PencilMode = 0 Then
                                        game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SetHexLibVarValue(game.EditObj.PencilData1, game.EditObj.PencilData2)
                                    Else
                                        hexLibVarFill(game.EditObj.PencilData1, game.EditObj.PencilData2)
                                        game.EditObj.TempCoordList = New CoordList()
                                        DoRefresh()
                                    End If

                                ElseIf game.EditObj.PencilType = 12 Then
                                    ' Height pencil in path mode. It uses the same path search and
                                    ' walk as the landscape path, but each hex on the path simply
                                    ' gets height PencilData2, with no fitting to neighbours.
                                    If game.EditObj.PencilMode2 = 1 AndAlso game.EditObj.PencilMode = 0 AndAlso game.EditObj.PencilData2 > -1 Then
                                        Dim dist As Integer = game.HandyFunctionsObj.Distance(game.SelectX, game.SelectY, 0, game.EditObj.RightClickX, game.EditObj.RightCLickY, 0, 1200)
                                        Dim lnr As Integer = game.EditObj.PencilData1
                                        If dist < 100 Then
                                            game.HandyFunctionsObj.MakeMovePrediction2(0, 1, 0, dist * 80, game.EditObj.RightClickX, game.EditObj.RightCLickY, 0, False, False, False, False, False, True, True, False, False, False, False, 0, False, False, False, False, lnr, -1, -1, -1, 0, dist + 5)
                                            If game.EditObj.TempValue(0).Value(game.SelectX, game.SelectY) < 9999 Then
                                                Dim tempcoord2 As New Coordinate
                                                Dim tempcoord3 As New Coordinate
                                                tempcoord2.x = game.SelectX
                                                tempcoord2.y = game.SelectY
                                                tempcoord2.onmap = True
                                                While tempcoord2.onmap
                                                    tempcoord3 = game.EditObj.TempCameFrom(0).Value(tempcoord2.x, tempcoord2.y)
                                                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(tempcoord2.x, tempcoord2.y).HeightLevel = game.EditObj.PencilData2
                                                    tempcoord2 = tempcoord3
                                                End While
                                                game.EditObj.TempCoordList = New CoordList()
                                                DoRefresh()
                                                game.EditObj.RightClickX = game.SelectX
                                                game.EditObj.RightCLickY = game.SelectY
                                            End If
                                        End If
                                    ElseIf game.EditObj.PencilMode2 < 1 Or game.EditObj.PencilMode > 0 OrElse game.EditObj.PencilData2 = -1 Then

                                        ' Single-hex height. The target is PencilData2; with
                                        ' PencilData1 = 1 it is the current height plus one,
                                        ' capped at 19. The result is then fitted to the
                                        ' neighbours as in the right-click case. Example: raising
                                        ' 4 to 5 beside a neighbour at 1 caps it at 4, so the hex
                                        ' stays at 4.
                                        If game.EditObj.PencilMode = 0 Then


                                            Dim newheight As Integer = game.EditObj.PencilData2
                                            If game.EditObj.PencilData1 = 1 Then
                                                newheight = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).HeightLevel + 1
                                                If newheight > 19 Then newheight = 19
                                            End If

                                            game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).HeightLevel = newheight
                                            Dim templowestlevel, temphighestlevel As Integer
                                            templowestlevel = newheight
                                            temphighestlevel = newheight
                                            For hh = 1 To 6
                                                Dim newhex As Coordinate = game.HandyFunctionsObj.HexNeighbour(game.SelectX, game.SelectY, 0, hh)
                                                If newhex.onmap Then
                                                    If game.Data.MapObj(0).HexObj(newhex.x, newhex.y).HeightLevel + 3 < temphighestlevel Then temphighestlevel = game.Data.MapObj(0).HexObj(newhex.x, newhex.y).HeightLevel + 3
                                                    If game.Data.MapObj(0).HexObj(newhex.x, newhex.y).HeightLevel - 3 > templowestlevel Then templowestlevel = game.Data.MapObj(0).HexObj(newhex.x, newhex.y).HeightLevel - 3

                                                End If
                                            Next hh
                                            If templowestlevel < 0 Then templowestlevel = 0
                                            If temphighestlevel > 19 Then temphighestlevel = 19
                                            If templowestlevel > newheight Then
                                                game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).HeightLevel = templowestlevel

                                            ElseIf temphighestlevel < newheight Then
                                                game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).HeightLevel = temphighestlevel
                                            End If
                                        ElseIf game.EditObj.PencilData1 = 0 Then
                                            ' Fill mode applies only when PencilData1 is 0.
                                            ' heightLevelFill sets the connected region and then
                                            ' fits every hex of the map to its neighbours.
                                            heightLevelFill(game.EditObj.PencilData2)
                                            game.EditObj.TempCoordList = New CoordList()
                                            DoRefresh()

                                        End If


                                    End If
                                ElseIf game.EditObj.PencilType = 2 Then
                                    ' Road pencil in path mode. At each step of the walked path,
                                    ' the shared edge gets road type PencilData1 on both sides.
                                    ' HexFacing returns 1 to 6, and subtracting 1 gives the
                                    ' RoadType index 0 to 5. The hex whose link is off-map has no
                                    ' further step, so it only gets the edge written from the hex
                                    ' before it.
                                    If game.EditObj.PencilMode2 = 1 Then
                                        Dim dist As Integer = game.HandyFunctionsObj.Distance(game.SelectX, game.SelectY, 0, game.EditObj.RightClickX, game.EditObj.RightCLickY, 0, 1200)
                                        Dim lnr As Integer = game.EditObj.PencilData1
                                        If dist < 100 Then
                                            game.HandyFunctionsObj.MakeMovePrediction2(0, 1, 0, dist * 80, game.EditObj.RightClickX, game.EditObj.RightCLickY, 0, False, False, False, False, False, True, True, False, False, False, False, 0, False, False, False, False, lnr, -1, -1, -1, 0, dist + 5)
                                            If game.EditObj.TempValue(0).Value(game.SelectX, game.SelectY) < 9999 Then
                                                Dim tempcoord2 As New Coordinate
                                                Dim tempcoord3 As New Coordinate
                                                tempcoord2.x = game.SelectX
                                                tempcoord2.y = game.SelectY
                                                tempcoord2.onmap = True
                                                While tempcoord2.onmap
                                                    tempcoord3 = game.EditObj.TempCameFrom(0).Value(tempcoord2.x, tempcoord2.y)
                                                    If tempcoord3.onmap Then
                                                        Dim f As Integer = game.HandyFunctionsObj.HexFacing(tempcoord2.x, tempcoord2.y, 0, tempcoord3.x, tempcoord3.y, 0) - 1
                                                        ' f is the current hex's edge toward the next hex.
                                                        ' The second HexFacing call gives the next hex's
                                                        ' edge back, so both sides of the shared edge carry
                                                        ' the same road type.
                                                        game.Data.MapObj(0).HexObj(tempcoord2.x, tempcoord2.y).RoadType(f) = lnr
                                                        f = game.HandyFunctionsObj.HexFacing(tempcoord3.x, tempcoord3.y, 0, tempcoord2.x, tempcoord2.y, 0) - 1
                                                        game.Data.MapObj(0).HexObj(tempcoord3.x, tempcoord3.y).RoadType(f) = lnr
                                                    End If

                                                    tempcoord2 = tempcoord3
                                                End While
                                                game.EditObj.TempCoordList = New CoordList()
                                                DoRefresh()
                                            End If
                                        End If
                                    ElseIf game.EditObj.PencilMode2 < 1 Then

                                        ' Single road segment between the anchor and the clicked
                                        ' hex. f is the anchor's edge toward the click and f2 the
                                        ' clicked hex's edge back. If the clicked side has no
                                        ' road, both sides get PencilData1; otherwise both are
                                        ' cleared, so clicking the same pair twice toggles the
                                        ' road.
                                        Dim f As Integer = game.HandyFunctionsObj.HexFacing(game.EditObj.RightClickX, game.EditObj.RightCLickY, game.EditObj.MapSelected, game.SelectX, game.SelectY, game.EditObj.MapSelected)
                                        Dim f2 As Integer = game.HandyFunctionsObj.HexFacing(game.SelectX, game.SelectY, game.EditObj.MapSelected, game.EditObj.RightClickX, game.EditObj.RightCLickY, game.EditObj.MapSelected)
                                        If f > -1 Then
                                            f -= 1
                                            f2 -= 1
                                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).RoadType(f2) = -1 Then
                                                game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.RightClickX, game.EditObj.RightCLickY).RoadType(f) = game.EditObj.PencilData1
                                                game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).RoadType(f2) = game.EditObj.PencilData1
                                            Else
                                                game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.RightClickX, game.EditObj.RightCLickY).RoadType(f) = -1
                                                game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).RoadType(f2) = -1
                                            End If
                                        ElseIf f > -1 Then
                                            game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.RightClickX, game.EditObj.RightCLickY).RoadType(f) = -1
                                            game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).RoadType(f2) = -1

                                        End If
                                    End If
                                    ' The clicked hex becomes the anchor whether or not a road was
                                    ' placed, so a road can be laid click by click.
                                    game.EditObj.RightClickX = game.SelectX
                                    game.EditObj.RightCLickY = game.SelectY

                                ElseIf game.EditObj.PencilType = 3 Then

                                    ' Regime pencil. Sea hexes and hexes already owned by
                                    ' PencilData1 are skipped. A PencilData1 above RegimeCounter
                                    ' stands for no owner (-1); with RegimeCounter 3, for example,
                                    ' the value 4 clears ownership. Mode 0 sets one hex; other
                                    ' modes fill the connected land hexes that have the same
                                    ' owner.
                                    If Not game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType).IsSea Then

                                        If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime <> game.EditObj.PencilData1 Then
                                            If game.EditObj.PencilMode = 0 Then
                                                If game.EditObj.PencilData1 > game.Data.RegimeCounter Then
                                                    game.EditObj.TempCoordList = New CoordList()
                                                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime = -1
                                                Else
                                                    game.EditObj.TempCoordList = New CoordList()
                                                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime = game.EditObj.PencilData1
                                                End If
                                            Else
                                                If game.EditObj.PencilData1 > game.Data.RegimeCounter Then
                                                    regimeFill(-1)

                                                Else

                                                    regimeFill(game.EditObj.PencilData1)

                                                End If
                                                game.EditObj.TempCoordList = New CoordList()
                                                DoRefresh()

                                            End If

                                        End If
                                    End If
                                ElseIf game.EditObj.PencilType = 4 Then
                                    ' Location pencil. Location types whose preferSlot is 3 use
                                    ' the hex's Location3 field; all others use the main Location
                                    ' field. An empty slot gets a new location. A filled slot is
                                    ' replaced only after confirmation, and the old location is
                                    ' removed first. EditorPlaceLocation returns -1 when the user
                                    ' rejects a prompt.
                                    If game.EditObj.PencilData1 > -1 Then
                                        If game.Data.LocTypeObj(game.EditObj.PencilData1).preferSlot = 3 Then
                                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Location3 = -1 Then
                                                Dim tempval2 As Integer = EditorPlaceLocation(3)

                                            Else
                                                Dim tempval2 As Integer = MsgBox("Replace existing location (slot3)?", MsgBoxStyle.YesNo, "Shadow Empire : Planetary Conquest")

                                                If tempval2 = MsgBoxResult.Yes Then
                                                    tempval2 = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Location3

                                                    game.Data.RemoveLoc((tempval2))
                                                    tempval2 = EditorPlaceLocation(3)

                                                End If

                                            End If

                                        Else
                                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Location = -1 Then
                                                Dim tempval2 As Integer = EditorPlaceLocation(-1)

                                            Else
                                                Dim tempval2 As Integer = MsgBox("Replace existing location (slot1)?", MsgBoxStyle.YesNo, "Shadow Empire : Planetary Conquest")

                                                If tempval2 = MsgBoxResult.Yes Then
                                                    tempval2 = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Location

                                                    game.Data.RemoveLoc((tempval2))
                                                    tempval2 = EditorPlaceLocation(-1)

                                                End If

                                            End If

                                        End If

                                    End If

                                ElseIf game.EditObj.PencilType = 5 Then

                                    ' River pencil in path mode. Rivers are stored per hex edge,
                                    ' six RiverType entries per hex, and every edge written also
                                    ' sets the matching entry on the neighbour across it (index +
                                    ' 3, wrapped). Walking from the clicked hex toward the anchor,
                                    ' each step looks at the current hex, the next hex and the one
                                    ' after it. It writes runs of consecutive edges on them.
                                    If game.EditObj.PencilMode2 = 1 Then
                                        Dim dist As Integer = game.HandyFunctionsObj.Distance(game.SelectX, game.SelectY, 0, game.EditObj.RightClickX, game.EditObj.RightCLickY, 0, 1200)
                                        Dim lnr As Integer = game.EditObj.PencilData1
                                        If dist < 100 Then
                                            game.HandyFunctionsObj.MakeMovePrediction2(0, 1, 0, dist * 80, game.EditObj.RightClickX, game.EditObj.RightCLickY, 0, False, False, False, False, False, True, True, False, False, False, False, 0, False, False, False, False, lnr, -1, -1, -1, 0, dist + 5)
                                            If game.EditObj.TempValue(0).Value(game.SelectX, game.SelectY) < 9999 Then
                                                Dim tempcoord2 As New Coordinate
                                                Dim tempcoord3, tempcoord4 As New Coordinate
                                                tempcoord2.x = game.SelectX
                                                tempcoord2.y = game.SelectY
                                                tempcoord2.onmap = True
                                                Dim tempf, tempf2, tempf3 As Integer
                                                Dim f, f2, f3 As Integer
                                                tempf = -1
                                                While tempcoord2.onmap
                                                    tempcoord3 = game.EditObj.TempCameFrom(0).Value(tempcoord2.x, tempcoord2.y)
                                                    If tempcoord3.onmap Then
                                                        tempcoord4 = game.EditObj.TempCameFrom(0).Value(tempcoord3.x, tempcoord3.y)
                                                        If tempcoord4.onmap Then

                                                            ' f is the current hex's edge toward the next hex (0
                                                            ' to 5), and f2 is the edge after it, wrapped; for
                                                            ' example, f 5 gives f2 0.
                                                            f = game.HandyFunctionsObj.HexFacing(tempcoord2.x, tempcoord2.y, 0, tempcoord3.x, tempcoord3.y, 0) - 1
                                                            f3 = f
                                                            f2 = f + 1
                                                            If f2 > 5 Then f2 = f2 - 6
                                                            ' hidingplace will hold the first river edge found
                                                            ' on the current hex, checking five edges upward
                                                            ' from f: f, f+1, up to f+4, wrapped.
                                                            Dim hidingplace As Integer = -1
                                                            Dim hidingplace2 As Integer = -1

                                                            ' get outgoing dir if outgoing from another river
                                                            For x2 = 1 To 5
                                                                If hidingplace = -1 And game.Data.MapObj(0).HexObj(tempcoord2.x, tempcoord2.y).RiverType(f3) > -1 Then hidingplace = f3

                                                                f3 += 1
                                                                If f3 > 5 Then f3 = 0
                                                            Next x2
                                                            ' When such an edge exists and is not f2, edges are
                                                            ' filled going downward from it until f2 has been
                                                            ' written. Example: f 2, f2 3 and a river at 5:
                                                            ' edges 4 and 3 are set where empty, along with
                                                            ' their opposite edges on the neighbours.
                                                            If hidingplace <> f2 AndAlso hidingplace <> -1 Then
                                                                'we approach the same hex1 via what was a river.! we want to extend this.
                                                                f3 = hidingplace

                                                                For x2 = 1 To 5
                                                                    f3 -= 1
                                                                    If f3 < 0 Then f3 = 5
                                                                    tempf3 = f3 + 3
                                                                    If tempf3 > 5 Then tempf3 -= 6
                                                                    If game.Data.MapObj(0).HexObj(tempcoord2.x, tempcoord2.y).RiverType(f3) = -1 Then
                                                                        game.Data.MapObj(0).HexObj(tempcoord2.x, tempcoord2.y).RiverType(f3) = lnr
                                                                        Dim tempcoord5 As Coordinate = game.HandyFunctionsObj.HexNeighbour(tempcoord2.x, tempcoord2.y, 0, f3 + 1)
                                                                        If tempcoord5.onmap Then
                                                                            game.Data.MapObj(0).HexObj(tempcoord5.x, tempcoord5.y).RiverType(tempf3) = lnr

                                                                        End If
                                                                    End If
                                                                    If f3 = f2 Then Exit For
                                                                Next x2
                                                            ElseIf hidingplace = -1 And tempcoord2.x = game.SelectX AndAlso tempcoord2.y = game.SelectY Then
                                                                ' On the first step, at the clicked hex, with no
                                                                ' river found, only edge f+1 is added, together with
                                                                ' its mirror on the neighbour. f is restored
                                                                ' afterwards because the next part of the step needs
                                                                ' the original facing.
                                                                Dim saveF As Integer = f
                                                                f += 1
                                                                If f > 5 Then f -= 6
                                                                'extend the river we have by one. So it will not start by the border of the previous hex but one later 
                                                                If game.Data.MapObj(0).HexObj(tempcoord2.x, tempcoord2.y).RiverType(f) = -1 Then
                                                                    game.Data.MapObj(0).HexObj(tempcoord2.x, tempcoord2.y).RiverType(f) = lnr
                                                                    Dim tempcoord5 As Coordinate = game.HandyFunctionsObj.HexNeighbour(tempcoord2.x, tempcoord2.y, 0, f + 1)
                                                                    If tempcoord5.onmap Then
                                                                        tempf3 = f + 3
                                                                        If tempf3 > 5 Then tempf3 -= 6
                                                                        game.Data.MapObj(0).HexObj(tempcoord5.x, tempcoord5.y).RiverType(tempf3) = lnr

                                                                    End If
                                                                End If
                                                                f = saveF

                                                            End If

                                                            ' get incoming dir

                                                            f3 = game.HandyFunctionsObj.HexFacing(tempcoord3.x, tempcoord3.y, 0, tempcoord4.x, tempcoord4.y, 0) - 1
                                                            ' tempf2 is the edge just after the next hex's
                                                            ' facing toward the hex after it. Starting from the
                                                            ' next hex's edge back toward the current hex (f +
                                                            ' 3) and stepping downward, edges are set until
                                                            ' tempf2 is reached, at most five of them. Example:
                                                            ' f 2 starts at 5; a facing of 0 toward the
                                                            ' following hex gives tempf2 1, so edges 4, 3, 2 and
                                                            ' 1 are written.
                                                            tempf2 = f3 + 1
                                                            If tempf2 > 5 Then tempf2 -= 6
                                                            f3 = f + 3
                                                            If f3 > 5 Then f3 -= 6
                                                            For x2 = 1 To 5
                                                                f3 -= 1
                                                                If f3 < 0 Then f3 = 5
                                                                tempf3 = f3 + 3
                                                                If tempf3 > 5 Then tempf3 -= 6
                                                                ' Edges that already hold this river type are left
                                                                ' as they are, but the downward walk goes on through
                                                                ' them.
                                                                If game.Data.MapObj(0).HexObj(tempcoord3.x, tempcoord3.y).RiverType(f3) <> lnr Then
                                                                    game.Data.MapObj(0).HexObj(tempcoord3.x, tempcoord3.y).RiverType(f3) = lnr
                                                                    Dim tempcoord5 As Coordinate = game.HandyFunctionsObj.HexNeighbour(tempcoord3.x, tempcoord3.y, 0, f3 + 1)
                                                                    tempf = f3
                                                                    If tempcoord5.onmap Then
                                                                        game.Data.MapObj(0).HexObj(tempcoord5.x, tempcoord5.y).RiverType(tempf3) = lnr

                                                                    End If
                                                                End If
                                                                If f3 = tempf2 Then Exit For
                                                            Next x2

                                                        Else
                                                            dist = dist
                                                            f3 = tempf2 - 1
                                                            If f3 < 0 Then f3 += 6
                                                            f += 3
                                                            If f > 5 Then f -= 6

                                                            ' Last pair of the path. Edges on the next hex are
                                                            ' set stepping downward, starting one below f + 3,
                                                            ' and the walk stops at the first edge that already
                                                            ' has a river. Unless HasHexRiverOrInteriorRiver
                                                            ' reported a river on that hex beforehand, at most
                                                            ' two edges are added.
                                                            Dim especialcase As Boolean = game.HandyFunctionsObj.HasHexRiverOrInteriorRiver(tempcoord3.x, tempcoord3.y, 0)


                                                            For x2 = 1 To 5
                                                                f -= 1
                                                                If f < 0 Then f += 6
                                                                If game.Data.MapObj(0).HexObj(tempcoord3.x, tempcoord3.y).RiverType(f) <> -1 Then Exit For
                                                                game.Data.MapObj(0).HexObj(tempcoord3.x, tempcoord3.y).RiverType(f) = lnr
                                                                Dim tempcoord5 As Coordinate = game.HandyFunctionsObj.HexNeighbour(tempcoord3.x, tempcoord3.y, 0, f + 1)
                                                                If tempcoord5.onmap Then
                                                                    tempf3 = f + 3
                                                                    If tempf3 > 5 Then tempf3 -= 6
                                                                    game.Data.MapObj(0).HexObj(tempcoord5.x, tempcoord5.y).RiverType(tempf3) = lnr

                                                                End If
                                                                If Not especialcase And x2 >= 2 Then Exit For
                                                            Next x2

                                                        End If


                                                    End If


                                                    tempcoord2 = tempcoord3
                                                End While
                                                ' After a successful walk, the overlay is cleared,
                                                ' the map is repainted and the clicked hex becomes
                                                ' the anchor. A click the path search did not reach
                                                ' leaves the anchor where it was.
                                                game.EditObj.TempCoordList = New CoordList()
                                                DoRefresh()
                                                game.EditObj.RightClickX = game.SelectX
                                                game.EditObj.RightCLickY = game.SelectY
                                            End If
                                        End If
                                    ElseIf game.EditObj.PencilMode2 < 1 Then

                                        ' Single river edge between the anchor and the clicked
                                        ' hex. Whether to set or clear is decided by the anchor's
                                        ' side: empty means set, otherwise clear. River types with
                                        ' drawInteriorOnly only change the anchor's edge, never
                                        ' the clicked hex's. Unlike the road pencil, the anchor
                                        ' moves only when HexFacing gave a facing.
                                        Dim f As Integer = game.HandyFunctionsObj.HexFacing(game.EditObj.RightClickX, game.EditObj.RightCLickY, game.EditObj.MapSelected, game.SelectX, game.SelectY, game.EditObj.MapSelected)
                                        Dim f2 As Integer = game.HandyFunctionsObj.HexFacing(game.SelectX, game.SelectY, game.EditObj.MapSelected, game.EditObj.RightClickX, game.EditObj.RightCLickY, game.EditObj.MapSelected)
                                        If f > -1 Then
                                            f -= 1
                                            f2 -= 1
                                            Dim especialcase As Boolean = False
                                            If game.Data.RiverTypeObj(game.EditObj.PencilData1).drawInteriorOnly Then
                                                especialcase = True
                                            End If

                                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.RightClickX, game.EditObj.RightCLickY).RiverType(f) = -1 Then
                                                game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.RightClickX, game.EditObj.RightCLickY).RiverType(f) = game.EditObj.PencilData1
                                                If Not especialcase Then game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).RiverType(f2) = game.EditObj.PencilData1

                                            Else
                                                If Not especialcase Then game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).RiverType(f2) = -1
                                                game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.RightClickX, game.EditObj.RightCLickY).RiverType(f) = -1

                                            End If
                                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).RiverType(f2) <> -1 Then
                                            End If
                                            game.EditObj.RightClickX = game.SelectX
                                            game.EditObj.RightCLickY = game.SelectY
                                        End If
                                    End If
                                ElseIf game.EditObj.PencilType = 6 Then
                                    ' Bridge pencil. Each side's Bridge flag is flipped on its
                                    ' own, so sides that differ stay different. When Product is 6,
                                    ' BridgeType follows the flag: PencilData1 where a bridge now
                                    ' exists and 0 where one was removed. The anchor moves only
                                    ' when HexFacing gave a facing.
                                    Dim f As Integer = game.HandyFunctionsObj.HexFacing(game.EditObj.RightClickX, game.EditObj.RightCLickY, game.EditObj.MapSelected, game.SelectX, game.SelectY, game.EditObj.MapSelected)
                                    Dim f2 As Integer = game.HandyFunctionsObj.HexFacing(game.SelectX, game.SelectY, game.EditObj.MapSelected, game.EditObj.RightClickX, game.EditObj.RightCLickY, game.EditObj.MapSelected)
                                    If f > -1 Then
                                        f -= 1
                                        f2 -= 1
                                        If Not game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.RightClickX, game.EditObj.RightCLickY).Bridge(f) Then
                                            game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.RightClickX, game.EditObj.RightCLickY).Bridge(f) = True
                                        Else
                                            game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.RightClickX, game.EditObj.RightCLickY).Bridge(f) = False
                                        End If
                                        If Not game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Bridge(f2) Then
                                            game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Bridge(f2) = True
                                        Else
                                            game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Bridge(f2) = False
                                        End If
                                        If game.Data.Product = 6 Then
                                            If Not game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.RightClickX, game.EditObj.RightCLickY).Bridge(f) Then
                                                game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.RightClickX, game.EditObj.RightCLickY).BridgeType(f) = 0
                                            Else
                                                game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.RightClickX, game.EditObj.RightCLickY).BridgeType(f) = game.EditObj.PencilData1
                                            End If
                                            If Not game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Bridge(f2) Then
                                                game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).BridgeType(f2) = 0
                                            Else
                                                game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).BridgeType(f2) = game.EditObj.PencilData1
                                            End If
                                        End If

                                        game.EditObj.RightClickX = game.SelectX
                                        game.EditObj.RightCLickY = game.SelectY
                                    End If
                                End If
                                ' Round 0 follow-up by order type. Order type 1 moves the order
                                ' unit straight to the clicked hex with EditorMovement, resets the
                                ' order and returns. The other listed types only queue refreshes
                                ' and go on to the partial repaint. Order types not listed queue
                                ' command (4,12) alone.
                                If game.EditObj.OrderType = 0 Then
                                    tempreturn.AddCommand(4, 18)
                                    tempreturn.AddCommand(4, 20)
                                    tempreturn.AddCommand(4, 44)

                                Else
                                    If game.EditObj.OrderType = 1 Then

                                        '                    (unit,ux,uy,umap,tx,ty,tmap)
                                        game.ProcessingObj.EditorMovement(game.EditObj.OrderUnit, game.Data.UnitObj(game.EditObj.OrderUnit).X, game.Data.UnitObj(game.EditObj.OrderUnit).Y, game.Data.UnitObj(game.EditObj.OrderUnit).Map, game.SelectX, game.SelectY, game.EditObj.MapSelected)
                                        game.EditObj.OrderType = 0
                                        If game.Data.RuleVar(839) = 0 Then 'edit comphase
                                            tempreturn.AddCommand(4, 18)
                                            tempreturn.AddCommand(4, 20)
                                            tempreturn.AddCommand(4, 12)
                                            tempreturn.AddCommand(4, 66)
                                            tempreturn.AddCommand(4, 44)
                                        Else
                                            tempreturn.AddCommand(4, 69)
                                            tempreturn.AddCommand(4, 12)
                                            tempreturn.AddCommand(4, 67)
                                            tempreturn.AddCommand(4, 68)
                                            tempreturn.AddCommand(4, 9)

                                        End If
                                        tempreturn.SetFlag(True)
                                        Return tempreturn
                                    Else
                                        If game.EditObj.OrderType = 3 Then

                                            tempreturn.AddCommand(4, 18)
                                            tempreturn.AddCommand(4, 20)
                                            tempreturn.AddCommand(4, 44)

                                        Else
                                            If game.EditObj.OrderType = 4 Then

                                                tempreturn.AddCommand(4, 18)
                                                tempreturn.AddCommand(4, 20)
                                                tempreturn.AddCommand(4, 44)

                                            Else
                                                If game.EditObj.OrderType = 5 Then
                                                    tempreturn.AddCommand(4, 18)
                                                    tempreturn.AddCommand(4, 20)
                                                    tempreturn.AddCommand(4, 44)
                                                Else
                                                    If game.EditObj.OrderType = 20 Then
                                                        tempreturn.AddCommand(4, 18)
                                                        tempreturn.AddCommand(4, 20)
                                                        tempreturn.AddCommand(4, 44)

                                                    Else
                                                        If game.EditObj.OrderType = 21 Then
                                                            tempreturn.AddCommand(4, 18)
                                                            tempreturn.AddCommand(4, 20)
                                                            tempreturn.AddCommand(4, 44)
                                                        Else
                                                            tempreturn.AddCommand(4, 12)
                                                        End If

                                                    End If

                                                End If

                                            End If

                                        End If


                                    End If

                                End If


                            End If
                            ' Past round 0, left clicks are routed by order type. Types 0 and 26
                            ' only queue refreshes, chosen by rule 839.
                            If game.Data.Round > 0 Then
                                If game.EditObj.OrderType = 0 Or game.EditObj.OrderType = 26 Then
                                    If game.Data.RuleVar(839) = 0 Then 'edit comphase
                                        tempreturn.AddCommand(4, 18)
                                        tempreturn.AddCommand(4, 20)
                                        tempreturn.AddCommand(4, 44)

                                    Else
                                        tempreturn.AddCommand(4, 69)
                                        tempreturn.AddCommand(4, 68)

                                    End If
                                Else
                                    If game.EditObj.OrderType = 43 Then
                                        ' Order type 43 acts only on a hex whose TempValue is
                                        ' exactly 0: it opens Form3 code 41, ends the order and
                                        ' returns. A click on any other hex goes on to the partial
                                        ' repaint.
                                        If game.EditObj.TempValue(0).Value(game.SelectX, game.SelectY) = 0 Then 'place this unit in this dir
                                            Dim tempform As New Form3(formref)
                                            tempform.Initialize(game.Data, 41, 0, 0, game)
                                            game.EditObj.OrderType = 0
                                            game.EditObj.TempCoordList = New CoordList()
                                            tempreturn.AddCommand(4, 12)
                                            tempreturn.AddCommand(4, 29)
                                            tempreturn.SetFlag(True)
                                            Return tempreturn

                                        End If
                                    Else

                                        ' Movement. Type 1 moves OrderUnit alone. Type 48 moves
                                        ' every non-predefined unit of the current regime that
                                        ' shares OrderUnit's historical unit. OrderUnit is
                                        ' overwritten with each unit in turn, so after the loop it
                                        ' names the last unit processed.
                                        If game.EditObj.OrderType = 1 Or game.EditObj.OrderType = 48 Then

                                            Dim tempsimplelist As New SimpleList
                                            'get list of units to include in the move
                                            If game.EditObj.OrderType = 1 Then
                                                tempsimplelist.Add(game.EditObj.OrderUnit)
                                            Else
                                                Dim tempInt2 As Integer = game.Data.UnitObj(game.EditObj.OrderUnit).Historical
                                                For x2 = 0 To game.Data.UnitCounter
                                                    If game.Data.UnitObj(x2).Historical = tempInt2 And game.Data.UnitObj(x2).Regime = game.Data.Turn And game.Data.UnitObj(x2).PreDef = -1 Then
                                                        tempsimplelist.Add(x2)
                                                    End If
                                                Next
                                            End If

                                            'for every unit in simple list
                                            For x1 = 0 To tempsimplelist.Counter
                                                game.EditObj.OrderUnit = tempsimplelist.Id(x1)

                                                If game.EditObj.OrderType = 48 Then
                                                    ' Type 48 recomputes the move prediction from each
                                                    ' unit's own position, because the TempValue reach
                                                    ' check below has to match the unit being moved.
                                                    game.HandyFunctionsObj.MakeMovePrediction(game.EditObj.OrderUnit, game.Data.UnitObj(game.EditObj.OrderUnit).X, game.Data.UnitObj(game.EditObj.OrderUnit).Y, game.Data.UnitObj(game.EditObj.OrderUnit).Map, True, False, False, False, False, 0, True, True, False, False, False, False, False, -1, False, False)
                                                End If
                                                ' Stacking limit. A move into a hex that is owned by
                                                ' the current regime or unowned, and whose
                                                ' UnitCounter is above 14, is refused with feedback.
                                                ' The previous selection is restored, so the
                                                ' selection does not jump to the refused hex.
                                                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitCounter > 14 And (game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime = game.Data.Turn Or game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime = -1) Then
                                                    game.EditObj.FeedBackString = "Already max ammount of 16 units in that hex."
                                                    If game.Data.RuleVar(839) = 0 Then
                                                        tempreturn.AddCommand(4, 29)
                                                        tempreturn.AddCommand(4, 66)
                                                    Else
                                                        tempreturn.AddCommand(4, 12)
                                                        tempreturn.AddCommand(4, 68)
                                                        tempreturn.AddCommand(4, 69)
                                                        tempreturn.AddCommand(4, 67)
                                                        tempreturn.AddCommand(4, 9)

                                                    End If
                                                    game.SelectX = tempsel
                                                    game.SelectY = tempsel2
                                                    Return tempreturn
                                                End If
                                                ' A type 1 move onto the unit's own hex is refused
                                                ' and returns with the selection restored. Type 48
                                                ' never takes this branch.
                                                If game.Data.UnitObj(game.EditObj.OrderUnit).X = game.SelectX AndAlso game.Data.UnitObj(game.EditObj.OrderUnit).Y = game.SelectY AndAlso game.Data.UnitObj(game.EditObj.OrderUnit).Map = game.EditObj.MapSelected AndAlso Not game.EditObj.OrderType = 48 Then
                                                    game.EditObj.FeedBackString = "Unit is already in this hex."
                                                    If game.Data.RuleVar(839) = 0 Then 'edit comphase
                                                        tempreturn.AddCommand(4, 29)
                                                        tempreturn.AddCommand(4, 66)
                                                    Else
                                                        tempreturn.AddCommand(4, 12)
                                                        tempreturn.AddCommand(4, 68)
                                                        tempreturn.AddCommand(4, 69)
                                                        tempreturn.AddCommand(4, 67)
                                                        tempreturn.AddCommand(4, 9)

                                                    End If
                                                    game.SelectX = tempsel
                                                    game.SelectY = tempsel2
                                                    If game.EditObj.OrderType = 1 Then Return tempreturn

                                                ElseIf game.EditObj.TempValue(game.EditObj.MapSelected).Value(game.SelectX, game.SelectY) < 9999 Then
                                                    ' The hex is reachable, that is, its TempValue is
                                                    ' below 9999. For units with air or naval
                                                    ' sub-formations, entering a location whose
                                                    ' StructuralPts are below its type's maximum asks
                                                    ' for confirmation, once, for the first unit.
                                                    ' Answering No jumps to end1, which drops the whole
                                                    ' group move and goes on with the sub-part scan.
                                                    If game.HandyFunctionsObj.HasUnitAirSF(game.EditObj.OrderUnit) Or game.HandyFunctionsObj.HasUnitNavySF(game.EditObj.OrderUnit) Then
                                                        If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Location > -1 AndAlso x1 = 0 AndAlso game.Data.LocObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Location).StructuralPts < game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Location).Type).StructuralPts Then
                                                            If MsgBox("Are you sure you want to move into a damaged location?", MsgBoxStyle.YesNo, "Shadow Empire : Planetary Conquest") = MsgBoxResult.No Then GoTo end1
                                                        End If

                                                    End If
                                                    ' These fields are reset before ExecuteMovement.
                                                    ' Afterwards, a DoCardSlot above -1 can only mean
                                                    ' that this move set up a card to play.
                                                    game.EditObj.DoCardSlot = -1
                                                    game.EditObj.AreaX = -1
                                                    game.EditObj.AreaY = -1
                                                    game.EditObj.AreaMap = -1
                                                    Dim tempor As OrderResult = game.ProcessingObj.ExecuteMovement(game.EditObj.OrderUnit, game.Data.UnitObj(game.EditObj.OrderUnit).X, game.Data.UnitObj(game.EditObj.OrderUnit).Y, game.Data.UnitObj(game.EditObj.OrderUnit).Map, game.SelectX, game.SelectY, game.EditObj.MapSelected, False, False)
                                                    ' Sound plays only for the first unit of a group.
                                                    ' When the lowest-speed sub-formation has MoveType
                                                    ' -1, its type's MoveWAV plays. Otherwise the file
                                                    ' named in TempString(900 + MoveType) plays; for
                                                    ' example, MoveType 2 reads entry 902. Empty names
                                                    ' play nothing.
                                                    Dim tempval2 As Integer = game.HandyFunctionsObj.GetLowestSpeed(game.EditObj.OrderUnit)
                                                    Dim tempval3 As Integer = game.HandyFunctionsObj.GetLowestSpeed(game.EditObj.OrderUnit, -1, True)

                                                    If (tempval2 > -1 And x1 = 0) Then
                                                        If game.Data.SFObj(tempval3).MoveType = -1 Then
                                                            If Len(game.Data.SFTypeObj(tempval2).MoveWAV) > 0 Then
                                                                PlayAWave(game.AppPath & "sound/" & game.Data.SFTypeObj(tempval2).MoveWAV, game.EditObj)
                                                            End If
                                                        Else
                                                            If Len(game.Data.TempString(900 + game.Data.SFObj(tempval3).MoveType)) > 0 Then
                                                                PlayAWave(game.AppPath & "sound/" & game.Data.TempString(900 + game.Data.SFObj(tempval3).MoveType), game.EditObj)
                                                            End If
                                                        End If

                                                    End If

                                                    ' No battle, so the move is done. Type 48 stays
                                                    ' active so the loop goes on with the next unit,
                                                    ' while type 1 ends. The moved unit becomes
                                                    ' selected, and on success its path from the result
                                                    ' becomes the overlay list.
                                                    If tempor.BattleUnit = -1 Then
                                                        If game.EditObj.OrderType <> 48 Then game.EditObj.OrderType = 0
                                                        game.EditObj.UnitSelected = game.EditObj.OrderUnit
                                                        If tempor.OK Then
                                                            game.EditObj.TempCoordList = tempor.CList
                                                        End If
                                                        If game.Data.RuleVar(839) = 0 Then
                                                            tempreturn.AddCommand(4, 44)
                                                            tempreturn.AddCommand(4, 20)
                                                            tempreturn.AddCommand(4, 18)
                                                            tempreturn.AddCommand(4, 12)
                                                            tempreturn.AddCommand(4, 29)
                                                            tempreturn.AddCommand(4, 66)
                                                        Else
                                                            tempreturn.AddCommand(4, 12)
                                                            tempreturn.AddCommand(4, 68)
                                                            tempreturn.AddCommand(4, 69)
                                                            tempreturn.AddCommand(4, 67)
                                                            tempreturn.AddCommand(4, 9)

                                                        End If
                                                        tempreturn.SetFlag(True)
                                                        ' With the supply layer on, the overlay is emptied
                                                        ' and the supply layer is rebuilt for the moved
                                                        ' unit.
                                                        If game.EditObj.LayerSupplyOn Then
                                                            game.EditObj.TempCoordList = New CoordList()
                                                            game.HandyFunctionsObj.MakeSupplyLayer(game.EditObj.OrderUnit)
                                                        End If
                                                        ' The move triggered a card. A card with an area
                                                        ' slot opens popup 1 with the card's area slot and
                                                        ' value; a card that needs a unit selection opens
                                                        ' popup 3. Both run PlayCardPreEvent first, end the
                                                        ' order and return. Other cards are played at once.
                                                        If game.EditObj.DoCardSlot > -1 Then
                                                            If game.Data.ActionCardObj(game.EditObj.DoCardSlot).AreaSlot > -1 Then
                                                                game.ProcessingObj.PlayCardPreEvent(game.EditObj.DoCardSlot)
                                                                game.EditObj.AreaSlot = game.Data.ActionCardObj(game.EditObj.DoCardSlot).AreaSlot
                                                                game.EditObj.AreaValue = game.Data.ActionCardObj(game.EditObj.DoCardSlot).AreaValue
                                                                game.EditObj.PopupValue = 1

                                                                tempreturn.AddCommand(5, 10)
                                                                game.EditObj.MyDelegate = New EditClass.AfterPopUpRefresh(AddressOf PopUpRefresh)
                                                                tempreturn.SetFlag(True)
                                                                game.EditObj.OrderType = 0
                                                                Return tempreturn
                                                            ElseIf game.Data.ActionCardObj(game.EditObj.DoCardSlot).UnitSelect Then
                                                                game.ProcessingObj.PlayCardPreEvent(game.EditObj.DoCardSlot)
                                                                game.EditObj.PopupValue = 3
                                                                tempreturn.AddCommand(5, 10)
                                                                game.EditObj.MyDelegate = New EditClass.AfterPopUpRefresh(AddressOf PopUpRefresh)
                                                                tempreturn.SetFlag(True)
                                                                game.EditObj.OrderType = 0
                                                                Return tempreturn

                                                            Else

                                                                ' MessCounter is saved so that messages added by
                                                                ' PlayCard can be detected afterwards.
                                                                tempval2 = game.Data.RegimeObj(game.Data.Turn).MessCounter
                                                                game.ProcessingObj.PlayCard((game.EditObj.DoCardSlot))
                                                                ' If the card asked for a game load, the form
                                                                ' reference is held across LoadGameNow and put back
                                                                ' afterwards. The cursor shows waiting during the
                                                                ' load, and command (3,4) is returned.
                                                                If Len(game.Data.LoadGame) > 0 Then
                                                                    game.FormRef.Cursor = Cursors.WaitCursor
                                                                    Dim tempform As Form = game.FormRef
                                                                    game.HandyFunctionsObj.LoadGameNow()
                                                                    game.FormRef = tempform
                                                                    game.FormRef.Cursor = Cursors.Default
                                                                    tempreturn.AddCommand(3, 4)
                                                                    game.EditObj.OrderType = 0
                                                                    Return tempreturn


                                                                End If

                                                                ' After the card, every location whose hex on the
                                                                ' selected map belongs to the current regime has its
                                                                ' four production slots checked. Any item that
                                                                ' CanProduceItem now rejects is removed, and that
                                                                ' slot's remainder and percent are set to 0.
                                                                tempval3 = 0
                                                                For tempval4 = 0 To game.Data.LocCounter
                                                                    If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.Data.LocObj(tempval4).X, game.Data.LocObj(tempval4).Y).Regime = game.Data.Turn Then


                                                                        For tempval5 = 0 To 3
                                                                            If game.Data.LocObj(tempval4).Production(tempval5) > -1 Then

                                                                                If Not game.HandyFunctionsObj.CanProduceItem(tempval4, game.Data.Turn, (game.Data.LocObj(tempval4).Production(tempval5))).result Then
                                                                                    tempval3 += 1
                                                                                    game.Data.LocObj(tempval4).Production(tempval5) = -1
                                                                                    game.Data.LocObj(tempval4).ProdPointRemainder(tempval5) = 0
                                                                                    game.Data.LocObj(tempval4).ProdPercent(tempval5) = 0
                                                                                End If
                                                                            End If

                                                                        Next tempval5


                                                                    End If

                                                                Next tempval4
                                                                ' New messages appeared, so popup 0 opens with
                                                                ' FromMessage set to the latest message index.
                                                                If game.Data.RegimeObj(game.Data.Turn).MessCounter > tempval2 Then
                                                                    game.EditObj.PopupValue = 0
                                                                    game.EditObj.FromMessage = game.Data.RegimeObj(game.Data.Turn).MessCounter

                                                                    tempreturn.AddCommand(5, 10)
                                                                    game.EditObj.MyDelegate = New EditClass.AfterPopUpRefresh(AddressOf PopUpRefresh)
                                                                    tempreturn.SetFlag(True)
                                                                    Return tempreturn
                                                                End If
                                                            End If



                                                        End If

                                                    Else
                                                        ' The movement ran into a battle. A combat is
                                                        ' started at the battle hex with the result's
                                                        ' BattleUnit as the only unit in the list, and the
                                                        ' card slot is dropped. The follow-up is the same as
                                                        ' when the timer ends a battle animation.
                                                        game.TempCombat = New CombatClass(game, False)


                                                        Dim tempCoord As New Coordinate()


                                                        tempCoord.x = tempor.BattleX
                                                        tempCoord.y = tempor.BattleY
                                                        tempCoord.map = tempor.BattleMap
                                                        game.EditObj.TempUnitList = New UnitList()
                                                        game.EditObj.TempUnitList.add(tempor.BattleUnit, -1, -1, -1)
                                                        game.EditObj.DoCardSlot = -1
                                                        tempor = game.TempCombat.Init(tempCoord, 1, game.EditObj.TempUnitList, game.EditObj.OrderType(), False, False, False)
                                                        If tempor.OK Then
                                                            If game.Data.RuleVar(839) = 1 Then
                                                                game.EditObj.PopupValue = 7

                                                                tempreturn.AddCommand(5, 10)
                                                                game.EditObj.MyDelegate = New EditClass.AfterPopUpRefresh(AddressOf PopUpRefresh)
                                                                tempreturn.SetFlag(True)
                                                                Return tempreturn
                                                            End If

                                                            tempreturn.AddCommand(3, 5)
                                                            tempreturn.SetFlag(True)
                                                            Return tempreturn


                                                        Else
                                                            ' Combat setup failed, so only refreshes are queued,
                                                            ' and the method returns flagged.
                                                            If game.Data.RuleVar(839) = 0 Then
                                                                tempreturn.AddCommand(4, 44)
                                                                tempreturn.AddCommand(4, 20)
                                                                tempreturn.AddCommand(4, 18)
                                                                tempreturn.AddCommand(4, 12)
                                                                tempreturn.AddCommand(4, 29)
                                                                tempreturn.AddCommand(4, 66)

                                                            Else
                                                                tempreturn.AddCommand(4, 68)
                                                                tempreturn.AddCommand(4, 69)
                                                                tempreturn.AddCommand(4, 12)
                                                                tempreturn.AddCommand(4, 67)
                                                                tempreturn.AddCommand(4, 9)
                                                            End If
                                                            tempreturn.SetFlag(True)
                                                            Return tempreturn


                                                        End If
                                                    End If

                                                Else
                                                    ' Unreachable hex. The feedback text is set only
                                                    ' when rule 839 is 0, and the move is dropped for
                                                    ' all remaining units.
                                                    If game.Data.RuleVar(839) = 0 Then 'edit comphase
                                                        game.EditObj.FeedBackString = "Cannot reach that hex"
                                                        tempreturn.AddCommand(4, 29)
                                                        tempreturn.AddCommand(4, 12)
                                                    Else
                                                        tempreturn.AddCommand(4, 12)
                                                        tempreturn.AddCommand(4, 67)
                                                        tempreturn.AddCommand(4, 68)
                                                        tempreturn.AddCommand(4, 9)
                                                    End If
                                                    tempreturn.SetFlag(True)
                                                    Return tempreturn
                                                End If
                                            Next x1

                                            ' Reached when every unit moved without a battle, a
                                            ' card or a refusal; for type 1 that is a single move.
                                            ' The order ends, and the result still carries the
                                            ' flag and the commands queued by the last move.
                                            game.EditObj.OrderType = 0
                                            Return tempreturn
                                        Else
                                            ' Road order. Sub type 1 adds the hex to the overlay
                                            ' list when CanAddRoadToHex accepts it, given the
                                            ' hexes already chosen. Sub types 2 to 5 only queue
                                            ' command (4,40).
                                            If game.EditObj.OrderType = 25 Then
                                                If game.EditObj.OrderSubType = 1 AndAlso game.HandyFunctionsObj.CanAddRoadToHex(game.SelectX, game.SelectY, game.EditObj.MapSelected, game.EditObj.OrderUnit, game.EditObj.TempCoordList) Then
                                                    game.EditObj.TempCoordList.AddCoord(game.SelectX, game.SelectY, game.EditObj.MapSelected)
                                                    tempreturn.AddCommand(4, 40)
                                                    tempreturn.AddCommand(4, 12)
                                                    tempreturn.AddCommand(4, 66)
                                                End If
                                                If game.EditObj.OrderSubType = 2 Then
                                                    tempreturn.AddCommand(4, 40)
                                                End If
                                                If game.EditObj.OrderSubType = 3 Then
                                                    tempreturn.AddCommand(4, 40)
                                                End If
                                                If game.EditObj.OrderSubType = 4 Then
                                                    tempreturn.AddCommand(4, 40)
                                                End If
                                                If game.EditObj.OrderSubType = 5 Then
                                                    tempreturn.AddCommand(4, 40)
                                                End If
                                            Else
                                                ' Order types 2, 12, 11, 13, 14, 35, 36, 33, 40, 15
                                                ' and 3 all queue one of the same two refresh sets,
                                                ' chosen by rule 839, and then reach the partial
                                                ' repaint. Type 40 queues (4,20) a second time when
                                                ' the rule is 0.
                                                If game.EditObj.OrderType = 2 Then
                                                    If game.Data.RuleVar(839) = 0 Then
                                                        tempreturn.AddCommand(4, 44)
                                                        tempreturn.AddCommand(4, 20)
                                                        tempreturn.AddCommand(4, 18)
                                                        tempreturn.AddCommand(4, 66)
                                                    Else
                                                        tempreturn.AddCommand(4, 68)
                                                        tempreturn.AddCommand(4, 69)
                                                        tempreturn.AddCommand(4, 67)
                                                        tempreturn.AddCommand(4, 9)

                                                    End If
                                                Else
                                                    If game.EditObj.OrderType = 12 Then
                                                        If game.Data.RuleVar(839) = 0 Then
                                                            tempreturn.AddCommand(4, 44)
                                                            tempreturn.AddCommand(4, 20)
                                                            tempreturn.AddCommand(4, 18)
                                                            tempreturn.AddCommand(4, 66)
                                                        Else
                                                            tempreturn.AddCommand(4, 68)
                                                            tempreturn.AddCommand(4, 69)
                                                            tempreturn.AddCommand(4, 67)
                                                            tempreturn.AddCommand(4, 9)

                                                        End If
                                                    Else
                                                        If game.EditObj.OrderType = 11 Then
                                                            If game.Data.RuleVar(839) = 0 Then
                                                                tempreturn.AddCommand(4, 44)
                                                                tempreturn.AddCommand(4, 20)
                                                                tempreturn.AddCommand(4, 18)
                                                                tempreturn.AddCommand(4, 66)
                                                            Else
                                                                tempreturn.AddCommand(4, 68)
                                                                tempreturn.AddCommand(4, 69)
                                                                tempreturn.AddCommand(4, 67)
                                                                tempreturn.AddCommand(4, 9)

                                                            End If
                                                        Else
                                                            If game.EditObj.OrderType = 13 Then
                                                                If game.Data.RuleVar(839) = 0 Then
                                                                    tempreturn.AddCommand(4, 44)
                                                                    tempreturn.AddCommand(4, 20)
                                                                    tempreturn.AddCommand(4, 18)
                                                                    tempreturn.AddCommand(4, 66)
                                                                Else
                                                                    tempreturn.AddCommand(4, 68)
                                                                    tempreturn.AddCommand(4, 69)
                                                                    tempreturn.AddCommand(4, 67)
                                                                    tempreturn.AddCommand(4, 9)

                                                                End If
                                                            Else
                                                                If game.EditObj.OrderType = 14 Then
                                                                    If game.Data.RuleVar(839) = 0 Then
                                                                        tempreturn.AddCommand(4, 44)
                                                                        tempreturn.AddCommand(4, 20)
                                                                        tempreturn.AddCommand(4, 18)
                                                                        tempreturn.AddCommand(4, 66)
                                                                    Else
                                                                        tempreturn.AddCommand(4, 68)
                                                                        tempreturn.AddCommand(4, 69)
                                                                        tempreturn.AddCommand(4, 67)
                                                                        tempreturn.AddCommand(4, 9)

                                                                    End If
                                                                Else
                                                                    If game.EditObj.OrderType = 35 Then
                                                                        If game.Data.RuleVar(839) = 0 Then
                                                                            tempreturn.AddCommand(4, 44)
                                                                            tempreturn.AddCommand(4, 20)
                                                                            tempreturn.AddCommand(4, 18)
                                                                            tempreturn.AddCommand(4, 66)
                                                                        Else
                                                                            tempreturn.AddCommand(4, 68)
                                                                            tempreturn.AddCommand(4, 69)
                                                                            tempreturn.AddCommand(4, 67)
                                                                            tempreturn.AddCommand(4, 9)

                                                                        End If
                                                                    Else
                                                                        If game.EditObj.OrderType = 36 Then
                                                                            If game.Data.RuleVar(839) = 0 Then
                                                                                tempreturn.AddCommand(4, 44)
                                                                                tempreturn.AddCommand(4, 20)
                                                                                tempreturn.AddCommand(4, 18)
                                                                                tempreturn.AddCommand(4, 66)
                                                                            Else
                                                                                tempreturn.AddCommand(4, 68)
                                                                                tempreturn.AddCommand(4, 69)
                                                                                tempreturn.AddCommand(4, 67)
                                                                                tempreturn.AddCommand(4, 9)

                                                                            End If
                                                                        Else
                                                                            If game.EditObj.OrderType = 33 Then
                                                                                If game.Data.RuleVar(839) = 0 Then
                                                                                    tempreturn.AddCommand(4, 44)
                                                                                    tempreturn.AddCommand(4, 20)
                                                                                    tempreturn.AddCommand(4, 18)
                                                                                    tempreturn.AddCommand(4, 66)
                                                                                Else
                                                                                    tempreturn.AddCommand(4, 68)
                                                                                    tempreturn.AddCommand(4, 69)
                                                                                    tempreturn.AddCommand(4, 67)
                                                                                    tempreturn.AddCommand(4, 9)

                                                                                End If
                                                                            Else
                                                                                If game.EditObj.OrderType = 40 Then
                                                                                    If game.Data.RuleVar(839) = 0 Then
                                                                                        tempreturn.AddCommand(4, 44)
                                                                                        tempreturn.AddCommand(4, 20)
                                                                                        tempreturn.AddCommand(4, 18)
                                                                                        tempreturn.AddCommand(4, 66)
                                                                                        tempreturn.AddCommand(4, 20)
                                                                                    Else
                                                                                        tempreturn.AddCommand(4, 68)
                                                                                        tempreturn.AddCommand(4, 69)
                                                                                        tempreturn.AddCommand(4, 67)
                                                                                        tempreturn.AddCommand(4, 9)

                                                                                    End If
                                                                                Else
                                                                                    If game.EditObj.OrderType = 15 Then
                                                                                        If game.Data.RuleVar(839) = 0 Then
                                                                                            tempreturn.AddCommand(4, 44)
                                                                                            tempreturn.AddCommand(4, 20)
                                                                                            tempreturn.AddCommand(4, 18)
                                                                                            tempreturn.AddCommand(4, 66)
                                                                                        Else
                                                                                            tempreturn.AddCommand(4, 68)
                                                                                            tempreturn.AddCommand(4, 69)
                                                                                            tempreturn.AddCommand(4, 67)
                                                                                            tempreturn.AddCommand(4, 9)

                                                                                        End If
                                                                                    Else
                                                                                        If game.EditObj.OrderType = 3 Then
                                                                                            If game.Data.RuleVar(839) = 0 Then
                                                                                                tempreturn.AddCommand(4, 44)
                                                                                                tempreturn.AddCommand(4, 20)
                                                                                                tempreturn.AddCommand(4, 18)
                                                                                                tempreturn.AddCommand(4, 66)
                                                                                            Else
                                                                                                tempreturn.AddCommand(4, 68)
                                                                                                tempreturn.AddCommand(4, 69)
                                                                                                tempreturn.AddCommand(4, 67)
                                                                                                tempreturn.AddCommand(4, 9)

                                                                                            End If

                                                                                        Else
                                                                                            ' A left click with order type 9 picks a target the
                                                                                            ' way the right click does. With rule 528 at 1, it
                                                                                            ' also accepts units of a regime whose RegimeRel
                                                                                            ' from the current regime is 2.
                                                                                            If game.EditObj.OrderType = 9 Then
                                                                                                If game.EditObj.UnitSelected > -1 Then
                                                                                                    If game.EditObj.OrderTarget <> game.EditObj.UnitSelected Then
                                                                                                        If game.EditObj.UnitSelected <> game.EditObj.OrderUnit AndAlso game.Data.Round > 0 And (game.Data.UnitObj(game.EditObj.UnitSelected).Regime = game.Data.Turn Or (game.Data.RuleVar(528) = 1 And game.Data.RegimeObj(game.Data.Turn).RegimeRel(game.Data.UnitObj(game.EditObj.UnitSelected).Regime) = 2)) Then
                                                                                                            game.EditObj.OrderTarget = game.EditObj.UnitSelected
                                                                                                            tempreturn.AddCommand(4, 30)
                                                                                                        End If

                                                                                                    End If

                                                                                                End If
                                                                                                If game.Data.RuleVar(839) = 0 Then
                                                                                                    tempreturn.AddCommand(4, 44)
                                                                                                    tempreturn.AddCommand(4, 20)
                                                                                                    tempreturn.AddCommand(4, 18)
                                                                                                    tempreturn.AddCommand(4, 66)
                                                                                                Else
                                                                                                    tempreturn.AddCommand(4, 68)
                                                                                                    tempreturn.AddCommand(4, 69)
                                                                                                    tempreturn.AddCommand(4, 67)
                                                                                                    tempreturn.AddCommand(4, 9)

                                                                                                End If
                                                                                            Else
                                                                                                If game.EditObj.OrderType = 6 Then
                                                                                                    ' Order type 6. Clicking a location that can produce
                                                                                                    ' (MaxProd above 0) and is owned by the current
                                                                                                    ' regime makes it OrderLoc, unless InsideSlotty is
                                                                                                    ' set. Command (4,18) is added only while ProdFlap
                                                                                                    ' is false.
                                                                                                    If game.SelectX > -1 And game.SelectY > -1 Then
                                                                                                        If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Location > -1 AndAlso Not game.EditObj.InsideSlotty AndAlso (game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime = game.Data.Turn Or game.Data.Round = 0) AndAlso game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Location).Type).MaxProd > 0 Then
                                                                                                            'change menu options?
                                                                                                            game.EditObj.OrderLoc = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Location
                                                                                                            tempreturn.AddCommand(4, 44)
                                                                                                            tempreturn.AddCommand(4, 25)
                                                                                                            If Not game.EditObj.ProdFlap Then
                                                                                                                tempreturn.AddCommand(4, 18)
                                                                                                            End If

                                                                                                        End If

                                                                                                    End If

                                                                                                Else
                                                                                                    If game.EditObj.OrderType = 45 Then
                                                                                                        ' Order type 45: when the unit selected by the click
                                                                                                        ' is an HQ, it becomes OrderUnit.
                                                                                                        If game.EditObj.UnitSelected > -1 Then
                                                                                                            If game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ Then
                                                                                                                game.EditObj.OrderUnit = game.EditObj.UnitSelected
                                                                                                                tempreturn.AddCommand(4, 44)
                                                                                                                tempreturn.AddCommand(4, 61)
                                                                                                                tempreturn.AddCommand(4, 18)
                                                                                                            End If

                                                                                                        End If
                                                                                                    Else
                                                                                                        If (game.EditObj.OrderType = 18 Or game.EditObj.OrderType = 49) Then

                                                                                                            ' Order types 18 and 49. With both an order unit and
                                                                                                            ' a target set, the clicked hex becomes the target
                                                                                                            ' hex and command (4,35) follows; otherwise only
                                                                                                            ' refreshes are queued.
                                                                                                            If game.EditObj.OrderUnit > -1 And game.EditObj.OrderTarget > -1 Then
                                                                                                                game.EditObj.TargetX = game.SelectX
                                                                                                                game.EditObj.TargetY = game.SelectY
                                                                                                                tempreturn.AddCommand(4, 35)

                                                                                                            Else
                                                                                                                tempreturn.AddCommand(4, 44)
                                                                                                                tempreturn.AddCommand(4, 20)
                                                                                                                tempreturn.AddCommand(4, 18)
                                                                                                                tempreturn.AddCommand(4, 66)

                                                                                                            End If

                                                                                                        Else
                                                                                                            ' The remaining order types 34, 19, 42, 20, 21, 4
                                                                                                            ' and 5 only queue refreshes. Type 5 queues two
                                                                                                            ' commands, and any order type not listed queues
                                                                                                            ' none here.
                                                                                                            If game.EditObj.OrderType = 34 Then
                                                                                                                tempreturn.AddCommand(4, 44)
                                                                                                                tempreturn.AddCommand(4, 20)
                                                                                                                tempreturn.AddCommand(4, 66)
                                                                                                            Else
                                                                                                                If game.EditObj.OrderType = 19 Or game.EditObj.OrderType = 42 Then

                                                                                                                    tempreturn.AddCommand(4, 44)
                                                                                                                    tempreturn.AddCommand(4, 20)
                                                                                                                    tempreturn.AddCommand(4, 18)
                                                                                                                    tempreturn.AddCommand(4, 66)

                                                                                                                Else
                                                                                                                    If game.EditObj.OrderType = 20 Then

                                                                                                                        tempreturn.AddCommand(4, 44)
                                                                                                                        tempreturn.AddCommand(4, 20)
                                                                                                                        tempreturn.AddCommand(4, 18)
                                                                                                                        tempreturn.AddCommand(4, 66)

                                                                                                                    Else
                                                                                                                        If game.EditObj.OrderType = 21 Then

                                                                                                                            tempreturn.AddCommand(4, 44)
                                                                                                                            tempreturn.AddCommand(4, 20)
                                                                                                                            tempreturn.AddCommand(4, 18)
                                                                                                                            tempreturn.AddCommand(4, 66)

                                                                                                                        Else
                                                                                                                            If game.EditObj.OrderType = 4 Then

                                                                                                                                tempreturn.AddCommand(4, 44)
                                                                                                                                tempreturn.AddCommand(4, 20)
                                                                                                                                tempreturn.AddCommand(4, 18)
                                                                                                                                tempreturn.AddCommand(4, 66)

                                                                                                                            Else
                                                                                                                                If game.EditObj.OrderType = 5 Then
                                                                                                                                    tempreturn.AddCommand(4, 44)
                                                                                                                                    tempreturn.AddCommand(4, 20)

                                                                                                                                End If

                                                                                                                            End If
                                                                                                                        End If
                                                                                                                    End If
                                                                                                                End If

                                                                                                            End If

                                                                                                        End If


                                                                                                    End If

                                                                                                End If

                                                                                            End If

                                                                                        End If

                                                                                    End If

                                                                                End If

                                                                            End If

                                                                        End If

                                                                    End If

                                                                End If

                                                            End If

                                                        End If

                                                    End If

                                                End If

                                            End If

                                        End If

                                    End If

                                End If

                            End If


                        ElseIf game.EditObj.LayerSupplyOn Then
                            ' Clicks other than left with the supply layer on toggle the supply
                            ' path as in the right-click branch, but without emptying the overlay
                            ' list. A right click reaches this point only in round 0.
                            If Not (game.EditObj.RightClickX = game.SelectX And game.EditObj.RightCLickY = game.SelectY And game.EditObj.RightClickMap = game.EditObj.MapSelected) Then

                                game.EditObj.SupplyPath = New CoordList()
                                game.EditObj.RightClickX = game.SelectX
                                game.EditObj.RightCLickY = game.SelectY
                                game.EditObj.RightClickMap = game.EditObj.MapSelected
                                Dim tempX, tempY, tempMap As Integer
                                tempX = game.EditObj.RightClickX
                                tempY = game.EditObj.RightCLickY
                                tempMap = game.EditObj.RightClickMap
                                While game.EditObj.TempSupCameFrom(tempMap).Value(tempX, tempY).onmap
                                    game.EditObj.SupplyPath.AddCoord(tempX, tempY, tempMap)
                                    Dim tempx2, tempy2, tempmap2 As Integer
                                    tempx2 = game.EditObj.TempSupCameFrom(tempMap).Value(tempX, tempY).x
                                    tempy2 = game.EditObj.TempSupCameFrom(tempMap).Value(tempX, tempY).y
                                    tempmap2 = game.EditObj.TempSupCameFrom(tempMap).Value(tempX, tempY).map
                                    tempX = tempx2
                                    tempY = tempy2
                                    tempMap = tempmap2

                                End While

                            Else
                                game.EditObj.RightClickX = -1
                                game.EditObj.RightCLickY = -1
                                game.EditObj.SupplyPath = Nothing

                            End If
                            tempreturn.AddCommand(4, 18)
                            tempreturn.AddCommand(4, 20)
                            tempreturn.AddCommand(4, 44)
                            tempreturn.AddCommand(4, 12)


                        Else
                            ' Other non-left clicks queue refreshes only for order types 0 and 26,
                            ' and only when rule 839 is 0.
                            If game.EditObj.OrderType = 0 Or game.EditObj.OrderType = 26 Then
                                If game.Data.RuleVar(839) = 0 Then
                                    tempreturn.AddCommand(4, 18)
                                    tempreturn.AddCommand(4, 20)
                                    tempreturn.AddCommand(4, 44)
                                End If

                            End If

                        End If
                        ' Partial repaint, unless a permanent overlay is in use in round 0. The
                        ' old hex and the new hex are repainted. In round 0 the six neighbours of
                        ' the new hex, looked up on map 0, are repainted as well, and the
                        ' landscape pencil adds a second neighbour pass through
                        ' HexNeighbourSameMap.
                        If Not game.Data.PermanentOverlayUse Or (game.Data.PermanentOverlayUse And game.Data.Round > 0) Then


                            SubPartList(tempcounter).PaintCoordinate(, tempsel, tempsel2, tempsel4)
                            If game.Data.Round = 0 Then
                                SubPartList(tempcounter).PaintCoordinate(, game.SelectX, game.SelectY, game.EditObj.MapSelected)
                                For hh As Integer = 1 To 6
                                    Dim newhex As Coordinate = game.HandyFunctionsObj.HexNeighbour(game.SelectX, game.SelectY, 0, hh)
                                    If newhex.onmap Then SubPartList(tempcounter).PaintCoordinate(, newhex.x, newhex.y, game.EditObj.MapSelected)

                                Next hh
                            Else
                                SubPartList(tempcounter).PaintCoordinate(, game.SelectX, game.SelectY, game.EditObj.MapSelected)
                            End If

                            If game.Data.Round = 0 And game.EditObj.PencilType = 1 Then
                                For hh As Integer = 1 To 6
                                    Dim newhex As Coordinate = game.HandyFunctionsObj.HexNeighbourSameMap(game.SelectX, game.SelectY, game.EditObj.MapSelected, hh)
                                    If newhex.onmap Then SubPartList(tempcounter).PaintCoordinate(, newhex.x, newhex.y, newhex.map)

                                Next hh
                            End If
                        Else
                            ' With a permanent overlay in round 0, the overlay list is emptied,
                            ' the whole map is repainted and SubPartFlag marks the part.
                            game.EditObj.TempCoordList = New CoordList()
                            SubPartList(tempcounter).Paint()
                            SubPartFlag(tempcounter) = True

                        End If

                        ' Every click that reaches the map and has not returned earlier ends
                        ' flagged, with the final refresh chosen by rule 839.
                        tempreturn.SetFlag(True)
                        If game.Data.RuleVar(839) = 0 Then
                            tempreturn.AddCommand(4, 66)
                        Else
                            tempreturn.AddCommand(4, 67)
                            tempreturn.AddCommand(4, 9)

                        End If
                        Return tempreturn

                End Select

            End If
' Target of the GoTo from the damaged-location question. The scan then continues with the next
' sub-part.
end1:
        Next tempcounter

        ' No sub-part was hit, or the map part was hit outside the map, so the result is
        ' unflagged.
        tempreturn.SetFlag(False)
        Return tempreturn
    End Function
    ''' <summary>
    ''' Builds the hover text CurrentDescript for the hex under the mouse and stores that hex in
    ''' MouseOverX and MouseOverY. The flag and overlay are always returned cleared; redraw requests
    ''' come only as commands. holdstr keeps the previous text, so that when rule 839 is not 0,
    ''' command (4,68) is queued only if the text changed.
    ''' </summary>
    Public Overrides Function HandleMouseMove(ByVal x As Integer, ByVal y As Integer) As WindowReturnClass
        Dim tempreturn As New WindowReturnClass
        Dim f, f2, f3 As Integer
        Dim holdstr As String = game.EditObj.CurrentDescript
        If SubPartCounter = -1 Then
            tempreturn.SetFlag(False)
            tempreturn.SetOverlay(False)
            Return tempreturn
        End If

        For tempcounter As Integer = 0 To SubPartCounter
            If x > SubPartX(tempcounter) And x < SubPartX(tempcounter) + SubPartW(tempcounter) _
               AndAlso y > SubPartY(tempcounter) And y < SubPartY(tempcounter) + SubPartH(tempcounter) Then
                Dim Sub_Id As Integer = SubPartID(tempcounter)
                Select Case Sub_Id
                    Case MapId
                        Dim SelectedCoord As Coordinate = SubPartList(tempcounter).ClickMap(x - SubPartX(tempcounter), y - SubPartY(tempcounter))
                        'Kijk of er 'on the map' geklikt is; zo niet, ga terug.
                        Dim AA, AA2 As Integer
                        ' Over an off-map point, Exit For leaves the sub-part scan, and the method
                        ' returns unflagged with the old description still in place.
                        If Not SelectedCoord.onmap Then Exit For
                        game.EditObj.MouseOverX = SelectedCoord.x
                        game.EditObj.MouseOverY = SelectedCoord.y


                        Dim tempstr As String
                        If game.EditObj.OrderType = 0 Then

                            'zet huidige discriptie
                            If Not game.EditObj.LayerSupplyOn Then
                                ' Default hover text: the name from GetHexName, then the
                                ' coordinates, then the owner's name or 'Unoccupied Territory'. An
                                ' example ending is '(12,7) - Unoccupied Territory'.
                                tempstr = game.HandyFunctionsObj.GetHexName(SelectedCoord.x, SelectedCoord.y, SelectedCoord.map)
                                tempstr &= "(" & Trim(Str(SelectedCoord.x)) & "," & Trim(Str(SelectedCoord.y)) & ")"
                                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(SelectedCoord.x, SelectedCoord.y).Regime = -1 Then
                                    tempstr &= " - Unoccupied Territory"
                                Else
                                    tempstr &= " - " & game.Data.RegimeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(SelectedCoord.x, SelectedCoord.y).Regime).Name
                                End If
                                ' Past round 0, unless HideAS is set, the current regime's per-hex
                                ' supply, power-point and battle counters are appended, each only
                                ' when it is above 0.
                                If Not game.EditObj.HideAS And game.Data.Round > 0 Then

                                    AA = SelectedCoord.x
                                    AA2 = SelectedCoord.y
                                    Dim tempval As Integer
                                    If game.Data.MapObj(game.EditObj.MapSelected).HexObj(AA, AA2).SupplyLost(game.Data.Turn) > 0 Then
                                        tempval = game.Data.MapObj(game.EditObj.MapSelected).HexObj(AA, AA2).SupplyLost(game.Data.Turn)
                                        tempstr &= ", SupplyLost = " & Trim(Str(tempval))

                                    End If
                                    If game.Data.MapObj(game.EditObj.MapSelected).HexObj(AA, AA2).PowerPointsLost(game.Data.Turn) > 0 Then
                                        tempval = game.Data.MapObj(game.EditObj.MapSelected).HexObj(AA, AA2).PowerPointsLost(game.Data.Turn)
                                        tempstr &= ", PowerPtsLost = " & Trim(Str(tempval))

                                    End If
                                    If game.Data.MapObj(game.EditObj.MapSelected).HexObj(AA, AA2).SupplyKilled(game.Data.Turn) > 0 Then
                                        tempval = game.Data.MapObj(game.EditObj.MapSelected).HexObj(AA, AA2).SupplyKilled(game.Data.Turn)
                                        tempstr &= ", SupplyKilled = " & Trim(Str(tempval))

                                    End If
                                    If game.Data.MapObj(game.EditObj.MapSelected).HexObj(AA, AA2).PowerPointsKilled(game.Data.Turn) > 0 Then
                                        tempval = game.Data.MapObj(game.EditObj.MapSelected).HexObj(AA, AA2).PowerPointsKilled(game.Data.Turn)
                                        tempstr &= ", PowerPtsKilled = " & Trim(Str(tempval))

                                    End If
                                    If game.Data.MapObj(game.EditObj.MapSelected).HexObj(AA, AA2).BattleStack(game.Data.Turn) > 0 Then
                                        tempval = game.Data.MapObj(game.EditObj.MapSelected).HexObj(AA, AA2).BattleStack(game.Data.Turn)
                                        tempstr &= ", BattleStack = " & Trim(Str(tempval))
                                    End If
                                    If game.Data.MapObj(game.EditObj.MapSelected).HexObj(AA, AA2).BattleStackArt(game.Data.Turn) > 0 Then
                                        tempval = game.Data.MapObj(game.EditObj.MapSelected).HexObj(AA, AA2).BattleStackArt(game.Data.Turn)
                                        tempstr &= ", BattleStackArt = " & Trim(Str(tempval))

                                    End If
                                    If game.Data.MapObj(game.EditObj.MapSelected).HexObj(AA, AA2).BattleStackAir(game.Data.Turn) > 0 Then
                                        tempval = game.Data.MapObj(game.EditObj.MapSelected).HexObj(AA, AA2).BattleStackAir(game.Data.Turn)
                                        tempstr &= ", BattleStackAir = " & Trim(Str(tempval))

                                    End If
                                    If game.Data.MapObj(game.EditObj.MapSelected).HexObj(AA, AA2).BattlePenalty(game.Data.Turn) > 0 Then
                                        tempval = game.Data.MapObj(game.EditObj.MapSelected).HexObj(AA, AA2).BattlePenalty(game.Data.Turn)
                                        tempstr &= ", Battle AP Penalty = " & Trim(Str(tempval))

                                    End If
                                End If
                                game.EditObj.CurrentDescript = tempstr
                            Else
                                ' Supply layer hover text: the hex's TempSup value in AP, out of
                                ' RuleVar(3). The thresholds are tested in the order 51, 52, 53
                                ' and then 3, so the last one exceeded sets the text. Example with
                                ' limits 50, 75, 100 and 120: a value of 90 gives the 50% penalty.
                                ' Sea hexes show only 'Sea.'.
                                tempstr = Trim(Str(game.EditObj.TempSup(SelectedCoord.map).Value(SelectedCoord.x, SelectedCoord.y))) & "ap/"
                                tempstr &= Trim(Str(game.Data.RuleVar(3)))
                                Dim lost As String = ""
                                If game.EditObj.TempSup(SelectedCoord.map).Value(SelectedCoord.x, SelectedCoord.y) > game.Data.RuleVar(51) Then lost = ", 25% supply penalty"
                                If game.EditObj.TempSup(SelectedCoord.map).Value(SelectedCoord.x, SelectedCoord.y) > game.Data.RuleVar(52) Then lost = ", 50% supply penalty"
                                If game.EditObj.TempSup(SelectedCoord.map).Value(SelectedCoord.x, SelectedCoord.y) > game.Data.RuleVar(53) Then lost = ", 75% supply penalty"
                                If game.EditObj.TempSup(SelectedCoord.map).Value(SelectedCoord.x, SelectedCoord.y) > game.Data.RuleVar(3) Then lost = ", No supply"
                                If game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(SelectedCoord.x, SelectedCoord.y).LandscapeType).IsSea Then
                                    tempstr = "Sea."
                                    lost = ""
                                End If


                                game.EditObj.CurrentDescript = tempstr & lost

                                AA = SelectedCoord.x
                                AA2 = SelectedCoord.y
                                ' Past round 0, the supply and power-point counters are appended,
                                ' followed by a hint about right-clicking.
                                If game.Data.Round > 0 Then
                                    Dim tempval As Integer

                                    If game.Data.MapObj(game.EditObj.MapSelected).HexObj(AA, AA2).SupplyLost(game.Data.Turn) > 0 Then
                                        tempval = game.Data.MapObj(game.EditObj.MapSelected).HexObj(AA, AA2).SupplyLost(game.Data.Turn)
                                        game.EditObj.CurrentDescript &= ", SupplyLost = " & Trim(Str(tempval))

                                    End If
                                    If game.Data.MapObj(game.EditObj.MapSelected).HexObj(AA, AA2).PowerPointsLost(game.Data.Turn) > 0 Then
                                        tempval = game.Data.MapObj(game.EditObj.MapSelected).HexObj(AA, AA2).PowerPointsLost(game.Data.Turn)
                                        game.EditObj.CurrentDescript &= ", PowerPtsLost = " & Trim(Str(tempval))

                                    End If
                                    If game.Data.MapObj(game.EditObj.MapSelected).HexObj(AA, AA2).SupplyKilled(game.Data.Turn) > 0 Then
                                        tempval = game.Data.MapObj(game.EditObj.MapSelected).HexObj(AA, AA2).SupplyKilled(game.Data.Turn)
                                        game.EditObj.CurrentDescript &= ", SupplyKilled = " & Trim(Str(tempval))

                                    End If
                                    If game.Data.MapObj(game.EditObj.MapSelected).HexObj(AA, AA2).PowerPointsKilled(game.Data.Turn) > 0 Then
                                        tempval = game.Data.MapObj(game.EditObj.MapSelected).HexObj(AA, AA2).PowerPointsKilled(game.Data.Turn)
                                        game.EditObj.CurrentDescript &= ", PowerPtsKilled = " & Trim(Str(tempval))

                                    End If
                                    game.EditObj.CurrentDescript &= ", Right click a hex to see supply path"

                                End If
                            End If
                            If game.Data.Round > 0 Then
                                ' A hex that is shrouded for the current regime hides any text
                                ' built above, whichever branch built it.
                                If game.Data.ShrowdOn And game.Data.MapObj(game.EditObj.MapSelected).HexObj(SelectedCoord.x, SelectedCoord.y).ShroudCounter(game.Data.Turn) < 1 Then
                                    game.EditObj.CurrentDescript = "Shrouded..."

                                End If
                            End If
                        Else
                            ' Move orders. A TempValue below 999 shows its move cost (Str adds a
                            ' leading space) and, for type 1, a fuel estimate when that is above
                            ' 0. Otherwise a TempValue2 above 0 shows the cost of a move that
                            ' cannot be made. A non-empty TempString entry for the hex replaces
                            ' whatever text was built.
                            If (game.EditObj.OrderType = 1 Or game.EditObj.OrderType = 48) And game.Data.Round > 0 Then
                                If game.EditObj.MouseOverX > -1 And game.EditObj.MouseOverY > -1 Then
                                    If game.EditObj.TempValue(game.EditObj.MapSelected).Value(game.EditObj.MouseOverX, game.EditObj.MouseOverY) < 999 Then
                                        game.EditObj.CurrentDescript = "Move Cost = " & Str(game.EditObj.TempValue(game.EditObj.MapSelected).Value(game.EditObj.MouseOverX, game.EditObj.MouseOverY))

                                        If game.EditObj.OrderType = 1 Then
                                            AA2 = game.HandyFunctionsObj.UnitFuelPrognosis(game.EditObj.OrderUnit, game.EditObj.TempValue(game.EditObj.MapSelected).Value(game.EditObj.MouseOverX, game.EditObj.MouseOverY))
                                            If AA2 > 0 Then game.EditObj.CurrentDescript &= " , Fuel Cost = " & Str(AA2)

                                        End If

                                    ElseIf game.EditObj.TempValue2(game.EditObj.MapSelected).Value(game.EditObj.MouseOverX, game.EditObj.MouseOverY) > 0 Then
                                        game.EditObj.CurrentDescript = "Impossible to move here. Move Cost = " & Str(game.EditObj.TempValue2(game.EditObj.MapSelected).Value(game.EditObj.MouseOverX, game.EditObj.MouseOverY))

                                        If game.EditObj.OrderType = 1 Then
                                            AA2 = game.HandyFunctionsObj.UnitFuelPrognosis(game.EditObj.OrderUnit, game.EditObj.TempValue(game.EditObj.MapSelected).Value(game.EditObj.MouseOverX, game.EditObj.MouseOverY))
                                            If AA2 > 0 Then game.EditObj.CurrentDescript &= " , Fuel Cost = " & Str(AA2)

                                        End If
                                    Else
                                        game.EditObj.CurrentDescript = "Impossible to move here"

                                    End If
                                    If Len(game.EditObj.TempString(game.EditObj.MapSelected).Value(game.EditObj.MouseOverX, game.EditObj.MouseOverY)) > 0 Then
                                        game.EditObj.CurrentDescript = game.EditObj.TempString(game.EditObj.MapSelected).Value(game.EditObj.MouseOverX, game.EditObj.MouseOverY)

                                    End If

                                End If
                            Else
                                If game.EditObj.OrderType = 35 Then
                                    ' Bridge demolition order (35). The text stays 'To far away.'
                                    ' unless HexFacing from the order hex gives a facing above 0.
                                    ' The chance is shown as the unit's GetBlowBridgePts against
                                    ' RuleVar(7) times the river's BridgeCostModifier, both
                                    ' truncated by Int. This branch returns at once with its own
                                    ' command.
                                    tempstr = "To far away."
                                    f = game.HandyFunctionsObj.HexFacing(game.EditObj.OrderX, game.EditObj.OrderY, game.EditObj.OrderMap, SelectedCoord.x, SelectedCoord.y, SelectedCoord.map)
                                    If f > 0 Then
                                        f = f - 1
                                        tempstr = "No river."
                                        If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RiverType(f) > -1 Then
                                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).Bridge(f) Then
                                                Dim tempval1, tempval2 As Integer
                                                tempval1 = Int(game.HandyFunctionsObj.GetBlowBridgePts(game.EditObj.OrderUnit))
                                                tempval2 = Int(game.Data.RuleVar(7) * (game.Data.RiverTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RiverType(f)).BridgeCostModifier))
                                                tempstr = "Unit has a chance of " & Str(tempval1) & " : " & Str(tempval2) & " to demolish this bridge. "
                                            Else
                                                tempstr = "No bridge."

                                            End If
                                        End If
                                    End If
                                    game.EditObj.CurrentDescript = tempstr
                                    If game.Data.RuleVar(839) = 0 Then
                                        tempreturn.AddCommand(4, 29)
                                    Else
                                        tempreturn.AddCommand(4, 44)
                                    End If
                                    tempreturn.SetFlag(False)
                                    tempreturn.SetOverlay(False)

                                    Return tempreturn
                                Else
                                    If game.EditObj.OrderType = 26 Then
                                        game.EditObj.CurrentDescript = "The history map"
                                    Else
                                        If game.EditObj.OrderType = 36 Then
                                            ' Construction order (36). It needs a facing from the
                                            ' order hex and enough AP. The AP cost is the x of
                                            ' MoveApCostPreview, compared with GetLowestAp. f is
                                            ' made 0-based only after the AP check passes.
                                            tempstr = "To far away."
                                            f = game.HandyFunctionsObj.HexFacing(game.EditObj.OrderX, game.EditObj.OrderY, game.EditObj.OrderMap, SelectedCoord.x, SelectedCoord.y, SelectedCoord.map)
                                            If f > -1 Then
                                                'check here if enough APs to do this task.
                                                Dim aptest As Integer = game.HandyFunctionsObj.MoveApCostPreview(game.EditObj.OrderUnit, game.Data.UnitObj(game.EditObj.OrderUnit).X, game.Data.UnitObj(game.EditObj.OrderUnit).Y, game.EditObj.OrderX, game.EditObj.OrderY, game.EditObj.OrderMap, SelectedCoord.x, SelectedCoord.y, SelectedCoord.map, False, False, False, False, True).x
                                                If aptest <= game.HandyFunctionsObj.GetLowestAp(game.EditObj.OrderUnit) Then
                                                    f -= 1
                                                    ' When RuleVar(32) is -1, only the bridge case is
                                                    ' evaluated; otherwise RuleVar(32) is the road type
                                                    ' index used for new roads below. The resource check
                                                    ' passes when RuleVar(822) is -1, or when that
                                                    ' regime slot holds at least RuleVar(823) +
                                                    ' BridgeCostModifier * RuleVar(825). VB's Or
                                                    ' evaluates both sides, so Math.Max keeps the slot
                                                    ' index at 0 when the rule is -1.
                                                    If game.Data.RuleVar(32) = -1 Then
                                                        If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RiverType(f) > -1 And game.HandyFunctionsObj.CanConstructBridge(game.EditObj.OrderUnit, game.EditObj.OrderX, game.EditObj.OrderY, game.EditObj.OrderMap, f) Then
                                                            If game.Data.RuleVar(822) = -1 Or game.Data.RegimeObj(game.Data.Turn).RegimeSlot(Math.Max(0, game.Data.RuleVar(822))) >= game.Data.RuleVar(823) + game.Data.RiverTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RiverType(f)).BridgeCostModifier * game.Data.RuleVar(825) Then
                                                                ' The EP cost is the river's BridgeCostModifier
                                                                ' times the first bridge type's EPCost times the
                                                                ' hovered landscape's RoadCostModifier; for example,
                                                                ' 2 * 10 * 1.5 = 30 EP. It is compared with the
                                                                ' unit's GetUnitEP.
                                                                If game.Data.RiverTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RiverType(f)).BridgeCostModifier * game.Data.BridgeObj(0).EPCost * game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(SelectedCoord.x, SelectedCoord.y).LandscapeType).RoadCostModifier <= game.HandyFunctionsObj.GetUnitEP(game.EditObj.OrderUnit) Then
                                                                    tempstr = "Bridge Cost: " & Str(game.Data.RiverTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RiverType(f)).BridgeCostModifier * game.Data.BridgeObj(0).EPCost * game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(SelectedCoord.x, SelectedCoord.y).LandscapeType).RoadCostModifier) & " EP"
                                                                Else
                                                                    tempstr = "Not enough EP. Bridge Cost: " & Str(game.Data.RiverTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RiverType(f)).BridgeCostModifier * game.Data.BridgeObj(0).EPCost * game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(SelectedCoord.x, SelectedCoord.y).LandscapeType).RoadCostModifier) & " EP"

                                                                End If
                                                            Else
                                                                tempstr = "Not enough resources to build bridge."
                                                                If game.Data.RuleVar(822) > -1 Then tempstr &= ". " & Str(game.Data.RuleVar(823) + game.Data.RiverTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RiverType(f)).BridgeCostModifier * game.Data.RuleVar(825)) & "x " & game.Data.RegimeSlotName(game.Data.RuleVar(822))
                                                            End If
                                                        Else
                                                            tempstr = "Not a suitable location for a bridge."

                                                        End If

                                                    Else



                                                        ' The road case tests these in order. An unbridged
                                                        ' river edge gives the bridge cost. A landscape
                                                        ' without CanBuildRoad gives a refusal. An empty
                                                        ' road edge gives a new road of type RuleVar(32),
                                                        ' needing RuleVar(823) resources. An edge holding
                                                        ' road type RuleVar(821) gives a replacement at that
                                                        ' type's cost, checked against RuleVar(824). Any
                                                        ' other road gives 'Already road/bridge here.'. The
                                                        ' AP cost is then appended.
                                                        If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RiverType(f) > -1 And Not game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).Bridge(f) Then
                                                            If game.Data.RuleVar(822) = -1 Or game.Data.RegimeObj(game.Data.Turn).RegimeSlot(Math.Max(0, game.Data.RuleVar(822))) >= game.Data.RuleVar(823) + (game.Data.RiverTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RiverType(f))).BridgeCostModifier * game.Data.RuleVar(825) Then
                                                                If game.Data.RiverTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RiverType(f)).BridgeCostModifier * game.Data.BridgeObj(0).EPCost * game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(SelectedCoord.x, SelectedCoord.y).LandscapeType).RoadCostModifier <= game.HandyFunctionsObj.GetUnitEP(game.EditObj.OrderUnit) Then
                                                                    tempstr = "Bridge Cost: " & Str(game.Data.RiverTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RiverType(f)).BridgeCostModifier * game.Data.BridgeObj(0).EPCost * game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(SelectedCoord.x, SelectedCoord.y).LandscapeType).RoadCostModifier) & " EP"

                                                                    If game.Data.RuleVar(822) > -1 Then tempstr &= ". " & Str(game.Data.RuleVar(823) + game.Data.RiverTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RiverType(f)).BridgeCostModifier * game.Data.RuleVar(825)) & "x " & game.Data.RegimeSlotName(game.Data.RuleVar(822))
                                                                Else
                                                                    tempstr = "Not enough EP. Bridge Cost: " & Str(game.Data.RiverTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RiverType(f)).BridgeCostModifier * game.Data.BridgeObj(0).EPCost * game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(SelectedCoord.x, SelectedCoord.y).LandscapeType).RoadCostModifier) & " EP"
                                                                End If
                                                            Else
                                                                tempstr = "Not enough resources to build bridge."
                                                                If game.Data.RuleVar(822) > -1 Then tempstr &= ". " & Str(game.Data.RuleVar(823) + game.Data.RiverTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RiverType(f)).BridgeCostModifier * game.Data.RuleVar(825)) & "x " & game.Data.RegimeSlotName(game.Data.RuleVar(822))
                                                            End If
                                                        ElseIf Not game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(SelectedCoord.x, SelectedCoord.y).LandscapeType).CanBuildRoad Then
                                                            tempstr = "You are not allowed to build roads on this landscape type"
                                                        ElseIf game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RoadType(f) = -1 Then
                                                            If game.Data.RuleVar(822) = -1 Or game.Data.RegimeObj(game.Data.Turn).RegimeSlot(Math.Max(0, game.Data.RuleVar(822))) >= game.Data.RuleVar(823) Then
                                                                'new road (can only do this in regular room because you cannot upgrade road.)
                                                                If game.Data.RoadTypeObj(game.Data.RuleVar(32)).EPCost * game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(SelectedCoord.x, SelectedCoord.y).LandscapeType).RoadCostModifier <= game.HandyFunctionsObj.GetUnitEP(game.EditObj.OrderUnit) Then
                                                                    tempstr = "Road Cost: " & Str(game.Data.RoadTypeObj(game.Data.RuleVar(32)).EPCost * game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(SelectedCoord.x, SelectedCoord.y).LandscapeType).RoadCostModifier) & " EP"

                                                                    If game.Data.RuleVar(822) > -1 Then tempstr &= ". " & Str(game.Data.RuleVar(823)) & "x " & game.Data.RegimeSlotName(game.Data.RuleVar(822))
                                                                Else
                                                                    tempstr = "Not enough EP. Road Cost: " & Str(game.Data.RoadTypeObj(game.Data.RuleVar(32)).EPCost * game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(SelectedCoord.x, SelectedCoord.y).LandscapeType).RoadCostModifier) & " EP"
                                                                End If
                                                            Else
                                                                tempstr = "Not enough resources to construct road."
                                                                If game.Data.RuleVar(822) > -1 Then tempstr &= ". " & Str(game.Data.RuleVar(823)) & "x " & game.Data.RegimeSlotName(game.Data.RuleVar(822))
                                                            End If
                                                        ElseIf game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RoadType(f) = game.Data.RuleVar(821) Then
                                                            If game.Data.RuleVar(822) = -1 Or game.Data.RegimeObj(game.Data.Turn).RegimeSlot(Math.Max(0, game.Data.RuleVar(822))) >= game.Data.RuleVar(824) Then
                                                                'replace road (can only do this in enhanced room. use new road def if in regular room..) 
                                                                If game.Data.RoadTypeObj(game.Data.RuleVar(821)).EPCost * game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(SelectedCoord.x, SelectedCoord.y).LandscapeType).RoadCostModifier <= game.HandyFunctionsObj.GetUnitEP(game.EditObj.OrderUnit) Then
                                                                    tempstr = "Road Cost: " & Str(game.Data.RoadTypeObj(game.Data.RuleVar(821)).EPCost * game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(SelectedCoord.x, SelectedCoord.y).LandscapeType).RoadCostModifier) & " EP"

                                                                    If game.Data.RuleVar(822) > -1 Then tempstr &= ". " & Str(game.Data.RuleVar(823)) & "x " & game.Data.RegimeSlotName(game.Data.RuleVar(822))
                                                                Else
                                                                    tempstr = "Not enough EP. Road Cost: " & Str(game.Data.RoadTypeObj(game.Data.RuleVar(821)).EPCost * game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(SelectedCoord.x, SelectedCoord.y).LandscapeType).RoadCostModifier) & " EP"
                                                                End If
                                                            Else
                                                                tempstr = "Not enough resources to construct road."
                                                                If game.Data.RuleVar(822) > -1 Then tempstr &= ". " & Str(game.Data.RuleVar(823)) & "x " & game.Data.RegimeSlotName(game.Data.RuleVar(822))
                                                            End If
                                                        ElseIf game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RoadType(f) > -1 And Not (game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RoadType(f) = game.Data.RuleVar(821) And game.Data.RuleVar(820) > -1) Then
                                                            tempstr = "Already road/bridge here."

                                                        Else
                                                            tempstr = "Not enough resources to construct road."
                                                            If game.Data.RuleVar(822) > -1 Then tempstr &= ". " & Str(game.Data.RuleVar(823)) & "x " & game.Data.RegimeSlotName(game.Data.RuleVar(822))
                                                        End If
                                                        tempstr &= " AP Cost = " & aptest.ToString
                                                    End If
                                                Else
                                                    tempstr = "Not enough AP. "
                                                End If
                                            End If

                                            game.EditObj.CurrentDescript = tempstr
                                        End If

                                    End If

                                End If

                            End If
                        End If
                        ' When rule 839 is 0, command (4,29) is always queued; otherwise (4,68) is
                        ' queued only when the hover text changed.
                        If game.Data.RuleVar(839) = 0 Then
                            tempreturn.AddCommand(4, 29)
                        Else
                            If holdstr <> game.EditObj.CurrentDescript Then
                                tempreturn.AddCommand(4, 68)
                            End If
                        End If
                        tempreturn.SetFlag(False)
                        tempreturn.SetOverlay(False)
                        Return tempreturn

                End Select

            End If

        Next tempcounter
        tempreturn.SetFlag(False)
        tempreturn.SetOverlay(False)
        Return tempreturn
    End Function
    ''' <summary>
    ''' Creates a location of type PencilData1 on the selected hex, asking for its people and its
    ''' name. differentSlot -1 links it as the hex's Location and 3 as its Location3; other values
    ''' link it to neither. Returns -1 when a prompt is rejected and nothing is created.
    ''' </summary>
    Function EditorPlaceLocation(Optional differentSlot As Integer = -1)
        'let player pick name of city.

        Dim peopleplace As Integer


        Dim holdstring As String
        ' Only unowned hexes ask for a people number, because owned hexes later take their
        ' regime's people. With a single people entry (PeopleCounter 0), that entry is used
        ' without asking. The prompt lists every entry as 'n) name'.
        If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime = -1 Then
            If game.Data.PeopleCounter > 0 Then
                holdstring = vbNewLine
                For x = 0 To game.Data.PeopleCounter
                    holdstring &= x.ToString & ") " & game.Data.PeopleObj(x).Name & vbNewLine
                Next
                holdstring = Val(InputBox("Give People # for town..." & holdstring, "Shadow Empire : Planetary Conquest"))

                If holdstring = "" Then Return -1

                peopleplace = CInt(Val(holdstring))
                ' Numbers equal to -1 or above PeopleCounter are rejected with a message, and no
                ' location is created.
                If peopleplace = -1 Or peopleplace > game.Data.PeopleCounter Then
                    MsgBox("Invalid people#", , "Shadow Empire : Planetary Conquest")
                    Return -1
                End If
            Else
                peopleplace = 0

            End If

        End If

        ' The hex's current name is offered as the default. An empty answer, which is also what
        ' cancelling returns, creates nothing.
        holdstring = InputBox("Give Name for this location...", "Shadow Empire : Planetary Conquest", game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Name)
        If holdstring = "" Then Return -1

        Dim tempint2 As Integer
        tempint2 = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime

        ' Location types with an OverdrawLTNr replace the hex's landscape and sprite before the
        ' location is added.
        If game.Data.LocTypeObj(game.EditObj.PencilData1).OverdrawLTNr > -1 Then
            game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType = game.Data.LocTypeObj(game.EditObj.PencilData1).OverdrawLTNr
            game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SpriteNr = game.Data.LocTypeObj(game.EditObj.PencilData1).OverdrawSpriteNr

        End If

        ' The new location is read at LocCounter after AddLoc, and every write below uses that
        ' index.
        game.Data.AddLoc(game.SelectX, game.SelectY, game.EditObj.MapSelected)
        If differentSlot = -1 Then
            game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Location = game.Data.LocCounter
        ElseIf differentSlot = 3 Then
            game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Location3 = game.Data.LocCounter

        End If

        ' People come from the owning regime, read before any change, or from the prompt for
        ' unowned hexes. The location then starts with empty production slots, full structural
        ' points for its type and no HQ.
        If tempint2 > -1 Then
            game.Data.LocObj(game.Data.LocCounter).People = game.Data.RegimeObj(tempint2).People
        Else
            game.Data.LocObj(game.Data.LocCounter).People = peopleplace
        End If
        game.Data.LocObj(game.Data.LocCounter).Production(0) = -1
        game.Data.LocObj(game.Data.LocCounter).Production(1) = -1
        game.Data.LocObj(game.Data.LocCounter).Production(2) = -1
        game.Data.LocObj(game.Data.LocCounter).Production(3) = -1
        game.Data.LocObj(game.Data.LocCounter).StructuralPts = game.Data.LocTypeObj(game.EditObj.PencilData1).StructuralPts
        game.Data.LocObj(game.Data.LocCounter).HQ = -1
        game.Data.LocObj(game.Data.LocCounter).Type = game.EditObj.PencilData1
        game.Data.LocObj(game.Data.LocCounter).Name = holdstring

    End Function
    ''' <summary>
    ''' Wave fill. newhexes holds the wave number in which each hex was reached, with 0 meaning not
    ''' reached. Each pass scans the whole map for hexes of the current wave and gives them newreg.
    ''' It marks unreached same-map neighbours that still have the start hex's old regime and the
    ''' same sea status as the next wave. A pass that finds nothing ends the loop. Example: a row
    ''' A-B-C filled from A takes three filling passes and one empty pass.
    ''' </summary>
    Public Function regimeFill(ByVal newreg As Integer)
        ' newhexes(x,y)=1 if checked as original, 2-inf
        Dim newhexes(game.Data.MapObj(game.EditObj.MapSelected).MapWidth, game.Data.MapObj(game.EditObj.MapSelected).MapHeight)
        Dim go2, routine, routine2, oldregime As Integer
        Dim seaflag As Boolean
        ' The start hex is wave 1. newhexes has no element type, so the other entries start as
        ' Nothing, which compares equal to 0 in the tests below.
        newhexes(game.SelectX, game.SelectY) = 1
        ' The old regime and sea status are taken from the start hex before any change, so the
        ' match test keeps working after hexes have been overwritten.
        oldregime = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime
        seaflag = game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType).IsSea
        go2 = 1
        While go2 = 1
            go2 = 0
            routine += 1
            For routine1 = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapWidth
                For routine2 = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapHeight
                    If newhexes(routine1, routine2) = routine Then
                        go2 = 1
                        game.Data.MapObj(game.EditObj.MapSelected).HexObj(routine1, routine2).Regime = newreg
                        For hh As Integer = 1 To 6
                            Dim newhex As Coordinate = game.HandyFunctionsObj.HexNeighbourSameMap(routine1, routine2, game.EditObj.MapSelected, hh)
                            If newhex.onmap Then
                                If newhexes(newhex.x, newhex.y) = 0 Then
                                    If game.Data.MapObj(newhex.map).HexObj(newhex.x, newhex.y).Regime = oldregime Then
                                        If game.Data.LandscapeTypeObj(game.Data.MapObj(newhex.map).HexObj(newhex.x, newhex.y).LandscapeType).IsSea = seaflag Then
                                            newhexes(newhex.x, newhex.y) = routine + 1
                                        End If
                                    End If
                                End If

                            End If
                        Next hh

                    End If

                Next routine2

            Next routine1
        End While

    End Function
    ''' <summary>
    ''' The same wave fill as regimeFill, matching and writing AreaCode(slot). A neighbour joins
    ''' when its code in that slot equals the start hex's code and its sea status matches.
    ''' </summary>
    Public Function areacodeFill(ByVal slot As Integer, ByVal code As Integer)
        Dim go2, routine, routine2, oldregime As Integer
        Dim seaflag As Boolean
        ' newhexes(x,y)=1 if checked as original, 2-inf
        Dim newhexes(game.Data.MapObj(game.EditObj.MapSelected).MapWidth, game.Data.MapObj(game.EditObj.MapSelected).MapHeight)
        newhexes(game.SelectX, game.SelectY) = 1
        oldregime = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).AreaCode(slot)
        seaflag = game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType).IsSea
        go2 = 1
        While go2 = 1
            go2 = 0
            routine += 1
            For routine1 = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapWidth
                For routine2 = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapHeight
                    If newhexes(routine1, routine2) = routine Then
                        go2 = 1
                        game.Data.MapObj(game.EditObj.MapSelected).HexObj(routine1, routine2).AreaCode(slot) = code
                        For hh As Integer = 1 To 6
                            Dim newhex As Coordinate = game.HandyFunctionsObj.HexNeighbourSameMap(routine1, routine2, game.EditObj.MapSelected, hh)
                            If newhex.onmap Then
                                If newhexes(newhex.x, newhex.y) = 0 Then
                                    If game.Data.MapObj(newhex.map).HexObj(newhex.x, newhex.y).AreaCode(slot) = oldregime Then
                                        If game.Data.LandscapeTypeObj(game.Data.MapObj(newhex.map).HexObj(newhex.x, newhex.y).LandscapeType).IsSea = seaflag Then
                                            newhexes(newhex.x, newhex.y) = routine + 1
                                        End If
                                    End If
                                End If

                            End If
                        Next hh

                    End If

                Next routine2

            Next routine1
        End While

    End Function
    ''' <summary>
    ''' The same wave fill, over the library variable in slot, read through GetHexLibVarValue and
    ''' written through SetHexLibVarValue.
    ''' </summary>
    Public Function hexLibVarFill(ByVal slot As Integer, ByVal code As Integer)
        Dim go2, routine, routine2, oldregime As Integer
        Dim seaflag As Boolean
        ' newhexes(x,y)=1 if checked as original, 2-inf
        Dim newhexes(game.Data.MapObj(game.EditObj.MapSelected).MapWidth, game.Data.MapObj(game.EditObj.MapSelected).MapHeight)
        newhexes(game.SelectX, game.SelectY) = 1
        oldregime = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).GetHexLibVarValue(slot)
        seaflag = game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType).IsSea
        go2 = 1
        While go2 = 1
            go2 = 0
            routine += 1
            For routine1 = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapWidth
                For routine2 = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapHeight
                    If newhexes(routine1, routine2) = routine Then
                        go2 = 1
                        game.Data.MapObj(game.EditObj.MapSelected).HexObj(routine1, routine2).SetHexLibVarValue(slot, code)
                        For hh As Integer = 1 To 6
                            Dim newhex As Coordinate = game.HandyFunctionsObj.HexNeighbourSameMap(routine1, routine2, game.EditObj.MapSelected, hh)
                            If newhex.onmap Then
                                If newhexes(newhex.x, newhex.y) = 0 Then
                                    If game.Data.MapObj(newhex.map).HexObj(newhex.x, newhex.y).GetHexLibVarValue(slot) = oldregime Then
                                        If game.Data.LandscapeTypeObj(game.Data.MapObj(newhex.map).HexObj(newhex.x, newhex.y).LandscapeType).IsSea = seaflag Then
                                            newhexes(newhex.x, newhex.y) = routine + 1
                                        End If
                                    End If
                                End If

                            End If
                        Next hh

                    End If

                Next routine2

            Next routine1
        End While

    End Function
    ''' <summary>
    ''' Wave fill of landscape and sprite. A neighbour joins only when both its landscape and its
    ''' sprite equal the start hex's and it holds no location; sea status is not compared. Each
    ''' filled hex is randomized and loses its regime when the new landscape is sea. The start hex
    ''' itself is filled even when it has a location.
    ''' </summary>
    Public Function landscapeFill(ByVal newland As Integer, ByVal newspr As Integer)
        Dim go2, routine, routine1, routine2, routine3, oldreg, oldspr As Integer
        ' newhexes(x,y)=1 if checked as original, 2-inf
        Dim newhexes(game.Data.MapObj(game.EditObj.MapSelected).MapWidth, game.Data.MapObj(game.EditObj.MapSelected).MapHeight)
        newhexes(game.SelectX, game.SelectY) = 1
        oldreg = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType
        oldspr = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SpriteNr
        go2 = 1
        While go2 = 1
            go2 = 0
            routine += 1
            routine3 = game.EditObj.MapSelected
            For routine1 = 0 To game.Data.MapObj(routine3).MapWidth
                For routine2 = 0 To game.Data.MapObj(routine3).MapHeight
                    If newhexes(routine1, routine2) = routine Then
                        go2 = 1
                        game.Data.MapObj(routine3).HexObj(routine1, routine2).LandscapeType = newland
                        game.Data.MapObj(routine3).HexObj(routine1, routine2).SpriteNr = newspr
                        game.HandyFunctionsObj.RandomizeHex(routine1, routine2, routine3)
                        If game.Data.LandscapeTypeObj(newland).IsSea Then game.Data.MapObj(routine3).HexObj(routine1, routine2).Regime = -1
                        For routine4 = 1 To 6
                            Dim newhex As Coordinate = game.HandyFunctionsObj.HexNeighbourSameMap(routine1, routine2, routine3, routine4)
                            If newhex.onmap Then
                                If newhexes(newhex.x, newhex.y) = 0 Then
                                    If game.Data.MapObj(routine3).HexObj(newhex.x, newhex.y).LandscapeType = oldreg And game.Data.MapObj(routine3).HexObj(newhex.x, newhex.y).SpriteNr = oldspr And game.Data.MapObj(routine3).HexObj(newhex.x, newhex.y).Location = -1 Then
                                        newhexes(newhex.x, newhex.y) = routine + 1
                                    End If
                                End If
                            End If

                        Next routine4
                    End If

                Next routine2

            Next routine1
        End While

    End Function
    ''' <summary>
    ''' Wave fill of height level over neighbours that have the start hex's height and the same sea
    ''' status as its landscape. It is followed by a pass that fits every hex of the map to its
    ''' neighbours, reading heights from map 0 and writing to the selected map.
    ''' </summary>
    Public Function heightLevelFill(ByVal newHeight As Integer)
        ' newhexes(x,y)=1 if checked as original, 2-inf
        Dim newhexes(game.Data.MapObj(game.EditObj.MapSelected).MapWidth, game.Data.MapObj(game.EditObj.MapSelected).MapHeight)
        newhexes(game.SelectX, game.SelectY) = 1
        Dim go2, routine, routine1, routine2, routine3, oldtype, oldHL As Integer
        oldtype = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType
        oldHL = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).HeightLevel
        go2 = 1
        While go2 = 1
            go2 = 0
            routine += 1
            routine3 = game.EditObj.MapSelected
            For routine1 = 0 To game.Data.MapObj(routine3).MapWidth
                For routine2 = 0 To game.Data.MapObj(routine3).MapHeight
                    If newhexes(routine1, routine2) = routine Then
                        go2 = 1
                        game.Data.MapObj(routine3).HexObj(routine1, routine2).HeightLevel = newHeight
                        For routine4 = 1 To 6
                            Dim newhex As Coordinate = game.HandyFunctionsObj.HexNeighbourSameMap(routine1, routine2, routine3, routine4)
                            If newhex.onmap Then
                                If newhexes(newhex.x, newhex.y) = 0 Then
                                    If game.Data.LandscapeTypeObj(game.Data.MapObj(routine3).HexObj(newhex.x, newhex.y).LandscapeType).IsSea = game.Data.LandscapeTypeObj(oldtype).IsSea And game.Data.MapObj(routine3).HexObj(newhex.x, newhex.y).HeightLevel = oldHL Then
                                        newhexes(newhex.x, newhex.y) = routine + 1
                                    End If
                                End If
                            End If

                        Next routine4
                    End If

                Next routine2

            Next routine1
        End While
        ' This second pass visits every hex of map 0, not only the filled ones. For each hex, the
        ' bounds start at its own height and are tightened by the six neighbours, each of which
        ' allows at most 3 levels of difference. A hex is written only when the bounds lie wholly
        ' above or wholly below its own height. Example: a hex at 5 with a neighbour at 10 gets a
        ' lowest of 7, so that hex is set to 7.
        For routine1 = 0 To game.Data.MapObj(0).MapWidth
            For routine2 = 0 To game.Data.MapObj(0).MapHeight
                Dim lowestlevel, highestlevel, ownlevel As Integer
                ownlevel = game.Data.MapObj(0).HexObj(routine1, routine2).HeightLevel
                lowestlevel = ownlevel
                highestlevel = ownlevel
                For hh As Integer = 1 To 6
                    Dim newhex As Coordinate = game.HandyFunctionsObj.HexNeighbour(routine1, routine2, 0, hh)
                    If newhex.onmap Then
                        If game.Data.MapObj(0).HexObj(newhex.x, newhex.y).HeightLevel + 3 < highestlevel Then highestlevel = game.Data.MapObj(0).HexObj(newhex.x, newhex.y).HeightLevel + 3
                        If game.Data.MapObj(0).HexObj(newhex.x, newhex.y).HeightLevel - 3 > lowestlevel Then lowestlevel = game.Data.MapObj(0).HexObj(newhex.x, newhex.y).HeightLevel - 3

                    End If
                Next hh
                If lowestlevel > ownlevel Then
                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(routine1, routine2).HeightLevel = lowestlevel

                ElseIf highestlevel < ownlevel Then
                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(routine1, routine2).HeightLevel = highestlevel

                End If

            Next routine2
        Next routine1


    End Function
    ''' <summary>
    ''' Wave fill of special type and sprite over neighbours whose pair matches the start hex's;
    ''' landscape, regime and locations play no part.
    ''' </summary>
    Public Function specialFill(ByVal newland As Integer, ByVal newspr As Integer)
        Dim go2, routine, routine1, routine2, routine3, oldreg, oldspr As Integer
        ' newhexes(x,y)=1 if checked as original, 2-inf
        Dim newhexes(game.Data.MapObj(game.EditObj.MapSelected).MapWidth, game.Data.MapObj(game.EditObj.MapSelected).MapHeight)
        newhexes(game.SelectX, game.SelectY) = 1
        oldreg = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SpecialType
        oldspr = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SpecialSprite
        go2 = 1
        While go2 = 1
            go2 = 0
            routine += 1
            routine3 = game.EditObj.MapSelected
            For routine1 = 0 To game.Data.MapObj(routine3).MapWidth
                For routine2 = 0 To game.Data.MapObj(routine3).MapHeight
                    If newhexes(routine1, routine2) = routine Then
                        go2 = 1
                        game.Data.MapObj(routine3).HexObj(routine1, routine2).SpecialType = newland
                        game.Data.MapObj(routine3).HexObj(routine1, routine2).SpecialSprite = newspr
                        For routine4 = 1 To 6
                            Dim newhex As Coordinate = game.HandyFunctionsObj.HexNeighbourSameMap(routine1, routine2, routine3, routine4)
                            If newhex.onmap Then
                                If newhexes(newhex.x, newhex.y) = 0 Then
                                    If game.Data.MapObj(routine3).HexObj(newhex.x, newhex.y).SpecialType = oldreg And game.Data.MapObj(routine3).HexObj(newhex.x, newhex.y).SpecialSprite = oldspr Then
                                        newhexes(newhex.x, newhex.y) = routine + 1
                                    End If
                                End If
                            End If

                        Next routine4
                    End If

                Next routine2

            Next routine1
        End While

    End Function
    ''' <summary>
    ''' Installed as MyDelegate before popups open, and run after they close. It resets the area
    ''' fields that a card popup may have set, then repaints the map.
    ''' </summary>
    Public Sub PopUpRefresh()
        game.EditObj.AreaSlot = -1
        game.EditObj.AreaX = -1
        game.EditObj.AreaY = -1
        game.EditObj.AreaMap = -1
        game.EditObj.AreaValue = -1
        DoRefresh()
    End Sub
End Class
