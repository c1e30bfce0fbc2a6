''' <summary>
''' Builds a grid model of the current map from the shared AI object (owner, troop strength, supply
''' distances, victory points, bottlenecks and front IDs) and plays a simplified cellular-automaton
''' war on it to judge a friendly front plan. The constructor fills every matrix and records the
''' starting totals. CellularAutomatonStartXIterations then runs turns that alternate friendly
''' stance actions, enemy attacks and spreads, supply recomputation and per-front statistics written
''' back onto the AIFront objects. GetScore compares end troop and VP ratios with the start ones,
''' optionally averaged with the round snapshots in halfScore. Owner value 1 marks friendly hexes
''' and 2 enemy hexes, and supply matrices start every hex at 9999 before distances are expanded
''' from the sources.
''' </summary>
Public Class AIWorld
    ''' <summary>
    ''' Shared AI object that supplies the map, game data, tuning variables and matrix builders;
    ''' every method reads through it, and Clone passes the same reference to the copy.
    ''' </summary>
    Public ai As DC2AIClass
    ''' <summary>
    ''' Per-hex side, 1 friendly and 2 enemy. Captures flip it during the simulation, so later
    ''' supply expansion, neighbour counts and scoring see the simulated territory rather than the
    ''' real map.
    ''' </summary>
    Public owner As AIMatrix
    ''' <summary>
    ''' Per-hex front ID, starting as a clone of ai.frontMatrix. Spreads and captures write IDs into
    ''' it and enemy captures reset it to 0, while CellularAutomatonSetStats still reads
    ''' ai.frontMatrix as the original front layout.
    ''' </summary>
    Public frontline As AIMatrix
    ''' <summary>
    ''' Per-hex troop strength that the whole simulation moves, adds and subtracts; filled by
    ''' ai.SetTroopsAndAPMatrix in the constructor and then reshaped by the modifiers there.
    ''' </summary>
    Public troops As AIMatrix
    Public move As AIMatrix
    ''' <summary>
    ''' Bottleneck weight per hex, built from friendlySupply and owner. Higher values make a
    ''' friendly hex a preferred enemy target and lower the score of a hex as a destination when
    ''' friendly troops spread out.
    ''' </summary>
    Public friendlyBottleneck As AIMatrix
    ''' <summary>
    ''' Pocket number for each unsupplied friendly hex and 0 elsewhere; written by
    ''' EncirclementSizesFriendly and read by MagicRetreatsFriendly.
    ''' </summary>
    Public encircleId As AIMatrix
    ''' <summary>
    ''' One entry per pocket number, whose Weight holds the pocket's hex count.
    ''' </summary>
    Public encircleSize As SimpleList
    Public vp As AIMatrix
    ''' <summary>
    ''' Distance to the friendly supply sources, where lower means closer and 9999 is the starting
    ''' value. The pocket and retreat steps use 999 as their out-of-supply cutoff, and the
    ''' supply-range variables split the lower values into tiers.
    ''' </summary>
    Public friendlySupply As AIMatrix
    ''' <summary>
    ''' Second friendly distance matrix built with route rules; CellularAutomatonFallBack moves
    ''' troops down its values.
    ''' </summary>
    Public friendlySupplyRoute As AIMatrix
    Public enemySupply As AIMatrix
    ''' <summary>
    ''' Totals taken by SetStartValues. The enemy ones are raised to at least 1 so GetScore can
    ''' divide by them.
    ''' </summary>
    Public startFriendlyTroops As Integer
    Public startEnemyTroops As Integer
    Public startFriendlyVP As Integer
    Public startEnemyVP As Integer
    ''' <summary>
    ''' Per-round score snapshots indexed 0 to 99. The value -999999 marks an empty slot, and such
    ''' slots are left out of GetScore's average.
    ''' </summary>
    Public halfScore(99) As Integer
    Public AbsoluteFriendlyMod As Single
    ''' <summary>
    ''' Multiplier on friendly strength, applied in the constructor and again to reserves in
    ''' CellularAutomatonReserveDelivery.
    ''' </summary>
    Public FriendlyMod As Single
    ''' <summary>
    ''' Share of friendly troops within maximum supply range at the start, set by SetStartValues.
    ''' </summary>
    Public InitialPercentageInSupply As Integer
    Public frontList As AIFrontList
    ''' <summary>
    ''' Counts simulated turns across all calls to CellularAutomatonStartXIterations. Unlike the
    ''' per-call iteration number it never resets, and it drives first-run-only steps, enemy attack
    ''' strength and river crossing.
    ''' </summary>
    Public run As Integer = 0
    ''' <summary>
    ''' Counts subformations by Qty: those whose type has AIRoleScore(10) above 0 add to both the
    ''' offensive sum and the total, and the rest add to the total only. The share is scaled to
    ''' 0-100 and rounded when it is converted to Integer. Example: 30 offensive out of 120 gives
    ''' 25, and 2 out of 3 gives 66.67, returned as 67.
    ''' </summary>
    Public Function UnitOffensiveModifier(ByVal unr As Integer) As Integer
        'Returns the percentage (0-100) of offensive subformations in the unit
        Dim offens As Integer = 0
        Dim points As Integer = 0
        ' SFCount is used as an inclusive upper index, so the loop visits SFList(0) through
        ' SFList(SFCount).
        For n = 0 To ai.game.Data.UnitObj(unr).SFCount
            Dim sfnr = ai.game.Data.UnitObj(unr).SFList(n)
            Dim typnr = ai.game.Data.SFObj(sfnr).Type
            If ai.game.Data.SFTypeObj(typnr).AIRoleScore(10) > 0 Then
                points = points + ai.game.Data.SFObj(sfnr).Qty
                offens = offens + ai.game.Data.SFObj(sfnr).Qty
            Else
                points = points + ai.game.Data.SFObj(sfnr).Qty
            End If
        Next
        Dim tempscore As Single = (offens / points) * 100
        UnitOffensiveModifier = tempscore
    End Function
    ''' <summary>
    ''' Order matters: owner must exist before the bottleneck average and troop modifiers read it;
    ''' troops must be final before supply, bottleneck and start values are derived; and
    ''' friendlySupply must exist before the bottleneck matrix uses it. tFriendlyMod multiplies
    ''' friendly troops, and ModifyForUnitRatio scales friendly front hexes by their front's
    ''' unit-count ratio.
    ''' </summary>
    Public Sub New(ByRef tai As DC2AIClass, ByVal tfrontList As AIFrontList, Optional ByVal tFriendlyMod As Single = 1, Optional ByVal tAbsoluteFriendlyMod As Single = 0, Optional ByVal ModifyForUnitRatio As Boolean = False)
        'create world-matrix
        ai = tai
        frontList = tfrontList
        ' The simulation edits this clone instead of ai.frontMatrix, which
        ' CellularAutomatonSetStats later reads as the original front layout.
        frontline = ai.frontMatrix.Clone
        SetOwner()

        ' Average of ai.enemyBoostMatrix over enemy hexes that hold units, used below as the
        ' baseline for strengthening or weakening enemy hexes.
        Dim averageofmap As Integer = 0
        Dim maxonmap As Integer = 0
        Dim qtyonmap As Integer = 0
        If ai.VAR_STRATEGIC_WEAKNESS_AT_BOTTLENECK = True Then
            For x = 0 To ai.map.MapWidth
                For y = 0 To ai.map.MapHeight
                    If owner.Value(x, y) = 2 Then
                        If ai.map.HexObj(x, y).UnitCounter > -1 Then
                            qtyonmap = qtyonmap + 1
                            If ai.enemyBoostMatrix.Value(x, y) > maxonmap Then
                                maxonmap = ai.enemyBoostMatrix.Value(x, y)
                            End If
                            averageofmap = averageofmap + ai.enemyBoostMatrix.Value(x, y)
                        End If
                    End If
                Next
            Next
            If qtyonmap > 0 Then
                ' The Integer assignment rounds the quotient: a sum of 50 over 4 hexes gives 12.5,
                ' which is stored as 12 under VB's round-half-to-even rule.
                averageofmap = averageofmap / qtyonmap
            End If
        End If

        'create strength-matrix
        ai.SetTroopsAndAPMatrix(troops, move, ai.map.MapWidth, ai.map.MapHeight, 0, 0, frontList, -1, False, False, frontline, -1, True)

        ' Stored so CellularAutomatonReserveDelivery applies the same friendly multiplier to
        ' reserves that arrive later.
        FriendlyMod = tFriendlyMod
        AbsoluteFriendlyMod = tAbsoluteFriendlyMod
        For x = 0 To ai.map.MapWidth
            For y = 0 To ai.map.MapHeight
                'Add troops based on ingame-event
                If ai.CustomCalls.HasCustumCalls Then
                    ' Scenario rules may add troops per hex. The hook receives the current value,
                    ' and its result is added to it rather than replacing it.
                    troops.Value(x, y) += ai.CustomCalls.CustomRuleWorld_ExtraTroopsOnHex(x, y, troops.Value(x, y))
                End If

                'strengthen friendlies by percentage to simulate 2-players=1-player situation
                If owner.Value(x, y) = 1 Then
                    troops.Value(x, y) = CSng(troops.Value(x, y) * FriendlyMod)
                End If
                'modify world according to unitpercentage filled-in on front
                If owner.Value(x, y) = 1 And ModifyForUnitRatio = True And frontline.Value(x, y) > 0 Then
                    ' The front's ratio is clamped to 0.2-1, so a hex can lose at most 80%.
                    ' Example: 400 troops with ratio 0.5 become 200, with ratio 0.1 they become
                    ' 80, and ratios above 1 leave them unchanged.
                    troops.Value(x, y) = CInt(troops.Value(x, y) * Math.Max(0.2, Math.Min(1, frontList.Front(frontList.GetFrontNr(frontline.Value(x, y))).UnitCountRatio)))
                End If
                If owner.Value(x, y) = 2 Then
                    Dim troopz = troops.Value(x, y)
                    ' Enemy hexes are scaled by how far their boost value sits above the map
                    ' average. With an average of 10: boost 60 gives a difference of 50, at least
                    ' 5 times the average, so troops are multiplied by 1.5; boost 100 (difference
                    ' 90) doubles them; a difference from 0 to 29 leaves them unchanged; boost 5
                    ' (difference -5) cuts them to 75%.
                    If ai.VAR_STRATEGIC_WEAKNESS_AT_BOTTLENECK = True And troopz > 0 And averageofmap > 0 Then
                        Dim pointdiff = ai.enemyBoostMatrix.Value(x, y) - averageofmap
                        If pointdiff >= (averageofmap * 9) Then
                            troopz = troopz * 2
                        ElseIf pointdiff >= (averageofmap * 7) Then
                            troopz = troopz * 1.75
                        ElseIf pointdiff >= (averageofmap * 5) Then
                            troopz = troopz * 1.5
                        ElseIf pointdiff >= (averageofmap * 3) Then
                            troopz = troopz * 1.25
                        ElseIf pointdiff >= 0 Then
                            'unchanged
                        ElseIf pointdiff <= 0 Then
                            troopz = troopz * 0.75
                        End If
                        troops.Value(x, y) = troopz
                    End If
                End If

                'modify world according to enemy offensive/defensive forces.
                If owner.Value(x, y) = 2 Then
                    Dim tempsco As Integer = 0
                    Dim tempcnt As Integer = 0
                    For n = 0 To ai.map.HexObj(x, y).UnitCounter
                        Dim unr = ai.map.HexObj(x, y).UnitList(n)
                        If ai.game.HandyFunctionsObj.HasUnitlandSF(unr) = True Then
                            tempsco = tempsco + UnitOffensiveModifier(unr)
                            tempcnt = tempcnt + 1
                        End If
                    Next
                    If tempcnt > 0 And tempsco > 0 Then
                        tempsco = tempsco / tempcnt
                    End If
                End If
            Next
        Next
        'rand 0 edges
        For x = 0 To ai.map.MapWidth
            For y = 0 To ai.map.MapHeight
                ' Edge damping. The three conditions are independent, so a hex matching two rings
                ' is divided twice. On a large map (1,5) is halved, (0,5) is quartered, and (0,1)
                ' is divided by 4 and then by 2, ending at one eighth.
                If x = 0 Or y = 0 Or x = ai.map.MapWidth Or y = ai.map.MapHeight Then
                    troops.Value(x, y) = troops.Value(x, y) / 4
                End If
                If x = 1 Or y = 1 Or x = ai.map.MapWidth - 1 Or y = ai.map.MapHeight - 1 Then
                    troops.Value(x, y) = troops.Value(x, y) / 2
                End If
                If x = 2 Or y = 2 Or x = ai.map.MapWidth - 2 Or y = ai.map.MapHeight - 2 Then
                    troops.Value(x, y) = troops.Value(x, y) / 1.5
                End If
            Next
        Next
        'create victory-matrix
        vp = ai.SetVPMatrix

        'create supply-matrix
        'create matrix with supply-range
        'extrapolate matrix to whole map;
        CellularAutomatonSetFriendlySupply()
        ' All three supply matrices are rebuilt from their seeds. They must exist before
        ' friendlyBottleneck and SetStartValues read friendlySupply.
        CellularAutomatonSetFriendlySupplyRoute()
        CellularAutomatonSetEnemySupply()

        'create bottleneck-matrix
        friendlyBottleneck = ai.SetFriendlyBottleNeckMatrix(Nothing, friendlySupply, owner, False, 2, Nothing)
        'set start-values
        SetStartValues()

        ' All 100 slots start as the empty marker, so GetScore averages only the rounds that
        ' SetHalfScore fills later.
        For n = 0 To 99
            halfScore(n) = -999999
        Next
    End Sub

    ''' <summary>
    ''' Empty constructor used by Clone to get a shell that it then fills field by field; no matrix
    ''' is created here.
    ''' </summary>
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Copies owner, frontline, troops, move and the three supply matrices with Clone, plus the
    ''' start totals and halfScore; vp is assigned without Clone. frontList, friendlyBottleneck, the
    ''' encirclement data, the modifiers and InitialPercentageInSupply keep their default values in
    ''' the copy, and run starts again at 0.
    ''' </summary>
    Public Function Clone() As AIWorld
        Dim tempWorld As New AIWorld
        tempWorld.ai = ai
        tempWorld.owner = owner.Clone
        tempWorld.frontline = frontline.Clone
        tempWorld.troops = troops.Clone
        tempWorld.move = move.Clone
        tempWorld.friendlySupply = friendlySupply.Clone
        tempWorld.friendlySupplyRoute = friendlySupplyRoute.Clone
        tempWorld.enemySupply = enemySupply.Clone
        tempWorld.startEnemyTroops = startEnemyTroops
        tempWorld.startFriendlyTroops = startFriendlyTroops
        tempWorld.startEnemyVP = startEnemyVP
        tempWorld.startFriendlyVP = startFriendlyVP
        tempWorld.vp = vp
        For n = 0 To 99
            tempWorld.halfScore(n) = halfScore(n)
        Next
        Clone = tempWorld
    End Function
    ''' <summary>
    ''' Stores the current position's score for round tround, which must be 0 to 99. Passing
    ''' halfscoreCalc True stops GetScore from folding the existing snapshots into the stored value.
    ''' </summary>
    Public Sub SetHalfScore(ByVal tround As Integer, ByVal tPlan As AIFrontList)
        halfScore(tround) = GetScore("", False, tPlan, True)
    End Sub
    ''' <summary>
    ''' Sums VP, troops and in-supply manpower per side from owner, troops and friendlySupply, so it
    ''' must run after those are built. VP per hex is the map VP plus the AIVP layer 0 value of the
    ''' regime from ai.GetGameDataTurn, counted only when that sum is positive. Always returns 0.
    ''' </summary>
    Public Function SetStartValues() As Integer
        Dim errorCode As Integer = 0
        Dim enemyTroops As Integer = 0
        Dim friendlyTroops As Integer = 0
        Dim ManpowerInSupply As Integer = 0
        Dim friendlyVP As Integer = 0
        Dim enemyVP As Integer = 0

        For x = 0 To ai.map.MapWidth
            For y = 0 To ai.map.MapHeight
                If owner.Value(x, y) = 1 Then
                    If ai.map.HexObj(x, y).VP + ai.game.Data.RegimeObj(ai.GetGameDataTurn).AIVP(0).Value(x, y) > 0 Then
                        friendlyVP = friendlyVP + ai.map.HexObj(x, y).VP + ai.game.Data.RegimeObj(ai.GetGameDataTurn).AIVP(0).Value(x, y)
                    End If
                    If troops.Value(x, y) > 0 Then
                        friendlyTroops = friendlyTroops + troops.Value(x, y)
                    End If
                    ' Friendly troops count as in supply when their hex lies within
                    ' VAR_SUPPLY_MAXIMUM_RANGE.
                    If friendlySupply.Value(x, y) <= ai.VAR_SUPPLY_MAXIMUM_RANGE Then
                        ManpowerInSupply = ManpowerInSupply + troops.Value(x, y)
                    End If
                ElseIf owner.Value(x, y) = 2 Then
                    If ai.map.HexObj(x, y).VP + ai.game.Data.RegimeObj(ai.GetGameDataTurn).AIVP(0).Value(x, y) > 0 Then
                        enemyVP = enemyVP + ai.map.HexObj(x, y).VP + ai.game.Data.RegimeObj(ai.GetGameDataTurn).AIVP(0).Value(x, y)
                    End If
                    If troops.Value(x, y) > 0 Then
                        enemyTroops = enemyTroops + troops.Value(x, y)
                    End If
                End If
            Next
        Next
        ' Percentage of friendly troops within supply range; for example, 600 of 800 gives 75.
        ' Math.Max keeps a side with no troops from dividing by zero.
        InitialPercentageInSupply = (ManpowerInSupply * 100) / Math.Max(1, friendlyTroops)
        ' Floors of 1 keep GetScore's ratio divisions defined when the enemy has no troops or no
        ' VP at the start.
        If enemyTroops = 0 Then enemyTroops = 1
        If enemyVP = 0 Then enemyVP = 1
        startFriendlyTroops = friendlyTroops
        startEnemyTroops = enemyTroops
        startFriendlyVP = friendlyVP
        startEnemyVP = enemyVP
        SetStartValues = errorCode
    End Function
    ''' <summary>
    ''' Scores the current simulated state against the start, where each component is 100 times the
    ''' change in a friendly-to-enemy ratio. Example: troops start at 1000/500 = 2.0 and end at
    ''' 900/300 = 3.0, giving +100; VP start at 10/20 = 0.5 and end at 15/15 = 1.0, giving +50; the
    ''' total is 150. With DoLog set it also writes a report of both components, the round snapshots
    ''' and every front in plan.
    ''' </summary>
    Public Function GetScore(ByVal logFileName As String, ByVal DoLog As Boolean, ByVal plan As AIFrontList, ByVal halfscoreCalc As Boolean) As Integer
        Dim tempScore As Integer = 0

        Dim enemyTroops As Integer = 0
        Dim friendlyTroops As Integer = 0
        Dim friendlyVP As Integer = 0
        Dim enemyVP As Integer = 0
        For x = 0 To ai.map.MapWidth
            For y = 0 To ai.map.MapHeight
                If owner.Value(x, y) = 1 Then
                    If ai.map.HexObj(x, y).VP + ai.game.Data.RegimeObj(ai.GetGameDataTurn).AIVP(0).Value(x, y) > 0 Then
                        friendlyVP = friendlyVP + ai.map.HexObj(x, y).VP + ai.game.Data.RegimeObj(ai.GetGameDataTurn).AIVP(0).Value(x, y)
                    End If
                    If troops.Value(x, y) > 0 Then
                        friendlyTroops = friendlyTroops + troops.Value(x, y)
                    End If
                ElseIf owner.Value(x, y) = 2 Then
                    If ai.map.HexObj(x, y).VP + ai.game.Data.RegimeObj(ai.GetGameDataTurn).AIVP(0).Value(x, y) > 0 Then
                        enemyVP = enemyVP + ai.map.HexObj(x, y).VP + ai.game.Data.RegimeObj(ai.GetGameDataTurn).AIVP(0).Value(x, y)
                    End If
                    If troops.Value(x, y) > 0 Then
                        enemyTroops = enemyTroops + troops.Value(x, y)
                    End If
                End If
            Next
        Next
        ' Current enemy totals get the same floor of 1 as in SetStartValues.
        If enemyTroops = 0 Then enemyTroops = 1
        If enemyVP = 0 Then enemyVP = 1

        Dim initialPlayerTroopsRatio As Single = startFriendlyTroops / startEnemyTroops
        Dim playerTroopsRatio As Single = friendlyTroops / enemyTroops
        ' CInt rounds the scaled difference, so a ratio change smaller than 0.005 scores 0.
        Dim score_friendly_troop_ratio As Integer = CInt((playerTroopsRatio - initialPlayerTroopsRatio) * 100)

        Dim initialPlayerVPratio As Single = startFriendlyVP / startEnemyVP
        Dim playerVPratio As Single = friendlyVP / enemyVP
        Dim score_friendly_vp_ratio As Integer = CInt((playerVPratio - initialPlayerVPratio) * 100)

        ' The factor of 1 keeps the VP and troop terms weighted equally.
        score_friendly_vp_ratio = score_friendly_vp_ratio * 1

        tempScore = score_friendly_troop_ratio + score_friendly_vp_ratio


        ' Outside a snapshot call, the final score is the average of this score and every filled
        ' halfScore slot; counter starts at 1 to count the current score. Example: 150 with
        ' snapshots of 100 and 50 gives (150 + 100 + 50) / 3 = 100.
        If halfscoreCalc = False Then
            Dim counter = 1
            For n = 0 To 99
                If halfScore(n) > -999999 Then
                    counter = counter + 1
                    tempScore = tempScore + halfScore(n)

                End If
            Next
            tempScore = tempScore / counter
        End If
        ' The log is cleared first, so each logged score replaces the previous report, and the
        ' file name is prefixed with the score.
        If DoLog = True Then
            ai.ClearLog()
            ai.AddLog("StartFriendlyTroops = " & startFriendlyTroops.ToString)
            ai.AddLog("StartEnemyTroops = " & startEnemyTroops.ToString)
            ai.AddLog("EndFriendlyTroops = " & friendlyTroops.ToString)
            ai.AddLog("EndEnemyTroops = " & enemyTroops.ToString)
            ai.AddLog("Initial Ratio = " & initialPlayerTroopsRatio.ToString & ", End Ratio = " & playerTroopsRatio.ToString)
            ai.AddLog("------------")
            ai.AddLog("Score1 = " & score_friendly_troop_ratio.ToString)
            ai.AddLog("")
            ai.AddLog("StartFriendlyVP = " & startFriendlyVP.ToString)
            ai.AddLog("StartEnemyVP = " & startEnemyVP.ToString)
            ai.AddLog("EndFriendlyVP = " & friendlyVP.ToString)
            ai.AddLog("EndEnemyVP = " & enemyVP.ToString)
            ai.AddLog("Initial Ratio = " & initialPlayerVPratio.ToString & ", End Ratio = " & playerVPratio.ToString)
            ai.AddLog("------------")
            ai.AddLog("Score2 = " & score_friendly_vp_ratio.ToString)
            ai.AddLog("")

            If halfscoreCalc = False Then
                For n = 0 To 99
                    If halfScore(n) > -999999 Then
                        ai.AddLog("Round " & n.ToString & " score: " & halfScore(n).ToString)
                    End If
                Next
            End If

            ai.AddLog("")

            ai.AddLog("Final Score = " & tempScore.ToString)
            ai.AddLog("")
            ai.AddLog("---------------------")
            ai.AddLog("FRONTS:")
            ai.AddLog("")
            ' FrontType 1 entries show the stance (3 ATTACK, 2 HOLD, 1 RETREAT), and FrontType 2
            ' entries show the target front and distance. The units of each front are listed by
            ' name from their unit numbers.
            For n = 0 To plan.Counter
                Dim frontstring As String = ""
                If plan.Front(n).FrontType = 1 Then
                    frontstring = " , type: FRONTLINE"
                End If
                If plan.Front(n).FrontType = 2 Then
                    frontstring = " , type: RESERVE"
                End If
                If plan.Front(n).FrontType = 1 Then
                    frontstring = frontstring & vbNewLine
                    frontstring = frontstring & "STANCE: "
                    If plan.Front(n).StartStance = 3 Then
                        frontstring = frontstring & "ATTACK"
                    End If
                    If plan.Front(n).StartStance = 2 Then
                        frontstring = frontstring & "HOLD"
                    End If
                    If plan.Front(n).StartStance = 1 Then
                        frontstring = frontstring & "RETREAT"
                    End If
                End If
                frontstring = frontstring & ", AVG.STRENGTH: " & plan.Front(n).AverageStrength.ToString
                If plan.Front(n).FrontType = 2 Then
                    frontstring = frontstring & vbNewLine
                    frontstring = frontstring & "TARGET-FRONT: " & plan.Front(n).TargetFrontID.ToString
                    frontstring = frontstring & ", DISTANCE: " & plan.Front(n).Distance.ToString
                End If
                ai.AddLog("FRONT " & plan.Front(n).FrontID.ToString & frontstring)
                ai.AddLog("----------------------------------")
                For p = 0 To plan.Front(n).units.counter
                    Dim untnr As Integer = plan.Front(n).units.unr(p)
                    ai.AddLog(ai.game.Data.UnitObj(untnr).Name)
                Next
                ai.AddLog("")
            Next
            ai.WriteLog("score=" & tempScore.ToString & "_" & logFileName)
        End If
        GetScore = tempScore
    End Function
    ''' <summary>
    ''' Rebuilds owner over the whole map from the live game. The constructor calls it before
    ''' anything else reads owner.
    ''' </summary>
    Public Sub SetOwner()
        owner = ai.SetOwnerMatrix(0, 0, ai.map.MapWidth, ai.map.MapHeight)
    End Sub
    ''' <summary>
    ''' Seeds distance 0 at each active supply source, in up to four slots, of the regime from
    ''' ai.GetGameDataTurn, and adds navy seeds when that helper is enabled.
    ''' ExpandAsSimplifiedSupplyMatrix then grows distances from those seeds. It runs again every
    ''' simulated turn, so captured and lost hexes change the result.
    ''' </summary>
    Public Sub CellularAutomatonSetFriendlySupply()
        Dim x, y As Integer

        friendlySupply = New AIMatrix(ai)
        friendlySupply.SetAllValuesTo(9999)

        For n = 0 To 3
            If ai.VAR_SUPPLY_ACTIVE(ai.GetGameDataTurn, n) = True Then
                x = ai.VAR_SUPPLY_X(ai.GetGameDataTurn, n)
                y = ai.VAR_SUPPLY_Y(ai.GetGameDataTurn, n)
                friendlySupply.Value(x, y) = 0
            End If
        Next

        ' Navy rows in the string list add seeds. A row counts when column 1 equals the current
        ' regime's id and column 2 equals 2; its coordinates come from columns 4 and 9, and the
        ' hex is seeded only if its map regime resolves to the current turn's regime.
        If DrawMod.TGame.EventRelatedObj.Helper_NavyEnabled Then
            Dim deepxstringlistID As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Navy", 555, 0, 0))
            For xc = 0 To DrawMod.TGame.Data.StringListObj(deepxstringlistID).Length
                Dim tileNr As Integer = CInt(Val(DrawMod.TGame.Data.StringListObj(deepxstringlistID).Data(xc, 1)))
                If tileNr = DrawMod.TGame.Data.RegimeObj(DrawMod.TGame.Data.Turn).id Then
                    Dim RelNr As Integer = CInt(Val(DrawMod.TGame.Data.StringListObj(deepxstringlistID).Data(xc, 2)))
                    If RelNr = 2 Then
                        Dim XVal As Integer = Val(DrawMod.TGame.Data.StringListObj(deepxstringlistID).Data(xc, 4))
                        Dim YVal As Integer = Val(DrawMod.TGame.Data.StringListObj(deepxstringlistID).Data(xc, 9))

                        x = XVal
                        y = YVal
                        If DrawMod.TGame.HandyFunctionsObj.GetRegime(DrawMod.TGame.Data.MapObj(0).HexObj(x, y).Regime) = DrawMod.TGame.Data.Turn Then
                            friendlySupply.Value(x, y) = 0
                        End If
                    End If
                End If
            Next
        End If

        ' Expansion is given the friendly move type, the owner matrix and side 1.
        friendlySupply.ExpandAsSimplifiedSupplyMatrix(ai.VAR_SUPPLY_FRIENDLY_MOVETYPE, owner, 1, Nothing, -1, -1, -1, -1)
    End Sub
    ''' <summary>
    ''' Uses the same seeds as CellularAutomatonSetFriendlySupply but expands them with
    ''' ExpandAsSimplifiedSupplyRouteMatrix. CellularAutomatonFallBack reads this matrix to send
    ''' troops toward hexes with lower values.
    ''' </summary>
    Public Sub CellularAutomatonSetFriendlySupplyRoute()
        Dim x, y As Integer

        friendlySupplyRoute = New AIMatrix(ai)
        friendlySupplyRoute.SetAllValuesTo(9999)

        For n = 0 To 3
            If ai.VAR_SUPPLY_ACTIVE(ai.GetGameDataTurn, n) = True Then
                x = ai.VAR_SUPPLY_X(ai.GetGameDataTurn, n)
                y = ai.VAR_SUPPLY_Y(ai.GetGameDataTurn, n)
                friendlySupplyRoute.Value(x, y) = 0
            End If
        Next

        If DrawMod.TGame.EventRelatedObj.Helper_NavyEnabled Then
            Dim deepxstringlistID As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Navy", 555, 0, 0))
            For xc = 0 To DrawMod.TGame.Data.StringListObj(deepxstringlistID).Length
                Dim tileNr As Integer = CInt(Val(DrawMod.TGame.Data.StringListObj(deepxstringlistID).Data(xc, 1)))
                If tileNr = DrawMod.TGame.Data.RegimeObj(DrawMod.TGame.Data.Turn).id Then
                    Dim RelNr As Integer = CInt(Val(DrawMod.TGame.Data.StringListObj(deepxstringlistID).Data(xc, 2)))
                    If RelNr = 2 Then
                        Dim XVal As Integer = Val(DrawMod.TGame.Data.StringListObj(deepxstringlistID).Data(xc, 4))
                        Dim YVal As Integer = Val(DrawMod.TGame.Data.StringListObj(deepxstringlistID).Data(xc, 9))

                        x = XVal
                        y = YVal
                        If DrawMod.TGame.HandyFunctionsObj.GetRegime(DrawMod.TGame.Data.MapObj(0).HexObj(x, y).Regime) = DrawMod.TGame.Data.Turn Then
                            friendlySupplyRoute.Value(x, y) = 0
                        End If
                    End If
                End If
            Next
        End If

        friendlySupplyRoute.ExpandAsSimplifiedSupplyRouteMatrix(ai.VAR_SUPPLY_FRIENDLY_MOVETYPE, owner, 1, False, False, True, 0, False, 1, 0, Nothing, -1, -1, -1, -1)
    End Sub

    ''' <summary>
    ''' Seeds every regime that is neither allied with nor equal to the current turn's regime: its
    ''' active supply slots and, with navy enabled, its navy rows whose hex still resolves to that
    ''' regime. Expansion then uses the enemy move type and side 2. CellularAutomatonEnemyNextTurn
    ''' reruns this every simulated turn.
    ''' </summary>
    Public Sub CellularAutomatonSetEnemySupply()
        Dim enemy As Integer
        Dim x, y As Integer

        enemySupply = New AIMatrix(ai)
        enemySupply.SetAllValuesTo(9999)
        For enemy = 0 To ai.game.Data.RegimeCounter
            If ai.game.HandyFunctionsObj.IsAlliedOrSelf(enemy, ai.game.Data.Turn, False) = False Then
                For n = 0 To 3
                    If ai.VAR_SUPPLY_ACTIVE(enemy, n) = True Then
                        x = ai.VAR_SUPPLY_X(enemy, n)
                        y = ai.VAR_SUPPLY_Y(enemy, n)
                        enemySupply.Value(x, y) = 0
                    End If
                Next
            If DrawMod.TGame.EventRelatedObj.Helper_NavyEnabled Then
                Dim deepxstringlistID As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Navy", 555, 0, 0))
                For xc = 0 To DrawMod.TGame.Data.StringListObj(deepxstringlistID).Length
                    Dim tileNr As Integer = CInt(Val(DrawMod.TGame.Data.StringListObj(deepxstringlistID).Data(xc, 1)))
                    If tileNr = DrawMod.TGame.Data.RegimeObj(enemy).id Then
                        Dim RelNr As Integer = CInt(Val(DrawMod.TGame.Data.StringListObj(deepxstringlistID).Data(xc, 2)))
                        If RelNr = 2 Then
                            Dim XVal As Integer = Val(DrawMod.TGame.Data.StringListObj(deepxstringlistID).Data(xc, 4))
                            Dim YVal As Integer = Val(DrawMod.TGame.Data.StringListObj(deepxstringlistID).Data(xc, 9))

                            x = XVal
                            y = YVal
                            If DrawMod.TGame.HandyFunctionsObj.GetRegime(DrawMod.TGame.Data.MapObj(0).HexObj(x, y).Regime) = enemy Then
                                enemySupply.Value(x, y) = 0
                            End If
                        End If
                    End If
                Next
            End If
            End If
        Next
        enemySupply.ExpandAsSimplifiedSupplyMatrix(ai.VAR_SUPPLY_ENEMY_MOVETYPE, owner, 2, Nothing, -1, -1, -1, -1)
    End Sub

    ''' <summary>
    ''' Runs each turn after the friendly forces have acted, so enemy supply reflects their
    ''' captures.
    ''' </summary>
    Public Sub CellularAutomatonEnemyNextTurn()
        CellularAutomatonSetEnemySupply()
    End Sub
    ''' <summary>
    ''' Runs after the enemy forces act. Both friendly matrices are rebuilt, so the statistics and
    ''' the next turn's attacks use updated distances.
    ''' </summary>
    Public Sub CellularAutomatonFriendlyNextTurn()
        CellularAutomatonSetFriendlySupply()
        CellularAutomatonSetFriendlySupplyRoute()
    End Sub
    ''' <summary>
    ''' Order matters: the encirclement IDs feed the magic retreats, the retreats must finish before
    ''' the friendly equalize averages front troops, and the enemy equalize relies on expanded enemy
    ''' supply values.
    ''' </summary>
    Public Sub CellularImprovementsDc4()
        IncreaseFrontAreaSize()
        EncirclementSizesFriendly()
        MagicRetreatsFriendly()
        EqualizeFrontFriendly()
        EqualizeFrontEnemy()
    End Sub
    ''' <summary>
    ''' Widens each front's ID area near enemy territory. Values grown out from the enemy hexes
    ''' become a 0/1 mask for hexes within VAR_FRONTLINE_DEPTH, and frontline IDs are then spread
    ''' inside that mask.
    ''' </summary>
    Public Sub IncreaseFrontAreaSize()
        'increases front-area by 1 hex for cooperation
        Dim dupeSuppliesMatrix As AIMatrix = owner.Clone
        'turn off everything but enemies
        dupeSuppliesMatrix.SetAllValuesNotValueXTo(0, 2)
        'extrapolate duplicate matrix by "depth"
        dupeSuppliesMatrix.ExpandAndAddValueForAnyRegime(9999, False, 9999, False)
        'turn all found values into frontline depth numbers
        dupeSuppliesMatrix.SetAllValuesSubtractWith(2)
        ' Values above VAR_FRONTLINE_DEPTH become 0 and values from 1 to the depth become 1. With
        ' a depth of 3, a hex at 4 leaves the mask and one at 2 joins it; values of 0 or below are
        ' left as they are.
        For x = 0 To ai.map.MapWidth
            For y = 0 To ai.map.MapHeight
                If dupeSuppliesMatrix.Value(x, y) > ai.VAR_FRONTLINE_DEPTH Then
                    dupeSuppliesMatrix.Value(x, y) = 0
                ElseIf dupeSuppliesMatrix.Value(x, y) > 0 Then
                    dupeSuppliesMatrix.Value(x, y) = 1

                End If
            Next
        Next
        ' Front IDs grow only into masked hexes, with VAR_FRONTLINE_DEPTH + 1 passed as the spread
        ' limit.
        frontline.ExpandValueForAnyRegimeWithinMask(dupeSuppliesMatrix, ai.VAR_FRONTLINE_DEPTH + 1)
    End Sub
    'this must happen BEFORE encirclement spread
    Public Sub EncirclementSizesFriendly()
        ' Labels each connected group of unsupplied friendly hexes with its own number and counts
        ' its hexes. Supplied friendly hexes that border an unsupplied one are removed from the
        ' mask first, so a flood fill cannot leak from a pocket through its supplied rim into the
        ' friendly area beyond.
        Dim x, y As Integer
        Dim newC, newX As Integer
        Dim hxA As Coordinate
        'create encirlement-matrix
        encircleId = New AIMatrix(ai)
        Dim encircleMask As AIMatrix = owner.Clone
        encircleMask.SetAllValuesNotValueXTo(0, 1)
        'remove supplied neighbours of unsupplied hexes from the encircleMask
        For x = 0 To ai.map.MapWidth
            For y = 0 To ai.map.MapHeight
                If friendlySupply.Value(x, y) > 999 Then
                    For n = 1 To 6
                        hxA = ai.game.HandyFunctionsObj.HexNeighbour(x, y, 0, n)
                        If hxA.onmap Then
                            If friendlySupply.Value(hxA.x, hxA.y) <= 999 Then
                                encircleMask.Value(hxA.x, hxA.y) = 0
                            End If
                        End If
                    Next
                End If
            Next
        Next
        encircleSize = New SimpleList
        newC = 0
        newX = 1
        ' Full scans repeat until one finds no unlabelled unsupplied friendly hex. Each new seed
        ' gets the next number and is flood-filled within the mask, so a pocket of three connected
        ' hexes ends up with one ID rather than three.
        While newX = 1
            newX = 0
            For x = 0 To ai.map.MapWidth
                For y = 0 To ai.map.MapHeight
                    If friendlySupply.Value(x, y) >= 999 Then
                        If owner.Value(x, y) = 1 Then
                            If encircleId.Value(x, y) < 1 Then
                                newC += 1
                                encircleId.Value(x, y) = newC
                                'expand newC within encirclemask
                                encircleId.ExpandSpecificValueForSameRegimeWithinMask(newC, 99, encircleMask)
                                newX = 1

                            End If
                        End If
                    End If
                Next
            Next
        End While
        ' Each labelled hex adds 1 to its pocket's weight, so encircleSize.Weight holds the
        ' pocket's hex count.
        For x = 0 To ai.map.MapWidth
            For y = 0 To ai.map.MapHeight
                'get sizes for every encirclement
                If encircleId.Value(x, y) > 0 Then
                    encircleSize.AddWeight(encircleId.Value(x, y), 1, 0, 0, 0, 0, 0, True, False, False)
                End If
            Next
        Next
    End Sub
    'this must happen AFTER encirclement and BEFORE spreadout
    Public Sub MagicRetreatsFriendly()
        'troops in small encirclements near the edge retreat to the best nearby supplied friendly hex

        Dim encircleMask As AIMatrix = owner.Clone
        ' Moves troops out of small pockets. Each pocket hex close enough to the supplied friendly
        ' area sends all its troops to one supplied friendly hex within the pocket's radius, so
        ' they escape before the simulation starts.
        encircleMask.SetAllValuesNotValueXTo(0, 1)
        ' The mask keeps only supplied friendly hexes outside any pocket. The expansion below
        ' gives the other hexes values that are compared with the radius as their distance from
        ' that area.
        For x = 0 To ai.map.MapWidth
            For y = 0 To ai.map.MapHeight
                If encircleId.Value(x, y) > 0 Or friendlySupply.Value(x, y) >= 999 Then
                    encircleMask.Value(x, y) = 0
                End If
            Next
        Next

        encircleMask.ExpandAndAddValueForAnyRegime(9999, False, 9999, False)
        For damnType = 0 To encircleSize.Counter
            Dim tempId As Integer = encircleSize.Id(damnType)
            Dim tempSize As Integer = encircleSize.Weight(damnType)
            'radius
            Dim radius As Integer = 0
            ' Smaller pockets reach further: pockets of up to 4 hexes get radius 4, 5-14 hexes get
            ' 3, and 15-25 hexes get 2. Larger pockets get 0, which admits only hexes whose mask
            ' value is 0 or less.
            If tempSize <= 4 Then
                radius = 4
            ElseIf tempSize <= 14 Then
                radius = 3
            ElseIf tempSize <= 25 Then
                radius = 2
            End If
            Dim maxdistance As Integer = radius
            For x = 0 To ai.map.MapWidth
                For y = 0 To ai.map.MapHeight
                    If encircleId.Value(x, y) = tempId Then
                        'here take an inner-radius from encircleMask and for every hex found do:
                        If encircleMask.Value(x, y) <= radius Then
                            If troops.Value(x, y) > 0 Then
                                Dim BestTargetX As Integer = -1
                                Dim BestTargetY As Integer
                                Dim BestTargetScore As Integer = 999999
                                ' The candidate box reaches radius + 1 hexes each way and is then
                                ' filtered by true hex distance of at most the radius.
                                For xloop = x - (maxdistance + 1) To x + (maxdistance + 1)
                                    For yloop = y - (maxdistance + 1) To y + (maxdistance + 1)
                                        'filters: open,friendly, <= maxrange
                                        If xloop >= 0 And yloop >= 0 And xloop <= ai.map.MapWidth And yloop <= ai.map.MapHeight Then
                                            If friendlySupply.Value(xloop, yloop) < 999 And owner.Value(xloop, yloop) = 1 Then
                                                Dim tempScore As Integer = 0
                                                Dim distancetarget As Integer = ai.game.HandyFunctionsObj.Distance(x, y, 0, xloop, yloop, 0, maxdistance)
                                                If distancetarget <= maxdistance Then

                                                    ' The score depends only on the category, not on
                                                    ' distance. With radius 3, a hex on the same front
                                                    ' nearer than the 25% range scores 30, a hex further
                                                    ' out on the same front scores 60, and another
                                                    ' front's hexes score 300 or 600. Lower wins, and
                                                    ' ties keep the first candidate found, scanning x
                                                    ' and then y.
                                                    If frontline.Value(xloop, yloop) = frontline.Value(x, y) Then
                                                        'same front:
                                                        If friendlySupply.Value(xloop, yloop) < ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                                            tempScore = (maxdistance) * 10
                                                        Else
                                                            tempScore = (maxdistance) * 20
                                                        End If

                                                    Else
                                                        'different front:
                                                        If friendlySupply.Value(xloop, yloop) < ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                                            tempScore = (maxdistance) * 100
                                                        Else
                                                            tempScore = (maxdistance) * 200
                                                        End If
                                                    End If
                                                    If tempScore < BestTargetScore Then
                                                        BestTargetScore = tempScore
                                                        BestTargetX = xloop
                                                        BestTargetY = yloop
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Next
                                Next
                                ' All troops move at once and the source is emptied; hexes with no
                                ' valid target keep their troops.
                                If BestTargetX > -1 And BestTargetScore < 999999 Then
                                    troops.Value(BestTargetX, BestTargetY) = troops.Value(BestTargetX, BestTargetY) + troops.Value(x, y)
                                    troops.Value(x, y) = 0
                                End If
                            End If
                        End If
                    End If
                Next
            Next
        Next

    End Sub
    'This must happen AFTER magic retreat locations;
    Public Sub EqualizeFrontFriendly()
        'this will equalize front-sizes at start:
        'also prevents a retreating hex to move its troops to another hex resulting in battle-spots of weak units at chokepoints
        Dim dupeSupplyMatrix As AIMatrix = owner.Clone
        ' Sets every supplied friendly hex in one band of the distance-from-enemy values (value 3)
        ' to its front's average troops in that band, rounded up. Example: a front whose band
        ' hexes hold 10, 20 and 31 averages 61 / 3 = 20.33, so each hex becomes 21.
        dupeSupplyMatrix.SetAllValuesNotValueXTo(0, 2)
        dupeSupplyMatrix.ExpandAndAddValueForAnyRegime(9999, False, 9999, False)
        Dim frontsize As New SimpleList
        Dim pos As Integer
        For x = 0 To ai.map.MapWidth
            For y = 0 To ai.map.MapHeight
                If friendlySupply.Value(x, y) < 999 And owner.Value(x, y) = 1 Then
                    If frontline.Value(x, y) > 0 Then
                        If dupeSupplyMatrix.Value(x, y) = 3 Then
                            ' frontsize is keyed by front ID: Weight counts the band hexes, Data1
                            ' sums their troops, and Data2 receives the rounded-up average.
                            pos = frontsize.FindNr(frontline.Value(x, y), -1, -1, -1, -1, -1)
                            If pos = -1 Then
                                frontsize.Add(frontline.Value(x, y), 0, 0, 0, 0, 0, 0, True, False)
                                pos = frontsize.FindNr(frontline.Value(x, y), -1, -1, -1, -1, -1)
                            End If
                            frontsize.Weight(pos) = frontsize.Weight(pos) + 1
                            frontsize.Data1(pos) = frontsize.Data1(pos) + troops.Value(x, y)
                        End If
                    End If
                End If
            Next
        Next
        For n = 0 To frontsize.Counter
            If frontsize.Weight(n) > 0 Then
                frontsize.Data2(n) = Math.Ceiling(frontsize.Data1(n) / frontsize.Weight(n))
            End If
        Next
        For x = 0 To ai.map.MapWidth
            For y = 0 To ai.map.MapHeight
                If friendlySupply.Value(x, y) < 999 And owner.Value(x, y) = 1 Then
                    If frontline.Value(x, y) > 0 Then
                        If dupeSupplyMatrix.Value(x, y) = 3 Then
                            pos = frontsize.FindNr(frontline.Value(x, y), -1, -1, -1, -1, -1)
                            If pos > -1 Then
                                If frontsize.Weight(pos) > 0 Then
                                    troops.Value(x, y) = frontsize.Data2(pos)
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        Next
    End Sub
    'This must happen AFTER expanded supply (and therefore enemySupply doesnt contain 9999 for deep hexes);
    Public Sub EqualizeFrontEnemy()
        'this will equalize enemy front-sizes at start
        Dim frontsize As SimpleList
        ' Enemy counterpart. Front IDs are first spread 4 steps into a copy so enemy hexes near a
        ' front inherit its ID. Then enemy hexes in band 2 of the distance-from-friendly values,
        ' with enemy supply below 999, get their group's rounded-up average.
        Dim dupeSupplyMatrix As AIMatrix = owner.Clone
        dupeSupplyMatrix.SetAllValuesNotValueXTo(0, 1)
        dupeSupplyMatrix.ExpandAndAddValueForAnyRegime(9999, False, 9999, False)
        Dim dupeFrontline As AIMatrix = frontline.Clone
        dupeFrontline.ExpandValueForAnyRegime(4, -1, False)
        frontsize = New SimpleList
        Dim pos As Integer
        For x = 0 To ai.map.MapWidth
            For y = 0 To ai.map.MapHeight
                ' Negative troop values are reset to 0 on every hex of the map here, before
                ' anything is summed.
                If troops.Value(x, y) < 0 Then
                    troops.Value(x, y) = 0
                End If
                If enemySupply.Value(x, y) < 999 And owner.Value(x, y) = 2 Then
                    If dupeFrontline.Value(x, y) > 0 Then
                        If dupeSupplyMatrix.Value(x, y) = 2 Then
                            pos = frontsize.FindNr(dupeFrontline.Value(x, y), -1, -1, -1, -1, -1)
                            If pos = -1 Then
                                frontsize.Add(dupeFrontline.Value(x, y), 0, 0, 0, 0, 0, 0, True, False)
                                pos = frontsize.FindNr(dupeFrontline.Value(x, y), -1, -1, -1, -1, -1)
                            End If
                            frontsize.Weight(pos) = frontsize.Weight(pos) + 1
                            frontsize.Data1(pos) = frontsize.Data1(pos) + troops.Value(x, y)
                        End If
                    End If
                End If
            Next
        Next
        For n = 0 To frontsize.Counter
            If frontsize.Weight(n) > 0 Then
                frontsize.Data2(n) = Math.Ceiling(frontsize.Data1(n) / frontsize.Weight(n))
            End If
        Next
        For x = 0 To ai.map.MapWidth
            For y = 0 To ai.map.MapHeight
                If enemySupply.Value(x, y) < 999 And owner.Value(x, y) = 2 Then
                    If dupeFrontline.Value(x, y) > 0 Then
                        If dupeSupplyMatrix.Value(x, y) = 2 Then
                            pos = frontsize.FindNr(dupeFrontline.Value(x, y), -1, -1, -1, -1, -1)
                            If pos > -1 Then
                                If frontsize.Weight(pos) > 0 Then
                                    troops.Value(x, y) = frontsize.Data2(pos)
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        Next
    End Sub
    ''' <summary>
    ''' Only modes 0 and 1 run spreads and attacks; mode 2 does nothing here. The second attack's
    ''' factor falls with run: 0.6, 0.55, 0.5 and 0.45 for runs 1 to 4, then 2 / run, so run 5 gives
    ''' 0.4 and run 8 gives 0.25.
    ''' </summary>
    Public Sub CellularAutomatonEnemyForces()
        If ai.VAR_ENEMYMOVE_PROGNOSIS_MODE <= 1 Then
            'enemy-units spread out for defense
            CellularAutomatonEnemySpreadOut(1)

            CellularAutomatonEnemyAttack(0.3F)

            If run = 1 Then
                CellularAutomatonEnemyAttack(0.6F)
            ElseIf run = 2 Then
                CellularAutomatonEnemyAttack(0.55F)
            ElseIf run = 3 Then
                CellularAutomatonEnemyAttack(0.5F)
            ElseIf run = 4 Then
                CellularAutomatonEnemyAttack(0.45F)
            Else
                CellularAutomatonEnemyAttack(2 / run)
            End If
            ' Mode 0 adds an extra spread in the first two runs, and both modes then move rear
            ' enemy troops toward the friendly side.
            If ai.VAR_ENEMYMOVE_PROGNOSIS_MODE = 0 And run <= 2 Then
                CellularAutomatonEnemySpreadOut(1)
            End If
            CellularAutomatonEnemySpreadOut(1)
        End If
        If ai.VAR_ENEMYMOVE_PROGNOSIS_MODE = 0 Then
            CellularAutomatonMoveEnemyTowardsFront(2, 3)
        End If
        If ai.VAR_ENEMYMOVE_PROGNOSIS_MODE = 1 Then
            CellularAutomatonMoveEnemyTowardsFront(2, 3)
        End If
    End Sub
    ''' <summary>
    ''' Each iteration is one simulated turn in a fixed order: friendly plan, first-run baseline,
    ''' enemy supply, enemy actions, friendly supply, then per-front statistics. run keeps counting
    ''' across calls while iteration restarts at 1, so a second call repeats the first-iteration
    ''' moves without taking the first-run baseline again.
    ''' </summary>
    Public Sub CellularAutomatonStartXIterations(ByVal iterations As Integer)
        Dim iteration As Integer

        'start engine
        For iteration = 1 To iterations
            run = run + 1
            ' From the second turn on, front IDs are spread over friendly territory and then
            ' cleared from enemy hexes, so the fronts follow the line after captures.
            If run > 1 Then
                'remove all enemy hexes from frontline
                frontline.ExpandUniquesValuesForSameRegime(2, -1, -1)
                frontline.RemoveValuesByMask(owner, 2, -1)
            End If
            'Setup battleplan for this turn
            CellularAutomatonFriendlyForces(frontList, iteration)
            ' The baseline is taken after the first friendly plan has moved troops, so
            ' tempOrigAutomatonPower reflects each front after its opening moves.
            If run = 1 Then
                '1 Set initial front-stats
                CellularAutomatonSetStatsInitial()
            End If
            'move enemy forces one step
            CellularAutomatonEnemyNextTurn()

            'Setup enemy-forces for next turn
            CellularAutomatonEnemyForces()

            'move friendly forces one step
            CellularAutomatonFriendlyNextTurn()

            '2 Set new front-stats
            CellularAutomatonSetStats()
        Next
    End Sub
    ''' <summary>
    ''' For each FrontType 1 front, power is the sum of troops on its friendly hexes. Out-of-supply
    ''' troops count fully or by a third depending on two midpoint thresholds, and only on hexes the
    ''' current regime really owns. Hex percentages weight each hex as 1 plus its VP. The results go
    ''' onto the AIFront: the running and last out-of-supply percentages, the remaining-hex
    ''' percentage, and power percentages that retreat values can adjust.
    ''' </summary>
    Public Sub CellularAutomatonSetStats()
        'sets per front: percentage out of supply, remaining hexes and remaining power
        Dim front As AIFront
        Dim percentageOutOfSupply As Integer
        'give friendly hexes without frontline back their original front
        For x = 0 To owner.Width
            For y = 0 To owner.Height
                ' Friendly hexes left without a front ID get their original front back, so they
                ' are counted again.
                If owner.Value(x, y) = 1 AndAlso ai.frontMatrix.Value(x, y) > 0 And frontline.Value(x, y) < 1 Then
                    frontline.Value(x, y) = ai.frontMatrix.Value(x, y)
                End If
            Next
        Next
        For n = 0 To frontList.Counter
            front = frontList.Front(n)
            Dim hex_total As Integer = 0
            Dim hex_left As Integer = 0
            Dim iterPowerRetreats As Integer = 0
            Dim iterPowerRun1 As Integer = 0
            Dim iterPowerBorderRetreat1 As Integer = 0
            Dim iterPowerBorderRetreat2 As Integer = 0
            Dim iterPower As Integer = 0
            Dim outOfSupplyTroops As Integer = 0
            Dim iterPowerRetreatsScore As Integer
            If front.FrontType = 1 Then
                For x = 0 To ai.map.MapWidth
                    For y = 0 To ai.map.MapHeight
                        If frontline.Value(x, y) = front.FrontID And owner.Value(x, y) = 1 Then
                            iterPower = iterPower + troops.Value(x, y)
                            'a percentage is taken for hexes not directly behind the front
                            If friendlySupply.Value(x, y) > (CInt((ai.VAR_SUPPLY_MAXIMUM_RANGE + ai.VAR_SUPPLY_25PERCENT_RANGE) / 2)) Then
                                If ai.game.Data.MapObj(0).HexObj(x, y).Regime = ai.game.Data.Turn Then
                                    outOfSupplyTroops = outOfSupplyTroops + troops.Value(x, y)
                                End If
                            ElseIf friendlySupply.Value(x, y) > (CInt((ai.VAR_SUPPLY_50PERCENT_RANGE + ai.VAR_SUPPLY_25PERCENT_RANGE) / 2)) AndAlso ai.game.Data.MapObj(0).HexObj(x, y).Regime = ai.game.Data.Turn Then
                                outOfSupplyTroops = outOfSupplyTroops + CInt(troops.Value(x, y) / 3)
                            End If
                        End If
                        ' Retreat values from 1 to 25 count toward the first border counter; any
                        ' other value up to 50, including 0 and below, counts toward the second.
                        If ai.frontMatrix.Value(x, y) = front.FrontID And (troops.Value(x, y) > 0 Or ai.frontlinesMatrix.Value(x, y) = 1) Then
                            If ai.VAR_MATRIX_RETREAT.Value(x, y) <= 25 And ai.VAR_MATRIX_RETREAT.Value(x, y) > 0 Then
                                iterPowerBorderRetreat1 = iterPowerBorderRetreat1 + 1
                            ElseIf ai.VAR_MATRIX_RETREAT.Value(x, y) <= 50 Then
                                iterPowerBorderRetreat2 = iterPowerBorderRetreat2 + 1
                            End If
                        End If
                        If ai.frontMatrix.Value(x, y) = front.FrontID And ai.VAR_MATRIX_RETREAT.Value(x, y) > 0 Then
                            iterPowerRun1 = iterPowerRun1 + 1
                            iterPowerRetreats = iterPowerRetreats + ai.VAR_MATRIX_RETREAT.Value(x, y)
                        End If
                        'hexes of the original front still held
                        If ai.frontMatrix.Value(x, y) = front.FrontID And ai.game.Data.MapObj(0).HexObj(x, y).Regime = ai.game.Data.Turn Then
                            hex_total = hex_total + 1
                            hex_total = hex_total + ai.game.Data.MapObj(0).HexObj(x, y).VP
                        End If
                        'hexes of the remaining frontline still held
                        If frontline.Value(x, y) = front.FrontID And owner.Value(x, y) = 1 And ai.game.Data.MapObj(0).HexObj(x, y).Regime = ai.game.Data.Turn Then
                            hex_left = hex_left + 1
                            hex_left = hex_left + ai.game.Data.MapObj(0).HexObj(x, y).VP
                        End If
                    Next
                Next
            End If

            If outOfSupplyTroops > 0 Then
                percentageOutOfSupply = (outOfSupplyTroops * 100) / iterPower
            Else
                percentageOutOfSupply = 0
            End If
            ' The running average is updated only while the front keeps more than 10% of its
            ' starting power. Example: an average of 20 over 2 iterations plus a new 50 gives (40
            ' + 50) / 3 = 30.
            If iterPower > front.tempOrigAutomatonPower * 0.1 Then
                'percentage out of supply (average VALUE)
                front.StatAvgPercentageOutOfSupply = ((front.StatAvgPercentageOutOfSupply * front.StatIterationCount) + percentageOutOfSupply) / (front.StatIterationCount + 1)
                front.StatLastPercentageOutOfSupply = percentageOutOfSupply
                front.StatIterationCount = front.StatIterationCount + 1
            End If
            'remaining hexes
            If hex_total > 0 Then
                ' Rounded up: 7 of 9 weighted hexes left gives 77.8, which is stored as 78.
                front.statsHexLeftPercentage = Math.Ceiling((100 * hex_left) / hex_total)
            End If
            If run = 1 Then
                ' The +1 on both sides keeps an empty front defined: an original power of 199 and
                ' a current power of 149 give 15000 / 200 = 75. A negative result becomes 0 for
                ' fronts that started above 5 and 100 for smaller ones.
                front.statLastPowerPercentageRun1 = (((iterPower + 1) * 100) / (front.tempOrigAutomatonPower + 1)) 'percentage
                If front.statLastPowerPercentageRun1 > 100 Then front.statLastPowerPercentageRun1 = 100
                If front.statLastPowerPercentageRun1 < 0 Then
                    If front.tempOrigAutomatonPower > 5 Then
                        front.statLastPowerPercentageRun1 = 0
                    Else
                        front.statLastPowerPercentageRun1 = 100
                    End If
                End If
            End If
            ' Retreat adjustment. The mean retreat value of the front's hexes is averaged with
            ' front.retreatAverageScore, then divided by the square root of the first border count
            ' and, when the second count exceeds 3, by the fourth root of (second count - 3).
            ' Example: a mean of 80 and a stored 120 give 100, and four first-border hexes halve
            ' that to 50.
            If iterPowerRun1 > 0 Then
                iterPowerRetreatsScore = iterPowerRetreats / iterPowerRun1
                iterPowerRetreatsScore = (iterPowerRetreatsScore + front.retreatAverageScore) / 2
                If iterPowerBorderRetreat1 > 0 Then
                    iterPowerRetreatsScore = iterPowerRetreatsScore / Math.Sqrt(iterPowerBorderRetreat1)
                End If
                If iterPowerBorderRetreat2 > 3 Then
                    iterPowerRetreatsScore = iterPowerRetreatsScore / Math.Sqrt(Math.Sqrt(iterPowerBorderRetreat2 - 3))
                End If
                ' Applied in run 1 only when the score is at least 100, and later only when it is
                ' between 0 and 100. Example in run 2: power 300, original 400 and score 50 give
                ' (300 + 50) × 2 = 700, which is later capped at 100%. In run 1 a score of 200
                ' gives 350 × 0.5 = 175.
                If (iterPowerRetreatsScore >= 100 And run = 1) Or (iterPowerRetreatsScore > 0 And iterPowerRetreatsScore < 100 And run > 1) Then
                    iterPower = iterPower + CInt(front.tempOrigAutomatonPower / 8)
                    iterPower = CInt(iterPower * (100 / iterPowerRetreatsScore))
                End If
            End If
            ' Same +1 formula as the run-1 value, recomputed every turn and clamped to 0-100.
            front.StatLastPowerPercentageFullRun = (((iterPower + 1) * 100) / (front.tempOrigAutomatonPower + 1))
            If front.StatLastPowerPercentageFullRun < 0 Then
                If front.tempOrigAutomatonPower > 5 Then
                    front.StatLastPowerPercentageFullRun = 0
                Else
                    front.StatLastPowerPercentageFullRun = 100
                End If
            End If

            If front.StatLastPowerPercentageFullRun > 100 Then front.StatLastPowerPercentageFullRun = 100

        Next
    End Sub
    ''' <summary>
    ''' Stores each frontline front's starting power as the troops on friendly hexes carrying its
    ''' ID, with totals below 1 stored as 0. CellularAutomatonSetStats expresses later power as a
    ''' percentage of this value.
    ''' </summary>
    Public Sub CellularAutomatonSetStatsInitial()
        'sets the power each front has at the start of the simulation
        For n = 0 To frontList.Counter
            Dim tempPower As Integer = 0
            Dim tempPowerOrig As Integer = 0
            Dim front = frontList.Front(n)
            If front.FrontType = 1 Then
                For x = 0 To ai.map.MapWidth
                    For y = 0 To ai.map.MapHeight
                        If frontline.Value(x, y) = front.FrontID Then
                            If owner.Value(x, y) = 1 Then
                                tempPower = tempPower + troops.Value(x, y)
                                If friendlySupply.Value(x, y) > (CInt((ai.VAR_SUPPLY_MAXIMUM_RANGE + ai.VAR_SUPPLY_25PERCENT_RANGE) / 2)) Then
                                    If ai.game.Data.MapObj(0).HexObj(x, y).Regime = ai.game.Data.Turn Then
                                        tempPowerOrig = tempPowerOrig + troops.Value(x, y)
                                    End If
                                ElseIf friendlySupply.Value(x, y) > (CInt((ai.VAR_SUPPLY_50PERCENT_RANGE + ai.VAR_SUPPLY_25PERCENT_RANGE) / 2)) Then
                                    If ai.game.Data.MapObj(0).HexObj(x, y).Regime = ai.game.Data.Turn Then
                                        tempPowerOrig = tempPowerOrig + CInt(troops.Value(x, y) / 3)
                                    End If
                                End If
                            End If

                        End If
                    Next
                Next
            End If

            'The real power the front has;
            If tempPower < 1 Then tempPower = 0
            front.tempOrigAutomatonPower = tempPower

        Next

    End Sub
    ''' <summary>
    ''' With ProdBonus at 100 or more, each front acts on its own: a short spread, an attack or hold
    ''' step by stance, then a wider spread. Otherwise one spread covers all fronts and attacks use
    ''' a fixed move size of 4. Both paths start by pulling rear friendly troops toward the enemy.
    ''' </summary>
    Public Sub CellularAutomatonFriendlyForces(ByVal frontList As AIFrontList, ByVal iteration As Integer)
        Dim front As AIFront
        Dim n As Integer
        If iteration = 1 Then
            'no front started yet
            CellularAutomatonMoveTowardsFront(4, 3)
        Else
            CellularAutomatonMoveTowardsFront(4, 3)
        End If

        If ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus >= 100 Then
            'move troops
            Dim teamTroops As AIMatrix = troops.Clone
            ' teamTroops is the enemy troop field that the spreads use as pressure. The enemy-only
            ' values are averaged over range 5 for side 2, current troops are added,
            ' SetValueXToValueY(0, 1) is applied, and values outside enemy hexes are removed
            ' again.
            teamTroops.RemoveValuesByNotMask(owner, 2)
            teamTroops = teamTroops.AverageValuesForSameRegime(5, owner, False, 2)
            teamTroops.AddValue(troops, 1)
            teamTroops.SetValueXToValueY(0, 1)
            teamTroops.RemoveValuesByNotMask(owner, 2)
            For n = 0 To frontList.Counter
                front = frontList.Front(n)
                CellularAutomatonSpreadOut(front, 2, teamTroops, False)
            Next
            'end move troops
            'attack/retreat/defend by stance
            For n = 0 To frontList.Counter
                front = frontList.Front(n)
                If front.FrontType = 1 Then
                    ' Move size by stance: hold gives 4, attack gives 5 when OrigAverageStrength
                    ' is at least 3.5 and 4 otherwise, and anything else gives 3. Attacks take
                    ' Max(1, CInt(movesize / 2)) steps; 5 / 2 = 2.5 rounds to 2, so attacking
                    ' fronts get 2 steps either way.
                    Dim movesize As Integer = 4
                    If front.Stance = 2 Then
                        movesize = 4
                    ElseIf front.Stance = 3 And front.OrigAverageStrength >= 3.5 Then
                        movesize = 5
                    ElseIf front.Stance = 3 Then
                        movesize = 4
                    Else
                        movesize = 3
                    End If

                    ' Fronts with IDs of 1000000 or more do not fight in the first run. Because
                    ' the hold branch also catches iteration > 1, retreating fronts fall back only
                    ' in the first iteration of a call and act as holding fronts after that.
                    If front.Stance = 3 Then
                        'attack
                        If front.FrontID < 1000000 Or run > 1 Then CellularAutomatonAttack(front, Math.Max(1, CInt(movesize / 2)))

                    ElseIf front.Stance = 2 Or iteration > 1 Then
                        'defend
                        If front.FrontID < 1000000 Or run > 1 Then
                            If movesize >= 2 Then
                                CellularAutomatonAttack(front, 1)
                            End If
                        End If
                    ElseIf front.Stance = 1 Or front.Stance = 4 Then
                        'retreat
                        CellularAutomatonFallBack(front, 4)
                    End If
                ElseIf front.FrontType = 2 Then
                End If

            Next


            'move troops again
            teamTroops = troops.Clone
            ' Rebuilt because the attacks above changed troops.
            teamTroops.RemoveValuesByNotMask(owner, 2)
            teamTroops = teamTroops.AverageValuesForSameRegime(5, owner, False, 2)
            teamTroops.AddValue(troops, 1)
            teamTroops.SetValueXToValueY(0, 1)
            teamTroops.RemoveValuesByNotMask(owner, 2)
            For n = 0 To frontList.Counter
                front = frontList.Front(n)
                If front.FrontType = 1 Then
                    Dim movesize As Integer = 4
                    If front.Stance = 2 Then
                        movesize = 4
                    ElseIf front.Stance = 3 And front.OrigAverageStrength >= 3.5 Then
                        movesize = 5
                    ElseIf front.Stance = 3 Then
                        movesize = 4
                    Else
                        movesize = 3
                    End If

                    ' The second spread reaches movesize + 3 hexes in the first iteration and
                    ' movesize + 2 later, so an attacking front with move size 5 spreads 8 and
                    ' then 7. Retreat stances skip it in the first iteration only.
                    If front.Stance = 3 Then
                        If iteration = 1 Then
                            CellularAutomatonSpreadOut(front, movesize + 3, teamTroops, False)
                        Else
                            CellularAutomatonSpreadOut(front, movesize + 2, teamTroops, False)
                        End If

                    ElseIf front.Stance = 2 Or iteration > 1 Then
                        If iteration = 1 Then
                            CellularAutomatonSpreadOut(front, movesize + 3, teamTroops, False)
                        Else
                            CellularAutomatonSpreadOut(front, movesize + 2, teamTroops, False)
                        End If
                    ElseIf front.Stance = 1 Or front.Stance = 4 Then
                    End If
                ElseIf front.FrontType = 2 Then
                End If
            Next
            'end move troops
        Else
            'move troops
            Dim teamTroops As AIMatrix = troops.Clone
            teamTroops.RemoveValuesByNotMask(owner, 2)
            teamTroops = teamTroops.AverageValuesForSameRegime(5, owner, False, 2)
            teamTroops.AddValue(troops, 1)
            teamTroops.SetValueXToValueY(0, 1)
            teamTroops.RemoveValuesByNotMask(owner, 2)
            ' One spread over all fronts. Passing True makes CellularAutomatonSpreadOut treat
            ' every friendly hex as eligible and leave front.units unread.
            CellularAutomatonSpreadOut(Nothing, 2, teamTroops, True)
            'end move troops
            'attack/defend by stance
            For n = 0 To frontList.Counter
                front = frontList.Front(n)
                If front.FrontType = 1 Then
                    Dim movesize As Integer = 4
                    If front.Stance = 3 Then
                        'attack
                        If front.FrontID < 1000000 Or run > 1 Then CellularAutomatonAttack(front, Math.Max(1, CInt(movesize / 2)))
                    ElseIf front.Stance = 2 Or iteration > 1 Then
                        'defend
                        If front.FrontID < 1000000 Or run > 1 Then
                            If movesize >= 2 Then
                                CellularAutomatonAttack(front, 1)
                            End If
                        End If
                    End If
                ElseIf front.FrontType = 2 Then
                End If
            Next
            'move troops again
            teamTroops = troops.Clone
            teamTroops.RemoveValuesByNotMask(owner, 2)
            teamTroops = teamTroops.AverageValuesForSameRegime(5, owner, False, 2)
            teamTroops.AddValue(troops, 1)
            teamTroops.SetValueXToValueY(0, 1)
            teamTroops.RemoveValuesByNotMask(owner, 2)
            CellularAutomatonSpreadOut(front, 5, teamTroops, True)
        End If

    End Sub
    'take a point and attack..
    Public Sub CellularAutomatonAttack(ByVal front As AIFront, ByVal MAX_STEPS As Integer)
        ' Runs up to MAX_STEPS passes. Each pass starts a fresh frontAttackResults that marks
        ' every enemy hex fought, and the loop stops early when a pass finds no fight. Each
        ' eligible hex picks the adjacent non-blocked enemy hex, with regime relation 0, where
        ' this front's combined neighbour power is highest. It fights if the ratio to the enemy's
        ' defensive power reaches the minimum advantage, and captures the hex at a ratio of 3 when
        ' attacking, 6 when holding or 10 otherwise.
        Dim frontstart, rivbonus, tempAttLoss, tempDefLoss, tempPower, enemyx, enemyy As Integer
        Dim frontAttackResults As AIMatrix
        Dim PowerRatio As Single
        Dim SuccessRatio As Single
        Dim MinEnemyPowerForAttackSuccess As Single 'minimum power ratio for friendly attack to continue
        Dim frontcounter As Integer = 0
        Dim stepCount As Integer = 0
        Do
            frontcounter = 0
            frontAttackResults = New AIMatrix(ai)
            For x = 0 To ai.map.MapWidth
                For y = 0 To ai.map.MapHeight
                    ' The front filter applies in the first run; from the second run every hex
                    ' passes it, and the supply and troop tests decide.
                    If frontline.Value(x, y) = front.FrontID Or run > 1 Then
                        If friendlySupply.Value(x, y) <= ai.VAR_SUPPLY_25PERCENT_RANGE Then
                            If troops.Value(x, y) > 0 Then
                                If frontAttackResults.Value(x, y) = 0 Then
                                    'seek enemy-hex with highest attack power against it
                                    enemyx = -1
                                    enemyy = -1
                                    rivbonus = -1
                                    tempPower = -1
                                    For z = 0 To 5
                                        Dim tempNeighbour As Coordinate = ai.TempHexNeighbour(x, y, z)

                                        If tempNeighbour.onmap Then
                                            If owner.Value(tempNeighbour.x, tempNeighbour.y) = 2 Then
                                                If ai.game.Data.RegimeObj(ai.game.Data.Turn).RegimeRel(ai.map.HexObj(tempNeighbour.x, tempNeighbour.y).Regime) = 0 Then
                                                    If ai.game.Data.LandscapeTypeObj(ai.map.HexObj(tempNeighbour.x, tempNeighbour.y).LandscapeType).AIBlock < 1 Then
                                                        ' tempDefLoss briefly holds the front's power
                                                        ' against this neighbour, including the front's
                                                        ' offensive modifier. frontstart is the same sum
                                                        ' without that modifier and becomes the base for the
                                                        ' attacker's loss.
                                                        tempDefLoss = CellularAutomatonGetTotalPowerOn(tempNeighbour.x, tempNeighbour.y, front, frontAttackResults, False)
                                                        If tempDefLoss > tempPower Then
                                                            enemyx = tempNeighbour.x
                                                            enemyy = tempNeighbour.y
                                                            tempPower = tempDefLoss
                                                            frontstart = CellularAutomatonGetTotalPowerOn(tempNeighbour.x, tempNeighbour.y, front, frontAttackResults, True)
                                                            rivbonus = CellularAutomatonGetBestRiver(tempNeighbour.x, tempNeighbour.y, frontAttackResults)
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Next
                                    If enemyx > -1 Then
                                        MinEnemyPowerForAttackSuccess = CellularAutomatonGetMinimumAttackAdvantage(front.Stance, ai.map.HexObj(enemyx, enemyy).LandscapeType, rivbonus)
                                        ' Example: 900 attacking power against an enemy defence of
                                        ' 200 gives 4.5. An attacking front, with a minimum of 2
                                        ' on open ground, fights and, being over 3, captures; a
                                        ' holding front needs 3.5 to fight and 6 to capture.
                                        ' ModifyPower returns 1 for an empty defender hex.
                                        PowerRatio = tempPower / ModifyPower(troops.Value(enemyx, enemyy), enemySupply.Value(enemyx, enemyy), True, Nothing, False)
                                        If PowerRatio >= MinEnemyPowerForAttackSuccess Then
                                            'calculate loss
                                            tempAttLoss = CellularAutomatonGetLossForAttacker(front.Stance, tempPower, ModifyPower(troops.Value(enemyx, enemyy), enemySupply.Value(enemyx, enemyy), True, Nothing, False), ai.map.HexObj(enemyx, enemyy).LandscapeType, rivbonus, frontstart)
                                            ' Overwhelming odds above 100 to 1 cost the attacker
                                            ' nothing.
                                            If PowerRatio > 100 Then
                                                tempAttLoss = 0
                                            End If
                                            tempDefLoss = CellularAutomatonGetLossForDefender(front.Stance, tempPower, ModifyPower(troops.Value(enemyx, enemyy), enemySupply.Value(enemyx, enemyy), True, Nothing, False))
                                            'lose troops
                                            If tempAttLoss > 0 Then
                                                CellularAutomatonModifyTroopsOn(enemyx, enemyy, front, tempAttLoss, frontAttackResults)
                                            End If
                                            troops.Value(enemyx, enemyy) = troops.Value(enemyx, enemyy) - tempDefLoss
                                            If troops.Value(enemyx, enemyy) < 0 Then
                                                troops.Value(enemyx, enemyy) = 0
                                            End If
                                            SuccessRatio = 10
                                            If front.Stance = 3 Then SuccessRatio = 3
                                            'set in frontAttackResults
                                            frontAttackResults.Value(enemyx, enemyy) = 1
                                            'check for success
                                            If front.Stance = 2 Then SuccessRatio = 6
                                            If PowerRatio >= SuccessRatio Then
                                                'retreat enemy units
                                                CellularAutomatonRetreatEnemyTroops(enemyx, enemyy, front)
                                                'set owner to self
                                                owner.Value(enemyx, enemyy) = 1
                                                'move in ourselves
                                                CellularAutomatonMoveIn(enemyx, enemyy, front, frontAttackResults)
                                                'set in frontAttackResults
                                                frontAttackResults.Value(enemyx, enemyy) = 1
                                                ' The captured hex joins this front and takes the
                                                ' attacking hex's supply distance until supply is
                                                ' recomputed. Owner was set before
                                                ' CellularAutomatonMoveIn, so the new hex is not
                                                ' counted as an enemy neighbour there.
                                                frontline.Value(enemyx, enemyy) = front.FrontID
                                                friendlySupply.Value(enemyx, enemyy) = friendlySupply.Value(x, y)
                                            End If

                                            ' Marks that a fight happened, which allows another
                                            ' pass.
                                            frontcounter = 1
                                        End If
                                    End If
                                End If

                            End If
                        End If
                    End If
                Next
            Next
            stepCount = stepCount + 1
        Loop While frontcounter > 0 And stepCount < MAX_STEPS
    End Sub
    'take a point and attack..
    Public Sub CellularAutomatonEnemyAttack(ByVal attackForceModifier As Single)
        ' Enemy hexes with at least 100 troops, whose regime has relation 0 to the current regime
        ' or is the current regime, each pick one adjacent friendly target per pass. Mode 2 skips
        ' this method, mode 1 allows 2 passes and other modes 3. frontAttackResults is created
        ' once per call, and every chosen target is marked, so each friendly hex is targeted at
        ' most once per call.
        Dim realAttLoss, tempDefLoss, tempPower, enemyx, enemyy, tempLoss, rivbonus As Integer
        Dim preferX, preferY, preferScore As Integer
        Dim i As Integer
        Dim loopCount As Integer = 0
        Dim maxLosses As Integer = 3
        Dim riverType, riverCost As Integer
        Dim TempFriendlyPower As Boolean
        Dim tempNeighbour As Coordinate
        If ai.VAR_ENEMYMOVE_PROGNOSIS_MODE = 1 Then
            maxLosses = 2
        End If
        If ai.VAR_ENEMYMOVE_PROGNOSIS_MODE = 2 Then Exit Sub
        Dim frontAttackResults As New AIMatrix(ai)
        Dim MinEnemyPowerForAttackSuccess As Single 'minimum power ratio for enemy attack to continue
        Dim tempTroops As Integer
        Do
            i = 0
            For x = 0 To ai.map.MapWidth
                For y = 0 To ai.map.MapHeight
                    If owner.Value(x, y) = 2 AndAlso (ai.game.Data.RegimeObj(ai.game.Data.Turn).RegimeRel(ai.map.HexObj(x, y).Regime) = 0 Or ai.map.HexObj(x, y).Regime = ai.game.Data.Turn) _
                            AndAlso (enemySupply.Value(x, y) < 999 Or 0 = 0) _
                            AndAlso troops.Value(x, y) >= 100 And frontAttackResults.Value(x, y) = 0 Then

                        'find the preferred friendly target (bottleneck and victory points)
                        preferX = -1
                        preferY = -1
                        preferScore = 0
                        For z = 0 To 5
                            tempNeighbour = ai.TempHexNeighbour(x, y, z)

                            If tempNeighbour.onmap Then
                                If owner.Value(tempNeighbour.x, tempNeighbour.y) = 1 Then
                                    If ai.game.Data.LandscapeTypeObj(ai.map.HexObj(tempNeighbour.x, tempNeighbour.y).LandscapeType).AIBlock < 1 Then
                                        TempFriendlyPower = True
                                        ' A river without a bridge blocks the target until run ×
                                        ' 50 exceeds the river's MovePenalty(2). A penalty of 120
                                        ' blocks runs 1 and 2 and allows run 3.
                                        riverType = ai.game.Data.MapObj(0).HexObj(x, y).RiverType(z)
                                        If riverType > -1 Then
                                            If ai.game.Data.MapObj(0).HexObj(x, y).Bridge(z) = False Then
                                                riverCost = ai.game.Data.RiverTypeObj(riverType).MovePenalty(2)
                                                If (run * 50) <= riverCost Then
                                                    TempFriendlyPower = False
                                                End If
                                            End If
                                        End If
                                        If TempFriendlyPower = True Then
                                            ' Preference is the bottleneck value plus twice the VP
                                            ' on the friendly hex; only a positive total can
                                            ' become preferred.
                                            Dim tempFriendly As Integer = friendlyBottleneck.Value(tempNeighbour.x, tempNeighbour.y)
                                            'add vp-modifier to friendly request
                                            tempFriendly = tempFriendly + (vp.Value(tempNeighbour.x, tempNeighbour.y) * 2)

                                            If tempFriendly > preferScore Then
                                                preferX = tempNeighbour.x
                                                preferY = tempNeighbour.y
                                                preferScore = tempFriendly
                                            End If

                                        End If
                                    End If
                                End If
                            End If
                        Next
                        enemyx = -1
                        enemyy = -1
                        tempDefLoss = -9999
                        rivbonus = -1

                        For z = 0 To 5
                            tempNeighbour = ai.TempHexNeighbour(x, y, z)
                            If tempNeighbour.onmap Then
                                If frontAttackResults.Value(tempNeighbour.x, tempNeighbour.y) < 1 And owner.Value(tempNeighbour.x, tempNeighbour.y) = 1 Then
                                    If ai.game.Data.LandscapeTypeObj(ai.map.HexObj(tempNeighbour.x, tempNeighbour.y).LandscapeType).AIBlock < 1 Then
                                        TempFriendlyPower = True
                                        riverType = ai.game.Data.MapObj(0).HexObj(x, y).RiverType(z)
                                        If riverType > -1 Then
                                            If ai.game.Data.MapObj(0).HexObj(x, y).Bridge(z) = False Then
                                                riverCost = ai.game.Data.RiverTypeObj(riverType).MovePenalty(2)
                                                If (run * 50) <= riverCost Then
                                                    TempFriendlyPower = False
                                                End If
                                            End If
                                        End If
                                        If TempFriendlyPower = True Then
                                            'get best possible power
                                            tempLoss = CellularAutomatonGetTotalEnemyPowerOn(tempNeighbour.x, tempNeighbour.y, frontAttackResults)
                                            If troops.Value(tempNeighbour.x, tempNeighbour.y) < 1 Then
                                                tempLoss = tempLoss * 25
                                            Else
                                                ' Example: 400 enemy power against 100 troops is a
                                                ' ratio of 4, giving 200 + 200 × 4 = 1000. The ratio
                                                ' is clamped to 0.2-5 before use, and an empty
                                                ' target multiplies the power by 25 instead.
                                                tempLoss = CInt((tempLoss / 2) + ((tempLoss / 2) * (Math.Max(0.2, Math.Min(5, tempLoss / troops.Value(tempNeighbour.x, tempNeighbour.y))))))
                                            End If
                                            ' Attackers also weigh the target's bottleneck: 400
                                            ' troops next to a bottleneck value of 100 add 400 ×
                                            ' 10 / 50 = 80. The preferred target is then doubled,
                                            ' and the attacker's own VP adds VP × Max(3, VP).
                                            tempLoss = tempLoss + CInt(troops.Value(x, y) * 1 * (Math.Sqrt(friendlyBottleneck.Value(tempNeighbour.x, tempNeighbour.y)) / 50))
                                            If preferX = tempNeighbour.x And preferY = tempNeighbour.y Then
                                                tempLoss = tempLoss * 2
                                            End If
                                            tempLoss = tempLoss + (vp.Value(x, y) * Math.Max(3, vp.Value(x, y)))

                                            If tempLoss > tempDefLoss Then
                                                enemyx = tempNeighbour.x
                                                enemyy = tempNeighbour.y
                                                tempDefLoss = tempLoss
                                                tempPower = CellularAutomatonGetTotalEnemyPowerOn(tempNeighbour.x, tempNeighbour.y, frontAttackResults)
                                                rivbonus = CellularAutomatonGetBestRiver(tempNeighbour.x, tempNeighbour.y, frontAttackResults)
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next
                        ' Once a target is found, it is marked at the end of this block even if no
                        ' attack happens, so it is not chosen again in this call.
                        If enemyx > -1 Then
                            'seek total power on friendly hex
                            tempPower = CellularAutomatonGetTotalEnemyPowerOn(enemyx, enemyy, frontAttackResults)
                            MinEnemyPowerForAttackSuccess = CellularAutomatonGetMinimumAttackAdvantage(3, ai.map.HexObj(enemyx, enemyy).LandscapeType, rivbonus)
                            ' An attack needs more than 100 enemy power and more than the friendly
                            ' defence times the minimum advantage for an attacking stance.
                            If tempPower > 100 Then
                                If tempPower > ModifyPower(troops.Value(enemyx, enemyy), friendlySupply.Value(enemyx, enemyy), True, Nothing, True) * MinEnemyPowerForAttackSuccess Then
                                    realAttLoss = CellularAutomatonGetLossForAttacker(3, tempPower, _
                                                   ModifyPower(troops.Value(enemyx, enemyy), friendlySupply.Value(enemyx, enemyy), True, Nothing, True), ai.map.HexObj(enemyx, enemyy).LandscapeType, rivbonus)
                                    tempDefLoss = CellularAutomatonGetLossForDefender(3, tempPower, _
                                                   ModifyPower(troops.Value(enemyx, enemyy), friendlySupply.Value(enemyx, enemyy), True, Nothing, True))

                                    ' Losses are scaled by the run-dependent factor, then by 0.75
                                    ' for the enemy and 0.25 for the friendly hex. With a factor
                                    ' of 0.5, base losses of 40 and 80 become 15 and 10.
                                    realAttLoss = realAttLoss * attackForceModifier
                                    tempDefLoss = tempDefLoss * attackForceModifier
                                    'actual attack-force-modifier on enemy
                                    realAttLoss = realAttLoss * 0.75
                                    tempDefLoss = tempDefLoss * 0.25
                                    'modify enemyhexes for attack
                                    CellularAutomatonModifyEnemyTroopsOn(enemyx, enemyy, realAttLoss, frontAttackResults)
                                    tempTroops = CInt(troops.Value(enemyx, enemyy) / 2)
                                    troops.Value(enemyx, enemyy) = troops.Value(enemyx, enemyy) - tempDefLoss
                                    ' A capture needs enemy power above three times the friendly
                                    ' troops left, and the friendly loss times 3 must be at least
                                    ' those troops. The survivors are raised to at least half
                                    ' their pre-attack number before they retreat to neighbours,
                                    ' and then owner, frontline and supply are switched to the
                                    ' enemy side.
                                    If CellularAutomatonGetTotalEnemyPowerOn(enemyx, enemyy, frontAttackResults) > troops.Value(enemyx, enemyy) * 3 Then
                                        If tempDefLoss * 3 >= troops.Value(enemyx, enemyy) Then
                                            If tempTroops > troops.Value(enemyx, enemyy) Then
                                                troops.Value(enemyx, enemyy) = tempTroops
                                            End If

                                            CellularAutomatonRetreatFriendlyTroops(enemyx, enemyy, frontline)
                                            'set owner to enemy
                                            owner.Value(enemyx, enemyy) = 2
                                            'move in enemy
                                            CellularAutomatonEnemyMoveIn(enemyx, enemyy, frontAttackResults)
                                            frontAttackResults.Value(enemyx, enemyy) = 1
                                            frontline.Value(enemyx, enemyy) = 0
                                            enemySupply.Value(enemyx, enemyy) = enemySupply.Value(x, y)
                                            i = 1
                                        End If
                                    End If
                                End If
                            End If
                            'set in frontAttackResults
                            frontAttackResults.Value(enemyx, enemyy) = 1
                        End If
                    End If
                Next
            Next
            loopCount = loopCount + 1
        Loop While i > 0 And loopCount < maxLosses

    End Sub

    ''' <summary>
    ''' Splits the hex's troops evenly by the number of adjacent enemy hexes, adds a share only to
    ''' those not blocked by terrain, and empties the hex. Example: 90 troops with three enemy
    ''' neighbours, one of them blocked, give 30 to each of the other two; with no enemy neighbour
    ''' all 90 are removed. Returns 0.
    ''' </summary>
    Public Function CellularAutomatonRetreatEnemyTroops(ByVal x As Integer, ByVal y As Integer, ByVal front As AIFront) As Integer
        Dim success As Integer
        Dim filledhexes As Integer = 0
        For z = 0 To 5
            Dim tempNeighbour As Coordinate = ai.TempHexNeighbour(x, y, z)
            If tempNeighbour.onmap Then
                If owner.Value(tempNeighbour.x, tempNeighbour.y) = 2 Then
                    filledhexes = filledhexes + 1
                End If
            End If
        Next
        If filledhexes > 0 Then
            Dim tempTroops As Integer = troops.Value(x, y) / filledhexes
            For z = 0 To 5
                Dim tempNeighbour As Coordinate = ai.TempHexNeighbour(x, y, z)
                If tempNeighbour.onmap Then
                    If owner.Value(tempNeighbour.x, tempNeighbour.y) = 2 Then
                        If ai.game.Data.LandscapeTypeObj(ai.map.HexObj(tempNeighbour.x, tempNeighbour.y).LandscapeType).AIBlock < 1 Then
                            troops.Value(tempNeighbour.x, tempNeighbour.y) = troops.Value(tempNeighbour.x, tempNeighbour.y) + tempTroops
                        End If
                    End If
                End If
            Next
        End If
        troops.Value(x, y) = 0
        CellularAutomatonRetreatEnemyTroops = success
    End Function
    ''' <summary>
    ''' Prefers open friendly neighbours on the same front; if there are none, every open friendly
    ''' neighbour takes a share. Integer division rounds each share (100 over 3 gives 33), and the
    ''' source hex is always emptied, so its troops are lost when no neighbour qualifies. Neighbours
    ''' with front 0 take the source's front ID.
    ''' </summary>
    Public Function CellularAutomatonRetreatFriendlyTroops(ByVal x As Integer, ByVal y As Integer, ByVal frontlines As AIMatrix) As Integer

        Dim success As Integer
        Dim filledhexes As Integer = 0
        Dim filledhexes3 As Integer = 0
        Dim tempTroops As Integer = 0
        For z = 0 To 5
            Dim tempNeighbour As Coordinate = ai.TempHexNeighbour(x, y, z)
            If tempNeighbour.onmap Then
                If owner.Value(tempNeighbour.x, tempNeighbour.y) = 1 Then
                    If ai.game.Data.LandscapeTypeObj(ai.map.HexObj(tempNeighbour.x, tempNeighbour.y).LandscapeType).AIBlock < 1 Then
                        If frontlines.Value(tempNeighbour.x, tempNeighbour.y) = frontlines.Value(x, y) Then
                            filledhexes = filledhexes + 1
                        End If
                    End If
                End If
            End If
        Next
        If filledhexes > 0 Then
            tempTroops = troops.Value(x, y) / filledhexes
            For z = 0 To 5
                Dim tempNeighbour As Coordinate = ai.TempHexNeighbour(x, y, z)
                If tempNeighbour.onmap Then
                    If owner.Value(tempNeighbour.x, tempNeighbour.y) = 1 Then
                        If ai.game.Data.LandscapeTypeObj(ai.map.HexObj(tempNeighbour.x, tempNeighbour.y).LandscapeType).AIBlock < 1 Then
                            If frontlines.Value(tempNeighbour.x, tempNeighbour.y) = frontlines.Value(x, y) Then
                                troops.Value(tempNeighbour.x, tempNeighbour.y) = troops.Value(tempNeighbour.x, tempNeighbour.y) + tempTroops
                                If frontlines.Value(tempNeighbour.x, tempNeighbour.y) = 0 Then
                                    frontlines.Value(tempNeighbour.x, tempNeighbour.y) = frontlines.Value(x, y)
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        Else
            'no hexes of the same front available: try all other friendly neighbour-hexes
            tempTroops = 0
            filledhexes3 = 0
            For z = 0 To 5
                Dim tempNeighbour As Coordinate = ai.TempHexNeighbour(x, y, z)
                If tempNeighbour.onmap Then
                    If owner.Value(tempNeighbour.x, tempNeighbour.y) = 1 Then
                        If ai.game.Data.LandscapeTypeObj(ai.map.HexObj(tempNeighbour.x, tempNeighbour.y).LandscapeType).AIBlock < 1 Then
                            filledhexes3 = filledhexes3 + 1
                        End If
                    End If
                End If
            Next
            If filledhexes3 > 0 Then
                tempTroops = troops.Value(x, y) / filledhexes3
                For z = 0 To 5
                    Dim tempNeighbour As Coordinate = ai.TempHexNeighbour(x, y, z)
                    If tempNeighbour.onmap Then
                        If owner.Value(tempNeighbour.x, tempNeighbour.y) = 1 Then
                            If ai.game.Data.LandscapeTypeObj(ai.map.HexObj(tempNeighbour.x, tempNeighbour.y).LandscapeType).AIBlock < 1 Then
                                troops.Value(tempNeighbour.x, tempNeighbour.y) = troops.Value(tempNeighbour.x, tempNeighbour.y) + tempTroops
                                If frontlines.Value(tempNeighbour.x, tempNeighbour.y) = 0 Then
                                    frontlines.Value(tempNeighbour.x, tempNeighbour.y) = frontlines.Value(x, y)
                                End If
                            End If

                        End If
                    End If
                Next
            End If
        End If
        troops.Value(x, y) = 0
        CellularAutomatonRetreatFriendlyTroops = success
    End Function
    ''' <summary>
    ''' Sums the troops of unblocked friendly neighbours on the given front, each scaled by
    ''' ModifyPower as an attacker according to its supply distance. Passing getRealScore True
    ''' leaves out the front's OffensiveModifier.
    ''' </summary>
    Public Function CellularAutomatonGetTotalPowerOn(ByVal x As Integer, ByVal y As Integer, ByVal front As AIFront, ByVal blocked As AIMatrix, ByVal getRealScore As Boolean) As Integer
        'For 6 neighbours
        'check that it's friendly and the frontline matches and it is not blocked
        'add the strength * the applicable attack modifiers
        Dim z As Integer
        Dim tempPower As Integer
        Dim tempScore As Integer
        For z = 0 To 5
            Dim tempNeighbour As Coordinate = ai.TempHexNeighbour(x, y, z)
            If tempNeighbour.onmap Then
                If owner.Value(tempNeighbour.x, tempNeighbour.y) = 1 Then
                    If frontline.Value(tempNeighbour.x, tempNeighbour.y) = front.FrontID Then
                        If blocked.Value(tempNeighbour.x, tempNeighbour.y) = 0 Then
                            tempPower = troops.Value(tempNeighbour.x, tempNeighbour.y)
                            'modify power
                            If getRealScore = True Then
                                tempPower = ModifyPower(tempPower, friendlySupply.Value(tempNeighbour.x, tempNeighbour.y), False, Nothing, True)
                            Else
                                tempPower = ModifyPower(tempPower, friendlySupply.Value(tempNeighbour.x, tempNeighbour.y), False, front, True)
                            End If
                            tempScore = tempScore + tempPower
                        End If
                    End If
                End If
            End If
        Next
        CellularAutomatonGetTotalPowerOn = tempScore
    End Function
    ''' <summary>
    ''' Returns the river type on the edge of (x, y) with the highest positive TempDefenseBonus
    ''' among edges facing unblocked hexes of the other side, or -1 if there is none.
    ''' </summary>
    Public Function CellularAutomatonGetBestRiver(ByVal x As Integer, ByVal y As Integer, ByVal blocked As AIMatrix) As Integer

        Dim bestCombo As Integer = -1
        Dim bestCombo_score As Integer = 0
        Dim tempScore As Integer
        For z = 0 To 5
            Dim tempNeighbour As Coordinate = ai.TempHexNeighbour(x, y, z)
            If tempNeighbour.onmap Then
                If owner.Value(tempNeighbour.x, tempNeighbour.y) <> owner.Value(x, y) Then
                    If blocked.Value(tempNeighbour.x, tempNeighbour.y) = 0 Then
                        If ai.map.HexObj(x, y).RiverType(z) > -1 Then
                            tempScore = ai.game.Data.RiverTypeObj(ai.map.HexObj(x, y).RiverType(z)).TempDefenseBonus
                            If tempScore > bestCombo_score Then
                                bestCombo_score = tempScore
                                bestCombo = ai.map.HexObj(x, y).RiverType(z)
                            End If
                        End If
                    End If
                End If
            End If
        Next
        CellularAutomatonGetBestRiver = bestCombo
    End Function
    ''' <summary>
    ''' Sums unblocked enemy neighbours scaled by ModifyPower with their enemy supply distance.
    ''' ModifyPower returns 1 for empty hexes, so even empty unblocked enemy neighbours count toward
    ''' tempNeighbours. When Product is 6, four contributing neighbours double the total and five
    ''' quadruple it; six leave it unchanged.
    ''' </summary>
    Public Function CellularAutomatonGetTotalEnemyPowerOn(ByVal x As Integer, ByVal y As Integer, ByVal blocked As AIMatrix) As Integer
        'For 6 neighbours
        'check that it's enemy and it is not blocked
        'add the strength * the applicable modifiers

        Dim z As Integer
        Dim tempPower As Integer
        Dim tempScore As Integer
        Dim tempNeighbours As Integer = 0
        For z = 0 To 5
            Dim tempNeighbour As Coordinate = ai.TempHexNeighbour(x, y, z)
            If tempNeighbour.onmap Then
                If owner.Value(tempNeighbour.x, tempNeighbour.y) = 2 Then
                    If blocked.Value(tempNeighbour.x, tempNeighbour.y) = 0 Then
                        tempPower = troops.Value(tempNeighbour.x, tempNeighbour.y)
                        tempPower = ModifyPower(tempPower, enemySupply.Value(tempNeighbour.x, tempNeighbour.y), False, Nothing, False)
                        If tempPower > 0 Then tempNeighbours = tempNeighbours + 1
                        tempScore = tempScore + tempPower
                    End If
                End If
            End If
        Next
        If DrawMod.TGame.Data.Product = 6 Then
            If tempNeighbours = 4 Then tempScore = tempScore * 2
            If tempNeighbours = 5 Then tempScore = tempScore * 4
        End If
        CellularAutomatonGetTotalEnemyPowerOn = tempScore
    End Function
    ''' <summary>
    ''' Scales power by supply-distance tier as the distance passes the maximum, 25%, 50% and 75%
    ''' ranges: defenders keep 50%, 75%, 90% or 100%, and attackers keep 40%, 60%, 80%, 90% or 100%.
    ''' Example with ranges 20/15/10/5: a defender at 12 keeps 90% and an attacker at 12 keeps 80%.
    ''' Defenders then take their side's world defensive modifier. Power of 0 or less returns 1.
    ''' </summary>
    Public Function ModifyPower(ByVal power As Integer, ByVal supply As Integer, ByVal IsDefender As Boolean, ByVal front As AIFront, ByVal isFriendly As Boolean) As Integer
        If power > 0 Then
            If IsDefender = True Then
                If supply > ai.VAR_SUPPLY_MAXIMUM_RANGE Then
                    power = CInt(power * 0.5)
                ElseIf supply > ai.VAR_SUPPLY_25PERCENT_RANGE Then
                    power = CInt(power * 0.75)
                ElseIf supply > ai.VAR_SUPPLY_50PERCENT_RANGE Then
                    power = CInt(power * 0.9)
                ElseIf supply > ai.VAR_SUPPLY_75PERCENT_RANGE Then
                    power = power * 1
                End If
            Else
                If supply > ai.VAR_SUPPLY_MAXIMUM_RANGE Then
                    power = CInt(power * 0.4)
                ElseIf supply > ai.VAR_SUPPLY_25PERCENT_RANGE Then
                    power = CInt(power * 0.6)
                ElseIf supply > ai.VAR_SUPPLY_50PERCENT_RANGE Then
                    power = CInt(power * 0.8)
                ElseIf supply > ai.VAR_SUPPLY_75PERCENT_RANGE Then
                    power = CInt(power * 0.9)
                End If
                ' OffensiveModifier is a percentage, so a value of 20 turns 100 into 120.
                If IsNothing(front) = False Then
                    power = power + CInt(power * (front.OffensiveModifier / 100)) 'this should be used with discretion.
                End If
            End If

            If IsDefender = True Then
                If isFriendly = False Then
                    power = CInt(power * ai.VAR_DEFENSIVE_WORLD_MODIFIER_ENEMY)
                Else
                    power = CInt(power * ai.VAR_DEFENSIVE_WORLD_MODIFIER_FRIENDLY)
                End If
            End If
        Else
            Return 1
        End If
        Return power
    End Function
    ''' <summary>
    ''' Each unblocked friendly neighbour on the front sends troops / (its enemy neighbours + 1).
    ''' Example: 120 troops with 2 enemy neighbours send 40. The captured hex's owner is already 1,
    ''' so it is not counted as an enemy neighbour.
    ''' </summary>
    Public Sub CellularAutomatonMoveIn(ByVal x As Integer, ByVal y As Integer, ByVal front As AIFront, ByVal blocked As AIMatrix)
        Dim tempEnemies As Integer
        Dim tempTroops As Integer
        For z = 0 To 5
            Dim tempNeighbour As Coordinate = ai.TempHexNeighbour(x, y, z)
            If tempNeighbour.onmap Then 'least required check
                If owner.Value(tempNeighbour.x, tempNeighbour.y) = 1 Then
                    If frontline.Value(tempNeighbour.x, tempNeighbour.y) = front.FrontID Then
                        If blocked.Value(tempNeighbour.x, tempNeighbour.y) = 0 Then
                            'check that it's friendly and the frontline matches and it is not blocked
                            'move in a share of the troops
                            tempEnemies = CellularAutomatonGetNumberOfEnemyNeighbours(tempNeighbour.x, tempNeighbour.y)
                            tempTroops = troops.Value(tempNeighbour.x, tempNeighbour.y) / (tempEnemies + 1)
                            troops.Value(x, y) = troops.Value(x, y) + tempTroops
                            troops.Value(tempNeighbour.x, tempNeighbour.y) = troops.Value(tempNeighbour.x, tempNeighbour.y) - tempTroops
                        End If
                    End If
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Enemy counterpart: each unblocked enemy neighbour sends troops / (its friendly neighbours +
    ''' 1), and neighbours left below 1 are set to 0.
    ''' </summary>
    Public Sub CellularAutomatonEnemyMoveIn(ByVal x As Integer, ByVal y As Integer, ByVal blocked As AIMatrix)
        Dim tempTotal As Integer
        Dim tempTroops As Integer
        For z = 0 To 5
            Dim tempNeighbour As Coordinate = ai.TempHexNeighbour(x, y, z)
            If tempNeighbour.onmap Then 'least required check
                If owner.Value(tempNeighbour.x, tempNeighbour.y) = 2 Then
                    If blocked.Value(tempNeighbour.x, tempNeighbour.y) = 0 Then
                        'move in a share of the troops
                        tempTotal = CellularAutomatonGetNumberOfFriendlyNeighbours(tempNeighbour.x, tempNeighbour.y)

                        tempTroops = troops.Value(tempNeighbour.x, tempNeighbour.y) / (tempTotal + 1)
                        troops.Value(x, y) = troops.Value(x, y) + tempTroops
                        troops.Value(tempNeighbour.x, tempNeighbour.y) = troops.Value(tempNeighbour.x, tempNeighbour.y) - tempTroops

                        If troops.Value(tempNeighbour.x, tempNeighbour.y) < 1 Then
                            troops.Value(tempNeighbour.x, tempNeighbour.y) = 0
                        End If
                    End If
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Counts in-map neighbours whose owner is 2; this sizes the share each hex sends into a
    ''' captured hex.
    ''' </summary>
    Public Function CellularAutomatonGetNumberOfEnemyNeighbours(ByVal x As Integer, ByVal y As Integer) As Integer
        Dim tempScore As Integer = 0
        For z = 0 To 5
            Dim tempNeighbour As Coordinate = ai.TempHexNeighbour(x, y, z)
            If tempNeighbour.onmap Then
                If owner.Value(tempNeighbour.x, tempNeighbour.y) = 2 Then
                    tempScore = tempScore + 1
                End If
            End If
        Next
        CellularAutomatonGetNumberOfEnemyNeighbours = tempScore
    End Function
    Public Function CellularAutomatonGetNumberOfFriendlyNeighbours(ByVal x As Integer, ByVal y As Integer) As Integer
        Dim tempScore As Integer = 0
        For z = 0 To 5
            Dim tempNeighbour As Coordinate = ai.TempHexNeighbour(x, y, z)
            If tempNeighbour.onmap Then
                If owner.Value(tempNeighbour.x, tempNeighbour.y) = 1 Then
                    tempScore = tempScore + 1
                End If
            End If
        Next
        CellularAutomatonGetNumberOfFriendlyNeighbours = tempScore
    End Function
    ''' <summary>
    ''' Spreads the attacker's loss evenly over every unblocked friendly neighbour of the target,
    ''' not only those of the attacking front. The share is rounded, so a loss of 10 over 3 hexes
    ''' takes 3 from each.
    ''' </summary>
    Public Sub CellularAutomatonModifyTroopsOn(ByVal x As Integer, ByVal y As Integer, ByVal front As AIFront, ByVal attLoss As Integer, ByVal Blocked As AIMatrix)
        Dim friendlyHexes As Integer
        Dim tempLoss As Integer
        For z = 0 To 5
            Dim tempNeighbour As Coordinate = ai.TempHexNeighbour(x, y, z)
            If tempNeighbour.onmap Then
                If owner.Value(tempNeighbour.x, tempNeighbour.y) = 1 Then
                    If Blocked.Value(tempNeighbour.x, tempNeighbour.y) = 0 Then
                        friendlyHexes = friendlyHexes + 1
                    End If
                End If
            End If
        Next
        tempLoss = attLoss / friendlyHexes
        For z = 0 To 5
            Dim tempNeighbour As Coordinate = ai.TempHexNeighbour(x, y, z)
            If tempNeighbour.onmap Then
                If owner.Value(tempNeighbour.x, tempNeighbour.y) = 1 Then
                    If Blocked.Value(tempNeighbour.x, tempNeighbour.y) = 0 Then
                        troops.Value(tempNeighbour.x, tempNeighbour.y) = troops.Value(tempNeighbour.x, tempNeighbour.y) - tempLoss
                    End If
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Int floors the share: a loss of 10 over 3 enemy hexes takes 3 from each, and the remaining 1
    ''' is dropped.
    ''' </summary>
    Public Sub CellularAutomatonModifyEnemyTroopsOn(ByVal x As Integer, ByVal y As Integer, ByVal attLoss As Integer, ByVal Blocked As AIMatrix)
        Dim enemyHexes As Integer
        Dim tempLoss As Integer
        For z = 0 To 5
            Dim tempNeighbour As Coordinate = ai.TempHexNeighbour(x, y, z)
            If tempNeighbour.onmap Then
                If owner.Value(tempNeighbour.x, tempNeighbour.y) = 2 Then
                    If Blocked.Value(tempNeighbour.x, tempNeighbour.y) = 0 Then
                        enemyHexes = enemyHexes + 1
                    End If
                End If
            End If
        Next
        tempLoss = Int(attLoss / enemyHexes)
        For z = 0 To 5
            Dim tempNeighbour As Coordinate = ai.TempHexNeighbour(x, y, z)
            If tempNeighbour.onmap Then
                If owner.Value(tempNeighbour.x, tempNeighbour.y) = 2 Then
                    If Blocked.Value(tempNeighbour.x, tempNeighbour.y) = 0 Then
                        troops.Value(tempNeighbour.x, tempNeighbour.y) = troops.Value(tempNeighbour.x, tempNeighbour.y) - tempLoss
                    End If
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' The base ratio is 2 for attack, 3.5 for hold and 5 otherwise. Terrain and then river defence
    ''' bonuses each add 33% of their percentage, compounding. Example: attacking into terrain with
    ''' a 50% bonus gives 2 + 2 × 0.33 × 0.5 = 2.33, and a river with a 100% bonus raises that to
    ''' 2.33 × 1.33 = 3.10.
    ''' </summary>
    Public Function CellularAutomatonGetMinimumAttackAdvantage(ByVal stance As Integer, ByVal ltnr As Integer, ByVal riv As Integer) As Single
        Dim minimumAdvantage As Single = 5
        If stance = 3 Then
            minimumAdvantage = 2
        ElseIf stance = 2 Then
            minimumAdvantage = 3.5
        ElseIf stance = 1 Then
            minimumAdvantage = 5
        End If
        If ai.game.Data.LandscapeTypeObj(ltnr).TempDefenseBonus > 0 Then
            minimumAdvantage = minimumAdvantage + (minimumAdvantage * 0.33 * (ai.game.Data.LandscapeTypeObj(ltnr).TempDefenseBonus / 100))
        End If
        If riv > -1 Then
            If ai.game.Data.RiverTypeObj(riv).TempDefenseBonus > 0 Then
                minimumAdvantage = minimumAdvantage + (minimumAdvantage * 0.33 * (ai.game.Data.RiverTypeObj(riv).TempDefenseBonus / 100))
            End If
        End If
        CellularAutomatonGetMinimumAttackAdvantage = minimumAdvantage
    End Function
    ''' <summary>
    ''' The loss rate is 0.06 divided by the power ratio capped at 5, then raised by the terrain and
    ''' river bonus percentages. The loss is that rate times realAttackerPower when given (otherwise
    ''' attackPower), plus 1, capped at that base. Example: 600 against 200 gives a rate of 0.02,
    ''' and a real power of 500 loses 11. Stances other than 1-3 leave the rate at 0, so the loss is
    ''' 1.
    ''' </summary>
    Public Function CellularAutomatonGetLossForAttacker(ByVal stance As Integer, ByVal attackPower As Integer, ByVal defendPower As Integer, ByVal ltnr As Integer, ByVal rivtype As Integer, Optional ByVal realAttackerPower As Integer = -1) As Integer
        Dim attMod As Single
        If stance = 3 Then
            attMod = (0.06) / (Math.Min(5, attackPower / defendPower))
        ElseIf stance = 2 Then
            attMod = (0.06) / (Math.Min(5, attackPower / defendPower))
        ElseIf stance = 1 Then
            attMod = (0.06) / (Math.Min(5, attackPower / defendPower))
        End If
        If ai.game.Data.LandscapeTypeObj(ltnr).TempDefenseBonus > 0 Then
            attMod = attMod + (attMod * (ai.game.Data.LandscapeTypeObj(ltnr).TempDefenseBonus / 100))
        End If
        If rivtype > -1 Then
            If ai.game.Data.RiverTypeObj(rivtype).TempDefenseBonus > 0 Then
                attMod = attMod + (attMod * (ai.game.Data.RiverTypeObj(rivtype).TempDefenseBonus / 100))
            End If
        End If
        Dim attLoss As Integer
        If realAttackerPower > -1 Then
            attLoss = CInt(realAttackerPower * attMod) + 1
            If attLoss > realAttackerPower Then attLoss = realAttackerPower
        Else
            attLoss = CInt(attackPower * attMod) + 1
            If attLoss > attackPower Then attLoss = attackPower
        End If
        Return attLoss
    End Function
    ''' <summary>
    ''' The loss base is the uncompressed attack power, but the ratio uses powers compressed above
    ''' four regular stacks: the attacker keeps 4 times the square root of the excess, and the
    ''' defender just the square root. Example with a stack of 10: attack 140 becomes 80, defence 40
    ''' stays, the ratio of 2 gives 0.24, and the loss is CInt(33.6) + 1 = 35, capped at the
    ''' compressed defence.
    ''' </summary>
    Public Function CellularAutomatonGetLossForDefender(ByVal stance As Integer, ByVal attackPower As Integer, ByVal defendPower As Integer) As Integer
        Dim defMod As Single
        Dim defLoss As Integer = attackPower
        If attackPower > ai.VAR_HEX_STACK_REGULAR * 4 Then
            attackPower = CInt(ai.VAR_HEX_STACK_REGULAR * 4 + (4 * Math.Sqrt(attackPower - (ai.VAR_HEX_STACK_REGULAR * 4))))
        End If
        If defendPower > ai.VAR_HEX_STACK_REGULAR * 4 Then
            defendPower = CInt(ai.VAR_HEX_STACK_REGULAR * 4 + (Math.Sqrt(defendPower - (ai.VAR_HEX_STACK_REGULAR * 4))))
        End If
        If stance = 3 Then
            defMod = (0.12) * (Math.Min(5, attackPower / defendPower))
        ElseIf stance = 2 Then
            defMod = (0.12) * (Math.Min(5, attackPower / defendPower))
        ElseIf stance = 1 Then
            defMod = (0.12) * (Math.Min(5, attackPower / defendPower))
        End If
        defLoss = CInt(defLoss * defMod) + 1
        If defLoss > defendPower Then defLoss = defendPower
        Return defLoss
    End Function
    ''' <summary>
    ''' Delivers a reserve front's units once, when its Distance drops below iteration × 4. The
    ''' units' TempUnitPower, found by AIid and scaled by FriendlyMod, is spread over the target
    ''' front's hexes. Each hex gets the whole part, plus one more with a chance equal to the
    ''' fraction: 1000 power over 300 hexes gives 3 each, plus 1 with a 33% chance.
    ''' </summary>
    Public Sub CellularAutomatonReserveDelivery(ByVal front As AIFront, ByVal iteration As Integer)

        Dim averageTransShare As Single
        Dim PowerForPoint As Integer
        Dim frontSize As Integer


        Dim hexPowerModifier = 4

        Dim unr As Integer

        Dim i, x As Integer
        Dim spareTroops As Single
        'first divide in frontsize/hexes
        If front.tempDelivered = False Then
            If front.Distance < iteration * hexPowerModifier Then
                For x = 0 To ai.map.MapWidth
                    For y = 0 To ai.map.MapHeight
                        If frontline.Value(x, y) = front.TargetFrontID Then
                            frontSize = frontSize + 1
                        End If
                    Next
                Next

                For m = 0 To front.units.counter
                    unr = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(m))

                    If unr > -1 Then
                        PowerForPoint = PowerForPoint + ai.game.Data.UnitObj(unr).TempUnitPower
                    End If
                Next
                'strengthen friendlies by percentage to simulate 2-players=1-player situation
                PowerForPoint = CInt(PowerForPoint * FriendlyMod)
                averageTransShare = CSng(PowerForPoint / frontSize)
                ' i is the whole share per hex, and spareTroops is the fraction used as the
                ' probability of one extra.
                i = Int(averageTransShare)
                spareTroops = averageTransShare - i
                For x = 0 To ai.map.MapWidth
                    For y = 0 To ai.map.MapHeight
                        If frontline.Value(x, y) = front.TargetFrontID Then
                            troops.Value(x, y) = troops.Value(x, y) + i
                            If Rnd() < spareTroops Then
                                troops.Value(x, y) = troops.Value(x, y) + 1
                            End If
                        End If

                    Next
                Next
                front.tempDelivered = True
            End If
        End If
    End Sub
    ''' <summary>
    ''' Spreads VAR_REINFORCEMENTS_ENEMY over enemy hexes that hold troops within the 50% supply
    ''' range, using the same whole-part-plus-random-fraction scheme as the reserve delivery.
    ''' </summary>
    Public Sub CellularAutomatonGiveEnemyReinforcements()
        Dim averageTransShare As Single
        Dim expired As Integer
        Dim enemyTroops As Integer

        Dim i, x As Integer
        Dim spareTroops As Single
        'first divide in frontsize/hexes
        For x = 0 To ai.map.MapWidth
            For y = 0 To ai.map.MapHeight
                If owner.Value(x, y) = 2 And troops.Value(x, y) > 0 Then
                    If enemySupply.Value(x, y) < ai.VAR_SUPPLY_50PERCENT_RANGE Then
                        enemyTroops = enemyTroops + 1
                    End If
                End If
            Next
        Next
        expired = ai.VAR_REINFORCEMENTS_ENEMY

        ' Example: 50 reinforcements over 20 hexes is 2.5, so each hex gets 2 and one more about
        ' half the time.
        averageTransShare = expired / enemyTroops
        i = Int(averageTransShare)
        spareTroops = averageTransShare - i

        For x = 0 To ai.map.MapWidth
            For y = 0 To ai.map.MapHeight
                If owner.Value(x, y) = 2 And troops.Value(x, y) > 0 Then
                    If enemySupply.Value(x, y) < ai.VAR_SUPPLY_50PERCENT_RANGE Then
                        troops.Value(x, y) = troops.Value(x, y) + i
                        If Rnd() < spareTroops Then
                            troops.Value(x, y) = troops.Value(x, y) + 1
                        End If
                    End If
                End If
            Next
        Next

    End Sub
    ''' <summary>
    ''' Friendly counterpart over friendly front hexes within the 50% supply range, using
    ''' VAR_REINFORCEMENTS_FRIENDLY.
    ''' </summary>
    Public Sub CellularAutomatonGiveFriendlyReinforcements()
        Dim averageTransShare As Single
        Dim expired As Integer
        Dim friendlyTroops As Integer

        Dim i, x As Integer
        Dim spareTroops As Single
        'first divide in frontsize/hexes
        For x = 0 To ai.map.MapWidth
            For y = 0 To ai.map.MapHeight
                If frontline.Value(x, y) > 0 Then
                    If owner.Value(x, y) = 1 Then
                        If friendlySupply.Value(x, y) < ai.VAR_SUPPLY_50PERCENT_RANGE Then
                            friendlyTroops = friendlyTroops + 1
                        End If
                    End If
                End If
            Next
        Next
        expired = ai.VAR_REINFORCEMENTS_FRIENDLY

        averageTransShare = expired / friendlyTroops
        i = Int(averageTransShare)
        spareTroops = averageTransShare - i

        For x = 0 To ai.map.MapWidth
            For y = 0 To ai.map.MapHeight
                If frontline.Value(x, y) > 0 Then
                    If owner.Value(x, y) = 1 Then
                        If friendlySupply.Value(x, y) < ai.VAR_SUPPLY_50PERCENT_RANGE Then
                            troops.Value(x, y) = troops.Value(x, y) + i
                            If Rnd() < spareTroops Then
                                troops.Value(x, y) = troops.Value(x, y) + 1
                            End If
                        End If
                    End If
                End If
            Next
        Next

    End Sub
    ''' <summary>
    ''' A FrontType 1 front keeps its IDs only if at least one of its hexes touches an enemy hex;
    ''' otherwise every hex carrying its ID is set to 0. The list itself is not changed.
    ''' </summary>
    Public Sub CellularAutomatonRemoveFrontsWithoutFrontline(ByRef frontList As AIFrontList)
        For n = 0 To frontList.Counter
            If frontList.Front(n).FrontType = 1 Then
                'remove it if it exists but has NO frontline
                Dim safeHexAround As Integer = 0
                For x = 0 To ai.map.MapWidth
                    For y = 0 To ai.map.MapHeight
                        If frontline.Value(x, y) = frontList.Front(n).FrontID Then
                            For i = 0 To 5
                                Dim tempNeighbour As Coordinate = ai.TempHexNeighbour(x, y, i)
                                If owner.Value(tempNeighbour.x, tempNeighbour.y) = 2 Then
                                    safeHexAround = 1
                                End If
                            Next
                            ' Exit For leaves only the innermost loop, so both the y and the x
                            ' loops test the flag.
                            If safeHexAround = 1 Then Exit For
                        End If
                    Next
                    If safeHexAround = 1 Then Exit For
                Next
                If safeHexAround = 0 Then
                    For x = 0 To ai.map.MapWidth
                        For y = 0 To ai.map.MapHeight
                            If frontline.Value(x, y) = frontList.Front(n).FrontID Then
                                frontline.Value(x, y) = 0
                            End If
                        Next
                    Next
                End If

            End If
        Next

    End Sub
    ''' <summary>
    ''' Each eligible hex (one without a front ID, or further than mindist from the enemy) sends all
    ''' its troops to the open friendly hex within range that is closest to the enemy. Arrivals wait
    ''' in moved and are added only at the end, so they do not move again; the scan repeats up to 5
    ''' passes. Example: a rear hex at enemy distance 7 with range 4 sends its troops to a hex at
    ''' distance 3.
    ''' </summary>
    Public Sub CellularAutomatonMoveTowardsFront(ByVal range As Integer, ByVal mindist As Integer)
        'move friendly troops to the hex within range that is closest to the enemy
        'mindist: only move units at least at a certain distance from the enemy.
        Dim best_score, best_x, best_y, tempDist As Integer
        Dim changed As Integer
        Dim tx, ty As Integer
        Dim moveQty As Integer
        Dim loop_count As Integer = 0
        Dim distanceToEnemy As AIMatrix = owner.Clone
        distanceToEnemy.SetAllValuesNotValueXTo(0, 2)
        distanceToEnemy.ExpandAndAddValueForAnyRegime(9999, False, 9999, False)
        Dim moved As AIMatrix = New AIMatrix(ai)
        Do
            changed = 0
            For x = 0 To ai.map.MapWidth
                For y = 0 To ai.map.MapHeight
                    If (frontline.Value(x, y) = 0 Or distanceToEnemy.Value(x, y) > mindist) AndAlso troops.Value(x, y) > 0 And owner.Value(x, y) = 1 Then
                        best_score = 999999
                        best_x = -1
                        best_y = -1
                        For xloop = x - (range + 1) To x + (range + 1)
                            For yloop = y - (range + 1) To y + (range + 1)
                                tx = xloop
                                ty = yloop
                                ' On wrapping maps x wraps around; y does not.
                                If ai.map.MapLoop Then
                                    If tx < 0 Then tx = ai.map.MapWidth + 1 + tx
                                    If tx > ai.map.MapWidth Then tx = tx - (ai.map.MapWidth + 1)
                                End If
                                If tx >= 0 And ty >= 0 And tx <= ai.map.MapWidth And ty <= ai.map.MapHeight AndAlso ai.game.Data.LandscapeTypeObj(ai.map.HexObj(tx, ty).LandscapeType).AIBlock < 1 Then
                                    tempDist = ai.game.HandyFunctionsObj.Distance(x, y, 0, tx, ty, 0, 9999)
                                    If tempDist > 0 And tempDist <= range AndAlso owner.Value(tx, ty) = 1 Then
                                        If distanceToEnemy.Value(tx, ty) < best_score Then
                                            best_score = distanceToEnemy.Value(tx, ty)
                                            best_x = tx
                                            best_y = ty
                                        End If
                                    End If
                                End If
                            Next
                        Next
                        If best_x > -1 Then
                            moveQty = troops.Value(x, y)
                            troops.Value(x, y) = troops.Value(x, y) - moveQty
                            moved.Value(best_x, best_y) = moved.Value(best_x, best_y) + moveQty
                            changed = 1
                        End If
                    End If
                Next
            Next
            loop_count = loop_count + 1
        Loop While changed > 0 And loop_count < 5
        For x = 0 To ai.map.MapWidth
            For y = 0 To ai.map.MapHeight
                ' Arrivals are merged once, after all passes.
                troops.Value(x, y) = troops.Value(x, y) + moved.Value(x, y)
            Next
        Next
    End Sub
    ''' <summary>
    ''' Enemy counterpart: picks the enemy hex within range that minimises distance to friendly
    ''' territory × 100 + VP, so distance 2 with VP 5 (205) beats distance 3 with VP 0 (300).
    ''' </summary>
    Public Sub CellularAutomatonMoveEnemyTowardsFront(ByVal range As Integer, ByVal mindist As Integer)
        'move enemy troops to the hex within range that is closest to friendly territory (victory points break ties)
        Dim best_score, best_x, best_y, tempDist As Integer
        Dim changed As Integer
        Dim tx, ty As Integer
        Dim moveQty As Integer
        Dim loop_count As Integer = 0
        Dim distanceToFriendly As AIMatrix = owner.Clone
        distanceToFriendly.SetAllValuesNotValueXTo(0, 1)
        distanceToFriendly.ExpandAndAddValueForAnyRegime(25, False, 9999, False)
        Dim moved As AIMatrix = New AIMatrix(ai)
        Do
            changed = 0
            For x = 0 To ai.map.MapWidth
                For y = 0 To ai.map.MapHeight
                    If distanceToFriendly.Value(x, y) > mindist AndAlso troops.Value(x, y) > 0 And owner.Value(x, y) = 2 Then
                        best_score = 999999
                        best_x = -1
                        best_y = -1
                        For xloop = x - (range + 1) To x + (range + 1)
                            For yloop = y - (range + 1) To y + (range + 1)
                                tx = xloop
                                ty = yloop
                                If ai.map.MapLoop Then
                                    If tx < 0 Then tx = ai.map.MapWidth + 1 + tx
                                    If tx > ai.map.MapWidth Then tx = tx - (ai.map.MapWidth + 1)
                                End If
                                If tx >= 0 And ty >= 0 And tx <= ai.map.MapWidth And ty <= ai.map.MapHeight AndAlso ai.game.Data.LandscapeTypeObj(ai.map.HexObj(tx, ty).LandscapeType).AIBlock < 1 Then
                                    tempDist = ai.game.HandyFunctionsObj.Distance(x, y, 0, tx, ty, 0, 9999)
                                    If tempDist > 0 And tempDist <= range AndAlso owner.Value(tx, ty) = 2 AndAlso distanceToFriendly.Value(tx, ty) * 100 + vp.Value(tx, ty) < best_score Then
                                        best_score = distanceToFriendly.Value(tx, ty) * 100 + vp.Value(tx, ty)
                                        best_x = tx
                                        best_y = ty
                                    End If
                                End If
                            Next
                        Next
                        If best_x > -1 Then
                            moveQty = troops.Value(x, y)
                            troops.Value(x, y) = troops.Value(x, y) - moveQty
                            moved.Value(best_x, best_y) = moved.Value(best_x, best_y) + moveQty
                            changed = 1
                        End If
                    End If
                Next
            Next
            loop_count = loop_count + 1
        Loop While changed > 0 And loop_count < 5
        For x = 0 To ai.map.MapWidth
            For y = 0 To ai.map.MapHeight
                troops.Value(x, y) = troops.Value(x, y) + moved.Value(x, y)
            Next
        Next
    End Sub
    ''' <summary>
    ''' Spreads troops within a front, or everywhere for a Nothing front, toward friendly hexes with
    ''' the lowest troops-to-pressure ratio minus the bottleneck bonus. A move needs the target's
    ''' score plus what it has already received to be below the source's ratio, and it sends 25% of
    ''' the source's troops, at least 1. New empty hexes are filled only while freeSlots last.
    ''' Arrivals wait in moved until the end, over up to 5 passes.
    ''' </summary>
    Public Sub CellularAutomatonSpreadOut(ByVal front As AIFront, ByVal range As Integer, Optional ByVal useSpreadTroops As AIMatrix = Nothing, Optional ByVal setFrontIDtoMinus2 As Boolean = False)
        'stronger hexes give part of their troops to weaker hexes nearby, so strength differences level off
        Dim newScore, oldScore, bestScore, bestX, bestY, changed, dist As Integer
        Dim pressure As AIMatrix
        Dim unitCount As Integer
        Dim ratio As AIMatrix
        Dim frontArea As AIMatrix
        Dim frontidnr As Integer
        Dim tx, ty As Integer
        Dim unitCounter, freeSlots As Integer
        Dim troopClaimPercentage As Single = 0.25F
        Dim minimumStepSize As Integer = 1
        frontidnr = -1
        If Not IsNothing(front) Then
            frontidnr = front.FrontID
        End If
        ' With a front, the area is the front's own hexes widened by up to 4 rings. The values
        ' there divide the troops moved into another front's hexes.
        If frontidnr > 0 Then
            frontArea = frontline.Clone
            frontArea.RemoveValuesByNotMask(frontline, frontidnr)
            frontArea.SetValueXToValueY(frontidnr, 1)
            frontArea.ExpandAndAddValueForAnyRegime(4, True, 9999, False)
        Else
            frontArea = frontline.Clone
            frontArea.SetAllValuesTo(1)
        End If
        Dim moveQty As Integer
        Dim spreadTroops As AIMatrix
        ' Without a supplied field, the enemy pressure source is built the same way as teamTroops
        ' in CellularAutomatonFriendlyForces.
        If IsNothing(useSpreadTroops) Then
            spreadTroops = troops.Clone
            spreadTroops.RemoveValuesByNotMask(owner, 2)
            spreadTroops = spreadTroops.AverageValuesForSameRegime(5, owner, False, 2)
            spreadTroops.AddValue(troops, 1)
            spreadTroops.SetValueXToValueY(0, 1)
            spreadTroops.RemoveValuesByNotMask(owner, 2)
        Else
            spreadTroops = useSpreadTroops
        End If
        ' Pressure and ratio are built for all fronts (-1). The value -2 still passes every
        ' frontidnr < 0 test, but it keeps the front.units read and the stamping of frontidnr
        ' below from running.
        If setFrontIDtoMinus2 Then
            frontidnr = -1
        End If
        pressure = ai.SetEnemyPressureMatrix(owner, spreadTroops, frontline, frontidnr, -1, -1, -1, -1)
        ratio = ai.SetRatioInPercentage(troops, pressure, frontline, frontidnr)
        If setFrontIDtoMinus2 Then
            frontidnr = -2
        End If
        ratio.RemoveValueByPercentage(friendlyBottleneck, 100)
        ratio.RemoveValueByPercentage(friendlyBottleneck, 100)
        Dim loop_count As Integer = 0
        Dim moved As AIMatrix = New AIMatrix(ai)
        unitCount = 0
        For x = 0 To ai.map.MapWidth
            For y = 0 To ai.map.MapHeight
                If (frontline.Value(x, y) = frontidnr Or frontidnr < 0) And owner.Value(x, y) = 1 AndAlso ai.game.Data.MapObj(0).HexObj(x, y).UnitCounter > -1 Then
                    unitCount = unitCount + ai.game.Data.MapObj(0).HexObj(x, y).UnitCounter + 1
                End If
            Next
        Next
        ' freeSlots caps how many empty hexes can receive troops. It is the front's unit count
        ' plus the units already standing on eligible hexes, or a base of 9999 without a front,
        ' and it is tripled when Product is 6 or more.
        unitCounter = 9999
        freeSlots = 9999
        If frontidnr > -1 Then
            unitCounter = front.units.counter
            freeSlots = unitCounter + 1
        End If
        freeSlots = freeSlots + unitCount
        If freeSlots < 1 Then
            freeSlots = 1
        End If
        If ai.game.Data.Product >= 6 Then
            freeSlots = freeSlots * 3
        End If
        If freeSlots < 0 Then
            freeSlots = 0
        End If
        Do
            changed = 0
            For x = 0 To ai.map.MapWidth
                For y = 0 To ai.map.MapHeight
                    If (frontline.Value(x, y) = frontidnr Or frontidnr < 0) And owner.Value(x, y) = 1 AndAlso troops.Value(x, y) > 0 Then
                        bestScore = 999999
                        bestX = -1
                        bestY = -1
                        For xloop = x - (range + 1) To x + (range + 1)
                            For yloop = y - (range + 1) To y + (range + 1)
                                tx = xloop
                                ty = yloop
                                If ai.map.MapLoop Then
                                    If tx < 0 Then tx = ai.map.MapWidth + 1 + tx
                                    If tx > ai.map.MapWidth Then tx = tx - (ai.map.MapWidth + 1)
                                End If
                                If tx >= 0 And ty >= 0 And tx <= ai.map.MapWidth And ty <= ai.map.MapHeight AndAlso (frontline.Value(tx, ty) = frontline.Value(x, y) Or frontidnr < 0 Or frontArea.Value(tx, ty) > 0) AndAlso ai.game.Data.LandscapeTypeObj(ai.map.HexObj(tx, ty).LandscapeType).AIBlock < 1 Then
                                    dist = ai.game.HandyFunctionsObj.Distance(x, y, 0, tx, ty, 0, 9999)
                                    If dist > 0 And dist <= range Then
                                        If owner.Value(tx, ty) = 1 Then
                                            If pressure.Value(tx, ty) > 0 And ratio.Value(tx, ty) - friendlyBottleneck.Value(tx, ty) < bestScore Then
                                                If friendlySupply.Value(tx, ty) < 9999 Then
                                                    ' An empty target is allowed only while free slots
                                                    ' remain; occupied targets are always allowed.
                                                    If freeSlots > 0 Or troops.Value(tx, ty) + moved.Value(tx, ty) > 0 Then
                                                        bestScore = ratio.Value(tx, ty) - friendlyBottleneck.Value(tx, ty)
                                                        bestX = tx
                                                        bestY = ty
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        Next
                        If bestX > -1 Then
                            newScore = bestScore + moved.Value(bestX, bestY)
                            oldScore = ratio.Value(x, y)
                            If newScore < oldScore Then
                                If troops.Value(bestX, bestY) + moved.Value(bestX, bestY) < 1 Then
                                    freeSlots = freeSlots - 1
                                End If
                                ' Example: 40 troops move 10, and into another front's hex with an
                                ' area value of 2 that becomes 10 / 3 = 3. Below 1, one troop
                                ' moves, or everything if the hex holds less.
                                moveQty = CInt(troopClaimPercentage * troops.Value(x, y))
                                If Not (frontline.Value(bestX, bestY) = frontline.Value(x, y)) And frontArea.Value(bestX, bestY) > 0 Then
                                    moveQty = moveQty / (1 + frontArea.Value(bestX, bestY))
                                End If
                                If moveQty < minimumStepSize Then
                                    If troops.Value(x, y) >= minimumStepSize Then
                                        moveQty = minimumStepSize
                                    Else
                                        moveQty = troops.Value(x, y)
                                    End If
                                End If
                                If frontline.Value(bestX, bestY) = 0 And frontidnr > -1 Then
                                    frontline.Value(bestX, bestY) = frontidnr
                                ElseIf frontline.Value(bestX, bestY) = 0 And frontline.Value(x, y) > 0 Then
                                    frontline.Value(bestX, bestY) = frontline.Value(x, y)
                                End If
                                troops.Value(x, y) = troops.Value(x, y) - moveQty
                                moved.Value(bestX, bestY) = moved.Value(bestX, bestY) + moveQty
                                ' Ratios are refreshed as 100 × troops / pressure so that later
                                ' choices in the same pass see the move: 30 troops against
                                ' pressure 60 give 50, and zero pressure gives 999.
                                If pressure.Value(x, y) = 0 Then
                                    ratio.Value(x, y) = 999
                                Else
                                    ratio.Value(x, y) = CInt(100 * (troops.Value(x, y) / pressure.Value(x, y)))
                                End If
                                If pressure.Value(bestX, bestY) = 0 Then
                                    ratio.Value(bestX, bestY) = 999
                                Else
                                    ratio.Value(bestX, bestY) = CInt(100 * ((troops.Value(bestX, bestY) + moved.Value(bestX, bestY)) / pressure.Value(bestX, bestY)))
                                End If
                                changed = 1
                            End If
                        End If
                    End If
                Next
            Next
            loop_count = loop_count + 1
        Loop While changed > 0 And loop_count < 5
        For x = 0 To ai.map.MapWidth
            For y = 0 To ai.map.MapHeight
                troops.Value(x, y) = troops.Value(x, y) + moved.Value(x, y)
            Next
        Next
    End Sub
    ''' <summary>
    ''' Each front hex sends all its troops to the friendly hex within MAX_NUMBER_OF_STEPS that has
    ''' the lowest supply-route value plus troops already sent there, and only if that beats its own
    ''' route value. Example: a hex at route 8 with candidates at 5 and 6 picks 5; once 30 troops
    ''' arrive there that hex scores 35, so the next hex picks 6. Runs up to MAX_NUMBER_OF_STEPS
    ''' passes.
    ''' </summary>
    Public Sub CellularAutomatonFallBack(ByVal front As AIFront, ByVal MAX_NUMBER_OF_STEPS As Integer)
        'move the troops of the front back along the supply route
        Dim bestScore, bestX, bestY, changed, dist As Integer
        Dim pressure As AIMatrix
        Dim ratio As AIMatrix
        Dim maxRatio As Integer = 99999
        pressure = ai.SetEnemyPressureMatrix(owner, troops, frontline, front.FrontID, -1, -1, -1, -1)
        ratio = ai.SetRatioInPercentage(troops, pressure, frontline, front.FrontID)
        Dim moveQty As Integer
        Dim loop_count As Integer = 0
        Dim moved As AIMatrix = New AIMatrix(ai)
        Do
            changed = 0
            For x = 0 To ai.map.MapWidth
                For y = 0 To ai.map.MapHeight
                    If frontline.Value(x, y) = front.FrontID And owner.Value(x, y) = 1 AndAlso troops.Value(x, y) > 0 And ratio.Value(x, y) < maxRatio Then
                        bestScore = friendlySupplyRoute.Value(x, y)
                        bestX = -1
                        bestY = -1
                        For tx = x - MAX_NUMBER_OF_STEPS To x + MAX_NUMBER_OF_STEPS
                            For ty = y - MAX_NUMBER_OF_STEPS To y + MAX_NUMBER_OF_STEPS
                                If tx >= 0 And ty >= 0 And tx <= ai.map.MapWidth And ty <= ai.map.MapHeight AndAlso ai.game.Data.LandscapeTypeObj(ai.map.HexObj(tx, ty).LandscapeType).AIBlock < 1 Then
                                    dist = ai.game.HandyFunctionsObj.Distance(x, y, 0, tx, ty, 0, 9999)
                                    If dist > 0 And dist <= MAX_NUMBER_OF_STEPS AndAlso owner.Value(tx, ty) = 1 AndAlso friendlySupplyRoute.Value(tx, ty) + moved.Value(tx, ty) < bestScore And Not (tx = x And ty = y) Then
                                        bestScore = friendlySupplyRoute.Value(tx, ty) + moved.Value(tx, ty)
                                        bestX = tx
                                        bestY = ty
                                    End If
                                End If
                            Next
                        Next
                        If bestX > -1 Then
                            moveQty = troops.Value(x, y)
                            troops.Value(x, y) = troops.Value(x, y) - moveQty
                            If 0 > troops.Value(x, y) Then
                                troops.Value(x, y) = 0
                            End If
                            moved.Value(bestX, bestY) = moved.Value(bestX, bestY) + moveQty
                            If pressure.Value(x, y) = 0 Then
                                ratio.Value(x, y) = 999
                            Else
                                ratio.Value(x, y) = CInt(100 * (troops.Value(x, y) / pressure.Value(x, y)))
                            End If
                            If pressure.Value(bestX, bestY) = 0 Then
                                ratio.Value(bestX, bestY) = 999
                            Else
                                ratio.Value(bestX, bestY) = CInt(100 * ((troops.Value(bestX, bestY) + moveQty) / pressure.Value(bestX, bestY)))
                            End If
                            changed = 1
                        End If
                    End If
                Next
            Next
            loop_count = loop_count + 1
        Loop While changed > 0 And loop_count < MAX_NUMBER_OF_STEPS
        ' Negative leftovers are reset to 0 before the arrivals are merged.
        For x = 0 To ai.map.MapWidth
            For y = 0 To ai.map.MapHeight
                If 0 > troops.Value(x, y) Then
                    troops.Value(x, y) = 0
                End If
                troops.Value(x, y) = troops.Value(x, y) + moved.Value(x, y)
            Next
        Next
    End Sub
    ''' <summary>
    ''' Enemy counterpart with a 20-pass limit. Each enemy hex looks for an enemy hex within range
    ''' that minimises ratio × 100 / bottleneck modifier, and sends 40% of its troops, at least 5,
    ''' or everything if it has fewer.
    ''' </summary>
    Public Sub CellularAutomatonEnemySpreadOut(ByVal range As Integer)
        'enemy version of the spread-out: stronger enemy hexes give part of their troops to weaker enemy hexes nearby
        Dim bestScore, bestX, bestY, changed, dist As Integer
        Dim ratio As AIMatrix
        Dim pressure As AIMatrix
        Dim tx, ty As Integer
        Dim troopClaimPercentage As Single = 0.4F
        Dim maxStackSize As Integer = 5
        pressure = ai.SetFriendlyPressureMatrix(owner, troops, -1, -1, -1, -1)
        ratio = ai.SetRatioForEnemyInPercentage(troops, pressure, owner)
        Dim moveQty As Integer
        Dim bottleNeckModifier As Single
        Dim loop_count As Integer = 0
        Dim bottleneckDiff As Integer
        Dim moved As AIMatrix = New AIMatrix(ai)
        Do
            changed = 0
            For x = 0 To ai.map.MapWidth
                For y = 0 To ai.map.MapHeight
                    If owner.Value(x, y) = 2 And ai.game.Data.MapObj(0).HexObj(x, y).Regime >= 2 AndAlso troops.Value(x, y) > 0 Then
                        bestScore = 999999
                        bestX = -1
                        bestY = -1
                        For xloop = x - (range + 1) To x + (range + 1)
                            For yloop = y - (range + 1) To y + (range + 1)
                                tx = xloop
                                ty = yloop
                                If ai.map.MapLoop Then
                                    If tx < 0 Then tx = ai.map.MapWidth + 1 + tx
                                    If tx > ai.map.MapWidth Then tx = tx - (ai.map.MapWidth + 1)
                                End If
                                If tx >= 0 And ty >= 0 And tx <= ai.map.MapWidth And ty <= ai.map.MapHeight AndAlso ai.game.Data.LandscapeTypeObj(ai.map.HexObj(tx, ty).LandscapeType).AIBlock < 1 Then
                                    dist = ai.game.HandyFunctionsObj.Distance(x, y, 0, tx, ty, 0, 9999)
                                    If dist > 0 And dist <= range AndAlso owner.Value(tx, ty) = 2 And ratio.Value(tx, ty) > 0 Then
                                        ' The modifier is 10 plus or minus the clamped bottleneck
                                        ' difference / 1.25, so it runs from 2 to 18. A target 10
                                        ' or more above the source scores a ratio of 90 as 90 ×
                                        ' 100 / 18 = 500, and one 10 or more below scores 4500.
                                        bottleneckDiff = friendlyBottleneck.Value(tx, ty) - friendlyBottleneck.Value(x, y)
                                        If bottleneckDiff > 10 Then
                                            bottleneckDiff = 10
                                        End If
                                        If bottleneckDiff < -10 Then
                                            bottleneckDiff = -10
                                        End If
                                        bottleNeckModifier = 10
                                        If bottleneckDiff > 0 Then
                                            bottleNeckModifier = bottleNeckModifier + bottleneckDiff / 1.25F
                                        End If
                                        If bottleneckDiff < 0 Then
                                            bottleNeckModifier = bottleNeckModifier - Math.Abs(bottleneckDiff) / 1.25F
                                        End If
                                        If ratio.Value(tx, ty) * 100 / bottleNeckModifier < bestScore Then
                                            bestScore = CInt(ratio.Value(tx, ty) * 100 / bottleNeckModifier)
                                            bestX = tx
                                            bestY = ty
                                        End If
                                    End If
                                End If
                            Next
                        Next
                        ' Moves only while the target's received troops plus 40% of the source's
                        ' ratio stay below 60% of that ratio. With a source ratio of 200, this
                        ' means the target must have received fewer than 40.
                        If bestX > -1 AndAlso moved.Value(bestX, bestY) + CInt(troopClaimPercentage * ratio.Value(x, y)) < ratio.Value(x, y) - CInt(troopClaimPercentage * ratio.Value(x, y)) Then
                            moveQty = CInt(troopClaimPercentage * troops.Value(x, y))
                            If moveQty < maxStackSize Then
                                If troops.Value(x, y) >= maxStackSize Then
                                    moveQty = maxStackSize
                                Else
                                    moveQty = troops.Value(x, y)
                                End If
                            End If
                            troops.Value(x, y) = troops.Value(x, y) - moveQty
                            moved.Value(bestX, bestY) = moved.Value(bestX, bestY) + moveQty
                            If pressure.Value(x, y) = 0 Then
                                ratio.Value(x, y) = 999
                            Else
                                ratio.Value(x, y) = CInt(100 * (troops.Value(x, y) / pressure.Value(x, y)))
                            End If
                            If pressure.Value(bestX, bestY) = 0 Then
                                ratio.Value(bestX, bestY) = 999
                            Else
                                ratio.Value(bestX, bestY) = CInt(100 * ((troops.Value(bestX, bestY) + moved.Value(bestX, bestY)) / pressure.Value(bestX, bestY)))
                            End If
                            changed = 1
                        End If
                    End If
                Next
            Next
            loop_count = loop_count + 1
        Loop While changed > 0 And loop_count < 20
        For x = 0 To ai.map.MapWidth
            For y = 0 To ai.map.MapHeight
                troops.Value(x, y) = troops.Value(x, y) + moved.Value(x, y)
            Next
        Next
    End Sub
End Class
