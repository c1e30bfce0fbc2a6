' Builds the screen for one story decision: it resolves the data string lists, fills the shared
' variable list tempLogic with context values chosen by the story kind eid, picks the speaking
' character and draws the intro. Conditions and texts are evaluated by CheckLogicStringStart,
' ExecSetLogic and placeholder replacement against tempLogic, so each value must be written there
' before the step that reads it. Choice rows then go through two passes: the first gathers
' relation changes, participant preferences and extra PP costs into decSub_value, and the second
' draws buttons, costs, rolls and icons using those costs. Adviser portraits and speech bubbles
' are placed last, at the y positions kept in buttonPress_y.
Partial Public Class EventRelatedClass
    ''' <summary>
    ''' storyId is the row key in the story list and selects the choice, cost, logic and advice rows
    ''' used below. instance1id is read according to eid: a position row for 1, a regime id for 2, a
    ''' zone id for 3, a character id for 4, a historical unit id for 5 and 6, and a trade id for 7.
    ''' instance2id becomes SOURCEZONEID for eid 2, is mixed into the random seed and is stored as
    ''' INSTANCE2ID. When the story is found to be unavailable the method draws a single message and
    ''' returns early.
    ''' </summary>
    Public Sub ExecHardcodedStory_BasicStory(ByVal storyId As Integer, ByVal instance1id As Integer, ByVal instance2id As Integer)
        ' Locals are declared up front and many are reused for unrelated values (tempInt to
        ' tempInt5, checkString, talkString, charId, refI, j, k, ppstandingCost, executeCheck), so
        ' a variable read after a later block may already hold something else.
        Dim stringID, rowValue, rowValue2, request_id, checkValue, choiceFlag As Integer
        Dim quoteText As String
        Dim criticalDecisions As SimpleStringList
        Dim j As Integer
        Dim canTakeDecision As Boolean
        Dim charId As Integer
        Dim participants As SimpleList
        Dim compuCharId As Integer
        Dim SEDataFile As String = "SE_Data"
        Dim decType As DecisionType
        Dim choiceCanBeTaken() As Boolean
        Dim eligibleChoiceCount As Integer
        Dim checkDecisionFulfillment As Boolean
        Dim choiceIds, creatureOffset As SimpleList
        Dim buttonPress_y() As Integer
        Dim weight As Integer
        Dim decisionRelationshipResults As SimpleList
        Dim choiceCounter, charNameId, extraChoiceInfoCounter, logicCounter5 As Integer
        Dim subsets As SimpleList
        Dim showInitialRoll As Boolean
        Dim decSub_value() As Integer
        Dim org_id As Integer
        Dim OptionalDecisionVar As SimpleStringList
        Dim k, testCounter, refI, criticalDecisionCounter, relCounter As Integer
        Dim subtype As String
        Dim rowcount, decision_counter As Integer
        Dim valueFound As Boolean
        Dim baseCharId, decSub_free As Integer
        Dim characterDecision As SimpleStringList
        Dim subTextAnswerWeight As Integer
        Dim checkString, subTextAnswer As String
        Dim strCharactersText As String
        Dim talkString, decisionString As String
        Dim extraText As String
        Dim choicePriceString, customLogic, checkString2, effectText, name_first, name_last As String
        Dim tempInt, tempInt2, tempInt3, tempInt4, tempInt5 As Integer
        Dim nationalLeaderId, targetRegimeSlot, culture_stringListId, subCultureId, regimeSlot As Integer
        Dim historicalUnitId, unitCounter, leaderCharId, leaderCharId2, jobType, job_province, prevJobType, prevJobSpecific, zone_id As Integer
        Dim targetCharName, lookupString, lookupValue, lookupString_answer As String
        Dim bestChoiceId, bestChoiceWeight As Integer
        Dim ppstandingCost, relWeight, relChange, iconNr, iconIndex, eventPicNr As Integer
        Dim targetcharid As Integer
        Dim decisionRelationshipResults2 As SimpleList
        Dim overrideCharId As Integer
        Dim executeCheck As SimpleStringList
        Dim followInlineCode, line As String
        Dim subTextOffset, buttonOffset As Integer
        Dim reactivateAdviceId As Integer
        Dim compuAgainst As Boolean
        Dim compuDecisionId, compuBestCost, extraPPCost As Integer
        Dim diffAverage, decision_standingCost, dynamicRollFollowBonus, dynamicRollFollowRelationShip, posePpCost As Integer
        Dim probDiffText, protectedRollInfoString, textString2, headerText As String
        Dim ppCostFullfilled As Boolean
        Dim targetCharactersList As SimpleList
        Dim rightCharCharOpinion, wrongCharCharOpinion, charCharRel, charCharRel2, targchar_targcharrel, targchar_targcharrel2 As Integer
        Dim targChrImpress, targChrDepress, stRiseCorn, stLowerCorn, zoneCohesion, zoneDecohesion, zonFear, zoneCalm As Integer
        Dim zonePop, zonDepop, zonRebels, zonDeRebels, org_ideologyRelation, word_Incr, word_Decr As Integer
        Dim tempString, compactLine, amountText As String
        Dim localText As String
        Dim lineCounter, instanceCounter2, criticalDimensionsAllowed As Integer
        Dim rand As System.Random
        Dim smallTextLabel As String
        Dim typeText As String
        Dim typeString2 As String
        Dim instanceCounter3 As Integer
        Dim strCharacters() As String
        Dim instanceCounter7 As Integer
        Dim popupRelation As SimpleStringList
        Dim lookup As String
        Dim rowList As SimpleList
        Dim char_job, lineWidthCheck As Integer
        Dim hasLineBreak, extraLine As Boolean
        Dim rollLineHeight, costX As Integer
        Dim compuLevel, charJob, worstWeight, bestWeight, compuPP, supportCount, otherCounter As Integer
        Dim rand2 As System.Random
        Dim canPick As Boolean
        Dim valueFound2 As Boolean
        Dim choiceLabel, bestScore As Integer
        Dim bubbleText As String
        Dim subOffsetOption, truthValue, pp_turn_cost, instanceCounter4, rowNr5 As Integer
        Dim opinionText As String
        Dim decisionCost As Integer
        Dim popupReminder As SimpleStringList
        Dim talkCode As Integer
        Dim diffRollCounter, strI, strJ, amountValue As Integer
        Dim opinionCount, favorCount, criticalDecisionsNr, participantNr As Integer
        Dim jobTitle, relationText, tempText, skillName, rollText As String

        ' smallScreen is 1 when the screen is at most 1340 pixels wide, and it is passed to each
        ' Helper_TextIntro call; a width of 1280 gives 1, a width of 1920 gives 0.
        Dim smallScreen As Integer = 0
        Dim boolHasPolitics As Boolean = False
        ' boolHasPolitics turns on the PP rules for choices, the special handling of characters
        ' whose column 8 is 21, and the PP prefix on costs. Helper_PolticsEnabled is called again
        ' inside the roll scan, where it allows the third effect dimension.
        If Helper_PolticsEnabled() Then
            boolHasPolitics = True
        End If
        If game.ScreenWidth <= 1340 Then
            smallScreen = 1
        End If

        'get neccessary vars to handle story
        Dim enabledStringlistId As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim regId As Integer = game.Data.RegimeObj(game.Data.Turn).id
        ' Each list is found in two steps: CheckStringlistID maps a library name and number to a
        ' list id, and GetStringListByID turns that id into the slot index used with
        ' StringListObj.
        Dim rList_stringListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEDataFile, 143, 0, 0))
        Dim rList_politicValues As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 203, 0, 0))
        Dim storyList_stringListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEDataFile, 191, 0, 0))
        Dim execCheckList_stringListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEDataFile, 260, 0, 0))
        Dim storyRolls_stringListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEDataFile, 261, 0, 0))
        Dim setLogic_stringListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEDataFile, 264, 0, 0))
        Dim talk_stringListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEDataFile, 262, 0, 0))
        Dim storyChoice_stringListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEDataFile, 263, 0, 0))
        ' This resolves the same list number as setLogic_stringListId, so the effect scan that
        ' builds cost labels reads the same rows as the DIFF and roll scan.
        Dim setLogic2_stringListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEDataFile, 264, 0, 0))
        Dim rInfo_stringListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEDataFile, 265, 0, 0))
        Dim customStoryText_stringListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEDataFile, 266, 0, 0))
        Dim decisionPic_stringlistId As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(SEDataFile, 258, 0, 0))
        Dim ppCost_stringListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEDataFile, 210, 0, 0))
        Dim tradeList_stringlistId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 550, 0, 0))
        Dim rOrg_stringListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEDataFile, 200, 0, 0))
        Dim rCharJob_stringListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEDataFile, 202, 0, 0))
        Dim characterStats_stringListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEDataFile, 204, 0, 0))
        Dim rCharList_stringListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEDataFile, 196, 0, 0))
        Dim eventCooldown_stringListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEDataFile, 340, 0, 0))
        Dim regionsStringListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEDataFile, 123, 0, 0))
        Dim characterPositionList_StringListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEDataFile, 148, 0, 0))
        Dim characterNickList_StringListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEDataFile, 144, 0, 0))
        Dim positionList_stringListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEDataFile, 184, 0, 0))
        Dim orgList_stringListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEDataFile, 188, 0, 0))
        Dim tempLogic_stringlistId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEDataFile, 169, 0, 0))
        Dim sourceLogic_stringlistId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEDataFile, 168, 0, 0))
        Dim scenarioSpecificChoicesEnabled_stringlistId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEDataFile, 388, 0, 0))

        ' FindRow2 returns a row index. Only whether it is above -1 matters here, and each found
        ' row enables one wording of the support header shown in choice costs.
        Dim scenARG1Allowed As Integer = CInt(Val(game.Data.StringListObj(scenarioSpecificChoicesEnabled_stringlistId).FindRow2(1, 11, 0, regId)))
        Dim scenARG2Allowed As Integer = CInt(Val(game.Data.StringListObj(scenarioSpecificChoicesEnabled_stringlistId).FindRow2(1, 28, 0, regId)))
        Dim scenARG3Allowed As Integer = CInt(Val(game.Data.StringListObj(scenarioSpecificChoicesEnabled_stringlistId).FindRow2(1, 29, 0, regId)))
        Dim storyEffectsRelationsARG1 As Boolean = False
        Dim storyEffectsRelationsARG2 As Boolean = False
        Dim storyEffectsRelationsARG3 As Boolean = False
        If scenARG1Allowed > -1 Then
            storyEffectsRelationsARG1 = True
        End If
        If scenARG2Allowed > -1 Then
            storyEffectsRelationsARG2 = True
        End If
        If scenARG3Allowed > -1 Then
            storyEffectsRelationsARG3 = True
        End If

        ' Story row columns: 3 gives eid, the kind of context instance1id refers to; 2 gives the
        ' description; 14 the custom text drawn in bold; 5 an optional logic string that picks an
        ' override character. Val turns an empty cell into 0, so a blank eid takes the eid 0
        ' branches.
        Dim eid As Integer = CInt(Val(Me.game.Data.StringListObj(storyList_stringListId).GetData(0, storyId, 3)))
        Dim sDesc As String = Me.game.Data.StringListObj(storyList_stringListId).GetData(0, storyId, 2)
        Dim eventReactivateEvent_StringListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEDataFile, 275, 0, 0))
        compuCharId = -1
        Dim customCode As String = Me.game.Data.StringListObj(storyList_stringListId).GetData(0, storyId, 14)
        Dim extraChoiceCode As String = Me.game.Data.StringListObj(storyList_stringListId).GetData(0, storyId, 5)

        ' TRADEID is written before the override logic below is evaluated, because that logic
        ' reads its variables from tempLogic.
        If eid = 7 Then 'story depend on active trade offer
            Me.game.Data.StringListObj(tempLogic_stringlistId).SetData(0, "TRADEID", 1, instance1id, True)
        End If

        If extraChoiceCode.Length > 0 Then
            ' The extra choice code is evaluated as logic, and its numeric result is taken as a
            ' character id. It is set to -1 unless column 0 of the character list contains that
            ' id, so an overrideCharId above 0 from this step names an existing character.
            overrideCharId = Me.CheckLogicStringStart(Me.game.Data.StringListObj(sourceLogic_stringlistId).ID, Me.game.Data.StringListObj(tempLogic_stringlistId).ID, extraChoiceCode, 0, Nothing)
            If Me.game.Data.StringListObj(rCharList_stringListId).FindRow(0, overrideCharId) < 0 Then
                overrideCharId = -1
            End If
        End If

        ' The seed depends only on game state and the call arguments, so opening the same story
        ' for the same instances in the same round and turn repeats the same draws. Example: Round
        ' 3, Turn 1, storyId 40, instance1id 5, instance2id 0 and GameID 1000 give 30 + 1 + 40 + 5
        ' + 0 + 1000 = 1076.
        Me.game.EventRelatedObj.localRA = New System.Random(Me.game.Data.Round * 10 + Me.game.Data.Turn + storyId + instance1id + instance2id + Me.game.Data.GameID)
        ' This draw moves localRA forward by one value, so the coin flips that the first choice
        ' pass takes from localRA are the later values of this seeded sequence.
        tempInt = Me.game.EventRelatedObj.localRA.Next(0, 100)
        ' subTextOffset is the running y coordinate of the layout; 30 is the start kept when no
        ' Helper_TextIntro call replaces it.
        subTextOffset = 30
        charId = -1
        ' checkDecisionFulfillment marks the story as unavailable. Once it is set, the method
        ' still runs the steps up to the availability check, then draws only the message and
        ' returns.
        checkDecisionFulfillment = False

        ' For eid 2, instance1id is a regime id. Its slot and the current regime fill the SOURCE
        ' and TARGET variables that later conditions and placeholders read; an id without a slot
        ' marks the story unavailable.
        If eid = 2 Then
            nationalLeaderId = CInt(Val(Me.game.Data.StringListObj(positionList_stringListId).GetData2(1, 30, 2, regId, 0)))
            targetRegimeSlot = Me.game.HandyFunctionsObj.GetRegimeByID(instance1id)
            If targetRegimeSlot > -1 Then
                Me.game.Data.StringListObj(tempLogic_stringlistId).SetData(0, "SOURCEREGIMEID", 1, regId, True)
                Me.game.Data.StringListObj(tempLogic_stringlistId).SetData(0, "TARGETREGIMEID", 1, Me.game.Data.RegimeObj(targetRegimeSlot).id, True)
                tempInt = Me.game.Data.RegimeObj(Me.game.Data.Turn).RegimeRel(targetRegimeSlot)
                tempInt2 = CInt(Val(Me.game.Data.StringListObj(rList_stringListId).GetData(0, Me.game.Data.RegimeObj(targetRegimeSlot).id, 1)))
                ' TARGETWAR: a relation value of 0 gives 1, except when the target's column 1 is 2
                ' and the event list holds no dipClear value of at least 1 for this pair, which
                ' gives 0; a non-zero relation gives 0. Example: relation 0, column 1 equal to 2
                ' and dipClear 1 give 1.
                If tempInt = 0 And tempInt2 = 2 And CInt(Val(Me.game.Data.StringListObj(eventReactivateEvent_StringListId).GetData3(0, regId, 1, Me.game.Data.RegimeObj(targetRegimeSlot).id, 2, "dipClear", 3))) < 1 Then
                    Me.game.Data.StringListObj(tempLogic_stringlistId).SetData(0, "TARGETWAR", 1, 0, True)
                ElseIf tempInt = 0 Then
                    Me.game.Data.StringListObj(tempLogic_stringlistId).SetData(0, "TARGETWAR", 1, 1, True)
                Else
                    Me.game.Data.StringListObj(tempLogic_stringlistId).SetData(0, "TARGETWAR", 1, 0, True)
                End If
                ' Column 13 is read only when the regime list is at least 13 columns wide;
                ' otherwise TARGETREGIMEAIID keeps whatever tempLogic already held.
                If Me.game.Data.StringListObj(rList_stringListId).Width >= 13 Then
                    tempInt = CInt(Val(Me.game.Data.StringListObj(rList_stringListId).GetData(0, Me.game.Data.RegimeObj(targetRegimeSlot).id, 13)))
                    Me.game.Data.StringListObj(tempLogic_stringlistId).SetData(0, "TARGETREGIMEAIID", 1, tempInt, True)
                End If
                tempInt = CInt(Val(Me.game.Data.StringListObj(rList_stringListId).GetData(0, Me.game.Data.RegimeObj(targetRegimeSlot).id, 1)))
                Me.game.Data.StringListObj(tempLogic_stringlistId).SetData(0, "TARGETMAJOR", 1, tempInt, True)
                tempInt = CInt(Val(Me.game.Data.StringListObj(rList_stringListId).GetData(0, Me.game.Data.RegimeObj(targetRegimeSlot).id, 2)))
                ' Column 2 of the regime row is a culture id. Column 1 of that culture row is
                ' stored as TARGETCULTURE, and the id itself as TARGETCULTUREID.
                culture_stringListId = Me.game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEDataFile, 306, 0, 0))
                tempInt2 = CInt(Val(Me.game.Data.StringListObj(culture_stringListId).GetData(0, tempInt, 1)))
                subCultureId = 0
                ' The subculture in column 6 is read only when Data.Designer is at least 199;
                ' below that TARGETSUBCULTURE is 0.
                If CInt(Val(Me.game.Data.Designer)) >= 199 Then
                    subCultureId = CInt(Val(Me.game.Data.StringListObj(culture_stringListId).GetData(0, tempInt, 6)))
                End If
                Me.game.Data.StringListObj(tempLogic_stringlistId).SetData(0, "TARGETCULTURE", 1, tempInt2, True)
                Me.game.Data.StringListObj(tempLogic_stringlistId).SetData(0, "TARGETSUBCULTURE", 1, subCultureId, True)
                Me.game.Data.StringListObj(tempLogic_stringlistId).SetData(0, "TARGETCULTUREID", 1, tempInt, True)
                ' The same culture lookup, done for the current regime, fills CULTURE and
                ' CULTUREID.
                tempInt = CInt(Val(Me.game.Data.StringListObj(rList_stringListId).GetData(0, regId, 2)))
                tempInt2 = CInt(Val(Me.game.Data.StringListObj(culture_stringListId).GetData(0, tempInt, 1)))
                Me.game.Data.StringListObj(tempLogic_stringlistId).SetData(0, "CULTURE", 1, tempInt2, True)
                Me.game.Data.StringListObj(tempLogic_stringlistId).SetData(0, "CULTUREID", 1, tempInt, True)
                ' The two SLOT variables hold RegimeObj indices, not regime ids; SOURCEZONEID
                ' comes from instance2id and its name from column 7 of the regions list.
                tempInt = targetRegimeSlot
                Me.game.Data.StringListObj(tempLogic_stringlistId).SetData(0, "TARGETREGIMESLOT", 1, tempInt, True)
                tempInt = Me.game.Data.Turn
                Me.game.Data.StringListObj(tempLogic_stringlistId).SetData(0, "SOURCEREGIMESLOT", 1, tempInt, True)
                tempInt = instance2id
                Me.game.Data.StringListObj(tempLogic_stringlistId).SetData(0, "SOURCEZONEID", 1, tempInt, True)
                checkString = Me.game.Data.StringListObj(regionsStringListId).GetData(0, tempInt, 7)
                Me.game.Data.StringListObj(tempLogic_stringlistId).SetData(0, "SOURCEZONENAME", 1, checkString, True)
                checkString = Me.game.Data.RegimeObj(Me.game.Data.Turn).Name
                Me.game.Data.StringListObj(tempLogic_stringlistId).SetData(0, "SOURCEREGIMENAME", 1, checkString, True)
                checkString = Me.game.Data.RegimeObj(targetRegimeSlot).Name
                Me.game.Data.StringListObj(tempLogic_stringlistId).SetData(0, "TARGETREGIMENAME", 1, checkString, True)
                Me.game.Data.StringListObj(tempLogic_stringlistId).SetData(0, "TARGETNATIONNAME", 1, checkString, True)
                ' Mode 11 looks up a character for the target regime. A positive id gives
                ' TARGETLEADER that character's job title; otherwise the fixed text 'an unknown
                ' leader' is stored.
                tempInt = Me.Helper_GetCharacterId(instance1id, 11, instance1id, 0, -1)
                If tempInt > 0 Then
                    checkString = Me.game.Data.StringListObj(rCharList_stringListId).GetData(0, tempInt, 4)
                    talkString = Me.Helper_GetCharacterJobTitle(tempInt, False, False)
                    Me.game.Data.StringListObj(tempLogic_stringlistId).SetData(0, "TARGETLEADER", 1, talkString, True)
                Else
                    Me.game.Data.StringListObj(tempLogic_stringlistId).SetData(0, "TARGETLEADER", 1, "an unknown leader", True)
                End If
                ' Columns 8, 9 and 10 of the regime row fill the nation text variables; column 10
                ' is stored under two keys so both spellings resolve in texts.
                checkString = Me.game.Data.StringListObj(rList_stringListId).GetData(0, Me.game.Data.RegimeObj(targetRegimeSlot).id, 8)
                Me.game.Data.StringListObj(tempLogic_stringlistId).SetData(0, "TARGETNATION", 1, checkString, True)
                checkString = Me.game.Data.StringListObj(rList_stringListId).GetData(0, Me.game.Data.RegimeObj(targetRegimeSlot).id, 9)
                Me.game.Data.StringListObj(tempLogic_stringlistId).SetData(0, "TARGETNATIONAL", 1, checkString, True)
                checkString = Me.game.Data.StringListObj(rList_stringListId).GetData(0, Me.game.Data.RegimeObj(targetRegimeSlot).id, 10)
                Me.game.Data.StringListObj(tempLogic_stringlistId).SetData(0, "TARGETNATIONALLEADER", 1, checkString, True)
                Me.game.Data.StringListObj(tempLogic_stringlistId).SetData(0, "TARGETNATIONLEADER", 1, checkString, True)
            Else
                'exit story execution... dependency invalid
                checkDecisionFulfillment = True
            End If
        Else
            ' Other kinds only refresh TARGETREGIMENAME from a TARGETREGIMEID already present in
            ' tempLogic. An id of 0 or below, or one with no regime slot, leaves the name as it
            ' was.
            tempInt = CInt(Val(Me.game.Data.StringListObj(tempLogic_stringlistId).GetData(0, "TARGETREGIMEID", 1)))
            If tempInt > 0 Then
                regimeSlot = Me.game.HandyFunctionsObj.GetRegimeByID(tempInt)
                If regimeSlot > -1 Then
                    checkString = Me.game.Data.RegimeObj(regimeSlot).Name
                    Me.game.Data.StringListObj(tempLogic_stringlistId).SetData(0, "TARGETREGIMENAME", 1, checkString, True)
                End If
            End If
        End If

        If eid = 1 Then 'executed in council or department
            ' For eid 1, instance1id is a row of the position list. Its column 1 is the
            ' organisation id, and column 1 of that organisation row becomes ORGNAME.
            tempInt = CInt(Val(Me.game.Data.StringListObj(positionList_stringListId).GetData(0, instance1id, 1)))
            checkString = Me.game.Data.StringListObj(orgList_stringListId).GetData(0, tempInt, 1)
            Me.game.Data.StringListObj(tempLogic_stringlistId).SetData(0, "ORGNAME", 1, checkString, True)
        End If

        If eid = 3 Then 'executed in zone
            ' For eid 3, instance1id is a zone id, and column 7 of its region row is the name.
            checkString = Me.game.Data.StringListObj(regionsStringListId).GetData(0, instance1id, 7)
            Me.game.Data.StringListObj(tempLogic_stringlistId).SetData(0, "ZONENAME", 1, checkString, True)
        End If

        If eid = 4 Then
            If instance1id > 0 Then 'execute in character
                lookupString_answer = Me.game.EventRelatedObj.Helper_GetCharacterJobTitle(instance1id, False, False)
                ' CHARNAME is column 4 of the character row.
                lookupString = Me.game.Data.StringListObj(rCharList_stringListId).GetData(0, instance1id, 4)
                lookupString_answer = lookupString
                Me.game.Data.StringListObj(tempLogic_stringlistId).SetData(0, "CHARNAME", 1, lookupString_answer, True)
            End If
        End If

        If eid = 5 Or eid = 6 Then
            ' HISID is stored even when no unit exists; UNITNAME is set only when
            ' GetUnitByHistorical finds a live unit for the historical id.
            Me.game.Data.StringListObj(tempLogic_stringlistId).SetData(0, "HISID", 1, instance1id, True)
            historicalUnitId = Me.game.HandyFunctionsObj.GetHistoricalUnitByID(instance1id)
            unitCounter = Me.game.HandyFunctionsObj.GetUnitByHistorical(historicalUnitId)
            If unitCounter > -1 Then
                lookupString_answer = Me.game.Data.UnitObj(unitCounter).Name
                Me.game.Data.StringListObj(tempLogic_stringlistId).SetData(0, "UNITNAME", 1, lookupString_answer, True)
            End If
        End If

        ' REGIMENAME is the name of the regime whose turn it is, since Data.Turn doubles as that
        ' regime's slot.
        checkString = Me.game.Data.RegimeObj(Me.game.Data.Turn).Name
        Me.game.Data.StringListObj(tempLogic_stringlistId).SetData(0, "REGIMENAME", 1, checkString, True)

        ' Placeholder pass: tempLogic rows hold a key in column 0 and a value in column 1, and
        ' each '<KEY>' in the description is replaced by its value. Replace is case-sensitive, so
        ' '<ZONENAME>' is filled but '<zonename>' is not. The text then goes through
        ' Helper_Lookup.
        For refI = 0 To Me.game.Data.StringListObj(tempLogic_stringlistId).Length
            lookupString = Me.game.Data.StringListObj(tempLogic_stringlistId).Data(refI, 0)
            lookupValue = Me.game.Data.StringListObj(tempLogic_stringlistId).Data(refI, 1)
            If InStr(sDesc, "<" + lookupString + ">") > 0 Then
                sDesc = sDesc.Replace("<" + lookupString + ">", lookupValue)
            End If
        Next

        sDesc = Me.Helper_Lookup(sDesc)

        ' First choice of the speaker. It is made before the execute check so that the talk code
        ' selection and the CHARID variable use the right character. The same rules run again
        ' after the screen is cleared, that time also drawing the intro. An override character
        ' skips this block.
        If overrideCharId < 1 Then
            If eid <= 0 Then
                charId = Me.Helper_GetCharacterId(regId, 8, 0, 0, -1)
            End If

            If eid = 1 Then
                charId = Me.Helper_GetCharacterId(regId, 5, instance1id, 0, -1)
            End If

            ' Positions whose column 1 is 30 are searched for this regime first, then 32. With a
            ' holder, mode 5 maps it to the speaker; otherwise the regime's mode 8 character is
            ' used.
            If eid = 2 Then
                leaderCharId = CInt(Val(Me.game.Data.StringListObj(positionList_stringListId).GetData2(1, 30, 2, regId, 0))) 'get national leader
                If leaderCharId < 1 Then
                    leaderCharId = CInt(Val(Me.game.Data.StringListObj(positionList_stringListId).GetData2(1, 32, 2, regId, 0))) 'get foreignMin
                End If
                If leaderCharId > 0 Then
                    charId = Me.Helper_GetCharacterId(regId, 5, leaderCharId, -1, -1)
                ElseIf charId < 1 Then
                    charId = Me.Helper_GetCharacterId(regId, 8, 0, 0, -1)
                End If
            End If

            If eid = 3 Then
                charId = Me.Helper_GetCharacterId(regId, 10, instance1id, 0, -1)
            End If

            If eid = 4 Then
                charId = instance1id
                ' The story is withdrawn when column 26 of the character row equals the current
                ' regime id.
                tempInt2 = CInt(Val(Me.game.Data.StringListObj(rCharList_stringListId).GetData(0, charId, 26)))
                If tempInt2 = Me.game.Data.RegimeObj(Me.game.Data.Turn).id Then
                    checkDecisionFulfillment = True
                End If

                ' A cooldown entry for the current round withdraws the story when the character's
                ' job (columns 6 and 7) differs from the stored type and specific. Example: stored
                ' job 3 in province 12 this round, and now job 3 in province 15, so it is
                ' withdrawn; entries from earlier rounds are ignored.
                tempInt3 = CInt(Val(Me.game.Data.StringListObj(eventCooldown_stringListId).GetData2(0, charId, 1, "previousJobRound", 2)))
                If tempInt3 = Me.game.Data.Round Then
                    prevJobType = CInt(Val(Me.game.Data.StringListObj(eventCooldown_stringListId).GetData2(0, charId, 1, "previousJobType", 2)))
                    prevJobSpecific = CInt(Val(Me.game.Data.StringListObj(eventCooldown_stringListId).GetData2(0, charId, 1, "previousJobSpecific", 2)))
                    jobType = CInt(Val(Me.game.Data.StringListObj(rCharList_stringListId).GetData(0, charId, 6)))
                    job_province = CInt(Val(Me.game.Data.StringListObj(rCharList_stringListId).GetData(0, charId, 7)))
                    If Not (jobType = prevJobType And job_province = prevJobSpecific) Then
                        checkDecisionFulfillment = True
                    End If
                End If
            End If

            If eid = 5 Then
                ' For eid 5 the speaker is the unit's first commander, with the regime's mode 8
                ' character as fallback; a historical id with no live unit withdraws the story.
                historicalUnitId = Me.game.HandyFunctionsObj.GetHistoricalUnitByID(instance1id)
                unitCounter = Me.game.HandyFunctionsObj.GetUnitByHistorical(historicalUnitId)
                charId = -1
                If unitCounter > -1 Then
                    charId = Me.Helper_GetFirstCommander(instance1id)
                    If charId = -1 Then
                        charId = Me.Helper_GetCharacterId(regId, 8, 0, 0, -1)
                    End If
                    subTextOffset = Me.Helper_TextIntro(sDesc, 5, instance1id, smallScreen)
                Else
                    checkDecisionFulfillment = True
                End If
            End If
        End If

        'Force into specific trade
        If eid = 7 Then
            Me.game.Data.StringListObj(tempLogic_stringlistId).SetData(0, "TRADEID", 1, instance1id, True)
            If instance1id > 0 Then
                ' For a positive trade id, column 2 of the trade row whose column 1 is 'leader'
                ' supplies the override character. It is kept only when the character list has it,
                ' and it replaces any override taken from the extra choice code.
                overrideCharId = CInt(Val(Me.game.Data.StringListObj(tradeList_stringlistId).GetData2(0, instance1id, 1, "leader", 2)))
                'check if character id exists
                If Me.game.Data.StringListObj(rCharList_stringListId).FindRow(0, overrideCharId) = -1 Then
                    overrideCharId = -1
                End If
            End If
        End If

        'override
        If overrideCharId > 0 Then
            ' An override character wins over the speaker chosen by kind.
            charId = overrideCharId
        End If

        ' Any kind that found no character falls back to the regime's mode 8 character.
        If charId < 1 Then
            charId = Me.Helper_GetCharacterId(regId, 8, 0, 0, -1)
        End If

        If eid = 1 Then
            ' ORGID and ZONEID keep the raw instance id for eid 1 and eid 3, so logic strings
            ' evaluated later can read them.
            Me.game.Data.StringListObj(tempLogic_stringlistId).SetData(0, "ORGID", 1, instance1id, True)
        End If

        If eid = 3 Then
            Me.game.Data.StringListObj(tempLogic_stringlistId).SetData(0, "ZONEID", 1, instance1id, True)
        End If
        ' REGIMEID and REGID hold the same id so both keys resolve. CHARID records the speaker
        ' chosen so far, and ROUND the current round, for the conditions evaluated below.
        Me.game.Data.StringListObj(tempLogic_stringlistId).SetData(0, "REGIMEID", 1, regId, True)
        Me.game.Data.StringListObj(tempLogic_stringlistId).SetData(0, "REGID", 1, regId, True)
        Me.game.Data.StringListObj(tempLogic_stringlistId).SetData(0, "ROUND", 1, Me.game.Data.Round, True)
        Me.game.Data.StringListObj(tempLogic_stringlistId).SetData(0, "CHARID", 1, charId, True)

        If charId > 0 Then
            lookupString_answer = Me.game.EventRelatedObj.Helper_GetCharacterJobTitle(charId, True, False)
            lookupString = Me.game.Data.StringListObj(rCharList_stringListId).GetData(0, charId, 4)
            lookupString_answer = lookupString
            Me.game.Data.StringListObj(tempLogic_stringlistId).SetData(0, "CHARNAME", 1, lookupString_answer, True)
            ' Rewriting instance1id here makes the later intro text and the hidden INSTANCEID
            ' refer to the chosen character.
            If instance1id < 1 And eid = 4 Then 'IF DECISION IS BASED ON CHARACTER EXCECUTE IT AS SUCH
                instance1id = charId
            End If
        End If

        ' executeCheck gathers candidate intro sentences with Id as the text, Weight as the group
        ' number and Data1 as the talk code. creatureOffset later maps a choice id to the height
        ' of its roll line.
        executeCheck = New SimpleStringList
        creatureOffset = New SimpleList

        'Execute check for involved people
        For refI = 0 To Me.game.Data.StringListObj(execCheckList_stringListId).Length
            ' Execute-check rows for this story: column 2 is a condition, column 5 logic run when
            ' it passes, column 1 the group, column 3 the talk code and column 4 the sentence. A
            ' condition of one character or less counts as passed, and a result below 1 fails it.
            stringID = CInt(Val(Me.game.Data.StringListObj(execCheckList_stringListId).Data(refI, 0)))
            If stringID = storyId Then
                talkString = Me.game.Data.StringListObj(execCheckList_stringListId).Data(refI, 2)
                customLogic = Me.game.Data.StringListObj(execCheckList_stringListId).Data(refI, 5)

                valueFound = True

                If talkString.Length > 1 Then
                    tempInt = Me.CheckLogicStringStart(Me.game.Data.StringListObj(sourceLogic_stringlistId).ID, Me.game.Data.StringListObj(tempLogic_stringlistId).ID, talkString, 0, Nothing)
                    If tempInt < 1 Then
                        valueFound = False
                    End If
                End If

                If valueFound Then
                    rowValue = CInt(Val(Me.game.Data.StringListObj(execCheckList_stringListId).Data(refI, 1)))
                    request_id = CInt(Val(Me.game.Data.StringListObj(execCheckList_stringListId).Data(refI, 3)))
                    extraText = Me.game.Data.StringListObj(execCheckList_stringListId).Data(refI, 4)

                    If customLogic.Length > 0 Then
                        ' ExecSetLogic can write to tempLogic, so its changes are seen by the
                        ' conditions of later rows and by the steps after this loop.
                        ExecSetLogic(Me.game.Data.StringListObj(sourceLogic_stringlistId).ID, Me.game.Data.StringListObj(tempLogic_stringlistId).ID, customLogic, 0, "")
                    End If

                    ' A sentence is offered only when it has text and a positive group and code. A
                    ' sentence mentioning <TRADEID>, compared in lower case, withdraws the story
                    ' when the current TRADEID is not positive.
                    If extraText.Length > 0 And request_id > 0 And rowValue > 0 Then
                        executeCheck.Add(extraText, rowValue, request_id, 0, 0, 0, 0, True, False)
                        'special code to update decision command in case other characters are used.
                        If InStr(extraText.ToLower(), "<TRADEID>".ToLower()) > 0 Then
                            tempInt2 = CInt(Val(Me.game.Data.StringListObj(tempLogic_stringlistId).GetData(0, "TRADEID", 1)))
                            If tempInt2 < 1 Then
                                checkDecisionFulfillment = True
                            End If
                        End If
                    End If
                End If
            End If
        Next

        ' Builds the intro sentence by groups: the entries of one group are collected, one is
        ' chosen by talk code, and the chosen sentences are joined with spaces. Example: entries
        ' (group 1, code 3, 'A'), (group 1, code 5, 'B') and (group 2, code 3, 'C'); if the helper
        ' returns 5 for the first group and 3 for the second, talkString becomes 'B C'.
        rowcount = -1
        talkString = ""
        If executeCheck.Counter > -1 Then
            ' The loop below takes entries from the head of the list and expects the entries of
            ' one group to be adjacent after this sort.
            executeCheck.SortHighSpeed()
            OptionalDecisionVar = New SimpleStringList
            While executeCheck.Counter > -1
                valueFound = False
                ' The head joins the open group when no group is open (rowcount -1) or when its
                ' group number matches. In OptionalDecisionVar the sentence is the Id and the talk
                ' code becomes the weight.
                If rowcount = -1 Or rowcount = executeCheck.Weight(0) Then
                    OptionalDecisionVar.Add(executeCheck.Id(0), executeCheck.Data1(0), 0, 0, 0, 0, 0, True, False)
                    rowcount = executeCheck.Weight(0)
                    executeCheck.RemoveNr(0)
                    valueFound = True
                End If
                ' A group closes when the list is empty or the head belongs to another group. In
                ' the second case the head stays in executeCheck and, with rowcount reset to -1,
                ' opens the next group on the following iteration.
                If (executeCheck.Counter = -1 Or Not valueFound) And OptionalDecisionVar.Counter > -1 Then
                    ' Helper_GetCharacterTalkCode picks one of the group's codes for the speaker;
                    ' FindWeight locates the entry with that code, and its sentence is appended. A
                    ' result of -1 adds nothing for that group.
                    tempInt = Me.Helper_GetCharacterTalkCode(OptionalDecisionVar, charId)
                    rowcount = -1
                    If tempInt > -1 Then
                        tempInt2 = OptionalDecisionVar.FindWeight(tempInt)
                        If talkString.Length > 0 Then
                            talkString += " "
                        End If
                        talkString += OptionalDecisionVar.Id(tempInt2)
                    End If
                    OptionalDecisionVar = New SimpleStringList
                End If
            End While
        End If

        'Check if target char is discovered by character.
        tempInt2 = CInt(Val(Me.game.Data.StringListObj(tempLogic_stringlistId).GetData(0, "TARGETCHARID", 1)))
        ' targetcharid is kept for the roll scan, which can credit a skill roll to this character.
        ' TARGETCHARNAME gets job title plus name for the intro texts, while targetCharName keeps
        ' the name alone for cost labels.
        targetcharid = tempInt2
        targetCharName = ""
        If tempInt2 > 0 Then
            lookupString_answer = Me.game.EventRelatedObj.Helper_GetCharacterJobTitle(tempInt2, False, False)
            lookupString = Me.game.Data.StringListObj(rCharList_stringListId).GetData(0, tempInt2, 4)
            lookupString_answer = lookupString_answer + " " + lookupString
            targetCharName = lookupString
            Me.game.Data.StringListObj(tempLogic_stringlistId).SetData(0, "TARGETCHARNAME", 1, lookupString_answer, True)
        End If

        ' IO_AddClear empties the drawn items. From here on Helper_TextIntro draws the intro, and
        ' its return value becomes the y where the talk text starts.
        Me.IO_AddClear()
        ' Second speaker selection, with the same rules as the first but now paired with the intro
        ' for each kind. eid 7 uses intro kind 7, and eid 4 draws its intro only while the story
        ' is still available.
        If overrideCharId < 1 Then
            If eid <= 0 Then
                subTextOffset = Me.Helper_TextIntro(sDesc, 0, -1, smallScreen)
                charId = Me.Helper_GetCharacterId(regId, 8, 0, 0, -1)
            End If

            If eid = 1 Then
                subTextOffset = Me.Helper_TextIntro(sDesc, 1, instance1id, smallScreen)
                charId = Me.Helper_GetCharacterId(regId, 5, instance1id, 0, -1)
            End If

            If eid = 2 Then
                charId = -1
                leaderCharId = CInt(Val(Me.game.Data.StringListObj(positionList_stringListId).GetData2(1, 30, 2, regId, 0))) 'get national leader
                If leaderCharId < 1 Then
                    leaderCharId = CInt(Val(Me.game.Data.StringListObj(positionList_stringListId).GetData2(1, 32, 2, regId, 0))) 'get foreignMin
                End If
                If leaderCharId > 0 Then
                    charId = Me.Helper_GetCharacterId(regId, 5, leaderCharId, -1, -1)
                    subTextOffset = Me.Helper_TextIntro(sDesc, 1, leaderCharId, smallScreen)
                ElseIf charId < 1 Then
                    subTextOffset = Me.Helper_TextIntro(sDesc, 0, -1, smallScreen)
                    charId = Me.Helper_GetCharacterId(regId, 8, 0, 0, -1)
                End If
            End If

            If eid = 3 Then
                subTextOffset = Me.Helper_TextIntro(sDesc, 3, instance1id, smallScreen)
                charId = Me.Helper_GetCharacterId(regId, 10, instance1id, 0, -1)
            End If

            'Forced into a trade! must talk about it...
            If eid = 7 Then
                subTextOffset = Me.Helper_TextIntro(sDesc, 7, instance1id, smallScreen)
                charId = Me.Helper_GetCharacterId(regId, 5, instance1id, 0, -1)
            End If

            If eid = 4 And checkDecisionFulfillment = False Then
                subTextOffset = Me.Helper_TextIntro(sDesc, 4, instance1id, smallScreen)
                charId = instance1id
            End If

            If eid = 5 Then
                historicalUnitId = Me.game.HandyFunctionsObj.GetHistoricalUnitByID(instance1id)
                unitCounter = Me.game.HandyFunctionsObj.GetUnitByHistorical(historicalUnitId)
                charId = -1
                If unitCounter > -1 Then
                    charId = Me.Helper_GetFirstCommander(instance1id)
                    If charId = -1 Then
                        charId = Me.Helper_GetCharacterId(regId, 8, 0, 0, -1)
                    End If
                    subTextOffset = Me.Helper_TextIntro(sDesc, 5, instance1id, smallScreen)
                Else
                    checkDecisionFulfillment = True
                End If
            End If
        End If

        'OVERRIDE CHARID IF NEEDED
        If overrideCharId > 0 Then
            ' An override character replaces the speaker. Its intro uses kind 14 for trade stories
            ' and kind 4 otherwise, and the closing text later uses kind 4.
            If eid = 7 Then
                subTextOffset = Me.Helper_TextIntro(sDesc, 14, overrideCharId, smallScreen)
            Else
                subTextOffset = Me.Helper_TextIntro(sDesc, 4, overrideCharId, smallScreen)
            End If
            charId = overrideCharId
        End If

        If charId < 1 Then
            charId = Me.Helper_GetCharacterId(regId, 8, 0, 0, -1)
        End If
        ' baseCharId keeps the speaker because charId is reused as a loop variable in the relation
        ' code; each choice pass restores charId from it.
        baseCharId = charId

        ' These hidden values are stored with the drawn screen; INSTANCEID holds instance1id as
        ' possibly rewritten above.
        Me.IO_AddHidden("STORYID", storyId)
        Me.IO_AddHidden("CHARID", charId)
        Me.IO_AddHidden("INSTANCEID", instance1id)
        Me.IO_AddHidden("INSTANCE2ID", instance2id)

        If eid <> 3 Then
            ' Stories of other kinds still get ZONENAME when tempLogic holds a positive ZONEID.
            zone_id = CInt(Val(Me.game.Data.StringListObj(tempLogic_stringlistId).GetData(0, "ZONEID", 1)))
            If zone_id > 0 Then
                checkString = Me.game.Data.StringListObj(regionsStringListId).GetData(0, zone_id, 7)
                Me.game.Data.StringListObj(tempLogic_stringlistId).SetData(0, "ZONENAME", 1, checkString, True)
            End If
        End If

        ' Second placeholder pass, over the joined intro sentence and the zone name text.
        For refI = 0 To Me.game.Data.StringListObj(tempLogic_stringlistId).Length
            lookupString = Me.game.Data.StringListObj(tempLogic_stringlistId).Data(refI, 0)
            lookupValue = Me.game.Data.StringListObj(tempLogic_stringlistId).Data(refI, 1)
            If InStr(talkString, "<" + lookupString + ">") > 0 Then
                talkString = talkString.Replace("<" + lookupString + ">", lookupValue)
            End If
            If InStr(checkString, "<" + lookupString + ">") > 0 Then
                checkString = checkString.Replace("<" + lookupString + ">", lookupValue)
            End If
        Next

        talkString = Me.Helper_Lookup(talkString)
        talkString = Me.Helper_Lookup(talkString) 'this just to incase we have a nested lookup <targetcharname> etc...

        For refI = 0 To Me.game.Data.StringListObj(tempLogic_stringlistId).Length
            lookupString = Me.game.Data.StringListObj(tempLogic_stringlistId).Data(refI, 0)
            lookupValue = Me.game.Data.StringListObj(tempLogic_stringlistId).Data(refI, 1)
            ' Same case-sensitive replacement for the custom text before it goes through
            ' Helper_Lookup.
            If InStr(customCode, "<" + lookupString + ">") > 0 Then
                customCode = customCode.Replace("<" + lookupString + ">", lookupValue)
            End If
        Next

        customCode = Me.Helper_Lookup(customCode)

        ' Every step that can withdraw the story has run by this point, so a withdrawn story shows
        ' only this line under the intro and gets no choice buttons; the hidden values above are
        ' already added.
        If checkDecisionFulfillment Then
            'exit story execution... dependency invalid
            checkString = "This decision is no longer available."
            ' The message is placed 50 pixels below the current offset at width 500.
            subTextOffset += IO_AddTextAndReturnHeight(checkString, 0, subTextOffset + 50, 500, IO_ColNr.Black, IO_FontNr.Regular)
            Exit Sub
        End If

        ' Layout: a 10 pixel gap, the stamp and the regime symbol drawn at negative coordinates
        ' with alpha 78, then the intro sentences and the bold custom text at width 550, each
        ' advancing subTextOffset by the height the call returns.
        subTextOffset += 10
        checkString = talkString

        Me.IO_AddTemporaryPic(-140, -100, 240, 240, "shadow/interface/stamp1.png", Color.FromArgb(78, 0, 0, 0), 15)
        Me.IO_AddTemporaryPic(-100, -60, 160, 160, Me.game.Data.RegimeObj(Me.game.Data.Turn).SymbolSpriteName, Color.FromArgb(78, 0, 0, 0), 15)

        subTextOffset += IO_AddTextAndReturnHeight(checkString, 0, subTextOffset, 550, IO_ColNr.Black, IO_FontNr.Regular)
        subTextOffset += 15
        subTextOffset += IO_AddTextAndReturnHeight(customCode, 0, subTextOffset, 550, IO_ColNr.Black, IO_FontNr.RegularBold)
        subTextOffset += 25

        ' Column 15 of the story row and GetDataCount on the choice list for storyId pick the
        ' mode. When both are 0 only a closing text follows, and the method returns after drawing
        ' it if it is not empty. Example: an empty column 15 and no counted rows give 0 and 0.
        tempInt = CInt(Val(Me.game.Data.StringListObj(storyList_stringListId).GetData(0, storyId, 15)))
        tempInt2 = CInt(Val(Me.game.Data.StringListObj(storyRolls_stringListId).GetDataCount(0, storyId)))
        If tempInt = 0 And tempInt2 = 0 Then
            'If decision does not have a logiccode and no choices simply present...
            If eid = 0 Then
                ' Closing text kinds: 0 for eid 0, 1 with the position for eid 1 or with the
                ' leader for eid 2, 3 with the zone for eid 3.
                checkString = Me.Helper_TextExtro(0, -1)
            End If
            If eid = 2 Then
                leaderCharId = CInt(Val(Me.game.Data.StringListObj(positionList_stringListId).GetData2(1, 30, 2, regId, 0))) 'get national leader
                If leaderCharId < 1 Then
                    leaderCharId = CInt(Val(Me.game.Data.StringListObj(positionList_stringListId).GetData2(1, 32, 2, regId, 0))) 'get foreignMin
                End If
                If leaderCharId > 0 Then
                    checkString = Me.Helper_TextExtro(1, leaderCharId)
                ElseIf charId < 1 Then
                    checkString = Me.Helper_TextExtro(0, -1)
                End If
            End If
            If eid = 1 Then
                checkString = Me.Helper_TextExtro(1, instance1id)
            End If
            If eid = 3 Then
                checkString = Me.Helper_TextExtro(3, instance1id)
            End If
            If checkString.Length > 0 Then
                Me.IO_AddText(checkString, 0, subTextOffset, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                Exit Sub
            End If
        Else
            ' decType follows eid: National for 0 and 2, Zone for 3, Unit for 5, and for 1 Council
            ' or Department according to column 2 of the organisation row (1 or 2). Other kinds
            ' leave decType at its initial value.
            If eid = 0 Then
                decType = DecisionType.National
            End If
            If eid = 2 Then
                decType = DecisionType.National
            End If
            If eid = 3 Then
                decType = DecisionType.Zone
            End If
            If eid = 1 Then
                tempInt = CInt(Val(Me.game.Data.StringListObj(positionList_stringListId).GetData(0, instance1id, 1)))
                tempInt2 = CInt(Val(Me.game.Data.StringListObj(orgList_stringListId).GetData(0, tempInt, 2)))
                If tempInt2 = 1 Then
                    decType = DecisionType.Council
                End If
                If tempInt2 = 2 Then
                    decType = DecisionType.Department
                End If
            End If
            If eid = 5 Then
                decType = DecisionType.Unit
            End If

            ' participants holds the involved characters. The code below uses Id as the character
            ' id, Weight as priority, Data1 as an organisation id, Data3 for the marker 21, and
            ' Data4 and Data5 for the best weight and choice picked in the first pass.
            participants = Me.Helper_GetInvolvedChars(decType, instance1id, True)
            characterDecision = New SimpleStringList
            decisionRelationshipResults = New SimpleList
            criticalDecisions = New SimpleStringList
            canTakeDecision = True
            ' These event numbers are passed with the choice buttons and with the portraits of
            ' own-regime characters.
            extraChoiceInfoCounter = CheckGetEventByLib("SE_Present", 517, 0, 0)
            decision_counter = 0
            logicCounter5 = CheckGetEventByLib("SE_Present", 531, 0, 0)

            ' Arrays indexed by choice id are sized from the highest value in column 0 of the
            ' choice list; ids up to 57 give 58 slots, and -1 from an empty list is clamped to 0.
            testCounter = Me.game.Data.StringListObj(storyRolls_stringListId).GetHighestValue(0, False)
            If testCounter < 0 Then
                testCounter = 0
            End If

            ReDim buttonPress_y(testCounter)
            ReDim choiceCanBeTaken(testCounter)
            choiceIds = New SimpleList
            charNameId = -1

            If eid = 2 Then
                ' For eid 2 with a character found for the target regime, charNameId is the first
                ' advice row with column 4 equal to 2 whose choice belongs to this story; a
                ' positive value reserves portrait space under each choice.
                leaderCharId2 = Me.Helper_GetCharacterId(instance1id, 11, instance1id, 0, -1)
                If leaderCharId2 > -1 Then
                    For refI = 0 To Me.game.Data.StringListObj(rInfo_stringListId).Length
                        stringID = CInt(Val(Me.game.Data.StringListObj(rInfo_stringListId).Data(refI, 0)))
                        checkValue = CInt(Val(Me.game.Data.StringListObj(rInfo_stringListId).Data(refI, 4)))
                        If checkValue = 2 Then
                            tempInt = CInt(Val(Me.game.Data.StringListObj(storyRolls_stringListId).GetData(0, stringID, 1)))
                            If tempInt = storyId Then
                                charNameId = stringID
                                Exit For
                            End If
                        End If
                    Next
                End If
            End If

            subsets = New SimpleList
            showInitialRoll = False

            'Initialize setup for each decision option
            ReDim decSub_value(Me.game.Data.StringListObj(storyRolls_stringListId).GetHighestValue(0, False) + 1)
            ' decSub_value holds the extra PP each choice costs because of job-21 objections. It
            ' is filled at the end of the first pass, so cost checks in the first pass see 0 and
            ' the second pass sees the final sums. eligibleChoiceCount counts the choices whose
            ' condition passes.
            eligibleChoiceCount = 0

            ' Counting pass, with the same condition test that the two main passes use.
            For refI = 0 To Me.game.Data.StringListObj(storyRolls_stringListId).Length
                rowValue = CInt(Val(Me.game.Data.StringListObj(storyRolls_stringListId).Data(refI, 1)))

                If Me.game.Data.StringListObj(storyRolls_stringListId).Width >= 5 Then
                    choiceFlag = CInt(Val(Me.game.Data.StringListObj(storyRolls_stringListId).Data(refI, 5)))
                Else
                    choiceFlag = 0
                End If

                If rowValue = storyId Then
                    stringID = CInt(Val(Me.game.Data.StringListObj(storyRolls_stringListId).Data(refI, 0)))
                    talkString = Me.game.Data.StringListObj(storyRolls_stringListId).Data(refI, 2)
                    valueFound = True

                    If talkString.Length > 1 Then
                        tempInt = Me.CheckLogicStringStart(Me.game.Data.StringListObj(sourceLogic_stringlistId).ID, Me.game.Data.StringListObj(tempLogic_stringlistId).ID, talkString, 0, Nothing)
                        If tempInt < 1 Then
                            valueFound = False
                        End If
                    End If

                    If valueFound Then
                        eligibleChoiceCount += 1
                    End If
                End If
            Next

            If targetCharName.Length > 1 Then
                ' Before the choice passes, TARGETCHARNAME is set to the bare name, replacing the
                ' title form used for the intro.
                Me.game.Data.StringListObj(tempLogic_stringlistId).SetData(0, "TARGETCHARNAME", 1, targetCharName, True)
            End If

            'first pass collects the relation changes, second pass draws the choices
            For decSub_free = 1 To 2
                ' Per-pass state: decision_counter labels buttons, decisionRelationshipResults
                ' gets rows with Id as the choice id, Weight as the relation change and Data1 as
                ' the character id, and choiceIds lists the choice rows of this story, including
                ' those whose condition fails.
                decision_counter = 0
                canTakeDecision = True
                ' charId is restored because the first pass overwrote it while scanning relation
                ' rows.
                charId = baseCharId
                decisionRelationshipResults = New SimpleList
                choiceIds = New SimpleList

                For refI = 0 To Me.game.Data.StringListObj(storyRolls_stringListId).Length
                    rowValue = CInt(Val(Me.game.Data.StringListObj(storyRolls_stringListId).Data(refI, 1)))

                    If Me.game.Data.StringListObj(storyRolls_stringListId).Width >= 5 Then
                        choiceFlag = CInt(Val(Me.game.Data.StringListObj(storyRolls_stringListId).Data(refI, 5)))
                    Else
                        choiceFlag = 0
                    End If

                    If rowValue = storyId Then
                        canTakeDecision = True
                        stringID = CInt(Val(Me.game.Data.StringListObj(storyRolls_stringListId).Data(refI, 0)))
                        choiceIds.Add(stringID, 1, 0, 0, 0, 0, 0, True, False)
                        talkString = Me.game.Data.StringListObj(storyRolls_stringListId).Data(refI, 2)
                        valueFound = True

                        ' A choice whose condition gives below 1 gets no button, costs or relation
                        ' rows; a condition of one character or less passes.
                        If talkString.Length > 1 Then
                            tempInt = Me.CheckLogicStringStart(Me.game.Data.StringListObj(sourceLogic_stringlistId).ID, Me.game.Data.StringListObj(tempLogic_stringlistId).ID, talkString, 0, Nothing)
                            If tempInt < 1 Then
                                valueFound = False
                            End If
                        End If

                        If valueFound Then
                            decisionString = Me.game.Data.StringListObj(storyRolls_stringListId).Data(refI, 3)

                            'Check pp cost
                            choicePriceString = ""
                            ppCostFullfilled = False
                            posePpCost = 0
                            headerText = ""
                            ' Cost rows for the choice come from the talk list: column 2 is the
                            ' resource name and column 3 the amount, either a number or a logic
                            ' string.
                            For relCounter = 0 To Me.game.Data.StringListObj(talk_stringListId).Length
                                If CInt(Val(Me.game.Data.StringListObj(talk_stringListId).Data(relCounter, 0))) = stringID Then
                                    subtype = Me.game.Data.StringListObj(talk_stringListId).Data(relCounter, 2)
                                    subTextAnswer = Me.game.Data.StringListObj(talk_stringListId).Data(relCounter, 3)

                                    ' The amount counts as a number only when it survives the
                                    ' round trip: '25' gives 25, while ' 25' or 'x+3' fails the
                                    ' comparison and is evaluated as logic instead.
                                    subTextAnswerWeight = CInt(Val(subTextAnswer))
                                    If subTextAnswerWeight.ToString() <> subTextAnswer Then
                                        subTextAnswerWeight = Me.CheckLogicStringStart(Me.game.Data.StringListObj(sourceLogic_stringlistId).ID, Me.game.Data.StringListObj(tempLogic_stringlistId).ID, subTextAnswer, 0, Nothing)
                                        ' Amounts computed from a logic string containing
                                        ' '(266,1,' also set a support header: above 499 gives
                                        ' extremely low, above 199 very low, above 79 low, and 79
                                        ' or less none. The wording comes from the last of the
                                        ' three support rows found. Example: an amount of 250
                                        ' gives '(very low ... support)'.
                                        If InStr(subTextAnswer, "(266,1,") > 0 Then
                                            localText = "political body"
                                            If storyEffectsRelationsARG1 Then
                                                localText = "parliamentary"
                                            End If
                                            If storyEffectsRelationsARG2 Then
                                                localText = "senate"
                                            End If
                                            If storyEffectsRelationsARG3 Then
                                                localText = "politburo"
                                            End If
                                            If subTextAnswerWeight > 499 Then
                                                headerText = "(extremely low " + localText + " support)"
                                            ElseIf subTextAnswerWeight > 199 Then
                                                headerText = "(very low " + localText + " support)"
                                            ElseIf subTextAnswerWeight > 79 Then
                                                headerText = "(low " + localText + " support)"
                                            End If
                                        End If
                                    End If

                                    ' For PP rows the amount is raised to at least 1. The choice
                                    ' becomes unavailable when ResPts is below that amount or,
                                    ' with politics, below the amount plus decSub_value for the
                                    ' choice. Other named resources are compared with the regime's
                                    ' stock in the cost list. Example: ResPts 5, amount 3 and
                                    ' extra 3 give 5 < 6, so the choice cannot be taken in the
                                    ' second pass.
                                    If subtype = "PP" Then 'PP cost
                                        ppCostFullfilled = True
                                        If subTextAnswerWeight < 1 Then
                                            subTextAnswerWeight = 1
                                        End If
                                        If Me.game.Data.RegimeObj(Me.game.Data.Turn).ResPts < subTextAnswerWeight Then
                                            'not enought ressources
                                            canTakeDecision = False
                                        End If
                                        If boolHasPolitics Then
                                            If Me.game.Data.RegimeObj(Me.game.Data.Turn).ResPts < decSub_value(stringID) + subTextAnswerWeight Then
                                                'not enought ressources
                                                canTakeDecision = False
                                            End If
                                        End If
                                    ElseIf subtype.Length > 0 AndAlso CInt(Val(Me.game.Data.StringListObj(ppCost_stringListId).GetData2(0, regId, 1, subtype, 2))) < subTextAnswerWeight Then
                                        'not enought ressources
                                        canTakeDecision = False
                                    End If
                                    ' With politics the PP amount goes to posePpCost and is
                                    ' printed later as a prefix; other amounts are appended as
                                    ' 'amount name'. Example: without politics, a PP row of 3 and
                                    ' a row X of 10 give '3 PP, 10 X'.
                                    If subtype.Length > 0 Then
                                        If subtype = "PP" And boolHasPolitics Then
                                            posePpCost = subTextAnswerWeight
                                        Else
                                            If choicePriceString.Length > 1 Then
                                                choicePriceString += ", "
                                            End If
                                            choicePriceString = choicePriceString + subTextAnswerWeight.ToString() + " " + subtype
                                        End If
                                    End If
                                End If
                            Next

                            ' A choice without a PP row still costs 1 PP. With politics posePpCost
                            ' becomes 1 and ResPts must cover 1 plus decSub_value; without
                            ' politics '1 PP' is appended and ResPts must be at least 1.
                            If ppCostFullfilled = False Then
                                If boolHasPolitics Then
                                    If decSub_value(stringID) > 0 Then
                                        posePpCost = 1
                                        If Me.game.Data.RegimeObj(Me.game.Data.Turn).ResPts < decSub_value(stringID) + 1 Then
                                            'not enought ressources
                                            canTakeDecision = False
                                        End If
                                    Else
                                        posePpCost = 1
                                        If Me.game.Data.RegimeObj(Me.game.Data.Turn).ResPts < 1 Then
                                            'not enought ressources
                                            canTakeDecision = False
                                        End If
                                    End If
                                Else
                                    If choicePriceString.Length > 1 Then
                                        choicePriceString += ", "
                                    End If
                                    If Me.game.Data.RegimeObj(Me.game.Data.Turn).ResPts < 1 Then
                                        'not enought ressources
                                        canTakeDecision = False
                                    End If
                                    choicePriceString += 1.ToString() + " PP"
                                End If
                            End If

                            'Reset vars for diffcheck.
                            diffAverage = 0
                            ' These collect the difficulty, the roll bonus with its explanation
                            ' and the effect hints for the current choice, so they are reset
                            ' before its rows are scanned.
                            dynamicRollFollowBonus = 0
                            dynamicRollFollowRelationShip = 0
                            protectedRollInfoString = ""
                            decision_standingCost = 0
                            probDiffText = ""
                            textString2 = ""
                            targetCharactersList = New SimpleList

                            Me.game.Data.StringListObj(tempLogic_stringlistId).SetData(0, "DIFF", 1, 0, False)

                            ' setLogic rows of this choice: column 2 is an optional condition and
                            ' column 3 the code line, scanned for difficulty, skill checks,
                            ' effects and roll bonuses.
                            For lineCounter = 0 To Me.game.Data.StringListObj(setLogic_stringListId).Length
                                tempInt4 = CInt(Val(Me.game.Data.StringListObj(setLogic_stringListId).Data(lineCounter, 0)))
                                If tempInt4 = stringID Then
                                    followInlineCode = Me.game.Data.StringListObj(setLogic_stringListId).Data(lineCounter, 2)
                                    line = Me.game.Data.StringListObj(setLogic_stringListId).Data(lineCounter, 3)
                                    If line.Length > 1 Then
                                        If InStr(line, "DIFF=") > 0 Then
                                            ' Each DIFF line gets a new generator seeded only by
                                            ' the round, so within a round every choice samples
                                            ' the same sequence and the shown average stays stable
                                            ' across redraws.
                                            rand = New System.Random(Me.game.Data.Round * 100)
                                            tempInt = 1
                                            If followInlineCode.Length > 1 Then
                                                tempInt = Me.game.EventRelatedObj.CheckLogicStringStart(Me.game.Data.StringListObj(sourceLogic_stringlistId).ID, Me.game.Data.StringListObj(tempLogic_stringlistId).ID, followInlineCode, 0, rand)
                                            End If
                                            If tempInt > 0 Then
                                                ' Lines with 'dth' are sampled. With 'KEY.', 5 runs
                                                ' are summed and multiplied by 20; otherwise 100
                                                ' runs are summed. Both give the average times 100.
                                                ' Example: 5 runs of 40, 50, 60, 45 and 55 sum to
                                                ' 250, times 20 is 5000, an average of 50.
                                                If InStr(line, "dth") > 0 Then
                                                    decision_standingCost = 0
                                                    If InStr(line, "KEY.") > 0 Then
                                                        probDiffText = "Complex calculation"
                                                        For diffRollCounter = 1 To 5
                                                            Me.game.EventRelatedObj.ExecSetLogicWithReturnList(Me.game.Data.StringListObj(sourceLogic_stringlistId).ID, Me.game.Data.StringListObj(tempLogic_stringlistId).ID, line, rand)
                                                            decision_standingCost += CInt(Val(Me.game.Data.StringListObj(tempLogic_stringlistId).GetData(0, "DIFF", 1)))
                                                        Next
                                                        decision_standingCost *= 20
                                                    Else
                                                        For diffRollCounter = 1 To 100
                                                            Me.game.EventRelatedObj.ExecSetLogicWithReturnList(Me.game.Data.StringListObj(sourceLogic_stringlistId).ID, Me.game.Data.StringListObj(tempLogic_stringlistId).ID, line, rand)
                                                            decision_standingCost += CInt(Val(Me.game.Data.StringListObj(tempLogic_stringlistId).GetData(0, "DIFF", 1)))
                                                        Next
                                                        ' The dice text comes from the line itself:
                                                        ' 'DIFF=dth(2,6);' loses 'DIFF=', 'dth(', ')' and
                                                        ' ';', and its comma becomes 'd', leaving '2d6'.
                                                        probDiffText = line
                                                        probDiffText = probDiffText.Replace("DIFF=", "")
                                                        probDiffText = probDiffText.Replace("dth(", "")
                                                        probDiffText = probDiffText.Replace(")", "")
                                                        probDiffText = probDiffText.Replace(",", "d")
                                                        probDiffText = probDiffText.Replace(";", "")
                                                        probDiffText = Trim(probDiffText)
                                                    End If
                                                Else
                                                    ' Without 'dth' the line runs once, and its DIFF
                                                    ' value is multiplied by 100 to match the sampled
                                                    ' form.
                                                    Me.game.EventRelatedObj.ExecSetLogicWithReturnList(Me.game.Data.StringListObj(sourceLogic_stringlistId).ID, Me.game.Data.StringListObj(tempLogic_stringlistId).ID, line, rand)
                                                    decision_standingCost = CInt(Val(Me.game.Data.StringListObj(tempLogic_stringlistId).GetData(0, "DIFF", 1))) * 100
                                                End If
                                            End If
                                        End If
                                        ' Lower case without spaces lets the patterns below match
                                        ' however the line was typed.
                                        compactLine = line.ToLower()
                                        compactLine = compactLine.Replace(" ", "")

                                        ' The text between the comma after 'charid' and the next
                                        ' ')' is a skill id. Example: 'che(249,1,charid,12)' gives
                                        ' '12', which is added to targetCharactersList with no
                                        ' target character (Data5 0).
                                        If InStr(compactLine, "che(249,1,charid") > 0 Then
                                            tempInt = InStr(compactLine, "che(249,1,charid")
                                            tempInt = InStr(tempInt, compactLine, "charid")
                                            tempInt = InStr(tempInt, compactLine, ",")
                                            tempInt2 = InStr(tempInt, compactLine, ")")
                                            tempString = Mid(compactLine, tempInt + 1, tempInt2 - tempInt - 1)
                                            targetCharactersList.AddWeight(CInt(Val(tempString)), 1, 1, 0, 0, 0, 0, True, False, False)
                                        End If

                                        ' The same pattern on targetcharid records the skill with
                                        ' Data5 set to targetcharid, so the roll text names that
                                        ' character and uses its skill total.
                                        If InStr(compactLine, "che(249,1,targetcharid") > 0 And targetcharid > 0 Then
                                            tempInt = InStr(compactLine, "che(249,1,targetcharid")
                                            tempInt = InStr(tempInt, compactLine, "targetcharid")
                                            tempInt = InStr(tempInt, compactLine, ",")
                                            tempInt2 = InStr(tempInt, compactLine, ")")
                                            tempString = Mid(compactLine, tempInt + 1, tempInt2 - tempInt - 1)
                                            targetCharactersList.AddWeight(CInt(Val(tempString)), 1, 1, 0, 0, 0, targetcharid, True, False, False)
                                        End If

                                        ' A skill roll can carry a bonus between ')+' and ';'.
                                        ' Example: 'roll=chk(249,1,charid,12)+5;' adds 5 to
                                        ' dynamicRollFollowBonus. A bonus that is not a plain
                                        ' number counts as 1 and is shown as '?'.
                                        If InStr(compactLine, "roll=chk(249,1,charid") > 0 Then
                                            tempInt = InStr(compactLine, "roll=chk(249,1,charid")
                                            tempInt = InStr(tempInt, compactLine, "charid")
                                            tempInt = InStr(tempInt, compactLine, ",")
                                            tempInt2 = InStr(tempInt, compactLine, ")")
                                            tempString = Mid(compactLine, tempInt + 1, tempInt2 - tempInt - 1)
                                            targetCharactersList.AddWeight(CInt(Val(tempString)), 1, 1, 0, 0, 0, 0, True, False, False)
                                            'Check if use has an attached roll bonus
                                            If Mid(compactLine, tempInt2, 2) = ")+" Then
                                                tempInt3 = InStr(tempInt2 + 2, compactLine, ";")
                                                If tempInt3 > 0 Then
                                                    tempString = Mid(compactLine, tempInt2 + 2, tempInt3 - (tempInt2 + 2))
                                                    tempInt = CInt(Val(tempString))
                                                    If tempInt.ToString() = tempString Then
                                                        dynamicRollFollowRelationShip += 1
                                                        dynamicRollFollowBonus += tempInt
                                                        protectedRollInfoString = "*=You'll get +" + tempInt.ToString() + " on top of your roll."
                                                        If dynamicRollFollowRelationShip > 1 Then
                                                            protectedRollInfoString = protectedRollInfoString + " (from " + dynamicRollFollowRelationShip.ToString() + " different rules)"
                                                        End If
                                                    Else
                                                        tempInt = 1
                                                        dynamicRollFollowRelationShip += 1
                                                        dynamicRollFollowBonus += tempInt
                                                        protectedRollInfoString = "*=You'll get " + "?" + " on top of your roll."
                                                        If dynamicRollFollowRelationShip > 1 Then
                                                            protectedRollInfoString = protectedRollInfoString + " (from " + dynamicRollFollowRelationShip.ToString() + " different rules)"
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If

                                        ' Effect hints are checked for unrest and danger on zone
                                        ' keys, and for morality on the regime key only with
                                        ' politics, because only then does the loop reach index 2.
                                        criticalDimensionsAllowed = 1
                                        If Me.game.EventRelatedObj.Helper_PolticsEnabled() Then
                                            criticalDimensionsAllowed = 2
                                        End If
                                        For instanceCounter2 = 0 To criticalDimensionsAllowed
                                            typeText = "zonekey"

                                            If instanceCounter2 = 0 Then
                                                typeString2 = "unrest"
                                                smallTextLabel = "Unrest"
                                            End If
                                            If instanceCounter2 = 1 Then
                                                typeString2 = "danger"
                                                smallTextLabel = "Danger"
                                            End If
                                            If instanceCounter2 = 2 Then
                                                typeString2 = "morality"
                                                smallTextLabel = "Morality"
                                                typeText = "regkey"
                                            End If
                                            If InStr(compactLine.ToLower(), "." + typeString2) > 0 Then
                                                tempText = Trim(compactLine).ToLower()

                                                ' Forms recognised: '+inv(key,N)', 'key+N;' and
                                                ' 'key-N;'. Example:
                                                ' 'zonekey.unrest=zonekey.unrest+3;' gives
                                                ' 'Unrest+3'. A non-numeric amount adds '+?' at most
                                                ' once per label, and the inv form on a row with a
                                                ' condition adds ' possible'.
                                                If InStr(tempText, "+inv(" + typeText + "." + typeString2 + ",") > 0 Then
                                                    strI = InStr(tempText, "+inv(" + typeText + "." + typeString2 + ",")
                                                    strI = InStr(strI, tempText, ",")
                                                    strJ = InStr(strI, tempText, ")")
                                                    amountText = Mid(tempText, strI + 1, strJ - strI - 1)
                                                    If followInlineCode.Length > 1 Then
                                                        amountValue = CInt(Val(amountText))
                                                        If amountValue.ToString() = amountText Then
                                                            If textString2.Length > 0 Then textString2 += ", "
                                                            textString2 = textString2 + smallTextLabel + "+" + amountText + " possible"
                                                        ElseIf InStr(textString2, smallTextLabel + "+?") < 1 Then
                                                            If textString2.Length > 0 Then textString2 += ", "
                                                            textString2 = textString2 + smallTextLabel + "+? possible"
                                                        End If
                                                    Else
                                                        amountValue = CInt(Val(amountText))
                                                        If amountValue.ToString() = amountText Then
                                                            If textString2.Length > 0 Then textString2 += ", "
                                                            textString2 = textString2 + smallTextLabel + "+" + amountText
                                                        ElseIf InStr(textString2, smallTextLabel + "+?") < 1 Then
                                                            If textString2.Length > 0 Then textString2 += ", "
                                                            textString2 = textString2 + smallTextLabel + "+?"
                                                        End If
                                                    End If
                                                ElseIf InStr(tempText, typeText + "." + typeString2 + "+") > 0 Then
                                                    strI = InStr(tempText, typeText + "." + typeString2 + "+")
                                                    strI = InStr(strI, tempText, "+")
                                                    strJ = InStr(strI, tempText, ";")
                                                    amountText = Mid(tempText, strI + 1, strJ - strI - 1)
                                                    amountValue = CInt(Val(amountText))
                                                    If amountValue.ToString() = amountText Then
                                                        If textString2.Length > 0 Then textString2 += ", "
                                                        textString2 = textString2 + smallTextLabel + "+" + amountText
                                                    ElseIf InStr(textString2, smallTextLabel + "+?") < 1 Then
                                                        If textString2.Length > 0 Then textString2 += ", "
                                                        textString2 = textString2 + smallTextLabel + "+?"
                                                    End If
                                                ElseIf InStr(tempText, typeText + "." + typeString2 + "-") > 0 Then
                                                    strI = InStr(tempText, typeText + "." + typeString2 + "-")
                                                    strI = InStr(strI, tempText, "-")
                                                    strJ = InStr(strI, tempText, ";")
                                                    amountText = Mid(tempText, strI + 1, strJ - strI - 1)
                                                    amountValue = CInt(Val(amountText))
                                                    If amountValue.ToString() = amountText Then
                                                        If textString2.Length > 0 Then textString2 += ", "
                                                        textString2 = textString2 + smallTextLabel + "-" + amountText
                                                    ElseIf InStr(textString2, smallTextLabel + "-?") < 1 Then
                                                        If textString2.Length > 0 Then textString2 += ", "
                                                        textString2 = textString2 + smallTextLabel + "-?"
                                                    End If
                                                End If
                                            End If
                                        Next

                                        ' 'roll=roll+temp)' adds a bonus of unknown size, counted
                                        ' as 1 and shown as '?'.
                                        If InStr(Trim(compactLine), "roll=roll+temp)") > 0 Then
                                            tempInt = 1
                                            dynamicRollFollowRelationShip += 1
                                            dynamicRollFollowBonus += tempInt
                                            protectedRollInfoString = "*=You'll get " + "?" + " on top of your roll."
                                            If dynamicRollFollowRelationShip > 1 Then
                                                protectedRollInfoString = protectedRollInfoString + " (from " + dynamicRollFollowRelationShip.ToString() + " different rules)"
                                            End If
                                        ElseIf InStr(compactLine, "roll=roll+") > 0 Then
                                            ' Other 'roll=roll+' lines, when their condition
                                            ' passes, run with ROLL and TEMP6 zeroed first, so
                                            ' ROLL afterwards holds only that line's bonus. A
                                            ' positive result is added, and the message shows the
                                            ' running total.
                                            tempInt = 1
                                            If followInlineCode.Length > 1 Then
                                                tempInt = Me.game.EventRelatedObj.CheckLogicStringStart(Me.game.Data.StringListObj(sourceLogic_stringlistId).ID, Me.game.Data.StringListObj(tempLogic_stringlistId).ID, followInlineCode, 0, Nothing)
                                            End If
                                            If tempInt > 0 Then
                                                Me.game.Data.StringListObj(tempLogic_stringlistId).SetData(0, "ROLL", 1, 0, False)
                                                Me.game.Data.StringListObj(tempLogic_stringlistId).SetData(0, "TEMP6", 1, 0, False)
                                                Me.game.EventRelatedObj.ExecSetLogicWithReturnList(Me.game.Data.StringListObj(sourceLogic_stringlistId).ID, Me.game.Data.StringListObj(tempLogic_stringlistId).ID, line, Nothing)
                                                tempInt = CInt(Val(Me.game.Data.StringListObj(tempLogic_stringlistId).GetData(0, "ROLL", 1)))

                                                If tempInt > 0 Then
                                                    dynamicRollFollowRelationShip += 1
                                                    dynamicRollFollowBonus += tempInt
                                                    protectedRollInfoString = "*=You'll get " + dynamicRollFollowBonus.ToString() + " on top of your roll."
                                                    If dynamicRollFollowRelationShip > 1 Then
                                                        protectedRollInfoString = protectedRollInfoString + " (from " + dynamicRollFollowRelationShip.ToString() + " different rules)"
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            Next

                            'Add option "highlighted text"
                            If textString2.Length > 0 Then
                                If choicePriceString.Length > 0 Then
                                    choicePriceString += ", "
                                End If
                                ' Effect hints join the cost text after any resource costs.
                                choicePriceString += textString2
                            End If

                            checkString2 = ""
                            ' CInt rounds halves to even, so a stored 5250 shows an average of 52
                            ' and 5350 shows 54; a choice without DIFF lines shows no difficulty.
                            tempInt = CInt(decision_standingCost / 100)
                            diffAverage = tempInt

                            ' Only the first recorded skill check is shown: setting the counter to
                            ' 999 ends the loop once a roll text is built.
                            For instanceCounter3 = 0 To targetCharactersList.Counter
                                skillName = Me.game.Data.StringListObj(rList_politicValues).GetData(0, targetCharactersList.Id(instanceCounter3), 1)
                                rollText = ""
                                ' A skill recorded with a target character uses that character's
                                ' name and skill total; otherwise the current charId is used,
                                ' without a name.
                                If targetCharactersList.Data5(instanceCounter3) > 0 Then
                                    rollText = Me.Helper_GetCharacterName(targetCharactersList.Data5(instanceCounter3)) + "'s "
                                    tempInt = Me.game.EventRelatedObj.Helper_SkillTotal(targetCharactersList.Data5(instanceCounter3), targetCharactersList.Id(instanceCounter3), False, False, False, False)
                                Else
                                    rollText = ""
                                    tempInt = Me.game.EventRelatedObj.Helper_SkillTotal(charId, targetCharactersList.Id(instanceCounter3), False, False, False, False)
                                End If
                                ' Example: a skill total of 30 plus a bonus of 5 gives 'Roll 1d100
                                ' +35', and the '*' added below marks that a bonus is included; a
                                ' total of -10 prints 'Roll 1d100 -10'.
                                tempInt += dynamicRollFollowBonus
                                If tempInt > 0 Then
                                    rollText = rollText + skillName + " Roll 1d100 +" + tempInt.ToString()
                                ElseIf tempInt = 0 Then
                                    rollText = rollText + skillName + " Roll 1d100"
                                Else
                                    rollText = rollText + skillName + " Roll 1d100 " + tempInt.ToString()
                                End If
                                ' The note is checked for the target character when one is
                                ' recorded, otherwise for the current charId.
                                If targetCharactersList.Data5(instanceCounter3) > 0 Then
                                    If targetCharactersList.Data5(instanceCounter3) > 0 Then
                                        tempInt2 = CInt(Val(Me.game.Data.StringListObj(rCharList_stringListId).GetData(0, targetCharactersList.Data5(instanceCounter3), 6)))
                                        If tempInt2 = 8 Then
                                            rollText += " -25" 'character defense
                                        End If
                                    End If
                                ElseIf charId > 0 Then
                                    tempInt2 = CInt(Val(Me.game.Data.StringListObj(rCharList_stringListId).GetData(0, charId, 6)))
                                    If tempInt2 = 8 Then
                                        rollText += " -25" 'character defense
                                    End If
                                End If
                                If dynamicRollFollowBonus > 0 Then
                                    rollText += "*"
                                End If

                                ' Any text in EditObj.se1_skillRollTempText is put in front of the
                                ' bonus explanation.
                                If Me.game.EditObj.se1_skillRollTempText.Length > 1 Then
                                    protectedRollInfoString = Me.game.EditObj.se1_skillRollTempText + protectedRollInfoString
                                End If

                                If rollText.Length > 1 Then
                                    ' The roll is wrapped as '<<text;Probable calculation of
                                    ' text;info>>', a block holding the shown text, a title and
                                    ' the explanation.
                                    rollText = "<<" + rollText + ";Probable calculation of " + rollText + ";" + protectedRollInfoString + ">>"
                                End If
                                If rollText.Length > 0 Then
                                    If checkString2.Length > 1 Then
                                        checkString2 += ", "
                                    End If
                                    ' A positive average adds the difficulty: with dice text this
                                    ' reads 'Roll 1d100 +35 vs. Diff=2d6 (avg 7)', without it 'vs.
                                    ' Diff=50'.
                                    If diffAverage > 0 Then
                                        If probDiffText.Length > 0 Then
                                            checkString2 = checkString2 + rollText + " vs. Diff=" + probDiffText + " (avg " + diffAverage.ToString() + ")"
                                        Else
                                            checkString2 = checkString2 + rollText + " vs. Diff=" + diffAverage.ToString()
                                        End If
                                    Else
                                        checkString2 += rollText
                                    End If
                                    instanceCounter3 = 999
                                End If
                            Next

                            ' Effect flags for this choice; each set flag becomes one short label
                            ' in the cost text.
                            rightCharCharOpinion = 0
                            wrongCharCharOpinion = 0
                            charCharRel = 0
                            charCharRel2 = 0
                            targchar_targcharrel = 0
                            targchar_targcharrel2 = 0
                            targChrImpress = 0
                            targChrDepress = 0
                            stRiseCorn = 0
                            stLowerCorn = 0
                            zoneCohesion = 0
                            zoneDecohesion = 0
                            zoneCalm = 0
                            zonFear = 0
                            zonDepop = 0
                            zonePop = 0
                            zonDeRebels = 0
                            zonRebels = 0
                            org_ideologyRelation = 0
                            word_Incr = 0
                            word_Decr = 0

                            ' Effect scan over column 3 of the rows for this choice, in lower case
                            ' without spaces; each pattern found sets one flag.
                            For relCounter = 0 To Me.game.Data.StringListObj(setLogic2_stringListId).Length
                                If CInt(Val(Me.game.Data.StringListObj(setLogic2_stringListId).Data(relCounter, 0))) = stringID Then
                                    relationText = Trim(LCase(Me.game.Data.StringListObj(setLogic2_stringListId).Data(relCounter, 3)))
                                    relationText = relationText.Replace(" ", "")
                                    If relationText.Length > 1 Then
                                        ' CHARNAME names the speaker in the 'Rel Incr' and 'Rel
                                        ' Decr' labels.
                                        strCharactersText = Me.game.Data.StringListObj(tempLogic_stringlistId).GetData(0, "CHARNAME", 1)
                                        If InStr(relationText, "regkey.relation+") > 0 Then
                                            rightCharCharOpinion = 1
                                        End If
                                        If InStr(relationText, "regkey.relation-") > 0 Then
                                            wrongCharCharOpinion = 1
                                        End If
                                        If InStr(relationText, "regkey.virtus+") > 0 Then
                                            targChrImpress = 1
                                        End If
                                        If InStr(relationText, "regkey.virtus-") > 0 Then
                                            targChrDepress = 1
                                        End If
                                        If InStr(relationText, "regkey.word+") > 0 Then
                                            word_Incr = 1
                                        End If
                                        If InStr(relationText, "regkey.word-") > 0 Then
                                            word_Decr = 1
                                        End If
                                        ' Flag names do not follow the labels they produce: a
                                        ' 'pop+' pattern sets zonDepop, which prints 'Pop Incr',
                                        ' and 'fear+' sets zoneCalm, which prints 'Fear Incr'.
                                        If InStr(relationText, "zonekey.pophapiness=zonekey.pophapiness*") > 0 Then
                                            stLowerCorn = 1
                                        End If
                                        If InStr(relationText, "zonekey.pophapiness=zonekey.pophapiness-") > 0 Then
                                            stLowerCorn = 1
                                        End If
                                        If InStr(relationText, "zonekey.pophapiness=zonekey.pophapiness+") > 0 Then
                                            stRiseCorn = 1
                                        End If
                                        If InStr(relationText, "zonekey.workerhapiness=zonekey.workerhapiness*") > 0 Then
                                            zoneDecohesion = 1
                                        End If
                                        If InStr(relationText, "zonekey.workerhapiness=zonekey.workerhapiness-") > 0 Then
                                            zoneDecohesion = 1
                                        End If
                                        If InStr(relationText, "zonekey.workerhapiness=zonekey.workerhapiness+") > 0 Then
                                            zoneCohesion = 1
                                        End If
                                        If InStr(relationText, "zonekey.fear=zonekey.fear+") > 0 Then
                                            zoneCalm = 1
                                        End If
                                        If InStr(relationText, "zonekey.fear=zonekey.fear-") > 0 Then
                                            zonFear = 1
                                        End If
                                        If InStr(relationText, "zonekey.pop=zonekey.pop+") > 0 Then
                                            zonDepop = 1
                                        End If
                                        If InStr(relationText, "zonekey.pop=zonekey.pop-") > 0 Then
                                            zonePop = 1
                                        End If
                                        If InStr(relationText, "zonekey.rebelmanpower=zonekey.rebelmanpower+") > 0 Then
                                            zonDeRebels = 1
                                        End If
                                        If InStr(relationText, "zonekey.rebelmanpower=zonekey.rebelmanpower-") > 0 Then
                                            zonRebels = 1
                                        End If
                                        If InStr(relationText, "exe(346,58,") > 0 Then
                                            org_ideologyRelation = 1
                                        End If
                                        ' Character relation patterns are tested per statement.
                                        ' 'charstat.20=min' is also a substring of
                                        ' 'targetcharstat.20=min', hence the extra test that the
                                        ' statement does not mention targetcharstat.
                                        strCharacters = relationText.Split(";"c)
                                        For k = 0 To strCharacters.GetUpperBound(0)
                                            If InStr(strCharacters(k), "charrel+") > 0 Then
                                                charCharRel = 1
                                            End If
                                            If InStr(strCharacters(k), "charstat.20=min") > 0 And InStr(strCharacters(k), "targetcharstat") < 1 Then
                                                charCharRel = 1
                                            End If
                                            If InStr(strCharacters(k), "charstat.20=max") > 0 And InStr(strCharacters(k), "targetcharstat") < 1 Then
                                                charCharRel2 = 1
                                            End If
                                            If InStr(strCharacters(k), "charrel") > 0 And InStr(strCharacters(k), "*") > 0 And InStr(strCharacters(k), "/") > 0 Then
                                                charCharRel2 = 1
                                            End If
                                            If InStr(strCharacters(k), "targetcharstat.20=min") > 0 Then
                                                targchar_targcharrel = 1
                                            End If
                                            If InStr(strCharacters(k), "targetcharstat.20*") > 0 And InStr(strCharacters(k), "targetcharstat.20=min") < 1 Then
                                                targchar_targcharrel2 = 1
                                            End If
                                        Next
                                    End If
                                End If
                            Next

                            ' Characters whose relation this choice changes are added to subsets,
                            ' and the portrait loop skips them.
                            If rightCharCharOpinion = 1 Or wrongCharCharOpinion = 1 Or charCharRel = 1 Or charCharRel2 = 1 Then
                                tempInt5 = CInt(Val(Me.game.Data.StringListObj(tempLogic_stringlistId).GetData(0, "CHARID", 1)))
                                subsets.Add(tempInt5, 1, 0, 0, 0, 0, 0, True, False)
                            End If
                            If targchar_targcharrel = 1 Or targchar_targcharrel2 = 1 Then
                                tempInt5 = CInt(Val(Me.game.Data.StringListObj(tempLogic_stringlistId).GetData(0, "TARGETCHARID", 1)))
                                subsets.Add(tempInt5, 1, 0, 0, 0, 0, 0, True, False)
                            End If

                            ' An increase flag alone prints 'Incr', a decrease flag alone 'Decr',
                            ' and both together 'Rel Change'.
                            If rightCharCharOpinion = 1 And wrongCharCharOpinion = 0 Then
                                If choicePriceString.Length > 1 Then
                                    choicePriceString += ", "
                                End If
                                choicePriceString += "Rel Incr"
                            ElseIf wrongCharCharOpinion = 1 And rightCharCharOpinion = 0 Then
                                If choicePriceString.Length > 1 Then
                                    choicePriceString += ", "
                                End If
                                choicePriceString += "Rel Decr"
                            ElseIf rightCharCharOpinion = 1 And wrongCharCharOpinion = 1 Then
                                If choicePriceString.Length > 1 Then
                                    choicePriceString += ", "
                                End If
                                choicePriceString += "Rel Change"
                            End If

                            If charCharRel = 1 And charCharRel2 = 0 Then
                                If choicePriceString.Length > 1 Then
                                    choicePriceString += ", "
                                End If
                                choicePriceString = choicePriceString + strCharactersText + " Rel Incr"
                            ElseIf charCharRel2 = 1 And charCharRel = 0 Then
                                If choicePriceString.Length > 1 Then
                                    choicePriceString += ", "
                                End If
                                choicePriceString = choicePriceString + strCharactersText + " Rel Decr"
                            ElseIf charCharRel = 1 And charCharRel2 = 1 Then
                                If choicePriceString.Length > 1 Then
                                    choicePriceString += ", "
                                End If
                                choicePriceString += "Rel Change"
                            End If

                            ' A line break is inserted once the text passes 72 characters; the
                            ' CRLF test keeps it to a single break.
                            If choicePriceString.Length > 72 And InStr(choicePriceString, vbCrLf) < 1 Then
                                choicePriceString += vbCrLf
                            End If

                            If targchar_targcharrel = 1 And targchar_targcharrel2 = 0 Then
                                If choicePriceString.Length > 1 Then
                                    choicePriceString += ", "
                                End If
                                choicePriceString = choicePriceString + targetCharName + " rel Incr"
                            ElseIf targchar_targcharrel2 = 1 And targchar_targcharrel = 0 Then
                                If choicePriceString.Length > 1 Then
                                    choicePriceString += ", "
                                End If
                                choicePriceString = choicePriceString + targetCharName + " rel Decr"
                            ElseIf targchar_targcharrel = 1 And targchar_targcharrel2 = 1 Then
                                If choicePriceString.Length > 1 Then
                                    choicePriceString += ", "
                                End If
                                choicePriceString += "Rel Change"
                            End If

                            ' For the paired flags below, the increase label wins when both are
                            ' set, since the decrease sits in the ElseIf.
                            If targChrImpress > 0 Then
                                If choicePriceString.Length > 1 Then
                                    choicePriceString += ", "
                                End If
                                choicePriceString += "Virtus Incr"
                            ElseIf targChrDepress > 0 Then
                                If choicePriceString.Length > 1 Then
                                    choicePriceString += ", "
                                End If
                                choicePriceString += "Virtus Decr"
                            End If

                            If stRiseCorn > 0 Then
                                If choicePriceString.Length > 1 Then
                                    choicePriceString += ", "
                                End If
                                If choicePriceString.Length > 72 And InStr(choicePriceString, vbCrLf) < 1 Then
                                    choicePriceString += vbCrLf
                                End If
                                choicePriceString += "Pop Hap Incr"
                            ElseIf stLowerCorn > 0 Then
                                If choicePriceString.Length > 1 Then
                                    choicePriceString += ", "
                                End If
                                If choicePriceString.Length > 72 And InStr(choicePriceString, vbCrLf) < 1 Then
                                    choicePriceString += vbCrLf
                                End If
                                choicePriceString += "Pop Hap Decr"
                            End If

                            If zoneCohesion > 0 Then
                                If choicePriceString.Length > 1 Then
                                    choicePriceString += ", "
                                End If
                                If choicePriceString.Length > 72 And InStr(choicePriceString, vbCrLf) < 1 Then
                                    choicePriceString += vbCrLf
                                End If
                                choicePriceString += "Worker Hap Incr"
                            ElseIf zoneDecohesion > 0 Then
                                If choicePriceString.Length > 1 Then
                                    choicePriceString += ", "
                                End If
                                If choicePriceString.Length > 72 And InStr(choicePriceString, vbCrLf) < 1 Then
                                    choicePriceString += vbCrLf
                                End If
                                choicePriceString += "Worker Hap Decr"
                            End If

                            If zonDepop > 0 Then
                                If choicePriceString.Length > 1 Then
                                    choicePriceString += ", "
                                End If
                                If choicePriceString.Length > 72 And InStr(choicePriceString, vbCrLf) < 1 Then
                                    choicePriceString += vbCrLf
                                End If
                                choicePriceString += "Pop Incr"
                            ElseIf zonePop > 0 Then
                                If choicePriceString.Length > 1 Then
                                    choicePriceString += ", "
                                End If
                                If choicePriceString.Length > 72 And InStr(choicePriceString, vbCrLf) < 1 Then
                                    choicePriceString += vbCrLf
                                End If
                                choicePriceString += "Pop Decr"
                            End If

                            If zoneCalm > 0 Then
                                If choicePriceString.Length > 1 Then
                                    choicePriceString += ", "
                                End If
                                If choicePriceString.Length > 72 And InStr(choicePriceString, vbCrLf) < 1 Then
                                    choicePriceString += vbCrLf
                                End If
                                choicePriceString += "Fear Incr"
                            ElseIf zonFear > 0 Then
                                If choicePriceString.Length > 1 Then
                                    choicePriceString += ", "
                                End If
                                If choicePriceString.Length > 72 And InStr(choicePriceString, vbCrLf) < 1 Then
                                    choicePriceString += vbCrLf
                                End If
                                choicePriceString += "Fear Decr"
                            End If

                            If zonDeRebels > 0 Then
                                If choicePriceString.Length > 1 Then
                                    choicePriceString += ", "
                                End If
                                If choicePriceString.Length > 72 And InStr(choicePriceString, vbCrLf) < 1 Then
                                    choicePriceString += vbCrLf
                                End If
                                choicePriceString += "Rebels Incr"
                            ElseIf zonRebels > 0 Then
                                If choicePriceString.Length > 1 Then
                                    choicePriceString += ", "
                                End If
                                If choicePriceString.Length > 72 And InStr(choicePriceString, vbCrLf) < 1 Then
                                    choicePriceString += vbCrLf
                                End If
                                choicePriceString += "Rebels Decr"
                            End If

                            If org_ideologyRelation > 0 Then
                                If choicePriceString.Length > 1 Then
                                    choicePriceString += ", "
                                End If
                                If choicePriceString.Length > 72 And InStr(choicePriceString, vbCrLf) < 1 Then
                                    choicePriceString += vbCrLf
                                End If
                                choicePriceString += "Mor Change"
                            End If

                            If word_Incr > 0 Then
                                If choicePriceString.Length > 1 Then
                                    choicePriceString += ", "
                                End If
                                If choicePriceString.Length > 72 And InStr(choicePriceString, vbCrLf) < 1 Then
                                    choicePriceString += vbCrLf
                                End If
                                choicePriceString += "Word Incr"
                            ElseIf word_Decr > 0 Then
                                If choicePriceString.Length > 1 Then
                                    choicePriceString += ", "
                                End If
                                If choicePriceString.Length > 72 And InStr(choicePriceString, vbCrLf) < 1 Then
                                    choicePriceString += vbCrLf
                                End If
                                choicePriceString += "Word Decr"
                            End If

                            'Det decision relationsship
                            characterDecision = New SimpleStringList
                            ' storyChoice rows of this choice give a relation key (column 1) and a
                            ' weight (column 3) for characterDecision.
                            For relCounter = 0 To Me.game.Data.StringListObj(storyChoice_stringListId).Length
                                If CInt(Val(Me.game.Data.StringListObj(storyChoice_stringListId).Data(relCounter, 0))) = stringID Then
                                    lookupString = Me.game.Data.StringListObj(storyChoice_stringListId).Data(relCounter, 1)
                                    ' For eid 2, '<topregkey>' becomes the first entry of the
                                    ' target regime's profile after ReverseSort, or 'fist' when
                                    ' the profile is empty or the regime is unknown.
                                    If Trim(lookupString.ToLower()) = "<topregkey>" And eid = 2 Then 'always tries to use highest relationship on country specific things...
                                        instanceCounter7 = Me.game.HandyFunctionsObj.GetRegimeByID(instance1id)
                                        If instanceCounter7 > -1 Then
                                            popupRelation = Helper_Regime_Profile(instanceCounter7)
                                            popupRelation.ReverseSort()
                                            If popupRelation.Counter > -1 Then
                                                lookup = popupRelation.Id(0)
                                                lookupString = lookup
                                                ppstandingCost = CInt(Val(Me.game.Data.StringListObj(ppCost_stringListId).GetData2(0, regId, 1, lookup, 2)))
                                            Else
                                                lookup = "fist"
                                                lookupString = lookup
                                                ppstandingCost = CInt(Val(Me.game.Data.StringListObj(ppCost_stringListId).GetData2(0, regId, 1, lookup, 2)))
                                            End If
                                        Else
                                            lookup = "fist"
                                            lookupString = lookup
                                            ppstandingCost = CInt(Val(Me.game.Data.StringListObj(ppCost_stringListId).GetData2(0, regId, 1, lookup, 2)))
                                        End If
                                    End If

                                    characterDecision.Add(lookupString, CInt(Val(Me.game.Data.StringListObj(storyChoice_stringListId).Data(relCounter, 3))), 0, 0, 0, 0, 0, False, False)
                                End If
                            Next

                            ' The helper turns participants and keys into per-character changes;
                            ' each result row is copied with the choice id as Id and the character
                            ' id moved into Data1.
                            decisionRelationshipResults2 = Helper_GetRawRelationalChangeOfDecision(participants, characterDecision, sDesc)
                            For relCounter = 0 To decisionRelationshipResults2.Counter
                                decisionRelationshipResults.Add(stringID, decisionRelationshipResults2.Weight(relCounter), decisionRelationshipResults2.Id(relCounter), 0, 0, 0, 0, False, False)
                            Next

                            ' First pass with politics: job-21 rows with a weight below 1 are
                            ' gathered. When their number reaches eligibleChoiceCount (for one
                            ' such character, it gains on no choice), the first entry after the
                            ' sort gets Data2 = 1, which exempts that row from the extra PP cost.
                            ' Example: three eligible choices with weights -5, -2 and 0 give three
                            ' entries, so one is marked.
                            If decSub_free = 1 Then
                                If boolHasPolitics Then
                                    rowList = New SimpleList
                                    For relCounter = 0 To decisionRelationshipResults.Counter
                                        charId = decisionRelationshipResults.Data1(relCounter)
                                        char_job = CInt(Val(Me.game.Data.StringListObj(rCharList_stringListId).GetData(0, charId, 8)))

                                        If char_job = 21 AndAlso decisionRelationshipResults.Weight(relCounter) < 1 Then
                                            rowList.Add(decisionRelationshipResults.Id(relCounter), decisionRelationshipResults.Weight(relCounter), relCounter, 0, 0, 0, 0, True, False)
                                        End If
                                    Next
                                    rowList.ReverseSortHighSpeed(False)
                                    If rowList.Counter > -1 AndAlso eligibleChoiceCount <= rowList.Counter + 1 Then
                                        decisionRelationshipResults.Data2(rowList.Data1(0)) = 1
                                    End If
                                End If
                            End If

                            ' The second pass draws each choice: a lettered button, the decision
                            ' text, the roll line, the cost line and the relation icons, moving
                            ' subTextOffset down.
                            If decSub_free = 2 Then
                                decision_counter += 1
                                ' Letters are assigned for the first six choices.
                                If decision_counter = 1 Then
                                    extraText = "A."
                                End If
                                If decision_counter = 2 Then
                                    extraText = "B."
                                End If
                                If decision_counter = 3 Then
                                    extraText = "C."
                                End If
                                If decision_counter = 4 Then
                                    extraText = "D."
                                End If
                                If decision_counter = 5 Then
                                    extraText = "E."
                                End If
                                If decision_counter = 6 Then
                                    extraText = "F."
                                End If
                                ' buttonPress_y records the button y; the wrap steps below add to
                                ' it, and the portrait loop places portraits and bubbles from it.
                                buttonPress_y(stringID) = subTextOffset
                                ' An unavailable choice gets a button with 0 instead of its id and
                                ' 1 as the next argument.
                                If canTakeDecision Then
                                    IO_AddButton(extraText, 0, subTextOffset, 50, "CHOICE", stringID, 0, "Make this decision", extraChoiceInfoCounter, 0)
                                Else
                                    IO_AddButton(extraText, 0, subTextOffset, 50, "CHOICE", 0, 1, "Make this decision", extraChoiceInfoCounter, 0)
                                End If
                                For k = 0 To Me.game.Data.StringListObj(tempLogic_stringlistId).Length
                                    lookupString = Me.game.Data.StringListObj(tempLogic_stringlistId).Data(k, 0)
                                    lookupValue = Me.game.Data.StringListObj(tempLogic_stringlistId).Data(k, 1)
                                    If InStr(decisionString, "<" + lookupString + ">") > 0 Then
                                        decisionString = decisionString.Replace("<" + lookupString + ">", lookupValue)
                                    End If
                                Next
                                decisionString = Me.Helper_Lookup(decisionString)
                                ' The text is drawn 6 pixels higher and at x 60, to the right of
                                ' the 50-wide button.
                                subTextOffset -= 6
                                subTextOffset += IO_AddTextAndReturnHeight(decisionString, 60, subTextOffset, 800, IO_ColNr.Black, IO_FontNr.RegularBiggerBold)
                                subTextOffset += 10
                                ' With politics the PP part is rebuilt: the extra cost is added to
                                ' posePpCost, stored as hidden PPCOST<id>, and put first together
                                ' with the support header. Example: 2 PP plus 3 extra, header
                                ' '(low senate support)' and text 'Rel Incr' give '5 PP (low
                                ' senate support), Rel Incr'.
                                If boolHasPolitics Then
                                    If decSub_value(stringID) > 0 Then
                                        posePpCost += decSub_value(stringID)
                                        Me.IO_AddHidden("PPCOST" + stringID.ToString(), posePpCost)
                                    End If
                                    If headerText.Length > 1 Then
                                        If choicePriceString.Length > 0 Then
                                            choicePriceString = posePpCost.ToString() + " PP " + headerText + ", " + choicePriceString
                                        Else
                                            choicePriceString = posePpCost.ToString() + " PP " + headerText
                                        End If
                                    ElseIf choicePriceString.Length > 0 Then
                                        choicePriceString = posePpCost.ToString() + " PP, " + choicePriceString
                                    Else
                                        choicePriceString = posePpCost.ToString() + " PP"
                                    End If
                                End If
                                rollLineHeight = 0
                                costX = 62
                                ' A roll line takes 22 pixels and is recorded in creatureOffset,
                                ' so the portraits for this choice move down with it; the cost
                                ' text starts at x 62 and costX advances by its width.
                                If checkString2.Length > 1 Then
                                    IO_AddTextAndReturnWidth(checkString2, costX, subTextOffset, 800, IO_ColNr.Black, IO_FontNr.Small)
                                    subTextOffset += 22
                                    rollLineHeight = 22
                                    creatureOffset.Add(stringID, rollLineHeight, 0, 0, 0, 0, 0, True, False)
                                    If choicePriceString.Length > 1 Then
                                        costX += IO_AddTextAndReturnWidth("Cost: " + choicePriceString, costX, subTextOffset, 800, IO_ColNr.Black, IO_FontNr.Small)
                                    End If
                                ElseIf choicePriceString.Length > 1 Then
                                    costX += IO_AddTextAndReturnWidth("Cost: " + choicePriceString, costX, subTextOffset, 800, IO_ColNr.Black, IO_FontNr.Small)
                                End If
                                hasLineBreak = False
                                If InStr(choicePriceString, vbCrLf) > 0 Then
                                    hasLineBreak = True
                                End If
                                choicePriceString = ""
                                extraLine = False
                                lineWidthCheck = costX
                                ' A positive column 5 flag hides the relation icons for this
                                ' choice.
                                If choiceFlag < 1 Then
                                    For j = 0 To characterDecision.Counter
                                        If characterDecision.Weight(j) <> 0 Then
                                            If lineWidthCheck > 530 Or hasLineBreak Then
                                                lineWidthCheck = 0
                                                costX = 62
                                                If hasLineBreak Then
                                                    subTextOffset += 15
                                                    buttonPress_y(stringID) += 15
                                                    hasLineBreak = False
                                                End If
                                                subTextOffset += 25
                                                buttonPress_y(stringID) += 25
                                                extraLine = True
                                            End If
                                            choicePriceString = ""
                                            ' The shown change scales the regime's standing for
                                            ' that key: a positive weight goes through
                                            ' Helper_GetInversePercentage, and a negative one
                                            ' gives standing times weight / 100. Example: standing
                                            ' 30 and weight -50 give -15.
                                            ppstandingCost = CInt(Val(Me.game.Data.StringListObj(ppCost_stringListId).GetData2(0, regId, 1, characterDecision.Id(j), 2)))
                                            If characterDecision.Weight(j) > 0 Then
                                                relWeight = characterDecision.Weight(j)
                                                relChange = Helper_GetInversePercentage(ppstandingCost, relWeight, 100)
                                                choicePriceString = choicePriceString + "+" + relChange.ToString()
                                            ElseIf characterDecision.Weight(j) < 0 Then
                                                relWeight = characterDecision.Weight(j)
                                                relChange = CInt(ppstandingCost * (relWeight / 100))
                                                choicePriceString = relChange.ToString()
                                            End If
                                            If relChange <> 0 Then
                                                effectText = ""
                                                If costX > 62 Then
                                                    effectText += ", "
                                                End If
                                                effectText += characterDecision.Id(j)
                                                If effectText.Length > 0 Then
                                                    ' The key name is printed, preceded by ', ' when it
                                                    ' is not first on the line, and costX advances by
                                                    ' its width.
                                                    costX += 2 + IO_AddTextAndReturnWidth(effectText, costX, subTextOffset - 6, 340, IO_ColNr.Black, IO_FontNr.Regular)
                                                End If
                                                If choicePriceString.Length > 0 Then
                                                    ' Columns 4, 5 and 6 of the picture list give the
                                                    ' sheet name, picture number and icon index; the
                                                    ' 32-pixel icon at iconIndex times 32 is drawn at 28
                                                    ' pixels.
                                                    effectText = Me.game.Data.StringListObj(decisionPic_stringlistId).GetData(0, characterDecision.Id(j), 4)
                                                    iconNr = CInt(Val(Me.game.Data.StringListObj(decisionPic_stringlistId).GetData(0, characterDecision.Id(j), 5)))
                                                    iconIndex = CInt(Val(Me.game.Data.StringListObj(decisionPic_stringlistId).GetData(0, characterDecision.Id(j), 6)))
                                                    If effectText.Length > 1 And iconNr > 0 Then
                                                        eventPicNr = Me.game.Data.FindEventPic(iconNr, effectText)
                                                        IO_AddEventPicFromSheet(iconIndex * 32, 0, 32, 32, costX, subTextOffset - 8, 28, 28, eventPicNr)
                                                        costX += 30
                                                    End If
                                                    ' Losses print in dark red and gains in dark green,
                                                    ' with 5 pixels before the next item.
                                                    If characterDecision.Weight(j) < 0 Then
                                                        costX += 5 + IO_AddTextAndReturnWidth(choicePriceString, costX, subTextOffset - 12, 540, IO_ColNr.RedDark, IO_FontNr.RegularBiggerBold)
                                                    Else
                                                        costX += 5 + IO_AddTextAndReturnWidth(choicePriceString, costX, subTextOffset - 12, 540, IO_ColNr.GreenDarker, IO_FontNr.RegularBiggerBold)
                                                    End If
                                                End If
                                            End If
                                            choicePriceString = ""
                                        End If
                                    Next
                                End If
                                ' A wrapped icon row adds 8 pixels of padding, mirrored in
                                ' buttonPress_y.
                                If extraLine Then
                                    subTextOffset += 8
                                    buttonPress_y(stringID) += 8
                                End If
                                ' Base spacing is 18 pixels plus the roll line height; one
                                ' relation key adds 14 and two add 8.
                                subTextOffset += 18
                                subTextOffset += rollLineHeight
                                If characterDecision.Counter = 0 Then
                                    subTextOffset += 14
                                    ppstandingCost = CInt(Val(Me.game.Data.StringListObj(ppCost_stringListId).GetData2(0, regId, 1, characterDecision.Id(0), 2)))
                                    relWeight = characterDecision.Weight(0)
                                    relChange = Helper_GetInversePercentage(ppstandingCost, relWeight, 100)
                                ElseIf characterDecision.Counter = 1 Then
                                    subTextOffset += 8
                                    ppstandingCost = CInt(Val(Me.game.Data.StringListObj(ppCost_stringListId).GetData2(0, regId, 1, characterDecision.Id(0), 2)))
                                    relWeight = characterDecision.Weight(0)
                                    relChange = 0
                                    If relWeight > 0 Then
                                        relChange = Helper_GetInversePercentage(ppstandingCost, relWeight, 100)
                                    Else
                                        relChange = CInt(ppstandingCost * (relWeight / 100))
                                    End If
                                    iconNr = CInt(Val(Me.game.Data.StringListObj(ppCost_stringListId).GetData2(0, regId, 1, characterDecision.Id(1), 2)))
                                    iconIndex = characterDecision.Weight(1)
                                    eventPicNr = 0
                                    If iconIndex > 0 Then
                                        eventPicNr = Helper_GetInversePercentage(iconNr, iconIndex, 100)
                                    Else
                                        eventPicNr = CInt(iconNr * (iconIndex / 100))
                                    End If
                                End If
                                ' ppstandingCost is reused as a flag: it is 1 when a relation row
                                ' for this choice has a non-zero weight, and then 76 pixels are
                                ' reserved for portraits, as they are when charNameId is positive.
                                ppstandingCost = 0
                                For k = 0 To decisionRelationshipResults.Counter
                                    If decisionRelationshipResults.Id(k) = stringID And Not (decisionRelationshipResults.Weight(k) = 0) Then
                                        ppstandingCost = 1
                                    End If
                                Next
                                If ppstandingCost = 1 Or charNameId > 0 Then
                                    subTextOffset += 76
                                End If
                                buttonOffset = 0
                                subTextOffset += 20
                            End If
                        End If
                    End If
                Next

                ' For eid 2 with a character found for the target regime, reactivateAdviceId is
                ' the last advice row with column 4 equal to 2 whose choice belongs to this story;
                ' the first pass may skip that choice when picking preferences.
                reactivateAdviceId = -1
                If eid = 2 Then
                    leaderCharId2 = Me.Helper_GetCharacterId(instance1id, 11, instance1id, 0, -1)
                    If leaderCharId2 > -1 Then
                        rowcount = -1
                        talkString = ""
                        executeCheck = New SimpleStringList
                        For refI = 0 To Me.game.Data.StringListObj(rInfo_stringListId).Length
                            stringID = CInt(Val(Me.game.Data.StringListObj(rInfo_stringListId).Data(refI, 0)))
                            checkValue = CInt(Val(Me.game.Data.StringListObj(rInfo_stringListId).Data(refI, 4)))
                            If checkValue = 2 Then
                                tempInt = CInt(Val(Me.game.Data.StringListObj(storyRolls_stringListId).GetData(0, stringID, 1)))
                                If tempInt = storyId Then
                                    reactivateAdviceId = stringID
                                End If
                            End If
                        Next
                    End If
                End If

                compuCharId = -1
                compuAgainst = False
                ' First pass with politics and a positive compuLevel: a job-21 character may
                ' oppose the choices it likes. Over its rows, bestWeight is the highest gain and
                ' worstWeight the deepest loss that no other character offsets with a gain. With
                ' compuPP 60, worst -10 and best 8, 10 times 60 / 50 = 12 exceeds 8 times 40 / 50
                ' = 6.4, so a localRA draw below 50 sets compuAgainst. The check runs once per
                ' job-21 row, drawing from localRA each time.
                If boolHasPolitics And decSub_free = 1 Then
                    compuLevel = CInt(Val(Me.game.Data.StringListObj(ppCost_stringListId).GetData2(0, regId, 1, "compuLevel", 2)))
                    If compuLevel > 0 Then
                        For relCounter = 0 To decisionRelationshipResults.Counter
                            charId = decisionRelationshipResults.Data1(relCounter)
                            charJob = CInt(Val(Me.game.Data.StringListObj(rCharList_stringListId).GetData(0, charId, 8)))
                            If charJob = 21 Then
                                compuPP = CInt(Val(Me.game.Data.StringListObj(rCharList_stringListId).GetData(0, charId, 20)))
                                compuCharId = charId
                                bestWeight = 0
                                worstWeight = 0
                                For k = 0 To decisionRelationshipResults.Counter
                                    If decisionRelationshipResults.Data1(k) = charId Then
                                        supportCount = 0
                                        For otherCounter = 0 To decisionRelationshipResults.Counter
                                            If decisionRelationshipResults.Data1(otherCounter) <> charId AndAlso decisionRelationshipResults.Id(otherCounter) = decisionRelationshipResults.Id(k) AndAlso decisionRelationshipResults.Weight(otherCounter) > 0 Then
                                                supportCount += 1
                                            End If
                                        Next
                                        If decisionRelationshipResults.Weight(k) > bestWeight Then
                                            bestWeight = decisionRelationshipResults.Weight(k)
                                        End If
                                        If decisionRelationshipResults.Weight(k) < worstWeight And supportCount <= 0 Then
                                            worstWeight = decisionRelationshipResults.Weight(k)
                                        End If
                                    End If
                                Next
                                If Math.Abs(worstWeight) * compuPP / 50 > Math.Abs(bestWeight * ((100 - compuPP) / 50)) AndAlso localRA.Next(0, 100) < 50 Then
                                    compuAgainst = True
                                End If
                            End If
                        Next
                        ' Job-21 weights are multiplied by 100, so they weigh 100 times more
                        ' against other characters in the claim check and the magnitude sort
                        ' below.
                        For relCounter = 0 To decisionRelationshipResults.Counter
                            charId = decisionRelationshipResults.Data1(relCounter)
                            charJob = CInt(Val(Me.game.Data.StringListObj(rCharList_stringListId).GetData(0, charId, 8)))
                            If charJob = 21 Then
                                compuCharId = charId
                                decisionRelationshipResults.Weight(relCounter) = decisionRelationshipResults.Weight(relCounter) * 100
                            End If
                        Next
                    End If
                End If

                ' First pass, per participant: find its preferred choice and, for job-21 losses,
                ' the extra PP cost of each choice.
                If decSub_free = 1 Then
                    compuDecisionId = 0
                    compuBestCost = -99999
                    For j = 0 To participants.Counter
                        bestChoiceId = 0
                        bestChoiceWeight = -99999
                        charId = participants.Id(j)
                        For relCounter = 0 To decisionRelationshipResults.Counter
                            If decisionRelationshipResults.Data1(relCounter) = participants.Id(j) Then
                                If decisionRelationshipResults.Weight(relCounter) < 0 Then
                                    If boolHasPolitics Then
                                        charJob = CInt(Val(Me.game.Data.StringListObj(rCharList_stringListId).GetData(0, charId, 8)))
                                        If charJob = 21 AndAlso decisionRelationshipResults.Data2(relCounter) < 1 Then
                                            ' A job-21 loss not exempted by Data2 adds
                                            ' CheckCompuExtraPPCost of the weight divided by 100
                                            ' to decSub_value for that choice, and marks the
                                            ' participant with 21 in Data3; compuDecisionId keeps
                                            ' the choice with the largest extra cost.
                                            extraPPCost = republicaObj.CheckCompuExtraPPCost(CInt(decisionRelationshipResults.Weight(relCounter) / 100))
                                            decSub_value(decisionRelationshipResults.Id(relCounter)) += extraPPCost
                                            participants.Data3(j) = 21
                                            If extraPPCost > compuBestCost Then
                                                compuBestCost = extraPPCost
                                                compuDecisionId = decisionRelationshipResults.Id(relCounter)
                                            End If
                                        End If
                                    End If
                                End If
                                ' A choice is a candidate when it beats the best weight so far and
                                ' FindValue reports its id in column 0 of the advice list.
                                If decisionRelationshipResults.Weight(relCounter) > bestChoiceWeight AndAlso Me.game.Data.StringListObj(rInfo_stringListId).FindValue(0, decisionRelationshipResults.Id(relCounter)) Then
                                    If decisionRelationshipResults.Id(relCounter) = reactivateAdviceId Then
                                        ' The reactivation choice is skipped unless a draw from a
                                        ' generator seeded with Round times storyId is 50 or more;
                                        ' that draw clears reactivateAdviceId and sets
                                        ' showInitialRoll for the rest of the pass.
                                        rand2 = New System.Random(Me.game.Data.Round * storyId)
                                        If rand2.Next(0, 100) >= 50 Then
                                            reactivateAdviceId = -1
                                            showInitialRoll = True
                                        End If
                                    End If
                                    If decisionRelationshipResults.Id(relCounter) <> reactivateAdviceId Then
                                        canPick = True
                                        For k = 0 To participants.Counter
                                            ' A participant cannot claim a choice already held by
                                            ' another participant with a higher stored weight;
                                            ' equal or lower weights do not block, so two
                                            ' participants can end on the same choice.
                                            If k <> j AndAlso (participants.Data5(k) = decisionRelationshipResults.Id(relCounter) And participants.Data4(k) > decisionRelationshipResults.Weight(relCounter)) Then
                                                canPick = False
                                            End If
                                        Next
                                        ' An opposing job-21 character may pick only choices where
                                        ' it loses.
                                        If compuCharId = charId And compuAgainst And decisionRelationshipResults.Weight(relCounter) >= 0 Then
                                            canPick = False
                                        End If
                                        If canPick Then
                                            bestChoiceWeight = decisionRelationshipResults.Weight(relCounter)
                                            ' For participants marked 21 the stored weight is
                                            ' multiplied by another 100.
                                            If participants.Data3(j) = 21 Then
                                                bestChoiceWeight *= 100
                                            End If
                                            bestChoiceId = decisionRelationshipResults.Id(relCounter)
                                        End If
                                    End If
                                End If
                            End If
                        Next
                        ' A participant with no candidate keeps its previous Data4 and Data5.
                        If bestChoiceId > 0 Then
                            participants.Data5(j) = bestChoiceId
                            participants.Data4(j) = bestChoiceWeight
                        End If
                    Next
                    ' Sort by magnitude: the signed weight is parked in Data5, the sort runs on
                    ' the absolute values, and the sign is then restored, so a -20 row ranks
                    ' alongside a +20 row instead of at the end.
                    If boolHasPolitics And decSub_free = 1 And decisionRelationshipResults.Counter > -1 Then
                        For relCounter = decisionRelationshipResults.Counter To 0 Step -1
                            decisionRelationshipResults.Data5(relCounter) = decisionRelationshipResults.Weight(relCounter)
                            decisionRelationshipResults.Weight(relCounter) = Math.Abs(decisionRelationshipResults.Weight(relCounter))
                        Next
                        decisionRelationshipResults.ReverseSortHighSpeed(False)
                        For relCounter = decisionRelationshipResults.Counter To 0 Step -1
                            decisionRelationshipResults.Weight(relCounter) = decisionRelationshipResults.Data5(relCounter)
                            decisionRelationshipResults.Data5(relCounter) = 0
                        Next
                        ' Job-21 weights are divided by 100; when compuLevel was positive, this
                        ' returns them to the scale the helper produced.
                        For relCounter = decisionRelationshipResults.Counter To 0 Step -1
                            charId = decisionRelationshipResults.Data1(relCounter)
                            charJob = CInt(Val(Me.game.Data.StringListObj(rCharList_stringListId).GetData(0, charId, 8)))
                            If charJob = 21 Then
                                decisionRelationshipResults.Weight(relCounter) = CInt(decisionRelationshipResults.Weight(relCounter) / 100)
                            End If
                        Next
                    End If
                    ' COMPUDEC stores the choice on which the job-21 objection costs the most
                    ' extra PP.
                    If compuDecisionId > 0 Then
                        Me.IO_AddHidden("COMPUDEC", compuDecisionId)
                    End If
                End If
            Next

            ' For each participant with a preferred choice, advice rows for that choice with
            ' column 4 of at most 1 are grouped and picked by talk code as in the intro; rows are
            ' used only when the participant's own weight for the choice is positive.
            For j = 0 To participants.Counter
                bestChoiceId = 0
                charId = participants.Id(j)
                bestChoiceId = participants.Data5(j)
                bestChoiceWeight = participants.Data4(j)
                If bestChoiceId > 0 Then
                    executeCheck = New SimpleStringList
                    OptionalDecisionVar = New SimpleStringList
                    For refI = 0 To Me.game.Data.StringListObj(rInfo_stringListId).Length
                        stringID = CInt(Val(Me.game.Data.StringListObj(rInfo_stringListId).Data(refI, 0)))
                        If stringID = bestChoiceId AndAlso decisionRelationshipResults.FindWeight(stringID, charId, -1, -1, -1, -1) > 0 Then
                            rowValue = CInt(Val(Me.game.Data.StringListObj(rInfo_stringListId).Data(refI, 1)))
                            rowValue2 = CInt(Val(Me.game.Data.StringListObj(rInfo_stringListId).Data(refI, 2)))
                            checkValue = CInt(Val(Me.game.Data.StringListObj(rInfo_stringListId).Data(refI, 4)))
                            If checkValue <= 1 Then
                                talkString = Me.game.Data.StringListObj(rInfo_stringListId).Data(refI, 3)
                                executeCheck.Add(talkString, rowValue, rowValue2, 0, 0, 0, 0, True, False)
                            End If
                        End If
                    Next
                    rowcount = -1
                    talkString = ""
                    If executeCheck.Counter > -1 Then
                        executeCheck.SortHighSpeed()
                        OptionalDecisionVar = New SimpleStringList
                        While executeCheck.Counter > -1
                            valueFound = False
                            If rowcount = -1 Or rowcount = executeCheck.Weight(0) Then
                                valueFound = True
                                OptionalDecisionVar.Add(executeCheck.Id(0), executeCheck.Data1(0), 0, 0, 0, 0, 0, True, False)
                                rowcount = executeCheck.Weight(0)
                                executeCheck.RemoveNr(0)
                            End If
                            If (executeCheck.Counter = -1 Or Not valueFound) And OptionalDecisionVar.Counter > -1 Then
                                tempInt = Me.Helper_GetCharacterTalkCode(OptionalDecisionVar, charId)
                                rowcount = -1
                                ' Here a talk code of 0 also adds nothing to the advice text.
                                If tempInt > 0 Then
                                    tempInt2 = OptionalDecisionVar.FindWeight(tempInt)
                                    If talkString.Length > 0 Then
                                        talkString += " "
                                    End If
                                    talkString += OptionalDecisionVar.Id(tempInt2)
                                End If
                                OptionalDecisionVar = New SimpleStringList
                            End If
                        End While
                    End If
                    ' Job-21 participants get their text through
                    ' republicaObj.CompuGivesFavorableAdviseString. criticalDecisions entries hold
                    ' the text as Id, the participant weight as Weight, the character in Data1,
                    ' the chosen weight in Data2 and the choice in Data3.
                    If talkString.Length > 0 Then
                        If participants.Data3(j) = 21 Then
                            talkString = republicaObj.CompuGivesFavorableAdviseString(talkString, storyId, bestChoiceId)
                        End If
                        criticalDecisions.Add(talkString, participants.Weight(j), charId, bestChoiceWeight, bestChoiceId, 0, 0, False, False)
                    End If
                End If
            Next

            ' Closing text under the last choice: kind 0 for eid 0, the leader for eid 2, the
            ' position for eid 1, the zone for eid 3, and kind 4 with the override character.
            checkString = ""
            subTextOffset -= 10
            If overrideCharId < 1 Then
                If eid = 0 Then
                    checkString = Me.Helper_TextExtro(0, -1)
                End If
                If eid = 2 Then
                    leaderCharId = CInt(Val(Me.game.Data.StringListObj(positionList_stringListId).GetData2(1, 30, 2, regId, 0))) 'get national leader
                    If leaderCharId < 1 Then
                        leaderCharId = CInt(Val(Me.game.Data.StringListObj(positionList_stringListId).GetData2(1, 32, 2, regId, 0))) 'get foreignMin
                    End If
                    If leaderCharId > 0 Then
                        checkString = Me.Helper_TextExtro(1, leaderCharId)
                    ElseIf charId < 1 Then
                        checkString = Me.Helper_TextExtro(0, -1)
                    End If
                End If
                If eid = 1 Then
                    checkString = Me.Helper_TextExtro(1, instance1id)
                End If
                If eid = 3 Then
                    checkString = Me.Helper_TextExtro(3, instance1id)
                End If
            Else
                checkString = Me.Helper_TextExtro(4, overrideCharId)
            End If
            If checkString.Length > 0 Then
                Me.IO_AddText(checkString, 0, subTextOffset, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            End If

            ' For eid 2, the target regime's character may add a leader quote: advice rows with
            ' column 4 equal to 2 for this story are grouped as in the intro, except that after a
            ' group's first entry only positive group numbers chain.
            If eid = 2 Then
                leaderCharId2 = Me.Helper_GetCharacterId(instance1id, 11, instance1id, 0, -1)
                If leaderCharId2 > -1 Then
                    rowcount = -1
                    talkString = ""
                    executeCheck = New SimpleStringList
                    For refI = 0 To Me.game.Data.StringListObj(rInfo_stringListId).Length
                        stringID = CInt(Val(Me.game.Data.StringListObj(rInfo_stringListId).Data(refI, 0)))
                        checkValue = CInt(Val(Me.game.Data.StringListObj(rInfo_stringListId).Data(refI, 4)))
                        If checkValue = 2 Then
                            tempInt = CInt(Val(Me.game.Data.StringListObj(storyRolls_stringListId).GetData(0, stringID, 1)))
                            If tempInt = storyId Then
                                rowValue = CInt(Val(Me.game.Data.StringListObj(rInfo_stringListId).Data(refI, 1)))
                                rowValue2 = CInt(Val(Me.game.Data.StringListObj(rInfo_stringListId).Data(refI, 2)))
                                talkString = Me.game.Data.StringListObj(rInfo_stringListId).Data(refI, 3)
                                executeCheck.Add(talkString, rowValue, rowValue2, stringID, 0, 0, 0, True, False)
                            End If
                        End If
                    Next
                    talkString = ""
                    If executeCheck.Counter > -1 Then
                        executeCheck.SortHighSpeed()
                        OptionalDecisionVar = New SimpleStringList
                        While executeCheck.Counter > -1
                            valueFound2 = False
                            If rowcount = -1 Or (rowcount = executeCheck.Weight(0) And executeCheck.Weight(0) > 0) Then
                                OptionalDecisionVar.Add(executeCheck.Id(0), executeCheck.Data1(0), 0, 0, 0, 0, 0, True, False)
                                rowcount = executeCheck.Weight(0)
                                executeCheck.RemoveNr(0)
                                valueFound2 = True
                            End If
                            If (executeCheck.Counter = -1 Or Not valueFound2) And OptionalDecisionVar.Counter > -1 Then
                                ' The talk code is chosen for the target regime's character rather
                                ' than the speaker.
                                tempInt = Me.Helper_GetCharacterTalkCode(OptionalDecisionVar, leaderCharId2)
                                rowcount = -1
                                If tempInt > -1 Then
                                    tempInt2 = OptionalDecisionVar.FindWeight(tempInt)
                                    If talkString.Length > 0 Then
                                        talkString += " "
                                    End If
                                    talkString += OptionalDecisionVar.Id(tempInt2)
                                End If
                                OptionalDecisionVar = New SimpleStringList
                            End If
                        End While
                        ' The leader quote gets weight 99999, which the portrait loop treats as a
                        ' speaker entry for its choice; it is left out when showInitialRoll was
                        ' set in the first pass.
                        If Not showInitialRoll Then
                            criticalDecisions.Add(talkString, 99999, leaderCharId2, 0, executeCheck.Data2(0), 0, 0, True, False)
                        End If
                    End If
                End If
            End If

            ' Layout restarts here: portraits are placed from buttonPress_y, and buttonOffset is
            ' the x of the next portrait, reset for each entry drawn.
            subTextOffset = 100
            buttonOffset = 575

            ' The order after ReverseSort decides which entry for a choice is drawn, since only
            ' the first one to draw a portrait marks the choice as done.
            criticalDecisions.ReverseSort()

            ' A choice without an entry gets an empty one with character -1, so the loop below
            ' still draws the other characters' portraits for it.
            For choiceCounter = 0 To choiceIds.Counter
                criticalDecisionCounter = 0
                For refI = 0 To criticalDecisions.Counter
                    If criticalDecisions.Data3(refI) = choiceIds.Id(choiceCounter) Then
                        criticalDecisionCounter = 1
                    End If
                Next
                If criticalDecisionCounter = 0 Then
                    criticalDecisions.Add("", 0, -1, 0, choiceIds.Id(choiceCounter), 0, 0, False, False)
                End If
            Next

            ' With politics, a job-21 character has one relation row set to 0 when all its rows
            ' score below 0, the score being weight times 10000 minus the choice's extra cost.
            ' Example: weights -3 (extra 2) and -1 (extra 5) score -30002 and -10005, so the -1
            ' row becomes 0 and its choice is stored as COMPU0REL.
            If boolHasPolitics And decisionRelationshipResults.Counter > -1 Then
                For relCounter = decisionRelationshipResults.Counter To 0 Step -1
                    charId = decisionRelationshipResults.Data1(relCounter)
                    charJob = CInt(Val(Me.game.Data.StringListObj(rCharList_stringListId).GetData(0, charId, 8)))
                    If charJob = 21 Then
                        'one pp only... pick highest one or negative one if no positive is present.
                        choiceLabel = -1
                        bestScore = -99999999
                        For k = 0 To decisionRelationshipResults.Counter
                            If decisionRelationshipResults.Data1(k) = decisionRelationshipResults.Data1(relCounter) Then
                                tempInt5 = decisionRelationshipResults.Weight(k) * 10000 - decSub_value(decisionRelationshipResults.Id(k))
                                If tempInt5 > bestScore Then
                                    bestScore = tempInt5
                                    choiceLabel = k
                                End If
                            End If
                        Next
                        If choiceLabel > -1 And bestScore < 0 Then
                            decisionRelationshipResults.Weight(choiceLabel) = 0
                            Me.IO_AddHidden("COMPU0REL", decisionRelationshipResults.Id(choiceLabel))
                        End If
                    End If
                Next
            End If

            ' Draws portraits and bubbles per entry. Here choiceCanBeTaken marks a choice whose
            ' portraits are drawn, so later entries for the same choice are skipped.
            For refI = 0 To criticalDecisions.Counter
                If Not choiceCanBeTaken(criticalDecisions.Data3(refI)) Then
                    truthValue = 1
                    buttonOffset = 0
                    bubbleText = ""
                    subOffsetOption = 63
                    ' An empty result list gets one placeholder row, so the scan below has a row
                    ' to match.
                    If decisionRelationshipResults.Counter = -1 Then
                        decisionRelationshipResults.Add(criticalDecisions.Data3(refI), 0, criticalDecisions.Data1(refI), 0, 0, 0, 0, True, False)
                    End If

                    ' The same magnitude sort as in the first pass, repeated for each entry drawn,
                    ' with job-21 weights scaled by 100 while it runs.
                    If boolHasPolitics Then
                        For relCounter = 0 To decisionRelationshipResults.Counter
                            charId = decisionRelationshipResults.Data1(relCounter)
                            charJob = CInt(Val(Me.game.Data.StringListObj(rCharList_stringListId).GetData(0, charId, 8)))
                            If charJob = 21 Then
                                pp_turn_cost = CInt(Val(Me.game.Data.StringListObj(rCharList_stringListId).GetData(0, charId, 20)))
                                compuCharId = charId
                                decisionRelationshipResults.Weight(relCounter) = decisionRelationshipResults.Weight(relCounter) * 100
                            End If
                        Next
                        For relCounter = 0 To decisionRelationshipResults.Counter
                            decisionRelationshipResults.Data5(relCounter) = decisionRelationshipResults.Weight(relCounter)
                            decisionRelationshipResults.Weight(relCounter) = Math.Abs(decisionRelationshipResults.Weight(relCounter))
                        Next
                        decisionRelationshipResults.ReverseSortHighSpeed(False)
                        For relCounter = 0 To decisionRelationshipResults.Counter
                            decisionRelationshipResults.Weight(relCounter) = decisionRelationshipResults.Data5(relCounter)
                            decisionRelationshipResults.Data5(relCounter) = 0
                        Next
                        For relCounter = 0 To decisionRelationshipResults.Counter
                            charId = decisionRelationshipResults.Data1(relCounter)
                            charJob = CInt(Val(Me.game.Data.StringListObj(rCharList_stringListId).GetData(0, charId, 8)))
                            If charJob = 21 Then
                                pp_turn_cost = CInt(Val(Me.game.Data.StringListObj(rCharList_stringListId).GetData(0, charId, 20)))
                                decisionRelationshipResults.Weight(relCounter) = CInt(decisionRelationshipResults.Weight(relCounter) / 100)
                            End If
                        Next
                    End If

                    ' truthValue is a phase counter: phase 1 looks for the entry's own speaker,
                    ' and phases 2 and up collect other characters with non-zero weight on the
                    ' same choice. Finding the speaker, or reaching the end without one, restarts
                    ' the scan at index 0 in phase 2. Portraits are drawn up to phase 7, so at
                    ' most one speaker and six others.
                    For instanceCounter4 = 0 To decisionRelationshipResults.Counter
                        ' Phase 1 matches the first row for a weight-99999 entry, or else the row
                        ' with the entry's character and choice; later phases match rows of the
                        ' choice with non-zero weight from other characters.
                        If ((truthValue = 1 And criticalDecisions.Weight(refI) >= 99999) Or ((truthValue = 1 And decisionRelationshipResults.Data1(instanceCounter4) = criticalDecisions.Data1(refI) And criticalDecisions.Data3(refI) = decisionRelationshipResults.Id(instanceCounter4)) Or (truthValue > 1 And Not (decisionRelationshipResults.Weight(instanceCounter4) = 0) And Not (decisionRelationshipResults.Data1(instanceCounter4) = criticalDecisions.Data1(refI)) And decisionRelationshipResults.Id(instanceCounter4) = criticalDecisions.Data3(refI)))) And truthValue <= 8 Then
                            If truthValue = 1 Then
                                charId = criticalDecisions.Data1(refI)
                            Else
                                charId = decisionRelationshipResults.Data1(instanceCounter4)
                            End If
                            ' Characters in subsets are not drawn, but the match still uses up a
                            ' phase.
                            If subsets.FindNr(charId, -1, -1, -1, -1, -1) > -1 Then
                                charId = 0
                            End If
                            If charId > 0 And truthValue <= 7 Then
                                ' A participant's organisation, if any, replaces the job title
                                ' with '<organisation> leader'.
                                participantNr = participants.FindNr(charId, -1, -1, -1, -1, -1)
                                org_id = 0
                                If participantNr > -1 Then
                                    org_id = participants.Data1(participantNr)
                                End If
                                j = participants.FindNr(charId, -1, -1, -1, -1, -1)
                                opinionText = ""
                                decisionCost = 0
                                If j > -1 Then
                                    ' The relation weight becomes a change measured on the
                                    ' participant's base: column 5 of the organisation row, or
                                    ' column 20 of the character row. Positive weights go through
                                    ' GetInversePercentage; negative ones give base times weight /
                                    ' 100. Example: base 40 and weight -25 give -10.
                                    decisionCost = decisionRelationshipResults.Weight(instanceCounter4)
                                    If participants.Data1(j) > 0 Then
                                        pp_turn_cost = CInt(Val(Me.game.Data.StringListObj(rOrg_stringListId).GetData(0, participants.Data1(j), 5)))
                                    Else
                                        pp_turn_cost = CInt(Val(Me.game.Data.StringListObj(rCharList_stringListId).GetData(0, participants.Id(j), 20)))
                                    End If
                                    If decisionCost > 0 Then
                                        decisionCost = GetInversePercentage(pp_turn_cost, decisionCost, 100)
                                    ElseIf decisionCost < 0 Then
                                        decisionCost = CInt(pp_turn_cost * decisionCost / 100)
                                    End If
                                    talkString = ""
                                    ' Opinion line: 'favors' or 'does not like', with the
                                    ' organisation and its leader when there is one and only the
                                    ' last name for job-21 participants, then 'Relational change =
                                    ' +6' or '= -10'. Changes at or below -9999 get no number
                                    ' line.
                                    If decisionCost > 0 Then
                                        opinionCount += 1
                                        favorCount += 1
                                        name_first = Me.game.Data.StringListObj(rCharList_stringListId).GetData(0, participants.Id(j), 3)
                                        name_last = Me.game.Data.StringListObj(rCharList_stringListId).GetData(0, participants.Id(j), 4)
                                        If participants.Data1(j) > 0 Then
                                            talkString = Me.game.Data.StringListObj(rOrg_stringListId).GetData(0, participants.Data1(j), 4) + " and their leader " + name_first + " " + name_last + " favor this decision."
                                        Else
                                            talkString = name_first + " " + name_last + " favors this decision."
                                            If participants.Data3(j) = 21 Then
                                                talkString = name_last + " favors this decision."
                                            End If
                                        End If
                                        If decisionCost > -9999 Then
                                            talkString += vbCrLf + "Relational change = "
                                        End If
                                        If decisionCost > 0 Then
                                            talkString += "+"
                                        End If
                                        If decisionCost > -9999 Then
                                            talkString += decisionCost.ToString()
                                        End If
                                    ElseIf decisionCost < 0 Then
                                        opinionCount += 1
                                        name_first = Me.game.Data.StringListObj(rCharList_stringListId).GetData(0, participants.Id(j), 3)
                                        name_last = Me.game.Data.StringListObj(rCharList_stringListId).GetData(0, participants.Id(j), 4)
                                        If participants.Data1(j) > 0 Then
                                            talkString = Me.game.Data.StringListObj(rOrg_stringListId).GetData(0, participants.Data1(j), 4) + " and their leader " + name_first + " " + name_last + " do not like this decision."
                                        Else
                                            talkString = name_first + " " + name_last + " does not like this decision."
                                            If participants.Data3(j) = 21 Then
                                                talkString = name_last + " does not like this decision."
                                            End If
                                        End If
                                        If decisionCost > -9999 Then
                                            talkString += vbCrLf + "Relational change = "
                                        End If
                                        If decisionCost > 0 Then
                                            talkString += "+"
                                        End If
                                        If decisionCost > -9999 Then
                                            talkString += decisionCost.ToString()
                                        End If
                                    End If
                                    opinionText = talkString
                                End If
                                ' Portrait y is the button y plus 49, plus 22 when the choice has
                                ' a roll line.
                                subTextOffset = buttonPress_y(criticalDecisions.Data3(refI)) + 3 + 46
                                If creatureOffset.FindWeight(criticalDecisions.Data3(refI), -1, -1, -1, -1, -1) > 0 Then
                                    subTextOffset += creatureOffset.FindWeight(criticalDecisions.Data3(refI), -1, -1, -1, -1, -1)
                                End If
                                ' Marks the choice as drawn, so later entries for it are skipped.
                                choiceCanBeTaken(criticalDecisions.Data3(refI)) = True
                                quoteText = criticalDecisions.Id(refI)
                                weight = criticalDecisions.Data2(refI)
                                stringID = charId
                                talkString = Me.game.Data.StringListObj(rCharList_stringListId).GetData(0, stringID, 2)
                                name_first = Me.game.Data.StringListObj(rCharList_stringListId).GetData(0, stringID, 3)
                                name_last = Me.game.Data.StringListObj(rCharList_stringListId).GetData(0, stringID, 4)
                                ' Column 5 of the character row is compared with regId: own-regime
                                ' characters get a bright frame and a click code carrying CHARID,
                                ' others a grey frame and none.
                                rowNr5 = CInt(Val(Me.game.Data.StringListObj(rCharList_stringListId).GetData(0, stringID, 5)))
                                If org_id < 1 Then
                                    jobTitle = Me.Helper_GetCharacterJobTitle(stringID, False, False)
                                Else
                                    jobTitle = Me.game.Data.StringListObj(rOrg_stringListId).GetData(0, org_id, 4) + " leader"
                                End If
                                checkString = ""
                                If talkString.Length > 0 Then
                                    checkString = checkString + talkString + " "
                                End If
                                ' Label: the optional column 2 text, the first initial, the last
                                ' name and the job title, e.g. '<title> A. <last>, <job title>';
                                ' job-21 characters show only the last name, and the opinion line
                                ' follows.
                                checkString = checkString + Left(name_first, 1) + ". " + name_last
                                checkString = checkString + ", " + jobTitle
                                If CInt(Val(Me.game.Data.StringListObj(rCharList_stringListId).GetData(0, stringID, 8))) = 21 Then
                                    checkString = name_last
                                End If
                                If opinionText.Length > 0 Then
                                    checkString = checkString + vbCrLf + opinionText
                                End If
                                criticalDecisionsNr = CheckGetEventByLib("SE_Present", 531, 0, 0)
                                If rowNr5 = regId Then
                                    Me.IO_AddEventPic(buttonOffset, subTextOffset, 66, 90, 10000 + Me.game.SE1_PORTRAITPAPER2, "", -1, 255, 255, 255, 255)
                                Else
                                    Me.IO_AddEventPic(buttonOffset, subTextOffset, 66, 90, 10000 + Me.game.SE1_PORTRAITPAPER2, "", -1, 155, 155, 155, 255)
                                End If
                                If rowNr5 = regId Then
                                    Me.Helper_AddPortraitUdsCode(stringID, buttonOffset + 3, subTextOffset + 4, 57, 80, regId, 0, "CHARID", charId, criticalDecisionsNr, False, checkString, "", decisionCost, 0)
                                Else
                                    Me.Helper_AddPortraitUdsCode(stringID, buttonOffset + 3, subTextOffset + 4, 57, 80, regId, 0, "", -1, -1, False, checkString, "", decisionCost, 0)
                                End If

                                ' Portraits are 68 pixels apart, and a bubble reserves 333 more.
                                buttonOffset += 68
                                ' The speaker's quote gets its placeholders filled, including
                                ' lower-case keys, then goes through Helper_Lookup and is wrapped
                                ' in single quotes.
                                If truthValue = 1 Then
                                    For relCounter = 0 To Me.game.Data.StringListObj(tempLogic_stringlistId).Length
                                        lookupString = Me.game.Data.StringListObj(tempLogic_stringlistId).Data(relCounter, 0)
                                        lookupValue = Me.game.Data.StringListObj(tempLogic_stringlistId).Data(relCounter, 1)
                                        If InStr(quoteText, "<" + lookupString + ">") > 0 Then
                                            quoteText = quoteText.Replace("<" + lookupString + ">", lookupValue)
                                        End If
                                        If InStr(quoteText, "<" + lookupString.ToLower() + ">") > 0 Then
                                            quoteText = quoteText.Replace("<" + lookupString.ToLower() + ">", lookupValue)
                                        End If
                                    Next
                                    quoteText = Me.Helper_Lookup(quoteText)
                                    quoteText = "'" + quoteText + "'"
                                    bubbleText = quoteText
                                    subOffsetOption = buttonOffset
                                    buttonOffset += 333
                                ElseIf bubbleText.Length < 1 And decisionCost < 0 Then
                                    For relCounter = 0 To criticalDecisions.Counter
                                        If criticalDecisions.Data1(relCounter) = charId Then
                                            charId = -1
                                        End If
                                    Next
                                    If charId > -1 Then
                                        popupReminder = New SimpleStringList
                                        ' j is a participant index here, because a negative
                                        ' decisionCost requires FindNr to have found the
                                        ' character. Job-21 participants get republicaObj lines
                                        ' with weights 12 and 1; others get a set chosen by loss:
                                        ' -17 or less, -10 or less, -5 or less, or any other
                                        ' negative value.
                                        If participants.Data3(j) = 21 Then
                                            popupReminder.Add(republicaObj.CompuGivesNegativeAdviseString("", decisionCost, storyId, decisionRelationshipResults.Id(instanceCounter4)), 12, 0, 0, 0, 0, 0, True, False)
                                            popupReminder.Add(republicaObj.CompuGivesNegativeAdviseString("", decisionCost, storyId, decisionRelationshipResults.Id(instanceCounter4)), 1, 0, 0, 0, 0, 0, True, False)
                                        ElseIf decisionCost <= -17 Then
                                            popupReminder.Add("Doing this would be a really bad idea.", 1, 0, 0, 0, 0, 0, True, False)
                                            popupReminder.Add("If bad ideas would grow on trees, this would be one of the biggest bad idea trees I have seen in a long while.", 2, 0, 0, 0, 0, 0, True, False)
                                            popupReminder.Add("I disrecommend this as strongly as I can.", 3, 0, 0, 0, 0, 0, True, False)
                                            popupReminder.Add("Boss! Do not do this. Its a very very bad idea.", 4, 0, 0, 0, 0, 0, True, False)
                                            popupReminder.Add("This would set our ship on a course to a harbour we do not wish to go to.", 5, 0, 0, 0, 0, 0, True, False)
                                            popupReminder.Add("In darkness we might dwell if our leaders lose their wits...", 6, 0, 0, 0, 0, 0, True, False)
                                            popupReminder.Add("Want to please me? Kick me in the nuts instead, please.", 7, 0, 0, 0, 0, 0, True, False)
                                            popupReminder.Add("This will hurt my interests a lot. Think twice!", 8, 0, 0, 0, 0, 0, True, False)
                                            popupReminder.Add("I cannot follow you if you choose this road...", 9, 0, 0, 0, 0, 0, True, False)
                                            popupReminder.Add("NUTS!", 10, 0, 0, 0, 0, 0, True, False)
                                            popupReminder.Add("I'd really really prefer we do not go here.", 11, 0, 0, 0, 0, 0, True, False)
                                            popupReminder.Add("It would be beyond paradoxal to do this. It would be.. Illogical!", 12, 0, 0, 0, 0, 0, True, False)
                                            popupReminder.Add("Hell no! Absolute no-no option.", 13, 0, 0, 0, 0, 0, True, False)
                                            popupReminder.Add("Ever tried to pet a enraged pussycat?", 14, 0, 0, 0, 0, 0, True, False)
                                            popupReminder.Add("You might be aware I normaly like philosophy and debate, but this option should not even be discussed!", 15, 0, 0, 0, 0, 0, True, False)
                                            popupReminder.Add("Just.. do NOT choose this option. Please... ", 16, 0, 0, 0, 0, 0, True, False)
                                            popupReminder.Add("I joined you to find glory. This path leads only to shame.", 17, 0, 0, 0, 0, 0, True, False)
                                        ElseIf decisionCost <= -10 Then
                                            popupReminder.Add("I vote against this option.", 1, 0, 0, 0, 0, 0, True, False)
                                            popupReminder.Add("This option has disaster written all over it...", 2, 0, 0, 0, 0, 0, True, False)
                                            popupReminder.Add("It really makes no sense to do this.", 3, 0, 0, 0, 0, 0, True, False)
                                            popupReminder.Add("Really big bad idea, boss.", 4, 0, 0, 0, 0, 0, True, False)
                                            popupReminder.Add("If you err... Err big? But better yet not to err at all.", 5, 0, 0, 0, 0, 0, True, False)
                                            popupReminder.Add("I could compose a poem on how unwise this idea is.", 6, 0, 0, 0, 0, 0, True, False)
                                            popupReminder.Add("This must be the most brilliant plan I have ever seen. NOT! not at all...", 7, 0, 0, 0, 0, 0, True, False)
                                            popupReminder.Add("This will do me no good at all.", 8, 0, 0, 0, 0, 0, True, False)
                                            popupReminder.Add("It would be hard to follow you on this road, sir.", 9, 0, 0, 0, 0, 0, True, False)
                                            popupReminder.Add("Can I veto this option? I should. Do NOT do this.", 10, 0, 0, 0, 0, 0, True, False)
                                            popupReminder.Add("Listen to me please. Do not do this if at all possible.", 11, 0, 0, 0, 0, 0, True, False)
                                            popupReminder.Add("It is beyond illogical. It would be paradoxal to do this.", 12, 0, 0, 0, 0, 0, True, False)
                                            popupReminder.Add("No way! This is truly a no-no.", 13, 0, 0, 0, 0, 0, True, False)
                                            popupReminder.Add("This option is really rubbing me the wrong way.", 14, 0, 0, 0, 0, 0, True, False)
                                            popupReminder.Add("Time to reflect. Think deep. And join me in the conclusion that this idea has no merit.", 15, 0, 0, 0, 0, 0, True, False)
                                            popupReminder.Add("This idea scares the wits out of me.", 16, 0, 0, 0, 0, 0, True, False)
                                            popupReminder.Add("Lets walk the road of glory instead, sir.", 17, 0, 0, 0, 0, 0, True, False)
                                        ElseIf decisionCost <= -5 Then
                                            popupReminder.Add("We should avoid doing this.", 1, 0, 0, 0, 0, 0, True, False)
                                            popupReminder.Add("Count me out.", 2, 0, 0, 0, 0, 0, True, False)
                                            popupReminder.Add("All evidence goes against this.", 3, 0, 0, 0, 0, 0, True, False)
                                            popupReminder.Add("Bad idea, boss.", 4, 0, 0, 0, 0, 0, True, False)
                                            popupReminder.Add("Don't err in choosing this option.", 5, 0, 0, 0, 0, 0, True, False)
                                            popupReminder.Add("Don't fly into a flame like a moth.", 6, 0, 0, 0, 0, 0, True, False)
                                            popupReminder.Add("If you want to lose my support, chosing this would be a great way to do it.", 7, 0, 0, 0, 0, 0, True, False)
                                            popupReminder.Add("How would this benefit me?", 8, 0, 0, 0, 0, 0, True, False)
                                            popupReminder.Add("I usually follow you, but this?", 9, 0, 0, 0, 0, 0, True, False)
                                            popupReminder.Add("Read my lips. Do NOT do this.", 10, 0, 0, 0, 0, 0, True, False)
                                            popupReminder.Add("I would much prefer not to go this way.", 11, 0, 0, 0, 0, 0, True, False)
                                            popupReminder.Add("Its illogical to do this.", 12, 0, 0, 0, 0, 0, True, False)
                                            popupReminder.Add("Come on man! We cannot even be seriously considering this option.", 13, 0, 0, 0, 0, 0, True, False)
                                            popupReminder.Add("Count my out, big man.", 14, 0, 0, 0, 0, 0, True, False)
                                            popupReminder.Add("Many paths are open to us, but this one should remain closed.", 15, 0, 0, 0, 0, 0, True, False)
                                            popupReminder.Add("I am afraid this will not go well.", 16, 0, 0, 0, 0, 0, True, False)
                                            popupReminder.Add("I see no glory here.", 17, 0, 0, 0, 0, 0, True, False)
                                        ElseIf decisionCost < 0 Then
                                            popupReminder.Add("Mmhhh....", 1, 0, 0, 0, 0, 0, True, False)
                                            popupReminder.Add("Nah. Dont like this.", 2, 0, 0, 0, 0, 0, True, False)
                                            popupReminder.Add("It ain't a clever choice.", 3, 0, 0, 0, 0, 0, True, False)
                                            popupReminder.Add("Not a good plan, sir.", 4, 0, 0, 0, 0, 0, True, False)
                                            popupReminder.Add("Lets try to avoid this if we can.", 5, 0, 0, 0, 0, 0, True, False)
                                            popupReminder.Add("It smells rotten, it smells foul, let's pass this option over.", 6, 0, 0, 0, 0, 0, True, False)
                                            popupReminder.Add("Don't try to impress me, going for this option.", 7, 0, 0, 0, 0, 0, True, False)
                                            popupReminder.Add("I don't see how this would help me.", 8, 0, 0, 0, 0, 0, True, False)
                                            popupReminder.Add("Maybe not, sir... maybe not.", 9, 0, 0, 0, 0, 0, True, False)
                                            popupReminder.Add("DONT do this.", 10, 0, 0, 0, 0, 0, True, False)
                                            popupReminder.Add("Behhh.. its hard to support you on this choice, sir.", 11, 0, 0, 0, 0, 0, True, False)
                                            popupReminder.Add("Its slightly illogical to choose to do this.", 12, 0, 0, 0, 0, 0, True, False)
                                            popupReminder.Add("Arghh. This will not help us.", 13, 0, 0, 0, 0, 0, True, False)
                                            popupReminder.Add("Hi hi. We are not going to do this, right?", 14, 0, 0, 0, 0, 0, True, False)
                                            popupReminder.Add("Is there really something like a small bad choice?", 15, 0, 0, 0, 0, 0, True, False)
                                            popupReminder.Add("Eh...", 16, 0, 0, 0, 0, 0, True, False)
                                            popupReminder.Add("If you must... if you must...", 17, 0, 0, 0, 0, 0, True, False)
                                        End If
                                        ' The talk code picks the line with that weight; when no
                                        ' line matches, 'Mmhhhhh...' is used.
                                        talkCode = Me.Helper_GetCharacterTalkCode(popupReminder, charId)
                                        If talkCode > -1 And popupReminder.FindWeight(talkCode) > -1 Then
                                            quoteText = "'" + popupReminder.Id(popupReminder.FindWeight(talkCode)) + "'"
                                        Else
                                            quoteText = "'Mmhhhhh...'"
                                        End If
                                        bubbleText = quoteText
                                        subOffsetOption = buttonOffset
                                        buttonOffset += 333
                                    End If
                                End If
                            End If
                            ' After a phase-1 match the scan restarts at index 0 for phase 2.
                            If truthValue = 1 Then
                                instanceCounter4 = -1
                            End If
                            truthValue += 1
                        End If
                        ' Phase 1 ending without a match also restarts the scan for phase 2.
                        If instanceCounter4 = decisionRelationshipResults.Counter And truthValue = 1 Then
                            truthValue = 2
                            instanceCounter4 = -1
                        End If
                    Next

                    ' The bubble sits at the button y plus 50, plus the roll line, starting at the
                    ' x reserved for it, with its text 17 pixels in and 270 wide.
                    If bubbleText.Length > 1 Then
                        subTextOffset = buttonPress_y(criticalDecisions.Data3(refI)) + 3 + 47
                        If creatureOffset.FindWeight(criticalDecisions.Data3(refI), -1, -1, -1, -1, -1) > 0 Then
                            subTextOffset += creatureOffset.FindWeight(criticalDecisions.Data3(refI), -1, -1, -1, -1, -1)
                        End If

                        IO_AddTemporaryPic(subOffsetOption, subTextOffset, 326, 86, "shadow/interface/cloudy.png", Color.FromArgb(255, 255, 255, 255), 0)
                        IO_AddText(bubbleText, subOffsetOption + 17, subTextOffset + 3, 270, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
                    Else
                        subTextOffset = buttonPress_y(criticalDecisions.Data3(refI)) + 3 + 47
                    End If
                End If
            Next

            ' cacheFlaggy receives a clone of tempLogic as it stands after drawing.
            cacheFlaggy = Me.game.Data.StringListObj(tempLogic_stringlistId).Clone()
        End If
    End Sub
End Class
