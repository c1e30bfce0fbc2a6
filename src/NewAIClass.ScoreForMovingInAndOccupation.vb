' Scores a candidate move plan for the AI's operational group (OpGroup), where each unit's X/Y is
' where it stands and TempX/TempY is where the plan sends it. GetScoreForMovingIn builds a score
' from three sources: units closing on marker hexes, garrisons kept at or sent to the HQ's defend
' and fallback area centres, and divisional bonuses. getscoreforhexoccupation_hq and
' getscoreforhexoccupation_enemydistance each take a running score and return it lowered by
' penalties, so they can be applied one after the other. getscoreforhexoccupation_setmove instead
' writes HexOccupyMatrix and TempOwner by walking each unit's path backwards through
' MoveMatrixCameFrom. All four iterate MoveMatrixUnit from index 1 to MoveMatrixCounter.
Imports System.Math
Partial Public Class NewAIClass


    ''' <summary>
    ''' Returns the summed score k_. Each tempMove entry pairs a move-matrix slot (Data1) with the
    ''' index of the marker it is assigned to (Data2). A unit scores only against the marker in the
    ''' list matching its category. Three parts are added: per-marker approach rewards,
    ''' defend/fallback garrison bonuses and a divisional stay-close bonus.
    ''' </summary>
    Public Function GetScoreForMovingIn(ByRef tempMove As SimpleList, makelog As Boolean) As Integer
        Dim k2 As Integer
        Dim k3 As Integer

        Dim HQUnit As Integer
        ' The group HQ's AIAttackStyle, AIDefend and AIFallback choose several of the multipliers
        ' and garrison targets below.
        HQUnit = GetGroupHQ(OpGroup)

        Dim TempAverageDefendingUnitPower As Integer
        ' This is the yardstick the garrison bonuses use to decide whether the group is large
        ' enough to spare a garrison.
        TempAverageDefendingUnitPower = GetAverageUnitPowerPointsAbsolute()

        Dim k As Integer
        Dim j As Integer
        Dim i As Integer
        Dim h As Integer
        Dim z As Integer
        Dim LeaveFromDefendAreaPts As Integer
        Dim RemainInDefendAreaPts As Integer
        Dim ApproachToDefendAreaPts As Integer
        Dim ApproachToDefendAreaPtsWeight As Integer
        Dim LeaveFromFallbackAreaPts As Integer
        Dim RemainInFallbackAreaPts As Integer
        Dim ApproachToFallbackAreaPts As Integer
        Dim ApproachToFallbackAreaPtsWeight As Integer
        Dim SimpleList As SimpleList
        Dim closecount As Integer
        Dim closecount_ As Integer
        Dim startcityhexdist As Integer
        Dim endcityhexdist As Integer
        Dim startcityhexdist_ As Integer
        Dim endcityhexdist_ As Integer
        Dim p As Integer
        Dim reward As Integer
        Dim TempUnit As Integer
        Dim endcityinjungledist_ As Integer
        Dim k_ As Integer
        Dim ScoredUnit As Integer

        ' Sums the absolute power of ungrouped, non-HQ units in the move matrix. It starts at 1,
        ' so it is never zero. It sizes the garrison targets and bonuses after the marker loop.
        Dim totalunitpoints As Integer = 1
        For i = 1 To MoveMatrixCounter
            TempUnit = MoveMatrixUnit(i)
            If game.Data.UnitObj(TempUnit).IsHQ = False And game.Data.UnitObj(TempUnit).TempGroup = -1 Then

                totalunitpoints += game.HandyFunctionsObj.GetPowerPtsAbsolute(TempUnit, False, True)

            End If
        Next

        ' k picks one of the four marker lists in turn. A list whose Counter is -1 is empty, and
        ' its inner loop does not run.
        For k = 0 To 3
            If k = 0 Then
                SimpleList = MarkerList
            End If
            If k = 1 Then
                SimpleList = ArtMarkerList
            End If
            If k = 2 Then
                SimpleList = AirMarkerList
            End If
            If k = 3 Then
                SimpleList = EngineerMarkerList
            End If
            For h = 0 To SimpleList.Counter
                ' These are per-marker accumulators: start and end distance sums of units that got
                ' closer, counts of all assigned units (closecount) and of improving ones
                ' (closecount_), and how many improving units started outside tArea.
                startcityhexdist_ = 0
                endcityhexdist_ = 0
                closecount = 0
                closecount_ = 0
                endcityinjungledist_ = 0
                For j = 0 To tempMove.Counter
                    TempUnit = MoveMatrixUnit(tempMove.Data1(j))
                    p = 0
                    ' List 0 takes category 1, plus category 4 when there are no engineer markers.
                    ' List 1 takes 2 and 5, list 2 takes 3, and list 3 takes 4 only when engineer
                    ' markers exist. So a category-4 unit is scored against exactly one list.
                    If k = 0 AndAlso (game.Data.UnitObj(TempUnit).TempCategory = 1 Or (EngineerMarkerList.Counter = -1 And game.Data.UnitObj(TempUnit).TempCategory = 4)) Then p = 1
                    If k = 1 AndAlso game.Data.UnitObj(TempUnit).TempCategory = 2 Then p = 1
                    If k = 1 AndAlso game.Data.UnitObj(TempUnit).TempCategory = 5 Then p = 1 'ARTILLERY HQ
                    If k = 2 AndAlso game.Data.UnitObj(TempUnit).TempCategory = 3 Then p = 1
                    If k = 3 AndAlso game.Data.UnitObj(TempUnit).TempCategory = 4 And EngineerMarkerList.Counter > -1 Then p = 1
                    ' A TempStrategic unit whose destination hex lacks a road is not counted
                    ' against any marker.
                    If game.Data.UnitObj(TempUnit).TempStrategic = True And game.HandyFunctionsObj.HasHexRoad(game.Data.UnitObj(TempUnit).TempX, game.Data.UnitObj(TempUnit).TempY, 0) = False Then p = 0
                    ' Only units assigned to this marker and not TempAttacked are measured.
                    ' closecount counts them all, but only units whose destination is strictly
                    ' nearer the marker than their start feed the distance sums and ScoredUnit.
                    If p = 1 AndAlso tempMove.Data2(j) = h AndAlso Not game.Data.UnitObj(TempUnit).TempAttacked Then
                        startcityhexdist = game.HandyFunctionsObj.Distance(game.Data.UnitObj(TempUnit).X, game.Data.UnitObj(TempUnit).Y, 0, SimpleList.Data1(h), SimpleList.Data2(h), 0, 9999)
                        endcityhexdist = game.HandyFunctionsObj.Distance(game.Data.UnitObj(TempUnit).TempX, game.Data.UnitObj(TempUnit).TempY, 0, SimpleList.Data1(h), SimpleList.Data2(h), 0, 9999)
                        closecount += 1
                        If startcityhexdist > endcityhexdist Then
                            startcityhexdist_ += startcityhexdist
                            endcityhexdist_ += endcityhexdist
                            ScoredUnit = TempUnit
                            closecount_ += 1
                            ' Counts improving units whose start hex has tArea of 0 or less, but
                            ' only when the marker value Data5 is positive.
                            If tArea(game.Data.UnitObj(TempUnit).X, game.Data.UnitObj(TempUnit).Y) <= 0 AndAlso SimpleList.Data5(h) > 0 Then
                                endcityinjungledist_ += 1
                            End If
                        End If
                    End If
                Next
                TempUnit = ScoredUnit
                ' The reward grows with the square root of marker value times ROLEARMOUR and with
                ' the fourth root of closecount. Example: if Data5*ROLEARMOUR is 100 and 4 units
                ' are assigned, reward = CInt(Sqrt(100*2)) = 14. A Data5 of 0 gives 0, and a
                ' negative one is forced to 0.
                If SimpleList.Data5(h) > -1 Then
                    reward = CInt(Sqrt(SimpleList.Data5(h) * ROLEARMOUR * Sqrt(closecount)))
                Else
                    reward = 0
                End If
                ' This is a soft cap above 100: a raw 164 becomes 100 + Sqrt(64)*3 = 124.
                If reward > 100 Then reward = 100 + CInt(Sqrt(reward - 100) * 3)
                ' Multiplies by 10 times the share of improving units that started outside tArea:
                ' 1 of 2 gives 5, and 2 of 2 gives 10. closecount_ is at least 1 whenever this
                ' runs, because endcityinjungledist_ only counts improving units.
                If endcityinjungledist_ > 0 Then reward = reward * CInt(10 * endcityinjungledist_ / closecount_)

                ' The start sum is 0 only when no assigned unit got closer, since each counted
                ' start distance exceeds its end distance. When any unit did get closer, the start
                ' sum is strictly larger than the end sum, so the ElseIf is then always taken.
                If startcityhexdist_ = 0 Then
                    reward = 0
                ElseIf startcityhexdist_ > endcityhexdist_ Then
                    If reward > 0 Then
                        ' Scales by the fraction of total distance closed: a start sum of 10 and
                        ' an end sum of 4 keep 60% of the reward. A positive reward never rounds
                        ' down to 0 here.
                        reward = CInt(reward * (1 - endcityhexdist_ / startcityhexdist_))
                        If reward = 0 Then reward = 1
                    End If
                    ' The AllOut style (AIAttackStyle 3) takes the square root first and then
                    ' applies frontline, defend-area and regime adjustments. Other styles take the
                    ' root further down and get none of these.
                    If game.Data.UnitObj(HQUnit).AIAttackStyle = 3 Then 'ALLOUT
                        reward = CInt(Sqrt(reward))
                        ' This block and the ones that follow inside the ElseIf read TempUnit,
                        ' which at this point holds the last unit assigned to marker h that
                        ' ended closer than it started.
                        If game.Data.UnitObj(TempUnit).TempCategory <> 3 Then
                            ' When both start and destination are on the frontline, the reward
                            ' drops to an eighth, after a further squeeze if the marker hex is
                            ' allied or own. Example: 16 becomes CInt(Sqrt(16*3)) = 7, then
                            ' CInt(7/8) = 1.
                            If Me.FrontlineArea(game.Data.UnitObj(TempUnit).TempX, game.Data.UnitObj(TempUnit).TempY) = 1 And Me.FrontlineArea(game.Data.UnitObj(TempUnit).X, game.Data.UnitObj(TempUnit).Y) = 1 Then
                                If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.Turn, game.Data.MapObj(0).HexObj(SimpleList.Data1(h), SimpleList.Data2(h)).Regime, False) Then
                                    reward = CInt(Sqrt(reward * Min(3, reward)))
                                End If
                                reward = CInt(reward / 8)
                            ElseIf Me.FrontlineArea(game.Data.UnitObj(TempUnit).X, game.Data.UnitObj(TempUnit).Y) = 0 Then
                                reward = reward * Min(8, Me.DistFromFrontline(game.Data.UnitObj(TempUnit).X, game.Data.UnitObj(TempUnit).Y))
                            End If


                            ' Applies when the marker is in the HQ's defend area and the unit
                            ' starts outside it. The inner test repeats the outer one, so both
                            ' multipliers apply and the reward grows sixfold.
                            If Me.AreaMatrixNarrow(SimpleList.Data1(h), SimpleList.Data2(h)) = game.Data.UnitObj(HQUnit).AIDefend AndAlso Me.AreaMatrixNarrow(game.Data.UnitObj(TempUnit).X, game.Data.UnitObj(TempUnit).Y) <> game.Data.UnitObj(HQUnit).AIDefend Then
                                reward = reward * 2
                                If Me.AreaMatrixNarrow(game.Data.UnitObj(TempUnit).X, game.Data.UnitObj(TempUnit).Y) <> game.Data.UnitObj(HQUnit).AIDefend Then reward = reward * 3
                            End If
                        End If

                        ' Halved when GetRegime gives the same regime for the destination hex and
                        ' the start hex.
                        If Me.GetRegime(game.Data.MapObj(0).HexObj(game.Data.UnitObj(TempUnit).TempX, game.Data.UnitObj(TempUnit).TempY).Regime) = Me.GetRegime(game.Data.MapObj(0).HexObj(game.Data.UnitObj(TempUnit).X, game.Data.UnitObj(TempUnit).Y).Regime) Then
                            reward = CInt(reward / 2)
                        End If
                    End If
                    ' Non-AllOut styles take their single square root here, and a reward of 0 is
                    ' left alone.
                    If game.Data.UnitObj(HQUnit).AIAttackStyle <> 3 AndAlso reward > 0 Then
                        reward = CInt(Sqrt(reward))
                    End If

                    ' Multiplies by the number of improving units, so several units converging on
                    ' one marker earn more than one unit does.
                    If closecount_ > 1 Then
                        reward = reward * closecount_
                    End If

                    ' Starting in a hex whose tArea is below 1 and heading to a marker in the
                    ' defend or fallback area multiplies the reward by ROLEARMOUR.
                    If tArea(game.Data.UnitObj(TempUnit).X, game.Data.UnitObj(TempUnit).Y) < 1 _
                    AndAlso (Me.AreaMatrixNarrow(SimpleList.Data1(h), SimpleList.Data2(h)) = game.Data.UnitObj(HQUnit).AIDefend _
                    OrElse Me.AreaMatrixNarrow(SimpleList.Data1(h), SimpleList.Data2(h)) = game.Data.UnitObj(HQUnit).AIFallback) Then
                        reward *= ROLEARMOUR
                    End If

                    ' Starting in the fallback area and heading to a marker in the defend area
                    ' multiplies the reward by 5.
                    If Me.AreaMatrixNarrow(game.Data.UnitObj(TempUnit).X, game.Data.UnitObj(TempUnit).Y) = game.Data.UnitObj(HQUnit).AIFallback _
                    AndAlso Me.AreaMatrixNarrow(SimpleList.Data1(h), SimpleList.Data2(h)) = game.Data.UnitObj(HQUnit).AIDefend Then
                        reward *= 5
                    End If
                    If makelog = True Then
                        Me.AddLog("Normal Marker #" & Str(h) & ", startsit=" & Str(startcityhexdist_) & "hex , enddist=" & Str(endcityhexdist_) & "hex, closecount=" & Str(closecount_) & " MOVING IN SCORE =" & Str(reward))
                    End If
                End If
                ' Markers with no improving unit add 0, because reward was zeroed above.
                k_ += reward
            Next
        Next

        ' This is the garrison pass. It considers only ungrouped, non-HQ category-1 units whose
        ' GetHexSpeedofUnit is 6 or less. Units starting on an area centre are split into leaving
        ' and staying. Units whose FinalX/FinalY is the centre count as approaching, whether or
        ' not they are already there.
        For j = 1 To MoveMatrixCounter
            TempUnit = MoveMatrixUnit(j)
            If game.Data.UnitObj(TempUnit).TempCategory = 1 And
                Not game.Data.UnitObj(TempUnit).IsHQ And game.Data.UnitObj(TempUnit).TempGroup = -1 AndAlso
                    Me.GetHexSpeedofUnit(TempUnit, True) <= 6 Then
                If game.Data.UnitObj(HQUnit).AIDefend > -1 Then
                    If game.Data.UnitObj(TempUnit).X = Me.AreaCenter(game.Data.UnitObj(HQUnit).AIDefend).x And game.Data.UnitObj(TempUnit).Y = Me.AreaCenter(game.Data.UnitObj(HQUnit).AIDefend).y Then
                        If Not (game.Data.UnitObj(TempUnit).TempX = Me.AreaCenter(game.Data.UnitObj(HQUnit).AIDefend).x And game.Data.UnitObj(TempUnit).TempY = Me.AreaCenter(game.Data.UnitObj(HQUnit).AIDefend).y) Then
                            LeaveFromDefendAreaPts += game.HandyFunctionsObj.GetPowerPtsAbsolute(TempUnit, False, True)
                            If makelog = True Then Me.AddLog("DEFEND GARRISON: Unit Left = " & game.Data.UnitObj(TempUnit).Name.ToString)
                        End If
                        If game.Data.UnitObj(TempUnit).TempX = Me.AreaCenter(game.Data.UnitObj(HQUnit).AIDefend).x And game.Data.UnitObj(TempUnit).TempY = Me.AreaCenter(game.Data.UnitObj(HQUnit).AIDefend).y Then
                            RemainInDefendAreaPts += game.HandyFunctionsObj.GetPowerPtsAbsolute(TempUnit, False, True)
                            If makelog = True Then Me.AddLog("DEFEND GARRISON: Unit Stayed = " & game.Data.UnitObj(TempUnit).Name.ToString)
                        End If
                    End If

                    If game.Data.UnitObj(TempUnit).FinalX = Me.AreaCenter(game.Data.UnitObj(HQUnit).AIDefend).x And game.Data.UnitObj(TempUnit).FinalY = Me.AreaCenter(game.Data.UnitObj(HQUnit).AIDefend).y Then
                        endcityhexdist = game.HandyFunctionsObj.Distance(game.Data.UnitObj(TempUnit).TempX, game.Data.UnitObj(TempUnit).TempY, 0, game.Data.UnitObj(TempUnit).FinalX, game.Data.UnitObj(TempUnit).FinalY, 0, 9999)
                        ' The approach weight divides power by a third of the remaining hex
                        ' distance, floored at 1. Example: 7 hexes gives CInt(2.33) = 2, so half
                        ' the power counts; 1 hex gives 0, raised to 1, so full power counts. The
                        ' summed weight never exceeds the summed points.
                        endcityhexdist = CInt(endcityhexdist / 3)
                        If endcityhexdist <= 0 Then endcityhexdist = 1
                        ApproachToDefendAreaPts += game.HandyFunctionsObj.GetPowerPtsAbsolute(TempUnit, False, True)
                        ApproachToDefendAreaPtsWeight += CInt(game.HandyFunctionsObj.GetPowerPtsAbsolute(TempUnit, False, True) / endcityhexdist)
                        If makelog = True Then Me.AddLog("DEFEND GARRISON: Unit Approaches / Is present = " & game.Data.UnitObj(TempUnit).Name.ToString)
                    End If
                End If

                If game.Data.UnitObj(HQUnit).AIFallback > -1 Then
                    If game.Data.UnitObj(TempUnit).X = Me.AreaCenter(game.Data.UnitObj(HQUnit).AIFallback).x And game.Data.UnitObj(TempUnit).Y = Me.AreaCenter(game.Data.UnitObj(HQUnit).AIFallback).y Then
                        If Not (game.Data.UnitObj(TempUnit).TempX = Me.AreaCenter(game.Data.UnitObj(HQUnit).AIFallback).x And game.Data.UnitObj(TempUnit).TempY = Me.AreaCenter(game.Data.UnitObj(HQUnit).AIFallback).y) Then
                            LeaveFromFallbackAreaPts += game.HandyFunctionsObj.GetPowerPtsAbsolute(TempUnit, False, True)
                            If makelog = True Then Me.AddLog("FALLBACK GARRISON: Unit Left = " & game.Data.UnitObj(TempUnit).Name.ToString)
                        End If
                        If game.Data.UnitObj(TempUnit).TempX = Me.AreaCenter(game.Data.UnitObj(HQUnit).AIFallback).x And game.Data.UnitObj(TempUnit).TempY = Me.AreaCenter(game.Data.UnitObj(HQUnit).AIFallback).y Then
                            RemainInFallbackAreaPts += game.HandyFunctionsObj.GetPowerPtsAbsolute(TempUnit, False, True)
                            If makelog = True Then Me.AddLog("FALLBACK GARRISON: Unit Stayed = " & game.Data.UnitObj(TempUnit).Name.ToString)
                        End If
                    End If

                    If game.Data.UnitObj(TempUnit).FinalX = Me.AreaCenter(game.Data.UnitObj(HQUnit).AIFallback).x And game.Data.UnitObj(TempUnit).FinalY = Me.AreaCenter(game.Data.UnitObj(HQUnit).AIFallback).y Then
                        endcityhexdist = game.HandyFunctionsObj.Distance(game.Data.UnitObj(TempUnit).TempX, game.Data.UnitObj(TempUnit).TempY, 0, game.Data.UnitObj(TempUnit).FinalX, game.Data.UnitObj(TempUnit).FinalY, 0, 9999)
                        ' Uses the same one-third distance weighting as the defend centre.
                        endcityhexdist = CInt(endcityhexdist / 3)
                        If endcityhexdist <= 0 Then endcityhexdist = 1
                        ApproachToFallbackAreaPts += game.HandyFunctionsObj.GetPowerPtsAbsolute(TempUnit, False, True)
                        ApproachToFallbackAreaPtsWeight += CInt(game.HandyFunctionsObj.GetPowerPtsAbsolute(TempUnit, False, True) / endcityhexdist)
                        If makelog = True Then Me.AddLog("FALLBACK GARRISON: Unit Approaches / Is present = " & game.Data.UnitObj(TempUnit).Name.ToString)
                    End If
                End If


            End If
        Next

        ' The defend target k2 is 15% of total unit points, capped at 1.5 times the average
        ' defending unit power. If k2 falls below that average, no bonus or log is produced.
        ' Leaving points are capped at k2 and reduced by points that stay, so a unit that stays
        ' covers for one that leaves.
        If game.Data.UnitObj(HQUnit).AIDefend > -1 Then
            k2 = CInt(totalunitpoints * 0.15)
            If k2 > TempAverageDefendingUnitPower * 1.5 Then k2 = CInt(TempAverageDefendingUnitPower * 1.5)
            If k2 >= TempAverageDefendingUnitPower Then
                If k2 < LeaveFromDefendAreaPts Then
                    LeaveFromDefendAreaPts = k2
                End If
                If RemainInDefendAreaPts > 0 Then
                    LeaveFromDefendAreaPts -= RemainInDefendAreaPts
                    If LeaveFromDefendAreaPts < 0 Then LeaveFromDefendAreaPts = 0
                End If
                ' The net approach k3, capped at k2, earns up to 40% of total points, scaled by
                ' how much of the target is met and by the distance weight. Example: total 1000
                ' and average 100 give k2 = 150; with 200 approaching (weight 100) and none
                ' leaving, k3 = 150 and z = CInt(0.4*1000*1*0.5) = 200.
                k3 = ApproachToDefendAreaPts - LeaveFromDefendAreaPts
                If k3 > 0 Then
                    If k3 > k2 Then k3 = k2
                    z = CInt(0.4 * totalunitpoints * (k3 / k2) * (ApproachToDefendAreaPtsWeight / ApproachToDefendAreaPts))
                    k_ += z
                End If
                If makelog = True Then
                    Me.AddLog("DEFEND GARRISON. pts leaving=" & Trim(Str(LeaveFromDefendAreaPts)) & ", pts targetting " & Trim(Str(ApproachToDefendAreaPts)) & ", pts being there " & Trim(Str(RemainInDefendAreaPts)) & "... SCORE BONUS =" & Str(z))
                End If
            End If
        End If

        If game.Data.UnitObj(HQUnit).AIFallback > -1 Then
            ' The fallback garrison follows the same steps with a 7.5% target capped at one
            ' average unit. It applies only when 7.5% of total points reaches that average, and
            ' its bonus is at most 20% of total points.
            k2 = CInt(totalunitpoints * 0.075)
            If k2 > TempAverageDefendingUnitPower * 1 Then k2 = TempAverageDefendingUnitPower * 1
            If k2 >= TempAverageDefendingUnitPower Then
                If k2 < LeaveFromFallbackAreaPts Then
                    LeaveFromFallbackAreaPts = k2
                End If
                If RemainInFallbackAreaPts > 0 Then
                    LeaveFromFallbackAreaPts -= RemainInFallbackAreaPts
                    If LeaveFromFallbackAreaPts < 0 Then LeaveFromFallbackAreaPts = 0
                End If
                k3 = ApproachToFallbackAreaPts - LeaveFromFallbackAreaPts
                If k3 > 0 Then
                    If k3 > k2 Then k3 = k2
                    z = CInt(0.2 * totalunitpoints * (k3 / k2) * (ApproachToFallbackAreaPtsWeight / ApproachToFallbackAreaPts))
                    k_ += z
                End If
                If makelog = True Then
                    Me.AddLog("FALLBACK GARRISON. pts leaving=" & Trim(Str(LeaveFromFallbackAreaPts)) & ", pts targetting " & Trim(Str(ApproachToFallbackAreaPts)) & ", pts being there " & Trim(Str(RemainInFallbackAreaPts)) & "... SCORE BONUS =" & Str(z))
                End If
            End If
        End If

        If makelog = True Then
            Me.AddLog("DIVISIONAL STAY-CLOSE BONUS REWARD")
        End If
        ' Every move-matrix unit, HQs included, with a positive GetDivBonusPrognosis adds
        ' prognosis/10 of its power. A prognosis of 3 on 200 power adds 60.
        For j = 1 To MoveMatrixCounter
            TempUnit = MoveMatrixUnit(j)
            k2 = game.HandyFunctionsObj.GetDivBonusPrognosis(TempUnit)
            If k2 > 0 Then
                k2 = CInt(k2 / 10 * game.HandyFunctionsObj.GetPowerPtsAbsolute(TempUnit, False, True))
                If makelog = True Then
                    Me.AddLog(game.Data.UnitObj(TempUnit).Name & " gets +" & k2.ToString & " DIV BONUS")
                End If
                k_ += k2
            End If
        Next


        Return k_
    End Function

    ''' <summary>
    ''' Lowers the incoming score pts and returns it. First there is one penalty per group HQ in the
    ''' move matrix, for the supply, road and advance-axis values at its destination. Then two
    ''' penalties reflect how well units attached to the group HQ are covered by HQ power. RuleVar
    ''' 365 and 366, when positive, rescale these as percentages.
    ''' </summary>
    Public Function getscoreforhexoccupation_hq(pts As Integer, makelog As Boolean) As Integer
        Dim HQUnit As Integer

        HQUnit = GetGroupHQ(OpGroup)


        Dim i As Integer
        Dim i4 As Integer
        Dim i5x As Integer
        Dim hqpowtotal As Integer
        Dim hqcount As Integer
        Dim hqpow As Integer
        Dim hqpowfromgrouppow As Integer
        Dim hqpowfromgrouppowtotal As Integer
        Dim pts2 As Integer
        Dim k As Integer
        Dim TempUnit As Integer
        Dim i7 As Integer
        Dim i3y As Integer
        Dim i3x As Integer

        ' i3x/i3y hold the start hex and i4/i5x the destination; only the destination is read
        ' below.
        For i = 1 To 0 + MoveMatrixCounter
            k = i
            If k > -1 Then
                TempUnit = MoveMatrixUnit(k)
                i3x = game.Data.UnitObj(TempUnit).X
                i3y = game.Data.UnitObj(TempUnit).Y

                i4 = game.Data.UnitObj(TempUnit).TempX
                i5x = game.Data.UnitObj(TempUnit).TempY

                If game.Data.UnitObj(TempUnit).IsHQ = True And game.Data.UnitObj(TempUnit).AIGroup > -1 Then
                    pts2 = 0

                    ' If SupplyMatrixReal is at or below RuleVar 51, the penalty is half that
                    ' value. Each of RuleVar 51, 52 and 53 it exceeds adds 200, 500 or 1250, so a
                    ' value above all three costs 1950.
                    If Me.SupplyMatrixReal(i4, i5x) <= game.Data.RuleVar(51) Then pts2 += CInt(Me.SupplyMatrixReal(i4, i5x) / 2)
                    If Me.SupplyMatrixReal(i4, i5x) > game.Data.RuleVar(51) Then pts2 += 200
                    If Me.SupplyMatrixReal(i4, i5x) > game.Data.RuleVar(52) Then pts2 += 500
                    If Me.SupplyMatrixReal(i4, i5x) > game.Data.RuleVar(53) Then pts2 += 1250

                    ' No road at the destination costs 1000. A negative advance-axis value costs
                    ' 50, and a positive one costs 50 per unit of value.
                    If game.HandyFunctionsObj.HasHexRoad(i4, i5x, 0) = False Then pts2 += 1000
                    If Me.AdvanceAxisMatrix(i4, i5x) < 0 Then pts2 += 50
                    If Me.AdvanceAxisMatrix(i4, i5x) > 0 Then pts2 += 50 * Me.AdvanceAxisMatrix(i4, i5x)
                    If game.Data.RuleVar(365) > 0 Then pts2 = CInt(pts2 * game.Data.RuleVar(365) / 100)
                    pts -= pts2
                    If makelog = True Then Me.AddLog(" After supply+advance penalties = " & Str(pts))
                End If
            End If
        Next
        hqpowtotal = 0
        hqcount = 0
        ' Scans every unit whose HQ field is this HQ, skipping category 3. hqpow is the HQ power
        ' the unit gets now. hqpowfromgrouppow is what it would get from the group HQ; below 1 it
        ' becomes minus ROLEARMOUR times the distance to that HQ, so distant uncovered units pull
        ' the average below 0.
        For TempUnit = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(TempUnit).HQ = HQUnit Then
                If game.Data.UnitObj(TempUnit).TempCategory <> 3 Then
                    hqcount += 1
                    hqpow = game.HandyFunctionsObj.Gethqpow(TempUnit, True)
                    hqpowtotal += hqpow
                    If HQUnit > -1 Then
                        hqpowfromgrouppow = game.HandyFunctionsObj.Gethqpowifhqis(TempUnit, HQUnit, True)
                        If hqpowfromgrouppow < 1 Then hqpowfromgrouppow = 0 - ROLEARMOUR * game.HandyFunctionsObj.Distance(game.Data.UnitObj(TempUnit).X, game.Data.UnitObj(TempUnit).Y, 0, game.Data.UnitObj(HQUnit).X, game.Data.UnitObj(HQUnit).Y, 0, 9999)
                        hqpowfromgrouppowtotal += hqpowfromgrouppow
                    End If
                End If
            End If
        Next


        pts2 = 0

        i7 = game.HandyFunctionsObj.GetGroupPowerPoints(HQUnit)
        TempAverageHQPower = 0

        ' The first penalty is group power i7 times the shortfall of average hqpow below 100.
        ' Example: i7 1000 and average 60 give 1000 - 600 = 400. With no attached units, pts2 and
        ' the field TempAverageHQPower stay 0.
        If hqcount > 0 Then
            TempAverageHQPower = CInt(hqpowtotal / hqcount)
            hqpowtotal = CInt(hqpowtotal / hqcount)
            If hqpowtotal < 100 Then
                pts2 = i7 - CInt(i7 * (hqpowtotal / 100))
            Else
                pts2 = 0
            End If
        End If

        If game.Data.RuleVar(366) > 0 Then pts2 = CInt(pts2 * game.Data.RuleVar(366) / 100)
        pts -= pts2
        If makelog = True Then Me.AddLog(Str(pts) & " penalty points due to REAL HQ (" & Str(hqpowtotal) & " average hqpow)")

        ' The second penalty uses half the group power against the average group-HQ power. A
        ' negative average pushes it above half: i7 500 and average -30 give 500 + 150 = 650. An
        ' average of 0 to 99 scales like the first penalty, and 100 or more gives 0.
        If HQUnit > -1 And hqcount > 0 Then
            i7 = CInt(i7 / 2)

            hqpowfromgrouppowtotal = CInt(hqpowfromgrouppowtotal / hqcount)

            If hqpowfromgrouppowtotal < 0 Then
                pts2 = CInt(i7 + i7 * (Abs(hqpowfromgrouppowtotal) / 100))
            ElseIf hqpowfromgrouppowtotal < 100 Then
                pts2 = i7 - CInt(i7 * (hqpowfromgrouppowtotal / 100))
            Else
                pts2 = 0
            End If

            If game.Data.RuleVar(366) > 0 Then pts2 = CInt(pts2 * game.Data.RuleVar(366) / 100)
            pts -= pts2
            If makelog = True Then Me.AddLog(Str(pts) & " penalty points due to OPTIMAL OWN GROUP HQ (" & Str(hqpowfromgrouppowtotal) & " average hqpow)")
        End If


        Return pts
    End Function


    ''' <summary>
    ''' For each non-air unit, it starts at the destination and steps back along MoveMatrixCameFrom
    ''' toward the start. It stops on reaching the start hex or when the trail leaves the map, so
    ''' the start hex itself is never processed. The first walk finds a blocking hex, and the second
    ''' walk does the marking.
    ''' </summary>
    Public Sub getscoreforhexoccupation_setmove()
        Dim i As Integer
        Dim i6 As Integer
        Dim k As Integer
        Dim i7 As Integer
        Dim i7x As Integer
        Dim point2 As Coordinate
        Dim gridref As sCoordinate
        Dim xy2 As Coordinate
        Dim pointmax5 As Coordinate
        Dim point81 As Coordinate
        Dim TempUnit As Integer
        Dim TempX As Integer
        Dim TempY As Integer
        Dim FinalX As Integer
        Dim FinalY As Integer

        For i = 1 To 0 + MoveMatrixCounter
            k = i
            If k > -1 Then
                TempUnit = MoveMatrixUnit(k)
                TempX = game.Data.UnitObj(TempUnit).X
                TempY = game.Data.UnitObj(TempUnit).Y
                FinalX = game.Data.UnitObj(TempUnit).TempX
                FinalY = game.Data.UnitObj(TempUnit).TempY
                ' A destination of -1 falls back to the current position. If that is also -1, the
                ' program shows a message box and stops via End.
                If FinalX = -1 Then
                    FinalX = game.Data.UnitObj(TempUnit).X
                    FinalY = game.Data.UnitObj(TempUnit).Y
                    If FinalX = -1 Then
                        MsgBox("-1 in getscorehexoccup_setmove")
                        End
                    End If
                End If
                If game.Data.UnitObj(TempUnit).TempCategory <> 3 Then
                    point2.onmap = False
                    Do
                        xy2 = Nothing
                        ' point2 is cleared once before the walk, so after this loop it holds the
                        ' last non-own-regime hex holding units that was examined, the one
                        ' nearest the start.
                        If (Me.GetRegime(game.Data.MapObj(0).HexObj(FinalX, FinalY).Regime) <> Me.GetGameDataTurn) Then
                            If game.Data.MapObj(0).HexObj(FinalX, FinalY).UnitCounter > -1 Then
                                point2.x = FinalX
                                point2.y = FinalY
                                point2.onmap = True
                            End If
                        End If

                        gridref = Me.MoveMatrixCameFrom(k, FinalX, FinalY)
                        xy2.x = gridref.x
                        xy2.y = gridref.y
                        xy2.onmap = gridref.onmap
                        FinalX = xy2.x
                        FinalY = xy2.y
                    Loop Until xy2.onmap = False Or Me.MoveMatrixCameFrom(k, FinalX, FinalY).onmap = False Or (TempX = FinalX And TempY = FinalY)

                    FinalX = game.Data.UnitObj(TempUnit).TempX
                    FinalY = game.Data.UnitObj(TempUnit).TempY
                    If FinalX = -1 Then
                        FinalX = game.Data.UnitObj(TempUnit).X
                        FinalY = game.Data.UnitObj(TempUnit).Y
                        If FinalX = -1 Then
                            MsgBox("-1 in getscorehexoccup_setmove 2")
                            End
                        End If
                    End If
                    ' While no blocking hex is pending, each path hex not of the own regime gets
                    ' HexOccupyMatrix incremented and TempOwner set to the side to move. Each path
                    ' hex's six neighbours are also checked for marking. Marks are increments, so
                    ' overlapping paths count several times.
                    Do
                        If point2.onmap = False Then

                            If (Me.GetRegime(game.Data.MapObj(0).HexObj(FinalX, FinalY).Regime) <> Me.GetGameDataTurn) Then

                                Me.HexOccupyMatrix(FinalX, FinalY) += 1
                                Me.TempOwner(FinalX, FinalY) = Me.GetGameDataTurn()

                            End If

                            For i7 = 1 To 6
                                i6 = i7


                                pointmax5 = game.HandyFunctionsObj.HexNeighbour(FinalX, FinalY, 0, i6)
                                If pointmax5.onmap = True Then

                                    If (Me.GetRegime(game.Data.MapObj(0).HexObj(pointmax5.x, pointmax5.y).Regime) <> Me.GetGameDataTurn) Then
                                        ' i7x sums defending power on the neighbour and on its own
                                        ' non-own-regime neighbours. The neighbour is marked only
                                        ' when that sum is 0 and it has no Location (-1 or below).
                                        i7x = Me.GetCurrentDefendingPowerPointsOn(pointmax5.x, pointmax5.y, False, False, False)
                                        For i6 = 1 To 6
                                            point81 = game.HandyFunctionsObj.HexNeighbour(pointmax5.x, pointmax5.y, 0, i6)
                                            If point81.onmap = True Then

                                                If (Me.GetRegime(game.Data.MapObj(0).HexObj(point81.x, point81.y).Regime) <> Me.GetGameDataTurn) Then
                                                    i7x += Me.GetCurrentDefendingPowerPointsOn(point81.x, point81.y, False, False, False)
                                                End If
                                            End If
                                        Next
                                        If i7x = 0 And game.Data.MapObj(0).HexObj(pointmax5.x, pointmax5.y).Location <= -1 Then

                                            Me.HexOccupyMatrix(pointmax5.x, pointmax5.y) += 1
                                            Me.TempOwner(pointmax5.x, pointmax5.y) = Me.GetGameDataTurn()

                                        End If
                                    End If
                                End If
                            Next
                        Else
                            ' Reaching the blocking hex clears point2 without marking it. Marking
                            ' then resumes on the next hex toward the start, so hexes between the
                            ' destination and the blocking hex are skipped.
                            If FinalX = point2.x And FinalY = point2.y Then
                                point2.onmap = False
                            End If
                        End If

                        gridref = Me.MoveMatrixCameFrom(k, FinalX, FinalY)
                        xy2.x = gridref.x
                        xy2.y = gridref.y
                        xy2.onmap = gridref.onmap
                        FinalX = xy2.x
                        FinalY = xy2.y
                    Loop Until xy2.onmap = False Or Me.MoveMatrixCameFrom(k, FinalX, FinalY).onmap = False Or (TempX = FinalX And TempY = FinalY)
                End If
            End If
        Next


    End Sub


    ''' <summary>
    ''' Lowers pts for HQ and air (category 3) units that end near enemy forces or in a port, and
    ''' returns it. The radius j is ROLEARMOUR when the unit's group has GroupType above 5.
    ''' Otherwise it is 6 for air and 4 for HQs, overridable by a positive RuleVar 361 or 362;
    ''' ungrouped units use the HQ radius.
    ''' </summary>
    Public Function getscoreforhexoccupation_enemydistance(pts As Integer, makelog As Boolean) As Integer
        Dim avgpow As Integer
        avgpow = Me.GetAverageEnemyUnitPowerPointsAbsolute()


        Dim i As Integer
        Dim i5 As Integer
        Dim j As Integer
        Dim dist As Integer
        Dim k As Integer
        Dim dangerunit As Integer
        Dim TempUnit As Integer
        Dim i3 As Integer
        Dim i7x As Integer
        Dim mindist As Integer
        Dim i5x As Integer


        For i = 1 To 0 + MoveMatrixCounter
            i5 = i
            TempUnit = MoveMatrixUnit(i5)
            If game.Data.UnitObj(TempUnit).IsHQ = True Or game.Data.UnitObj(TempUnit).TempCategory = 3 Then
                mindist = 0
                dist = 0
                k = 0
                If game.Data.UnitObj(TempUnit).AIGroup > -1 Then
                    If Me.GroupType(game.Data.UnitObj(TempUnit).AIGroup) > 5 Then
                        j = ROLEARMOUR
                    Else
                        If game.Data.UnitObj(TempUnit).TempCategory = 3 Then
                            j = 6
                            If game.Data.RuleVar(361) > 0 Then j = CInt(game.Data.RuleVar(361))
                        Else
                            j = 4
                            If game.Data.RuleVar(362) > 0 Then j = CInt(game.Data.RuleVar(362))
                        End If
                    End If
                Else
                    j = 4
                    If game.Data.RuleVar(362) > 0 Then j = CInt(game.Data.RuleVar(362))
                End If
                mindist = 99
                ' Scans a square box of half-width j around the destination, clipped to the map
                ' with MapWidth and MapHeight inclusive. mindist starts at 99, and box corners
                ' beyond hex distance j are filtered by the later mindist <= j test.
                For i3 = game.Data.UnitObj(TempUnit).TempX - j To game.Data.UnitObj(TempUnit).TempX + j
                    For i7x = game.Data.UnitObj(TempUnit).TempY - j To game.Data.UnitObj(TempUnit).TempY + j
                        If i3 > -1 And i7x > -1 And i3 <= game.Data.MapObj(0).MapWidth And i7x <= game.Data.MapObj(0).MapHeight Then
                            If (Me.GetRegime(game.Data.MapObj(0).HexObj(i3, i7x).Regime) <> Me.GetGameDataTurn) Then
                                If game.Data.MapObj(0).HexObj(i3, i7x).UnitCounter > -1 Then
                                    k = 0
                                    For dangerunit = 0 To game.Data.MapObj(0).HexObj(i3, i7x).UnitCounter
                                        ' A hex counts (k = 1) when one of its units is stronger
                                        ' than a tenth of the average enemy unit power and has
                                        ' SupplyConsume above STRATEGY_MINIMUMEPATURN. For a
                                        ' scored unit with group type above 5, any weaker unit
                                        ' also counts. The scan stops at the first hit.
                                        If Me.GetUnitPower(game.Data.MapObj(0).HexObj(i3, i7x).UnitList(dangerunit), False, -1, -1, -1, -1, False, 5.0F, False, False, False) > avgpow / 10 Then
                                            If game.Data.UnitObj(game.Data.MapObj(0).HexObj(i3, i7x).UnitList(dangerunit)).SupplyConsume > STRATEGY_MINIMUMEPATURN Then
                                                k = 1
                                                Exit For
                                            Else
                                                k = 0
                                            End If
                                        Else
                                            If game.Data.UnitObj(TempUnit).AIGroup > -1 AndAlso Me.GroupType(game.Data.UnitObj(TempUnit).AIGroup) > 5 Then
                                                k = 1
                                                Exit For
                                            End If
                                        End If
                                    Next
                                    If k = 1 Then
                                        dist = game.HandyFunctionsObj.Distance(game.Data.UnitObj(TempUnit).TempX, game.Data.UnitObj(TempUnit).TempY, 0, i3, i7x, 0, 9999)
                                        If dist < mindist Then mindist = dist
                                    End If
                                End If
                            End If
                        End If
                    Next
                Next
                ' The penalty is (j + 1 - mindist) times a rate. The rate is 600 for group type
                ' above 5, doubled when the destination is outside the unit's own defend and
                ' fallback areas; otherwise it is 400, tripled in that case. A positive
                ' RuleVar(363) replaces the rate. Example: j 4, mindist 2 and rate 1200 give 3600.
                If mindist <= j And game.Data.UnitObj(TempUnit).AIGroup > -1 Then

                    If Me.GroupType(game.Data.UnitObj(TempUnit).AIGroup) > 5 Then
                        i5x = 600
                        If Not (Me.AreaMatrixNarrow(game.Data.UnitObj(TempUnit).TempX, game.Data.UnitObj(TempUnit).TempY) = game.Data.UnitObj(TempUnit).AIDefend) And Not (Me.AreaMatrixNarrow(game.Data.UnitObj(TempUnit).TempX, game.Data.UnitObj(TempUnit).TempY) = game.Data.UnitObj(TempUnit).AIFallback) Then i5x *= 2
                        If game.Data.RuleVar(363) > 0 Then i5x = CInt(game.Data.RuleVar(363))
                        If mindist <= j Then
                            pts -= (j + 1 - mindist) * i5x
                            If makelog = True Then Me.AddLog("HQ Distance to Enemy penalty. dist= " & Str(mindist) & " , penalty = " & Str((j + 1 - mindist) * i5x))
                        End If
                    Else
                        i5x = 400
                        If Not (Me.AreaMatrixNarrow(game.Data.UnitObj(TempUnit).TempX, game.Data.UnitObj(TempUnit).TempY) = game.Data.UnitObj(TempUnit).AIDefend) And Not (Me.AreaMatrixNarrow(game.Data.UnitObj(TempUnit).TempX, game.Data.UnitObj(TempUnit).TempY) = game.Data.UnitObj(TempUnit).AIFallback) Then i5x *= 3
                        If game.Data.RuleVar(363) > 0 Then i5x = CInt(game.Data.RuleVar(363))
                        If mindist <= j Then
                            pts -= (j + 1 - mindist) * i5x
                            If makelog = True Then Me.AddLog("HQ/Air Distance to Enemy penalty. dist= " & Str(mindist) & " , penalty = " & Str((j + 1 - mindist) * i5x))
                        End If
                    End If
                End If

                ' A port destination costs 100, or RuleVar(364) when positive, whatever the group
                ' or enemy distance.
                If game.HandyFunctionsObj.IsHexPort(game.Data.UnitObj(TempUnit).TempX, game.Data.UnitObj(TempUnit).TempY, 0) = True Then
                    If makelog = True Then Me.AddLog("HQ or Air unit in port hex. ")
                    i5x = 100
                    If game.Data.RuleVar(364) > 0 Then i5x = CInt(game.Data.RuleVar(364))
                    pts -= i5x
                End If
            End If
        Next
        Return pts
    End Function

End Class
