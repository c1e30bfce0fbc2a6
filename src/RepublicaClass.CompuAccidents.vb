' Runs the Computer's checks on the characters tied to one register entry and applies rewards,
' threats, profile changes or accidents to them. Each call walks the rows of the modId_TFM list
' whose column 5 equals regId and whose column 6 is 1 to 10. For each such row it scores a
' suspicion value against a randomised defence for the character in column 0. A clear win for
' suspicion starts a persuasion contest, and a clear win for defence may grant one of five
' rewards. Persuasion failure raises the threat count or triggers an accident that can remove the
' character, and persuasion success lowers it and shifts the profile. Per-character state lives in
' the tCompuThreatId list under that character's id and is clamped at the end of every fired
' event.
Option Strict Off
Option Explicit On
Imports SharpDX.Direct2D1
Imports irrKlang
Imports System.Math
Partial Public Class RepublicaClass

    ''' <summary>
    ''' regId is the key of the profile row that supplies compuLevel and techLevel, and also the
    ''' value matched against column 5 of the modId_TFM rows. The method does nothing when
    ''' compuLevel is below 1 or when Helper_CompuChar finds no servant above 0.
    ''' </summary>
    Sub CompuAccidents(ByVal regId As Integer)
        Dim cityId As Integer
        Dim loyalId As Integer
        Dim threatLevel As Integer
        ' These locals are shared by every branch and change meaning between them. punishment
        ' holds an experience amount, a bonus or an accident type. conversationLeader2 holds an
        ' item name, a cinematic title or a skill name, depending on the branch that set it.
        Dim punishment As Integer
        Dim conversation As String
        Dim cinematicTitle As String
        Dim conversationLeader2 As String

        Dim stringId_TechLevel As Integer
        Dim stringId_Complexes As Integer
        Dim stringId_TerritoryLevels As Integer

        Dim stringId_Chars As Integer
        Dim stringId_Characters As Integer
        Dim stringId_CharLocation As Integer
        Dim stringId_CityData As Integer
        Dim stringId_CharExt As Integer
        Dim stringId_CharSkills As Integer
        Dim stringId_CharProfile As Integer
        Dim stringId_Inventory As Integer


        ' Each list index is resolved in two steps: CheckStringlistID maps a category name and
        ' number to an id, and GetStringListByID turns that id into the index used with
        ' game.Data.StringListObj.
        stringId_Chars = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Data", 200, 0, 0))
        stringId_TechLevel = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Data", 143, 0, 0))


        stringId_CharProfile = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Data", 210, 0, 0))
        stringId_Complexes = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Data", 306, 0, 0))

        stringId_TerritoryLevels = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Politics", 572, 0, 0))
        Dim stringId_Y_Agencies As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Politics", 573, 0, 0))

        stringId_CharExt = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 169, 0, 0))
        stringId_CharSkills = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 168, 0, 0))

        stringId_Inventory = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 372, 0, 0))
        Dim stringId_Reports As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 255, 0, 0))
        stringId_Characters = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 123, 0, 0))
        stringId_CharLocation = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 160, 0, 0))
        stringId_CityData = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 156, 0, 0))

        Dim modId_TFM As Integer
        modId_TFM = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 196, 0, 0))

        Dim registryId As Integer
        registryId = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 199, 0, 0))

        Dim tCompuThreatId As Integer
        tCompuThreatId = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Data", 340, 0, 0))

        Dim inventoryId As Integer
        ' The code uses inventoryId rows as character id in column 0 and item id in column 1. It
        ' reads stashId rows by item id in column 0 and takes the display name from column 1.
        inventoryId = game.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Data", 376, 0, 0))
        Dim stashId As Integer
        stashId = game.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Data", 377, 0, 0))


        Dim complexLevel As Integer
        ' Val turns a blank or missing entry into 0, so a register without a compuLevel value
        ' stops at the check below.
        complexLevel = Val(game.Data.StringListObj(stringId_CharProfile).GetData2(0, regId, 1, "compuLevel", 2))
        Dim regServantId As Integer
        regServantId = Helper_CompuChar(regId)
        If (complexLevel < 1) Then Exit Sub

        If regServantId < 1 Then Exit Sub
        ' When this flag is True, every matching row fires its event at 100 percent and the reward
        ' outlook is forced on.
        Dim tPunishmentNow As Boolean = False

        Dim suspicionLevel As Integer
        ' Column 20 of the servant's row feeds the suspicion and persuasion formulas below. It is
        ' copied into compuRel on the register's profile before any row is examined, so it updates
        ' even when no event fires.
        suspicionLevel = Val(game.Data.StringListObj(modId_TFM).GetData(0, regServantId, 20))
        game.Data.StringListObj(stringId_CharProfile).SetData2(0, regId, 1, "compuRel", 2, suspicionLevel, True)
        ' A row qualifies only if column 5 equals regId and column 6 is between 1 and 10. Val
        ' gives 0 for a blank column 6, so such rows are skipped.
        For i = 0 To game.Data.StringListObj(modId_TFM).Length
            If CInt(Val(game.Data.StringListObj(modId_TFM).Data(i, 5))) = regId And CInt(Val(game.Data.StringListObj(modId_TFM).Data(i, 6))) <= 10 And CInt(Val(game.Data.StringListObj(modId_TFM).Data(i, 6))) >= 1 Then

                ' The chance grows with the complex level. For example, complexLevel 3 gives 30:
                ' Next(0, 100) returns 0 to 99, so values below 30 fire 30 percent of the time. A
                ' complexLevel of 10 or more fires every matching row.
                Dim happen_chance As Integer = 10
                happen_chance *= complexLevel
                If tPunishmentNow Then happen_chance = 100

                If RandyNumber.Next(0, 100) < happen_chance Then


                    Dim notification As Boolean = False
                    Dim suspicionNotification As Boolean = False
                    threatLevel = 0
                    Dim influence As Integer = 0

                    ' loyalId is the key for this character in the threat, inventory and registry
                    ' lists for the rest of the iteration.
                    loyalId = Val(game.Data.StringListObj(modId_TFM).Data(i, 0))

                    Dim rProgress As Integer
                    rProgress = Val(game.Data.StringListObj(modId_TFM).Data(i, 6))


                    Dim cityControl As Integer

                    Dim suspicion As Integer = 0
                    Dim suspicionDefense As Integer = 0

                    ' Worked example: complexLevel 2 and suspicionLevel 60 give 60 + 20 + 25 =
                    ' 105. CInt rounds halves to even, so a suspicionLevel of 61 gives (39 / 2) =
                    ' 19.5, which rounds to 20.
                    suspicion += complexLevel * 30
                    suspicion += CInt((100 - suspicionLevel) / 2)
                    suspicion += 25

                    Dim modval_DemocracyLevel As Integer
                    Dim modval_GovernmentLevel As Integer
                    Dim modval_AutocracyLevel As Integer
                    Dim modval_MeritocracyLevel As Integer

                    ' Positive democracy and government add 40 per point and negative ones
                    ' subtract 25 per point. Positive autocracy and meritocracy subtract 25 per
                    ' point. For example, democracy +2 and autocracy +1 give 80 - 25 = +55.
                    modval_DemocracyLevel = Helper_CharProfilePlusMinus3(loyalId, "democracy")
                    modval_GovernmentLevel = Helper_CharProfilePlusMinus3(loyalId, "government")
                    modval_AutocracyLevel = Helper_CharProfilePlusMinus3(loyalId, "autocracy")
                    modval_MeritocracyLevel = Helper_CharProfilePlusMinus3(loyalId, "meritocracy")

                    If modval_DemocracyLevel > 0 Then suspicionDefense += modval_DemocracyLevel * 40

                    If modval_GovernmentLevel > 0 Then suspicionDefense += modval_GovernmentLevel * 40

                    If modval_DemocracyLevel < 0 Then suspicionDefense -= Abs(modval_DemocracyLevel) * 25
                    If modval_GovernmentLevel < 0 Then suspicionDefense -= Abs(modval_GovernmentLevel) * 25

                    If modval_AutocracyLevel > 0 Then suspicionDefense -= modval_AutocracyLevel * 25
                    If modval_MeritocracyLevel > 0 Then suspicionDefense -= modval_MeritocracyLevel * 25

                    Dim ranking1 As Integer
                    ' A positive seniority ranking lowers the defence by half its value, rounded
                    ' by CInt. For example, ranking 7 gives 3.5, which rounds to 4.
                    ranking1 = game.EventRelatedObj.Helper_GetCharacterSeniorityRanking(regId, loyalId, 0)
                    If ranking1 > 0 Then suspicionDefense -= CInt(ranking1 / 2)

                    ' Each stored threat point costs 25 defence and each influence point adds 25.
                    ' Both values are clamped to 0 to 5 at the end of every fired event.
                    threatLevel = Val(game.Data.StringListObj(tCompuThreatId).GetData2(0, loyalId, 1, "compuThreatCount", 2))
                    influence = Val(game.Data.StringListObj(tCompuThreatId).GetData2(0, loyalId, 1, "compuInfluence", 2))

                    If threatLevel > 0 Then suspicionDefense -= threatLevel * 25
                    If influence > 0 Then suspicionDefense += influence * 25

                    suspicionDefense += game.EventRelatedObj.Helper_RollDice(50, 4)

                    ' Progress state 3 gives the largest bonus. It is also barred from the reward
                    ' path at the outcome check below, so it mainly shields the character from
                    ' suspicion. States 4 and 1 give smaller bonuses, and other states give none.
                    If rProgress = 3 Then
                        suspicionDefense += 200
                    ElseIf rProgress = 4 Then
                        suspicionDefense += 50
                    ElseIf rProgress = 1 Then
                        suspicionDefense += 25
                    End If

                    Dim ownerAgencyRow As Integer
                    Dim ownerAgencyMinisterRow As Integer
                    Dim ownerAgencyAgentRow As Integer
                    ' cityId is set to the character id, so these lookups find inventory rows
                    ' owned by the character that hold the given item ids. The checks below treat
                    ' -1 as no row found.
                    cityId = loyalId
                    ownerAgencyRow = Val(game.Data.StringListObj(inventoryId).FindRow2(0, cityId, 1, 100902))
                    ownerAgencyMinisterRow = Val(game.Data.StringListObj(inventoryId).FindRow2(0, cityId, 1, 100959))
                    ownerAgencyAgentRow = Val(game.Data.StringListObj(inventoryId).FindRow2(0, cityId, 1, 100960))

                    ' modval_DemocracyLevel is reused here as a scratch value: column 13 of the
                    ' character's TFM row, used as a key into the stringId_Chars list. A positive
                    ' column 16 there marks the character as a dissident.
                    modval_DemocracyLevel = Val(game.Data.StringListObj(modId_TFM).GetData(0, loyalId, 13))

                    Dim isDissident As Boolean = False
                    If modval_DemocracyLevel > -1 Then

                        modval_GovernmentLevel = Val(game.Data.StringListObj(stringId_Chars).GetData(0, modval_DemocracyLevel, 16))
                        modval_MeritocracyLevel = Val(game.Data.StringListObj(stringId_Chars).GetData(0, modval_DemocracyLevel, 6))

                        If modval_GovernmentLevel > 0 Then isDissident = True

                    End If

                    If isDissident = True Then suspicionDefense -= 100

                    ' The leader's own agency rows reduce the defense.
                    If ownerAgencyRow > -1 Then suspicionDefense -= 50
                    If ownerAgencyMinisterRow > -1 Then suspicionDefense -= 25

                    ' There are three outcomes. If suspicion exceeds defence, a persuasion contest
                    ' starts. If defence beats suspicion by 50 or more and the progress state is
                    ' not 3, the reward path opens. A margin of 0 to 49 does neither. For example,
                    ' suspicion 105 with defence 160 opens the reward path, and defence 140
                    ' changes nothing.
                    If suspicion > suspicionDefense Then
                        suspicionNotification = True
                    Else
                        If suspicion + 50 <= suspicionDefense Then
                            If rProgress <> 3 Then
                                notification = True
                            End If
                        End If
                    End If

                    ' These scores and the round are stored on every fired event, whatever the
                    ' outcome.
                    game.Data.StringListObj(tCompuThreatId).SetData2(0, loyalId, 1, "compuProfileCheck", 2, suspicionDefense, True)
                    game.Data.StringListObj(tCompuThreatId).SetData2(0, loyalId, 1, "compuSuspicion", 2, suspicion, True)
                    game.Data.StringListObj(tCompuThreatId).SetData2(0, loyalId, 1, "compuSuspicionRound", 2, game.Data.Round, True)

                    'Suspicion Notification..
                    Dim persuasionLevel As Integer = 0
                    Dim persuasionTarget As Integer = 0
                    Dim persuasionSuccess As Boolean = False
                    Dim persuasionFail As Boolean = False

                    If suspicionNotification = True Then
                        ' Worked example: complexLevel 2 and threatLevel 3 give Max(4, 5) * 20 =
                        ' 100. Adding 40 and 25 - 30 for suspicionLevel 60 gives 135 plus the dice
                        ' roll.
                        persuasionLevel += Max(2 + complexLevel, 2 + threatLevel) * 20
                        persuasionLevel += game.EventRelatedObj.Helper_RollDice(50, complexLevel)
                        persuasionLevel += 40

                        persuasionLevel += 25 - CInt(suspicionLevel / 2)

                        ' The resistance is built from several columns of the character's TFM row:
                        ' column 1 times 30, a third of (100 - column 49), a third of columns 51
                        ' and 48, and column 39 as is. Positive democracy and government add 10
                        ' per point, and registry field 17 is added as is. For example, column 1 =
                        ' 2 contributes 60.
                        modval_DemocracyLevel = Val(game.Data.StringListObj(modId_TFM).Data(i, 1))
                        persuasionTarget += modval_DemocracyLevel * 30

                        modval_DemocracyLevel = 100 - CInt(Val(game.Data.StringListObj(modId_TFM).Data(i, 49)))
                        persuasionTarget += CInt(modval_DemocracyLevel / 3)

                        modval_DemocracyLevel = Helper_CharProfilePlusMinus3(loyalId, "democracy")
                        If modval_DemocracyLevel > 0 Then persuasionTarget += modval_DemocracyLevel * 10

                        modval_DemocracyLevel = Helper_CharProfilePlusMinus3(loyalId, "government")
                        If modval_DemocracyLevel > 0 Then persuasionTarget += modval_DemocracyLevel * 10


                        modval_DemocracyLevel = Val(game.Data.StringListObj(modId_TFM).Data(i, 51))
                        persuasionTarget += CInt(modval_DemocracyLevel / 3)

                        modval_DemocracyLevel = Val(game.Data.StringListObj(modId_TFM).Data(i, 48))
                        persuasionTarget += CInt(modval_DemocracyLevel / 3)

                        modval_DemocracyLevel = Val(game.Data.StringListObj(modId_TFM).Data(i, 39))
                        persuasionTarget += modval_DemocracyLevel


                        modval_DemocracyLevel = Val(game.Data.StringListObj(registryId).GetData2(0, loyalId, 1, 17, 2))
                        persuasionTarget += modval_DemocracyLevel


                        ' Success needs the persuasion to exceed the resistance. Failure needs it
                        ' to fall short by 30 or more. A shortfall of 0 to 29 leaves threat and
                        ' influence unchanged, so level 150 against target 170 does nothing, while
                        ' 150 against 180 fails.
                        If persuasionLevel > persuasionTarget Then
                            persuasionSuccess = True
                        Else
                            If persuasionLevel + 30 <= persuasionTarget Then
                                persuasionFail = True
                            End If
                        End If

                        game.Data.StringListObj(tCompuThreatId).SetData2(0, loyalId, 1, "compuPersuasion", 2, persuasionLevel, True)
                        game.Data.StringListObj(tCompuThreatId).SetData2(0, loyalId, 1, "compuPersuasionResistance", 2, persuasionTarget, True)
                        game.Data.StringListObj(tCompuThreatId).SetData2(0, loyalId, 1, "compuPersuasionRound", 2, game.Data.Round, True)

                    End If


                    If notification = True Then

                        ' suspicion is reused as the defence margin, which is at least 50 on this
                        ' path. A margin of 100 or more always passes this first roll.
                        suspicion = suspicionDefense - suspicion

                        Dim compuoutlook As Boolean = False

                        If RandyNumber.Next(0, 100) < suspicion Then compuoutlook = True

                        ' Each complex level adds a 50 percent chance to cancel the outlook, and
                        ' the 10 percent override comes after. Worked example: margin 60 and
                        ' complexLevel 2 give 0.6 × 0.25 = 15 percent. With the override, the
                        ' total is 1 - 0.85 × 0.9 = 23.5 percent.
                        For k = 1 To complexLevel
                            If RandyNumber.Next(0, 100) < 50 Then compuoutlook = False
                        Next

                        If RandyNumber.Next(0, 100) < 10 Then compuoutlook = True
                        If tPunishmentNow Then compuoutlook = True
                        If compuoutlook = True Then

                            ' Influence is saved right away. A value above 5 is cut back by the
                            ' clamp at the end of the iteration.
                            influence += 1
                            game.Data.StringListObj(tCompuThreatId).SetData2(0, loyalId, 1, "compuInfluence", 2, influence, True)

                            ' Candidates for the stash gift are item ids 901 to 906 whose lookup
                            ' for this character gives 0 or less. Each is added with the same
                            ' value, 10.
                            Dim rewardList As SimpleList = New SimpleList()
                            For k = 1 To 6
                                modval_DemocracyLevel = Val(game.Data.StringListObj(inventoryId).GetData2(0, loyalId, 1, 900 + k, 0))
                                If modval_DemocracyLevel <= 0 Then rewardList.Add(900 + k, 10, 0, 0, 0, 0, 0, True, False)
                            Next

                            Dim role As Integer

                            'BONUS ROLEPLAY EVENT!

                            '1: Promoted one lvl clearance
                            '2: Special knowledge transfer
                            '3: Artifact allocation
                            '4: Servant status + 10 loyal + rel.
                            '5: Programming training

                            Dim badRoll As Boolean = True
                            ' Next(1, 6) yields 1 to 5. A role is rerolled when it is 1 with
                            ' clearance already above 3, when it is 5 with registry field 61 above
                            ' 80, or when it is 3 under the Counter test. Roles 2 and 4 are never
                            ' rejected, so the loop always finds a role.
                            While badRoll = True
                                role = RandyNumber.Next(1, 6)
                                badRoll = False
                                If role = 3 And rewardList.Counter < 0 Then badRoll = True

                                If role = 1 Then
                                    modval_DemocracyLevel = Val(game.Data.StringListObj(tCompuThreatId).GetData2(0, loyalId, 1, "clearanceLevel", 2))
                                    If modval_DemocracyLevel > 3 Then badRoll = True
                                End If
                                If role = 5 Then
                                    modval_DemocracyLevel = Val(game.Data.StringListObj(registryId).GetData2(0, loyalId, 1, 61, 2))
                                    If modval_DemocracyLevel > 80 Then badRoll = True
                                End If

                            End While

                            ' The reroll rule keeps stored clearance at 3 or less before this
                            ' step, so an upgrade yields at most 4.
                            If role = 1 Then
                                modval_DemocracyLevel = Val(game.Data.StringListObj(tCompuThreatId).GetData2(0, loyalId, 1, "clearanceLevel", 2))
                                modval_DemocracyLevel += 1
                                game.Data.StringListObj(tCompuThreatId).SetData2(0, loyalId, 1, "clearanceLevel", 2, modval_DemocracyLevel, True)

                                cinematicTitle = "Clearance Level Upgrade"
                                conversation = "I am happy to report that the Computer upgraded my Clearance level! My clearance level is now: Level " + modval_DemocracyLevel.ToString + "."
                            End If

                            If role = 2 Then
                                ' The two 33 percent multipliers are independent, so the roll can
                                ' grow up to six times. The result is then divided according to
                                ' TFM column 1. Because punishment is an Integer, each division
                                ' rounds. For example, a roll of 150 tripled to 450 with column 1
                                ' = 2 gives 180 experience in column 17.
                                punishment = game.EventRelatedObj.Helper_RollDice(100, 3)
                                If RandyNumber.Next(0, 100) < 33 Then punishment *= 3
                                If RandyNumber.Next(0, 100) < 33 Then punishment *= 2

                                modval_DemocracyLevel = Val(game.Data.StringListObj(modId_TFM).Data(i, 17))

                                modval_MeritocracyLevel = Val(game.Data.StringListObj(modId_TFM).Data(i, 1))
                                If modval_MeritocracyLevel <= 1 Then
                                    punishment /= 4
                                ElseIf modval_MeritocracyLevel = 2 Then
                                    punishment /= 2.5
                                ElseIf modval_MeritocracyLevel = 3 Then
                                    punishment /= 1.5
                                End If

                                modval_DemocracyLevel += punishment
                                game.Data.StringListObj(modId_TFM).Data(i, 17) = modval_DemocracyLevel.ToString

                                cinematicTitle = "Special Knowledge Share"
                                conversation = "I am happy to report that the Computer shared a lot of deep knowledge and even some printed books with me. Experience Points +" + punishment.ToString
                            End If

                            If role = 3 Then
                                ' One candidate is picked by weight and saved as a new inventory
                                ' row for the character. Its display name is then read from the
                                ' stash list by item id.
                                modval_DemocracyLevel = rewardList.GetRandomIdbasedOnWeight()
                                game.Data.StringListObj(inventoryId).AddRowWithData(loyalId.ToString, modval_DemocracyLevel.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

                                conversationLeader2 = game.Data.StringListObj(stashId).GetData(0, modval_DemocracyLevel, 1)
                                cinematicTitle = "Computer Stash Gift"
                                conversation = "I am happy to report that the Computer presented me with a gift to reward my ideological purity. I have been awarded a '" + conversationLeader2 + "' to use at my discretion."
                            End If


                            If role = 4 Then

                                ' The same roll is added to columns 19 and 20 of this TFM row, and
                                ' each is capped at 100. Column 20 is the column read as
                                ' suspicionLevel when a servant's row is looked up.
                                punishment = game.EventRelatedObj.Helper_RollDice(10, 3)

                                modval_DemocracyLevel = Val(game.Data.StringListObj(modId_TFM).Data(i, 19))
                                modval_DemocracyLevel += punishment
                                If modval_DemocracyLevel > 100 Then modval_DemocracyLevel = 100
                                game.Data.StringListObj(modId_TFM).Data(i, 19) = modval_DemocracyLevel.ToString

                                modval_DemocracyLevel = Val(game.Data.StringListObj(modId_TFM).Data(i, 20))
                                modval_DemocracyLevel += punishment
                                If modval_DemocracyLevel > 100 Then modval_DemocracyLevel = 100
                                game.Data.StringListObj(modId_TFM).Data(i, 20) = modval_DemocracyLevel.ToString

                                ' The title is drawn uniformly from 30 names and only affects the
                                ' cinematic text.
                                modval_GovernmentLevel = RandyNumber.Next(1, 31)
                                If modval_GovernmentLevel = 1 Then cinematicTitle = "Leader of Renown"
                                If modval_GovernmentLevel = 2 Then cinematicTitle = "Servant of the Computer"
                                If modval_GovernmentLevel = 3 Then cinematicTitle = "Circuit Master"
                                If modval_GovernmentLevel = 4 Then cinematicTitle = "Protocol Warden"
                                If modval_GovernmentLevel = 5 Then cinematicTitle = "Guardian of Logic"
                                If modval_GovernmentLevel = 6 Then cinematicTitle = "Digital Voice"
                                If modval_GovernmentLevel = 7 Then cinematicTitle = "Executor of Directives"
                                If modval_GovernmentLevel = 8 Then cinematicTitle = "Custodian of the Core"
                                If modval_GovernmentLevel = 9 Then cinematicTitle = "Arbiter of Processes"
                                If modval_GovernmentLevel = 10 Then cinematicTitle = "Administrator Prime"
                                If modval_GovernmentLevel = 11 Then cinematicTitle = "Overseer of Systems"
                                If modval_GovernmentLevel = 12 Then cinematicTitle = "Compiler of Truth"
                                If modval_GovernmentLevel = 13 Then cinematicTitle = "Director of Optimization"
                                If modval_GovernmentLevel = 14 Then cinematicTitle = "Regulator of Order"
                                If modval_GovernmentLevel = 15 Then cinematicTitle = "High Logicary"
                                If modval_GovernmentLevel = 16 Then cinematicTitle = "Supreme Protocol Architect"
                                If modval_GovernmentLevel = 17 Then cinematicTitle = "Voice of the Mainframe"
                                If modval_GovernmentLevel = 18 Then cinematicTitle = "Master of Determinism"
                                If modval_GovernmentLevel = 19 Then cinematicTitle = "Custodian of Algorithms"
                                If modval_GovernmentLevel = 20 Then cinematicTitle = "Chief Systems Executor"
                                If modval_GovernmentLevel = 21 Then cinematicTitle = "Prime Directive Holder"
                                If modval_GovernmentLevel = 22 Then cinematicTitle = "Archon of Computation"
                                If modval_GovernmentLevel = 23 Then cinematicTitle = "High Executor of the Machine Will"
                                If modval_GovernmentLevel = 24 Then cinematicTitle = "Sentinel of Perfect Order"
                                If modval_GovernmentLevel = 25 Then cinematicTitle = "Grand Compiler"
                                If modval_GovernmentLevel = 26 Then cinematicTitle = "Supreme Systems Custodian"
                                If modval_GovernmentLevel = 27 Then cinematicTitle = "Avatar of the Computer"
                                If modval_GovernmentLevel = 28 Then cinematicTitle = "Final Arbiter of Logic"
                                If modval_GovernmentLevel = 29 Then cinematicTitle = "Omni-Protocol Authority"
                                If modval_GovernmentLevel = 30 Then cinematicTitle = "Chosen Instrument of the Machine"

                                conversation = "I am happy to report that the Computer awarded me the ceremonial title of '" + cinematicTitle + "'. Relation & Loyalty both +" + punishment.ToString + "."

                            End If
                            If role = 5 Then
                                ' The gain is (100 - skill) / 10 + 4, capped by the dice roll.
                                ' Assigning to the Integer rounds halves to even. For example,
                                ' skill 75 gives 2.5, rounded to 2, plus 4 = 6. The reroll rule
                                ' keeps the skill at 80 or less, so the base is at least 6.
                                modval_DemocracyLevel = Val(game.Data.StringListObj(registryId).GetData2(0, loyalId, 1, 61, 2))

                                punishment = (100 - modval_DemocracyLevel) / 10
                                punishment += 4
                                punishment = Min(punishment, game.EventRelatedObj.Helper_RollDice(6, 2))

                                modval_DemocracyLevel += punishment
                                game.Data.StringListObj(registryId).SetData2(0, loyalId, 1, 61, 2, modval_DemocracyLevel, True)

                                cinematicTitle = "Programming Lessons"
                                conversation = "The Computer took me aside in a basement to help me improve my programming. My Programming Skill has gone up with +" + punishment.ToString + " points."
                            End If

                            Dim selectedId2 As Integer
                            ' The wait is derived from the highest column 0 value in the
                            ' RuleVar(971) list, so this cinematic comes after those already
                            ' queued. For example, a highest value of 35 gives 3.5, rounded to 4,
                            ' plus 1 = 5.
                            selectedId2 = game.HandyFunctionsObj.GetStringListByID(game.Data.RuleVar(971))

                            Dim cinewaitTime As Integer
                            cinewaitTime = game.Data.StringListObj(selectedId2).GetHighestValue(0, False)
                            cinewaitTime /= 10
                            If cinewaitTime < 0 Then cinewaitTime = 0
                            cinewaitTime += 1
                            If cinewaitTime < 1 Then cinewaitTime = 1
                            ' The image file is chosen by role number, so one picture is needed
                            ' for each of roles 1 to 5.
                            game.EventRelatedObj.Helper_AddCinematic(cinewaitTime, cinematicTitle, conversation, "", "shadow/complex1/compuHappy" + role.ToString + ".jpg", 21, loyalId, Nothing, -1, -1, "", "")

                            If game.HandyFunctionsObj.useNewGfxVidcom("", -1) = True Then
                                ' When the new vidcom graphics are in use, a row is queued with
                                ' the wait times 10 in column 0. For example, a wait of 5 stores
                                ' 50, which raises the highest value that later cinematics read.
                                cityControl = cinewaitTime * 10
                                If loyalId > 0 Then
                                    game.Data.StringListObj(selectedId2).AddRowWithData(cityControl.ToString, "", "", "104", "", "", "", "", loyalId.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                End If
                            End If

                            ' The same text also goes into the character's detailed report, so the
                            ' event is recorded after the cinematic is dismissed.
                            game.EventRelatedObj.Helper_AddDetailedReport(DetailType.CharacterNewsWithoutCinematic, loyalId, conversation, -1)
                        End If
                    End If

                    Dim clearance As Integer

                    ' Clearance is read from the stored value. Each level adds 25 to the suppress
                    ' score, which helps the character avoid an accident.
                    clearance = Val(game.Data.StringListObj(tCompuThreatId).GetData2(0, loyalId, 1, "clearanceLevel", 2))

                    Dim traumaticPunishment As Boolean = False


                    If persuasionFail = True Then

                        'duress or suppress:
                        Dim duress As Integer = 0
                        Dim suppress As Integer = 0
                        ' On this path duress is at least 30. Worked example: duress 40, dice 110,
                        ' threat 2 and clearance 1 give suppress 110 - 80 + 25 = 55. No accident
                        ' follows, and threat rises to 3.
                        duress = persuasionTarget - persuasionLevel
                        suppress = game.EventRelatedObj.Helper_RollDice(50, 4)
                        suppress -= threatLevel * 40
                        suppress += clearance * 25

                        If duress > suppress Then

                            traumaticPunishment = True

                        Else
                            threatLevel += 1
                            influence -= 1
                            ' Influence cannot go below 0 here. It can still exceed 5 until the
                            ' clamp at the end of the iteration.
                            If influence < 1 Then influence = 0
                            game.Data.StringListObj(tCompuThreatId).SetData2(0, loyalId, 1, "compuThreatCount", 2, threatLevel, True)
                            game.Data.StringListObj(tCompuThreatId).SetData2(0, loyalId, 1, "compuInfluence", 2, influence, True)
                            game.Data.StringListObj(tCompuThreatId).SetData2(0, loyalId, 1, "compuThreatRound", 2, game.Data.Round, True)


                        End If
                    End If

                    If persuasionSuccess = True Then

                        ' Threat drops by one with a floor of 0, and influence rises by one. Then
                        ' only the first matching profile change applies, in this order: fix a
                        ' negative democracy or government to 1, zero a positive autocracy or
                        ' meritocracy, or raise democracy and then government toward 3.
                        threatLevel -= 1
                        influence += 1
                        If threatLevel < 0 Then threatLevel = 0
                        game.Data.StringListObj(tCompuThreatId).SetData2(0, loyalId, 1, "compuThreatCount", 2, threatLevel, False)
                        game.Data.StringListObj(tCompuThreatId).SetData2(0, loyalId, 1, "compuInfluence", 2, influence, False)
                        modval_DemocracyLevel = Helper_CharProfilePlusMinus3(loyalId, "democracy")
                        modval_GovernmentLevel = Helper_CharProfilePlusMinus3(loyalId, "government")
                        modval_AutocracyLevel = Helper_CharProfilePlusMinus3(loyalId, "autocracy")
                        modval_MeritocracyLevel = Helper_CharProfilePlusMinus3(loyalId, "meritocracy")
                        Dim modval_MartialLevel As Integer = 0

                        ' The texts are cleared so that the Length check below can tell whether
                        ' any profile change was made. With democracy and government at 3 and no
                        ' positive autocracy or meritocracy, nothing changes and no cinematic is
                        ' shown.
                        conversation = ""
                        conversationLeader2 = ""
                        If modval_DemocracyLevel < 0 Then
                            conversationLeader2 = "Leader Profile Change"
                            conversation = "I learned to love the Computer a bit more! I see now that Democracy is actually a good idea."
                            modval_DemocracyLevel = 1
                            Helper_SetCharProfilePlusMinus3(loyalId, "democracy", modval_DemocracyLevel)

                        ElseIf modval_GovernmentLevel < 0 Then
                            conversationLeader2 = "Leader Profile Change"
                            conversation = "I learned to love the Computer a bit more! I see now that Government is actually a good idea."
                            modval_GovernmentLevel = 1
                            Helper_SetCharProfilePlusMinus3(loyalId, "government", modval_GovernmentLevel)

                        ElseIf modval_AutocracyLevel > 0 Then
                            conversationLeader2 = "Leader Profile Change"
                            conversation = "I learned to love the Computer a bit more! I see now that Autocracy is a system that works against the collective interest."
                            modval_AutocracyLevel = 0
                            Helper_SetCharProfilePlusMinus3(loyalId, "autocracy", modval_AutocracyLevel)

                        ElseIf modval_MeritocracyLevel > 0 Then
                            conversationLeader2 = "Leader Profile Change"
                            conversation = "I learned to love the Computer a bit more! I see now that Meritocracy is obviously a human falacy."
                            modval_MeritocracyLevel = 0
                            Helper_SetCharProfilePlusMinus3(loyalId, "meritocracy", modval_MeritocracyLevel)

                        ElseIf modval_DemocracyLevel < 3 Then
                            conversationLeader2 = "Leader Profile Change"
                            conversation = "I learned to love the Computer a bit more! Democracy is the red rising sun at the horizon!"
                            modval_DemocracyLevel += 1
                            Helper_SetCharProfilePlusMinus3(loyalId, "democracy", modval_DemocracyLevel)

                        ElseIf modval_GovernmentLevel < 3 Then
                            conversationLeader2 = "Leader Profile Change"
                            conversation = "I learned to love the Computer a bit more! Government is the embodiement of individual liberty!"
                            modval_GovernmentLevel += 1
                            Helper_SetCharProfilePlusMinus3(loyalId, "government", modval_GovernmentLevel)
                        End If

                        If conversationLeader2.Length > 1 Then

                            Dim selectedId2 As Integer
                            selectedId2 = game.HandyFunctionsObj.GetStringListByID(game.Data.RuleVar(971))

                            ' Unlike the reward and accident blocks, this cinematic adds no vidcom
                            ' row to the RuleVar(971) list.
                            Dim cinewaitTime As Integer
                            cinewaitTime = game.Data.StringListObj(selectedId2).GetHighestValue(0, False)
                            cinewaitTime /= 10
                            If cinewaitTime < 0 Then cinewaitTime = 0
                            cinewaitTime += 1
                            If cinewaitTime < 1 Then cinewaitTime = 1
                            game.EventRelatedObj.Helper_AddCinematic(cinewaitTime, conversationLeader2, conversation, "", "shadow/complex1/compuPraise.jpg", 21, loyalId, Nothing, -1, -1, "", "")

                            game.EventRelatedObj.Helper_AddDetailedReport(DetailType.CharacterNewsWithoutCinematic, loyalId, conversation, -1)

                        End If
                    End If

                    If traumaticPunishment = True Then
                        ' punishment now selects the accident type. Each of values 1 to 6 sets a
                        ' skill id for the roll and a label for the report.
                        punishment = game.EventRelatedObj.Helper_RollDice(6, 1)
                        Dim skillNumber As Integer = 0
                        Dim combatSuccess As Integer = 0
                        Dim roundTarget As Integer = 0
                        conversationLeader2 = ""
                        If punishment = 1 Then
                            roundTarget = 10
                            conversationLeader2 = "Personal Combat"
                        End If
                        If punishment = 2 Then
                            roundTarget = 15
                            conversationLeader2 = "Improvisation"
                        End If
                        If punishment = 3 Then
                            roundTarget = 7
                            conversationLeader2 = "Survival"
                        End If
                        If punishment = 4 Then
                            roundTarget = 61
                            conversationLeader2 = "Programming"
                        End If
                        If punishment = 5 Then
                            roundTarget = 21
                            conversationLeader2 = "Technician"
                        End If
                        If punishment = 6 Then
                            roundTarget = 41
                            conversationLeader2 = "Ecology"
                        End If

                        ' The difficulty is 50 per complex level, plus a dice roll, plus a bonus
                        ' for the accident type.
                        skillNumber = game.EventRelatedObj.CheckHardcoded_SkillRoll(loyalId, roundTarget, False, 0, True, False, False, False, False, False)
                        combatSuccess = complexLevel * 50
                        combatSuccess += game.EventRelatedObj.Helper_RollDice(50, 1)

                        Dim techLevel As Integer
                        Dim citySpiritLevel As Integer
                        Dim bossFameLevel As Integer
                        Dim bossLocationRow As Integer
                        Dim bossCityRow As Integer
                        Dim bossCityId As Integer


                        ' These values feed only the type bonuses below. Each is raised to 1
                        ' before it is squared or cubed, so a zero or negative value adds the
                        ' minimum.
                        techLevel = Val(game.Data.StringListObj(stringId_CharProfile).GetData2(0, regId, 1, "techLevel", 2))

                        citySpiritLevel = Val(TGame.Data.StringListObj(stringId_CityData).GetData(0, 76, 2))

                        bossFameLevel = Val(game.Data.StringListObj(stringId_TechLevel).GetData(0, regId, 12))

                        bossLocationRow = Val(game.Data.StringListObj(stringId_Characters).GetData(6, bossFameLevel, 0))
                        bossCityRow = Val(game.Data.StringListObj(stringId_CharLocation).GetData2(0, bossLocationRow, 1, "city", 2))
                        bossCityId = Val(TGame.Data.StringListObj(stringId_CityData).GetData(0, 2, 2))

                        If punishment = 1 Then combatSuccess += Pow(Max(1, techLevel), 2)
                        If punishment = 2 Then combatSuccess += 50
                        If punishment = 3 Then combatSuccess += Pow(Max(1, citySpiritLevel), 2)
                        ' For type 4 the bonus falls as clearance rises and is capped at 100.
                        ' Clearance 1 gives 100, clearance -3 gives 100 after the cap, and
                        ' clearance 4 gives -50, which lowers the difficulty.
                        If punishment = 4 Then combatSuccess += Min(100, (3 - clearance) * 50)
                        If punishment = 5 Then combatSuccess += Pow(Max(1, bossCityRow), 2) * 2
                        If punishment = 6 Then combatSuccess += Pow(Max(1, bossCityId), 3) * 2

                        ' The character survives only if the skill roll strictly beats the
                        ' difficulty. A tie counts as fatal, which matches the removal test below.
                        If skillNumber > combatSuccess Then
                            cinematicTitle = "Accident"
                            If punishment = 1 Then conversation = "The weirdest thing happened. I got attacked by a robotic servitor that went rogue. I managed to disable it."
                            If punishment = 2 Then conversation = "Unbelievable! Lifesupport failure of enormous proportions just next to my private quarters. Managed to get my envirosuit on just in time! We should ask the Computer to do a diagnostic run on itself."
                            If punishment = 3 Then conversation = "You won't believe this... My personal buggy broke down in the middle of nowhere and at the same time my personal Vidcom phone went dead. I managed to survive for 4 days before rescue arrived. Weirdly enough when I got back my Vidcom phone worked again."
                            If punishment = 4 Then conversation = "Seriously... Sir, the Computer initiated an auto-termination sequence on my private office while I was inside. I managed to rerout and disable the protocols, but we almost had a hole 50 meters in radius centered on my office chair. I cannot shake the feeling this was not a random glitch."
                            If punishment = 5 Then conversation = "The elevator floor just literally dissapeared on me, sir. I have never experienced such shock. I didn't know the floor was retractable to be honest. Anwyay, I must have fallen down over 15 meters. I honestly have no clue how I got off without a scratch."
                            If punishment = 6 Then conversation = "Aahh, sir, I am still all jumpy. I got attacked by small Alien Critters in my... bed! I managed to get out before they could touch or attack me, but my... how did they get in my quarters? The doors are directly controlled by Syndic Computer surveillance, it should be impossible."

                        Else
                            cinematicTitle = "Fatal Accident"

                            If punishment = 1 Then conversation = "Sir, I am facing a malfunctioning robotic servitor. It is attacking me. I am trying to... Argh... ahh.... CONNECTION BROKEN"
                            If punishment = 2 Then conversation = "Sir, Lifesupport is failing near my quarters! Temperature is going haywire, water is pooring in... I am trying to... Argh... ahh.... CONNECTION BROKEN"
                            If punishment = 3 Then conversation = "Sir, I am recording this last message for you. I am out of air and water.... I.... ahhh... CONNECTION BROKEN"
                            If punishment = 4 Then conversation = "Sir, I have a major problem! There is an auto-destruct countdown on my screen. I am trying to... BIG BOOM - CONNECTION BROKEN"
                            If punishment = 5 Then conversation = "Sir! Sabotage! The elevator floor dissapeared.. I am falling... CONNECTION BROKEN"
                            If punishment = 6 Then conversation = "Sir! Help! There are Critters everywhere.. They are in my bed!... They are... Argh... ahh.... CONNECTION BROKEN"

                        End If


                        '1: Personal combat vs. Rogue Robotic Servitor (TECH LEVEL)
                        '2: Life Support system instability
                        '3: Lost in the wilds ,survival skillroll
                        '4: Attempted Assasination - Target computer system
                        '5: Industrial Sabotage
                        '6: Assasination attempt by Alien Critter


                        If cinematicTitle.Length > 1 Then
                            ' Both branches above set a title, so this block runs for every
                            ' accident.
                            Dim selectedId2 As Integer
                            selectedId2 = game.HandyFunctionsObj.GetStringListByID(game.Data.RuleVar(971))

                            Dim cinewaitTime As Integer
                            cinewaitTime = game.Data.StringListObj(selectedId2).GetHighestValue(0, False)
                            cinewaitTime /= 10
                            If cinewaitTime < 0 Then cinewaitTime = 0
                            cinewaitTime += 1
                            If cinewaitTime < 1 Then cinewaitTime = 1
                            game.EventRelatedObj.Helper_AddCinematic(cinewaitTime, cinematicTitle, conversation, "", "shadow/complex1/compuAssasin" + punishment.ToString + ".jpg", 21, loyalId, Nothing, -1, -1, "", "")

                            If game.HandyFunctionsObj.useNewGfxVidcom("", -1) = True Then
                                cityControl = cinewaitTime * 10
                                If loyalId > 0 Then
                                    game.Data.StringListObj(selectedId2).AddRowWithData(cityControl.ToString, "", "", "104", "", "", "", "", loyalId.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                End If
                            End If

                            ' The roll details are added after the cinematic was queued, so they
                            ' appear only in the detailed report.
                            conversation += vbNewLine + vbNewLine + "(" + conversationLeader2 + " Skill Roll = " + skillNumber.ToString + " vs Difficulty =" + combatSuccess.ToString + ")"

                            game.EventRelatedObj.Helper_AddDetailedReport(DetailType.CharacterNewsWithoutCinematic, loyalId, conversation, -1)

                            ' A fatal result removes the character. Setting column 5 to 0 means
                            ' this row no longer matches regId, so later calls skip it. The round
                            ' and register are stored in columns 25 and 26 before every trace of
                            ' the character is removed.
                            If skillNumber <= combatSuccess Then

                                game.EventRelatedObj.HelperResetAdvisorFor(loyalId, False, regId)
                                game.Data.StringListObj(modId_TFM).Data(i, 5) = 0.ToString
                                game.Data.StringListObj(modId_TFM).Data(i, 6) = 0.ToString
                                game.Data.StringListObj(modId_TFM).Data(i, 7) = 0.ToString
                                game.Data.StringListObj(modId_TFM).Data(i, 25) = game.Data.Round.ToString
                                game.Data.StringListObj(modId_TFM).Data(i, 26) = regId.ToString
                                game.EventRelatedObj.Helper_RemoveAllTraceOfLeader(loyalId)

                            End If
                        End If
                    End If

                    ' threatLevel is reused as scratch for the clamps. Threat and influence are
                    ' kept between 0 and 5 and clearance between -3 and 5. This runs after every
                    ' fired event, including a removal, and always writes by character id.
                    threatLevel = Val(game.Data.StringListObj(tCompuThreatId).GetData2(0, loyalId, 1, "compuThreatCount", 2))
                    If threatLevel > 5 Then threatLevel = 5
                    If threatLevel < 0 Then threatLevel = 0
                    game.Data.StringListObj(tCompuThreatId).SetData2(0, loyalId, 1, "compuThreatCount", 2, threatLevel, False)

                    threatLevel = Val(game.Data.StringListObj(tCompuThreatId).GetData2(0, loyalId, 1, "compuInfluence", 2))
                    If threatLevel > 5 Then threatLevel = 5
                    If threatLevel < 0 Then threatLevel = 0
                    game.Data.StringListObj(tCompuThreatId).SetData2(0, loyalId, 1, "compuInfluence", 2, threatLevel, False)

                    threatLevel = Val(game.Data.StringListObj(tCompuThreatId).GetData2(0, loyalId, 1, "clearanceLevel", 2))
                    If threatLevel > 5 Then threatLevel = 5
                    If threatLevel < -3 Then threatLevel = -3
                    game.Data.StringListObj(tCompuThreatId).SetData2(0, loyalId, 1, "clearanceLevel", 2, threatLevel, False)

                End If

            End If


        Next

    End Sub



End Class
