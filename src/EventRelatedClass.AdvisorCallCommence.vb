' Partial class part that handles the step after the player picks an option in an advisor video
' call: it reads the CHOICE, DECISION, HOOK and TARGETCHARID UDS keys, applies the chosen action
' and redraws the popup as a closing acknowledgement. The advisor's row in the policyGeneration
' string list supplies the speaker, and column 7 of that row supplies the object the action
' applies to. A positive HOOK runs a data-driven row from the discoveryFocus list. Otherwise a
' DECISION code from 2 to 19 selects a hard-coded action that writes flags, calls
' ExecMakeStoryGeneration and charges the current regime's ResPts. Both paths finish by pointing
' the management tab at the newest decisionImperial row and drawing a single OK button.
Partial Public Class EventRelatedClass

    Sub Hardcoded_Gui_Call_Commence(ByVal feedback As Integer)
        Dim txt As String
        ' Name of the string list group that most CheckStringlistID lookups below resolve against;
        ' each lookup is then turned into an index into game.Data.StringListObj through
        ' GetStringListByID.
        Dim d As String = "SE_Data"
        Dim choice As Integer
        Dim DecisionId As Integer
        Dim HookId As Integer
        Dim speaker As String
        Dim topic As String
        Dim target As String
        Dim targetJob As String
        Dim targetDetail As String
        Dim m1 As Integer = CheckStringlistID("SE_IO", 158, 0, 0)

        Dim m4 As Integer = CheckStringlistID("SE_Present", 165, 0, 0)
        Dim m5 As Integer = game.HandyFunctionsObj.GetStringListByID(m4)

        Dim growth_id As Integer
        Dim focus_id As Integer
        Dim policy_focus_id As Integer
        Dim magery_id As Integer
        Dim upkeep_focus_id As Integer
        Dim current_regime_id As Integer
        Dim leaderAuthority_id As Integer
        Dim policy_id As Integer
        Dim policyGeneration_id As Integer
        Dim corelogic_id As Integer
        Dim leaderAgenda_id As Integer
        Dim decisionInvestment_id As Integer
        Dim decisionCities_id As Integer
        Dim decisionBudget_id As Integer
        Dim decisionImperial_id As Integer
        Dim intmanage_id As Integer
        Dim discoveryFocusId As Integer
        Dim udsstring2_id As Integer


        With game.Data.StringListObj
            ' Each ID is resolved in two steps: CheckStringlistID maps a group name and number to
            ' a string list ID, and GetStringListByID turns that ID into the array index used with
            ' StringListObj. The numbers must match the lists these columns and keys are read
            ' from.
            growth_id = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(d, 123, 0, 0))
            focus_id = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(d, 160, 0, 0))
            policy_focus_id = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(d, 148, 0, 0))
            magery_id = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(d, 144, 0, 0))
            upkeep_focus_id = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(d, 149, 0, 0))
            leaderAuthority_id = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(d, 166, 0, 0))
            policy_id = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(d, 156, 0, 0))
            ' The regime whose turn it is; the regime-wide decisions (8, 9, 11, 14, 15, 16) key
            ' their flags on this ID rather than on an advisor or target.
            current_regime_id = game.Data.RegimeObj(game.Data.Turn).id

            policyGeneration_id = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(d, 196, 0, 0))
            decisionInvestment_id = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(d, 204, 0, 0))
            decisionCities_id = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(d, 210, 0, 0))
            decisionBudget_id = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(d, 184, 0, 0))
            intmanage_id = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(d, 188, 0, 0))
            ' Unlike the others, this list comes from the "SE_Present" group. Its last row is read
            ' after each story generation to find the decision that should open in the management
            ' tab.
            decisionImperial_id = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Present", 79, 0, 0))
            corelogic_id = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(d, 169, 0, 0))
            leaderAgenda_id = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(d, 168, 0, 0))
            discoveryFocusId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(d, 452, 0, 0))
            udsstring2_id = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(d, 191, 0, 0))

            ' Val turns a missing or non-numeric key into 0. With CHOICE at 0, neither branch
            ' below runs, so only the popup flag and the cleared IO take effect.
            choice = Val(CheckUDSKey("CHOICE", "", 0, 0))
            DecisionId = Val(CheckUDSKey("DECISION", "", 0, 0))
            HookId = Val(CheckUDSKey("HOOK", "", 0, 0))
            Dim targetId As Integer = Val(CheckUDSKey("TARGETCHARID", "", 0, 0))


            ' CHOICE holds the advisor's row ID in the policyGeneration list, not an option index;
            ' every per-advisor read below uses it as the row key.
            Dim stringleaderId As Integer = choice


            ' Columns 2, 3 and 4 of the advisor row hold first name, last name and function.
            ' Column 6 is read into unused locals below, and column 7 holds the object the advisor
            ' is assigned to.
            target = game.Data.StringListObj(policyGeneration_id).GetData(0, stringleaderId, 2)    'first name
            targetDetail = game.Data.StringListObj(policyGeneration_id).GetData(0, stringleaderId, 3)    'last name
            targetJob = game.Data.StringListObj(policyGeneration_id).GetData(0, stringleaderId, 4)    'funct
            Dim title As String = Helper_GetCharacterJobTitle(stringleaderId, False, False)   'headdata
            speaker = targetDetail + " " + targetJob
            topic = title

            Dim target2 As String
            Dim target2Detail As String
            Dim target2Job As String
            ' The second character is only looked up when TARGETCHARID is positive. Its last name
            ' plus function and its job title are used only in the DecisionId 12 reply, which
            ' names the character being joined.
            If targetId > 0 Then
                target2 = game.Data.StringListObj(policyGeneration_id).GetData(0, targetId, 2)    'first name
                target2Detail = game.Data.StringListObj(policyGeneration_id).GetData(0, targetId, 3)    'last name
                target2Job = game.Data.StringListObj(policyGeneration_id).GetData(0, targetId, 4)    'funct
                Dim title2 As String = Helper_GetCharacterJobTitle(targetId, False, False)   'headdata
                ' The variable names are reused here: target2Detail becomes "last name function"
                ' and target2Job becomes the job title. So the reply reads title, then last name
                ' and function.
                target2Detail = target2Detail + " " + target2Job
                target2Job = title2
            End If

            ' Marks the popup as open and wipes the previous IO entries, so the acknowledgement
            ' screen built below replaces the call's option screen rather than being added to it.
            SetUDSKey("POPUP", 1)
            IO_AddClear()

            Dim xpos As Integer = 115
            Dim ypos As Integer = 0
            Dim ypos2 As Integer = 800

            ' Precedence: a positive HOOK wins over DECISION. A call with both set runs only the
            ' hook path, and the DECISION code is ignored.
            If choice > 0 And HookId > 0 Then
                Dim ressource2 As Integer = Val(game.Data.StringListObj(policyGeneration_id).GetData(0, stringleaderId, 6))
                Dim ressource As Integer = Val(game.Data.StringListObj(policyGeneration_id).GetData(0, stringleaderId, 7))
                ' HOOK is stored one-based so that 0 can mean "no hook". Subtracting 1 gives the
                ' zero-based row in the discoveryFocus list; for example, HOOK = 3 reads row 2.
                HookId = HookId - 1
                ' Columns of the hook row used here: 4 is a ResPts cost, 5 is optional set-logic
                ' text, 6 is the line the advisor speaks and 7 is the story generation ID to run.
                Dim dateset As Integer = Val(game.Data.StringListObj(discoveryFocusId).Data(HookId, 0))
                Dim ressource3 As Integer = Val(game.Data.StringListObj(discoveryFocusId).Data(HookId, 4))
                Dim set_function As String = game.Data.StringListObj(discoveryFocusId).Data(HookId, 5)
                Dim activate_player As String = game.Data.StringListObj(discoveryFocusId).Data(HookId, 6)
                Dim activate_id As Integer = Val(game.Data.StringListObj(discoveryFocusId).Data(HookId, 7))
                ' ExecSetLogic runs only when the row carries set-logic text. It receives the IDs
                ' of the leaderAgenda and corelogic lists, so that logic can read or write those
                ' tables.
                If set_function.Length > 0 Then
                    ExecSetLogic(game.Data.StringListObj(leaderAgenda_id).ID, game.Data.StringListObj(corelogic_id).ID, set_function, 0, "")
                End If
                ' The hook's cost is taken from the current regime without a balance check, so
                ' ResPts can go below zero when the cost is higher than the stock.
                game.Data.RegimeObj(game.Data.Turn).ResPts -= ressource3
                ' Runs the hook's story generation with the advisor's column 7 value (read above
                ' as ressource) as its parameter. Presumably that is the object the advisor is
                ' assigned to.
                game.EventRelatedObj.ExecMakeStoryGeneration(3, activate_id, ressource, 0, "", False)
                ' Reads column 0 of the row at index Length of the decisionImperial list, taken
                ' after the generation call. The DecisionId 5 branch relies on the same list's
                ' Length changing when a generation adds a decision.
                game.EditObj.udsManagementTabOverrideId = Val(game.Data.StringListObj(decisionImperial_id).Data(game.Data.StringListObj(decisionImperial_id).Length, 0))
                ' View mode 11 is set together with a tab override so the GUI switches to the
                ' management view that shows the decision just selected.
                game.EditObj.SetViewMode2 = 11
                Helper_PlayWav_Acknowledged(stringleaderId, False)
                IO_AddHidden("closepopup", 1)
                Helper_Vidcom_Setup(stringleaderId, False)
                ' The advisor's spoken reply for a hook is the text from column 6 of the hook row,
                ' not a hard-coded sentence as in the DECISION path.
                Helper_Vidcom_Text(activate_player, False)
                txt = "OK"
                target = "Exchange some further pleansantries or formalities and break the connection."
                ' Builds a seven-column button table holding one row. From the values given,
                ' column 1 is the button label, column 2 the action keyword and column 5 the
                ' tooltip-like description.
                Dim stringlist As New StringListClass(0)
                stringlist.AddCol(0, "New Col")
                stringlist.AddCol(0, "New Col")
                stringlist.AddCol(0, "New Col")
                stringlist.AddCol(0, "New Col")
                stringlist.AddCol(0, "New Col")
                stringlist.AddCol(0, "New Col")
                stringlist.AddCol(0, "New Col")
                ' AddRowWithData is passed far more values than the seven columns created. Only
                ' the first seven correspond to those columns: "2", the "OK" label, "DECISION",
                ' two zeros, the description and "0".
                stringlist.AddRowWithData("2", txt, "DECISION", "0", "0", target, "0", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                helper_vidcom_buttons(stringlist, False)
            ElseIf choice > 0 And DecisionId > 1 Then
                Dim targetb As Integer = Val(game.Data.StringListObj(policyGeneration_id).GetData(0, stringleaderId, 6))
                ' The advisor's column 7 value is the object most decisions act on and is passed
                ' as the story generation parameter. For decisions 12 and 13 this same column is
                ' overwritten with the new assignment.
                Dim target4b As Integer = Val(game.Data.StringListObj(policyGeneration_id).GetData(0, stringleaderId, 7))
                ' ResPts cost per decision code. Codes 8 and 15 cost 3, code 17 costs 0, and codes
                ' above 19 fall through to 0. For example, DecisionId 4 costs 2 and DecisionId 13
                ' costs 1.
                Dim requirementid As Integer = 0
                If DecisionId = 2 Then requirementid = 2
                If DecisionId = 3 Then requirementid = 1
                If DecisionId = 4 Then requirementid = 2
                If DecisionId = 5 Then requirementid = 1
                If DecisionId = 6 Then requirementid = 1
                If DecisionId = 7 Then requirementid = 1
                If DecisionId = 8 Then requirementid = 3
                If DecisionId = 9 Then requirementid = 2
                If DecisionId = 10 Then requirementid = 2
                If DecisionId = 11 Then requirementid = 2
                If DecisionId = 12 Then requirementid = 2
                If DecisionId = 13 Then requirementid = 1
                If DecisionId = 14 Then requirementid = 1
                If DecisionId = 15 Then requirementid = 3
                If DecisionId = 16 Then requirementid = 1
                If DecisionId = 17 Then requirementid = 0
                If DecisionId = 18 Then requirementid = 1
                If DecisionId = 19 Then requirementid = 1

                ' Reset before the decision chain, so decisions that never set an override (12,
                ' 13, a rejected 5 or a city level outside 1 to 6) leave the tab alone, and the
                ' view-mode switch below is skipped.
                game.EditObj.udsManagementTabOverrideId = -1
                ' Set only by DecisionId 5 when no research decision could be created; the
                ' rejection text then replaces the normal reply.
                Dim alt_answers As Boolean = False
                Dim rejection As String = ""

                If DecisionId = 2 Then  'new zone directive
                    Dim stringlistID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(d, 289, 0, 0))
                    ' Writes 0 into column 1 of the target's row in list 289 before generating
                    ' story 18 with the same target.
                    game.Data.StringListObj(stringlistID).SetData(0, target4b, 1, 0, True)
                    game.EventRelatedObj.ExecMakeStoryGeneration(3, 18, target4b, 0, "", False)
                    game.EditObj.udsManagementTabOverrideId = Val(game.Data.StringListObj(decisionImperial_id).Data(game.Data.StringListObj(decisionImperial_id).Length, 0))
                End If

                If DecisionId = 18 Then 'inventory management
                    game.EventRelatedObj.ExecMakeStoryGeneration(3, 62, target4b, 0, "", False)
                    game.EditObj.udsManagementTabOverrideId = Val(game.Data.StringListObj(decisionImperial_id).Data(game.Data.StringListObj(decisionImperial_id).Length, 0))
                End If
                If DecisionId = 19 Then 'discovery focus
                    Dim stringlistID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(d, 186, 0, 0))
                    ' SetData2 addresses the row whose column 0 equals target4b, then writes 0
                    ' into the "confirmFocus" entry. Decisions 5, 6, 7 and 10 use the same list
                    ' 186 with other keys.
                    game.Data.StringListObj(stringlistID).SetData2(0, target4b, 1, "confirmFocus", 2, 0, True)
                    game.EventRelatedObj.ExecMakeStoryGeneration(3, 63, target4b, 0, "", True)
                    game.EditObj.udsManagementTabOverrideId = Val(game.Data.StringListObj(decisionImperial_id).Data(game.Data.StringListObj(decisionImperial_id).Length, 0))
                End If


                If DecisionId = 17 Then 'merge zone directive
                    game.EventRelatedObj.ExecMakeStoryGeneration(3, 59, target4b, 0, "", False)
                    game.EditObj.udsManagementTabOverrideId = Val(game.Data.StringListObj(decisionImperial_id).Data(game.Data.StringListObj(decisionImperial_id).Length, 0))
                End If

                If DecisionId = 3 Then   'upgrade city
                    ' Clears the city's "levelAsk" entry before reading its "city" level. Each
                    ' level from 1 to 6 maps to story 100 plus the level; for example, level 4
                    ' runs story 104.
                    game.Data.StringListObj(focus_id).SetData2(0, target4b, 1, "levelAsk", 2, 0, False)
                    Dim target4bLevel As Integer = Val(game.Data.StringListObj(focus_id).GetData2(0, target4b, 1, "city", 2))
                    If target4bLevel = 1 Then
                        game.EventRelatedObj.ExecMakeStoryGeneration(3, 101, target4b, 0, "", False)
                    End If
                    If target4bLevel = 2 Then
                        game.EventRelatedObj.ExecMakeStoryGeneration(3, 102, target4b, 0, "", False)
                    End If
                    If target4bLevel = 3 Then
                        game.EventRelatedObj.ExecMakeStoryGeneration(3, 103, target4b, 0, "", False)
                    End If
                    If target4bLevel = 4 Then
                        game.EventRelatedObj.ExecMakeStoryGeneration(3, 104, target4b, 0, "", False)
                    End If
                    If target4bLevel = 5 Then
                        game.EventRelatedObj.ExecMakeStoryGeneration(3, 105, target4b, 0, "", False)
                    End If
                    If target4bLevel = 6 Then
                        game.EventRelatedObj.ExecMakeStoryGeneration(3, 106, target4b, 0, "", False)
                    End If
                    ' A level outside 1 to 6 runs no story, and the override stays at -1, so the
                    ' management tab is not switched.
                    If target4bLevel >= 1 And target4bLevel <= 6 Then
                        game.EditObj.udsManagementTabOverrideId = Val(game.Data.StringListObj(decisionImperial_id).Data(game.Data.StringListObj(decisionImperial_id).Length, 0))
                    End If
                End If


                If DecisionId = 4 Then   'new focuses
                    Dim actualfocus As Integer = Val(game.Data.StringListObj(decisionBudget_id).GetData(0, target4b, 1))
                    Dim udsstringid As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(d, 186, 0, 0))
                    ' Zeroes the target's "lastRound" entry in list 186 before running story 8.
                    ' The same entry is also cleared by decision 10.
                    game.Data.StringListObj(udsstringid).SetData2(0, target4b, 1, "lastRound", 2, 0, True)
                    game.EventRelatedObj.ExecMakeStoryGeneration(3, 8, target4b, 0, "", False)
                    game.EditObj.udsManagementTabOverrideId = Val(game.Data.StringListObj(decisionImperial_id).Data(game.Data.StringListObj(decisionImperial_id).Length, 0))
                End If

                If DecisionId = 5 Then   'new research

                    ' Row count taken before the generation call. An unchanged Length afterwards
                    ' means story 9 added no decision, which is treated as "no research field
                    ' available".
                    Dim researchfocus_items As Integer = game.Data.StringListObj(decisionImperial_id).Length
                    Dim researchfocusString As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(d, 186, 0, 0))
                    game.Data.StringListObj(researchfocusString).SetData2(0, target4b, 1, "confirmResearch", 2, 0, True)
                    game.EventRelatedObj.ExecMakeStoryGeneration(3, 9, target4b, 0, "", False)
                    ' In that case the override stays at -1 and the reply becomes the rejection
                    ' text. The ResPts cost of 1 is still charged below.
                    If researchfocus_items = game.Data.StringListObj(decisionImperial_id).Length Then
                        game.EditObj.udsManagementTabOverrideId = -1
                        alt_answers = True
                        rejection = "Sorry sir, that is not possible. No research fields are actually available for us at the moment."
                    Else
                        game.EditObj.udsManagementTabOverrideId = Val(game.Data.StringListObj(decisionImperial_id).Data(game.Data.StringListObj(decisionImperial_id).Length, 0))
                    End If

                End If

                If DecisionId = 6 Then   'new development
                    Dim researchfocus_items As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(d, 186, 0, 0))
                    game.Data.StringListObj(researchfocus_items).SetData2(0, target4b, 1, "confirmDevelopment", 2, 0, True)
                    game.EventRelatedObj.ExecMakeStoryGeneration(3, 11, target4b, 0, "", False)
                    game.EditObj.udsManagementTabOverrideId = Val(game.Data.StringListObj(decisionImperial_id).Data(game.Data.StringListObj(decisionImperial_id).Length, 0))
                End If

                If DecisionId = 7 Then   'new OOB
                    Dim researchneu As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(d, 186, 0, 0))
                    game.Data.StringListObj(researchneu).SetData2(0, target4b, 1, "confirmOob", 2, 0, True)
                    game.EventRelatedObj.ExecMakeStoryGeneration(3, 12, target4b, 0, "", False)
                    game.EditObj.udsManagementTabOverrideId = Val(game.Data.StringListObj(decisionImperial_id).Data(game.Data.StringListObj(decisionImperial_id).Length, 0))
                End If

                If DecisionId = 8 Then   'budget
                    ' Regime-wide decisions key their flag on the current regime's row in the
                    ' decisionCities list rather than on the advisor's target, and pass 0 as the
                    ' story parameter.
                    game.Data.StringListObj(decisionCities_id).SetData2(0, current_regime_id, 1, "confirmBudget", 2, 0, True)
                    game.EventRelatedObj.ExecMakeStoryGeneration(3, 10, 0, 0, "", False)
                    game.EditObj.udsManagementTabOverrideId = Val(game.Data.StringListObj(decisionImperial_id).Data(game.Data.StringListObj(decisionImperial_id).Length, 0))
                End If

                If DecisionId = 9 Then   'new orginisation prio
                    game.Data.StringListObj(decisionCities_id).SetData2(0, current_regime_id, 1, "newOrgConfirm", 2, 0, True)
                    game.EventRelatedObj.ExecMakeStoryGeneration(3, 2, 0, 0, "", False)
                    game.EditObj.udsManagementTabOverrideId = Val(game.Data.StringListObj(decisionImperial_id).Data(game.Data.StringListObj(decisionImperial_id).Length, 0))
                End If

                If DecisionId = 10 Then   'council budget
                    Dim researchneu As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(d, 186, 0, 0))
                    ' Council budget clears both "confirmBudget" and "lastRound" for the target in
                    ' list 186 before running story 16.
                    game.Data.StringListObj(researchneu).SetData2(0, target4b, 1, "confirmBudget", 2, 0, True)
                    game.Data.StringListObj(researchneu).SetData2(0, target4b, 1, "lastRound", 2, 0, True)
                    game.EventRelatedObj.ExecMakeStoryGeneration(3, 16, target4b, 0, "", False)
                    game.EditObj.udsManagementTabOverrideId = Val(game.Data.StringListObj(decisionImperial_id).Data(game.Data.StringListObj(decisionImperial_id).Length, 0))
                End If

                If DecisionId = 11 Then   'model evaluation
                    game.Data.StringListObj(decisionCities_id).SetData2(0, current_regime_id, 1, "confirmModelEval", 2, 0, True)
                    game.EventRelatedObj.ExecMakeStoryGeneration(3, 25, 0, 0, "", False)
                    game.EditObj.udsManagementTabOverrideId = Val(game.Data.StringListObj(decisionImperial_id).Data(game.Data.StringListObj(decisionImperial_id).Length, 0))
                End If

                If DecisionId = 12 Then  'attach as advisor
                    Dim udsstringid As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(d, 340, 0, 0))
                    ' Stores the current round as the advisor's "lastAttach" in list 340, logs the
                    ' move in the leader log, then points the advisor's column 7 at the chosen
                    ' character.
                    game.Data.StringListObj(udsstringid).SetData2(0, choice, 1, "lastAttach", 2, game.Data.Round.ToString, True)
                    AddLeaderLog(choice, "Was attached as an Advisor to " + GetLeaderName(targetId, True))
                    ' Column 7 is the same field that target4b reads, so later decisions for this
                    ' advisor act on the newly attached character. Decision 13 sets it back to 0.
                    game.Data.StringListObj(policyGeneration_id).SetData(0, choice, 7, targetId, False)
                End If

                If DecisionId = 13 Then  'detach urself
                    Dim udsstringid As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(d, 340, 0, 0))
                    game.Data.StringListObj(udsstringid).SetData2(0, choice, 1, "lastAttach", 2, game.Data.Round.ToString, True)
                    AddLeaderLog(choice, "Was detached from his assignment and returned to Capitol.")
                    game.Data.StringListObj(policyGeneration_id).SetData(0, choice, 7, 0, False)
                End If

                If DecisionId = 14 Then    'Wages
                    game.Data.StringListObj(decisionCities_id).SetData2(0, current_regime_id, 1, "confirmSalaries", 2, 0, True)
                    game.EventRelatedObj.ExecMakeStoryGeneration(3, 28, 0, 0, "", False)
                    game.EditObj.udsManagementTabOverrideId = Val(game.Data.StringListObj(decisionImperial_id).Data(game.Data.StringListObj(decisionImperial_id).Length, 0))
                End If

                If DecisionId = 15 Then  'Resign
                    ' Stores the current round as the regime's "resignRequest". It then looks up
                    ' the story ID to run from the udsstring2 list under the "Resign Decision"
                    ' key; a result of 0 runs no story and leaves the tab unchanged.
                    game.Data.StringListObj(decisionCities_id).SetData2(0, current_regime_id, 1, "resignRequest", 2, game.Data.Round, True)
                    Dim decision_input As Integer = Val(game.Data.StringListObj(udsstring2_id).GetData2(2, "Resign Decision", 17, 107, 0))
                    If decision_input > 0 Then
                        game.EventRelatedObj.ExecMakeStoryGeneration(3, decision_input, 0, 0, "", False)
                        game.EditObj.udsManagementTabOverrideId = Val(game.Data.StringListObj(decisionImperial_id).Data(game.Data.StringListObj(decisionImperial_id).Length, 0))
                    End If
                End If

                If DecisionId = 16 Then  'custom decision
                    game.Data.StringListObj(decisionCities_id).SetData2(0, current_regime_id, 1, "nextCustomQuestion", 2, 0, True)
                    game.EventRelatedObj.ExecMakeStoryGeneration(3, 58, target4b, 0, "", False)
                    game.EditObj.udsManagementTabOverrideId = Val(game.Data.StringListObj(decisionImperial_id).Data(game.Data.StringListObj(decisionImperial_id).Length, 0))
                End If

                ' Only decisions that got a positive decision ID from the decisionImperial list
                ' switch the view to mode 11. Decisions 12 and 13, a rejected 5 and an
                ' out-of-range city level keep the current view.
                If game.EditObj.udsManagementTabOverrideId > 0 Then
                    game.EditObj.SetViewMode2 = 11
                End If


                ' For a city upgrade, the cost is charged only when se1_ExecReturnValue is
                ' positive after the story generation call above; this is also the value that
                ' picks the success or refusal reply. Every other code pays its cost here
                ' unconditionally.
                If DecisionId = 3 Then   'upgrade city
                    If game.EditObj.se1_ExecReturnValue > 0 Then
                        game.Data.RegimeObj(game.Data.Turn).ResPts -= requirementid
                    End If
                Else
                    game.Data.RegimeObj(game.Data.Turn).ResPts -= requirementid
                End If

                ' Reply text per decision code. A code with no entry here keeps the value txt had
                ' before, which on this path is unassigned.
                If DecisionId = 2 Then
                    txt = "'New zone orders? Yes sir. Decision is on your desk, sir.'"
                End If
                If DecisionId = 3 Then   'upgrade city
                    If game.EditObj.se1_ExecReturnValue > 0 Then
                        txt = "'Upgrading the city? A Decision is on your desk, sir.'"
                    Else
                        txt = "'Sorry sir, it is not yet possible to upgrade my City.'"
                    End If
                End If
                If DecisionId = 4 Then
                    txt = "'I have shared the organisational task priorities with you. A Decision is on your desk, sir.'"
                End If
                If DecisionId = 5 Then
                    txt = "'New Research Target? Yes sir. A Decision is on your desk, sir.'"
                End If
                If DecisionId = 6 Then
                    txt = "'Net Model to design? A Decision is on your desk, sir.'"
                End If
                If DecisionId = 7 Then
                    txt = "'New Formation Type to operationalize? A Decision is on your desk, sir.'"
                End If
                If DecisionId = 8 Then
                    txt = "'Yes sir, I have prepared a budget meeting. A Decision is on your desk, sir.'"
                End If
                If DecisionId = 9 Then
                    txt = "'Yes sir, I have prepared you the paperwork. A Decision is on your desk, sir.'"
                End If
                If DecisionId = 10 Then
                    txt = "'The council budget, sir? A Decision is on your desk, sir.'"
                End If
                If DecisionId = 11 Then
                    txt = "'Quality Levels? Yes Sir!. I have prepared an evaluation for you. A Decision is on your desk, sir.'"
                End If
                If DecisionId = 12 Then  'attach as advisor
                    ' Uses the reassigned second-character fields, so the sentence reads job
                    ' title, then last name and function.
                    txt = "Yes sir! I am off to attach myself to " + target2Job + " " + target2Detail + "."
                End If
                If DecisionId = 13 Then  'detach urself
                    txt = "'Detaching as we speak. I'll join at the command center.'"
                End If
                If DecisionId = 14 Then  'wages
                    txt = "'You have a review of all salary policies on your desk, sir.'"
                End If
                If DecisionId = 15 Then  'resign
                    txt = "'Shocked to hear so, sir. But I have prepared the paper work. It is on your desk...'"
                End If
                If DecisionId = 16 Then  'custom decision
                    txt = "'Yes sir! I'll get our options on your desk, sir.'"
                End If
                If DecisionId = 17 Then  'merge directive
                    txt = "'Merging my Zone sir? Let me show you the consequences if you do that.'"
                End If
                If DecisionId = 18 Then  'Inventory management
                    txt = "'Inventory management, great! Decision is on your desk, sir.'"
                End If
                If DecisionId = 19 Then  'discovery focus
                    txt = "Discovery Focus allows us to focus our efforts on a specific Tech Group. Decision is on your desk, sir.'"
                End If

                ' Must run after the per-code replies so that the DecisionId 5 rejection
                ' overwrites "New Research Target?".
                If alt_answers = True Then
                    txt = rejection
                End If

                ' Same closing sequence as the hook path: acknowledgement sound, a hidden
                ' "closepopup" entry, the video call frame for the advisor, the reply text, then
                ' one OK button.
                Helper_PlayWav_Acknowledged(stringleaderId, False)
                IO_AddHidden("closepopup", 1)
                Helper_Vidcom_Setup(stringleaderId, False)
                Helper_Vidcom_Text(txt, False)
                ' txt and target are reused as the button's label and description once the reply
                ' has been shown; the earlier values are no longer needed.
                txt = "OK"
                target = "Exchange some further pleansantries or formalities and break the connection."
                Dim stringlist As New StringListClass(0)
                stringlist.AddCol(0, "New Col")
                stringlist.AddCol(0, "New Col")
                stringlist.AddCol(0, "New Col")
                stringlist.AddCol(0, "New Col")
                stringlist.AddCol(0, "New Col")
                stringlist.AddCol(0, "New Col")
                stringlist.AddCol(0, "New Col")
                ' Button row matching the hook path: "DECISION" as action keyword with zero
                ' parameters, so pressing OK ends the call.
                stringlist.AddRowWithData("2", txt, "DECISION", "0", "0", target, "0", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                helper_vidcom_buttons(stringlist, False)
            End If
        End With
    End Sub


End Class
