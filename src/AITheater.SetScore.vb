' Scores one candidate set of moves for a single front of the AI theater, leaves the result in
' Score and returns a log string. SetScore replays MoveList against the theater's matrices (Owner,
' allTroops, FrontArea, the supply and distance grids) and the front's statistics. It then runs
' several rounds of simulated enemy moves through GetEnemyMove on cloned owner and troop matrices,
' taking supply ratios and held-hex counts between rounds. Those snapshots are blended and
' compared with the stored init values to build a float d1, which bonus and penalty sections
' adjust before it joins Score. Owner is changed in place partway through and copied back cell by
' cell just before the return.
Option Strict Off
Option Explicit On

Imports System.Math

Partial Public Class AITheater

    ''' <summary>
    ''' Returns a diagnostic string; the real result is written to Score. IsAttack with
    ''' AttackX/AttackY names an attack target, and that target's enemy supply decides whether the
    ''' enemy encirclement terms count. AttackX = -2 forces scoring even when MoveList is empty and
    ''' is reset to -1 afterwards. RetreatToEnmDist above -1 turns on the scoring of destinations by
    ''' their distance to the enemy.
    ''' </summary>
    Public Function SetScore(ByVal doLog As Boolean, Optional ByVal IsAttack As Boolean = False, Optional ByVal AttackX As Integer = -1, Optional ByVal AttackY As Integer = -1, Optional ByVal RetreatToEnmDist As Integer = -1) As String
        ' hlp collects labelled intermediate values section by section and is returned at the end;
        ' with debug off it is replaced by "x" just before the return.
        Dim hlp As String = ""

        ' These short integer locals are reused for unrelated quantities from section to section,
        ' w4 and w5 above all, so check the latest assignment before relying on one in a change.
        Dim a, ii, j, i1, j1, w1, w3, w3a, w4, w5, s, r, z, t, x, y, d, e As Integer
        Dim tjx, tjy, tjp, origx, origy, allox, alloy, fromX, fromY, iuId, distGain, ax, tkx, isp, ij, ia, it2, w5i, w20, w25 As Integer
        Dim u1, unitPower, reachX, reachY, defPower, enmAttPower, ix, tempmoveInt, g3, g4 As Integer
        ' d1 becomes the running float score that most sections add to before it is folded into
        ' Score. enmAllOut and enmFrOut start at zero and only ever receive the enemy supply
        ' terms.
        Dim d1, e1, f1, g1, h, hFront, enmAllOut, enmFrOut, h1, g, itsg, w9 As Single
        Dim encRatio1, encRatio2, encRatio5, encRatio6 As Single
        Dim h3 As AIMove
        Dim front2 As AIFront
        Dim l1 As AIUnitList
        Dim tempmoveCoord, tmp1121, tmp1122, avgCoord As Coordinate

        'troops before any simulated enemy move
        Dim allTroopsAtStart As AIMatrix = allTroops.Clone

        'no moves yet -> ignore
        If MoveList.Counter = -1 And AttackX <> -2 Then
            ' This path returns before any matrix is cloned or flipped, so Owner needs no
            ' restoring here. AttackX = -2 bypasses it so that an empty move set can still be
            ' scored.
            Score = -9999999
            Return "NO MOVES = NO SCORE"
        End If

        ' prinp is an aggressiveness level from 0 upward. It sets how much of the incoming Score
        ' survives for an attacking move set and how many simulated enemy rounds and
        ' troop-averaging passes run; lower values run more of them.
        Dim prinp As Integer = 0

        ' For stance 3 the four tiers give 3, 2, 1 or 1, and the decrement below lowers that by
        ' one, floored at 0. Example: AverageStrength 4.8, UnitCountRatio 1.2 and 10 percent out
        ' of supply match the first tier, so prinp ends at 2.
        If front.Stance = 3 Then
            If front.AverageStrength >= 5 And front.UnitCountRatio > 1 And front.StatAvgPercentageOutOfSupply < 15 Then
                prinp = 3
            ElseIf front.AverageStrength >= 4.66 And front.UnitCountRatio > 0.75 And front.StatAvgPercentageOutOfSupply < 20 Then
                prinp = 2
            ElseIf front.AverageStrength >= 4.33 And front.UnitCountRatio > 0.66 And front.StatAvgPercentageOutOfSupply < 25 Then
                prinp = 1
            ElseIf front.AverageStrength >= 4 And front.UnitCountRatio > 1 And front.StatAvgPercentageOutOfSupply < 30 Then
                prinp = 1
            End If

            prinp -= 1
            If prinp < 0 Then
                prinp = 0
            End If
        ElseIf front.Stance = 2 Then
            ' Stance 2 can only reach 1 here; for both stances attackRatio may raise prinp further
            ' below, never lower it.
            If front.AverageStrength >= 3 And front.UnitCountRatio > 1 And front.StatAvgPercentageOutOfSupply < 30 Then
                prinp = 1
            End If
        End If

        'set temp enemy move limit
        If EnemyUnitCounter > -1 Then
            ' EnemyMoveLimit sums, cell by cell, the power of every enemy unit that no
            ' non-artillery move in MoveList attacks, weighted by how cheaply that unit can reach
            ' the cell. It is rebuilt on each call and read later by the encirclement driving
            ' force and the protection section.
            EnemyMoveLimit = New AIMatrix(ai, Width, Height, Top, Left)
            Dim tu, tv, w5EnmId, iuIdEnm, enmx, enmy, enmNotAttacked As Integer
            For w5 = 0 To EnemyUnitCounter
                iuIdEnm = ai.game.HandyFunctionsObj.GetUnitByAIid(Me.EnemyUnitId(w5))
                enmx = ai.game.Data.UnitObj(iuIdEnm).X
                enmy = ai.game.Data.UnitObj(iuIdEnm).Y
                ' An enemy unit counts as attacked when any non-artillery move's on-map AttackOn
                ' matches its hex. Attacked units add nothing to the reach map, so planned attacks
                ' lower the threat near their targets.
                enmNotAttacked = 1
                For w5EnmId = 0 To MoveList.Counter
                    h3 = MoveList.Move(w5EnmId)
                    If Not IsNothing(h3.AttackOn) Then
                        If h3.AttackOn.onmap = True Then
                            If h3.IsArt = False Then
                                If h3.AttackOn.x = enmx And h3.AttackOn.y = enmy Then
                                    enmNotAttacked = 0
                                End If
                            End If
                        End If
                    End If
                Next

                If enmNotAttacked = 1 And Not IsNothing(EnemyMoveLimit) Then
                    For tu = 0 To Width
                        For tv = 0 To Height
                            If EnemyMoveCost(w5).Value(tu, tv) < 999 Then
                                ' The loop variable w5EnmId is reused here as the reach weight:
                                ' 100 minus the move cost, floored at 10. Example: TempUnitPower
                                ' 200 at cost 30 adds 200 * 70 / 100 = 140; at cost 95 the weight
                                ' is raised to 10 and adds 20. Cells at cost 999 or more get
                                ' nothing.
                                w5EnmId = 100 - EnemyMoveCost(w5).Value(tu, tv)
                                If w5EnmId < 10 Then
                                    w5EnmId = 10
                                End If
                                EnemyMoveLimit.Value(tu, tv) += CInt(ai.game.Data.UnitObj(iuIdEnm).TempUnitPower * w5EnmId / 100)
                            End If
                        Next
                    Next
                End If
            Next
            ' Percentify runs once, after every enemy unit has been summed. The protection section
            ' later compares these cell values against thresholds from 2 to 30.
            EnemyMoveLimit.Percentify()
        End If

        ' -2 has done its job of getting past the empty-list exit; from here on -1 means no attack
        ' target.
        If AttackX = -2 Then
            AttackX = -1
        End If

        hlp = hlp & "StartScore=" & Score.ToString & ".. "

        'init enemydist
        enemyDistance = Owner.Clone
        ' enemyDistance starts as Owner restricted to this front's area and is then masked against
        ' Owner value 1.
        enemyDistance.RemoveValuesByNotMask(FrontArea, front.FrontID)
        enemyDistance.RemoveValuesByMask(Owner, 1, -1)

        'units in enemy att dist
        Dim hlp1, hlp2 As Integer
        For hlp1 = 0 To Width
            For hlp2 = 0 To Height
                ' Enemy-owned hexes that actually carry units are seeded with 2. After the
                ' expansion and the subtraction of 2 below they read 0, and a larger value means a
                ' hex lies farther from the enemy.
                If ai.game.Data.MapObj(0).HexObj(GetRealX(hlp1), Top + hlp2).UnitCounter > -1 Then
                    If Owner.Value(hlp1, hlp2) = 2 Then 'its an enemy unit
                        enemyDistance.Value(hlp1, hlp2) = 2
                    End If
                End If
            Next
        Next

        'calc enemy distance
        Dim searchDist As Integer = 19
        ' searchDist of 19 is the radius handed to the expansion.
        enemyDistance.ExpandAndAddValueForAnyRegime(searchDist, False, 9999, False)

        'make sure that border is treated as 0 (not 2 = enemy dist aka attack range)
        enemyDistance.SetAllValuesSubtractWith(2)

        ' Both supply matrices are filled in place several times below. After the last refill the
        ' hold-score one reflects the owner state after all simulated enemy rounds, and that is
        ' the state every later section reads.
        Dim supplymatrixForHoldScore As AIMatrix = New AIMatrix(ai, Width, Height, Top, Left)
        Dim supplymatrixForEnemyLogistic As AIMatrix = New AIMatrix(ai, Width, Height, Top, Left)

        'init var
        a = 0
        ' origDistCntr and moveDistCntr total schwerpunktMatrix values at start and destination
        ' hexes in the second unit pass. The Weig pair totals weighted enemy distances in the
        ' first unit pass for the reward for moving closer.
        Dim moveDistCntr As Integer
        moveDistCntr = 0
        Dim origDistCntr As Integer
        origDistCntr = 0
        Dim origDistCntrWeig As Single
        Dim moveDistCntrWeig As Single
        origDistCntrWeig = 0
        moveDistCntrWeig = 0
        ' isAttackerDefender is true only for stance 2. It later rescales the hex and supply
        ' terms, the distance reward, the entrenchment penalty and the spread-score filter.
        Dim isAttackerDefender As Boolean = False

        If front.Stance = 2 Then
            isAttackerDefender = True
        End If

        'remove moves that leave the theater
        For ii = MoveList.Counter To 0 Step -1
            ' Walking from the end keeps the indices still to be visited valid after a move is
            ' dropped. A move is dropped by rebuilding MoveList without index ii, so MoveList
            ' becomes a new AIMoveList object. Only MoveTo is checked; moves without an on-map
            ' MoveTo stay in the list.
            h3 = MoveList.Move(ii)
            If h3.MoveTo.onmap = True Then
                origx = h3.MoveTo.x
                origy = h3.MoveTo.y
                ' The matrix column must not exceed Width and the row offset must not exceed
                ' Height, while the real coordinates must not be negative.
                If GetMatrixX(origx) <= Width And (origy - Top) <= Height And origx >= 0 And origy >= 0 Then
                    'everything ok
                Else
                    Dim llm2 As New AIMoveList
                    For tkx = 0 To MoveList.Counter
                        If tkx <> ii Then
                            llm2.AddMove(MoveList.Move(tkx))
                        End If
                    Next
                    MoveList = llm2
                End If
            End If
        Next

        ' The first pass over the front's units gathers the enemy-distance totals used by the
        ' reward for moving closer, which is applied only after d1 has been multiplied by 1000.
        For ii = 0 To front.units.counter
            iuId = front.units.AIid(ii)

            'get new iu position
            t = ai.game.HandyFunctionsObj.GetUnitByAIid(iuId)

            origx = GetMatrixX(ai.game.Data.UnitObj(t).X)
            origy = ai.game.Data.UnitObj(t).Y - Top
            tjx = origx
            tjy = origy

            'get location where I would move my iu to
            allox = origx
            alloy = origy

            ' Every move of the unit is scanned, so the last matching move wins. finalTo takes
            ' precedence over MoveTo, and a pure attack sets allox/alloy while leaving the unit's
            ' own destination at its start.
            For ax = 0 To MoveList.Counter
                h3 = MoveList.Move(ax)
                If h3.UnitAIid = iuId Then
                    If h3.finalTo.onmap = True Then
                        tjx = GetMatrixX(h3.finalTo.x)
                        tjy = h3.finalTo.y - Top
                    ElseIf h3.MoveTo.onmap = True Then
                        tjx = GetMatrixX(h3.MoveTo.x)
                        tjy = h3.MoveTo.y - Top
                    ElseIf h3.AttackOn.onmap = True Then
                        allox = GetMatrixX(h3.AttackOn.x)
                        alloy = h3.AttackOn.y - Top
                    End If
                End If
            Next
            If tjx = -1 Then
                tjx = origx
                tjy = origy
            End If
            'criteria is not 0, 0 >>> some "distance kms" grained (no need to go for 0)
            If enemyDistance.Value(origx, origy) >= 3 Then
                If origx <> tjx Or origy <> tjy Then
                    ' Only units that start at least 3 from the enemy and actually move count
                    ' here. a keeps the largest single gain and later picks the reward tier for
                    ' stance 2. Example: moving from distance 7 to 4 gives distGain 3.
                    distGain = enemyDistance.Value(origx, origy) - enemyDistance.Value(tjx, tjy)
                    If distGain > a Then
                        a = distGain
                    End If

                    'add the weighted change if I go there
                    origDistCntrWeig = origDistCntrWeig + CInt(Me.enemyDistance.Value(origx, origy) * 100 * System.Math.Max(0, 100 - Me.Advance.Value(origx, origy)) / 100)
                    moveDistCntrWeig = moveDistCntrWeig + CInt(Me.enemyDistance.Value(tjx, tjy) * 100 * System.Math.Max(0, 100 - Me.Advance.Value(tjx, tjy)) / 100)
                End If
            End If

            ' For stance 2 with AverageStrength at least 2.75, every unit adds its unweighted
            ' distance at both ends, whether or not it moved or started near the enemy.
            If front.Stance = 2 And front.AverageStrength >= 2.75 Then
                origDistCntrWeig += Me.enemyDistance.Value(origx, origy) * 100
                moveDistCntrWeig += Me.enemyDistance.Value(tjx, tjy) * 100
            End If
        Next

        'get current iu count in and out of enemy attack range
        Me.finalOrigEnemyUnits = 0

        ' z totals own troops in this front's area before any simulation; it is later compared
        ' with the post-simulation total r to measure friendly losses.
        z = 0
        For i1 = 0 To Width
            For j1 = 0 To Height
                If ai.game.Data.MapObj(0).HexObj(GetRealX(i1), Top + j1).UnitCounter > -1 Then
                    If Me.Owner.Value(i1, j1) = 2 Then 'its an enemy unit
                        If Me.FrontArea.Value(i1, j1) = front.FrontID Then
                            ' UnitCounter is the last index of the hex's unit list, so adding 1
                            ' gives the number of units on it.
                            Me.finalOrigEnemyUnits += ai.game.Data.MapObj(0).HexObj(GetRealX(i1), Top + j1).UnitCounter + 1
                        End If
                    End If
                End If
                If Me.FrontArea.Value(i1, j1) = front.FrontID And Me.Owner.Value(i1, j1) = 1 Then 'its in my front area
                    z += allTroops.Value(i1, j1)
                End If
            Next
        Next

        'make supplymatrix
        Setsupplymatrix(supplymatrixForHoldScore, Owner, 1, False)

        ' These two ratios use Owner and allTroops before any simulated enemy move; they become h
        ' and hFront in the weighting below.
        finalEncRatio5 = GetTroopsRatioOutOfSupply(supplymatrixForHoldScore, allTroops, Owner, 1)  'ohne front
        finalEncRatio6 = GetTroopsFrontRatioOutOfSupply(supplymatrixForHoldScore, allTroops, Owner, 1)  'mit front

        ' All enemy simulation works on these clones, so Owner and allTroops keep their
        ' pre-simulation values for the sections that read them directly.
        Dim AfterSetScoreEnemyMoveOwner As AIMatrix = Owner.Clone
        Dim AfterSetScoreEnemyMoveTroops As AIMatrix = allTroops.Clone

        'ini calc enemy move variables
        Dim attackBreakThroughMode, attack2BreakThroughMode As Boolean
        attackBreakThroughMode = False
        attack2BreakThroughMode = False

        ' When more friendly units stand in the front area than belong to the front, the count is
        ' taken as the rounded-up midpoint. Example: 4 front units and 10 in the area give ceil(7)
        ' = 7.
        Dim EffectiveFriendlyUnits As Integer = front.units.counter + 1

        If Me.friendlyUnitsInFrontArea > EffectiveFriendlyUnits Then
            EffectiveFriendlyUnits = CInt(System.Math.Ceiling((EffectiveFriendlyUnits + Me.friendlyUnitsInFrontArea) / 2))
        End If
        ' Dividing by at least 1 keeps the ratio finite when no enemy unit stands in the front
        ' area.
        Dim attackRatio As Single = EffectiveFriendlyUnits / System.Math.Max(1, Me.enemyUnitsInFrontArea)

        ' Each band above 1.25 is compressed further and the result is capped at 2.5. Example: a
        ' raw ratio of 3.0 becomes 2.7375, then 2.428, then 2.157, and finally about 2.063.
        If attackRatio > 1.25 Then
            attackRatio = 1.25 + (attackRatio - 1.25) * 0.85
        End If
        If attackRatio > 1.5 Then
            attackRatio = 1.5 + (attackRatio - 1.5) * 0.75
        End If
        If attackRatio > 1.75 Then
            attackRatio = 1.75 + (attackRatio - 1.75) * 0.6
        End If
        If attackRatio > 2 Then
            attackRatio = 2 + (attackRatio - 2) * 0.4
        End If
        If attackRatio > 2.25 Then
            attackRatio = 2.25 + (attackRatio - 2.25) * 0.2
        End If
        If attackRatio > 2.5 Then
            attackRatio = 2.5
        End If

        ' The stance multipliers widen the range again: stance 3 can reach 2.5 * 3 = 7.5 and
        ' stance 2 up to 4.5, while stances 1, 4 and 5 are cut to two thirds.
        If front.Stance = 3 Then
            If front.OrigAverageStrength >= 4.7 Then
                attackRatio *= 3
            ElseIf front.OrigAverageStrength >= 4.4 Then
                attackRatio *= 2.5
            ElseIf front.OrigAverageStrength >= 4 Then
                attackRatio *= 2
            ElseIf front.OrigAverageStrength >= 3.5 Then
                attackRatio *= 1.5
            ElseIf front.OrigAverageStrength >= 3.1 Then
                attackRatio *= 1.25
            Else
                attackRatio *= 1.1
            End If
        ElseIf front.Stance = 2 Then
            If front.OrigAverageStrength >= 4.1 Then
                attackRatio *= 1.8
            ElseIf front.OrigAverageStrength >= 3.8 Then
                attackRatio *= 1.6
            ElseIf front.OrigAverageStrength >= 3.5 Then
                attackRatio *= 1.4
            ElseIf front.OrigAverageStrength >= 3.2 Then
                attackRatio *= 1.25
            Else
                attackRatio *= 1
            End If
        ElseIf front.Stance = 5 Or front.Stance = 1 Or front.Stance = 4 Then
            attackRatio *= 0.66
        End If

        ' Each formula keeps a ratio of exactly 1 at 1 and pulls larger ratios toward 1 when the
        ' front area is crowded relative to FrontHexes. Example: ratio 3 with more than five
        ' friendly units per front hex gives (4 + 3) / 5 = 1.4; with just over 1.5 per hex it
        ' gives 3.5 / 1.5 = 2.33.
        If attackRatio > 1.0 Then
            If front.FrontHexes * 5 < friendlyUnitsInFrontArea Then
                attackRatio = (4 + attackRatio) / 5
            ElseIf front.FrontHexes * 3 < friendlyUnitsInFrontArea Then
                attackRatio = (2.5 + attackRatio) / 3.5
            ElseIf front.FrontHexes * 2 < friendlyUnitsInFrontArea Then
                attackRatio = (1.5 + attackRatio) / 2.5
            ElseIf front.FrontHexes * 1.5 < friendlyUnitsInFrontArea Then
                attackRatio = (0.5 + attackRatio) / 1.5
            End If
        End If

        ' prinp only rises here. From 2.5 breakthrough mode is set, from 3.5 the second
        ' breakthrough mode as well, and stance 3 reaches level 1 already at 0.66.
        If attackRatio >= 4.5 Then
            prinp = Math.Max(prinp, 4)
            attack2BreakThroughMode = True
            attackBreakThroughMode = True
        ElseIf attackRatio >= 3.5 Then
            prinp = Math.Max(prinp, 3)
            attack2BreakThroughMode = True
            attackBreakThroughMode = True
        ElseIf attackRatio >= 2.5 Then
            prinp = Math.Max(prinp, 3)
            attackBreakThroughMode = True
        ElseIf attackRatio >= 2 Then
            prinp = Math.Max(prinp, 3)
        ElseIf attackRatio >= 1.4 Then
            prinp = Math.Max(prinp, 2)
        ElseIf attackRatio >= 1.0 Then
            prinp = Math.Max(prinp, 1)
        ElseIf attackRatio >= 0.66 AndAlso front.Stance = 3 Then
            prinp = Math.Max(prinp, 1)
        End If

        Dim moveSetIsAttack, moveSetIsAttackArt As Boolean
        moveSetIsAttack = False
        moveSetIsAttackArt = False
        ' Any on-map AttackOn marks the set as attacking; a non-artillery attack takes precedence
        ' over an artillery one in the choice below.
        For ii = MoveList.Counter To 0 Step -1
            h3 = MoveList.Move(ii)
            If h3.AttackOn.onmap = True Then
                If h3.IsArt = True Then
                    moveSetIsAttackArt = True
                Else
                    moveSetIsAttack = True
                End If
            End If
        Next

        ' The incoming Score is replaced by 500 plus a share that grows with prinp. Example:
        ' incoming Score 1200, prinp 2 and a ground attack give 500 + 150 = 650; with artillery
        ' only, 500 + 75 = 575. prinp 0 and any set without attacks start from 500.
        If moveSetIsAttack Then
            If prinp = 0 Then
                Score = 500
            End If
            If prinp = 1 Then
                Score = 500 + CInt(Score / 16)
            End If
            If prinp = 2 Then
                Score = 500 + CInt(Score / 8)
            End If
            If prinp = 3 Then
                Score = 500 + CInt(Score / 3)
            End If
            If prinp >= 4 Then
                Score = 500 + CInt(Score / 1)
            End If
        ElseIf moveSetIsAttackArt Then
            If prinp = 0 Then
                Score = 500
            End If
            If prinp = 1 Then
                Score = 500 + CInt(Score / 32)
            End If
            If prinp = 2 Then
                Score = 500 + CInt(Score / 16)
            End If
            If prinp = 3 Then
                Score = 500 + CInt(Score / 6)
            End If
            If prinp >= 4 Then
                Score = 500 + CInt(Score / 3)
            End If
        Else 'no move
            If MoveList.Counter > -1 Then
                Score = 500
            Else
                Score = 500
            End If
        End If

        ' Front strength can switch the breakthrough modes on, but a supply source,
        ' vpScoreAveragePercent of 66 or more, or UnitCountRatio above 1.66 switches them off
        ' again, so these checks must stay in this order.
        If front.Strength >= 4.35 Then
            attackBreakThroughMode = True
        End If
        If front.AverageStrength >= 4.75 Then
            attack2BreakThroughMode = True
        End If
        If front.hasSupplySource Or front.vpScoreAveragePercent >= 66 Then
            attackBreakThroughMode = False
            attack2BreakThroughMode = False
        ElseIf front.vpScoreAveragePercent >= 50 Then
            attack2BreakThroughMode = False
        End If
        If front.UnitCountRatio > 1.66 Then
            attackBreakThroughMode = False
            attack2BreakThroughMode = False
        ElseIf front.UnitCountRatio > 2.5 Then
            attack2BreakThroughMode = False
        End If

        ' The averaging passes reshape own troop values in the working copy before the enemy
        ' simulation; the lower prinp is, the more of them run.
        If prinp < 4 Then
            'comp attack, keep me away range
            AfterSetScoreEnemyMoveTroops = AfterSetScoreEnemyMoveTroops.AverageAndDivideValuesForSameRegime(1, AfterSetScoreEnemyMoveOwner, False, 2, 6, -1, 4, False, -1, -1, False)
        End If
        If prinp < 2 Then
            'comp attack, keep me away range
            AfterSetScoreEnemyMoveTroops = AfterSetScoreEnemyMoveTroops.AverageAndDivideValuesForSameRegime(1, AfterSetScoreEnemyMoveOwner, False, 2, 6, -1, 3, False, -1, -1, False)
        End If

        'get move distances
        s = GetInitialFrontAreaHexes(AfterSetScoreEnemyMoveTroops, AfterSetScoreEnemyMoveOwner, 1)

        ' s, taken just above, is the held-hex count before any simulated enemy move and carries
        ' the largest weight in the final blend. Each GetEnemyMove call changes the two working
        ' matrices, so the calls build on each other and their order matters.
        GetEnemyMove(10, True, AfterSetScoreEnemyMoveOwner, AfterSetScoreEnemyMoveTroops, 1, False, True)  'most should get destroyed

        If attackBreakThroughMode = False Then
            GetEnemyMove(40, True, AfterSetScoreEnemyMoveOwner, AfterSetScoreEnemyMoveTroops, 1, False, False)
        End If

        ' With ProdBonus of at least 100 a middle snapshot is taken after the first enemy round:
        ' supply ratios encRatio5/6 and hex counts x and y.
        If ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus >= 100 Then
            If ai.game.Data.RuleVar(455) > 0 And ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus >= 100 Then
                Me.ResetOwner(AfterSetScoreEnemyMoveOwner, AfterSetScoreEnemyMoveTroops)
            End If

            Setsupplymatrix(supplymatrixForHoldScore, AfterSetScoreEnemyMoveOwner, 1, False)

            encRatio5 = GetTroopsRatioOutOfSupply(supplymatrixForHoldScore, allTroops, AfterSetScoreEnemyMoveOwner, 1)  'ohne front
            encRatio6 = GetTroopsFrontRatioOutOfSupply(supplymatrixForHoldScore, allTroops, AfterSetScoreEnemyMoveOwner, 1)  'mit front
            x = GetInitialFrontAreaHexes(AfterSetScoreEnemyMoveTroops, AfterSetScoreEnemyMoveOwner, 1)
            y = GetInitialHexes(AfterSetScoreEnemyMoveTroops, AfterSetScoreEnemyMoveOwner, 1)
        End If

        '2nd move only if quad/triple/double enemy chance
        If prinp < 3 Then
            ' A second enemy round runs only for prinp below 3, and its shorter follow-up only
            ' outside breakthrough mode.
            GetEnemyMove(10, True, AfterSetScoreEnemyMoveOwner, AfterSetScoreEnemyMoveTroops, 1, False, False)

            If attackBreakThroughMode = False Then
                GetEnemyMove(8, True, AfterSetScoreEnemyMoveOwner, AfterSetScoreEnemyMoveTroops, 1, False, False)
            End If
        End If

        If ai.game.Data.RuleVar(455) > 0 And ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus >= 100 Then
            Me.ResetOwner(AfterSetScoreEnemyMoveOwner, AfterSetScoreEnemyMoveTroops)
        End If

        ' Second snapshot, after both rounds: supply ratios encRatio1/2 and hex counts d and e.
        Setsupplymatrix(supplymatrixForHoldScore, AfterSetScoreEnemyMoveOwner, 1, False)

        encRatio1 = GetTroopsRatioOutOfSupply(supplymatrixForHoldScore, allTroops, AfterSetScoreEnemyMoveOwner, 1)  'ohne front
        encRatio2 = GetTroopsFrontRatioOutOfSupply(supplymatrixForHoldScore, allTroops, AfterSetScoreEnemyMoveOwner, 1)  'mit front
        d = GetInitialFrontAreaHexes(AfterSetScoreEnemyMoveTroops, AfterSetScoreEnemyMoveOwner, 1)
        e = GetInitialHexes(AfterSetScoreEnemyMoveTroops, AfterSetScoreEnemyMoveOwner, 1)

        Dim vpLoseSum, vpReconnectSum As Integer
        vpReconnectSum = 0
        vpLoseSum = 0
        ' For stances 2 and 3, VPs above 1 are totalled by how their supply changed against
        ' FriendlySupply, using the second-snapshot supply. The final state is checked again per
        ' hex near the end, so a VP that stays cut is charged in both places.
        If front.Stance = 2 Or front.Stance = 3 Then
            'count VPs that lose or regain supply before and after move
            For i1 = 0 To supplymatrixForHoldScore.Width
                For j1 = 0 To supplymatrixForHoldScore.Height
                    w1 = ai.game.Data.MapObj(0).HexObj(GetRealX(i1), j1 + Top).VP
                    ' A value above VAR_SUPPLY_25PERCENT_RANGE is treated as cut and one below as
                    ' connected, so a VP counts as lost when it crosses from below that mark in
                    ' FriendlySupply to above it after the simulation.
                    If supplymatrixForHoldScore.Value(i1, j1) > ai.VAR_SUPPLY_25PERCENT_RANGE And w1 > 1 Then
                        If Me.FriendlySupply.Value(i1, j1) < ai.VAR_SUPPLY_25PERCENT_RANGE Then
                            'VP loses supply connection
                            vpLoseSum += w1
                        End If
                    End If

                    If supplymatrixForHoldScore.Value(i1, j1) < ai.VAR_SUPPLY_25PERCENT_RANGE And w1 > 1 Then
                        If Me.FriendlySupply.Value(i1, j1) > ai.VAR_SUPPLY_25PERCENT_RANGE Then
                            'VP reconnects supply connection
                            vpReconnectSum += w1
                        End If
                    End If
                Next
            Next
        End If
        ' Below ProdBonus 250 the middle snapshot is replaced by the second one. This also covers
        ' ProdBonus under 100, where the middle snapshot was never taken, so x, y, encRatio5 and
        ' encRatio6 always hold a snapshot when they are blended.
        If ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus < 250 Then
            encRatio5 = encRatio1
            encRatio6 = encRatio2
            x = d
            y = e
        End If

        If front.Stance = 1 Then
            ' The clone is needed because supplymatrixForHoldScore is refilled in place below;
            ' stance 1 keeps the supply state after the second round.
            FriendlySupplyAfterEnemyMove = supplymatrixForHoldScore.Clone
        End If

        'remove own high pot units because they don't show reasonable enemy moves
        AfterSetScoreEnemyMoveTroops = AfterSetScoreEnemyMoveTroops.AverageAndDivideValuesForSameRegime(1, AfterSetScoreEnemyMoveOwner, False, 1, 6, -1, -1, True, -1, -1, False)

        ' These passes differ from the earlier ones in their eighth argument; again prinp decides
        ' how many of them run.
        If prinp < 4 Then
            'comp attack, keep me away range
            AfterSetScoreEnemyMoveTroops = AfterSetScoreEnemyMoveTroops.AverageAndDivideValuesForSameRegime(1, AfterSetScoreEnemyMoveOwner, False, 2, 6, -1, 3, True, -1, -1, False)
        End If
        If prinp < 3 Then
            'comp attack, keep me away range
            AfterSetScoreEnemyMoveTroops = AfterSetScoreEnemyMoveTroops.AverageAndDivideValuesForSameRegime(1, AfterSetScoreEnemyMoveOwner, False, 2, 6, -1, 2, True, -1, -1, False)
        End If
        If prinp < 2 Then
            'comp attack, keep me away range
            AfterSetScoreEnemyMoveTroops = AfterSetScoreEnemyMoveTroops.AverageAndDivideValuesForSameRegime(1, AfterSetScoreEnemyMoveOwner, False, 2, 6, -1, 1, True, -1, -1, False)
        End If

        ' Third enemy round: prinp below 2 adds a short round, one round always runs with the
        ' sixth argument True, and prinp 0 adds two long rounds unless the breakthrough modes
        ' suppress them.
        If prinp < 2 AndAlso attackBreakThroughMode = False Then
            GetEnemyMove(3, True, AfterSetScoreEnemyMoveOwner, AfterSetScoreEnemyMoveTroops, 1, False, False)
        End If

        GetEnemyMove(4, True, AfterSetScoreEnemyMoveOwner, AfterSetScoreEnemyMoveTroops, 1, True, False)

        If prinp < 1 Then
            If attackBreakThroughMode = False Then
                GetEnemyMove(35, True, AfterSetScoreEnemyMoveOwner, AfterSetScoreEnemyMoveTroops, 1, True, False)  'minimizes holdable 2-1 chance
            End If
            If attack2BreakThroughMode = False Then
                GetEnemyMove(40, True, AfterSetScoreEnemyMoveOwner, AfterSetScoreEnemyMoveTroops, 1, False, False) 'supply connections seldom break for them
            End If
        End If

        ' Note that this writes to Owner itself, not to the working copy. Own hexes next to a
        ' strong enemy stack become enemy-owned until Owner is restored from ownerBeforeFlips at
        ' the end of this call. It also feeds the enemy supply ratios and the FrontType 13 scan
        ' below. allTroopsAtStart supplies the pre-simulation strengths, so earlier flips in this
        ' same scan do not change the comparison.
        Dim ownerBeforeFlips As AIMatrix = Owner.Clone
        For i1 = 0 To Width
            For j1 = 0 To Height
                ' At a neighbouring bottleneck value above 75 the enemy stack must exceed 4 times
                ' the own hex's strength to flip it, above 32 it must exceed 8 times. Example:
                ' enemy 90 against own 20 flips at bottleneck 80 but would need more than 160 at
                ' bottleneck 50. Only neighbours within 0..Width and 0..Height are checked.
                If Owner.Value(i1, j1) = 2 And allTroopsAtStart.Value(i1, j1) > 0 Then
                    For tempmoveInt = 0 To 5
                        tempmoveCoord = ai.TempHexNeighbour(i1, j1, tempmoveInt)
                        If tempmoveCoord.onmap Then
                            If tempmoveCoord.x >= 0 And tempmoveCoord.y >= 0 And tempmoveCoord.x <= Width And tempmoveCoord.y <= Height Then
                                If FriendlyBottleneckIdealOwnFrontOnly.Value(tempmoveCoord.x, tempmoveCoord.y) > 75 Then
                                    If Owner.Value(tempmoveCoord.x, tempmoveCoord.y) = 1 Then
                                        If allTroopsAtStart.Value(i1, j1) > allTroopsAtStart.Value(tempmoveCoord.x, tempmoveCoord.y) * 4 Then
                                            Owner.Value(tempmoveCoord.x, tempmoveCoord.y) = 2
                                        End If
                                    End If
                                ElseIf FriendlyBottleneckIdealOwnFrontOnly.Value(tempmoveCoord.x, tempmoveCoord.y) > 32 Then
                                    If Owner.Value(tempmoveCoord.x, tempmoveCoord.y) = 1 Then
                                        If allTroopsAtStart.Value(i1, j1) > allTroopsAtStart.Value(tempmoveCoord.x, tempmoveCoord.y) * 8 Then
                                            Owner.Value(tempmoveCoord.x, tempmoveCoord.y) = 2
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            Next
        Next
        ' ResetOwner acts on the working copies only; Owner keeps its flips until the restore at
        ' the end.
        If ai.game.Data.RuleVar(455) > 0 Then
            Me.ResetOwner(AfterSetScoreEnemyMoveOwner, AfterSetScoreEnemyMoveTroops)
        End If

        ' Final supply after all enemy rounds. The enemy matrix uses regime 2 on the same owner
        ' copy.
        Setsupplymatrix(supplymatrixForHoldScore, AfterSetScoreEnemyMoveOwner, 1, False)
        Setsupplymatrix(supplymatrixForEnemyLogistic, AfterSetScoreEnemyMoveOwner, 2, False)

        finalEncRatio1 = GetTroopsRatioOutOfSupply(supplymatrixForHoldScore, allTroops, AfterSetScoreEnemyMoveOwner, 1)  'ohne front
        finalEncRatio2 = GetTroopsFrontRatioOutOfSupply(supplymatrixForHoldScore, allTroops, AfterSetScoreEnemyMoveOwner, 1)  'mit front

        ' The three snapshots are blended 3:2:1, favouring the middle one. Example: 0.1, 0.2 and
        ' 0.4 give (0.3 + 0.4 + 0.4) / 6 = 0.183.
        finalEncRatio1 = ((encRatio5 * 3) + (encRatio1 * 2) + finalEncRatio1) / 6
        finalEncRatio2 = ((encRatio6 * 3) + (encRatio2 * 2) + finalEncRatio2) / 6

        ' The enemy ratios read Owner, which at this point still carries the flips made above,
        ' together with troopsstrength.
        finalEncRatio3 = GetTroopsRatioOutOfSupply(supplymatrixForEnemyLogistic, troopsstrength, Owner, 2)  'enemy
        finalEncRatio4 = GetTroopsFrontRatioOutOfSupply(supplymatrixForEnemyLogistic, troopsstrength, Owner, 2)  'enemy
        finalHexes = GetInitialFrontAreaHexes(AfterSetScoreEnemyMoveTroops, AfterSetScoreEnemyMoveOwner, 1)
        finalHexesTot = GetInitialHexes(AfterSetScoreEnemyMoveTroops, AfterSetScoreEnemyMoveOwner, 1)
        ' w1 defaults to finalHexes, so without the encirclement test below the comparison that
        ' follows finds no difference and takes the plain blend.
        w1 = finalHexes

        ' The encirclement test runs on fresh clones, so the main working matrices and finalHexes
        ' stay untouched; only w1 carries its result.
        If ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus >= 250 And Not (attack2BreakThroughMode) Then
            ' make new matrices
            Dim mtempmoveTroops, mtempmoveOwner As AIMatrix
            mtempmoveTroops = AfterSetScoreEnemyMoveTroops.Clone
            mtempmoveOwner = AfterSetScoreEnemyMoveOwner.Clone
            mtempmoveTroops = mtempmoveTroops.AverageValuesForAnyRegimeWithSpecificMask(3, mtempmoveOwner, 2, False, False)
            'give back some units their teeth, so they can counterattack and encircle own units
            mtempmoveTroops = mtempmoveTroops.AverageValuesForAnyRegimeWithSpecificMask(1, mtempmoveOwner, 1, False, False)
            If attackBreakThroughMode = False Then
                GetEnemyMove(3, True, mtempmoveOwner, mtempmoveTroops, 1, False, True)  ' encirclement
            End If

            mtempmoveTroops = mtempmoveTroops.AverageValuesForAnyRegimeWithSpecificMask(1, mtempmoveOwner, 1, False, False)
            If prinp < 3 Then
                GetEnemyMove(7, True, mtempmoveOwner, mtempmoveTroops, 1, False, True)  ' encirclement
            End If
            mtempmoveTroops = mtempmoveTroops.AverageValuesForAnyRegimeWithSpecificMask(1, mtempmoveOwner, 1, False, False)
            GetEnemyMove(11, True, mtempmoveOwner, mtempmoveTroops, 1, False, True)  ' encirclement

            'adds encirclement driving force
            If front.addedFictivePower > 0 Then
                Dim supplyCalcOwnMoveLimit As Integer
                ' The fictive power is spread over the front's hexes and divided by 5. Each
                ' enemy-held cell in the front gets half of that plus a share scaled by
                ' EnemyMoveLimit. Example: addedFictivePower 5000 over 10 hexes gives 100, so a
                ' cell with EnemyMoveLimit 40 gains 40 + 50 = 90.
                supplyCalcOwnMoveLimit = CInt(front.addedFictivePower / front.FrontHexes / 5)
                For i1 = 0 To Width
                    For j1 = 0 To Height
                        If FrontArea.Value(i1, j1) = front.FrontID Then
                            If mtempmoveOwner.Value(i1, j1) = 2 Then
                                If Not IsNothing(EnemyMoveLimit) Then
                                    If EnemyMoveLimit.Value(i1, j1) > 0 Then
                                        mtempmoveTroops.Value(i1, j1) += CInt(supplyCalcOwnMoveLimit * EnemyMoveLimit.Value(i1, j1) / 100)
                                    End If
                                End If
                                mtempmoveTroops.Value(i1, j1) += CInt(supplyCalcOwnMoveLimit * 0.5)
                            End If
                        End If
                    Next
                Next
            End If

            If attackBreakThroughMode = False Then
                GetEnemyMove(3, True, mtempmoveOwner, mtempmoveTroops, 1, False, True)  ' encirclement
            End If
            GetEnemyMove(8, True, mtempmoveOwner, mtempmoveTroops, 1, False, True)  ' encirclement

            If ai.game.Data.RuleVar(455) > 0 Then
                Me.ResetOwner(mtempmoveOwner, mtempmoveTroops)
            End If

            w1 = GetInitialFrontAreaHexes(mtempmoveTroops, mtempmoveOwner, 1)
        End If

        If ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus >= 250 And finalHexes <> w1 And finalHexes > 0 Then
            ' w5 is the number of extra hexes lost in the encirclement test. Stance 2 weights
            ' losses up to 3 times and shrinks gains to a sixth, stances 3 and 5 shrink both, and
            ' w1 is then lowered by the scaled loss and floored at 0.
            w5 = finalHexes - w1

            If front.Stance = 2 Then
                If front.UnitCountRatio < 0.43 Then
                ElseIf front.UnitCountRatio < 0.7 Then
                    w5 = CInt(w5 * 1.5)
                ElseIf front.UnitCountRatio < 1 Then
                    w5 *= 2
                Else
                    w5 *= 3
                End If
                If w5 < 0 Then
                    w5 = CInt(w5 / 6)
                End If
            ElseIf front.Stance = 3 Or front.Stance = 5 Then
                If front.UnitCountRatio < 0.43 Then
                    w5 = CInt(w5 / 3)
                ElseIf front.UnitCountRatio < 0.7 Then
                    w5 = CInt(w5 / 2)
                ElseIf front.UnitCountRatio < 1 Then
                    w5 = CInt(w5 / 1.5)
                End If
                If w5 < 0 Then
                    w5 = CInt(w5 / 2)
                End If
            End If
            w1 -= w5
            If w1 < 0 Then
                w1 = 0
            End If

            ' Held hexes are blended over the snapshots with weights 8, 4, 2, 1 and 5 for the
            ' encirclement result. Example: s 50, x 46, d 44, final 40 and w1 30 give (400 + 184 +
            ' 88 + 40 + 150) / 20 = 43. Without the test the weights sum to 15.
            finalHexes = CInt((s * 8 + x * 4 + d * 2 + finalHexes + w1 * 5) / 20)
            finalHexesTot = CInt((y * 4 + e * 2 + finalHexesTot) / 7)
        Else
            finalHexes = CInt((s * 8 + x * 4 + d * 2 + finalHexes) / 15)
            finalHexesTot = CInt((y * 4 + e * 2 + finalHexesTot) / 7)
        End If

        ' The second pass over the units totals schwerpunktMatrix values at start and destination,
        ' but only for TempTopUnit units or for stance-3 fronts with AverageStrength of at least
        ' 4.
        For ii = 0 To front.units.counter
            iuId = front.units.AIid(ii)

            'get new iu position
            t = ai.game.HandyFunctionsObj.GetUnitByAIid(iuId)

            ' As in the first pass, a destination that maps to -1 is treated as staying put.
            origx = ai.GetMatrixX(ai.game.Data.UnitObj(t).X, Left)
            origy = ai.game.Data.UnitObj(t).Y - Top
            tjx = origx
            tjy = origy

            'get location where I would move my iu to
            allox = origx
            alloy = origy
            For ax = 0 To MoveList.Counter
                h3 = MoveList.Move(ax)
                If h3.UnitAIid = iuId Then
                    If h3.finalTo.onmap = True Then
                        tjx = GetMatrixX(h3.finalTo.x)
                        tjy = h3.finalTo.y - Top
                    ElseIf h3.MoveTo.onmap = True Then
                        tjx = GetMatrixX(h3.MoveTo.x)
                        tjy = h3.MoveTo.y - Top
                    ElseIf h3.AttackOn.onmap = True Then
                        allox = GetMatrixX(h3.AttackOn.x)
                        alloy = h3.AttackOn.y - Top
                    End If
                End If
            Next
            If tjx = -1 Then
                tjx = origx
                tjy = origy
            End If
            'criteria is not 0, 0 >>> some "distance kms" grained (no need to go for 0)
            If enemyDistance.Value(origx, origy) >= 3 Then
                If origx <> tjx Or origy <> tjy Then
                    If ai.game.Data.UnitObj(t).TempTopUnit Or (front.Stance = 3 And front.AverageStrength >= 4) Then
                        origDistCntr += System.Math.Max(0, schwerpunktMatrix.Value(origx, origy))

                        'add to moveDistCntr if enemy cant reach me
                        If supplymatrixForHoldScore.Value(tjx, tjy) < ai.VAR_SUPPLY_MAXIMUM_RANGE Or attack2BreakThroughMode Then
                            moveDistCntr += System.Math.Max(0, schwerpunktMatrix.Value(tjx, tjy))
                        End If
                    End If
                End If
            Else
                If origx <> allox Or origy <> alloy Then
                    If ai.game.Data.UnitObj(t).TempTopUnit Or (front.Stance = 3 And front.AverageStrength >= 4) Then
                        origDistCntr += System.Math.Max(0, schwerpunktMatrix.Value(origx, origy))

                        'add to moveDistCntr if enemy cant reach me
                        If supplymatrixForHoldScore.Value(allox, alloy) < ai.VAR_SUPPLY_MAXIMUM_RANGE Or attack2BreakThroughMode Then
                            moveDistCntr += System.Math.Max(0, schwerpunktMatrix.Value(allox, alloy))
                        End If
                    End If
                End If
            End If
        Next

        ' d1 and e1 are the drop in out-of-supply ratios from init to the blended final value, so
        ' a positive value means fewer own troops cut off. Stance 3 weights them down to 0.25 or
        ' 0.6 of the usual factors in the breakthrough modes.
        If front.Stance = 3 Then
            If attack2BreakThroughMode Then
                d1 = (initEncRatio1 - finalEncRatio1) * 3 * 0.25
                e1 = (initEncRatio2 - finalEncRatio2) * 9 * 0.25
            ElseIf attackBreakThroughMode Then
                d1 = (initEncRatio1 - finalEncRatio1) * 3 * 0.6
                e1 = (initEncRatio2 - finalEncRatio2) * 9 * 0.6
            Else
                If front.UnitCountRatio > 1 Then
                    d1 = (initEncRatio1 - finalEncRatio1) * 3
                    ' With more own units than enemy units, the front-ratio weight of 9 is divided
                    ' by UnitCountRatio, e.g. 9 / 1.5 = 6.
                    e1 = (initEncRatio2 - finalEncRatio2) * (9 / front.UnitCountRatio)
                Else
                    d1 = (initEncRatio1 - finalEncRatio1) * 3
                    e1 = (initEncRatio2 - finalEncRatio2) * 3
                End If
            End If
        Else
            d1 = (initEncRatio1 - finalEncRatio1) * 7
            e1 = (initEncRatio2 - finalEncRatio2) * 4
        End If
        ' h and hFront compare init with the ratios taken before any simulated enemy move.
        h = (initEncRatio5 - finalEncRatio5)
        hFront = (initEncRatio6 - finalEncRatio6)

        f1 = 0
        ' Both init counts are floored at 1, which keeps the divisors below positive.
        If InitHexes < 1 Then
            InitHexes = 1
        End If
        If initHexesTot < 1 Then
            initHexesTot = 1
        End If
        ' 95 percent of whatever both counts exceed 100 by is removed from each, so large fronts
        ' still show a sizeable relative change. Example: InitHexes 300 and finalHexes 280 remove
        ' 171, giving 109 / 129 - 1 = -0.155 instead of -0.067. Results above 3 are compressed,
        ' e.g. 6 becomes 2 + 2 = 4.
        w5 = System.Math.Min(InitHexes, finalHexes) - 100
        If w5 < 0 Then
            w5 = 0
        End If
        w5 = CInt(w5 * 0.95)
        w4 = InitHexes - w5
        finalHexes -= w5
        f1 += (finalHexes / w4) - 1
        If f1 > 3 Then
            f1 = 2 + Math.Sqrt(f1 - 2)
        End If

        w5 = System.Math.Min(initHexesTot, finalHexesTot) - 100
        If w5 < 0 Then
            w5 = 0
        End If
        w5 = CInt(w5 * 0.95)
        w4 = initHexesTot - w5
        finalHexesTot -= w5
        ' The total-hex term uses the same damping, is multiplied by 5 before compression and is
        ' then quartered.
        g1 = 5 * ((finalHexesTot / w4) - 1)
        If g1 > 3 Then
            g1 = 2 + Math.Sqrt(g1 - 2)
        End If

        g1 = g1 * 0.25

        ' Stance 2 quarters the hex terms and raises the supply terms.
        If isAttackerDefender Then
            f1 = f1 * 0.25
            g1 = g1 * 0.25
            d1 = d1 * 1.5
            e1 = e1 * 5
            h = h * 2
            hFront = hFront * 2
        ElseIf front.strengthModifier < 100 And front.strengthModifier > 0 Then
            f1 = f1 * 100 / front.strengthModifier
            g1 = g1 * 100 / front.strengthModifier
            f1 = f1 * 100 / front.strengthModifier
            g1 = g1 * 100 / front.strengthModifier

            d1 = d1 * front.strengthModifier / 100
            e1 = e1 * front.strengthModifier / 100
            h = h * front.strengthModifier / 100
            hFront = hFront * front.strengthModifier / 100

            d1 = d1 * front.strengthModifier / 100
            e1 = e1 * front.strengthModifier / 100
            h = h * front.strengthModifier / 100
            hFront = hFront * front.strengthModifier / 100
        End If

        ' Stance 3 multiplies gains in held front hexes by 3 to 5 depending on mode, and losses
        ' only by 2.
        If front.Stance = 3 Then
            If attack2BreakThroughMode And f1 > 0 Then
                f1 = f1 * 5
            ElseIf attackBreakThroughMode And f1 > 0 Then
                f1 = f1 * 4
            ElseIf f1 > 0 Then
                f1 = f1 * 3
            Else
                f1 = f1 * 2
            End If
        End If

        ' A worse overall supply ratio shrinks the total-hex term twice, by up to 90 percent each
        ' time. A worse front ratio shrinks the front-hex term the same way and then allows it no
        ' positive value.
        If d1 < 0 Then
            g1 = g1 * (1 - Math.Min(0.9, Math.Abs(d1)))
            g1 = g1 * (1 - Math.Min(0.9, Math.Abs(d1)))
        End If
        If e1 < 0 Then
            f1 = f1 * (1 - Math.Min(0.9, (Math.Abs(e1 / 4))))
            f1 = f1 * (1 - Math.Min(0.9, (Math.Abs(e1 / 4))))
            If f1 > 0 Then
                f1 = 0
            End If
        End If

        If front.Stance = 3 Then
            h = (h * 1)
            hFront = (hFront * 1)
            f1 = f1 * 2
            g1 = g1 * 2
        ElseIf front.Stance = 2 Then
            h = (h * 2)
            hFront = (hFront * 2)
            f1 = f1 * 4
            g1 = g1 * 2
            e1 = (e1 * 2)
        End If

        ' w4 acts as a flag here: an attack on a target beyond VAR_SUPPLY_MAXIMUM_RANGE of enemy
        ' supply drops the enemy encirclement terms.
        w4 = 1
        If IsAttack Then
            'attack at units in supply - no holdneeds are allowed
            If enemySupply.Value(AttackX, AttackY) > ai.VAR_SUPPLY_MAXIMUM_RANGE Then
                w4 = 0
            End If
        End If

        ' enmAllOut and enmFrOut turn positive when the enemy's out-of-supply ratios rise from
        ' init to final; the breakthrough modes weight this 12 or 6 instead of 3.
        If w4 = 1 Then
            If attack2BreakThroughMode Then
                enmAllOut -= 12 * (initEncRatio3 - finalEncRatio3)
                enmFrOut -= 12 * (initEncRatio4 - finalEncRatio4)
            ElseIf attackBreakThroughMode Then
                enmAllOut -= 6 * (initEncRatio3 - finalEncRatio3)
                enmFrOut -= 6 * (initEncRatio4 - finalEncRatio4)
            Else
                enmAllOut -= 3 * (initEncRatio3 - finalEncRatio3)
                enmFrOut -= 3 * (initEncRatio4 - finalEncRatio4)
            End If
        End If

        ' In the log, the "BefMove" labels carry the pre-simulation ratios h and hFront, and the
        ' "AftMove" labels the blended d1 and e1.
        hlp = hlp & "BefMoveOwnAllOut: " & h.ToString & ", BefMoveOwnFrTrOut: " & hFront.ToString &
        "AftMoveOwnAllOut: " & d1.ToString & ", AftMoveOwnFrTrOut: " & e1.ToString &
        ", EnmAllOut: " & enmAllOut.ToString & ", EnmFrOut: " & enmFrOut.ToString &
        ", HexTot: " & g1.ToString & ", HexFr: " & f1.ToString & ". "

        ' All terms are summed into d1 in ratio units; the multiplication by 1000 comes after the
        ' enemy-unit, friendly-loss and zone adjustments.
        d1 = d1 + e1 + f1 + g1 + enmAllOut + enmFrOut + h + hFront

        hlp = hlp & "*" & initOrigEnemyUnits.ToString & "/" & finalOrigEnemyUnits.ToString

        ' Fewer enemy units in the front area than at init raise d1 by a factor h1 capped at 3,
        ' and the added amount is never negative. Example: 8 down to 2 gives sqrt(4) = 2, squared
        ' to 4 for stance 3, capped at 3, so d1 = 0.5 becomes 0.5 + 3 * (1.5 - 0.5) = 3.5.
        If initOrigEnemyUnits > finalOrigEnemyUnits And isAttackerDefender = False Then
            If finalOrigEnemyUnits >= 1 Then
                h1 = Math.Sqrt(initOrigEnemyUnits / finalOrigEnemyUnits)
                If front.Stance = 3 Then
                    h1 = h1 * h1
                End If
                If attackBreakThroughMode Then
                    h1 = h1 * h1
                End If
                If attack2BreakThroughMode Then
                    h1 = h1 * h1
                End If
                hlp = hlp & " * EnmUnitHexTaken: *" & h1.ToString
                If h1 > 3 Then h1 = 3
                d1 = d1 + (3 * (Math.Abs(d1 * h1) - Math.Abs(d1)))
            Else
                ' With no enemy unit left, init is at least 1, so 3 * sqrt(1 + init) is at least
                ' 4.24; h1 is therefore always capped at 3 and d1 gains twice its absolute value.
                h1 = 3 * Math.Sqrt(1 + initOrigEnemyUnits)
                If h1 > 3 Then
                    h1 = 3
                End If
                hlp = hlp & " * EnmUnitHexTaken: *" & h1.ToString
                d1 = d1 + (1 * (Math.Abs(d1 * h1) - Math.Abs(d1)))
            End If
        End If

        'friendly units lost
        r = 0
        ' r sums own troops in the front area after every enemy round, read from the main working
        ' copy and not from the encirclement test.
        For i1 = 0 To Width
            For j1 = 0 To Height
                If Me.FrontArea.Value(i1, j1) = front.FrontID And AfterSetScoreEnemyMoveOwner.Value(i1, j1) = 1 Then 'its an own unit in my front area
                    r += AfterSetScoreEnemyMoveTroops.Value(i1, j1)
                End If
            Next
        Next

        ' The lost share is scaled by 0.75 and taken off d1 and off any positive hex terms.
        ' Example: z 1000 and r 800 give 0.2, then 0.15, so d1 loses 15 percent of its size.
        If z > r And z > 0 Then
            h1 = 1 - (r / z)
            hlp = hlp & " * FriendlyUnitsLost: *" & h1.ToString
            h1 = h1 * 0.75

            d1 -= Math.Abs((d1 * h1))
            If f1 > 0 Then
                d1 -= Math.Abs(f1 * 2 * h1)
            End If
            If g1 > 0 Then
                d1 -= Math.Abs(g1 * 2 * h1)
            End If
        End If

        'defzonebonus
        If front.DefensiveZone > 0 Then
            Dim arrayList2 As SimpleList
            arrayList2 = New SimpleList
            w9 = 0.0

            ' tjp counts units whose final hex lies in the zone and r those outside it. arrayList2
            ' keeps one entry per zone hex, with x in Id, y in Data1 and the number of units there
            ' as Weight.
            tjp = 0
            r = 0
            For ii = 0 To front.units.counter
                t = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(ii))
                If t > -1 Then
                    tjx = ai.game.Data.UnitObj(t).X
                    tjy = ai.game.Data.UnitObj(t).Y

                    For isp = 0 To MoveList.Counter
                        If MoveList.Move(isp).UnitAIid = front.units.AIid(ii) Then
                            If MoveList.Move(isp).MoveTo.onmap Then
                                tjx = MoveList.Move(isp).MoveTo.x
                                tjy = MoveList.Move(isp).MoveTo.y
                            End If
                        End If
                    Next

                    If ai.VAR_MATRIX_ZONES.Value(tjx, tjy) + 1000000 = front.FrontID Then
                        tjp += 1
                        If arrayList2.FindNr(tjx, tjy, -1, -1, -1, -1) > -1 Then
                            arrayList2.Weight(arrayList2.FindNr(tjx, tjy, -1, -1, -1, -1)) += 1
                        Else
                            arrayList2.Add(tjx, 1, tjy, 0, 0, 0, 0, False, False)
                        End If
                    Else
                        r += 1
                    End If
                End If
            Next
            If tjp + r > 0 Then
                ' The base bonus is up to 6, scaled by the share of units inside the zone; e.g. 3
                ' of 4 gives 4.5.
                w9 = 6 * tjp / (tjp + r)
            End If

            If arrayList2.Counter > -1 Then
                ' The scan over zone hexes counts occupied and empty ones and tallies each hex's
                ' unit count in finalArray. w3 is reset to 0 for an empty hex and set to the
                ' weight for an occupied one, so after the scan it holds the value from the last
                ' zone hex visited, and the adjustment below uses that value.
                w3 = 9999
                w3a = 0
                Dim finalArray(21) As Integer
                tjp = 0
                r = 0
                For i1 = 0 To Width
                    For j1 = 0 To Height
                        If ai.VAR_MATRIX_ZONES.Value(GetRealX(i1), j1 + Top) + 1000000 = front.FrontID Then
                            w3a = 0
                            For ii = 0 To arrayList2.Counter
                                tjx = arrayList2.Id(ii)
                                tjy = arrayList2.Data1(ii)
                                If tjx = GetRealX(i1) And tjy = j1 + Top Then
                                    w3 = arrayList2.Weight(ii)
                                    w3a += arrayList2.Weight(ii)
                                End If
                            Next

                            If w3a = 0 Then
                                w3 = 0
                                r += 1
                            Else
                                tjp += 1
                            End If
                            If w3 < 20 Then
                                finalArray(w3) += 1
                            End If
                        End If
                    Next
                Next
                If w3 < 20 Then
                    ' Half of w9 is kept and the other half scaled by the share of zone hexes that
                    ' hold a unit; each repeat then multiplies w9 by 0.8 + 0.2 * w3.
                    w9 = (w9 * 0.5) + (w9 * 0.5 * (tjp / (tjp + r)))
                    For ii = 1 To finalArray(w3)
                        w9 = (w9 * 0.8) + (w9 * 0.2 * w3)
                    Next
                End If
            End If

            hlp = hlp & " ,DefZ-Extra:+" & w9.ToString
            d1 = d1 + w9
        End If
        ' From here d1 is on the score scale; the fixed amounts added below (150, 250, 1000 and so
        ' on) are sized for it.
        d1 *= 1000

        'reward moving closer to the enemy
        If origDistCntrWeig > moveDistCntrWeig Then
            Dim distRatio As Single
            If moveDistCntrWeig < 1 Then
                moveDistCntrWeig = 1
            End If
            distRatio = origDistCntrWeig / moveDistCntrWeig - 1
            If front.Stance = 3 Then
                distRatio *= 2
            End If
            If attack2BreakThroughMode Then
                distRatio *= 2
            End If
            If attackBreakThroughMode Then
                distRatio *= 2
            End If
            If distRatio > 2 Then
                distRatio = 2
            End If
            If isAttackerDefender Then
                distRatio = distRatio / 2
            End If
            If distRatio < 0 Then
                distRatio = 0
            End If
            If front.Stance = 3 Then
                d1 += 250 * distRatio + Math.Abs(distRatio * Math.Abs(d1) * 0.35)
            ElseIf front.Stance = 2 Then
                ' For stance 2 the tier follows a, the largest single distance gain from the first
                ' pass.
                If a >= 4 Then
                    d1 += 1000 * distRatio + Math.Abs(distRatio * d1 * 0.45)
                ElseIf a >= 3 Then
                    d1 += 600 * distRatio + Math.Abs(distRatio * d1 * 0.35)
                ElseIf a >= 2 Then
                    d1 += 300 * distRatio + Math.Abs(distRatio * d1 * 0.25)
                Else
                    d1 += 150 * distRatio + Math.Abs(distRatio * d1 * 0.2)
                End If
            Else
                d1 += 30 * distRatio + Math.Abs(distRatio * d1 * 0.1)
            End If
        End If

        'bonus for an attack taking place
        If front.Stance = 3 AndAlso ai.VAR_DC4_ATTACKUNIT_IS_IMPORTANT Then
            ' Only the first non-artillery attack in MoveList earns this bonus, and only the first
            ' attack by an artillery unit earns the smaller one in the loop after it.
            Dim unitRatio, attackBonus, artBonus As Single
            Dim divisor, attackedPower, attackedPercent As Integer
            unitRatio = 1
            For ii = 0 To MoveList.Counter
                If MoveList.Move(ii).AttackOn.onmap And Not MoveList.Move(ii).IsArt Then
                    w5 = MoveList.Move(ii).UnitAIid
                    t = front.units.FindAiIDSlot(w5)
                    divisor = 15
                    ' Attacked power is capped at the front's enemy power and tripled when the
                    ' target sits at or beyond VAR_SUPPLY_MAXIMUM_RANGE of enemy supply. Example:
                    ' 400 of 1000 is 40 percent, so divisor 12 and attackedPercent CInt(73 / 2) =
                    ' 36, and the bonus is (max(50, |d1| / 12) + |Score|) * 36 / 50.
                    attackedPower = origAllTroops.Value(GetMatrixX(MoveList.Move(ii).AttackOn.x), MoveList.Move(ii).AttackOn.y - Top)
                    If attackedPower > front.enemyPower Then
                        attackedPower = front.enemyPower
                    End If
                    If enemySupply.Value(GetMatrixX(MoveList.Move(ii).AttackOn.x), MoveList.Move(ii).AttackOn.y - Top) >= ai.VAR_SUPPLY_MAXIMUM_RANGE Then
                        attackedPower *= 3
                    End If
                    attackedPercent = CInt(100 * attackedPower / System.Math.Max(1, front.enemyPower))
                    If attackedPercent < 33 Then
                        divisor = 15
                    ElseIf attackedPercent < 66 Then
                        divisor = 12
                    ElseIf attackedPercent < 95 Then
                        divisor = 9
                    ElseIf attackedPercent < 130 Then
                        divisor = 6
                    Else
                        divisor = 4
                    End If
                    attackedPercent = CInt((33 + attackedPercent) / 2)
                    attackBonus = Math.Max(50, Math.Abs(d1 / divisor))
                    attackBonus += Math.Abs(Score)
                    attackBonus = attackBonus * attackedPercent / 50
                    ' Stance-3 fronts with AverageStrength of at least 4 multiply by the unit
                    ' ratio, compressed above 3 and raised for a strengthModifier below 100, and
                    ' by up to 3 more for AverageStrength.
                    If front.Stance = 3 And front.AverageStrength >= 4 Then
                        If enemyUnitsInFrontArea > 0 Then
                            unitRatio = (front.units.counter + 1) / enemyUnitsInFrontArea
                            If unitRatio > 3 Then
                                unitRatio = 2 + Math.Sqrt(unitRatio - 2)
                            End If
                        Else
                            unitRatio = 3
                        End If
                        If front.strengthModifier < 100 And front.strengthModifier > 0 Then
                            unitRatio = unitRatio * 100 / front.strengthModifier
                        End If
                        attackBonus *= unitRatio
                        If front.AverageStrength >= 4.66 Then
                            attackBonus *= 3
                        ElseIf front.AverageStrength >= 4.3 Then
                            attackBonus *= 2
                        ElseIf front.AverageStrength >= 4.1 Then
                            attackBonus *= 1.5
                        End If
                    End If
                    hlp = hlp & " ,AttackTakingPlaceBonus: +" & attackBonus.ToString
                    d1 += attackBonus
                    Exit For
                End If
            Next
            For ii = 0 To MoveList.Counter
                If MoveList.Move(ii).AttackOn.onmap Then
                    w5 = MoveList.Move(ii).UnitAIid
                    ' Membership in front.artUnits decides this bonus, not the move's IsArt flag;
                    ' it is a quarter of max(50, |d1| / 20).
                    If front.artUnits.FindAiIDSlot(w5) > -1 Then
                        attackedPercent = 25
                        artBonus = Math.Max(50, Math.Abs(d1 / 20))
                        artBonus = artBonus * attackedPercent / 100
                        hlp = hlp & " ,ArtilleryAttackTakingPlaceBonus: +" & artBonus.ToString
                        d1 += artBonus
                        Exit For
                    End If
                End If
            Next
        End If

        'cityRetreatPossible
        If RetreatToEnmDist > -1 Then
            ' Each unit whose final hex reads 0 or at least 100 in VAR_MATRIX_RETREAT is rewarded
            ' most for ending exactly RetreatToEnmDist from the enemy, less for one step off, and
            ' penalised the closer it ends. Every term is divided by the fourth root of
            ' units.counter.
            For ii = 0 To front.units.counter
                t = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(ii))
                If t > -1 Then
                    tjx = ai.game.Data.UnitObj(t).X
                    tjy = ai.game.Data.UnitObj(t).Y
                    For ij = 0 To MoveList.Counter
                        If MoveList.Move(ij).UnitAIid = front.units.AIid(ii) Then
                            If MoveList.Move(ij).MoveTo.onmap Then
                                tjx = MoveList.Move(ij).MoveTo.x
                                tjy = MoveList.Move(ij).MoveTo.y
                            End If
                        End If
                    Next

                    If ai.VAR_MATRIX_RETREAT.Value(tjx, tjy) = 0 Or ai.VAR_MATRIX_RETREAT.Value(tjx, tjy) >= 100 Then
                        'check enemy distance of units
                        w5 = enemyDistance.Value(GetMatrixX(tjx), tjy - Top) - RetreatToEnmDist

                        ' Example: d1 300 and units.counter 16 give CInt(400 * 2 / 2) = 400 for an
                        ' exact match.
                        If w5 = 0 Then
                            d1 += CInt(Math.Abs((100 + d1) * 2) / Math.Sqrt(Math.Sqrt(front.units.counter)))
                        End If
                        If w5 = 1 Then
                            d1 += CInt(Math.Abs((100 + d1) * 0.5) / Math.Sqrt(Math.Sqrt(front.units.counter)))
                        End If
                        If w5 = -1 Then
                            d1 += CInt(Math.Abs((100 + d1) * 0.15) / Math.Sqrt(Math.Sqrt(front.units.counter)))
                        End If
                        If w5 >= 2 Then
                            d1 += CInt(Math.Abs((100 + d1) * 0.2) / Math.Sqrt(Math.Sqrt(front.units.counter)))
                        End If
                        If w5 = -2 Then
                            d1 -= CInt(Math.Abs((100 + d1) * 0.05) / Math.Sqrt(Math.Sqrt(front.units.counter)))
                        End If
                        If w5 = -3 Then
                            d1 -= CInt(Math.Abs((100 + d1) * 0.15) / Math.Sqrt(Math.Sqrt(front.units.counter)))
                        End If
                        If w5 <= -4 Then
                            d1 -= CInt(Math.Abs((100 + d1) * 0.25) / Math.Sqrt(Math.Sqrt(front.units.counter)))
                        End If
                    End If
                End If
            Next
        End If 'cityRetreat

        'protection of vulnerable units
        Dim scoreBeforeProtection As Single = d1
        ' Artillery units are checked first, then the front's units; a unit in both lists is
        ' scored in each pass.
        For w25 = 1 To 2
            If w25 = 1 Then
                l1 = front.artUnits
            End If
            If w25 = 2 Then
                l1 = front.units
            End If

            For w20 = 0 To l1.counter
                t = ai.game.HandyFunctionsObj.GetUnitByAIid(l1.AIid(w20))
                If t > -1 Then
                    If isUnitThatNeedsProtection(t) Then
                        defPower = 0
                        enmAttPower = 0
                        origx = ai.game.Data.UnitObj(t).X
                        origy = ai.game.Data.UnitObj(t).Y
                        ' The position is the unit's last on-map MoveTo, otherwise its current
                        ' hex.
                        For isp = 0 To MoveList.Counter
                            If MoveList.Move(isp).MoveTo.onmap Then
                                If t = ai.game.HandyFunctionsObj.GetUnitByAIid(MoveList.Move(isp).UnitAIid) Then
                                    origx = MoveList.Move(isp).MoveTo.x
                                    origy = MoveList.Move(isp).MoveTo.y
                                End If
                            End If
                        Next

                        'protectors moving to this hex
                        For isp = 0 To MoveList.Counter
                            u1 = ai.game.HandyFunctionsObj.GetUnitByAIid(MoveList.Move(isp).UnitAIid)
                            If isUnitThatProtects(t, u1) Then
                                If MoveList.Move(isp).MoveTo.onmap Then
                                    reachX = MoveList.Move(isp).MoveTo.x
                                    reachY = MoveList.Move(isp).MoveTo.y
                                    If reachX = origx And reachY = origy Then
                                        defPower += ai.game.Data.UnitObj(u1).TempUnitPowerAbs
                                    End If
                                End If
                            End If
                        Next

                        'protectors already standing on the hex and not moving away
                        For it2 = 0 To ai.game.Data.MapObj(0).HexObj(origx, origy).UnitCounter
                            u1 = ai.game.Data.MapObj(0).HexObj(origx, origy).UnitList(it2)
                            If isUnitThatProtects(t, u1) Then
                                If ai.game.Data.UnitObj(u1).X = origx And ai.game.Data.UnitObj(u1).Y = origy Then
                                    For isp = 0 To MoveList.Counter
                                        If MoveList.Move(isp).MoveTo.onmap Then
                                            If u1 = ai.game.HandyFunctionsObj.GetUnitByAIid(MoveList.Move(isp).UnitAIid) Then
                                                u1 = -1
                                                Exit For
                                            End If
                                        End If
                                    Next
                                    If u1 > -1 Then
                                        defPower += ai.game.Data.UnitObj(u1).TempUnitPowerAbs
                                    End If
                                End If
                            End If
                        Next

                        'calc protect
                        g = 0.33
                        ' g is the threat level: 0.33 when the hex lies outside the theater,
                        ' otherwise set by enemy distance together with the EnemyMoveLimit value,
                        ' from 0.95 right next to strong enemy reach down to 0.
                        If GetMatrixX(origx) <= Width And GetMatrixX(origx) >= 0 Then
                            If (origy - Top) <= Height And (origy - Top) >= 0 Then
                                If EnemyUnitCounter > -1 And Not IsNothing(EnemyMoveLimit) Then
                                    If enemyDistance.Value(GetMatrixX(origx), origy - Top) <= 1 And EnemyMoveLimit.Value(GetMatrixX(origx), origy - Top) > 30 Then
                                        g = 0.95
                                    ElseIf enemyDistance.Value(GetMatrixX(origx), origy - Top) <= 2 And EnemyMoveLimit.Value(GetMatrixX(origx), origy - Top) > 25 Then
                                        g = 0.7
                                    ElseIf enemyDistance.Value(GetMatrixX(origx), origy - Top) <= 3 And EnemyMoveLimit.Value(GetMatrixX(origx), origy - Top) > 20 Then
                                        g = 0.4
                                    ElseIf enemyDistance.Value(GetMatrixX(origx), origy - Top) <= 4 And EnemyMoveLimit.Value(GetMatrixX(origx), origy - Top) > 15 Then
                                        g = 0.2
                                    ElseIf enemyDistance.Value(GetMatrixX(origx), origy - Top) <= 5 And EnemyMoveLimit.Value(GetMatrixX(origx), origy - Top) > 10 Then
                                        g = 0.05
                                    ElseIf enemyDistance.Value(GetMatrixX(origx), origy - Top) <= 6 And EnemyMoveLimit.Value(GetMatrixX(origx), origy - Top) > 5 Then
                                        g = 0.01
                                    Else
                                        g = 0
                                    End If
                                Else
                                    g = 0
                                End If
                            End If
                        End If

                        ' Units that really need protection multiply g by 8 and then round after
                        ' scaling by reach; e.g. 0.95 * 8 = 7.6 becomes CInt(2.508) = 3 where
                        ' EnemyMoveLimit is 2 or less. Other units are scaled down and zeroed at
                        ' low reach.
                        If isUnitThatReallyNeedsProtection(t) And g >= 0.05 Then
                            g *= 8
                            If EnemyUnitCounter > -1 Then
                                If EnemyMoveLimit.Value(GetMatrixX(origx), origy - Top) <= 2 Then
                                    g = CInt(g * 0.33)
                                ElseIf EnemyMoveLimit.Value(GetMatrixX(origx), origy - Top) <= 10 Then
                                    g = CInt(g * 0.5)
                                ElseIf EnemyMoveLimit.Value(GetMatrixX(origx), origy - Top) <= 20 Then
                                    g = CInt(g * 0.66)
                                ElseIf EnemyMoveLimit.Value(GetMatrixX(origx), origy - Top) <= 30 Then
                                    g = CInt(g * 0.8)
                                End If
                            End If
                        Else
                            If front.Stance = 3 Then
                                g = g * 0.25
                            Else
                                g = g * 0.5
                            End If
                            If EnemyUnitCounter > -1 Then
                                If EnemyMoveLimit.Value(GetMatrixX(origx), origy - Top) <= 2 Then
                                    g = 0
                                ElseIf EnemyMoveLimit.Value(GetMatrixX(origx), origy - Top) <= 10 Then
                                    g = g / 8
                                ElseIf EnemyMoveLimit.Value(GetMatrixX(origx), origy - Top) <= 20 Then
                                    g = g / 4
                                ElseIf EnemyMoveLimit.Value(GetMatrixX(origx), origy - Top) <= 30 Then
                                    g = g / 2
                                End If
                            End If
                        End If
                        ' itsg keeps the threat before it is spread over the list size and halved;
                        ' the fixed 50 to 200 terms below use it.
                        itsg = g
                        g = g / Math.Sqrt(l1.counter + 1)
                        unitPower = ai.game.Data.UnitObj(t).TempUnitPowerAbs
                        g = g / 2
                        If g > 0 And unitPower > 0 Then
                            ' Protection above twice the unit's power earns the most, above once a
                            ' half share, between a quarter and once nothing, and below that a
                            ' penalty; no protection at all gives the largest penalty. Example:
                            ' unitPower 100, no protectors, itsg 0.4 and 4 units give g 0.1, so d1
                            ' loses 1 + 80.
                            If defPower > 0 Then
                                If defPower > unitPower * 2 Then
                                    d1 += Math.Abs(CSng(0.1 * unitPower * (g * 1)))
                                    d1 += 100 * itsg
                                ElseIf defPower > unitPower * 1 Then
                                    d1 += Math.Abs(CSng(0.1 * unitPower * (g * 0.5)))
                                    d1 += 50 * itsg
                                ElseIf defPower > unitPower * 0.25 Then
                                Else
                                    d1 -= Math.Abs(CSng(0.1 * unitPower * (g * 0.25)))
                                    d1 -= 50 * itsg
                                End If
                            Else
                                d1 -= Math.Abs(CSng(0.1 * unitPower * (g * 1)))
                                d1 -= 200 * itsg
                            End If
                        End If
                    End If
                End If
            Next
        Next
        ' Only the net change made by the whole protection section is logged.
        If d1 <> scoreBeforeProtection Then
            w5 = CInt(d1 - scoreBeforeProtection)
            hlp = hlp & " ,Art(+Pz)UnitsProtection: " & w5.ToString
        End If

        'overstacking
        For ii = 0 To MoveList.Counter
            ' Overstacking and zone terms apply to moves with an on-map MoveTo and only to the
            ' unit's last such move, so a unit passing through a hex is not charged for it.
            t = -1
            If MoveList.Move(ii).MoveTo.onmap Then
                tjx = GetMatrixX(MoveList.Move(ii).MoveTo.x)
                tjy = MoveList.Move(ii).MoveTo.y - Top

                t = ai.game.HandyFunctionsObj.GetUnitByAIid(MoveList.Move(ii).UnitAIid)

                'overstack only if its last move for this unit!
                For j = ii + 1 To MoveList.Counter
                    If t = ai.game.HandyFunctionsObj.GetUnitByAIid(MoveList.Move(j).UnitAIid) Then
                        If MoveList.Move(j).MoveTo.onmap = True And MoveList.Move(j).AttackOn.onmap = False Then
                            t = -1
                        End If
                    End If
                Next
                ' Fronts with a single unit skip this and the following terms, so t above -1 also
                ' guarantees units.counter of at least 1 for the divisions below.
                If front.units.counter < 1 Then
                    t = -1
                End If
            End If
            If t > -1 And MoveList.Move(ii).AttackOn.onmap = False Then
                ' Stack points above VAR_HEX_STACK_REGULAR cost 25 plus d1 scaled by the relative
                ' excess. Example: 15 points against 10, d1 4000 and counter 3 give 25 + CInt(2000
                ' / 1.73) = 1180.
                w5 = ai.game.HandyFunctionsObj.GetHexStackPts(GetRealX(tjx), tjy + Top, 0) + ai.game.HandyFunctionsObj.GetUnitStackPts(t)
                If w5 > ai.VAR_HEX_STACK_REGULAR Then
                    hlp = hlp & "*OverStack: -" & (25 + CInt(Math.Abs(d1 * ((w5 / ai.VAR_HEX_STACK_REGULAR) - 1)) / Math.Sqrt(front.units.counter))).ToString
                    d1 -= 25 + CInt(Math.Abs(d1 * ((w5 / ai.VAR_HEX_STACK_REGULAR) - 1)) / Math.Sqrt(front.units.counter))
                End If
            End If
            If t > -1 Then
                ' Units starting outside the defensive zone earn 1000 plus 30 percent of |Score|
                ' for entering it, otherwise 400 plus 20 percent of |Score| per hex gained toward
                ' the zone's average coordinate; a hex lost counts negative.
                If front.DefensiveZone > 0 And ai.VAR_MATRIX_ZONES.Value(ai.game.Data.UnitObj(t).X, ai.game.Data.UnitObj(t).Y) + 1000000 <> front.FrontID Then
                    If ai.VAR_MATRIX_ZONES.Value(GetRealX(tjx), tjy + Top) + 1000000 = front.FrontID Then
                        d1 += 1000 + CInt(Math.Abs(Score) * 0.3)
                    Else
                        avgCoord = front.GetAverageFrontCoordinate(front.FrontID - 1000000)
                        w5 = ai.game.HandyFunctionsObj.Distance(GetRealX(tjx), tjy + Top, 0, avgCoord.x, avgCoord.y, 0, 9999)
                        w4 = ai.game.HandyFunctionsObj.Distance(ai.game.Data.UnitObj(t).X, ai.game.Data.UnitObj(t).Y, 0, avgCoord.x, avgCoord.y, 0, 9999)
                        d1 += (w4 - w5) * (400 + CInt(Math.Abs(Score) * 0.2))
                    End If
                End If

                'penalty for moving out of the defensezone
                If front.DefensiveZone > 0 And ai.VAR_MATRIX_ZONES.Value(ai.game.Data.UnitObj(t).X, ai.game.Data.UnitObj(t).Y) + 1000000 = front.FrontID AndAlso ai.VAR_MATRIX_ZONES.Value(GetRealX(tjx), tjy + Top) + 1000000 <> front.FrontID Then
                    ' Leaving the zone costs 600 plus 30 percent of |Score|.
                    d1 -= 600 + CInt(Math.Abs(Score) * 0.3)
                End If
            End If

            'relax prot if moving out
            If t > -1 And tjx <= Width And tjy <= Height Then
                ' retreatBackup treats 0 as 100. For FrontType 1 stance 2 moves inside the front,
                ' going from 50 or less to 200 or more is the heaviest penalty, to any higher
                ' value a light one, and to a lower value earns the difference as a bonus.
                fromX = GetMatrixX(ai.game.Data.UnitObj(t).X)
                fromY = ai.game.Data.UnitObj(t).Y - Top
                w5 = retreatBackup.Value(fromX, fromY)
                If w5 = 0 Then w5 = 100
                w4 = retreatBackup.Value(tjx, tjy)
                If w4 = 0 Then w4 = 100

                If front.FrontType = 1 And front.Stance = 2 Then
                    If FrontArea.Value(fromX, fromY) = front.FrontID And FrontArea.Value(tjx, tjy) = front.FrontID Then
                        If w5 <= 50 And w4 >= 200 Then
                            hlp = hlp & "*MoveFromIdealHoldIntoBIGRetreatProne: -" & (225 + CInt(Math.Abs(d1 * 0.5) / Math.Sqrt(Math.Sqrt(front.units.counter + 1)))).ToString
                            d1 -= 225 + CInt(Math.Abs(d1 * 0.5) / Math.Sqrt(Math.Sqrt(front.units.counter + 1)))
                        ElseIf w5 <= 50 And w4 > w5 Then
                            hlp = hlp & "*MoveToMoreRetreatProne: -" & (25 + CInt(Math.Abs(d1 * 0.15) / Math.Sqrt(Math.Sqrt(front.units.counter + 1)))).ToString
                            d1 -= 25 + CInt(Math.Abs(d1 * 0.15) / Math.Sqrt(Math.Sqrt(front.units.counter + 1)))
                        ElseIf w5 > w4 Then
                            hlp = hlp & "*MoveIntoLessRetreatProne: " & (w5 - w4 + CInt(Math.Abs(d1 * 0.15) / Math.Sqrt(Math.Sqrt(front.units.counter + 1)))).ToString
                            d1 += w5 - w4 + CInt(Math.Abs(d1 * 0.15) / Math.Sqrt(Math.Sqrt(front.units.counter + 1)))
                        ElseIf w5 = w4 And w5 = 25 And ai.game.Data.MapObj(0).HexObj(GetRealX(fromX), fromY + Top).UnitCounter > 0 And ai.game.Data.MapObj(0).HexObj(GetRealX(tjx), tjy + Top).UnitCounter = -1 Then
                            hlp = hlp & "*MoveFrom25to25: " & (75 + CInt(Math.Abs(d1 * 0.15) / Math.Sqrt(Math.Sqrt(front.units.counter + 1)))).ToString
                            d1 += 75 + CInt(Math.Abs(d1 * 0.15) / Math.Sqrt(Math.Sqrt(front.units.counter + 1)))
                        End If
                    End If
                End If

                ' A move from a hex outside supply both before and after the simulation into one
                ' under VAR_SUPPLY_25PERCENT_RANGE earns a bonus, with the d1 share divided by
                ' units.counter.
                If supplymatrixForHoldScore.Value(fromX, fromY) > ai.VAR_SUPPLY_MAXIMUM_RANGE And FriendlySupply.Value(fromX, fromY) > ai.VAR_SUPPLY_MAXIMUM_RANGE Then
                    If supplymatrixForHoldScore.Value(tjx, tjy) < ai.VAR_SUPPLY_25PERCENT_RANGE Then
                        hlp = hlp & "*MoveIntoSup: +" & (150 + CInt(Math.Abs(d1 * 0.5) / front.units.counter)).ToString
                        d1 += 150 + CInt(Math.Abs(d1 * 0.5) / front.units.counter)
                    End If
                End If

                'contact with encircled fronts
                If supplymatrixForHoldScore.Value(tjx, tjy) < ai.VAR_SUPPLY_25PERCENT_RANGE Then
                    ' Each of the six neighbours that belongs to another front of FrontType 11 or
                    ' 12 adds a bonus, 550 with units present and 350 without, so several such
                    ' neighbours stack.
                    For ix = 0 To 5
                        tempmoveCoord = ai.TempHexNeighbour(GetRealX(tjx), tjy + Top, ix)
                        If tempmoveCoord.onmap = True Then
                            If ai.frontMatrix.Value(tempmoveCoord.x, tempmoveCoord.y) <> front.FrontID Then
                                front2 = frontList.FindFront(ai.frontMatrix.Value(tempmoveCoord.x, tempmoveCoord.y))
                                If Not IsNothing(front2) Then
                                    If front2.FrontType = 11 Or front2.FrontType = 12 Then
                                        If ai.game.Data.MapObj(0).HexObj(tempmoveCoord.x, tempmoveCoord.y).UnitCounter > -1 Then
                                            hlp = hlp & "*ContactWithEncircledUnit: +" & (550 + CInt(Math.Abs(d1 * 0.8) / front.units.counter)).ToString
                                            d1 += 550 + CInt(Math.Abs(d1 * 0.8) / front.units.counter)
                                        Else
                                            hlp = hlp & "*ContactWithEncircledHex: +" & (350 + CInt(Math.Abs(d1 * 0.5) / front.units.counter)).ToString
                                            d1 += 350 + CInt(Math.Abs(d1 * 0.5) / front.units.counter)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If

                If supplymatrixForHoldScore.Value(fromX, fromY) > ai.VAR_SUPPLY_MAXIMUM_RANGE And FriendlySupply.Value(fromX, fromY) > ai.VAR_SUPPLY_MAXIMUM_RANGE Then
                    If supplymatrixForHoldScore.Value(tjx, tjy) < ai.VAR_SUPPLY_25PERCENT_RANGE Then
                        hlp = hlp & "*MoveIntoSup: +" & (200 + CInt(Math.Abs(d1 * 0.5) / front.units.counter)).ToString
                        d1 += 200 + CInt(Math.Abs(d1 * 0.5) / front.units.counter)
                    End If
                End If

                ' g3 and g4 count neighbours that are off the map or foreign with units, at the
                ' start and at the destination. Leaving a hex with 3, 4 or 5 and more such
                ' neighbours for one with fewer subtracts from d1 in three steps.
                If front.Stance = 2 And ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus > 0 And (fromX <> tjx Or fromY <> tjy) Then
                    g3 = 0 'count home
                    g4 = 0 'count move
                    For j = 1 To 6
                        tmp1121 = ai.game.HandyFunctionsObj.HexNeighbour(GetRealX(fromX), fromY + Top, 0, j)
                        tmp1122 = ai.game.HandyFunctionsObj.HexNeighbour(GetRealX(tjx), tjy + Top, 0, j)
                        If tmp1121.onmap Then
                            If ai.game.Data.MapObj(0).HexObj(tmp1121.x, tmp1121.y).Regime <> ai.game.Data.Turn Then
                                If ai.game.Data.MapObj(0).HexObj(tmp1121.x, tmp1121.y).UnitCounter > -1 Then
                                    g3 += 1
                                End If
                            End If
                        Else
                            g3 += 1
                        End If
                        If tmp1122.onmap Then
                            If ai.game.Data.MapObj(0).HexObj(tmp1122.x, tmp1122.y).Regime <> ai.game.Data.Turn Then
                                If ai.game.Data.MapObj(0).HexObj(tmp1122.x, tmp1122.y).UnitCounter > -1 Then
                                    g4 += 1
                                End If
                            End If
                        Else
                            g4 += 1
                        End If
                    Next j

                    If g3 = 3 And g3 > g4 Then
                        hlp = hlp & "*Abandon exposed position3: +" & (20 + CInt(Math.Abs(d1 * 0.05) / front.units.counter)).ToString
                        d1 -= 20 + CInt(Math.Abs(d1 * 0.05) / front.units.counter)
                    ElseIf g3 = 4 And g3 > g4 Then
                        hlp = hlp & "*Abandon exposed position4: +" & (100 + CInt(Math.Abs(d1 * 0.2) / front.units.counter)).ToString
                        d1 -= 100 + CInt(Math.Abs(d1 * 0.2) / front.units.counter)
                    ElseIf g3 >= 5 And g3 > g4 Then
                        hlp = hlp & "*Abandon exposed position5: +" & (200 + CInt(Math.Abs(d1 * 0.35) / front.units.counter)).ToString
                        d1 -= 200 + CInt(Math.Abs(d1 * 0.35) / front.units.counter)
                    End If
                End If

                ' Moving from a hex with final supply under VAR_SUPPLY_25PERCENT_RANGE to an own
                ' hex beyond VAR_SUPPLY_MAXIMUM_RANGE costs 125 plus half of |d1| over the fourth
                ' root of the unit count; each branch subtracts the same amount.
                If supplymatrixForHoldScore.Value(tjx, tjy) > ai.VAR_SUPPLY_MAXIMUM_RANGE And AfterSetScoreEnemyMoveOwner.Value(tjx, tjy) = 1 Then 'sup extend
                    If supplymatrixForHoldScore.Value(fromX, fromY) < ai.VAR_SUPPLY_25PERCENT_RANGE Then 'out of supply
                        If ai.GetRegime(ai.map.HexObj(GetRealX(tjx), tjy + Top).Regime) <> ai.GetGameDataTurn And front.Stance = 3 Then
                            hlp = hlp & "*MoveOutOfSup: -" & (125 + CInt(Math.Abs(d1 * 0.5) / Math.Sqrt(Math.Sqrt(front.units.counter)))).ToString
                            d1 -= 125 + CInt(Math.Abs(d1 * 0.5) / Math.Sqrt(Math.Sqrt(front.units.counter)))
                        ElseIf front.Stance = 3 Then
                            hlp = hlp & "*MoveOutOfSup: -" & (125 + CInt(Math.Abs(d1 * 0.5) / Math.Sqrt(Math.Sqrt(front.units.counter)))).ToString
                            d1 -= 125 + CInt(Math.Abs(d1 * 0.5) / Math.Sqrt(Math.Sqrt(front.units.counter)))
                        Else
                            hlp = hlp & "*MoveOutOfSup: -" & (125 + CInt(Math.Abs(d1 * 0.5) / Math.Sqrt(Math.Sqrt(front.units.counter)))).ToString
                            d1 -= 125 + CInt(Math.Abs(d1 * 0.5) / Math.Sqrt(Math.Sqrt(front.units.counter)))
                        End If
                    End If
                End If

                ' A value of 999 or more in friendlySupplyIdeal at an own destination costs 50
                ' plus |d1| divided by the unit count.
                If friendlySupplyIdeal.Value(tjx, tjy) >= 999 And AfterSetScoreEnemyMoveOwner.Value(tjx, tjy) = 1 Then 'sup extend
                    hlp = hlp & "*MoveOutOfIDEALSup: -" & (50 + CInt(Math.Abs(d1) / front.units.counter)).ToString
                    d1 -= 50 + CInt(Math.Abs(d1) / front.units.counter)
                End If
            End If
        Next

        Dim vpFactor As Single
        ' Totals from the second snapshot: each lost VP point costs 50, plus |d1| * points / 50;
        ' e.g. 10 points cost 500 plus 20 percent of |d1|. Reconnections earn 15 per point plus
        ' |d1| * points / 100.
        If vpLoseSum > 0 Then
            w5 = vpLoseSum
            hlp = hlp & "*MidPr.VP loses supply connection: " & w5.ToString
            vpFactor = w5 / 50
            w5 = w5 * 50
            d1 -= w5 + CInt(Math.Abs(d1) * vpFactor)
        End If
        If vpReconnectSum > 0 Then
            w5 = vpReconnectSum
            hlp = hlp & "*MidPr.VP reconnects supply connection: " & w5.ToString
            vpFactor = w5 / 100
            w5 = w5 * 15
            d1 += w5 + CInt(Math.Abs(d1) * vpFactor)
        End If

        'loose VPs with suppl
        If front.Stance = 2 Or front.Stance = 3 Then
            ' The same rule is applied per VP hex to the final supply state, so d1 is adjusted
            ' once per affected hex, each time relative to its value at that point.
            For i1 = 0 To supplymatrixForHoldScore.Width
                For j1 = 0 To supplymatrixForHoldScore.Height
                    w5 = ai.game.Data.MapObj(0).HexObj(GetRealX(i1), j1 + Top).VP
                    If supplymatrixForHoldScore.Value(i1, j1) > ai.VAR_SUPPLY_25PERCENT_RANGE And w5 > 1 Then
                        If Me.FriendlySupply.Value(i1, j1) < ai.VAR_SUPPLY_25PERCENT_RANGE Then
                            'VP loses supply connection
                            hlp = hlp & "*VP loses supply connection: " & w5.ToString
                            vpFactor = w5 / 50
                            w5 = w5 * 50
                            d1 -= w5 + CInt(Math.Abs(d1) * vpFactor)
                        End If
                    End If

                    If supplymatrixForHoldScore.Value(i1, j1) < ai.VAR_SUPPLY_25PERCENT_RANGE And w5 > 1 Then
                        If Me.FriendlySupply.Value(i1, j1) > ai.VAR_SUPPLY_25PERCENT_RANGE Then
                            'VP reconnects supply connection
                            hlp = hlp & "*VP reconnects supply connection: " & w5.ToString
                            vpFactor = w5 / 100
                            w5 = w5 * 15
                            d1 += w5 + CInt(Math.Abs(d1) * vpFactor)
                        End If
                    End If
                Next
            Next
        End If

        ' d1 is capped from above only, at 99000, before it joins Score.
        If d1 > 99000 Then
            d1 = 99000
        End If
        Score += CInt(d1)

        ' For FrontType 13, enmDistDef marks each front unit's final hex inside the target front's
        ' area with its AA range plus 1. moveListCtr2 counts the front's units and moveListCtr3
        ' those whose final hex holds a unit of TempCategory 1.
        If front.FrontType = 13 Then
            Dim enmDistDef As AIMatrix
            Dim moveListCtr2, moveListCtr3 As Integer
            enmDistDef = New AIMatrix(ai, Width, Height, Top, Left)

            moveListCtr2 = 0
            moveListCtr3 = 0

            'score how close enmunits can get to attacked cluster next turn
            For ii = 0 To front.units.counter
                moveListCtr2 += 1

                t = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(ii))
                If t > -1 Then
                    w5 = ai.game.HandyFunctionsObj.GetMaxAARange(t)
                    w5 += 1

                    'get iu pos
                    fromX = ai.game.Data.UnitObj(t).X
                    fromY = ai.game.Data.UnitObj(t).Y
                    For ij = 0 To MoveList.Counter
                        If MoveList.Move(ij).UnitAIid = front.units.AIid(ii) Then
                            If MoveList.Move(ij).MoveTo.onmap Then
                                fromX = MoveList.Move(ij).MoveTo.x
                                fromY = MoveList.Move(ij).MoveTo.y
                            End If
                        End If
                    Next

                    i1 = GetMatrixX(fromX)
                    j1 = fromY - Top
                    If FrontArea.Value(i1, j1) = front.TargetFrontID Then
                        If w5 > enmDistDef.Value(i1, j1) Then
                            enmDistDef.Value(i1, j1) = w5
                        End If

                        If ai.game.Data.MapObj(0).HexObj(fromX, fromY).UnitCounter > -1 Then
                            For ia = 0 To ai.game.Data.MapObj(0).HexObj(fromX, fromY).UnitCounter
                                w3 = ai.game.Data.MapObj(0).HexObj(fromX, fromY).UnitList(ia)
                                If ai.game.Data.UnitObj(w3).TempCategory = 1 Then
                                    moveListCtr3 += 1
                                    Exit For
                                End If
                            Next
                        End If
                    End If
                End If
            Next

            ' The expansion spreads the seeded values outward so that nearby own hexes are covered
            ' too.
            enmDistDef.ExpandValueWithoutConditionsDimishWithOneAndOverwriteSmaller(9)

            w5 = 0
            For i1 = 0 To Width
                For j1 = 0 To Height
                    ' Own units in covered hexes score by TempCategory: 4 for categories 2, 3, 13
                    ' and 14, 2 for category 1, 1 for others and 0 for category 5.
                    If Owner.Value(i1, j1) = 1 And enmDistDef.Value(i1, j1) > 0 Then
                        fromX = GetRealX(i1)
                        fromY = j1 + Top
                        If ai.game.Data.MapObj(0).HexObj(fromX, fromY).UnitCounter > -1 Then
                            For w5i = 0 To ai.game.Data.MapObj(0).HexObj(fromX, fromY).UnitCounter
                                t = ai.game.Data.MapObj(0).HexObj(fromX, fromY).UnitList(w5i)
                                If ai.game.Data.UnitObj(t).Regime = ai.game.Data.Turn Then
                                    w3 = w5
                                    If ai.game.Data.UnitObj(t).TempCategory <> 5 Then
                                        'add value according to unit category
                                        If ai.game.Data.UnitObj(t).TempCategory = 2 Then
                                            w5 += 4
                                        ElseIf ai.game.Data.UnitObj(t).TempCategory = 1 Then
                                            w5 += 2
                                        ElseIf ai.game.Data.UnitObj(t).TempCategory = 3 Or ai.game.Data.UnitObj(t).TempCategory = 13 Then
                                            w5 += 4
                                        ElseIf ai.game.Data.UnitObj(t).TempCategory2 = 14 Or ai.game.Data.UnitObj(t).TempCategory = 14 Then
                                            w5 += 4
                                        Else
                                            w5 += 1
                                        End If
                                    End If

                                    ' Only this unit's points are tripled. w3 holds the running
                                    ' total from before this unit.
                                    If ai.game.Data.UnitObj(t).AIGroup = front.TargetFrontID Then
                                        w5 += (w5 - w3) * 2
                                    End If
                                End If
                            Next
                        End If
                    End If
                Next
            Next
            If w5 > 0 Then
                ' The second term scales with the share moveListCtr3 / moveListCtr2. For example,
                ' w5 = 20 with 2 of 4 front units gives 500 + 1000.
                Score += CInt(0.2 * (w5 * 125)) + CInt(0.8 * (moveListCtr3 / Math.Max(1, moveListCtr2)) * (w5 * 125))
            End If
        End If

        ' Any rise of the blended out-of-supply ratio over init costs a flat 1000 to 6000.
        ' Example: 0.10 to 0.25 is a change of -0.15 and costs 2000.
        If (initEncRatio1 - finalEncRatio1) < 0 Then
            If (initEncRatio1 - finalEncRatio1) < -0.3 Then
                Score -= 6000
            ElseIf (initEncRatio1 - finalEncRatio1) < -0.2 Then
                Score -= 4000
            ElseIf (initEncRatio1 - finalEncRatio1) < -0.1 Then
                Score -= 2000
            Else
                Score -= 1000
            End If
        End If

        'schwerpunkt
        w4 = Math.Abs(Score)
        ' w4, the size of Score floored at 200, scales both the Schwerpunkt and the spread terms
        ' below.
        If w4 < 200 Then
            w4 = 200
        End If

        w5 = 0
        ' Example: Score 3000, origDistCntr 40 and moveDistCntr 60 give 3000 * 60 / 40 = 4500; an
        ' origDistCntr under 20 counts as 20.
        If moveDistCntr > origDistCntr Then
            w5 = CInt(w4 * (moveDistCntr / System.Math.Max(20, origDistCntr)))
        End If

        ' For stance 3 the bonus is multiplied by up to 6 according to AverageStrength or
        ' UnitCountRatio.
        If front.Stance = 3 Then
            If w5 > 0 Then
                If front.AverageStrength >= 4.7 Or front.UnitCountRatio >= 1.5 Then
                    w5 *= 6
                ElseIf front.AverageStrength >= 4.5 Or front.UnitCountRatio >= 1.5 Then
                    w5 *= 3
                ElseIf front.AverageStrength >= 4.2 Or front.UnitCountRatio >= 1.2 Then
                    w5 *= 2
                ElseIf front.AverageStrength >= 3.9 Or front.UnitCountRatio >= 1 Then
                    w5 = CInt(w5 * 1.5)
                End If
            End If
        End If

        hlp = hlp & "*Schwerpunkt (" & GetRealX(tjx).ToString & "," & (tjy + Top).ToString & "): +" & w5.ToString

        ' Stance 2 keeps a third of the bonus and VAR_ZONES_TYPE 2 two thirds; the line after adds
        ' more for stance 3 with a strengthModifier below 100 when VAR_ZONES_TYPE is 1.
        If front.Stance = 2 Then
            w5 = CInt(w5 / 3)
        End If

        If ai.VAR_ZONES_TYPE = 2 Then
            w5 = CInt(w5 * 0.66)
        End If

        Score += w5
        If front.strengthModifier < 100 And front.strengthModifier > 0 And ai.VAR_ZONES_TYPE = 1 And front.Stance = 3 Then
            Score += CInt(w5 * 100 / front.strengthModifier)
        End If

        'spread score
        If front.FrontType = 1 And front.AverageStrength < 4.5 Then
            Dim enemySpreadVal, myOldSpreadVal, myNewSpreadVal, tempStrength As Integer
            Dim doSpreadScore As Boolean

            ' MakeSpreadMatrix is called before spreadMatrixEnemyFull and spreadMatrixEnemy are
            ' read below.
            MakeSpreadMatrix()

            enemySpreadVal = 0
            myNewSpreadVal = 0
            myOldSpreadVal = 0
            For i1 = 0 To Width
                For j1 = 0 To Height
                    If Me.FrontArea.Value(i1, j1) = front.FrontID Then
                        ' Only front hexes with a final supply value under 999 count; stance 2
                        ' also skips hexes whose Location is -1 within 2 of the original enemy
                        ' distance.
                        If supplymatrixForHoldScore.Value(i1, j1) < 999 Then
                            doSpreadScore = True
                            If isAttackerDefender Then
                                If origEnemyDistance.Value(i1, j1) <= 2 And ai.game.Data.MapObj(0).HexObj(GetRealX(i1), j1 + Top).Location = -1 Then
                                    doSpreadScore = False
                                End If
                            End If
                            If doSpreadScore = True Then
                                ' Hexes in good supply weigh 20 and others 10, while hexes owned
                                ' as required by the stance after the simulation weigh their
                                ' vpMatrix value plus 20.
                                If supplymatrixForHoldScore.Value(i1, j1) < ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                    tempStrength = 20
                                Else
                                    tempStrength = 10
                                End If

                                If front.Stance = 3 Then
                                    If AfterSetScoreEnemyMoveOwner.Value(i1, j1) = 2 Then
                                        tempStrength = Me.vpMatrix.Value(i1, j1) + 20
                                    End If
                                Else
                                    If AfterSetScoreEnemyMoveOwner.Value(i1, j1) = 1 Then
                                        tempStrength = Me.vpMatrix.Value(i1, j1) + 20
                                    End If
                                End If

                                ' Per hex, the shortfall of spreadMatrixEnemy against
                                ' spreadMatrixEnemyFull, as a share of the latter, is multiplied
                                ' by w4 (halved on hexes not owned as the stance requires) and
                                ' summed into myOldSpreadVal.
                                enemySpreadVal = CInt(Math.Sqrt(Me.spreadMatrixEnemyFull.Value(i1, j1)) * tempStrength)
                                myNewSpreadVal = CInt(Math.Sqrt(Me.spreadMatrixEnemy.Value(i1, j1)) * tempStrength)

                                If enemySpreadVal > 0 Then
                                    If myNewSpreadVal < enemySpreadVal Then
                                        If front.Stance = 3 Then
                                            If AfterSetScoreEnemyMoveOwner.Value(i1, j1) = 2 Then
                                                myOldSpreadVal += CInt(((enemySpreadVal - myNewSpreadVal) / enemySpreadVal) * w4)
                                            Else
                                                myOldSpreadVal += CInt(((enemySpreadVal - myNewSpreadVal) / enemySpreadVal) * w4 / 2)
                                            End If
                                        Else
                                            If AfterSetScoreEnemyMoveOwner.Value(i1, j1) = 1 Then
                                                myOldSpreadVal += CInt(((enemySpreadVal - myNewSpreadVal) / enemySpreadVal) * w4)
                                            Else
                                                myOldSpreadVal += CInt(((enemySpreadVal - myNewSpreadVal) / enemySpreadVal) * w4 / 2)
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
            Next
            ' The sum is compressed by a power, divided by the square root of the number of moves,
            ' and bent above w4 until it is capped at 5 * w4. Example: 10000 for a front not in
            ' stance 3 gives 10000^0.75 = 1000, and with four moves 1000 / 2 = 500.
            If myOldSpreadVal > 0 Then
                w5 = myOldSpreadVal

                If front.Stance = 3 Then
                    If ai.VAR_ZONES_TYPE = 1 Then
                        w5 = CInt(Math.Pow(w5, 0.4))
                    Else
                        w5 = CInt(Math.Pow(w5, 0.6))
                    End If

                    If front.AverageStrength >= 4.3 Then
                        w5 = CInt(w5 / 4)
                    ElseIf front.AverageStrength >= 3.9 Then
                        w5 = CInt(w5 / 2)
                    ElseIf front.AverageStrength >= 3.65 Then
                        w5 = CInt(w5 / 1.5)
                    End If
                Else
                    w5 = CInt(Math.Pow(w5, 0.75))
                End If

                If Me.MoveList.Counter > 0 Then
                    w5 = CInt(w5 / (Math.Sqrt(MoveList.Counter + 1)))
                End If

                If w5 > w4 Then
                    w5 = w4 + CInt((w5 - w4) * 0.8)
                End If
                If w5 > CInt(w4 * 1.5) Then
                    w5 = CInt(w4 * 1.5) + CInt((w5 - (w4 * 1.5)) * 0.6)
                End If
                If w5 > w4 * 2 Then
                    w5 = w4 * 2 + CInt((w5 - (w4 * 2)) * 0.4)
                End If
                If w5 > CInt(w4 * 2.5) Then
                    w5 = CInt(w4 * 2.5) + CInt((w5 - (w4 * 2.5)) * 0.2)
                End If
                If w5 > w4 * 3 Then
                    w5 = w4 * 3 + CInt((w5 - (w4 * 3)) * 0.01)
                End If
                If w5 > w4 * 4 Then
                    w5 = w4 * 4 + CInt((w5 - (w4 * 4)) * 0.05)
                End If

                If w5 > w4 * 5 Then
                    w5 = w4 * 5
                End If
                hlp = hlp & "*SpreadScore +" & w5.ToString

                Score += w5
            End If
        End If 'end if spread

        'penalty for units leaving entrenchment or short of items while out of supply
        For ii = 0 To MoveList.Counter
            ' This penalty applies to each move whose unit currently stands where the final own
            ' supply value is below VAR_SUPPLY_25PERCENT_RANGE; artillery attacks without a MoveTo
            ' are exempt.
            If MoveList.Move(ii).MoveTo.onmap Or MoveList.Move(ii).AttackOn.onmap Then
                t = ai.game.HandyFunctionsObj.GetUnitByAIid(MoveList.Move(ii).UnitAIid)
                tjx = GetMatrixX(ai.game.Data.UnitObj(t).X)
                tjy = ai.game.Data.UnitObj(t).Y - Top
                If tjx >= 0 And tjy >= 0 And tjx <= Width And tjy <= Height Then
                    If supplymatrixForHoldScore.Value(tjx, tjy) < ai.VAR_SUPPLY_25PERCENT_RANGE Then
                        If front.Stance = 2 Or ai.game.Data.UnitObj(t).TempLisItemPercentage < 90 Then
                            If Not MoveList.Move(ii).IsArt Or MoveList.Move(ii).MoveTo.onmap Then
                                ' Example: Score 2000, entrenchment above auto 60 and 40 percent
                                ' items give 2000 * 0.15 * 0.6 = 180 plus 1000, so 1180 is
                                ' subtracted; stance 2 uses 0.3 for the entrenchment share.
                                w5 = Math.Abs(Score)
                                If w5 < 500 Then
                                    w5 = 500
                                End If
                                w4 = ai.game.HandyFunctionsObj.GetAverageEntrenchAboveAuto(t, -1)
                                If isAttackerDefender Then
                                    w3 = CInt(w5 * 0.3 * w4 / 100)
                                Else
                                    w3 = CInt(w5 * 0.15 * w4 / 100)
                                End If

                                If ai.game.Data.UnitObj(t).TempLisItemPercentage < 25 Then
                                    w3 += CInt(w5 * 0.6)
                                ElseIf ai.game.Data.UnitObj(t).TempLisItemPercentage < 50 Then
                                    w3 += CInt(w5 * 0.5)
                                ElseIf ai.game.Data.UnitObj(t).TempLisItemPercentage < 75 Then
                                    w3 += CInt(w5 * 0.4)
                                ElseIf ai.game.Data.UnitObj(t).TempLisItemPercentage < 90 Then
                                    w3 += CInt(w5 * 0.3)
                                End If
                                hlp = hlp & " ,Lose-Entr/ItemShort penalty: -" & w3.ToString
                                Score -= w3
                            End If
                        ElseIf front.Stance = 3 Or ai.game.Data.UnitObj(t).TempLisItemPercentage < 90 Then
                            'just take a little entr/item penalty
                            If Not MoveList.Move(ii).IsArt Or MoveList.Move(ii).MoveTo.onmap Then
                                ' The lighter branch uses a floor of 200 and smaller shares for
                                ' entrenchment and items.
                                w5 = Math.Abs(Score)
                                If w5 < 200 Then
                                    w5 = 200
                                End If
                                w4 = ai.game.HandyFunctionsObj.GetAverageEntrenchAboveAuto(t, -1)
                                w3 = CInt(w5 * 0.05 * w4 / 100)

                                If ai.game.Data.UnitObj(t).TempLisItemPercentage < 25 Then
                                    w3 += CInt(w5 * 0.5)
                                ElseIf ai.game.Data.UnitObj(t).TempLisItemPercentage < 50 Then
                                    w3 += CInt(w5 * 0.4)
                                ElseIf ai.game.Data.UnitObj(t).TempLisItemPercentage < 75 Then
                                    w3 += CInt(w5 * 0.3)
                                ElseIf ai.game.Data.UnitObj(t).TempLisItemPercentage < 90 Then
                                    w3 += CInt(w5 * 0.15)
                                End If
                                hlp = hlp & " ,Lose-Entr/ItemShort penalty: -" & w3.ToString
                                Score -= w3
                            End If
                        End If
                    End If
                End If
            End If
        Next

        ' With debug off the log collapses to "x"; with debug on the names of units with an on-map
        ' MoveTo are appended.
        If Not ai.VAR_DEBUG_ON Then
            hlp = "x"
        End If
        If ai.VAR_DEBUG_ON And MoveList.Counter > -1 Then
            hlp = hlp & "..... UNITS: "
            For ii = 0 To MoveList.Counter
                t = -1
                If MoveList.Move(ii).MoveTo.onmap Then
                    tjx = GetMatrixX(MoveList.Move(ii).MoveTo.x)
                    tjy = MoveList.Move(ii).MoveTo.y - Top
                    t = ai.game.HandyFunctionsObj.GetUnitByAIid(MoveList.Move(ii).UnitAIid)
                    hlp = hlp & ai.game.Data.UnitObj(t).Name & ","
                End If
            Next
        End If

        ' Values are copied back into the existing Owner object instead of replacing it with the
        ' clone, so the flips made earlier in this call are undone in the same matrix.
        For i1 = 0 To Width
            For j1 = 0 To Height
                Owner.Value(i1, j1) = ownerBeforeFlips.Value(i1, j1)
            Next
        Next

        ' Score already holds the result; the return value carries only the log.
        Return hlp

    End Function

End Class
