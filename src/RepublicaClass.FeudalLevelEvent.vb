' Decides whether a regime's feudal code advances and carries out an advance that has been
' accepted. It reads the regime's stored feudal level, pending event, pending decision and
' cooldown from a keyed string list, and may raise a new event for level 0 or for levels 1 to 3.
' It then resolves any event already pending. A new event comes from random rolls gated by the
' cooldown, a virtus-minus-oligarchy threshold, heart rolls, a faction attitude mean and
' meritocracy rounds, and it needs at least one candidate from CheckBestFactionsOrZonesForFeudal.
' An accepted event raises virtus, bumps the level, turns candidate factions into dynasties, hands
' them their zones as fiefs and emits a cinematic and a regime report. Human regimes resolve on a
' later call, but with useAi the event is raised and resolved in one call; all four stored values
' are written back at the end.
Option Strict Off
Option Explicit On
Imports System.Math
Partial Public Class RepublicaClass

        ''' <summary>
        ''' regId selects the regime's row in every keyed list below. useAi ignores any stored
        ''' pending event, answers a newly raised event with acceptance, and lets that event be
        ''' resolved within this same call.
        ''' </summary>
        Public Sub FeudalLevelEvent(ByVal regId As Integer, Optional ByVal useAi As Boolean = False)
            Dim i As Integer
            Dim k As Integer
            Dim tempString As String
            Dim tempString2 As String
            Dim loyalCandidates As SimpleList

            Dim decisionFactionDynastyStringId As Integer
            ' Each id is found by passing a list name and number to CheckStringlistID and then
            ' mapping the result through GetStringListByID. The resulting value indexes
            ' game.Data.StringListObj.
            decisionFactionDynastyStringId = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 200, 0, 0))
            Dim decisionExtraStringId1 As Integer
            decisionExtraStringId1 = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 143, 0, 0))
            Dim decisionFeudalLevelPositiveStringId As Integer
            decisionFeudalLevelPositiveStringId = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 210, 0, 0))
            Dim decisionEventStringId As Integer
            decisionEventStringId = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 306, 0, 0))
            Dim politicsStringId1 As Integer
            politicsStringId1 = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Politics", 572, 0, 0))
            Dim politicsStringId2 As Integer
            politicsStringId2 = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Politics", 573, 0, 0))
            Dim decisionExtraStringId2 As Integer
            decisionExtraStringId2 = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 169, 0, 0))
            Dim decisionExtraStringId3 As Integer
            decisionExtraStringId3 = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 168, 0, 0))
            Dim decisionExtraStringId4 As Integer
            decisionExtraStringId4 = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 372, 0, 0))
            Dim decisionExtraStringId5 As Integer
            decisionExtraStringId5 = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 255, 0, 0))
            Dim decisionFactionDynastyStringId2 As Integer
            decisionFactionDynastyStringId2 = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 196, 0, 0))
            Dim decisionExtraStringId6 As Integer
            decisionExtraStringId6 = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 185, 0, 0))
            Dim decisionMeritocracyStringId2 As Integer
            decisionMeritocracyStringId2 = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 160, 0, 0))
            Dim decisionFriendlyZoneStringId As Integer
            decisionFriendlyZoneStringId = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 123, 0, 0))

            Dim decisionFeudalLevelCooldownDate As Integer
            ' These four per-regime values are read by key from the regime's row and run through
            ' Val. All four are written back at the end of the sub. A cooldown of 0 counts as "no
            ' cooldown", as the checks below test.
            decisionFeudalLevelCooldownDate = Val(game.Data.StringListObj(decisionFeudalLevelPositiveStringId).GetData2(0, regId, 1, "cooldownFeudalLevel", 2))

            Dim decisionEvent As Integer
            decisionEvent = Val(game.Data.StringListObj(decisionFeudalLevelPositiveStringId).GetData2(0, regId, 1, "feudalEvent", 2))

            Dim decisionFeudalLevel As Integer
            decisionFeudalLevel = Val(game.Data.StringListObj(decisionFeudalLevelPositiveStringId).GetData2(0, regId, 1, "feudalLevel", 2))

            Dim decisionFeudalEventDecision As Integer
            decisionFeudalEventDecision = Val(game.Data.StringListObj(decisionFeudalLevelPositiveStringId).GetData2(0, regId, 1, "feudalEventDecision", 2))

            Dim presetDoAiDemocracy As Boolean = False
            ' This is a debug shortcut that forces a positive result in both decision blocks. It
            ' checks the AI flag of the regime whose turn it is, not of regId.
            If game.UserDebugAct1 = 7 And game.Data.RegimeObj(game.Data.Turn).AI = False Then
                presetDoAiDemocracy = True
            End If

            ' Clearing the pending event lets the decision blocks run for the AI even when an
            ' older event is still stored.
            If useAi = True Then
                decisionEvent = 0
            End If

            Dim decisionRegimeListStringId As Integer
            decisionRegimeListStringId = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 388, 0, 0))

            Dim decisionProgressCounter As Integer
            decisionProgressCounter = 10

            Dim decisionProgressCounterValuePositive As Integer
            Dim decisionProgressCounterValueNegative As Integer
            Dim decisionProgressCounterValueDecision As Integer
            ' Each lookup finds the row for regId in column 11, 28 or 29 of the regime list. Only
            ' a result above -1 sets the matching flag, and only the column 28 flag is acted on
            ' below.
            decisionProgressCounterValuePositive = Val(game.Data.StringListObj(decisionRegimeListStringId).FindRow2(1, 11, 0, regId))
            decisionProgressCounterValueDecision = Val(game.Data.StringListObj(decisionRegimeListStringId).FindRow2(1, 28, 0, regId))
            decisionProgressCounterValueNegative = Val(game.Data.StringListObj(decisionRegimeListStringId).FindRow2(1, 29, 0, regId))

            Dim canDoPositive As Boolean = False
            Dim canDoNegative As Boolean = False
            Dim canDoDecison As Boolean = False

            If decisionProgressCounterValuePositive > -1 Then
                canDoPositive = True
            End If
            If decisionProgressCounterValueDecision > -1 Then
                canDoDecison = True
            End If
            If decisionProgressCounterValueNegative > -1 Then
                canDoNegative = True
            End If

            If canDoDecison = False Then
                'Sanity
                Exit Sub
            End If

            ' True once a new event is raised in this call. It keeps the level 1 to 3 block from
            ' also firing, and for human regimes it stops the resolve block from running in the
            ' same call.
            Dim decisionPositiveResult As Boolean
            decisionPositiveResult = False

            If game.Data.Turn = 2 Then
                decisionProgressCounterValuePositive = decisionProgressCounterValuePositive
            End If


            '############FEUDAL Level is 0 - Decide on level 1###################
            '##############Decision################
            If decisionEvent < 1 And decisionPositiveResult = False And decisionFeudalLevel < 1 Then
                ' This block runs only when no event is pending and the level is 0. The two
                ' independent paths below can each set the positive result.
                Dim levelOfTech As Integer
                levelOfTech = Val(game.Data.StringListObj(decisionFeudalLevelPositiveStringId).GetData2(0, regId, 1, "techLevel", 2))

                Dim virtusValue As Integer
                virtusValue = Val(game.Data.StringListObj(decisionFeudalLevelPositiveStringId).GetData2(0, regId, 1, "virtus", 2))

                Dim heartValue As Integer
                heartValue = Val(game.Data.StringListObj(decisionFeudalLevelPositiveStringId).GetData2(0, regId, 1, "heart", 2))

                ' With Option Strict Off, / is floating division and the assignment rounds to
                ' even. For example, virtus 423 becomes 42; with oligarchyScore 10 the score is
                ' 32, which is under 35.
                virtusValue = virtusValue / 10

                Dim oligarchyScore As Integer
                oligarchyScore = Val(game.Data.StringListObj(decisionFeudalLevelPositiveStringId).GetData2(0, regId, 1, "oligarchyScore", 2))

                Dim decisionFeudalLevelPositiveResult As Boolean
                decisionFeudalLevelPositiveResult = False

                virtusValue -= oligarchyScore

                ' Either there is no cooldown or it has expired by the current round.
                If decisionFeudalLevelCooldownDate = 0 Or decisionFeudalLevelCooldownDate <= game.Data.Round Then
                    If virtusValue < 35 Then
                        'CHANCE ITSELF EVERY Round
                        If DrawMod.RandyNumber.Next(0, 80) < heartValue And DrawMod.RandyNumber.Next(0, 80) < heartValue And DrawMod.RandyNumber.Next(0, 80) < heartValue Then
                            ' This line is reached only when all three heart rolls pass.
                            ' Next(0,80) yields 0 to 79, so heart 40 passes each roll half the
                            ' time and all three one time in eight, and a heart of 80 or more
                            ' always passes. This roll then passes on 0 to 10, which is 11 chances
                            ' in 100.
                            If DrawMod.RandyNumber.Next(0, 100) <= 10 Then
                                ' The candidates are sought for the level being reached, so at
                                ' least one must exist before an event is raised.
                                loyalCandidates = CheckBestFactionsOrZonesForFeudal(regId, decisionFeudalLevel + 1, True, False, True, True, False)
                                If loyalCandidates.Counter >= 1 Then
                                    decisionFeudalLevelPositiveResult = True
                                End If
                            End If
                        End If
                    End If
                End If

                If decisionFeudalLevelCooldownDate = 0 Or decisionFeudalLevelCooldownDate <= game.Data.Round Then
                    ' This second path ignores virtus and rolls the three heart checks again on
                    ' its own. Either path alone is enough to raise the event.
                    If DrawMod.RandyNumber.Next(0, 80) < heartValue And DrawMod.RandyNumber.Next(0, 80) < heartValue And DrawMod.RandyNumber.Next(0, 80) < heartValue Then
                        loyalCandidates = CheckBestFactionsOrZonesForFeudal(regId, decisionFeudalLevel + 1, True, False, True, True, False)
                        If loyalCandidates.Counter >= 1 Then
                            Dim loyalAffection As SimpleList
                            ' Builds a weighted mean of the factions' attitudes, with Data2 as the
                            ' score and Data3 as the weight. For example, (30,2) and (-10,1) give
                            ' (60-10)/3 = 16.67, which rounds up to 17.
                            loyalAffection = Helper_GetFactionsPolticalSystemChangeAttitude(301, 1, True)
                            Dim loyalAffectionScoreMean As Integer
                            Dim loyalAffectionScoreExtra As Integer
                            loyalAffectionScoreMean = 0
                            loyalAffectionScoreExtra = 0
                            For i = 0 To loyalAffection.Counter
                                loyalAffectionScoreMean += loyalAffection.Data2(i) * loyalAffection.Data3(i)
                                loyalAffectionScoreExtra += loyalAffection.Data3(i)
                            Next
                            loyalAffectionScoreMean = Ceiling(loyalAffectionScoreMean / loyalAffectionScoreExtra)

                            Dim meritocracyCurrentRound As Integer
                            meritocracyCurrentRound = Val(game.Data.StringListObj(decisionFeudalLevelPositiveStringId).GetData2(0, regId, 1, "currentMeritocracyRounds", 2))
                            If loyalAffectionScoreMean >= 0 Then
                                ' The threshold is 180 minus the mean, and each further 10 rounds
                                ' past it adds 5 to the chance. With mean 20 and 185 meritocracy
                                ' rounds, the threshold is 160; 185 also passes 170 and 180 but
                                ' not 190, so the value is 20. The roll below then succeeds on 0
                                ' to 20, which is 21 chances in 100.
                                If meritocracyCurrentRound > 180 - loyalAffectionScoreMean Then
                                    Dim meritoRandomValue As Integer
                                    meritoRandomValue = 10
                                    If meritocracyCurrentRound > 10 + (180 - loyalAffectionScoreMean) Then
                                        meritoRandomValue += 5
                                    End If

                                    If meritocracyCurrentRound > 20 + (180 - loyalAffectionScoreMean) Then
                                        meritoRandomValue += 5
                                    End If
                                    If meritocracyCurrentRound > 30 + (180 - loyalAffectionScoreMean) Then
                                        meritoRandomValue += 5
                                    End If
                                    'CHANCE ITSELF EVERY Round

                                    If DrawMod.RandyNumber.Next(0, 100) <= meritoRandomValue Then
                                        decisionFeudalLevelPositiveResult = True
                                    End If
                                End If
                            End If

                        End If
                    End If
                End If

                ' The debug preset wins over every roll above.
                If presetDoAiDemocracy = True Then
                    decisionFeudalLevelPositiveResult = True
                End If


                ' The event number stores the level being offered. The AI accepts at once by
                ' writing decision 1.
                If decisionFeudalLevelPositiveResult = True Then
                    decisionPositiveResult = True
                    decisionEvent = 1
                    If useAi = True Then
                        decisionFeudalEventDecision = 1
                    End If
                End If
            End If

            Dim DecisionMerchantMade As Boolean


            '############FEUDAL UPDATE - Next level###################
            '##############Decision################
            If decisionEvent < 1 And decisionPositiveResult = False And decisionFeudalLevel >= 1 And decisionFeudalLevel <= 3 Then
                ' This block handles levels 1 to 3 only. Level 4 is never offered a further step,
                ' and the same call never runs both decision blocks.
                Dim levelOfTech As Integer
                levelOfTech = Val(game.Data.StringListObj(decisionFeudalLevelPositiveStringId).GetData2(0, regId, 1, "techLevel", 2))

                Dim virtusValue As Integer
                virtusValue = Val(game.Data.StringListObj(decisionFeudalLevelPositiveStringId).GetData2(0, regId, 1, "virtus", 2))
                virtusValue = virtusValue / 10

                Dim oligarchyScore As Integer
                oligarchyScore = Val(game.Data.StringListObj(decisionFeudalLevelPositiveStringId).GetData2(0, regId, 1, "oligarchyScore", 2))
                virtusValue -= oligarchyScore

                Dim decisionPositiveResult2 As Boolean
                decisionPositiveResult2 = False
                If decisionFeudalLevelCooldownDate = 0 Or decisionFeudalLevelCooldownDate <= game.Data.Round Then
                    ' The virtus bar rises by 10 per current level. At level 2 it is 55, after the
                    ' same divide-by-10 and oligarchy subtraction as above.
                    If virtusValue < 35 + (decisionFeudalLevel * 10) Then

                        ' This path and the next use a flat 20% chance in place of the heart
                        ' rolls. The fifth argument of the candidate check is False here, where
                        ' the level 0 block passes True.
                        If DrawMod.RandyNumber.Next(0, 100) < 20 Then
                            loyalCandidates = CheckBestFactionsOrZonesForFeudal(regId, decisionFeudalLevel + 1, True, False, False, True, False)
                            If loyalCandidates.Counter >= 1 Then
                                decisionPositiveResult2 = True
                            End If
                        End If
                    End If
                End If

                If decisionFeudalLevelCooldownDate = 0 Or decisionFeudalLevelCooldownDate <= game.Data.Round Then
                    If DrawMod.RandyNumber.Next(0, 100) < 20 Then
                        loyalCandidates = CheckBestFactionsOrZonesForFeudal(regId, decisionFeudalLevel + 1, True, False, False, True, False)
                        If loyalCandidates.Counter >= 1 Then
                            Dim loyalAffection As SimpleList
                            ' The attitude key is 300 plus the current level, so level 1 uses 301,
                            ' the same key as the level 0 block, and level 3 uses 303.
                            loyalAffection = Helper_GetFactionsPolticalSystemChangeAttitude(300 + decisionFeudalLevel, 1, True)
                            Dim loyalAffectionScoreMean As Integer
                            Dim loyalAffectionScoreExtra As Integer
                            loyalAffectionScoreMean = 0
                            loyalAffectionScoreExtra = 0
                            For i = 0 To loyalAffection.Counter
                                loyalAffectionScoreMean += loyalAffection.Data2(i) * loyalAffection.Data3(i)
                                loyalAffectionScoreExtra += loyalAffection.Data3(i)
                            Next
                            loyalAffectionScoreMean = Ceiling(loyalAffectionScoreMean / loyalAffectionScoreExtra)

                            Dim meritocracyCurrentRound As Integer
                            meritocracyCurrentRound = Val(game.Data.StringListObj(decisionFeudalLevelPositiveStringId).GetData2(0, regId, 1, "currentMeritocracyRounds", 2))
                            If loyalAffectionScoreMean >= 0 Then
                                ' The meritocracy threshold is lower at 140 minus the mean, and
                                ' passing it succeeds outright with no further chance roll.
                                If meritocracyCurrentRound > 140 - loyalAffectionScoreMean Then
                                    decisionPositiveResult2 = True
                                End If
                            End If
                        End If
                    End If
                End If

                If presetDoAiDemocracy = True Then
                    decisionPositiveResult2 = True
                End If

                If decisionPositiveResult2 = True Then
                    decisionPositiveResult = True
                    ' As in the level 0 block, the stored event number is the level being offered.
                    decisionEvent = decisionFeudalLevel + 1
                    If useAi = True Then
                        decisionFeudalEventDecision = 1
                    End If
                End If

            End If

            ' Clearing the flag makes the resolve block below handle the AI's new event in the
            ' same call.
            If useAi = True Then
                decisionPositiveResult = False
            End If


            '##############EVENT EXIST CONTINUE ON################
            If decisionEvent >= 1 And decisionPositiveResult = False Then
                ' The pending event is cleared whatever the decision. Setting the flag has no
                ' later effect on the blocks above, which have already run.
                decisionEvent = 0
                decisionPositiveResult = True

                ' Only decision 1 accepts. Any other positive value reaches the cooldown-only path
                ' near the end, and 0 reaches the one after it.
                If decisionFeudalEventDecision > 0 Then
                    If decisionFeudalEventDecision = 1 Then
                        Dim virtusValue As Integer
                        virtusValue = Val(game.Data.StringListObj(decisionFeudalLevelPositiveStringId).GetData2(0, regId, 1, "virtus", 2))

                        Dim decisionFeudalEvent As Integer
                        decisionFeudalEvent = Val(game.Data.StringListObj(decisionFeudalLevelPositiveStringId).GetData2(0, regId, 1, "feudalEventDecisionRound", 2))

                        Dim populaceChallenge As Integer
                        populaceChallenge = 60
                        ' The populace challenge is the number of rounds since the last accepted
                        ' feudal decision, capped at 60. It stays 60 when no earlier round is
                        ' recorded.
                        If decisionFeudalEvent > 0 Then
                            populaceChallenge = game.Data.Round - decisionFeudalEvent
                        End If

                        If populaceChallenge > 60 Then populaceChallenge = 60

                        Dim VirtusIncrease As Integer
                        ' The dice result is scaled by challenge/60 and rounded to even. A
                        ' challenge of 30 halves it, and a challenge of 0, reached when the last
                        ' decision was in this same round, gives 0.
                        VirtusIncrease = game.EventRelatedObj.Helper_RollDice(20, 5) * (populaceChallenge) / 60

                        '##############AI is corupted in the 80s due to low heart of the loyal. 
                        'So more attempts to let meritocracy increase its virtus 
                        If useAi = True And virtusValue < 250 Then
                            ' Both bonuses apply when virtus is under 250, for +20, and only the
                            ' second applies from 250 to 399.
                            VirtusIncrease += 10
                        End If
                        If useAi = True And virtusValue < 400 Then
                            VirtusIncrease += 10
                        End If
                        ' Stored virtus is on a scale ten times the increase and is capped at
                        ' 1000. An increase of 25 adds 250.
                        virtusValue += VirtusIncrease * 10
                        If virtusValue > 1000 Then virtusValue = 1000
                        game.Data.StringListObj(decisionFeudalLevelPositiveStringId).SetData2(0, regId, 1, "virtus", 2, virtusValue, False)

                        ' A fresh cooldown of at least 20 rounds starts now. The current round is
                        ' also recorded so that the next challenge can be measured from it.
                        decisionFeudalLevelCooldownDate = game.Data.Round + 20 + game.EventRelatedObj.Helper_RollDice(20, 2)
                        game.Data.StringListObj(decisionFeudalLevelPositiveStringId).SetData2(0, regId, 1, "feudalEventDecisionRound", 2, game.Data.Round, False)

                        ' The level is raised before the candidate lookup, so the candidates and
                        ' zones are sought for the new level, unlike the decision blocks, which
                        ' pass level+1.
                        decisionFeudalLevel += 1
                        loyalCandidates = CheckBestFactionsOrZonesForFeudal(regId, decisionFeudalLevel, True, False, False, True, False)
                        Dim getDynastyString As String
                        getDynastyString = ""
                        Dim coreZoneList2 As SimpleList
                        Dim currentZoneAssignmentValue As String
                        For i = 0 To loyalCandidates.Counter

                            decisionFactionDynastyStringId2 = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 196, 0, 0))

                            Dim localRegId As Integer
                            ' Column 6 of the faction's row points to a row in the SE_Data 196
                            ' list. Column 4 of that row gives the name the dynasty will be built
                            ' from.
                            localRegId = Val(game.Data.StringListObj(decisionFactionDynastyStringId).GetData(0, loyalCandidates.Id(i), 6))
                            Dim localRegCapital As String
                            localRegCapital = game.Data.StringListObj(decisionFactionDynastyStringId2).GetData(0, localRegId, 4)

                            Dim feudalLevelEverBeginning As Integer
                            feudalLevelEverBeginning = Val(game.Data.StringListObj(decisionFactionDynastyStringId).GetData(0, loyalCandidates.Id(i), 16))

                            Dim regToDynastyString As String
                            regToDynastyString = ""
                            Dim regToDynastySymbolString As String

                            ' This branch handles a faction that has never been made a dynasty
                            ' before and has a positive Data2. Column 16 records the round it
                            ' first becomes one, so it is renamed only once.
                            If feudalLevelEverBeginning < 1 And loyalCandidates.Data2(i) > 0 Then
                                game.Data.StringListObj(decisionFactionDynastyStringId).SetData(0, loyalCandidates.Id(i), 16, game.Data.Round, False)

                                regToDynastyString = game.Data.StringListObj(decisionFactionDynastyStringId).GetData(0, loyalCandidates.Id(i), 4)

                                If useAi = False Then
                                    Dim splitString As String

                                    splitString = localRegCapital
                                    regToDynastySymbolString = Left(localRegCapital, 1)

                                    ' The counter variable is reused only to hold this roll.
                                    ' Values 0 to 33 give Clan (34 in 100), 34 to 66 give House
                                    ' (33 in 100), and the rest give Family.
                                    decisionProgressCounterValuePositive = DrawMod.RandyNumber.Next(0, 100)

                                    tempString = localRegCapital + " Family"
                                    tempString2 = regToDynastySymbolString + "F"
                                    If decisionProgressCounterValuePositive <= 33 Then
                                        tempString = localRegCapital + " Clan"
                                        tempString2 = regToDynastySymbolString + "C"
                                    ElseIf decisionProgressCounterValuePositive <= 66 Then
                                        tempString = "House " + localRegCapital
                                        tempString2 = "H" + regToDynastySymbolString
                                    End If
                                    ' For example, the name "Roma" gives "Roma Clan" with "♔RC",
                                    ' "House Roma" with "♔HR", or "Roma Family" with "♔RF". These
                                    ' are stored in columns 4 and 10.
                                    tempString2 = "♔" + tempString2
                                    game.Data.StringListObj(decisionFactionDynastyStringId).SetData(0, loyalCandidates.Id(i), 4, tempString, False)
                                    game.Data.StringListObj(decisionFactionDynastyStringId).SetData(0, loyalCandidates.Id(i), 10, tempString2, False)


                                    getDynastyString += regToDynastyString + " has become " + tempString + " (" + tempString2 + ")"
                                    'Else should remain as Faction Name
                                End If
                            Else
                                regToDynastyString = game.Data.StringListObj(decisionFactionDynastyStringId).GetData(0, loyalCandidates.Id(i), 4)
                            End If

                            ' Lists zones for the new level. The loop picks those whose Data2
                            ' equals this faction's id, records that faction as the zone's dynasty
                            ' and makes the zone a fief.
                            coreZoneList2 = CheckBestFactionsOrZonesForFeudal(regId, decisionFeudalLevel, False, True, False, False, True)
                            For k = 0 To coreZoneList2.Counter
                                If coreZoneList2.Data2(k) = loyalCandidates.Id(i) Then
                                    game.Data.StringListObj(decisionMeritocracyStringId2).SetData2(0, coreZoneList2.Id(k), 1, "dynasty", 2, coreZoneList2.Data2(k), True)
                                    Helper_ZoneBecomeFief(coreZoneList2.Id(k))

                                    ' Column 7 of the zone's row in the SE_Data 123 list supplies
                                    ' the fief name quoted in the text.
                                    currentZoneAssignmentValue = game.Data.StringListObj(decisionFriendlyZoneStringId).GetData(0, coreZoneList2.Id(k), 7)
                                    ' When a sentence was begun for this faction above, the text
                                    ' continues it. Otherwise the text starts with
                                    ' the faction name.
                                    If loyalCandidates.Data2(i) > 0 And feudalLevelEverBeginning < 1 And useAi = False Then
                                        getDynastyString += " and has acquired fief '" + currentZoneAssignmentValue + "'"
                                    Else
                                        getDynastyString += regToDynastyString + " has acquired fief '" + currentZoneAssignmentValue + "'"
                                    End If


                                End If
                            Next

                            ' Each faction's text is closed with a period unless the accumulated
                            ' text already ends in one. The text keeps growing across all
                            ' candidates.
                            If getDynastyString.Length > 3 And Right(getDynastyString, 1) <> "." Then
                                getDynastyString += "."
                            End If

                        Next

                        Dim decisionMobilizationListId As Integer
                        Dim decisionMobilization As Integer
                        ' The string list named by RuleVar(971) supplies a highest value. The
                        ' result below is passed as the first argument of Helper_AddCinematic.
                        decisionMobilizationListId = game.HandyFunctionsObj.GetStringListByID(game.Data.RuleVar(971))

                        decisionMobilization = game.Data.StringListObj(decisionMobilizationListId).GetHighestValue(0, False)
                        ' The highest value is divided by 10 and rounded to even, floored at 0,
                        ' then increased by 1, so the result is never below 1. A highest value of
                        ' 37 gives 4 and then 5; a negative value gives 1.
                        decisionMobilization = decisionMobilization / 10
                        If decisionMobilization < 0 Then decisionMobilization = 0
                        decisionMobilization += 1
                        If decisionMobilization < 1 Then
                            decisionMobilization = 1
                        End If

                        Dim getString As String

                        ' Every level shows the increase as it is, so 25 reads "+25".
                        If decisionFeudalLevel = 1 Then
                            getString = "Feudal Code has been drawn up and signed by the Senate. "
                            ' "Ecstatic" depends on the size of the increase, while "enthusiatic"
                            ' depends only on the rounds since the last decision. A 60-round
                            ' challenge with a small roll therefore still reads enthusiatic.
                            If VirtusIncrease >= 40 Then
                                getString += "The Populace is ecstatic. "
                            ElseIf populaceChallenge >= 20 Then
                                getString += "The Populace is enthusiatic. "
                            End If
                            getString += "Virtus +" + VirtusIncrease.ToString + ". The creation of Dynasties will bring our <nation> unity, glory and strength!"
                        Else
                            getString = "The Feudal Code has been extended and is now at Feudal Level " + decisionFeudalLevel.ToString + ". "
                            If VirtusIncrease >= 40 Then
                                getString += "The Populace is ecstatic. "
                            ElseIf populaceChallenge >= 20 Then
                                getString += "The Populace is enthusiatic. "
                            End If
                            getString += "Virtus +" + VirtusIncrease.ToString + ". Allocation of more power to the great Dynasties will lead to a resurgence of strength, honor and unity for our great <nation>."
                        End If

                        If getDynastyString.Length > 1 Then
                            getString += " " + getDynastyString
                        End If

                        ' The image path follows the new level, so level 2 loads
                        ' shadow/complex1/feudal2.jpg. The same text also goes into a regime news
                        ' report without a cinematic.
                        game.EventRelatedObj.Helper_AddCinematic(decisionMobilization, "Reached Feudal Level " + decisionFeudalLevel.ToString(), getString, "", "shadow/complex1/feudal" + decisionFeudalLevel.ToString() + ".jpg", 3, -1, Nothing, -1, -1, "", "")
                        game.EventRelatedObj.Helper_AddDetailedReport(DetailType.RegimeNewsWithoutCinematic, regId, getString, -1)

                    Else
                        ' A positive decision other than 1 leaves level and virtus unchanged and
                        ' starts a shorter cooldown of only the dice roll.
                        decisionFeudalLevelCooldownDate = game.Data.Round + game.EventRelatedObj.Helper_RollDice(20, 2)
                    End If
                Else
                    ' With no decision stored, the pending event lapses and the same short
                    ' cooldown applies.
                    decisionFeudalLevelCooldownDate = game.Data.Round + game.EventRelatedObj.Helper_RollDice(20, 2)
                End If
            End If

            ' The decision is always cleared. A stored decision is therefore used at most once,
            ' and a human regime's new event is saved with decision 0.
            decisionFeudalEventDecision = 0

            'Update Cooldown
            game.Data.StringListObj(decisionFeudalLevelPositiveStringId).SetData2(0, regId, 1, "cooldownFeudalLevel", 2, decisionFeudalLevelCooldownDate, True)

            'Update Datas
            game.Data.StringListObj(decisionFeudalLevelPositiveStringId).SetData2(0, regId, 1, "feudalEvent", 2, decisionEvent, True)
            ' The level is saved even when unchanged. When an event was resolved in this call, the
            ' stored event is 0 by this point.
            game.Data.StringListObj(decisionFeudalLevelPositiveStringId).SetData2(0, regId, 1, "feudalLevel", 2, decisionFeudalLevel, True)
            game.Data.StringListObj(decisionFeudalLevelPositiveStringId).SetData2(0, regId, 1, "feudalEventDecision", 2, decisionFeudalEventDecision, True)
        End Sub


End Class
