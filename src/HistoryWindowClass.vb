''' <summary>
''' Replays one regime's recorded history on the map and shows it in a 250-pixel strip across the
''' top of the screen, with a step slider, playback buttons, a minimap, a map list and attacker and
''' defender loss tables. StartSit loads the regime's stored map layers into the game's EditObj
''' buffers, and Forward applies recorded steps on top of them. The view only moves forward, so
''' going back means calling StartSit and then Forward again from the start. Curstep, RealStepNr and
''' the EditObj fields are kept in step by the constructor, the mouse and key handlers and the
''' timer. Each change ends in dostuff, which rebuilds every control from that state. When exactly
''' one human player is watching the AI move, the timer autoplays the replay and leaves for the
''' diplomacy screen once the AI is done and the replay has caught up.
''' </summary>
Public Class HistoryWindowClass
    Inherits WindowClass
    Dim Info1Id, info2id, info3id, mapid, info4id, info5id, info6id, ExitId As Integer
    Dim MapListObj As ListClass
    Dim ViewAntiCapId, ViewAntiCapTextId, ViewAntiCap2Id, ViewAntiCapText2Id, ViewAntiCap3Id, ViewAntiCapText3Id As Integer
    Dim ViewHistoryId, ViewHistoryTextId, ViewSupplyId, ViewSupplyTextId As Integer
    Dim Slider1Id As Integer
    ''' <summary>
    ''' StartStep stays -1 when the regime has no history, and the slider is only built when it is
    ''' above -1. EndStep is the slider's last step, taken from GetRegimeHistoryTotSteps, and the
    ''' timer refreshes it while the AI is still adding steps.
    ''' </summary>
    Dim StartStep, EndStep, TotStep As Integer
    ''' <summary>
    ''' Number of distinct history steps applied since the last StartSit. This is the value the
    ''' slider shows, and it is compared with EndStep to detect the end of the replay.
    ''' </summary>
    Dim Curstep As Integer
    ''' <summary>
    ''' The StepNr just before the next one Forward will apply. Forward skips every recorded entry
    ''' whose StepNr is at or below it.
    ''' </summary>
    Dim RealStepNr As Integer
    ''' <summary>
    ''' Time of the last timed refresh or autoplay advance. handleTimer measures its intervals from
    ''' this value.
    ''' </summary>
    Dim showtime As Date
    Dim OptionsListId, OptionsList2Id As Integer
    Dim OptionsListObj, OptionsList2Obj As ATListClass
    Dim MiniMapId As Integer
    Dim AutoPlayID As Integer
    Dim AutoPlay As Boolean
    Dim SpecialId, SpecialTextId As Integer
    ''' <summary>
    ''' Index of the human regime whose view is being watched while the AI moves, or -1 for a normal
    ''' history viewing.
    ''' </summary>
    Dim detail1, detail2, HumanPlayer As Integer
    ''' <summary>
    ''' Regime whose history arrays are replayed. It is the current turn unless watch mode picked a
    ''' human regime in the constructor.
    ''' </summary>
    Dim Turny As Integer
    Dim detailnr As Integer
    Dim battleReportId As Integer
    Dim SkipId As Integer
    ''' <summary>
    ''' Regime of the last entry Forward applied. The Next Regime button compares this value before
    ''' and after each step.
    ''' </summary>
    Dim lastregime As Integer
    Dim lastendstep As Integer
    ''' <summary>
    ''' Set while dostuff or dostuffonlyslider rebuilds controls, so that handleTimer does not
    ''' advance the replay in the middle of a rebuild.
    ''' </summary>
    Dim writing As Boolean
    Public Sub New(ByRef tGame As GameClass, Optional ByVal screenbitmap As Bitmap = Nothing, Optional ByVal sx As Integer = -1, Optional ByVal sy As Integer = -1)
        MyBase.New(tGame, tGame.ScreenWidth, 250, 99, -1, False, 0, True, "", True, screenbitmap, sx, sy, False)

        ' The first dostuff builds the controls from default field values. A second call at the
        ' end rebuilds them once the step state is known.
        dostuff()
        StartStep = -1
        EndStep = 0
        lastendstep = 0
        TotStep = -1
        Curstep = 0
        HumanPlayer = -1

        detailnr = game.EditObj.MapSelected

        Turny = game.Data.Turn

        game.EditObj.MiniMap = New Bitmap(1, 1)

        ' Watch mode: when there is exactly one human player and TempAIWatch was set, the first
        ' awake non-AI regime becomes both the viewer and the replayed regime, and autoplay starts
        ' at once. TempAIWatch is cleared below, so only this one opening uses watch mode.
        If game.HandyFunctionsObj.GetHumanPlayers = 1 And game.EditObj.TempAIWatch = True Then
            For r = 0 To game.Data.RegimeCounter
                If game.Data.RegimeObj(r).AI = False And game.Data.RegimeObj(r).Sleep = False Then
                    HumanPlayer = r
                    Turny = r
                    AutoPlay = True
                    game.EditObj.AIMoving = True
                    Exit For
                End If
            Next
        End If
        game.EditObj.TempAIWatch = False
        game.EditObj.HumanPlayer = HumanPlayer
        ' Puts the map into history display mode. The view buttons in HandleMouseClick switch
        ' OrderType to other values, and leaving the screen resets it to 0.
        game.EditObj.OrderType = 26

        showtime = Now
        game.EditObj.HisInfoString = ""
        game.EditObj.HisLossCounter = -1
        game.EditObj.HisDefBattleReport = Nothing

        ' HistoryStepCounter is the last index of the HistoryStep array, so -1 means nothing was
        ' recorded. In that case StartStep stays -1, EndStep stays 0 and no slider is shown.
        If game.Data.RegimeObj(Turny).HistoryStepCounter > -1 Then
            StartStep = 1
            EndStep = game.HandyFunctionsObj.GetRegimeHistoryTotSteps(Turny)

        End If
        StartSit()

        ' Resumes at the step stored by handleTimer when it last left for the diplomacy screen.
        ' The stored value is then cleared with -1, so a later opening starts at step 0.
        If game.EditObj.LastHistoryStep > 0 Then
            Forward(game.EditObj.LastHistoryStep)
            Curstep = game.EditObj.LastHistoryStep
            game.EditObj.LastHistoryStep = -1
        End If
        dostuff()

    End Sub
    ''' <summary>
    ''' Resets the replay to its starting point: it rebuilds the per-map Force, SFType, Owner, His
    ''' and Depth layers from Turny's stored history arrays and clears all battle display state. Any
    ''' backward move must call this before Forward, because Forward can only apply steps on top of
    ''' the current buffers.
    ''' </summary>
    Public Sub StartSit()

        ReDim game.EditObj.HisForce(game.Data.MapCounter)
        ReDim game.EditObj.HisSFType(game.Data.MapCounter)
        ReDim game.EditObj.HisOwner(game.Data.MapCounter)
        ReDim game.EditObj.HisHis(game.Data.MapCounter)
        ReDim game.EditObj.HisDepth(game.Data.MapCounter)
        ' Each map gets the Clone of its stored layer. Forward then writes into these EditObj
        ' arrays and never into the regime's History arrays.
        For r = 0 To game.Data.MapCounter
            game.EditObj.HisForce(r) = game.Data.RegimeObj(Turny).HistoryForce(r).Clone
            game.EditObj.HisSFType(r) = game.Data.RegimeObj(Turny).HistorySFType(r).Clone
            game.EditObj.HisOwner(r) = game.Data.RegimeObj(Turny).HistoryOwner(r).Clone
            game.EditObj.HisHis(r) = game.Data.RegimeObj(Turny).HistoryHis(r).Clone
            game.EditObj.HisDepth(r) = game.Data.RegimeObj(Turny).HistoryDepth(r).Clone
        Next
        ' Sets RealStepNr one below the first recorded StepNr, so that Forward's next call treats
        ' that first step as new. For example, a first StepNr of 5 gives RealStepNr = 4.
        If game.Data.RegimeObj(Turny).HistoryStepCounter > -1 Then
            RealStepNr = game.Data.RegimeObj(Turny).HistoryStep(0).StepNr - 1
        End If
        game.EditObj.HisHotX = -1
        game.EditObj.HisHotY = -1
        game.EditObj.HisHotMap = -1
        game.EditObj.HisLossCounter = -1
        game.EditObj.HisDefBattleReport = Nothing
        ' The loss arrays are reset to one element and not released. HisLossCounter = -1 is what
        ' marks that they hold no data.
        ReDim game.EditObj.HisLossAttacker(0)
        ReDim game.EditObj.HisLossDEAD(0)
        ReDim game.EditObj.HisLossOK(0)
        ReDim game.EditObj.HisLossSFType(0)
        game.EditObj.HisRegimeWon = -1
        game.EditObj.HisAttackType = -1
        ' Starts a new list of hexes. Forward adds each changed hex and its neighbours to it.
        game.EditObj.TempCoordList = New CoordList
    End Sub
    ''' <summary>
    ''' Applies the next steps distinct step numbers from Turny's history to the EditObj layers,
    ''' moves the selection to the last changed hex and scrolls the view if needed. Consecutive
    ''' entries that share a StepNr count as one step. For example, with RealStepNr = 4 and entries
    ''' with StepNr 5, 5, 6, Forward(1) applies both entries numbered 5. At the entry numbered 6 the
    ''' count becomes 2, RealStepNr is set to 5, and the loop exits without applying it.
    ''' </summary>
    Public Sub Forward(ByVal steps As Integer)

        Dim v, r, StepCounter, startx, starty, i2, ind, jfmap As Integer
        Dim placex As Integer = -1
        Dim TempCoord As Coordinate
        StepCounter = 0

        ' Battle state is cleared at the start of each call, so after Forward returns it describes
        ' only the last step applied. SpecialId depends on this to stop at a battle.
        game.EditObj.HisHotX = -1
        game.EditObj.HisHotY = -1
        game.EditObj.HisHotMap = -1
        ReDim game.EditObj.HisLossAttacker(0)
        ReDim game.EditObj.HisLossDEAD(0)
        ReDim game.EditObj.HisLossOK(0)
        ReDim game.EditObj.HisLossSFType(0)
        game.EditObj.HisDefBattleReport = Nothing
        game.EditObj.HisLossCounter = -1
        game.EditObj.HisRegimeWon = -1
        game.EditObj.HisLossDefReg = -1
        game.EditObj.HisLossAttReg = -1
        game.EditObj.HisInfoString = ""
        game.EditObj.HisAttackType = -1

        ' Adds the old selection to the hex list before it moves.
        game.EditObj.TempCoordList.AddCoord(game.SelectX, game.SelectY, game.EditObj.MapSelected)
        v = 0
        For r = 0 To game.Data.RegimeObj(Turny).HistoryStepCounter
            With game.Data.RegimeObj(Turny).HistoryStep(r)
                If .StepNr > RealStepNr Then
                    ' A new StepNr starts a new step. If that takes the count past steps, the loop
                    ' stops before applying anything, and RealStepNr is set so that the next call
                    ' starts at this entry. Otherwise the battle info from the previous step is
                    ' cleared.
                    If .StepNr <> placex Then
                        StepCounter += 1
                        placex = .StepNr
                        If StepCounter > steps Then
                            RealStepNr = .StepNr - 1
                            Exit For
                        End If
                        game.EditObj.HisDefBattleReport = Nothing
                        game.EditObj.HisLossCounter = -1
                        game.EditObj.HisRegimeWon = -1
                        game.EditObj.HisLossDefReg = -1
                        game.EditObj.HisLossAttReg = -1
                        game.EditObj.HisInfoString = ""
                        game.EditObj.HisAttackType = -1
                    Else
                        ' A further entry of the same StepNr once the count is past steps. The
                        ' code stops at this point as well.
                        If StepCounter > steps Then
                            RealStepNr = .StepNr - 1
                            Exit For
                        End If
                    End If
                    lastregime = .Regime
                    ' Writes the entry's recorded values for one hex into every history layer.
                    game.EditObj.HisForce(.Map).Value(.X, .Y) = .Force
                    game.EditObj.HisSFType(.Map).Value(.X, .Y) = .SFType
                    game.EditObj.HisOwner(.Map).Value(.X, .Y) = .Ownership
                    game.EditObj.HisHis(.Map).Value(.X, .Y) = .His
                    game.EditObj.HisDepth(.Map).Value(.X, .Y) = .Depth
                    game.EditObj.TempCoordList.AddCoord(.X, .Y, .Map)
                    ' Adds all six neighbours that are on the map, along with the changed hex, to
                    ' the coordinate list.
                    For r2 = 1 To 6
                        TempCoord = game.HandyFunctionsObj.HexNeighbour(.X, .Y, .Map, r2)
                        If TempCoord.onmap = True Then
                            game.EditObj.TempCoordList.AddCoord(TempCoord.x, TempCoord.y, TempCoord.map)
                        End If
                    Next
                    game.SelectX = .X
                    game.SelectY = .Y
                    ' A change of map resets the scroll corner and sets v, so the coordinate list
                    ' is discarded after the loop.
                    If game.EditObj.MapSelected <> .Map Then
                        game.EditObj.MapSelected = .Map
                        game.CornerX = 0
                        game.CornerY = 0
                        v = 1
                    End If
                    ' An empty InfoString leaves the earlier text of the same step in place.
                    If Len(.InfoString) > 0 Then
                        game.EditObj.HisInfoString = .InfoString
                    End If

                    ' An entry with an attack type marks its hex as the hot hex and copies the six
                    ' attack directions into a new Neighbours object.
                    If .AttackOtherType > -1 Then
                        game.EditObj.HisHotX = .X
                        game.EditObj.HisHotY = .Y
                        game.EditObj.HisHotMap = .Map
                        game.EditObj.HisNeighbour = New Neighbours
                        For r2 = 0 To 5
                            game.EditObj.HisNeighbour.data(r2) = .AttackDirection(r2)
                        Next
                        game.EditObj.HisAttackType = .AttackOtherType

                    End If
                    ' LossCounter is the last index of the loss arrays, so 0 means one loss row.
                    ' The arrays are sized to match and filled row by row together with the battle
                    ' report and the winner, attacker and defender regimes.
                    If .LossCounter > -1 Then
                        ReDim game.EditObj.HisLossAttacker(.LossCounter)
                        ReDim game.EditObj.HisLossDEAD(.LossCounter)
                        ReDim game.EditObj.HisLossOK(.LossCounter)
                        ReDim game.EditObj.HisLossSFType(.LossCounter)
                        game.EditObj.HisDefBattleReport = .defenderBattleReport
                        game.EditObj.HisLossCounter = .LossCounter
                        For r2 = 0 To .LossCounter
                            game.EditObj.HisLossAttacker(r2) = .LossAttacker(r2)
                            game.EditObj.HisLossDEAD(r2) = .LossDEAD(r2)
                            game.EditObj.HisLossOK(r2) = .LossOK(r2)
                            game.EditObj.HisLossSFType(r2) = .LossSFType(r2)
                        Next
                        game.EditObj.HisRegimeWon = .LossRegimeWin
                        game.EditObj.HisLossAttReg = .LossAttReg
                        game.EditObj.HisLossDefReg = .LossDefReg
                    End If
                    ' An attack entry without losses takes its loss data from the entry right
                    ' after it, but only when that entry is on the same hex and has losses. The
                    ' next entry's InfoString is used only when this entry has none. The next
                    ' entry may belong to the following step, so its results can show one step
                    ' early.
                    If .LossCounter = -1 And .AttackOtherType > -1 Then
                        If game.Data.RegimeObj(Turny).HistoryStepCounter >= r + 1 Then
                            If .X = game.Data.RegimeObj(Turny).HistoryStep(r + 1).X And .Y = game.Data.RegimeObj(Turny).HistoryStep(r + 1).Y Then
                                If game.Data.RegimeObj(Turny).HistoryStep(r + 1).LossCounter > -1 Then
                                    If game.Data.RegimeObj(Turny).HistoryStep(r + 1).LossCounter > -1 Then
                                        ReDim game.EditObj.HisLossAttacker(game.Data.RegimeObj(Turny).HistoryStep(r + 1).LossCounter)
                                        ReDim game.EditObj.HisLossDEAD(game.Data.RegimeObj(Turny).HistoryStep(r + 1).LossCounter)
                                        ReDim game.EditObj.HisLossOK(game.Data.RegimeObj(Turny).HistoryStep(r + 1).LossCounter)
                                        ReDim game.EditObj.HisLossSFType(game.Data.RegimeObj(Turny).HistoryStep(r + 1).LossCounter)
                                        game.EditObj.HisLossCounter = game.Data.RegimeObj(Turny).HistoryStep(r + 1).LossCounter
                                        game.EditObj.HisDefBattleReport = game.Data.RegimeObj(Turny).HistoryStep(r + 1).defenderBattleReport
                                        For r2 = 0 To game.Data.RegimeObj(Turny).HistoryStep(r + 1).LossCounter
                                            game.EditObj.HisLossAttacker(r2) = game.Data.RegimeObj(Turny).HistoryStep(r + 1).LossAttacker(r2)
                                            game.EditObj.HisLossDEAD(r2) = game.Data.RegimeObj(Turny).HistoryStep(r + 1).LossDEAD(r2)
                                            game.EditObj.HisLossOK(r2) = game.Data.RegimeObj(Turny).HistoryStep(r + 1).LossOK(r2)
                                            game.EditObj.HisLossSFType(r2) = game.Data.RegimeObj(Turny).HistoryStep(r + 1).LossSFType(r2)
                                        Next
                                        game.EditObj.HisRegimeWon = game.Data.RegimeObj(Turny).HistoryStep(r + 1).LossRegimeWin
                                        game.EditObj.HisLossAttReg = game.Data.RegimeObj(Turny).HistoryStep(r + 1).LossAttReg
                                        game.EditObj.HisLossDefReg = game.Data.RegimeObj(Turny).HistoryStep(r + 1).LossDefReg
                                        If Len(.InfoString) = 0 And Len(game.Data.RegimeObj(Turny).HistoryStep(r + 1).InfoString) > 0 Then
                                            game.EditObj.HisInfoString = game.Data.RegimeObj(Turny).HistoryStep(r + 1).InfoString
                                        End If
                                    End If
                                End If
                            End If

                        End If
                    End If

                End If
            End With
        Next
        ' After the loop, the selection moves to the hot hex when a battle was recorded, and
        ' otherwise stays on the last changed hex.
        If game.EditObj.HisHotX > -1 And game.EditObj.HisHotY > -1 Then
            game.SelectX = game.EditObj.HisHotX
            game.SelectY = game.EditObj.HisHotY
            game.EditObj.MapSelected = game.EditObj.HisHotMap
        End If
        ' Rough count of visible columns and rows. Assigning a Double to an Integer rounds it, so
        ' a 1920 by 1080 screen gives 1920/53 ≈ 36.2 → 36 columns and (1080-200)/48 ≈ 18.3 → 18
        ' rows.
        i2 = game.ScreenWidth / 53
        ind = (game.ScreenHeight - 200) / 48
        jfmap = 0
        ' Recentring happens only when the selection is within about two cells of an edge of the
        ' current view.
        If game.SelectX <= game.CornerX + 1 Then jfmap = 1
        If game.SelectY <= game.CornerY + 1 Then jfmap = 1
        If game.SelectX >= game.CornerX + i2 - 2 Then jfmap = 1
        If game.SelectY >= game.CornerY + ind - 2 Then jfmap = 1
        If v = 1 Then
            game.EditObj.TempCoordList = New CoordList
        End If
        If jfmap = 1 Then
            game.EditObj.TempCoordList = New CoordList
            ' Centres on the selection. With SelectX = 40 and 36 columns, the new corner is 40 -
            ' 18 = 22. The corner only moves when the difference is more than 3, which keeps small
            ' changes from shifting the view.
            i2 = game.SelectX - (i2 / 2)
            ind = game.SelectY - (ind / 2)
            If i2 < 0 Then i2 = 0
            If ind < 0 Then ind = 0
            If Math.Abs(game.CornerX - i2) > 3 Then

                game.CornerX = i2
            End If
            If Math.Abs(game.CornerY - ind) > 3 Then

                game.CornerY = ind

            End If
            ' A target clamped to 0 always pulls the corner back to the map's edge, even when the
            ' difference was 3 or less.
            If i2 = 0 And game.CornerX > 0 Then game.CornerX = 0
            If ind = 0 And game.CornerY > 0 Then game.CornerY = 0

            Dim hh As Integer

            hh = 265

            ' The second clamp uses a taller reserved band of 265 pixels, or 365 when Round is 0,
            ' and the full width, to get the visible count.
            If game.Data.Round = 0 Then hh += 100
            i2 = (game.ScreenWidth - 0) / 53
            ind = (game.ScreenHeight - hh) / 48
            startx = game.Data.MapObj(game.EditObj.MapSelected).MapWidth - game.CornerX
            starty = game.Data.MapObj(game.EditObj.MapSelected).MapHeight - game.CornerY

            ' When fewer columns or rows are left past the corner than fit on screen, the corner
            ' is pulled back so that the map edge is shown. The extra +2 and +1 leave a margin.
            ' Negative results are clamped to 0 below.
            If i2 > startx Then game.CornerX = game.Data.MapObj(game.EditObj.MapSelected).MapWidth - i2 + 2
            If ind > starty Then game.CornerY = game.Data.MapObj(game.EditObj.MapSelected).MapHeight - ind + 1

            If game.CornerX < 0 Then game.CornerX = 0
            If game.CornerY < 0 Then game.CornerY = 0
        End If

    End Sub
    ''' <summary>
    ''' Used as the delegate called after the battle report popup closes, so that this window
    ''' redraws itself.
    ''' </summary>
    Public Overrides Sub DoRefresh()

        dostuff()

    End Sub
    ''' <summary>
    ''' Rebuilds only the slider and the exit button, without redrawing the background or the other
    ''' controls.
    ''' </summary>
    Public Sub dostuffonlyslider()
        writing = True
        Dim startx, starty As Integer
        startx = (game.ScreenWidth - 1024) / 2
        starty = 5

        If Slider1Id > 0 Then
            RemoveSubPart(Slider1Id)
        End If
        If ExitId > 0 Then
            RemoveSubPart(ExitId)
        End If
        If StartStep > -1 Then

            ' The " of " label uses Math.Max, so the total never shows fewer steps than Curstep.
            ' Curstep can pass EndStep while EndStep is still being refreshed during AI moves.
            Slider1Id = AddSubPart(New NumberSliderSubPartClass2(game, "Step", " of " & Str(Math.Max(Curstep, EndStep)), 340, 0, EndStep, Curstep, False, 1, ownbitmap, startx + 5, starty + 50, False), startx + 5, starty + 50, 340, 40, 0)
        End If
        ' While a watched AI thread is running, no exit button is offered.
        If HumanPlayer = -1 Or game.AIThreadRunning = False Then
            ExitId = AddSubPart(New LorvezaButtonPartClass(game.BACKBUTTON, 0, "", ownbitmap, startx + 5, starty + 10), startx + 5, starty + 10, 35, 35, 1)
        End If

        writing = False
    End Sub
    ''' <summary>
    ''' Tears down every control this window tracks and rebuilds the whole strip from the current
    ''' fields and EditObj battle state. All handlers call it after changing the replay.
    ''' </summary>
    Public Sub dostuff()
        writing = True

        If Info1Id > 0 Then
            RemoveSubPart(Info1Id)
        End If
        If info2id > 0 Then
            RemoveSubPart(info2id)
        End If
        If info3id > 0 Then
            RemoveSubPart(info3id)
        End If
        If info4id > 0 Then
            RemoveSubPart(info4id)
        End If
        If info5id > 0 Then
            RemoveSubPart(info5id)
        End If
        If info6id > 0 Then
            RemoveSubPart(info6id)
        End If
        If SpecialId > 0 Then
            RemoveSubPart(SpecialId)
        End If
        If SpecialTextId > 0 Then
            RemoveSubPart(SpecialTextId)
        End If
        If Slider1Id > 0 Then
            RemoveSubPart(Slider1Id)
        End If

        If ExitId > 0 Then
            RemoveSubPart(ExitId)
        End If
        If ViewAntiCapId > 0 Then
            RemoveSubPart(ViewAntiCapId)
        End If
        If ViewAntiCapTextId > 0 Then
            RemoveSubPart(ViewAntiCapTextId)
        End If
        If ViewHistoryId > 0 Then
            RemoveSubPart(ViewHistoryId)
        End If
        If ViewHistoryTextId > 0 Then
            RemoveSubPart(ViewHistoryTextId)
        End If

        If ViewAntiCap2Id > 0 Then
            RemoveSubPart(ViewAntiCap2Id)
        End If
        If ViewAntiCapText2Id > 0 Then
            RemoveSubPart(ViewAntiCapText2Id)
        End If
        If ViewAntiCap3Id > 0 Then
            RemoveSubPart(ViewAntiCap3Id)
        End If
        If ViewAntiCapText3Id > 0 Then
            RemoveSubPart(ViewAntiCapText3Id)
        End If

        If OptionsListId > 0 Then
            RemoveSubPart(OptionsListId)
        End If
        If OptionsList2Id > 0 Then
            RemoveSubPart(OptionsList2Id)
        End If
        If ViewSupplyId > 0 Then
            RemoveSubPart(ViewSupplyId)
        End If
        If ViewSupplyTextId > 0 Then
            RemoveSubPart(ViewSupplyTextId)
        End If

        If MiniMapId > 0 Then
            RemoveSubPart(MiniMapId)
        End If

        If AutoPlayID > 0 Then
            RemoveSubPart(AutoPlayID)
        End If
        If SkipId > 0 Then
            RemoveSubPart(SkipId)
        End If
        If battleReportId > 0 Then
            RemoveSubPart(battleReportId)
        End If

        If mapid > 0 Then
            RemoveSubPart(mapid)
        End If

        Dim r, g, i, startx, starty As Integer
        Dim tempnr As Integer
        Dim showmap As Integer
        Dim a, h, j, k As String
        ' Clears the background, then draws the header band, a thinner band below it and a
        ' separator line at y = 50.
        NewBackGroundAndClearAll(game.ScreenWidth, 250, -1)
        Dim tempgraphics As Graphics = Graphics.FromImage(ownbitmap)


        startx = (game.ScreenWidth - 1024) / 2
        starty = 5
        DrawBlock(tempgraphics, 0, 0, game.ScreenWidth, 40, game.PridaniaColor5.R, game.PridaniaColor5.G, game.PridaniaColor5.B, game.PridaniaColor5.A)
        DrawBlock(tempgraphics, 0, 40, game.ScreenWidth, 10, game.PridaniaColor4.R, game.PridaniaColor4.G, game.PridaniaColor4.B, game.PridaniaColor4.A)
        drawLine(tempgraphics, 0, 50, game.ScreenWidth, 50, game.PridaniaColor3.R, game.PridaniaColor3.G, game.PridaniaColor3.B, game.PridaniaColor3.A, 1)

        game.EditObj.HumanPlayer = HumanPlayer

        MiniMapId = AddSubPart(New MiniMapPartClass(game, True, 200, 130, False, False, -1, -1, 0, HumanPlayer, False, -1, False, False, False, False, -1), startx + 5, starty + 102, 200, 130, 0)
        DrawMod.DrawRectangle(tempgraphics, startx + 4, starty + 101, 201, 131, DrawMod.TGame.PridaniaColor3.R, DrawMod.TGame.PridaniaColor3.G, DrawMod.TGame.PridaniaColor3.B, DrawMod.TGame.PridaniaColor3.A, 1)

        ' The map list appears only when there is more than one map. A map is listed when it is
        ' round 0, when CanSee is true, or when shroud is off.
        If game.Data.MapCounter > 0 Then

            Dim aa2, bb2 As Integer

            aa2 = -1
            bb2 = -1

            MapListObj = New ListClass

            For m = 0 To game.Data.MapCounter
                showmap = 0
                If game.Data.Round = 0 Then showmap = 1
                If game.Data.MapObj(m).CanSee = True Then showmap = 1
                If game.Data.ShrowdOn = False Then showmap = 1
                If showmap = 1 Then
                    bb2 += 1
                    a = game.Data.MapObj(m).Name
                    MapListObj.add(a, m, "", "", "", "", -1, Nothing, -1)
                    If game.EditObj.MapSelected = m Then
                        ' aa2 is the selected map's row within the filtered list, not its map
                        ' index. It stays -1 when the selected map is hidden.
                        aa2 = bb2
                    End If
                End If
            Next
            mapid = AddSubPart(New ListSubPartClass(MapListObj, 6, 180, aa2, game, False, "Maps", True, True, 0, False, 50, True, ownbitmap, 220, 95, False, Nothing, 16, False, False), 220, 95, 120, 144, 0)

        End If

        If HumanPlayer = -1 Or game.AIThreadRunning = False Then
            ExitId = AddSubPart(New LorvezaButtonPartClass(game.BACKBUTTON, 0, "", ownbitmap, 3, 3), 3, 3, 35, 35, 1)
        End If
        ' The header text shows the AI thinking, then the AI finished once the threads stop while
        ' AIMoving is still set, and otherwise the plain screen title.
        If game.AIRunning = True Or game.AIThreadRunning = True Then
            info2id = AddSubPart(New ATTextPartClass("AI " & game.Data.RegimeObj(game.Data.Turn).Name & " is thinking and moving", game.PridaniaFont1, 350, 27, True, -1, "", False, True, -1, False), startx + 350, 6, 325, 27, 0)
        Else
            If game.AIRunning = False And game.AIThreadRunning = False And game.EditObj.AIMoving = True Then
                info2id = AddSubPart(New ATTextPartClass("AI has finished its turn", game.PridaniaFont1, 350, 27, True, -1, "", False, True, -1, False), startx + 350, 6, 325, 27, 0)
            Else
                info2id = AddSubPart(New ATTextPartClass("History Screen", game.PridaniaFont1, 350, 27, True, -1, "", False, False, -1, False), startx + 350, 6, 325, 27, 0)
            End If
        End If

        If StartStep > -1 Then

            Slider1Id = AddSubPart(New NumberSliderSubPartClass2(game, "Step", " of " & Str(Math.Max(Curstep, EndStep)), 365, 0, EndStep, Curstep, False, 1, ownbitmap, startx + 5, starty + 50, False), startx + 5, starty + 50, 365, 40, 0)
        End If

        ' The help text only appears at step 0. At any other step that area is taken by the battle
        ' or info text.
        If Curstep = 0 Then
            info3id = AddSubPart(New ATTextPartClass("Viewing History, Use Slider to view", game.PridaniaFont2, 600, 192, True, -1, "", True, False, -1, False), startx + 400, starty + 49, 600, 192, 0)
        End If

        Info1Id = AddSubPart(New TextButtonPartClass("Back", 150, "Click to start history again at step 0", ownbitmap, startx + 220, starty + 132, False, False, 30, 13, Nothing, False, False, "", Nothing, False, 0, 0, 0, 0, ""), startx + 220, starty + 132, 150, 30, 1)
        SpecialId = AddSubPart(New TextButtonPartClass("Next Battle", 150, "Click to forward to the next step in history where a battle is reported", ownbitmap, startx + 220, starty + 164, False, False, 30, 13, Nothing, False, False, "", Nothing, False, 0, 0, 0, 0, ""), startx + 220, starty + 164, 150, 30, 1)
        SkipId = AddSubPart(New TextButtonPartClass("Next Regime", 150, "Click to forward to the next step in history caused by another regime", ownbitmap, startx + 220, starty + 196, False, False, 30, 13, Nothing, False, False, "", Nothing, False, 0, 0, 0, 0, ""), startx + 220, starty + 196, 150, 30, 1)
        ' The Play or Stop button is built to match the current AutoPlay state, so a toggle only
        ' needs a dostuff call to update it.
        If Not AutoPlay Then
            AutoPlayID = AddSubPart(New TextButtonPartClass("Play", 150, "Click to start Autoplay [shortkey P]", ownbitmap, startx + 220, starty + 100, False, False, 30, 13, Nothing, False, False, "", Nothing, False, 0, 0, 0, 0, ""), startx + 220, starty + 100, 150, 30, 1)
        Else
            AutoPlayID = AddSubPart(New TextButtonPartClass("Stop", 150, "Click to pause Autoplay [shortkey P]", ownbitmap, startx + 220, starty + 100, False, False, 30, 13, Nothing, False, False, "", Nothing, False, 0, 0, 0, 0, ""), startx + 220, starty + 100, 150, 30, 1)
        End If
        ' Loss tables are built only when the current step recorded losses. Rows with LossAttacker
        ' = 1 go to the attacker table and rows with 0 go to the defender table.
        If game.EditObj.HisLossCounter > -1 Then


            Try
                OptionsListObj = New ATListClass
                OptionsListObj.add("TYPE", -1, "START", "LOSS", "", "", -1, Nothing, -1, -1, -1)
                For r = 0 To game.EditObj.HisLossCounter
                    If game.EditObj.HisLossAttacker(r) = 1 Then
                        tempnr = game.EditObj.HisLossSFType(r)
                        ' START counts survivors plus dead, and LOSS counts the dead, both
                        ' multiplied by the type's Ratio when it is positive. For example, OK 3,
                        ' DEAD 2 and Ratio 10 give START 50 and LOSS 20.
                        i = game.EditObj.HisLossOK(r) + game.EditObj.HisLossDEAD(r)
                        If game.Data.SFTypeObj(tempnr).Ratio > 0 Then i = i * game.Data.SFTypeObj(tempnr).Ratio
                        g = game.EditObj.HisLossDEAD(r)
                        If game.Data.SFTypeObj(tempnr).Ratio > 0 Then g = g * game.Data.SFTypeObj(tempnr).Ratio


                        a = game.Data.SFTypeObj(tempnr).Name
                        h = Trim(Str(i))
                        j = Trim(Str(g))


                        OptionsListObj.add(a, -1, h, j, "", "", -1, Nothing, -1, -1, -1)

                    End If
                Next
                ' Any exception while building a table, such as a bad SFType or regime index, goes
                ' to the empty Catch. That table is then not added, and the rest of the screen is
                ' still built.
                OptionsListId = AddSubPart(New ATListSubPartClass(OptionsListObj, 7, 290, -1, game, True, "ATTACKER: " & UCase(game.Data.RegimeObj(game.EditObj.HisLossAttReg).Name), True, True, 0, True, 140, True, ownBitmap, startx + 400, starty + 90), startx + 400, starty + 90, 290, 160, 0)
            Catch

            End Try
            Try
                OptionsList2Obj = New ATListClass
                OptionsList2Obj.add("TYPE", -1, "START", "LOSS", "", "", -1, Nothing, -1, -1, -1)
                For r = 0 To game.EditObj.HisLossCounter
                    If game.EditObj.HisLossAttacker(r) = 0 Then

                        tempnr = game.EditObj.HisLossSFType(r)
                        i = game.EditObj.HisLossOK(r) + game.EditObj.HisLossDEAD(r)
                        g = game.EditObj.HisLossDEAD(r)
                        If game.Data.SFTypeObj(tempnr).Ratio > 0 Then i = i * game.Data.SFTypeObj(tempnr).Ratio
                        If game.Data.SFTypeObj(tempnr).Ratio > 0 Then g = g * game.Data.SFTypeObj(tempnr).Ratio
                        a = game.Data.SFTypeObj(tempnr).Name
                        h = Trim(Str(i))
                        j = Trim(Str(g))

                        OptionsList2Obj.add(a, -1, h, j, "", "", -1, Nothing, -1, -1, -1)
                    End If
                Next
                ' A negative defender regime gets a fixed neutral heading, because it cannot index
                ' RegimeObj.
                If game.EditObj.HisLossDefReg < 0 Then
                    OptionsList2Id = AddSubPart(New ATListSubPartClass(OptionsList2Obj, 7, 290, -1, game, True, "DEFENDER: NEUTRAL?", True, True, 0, True, 140, True, ownBitmap, startx + 710, starty + 90), startx + 710, starty + 90, 290, 160, 0)
                Else
                    OptionsList2Id = AddSubPart(New ATListSubPartClass(OptionsList2Obj, 7, 290, -1, game, True, "DEFENDER: " & UCase(game.Data.RegimeObj(game.EditObj.HisLossDefReg).Name), True, True, 0, True, 140, True, ownBitmap, startx + 710, starty + 90), startx + 710, starty + 90, 290, 160, 0)
                End If
            Catch

            End Try

            ' Turns the recorded attack type code into a heading. Codes not listed keep the
            ' generic text.
            k = "AN ATTACK"
            If game.EditObj.HisAttackType = 2 Then k = "LAND ATTACK"
            If game.EditObj.HisAttackType = 12 Then k = "SEA ATTACK"
            If game.EditObj.HisAttackType = 11 Then k = "LAND ARTILLERY"
            If game.EditObj.HisAttackType = 13 Then k = "SEA ARTILLERY"
            If game.EditObj.HisAttackType = 14 Then k = "AIRSTRIKE"
            If game.EditObj.HisAttackType = 15 Then k = "BOMBING RUN"
            If game.EditObj.HisAttackType = 21 Then k = "AMPHIBIOUS ATTACK"
            If game.EditObj.HisAttackType = 19 Then k = "PARADROP ATTACK"
            If game.EditObj.HisAttackType = 42 Then k = "AIRLIFT"
            If game.EditObj.HisAttackType = 17 Then k = "ANTICAP DOGFIGHT"
            If game.EditObj.HisAttackType = 31 Then k = "ATTACK"
            ' HisRegimeWon = -1 means no winner was recorded, so only the attack type is shown.
            ' Otherwise the defender is named as holding when the winner equals the defender
            ' regime, and the attacker is named as the winner in every other case.
            If game.EditObj.HisRegimeWon = -1 Then
                info5id = AddSubPart(New ATTextPartClass(k, game.PridaniaFont1, 600, 27, True, -1, "", True, False, -1, False), startx + 400, starty + 49, 600, 27, 0)
                If Len(game.EditObj.HisInfoString) > 0 Then
                    info6id = AddSubPart(New ATTextPartClass(game.EditObj.HisInfoString, game.PridaniaFont3, 600, 12, True, -1, "", True, False, -1, False), startx + 400, starty + 75, 600, 12, 0)
                End If
            Else
                If game.EditObj.HisRegimeWon = game.EditObj.HisLossDefReg Then
                    a = k & ": DEFENDER STOOD FIRM"
                Else
                    a = k & " ATTACKER WAS VICTORIOUS"
                End If
                info5id = AddSubPart(New ATTextPartClass(a, game.PridaniaFont1, 600, 27, True, -1, "", True, False, -1, False), startx + 400, starty + 49, 600, 27, 0)
                If Len(game.EditObj.HisInfoString) > 0 Then
                    info6id = AddSubPart(New ATTextPartClass(game.EditObj.HisInfoString, game.PridaniaFont3, 600, 12, True, -1, "", True, False, -1, False), startx + 400, starty + 75, 600, 12, 0)
                End If
            End If
        Else
            ' A step without losses shows its info text, if it has any, in the large area.
            If Len(game.EditObj.HisInfoString) > 0 Then
                info5id = AddSubPart(New ATTextPartClass(game.EditObj.HisInfoString, game.PridaniaFont1, 600, 192, True, -1, "", True, False, -1, False), startx + 400, starty + 49, 600, 192, 0)
            End If
        End If
        game.EditObj.HisDefBattleReportForHisWindow = game.EditObj.HisDefBattleReport
        ' The report button needs a battle report with at least one battle step and a Designer
        ' value of at least 194. Val turns a non-numeric Designer string into 0.
        If Not IsNothing(game.EditObj.HisDefBattleReportForHisWindow) And CInt(Val(game.Data.Designer)) >= 194 Then
            If game.EditObj.HisDefBattleReportForHisWindow.battleStepCounter > -1 Then

                battleReportId = AddSubPart(New TextButtonPartClass("REPORT", 120, "Click to inspect the details of this battle by consulting the Battle Report. Shortkey [B].", ownbitmap, startx + 820, 75, False, False, 50, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0, ""), startx + 820, 75, 120, 50, 1)
            End If
        End If


        If Not IsNothing(tempgraphics) Then
            tempgraphics.Dispose()
            tempgraphics = Nothing
        End If
        writing = False
    End Sub
    ''' <summary>
    ''' P toggles autoplay at any time, even during an AI turn. Every other key is ignored while the
    ''' regime whose turn it is runs under AI.
    ''' </summary>
    Public Overrides Function HandleKeyPress(ByVal nr As Integer, Optional ByVal fromTimer As Boolean = False) As WindowReturnClass
        Dim tempreturn As New WindowReturnClass
        If nr = Asc("P") Then
            AutoPlay = Not AutoPlay
            tempreturn.SetFlag(True)
            dostuff()
            Return tempreturn
        End If
        If game.Data.RegimeObj(game.Data.Turn).AI Then
            Return tempreturn
        End If

        Try
            If nr = Keys.Escape Then

                game.EditObj.TempCoordList = New CoordList
                ' Escape leaves the screen. RuleVar(839) decides between the main screen and the
                ' formation screen.
                If game.Data.RuleVar(839) = 0 Then
                    tempreturn.AddCommand(3, ShadowEmpireMainClass.CommandType.gotoMainScreen)
                Else
                    tempreturn.AddCommand(3, ShadowEmpireMainClass.CommandType.GotoFormationScreen)
                End If
                game.EditObj.OrderType = 0
                tempreturn.SetFlag(True)
                Return tempreturn
            End If
        Catch

        End Try
        Return tempreturn
    End Function
    ''' <summary>
    ''' Runs on each timer tick. It first looks after the AI thread, then decides whether watch mode
    ''' should leave. After that it either advances autoplay at a paced interval or refreshes the
    ''' display while the AI works. The returned Flag asks the caller to redraw.
    ''' </summary>
    Public Overrides Function handleTimer() As WindowReturnClass
        Dim tempnewtimer As Boolean
        Dim temptime2 As Date
        Dim ttemp As TimeSpan
        Dim returner As New WindowReturnClass

        If Not IsNothing(game.aiThread) Then
            ' A thread that has finished has its flags cleared and is then aborted and joined. A
            ' thread still alive after AIRunning dropped is aborted. Otherwise the AI is still
            ' busy, and a redraw is requested.
            If game.aiThread.ThreadState = Threading.ThreadState.Stopped Then
                game.AIThreadRunning = False
                game.AIRunning = False
                game.aiThread.Abort()
                game.aiThread.Join()
            Else

                If game.AIRunning = False And game.AIThreadRunning = True Then
                    game.AIThreadRunning = False
                    game.aiThread.Abort()
                    game.aiThread.Join()
                Else
                    returner.SetFlag(True)
                End If
            End If
        End If
        Dim gg1 As Integer = 1
        Dim gg2 As Integer = game.Data.Turn
        Dim gg3 As Integer
        Dim temp As Boolean

        ' Finds the next awake regime after the current turn, wrapping past RegimeCounter to 0.
        ' gg3 counts the wraps, so the search gives up after the second wrap when all regimes
        ' sleep, and temp keeps its last value.
        While gg1 = 1
            gg2 += 1
            If gg2 > game.Data.RegimeCounter Then
                gg2 = 0
                gg3 += 1
            End If
            If gg3 > 1 Then
                gg1 = 0
            End If
            If game.Data.RegimeObj(gg2).Sleep = False Then
                temp = game.Data.RegimeObj(gg2).AI
                gg1 = 0
            End If
        End While
        game.EditObj.LastHistoryStep = -1
        ' In watch mode the screen leaves for diplomacy once the next regime is AI-controlled or
        ' the replay has caught up, provided no AI is running. LastHistoryStep keeps Curstep so
        ' that the constructor can resume there.
        If HumanPlayer > -1 And (temp = True Or Curstep >= EndStep) Then
            If Not game.AIRunning And Not game.AIThreadRunning Then
                game.EditObj.AIMoving = False
                game.EditObj.LastHistoryStep = Curstep
                If game.Data.UseAI = 0 Then game.AIObj.CloseAI()
                If game.Data.UseAI = 1 Then game.NewAIObj.CloseAI()
                returner.SetFlag(True)
                returner.AddCommand(3, ShadowEmpireMainClass.CommandType.GotoDiplomatieScreen)
                game.EditObj.OrderType = 0
                Return returner
            End If
        End If
        If AutoPlay And EndStep > 0 Then
            temptime2 = Now
            ttemp = temptime2.Subtract(showtime)
            ' And binds tighter than Or, so the condition is (more than 0.1 s and no losses shown)
            ' or more than 2 s. A TimeSpan tick is 100 ns. Steps with battles therefore stay on
            ' screen about twenty times longer.
            If ttemp.Ticks > 1000000 And game.EditObj.HisLossCounter = -1 Or ttemp.Ticks > 20000000 Then
                If HumanPlayer > -1 Then
                    ' In watch mode the end step is read again on each advance, because the AI
                    ' keeps adding history entries.
                    EndStep = game.HandyFunctionsObj.GetRegimeHistoryTotSteps(HumanPlayer)
                End If
                showtime = Now
                ' Advances when steps remain, when EndStep is -1, or when the watched AI has just
                ' finished at the end.
                If Curstep < EndStep Or EndStep = -1 Or (game.EditObj.AIMoving And Not game.AIRunning And Not game.AIThreadRunning And Curstep >= EndStep) Then
                    If writing = False Then

                        game.EditObj.TempCoordList = New CoordList
                        Forward(1)
                        Curstep += 1
                        StartStep = 1
                        ' A normal replay stops autoplay at the last step. Watch mode instead
                        ' leaves for diplomacy once the AI is idle.
                        If Curstep = EndStep And HumanPlayer = -1 Then AutoPlay = False
                        If HumanPlayer > -1 And (Curstep >= EndStep Or EndStep = -1) Then
                            If Not game.AIRunning And Not game.AIThreadRunning Then
                                game.EditObj.AIMoving = False
                                If game.Data.UseAI = 0 Then game.AIObj.CloseAI()
                                If game.Data.UseAI = 1 Then game.NewAIObj.CloseAI()
                                returner.SetFlag(True)
                                returner.AddCommand(3, ShadowEmpireMainClass.CommandType.GotoDiplomatieScreen)
                                game.EditObj.OrderType = 0
                                Return returner
                            End If
                        End If
                        ' Each autoplay advance asks the main screen to redraw the map with the
                        ' new history state.
                        returner.AddCommand(4, ShadowEmpireMainClass.CommandType.outofhistoryscreen)

                        returner.SetFlag(True)
                        dostuff()
                        tempnewtimer = False
                    End If
                Else
                    If game.AIRunning = True Then

                        returner.SetFlag(True)
                        dostuff()

                        tempnewtimer = False

                    End If
                End If
            Else
                ' Between autoplay advances, the screen is redrawn every 0.25 s while the AI runs,
                ' so the header text stays current.
                If ttemp.Ticks > 2500000 And game.AIRunning = True Then

                    returner.SetFlag(True)
                    dostuff()

                    tempnewtimer = False
                End If
            End If



        Else

            temptime2 = Now
            ttemp = temptime2.Subtract(showtime)
            ' Without autoplay, the end step is read again every 0.25 s while the AI runs. When
            ' the AI is idle, and not in watch mode with a live thread, the screen refreshes every
            ' second.
            If ttemp.Ticks > 2500000 And game.AIRunning = True Then
                EndStep = game.HandyFunctionsObj.GetRegimeHistoryTotSteps(Turny)

                returner.SetFlag(True)
                showtime = Now
                If EndStep <> lastendstep Then
                    Debug.Print("")
                End If
                tempnewtimer = True
            Else
                If ttemp.Ticks > 10000000 And game.AIRunning = False And (HumanPlayer = -1 Or game.AIThreadRunning = False) Then

                    returner.SetFlag(True)

                    showtime = Now
                    If EndStep <> lastendstep Then
                        Debug.Print("")
                    End If

                    tempnewtimer = True
                End If
            End If

        End If

        ' Stored for the next tick's comparison with EndStep.
        lastendstep = EndStep

        ' With autoplay off and the AI idle, no rebuild happens, even though a redraw flag may
        ' have been set above.
        If AutoPlay = False And game.AIRunning = False Then
            tempnewtimer = False
        End If


        If tempnewtimer Then
            returner.Flag = True
            dostuff()
        End If

        Return returner
    End Function
    ''' <summary>
    ''' Finds the first subpart whose rectangle strictly contains the click and acts on its id. The
    ''' edges themselves do not count, and only that one subpart is handled.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass

        Dim tempy As Integer
        Dim tempreturn As New WindowReturnClass
        If SubPartCounter > -1 Then

            For tempy = 0 To SubPartCounter
                If x > SubPartX(tempy) And x < SubPartX(tempy) + SubPartW(tempy) Then
                    If y > SubPartY(tempy) And y < SubPartY(tempy) + SubPartH(tempy) Then
                        Select Case SubPartID(tempy)
                            Case mapid
                                Dim uu As Integer
                                ' The list returns the map index given to MapListObj.add, or -1
                                ' when no row was hit. A chosen map resets the scroll, the
                                ' selection and the unit, and rebuilds the minimap bitmap.
                                uu = SubPartList(tempy).click(x - SubPartX(tempy), y - SubPartY(tempy), 1)
                                If uu > -1 Then
                                    detailnr = uu
                                    game.EditObj.MapSelected = uu
                                    game.CornerX = 0
                                    game.CornerY = 0
                                    game.SelectX = 0
                                    game.SelectY = 0
                                    game.EditObj.UnitSelected = -1
                                    game.EditObj.TempCoordList = New CoordList
                                    game.CustomBitmapObj.MakeMiniMap(game.EditObj.MiniMap, 200, 150, False, False, True, False, -1, False, False, -1, False, False, False, -1)
                                    tempreturn.AddCommand(4, ShadowEmpireMainClass.CommandType.outofhistoryscreen)


                                    dostuff()
                                    tempreturn.SetFlag(True)
                                End If
                                Return tempreturn

                            Case SkipId
                                ' The Next Regime button applies the first step when at step 0,
                                ' then advances until the regime of the applied entry differs from
                                ' the one seen before. At that point it names the new regime in a
                                ' message box. The loop also ends when EndStep is reached without
                                ' a change.
                                If Curstep = 0 And Curstep < EndStep Then
                                    Forward(1)
                                    Curstep += 1

                                End If
                                Dim tempregime2 As Integer
                                If lastregime > -1 Then
                                    tempregime2 = lastregime
                                    Dim changed As Integer = 1

                                    While changed = 1
                                        changed = 0
                                        If Curstep < EndStep Then
                                            Forward(1)
                                            Curstep += 1
                                            changed = 1
                                            Dim tempy2 As Integer = lastregime
                                            If tempy2 <> tempregime2 And tempy2 <> -1 Then
                                                MsgBox("History from " & game.Data.RegimeObj(tempy2).Name, MsgBoxStyle.OkOnly, "Shadow Empire : Planetary Conquest")
                                                changed = 0

                                            End If
                                        End If
                                    End While
                                    tempreturn.AddCommand(4, ShadowEmpireMainClass.CommandType.outofhistoryscreen)
                                    dostuff()
                                    SubPartFlag(tempy) = True
                                    tempreturn.SetFlag(True)
                                End If


                            Case Slider1Id
                                Dim u As Integer
                                ' The slider returns the chosen step. Moving forward applies only
                                ' the difference. Moving back rebuilds from StartSit and replays u
                                ' steps, because Forward cannot undo.
                                u = SubPartList(tempy).click(x - SubPartX(tempy), y - SubPartY(tempy), b)
                                If u > Curstep Then


                                    game.EditObj.TempCoordList = New CoordList
                                    Forward(u - Curstep)
                                    tempreturn.AddCommand(4, ShadowEmpireMainClass.CommandType.outofhistoryscreen)
                                    Curstep = u
                                    dostuff()

                                Else
                                    If u < Curstep Then
                                        StartSit()
                                        Forward(u)
                                        game.EditObj.TempCoordList = New CoordList
                                        tempreturn.AddCommand(4, ShadowEmpireMainClass.CommandType.outofhistoryscreen)
                                        Curstep = u
                                        dostuff()

                                    End If
                                End If
                                tempreturn.SetFlag(True)
                                Return tempreturn
                            ' The Back button restarts the replay at step 0.
                            Case Info1Id
                                StartSit()
                                game.EditObj.TempCoordList = New CoordList
                                Curstep = 0
                                tempreturn.AddCommand(4, ShadowEmpireMainClass.CommandType.outofhistoryscreen)
                                dostuff()
                                tempreturn.SetFlag(True)

                            Case SpecialId
                                ' The Next Battle button steps forward until a step records an
                                ' attack or the end is reached. This works because each Forward
                                ' call resets HisAttackType to -1 first.
                                If Curstep < EndStep Then
                                    Do
                                        Forward(1)
                                        game.EditObj.TempCoordList = New CoordList
                                        Curstep += 1
                                    Loop Until game.EditObj.HisAttackType > -1 Or Curstep >= EndStep

                                End If
                                tempreturn.AddCommand(4, ShadowEmpireMainClass.CommandType.outofhistoryscreen)
                                dostuff()
                                tempreturn.SetFlag(True)

                                Return tempreturn
                            Case ExitId
                                ' In watch mode, exit closes whichever AI object UseAI selects and
                                ' goes to the diplomacy screen. Otherwise it goes to the main or
                                ' formation screen, chosen by RuleVar(839) as Escape does.
                                If HumanPlayer > -1 Then
                                    If game.Data.UseAI = 0 Then game.AIObj.CloseAI()
                                    If game.Data.UseAI = 1 Then game.NewAIObj.CloseAI()
                                    tempreturn.SetFlag(True)
                                    game.EditObj.AIMoving = False
                                    tempreturn.AddCommand(3, ShadowEmpireMainClass.CommandType.GotoDiplomatieScreen)
                                    game.EditObj.OrderType = 0
                                    game.EditObj.TempCoordList = New CoordList
                                    Return tempreturn
                                End If

                                game.EditObj.TempCoordList = New CoordList
                                If game.Data.RuleVar(839) = 0 Then
                                    tempreturn.AddCommand(3, ShadowEmpireMainClass.CommandType.gotoMainScreen)
                                Else
                                    tempreturn.AddCommand(3, ShadowEmpireMainClass.CommandType.GotoFormationScreen)
                                End If
                                game.EditObj.OrderType = 0
                                tempreturn.SetFlag(True)
                            ' Each view button sets its own OrderType to switch the map display,
                            ' then rebuilds. The supply view also resets the replay to step 0
                            ' through StartSit.
                            Case ViewAntiCapId
                                game.EditObj.OrderType = 27
                                tempreturn.AddCommand(4, ShadowEmpireMainClass.CommandType.outofhistoryscreen)

                                dostuff()
                                tempreturn.SetFlag(True)
                            Case ViewAntiCap2Id
                                game.EditObj.OrderType = 28
                                tempreturn.AddCommand(4, ShadowEmpireMainClass.CommandType.outofhistoryscreen)

                                dostuff()
                                tempreturn.SetFlag(True)

                            Case ViewAntiCap3Id

                                game.EditObj.OrderType = 29
                                tempreturn.AddCommand(4, ShadowEmpireMainClass.CommandType.outofhistoryscreen)

                                dostuff()
                                tempreturn.SetFlag(True)

                            Case ViewSupplyId
                                game.EditObj.OrderType = 38
                                StartSit()
                                tempreturn.AddCommand(4, ShadowEmpireMainClass.CommandType.outofhistoryscreen)

                                dostuff()
                                tempreturn.SetFlag(True)


                            Case ViewHistoryId
                                game.EditObj.OrderType = 26
                                tempreturn.AddCommand(4, ShadowEmpireMainClass.CommandType.outofhistoryscreen)

                                dostuff()
                                tempreturn.SetFlag(True)


                            ' Clicks on the loss tables only pass the click to the list and redraw
                            ' that one subpart. The replay does not change.
                            Case OptionsListId

                                Dim u As Integer
                                u = SubPartList(tempy).click(x - SubPartX(tempy), y - SubPartY(tempy), 1)
                                SubPartFlag(tempy) = True
                                tempreturn.SetFlag(True)

                                Return tempreturn


                            Case OptionsList2Id

                                Dim u As Integer
                                u = SubPartList(tempy).click(x - SubPartX(tempy), y - SubPartY(tempy), 1)
                                SubPartFlag(tempy) = True
                                tempreturn.SetFlag(True)

                                Return tempreturn
                            ' Turning Play on at or past the last step restarts from step 0, so
                            ' autoplay has steps left to show.
                            Case AutoPlayID

                                AutoPlay = Not AutoPlay
                                If AutoPlay = True And Curstep >= EndStep Then
                                    StartSit()
                                    Curstep = 0
                                End If
                                dostuff()

                                tempreturn.SetFlag(True)
                            ' The minimap handles the click itself, and the main map is then told
                            ' to redraw.
                            Case MiniMapId

                                SubPartList(tempy).click(x - SubPartX(tempy), y - SubPartY(tempy), 1)
                                dostuff()

                                tempreturn.AddCommand(4, ShadowEmpireMainClass.CommandType.outofhistoryscreen)
                                tempreturn.SetFlag(True)
                            Case battleReportId

                                ' Registers DoRefresh as the callback to run after the popup, then
                                ' asks the caller to open popup 36 through a type 5 command.
                                game.EditObj.MyDelegateMap = Nothing
                                game.EditObj.MyDelegate = New EditClass.AfterPopUpRefresh(AddressOf DoRefresh)

                                game.EditObj.PopupValue = 36
                                tempreturn.AddCommand(5, 14)

                                tempreturn.SetFlag(True)
                                Return tempreturn

                        End Select
                        ' Any hit subpart ends the search here, including ids with no Case branch.
                        Return tempreturn
                    End If
                End If
            Next
            tempreturn.SetFlag(False)
            Return tempreturn
        Else
            tempreturn.SetFlag(False)
            Return tempreturn
        End If


    End Function
End Class
