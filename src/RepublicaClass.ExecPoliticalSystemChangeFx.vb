Partial Public Class RepublicaClass

    ''' <summary>
    ''' Applies a voting-rights change to regime useRegnr: voteGroup 1 is population, 2 workers, 4
    ''' soldiers, 6 leaders, 101 the voting system, and voteValue is the new flag. It then
    ''' re-derives the assembly type, may run an election and ends themes that no longer fit. With
    ''' voteGroup 0 or less no flag or effect changes, but the later steps still run unless
    ''' exitAfterVoteChange is set.
    ''' </summary>
    Sub ExecPoliticalSystemChangeFx(useRegnr As Integer, voteGroup As Integer, voteValue As Integer, Optional exitAfterVoteChange As Boolean = False)

        Dim n As Integer
        ' regId is the regime's id and the row key in every per-regime list below. useRegnr is the
        ' index into RegimeObj and is used only for the AI check and the election call.
        Dim regId As Integer = game.Data.RegimeObj(useRegnr).id
        Dim scriptKey As String = "SE_Data" 'can be used same for all sections, as StringList is unique
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim l As Integer
        Dim m As Single
        Dim xGRel As Integer
        Dim xGXLev As Integer
        Dim switchRel As Integer
        Dim myData2ID As Integer
        Dim myIOResultID As Integer
        ' Each list handle is found in two steps: CheckStringlistID turns a script key and number
        ' into a list id, and GetStringListByID turns that id into the index used with
        ' StringListObj.
        Dim StringListGovernors As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Present", 79, 0, 0))
        Dim StringListImportant As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Politics", 573, 0, 0))
        Dim StringListReferences As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(scriptKey, 143, 0, 0))
        Dim StringListDelayedEffect As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(scriptKey, 184, 0, 0))
        Dim StringListSysChange As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(scriptKey, 123, 0, 0))
        Dim StringListPoliticalGroups As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(scriptKey, 388, 0, 0))
        Dim StringListGroupData As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(scriptKey, 160, 0, 0))
        Dim StringListGroupReferences As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(scriptKey, 169, 0, 0))
        Dim StringListGroupRelations As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(scriptKey, 168, 0, 0))
        Dim StringListPolRules As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(scriptKey, 211, 0, 0))
        Dim StringListRegimeDataHelper As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(scriptKey, 210, 0, 0))
        Dim StringListLeaders As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 196, 0, 0))
        Dim StringListGroupLeaders As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(scriptKey, 200, 0, 0))
        Dim StringListGroupLeaderReferences As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(scriptKey, 201, 0, 0))
        Dim StringListGroupLeaderRelations As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(scriptKey, 202, 0, 0))
        Dim StringListTriggers As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Random", 86, 0, 0))
        Dim StringListRegimeModifiers As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(scriptKey, 340, 0, 0))
        ' Unlike the handles above, this keeps the id from CheckStringlistID without passing it
        ' through GetStringListByID. It is only handed to CheckKey when the FINALTEXT row is
        ' fetched for the reports.
        Dim StringListIOTextRows As Integer = game.EventRelatedObj.CheckStringlistID("SE_IO", 158, 0, 0)
        Dim voteSenate As Boolean = False
        Dim voteParliament As Boolean = False
        Dim votePolitburo As Boolean = False
        Dim tmpVal1 As Integer
        Dim tmpVal2 As Integer
        Dim tmpVal3 As Integer
        Dim tmpVal4 As Integer
        Dim tmpText As String

        ' FindRow2 gives -1 when this regime has no row with that marker. As the swaps below show,
        ' 11, 28 and 29 mark Parliament, Senate and Politburo.
        tmpVal1 = Val(game.Data.StringListObj(StringListPoliticalGroups).FindRow2(1, 11, 0, regId))
        tmpVal2 = Val(game.Data.StringListObj(StringListPoliticalGroups).FindRow2(1, 28, 0, regId))
        tmpVal3 = Val(game.Data.StringListObj(StringListPoliticalGroups).FindRow2(1, 29, 0, regId))
        ' Each assembly flag is true when its marker row exists. These flags are taken before any
        ' swap and stay fixed until they are read again near the end for the theme checks.
        If tmpVal1 > -1 Then
            voteParliament = True
        End If
        If tmpVal2 > -1 Then
            voteSenate = True
        End If
        If tmpVal3 > -1 Then
            votePolitburo = True
        End If

        Dim votePolicyChangeDelay As Integer = Val(game.Data.StringListObj(StringListRegimeDataHelper).GetData2(0, regId, 1, "cooldownPolChangeRound", 2))

        'virtus
        Dim virtusReportText As String = ""
        Dim factionsReportText As String = ""
        Dim groupRelationsReportReport As String = ""
        Dim leadersReportText As String = ""
        Dim populationReportText As String = ""
        Dim workerReportText As String = ""
        Dim soldierReportText As String = ""

        'new settings
        m = 1.0F
        ' Set only when a 2-dice change follows the last one within 20 rounds. It then divides
        ' every faction, leader, happiness and morale delta by 3, on top of m.
        Dim useProgressiveChange As Boolean = False

        'executing political change - generic
        Dim isOnStartWithGroupBonus As Boolean = False
        ' The title and opening text are shared by the human report and the cinematic built
        ' further down.
        Dim votesChangeTitle As String = ""
        Dim votesChangeText As String = ""
        Dim voteInfoText As String = ""
        Dim sysChangeVote As Integer = 0 ' 0 for vote change, 1 for political system change

        If voteGroup > 0 Then
            'setting new values
            votesChangeTitle = "Voting Rights changes"
            votesChangeText = "We are not sure which changes have been made..."
            ' For 101 the meaning of voteValue is reversed against the class groups: 0 introduces
            ' proportional voting, 1 class-based voting. An unmatched combination keeps the
            ' generic title and an empty voteInfoText.
            If voteGroup = 1 And voteValue = 1 Then votesChangeTitle = "Population gains the right to vote" : voteInfoText = "votePop" : sysChangeVote = 1
            If voteGroup = 2 And voteValue = 1 Then votesChangeTitle = "Workers gain the right to vote" : voteInfoText = "voteWorker" : sysChangeVote = 1
            If voteGroup = 4 And voteValue = 1 Then votesChangeTitle = "Soldiers gain the right to vote" : voteInfoText = "voteSoldier" : sysChangeVote = 1
            If voteGroup = 6 And voteValue = 1 Then votesChangeTitle = "Leaders gain the right to vote" : voteInfoText = "voteLeader" : sysChangeVote = 1
            If voteGroup = 101 And voteValue = 0 Then votesChangeTitle = "Proportional voting has been introduced" : voteInfoText = "voteSystem" : sysChangeVote = 1
            If voteGroup = 1 And voteValue = 0 Then votesChangeTitle = "Population loses the right to vote" : voteInfoText = "votePop" : sysChangeVote = 0
            If voteGroup = 2 And voteValue = 0 Then votesChangeTitle = "Workers lose the right to vote" : voteInfoText = "voteWorker" : sysChangeVote = 0
            If voteGroup = 4 And voteValue = 0 Then votesChangeTitle = "Soldiers lose the right to vote" : voteInfoText = "voteSoldier" : sysChangeVote = 0
            If voteGroup = 6 And voteValue = 0 Then votesChangeTitle = "Leaders lose the right to vote" : voteInfoText = "voteLeader" : sysChangeVote = 0
            If voteGroup = 101 And voteValue = 1 Then votesChangeTitle = "Class-based voting has been introduced" : voteInfoText = "voteSystem" : sysChangeVote = 0
            'previous values
            Dim voteSystemVal As Integer = Val(game.Data.StringListObj(StringListRegimeDataHelper).GetData2(0, regId, 1, "voteSystem", 2))
            Dim votePopVal As Integer = Val(game.Data.StringListObj(StringListRegimeDataHelper).GetData2(0, regId, 1, "votePop", 2))
            Dim voteWorkerVal As Integer = Val(game.Data.StringListObj(StringListRegimeDataHelper).GetData2(0, regId, 1, "voteWorker", 2))
            Dim voteSoldierVal As Integer = Val(game.Data.StringListObj(StringListRegimeDataHelper).GetData2(0, regId, 1, "voteSoldier", 2))
            Dim voteLeaderVal As Integer = Val(game.Data.StringListObj(StringListRegimeDataHelper).GetData2(0, regId, 1, "voteLeader", 2))

            'check if fits
            Dim isLightWayElection As Boolean = False
            ' A light change keeps at least one of population, workers and soldiers voting both
            ' before and after: granting when one already votes, or revoking when more than one
            ' does. It only changes the report wording.
            If voteGroup = 1 Or voteGroup = 2 Or voteGroup = 4 Then
                If voteValue = 1 Then
                    ' Example: granting workers while the population already votes gives a sum of
                    ' 1, so the change is light. Revoking workers when they alone vote gives 1,
                    ' which is not above 1, so it is a full change. Leader (6) and voting-system
                    ' (101) changes are never light.
                    If votePopVal + voteWorkerVal + voteSoldierVal > 0 Then isLightWayElection = True
                ElseIf voteValue = 0 Then
                    If votePopVal + voteWorkerVal + voteSoldierVal > 1 Then isLightWayElection = True
                End If
            End If

            'votes
            If isLightWayElection = True Then
                votesChangeText = "Our Political System sees a limited but still profound change. " & votesChangeTitle & ". This change has had quite some effects:"
            Else
                votesChangeText = "Our Political System has changed. " & votesChangeTitle & ". This change has had quite some effects:"
            End If

            'Effects

            virtusReportText = ""
            factionsReportText = ""
            groupRelationsReportReport = ""
            leadersReportText = ""
            populationReportText = ""
            workerReportText = ""
            soldierReportText = ""

            'virtus
            Dim virtusVal As Integer = Val(game.Data.StringListObj(StringListRegimeDataHelper).GetData2(0, regId, 1, "virtus", 2))
            Dim virtusChange As Integer

            ' tmpVal1 is the dice count: 2 for a voting-system switch (101) or while a Parliament
            ' exists, otherwise 6. It also selects the damping and cooldown branches below, so it
            ' must keep this value until then.
            If voteGroup = 101 Then
                tmpVal1 = 2
            Else
                tmpVal1 = 6
            End If
            If voteParliament = True AndAlso voteGroup <> 101 Then tmpVal1 = 2
            ' tmpVal2 is the raw roll. It is scaled for recency below, then added to virtus and
            ' shown in the report.
            tmpVal2 = game.EventRelatedObj.Helper_RollDice(tmpVal1, 10)

            'weakended effects, if last change was recent
            tmpVal4 = Val(game.Data.StringListObj(StringListRegimeDataHelper).GetData2(0, regId, 1, "cooldownPolChangeRound", 2))
            m = 1.0!
            If tmpVal4 > 0 Then
                ' tmpVal3 is the number of rounds since then, floored at 0. Example in the 2-dice
                ' branch: last change at round 30, now round 35, gives 5. The roll keeps 5/20 of
                ' its value, m becomes 0.25 and the extra division by 3 is switched on. In the
                ' 6-dice branch a gap of 30 gives m = 0.5 without that division.
                tmpVal3 = game.Data.Round - tmpVal4
                If tmpVal3 < 0 Then tmpVal3 = 0
                If tmpVal1 = 2 Then
                    If tmpVal3 < 20 Then
                        ' The Double result is rounded back into the Integer on assignment.
                        tmpVal2 = tmpVal2 * tmpVal3 / 20
                        m = CSng(tmpVal3 / 20)
                        useProgressiveChange = True
                    End If
                Else
                    If tmpVal3 < 60 Then
                        tmpVal2 = tmpVal2 * tmpVal3 / 60
                        m = CSng(tmpVal3 / 60)
                    End If
                End If
            End If

            'cooldown
            If tmpVal1 = 2 Then
                ' With 2 dice the stored round moves only 20 rounds past the previous one, clamped
                ' between 40 rounds ago and now. Example at round 100: a stored 0 gives 20, raised
                ' to 60, and a stored 90 gives 110, lowered to 100. Repeated quick changes
                ' therefore push it toward the current round. With 6 dice it becomes the current
                ' round, so the next 60 rounds are damped.
                tmpVal3 = tmpVal4 + 20
                If tmpVal3 > game.Data.Round Then tmpVal3 = game.Data.Round
                If tmpVal3 < game.Data.Round - 40 Then tmpVal3 = game.Data.Round - 40
            Else
                tmpVal3 = game.Data.Round
            End If
            game.Data.StringListObj(StringListRegimeDataHelper).SetData2(0, regId, 1, "cooldownPolChangeRound", 2, tmpVal3, True)

            ' Virtus is stored in tenths: a roll of N adds N*10, capped at 1000, and is shown
            ' divided by 10.
            virtusReportText = virtusReportText & "Virtus went with up with +" & tmpVal2.ToString & ".0. "
            virtusVal += tmpVal2 * 10
            If virtusVal > 1000 Then virtusVal = 1000
            virtusReportText = virtusReportText & "Virtus Score now at " & Math.Round(virtusVal / 10, 1).ToString & "."
            game.Data.StringListObj(StringListRegimeDataHelper).SetData2(0, regId, 1, "virtus", 2, virtusVal, True)

            'group attitudes
            Dim grpChgList As SimpleList = Helper_GetFactionsPolticalSystemChangeAttitude(voteGroup, voteValue, False)
            ' Data3 is copied to Data5 so the list can be sorted on it. The loop below then walks
            ' from the last index down.
            For j = 0 To grpChgList.Counter
                grpChgList.Data5(j) = grpChgList.Data3(j)
            Next j
            grpChgList.SortOnData5()
            For j = grpChgList.Counter To 0 Step -1
                n = grpChgList.Id(j)
                ' Column 10 of the group leaders row is the name shown in the report. Column 5 is
                ' the relation value updated here.
                tmpText = game.Data.StringListObj(StringListGroupLeaders).GetData(0, n, 10)
                tmpVal1 = Val(game.Data.StringListObj(StringListGroupLeaders).GetData(0, n, 5))
                tmpVal3 = grpChgList.Data2(j)
                ' Only positive deltas are scaled by the recency factor m. Negative ones keep full
                ' strength apart from the division by 3 under useProgressiveChange. Leaders follow
                ' the same rule, and class losses below skip m as well.
                If tmpVal3 > 0 Then tmpVal3 = CInt(tmpVal3 * m)
                If useProgressiveChange = True Then
                    ' The division by 3 applies to losses as well, so a recent change softens both
                    ' directions.
                    tmpVal3 = CInt(tmpVal3 / 3)
                End If
                ' Entries are joined with commas, and the first one adds none.
                If factionsReportText.Length > 0 Then
                    factionsReportText = factionsReportText & ", "
                End If
                If tmpVal3 > 0 Then
                    ' Gains take a share of the room left up to 100, losses a share of the current
                    ' value, both at 0.66 times the delta percent. Example: relation 40 with delta
                    ' +30 gives CInt(60*0.66*0.30) = 12, so 52. Delta -30 gives
                    ' CInt(40*0.66*-0.30) = -8, so 32.
                    tmpVal2 = CInt(Math.Max(0, 100 - tmpVal1) * 0.66 * tmpVal3 / 100)
                    tmpVal1 = tmpVal1 + tmpVal2
                    factionsReportText = factionsReportText & "Rel with " & tmpText & " went up with +" & tmpVal2.ToString & " pts"
                ElseIf tmpVal3 < 0 Then
                    tmpVal2 = CInt(tmpVal1 * 0.66 * tmpVal3 / 100)
                    tmpVal1 = tmpVal1 + tmpVal2
                    factionsReportText = factionsReportText & "Rel with " & tmpText & " went down with " & tmpVal2.ToString & " pts"
                Else
                    factionsReportText = factionsReportText & "Rel with " & tmpText & " did not change"
                End If
                ' The new relation is written back for every entry, also when it did not change.
                game.Data.StringListObj(StringListGroupLeaders).SetData(0, n, 5, tmpVal1, False)
            Next j
            ' A period and a line break close the list when any entry was added.
            If factionsReportText.Length > 1 Then factionsReportText = factionsReportText & "." & vbCrLf

            ' Each entry carries a leader row key in Id and its delta in percent in Data1. Column
            ' 20 of the leaders list holds the value changed here.
            Dim leadChgList As SimpleList = Helper_GetLeadersPolticalSystemChangeAttitude(voteGroup, voteValue)
            Dim leadCounter As Integer = 0
            Dim leadDeltaTotal As Integer = 0
            For j = 0 To leadChgList.Counter
                n = leadChgList.Id(j)
                tmpVal2 = Val(game.Data.StringListObj(StringListLeaders).GetData(0, n, 20))
                tmpVal4 = leadChgList.Data1(j)
                If tmpVal4 > 0 Then tmpVal4 = CInt(tmpVal4 * m)
                If useProgressiveChange = True Then
                    tmpVal4 = CInt(tmpVal4 / 3)
                End If
                tmpVal1 = 0
                If tmpVal4 > 0 Then
                    ' Same formula as for factions. Example: value 70 and delta +50 give
                    ' 30*0.66*0.5 = 9.9, which the implicit conversion stores as 10, so the value
                    ' becomes 80.
                    tmpVal1 = Math.Max(0, 100 - tmpVal2) * 0.66 * tmpVal4 / 100
                    tmpVal2 = tmpVal2 + tmpVal1
                ElseIf tmpVal4 < 0 Then
                    tmpVal1 = CInt(tmpVal2 * 0.66 * tmpVal4 / 100)
                    tmpVal2 = tmpVal2 + tmpVal1
                End If
                ' Every entry counts toward the mean, including those with no change, so zero
                ' deltas pull the reported average toward 0.
                leadDeltaTotal = leadDeltaTotal + tmpVal1
                leadCounter = leadCounter + 1
                ' Leader values are kept within 0 to 100.
                If tmpVal2 < 0 Then tmpVal2 = 0
                If tmpVal2 > 100 Then tmpVal2 = 100
                game.Data.StringListObj(StringListLeaders).SetData(0, n, 20, tmpVal2, False)
            Next

            ' cultureLevel sets the strength of class happiness and soldier morale changes. At 0
            ' those changes are 0.
            Dim cultureLevel As Integer = Val(game.Data.StringListObj(StringListRegimeDataHelper).GetData2(0, regId, 1, "cultureLevel", 2))
            Dim happyChangePop As Integer = 0
            Dim happyChangeCount_Pop As Integer = 0
            Dim happyChangeWorker As Integer = 0
            Dim happyChangeCount_Worker As Integer = 0
            Dim happyChange_Army As Integer = 0
            Dim happyChangeCount_Army As Integer = 0


            ' Only rows whose column 8 is this regime are used. Column 0 is the group id for the
            ' group data list.
            For k2 = 0 To game.Data.StringListObj(StringListSysChange).Length
                'population
                n = CInt(Val(game.Data.StringListObj(StringListSysChange).Data(k2, 8)))
                If n = regId Then
                    ' l is the group id. The population and worker values of that group are both
                    ' handled in the same pass.
                    l = Val(game.Data.StringListObj(StringListSysChange).Data(k2, 0))
                    tmpVal1 = Val(game.Data.StringListObj(StringListGroupData).GetData2(0, l, 1, "pop", 2))
                    tmpVal2 = Val(game.Data.StringListObj(StringListGroupData).GetData2(0, l, 1, "popHapiness", 2))
                    ' Only groups with population are changed. A grant or revoke for another class
                    ' leaves the value as it was read.
                    If tmpVal1 > 0 Then
                        If voteGroup = 1 And voteValue = 1 Then
                            ' Granting the vote raises happiness by 5*cultureLevel percent of the
                            ' room to 100, then scales by m. Revoking lowers it by 8*cultureLevel
                            ' percent of the current value, without m. Example with cultureLevel 4
                            ' and happiness 60: a grant adds CInt(40*20/100) = 8, a revoke removes
                            ' CInt(60*32/100) = 19.
                            tmpVal3 = 5 * cultureLevel
                            tmpVal4 = CInt(Math.Max(0, 100 - tmpVal2) * tmpVal3 / 100)
                            tmpVal4 = CInt(tmpVal4 * m)
                            If useProgressiveChange = True Then
                                tmpVal4 = CInt(tmpVal4 / 3)
                            End If
                            tmpVal2 = tmpVal2 + tmpVal4
                            ' Deltas are weighted by group size, so the report shows a
                            ' population-weighted mean. Example: +8 on 100 pop and +2 on 300 pop
                            ' gives 1400/400 = 3.5, which CInt rounds to 4.
                            happyChangePop = happyChangePop + (tmpVal4 * tmpVal1)
                            happyChangeCount_Pop = happyChangeCount_Pop + tmpVal1
                            If tmpVal2 > 100 Then tmpVal2 = 100
                        ElseIf voteGroup = 1 And voteValue = 0 Then
                            tmpVal3 = 8 * cultureLevel
                            tmpVal4 = CInt(tmpVal2 * tmpVal3 / 100)
                            If useProgressiveChange = True Then
                                tmpVal4 = CInt(tmpVal4 / 3)
                            End If
                            tmpVal2 = tmpVal2 - tmpVal4
                            happyChangePop = happyChangePop - (tmpVal4 * tmpVal1)
                            happyChangeCount_Pop = happyChangeCount_Pop + tmpVal1
                            If tmpVal2 < 0 Then tmpVal2 = 0
                        End If

                    End If
                    ' Written back for every matching group, even when nothing changed.
                    game.Data.StringListObj(StringListGroupData).SetData2(0, l, 1, "popHapiness", 2, tmpVal2, False)

                    'Worker
                    tmpVal1 = Val(game.Data.StringListObj(StringListGroupData).GetData2(0, l, 1, "worker", 2))
                    tmpVal2 = Val(game.Data.StringListObj(StringListGroupData).GetData2(0, l, 1, "workerHapiness", 2))
                    If tmpVal1 > 0 Then
                        ' Workers follow the same grant and revoke formulas as the population,
                        ' keyed on voteGroup 2 and weighted by worker count.
                        If voteGroup = 2 And voteValue = 1 Then
                            tmpVal3 = 5 * cultureLevel
                            tmpVal4 = CInt(Math.Max(0, 100 - tmpVal2) * tmpVal3 / 100)
                            tmpVal4 = CInt(tmpVal4 * m)
                            If useProgressiveChange = True Then
                                tmpVal4 = CInt(tmpVal4 / 3)
                            End If
                            tmpVal2 = tmpVal2 + tmpVal4
                            happyChangeWorker = happyChangeWorker + (tmpVal4 * tmpVal1)
                            happyChangeCount_Worker = happyChangeCount_Worker + tmpVal1
                            If tmpVal2 > 100 Then tmpVal2 = 100
                        ElseIf voteGroup = 2 And voteValue = 0 Then
                            tmpVal3 = 8 * cultureLevel
                            tmpVal4 = CInt(tmpVal2 * tmpVal3 / 100)
                            If useProgressiveChange = True Then
                                tmpVal4 = CInt(tmpVal4 / 3)
                            End If
                            tmpVal2 = tmpVal2 - tmpVal4
                            happyChangeWorker = happyChangeWorker - (tmpVal4 * tmpVal1)
                            happyChangeCount_Worker = happyChangeCount_Worker + tmpVal1
                            If tmpVal2 < 0 Then tmpVal2 = 0
                        End If

                    End If
                    game.Data.StringListObj(StringListGroupData).SetData2(0, l, 1, "workerHapiness", 2, tmpVal2, False)

                End If
            Next
            ' Math.Max with 1 keeps the division valid when nothing was counted. Each class
            ' average uses the same guard.
            leadDeltaTotal = CInt(leadDeltaTotal / Math.Max(leadCounter, 1))
            If leadDeltaTotal > 0 Then
                ' A line break is added only when text already exists, so the first entry starts
                ' the section without one.
                If leadersReportText.Length > 1 Then leadersReportText = leadersReportText & vbCrLf
                leadersReportText = leadersReportText & "Leader Happiness went up with +" & leadDeltaTotal.ToString & "."
            ElseIf leadDeltaTotal < 0 Then
                If leadersReportText.Length > 1 Then leadersReportText = leadersReportText & vbCrLf
                leadersReportText = leadersReportText & "Leader Happiness went down with " & leadDeltaTotal.ToString & "."
            End If
            ' Worker and population averages go into the same text as the leaders. The report
            ' shows them in the order leaders, workers, population, then soldiers.
            happyChangeWorker = CInt(happyChangeWorker / Math.Max(happyChangeCount_Worker, 1))
            If happyChangeWorker > 0 Then
                If leadersReportText.Length > 1 Then leadersReportText = leadersReportText & vbCrLf
                leadersReportText = leadersReportText & "Worker Happiness went up with +" & happyChangeWorker.ToString & "."
            ElseIf happyChangeWorker < 0 Then
                If leadersReportText.Length > 1 Then leadersReportText = leadersReportText & vbCrLf
                leadersReportText = leadersReportText & "Worker Happiness went down with " & happyChangeWorker.ToString & "."
            End If
            happyChangePop = CInt(happyChangePop / Math.Max(happyChangeCount_Pop, 1))
            If happyChangePop > 0 Then
                If leadersReportText.Length > 1 Then leadersReportText = leadersReportText & vbCrLf
                leadersReportText = leadersReportText & "Population Happiness went up with +" & happyChangePop.ToString & "."
            ElseIf happyChangePop < 0 Then
                If leadersReportText.Length > 1 Then leadersReportText = leadersReportText & vbCrLf
                leadersReportText = leadersReportText & "Population Happiness went down with " & happyChangePop.ToString & "."
            End If

            Dim hapChange_SF As Integer = 0
            Dim hapChangeCount_SF As Integer = 0
            ' itReg holds the subformation index taken from each unit's list.
            Dim itReg As Integer

            'army
            For k = 0 To game.Data.UnitCounter
                ' Only non-predefined units of the regime whose turn it is, and only those with a
                ' Historical value, have their subformations changed.
                If game.Data.UnitObj(k).PreDef = -1 And game.Data.UnitObj(k).Regime = game.Data.Turn Then
                    If game.Data.UnitObj(k).Historical > -1 Then
                        For l = 0 To game.Data.UnitObj(k).SFCount
                            itReg = game.Data.UnitObj(k).SFList(l)
                            ' Mor is the morale changed here. Qty is the weight for the reported
                            ' average.
                            tmpVal2 = game.Data.SFObj(itReg).Mor
                            tmpVal1 = game.Data.SFObj(itReg).Qty
                            If voteGroup = 4 And voteValue = 1 Then
                                tmpVal3 = 5 * cultureLevel
                                tmpVal4 = CInt(Math.Max(0, 100 - tmpVal2) * tmpVal3 / 100)
                                tmpVal4 = CInt(tmpVal4 * m)
                                If useProgressiveChange = True Then
                                    tmpVal4 = CInt(tmpVal4 / 3)
                                End If
                                ' Morale gains are damped above 50 and amplified below it, by 1
                                ' plus half the number of started tens away from 50. Example:
                                ' morale 73 gives a divisor of 2.5, so a gain of 10 becomes 4.
                                ' Morale 27 multiplies 10 by 2.5 to 25, and the cap at 100 then
                                ' applies.
                                If tmpVal2 > 50 Then
                                    tmpVal4 = CInt(tmpVal4 / (1.0! + (Math.Ceiling((tmpVal2 - 50) / 10) / 2)))
                                ElseIf tmpVal2 < 50 Then
                                    tmpVal4 = CInt(tmpVal4 * (1.0! + (Math.Ceiling((50 - tmpVal2) / 10) / 2)))
                                End If
                                tmpVal2 = tmpVal2 + tmpVal4
                                If tmpVal2 > 100 Then tmpVal2 = 100
                                ' Weighted by Qty, so the reported morale change is a
                                ' troop-weighted mean.
                                hapChange_SF = hapChange_SF + (tmpVal4 * tmpVal1)
                                hapChangeCount_SF = hapChangeCount_SF + tmpVal1
                                game.Data.SFObj(itReg).Mor = tmpVal2
                            ElseIf voteGroup = 4 And voteValue = 0 Then
                                ' Revoking lowers morale by 8*cultureLevel percent of its current
                                ' value, with no m and no scaling by distance from 50. Example:
                                ' cultureLevel 4 and morale 60 give CInt(19.2) = 19, so morale
                                ' becomes 41.
                                tmpVal3 = 8 * cultureLevel
                                tmpVal4 = CInt(tmpVal2 * tmpVal3 / 100)
                                If useProgressiveChange = True Then
                                    tmpVal4 = CInt(tmpVal4 / 3)
                                End If
                                tmpVal2 = tmpVal2 - tmpVal4
                                If tmpVal2 < 0 Then tmpVal2 = 0
                                hapChange_SF = hapChange_SF - (tmpVal4 * tmpVal1)
                                hapChangeCount_SF = hapChangeCount_SF + tmpVal1
                                game.Data.SFObj(itReg).Mor = tmpVal2
                            End If
                        Next
                    End If
                End If
            Next k
            ' A soldier change on a regime with no matching units leaves the total and the count
            ' at 0, so no morale line is reported.
            hapChange_SF = CInt(hapChange_SF / Math.Max(hapChangeCount_SF, 1))
            If hapChange_SF > 0 Then
                If leadersReportText.Length > 1 Then leadersReportText = leadersReportText & vbCrLf
                leadersReportText = leadersReportText & "Soldier Morale went up with +" & hapChange_SF.ToString & "."
            ElseIf hapChange_SF < 0 Then
                If leadersReportText.Length > 1 Then leadersReportText = leadersReportText & vbCrLf
                leadersReportText = leadersReportText & "Soldier Morale went down with " & hapChange_SF.ToString & "."
            End If

            'event or AI
            If game.Data.RegimeObj(useRegnr).AI = False Then
                game.EventRelatedObj.IO_AddClear()
                Dim targetTitle As String = votesChangeTitle
                ' The value returned by the intro helper is passed on to IO_AddText.
                tmpVal4 = game.EventRelatedObj.Helper_TextIntro(targetTitle, 0, -1, 0)
                ' Each section is added only when it holds more than one character, with a blank
                ' line before it. The closing text from Helper_TextExtro ends the message.
                tmpText = "Sir," & vbNewLine & vbNewLine & votesChangeText
                If virtusReportText.Length > 1 Then
                    tmpText = tmpText & vbNewLine & vbNewLine
                    tmpText = tmpText & virtusReportText
                End If
                If factionsReportText.Length > 1 Then
                    tmpText = tmpText & vbNewLine & vbNewLine
                    tmpText = tmpText & factionsReportText
                End If
                If leadersReportText.Length > 1 Then
                    tmpText = tmpText & vbNewLine & vbNewLine
                    tmpText = tmpText & leadersReportText
                End If
                tmpText = tmpText & vbNewLine
                tmpText = tmpText & vbNewLine
                tmpText = tmpText & game.EventRelatedObj.Helper_TextExtro(0, -1)
                game.EventRelatedObj.IO_AddText(tmpText, 0, tmpVal4, 500, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                Dim newRow As String
                Dim start As Integer = 24003
                Dim relList As Integer
                Dim x As Integer = 1
                Dim y As Integer = 10
                Dim z As Integer = 20
                Dim eventKey As String = targetTitle

                game.EventRelatedObj.IO_AddStamp(1, -35, -35)
                ' The FINALTEXT row is prefixed with a layout element of width and height 35.
                tmpText = game.EventRelatedObj.CheckKey(StringListIOTextRows, "FINALTEXT", 0, 0)
                tmpText = "[element][type]layout[/type][w]35[/w][h]35[/h][/element]" & tmpText
                ' The row is keyed by the report title and stores the layout-prefixed text. The
                ' assembly-swap report further down adds a row of the same shape with 24002 in
                ' place of 24003.
                game.Data.StringListObj(StringListGovernors).AddRowWithData(start.ToString, "3", y.ToString, z.ToString, eventKey, "0", "0", "-1", tmpText, "0", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

                'relevance
                relList = game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(971))) 'relevance
                ' Cinematic relevance is one more than a tenth of the highest value in the
                ' relevance list, and never below 1. Example: highest 47 gives CInt(4.7) = 5, so
                ' 6.
                tmpVal2 = game.Data.StringListObj(relList).GetHighestValue(0, False)
                tmpVal2 = CInt(tmpVal2 / 10)
                If tmpVal2 < 0 Then tmpVal2 = 0
                tmpVal2 = tmpVal2 + 1
                If tmpVal2 < 1 Then tmpVal2 = 1

                'Cinematic
                tmpText = votesChangeText
                If virtusReportText.Length > 0 Then
                    tmpText = tmpText & " " & virtusReportText
                End If
                If factionsReportText.Length > 0 Then
                    tmpText = tmpText & " " & factionsReportText
                End If
                If leadersReportText.Length > 0 Then
                    tmpText = tmpText & " " & leadersReportText
                End If

                ' tmpVal2, the relevance computed above, is passed first.
                game.EventRelatedObj.Helper_AddCinematic(tmpVal2, votesChangeTitle, tmpText, "", "shadow/complex1/101a.jpg", 3, -1, Nothing, -1, -1, "", "")
            End If

        End If

        'setting new values
        If voteGroup > 0 Then
            ' The new flag is stored only after every effect above was computed from the previous
            ' flags. This happens for AI regimes too.
            If voteGroup = 1 Then game.Data.StringListObj(StringListRegimeDataHelper).SetData2(0, regId, 1, "votePop", 2, voteValue, True)
            If voteGroup = 2 Then game.Data.StringListObj(StringListRegimeDataHelper).SetData2(0, regId, 1, "voteWorker", 2, voteValue, True)
            If voteGroup = 4 Then game.Data.StringListObj(StringListRegimeDataHelper).SetData2(0, regId, 1, "voteSoldier", 2, voteValue, True)
            If voteGroup = 6 Then game.Data.StringListObj(StringListRegimeDataHelper).SetData2(0, regId, 1, "voteLeader", 2, voteValue, True)
            If voteGroup = 101 Then game.Data.StringListObj(StringListRegimeDataHelper).SetData2(0, regId, 1, "voteSystem", 2, voteValue, True)
        End If

        ' With exitAfterVoteChange only the flag update and effects run. The assembly swap,
        ' election, leader unblock and theme checks are skipped.
        If exitAfterVoteChange = True Then Exit Sub

        'change date
        Dim votes_ProportionalBool As Integer = Val(game.Data.StringListObj(StringListRegimeDataHelper).GetData2(0, regId, 1, "voteSystem", 2))
        Dim votes_Pop As Integer = Val(game.Data.StringListObj(StringListRegimeDataHelper).GetData2(0, regId, 1, "votePop", 2))
        Dim votes_Worker As Integer = Val(game.Data.StringListObj(StringListRegimeDataHelper).GetData2(0, regId, 1, "voteWorker", 2))
        Dim votes_Soldier As Integer = Val(game.Data.StringListObj(StringListRegimeDataHelper).GetData2(0, regId, 1, "voteSoldier", 2))
        Dim votes_Leader As Integer = Val(game.Data.StringListObj(StringListRegimeDataHelper).GetData2(0, regId, 1, "voteLeader", 2))
        Dim votes_LastElectIO As Integer = Val(game.Data.StringListObj(StringListRegimeDataHelper).GetData2(0, regId, 1, "voteLast", 2))
        Dim votes_Period As Integer = Val(game.Data.StringListObj(StringListRegimeDataHelper).GetData2(0, regId, 1, "votePeriod", 2))
        Dim itSystemChangeDelay As Integer = Val(game.Data.StringListObj(StringListTriggers).GetData(0, 10, 2))

        'last pol change
        If votes_LastElectIO = 0 Then
            If voteParliament = True Then
                votes_Pop = 1
                votes_Worker = 1
                votes_Soldier = 1
                votes_Leader = 1
            ElseIf voteSenate = True Then
                votes_Pop = 0
                votes_Worker = 0
                votes_Soldier = 0
                votes_Leader = 1
            Else
                votes_Pop = 0
                votes_Worker = 0
                votes_Soldier = 0
                votes_Leader = 0
            End If
            ' Random base period plus the delay from the triggers list (row 10, column 2).
            ' voteLast is stored still as 0.
            votes_Period = DrawMod.RandyNumber.Next(6, 12) + itSystemChangeDelay
            game.Data.StringListObj(StringListRegimeDataHelper).SetData2(0, regId, 1, "votePeriod", 2, votes_Period, True)
            game.Data.StringListObj(StringListRegimeDataHelper).SetData2(0, regId, 1, "voteLast", 2, votes_LastElectIO, True)
            game.Data.StringListObj(StringListRegimeDataHelper).SetData2(0, regId, 1, "votePop", 2, votes_Pop, True)
            game.Data.StringListObj(StringListRegimeDataHelper).SetData2(0, regId, 1, "voteWorker", 2, votes_Worker, True)
            game.Data.StringListObj(StringListRegimeDataHelper).SetData2(0, regId, 1, "voteSoldier", 2, votes_Soldier, True)
            game.Data.StringListObj(StringListRegimeDataHelper).SetData2(0, regId, 1, "voteLeader", 2, votes_Leader, True)
        End If

        'political change - governance system itself
        Dim polChange As Boolean = False
        Dim polChangeTitle As String = ""
        Dim polChangeText As String = ""

        ' Assembly rules: any of population, workers or soldiers voting needs a Parliament,
        ' leaders only gives a Senate, nobody gives a Politburo. The assembly flags come from the
        ' start of the call, so a swap made in one block is not re-tested by the next.
        If voteParliament = True Then
            ' Example: a Parliament regime whose last class vote was revoked, with leaders still
            ' voting, becomes a Senate. If the leaders do not vote either, it becomes a Politburo.
            If votes_Worker + votes_Pop + votes_Soldier < 1 Then
                polChange = True
                If votes_Leader > 0 Then

                    polChangeTitle = "Senate replaces Parliament"
                    polChangeText = "Due to the fact that only your Leaders have the right to vote a Senate has taken the place of your Parliament."

                    ' Rewrites this regime's marker in the political groups list from 11
                    ' (Parliament) to 28 (Senate).
                    game.Data.StringListObj(StringListPoliticalGroups).SetData2(1, 11, 0, regId, 1, 28, False)

                Else

                    polChangeTitle = "Politburo replaces Parliament"
                    polChangeText = "Due to the fact that only your Cabinet has the right to vote a Politburo has taken the place of your Parliament."

                    game.Data.StringListObj(StringListPoliticalGroups).SetData2(1, 11, 0, regId, 1, 29, False)

                End If

            End If

        End If
        If voteSenate = True Then
            ' A Senate becomes a Politburo once nobody votes, and a Parliament once any class
            ' votes. With leaders alone voting it stays a Senate.
            If votes_Worker + votes_Pop + votes_Soldier + votes_Leader < 1 Then
                polChange = True
                polChangeTitle = "Politburo replaces Senate"
                polChangeText = "Due to the fact that only your Cabinet has the right to vote a Politburo has taken the place of your Senate."

                game.Data.StringListObj(StringListPoliticalGroups).SetData2(1, 28, 0, regId, 1, 29, False)

            ElseIf votes_Worker + votes_Pop + votes_Soldier > 0 Then
                polChange = True
                polChangeTitle = "Parliament replaces Senate"
                polChangeText = "Due to the fact that some of the classes of your Populace have the right to vote a Parliament has taken the place of your Senate."

                game.Data.StringListObj(StringListPoliticalGroups).SetData2(1, 28, 0, regId, 1, 11, False)

            End If
        End If
        If votePolitburo = True Then
            ' A Politburo becomes a Senate when leaders vote without any class, and a Parliament
            ' when any class votes, whatever the leaders do.
            If votes_Leader > 0 And votes_Worker + votes_Pop + votes_Soldier < 1 Then
                polChange = True
                polChangeTitle = "Senate replaces Politburo"
                polChangeText = "Due to the fact that all your Leaders have the right to vote a Senate has taken the place of your Politburo."

                game.Data.StringListObj(StringListPoliticalGroups).SetData2(1, 29, 0, regId, 1, 28, False)

            ElseIf votes_Worker + votes_Pop + votes_Soldier > 0 Then
                polChange = True
                polChangeTitle = "Parliament replaces Politburo"
                polChangeText = "Due to the fact that  some of the classes of your Populace have the right to vote a Parliament has taken the place of your Politburo."

                game.Data.StringListObj(StringListPoliticalGroups).SetData2(1, 29, 0, regId, 1, 11, False)

            End If
        End If

        'if changes, set point for cooldown
        If polChange = True Then game.Data.StringListObj(StringListRegimeDataHelper).SetData2(0, regId, 1, "lastSystemChange", 2, game.Data.Round, True)

        'report
        'event or AI
        If game.Data.RegimeObj(useRegnr).AI = False And polChange = True Then
            game.EventRelatedObj.IO_AddClear()
            Dim targetTitle As String = polChangeTitle
            tmpVal4 = game.EventRelatedObj.Helper_TextIntro(targetTitle, 0, -1, 0)
            tmpText = "Sir," & vbNewLine & vbNewLine & polChangeText
            tmpText = tmpText & vbNewLine
            tmpText = tmpText & game.EventRelatedObj.Helper_TextExtro(0, -1)
            game.EventRelatedObj.IO_AddText(tmpText, 0, tmpVal4, 500, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

            Dim newRow As String
            Dim start As Integer = 24002
            Dim relList As Integer
            Dim x As Integer = 1
            Dim y As Integer = 10
            Dim z As Integer = 20
            Dim eventKey As String = targetTitle
            game.EventRelatedObj.IO_AddStamp(1, -35, -35)
            tmpText = game.EventRelatedObj.CheckKey(StringListIOTextRows, "FINALTEXT", 0, 0)
            tmpText = "[element][type]layout[/type][w]35[/w][h]35[/h][/element]" & tmpText

            game.Data.StringListObj(StringListGovernors).AddRowWithData(start.ToString, "3", y.ToString, z.ToString, eventKey, "0", "0", "-1", tmpText, "0", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

            'relevance
            relList = game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(971))) 'relevance
            tmpVal2 = game.Data.StringListObj(relList).GetHighestValue(0, False)
            tmpVal2 = CInt(tmpVal2 / 10)
            If tmpVal2 < 0 Then tmpVal2 = 0
            tmpVal2 = tmpVal2 + 1
            If tmpVal2 < 1 Then tmpVal2 = 1

            ' Unlike the vote report, this cinematic carries only polChangeText.
            game.EventRelatedObj.Helper_AddCinematic(tmpVal2, targetTitle, polChangeText, "", "shadow/complex1/101a.jpg", 3, -1, Nothing, -1, -1, "", "")
        End If

        'election execute
        If votes_LastElectIO = 0 Or votes_LastElectIO + votes_Period <= game.Data.Round Or polChange = True Then
            game.EventRelatedObj.ExecPoliticalRules_Election(useRegnr, False, False)
        End If

        'system change
        If polChange = True Then
            ' After a swap, every leader of this regime (Leaders column 5) has its voteBlockTill
            ' cleared.
            For k = 0 To game.Data.StringListObj(StringListLeaders).Length
                ' Column 0 of each leaders row is the leader id. It is the row key in the regime
                ' modifiers list.
                j = CInt(Val(game.Data.StringListObj(StringListLeaders).Data(k, 0)))
                tmpVal1 = CInt(Val(game.Data.StringListObj(StringListLeaders).Data(k, 5)))
                If tmpVal1 = regId Then
                    tmpVal2 = CInt(Val(game.Data.StringListObj(StringListRegimeModifiers).GetData2(0, j, 1, "voteBlockTill", 2)))
                    ' Only a positive voteBlockTill is written, so leaders without a block cause
                    ' no write.
                    If tmpVal2 > 0 Then
                        game.Data.StringListObj(StringListRegimeModifiers).SetData2(0, j, 1, "voteBlockTill", 2, 0, False)
                    End If
                End If
            Next k
        End If

        'fixing the date
        If game.Data.Round = 2 Then
            Dim lastVoteReport As Integer
            lastVoteReport = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 501, 0, 0))
            ' Removal walks from the end, so removing a row does not shift the rows still to be
            ' checked.
            For j = game.Data.StringListObj(lastVoteReport).Length To 0 Step -1
                If CInt(Val(game.Data.StringListObj(lastVoteReport).Data(j, 0))) = regId Then game.Data.StringListObj(lastVoteReport).RemoveRow(j)
            Next j
            For j = 0 To game.Data.StringListObj(StringListRegimeDataHelper).Length
                If CInt(Val(game.Data.StringListObj(StringListRegimeDataHelper).Data(j, 0))) = regId Then game.Data.StringListObj(lastVoteReport).AddRowWithData(regId.ToString, game.Data.StringListObj(StringListRegimeDataHelper).Data(j, 1), game.Data.StringListObj(StringListRegimeDataHelper).Data(j, 2))
            Next j
        End If

        'restore theme records
        'system theme
        tmpVal1 = Val(game.Data.StringListObj(StringListPoliticalGroups).FindRow2(1, 11, 0, regId))
        tmpVal2 = Val(game.Data.StringListObj(StringListPoliticalGroups).FindRow2(1, 28, 0, regId))
        tmpVal3 = Val(game.Data.StringListObj(StringListPoliticalGroups).FindRow2(1, 29, 0, regId))
        voteParliament = (tmpVal1 > -1)
        voteSenate = (tmpVal2 > -1)
        votePolitburo = (tmpVal3 > -1)

        Dim compuLevel As Integer = CInt(Val(game.Data.StringListObj(StringListRegimeDataHelper).GetData2(0, regId, 1, "compuLevel", 2)))
        ' Each theme is tied to one assembly and is ended when that assembly is absent. These
        ' checks run on every call that gets this far, not only after a swap, so a theme also ends
        ' if its assembly was already missing.
        If voteParliament = False And compuLevel > 0 Then CompuUnplugEvent(regId, False, True)

        Dim feudalLevel As Integer = CInt(Val(game.Data.StringListObj(StringListRegimeDataHelper).GetData2(0, regId, 1, "feudalLevel", 2)))
        ' The feudal theme continues only under a Senate.
        If voteSenate = False And feudalLevel > 0 Then EndAristocracy(regId)

        Dim fanaticLevel As Integer = CInt(Val(game.Data.StringListObj(StringListRegimeDataHelper).GetData2(0, regId, 1, "fanaticLevel", 2)))
        ' The fanatic theme continues only under a Politburo.
        If votePolitburo = False And fanaticLevel > 0 Then EndFanatic(regId)

    End Sub

End Class
