' Prepares one AI turn for the regime whose turn it is. InitAI runs a fixed sequence of stages:
' set-up, combat matrix, areas, groups, strategy search, supply, implementation, HQ changes,
' transfers and air intercept. With FullLog on, it writes a numbered log after each stage and then
' copies the per-group results into the regime object. The stages share the partial class's
' fields: map-sized matrices, GroupCounter and the group arrays, BestStrategy, OpGroup and the log
' counters. The supply-matrix methods all read their results out of game.EditObj.TempValue(0) and
' TempCameFrom(0) straight after each MakeMovePrediction2 call. MakeCombatMatrix builds a cached
' table of modifiers for each pair of SF-types.
Imports System.Math

Partial Public Class NewAIClass

    ''' <summary>
    ''' Entry point for the AI turn. Every path out of it sets game.AIRunning back to False,
    ''' including the early exits that skip the whole pipeline. The stages after InitialCalculations
    ''' depend on the arrays and settings it sets up, so the order of the calls matters.
    ''' </summary>
    Sub InitAI()
        FullLog = True
        ScreenyLog = False
        If game.Data.DontShowAIMove = False Then
            ScreenyLog = False ' This value is used to decides if screenshots will be taken of various AI calculations....Should be false by default....Only use during AI - development....
        End If
        game.EditObj.TempAIString = "Preparing AI Initialization"
        game.EditObj.AIProgressNow = 0
        game.EditObj.AIProgressMax = 100
        ' Each stage adds log lines and then gets an optional WriteLog named with a numbered
        ' prefix. LogCounter goes back to -1 before the next stage begins.
        LogCounter = -1
        LogCounter2 = -1
        ' Regime gate, using LastRegime. If the same regime runs again, LastRegime is cleared and
        ' the checks below are skipped. Otherwise the AI does not run when the current regime's
        ' UberRegime is the last regime that ran. It also does not run when both regimes share the
        ' same non-negative UberRegime. For example, with LastRegime 3 and Turn 5, where regime 5
        ' has UberRegime 3, it exits. On these exits LastRegime is left unchanged.
        If LastRegime = game.Data.Turn Then
            LastRegime = -1
        ElseIf LastRegime > -1 And game.Data.RegimeObj(game.Data.Turn).UberRegime = LastRegime Then
            game.AIRunning = False
            Exit Sub
        End If
        If LastRegime > -1 AndAlso (game.Data.RegimeObj(game.Data.Turn).UberRegime > -1 And game.Data.RegimeObj(game.Data.Turn).UberRegime = game.Data.RegimeObj(LastRegime).UberRegime) Then
            game.AIRunning = False
            Exit Sub
        End If
        ' Recorded only once the gate is passed, so a skipped regime never becomes LastRegime.
        LastRegime = game.Data.Turn
        InitialCalculations(FullLog)
        If FullLog Then WriteLog("01_InitialCalculations")
        LogCounter = -1
        MakeCombatMatrix(FullLog)
        If FullLog Then WriteLog("02_MakeCombatMatrix")
        LogCounter = -1
        MakeTempMovementTypes(FullLog)
        If FullLog Then WriteLog("03_MakeTempMovementTypes")
        LogCounter = -1
        MakeTempCategories(FullLog)
        If FullLog Then WriteLog("04_MakeTempCategories")
        LogCounter = -1
        MakeAreaMatrix(FullLog) 'Here we make Area matrix
        If FullLog Then WriteLog("05_MakeAreaMatrix")
        LogCounter = -1
        ResetExtraAreaMemory(FullLog)
        If FullLog Then WriteLog("06_ResetExtraAreaMemory")
        LogCounter = -1
        MakeDistanceEnemyToArea(FullLog)
        If FullLog Then WriteLog("07_MakeDistanceEnemyToArea")
        LogCounter = -1
        MakeGroups(FullLog)
        If FullLog Then WriteLog("08_MakeGroups")
        LogCounter = -1
        ' With no groups there is nothing to plan, so events, assessment and the strategy search
        ' are all skipped.
        If GroupCounter < 0 Then
            game.AIRunning = False
            Exit Sub
        End If
        game.EventRelatedObj.DoCheckEvents(6)
        MakeCorpsAndAreaAssesment(FullLog)
        If FullLog Then WriteLog("09_MakeCorpsAndAreaAssesment")
        LogCounter = -1
        ' FindBestStrategy fills BestStrategy. The chosen strategy is then scored again with
        ' CurrentAreaGroup set to 1, so that its score details go into log 10.
        FindBestStrategy(FullLog, False) '... creates an array 'BestStrategy'
        CurrentAreaGroup = 1
        LogCounter = -1
        GetStrategyScore(BestStrategy, True, 1)
        If FullLog Then WriteLog("10_FindBestStrategy_04_the_best_strategy_score")
        LogCounter = -1
        StrategyLog()
        If FullLog Then WriteLogBestStrategy("10_FindBestStrategy_05_the_best_strategy_moves")
        LogCounter = -1
        game.EditObj.TempAIString = "Make Supply Matrix"
        game.EditObj.AIProgressNow = 0
        game.EditObj.AIProgressMax = 100
        ' The supply matrix is computed here with logging on, after the strategy has been chosen.
        ' It is computed again further down with logging off, once transfers and air intercept
        ' have been set.
        MakeSupplyMatrix(FullLog, False)
        If FullLog Then WriteLog("11_MakeSupplyMatrix")
        LogCounter = -1
        game.EditObj.TempAIString = "Implement Best Strategy"
        game.EditObj.AIProgressNow = 0
        game.EditObj.AIProgressMax = 100
        ImplementBestStrategy(FullLog) 'transfers results of BestStrategy array to the group-tree
        If FullLog Then WriteLog("12_ImplementBestStrategy")
        LogCounter = -1
        game.EditObj.TempAIString = "Re-order Groups"
        game.EditObj.AIProgressNow = 0
        game.EditObj.AIProgressMax = 100
        ReOrderGroups(FullLog)
        If FullLog Then WriteLog("13_ReOrderGroups")
        LogCounter = -1
        game.EditObj.TempAIString = "Changing HQs"
        game.EditObj.AIProgressNow = 0
        game.EditObj.AIProgressMax = 100
        ChangingHQs(FullLog)
        If FullLog Then WriteLog("14_ChangingHQs")
        LogCounter = -1
        game.EditObj.TempAIString = "Init Strategic Transfers"
        game.EditObj.AIProgressNow = 0
        game.EditObj.AIProgressMax = 100
        InitStrategicTransfers(FullLog)
        If FullLog Then WriteLog("15_InitStrategicTransfers")
        LogCounter = -1
        InitSetAirIntercept(FullLog)
        If FullLog Then WriteLog("16_InitSetAirIntercept")
        LogCounter = -1
        MakeSupplyMatrix(False, False)
        Dim ai As Integer
        ' Builds a readable plan summary for each unit of the current regime that belongs to an AI
        ' group: its group name, the fallback, defend, attack and follow-up areas, and its attack
        ' style.
        For ai = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(ai).Regime = game.Data.Turn And game.Data.UnitObj(ai).AIGroup > -1 Then
                game.Data.UnitObj(ai).TempAIString = GroupName(game.Data.UnitObj(ai).AIGroup) & vbCrLf & "... Fallback = " & GetAreaName(game.Data.UnitObj(ai).AIFallback, True) & vbCrLf & ", Defend = " & GetAreaName(game.Data.UnitObj(ai).AIDefend, True) & vbCrLf & ", Attack= " & GetAreaName(game.Data.UnitObj(ai).AIAttack, True) & vbCrLf & ", Followup = " & GetAreaName(game.Data.UnitObj(ai).AIFollowup, True) & vbCrLf & ", Stance = " & Str(game.Data.UnitObj(ai).AIAttackStyle)
            End If
        Next
        Dim i, i2 As Integer
        ' ReDim without Preserve resets every regime AI group array to indices 0..GroupCounter.
        ' Anything stored from an earlier turn is replaced by this turn's group data.
        i2 = GroupCounter
        game.Data.RegimeObj(game.Data.Turn).AIGroupCounter = i2
        ReDim game.Data.RegimeObj(game.Data.Turn).AIGroupType(i2)
        ReDim game.Data.RegimeObj(game.Data.Turn).AIGroupName(i2)
        ReDim game.Data.RegimeObj(game.Data.Turn).AIGroupHis(i2)
        ReDim game.Data.RegimeObj(game.Data.Turn).AIGroupLastAttack(i2)
        ReDim game.Data.RegimeObj(game.Data.Turn).AIGroupLastDefend(i2)
        ReDim game.Data.RegimeObj(game.Data.Turn).AIGroupLastFollowUp(i2)
        ReDim game.Data.RegimeObj(game.Data.Turn).AIGroupLastFallBack(i2)
        ReDim game.Data.RegimeObj(game.Data.Turn).AICorpsTopGroup(i2)
        For i = 0 To GroupCounter
            game.Data.RegimeObj(game.Data.Turn).AIGroupType(i) = GroupType(i)
            game.Data.RegimeObj(game.Data.Turn).AIGroupName(i) = GroupName(i)
            game.Data.RegimeObj(game.Data.Turn).AIGroupHis(i) = GroupHis(i)
            game.Data.RegimeObj(game.Data.Turn).AIGroupLastAttack(i) = GroupAttack(i)
            game.Data.RegimeObj(game.Data.Turn).AIGroupLastDefend(i) = GroupDefend(i)
            game.Data.RegimeObj(game.Data.Turn).AIGroupLastFollowUp(i) = GroupFollowUp(i)
            game.Data.RegimeObj(game.Data.Turn).AIGroupLastFallBack(i) = GroupFallBack(i)
            game.Data.RegimeObj(game.Data.Turn).AICorpsTopGroup(i) = CorpsTopGroup(i)
        Next
        game.EditObj.TempAIString = "Preparing AI execution"
        game.EditObj.AIProgressNow = 0
        game.EditObj.AIProgressMax = 100
        WriteLog()
        game.AIRunning = False
    End Sub

    ''' <summary>
    ''' Writes BestStrategy to the log. Each entry's Id encodes its kind. Below 99000 it is a group
    ''' index with five area steps in Data1 to Data5. From 99000 to 198999 it is a stance entry for
    ''' group Id-99000, so Id 99004 is group 4. From 199000 upwards it is an air-force entry whose
    ''' Data1 is a target group, and entries with -1 are not logged.
    ''' </summary>
    Sub StrategyLog()
        Dim ai As Integer
        Dim ai2 As Integer
        AddLog("BEST STRATEGY")
        If Not IsNothing(BestStrategy) Then
            For ai = 0 To BestStrategy.Counter
                If BestStrategy.Id(ai) < 99000 Then
                    ai2 = BestStrategy.Id(ai)
                    AddLog(GroupName(ai2) & ", STEP1=" & GetAreaName(BestStrategy.Data1(ai), True) & ", STEP2=" & GetAreaName(BestStrategy.Data2(ai), True) & ", STEP3=" & GetAreaName(BestStrategy.Data3(ai), True) & ", STEP4=" & GetAreaName(BestStrategy.Data4(ai), True) & ", STEP5=" & GetAreaName(BestStrategy.Data5(ai), True))
                ElseIf BestStrategy.Id(ai) < 199000 Then
                    ai2 = BestStrategy.Id(ai) - 99000
                    AddLog(GroupName(ai2) & ", STANCE=" & Str(BestStrategy.Data1(ai)))
                Else
                    ai2 = BestStrategy.Id(ai) - 199000
                    If BestStrategy.Data1(ai) > -1 Then AddLog(GroupName(ai2) & ", AIRFORCE TOO=" & GroupName(BestStrategy.Data1(ai)))
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Allocates the map-sized working arrays, snapshots unit positions, caches unit power and sets
    ''' difficulty and attack thresholds. Later stages read these.
    ''' </summary>
    Sub InitialCalculations(ByVal tlog As Boolean)
        If tlog Then AddLog("INITIALCALCULATIONS()")
        ' Collect garbage first, since the ReDims below replace several large three-dimensional
        ' arrays.
        GC.Collect()

        ' Each bound is inclusive, so the arrays cover coordinates 0..MapWidth and 0..MapHeight.
        ' The first dimension runs over 91 slots, 0..90.
        ReDim EnemyMatrix(90, game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim EnemyMatrixCameFrom(90, game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)

        ReDim tArea(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)

        ReDim MoveMatrix(90, game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim MoveMatrixCameFrom(90, game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)

        ReDim TempOwner(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim TempCounterOwner(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)

        Dim ai As Integer
        ' For every unit, the final target is cleared to -1 and the current position is saved in
        ' OldX and OldY.
        For ai = 0 To game.Data.UnitCounter
            game.Data.UnitObj(ai).FinalX = -1
            game.Data.UnitObj(ai).FinalY = -1
            game.Data.UnitObj(ai).OldX = game.Data.UnitObj(ai).X 'save current position
            game.Data.UnitObj(ai).OldY = game.Data.UnitObj(ai).Y
        Next
        If tlog Then AddLog("")

        If tlog Then AddLog("SET UNIT VALUES")
        For ai = 0 To game.Data.UnitCounter
            ' Only units that are on the map (X > -1) and have PreDef -1 get a cached
            ' TempUnitPower and TempCombatImprovePercent. Other units keep whatever values they
            ' had before.
            If game.Data.UnitObj(ai).X > -1 And game.Data.UnitObj(ai).PreDef = -1 Then
                game.Data.UnitObj(ai).TempUnitPower = GetUnitPower(ai, False, -1, -1, -1, -1, False, 5, False, False, False)
                game.Data.UnitObj(ai).TempCombatImprovePercent = game.HandyFunctionsObj.GetCombatImprovePercent(ai)
                If tlog Then AddLog(Trim(Str(ai)) & ": " & game.Data.UnitObj(ai).Name & ", TempUnitPower = " & Trim(Str(game.Data.UnitObj(ai).TempUnitPower)) & ", CombatImprovePercent = " & Trim(Str(game.Data.UnitObj(ai).TempCombatImprovePercent)))
            End If
        Next

        ReDim AreaMatrixNarrow(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim AreaMatrixWide(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)

        ' The regime's ProdBonus sets the search effort. At 250 or more it is 6800 strategy moves
        ' and 500 tactical moves. From 100 to 249 it is 4000 and 350, and below 100 it is 2000 and
        ' 200. For example, ProdBonus 150 gives 4000 and 350.
        If game.Data.RegimeObj(game.Data.Turn).ProdBonus >= 250 Then
            DIFFICULTY_LEVEL_STRATEGY_MOVES = 6800
            DIFFICULTY_LEVEL_MOVES_FOR_BEST_MOVE = 500
        ElseIf game.Data.RegimeObj(game.Data.Turn).ProdBonus >= 100 Then
            DIFFICULTY_LEVEL_STRATEGY_MOVES = 4000
            DIFFICULTY_LEVEL_MOVES_FOR_BEST_MOVE = 350
        Else
            DIFFICULTY_LEVEL_STRATEGY_MOVES = 2000
            DIFFICULTY_LEVEL_MOVES_FOR_BEST_MOVE = 200
        End If
        If tlog Then AddLog("")
        If tlog Then AddLog("SET DIFFICULTY SETTING")
        If tlog Then AddLog("Prod Bonus for regime was set to " & Trim(Str(game.Data.RegimeObj(game.Data.Turn).ProdBonus)))
        If tlog Then AddLog("Strategy Moves = " & Trim(Str(DIFFICULTY_LEVEL_STRATEGY_MOVES)))
        If tlog Then AddLog("Tactical Moves = " & Trim(Str(DIFFICULTY_LEVEL_MOVES_FOR_BEST_MOVE)))

        If tlog Then AddLog("")
        If tlog Then AddLog("SET ATTACK_MINIMUM_ACTUAL_ATTACK")
        ' RuleVar(358) gives the minimum attack threshold. When it is zero or negative, 62 is used
        ' instead.
        If game.Data.RuleVar(358) <= 0 Then
            ATTACK_MINIMUM_ACTUAL_ATTACK = 62
        Else
            ATTACK_MINIMUM_ACTUAL_ATTACK = game.Data.RuleVar(358)
        End If
        If tlog Then AddLog("set to: " & Trim(Str(ATTACK_MINIMUM_ACTUAL_ATTACK)))
        ' The regime's AIConservative setting scales the threshold only when RuleVar(813) is 0 or
        ' 2. For example, 62 with an AIConservative of 2 becomes 124.
        If game.Data.RuleVar(813) = 0 Or game.Data.RuleVar(813) = 2 Then
            ATTACK_MINIMUM_ACTUAL_ATTACK *= game.Data.RegimeObj(game.Data.Turn).AIConservative
            If tlog Then AddLog("after modification with AIConservative setting: " & Trim(Str(ATTACK_MINIMUM_ACTUAL_ATTACK)))
        End If
    End Sub

    ''' <summary>
    ''' Builds two supply-distance grids that start from the HQ of OpGroup, with their came-from
    ''' grids. The Real and Prognosis passes use the same MakeMovePrediction2 call, differing only
    ''' in two boolean flags.
    ''' </summary>
    Sub MakeOpHQSupplyMatrix(ByVal tlog As Boolean)  '... for the group OpGroup 
        ReDim SupplyMatrixOpHQPrognosis(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim SupplyMatrixOpHQReal(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)

        ReDim SupplyMatrixOpHQPrognosisCameFrom(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim SupplyMatrixOpHQRealCameFrom(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)

        Dim ai, ai2, ai3 As Integer
        ai3 = GetGroupHQ(OpGroup)
        If ai3 > -1 Then
            If tlog Then AddLog("MakeOPHQSupplyMatrix for " & game.Data.UnitObj(ai3).Name)
        Else
            If tlog Then AddLog("MakeOPHQSupplyMatrix. But not HQ unit found.")
        End If
        If tlog Then AddLog("")

        ' Every cell is set to 9999 (not reached) before the HQ check. If there is no HQ, both
        ' grids stay at 9999 and the came-from grids are left as freshly allocated arrays.
        For ai = 0 To game.Data.MapObj(0).MapWidth
            For ai2 = 0 To game.Data.MapObj(0).MapHeight
                SupplyMatrixOpHQReal(ai, ai2) = 9999
                SupplyMatrixOpHQPrognosis(ai, ai2) = 9999
            Next
        Next

        If ai3 = -1 Then Exit Sub

        ' The result is copied out straight away. Both passes are read from the same TempValue(0)
        ' and TempCameFrom(0) slots, so each copy must happen before the next call.
        game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, game.Data.RuleVar(99), 99, game.Data.RuleVar(3), game.Data.UnitObj(ai3).X, game.Data.UnitObj(ai3).Y, 0, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1, 0, 0, False, 0, -1)
        For ai = 0 To game.Data.MapObj(0).MapWidth
            For ai2 = 0 To game.Data.MapObj(0).MapHeight
                SupplyMatrixOpHQReal(ai, ai2) = game.EditObj.TempValue(0).Value(ai, ai2)
                SupplyMatrixOpHQRealCameFrom(ai, ai2) = game.EditObj.TempCameFrom(0).Value(ai, ai2)
            Next
        Next
        If ScreenyLog = True Then
            If tlog Then AddLog("Screenshot has been made of SupplyMatrixOPHQReal")
            Screenshot(1, "SUPPLYMATRIXOPHQREAL_" & GroupName(OpGroup), SupplyMatrixOpHQReal)
        End If

        game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, game.Data.RuleVar(99), 99, game.Data.RuleVar(3), game.Data.UnitObj(ai3).X, game.Data.UnitObj(ai3).Y, 0, True, False, False, True, False, False, False, False, False, False, False, 0, True, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1, 0, 0, False, 0, -1)
        For ai = 0 To game.Data.MapObj(0).MapWidth
            For ai2 = 0 To game.Data.MapObj(0).MapHeight
                SupplyMatrixOpHQPrognosis(ai, ai2) = game.EditObj.TempValue(0).Value(ai, ai2)
                SupplyMatrixOpHQPrognosisCameFrom(ai, ai2) = game.EditObj.TempCameFrom(0).Value(ai, ai2)
            Next
        Next
        If ScreenyLog = True Then
            If tlog Then AddLog("Screenshot has been made of SupplyMatrixOPHQPrognosis")
            Screenshot(1, "SUPPLYMATRIXOPHQPROGNOSIS_" & GroupName(OpGroup), SupplyMatrixOpHQPrognosis)
        End If
    End Sub

    ''' <summary>
    ''' Merges the enemy supply reach into one pair of grids. For every regime other than the
    ''' current one, it computes a supply spread from each of that regime's sources. Each cell keeps
    ''' the lowest value found across all sources and regimes.
    ''' </summary>
    Sub MakeEnemySupplyMatrix(ByVal tlog As Boolean)  ' Makes a movematrix for all enemy groups. But they are one-by-one imlemented in the matrixy of this owner.
        ' the ef-parameter of MakeMovePrediction2 is set at RuleVar(890) if it exists, otherwise at RuleVar(99) 
        Dim ef As Integer = game.Data.RuleVar(99)
        If game.Data.RuleVar(890) > 0 Then ef = game.Data.RuleVar(890)

        ReDim SupplyMatrixEnemyPrognosis(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim SupplyMatrixEnemyReal(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)

        ReDim SupplyMatrixEnemyPrognosisCameFrom(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim SupplyMatrixEnemyRealCameFrom(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        Dim ai, ai2, ai3, ai4 As Integer
        If tlog Then AddLog("MakeEnemySupplyMatrix")
        If tlog Then AddLog("")

        ' 9999 is the starting value for the minimum merge below. A cell that no enemy source
        ' reaches stays at 9999.
        For ai = 0 To game.Data.MapObj(0).MapWidth
            For ai2 = 0 To game.Data.MapObj(0).MapHeight
                SupplyMatrixEnemyReal(ai, ai2) = 9999
                SupplyMatrixEnemyPrognosis(ai, ai2) = 9999
            Next
        Next
        Dim tReg As Integer
        Dim ai5 As Integer
        ' GetRegime(ai5) maps the loop index to a regime. The sources below are read by index ai5,
        ' while tReg is the regime passed to the movement prediction.
        For ai5 = 0 To game.Data.RegimeCounter
            tReg = GetRegime(ai5)
            If tReg <> GetGameDataTurn() Then
                ' When RuleVar(335) is positive, enemy supply sources come from RegimeSlot values
                ' instead of areas. There are four sources, each in a block of four slots starting
                ' at RuleVar(335) + ai4*4. Offset +3 must be positive, and +0 and +1 give the x
                ' and y. For example, with base 10 and ai4 = 2, slots 18 and 19 hold x and y and
                ' slot 21 is the switch.
                If game.Data.RuleVar(335) > 0 Then
                    For ai4 = 0 To 3
                        If game.Data.RegimeObj(tReg).RegimeSlot(game.Data.RuleVar(335) + 3 + ai4 * 4) > 0 Then
                            game.HandyFunctionsObj.MakeMovePrediction2(tReg, ef, 99, game.Data.RuleVar(3), game.Data.RegimeObj(ai5).RegimeSlot(game.Data.RuleVar(335) + 0 + ai4 * 4), game.Data.RegimeObj(ai5).RegimeSlot(game.Data.RuleVar(335) + 1 + ai4 * 4), 0, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1, 0, 0, False, 0, -1)
                            For ai = 0 To game.Data.MapObj(0).MapWidth
                                For ai2 = 0 To game.Data.MapObj(0).MapHeight
                                    ' Because the comparison is strict, on an equal value the
                                    ' came-from of the earlier source is kept.
                                    If SupplyMatrixEnemyReal(ai, ai2) > game.EditObj.TempValue(0).Value(ai, ai2) Then
                                        SupplyMatrixEnemyReal(ai, ai2) = game.EditObj.TempValue(0).Value(ai, ai2)
                                        SupplyMatrixEnemyRealCameFrom(ai, ai2) = game.EditObj.TempCameFrom(0).Value(ai, ai2)
                                    End If
                                Next
                            Next

                            game.HandyFunctionsObj.MakeMovePrediction2(tReg, ef, 99, game.Data.RuleVar(3), game.Data.RegimeObj(ai5).RegimeSlot(game.Data.RuleVar(335) + 0 + ai4 * 4), game.Data.RegimeObj(ai5).RegimeSlot(game.Data.RuleVar(335) + 1 + ai4 * 4), 0, True, False, False, True, False, False, False, False, False, False, False, 0, True, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1, 0, 0, False, 0, -1)
                            For ai = 0 To game.Data.MapObj(0).MapWidth
                                For ai2 = 0 To game.Data.MapObj(0).MapHeight
                                    If SupplyMatrixEnemyPrognosis(ai, ai2) > game.EditObj.TempValue(0).Value(ai, ai2) Then
                                        SupplyMatrixEnemyPrognosis(ai, ai2) = game.EditObj.TempValue(0).Value(ai, ai2)
                                        SupplyMatrixEnemyPrognosisCameFrom(ai, ai2) = game.EditObj.TempCameFrom(0).Value(ai, ai2)
                                    End If
                                Next
                            Next
                        End If
                    Next
                Else
                    ' Without slot-based sources, every area that IsAreaSupplySource reports for
                    ' this regime counts as a source, with the spread starting at AreaCenter.
                    For ai3 = 0 To AreaCount
                        If IsAreaSupplySource(ai3, ai5) Then
                            game.HandyFunctionsObj.MakeMovePrediction2(tReg, ef, 99, game.Data.RuleVar(3), AreaCenter(ai3).x, AreaCenter(ai3).y, 0, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1, 0, 0, False, 0, -1)

                            For ai = 0 To game.Data.MapObj(0).MapWidth
                                For ai2 = 0 To game.Data.MapObj(0).MapHeight
                                    If SupplyMatrixEnemyReal(ai, ai2) > game.EditObj.TempValue(0).Value(ai, ai2) Then
                                        SupplyMatrixEnemyReal(ai, ai2) = game.EditObj.TempValue(0).Value(ai, ai2)
                                        SupplyMatrixEnemyRealCameFrom(ai, ai2) = game.EditObj.TempCameFrom(0).Value(ai, ai2)
                                    End If
                                Next
                            Next

                            game.HandyFunctionsObj.MakeMovePrediction2(tReg, ef, 99, game.Data.RuleVar(3), AreaCenter(ai3).x, AreaCenter(ai3).y, 0, True, False, False, True, False, False, False, False, False, False, False, 0, True, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1, 0, 0, False, 0, -1)

                            For ai = 0 To game.Data.MapObj(0).MapWidth
                                For ai2 = 0 To game.Data.MapObj(0).MapHeight
                                    If SupplyMatrixEnemyPrognosis(ai, ai2) > game.EditObj.TempValue(0).Value(ai, ai2) Then
                                        SupplyMatrixEnemyPrognosis(ai, ai2) = game.EditObj.TempValue(0).Value(ai, ai2)
                                        SupplyMatrixEnemyPrognosisCameFrom(ai, ai2) = game.EditObj.TempCameFrom(0).Value(ai, ai2)
                                    End If
                                Next
                            Next
                        End If
                    Next
                End If
            End If
        Next
        If ScreenyLog = True Then
            If tlog Then AddLog("Screenshot has been made of SupplyMatrixEnemyReal")
            Screenshot(1, "SUPPLYMATRIXOPHQPROGNOSIS_" & GroupName(OpGroup), SupplyMatrixEnemyReal)
        End If
        If ScreenyLog = True Then
            If tlog Then AddLog("Screenshot has been made of SupplyMatrixEnemyPrognosis")
            Screenshot(1, "SUPPLYMATRIXOPHQPROGNOSIS_" & GroupName(OpGroup), SupplyMatrixEnemyPrognosis)
        End If
    End Sub

    ''' <summary>
    ''' Fills CombatMatrix(attacker, defender) with one modifier for each pair of SF-types. It
    ''' compares how well the attacker does against the defender with how well the defender does
    ''' against it, and limits the result to the range 0.2 to about 10.
    ''' </summary>
    Sub MakeCombatMatrix(ByVal tlog As Boolean) 'For every Sf-type vs every SF-type.. combatmod.
        Dim ai, ai2 As Integer
        Dim tOff, tDef As Integer
        Dim tOff2, tDef2 As Integer
        Dim pOff, pDef As Integer
        Dim Xcmod, Ycmod As Single

        ' The table is kept between turns. It is rebuilt only when the number of SF-types differs
        ' from the cached upper bound.
        Dim ubo As Integer = -1
        If Not IsNothing(CombatMatrix) Then
            ubo = CombatMatrix.GetUpperBound(0)
            If game.Data.SFTypeCounter = ubo Then Exit Sub
        End If

        ReDim CombatMatrix(game.Data.SFTypeCounter, game.Data.SFTypeCounter)

        If tlog Then AddLog("COMBATMATRIX")
        If tlog Then AddLog("")

        Dim f1, f2 As Single
        Dim cmod As Single
        Dim t1, t2 As Integer
        For ai = 0 To game.Data.SFTypeCounter
            If tlog Then AddLog("********* " & game.Data.SFTypeObj(ai).Name & " VERSUS: ")
            For ai2 = 0 To game.Data.SFTypeCounter
                tOff = game.Data.SFTypeObj(ai).AttackPower(game.Data.SFTypeObj(ai2).UnitGroup) 'offensive power of values of this sftype vs this enemy-type
                tOff *= game.Data.SFTypeObj(ai).Attacks 'increase by fact that sftype can attack more than once per turn
                ' The defender's return fire uses its AttackPowerDef against the attacker's
                ' UnitGroup, multiplied by the defender's own Attacks.
                tDef = game.Data.SFTypeObj(ai2).AttackPowerDef(game.Data.SFTypeObj(ai).UnitGroup)
                tDef *= game.Data.SFTypeObj(ai2).Attacks

                ' tDef2 is how much the attacker absorbs, and tOff2 is how much the defender
                ' absorbs. Each of these is the divisor in a ratio below.
                tDef2 = game.Data.SFTypeObj(ai).HitPoints(game.Data.SFTypeObj(ai2).UnitGroup) 'deffensive power of values of this sftype vs this enemy-type
                tOff2 = game.Data.SFTypeObj(ai2).HitPointsDef(game.Data.SFTypeObj(ai).UnitGroup)

                pOff = game.Data.SFTypeObj(ai).PowerPts
                pDef = game.Data.SFTypeObj(ai2).PowerPts
                ' A PowerPts of zero counts as 1, so the ratios below never divide by zero.
                If pDef = 0 Then pDef = 1
                If pOff = 0 Then pOff = 1
                Xcmod = 1
                Ycmod = 1
                ' Puts both sides on the same PowerPts scale. The side with fewer points has its
                ' values multiplied by the ratio. For example, with pOff 4 and pDef 2, tDef and
                ' tOff2 are doubled and Ycmod becomes 2. The product is implicitly converted back
                ' to Integer.
                If pOff > pDef Then
                    tDef = tDef * (pOff / pDef)
                    tOff2 = tOff2 * (pOff / pDef)
                    Ycmod *= (pOff / pDef)
                ElseIf pDef > pOff Then
                    tOff = tOff * (pDef / pOff)
                    tDef2 = tDef2 * (pDef / pOff)
                    Xcmod *= pDef / pOff
                End If
                ' This limits the attacker's scaled number of attacks to how often the defender
                ' can be attacked. For example, with Attacks 3, MaxAttacked 1 and both mods 1,
                ' tOff is multiplied by 1/3. This undoes the earlier multiplication by Attacks.
                If Xcmod * game.Data.SFTypeObj(ai).Attacks > Ycmod * game.Data.SFTypeObj(ai2).MaxAttacked Then tOff = tOff * ((Ycmod * game.Data.SFTypeObj(ai2).MaxAttacked) / (Xcmod * game.Data.SFTypeObj(ai).Attacks)) 'enemy cannot be attacked multiple times every turn
                If Ycmod * game.Data.SFTypeObj(ai2).Attacks > Xcmod * game.Data.SFTypeObj(ai).MaxAttacked Then tDef = tDef * ((Xcmod * game.Data.SFTypeObj(ai).MaxAttacked) / (Ycmod * game.Data.SFTypeObj(ai2).Attacks)) 'enemy cannot be attacked multiple times every turn

                f1 = tOff / tOff2 'ratio attack
                f2 = tDef / tDef2 'ratio under attack

                ' If the defender's ratio is zero or less, cmod is set to 25. That value is then
                ' compressed like any other large value.
                If f2 > 0 Then
                    cmod = f1 / f2
                Else
                    cmod = 25
                End If
                ' Values above 5 are compressed with a square root. For example, 13 becomes 5+3 =
                ' 8 and 25 becomes about 9.58. The lower bound is 0.2.
                If cmod > 5 Then cmod = 5 + Sqrt(cmod - 4)
                If cmod < 0.2 Then cmod = 0.2
                t1 = game.Data.SFTypeObj(ai).Theater
                t2 = game.Data.SFTypeObj(ai2).Theater
                ' This override comes after the limits, so any pair of land attacker (Theater 0)
                ' against air defender (Theater 2) is always stored as 10.
                If t1 = 0 And t2 = 2 Then cmod = 10 'this forces land units to attack air units when Alift-comval would block this.
                CombatMatrix(ai, ai2) = cmod
                ' The log lists only pairs in the same theater, or pairs where the attacker's
                ' ratio is positive.
                If t1 = t2 Or f1 > 0 Then If tlog Then AddLog(game.Data.SFTypeObj(ai2).Name & " = " & Str(cmod))
            Next
        Next
    End Sub

End Class
