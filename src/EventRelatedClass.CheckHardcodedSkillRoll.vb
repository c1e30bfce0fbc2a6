' Computes a leader's skill-check total for one skill, drawing on string-list tables for skills,
' stats, feats and regime data. A top-level call recurses with IterationCall set to get the raw
' skill score for the leader and, if one is assigned, the advisor. It keeps the higher score, then
' adds a d100 roll adjusted by relation, or a fixed average, or a flat 100 for AI leaders. It also
' credits experience and usage counts and builds an explanation in
' game.EditObj.se1_skillRollTempText. When se1_skillRollTempTextGroupInUse is set, that
' explanation is appended to se1_skillRollTempTextGroup, which accumulates across several calls.
Option Strict Off
Option Explicit On


Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Returns the raw skill score when IterationCall is True, and the rolled total, at least 1,
    ''' otherwise. With justGetSkillLevel it returns only the stored skill level. Recursive calls
    ''' pass the caller's xpAwardGiven as parentXpGainSetting, while their own xpAwardGiven is
    ''' False. This lets the inner call spend one-shot feats without crediting experience twice.
    ''' </summary>
    Function CheckHardcoded_SkillRoll(ByVal charId As Integer, ByVal skillId As Integer, Optional ByVal unused_logAttempt As Boolean = False, Optional ByVal unused_logChance As Integer = 0, Optional ByVal xpAwardGiven As Boolean = False, Optional ByVal IterationCall As Boolean = False, Optional ByVal IgnoreAdvisor As Boolean = False, Optional ByVal fixedAverageRolls As Boolean = False, Optional ByVal justGetSkillLevel As Boolean = False, Optional ByVal parentXpGainSetting As Boolean = False) As Integer
        Dim allLeaderstringListLoc As Integer
        Dim leaderSkillsStringList As Integer
        Dim aiLeader As Boolean
        Dim starFeatLoop As Integer
        Dim parentRegimeFeatString As String
        Dim regimeIDTemp As Integer
        Dim totalPossibleStats As Integer
        Dim palaceImprove As Integer
        Dim realStatCap As Integer
        Dim statCap As Integer
        Dim prevAdvisor As Integer
        Dim skillLevel As Integer
        Dim improvBonus As Integer
        Dim prevSkillLevel As Integer
        Dim improvBase As Integer
        Dim sixSenseBase As Integer
        Dim SixSense As Integer
        Dim advId As Integer
        Dim tempBonusFam As Integer
        Dim extraVal As Integer
        Dim returnVal As Integer
        Dim parentVal5 As Integer
        Dim prevFixedAvg2nd As Boolean
        Dim charIDTemp As Integer
        Dim featOwnerId As Integer
        Dim advisorId As Integer
        Dim advisorDiff As Integer
        Dim relChangedBonus As Boolean
        Dim tempAdvisor2 As Integer

        ' This lookup is needed even for the early exit, because justGetSkillLevel reads only this
        ' list.
        leaderSkillsStringList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 199, 0, 0))

        ' Returns the column-2 level before any text or state is touched, so this path has no side
        ' effects.
        If justGetSkillLevel Then
            skillLevel = Val(game.Data.StringListObj(leaderSkillsStringList).GetData2(0, charId, 1, skillId, 2))
            Return skillLevel
        End If


        ' The group text survives between calls only while a caller has marked it in use;
        ' otherwise each call starts it empty.
        If Not game.EditObj.se1_skillRollTempTextGroupInUse Then
            game.EditObj.se1_skillRollTempTextGroup = ""
        End If
        ' With fixed average rolls, no experience is awarded, so deterministic previews never
        ' change leader data.
        If game.EventRelatedObj.fixedAvgRollOverule Or fixedAverageRolls Then
            xpAwardGiven = False
        Else
            skillLevel = skillLevel
        End If
        ' Per-roll explanation text; the advisor branch below clears it and captures it between
        ' the recursive calls.
        game.EditObj.se1_skillRollTempText = ""

        allLeaderstringListLoc = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 196, 0, 0))
        Dim allSkillsStringlist As Integer
        allSkillsStringlist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 203, 0, 0))
        Dim regimeFeatID As Integer
        Dim leaderFeatsStringlist As Integer
        Dim leaderRegimeFeatsStringlist As Integer
        Dim leaderStarFeatChangesStringlist As Integer
        Dim regimeFeatChangesStringlist As Integer
        Dim parentRegimeFeatsStringlist As Integer
        leaderFeatsStringlist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 376, 0, 0))
        leaderRegimeFeatsStringlist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 377, 0, 0))
        leaderStarFeatChangesStringlist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 378, 0, 0))
        Dim regimeInfoListID As Integer
        regimeInfoListID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 210, 0, 0))
        regimeFeatChangesStringlist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 387, 0, 0))
        parentRegimeFeatsStringlist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 388, 0, 0))
        Dim parentFeatsStringList As Integer
        parentFeatsStringList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 390, 0, 0))
        Dim regimeLogicStringlist As Integer
        Dim regimeLogicStringlist2 As Integer
        regimeLogicStringlist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 169, 0, 0))
        regimeLogicStringlist2 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 168, 0, 0))

        ' The regime is read before charId may be swapped to the advisor, so regime feats and
        ' bonuses stay tied to the leader passed in.
        regimeIDTemp = Val(game.Data.StringListObj(allLeaderstringListLoc).GetData(0, charId, 5))
        charIDTemp = charId
        advId = -1

        Dim prevSkillFamily As Integer
        Dim prevSkillFamilyName As Integer

        prevSkillFamily = 0
        prevSkillFamilyName = 0
        ' Skill family data is read only when the skills list has a column 12. prevSkillFamilyName
        ' holds the leader's level in that family, read from column 30 plus the family number. For
        ' example, family 2 reads column 32.
        If game.Data.StringListObj(allSkillsStringlist).Width >= 12 Then
            prevSkillFamily = Val(game.Data.StringListObj(allSkillsStringlist).GetData(0, skillId, 12))
            If prevSkillFamily > 0 Then
                prevSkillFamilyName = Val(game.Data.StringListObj(allLeaderstringListLoc).GetData(0, charId, 30 + prevSkillFamily))
            End If
        End If
        ' Folds the global overrule into the local flag, so later branches only need to test
        ' fixedAverageRolls.
        If fixedAvgRollOverule Or fixedAverageRolls Then
            fixedAverageRolls = True
        End If
        aiLeader = False
        prevFixedAvg2nd = False
        'check if leader belongs to an AI regime
        If (skillId = 2 Or skillId = 40 Or skillId = 9) AndAlso charId > -1 Then
            skillLevel = Val(game.Data.StringListObj(allLeaderstringListLoc).GetData(0, charId, 5))
            If skillLevel > -1 Then
                Dim regimeListID As Integer
                regimeListID = game.HandyFunctionsObj.GetRegimeByID(skillLevel)
                If regimeListID > -1 Then
                    If game.Data.RegimeObj(regimeListID).AI Then
                        aiLeader = True
                        prevFixedAvg2nd = True
                    End If
                End If
            End If
        End If

        ' The top-level call builds the roll; the Else branch at the bottom computes the raw score
        ' used by the recursive calls.
        If Not IterationCall Then
            Dim advisorRelation As Integer
            Dim prevDiff As Integer
            Dim leaderDiff As Integer
            Dim tempAdvisor As Integer
            Dim tempText2 As String
            Dim tempText3 As String
            Dim advisorD100 As Integer

            ' A value above 0 means charId has an advisor; IgnoreAdvisor forces the leader-only
            ' path.
            advisorId = Val(game.Data.StringListObj(allLeaderstringListLoc).GetData2(6, 6, 7, charId, 0))
            If advisorId > 0 And Not IgnoreAdvisor Then
                advId = advisorId

                ' Each recursive call writes its breakdown into se1_skillRollTempText. The text is
                ' cleared before each call and captured afterwards, so only the winner's breakdown
                ' is kept.
                game.EditObj.se1_skillRollTempText = ""
                advisorDiff = CheckHardcoded_SkillRoll(charId, skillId, False, 0, False, True, , , , xpAwardGiven)
                tempText3 = game.EditObj.se1_skillRollTempText
                game.EditObj.se1_skillRollTempText = ""
                tempAdvisor = CheckHardcoded_SkillRoll(advisorId, skillId, False, 0, False, True, , , , xpAwardGiven)
                tempText2 = game.EditObj.se1_skillRollTempText
                game.EditObj.se1_skillRollTempText = ""
                ' Ties go to the leader; the advisor is used only with a strictly higher raw
                ' score.
                If advisorDiff >= tempAdvisor Then
                    game.EditObj.se1_skillRollTempText += "(Leader, not Advisor used) " & tempText3
                Else
                    relChangedBonus = True
                    advisorDiff = tempAdvisor
                    ' From here on, charId is the advisor. The relation lookup and the experience
                    ' and usage credits further down then apply to the advisor's row. charIDTemp
                    ' keeps the original leader.
                    charId = advisorId
                    game.EditObj.se1_skillRollTempText += "(Advisor used) " & tempText2
                End If
                ' Column 20 acts as a relation score centred on 50 and maps linearly to a modifier
                ' of -20 to +20. For example, 75 gives 20*25/50 = +10, 25 gives -CInt(10) = -10,
                ' and exactly 50 leaves prevDiff at 0.
                advisorRelation = Val(game.Data.StringListObj(allLeaderstringListLoc).GetData(0, charId, 20))

                ' For AI leaders, prevFixedAvg2nd is set, which zeroes the relation modifier.
                If Not prevFixedAvg2nd Then
                    If advisorRelation > 50 Then
                        prevDiff = 20 * (advisorRelation - 50) / 50
                    ElseIf advisorRelation < 50 Then
                        prevDiff = -CInt(20 * (50 - advisorRelation) / 50)
                    End If
                Else
                    prevDiff = 0
                End If
                If aiLeader Then
                    advisorDiff = advisorDiff + 100
                Else

                    ' A fixed average replaces the die with 50 plus the relation modifier, clamped
                    ' to 0 through 100. For example, a modifier of +10 adds 60.
                    If fixedAverageRolls Then
                        advisorDiff = advisorDiff + Math.Min(100, Math.Max(0, 50 + prevDiff))
                    Else
                        ' The adjusted die is clamped to 1 through 100, so the relation can never
                        ' push the roll below 1 or above 100. For example, a roll of 95 with +10
                        ' adds 100. leaderDiff holds the unmodified sum, so the logged modifier is
                        ' the effective one after clamping.
                        advisorD100 = Helper_RollDice(100, 1)
                        leaderDiff = advisorDiff + advisorD100

                        advisorDiff = advisorDiff + Math.Min(100, Math.Max(1, advisorD100 + prevDiff))
                        If advisorDiff <> leaderDiff Then
                            game.EditObj.se1_skillRollTempText += "Leader relation modifier = " & (advisorDiff - leaderDiff).ToString & ". "
                        End If
                        game.EditObj.se1_skillRollTempText += vbCrLf & "D100 ROLL = " & advisorD100.ToString & ". "
                    End If
                End If
            Else
                ' With no advisor, the same relation mapping applies to the leader's own column
                ' 20. Here AI leaders skip the modifier only because the AI branch below adds a
                ' flat 100.
                advisorRelation = Val(game.Data.StringListObj(allLeaderstringListLoc).GetData(0, charId, 20))
                If advisorRelation > 50 Then
                    prevDiff = 20 * (advisorRelation - 50) / 50
                ElseIf advisorRelation < 50 Then
                    prevDiff = -CInt(20 * (50 - advisorRelation) / 50)
                End If
                ' Gets the leader's raw score through the iteration path, as in the advisor
                ' branch, but without swapping anyone.
                advisorDiff = CheckHardcoded_SkillRoll(charId, skillId, False, 0, False, True, , , , xpAwardGiven)

                If aiLeader Then
                    advisorDiff = advisorDiff + 100
                Else

                    If fixedAverageRolls Then
                        advisorDiff = advisorDiff + Math.Min(100, Math.Max(0, 50 + prevDiff))
                    Else
                        advisorD100 = Helper_RollDice(100, 1)
                        leaderDiff = advisorDiff + advisorD100

                        advisorDiff = advisorDiff + Math.Min(100, Math.Max(1, advisorD100 + prevDiff))
                        If advisorDiff <> leaderDiff Then
                            game.EditObj.se1_skillRollTempText += "Leader relation modifier = " & (advisorDiff - leaderDiff).ToString & ". "
                        End If
                        game.EditObj.se1_skillRollTempText += vbCrLf & "D100 ROLL = " & advisorD100.ToString & ". "
                    End If
                End If
            End If
        Else
            ' Raw score path: starts from the stored column-2 skill level, then layers on bonuses
            ' in order.
            skillLevel = Val(game.Data.StringListObj(leaderSkillsStringList).GetData2(0, charId, 1, skillId, 2))
            game.EditObj.se1_skillRollTempText += "Skill level = " & skillLevel.ToString & ". "
            ' prevSkillLevel keeps the unmodified level, which later scales stat bonuses and the
            ' family bonus. prevAdvisor is the higher of the skill and family levels but is not
            ' used further on.
            prevAdvisor = skillLevel
            prevSkillLevel = skillLevel
            If prevSkillFamily > 0 And prevSkillFamilyName > prevAdvisor Then
                prevAdvisor = prevSkillFamilyName
            End If

            ' The level of skill 15 raises weaker skills toward 15, scaled by how far below 15
            ' they are. For example, a level of 5 with 10 in skill 15 gives CInt(5 * 10/15) = 3,
            ' for a level of 8, capped at 15.
            improvBonus = Val(game.Data.StringListObj(leaderSkillsStringList).GetData2(0, charId, 1, 15, 2))
            If improvBonus > 0 And skillLevel < 15 Then
                improvBase = skillLevel
                skillLevel += CInt(improvBonus / 2 * ((15 - skillLevel) / 15))
                If skillLevel > 15 Then
                    skillLevel = 15
                End If
                If skillLevel - improvBase > 0 Then
                    game.EditObj.se1_skillRollTempText += "Improv bonus = " & (skillLevel - improvBase).ToString & ". "
                End If
            End If

            ' Skill 8's level is halved into SixSense, with rounding from the Integer assignment.
            ' Then a fixed floor(SixSense/2) is added, or a Helper_RollDice(SixSense, 1) roll,
            ' capping the level at 50. For example, 6 gives SixSense 3, and the fixed mode adds 1.
            SixSense = Val(game.Data.StringListObj(leaderSkillsStringList).GetData2(0, charId, 1, 8, 2)) / 2
            If SixSense > 0 And skillLevel < 50 Then
                sixSenseBase = skillLevel
                If fixedAverageRolls Then
                    skillLevel += CInt(Math.Floor(SixSense / 2))
                Else
                    skillLevel += Helper_RollDice(SixSense, 1)
                End If
                If skillLevel > 50 Then
                    skillLevel = 50
                End If
                If skillLevel - sixSenseBase > 0 Then
                    game.EditObj.se1_skillRollTempText += "Sixth Sense bonus = " & (skillLevel - sixSenseBase).ToString & ". "
                End If
            End If

            ' Up to three stat columns per skill. statNum counts the non-zero ones and divides
            ' each stat's value, so the stat contributions share one budget.
            Dim statId(2) As Integer
            Dim statNum As Integer
            statId(0) = Val(game.Data.StringListObj(allSkillsStringlist).GetData(0, skillId, 2))
            statId(1) = Val(game.Data.StringListObj(allSkillsStringlist).GetData(0, skillId, 3))
            statId(2) = Val(game.Data.StringListObj(allSkillsStringlist).GetData(0, skillId, 4))

            If statId(0) > 0 Then
                statNum += 1
            End If
            If statId(1) > 0 Then
                statNum += 1
            End If
            If statId(2) > 0 Then
                statNum += 1
            End If

            ' Permanent skill feats: rows owned by charId whose change row matches type 2 and this
            ' skill add their positive value.
            For leaderFeatsStringlistRow = 0 To game.Data.StringListObj(leaderFeatsStringlist).Length
                featOwnerId = Val(game.Data.StringListObj(leaderFeatsStringlist).Data(leaderFeatsStringlistRow, 0))
                If featOwnerId = charId Then
                    regimeFeatID = Val(game.Data.StringListObj(leaderFeatsStringlist).Data(leaderFeatsStringlistRow, 1))
                    starFeatLoop = Val(game.Data.StringListObj(leaderStarFeatChangesStringlist).GetData3(0, regimeFeatID, 1, 2, 2, skillId, 3))
                    If starFeatLoop > 0 Then
                        skillLevel += starFeatLoop
                        game.EditObj.se1_skillRollTempText += "Leader Skill Feat (" & game.Data.StringListObj(leaderRegimeFeatsStringlist).GetData(0, regimeFeatID, 1) & ") bonus = " & starFeatLoop.ToString & ". "
                    End If
                End If
            Next
            ' One-shot feats use type 4. The loop runs backward so RemoveRow does not shift rows
            ' not yet visited. They apply, and are consumed, only when experience is awarded here
            ' or in the calling top-level roll.
            For leaderFeatsStringlistRow = game.Data.StringListObj(leaderFeatsStringlist).Length To 0 Step -1
                featOwnerId = Val(game.Data.StringListObj(leaderFeatsStringlist).Data(leaderFeatsStringlistRow, 0))
                If featOwnerId = charId Then
                    regimeFeatID = Val(game.Data.StringListObj(leaderFeatsStringlist).Data(leaderFeatsStringlistRow, 1))
                    starFeatLoop = Val(game.Data.StringListObj(leaderStarFeatChangesStringlist).GetData3(0, regimeFeatID, 1, 4, 2, skillId, 3))
                    If starFeatLoop > 0 Then
                        If xpAwardGiven Or parentXpGainSetting Then
                            skillLevel += starFeatLoop
                            game.EditObj.se1_skillRollTempText += "Leader One-Shot Skill Feat (" & game.Data.StringListObj(leaderRegimeFeatsStringlist).GetData(0, regimeFeatID, 1) & ") bonus = " & starFeatLoop.ToString & ". "
                            game.Data.StringListObj(leaderFeatsStringlist).RemoveRow(leaderFeatsStringlistRow)
                        Else
                            skillLevel = skillLevel
                        End If
                    End If
                End If
            Next

            ' Regime feats belong to the leader's regime, regimeIDTemp. Each matching feat has a
            ' logic string for this skill, which CheckLogicStringStart evaluates; only a positive
            ' result is added. An empty string adds nothing.
            For regimeRow = 0 To game.Data.StringListObj(parentRegimeFeatsStringlist).Length
                featOwnerId = Val(game.Data.StringListObj(parentRegimeFeatsStringlist).Data(regimeRow, 0))
                If featOwnerId = regimeIDTemp Then
                    regimeFeatID = Val(game.Data.StringListObj(parentRegimeFeatsStringlist).Data(regimeRow, 1))
                    parentRegimeFeatString = game.Data.StringListObj(parentFeatsStringList).GetData3(0, regimeFeatID, 1, 3, 3, skillId, 4)
                    parentVal5 = 0
                    If parentRegimeFeatString.Length > 0 Then
                        parentVal5 = CheckLogicStringStart(game.Data.StringListObj(regimeLogicStringlist2).ID, game.Data.StringListObj(regimeLogicStringlist).ID, parentRegimeFeatString, 0, Nothing)
                    End If
                    If parentVal5 > 0 Then
                        skillLevel += parentVal5
                        game.EditObj.se1_skillRollTempText += "Regime Feat (" & game.Data.StringListObj(regimeFeatChangesStringlist).GetData(0, regimeFeatID, 3) & ") bonus = " & parentVal5.ToString & ". "
                    End If
                End If
            Next

            ' For the first stat, the stat value is split by statNum. Below skill level 20, it is
            ' scaled by level/20. For example, stat 30 with 3 stats gives 10, and a level of 10
            ' halves that to 5. Feat bonuses to this stat are each scaled the same way and added
            ' after the division, not divided by statNum.
            If statId(0) > 0 Then
                totalPossibleStats = Val(game.Data.StringListObj(allLeaderstringListLoc).GetData(0, charId, statId(0)))
                totalPossibleStats = CInt(totalPossibleStats / statNum)
                If prevSkillLevel < 20 Then
                    totalPossibleStats = prevSkillLevel / 20 * totalPossibleStats
                End If
                If totalPossibleStats > 0 Then
                    game.EditObj.se1_skillRollTempText += "Leader Stat bonus = " & totalPossibleStats.ToString & ". "
                End If
                For leaderRow = 0 To game.Data.StringListObj(leaderFeatsStringlist).Length
                    featOwnerId = Val(game.Data.StringListObj(leaderFeatsStringlist).Data(leaderRow, 0))
                    If featOwnerId = charId Then
                        regimeFeatID = Val(game.Data.StringListObj(leaderFeatsStringlist).Data(leaderRow, 1))
                        parentVal5 = Val(game.Data.StringListObj(leaderStarFeatChangesStringlist).GetData3(0, regimeFeatID, 1, 1, 2, statId(0), 3))
                        realStatCap = parentVal5
                        If prevSkillLevel < 20 Then
                            realStatCap = prevSkillLevel / 20 * realStatCap
                        End If
                        If parentVal5 > 0 Then
                            totalPossibleStats += realStatCap
                            game.EditObj.se1_skillRollTempText += "Leader Stat Feat (" & game.Data.StringListObj(leaderRegimeFeatsStringlist).GetData(0, regimeFeatID, 1) & ") bonus = " & realStatCap.ToString & " (out of max " & parentVal5.ToString & "). "
                        End If
                    End If
                Next
                statCap += totalPossibleStats
            End If
            ' For the second and third stats, feat bonuses are added to the stat before dividing
            ' by statNum and scaling by level/20, and nothing is logged for them.
            If statId(1) > 0 Then
                totalPossibleStats = Val(game.Data.StringListObj(allLeaderstringListLoc).GetData(0, charId, statId(1)))


                For leaderRow = 0 To game.Data.StringListObj(leaderFeatsStringlist).Length
                    featOwnerId = Val(game.Data.StringListObj(leaderFeatsStringlist).Data(leaderRow, 0))
                    If featOwnerId = charId Then
                        regimeFeatID = Val(game.Data.StringListObj(leaderFeatsStringlist).Data(leaderRow, 1))
                        parentVal5 = Val(game.Data.StringListObj(leaderStarFeatChangesStringlist).GetData3(0, regimeFeatID, 1, 1, 2, statId(1), 3))
                        If parentVal5 > 0 Then
                            totalPossibleStats += parentVal5
                        End If
                    End If
                Next


                totalPossibleStats = CInt(totalPossibleStats / statNum)
                If prevSkillLevel < 20 Then
                    totalPossibleStats = prevSkillLevel / 20 * totalPossibleStats
                End If
                statCap += totalPossibleStats
            End If
            If statId(2) > 0 Then
                totalPossibleStats = Val(game.Data.StringListObj(allLeaderstringListLoc).GetData(0, charId, statId(2)))


                For leaderRow = 0 To game.Data.StringListObj(leaderFeatsStringlist).Length
                    featOwnerId = Val(game.Data.StringListObj(leaderFeatsStringlist).Data(leaderRow, 0))
                    If featOwnerId = charId Then
                        regimeFeatID = Val(game.Data.StringListObj(leaderFeatsStringlist).Data(leaderRow, 1))
                        parentVal5 = Val(game.Data.StringListObj(leaderStarFeatChangesStringlist).GetData3(0, regimeFeatID, 1, 1, 2, statId(2), 3))
                        If parentVal5 > 0 Then
                            totalPossibleStats += parentVal5
                        End If
                    End If
                Next


                totalPossibleStats = CInt(totalPossibleStats / statNum)
                If prevSkillLevel < 20 Then
                    totalPossibleStats = prevSkillLevel / 20 * totalPossibleStats
                End If
                statCap += totalPossibleStats
            End If

            ' The raw score is the modified skill level plus all the stat contributions.
            ' advisorDiff starts at 0 in this path.
            advisorDiff += skillLevel
            advisorDiff += statCap
            ' The family bonus is half the gap by which the family level exceeds the base skill,
            ' rounded up. For example, family 12 and skill 6 give 3; no gap gives 0.
            If prevSkillFamily > 0 And prevSkillFamilyName > 0 Then
                tempBonusFam = CInt(Math.Ceiling(Math.Max(0, prevSkillFamilyName - prevSkillLevel) / 2))
                advisorDiff += tempBonusFam
                If tempBonusFam > 0 Then
                    game.EditObj.se1_skillRollTempText += "Leader Skill Family bonus = " & tempBonusFam.ToString & ". "
                End If
            End If

            ' A column-6 value of exactly 8 costs a flat 25 points.
            palaceImprove = Val(game.Data.StringListObj(allLeaderstringListLoc).GetData(0, charId, 6))
            If palaceImprove = 8 Then
                advisorDiff -= 25
                game.EditObj.se1_skillRollTempText += "Secretary penalty = -25. "
            End If

            ' Skills 2 and 40 read a regime-wide bonus by key from the regime info list; only
            ' positive values count.
            If skillId = 2 Then
                extraVal = Val(game.Data.StringListObj(regimeInfoListID).GetData2(0, regimeIDTemp, 1, "dipBonus", 2))
                If extraVal > 0 Then
                    advisorDiff += extraVal
                    game.EditObj.se1_skillRollTempText += "Regime Diplomatic bonus = " & extraVal.ToString & ". "
                End If
            End If
            If skillId = 40 Then
                extraVal = Val(game.Data.StringListObj(regimeInfoListID).GetData2(0, regimeIDTemp, 1, "secretBonus", 2))
                If extraVal > 0 Then
                    advisorDiff += extraVal
                    game.EditObj.se1_skillRollTempText += "Regime Secret bonus = " & extraVal.ToString & ". "
                End If
            End If
        End If

        ' The side effects run once per top-level roll, never in the recursive calls, so each roll
        ' is credited only once.
        If Not IterationCall Then
            ' Base experience of 10, adjusted by Helper_ModifyXPGain, is added to column 17 of
            ' charId's row. charId may now be the advisor.
            If xpAwardGiven Then
                extraVal = 10
                extraVal = Helper_ModifyXPGain(extraVal, charId)
                returnVal = Val(game.Data.StringListObj(allLeaderstringListLoc).GetData(0, charId, 17))
                returnVal += extraVal
                game.Data.StringListObj(allLeaderstringListLoc).SetData(0, charId, 17, returnVal, False)
            End If
            ' The column-4 usage counter for this skill goes up only on real, non-averaged rolls.
            If Not game.EventRelatedObj.fixedAvgRollOverule And Not fixedAverageRolls Then
                skillLevel = Val(game.Data.StringListObj(leaderSkillsStringList).GetData2(0, charId, 1, skillId, 4))
                skillLevel += 1
                game.Data.StringListObj(leaderSkillsStringList).SetData2(0, charId, 1, skillId, 4, skillLevel, True)
            End If

            ' The advisor is read again from the current charId. If the advisor was used, this
            ' looks up the advisor's own advisor. The advisor gets 4 base experience and a usage
            ' count.
            advisorId = Val(game.Data.StringListObj(allLeaderstringListLoc).GetData2(6, 6, 7, charId, 0))
            If advisorId > 0 And Not IgnoreAdvisor Then
                If xpAwardGiven Then
                    extraVal = 4
                    extraVal = Helper_ModifyXPGain(extraVal, advisorId)
                    returnVal = Val(game.Data.StringListObj(allLeaderstringListLoc).GetData(0, advisorId, 17))
                    returnVal += extraVal
                    game.Data.StringListObj(allLeaderstringListLoc).SetData(0, advisorId, 17, returnVal, False)
                End If
                If Not game.EventRelatedObj.fixedAvgRollOverule And Not fixedAverageRolls Then
                    skillLevel = Val(game.Data.StringListObj(leaderSkillsStringList).GetData2(0, advisorId, 1, skillId, 4))
                    skillLevel += 1
                    game.Data.StringListObj(leaderSkillsStringList).SetData2(0, advisorId, 1, skillId, 4, skillLevel, True)
                End If
            End If
        End If
        ' Grouped logging adds the roll only for leaders whose column-5 regime matches the regime
        ' whose turn it is.
        If Not IterationCall Then
            If game.EditObj.se1_skillRollTempTextGroupInUse Then
                skillLevel = Val(game.Data.StringListObj(allLeaderstringListLoc).GetData(0, charId, 5))
                If skillLevel = game.Data.RegimeObj(game.Data.Turn).id Then
                    Dim tempSkillName As String
                    tempSkillName = game.Data.StringListObj(allSkillsStringlist).GetData(0, skillId, 1)
                    If game.EditObj.se1_skillRollTempTextGroup.Length > 0 Then
                        game.EditObj.se1_skillRollTempTextGroup += vbCrLf
                    End If
                    ' When the advisor won, the advisor's name is shown, looked up again from the
                    ' original leader kept in charIDTemp.
                    If relChangedBonus Then
                        If charIDTemp = -1 Then
                            charIDTemp = charId
                        End If
                        tempAdvisor2 = Val(game.Data.StringListObj(allLeaderstringListLoc).GetData2(6, 6, 7, charIDTemp, 0))

                        game.EditObj.se1_skillRollTempTextGroup += GetLeaderName(tempAdvisor2, True)
                    Else
                        game.EditObj.se1_skillRollTempTextGroup += GetLeaderName(charId, True)
                    End If
                    game.EditObj.se1_skillRollTempTextGroup += " made a " & tempSkillName & " roll: " & vbCrLf & game.EditObj.se1_skillRollTempText
                End If


            End If
        End If

        ' The top-level result never drops below 1; iteration results stay raw, so negative scores
        ' still compare correctly in the advisor check.
        If advisorDiff < 1 And Not IterationCall Then
            advisorDiff = 1
        End If
        Return advisorDiff
    End Function

End Class
