Option Strict On

Imports System.Math

Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Returns a percentage that scales an army commander's training XP limit. It starts at 100 and
    ''' moves by half the distance of the commander's column-20 skill from 50. If no commander is
    ''' found it returns 50. Examples: skill 30 gives 100 - CInt(20 / 2) = 90. Skill 0 gives 75,
    ''' skill 100 gives 125, and skill 50 gives exactly 100.
    ''' </summary>
    Function Helper_GetArmyCommanderTraingXpLimitModifierPercentage(regId As Integer, historicalId As Integer) As Integer
        Dim skill As Integer
        Dim counter As Integer

        Dim sList1 As String = "SE_Data"
        Dim boni As Integer
        ' The "SE_Data" id 196 table is the leader table the other methods here also read. Its
        ' rows are keyed by character id in column 0.
        Dim stringlistId1 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sList1, 196, 0, 0))

        ' Only a result above 0 is treated as a leader row. Zero or a negative value falls through
        ' to the 50 percent penalty below.
        counter = Helper_GetCharacterId(regId, 3, historicalId, -1, -1)

        'count boni
        boni = 100

        If counter > 0 Then
            'get skill value
            skill = CInt(Val(game.Data.StringListObj(stringlistId1).GetData(0, counter, 20)))
            'collect skill bonus
            If skill < 50 Then
                ' CInt rounds halves to even, so an odd distance can round either way. Skill 19
                ' gives 100 - CInt(15.5) = 84, and skill 81 gives 100 + CInt(15.5) = 116.
                boni = 100 - CInt((50 - skill) / 2)
            ElseIf skill > 50 Then
                boni = 100 + CInt((skill - 50) / 2)
            End If
        Else
            'no army commander assigned to these units?
            boni = 50
        End If

        Helper_GetArmyCommanderTraingXpLimitModifierPercentage = boni

    End Function

    ''' <summary>
    ''' Builds a 0 to 100 relation score for one character toward regime regId and returns it with a
    ''' line-by-line explanation in texty. First it makes a weighted average of parts: loyalty,
    ''' effective job prestige, troop morale or populace happiness depending on the character type,
    ''' and affiliation counted twice. It then applies social standing, faction happiness, advisor
    ''' friction, salary, word score and an inner-circle boost, and finally clamps the result.
    ''' </summary>
    Function Helper_GetCharacterNaturalRelationPoint(ByVal regId As Integer, ByVal charId As Integer) As FunctionFeedback
        ' counts a character's perception of the gov regime
        ' based on loyalty, prestige, paired values
        ' as well as salary, social standing and word score

        Dim sList As String = "SE_Data"
        ' The return object is created first and only filled at the very end, so an early
        ' exception leaves the caller with nothing.
        Helper_GetCharacterNaturalRelationPoint = New FunctionFeedback

        Dim row As Integer
        Dim value As Integer
        Dim type As Integer
        Dim delta As Integer
        Dim feedback As Integer
        Dim amount As Integer
        Dim targety As Integer
        Dim texty As String = ""
        Dim dat As String
        Dim counter As Integer
        Dim factor As Integer
        Dim total As Integer
        Dim temp As Integer

        Dim factionId As Integer
        Dim loyalty As Integer
        Dim trait46 As Integer
        Dim trait47 As Integer
        Dim trait49 As Integer
        Dim jobPrestige As Integer
        Dim salary As Integer
        Dim salaryAmount As Integer
        Dim salaryBase As Integer
        Dim salaryEffect As Integer
        Dim friction As Integer
        Dim advisorId As Integer
        Dim happy As Integer

        Dim leaderStringlist As Integer
        Dim populaceStringlist As Integer
        Dim regimeStringlist As Integer
        Dim diversityStringlist As Integer
        Dim salaryStringlist As Integer
        Dim factionStringlist As Integer
        Dim seniorityStringlist As Integer

        Dim opposite1 As String
        Dim opposite2 As String
        Dim cR1 As Integer
        Dim cR2 As Integer
        Dim position As Integer

        Dim word As Integer
        Dim myList As SimpleList
        Dim nRatings As SimpleList
        Dim capOwners As SimpleStringList
        Dim incomeT As Integer
        Dim salesT As Integer
        Dim mytype As Integer
        Dim targetId As Integer
        Dim vimp As Integer
        Const maxvimp As Integer = 700
        Dim temp1f As Single
        Dim factorF As Single
        Dim standingSensitivity As Integer
        Dim standingRank As Integer
        Dim seniorityRank As Integer
        Dim rankBoni As Integer
        Dim adjusted As Integer
        Dim boost As Integer
        Dim rank As Integer
        Dim regime As Integer
        Dim influence As Integer
        Dim contactBonus As Boolean

        'get stringlist references
        leaderStringlist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sList, 196, 0, 0))
        ' All seven tables are resolved again on every call. Each variable is only a list index
        ' into game.Data.StringListObj.
        populaceStringlist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sList, 160, 0, 0))
        regimeStringlist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sList, 210, 0, 0))
        diversityStringlist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sList, 197, 0, 0))
        salaryStringlist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sList, 364, 0, 0))
        factionStringlist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sList, 200, 0, 0))
        seniorityStringlist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sList, 376, 0, 0))

        'get tax values
        incomeT = CInt(Val(game.Data.StringListObj(regimeStringlist).GetData2(0, regId, 1, "incomeTax", 2)))
        ' These income and sales tax percentages are only used later to turn the gross salary into
        ' net pay.
        salesT = CInt(Val(game.Data.StringListObj(regimeStringlist).GetData2(0, regId, 1, "salesTax", 2)))

        myList = New SimpleList

        'get needed properties
        row = charId
        ' Every leader column is read from the row whose column 0 equals charId. Type 3 and type
        ' 10 switch on the morale and happiness parts below, and targetId is read according to
        ' that type.
        mytype = CInt(Val(game.Data.StringListObj(leaderStringlist).GetData(0, charId, 6)))
        targetId = CInt(Val(game.Data.StringListObj(leaderStringlist).GetData(0, charId, 7)))
        factionId = CInt(Val(game.Data.StringListObj(leaderStringlist).GetData(0, charId, 13)))
        loyalty = CInt(Val(game.Data.StringListObj(leaderStringlist).GetData(0, charId, 19)))
        trait46 = CInt(Val(game.Data.StringListObj(leaderStringlist).GetData(0, charId, 46)))
        trait47 = CInt(Val(game.Data.StringListObj(leaderStringlist).GetData(0, charId, 47)))
        trait49 = CInt(Val(game.Data.StringListObj(leaderStringlist).GetData(0, charId, 49)))

        salary = 0
        ' The salary level in column 83 is only read when the numeric Designer value is at least
        ' 220. Otherwise it stays 0 and the level multipliers further down are skipped.
        If CInt(Val(game.Data.Designer)) >= 220 Then
            salary = CInt(Val(game.Data.StringListObj(leaderStringlist).GetData(0, charId, 83)))
        End If

        'LOYALTY ###################################################################################################
        delta = loyalty
        ' total and factor form a weighted average. Each part adds its value times its weight to
        ' total and its weight to factor. Loyalty, prestige and affiliation always add 4 to
        ' factor, so the later division never hits zero.
        total += delta
        factor += 1
        texty += "1 Part: Loyalty (" + delta.ToString + ")" + vbNewLine

        'JOB PRESTIGE ##############################################################################################
        jobPrestige = Helper_Get_Job_Prestige(mytype, charId, -1)
        ' Example: prestige 80 becomes 60, and with trait47 at 30, delta = 75 - 30 + 60 = 105.
        ' Without politics that is capped to 100; with politics it stays 105.
        value = CInt(jobPrestige * 0.75)
        delta = 75 - trait47 + value

        'check for politics flag set
        If Helper_PolticsEnabled() = False And delta > 100 Then
            delta = 100
        End If

        total += delta
        factor += 1
        If Helper_PolticsEnabled() = False Then
            texty += "1 Part: Job Prestige (" + delta.ToString + ")" + vbNewLine
        Else
            texty += "1 Part: 'effective' Job Prestige (" + delta.ToString + ")." + vbNewLine + "('raw' Job Prestige is " + jobPrestige.ToString + ")" + vbNewLine
        End If

        'AVERAGE MORALE of Troops led ##############################################################################
        If mytype = 3 Then
            ' targetId is a historical unit id for army leaders. It is resolved to a unit index so
            ' the loop can match that unit and every unit whose HQ is that unit, which covers one
            ' level of subordinates only.
            value = game.HandyFunctionsObj.GetHistoricalUnitByID(targetId)
            type = game.HandyFunctionsObj.GetUnitByHistorical(value)

            ' count average morale
            amount = 0
            feedback = 0

            ' The loop runs up to UnitCounter inclusive.
            For counter = 0 To game.Data.UnitCounter Step 1
                If counter = type Or game.Data.UnitObj(counter).HQ = type Then
                    amount += game.HandyFunctionsObj.GetAverageMor(counter) * game.HandyFunctionsObj.GetPowerPtsAbsolute(counter, False, True)
                    feedback += game.HandyFunctionsObj.GetPowerPtsAbsolute(counter, False, True)
                End If
            Next
            ' Morale is averaged by weighting each unit with its absolute power points. Example:
            ' morale 60 with 10 points and morale 40 with 30 points gives (600 + 1200) / 40 = 45.
            ' With no power at all the part counts as 0 morale but still adds a weight of 1.
            If feedback > 0 Then
                amount = CInt(amount / feedback)
            Else
                amount = 0
            End If

            delta = amount

            total += delta
            factor += 1
            texty += "1 Part: Average Morale of Troops (" + delta.ToString + ")" + vbNewLine
        End If

        'AVERAGE POPULACE HAPPINESS ################################################################################
        If mytype = 10 Then
            ' The variables are reused here: value holds populace happiness, type holds worker
            ' happiness, amount holds the population count, and feedback holds the worker count.
            value = CInt(Val(game.Data.StringListObj(populaceStringlist).GetData2(0, targetId, 1, "popHapiness", 2)))
            type = CInt(Val(game.Data.StringListObj(populaceStringlist).GetData2(0, targetId, 1, "workerHapiness", 2)))
            amount = CInt(Val(game.Data.StringListObj(populaceStringlist).GetData2(0, targetId, 1, "pop", 2)))
            'workers
            feedback = CInt(Val(game.Data.StringListObj(populaceStringlist).GetData2(0, targetId, 1, "worker", 2)))

            If amount + feedback > 0 Then
                ' This is a head-count weighted blend. Example: 300 people at 70 and 100 workers
                ' at 40 gives 25000 / 400 = 62.5, which CInt rounds to 62. When both counts are
                ' zero the whole part is skipped and factor does not grow.
                happy = CInt((value * amount + type * feedback) / (amount + feedback))
                delta = happy

                total += delta
                factor += 1
                texty += "1 Part: Average Happiness of Populace (" + delta.ToString + ")" + vbNewLine
            End If
        End If

        'AFFILIATION: leader's paired values compared with the regime's position on each axis ######################
        delta = 50

        ' Affiliation starts neutral at 50. Each row of the diversity table whose column 0 is this
        ' character holds an axis name in column 1 and a vote type in column 2. Each such row then
        ' pushes delta up or down depending on where the regime sits on that axis.
        For counter = 0 To game.Data.StringListObj(diversityStringlist).Length Step 1

            targety = CInt(Val(game.Data.StringListObj(diversityStringlist).Data(counter, 0)))

            If targety = charId Then

                'get axis and vote
                dat = game.Data.StringListObj(diversityStringlist).Data(counter, 1)
                type = CInt(Val(game.Data.StringListObj(diversityStringlist).Data(counter, 2)))

                'get regime position on this axis
                amount = CInt(Val(game.Data.StringListObj(regimeStringlist).GetData2(0, regId, 1, dat, 2)))

                ' The nine known axes form three triads. For these, the regime's position is its
                ' value on the axis minus the larger of the other two, clamped to plus or minus
                ' 30. Example: mind 60, fist 40, heart 55 gives Min(20, 5) = 5. Any other axis
                ' name uses value minus 50 with no clamp.
                opposite1 = ""
                opposite2 = ""
                If dat = "mind" Then
                    opposite1 = "fist"
                    opposite2 = "heart"
                End If
                If dat = "fist" Then
                    opposite1 = "mind"
                    opposite2 = "heart"
                End If
                If dat = "heart" Then
                    opposite1 = "fist"
                    opposite2 = "mind"
                End If
                If dat = "enforcement" Then
                    opposite1 = "government"
                    opposite2 = "commerce"
                End If
                If dat = "government" Then
                    opposite1 = "enforcement"
                    opposite2 = "commerce"
                End If
                If dat = "commerce" Then
                    opposite1 = "government"
                    opposite2 = "enforcement"
                End If
                If dat = "autocracy" Then
                    opposite1 = "democracy"
                    opposite2 = "meritocracy"
                End If
                If dat = "democracy" Then
                    opposite1 = "autocracy"
                    opposite2 = "meritocracy"
                End If
                If dat = "meritocracy" Then
                    opposite1 = "democracy"
                    opposite2 = "autocracy"
                End If

                If opposite1.Length > 0 Then
                    cR1 = CInt(Val(game.Data.StringListObj(regimeStringlist).GetData2(0, regId, 1, opposite1, 2)))
                    cR2 = CInt(Val(game.Data.StringListObj(regimeStringlist).GetData2(0, regId, 1, opposite2, 2)))
                    position = Min(amount - cR1, amount - cR2)
                    If position < -30 Then
                        position = -30
                    End If
                    If position > 30 Then
                        position = 30
                    End If
                Else
                    position = amount - 50
                End If

                'compare
                feedback = 0
                ' Types 1 to 3 reward a regime that is low on the axis, and types 4 to 6 reward
                ' one that is high. Types 1 and 6 are strongest at 90, 2 and 5 carry 60, and 3 and
                ' 4 carry 30, all scaled by position / 30. Only the penalty side is damped by
                ' trait49 percent. Example: type 1, position +15, trait49 50 gives 90 * 0.5 = 45,
                ' then CInt(22.5) = 22 off. Type 0 or below sets nothing.
                If type <= 3 Then

                    If type = 1 Then feedback = 90
                    If type = 2 Then feedback = 60
                    If type = 3 Then feedback = 30

                    If position < 0 Then
                        feedback = CInt(feedback * (Abs(position) / 30))
                        delta += feedback
                    ElseIf position > 0 Then
                        feedback = CInt(feedback * trait49 / 100)
                        feedback = CInt(feedback * (position / 30))
                        delta -= feedback
                    End If

                ElseIf type >= 4 Then

                    If type = 6 Then feedback = 90
                    If type = 5 Then feedback = 60
                    If type = 4 Then feedback = 30

                    If position < 0 Then
                        feedback = CInt(feedback * trait49 / 100)
                        feedback = CInt(feedback * (Abs(position) / 30))
                        delta -= feedback
                    ElseIf position > 0 Then
                        feedback = CInt(feedback * (position / 30))
                        delta += feedback
                    End If
                End If
            End If

        Next
        ' Clamped to 0..100 before being counted with weight 2.
        If delta > 100 Then
            delta = 100
        End If
        If delta < 0 Then
            delta = 0
        End If
        total += (delta * 2)
        texty += "2 Parts: Leader Profile match with Regime Profile (" + delta.ToString + ")" + vbNewLine
        factor += 2

        'FRICTION with the advisor or attached leader ##############################################################
        friction = 0
        ' The advisor or attached leader comes from a three-condition lookup on the leader table
        ' keyed by regId and charId. Only a positive result is treated as a leader id whose
        ' columns can be compared.
        advisorId = CInt(Val(game.Data.StringListObj(leaderStringlist).GetData3(5, regId, 6, 6, 7, charId, 0)))
        If advisorId > 0 Then
            value = CInt(Val(game.Data.StringListObj(leaderStringlist).GetData(0, charId, 45)))
            type = CInt(Val(game.Data.StringListObj(leaderStringlist).GetData(0, advisorId, 45)))
            ' Max(a, b) - (Max(a, b) - Min(a, b)) reduces to Min(a, b). So this adds half of the
            ' lower column-45 value of the two, never below 0. Column 47 below uses the same form
            ' but without halving.
            amount = CInt(Max(0, Max(value, type) - (Max(value, type) - Min(value, type))) / 2)
            friction += amount

            value = CInt(Val(game.Data.StringListObj(leaderStringlist).GetData(0, charId, 46)))
            type = CInt(Val(game.Data.StringListObj(leaderStringlist).GetData(0, advisorId, 46)))
            ' Columns 46 and 48 add friction only by how much the character exceeds the advisor.
            ' Column 29 adds half of how much the advisor exceeds the character.
            amount = CInt(Max(0, value - type) / 2)
            friction += amount

            value = CInt(Val(game.Data.StringListObj(leaderStringlist).GetData(0, charId, 47)))
            type = CInt(Val(game.Data.StringListObj(leaderStringlist).GetData(0, advisorId, 47)))
            amount = Max(0, Max(value, type) - (Max(value, type) - Min(value, type)))
            friction += amount

            value = CInt(Val(game.Data.StringListObj(leaderStringlist).GetData(0, charId, 48)))
            type = CInt(Val(game.Data.StringListObj(leaderStringlist).GetData(0, advisorId, 48)))
            amount = Max(0, value - type)
            friction += amount

            value = CInt(Val(game.Data.StringListObj(leaderStringlist).GetData(0, charId, 29)))
            type = CInt(Val(game.Data.StringListObj(leaderStringlist).GetData(0, advisorId, 29)))
            amount = CInt(Max(0, type - value) / 2)
            friction += amount

            value = CInt(Val(game.Data.StringListObj(leaderStringlist).GetData(0, charId, 47)))
            ' The raw sum is divided by 4 and scaled by the character's column 47 as a percentage.
            ' Example: a sum of 100 with column 47 at 60 gives 100 / 4 * 0.6 = 15. A sum of 0 or 1
            ' skips this scaling.
            If friction > 1 Then
                friction = CInt(friction / 4 * (value / 100))
            End If

            'capping it at 50 - to prevent frenetic results when one gets appointed
            If friction > 50 Then
                friction = 50
            End If
        End If

        'SALARY EFFECT: the higher it is, the more likely he votes for you ##########################################
        salaryEffect = 0
        ' The base salary comes from the salary table, keyed by regime and character type. Level 1
        ' to 4 multiplies it by 5 to the power of the level; any other level leaves it unchanged.
        ' A seniority row 100901 for this character multiplies it by 5 once more.
        value = CInt(Val(game.Data.StringListObj(salaryStringlist).GetData2(0, regId, 1, mytype, 2)))
        If CInt(Val(game.Data.Designer)) >= 220 And salary > 0 Then
            If salary = 1 Then
                value *= 5
            End If
            If salary = 2 Then
                value *= 25
            End If
            If salary = 3 Then
                value *= 125
            End If
            If salary = 4 Then
                value *= 625
            End If
        End If
        If CInt(Val(game.Data.StringListObj(seniorityStringlist).FindRow2(0, charId, 1, 100901))) > -1 Then
            value *= 5
        End If
        ' salaryAmount is the gross figure shown in the explanation text, taken before taxes and
        ' the square-root curve.
        salaryAmount = value
        salaryBase = value
        If value > 0 Then
            ' Net pay first loses the income tax percentage and is then divided by 1 + salesT /
            ' 100. Example: 1000 with 20 percent income tax and 25 percent sales tax gives 800,
            ' then 640. The square root times 10 is then scaled by trait49. From Designer 217 this
            ' scaling peaks near trait49 50, so 640 with trait49 50 gives about 253 * 0.5 = 126.
            If CInt(Val(game.Data.Designer)) >= 60 Then
                value = CInt(value * (100 - incomeT) / 100)
                If value < 0 Then
                    value = 0
                End If
                value = CInt(value * (100 / (100 + salesT)))
            End If
            If CInt(Val(game.Data.Designer)) >= 217 Then
                If trait49 > 50 Then
                    value = CInt(Sqrt(value) * 10 * ((105 - trait49) / 105))
                ElseIf trait49 <= 50 Then
                    value = CInt(Sqrt(value) * 10 * (trait49 / 100))
                End If
            Else
                value = CInt(Sqrt(value) * 10 * ((100 - trait49) / 100))
            End If
            salaryEffect = value
        End If

        ' Three points are removed first, then everything above each threshold is compressed,
        ' giving diminishing returns before the hard cap of 40. Example at Designer 220 or higher:
        ' 20 becomes 5 + CInt(15 / 1.5) = 15, then 10 + CInt(2.5) = 12.
        salaryEffect -= 3
        If salaryEffect < 0 Then
            salaryEffect = 0
        End If
        If CInt(Val(game.Data.Designer)) < 220 Then
            If salaryEffect > 10 Then
                salaryEffect = CInt((salaryEffect - 10) / 2) + 10
            End If
            If salaryEffect > 20 Then
                salaryEffect = CInt((salaryEffect - 20) / 2) + 20
            End If
            If salaryEffect > 30 Then
                salaryEffect = CInt((salaryEffect - 30) / 2) + 30
            End If
        Else
            If salaryEffect > 5 Then
                salaryEffect = CInt((salaryEffect - 5) / 1.5) + 5
            End If
            If salaryEffect > 10 Then
                salaryEffect = CInt((salaryEffect - 10) / 2) + 10
            End If
            If salaryEffect > 15 Then
                salaryEffect = CInt((salaryEffect - 15) / 2.5) + 15
            End If
            If salaryEffect > 20 Then
                salaryEffect = CInt((salaryEffect - 20) / 3) + 20
            End If
            If salaryEffect > 25 Then
                salaryEffect = CInt((salaryEffect - 25) / 3.5) + 25
            End If
            If salaryEffect > 30 Then
                salaryEffect = CInt((salaryEffect - 30) / 4) + 30
            End If
            If salaryEffect > 35 Then
                salaryEffect = CInt((salaryEffect - 35) / 4.5) + 35
            End If
        End If
        If salaryEffect > 40 Then
            salaryEffect = 40
        End If

        'average of all parts
        value = CInt(total / factor)
        ' value now holds the weighted average. Example: loyalty 60, prestige 80 and affiliation
        ' 50 counted twice give 240 / 4 = 60.
        texty += "Average of all parts above: " + value.ToString + "." + vbNewLine

        'SOCIAL STANDING RANK ########################################################################################
        If Helper_PolticsEnabled() Then
            ' This compares the better of seniority rank and raw job prestige with social standing
            ' rank. A positive gap is halved, and both signs are compressed beyond 20, 30 and 40
            ' and capped at plus or minus 50. Bonuses are then reduced by trait47 percent, and
            ' everything is scaled by column-42 sensitivity, with extra damping below 75 and 50.
            ' Example: a gap of 60 gives 30, then 28; with trait47 50 that is 14, and sensitivity
            ' 60 turns it into 8 and then 6.
            standingSensitivity = CInt(Val(game.Data.StringListObj(leaderStringlist).GetData(0, charId, 42)))
            standingRank = Helper_GetCharacterSocialStandingRanking(regId, charId)
            seniorityRank = Helper_GetCharacterSeniorityRanking(regId, charId, 0)
            rankBoni = Max(seniorityRank, jobPrestige) - standingRank
            If rankBoni > 0 Then
                rankBoni = CInt(rankBoni * 0.5)
            End If
            If rankBoni > 20 Then
                rankBoni = 20 + CInt((rankBoni - 20) * 0.8)
            End If
            If rankBoni > 30 Then
                rankBoni = 30 + CInt((rankBoni - 30) * 0.6)
            End If
            If rankBoni > 40 Then
                rankBoni = 40 + CInt((rankBoni - 40) * 0.4)
            End If
            If rankBoni > 50 Then
                rankBoni = 50
            End If
            ' Negative gaps skip the halving, so a penalty is roughly twice the size of a bonus
            ' for the same gap. Example: -40 becomes -36 and then -34.
            If rankBoni < -20 Then
                rankBoni = -20 + CInt((rankBoni + 20) * 0.8)
            End If
            If rankBoni < -30 Then
                rankBoni = -30 + CInt((rankBoni + 30) * 0.6)
            End If
            If rankBoni < -40 Then
                rankBoni = -40 + CInt((rankBoni + 40) * 0.4)
            End If
            If rankBoni < -50 Then
                rankBoni = -50
            End If
            If rankBoni > 0 Then
                rankBoni = CInt(rankBoni * (100 - trait47) / 100)
            End If
            adjusted = value
            rankBoni = CInt(rankBoni * standingSensitivity / 100)
            If standingSensitivity < 75 Then
                rankBoni = CInt(rankBoni * standingSensitivity / 75)
            End If
            If standingSensitivity < 50 Then
                rankBoni = CInt(rankBoni * standingSensitivity / 50)
            End If
            If standingSensitivity < 25 Then
                rankBoni = 0
            End If
            If standingSensitivity >= 25 Then
                adjusted += rankBoni
            End If
            value = adjusted
            If standingSensitivity < 25 Then
                texty += "Social Standing Sensitivity is so low (<25) that Social Standing Rank plays no role." + vbNewLine
            ElseIf rankBoni >= 0 Then
                texty += "Prestige(" + jobPrestige.ToString + ") or Seniority(" + seniorityRank.ToString + ") is above Social Standing Rank(" + standingRank.ToString + ") and gives +" + rankBoni.ToString + "." + vbNewLine
            Else
                texty += "Prestige(" + jobPrestige.ToString + ") and Seniority(" + seniorityRank.ToString + ") are below Social Standing Rank(" + standingRank.ToString + ") and give penalty of " + rankBoni.ToString + "." + vbNewLine
            End If
        End If

        'FACTION HAPPINESS ############################################################################################
        If factionId > 0 Then
            ' The faction's happiness in column 5 can only pull the score up, and only by half of
            ' the difference. A faction id of 0 or below is skipped.
            type = CInt(Val(game.Data.StringListObj(factionStringlist).GetData(0, factionId, 5)))
            If type > value Then
                amount = type - value
                amount = CInt(amount * 0.5)
                value += amount
                texty += "Improved for Faction having higher Happiness (" + type.ToString + "). Adjusted: " + value.ToString + "." + vbNewLine
            End If
        End If

        value -= friction
        If friction > 0 Then
            texty += "Penalty for friction with Advisor or Attached Leader: -" + friction.ToString + "." + vbNewLine
        End If

        ' Salary is added even when it is 0, so its explanation line is always written.
        value += salaryEffect
        texty += "Salary Effect (" + salaryAmount.ToString + " Cr) on Leader: +" + salaryEffect.ToString + "." + vbNewLine

        'WORD SCORE ###################################################################################################
        temp1f = CSng(trait46 / 200) + CSng((100 - trait47) / 200)
        ' temp1f is (trait46 + 100 - trait47) / 200, which lies between 0 and 1 for traits from 0
        ' to 100. It sets how many percent each word-score point away from 50 moves the score.
        word = CInt(Val(game.Data.StringListObj(regimeStringlist).GetData2(0, regId, 1, "word", 2)))

        boost = 0
        If Helper_PolticsEnabled() Then
            'check for the cynicism effect based on virtus of regime
            vimp = CInt(Val(game.Data.StringListObj(regimeStringlist).GetData2(0, regId, 1, "virtus", 2)))

            ' Below 700 virtus, a word score under 50 is pulled toward 50 in proportion to how low
            ' virtus is. Example: virtus 350 and word 20 give 20 * 0.5 + 50 * 0.5 = 35.
            If vimp < maxvimp Then

                'cynicism effect of regime character
                If word < 50 Then
                    factorF = CSng(vimp / maxvimp)
                    word = CInt(word * factorF + 50 * (1 - factorF))
                    texty += "Word Score modified for Low Virtus Cynicism (" + Round(vimp / 10, 1).ToString + "): " + word.ToString + "." + vbNewLine
                End If

                'get the factions of the regime, sorted by influence
                nRatings = New SimpleList
                ' Only factions whose column 3 is this regime are collected, with column 0 as the
                ' id and column 11 as the weight.
                capOwners = New SimpleStringList

                For counter = 0 To game.Data.StringListObj(factionStringlist).Length Step 1

                    rank = CInt(Val(game.Data.StringListObj(factionStringlist).Data(counter, 0)))
                    regime = CInt(Val(game.Data.StringListObj(factionStringlist).Data(counter, 3)))
                    influence = CInt(Val(game.Data.StringListObj(factionStringlist).Data(counter, 11)))

                    If regime = regId Then
                        nRatings.Add(rank, influence, 0, 0, 0, 0, 0, True, False)
                    End If

                Next

                'sort
                nRatings.ReverseSort()
                temp = 0
                contactBonus = False

                For counter = 0 To nRatings.Counter Step 1

                    ' This running sum holds the influence of all factions listed before the
                    ' current one. The character's faction counts as inner circle when that sum is
                    ' still under 50 at its position.
                    If temp < 50 And nRatings.Id(counter) = factionId Then
                        'inner circle bonus
                        contactBonus = True
                    End If

                    'add factions own influence
                    temp += nRatings.Weight(counter)
                Next

                If contactBonus Then
                    ' Example: virtus 250, trait47 60 and trait49 50 give Ceiling(450 / 15 * 0.6 *
                    ' 0.5) = 9.
                    boost = CInt(Ceiling((maxvimp - vimp) / 15 * (trait47 / 100) * (trait49 / 100)))
                End If
            End If
        End If

        ' Example: value 60, word 70 and temp1f 0.5 give 60 * (100 + 10) / 100 = 66. A word of
        ' exactly 50 leaves the value untouched.
        If word > 50 Then
            value = CInt(value * ((100 + (word - 50) * temp1f) / 100))
        ElseIf word < 50 Then
            value = CInt(value * ((100 - (50 - word) * temp1f) / 100))
        End If

        texty += "Modified for your Word Score (" + word.ToString + "): " + value.ToString + "." + vbNewLine

        If boost > 0 Then
            value += boost
            texty += "Modified with +" + boost.ToString + " for Low Virtus Inner-circle boost: " + value.ToString + "." + vbNewLine
        End If

        'final output cap
        If value < 0 Then
            ' Friction, a low word score or a penalty for rank can push the score below 0, and the
            ' bonuses can push it above 100. It is clamped here so the caller always gets 0..100.
            value = 0
            texty += "Minimized up to 0." & vbNewLine
        End If
        If value > 100 Then
            value = 100
            texty += "Maximized down to 100." + vbNewLine
        End If

        'output
        Helper_GetCharacterNaturalRelationPoint.value = value
        Helper_GetCharacterNaturalRelationPoint.texty = texty

    End Function

    ''' <summary>
    ''' The rating is the column-32 base plus the column-38 value. When the base is under 20, the
    ''' added part is scaled by base / 20. Example: base 10 and column 38 at 30 give 10 + 15 = 25,
    ''' while base 25 gives 25 + 30 = 55.
    ''' </summary>
    Public Function Helper_GetCharacterTechnicalRating(ByVal charId As Integer) As Integer
        Dim sList1 As String = "SE_Data"
        Dim stringlistId1 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sList1, 196, 0, 0))
        Dim typeHelper As Integer
        Dim value As Integer

        typeHelper = CInt(Val(game.Data.StringListObj(stringlistId1).GetData(0, charId, 32)))
        value = CInt(Val(game.Data.StringListObj(stringlistId1).GetData(0, charId, 38)))

        Helper_GetCharacterTechnicalRating = typeHelper
        If typeHelper < 20 Then
            Helper_GetCharacterTechnicalRating = Helper_GetCharacterTechnicalRating + CInt(value * typeHelper / 20)
        Else
            Helper_GetCharacterTechnicalRating = Helper_GetCharacterTechnicalRating + value
        End If

    End Function

    ''' <summary>
    ''' Same formula as the technical rating, using base column 33 and added column 36.
    ''' </summary>
    Public Function Helper_GetCharacterCommandRating(ByVal charId As Integer) As Integer
        Dim sList1 As String = "SE_Data"
        Dim stringlistId1 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sList1, 196, 0, 0))
        Dim typeHelper As Integer
        Dim value As Integer

        typeHelper = CInt(Val(game.Data.StringListObj(stringlistId1).GetData(0, charId, 33)))
        value = CInt(Val(game.Data.StringListObj(stringlistId1).GetData(0, charId, 36)))

        Helper_GetCharacterCommandRating = typeHelper
        If typeHelper < 20 Then
            Helper_GetCharacterCommandRating = Helper_GetCharacterCommandRating + CInt(value * typeHelper / 20)
        Else
            Helper_GetCharacterCommandRating = Helper_GetCharacterCommandRating + value
        End If

    End Function

    ''' <summary>
    ''' Same formula again, using base column 31 and added column 37.
    ''' </summary>
    Public Function Helper_GetCharacterInterpersonalRating(ByVal charId As Integer) As Integer
        Dim sList1 As String = "SE_Data"
        Dim stringlistId1 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sList1, 196, 0, 0))
        Dim typeHelper As Integer
        Dim value As Integer

        typeHelper = CInt(Val(game.Data.StringListObj(stringlistId1).GetData(0, charId, 31)))
        value = CInt(Val(game.Data.StringListObj(stringlistId1).GetData(0, charId, 37)))

        Helper_GetCharacterInterpersonalRating = typeHelper
        If typeHelper < 20 Then
            Helper_GetCharacterInterpersonalRating = Helper_GetCharacterInterpersonalRating + CInt(value * typeHelper / 20)
        Else
            Helper_GetCharacterInterpersonalRating = Helper_GetCharacterInterpersonalRating + value
        End If

    End Function

End Class
