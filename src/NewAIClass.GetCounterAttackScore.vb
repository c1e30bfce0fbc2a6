' Scores how exposed the AI's planned moves are to enemy counterattacks, returning a sum of points
' where a higher number means more or stronger counterattacks. It makes two passes over target
' hexes, which are the planned TempX/TempY of units in OpGroup and the current hexes of idle own
' units standing in tArea 2. For each target it walks every enemy's route back through
' EnemyMatrixCameFrom to find own planned positions that block it, then weighs prognosed enemy
' attack power against own defending power. The move and enemy matrices and TempOwner must be
' filled before the call. As side effects it writes CounterAttackPossible and TempCounterOwner,
' reuses the shared scratch arrays ptemp, ptemp2 and ptempb, and overwrites TempX, TempY, TempSlot
' and DidAttack of units from other regimes.
Partial Public Class NewAIClass


    ''' <summary>
    ''' The result is ScoreCounter: the dom points of every counterattack that passed its ratio
    ''' test, added up over both passes and then reduced for units counted more than once. makelog
    ''' only adds log lines, except that the "-WITH" loops also clear DidAttack.
    ''' </summary>
    Function GetCounterAttackScore(ByRef tempMove As SimpleList, makelog As Boolean) As Integer
        Dim newx, newy, minscore, stackscore As Integer, curr As Integer
        Dim treason As Integer
        Dim unr, k As Integer
        Dim i, j, tempint, tempzoc, blockcount, tempcounter, minimum, enemyunr As Integer
        Dim CFrom As sCoordinate
        Dim temp As Coordinate
        Dim MinimumAttackToPreventDefenseCounterStack(,) As Integer
        Dim ScoreCounter As Integer
        Dim dom As Integer
        Dim realdefpower, realdefstack, prognosteddefpower, counterrdn, counterstackscore As Integer
        Dim prognosedcounterstrongestattscore As Integer
        Dim TempUnitScore() As Integer
        Dim TScoreJustThisUnitPotent() As Integer
        Dim total_unit_tscore As Integer
        Dim AllUnitPower As Integer
        Dim powerpart, stackpart, greatness As Single
        ' Both arrays are indexed by unit number and accumulate across both passes. TempUnitScore
        ' counts how often a unit appeared in a successful counterattack, and
        ' TScoreJustThisUnitPotent sums the enemy stack points above RuleVar(30) from those
        ' counterattacks.
        ReDim TempUnitScore(game.Data.UnitCounter)
        ReDim TScoreJustThisUnitPotent(game.Data.UnitCounter)
        ' Holds the pass number (1 or 2) in which a hex was last evaluated, starting at 0.
        ' Comparing it with curr makes each hex be scored at most once per pass, even when several
        ' units share it.
        ReDim MinimumAttackToPreventDefenseCounterStack(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ScoreCounter = 0
        ' Pass 1 counts every own-occupied hex on an enemy route as a block. Pass 2 halves dom and
        ' ignores blockers on hexes whose TempCounterOwner still maps to the current regime.
        curr = 1
        Do
            For i = 0 To game.Data.UnitCounter
                ptempb(i) = False
            Next
            Dim myhq As Integer = GetGroupHQ(OpGroup)
            For newx = 0 To game.Data.MapObj(0).MapWidth
                For newy = 0 To game.Data.MapObj(0).MapHeight
                    ptemp(newx, newy) = 0
                    ptemp2(newx, newy) = 0
                Next
            Next
            If makelog = True Then
                AddLog("Enemy Counter Attacks")
            End If
            For i = 0 To game.Data.UnitCounter 'Set Temp X/y to -1
                ' Enemy planned positions are cleared so that the route walk below can store each
                ' enemy's attack-from hex in TempX/TempY afresh.
                If GetRegime(game.Data.UnitObj(i).Regime) <> GetGameDataTurn() Then
                    game.Data.UnitObj(i).TempX = -1
                    game.Data.UnitObj(i).TempY = -1
                    game.Data.UnitObj(i).DidAttack = False
                End If
            Next
            ' TempCounterOwner is rebuilt from TempOwner at the start of every pass, so ownership
            ' flips made in pass 1 do not carry into pass 2. Only flips made earlier in the same
            ' pass matter.
            For newx = 0 To game.Data.MapObj(0).MapWidth ' Set tempcounterowner to Tempowner
                For newy = 0 To game.Data.MapObj(0).MapHeight
                    TempCounterOwner(newx, newy) = TempOwner(newx, newy)
                    ptemp(newx, newy) = -1
                Next
            Next
            ' ptemp ends up holding the unit number of an own moved unit at its planned hex, or
            ' its current hex if it has no plan, and -1 elsewhere. The route walk treats any hex
            ' with a value above -1 as blocked.
            For i = 1 To MoveMatrixCounter
                unr = MoveMatrixUnit(i)
                newx = game.Data.UnitObj(unr).TempX
                newy = game.Data.UnitObj(unr).TempY
                If newx = -1 Then
                    newx = game.Data.UnitObj(unr).X
                    newy = game.Data.UnitObj(unr).Y
                End If
                ptemp(newx, newy) = unr 'same loc as myunit? i.e. has moved
            Next
            ' Only own units with PreDef = -1 are considered. treason 1 means a unit in OpGroup,
            ' judged at its planned hex. treason 2 means another unit in tArea 2, judged at its
            ' current hex.
            For unr = 0 To game.Data.UnitCounter
                treason = 0
                k = unr
                If game.Data.UnitObj(k).Regime = game.Data.Turn And game.Data.UnitObj(k).PreDef = -1 Then
                    If game.Data.UnitObj(k).AIGroup = OpGroup Then
                        treason = 1
                        newx = game.Data.UnitObj(k).TempX
                        newy = game.Data.UnitObj(k).TempY
                    ElseIf game.Data.UnitObj(k).X > -1 AndAlso ptemp2(game.Data.UnitObj(k).X, game.Data.UnitObj(k).Y) < 1 Then
                        If tArea(game.Data.UnitObj(k).X, game.Data.UnitObj(k).Y) = 2 Then
                            treason = 2
                            newx = -1
                        End If
                    End If
                End If
                If treason >= 1 Then
                    ptemp2(game.Data.UnitObj(k).X, game.Data.UnitObj(k).Y) = 1
                    If newx = -1 Then
                        newx = game.Data.UnitObj(k).X
                        newy = game.Data.UnitObj(k).Y
                    End If
                    ' These totals are per target hex. TotalMinimum is the defending points of own
                    ' blockers found on enemy routes. TotalStacking is the power of all enemies
                    ' that can reach the hex. TotalRealDefendingStackPower adds enemy power once
                    ' for every blocked hex stepped on.
                    Dim TotalMinimum As Integer = 0
                    Dim TotalStacking As Integer = 0
                    Dim TotalRealDefendingStackPower As Integer = 0
                    ' ptempb is reset for each target so that a blocker's defending points count
                    ' at most once per target, even if several enemies' routes cross it.
                    For minscore = 0 To game.Data.UnitCounter
                        ptempb(minscore) = False
                    Next
                    If newx > -1 And newy > -1 Then
                        ' A hex already scored in this pass is skipped entirely, including its
                        ' logging and score.
                        If MinimumAttackToPreventDefenseCounterStack(newx, newy) < curr Then
                            For j = 1 To EnemyMatrixCounter
                                enemyunr = EnemyMatrixUnit(j) 'unit that could possibly reach new place
                                game.Data.UnitObj(enemyunr).TempX = -1
                                game.Data.UnitObj(enemyunr).TempY = -1
                                game.Data.UnitObj(enemyunr).TempSlot = -1
                                Dim tempstackscore As Integer = 0
                                Dim hasmove As Integer = 0
                                ' Reach threshold in movement cost. Units with SupplyConsume above
                                ' 80 get their average readiness plus 30, capped at 120. Others
                                ' get their readiness with a floor of 10. For example, readiness
                                ' 50 gives 80 in the first case and 50 in the second.
                                If game.Data.UnitObj(enemyunr).SupplyConsume > 80 Then
                                    minscore = Math.Min(120, game.HandyFunctionsObj.GetAverageRdn(enemyunr) + 30)
                                Else
                                    minscore = Math.Max(10, game.HandyFunctionsObj.GetAverageRdn(enemyunr))
                                End If
                                If EnemyMatrix(j, newx, newy) <= minscore Then
                                    hasmove = 1
                                    temp.x = newx
                                    temp.y = newy
                                    temp.onmap = True
                                    ' Units that HasUnitAirSF flags skip the route walk. hasmove
                                    ' is set to 0, so they neither count as blockers nor add to
                                    ' the totals.
                                    If game.HandyFunctionsObj.HasUnitAirSF(enemyunr, False, False, False) = True Then
                                        hasmove = 0
                                    End If
                                    ' Steps backwards from the target toward the enemy's own hex.
                                    ' The walk ends with hasmove = 1 if it reaches that hex, or
                                    ' hasmove = 0 if a CameFrom entry is off map.
                                    Do While hasmove = 1 And Not (temp.x = game.Data.UnitObj(enemyunr).X And temp.y = game.Data.UnitObj(enemyunr).Y)
                                        hasmove = 0
                                        If EnemyMatrixCameFrom(j, temp.x, temp.y).onmap Then
                                            CFrom = EnemyMatrixCameFrom(j, temp.x, temp.y)
                                            temp.x = CFrom.x
                                            temp.y = CFrom.y
                                            temp.onmap = CFrom.onmap
                                            hasmove = 1
                                            tempzoc = ptemp(temp.x, temp.y)
                                            ' The first time a route crosses a particular own
                                            ' blocker, the blocker's defending points are added to
                                            ' tempstackscore and the walk stops at Later1.
                                            ' Blockers already counted are passed over, but each
                                            ' one still adds the enemy's power again.
                                            If tempzoc > -1 And Not (curr = 2 And GetRegime(TempCounterOwner(temp.x, temp.y)) = GetGameDataTurn()) Then
                                                TotalRealDefendingStackPower += game.Data.UnitObj(enemyunr).TempUnitPower
                                                If ptempb(tempzoc) = False Then
                                                    tempstackscore += GetPrognosedAndRealDefendingPowerPointsOn(temp.x, temp.y, True, True)
                                                    ptempb(tempzoc) = True
                                                    GoTo Later1
                                                End If
                                            End If
                                        Else
                                            temp.onmap = False
                                            temp.x = -1
                                        End If
                                    Loop
                                End If
' hasmove = 1 is reached both on a full route and on the jump from a new blocker. The enemy is
' then recorded as attacking from the hex it would enter the target from, and its power and block
' points are added to the totals.
Later1:                         If hasmove = 1 Then 'one tempint has been added as can reach new xy - at least from one side
                                    CFrom = EnemyMatrixCameFrom(j, newx, newy)
                                    temp.x = CFrom.x
                                    temp.y = CFrom.y
                                    temp.onmap = CFrom.onmap
                                    game.Data.UnitObj(enemyunr).TempX = temp.x
                                    game.Data.UnitObj(enemyunr).TempY = temp.y
                                    game.Data.UnitObj(enemyunr).TempSlot = j
                                    TotalMinimum += tempstackscore
                                    TotalStacking += game.Data.UnitObj(enemyunr).TempUnitPower
                                End If
                            Next
                            'Enemy attack:
                            prognosedcounterstrongestattscore = GetPrognosedEnemyLandAttackPowerPointsOn(newx, newy, False, True, True)
                            ' The raw enemy attack score is compressed below in steps of
                            ' diminishing return, each applied to the previous result. For
                            ' example, 1000 becomes 775 after the 0.75 step, 596 after the 0.66
                            ' step (346.5 rounds to even), 548 after the 500 step, and stays 548.
                            minimum = GetPrognosedEnemyStackPointsOn(newx, newy, False, True)
                            If makelog = True Then
                                AddLog("Tot enemy power on " & game.Data.UnitObj(unr).Name & "  = " & Str(prognosedcounterstrongestattscore) & ", block: " & Str(TotalMinimum))
                            End If
                            If prognosedcounterstrongestattscore > 100 Then prognosedcounterstrongestattscore = 100 + CInt((prognosedcounterstrongestattscore - 100) * 0.75)
                            If prognosedcounterstrongestattscore > 250 Then prognosedcounterstrongestattscore = 250 + CInt((prognosedcounterstrongestattscore - 250) * 0.66)
                            If prognosedcounterstrongestattscore > 500 Then prognosedcounterstrongestattscore = 500 + CInt((prognosedcounterstrongestattscore - 500) * 0.5)
                            If prognosedcounterstrongestattscore > 700 Then prognosedcounterstrongestattscore = 700 + CInt((prognosedcounterstrongestattscore - 700) * 0.5)
                            If prognosedcounterstrongestattscore > 900 Then prognosedcounterstrongestattscore = 900 + CInt((prognosedcounterstrongestattscore - 900) * 0.5)
                            If prognosedcounterstrongestattscore > 1300 Then prognosedcounterstrongestattscore = 1300 + CInt((prognosedcounterstrongestattscore - 1300) * 0.45)
                            If prognosedcounterstrongestattscore > 1700 Then prognosedcounterstrongestattscore = 1700 + CInt((prognosedcounterstrongestattscore - 1700) * 0.4)
                            ' In frontline area 2 the enemy stack points count two thirds. The
                            ' result is rounded back into the Integer.
                            If FrontlineArea(newx, newy) = 2 Then
                                minimum /= 1.5
                            End If
                            ' A stack larger than 1.33 × RuleVar(30) divides the attack score by
                            ' how far it exceeds that limit. A stack twice the limit halves the
                            ' score.
                            If minimum > game.Data.RuleVar(30) * 1.33 Then
                                prognosedcounterstrongestattscore /= (minimum / (game.Data.RuleVar(30) * 1.33))
                            End If
                            ' A TempUnitList holding more than 12 entries scales the attack score
                            ' up proportionally. For example, a counter of 18 multiplies it by
                            ' 1.5.
                            If Not IsNothing(game.EditObj.TempUnitList) AndAlso game.EditObj.TempUnitList.counter > 12 Then
                                prognosedcounterstrongestattscore *= game.EditObj.TempUnitList.counter / 12
                            End If
                            'My defence
                            If TotalStacking > TotalRealDefendingStackPower Then
                                ' Only the share of enemy power that crossed blockers is reduced
                                ' by five times the block points, floored at 0. The unblocked
                                ' share is added back in full. Example: score 500, TotalStacking
                                ' 200, blocked 50, TotalMinimum 10 gives 125 - 50 = 75, plus 375,
                                ' for 450.
                                total_unit_tscore = CInt(prognosedcounterstrongestattscore * (TotalRealDefendingStackPower / TotalStacking)) - TotalMinimum * 5
                                If 0 > total_unit_tscore Then total_unit_tscore = 0
                                total_unit_tscore += CInt(prognosedcounterstrongestattscore * ((TotalStacking - TotalRealDefendingStackPower) / TotalStacking))
                            Else 'Not enough points to saturate and cover the base - so just do the best possible
                                ' This branch also covers the case where TotalStacking is 0, which
                                ' keeps the division above from running with a zero divisor.
                                total_unit_tscore = (prognosedcounterstrongestattscore) - TotalMinimum * 5
                            End If
                            If 0 > total_unit_tscore Then total_unit_tscore = 0

                            'Defenders:
                            realdefstack = 0
                            stackscore = 0
                            counterstackscore = 0
                            ' An idle unit in tArea 2 is defended by everything already on its
                            ' hex. A group target instead sums the moved units planned onto that
                            ' hex plus hex units whose AIDefend equals AreaMatrixNarrow and which
                            ' are outside OpGroup.
                            If treason = 2 Then
                                counterstackscore = GetPrognosedDefendingPowerPointsOn(newx, newy, True, True, -1, True)
                                realdefstack = counterstackscore
                            Else
                                For i = 1 To MoveMatrixCounter
                                    tempint = MoveMatrixUnit(i)
                                    counterrdn = 0
                                    realdefpower = 0
                                    If game.Data.UnitObj(tempint).TempX = newx And game.Data.UnitObj(tempint).TempY = newy Then
                                        ' Categories 2, 5 and 3 pass True as the fourth argument,
                                        ' while all other categories pass False. The realdefpower
                                        ' computed here is compared below with the prognosed
                                        ' value, which always passes True.
                                        If game.Data.UnitObj(tempint).TempCategory = 2 Or game.Data.UnitObj(tempint).TempCategory = 5 Or game.Data.UnitObj(tempint).TempCategory = 3 Then
                                            counterrdn = GetPrognosedDefendingPowerPointsOn(newx, newy, True, True, tempint, True)
                                            realdefpower = GetPrognosedDefendingPowerPointsOn(newx, newy, False, True, tempint, True)
                                        Else
                                            counterrdn = GetPrognosedDefendingPowerPointsOn(newx, newy, True, False, tempint, True)
                                            realdefpower = GetPrognosedDefendingPowerPointsOn(newx, newy, False, False, tempint, True)
                                        End If
                                        prognosteddefpower = GetPrognosedDefendingPowerPointsOn(newx, newy, False, True, tempint, True)
                                        ' For HQs and categories 2, 3, 4 and 5, the counter value
                                        ' keeps its full weight only for the part of real power
                                        ' not yet prognosed. Example: counterrdn 100, category 2,
                                        ' prognosed/real 0.5 gives 50 + 5 = 55. An HQ that also
                                        ' has one of these categories is reduced twice.
                                        If prognosteddefpower <= realdefpower And realdefpower > 0 Then
                                            If game.Data.UnitObj(tempint).IsHQ = True Then counterrdn = counterrdn * (1 - prognosteddefpower / realdefpower) + 0.2 * counterrdn * (prognosteddefpower / realdefpower)
                                            'arty should be better for counterattacks and defense:
                                            If game.Data.UnitObj(tempint).TempCategory = 2 Then counterrdn = counterrdn * (1 - prognosteddefpower / realdefpower) + 0.1 * counterrdn * (prognosteddefpower / realdefpower)
                                            If game.Data.UnitObj(tempint).TempCategory = 5 Then counterrdn = counterrdn * (1 - prognosteddefpower / realdefpower) + 0.1 * counterrdn * (prognosteddefpower / realdefpower)
                                            If game.Data.UnitObj(tempint).TempCategory = 4 Then counterrdn = counterrdn * (1 - prognosteddefpower / realdefpower) + 0.2 * counterrdn * (prognosteddefpower / realdefpower)
                                            'aa should be better:
                                            If game.Data.UnitObj(tempint).TempCategory = 3 Then counterrdn = counterrdn * (1 - prognosteddefpower / realdefpower) + 0.05 * counterrdn * (prognosteddefpower / realdefpower)
                                        End If
                                    End If
                                    If counterrdn > 0 Then
                                        ' stackscore sums this hex's counting units. It is the divisor for
                                        ' the battery bonus shares below.
                                        stackscore += game.Data.UnitObj(tempint).TempUnitPower
                                    End If
                                    counterstackscore += counterrdn
                                    realdefstack += realdefpower
                                Next
                                ' Units already on the target hex that hold it as their defence
                                ' area add their strength to the defence, but they are not added
                                ' to stackscore.
                                For i = 0 To game.Data.MapObj(0).HexObj(newx, newy).UnitCounter
                                    tempint = game.Data.MapObj(0).HexObj(newx, newy).UnitList(i)
                                    If game.Data.UnitObj(tempint).AIDefend = AreaMatrixNarrow(newx, newy) And game.Data.UnitObj(tempint).AIGroup <> OpGroup Then
                                        counterrdn = GetPrognosedDefendingPowerPointsOn(newx, newy, True, True, tempint, True)
                                        realdefpower = GetPrognosedDefendingPowerPointsOn(newx, newy, False, True, tempint, True)
                                        counterstackscore += counterrdn
                                        realdefstack += realdefpower
                                    End If
                                Next
                            End If

                            Dim defenseBonus As Single = 1
                            ' A zero defence is raised to 1 so that the divisions below never
                            ' divide by zero.
                            If counterstackscore = 0 Then counterstackscore = 1
                            If realdefstack > counterstackscore Then
                                defenseBonus = realdefstack / counterstackscore
                            End If
                            ' defenseBonus is the real-to-counter defence ratio, softened above 3.
                            ' A ratio of 6 becomes 2 + √4 = 4.
                            If defenseBonus > 3 Then
                                defenseBonus = 2 + Math.Sqrt(defenseBonus - 2)
                            End If
                            ' dom lies between 0 and 100. Example: attack 300 against defence 200
                            ' gives 1.5 × 20 = 30, and any ratio of 5 or more gives 100.
                            dom = Math.Min(5, total_unit_tscore / counterstackscore) * 20

                            Dim ratio As Integer
                            ' The threshold a counterattack must reach is a fraction of
                            ' ATTACK_MINIMUM_ACTUAL_ATTACK: 0.5 at bottleneck values above 20,
                            ' 0.55 above 5, 0.6 in frontline area 2, and 0.66 otherwise.
                            If BottleNeckMatrix(newx, newy) > 20 Then
                                ratio = ATTACK_MINIMUM_ACTUAL_ATTACK * 0.5
                            ElseIf BottleNeckMatrix(newx, newy) > 5 Then
                                ratio = ATTACK_MINIMUM_ACTUAL_ATTACK * 0.55
                            ElseIf FrontlineArea(newx, newy) = 2 Then
                                ratio = ATTACK_MINIMUM_ACTUAL_ATTACK * 0.6
                            Else
                                ratio = ATTACK_MINIMUM_ACTUAL_ATTACK * 0.66
                            End If
                            If dom >= ratio Then
                                'Beginning bonus:
                                blockcount = game.Data.RuleVar(30)
                                ' Each unit listed in TempUnitList is counted once more. When the
                                ' enemy stack exceeds RuleVar(30), the excess is also noted for
                                ' that unit, which later lowers the unit's reduction.
                                For i = 0 To game.EditObj.TempUnitList.counter
                                    treason = game.EditObj.TempUnitList.unr(i)
                                    If treason > -1 Then
                                        TempUnitScore(treason) += 1
                                        If minimum > blockcount Then
                                            TScoreJustThisUnitPotent(treason) += minimum - blockcount
                                        End If
                                    End If
                                Next
                                ' The hex is marked as lost in TempCounterOwner only when dom
                                ' clears a higher multiple of ratio: 1.25, 1.4, 1.55 or 1.7 for
                                ' the same cases. enemyunr here is the last unit of the enemy
                                ' loop, and that unit's regime is the one stored.
                                If BottleNeckMatrix(newx, newy) > 20 Then
                                    'should get more tough because it is "bottleneck!"
                                    If dom >= (CInt(ratio * 1.25)) Then
                                        TempCounterOwner(newx, newy) = game.Data.UnitObj(enemyunr).Regime
                                    End If
                                ElseIf BottleNeckMatrix(newx, newy) > 5 Then
                                    'should get more tough because it is "bottleneck!"
                                    If dom >= (CInt(ratio * 1.4)) Then
                                        TempCounterOwner(newx, newy) = game.Data.UnitObj(enemyunr).Regime
                                    End If
                                ElseIf FrontlineArea(newx, newy) = 2 Then
                                    If dom >= (CInt(ratio * 1.55)) Then
                                        TempCounterOwner(newx, newy) = game.Data.UnitObj(enemyunr).Regime
                                    End If
                                Else
                                    If dom >= (CInt(ratio * 1.7)) Then
                                        TempCounterOwner(newx, newy) = game.Data.UnitObj(enemyunr).Regime
                                    End If
                                End If

                                'Battery bonus
                                If stackscore > 0 Then
                                    ' Each HQ or unit of category 2, 3, 4 or 5 planned on the hex
                                    ' raises dom by its share of stackscore times 8, 4 or 12.
                                    ' Example: dom 40 with artillery holding half the stack power
                                    ' gives 40 + 80 = 120. Later units compound on the raised dom.
                                    For i = 1 To MoveMatrixCounter
                                        tempint = MoveMatrixUnit(i)
                                        If game.Data.UnitObj(tempint).TempX = newx And game.Data.UnitObj(tempint).TempY = newy Then
                                            If game.Data.UnitObj(tempint).IsHQ = True Then dom += CInt(dom * 8 * (game.Data.UnitObj(tempint).TempUnitPower / stackscore))
                                            'arty should be better for counterattacks and defense:
                                            If game.Data.UnitObj(tempint).TempCategory = 2 Then dom += CInt(dom * 4 * (game.Data.UnitObj(tempint).TempUnitPower / stackscore))
                                            If game.Data.UnitObj(tempint).TempCategory = 5 Then dom += CInt(dom * 4 * (game.Data.UnitObj(tempint).TempUnitPower / stackscore))
                                            If game.Data.UnitObj(tempint).TempCategory = 4 Then dom += CInt(dom * 4 * (game.Data.UnitObj(tempint).TempUnitPower / stackscore))
                                            'aa should be better:
                                            If game.Data.UnitObj(tempint).TempCategory = 3 Then dom += CInt(dom * 12 * (game.Data.UnitObj(tempint).TempUnitPower / stackscore))
                                        End If
                                    Next
                                End If
                                ' The order of scaling is fixed: the pass 2 halving, then
                                ' defenseBonus, then large target, then bottleneck, so each step
                                ' works on the previous result.
                                If curr = 2 Then dom = dom / 2
                                dom = dom * defenseBonus
                                tempint = GetPrognosedDefendingPowerPointsOnOnlyPower(newx, newy)
                                blockcount = 80
                                ' The large-target threshold defaults to 80 and is replaced by
                                ' RuleVar(384) when that value is positive. A defence of 120
                                ' against 80 multiplies dom by 1.5.
                                If game.Data.RuleVar(384) > 0 Then blockcount = game.Data.RuleVar(384)
                                If tempint > blockcount Then
                                    dom *= (tempint / blockcount)
                                    If makelog = True Then AddLog("Large Target Bonus. " & Str(100 * (tempint / blockcount) - 100) & "% extra pts!")
                                End If
                                ' The factor is √min(25, value/5). A value of 45 triples dom, 125
                                ' or more multiplies it by 5, and values below 5 shrink it. The
                                ' logged factor uses a different formula.
                                If BottleNeckMatrix(newx, newy) > 0 Then
                                    dom *= Math.Sqrt(Math.Min(25, BottleNeckMatrix(newx, newy) / 5))
                                    If makelog = True Then AddLog("Multiply pts by: " & (Math.Sqrt(Math.Min(100, BottleNeckMatrix(newx, newy) / 3))).ToString & " to make these more profitable to avoid .... Bottleneck Matrix Score was = " & BottleNeckMatrix(newx, newy).ToString)
                                End If
                                If makelog = True Then AddLog("EASY ROUTE Counterattack on <" & Str(newx) & "," & Str(newy) & ">.  With att = " & Str(total_unit_tscore) & " vs def = " & Str(counterstackscore) & ". Basicstack= " & minimum.ToString & "... Is " & Str(dom) & " points. ")
                                If makelog = True And game.EditObj.TempUnitList.counter > -1 Then
                                    For tempcounter = 0 To game.EditObj.TempUnitList.counter
                                        game.Data.UnitObj(game.EditObj.TempUnitList.unr(tempcounter)).DidAttack = False
                                        AddLog("-WITH " & game.Data.UnitObj(game.EditObj.TempUnitList.unr(tempcounter)).Name)
                                    Next
                                End If
                                ' Only counterattacks that pass the ratio test add to the score.
                                ' Both branches record the attempt.
                                ScoreCounter += dom
                                ' The percentage of the threshold reached. Here it is taken after
                                ' the bonuses, while the failing branch records the unscaled dom.
                                CounterAttackPossible(newx, newy) = CInt(100 * (dom / ratio))
                                MinimumAttackToPreventDefenseCounterStack(newx, newy) = curr
                            Else
                                If makelog Then
                                    AddLog("NO easy counterattack on <" & Str(newx) & "," & Str(newy) & ">.  With att = " & Str(total_unit_tscore) & " vs def = " & Str(counterstackscore) & ". Basicstack= " & minimum.ToString & ". Is " & Str(dom) & " points. (tscore=" & Str(GetTscore(newx, newy, -1, False, False)) & ")")
                                End If
                                CounterAttackPossible(newx, newy) = CInt(100 * (dom / ratio))
                                MinimumAttackToPreventDefenseCounterStack(newx, newy) = curr
                                If Not IsNothing(game.EditObj.TempUnitList) Then
                                    If makelog And game.EditObj.TempUnitList.counter > -1 Then
                                        For tempcounter = 0 To game.EditObj.TempUnitList.counter
                                            If game.EditObj.TempUnitList.unr(tempcounter) <= game.Data.UnitCounter Then
                                                game.Data.UnitObj(game.EditObj.TempUnitList.unr(tempcounter)).DidAttack = False
                                                AddLog("-WITH " & game.Data.UnitObj(game.EditObj.TempUnitList.unr(tempcounter)).Name)
                                            End If
                                        Next
                                    End If
                                End If
                            End If 'ends if dom >= ....
                        End If
                    End If
                End If
            Next
            ' Two passes run: curr is 1 and then 2.
            curr += 1
        Loop Until curr > 2

        ' AllUnitPower sums the power of every unit counted in at least one counterattack. It
        ' serves as the base of each unit's power share below.
        For i = 0 To game.Data.UnitCounter
            If TempUnitScore(i) > 0 Then AllUnitPower += game.Data.UnitObj(i).TempUnitPower
        Next
        If makelog = True Then AddLog("Counterattack score before reduction = " & Str(ScoreCounter))
        ' Only units counted more than once are penalised. ScoreCounter is updated in place, so
        ' later units are reduced from the already reduced total.
        For i = 0 To game.Data.UnitCounter
            If TempUnitScore(i) > 1 Then
                powerpart = game.Data.UnitObj(i).TempUnitPower / AllUnitPower
                stackpart = 1 / TempUnitScore(i) 'TotScore stores the amount of times a unit has been able to be counted as supporting?  Is used as power in AllUnitPower later so the less times a unit is counted the more its power will be! 
                ' greatness is 1 plus the unit's average stack excess divided by 100. Example:
                ' score 1000, power share 0.25, counted twice, average excess 50 gives 1000 × 0.25
                ' × 0.5 / 1.5 ≈ 83 deducted.
                greatness = ((TScoreJustThisUnitPotent(i) / TempUnitScore(i) + 100) / 100)
                blockcount = CInt(ScoreCounter * powerpart * stackpart / greatness)
                ' Every penalised unit deducts at least 1 point, and the total is floored at 0.
                If blockcount = 0 Then blockcount = 1
                If makelog Then AddLog("Reduction for " & game.Data.UnitObj(i).Name & " " & Str(blockcount))
                ScoreCounter -= blockcount
                If 0 > ScoreCounter Then ScoreCounter = 0
            End If
        Next
        If makelog = True Then AddLog("Counterattack score FINAL = " & Str(ScoreCounter))
        Return ScoreCounter
    End Function 'ROUTE PART GetCounterAttackScore()


End Class
