Partial Public Class EventRelatedClass


#Region "Event System Helper Function"

    ''' <summary>
    ''' A call with IterationCall False only chooses between child calls for the character and its
    ''' advisor; the score itself is built in the IterationCall True branch. Child calls always pass
    ''' True, so recursion never goes deeper than one level. The explanation is left in
    ''' game.EditObj.se1_skillRollTempText, and the score that comes back is never below 0.
    ''' </summary>
    Function Helper_SkillTotal(ByVal charId As Integer,
                                   ByVal skillId As Integer,
                                   Optional ByVal IterationCall As Boolean = False,
                                   Optional ByVal IgnoreAdvisor As Boolean = False,
                                   Optional ByVal IgnoreRelationLevel As Boolean = False,
                                   Optional ByVal isSuitabilityCall As Boolean = False) As Integer
        'initialize string global variable that accumulates the particular modifiers that make up a skill score.
        'in case this function call is being nested, check whether nest calls are still accumulating more modifiers -
        'otherwise, reset the global accumulating string
        If Not game.EditObj.se1_skillRollTempTextGroupInUse Then game.EditObj.se1_skillRollTempTextGroup = ""
        'the actual modifiers accumulating string - which may itself be made up of nested child function call accumulated strings -
        'reset to initiate the accumulating for the current child/leaf function call
        game.EditObj.se1_skillRollTempText = ""

        Dim skillScore As Integer
        Dim familySkill1, familySkill1level As Integer
        Dim i, ids(2) As Integer
        Dim m, replace As Integer
        Dim charCheck, charListPos, o As Integer
        Dim newSkill As Integer
        Dim z As Integer
        Dim skillLvlCap, skillLvlCapExcludeAdvisorLevel As Integer
        Dim charSkillText, advisorSkillText As String
        Dim regimeFeatLogic As String
        ' These totals grow with += and depend on locals starting at 0 on every call, so nested
        ' calls never share a running sum.
        Dim statCount, statTotal, featId, scaledBonus, familyBonus As Integer

        Dim vchrID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 196, 0, 0))
        Dim vslrID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 199, 0, 0))
        Dim vsfliID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 203, 0, 0))
        Dim vstriID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 376, 0, 0))
        Dim vsttiID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 377, 0, 0))
        Dim vsatiID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 378, 0, 0))
        Dim vshfdID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 210, 0, 0))
        Dim vssrtiID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 387, 0, 0))
        Dim vssrliID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 388, 0, 0))
        Dim vssriID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 390, 0, 0))
        Dim vslsiID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 169, 0, 0))
        Dim vctlsid As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 168, 0, 0))

        'get the char leader regime id
        replace = Val(game.Data.StringListObj(vchrID).GetData(
                            0,
                            charId,
                            5))

        'setup initial values of skillFamily1 variables
        familySkill1 = 0
        ' The family level is read from column 30 plus the family id, so family 1 uses column 31.
        ' Without a family column, or with family 0, this stays 0 and neither the family cap nor
        ' the family bonus applies.
        familySkill1level = 0
        'if the skill tree listing has no skill family column, just fall through to ending function
        If game.Data.StringListObj(vsfliID).Width >= 12 Then
            'get the char leader's skill family for this skill -
            familySkill1 = Val(game.Data.StringListObj(vsfliID).GetData(
                    0,
                    skillId,
                    12))
            'but if the skill family is valid, get the char leader's skill level in that skill family
            If familySkill1 > 0 Then
                'grab the leader's skill family level value
                familySkill1level = Val(game.Data.StringListObj(vchrID).GetData(
                        0,
                        charId,
                        30 + familySkill1))
            End If
        End If

        'if this is a new/starting iteration call of this function, do check for possible advisor skill roll,
        'which can override the sent char id, with the advisor's char id when the advisor's skill score is higher.
        'both char and advisor skill scores are calculated and compared.  the higher is used for casting.
        'also, as the higher is selected, the adjust char id of the higher is sent out for child global variable setup and
        'passed out in a global variable
        If Not IterationCall Then
            ' A positive value is used as the advisor's character id; 0 or less means there is no
            ' advisor.
            charCheck = Val(game.Data.StringListObj(vchrID).GetData2(
                            6,
                            6,
                            7,
                            charId,
                            0))
            ' Each child call clears se1_skillRollTempText when it starts, so each text must be
            ' copied before the next call begins. On a tie the character's own score is kept. In
            ' this branch replace stops holding the regime id and holds the advisor score instead;
            ' no later step of this branch reads regime data.
            If charCheck > 0 And Not IgnoreAdvisor Then
                'erase any previously accumulated (in case of nested iteration call) modifiers and get the char id skill score with accumulated modifiers
                game.EditObj.se1_skillRollTempText = ""
                'now disabling the advisor to inhibit infinite stacking of function calls
                skillScore = Helper_SkillTotal(charId, skillId, True, False, IgnoreRelationLevel, isSuitabilityCall)
                'grab this char id skill score's accumulated modifiers, for possible use later
                charSkillText = game.EditObj.se1_skillRollTempText
                'erase previous char id accumulated modifiers
                game.EditObj.se1_skillRollTempText = ""
                'now disabling the advisor to inhibit infinite stacking of function calls
                replace = Helper_SkillTotal(
                            charCheck,
                            skillId,
                            True,
                            False,
                            IgnoreRelationLevel,
                            isSuitabilityCall)
                'grab this advisor skill score's accumulated modifiers, for possible use later
                advisorSkillText = game.EditObj.se1_skillRollTempText
                'erase previous char id accumulated modifiers
                game.EditObj.se1_skillRollTempText = ""
                'if the char id skill score is >= to the advisor id skill score...
                If skillScore >= replace Then
                    'use the char id skill score and grab the char id's accumulated modifiers
                    game.EditObj.se1_skillRollTempText += charSkillText
                Else
                    'otherwise use the advisor's skill score and set the new char id check value to the advisor char id (assignment - !)
                    skillScore = replace : charId = charCheck
                    'and grab the advisor id's accumulated modifiers
                    game.EditObj.se1_skillRollTempText += advisorSkillText
                    'append a bit of an explanation to the accumulated modifiers string to say that the higher advisors skill score was used
                    game.EditObj.se1_skillRollTempText = "(Advisor used) " + game.EditObj.se1_skillRollTempText
                End If
            Else
                'if the char id doesn't have an advisor, or the IgnoreAdvisor flag is true,
                'get the char id skill score with accumulated modifiers
                skillScore = Helper_SkillTotal(charId, skillId, True, False, IgnoreRelationLevel, isSuitabilityCall)
            End If
            'only if this is a child iteration call, grab the base skill, depending on skill type, xp level, local stat and relation to leader
        Else
            'get char/skill essential skill value
            i = Val(game.Data.StringListObj(vslrID).GetData2(
                        0,
                        charId,
                        1,
                        skillId,
                        2))
            'first accumulated modifier = essential skill base value
            game.EditObj.se1_skillRollTempText += "Skill level = " + i.ToString + ". "
            'default skill level cap to base value
            skillLvlCap = i
            'grab the initial skill score before modifiers are applied - used as a check ahead for the skill family bonus
            skillLvlCapExcludeAdvisorLevel = i
            'if the skill has family roots and the family level is higher, raise the skill level cap to the family level
            If familySkill1 > 0 And familySkill1level > skillLvlCap Then
                skillLvlCap = familySkill1level
            End If
            'grab leader improvisation skill value
            z = Val(game.Data.StringListObj(vslrID).GetData2(
                     0,
                     charId,
                     1,
                     15,
                     2))
            'skip if improvisation = 0 - else apply improvisation bonus, maxing skill score to 15
            If z > 0 And i < 15 Then
                'remember the skill value before the bonus
                m = i
                ' The bonus shrinks as the skill nears 15. Improv 6 on skill 5 adds CInt(3 * 10 /
                ' 15) = 2. A large improv can overshoot: 40 on skill 0 gives 20, so the cap is
                ' needed.
                i += CInt(z / 2 * ((15 - i) / 15))
                'cap at 15
                If i > 15 Then i = 15
                'add accumulated modifier text
                game.EditObj.se1_skillRollTempText += "Improv bonus = " + (i - m).ToString + ". "
            End If
            'now do a similar check for sixth sense skill in leader
            z = Val(game.Data.StringListObj(vslrID).GetData2(
                        0,
                        charId,
                        1,
                        8,
                        2)) / 2
            'skip if sixth sense = 0 or the skill value is already 50 or more
            If z > 0 And i < 50 Then
                'remember the skill value before the bonus
                m = i
                ' z already holds half the sixth sense value, rounded, so the bonus is about a
                ' quarter of it. A value of 10 gives z = 5 and CInt(2.5) = 2, since CInt rounds
                ' halves to even.
                i += CInt(z / 2)
                'cap at 50
                If i > 50 Then i = 50
                'add accumulated modifier text
                game.EditObj.se1_skillRollTempText += "Sixth Sense bonus = " + (i - m).ToString + ". "
            End If

            ' stat skill bonus effect for leader skill roll
            '***************************************************************************************************
            'get actual skill base stat (from 2nd col of SkillTree listing)
            ids(0) = Val(game.Data.StringListObj(vsfliID).GetData(
                        0,
                        skillId,
                        2))
            'get secondary skill base stat (from 3rd col of SkillTree listing)
            ids(1) = Val(game.Data.StringListObj(vsfliID).GetData(
                        0,
                        skillId,
                        3))
            'get tertiary skill base stat (from 4th col of SkillTree listing)
            ids(2) = Val(game.Data.StringListObj(vsfliID).GetData(
                        0,
                        skillId,
                        4))
            'get the char leader local stat score
            charCheck = Val(game.Data.StringListObj(vchrID).GetData(
                            0,
                            charId,
                            20))
            'if the score is > 50, then boost the skill score per (local - 50) / 50 * 20 used as modification
            '(so the higher the local stat, the higher the modification)
            If charCheck > 50 Then
                ' The modifier is 20 points for every 50 the stat lies from 50: stat 75 gives +10
                ' and stat 30 gives -8. At exactly 50, charListPos keeps its starting 0. Both
                ' branches round to nearest, with halves going to even.
                charListPos = 20 * (charCheck - 50) / 50
            ElseIf charCheck < 50 Then
                charListPos = -CInt(20 * (50 - charCheck) / 50)
            End If
            'count the number of base stats for this skill
            If ids(0) > 0 Then statCount += 1
            If ids(1) > 0 Then statCount += 1
            If ids(2) > 0 Then statCount += 1

            ' leader skill feat effect for skill roll
            '***************************************************************************************************
            'loop for and get all skill feat effects for this char for this skill
            For o = 0 To game.Data.StringListObj(vstriID).Length
                charCheck = Val(game.Data.StringListObj(vstriID).Data(o, 0))
                'if char id of skill feat found...
                If charCheck = charId Then
                    newSkill = Val(game.Data.StringListObj(vstriID).Data(o, 1))
                    ' The one-shot and long-term loops differ only in the value 4 or 2 passed to
                    ' this lookup and in the label they write. A positive result means the feat
                    ' affects this skill.
                    m = Val(game.Data.StringListObj(vsatiID).GetData3(
                                0,
                                newSkill,
                                1,
                                4,
                                2,
                                skillId,
                                3))
                    'if the feat effect is for this skill,
                    'then add the feat effect amount to the accumulated skill score and record the feat effect name and amount
                    If m > 0 Then
                        ' Feat bonuses are added after the improv and sixth sense caps, so they
                        ' can raise the skill past 15 or 50. If the same feat appears in several
                        ' rows for the character, the bonus is added once per row.
                        i += m
                        game.EditObj.se1_skillRollTempText += "Leader One-Shot Skill Feat (" + game.Data.StringListObj(vsttiID).GetData(
                                0,
                                newSkill,
                                1) + ") bonus = " + m.ToString + ". "
                    End If
                End If
            Next
            'second, do the same thing, but with longterm skill feats
            For o = 0 To game.Data.StringListObj(vstriID).Length
                charCheck = Val(game.Data.StringListObj(vstriID).Data(o, 0))
                'if char id of skill feat found...
                If charCheck = charId Then
                    newSkill = Val(game.Data.StringListObj(vstriID).Data(o, 1))
                    m = Val(game.Data.StringListObj(vsatiID).GetData3(
                                0,
                                newSkill,
                                1,
                                2,
                                2,
                                skillId,
                                3))
                    'if the longterm feat effect is for this skill,
                    'then add the feat effect amount to the accumulated skill score and record the feat effect name and amount
                    If m > 0 Then
                        i += m
                        game.EditObj.se1_skillRollTempText += "Leader Skill Feat (" + game.Data.StringListObj(vsttiID).GetData(
                                0,
                                newSkill,
                                1) + ") bonus = " + m.ToString + ". "
                    End If
                End If
            Next

            ' regime skill feat effect for skill roll
            '***************************************************************************************************
            'loop for and get all skill feat effects for the char's regime for this skill
            For o = 0 To game.Data.StringListObj(vssrliID).Length
                ' In child calls replace still holds the character's regime id, because only the
                ' advisor branch overwrites it, and that branch is never taken here.
                charCheck = Val(game.Data.StringListObj(vssrliID).Data(o, 0))
                'if char regime id of regime skill feat found...
                If charCheck = replace Then
                    'get the corresponding regime skill feat ...
                    newSkill = Val(game.Data.StringListObj(vssrliID).Data(o, 1))
                    'get the corresponding skill effect of the regime skill feat ...
                    regimeFeatLogic = game.Data.StringListObj(vssriID).GetData3(
                                0,
                                newSkill,
                                1,
                                3,
                                3,
                                skillId,
                                4)
                    'initialize the skill feat effect value
                    m = 0
                    'if any skill feat effect for this skill and this char's regime found, process the effect itself
                    If regimeFeatLogic.Length > 0 Then
                        ' Only a positive result from the logic string counts; zero or negative
                        ' results add nothing and write no text.
                        m = CheckLogicStringStart(
                            game.Data.StringListObj(vctlsid).ID,
                            game.Data.StringListObj(vslsiID).ID,
                            regimeFeatLogic,
                            0,
                            Nothing)
                    End If
                    'if the skill feat effect returned a value > 0, add it to the skill score and record the feat effect name and amount
                    If m > 0 Then
                        i += m
                        game.EditObj.se1_skillRollTempText += "Regime Feat (" + game.Data.StringListObj(vssrtiID).GetData(
                                0,
                                newSkill,
                                3) + ") bonus = " + m.ToString + ". "
                    End If
                End If
            Next

            'process effects of the first leader "essential" skill stat bonus effect for leader skill roll
            '***************************************************************************************************
            If ids(0) > 0 Then
                'get the value for the this first essential skill stat of the leader
                newSkill = Val(game.Data.StringListObj(vchrID).GetData(
                        0,
                        charId,
                        ids(0)))
                'divide that value by the num of total essential stats to get the stat score modifier amount per stat
                newSkill /= statCount
                'see if the skill level of the skill is less than 20.  if so, scale the stat modifier
                'to (skillLvl / 20) * stat score
                If skillLvlCapExcludeAdvisorLevel < 20 Then
                    ' A stat counts in full only from base skill 20. Below that it is scaled by
                    ' base skill / 20, using the value read before improv, sixth sense and feats.
                    ' A stat of 60 with two base stats gives 30; at base skill 10 that becomes 15,
                    ' and at base skill 0 the stat adds nothing.
                    newSkill = (skillLvlCapExcludeAdvisorLevel / 20) * newSkill
                End If
                'if the essential skill value modifier is > 0, add accumulated modifier text
                If newSkill > 0 Then
                    game.EditObj.se1_skillRollTempText += "Leader Stat bonus = " + newSkill.ToString + ". "
                End If
                'next, loop for the stat feats of this char
                For o = 0 To game.Data.StringListObj(vstriID).Length
                    charCheck = Val(game.Data.StringListObj(vstriID).Data(o, 0))
                    'if char id of skill feat found...
                    If charCheck = charId Then
                        'grab the id of the found stat skill feat ...
                        featId = Val(game.Data.StringListObj(vstriID).Data(o, 1))
                        'grab the bonus score of the stat in the stat feat ...
                        m = Val(game.Data.StringListObj(vsatiID).GetData3(
                                0,
                                featId,
                                1,
                                1,
                                2,
                                ids(0),
                                3))
                        'save the max bonus amount into a report variable before modifying the modifier amount below with level modifier
                        scaledBonus = m
                        'if the skill level is < 20, then use a ratio to reduce the feat bonus amount
                        If skillLvlCapExcludeAdvisorLevel < 20 Then
                            ' Feat bonuses for the first stat are scaled by level but not divided
                            ' by statCount. For the second and third stats, feats are added before
                            ' the division. A bonus of 10 at base skill 5 gives 2.5, stored as 2
                            ' because the conversion to Integer rounds halves to the even number.
                            scaledBonus = (skillLvlCapExcludeAdvisorLevel / 20) * scaledBonus
                        End If
                        'if the stat feat bonus > 0, add it to the stat modifier and record the feat name and the bonus amount
                        If m > 0 Then
                            ' The test uses the unscaled m, so a feat whose scaled share rounds to
                            ' 0 still writes a line that shows 0.
                            newSkill += scaledBonus
                            game.EditObj.se1_skillRollTempText += "Leader Stat Feat (" + game.Data.StringListObj(vsttiID).GetData(
                             0,
                             featId,
                             1) + ") bonus = " + scaledBonus.ToString + " (out of a possible " + m.ToString + "). "
                        End If
                    End If
                Next
                'add the essential stat modifier to the accumulated leader stat modifiers
                statTotal += newSkill
            End If

            'repeat the same thing for the 2nd and 3rd leader essential skill stats - then add it to the general leader stat score 
            'repeat process for the 2nd leader "essential" skill stat bonus effect for leader skill roll
            '***************************************************************************************************
            If ids(1) > 0 Then
                newSkill = Val(game.Data.StringListObj(vchrID).GetData(
                        0,
                        charId,
                        ids(1)))
                For o = 0 To game.Data.StringListObj(vstriID).Length
                    charCheck = Val(game.Data.StringListObj(vstriID).Data(o, 0))
                    'if char id of skill feat found...
                    If charCheck = charId Then
                        featId = Val(game.Data.StringListObj(vstriID).Data(o, 1))
                        m = Val(game.Data.StringListObj(vsatiID).GetData3(
                                0,
                                featId,
                                1,
                                1,
                                2,
                                ids(1),
                                3))
                        If m > 0 Then
                            newSkill += m
                        End If
                    End If
                Next
                ' This share is divided and scaled like the first stat's, but feat bonuses are
                ' already included and no text is written for this stat.
                newSkill /= statCount
                If skillLvlCapExcludeAdvisorLevel < 20 Then
                    newSkill = (skillLvlCapExcludeAdvisorLevel / 20) * newSkill
                End If
                statTotal += newSkill
            End If
            'repeat process for the 3rd leader "essential" skill stat bonus effect for leader skill roll
            '***************************************************************************************************
            If ids(2) > 0 Then
                newSkill = Val(game.Data.StringListObj(vchrID).GetData(
                        0,
                        charId,
                        ids(2)))
                'loop for and get all stat feat effects for this char for this stat
                For o = 0 To game.Data.StringListObj(vstriID).Length
                    charCheck = Val(game.Data.StringListObj(vstriID).Data(o, 0))
                    'if char id of skill feat found...
                    If charCheck = charId Then
                        featId = Val(game.Data.StringListObj(vstriID).Data(o, 1))
                        m = Val(game.Data.StringListObj(vsatiID).GetData3(
                                0,
                                featId,
                                1,
                                1,
                                2,
                                ids(2),
                                3))
                        If m > 0 Then
                            newSkill += m
                        End If
                    End If
                Next
                newSkill /= statCount
                If skillLvlCapExcludeAdvisorLevel < 20 Then
                    newSkill = (skillLvlCapExcludeAdvisorLevel / 20) * newSkill
                End If
                statTotal += newSkill
            End If

            'add the modified skill value to the skill score
            skillScore += i
            'add the leader stat modifiers to the total modified skill score (base and other modifiers)
            skillScore += statTotal
            'skip the relation modifier for skill suitability calls
            If Not IgnoreRelationLevel And Not isSuitabilityCall Then
                'add the relation modifiers to the total modified skill score (base and other modifiers)
                skillScore += charListPos
            End If
            'add to accumulated text if relation modifier different from 0
            If charListPos > 0 Then
                ' This text depends only on charListPos, so it is also written when
                ' IgnoreRelationLevel or isSuitabilityCall kept the modifier out of the score.
                game.EditObj.se1_skillRollTempText += "Leader relation modifier (mods 1d100 roll within 1-100 range) = +" + charListPos.ToString + ". "
            End If
            'add to accumulated text if relation modifier different from 0
            If charListPos < 0 Then
                game.EditObj.se1_skillRollTempText += "Leader relation modifier (mods 1d100 roll within 1-100 range) = " + charListPos.ToString + ". "
            End If
            'now if the skill family id > 0 and family level > 0, check if the skill family level is > skill level
            '(before the modifications above), and then reduce that difference in half and add to the current skill score as a bonus modifier
            If familySkill1 > 0 And familySkill1level > 0 Then
                ' The bonus is half the gap between the family level and the unmodified base
                ' skill, rounded up: family 9 over skill 4 gives Ceiling(2.5) = 3. A family level
                ' at or below the skill gives 0. Unlike the relation and regime modifiers, this
                ' bonus also applies to suitability calls.
                familyBonus = Math.Ceiling(Math.Max(0, familySkill1level - skillLvlCapExcludeAdvisorLevel) / 2)
                skillScore += familyBonus
                'add to accumulated text if skill family modifier different from 0
                If familyBonus > 0 Then
                    game.EditObj.se1_skillRollTempText += "Leader Skill Family bonus = " + familyBonus.ToString + ". "
                End If
            End If
            'if this is not a suitability skill score, go ahead and add regime bonuses
            If Not isSuitabilityCall Then
                'now do regime skill modifiers for dipomacy (skillId = 2) and secret (skillId = 40) - sum possible char regime effect modifiers
                'for diplomacy or secret and add to the modified char skill score like above
                If skillId = 2 Then
                    ' Regime bonuses are looked up by the regime id in replace, and only positive
                    ' values are added.
                    charListPos = Val(game.Data.StringListObj(vshfdID).GetData2(
                        0,
                        replace,
                        1,
                        "dipBonus",
                        2))
                    If charListPos > 0 Then
                        skillScore += charListPos
                        'add to accumulated text if regime skill modifier different from 0
                        game.EditObj.se1_skillRollTempText += "Regime Diplomatic bonus = " + charListPos.ToString + ". "
                    End If
                End If
                If skillId = 40 Then
                    charCheck = Val(game.Data.StringListObj(vshfdID).GetData2(
                        0,
                        replace,
                        1,
                        "secretBonus",
                        2))
                    If charCheck > 0 Then
                        skillScore += charCheck
                        'add to accumulated text if regime skill modifier different from 0
                        game.EditObj.se1_skillRollTempText += "Regime Secret bonus = " + charCheck.ToString + ". "
                    End If
                End If
            End If
            'don't let the skill score drop below 0
            If skillScore < 0 Then
                ' The clamp runs after every modifier, so negative relation or stat shares can
                ' lower the score only as far as 0.
                skillScore = 0
            End If
        End If

        'finally, don't forget to return the value of the final skill score
        Return skillScore

    End Function

    ''' <summary>
    ''' modifies xpGain based on stat feats, char leader xp level and regime feats
    ''' </summary>
    Function Helper_ModifyXPGain(
            ByVal xpGain As Integer,
            ByVal charId As Integer) As Integer
        ' The steps run in a fixed order: stat feat percentages, then the level multiplier, then
        ' the training doubling, so each step scales the result of the one before. 100 xp with one
        ' 10% feat at level 3 gives 110, then 187, then 374 at caste 3 when the regime has feat
        ' 575.
        Dim replace As Integer
        Dim vstriID As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 376, 0, 0))
        Dim vsttiID As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 377, 0, 0))
        Dim vsatiID As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 378, 0, 0))
        Dim vchrID As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 196, 0, 0))
        Dim i As Integer
        Dim j, m, p As Integer

        'first loop for stat feats value check
        For i = 0 To game.Data.StringListObj(vstriID).Length
            'convert the char id field into integer form
            j = Val(game.Data.StringListObj(vstriID).Data(i, 0))
            ' Each matching type 3 row adds its percentage to the already raised value, so two 10%
            ' feats turn 100 into 110 and then 121. A negative percentage lowers the gain.
            If j = charId Then
                'when match found, store the 2nd field of the same row as the stat feat id
                m = Val(game.Data.StringListObj(vstriID).Data(i, 1))
                'get the stat feat type
                replace = Val(game.Data.StringListObj(vsatiID).GetData(
                                 0,
                                 m,
                                 1))
                'if stat feat type = 3 ...
                If replace = 3 Then
                    'grab xp percentage amount in 3rd column for the stat feat
                    p = Val(game.Data.StringListObj(vsatiID).GetData(
                             0,
                             m,
                             3))
                    'then add the percentage of amount from stat feat to the xpgain value
                    xpGain += CInt(xpGain * p / 100)
                End If
            End If
        Next

        'char leader xp rate multiplier
        replace = Val(game.Data.StringListObj(vchrID).GetData(
             0,
             charId,
             1))
        ' A level of 1 or below leaves the gain unchanged. Results are converted back to Integer
        ' by rounding to nearest with halves to even, so 5 * 1.3 = 6.5 becomes 6.
        Select Case replace
            Case Is = 2
                xpGain = xpGain * 1.3
            Case Is = 3
                'bit higher xp
                xpGain = xpGain * 1.7
            Case Is = 4
                'one of the best
                xpGain = xpGain * 2.2
            Case Is >= 5
                'superior xp rate for legends
                xpGain = xpGain * 2.8
        End Select
        'if the regime feat '575 - leader in training' is present, double leadership learning xp for first 2 caste levels only
        replace = Val(game.Data.StringListObj(vchrID).GetData(
                         0,
                         charId,
                         5))
        ' AndAlso skips the regime feat check when the character has no regime id above 0.
        If replace > 0 AndAlso game.EventRelatedObj.CheckHardHasRegimeFeat(replace, 575) > 0 Then
            'first get the current caste level of the char
            p = Val(game.Data.StringListObj(vchrID).GetData(
             0,
             charId,
             6))
            'if the caste is the first or second level, double the char xp gain to bolster leader training for young leader
            If p = 3 Or p = 4 Then
                ' Only caste values 3 and 4 are doubled, and the doubling applies to the gain
                ' after the level multiplier.
                xpGain *= 2
            End If
        End If

        Return xpGain


    End Function

#End Region

End Class
