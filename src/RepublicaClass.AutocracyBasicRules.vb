' Runs one regime's per-turn autocracy rules over the character rows whose ground column equals
' regId and whose relation is 1 to 10. A first pass computes each character's long-term politics
' score from personal, group and regime fist and autocracy values, eases it toward the value
' stored in listLTP, and may randomly raise autocracy, fist, column 48 or column 49. A second pass
' recomputes the regime's tyrannyScore as the percentage of seniority held by characters with a
' 100959 faction row. A third pass uses virtus, salary, role tenure, counter spies and rule 29 to
' add or remove 100959 and 100960 faction rows. The passes share locals such as score and tempA,
' and the first pass reads the tyrannyScore stored before the second pass overwrites it, so trait
' chances follow the previous value.
Partial Public Class RepublicaClass

#Region "Autocracy"

    ''' <summary>
    ''' Various features having to do with the autocracy system of government
    ''' </summary>
    Public Sub Autocracy_BasicRules(ByVal regId As Integer)
        ' --- 
        ' --- DECLARING variables
        ' --- 
        Dim idI As Integer = 0
        ' Locals are shared by all three passes rather than scoped per loop, so values such as
        ' score, tempA and tempB carry over between sections and must be reset where a section
        ' relies on a clean start.
        Dim idL, feudalLevel, charFaction, research, charTech, fanaticLevel, charGround, gainChance, charRelation, charLocation, curVirtus As Integer
        Dim regFanaticLevel, regFeudalLevel, i As Integer
        Dim trueForce As Boolean
        Dim lookupValue, derivedValue, salaryFactor As Integer
        Dim factionId, invFanatic, researchLevel, charAutocracy, grpAutocracy As Integer
        Dim regAutocracy, charOwner, charStat37, charCommerce, grpCommerce, regCommerce, invStat46, charDemocracy, grpDemocracy, regDemocracy As Integer
        Dim fanaticScore, charEnforcement, grpEnforcement, regEnforcement, groupId, charFist, grpFist, regFist, charGovernment, grpGovernment As Integer
        Dim regGovernment, charHeart, grpHeart, regHeart, charStat46, invStat45, charStat19, ltp, charMeritocracy, grpMeritocracy As Integer
        Dim regMeritocracy, charMind, grpMind, regMind, ltpOld, logicN As Integer
        Dim chanceGain As Single
        Dim isInRebelliousFaction As Boolean
        Dim charStat82, charStat35 As Integer
        Dim droneForce As Boolean
        Dim charStat81 As Integer
        Dim charStat39, charStat51, charFanatic, invAgent, charAgent As Integer
        Dim chance As Single
        Dim intelId, currentSystem, ltpValue, privateSalary As Integer
        Dim isEstablishness, isCounterSpy As Boolean
        Dim k, counterSpies, invGainChance As Integer
        ' --- 
        ' --- DATA variables
        ' --- 
        Dim stringName As String = "SE_Data"
        Dim stringPolitics As String = "SE_Politics"
        ' -------- stringlists ------
        Dim listEvents As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(stringName, 200, 0, 0))
        Dim listGroups As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(stringName, 202, 0, 0))
        Dim listCouncil As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(stringName, 143, 0, 0))
        Dim listGovernment As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(stringName, 210, 0, 0))
        Dim listRealms As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(stringName, 306, 0, 0))
        Dim listSystemToDefence As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(stringPolitics, 572, 0, 0))
        Dim listGovernmentWeights As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(stringPolitics, 573, 0, 0))
        Dim listThreats As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(stringName, 169, 0, 0))
        Dim listMilitary As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(stringName, 168, 0, 0))
        Dim listStatistics As Integer = game.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(stringName, 292, 0, 0))
        Dim listMissions As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(stringName, 372, 0, 0))
        Dim listEconomy As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(stringName, 255, 0, 0))
        Dim listCharGovernment As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(stringName, 197, 0, 0))
        Dim listIntelAgents As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(stringName, 189, 0, 0))
        Dim listMissionContacts As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(stringName, 184, 0, 0))
        Dim listSTemp As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(stringName, 185, 0, 0))
        Dim listCharacters As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 196, 0, 0))
        Dim listFaction As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 376, 0, 0))
        Dim listAIData As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 199, 0, 0))
        Dim listLTP As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 340, 0, 0))
        Dim listCharRoles As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 198, 0, 0))
        Dim listIntelligence As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 288, 0, 0))
        Dim listRules As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(stringName, 388, 0, 0))
        ' --- SET variables
        Dim hasRule11, hasRule29, hasRule28 As Boolean
        ' score, tempA and tempB first hold row lookups for rules 11, 28 and 29 of this regime;
        ' FindRow2 gives a row index, so a value above -1 means the rule row exists. Only
        ' hasRule29 gates anything below, and the three variables are then reused as scratch
        ' values.
        Dim score As Integer = CInt(Val(game.Data.StringListObj(listRules).FindRow2(1, 11, 0, regId)))
        Dim tempA As Integer = CInt(Val(game.Data.StringListObj(listRules).FindRow2(1, 28, 0, regId)))
        Dim tempB As Integer = CInt(Val(game.Data.StringListObj(listRules).FindRow2(1, 29, 0, regId)))
        If score > -1 Then hasRule11 = True
        If tempA > -1 Then hasRule28 = True
        If tempB > -1 Then hasRule29 = True
        ' virtus is read once here and drives the join and leave chances in section 5.
        ' tyrannyScore is the value from the previous run, because section 4 rewrites it only
        ' after the trait pass.
        Dim virtus As Integer = CInt(Val(game.Data.StringListObj(listGovernment).GetData2(0, regId, 1, "virtus", 2)))
        Dim tyrannyScore As Integer = CInt(Val(game.Data.StringListObj(listGovernment).GetData2(0, regId, 1, "tyrannyScore", 2)))
        lookupValue = CInt(Val(game.Data.StringListObj(listFaction).FindRow2(0, idI, 1, 100959)))
        lookupValue = CInt(Val(game.Data.StringListObj(listFaction).FindRow2(0, idI, 1, 100959)))
        trueForce = False
        Dim factionMembers As Integer = 0
        Dim charactersOnWorld As Integer = 0
        ' --- ------ ------ ------ ------ ------ ------ ------ ------ ------ ------ ------
        ' --- ------ ------ 1) long term politics and gaining traits ------ ------ ------
        ' --- ------ ------ ------ ------ ------ ------ ------ ------ ------ ------ ------
        For i = 0 To game.Data.StringListObj(listCharacters).Length Step 1
            ' Columns read here: 0 is the character id, 42 the faction, 5 the ground (world) and 6
            ' the relation. The same ground and relation filter is repeated in every pass.
            idI = CInt(Val(game.Data.StringListObj(listCharacters).Data(i, 0)))
            charFaction = CInt(Val(game.Data.StringListObj(listCharacters).Data(i, 42)))
            factionId = charFaction
            charGround = CInt(Val(game.Data.StringListObj(listCharacters).Data(i, 5)))
            charRelation = CInt(Val(game.Data.StringListObj(listCharacters).Data(i, 6)))
            If charGround = regId And (charRelation > 0 And charRelation <= 10) Then ' character on this ground(world)
                charactersOnWorld += 1
                idL = CInt(Val(game.Data.StringListObj(listCharacters).Data(i, 1)))
                curVirtus = CInt(Val(game.Data.StringListObj(listCharacters).Data(i, 8)))
                feudalLevel = CInt(Val(game.Data.StringListObj(listCharacters).Data(i, 39)))
                fanaticLevel = CInt(Val(game.Data.StringListObj(listCharacters).Data(i, 49)))
                charTech = CInt(Val(game.Data.StringListObj(listCharacters).Data(i, 48)))
                research = CInt(Val(game.Data.StringListObj(listCharacters).Data(i, 47)))
                gainChance = CInt(Val(game.Data.StringListObj(listCharacters).Data(i, 51)))
                logicN = CInt(Val(game.Data.StringListObj(listAIData).GetData2(0, idI, 1, 17, 2)))
                droneForce = False
                ' A row for this character under key 100959 in listFaction sets droneForce. Later
                ' this raises the politics score and puts a floor under the trait chance.
                If CInt(Val(game.Data.StringListObj(listFaction).FindRow2(0, idI, 1, 100959))) > -1 Then
                    droneForce = True
                    factionMembers += 1
                End If
                ' A row under key 100960 sets isInRebelliousFaction. This takes precedence over
                ' droneForce in the score multipliers below.
                isInRebelliousFaction = False : If CInt(Val(game.Data.StringListObj(listFaction).FindRow2(0, idI, 1, 100960))) > -1 Then isInRebelliousFaction = True
                ' ltpOld is the smoothed score from the previous run. It is 0 when no row exists
                ' yet, and then the new score is taken directly, without easing.
                ltpOld = CInt(Val(game.Data.StringListObj(listLTP).GetData2(0, idI, 1, "ltp", 2)))
                ltp = 0
                charStat81 = CInt(Val(game.Data.StringListObj(listCharacters).Data(i, 81)))
                charStat82 = CInt(Val(game.Data.StringListObj(listCharacters).Data(i, 82)))
                ' Values prefixed inv are 100 minus the stored column, so a low column 45, 46 or
                ' 49 yields a high contribution.
                invStat45 = 100 - CInt(Val(game.Data.StringListObj(listCharacters).Data(i, 45)))
                charStat19 = CInt(Val(game.Data.StringListObj(listCharacters).Data(i, 19)))
                invFanatic = 100 - CInt(Val(game.Data.StringListObj(listCharacters).Data(i, 49)))
                charStat35 = CInt(Val(game.Data.StringListObj(listCharacters).Data(i, 35)))
                researchLevel = CInt(Val(game.Data.StringListObj(listCharacters).Data(i, 47)))
                fanaticScore = CInt(Val(game.Data.StringListObj(listCharacters).Data(i, 49)))
                invStat46 = 100 - CInt(Val(game.Data.StringListObj(listCharacters).Data(i, 46)))
                charStat37 = CInt(Val(game.Data.StringListObj(listCharacters).Data(i, 37)))
                charStat46 = CInt(Val(game.Data.StringListObj(listCharacters).Data(i, 46)))
                charStat51 = CInt(Val(game.Data.StringListObj(listCharacters).Data(i, 51)))
                charStat39 = CInt(Val(game.Data.StringListObj(listCharacters).Data(i, 39)))
                charOwner = CInt(Val(game.Data.StringListObj(listCharacters).Data(i, 1)))
                ' regime politics
                regMeritocracy = CInt(Val(game.Data.StringListObj(listGovernment).GetData2(0, regId, 1, "meritocracy", 2)))
                regDemocracy = CInt(Val(game.Data.StringListObj(listGovernment).GetData2(0, regId, 1, "democracy", 2)))
                regAutocracy = CInt(Val(game.Data.StringListObj(listGovernment).GetData2(0, regId, 1, "autocracy", 2)))
                regEnforcement = CInt(Val(game.Data.StringListObj(listGovernment).GetData2(0, regId, 1, "enforcement", 2)))
                regCommerce = CInt(Val(game.Data.StringListObj(listGovernment).GetData2(0, regId, 1, "commerce", 2)))
                regGovernment = CInt(Val(game.Data.StringListObj(listGovernment).GetData2(0, regId, 1, "government", 2)))
                regMind = CInt(Val(game.Data.StringListObj(listGovernment).GetData2(0, regId, 1, "mind", 2)))
                regFist = CInt(Val(game.Data.StringListObj(listGovernment).GetData2(0, regId, 1, "fist", 2)))
                regHeart = CInt(Val(game.Data.StringListObj(listGovernment).GetData2(0, regId, 1, "heart", 2)))
                ' character politics
                charMeritocracy = CInt(Val(game.Data.StringListObj(listCharGovernment).GetData2(0, idI, 1, "meritocracy", 2)))
                charDemocracy = CInt(Val(game.Data.StringListObj(listCharGovernment).GetData2(0, idI, 1, "democracy", 2)))
                charAutocracy = CInt(Val(game.Data.StringListObj(listCharGovernment).GetData2(0, idI, 1, "autocracy", 2)))
                charEnforcement = CInt(Val(game.Data.StringListObj(listCharGovernment).GetData2(0, idI, 1, "enforcement", 2)))
                charCommerce = CInt(Val(game.Data.StringListObj(listCharGovernment).GetData2(0, idI, 1, "commerce", 2)))
                charGovernment = CInt(Val(game.Data.StringListObj(listCharGovernment).GetData2(0, idI, 1, "government", 2)))
                charMind = CInt(Val(game.Data.StringListObj(listCharGovernment).GetData2(0, idI, 1, "mind", 2)))
                charFist = CInt(Val(game.Data.StringListObj(listCharGovernment).GetData2(0, idI, 1, "fist", 2)))
                charHeart = CInt(Val(game.Data.StringListObj(listCharGovernment).GetData2(0, idI, 1, "heart", 2)))
                ' group politics
                groupId = CInt(Val(game.Data.StringListObj(listCharacters).Data(i, 13)))
                ' Only grpFist and grpAutocracy feed the score, so those two are zeroed when the
                ' character has no group. The other group values keep whatever the previous
                ' character left.
                If groupId > 0 Then
                    grpMeritocracy = CInt(Val(game.Data.StringListObj(listGroups).GetData2(0, groupId, 1, "meritocracy", 2)))
                    grpDemocracy = CInt(Val(game.Data.StringListObj(listGroups).GetData2(0, groupId, 1, "democracy", 2)))
                    grpAutocracy = CInt(Val(game.Data.StringListObj(listGroups).GetData2(0, groupId, 1, "autocracy", 2)))
                    grpEnforcement = CInt(Val(game.Data.StringListObj(listGroups).GetData2(0, groupId, 1, "enforcement", 2)))
                    grpCommerce = CInt(Val(game.Data.StringListObj(listGroups).GetData2(0, groupId, 1, "commerce", 2)))
                    grpGovernment = CInt(Val(game.Data.StringListObj(listGroups).GetData2(0, groupId, 1, "government", 2)))
                    grpMind = CInt(Val(game.Data.StringListObj(listGroups).GetData2(0, groupId, 1, "mind", 2)))
                    grpFist = CInt(Val(game.Data.StringListObj(listGroups).GetData2(0, groupId, 1, "fist", 2)))
                    grpHeart = CInt(Val(game.Data.StringListObj(listGroups).GetData2(0, groupId, 1, "heart", 2)))
                Else
                    grpFist = 0 : grpAutocracy = 0
                End If
                ' --- long term politics score
                score = fanaticScore + invStat46 + charTech
                tempA = 0
                tempB = 0
                ' Personal fist and autocracy count only above 3, at 34 points per level, and only
                ' the larger of the two is added. For example, fist 5 gives 68 and autocracy 4
                ' gives 34, so 68 is added.
                If charFist > 3 Then tempA = (charFist - 3) * 34
                If charAutocracy > 3 Then tempB = (charAutocracy - 3) * 34
                score += Math.Max(tempA, tempB)
                tempA = 0
                tempB = 0
                ' The group's fist and autocracy use the same rule: 34 points per level above 3,
                ' and only the larger counts.
                If grpFist > 3 Then tempA = (grpFist - 3) * 34
                If grpAutocracy > 3 Then tempB = (grpAutocracy - 3) * 34
                score += Math.Max(tempA, tempB)
                ' The regime's fist and autocracy are added raw, larger of the two, without the
                ' above-3 threshold.
                score += Math.Max(regFist, regAutocracy)
                ' Dividing by 6 averages the parts; CInt rounds half to even. For example, 60 + 60
                ' + 30 + 68 + 0 + 30 = 248, and 248 / 6 ≈ 41.3 gives 41.
                score = CInt(score / 6)
                ' Members of 100960 get score × 4 + 20 and members of 100959 get score × 2 + 10,
                ' so 41 becomes 184 or 92 before clamping. Non-members instead lose half and 10
                ' for each of columns 81 and 82 that is at least 66. With both stats high, 41
                ' becomes 10 and then -5, which clamps to 0.
                If isInRebelliousFaction Then
                    score *= 4
                    score += 20
                ElseIf droneForce Then
                    score *= 2
                    score += 10
                Else
                    If charStat81 >= 66 Then
                        score = CInt(score / 2)
                        score -= 10
                    End If
                    If charStat82 >= 66 Then
                        score = CInt(score / 2)
                        score -= 10
                    End If
                End If
                ' Clamping to 0–100 makes ltp a percentage. score keeps this unsmoothed target and
                ' is used again below to pick which trait grows.
                If score < 0 Then score = 0
                If score > 100 Then score = 100
                ltp = score
                ' the score moves slowly towards its new value
                If ltpOld > 0 Then
                    If ltp > ltpOld Then
                        ltp = Math.Min(ltp, ltpOld + Math.Min(3, Math.Max(1, CInt(ltp * 0.05))))
                    ElseIf ltp < ltpOld Then
                        ltp = Math.Max(ltp, ltpOld - Math.Max(1, CInt(ltpOld * 0.05)))
                    End If
                End If
                game.Data.StringListObj(listLTP).SetData2(0, idI, 1, "ltp", 2, ltp, True)
                ' --- chance of gaining a trait
                chanceGain = CSng(Math.Sqrt(Math.Max(1, tyrannyScore)))
                If tyrannyScore < 1 Then chanceGain = 0.0F
                ' The smoothed ltp scales the chance: 20 or less gives none, 21–30 gives a
                ' quarter, 31–40 gives half, 41–59 leaves it unchanged, and 60 or more multiplies
                ' by (ltp - 40) / 10. For example, ltp 70 turns 7 into 21.
                If ltp <= 20 Then
                    chanceGain = 0.0F
                ElseIf ltp <= 30 Then
                    chanceGain *= 0.25F
                ElseIf ltp <= 40 Then
                    chanceGain *= 0.5F
                ElseIf ltp >= 60 Then
                    chanceGain *= CSng((ltp - 40) / 10)
                End If
                ' These floors apply even when tyranny or ltp zeroed the chance. A 100959 member
                ' keeps at least 2 percent and a 100960 member at least 4; the second floor is
                ' applied last, so it wins.
                If droneForce Then chanceGain = Math.Max(2.0F, chanceGain)
                If isInRebelliousFaction Then chanceGain = Math.Max(4.0F, chanceGain)
                ' Next(1, 101) returns 1 to 100, so chanceGain acts as a percentage.
                If DrawMod.RandyNumber.Next(1, 101) <= chanceGain Then
                    tempA = DrawMod.RandyNumber.Next(0, 100)
                    ' The unsmoothed target chooses the trait: up to 25 raises autocracy, up to 50
                    ' raises fist, up to 75 raises tech (col 48), and above that raises fanatic
                    ' (col 49).
                    If score <= 25 Then
                        ' An unset value (below 1) starts at 3, so the first gain gives 4. The
                        ' level is capped at 6 before it is written to listCharGovernment.
                        If charAutocracy < 1 Then charAutocracy = 3
                        charAutocracy += 1
                        If charAutocracy > 6 Then charAutocracy = 6
                        game.Data.StringListObj(listCharGovernment).SetData2(0, idI, 1, "autocracy", 2, charAutocracy, True)
                    ElseIf score <= 50 Then
                        If charFist < 1 Then charFist = 3
                        charFist += 1
                        If charFist > 6 Then charFist = 6
                        game.Data.StringListObj(listCharGovernment).SetData2(0, idI, 1, "fist", 2, charFist, True)
                    ElseIf score <= 75 Then
                        ' Tech below 80 gains 5 to 14 and tech from 80 to 89 gains 1 to 4, since
                        ' Next's upper bound is exclusive. Tech of 90 or more stays unchanged and
                        ' is capped at 100.
                        If charTech < 80 Then
                            charTech += DrawMod.RandyNumber.Next(5, 15)
                        ElseIf charTech < 90 Then
                            charTech += DrawMod.RandyNumber.Next(1, 5)
                        End If
                        If charTech > 100 Then charTech = 100
                        game.Data.StringListObj(listCharacters).Data(i, 48) = charTech.ToString()
                    Else
                        ' Fanatic follows the same growth bands as tech and is written back to
                        ' column 49 as text.
                        If fanaticScore < 80 Then
                            fanaticScore += DrawMod.RandyNumber.Next(5, 15)
                        ElseIf fanaticScore < 90 Then
                            fanaticScore += DrawMod.RandyNumber.Next(1, 5)
                        End If
                        If fanaticScore > 100 Then fanaticScore = 100
                        game.Data.StringListObj(listCharacters).Data(i, 49) = fanaticScore.ToString()
                    End If
                End If
            End If
        Next
        ' --- ------ ------ ------ ------ ------ ------ ------ ------ ------ ------ ------
        ' --- ------ ------ ------ ------ Section 4) determine tyranny score  ------ ------ ------ ------
        ' --- ------ ------ ------ ------ ------ ------ ------ ------ ------ ------ ------
        ' --- reset variables
        score = 0
        ' These resets matter because score and tempA accumulate in the loop below. tyrannyScore
        ' is zeroed so that a regime with no seniority stores 0.
        tempA = 0
        tempB = 0
        tyrannyScore = 0
        For i = 0 To game.Data.StringListObj(listCharacters).Length Step 1
            idI = CInt(Val(game.Data.StringListObj(listCharacters).Data(i, 0)))
            charGround = CInt(Val(game.Data.StringListObj(listCharacters).Data(i, 5)))
            charRelation = CInt(Val(game.Data.StringListObj(listCharacters).Data(i, 6)))
            If charGround = regId And (charRelation > 0 And charRelation <= 10) Then
                lookupValue = CInt(Val(game.Data.StringListObj(listFaction).FindRow2(0, idI, 1, 100959)))
                ' tempA sums the seniority ranking of every character on this world, and score
                ' sums it only for characters with a 100959 row.
                derivedValue = game.EventRelatedObj.Helper_GetCharacterSeniorityRanking(regId, idI, 0)
                tempA += derivedValue
                If lookupValue > -1 Then score += derivedValue
            End If
        Next
        ' tyrannyScore is the member share as a percentage. For example, 50 of 200 seniority gives
        ' 25. When total seniority is 0, the division is skipped and 0 is stored.
        If tempA > 0 Then
            score = CInt(100 * (score / tempA))
            tyrannyScore = score
        End If
        game.Data.StringListObj(listGovernment).SetData2(0, regId, 1, "tyrannyScore", 2, tyrannyScore, True)
        ' --- ------ ------ ------ ------ ------ ------ ------ ------ ------ ------ ------
        ' --- ------ ------ ------ ------ 5) joining and leaving factions  ------ ------ ------ ------
        ' --- ------ ------ ------ ------ ------ ------ ------ ------ ------ ------ ------
        regFeudalLevel = CInt(Val(game.Data.StringListObj(listGovernment).GetData2(0, regId, 1, "feudalLevel", 2)))
        regFanaticLevel = CInt(Val(game.Data.StringListObj(listGovernment).GetData2(0, regId, 1, "fanaticLevel", 2)))
        For i = 0 To game.Data.StringListObj(listCharacters).Length Step 1
            idI = CInt(Val(game.Data.StringListObj(listCharacters).Data(i, 0)))
            charGround = CInt(Val(game.Data.StringListObj(listCharacters).Data(i, 5)))
            charRelation = CInt(Val(game.Data.StringListObj(listCharacters).Data(i, 6)))
            charLocation = CInt(Val(game.Data.StringListObj(listCharacters).Data(i, 7)))
            ' charAgent is column 46, and invAgent = 100 - charAgent lowers the leave score in the
            ' last branch.
            charAgent = CInt(Val(game.Data.StringListObj(listCharacters).Data(i, 46)))
            invAgent = 100 - charAgent
            charFanatic = CInt(Val(game.Data.StringListObj(listCharacters).Data(i, 49)))
            If charGround = regId And (charRelation > 0 And charRelation <= 10) Then
                isCounterSpy = False
                ' isCounterSpy and isEstablishness use the same 100959 and 100960 keys as
                ' droneForce and isInRebelliousFaction in the first pass. They pick which of the
                ' three branches at the end applies.
                If CInt(Val(game.Data.StringListObj(listFaction).FindRow2(0, idI, 1, 100959))) > -1 Then
                    isCounterSpy = True
                    factionMembers += 1
                End If
                isEstablishness = False : If CInt(Val(game.Data.StringListObj(listFaction).FindRow2(0, idI, 1, 100960))) > -1 Then isEstablishness = True
                ' ltpValue is the smoothed score just written by the first pass.
                ltpValue = CInt(Val(game.Data.StringListObj(listLTP).GetData2(0, idI, 1, "ltp", 2)))
                ' --- base chance from regime virtus
                chance = 1.0F
                If virtus < 400 Then
                    chance = CInt((750 - virtus) / 15)
                ElseIf virtus < 500 Then
                    chance = CInt((750 - virtus) / 20)
                ElseIf virtus < 600 Then
                    chance = CInt((750 - virtus) / 25)
                ElseIf virtus < 700 Then
                    chance = CInt((750 - virtus) / 50)
                Else
                    chance = CInt((750 - virtus) / 100)
                End If
                ' Multiplying by ltp/50 twice scales by its square. ltp 50 leaves the chance
                ' unchanged, 25 quarters it, and 100 quadruples it.
                chance = chance * ltpValue / 50.0F
                chance = chance * ltpValue / 50.0F
                ' --- salary paid compared to private salary
                privateSalary = CInt(Val(game.Data.StringListObj(listStatistics).GetData4(0, "Economy", 1, game.Data.Turn.ToString(), 2, "Private Salary mCr", 3, game.Data.Round.ToString(), 4)))
                lookupValue = CInt(Val(game.Data.StringListObj(listLTP).GetData2(0, idI, 1, "salaryPaid", 2)))
                If privateSalary < 5 Then privateSalary = 5
                ' salaryFactor is the fourth root of salaryPaid × 1000 / privateSalary, rounded,
                ' minus 5, and never below 1. For example, 50 paid against 10 gives 5000, whose
                ' fourth root ≈ 8.4 rounds to 8, minus 5 gives 3. The chance then becomes 0.8/3 +
                ' 0.2 ≈ 0.47 of itself.
                derivedValue = CInt(lookupValue * 1000 / privateSalary)
                If 1 > derivedValue Then derivedValue = 1
                salaryFactor = CInt(Math.Sqrt(Math.Sqrt(derivedValue)))
                salaryFactor -= 5
                If 1 > salaryFactor Then salaryFactor = 1
                If salaryFactor > 1 Then
                    chance = CSng(chance * 0.8 / salaryFactor) + CSng(chance * 0.2)
                End If
                ' --- earliest round of a role
                lookupValue = 0
                For k = 0 To game.Data.StringListObj(listCharRoles).Length Step 1
                    If CInt(Val(game.Data.StringListObj(listCharRoles).Data(k, 0))) = idI AndAlso CInt(Val(game.Data.StringListObj(listCharRoles).Data(k, 1))) > 0 AndAlso (CInt(Val(game.Data.StringListObj(listCharRoles).Data(k, 1))) < lookupValue Or lookupValue = 0) Then
                        lookupValue = CInt(Val(game.Data.StringListObj(listCharRoles).Data(k, 1)))
                    End If
                Next
                If lookupValue > 0 Then
                    ' Tenure counts the current round. Under 5 rounds blocks joining, under 10
                    ' keeps 20%, under 20 keeps 45%, under 40 keeps 70%, and 40 or more has no
                    ' effect. For example, a first role in round 12 and current round 20 gives 9,
                    ' so 20% is kept.
                    derivedValue = game.Data.Round + 1 - lookupValue
                    If derivedValue > 0 Then
                        If derivedValue < 5 Then
                            chance = 0.0F
                        ElseIf derivedValue < 10 Then
                            chance = CSng(chance * 0.2)
                        ElseIf derivedValue < 20 Then
                            chance = CSng(chance * 0.45)
                        ElseIf derivedValue < 40 Then
                            chance = CSng(chance * 0.7)
                        End If
                    End If
                End If
                ' --- counter spies
                intelId = game.EventRelatedObj.checkHardcodedIF(26, charRelation, charLocation, regId, -1)
                If intelId > 0 Then
                    counterSpies = CInt(Val(game.Data.StringListObj(listIntelligence).GetData3(0, regId, 1, intelId, 2, "counterSpies", 3)))
                    If counterSpies > 0 Then
                        ' Adding 1 and then mixing 66% of chance / √count with 33% of chance, done
                        ' twice, damps the chance. For example, 3 spies become 4, each step keeps
                        ' 0.66 of the chance, and two steps leave about 0.44.
                        counterSpies += 1
                        chance = CSng(chance * 0.66 / Math.Sqrt(counterSpies)) + CSng(chance * 0.33)
                        chance = CSng(chance * 0.66 / Math.Sqrt(counterSpies)) + CSng(chance * 0.33)
                    End If
                End If
                currentSystem = CInt(Val(game.Data.StringListObj(listGovernment).GetData2(0, regId, 1, "currentSystem", 2)))
                ' When currentSystem is 9, the chance is quartered and floored to a whole number.
                If currentSystem = 9 Then
                    chance = CInt(Math.Floor(chance / 4.0F))
                End If
                ' Characters without a 100959 row may join it. The chance is forced to 0 unless
                ' rule 29 exists for this regime.
                If Not isCounterSpy Then
                    If Not hasRule29 Then chance = 0.0F
                    ' Next(0, 1000) against chance × 10 reads the chance as a percentage at 0.1
                    ' precision, so a chance of 8 succeeds on 80 of 1000 rolls. Because And binds
                    ' tighter than Or, the second condition needs trueForce and a roll above 500
                    ' together.
                    If DrawMod.RandyNumber.Next(0, 1000) < chance * 10.0F Or trueForce And DrawMod.RandyNumber.Next(0, 1000) > 500 Then
                        game.Data.StringListObj(listFaction).AddRowWithData(idI.ToString(), "100959", "0")
                    End If
                ElseIf Not isEstablishness Then
                    chance = CInt((400 - virtus) / 100)
                    chance = chance * ltpValue / 50.0F
                    ' invGainChance is 100 minus column 51. It is applied squared through two
                    ' divisions by 50, so column 51 at 50 leaves the chance unchanged and at 0
                    ' quadruples it.
                    invGainChance = 100 - CInt(Val(game.Data.StringListObj(listCharacters).Data(i, 51)))
                    chance = chance * invGainChance / 50.0F
                    chance = chance * invGainChance / 50.0F
                    If Not hasRule29 Then chance = 0.0F
                    If DrawMod.RandyNumber.Next(0, 1000) < chance * 10.0F Then
                        game.Data.StringListObj(listFaction).AddRowWithData(idI.ToString(), "100960", "0")
                    End If
                ElseIf isEstablishness Then
                    ' --- chance of leaving the faction
                    score = CInt(virtus / 10)
                    score -= CInt(charFanatic / 4)
                    score -= CInt(invAgent / 4)
                    score += regFeudalLevel * 10
                    score += regFanaticLevel * 10
                    ' Only the part above 80 is a leave chance. Next(1, 100) returns 1 to 99, so a
                    ' score of 90 leaves on 10 of 99 rolls, and the 100960 row found for this
                    ' character is removed.
                    If score > 80 Then
                        tempA = score - 80
                        If DrawMod.RandyNumber.Next(1, 100) <= tempA Then
                            tempB = CInt(Val(game.Data.StringListObj(listFaction).FindRow2(0, idI, 1, 100960)))
                            game.Data.StringListObj(listFaction).RemoveRow(tempB)
                        End If
                    End If
                End If
            End If
        Next
    End Sub
#End Region


End Class
