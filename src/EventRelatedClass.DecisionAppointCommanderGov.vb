' Carries out the player's answer to two hardcoded decisions: putting a leader in command of a
' unit, or making a leader governor. Both methods read the decision's outcome from UDS keys
' (CHOICE, INSTANCE1ID, PPCOST<choice>, DISMISS) and follow the same three-way path. A positive
' DISMISS rejects a candidate, cuts a committee relation value and returns early. A CHOICE below 1
' postpones. Any other CHOICE appoints that character, rewriting job, link, backup-job preference
' and realm word values, then applying seniority effects. All state lives in game.Data string
' lists, HisVar 61 of historical units and the current regime's ResPts, and each outcome ends with
' the same four vidcom helper calls.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Appoints a leader as commander of the unit whose id is in INSTANCE1ID. The job code written
    ''' for the leader depends on that unit's Type, and the unit's HisVar 61 is pointed back at the
    ''' leader.
    ''' </summary>
    Public Sub ExecHardcodedDecision_AppointCommander(storyId As Integer)
        Dim leaderrace As Integer
        Dim leadername As String

        Dim eventstringlist As String = "SE_Data"
        Dim choice As Integer
        Dim cost As Integer
        Dim instance1id As Integer
        Dim instance1historicalid As Integer
        Dim instance1unitid As Integer

        Dim instance1type As Integer
        Dim instance1name As String

        Dim subject As String = ""
        Dim content As String = ""
        Dim list As SimpleList
        Dim choice2id As Integer
        Dim msgid As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim dismiss As Boolean
        Dim realmid As Integer
        Dim pcid As Integer
        Dim seniorityeffect As Integer
        Dim relationdiff As Integer

        Dim ul_stringlist As Integer
        Dim ull_stringlist As Integer
        Dim committee_stringlist As Integer
        Dim vul_stringlist As Integer
        Dim uil_stringlist As Integer
        Dim rl_stringlist As Integer
        Dim eoc_stringlist As Integer
        Dim uo_stringlist As Integer
        Dim uijl_stringlist As Integer
        Dim vul2_stringlist As Integer
        Dim eel_stringlist As Integer
        Dim blstringlist As Integer
        Dim pres_story_stringlist As Integer
        Dim leaderrels_stringlist As Integer
        Dim wordstable_stringlist As Integer

        ' realmid is the id of the regime whose turn it is, and ResPts is charged on that same
        ' regime object.
        realmid = game.Data.RegimeObj(game.Data.Turn).id

        ul_stringlist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(eventstringlist, 191, 0, 0))
        uijl_stringlist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(eventstringlist, 196, 0, 0))
        uil_stringlist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(eventstringlist, 204, 0, 0))
        ull_stringlist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(eventstringlist, 191, 0, 0))
        ' Every per-character read and write below goes through this list, with the character id
        ' as the second argument and a column number as the third: 2 to 4 for names, 6 for the job
        ' code, 7 for the linked id, 9 to 11 for earlier job data, 13 for a committee id, 20 for
        ' backup-job preference, 22 for a backup index.
        leaderrels_stringlist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(eventstringlist, 196, 0, 0))
        rl_stringlist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(eventstringlist, 123, 0, 0))
        eoc_stringlist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(eventstringlist, 148, 0, 0))
        uo_stringlist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(eventstringlist, 144, 0, 0))
        vul_stringlist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(eventstringlist, 184, 0, 0))
        vul2_stringlist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(eventstringlist, 188, 0, 0))
        pres_story_stringlist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Present", 79, 0, 0))
        wordstable_stringlist = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(eventstringlist, 210, 0, 0))
        committee_stringlist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(eventstringlist, 200, 0, 0))

        ' Val yields 0 for an empty or non-numeric key, so a missing CHOICE falls into the
        ' postponement branch below.
        choice = Val(CheckUDSKey("CHOICE", "", 0, 0))
        instance1id = Val(CheckUDSKey("INSTANCE1ID", "", 0, 0))
        ' The cost key is built from the raw choice before it can be replaced by pcid, so choice 7
        ' reads PPCOST7.
        cost = Val(CheckUDSKey("PPCOST" + choice.ToString, "", 0, 0))
        ' The unit id from the decision is turned into a historical unit index, which supplies the
        ' Type and Name used below.
        instance1historicalid = game.HandyFunctionsObj.GetHistoricalUnitByID(instance1id)
        instance1unitid = game.HandyFunctionsObj.GetUnitByHistorical(instance1historicalid)
        instance1type = game.Data.HistoricalUnitObj(instance1historicalid).Type
        instance1name = game.Data.HistoricalUnitObj(instance1historicalid).Name

        list = New SimpleList
        ' pcid is the character who speaks when the decision is postponed and who gives the reply
        ' after a dismissal.
        pcid = Helper_GetCharacterId(realmid, 8, 0, 0, -1)
        dismiss = False
        seniorityeffect = 0

        ' Any CHOICE of 0 or less means postponement: no cost is charged, and the reply comes from
        ' pcid.
        If choice < 1 Then
            choice = pcid
            dismiss = True
        End If

        leadername = game.Data.StringListObj(leaderrels_stringlist).GetData(0, choice, 2)

        Dim strForename = game.Data.StringListObj(leaderrels_stringlist).GetData(0, choice, 3)
        Dim strSurname = game.Data.StringListObj(leaderrels_stringlist).GetData(0, choice, 4)
        Dim strJobTitle = Helper_GetCharacterJobTitle(choice, False, False)

        ' The name quoted in relation logs is forename and surname joined by one space, replacing
        ' the column 2 value read just above.
        leadername = strForename & " " & strSurname

        'QUICKFIX
        Dim dismiss2 As Integer = Val(CheckUDSKey("DISMISS", "", 0, 0))
        ' DISMISS holds the id of a rejected candidate and is checked before the CHOICE outcome,
        ' so a dismissal overrides both appointment and postponement.
        If dismiss2 > 0 Then
            'DISMISSAL
            Dim dismissal_cost As Integer = 2
            ' A dismissal costs 2 ResPts, or 40 while Helper_HasLaw reports law 109 for this
            ' realm.
            If game.EventRelatedObj.Helper_HasLaw(109, realmid) = True Then dismissal_cost = 40
            game.Data.RegimeObj(game.Data.Turn).ResPts -= dismissal_cost
            Dim leaderdismissal_name As String = ""

            choice = dismiss2
            leadername = game.Data.StringListObj(leaderrels_stringlist).GetData(0, choice, 2)

            Dim strForename2 = game.Data.StringListObj(leaderrels_stringlist).GetData(0, choice, 3)
            Dim strSurname2 = game.Data.StringListObj(leaderrels_stringlist).GetData(0, choice, 4)
            Dim strJobTitle2 = Helper_GetCharacterJobTitle(choice, False, False)

            leaderdismissal_name = strForename2 & " " & strSurname2

            content = "Acknowledged sir. We've asked the nomination committee for a different candidate than " & leaderdismissal_name & "."
            ' Column 13 of the rejected candidate names a committee entry; 0 or a non-numeric
            ' value skips the relation penalty.
            Dim dismissed_commanderid As Integer = Val(game.Data.StringListObj(leaderrels_stringlist).GetData(0, choice, 13))

            Dim backupindex As Integer = Val(game.Data.StringListObj(leaderrels_stringlist).GetData(0, choice, 22))
            backupindex += 10
            ' Each dismissal raises the candidate's column 22 value by 10, so 5 becomes 15 and a
            ' second dismissal makes it 25.
            game.Data.StringListObj(leaderrels_stringlist).SetData(0, choice, 22, backupindex, False)

            If dismissed_commanderid > 0 Then
                Dim seniority As Integer
                Dim seniorityeffect1 As Integer
                Dim seniorityeffect2 As Integer
                Dim committee_val2 As Integer
                Dim lord_val As Integer
                seniority = Helper_GetCharacterSeniorityRanking(realmid, choice, 0)
                ' The penalty percent is the seniority ranking divided by 10, rounded by CInt
                ' (which rounds halves to even), plus 5. For example, 47 gives 4.7, which rounds
                ' to 5, so the penalty is 10%; 45 gives 4.5, which rounds to 4, so it is 9%.
                seniorityeffect1 = CInt(seniority / 10) + 5
                lord_val = Val(game.Data.StringListObj(committee_stringlist).GetData(0, dismissed_commanderid, 5))
                Dim dismissed_relation As String = game.Data.StringListObj(committee_stringlist).GetData(0, dismissed_commanderid, 4)

                committee_val2 = lord_val
                ' The committee value loses that percent, rounded. At 60 with 10% it drops by 6 to
                ' 54, and the 6 is the loss reported in the message.
                lord_val -= CInt((lord_val * seniorityeffect1) / 100)
                seniorityeffect2 = committee_val2 - lord_val
                game.Data.StringListObj(committee_stringlist).SetData(0, dismissed_commanderid, 5, lord_val, False)
                content += vbNewLine & "This caused loss of " & seniorityeffect2.ToString & " relation points with the " & dismissed_relation & "."
            End If
            ' The reply switches back to pcid, so the rejected candidate is not the one who
            ' speaks.
            choice = pcid

            leadername = game.Data.StringListObj(leaderrels_stringlist).GetData(0, choice, 2)

            strForename = game.Data.StringListObj(leaderrels_stringlist).GetData(0, choice, 3)
            strSurname = game.Data.StringListObj(leaderrels_stringlist).GetData(0, choice, 4)
            strJobTitle = Helper_GetCharacterJobTitle(choice, False, False)

            leadername = strForename & " " & strSurname

            Helper_PlayWav_Acknowledged(choice, False)
            Helper_Vidcom_Setup(choice, False)
            Helper_Vidcom_Text(content, False)
            helper_vidcom_buttons(Nothing, False)
            ' Leaving here skips the story-row removal below, so after a dismissal the decision's
            ' row stays in the presentation list.
            Exit Sub
        End If
        relationdiff = 0

        If dismiss = False Then
            'APPOINT
            game.Data.RegimeObj(game.Data.Turn).ResPts -= cost
            ' The leader's current job code and linked id are read before being overwritten, so
            ' currentprestige reflects the post being left.
            Dim current_job As Integer = Val(game.Data.StringListObj(leaderrels_stringlist).GetData(0, choice, 6))
            Dim current_pc As Integer = Val(game.Data.StringListObj(leaderrels_stringlist).GetData(0, choice, 7))
            Dim currentprestige As Integer = Helper_Get_Job_Prestige(current_job, choice, current_pc)

            If choice > -1 Then
                Dim jobresult12 As Integer = Val(game.Data.StringListObj(leaderrels_stringlist).GetData(0, choice, 6))

                ' If the old job is 2, 3 or 4 and an old unit id is stored, HisVar 61 of that unit is
                ' set to 0 before the new post is written.
                If (jobresult12 = 2 Or jobresult12 = 3 Or jobresult12 = 4) And current_pc > 0 Then
                    Dim com_id12 As Integer = game.HandyFunctionsObj.GetHistoricalUnitByID(current_pc)
                    If com_id12 > -1 Then
                        game.Data.HistoricalUnitObj(com_id12).SetHisVarValue(61, 0)
                    End If
                End If
            End If

            Dim commanderid As Integer

            ' Types below 5 map to job 2, type 5 to job 3 and type 8 to job 4. For any other type
            ' no branch runs: column 6 keeps its old value and commanderid stays 0 for the
            ' prestige lookups below.
            If instance1type < 5 Then
                game.Data.StringListObj(leaderrels_stringlist).SetData(0, choice, 6, 2, False)
                commanderid = 2
            ElseIf instance1type = 5 Then
                game.Data.StringListObj(leaderrels_stringlist).SetData(0, choice, 6, 3, False)
                commanderid = 3
            ElseIf instance1type = 8 Then
                game.Data.StringListObj(leaderrels_stringlist).SetData(0, choice, 6, 4, False)
                commanderid = 4
            End If

            ' Column 7 stores the unit id rather than the historical index, which is why the
            ' clearing step above converts it with GetHistoricalUnitByID.
            game.Data.StringListObj(leaderrels_stringlist).SetData(0, choice, 7, instance1id, False)
            ' The log text takes the job title looked up after the new job code and link have been
            ' stored.
            AddLeaderLog(choice, "Got appointed as " & Helper_GetCharacterJobTitle(choice, False, False))

            ' Prestige of the new post, asked for with -1 as the linked id, unlike
            ' currentprestige, which passed the old link.
            Dim appjobprestige As Integer = Helper_Get_Job_Prestige(commanderid, choice, -1)

            Dim existingjobprestige As Integer = Val(game.Data.StringListObj(leaderrels_stringlist).GetData(0, choice, 10))
            Dim existingjobprestige2 As Integer = Val(game.Data.StringListObj(leaderrels_stringlist).GetData(0, choice, 11))
            Dim existingjob As Integer = Val(game.Data.StringListObj(leaderrels_stringlist).GetData(0, choice, 9))
            Dim existingprestige As Integer = Helper_Get_Job_Prestige(existingjob, choice, -1)

            ' When politics is enabled and Designer is at least 231, the comparison prestige comes
            ' from column 30, and the old job prestige is raised to at least the prestige of the
            ' post being left.
            If Helper_PolticsEnabled() = True And CInt(Val(game.Data.Designer)) >= 231 Then
                existingprestige = Val(game.Data.StringListObj(leaderrels_stringlist).GetData(0, choice, 30))
                existingjobprestige = Math.Max(existingjobprestige, currentprestige)
            End If

            ' The realm word value is adjusted only while column 11 is 1. Column 11 is reset to 0
            ' below, so the adjustment happens once per time the flag is set.
            If existingjobprestige2 = 1 Then
                Dim swap1 As Integer
                Dim swap2 As Integer
                ' One fifth of the old prestige, stored as an Integer, so 42 gives 8.
                swap1 = existingprestige / 5
                swap2 = Val(game.Data.StringListObj(wordstable_stringlist).GetData2(0, realmid, 1, "word", 2))

                If existingprestige < appjobprestige Then
                    swap2 += Helper_GetInversePercentage(swap2, swap1, 100)
                Else
                    ' A move to a post of no higher prestige cuts the word value by swap1 percent,
                    ' with a minimum cut of 1. For example, 30 with 8% gives 2.4, rounded to 2,
                    ' leaving 28; a value of 0 would fall to -1 and is floored to 0 below.
                    swap2 -= Math.Max(1, CInt((swap2 * swap1) / 100))
                End If

                If 0 > swap2 Then swap2 = 0
                game.Data.StringListObj(wordstable_stringlist).SetData2(0, realmid, 1, "word", 2, swap2, False)
            End If

            Dim existingbackupjobpref As Integer = Val(game.Data.StringListObj(leaderrels_stringlist).GetData(0, choice, 20))
            Dim chosenbackupjobpref As Integer
            Dim difference As Integer
            ' A post at least as prestigious as the old one raises the backup-job preference
            ' through Helper_GetInversePercentage, capped at 100. A less prestigious post lowers
            ' it by the preference times the prestige gap over 100, at least 1: preference 50 with
            ' old 70 and new 40 gives 50 × 30 / 100 = 15, so the result is 35.
            If appjobprestige >= existingjobprestige Then
                difference = appjobprestige - existingjobprestige
                chosenbackupjobpref = existingbackupjobpref + Helper_GetInversePercentage(existingbackupjobpref, difference, 100)
                If chosenbackupjobpref > 100 Then chosenbackupjobpref = 100
            Else
                difference = Math.Max(1, CInt((existingbackupjobpref * (existingjobprestige - appjobprestige)) / 100))
                chosenbackupjobpref = existingbackupjobpref - difference
                If game.EventRelatedObj.Helper_PolticsEnabled() = True Then
                    Dim genderid As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(eventstringlist, 376, 0, 0))
                    ' For a character that FindRow2 matches in list 376 with value 100959, the
                    ' drop is doubled, with a minimum of 2, and floored at 0. The same numbers
                    ' give 2 × 15 = 30, so 50 becomes 20.
                    If game.Data.StringListObj(genderid).FindRow2(0, choice, 1, 100959) > -1 Then
                        chosenbackupjobpref = existingbackupjobpref - Math.Max(2, CInt(2 * ((existingbackupjobpref * (existingjobprestige - appjobprestige)) / 100)))
                        If chosenbackupjobpref < 0 Then chosenbackupjobpref = 0
                    End If
                End If
            End If
            If chosenbackupjobpref > 100 Then
                chosenbackupjobpref = 100
            End If

            ' A negative preference counts as 0 here, matching the floor applied before it is
            ' stored. Preference 3 with a drop of 5 gives -2, so relationdiff is -3 and 0 is
            ' written.
            relationdiff = Math.Max(0, chosenbackupjobpref) - existingbackupjobpref
            If relationdiff < 0 Then Helper_LeaderRelationLog(choice, "" & relationdiff.ToString & " due to appointment of " & leadername)
            If relationdiff > 0 Then Helper_LeaderRelationLog(choice, "+" & relationdiff.ToString & " due to appointment of " & leadername)

            ' HisVar 61 of the new unit is set to the leader's id. This is the slot the earlier
            ' step clears on the old unit when the leader moves away from a job 2, 3 or 4 post.
            game.Data.HistoricalUnitObj(instance1historicalid).SetHisVarValue(61, choice)

            If chosenbackupjobpref < 0 Then chosenbackupjobpref = 0
            game.Data.StringListObj(leaderrels_stringlist).SetData(0, choice, 20, chosenbackupjobpref, False)
            game.Data.StringListObj(leaderrels_stringlist).SetData(0, choice, 7, instance1id, False)
            ' Clearing column 11 stops the realm word adjustment from running again at the next
            ' appointment.
            game.Data.StringListObj(leaderrels_stringlist).SetData(0, choice, 11, 0, False)

            'Seniority Effects:
            Dim seniority2 As Integer
            Dim seniorityeffect3 As Integer
            Dim relationeffect As Integer
            seniority2 = Helper_GetCharacterSeniorityRanking(realmid, choice, 0)
            seniorityeffect3 = Helper_GetJobPrestigeRank(realmid, commanderid)
            ' The relation effect is the square of seniority times job prestige rank over 100,
            ' divided by 100, then rounded into an Integer. For example, 50 and 80 give 40,
            ' squared 1600, so 16; 30 and 50 give 15, squared 225, so 2.25 rounds to 2.
            relationeffect = ((seniority2 * seniorityeffect3) / 100) ^ 2 / 100
            Helper_DoSeniorityChangeEffects(realmid, choice, relationeffect)
            ' Kept so the reply can show the seniority effect as a percentage.
            seniorityeffect = relationeffect
        Else
            dismiss = True
        End If

        'DELETE MESSAGE:
        Dim msgrow As Integer
        ' The story row is found by storyId in column 11 and the unit id in column 12, so only
        ' this decision's message is removed.
        msgrow = game.Data.StringListObj(pres_story_stringlist).FindRow2(11, storyId, 12, instance1id)
        game.Data.StringListObj(pres_story_stringlist).RemoveRow(msgrow)

        ' Postponement and appointment both reach this point. The relation line appears only when
        ' relationdiff is nonzero, and the seniority line only when the effect is positive.
        If dismiss = True Then
            content = "Acknowledged sir. Let's postpone this appointment for just now."
        Else
            content = "Honored with the trust, sir." & vbNewLine
            content &= "I'll strive to make " & instance1name & " the best unit around."
            content &= vbNewLine & vbNewLine
            If relationdiff > 0 Then content &= "Relation improved with +" & relationdiff.ToString & " points."
            If relationdiff < 0 Then content &= "Relation diminished with " & relationdiff.ToString & " points."
            If seniorityeffect > 0 Then content &= vbNewLine & "Positive effects on relations with other leaders due to seniority of appointment: +" & seniorityeffect.ToString & "%."

        End If
        ' The same four-call vidcom sequence as the dismissal branch: acknowledgement sound, setup
        ' for the speaking character, text, and buttons with no options.
        Helper_PlayWav_Acknowledged(choice, False)
        Helper_Vidcom_Setup(choice, False)
        Helper_Vidcom_Text(content, False)
        helper_vidcom_buttons(Nothing, False)
    End Sub

    ''' <summary>
    ''' Appoints a leader as governor, following the commander flow above. The differences are a
    ''' fixed job code 10, no HisVar link to any unit, and a leader log entry written after the
    ''' preference columns instead of straight after the job change.
    ''' </summary>
    Public Sub ExecHardcodedDecision_AppointGov(storyId As Integer)
        Dim leaderrace As Integer
        Dim leadername As String

        Dim eventstringlist As String = "SE_Data"
        Dim choice As Integer
        Dim cost As Integer
        Dim instance1id As Integer
        Dim instance1historicalid As Integer
        Dim instance1unitid As Integer

        Dim subject As String = ""
        Dim content As String = ""
        Dim seniorityeffect As Integer = 0
        Dim list As SimpleList
        Dim choice2id As Integer
        Dim msgid As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim dismiss As Boolean
        Dim realmid As Integer
        Dim pcid As Integer
        Dim relationdiff As Integer

        Dim ul_stringlist As Integer
        Dim ull_stringlist As Integer
        Dim committee_stringlist As Integer
        Dim vul_stringlist As Integer
        Dim uil_stringlist As Integer
        Dim rl_stringlist As Integer
        Dim eoc_stringlist As Integer
        Dim uo_stringlist As Integer
        Dim uijl_stringlist As Integer
        Dim vul2_stringlist As Integer
        Dim eel_stringlist As Integer
        Dim blstringlist As Integer
        Dim pres_story_stringlist As Integer
        Dim leaderrels_stringlist As Integer
        Dim wordstable_stringlist As Integer

        realmid = game.Data.RegimeObj(game.Data.Turn).id

        ul_stringlist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(eventstringlist, 191, 0, 0))
        uijl_stringlist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(eventstringlist, 196, 0, 0))
        uil_stringlist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(eventstringlist, 204, 0, 0))
        ull_stringlist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(eventstringlist, 191, 0, 0))
        leaderrels_stringlist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(eventstringlist, 196, 0, 0))
        rl_stringlist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(eventstringlist, 123, 0, 0))
        committee_stringlist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(eventstringlist, 200, 0, 0))
        eoc_stringlist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(eventstringlist, 148, 0, 0))
        uo_stringlist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(eventstringlist, 144, 0, 0))
        vul_stringlist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(eventstringlist, 184, 0, 0))
        vul2_stringlist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(eventstringlist, 188, 0, 0))
        pres_story_stringlist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Present", 79, 0, 0))
        wordstable_stringlist = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(eventstringlist, 210, 0, 0))

        ' Same UDS keys as the commander decision. INSTANCE1ID is used only for the linked id in
        ' column 7 and to find the story row.
        choice = Val(CheckUDSKey("CHOICE", "", 0, 0))
        instance1id = Val(CheckUDSKey("INSTANCE1ID", "", 0, 0))
        cost = Val(CheckUDSKey("PPCOST" + choice.ToString, "", 0, 0))

        list = New SimpleList
        pcid = Helper_GetCharacterId(realmid, 8, 0, 0, -1)
        dismiss = False

        ' As in the commander decision, a CHOICE of 0 or less postpones the appointment with pcid
        ' as the speaker.
        If choice < 1 Then
            choice = pcid
            dismiss = True
        End If

        leadername = game.Data.StringListObj(leaderrels_stringlist).GetData(0, choice, 2)

        Dim strForename = game.Data.StringListObj(leaderrels_stringlist).GetData(0, choice, 3)
        Dim strSurname = game.Data.StringListObj(leaderrels_stringlist).GetData(0, choice, 4)
        Dim strJobTitle = Helper_GetCharacterJobTitle(choice, False, False)

        leadername = strForename & " " & strSurname

        'QUICKFIX
        Dim dismiss2 As Integer = Val(CheckUDSKey("DISMISS", "", 0, 0))
        ' The dismissal branch matches the commander one: 2 or 40 ResPts, column 22 raised by 10,
        ' the committee value cut by (seniority / 10 + 5) percent, and an early return that leaves
        ' the story row in place.
        If dismiss2 > 0 Then
            'DISMISSAL
            Dim dismissal_cost As Integer = 2
            If game.EventRelatedObj.Helper_HasLaw(109, realmid) = True Then dismissal_cost = 40
            game.Data.RegimeObj(game.Data.Turn).ResPts -= dismissal_cost
            Dim leaderdismissal_name As String = ""

            choice = dismiss2
            leadername = game.Data.StringListObj(leaderrels_stringlist).GetData(0, choice, 2)

            Dim strForename2 = game.Data.StringListObj(leaderrels_stringlist).GetData(0, choice, 3)
            Dim strSurname2 = game.Data.StringListObj(leaderrels_stringlist).GetData(0, choice, 4)
            Dim strJobTitle2 = Helper_GetCharacterJobTitle(choice, False, False)

            leaderdismissal_name = strForename2 & " " & strSurname2

            content = "Acknowledged sir. We've asked the nomination committee for a different candidate than " & leaderdismissal_name & "."
            Dim dismissed_commanderid As Integer = Val(game.Data.StringListObj(leaderrels_stringlist).GetData(0, choice, 13))

            Dim backupindex As Integer = Val(game.Data.StringListObj(leaderrels_stringlist).GetData(0, choice, 22))
            backupindex += 10
            game.Data.StringListObj(leaderrels_stringlist).SetData(0, choice, 22, backupindex, False)


            If dismissed_commanderid > 0 Then
                Dim seniority As Integer
                Dim seniorityeffect1 As Integer
                Dim seniorityeffect2 As Integer
                Dim committee_val2 As Integer
                Dim lord_val As Integer
                seniority = Helper_GetCharacterSeniorityRanking(realmid, choice, 0)
                seniorityeffect1 = CInt(seniority / 10) + 5
                lord_val = Val(game.Data.StringListObj(committee_stringlist).GetData(0, dismissed_commanderid, 5))
                Dim dismissed_relation As String = game.Data.StringListObj(committee_stringlist).GetData(0, dismissed_commanderid, 4)

                committee_val2 = lord_val
                ' At 80 with seniority 20 the percent is 2 + 5 = 7, so the value drops by 5.6,
                ' rounded to 6, and 74 is stored.
                lord_val -= CInt((lord_val * seniorityeffect1) / 100)
                seniorityeffect2 = committee_val2 - lord_val
                game.Data.StringListObj(committee_stringlist).SetData(0, dismissed_commanderid, 5, lord_val, False)
                content += vbNewLine & "This caused loss of " & seniorityeffect2.ToString & " relation points with the " & dismissed_relation & "."

            End If
            ' The reply after a dismissal comes from pcid, not from the rejected candidate.
            choice = pcid

            leadername = game.Data.StringListObj(leaderrels_stringlist).GetData(0, choice, 2)

            strForename = game.Data.StringListObj(leaderrels_stringlist).GetData(0, choice, 3)
            strSurname = game.Data.StringListObj(leaderrels_stringlist).GetData(0, choice, 4)
            strJobTitle = Helper_GetCharacterJobTitle(choice, False, False)

            leadername = strForename & " " & strSurname

            Helper_PlayWav_Acknowledged(choice, False)
            Helper_Vidcom_Setup(choice, False)
            Helper_Vidcom_Text(content, False)
            helper_vidcom_buttons(Nothing, False)
            Exit Sub
        End If
        relationdiff = 0
        If dismiss = False Then
            'APPOINT
            game.Data.RegimeObj(game.Data.Turn).ResPts -= cost
            Dim current_job As Integer = Val(game.Data.StringListObj(leaderrels_stringlist).GetData(0, choice, 6))
            Dim current_pc As Integer = Val(game.Data.StringListObj(leaderrels_stringlist).GetData(0, choice, 7))
            ' The current job and link are captured before column 6 is overwritten with 10;
            ' currentprestige can lift the old job prestige in the politics branch below.
            Dim currentprestige As Integer = Helper_Get_Job_Prestige(current_job, choice, current_pc)

            If choice > -1 Then
                Dim jobresult12 As Integer = Val(game.Data.StringListObj(leaderrels_stringlist).GetData(0, choice, 6))

                ' If the old job is 2, 3 or 4, the old unit's HisVar 61 is cleared, because a
                ' governor gets no unit link.
                If (jobresult12 = 2 Or jobresult12 = 3 Or jobresult12 = 4) And current_pc > 0 Then
                    Dim com_id12 As Integer = game.HandyFunctionsObj.GetHistoricalUnitByID(current_pc)
                    If com_id12 > -1 Then
                        game.Data.HistoricalUnitObj(com_id12).SetHisVarValue(61, 0)
                    End If
                End If
            End If

            ' Job code 10 is written whatever the type of the INSTANCE1ID unit, and this method
            ' never sets HisVar 61 on any unit.
            game.Data.StringListObj(leaderrels_stringlist).SetData(0, choice, 6, 10, False)

            ' The fixed job code also serves as the key for the prestige lookup and the
            ' prestige-rank lookup below.
            Dim commanderid As Integer = 10
            Dim appjobprestige As Integer = Helper_Get_Job_Prestige(commanderid, choice, -1)

            Dim existingjobprestige As Integer = Val(game.Data.StringListObj(leaderrels_stringlist).GetData(0, choice, 10))
            Dim existingjobprestige2 As Integer = Val(game.Data.StringListObj(leaderrels_stringlist).GetData(0, choice, 11))
            Dim existingjob As Integer = Val(game.Data.StringListObj(leaderrels_stringlist).GetData(0, choice, 9))
            Dim existingprestige As Integer = Helper_Get_Job_Prestige(existingjob, choice, -1)

            If Helper_PolticsEnabled() = True And CInt(Val(game.Data.Designer)) >= 231 Then
                existingprestige = Val(game.Data.StringListObj(leaderrels_stringlist).GetData(0, choice, 30))
                existingjobprestige = Math.Max(existingjobprestige, currentprestige)
            End If

            If existingjobprestige2 = 1 Then
                Dim swap1 As Integer
                Dim swap2 As Integer
                ' One fifth of the old prestige, as in the commander decision: 25 gives 5, and a
                ' word value of 40 with a less prestigious post drops by 2 to 38.
                swap1 = existingprestige / 5
                swap2 = Val(game.Data.StringListObj(wordstable_stringlist).GetData2(0, realmid, 1, "word", 2))

                If existingprestige < appjobprestige Then
                    swap2 += Helper_GetInversePercentage(swap2, swap1, 100)
                Else
                    swap2 -= Math.Max(1, CInt((swap2 * swap1) / 100))
                End If

                If 0 > swap2 Then swap2 = 0
                game.Data.StringListObj(wordstable_stringlist).SetData2(0, realmid, 1, "word", 2, swap2, False)
            End If

            Dim existingbackupjobpref As Integer = Val(game.Data.StringListObj(leaderrels_stringlist).GetData(0, choice, 20))
            Dim chosenbackupjobpref As Integer
            Dim difference As Integer
            ' The preference update matches the commander decision. For example, preference 60
            ' with old prestige 50 and new 30 loses 60 × 20 / 100 = 12 and becomes 48, or loses 24
            ' and becomes 36 in the doubled case.
            If appjobprestige >= existingjobprestige Then
                difference = appjobprestige - existingjobprestige
                chosenbackupjobpref = existingbackupjobpref + Helper_GetInversePercentage(existingbackupjobpref, difference, 100)
                If chosenbackupjobpref > 100 Then chosenbackupjobpref = 100
            Else
                difference = Math.Max(1, CInt((existingbackupjobpref * (existingjobprestige - appjobprestige)) / 100))
                chosenbackupjobpref = existingbackupjobpref - difference
                If game.EventRelatedObj.Helper_PolticsEnabled() = True Then
                    Dim genderid As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(eventstringlist, 376, 0, 0))
                    If game.Data.StringListObj(genderid).FindRow2(0, choice, 1, 100959) > -1 Then
                        chosenbackupjobpref = existingbackupjobpref - Math.Max(2, CInt(2 * ((existingbackupjobpref * (existingjobprestige - appjobprestige)) / 100)))
                        If chosenbackupjobpref < 0 Then chosenbackupjobpref = 0
                    End If
                End If
            End If
            If chosenbackupjobpref > 100 Then
                chosenbackupjobpref = 100
            End If

            relationdiff = Math.Max(0, chosenbackupjobpref) - existingbackupjobpref
            If relationdiff < 0 Then Helper_LeaderRelationLog(choice, "" & relationdiff.ToString & " due to appointment of " & leadername)
            If relationdiff > 0 Then Helper_LeaderRelationLog(choice, "+" & relationdiff.ToString & " due to appointment of " & leadername)


            If chosenbackupjobpref < 0 Then chosenbackupjobpref = 0
            game.Data.StringListObj(leaderrels_stringlist).SetData(0, choice, 20, chosenbackupjobpref, False)
            ' Column 7 gets the INSTANCE1ID value. Because job 10 is not 2, 3 or 4, a later
            ' appointment will not clear any unit's HisVar 61 through this link.
            game.Data.StringListObj(leaderrels_stringlist).SetData(0, choice, 7, instance1id, False)
            game.Data.StringListObj(leaderrels_stringlist).SetData(0, choice, 11, 0, False)

            ' Logged after columns 6, 7, 11 and 20 are written, so the job title is the one looked
            ' up for job 10.
            AddLeaderLog(choice, "Got appointed as " & Helper_GetCharacterJobTitle(choice, False, False))

            'Seniority Effects:
            Dim seniority2 As Integer
            Dim seniorityeffect3 As Integer
            Dim relationeffect As Integer
            seniority2 = Helper_GetCharacterSeniorityRanking(realmid, choice, 0)
            seniorityeffect3 = Helper_GetJobPrestigeRank(realmid, commanderid)
            ' The same formula as the commander decision: seniority 60 and rank 50 give 30,
            ' squared 900, over 100 is 9.
            relationeffect = ((seniority2 * seniorityeffect3) / 100) ^ 2 / 100
            Helper_DoSeniorityChangeEffects(realmid, choice, relationeffect)
            seniorityeffect = relationeffect
        Else
            dismiss = True
        End If

        'DELETE MESSAGE:
        Dim msgrow As Integer
        ' The story row matching storyId and this decision's unit id is removed on both the
        ' postponement and the appointment paths.
        msgrow = game.Data.StringListObj(pres_story_stringlist).FindRow2(11, storyId, 12, instance1id)
        game.Data.StringListObj(pres_story_stringlist).RemoveRow(msgrow)

        If dismiss = True Then
            content = "Acknowledged sir. Let's postpone this appointment for just now."
        Else
            content = "Honored with the trust, sir." & vbNewLine
            ' Unlike the commander reply, this text names no unit, since a governor appointment
            ' links the leader to none.
            content &= "I'll strive to be a good governor."
            content &= vbNewLine & vbNewLine
            If relationdiff > 0 Then content &= "Relation improved with +" & relationdiff.ToString & " points."
            If relationdiff < 0 Then content &= "Relation diminished with " & relationdiff.ToString & " points."
            If seniorityeffect > 0 Then content &= vbNewLine & "Positive effects on relations with other leaders due to seniority of appointment: +" & seniorityeffect.ToString & "%."

        End If
        ' The speaker is the appointee, or pcid after a postponement, because choice was replaced
        ' with pcid earlier.
        Helper_PlayWav_Acknowledged(choice, False)
        Helper_Vidcom_Setup(choice, False)
        Helper_Vidcom_Text(content, False)

        helper_vidcom_buttons(Nothing, False)

    End Sub

End Class
