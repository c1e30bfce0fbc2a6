' Scores a candidate plan (Straty) by simulating several rounds of corps and enemy movement,
' supply and attacks over map areas, and holds helpers used around that scoring. GetStrategyScore
' resets the shared Str*, Area* and Corps* arrays and seeds them from the current map and from the
' plan's entries. Each round it calls the GetStrategyScore_* steps in a fixed order and adds the
' round scores into one integer. After the rounds it scales the total by a consistency ratio,
' subtracts the two closeness penalties, and adds encirclement, same-start and total-strength
' terms. The breadth-first step counters and the weighted entrenchment averages stand on their
' own, except that GetAreaNarrowBorderSteps works in the non-local stemp buffer.
Partial Public Class NewAIClass






    ''' <summary>
    ''' Higher returns mean a better plan; a Nothing plan returns -99999. Straty is read through
    ''' FindNr and the Data1 of the found entry, with keys k (an area per group), k+99000 (stance)
    ''' and k+199000 (air support target). The start arrays it copies from (CorpsStartLoc,
    ''' CorpsStrength, AreaStrength, StartEnemySupplyGone, StartFriendlySupply) must already be
    ''' filled.
    ''' </summary>
    Public Function GetStrategyScore(ByRef Straty As SimpleList, ByVal makelog As Boolean, ByVal Progress As Single) As Integer

        'progress goes from 0 to 1

        'per round
        ' 1) init variables
        ' 2) puts some troops in place
        ' 3) gets targets from previous field then moves enemy close to it
        ' 4) set up attacks in the AI field
        ' 5) process attacks
        ' 6) same for VP 
        ' 7) get strategy score for round for attacks and for VP

        '1) Set the variables 

        Dim i, j, h, n, x, y, z, a, b, c, d, e, f, g, R, k, m, o, p As Integer
        Dim MaxRounds As Integer
        Dim Count As Integer

        Dim bt, ut As Boolean
        Dim AreaEnemyTemp() As Integer = New Integer(AreaCount) {}
        Dim AreaStartEnemyTemp() As Integer = New Integer(AreaCount) {}
        Dim EnemyPower As Integer
        Dim TempNr As Integer

        If makelog Then
            i = i
        End If

        '1 *******************************************************
        'Set Variables
        ReDim EnemySupplyGone(AreaCount)
        ' EnemySupplyGone is rebuilt from its start copy, so each call simulates from the same
        ' initial state.
        For i = 0 To AreaCount
            EnemySupplyGone(i) = StartEnemySupplyGone(i)
        Next i

        ' Arrays are reallocated only when shorter than AreaCount+1; otherwise they are zeroed in
        ' place, so repeated calls reuse memory but still start from zero.
        If StrCurSides.GetUpperBound(0) < AreaCount Then
            ReDim StrCurSides(AreaCount)
            ReDim StrCounterAttack(AreaCount, AreaCount)
            ReDim StrLandEnemySupply(AreaCount)
            ReDim StrOrigAreaOwner(AreaCount)
            ReDim StrAreaEntrench(AreaCount)
            ReDim StrAreaNegPow(AreaCount)
        Else
            For i = 0 To AreaCount
                StrCurSides(i) = 0
                For k = 0 To AreaCount
                    StrCounterAttack(i, k) = 0
                Next k
                StrLandEnemySupply(i) = 0
                StrOrigAreaOwner(i) = 0
                StrAreaEntrench(i) = 0
                StrAreaNegPow(i) = 0
            Next i
        End If
        StrTempCorpsCounter = 0


        ' If either array is too short, the whole area set is reallocated; in the reuse branch
        ' AreaOwner, FriendlySupply and EnemySupply are not touched here.
        If FriendlySupply.GetUpperBound(0) < AreaCount Or AreaCounterPower.GetUpperBound(0) < AreaCount Then
            ReDim AreaOwner(AreaCount)
            ReDim AreaCounterPower(AreaCount)
            ReDim AreaCounterDirections(AreaCount, 9)
            ReDim AreaCounterRegime(AreaCount, 9)
            ReDim AreaCounterStep(AreaCount)
            ReDim AreaEnemy(AreaCount)
            ReDim FriendlySupply(AreaCount)
            ReDim EnemySupply(AreaCount)
            ReDim AreaStartEnemy(AreaCount)
        Else
            For i = 0 To AreaCount
                AreaCounterPower(i) = 0
                For k = 0 To 9
                    AreaCounterDirections(i, k) = 0
                    AreaCounterRegime(i, k) = 0
                Next k
                AreaCounterStep(i) = 0
                AreaEnemy(i) = 0
                AreaStartEnemy(i) = 0
            Next i
        End If


        ' Corps arrays are indexed by group number, which is the same k used to build the Straty
        ' keys.
        If CorpsTempAirStrength.GetUpperBound(0) < GroupCounter Or CorpsTopRatio.GetUpperBound(0) < GroupCounter Or CorpsLoc.GetUpperBound(0) < GroupCounter Or CorpsTarget.GetUpperBound(0) < GroupCounter Or CorpsAirEffect.GetUpperBound(0) < GroupCounter Then
            ReDim CorpsAirEffect(GroupCounter)
            ReDim CorpsEntrench(GroupCounter)
            ReDim CorpsLoc(GroupCounter)
            ReDim CorpsTarget(GroupCounter)
            ReDim CorpsMove(GroupCounter)
            ReDim CorpsMoveProgress(GroupCounter)
            ReDim CorpsStance(GroupCounter)
            ReDim CorpsTempStrength(GroupCounter)
            ReDim corpsstartStrength(GroupCounter)
            ReDim CorpsTempAirStrength(GroupCounter)
            ReDim CorpsFirstAreaBattle(GroupCounter)
            ReDim CorpsTopRatio(GroupCounter)
        Else
            For i = 0 To GroupCounter
                CorpsAirEffect(i) = 0
                CorpsTarget(i) = 0
                CorpsMoveProgress(i) = 0
                CorpsTempAirStrength(i) = 0
                CorpsFirstAreaBattle(i) = 0
                CorpsTopRatio(i) = 0
            Next i
        End If


        ' This is checked on its own because CorpsStance is not part of the condition above, so
        ' that block may skip reallocation while CorpsStance alone is too short.
        If CorpsStance.GetUpperBound(0) < GroupCounter Then
            ReDim CorpsStance(GroupCounter)
        End If
        ' Preserve keeps the existing air strengths, which this method reads but never sets.
        If CorpsAirStrength.GetUpperBound(0) < GroupCounter Then
            ReDim Preserve CorpsAirStrength(GroupCounter)
        End If

        ' The null check comes after the resets, so even a Nothing plan leaves the shared arrays
        ' sized and cleared.
        If IsNothing(Straty) Then
            Return -99999
        End If


        ' The first of several area groups gets 4 rounds, a single group gets 10, and any other
        ' case gets 7.
        If AreaGroupRound = 1 And AreaGroupCount > 1 Then
            MaxRounds = 4
        ElseIf AreaGroupCount <= 1 Then
            MaxRounds = 10
        ElseIf AreaGroupCount <= 3 Then
            MaxRounds = 7
        Else
            MaxRounds = 7
        End If
        ' A high production bonus forces Progress to 1: at 100 or more once Progress is past 0.4,
        ' and always at 250 or more.
        If game.Data.RegimeObj(GetGameDataTurn).ProdBonus >= 100 And Progress > 0.4 Then Progress = 1
        If game.Data.RegimeObj(GetGameDataTurn).ProdBonus >= 250 Then Progress = 1


        ' Area state is read from the hex at each area's centre, for areas 1..AreaCount only;
        ' index 0 is not set here.
        For k = 1 To AreaCount  'now always use real combat power for targeting
            AreaOwner(k) = game.Data.MapObj(0).HexObj(AreaCenter(k).x, AreaCenter(k).y).Regime
            StrOrigAreaOwner(k) = AreaOwner(k)
            AreaEnemy(k) = AreaStrength(k)
            AreaStartEnemy(k) = AreaStrength(k)
            StrAreaEntrench(k) = AverageAreaEntrench(k)
        Next k

        ' Every corps starts at its start location with CorpsMove 1, air effect 100 and category-1
        ' entrenchment. Its stance comes from key k+99000, or is 2 when the plan has no such
        ' entry.
        For k = 0 To GroupCounter
            CorpsLoc(k) = CorpsStartLoc(k)
            CorpsMove(k) = 1
            CorpsMoveProgress(k) = 0
            CorpsAirEffect(k) = 100
            CorpsEntrench(k) = GetAverageCorpsEntrench(k, 1)
            TempNr = Straty.FindNr((k + 99000), -1, -1, -1, -1, -1)
            If TempNr > -1 Then
                CorpsStance(k) = Straty.Data1(TempNr)
            Else
                CorpsStance(k) = 2
            End If
            CorpsTempStrength(k) = CorpsStrength(k)
            corpsstartStrength(k) = CorpsStrength(k)
        Next k


        'temp air strength is 
        'cause most misuse
        For k = 0 To GroupCounter
            ' Key k+199000 names a corps whose air effect corps k supports. Support drops by 5 per
            ' hex between the two corps' areas, so distance 4 gives 80 and distance 20 or more
            ' gives 0.
            x = Straty.FindNr((k + 199000), -1, -1, -1, -1, -1)
            If x > -1 Then
                If Straty.Data1(x) > -1 Then
                    z = game.HandyFunctionsObj.Distance(AreaCenter(CorpsLoc(k)).x, AreaCenter(CorpsLoc(k)).y, 0, AreaCenter(CorpsLoc(Straty.Data1(x))).x, AreaCenter(CorpsLoc(Straty.Data1(x))).y, 0, 9999)
                    z = 100 - z * 5
                    If 0 > z Then z = 0
                    If CorpsAirStrength(k) > 0 Then
                        ' This keeps a strength-weighted running average. The first supporter sets
                        ' the effect to its own z, because the stored strength is still 0. After
                        ' that, effect 80 at strength 10 plus z 40 at strength 30 gives
                        ' (800+1200)/40 = 50.
                        CorpsAirEffect(Straty.Data1(x)) = CInt(((CorpsAirEffect(Straty.Data1(x)) * CorpsTempAirStrength(Straty.Data1(x))) + (z * CorpsAirStrength(k))) / (CorpsTempAirStrength(Straty.Data1(x)) + CorpsAirStrength(k)))
                        CorpsTempAirStrength(Straty.Data1(x)) += CorpsAirStrength(k)
                    End If
                End If
            End If
        Next k

        ' j collects the score of every round and then all the final adjustments.
        j = 0
        If makelog Then AddLog("STRATEGY SCORE")
        If makelog Then AddLog("Is attacker = " & Str(Attacker))
        ' These counters are reset here and read after the rounds to build FactorCons.
        StrConsistSame = 0
        StrConsistDifferent = 0

        If makelog Then

            i = 0
            If makelog Then AddLog("INITIAL SETUP****" & Str(i) & "****")
            m = 0
            For k = 1 To AreaCount
                If makelog And AreaEnemy(k) > 0 Then
                    AddLog(GetAreaName(k, True) & ", Owner = " & Str(AreaOwner(k)) & ", AreaEnemy = " & Str(AreaEnemy(k)) & ", AreaSupply = " & Str(EnemySupply(k)))
                    m += AreaEnemy(k)
                End If
            Next k
            If makelog Then AddLog("TOTAL AreaEnemy = " + Str(m))
            If makelog Then AddLog("***")
        End If

        ' **Do Rounds

        For i = 1 To MaxRounds
            If makelog Then AddLog("ROUND " & Str(i))
            '2) Get/set variables

            GetStrategyScore_CorpsTarget(Straty, i, makelog)
            ' Within a round the steps run in a fixed order: targets, friendly supply, enemy
            ' supply, placement, enemy movement, attacks, then VP scoring.
            GetStrategyScore_FriendlySupply(False, i)


            ' 3) Move enemy and troops 
            If game.Data.RegimeObj(GetGameDataTurn).ProdBonus < 100 Then
                ' Below production bonus 100, enemy supply is recomputed only in round 1, every
                ' third round, or when defending. Enemy movement runs in rounds 1 and 2, every
                ' third round, on a meeting, or when defending. At 100 or more, every step runs
                ' each round.
                If i = 1 Or i Mod 3 = 0 Or Attacker = False Then GetStrategyScore_EnemySupply()
                GetStrategyScore_TroopsPlace(i, makelog)
                If i <= 2 Or i Mod 3 = 0 Or Meeting = True Or Attacker = False Then GetStrategyScore_MoveEnemy(i, makelog)
            Else
                GetStrategyScore_EnemySupply()
                GetStrategyScore_TroopsPlace(i, makelog)
                GetStrategyScore_MoveEnemy(i, makelog)
            End If

            '4) Do Attacks in the AI field

            If makelog Then
                If makelog Then AddLog("****" & Str(i) & "****")
                m = 0
                For k = 1 To AreaCount
                    If makelog And AreaEnemy(k) > 0 Then
                        AddLog(GetAreaName(k, True) & ", Owner = " & Str(AreaOwner(k)) & ", AreaEnemy = " & Str(AreaEnemy(k)) & ", AreaSupply = " & Str(EnemySupply(k)))
                        m += AreaEnemy(k)
                    End If
                Next k
                If makelog Then AddLog("TOTAL AreaEnemy = " + Str(m))
                If makelog Then AddLog("***")


                m = 0
                For p = 0 To GroupCounter
                    If makelog And CorpsTempStrength(p) > 0 Then AddLog(GroupName(p) & ", TempStr = " & Str(CorpsTempStrength(p)) & ", Str = " & Str(CorpsStrength(p)) & ", Area = " & GetAreaName(CorpsLoc(p), True) & ", Target = " & GetAreaName(CorpsTarget(p), True) & " Stance = " & Str(CorpsStance(p)) & ", Supply=" & Str(FriendlySupply(CorpsLoc(p))))
                    m += CorpsTempStrength(p)
                Next p
                If makelog Then AddLog("TOTAL TempStr = " & Str(m))
            End If

            ' Attacks are resolved after all of this round's movement.
            GetStrategyScore_Attacks(Straty, i, makelog)


            ' 5) Do we take VP's ***********************

            m = GetStrategyScoreForVP(makelog, i)
            If makelog Then AddLog(Str(i) & ") SCORE FOR VP= " + Str(m))


            'Now multiple score for attacks and for vp by first round

            If Attacker = True Then
                ' For an attacker, early VP gains weigh more: round 1 ×5, round 2 ×3, round 3 ×2,
                ' later rounds ×1.
                If i = 1 Then m *= 5
                If i = 2 Then m *= 3
                If i = 3 Then m *= 2
                If i = 4 Then m *= 1
                If i = 5 Then m *= 1
                If i = 6 Then m *= 1
            End If


            If makelog Then AddLog(Str(i) & ") SCORE AFTER ADJUSTMENT ROUND NR = " & Str(m))
            ' Half of the score is scaled by the enemy-left factor: m=100 with factor 0.4 gives
            ' 50+20 = 70.
            If Attacker = True Then m = CInt(m * 0.5 + m * 0.5 * GetStrategyScoreForEnemyLeft())
            If makelog And Attacker = True Then AddLog(Str(i) & ") SCORE AFTER ADJUSTMENT ENEMY RATIO (" & Str(GetStrategyScoreForEnemyLeft()) & ") = " & Str(m))

            ' A tenth of the score follows the kill ratio; negative scores use its reciprocal, so
            ' a high ratio shrinks the loss. Scores of -1000 or below pass through unchanged.
            ' Example: m=200 with ratio 1.5 gives 180+30 = 210.
            If m > 0 Then
                m = CInt(m * 0.9 + m * 0.1 * (GetStrategyScoreForKillRatio()))
            ElseIf m > -1000 Then
                m = CInt(m * 0.9 + m * 0.1 * (1 / GetStrategyScoreForKillRatio()))
            End If
            If makelog Then AddLog(Str(i) & ") SCORE AFTER ADJUSTMENT 0.1 (" & Str(GetStrategyScoreForKillRatio()) & ") KILL RATIO = " & Str(m))
            ' The kill-ratio score is added here, and for an attacker the unused-corps version
            ' below is added as well, so an attacker's round score counts twice.
            j += m

            If Attacker = True Then
                If m > 0 Then
                    ' 80% of the score follows the unused-corps factor, using its reciprocal when
                    ' m is not positive: m=100 with factor 0.5 gives 20+40 = 60.
                    m = CInt(m * 0.2 + m * 0.8 * (GetStrategyScoreForUnusedCorps(makelog)))
                Else
                    m = CInt(m * 0.2 + m * 0.8 * (1 / GetStrategyScoreForUnusedCorps(makelog)))
                End If
                If makelog Then AddLog(Str(i) & ") SCORE AFTER ADJUSTMENT (" & Str(GetStrategyScoreForUnusedCorps(False)) & ") UNUSED RATIO = " & Str(m))
                j += m
            End If


            ' PowerAbove bonus: take the strength of corps standing in the listed area beyond
            ' Data1, multiply by Data2, and divide by 1+(MaxRounds-i), so later rounds count most.
            ' Excess 20, Data2 3, round 5 of 7 gives 60/3 = 20.
            For k = 0 To TempPowerAbove.Counter
                TempNr = 0
                For h = 0 To GroupCounter
                    If CorpsLoc(h) = TempPowerAbove.Id(k) Then
                        TempNr += CorpsTempStrength(h)
                    End If
                Next h
                If TempNr > TempPowerAbove.Data1(k) Then
                    TempNr -= TempPowerAbove.Data1(k)
                    TempNr *= TempPowerAbove.Data2(k)
                    TempNr = CInt(TempNr / (1 + (MaxRounds - i)))
                    j += TempNr
                    If makelog Then AddLog(Str(TempNr) & " points for PowerAbove Points in area " & GetAreaName(TempPowerAbove.Id(k), True))
                End If
            Next k


            '7) Eind score **********************************************************

            If makelog Then AddLog("***=> END OF ROUND SCORE = " & Str(j))
        Next i


        ' *********************************************************************************
        ' TAKE DIFFERENCE AND BASE FINAL SCORE ON DIFFERENCE BETWEEN SAME + DIFFERENT SCORE

        Dim FactorCons As Single
        FactorCons = 0
        ' Consistency applies only after the game's first round and when either count is non-zero.
        ' A positive total shrinks with low consistency (j=1000, F=0.6 gives 800). A negative
        ' total grows (j=-1000, F=0.5 gives -500-1000 = -1500). F=0 on a non-positive total just
        ' halves it.
        If StrConsistSame + StrConsistDifferent > 0 And game.Data.Round > 1 Then
            FactorCons = StrConsistSame / (StrConsistSame + StrConsistDifferent)
            If makelog Then AddLog("CONSISTENCY MODIFIER (FOR 1/2 OF SCORE) = " & Str(FactorCons))
            If j > 0 Then
                j = CInt(j * 0.5 + j * 0.5 * FactorCons)
            ElseIf FactorCons = 0 Then
                j = CInt(j * 0.5)
            Else
                j = CInt(j * 0.5 + j * 0.5 * (1 / FactorCons))
            End If
        End If
        '*********************************************************************

        ' ************************************************************************
        ' ADJUSTMENTS TO SORT ATTACK DROUPS TOWARDS SIDES 


        '1 add closeness to enemy front same regime
        j -= ClosenessToFrontScore(makelog)
        ' Both closeness totals are subtracted, and r grows with step distance, so groups left far
        ' from enemy VP areas lower the score.
        If makelog Then AddLog("***=> SCORE AFTER ADDING CLOSENESS TO PROGNOSED ENEMY POSITION = " & Str(j))

        '1 add closeness to enemy same regime (only 1/2 of effect)
        j -= ClosenessToCurrentFrontScore(makelog)
        If makelog Then AddLog("***=> SCORE AFTER ADDING CLOSENESS TO CURRENT ENEMY POSITION= " & Str(j))


        'add extra points for critical points in area supported only
        For k = 0 To GroupCounter
            ' A group that started in an area without friendly supply and ends in an area where
            ' FriendlySupply is 1 adds its remaining simulated strength.
            If StartFriendlySupply(CorpsStartLoc(k)) = 0 Then
                If FriendlySupply(CorpsLoc(k)) = 1 Then
                    TempNr = CorpsTempStrength(k)
                    j += TempNr
                    If makelog Then AddLog(Str(TempNr) & " points for surving power points from encirclement ")
                End If
            End If
        Next k

        'same regime musn't get past this group
        'but only once an area is captured

        For k = 0 To GroupCounter
            ' Penalty for groups of type 5 or lower that share a start area but go to different
            ' targets. When k's target area Data1 is positive and another such group m is closer
            ' to it, k pays sqrt(min start strength × distance gap / 500). Example: min strength
            ' 200, gap 250 gives sqrt(100) = 10.
            n = Straty.FindNr(k, -1, -1, -1, -1, -1)
            If n > -1 And GroupType(k) <= 5 Then
                If Straty.Data1(n) > 0 Then

                    For m = 0 To GroupCounter
                        If CorpsStartLoc(m) = CorpsStartLoc(k) Then
                            o = Straty.FindNr(m, -1, -1, -1, -1, -1)

                            If o > -1 And GroupType(m) <= 5 Then
                                ' m equal to k never passes this test, because its Data1 is the
                                ' same.
                                If Straty.Data1(o) <> Straty.Data1(n) Then
                                    If HisAreaDistance(k, Straty.Data1(n)) > HisAreaDistance(m, Straty.Data1(n)) Then   'soonest there 
                                        p = CInt((Math.Min(corpsstartStrength(m), corpsstartStrength(k))) * ((HisAreaDistance(k, Straty.Data1(n)) - HisAreaDistance(m, Straty.Data1(n))) / 500))
                                        p = CInt(Math.Sqrt(p))
                                        j -= p
                                        If makelog Then AddLog(Str(p) & " points for having group " & GroupName(k) & " moving while " & GroupName(m) & " would have been quicker. = " & Str(p) & " penalty.")
                                    End If
                                End If
                            End If
                        End If
                    Next m

                End If
            End If
        Next k

        If makelog Then AddLog("***=> FINAL SCORE AFTER ALL ROUNDS = " & Str(j))
        m = 0
        ' The square root of the total surviving simulated strength is added, so 400 adds 20.
        For k = 0 To GroupCounter
            m += CorpsTempStrength(k)
        Next k
        j += CInt(Math.Sqrt(m))

        If makelog Then AddLog("***=> FINAL SCORE AFTER SQRT(TOTALTROOPS) added = " & Str(j))

        Return (j)

    End Function

    ''' <summary>
    ''' Sums a distance penalty over groups of type 5 or lower that stand in the current area group
    ''' and lost no strength in the simulation. Hostile areas are found from the simulated
    ''' AreaOwner, and only those carrying AI VP or map VP count.
    ''' </summary>
    Public Function ClosenessToFrontScore(ByVal makelog As Boolean) As Integer
        Dim k, h, y, Best, Count, r, CorpAreaCounter As Integer


        For k = 0 To GroupCounter
            y = 999999
            r = 0
            Count = 0
            CorpAreaCounter = 0

            If GroupType(k) <= 5 And CorpsLoc(k) > 0 Then
                If AreaGroup(CorpsLoc(k)) = CurrentAreaGroup Then
                    If CorpsStrength(k) <= CorpsTempStrength(k) Then
                        For h = 1 To AreaCount

                            If game.HandyFunctionsObj.IsHostileNotSelf(game.Data.Turn, AreaOwner(h)) = True AndAlso (game.Data.RegimeObj(game.Data.Turn).AIVP(0).Value(AreaCenter(h).x, AreaCenter(h).y) > 0 Or game.Data.MapObj(0).HexObj(AreaCenter(h).x, AreaCenter(h).y).VP > 0) Then
                                ' The nearest qualifying area by AreaSteps sets r, ignoring
                                ' distance 0: 1 step gives 0, each further step adds 2, and 8 or
                                ' more gives 14.
                                Count = AreaSteps(h, CorpsLoc(k))
                                If AreaSteps(h, CorpsLoc(k)) <= 1 Then
                                    r = 0
                                ElseIf AreaSteps(h, CorpsLoc(k)) <= 2 Then
                                    r = 2
                                ElseIf AreaSteps(h, CorpsLoc(k)) <= 3 Then
                                    r = 4
                                ElseIf AreaSteps(h, CorpsLoc(k)) <= 4 Then
                                    r = 6
                                ElseIf AreaSteps(h, CorpsLoc(k)) <= 5 Then
                                    r = 8
                                ElseIf AreaSteps(h, CorpsLoc(k)) <= 6 Then
                                    r = 10
                                ElseIf AreaSteps(h, CorpsLoc(k)) <= 7 Then
                                    r = 12
                                Else
                                    r = 14
                                End If
                                If Count > 0 And Count < y Then
                                    y = Count
                                    CorpAreaCounter = r

                                End If
                            End If
                        Next
                    End If
                    ' y stays at 999999 when no area qualified or the group lost strength, so
                    ' nothing is added. Otherwise r is scaled by the rounded fourth root of start
                    ' strength: 3 steps (r=4) at strength 81 gives 4×3 = 12.
                    If y <= 99999 Then
                        If makelog Then AddLog(Str(CorpAreaCounter) & " point multiplier for " & GroupName(k) & ". Closest enemy dist =" & Str(y))
                        CorpAreaCounter = CInt(Math.Sqrt(Math.Sqrt(corpsstartStrength(k)))) * CorpAreaCounter

                        Best += CorpAreaCounter
                        If makelog Then AddLog("Removes -" & Str(CorpAreaCounter))
                    End If
                End If
            End If

        Next k
        Return Best
    End Function

    ''' <summary>
    ''' Works like ClosenessToFrontScore, but judges hostility from the hex's present owner instead
    ''' of the simulated AreaOwner, and halves each group's amount.
    ''' </summary>
    Public Function ClosenessToCurrentFrontScore(ByVal makelog As Boolean) As Integer
        Dim k, h, y, Best, Count, r, CorpAreaCounter As Integer


        For k = 0 To GroupCounter
            y = 999999
            r = 0
            Count = 0
            CorpAreaCounter = 0

            If GroupType(k) <= 5 And CorpsLoc(k) > 0 Then
                If AreaGroup(CorpsLoc(k)) = CurrentAreaGroup Then
                    If CorpsStrength(k) <= CorpsTempStrength(k) Then
                        For h = 1 To AreaCount

                            If game.HandyFunctionsObj.IsHostileNotSelf(game.Data.Turn, game.Data.MapObj(0).HexObj(AreaCenter(h).x, AreaCenter(h).y).Regime) = True AndAlso (game.Data.RegimeObj(game.Data.Turn).AIVP(0).Value(AreaCenter(h).x, AreaCenter(h).y) > 0 Or game.Data.MapObj(0).HexObj(AreaCenter(h).x, AreaCenter(h).y).VP > 0) Then
                                Count = AreaSteps(h, CorpsLoc(k))
                                If AreaSteps(h, CorpsLoc(k)) <= 1 Then
                                    r = 0
                                ElseIf AreaSteps(h, CorpsLoc(k)) <= 2 Then
                                    r = 2
                                ElseIf AreaSteps(h, CorpsLoc(k)) <= 3 Then
                                    r = 4
                                ElseIf AreaSteps(h, CorpsLoc(k)) <= 4 Then
                                    r = 6
                                ElseIf AreaSteps(h, CorpsLoc(k)) <= 5 Then
                                    r = 8
                                ElseIf AreaSteps(h, CorpsLoc(k)) <= 6 Then
                                    r = 10
                                ElseIf AreaSteps(h, CorpsLoc(k)) <= 7 Then
                                    r = 12
                                Else
                                    r = 14
                                End If
                                If Count > 0 And Count < y Then
                                    y = Count
                                    CorpAreaCounter = r

                                End If
                            End If
                        Next
                    End If
                    If y <= 99999 Then
                        If makelog Then AddLog(Str(CorpAreaCounter) & " point multiplier for " & GroupName(k) & ". Closest CURRENT FRONT enemy dist =" & Str(y))
                        CorpAreaCounter = CInt(Math.Sqrt(Math.Sqrt(corpsstartStrength(k)))) * CorpAreaCounter


                        ' CInt rounds half to even, so 9/2 gives 4 and 15/2 gives 8.
                        CorpAreaCounter = CInt(CorpAreaCounter / 2) 'only give half the points 
                        Best += CorpAreaCounter
                        If makelog Then AddLog("Removes -" & Str(CorpAreaCounter))
                    End If
                End If
            End If

        Next k

        Return Best
    End Function

    ''' <summary>
    ''' Breadth-first count of supply-border hops from area from to area too. stemp holds level+1
    ''' for each area, with 0 meaning unvisited, and the start is level 1, so a direct neighbour
    ''' returns 1. Returns 9999 when too cannot be reached within maxstep hops, or when too equals
    ''' from, since the start is already marked and is never found again.
    ''' </summary>
    Public Function GetAreaBorderSteps(ByVal from As Integer, ByVal too As Integer, ByVal maxstep As Integer) As Integer
        'not used to know how quickly troops can travel to it. this is moving very chaotic all over the place.
        Dim m, j, k, doorgaan As Integer

        Dim stemp() As Integer = New Integer(AreaCount) {}
        stemp(from) = 1

        doorgaan = 1
        k = 0
        Do While doorgaan = 1
            doorgaan = 0
            k += 1
            ' maxstep 0 returns 9999 at once, while a target exactly maxstep hops away is still
            ' found.
            If k > maxstep Then
                Return 9999
            End If
            For m = 1 To AreaCount
                If stemp(m) = k Then
                    For j = 1 To AreaSupplyBorderCount(m)
                        Dim n As Integer = AreaSupplyBorder(m, j)
                        If stemp(n) = 0 Then
                            stemp(n) = k + 1

                            If too = n Then
                                Return k
                            End If
                            doorgaan = 1
                        End If
                    Next j
                End If
            Next m
        Loop

        Return 9999
    End Function

    ''' <summary>
    ''' Same breadth-first search, but over AreaNarrowBorder, where a value from 1 to 98 between two
    ''' distinct areas counts as a link. stemp is not local here: it is cleared for 0..AreaCount
    ''' first, so it must hold at least that many entries. Each level scans every pair of areas.
    ''' </summary>
    Public Function GetAreaNarrowBorderSteps(ByVal from As Integer, ByVal too As Integer, ByVal maxstep As Integer) As Integer
        'in this case moving is orderly and not quick for movement towards an area. so an array between connected areas needs to be deteremined.
        Dim k, j, i, n, doorgaan As Integer

        For j = 0 To AreaCount
            stemp(j) = 0
        Next j

        stemp(from) = 1
        doorgaan = 1
        k = 0
        Do While doorgaan = 1
            doorgaan = 0
            k += 1
            If k > maxstep Then
                Return 9999
            End If
            For j = 1 To AreaCount
                If stemp(j) = k Then
                    For i = 1 To AreaCount
                        If AreaNarrowBorder(j, i) > 0 And AreaNarrowBorder(j, i) < 99 And j <> i Then
                            If stemp(i) = 0 Then
                                stemp(i) = k + 1

                                If too = i Then
                                    Return k
                                End If

                                doorgaan = 1
                            End If
                        End If
                    Next i
                End If
            Next j
        Loop

        Return 9999
    End Function

    ''' <summary>
    ''' Averages one AI group's entrenchment over the subformations of its units with PreDef -1 and
    ''' X &gt; -1, weighted by PowerPts × Qty. CatOnly -1 accepts every TempCategory, and a zero
    ''' total weight returns 0. Example: weights 10 and 30 at entrench 50 and 100 give 3500/40 =
    ''' 87.5, rounded to 88.
    ''' </summary>
    Public Function GetAverageCorpsEntrench(ByVal grp As Integer, Optional ByVal CatOnly As Integer = -1) As Integer
        Dim k, total, c, t, i, tot, h As Integer

        total = 0
        tot = 0
        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).PreDef = -1 Then
                If game.Data.UnitObj(i).AIGroup = grp And game.Data.UnitObj(i).X > -1 And (game.Data.UnitObj(i).TempCategory = CatOnly Or CatOnly = -1) Then
                    For c = 0 To game.Data.UnitObj(i).SFCount
                        h = game.Data.UnitObj(i).SFList(c)
                        t = (game.Data.SFTypeObj(game.Data.SFObj(h).Type).PowerPts) * game.Data.SFObj(h).Qty
                        total += t * game.Data.SFObj(h).CurrentEntrench
                        tot += t

                    Next c
                End If
            End If
        Next i
        If tot = 0 Then Return 0
        Return CInt(total / tot)
    End Function

    ''' <summary>
    ''' Uses the same weighted average, but over units whose regime differs from the side whose turn
    ''' it is and whose narrow area matrix cell equals Area.
    ''' </summary>
    Public Function GetAverageAreaEntrench(ByVal Area As Integer, Optional ByVal CatOnly As Integer = -1) As Integer
        Dim k, total, c, t, i, tot, h As Integer

        total = 0
        tot = 0
        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).PreDef = -1 Then
                If Not (GetRegime(game.Data.UnitObj(i).Regime) = GetGameDataTurn()) And game.Data.UnitObj(i).X > -1 Then
                    If AreaMatrixNarrow(game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y) = Area Then
                        If (game.Data.UnitObj(i).TempCategory = CatOnly Or CatOnly = -1) Then
                            For c = 0 To game.Data.UnitObj(i).SFCount
                                h = game.Data.UnitObj(i).SFList(c)
                                t = (game.Data.SFTypeObj(game.Data.SFObj(h).Type).PowerPts) * game.Data.SFObj(h).Qty
                                total += t * game.Data.SFObj(h).CurrentEntrench
                                tot += t
                            Next c
                        End If
                    End If
                End If
            End If
        Next i
        If tot = 0 Then Return 0
        Return CInt(total / tot)
    End Function

End Class
