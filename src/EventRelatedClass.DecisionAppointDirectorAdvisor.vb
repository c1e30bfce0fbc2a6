' Resolves the player's answer to an appointment decision for two posts, a director-type job and
' an advisor job, and queues an acknowledgement voice clip. Both Exec methods read their inputs
' from the UDS keys CHOICE, INSTANCE1ID, DISMISS and PPCOST<choice>. They then take one of three
' paths: dismissing the nominee, postponing when nothing is chosen, or appointing the chosen
' character. Appointing rewrites the character's row in the string list with ID 196 and adjusts
' regime corruption, the character's relation value and seniority effects. Postponing and
' appointing both remove the pending row from the current-leaders list, while dismissal returns
' before that removal. Every path ends with the voice clip followed by the vidcom setup, text and
' buttons calls.
Partial Public Class EventRelatedClass
    ''' <summary>
    ''' Builds a clip path from the character's sex and queues it with IO_AddWav. The sex comes from
    ''' column 15 of the character's row in the string list with ID 196. A value of 2 selects the
    ''' female .ogg set, where the folder number and clip number both vary. Any other value selects
    ''' the single male .wav folder.
    ''' </summary>
    Public Sub Helper_PlayWav_Acknowledged(charId As Integer, Optional directPlay As Boolean = False)
        Dim randomNumber As Integer
        Dim randy As Random
        Dim path As String
        Dim sexId As Integer = 1
        Dim randomNumberAck As Integer
        ' An id of -1 means there is no character. In that case the sex stays 1 and no string list
        ' row is read.
        If charId > -1 Then
            Dim stringListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 196, 0, 0))
            sexId = Val(game.Data.StringListObj(stringListId).GetData(0, charId, 15))
        End If

        randomNumber = 1
        ' The generator is seeded with charId, so a given character always draws the same folder
        ' number. Only the no-character case draws from the shared DrawMod.RandyNumber, which
        ' makes its clip vary from call to call.
        randy = New Random(charId)
        If charId = -1 Then
            ' Next's upper bound is exclusive, so the clip number here is 1 to 20.
            randomNumberAck = DrawMod.RandyNumber.Next(1, 21)
            sexId = 1
        Else
            ' The folder number is 1 to 4. A second generator with the same seed is used next, so
            ' the clip number is the first draw of that seed rather than the second. As a result,
            ' a character always gets the same clip.
            randomNumber = randy.Next(1, 5)
            Dim randy2 As Random = New Random(charId)
            randomNumberAck = randy2.Next(1, 21)
        End If

        ' Example: sex 2, folder 3 and clip 7 give "voiceovers_female3/acknowledged7.ogg". Any
        ' other sex with clip 7 gives "voiceovers/acknowledged7.wav".
        If sexId = 2 Then
            path = "voiceovers_female" & randomNumber.ToString & "/acknowledged"
            path = path & randomNumberAck.ToString
            path = path & ".ogg"
        Else
            path = "voiceovers/acknowledged"
            path = path & randomNumberAck.ToString
            path = path & ".wav"
        End If
        IO_AddWav(path)
        Return
    End Sub
    ''' <summary>
    ''' Applies the director appointment chosen for storyId. The sequence is: charge the cost,
    ''' vacate the character's old unit slot, and set the new job from the event instance. It then
    ''' adjusts corruption and the character's relation, applies the seniority effects, and removes
    ''' the pending decision row. The dismiss path works differently: it penalises the nominating
    ''' group and returns early, leaving the pending row in place.
    ''' </summary>
    Public Sub ExecHardcodedDecision_AppointDirector(storyId As Integer)
        Dim instanceResponse As Integer

        Dim SeStringListName As String = "SE_Data"
        Dim tmpSelection As Integer
        Dim characterChoiceID As Integer
        Dim instanceId As Integer
        Dim costPP As Integer
        Dim dismissLeader As Integer
        Dim noneSelected As Boolean
        Dim letterText As String
        Dim dTextLine1 As String
        Dim dTextLine2 As String
        Dim playerCharId As Integer
        Dim relationAdd As Integer = 0
        Dim seniorityPerc As Integer
        Dim seniorityBonus As Integer = 0

        Dim letterTextList As SimpleList
        Dim letterStringlistID As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        ' Both costs and corruption are applied to the regime whose turn it currently is.
        Dim regimeId As Integer = game.Data.RegimeObj(game.Data.Turn).id

        Dim vAppointDesc As Integer
        Dim vAppointName As Integer
        Dim vAppointResponse As Integer
        Dim vCharsPresent As Integer
        Dim vDecisions As Integer
        Dim vEvents As Integer
        Dim vLaws As Integer
        Dim vLeaderAttributes As Integer
        Dim vLeaderReqs As Integer
        Dim vLeaderReqsAdvisor As Integer
        Dim vLeaderReqsDirector As Integer
        Dim vRegimes As Integer
        Dim vRegVar As Integer

        ' The string list with ID 196 (vAppointName) is the per-character table used throughout.
        ' Columns 2 to 4 are read as names, 6 as job id and 7 as the job's unit or instance.
        ' Column 13 is read as the nominating group, 20 as the relation value that gets logged,
        ' and 22 is raised on dismissal.
        vAppointDesc = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SeStringListName, 191, 0, 0))
        vAppointName = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SeStringListName, 196, 0, 0))
        vAppointResponse = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SeStringListName, 204, 0, 0))

        vAppointDesc = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SeStringListName, 191, 0, 0))
        vAppointName = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SeStringListName, 196, 0, 0))

        vCharsPresent = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SeStringListName, 123, 0, 0))
        vLeaderAttributes = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SeStringListName, 148, 0, 0))
        vLeaderReqs = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SeStringListName, 144, 0, 0))

        vEvents = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SeStringListName, 184, 0, 0))
        vDecisions = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SeStringListName, 188, 0, 0))

        Dim vCurrentLeaders As Integer
        vCurrentLeaders = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Present", 79, 0, 0))

        vRegVar = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(SeStringListName, 210, 0, 0))

        vLeaderReqsDirector = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SeStringListName, 200, 0, 0))


        ' The cost key is suffixed with the chosen id. For example, a CHOICE of 12 reads PPCOST12.
        ' The cost is only charged on the appointment path.
        characterChoiceID = Val(CheckUDSKey("CHOICE", "", 0, 0))
        instanceId = Val(CheckUDSKey("INSTANCE1ID", "", 0, 0))
        costPP = Val(CheckUDSKey("PPCOST" & characterChoiceID.ToString, "", 0, 0))

        letterTextList = New SimpleList

        ' The player's character, found with argument 8, speaks in the vidcom when nothing is
        ' chosen or a nominee is dismissed.
        playerCharId = Helper_GetCharacterId(regimeId, 8, 0, 0, -1)
        noneSelected = False

        ' A choice below 1 means postpone. The player's character stands in for the name lookups,
        ' and noneSelected skips the appointment block.
        If characterChoiceID < 1 Then
            characterChoiceID = playerCharId
            noneSelected = True
        End If

        Dim leaderLastName As String = game.Data.StringListObj(vAppointName).GetData(0, characterChoiceID, 2)
        Dim leaderFirstname As String = game.Data.StringListObj(vAppointName).GetData(0, characterChoiceID, 3)
        Dim leaderFullName As String = game.Data.StringListObj(vAppointName).GetData(0, characterChoiceID, 4)
        Dim oldCharacterJob As String = Helper_GetCharacterJobTitle(characterChoiceID, False, False)
        Dim properName As String = leaderFirstname & " " & leaderFullName

        dismissLeader = Val(CheckUDSKey("DISMISS", "", 0, 0))

        ' Dismissal costs 2 resource points, or 40 when the regime has law 109. The names are
        ' reread for the dismissed id, because the ones read above belong to CHOICE.
        If dismissLeader > 0 Then
            Dim resCost As Integer = 2
            If game.EventRelatedObj.Helper_HasLaw(109, regimeId) Then
                resCost = 40
            End If
            game.Data.RegimeObj(game.Data.Turn).ResPts -= resCost

            Dim nomineeName As String = ""
            Dim relationAdd2 As Integer
            Dim botNomination As Integer
            Dim grId As Integer
            Dim grName As String
            Dim grRelation As Integer
            Dim grTmp As Integer
            Dim totalLBuff As Integer
            Dim totalLDebuff As Integer

            characterChoiceID = dismissLeader
            leaderLastName = game.Data.StringListObj(vAppointName).GetData(0, characterChoiceID, 2)
            leaderFirstname = game.Data.StringListObj(vAppointName).GetData(0, characterChoiceID, 3)
            leaderFullName = game.Data.StringListObj(vAppointName).GetData(0, characterChoiceID, 4)
            oldCharacterJob = Helper_GetCharacterJobTitle(characterChoiceID, False, False)
            nomineeName = leaderFirstname & " " & leaderFullName

            letterText = "Acknowledged sir. We've asked the nomination committee for a different candidate than " & nomineeName & "."

            ' Dismissing adds 10 to the candidate's column 22. A positive column 13 names a row in
            ' the list with ID 200 whose relation will be cut.
            botNomination = Val(game.Data.StringListObj(vAppointName).GetData(0, characterChoiceID, 13))
            relationAdd2 = Val(game.Data.StringListObj(vAppointName).GetData(0, characterChoiceID, 22))
            relationAdd2 += 10
            game.Data.StringListObj(vAppointName).SetData(0, characterChoiceID, 22, relationAdd2, False)

            If botNomination > 0 Then
                seniorityPerc = Helper_GetCharacterSeniorityRanking(regimeId, characterChoiceID, 0)
                ' The relation in column 5 is cut by (seniority / 10 + 5) percent, and CInt rounds
                ' halves to even. Example: seniority 40 gives a cut of 9%, so a relation of 50
                ' loses CInt(4.5) = 4 and drops to 46. The letter then reports a loss of 4.
                Dim relationDebuff As Integer = CInt(seniorityPerc / 10) + 5
                grRelation = Val(game.Data.StringListObj(vLeaderReqsDirector).GetData(0, botNomination, 5))
                grName = game.Data.StringListObj(vLeaderReqsDirector).GetData(0, botNomination, 4)


                grTmp = grRelation
                grRelation -= CInt(grRelation * relationDebuff / 100)

                totalLDebuff = grTmp - grRelation

                game.Data.StringListObj(vLeaderReqsDirector).SetData(0, botNomination, 5, grRelation, False)

                letterText &= ControlChars.NewLine & "This caused loss of " & totalLDebuff.ToString & " relation points with the " & grName & "."
            End If

            ' The speaker is switched back to the player's character, so the reply comes from them
            ' rather than from the dismissed nominee.
            characterChoiceID = playerCharId
            leaderLastName = game.Data.StringListObj(vAppointName).GetData(0, characterChoiceID, 2)
            leaderFirstname = game.Data.StringListObj(vAppointName).GetData(0, characterChoiceID, 3)
            leaderFullName = game.Data.StringListObj(vAppointName).GetData(0, characterChoiceID, 4)
            oldCharacterJob = Helper_GetCharacterJobTitle(characterChoiceID, False, False)
            properName = leaderFirstname & " " & leaderFullName

            Helper_PlayWav_Acknowledged(characterChoiceID, False)
            Helper_Vidcom_Setup(characterChoiceID, False)
            Helper_Vidcom_Text(letterText, False)
            helper_vidcom_buttons(Nothing, False)

            ' Returning here skips the removal of the pending row from vCurrentLeaders, so the
            ' decision entry stays in that list.
            Return
        End If

        If Not noneSelected Then
            game.Data.RegimeObj(game.Data.Turn).ResPts -= costPP

            ' The old job and unit are captured before column 6 and column 7 are overwritten.
            ' Their prestige can later raise the comparison baseline.
            Dim selectionJobId As Integer = Val(game.Data.StringListObj(vAppointName).GetData(0, characterChoiceID, 6))
            Dim selectionJobUnit As Integer = Val(game.Data.StringListObj(vAppointName).GetData(0, characterChoiceID, 7))
            Dim selectionPrestige As Integer = Helper_Get_Job_Prestige(selectionJobId, characterChoiceID, selectionJobUnit)

            If characterChoiceID > -1 Then
                Dim selectionPrId As Integer = Val(game.Data.StringListObj(vAppointName).GetData(0, characterChoiceID, 6))
                ' Jobs 2, 3 and 4 tied to a unit free that unit's slot by clearing variable 61. If
                ' the unit is not found, nothing is cleared.
                If (selectionJobId = 2 Or selectionJobId = 3 Or selectionJobId = 4) And selectionJobUnit > 0 Then
                    'leave slot vacant
                    Dim sourceUnitId As Integer = game.HandyFunctionsObj.GetHistoricalUnitByID(selectionJobUnit)
                    If sourceUnitId > -1 Then
                        game.Data.HistoricalUnitObj(sourceUnitId).SetHisVarValue(61, 0)
                    End If
                End If
            End If
            Dim selectionSub As Integer

            ' The new job depends on the event instance. Column 1 of the instance row in vEvents
            ' gives a row in vDecisions, and that row's column 2 selects job 5 (value 1) or job 9
            ' (value 2). Any other value leaves column 6 untouched and selectionSub at 0, and that
            ' 0 still feeds the prestige and rank lookups below.
            Dim buffCatId As Integer = Val(game.Data.StringListObj(vEvents).GetData(0, instanceId, 1))
            Dim determinedSubcat As Integer = Val(game.Data.StringListObj(vDecisions).GetData(0, buffCatId, 2))
            If determinedSubcat = 1 Then
                game.Data.StringListObj(vAppointName).SetData(0, characterChoiceID, 6, 5, False)
                selectionSub = 5
            End If
            If determinedSubcat = 2 Then
                game.Data.StringListObj(vAppointName).SetData(0, characterChoiceID, 6, 9, False)
                selectionSub = 9
            End If
            ' Column 7 now holds instanceId, which ties the appointee to this instance.
            game.Data.StringListObj(vAppointName).SetData(0, characterChoiceID, 7, instanceId, False)


            ' This log is written after column 6 changes, so the title it records is the new
            ' job's.
            AddLeaderLog(characterChoiceID, "Got appointed as " & Helper_GetCharacterJobTitle(characterChoiceID, False, False))



            Dim newJobPrestige As Integer = Helper_Get_Job_Prestige(selectionSub, characterChoiceID, -1)

            ' Column 10 is the prestige baseline that the new job is compared against. Column 11
            ' equal to 1 triggers the corruption adjustment and is cleared further down.
            Dim leaderStandardJobId As Integer = Val(game.Data.StringListObj(vAppointName).GetData(0, characterChoiceID, 10))
            Dim leaderPrestigeJobId As Integer = Val(game.Data.StringListObj(vAppointName).GetData(0, characterChoiceID, 11))

            Dim originalJobId As Integer = Val(game.Data.StringListObj(vAppointName).GetData(0, characterChoiceID, 9))
            Dim originalJob As Integer = Helper_Get_Job_Prestige(originalJobId, characterChoiceID, -1)

            ' With politics enabled and Designer at 231 or more, the original prestige comes from
            ' column 30. The baseline is also raised to at least the old job's prestige, so
            ' leaving a high-prestige post counts as a drop.
            If Helper_PolticsEnabled() And CInt(Val(game.Data.Designer)) >= 231 Then
                'original prestige
                originalJob = Val(game.Data.StringListObj(vAppointName).GetData(0, characterChoiceID, 30))

                leaderStandardJobId = Math.Max(leaderStandardJobId, selectionPrestige)
            End If

            If leaderPrestigeJobId = 1 Then
                ' The risk is a fifth of the original prestige. A new job of equal or higher
                ' prestige raises the regime's "word" value through Helper_GetInversePercentage. A
                ' lower one cuts it by risk percent, with a minimum of 1. Example: original 50
                ' gives risk 10, so a value of 30 on a drop becomes 30 - 3 = 27. The result never
                ' goes below 0.
                Dim corruptionRisk As Integer = originalJob / 5
                Dim currentCorruption As Integer = Val(game.Data.StringListObj(vRegVar).GetData2(0, regimeId, 1, "word", 2))
                If originalJob <= newJobPrestige Then
                    currentCorruption = currentCorruption + Helper_GetInversePercentage(currentCorruption, corruptionRisk, 100)
                Else
                    currentCorruption = currentCorruption - Math.Max(1, CInt(currentCorruption * corruptionRisk / 100))
                End If
                If currentCorruption < 0 Then
                    currentCorruption = 0
                End If
                game.Data.StringListObj(vRegVar).SetData2(0, regimeId, 1, "word", 2, currentCorruption, False)
            End If

            ' Column 20 is the character's relation. If the new prestige is above the baseline,
            ' the inverse percentage of the gap is added and the result capped at 100. Otherwise
            ' the relation loses gap percent of itself, at least 1. Example: relation 60, baseline
            ' 40 and new prestige 30 give 60 - 6 = 54.
            Dim leaderStandardJob As Integer = Val(game.Data.StringListObj(vAppointName).GetData(0, characterChoiceID, 20))
            Dim newLStandardJob As Integer

            If newJobPrestige > leaderStandardJobId Then
                newLStandardJob = leaderStandardJob + Helper_GetInversePercentage(leaderStandardJob, newJobPrestige - leaderStandardJobId, 100)
                If newLStandardJob > 100 Then
                    newLStandardJob = 100
                End If
            Else
                newLStandardJob = leaderStandardJob - Math.Max(1, CInt(leaderStandardJob * (leaderStandardJobId - newJobPrestige) / 100))


                ' With politics enabled, a row for this character in the list with ID 376 whose
                ' column 1 is 100959 doubles the loss, with a minimum of 2. Example: 60 with a gap
                ' of 10 becomes 60 - 12 = 48.
                If game.EventRelatedObj.Helper_PolticsEnabled() Then
                    Dim vCorruption As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SeStringListName, 376, 0, 0))
                    Dim checkCrFound As Integer
                    checkCrFound = game.Data.StringListObj(vCorruption).FindRow2(0, characterChoiceID, 1, 100959)
                    If checkCrFound > -1 Then
                        newLStandardJob = leaderStandardJob - Math.Max(2, CInt(2 * (leaderStandardJob * (leaderStandardJobId - newJobPrestige) / 100)))
                        If newLStandardJob < 0 Then
                            newLStandardJob = 0
                        End If
                    End If
                End If
            End If

            If newLStandardJob > 100 Then
                newLStandardJob = 100
            End If
            ' The change is taken against the value floored at 0. The logged and displayed
            ' figure therefore matches what is stored: a relation of 0 that would lose 1 reports
            ' no change.
            relationAdd = Math.Max(0, newLStandardJob) - leaderStandardJob
            ' A zero change writes no relation log.
            If relationAdd < 0 Then
                Helper_LeaderRelationLog(characterChoiceID, relationAdd.ToString & " due to appointment of " & properName)
            End If

            If relationAdd > 0 Then
                Helper_LeaderRelationLog(characterChoiceID, "+" & relationAdd.ToString & " due to appointment of " & properName)
            End If

            ' The relation is floored at 0 only after the change has been computed and logged, and
            ' only then is it stored.
            If newLStandardJob < 0 Then
                newLStandardJob = 0
            End If
            game.Data.StringListObj(vAppointName).SetData(0, characterChoiceID, 20, newLStandardJob, False)


            ' Clearing column 11 consumes the flag, so the corruption adjustment runs once per
            ' flag.
            game.Data.StringListObj(vAppointName).SetData(0, characterChoiceID, 11, 0, False)


            seniorityPerc = Helper_GetCharacterSeniorityRanking(regimeId, characterChoiceID, 0)
            Dim selJobRank As Integer = Helper_GetJobPrestigeRank(regimeId, selectionSub)
            ' The seniority change is (seniority percent × job rank / 100)² / 100. Example:
            ' seniority 80 and rank 50 give 40, then 1600, then 16. The letter reports this as
            ' +16%.
            Dim seniorRelChange As Integer = ((seniorityPerc * selJobRank / 100) ^ 2) / 100
            Helper_DoSeniorityChangeEffects(regimeId, characterChoiceID, seniorRelChange)
            seniorityBonus = seniorRelChange
        Else
            noneSelected = True
        End If

        ' The pending row is found by column 11 = storyId and column 12 = instanceId. It is
        ' removed on both appointment and postponement.
        tmpSelection = game.Data.StringListObj(vCurrentLeaders).FindRow2(11, storyId, 12, instanceId)
        game.Data.StringListObj(vCurrentLeaders).RemoveRow(tmpSelection)


        ' relationAdd and seniorityBonus stay 0 unless the appointment block ran, so a
        ' postponement letter carries no figures.
        If noneSelected Then
            letterText = "Acknowledged sir. Let's postpone this appointment for just now."
        Else
            letterText = "Honored with the trust, sir." & ControlChars.NewLine
            letterText &= "I'll need some time to take over the helm here, but expect me to be in full charge very soon."

            letterText &= ControlChars.NewLine & ControlChars.NewLine

            If relationAdd > 0 Then
                letterText &= "Relation improved with +" & relationAdd.ToString & " points."
            ElseIf relationAdd < 0 Then
                letterText &= "Relation diminished with " & relationAdd.ToString & " points."
            End If


            If seniorityBonus > 0 Then
                letterText &= ControlChars.NewLine & "Positive effects on relations with other leaders due to seniority of appointment: +" & seniorityBonus.ToString & "%."
            End If
        End If

        ' On postponement the speaker is the player's character. On appointment it is the
        ' appointee.
        Helper_PlayWav_Acknowledged(characterChoiceID, False)
        Helper_Vidcom_Setup(characterChoiceID, False)
        Helper_Vidcom_Text(letterText, False)
        helper_vidcom_buttons(Nothing, False)

    End Sub
    ''' <summary>
    ''' Applies an advisor appointment. It follows the same paths as the director method, with these
    ''' differences: the job is always 6 and column 7 is cleared. Corruption rises only when the new
    ''' prestige is strictly higher, the relation rises when prestige is equal or higher, and there
    ''' is no final cap of 100. Postponing also schedules the next advisor round.
    ''' </summary>
    Public Sub ExecHardcodedDecision_AppointAdvisor(storyId As Integer)
        Dim instanceResponse As Integer
        Dim SeStringListName As String = "SE_Data"
        Dim tmpSelection As Integer
        Dim characterChoiceID As Integer
        Dim instanceId As Integer
        Dim costPP As Integer
        Dim dismissLeader As Integer
        Dim noneSelected As Boolean
        Dim letterText As String
        Dim dTextLine1 As String
        Dim dTextLine2 As String
        Dim playerCharId As Integer
        Dim relationAdd As Integer = 0

        Dim diffReduce As Integer = 0
        Dim letterTextList As SimpleList
        Dim letterStringlistID As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim regimeId As Integer = game.Data.RegimeObj(game.Data.Turn).id

        Dim vAppointDesc As Integer
        Dim vAppointName As Integer
        Dim vAppointResponse As Integer
        Dim vCharsPresent As Integer
        Dim vDecisions As Integer
        Dim vEvents As Integer
        Dim vLaws As Integer
        Dim vLeaderAttributes As Integer
        Dim vLeaderReqs As Integer
        Dim vLeaderReqsAdvisor As Integer
        Dim vLeaderReqsDirector As Integer
        Dim vRegimes As Integer
        Dim vRegVar As Integer


        vAppointDesc = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SeStringListName, 191, 0, 0))
        vAppointName = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SeStringListName, 196, 0, 0))
        vAppointResponse = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SeStringListName, 204, 0, 0))

        vAppointDesc = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SeStringListName, 191, 0, 0))
        vAppointName = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SeStringListName, 196, 0, 0))

        vCharsPresent = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SeStringListName, 123, 0, 0))
        vLeaderAttributes = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SeStringListName, 148, 0, 0))
        vLeaderReqs = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SeStringListName, 144, 0, 0))

        Dim vCurrentLeaders As Integer
        Dim countLeaders As Integer
        vCurrentLeaders = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Present", 79, 0, 0))

        vRegVar = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(SeStringListName, 210, 0, 0))

        vLeaderReqsDirector = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SeStringListName, 200, 0, 0))


        characterChoiceID = Val(CheckUDSKey("CHOICE", "", 0, 0))
        instanceId = Val(CheckUDSKey("INSTANCE1ID", "", 0, 0))
        ' As in the director method, the cost key is suffixed with the choice, and the cost is
        ' charged only when a character is appointed.
        costPP = Val(CheckUDSKey("PPCOST" & characterChoiceID.ToString, "", 0, 0))

        letterTextList = New SimpleList

        playerCharId = Helper_GetCharacterId(regimeId, 8, 0, 0, -1)
        noneSelected = False

        ' A choice below 1 means postpone, and the player's character stands in as the speaker.
        If characterChoiceID < 1 Then
            characterChoiceID = playerCharId
            noneSelected = True
        End If

        Dim leaderLastName As String = game.Data.StringListObj(vAppointName).GetData(0, characterChoiceID, 2)
        Dim leaderFirstname As String = game.Data.StringListObj(vAppointName).GetData(0, characterChoiceID, 3)
        Dim leaderFullName As String = game.Data.StringListObj(vAppointName).GetData(0, characterChoiceID, 4)
        Dim oldCharacterJob As String = Helper_GetCharacterJobTitle(characterChoiceID, False, False)
        Dim properName As String = leaderFirstname & " " & leaderFullName

        dismissLeader = Val(CheckUDSKey("DISMISS", "", 0, 0))

        ' The dismiss path matches the director one, including the cut to the group row in the
        ' list with ID 200. Example: seniority 25 gives CInt(2.5) = 2, plus 5, for a 7% cut.
        If dismissLeader > 0 Then
            Dim resCost As Integer = 2
            If game.EventRelatedObj.Helper_HasLaw(109, regimeId) Then
                resCost = 40
            End If
            game.Data.RegimeObj(game.Data.Turn).ResPts -= resCost

            Dim nomineeName As String = ""
            Dim relationAdd2 As Integer
            Dim botNomination As Integer
            Dim grId As Integer
            Dim grName As String
            Dim grRelation As Integer
            Dim grTmp As Integer
            Dim totalLBuff As Integer
            Dim totalLDebuff As Integer

            characterChoiceID = dismissLeader
            leaderLastName = game.Data.StringListObj(vAppointName).GetData(0, characterChoiceID, 2)
            leaderFirstname = game.Data.StringListObj(vAppointName).GetData(0, characterChoiceID, 3)
            leaderFullName = game.Data.StringListObj(vAppointName).GetData(0, characterChoiceID, 4)
            oldCharacterJob = Helper_GetCharacterJobTitle(characterChoiceID, False, False)
            nomineeName = leaderFirstname & " " & leaderFullName

            letterText = "Acknowledged sir. We've asked the nomination committee for a different candidate than " & nomineeName & "."

            botNomination = Val(game.Data.StringListObj(vAppointName).GetData(0, characterChoiceID, 13))
            relationAdd2 = Val(game.Data.StringListObj(vAppointName).GetData(0, characterChoiceID, 22))
            relationAdd2 += 10
            game.Data.StringListObj(vAppointName).SetData(0, characterChoiceID, 22, relationAdd2, False)

            If botNomination > 0 Then
                Dim seniorityPerc As Integer = Helper_GetCharacterSeniorityRanking(regimeId, characterChoiceID, 0)
                Dim relationDebuff As Integer = CInt(seniorityPerc / 10) + 5
                grRelation = Val(game.Data.StringListObj(vLeaderReqsDirector).GetData(0, botNomination, 5))
                grName = game.Data.StringListObj(vLeaderReqsDirector).GetData(0, botNomination, 4)


                grTmp = grRelation
                grRelation -= CInt(grRelation * relationDebuff / 100)

                totalLDebuff = grTmp - grRelation

                game.Data.StringListObj(vLeaderReqsDirector).SetData(0, botNomination, 5, grRelation, False)

                letterText &= ControlChars.NewLine & "This caused loss of " & totalLDebuff.ToString & " relation points with the " & grName & "."
            End If

            characterChoiceID = playerCharId
            leaderLastName = game.Data.StringListObj(vAppointName).GetData(0, characterChoiceID, 2)
            leaderFirstname = game.Data.StringListObj(vAppointName).GetData(0, characterChoiceID, 3)
            leaderFullName = game.Data.StringListObj(vAppointName).GetData(0, characterChoiceID, 4)
            oldCharacterJob = Helper_GetCharacterJobTitle(characterChoiceID, False, False)
            properName = leaderFirstname & " " & leaderFullName

            Helper_PlayWav_Acknowledged(characterChoiceID, False)
            Helper_Vidcom_Setup(characterChoiceID, False)
            Helper_Vidcom_Text(letterText, False)
            helper_vidcom_buttons(Nothing, False)

            Return
        End If

        If Not noneSelected Then
            game.Data.RegimeObj(game.Data.Turn).ResPts -= costPP

            ' This log uses fixed text and is written before the job columns change.
            AddLeaderLog(characterChoiceID, "Got appointed as an Advisor.")


            Dim selectionJobId As Integer = Val(game.Data.StringListObj(vAppointName).GetData(0, characterChoiceID, 6))
            Dim selectionJobUnit As Integer = Val(game.Data.StringListObj(vAppointName).GetData(0, characterChoiceID, 7))
            Dim selectionPrestige As Integer = Helper_Get_Job_Prestige(selectionJobId, characterChoiceID, selectionJobUnit)

            If characterChoiceID > -1 Then
                Dim selectionPrId As Integer = Val(game.Data.StringListObj(vAppointName).GetData(0, characterChoiceID, 6))

                If (selectionJobId = 2 Or selectionJobId = 3 Or selectionJobId = 4) And selectionJobUnit > 0 Then
                    'leave slot vacant
                    Dim sourceUnitId As Integer = game.HandyFunctionsObj.GetHistoricalUnitByID(selectionJobUnit)

                    If sourceUnitId > -1 Then
                        game.Data.HistoricalUnitObj(sourceUnitId).SetHisVarValue(61, 0)
                    End If
                End If
            End If

            ' Job 6 is set and column 7 is cleared to 0, so an advisor is not tied to a unit or an
            ' instance.
            game.Data.StringListObj(vAppointName).SetData(0, characterChoiceID, 6, 6, False)
            Dim selectionSub As Integer = 6


            game.Data.StringListObj(vAppointName).SetData(0, characterChoiceID, 7, 0, False)


            Dim newJobPrestige As Integer = Helper_Get_Job_Prestige(selectionSub, characterChoiceID, -1)

            Dim leaderStandardJobId As Integer = Val(game.Data.StringListObj(vAppointName).GetData(0, characterChoiceID, 10))
            Dim leaderPrestigeJobId As Integer = Val(game.Data.StringListObj(vAppointName).GetData(0, characterChoiceID, 11))

            Dim originalJobId As Integer = Val(game.Data.StringListObj(vAppointName).GetData(0, characterChoiceID, 9))
            Dim originalJob As Integer = Helper_Get_Job_Prestige(originalJobId, characterChoiceID, -1)

            If Helper_PolticsEnabled() And CInt(Val(game.Data.Designer)) >= 231 Then
                'original prestige
                originalJob = Val(game.Data.StringListObj(vAppointName).GetData(0, characterChoiceID, 30))

                leaderStandardJobId = Math.Max(leaderStandardJobId, selectionPrestige)
            End If

            If leaderPrestigeJobId = 1 Then
                ' Here the comparison is strict, so equal prestige lowers the "word" value,
                ' whereas the director method raises it.
                Dim corruptionRisk As Integer = originalJob / 5
                Dim currentCorruption As Integer = Val(game.Data.StringListObj(vRegVar).GetData2(0, regimeId, 1, "word", 2))
                If originalJob < newJobPrestige Then
                    currentCorruption = currentCorruption + Helper_GetInversePercentage(currentCorruption, corruptionRisk, 100)
                Else
                    currentCorruption = currentCorruption - Math.Max(1, CInt(currentCorruption * corruptionRisk / 100))
                End If
                If currentCorruption < 0 Then
                    currentCorruption = 0
                End If
                game.Data.StringListObj(vRegVar).SetData2(0, regimeId, 1, "word", 2, currentCorruption, False)
            End If

            Dim leaderStandardJob As Integer = Val(game.Data.StringListObj(vAppointName).GetData(0, characterChoiceID, 20))
            Dim newLStandardJob As Integer

            ' Here equal prestige takes the raise branch with a gap of 0. Only that branch is
            ' capped at 100.
            If newJobPrestige >= leaderStandardJobId Then
                newLStandardJob = leaderStandardJob + Helper_GetInversePercentage(leaderStandardJob, newJobPrestige - leaderStandardJobId, 100)
                If newLStandardJob > 100 Then
                    newLStandardJob = 100
                End If
            Else
                newLStandardJob = leaderStandardJob - Math.Max(1, CInt(leaderStandardJob * (leaderStandardJobId - newJobPrestige) / 100))


                If game.EventRelatedObj.Helper_PolticsEnabled() Then
                    Dim vCorruption As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SeStringListName, 376, 0, 0))
                    Dim checkCrFound As Integer
                    checkCrFound = game.Data.StringListObj(vCorruption).FindRow2(0, characterChoiceID, 1, 100959)
                    If checkCrFound > -1 Then
                        newLStandardJob = leaderStandardJob - Math.Max(2, CInt(2 * (leaderStandardJob * (leaderStandardJobId - newJobPrestige) / 100)))
                        If newLStandardJob < 0 Then
                            newLStandardJob = 0
                        End If
                    End If
                End If
            End If

            ' Logged as in the director method: the change is measured against the value floored
            ' at 0, and a zero change is not logged.
            relationAdd = Math.Max(0, newLStandardJob) - leaderStandardJob
            If relationAdd < 0 Then
                Helper_LeaderRelationLog(characterChoiceID, relationAdd.ToString & " due to appointment of " & properName)
            End If

            If relationAdd > 0 Then
                Helper_LeaderRelationLog(characterChoiceID, "+" & relationAdd.ToString & " due to appointment of " & properName)
            End If

            If newLStandardJob < 0 Then
                newLStandardJob = 0
            End If
            game.Data.StringListObj(vAppointName).SetData(0, characterChoiceID, 20, newLStandardJob, False)


            game.Data.StringListObj(vAppointName).SetData(0, characterChoiceID, 11, 0, False)


            ' The same squared seniority formula as the director method is used, with the rank of
            ' job 6. The result is shown in the letter through diffReduce.
            Dim seniorityPerc As Integer = Helper_GetCharacterSeniorityRanking(regimeId, characterChoiceID, 0)
            Dim selJobRank As Integer = Helper_GetJobPrestigeRank(regimeId, selectionSub)
            Dim seniorRelChange As Integer = ((seniorityPerc * selJobRank / 100) ^ 2) / 100
            Helper_DoSeniorityChangeEffects(regimeId, characterChoiceID, seniorRelChange)
            diffReduce = seniorRelChange
        Else
            noneSelected = True
        End If

        tmpSelection = game.Data.StringListObj(vCurrentLeaders).FindRow2(11, storyId, 12, instanceId)
        game.Data.StringListObj(vCurrentLeaders).RemoveRow(tmpSelection)


        If noneSelected Then
            letterText = "Acknowledged sir. Let's postpone this appointment for just now."
            ' Postponing sets "advisorRound" to the current round plus 4 to 7, because Next(4, 8)
            ' excludes 8. For example, round 20 stores a value from 24 to 27.
            countLeaders = game.Data.Round + DrawMod.RandyNumber.Next(4, 8)

            game.Data.StringListObj(vRegVar).SetData2(0, regimeId, 1, "advisorRound", 2, countLeaders, True)
        Else
            letterText = "Honored with your choice, sir." & ControlChars.NewLine
            letterText &= "I'll be ready to advise and to be sent where you think i'll be needed."


            letterText &= ControlChars.NewLine & ControlChars.NewLine

            If relationAdd > 0 Then
                letterText &= "Relation improved with +" & relationAdd.ToString & " points."
            ElseIf relationAdd < 0 Then
                letterText &= "Relation diminished with " & relationAdd.ToString & " points."
            End If


            If diffReduce > 0 Then
                letterText &= ControlChars.NewLine & "Positive effects on relations with other leaders due to seniority of appointment: +" & diffReduce.ToString & "%."
            End If
        End If

        ' The appointee speaks after an appointment, and the player's character speaks after a
        ' postponement.
        Helper_PlayWav_Acknowledged(characterChoiceID, False)
        Helper_Vidcom_Setup(characterChoiceID, False)
        Helper_Vidcom_Text(letterText, False)
        helper_vidcom_buttons(Nothing, False)

    End Sub

End Class
