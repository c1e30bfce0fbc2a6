' Computes character scores from the game's string-list tables. It produces a job suitability
' score from weighted skill totals, percentile-style seniority, social standing and job prestige
' ranks within one regime, and a weighted random talk code. It also copies a regime's names into a
' lookup table. Each function resolves its string lists by ID at call time. The ranking functions
' scan the character table (list 196), using rows whose column 5 equals regId. All three map a
' sorted position onto the same score band, which widens as more non-leader characters are
' counted. The seniority ranking calls the social standing ranking when politics is enabled and
' specialMode is 1.
Imports ICSharpCode
Imports System.Net.Mail
Imports System.Security.Cryptography
Imports System.IO.Compression
Imports Irrklang
Imports SharpDX.DirectWrite
Imports SharpDX
Imports WindowsApplication1.GraphicsClass
Imports SharpDX.Direct2D1
Imports SharpDX.DXGI


Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Builds a list of skill IDs with relative weights for the given jobType, rescales those
    ''' weights to percentages of their sum, and adds up each skill total scaled by its percentage.
    ''' A jobType that adds no weights leaves the list empty, so the loops below do nothing and the
    ''' result is 0.
    ''' </summary>
    Public Function Helper_GetCharacterSuitabilityRating(ByVal charId As Integer, ByVal jobType As Integer, ByVal specId As Integer) As Integer
        'New 1.0.4668
        Dim i As Integer

        Dim general_stringlistId As Integer = CheckStringlistID("SE_Data", 196, 0, 0)
        Dim general_stringlistPos As Integer = game.HandyFunctionsObj.GetStringListByID(general_stringlistId)

        Dim jobs_stringlistId As Integer = CheckStringlistID("SE_Data", 184, 0, 0)
        Dim jobs_stringlistPos As Integer = game.HandyFunctionsObj.GetStringListByID(jobs_stringlistId)

        Dim jobspecs_stringlistId As Integer = CheckStringlistID("SE_Data", 199, 0, 0)
        Dim jobspecs_stringlistPos As Integer = game.HandyFunctionsObj.GetStringListByID(jobspecs_stringlistId)

        Dim SL As New SimpleList
        If jobType = 1 Then

        End If
        If jobType = 3 Then
            SL.AddWeight(24, 200) 'Dancing
            SL.AddWeight(36, 100) 'Drawing
            SL.AddWeight(37, 100) 'Flirting
            SL.AddWeight(23, 50) 'Dueling
            SL.AddWeight(11, 50) 'Archery
            SL.AddWeight(31, 50) 'Swords
            SL.AddWeight(32, 50) 'Tactics
            SL.AddWeight(33, 50) 'Throwing
            SL.AddWeight(37, 50) 'Flirting
            SL.AddWeight(38, 50) 'Seduction
            SL.AddWeight(39, 50) 'Bedroom arts
            SL.AddWeight(13, 50) 'Games
            SL.AddWeight(16, 50) 'Privacy
            SL.AddWeight(4, 50) 'Composure

        End If
        If jobType = 4 Then

            SL.AddWeight(18, 100) 'HoF
            SL.AddWeight(20, 25) 'Justice
        End If
        If jobType = 5 Then
            ' For this job type, which skills matter depends on the option in column 1 of the
            ' jobs-list row for specId. Options without a branch below add nothing and score 0.
            Dim OptionId As Integer = Val(game.Data.StringListObj(jobs_stringlistPos).GetData(0, specId, 1))
            If OptionId = 1 Then

                SL.AddWeight(30, 100) 'Warfare
                SL.AddWeight(25, 100) 'Recon
                SL.AddWeight(14, 50) 'Tactics
                SL.AddWeight(26, 50) 'Maneuvers

            End If
            If OptionId = 2 Then
                SL.AddWeight(30, 100) 'Warfare
                SL.AddWeight(25, 100) 'Recon

            End If
            If OptionId = 13 Then
                SL.AddWeight(21, 100) 'Karcerics

            End If
            If OptionId = 14 Then
                SL.AddWeight(18, 100) 'HoF

            End If
            If OptionId = 18 Then
                SL.AddWeight(40, 100) 'Logistics - probably not the right skill

            End If
            If OptionId = 30 Then
                SL.AddWeight(2, 100) 'Chi

            End If
            If OptionId = 31 Then
                SL.AddWeight(14, 100) 'Tactics

            End If
            If OptionId = 32 Then
                SL.AddWeight(14, 200) 'Tactics
                SL.AddWeight(40, 100) 'Logistics

                SL.AddWeight(2, 100) 'Chi
                SL.AddWeight(18, 100) 'HoF

            End If
            If OptionId = 33 Then
                SL.AddWeight(30, 100) 'Warfare
                SL.AddWeight(25, 100) 'Recon

            End If
            If OptionId = 61 Then
                SL.AddWeight(30, 100) 'Warfare
                SL.AddWeight(25, 100) 'Recon

            End If


        End If
        If jobType = 6 Then
            ' Every skill from 1 to 41 counts equally, so after normalisation the score is roughly
            ' the mean skill total, later tripled.
            For i = 1 To 41
                SL.AddWeight(i, 100)
            Next

        End If
        If jobType = 8 Then
            For i = 1 To 41
                SL.AddWeight(i, 100)
            Next

        End If
        If jobType = 10 Then
            SL.AddWeight(14, 200) 'Tactics
            SL.AddWeight(20, 100) 'Justice
            SL.AddWeight(26, 100) 'Maneuvers
            SL.AddWeight(22, 40) 'Inscriptions
            SL.AddWeight(6, 40) 'Engineering
            SL.AddWeight(25, 40) 'Recon
            SL.AddWeight(19, 40) 'Inertia

            SL.AddWeight(29, 100) 'Interface
            SL.AddWeight(26, 100) 'Maneuvers
            SL.AddWeight(27, 100) 'Living Weapon
            SL.AddWeight(41, 100) 'Processing


        End If

        Dim totalWeight As Integer = 0
        ' Two passes: sum the weights, then turn each into its share of 100. For example, weights
        ' 200 and 100 give a total of 300 and become about 67 and 33.
        For i = 0 To SL.Counter
            totalWeight += SL.Weight(i)
        Next
        For i = 0 To SL.Counter
            SL.Weight(i) = (SL.Weight(i) * 100) / totalWeight
        Next

        totalWeight = 0
        Dim totalSuitability As Integer = 0
        Dim skillId As Integer = 0
        Dim lWeight As Integer
        Dim skillvalue As Integer
        For i = 0 To SL.Counter
            skillId = SL.Id(i)
            lWeight = SL.Weight(i)
            skillvalue = Helper_SkillTotal(charId, skillId, False, True, True, True)
            ' Each skill adds its total times its share. For example, a skill total of 80 at share
            ' 67 adds CInt(53.6) = 54, so a full set of shares yields roughly a weighted average
            ' of skill totals.
            totalSuitability += CInt(skillvalue * lWeight / 100)

        Next

        ' Job types 3, 6 and 8 are scaled up after the weighted sum, so their scores are not on
        ' the same scale as the other types.
        If jobType = 3 Then
            totalSuitability = totalSuitability * 2
        ElseIf jobType = 6 Or jobType = 8 Then
            totalSuitability = totalSuitability * 3
        End If

        Return totalSuitability

    End Function
    ''' <summary>
    ''' Returns a rank within a band for charId among characters of regime regId. Rows are ordered
    ''' by column 34, with time since column 16 as a tiebreak. The sorted position maps linearly
    ''' onto a band that depends on how many non-leader characters exist. A social standing bonus
    ''' applies only when specialMode is 1 and politics is enabled. Returns 0 when the character is
    ''' not listed for the regime, or has status 11 or 12.
    ''' </summary>
    Public Function Helper_GetCharacterSeniorityRanking(ByVal regId As Integer, ByVal charId As Integer, Optional ByVal specialMode As Integer = 0) As Integer
        'Ranking by social standing
        'New 1.0.4648
        'edited 1.0.5600 now importing seniority and loyalty which should lead to higher seniority
        Dim i As Integer
        Dim cId As Integer
        Dim rId As Integer
        Dim roundsBetween As Integer
        Dim pId As Integer
        Dim seniority As Integer
        Dim loyalty As Integer
        Dim statusCurrent As Integer

        Dim general_stringlistId As Integer = CheckStringlistID("SE_Data", 196, 0, 0)
        Dim general_stringlistPos As Integer = game.HandyFunctionsObj.GetStringListByID(general_stringlistId)
        Dim stringlist_pos As Integer

        Dim SL As SimpleList
        Dim maxSocialPower As Integer = 0

        If Helper_PolticsEnabled() = True AndAlso specialMode = 1 Then 'only if politics enabled
            Dim personalityStringId As Integer = CheckStringlistID("SE_Data", 340, 0, 0)
            Dim personalityStringlistId As Integer = game.HandyFunctionsObj.GetStringListByID(personalityStringId)

            ' The social bonus starts from the social standing rank, is scaled by the character's
            ' column 42 value (50 keeps it unchanged), and gains 50 once it passes 50. For
            ' example, standing 80 with weight 50 gives 80, then 130.
            maxSocialPower = game.EventRelatedObj.Helper_GetCharacterSocialStandingRanking(regId, charId) '1.0.5596
            Dim socialWeight As Integer = Val(game.Data.StringListObj(general_stringlistPos).GetData(0, charId, 42))

            maxSocialPower = maxSocialPower * socialWeight / 50
            If maxSocialPower > 50 Then
                maxSocialPower += 50
            End If
        End If
        '1.0.5596
        SL = New SimpleList
        Dim collectionSize As Integer = 0
        For pos = 0 To game.Data.StringListObj(general_stringlistPos).Length '1.061
            rId = Val(game.Data.StringListObj(general_stringlistPos).Data(pos, 5))
            If rId = regId Then
                cId = Val(game.Data.StringListObj(general_stringlistPos).Data(pos, 0))

                statusCurrent = Val(game.Data.StringListObj(general_stringlistPos).Data(pos, 6))
                ' Characters with status 11 or 12 are left out of the ordering entirely, so they
                ' can neither be ranked nor displace others.
                If statusCurrent = 12 Or statusCurrent = 11 Then Continue For


                pId = Val(game.Data.StringListObj(general_stringlistPos).Data(pos, 7))
                roundsBetween = game.Data.Round - CInt(Val(game.Data.StringListObj(general_stringlistPos).Data(pos, 16)))

                seniority = Val(game.Data.StringListObj(general_stringlistPos).Data(pos, 34))
                '1.0.5596 loyalty
                loyalty = Val(game.Data.StringListObj(general_stringlistPos).Data(pos, 27))
                ' Column 34 is multiplied by 1000, so it dominates the sort key. The
                ' rounds-since-column-16 term, divided by 6, only orders characters with equal
                ' column 34 values unless it reaches 1000, which takes 6000 rounds.
                SL.Add(cId, seniority * 1000 + (roundsBetween / 6))
                ' Only status above 1 counts toward collectionSize, but every non-excluded row,
                ' leader included, goes into SL. As a result, SL.Counter + 1 can exceed
                ' collectionSize.
                If statusCurrent > 1 Then

                    collectionSize += 1 '(leader ignored)                   
                End If
            End If
        Next
        SL.Sort()


        Dim ranker As Integer
        Dim rangeMod As Integer

        ranker = 50
        rangeMod = 50
        'LIMITATION
        If collectionSize <= 5 Then
            ranker -= 10 * (collectionSize - 1)
            rangeMod += 10 * (collectionSize - 1)
        Else
            ranker = 0
            rangeMod = 100
        End If
        If collectionSize <= 1 Then
            ranker = 50
            rangeMod = 50
        End If

        Dim tPos As Integer = -1
        ' The loop does not stop at a match, so if charId appears in several rows the last sorted
        ' position is used.
        For i = 0 To SL.Counter
            If SL.Id(i) = charId Then
                tPos = i

            End If

        Next
        Dim total As Integer
        Dim individual As Integer
        Dim grandTotal As Integer
        total = rangeMod - ranker
        If tPos > -1 Then
            ' Linear placement by sorted position. For example, a 30–70 band (width 40) with 4
            ' entries and the character at index 1 gives 40 × 2/4 = 20, so the result is 50.
            individual = total * ((tPos + 1) / (SL.Counter + 1))
            grandTotal = individual + ranker
            ' The social bonus only multiplies the rank once it reaches 100. For example, a bonus
            ' of 130 turns 60 into 78, so results can exceed the band's top.
            If maxSocialPower >= 100 Then
                grandTotal = grandTotal * maxSocialPower / 100
            End If
            Return grandTotal
        End If

        Return 0
    End Function
    ''' <summary>
    ''' Same ordering and banding as the seniority ranking, but the sort key is column 86 instead of
    ''' column 34, and no status is excluded. Results are clamped to at least 1, and 1 is returned
    ''' when charId is not found. This gives callers that scale by it, such as the seniority
    ''' ranking, a non-zero value.
    ''' </summary>
    Public Function Helper_GetCharacterSocialStandingRanking(ByVal regId As Integer, ByVal charId As Integer) As Integer
        'Ranking by social standing
        'New 1.0.6219

        Dim i As Integer
        Dim cId As Integer
        Dim rId As Integer
        Dim roundsBetween As Integer
        Dim pId As Integer
        Dim seniority As Integer
        Dim statusCurrent As Integer

        Dim general_stringlistId As Integer = CheckStringlistID("SE_Data", 196, 0, 0)
        Dim general_stringlistPos As Integer = game.HandyFunctionsObj.GetStringListByID(general_stringlistId)
        Dim stringlist_pos As Integer

        '1.0.5596
        Dim SL As SimpleList
        SL = New SimpleList
        Dim collectionSize As Integer = 0
        For pos = 0 To game.Data.StringListObj(general_stringlistPos).Length '1.061
            rId = Val(game.Data.StringListObj(general_stringlistPos).Data(pos, 5))
            If rId = regId Then
                cId = Val(game.Data.StringListObj(general_stringlistPos).Data(pos, 0))
                statusCurrent = Val(game.Data.StringListObj(general_stringlistPos).Data(pos, 6))
                pId = Val(game.Data.StringListObj(general_stringlistPos).Data(pos, 7))
                roundsBetween = game.Data.Round - CInt(Val(game.Data.StringListObj(general_stringlistPos).Data(pos, 16)))
                'Change for Social Standing
                seniority = Val(game.Data.StringListObj(general_stringlistPos).Data(pos, 86))
                Dim loyalty As Integer = Val(game.Data.StringListObj(general_stringlistPos).Data(pos, 27))
                ' Column 86 dominates the sort key in the same way as seniority. Time since column
                ' 16, divided by 6, only breaks ties for typical round counts.
                SL.Add(cId, seniority * 1000 + (roundsBetween / 6))
                If statusCurrent > 1 Then

                    collectionSize += 1 '(leader ignored)                   
                End If

            End If
        Next
        SL.Sort()


        Dim ranker As Integer
        Dim rangeMod As Integer

        ranker = 50
        rangeMod = 50
        'LIMITATION
        If collectionSize <= 5 Then
            ranker -= 10 * (collectionSize - 1)
            rangeMod += 10 * (collectionSize - 1)
        Else
            ranker = 0
            rangeMod = 100
        End If
        If collectionSize <= 1 Then
            ranker = 50
            rangeMod = 50
        End If

        Dim tPos As Integer = -1
        For i = 0 To SL.Counter
            If SL.Id(i) = charId Then
                tPos = i

            End If

        Next
        Dim total As Integer
        Dim individual As Integer
        Dim grandTotal As Integer
        total = rangeMod - ranker
        If tPos > -1 Then
            individual = total * ((tPos + 1) / (SL.Counter + 1))
            grandTotal = individual + ranker
            ' The clamp matters in the widest band (0–100), where a small count scaled to an early
            ' position could otherwise round to 0.
            If grandTotal < 1 Then
                grandTotal = 1
            End If
            Return grandTotal
        End If

        Return 1
    End Function
    ''' <summary>
    ''' Ranks a hypothetical holder of jobTypeChecked against the regime's current job holders. It
    ''' inserts a sentinel entry with ID -99 carrying that job's base prestige, sorts everything
    ''' together, and maps the sentinel's position onto the same count-dependent band the character
    ''' rankings use.
    ''' </summary>
    Public Function Helper_GetJobPrestigeRank(ByVal regId As Integer, ByVal jobTypeChecked As Integer) As Integer
        'In essence: How does a job rank relative to the rest of Jobsmen ? 
        'So this IS a pecking order as well in an indirect way
        'New 1.0.4651

        Dim pId As Integer
        Dim cId As Integer
        Dim roundsBetween As Integer
        Dim jobType As Integer
        Dim specId As Integer
        Dim i As Integer
        Dim legal_prestige As Integer

        Dim general_stringlistId As Integer = CheckStringlistID("SE_Data", 196, 0, 0)
        Dim general_stringlistPos As Integer = game.HandyFunctionsObj.GetStringListByID(general_stringlistId)
        Dim stringlist_pos As Integer

        ' Passing -1 for the character asks for the job's prestige without a specific holder. That
        ' value is what the sentinel is ranked by.
        legal_prestige = Helper_Get_Job_Prestige(jobTypeChecked, -1, -1)

        Dim SL As New SimpleList
        Dim totPrestige As Integer
        Dim prestigeOfChar As Integer
        Dim collectionNr As Integer = 0
        '1.061
        For pos = 0 To game.Data.StringListObj(general_stringlistPos).Length
            pId = Val(game.Data.StringListObj(general_stringlistPos).Data(pos, 5))
            If pId = regId Then
                cId = Val(game.Data.StringListObj(general_stringlistPos).Data(pos, 0))
                ' Here column 6 is read as the job type. Only rows above 1 are counted, so the
                ' leader and jobless entries neither take part nor widen the band.
                jobType = Val(game.Data.StringListObj(general_stringlistPos).Data(pos, 6))
                specId = Val(game.Data.StringListObj(general_stringlistPos).Data(pos, 7))
                roundsBetween = Val(game.Data.StringListObj(general_stringlistPos).Data(pos, 34))

                If jobType > 1 Then
                    prestigeOfChar = Helper_Get_Job_Prestige(jobType, cId, -1)
                    SL.Add(cId, prestigeOfChar)
                    collectionNr += 1 '(leader ignored)                   
                End If

            End If
        Next
        ' The sentinel is added after the loop, so it is always present. tPos is therefore always
        ' found, making the final return 0 unreachable in practice, and the list always has at
        ' least one more entry than collectionNr.
        SL.Add(-99, legal_prestige)
        SL.Sort()


        Dim ranker As Integer
        Dim rangeMod As Integer

        ranker = 50
        rangeMod = 50
        'LIMITATION
        If collectionNr <= 5 Then
            ranker -= 10 * (collectionNr - 1)
            rangeMod += 10 * (collectionNr - 1)
        Else
            ranker = 0
            rangeMod = 100
        End If
        If collectionNr <= 1 Then
            ranker = 50
            rangeMod = 50
        End If

        Dim tPos As Integer = -1
        For i = 0 To SL.Counter
            If SL.Id(i) = -99 Then
                tPos = i
                Exit For
            End If

        Next
        Dim total As Integer

        Dim individual As Integer
        Dim grandTotal As Integer
        total = rangeMod - ranker
        If tPos > -1 Then
            ' For example, with 3 job holders (band 30–70) and the sentinel sorted to index 2 of 4
            ' entries, the result is 30 + 40 × 3/4 = 60.
            individual = total * ((tPos + 1) / (SL.Counter + 1))
            grandTotal = individual + ranker
            Return grandTotal
        End If

        Return 0

    End Function
    ''' <summary>
    ''' Chooses one talk behaviour code from the codes stored as weights in SL. Each code gets a
    ''' score from the character's personality columns. Scores are compressed with a square root,
    ''' the two strongest are boosted, and scores are matched against the candidates. One code is
    ''' then drawn at random, with a seed derived from the round, the score data and charId. Returns
    ''' -1 when no candidate code has a score.
    ''' </summary>
    Public Function Helper_GetCharacterTalkCode(ByVal SL As SimpleStringList, ByVal charId As Integer) As Integer
        'prep string list

        'expl
        'Crude (and cumbercome) way to get character behaviour weighted by idle, bonding and paranoia
        'New 1.0.4651

        'bug fix 1.0.6008

        Dim i As Integer
        Dim charDistance As Integer
        Dim SL2 As SimpleList
        Dim general_stringlistId As Integer = CheckStringlistID("SE_Data", 196, 0, 0)
        Dim general_stringlistPos As Integer = game.HandyFunctionsObj.GetStringListByID(general_stringlistId)
        Dim weight As Integer
        Dim achievedNr As Integer
        Dim roleplayattitude As Integer
        Dim statusCurrent As Integer
        Dim awareness As Integer
        Dim boldness As Integer
        Dim repugnance As Integer
        Dim understanding As Integer
        Dim offensiveness As Integer


        Dim pos2 As Integer
        Dim typeFound As Boolean
        Dim SL3 As SimpleList

        Dim i2 As Integer
        Dim charType As Integer
        charType = Val(game.Data.StringListObj(general_stringlistPos).GetData(0, charId, 8))
        ' A character of type 21 always gets code 12 when it is a candidate, skipping all scoring.
        If charType = 21 And SL.FindWeight(12) > -1 Then
            Return 12
        End If
        i = SL.FindWeight(11)
        pos2 = SL.FindWeight(9)
        ' Candidate implications: code 11 pulls in 9 and 16, and code 10 pulls in 13, each reusing
        ' the triggering entry's ID. These additions are made on SL itself before scoring.
        If i > -1 And pos2 = -1 Then
            SL.Add(SL.Id(i), 9)

        End If
        i = SL.FindWeight(11)
        pos2 = SL.FindWeight(16)
        If i > -1 And pos2 = -1 Then
            SL.Add(SL.Id(i), 16)

        End If
        i = SL.FindWeight(10)
        pos2 = SL.FindWeight(13)
        If i > -1 And pos2 = -1 Then
            SL.Add(SL.Id(i), 13)

        End If

        Dim talkO As Integer
        Dim talkT As Integer

        SL2 = New SimpleList

        statusCurrent = Val(game.Data.StringListObj(general_stringlistPos).GetData(0, charId, 15))

        charDistance = Val(game.Data.StringListObj(general_stringlistPos).GetData(0, charId, 16))
        ' charDistance is the number of 6-round periods since the round in column 16. For example,
        ' 125 rounds gives Floor(20.83) = 20.
        charDistance = Math.Abs(game.Data.Round - charDistance)
        charDistance = Math.Floor(charDistance / 6)

        'Bit hard for politicians
        awareness = Val(game.Data.StringListObj(general_stringlistPos).GetData(0, charId, 51))
        offensiveness = Val(game.Data.StringListObj(general_stringlistPos).GetData(0, charId, 38))
        ' Code 2 needs high awareness (column 51) together with some offensiveness (column 38),
        ' with extra flat bonuses above awareness 70 and 90. For example, awareness 80 and
        ' offensiveness 35 score 165 + 20 + 20 = 205.
        If awareness > 50 And offensiveness > 25 Then
            talkO = (awareness - 25) * 3
            talkO += (offensiveness - 25) * 2

            If awareness > 70 Then talkO += 20
            If awareness > 90 Then talkO += 30
            SL2.Add(2, talkO)
        End If
        boldness = Val(game.Data.StringListObj(general_stringlistPos).GetData(0, charId, 39))
        If offensiveness > 32 Then
            talkO = (offensiveness - 32) * 6
            SL2.Add(3, talkO)

        End If
        If offensiveness > 45 Then

            talkO = (offensiveness - 37) * 12
            SL2.Add(5, talkO)

        End If
        If offensiveness < 21 Then


            ' Code 4 rewards low offensiveness. For example, offensiveness 10 gives (25 − 10) × 12
            ' = 180.
            talkO = (25 - offensiveness) * 12
            If talkO < 18 Then talkO += 30
            If talkO < 15 Then talkO += 40
            If talkO < 12 Then talkO += 60
            If talkO < 9 Then talkO += 90

            SL2.Add(4, talkO)

        End If
        repugnance = Val(game.Data.StringListObj(general_stringlistPos).GetData(0, charId, 37))
        If offensiveness > 30 And repugnance > 25 And awareness < 50 Then
            talkO = (offensiveness - 30) * 4
            talkO += (repugnance - 25) * 2
            talkO += (50 - awareness) * 3
            SL2.Add(6, talkO)

        End If
        ' Code 7 is only considered at status 1 (column 15), and code 14 only at status 2, so the
        ' same personality can yield different candidates by status.
        If statusCurrent = 1 Then
            If offensiveness < 22 And repugnance > 35 And awareness > 40 Then
                talkO = (17 - offensiveness) + (repugnance - 35)
                talkO = talkO * 2
                talkO += awareness - 40

                SL2.Add(7, talkO)

            End If
        End If
        If statusCurrent = 2 Then

            If repugnance > 25 And awareness > 40 And charDistance < 40 And offensiveness < 28 Then
                talkO = -20
                talkO += (awareness - 30) * 2
                talkO += (40 - charDistance) * 4
                If charDistance < 30 Then talkO += 20
                SL2.Add(14, talkO)

            End If
        End If
        ' Code 15 grows with how long ago column 16 was: the base score is multiplied by
        ' (charDistance − 50)/6, so it rises steeply for long gaps.
        If charDistance > 60 And offensiveness > 30 And boldness > 25 Then
            talkO = (offensiveness - 30) * 3
            talkO += (boldness - 25) * 2
            talkO = talkO * (charDistance - 50) / 6

            SL2.Add(15, talkO)
        End If


        'preps
        Dim understand As Integer

        'Reaction to Drive Characters
        understanding = Val(game.Data.StringListObj(general_stringlistPos).GetData(0, charId, 52))
        ' From here the same variables are reused for a second set of columns (45 to 49, and
        ' understanding in column 52). Earlier values of offensiveness and repugnance no longer
        ' apply.
        offensiveness = Val(game.Data.StringListObj(general_stringlistPos).GetData(0, charId, 49))
        repugnance = Val(game.Data.StringListObj(general_stringlistPos).GetData(0, charId, 47))
        If offensiveness > 70 And repugnance > 50 Or (repugnance > 70 And offensiveness > 50) Then
            talkO = (Math.Max(repugnance, offensiveness) - 63) * 4
            ' Code 8's score is scaled by understanding as a percentage. For example, a base of 28
            ' with understanding 50 becomes 14.
            talkO = talkO * understanding / 100
            SL2.Add(8, talkO)
        End If
        If repugnance < 40 Then
            talkO = (50 - repugnance) * 3
            If repugnance < 20 Then talkO += 20
            If repugnance < 10 Then talkO += 30
            SL2.Add(9, talkO)
        End If
        offensiveness = Val(game.Data.StringListObj(general_stringlistPos).GetData(0, charId, 48))
        If offensiveness > 50 Then
            talkO = (offensiveness - 50) * 2
            SL2.Add(10, talkO)
        End If
        If offensiveness < 50 Then
            talkO = (50 - offensiveness) * 2
            If offensiveness < 25 Then talkO *= 2
            SL2.Add(11, talkO)
        End If
        offensiveness = Val(game.Data.StringListObj(general_stringlistPos).GetData(0, charId, 45))
        If offensiveness < 50 Then
            talkO = (50 - offensiveness) * 2
            SL2.Add(12, talkO)
        End If
        If offensiveness > 50 Then
            talkO = (offensiveness - 50) * 2
            SL2.Add(13, talkO)
        End If
        offensiveness = Val(game.Data.StringListObj(general_stringlistPos).GetData(0, charId, 46))
        If offensiveness < 50 Then
            talkO = (50 - offensiveness) * 2
            If offensiveness < 30 Then talkO *= 2
            If offensiveness < 20 Then talkO *= 2
            SL2.Add(16, talkO)
        End If
        If offensiveness > 50 Then
            talkO = (offensiveness - 50) * 2
            SL2.Add(17, talkO)
        End If


        Dim totalWeight As Integer = 0

        ' Square root of ten times the score compresses differences. For example, 90 becomes 30
        ' and 250 becomes 50. totalWeight is summed here, before the boosts below, and later sizes
        ' the random option.
        For i = 0 To SL2.Counter
            boldness = SL2.Weight(i)
            boldness *= 10
            boldness = Math.Sqrt(boldness)
            SL2.Weight(i) = boldness
            totalWeight += boldness
        Next
        ' After ReverseSort, the entries at index 0 and 1 are tripled and doubled, so the top two
        ' scores dominate the draw.
        SL2.ReverseSort()
        If SL2.Counter > -1 Then
            SL2.Weight(0) = SL2.Weight(0) * 3
        End If
        If SL2.Counter > 0 Then
            SL2.Weight(1) = SL2.Weight(1) * 2
        End If

        typeFound = False
        SL3 = New SimpleList
        If SL.Counter > -1 Then
            For i2 = 0 To SL.Counter
                If SL.Weight(i2) = 1 Then typeFound = True
            Next
            ' When code 1 (random) is a candidate, it gets a third of the compressed total. Other
            ' candidates keep their boosted score. This branch uses AddWeight while the other uses
            ' Add. Candidates with no score in SL2 are dropped in both branches.
            If typeFound = True Then
                For i2 = 0 To SL.Counter
                    If SL.Weight(i2) = 1 Then 'Random
                        SL3.AddWeight(1, totalWeight / 3)
                    Else
                        pos2 = SL2.FindNr(SL.Weight(i2))
                        If pos2 > -1 Then SL3.AddWeight(SL.Weight(i2), SL2.Weight(pos2))

                    End If
                Next
            Else
                For i2 = 0 To SL.Counter
                    pos2 = SL2.FindNr(SL.Weight(i2))
                    If pos2 > -1 Then SL3.Add(SL.Weight(i2), SL2.Weight(pos2))



                Next
            End If
        End If
        If SL3.Counter > -1 Then
            'Random to use
            Dim aId As Integer
            ' The seed combines the round, the SL2 size, the first SL3 weight and charId. The same
            ' character with the same inputs in the same round therefore draws the same code.
            aId = SL3.GetRandomIdbasedOnWeightWithSeed(game.Data.Round * (1 + SL2.Counter * 100 + SL3.Weight(0)) * (charId))
            Return aId

        End If


        Return -1

    End Function
    ''' <summary>
    ''' Shorthand for the two-argument overload, passing -1 as its second argument.
    ''' </summary>
    Public Function Helper_Lookup(ByVal texty As String) As String

        'New 1.0.5580

        Return Helper_Lookup(texty, -1)

    End Function
    ''' <summary>
    ''' Copies the regime's row in list 143 (columns 8, 9 and 10) into column 5 of the rows keyed
    ''' NATION, NATIONAL, NATIONLEADER and NATIONALLEADER in list 266. The column 10 value is
    ''' written to both leader keys.
    ''' </summary>
    Public Sub Helper_Lookup_SetForRegime(ByVal regId As Integer)
        'New 1.0.5581
        Dim regime_stringlistId As Integer
        Dim regime_stringlistPos As Integer
        Dim targetStringlistId As Integer
        Dim targetStringlistPos As Integer
        Dim result As String

        regime_stringlistId = CheckStringlistID("SE_Data", 143, 0, 0)
        regime_stringlistPos = game.HandyFunctionsObj.GetStringListByID(regime_stringlistId)

        targetStringlistId = CheckStringlistID("SE_Data", 266, 0, 0)
        targetStringlistPos = game.HandyFunctionsObj.GetStringListByID(targetStringlistId)

        result = game.Data.StringListObj(regime_stringlistPos).GetData(0, regId, 8)
        game.Data.StringListObj(targetStringlistPos).SetData(0, "NATION", 5, result, True)

        result = game.Data.StringListObj(regime_stringlistPos).GetData(0, regId, 9)
        game.Data.StringListObj(targetStringlistPos).SetData(0, "NATIONAL", 5, result, True)

        result = game.Data.StringListObj(regime_stringlistPos).GetData(0, regId, 10)
        game.Data.StringListObj(targetStringlistPos).SetData(0, "NATIONLEADER", 5, result, True)
        game.Data.StringListObj(targetStringlistPos).SetData(0, "NATIONALLEADER", 5, result, True)

    End Sub
End Class
