' Runs the main map window. It hosts one map sub-part and turns timer ticks, key presses, mouse
' clicks and mouse moves into map repaints and game orders. Each handler returns a
' WindowReturnClass list of command pairs for the caller to run. Nearly all state is shared
' through game.EditObj: OrderType, OrderUnit, UnitSelected, the TempCoordList and
' TempCoordListLastMove lists of hexes to repaint, and the TempValue range grids. A click usually
' goes from HandleMouseClick to UdsClickUnit, which rebuilds range or move grids, and then
' CheckMovePath draws the hover path. Popups come back through PopUpRefresh, which can arm the
' battle countdown that handleTimer polls, while DoRefresh and DrawLayersAndSuch repaint overlay
' layers and the flood-fill helpers serve the Round 0 editing pencils.
Option Strict Off
Option Explicit On
Public Class MapWindowClass2
    Inherits WindowClass

    ''' <summary>
    ''' Id returned by AddSubPart for the map sub-part. SubpartNr(MapId) turns it back into an index
    ''' into SubPartList whenever the code needs the map part itself.
    ''' </summary>
    Dim MapId As Integer

    Private minheight As Integer
    Private minwidth As Integer
    ''' <summary>
    ''' Tick counter read only by handleTimer while Zoom is 1. It alternates between 1 and 0 so that
    ''' every other tick is skipped.
    ''' </summary>
    Private ZoomTimer As Integer
    Private LastZoom As Single
    ''' <summary>
    ''' Time of the latest click, set both by HandleMouseClick and by UdsClickUnit.
    ''' </summary>
    Private lastclickleft As DateTime

    ''' <summary>
    ''' Time of the most recent timer tick that had no scroll pending. handleTimer measures the
    ''' scroll delay from this value.
    ''' </summary>
    Private lastscroll As DateTime
    ''' <summary>
    ''' Hover hex and selected unit for which CheckMovePath last drew a path. While all three still
    ''' match and the hover overlay is active, no new path is drawn. The constructor starts them at
    ''' -1 so the first call always draws.
    ''' </summary>
    Private lastMouseOverX As Integer
    Private lastMouseOverY As Integer
    Private lastUnitSelected As Integer

    ''' <summary>
    ''' Builds the map window over the whole screen minus the given right and bottom margins,
    ''' creates the single map sub-part, and paints it once before any input arrives.
    ''' </summary>
    Sub New(ByRef tGame As GameClass, Optional ByVal tminheight As Integer = 0, Optional ByVal tminwidth As Integer = 200, Optional ByVal tZoomLevel As Integer = -2)
        ' The window is ScreenWidth - tminwidth wide and ScreenHeight - tminheight high. For
        ' example, a 1920 x 1080 screen with the default margins (width 200, height 0) gives a
        ' 1720 x 1080 window. The map sub-part below uses the same size.
        MyBase.New(tGame, tGame.ScreenWidth - tminwidth, tGame.ScreenHeight - tminheight, -1, -1, False, 0, True, "", True, Nothing, -1, -1, False)


        ' The map data cache flag starts off. DoRefresh checks it again and also clears it.
        game.EditObj.se1_map_data3cache_set = False


        minheight = tminheight
        minwidth = tminwidth
        ' The AI neighbour table is built when it is missing. It is also rebuilt when either of
        ' its upper bounds is smaller than map 0's width or height. For example, a table sized for
        ' a map of width 100 is rebuilt for a map of width 120, so later neighbour lookups stay
        ' inside the array.
        If IsNothing(game.DC2AIObj.TempHexNeighbour) Then
            game.DC2AIObj.SetTempHexNeighbours()
        Else
            If (game.DC2AIObj.TempHexNeighbour.GetUpperBound(0) < game.DC2AIObj.game.Data.MapObj(0).MapWidth) Or (game.DC2AIObj.TempHexNeighbour.GetUpperBound(1) < game.DC2AIObj.game.Data.MapObj(0).MapHeight) Then
                game.DC2AIObj.SetTempHexNeighbours()
            End If
        End If

        ' An OrderUnit index past UnitCounter is reset to -1, so later UnitObj(OrderUnit) lookups
        ' do not run past the unit list.
        If game.EditObj.OrderUnit > game.Data.UnitCounter Then
            game.EditObj.OrderUnit = -1
        End If

        ' The map sub-part fills the whole window at offset 0,0. Its zoom level comes from
        ' tZoomLevel, which defaults to -2.
        MapId = AddSubPart(New MapPartClass(tGame.ScreenWidth - tminwidth, tGame.ScreenHeight - tminheight, tGame, False, tZoomLevel, False), 0, 0, tGame.ScreenWidth - tminwidth, tGame.ScreenHeight - tminheight, 0)

        ' A fresh empty repaint list and no active hover overlay, so the first CheckMovePath call
        ' starts from a clean state.
        game.EditObj.TempCoordList = New CoordList
        game.EditObj.mouseOverActive = False


        ' Initial full paint of the map sub-part, so a picture exists before the first timer tick.
        SubPartList(SubpartNr(MapId)).Paint()


        mapframe = True

        ' -1 never equals a real hex coordinate or unit index, so the first hover comparison in
        ' CheckMovePath always counts as a change.
        lastMouseOverX = -1

        lastUnitSelected = -1



    End Sub
    ''' <summary>
    ''' No tooltip is shown over the map; the override is empty.
    ''' </summary>
    Public Overrides Sub HandleToolTip(ByVal x As Integer, ByVal y As Integer)


    End Sub
    ''' <summary>
    ''' Runs once per timer tick. It throttles ticks at Zoom 1, turns a pending ScrollDir into a
    ''' single scroll step through HandleKeyPress, and drives the battle countdown that ends in
    ''' CombatClass.Init. The battle paths return a flag of True. The idle path returns False so the
    ''' caller knows nothing changed.
    ''' </summary>
    Public Overrides Function handleTimer() As WindowReturnClass
        Dim ecounterhex As Integer
        Dim oldVolume2 As Integer


        handleTimer = New WindowReturnClass

        ' At Zoom 1 the counter goes 1, 0, 1, 0. Ticks that reach 1 exit with an empty result, so
        ' the rest of the method runs on every second tick only.
        If game.EditObj.Zoom = 1 Then
            ZoomTimer += 1
            If ZoomTimer = 1 Then
                Exit Function
            Else
                ZoomTimer = 0
            End If
        End If

        ' A minimized window does no work, unless a battle countdown is running; that countdown
        ' must keep advancing to reach its combat start.
        If (game.FormRef.WindowState = FormWindowState.Minimized) And (game.EditObj.BattleTimerActive = False) Then Exit Function

        ' After a popup returns in uds mode, this tick only refreshes. DoRefresh then handles
        ' udsReturnFromPopup and clears it at its end, so the next tick goes on normally.
        If game.Data.RuleVar(701) >= 1 And game.EditObj.udsReturnFromPopup Then
            DoRefresh()
            Exit Function
        End If

        ' lastscroll is reset to Now on every tick without a pending scroll or while a battle
        ' runs. When a scroll does arrive, the difference below measures the time since the last
        ' idle tick.
        Dim newscrolltime As DateTime = Now
        If (game.EditObj.ScrollDir > 0) And game.EditObj.BattleTimerActive = False Then
        Else
            lastscroll = Now
        End If

        'time since the last scroll step
        Dim stimer As TimeSpan = newscrolltime.Subtract(lastscroll)
        ' Only milliseconds plus whole seconds times 1000 are counted; minutes are dropped. For
        ' example, a gap of 1.25 s gives 250 + 1000 = 1250. On a scroll tick lastscroll comes from
        ' an earlier tick, so the value is at least 0 and the >= 0 tests below pass.
        ecounterhex = stimer.Milliseconds + stimer.Seconds * 1000


        ' Each ScrollDir value is cleared before it is handled, so one request gives one step.
        ' Values 1, 2, 3 and 4 are forwarded to HandleKeyPress as 38, 39, 40 and 37, and its
        ' result becomes this tick's result.
        If game.EditObj.ScrollDir = 1 And game.EditObj.BattleTimerActive = False And ecounterhex >= 0 Then
            game.EditObj.ScrollDir = 0
            Return Me.HandleKeyPress(38)
        End If
        If game.EditObj.ScrollDir = 2 And game.EditObj.BattleTimerActive = False And ecounterhex >= 0 Then
            game.EditObj.ScrollDir = 0
            Return Me.HandleKeyPress(39)
        End If
        If game.EditObj.ScrollDir = 3 And game.EditObj.BattleTimerActive = False And ecounterhex >= 0 Then
            game.EditObj.ScrollDir = 0
            Return Me.HandleKeyPress(40)
        End If
        If game.EditObj.ScrollDir = 4 And game.EditObj.BattleTimerActive = False And ecounterhex >= 0 Then
            game.EditObj.ScrollDir = 0
            Return Me.HandleKeyPress(37)
        End If


        ' Nothing is animated while the AI thread runs; such ticks fall through to the idle
        ' result.
        If game.AIThreadRunning = False Then
            If game.EditObj.BattleTimerActive = True Then

                ' On the first animation frame (BattleAnimNr 0) a sound plays at half the Volume2
                ' setting, for example 80 becomes 40. The old value is restored right after. Mode
                ' 33 in either udsUnitOrderMode or OrderType skips the sound.
                If game.EditObj.BattleAnimNr = 0 And game.EditObj.udsUnitOrderMode <> 33 And game.EditObj.OrderType <> 33 Then
                    oldVolume2 = game.EditObj.Volume2
                    game.EditObj.Volume2 = game.EditObj.Volume2 / 2
                    If game.EditObj.SoundOn = True Then
                        PlayAWave(game.AppPath & "sound/blow.wav", game.EditObj, False, 0)
                    End If
                    game.EditObj.Volume2 = oldVolume2
                End If


                ' BattleTimer is set one second ahead by PopUpRefresh or by the landing code in
                ' HandleMouseClick. Once the current time passes it, the countdown ends and combat
                ' starts. Until then each tick draws one more animation frame.
                If System.DateTime.Compare(System.DateTime.Now, game.EditObj.BattleTimer) > 0 Then
                    game.EditObj.BattleTimerActive = False
                    game.EditObj.BattleAnimNr = 0

                    'ok start battle now
                    game.TempCombat = New CombatClass(game, False)


                    ' The target hex was stored by the order or popup that armed the timer.
                    Dim targetcoord As Coordinate
                    targetcoord = New Coordinate
                    targetcoord.x = game.EditObj.TargetX
                    targetcoord.y = game.EditObj.TargetY
                    targetcoord.map = game.EditObj.TargetMap

                    ' When no explicit OrderType is set, a positive udsUnitOrderMode is used as
                    ' the order type passed to Init.
                    If game.EditObj.OrderType = 0 Then
                        If game.EditObj.udsUnitOrderMode > 0 Then
                            game.EditObj.OrderType = game.EditObj.udsUnitOrderMode
                        End If
                    End If

                    ' A TargetX of -1, as PopUpRefresh leaves it, means there is no target. In
                    ' that case the order type is cleared and the tick only asks for a redraw.
                    If targetcoord.x > -1 Then

                        Dim battleOrderResult As OrderResult

                        ' Init gets the target hex, the attacking units in TempUnitList and the
                        ' order type. On success, with RuleVar(839) set to 1, popup 7 is requested
                        ' through command (5,14) with PopUpRefresh as its callback. Otherwise
                        ' command (3,5) is queued.
                        battleOrderResult = game.TempCombat.Init(targetcoord, 1, game.EditObj.TempUnitList, game.EditObj.OrderType, False, False, False)
                        If battleOrderResult.OK Then
                            If game.Data.RuleVar(839) = 1 Then
                                game.EditObj.PopupValue = 7
                                handleTimer.AddCommand(5, 14)
                                game.EditObj.MyDelegate = AddressOf PopUpRefresh
                                handleTimer.SetFlag(True)
                                Return handleTimer
                            Else
                                handleTimer.AddCommand(3, 5)
                                handleTimer.SetFlag(True)
                                Return handleTimer
                            End If

                        End If
                    Else
                        game.EditObj.OrderType = 0
                    End If

                    ' Reached when Init fails or there was no target; the countdown has already
                    ' been switched off above.
                    handleTimer.SetFlag(True)
                    Return handleTimer
                Else
                    ' The frame number grows by 2 each tick and stops at 32: 0, 2, 4, ..., 30, 32,
                    ' 32. Frame 0 is the one that played the sound above.
                    game.EditObj.BattleAnimNr += 2

                    If game.EditObj.BattleAnimNr > 32 Then game.EditObj.BattleAnimNr = 32

                    ' Only the target hex is repainted, at alpha 255. An empty active
                    ' TempCoordList is left behind, so the next full paint has nothing extra to
                    ' redraw.
                    SubPartList(SubpartNr(MapId)).PaintCoordinate(Nothing, game.EditObj.TargetX, game.EditObj.TargetY, game.EditObj.MapSelected, 255, Nothing)
                    game.EditObj.TempCoordList = New CoordList
                    game.EditObj.TempCoordList.active = True

                    PaintCurrentBitmap(MapId)

                    handleTimer.SetFlag(True)

                    ' Which set of redraw command pairs follows depends on RuleVar(839). The same
                    ' switch picks between the two redraw lists throughout this class.
                    If game.Data.RuleVar(839) = 0 Then
                        handleTimer.AddCommand(4, 66)
                    Else
                        handleTimer.AddCommand(4, 67)
                        handleTimer.AddCommand(4, 68)
                        handleTimer.AddCommand(4, 9)
                    End If

                    Return handleTimer
                End If
            End If

        End If


        ' No scroll, no popup return and no battle frame: the result tells the caller there is
        ' nothing to redraw.
        handleTimer.SetFlag(False)
        Return handleTimer

    End Function
    ''' <summary>
    ''' Handles a key number. It covers scrolling by moving CornerX/CornerY, next and previous unit,
    ''' toggling and resetting cycle order, and a debug memory dump. A scroll is clamped against the
    ''' map edges, or wrapped on looping maps, and is then shown by shifting the existing map image
    ''' one step instead of repainting the whole map.
    ''' </summary>
    Public Overrides Function HandleKeyPress(ByVal nr As Integer, Optional ByVal fromTimer As Boolean = False) As WindowReturnClass
        Dim OnlyChangeMouseCursor As Boolean
        Dim deltaX As Integer
        Dim ctr As Integer
        Dim ctr2 As Integer
        Dim oldCornerX As Integer
        Dim oldCornerY As Integer

        Dim cornerUnit As Integer

        Dim previousUnit As Integer

        Dim tempUnit As Integer

        Dim tempUnit2 As Integer
        Dim dum1 As Integer

        Dim maxX As Integer
        Dim maxY As Integer
        Dim topx As Integer
        Dim topy As Integer

        Dim TheCoordinate As Coordinate

        Dim ReturnCommand As New WindowReturnClass

        'a key press while the battle timer runs is ignored
        If game.EditObj.BattleTimerActive Then

            Return ReturnCommand

        End If

        ' Becomes True only when a scroll key really moved the corner. It selects the
        ' shift-and-redraw path at the end of the method.
        OnlyChangeMouseCursor = False

        ' Saved so the edge checks below can undo a move, and so the final comparison can tell
        ' whether the corner changed at all.
        oldCornerX = game.CornerX
        oldCornerY = game.CornerY


        'If the keypress is 46, then show some infos about RAM usage in a message.
        If game.EventRelatedObj.Helper_IsDebug() AndAlso nr = 46 Then

            ' Both sizes are in KB, and the total is divided by 1000 to show MB. For example,
            ' 300000 KB + 200000 KB shows as 500 MB.
            Dim client_logs_RAM_used_in_KB As Integer = game.FormRef.GetMemorySize()
            Dim BitmapStoreMemoryKB As Integer = BitmapStore.GetMemorySize()

            MsgBox("Memory Used Right Now by GUI (" & Str(client_logs_RAM_used_in_KB) & "KB) + Bitmapstore (" & Str(BitmapStoreMemoryKB) & "KB) =" & Str(CInt((client_logs_RAM_used_in_KB + BitmapStoreMemoryKB) / 1000)) & "MB. (Will write log files after you press OK)", MsgBoxStyle.OkOnly, "Shadow Empire : Planetary Conquest")

            Dim fs As System.IO.StreamWriter

            ' File.CreateText replaces any earlier log with the same scenario name. Each file name
            ' is written after a line break, so the file begins with an empty line.
            fs = System.IO.File.CreateText(game.AppPath & "logs/" & game.Data.Name & "_missingsystemgraphics.txt")

            ' The bitmap store index runs from 0 to Counter inclusive.
            For ctr = 0 To BitmapStore.Counter
                'system graphics that are only a 1x1 placeholder
                If BitmapStore.tmpIsSystem(ctr) And BitmapStore.GetWidth(ctr, 0) = 1 And BitmapStore.Getheight(ctr, 0) = 1 Then
                    fs.Write(vbCrLf)
                    fs.Write(BitmapStore.tmpFileName(ctr))
                End If
            Next ctr
            fs.Close()



            ' The second log lists every bitmap not flagged as system, in the same
            ' one-name-per-line format.
            fs = System.IO.File.CreateText(game.AppPath & "logs/" & game.Data.Name & "_presentscenariographics.txt")

            For ctr = 0 To BitmapStore.Counter
                If Not BitmapStore.tmpIsSystem(ctr) Then
                    fs.Write(vbCrLf)
                    fs.Write(BitmapStore.tmpFileName(ctr))
                End If
            Next ctr
            fs.Close()

        End If

        ' 39 moves the view corner one column right with no check here. The width check after the
        ' key branches undoes the move when the view would pass the map's right side.
        If nr = 39 Then
            game.CornerX = game.CornerX + 1
            OnlyChangeMouseCursor = True
        End If
        ' 37 moves left when CornerX is above 0. It also moves left on a looping map when
        ' RuleVar(329) is 0 or Round is above 0, so the corner may go negative.
        If nr = 37 And (game.CornerX > 0 Or (game.Data.MapObj(game.EditObj.MapSelected).MapLoop = True And (game.Data.RuleVar(329) = 0 Or game.Data.Round > 0))) Then
            game.CornerX = game.CornerX - 1
            ' The corner is clamped back to 0 unless the map loops with RuleVar(329) other than 1
            ' and Round other than 0. Only then does a negative value survive, for the wrap step
            ' below.
            If 0 > game.CornerX And (game.Data.MapObj(game.EditObj.MapSelected).MapLoop = False Or (game.Data.RuleVar(329) = 1 Or game.Data.Round = 0)) Then game.CornerX = 0
            OnlyChangeMouseCursor = True
        End If
        ' 40 moves down one row. The height check below undoes the move past the bottom.
        If nr = 40 Then
            game.CornerY = game.CornerY + 1
            OnlyChangeMouseCursor = True
        End If
        ' 38 moves up only while CornerY is above -1, so the corner never goes below -1.
        If nr = 38 And game.CornerY > -1 Then
            game.CornerY = game.CornerY - 1
            If game.CornerY < -1 Then game.CornerY = -1
            OnlyChangeMouseCursor = True
        End If

        'next unit
        If nr = 57 And game.EditObj.layerUnits = True Then

            ' NextCycleUnit with True gives the next unit in cycle order. An unchanged index or -1
            ' means there is nothing to switch to, and the key returns an empty result.
            cornerUnit = game.HandyFunctionsObj.NextCycleUnit(game.EditObj.UnitSelected, True)

            If cornerUnit <> game.EditObj.UnitSelected And cornerUnit > -1 Then

                ' OldUnit keeps the previous selection so DrawLayersAndSuch can find and clear
                ' that unit's overlays.
                game.EditObj.OldUnit = game.EditObj.UnitSelected

                game.EditObj.UnitSelected = cornerUnit
                game.EditObj.se1_SelectAssetButton = -1
                game.SelectX = game.Data.UnitObj(cornerUnit).X
                game.SelectY = game.Data.UnitObj(cornerUnit).Y

                oldCornerX = game.CornerX
                oldCornerY = game.CornerY

                ' Moves the view corner so the chosen unit's hex is brought into view.
                game.HandyFunctionsObj.SetcornerXY2(game.Data.UnitObj(cornerUnit).X, game.Data.UnitObj(cornerUnit).Y, True)


                ' Rotates map 0's unit list for that hex until the chosen unit is at index 0. Each
                ' pass takes the entry at index UnitCounter, shifts entries 0 to UnitCounter-1 up
                ' one place, and puts the taken entry at index 0. For example, [4,7,9] with target
                ' 9 becomes [9,4,7] after one pass. The loop relies on the unit being in that
                ' hex's list.
                tempUnit = 0
                tempUnit2 = cornerUnit
                While game.Data.MapObj(tempUnit).HexObj(game.SelectX, game.SelectY).UnitList(0) <> tempUnit2
                    dum1 = game.Data.MapObj(tempUnit).HexObj(game.SelectX, game.SelectY).UnitList(game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).UnitCounter)
                    tempUnit = 0
                    If game.Data.MapObj(tempUnit).HexObj(game.SelectX, game.SelectY).UnitCounter > 0 Then
                        For ctr = game.Data.MapObj(tempUnit).HexObj(game.SelectX, game.SelectY).UnitCounter To 1 Step -1
                            game.Data.MapObj(tempUnit).HexObj(game.SelectX, game.SelectY).UnitList(ctr) = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).UnitList(ctr - 1)
                        Next ctr
                    End If
                    game.Data.MapObj(tempUnit).HexObj(game.SelectX, game.SelectY).UnitList(0) = dum1
                End While


                ' outOfWindowCall True makes UdsClickUnit skip its own paints and commands. The
                ' repaint comes from DoRefresh and from the command pairs queued here.
                UdsClickUnit(game.Data.UnitObj(cornerUnit).X, game.Data.UnitObj(cornerUnit).Y, 0, True)

                ' These four pairs form the standard redraw set. The unit-cycling and cycle-order
                ' keys queue them in the same order.
                ReturnCommand.AddCommand(4, 69)
                ReturnCommand.AddCommand(4, 67)
                ReturnCommand.AddCommand(4, 68)
                ReturnCommand.AddCommand(4, 9)


                DoRefresh()

                ReturnCommand.SetFlag(True)

                Return ReturnCommand
            End If
            ' No other unit was found: the result is empty, with its default flag.
            Return ReturnCommand
        End If
        'previous unit
        If nr = 56 And game.EditObj.layerUnits = True Then

            ' The same steps as the next-unit branch, but with False for the previous unit. Here a
            ' missing unit does not return early; it falls through to the remaining checks, which
            ' end with an empty result because the corner did not move.
            previousUnit = game.HandyFunctionsObj.NextCycleUnit(game.EditObj.UnitSelected, False)

            If previousUnit <> game.EditObj.UnitSelected And previousUnit > -1 Then

                game.EditObj.OldUnit = game.EditObj.UnitSelected

                game.EditObj.UnitSelected = previousUnit
                game.SelectX = game.Data.UnitObj(previousUnit).X
                game.SelectY = game.Data.UnitObj(previousUnit).Y

                oldCornerX = game.CornerX
                oldCornerY = game.CornerY

                game.HandyFunctionsObj.SetcornerXY2(game.Data.UnitObj(previousUnit).X, game.Data.UnitObj(previousUnit).Y, True)


                ' The same rotation as above brings the chosen unit to the front of map 0's list
                ' for that hex.
                tempUnit = 0
                tempUnit2 = previousUnit
                While game.Data.MapObj(tempUnit).HexObj(game.SelectX, game.SelectY).UnitList(0) <> tempUnit2
                    dum1 = game.Data.MapObj(tempUnit).HexObj(game.SelectX, game.SelectY).UnitList(game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).UnitCounter)
                    tempUnit = 0
                    If game.Data.MapObj(tempUnit).HexObj(game.SelectX, game.SelectY).UnitCounter > 0 Then
                        For ctr = game.Data.MapObj(tempUnit).HexObj(game.SelectX, game.SelectY).UnitCounter To 1 Step -1
                            game.Data.MapObj(tempUnit).HexObj(game.SelectX, game.SelectY).UnitList(ctr) = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).UnitList(ctr - 1)
                        Next ctr
                    End If
                    game.Data.MapObj(tempUnit).HexObj(game.SelectX, game.SelectY).UnitList(0) = dum1
                End While

                UdsClickUnit(game.Data.UnitObj(previousUnit).X, game.Data.UnitObj(previousUnit).Y, 0, True)

                ReturnCommand.AddCommand(4, 69)
                ReturnCommand.AddCommand(4, 67)
                ReturnCommand.AddCommand(4, 68)
                ReturnCommand.AddCommand(4, 9)


                DoRefresh()

                ReturnCommand.SetFlag(True)

                Return ReturnCommand
            End If
        End If

        ' 48 flips the sign of the selected unit's cycleOrder, for units of the regime whose turn
        ' it is. A value of 0 is first given one by SetCycleOrder. Negative becomes positive and
        ' positive becomes negative, so 5 becomes -5 and -5 becomes 5.
        If nr = 48 And game.EditObj.layerUnits = True AndAlso game.EditObj.UnitSelected > -1 AndAlso game.Data.UnitObj(game.EditObj.UnitSelected).Regime = game.Data.Turn Then

            ' tempUnit2 is reused here as the new-state marker: 1 means the order became positive,
            ' 2 means it became negative.
            tempUnit2 = 0

            'checking unit's cycle status, and then choose the new status depending on it..
            If game.Data.UnitObj(game.EditObj.UnitSelected).cycleOrder = 0 Then game.HandyFunctionsObj.SetCycleOrder(game.EditObj.UnitSelected)

            If game.Data.UnitObj(game.EditObj.UnitSelected).cycleOrder < 0 Then
                tempUnit2 = 1
                game.Data.UnitObj(game.EditObj.UnitSelected).cycleOrder = System.Math.Abs(game.Data.UnitObj(game.EditObj.UnitSelected).cycleOrder)
            Else
                tempUnit2 = 2
                game.Data.UnitObj(game.EditObj.UnitSelected).cycleOrder = -System.Math.Abs(game.Data.UnitObj(game.EditObj.UnitSelected).cycleOrder)
            End If

            'check if unit is HQ, maybe put the whole division into the new status..
            If game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ AndAlso game.Data.HistoricalUnitObj(game.Data.UnitObj(game.EditObj.UnitSelected).Historical).Type = 5 Then
                ' Every unit whose HQ is the selected unit takes the same sign but keeps its own
                ' magnitude. For example, a subordinate at 3 becomes -3 when the HQ goes negative.
                ' This happens only when the HQ's historical unit has Type 5.
                For ctr = 0 To game.Data.UnitCounter
                    If game.Data.UnitObj(ctr).HQ = game.EditObj.UnitSelected Then
                        If tempUnit2 = 1 Then
                            game.Data.UnitObj(ctr).cycleOrder = System.Math.Abs(game.Data.UnitObj(ctr).cycleOrder)
                        ElseIf tempUnit2 = 2 Then
                            game.Data.UnitObj(ctr).cycleOrder = -System.Math.Abs(game.Data.UnitObj(ctr).cycleOrder)
                        End If
                    End If
                Next
            End If


            ' The redraw pairs and DoRefresh make the changed cycle marks visible.
            ReturnCommand.AddCommand(4, 69)
            ReturnCommand.AddCommand(4, 67)
            ReturnCommand.AddCommand(4, 68)
            ReturnCommand.AddCommand(4, 9)

            DoRefresh()

            ReturnCommand.SetFlag(True)

            Return ReturnCommand

        End If

        ' 81 makes every negative cycleOrder positive again, for units of the current regime with
        ' PreDef -1 and a Historical index.
        If nr = 81 And game.EditObj.layerUnits = True Then
            'cycle status reset for all units.
            For ctr = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(ctr).Regime = game.Data.Turn And game.Data.UnitObj(ctr).PreDef = -1 And game.Data.UnitObj(ctr).Historical > -1 AndAlso game.Data.UnitObj(ctr).cycleOrder < 0 Then
                    game.Data.UnitObj(ctr).cycleOrder = System.Math.Abs(game.Data.UnitObj(ctr).cycleOrder)
                End If
            Next

            ReturnCommand.AddCommand(4, 69)
            ReturnCommand.AddCommand(4, 67)
            ReturnCommand.AddCommand(4, 68)
            ReturnCommand.AddCommand(4, 9)

            DoRefresh()

            ReturnCommand.SetFlag(True)

            Return ReturnCommand

        End If

        ' deltaX stays 0, so maxY is computed from the full bitmap height.
        deltaX = 0

        ' Number of hex columns and rows that fit the bitmap, with steps of 30 and 24 pixels
        ' scaled by Zoom+2. For example, a 1720 x 1080 bitmap at Zoom 0 gives Int(1720/60) = 28
        ' columns and Int(1080/48) = 22 rows.
        maxX = Int(OwnBitmap.Width / (30 * (game.EditObj.Zoom + 2)))

        maxY = Int((OwnBitmap.Height - deltaX) / (24 * (game.EditObj.Zoom + 2)))


        'meaning available corner left
        topx = game.Data.MapObj(game.EditObj.MapSelected).MapWidth - game.CornerX + 2

        'meaning available corner above
        If game.Data.RuleVar(839) = 1 Then
            ' Rows left below the corner, with a margin: MapHeight - CornerY + 4, plus 4 more when
            ' RuleVar(839) is 1. For example, height 80 and CornerY 70 give 18 rows, against 14 in
            ' the other branch.
            topy = game.Data.MapObj(game.EditObj.MapSelected).MapHeight + 4 - game.CornerY + 4
        Else
            topy = (game.Data.MapObj(game.EditObj.MapSelected).MapHeight - game.CornerY + 4)
        End If


        ' Zoom 1 allows 3 fewer columns, and Zoom -1 three more, before the right edge stops a
        ' scroll.
        If game.EditObj.Zoom = 1 Then
            maxX = maxX - 3
        End If
        If game.EditObj.Zoom = -1 Then
            maxX = maxX + 3
        End If


        ' A rightward move is undone when more columns fit than remain (maxX > topx, where topx =
        ' MapWidth - CornerX + 2) and the map is not wrapping. For example, with width 100 and
        ' maxX 28, moving to CornerX 75 gives topx 27, so the corner returns to 74. Because the
        ' corner ends up unchanged, the True set here is cancelled below.
        If game.CornerX > oldCornerX AndAlso maxX > topx And (game.Data.MapObj(game.EditObj.MapSelected).MapLoop = False Or (game.Data.RuleVar(329) = 1 Or game.Data.Round = 0)) Then
            OnlyChangeMouseCursor = True
            game.CornerX = oldCornerX

        End If

        'wrap around on looping maps
        If game.Data.RuleVar(329) = 0 And game.Data.Round > 0 Then
            ' On a looping map the corner wraps around: -1 becomes MapWidth, and MapWidth+1
            ' becomes 0. For example, with width 99, -1 becomes 99 and 100 becomes 0.
            If game.Data.MapObj(game.EditObj.MapSelected).MapLoop AndAlso 0 > game.CornerX Then
                game.CornerX = game.Data.MapObj(game.EditObj.MapSelected).MapWidth + (game.CornerX + 1)
            End If

            If game.Data.MapObj(game.EditObj.MapSelected).MapLoop AndAlso (game.CornerX > game.Data.MapObj(game.EditObj.MapSelected).MapWidth) Then
                game.CornerX = game.CornerX - (game.Data.MapObj(game.EditObj.MapSelected).MapWidth + 1)
            End If
        End If

        ' A downward move is undone when more rows fit than remain; this is the vertical
        ' counterpart of the column check.
        If game.CornerY > oldCornerY AndAlso maxY > topy Then
            OnlyChangeMouseCursor = True
            game.CornerY = oldCornerY

        End If

        ' A key that left the corner unchanged, because it was blocked or was not a scroll key,
        ' returns an empty result below.
        If (game.CornerX = oldCornerX) And (game.CornerY = oldCornerY) Then OnlyChangeMouseCursor = False

        If OnlyChangeMouseCursor = True Then
            ' The existing map image is shifted one step opposite to the corner move instead of
            ' being fully repainted. For example, the corner moving right (39) shifts the image
            ' left.
            If nr = 39 Then SubPartList(SubpartNr(MapId)).ShiftLeft()
            If nr = 37 Then SubPartList(SubpartNr(MapId)).ShiftRight()
            If nr = 40 Then SubPartList(SubpartNr(MapId)).ShiftUp()
            If nr = 38 Then SubPartList(SubpartNr(MapId)).ShiftDown()

            ' After the shift, a different hex lies under the last known mouse position. The hover
            ' hex and its move path are therefore recomputed from FormRef.LastMouseX/Y.
            TheCoordinate = SubPartList(ctr2).ClickMap(game.FormRef.LastMouseX - SubPartX(0), game.FormRef.LastMouseY - SubPartY(0))

            If TheCoordinate.onmap = True Then

                game.EditObj.MouseOverX = TheCoordinate.x
                game.EditObj.MouseOverY = TheCoordinate.y

                CheckMovePath(0)

            End If

            ReturnCommand.SetFlag(True)
            ' While OrderType is 9 the flag is set but no redraw pairs are queued.
            If game.EditObj.OrderType <> 9 Then
                If game.Data.RuleVar(839) = 0 Then
                    ReturnCommand.AddCommand(4, 18)
                    ReturnCommand.AddCommand(4, 66)
                Else
                    ' With RuleVar(839) at 1 these pairs use 999 in place of 4, and
                    ' PurelyOrderRedrawRefresh is set between them, as HandleMouseMove also does.
                    ReturnCommand.AddCommand(999, 67)
                    game.EditObj.PurelyOrderRedrawRefresh = True
                    ReturnCommand.AddCommand(999, 68)
                    ReturnCommand.AddCommand(999, 9)
                End If
            End If

            Return ReturnCommand

        Else
            Return ReturnCommand
        End If


    End Function
    ''' <summary>
    ''' Repaints the map and its overlay layers for the current order state, then refreshes the
    ''' hover path. The repaint chosen depends on order type 26 or AIMoving, an open history window,
    ''' ShowAirRange, and the uds mode (RuleVar(701)) together with the popup-return flag. That flag
    ''' is cleared at the end in every path.
    ''' </summary>
    Public Overrides Sub DoRefresh()

        ' In Round 0 the cache flag is simply turned off. After that, a set flag is checked
        ' against the current string list sizes.
        If game.Data.Round = 0 Then
            game.EditObj.se1_map_data3cache_set = False
        ElseIf game.EditObj.se1_map_data3cache_set Then

            Dim highestdataslot As Integer
            Dim highestReconvalue As Integer

            'checks string ids in case the cache sizes need adjusting:
            Dim stringCounter2 As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 143, 0, 0))
            Dim stringCounterRecon As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 123, 0, 0))

            ' highestdataslot is the largest value in column 0 of the first list plus 5, so never
            ' below 5. It is then raised to the highest regime id. For example, a highest value of
            ' 12 with regime ids up to 20 gives 20.
            highestdataslot = System.Math.Max(0, game.Data.StringListObj(stringCounter2).GetHighestValue(0, False)) + 5

            For ctr2 As Integer = 0 To game.Data.RegimeCounter
                If game.Data.RegimeObj(ctr2).id > highestdataslot Then highestdataslot = game.Data.RegimeObj(ctr2).id
            Next ctr2


            ' Same rule for the second list: its highest value plus 5, at least 5.
            highestReconvalue = System.Math.Max(0, game.Data.StringListObj(stringCounterRecon).GetHighestValue(0, False)) + 5


            ' The flag is cleared when either cache array is too small for these sizes. For
            ' example, cacheDipClear with upper bound 15 fails against a highestdataslot of 20.
            If game.CustomBitmapObj.cacheDipClear.GetUpperBound(0) < highestdataslot Then
                game.EditObj.se1_map_data3cache_set = False
            ElseIf game.CustomBitmapObj.cacheZoneRecon.GetUpperBound(1) < highestReconvalue Then
                game.EditObj.se1_map_data3cache_set = False
            End If

        End If

        game.EditObj.se1_map_data3cache_set = False ' the cache stays disabled, online updating has priority


        ' During AI moves or order type 26, only a plain repaint with an empty list is done, and
        ' the hover path step at the end is skipped.
        If game.EditObj.OrderType = 26 Or game.EditObj.AIMoving Then
            game.EditObj.TempCoordList = New CoordList
            If IsNothing(SubPartList(0)) = False Then
                SubPartList(0).Paint()
            End If


        ElseIf game.FormRef.Screeny.WindowPresent(GetType(HistoryWindowClass2)) = True Then 'the history window takes care of the screen itself
            game.EditObj.TempCoordList = New CoordList
            If IsNothing(SubPartList(0)) = False Then
                SubPartList(0).Paint()
            End If

        Else
            ' With air range shown, a pending order empties the list and repaints. Then, on a
            ' human regime's turn with no order, DrawLayersAndSuch(False) recomputes the layers.
            ' The map is painted only when it returns False, because a True result means it
            ' already repainted.
            If game.EditObj.ShowAirRange = True Then
                If game.EditObj.OrderType > 0 Then
                    game.EditObj.TempCoordList = New CoordList
                    If IsNothing(SubPartList(0)) = False Then
                        SubPartList(0).Paint()
                    End If
                End If

                ' A Turn of -1 means no regime has the turn; the map is repainted with an empty
                ' list.
                If game.Data.Turn > -1 Then
                    If game.Data.RegimeObj(game.Data.Turn).AI = False And game.EditObj.OrderType = 0 Then
                        If Not IsNothing(SubPartList(0)) AndAlso Not DrawLayersAndSuch(False) Then 'Draw Supply and Air Ranges
                            SubPartList(SubpartNr(MapId)).Paint()
                        End If
                    End If
                Else
                    game.EditObj.TempCoordList = New CoordList
                    If IsNothing(SubPartList(0)) = False Then
                        SubPartList(0).Paint()
                    End If


                End If
            ElseIf game.Data.RuleVar(701) >= 1 And game.EditObj.UnitSelected > -1 Then

                'return from a movement order popup.
                If game.EditObj.udsReturnFromPopup = True Then

                    ' Returning from a popup rebuilds the layers and the selected unit's order
                    ' view. UdsClickUnit is called with outOfWindowCall True so it does not paint,
                    ' and the single paint happens here.
                    game.EditObj.udsReturnFromPopup = False

                    DrawLayersAndSuch(False)
                    UdsClickUnit(game.Data.UnitObj(game.EditObj.UnitSelected).X, game.Data.UnitObj(game.EditObj.UnitSelected).Y, 0, True)

                    If IsNothing(SubPartList(0)) = False Then
                        SubPartList(0).Paint()
                    End If

                Else
                    ' The normal case with a unit selected: the list is emptied, the supply layer
                    ' is recomputed when shown, and the map is painted and pushed out.
                    game.EditObj.TempCoordList = New CoordList
                    If game.EditObj.ShowLISRange = True Then DrawLayersAndSuch(False)
                    If IsNothing(SubPartList(0)) = False Then
                        SubPartList(0).Paint()
                    End If
                    PaintCurrentBitmap(MapId)
                End If
            ElseIf game.Data.RuleVar(701) >= 1 And game.EditObj.udsUnitOrderMode = 36 Then
                ' Mode 36 with no unit selected follows the same return handling, but UdsClickUnit
                ' gets the selected hex instead of a unit's position.
                If game.EditObj.udsReturnFromPopup = True Then
                    game.EditObj.udsReturnFromPopup = False
                    DrawLayersAndSuch(False)
                    UdsClickUnit(game.SelectX, game.SelectY, 0, True)
                    If IsNothing(SubPartList(0)) = False Then
                        SubPartList(0).Paint()
                    End If
                Else
                    If game.EditObj.ShowLISRange = True Then DrawLayersAndSuch(False)
                    If IsNothing(SubPartList(0)) = False Then
                        SubPartList(0).Paint()
                    End If

                End If
            Else
                ' In uds mode with nothing selected and no mode 36, any pending order is cancelled
                ' here before the repaint.
                If game.Data.RuleVar(701) >= 1 Then
                    game.EditObj.OrderType = 0

                    game.HandyFunctionsObj.RedimTempValue(9999, Nothing) 'to stop our supply preview ;)
                End If

                game.EditObj.TempCoordList = New CoordList
                If game.EditObj.ShowLISRange = True Then DrawLayersAndSuch(False)
                If IsNothing(SubPartList(0)) = False Then
                    SubPartList(0).Paint()
                End If
            End If

            ' Redraws the hover path for the state just painted.
            CheckMovePath(0)
        End If

        ' Cleared in every path, so one popup return triggers one special refresh.
        game.EditObj.udsReturnFromPopup = False

    End Sub
    ''' <summary>
    ''' Sets up the order display for udsUnitOrderMode after a click. It fills TempCoordList with
    ''' hexes to repaint and, for range orders, computes TempValue/TempValueSpecial grids of valid
    ''' targets. TempCoordListLastMove carries this display's hexes to the next call so they can be
    ''' repainted away. tx,ty,tmap is an extra hex to repaint. With outOfWindowCall True nothing is
    ''' painted and no commands are queued. With no As clause the return type is Object; it holds a
    ''' WindowReturnClass.
    ''' </summary>
    Function UdsClickUnit(ByVal tx As Integer, ByVal ty As Integer, ByVal tmap As Integer, ByVal outOfWindowCall As Boolean)

        Dim TheUnit As Boolean
        Dim HasOtherUnit As Boolean
        Dim AddRange As Boolean
        Dim Canarty As Boolean
        Dim CanAirBattle As Boolean

        Dim ReturnCommand As New WindowReturnClass

        Dim nx As Integer
        Dim ny As Integer
        Dim DeltaX As Integer
        Dim DeltaY As Integer

        Dim TheWeight As Integer
        Dim TheWeightOri As Integer
        Dim UnitRange As Integer

        Dim UnitAirRange As Integer

        Dim ReductPoints As Integer
        Dim ReductController As Integer
        Dim CounterWho As Integer

        Dim xMiniNine As Integer
        Dim xPlusNine As Integer
        Dim yMiniNine As Integer
        Dim yPlusNine As Integer

        Dim DeltaXNeg As Integer
        Dim DeltaXPos As Integer
        Dim DeltaYNeg As Integer
        Dim DeltaYPos As Integer
        Dim x As Integer
        Dim y As Integer
        Dim doAdd As Boolean
        Dim myDistance As Integer

        Dim cList As CoordList
        Dim ctr2 As Integer
        Dim ctr As Integer
        Dim prepProgram As Integer

        Dim TheCoordinateTemp As Coordinate

        ' Capability flags set below: TheUnit means an own-regime unit is selected, HasOtherUnit
        ' that it has not attacked, AddRange that it has artillery range, and CanAirBattle that it
        ' has air units. Canarty is reused later as the take-off check.
        TheUnit = False
        HasOtherUnit = False
        AddRange = False
        Canarty = False
        CanAirBattle = False




        ' Any mode other than 48 discards the group move paths, so CheckMovePath draws no leftover
        ' group path.
        If game.EditObj.udsUnitOrderMode <> 48 Then game.EditObj.tempGroupMoveCounter = -1

        ' A call from inside the window refreshes the supply layer without clearing the map
        ' (noClearMap True).
        If outOfWindowCall = False Then
            If game.EditObj.ShowLISRange = True Then DrawLayersAndSuch(True)
        End If

        If game.EditObj.UnitSelected > -1 AndAlso game.Data.UnitObj(game.EditObj.UnitSelected).Regime = game.Data.Turn Then
            TheUnit = True

            If Not game.Data.UnitObj(game.EditObj.UnitSelected).DidAttack Then
                HasOtherUnit = True
            End If


            ' AddRange and CanAirBattle both need at least 10 on the lowest AP value. For example,
            ' 9 AP leaves both False even with an artillery range of 3.
            If game.HandyFunctionsObj.GetLowestAp(game.EditObj.UnitSelected, False) >= 10 Then
                If game.HandyFunctionsObj.GetMaxArtRange(game.EditObj.UnitSelected, 0) >= 1 Then
                    AddRange = True
                End If

                If game.HandyFunctionsObj.HasUnitAirSF(game.EditObj.UnitSelected, False, False, False) = True Then

                    CanAirBattle = True

                End If
            End If

        End If

        lastclickleft = Now

        ' Modes 0 and 54 show no order. The previous display's hexes, plus the selected and
        ' clicked hexes, go into the repaint list so they lose their overlays.
        If game.EditObj.udsUnitOrderMode = 0 Or game.EditObj.udsUnitOrderMode = 54 Then

            game.EditObj.OrderUnit = -1

            If IsNothing(game.EditObj.TempCoordListLastMove) Then
                game.EditObj.TempCoordListLastMove = New CoordList
            End If


            ' A non-empty previous list is cloned into the repaint list and then dropped, so it is
            ' repainted exactly once. A counter of -1 means the list is empty.
            If game.EditObj.TempCoordListLastMove.counter > -1 Then

                game.EditObj.TempCoordList = game.EditObj.TempCoordListLastMove.Clone
                game.EditObj.TempCoordListLastMove = Nothing


                game.EditObj.TempCoordList.AddCoord(game.SelectX, game.SelectY, game.EditObj.MapSelected)

                ' A tx of -1 leaves the clicked hex out.
                If tx > -1 Then
                    game.EditObj.TempCoordList.AddCoord(tx, ty, tmap)

                End If

            Else

                game.EditObj.TempCoordList = New CoordList

                game.EditObj.TempCoordList.AddCoord(game.SelectX, game.SelectY, game.EditObj.MapSelected)
                game.EditObj.TempCoordList.AddCoord(tx, ty, tmap)

            End If

            game.EditObj.OrderType = 0

            ' Every branch of this method queues the same four command pairs when called from
            ' inside the window, and then paints the map sub-part.
            If outOfWindowCall = False Then ReturnCommand.AddCommand(4, 9)
            If outOfWindowCall = False Then ReturnCommand.AddCommand(4, 67)
            If outOfWindowCall = False Then ReturnCommand.AddCommand(4, 68)
            If outOfWindowCall = False Then ReturnCommand.AddCommand(4, 69)
            If outOfWindowCall = False Then SubPartList(0).Paint()

        ElseIf game.EditObj.udsUnitOrderMode = 1 Then


            ' Mode 1 with an own unit: MakeMovePrediction fills the move grids and returns the
            ' reachable hexes. They become the repaint list and, cloned, the next LastMove list.
            If TheUnit = True Then
                game.EditObj.OrderUnit = game.EditObj.UnitSelected

                game.EditObj.OrderType = 1


                game.EditObj.TempCoordList = game.HandyFunctionsObj.MakeMovePrediction(game.EditObj.UnitSelected, game.Data.UnitObj(game.EditObj.UnitSelected).X, game.Data.UnitObj(game.EditObj.UnitSelected).Y, game.EditObj.MapSelected, True, False, False, False, False, 0, True, True, False, False, False, False, False, -1, False, True, Nothing)
                game.EditObj.mouseOverActive = False

                ' cList keeps the full prediction for the next call before the first entry is
                ' removed from the repaint list.
                cList = game.EditObj.TempCoordList.Clone

                game.EditObj.TempCoordList.RemoveCoord(0)
                game.EditObj.OrderUnit = game.EditObj.UnitSelected
                game.EditObj.TempCoordList.AddCoord(tx, ty, tmap)

                ' An existing but empty LastMove list drops the repaint list entirely. A non-empty
                ' one is added, so the old move area is repainted as well.
                If IsNothing(game.EditObj.TempCoordListLastMove) = False Then
                    If game.EditObj.TempCoordListLastMove.counter = -1 Then
                        game.EditObj.TempCoordList = New CoordList
                    Else
                        game.EditObj.TempCoordList.AddList(game.EditObj.TempCoordListLastMove)
                    End If

                End If


                If outOfWindowCall = False Then SubPartList(0).Paint()

                game.EditObj.TempCoordListLastMove = cList

                If outOfWindowCall = False Then ReturnCommand.AddCommand(4, 9)
                If outOfWindowCall = False Then ReturnCommand.AddCommand(4, 67)
                If outOfWindowCall = False Then ReturnCommand.AddCommand(4, 68)
                If outOfWindowCall = False Then ReturnCommand.AddCommand(4, 69)
            Else
                ' No own unit selected: if a unit was selected before and an order was pending,
                ' the old area and the clicked hex are repainted and the order is cancelled.
                If game.EditObj.OldUnit > -1 And game.EditObj.OrderType > 0 Then
                    game.EditObj.OrderUnit = -1

                    If IsNothing(game.EditObj.TempCoordListLastMove) = False Then
                        game.EditObj.TempCoordList = game.EditObj.TempCoordListLastMove.Clone
                        ' The selected hex is added only when the old list had entries.
                        If game.EditObj.TempCoordList.counter > -1 Then
                            game.EditObj.TempCoordList.AddCoord(game.SelectX, game.SelectY, game.EditObj.MapSelected)
                        End If

                    Else

                        game.EditObj.TempCoordList = New CoordList

                        game.EditObj.TempCoordList.AddCoord(game.SelectX, game.SelectY, game.EditObj.MapSelected)
                        game.EditObj.TempCoordList.AddCoord(tx, ty, tmap)
                    End If

                    game.EditObj.OrderType = 0

                    If outOfWindowCall = False Then SubPartList(0).Paint()

                    game.EditObj.TempCoordListLastMove = Nothing

                    If outOfWindowCall = False Then ReturnCommand.AddCommand(4, 9)
                    If outOfWindowCall = False Then ReturnCommand.AddCommand(4, 67)
                    If outOfWindowCall = False Then ReturnCommand.AddCommand(4, 68)
                    If outOfWindowCall = False Then ReturnCommand.AddCommand(4, 69)
                Else

                    ' Nothing pending: only the selected and clicked hexes are repainted.
                    game.EditObj.OrderUnit = -1
                    game.EditObj.OrderType = 0

                    game.EditObj.TempCoordList = New CoordList

                    game.EditObj.TempCoordList.AddCoord(game.SelectX, game.SelectY, game.EditObj.MapSelected) 'add the clicked hex..
                    game.EditObj.TempCoordList.AddCoord(tx, ty, tmap)

                    If outOfWindowCall = False Then ReturnCommand.AddCommand(4, 9)
                    If outOfWindowCall = False Then ReturnCommand.AddCommand(4, 67)
                    If outOfWindowCall = False Then ReturnCommand.AddCommand(4, 68)
                    If outOfWindowCall = False Then ReturnCommand.AddCommand(4, 69)

                    If outOfWindowCall = False Then SubPartList(0).Paint()

                End If

            End If


        ElseIf game.EditObj.udsUnitOrderMode = 48 Then


            ' Mode 48 works like mode 1 but uses MakeMovePredictionGroup. It removes the first
            ' coordinate only when the list is not empty, and always adds the old LastMove list
            ' when one exists.
            If TheUnit = True Then
                game.EditObj.OrderUnit = game.EditObj.UnitSelected

                game.EditObj.OrderType = 48


                game.EditObj.TempCoordList = game.HandyFunctionsObj.MakeMovePredictionGroup(game.EditObj.UnitSelected, game.Data.UnitObj(game.EditObj.UnitSelected).X, game.Data.UnitObj(game.EditObj.UnitSelected).Y, game.EditObj.MapSelected, True, False, False, False, False, 0, True, True, False, False, False, False, False, -1)
                game.EditObj.mouseOverActive = False

                cList = game.EditObj.TempCoordList.Clone


                If game.EditObj.TempCoordList.counter > -1 Then game.EditObj.TempCoordList.RemoveCoord(0)
                game.EditObj.OrderUnit = game.EditObj.UnitSelected
                game.EditObj.TempCoordList.AddCoord(tx, ty, tmap)

                If IsNothing(game.EditObj.TempCoordListLastMove) = False Then
                    game.EditObj.TempCoordList.AddList(game.EditObj.TempCoordListLastMove)
                End If


                If outOfWindowCall = False Then SubPartList(0).Paint()

                game.EditObj.TempCoordListLastMove = cList

                If outOfWindowCall = False Then ReturnCommand.AddCommand(4, 9)
                If outOfWindowCall = False Then ReturnCommand.AddCommand(4, 67)
                If outOfWindowCall = False Then ReturnCommand.AddCommand(4, 68)
                If outOfWindowCall = False Then ReturnCommand.AddCommand(4, 69)

            Else
                If game.EditObj.OldUnit > -1 And game.EditObj.OrderType > 0 Then
                    game.EditObj.OrderUnit = -1

                    If IsNothing(game.EditObj.TempCoordListLastMove) = False Then
                        game.EditObj.TempCoordList = game.EditObj.TempCoordListLastMove.Clone

                        game.EditObj.TempCoordList.AddCoord(game.SelectX, game.SelectY, game.EditObj.MapSelected)

                    Else
                        game.EditObj.TempCoordList = New CoordList

                        game.EditObj.TempCoordList.AddCoord(game.SelectX, game.SelectY, game.EditObj.MapSelected)
                        game.EditObj.TempCoordList.AddCoord(tx, ty, tmap)
                    End If

                    game.EditObj.OrderType = 0

                    ' Leaving mode 48 also resets the range, attack and line-of-sight grids, so no
                    ' group overlay remains.
                    game.HandyFunctionsObj.RedimTempValue(9999, Nothing)
                    game.HandyFunctionsObj.RedimTempAttack(False, Nothing)
                    game.HandyFunctionsObj.RedimTempLosValue(0)

                    If outOfWindowCall = False Then SubPartList(0).Paint()

                    game.EditObj.TempCoordListLastMove = Nothing

                    If outOfWindowCall = False Then ReturnCommand.AddCommand(4, 9)
                    If outOfWindowCall = False Then ReturnCommand.AddCommand(4, 67)
                    If outOfWindowCall = False Then ReturnCommand.AddCommand(4, 68)
                    If outOfWindowCall = False Then ReturnCommand.AddCommand(4, 69)
                Else

                    game.EditObj.OrderUnit = -1
                    game.EditObj.OrderType = 0

                    game.EditObj.TempCoordList = New CoordList

                    game.EditObj.TempCoordList.AddCoord(game.SelectX, game.SelectY, game.EditObj.MapSelected) 'add the clicked hex..

                    game.EditObj.TempCoordList.AddCoord(tx, ty, tmap)

                    If outOfWindowCall = False Then ReturnCommand.AddCommand(4, 9)
                    If outOfWindowCall = False Then ReturnCommand.AddCommand(4, 67)
                    If outOfWindowCall = False Then ReturnCommand.AddCommand(4, 68)
                    If outOfWindowCall = False Then ReturnCommand.AddCommand(4, 69)
                    If outOfWindowCall = False Then SubPartList(0).Paint()

                End If

            End If


        ElseIf game.EditObj.udsUnitOrderMode = 36 Then

            ' Mode 36 has no order unit. udsOrderPossible starts False before the event in
            ' RuleVar(702) runs; HandleMouseClick later needs it True to carry out the order.
            game.EditObj.OrderUnit = -1
            game.EditObj.OrderType = 36

            game.EditObj.udsOrderPossible = False

            prepProgram = CInt(Val(game.Data.RuleVar(702)))
            game.EventRelatedObj.DoCheckSpecificEvent(prepProgram, 0, 0, 0, 0, 0, 0, 0, 0, False)

            game.EditObj.mouseOverActive = True

            ' The current list, as left after the event, becomes the next LastMove list. An
            ' OrderData of -1 empties both lists.
            cList = game.EditObj.TempCoordList.Clone

            game.EditObj.TempCoordList.AddCoord(tx, ty, tmap)

            If IsNothing(game.EditObj.TempCoordListLastMove) = False Then
                game.EditObj.TempCoordList.AddList(game.EditObj.TempCoordListLastMove)
            End If


            If game.EditObj.OrderData = -1 Then
                game.EditObj.TempCoordList = New CoordList
                cList = New CoordList
            End If
            ' The hover path starts empty in this mode.
            game.EditObj.TempMovePathList = New CoordList

            game.EditObj.mouseOverActive = False

            If outOfWindowCall = False Then SubPartList(0).Paint()

            game.EditObj.TempCoordListLastMove = cList

            If outOfWindowCall = False Then ReturnCommand.AddCommand(4, 9)
            If outOfWindowCall = False Then ReturnCommand.AddCommand(4, 67)
            If outOfWindowCall = False Then ReturnCommand.AddCommand(4, 68)
            If outOfWindowCall = False Then ReturnCommand.AddCommand(4, 69)


        ElseIf game.EditObj.udsUnitOrderMode = 18 Then
            ' Mode 18: the unit's weight and its highest air bridge size go into
            ' MakeMovePredictionLIS, which fills TempValue(0). Every hex with a positive value is
            ' a candidate.
            If HasOtherUnit = True Then
                game.EditObj.OrderType = 18
                game.EditObj.OrderUnit = game.EditObj.UnitSelected
                TheWeight = game.HandyFunctionsObj.GetUnitWeight(game.EditObj.UnitSelected, False, True)
                TheWeightOri = TheWeight
                UnitRange = game.HandyFunctionsObj.GetHighestSizeForAirBridge(game.EditObj.UnitSelected)

                game.HandyFunctionsObj.MakeMovePredictionLIS(game.SelectX, game.SelectY, game.EditObj.MapSelected, 1, False, False, True, UnitRange, 999, False, False, False, TheWeight)

                game.EditObj.TempCoordList = New CoordList

                For DeltaX = 0 To game.Data.MapObj(0).MapWidth

                    For DeltaY = 0 To game.Data.MapObj(0).MapHeight

                        If game.EditObj.TempValue(0).Value(DeltaX, DeltaY) > 0 Then

                            ' A hex holding more than 14 units is not added. If it is also owned
                            ' by the current regime, its value is zeroed so the landing check in
                            ' HandleMouseClick, which compares TempValue with the unit weight,
                            ' refuses it. For example, UnitCounter 15 in an own hex sets the value
                            ' to 0.
                            If game.Data.MapObj(0).HexObj(DeltaX, DeltaY).UnitCounter <= 14 Then

                                game.EditObj.TempCoordList.AddCoord(DeltaX, DeltaY, 0)

                            Else
                                If game.Data.MapObj(0).HexObj(DeltaX, DeltaY).Regime = game.Data.Turn Then
                                    game.EditObj.TempValue(0).Value(DeltaX, DeltaY) = 0
                                End If

                            End If

                        End If

                    Next DeltaY

                Next DeltaX

                ' The candidate hexes become the next LastMove list; the clicked hex and the old
                ' list are added for repaint.
                cList = game.EditObj.TempCoordList.Clone

                game.EditObj.OrderUnit = game.EditObj.UnitSelected
                game.EditObj.TempCoordList.AddCoord(tx, ty, tmap)

                If IsNothing(game.EditObj.TempCoordListLastMove) = False Then
                    game.EditObj.TempCoordList.AddList(game.EditObj.TempCoordListLastMove)
                End If

                game.EditObj.mouseOverActive = False

                If outOfWindowCall = False Then SubPartList(0).Paint()

                game.EditObj.TempCoordListLastMove = cList

                If outOfWindowCall = False Then ReturnCommand.AddCommand(4, 9)
                If outOfWindowCall = False Then ReturnCommand.AddCommand(4, 67)
                If outOfWindowCall = False Then ReturnCommand.AddCommand(4, 68)
                If outOfWindowCall = False Then ReturnCommand.AddCommand(4, 69)

            Else
                If game.EditObj.OldUnit > -1 And game.EditObj.OrderType > 0 Then
                    game.EditObj.OrderUnit = -1

                    If IsNothing(game.EditObj.TempCoordListLastMove) = False Then
                        game.EditObj.TempCoordList = game.EditObj.TempCoordListLastMove.Clone

                        game.EditObj.TempCoordList.AddCoord(game.SelectX, game.SelectY, game.EditObj.MapSelected)


                    Else
                        game.EditObj.TempCoordList = New CoordList

                        game.EditObj.TempCoordList.AddCoord(game.SelectX, game.SelectY, game.EditObj.MapSelected)
                        game.EditObj.TempCoordList.AddCoord(tx, ty, tmap)
                    End If

                    game.EditObj.OrderType = 0

                    If outOfWindowCall = False Then SubPartList(0).Paint()

                    game.EditObj.TempCoordListLastMove = Nothing

                    If outOfWindowCall = False Then ReturnCommand.AddCommand(4, 9)
                    If outOfWindowCall = False Then ReturnCommand.AddCommand(4, 67)
                    If outOfWindowCall = False Then ReturnCommand.AddCommand(4, 68)
                    If outOfWindowCall = False Then ReturnCommand.AddCommand(4, 69)
                Else

                    game.EditObj.OrderUnit = -1
                    game.EditObj.OrderType = 0

                    game.EditObj.TempCoordList = New CoordList

                    game.EditObj.TempCoordList.AddCoord(game.SelectX, game.SelectY, game.EditObj.MapSelected) 'add the clicked hex..
                    game.EditObj.TempCoordList.AddCoord(tx, ty, tmap)

                    If outOfWindowCall = False Then ReturnCommand.AddCommand(4, 9)
                    If outOfWindowCall = False Then ReturnCommand.AddCommand(4, 67)
                    If outOfWindowCall = False Then ReturnCommand.AddCommand(4, 68)
                    If outOfWindowCall = False Then ReturnCommand.AddCommand(4, 69)

                    If outOfWindowCall = False Then SubPartList(0).Paint()

                End If
            End If

        ElseIf game.EditObj.udsUnitOrderMode = 14 Or game.EditObj.udsUnitOrderMode = 33 Or game.EditObj.udsUnitOrderMode = 55 Then
            ' Modes 14, 33 and 55 need air units; the same order type is stored as OrderType.
            If CanAirBattle = True Then
                game.EditObj.OrderType = game.EditObj.udsUnitOrderMode
                game.EditObj.OrderUnit = game.EditObj.UnitSelected

                game.EditObj.TempCoordList = New CoordList

                nx = game.Data.UnitObj(game.EditObj.UnitSelected).X
                ny = game.Data.UnitObj(game.EditObj.UnitSelected).Y


                UnitAirRange = 0

                UnitAirRange = game.HandyFunctionsObj.GetMaxAirRange(game.EditObj.UnitSelected)

                ' Mode 55 scales the range by the lower of air AP and air readiness, capped at 100
                ' percent. For example, range 20 with AP 80 and readiness 60 gives Floor(20 * 60 /
                ' 100) = 12.
                If game.EditObj.udsUnitOrderMode = 55 Then
                    ReductPoints = game.HandyFunctionsObj.GetLowestAirAp(game.EditObj.UnitSelected)
                    ReductController = game.HandyFunctionsObj.GetLowestAirRdn(game.EditObj.UnitSelected, False)

                    ReductPoints = System.Math.Min(ReductPoints, ReductController)
                    If ReductPoints > 100 Then ReductPoints = 100

                    UnitAirRange = System.Math.Floor(UnitAirRange * ReductPoints / 100)

                End If

                ' The range grid is reset to 9999 before target distances are written, so any
                ' value below that marks a target.
                game.HandyFunctionsObj.RedimTempValue(9999, Nothing)

                ' CounterWho is the minimum airfield level the unit needs to take off.
                CounterWho = game.HandyFunctionsObj.SE1_GetUnitMinimumAirfieldLevel(game.EditObj.UnitSelected)
                ReductPoints = game.HandyFunctionsObj.GetLowestAirAp(game.EditObj.UnitSelected)

                Canarty = True
                If CounterWho > 0 Then 'the unit needs a location with a sufficient airfield level to take off

                    ' The unit's own hex must hold a location whose tempAirfieldLevel reaches that
                    ' level. A hex with no location also blocks take-off.
                    If game.Data.MapObj(0).HexObj(game.Data.UnitObj(game.EditObj.UnitSelected).X, game.Data.UnitObj(game.EditObj.UnitSelected).Y).Location > -1 Then

                        If game.Data.LocObj(game.Data.MapObj(0).HexObj(game.Data.UnitObj(game.EditObj.UnitSelected).X, game.Data.UnitObj(game.EditObj.UnitSelected).Y).Location).tempAirfieldLevel < CounterWho Then
                            Canarty = False
                        End If

                    Else
                        Canarty = False
                    End If

                End If

                ' A range below 1 also blocks, leaving only the clicked hex and the old list in
                ' the repaint list.
                If UnitAirRange < 1 Then
                    Canarty = False
                End If

                If Canarty = True Then

                    ' The scan box is the range plus 1 on each side. For example, a unit at 10,10
                    ' with range 5 scans x and y from 4 to 16.
                    xMiniNine = nx - (UnitAirRange + 1)
                    xPlusNine = nx + (UnitAirRange + 1)

                    yMiniNine = ny - (UnitAirRange + 1)
                    yPlusNine = ny + (UnitAirRange + 1)

                    'unlimited range covers the whole map
                    If UnitAirRange >= 999 Then
                        xMiniNine = 0
                        xPlusNine = game.Data.MapObj(0).MapWidth
                        yMiniNine = 0
                        yPlusNine = game.Data.MapObj(0).MapHeight
                    End If

                    For ctr = xMiniNine To xPlusNine
                        For ctr2 = yMiniNine To yPlusNine

                            x = ctr
                            y = ctr2
                            ' x wraps around the map width, while y is only bounds-checked. With
                            ' MapWidth 99, x = 101 becomes 1 and x = -2 becomes 98.
                            If x > game.Data.MapObj(0).MapWidth Then
                                x = x - (game.Data.MapObj(0).MapWidth + 1)
                            End If
                            If x < 0 Then
                                x = (game.Data.MapObj(0).MapWidth) - (System.Math.Abs(x) - 1)
                            End If


                            If x >= 0 And y >= 0 And x <= game.Data.MapObj(0).MapWidth And y <= game.Data.MapObj(0).MapHeight Then

                                ' And binds tighter than Or, so mode 33 lets every hex through,
                                ' while the other modes need an owned hex with MaxRecon above 0.
                                If game.EditObj.udsUnitOrderMode = 33 Or game.Data.MapObj(0).HexObj(x, y).Regime > -1 And game.Data.MapObj(0).HexObj(x, y).MaxRecon > 0 Then


                                    doAdd = False

                                    ' Mode 14 adds hexes of another regime that Helper_CanAttack
                                    ' allows.
                                    If game.EditObj.udsUnitOrderMode = 14 AndAlso game.EventRelatedObj.Helper_CanAttack(game.Data.Turn, game.Data.MapObj(0).HexObj(x, y).Regime, False, -1, -1) AndAlso Not (game.Data.MapObj(0).HexObj(x, y).Regime = game.Data.Turn) And game.Data.MapObj(0).HexObj(x, y).Regime > -1 Then
                                        doAdd = True
                                    End If

                                    ' Mode 55 adds hexes whose location reaches the needed
                                    ' airfield level, or any hex when no level is needed.
                                    If game.EditObj.udsUnitOrderMode = 55 Then
                                        If CounterWho > 0 Then

                                            If game.Data.MapObj(0).HexObj(x, y).Location > -1 Then

                                                If game.Data.LocObj(game.Data.MapObj(0).HexObj(x, y).Location).tempAirfieldLevel < CounterWho Then
                                                    doAdd = False
                                                Else
                                                    doAdd = True
                                                End If

                                            Else
                                                doAdd = False
                                            End If
                                        Else
                                            doAdd = True
                                        End If
                                    End If

                                    'must be a valid hex for airbombard
                                    If game.EditObj.udsUnitOrderMode = 33 Then
                                        ' Mode 33 adds attackable hexes, own hexes with
                                        ' UnitCounter -1, and unseen hexes. An unseen hex is
                                        ' dropped again when its last known owner for this regime
                                        ' cannot be attacked.
                                        If game.EventRelatedObj.Helper_CanAttack(game.Data.Turn, game.Data.MapObj(0).HexObj(x, y).Regime, True, x, y) Then
                                            doAdd = True
                                        ElseIf game.Data.MapObj(0).HexObj(x, y).Regime = game.Data.Turn And game.Data.MapObj(0).HexObj(x, y).UnitCounter = -1 Then
                                            doAdd = True
                                        ElseIf game.Data.MapObj(0).HexObj(x, y).MaxRecon < 1 Then 'entirely unseen
                                            doAdd = True
                                            If game.Data.MapObj(0).HexObj(x, y).LastReg(game.Data.Turn) > -1 AndAlso Not game.EventRelatedObj.Helper_CanAttack(game.Data.Turn, game.Data.MapObj(0).HexObj(x, y).LastReg(game.Data.Turn), True, x, y) Then
                                                doAdd = False
                                            End If
                                        End If
                                    End If


                                    If doAdd Then

                                        ' Distance gets the range plus 1 as its last argument, and
                                        ' the hex is kept when the result is within the range. Its
                                        ' distance goes into TempValue, so targets hold values
                                        ' below 9999 and HandleMouseClick's < 999 test accepts
                                        ' them.
                                        myDistance = game.HandyFunctionsObj.Distance(nx, ny, 0, x, y, 0, UnitAirRange + 1)
                                        If myDistance <= UnitAirRange Then

                                            game.EditObj.TempValue(0).Value(x, y) = myDistance
                                            ' MovementSpecialCoordSet writes into
                                            ' TheCoordinateTemp.y, which is cleared first and then
                                            ' copied into TempValueSpecial. HandleMouseClick opens
                                            ' a popup for hexes where this value is 2 or more.
                                            TheCoordinateTemp.y = 0

                                            game.HandyFunctionsObj.MovementSpecialCoordSet(game.Data.Turn, x, y, TheCoordinateTemp, game.EditObj.udsUnitOrderMode = 33)

                                            game.EditObj.TempValueSpecial(0).Value(x, y) = TheCoordinateTemp.y


                                            game.EditObj.TempCoordList.AddCoord(x, y, 0)

                                        End If
                                    End If
                                End If
                            End If

                        Next ctr2
                    Next ctr
                End If

                ' From here the range modes finish like mode 1: the targets become the next
                ' LastMove list, and the repaint list also gets the clicked hex and the old list.
                cList = game.EditObj.TempCoordList.Clone

                game.EditObj.OrderUnit = game.EditObj.UnitSelected
                game.EditObj.TempCoordList.AddCoord(tx, ty, tmap)

                If IsNothing(game.EditObj.TempCoordListLastMove) = False Then
                    game.EditObj.TempCoordList.AddList(game.EditObj.TempCoordListLastMove)
                End If

                game.EditObj.mouseOverActive = False

                If outOfWindowCall = False Then SubPartList(0).Paint()

                game.EditObj.TempCoordListLastMove = cList

                If outOfWindowCall = False Then ReturnCommand.AddCommand(4, 9)
                If outOfWindowCall = False Then ReturnCommand.AddCommand(4, 67)
                If outOfWindowCall = False Then ReturnCommand.AddCommand(4, 68)
                If outOfWindowCall = False Then ReturnCommand.AddCommand(4, 69)

            Else
                If game.EditObj.OldUnit > -1 And game.EditObj.OrderType > 0 Then
                    game.EditObj.OrderUnit = -1

                    If IsNothing(game.EditObj.TempCoordListLastMove) = False Then
                        game.EditObj.TempCoordList = game.EditObj.TempCoordListLastMove.Clone

                        game.EditObj.TempCoordList.AddCoord(game.SelectX, game.SelectY, game.EditObj.MapSelected)
                    Else
                        game.EditObj.TempCoordList = New CoordList

                        game.EditObj.TempCoordList.AddCoord(game.SelectX, game.SelectY, game.EditObj.MapSelected)
                        game.EditObj.TempCoordList.AddCoord(tx, ty, tmap)
                    End If

                    game.EditObj.OrderType = 0

                    If outOfWindowCall = False Then SubPartList(0).Paint()

                    game.EditObj.TempCoordListLastMove = Nothing

                    If outOfWindowCall = False Then ReturnCommand.AddCommand(4, 9)
                    If outOfWindowCall = False Then ReturnCommand.AddCommand(4, 67)
                    If outOfWindowCall = False Then ReturnCommand.AddCommand(4, 68)
                    If outOfWindowCall = False Then ReturnCommand.AddCommand(4, 69)
                Else

                    game.EditObj.OrderUnit = -1
                    game.EditObj.OrderType = 0

                    game.EditObj.TempCoordList = New CoordList

                    game.EditObj.TempCoordList.AddCoord(game.SelectX, game.SelectY, game.EditObj.MapSelected) 'add the clicked hex..
                    game.EditObj.TempCoordList.AddCoord(tx, ty, tmap)

                    If outOfWindowCall = False Then ReturnCommand.AddCommand(4, 9)
                    If outOfWindowCall = False Then ReturnCommand.AddCommand(4, 67)
                    If outOfWindowCall = False Then ReturnCommand.AddCommand(4, 68)
                    If outOfWindowCall = False Then ReturnCommand.AddCommand(4, 69)

                    If outOfWindowCall = False Then SubPartList(0).Paint()

                End If
            End If


        ElseIf game.EditObj.udsUnitOrderMode = 11 Then
            ' Mode 11 scans a box of the artillery range plus 1, with x wrapping as in the air
            ' code. It adds owned, seen, attackable enemy hexes within range.
            If AddRange = True Then
                game.EditObj.OrderType = game.EditObj.udsUnitOrderMode
                game.EditObj.OrderUnit = game.EditObj.UnitSelected

                game.EditObj.TempCoordList = New CoordList

                DeltaX = game.Data.UnitObj(game.EditObj.UnitSelected).X
                DeltaY = game.Data.UnitObj(game.EditObj.UnitSelected).Y

                UnitRange = 0

                UnitRange = game.HandyFunctionsObj.GetMaxArtRange(game.EditObj.UnitSelected, 0)


                ' Both grids are reset here; the air branch resets only TempValue.
                game.HandyFunctionsObj.RedimTempValue(9999, Nothing)
                game.HandyFunctionsObj.RedimTempValueSpecial(0)


                DeltaXNeg = DeltaX - (UnitRange + 1)
                DeltaXPos = DeltaX + (UnitRange + 1)

                DeltaYNeg = DeltaY - (UnitRange + 1)
                DeltaYPos = DeltaY + (UnitRange + 1)

                ' A range of 999 or more covers the whole map.
                If UnitRange >= 999 Then
                    DeltaXNeg = 0
                    DeltaXPos = game.Data.MapObj(0).MapWidth
                    DeltaYNeg = 0
                    DeltaYPos = game.Data.MapObj(0).MapHeight
                End If

                For ctr = DeltaXNeg To DeltaXPos
                    For ctr2 = DeltaYNeg To DeltaYPos

                        x = ctr
                        y = ctr2
                        If x > game.Data.MapObj(0).MapWidth Then
                            x = x - (game.Data.MapObj(0).MapWidth + 1)
                        End If
                        If x < 0 Then
                            x = (game.Data.MapObj(0).MapWidth) - (System.Math.Abs(x) - 1)
                        End If


                        If x >= 0 And y >= 0 And x <= game.Data.MapObj(0).MapWidth And y <= game.Data.MapObj(0).MapHeight Then
                            If game.Data.MapObj(0).HexObj(x, y).Regime > -1 And game.Data.MapObj(0).HexObj(x, y).MaxRecon > 0 AndAlso game.EventRelatedObj.Helper_CanAttack(game.Data.Turn, game.Data.MapObj(0).HexObj(x, y).Regime, False, -1, -1) AndAlso Not (game.Data.MapObj(0).HexObj(x, y).Regime = game.Data.Turn) And game.Data.MapObj(0).HexObj(x, y).Regime > -1 Then

                                ' As in the air code, the distance is stored in TempValue and the
                                ' special value in TempValueSpecial for each target.
                                myDistance = game.HandyFunctionsObj.Distance(DeltaX, DeltaY, 0, x, y, 0, UnitRange + 1)

                                If myDistance <= UnitRange Then
                                    game.EditObj.TempValue(0).Value(x, y) = myDistance
                                    TheCoordinateTemp.y = 0

                                    game.HandyFunctionsObj.MovementSpecialCoordSet(game.Data.Turn, x, y, TheCoordinateTemp, False)

                                    game.EditObj.TempValueSpecial(0).Value(x, y) = TheCoordinateTemp.y

                                    game.EditObj.TempCoordList.AddCoord(x, y, 0)

                                End If


                            End If
                        End If

                    Next ctr2
                Next ctr

                cList = game.EditObj.TempCoordList.Clone

                game.EditObj.OrderUnit = game.EditObj.UnitSelected
                game.EditObj.TempCoordList.AddCoord(tx, ty, tmap)

                If IsNothing(game.EditObj.TempCoordListLastMove) = False Then
                    game.EditObj.TempCoordList.AddList(game.EditObj.TempCoordListLastMove)
                End If

                game.EditObj.mouseOverActive = False

                If outOfWindowCall = False Then SubPartList(0).Paint()

                game.EditObj.TempCoordListLastMove = cList

                If outOfWindowCall = False Then ReturnCommand.AddCommand(4, 9)
                If outOfWindowCall = False Then ReturnCommand.AddCommand(4, 67)
                If outOfWindowCall = False Then ReturnCommand.AddCommand(4, 68)
                If outOfWindowCall = False Then ReturnCommand.AddCommand(4, 69)

            Else
                If game.EditObj.OldUnit > -1 And game.EditObj.OrderType > 0 Then
                    game.EditObj.OrderUnit = -1

                    If IsNothing(game.EditObj.TempCoordListLastMove) = False Then
                        game.EditObj.TempCoordList = game.EditObj.TempCoordListLastMove.Clone

                        game.EditObj.TempCoordList.AddCoord(game.SelectX, game.SelectY, game.EditObj.MapSelected)
                    Else
                        game.EditObj.TempCoordList = New CoordList

                        game.EditObj.TempCoordList.AddCoord(game.SelectX, game.SelectY, game.EditObj.MapSelected)
                        game.EditObj.TempCoordList.AddCoord(tx, ty, tmap)
                    End If

                    game.EditObj.OrderType = 0

                    If outOfWindowCall = False Then SubPartList(0).Paint()

                    game.EditObj.TempCoordListLastMove = Nothing

                    If outOfWindowCall = False Then ReturnCommand.AddCommand(4, 9)
                    If outOfWindowCall = False Then ReturnCommand.AddCommand(4, 67)
                    If outOfWindowCall = False Then ReturnCommand.AddCommand(4, 68)
                    If outOfWindowCall = False Then ReturnCommand.AddCommand(4, 69)
                Else

                    game.EditObj.OrderUnit = -1
                    game.EditObj.OrderType = 0

                    game.EditObj.TempCoordList = New CoordList

                    game.EditObj.TempCoordList.AddCoord(game.SelectX, game.SelectY, game.EditObj.MapSelected) 'add the clicked hex..
                    game.EditObj.TempCoordList.AddCoord(tx, ty, tmap)

                    If outOfWindowCall = False Then ReturnCommand.AddCommand(4, 9)
                    If outOfWindowCall = False Then ReturnCommand.AddCommand(4, 67)
                    If outOfWindowCall = False Then ReturnCommand.AddCommand(4, 68)
                    If outOfWindowCall = False Then ReturnCommand.AddCommand(4, 69)

                    If outOfWindowCall = False Then SubPartList(0).Paint()

                End If

            End If

        Else 'just a moveorder by normal move now..


            ' Any other mode has no order unit and only refreshes the display.
            game.EditObj.OrderUnit = -1

            If IsNothing(game.EditObj.TempCoordListLastMove) = False Then

                game.EditObj.TempCoordList = game.EditObj.TempCoordListLastMove.Clone


                game.EditObj.TempCoordList.AddCoord(game.SelectX, game.SelectY, game.EditObj.MapSelected)

            Else
                game.EditObj.TempCoordList = New CoordList

                game.EditObj.TempCoordList.AddCoord(game.SelectX, game.SelectY, game.EditObj.MapSelected)
                game.EditObj.TempCoordList.AddCoord(tx, ty, tmap)
            End If


            game.EditObj.OrderType = 0

            ' The repaint list is rebuilt here, so only the selected and clicked hexes remain,
            ' whatever the branch above built.
            game.EditObj.TempCoordList = New CoordList

            game.EditObj.TempCoordList.AddCoord(game.SelectX, game.SelectY, game.EditObj.MapSelected) 'add the clicked hex..
            game.EditObj.TempCoordList.AddCoord(tx, ty, tmap)

            If outOfWindowCall = False Then ReturnCommand.AddCommand(4, 9)
            If outOfWindowCall = False Then ReturnCommand.AddCommand(4, 67)
            If outOfWindowCall = False Then ReturnCommand.AddCommand(4, 68)
            If outOfWindowCall = False Then ReturnCommand.AddCommand(4, 69)

            If outOfWindowCall = False Then SubPartList(0).Paint()


        End If


        ' Every path ends by redrawing the hover path and returning a flag of True.
        CheckMovePath(0)

        ReturnCommand.SetFlag(True)

        Return ReturnCommand

    End Function
    ''' <summary>
    ''' Handles a click at window pixel x,y with button value b. It finds the sub-part under the
    ''' point, turns the pixel into a hex with ClickMap, and updates SelectX/SelectY and
    ''' UnitSelected. It then runs either the uds flow (RuleVar(701) &gt; 0) or the classic flow
    ''' keyed by OrderType, which includes the Round 0 editing pencils. Popups come back through
    ''' PopUpRefresh.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim TheCoordinate As Coordinate
        Dim TheCoordinateTemp As Coordinate

        Dim cmdLast As New WindowReturnClass

        Dim OrdRes As New OrderResult

        Dim iCounter As Integer
        Dim ctr As Integer
        Dim ctr2 As Integer
        Dim CounterWho As Integer

        Dim SelectUnit As Integer

        Dim tempX As Integer
        Dim tempY As Integer

        Dim uX As Integer
        Dim uY As Integer
        Dim uM As Integer

        Dim stringID As Integer
        Dim code As Integer
        Dim code2 As Integer
        Dim code3 As Integer
        Dim code4 As Integer
        Dim allowzonecapture As Boolean
        Dim staffCm As Integer
        Dim feudalLevel As Integer
        Dim dynastyList As Integer
        Dim tempcode As Integer
        Dim tempcode3 As Integer
        Dim locationList As Integer
        Dim locationid As Integer
        Dim pointer As Integer
        Dim pointercoord As Integer
        Dim enem As Integer
        Dim [friend] As Integer
        Dim neighbourZone As Integer
        Dim newownerhex As Coordinate
        Dim fightHex As Coordinate

        Dim counterhex As Integer
        Dim airBridgeResult As Integer
        Dim canLand As Boolean
        Dim unitX As Integer
        Dim unitY As Integer
        Dim transferResult As OrderResult
        Dim combatResult As OrderResult
        Dim descri As String
        Dim neighbour As Coordinate
        Dim eventNr As Integer
        Dim dothemove As Boolean

        Dim facing1 As Integer
        Dim facing2 As Integer
        Dim placeResult As Integer

        Dim walkX As Integer
        Dim walkY As Integer
        Dim walkMap As Integer
        Dim nextX As Integer
        Dim nextY As Integer
        Dim nextMap As Integer

        Dim TheForm As Form3
        Dim unitsToMove As SimpleList
        Dim historicalId As Integer
        Dim sfTypeNr As Integer
        Dim sfNr As Integer
        Dim messCounterBefore As Integer
        Dim removedCount As Integer
        Dim locNr As Integer
        Dim prodSlot As Integer
        Dim formBackup As Form


        ' No input is accepted during AI moves or order type 26.
        If game.EditObj.OrderType = 26 Or game.EditObj.AIMoving Then
            Return cmdLast
        End If

        lastclickleft = Now
        ' OldUnit lets DrawLayersAndSuch clear the overlays of the unit selected before this
        ' click.
        game.EditObj.OldUnit = game.EditObj.UnitSelected


        If SubPartCounter > -1 Then
            For ctr2 = 0 To SubPartCounter

                ' The tests use strict inequalities, so a click exactly on a sub-part's border is
                ' ignored.
                If (x > SubPartX(ctr2)) And (x < SubPartX(ctr2) + SubPartW(ctr2)) AndAlso (y > SubPartY(ctr2)) And (y < SubPartY(ctr2) + SubPartH(ctr2)) Then
                    CounterWho = SubPartID(ctr2)

                    If CounterWho = MapId Then

                        ' The previous selection is saved. Comparing it with the clicked hex tells
                        ' a second click on the same hex from a new one, and several branches
                        ' restore it.
                        uX = game.SelectX
                        uY = game.SelectY
                        uM = game.EditObj.MapSelected

                        TheCoordinate = SubPartList(ctr2).ClickMap(x - SubPartX(ctr2), y - SubPartY(ctr2))


                        If TheCoordinate.onmap = True Then

                            'for tutorial mode check
                            If game.EditObj.TutMode And game.EditObj.OrderType > 0 And game.EditObj.OrderType < 9999 AndAlso game.EditObj.TutX > -1 AndAlso Not (game.EditObj.TutX = TheCoordinate.x And game.EditObj.TutY = TheCoordinate.y) Then
                                Return cmdLast
                            End If

                            ' The clicked hex becomes the selection before the unit under it is
                            ' chosen.
                            game.SelectX = TheCoordinate.x
                            game.SelectY = TheCoordinate.y
                            game.EditObj.se1_SelectAssetButton = 0


                            ' In uds mode with b = 2, three cases open command (2,118) with
                            ' PopUpRefresh as the map delegate and alwaysExecuteWR set. They are:
                            ' the selected unit's own hex clicked again, any own hex clicked
                            ' again, or no unit selected in mode 0 or 1, which also restores the
                            ' previous selection. All three need MouseClicked False and
                            ' RightMousePressed True.
                            If game.Data.RuleVar(701) > 0 AndAlso b = 2 Then

                                If (game.EditObj.UnitSelected > -1) And (game.FormRef.MouseClicked = False) And (game.FormRef.RightMousePressed = True) AndAlso (uX = game.SelectX And uY = game.SelectY And game.SelectX = game.Data.UnitObj(game.EditObj.UnitSelected).X And game.SelectY = game.Data.UnitObj(game.EditObj.UnitSelected).Y) AndAlso game.Data.MapObj(0).HexObj(uX, uY).Regime = game.Data.Turn Then

                                    game.EditObj.MyDelegateMap = AddressOf PopUpRefresh

                                    cmdLast.AddCommand(2, 118)
                                    cmdLast.alwaysExecuteWR = True
                                    Return cmdLast

                                End If

                                If (game.FormRef.MouseClicked = False) And (game.FormRef.RightMousePressed = True) AndAlso (uX = game.SelectX And uY = game.SelectY And game.Data.MapObj(0).HexObj(uX, uY).Regime = game.Data.Turn) Then

                                    game.EditObj.MyDelegateMap = AddressOf PopUpRefresh

                                    cmdLast.AddCommand(2, 118)
                                    cmdLast.alwaysExecuteWR = True
                                    Return cmdLast

                                End If

                                If (game.FormRef.MouseClicked = False) And (game.FormRef.RightMousePressed = True) AndAlso (game.EditObj.UnitSelected = -1) AndAlso (game.EditObj.udsUnitOrderMode = 1 Or game.EditObj.udsUnitOrderMode = 0) Then

                                    game.SelectX = uX
                                    game.SelectY = uY

                                    game.EditObj.MyDelegateMap = AddressOf PopUpRefresh

                                    cmdLast.AddCommand(2, 118)
                                    cmdLast.alwaysExecuteWR = True
                                    Return cmdLast

                                End If

                            End If

                            ' ClickOnHexGivesUnit is told whether this is a new hex (True) or the
                            ' same hex clicked again (False).
                            If uX = game.SelectX And uY = game.SelectY Then
                                SelectUnit = game.HandyFunctionsObj.ClickOnHexGivesUnit(game.SelectX, game.SelectY, game.EditObj.MapSelected, False, b, TheCoordinate.data1, TheCoordinate.penalty, False, True)
                            Else
                                SelectUnit = game.HandyFunctionsObj.ClickOnHexGivesUnit(game.SelectX, game.SelectY, game.EditObj.MapSelected, True, b, TheCoordinate.data1, TheCoordinate.penalty, False, True)
                            End If


                            ' A change of unit clears the SF selection.
                            If game.EditObj.UnitSelected <> SelectUnit Then game.EditObj.SFSelected = -1


                            game.EditObj.UnitSelected = SelectUnit
                            ' With the unit layer hidden, no unit stays selected.
                            If game.EditObj.layerUnits = False Then
                                game.EditObj.UnitSelected = -1
                            End If


                            'erase old unit pic
                            If game.SelectX > -1 And game.SelectY > -1 And game.SelectX <= game.Data.MapObj(game.EditObj.MapSelected).MapWidth And game.SelectY <= game.Data.MapObj(game.EditObj.MapSelected).MapHeight Then
                                SubPartList(SubpartNr(MapId)).PaintCoordinate(Nothing, game.SelectX, game.SelectY, uM, game.EditObj.CounterAlpha, Nothing)

                            End If


                            If game.Data.RuleVar(701) > 0 Then

                                If b = 1 Then

                                    ' Mode 54 with b = 1 tries to move the clicked hex into the
                                    ' zone stored in OrderSubType. code is the hex's value in the
                                    ' Zones lib var. code2 and code4 start at -1, so a hex outside
                                    ' any zone (code 0) fails the regime test below.
                                    If game.EditObj.udsUnitOrderMode = 54 Then

                                        stringID = DrawMod.TGame.Data.FindLibVar("Zones", "SE_Data")
                                        code = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).GetHexLibVarValue(stringID)

                                        code2 = -1
                                        code3 = 0
                                        code4 = -1

                                        allowzonecapture = True

                                        If code > 0 Then
                                            'owner regime and capital location of the zone
                                            staffCm = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 123, 0, 0))

                                            code2 = CInt(Val(game.Data.StringListObj(staffCm).GetData(0, code, 8)))

                                            code3 = CInt(Val(game.Data.StringListObj(staffCm).GetData(0, code, 6)))
                                            If code3 > 0 Then code4 = game.HandyFunctionsObj.GetLocationByID(code3)
                                        End If

                                        'the capital hex of the zone itself cannot be captured this way
                                        If code4 > -1 AndAlso game.Data.LocObj(code4).X = game.SelectX AndAlso game.Data.LocObj(code4).Y = game.SelectY Then
                                            allowzonecapture = False
                                        End If

                                        ' With politics enabled and an owner whose feudal level is
                                        ' above 0, a hex can only pass to a zone of another
                                        ' dynasty when it lies at least 4 from the zone capital. A
                                        ' missing capital also blocks. A dynasty of 0, or the same
                                        ' dynasty, leaves the capture allowed.
                                        If code > 0 AndAlso game.EventRelatedObj.Helper_PolticsEnabled() Then
                                            'check on dynasty..
                                            feudalLevel = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 210, 0, 0))

                                            tempcode = CInt(Val(game.Data.StringListObj(feudalLevel).GetData2(0, code2, 1, "feudalLevel", 2)))


                                            If tempcode > 0 Then

                                                dynastyList = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 160, 0, 0))
                                                tempcode = CInt(Val(game.Data.StringListObj(dynastyList).GetData2(0, code, 1, "dynasty", 2)))

                                                tempcode3 = CInt(Val(game.Data.StringListObj(dynastyList).GetData2(0, game.EditObj.OrderSubType, 1, "dynasty", 2)))

                                                If tempcode > 0 And Not (tempcode3 = tempcode) Then
                                                    'different dynasty: only allowed if far enough from the zone capital
                                                    locationList = CInt(Val(game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 123, 0, 0))))
                                                    locationid = CInt(Val(game.Data.StringListObj(locationList).GetData(0, code, 6)))

                                                    pointercoord = 999

                                                    If locationid > 0 Then
                                                        pointer = game.HandyFunctionsObj.GetLocationByID(locationid)
                                                        If pointer > -1 Then

                                                            ' For example, a distance of 3 blocks the capture
                                                            ' and 4 allows it.
                                                            pointercoord = game.HandyFunctionsObj.Distance(game.Data.LocObj(pointer).X, game.Data.LocObj(pointer).Y, 0, game.SelectX, game.SelectY, 9, 9999)

                                                            If pointercoord < 4 Then allowzonecapture = False
                                                        Else
                                                            allowzonecapture = False
                                                        End If
                                                    Else
                                                        allowzonecapture = False
                                                    End If

                                                End If

                                            End If

                                        End If

                                        ' The capture needs the zone owned by the current regime,
                                        ' allowed by the checks above, and different from the
                                        ' target zone. Each of the six neighbours adds 1 to enem
                                        ' when it is in the target zone (2 when it also holds a
                                        ' location). It adds 1 to friend when it is sea or not
                                        ' owned by the current regime.
                                        If code2 = game.Data.RegimeObj(game.Data.Turn).id And allowzonecapture AndAlso code <> game.EditObj.OrderSubType Then
                                            enem = 0
                                            [friend] = 0
                                            If IsNothing(game.EditObj.TempCoordListLastMove) Then game.EditObj.TempCoordListLastMove = New CoordList

                                            For ctr = 1 To 6
                                                newownerhex = game.HandyFunctionsObj.HexNeighbour(game.SelectX, game.SelectY, 0, ctr)
                                                If newownerhex.onmap Then
                                                    ' Every neighbour on the map is also queued for
                                                    ' repaint through the LastMove list.
                                                    game.EditObj.TempCoordListLastMove.AddCoord(newownerhex.x, newownerhex.y, newownerhex.map)
                                                    neighbourZone = game.Data.MapObj(0).HexObj(newownerhex.x, newownerhex.y).GetHexLibVarValue(stringID)
                                                    If neighbourZone = game.EditObj.OrderSubType Then
                                                        enem += 1
                                                        If game.Data.MapObj(0).HexObj(newownerhex.x, newownerhex.y).Location > -1 Then enem += 1
                                                        ' fightHex ends up as the last matching neighbour in
                                                        ' facing order, and the ownership change is applied
                                                        ' from it.
                                                        fightHex = newownerhex
                                                    End If
                                                    If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(newownerhex.x, newownerhex.y).LandscapeType).IsSea Then
                                                        [friend] += 1
                                                    Else
                                                        If game.Data.MapObj(0).HexObj(newownerhex.x, newownerhex.y).Regime <> game.Data.Turn Then
                                                            [friend] += 1
                                                        End If
                                                    End If

                                                End If
                                            Next ctr

                                            ' For example, one target-zone neighbour plus one sea
                                            ' neighbour passes, and so does a single target-zone
                                            ' neighbour with a location (2 points). One plain
                                            ' target-zone neighbour with every other neighbour own
                                            ' land does not.
                                            If ([friend] >= 1 And enem >= 1) Or (enem >= 2) Then
                                                game.HandyFunctionsObj.UnitCausesHexOwnershipChange(game.Data.Turn, game.SelectX, game.SelectY, fightHex.x, fightHex.y, True, False)

                                            End If

                                        End If

                                    End If

                                    ' Mode 53 on the previously selected hex opens popup 28.
                                    If (game.EditObj.udsUnitOrderMode = 53) And uX = game.SelectX And uY = game.SelectY Then

                                        game.EditObj.PopupValue = 28
                                        cmdLast.AddCommand(5, 14)
                                        game.EditObj.MyDelegate = AddressOf PopUpRefresh
                                        cmdLast.SetFlag(True)
                                        Return cmdLast
                                    End If
                                End If

                                ' Every other b = 1 click in uds mode ends here. Layers are
                                ' refreshed, and UdsClickUnit gets the previous selection uX,uY,
                                ' so that hex is repainted along with the new one.
                                If b = 1 AndAlso game.EditObj.OrderType <> 26 Then
                                    DrawLayersAndSuch(False)
                                    cmdLast = UdsClickUnit(uX, uY, uM, False)

                                    Return cmdLast
                                End If

                                If b = 2 Then


                                    ' Mode 54 with b = 2 takes the target zone from the clicked
                                    ' hex and rebuilds the view.
                                    If game.EditObj.udsUnitOrderMode = 54 Then

                                        stringID = DrawMod.TGame.Data.FindLibVar("Zones", "SE_Data")
                                        neighbourZone = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).GetHexLibVarValue(stringID)

                                        game.EditObj.OrderSubType = neighbourZone  'select new "owner" zone for the unit..

                                        DrawLayersAndSuch(False)

                                        cmdLast = UdsClickUnit(game.SelectX, game.SelectY, 0, False)
                                        cmdLast.AddCommand(4, 12)
                                        cmdLast.SetFlag(True)
                                        Return cmdLast

                                    End If

                                    'right click on the currently selected unit opens the popup
                                    If (game.EditObj.UnitSelected > -1) And (game.FormRef.MouseClicked = False) And (game.FormRef.RightMousePressed = True) AndAlso (uX = game.SelectX And uY = game.SelectY And game.SelectX = game.Data.UnitObj(game.EditObj.UnitSelected).X And game.SelectY = game.Data.UnitObj(game.EditObj.UnitSelected).Y) Then
                                        cmdLast.AddCommand(2, 118)
                                        cmdLast.alwaysExecuteWR = True
                                        Return cmdLast
                                    End If


                                    ' For range or move orders on a hex whose TempValueSpecial is
                                    ' 2 or more, the event found under SE_Present 506 runs and
                                    ' popup 21 opens. The order is then cancelled and the
                                    ' selection returns to the order unit's hex.
                                    If (game.EditObj.OrderType = 55 Or game.EditObj.OrderType = 33 Or game.EditObj.OrderType = 14 Or game.EditObj.OrderType = 11 Or game.EditObj.OrderType = 1 Or game.EditObj.OrderType = 48) AndAlso game.EditObj.TempValueSpecial(0).Value(game.SelectX, game.SelectY) >= 2 Then


                                        counterhex = game.EventRelatedObj.CheckGetEventByLib("SE_Present", 506, 0, 0)

                                        ' AreaX/AreaY are saved and restored, so the event sees
                                        ' the clicked hex without that value outliving the call.
                                        tempX = game.EditObj.AreaX
                                        tempY = game.EditObj.AreaY

                                        game.EditObj.AreaX = game.SelectX
                                        game.EditObj.AreaY = game.SelectY

                                        game.EditObj.UDSinputCounter = -1

                                        game.EditObj.udsLastCalledPopupEventNr = counterhex

                                        game.EventRelatedObj.DoCheckSpecificEvent(counterhex, 0, 0, 0, 0, 0, 0, 0, 0, False)

                                        game.EditObj.AreaX = tempX
                                        game.EditObj.AreaY = tempY


                                        cmdLast.SetFlag(True)


                                        game.EditObj.PopupValue = 21
                                        cmdLast.AddCommand(5, 14)
                                        game.EditObj.MyDelegate = AddressOf PopUpRefresh


                                        game.EditObj.OrderType = 0
                                        game.EditObj.TempCoordList = New CoordList
                                        game.SelectX = game.Data.UnitObj(game.EditObj.OrderUnit).X
                                        game.SelectY = game.Data.UnitObj(game.EditObj.OrderUnit).Y
                                        cmdLast.SetFlag(True)

                                        Return cmdLast

                                    End If


                                    ' Range orders 11, 14 and 33 on a hex in range (TempValue
                                    ' below 999) store the target and open popup 22. PopUpRefresh
                                    ' then arms the battle countdown if TempUnitList still holds
                                    ' units.
                                    If game.EditObj.OrderType = 11 Or game.EditObj.OrderType = 14 Or game.EditObj.OrderType = 33 Then

                                        If game.EditObj.TempValue(0).Value(game.SelectX, game.SelectY) < 999 Then

                                            game.EditObj.TempUnitList = New UnitList
                                            game.EditObj.TempUnitList.add(game.EditObj.OrderUnit, -1, -1, -1)
                                            game.EditObj.OrderX = game.SelectX
                                            game.EditObj.OrderY = game.SelectY
                                            game.EditObj.OrderMap = game.EditObj.MapSelected

                                            game.EditObj.TargetX = game.SelectX
                                            game.EditObj.TargetY = game.SelectY
                                            game.EditObj.TargetMap = game.EditObj.MapSelected

                                            game.EditObj.PopupValue = 22

                                            cmdLast.AddCommand(5, 14)
                                            game.EditObj.MyDelegate = AddressOf PopUpRefresh
                                            cmdLast.SetFlag(True)
                                            Return cmdLast

                                        End If

                                        ' Out of range: the order stays active, the clicked hex is
                                        ' queued for repaint, the selection returns to the old
                                        ' hex, and UdsClickUnit rebuilds the order view.
                                        game.EditObj.TempCoordList.AddCoord(game.SelectX, game.SelectY, 0)

                                        game.EditObj.TempCoordListLastMove.AddCoord(uX, uY, 0)

                                        game.SelectX = uX
                                        game.SelectY = uY
                                        cmdLast.SetFlag(True)
                                        game.EditObj.UnitSelected = game.EditObj.OrderUnit


                                        cmdLast = UdsClickUnit(game.SelectX, game.SelectY, uM, False)

                                        cmdLast.AddCommand(4, 12)
                                        cmdLast.AddCommand(4, 67)
                                        cmdLast.AddCommand(4, 68)
                                        cmdLast.AddCommand(4, 9)
                                        Return cmdLast

                                    End If


                                    ' Order 55 on a hex in range passes the source and target
                                    ' hexes to AirBridgeInput and rebuilds the view the same way.
                                    If game.EditObj.OrderType = 55 And game.EditObj.TempValue(0).Value(game.SelectX, game.SelectY) < 999 Then

                                        airBridgeResult = game.HandyFunctionsObj.AirBridgeInput(game.EditObj.OrderUnit, game.Data.UnitObj(game.EditObj.OrderUnit).X, game.Data.UnitObj(game.EditObj.OrderUnit).Y, game.SelectX, game.SelectY)

                                        game.EditObj.TempCoordList.AddCoord(game.SelectX, game.SelectY, 0)

                                        game.EditObj.TempCoordListLastMove.AddCoord(uX, uY, 0)

                                        game.SelectX = uX
                                        game.SelectY = uY
                                        cmdLast.SetFlag(True)
                                        game.EditObj.UnitSelected = game.EditObj.OrderUnit
                                        cmdLast = UdsClickUnit(game.SelectX, game.SelectY, uM, False)

                                        cmdLast.AddCommand(4, 12)
                                        cmdLast.AddCommand(4, 67)
                                        cmdLast.AddCommand(4, 68)
                                        cmdLast.AddCommand(4, 9)
                                        Return cmdLast

                                    End If

                                    ' Order 18 can land when the hex's TempValue reaches the
                                    ' unit's weight and the hex is not sea. For example, TempValue
                                    ' 30 with weight 25 passes and 20 fails. It is refused on
                                    ' unseen hexes and on foreign hexes that Helper_CanAttack
                                    ' rejects.
                                    If game.EditObj.OrderType = 18 Then

                                        canLand = False
                                        If game.EditObj.TempValue(0).Value(game.SelectX, game.SelectY) >= game.HandyFunctionsObj.GetUnitWeight(game.EditObj.OrderUnit, False, True) AndAlso Not game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).LandscapeType).IsSea Then
                                            canLand = True
                                        End If
                                        If game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).MaxRecon < 1 Then 'entirely unseen
                                            canLand = False
                                        ElseIf game.Data.Turn <> game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Regime AndAlso Not game.EventRelatedObj.Helper_CanAttack(game.Data.Turn, game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Regime, True, -1, -1) Then
                                            canLand = False
                                        End If

                                        If canLand Then
                                            If game.EditObj.SoundOn = True Then

                                                PlayAWave(game.AppPath & "sound/transfer.wav", game.EditObj, False, 0)

                                            End If

                                            unitX = game.Data.UnitObj(game.EditObj.OrderUnit).X
                                            unitY = game.Data.UnitObj(game.EditObj.OrderUnit).Y

                                            ' The transfer runs before the enemy check. With no
                                            ' visible enemy the hex changes hands; otherwise
                                            ' combat is set up against it.
                                            transferResult = game.ProcessingObj.LIS_DoStrategicTransfer(game.EditObj.OrderUnit, game.SelectX, game.SelectY, 0)

                                            'no visible enemy in the landing hex: the landing succeeds
                                            If game.HandyFunctionsObj.VisibleEnemyUnitsInHex(game.SelectX, game.SelectY, game.EditObj.MapSelected, game.Data.Turn, True, True, False) = False Then

                                                ' StepNr goes up once for each uncontested landing.
                                                game.Data.StepNr += 1


                                                SelectUnit = game.EditObj.OrderUnit

                                                ' For a foreign hex, a history entry is added and
                                                ' the ownership change is applied from the unit's
                                                ' old position unitX,unitY.
                                                If game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Regime <> game.Data.UnitObj(SelectUnit).Regime Then
                                                    descri = "Landing: " & game.Data.UnitObj(SelectUnit).Name & " disembarks..."
                                                    game.HandyFunctionsObj.HistoryAddHex(game.SelectX, game.SelectY, 0, game.Data.UnitObj(SelectUnit).Regime, -1, -1, -1, Nothing, -1, descri, -1, -1, False, "", "", -1)
                                                    game.HandyFunctionsObj.UnitCausesHexOwnershipChange(game.Data.UnitObj(SelectUnit).Regime, game.SelectX, game.SelectY, unitX, unitY, False, True)
                                                End If

                                                ' LastReg is updated for the previous owner and for
                                                ' the landing regime before Regime is set, so both
                                                ' record the new owner.
                                                If game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Regime > -1 Then
                                                    game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).LastReg(game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Regime) = game.Data.UnitObj(SelectUnit).Regime
                                                End If

                                                game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).LastReg(game.Data.UnitObj(SelectUnit).Regime) = game.Data.UnitObj(SelectUnit).Regime
                                                game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Regime = game.Data.UnitObj(SelectUnit).Regime

                                                ' The six neighbours join the LastMove list for
                                                ' repaint.
                                                For ctr = 1 To 6
                                                    neighbour = game.HandyFunctionsObj.HexNeighbour(game.SelectX, game.SelectY, 0, ctr)
                                                    If neighbour.onmap Then
                                                        game.EditObj.TempCoordListLastMove.AddCoord(neighbour.x, neighbour.y, 0)
                                                    End If
                                                Next ctr

                                                DrawLayersAndSuch(False)
                                                game.EditObj.UnitSelected = game.EditObj.OrderUnit

                                                ' With SEuseMidcore the lists are emptied before
                                                ' UdsClickUnit and the redraw pairs are added after
                                                ' it.
                                                If game.ProcessingObj.SEuseMidcore Then
                                                    game.EditObj.TempCoordList = New CoordList
                                                    game.EditObj.TempCoordListLastMove = New CoordList
                                                End If

                                                cmdLast = UdsClickUnit(game.SelectX, game.SelectY, uM, False)

                                                If game.ProcessingObj.SEuseMidcore Then
                                                    cmdLast.AddCommand(4, 12)
                                                    cmdLast.AddCommand(4, 67)
                                                    cmdLast.AddCommand(4, 68)
                                                    cmdLast.AddCommand(4, 9)
                                                End If

                                                cmdLast.SetFlag(True)
                                                Return cmdLast
                                            End If

                                            game.EditObj.TargetX = game.SelectX
                                            game.EditObj.TargetY = game.SelectY
                                            game.EditObj.TargetMap = game.EditObj.MapSelected

                                            game.TempCombat = New CombatClass(game, False)

                                            TheCoordinateTemp = New Coordinate

                                            TheCoordinateTemp.x = game.EditObj.TargetX
                                            TheCoordinateTemp.y = game.EditObj.TargetY
                                            TheCoordinateTemp.map = game.EditObj.TargetMap


                                            game.EditObj.TempUnitList = New UnitList
                                            game.EditObj.TempUnitList.add(game.EditObj.OrderUnit, -1, -1, -1)

                                            combatResult = game.TempCombat.Init(TheCoordinateTemp, 1, game.EditObj.TempUnitList, game.EditObj.OrderType, False, False, False)

                                            ' On a successful Init the battle countdown starts one
                                            ' second from now, and handleTimer takes over from
                                            ' there.
                                            If combatResult.OK = True Then

                                                game.EditObj.BattleTimerActive = True
                                                game.EditObj.BattleTimer = System.DateTime.Now + New TimeSpan(0, 0, 0, 0, 1000)


                                            End If
                                            ' Whatever Init returned, the flag is set and the
                                            ' later checks of this method still run.
                                            cmdLast.SetFlag(True)

                                        Else
                                            ' Landing refused: the view is rebuilt around the
                                            ' order unit, as in the out-of-range case.
                                            game.EditObj.TempCoordList.AddCoord(game.SelectX, game.SelectY, 0)

                                            game.EditObj.TempCoordListLastMove.AddCoord(uX, uY, 0)

                                            game.SelectX = uX
                                            game.SelectY = uY
                                            cmdLast.SetFlag(True)
                                            game.EditObj.UnitSelected = game.EditObj.OrderUnit
                                            cmdLast = UdsClickUnit(game.SelectX, game.SelectY, uM, False)

                                            cmdLast.AddCommand(4, 12)
                                            cmdLast.AddCommand(4, 67)
                                            cmdLast.AddCommand(4, 68)
                                            cmdLast.AddCommand(4, 9)
                                            Return cmdLast

                                        End If
                                    End If

                                    ' Order 36 runs the event in RuleVar(704) only when a hover
                                    ' path is shown and udsOrderPossible is set, and then clears
                                    ' the selection and order data. Otherwise the click only
                                    ' restores the previous selection.
                                    If game.EditObj.OrderType = 36 Then
                                        If game.EditObj.mouseOverActive And game.EditObj.udsOrderPossible Then
                                            If game.EditObj.SoundOn = True Then
                                                PlayAWave(game.AppPath & "sound/transfer.wav", game.EditObj, False, 0)
                                            End If

                                            eventNr = CInt(Val(game.Data.RuleVar(704)))
                                            game.EventRelatedObj.DoCheckSpecificEvent(eventNr, 0, 0, 0, 0, 0, 0, 0, 0, False)

                                            DrawLayersAndSuch(False)
                                            game.EditObj.UnitSelected = -1
                                            game.EditObj.OrderData = -1
                                            game.EditObj.udsOrderPossible = False
                                            game.EditObj.OrderX = -1

                                            cmdLast = UdsClickUnit(game.SelectX, game.SelectY, uM, False)
                                            cmdLast.SetFlag(True)
                                            Return cmdLast
                                        End If

                                        game.SelectX = uX
                                        game.SelectY = uY
                                        Return cmdLast
                                    End If

                                    ' Order 1: a hex next to the order unit (Distance 1) with any
                                    ' of its six TempAttack flags set becomes an attack through
                                    ' popup 22. OrderType is set to 2 so PopUpRefresh starts the
                                    ' countdown. In every other case b is set to 1, so the click
                                    ' is handled as a move further down.
                                    If game.EditObj.OrderType = 1 Then

                                        If game.Data.RuleVar(701) > 0 And game.EditObj.UnitSelected > -1 And game.EditObj.OrderUnit > -1 Then

                                            dothemove = False

                                            tempX = game.Data.UnitObj(game.EditObj.OrderUnit).X
                                            tempY = game.Data.UnitObj(game.EditObj.OrderUnit).Y

                                            If tempX > -1 AndAlso game.HandyFunctionsObj.Distance(tempX, tempY, 0, game.SelectX, game.SelectY, 0, 1) = 1 Then

                                                For ctr = 0 To 5
                                                    If game.EditObj.TempAttack(0).Value(game.SelectX, game.SelectY, ctr) Then
                                                        dothemove = True
                                                    End If
                                                Next ctr

                                                If dothemove Then
                                                    game.EditObj.PopupValue = 22

                                                    game.EditObj.TempUnitList = New UnitList
                                                    game.EditObj.TempUnitList.add(game.EditObj.OrderUnit, -1, -1, -1)

                                                    cmdLast.AddCommand(5, 14)
                                                    game.EditObj.MyDelegate = AddressOf PopUpRefresh
                                                    cmdLast.SetFlag(True)
                                                    game.EditObj.OrderType = 2
                                                    Return cmdLast

                                                End If


                                            End If


                                        End If

                                        b = 1
                                    End If


                                    ' Order 48 does the same, but the attack check also needs
                                    ' useLeftRightClickMode.
                                    If game.EditObj.OrderType = 48 Then

                                        If game.Data.RuleVar(701) > 0 And game.EditObj.useLeftRightClickMode And game.EditObj.UnitSelected > -1 And game.EditObj.OrderUnit > -1 Then

                                            dothemove = False

                                            tempX = game.Data.UnitObj(game.EditObj.OrderUnit).X
                                            tempY = game.Data.UnitObj(game.EditObj.OrderUnit).Y


                                            If tempX > -1 AndAlso game.HandyFunctionsObj.Distance(tempX, tempY, 0, game.SelectX, game.SelectY, 0, 1) = 1 Then


                                                For ctr = 0 To 5
                                                    If game.EditObj.TempAttack(0).Value(game.SelectX, game.SelectY, ctr) Then
                                                        dothemove = True
                                                    End If
                                                Next ctr

                                                If dothemove Then
                                                    game.EditObj.PopupValue = 22

                                                    game.EditObj.TempUnitList = New UnitList
                                                    game.EditObj.TempUnitList.add(game.EditObj.OrderUnit, -1, -1, -1)


                                                    cmdLast.AddCommand(5, 14)
                                                    game.EditObj.MyDelegate = AddressOf PopUpRefresh
                                                    cmdLast.SetFlag(True)
                                                    game.EditObj.OrderType = 2
                                                    Return cmdLast

                                                End If

                                            End If

                                        End If

                                        b = 1
                                    End If

                                End If

                            End If

                            ' In Round 0 the clicked hex is remembered as the start of the next
                            ' hexside edit.
                            If b = 2 Then

                                If game.Data.Round = 0 Then
                                    game.EditObj.RightClickX = game.SelectX
                                    game.EditObj.RightCLickY = game.SelectY
                                End If


                                ' Order 9 with b = 2 makes a different own unit the OrderTarget
                                ' and queues command (4,30).
                                If game.Data.Round > 0 AndAlso game.EditObj.OrderType = 9 Then


                                    If game.EditObj.UnitSelected > -1 AndAlso game.EditObj.OrderTarget <> game.EditObj.UnitSelected AndAlso game.EditObj.UnitSelected <> game.EditObj.OrderUnit AndAlso (game.Data.Round > 0 And game.Data.UnitObj(game.EditObj.UnitSelected).Regime = game.Data.Turn) Then
                                        game.EditObj.OrderTarget = game.EditObj.UnitSelected

                                        cmdLast.AddCommand(4, 30)

                                    End If

                                    If game.Data.RuleVar(839) = 0 Then
                                        cmdLast.AddCommand(4, 44)
                                        cmdLast.AddCommand(4, 18)
                                        cmdLast.AddCommand(4, 20)
                                        cmdLast.AddCommand(4, 66)
                                    Else
                                        cmdLast.AddCommand(4, 68)
                                        cmdLast.AddCommand(4, 69)
                                        cmdLast.AddCommand(4, 67)
                                        cmdLast.AddCommand(4, 9)
                                    End If

                                End If

                            End If


                            ' b = 1, including clicks turned into b = 1 above, runs the editing
                            ' pencils in Round 0 and most orders from Round 1 on.
                            If b = 1 Then

                                If game.Data.Round = 0 Then

                                    ' PencilType 1 with PencilMode 0 paints one hex's landscape. 6
                                    ' is the Yes result of MsgBox, so a hex without a location
                                    ' changes without asking. A sea landscape removes the owner.
                                    If game.EditObj.PencilType = 1 Then
                                        If game.EditObj.PencilMode = 0 Then

                                            iCounter = 6
                                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Location > -1 Then
                                                iCounter = MsgBox("There is a location in this hex. Are you sure to change landscape?", MsgBoxStyle.YesNo, "Shadow Empire : Planetary Conquest")
                                            End If

                                            If iCounter = 6 Then
                                                game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType = game.EditObj.PencilData1
                                                game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SpriteNr = game.EditObj.PencilData2
                                                game.HandyFunctionsObj.RandomizeHex(game.SelectX, game.SelectY, game.EditObj.MapSelected)

                                                If game.Data.LandscapeTypeObj(game.EditObj.PencilData1).IsSea Then
                                                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime = -1
                                                End If
                                            End If
                                        Else
                                            ' Any other PencilMode flood-fills the connected area
                                            ' and then refreshes the whole map.
                                            landscapeFill(game.EditObj.PencilData1, game.EditObj.PencilData2)
                                            game.EditObj.TempCoordList = New CoordList
                                            DoRefresh()

                                        End If

                                    ElseIf game.EditObj.PencilType = 10 Then
                                        ' PencilType 10 sets the special type and sprite, on one
                                        ' hex or by fill.
                                        If game.EditObj.PencilMode = 0 Then

                                            iCounter = 6

                                            game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SpecialType = game.EditObj.PencilData1
                                            game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SpecialSprite = game.EditObj.PencilData2

                                            DoRefresh()

                                        Else
                                            specialFill(game.EditObj.PencilData1, game.EditObj.PencilData2)
                                            game.EditObj.TempCoordList = New CoordList
                                            DoRefresh()

                                        End If
                                    ElseIf game.EditObj.PencilType = 9 Then
                                        ' PencilType 9 writes an AreaCode slot. The single-hex
                                        ' form does not refresh here.
                                        If game.EditObj.PencilMode = 0 Then

                                            game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).AreaCode(game.EditObj.PencilData1) = game.EditObj.PencilData2

                                        Else
                                            areacodeFill(game.EditObj.PencilData1, game.EditObj.PencilData2)
                                            game.EditObj.TempCoordList = New CoordList
                                            DoRefresh()
                                        End If
                                    ElseIf game.EditObj.PencilType = 11 Then
                                        ' PencilType 11 writes a hex lib var slot, on one hex or
                                        ' by fill.
                                        If game.EditObj.PencilMode = 0 Then

                                            game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SetHexLibVarValue(game.EditObj.PencilData1, game.EditObj.PencilData2)

                                        Else
                                            hexLibVarFill(game.EditObj.PencilData1, game.EditObj.PencilData2)
                                            game.EditObj.TempCoordList = New CoordList
                                            DoRefresh()
                                        End If
                                    ElseIf game.EditObj.PencilType = 2 Then
                                        ' The hexside pencils (2, 5 and 6) act on the side between
                                        ' the last clicked hex and this one. HexFacing is taken
                                        ' both ways and lowered by one for the side index. A
                                        ' facing of -1 skips the edit. Afterwards this hex becomes
                                        ' the next start, so a chain of clicks draws a line.
                                        facing1 = game.HandyFunctionsObj.HexFacing(game.EditObj.RightClickX, game.EditObj.RightCLickY, game.EditObj.MapSelected, game.SelectX, game.SelectY, game.EditObj.MapSelected)
                                        facing2 = game.HandyFunctionsObj.HexFacing(game.SelectX, game.SelectY, game.EditObj.MapSelected, game.EditObj.RightClickX, game.EditObj.RightCLickY, game.EditObj.MapSelected)
                                        If facing1 > -1 Then
                                            facing1 -= 1
                                            facing2 -= 1
                                            ' Each of the two hexes' road sides is toggled on its
                                            ' own between PencilData1 and -1.
                                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.RightClickX, game.EditObj.RightCLickY).RoadType(facing1) = -1 Then
                                                'start building/removing hexside road...
                                                game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.RightClickX, game.EditObj.RightCLickY).RoadType(facing1) = game.EditObj.PencilData1
                                            Else
                                                game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.RightClickX, game.EditObj.RightCLickY).RoadType(facing1) = -1
                                            End If

                                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).RoadType(facing2) = -1 Then
                                                game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).RoadType(facing2) = game.EditObj.PencilData1
                                            Else
                                                game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).RoadType(facing2) = -1
                                            End If
                                            game.EditObj.RightClickX = game.SelectX
                                            game.EditObj.RightCLickY = game.SelectY
                                        End If
                                    ElseIf game.EditObj.PencilType = 3 Then
                                        'regimes cannot be set on sea hexes
                                        If Not game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType).IsSea Then
                                            ' Clicking a hex already owned by the pencil regime
                                            ' clears its owner, or fills its area with -1. A
                                            ' PencilData1 above RegimeCounter also means no owner.
                                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime = game.EditObj.PencilData1 Then
                                                'remove
                                                If game.EditObj.PencilMode = 0 Then
                                                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime = -1
                                                Else
                                                    regimeFill(-1)
                                                    game.EditObj.TempCoordList = New CoordList
                                                    DoRefresh()
                                                End If

                                            Else
                                                If game.EditObj.PencilMode = 0 Then
                                                    If game.EditObj.PencilData1 > game.Data.RegimeCounter Then
                                                        game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime = -1
                                                    Else
                                                        game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime = game.EditObj.PencilData1

                                                    End If

                                                Else

                                                    If game.EditObj.PencilData1 > game.Data.RegimeCounter Then
                                                        regimeFill(-1)
                                                    Else
                                                        regimeFill(game.EditObj.PencilData1)
                                                    End If

                                                    game.EditObj.TempCoordList = New CoordList
                                                    DoRefresh()
                                                End If
                                            End If
                                        End If
                                    ElseIf game.EditObj.PencilType = 4 Then

                                        ' A location is placed only on a hex that has none.
                                        If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Location = -1 Then placeResult = EditorPlaceLocation()
                                    ElseIf game.EditObj.PencilType = 5 Then
                                        facing1 = game.HandyFunctionsObj.HexFacing(game.EditObj.RightClickX, game.EditObj.RightCLickY, game.EditObj.MapSelected, game.SelectX, game.SelectY, game.EditObj.MapSelected)
                                        facing2 = game.HandyFunctionsObj.HexFacing(game.SelectX, game.SelectY, game.EditObj.MapSelected, game.EditObj.RightClickX, game.EditObj.RightCLickY, game.EditObj.MapSelected)
                                        If facing1 > -1 Then
                                            facing1 -= 1
                                            facing2 -= 1
                                            ' Rivers toggle as a pair: both sides follow the state
                                            ' of the first hex's side.
                                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.RightClickX, game.EditObj.RightCLickY).RiverType(facing1) = -1 Then
                                                'start building/removing hexside river...
                                                game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.RightClickX, game.EditObj.RightCLickY).RiverType(facing1) = game.EditObj.PencilData1
                                                game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).RiverType(facing2) = game.EditObj.PencilData1
                                            Else
                                                game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).RiverType(facing2) = -1

                                                game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.RightClickX, game.EditObj.RightCLickY).RiverType(facing1) = -1
                                            End If
                                            game.EditObj.RightClickX = game.SelectX
                                            game.EditObj.RightCLickY = game.SelectY
                                        End If
                                    ElseIf game.EditObj.PencilType = 6 Then
                                        facing1 = game.HandyFunctionsObj.HexFacing(game.EditObj.RightClickX, game.EditObj.RightCLickY, game.EditObj.MapSelected, game.SelectX, game.SelectY, game.EditObj.MapSelected)
                                        facing2 = game.HandyFunctionsObj.HexFacing(game.SelectX, game.SelectY, game.EditObj.MapSelected, game.EditObj.RightClickX, game.EditObj.RightCLickY, game.EditObj.MapSelected)
                                        If facing1 > -1 Then
                                            facing1 -= 1
                                            facing2 -= 1
                                            ' Bridge flags toggle separately on each side.
                                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.RightClickX, game.EditObj.RightCLickY).Bridge(facing1) = False Then

                                                game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.RightClickX, game.EditObj.RightCLickY).Bridge(facing1) = True

                                            Else
                                                game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.RightClickX, game.EditObj.RightCLickY).Bridge(facing1) = False
                                            End If
                                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Bridge(facing2) = False Then

                                                game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Bridge(facing2) = True
                                            Else
                                                game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Bridge(facing2) = False
                                            End If

                                            game.EditObj.RightClickX = game.SelectX
                                            game.EditObj.RightCLickY = game.SelectY
                                        End If
                                    End If


                                    ' Editor commands after the pencil step. Order 1 here moves
                                    ' the order unit directly through EditorMovement, without the
                                    ' move rules of play.
                                    If game.EditObj.OrderType = 0 Then
                                        cmdLast.AddCommand(4, 18)
                                        cmdLast.AddCommand(4, 20)
                                        cmdLast.AddCommand(4, 44)
                                    Else
                                        If game.EditObj.OrderType = 1 Then
                                            game.ProcessingObj.EditorMovement(game.EditObj.OrderUnit, game.Data.UnitObj(game.EditObj.OrderUnit).X, game.Data.UnitObj(game.EditObj.OrderUnit).Y, game.Data.UnitObj(game.EditObj.OrderUnit).Map, game.SelectX, game.SelectY, game.EditObj.MapSelected)

                                            game.EditObj.OrderType = 0
                                            game.EditObj.UnitSelected = game.EditObj.OrderUnit

                                            If game.Data.RuleVar(839) = 0 Then

                                                cmdLast.AddCommand(4, 18)
                                                cmdLast.AddCommand(4, 20)
                                                cmdLast.AddCommand(4, 12)
                                                cmdLast.AddCommand(4, 66)
                                                cmdLast.AddCommand(4, 44)

                                            Else

                                                cmdLast.AddCommand(4, 69)
                                                cmdLast.AddCommand(4, 12)
                                                cmdLast.AddCommand(4, 67)
                                                cmdLast.AddCommand(4, 68)
                                                cmdLast.AddCommand(4, 9)
                                                If game.EditObj.inSimpleEditor Then cmdLast.AddCommand(4, 99)

                                            End If

                                            cmdLast.SetFlag(True)

                                            Return cmdLast

                                        End If

                                        If game.EditObj.OrderType = 3 Then
                                            cmdLast.AddCommand(4, 18)
                                            cmdLast.AddCommand(4, 20)
                                            cmdLast.AddCommand(4, 44)

                                        ElseIf game.EditObj.OrderType = 4 Then
                                            cmdLast.AddCommand(4, 18)
                                            cmdLast.AddCommand(4, 20)
                                            cmdLast.AddCommand(4, 44)

                                        ElseIf game.EditObj.OrderType = 5 Then
                                            cmdLast.AddCommand(4, 18)
                                            cmdLast.AddCommand(4, 20)
                                            cmdLast.AddCommand(4, 44)

                                        ElseIf game.EditObj.OrderType = 20 Then
                                            cmdLast.AddCommand(4, 18)
                                            cmdLast.AddCommand(4, 20)
                                            cmdLast.AddCommand(4, 44)

                                        ElseIf game.EditObj.OrderType = 21 Then
                                            cmdLast.AddCommand(4, 18)
                                            cmdLast.AddCommand(4, 20)
                                            cmdLast.AddCommand(4, 44)
                                        End If
                                    End If
                                End If

                                ' From Round 1 on, a click with the supply layer on traces a path,
                                ' and then the OrderType chain runs.
                                If game.Data.Round > 0 Then

                                    If game.EditObj.LayerSupplyOn Then

                                        ' Clicking the same hex again clears the path. A new hex
                                        ' rebuilds it by following TempSupCameFrom links until a
                                        ' link is off the map.
                                        If Not (game.EditObj.RightClickX = game.SelectX And game.EditObj.RightCLickY = game.SelectY And game.EditObj.RightClickMap = game.EditObj.MapSelected) Then
                                            game.EditObj.SupplyPath = New CoordList

                                            game.EditObj.RightClickX = game.SelectX
                                            game.EditObj.RightCLickY = game.SelectY
                                            game.EditObj.RightClickMap = game.EditObj.MapSelected

                                            walkX = game.EditObj.RightClickX
                                            walkY = game.EditObj.RightCLickY
                                            walkMap = game.EditObj.RightClickMap

                                            'follow the supply path back to its source
                                            While game.EditObj.TempSupCameFrom(walkMap).Value(walkX, walkY).onmap
                                                game.EditObj.SupplyPath.AddCoord(walkX, walkY, walkMap)
                                                nextX = game.EditObj.TempSupCameFrom(walkMap).Value(walkX, walkY).x
                                                nextY = game.EditObj.TempSupCameFrom(walkMap).Value(walkX, walkY).y
                                                nextMap = game.EditObj.TempSupCameFrom(walkMap).Value(walkX, walkY).map
                                                walkX = nextX
                                                walkY = nextY
                                                walkMap = nextMap
                                            End While
                                        Else
                                            game.EditObj.RightClickX = -1
                                            game.EditObj.RightCLickY = -1
                                            game.EditObj.SupplyPath = Nothing
                                        End If

                                        cmdLast.AddCommand(4, 18)
                                        cmdLast.AddCommand(4, 20)
                                        cmdLast.AddCommand(4, 44)
                                        cmdLast.AddCommand(4, 12)
                                    End If


                                    ' Orders 0 and 26 only redraw.
                                    If game.EditObj.OrderType = 0 Or game.EditObj.OrderType = 26 Then
                                        If game.Data.RuleVar(839) = 0 Then
                                            cmdLast.AddCommand(4, 18)
                                            cmdLast.AddCommand(4, 20)
                                            cmdLast.AddCommand(4, 44)
                                        Else
                                            cmdLast.AddCommand(4, 69)
                                            cmdLast.AddCommand(4, 68)
                                        End If
                                    ElseIf game.EditObj.OrderType = 43 Then

                                        ' Order 43 on a hex with TempValue 0 opens Form3 in mode
                                        ' 41 and cancels the order.
                                        If game.EditObj.TempValue(0).Value(game.SelectX, game.SelectY) = 0 Then
                                            TheForm = New Form3(formref)

                                            TheForm.Initialize(game.Data, 41, 0, 0, game, -1, True)


                                            game.EditObj.OrderType = 0
                                            game.EditObj.TempCoordList = New CoordList
                                            cmdLast.AddCommand(4, 12)
                                            cmdLast.AddCommand(4, 29)

                                            cmdLast.SetFlag(True)

                                            Return cmdLast
                                        End If
                                    Else
                                        ' Orders 1 and 48: a target with TempValue 9999 or more is
                                        ' unreachable, so the view is rebuilt around the order
                                        ' unit instead.
                                        If game.EditObj.OrderType = 1 Or game.EditObj.OrderType = 48 Then
                                            unitsToMove = New SimpleList

                                            If (game.EditObj.OrderType = 48 Or game.EditObj.OrderType = 1) AndAlso game.EditObj.TempValue(game.EditObj.MapSelected).Value(game.SelectX, game.SelectY) >= 9999 Then
                                                If game.Data.RuleVar(839) = 0 Then
                                                    game.EditObj.FeedBackString = "Cannot reach that hex"
                                                    cmdLast.AddCommand(4, 29)
                                                    cmdLast.AddCommand(4, 12)
                                                Else
                                                    cmdLast.AddCommand(4, 12)
                                                    cmdLast.AddCommand(4, 67)
                                                    cmdLast.AddCommand(4, 68)
                                                    cmdLast.AddCommand(4, 9)
                                                    If game.EditObj.inSimpleEditor Then cmdLast.AddCommand(4, 99)
                                                End If
                                                game.EditObj.UnitSelected = game.EditObj.OrderUnit
                                                game.EditObj.TempCoordList.AddCoord(game.SelectX, game.SelectY, 0)
                                                game.EditObj.TempCoordListLastMove.AddCoord(game.SelectX, game.SelectY, 0)
                                                game.SelectX = game.Data.UnitObj(game.EditObj.UnitSelected).X
                                                game.SelectY = game.Data.UnitObj(game.EditObj.UnitSelected).Y
                                                cmdLast.SetFlag(True)
                                                cmdLast = UdsClickUnit(game.SelectX, game.SelectY, uM, False)
                                                Return cmdLast
                                            End If

                                            'collect the units that move
                                            If game.EditObj.OrderType = 1 Then
                                                ' Order 1 moves only the order unit. Order 48 moves
                                                ' either every own non-predefined unit on its hex
                                                ' (RuleVar(954) = 1) or every own non-predefined
                                                ' unit with the same Historical.
                                                unitsToMove.Add(game.EditObj.OrderUnit, 1, 0, 0, 0, 0, 0, True, False)
                                            ElseIf game.Data.RuleVar(954) = 1 Then
                                                For ctr = 0 To game.Data.UnitCounter
                                                    If game.Data.UnitObj(ctr).X > -1 And game.Data.UnitObj(ctr).X = game.Data.UnitObj(game.EditObj.OrderUnit).X And game.Data.UnitObj(ctr).Y = game.Data.UnitObj(game.EditObj.OrderUnit).Y And game.Data.UnitObj(ctr).Regime = game.Data.Turn And game.Data.UnitObj(ctr).PreDef = -1 Then
                                                        unitsToMove.Add(ctr, 1, 0, 0, 0, 0, 0, True, False)
                                                    End If
                                                Next ctr
                                            Else
                                                historicalId = game.Data.UnitObj(game.EditObj.OrderUnit).Historical
                                                For ctr = 0 To game.Data.UnitCounter
                                                    If game.Data.UnitObj(ctr).Historical = historicalId And game.Data.UnitObj(ctr).Regime = game.Data.Turn And game.Data.UnitObj(ctr).PreDef = -1 Then
                                                        unitsToMove.Add(ctr, 1, 0, 0, 0, 0, 0, True, False)
                                                    End If
                                                Next ctr
                                            End If

                                            ' Each listed unit becomes OrderUnit in turn. For
                                            ' group moves its own prediction is recomputed first,
                                            ' so TempValue describes that unit.
                                            For ctr = 0 To unitsToMove.Counter
                                                game.EditObj.OrderUnit = unitsToMove.Id(ctr)
                                                If game.EditObj.OrderType = 48 Then
                                                    game.HandyFunctionsObj.MakeMovePrediction(game.EditObj.OrderUnit, game.Data.UnitObj(game.EditObj.OrderUnit).X, game.Data.UnitObj(game.EditObj.OrderUnit).Y, game.Data.UnitObj(game.EditObj.OrderUnit).Map, True, False, False, False, False, 0, True, True, False, False, False, False, False, -1, False, False, Nothing)
                                                End If
                                                game.EditObj.OldUnit = -1

                                                ' A target owned by this regime, or unowned, that
                                                ' already holds more than 14 units refuses the move.
                                                ' UnitCounter 15 means 16 units, since index 0 is
                                                ' the first.
                                                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitCounter > 14 And (game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime = game.Data.Turn Or game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime = -1) Then
                                                    game.EditObj.FeedBackString = "Already max ammount of 16 units in that hex."
                                                    If game.Data.RuleVar(839) = 0 Then
                                                        cmdLast.AddCommand(4, 29)
                                                        cmdLast.AddCommand(4, 66)
                                                    Else
                                                        cmdLast.AddCommand(4, 12)
                                                        cmdLast.AddCommand(4, 68)
                                                        cmdLast.AddCommand(4, 69)
                                                        cmdLast.AddCommand(4, 67)
                                                        cmdLast.AddCommand(4, 9)
                                                        If game.EditObj.inSimpleEditor Then cmdLast.AddCommand(4, 99)
                                                    End If
                                                    game.SelectX = uX
                                                    game.SelectY = uY
                                                    DrawLayersAndSuch(False)
                                                    cmdLast = UdsClickUnit(game.SelectX, game.SelectY, uM, False)
                                                    cmdLast.SetFlag(True)
                                                    Return cmdLast
                                                End If

                                                ' A unit already on the target, outside group moves,
                                                ' gets a feedback text. For order 1 the click ends
                                                ' here; for 48 the loop goes on with the next unit.
                                                If game.Data.UnitObj(game.EditObj.OrderUnit).X = game.SelectX And game.Data.UnitObj(game.EditObj.OrderUnit).Y = game.SelectY And game.Data.UnitObj(game.EditObj.OrderUnit).Map = game.EditObj.MapSelected And Not (game.EditObj.OrderType = 48) Then
                                                    game.EditObj.FeedBackString = "Unit is already in this hex."
                                                    If game.Data.RuleVar(839) = 0 Then
                                                        cmdLast.AddCommand(4, 29)
                                                        cmdLast.AddCommand(4, 66)
                                                    Else
                                                        cmdLast.AddCommand(4, 12)
                                                        cmdLast.AddCommand(4, 68)
                                                        cmdLast.AddCommand(4, 69)
                                                        cmdLast.AddCommand(4, 67)
                                                        cmdLast.AddCommand(4, 9)
                                                        If game.EditObj.inSimpleEditor Then cmdLast.AddCommand(4, 99)
                                                    End If
                                                    game.SelectX = uX
                                                    game.SelectY = uY
                                                    If game.EditObj.OrderType = 1 Then
                                                        Return cmdLast
                                                    End If
                                                ElseIf game.EditObj.TempValue(game.EditObj.MapSelected).Value(game.SelectX, game.SelectY) < 9999 Then
                                                    game.EditObj.DoCardSlot = -1
                                                    game.EditObj.AreaX = -1
                                                    game.EditObj.AreaY = -1
                                                    game.EditObj.AreaMap = -1
                                                    OrdRes = game.ProcessingObj.ExecuteMovement(game.EditObj.OrderUnit, game.Data.UnitObj(game.EditObj.OrderUnit).X, game.Data.UnitObj(game.EditObj.OrderUnit).Y, game.Data.UnitObj(game.EditObj.OrderUnit).Map, game.SelectX, game.SelectY, game.EditObj.MapSelected, False, False)
                                                    ' The slowest SF type and SF pick the move sound. A
                                                    ' MoveType of -1 uses the type's own file; otherwise
                                                    ' TempString(900 + MoveType) is used.
                                                    sfTypeNr = game.HandyFunctionsObj.GetLowestSpeed(game.EditObj.OrderUnit, -1, False, -1)
                                                    sfNr = game.HandyFunctionsObj.GetLowestSpeed(game.EditObj.OrderUnit, -1, True, -1)

                                                    'movement sound, only for the first unit
                                                    If sfTypeNr > -1 And ctr = 0 Then
                                                        If game.Data.SFObj(sfNr).MoveType = -1 Then
                                                            If Len(game.Data.SFTypeObj(sfTypeNr).MoveWAV) > 0 Then
                                                                PlayAWave(game.AppPath & "sound/" & game.Data.SFTypeObj(sfTypeNr).MoveWAV, game.EditObj, False, 0)
                                                            End If
                                                        ElseIf Len(game.Data.TempString(900 + game.Data.SFObj(sfNr).MoveType)) > 0 Then
                                                            PlayAWave(game.AppPath & "sound/" & game.Data.TempString(900 + game.Data.SFObj(sfNr).MoveType), game.EditObj, False, 0)
                                                        End If
                                                    End If

                                                    ' BattleUnit -1 means the move ended without combat.
                                                    If OrdRes.BattleUnit = -1 Then
                                                        If game.EditObj.OrderType <> 48 Then
                                                            game.EditObj.OrderType = 0
                                                        End If
                                                        game.EditObj.UnitSelected = game.EditObj.OrderUnit

                                                        ' In left/right click mode the moved hexes join the
                                                        ' LastMove list, so the next view rebuild repaints
                                                        ' them. Otherwise they become the repaint list.
                                                        If game.Data.RuleVar(701) > 0 And game.EditObj.useLeftRightClickMode Then
                                                            If OrdRes.OK Then
                                                                game.EditObj.TempCoordListLastMove.AddList(OrdRes.CList)
                                                            End If
                                                        ElseIf OrdRes.OK Then
                                                            game.EditObj.TempCoordList = OrdRes.CList
                                                        End If

                                                        If game.Data.RuleVar(839) = 0 Then
                                                            cmdLast.AddCommand(4, 44)
                                                            cmdLast.AddCommand(4, 20)
                                                            cmdLast.AddCommand(4, 18)
                                                            cmdLast.AddCommand(4, 12)
                                                            cmdLast.AddCommand(4, 29)
                                                            cmdLast.AddCommand(4, 66)
                                                        Else
                                                            cmdLast.AddCommand(4, 12)
                                                            cmdLast.AddCommand(4, 68)
                                                            cmdLast.AddCommand(4, 69)
                                                            cmdLast.AddCommand(4, 67)
                                                            cmdLast.AddCommand(4, 9)
                                                            If game.EditObj.inSimpleEditor Then cmdLast.AddCommand(4, 99)
                                                        End If

                                                        game.SelectX = game.Data.UnitObj(game.EditObj.OrderUnit).X
                                                        game.SelectY = game.Data.UnitObj(game.EditObj.OrderUnit).Y
                                                        ' The selection follows the unit to its new hex
                                                        ' before the view is rebuilt.
                                                        cmdLast = UdsClickUnit(game.SelectX, game.SelectY, uM, False)
                                                        cmdLast.SetFlag(True)

                                                        ' When shown, the supply layer is recomputed for the
                                                        ' moved unit.
                                                        If game.EditObj.LayerSupplyOn Then
                                                            game.EditObj.TempCoordList = New CoordList
                                                            game.HandyFunctionsObj.MakeSupplyLayer(game.EditObj.OrderUnit, False)
                                                        End If

                                                        'a card was triggered by the move
                                                        If game.EditObj.DoCardSlot > -1 Then
                                                            ' Cards with an area slot or a unit selection open
                                                            ' popup 1 or 3 after their pre-event. Any other card
                                                            ' is played at once.
                                                            If game.Data.ActionCardObj(game.EditObj.DoCardSlot).AreaSlot > -1 Then
                                                                game.ProcessingObj.PlayCardPreEvent(game.EditObj.DoCardSlot)
                                                                game.EditObj.AreaSlot = game.Data.ActionCardObj(game.EditObj.DoCardSlot).AreaSlot
                                                                game.EditObj.AreaValue = game.Data.ActionCardObj(game.EditObj.DoCardSlot).AreaValue
                                                                game.EditObj.PopupValue = 1
                                                                cmdLast.AddCommand(5, 14)
                                                                game.EditObj.MyDelegate = AddressOf PopUpRefresh
                                                                cmdLast.SetFlag(True)
                                                                game.EditObj.OrderType = 0
                                                                Return cmdLast
                                                            End If

                                                            If game.Data.ActionCardObj(game.EditObj.DoCardSlot).UnitSelect Then
                                                                game.ProcessingObj.PlayCardPreEvent(game.EditObj.DoCardSlot)
                                                                game.EditObj.PopupValue = 3
                                                                cmdLast.AddCommand(5, 14)
                                                                game.EditObj.MyDelegate = AddressOf PopUpRefresh
                                                                cmdLast.SetFlag(True)
                                                                game.EditObj.OrderType = 0
                                                                Return cmdLast
                                                            End If

                                                            ' Message count before playing, so new messages can
                                                            ' be detected afterwards.
                                                            messCounterBefore = game.Data.RegimeObj(game.Data.Turn).MessCounter
                                                            game.ProcessingObj.PlayCard(game.EditObj.DoCardSlot)

                                                            ' A card can ask for a game load. The form reference
                                                            ' is kept across LoadGameNow and put back.
                                                            If Len(game.Data.LoadGame) > 0 Then
                                                                game.FormRef.Cursor = Cursors.WaitCursor
                                                                formBackup = game.FormRef
                                                                game.HandyFunctionsObj.LoadGameNow()
                                                                game.FormRef = CType(formBackup, Form1)
                                                                game.FormRef.Cursor = Cursors.Default
                                                                cmdLast.AddCommand(3, 13)
                                                                game.EditObj.OrderType = 0
                                                                Return cmdLast
                                                            End If

                                                            'drop production that can no longer be made
                                                            removedCount = 0
                                                            ' Each production slot 0-3 of this regime's
                                                            ' locations is cleared when CanProduceItem now
                                                            ' refuses it; removedCount counts these.
                                                            For locNr = 0 To game.Data.LocCounter
                                                                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.Data.LocObj(locNr).X, game.Data.LocObj(locNr).Y).Regime = game.Data.Turn Then
                                                                    For prodSlot = 0 To 3
                                                                        If game.Data.LocObj(locNr).Production(prodSlot) > -1 Then
                                                                            If Not game.HandyFunctionsObj.CanProduceItem(locNr, game.Data.Turn, game.Data.LocObj(locNr).Production(prodSlot), -1, False, True).result Then
                                                                                removedCount += 1
                                                                                game.Data.LocObj(locNr).Production(prodSlot) = -1
                                                                                game.Data.LocObj(locNr).ProdPointRemainder(prodSlot) = 0
                                                                                game.Data.LocObj(locNr).ProdPercent(prodSlot) = 0
                                                                            End If
                                                                        End If
                                                                    Next prodSlot
                                                                End If
                                                            Next locNr

                                                            ' New messages open popup 0, starting at the current
                                                            ' message counter.
                                                            If game.Data.RegimeObj(game.Data.Turn).MessCounter > messCounterBefore Then
                                                                game.EditObj.PopupValue = 0
                                                                game.EditObj.FromMessage = game.Data.RegimeObj(game.Data.Turn).MessCounter
                                                                cmdLast.AddCommand(5, 14)
                                                                game.EditObj.MyDelegate = AddressOf PopUpRefresh
                                                                cmdLast.SetFlag(True)
                                                                Return cmdLast
                                                            End If
                                                        End If
                                                    Else
                                                        'the move ran into a battle
                                                        game.TempCombat = New CombatClass(game, False)
                                                        TheCoordinateTemp = New Coordinate
                                                        TheCoordinateTemp.x = OrdRes.BattleX
                                                        TheCoordinateTemp.y = OrdRes.BattleY
                                                        TheCoordinateTemp.map = OrdRes.BattleMap
                                                        game.EditObj.TempUnitList = New UnitList
                                                        game.EditObj.TempUnitList.add(OrdRes.BattleUnit, -1, -1, -1)
                                                        game.EditObj.DoCardSlot = -1
                                                        OrdRes = game.TempCombat.Init(TheCoordinateTemp, 1, game.EditObj.TempUnitList, game.EditObj.OrderType, False, False, False)
                                                        ' Same result handling as a battle started by the
                                                        ' timer: popup 7 or command (3,5).
                                                        If OrdRes.OK Then
                                                            If game.Data.RuleVar(839) = 1 Then
                                                                game.EditObj.PopupValue = 7
                                                                cmdLast.AddCommand(5, 14)
                                                                game.EditObj.MyDelegate = AddressOf PopUpRefresh
                                                                cmdLast.SetFlag(True)
                                                                Return cmdLast
                                                            End If
                                                            cmdLast.AddCommand(3, 5)
                                                            cmdLast.SetFlag(True)
                                                            Return cmdLast
                                                        End If
                                                        If game.Data.RuleVar(839) = 0 Then
                                                            cmdLast.AddCommand(4, 44)
                                                            cmdLast.AddCommand(4, 20)
                                                            cmdLast.AddCommand(4, 18)
                                                            cmdLast.AddCommand(4, 12)
                                                            cmdLast.AddCommand(4, 29)
                                                            cmdLast.AddCommand(4, 66)
                                                        Else
                                                            cmdLast.AddCommand(4, 68)
                                                            cmdLast.AddCommand(4, 69)
                                                            cmdLast.AddCommand(4, 12)
                                                            cmdLast.AddCommand(4, 67)
                                                            cmdLast.AddCommand(4, 9)
                                                        End If
                                                        cmdLast.SetFlag(True)
                                                        Return cmdLast
                                                    End If
                                                Else
                                                    ' Unreachable target: with RuleVar(839) at 0 a
                                                    ' feedback text is shown, and the view goes back to
                                                    ' the order unit.
                                                    If game.Data.RuleVar(839) = 0 Then
                                                        game.EditObj.FeedBackString = "Cannot reach that hex"
                                                        cmdLast.AddCommand(4, 29)
                                                        cmdLast.AddCommand(4, 12)
                                                    Else
                                                        cmdLast.AddCommand(4, 12)
                                                        cmdLast.AddCommand(4, 67)
                                                        cmdLast.AddCommand(4, 68)
                                                        cmdLast.AddCommand(4, 9)
                                                        If game.EditObj.inSimpleEditor Then cmdLast.AddCommand(4, 99)
                                                    End If
                                                    game.EditObj.UnitSelected = game.EditObj.OrderUnit
                                                    game.SelectX = game.Data.UnitObj(game.EditObj.UnitSelected).X
                                                    game.SelectY = game.Data.UnitObj(game.EditObj.UnitSelected).Y
                                                    cmdLast.SetFlag(True)
                                                    cmdLast = UdsClickUnit(game.SelectX, game.SelectY, uM, False)
                                                    Return cmdLast
                                                End If
                                            Next ctr

                                            ' Only the uds left/right click mode keeps the move
                                            ' order active after the loop.
                                            If game.Data.RuleVar(701) < 1 Or Not game.EditObj.useLeftRightClickMode Then
                                                game.EditObj.OrderType = 0
                                            End If
                                            Return cmdLast
                                        End If

                                        ' Order 25 subtype 1 adds the clicked hex when
                                        ' CanAddRoadToHex accepts it, given the hexes already in
                                        ' TempCoordList.
                                        If game.EditObj.OrderType = 25 Then
                                            If game.EditObj.OrderSubType = 1 AndAlso game.HandyFunctionsObj.CanAddRoadToHex(game.SelectX, game.SelectY, game.EditObj.MapSelected, game.EditObj.OrderUnit, game.EditObj.TempCoordList) Then
                                                game.EditObj.TempCoordList.AddCoord(game.SelectX, game.SelectY, game.EditObj.MapSelected)
                                                cmdLast.AddCommand(4, 40)
                                                cmdLast.AddCommand(4, 12)
                                                cmdLast.AddCommand(4, 66)
                                            End If
                                            If game.EditObj.OrderSubType = 2 Then
                                                cmdLast.AddCommand(4, 40)
                                            End If
                                            If game.EditObj.OrderSubType = 3 Then
                                                cmdLast.AddCommand(4, 40)
                                            End If
                                            If game.EditObj.OrderSubType = 4 Then
                                                cmdLast.AddCommand(4, 40)
                                            End If
                                            If game.EditObj.OrderSubType = 5 Then
                                                cmdLast.AddCommand(4, 40)
                                            End If
                                        ElseIf game.EditObj.OrderType = 2 Then
                                            If game.Data.RuleVar(839) = 0 Then
                                                cmdLast.AddCommand(4, 44)
                                                cmdLast.AddCommand(4, 20)
                                                cmdLast.AddCommand(4, 18)
                                                cmdLast.AddCommand(4, 66)
                                            Else
                                                cmdLast.AddCommand(4, 68)
                                                cmdLast.AddCommand(4, 69)
                                                cmdLast.AddCommand(4, 67)
                                                cmdLast.AddCommand(4, 9)
                                            End If
                                        ElseIf game.EditObj.OrderType = 12 Then
                                            If game.Data.RuleVar(839) = 0 Then
                                                cmdLast.AddCommand(4, 44)
                                                cmdLast.AddCommand(4, 20)
                                                cmdLast.AddCommand(4, 18)
                                                cmdLast.AddCommand(4, 66)
                                            Else
                                                cmdLast.AddCommand(4, 68)
                                                cmdLast.AddCommand(4, 69)
                                                cmdLast.AddCommand(4, 67)
                                                cmdLast.AddCommand(4, 9)
                                            End If
                                        ElseIf game.EditObj.OrderType = 11 Or game.EditObj.OrderType = 14 Or game.EditObj.OrderType = 33 Or game.EditObj.OrderType = 55 Then
                                            If game.Data.RuleVar(839) = 0 Then
                                                cmdLast.AddCommand(4, 44)
                                                cmdLast.AddCommand(4, 20)
                                                cmdLast.AddCommand(4, 18)
                                                cmdLast.AddCommand(4, 66)
                                            Else
                                                cmdLast.AddCommand(4, 68)
                                                cmdLast.AddCommand(4, 69)
                                                cmdLast.AddCommand(4, 67)
                                                cmdLast.AddCommand(4, 9)
                                            End If
                                        ElseIf game.EditObj.OrderType = 13 Then
                                            If game.Data.RuleVar(839) = 0 Then
                                                cmdLast.AddCommand(4, 44)
                                                cmdLast.AddCommand(4, 20)
                                                cmdLast.AddCommand(4, 18)
                                                cmdLast.AddCommand(4, 66)
                                            Else
                                                cmdLast.AddCommand(4, 68)
                                                cmdLast.AddCommand(4, 69)
                                                cmdLast.AddCommand(4, 67)
                                                cmdLast.AddCommand(4, 9)
                                            End If
                                        ElseIf game.EditObj.OrderType = 35 Then
                                            If game.Data.RuleVar(839) = 0 Then
                                                cmdLast.AddCommand(4, 44)
                                                cmdLast.AddCommand(4, 20)
                                                cmdLast.AddCommand(4, 18)
                                                cmdLast.AddCommand(4, 66)
                                            Else
                                                cmdLast.AddCommand(4, 68)
                                                cmdLast.AddCommand(4, 69)
                                                cmdLast.AddCommand(4, 67)
                                                cmdLast.AddCommand(4, 9)
                                            End If
                                        ElseIf game.EditObj.OrderType = 36 Then
                                            If game.Data.RuleVar(839) = 0 Then
                                                cmdLast.AddCommand(4, 44)
                                                cmdLast.AddCommand(4, 20)
                                                cmdLast.AddCommand(4, 18)
                                                cmdLast.AddCommand(4, 66)
                                            Else
                                                cmdLast.AddCommand(4, 68)
                                                cmdLast.AddCommand(4, 69)
                                                cmdLast.AddCommand(4, 67)
                                                cmdLast.AddCommand(4, 9)
                                            End If
                                        ElseIf game.EditObj.OrderType = 40 Then
                                            ' Order 40 runs AirSupplyNeeded for the selected
                                            ' unit's hex and copies TempValue2 into TempValue over
                                            ' the whole map. With no unit selected, the third grid
                                            ' is reset.
                                            If game.EditObj.UnitSelected > -1 Then
                                                game.HandyFunctionsObj.AirSupplyNeeded(game.Data.UnitObj(game.EditObj.UnitSelected).X, game.Data.UnitObj(game.EditObj.UnitSelected).Y, 0)
                                                For walkX = 0 To game.Data.MapObj(0).MapWidth
                                                    For walkY = 0 To game.Data.MapObj(0).MapHeight
                                                        game.EditObj.TempValue(0).Value(walkX, walkY) = game.EditObj.TempValue2(0).Value(walkX, walkY)
                                                    Next walkY
                                                Next walkX
                                            Else
                                                game.EditObj.TempCoordList = New CoordList
                                                game.HandyFunctionsObj.RedimTempValue3(9999)
                                            End If
                                            cmdLast.AddCommand(4, 12)
                                            cmdLast.AddCommand(4, 68)
                                            cmdLast.AddCommand(4, 69)
                                            cmdLast.AddCommand(4, 67)
                                            cmdLast.AddCommand(4, 9)
                                        ElseIf game.EditObj.OrderType = 15 Then
                                            If game.Data.RuleVar(839) = 0 Then
                                                cmdLast.AddCommand(4, 44)
                                                cmdLast.AddCommand(4, 20)
                                                cmdLast.AddCommand(4, 18)
                                                cmdLast.AddCommand(4, 66)
                                            Else
                                                cmdLast.AddCommand(4, 68)
                                                cmdLast.AddCommand(4, 69)
                                                cmdLast.AddCommand(4, 67)
                                                cmdLast.AddCommand(4, 9)
                                            End If
                                        ElseIf game.EditObj.OrderType = 3 Then
                                            If game.Data.RuleVar(839) = 0 Then
                                                cmdLast.AddCommand(4, 44)
                                                cmdLast.AddCommand(4, 20)
                                                cmdLast.AddCommand(4, 18)
                                                cmdLast.AddCommand(4, 66)
                                            Else
                                                cmdLast.AddCommand(4, 68)
                                                cmdLast.AddCommand(4, 69)
                                                cmdLast.AddCommand(4, 67)
                                                cmdLast.AddCommand(4, 9)
                                            End If
                                        ElseIf game.EditObj.OrderType = 9 Then
                                            ' Order 9 accepts own units, and also allied units
                                            ' when RuleVar(528) is 1 and RegimeRel is 2.
                                            If game.EditObj.UnitSelected > -1 AndAlso game.EditObj.OrderTarget <> game.EditObj.UnitSelected AndAlso game.EditObj.UnitSelected <> game.EditObj.OrderUnit AndAlso game.Data.Round > 0 And (game.Data.UnitObj(game.EditObj.UnitSelected).Regime = game.Data.Turn Or game.Data.RuleVar(528) = 1 And game.Data.RegimeObj(game.Data.Turn).RegimeRel(game.Data.UnitObj(game.EditObj.UnitSelected).Regime) = 2) Then
                                                game.EditObj.OrderTarget = game.EditObj.UnitSelected
                                                cmdLast.AddCommand(4, 30)
                                            End If
                                            If game.Data.RuleVar(839) = 0 Then
                                                cmdLast.AddCommand(4, 44)
                                                cmdLast.AddCommand(4, 20)
                                                cmdLast.AddCommand(4, 18)
                                                cmdLast.AddCommand(4, 66)
                                            Else
                                                cmdLast.AddCommand(4, 68)
                                                cmdLast.AddCommand(4, 69)
                                                cmdLast.AddCommand(4, 67)
                                                cmdLast.AddCommand(4, 9)
                                            End If
                                        ElseIf game.EditObj.OrderType = 45 Then
                                            ' Order 45 takes the selected unit as OrderUnit when
                                            ' it is own, or -1 when none is selected.
                                            If game.EditObj.UnitSelected > -1 Then
                                                If game.Data.Round > 0 And game.Data.UnitObj(game.EditObj.UnitSelected).Regime = game.Data.Turn Then
                                                    game.EditObj.OrderUnit = game.EditObj.UnitSelected
                                                    cmdLast.AddCommand(4, 87)
                                                End If
                                            Else
                                                game.EditObj.OrderUnit = game.EditObj.UnitSelected
                                                cmdLast.AddCommand(4, 87)
                                            End If
                                        ElseIf game.EditObj.OrderType = 6 Then
                                            ' Order 6 picks a producing location of this regime
                                            ' (any regime in Round 0), unless InsideSlotty is set.
                                            If game.SelectX > -1 And game.SelectY > -1 Then
                                                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Location > -1 AndAlso Not game.EditObj.InsideSlotty AndAlso (game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime = game.Data.Turn Or game.Data.Round = 0) AndAlso game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Location).Type).MaxProd > 0 Then
                                                    game.EditObj.OrderLoc = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Location
                                                    cmdLast.AddCommand(4, 44)
                                                    cmdLast.AddCommand(4, 25)
                                                    If Not game.EditObj.ProdFlap Then
                                                        cmdLast.AddCommand(4, 18)
                                                    End If
                                                End If
                                            End If
                                        ElseIf game.EditObj.OrderType = 18 Or game.EditObj.OrderType = 49 Then
                                            ' Orders 18 and 49 with both a unit and a target store
                                            ' the clicked hex as the target.
                                            If game.EditObj.OrderUnit > -1 And game.EditObj.OrderTarget > -1 Then
                                                game.EditObj.TargetX = game.SelectX
                                                game.EditObj.TargetY = game.SelectY
                                                cmdLast.AddCommand(4, 35)
                                            Else
                                                cmdLast.AddCommand(4, 44)
                                                cmdLast.AddCommand(4, 20)
                                                cmdLast.AddCommand(4, 18)
                                                cmdLast.AddCommand(4, 66)
                                            End If
                                        ElseIf game.EditObj.OrderType = 7 Or game.EditObj.OrderType = 44 Then
                                            ' Orders 7 and 44 need an own or allied hex; otherwise
                                            ' the order is cancelled.
                                            If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.Turn, game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Regime, False) Then
                                                game.EditObj.OrderX = game.SelectX
                                                game.EditObj.OrderY = game.SelectY
                                                If game.EditObj.OrderType = 7 Then
                                                    cmdLast.AddCommand(4, 88)
                                                End If
                                                If game.EditObj.OrderType = 44 Then
                                                    cmdLast.AddCommand(4, 89)
                                                End If
                                            Else
                                                game.EditObj.OrderType = 0
                                                cmdLast.AddCommand(4, 12)
                                                cmdLast.AddCommand(1, 5)
                                                cmdLast.AddCommand(4, 67)
                                                cmdLast.AddCommand(2, 69)
                                                cmdLast.AddCommand(4, 68)
                                                cmdLast.AddCommand(4, 9)
                                            End If
                                        ElseIf game.EditObj.OrderType = 34 Then
                                            cmdLast.AddCommand(4, 44)
                                            cmdLast.AddCommand(4, 20)
                                            cmdLast.AddCommand(4, 66)
                                        ElseIf game.EditObj.OrderType = 19 Or game.EditObj.OrderType = 42 Then
                                            cmdLast.AddCommand(4, 68)
                                            cmdLast.AddCommand(4, 69)
                                            cmdLast.AddCommand(4, 67)
                                            cmdLast.AddCommand(4, 9)
                                        ElseIf game.EditObj.OrderType = 20 Then
                                            cmdLast.AddCommand(4, 68)
                                            cmdLast.AddCommand(4, 69)
                                            cmdLast.AddCommand(4, 67)
                                            cmdLast.AddCommand(4, 9)
                                        ElseIf game.EditObj.OrderType = 21 Then
                                            cmdLast.AddCommand(4, 68)
                                            cmdLast.AddCommand(4, 69)
                                            cmdLast.AddCommand(4, 67)
                                            cmdLast.AddCommand(4, 9)
                                        ElseIf game.EditObj.OrderType = 4 Then
                                            cmdLast.AddCommand(4, 44)
                                            cmdLast.AddCommand(4, 20)
                                            cmdLast.AddCommand(4, 18)
                                            cmdLast.AddCommand(4, 66)
                                        ElseIf game.EditObj.OrderType = 5 Then
                                            cmdLast.AddCommand(4, 44)
                                            cmdLast.AddCommand(4, 20)
                                        End If
                                    End If

                                End If
                            ElseIf game.EditObj.LayerSupplyOn Then
                                ' For clicks other than b = 1, a shown supply layer toggles the
                                ' path as above.
                                If Not (game.EditObj.RightClickX = game.SelectX And game.EditObj.RightCLickY = game.SelectY And game.EditObj.RightClickMap = game.EditObj.MapSelected) Then
                                    game.EditObj.SupplyPath = New CoordList

                                    game.EditObj.RightClickX = game.SelectX
                                    game.EditObj.RightCLickY = game.SelectY
                                    game.EditObj.RightClickMap = game.EditObj.MapSelected

                                    walkX = game.EditObj.RightClickX
                                    walkY = game.EditObj.RightCLickY
                                    walkMap = game.EditObj.RightClickMap

                                    While game.EditObj.TempSupCameFrom(walkMap).Value(walkX, walkY).onmap
                                        game.EditObj.SupplyPath.AddCoord(walkX, walkY, walkMap)
                                        nextX = game.EditObj.TempSupCameFrom(walkMap).Value(walkX, walkY).x
                                        nextY = game.EditObj.TempSupCameFrom(walkMap).Value(walkX, walkY).y
                                        nextMap = game.EditObj.TempSupCameFrom(walkMap).Value(walkX, walkY).map
                                        walkX = nextX
                                        walkY = nextY
                                        walkMap = nextMap
                                    End While
                                Else
                                    game.EditObj.RightClickX = -1
                                    game.EditObj.RightCLickY = -1
                                    game.EditObj.SupplyPath = Nothing
                                End If

                                cmdLast.AddCommand(4, 18)
                                cmdLast.AddCommand(4, 20)
                                cmdLast.AddCommand(4, 44)
                                cmdLast.AddCommand(4, 12)

                            ElseIf (game.EditObj.OrderType = 0 Or game.EditObj.OrderType = 26) AndAlso game.Data.RuleVar(839) = 0 Then
                                cmdLast.AddCommand(4, 18)
                                cmdLast.AddCommand(4, 20)
                                cmdLast.AddCommand(4, 44)
                            End If

                            ' Without the permanent overlay, only the old and new hexes are
                            ' repainted, plus the six neighbours while painting landscape in Round
                            ' 0. With the overlay the whole map is repainted.
                            If game.Data.PermanentOverlayUse = False Then
                                DrawLayersAndSuch(False)

                                SubPartList(ctr2).PaintCoordinate(Nothing, uX, uY, uM, 255, Nothing)
                                SubPartList(ctr2).PaintCoordinate(Nothing, game.SelectX, game.SelectY, game.EditObj.MapSelected, 255, Nothing)


                                If game.Data.Round = 0 And game.EditObj.PencilType = 1 Then
                                    For ctr = 1 To 6
                                        neighbour = game.HandyFunctionsObj.HexNeighbourSameMap(game.SelectX, game.SelectY, game.EditObj.MapSelected, ctr)
                                        If neighbour.onmap = True Then
                                            SubPartList(ctr2).PaintCoordinate(Nothing, neighbour.x, neighbour.y, neighbour.map, 255, Nothing)
                                        End If
                                    Next ctr
                                End If


                            Else
                                game.EditObj.TempCoordList = New CoordList

                                SubPartList(ctr2).Paint()

                            End If
                            cmdLast.SetFlag(True)

                            If game.Data.RuleVar(839) = 0 Then
                                cmdLast.AddCommand(4, 66)
                            Else
                                cmdLast.AddCommand(4, 67)
                                cmdLast.AddCommand(4, 9)
                            End If

                            Return cmdLast

                        End If
                    End If
                End If

            Next ctr2
            ' The click was not on the map sub-part.
            cmdLast.SetFlag(False)
            Return cmdLast
        End If

        cmdLast.SetFlag(False)
        Return cmdLast


    End Function
    ''' <summary>
    ''' Recomputes the air or artillery range, supply and HQ layers after a selection change. It
    ''' returns True when a layer changed. Unless noClearMap is True, a True result also repaints
    ''' the whole map with an empty list. Otherwise only the hexes of units in the old and new HQ
    ''' groups are repainted.
    ''' </summary>
    Function DrawLayersAndSuch(Optional ByVal noClearMap As Boolean = False) As Boolean
        Dim ctr As Integer

        Dim ctr4 As Integer

        Dim tempX As Integer
        Dim tempY As Integer

        Dim Value1 As Integer
        Dim UnitRange As Integer
        Dim needSupply As Boolean
        Dim oldRange As Integer

        Dim TheCoord As Coordinate

        ctr4 = 0

        ' Returns False at once during AI moves or order type 26.
        If game.EditObj.OrderType = 26 Or game.EditObj.AIMoving Then
            Return False
        End If
        DrawLayersAndSuch = False

        If game.EditObj.ShowAirRange = True And game.EditObj.OrderType = 0 Then

            'check if we have an old unit with air/artillery range shown..
            If game.EditObj.OldUnit > -1 AndAlso game.EditObj.OldUnit <> game.EditObj.UnitSelected Then

                If game.HandyFunctionsObj.HasUnitAirSF(game.EditObj.OldUnit, False, False, False) Then

                    If game.Data.Turn = game.Data.UnitObj(game.EditObj.OldUnit).Regime Then

                        game.HandyFunctionsObj.RedimTempValue(9999, Nothing)

                        DrawLayersAndSuch = True


                    End If

                ElseIf game.HandyFunctionsObj.HasUnitArtSF(game.EditObj.OldUnit, game.Data) Then

                    game.HandyFunctionsObj.RedimTempValue(9999, Nothing)

                    DrawLayersAndSuch = True

                End If
            End If

            If game.EditObj.UnitSelected > -1 And game.EditObj.OldUnit <> game.EditObj.UnitSelected AndAlso game.Data.Turn = game.Data.UnitObj(game.EditObj.UnitSelected).Regime Then

                If game.HandyFunctionsObj.HasUnitAirSF(game.EditObj.UnitSelected, False, False, False) = True Then


                    ' Value1 = Int(R * RuleVar(147)) - R, where R is the lowest air readiness. For
                    ' example, R 60 with a factor of 1.5 gives 90 - 60 = 30. The prediction runs
                    ' when R - Value1 is positive, here 30, and gets Value1 as an argument.
                    Value1 = Int(game.HandyFunctionsObj.GetLowestAirRdn(game.EditObj.UnitSelected, True) * game.Data.RuleVar(147)) - game.HandyFunctionsObj.GetLowestAirRdn(game.EditObj.UnitSelected, True)

                    game.HandyFunctionsObj.RedimTempValue(9999, Nothing)

                    If game.HandyFunctionsObj.GetLowestAirRdn(game.EditObj.UnitSelected, True) - Value1 > 0 Then

                        game.HandyFunctionsObj.MakeMovePrediction(game.EditObj.UnitSelected, game.Data.UnitObj(game.EditObj.UnitSelected).X, game.Data.UnitObj(game.EditObj.UnitSelected).Y, 0, False, False, True, False, True, Value1, False, False, False, False, False, True, False, -1, False, False, Nothing)

                        DrawLayersAndSuch = True

                    End If

                ElseIf game.HandyFunctionsObj.HasUnitArtSF(game.EditObj.UnitSelected, game.Data) Then

                    ' Artillery: each hex in a box of range plus 1 around the unit, clipped to the
                    ' map, gets 0 in TempValue when CanDoArtAttack accepts it.
                    UnitRange = game.HandyFunctionsObj.GetUnitBestArtRange(game.EditObj.UnitSelected, game.Data) + 1
                    game.HandyFunctionsObj.RedimTempValue(9999, Nothing)

                    For tempX = System.Math.Max(0, game.Data.UnitObj(game.EditObj.UnitSelected).X - UnitRange) To System.Math.Min(game.Data.MapObj(0).MapWidth, tempX + game.Data.UnitObj(game.EditObj.UnitSelected).X + UnitRange)
                        For tempY = System.Math.Max(0, game.Data.UnitObj(game.EditObj.UnitSelected).Y - UnitRange) To System.Math.Min(game.Data.MapObj(0).MapHeight, tempX + game.Data.UnitObj(game.EditObj.UnitSelected).Y + UnitRange)

                            TheCoord = New Coordinate
                            TheCoord.onmap = True
                            TheCoord.x = tempX
                            TheCoord.y = tempY

                            If game.HandyFunctionsObj.CanDoArtAttack(game.EditObj.UnitSelected, TheCoord, False) Then
                                game.EditObj.TempValue(0).Value(tempX, tempY) = 0
                            End If
                        Next tempY
                    Next tempX

                    DrawLayersAndSuch = True


                End If

            End If


        End If

        'supply range layer
        If game.EditObj.ShowLISRange = True And game.Data.RuleVar(403) > 0 Then

            ' The supply grid is recomputed when it is missing, or when any own hex still holds
            ' 9999 in it.
            needSupply = False
            If IsNothing(game.EditObj.TempSup(0)) = False Then
                For tempX = 0 To game.Data.MapObj(0).MapWidth
                    For tempY = 0 To game.Data.MapObj(0).MapHeight

                        If game.Data.MapObj(0).HexObj(tempX, tempY).Regime = game.Data.Turn AndAlso game.EditObj.TempSup(0).Value(tempX, tempY) >= 9999 Then
                            needSupply = True
                        End If

                    Next tempY
                Next tempX
            Else
                needSupply = True
            End If

            If needSupply Then

                game.HandyFunctionsObj.RedimTempSup(9999)


                If IsNothing(game.DC2AIObj) Then
                    game.DC2AIObj = New DC2AIClass(game)
                End If

                ' The AI supply range is raised to 100 for this calculation and restored
                ' afterwards.
                oldRange = game.DC2AIObj.VAR_SUPPLY_MAXIMUM_RANGE
                game.DC2AIObj.VAR_SUPPLY_MAXIMUM_RANGE = 100

                Dim newaisupmatrix As New AIMatrix(game.DC2AIObj)
                Dim supmatcompress As New AIMatrix(game.DC2AIObj)

                ' Seed grid: foreign hexes 9999, own hexes 9998, and own road hexes with a
                ' positive LIS value in slot 6 (preview or history) 0. The compression grid marks
                ' own hexes 1 and others 2. The result is copied into TempSup(0).
                For tempX = 0 To game.Data.MapObj(0).MapWidth
                    For tempY = 0 To game.Data.MapObj(0).MapHeight

                        newaisupmatrix.Value(tempX, tempY) = 9999
                        supmatcompress.Value(tempX, tempY) = 2

                        If game.Data.MapObj(0).HexObj(tempX, tempY).Regime = game.Data.Turn Then
                            newaisupmatrix.Value(tempX, tempY) = 9998

                            supmatcompress.Value(tempX, tempY) = 1

                            If game.HandyFunctionsObj.HasHexRoad(tempX, tempY, 0) Then
                                If game.EditObj.layerLisPreview Then
                                    If game.Data.MapObj(0).HexObj(tempX, tempY).tempPreviewLIS(6) > 0 Then
                                        newaisupmatrix.Value(tempX, tempY) = 0
                                    End If
                                Else
                                    If game.Data.MapObj(0).HexObj(tempX, tempY).LIStotalHistory(6) > 0 Then
                                        newaisupmatrix.Value(tempX, tempY) = 0
                                    End If
                                End If
                            End If
                        End If


                    Next tempY
                Next tempX


                ' The neighbour table is rebuilt when it is narrower than the map.
                If game.DC2AIObj.TempHexNeighbour.GetUpperBound(0) < game.Data.MapObj(0).MapWidth Then
                    game.DC2AIObj.SetTempHexNeighbours()
                End If

                newaisupmatrix.ExpandAsSimplifiedSupplyMatrix(10, supmatcompress, 1, Nothing, -1, -1, -1, -1)

                For tempX = 0 To game.Data.MapObj(0).MapWidth
                    For tempY = 0 To game.Data.MapObj(0).MapHeight
                        game.EditObj.TempSup(0).Value(tempX, tempY) = newaisupmatrix.Value(tempX, tempY)
                    Next tempY
                Next tempX

                game.DC2AIObj.VAR_SUPPLY_MAXIMUM_RANGE = oldRange

                DrawLayersAndSuch = True

            End If
        End If

        ' With HQ power shown, selecting or leaving an own HQ counts as a layer change.
        If game.EditObj.ShowHQPower AndAlso game.EditObj.UnitSelected <> game.EditObj.OldUnit Then

            If (game.EditObj.OldUnit > -1) AndAlso (game.Data.Turn = game.Data.UnitObj(game.EditObj.OldUnit).Regime) AndAlso game.Data.UnitObj(game.EditObj.OldUnit).IsHQ Then
                DrawLayersAndSuch = True
            End If

            If (game.EditObj.UnitSelected > -1) AndAlso (game.Data.Turn = game.Data.UnitObj(game.EditObj.UnitSelected).Regime) AndAlso game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ Then
                DrawLayersAndSuch = True
            End If

        End If

        If DrawLayersAndSuch And noClearMap = False Then
            game.EditObj.TempCoordList = New CoordList

            If IsNothing(SubPartList(0)) = False Then
                SubPartList(0).Paint()
            End If

        Else

            ' Without a full repaint, ShowSameHistorical repaints placed, non-predefined units
            ' that share the old or new unit's HQ, and the HQ itself, when that HQ's historical
            ' Type is below 8.
            If game.EditObj.ShowSameHistorical = True Then

                If (game.EditObj.OldUnit > -1) AndAlso (Not game.Data.UnitObj(game.EditObj.OldUnit).IsHQ And game.Data.UnitObj(game.EditObj.OldUnit).Regime = game.Data.Turn _
                  And game.Data.UnitObj(game.EditObj.OldUnit).HQ > -1) Then
                    For ctr = 0 To game.Data.UnitCounter
                        If (Not game.Data.UnitObj(ctr).IsHQ And game.Data.UnitObj(ctr).HQ = game.Data.UnitObj(game.EditObj.OldUnit).HQ Or game.Data.UnitObj(game.EditObj.OldUnit).HQ = ctr) AndAlso (game.Data.UnitObj(ctr).HQ > -1) AndAlso (game.Data.UnitObj(game.Data.UnitObj(ctr).HQ).Historical > -1) AndAlso (game.Data.HistoricalUnitObj(game.Data.UnitObj(game.Data.UnitObj(ctr).HQ).Historical).Type < 8) AndAlso ((game.Data.UnitObj(ctr).X > -1) And (game.Data.UnitObj(ctr).PreDef = -1)) AndAlso Not (IsNothing(SubPartList(0))) Then
                            ' ctr4 stays 0, so these repaints all use map 0.
                            SubPartList(0).PaintCoordinate(Nothing, game.Data.UnitObj(ctr).X, game.Data.UnitObj(ctr).Y, ctr4, 255, Nothing)
                        End If
                    Next ctr
                End If

                If (game.EditObj.UnitSelected > -1) AndAlso (Not game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ And game.Data.UnitObj(game.EditObj.UnitSelected).Regime = game.Data.Turn _
                  And game.Data.UnitObj(game.EditObj.UnitSelected).HQ > -1) Then
                    For ctr = 0 To game.Data.UnitCounter
                        If (game.Data.UnitObj(ctr).HQ = game.Data.UnitObj(game.EditObj.UnitSelected).HQ Or game.Data.UnitObj(game.EditObj.UnitSelected).HQ = ctr) AndAlso (game.Data.UnitObj(ctr).HQ > -1) AndAlso (game.Data.UnitObj(game.Data.UnitObj(ctr).HQ).Historical > -1) AndAlso (game.Data.HistoricalUnitObj(game.Data.UnitObj(game.Data.UnitObj(ctr).HQ).Historical).Type < 8) AndAlso ((game.Data.UnitObj(ctr).X > -1) And (game.Data.UnitObj(ctr).PreDef = -1)) AndAlso Not (IsNothing(SubPartList(0))) Then
                            SubPartList(0).PaintCoordinate(Nothing, game.Data.UnitObj(ctr).X, game.Data.UnitObj(ctr).Y, ctr4, 255, Nothing)
                        End If
                    Next ctr
                End If

            End If

            ' ShowUnderHQ repaints the units directly under the old and new HQ when the selection
            ' changed.
            If game.EditObj.ShowUnderHQ AndAlso (game.EditObj.UnitSelected <> game.EditObj.OldUnit) Then

                If (game.EditObj.OldUnit > -1) AndAlso (game.Data.UnitObj(game.EditObj.OldUnit).IsHQ) Then
                    For ctr = 0 To game.Data.UnitCounter
                        If (game.Data.UnitObj(ctr).HQ = game.EditObj.OldUnit) AndAlso ((game.Data.UnitObj(ctr).X > -1) And (game.Data.UnitObj(ctr).PreDef = -1)) AndAlso Not (IsNothing(SubPartList(0))) Then
                            SubPartList(0).PaintCoordinate(Nothing, game.Data.UnitObj(ctr).X, game.Data.UnitObj(ctr).Y, ctr4, 255, Nothing)
                        End If
                    Next ctr
                End If


                If (game.EditObj.UnitSelected > -1) AndAlso (game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ) Then
                    For ctr = 0 To game.Data.UnitCounter
                        If (game.Data.UnitObj(ctr).HQ = game.EditObj.UnitSelected) AndAlso ((game.Data.UnitObj(ctr).X > -1) And (game.Data.UnitObj(ctr).PreDef = -1)) AndAlso Not (IsNothing(SubPartList(0))) Then
                            SubPartList(0).PaintCoordinate(Nothing, game.Data.UnitObj(ctr).X, game.Data.UnitObj(ctr).Y, ctr4, 255, Nothing)
                        End If
                    Next ctr
                End If

            End If

        End If

    End Function
    ''' <summary>
    ''' Draws or clears the hover path from the hex under the mouse, following TempCameFrom links,
    ''' plus the group paths when Product is 6 or more. It works only with RuleVar(540) = 1 after
    ''' Round 0. It swaps TempCoordList for the old and new path hexes, paints the given sub-part,
    ''' and then restores the list. It returns True when it painted.
    ''' </summary>
    Public Function CheckMovePath(ByVal subpartMapSlot As Integer) As Boolean

        Dim cList As CoordList
        Dim ctr As Integer

        Dim HasOtherUnit As Boolean
        Dim callOrangeHexLimit As Integer


        Dim uID As Integer
        Dim uID2 As Integer
        Dim tempNext As Coordinate


        If game.Data.RuleVar(540) = 1 And game.Data.Round > 0 Then

            If game.EditObj.OrderType = 26 Or game.EditObj.AIMoving = True Then Return False


            If game.FormRef.Screeny.WindowPresent(GetType(HistoryWindowClass2)) Then
                Return False
            End If


            cList = New CoordList

            'mouseover path for the hex under the mouse.
            If game.EditObj.MouseOverX > -1 Then

                ' HasOtherUnit is reused as "the hover hex is a valid target". For moves, either
                ' grid below 999 counts; for 36, TempValue below 999; for 18 and 49, TempValue of
                ' at least 1.
                If (game.EditObj.OrderType = 1 Or game.EditObj.OrderType = 48) And (game.EditObj.TempValue(0).Value(game.EditObj.MouseOverX, game.EditObj.MouseOverY) < 999 Or game.EditObj.TempValue2(0).Value(game.EditObj.MouseOverX, game.EditObj.MouseOverY) < 999) Then HasOtherUnit = True

                If game.EditObj.OrderType = 36 And game.EditObj.TempValue(0).Value(game.EditObj.MouseOverX, game.EditObj.MouseOverY) < 999 Then HasOtherUnit = True

                If game.EditObj.OrderUnit > -1 AndAlso (game.EditObj.OrderType = 18 Or game.EditObj.OrderType = 49) And game.EditObj.TempValue(0).Value(game.EditObj.MouseOverX, game.EditObj.MouseOverY) >= 1 Then HasOtherUnit = True

                If HasOtherUnit Then


                    If game.EditObj.MouseOverX > -1 And game.EditObj.MouseOverY > -1 Then


                        ' Nothing is redrawn while the selection, hover hex and active flag are
                        ' all unchanged.
                        If (game.EditObj.UnitSelected <> lastUnitSelected) Or (game.EditObj.MouseOverX <> lastMouseOverX) Or (game.EditObj.MouseOverY <> lastMouseOverY) Or (game.EditObj.mouseOverActive = False) Then


                            ' Moving between two unreachable hexes (both 9999 or more) draws
                            ' nothing, except for orders 18 and 49.
                            If game.EditObj.TempValue(0).Value(game.EditObj.MouseOverX, game.EditObj.MouseOverY) >= 9999 AndAlso lastMouseOverX > -1 And lastMouseOverY > -1 AndAlso game.EditObj.TempValue(0).Value(lastMouseOverX, lastMouseOverY) >= 9999 AndAlso Not (game.EditObj.OrderType = 18 Or game.EditObj.OrderType = 49) Then
                                HasOtherUnit = False
                            End If

                            If HasOtherUnit Then
                                cList = game.EditObj.TempCoordList

                                game.EditObj.TempCoordList = New CoordList

                                'first clear the previously drawn path
                                If game.EditObj.mouseOverActive Then
                                    ' The previous path and group paths join the repaint list, so
                                    ' they are erased in the same paint.
                                    game.EditObj.TempCoordList.AddList(game.EditObj.TempMovePathList)

                                    For ctr = 0 To game.EditObj.tempGroupMoveCounter
                                        If Not IsNothing(game.EditObj.tempGroupMovePath(ctr)) Then
                                            game.EditObj.TempCoordList.AddList(game.EditObj.tempGroupMovePath(ctr))
                                        End If
                                    Next ctr

                                End If

                                game.EditObj.TempMovePathList = New CoordList

                                tempNext.onmap = True
                                tempNext.x = game.EditObj.MouseOverX
                                tempNext.y = game.EditObj.MouseOverY


                                ' The path is walked from the hover hex through TempCameFrom(0)
                                ' until a link is off the map. For example, 12,8 then 11,8 then
                                ' 10,7, then a link off the map, gives three hexes.
                                While tempNext.onmap
                                    game.EditObj.TempMovePathList.AddCoord(tempNext.x, tempNext.y, tempNext.map)
                                    tempNext = game.EditObj.TempCameFrom(0).Value(tempNext.x, tempNext.y)
                                End While

                                game.EditObj.TempCoordList.AddList(game.EditObj.TempMovePathList)

                                ' Group paths use tempGroupMoveCameFrom: FindSlot finds the hex's
                                ' entry and data1/data2 give the previous hex. A data1 of -1, or
                                ' no entry, ends the walk.
                                If game.Data.Product >= 6 Then
                                    For ctr = 0 To game.EditObj.tempGroupMoveCounter

                                        game.EditObj.tempGroupMovePath(ctr) = New CoordList

                                        If Not IsNothing(game.EditObj.tempGroupMoveCameFrom(ctr)) Then

                                            tempNext.x = game.EditObj.MouseOverX
                                            tempNext.y = game.EditObj.MouseOverY
                                            tempNext.onmap = True


                                            While tempNext.onmap
                                                game.EditObj.tempGroupMovePath(ctr).AddCoord(tempNext.x, tempNext.y, tempNext.map)
                                                callOrangeHexLimit = game.EditObj.tempGroupMoveCameFrom(ctr).FindSlot(tempNext.x, tempNext.y, 0)
                                                If callOrangeHexLimit > -1 Then
                                                    If game.EditObj.tempGroupMoveCameFrom(ctr).coord(callOrangeHexLimit).data1 > -1 Then
                                                        tempNext.onmap = True
                                                        tempNext.x = game.EditObj.tempGroupMoveCameFrom(ctr).coord(callOrangeHexLimit).data1
                                                        tempNext.y = game.EditObj.tempGroupMoveCameFrom(ctr).coord(callOrangeHexLimit).data2
                                                    Else
                                                        tempNext.onmap = False
                                                    End If
                                                Else
                                                    tempNext.onmap = False
                                                End If
                                            End While

                                            game.EditObj.TempCoordList.AddList(game.EditObj.tempGroupMovePath(ctr))
                                        End If
                                    Next ctr
                                End If


                                ' State saved so the next call can skip an unchanged hover.
                                game.EditObj.mouseOverActive = True

                                lastMouseOverY = game.EditObj.MouseOverY
                                lastMouseOverX = game.EditObj.MouseOverX
                                lastUnitSelected = game.EditObj.UnitSelected

                                SubPartList(subpartMapSlot).Paint()

                                ' The saved repaint list is put back, so the path hexes were used
                                ' for this paint only.
                                game.EditObj.TempCoordList = cList

                                ' Mode 36 runs the event in RuleVar(703) after each path change.
                                If game.EditObj.udsUnitOrderMode = 36 Then
                                    uID = CInt(Val(game.Data.RuleVar(703)))
                                    game.EventRelatedObj.DoCheckSpecificEvent(uID, 0, 0, 0, 0, 0, 0, 0, 0, False)
                                End If


                                Return True

                            End If

                        End If


                    End If

                Else
                    ' Hover left the valid targets: the old path hexes are repainted once without
                    ' the path, and the path lists are emptied.
                    If game.EditObj.mouseOverActive Then
                        cList = game.EditObj.TempCoordList

                        game.EditObj.TempCoordList = New CoordList
                        game.EditObj.mouseOverActive = False


                        game.EditObj.TempCoordList.AddList(game.EditObj.TempMovePathList)
                        For ctr = 0 To game.EditObj.tempGroupMoveCounter
                            If Not IsNothing(game.EditObj.tempGroupMovePath(ctr)) Then

                                game.EditObj.TempCoordList.AddList(game.EditObj.tempGroupMovePath(ctr))
                                game.EditObj.tempGroupMovePath(ctr) = New CoordList
                            End If
                        Next ctr

                        SubPartList(subpartMapSlot).Paint()

                        game.EditObj.TempCoordList = cList



                        game.EditObj.TempMovePathList = New CoordList


                        If game.EditObj.udsUnitOrderMode = 36 Then
                            uID2 = CInt(Val(game.Data.RuleVar(703)))
                            game.EventRelatedObj.DoCheckSpecificEvent(uID2, 0, 0, 0, 0, 0, 0, 0, 0, False)
                        End If


                        Return True
                    End If

                End If

            End If

        End If

        Return False

    End Function
    ''' <summary>
    ''' Tracks the hovered hex and calls CheckMovePath. It returns True with redraw pairs only when
    ''' a path was painted.
    ''' </summary>
    Public Overrides Function HandleMouseMove(ByVal x As Integer, ByVal y As Integer) As WindowReturnClass
        Dim ctr2 As Integer


        Dim TheCoordinate As Coordinate


        Dim moveResult As New WindowReturnClass


        Dim OrgDescript As String


        'keep whatever description was there before this call.
        OrgDescript = game.EditObj.CurrentDescript

        Dim usleedneefirst As Boolean


        If SubPartCounter > -1 Then
            For ctr2 = 0 To SubPartCounter
                If (x > SubPartX(ctr2)) And (x < SubPartX(ctr2) + SubPartW(ctr2)) AndAlso (y > SubPartY(ctr2)) And (y < SubPartY(ctr2) + SubPartH(ctr2)) Then
                    Dim CounterWho As Integer
                    CounterWho = SubPartID(ctr2)

                    If CounterWho = MapId Then

                        TheCoordinate = SubPartList(ctr2).ClickMap(x - SubPartX(ctr2), y - SubPartY(ctr2))
                        ' Off the map, MouseOverX/Y keep the last hex, and CheckMovePath still
                        ' runs so an old path can be cleared.
                        If TheCoordinate.onmap = True Then

                            game.EditObj.MouseOverX = TheCoordinate.x
                            game.EditObj.MouseOverY = TheCoordinate.y

                            If game.EditObj.OrderType = 26 Or game.EditObj.AIMoving = True Then
                            Else

                                If CheckMovePath(ctr2) Then usleedneefirst = True
                            End If

                            ' The description text is cleared while over a map hex.
                            game.EditObj.CurrentDescript = ""

                            moveResult.SetFlag(usleedneefirst)


                        Else
                            If game.EditObj.OrderType = 26 Or game.EditObj.AIMoving = True Then
                            Else

                                If CheckMovePath(ctr2) Then usleedneefirst = True
                            End If
                        End If

                    End If
                End If
            Next ctr2

            ' The flag shows whether any call painted a path.
            moveResult.SetFlag(usleedneefirst)

            If usleedneefirst Then
                moveResult.AddCommand(4, 67)
                game.EditObj.PurelyOrderRedrawRefresh = True
                moveResult.AddCommand(4, 68)
                moveResult.AddCommand(4, 9)
            End If

            Return moveResult


        Else
            moveResult.SetFlag(False)
            moveResult.SetOverlay(False)

            Return moveResult
        End If
    End Function
    ''' <summary>
    ''' Adds a location at the selected hex. An unowned hex first asks for a people number: empty
    ''' input cancels, and -1 or a value above PeopleCounter is rejected. An owned hex takes its
    ''' regime's people instead. A cancel returns -1, and an empty name also cancels.
    ''' </summary>
    Function EditorPlaceLocation()
        Dim TempString As String

        Dim z As Integer
        Dim OldRegime As Integer

        If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime = -1 Then

            TempString = InputBox("Give People # for town...", "Shadow Empire : Planetary Conquest", "", -1, -1)
            If TempString = "" Then
                EditorPlaceLocation = -1
                Exit Function
            End If

            ' Val reads the leading number, so "3x" gives 3 and text without a number gives 0.
            z = CInt(Val(TempString))

            If z = -1 Or z > game.Data.PeopleCounter Then
                MsgBox("Invalid people#", MsgBoxStyle.OkOnly, "Shadow Empire : Planetary Conquest")
                EditorPlaceLocation = -1
                Exit Function
            End If
        End If

        TempString = InputBox("Give Name for this location...", "Shadow Empire : Planetary Conquest", game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Name, -1, -1)
        If TempString = "" Then
            EditorPlaceLocation = -1
            Exit Function
        End If


        OldRegime = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime

        ' A location type with an overdraw landscape replaces the hex's landscape and sprite.
        If game.Data.LocTypeObj(game.EditObj.PencilData1).OverdrawLTNr > -1 Then
            game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType = game.Data.LocTypeObj(game.EditObj.PencilData1).OverdrawLTNr
            game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SpriteNr = game.Data.LocTypeObj(game.EditObj.PencilData1).OverdrawSpriteNr
        End If


        ' The new location is then read at index LocCounter, which the hex and the lines below
        ' use.
        game.Data.AddLoc(game.SelectX, game.SelectY, game.EditObj.MapSelected)

        game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Location = game.Data.LocCounter

        If OldRegime > -1 Then
            game.Data.LocObj(game.Data.LocCounter).People = game.Data.RegimeObj(OldRegime).People
        Else
            'people number was entered in the input box.
            game.Data.LocObj(game.Data.LocCounter).People = z
        End If

        ' All four production slots start empty (-1).
        game.Data.LocObj(game.Data.LocCounter).Production(0) = -1
        game.Data.LocObj(game.Data.LocCounter).Production(1) = -1
        game.Data.LocObj(game.Data.LocCounter).Production(2) = -1
        game.Data.LocObj(game.Data.LocCounter).Production(3) = -1

        game.Data.LocObj(game.Data.LocCounter).StructuralPts = game.Data.LocTypeObj(game.EditObj.PencilData1).StructuralPts

        game.Data.LocObj(game.Data.LocCounter).HQ = -1
        game.Data.LocObj(game.Data.LocCounter).Type = game.EditObj.PencilData1


        game.Data.LocObj(game.Data.LocCounter).Name = TempString

    End Function
    ''' <summary>
    ''' Flood fill by rings. mapArray marks the start hex 1. Each pass sets every hex marked with
    ''' the current counter, and marks unmarked neighbours with counter+1 when they share the start
    ''' hex's lib var value and sea flag. The fill stops after a pass finds no hex for its counter,
    ''' so ring 1, then ring 2, and so on.
    ''' </summary>
    Function hexLibVarFill(ByVal slot As Integer, ByVal code As Integer)

        Dim Finished As Integer
        Dim TempX As Integer
        Dim TempY As Integer
        Dim TempX2 As Integer
        Dim counter As Integer
        Dim landscapeType As Integer
        ' Object array: unset entries are Nothing, which compares equal to 0 under Option Strict
        ' Off and so counts as unmarked.
        Dim mapArray(game.Data.MapObj(game.EditObj.MapSelected).MapWidth, game.Data.MapObj(game.EditObj.MapSelected).MapHeight) As Object
        Dim sea As Boolean
        Dim checkHex As Coordinate

        mapArray(game.SelectX, game.SelectY) = 1
        landscapeType = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).GetHexLibVarValue(slot)
        sea = game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType).IsSea

        ' Each pass rescans the whole map, so the cost grows with map size times the number of
        ' rings.
        Finished = 1
        While Finished = 1
            Finished = 0
            counter += 1
            'check all hexes

            For TempX = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapWidth
                For TempY = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapHeight
                    If (mapArray(TempX, TempY) = counter) Then
                        Finished = 1
                        game.Data.MapObj(game.EditObj.MapSelected).HexObj(TempX, TempY).SetHexLibVarValue(slot, code)
                        For TempX2 = 1 To 6
                            checkHex = game.HandyFunctionsObj.HexNeighbourSameMap(TempX, TempY, game.EditObj.MapSelected, TempX2)

                            If (checkHex.onmap) Then
                                If (mapArray(checkHex.x, checkHex.y) = 0) Then
                                    If game.Data.MapObj(checkHex.map).HexObj(checkHex.x, checkHex.y).GetHexLibVarValue(slot) = landscapeType Then
                                        If game.Data.LandscapeTypeObj(game.Data.MapObj(checkHex.map).HexObj(checkHex.x, checkHex.y).LandscapeType).IsSea = sea Then
                                            mapArray(checkHex.x, checkHex.y) = counter + 1
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If
                Next
            Next
        End While

    End Function
    ''' <summary>
    ''' The same ring fill on the owner: it spreads over hexes with the start hex's Regime and sea
    ''' flag and sets newreg.
    ''' </summary>
    Function regimeFill(ByVal newreg As Integer)
        Dim Finished As Integer
        Dim Tempx As Integer
        Dim TempY As Integer
        Dim TempX2 As Integer

        Dim counter As Integer

        Dim landscapeType As Integer

        Dim mapArray(game.Data.MapObj(game.EditObj.MapSelected).MapWidth, game.Data.MapObj(game.EditObj.MapSelected).MapHeight) As Object


        Dim sea As Boolean
        Dim checkHex As Coordinate

        mapArray(game.SelectX, game.SelectY) = 1

        landscapeType = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime
        sea = game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType).IsSea

        Finished = 1
        While Finished = 1
            Finished = 0
            counter += 1
            'check all hexes

            For Tempx = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapWidth
                For TempY = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapHeight
                    If (mapArray(Tempx, TempY) = counter) Then
                        Finished = 1
                        game.Data.MapObj(game.EditObj.MapSelected).HexObj(Tempx, TempY).Regime = newreg
                        For TempX2 = 1 To 6
                            checkHex = game.HandyFunctionsObj.HexNeighbourSameMap(Tempx, TempY, game.EditObj.MapSelected, TempX2)

                            If (checkHex.onmap) Then
                                If (mapArray(checkHex.x, checkHex.y) = 0) Then
                                    If game.Data.MapObj(checkHex.map).HexObj(checkHex.x, checkHex.y).Regime = landscapeType Then
                                        If game.Data.LandscapeTypeObj(game.Data.MapObj(checkHex.map).HexObj(checkHex.x, checkHex.y).LandscapeType).IsSea = sea Then
                                            mapArray(checkHex.x, checkHex.y) = counter + 1
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If
                Next
            Next
        End While

    End Function
    ''' <summary>
    ''' The same ring fill on AreaCode(slot), matching the start hex's value and sea flag.
    ''' </summary>
    Function areacodeFill(ByVal slot As Integer, ByVal code As Integer)

        Dim Finished As Integer
        Dim TempX As Integer
        Dim TempY As Integer
        Dim TempX2 As Integer

        Dim counter As Integer

        Dim landscapeType As Integer

        Dim mapArray(game.Data.MapObj(game.EditObj.MapSelected).MapWidth, game.Data.MapObj(game.EditObj.MapSelected).MapHeight) As Object


        Dim sea As Boolean
        Dim checkHex As Coordinate

        mapArray(game.SelectX, game.SelectY) = 1

        landscapeType = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).AreaCode(slot)
        sea = game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType).IsSea

        Finished = 1
        While Finished = 1
            Finished = 0
            counter += 1
            'check all hexes

            For TempX = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapWidth
                For TempY = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapHeight
                    If (mapArray(TempX, TempY) = counter) Then
                        Finished = 1

                        game.Data.MapObj(game.EditObj.MapSelected).HexObj(TempX, TempY).AreaCode(slot) = code
                        For TempX2 = 1 To 6
                            checkHex = game.HandyFunctionsObj.HexNeighbourSameMap(TempX, TempY, game.EditObj.MapSelected, TempX2)

                            If (checkHex.onmap) Then
                                If (mapArray(checkHex.x, checkHex.y) = 0) Then
                                    If game.Data.MapObj(checkHex.map).HexObj(checkHex.x, checkHex.y).AreaCode(slot) = landscapeType Then
                                        If game.Data.LandscapeTypeObj(game.Data.MapObj(checkHex.map).HexObj(checkHex.x, checkHex.y).LandscapeType).IsSea = sea Then
                                            mapArray(checkHex.x, checkHex.y) = counter + 1
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If
                Next
            Next
        End While

    End Function
    ''' <summary>
    ''' The same ring fill over hexes with the start hex's landscape and sprite, skipping hexes that
    ''' hold a location. Each filled hex is randomized, and loses its owner when newland is sea.
    ''' </summary>
    Function landscapeFill(ByVal newland As Integer, ByVal newspr As Integer)

        Dim Finished As Integer
        Dim Tempx As Integer
        Dim TempY As Integer
        Dim TempX2 As Integer

        Dim counter As Integer

        Dim landscapeType As Integer
        Dim landscapeSprite As Integer

        Dim TheMap As Integer

        Dim mapArray(game.Data.MapObj(game.EditObj.MapSelected).MapWidth, game.Data.MapObj(game.EditObj.MapSelected).MapHeight) As Object
        Dim checkHex As Coordinate

        mapArray(game.SelectX, game.SelectY) = 1

        landscapeType = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType
        landscapeSprite = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SpriteNr

        Finished = 1
        While Finished = 1
            Finished = 0
            counter += 1
            'check all hexes
            TheMap = game.EditObj.MapSelected
            For Tempx = 0 To game.Data.MapObj(TheMap).MapWidth
                For TempY = 0 To game.Data.MapObj(TheMap).MapHeight
                    If (mapArray(Tempx, TempY) = counter) Then
                        Finished = 1
                        game.Data.MapObj(TheMap).HexObj(Tempx, TempY).LandscapeType = newland
                        game.Data.MapObj(TheMap).HexObj(Tempx, TempY).SpriteNr = newspr
                        game.HandyFunctionsObj.RandomizeHex(Tempx, TempY, TheMap)

                        If game.Data.LandscapeTypeObj(newland).IsSea Then
                            game.Data.MapObj(TheMap).HexObj(Tempx, TempY).Regime = -1
                        End If

                        For TempX2 = 1 To 6
                            checkHex = game.HandyFunctionsObj.HexNeighbourSameMap(Tempx, TempY, TheMap, TempX2)

                            If (checkHex.onmap) Then
                                If (mapArray(checkHex.x, checkHex.y) = 0) Then
                                    If game.Data.MapObj(TheMap).HexObj(checkHex.x, checkHex.y).LandscapeType = landscapeType And game.Data.MapObj(TheMap).HexObj(checkHex.x, checkHex.y).SpriteNr = landscapeSprite Then
                                        If game.Data.MapObj(TheMap).HexObj(checkHex.x, checkHex.y).Location = -1 Then
                                            mapArray(checkHex.x, checkHex.y) = counter + 1
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If
                Next
            Next
        End While

    End Function
    ''' <summary>
    ''' The same ring fill over SpecialType and SpecialSprite, with no sea or location check.
    ''' </summary>
    Function specialFill(ByVal newland As Integer, ByVal newspr As Integer)

        Dim Finished As Integer
        Dim Tempx As Integer
        Dim TempY As Integer
        Dim TempX2 As Integer

        Dim counter As Integer

        Dim landscapeType As Integer
        Dim landscapeSprite As Integer

        Dim TheMap As Integer

        Dim mapArray(game.Data.MapObj(game.EditObj.MapSelected).MapWidth, game.Data.MapObj(game.EditObj.MapSelected).MapHeight) As Object
        Dim checkHex As Coordinate

        mapArray(game.SelectX, game.SelectY) = 1

        landscapeType = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SpecialType
        landscapeSprite = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SpecialSprite

        Finished = 1
        While Finished = 1
            Finished = 0
            counter += 1
            'check all hexes
            TheMap = game.EditObj.MapSelected
            For Tempx = 0 To game.Data.MapObj(TheMap).MapWidth
                For TempY = 0 To game.Data.MapObj(TheMap).MapHeight
                    If (mapArray(Tempx, TempY) = counter) Then
                        Finished = 1
                        game.Data.MapObj(TheMap).HexObj(Tempx, TempY).SpecialType = newland
                        game.Data.MapObj(TheMap).HexObj(Tempx, TempY).SpecialSprite = newspr

                        For TempX2 = 1 To 6
                            checkHex = game.HandyFunctionsObj.HexNeighbourSameMap(Tempx, TempY, TheMap, TempX2)

                            If (checkHex.onmap) Then
                                If (mapArray(checkHex.x, checkHex.y) = 0) Then
                                    If game.Data.MapObj(TheMap).HexObj(checkHex.x, checkHex.y).SpecialType = landscapeType And game.Data.MapObj(TheMap).HexObj(checkHex.x, checkHex.y).SpecialSprite = landscapeSprite Then
                                        mapArray(checkHex.x, checkHex.y) = counter + 1
                                    End If
                                End If
                            End If
                        Next
                    End If
                Next
            Next
        End While
    End Function
    ''' <summary>
    ''' Delegate run after a popup closes. For orders 2, 11, 14 and 33 with units in TempUnitList it
    ''' arms the battle countdown one second ahead and stops. Otherwise it settles the order, resets
    ''' the target and area fields, flags the popup return in uds mode, and refreshes.
    ''' </summary>
    Public Sub PopUpRefresh()

        ' When game is not set, it falls back to DrawMod.TGame.
        If IsNothing(game) Then
            game = DrawMod.TGame
        End If

        ' The map delegate is cleared, so it runs once per popup.
        game.EditObj.MyDelegateMap = Nothing

        If game.EditObj.OrderType = 2 Then
            'From form3

            If game.EditObj.TempUnitList.counter > -1 Then
                game.EditObj.BattleTimerActive = True
                game.EditObj.BattleAnimNr = 0
                game.EditObj.BattleTimer = System.DateTime.Now + New TimeSpan(0, 0, 0, 0, 1000)

                Exit Sub

            Else
                game.EditObj.TempUnitList = New UnitList
                game.EditObj.OrderType = 0
            End If

        End If

        If game.EditObj.OrderType = 11 Or game.EditObj.OrderType = 14 Or game.EditObj.OrderType = 33 Then
            'From form3

            If game.EditObj.TempUnitList.counter > -1 Then
                game.EditObj.BattleTimerActive = True
                game.EditObj.BattleAnimNr = 0
                game.EditObj.BattleTimer = System.DateTime.Now + New TimeSpan(0, 0, 0, 0, 1000)

                Exit Sub


            Else
                game.EditObj.TempUnitList = New UnitList
                game.EditObj.OrderType = 0
            End If


        End If


        ' A still-pending order selects its unit again and moves the selection to its hex;
        ' otherwise the order type is cleared.
        If game.EditObj.OrderUnit > -1 And game.EditObj.OrderType > 0 Then


            game.EditObj.UnitSelected = game.EditObj.OrderUnit
            game.SelectX = game.Data.UnitObj(game.EditObj.UnitSelected).X
            game.SelectY = game.Data.UnitObj(game.EditObj.UnitSelected).Y

        Else
            game.EditObj.OrderType = 0

        End If

        game.EditObj.TargetX = -1
        game.EditObj.TargetY = -1

        'clear the area selection of the popup
        game.EditObj.AreaSlot = -1
        game.EditObj.AreaX = -1
        game.EditObj.AreaY = -1
        game.EditObj.AreaMap = -1
        game.EditObj.AreaValue = -1

        ' udsReturnFromPopup is read by the DoRefresh call right below, which also clears it
        ' again.
        If game.Data.RuleVar(701) >= 1 Then
            game.EditObj.udsReturnFromPopup = True

        End If
        DoRefresh()

    End Sub
End Class
