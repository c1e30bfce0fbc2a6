' Searches for the best set of area moves and stances for the current side's groups and leaves the
' winner in BestStrategy. Area-group rounds run first. From the second round on, area groups are
' merged, and inside each area group many candidate strategies are built from several sources:
' scripted historical targets, random walks, the previous turn's HQ orders, the previous round's
' winners and recombinations of earlier good candidates. Each candidate is scored with
' GetStrategyScore. A systematic pass then tries each group's alternative neighbouring areas one
' step at a time, plus random strategic flags, and keeps any change that raises the score.
Imports System.Math
Imports System.Web.HttpUtility
Imports System.Threading.Thread
Imports Newtonsoft
Imports Newtonsoft.Json
Imports System.Web

Partial Public Class NewAIClass

    ''' <summary>
    ''' alllog turns on the step-by-step AddLog trace. OnlyOneRound stops the outer loop after the
    ''' first area-group round, so only the initial area groups are searched and nothing is merged.
    ''' The result list holds up to three record kinds per group: Id = group for the five-step area
    ''' path in Data1..Data5, Id = group + 99000 for the stance in Data1, and Id = group + 199000
    ''' for the attacker group in Data1. The offsets keep the three kinds apart inside one list.
    ''' </summary>
    Sub FindBestStrategy(ByVal alllog As Boolean, ByVal OnlyOneRound As Boolean)
        'returns best strategy array
        'this can be regime turn or a player simulation


        Dim AllAreaStrategy(99) As SimpleList 'stores the list of best S for previous areagrouprounds
        ' O, and K in the systematic pass, hold a historical unit index read from a unit's
        ' Historical field; -1 means the unit has none.
        Dim O As Integer
        ' TopAON and OSID start each area group at 99999 and are later set to the iteration
        ' number. They gate the stay-put branch and the random branch of the candidate builder.
        Dim TopAON, OSID, BestScore, CurrentScore, ROL As Integer
        Dim OPLVL As Integer

        ' Resizes the per-area flag array to the current area count while keeping existing values.
        ReDim Preserve AreaIsHistoricalArea(AreaCount)
        ' Seeds VB's Rnd from turn, round and map width, so Rnd-driven choices repeat for the same
        ' game situation. The System.Random prng used below is seeded separately.
        Randomize(game.Data.Turn + game.Data.Round + game.Data.MapObj(0).MapWidth)
        ' OPLVL is not read anywhere in this method.
        OPLVL = 1

        ' Starting at zero makes the outer While run at least once even when there is only one
        ' area group.
        AreaGroupRound = 0

        If alllog = True Then
            AddLog("")
            AddLog("FIND STRATEGY")
            AddLog("")
        End If


        ' The setup call runs before SetInitialAreaGroups, and both must finish before the loops
        ' read AreaGroup, AreaGroupCount and the group tables.
        SetFindBestStrategyStuff(alllog)

        SetInitialAreaGroups(alllog)
        ' With no area groups the per-group For loop does nothing in the first round and the outer
        ' While then ends. Execution continues after the message.
        If AreaGroupCount = 0 Then
            MsgBox("No areas definied. See rulevar 267. This will probably result in crash of DC1 AI", , "Sams message")
        End If

        Dim I, J, K, l, GG, GBR, r, s, ROUNDS As Integer
        Dim HQAreaCache(AreaCount) As Integer
        If FullLog = True Then
            WriteLog("10_FindBestStrategy_01_setup")
        End If

        ' Resets the log position before the area-group rounds; it is reset again after each area
        ' group and after the systematic pass.
        LogCounter = -1

        Dim PRELIMROUND As Integer
        Dim success, SCORESPAN, CT, ATACKERID As Integer
        Dim FOKT As Integer
        Dim GOLOCALLOT, GOLOCALLINE, KBS As Integer
        Dim CurrentStrategy As SimpleList
        Dim COS As Integer
        Dim AIN As Single
        Dim IYY As Integer
        Dim CAPAIR As Integer
        Dim CTG() As Boolean
        Dim MOREFLEX As Integer
        Dim TA0, TA1, TA2, TA3, TA4, TA5, TA6 As Integer
        Dim RANDOMASP As Integer
        Dim PLANSTEP, ASPLANSTEP As Integer
        Dim NewStrategy As SimpleList

        ' Continues while more than one area group remains. Termination therefore depends on
        ' MergeAreaGroups lowering AreaGroupCount to one or fewer in a later round.
        While AreaGroupCount > 1 Or AreaGroupRound = 0
            ' With OnlyOneRound the loop stops before a second round starts, so only
            ' AllAreaStrategy(1) is filled.
            If AreaGroupRound = 1 And OnlyOneRound = True Then
                Exit While
            End If

            AreaGroupRound += 1
            ' Holds this round's winners from every area group; the next round reads it back as
            ' AllAreaStrategy(AreaGroupRound - 1).
            AllAreaStrategy(AreaGroupRound) = New SimpleList 'sets the historylist
            If AreaGroupRound > 1 Then
                ' A second merge happens only when ProdBonus is below 100 (the < 250 test adds
                ' nothing) and more than one area group is still left. Low-bonus regimes therefore
                ' shrink their area groups twice per round.
                MergeAreaGroups() 'first reduce areagroups halfway
                If game.Data.RegimeObj(game.Data.Turn).ProdBonus < 250 AndAlso game.Data.RegimeObj(game.Data.Turn).ProdBonus < 100 AndAlso AreaGroupCount > 1 Then
                    MergeAreaGroups() 'if supply is poor reduce areagroups finally
                End If
            End If
            ' Sets the number of systematic refinement rounds used after the search. ProdBonus 300
            ' gives 4, 150 gives 3 and 50 gives 2. Only the value from the last area-group round
            ' is used.
            If game.Data.RegimeObj(game.Data.Turn).ProdBonus >= 250 Then
                ROUNDS = 4
            ElseIf game.Data.RegimeObj(game.Data.Turn).ProdBonus >= 100 Then
                ROUNDS = 3
            Else
                ROUNDS = 2
            End If


            ' CurrentAreaGroup is not a local here, and it is passed to GetRandomAreaNeighbour so
            ' random walks stay inside the area group being searched.
            For CurrentAreaGroup = 1 To AreaGroupCount
                ' Recomputed for every area group, before any candidate is scored.
                SetAreaExtraVP(alllog) 'vp depending on if area was strat target in real war. Safes processing to set is each areagroup round
                ' TempGroupTarget is cleared and resized, but CorpsLoc keeps its values while it
                ' is resized to the current group count.
                ReDim TempGroupTarget(GroupCounter)
                ReDim Preserve CorpsLoc(GroupCounter)
                I = 0 'stores the round number in the areagroup
                ' Each area group starts without a best strategy; the IsNothing test after the
                ' loop depends on this reset.
                BestStrategy = Nothing

                ' The history holds slots 0 to 8999 and HistoryMoveCounter advances once per
                ' iteration, so an area group cannot run more than 9000 iterations.
                ReDim HistoryMove(8999) 'each individual firstround has different setup, so results should be separated
                HistoryMoveCounter = 0
                HistoryScoreList = New SimpleList
                ' A fixed seed built from the area group, round, turn and map size makes the
                ' candidate sequence repeatable for the same situation. The seed is later replaced
                ' inside the recombination branch.
                Dim prng As New Random(CurrentAreaGroup * STRATEGY_MOVEDIVIDER + game.Data.Round * 1000 + game.Data.Turn + game.Data.MapObj(0).MapWidth + game.Data.MapObj(0).MapHeight) 'start with fixed startvalue, so the ai will always arrive at the same solution
                ' Very low so that the first scored candidate almost certainly becomes the best.
                BestScore = -999999
                OpGroup = -1 'not used in historiclog = true mode
                OSID = 99999 'currentmove op group
                TopAON = 99999 'currentmove op group


                ' The iteration budget is split across area groups and halved for a defender. For
                ' example, a budget of 600 with 3 area groups gives 200, and a defender gets
                ' CInt(100) = 100. CInt uses banker's rounding, so 12.5 becomes 12.
                GBR = CInt(DIFFICULTY_LEVEL_STRATEGY_MOVES / AreaGroupCount)
                If Attacker = False Then
                    GBR = CInt(GBR / 2)
                End If
                GG = 0
                ' GG counts every group starting in this area group, including those the candidate
                ' loop later skips. It tunes how often a historical move is copied whole.
                For J = 0 To GroupCounter 'get corup count in areagroup
                    If AreaGroup(CorpsStartLoc(J)) = CurrentAreaGroup Then
                        GG += 1
                    End If
                Next

                If alllog = True Then
                    AddLog("AREAGROUP ROUND " & AreaGroupRound.ToString & ", AREAGROUP " & Str(CurrentAreaGroup))
                End If
                ' Counts area groups across all rounds, only for the progress text.
                PRELIMROUND += 1
                ' --------- start large strategy loop ------------------
                While I < GBR

                    If alllog = True Then
                        AddLog("")
                    End If
                    If alllog = True Then
                        AddLog("Step: " & I.ToString & " of " & GBR.ToString)
                    End If
                    ' Forces a garbage collection every 80 iterations because each iteration
                    ' allocates a fresh SimpleList and possibly several path lists.
                    If I Mod 80 = 0 Then
                        GC.Collect()
                    End If
                    ' Updates the progress display only every ROLEARMOUR iterations, starting with
                    ' iteration 0.
                    If I Mod ROLEARMOUR = 0 Then
                        game.EditObj.AIProgressMax = GBR
                        game.EditObj.AIProgressNow = I
                        If AreaGroupCount > 1 Then
                            game.EditObj.TempAIString = "Prelimenary initializations. Round " & Trim(Str(PRELIMROUND))
                        Else
                            game.EditObj.TempAIString = "Final initialization"
                        End If
                    End If
                    I += 1 'set strategy number

                    NewStrategy = New SimpleList '= new simplelist with strategies

                    'priorities: 1. return to old start pos, 2. move to attacks or defends, 3. move to defends, 4. STAY PUT 5. move randommly (leave initiative to other side)

                    '-------------------- initial_cleanup and setup lists ---------------------------

                    ReDim AreaOwner(AreaCount)
                    ' An area's owner is the regime of the hex at its centre. The -1 tests below
                    ' read this table.
                    For J = 1 To AreaCount
                        AreaOwner(J) = game.Data.MapObj(0).HexObj(AreaCenter(J).x, AreaCenter(J).y).Regime
                    Next

                    ReDim FriendlySupply(AreaCount)
                    ' FriendlySupply is rebuilt at the start of every iteration, and the loop that
                    ' follows keeps a separate copy of these start-of-iteration values in
                    ' StartFriendlySupply.
                    GetStrategyScore_FriendlySupply(False, 0)

                    ReDim StartFriendlySupply(AreaCount)
                    For J = 1 To AreaCount
                        StartFriendlySupply(J) = FriendlySupply(J)
                    Next


                    ' Only groups that start in the current area group and whose TempGroupHQ is -1
                    ' or higher get path and stance records in this loop.
                    For J = 0 To GroupCounter
                        If AreaGroup(CorpsStartLoc(J)) = CurrentAreaGroup And TempGroupHQ(J) >= -1 Then


                            ' Zero means no area chosen yet. Zero entries are padded forward after
                            ' the move is built, so an unfilled path means staying at or extending
                            ' the last real area.
                            TA0 = 0 'potential targetarea 1 of target
                            TA1 = 0 'potential targetarea 1 of target
                            TA2 = 0
                            TA3 = 0
                            TA4 = 0
                            TA5 = 0
                            COS = 0
                            ATACKERID = J 'corps initially allocated penetration


                            ' FOKT becomes 1 when the group's own HQ, or its top group's HQ,
                            ' points to a historical unit with a scripted attack or defend target.
                            ' That case overrides all the search-based choices below.
                            FOKT = 0 'strategic or operational objective
                            If TempGroupHQ(J) > -1 Then 'if there is a hq available
                                O = game.Data.UnitObj(TempGroupHQ(J)).Historical
                                If O > -1 Then
                                    If game.Data.HistoricalUnitObj(O).TempAttack > -1 Or game.Data.HistoricalUnitObj(O).TempDefend > -1 Then
                                        FOKT = 1 'move to pre-attack or pre-defend position
                                    End If
                                End If
                                ' The top group is checked independently of the group's own HQ, so
                                ' a scripted target on either one is enough.
                                If CorpsTopGroup(J) > -1 Then 'if historical group
                                    If TempGroupHQ(CorpsTopGroup(J)) > -1 Then 'if there is a hq available
                                        O = game.Data.UnitObj(TempGroupHQ(CorpsTopGroup(J))).Historical
                                        If O > -1 Then
                                            If game.Data.HistoricalUnitObj(O).TempAttack > -1 Or game.Data.HistoricalUnitObj(O).TempDefend > -1 Then
                                                FOKT = 1 'move to pre-attack or pre-defend position
                                            End If
                                        End If
                                    End If
                                End If
                            End If

                            'if ai unexpectedly uses group in hq
                            If FOKT = 1 Then '----------------------------
                                If alllog = True Then
                                    AddLog("event override: " & GroupName(J))
                                End If

                                ' The historical unit is re-read through GetGroupHQ rather than
                                ' TempGroupHQ, and the scripted path below is built only if that
                                ' unit is valid.
                                O = game.Data.UnitObj(GetGroupHQ(J)).Historical

                                If O > -1 Then

                                    '==========================================================================
                                    '---------- new historical move system
                                    '==========================================================================
                                    TA0 = CorpsStartLoc(J)

                                    ' Builds a random walk of up to five areas. Each call excludes
                                    ' the areas already visited, and a chain stops at the first
                                    ' step that returns 0 or less.
                                    If TA0 > 0 Then
                                        TA1 = GetRandomAreaNeighbour(TA0, -1, -1, -1, -1, -1, J, True, CurrentAreaGroup)
                                        If TA1 > 0 Then
                                            TA2 = GetRandomAreaNeighbour(TA1, TA0, -1, -1, -1, -1, -1, True, CurrentAreaGroup)
                                            If TA2 > 0 Then
                                                TA3 = GetRandomAreaNeighbour(TA2, TA0, TA1, -1, -1, -1, -1, True, CurrentAreaGroup)
                                                If TA3 > 0 Then
                                                    TA4 = GetRandomAreaNeighbour(TA3, TA0, TA1, TA2, -1, -1, -1, False, CurrentAreaGroup)
                                                    If TA4 > 0 Then
                                                        TA5 = GetRandomAreaNeighbour(TA4, TA0, TA1, TA2, TA3, -1, -1, False, CurrentAreaGroup)
                                                    End If 'if moveto > 0
                                                End If 'if b > 0
                                            End If 'if areasteps <> 0
                                        End If 'if st > 0
                                    End If 'if movefrom > 0


                                    ' Draws the stance. With a hypothetical
                                    ' STRATEGY_MINIMUMEPATURN of 30, each draw exceeds it 69 times
                                    ' in 100. That gives stance 1 about 48%, stance 2 about 21%
                                    ' and stance 3 31% of the time.
                                    If prng.Next(0, 100) > STRATEGY_MINIMUMEPATURN Then 'do minimum one epa
                                        If prng.Next(0, 100) > STRATEGY_MINIMUMEPATURN Then 'do minimum two epa
                                            COS = 1
                                        Else
                                            COS = 2
                                        End If
                                    Else
                                        COS = 3
                                    End If

                                    ' OSID records the iteration in which an event-driven move was
                                    ' built. If that was iteration 1, the random branch stays open
                                    ' for later groups and iterations.
                                    OSID = I
                                    If O > -1 Then 'get scripted AI target
                                        ' Scripted defend without attack: follow the path from the
                                        ' start area toward the defend area, taking at most its
                                        ' first five steps.
                                        If game.Data.HistoricalUnitObj(O).TempAttack = -1 Then
                                            If game.Data.HistoricalUnitObj(O).TempDefend > -1 Then 'into no-attack units
                                                'choose a random position
                                                Dim areatopath As SimpleList = GetAreaToAreaPath(TA0, GetHisAreaAsAIArea(game.Data.HistoricalUnitObj(O).TempDefend))
                                                ' Counter is the index of the last path element, so
                                                ' -1 means no path. For example, Counter = 1 gives
                                                ' TA1 = Id(0) and TA2..TA5 = Id(1), so the group
                                                ' stops at the second path area.
                                                If areatopath.Counter > -1 Then
                                                    If areatopath.Counter = 0 Then
                                                        TA1 = areatopath.Id(0)
                                                        TA2 = TA1 'move randommly to the closest area on path
                                                        TA3 = TA1
                                                        TA4 = TA1
                                                        TA5 = TA1
                                                    End If
                                                    If areatopath.Counter = 1 Then
                                                        TA1 = areatopath.Id(0)
                                                        TA2 = areatopath.Id(1)
                                                        TA3 = TA2
                                                        TA4 = TA3
                                                        TA5 = TA4
                                                    End If
                                                    If areatopath.Counter = 2 Then
                                                        TA1 = areatopath.Id(0)
                                                        TA2 = areatopath.Id(1)
                                                        TA3 = areatopath.Id(2) 'move randommly to the furthest area on path
                                                        TA4 = TA3
                                                        TA5 = TA4
                                                    End If
                                                    If areatopath.Counter = 3 Then
                                                        TA1 = areatopath.Id(0)
                                                        TA2 = areatopath.Id(1)
                                                        TA3 = areatopath.Id(2)
                                                        TA4 = areatopath.Id(3) 'move randommly to the furthest area on path
                                                        TA5 = TA4
                                                    End If
                                                    If areatopath.Counter > 3 Then
                                                        TA1 = areatopath.Id(0)
                                                        TA2 = areatopath.Id(1)
                                                        TA3 = areatopath.Id(2)
                                                        TA4 = areatopath.Id(3)
                                                        TA5 = areatopath.Id(4) 'move randommly to the furthest area on path
                                                    End If
                                                Else
                                                    ' With no path found, the group is sent straight to
                                                    ' the defend area at its first step.
                                                    TA1 = GetHisAreaAsAIArea(game.Data.HistoricalUnitObj(O).TempDefend)
                                                    TA2 = GetHisAreaAsAIArea(game.Data.HistoricalUnitObj(O).TempDefend)
                                                    TA3 = TA2
                                                    TA4 = TA2
                                                    TA5 = TA2
                                                End If
                                            End If
                                        Else
                                            ' Scripted attack with a defend area elsewhere: march
                                            ' along the path to the defend area, then continue
                                            ' into the attack area once the path runs out.
                                            If TA0 <> GetHisAreaAsAIArea(game.Data.HistoricalUnitObj(O).TempDefend) And game.Data.HistoricalUnitObj(O).TempDefend > -1 Then 'into attack or top stance
                                                'get a random path between the two
                                                Dim areatopath As SimpleList = GetAreaToAreaPath(TA0, GetHisAreaAsAIArea(game.Data.HistoricalUnitObj(O).TempDefend))
                                                If areatopath.Counter > -1 Then


                                                    ' For example, Counter = 0 gives TA1 = the single
                                                    ' path area and TA2..TA5 = the attack area. When
                                                    ' Counter is above 3, the first five path areas are
                                                    ' used and the attack area is not reached.
                                                    If areatopath.Counter = 0 Then
                                                        TA1 = areatopath.Id(0)
                                                        TA2 = GetHisAreaAsAIArea(game.Data.HistoricalUnitObj(O).TempAttack) 'move randommly to the closest area on path
                                                        TA3 = TA2
                                                        TA4 = TA2
                                                        TA5 = TA2
                                                    End If
                                                    If areatopath.Counter = 1 Then
                                                        TA1 = areatopath.Id(0)
                                                        TA2 = areatopath.Id(1)
                                                        TA3 = GetHisAreaAsAIArea(game.Data.HistoricalUnitObj(O).TempAttack)
                                                        TA4 = TA3
                                                        TA5 = TA4
                                                    End If
                                                    If areatopath.Counter = 2 Then
                                                        TA1 = areatopath.Id(0)
                                                        TA2 = areatopath.Id(1)
                                                        TA3 = areatopath.Id(2) 'move randommly to the furthest area on path
                                                        TA4 = GetHisAreaAsAIArea(game.Data.HistoricalUnitObj(O).TempAttack)
                                                        TA5 = TA4
                                                    End If
                                                    If areatopath.Counter = 3 Then
                                                        TA1 = areatopath.Id(0)
                                                        TA2 = areatopath.Id(1)
                                                        TA3 = areatopath.Id(2)
                                                        TA4 = areatopath.Id(3) 'move randommly to the furthest area on path
                                                        TA5 = GetHisAreaAsAIArea(game.Data.HistoricalUnitObj(O).TempAttack)
                                                    End If
                                                    If areatopath.Counter > 3 Then
                                                        TA1 = areatopath.Id(0)
                                                        TA2 = areatopath.Id(1)
                                                        TA3 = areatopath.Id(2)
                                                        TA4 = areatopath.Id(3)
                                                        TA5 = areatopath.Id(4) 'move randommly to the furthest area on path
                                                    End If
                                                Else
                                                    ' With no path, the group goes to the defend area
                                                    ' and then the attack area. If the attack area maps
                                                    ' to -1, it holds at the defend area instead.
                                                    TA1 = GetHisAreaAsAIArea(game.Data.HistoricalUnitObj(O).TempDefend)
                                                    TA2 = GetHisAreaAsAIArea(game.Data.HistoricalUnitObj(O).TempAttack)
                                                    If TA2 = -1 Then
                                                        TA2 = TA1
                                                    End If
                                                    TA3 = TA2
                                                    TA4 = TA2
                                                    TA5 = TA2
                                                End If

                                            ElseIf TA0 = GetHisAreaAsAIArea(game.Data.HistoricalUnitObj(O).TempDefend) And game.Data.HistoricalUnitObj(O).TempDefend > -1 Then
                                                ' Already standing in the defend area, so every step
                                                ' goes to the attack area.
                                                TA1 = GetHisAreaAsAIArea(game.Data.HistoricalUnitObj(O).TempAttack) 'move to a defend position, offensives done in phase 1 and 2
                                                TA2 = TA1
                                                TA3 = TA2
                                                TA4 = TA2
                                                TA5 = TA2

                                            Else 'move into the tempattackname area, at that time move search for someone with attack

                                                ' Attack target without a defend area: follow the
                                                ' path toward the attack area, up to five steps.
                                                Dim areatopath As SimpleList = GetAreaToAreaPath(TA0, GetHisAreaAsAIArea(game.Data.HistoricalUnitObj(O).TempAttack))
                                                If areatopath.Counter > -1 Then
                                                    If areatopath.Counter = 0 Then
                                                        TA1 = areatopath.Id(0)
                                                        TA2 = TA1 'move randommly to the closest area on path
                                                        TA3 = TA1
                                                        TA4 = TA1
                                                        TA5 = TA1
                                                    End If
                                                    If areatopath.Counter = 1 Then
                                                        TA1 = areatopath.Id(0)
                                                        TA2 = areatopath.Id(1)
                                                        TA3 = TA2
                                                        TA4 = TA3
                                                        TA5 = TA4
                                                    End If
                                                    If areatopath.Counter = 2 Then
                                                        TA1 = areatopath.Id(0)
                                                        TA2 = areatopath.Id(1)
                                                        TA3 = areatopath.Id(2) 'move randommly to the furthest area on path
                                                        TA4 = TA3
                                                        TA5 = TA4
                                                    End If
                                                    If areatopath.Counter = 3 Then
                                                        TA1 = areatopath.Id(0)
                                                        TA2 = areatopath.Id(1)
                                                        TA3 = areatopath.Id(2)
                                                        TA4 = areatopath.Id(3) 'move randommly to the furthest area on path
                                                        TA5 = TA4
                                                    End If
                                                    If areatopath.Counter > 3 Then
                                                        TA1 = areatopath.Id(0)
                                                        TA2 = areatopath.Id(1)
                                                        TA3 = areatopath.Id(2)
                                                        TA4 = areatopath.Id(3)
                                                        TA5 = areatopath.Id(4) 'move randommly to the furthest area on path
                                                    End If
                                                Else
                                                    TA1 = GetHisAreaAsAIArea(game.Data.HistoricalUnitObj(O).TempAttack) 'move randommly to the closest area on path
                                                    TA2 = TA1
                                                    TA3 = TA1
                                                    TA4 = TA1
                                                    TA5 = TA1
                                                End If
                                            End If
                                        End If 'end if Attack = -1

                                        ' A scripted stance, when set, replaces the randomly drawn
                                        ' one.
                                        If game.Data.HistoricalUnitObj(O).TempStance > -1 Then
                                            COS = game.Data.HistoricalUnitObj(O).TempStance
                                        End If

                                    End If '   END IF O > -1

                                End If
                            ElseIf FOKT = 0 And TopAON >= I And I > 1 Then
                                'stay put operational move
                                If alllog = True Then
                                    AddLog("stayput: " & GroupName(J))
                                End If
                                TopAON = I
                                TA0 = CorpsStartLoc(J)

                                TA1 = TA0 'move to a defend position, offensives done in phase 1 and 2
                                TA2 = TA0
                                TA3 = TA0
                                TA4 = TA0
                                COS = 1

                            ElseIf I < Min(100, GBR / 4) And AreaGroupRound = 1 Or OSID = 1 Then 'random choice at top or at start
                                'random move at 5 percent of experimental moves in the first x rounds

                                If alllog = True Then
                                    AddLog("random movement: " & GroupName(J))
                                End If

                                ' The branch condition groups as (I < Min(100, GBR/4) And
                                ' AreaGroupRound = 1) Or OSID = 1, because And binds tighter than
                                ' Or. Random walks thus happen in the first quarter of the budget,
                                ' capped at 100, of the first round only, unless OSID is 1.
                                TA0 = CorpsStartLoc(J)

                                If TA0 > 0 Then

                                    ' The same random walk as the scripted case, except the group
                                    ' index is passed at every step.
                                    TA1 = GetRandomAreaNeighbour(TA0, -1, -1, -1, -1, -1, J, True, CurrentAreaGroup)
                                    If TA1 > 0 Then
                                        TA2 = GetRandomAreaNeighbour(TA1, TA0, -1, -1, -1, -1, J, True, CurrentAreaGroup)
                                        If TA2 > 0 Then
                                            TA3 = GetRandomAreaNeighbour(TA2, TA0, TA1, -1, -1, -1, J, True, CurrentAreaGroup)
                                            If TA3 > 0 Then
                                                TA4 = GetRandomAreaNeighbour(TA3, TA0, TA1, TA2, -1, -1, J, True, CurrentAreaGroup)
                                                If TA4 > 0 Then
                                                    TA5 = GetRandomAreaNeighbour(TA4, TA0, TA1, TA2, TA3, -1, J, True, CurrentAreaGroup)
                                                End If 'if moveto > 0
                                            End If 'if b > 0
                                        End If 'if areasteps <> 0
                                    End If 'if st > 0
                                End If 'if movefrom > 0

                                ' The stance is drawn as in the scripted case and then adjusted
                                ' for attacker or defender below.
                                If prng.Next(0, 100) > STRATEGY_MINIMUMEPATURN Then
                                    If prng.Next(0, 100) > STRATEGY_MINIMUMEPATURN Then
                                        COS = 1
                                    Else
                                        COS = 2
                                    End If
                                Else
                                    COS = 3
                                End If
                                ' An attacker always takes stance 3 here, overriding the draw.
                                If Attacker = True Then
                                    COS = 3
                                End If
                                ' A defender redraws 59 times in 100 (draws 41 to 99), picking
                                ' stance 1 or 2 only.
                                If Attacker = False And prng.Next(0, 100) > 40 Then
                                    If prng.Next(0, 100) > STRATEGY_MINIMUMEPATURN Then
                                        COS = 1
                                    Else
                                        COS = 2
                                    End If
                                End If
                                ' In 9 of 100 draws (91 to 99) a defender cancels its first step
                                ' and stays put.
                                If Attacker = False And prng.Next(0, 100) > 90 Then
                                    TA1 = TA0
                                    COS = 1
                                End If
                                ' Staying in the start area always means stance 1.
                                If TA0 = TA1 Then
                                    COS = 1
                                End If

                            Else

                                If alllog = True Then
                                    AddLog("take move from previous strategy: " & GroupName(J))
                                End If

                                ' Recombination branch: the move is taken from a record in the
                                ' scored history chosen by RANDOMUSED.
                                TA0 = CorpsStartLoc(J)
                                Dim RANDOMUSED As Single = 1
                                ' Reseeds prng from the iteration number, round and turn. The new
                                ' generator also replaces the area group's one for all later
                                ' draws, including the history trimming below and the following
                                ' iterations.
                                prng = New Random(I + game.Data.Round * 6540 * (game.Data.Turn * 500))

                                ' A double square root of a uniform value in [0, 1) leans toward
                                ' 1. For example, 0.0625 becomes 0.5, so records near the top of
                                ' the score range are picked far more often.
                                RANDOMUSED = Sqrt(Sqrt(prng.Next(0, 100000) / 100000)) 'used for randominfluence to current solution and historic solution
                                MOREFLEX = 0

                                ' Three modes: a draw below STRATEGY_MOVEDIVIDER combines records,
                                ' half the time using the top one. Otherwise a second, independent
                                ' draw above the divider copies the top record (RANDOMUSED = 1).
                                ' If neither draw selects a mode, two older records are mixed.
                                If prng.Next(0, 100) < STRATEGY_MOVEDIVIDER Then 'combine
                                    If Rnd() > 0.5 Then
                                        RANDOMUSED = 1
                                    End If
                                    If alllog = True Then
                                        AddLog("MODE: Mix old record with top record")
                                    End If
                                ElseIf prng.Next(0, 100) > STRATEGY_MOVEDIVIDER Then
                                    RANDOMUSED = 1
                                    If alllog = True Then
                                        AddLog("MODE: Mutate top record")
                                    End If

                                Else
                                    ' The same leaning toward 1 as above, on a coarser 0 to 99
                                    ' scale.
                                    RANDOMUSED = Sqrt(Sqrt(prng.Next(0, 100) / 100))
                                    If alllog = True Then
                                        AddLog("MODE: Mix old record with other old record")
                                    End If
                                End If

                                ' Walks the history from the top end down and stops at the first
                                ' record whose normalised score is at or below RANDOMUSED. With no
                                ' history entries nothing is copied, and the zeroed path later
                                ' collapses to staying put.
                                For r = HistoryScoreList.Counter To 0 Step -1
                                    ' AIN places record r between the lowest (index 0) and highest
                                    ' (index Counter) score as 0 to 1. For example, scores 10, 20
                                    ' and 50 with RANDOMUSED 0.5 give 1.0 for r = 2 and 0.25 for r
                                    ' = 1, so record 1 is chosen. RANDOMUSED = 1 takes the top
                                    ' record.
                                    SCORESPAN = HistoryScoreList.Weight(HistoryScoreList.Counter) - HistoryScoreList.Weight(0)
                                    If SCORESPAN > 0 Then
                                        AIN = ((HistoryScoreList.Weight(r) - HistoryScoreList.Weight(0)) / SCORESPAN)
                                    Else
                                        AIN = 0
                                    End If
                                    If AIN <= RANDOMUSED Then
                                        If alllog = True Then
                                            AddLog("historic record number " & Str(r) & " with score = " & Str(HistoryScoreList.Weight(r)))
                                        End If

                                        ' s indexes HistoryMove, the strategy stored for that
                                        ' score entry.
                                        s = HistoryScoreList.Id(r)
                                        If s > -1 Then
                                            ' Looks up this group's stance record in the chosen
                                            ' strategy.
                                            PLANSTEP = HistoryMove(s).FindNr(J + 99000, -1, -1, -1, -1, -1)
                                            ASPLANSTEP = HistoryMove(s).FindNr(J + 199000, -1, -1, -1, -1, -1)
                                            ' Copies the historical stance 80 times in 100.
                                            ' Otherwise Rnd picks stance 1 or 2 a quarter of the
                                            ' time each and stance 3 half the time.
                                            If PLANSTEP > -1 And prng.Next(0, 100) < 80 Then
                                                COS = HistoryMove(s).Data1(PLANSTEP)
                                            ElseIf Rnd() > 0.5 Then
                                                If Rnd() > 0.5 Then
                                                    COS = 1
                                                Else
                                                    COS = 2
                                                End If
                                            Else
                                                COS = 3
                                            End If
                                            ' An attacker is forced to stance 3 in 19 of 100
                                            ' draws, and a defender to stance 1 in 9 of 100.
                                            If Attacker = True And prng.Next(0, 100) > 80 Then
                                                COS = 3
                                            End If
                                            If Attacker = False And prng.Next(0, 100) > 90 Then
                                                COS = 1
                                            End If

                                            ' The group's own path record; without one, TA1..TA5
                                            ' stay zero and the group later stays put.
                                            PLANSTEP = HistoryMove(s).FindNr(J, -1, -1, -1, -1, -1)
                                            If PLANSTEP > -1 Then
                                                '=====================
                                                'make mix of historic records with different levels of copy versus search (always easier to copy than search)

                                                If Rnd() * 100 > Min(50, 200 * (1 / GG)) Then 'extra perfect copy
                                                    If alllog = True Then
                                                        AddLog("copies full move")
                                                    End If
                                                    TA1 = HistoryMove(s).Data1(PLANSTEP)
                                                    TA2 = HistoryMove(s).Data2(PLANSTEP)
                                                    TA3 = HistoryMove(s).Data3(PLANSTEP)
                                                    TA4 = HistoryMove(s).Data4(PLANSTEP)
                                                    TA5 = HistoryMove(s).Data5(PLANSTEP)

                                                ElseIf Rnd() * 100 < 50 / AreaGroupRound Or MOREFLEX = 1 Then 'normal random move
                                                    If alllog = True Then
                                                        AddLog("random/scripted")
                                                    End If
                                                    TA1 = GetRandomAreaNeighbour(TA0, -1, -1, -1, -1, -1, J, True, CurrentAreaGroup)
                                                    If TA0 = TA1 Then
                                                        COS = 1
                                                    End If
                                                    If TA1 > 0 Then
                                                        TA2 = GetRandomAreaNeighbour(TA1, TA0, -1, -1, -1, -1, J, True, CurrentAreaGroup)
                                                        If TA2 > 0 Then
                                                            TA3 = GetRandomAreaNeighbour(TA2, TA0, TA1, -1, -1, -1, J, True, CurrentAreaGroup)
                                                            If TA3 > 0 Then
                                                                TA4 = GetRandomAreaNeighbour(TA3, TA0, TA1, TA2, -1, -1, J, True, CurrentAreaGroup)
                                                                If TA4 > 0 Then
                                                                    TA5 = GetRandomAreaNeighbour(TA4, TA0, TA1, TA2, TA3, -1, J, True, CurrentAreaGroup)
                                                                End If 'if moveto > 0
                                                            End If 'if b > 0
                                                        End If 'if areasteps <> 0
                                                    End If 'if st > 0

                                                ElseIf Rnd() * 100 < 50 / Max(1, AreaGroupRound / 2) Then 'partial copy 1 move then random
                                                    If alllog = True Then
                                                        AddLog("copies 1 moves from previous")
                                                    End If
                                                    TA1 = HistoryMove(s).Data1(PLANSTEP)
                                                    If TA1 > 0 Then
                                                        TA2 = GetRandomAreaNeighbour(TA1, TA0, -1, -1, -1, -1, J, True, CurrentAreaGroup)
                                                        If TA2 > 0 Then
                                                            TA3 = GetRandomAreaNeighbour(TA2, TA0, TA1, -1, -1, -1, J, True, CurrentAreaGroup)
                                                            If TA3 > 0 Then
                                                                TA4 = GetRandomAreaNeighbour(TA3, TA0, TA1, TA2, -1, -1, J, True, CurrentAreaGroup)
                                                                If TA4 > 0 Then
                                                                    TA5 = GetRandomAreaNeighbour(TA4, TA0, TA1, TA2, TA3, -1, J, True, CurrentAreaGroup)
                                                                End If 'if moveto > 0
                                                            End If 'if b > 0
                                                        End If 'if areasteps <> 0
                                                    End If 'if st > 0

                                                ElseIf Rnd() * 100 < 50 / Max(1, AreaGroupRound / 3) Then 'partial copy 2 moves then random
                                                    If alllog = True Then
                                                        AddLog("copies 2 moves from previous")
                                                    End If
                                                    TA1 = HistoryMove(s).Data1(PLANSTEP)
                                                    TA2 = HistoryMove(s).Data2(PLANSTEP)
                                                    If TA2 > 0 Then
                                                        TA3 = GetRandomAreaNeighbour(TA2, TA0, TA1, -1, -1, -1, J, True, CurrentAreaGroup)
                                                        If TA3 > 0 Then
                                                            TA4 = GetRandomAreaNeighbour(TA3, TA0, TA1, TA2, -1, -1, J, True, CurrentAreaGroup)
                                                            If TA4 > 0 Then
                                                                TA5 = GetRandomAreaNeighbour(TA4, TA0, TA1, TA2, TA3, -1, J, True, CurrentAreaGroup)
                                                            End If 'if moveto > 0
                                                        End If 'if b > 0
                                                    End If 'if st > 0

                                                ElseIf prng.Next(0, 100) < STRATEGY_MINIMUMEPATURN Then 'partial copy 3 moves then random
                                                    If alllog = True Then
                                                        AddLog("copies 3 moves from previous")
                                                    End If
                                                    TA1 = HistoryMove(s).Data1(PLANSTEP)
                                                    TA2 = HistoryMove(s).Data2(PLANSTEP)
                                                    TA3 = HistoryMove(s).Data3(PLANSTEP)
                                                    If TA3 > 0 Then
                                                        TA4 = GetRandomAreaNeighbour(TA3, TA0, TA1, TA2, -1, -1, J, True, CurrentAreaGroup)
                                                        If TA4 > 0 Then
                                                            TA5 = GetRandomAreaNeighbour(TA4, TA0, TA1, TA2, TA3, -1, J, True, CurrentAreaGroup)
                                                        End If 'if moveto > 0
                                                    End If 'if st > 0
                                                Else
                                                    If alllog = True Then
                                                        AddLog("copies 4 moves from previous")
                                                    End If
                                                    TA1 = HistoryMove(s).Data1(PLANSTEP)
                                                    TA2 = HistoryMove(s).Data2(PLANSTEP)
                                                    TA3 = HistoryMove(s).Data3(PLANSTEP)
                                                    TA4 = HistoryMove(s).Data4(PLANSTEP)
                                                    If TA4 > 0 Then
                                                        TA5 = GetRandomAreaNeighbour(TA4, TA0, TA1, TA2, TA3, -1, J, True, CurrentAreaGroup)
                                                    End If 'if moveto > 0
                                                End If
                                                ' The same 9-in-100 defender stay-put override as in
                                                ' the random branch, applied after any copy mode.
                                                If Attacker = False And prng.Next(0, 100) > 90 Then
                                                    TA1 = TA0
                                                    COS = 1
                                                End If
                                            End If 'if a > -1 then

                                        End If
                                        ' Stops at the first record accepted by the score test,
                                        ' even when its strategy index is -1.
                                        Exit For
                                    End If
                                Next

                            End If 'if random or from historical record


                            'give previous round moves to current round corps----------------------------------------------------------

                            KBS = -1
                            ' In iteration 1 of the first round, and iteration 2 of later rounds,
                            ' non-event groups are reseeded from the orders their HQ holds from
                            ' the previous turn. These override whatever the branches above chose.
                            If FOKT = 0 And (I = 1 And AreaGroupRound = 1 Or I = 2 And AreaGroupRound > 1) Then
                                If alllog = True Then
                                    AddLog("give previous round moves: " & GroupName(J))
                                End If
                                KBS = GetGroupHQ(J) 'find hq which the corps belongs to
                                If KBS > -1 Then
                                    ' The stored attack, defend and follow-up areas must all be
                                    ' within the area count before any of them is used as an
                                    ' index.
                                    If game.Data.UnitObj(KBS).AIAttack <= AreaCount And game.Data.UnitObj(KBS).AIDefend <= AreaCount And game.Data.UnitObj(KBS).AIFollowup <= AreaCount Then
                                        'this moves the lower levels to the same hq position as the last round
                                        If game.Data.UnitObj(KBS).AIAttack > -1 Then 'if penetration
                                            ' An AIAttack area flagged by AreaIsExtra is ignored,
                                            ' so the path keeps its earlier steps before being
                                            ' extended below.
                                            If AreaIsExtra(game.Data.UnitObj(KBS).AIAttack) = False Then
                                                ' The previous attack area is now held by the side
                                                ' whose turn it is, so the attack is treated as
                                                ' taken.
                                                If GetRegime(AreaOwner(game.Data.UnitObj(KBS).AIAttack)) = GetGameDataTurn() Then 'if attaretakencheck
                                                    ' If the group already stands in the taken area, it
                                                    ' advances to the follow-up area or to a random
                                                    ' neighbour. Otherwise it first moves into the
                                                    ' attack area.
                                                    If CorpsStartLoc(J) = game.Data.UnitObj(KBS).AIAttack Then 'if penetrating corp. is in same area as was previous round

                                                        ' Follow-up areas flagged by AreaIsExtra are
                                                        ' discarded, and -1 is replaced by a random
                                                        ' neighbour.
                                                        TA1 = game.Data.UnitObj(KBS).AIFollowup
                                                        If TA1 > -1 AndAlso AreaIsExtra(TA1) = True Then TA1 = -1
                                                        If TA1 = -1 Then
                                                            TA1 = GetRandomAreaNeighbour(TA0, -1, -1, -1, -1, -1, J, True, CurrentAreaGroup) 'move randommly to the furthest area on path
                                                        End If
                                                        ' Continues one random step from TA1 with no areas
                                                        ' excluded.
                                                        TA2 = GetRandomAreaNeighbour(TA1, -1, -1, -1, -1, -1, -1, True, CurrentAreaGroup) 'move randommly to the furthest area on path
                                                    Else
                                                        ' The group first moves into the taken attack area,
                                                        ' then to the follow-up area or to a random
                                                        ' neighbour of it.
                                                        TA1 = game.Data.UnitObj(KBS).AIAttack
                                                        TA2 = game.Data.UnitObj(KBS).AIFollowup
                                                        If TA2 > -1 AndAlso AreaIsExtra(TA2) = True Then TA2 = -1
                                                        If TA2 = -1 Then
                                                            TA2 = GetRandomAreaNeighbour(TA1, -1, -1, -1, -1, -1, J, True, CurrentAreaGroup) 'top = forward position
                                                        End If 'is is at top, give corups at highest level new area
                                                    End If
                                                Else 'noe roundhqs a/d are in enemy zone even if hq is not
                                                    ' The attack area is not yet held, so the group
                                                    ' keeps attacking it and then heads for the
                                                    ' follow-up area.
                                                    TA1 = game.Data.UnitObj(KBS).AIAttack
                                                    TA2 = game.Data.UnitObj(KBS).AIFollowup
                                                    If TA2 > -1 AndAlso AreaIsExtra(TA2) = True Then TA2 = -1
                                                    If TA2 = -1 Then
                                                        TA2 = GetRandomAreaNeighbour(TA1, -1, -1, -1, -1, -1, J, True, CurrentAreaGroup) 'move randommly to the furthest area on path
                                                    End If
                                                End If
                                            End If

                                        ElseIf game.Data.UnitObj(KBS).AIDefend > -1 Then
                                            ' Defend orders apply only when no attack area is
                                            ' stored and the defend area is not flagged by
                                            ' AreaIsExtra.
                                            If AreaIsExtra(game.Data.UnitObj(KBS).AIDefend) = False Then
                                                ' A defend area still held by the side whose turn it
                                                ' is means both early steps stay on it.
                                                If GetRegime(AreaOwner(game.Data.UnitObj(KBS).AIDefend)) = GetGameDataTurn() Then 'if aredefendtakencheck = true
                                                    TA1 = game.Data.UnitObj(KBS).AIDefend
                                                    TA2 = game.Data.UnitObj(KBS).AIDefend
                                                ElseIf 3 = game.Data.UnitObj(KBS).AIAttackStyle Then

                                                    ' With attack style 3, a lost defend area becomes
                                                    ' the first step and the stored attack area the
                                                    ' second; -1 or flagged second steps become a random
                                                    ' neighbour.
                                                    TA1 = game.Data.UnitObj(KBS).AIDefend
                                                    TA2 = game.Data.UnitObj(KBS).AIAttack

                                                    If TA2 > -1 AndAlso AreaIsExtra(TA2) = True Then TA2 = -1
                                                    If TA2 = -1 Then
                                                        TA2 = GetRandomAreaNeighbour(TA1, -1, -1, -1, -1, -1, J, True, CurrentAreaGroup) 'move randommly to the furthest area on path
                                                    End If
                                                Else
                                                    ' Otherwise the lost defend area is abandoned for
                                                    ' two random steps from the start area.
                                                    TA1 = GetRandomAreaNeighbour(TA0, -1, -1, -1, -1, -1, J, True, CurrentAreaGroup)
                                                    TA2 = GetRandomAreaNeighbour(TA1, -1, -1, -1, -1, -1, J, True, CurrentAreaGroup)
                                                End If
                                            End If
                                        End If

                                        ' Extends the path to five steps with random neighbours,
                                        ' excluding nothing. A step that returns 0 or less stops
                                        ' the chain.
                                        If TA2 > 0 Then
                                            TA3 = GetRandomAreaNeighbour(TA2, -1, -1, -1, -1, -1, J, True, CurrentAreaGroup)
                                            If TA3 > 0 Then
                                                TA4 = GetRandomAreaNeighbour(TA3, -1, -1, -1, -1, -1, J, True, CurrentAreaGroup)
                                                If TA4 > 0 Then
                                                    TA5 = GetRandomAreaNeighbour(TA4, -1, -1, -1, -1, -1, J, True, CurrentAreaGroup)
                                                End If 'if moveto > 0
                                            End If 'if b > 0
                                        End If 'if st > 0


                                        ' The stance comes from the HQ's previous attack style and
                                        ' is raised to 1 if lower.
                                        COS = game.Data.UnitObj(KBS).AIAttackStyle

                                        If COS < 1 Then
                                            COS = 1
                                        End If

                                    End If 'if can be found a position it can defeend
                                End If
                            ElseIf FOKT = 0 And (I = 1 And AreaGroupRound > 1) Then 'if iteration = 1 and areagroupround > 1
                                'corups moving with last areagroupround
                                If alllog = True Then
                                    AddLog("from last areagroupround: " & GroupName(J))
                                End If
                                ' In iteration 1 of later rounds, path, stance and attacker
                                ' records are copied from the previous round's combined winners.
                                ' Each lookup that finds nothing leaves the earlier value in
                                ' place.
                                KBS = AllAreaStrategy(AreaGroupRound - 1).FindNr(J, -1, -1, -1, -1, -1)
                                If KBS > -1 Then
                                    TA1 = AllAreaStrategy(AreaGroupRound - 1).Data1(KBS)
                                    TA2 = AllAreaStrategy(AreaGroupRound - 1).Data2(KBS)
                                    TA3 = AllAreaStrategy(AreaGroupRound - 1).Data3(KBS)
                                    TA4 = AllAreaStrategy(AreaGroupRound - 1).Data4(KBS)
                                    TA5 = AllAreaStrategy(AreaGroupRound - 1).Data5(KBS)
                                End If
                                KBS = AllAreaStrategy(AreaGroupRound - 1).FindNr(J + 99000, -1, -1, -1, -1, -1)
                                If KBS > -1 Then
                                    COS = AllAreaStrategy(AreaGroupRound - 1).Data1(KBS)
                                End If
                                KBS = AllAreaStrategy(AreaGroupRound - 1).FindNr(J + 199000, -1, -1, -1, -1, -1)
                                If KBS > -1 Then
                                    ATACKERID = AllAreaStrategy(AreaGroupRound - 1).Data1(KBS)
                                End If
                            End If

                            ' Groups with GroupType above 5 always get stance 1.
                            If GroupType(J) > 5 Then
                                COS = 1
                            End If

                            ' Forces stance 3 when the first step enters an area whose owner is
                            ' -1. When the first step stays on own ground, it also forces stance 3
                            ' if the second area, or the third after an own second area, has owner
                            ' -1.
                            If TA1 > -1 And TA0 <> TA1 Then
                                If AreaOwner(TA1) = -1 Then COS = 3 'attack enemoty
                                If TA1 > -1 AndAlso AreaOwner(TA1) = game.Data.Turn And TA1 <> TA2 Then
                                    If AreaOwner(TA2) = -1 Then COS = 3 'attack enemoty
                                    If AreaOwner(TA2) = game.Data.Turn AndAlso TA3 > -1 AndAlso AreaOwner(TA3) = -1 Then COS = 3
                                End If
                            End If
                            ' Fills unset (zero) steps with the previous step. For example, TA1 =
                            ' 7 and TA2..TA5 = 0 become 7, 7, 7, 7, and a fully unset path stays
                            ' at the start area.
                            If TA1 = 0 Then TA1 = TA0
                            If TA2 = 0 Then TA2 = TA1
                            If TA3 = 0 Then TA3 = TA2
                            If TA4 = 0 Then TA4 = TA3
                            If TA5 = 0 Then TA5 = TA4

                            ' TempGroupTarget keeps the first step of the current candidate for
                            ' each group.
                            TempGroupTarget(J) = TA1
                            TA0 = CorpsStartLoc(J)
                            ' An AreaSteps value of 0 or above 99 between different areas is
                            ' treated as unreachable. The whole move is then reset to staying at
                            ' the start area.
                            If (AreaSteps(TA0, TA1) = 0 Or AreaSteps(TA0, TA1) > 99) And TA0 <> TA1 Then
                                If alllog = True Then
                                    AddLog("error override. stay put: " & GroupName(J))
                                End If
                                TA1 = TA0
                                TA2 = TA0
                                TA3 = TA0
                                TA4 = TA0
                                TA5 = TA0
                                TempGroupTarget(J) = TA0
                            End If
                            ' A stationary first step always means stance 1, whatever was chosen
                            ' earlier.
                            If TA0 = TA1 Then
                                COS = 1
                            End If

                            ' Adds the path record and, under Id + 99000, the stance record; both
                            ' carry weight 1.
                            NewStrategy.Add(J, 1, TA1, TA2, TA3, TA4, TA5, False, False)
                            NewStrategy.Add(J + 99000, 1, COS, 0, 0, 0, 0, False, False)

                        End If
                    Next J '---------- end of corup loop = all units have been assigned --------

                    ' A second pass adds an attacker record for every group in the area group,
                    ' including those skipped by the candidate loop. GetHighestFuzzyVPGroup
                    ' supplies the attacker id.
                    For J = 0 To GroupCounter

                        If AreaGroup(CorpsStartLoc(J)) = CurrentAreaGroup Then 'if in areagroup
                            ATACKERID = GetHighestFuzzyVPGroup(J)
                            NewStrategy.Add(J + 199000, 1, ATACKERID, 0, 0, 0, 0, False, False)
                        End If
                    Next J

                    ' ================== get move score =========================

                    CurrentScore = GetStrategyScore(NewStrategy, False, I / GBR)

                    ' The score passed I / GBR, the share of the budget used so far (0 to 1),
                    ' along with the candidate.
                    If alllog = True Then AddLog("SCORE ====> " & Str(CurrentScore))
                    ' A candidate whose score exactly equals the current best is not stored.
                    ' HistoryMoveCounter still advances, so its HistoryMove slot stays empty.
                    If CurrentScore <> BestScore Then
                        HistoryMove(HistoryMoveCounter) = NewStrategy
                        HistoryScoreList.Add(HistoryMoveCounter, CurrentScore, 0, 0, 0, 0, 0, False, False)
                    End If
                    ' The counter advances on every iteration, so history indices match iteration
                    ' order.
                    HistoryMoveCounter += 1

                    ' The list is re-sorted after every insert; the normalisation and trimming
                    ' code read index 0 as the lowest score and Counter as the highest.
                    HistoryScoreList.Sort()
                    ' Picks a position in the first half of the sorted list. For example, Counter
                    ' 500 and a draw of 60 give 0.6 × 0.5 × 500 = 150.
                    TA0 = prng.Next(0, 100) / 100 * 0.5 * HistoryScoreList.Counter
                    TA1 = HistoryScoreList.Id(TA0)

                    ' Once the pool passes 450 entries, the entry picked in its lower half is
                    ' removed by id, so the pool stays near that size.
                    If HistoryScoreList.Counter > 450 Then
                        If alllog = True Then
                            AddLog("REMOVING NR " & Str(TA1) & " with score " & Str(HistoryScoreList.Weight(TA0)))
                        End If
                        HistoryScoreList.Remove(TA1)
                    End If

                    ' Only a strictly higher score replaces the best, so the earliest candidate
                    ' wins ties.
                    If CurrentScore > BestScore Then
                        If alllog = True Then
                            AddLog("NEW BEST SCORE = " & Str(CurrentScore))
                        End If
                        BestStrategy = NewStrategy
                        BestScore = CurrentScore
                    Else
                        If alllog = True Then
                            AddLog("OLD BEST SCORE = " & Str(BestScore))
                        End If
                    End If

                    ' Summary line written every STRATEGY_MOVEDIVIDER iterations even without
                    ' alllog.
                    If I Mod STRATEGY_MOVEDIVIDER = 0 Then
                        AddLog(Str(I) & ") Bestscore=" & Str(BestScore) & ", CurrentScore = " & Str(CurrentScore))
                    End If

                End While

                ' --------- end large strategy loop ------------------

                If Not IsNothing(BestStrategy) Then
                    ' Appends this area group's winner to the round's shared list, so the list
                    ' ends the round with the winners of every area group.
                    For r = 0 To BestStrategy.Counter
                        AllAreaStrategy(AreaGroupRound).Add(BestStrategy.Id(r), BestStrategy.Weight(r), BestStrategy.Data1(r), BestStrategy.Data2(r), BestStrategy.Data3(r), BestStrategy.Data4(r), BestStrategy.Data5(r), False, False)
                    Next
                End If

                ' Full log dumps are named by round and area group.
                If FullLog = True Then
                    WriteLog("10_FindBestStrategy_02_arearound" & AreaGroupRound.ToString & "_" & CurrentAreaGroup.ToString)
                End If

                LogCounter = -1
            Next CurrentAreaGroup

        End While

        '========================================================================
        'System.Random area offensive
        '=========================================================================


        If ROUNDS > 0 Then
            ' Refinement pass: each group's move is varied one step at a time around the best
            ' strategy, and a variant is kept only if it scores higher.
            AddLog("START SYSTEMATICAL CORTEX")
            ' CorpsStrategic flags are rebuilt for every trial; CTG keeps the flags of the best
            ' trial so far.
            ReDim CorpsStrategic(GroupCounter)
            ' The air capacity of the regime's best cap HQ sets the strength budget for strategic
            ' flags below; with no such HQ it stays 0.
            TA1 = GetBestCapHQ(game.Data.Turn)
            If TA1 > -1 Then
                CAPAIR = game.Data.UnitObj(TA1).AirCap
            End If
            ReDim CTG(GroupCounter)
            ROL = 0
            ' ROL is the path step being refined: 1 varies the first area, 2 the second, and so
            ' on. Later steps are overwritten with the new area.
            For ROL = 1 To ROUNDS
                J = -1
                CT = -1
                IYY = 9999
                GOLOCALLOT = 0
                success = 1
                ' Each pass of this While tests one candidate area for one group. success = 1
                ' keeps it going; a pass that changes nothing ends the sweep for this ROL.
                While success = 1
                    success = 0
                    'get best score for each position of each corup step by step

                    CurrentStrategy = New SimpleList
                    ' Every trial starts from a fresh copy of the current best. Changes from one
                    ' trial therefore never leak into the next, and an accepted trial simply
                    ' becomes the new base.
                    For r = 0 To BestStrategy.Counter
                        CurrentStrategy.Add(BestStrategy.Id(r), BestStrategy.Weight(r), BestStrategy.Data1(r), BestStrategy.Data2(r), BestStrategy.Data3(r), BestStrategy.Data4(r), BestStrategy.Data5(r), False, False)
                    Next
                    ' J starts at group 0 for each ROL.
                    If J = -1 Then
                        J += 1
                    End If
                    ' Finds this group's path record. If it is missing, success stays 0 and the
                    ' sweep for this ROL ends at this group.
                    TA0 = CurrentStrategy.FindNr(J, -1, -1, -1, -1, -1)
                    If TA0 > -1 Then
                        ' GOLOCALLOT is one more than the number of supply-border neighbours of
                        ' the area the varied step starts from. Start area for ROL 1, first step
                        ' for ROL 2, and so on.
                        If ROL = 1 Then
                            GOLOCALLOT = 1 + AreaSupplyBorderCount(CorpsStartLoc(J))
                        End If
                        If ROL = 2 Then
                            GOLOCALLOT = 1 + AreaSupplyBorderCount(CurrentStrategy.Data1(TA0))
                        End If
                        If ROL = 3 Then
                            GOLOCALLOT = 1 + AreaSupplyBorderCount(CurrentStrategy.Data2(TA0))
                        End If
                        If ROL = 4 Then
                            GOLOCALLOT = 1 + AreaSupplyBorderCount(CurrentStrategy.Data3(TA0))
                        End If
                        If ROL = 5 Then
                            GOLOCALLOT = 1 + AreaSupplyBorderCount(CurrentStrategy.Data4(TA0))
                        End If
                        ' Once the candidates of the current group are used up, moves to the next
                        ' group and recomputes its neighbour count.
                        If CT >= GOLOCALLOT Then 'if last step
                            J += 1
                            TA0 = CurrentStrategy.FindNr(J, -1, -1, -1, -1, -1)
                            If J <= GroupCounter And TA0 > -1 Then
                                If ROL = 1 Then
                                    GOLOCALLOT = 1 + AreaSupplyBorderCount(CorpsStartLoc(J))
                                End If
                                If ROL = 2 Then
                                    GOLOCALLOT = 1 + AreaSupplyBorderCount(CurrentStrategy.Data1(TA0))
                                End If
                                If ROL = 3 Then
                                    GOLOCALLOT = 1 + AreaSupplyBorderCount(CurrentStrategy.Data2(TA0))
                                End If
                                If ROL = 4 Then
                                    GOLOCALLOT = 1 + AreaSupplyBorderCount(CurrentStrategy.Data3(TA0))
                                End If
                                If ROL = 5 Then
                                    GOLOCALLOT = 1 + AreaSupplyBorderCount(CurrentStrategy.Data4(TA0))
                                End If
                            End If
                            ' -1 so the next increment tries candidate 0 first.
                            CT = -1 'to set to accept ct = 0
                        End If
                        ' Past GroupCounter, or at a group without a path record, success stays 0
                        ' and this ROL ends.
                        If J <= GroupCounter And TA0 > -1 Then

                            ' TA1 is reused here as a flag: 1 when the group's HQ has a scripted
                            ' attack or defend target.
                            TA1 = 0
                            K = -1
                            If TempGroupHQ(J) > -1 Then
                                K = game.Data.UnitObj(TempGroupHQ(J)).Historical
                                If K > -1 Then
                                    If game.Data.HistoricalUnitObj(K).TempAttack > -1 Or game.Data.HistoricalUnitObj(K).TempDefend > -1 Then
                                        TA1 = 1 'move to pre-attack or pre-defend position
                                    End If
                                End If
                            End If
                            'ai is forced to strategic decision if not, move is not done (assumes a later global strategic decision is made)
                            If TA1 = 0 And Not ((ROL > 1 And CorpsStartLoc(J) = CurrentStrategy.Data1(TA0)) Or (ROL > 2 And CurrentStrategy.Data2(TA0) = CurrentStrategy.Data1(TA0))) Then
                                ' Groups with a scripted target are never refined, nor is a step
                                ' that follows one where the group stood still. Both cases set CT
                                ' to GOLOCALLOT so the next pass moves on.
                                If Not ((ROL > 3 And CurrentStrategy.Data2(TA0) = CurrentStrategy.Data3(TA0)) Or (ROL > 4 And CurrentStrategy.Data3(TA0) = CurrentStrategy.Data4(TA0))) Then
                                    ' CT runs from 0 to GOLOCALLOT - 1 as the neighbour index
                                    ' passed to AreaSupplyBorder. At CT = GOLOCALLOT the area
                                    ' itself is tried. A group with 3 neighbours thus gets 5
                                    ' trials.
                                    CT += 1
                                    ' The last trial keeps the step in its starting area, with
                                    ' stance 1 for ROL 1.
                                    If CT > GOLOCALLOT - 1 And TA0 > -1 Then
                                        If ROL = 1 Then
                                            TA3 = CorpsStartLoc(J)
                                        End If
                                        If ROL = 2 Then
                                            TA4 = CurrentStrategy.Data1(TA0)
                                        End If
                                        If ROL = 3 Then
                                            TA5 = CurrentStrategy.Data2(TA0)
                                        End If
                                        If ROL = 4 Then
                                            TA6 = CurrentStrategy.Data3(TA0)
                                        End If
                                        If ROL = 5 Then
                                            RANDOMASP = CurrentStrategy.Data4(TA0)
                                        End If
                                        If ROL = 1 Then
                                            COS = 1
                                        End If
                                    Else

                                        'give extra to nearby corups, and remove attack position
                                        If ROL = 1 Then
                                            ' Candidate CT is the CT-th supply-border neighbour of
                                            ' the step's starting area; for ROL 1 the stance
                                            ' becomes 3.
                                            TA3 = AreaSupplyBorder(CorpsStartLoc(J), CT)
                                        End If
                                        If ROL >= 2 Then
                                            ' Re-finds the record index because TA0 may have been
                                            ' reassigned since the lookup above.
                                            TA0 = CurrentStrategy.FindNr(J, -1, -1, -1, -1, -1)
                                        End If
                                        If TA0 > -1 Then
                                            If ROL = 2 Then
                                                TA4 = AreaSupplyBorder(CurrentStrategy.Data1(TA0), CT)
                                            End If
                                            If ROL = 3 Then
                                                TA5 = AreaSupplyBorder(CurrentStrategy.Data2(TA0), CT)
                                            End If
                                            If ROL = 4 Then
                                                TA6 = AreaSupplyBorder(CurrentStrategy.Data3(TA0), CT)
                                            End If
                                            If ROL = 5 Then
                                                RANDOMASP = AreaSupplyBorder(CurrentStrategy.Data4(TA0), CT)
                                            End If
                                        End If
                                        If ROL = 1 Then
                                            COS = 3
                                        End If
                                    End If

                                    ' The new area replaces the varied step and every later one,
                                    ' so the remaining path stays put there. For example, ROL 2
                                    ' with area 12 sets Data2..Data5 to 12.
                                    If TA0 > -1 Then
                                        'change allocation and score
                                        If ROL = 1 Then
                                            CurrentStrategy.Data1(TA0) = TA3
                                            CurrentStrategy.Data2(TA0) = TA3
                                            CurrentStrategy.Data3(TA0) = TA3
                                            CurrentStrategy.Data4(TA0) = TA3
                                            CurrentStrategy.Data5(TA0) = TA3
                                        ElseIf ROL = 2 Then
                                            CurrentStrategy.Data2(TA0) = TA4
                                            CurrentStrategy.Data3(TA0) = TA4
                                            CurrentStrategy.Data4(TA0) = TA4
                                            CurrentStrategy.Data5(TA0) = TA4
                                        ElseIf ROL = 3 Then
                                            CurrentStrategy.Data3(TA0) = TA5
                                            CurrentStrategy.Data4(TA0) = TA5
                                            CurrentStrategy.Data5(TA0) = TA5
                                        ElseIf ROL = 4 Then
                                            CurrentStrategy.Data4(TA0) = TA6
                                            CurrentStrategy.Data5(TA0) = TA6
                                        ElseIf ROL = 5 Then
                                            CurrentStrategy.Data5(TA0) = RANDOMASP
                                        End If
                                        ' Only ROL 1 also rewrites the stance record.
                                        If ROL = 1 Then
                                            TA0 = CurrentStrategy.FindNr(J + 99000, -1, -1, -1, -1, -1)
                                            If TA0 > -1 Then
                                                CurrentStrategy.Data1(TA0) = COS
                                            End If
                                        End If

                                        ' Scoring in this phase uses area group 1.
                                        CurrentAreaGroup = 1
                                        ReDim CorpsStrategic(GroupCounter)
                                        ' The budget for strategic flags is air capacity divided
                                        ' by 50. For example, 500 gives 10.
                                        GOLOCALLINE = CInt(CAPAIR / 50)
                                        ' Half the time the trial starts from the best flags found
                                        ' so far and the budget becomes -1. Only groups whose
                                        ' start strength is below -1 can then be flagged.
                                        If Rnd() < 0.5 Then
                                            For TA0 = 0 To GroupCounter
                                                CorpsStrategic(TA0) = CTG(TA0)
                                            Next
                                            GOLOCALLINE = -1
                                        End If

                                        ' Half the time up to 0 to 99 random groups are tried. A
                                        ' group is flagged if its start strength is below the
                                        ' remaining budget and its GroupType is 5 or less. For
                                        ' example, budget 10 and strength 4 flag the group and
                                        ' leave 6.
                                        TA0 = 0
                                        KBS = CInt(Rnd() * 99)
                                        If Rnd() < 0.5 Then
                                            While TA0 < KBS
                                                TA0 += 1
                                                L = CInt(Int(Rnd() * (GroupCounter + 1)))
                                                If corpsstartStrength(L) < GOLOCALLINE And GroupType(L) <= 5 Then
                                                    CorpsStrategic(L) = True
                                                    GOLOCALLINE -= corpsstartStrength(L)
                                                End If
                                            End While
                                        End If
                                        CurrentScore = GetStrategyScore(CurrentStrategy, False, I / GBR)
                                        If CurrentScore > BestScore Then
                                            AddLog("GROUP " & GroupName(J) & " MOVE = " & Str(CT) & "/" & Str(GOLOCALLOT))
                                            AddLog(Str(I) & ") New Bestscore=" & Str(BestScore) & ", CurrentScore = " & Str(CurrentScore))
                                            ' The trial list becomes the new best; the next pass
                                            ' builds a fresh copy, so it is not modified
                                            ' afterwards.
                                            BestStrategy = CurrentStrategy
                                            BestScore = CurrentScore
                                            For TA0 = 0 To GroupCounter
                                                If CorpsStrategic(TA0) = True Then
                                                    AddLog("GROUP " & GroupName(TA0) & " is STRATEGIC")
                                                End If
                                                CTG(TA0) = CorpsStrategic(TA0)
                                            Next
                                        End If
                                        ' Progress is shown on the first candidate of every fifth
                                        ' group.
                                        If CT = 0 And J Mod 5 = 0 Then
                                            game.EditObj.AIProgressMax = GroupCounter
                                            game.EditObj.AIProgressNow = J
                                            If AreaGroupCount > 1 Then
                                                game.EditObj.TempAIString = "Systematical finetuning. Round " & Str(ROL)
                                            Else
                                                game.EditObj.TempAIString = "Systematical finetuning. Round " & Str(ROL)
                                            End If
                                        End If
                                        ' Any tested candidate, accepted or not, keeps the sweep
                                        ' running.
                                        success = 1
                                    End If
                                Else
                                    ' Skipped groups jump straight to the end of their candidates
                                    ' so the next pass advances J.
                                    CT = GOLOCALLOT
                                    success = 1
                                End If
                            Else
                                CT = GOLOCALLOT
                                success = 1
                            End If

                        End If

                    End If
                End While
            Next
            ' Trials left CorpsStrategic holding the last trial's flags; this restores the flags
            ' of the best strategy.
            For TA0 = 0 To GroupCounter
                CorpsStrategic(TA0) = CTG(TA0)
            Next
            ' The refined best replaces the round's entry, which the final copy below reads.
            AllAreaStrategy(AreaGroupRound) = New SimpleList


            For TA0 = 0 To BestStrategy.Counter
                AllAreaStrategy(AreaGroupRound).Add(BestStrategy.Id(TA0), BestStrategy.Weight(TA0), BestStrategy.Data1(TA0), BestStrategy.Data2(TA0), BestStrategy.Data3(TA0), BestStrategy.Data4(TA0), BestStrategy.Data5(TA0), False, False)
            Next
            If FullLog = True Then
                WriteLog("10_FindBestStrategy_03_systematical_cortex")
            End If

            LogCounter = -1
        End If




        ' BestStrategy is rebuilt as a fresh copy of the last round's entry. If that entry is
        ' Nothing it stays an empty list.
        BestStrategy = New SimpleList
        If Not IsNothing(AllAreaStrategy(AreaGroupRound)) Then
            For TA0 = 0 To AllAreaStrategy(AreaGroupRound).Counter
                BestStrategy.Add(AllAreaStrategy(AreaGroupRound).Id(TA0), AllAreaStrategy(AreaGroupRound).Weight(TA0), AllAreaStrategy(AreaGroupRound).Data1(TA0), AllAreaStrategy(AreaGroupRound).Data2(TA0), AllAreaStrategy(AreaGroupRound).Data3(TA0), AllAreaStrategy(AreaGroupRound).Data4(TA0), AllAreaStrategy(AreaGroupRound).Data5(TA0), False, False)
            Next
        End If

        ' Resets CurrentAreaGroup, which the loops above leave changed.
        CurrentAreaGroup = 1
    End Sub


End Class
