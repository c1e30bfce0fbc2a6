' Builds and resolves one screen of a regime-history questionnaire, picking the question from
' game.Data.TempVar(0) and using the CHOICE user-data key to tell a display pass from an answer
' pass. On a display pass (CHOICE 0), it sets the question text and up to three options, then
' draws them as text plus buttons A–C that write CHOICE 1–3 for eventID. On an answer pass, it
' rebuilds the same option data, applies the picked option's effects to shared string lists,
' resets CHOICE to 0 and returns before drawing. Steps 110–160 use hardcoded options that each add
' 15 to one regime feature. Steps 210–230 draw options from the leader-proposal string list,
' filtered by rows earlier answers stored, and can add assets, factions and leaders.
Partial Public Class EventRelatedClass


    Sub Hardcoded_Customization_Turn1(ByVal feedback As Integer)
        'hardcoded choices
        Dim evData As String = "SE_Data"
        Dim IO As String = "SE_IO"
        Dim Trade As String = "SE_Trade"

        Dim listStringID As Integer = CheckStringlistID(IO, 158, 0, 0)
        'choices
        Dim livChoicesID As Integer = CheckStringlistID("SE_Present", 165, 0, 0)
        Dim livChoicesList As Integer = game.HandyFunctionsObj.GetStringListByID(livChoicesID)

        ' Every per-regime lookup and write below is keyed by the id of the regime whose turn it
        ' is.
        Dim regime As Integer = game.Data.RegimeObj(game.Data.Turn).id

        ' A negative or unparsable CHOICE is treated as 0, so the method takes the display path
        ' and applies nothing.
        Dim choice As Integer = Val(CheckUDSKey("CHOICE", "", 0, 0))
        If choice < 0 Then choice = 0
        Dim eventID As Integer = CheckGetEventByLib("SE_Present", 575, 0, 0)
        ' TempVar(0) selects the step: 10 is text only, 110–160 are hardcoded questions, 210–230
        ' draw options from proposal rows, and anything above 230 gets placeholder text.
        Dim pdockType As Integer = game.Data.TempVar(0)

        Dim historyText As String = ""
        Dim historyAText As String = ""
        Dim historyBText As String = ""
        Dim historyCText As String = ""
        Dim historyADescription As String = ""
        Dim historyBDescription As String = ""
        Dim historyCDescription As String = ""
        Dim historyAReward As String = ""
        Dim historyBReward As String = ""
        Dim historyCReward As String = ""
        Dim rewardString As String
        Dim logText As String

        'get faction leader rewards
        Dim stringlistNr_SE_Present_Leader_Proposals As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(evData, 387, 0, 0))
        Dim stringlistNr_SE_Present_Leader_Facts As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(evData, 388, 0, 0))
        Dim stringlistNr_SE_Present_Leader_per_faction As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(evData, 184, 0, 0))
        Dim stringlistNr_SE_Present_Leader_per_regime As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(evData, 186, 0, 0))

        Dim stringlistNr_SE_Faction_Facts As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(evData, 196, 0, 0))
        Dim stringlistNr_SE_Faction_Leader_Facts As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(evData, 197, 0, 0))
        Dim stringlistNr_SE_Regime_Leaders As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(evData, 123, 0, 0))
        Dim stringlistNr_SE_Regime_Features_Current_per_Regime As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(evData, 210, 0, 0))
        Dim stringlistNr_SE_Regime_Features_Proposals_per_regime As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(CheckStringlistID(evData, 200, 0, 0))
        Dim stringlistNr_SE_Regimes As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(CheckStringlistID(evData, 143, 0, 0))
        Dim stringlistNr_SE_Regimes_Begin As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(CheckStringlistID(evData, 199, 0, 0))
        Dim stringlistNr_SE_Factions As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(evData, 144, 0, 0))

        Dim stringlistNr_SE_Characters As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(evData, 148, 0, 0))
        Dim stringlistNr_SE_Characters_Attributes As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(evData, 201, 0, 0))
        Dim stringlistNr_SE_Characters_Social_Class As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(evData, 202, 0, 0))

        ' Column 12 of this regime's row in the regimes list is an id that selects a row in the
        ' regime-leaders list, whose column 6 gives locationId. The id itself is also reused as a
        ' location id when an asset is re-added for step 210.
        Dim oldLocationId As Integer = Val(game.Data.StringListObj(stringlistNr_SE_Regimes).GetData(0, regime, 12))
        Dim locationId As Integer = Val(game.Data.StringListObj(stringlistNr_SE_Regime_Leaders).GetData(6, oldLocationId, 0))

        ' IO_AddClear runs on both passes, so an answer pass leaves the screen cleared even though
        ' it exits before drawing.
        IO_AddClear()

        ' Helper_Lookup_SetForRegime must be called before the Helper_Lookup call near the end,
        ' which processes the <NATION> placeholders in the question texts.
        Helper_Lookup_SetForRegime(regime)

        ' Step 10 sets only the question, so no option text is set and no buttons are drawn. A
        ' CHOICE value on this step reaches no branch that applies effects.
        If pdockType = 10 Then historyText = "The great cities were destroyed in the Dissolution War. The remainders of humanity dispersed into the Wastelands. Hiding, Scavenging, Fighting... trying to scrape out a living. Trying to survive. The forefathers of our <NATION> were among them."

        ' Each historyXDescription in steps 110–160 is a regime-feature key. On the answer pass,
        ' the picked one selects which feature gets +15.
        If pdockType = 110 Then
            historyText = "Starvation and structural lack of foodstuffs was the biggest enemy. There was less food than people to feed. How did your ancestors manage to avoid chaos and anarchy in their community?"
            historyAText = "By shooting anyone that protested starvation"
            historyADescription = "enforcement"
            historyBText = "By promising technological breakthroughs to give hope"
            historyBDescription = "government"
            historyCText = "By sacrificing the old to save the young"
            historyCDescription = "commerce"
        End If
        If pdockType = 120 Then
            historyText = "They were not alone. Other survivors fleeing the destroyed cities had followed them. These others were aggressive and tried to enslave our forefathers. How did they manage to pacify their enemies?"
            historyAText = "They paid them a big bribe to leave their Zone"
            historyADescription = "government"
            historyBText = "They fought and at a huge cost they chased them off"
            historyBDescription = "enforcement"
            historyCText = "They found a strong ally beyond their Zone who helped destroy them"
            historyCDescription = "commerce"
        End If
        If pdockType = 130 Then
            historyText = "The predecessor entity of our <NATION> managed to knit their people in a tight and coherent group. How did they manage to do this?"
            historyAText = "They swore sacred oaths of loyalty"
            historyADescription = "heart"
            historyBText = "They wrote a book of law and enforced it strongly"
            historyBDescription = "mind"
            historyCText = "They did many great deeds that inspired awe and loyalty"
            historyCDescription = "fist"
        End If
        If pdockType = 140 Then
            historyText = "Upon stability returned there were those who did better than others. Who where the people that grew richer and more powerful than the masses?"
            historyAText = "The clever ones that controlled key resources"
            historyADescription = "fist"
            historyBText = "The artisans that worked hard and supplied goods and services that were needed"
            historyBDescription = "mind"
            historyCText = "Nobody. People who tried to amass more wealth than others were executed."
            historyCDescription = "heart"
        End If
        If pdockType = 150 Then
            historyText = "A series of ancient leaders led our people from the brink of starvation to a more prosperous small survivor community. What was the sacred goal of our leaders of yore?"
            historyAText = "The rediscovery of lost knowledge and technology"
            historyADescription = "meritocracy"
            historyBText = "A strong militia that could protect and conquer"
            historyBDescription = "autocracy"
            historyCText = "The happiness and quality of life of the people"
            historyCDescription = "democracy"
        End If
        If pdockType = 160 Then
            historyText = "At around the time your father was born a rebellion took place against the leaders and principles of our <NATION>. It was a rebellion against...  "
            historyAText = "Against the authoritarian and dictatorial leader"
            historyADescription = "democracy"
            historyBText = "Against the corruption and the lack of progress"
            historyBDescription = "meritocracy"
            historyCText = "Against the softness and indecision of the leaders "
            historyCDescription = "autocracy"
        End If

        ' Appends the feature and bonus to each option, e.g. step 110 option A becomes "By
        ' shooting anyone that protested starvation. enforcement +15". The 15 matches the fixed
        ' reward applied on the answer pass.
        If pdockType >= 110 And pdockType <= 160 Then
            If historyAText.Length > 0 Then
                historyAReward = ""
                historyAText &= ". " & historyADescription & " +15"
            End If

            If historyBText.Length > 0 Then
                historyBReward = ""
                historyBText &= ". " & historyBDescription & " +15"
            End If

            If historyCText.Length > 0 Then
                historyCReward = ""
                historyCText &= ". " & historyCDescription & " +15"
            End If
        End If

        Dim livingProposalSlList As New SimpleList
        ' typeToUseForRegimeFeature stays 0 only outside this range. Here it is 1, 2 or 3 and must
        ' equal a proposal's column 2 for that proposal to be offered.
        If pdockType >= 210 And pdockType <= 230 Then
            'select regime feature to look for (democracy, meritocracy or autocracy)
            Dim typeToUseForRegimeFeature As Integer = 0
            If pdockType = 210 Then
                typeToUseForRegimeFeature = 1
                historyText = "What is the specific fortitude of your people?"
            End If
            If pdockType = 220 Then
                typeToUseForRegimeFeature = 2
                historyText = "What is the special institution of " & game.Data.RegimeObj(game.Data.Turn).Name & "?"
            End If
            If pdockType = 230 Then
                typeToUseForRegimeFeature = 3
                historyText = "What is the goal of the leader Faction you have the best relation with?"
            End If


            ' Scans every proposal row. Column 0 is the row id stored in the option list, column 5
            ' is the feature key, column 8 is an asset id, and column 15 is a grouping key used
            ' for exclusion below.
            For i As Integer = 0 To game.Data.StringListObj(stringlistNr_SE_Present_Leader_Proposals).Length
                Dim rowId As Integer = Val(game.Data.StringListObj(stringlistNr_SE_Present_Leader_Proposals).Data(i, 0))
                Dim proposalList As Integer = Val(game.Data.StringListObj(stringlistNr_SE_Present_Leader_Proposals).Data(i, 1))
                rewardString = game.Data.StringListObj(stringlistNr_SE_Present_Leader_Proposals).Data(i, 5)
                Dim regimeFeature As Integer = Val(game.Data.StringListObj(stringlistNr_SE_Present_Leader_Proposals).Data(i, 2))
                Dim reward As Integer = Val(game.Data.StringListObj(stringlistNr_SE_Present_Leader_Proposals).Data(i, 8))
                Dim presentProposal As Integer = Val(game.Data.StringListObj(stringlistNr_SE_Present_Leader_Proposals).Data(i, 15))

                Dim proposalAvailable As Boolean = True

                ' For step 210, a proposal is dropped when the per-faction list already has a row
                ' whose column 1 matches its column 8 for this regime. Rows with that shape are
                ' what the step-210 answer adds, so an asset granted once is not offered again.
                If typeToUseForRegimeFeature = 1 Then
                    Dim ideologyCount As Integer = Val(game.Data.StringListObj(stringlistNr_SE_Present_Leader_per_faction).GetData2(1, reward, 2, regime, 0))
                    If ideologyCount > 0 Then proposalAvailable = False
                End If

                Dim rewardIdeologyAvailableForPlayer As Boolean = False
                ' For step 230, the flag becomes true when any per-regime proposal row for this
                ' regime resolves to a social-class entry above 0 for this rewardString. The flag
                ' only changes the weight given to the proposal.
                If typeToUseForRegimeFeature = 3 Then
                    For j As Integer = 0 To game.Data.StringListObj(stringlistNr_SE_Regime_Features_Proposals_per_regime).Length
                        Dim assetId As Integer = Val(game.Data.StringListObj(stringlistNr_SE_Regime_Features_Proposals_per_regime).Data(j, 0))
                        Dim locationId_PlayerPlayers_Regimes_Locs_List As Integer = Val(game.Data.StringListObj(stringlistNr_SE_Regime_Features_Proposals_per_regime).Data(j, 3))
                        If locationId_PlayerPlayers_Regimes_Locs_List = regime Then
                            Dim factionId As Integer = Val(game.Data.StringListObj(stringlistNr_SE_Characters_Social_Class).GetData2(0, assetId, 1, rewardString, 2))
                            If factionId > 0 Then
                                rewardIdeologyAvailableForPlayer = True
                            End If
                        End If
                    Next
                End If

                ' A proposal is excluded when any fact row for this regime points to a proposal
                ' with the same column-15 key. Answers to steps 210–230 and the personality rows
                ' added below both write such fact rows.
                For j As Integer = 0 To game.Data.StringListObj(stringlistNr_SE_Present_Leader_Facts).Length
                    Dim fakRegimeId As Integer = Val(game.Data.StringListObj(stringlistNr_SE_Present_Leader_Facts).Data(j, 0))
                    Dim fakProposalId As Integer = Val(game.Data.StringListObj(stringlistNr_SE_Present_Leader_Facts).Data(j, 1))
                    If fakRegimeId = regime Then
                        Dim usedProposalKey As Integer = Val(game.Data.StringListObj(stringlistNr_SE_Present_Leader_Proposals).GetData(0, fakProposalId, 15))
                        If usedProposalKey = presentProposal Then proposalAvailable = False
                    End If
                Next
                ' Flagged proposals get weight 3 and all others get 10000000. If the weighted draw
                ' below is proportional to weight, as its name says, the heavy entries are far
                ' likelier to be removed, so flagged proposals tend to survive.
                If proposalAvailable = True And regimeFeature = typeToUseForRegimeFeature Then
                    If rewardIdeologyAvailableForPlayer = False Then
                        livingProposalSlList.Add(rowId, 10000000, 0, 0, 0, 0, 0, True, False)
                    Else
                        livingProposalSlList.Add(rowId, 3, 0, 0, 0, 0, 0, True, False)
                    End If
                End If
            Next

            'refine
            Do Until livingProposalSlList.Counter <= 2
                ' The seed depends only on GameID, Turn and the current Counter, e.g. GameID 7,
                ' Turn 3, Counter 5 gives seed 26. An answer pass therefore removes the same slots
                ' as the display pass, provided the proposal and fact lists have not changed in
                ' between. The answer code below depends on this when it reads Id(choice - 1).
                Dim index As Integer = livingProposalSlList.GetRandomSlotbasedOnWeightWithSeed(game.Data.GameID * game.Data.Turn + livingProposalSlList.Counter)
                livingProposalSlList.RemoveNr(index)
            Loop
            ' Slots 0, 1 and 2 become options A, B and C, the order the buttons and the choice - 1
            ' index use. Column 3 of the proposal row is shown as the option text.
            For i As Integer = 0 To livingProposalSlList.Counter
                Dim reward As String = game.Data.StringListObj(stringlistNr_SE_Present_Leader_Proposals).GetData(0, livingProposalSlList.Id(i), 3)
                Dim description As String = ""
                If i = 0 Then
                    historyAText = reward
                    historyADescription = rewardString
                    historyAReward = description & vbNewLine & historyADescription & " +15"
                End If
                If i = 1 Then
                    historyBText = reward
                    historyBDescription = rewardString
                    historyBReward = description & vbNewLine & historyBDescription & " +15"
                End If
                If i = 2 Then
                    historyCText = reward
                    historyCDescription = rewardString
                    historyCReward = description & vbNewLine & historyCDescription & " +15"
                End If
            Next
        End If


        ' Steps above 230 show only a placeholder line with the step number. On an answer pass
        ' they reach only the personality-key block.
        If pdockType > 230 Then
            historyText = "Steppy " & pdockType.ToString & "."

        End If

        ' Effects are applied here and the method then exits without drawing. Only CHOICE values
        ' 1–3 match an option.
        If choice > 0 Then
            If pdockType >= 210 And pdockType <= 230 Then
                'get regime feature to use
                rewardString = game.Data.StringListObj(stringlistNr_SE_Present_Leader_Proposals).GetData(0, livingProposalSlList.Id(choice - 1), 5)
                Dim reward As Integer = Val(game.Data.StringListObj(stringlistNr_SE_Present_Leader_Proposals).GetData(0, livingProposalSlList.Id(choice - 1), 6))

                ' The current level is the column-2 value of the row keyed by this regime and
                ' feature. A missing or non-numeric value reads as 0, e.g. 0 + 6 stores 6. The
                ' final True is passed to SetData2 when writing the new level.
                Dim regimeFeatureLevel As Integer = Val(game.Data.StringListObj(stringlistNr_SE_Regime_Features_Current_per_Regime).GetData2(0, regime, 1, rewardString, 2))
                regimeFeatureLevel = regimeFeatureLevel + reward
                game.Data.StringListObj(stringlistNr_SE_Regime_Features_Current_per_Regime).SetData2(0, regime, 1, rewardString, 2, regimeFeatureLevel, True)
            End If
            ' For steps 110–160 the feature key comes from the picked option's description and the
            ' amount is always 15. For example, step 120 with choice 2 raises "enforcement" from
            ' 30 to 45.
            If pdockType > 100 And pdockType < 200 Then
                logText = ""
                If choice = 1 Then rewardString = historyADescription
                If choice = 2 Then rewardString = historyBDescription
                If choice = 3 Then rewardString = historyCDescription
                Dim reward As Integer = 15
                Dim regimeFeatureLevel As Integer = Val(game.Data.StringListObj(stringlistNr_SE_Regime_Features_Current_per_Regime).GetData2(0, regime, 1, rewardString, 2))
                regimeFeatureLevel = regimeFeatureLevel + reward
                game.Data.StringListObj(stringlistNr_SE_Regime_Features_Current_per_Regime).SetData2(0, regime, 1, rewardString, 2, regimeFeatureLevel, True)
            End If
            'link it
            If pdockType >= 210 And pdockType <= 230 Then
                ' Records (regime, chosen proposal id) as a fact. The filter above reads this row
                ' on later passes, so proposals that share its column-15 key are no longer offered
                ' to this regime. It is written after the option list was rebuilt, so Id(choice -
                ' 1) still matches what was shown.
                game.Data.StringListObj(stringlistNr_SE_Present_Leader_Facts).AddRowWithData(regime.ToString, livingProposalSlList.Id(choice - 1).ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

                ' For step 210, a positive column 8 grants an asset and a positive column 7
                ' removes and re-adds one. Either, both or neither may apply.
                If pdockType = 210 Then
                    'add new assetskey for existing assets id
                    Dim present_asset As Integer = Val(game.Data.StringListObj(stringlistNr_SE_Present_Leader_Proposals).GetData(0, livingProposalSlList.Id(choice - 1), 8))
                    If present_asset > 0 Then
                        ' The new row id is one above the highest column-0 value, e.g. 4 gives 5.
                        ' A negative result is clamped to 0, so this case yields 1.
                        Dim stringListRow As Integer = game.Data.StringListObj(stringlistNr_SE_Present_Leader_per_faction).GetHighestValue(0, False)
                        If stringListRow < 0 Then stringListRow = 0
                        stringListRow += 1
                        ' The row stores the new id, the asset, the regime, 50 and 0. Four
                        ' per-regime keys are then set to 1 for this new row id.
                        game.Data.StringListObj(stringlistNr_SE_Present_Leader_per_faction).AddRowWithData(stringListRow.ToString, present_asset.ToString, regime.ToString, 50.ToString, 0.ToString)
                        game.Data.StringListObj(stringlistNr_SE_Present_Leader_per_regime).SetData2(0, stringListRow, 1, "confirmBudget", 2, 1, True)
                        game.Data.StringListObj(stringlistNr_SE_Present_Leader_per_regime).SetData2(0, stringListRow, 1, "lastRound", 2, 1, True)
                        game.Data.StringListObj(stringlistNr_SE_Present_Leader_per_regime).SetData2(0, stringListRow, 1, "confirmResearch", 2, 1, True)
                        game.Data.StringListObj(stringlistNr_SE_Present_Leader_per_regime).SetData2(0, stringListRow, 1, "confirmOob", 2, 1, True)
                    End If
                    'remove existing assets
                    Dim present_asset_to_remove As Integer = Val(game.Data.StringListObj(stringlistNr_SE_Present_Leader_Proposals).GetData(0, livingProposalSlList.Id(choice - 1), 7))
                    ' Character rows at locationId whose faction shares the removed asset's
                    ' column-14 value are deleted, but only when the asset's column 2 is above 1.
                    ' Helper_AddAsset is then called with the asset in either case, at the X/Y of
                    ' the location that oldLocationId resolves to.
                    If present_asset_to_remove > 0 Then
                        Dim locationId_PlayerPlayers_Regimes_Locs_List As Integer = locationId
                        Dim playerId As Integer = oldLocationId
                        playerId = game.HandyFunctionsObj.GetLocationByID(playerId)
                        Dim playerX As Integer = game.Data.LocObj(playerId).X
                        Dim playerY As Integer = game.Data.LocObj(playerId).Y
                        Dim fak1 As Integer = Val(game.Data.StringListObj(stringlistNr_SE_Factions).GetData(0, present_asset_to_remove, 2))
                        Dim typeDock As Integer = Val(game.Data.StringListObj(stringlistNr_SE_Factions).GetData(0, present_asset_to_remove, 14))
                        If fak1 > 1 Then
                            ' Runs from the last index down to 0, so RemoveRow cannot shift a row
                            ' that has not been visited yet.
                            For k As Integer = game.Data.StringListObj(stringlistNr_SE_Characters).Length To 0 Step -1
                                Dim locationId_PlayerPlayers_Regimes_Locs_List2 As Integer = Val(game.Data.StringListObj(stringlistNr_SE_Characters).Data(k, 0))
                                If locationId_PlayerPlayers_Regimes_Locs_List2 = locationId Then
                                    Dim present_asset_to_remove2 As Integer = Val(game.Data.StringListObj(stringlistNr_SE_Characters).Data(k, 1))
                                    Dim typeDock2 As Integer = Val(game.Data.StringListObj(stringlistNr_SE_Factions).GetData(0, present_asset_to_remove2, 14))
                                    If typeDock2 = typeDock Then
                                        game.Data.StringListObj(stringlistNr_SE_Characters).RemoveRow(k)
                                    End If
                                End If
                            Next
                        End If
                        'new option
                        Helper_AddAsset(locationId_PlayerPlayers_Regimes_Locs_List, playerX, playerY, present_asset_to_remove, False)
                    End If

                End If
                If pdockType = 230 Then
                    ' For step 230, column 5 is used as the faction type, column 10 is passed to
                    ' both character rolls (minus 1 for the second), and columns 11–14 are
                    ' character-trait ids that get random boosts when positive.
                    Dim factionLeadershipType As String = game.Data.StringListObj(stringlistNr_SE_Present_Leader_Proposals).GetData(0, livingProposalSlList.Id(choice - 1), 5)
                    Dim features_Faction_Leader_Facts_Row_10_Idealist_char As Integer = Val(game.Data.StringListObj(stringlistNr_SE_Present_Leader_Proposals).GetData(0, livingProposalSlList.Id(choice - 1), 10))
                    Dim features_Faction_Leader_Facts_Row_11_Destroyer_char As Integer = Val(game.Data.StringListObj(stringlistNr_SE_Present_Leader_Proposals).GetData(0, livingProposalSlList.Id(choice - 1), 11))
                    Dim features_Faction_Leader_Facts_Row_12_Relationship_char As Integer = Val(game.Data.StringListObj(stringlistNr_SE_Present_Leader_Proposals).GetData(0, livingProposalSlList.Id(choice - 1), 12))
                    Dim features_Faction_Leader_Facts_Row_13_Lifestyle_char As Integer = Val(game.Data.StringListObj(stringlistNr_SE_Present_Leader_Proposals).GetData(0, livingProposalSlList.Id(choice - 1), 13))
                    Dim features_Faction_Leader_Facts_Row_14_Favorite_char As Integer = Val(game.Data.StringListObj(stringlistNr_SE_Present_Leader_Proposals).GetData(0, livingProposalSlList.Id(choice - 1), 14))

                    'create new faction
                    Helper_AddFaction(regime, factionLeadershipType, -1)

                    'create new leader
                    'randomize character
                    Dim stringListRow As Integer = game.Data.StringListObj(stringlistNr_SE_Regime_Features_Proposals_per_regime).GetHighestValue(0, False)
                    Dim rulerCulture As Integer = Val(game.Data.StringListObj(stringlistNr_SE_Regimes).GetData(0, regime, 2))
                    ' stringListRow was read after Helper_AddFaction, so it reflects any row that
                    ' call added to the per-regime proposal list. Both new characters store it in
                    ' column 13 of the faction facts.
                    Dim leaderId As Integer = Helper_RollCharacter(rulerCulture, game.Data.Turn, evData, 0, 0, "", -1, features_Faction_Leader_Facts_Row_10_Idealist_char, -1, False, -1, -1, False, -1, False)
                    ' Each positive trait id adds Helper_RollDice(20, 1) to this character's
                    ' stored value for that trait. A missing value starts at 0.
                    If features_Faction_Leader_Facts_Row_11_Destroyer_char > 0 Then
                        Dim game_x As Integer = Val(game.Data.StringListObj(stringlistNr_SE_Regimes_Begin).GetData2(0, leaderId, 1, features_Faction_Leader_Facts_Row_11_Destroyer_char, 2))
                        game_x += Helper_RollDice(20, 1)
                        game.Data.StringListObj(stringlistNr_SE_Regimes_Begin).SetData2(0, leaderId, 1, features_Faction_Leader_Facts_Row_11_Destroyer_char, 2, game_x, True)
                    End If
                    If features_Faction_Leader_Facts_Row_12_Relationship_char > 0 Then
                        Dim game_x As Integer = Val(game.Data.StringListObj(stringlistNr_SE_Regimes_Begin).GetData2(0, leaderId, 1, features_Faction_Leader_Facts_Row_12_Relationship_char, 2))
                        game_x += Helper_RollDice(20, 1)
                        game.Data.StringListObj(stringlistNr_SE_Regimes_Begin).SetData2(0, leaderId, 1, features_Faction_Leader_Facts_Row_12_Relationship_char, 2, game_x, True)
                    End If
                    If features_Faction_Leader_Facts_Row_13_Lifestyle_char > 0 Then
                        Dim game_x As Integer = Val(game.Data.StringListObj(stringlistNr_SE_Regimes_Begin).GetData2(0, leaderId, 1, features_Faction_Leader_Facts_Row_13_Lifestyle_char, 2))
                        game_x += Helper_RollDice(20, 1)
                        game.Data.StringListObj(stringlistNr_SE_Regimes_Begin).SetData2(0, leaderId, 1, features_Faction_Leader_Facts_Row_13_Lifestyle_char, 2, game_x, True)
                    End If
                    If features_Faction_Leader_Facts_Row_14_Favorite_char > 0 Then
                        Dim game_x As Integer = Val(game.Data.StringListObj(stringlistNr_SE_Regimes_Begin).GetData2(0, leaderId, 1, features_Faction_Leader_Facts_Row_14_Favorite_char, 2))
                        game_x += Helper_RollDice(20, 1)
                        game.Data.StringListObj(stringlistNr_SE_Regimes_Begin).SetData2(0, leaderId, 1, features_Faction_Leader_Facts_Row_14_Favorite_char, 2, game_x, True)
                    End If

                    'set social class = upperclass
                    game.Data.StringListObj(stringlistNr_SE_Faction_Facts).SetData(0, leaderId, 13, stringListRow, False)
                    'set faction facts
                    game.Data.StringListObj(stringlistNr_SE_Regime_Features_Proposals_per_regime).SetData(0, stringListRow, 6, leaderId, False)
                    'make that guy leader
                    game.Data.StringListObj(stringlistNr_SE_Faction_Leader_Facts).SetData2(0, leaderId, 1, factionLeadershipType, 2, 6, False)

                    ' rank is column 0 of the row at index Length in the per-faction list. If a
                    ' faction-fact row already has that value in column 7, the leader gets title
                    ' value 1. Otherwise the leader gets title value 5 and takes rank in column 7.
                    ' Either branch adds a log row (leaderId, 0, 1, 1, text) to string list 198.
                    Dim rank As Integer = Val(game.Data.StringListObj(stringlistNr_SE_Present_Leader_per_faction).Data(game.Data.StringListObj(stringlistNr_SE_Present_Leader_per_faction).Length, 0))
                    If game.Data.StringListObj(stringlistNr_SE_Faction_Facts).FindRow(7, rank) > -1 Then
                        'set title_advisor
                        game.Data.StringListObj(stringlistNr_SE_Faction_Facts).SetData(0, leaderId, 6, 1, False)
                        logText = "Then decided to join you."
                        Dim stringpdockID As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(evData, 198, 0, 0))
                        game.Data.StringListObj(stringpdockID).AddRowWithData(leaderId.ToString, 0.ToString, 1.ToString, 1.ToString, logText)
                    Else
                        'set title_regent
                        game.Data.StringListObj(stringlistNr_SE_Faction_Facts).SetData(0, leaderId, 6, 5, False)
                        game.Data.StringListObj(stringlistNr_SE_Faction_Facts).SetData(0, leaderId, 7, rank, False)
                        logText = "Then became director of your most recent council."
                        Dim stringpdockID As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(evData, 198, 0, 0))
                        game.Data.StringListObj(stringpdockID).AddRowWithData(leaderId.ToString, 0.ToString, 1.ToString, 1.ToString, logText)
                    End If


                    ' The second character is rolled with column 10 minus 1 and gets
                    ' Helper_RollDice(10, 1) boosts instead of 20. Its leader-fact value is 5,
                    ' where the first character's is 6.
                    leaderId = Helper_RollCharacter(rulerCulture, game.Data.Turn, evData, 0, 0, "", -1, features_Faction_Leader_Facts_Row_10_Idealist_char - 1, -1, False, -1, -1, False, -1, False)
                    If features_Faction_Leader_Facts_Row_11_Destroyer_char > 0 Then
                        Dim game_x As Integer = Val(game.Data.StringListObj(stringlistNr_SE_Regimes_Begin).GetData2(0, leaderId, 1, features_Faction_Leader_Facts_Row_11_Destroyer_char, 2))
                        game_x += Helper_RollDice(10, 1)
                        game.Data.StringListObj(stringlistNr_SE_Regimes_Begin).SetData2(0, leaderId, 1, features_Faction_Leader_Facts_Row_11_Destroyer_char, 2, game_x, True)
                    End If

                    If features_Faction_Leader_Facts_Row_12_Relationship_char > 0 Then
                        Dim game_x As Integer = Val(game.Data.StringListObj(stringlistNr_SE_Regimes_Begin).GetData2(0, leaderId, 1, features_Faction_Leader_Facts_Row_12_Relationship_char, 2))
                        game_x += Helper_RollDice(10, 1)
                        game.Data.StringListObj(stringlistNr_SE_Regimes_Begin).SetData2(0, leaderId, 1, features_Faction_Leader_Facts_Row_12_Relationship_char, 2, game_x, True)
                    End If
                    If features_Faction_Leader_Facts_Row_13_Lifestyle_char > 0 Then
                        Dim game_x As Integer = Val(game.Data.StringListObj(stringlistNr_SE_Regimes_Begin).GetData2(0, leaderId, 1, features_Faction_Leader_Facts_Row_13_Lifestyle_char, 2))
                        game_x += Helper_RollDice(10, 1)
                        game.Data.StringListObj(stringlistNr_SE_Regimes_Begin).SetData2(0, leaderId, 1, features_Faction_Leader_Facts_Row_13_Lifestyle_char, 2, game_x, True)
                    End If
                    If features_Faction_Leader_Facts_Row_14_Favorite_char > 0 Then
                        Dim game_x As Integer = Val(game.Data.StringListObj(stringlistNr_SE_Regimes_Begin).GetData2(0, leaderId, 1, features_Faction_Leader_Facts_Row_14_Favorite_char, 2))
                        game_x += Helper_RollDice(10, 1)
                        game.Data.StringListObj(stringlistNr_SE_Regimes_Begin).SetData2(0, leaderId, 1, features_Faction_Leader_Facts_Row_14_Favorite_char, 2, game_x, True)
                    End If
                    'set social class = upperclass
                    game.Data.StringListObj(stringlistNr_SE_Faction_Facts).SetData(0, leaderId, 13, stringListRow, False)

                    'set title = first-of-blood
                    game.Data.StringListObj(stringlistNr_SE_Faction_Leader_Facts).SetData2(0, leaderId, 1, factionLeadershipType, 2, 5, False)

                End If

                ' Runs for every 210–230 answer after the step-specific changes, passing the
                ' chosen proposal id, regime, 1 and the turn.
                Helper_ExecuteRegimeFeatEffects(livingProposalSlList.Id(choice - 1), regime, 1, game.Data.Turn)
            End If

            ' Runs for any step of 150 or more, including 210–230 and above 230. For 150 and 160
            ' it runs after this answer's +15, so that answer counts.
            If pdockType >= 150 Then
                Dim democracyLevel As Integer = Val(game.Data.StringListObj(stringlistNr_SE_Regime_Features_Current_per_Regime).GetData2(0, regime, 1, "democracy", 2))
                Dim meritocracyLevel As Integer = Val(game.Data.StringListObj(stringlistNr_SE_Regime_Features_Current_per_Regime).GetData2(0, regime, 1, "meritocracy", 2))
                Dim autocracyLevel As Integer = Val(game.Data.StringListObj(stringlistNr_SE_Regime_Features_Current_per_Regime).GetData2(0, regime, 1, "autocracy", 2))
                ' Key 11 is the default, which covers democracy leading and all ties. 28 or 29
                ' needs a strict lead, e.g. democracy 15, meritocracy 30, autocracy 30 keeps 11.
                Dim personalityKey As Integer = 11
                If meritocracyLevel > democracyLevel And meritocracyLevel > autocracyLevel Then personalityKey = 28
                If autocracyLevel > democracyLevel And autocracyLevel > meritocracyLevel Then personalityKey = 29

                ' This row goes into the same facts list the 210–230 filter scans, so it also
                ' excludes proposals sharing proposal 11's, 28's or 29's column-15 key.
                game.Data.StringListObj(stringlistNr_SE_Present_Leader_Facts).AddRowWithData(regime.ToString, personalityKey.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

                'set also factions
                If Helper_PolticsEnabled() = True Then republicaObj.InitialAdaptFactionsToRegime(regime)
            End If
        End If

        ' Resetting CHOICE lets the next run of this event take the display path. Exiting here
        ' skips all drawing on answer passes.
        If choice > 0 Then
            SetUDSKey("CHOICE", 0)
            Exit Sub
        End If

        ' Helper_Lookup processes only the question text. Option texts are drawn as they were
        ' built.
        historyText = Helper_Lookup(historyText)

        Dim xo As Integer = 20
        Dim yo As Integer = 20
        Dim wide As Integer = 1200
        ' The options start below the question, at least at y 90. For example, a question height
        ' of 50 gives 20 + 50 + 15 = 85, which is raised to 90, so buttons sit at 90, 130 and 170.
        yo += IO_AddTextAndReturnHeight(historyText, xo, yo, wide, IO_ColNr.Black, IO_FontNr.RegularBigger)
        yo += 15
        If yo < 90 Then yo = 90
        ' Each button is drawn only when its option text exists, carries CHOICE value 1, 2 or 3
        ' and targets eventID, which the answer pass above reads back.
        If historyAText.Length > 0 Then IO_AddButton("A.", xo, yo, 50, "CHOICE", 1, 0, "Click to select this history", eventID, 0)
        If historyBText.Length > 0 Then IO_AddButton("B.", xo, yo + 40, 50, "CHOICE", 2, 0, "Click to select this history", eventID, 0)
        If historyCText.Length > 0 Then IO_AddButton("C.", xo, yo + 80, 50, "CHOICE", 3, 0, "Click to select this history", eventID, 0)

        ' Option texts sit 60 pixels right of their button and 4 pixels lower, using the remaining
        ' width.
        If historyAText.Length > 0 Then IO_AddText(historyAText, xo + 60, yo + 4, wide - 60, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        If historyBText.Length > 0 Then IO_AddText(historyBText, xo + 60, yo + 44, wide - 60, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

        If historyCText.Length > 0 Then IO_AddText(historyCText, xo + 60, yo + 84, wide - 60, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

        ' UDSinputCounter is set to -1 after the display pass is drawn.
        game.EditObj.UDSinputCounter = -1
    End Sub

End Class
