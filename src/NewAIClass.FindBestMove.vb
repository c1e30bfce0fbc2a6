' Chooses markers, coordinates taken from per-category marker lists, for the unit slots of the
' current group and leaves the resulting plan in BestMove. A match between historical targets and
' markers ends the search at once. Otherwise MaxMove iterations build candidate plans from
' doctrines, random picks and variations of earlier plans held in HistoryMove and ranked by
' HistoryScoreList, score each with GetMoveScore and keep the best. For ProdBonus of 100 or more
' and over three slots, two hill-climbing passes then vary one slot or one attack target at a
' time. MoveMatrixUnitMarker follows the plan under construction, and TempMoveMatrixUnitMarker
' follows the best one.
Partial Public Class NewAIClass
    Sub FindBestMove()
        'BestMove list forms the full movelist to be executed.

        Dim DebugMode As Boolean = True
        Dim k As Integer
        Dim TempScoreList As SimpleList
        Dim x, y, w As Integer
        Dim MoveMatrixUnit1 As Integer
        Dim CurrentUnit As Integer
        Dim CurrentMarkerList As SimpleList
        Dim CurrentMoveList As SimpleList
        Dim MarkerNr As Integer
        Dim CalcX, CalcY As Integer
        ' Move3 to Move9 are scratch integers whose meaning changes by branch: retry counter,
        ' history entry index, area index, loop bounds, mode number or random percentage. Read
        ' each use within its own branch before reusing one, because later branches overwrite
        ' values left by earlier ones.
        Dim Move3, Move4, Move5, Move6, Move7, Move8, Move9 As Integer
        ' Move1Modus and Move2Modus are drawn once per iteration, so every unit in that iteration
        ' compares against the same value. Move1Modus decides whether the whole iteration goes to
        ' the shock-and-awe or HQ-focus branches, and Move2Modus is handed to
        ' ReturnShockAndAweMarker. Move1Element is redrawn per unit in the history phase.
        Dim Move1Modus, Move2Modus, Move1Element, Move2Element As Single
        ' WithinGroupOverlap is set to True while a unit in the doctrine phase still has no
        ' marker, and it is cleared as soon as a move entry is added. The random fallback loop
        ' runs only while it is True.
        Dim WithinGroupOverlap As Boolean
        Dim GroupOverlapCount As Integer
        Dim IsAttackMarker As Integer
        Dim ElementLimit As Single
        Dim Step1 As Integer
        Dim Step4 As Single
        Dim HistoryNr As Integer
        Dim SysMarker As Integer
        Dim NoHistoryCounter, CenterTargetDoctrineCounter, ClosestTargetDoctrineCounter, DefendAreaDoctrineCounter As Integer
        Dim ArtSupportChance, AirSupportChance As Integer
        ' Resetting LogCounter2 here means the scoring log flushed at the end of the method
        ' contains only lines added during this call.
        LogCounter2 = -1
        Dim LoopFromMoveMatrixUnit As Integer = 0

        ' Refreshes TempUnitPower and TempCombatImprovePercent on every unit with PreDef -1 whose
        ' X is not -1. The loop starts at index 0 because UnitObj is addressed directly here
        ' rather than through MoveMatrixUnit. The values are cached on the unit objects before any
        ' candidate plan is scored.
        For MoveMatrixUnit1 = LoopFromMoveMatrixUnit To game.Data.UnitCounter
            If game.Data.UnitObj(MoveMatrixUnit1).X > -1 And game.Data.UnitObj(MoveMatrixUnit1).PreDef = -1 Then
                game.Data.UnitObj(MoveMatrixUnit1).TempUnitPower = GetUnitPower(MoveMatrixUnit1, False, -1, -1, -1, -1, False, 5, False, False, False)
                game.Data.UnitObj(MoveMatrixUnit1).TempCombatImprovePercent = game.HandyFunctionsObj.GetCombatImprovePercent(MoveMatrixUnit1)
                If OpGroup = 1 Then AddLog2(game.Data.UnitObj(MoveMatrixUnit1).Name & " TEMPUNITPOWER = " & Str(game.Data.UnitObj(MoveMatrixUnit1).TempUnitPower) & " , COMBATIMPRPERCENT=" & Str(game.Data.UnitObj(MoveMatrixUnit1).TempCombatImprovePercent))
            End If
        Next MoveMatrixUnit1

        'ADJUST BORDERS FOR PATHFINDING : AAM
        AAM1.X = game.Data.MapObj(0).MapWidth
        AAM1.Y = game.Data.MapObj(0).MapHeight
        AAM2.X = -1
        AAM2.Y = -1
        ' Shrinks AAM1/AAM2 to the smallest rectangle holding every cell where FullAdvanceMatrix
        ' is above zero. The start values form an inverted box (map size, -1), so the first hit
        ' sets all four edges. Example: hits at (3,8) and (6,2) give AAM1 = (3,2) and AAM2 =
        ' (6,8). With no hits the box stays inverted, with AAM1 greater than AAM2. Both loops
        ' include MapWidth and MapHeight as indices.
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                If FullAdvanceMatrix(x, y) > 0 Then
                    If x < AAM1.X Then AAM1.X = x
                    If y < AAM1.Y Then AAM1.Y = y
                    If x > AAM2.X Then AAM2.X = x
                    If y > AAM2.Y Then AAM2.Y = y
                End If
            Next
        Next

        'ADJUST BORDERS FOR PATHFINDING
        CMS1.X = game.Data.MapObj(0).MapWidth
        CMS1.Y = game.Data.MapObj(0).MapHeight
        CMS2.X = -1
        CMS2.Y = -1
        ' CMS1/CMS2 become the rectangle around all enemy units and, in the next loop, all own
        ' group slots. Each unit widens it by ROLEARMOUR on every side, clamped to the map.
        ' Example with ROLEARMOUR 3: an enemy at (1,10) lowers CMS1 to (0,7), because 1-3 is
        ' clamped to 0. Here x is the unit index, while y and w hold its map X and Y.
        For MoveMatrixUnit1 = 1 To EnemyMatrixCounter
            x = EnemyMatrixUnit(MoveMatrixUnit1)
            y = game.Data.UnitObj(x).X
            w = game.Data.UnitObj(x).Y
            If Math.Max(0, y - ROLEARMOUR) < CMS1.X Then CMS1.X = Math.Max(0, y - ROLEARMOUR)
            If Math.Max(0, w - ROLEARMOUR) < CMS1.Y Then CMS1.Y = Math.Max(0, w - ROLEARMOUR)
            If Math.Min(game.Data.MapObj(0).MapWidth, y + ROLEARMOUR) > CMS2.X Then CMS2.X = Math.Min(game.Data.MapObj(0).MapWidth, y + ROLEARMOUR)
            If Math.Min(game.Data.MapObj(0).MapHeight, w + ROLEARMOUR) > CMS2.Y Then CMS2.Y = Math.Min(game.Data.MapObj(0).MapHeight, w + ROLEARMOUR)
        Next
        Dim TotalSupplyIn As Integer = 0
        Dim TotalSupplyReq As Integer = 0
        ' Applies the same widening to the group's own slots, continuing from the enemy box, so
        ' the final rectangle covers both sides. The loop also sums SupplyIn and SupplyInReq over
        ' these slots for the group average below.
        For MoveMatrixUnit1 = 1 To MoveMatrixCounter
            x = MoveMatrixUnit(MoveMatrixUnit1)
            TotalSupplyIn = TotalSupplyIn + game.Data.UnitObj(x).SupplyIn
            TotalSupplyReq = TotalSupplyReq + game.Data.UnitObj(x).SupplyInReq
            y = game.Data.UnitObj(x).X
            w = game.Data.UnitObj(x).Y
            If Math.Max(0, y - ROLEARMOUR) < CMS1.X Then CMS1.X = Math.Max(0, y - ROLEARMOUR)
            If Math.Max(0, w - ROLEARMOUR) < CMS1.Y Then CMS1.Y = Math.Max(0, w - ROLEARMOUR)
            If Math.Min(game.Data.MapObj(0).MapWidth, y + ROLEARMOUR) > CMS2.X Then CMS2.X = Math.Min(game.Data.MapObj(0).MapWidth, y + ROLEARMOUR)
            If Math.Min(game.Data.MapObj(0).MapHeight, w + ROLEARMOUR) > CMS2.Y Then CMS2.Y = Math.Min(game.Data.MapObj(0).MapHeight, w + ROLEARMOUR)
        Next
        ' Adding 1 keeps the division defined when no slot requires supply. Example: SupplyIn
        ' totals 150 and SupplyInReq 199, so 150 / 200 gives AverageSupplyPercentage 75. The
        ' result is stored as class state and passed to GetMarkerForClosestEnemy and
        ' GetRandomAttackMarkers later in this method.
        TotalSupplyReq += 1
        AverageSupplyPercentage = 100 * (TotalSupplyIn / TotalSupplyReq) 'Averaged for all units, but enough
        Dim HistoricalMarkerFound As Integer = 0

        Dim CurrentHistoricalMoveList As New SimpleList

        'Look if HISTORY has identical moves for each unit. If found, add them to the list and mark them as resolved.
        For MoveMatrixUnit1 = 1 To MoveMatrixCounter
            ' For each slot whose unit links to a historical unit with a target set (TempTargetX
            ' above -1), markers of the unit's category list whose Data1/Data2 equal that target
            ' become move entries. When the historical unit also has an attack target, Data3/Data4
            ' must match it too. Every matching marker is added, so several markers with equal
            ' coordinates give several entries for one slot.
            CurrentUnit = MoveMatrixUnit(MoveMatrixUnit1)
            If game.Data.UnitObj(CurrentUnit).Historical > -1 Then
                x = game.Data.UnitObj(CurrentUnit).Historical
                If game.Data.HistoricalUnitObj(x).TempTargetX > -1 Then
                    ' TempCategory selects the marker list. Category 1 uses MarkerList, 2 and 5
                    ' use ArtMarkerList, and 3 uses AirMarkerList. Category 4 uses
                    ' EngineerMarkerList unless it is empty (Counter -1), in which case it uses
                    ' MarkerList. The same mapping is repeated in the main loop and in the
                    ' systematic pass, so a change here has to be made in all three places.
                    If game.Data.UnitObj(CurrentUnit).TempCategory = 1 Then CurrentMarkerList = MarkerList
                    If game.Data.UnitObj(CurrentUnit).TempCategory = 2 Then CurrentMarkerList = ArtMarkerList
                    If game.Data.UnitObj(CurrentUnit).TempCategory = 5 Then CurrentMarkerList = ArtMarkerList
                    If game.Data.UnitObj(CurrentUnit).TempCategory = 3 Then CurrentMarkerList = AirMarkerList
                    If game.Data.UnitObj(CurrentUnit).TempCategory = 4 Then
                        If EngineerMarkerList.Counter > -1 Then
                            CurrentMarkerList = EngineerMarkerList
                        Else
                            CurrentMarkerList = MarkerList
                        End If
                    End If

                    For MarkerNr = 0 To CurrentMarkerList.Counter
                        If game.Data.HistoricalUnitObj(x).TempTargetAttackX > -1 Then
                            If CurrentMarkerList.Data1(MarkerNr) = game.Data.HistoricalUnitObj(x).TempTargetX And CurrentMarkerList.Data2(MarkerNr) = game.Data.HistoricalUnitObj(x).TempTargetY And CurrentMarkerList.Data3(MarkerNr) = game.Data.HistoricalUnitObj(x).TempTargetAttackX And CurrentMarkerList.Data4(MarkerNr) = game.Data.HistoricalUnitObj(x).TempTargetAttackY Then
                                k = k + 1
                                ' The entry layout is the one the search below also builds: Id k,
                                ' weight 1, slot in Data1, marker index in Data2, coordinates in
                                ' Data3/Data4 and 0 as the fifth value.
                                CurrentHistoricalMoveList.Add(k, 1, MoveMatrixUnit1, MarkerNr, CurrentMarkerList.Data1(MarkerNr), CurrentMarkerList.Data2(MarkerNr), 0, False, False)
                                MoveMatrixUnitMarker(MoveMatrixUnit1) = MarkerNr
                                HistoricalMarkerFound = 1
                            End If
                        Else
                            If CurrentMarkerList.Data1(MarkerNr) = game.Data.HistoricalUnitObj(x).TempTargetX And CurrentMarkerList.Data2(MarkerNr) = game.Data.HistoricalUnitObj(x).TempTargetY Then
                                k = k + 1
                                CurrentHistoricalMoveList.Add(k, 1, MoveMatrixUnit1, MarkerNr, CurrentMarkerList.Data1(MarkerNr), CurrentMarkerList.Data2(MarkerNr), 0, False, False)
                                MoveMatrixUnitMarker(MoveMatrixUnit1) = MarkerNr
                                HistoricalMarkerFound = 1
                            End If
                        End If
                    Next
                End If
            End If
        Next
        ' One match anywhere is enough: the historical list becomes the whole plan and the search
        ' below is skipped. Slots without a historical match therefore get no entry in BestMove
        ' for this call.
        If HistoricalMarkerFound = 1 Then
            BestMove = CurrentHistoricalMoveList
            Exit Sub
        End If

        DebugMode = True
        GC.Collect()

        Randomize(game.Data.Turn + game.Data.Round + game.Data.MapObj(0).MapWidth)

        Dim BestMovePercentage As Integer = -9999
        Dim Attacking As Integer
        Dim IsToBeAttacking As Boolean
        Dim MaxMove As Integer
        Dim UseInitiative As Boolean
        Dim Move1, Move2 As Integer

        Dim AreaCounter As Integer

        Move1 = 0
        Meeting = False
        If GetLargestArmy() = GetGameDataTurn() Then
            UseInitiative = True
        Else
            UseInitiative = False
        End If
        ' AIStance 1 and 2 set Attacker, and other stances leave Attacker at its current class
        ' value. Stance 3 sets Meeting, which was cleared just above. Attacker raises the
        ' shock-and-awe chance in the doctrine phase from 5% to 10%.
        If game.Data.RegimeObj(GetGameDataTurn).AIStance = 1 Then Attacker = True
        If game.Data.RegimeObj(GetGameDataTurn).AIStance = 2 Then Attacker = False
        If game.Data.RegimeObj(GetGameDataTurn).AIStance = 3 Then Meeting = True

        ' Resets per-call state: the history of scored plans starts empty and BestMove is Nothing.
        ' The first scored plan relies on Nothing to be accepted whatever its score. With no
        ' general markers, the method returns here with BestMove still Nothing.
        HistoryScoreList = New SimpleList
        HistoryMoveCounter = 0
        BestMove = Nothing
        If MarkerList.Counter = -1 Then Exit Sub

        k = 0
        ' MaxMove is the number of candidate plans. Example with a base of 200 and 60 slots, above
        ' ROLESTRATEGICBOMBER: Sqrt(60/15) = 2 gives 400, which round 2 halves to 200. Small
        ' groups get a fixed divisor instead: 3 slots turn a base of 200 into 200 / 2.5 = 80, and
        ' one slot in a GroupType of 5 or more gives base / 16. MaxMove is an Integer, so each
        ' division is rounded on assignment, and ROLEARMOUR is the floor.
        MaxMove = DIFFICULTY_LEVEL_MOVES_FOR_BEST_MOVE
        If MoveMatrixCounter > ROLESTRATEGICBOMBER Then
            MaxMove = Math.Sqrt(MoveMatrixCounter / 15) * MaxMove 'MaxMove grows with the square root of movematrixcounter/15
        End If
        If MoveAndAttackRound > 1 Then MaxMove = MaxMove / MoveAndAttackRound 'for each additional round the maxmove diminishes
        If MoveMatrixCounter <= 1 Then
            MaxMove = MaxMove / 4
            If GroupType(OpGroup) >= 5 Then
                MaxMove = MaxMove / 4
            End If
        ElseIf MoveMatrixCounter <= 2 Then
            MaxMove = MaxMove / 3
        ElseIf MoveMatrixCounter <= 3 Then
            MaxMove = MaxMove / 2.5
        ElseIf MoveMatrixCounter <= 4 Then
            MaxMove = MaxMove / 2
        ElseIf MoveMatrixCounter <= 5 Then
            MaxMove = MaxMove / 1.5
        End If
        If MaxMove < ROLEARMOUR Then MaxMove = ROLEARMOUR

        ' These counters let each doctrine run for one iteration of the doctrine phase. A branch
        ' fires while its counter is at least Move1 and then sets the counter to Move1. The
        ' remaining units of the same iteration still pass, but the next iteration fails. Trace:
        ' iteration 1 uses do-not-move, iteration 2 center target, 3 closest target and 4 defend
        ' area. After that only random markers remain, unless the 2% resets below reopen a
        ' doctrine.
        Dim DoNotMoveCounter As Integer = 99999
        Dim CenterTargetCounter As Integer = 9999
        Dim ClosestTargetCounter As Integer = 9999
        Dim ForceDefendAreaCounter As Integer = 9999

        ' Clears marker slots 1 to 90, in both the working copy and the best-plan snapshot. This
        ' keeps stale markers from an earlier call out of what the systematic passes restore into
        ' MoveMatrixUnitMarker.
        For MoveMatrixUnit1 = 1 To 90
            MoveMatrixUnitMarker(MoveMatrixUnit1) = -1
            TempMoveMatrixUnitMarker(MoveMatrixUnit1) = -1
        Next
        If DebugMode Then AddLog2("MAXMOVE = " & Str(MaxMove))
        Dim NoHistory As Boolean = False
        Dim NoAttackMarker As Boolean = False
        If game.Data.RegimeObj(game.Data.Turn).ProdBonus <= 100 And CorpsStance(OpGroup) = 3 Then NoAttackMarker = False

        ' Each iteration builds one complete candidate plan in CurrentMoveList, scores it and
        ' records it. Move1 is incremented at the top, so it runs from 1 to MaxMove inclusive.
        While Move1 < MaxMove
            TempScoreList = New SimpleList
            Move1 = Move1 + 1
            If DebugMode Then
                AddLog2("")
                AddLog2("********" & " " & Move1.ToString)
            End If
            If Move1 > AreaCounter Then NoHistory = False

            ' Progress is published on the first iteration and on every multiple of
            ' STRATEGY_MOVEDIVIDER. Example: Move1 30 of MaxMove 120 shows 25% completed.
            If Move1 = 1 Or Move1 Mod STRATEGY_MOVEDIVIDER = 0 Then
                game.EditObj.AIProgressMax = MaxMove
                game.EditObj.AIProgressNow = Move1
                game.EditObj.TempAIString = game.Data.UnitObj(TempGroupHQ(OpGroup)).Name & ". Round " & Str(MoveAndAttackRound) & ". " & Trim(Str(CInt(Move1 / MaxMove * 100))) & "% completed."
            End If
            IsToBeAttacking = False
            ' This applies only while at least ROLEARMOUR iterations remain. A 2% chance reopens
            ' the closest-target doctrine; otherwise a second, independent 2% draw reopens center
            ' target. IsToBeAttacking forces the doctrine phase for this iteration even past the
            ' first eighth. DoNotMoveCounter is not reset, so the reopened doctrine is the one
            ' reached.
            If Move1 + ROLEARMOUR < MaxMove Then
                If Rnd() < 0.02 Then
                    ClosestTargetCounter = 9999
                    IsToBeAttacking = True
                ElseIf Rnd() < 0.02 Then
                    CenterTargetCounter = 9999
                    IsToBeAttacking = True
                End If
            End If
            ' MoveMatrixUnitMarker is rebuilt for every candidate, so after the unit loop it holds
            ' only this candidate's markers. Those are what the best-plan snapshot copies.
            For MoveMatrixUnit1 = 1 To 90
                MoveMatrixUnitMarker(MoveMatrixUnit1) = -1
            Next

            If 1 = 1 Then
                CurrentMoveList = New SimpleList

                Move1Modus = Rnd()
                Move2Modus = Rnd()
                Move1Element = Rnd()
                Move2Element = Rnd()

                ' Each pass of this loop chooses for one slot. The history-phase doctrine and
                ' not-copy modes below can also write entries for other slots, identified by
                ' Move7, before the outer loop reaches them.
                For MoveMatrixUnit1 = 1 To MoveMatrixCounter 'For each unit, find best alternative
                    CurrentUnit = MoveMatrixUnit(MoveMatrixUnit1)
                    If CurrentUnit > -1 Then
                        If game.Data.UnitObj(CurrentUnit).TempCategory = 1 Then CurrentMarkerList = MarkerList
                        If game.Data.UnitObj(CurrentUnit).TempCategory = 2 Then CurrentMarkerList = ArtMarkerList
                        If game.Data.UnitObj(CurrentUnit).TempCategory = 5 Then CurrentMarkerList = ArtMarkerList 'total artillery
                        If game.Data.UnitObj(CurrentUnit).TempCategory = 3 Then CurrentMarkerList = AirMarkerList
                        If game.Data.UnitObj(CurrentUnit).TempCategory = 4 Then
                            If EngineerMarkerList.Counter > -1 Then
                                CurrentMarkerList = EngineerMarkerList
                            Else
                                CurrentMarkerList = MarkerList
                            End If
                        End If
                        ' TempStrategic units skip doctrines and history. Their marker comes from
                        ' the center of their AIAttack area when AIAttackStyle is 3, otherwise
                        ' from their AIDefend area. If that area index is -1, the slot gets no
                        ' entry.
                        If game.Data.UnitObj(CurrentUnit).TempStrategic = True Then
                            'strategic bomber class
                            If DebugMode Then AddLog2(game.Data.UnitObj(CurrentUnit).Name & " => Strategic Move")
                            If game.Data.UnitObj(CurrentUnit).AIAttackStyle = 3 Then
                                Move4 = game.Data.UnitObj(CurrentUnit).AIAttack
                            Else
                                Move4 = game.Data.UnitObj(CurrentUnit).AIDefend
                            End If
                            If Move4 > -1 Then
                                'If the target hex holds an enemy, take the marker with the best target score
                                CalcX = AreaCenter(Move4).x
                                CalcY = AreaCenter(Move4).y
                                Dim BestScore As Integer = -1
                                ' When the area center hex holds units of another regime, the
                                ' target becomes the marker in the list with the highest
                                ' GetTscore. BestScore starts at -1, so a list where every score
                                ' is -1 or lower leaves the area center as the target.
                                If game.Data.MapObj(0).HexObj(CalcX, CalcY).UnitCounter > -1 And GetRegime(game.Data.MapObj(0).HexObj(CalcX, CalcY).Regime) <> GetGameDataTurn() Then
                                    For MarkerNr = 0 To CurrentMarkerList.Counter
                                        If GetTscore(CurrentMarkerList.Data1(MarkerNr), CurrentMarkerList.Data2(MarkerNr), -1, False, False) > BestScore Then
                                            CalcX = CurrentMarkerList.Data1(MarkerNr)
                                            CalcY = CurrentMarkerList.Data2(MarkerNr)
                                            BestScore = GetTscore(CalcX, CalcY, -1, False, False)
                                        End If
                                    Next
                                End If
                                ' The chosen coordinates are matched back to a marker index, and
                                ' the last match wins. If none exists, a new marker is appended to
                                ' the shared category list itself: Id 50000 + k, weight 2 and no
                                ' attack target (-1, -1). Later iterations and the systematic
                                ' passes see it too, and Move2 becomes its index.
                                Move2 = -1
                                For MarkerNr = 0 To CurrentMarkerList.Counter
                                    If CurrentMarkerList.Data1(MarkerNr) = CalcX And CurrentMarkerList.Data2(MarkerNr) = CalcY Then Move2 = MarkerNr
                                Next
                                If Move2 = -1 Then
                                    CurrentMarkerList.Add(50000 + k, 2, CalcX, CalcY, -1, -1, 0, True, False)
                                    Move2 = CurrentMarkerList.Counter
                                End If
                                CurrentMoveList.Add(k, 1, MoveMatrixUnit1, Move2, CalcX, CalcY, 0, False, True)
                                WithinGroupOverlap = False
                                MoveMatrixUnitMarker(MoveMatrixUnit1) = Move2
                            End If
                        Else
                            If IsNothing(CurrentMarkerList) = False Then
                                ' The doctrine/random phase covers the first eighth of the
                                ' iterations (Move1 <= MaxMove / 8, e.g. iterations 1 to 50 of
                                ' 400) plus any iteration flagged by IsToBeAttacking. Later
                                ' iterations draw on the history list.
                                If IsToBeAttacking = True Or Move1 <= MaxMove / 8 Then
                                    'The first part of the iterations uses doctrines or random markers
                                    If DebugMode Then AddLog2(game.Data.UnitObj(CurrentUnit).Name & " => Random OR Doctrines")
                                    k = k + 1
                                    WithinGroupOverlap = True
                                    Move3 = 0

                                    ' VB And binds tighter than Or, so the parenthesised test
                                    ' reads (Attacker and Modus < 0.1) or (not Attacker and Modus
                                    ' < 0.05), and the HQ check then applies to the whole. Because
                                    ' Move1Modus is shared by the iteration, all non-HQ units go
                                    ' shock-and-awe and all HQs go to the focus marker together.
                                    ' If a helper returns -1, WithinGroupOverlap stays True and
                                    ' the random loop below supplies the marker.
                                    If (Attacker = True And Move1Modus < 0.1 Or Attacker = False And Move1Modus < 0.05) And game.Data.UnitObj(CurrentUnit).IsHQ = False Then
                                        If DebugMode Then AddLog2(game.Data.UnitObj(CurrentUnit).Name & " => ShockAwe Doctrine")
                                        Move2 = ReturnShockAndAweMarker(CurrentMarkerList, Move2Modus, MoveMatrixUnit1, CurrentUnit)
                                        If Move2 > -1 Then
                                            CalcX = CurrentMarkerList.Data1(Move2)
                                            CalcY = CurrentMarkerList.Data2(Move2)
                                            CurrentMoveList.Add(k, 1, MoveMatrixUnit1, Move2, CalcX, CalcY, 0, False, True)
                                            WithinGroupOverlap = False
                                            MoveMatrixUnitMarker(MoveMatrixUnit1) = Move2
                                        End If
                                    ElseIf (Attacker = True And Move1Modus < 0.1 Or Attacker = False And Move1Modus < 0.05) And game.Data.UnitObj(CurrentUnit).IsHQ = True Then
                                        If DebugMode Then AddLog2(game.Data.UnitObj(CurrentUnit).Name & " => HQ in focus Doctrine")
                                        Move2 = GetSameCoordinateMarker(CurrentUnit, CurrentMarkerList)
                                        If Move2 > -1 Then
                                            CalcX = CurrentMarkerList.Data1(Move2)
                                            CalcY = CurrentMarkerList.Data2(Move2)
                                            CurrentMoveList.Add(k, 1, MoveMatrixUnit1, Move2, CalcX, CalcY, 0, False, True)
                                            WithinGroupOverlap = False
                                            MoveMatrixUnitMarker(MoveMatrixUnit1) = Move2
                                        End If
                                    ElseIf DoNotMoveCounter >= Move1 Then
                                        NoHistoryCounter += 1
                                        If DebugMode Then AddLog2(game.Data.UnitObj(CurrentUnit).Name & " => Do not move doctrine")
                                        Move2 = GetSameCoordinateMarker(CurrentUnit, CurrentMarkerList)
                                        DoNotMoveCounter = Move1
                                        If Move2 > -1 Then
                                            CalcX = CurrentMarkerList.Data1(Move2)
                                            CalcY = CurrentMarkerList.Data2(Move2)
                                            CurrentMoveList.Add(k, 1, MoveMatrixUnit1, Move2, CalcX, CalcY, 0, False, True)
                                            WithinGroupOverlap = False
                                            MoveMatrixUnitMarker(MoveMatrixUnit1) = Move2
                                        End If
                                    ElseIf CenterTargetCounter >= Move1 And (game.Data.UnitObj(CurrentUnit).AIAttack > -1 Or game.Data.UnitObj(CurrentUnit).AIDefend > -1) And game.Data.UnitObj(CurrentUnit).IsHQ = False Then
                                        CenterTargetDoctrineCounter += 1
                                        If DebugMode Then AddLog2(game.Data.UnitObj(CurrentUnit).Name & " => Center Target Doctrine")
                                        If game.Data.UnitObj(CurrentUnit).AIAttack > -1 Then
                                            Move2 = GetMarkerForCoordinate(CurrentUnit, AreaCenter(game.Data.UnitObj(CurrentUnit).AIAttack).x, AreaCenter(game.Data.UnitObj(CurrentUnit).AIAttack).y)
                                        Else
                                            Move2 = GetMarkerForCoordinate(CurrentUnit, AreaCenter(game.Data.UnitObj(CurrentUnit).AIDefend).x, AreaCenter(game.Data.UnitObj(CurrentUnit).AIDefend).y)
                                        End If
                                        CenterTargetCounter = Move1
                                        If Move2 > -1 Then
                                            If Move2 > -1 Then
                                                CalcX = CurrentMarkerList.Data1(Move2)
                                                CalcY = CurrentMarkerList.Data2(Move2)
                                                CurrentMoveList.Add(k, 1, MoveMatrixUnit1, Move2, CalcX, CalcY, 0, False, True)
                                                WithinGroupOverlap = False
                                                MoveMatrixUnitMarker(MoveMatrixUnit1) = Move2
                                            End If
                                        End If

                                    ElseIf CenterTargetCounter >= Move1 And (game.Data.UnitObj(CurrentUnit).AIAttack > -1 Or game.Data.UnitObj(CurrentUnit).AIDefend > -1) And game.Data.UnitObj(CurrentUnit).IsHQ = True Then
                                        'HQs should stay in the back. For that, they need the hq centertarget = fallback marker
                                        'non hq units should have the CentertargetDoctrine.
                                        If DebugMode Then AddLog2(game.Data.UnitObj(CurrentUnit).Name & " => Central Target Doctrine (HQ behind)")
                                        ' HQs under the center doctrine look first at their
                                        ' AIFallback area and then at AIDefend.
                                        If game.Data.UnitObj(CurrentUnit).AIFallback > -1 Then
                                            Move2 = GetMarkerForCoordinate(CurrentUnit, AreaCenter(game.Data.UnitObj(CurrentUnit).AIFallback).x, AreaCenter(game.Data.UnitObj(CurrentUnit).AIFallback).y)
                                        ElseIf game.Data.UnitObj(CurrentUnit).AIDefend > -1 Then
                                            Move2 = GetMarkerForCoordinate(CurrentUnit, AreaCenter(game.Data.UnitObj(CurrentUnit).AIDefend).x, AreaCenter(game.Data.UnitObj(CurrentUnit).AIDefend).y)
                                        End If
                                        CenterTargetCounter = Move1
                                        If Move2 > -1 Then
                                            If Move2 > -1 Then
                                                CalcX = CurrentMarkerList.Data1(Move2)
                                                CalcY = CurrentMarkerList.Data2(Move2)

                                                CurrentMoveList.Add(k, 1, MoveMatrixUnit1, Move2, CalcX, CalcY, 0, False, True)
                                                WithinGroupOverlap = False
                                                MoveMatrixUnitMarker(MoveMatrixUnit1) = Move2
                                            End If
                                        End If
                                    ElseIf ClosestTargetCounter >= Move1 And (game.Data.UnitObj(CurrentUnit).AIAttack > -1 Or game.Data.UnitObj(CurrentUnit).AIDefend > -1) And game.Data.UnitObj(CurrentUnit).IsHQ = False Then
                                        If DebugMode Then AddLog2(game.Data.UnitObj(CurrentUnit).Name & " => Closest Target")
                                        ClosestTargetDoctrineCounter += 1
                                        Move2 = GetMarkerForClosestEnemy(CurrentUnit, AverageSupplyPercentage)
                                        ClosestTargetCounter = Move1
                                        If Move2 > -1 Then
                                            If Move2 > -1 Then
                                                CalcX = CurrentMarkerList.Data1(Move2)
                                                CalcY = CurrentMarkerList.Data2(Move2)
                                                CurrentMoveList.Add(k, 1, MoveMatrixUnit1, Move2, CalcX, CalcY, 0, False, True)
                                                WithinGroupOverlap = False
                                                MoveMatrixUnitMarker(MoveMatrixUnit1) = Move2
                                            End If
                                        End If

                                    ElseIf ClosestTargetCounter >= Move1 And (game.Data.UnitObj(CurrentUnit).AIAttack > -1 Or game.Data.UnitObj(CurrentUnit).AIDefend > -1) And game.Data.UnitObj(CurrentUnit).IsHQ = True Then
                                        If DebugMode Then AddLog2(game.Data.UnitObj(CurrentUnit).Name & " => Closest Target (HQ)")
                                        ' HQs under the closest-target doctrine take a uniformly
                                        ' random marker: Int(Rnd * (Counter + 1)) yields 0 to
                                        ' Counter, e.g. 0 to 4 for a five-marker list. No
                                        ' reachability check is made here, unlike in the random
                                        ' loop below.
                                        MarkerNr = Int(Rnd() * (CurrentMarkerList.Counter + 1))
                                        CalcX = CurrentMarkerList.Data1(MarkerNr)
                                        CalcY = CurrentMarkerList.Data2(MarkerNr)
                                        CurrentMoveList.Add(k, 1, MoveMatrixUnit1, MarkerNr, CalcX, CalcY, 0, False, True)
                                        WithinGroupOverlap = False
                                        MoveMatrixUnitMarker(MoveMatrixUnit1) = MarkerNr

                                    ElseIf ForceDefendAreaCounter >= Move1 And game.Data.UnitObj(CurrentUnit).AIDefend > -1 Then
                                        If DebugMode Then AddLog2(game.Data.UnitObj(CurrentUnit).Name & " => To Defend Area!")
                                        DefendAreaDoctrineCounter += 1
                                        Move2 = GetMarkerForCoordinate(CurrentUnit, AreaCenter(game.Data.UnitObj(CurrentUnit).AIDefend).x, AreaCenter(game.Data.UnitObj(CurrentUnit).AIDefend).y)
                                        ForceDefendAreaCounter = Move1
                                        If Move2 > -1 Then
                                            If Move2 > -1 Then
                                                CalcX = CurrentMarkerList.Data1(Move2)
                                                CalcY = CurrentMarkerList.Data2(Move2)
                                                CurrentMoveList.Add(k, 1, MoveMatrixUnit1, Move2, CalcX, CalcY, 0, False, True)
                                                WithinGroupOverlap = False
                                                MoveMatrixUnitMarker(MoveMatrixUnit1) = Move2
                                            End If
                                        End If
                                    End If

                                    'When no doctrine gave a marker, a random marker is taken
                                    Do While WithinGroupOverlap = True And Move3 < 100
                                        ' The random fallback makes up to 100 draws for a marker
                                        ' the unit can reach: a MoveMatrix value below 9999, or a
                                        ' marker on the unit's own hex. If all 100 draws fail, the
                                        ' slot has no entry in this candidate.
                                        Move3 += 1
                                        MarkerNr = Int(Rnd() * (CurrentMarkerList.Counter + 1))
                                        If MoveMatrix(MoveMatrixUnit1, CurrentMarkerList.Data1(MarkerNr), CurrentMarkerList.Data2(MarkerNr)) < 9999 Or (game.Data.UnitObj(CurrentUnit).X = CurrentMarkerList.Data1(MarkerNr) And game.Data.UnitObj(CurrentUnit).Y = CurrentMarkerList.Data2(MarkerNr)) Then
                                            ' Within an accepted draw, a chain of 25% chances
                                            ' picks a variant, and each ElseIf draws a fresh Rnd.
                                            ' Category 1 units may get a mutated position: Int(Rnd
                                            ' * 4 - 2) gives offsets -2, -1, 0 or 1 (Rnd 0.1 gives
                                            ' Int(-1.6) = -2, Rnd 0.9 gives 1). An offset off the
                                            ' map, or to a hex with MoveMatrix 9999 or more,
                                            ' reverts to the marker. The entry keeps marker index
                                            ' MarkerNr even when its coordinates differ.
                                            If Rnd() < 0.25 And game.Data.UnitObj(CurrentUnit).TempCategory = 1 Then
                                                If DebugMode Then AddLog2(game.Data.UnitObj(CurrentUnit).Name & " => RANDOM : MUTATED MARKER")
                                                CalcX = CurrentMarkerList.Data1(MarkerNr) + Int(Rnd() * 4 - 2)
                                                CalcY = CurrentMarkerList.Data2(MarkerNr) + Int(Rnd() * 4 - 2)
                                                If CalcX < 0 Or CalcY < 0 Or CalcX > game.Data.MapObj(0).MapWidth Or CalcY > game.Data.MapObj(0).MapHeight Then
                                                    CalcX = CurrentMarkerList.Data1(MarkerNr)
                                                    CalcY = CurrentMarkerList.Data2(MarkerNr)
                                                End If
                                                If MoveMatrix(MoveMatrixUnit1, CalcX, CalcY) >= 9999 Then
                                                    CalcX = CurrentMarkerList.Data1(MarkerNr)
                                                    CalcY = CurrentMarkerList.Data2(MarkerNr)
                                                End If
                                            ElseIf Rnd() < 0.25 And game.Data.UnitObj(CurrentUnit).TempCategory <> 3 And CorpsStance(OpGroup) = 1 Then
                                                If DebugMode Then AddLog2(game.Data.UnitObj(CurrentUnit).Name & " => RANDOM AIR : Own Coordinate")
                                                Move2 = GetSameCoordinateMarker(CurrentUnit, CurrentMarkerList)
                                                If Move2 > -1 Then MarkerNr = Move2
                                                CalcX = CurrentMarkerList.Data1(MarkerNr)
                                                CalcY = CurrentMarkerList.Data2(MarkerNr)
                                            ElseIf Rnd() < 0.25 And game.Data.UnitObj(CurrentUnit).IsHQ = True Then
                                                Move2 = GetSameCoordinateMarker(CurrentUnit, CurrentMarkerList)
                                                If DebugMode Then AddLog2(game.Data.UnitObj(CurrentUnit).Name & " => RANDOM HQ : Different Coordinate")
                                                If Move2 > -1 Then MarkerNr = Move2
                                                CalcX = CurrentMarkerList.Data1(MarkerNr)
                                                CalcY = CurrentMarkerList.Data2(MarkerNr)
                                            Else
                                                If DebugMode Then AddLog2(game.Data.UnitObj(CurrentUnit).Name & " => RANDOM : RANDOM MARKER")
                                                CalcX = CurrentMarkerList.Data1(MarkerNr)
                                                CalcY = CurrentMarkerList.Data2(MarkerNr)
                                            End If
                                            ' k grows at the start of the doctrine phase and again
                                            ' here, so entry Ids rise across the whole call but
                                            ' are not consecutive.
                                            k = k + 1
                                            CurrentMoveList.Add(k, 1, MoveMatrixUnit1, MarkerNr, CalcX, CalcY, 0, False, True)
                                            WithinGroupOverlap = False
                                            MoveMatrixUnitMarker(MoveMatrixUnit1) = MarkerNr
                                        End If
                                    Loop
                                Else
                                    'Mutate or mix moves from the history list
                                    Dim RandomGenerator As New System.Random(Move1 + game.Data.Round * 4002)
                                    ' RandomGenerator is recreated for every unit with the same
                                    ' seed (Move1 + Round * 4002). All units of one iteration
                                    ' therefore draw the same Move1Element and the same mode
                                    ' decisions from it, and per-unit variety comes from the Rnd
                                    ' calls. Two fourth roots push values toward 1: a draw of
                                    ' 0.0625 becomes 0.5, and 0.5 becomes about 0.84.
                                    Move1Element = RandomGenerator.Next(0, 100000) / 100000
                                    Move1Element = Math.Sqrt(Math.Sqrt(Move1Element))
                                    IsAttackMarker = 0
                                    ' The last two iterations, and any seeded draw above 30 (31 to
                                    ' 99, 69 of 100 values), set Move1Element to 1 and
                                    ' IsAttackMarker to 1. With IsAttackMarker 1, the
                                    ' copy-from-other and doctrine branches below are closed, so a
                                    ' unit either copies its own marker or falls into the not-copy
                                    ' modes. Otherwise a draw below STRATEGY_MINIMUMEPATURN gives
                                    ' a 50% chance of the entry at index Counter, else a 50%
                                    ' chance of a fresh fourth-root threshold.
                                    If Move1 >= MaxMove - 2 Then
                                        'The last 2 iterations only mutate the top record => Special for HQ
                                        Move1Element = 1
                                        IsAttackMarker = 1
                                        If DebugMode Then AddLog2("MODE: Mutate top record. Special for HQ positioning")
                                    ElseIf RandomGenerator.Next(0, 100) > 30 Then
                                        Move1Element = 1
                                        IsAttackMarker = 1
                                        If DebugMode Then AddLog2("MODE: Mutate top record")
                                    ElseIf RandomGenerator.Next(0, 100) < STRATEGY_MINIMUMEPATURN Then
                                        If Rnd() > 0.5 Then Move1Element = 1
                                        If DebugMode Then AddLog2("MODE: Mix old record with top record OR Doctrine")
                                    Else
                                        If Rnd() > 0.5 Then Move1Element = Math.Sqrt(Math.Sqrt(Rnd()))
                                        If DebugMode Then AddLog2("MODE: Mix old record with other old record OR Doctrine")
                                    End If
                                    ' ElementLimit is the chance of not copying the unit's own
                                    ' history marker, capped by group size. Example with 9 slots:
                                    ' 2/10 = 0.2, 4/10 = 0.4, and 8/10 capped at 0.6. These are
                                    ' picked with chances of 33%, about 33.5% and about 33.5%,
                                    ' because the ElseIf draws again. Larger groups get smaller
                                    ' limits and so copy more often.
                                    If Rnd() < 0.33 Then
                                        ElementLimit = Math.Min(0.3, 2 / (1 + MoveMatrixCounter))
                                    ElseIf Rnd() < 0.5 Then
                                        ElementLimit = Math.Min(0.45, 4 / (1 + MoveMatrixCounter))
                                    Else
                                        ElementLimit = Math.Min(0.6, 8 / (1 + MoveMatrixCounter))
                                    End If
                                    ' Walks the history from index Counter down and uses only the
                                    ' first entry whose Step4 is at most Move1Element; every
                                    ' branch ends with Exit For. Example: Weight(0) = 10 and
                                    ' Weight(Counter) = 50, so an entry weighing 30 has Step4 0.5.
                                    ' With Move1Element 0.6 it is taken if no entry above it
                                    ' qualifies. Equal weights keep Step4 at 0, so index Counter
                                    ' is taken. An empty history (Counter -1) adds nothing.
                                    For MarkerNr = HistoryScoreList.Counter To 0 Step -1
                                        'Relative position of this entry's score between the first and the last entry of the history
                                        Step1 = HistoryScoreList.Weight(HistoryScoreList.Counter) - HistoryScoreList.Weight(0)
                                        Step4 = 0
                                        If Step1 <> 0 Then Step4 = (HistoryScoreList.Weight(MarkerNr) - HistoryScoreList.Weight(0)) / Step1
                                        If Step4 <= Move1Element Then
                                            HistoryNr = HistoryScoreList.Id(MarkerNr)

                                            k = k + 1
                                            ' Iteration MaxMove - 2 copies this slot's entry from
                                            ' the chosen history plan. For an HQ it first asks
                                            ' GetNormalDefensiveCenterMarker, reading that
                                            ' marker's coordinates from MarkerList. If the history
                                            ' plan has no entry for this slot, nothing is added.
                                            If Move1 = MaxMove - 2 Then
                                                If DebugMode Then AddLog2(game.Data.UnitObj(CurrentUnit).Name & " => COPY MARKER FROM SELF + GIVE DEFENSIVE LOC TO HQ")
                                                Move3 = HistoryMove(HistoryNr).FindNr(-1, MoveMatrixUnit1, -1, -1, -1, -1)
                                                If Move3 > -1 Then
                                                    ' HistoryMove entries store the slot in Data1, so
                                                    ' this resolves the same slot's unit again. Data2 to
                                                    ' Data5 carry the marker index, X, Y and the fifth
                                                    ' value, which a plain copy keeps unchanged.
                                                    CurrentUnit = MoveMatrixUnit(HistoryMove(HistoryNr).Data1(Move3))
                                                    Move2 = -1
                                                    If game.Data.UnitObj(CurrentUnit).IsHQ Then
                                                        Move2 = GetNormalDefensiveCenterMarker(CurrentUnit, HistoryMove(HistoryNr).Data1(Move3))
                                                        If Move2 > -1 Then
                                                            CurrentMoveList.Add(k, 1, MoveMatrixUnit1, Move2, MarkerList.Data1(Move2), MarkerList.Data2(Move2), 0, False, True)
                                                            MoveMatrixUnitMarker(MoveMatrixUnit1) = Move2
                                                        End If
                                                    End If
                                                    If Move2 = -1 Then
                                                        CurrentMoveList.Add(k, 1, MoveMatrixUnit1, HistoryMove(HistoryNr).Data2(Move3), HistoryMove(HistoryNr).Data3(Move3), HistoryMove(HistoryNr).Data4(Move3), HistoryMove(HistoryNr).Data5(Move3), False, True)
                                                        MoveMatrixUnitMarker(MoveMatrixUnit1) = HistoryMove(HistoryNr).Data2(Move3)
                                                    End If
                                                End If
                                                Exit For
                                            ElseIf Move1 = MaxMove - 1 Then
                                                'The last move copies a marker from history for the hq where the hq is to be put at a fallback front
                                                If DebugMode Then AddLog(game.Data.UnitObj(CurrentUnit).Name & " => COPY MARKER FROM SELF + GIVE FALLBACK LOC TO HQ")
                                                ' Iteration MaxMove - 1 repeats the same copy with
                                                ' GetNormalFallbackCenterMarker for HQs. Together,
                                                ' the two dedicated iterations try HQs at the
                                                ' defensive and then the fallback center on top of a
                                                ' history plan.
                                                Move3 = HistoryMove(HistoryNr).FindNr(-1, MoveMatrixUnit1, -1, -1, -1, -1)
                                                If Move3 > -1 Then
                                                    CurrentUnit = MoveMatrixUnit(HistoryMove(HistoryNr).Data1(Move3))
                                                    Move2 = -1
                                                    If game.Data.UnitObj(CurrentUnit).IsHQ Then
                                                        Move2 = GetNormalFallbackCenterMarker(CurrentUnit, HistoryMove(HistoryNr).Data1(Move3))
                                                        If Move2 > -1 Then
                                                            CurrentMoveList.Add(k, 1, MoveMatrixUnit1, Move2, MarkerList.Data1(Move2), MarkerList.Data2(Move2), 0, False, True)
                                                            MoveMatrixUnitMarker(MoveMatrixUnit1) = Move2
                                                        End If
                                                    End If
                                                    If Move2 = -1 Then
                                                        CurrentMoveList.Add(k, 1, MoveMatrixUnit1, HistoryMove(HistoryNr).Data2(Move3), HistoryMove(HistoryNr).Data3(Move3), HistoryMove(HistoryNr).Data4(Move3), HistoryMove(HistoryNr).Data5(Move3), False, True)
                                                        MoveMatrixUnitMarker(MoveMatrixUnit1) = HistoryMove(HistoryNr).Data2(Move3)
                                                    End If
                                                End If
                                                Exit For
                                            ElseIf Rnd() > ElementLimit Then
                                                'copy marker for this particular unit from history
                                                If DebugMode Then AddLog2(game.Data.UnitObj(CurrentUnit).Name & " => COPY MARKER FROM SELF")
                                                ' Copy from self happens with probability 1 -
                                                ' ElementLimit, e.g. 0.8 with an ElementLimit of
                                                ' 0.2. The slot keeps exactly the marker,
                                                ' coordinates and fifth value it had in the chosen
                                                ' history plan.
                                                Move3 = HistoryMove(HistoryNr).FindNr(-1, MoveMatrixUnit1, -1, -1, -1, -1)
                                                If Move3 > -1 Then
                                                    CurrentMoveList.Add(k, 1, MoveMatrixUnit1, HistoryMove(HistoryNr).Data2(Move3), HistoryMove(HistoryNr).Data3(Move3), HistoryMove(HistoryNr).Data4(Move3), HistoryMove(HistoryNr).Data5(Move3), False, True)
                                                    MoveMatrixUnitMarker(MoveMatrixUnit1) = HistoryMove(HistoryNr).Data2(Move3)
                                                End If
                                                Exit For
                                            ElseIf Rnd() < 0.25 And IsAttackMarker = 0 Then
                                                ' Reached only when the copy test failed and
                                                ' IsAttackMarker is 0, with a fresh 25% chance. It
                                                ' copies marker and coordinates from the chosen plan
                                                ' but sets the fifth value to 0. If that plan has no
                                                ' entry for the slot, a random marker is taken
                                                ' without a reachability check.
                                                If DebugMode Then AddLog2(game.Data.UnitObj(CurrentUnit).Name & " => COPY MARKER FROM OTHER STRAT.")
                                                Move3 = HistoryMove(HistoryNr).FindNr(-1, MoveMatrixUnit1, -1, -1, -1, -1)
                                                If Move3 > -1 Then
                                                    k = k + 1
                                                    MarkerNr = HistoryMove(HistoryNr).Data2(Move3)
                                                    CalcX = HistoryMove(HistoryNr).Data3(Move3)
                                                    CalcY = HistoryMove(HistoryNr).Data4(Move3)
                                                    CurrentMoveList.Add(k, 1, MoveMatrixUnit1, MarkerNr, CalcX, CalcY, 0, False, True)
                                                    MoveMatrixUnitMarker(MoveMatrixUnit1) = MarkerNr
                                                Else
                                                    'Option to take random marker for this particular unit
                                                    MarkerNr = Int(Rnd() * (CurrentMarkerList.Counter + 1))
                                                    CalcX = CurrentMarkerList.Data1(MarkerNr)
                                                    CalcY = CurrentMarkerList.Data2(MarkerNr)
                                                    k = k + 1
                                                    CurrentMoveList.Add(k, 1, MoveMatrixUnit1, MarkerNr, CalcX, CalcY, 0, False, True)
                                                    WithinGroupOverlap = False
                                                    MoveMatrixUnitMarker(MoveMatrixUnit1) = MarkerNr
                                                    Move3 = -1
                                                End If
                                                Exit For
                                            ElseIf IsAttackMarker = 0 Then
                                                ' In history doctrine mode, Move9 below
                                                ' STRATEGY_MINIMUMEPATURN limits the doctrine to
                                                ' this slot (Move4 0); otherwise it spans all slots
                                                ' (Move4 1). Move8 then selects the doctrine by
                                                ' bands: below 25 shock-and-awe, below
                                                ' STRATEGY_MINIMUMEPATURN stay put, below 75 the
                                                ' current unit's attack area center, and closest
                                                ' enemy for the rest.
                                                Move8 = Rnd() * 100
                                                Move9 = Rnd() * 100
                                                If Move9 < STRATEGY_MINIMUMEPATURN Then
                                                    Move5 = MoveMatrixUnit1
                                                    Move6 = MoveMatrixUnit1
                                                    Move4 = 0
                                                    If DebugMode Then AddLog2(game.Data.UnitObj(CurrentUnit).Name & " => DOCTRINE. JUST THIS UNIT.")
                                                Else
                                                    Move5 = 1
                                                    Move6 = MoveMatrixCounter
                                                    Move4 = 1
                                                    If DebugMode Then AddLog2(game.Data.UnitObj(CurrentUnit).Name & " => DOCTRINE. FULL HISTORICAL.")
                                                End If
                                                For Move7 = Move5 To Move6
                                                    GroupOverlapCount = 0
                                                    ' With RuleVar 356 at 0, a slot joins when it shares
                                                    ' a Historical link above -1 with this unit, or when
                                                    ' the mode is this-slot-only, and it also has the
                                                    ' same TempCategory. With any other RuleVar value, a
                                                    ' slot joins when it is this slot or passes Rnd > 2
                                                    ' / MoveMatrixCounter (about an 80% chance for 10
                                                    ' slots), again only with the same category.
                                                    If game.Data.RuleVar(356) = 0 Then
                                                        If game.Data.UnitObj(MoveMatrixUnit(MoveMatrixUnit1)).Historical = game.Data.UnitObj(MoveMatrixUnit(Move7)).Historical And game.Data.UnitObj(MoveMatrixUnit(Move7)).Historical > -1 Or Move4 = 0 Then
                                                            If game.Data.UnitObj(MoveMatrixUnit(MoveMatrixUnit1)).TempCategory = game.Data.UnitObj(MoveMatrixUnit(Move7)).TempCategory Then
                                                                GroupOverlapCount = 1
                                                            End If
                                                        End If
                                                    ElseIf MoveMatrixUnit1 = Move7 Or Rnd() > 2 / MoveMatrixCounter Then
                                                        If game.Data.UnitObj(MoveMatrixUnit(MoveMatrixUnit1)).TempCategory = game.Data.UnitObj(MoveMatrixUnit(Move7)).TempCategory Then
                                                            GroupOverlapCount = 1
                                                        End If
                                                    End If
                                                    If GroupOverlapCount = 1 Then
                                                        Move2 = -1
                                                        ' The marker is computed for slot Move7's unit in
                                                        ' the stay-put and attack-center cases and in half
                                                        ' of the closest-enemy cases. Shock-and-awe and the
                                                        ' other half of closest-enemy use the current unit.
                                                        ' In every case the index is read from the current
                                                        ' unit's CurrentMarkerList.
                                                        If Move8 < 25 Then
                                                            Move2 = ReturnShockAndAweMarker(CurrentMarkerList, Move2Modus, MoveMatrixUnit1, CurrentUnit)
                                                            If DebugMode Then AddLog2(game.Data.UnitObj(MoveMatrixUnit(Move7)).Name & " => SHOCK&AWE")
                                                        ElseIf Move8 < STRATEGY_MINIMUMEPATURN Then
                                                            Move2 = GetSameCoordinateMarker(MoveMatrixUnit(Move7), CurrentMarkerList)
                                                            If DebugMode Then AddLog2(game.Data.UnitObj(MoveMatrixUnit(Move7)).Name & " => STAY PUT")
                                                        ElseIf Move8 < 75 Then
                                                            If game.Data.UnitObj(CurrentUnit).AIAttack > -1 Then
                                                                If DebugMode Then AddLog2(game.Data.UnitObj(MoveMatrixUnit(Move7)).Name & " => ATTACK CENTER")
                                                                Move2 = GetMarkerForCoordinate(MoveMatrixUnit(Move7), AreaCenter(game.Data.UnitObj(CurrentUnit).AIAttack).x, AreaCenter(game.Data.UnitObj(CurrentUnit).AIAttack).y)
                                                            Else
                                                                If DebugMode Then AddLog2(game.Data.UnitObj(MoveMatrixUnit(Move7)).Name & " => Random MArker")
                                                                Move2 = Int(Rnd() * (CurrentMarkerList.Counter + 1))
                                                            End If
                                                        Else
                                                            If DebugMode Then AddLog2(game.Data.UnitObj(MoveMatrixUnit(Move7)).Name & " => CLOSEST ENEMY")
                                                            If Rnd() > 0.5 Then
                                                                Move2 = GetMarkerForClosestEnemy(MoveMatrixUnit(Move7), AverageSupplyPercentage)
                                                            Else
                                                                Move2 = GetMarkerForClosestEnemy(CurrentUnit, AverageSupplyPercentage)
                                                            End If
                                                        End If
                                                        If Move2 > -1 Then
                                                            ' A doctrine marker is kept only when slot Move7 can
                                                            ' reach it (MoveMatrix below 9999) or already stands
                                                            ' on it. Otherwise this mode leaves the slot without
                                                            ' a new entry.
                                                            If MoveMatrix(Move7, CurrentMarkerList.Data1(Move2), CurrentMarkerList.Data2(Move2)) < 9999 Or (game.Data.UnitObj(MoveMatrixUnit(Move7)).X = CurrentMarkerList.Data1(Move2) And game.Data.UnitObj(MoveMatrixUnit(Move7)).Y = CurrentMarkerList.Data2(Move2)) Then
                                                                CalcX = CurrentMarkerList.Data1(Move2)
                                                                CalcY = CurrentMarkerList.Data2(Move2)
                                                                k = k + 1
                                                                CurrentMoveList.Add(k, 1, Move7, Move2, CalcX, CalcY, 0, False, True)
                                                                MoveMatrixUnitMarker(Move7) = Move2
                                                            End If
                                                        End If
                                                    End If
                                                Next Move7
                                                Exit For
                                            Else
                                                ' Not-copy modes: Int(Rnd * 7) gives 0 to 6,
                                                ' remapped by CorpsStance. Stance 1: 0 and 3 become
                                                ' mode 0 (random), 1 mode 1 (attack sides), 2 and 4
                                                ' mode 2 (defend, fallback or own hex), 5 and 6 mode
                                                ' 3 (bottleneck). Stance 3: 0 is mode 0, 1 to 3 mode
                                                ' 1, 4 mode 2, 5 and 6 mode 3. Under other stances,
                                                ' 2 and 3 keep their values and act as modes 2 and
                                                ' 3.
                                                Move4 = Int(Rnd() * 7)
                                                If Move4 = 0 Or (Move4 = 3 And CorpsStance(OpGroup) = 1) Then
                                                    If DebugMode Then AddLog2(game.Data.UnitObj(CurrentUnit).Name & " => NOT COPY : TAKE RANDOM MARKER")
                                                ElseIf Move4 = 1 Or ((Move4 = 2 Or Move4 = 3) And CorpsStance(OpGroup) = 3) Then
                                                    Move4 = 1
                                                    If DebugMode Then AddLog2(game.Data.UnitObj(CurrentUnit).Name & " => NOT COPY : RANDOM SIDES OF ATTACK ON SAME ATTACK MARKER (div only)")
                                                ElseIf Move4 = 4 Or (Move4 = 2 And CorpsStance(OpGroup) = 1) Then
                                                    Move4 = 2
                                                    If DebugMode Then AddLog2(game.Data.UnitObj(CurrentUnit).Name & " => NOT COPY : MOVE ON DEFEND / FALLBACK / SELF")
                                                ElseIf Move4 = 5 Or Move4 = 6 Then
                                                    Move4 = 3
                                                    If DebugMode Then AddLog2(game.Data.UnitObj(CurrentUnit).Name & " => NOT COPY : RANDOM BOTTLENECK")
                                                End If
                                                Dim TempMarkerList As New SimpleList
                                                ' Modes 0 and 2 cover only this unit half the time;
                                                ' otherwise the loop spans slots 1 to
                                                ' MoveMatrixCounter. Mode 1 always resets to the
                                                ' full span below.
                                                If Rnd() > 0.5 And (Move4 = 0 Or Move4 = 2) Then
                                                    Move5 = MoveMatrixUnit1
                                                    Move6 = MoveMatrixUnit1
                                                Else
                                                    Move5 = 1
                                                    Move6 = MoveMatrixCounter
                                                End If
                                                ' Modes 1 and 3 need a candidate list from a helper,
                                                ' and TempMarkerList.Id holds indices into
                                                ' CurrentMarkerList. An empty result drops the mode
                                                ' to 0, and in both cases the span already covers
                                                ' every slot. ArtSupportChance and AirSupportChance
                                                ' are percentages from 0 to 100 for the support step
                                                ' after the loop.
                                                If Move4 <> 0 Then
                                                    If Move4 = 1 Then
                                                        TempMarkerList = GetRandomAttackMarkers(MoveMatrixUnit1, CurrentMarkerList, AverageSupplyPercentage)
                                                        Move5 = 1 : Move6 = MoveMatrixCounter
                                                        ArtSupportChance = Rnd() * 100
                                                        AirSupportChance = Rnd() * 100
                                                        If TempMarkerList.Counter < 0 Then
                                                            If DebugMode Then AddLog2(game.Data.UnitObj(CurrentUnit).Name & "!*could not find randomattackmarkers*")
                                                            Move4 = 0
                                                        End If
                                                    ElseIf Move4 = 2 Then
                                                    ElseIf Move4 = 3 Then
                                                        TempMarkerList = GetRandomBottleneckMarkers(MoveMatrixUnit1, CurrentMarkerList)
                                                        If TempMarkerList.Counter < 0 Then
                                                            If DebugMode Then AddLog2(game.Data.UnitObj(CurrentUnit).Name & "!*could not find random bottlenecks*")
                                                            Move4 = 0
                                                        End If
                                                    End If
                                                End If
                                                ' Only slots sharing this unit's Historical link
                                                ' (above -1) and TempCategory receive markers here.
                                                ' A unit whose Historical is -1 matches no slot,
                                                ' itself included. Move5 is reassigned inside the
                                                ' loop in mode 2, which leaves the range unchanged
                                                ' because a VB For evaluates its bounds once.
                                                For Move7 = Move5 To Move6
                                                    GroupOverlapCount = 0
                                                    If game.Data.UnitObj(CurrentUnit).Historical = game.Data.UnitObj(MoveMatrixUnit(Move7)).Historical And game.Data.UnitObj(MoveMatrixUnit(Move7)).Historical > -1 Then
                                                        If game.Data.UnitObj(CurrentUnit).TempCategory = game.Data.UnitObj(MoveMatrixUnit(Move7)).TempCategory Then
                                                            GroupOverlapCount += 1
                                                        End If
                                                    End If

                                                    If GroupOverlapCount > 0 Then
                                                        If Move4 = 0 Then
                                                            ' Mode 0 gives a random marker to each joining slot.
                                                            ' Category 1 has a 20% chance of the same -2 to 1
                                                            ' offset mutation used in the random loop
                                                            ' (GroupOverlapCount is 1 here, so 0.2 / 1). Only a
                                                            ' mutated position is checked against MoveMatrix;
                                                            ' the marker itself is taken as drawn.
                                                            MarkerNr = Int(Rnd() * (CurrentMarkerList.Counter + 1))
                                                            CalcX = CurrentMarkerList.Data1(MarkerNr)
                                                            CalcY = CurrentMarkerList.Data2(MarkerNr)
                                                            If Rnd() < (0.2 / GroupOverlapCount) And game.Data.UnitObj(CurrentUnit).TempCategory = 1 Then
                                                                If DebugMode Then AddLog2(game.Data.UnitObj(CurrentUnit).Name & "!!! MUTATED MARKER(type0)")
                                                                CalcX = CurrentMarkerList.Data1(MarkerNr) + Int(Rnd() * 4 - 2)
                                                                CalcY = CurrentMarkerList.Data2(MarkerNr) + Int(Rnd() * 4 - 2)
                                                                If CalcX < 0 Or CalcY < 0 Or CalcX > game.Data.MapObj(0).MapWidth Or CalcY > game.Data.MapObj(0).MapHeight Then
                                                                    CalcX = CurrentMarkerList.Data1(MarkerNr)
                                                                    CalcY = CurrentMarkerList.Data2(MarkerNr)
                                                                End If
                                                                If MoveMatrix(Move7, CalcX, CalcY) >= 9999 Then
                                                                    CalcX = CurrentMarkerList.Data1(MarkerNr)
                                                                    CalcY = CurrentMarkerList.Data2(MarkerNr)
                                                                End If
                                                            ElseIf DebugMode Then
                                                                AddLog2(game.Data.UnitObj(CurrentUnit).Name & "!!! RANDOM MARKER(type0)")
                                                            End If
                                                            k = k + 1
                                                            CurrentMoveList.Add(k, 1, Move7, MarkerNr, CalcX, CalcY, 0, False, True)
                                                            MoveMatrixUnitMarker(Move7) = MarkerNr
                                                        ElseIf Move4 = 1 Then
                                                            ' Mode 1: each joining slot independently takes a
                                                            ' random attack candidate, so two slots can receive
                                                            ' the same marker. After the loop, MarkerNr holds
                                                            ' the last pick, and its Data3/Data4 attack target
                                                            ' drives the support step.
                                                            Move8 = Int(Rnd() * (TempMarkerList.Counter + 1))
                                                            MarkerNr = TempMarkerList.Id(Move8)
                                                            CalcX = CurrentMarkerList.Data1(MarkerNr)
                                                            CalcY = CurrentMarkerList.Data2(MarkerNr)
                                                            If DebugMode Then AddLog2(game.Data.UnitObj(CurrentUnit).Name & "!!! SAME TARGET RANDOM DIRECTON MARKER (type1) : " & CurrentMarkerList.Data1(MarkerNr).ToString & "," & CurrentMarkerList.Data2(MarkerNr).ToString & "=>" & CurrentMarkerList.Data3(MarkerNr).ToString & "," & CurrentMarkerList.Data4(MarkerNr).ToString)
                                                            k = k + 1
                                                            CurrentMoveList.Add(k, 1, Move7, MarkerNr, CalcX, CalcY, 0, False, True)
                                                            WithinGroupOverlap = False
                                                            MoveMatrixUnitMarker(Move7) = MarkerNr
                                                            Move3 = -1
                                                        ElseIf Move4 = 2 Then
                                                            ' Mode 2 gives each slot one of three equally likely
                                                            ' targets based on the current unit's areas: 0 is
                                                            ' the AIDefend area center and 1 the AIFallback area
                                                            ' center. Otherwise, or when the chosen area is -1,
                                                            ' it is the marker at slot Move7's own position. If
                                                            ' GetMarkerForCoordinate returns -1, the slot gets
                                                            ' nothing.
                                                            Move8 = Int(Rnd() * 3)
                                                            If Move8 = 0 And game.Data.UnitObj(CurrentUnit).AIDefend > -1 Then
                                                                Move5 = GetMarkerForCoordinate(CurrentUnit, AreaCenter(game.Data.UnitObj(CurrentUnit).AIDefend).x, AreaCenter(game.Data.UnitObj(CurrentUnit).AIDefend).y)
                                                                If Move5 > -1 Then
                                                                    MarkerNr = Move5
                                                                    CalcX = CurrentMarkerList.Data1(MarkerNr)
                                                                    CalcY = CurrentMarkerList.Data2(MarkerNr)
                                                                    If DebugMode Then AddLog2(game.Data.UnitObj(CurrentUnit).Name & "!!! TO DEFEND AREA : " & CurrentMarkerList.Data1(MarkerNr).ToString & "," & CurrentMarkerList.Data2(MarkerNr).ToString & "=>" & CurrentMarkerList.Data3(MarkerNr).ToString & "," & CurrentMarkerList.Data4(MarkerNr).ToString)
                                                                    k = k + 1
                                                                    CurrentMoveList.Add(k, 1, Move7, MarkerNr, CalcX, CalcY, 0, False, True)
                                                                    WithinGroupOverlap = False
                                                                    MoveMatrixUnitMarker(Move7) = MarkerNr
                                                                    Move3 = -1
                                                                End If
                                                            ElseIf Move8 = 1 And game.Data.UnitObj(CurrentUnit).AIFallback > -1 Then
                                                                Move5 = GetMarkerForCoordinate(CurrentUnit, AreaCenter(game.Data.UnitObj(CurrentUnit).AIFallback).x, AreaCenter(game.Data.UnitObj(CurrentUnit).AIFallback).y)
                                                                If Move5 > -1 Then
                                                                    MarkerNr = Move5
                                                                    CalcX = CurrentMarkerList.Data1(MarkerNr)
                                                                    CalcY = CurrentMarkerList.Data2(MarkerNr)
                                                                    If DebugMode Then AddLog2(game.Data.UnitObj(CurrentUnit).Name & "!!! TO FALLBACK AREA : " & CurrentMarkerList.Data1(MarkerNr).ToString & "," & CurrentMarkerList.Data2(MarkerNr).ToString & "=>" & CurrentMarkerList.Data3(MarkerNr).ToString & "," & CurrentMarkerList.Data4(MarkerNr).ToString)
                                                                    k = k + 1
                                                                    CurrentMoveList.Add(k, 1, Move7, MarkerNr, CalcX, CalcY, 0, False, True)
                                                                    WithinGroupOverlap = False
                                                                    MoveMatrixUnitMarker(Move7) = MarkerNr
                                                                    Move3 = -1
                                                                End If
                                                            Else
                                                                Move5 = GetMarkerForCoordinate(CurrentUnit, game.Data.UnitObj(MoveMatrixUnit(Move7)).X, game.Data.UnitObj(MoveMatrixUnit(Move7)).Y)
                                                                If Move5 > -1 Then
                                                                    MarkerNr = Move5
                                                                    CalcX = CurrentMarkerList.Data1(MarkerNr)
                                                                    CalcY = CurrentMarkerList.Data2(MarkerNr)
                                                                    If DebugMode Then AddLog2(game.Data.UnitObj(CurrentUnit).Name & "!!! TO DO-NOT-MOVE : " & CurrentMarkerList.Data1(MarkerNr).ToString & "," & CurrentMarkerList.Data2(MarkerNr).ToString & "=>" & CurrentMarkerList.Data3(MarkerNr).ToString & "," & CurrentMarkerList.Data4(MarkerNr).ToString)
                                                                    k = k + 1
                                                                    CurrentMoveList.Add(k, 1, Move7, MarkerNr, CalcX, CalcY, 0, False, True)
                                                                    WithinGroupOverlap = False
                                                                    MoveMatrixUnitMarker(Move7) = MarkerNr
                                                                    Move3 = -1
                                                                End If
                                                            End If
                                                        ElseIf Move4 = 3 Then
                                                            ' Mode 3 draws from the bottleneck candidates the
                                                            ' same way mode 1 draws from the attack candidates.
                                                            Move8 = Int(Rnd() * (TempMarkerList.Counter + 1))
                                                            MarkerNr = TempMarkerList.Id(Move8)
                                                            CalcX = CurrentMarkerList.Data1(MarkerNr)
                                                            CalcY = CurrentMarkerList.Data2(MarkerNr)
                                                            If DebugMode Then AddLog2(game.Data.UnitObj(CurrentUnit).Name & "!!! RANDOM Bottlenec(type1) : " & CurrentMarkerList.Data1(MarkerNr).ToString & "," & CurrentMarkerList.Data2(MarkerNr).ToString & "=>" & CurrentMarkerList.Data3(MarkerNr).ToString & "," & CurrentMarkerList.Data4(MarkerNr).ToString)
                                                            k = k + 1
                                                            CurrentMoveList.Add(k, 1, Move7, MarkerNr, CalcX, CalcY, 0, False, True)
                                                            WithinGroupOverlap = False
                                                            MoveMatrixUnitMarker(Move7) = MarkerNr
                                                            Move3 = -1
                                                        End If
                                                    End If
                                                Next Move7
                                                ' Mode 1 support step: each artillery (category 2)
                                                ' and air (category 3) slot joins with its drawn
                                                ' percentage, e.g. ArtSupportChance 40 gives each
                                                ' artillery slot about a 40% chance. A joining slot
                                                ' is sent to the marker
                                                ' GetClosestMarkerForCoordinateTarget finds for the
                                                ' last attack marker's target. Coordinates are read
                                                ' from ArtMarkerList for both kinds. The chances are
                                                ' Integers, so a rounded value of 0 skips that kind
                                                ' entirely.
                                                If Move4 = 1 Then
                                                    If ArtSupportChance > 0 Then
                                                        For Move6 = 1 To MoveMatrixCounter
                                                            Move7 = MoveMatrixUnit(Move6)
                                                            If game.Data.UnitObj(Move7).TempCategory = 2 Then
                                                                If CInt(Rnd() * 100) < ArtSupportChance Then
                                                                    Move5 = GetClosestMarkerForCoordinateTarget(Move6, CurrentMarkerList.Data3(MarkerNr), CurrentMarkerList.Data4(MarkerNr))
                                                                    If Move5 > -1 Then
                                                                        CalcX = ArtMarkerList.Data1(Move5)
                                                                        CalcY = ArtMarkerList.Data2(Move5)
                                                                        k = k + 1
                                                                        CurrentMoveList.Add(k, 1, Move6, Move5, CalcX, CalcY, 0, False, True)
                                                                        WithinGroupOverlap = False
                                                                        MoveMatrixUnitMarker(Move6) = Move5
                                                                        Move3 = -1
                                                                        If DebugMode Then AddLog2(game.Data.UnitObj(CurrentUnit).Name & "!!! ARTILLERY SUPPORT ASSIGNED (type1) : " & ArtMarkerList.Data1(Move5).ToString & "," & ArtMarkerList.Data2(Move5).ToString & "=>" & ArtMarkerList.Data3(Move5).ToString & "," & ArtMarkerList.Data4(Move5).ToString)
                                                                    End If
                                                                End If
                                                            End If
                                                        Next
                                                    End If
                                                    If AirSupportChance > 0 Then
                                                        For Move6 = 1 To MoveMatrixCounter
                                                            Move7 = MoveMatrixUnit(Move6)
                                                            If game.Data.UnitObj(Move7).TempCategory = 3 Then
                                                                If CInt(Rnd() * 100) < AirSupportChance Then
                                                                    Move5 = GetClosestMarkerForCoordinateTarget(Move6, CurrentMarkerList.Data3(MarkerNr), CurrentMarkerList.Data4(MarkerNr))
                                                                    If Move5 > -1 Then
                                                                        CalcX = ArtMarkerList.Data1(Move5)
                                                                        CalcY = ArtMarkerList.Data2(Move5)
                                                                        k = k + 1
                                                                        CurrentMoveList.Add(k, 1, Move6, Move5, CalcX, CalcY, 0, False, True)
                                                                        WithinGroupOverlap = False
                                                                        MoveMatrixUnitMarker(Move6) = Move5
                                                                        Move3 = -1
                                                                        If DebugMode Then AddLog2(game.Data.UnitObj(CurrentUnit).Name & "!!! AIR SUPPORT ASSIGNED (type1) : " & ArtMarkerList.Data1(Move5).ToString & "," & ArtMarkerList.Data2(Move5).ToString & "=>" & ArtMarkerList.Data3(Move5).ToString & "," & ArtMarkerList.Data4(Move5).ToString)
                                                                    End If
                                                                End If
                                                            End If
                                                        Next
                                                    End If
                                                End If
                                                Exit For
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                        End If
                    End If
                Next MoveMatrixUnit1
            End If
            ' With FullLog on, the first iteration where each doctrine fired is scored with
            ' logging enabled (second argument True) and written to its own log file. Adding 1000
            ' to the counter marks that doctrine as logged. The ElseIf chain logs at most one
            ' doctrine per iteration.
            If FullLog Then
                If NoHistoryCounter > 0 And NoHistoryCounter < 999 Then
                    LogCounter = -1 'refresh log
                    AddLog("DO NOT MOVE DOCTRINE I")
                    Attacking = GetMoveScore(CurrentMoveList, True, NoHistory)
                    WriteLog("_30_" & GroupName(OpGroup) & "_DoctrineI_" & MoveAndAttackRound.ToString)
                    NoHistoryCounter = NoHistoryCounter + 1000
                ElseIf CenterTargetDoctrineCounter > 0 And CenterTargetDoctrineCounter < 999 Then
                    LogCounter = -1 'refresh log
                    AddLog("CENTER TARGET DOCTRINE II")
                    Attacking = GetMoveScore(CurrentMoveList, True, NoHistory)
                    WriteLog("_30_" & GroupName(OpGroup) & "_DoctrineII_" & MoveAndAttackRound.ToString)
                    CenterTargetDoctrineCounter = CenterTargetDoctrineCounter + 1000
                ElseIf ClosestTargetDoctrineCounter > 0 And ClosestTargetDoctrineCounter < 999 Then
                    LogCounter = -1 'refresh log
                    AddLog("CLOSEST TARGET DOCTRINE III")
                    Attacking = GetMoveScore(CurrentMoveList, True, NoHistory)
                    WriteLog("_30_" & GroupName(OpGroup) & "_DoctrineIII_" & MoveAndAttackRound.ToString)
                    ClosestTargetDoctrineCounter = ClosestTargetDoctrineCounter + 1000
                ElseIf DefendAreaDoctrineCounter > 0 And DefendAreaDoctrineCounter < 999 Then
                    LogCounter = -1 'refresh log
                    AddLog("DEFEND_AREA_DOCTRINE IV")
                    Attacking = GetMoveScore(CurrentMoveList, True, NoHistory)
                    WriteLog("_30_" & GroupName(OpGroup) & "_DoctrineIV_" & MoveAndAttackRound.ToString)
                    DefendAreaDoctrineCounter = DefendAreaDoctrineCounter + 1000
                Else
                    Attacking = GetMoveScore(CurrentMoveList, False, NoHistory)
                End If
            Else
                Attacking = GetMoveScore(CurrentMoveList, False, NoHistory)
            End If
            If DebugMode Then AddLog2(Str(Move1) & ") CurrentScore = " & Str(Attacking) & ", BestScore=" & Str(BestMovePercentage))
            ' A score equal to the current best is not recorded at all. Otherwise the plan is
            ' stored at HistoryMoveCounter, and its score is added to HistoryScoreList with that
            ' counter as Id. The list is then re-sorted before the next Step4 walk reads it.
            If Attacking <> BestMovePercentage Then 'If BestMovePercentage = Attacking then we accellerate history filling
                HistoryMove(HistoryMoveCounter) = CurrentMoveList
                HistoryScoreList.Add(HistoryMoveCounter, Attacking, 0, 0, 0, 0, 0, False, False)
                HistoryScoreList.Sort()
                HistoryMoveCounter += 1
                ' Once Counter exceeds 450, one entry is dropped. Rnd * Counter * 0.5 is rounded
                ' to an index, e.g. 0 to about 226 for Counter 451, and the Id found there is
                ' passed to Remove. The plan stays in HistoryMove but can no longer be reached
                ' through the score list.
                If HistoryScoreList.Counter > 450 Then 'If the list is large, we remove a random entry in the bottom 50% of the list
                    HistoryScoreList.Remove(HistoryScoreList.Id(Rnd() * HistoryScoreList.Counter * 0.5))
                End If
                ' A strictly higher score, or the first recorded plan, becomes BestMove. This
                ' candidate's markers are snapshotted into TempMoveMatrixUnitMarker so the
                ' systematic passes can restore them. BestMove refers to the list object also
                ' stored in HistoryMove; later iterations leave it as is because each one creates
                ' a new CurrentMoveList.
                If Attacking > BestMovePercentage Or IsNothing(BestMove) Then
                    For MoveMatrixUnit1 = 1 To MoveMatrixCounter
                        TempMoveMatrixUnitMarker(MoveMatrixUnit1) = MoveMatrixUnitMarker(MoveMatrixUnit1)
                    Next
                    BestMove = CurrentMoveList
                    BestMovePercentage = Attacking
                    If DebugMode Then AddLog2("NEW BEST SCORE = " & Str(Attacking))
                Else
                    If DebugMode Then AddLog2("OLD BEST SCORE = " & Str(BestMovePercentage))
                End If
            End If
        End While

        ' The systematic pass tries, for each non-strategic slot, every eligible marker of its
        ' category list on top of the best plan. It keeps any strict improvement at once, so later
        ' slots build on earlier gains. CurrentDifficultyLevel is 0.9 for ProdBonus 100 to 249 and
        ' 0 from 250. At 0.9, about 10% of markers are tried at random, plus every marker with Id
        ' below 9999.
        If game.Data.RegimeObj(game.Data.Turn).ProdBonus >= 100 And MoveMatrixCounter > 3 Then 'SYSTEMATIC CORTEX
            Dim AddedMarker(1) As Boolean
            Dim CurrentDifficultyLevel As Single
            CurrentDifficultyLevel = 1.1
            If game.Data.RegimeObj(game.Data.Turn).ProdBonus >= 100 Then CurrentDifficultyLevel = 0.9
            If game.Data.RegimeObj(game.Data.Turn).ProdBonus >= 250 Then CurrentDifficultyLevel = 0
            AddLog2("START SYSTEMATICAL CORTEX")
            ' AddedMarker is resized to each list's Counter only after AddExtraMarkers has run, so
            ' the per-marker flags cover the lists as they stand from this point.
            AddExtraMarkers()
            For MoveMatrixUnit1 = 1 To MoveMatrixCounter
                Move2 = BestMove.FindNr(-1, MoveMatrixUnit1, -1, -1, -1, -1)
                CurrentUnit = MoveMatrixUnit(MoveMatrixUnit1)
                If CurrentUnit > -1 And CurrentDifficultyLevel < 1 Then
                    If game.Data.UnitObj(CurrentUnit).TempStrategic = False Then
                        If game.Data.UnitObj(CurrentUnit).TempCategory = 1 Then CurrentMarkerList = MarkerList
                        If game.Data.UnitObj(CurrentUnit).TempCategory = 2 Then CurrentMarkerList = ArtMarkerList
                        If game.Data.UnitObj(CurrentUnit).TempCategory = 5 Then CurrentMarkerList = ArtMarkerList
                        If game.Data.UnitObj(CurrentUnit).TempCategory = 3 Then CurrentMarkerList = AirMarkerList
                        If game.Data.UnitObj(CurrentUnit).TempCategory = 4 Then
                            If EngineerMarkerList.Counter > -1 Then
                                CurrentMarkerList = EngineerMarkerList
                            Else
                                CurrentMarkerList = MarkerList
                            End If
                        End If
                        ReDim AddedMarker(CurrentMarkerList.Counter)
                        For Move1 = CurrentMarkerList.Counter To 0 Step -1
                            AddedMarker(Move1) = True
                            ' Markers are filtered from the last index down. A marker with an
                            ' attack target (Data3 above -1) must fit the move plus the attack
                            ' step within the unit's lowest AP. Example: MoveMatrix 12 plus a
                            ' previewed attack cost of 8 against GetLowestAp 18 gives 20, so it is
                            ' rejected. A marker without a target only needs its MoveMatrix value
                            ' within that AP.
                            If Rnd() > CurrentDifficultyLevel Or CurrentMarkerList.Id(Move1) < 9999 Then
                                If CurrentMarkerList.Data3(Move1) > -1 Then 'PATHFINDING
                                    Move3 = game.HandyFunctionsObj.MoveApCostPreview(CurrentUnit, CurrentMarkerList.Data1(Move1), CurrentMarkerList.Data2(Move1), CurrentMarkerList.Data1(Move1), CurrentMarkerList.Data2(Move1), 0, CurrentMarkerList.Data3(Move1), CurrentMarkerList.Data4(Move1), 0, True, False, False, False, False, False, False, False, -1, 0, 0, False, 0, -1, False, 0).x
                                    If Move3 + MoveMatrix(MoveMatrixUnit1, CurrentMarkerList.Data1(Move1), CurrentMarkerList.Data2(Move1)) > game.HandyFunctionsObj.GetLowestAp(CurrentUnit, False) Then
                                        AddedMarker(Move1) = False
                                    End If
                                Else
                                    If MoveMatrix(MoveMatrixUnit1, CurrentMarkerList.Data1(Move1), CurrentMarkerList.Data2(Move1)) > game.HandyFunctionsObj.GetLowestAp(CurrentUnit, False) Then
                                        AddedMarker(Move1) = False
                                    End If
                                End If
                            Else
                                AddedMarker(Move1) = False
                            End If
                        Next
                        ' Each surviving marker is tried on a fresh entry-by-entry copy of
                        ' BestMove, so a rejected trial leaves BestMove untouched. The working
                        ' markers are reset to the best snapshot, and only this slot's marker
                        ' changes.
                        For SysMarker = 0 To CurrentMarkerList.Counter
                            If AddedMarker(SysMarker) = True Then
                                CurrentMoveList = New SimpleList
                                For Move4 = 0 To BestMove.Counter
                                    CurrentMoveList.Add(BestMove.Id(Move4), BestMove.Weight(Move4), BestMove.Data1(Move4), BestMove.Data2(Move4), BestMove.Data3(Move4), BestMove.Data4(Move4), BestMove.Data5(Move4), False, True)
                                Next Move4
                                For Move4 = 1 To MoveMatrixCounter
                                    MoveMatrixUnitMarker(Move4) = TempMoveMatrixUnitMarker(Move4)
                                Next Move4
                                MoveMatrixUnitMarker(MoveMatrixUnit1) = SysMarker
                                ' If the plan already has an entry for the slot, it is rewritten
                                ' in place, keeping its Id and fifth value. Otherwise a new entry
                                ' is appended.
                                Move2 = CurrentMoveList.FindNr(-1, MoveMatrixUnit1, -1, -1, -1, -1)
                                If Move2 > -1 Then
                                    CurrentMoveList.Weight(Move2) = 1
                                    CurrentMoveList.Data1(Move2) = MoveMatrixUnit1
                                    CurrentMoveList.Data2(Move2) = SysMarker
                                    CurrentMoveList.Data3(Move2) = CurrentMarkerList.Data1(SysMarker)
                                    CurrentMoveList.Data4(Move2) = CurrentMarkerList.Data2(SysMarker)
                                Else
                                    k = k + 1
                                    CurrentMoveList.Add(k, 1, MoveMatrixUnit1, SysMarker, CurrentMarkerList.Data1(SysMarker), CurrentMarkerList.Data2(SysMarker), 0, False, True)
                                End If
                                ' Only a strictly higher score replaces BestMove. The snapshot is
                                ' refreshed first, so the next trial restores the improved
                                ' markers.
                                Attacking = GetMoveScore(CurrentMoveList, False, NoHistory)
                                If Attacking > BestMovePercentage Then
                                    For Move4 = 1 To MoveMatrixCounter
                                        TempMoveMatrixUnitMarker(Move4) = MoveMatrixUnitMarker(Move4)
                                    Next Move4
                                    AddLog2(Str(SysMarker) & ") New sys Bestscore=" & Str(BestMovePercentage) & ", CurrentScore = " & Str(Attacking))
                                    BestMove = CurrentMoveList
                                    BestMovePercentage = Attacking
                                End If

                                ' Progress reports the slot position and is refreshed on every
                                ' STRATEGY_MOVEDIVIDER-th marker index.
                                If SysMarker Mod STRATEGY_MOVEDIVIDER = 0 Then
                                    game.EditObj.AIProgressMax = MoveMatrixCounter
                                    game.EditObj.AIProgressNow = MoveMatrixUnit1
                                    game.EditObj.TempAIString = "Systematical finetuning. Round " & Str(MoveMatrixUnit1) & "/" & Str(MoveMatrixCounter)
                                End If
                            End If
                        Next

                    End If
                End If
            Next MoveMatrixUnit1

            If 1 = 1 Then 'SYSTEMATIC ATTACK PERMUTATIONS
                AddLog2("START SYSTEMATICAL ATTACK PERMUTATIONS")
                ' In the attack permutation pass over MarkerList, ReDim without Preserve clears
                ' AddedMarker, which now marks markers whose attack target was already scanned for
                ' a category-1 slot. Each group of markers sharing Data3/Data4 is handled once.
                ' Example: markers 4, 7 and 9 aimed at the same hex are handled when MarkerNr is 4
                ' and skipped at 7 and 9.
                ReDim AddedMarker(MarkerList.Counter)
                Dim CompletedSysArea(MoveMatrixCounter) As Boolean

                Dim ArtCounter As Integer

                For MarkerNr = 0 To MarkerList.Counter
                    ArtCounter = 0
                    If AddedMarker(MarkerNr) = False Then
                        CurrentMoveList = New SimpleList
                        For Move4 = 0 To BestMove.Counter
                            CurrentMoveList.Add(BestMove.Id(Move4), BestMove.Weight(Move4), BestMove.Data1(Move4), BestMove.Data2(Move4), BestMove.Data3(Move4), BestMove.Data4(Move4), BestMove.Data5(Move4), False, True)
                        Next Move4

                        For Move4 = 1 To MoveMatrixCounter
                            MoveMatrixUnitMarker(Move4) = TempMoveMatrixUnitMarker(Move4)
                        Next Move4

                        ReDim CompletedSysArea(MoveMatrixCounter)
                        ' Only markers with weight 1 start a permutation. Each category-1 slot is
                        ' sent to the cheapest marker sharing this target whose move cost plus
                        ' previewed attack cost fits its lowest AP. Artillery, air and other slots
                        ' keep their best-plan markers. CompletedSysArea is cleared per marker, so
                        ' each slot is assigned at most once per target.
                        If MarkerList.Weight(MarkerNr) = 1 And AddedMarker(MarkerNr) = False Then
                            For MoveMatrixUnit1 = 1 To MoveMatrixCounter
                                If CompletedSysArea(MoveMatrixUnit1) = False Then
                                    'Permutate all combinations of attackmarkers, but keep the artillery and air in place. Leave defendmarker in place

                                    CurrentUnit = MoveMatrixUnit(MoveMatrixUnit1)
                                    If game.Data.UnitObj(CurrentUnit).TempCategory = 1 Then
                                        Move3 = 9999
                                        Move4 = -1
                                        For Move2 = 0 To MarkerList.Counter
                                            If MarkerList.Data3(MarkerNr) = MarkerList.Data3(Move2) And MarkerList.Data4(MarkerNr) = MarkerList.Data4(Move2) Then
                                                AddedMarker(Move2) = True
                                                ' The first check, on MoveMatrix alone, skips the
                                                ' attack preview for markers the slot cannot reach.
                                                ' The second adds the previewed attack cost, and the
                                                ' cheapest total wins. Example: totals of 14 and 11
                                                ' against an AP of 16 select the marker costing 11.
                                                If MoveMatrix(MoveMatrixUnit1, MarkerList.Data1(Move2), MarkerList.Data2(Move2)) <= game.HandyFunctionsObj.GetLowestAp(CurrentUnit, False) Then
                                                    Move5 = game.HandyFunctionsObj.MoveApCostPreview(CurrentUnit, MarkerList.Data1(Move2), MarkerList.Data2(Move2), MarkerList.Data1(Move2), MarkerList.Data2(Move2), 0, MarkerList.Data3(Move2), MarkerList.Data4(Move2), 0, True, False, False, False, False, False, False, False, -1, 0, 0, False, 0, -1, False, 0).x
                                                    If MoveMatrix(MoveMatrixUnit1, MarkerList.Data1(Move2), MarkerList.Data2(Move2)) + Move5 <= game.HandyFunctionsObj.GetLowestAp(CurrentUnit, False) Then
                                                        If Move5 + MoveMatrix(MoveMatrixUnit1, MarkerList.Data1(Move2), MarkerList.Data2(Move2)) < Move3 Then
                                                            Move3 = MoveMatrix(MoveMatrixUnit1, MarkerList.Data1(Move2), MarkerList.Data2(Move2)) + Move5
                                                            Move4 = Move2
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        Next
                                        If Move4 > -1 Then
                                            Move2 = Move4
                                            ' The entry index comes from BestMove but is applied
                                            ' to CurrentMoveList. Both hold the same entries in
                                            ' the same order, because CurrentMoveList was copied
                                            ' from BestMove just above and new entries are only
                                            ' appended.
                                            Move5 = BestMove.FindNr(-1, MoveMatrixUnit1, -1, -1, -1, -1)
                                            CompletedSysArea(MoveMatrixUnit1) = True
                                            CurrentUnit = MoveMatrixUnit(MoveMatrixUnit1)
                                            ArtCounter = ArtCounter + 1
                                            If Move5 > -1 Then
                                                CurrentMoveList.Weight(Move5) = 1
                                                CurrentMoveList.Data1(Move5) = MoveMatrixUnit1
                                                CurrentMoveList.Data2(Move5) = Move2
                                                CurrentMoveList.Data3(Move5) = MarkerList.Data1(Move2)
                                                CurrentMoveList.Data4(Move5) = MarkerList.Data2(Move2)
                                            Else
                                                k = k + 1
                                                CurrentMoveList.Add(k, 1, MoveMatrixUnit1, Move2, MarkerList.Data1(Move2), MarkerList.Data2(Move2), 0, False, True)
                                            End If

                                            MoveMatrixUnitMarker(MoveMatrixUnit1) = Move2
                                        End If

                                    End If
                                End If
                            Next
                        End If
                        ' ArtCounter counts the slots reassigned for this target. With none, the
                        ' copy equals BestMove and is not scored. Progress shows the marker index
                        ' against MarkerList.Counter.
                        If ArtCounter > 0 Then
                            Attacking = GetMoveScore(CurrentMoveList, False, NoHistory)

                            If Attacking > BestMovePercentage Then
                                For MoveMatrixUnit1 = 1 To MoveMatrixCounter
                                    TempMoveMatrixUnitMarker(MoveMatrixUnit1) = MoveMatrixUnitMarker(MoveMatrixUnit1)
                                Next
                                AddLog2(Str(SysMarker) & ") Attack permutations Bestscore=" & Str(BestMovePercentage) & ", CurrentScore = " & Str(Attacking))
                                BestMove = CurrentMoveList
                                BestMovePercentage = Attacking
                            End If
                            game.EditObj.AIProgressMax = MarkerList.Counter
                            game.EditObj.AIProgressNow = MarkerNr
                            game.EditObj.TempAIString = "Systematical attack permutations."
                        End If
                    End If
                Next
                ' Leaves MoveMatrixUnitMarker holding the best plan's snapshot once the systematic
                ' passes have finished trying other markers.
                If IsNothing(BestMove) = False Then
                    For MoveMatrixUnit1 = 1 To MoveMatrixCounter
                        MoveMatrixUnitMarker(MoveMatrixUnit1) = TempMoveMatrixUnitMarker(MoveMatrixUnit1)
                    Next
                End If
            End If
        End If

        ' The scoring log collected in LogTxt2 during this call is copied into LogTxt and written
        ' as one file named after the group and round. Both counters are then reset to -1, so the
        ' next write starts empty.
        If LogCounter2 > -1 Then
            ReDim LogTxt(LogCounter2)
            LogCounter = LogCounter2
            For MoveMatrixUnit1 = 0 To LogCounter2
                LogTxt(MoveMatrixUnit1) = LogTxt2(MoveMatrixUnit1)
            Next MoveMatrixUnit1
            WriteLog("FullAILog_1_30_" & GroupName(OpGroup) & "_40_scoring_round" & MoveAndAttackRound.ToString)
            LogCounter = -1
            LogCounter2 = -1
        End If

    End Sub

End Class
