Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Runs the single action numbered t1 for event enr and passes the four parameters and
    ''' datastring to its handler. The numbers are grouped in blocks of twenty, so one call tests a
    ''' few block ranges and at most twenty equalities instead of every case. A number with no
    ''' handler does nothing and raises no error: 0 or below, 85 to 88, 335, and 363 and up. Action
    ''' 362 is the only one that runs two handlers.
    ''' </summary>
    Sub DoExec(ByVal enr As Integer, ByVal t1 As Integer, ByVal val1 As String, ByVal val2 As String, ByVal val3 As String, ByVal val4 As String, ByVal datastring As String)

        ' Only the first matching ElseIf range runs. A new action number must go in the block
        ' whose range covers it, or it is never reached. Inside a block the Ifs are independent.
        ' Because t1 is passed ByVal, no handler can change it, so at most one of them matches,
        ' except for 362.
        If t1 < 20 Then
            ' Any t1 below 20 lands here, including zero and negatives. Example: t1 = -4 passes
            ' the first range test, fails all nineteen equality tests below, and DoExec returns
            ' with nothing run. Once a block is entered, the later ElseIf ranges are never tested.
            ' A number that no If in its block matches cannot reach a handler in another block.
            If t1 = 1 Then ExecGiveRegimeResP(val1, val2, val3, val4, datastring)
            If t1 = 2 Then ExecMessage(val1, val2, val3, val4, datastring)
            If t1 = 3 Then ExecChangeDip(val1, val2, val3, val4, datastring)
            If t1 = 4 Then ExecSetWinner(val1, val2, val3, val4, datastring)
            If t1 = 5 Then ExecAddRegimeMorale(val1, val2, val3, val4, datastring)
            If t1 = 6 Then ExecAddUnit(val1, val2, val3, val4, datastring)
            If t1 = 7 Then ExecLoad(val1, val2, val3, val4, datastring)
            If t1 = 8 Then ExecSetSleep(val1, val2, val3, val4, datastring)
            If t1 = 9 Then ExecJoinRegime(val1, val2, val3, val4, datastring)
            If t1 = 10 Then ExecChangeProdMod(val1, val2, val3, val4, datastring)
            If t1 = 11 Then ExecMessage2(val1, val2, val3, val4, datastring)
            ' Action 12 receives enr in place of val1, so whatever val1 holds is not passed on.
            ' The handler gets the number of the event that is running it.
            If t1 = 12 Then ExecBlockEvent(enr, val2, val3, val4, datastring)
            ' Apart from action 12, every call in DoExec passes val1 as its first argument. In all
            ' calls, val2, val3 and val4 follow in the same order. Handlers therefore read their
            ' parameters by position, so swapping arguments in a call here would change which
            ' value each handler sees.
            If t1 = 13 Then ExecChangeRegimeName(val1, val2, val3, val4, datastring)
            If t1 = 14 Then ExecJoinArea(val1, val2, val3, val4, datastring)
            If t1 = 15 Then ExecDisbandUnits(val1, val2, val3, val4, datastring)
            If t1 = 16 Then ExecChangeDipBlock(val1, val2, val3, val4, datastring)
            If t1 = 17 Then ExecDoStructuralDammage(val1, val2, val3, val4, datastring)
            If t1 = 18 Then ExecSetLT(val1, val2, val3, val4, datastring)
            If t1 = 19 Then ExecSetSprite(val1, val2, val3, val4, datastring)

        ElseIf t1 < 40 Then
            ' Reached only for 20 through 39, because any t1 below 20 was taken by the first test.
            ' Example: t1 = 25 fails t1 < 20, passes t1 < 40, and is then compared with each of
            ' the twenty numbers in turn. Only the test for 25 calls a handler. The other nineteen
            ' tests still run after the match, because these are separate Ifs, not an ElseIf
            ' chain.
            If t1 = 20 Then ExecSetSlot(val1, val2, val3, val4, datastring)
            If t1 = 21 Then ExecChangecombatMod(val1, val2, val3, val4, datastring)
            If t1 = 22 Then ExecMoveModifier(val1, val2, val3, val4, datastring)
            If t1 = 23 Then ExecCombatModifier(val1, val2, val3, val4, datastring)
            If t1 = 24 Then ExecWheater(val1, val2, val3, val4, datastring)
            If t1 = 25 Then ExecChangeRiver(val1, val2, val3, val4, datastring)
            If t1 = 26 Then ExecChangeRoad(val1, val2, val3, val4, datastring)
            If t1 = 27 Then ExecChangeBridge(val1, val2, val3, val4, datastring)
            If t1 = 28 Then ExecChangeAIVP(val1, val2, val3, val4, datastring)
            If t1 = 29 Then ExecChangeLocType(val1, val2, val3, val4, datastring)
            If t1 = 30 Then ExecGiveSupply(val1, val2, val3, val4, datastring)
            If t1 = 31 Then ExecSetRulevar(val1, val2, val3, val4, datastring)
            If t1 = 32 Then ExecChangePeople(val1, val2, val3, val4, datastring)
            If t1 = 33 Then ExecGiveReinforcements(val1, val2, val3, val4, datastring)
            If t1 = 34 Then ExecGiveActionCard(val1, val2, val3, val4, datastring)
            If t1 = 35 Then ExecReadinessLoss(val1, val2, val3, val4, datastring)
            If t1 = 36 Then ExecAddHisActionCard(val1, val2, val3, val4, datastring)
            If t1 = 37 Then ExecRemoveHisActionCard(val1, val2, val3, val4, datastring)
            If t1 = 38 Then ExecHQPeopleConflict(val1, val2, val3, val4, datastring)
            If t1 = 39 Then ExecLTReadinessLoss(val1, val2, val3, val4, datastring)

        ElseIf t1 < 60 Then
            ' Covers 40 through 59. Example: t1 = 57 fails the range tests for 20 and 40 and
            ' passes t1 < 60 on the third test. ExecRemoveTroops is then the only handler called.
            ' A t1 of 40 costs as many comparisons as 59, because every If in the block is
            ' evaluated whichever one matches.
            If t1 = 40 Then ExecLTMoraleLoss(val1, val2, val3, val4, datastring)
            If t1 = 41 Then ExecSetItemCost(val1, val2, val3, val4, datastring)
            If t1 = 42 Then ExecSetBaseMorale(val1, val2, val3, val4, datastring)
            If t1 = 43 Then ExecSetVP(val1, val2, val3, val4, datastring)
            If t1 = 44 Then ExecRemoveActionCard(val1, val2, val3, val4, datastring)
            If t1 = 45 Then ExecAIConservative(val1, val2, val3, val4, datastring)
            If t1 = 46 Then ExecPlayActionCard(val1, val2, val3, val4, datastring)
            If t1 = 47 Then ExecExecuteEvent(val1, val2, val3, val4, datastring)
            If t1 = 48 Then ExecChangeActionCardName(val1, val2, val3, val4, datastring)
            If t1 = 49 Then ExecChangeActionCardCost(val1, val2, val3, val4, datastring)
            If t1 = 50 Then ExecReplaceLandscapeSprite(val1, val2, val3, val4, datastring)
            If t1 = 51 Then ExecDisableItemType(val1, val2, val3, val4, datastring)
            If t1 = 52 Then ExecMutateSFType(val1, val2, val3, val4, datastring)
            If t1 = 53 Then ExecSingleMutateSFType(val1, val2, val3, val4, datastring)
            If t1 = 54 Then ExecSingleMutateSFTypexy(val1, val2, val3, val4, datastring)
            If t1 = 55 Then ExecChangeASRange(val1, val2, val3, val4, datastring)
            If t1 = 56 Then ExecChangecombatModVS(val1, val2, val3, val4, datastring)
            If t1 = 57 Then ExecRemoveTroops(val1, val2, val3, val4, datastring)
            If t1 = 58 Then ExecRemoveTroopsByPeople(val1, val2, val3, val4, datastring)
            If t1 = 59 Then ExecRemoveTroopsByLowMorale(val1, val2, val3, val4, datastring)


        ElseIf t1 < 80 Then
            ' Covers 60 through 79. Each If tests one distinct number, so an action with a new
            ' number can be added anywhere inside the right block without changing other actions.
            ' If two Ifs in one block tested the same number, both handlers would run in the order
            ' they are written. That is how action 362 gets its two handlers.
            If t1 = 60 Then ExecSetLabel(val1, val2, val3, val4, datastring)
            If t1 = 61 Then ExecReadinessLossByArea(val1, val2, val3, val4, datastring)
            If t1 = 62 Then ExecOffensiveMod(val1, val2, val3, val4, datastring)
            If t1 = 63 Then ExecDefensiveMod(val1, val2, val3, val4, datastring)
            If t1 = 64 Then ExecOffensiveModByPeople(val1, val2, val3, val4, datastring)
            If t1 = 65 Then ExecDefensiveModByPeople(val1, val2, val3, val4, datastring)
            If t1 = 66 Then ExecOffensiveModByRegime(val1, val2, val3, val4, datastring)
            If t1 = 67 Then ExecDefensiveModByRegime(val1, val2, val3, val4, datastring)
            If t1 = 68 Then ExecSetResearch(val1, val2, val3, val4, datastring)
            If t1 = 69 Then ExecLoad_UnitTransfer(val1, val2, val3, val4, datastring)
            If t1 = 70 Then ExecLoad_ResearchTransfer(val1, val2, val3, val4, datastring)
            If t1 = 71 Then ExecLoad_LocTypeBuildable(val1, val2, val3, val4, datastring)
            If t1 = 72 Then ExecAreaSpreadOut(val1, val2, val3, val4, datastring)
            If t1 = 73 Then ExecLocDestruct(val1, val2, val3, val4, datastring)
            If t1 = 74 Then ExecSetResearchCost(val1, val2, val3, val4, datastring)
            If t1 = 75 Then ExecSetItemPeopleGroup(val1, val2, val3, val4, datastring)
            If t1 = 76 Then ExecCopyActionCard(val1, val2, val3, val4, datastring)
            If t1 = 77 Then ExecSetActionCard(val1, val2, val3, val4, datastring)
            If t1 = 78 Then ExecFlagsAsEventPics(val1, val2, val3, val4, datastring)
            If t1 = 79 Then ExecGetReconFrom(val1, val2, val3, val4, datastring)

        ElseIf t1 < 100 Then
            ' Covers 80 through 99, but only sixteen of those numbers have handlers. Example: t1 =
            ' 86 passes the fifth range test, fails all sixteen equality tests in this block, and
            ' DoExec returns without calling anything.
            If t1 = 80 Then ExecAddExperience(val1, val2, val3, val4, datastring)
            If t1 = 81 Then ExecMaxResearch(val1, val2, val3, val4, datastring)
            If t1 = 82 Then ExecHexActionCard(val1, val2, val3, val4, datastring)
            If t1 = 83 Then ExecHistoricalMove(val1, val2, val3, val4, datastring)
            If t1 = 84 Then ExecChangeAIPower(val1, val2, val3, val4, datastring)

            ' Numbers 85 through 88 have no handler and fall through without doing anything.
            If t1 = 89 Then ExecPlayEventWav(val1, val2, val3, val4, datastring)
            If t1 = 90 Then ExecChangeCampaignRoomBackground(val1, val2, val3, val4, datastring)
            If t1 = 91 Then ExecsetCampaignRoomtitle(val1, val2, val3, val4, datastring)
            If t1 = 92 Then ExecPlayEventbackgroundWav(val1, val2, val3, val4, datastring)
            If t1 = 93 Then ExecHistoricalUnitForAddUnit(val1, val2, val3, val4, datastring)
            If t1 = 94 Then ExecChangeAI(val1, val2, val3, val4, datastring)

            If t1 = 95 Then ExecUnitRdnModifier(val1, val2, val3, val4, datastring)
            If t1 = 96 Then ExecUnitMorModifier(val1, val2, val3, val4, datastring)
            If t1 = 97 Then ExecUnitXpModifier(val1, val2, val3, val4, datastring)
            If t1 = 98 Then ExecUnitApModifier(val1, val2, val3, val4, datastring)
            If t1 = 99 Then ExecUnitGiveTroops(val1, val2, val3, val4, datastring)

        ElseIf t1 < 120 Then
            ' Covers 100 through 119. The chain has no Else branch, so a t1 of 380 or more fails
            ' all nineteen range tests and nothing runs. An action numbered 380 or higher needs a
            ' new ElseIf range after the last one before any If for it can be reached.
            If t1 = 100 Then ExecUnitOffensiveBonus(val1, val2, val3, val4, datastring)
            If t1 = 101 Then ExecUnitDefensiveBonus(val1, val2, val3, val4, datastring)
            If t1 = 102 Then ExecUnitSelectable(val1, val2, val3, val4, datastring)
            If t1 = 103 Then Execmessagestyle(val1, val2, val3, val4, datastring)
            If t1 = 104 Then Execmessagenote2(val1, val2, val3, val4, datastring)
            If t1 = 105 Then ExecSetRelation(val1, val2, val3, val4, datastring)
            If t1 = 106 Then ExecAddRegime(val1, val2, val3, val4, datastring)
            If t1 = 107 Then ExecRemoveRegime(val1, val2, val3, val4, datastring)

            If t1 = 108 Then ExecAddOOB(val1, val2, val3, val4, datastring)
            If t1 = 109 Then ExecSetRegimeColor(val1, val2, val3, val4, datastring)
            If t1 = 110 Then ExecAddHistoricalUnit(val1, val2, val3, val4, datastring)
            If t1 = 111 Then ExecRemoveHistoricalUnit(val1, val2, val3, val4, datastring)

            If t1 = 112 Then ExecSetGameVar(val1, val2, val3, val4, datastring)
            If t1 = 113 Then ExecSetTempVar(val1, val2, val3, val4, datastring)
            If t1 = 114 Then ExecSetRegimeVar(val1, val2, val3, val4, datastring)
            If t1 = 115 Then ExecSetTempString(val1, val2, val3, val4, datastring)
            If t1 = 116 Then ExecSetStringList(val1, val2, val3, val4, datastring)
            If t1 = 117 Then ExecMoveRegimeUp(val1, val2, val3, val4, datastring)
            If t1 = 118 Then ExecSetRecon(val1, val2, val3, val4, datastring)
            If t1 = 119 Then ExecChangeCommanderSkill(val1, val2, val3, val4, datastring)

        ElseIf t1 < 140 Then
            ' Covers 120 through 139. DoExec does not parse, trim, check or convert val1 to val4
            ' or datastring. It hands the same String values to the handler, so empty strings,
            ' Nothing and non-numeric text all reach the handler as received. Any handling of such
            ' values happens there.
            If t1 = 120 Then ExecChangeCommanderTemp(val1, val2, val3, val4, datastring)
            If t1 = 121 Then ExecChangeCommanderDescript(val1, val2, val3, val4, datastring)
            If t1 = 122 Then ExecChangeCommanderOverlay(val1, val2, val3, val4, datastring)
            If t1 = 123 Then ExecCommanderAddDeckCard(val1, val2, val3, val4, datastring)
            If t1 = 124 Then ExecCommanderAddAutoEvent(val1, val2, val3, val4, datastring)
            If t1 = 125 Then ExecAddStringList(val1, val2, val3, val4, datastring)
            If t1 = 126 Then ExecAddStringListCells(val1, val2, val3, val4, datastring)
            If t1 = 127 Then ExecRemoveStringListRow(val1, val2, val3, val4, datastring)
            If t1 = 128 Then ExecRemoveStringListCol(val1, val2, val3, val4, datastring)
            If t1 = 129 Then ExecChangeAIDefense(val1, val2, val3, val4, datastring)

            If t1 = 130 Then ExecGiveCommanderXP(val1, val2, val3, val4, datastring)
            If t1 = 131 Then ExecCreateCommander(val1, val2, val3, val4, datastring)
            If t1 = 132 Then ExecMoveUnit(val1, val2, val3, val4, datastring)
            If t1 = 133 Then ExecChangeUnitRegime(val1, val2, val3, val4, datastring)
            If t1 = 134 Then ExecChangeLandscapeMovementCost(val1, val2, val3, val4, datastring)
            If t1 = 135 Then ExecModifyHitPoints(val1, val2, val3, val4, datastring)
            If t1 = 136 Then ExecModifyAirOverrule(val1, val2, val3, val4, datastring)
            If t1 = 137 Then ExecModifyEntrenchment(val1, val2, val3, val4, datastring)
            If t1 = 138 Then ExecModifySupplyStore(val1, val2, val3, val4, datastring)
            If t1 = 139 Then ExecModifyAttackScore(val1, val2, val3, val4, datastring)

        ElseIf t1 < 160 Then
            ' Covers 140 through 159, and all twenty numbers have handlers. Apart from actions 162
            ' and 233, no action in DoExec depends on enr to run, so these are chosen by t1 alone.
            If t1 = 140 Then ExecModifyUnitSupply(val1, val2, val3, val4, datastring)

            If t1 = 141 Then ExecRemoveUnit(val1, val2, val3, val4, datastring)
            If t1 = 142 Then ExecLoad_HistoricalTransfer(val1, val2, val3, val4, datastring)
            If t1 = 143 Then ExecRemoveTroopsByReinforcementType(val1, val2, val3, val4, datastring)
            If t1 = 144 Then ExecChangeCommander(val1, val2, val3, val4, datastring)
            If t1 = 145 Then ExecSetSupplyMatrix(val1, val2, val3, val4, datastring)
            If t1 = 146 Then ExecClearMatrix(val1, val2, val3, val4, datastring)
            If t1 = 147 Then ExecSetUnterRegime(val1, val2, val3, val4, datastring)
            If t1 = 148 Then ExecSetCardXY(val1, val2, val3, val4, datastring)
            If t1 = 149 Then ExecRemoveTroopsFromHistorical(val1, val2, val3, val4, datastring)
            If t1 = 150 Then ExecSetHistoricalCounter(val1, val2, val3, val4, datastring)

            If t1 = 151 Then ExecSetHistoricalUnitHQ(val1, val2, val3, val4, datastring)
            If t1 = 152 Then ExecAddAntiSupply(val1, val2, val3, val4, datastring)
            If t1 = 153 Then ExecChangeDate(val1, val2, val3, val4, datastring)
            If t1 = 154 Then ExecQuit(val1, val2, val3, val4, datastring)
            If t1 = 155 Then ExecAIStance(val1, val2, val3, val4, datastring)
            If t1 = 156 Then ExecReduceLandInitialEntrench(val1, val2, val3, val4, datastring)
            If t1 = 157 Then ExecSetSpecial(val1, val2, val3, val4, datastring)
            If t1 = 158 Then ExecReduceAntiStructural(val1, val2, val3, val4, datastring)
            If t1 = 159 Then ExecReduceTroops(val1, val2, val3, val4, datastring)

        ElseIf t1 < 180 Then
            ' Covers 160 through 179. Action 162 is the one number in this block with a second
            ' condition, on enr. It is therefore the only handler here that can be skipped even
            ' though t1 matches.
            If t1 = 160 Then ExecSFTypeHP(val1, val2, val3, val4, datastring)
            If t1 = 161 Then ExecSFTypePower(val1, val2, val3, val4, datastring)
            ' Action 162 runs only when enr is above -1. With a negative event number the whole
            ' action is skipped, including ExecCallFunction. When rule variable 966 is below 1,
            ' functioncall marks that a function call is in progress. fuctioncallsetbyenr keeps
            ' the event that started the outermost call, because nested calls find functioncall
            ' already True and leave the recorded event alone.
            If t1 = 162 And enr > -1 Then
                If game.Data.RuleVar(966) < 1 Then
                    If functioncall = False Then
                        ' Example with rule variable 966 at 0 and functioncall False: event 4 runs
                        ' action 162, so fuctioncallsetbyenr becomes 4 and functioncall turns
                        ' True. Both fields are set before ExecCallFunction starts, so everything
                        ' the call runs sees the flag already set.
                        fuctioncallsetbyenr = enr
                    End If
                    functioncall = True
                End If
                ' Runs whenever enr is above -1, whatever rule variable 966 holds. Only the flag
                ' bookkeeping around it depends on that rule variable.
                ExecCallFunction(val1, val2, val3, val4, datastring)
                ' The flag is cleared only when the returning call was made by the recorded event.
                ' Example: event 5 starts a call whose function runs event 9, and event 9 makes
                ' its own call. fuctioncallsetbyenr stays 5. When event 9's call returns, 9 is not
                ' 5, so the flag stays True. It clears when event 5's call returns. Matching is by
                ' event number, not by depth, so a nested call made again by event 5 also clears
                ' it when it returns. Rule variable 966 is read a second time here, so the clear
                ' follows its value after the call, not before.
                If game.Data.RuleVar(966) < 1 And enr = fuctioncallsetbyenr Then
                    ' Reached only if ExecCallFunction returns normally. If it raises an
                    ' exception, this clear is skipped: functioncall stays True and
                    ' fuctioncallsetbyenr keeps its event number. In DoExec, only this line and
                    ' the matching one for action 233 set the flag back to False. Example of the
                    ' second reading: rule variable 966 is 0 on entry, so the flag is set. If it
                    ' is 1 after the call, the clear test fails and the flag stays True.
                    functioncall = False
                End If
            End If
            ' A t1 of 162 with enr at -1 or below falls through here, because every remaining If
            ' in this block tests a different number. DoExec then returns having done nothing.
            If t1 = 163 Then ExecSFTypedescription(val1, val2, val3, val4, datastring)
            ' Actions 160 and 164 call the same handler with the same arguments.
            If t1 = 164 Then ExecSFTypeHP(val1, val2, val3, val4, datastring)
            If t1 = 165 Then ExecSFTypeMoveType(val1, val2, val3, val4, datastring)
            If t1 = 166 Then ExecSFTypeMoveRedux(val1, val2, val3, val4, datastring)
            If t1 = 167 Then ExecSFTypeModelLastState(val1, val2, val3, val4, datastring)
            If t1 = 168 Then ExecSFTypelogo(val1, val2, val3, val4, datastring)
            If t1 = 169 Then ExecItemTypeCost(val1, val2, val3, val4, datastring)

            If t1 = 170 Then ExecSFTypeFuelUse(val1, val2, val3, val4, datastring)
            If t1 = 171 Then ExecSetRegimePeople(val1, val2, val3, val4, datastring)
            If t1 = 172 Then ExecSetHQ(val1, val2, val3, val4, datastring)
            If t1 = 173 Then ExecSetMatrix(val1, val2, val3, val4, datastring)
            If t1 = 174 Then ExecSetHexOwner(val1, val2, val3, val4, datastring)
            If t1 = 175 Then ExecRewardPowerOn(val1, val2, val3, val4, datastring)
            If t1 = 176 Then ExecRemoveSpecificUnit(val1, val2, val3, val4, datastring)
            If t1 = 177 Then ExecSetTurnString(val1, val2, val3, val4, datastring)
            If t1 = 178 Then ExecSetRound(val1, val2, val3, val4, datastring)
            If t1 = 179 Then ExecSortStringList(val1, val2, val3, val4, datastring)

        ElseIf t1 < 200 Then
            ' Covers 180 through 199. Example: t1 = 199 fails the range tests for 20, 40 and so on
            ' up to 180, then passes t1 < 200 on the tenth range test. It then goes through ten
            ' equality tests, and only the last one, for 199, calls ExecMutateRandomSFType.
            If t1 = 180 Then ExecChangeUnitEntrenchment(val1, val2, val3, val4, datastring)
            If t1 = 181 Then ExecSetSFTypeVar(val1, val2, val3, val4, datastring)
            If t1 = 182 Then ExecHistoricalToGroup(val1, val2, val3, val4, datastring)
            If t1 = 183 Then ExecMoveHistoricalUnit(val1, val2, val3, val4, datastring)
            If t1 = 184 Then ExecSetProduction(val1, val2, val3, val4, datastring)
            If t1 = 185 Then ExecSetUnitName(val1, val2, val3, val4, datastring)
            If t1 = 186 Then ExecDateMode(val1, val2, val3, val4, datastring)
            If t1 = 187 Then ExecUnitPeopleModify(val1, val2, val3, val4, datastring)
            If t1 = 188 Then ExecSetUnitSelected(val1, val2, val3, val4, datastring)
            If t1 = 189 Then ExecAIAutoChangeProd(val1, val2, val3, val4, datastring)

            If t1 = 190 Then ExecAICombatMoveMod(val1, val2, val3, val4, datastring)
            If t1 = 191 Then ExecAIChangeRoleScore(val1, val2, val3, val4, datastring)
            If t1 = 192 Then ExecChangeSystemGfx(val1, val2, val3, val4, datastring)
            If t1 = 193 Then ExecAIResourceComplient(val1, val2, val3, val4, datastring)
            If t1 = 194 Then ExecChangeDipOffer(val1, val2, val3, val4, datastring)
            If t1 = 195 Then ExecChangeProdMod2(val1, val2, val3, val4, datastring)
            If t1 = 196 Then ExecLocTypeStats(val1, val2, val3, val4, datastring)
            If t1 = 197 Then ExecSetLabel2(val1, val2, val3, val4, datastring)
            If t1 = 198 Then ExecClearAllLabels(val1, val2, val3, val4, datastring)
            If t1 = 199 Then ExecMutateRandomSFType(val1, val2, val3, val4, datastring)
        ElseIf t1 < 220 Then
            ' Covers 200 through 219, all with handlers. Actions such as 201, 205, 206, 207 and
            ' 210 call their own separately named methods. DoExec never routes one of these
            ' numbers to the handler of a lower-numbered action with a similar name.
            If t1 = 200 Then ExecRemoveTroopsGlobal(val1, val2, val3, val4, datastring)

            If t1 = 201 Then ExecGiveReinforcements2(val1, val2, val3, val4, datastring)
            If t1 = 202 Then ExecSetMoveMatrix(val1, val2, val3, val4, datastring)
            If t1 = 203 Then ExecSetHisVar(val1, val2, val3, val4, datastring)
            If t1 = 204 Then ExecRemoveHisVar(val1, val2, val3, val4, datastring)
            If t1 = 205 Then ExecCommanderAddDeckCard2(val1, val2, val3, val4, datastring)
            If t1 = 206 Then ExecCommanderAddAutoEvent2(val1, val2, val3, val4, datastring)
            If t1 = 207 Then ExecSetRecon2(val1, val2, val3, val4, datastring)
            If t1 = 208 Then ExecSetPool(val1, val2, val3, val4, datastring)
            If t1 = 209 Then ExecClearCommander(val1, val2, val3, val4, datastring)
            If t1 = 210 Then ExecChangeCommanderSkill2(val1, val2, val3, val4, datastring)
            If t1 = 211 Then ExecSwitchModel(val1, val2, val3, val4, datastring)
            If t1 = 212 Then ExecClearStringList(val1, val2, val3, val4, datastring)
            If t1 = 213 Then ExecSetPeopleMorale(val1, val2, val3, val4, datastring)
            If t1 = 214 Then ExecSetTacticalScript(val1, val2, val3, val4, datastring)
            If t1 = 215 Then ExecActionCardText(val1, val2, val3, val4, datastring)
            If t1 = 216 Then ExecSetUnitCap(val1, val2, val3, val4, datastring)
            If t1 = 217 Then ExecRemoveTroopsHistorical(val1, val2, val3, val4, datastring)
            If t1 = 218 Then ExecSetHistoricalUnitOwner(val1, val2, val3, val4, datastring)
            If t1 = 219 Then ExecSetPbemPlayer(val1, val2, val3, val4, datastring)
        ElseIf t1 < 240 Then
            ' Covers 220 through 239. Action 233 is the only one here with a condition on enr.
            ' With enr at -1 or below, a t1 of 233 matches no other If in the block, so nothing
            ' runs.
            If t1 = 220 Then ExecSetPbemDrawGame(val1, val2, val3, val4, datastring)
            If t1 = 221 Then ExecRemoveSupplyHistorical(val1, val2, val3, val4, datastring)
            If t1 = 222 Then ExecSetIntercept(val1, val2, val3, val4, datastring)
            If t1 = 223 Then ExecHistoricalMaxRecruit(val1, val2, val3, val4, datastring)
            If t1 = 224 Then ExecHistoricalUnitType(val1, val2, val3, val4, datastring)
            If t1 = 225 Then ExecChangeDate2(val1, val2, val3, val4, datastring)
            If t1 = 226 Then ExecSetAllUnitsReady(val1, val2, val3, val4, datastring)
            If t1 = 227 Then ExecRemoveActiveOfficersFromStringlist(val1, val2, val3, val4, datastring)
            If t1 = 228 Then ExecMutateRandomSFTypeUnderHis(val1, val2, val3, val4, datastring)
            If t1 = 229 Then ExecRemovePeopleOfficersFromStringlist(val1, val2, val3, val4, datastring)
            If t1 = 230 Then ExecRemoveOfficerFromPool(val1, val2, val3, val4, datastring)
            If t1 = 231 Then ExecSetStockpile(val1, val2, val3, val4, datastring)
            If t1 = 232 Then ExecSetRegimeFerryEff(val1, val2, val3, val4, datastring)
            ' This uses the same bookkeeping as action 162 and shares functioncall and
            ' fuctioncallsetbyenr with it. Plain function calls and library function calls
            ' therefore form one tracked chain. A library call inside a plain call, or the
            ' reverse, leaves the outer event recorded and does not clear the flag on its own
            ' return.
            If t1 = 233 And enr > -1 Then
                If game.Data.RuleVar(966) < 1 Then
                    If functioncall = False Then
                        fuctioncallsetbyenr = enr
                    End If
                    functioncall = True
                End If
                ' Like action 162, this runs whenever enr is above -1, regardless of rule variable
                ' 966.
                ExecCallFunctionByLibrary(val1, val2, val3, val4, datastring)
                ' The clear follows the same rules as for action 162. Rule variable 966 is read
                ' again after ExecCallFunctionByLibrary returns, and enr must equal the recorded
                ' event. An exception from the handler skips this step and leaves functioncall
                ' True.
                If game.Data.RuleVar(966) < 1 And enr = fuctioncallsetbyenr Then
                    functioncall = False
                End If
            End If
            ' Actions 234, 235 and 236 each call their own handler. DoExec does not forward them
            ' to the handlers of actions 139 or 135, despite the similar names.
            If t1 = 234 Then ExecModifyAttackScore2(val1, val2, val3, val4, datastring)
            If t1 = 235 Then ExecModifyHitPoints2(val1, val2, val3, val4, datastring)
            If t1 = 236 Then ExecModifyAttackScore3(val1, val2, val3, val4, datastring)
            If t1 = 237 Then ExecSetLibvar(val1, val2, val3, val4, datastring)
            If t1 = 238 Then ExecSetHexLibvar(val1, val2, val3, val4, datastring)
            If t1 = 239 Then ExecSetDynamicMessage(val1, val2, val3, val4, datastring)
        ElseIf t1 < 260 Then
            ' Covers 240 through 259, all with handlers. Example: t1 = 245 fails twelve range
            ' tests and passes t1 < 260 on the thirteenth. It is then compared with the twenty
            ' numbers of this block, and only ExecAppendTempString is called.
            If t1 = 240 Then ExecSetMessageNameAndGroup(val1, val2, val3, val4, datastring)
            If t1 = 241 Then ExecSetHisVar2(val1, val2, val3, val4, datastring)
            If t1 = 242 Then ExecSetHisLibVar(val1, val2, val3, val4, datastring)
            If t1 = 243 Then ExecUnitOnTop(val1, val2, val3, val4, datastring)
            If t1 = 244 Then ExecSetGroupName(val1, val2, val3, val4, datastring)

            If t1 = 245 Then ExecAppendTempString(val1, val2, val3, val4, datastring)
            If t1 = 246 Then ExecSetUnitStandingOrders(val1, val2, val3, val4, datastring)
            If t1 = 247 Then ExecClearSpecialTypes(val1, val2, val3, val4, datastring)
            If t1 = 248 Then ExecSetExtraTab(val1, val2, val3, val4, datastring)
            If t1 = 249 Then ExecSetCardQuickButton(val1, val2, val3, val4, datastring)
            If t1 = 250 Then ExecSetSmallLabel(val1, val2, val3, val4, datastring)
            If t1 = 251 Then ExecSetHistoricalName(val1, val2, val3, val4, datastring)
            If t1 = 252 Then ExecPlayEventbackgroundWav2(val1, val2, val3, val4, datastring)
            If t1 = 253 Then ExecActionCardCategory(val1, val2, val3, val4, datastring)
            If t1 = 254 Then ExecDeleteActionCard(val1, val2, val3, val4, datastring)

            If t1 = 255 Then ExecReplaceActionCardEventPic(val1, val2, val3, val4, datastring)
            If t1 = 256 Then ExecSFTypeDeathOnMakeHit(val1, val2, val3, val4, datastring)
            If t1 = 257 Then ExecWritePDF(val1, val2, val3, val4, datastring)
            If t1 = 258 Then ExecGiveSupplyDisperse(val1, val2, val3, val4, datastring)
            If t1 = 259 Then ExecChangeRoadTypeMovementCost(val1, val2, val3, val4, datastring)
        ElseIf t1 < 280 Then
            ' Covers 260 through 279, all with handlers. This method is what ties each number to a
            ' handler. Renumbering an action here changes which t1 value a caller must pass to
            ' reach that handler.
            If t1 = 260 Then ExecExportStringList(val1, val2, val3, val4, datastring)
            If t1 = 261 Then ExecMetric(val1, val2, val3, val4, datastring)
            If t1 = 262 Then ExecKey(val1, val2, val3, val4, datastring)
            If t1 = 263 Then ExecKeyAdd(val1, val2, val3, val4, datastring)
            If t1 = 264 Then ExecSetUDStabText(val1, val2, val3, val4, datastring)
            If t1 = 265 Then ExecKeyAddNumeric(val1, val2, val3, val4, datastring)
            If t1 = 266 Then ExecSetUDSpopupText(val1, val2, val3, val4, datastring)
            If t1 = 267 Then ExecSetInterfaceCue(val1, val2, val3, val4, datastring)
            If t1 = 268 Then ExecNewMapSize(val1, val2, val3, val4, datastring)
            If t1 = 269 Then ExecCopyHextoArea(val1, val2, val3, val4, datastring)

            If t1 = 270 Then ExecCopyAreaToHex(val1, val2, val3, val4, datastring)
            If t1 = 271 Then ExecCopyAreaToArea(val1, val2, val3, val4, datastring)
            If t1 = 272 Then ExecAreaSet(val1, val2, val3, val4, datastring)
            If t1 = 273 Then ExecAreaAdd(val1, val2, val3, val4, datastring)
            If t1 = 274 Then ExecAreaExpand(val1, val2, val3, val4, datastring)
            If t1 = 275 Then ExecAreaRangeChange(val1, val2, val3, val4, datastring)
            If t1 = 276 Then ExecAreaToStringlist(val1, val2, val3, val4, datastring)
            If t1 = 277 Then ExecAreaFindBorders(val1, val2, val3, val4, datastring)
            If t1 = 278 Then ExecScreenshot(val1, val2, val3, val4, datastring)
            If t1 = 279 Then ExecSetHistoricalSmallGfx(val1, val2, val3, val4, datastring)
        ElseIf t1 < 300 Then
            ' Covers 280 through 299, all with handlers. DoExec runs one action per call, so
            ' running 292 and then 293 takes two calls, made in whatever order the caller chooses.
            If t1 = 280 Then ExecSetStringListQuick(val1, val2, val3, val4, datastring)
            If t1 = 281 Then ExecAreaJoin(val1, val2, val3, val4, datastring)
            If t1 = 282 Then ExecAreaBlur(val1, val2, val3, val4, datastring)
            If t1 = 283 Then ExecPopup(val1, val2, val3, val4, datastring)
            If t1 = 284 Then ExecAreaBlur2(val1, val2, val3, val4, datastring)
            If t1 = 285 Then ExecAreaDivide(val1, val2, val3, val4, datastring)
            If t1 = 286 Then ExecSetStringPart(val1, val2, val3, val4, datastring)
            If t1 = 287 Then ExecStringPartAdd(val1, val2, val3, val4, datastring)
            If t1 = 288 Then ExecSetShrowd(val1, val2, val3, val4, datastring)
            If t1 = 289 Then ExecAreaMinMax(val1, val2, val3, val4, datastring)
            If t1 = 290 Then ExecAreaRandomize(val1, val2, val3, val4, datastring)
            If t1 = 291 Then ExecSetHistoricalColor(val1, val2, val3, val4, datastring)
            If t1 = 292 Then ExecMakeErosionAndRainMap(val1, val2, val3, val4, datastring)
            If t1 = 293 Then ExecMakeHeightMapBasedOnTectonics(val1, val2, val3, val4, datastring)
            If t1 = 294 Then ExecMakeMountainBasedOnCorrectHeight(val1, val2, val3, val4, datastring)
            If t1 = 295 Then ExecMakeVegetation(val1, val2, val3, val4, datastring)
            If t1 = 296 Then ExecMakeZones(val1, val2, val3, val4, datastring)
            If t1 = 297 Then ExecMakeBiosphereAndAtmosphere(val1, val2, val3, val4, datastring)
            If t1 = 298 Then ExecCopyStringList(val1, val2, val3, val4, datastring)
            If t1 = 299 Then ExecMakeBiosphereDetail(val1, val2, val3, val4, datastring)

        ElseIf t1 < 320 Then
            ' Covers 300 through 319, all with handlers. The range chain grows with the number: t1
            ' = 310 fails fifteen range tests and passes t1 < 320 on the sixteenth. Only then do
            ' the twenty equality tests start.
            If t1 = 300 Then ExecMakeBiosphereSimulation(val1, val2, val3, val4, datastring)
            If t1 = 301 Then ExecMakeColonyLanding(val1, val2, val3, val4, datastring)
            If t1 = 302 Then ExecMakeColonyHistory(val1, val2, val3, val4, datastring)
            If t1 = 303 Then ExecMakeDissolutionHistory(val1, val2, val3, val4, datastring)
            If t1 = 304 Then ExecMakeSurvivors(val1, val2, val3, val4, datastring)
            If t1 = 305 Then ExecSetUDSbottomText(val1, val2, val3, val4, datastring)
            If t1 = 306 Then ExecLocationHQ(val1, val2, val3, val4, datastring)
            If t1 = 307 Then ExecSetHistoricalRegime(val1, val2, val3, val4, datastring)
            If t1 = 308 Then ExecSetLocationItem(val1, val2, val3, val4, datastring)
            If t1 = 309 Then ExecSetUnitItem(val1, val2, val3, val4, datastring)
            If t1 = 310 Then ExecDoubleKey(val1, val2, val3, val4, datastring)
            If t1 = 311 Then ExecDoubleKeyAdd(val1, val2, val3, val4, datastring)
            If t1 = 312 Then ExecClearLIS(val1, val2, val3, val4, datastring)
            If t1 = 313 Then ExecSetLIS(val1, val2, val3, val4, datastring)
            If t1 = 314 Then ExecSetLISfreeAP(val1, val2, val3, val4, datastring)
            If t1 = 315 Then ExecMakeListForLocationRequests(val1, val2, val3, val4, datastring)
            If t1 = 316 Then ExecMakeListForLocationReturns(val1, val2, val3, val4, datastring)
            If t1 = 317 Then ExecMakeFreeLocationReturns(val1, val2, val3, val4, datastring)
            If t1 = 318 Then ExecMakeProduction(val1, val2, val3, val4, datastring)
            If t1 = 319 Then ExecMakeZoneEconomy(val1, val2, val3, val4, datastring)
        ElseIf t1 < 340 Then
            ' Covers 320 through 339, and only 335 lacks a handler. Example: t1 = 335 passes t1 <
            ' 340 on the seventeenth range test. It then fails all nineteen equality tests in this
            ' block and returns without effect.
            If t1 = 320 Then ExecMakeAssetPresentation(val1, val2, val3, val4, datastring)
            If t1 = 321 Then ExecHardcodedScript(val1, val2, val3, val4, datastring)
            If t1 = 322 Then ExecMakeUnitUpkeepCheck(val1, val2, val3, val4, datastring)
            If t1 = 323 Then ExecMakeListForUnitRequests(val1, val2, val3, val4, datastring)
            If t1 = 324 Then ExecMakeFreeUnitSupply(val1, val2, val3, val4, datastring)
            ' Visual Basic identifiers are not case-sensitive. The lower-case spelling of
            ' execRemoveLIS here, and of execHardcodedDecision for action 331, still calls the
            ' method however its declaration capitalizes it.
            If t1 = 325 Then execRemoveLIS(val1, val2, val3, val4, datastring)
            If t1 = 326 Then ExecMakeResetForRandom(val1, val2, val3, val4, datastring)
            If t1 = 327 Then ExecMakeCustomRandomPage(val1, val2, val3, val4, datastring)
            If t1 = 328 Then ExecMakeStoryGeneration(val1, val2, val3, val4, datastring)
            If t1 = 329 Then ExecHardcodedStory(val1, val2, val3, val4, datastring)
            If t1 = 330 Then ExecSetDssDominant(val1, val2, val3, val4, datastring)

            If t1 = 331 Then execHardcodedDecision(val1, val2, val3, val4, datastring)
            If t1 = 332 Then ExecMakeStartOfRound(val1, val2, val3, val4, datastring)
            If t1 = 333 Then ExecMakeCloseTurn(val1, val2, val3, val4, datastring)
            If t1 = 334 Then ExecMakeStartTurn(val1, val2, val3, val4, datastring)
            ' Number 335 has no handler in this block.
            If t1 = 336 Then ExecSFTypeFav(val1, val2, val3, val4, datastring)
            If t1 = 337 Then ExecSFTypeArtPower(val1, val2, val3, val4, datastring)
            If t1 = 338 Then ExecSFTypeStat(val1, val2, val3, val4, datastring)
            If t1 = 339 Then ExecSFTypeLandscapeMod(val1, val2, val3, val4, datastring)
        ElseIf t1 < 360 Then
            ' Covers 340 through 359, and every one of those twenty numbers has a handler, even
            ' though the Ifs are written out of numeric order.
            If t1 = 340 Then ExecSFTypeSetName(val1, val2, val3, val4, datastring)
            If t1 = 341 Then ExecSFTypReinforcement(val1, val2, val3, val4, datastring)
            ' These cases are not in numeric order. Each one tests a distinct number, so the order
            ' does not change which handler runs.
            If t1 = 343 Then ExecSetLogic(val1, val2, val3, val4, datastring)
            If t1 = 349 Then ExecSuperImposeMessage(val1, val2, val3, val4, datastring)
            If t1 = 342 Then ExecCustomDataImport(val1, val2, val3, val4, datastring)
            If t1 = 344 Then ExecSetWholeLIS(val1, val2, val3, val4, datastring)
            If t1 = 345 Then ExecMakeLateStartTurn(val1, val2, val3, val4, datastring)
            ' ExecHardcodedSet takes a sixth argument, and this path always passes -1 for it.
            If t1 = 346 Then ExecHardcodedSet(val1, val2, val3, val4, datastring, -1)
            If t1 = 347 Then ExecMakeEarlyCinematics(val1, val2, val3, val4, datastring)
            If t1 = 348 Then ExecMakeLoadGameEarly(val1, val2, val3, val4, datastring)
            If t1 = 352 Then ExecMakeHardcodedSFTypeMods(val1, val2, val3, val4, datastring)
            If t1 = 357 Then ExecUdsFileOps(val1, val2, val3, val4, datastring)

            ' The handlers for 350, 351 and 353 take only the four parameters. datastring is not
            ' passed to them.
            If t1 = 350 Then ExecHardcodedDC(val1, val2, val3, val4)
            If t1 = 351 Then ExecLocStats(val1, val2, val3, val4)
            If t1 = 353 Then ExecChangeUnitStat(val1, val2, val3, val4)
            ' From action 354 onward, the calls again pass datastring as the fifth argument.
            If t1 = 354 Then ExecChangeLocType2(val1, val2, val3, val4, datastring)
            If t1 = 355 Then ExecGiveFuel(val1, val2, val3, val4, datastring)
            If t1 = 356 Then ExecMoveTypeTransportType(val1, val2, val3, val4, datastring)
            If t1 = 358 Then ExecRegimeSetting(val1, val2, val3, val4, datastring)
            If t1 = 359 Then ExecModifyUnitSupplyFuel(val1, val2, val3, val4, datastring)
        ElseIf t1 < 380 Then
            ' Covers 360 through 379, though only 360, 361 and 362 have handlers. Example: t1 =
            ' 370 passes t1 < 380 on the nineteenth and last range test. It fails the four
            ' equality tests below and returns with nothing run.
            If t1 = 360 Then ExecAddUnitTextLog(val1, val2, val3, val4, datastring)
            If t1 = 361 Then ExecInitialDataCache(val1, val2, val3, val4, datastring)
            ' Action 362 runs both handlers with the same parameters: republicaObj's first, then
            ' ExecAddNoteToMes. The second runs after the first has finished, so it sees whatever
            ' state the first left behind.
            If t1 = 362 Then republicaObj.ExecHardcodedSET(val1, val2, val3, val4, datastring)
            ' Each of these two lines tests t1 on its own, so both must keep the number 362 for
            ' the pair to run together. Changing the number on one of them would split them into
            ' two separate actions. If the first call raises an exception, ExecAddNoteToMes is not
            ' reached.
            If t1 = 362 Then ExecAddNoteToMes(val1, val2, val3, val4, datastring)
        End If
    End Sub
End Class
