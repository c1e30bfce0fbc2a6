' Runs one pass of the Syndic Computer event for regime regId. It reads that regime's stored
' cooldowns, pending event type, computer level and decision from the region event list. For human
' regimes it may first fill in council vote rows. It then checks the unplug, install and upgrade
' triggers, in that order, and resolves any pending event. Last, it writes the cooldown, type,
' level and decision back. A trigger sets showBuildingEventTriggered, which blocks resolution in
' the same call, so a human's event is resolved on a later call from the stored decision. With
' useAi the flag is cleared before resolution, so the AI's event is accepted in the same call.
Partial Public Class RepublicaClass

    Public Sub SyndicLevelEvent(regId As Integer, Optional ByVal useAi As Boolean = False)
        ' Most of the string lists below are found through this key plus a numeric id, so every
        ' lookup shares one data set.
        Dim stringListKey As String = "SE_Data"
        'event types
        Dim stringListRegimesId As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(stringListKey, 200, 0, 0))
        Dim stringListRegimeRelationsEventID As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(stringListKey, 143, 0, 0))
        Dim stringListRegimeRegionEventID As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(stringListKey, 210, 0, 0))
        Dim stringListForumId As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(stringListKey, 306, 0, 0))
        'politics
        Dim stringListPoliticsEnacetedEventsId As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Politics", 572, 0, 0))
        Dim stringListPoliticsOfficeHoldingAttitudeId As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Politics", 573, 0, 0))
        Dim stringListFactionsCharId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(stringListKey, 169, 0, 0))
        Dim stringListFactionsSyndicId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(stringListKey, 168, 0, 0))
        Dim stringListSyndicCouncilsFactionMembersId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(stringListKey, 372, 0, 0))
        Dim stringListTitheId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(stringListKey, 255, 0, 0))
        Dim stringListCouncilsId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(stringListKey, 185, 0, 0))
        Dim stringListCouncilsCharactersId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(stringListKey, 184, 0, 0))
        Dim stringListRepublicaPopulationCategoryID As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(stringListKey, 189, 0, 0))
        ' All five state values are read from the region event list by regId and a named key.
        ' CInt(Val(...)) turns a missing or non-numeric entry into 0, which the code treats as "no
        ' cooldown set", "no event", "level 0" or "no decision".
        Dim cooldownRound As Integer = CInt(Val(game.Data.StringListObj(stringListRegimeRegionEventID).GetData2(0, regId, 1, "cooldownSyndicLevel", 2)))
        Dim cooldownRoundUnplug As Integer = CInt(Val(game.Data.StringListObj(stringListRegimeRegionEventID).GetData2(0, regId, 1, "cooldownUnplug", 2)))
        ' Holds 0 when idle, 1 for a pending install, 2 to 4 for a pending upgrade to that level,
        ' and 99 for a pending unplug.
        Dim currentType As Integer = CInt(Val(game.Data.StringListObj(stringListRegimeRegionEventID).GetData2(0, regId, 1, "compuEvent", 2))) 'decided event
        Dim currentLevel As Integer = CInt(Val(game.Data.StringListObj(stringListRegimeRegionEventID).GetData2(0, regId, 1, "compuLevel", 2)))
        ' Read as 1 for accepted; any other positive value takes the rejection cooldown, and 0
        ' takes the undecided cooldown. It is cleared to 0 at the end of every call, so a stored
        ' decision is used only once.
        Dim currentDecision As Integer = CInt(Val(game.Data.StringListObj(stringListRegimeRegionEventID).GetData2(0, regId, 1, "compuEventDecision", 2))) 'not decided event
        Dim isUserTrigger As Boolean = False
        ' Debug act 6 on a human-controlled turn forces whichever trigger branch applies. It also
        ' bypasses the map-building exit below.
        If game.UserDebugAct1 = 6 And game.Data.RegimeObj(game.Data.Turn).AI = False Then
            isUserTrigger = True
        End If
        ' The AI never resumes a stored pending event; it always starts from the trigger checks.
        If useAi = True Then currentType = 0

        ' Runs only once a computer exists and only for human regimes. It fills in council vote
        ' rows when the council found for this regime has no free votes left in column 13.
        If currentLevel > 0 AndAlso game.Data.RegimeObj(game.Data.Turn).AI = False Then
            Dim lCouncilId As Integer = CInt(Val(game.Data.StringListObj(stringListCouncilsCharactersId).GetData2(1, 31, 2, regId, 0)))
            Dim lFreeVotes As Integer = CInt(Val(game.Data.StringListObj(stringListCouncilsId).GetData2(0, lCouncilId, 1, 13, 0)))
            ' A council with a positive free-vote count is left alone, so rows are only generated
            ' while the count is zero or less.
            If lFreeVotes <= 0 Then
                'auto assign
                For councilCharactersEnum As Integer = 0 To game.Data.StringListObj(stringListCouncilsCharactersId).Length
                    Dim lCharId As Integer = CInt(Val(game.Data.StringListObj(stringListCouncilsCharactersId).Data(councilCharactersEnum, 0)))
                    Dim lFactionId As Integer = CInt(Val(game.Data.StringListObj(stringListCouncilsCharactersId).Data(councilCharactersEnum, 1)))
                    Dim lRegimeId As Integer = CInt(Val(game.Data.StringListObj(stringListCouncilsCharactersId).Data(councilCharactersEnum, 2)))
                    If lRegimeId = regId Then
                        ' A character that already has rows in the councils list is skipped, so
                        ' repeated passes do not add duplicate vote rows for it.
                        If game.Data.StringListObj(stringListCouncilsId).FindValue(0, lCharId) = False Then
                            Dim lFreeVotesFactionMembers As New SimpleList
                            For partyMembersEnum As Integer = 0 To game.Data.StringListObj(stringListRepublicaPopulationCategoryID).Length
                                Dim lPopulationCategoryID As Integer = CInt(Val(game.Data.StringListObj(stringListRepublicaPopulationCategoryID).Data(partyMembersEnum, 0)))
                                Dim lPopulationCategoryFactionId As Integer = CInt(Val(game.Data.StringListObj(stringListRepublicaPopulationCategoryID).Data(partyMembersEnum, 2)))
                                ' Collects the population categories that belong to the
                                ' character's faction. Category 13 is excluded because it gets its
                                ' own row after the loop.
                                If lPopulationCategoryFactionId = lFactionId And lPopulationCategoryID <> 13 Then
                                    lFreeVotesFactionMembers.Add(lPopulationCategoryID, 1, 0, 0, 0, 0, 0, True, False)
                                End If
                            Next
                            ' Counter is the last index, so -1 means no categories matched and no
                            ' rows are added.
                            If lFreeVotesFactionMembers.Counter > -1 Then
                                ' Splits 100 votes evenly and gives the rounding difference to the
                                ' first member. With 3 members, CInt(33.33) = 33 each and rest =
                                ' 1, so the first gets 34. With 6 members, CInt(16.67) = 17 and
                                ' rest = 100 - 102 = -2, so the first gets 15.
                                Dim lVotesByMember As Integer = CInt(100 / (lFreeVotesFactionMembers.Counter + 1))
                                Dim lRest As Integer = 100 - (lVotesByMember * (lFreeVotesFactionMembers.Counter + 1))
                                For i As Integer = 0 To lFreeVotesFactionMembers.Counter
                                    game.Data.StringListObj(stringListCouncilsId).AddRowWithData(lCharId.ToString, lFreeVotesFactionMembers.Id(i).ToString, (lVotesByMember + If(i = 0, lRest, 0)).ToString, 0.ToString, 0.ToString)
                                Next
                            End If
                        End If
                    End If
                Next
                'me
                game.Data.StringListObj(stringListCouncilsId).AddRowWithData(lCouncilId.ToString, "13", regId.ToString, "0", "0", "0", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
            End If
        End If
        Dim mapLayoutKey As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(stringListKey, 388, 0, 0)) 'maplayout
        Dim republicaSyndicLevelProb As Integer = 10

        Dim showBuildingUnplugged As Boolean
        Dim showBuildingBlank As Boolean
        Dim showBuildingSyndic As Boolean
        ' FindRow2 gives the matching layout row for this regime, or a negative value when none
        ' exists. Only the unplug row (type 11) decides the early exit below.
        Dim mapKeyUnplug As Integer = CInt(Val(game.Data.StringListObj(mapLayoutKey).FindRow2(1, 11, 0, regId)))
        Dim mapKeyBlank As Integer = CInt(Val(game.Data.StringListObj(mapLayoutKey).FindRow2(1, 28, 0, regId)))
        Dim mapKeySyndic As Integer = CInt(Val(game.Data.StringListObj(mapLayoutKey).FindRow2(1, 29, 0, regId)))
        If mapKeyUnplug > -1 Then showBuildingUnplugged = True
        If mapKeyBlank > -1 Then showBuildingBlank = True
        If mapKeySyndic > -1 Then showBuildingSyndic = True

        ' Without the unplug building the method returns before any state is written back.
        ' Cooldowns, type and level then stay exactly as stored.
        If showBuildingUnplugged = False And isUserTrigger = False Then Exit Sub

        Dim showBuildingEventTriggered As Boolean = False
        ' Unplug check: needs an existing computer, no pending event and a human caller. A
        ' cooldown of 0 means none has been set yet.
        If currentType < 1 And showBuildingEventTriggered = False And currentLevel > 0 And useAi = False Then
            'unplugged
            Dim lTechLevel As Integer = CInt(Val(game.Data.StringListObj(stringListRegimeRegionEventID).GetData2(0, regId, 1, "techLevel", 2)))
            Dim lVirtus As Integer = Val(game.Data.StringListObj(stringListRegimeRegionEventID).GetData2(0, regId, 1, "virtus", 2))
            lVirtus = CInt(lVirtus / 10)
            Dim factionId As Integer = Helper_GetSyndicFactionID(regId)
            Dim syndicLeaderId As Integer
            If factionId > 0 Then
                ' For a positive faction id, column 11 of that faction's row in the regimes list
                ' is read. This value is compared as a plain number in the install check.
                syndicLeaderId = CInt(Val(game.Data.StringListObj(stringListRegimesId).GetData(0, factionId, 11)))
            Else
                syndicLeaderId = 0
            End If
            Dim randyMotivation As Boolean = False
            Dim lSyndicSupportPerc As Integer = Helper_FactionsSyndicSupportPerc(regId)
            ' Unplugging is only offered when syndic faction support is below 40 percent and the
            ' unplug cooldown has passed.
            If lSyndicSupportPerc < 40 AndAlso (cooldownRoundUnplug = 0 Or cooldownRoundUnplug <= game.Data.Round) Then
                randyMotivation = True
            End If
            If isUserTrigger = True Then randyMotivation = True
            If randyMotivation = True Then
                showBuildingEventTriggered = True
                currentType = 99
                ' The unplug cooldown is set and saved as soon as the event is offered, whatever
                ' is decided later. For example, in round 30 it becomes 38 plus
                ' RandyNumber.Next(0, 10).
                cooldownRoundUnplug = game.Data.Round + 8 + RandyNumber.Next(0, 10)
                game.Data.StringListObj(stringListRegimeRegionEventID).SetData2(0, regId, 1, "cooldownUnplug", 2, cooldownRoundUnplug, True)
            End If

        End If
        'do install
        If currentType < 1 And showBuildingEventTriggered = False And currentLevel < 1 Then

            ' Install check, for a regime with no computer (level 0 or below) and no pending
            ' event. Two routes can fire, and the second is tried only when the first did not.
            Dim lTechLevel As Integer = CInt(Val(game.Data.StringListObj(stringListRegimeRegionEventID).GetData2(0, regId, 1, "techLevel", 2)))
            Dim lVirtus As Integer = Val(game.Data.StringListObj(stringListRegimeRegionEventID).GetData2(0, regId, 1, "virtus", 2))
            lVirtus = CInt(lVirtus / 10)
            Dim factionId As Integer = Helper_GetSyndicFactionID(regId)
            Dim syndicLeaderId As Integer
            If factionId > 0 Then
                syndicLeaderId = CInt(Val(game.Data.StringListObj(stringListRegimesId).GetData(0, factionId, 11)))
            Else
                syndicLeaderId = 0
            End If
            Dim randyMotivation As Boolean = False
            ' First route: tech level at least 5, column-11 value at least 5, virtus/10 below that
            ' value plus 30, and cooldown passed. With support of 50 percent or more, a roll of 0
            ' to 5 out of RandyNumber.Next(0, 100) triggers the install.
            If lTechLevel >= 5 AndAlso syndicLeaderId >= 5 AndAlso lVirtus < (syndicLeaderId + 30) AndAlso (cooldownRound = 0 Or cooldownRound <= game.Data.Round) Then
                If Helper_FactionsSyndicSupportPerc(regId) >= 50 Then
                    If RandyNumber.Next(0, 100) <= 5 Then randyMotivation = True
                End If
            End If
            If lTechLevel >= 5 And randyMotivation = False Then
                If syndicLeaderId >= 25 AndAlso (cooldownRound = 0 Or cooldownRound <= game.Data.Round) Then
                    ' Second route, needing a column-11 value of at least 25. Factions' attitudes
                    ' toward political system 201 are averaged, weighted by Data3.
                    Dim lFactionAttitude As SimpleList = Helper_GetFactionsPolticalSystemChangeAttitude(201, 1, True)
                    Dim lAttitudeTotalW As Integer = 0
                    Dim lAttitudeTotal As Integer = 0
                    For i As Integer = 0 To lFactionAttitude.Counter
                        lAttitudeTotalW += lFactionAttitude.Data2(i) * lFactionAttitude.Data3(i)
                        lAttitudeTotal += lFactionAttitude.Data3(i)
                    Next
                    ' Weighted mean rounded up. For example, attitudes 10 (weight 3) and 20
                    ' (weight 1) give (30 + 20) / 4 = 12.5, which becomes 13.
                    lAttitudeTotalW = CInt(System.Math.Ceiling(lAttitudeTotalW / lAttitudeTotal))
                    Dim lDemocracyCurrent As Integer = Val(game.Data.StringListObj(stringListRegimeRegionEventID).GetData2(0, regId, 1, "currentDemocracyRounds", 2))
                    ' A higher attitude lowers the democracy-rounds threshold of 140 - attitude.
                    ' With attitude 13 the threshold is 127. A run of 160 rounds passes 127, 147
                    ' and 157 but not 167, so chance = 15.
                    If lAttitudeTotalW >= 0 AndAlso lDemocracyCurrent > (140 - lAttitudeTotalW) Then
                        Dim chance As Integer
                        chance = 5
                        If lDemocracyCurrent > (20 + (140 - lAttitudeTotalW)) Then chance += 5
                        If lDemocracyCurrent > (30 + (140 - lAttitudeTotalW)) Then chance += 5
                        If lDemocracyCurrent > (40 + (140 - lAttitudeTotalW)) Then chance += 5
                        If RandyNumber.Next(0, 100) <= chance Then randyMotivation = True
                    End If
                End If
            End If
            If isUserTrigger = True Then randyMotivation = True
            If randyMotivation = True Then
                showBuildingEventTriggered = True
                currentType = 1
                ' Presetting the decision to 1 makes the AI accept; the resolution blocks below
                ' then run in this same call.
                If useAi = True Then currentDecision = 1
            End If

        End If
        'upgrading
        If currentType < 1 And showBuildingEventTriggered = False And currentLevel >= 1 And currentLevel <= 3 Then

            ' Upgrade check for levels 1 to 3. Reaching the next level needs tech level 5 +
            ' current level and an expired cooldown. For example, level 2 needs tech 7.
            Dim lTechLevel As Integer = CInt(Val(game.Data.StringListObj(stringListRegimeRegionEventID).GetData2(0, regId, 1, "techLevel", 2)))
            Dim lVirtus As Integer = Val(game.Data.StringListObj(stringListRegimeRegionEventID).GetData2(0, regId, 1, "virtus", 2))
            lVirtus = CInt(lVirtus / 10)
            Dim factionId As Integer = Helper_GetSyndicFactionID(regId)
            Dim syndicLeaderId As Integer
            If factionId > 0 Then
                syndicLeaderId = CInt(Val(game.Data.StringListObj(stringListRegimesId).GetData(0, factionId, 11)))
            Else
                syndicLeaderId = 0
            End If
            Dim randyMotivation As Boolean = False
            If lTechLevel >= 5 + currentLevel AndAlso (cooldownRound = 0 Or cooldownRound <= game.Data.Round) Then
                randyMotivation = True
            End If
            If lTechLevel >= 5 + currentLevel And randyMotivation = False Then


                If cooldownRound = 0 Or cooldownRound <= game.Data.Round Then
                    Dim lFactionAttitude As SimpleList = Helper_GetFactionsPolticalSystemChangeAttitude(200 + currentLevel, 1, True)
                    Dim lAttitudeTotalW As Integer = 0
                    Dim lAttitudeTotal As Integer = 0
                    For i As Integer = 0 To lFactionAttitude.Counter
                        lAttitudeTotalW += lFactionAttitude.Data2(i) * lFactionAttitude.Data3(i)
                        lAttitudeTotal += lFactionAttitude.Data3(i)
                    Next
                    lAttitudeTotalW = CInt(System.Math.Ceiling(lAttitudeTotalW / lAttitudeTotal))
                    Dim lDemocracyCurrent As Integer = Val(game.Data.StringListObj(stringListRegimeRegionEventID).GetData2(0, regId, 1, "currentDemocracyRounds", 2))
                    If lAttitudeTotalW >= 0 AndAlso lDemocracyCurrent > ((40 * currentLevel) + (140 - lAttitudeTotalW)) Then
                        randyMotivation = True
                    End If


                End If
            End If

            If isUserTrigger = True Then randyMotivation = True
            If randyMotivation = True Then
                showBuildingEventTriggered = True
                ' The pending type is the target level (2 to 4), which the block handling types of
                ' 2 and above recognises.
                currentType = currentLevel + 1
                If useAi = True Then currentDecision = 1
            End If

        End If

        'decision now!
        If currentType = 99 And showBuildingEventTriggered = False And useAi = False Then
            ' Resolves a pending unplug. Only a human caller reaches this, because useAi clears
            ' currentType at the start. Resetting the type to 0 ends the event whether it was
            ' accepted or not.
            currentType = 0
            showBuildingEventTriggered = True
            ' An accepted unplug grants virtus and adds 20 rounds plus a roll to the cooldown.
            ' Rejected or undecided unplugs get only the rolled cooldown.
            If currentDecision > 0 Then
                If currentDecision = 1 Then
                    'aceppted 
                    'add virtus
                    Dim lVirtus As Integer = Val(game.Data.StringListObj(stringListRegimeRegionEventID).GetData2(0, regId, 1, "virtus", 2))
                    Dim lCompuEventDecisionRound As Integer = Val(game.Data.StringListObj(stringListRegimeRegionEventID).GetData2(0, regId, 1, "compuEventDecisionRound", 2))
                    Dim currentRound As Integer
                    currentRound = 60
                    Dim lTimeDistance As Integer
                    ' currentRound is fixed at 60 here, so the factor currentRound / 60 is 1 and
                    ' the virtus gain is the full roll. Stored virtus rises by ten times that
                    ' amount, capped at 1000.
                    lTimeDistance = CInt(game.EventRelatedObj.Helper_RollDice(20, 3) * currentRound / 60)
                    lVirtus += (lTimeDistance * 10)
                    If lVirtus > 1000 Then lVirtus = 1000
                    game.Data.StringListObj(stringListRegimeRegionEventID).SetData2(0, regId, 1, "virtus", 2, lVirtus, False)
                    ' Recording the decision round lets a later install or upgrade scale its gain
                    ' by how long ago this decision was made.
                    cooldownRound = game.Data.Round + 20 + game.EventRelatedObj.Helper_RollDice(20, 2)
                    game.Data.StringListObj(stringListRegimeRegionEventID).SetData2(0, regId, 1, "compuEventDecisionRound", 2, game.Data.Round, False)
                    currentLevel = 0
                    Dim lEventStageKey As Integer = game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(971)))
                    Dim EventStageId As Integer = game.Data.StringListObj(lEventStageKey).GetHighestValue(0, False)
                    ' The cinematic stage comes from a tenth of the highest value in the rule-971
                    ' list, rounded by CInt, then plus 1 and at least 1. For example, 47 gives
                    ' 4.7, then 5, then 6. The value 45 gives 4.5, which CInt rounds to even (4),
                    ' then 5.
                    EventStageId = CInt(EventStageId / 10)
                    If EventStageId < 0 Then EventStageId = 0
                    EventStageId += 1
                    If EventStageId < 1 Then EventStageId = 1
                    Dim newsTxt As String
                    newsTxt = "Syndic Computer has been unplugged! "
                    If lTimeDistance >= 40 Then
                        newsTxt += "The Populace are enthusiastic and hope this will make our nation great again. "
                    ElseIf lTimeDistance >= 20 Then
                        newsTxt += "The Populace is hopefull this will make our nation great again. "
                    End If
                    newsTxt += "Virtus +" & lTimeDistance.ToString & ". The computer is dead."
                    game.EventRelatedObj.Helper_AddCinematic(EventStageId, "Syndic Computer Unplugged", newsTxt, "", "shadow/complex1/compuUnplug.jpg", 3, -1, Nothing, -1, -1, "", "")
                    game.EventRelatedObj.Helper_AddDetailedReport(DetailType.RegimeNewsWithoutCinematic, regId, newsTxt, -1)
                    ' Level was already reset to 0 above and is saved at the end of this method.
                    CompuUnplugEvent(regId, False, False)
                Else
                    'cooldown
                    cooldownRound = game.Data.Round + game.EventRelatedObj.Helper_RollDice(20, 2)
                End If
            Else
                'cooldown
                cooldownRound = game.Data.Round + game.EventRelatedObj.Helper_RollDice(20, 2)
            End If
        End If

        ' For the AI the trigger flag is cleared, so an event raised above is resolved right away
        ' with the preset decision.
        If useAi = True Then
            showBuildingEventTriggered = False
        End If
        ' Resolves a pending upgrade (types 2 to 4). Type 99 cannot reach this: the unplug block
        ' has already set the flag, and the AI never gets type 99. Setting the flag here also
        ' keeps the install block below from running in the same call.
        If currentType >= 2 And showBuildingEventTriggered = False Then
            currentType = 0
            showBuildingEventTriggered = True
            If currentDecision > 0 Then
                If currentDecision = 1 Then
                    'aceppted 
                    'add virtus
                    Dim lVirtus As Integer = Val(game.Data.StringListObj(stringListRegimeRegionEventID).GetData2(0, regId, 1, "virtus", 2))

                    Dim lCompuEventDecisionRound As Integer = Val(game.Data.StringListObj(stringListRegimeRegionEventID).GetData2(0, regId, 1, "compuEventDecisionRound", 2))


                    Dim currentRound As Integer
                    currentRound = 60
                    ' Elapsed rounds since the last accepted decision, capped at 60; 60 is used
                    ' when none is recorded. For example, a decision 30 rounds ago halves the
                    ' virtus gain.
                    If lCompuEventDecisionRound > 0 Then currentRound = game.Data.Round - lCompuEventDecisionRound
                    If currentRound > 60 Then currentRound = 60
                    Dim lTimeDistance As Integer
                    ' The dice count is 5 minus the level before the upgrade, so later upgrades
                    ' roll fewer dice. Level 1 rolls 4 dice and level 3 rolls 2.
                    lTimeDistance = CInt(game.EventRelatedObj.Helper_RollDice(20, 5 - currentLevel) * currentRound / 60)
                    ' Both AI bonuses can apply. Virtus below 250 adds 20 in total and below 400
                    ' adds 10, before the gain is multiplied by 10.
                    If useAi = True And lVirtus < 250 Then lTimeDistance += 10
                    If useAi = True And lVirtus < 400 Then lTimeDistance += 10


                    lVirtus += (lTimeDistance * 10)
                    If lVirtus > 1000 Then lVirtus = 1000
                    game.Data.StringListObj(stringListRegimeRegionEventID).SetData2(0, regId, 1, "virtus", 2, lVirtus, False)
                    cooldownRound = game.Data.Round + 20 + game.EventRelatedObj.Helper_RollDice(20, 2)
                    game.Data.StringListObj(stringListRegimeRegionEventID).SetData2(0, regId, 1, "compuEventDecisionRound", 2, game.Data.Round, False)
                    ' The new level sets both the news text and the image name, compu2 to compu4.
                    currentLevel += 1
                    Dim lEventStageKey As Integer = game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(971)))
                    Dim EventStageId As Integer = game.Data.StringListObj(lEventStageKey).GetHighestValue(0, False)
                    EventStageId = CInt(EventStageId / 10)
                    If EventStageId < 0 Then EventStageId = 0
                    EventStageId += 1
                    If EventStageId < 1 Then EventStageId = 1
                    Dim newsTxt As String
                    newsTxt = "Syndic Computer has been upgraded to Level " & currentLevel.ToString & "! "
                    If lTimeDistance >= 40 Then
                        newsTxt += "The Populace is ecstatic. "
                    ElseIf lTimeDistance >= 20 Then
                        newsTxt += "The Populace is enthusiatic. "
                    End If
                    newsTxt += "Virtus +" & lTimeDistance.ToString & ". Allocation of more decision power, scope and network has the Populace enthusiastic their society will be democratically revolutionized."
                    game.EventRelatedObj.Helper_AddCinematic(EventStageId, "Syndic Computer Upgraded", newsTxt, "", "shadow/complex1/compu" & currentLevel.ToString & ".jpg", 3, -1, Nothing, -1, -1, "", "")
                    game.EventRelatedObj.Helper_AddDetailedReport(DetailType.RegimeNewsWithoutCinematic, regId, newsTxt, -1)

                Else
                    'cooldown
                    cooldownRound = game.Data.Round + game.EventRelatedObj.Helper_RollDice(20, 2)
                End If
            Else
                'cooldown
                cooldownRound = game.Data.Round + game.EventRelatedObj.Helper_RollDice(20, 2)
            End If
        End If

        'new event
        If currentType = 1 And showBuildingEventTriggered = False Then
            ' Resolves a pending install; it follows the same virtus, cooldown and decision-round
            ' pattern as an upgrade.
            currentType = 0
            showBuildingEventTriggered = True
            If currentDecision > 0 Then
                If currentDecision = 1 Then
                    'aceppted 
                    'add virtus
                    Dim lVirtus As Integer = Val(game.Data.StringListObj(stringListRegimeRegionEventID).GetData2(0, regId, 1, "virtus", 2))

                    Dim lCompuEventDecisionRound As Integer = Val(game.Data.StringListObj(stringListRegimeRegionEventID).GetData2(0, regId, 1, "compuEventDecisionRound", 2))

                    Dim currentRound As Integer
                    currentRound = 60
                    ' The same elapsed-rounds scaling as an upgrade; 60 is used when no decision
                    ' round is stored.
                    If lCompuEventDecisionRound > 0 Then currentRound = game.Data.Round - lCompuEventDecisionRound
                    If currentRound > 60 Then currentRound = 60
                    Dim lTimeDistance As Integer
                    ' An install always rolls 5 dice before the elapsed-rounds scaling.
                    lTimeDistance = CInt(game.EventRelatedObj.Helper_RollDice(20, 5) * currentRound / 60)


                    lVirtus += (lTimeDistance * 10)
                    If lVirtus > 1000 Then lVirtus = 1000
                    game.Data.StringListObj(stringListRegimeRegionEventID).SetData2(0, regId, 1, "virtus", 2, lVirtus, False)
                    cooldownRound = game.Data.Round + 20 + game.EventRelatedObj.Helper_RollDice(20, 2)
                    game.Data.StringListObj(stringListRegimeRegionEventID).SetData2(0, regId, 1, "compuEventDecisionRound", 2, game.Data.Round, False)
                    ' An accepted install always sets level 1, whatever the previous level was.
                    currentLevel = 1
                    Dim lConsillId As Integer
                    Dim lCharId As Integer
                    Dim lFactionId As Integer
                    ' Only a human regime gets the avatar character and its trait links; the AI
                    ' just gains the level and the news.
                    If useAi = False Then
                        lConsillId = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(stringListKey, 196, 0, 0))
                        Dim lAvatarRollId As Integer = CInt(Val(game.Data.StringListObj(stringListRegimeRelationsEventID).GetData(0, game.Data.RegimeObj(game.Data.Turn).id, 2)))

                        Dim lAvatarCharId As Integer = -1
                        ' Any existing council row holding char id 21 for this regime has its
                        ' faction and char id zeroed, so the new avatar created below is the only
                        ' one.
                        For councilCharactersEnum As Integer = 0 To game.Data.StringListObj(lConsillId).Length
                            lCharId = Val(game.Data.StringListObj(lConsillId).Data(councilCharactersEnum, 8))
                            lFactionId = Val(game.Data.StringListObj(lConsillId).Data(councilCharactersEnum, 5))
                            If lCharId = 21 And lFactionId = regId Then
                                'avatar
                                game.Data.StringListObj(lConsillId).Data(councilCharactersEnum, 5) = "0" 'faction id 0
                                game.Data.StringListObj(lConsillId).Data(councilCharactersEnum, 8) = "0" 'char id 0
                            End If
                        Next


                        ' The character roll id comes from column 2 of the regime relations row
                        ' for the regime whose turn it is. The new id then keys the council-row
                        ' edits and trait rows below.
                        lAvatarCharId = game.EventRelatedObj.Helper_RollCharacter(lAvatarRollId, game.Data.Turn, stringListKey, 0, 0, "Syndic Computer Avatar", -1, -1, -1, False, -1, -1, False, -1, False)
                        'link sub event
                        Dim lCharacterLinkEventsId As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(stringListKey, 197, 0, 0))


                        game.Data.StringListObj(lConsillId).SetData(0, lAvatarCharId, 3, "", False)
                        game.Data.StringListObj(lConsillId).SetData(0, lAvatarCharId, 4, "Syndic Computer", False)
                        game.Data.StringListObj(lConsillId).SetData(0, lAvatarCharId, 6, 12, False)
                        game.Data.StringListObj(lConsillId).SetData(0, lAvatarCharId, 8, 21, False)

                        game.Data.StringListObj(lConsillId).SetData(0, lAvatarCharId, 20, 50, False)
                        game.Data.StringListObj(lConsillId).SetData(0, lAvatarCharId, 12, "aux1.png", False)

                        ' Iterating from the end lets RemoveRow delete rows without skipping the
                        ' row that moves into the removed index.
                        For eventsEnum As Integer = (game.Data.StringListObj(lCharacterLinkEventsId).Length) To 0 Step -1
                            If CInt(Val(game.Data.StringListObj(lCharacterLinkEventsId).Data(eventsEnum, 0))) = lAvatarCharId Then
                                game.Data.StringListObj(lCharacterLinkEventsId).RemoveRow(eventsEnum)
                            End If
                        Next

                        ' Fixed trait rows come first: democracy 6, meritocracy 1, government 6
                        ' and commerce 1. Autocracy is 2 or 1 depending on a roll below 50.
                        game.Data.StringListObj(lCharacterLinkEventsId).AddRowWithData(lAvatarCharId.ToString, "democracy", "6")
                        If RandyNumber.Next(0, 100) < 50 Then
                            game.Data.StringListObj(lCharacterLinkEventsId).AddRowWithData(lAvatarCharId.ToString, "autocracy", "2")
                        Else
                            game.Data.StringListObj(lCharacterLinkEventsId).AddRowWithData(lAvatarCharId.ToString, "autocracy", "1")
                        End If
                        game.Data.StringListObj(lCharacterLinkEventsId).AddRowWithData(lAvatarCharId.ToString, "meritocracy", "1")
                        game.Data.StringListObj(lCharacterLinkEventsId).AddRowWithData(lAvatarCharId.ToString, "government", "6")
                        game.Data.StringListObj(lCharacterLinkEventsId).AddRowWithData(lAvatarCharId.ToString, "commerce", "1")
                        ' Enforcement gets 1 on a first roll below 50. Otherwise it gets 2 on a
                        ' second roll below 50, and if both fail no enforcement row is added.
                        If RandyNumber.Next(0, 100) < 50 Then
                            game.Data.StringListObj(lCharacterLinkEventsId).AddRowWithData(lAvatarCharId.ToString, "enforcement", "1")
                        ElseIf RandyNumber.Next(0, 100) < 50 Then
                            game.Data.StringListObj(lCharacterLinkEventsId).AddRowWithData(lAvatarCharId.ToString, "enforcement", "2")
                        End If

                        ' A roll below 33 picks heart 4, or heart 3 with mind 4. Otherwise a roll
                        ' below 50 picks mind 4, or fist 4 with heart 3. Failing both, fist 3 with
                        ' mind 4 is added only on a roll of 50 or more, so the avatar can end up
                        ' with none of these rows.
                        If RandyNumber.Next(0, 100) < 33 Then
                            If RandyNumber.Next(0, 100) < 50 Then
                                'heart
                                game.Data.StringListObj(lCharacterLinkEventsId).AddRowWithData(lAvatarCharId.ToString, "heart", "4")
                            Else
                                'heart, mind
                                game.Data.StringListObj(lCharacterLinkEventsId).AddRowWithData(lAvatarCharId.ToString, "heart", "3")
                                game.Data.StringListObj(lCharacterLinkEventsId).AddRowWithData(lAvatarCharId.ToString, "mind", "4")
                            End If
                        ElseIf RandyNumber.Next(0, 100) < 50 Then
                            If RandyNumber.Next(0, 100) < 50 Then
                                'mind
                                game.Data.StringListObj(lCharacterLinkEventsId).AddRowWithData(lAvatarCharId.ToString, "mind", "4")
                            Else
                                'fist, heart
                                game.Data.StringListObj(lCharacterLinkEventsId).AddRowWithData(lAvatarCharId.ToString, "fist", "4")
                                game.Data.StringListObj(lCharacterLinkEventsId).AddRowWithData(lAvatarCharId.ToString, "heart", "3")
                            End If
                        Else
                            If RandyNumber.Next(0, 100) >= 50 Then
                                'fist, mind
                                game.Data.StringListObj(lCharacterLinkEventsId).AddRowWithData(lAvatarCharId.ToString, "fist", "3")
                                game.Data.StringListObj(lCharacterLinkEventsId).AddRowWithData(lAvatarCharId.ToString, "mind", "4")
                            End If
                        End If

                    End If

                    ' The same stage calculation as the other cinematics: a tenth of the highest
                    ' value, rounded, plus 1, at least 1.
                    Dim EventStageId As Integer = game.Data.StringListObj(game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(971)))).GetHighestValue(0, False)
                    EventStageId = CInt(EventStageId / 10)
                    If EventStageId < 0 Then EventStageId = 0
                    EventStageId += 1
                    If EventStageId < 1 Then EventStageId = 1
                    Dim newsTxt As String
                    newsTxt = "Syndic Computer has been installed! "
                    If lTimeDistance >= 40 Then
                        newsTxt += "The Populace is ecstatic. "
                    ElseIf lTimeDistance >= 20 Then
                        newsTxt += "The Populace is enthusiatic. "
                    End If
                    newsTxt += "Virtus +" & lTimeDistance.ToString & ". The switch has been flipped on and a new face has joined you during your cabinet meetings. And your decisions..."
                    game.EventRelatedObj.Helper_AddCinematic(EventStageId, "Syndic Computer is online", newsTxt, "", "shadow/complex1/compu1.jpg", 3, -1, Nothing, -1, -1, "", "")
                    game.EventRelatedObj.Helper_AddDetailedReport(DetailType.RegimeNewsWithoutCinematic, regId, newsTxt, -1)

                Else
                    'cooldown
                    cooldownRound = game.Data.Round + game.EventRelatedObj.Helper_RollDice(20, 2)
                End If
            Else
                'cooldown
                cooldownRound = game.Data.Round + game.EventRelatedObj.Helper_RollDice(20, 2)
            End If
        End If

        ' Clearing the decision means a stored answer is applied once. An event raised in this
        ' call is saved with no decision, awaiting one.
        currentDecision = 0
        ' The cooldown is written even when unchanged. The type, level and decision rows follow,
        ' so the next call resumes from this saved state.
        game.Data.StringListObj(stringListRegimeRegionEventID).SetData2(0, regId, 1, "cooldownSyndicLevel", 2, cooldownRound, True)

        game.Data.StringListObj(stringListRegimeRegionEventID).SetData2(0, regId, 1, "compuEvent", 2, currentType, True)
        game.Data.StringListObj(stringListRegimeRegionEventID).SetData2(0, regId, 1, "compuLevel", 2, currentLevel, True)
        game.Data.StringListObj(stringListRegimeRegionEventID).SetData2(0, regId, 1, "compuEventDecision", 2, currentDecision, True)

    End Sub
End Class
