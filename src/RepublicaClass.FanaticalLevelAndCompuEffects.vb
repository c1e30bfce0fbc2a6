' Runs two kinds of per-regime effects: a multi-stage leader-deification track, and several
' effects tied to a regime's compuLevel that apply only when it has a faction whose name contains
' "syndic". Every routine finds its data tables by folder name and numeric code through
' CheckStringlistID and GetStringListByID. Each routine then reads keyed values from the regime
' data list, changes them, and writes them back. The compu routines all act on the regime whose
' turn it is and first call Helper_GetSyndicFactionID to find that faction, stopping when it
' returns below 1. FanaticalLevelEvent takes an explicit regime id and keeps its state across
' calls through the fanaticEvent, fanaticEventDecision, fanaticLevel and cooldownFanaticLevel
' values.
Option Strict Off
Option Explicit On

Partial Public Class RepublicaClass

    ''' <summary>
    ''' Moves one regime's deification track forward in up to three stages per call: a start check
    ''' while fanaticLevel is below 1, an escalation check for levels 1 to 3, and the resolution of
    ''' a pending event using the stored decision. For a human regime the start and the resolution
    ''' happen on separate calls, because the start sets continueEvent and the pending flag is saved
    ''' at the end. With useAi, the pending flag is cleared on entry and the decision is forced to
    ''' accept, so an event resolves in the same call that starts it.
    ''' </summary>
    Public Sub FanaticalLevelEvent(ByVal regId As Integer, Optional ByVal useAi As Boolean = False)
        ' Each list id below comes from one of these folder names plus a numeric code; the later
        ' reads and writes index StringListObj with the resulting ids.
        Dim dataFolder As String = "SE_Data"
        Dim polFolder As String = "SE_Politics"

        'get stringlists:
        Dim factionStringListId As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(dataFolder, 200, 0, 0))
        Dim nationsStringListId As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(dataFolder, 143, 0, 0))
        Dim regimeDataStringListId As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(dataFolder, 210, 0, 0))
        Dim newsStringListId As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(dataFolder, 306, 0, 0))
        Dim factionCharCrimeStringList As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(polFolder, 572, 0, 0))
        Dim factionCharHatredStringList As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(polFolder, 573, 0, 0))

        Dim nationDataId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(dataFolder, 169, 0, 0))
        Dim nationMainId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(dataFolder, 168, 0, 0))
        Dim characterListId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(dataFolder, 372, 0, 0))
        Dim provinceListId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(dataFolder, 255, 0, 0))
        Dim factionCharListId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(dataFolder, 196, 0, 0))
        Dim propagandaOutletStringListId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(dataFolder, 185, 0, 0))
        Dim postStringListId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(dataFolder, 160, 0, 0))
        Dim brainScanStringListId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(dataFolder, 123, 0, 0))

        ' Each of these values is read by key from the regime's row. Val turns an empty or
        ' non-numeric entry into 0, so a regime with nothing stored starts with no cooldown, no
        ' pending event, level 0 and decision 0.
        Dim cooldown As Integer = Val(game.Data.StringListObj(regimeDataStringListId).GetData2(0, regId, 1, "cooldownFanaticLevel", 2))
        Dim isEventOccuring As Integer = Val(game.Data.StringListObj(regimeDataStringListId).GetData2(0, regId, 1, "fanaticEvent", 2))
        Dim ascendencyScore As Integer = Val(game.Data.StringListObj(regimeDataStringListId).GetData2(0, regId, 1, "ascendencyScore", 2))
        Dim fanaticLevel As Integer = Val(game.Data.StringListObj(regimeDataStringListId).GetData2(0, regId, 1, "fanaticLevel", 2))
        Dim fanaticEventDecision As Integer = Val(game.Data.StringListObj(regimeDataStringListId).GetData2(0, regId, 1, "fanaticEventDecision", 2))
        Dim fist As Integer = Val(game.Data.StringListObj(regimeDataStringListId).GetData2(0, regId, 1, "fist", 2))

        Dim cheatOn As Boolean = False
        ' The debug override applies only when UserDebugAct1 is 8 and the regime whose turn it is
        ' is human; it then forces the start and escalation checks below to pass.
        If game.UserDebugAct1 = 8 And game.Data.RegimeObj(game.Data.Turn).AI = False Then cheatOn = True
        Dim eligibleForFanatic As Boolean

        ' Drops any pending event for AI callers, so an AI regime only ever resolves an event that
        ' it starts in this same call.
        If useAi = True Then isEventOccuring = 0

        'continue events:
        Dim deathStringListId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(dataFolder, 388, 0, 0))
        Dim maxFanaticLevel As Integer = 10


        ' Row lookups in the death list for this regime; FindRow2 returning -1 is treated as not
        ' found.
        Dim maleFaction As Integer = Val(game.Data.StringListObj(deathStringListId).FindRow2(1, 11, 0, regId))
        Dim femaleFaction As Integer = Val(game.Data.StringListObj(deathStringListId).FindRow2(1, 28, 0, regId))
        Dim noFaction As Integer = Val(game.Data.StringListObj(deathStringListId).FindRow2(1, 29, 0, regId))

        Dim deathIsMale As Boolean
        Dim deathIsFemale As Boolean
        Dim deathIsNone As Boolean

        If maleFaction > -1 Then deathIsMale = True
        If femaleFaction > -1 Then deathIsFemale = True
        If noFaction > -1 Then deathIsNone = True

        ' The routine continues only when the third lookup found a row. Otherwise nothing is read
        ' further or written, and that includes the state save at the end.
        If deathIsNone = False Then Exit Sub

        Dim continueEvent As Boolean = False
        If game.Data.Turn = 2 Then
            maleFaction = maleFaction
        End If
        'the event starts
        If isEventOccuring < 1 And continueEvent = False And fanaticLevel < 1 Then
            '"Fanatic Level" means the leader was extremely popular and deified by his population, causing him to believe he is now a god.
            'the tyrant cultivates his own religion (by separating from other religions), over time his will condemn followers of the official religion as heretic. Hence civil war erupts over it.
            Dim techLevel As Integer = Val(game.Data.StringListObj(regimeDataStringListId).GetData2(0, regId, 1, "techLevel", 2))
            Dim virtus As Integer = Val(game.Data.StringListObj(regimeDataStringListId).GetData2(0, regId, 1, "virtus", 2))
            ' Dividing by 10 and assigning the result to an Integer rounds it, with halves going
            ' to even, so a stored 345 becomes 34. The tyranny score is then subtracted: a stored
            ' virtus of 400 with tyranny 10 gives 30, which passes the below-35 check.
            virtus = virtus / 10
            Dim tyrannyScore As Integer = Val(game.Data.StringListObj(regimeDataStringListId).GetData2(0, regId, 1, "tyrannyScore", 2))
            Dim conditionFulfilled As Boolean = False
            virtus = virtus - tyrannyScore

            ' A cooldown of 0 means none has been set; any other value makes the check wait until
            ' the current round reaches it.
            If cooldown = 0 Or cooldown <= game.Data.Round Then
                If virtus < 35 Then
                    ' Next(0, 100) returns 0 to 99, so this is a 5% roll on each eligible call.
                    If RandyNumber.Next(0, 100) < 5 Then
                        'now we have to check which faction is eligible for being the best fanatic ally
                        Dim bestFactions As SimpleList = CheckBestFactionsForFanatic(regId, fanaticLevel + 1)
                        If bestFactions.Counter >= 1 Then
                            eligibleForFanatic = True
                            conditionFulfilled = True
                        End If

                    End If
                End If
            End If

            ' Second start route, which is tried only when the first did not succeed. It still
            ' respects the cooldown and additionally requires an ascendency score of at least 200.
            If conditionFulfilled = False Then
                If cooldown = 0 Or cooldown <= game.Data.Round Then
                    'condition: high ascendency score
                    If ascendencyScore >= 200 Then
                        Dim politicalSystemFaction As SimpleList = Helper_GetFactionsPolticalSystemChangeAttitude(401, 1, True)
                        Dim attitudeNumerator As Integer = 0
                        Dim attitudeDenominator As Integer = 0
                        ' Builds an average attitude weighted by Data3. For entries (attitude 20,
                        ' weight 3) and (-10, weight 1), the sums give 50 over 4, which is 12.5,
                        ' and Math.Ceiling makes it 13.
                        For a = 0 To politicalSystemFaction.Counter
                            attitudeNumerator += politicalSystemFaction.Data2(a) * politicalSystemFaction.Data3(a)
                            attitudeDenominator += politicalSystemFaction.Data3(a)
                        Next a
                        Dim popMajorityAttitude As Integer = Math.Ceiling(attitudeNumerator / attitudeDenominator)

                        Dim currentAutocracyRounds As Integer = Val(game.Data.StringListObj(regimeDataStringListId).GetData2(0, regId, 1, "currentAutocracyRounds", 2))

                        If popMajorityAttitude >= 0 Then
                            ' A more favourable attitude lowers the required autocracy duration.
                            ' With attitude 13 the bar is 127 rounds. Past it the chance is 5%,
                            ' and it rises by 5 points each past 147, 157 and 167 rounds, reaching
                            ' 20%. A negative attitude blocks this route entirely.
                            If currentAutocracyRounds > 140 - popMajorityAttitude Then
                                Dim propability As Integer = 5
                                If currentAutocracyRounds > 20 + (140 - popMajorityAttitude) Then propability += 5
                                If currentAutocracyRounds > 30 + (140 - popMajorityAttitude) Then propability += 5
                                If currentAutocracyRounds > 40 + (140 - popMajorityAttitude) Then propability += 5
                                If RandyNumber.Next(0, 100) < propability Then conditionFulfilled = True
                            End If
                        End If

                    End If
                End If
            End If
            If cheatOn = True Then conditionFulfilled = True

            ' A successful start stores pending flag 1. Setting continueEvent keeps the resolution
            ' block from running in this call, and AI callers get their decision preset to accept.
            If conditionFulfilled = True Then
                'continue event
                continueEvent = True
                isEventOccuring = 1
                If useAi = True Then fanaticEventDecision = 1

            End If
        End If

        ' Escalation runs only for levels 1 to 3. At level 4 or above neither check runs, so the
        ' track stops rising once a level 3 event has been resolved.
        If isEventOccuring < 1 And continueEvent = False And fanaticLevel >= 1 And fanaticLevel <= 3 Then
            '"Fanatic Level" means the leader was extremely popular and deified by his population, causing him to believe he is now a god.
            'the tyrant cultivates his own religion (by separating from other religions), over time his will condemn followers of the official religion as heretic. Hence civil war erupts over it.
            Dim techLevel As Integer = Val(game.Data.StringListObj(regimeDataStringListId).GetData2(0, regId, 1, "techLevel", 2))
            Dim virtus As Integer = Val(game.Data.StringListObj(regimeDataStringListId).GetData2(0, regId, 1, "virtus", 2))
            virtus = virtus / 10
            Dim tyrannyScore As Integer = Val(game.Data.StringListObj(regimeDataStringListId).GetData2(0, regId, 1, "tyrannyScore", 2))
            ' Here tyranny is added to the scaled virtus, and the sum is compared with 35 plus ten
            ' per level: 45 at level 1 and 65 at level 3.
            virtus += tyrannyScore

            Dim conditionFulfilled As Boolean = False
            If cooldown = 0 Or cooldown <= game.Data.Round Then
                If virtus < 35 + (fanaticLevel * 10) Then
                    ' This is a 20% roll, and unlike the start path it needs no faction check.
                    If RandyNumber.Next(0, 100) < 20 Then
                        'now we have to check which faction is eligible for being the best fanatic ally
                        eligibleForFanatic = True
                        conditionFulfilled = True
                    End If
                End If
            End If

            If conditionFulfilled = False Then
                If cooldown = 0 Or cooldown <= game.Data.Round Then
                    ' The attitude route has its own 20% roll first. The autocracy duration must
                    ' then exceed level*40 + 140 - attitude, which is 207 rounds at level 2 with
                    ' attitude 13; no further roll follows.
                    If RandyNumber.Next(0, 100) < 20 Then
                        Dim politicalSystemFaction As SimpleList = Helper_GetFactionsPolticalSystemChangeAttitude(401, 1, True)
                        Dim attitudeNumerator As Integer = 0
                        Dim attitudeDenominator As Integer = 0
                        For a = 0 To politicalSystemFaction.Counter
                            attitudeNumerator += politicalSystemFaction.Data2(a) * politicalSystemFaction.Data3(a)
                            attitudeDenominator += politicalSystemFaction.Data3(a)
                        Next a
                        Dim popMajorityAttitude As Integer = Math.Ceiling(attitudeNumerator / attitudeDenominator)

                        Dim currentAutocracyRounds As Integer = Val(game.Data.StringListObj(regimeDataStringListId).GetData2(0, regId, 1, "currentAutocracyRounds", 2))
                        If popMajorityAttitude >= 0 Then
                            If currentAutocracyRounds > fanaticLevel * 40 + (140 - popMajorityAttitude) Then
                                conditionFulfilled = True
                            End If
                        End If

                    End If
                End If
            End If
            If cheatOn = True Then conditionFulfilled = True
            If conditionFulfilled = True Then
                'continue event
                continueEvent = True
                ' The pending value is level+1, but the resolution only checks whether it is at
                ' least 1.
                isEventOccuring = fanaticLevel + 1
                If useAi = True Then fanaticEventDecision = 1
            End If
        End If

        ' For AI callers this undoes the continueEvent set by a start, so the block below resolves
        ' the event immediately.
        If useAi = True Then continueEvent = False

        If isEventOccuring >= 1 And continueEvent = False Then

            ' Clearing the pending flag here makes each pending event resolve once. The decision
            ' is also zeroed before saving, so an old decision cannot carry into the next event.
            isEventOccuring = 0
            continueEvent = True
            ' Decision 1 accepts, and any other positive value rejects. A decision of 0 ends the
            ' event with the same short cooldown as a rejection.
            If fanaticEventDecision > 0 Then

                If fanaticEventDecision = 1 Then

                    'take the deal:
                    Dim virtus As Integer = Val(game.Data.StringListObj(regimeDataStringListId).GetData2(0, regId, 1, "virtus", 2))
                    Dim lastFanaticEventDecision As Integer = Val(game.Data.StringListObj(regimeDataStringListId).GetData2(0, regId, 1, "fanaticEventDecisionRound", 2))
                    Dim period As Integer = 60
                    ' period is the number of rounds since the last accepted decision, capped at
                    ' 60, and it is 60 when no decision has been recorded. The dice result is
                    ' scaled by period/60 and stored as an Integer, so a roll of 50 after 30
                    ' rounds gives 25.
                    If lastFanaticEventDecision > 0 Then period = game.Data.Round - lastFanaticEventDecision
                    If period > 60 Then period = 60
                    Dim virtusGain As Integer = game.EventRelatedObj.Helper_RollDice(20, 5) * period / 60
                    ' The AI bonus is +20 below 250 virtus, because both lines apply, and +10 from
                    ' 250 to 399.
                    If useAi = True And virtus < 250 Then virtusGain += 10
                    If useAi = True And virtus < 400 Then virtusGain += 10
                    ' The gain is stored at ten times its value, which matches the division by 10
                    ' when virtus is read for the checks. The stored total is capped at 1000.
                    virtus += virtusGain * 10
                    If virtus > 1000 Then virtus = 1000

                    game.Data.StringListObj(regimeDataStringListId).SetData2(0, regId, 1, "virtus", 2, virtus, False)
                    ' Acceptance adds 20 rounds more cooldown than a rejection does, and it
                    ' records this round for the next period calculation.
                    cooldown = game.Data.Round + 20 + game.EventRelatedObj.Helper_RollDice(20, 2)
                    game.Data.StringListObj(regimeDataStringListId).SetData2(0, regId, 1, "fanaticEventDecisionRound", 2, game.Data.Round, False)

                    fanaticLevel = fanaticLevel + 1

                    ' Raises faction fanatic levels in column 17. The first listed faction always
                    ' gets a step, and the others only if already above 0. Only values up to 3 are
                    ' raised, so no faction passes 4. Each raise adds a sentence to the report
                    ' text.
                    Dim factionList As SimpleList = CheckBestFactionsForFanatic(regId, fanaticLevel)
                    Dim fanaticFactionText As String = ""
                    For a = 0 To factionList.Counter
                        factionCharListId = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(dataFolder, 196, 0, 0))
                        Dim fanaticCharacterID As Integer = Val(game.Data.StringListObj(factionStringListId).GetData(0, factionList.Id(a), 6))
                        Dim fanaticCharacterName As String = game.Data.StringListObj(factionCharListId).GetData(0, fanaticCharacterID, 4)
                        Dim fanaticLevel2 As Integer = Val(game.Data.StringListObj(factionStringListId).GetData(0, factionList.Id(a), 17))
                        Dim factionName As String = game.Data.StringListObj(factionStringListId).GetData(0, factionList.Id(a), 4)


                        If a = 0 Or fanaticLevel2 > 0 Then

                            If fanaticLevel2 <= 3 Then
                                fanaticLevel2 = fanaticLevel2 + 1
                                game.Data.StringListObj(factionStringListId).SetData(0, factionList.Id(a), 17, fanaticLevel2, False)
                                fanaticFactionText = fanaticFactionText & factionName & " has reached Fanatic Level " & fanaticLevel2.ToString & ". "
                            End If
                        End If

                    Next a

                    'change title:

                    Dim newTitle As String = ""

                    Dim leaderName As String = ""

                    ' The current title is read before it is overwritten below, so the news text
                    ' names the leader by the previous title.
                    leaderName = game.Data.StringListObj(nationsStringListId).GetData(0, regId, 10)


                    Dim heart As Integer = Val(game.Data.StringListObj(regimeDataStringListId).GetData2(0, regId, 1, "heart", 2))
                    Dim mind As Integer = Val(game.Data.StringListObj(regimeDataStringListId).GetData2(0, regId, 1, "mind", 2))
                    Dim fist2 As Integer = Val(game.Data.StringListObj(regimeDataStringListId).GetData2(0, regId, 1, "fist", 2))

                    If fanaticLevel = 1 Then

                        'backup title if not existing:
                        game.Data.StringListObj(regimeDataStringListId).SetData2(0, regId, 1, "backupTitle", 2, leaderName, True)

                    End If


                    ' A trait decides the title family only when it beats both others by more than
                    ' 20. For example, heart 70, mind 40 and fist 45 select the Shepherd titles;
                    ' any closer spread falls through to the Emperor titles. Level 4 and above
                    ' share the top title of each family.
                    If heart > fist + 20 And heart > mind + 20 Then
                        'the heart is the most important for this one:
                        If fanaticLevel = 1 Then newTitle = "Great Shepherd"
                        If fanaticLevel = 2 Then newTitle = "Holy Shepherd"
                        If fanaticLevel = 3 Then newTitle = "Divine Shepherd"
                        If fanaticLevel >= 4 Then newTitle = "God-Shepherd"
                    ElseIf mind > fist + 20 And mind > heart + 20 Then
                        'the mind is the most important for this one:
                        If fanaticLevel = 1 Then newTitle = "Archon of Reason"
                        If fanaticLevel = 2 Then newTitle = "Sacred Archon"
                        If fanaticLevel = 3 Then newTitle = "Demiurge of Logic"
                        If fanaticLevel >= 4 Then newTitle = "God of Reason"
                    ElseIf fist > heart + 20 And fist > mind + 20 Then
                        'the fist is the most important for this one:
                        If fanaticLevel = 1 Then newTitle = "High Warlord"
                        If fanaticLevel = 2 Then newTitle = "Sacred Warlord"
                        If fanaticLevel = 3 Then newTitle = "Demi-God Warlord"
                        If fanaticLevel >= 4 Then newTitle = "God-Warlord"
                    Else   'everything is equal, default title
                        If fanaticLevel = 1 Then newTitle = "High Emperor"
                        If fanaticLevel = 2 Then newTitle = "Holy Emperor"
                        If fanaticLevel = 3 Then newTitle = "Demi-God Emperor"
                        If fanaticLevel >= 4 Then newTitle = "God-Emperor"
                    End If


                    ' The new title replaces the leader title column. It is also written into
                    ' column 5 of the NATIONLEADER and NATIONALLEADER rows of list 266.
                    game.Data.StringListObj(nationsStringListId).SetData(0, regId, 10, newTitle, False)

                    Dim pubAdminNamesStringListId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(dataFolder, 266, 0, 0))
                    game.Data.StringListObj(pubAdminNamesStringListId).SetData(0, "NATIONLEADER", 5, newTitle, True)
                    game.Data.StringListObj(pubAdminNamesStringListId).SetData(0, "NATIONALLEADER", 5, newTitle, True)

                    ' Derives the first argument of Helper_AddCinematic from the highest value in
                    ' column 0 of the list named by RuleVar(971). That value is divided by 10 with
                    ' Integer rounding, then 1 is added with a floor of 1, so a highest value of
                    ' 57 gives 7.
                    Dim tempId As Integer = game.HandyFunctionsObj.GetStringListByID(game.Data.RuleVar(971))
                    Dim RndvlocId As Integer = game.Data.StringListObj(tempId).GetHighestValue(0, False)
                    RndvlocId = RndvlocId / 10
                    If RndvlocId < 0 Then RndvlocId = 0
                    RndvlocId = RndvlocId + 1
                    If RndvlocId < 1 Then RndvlocId = 1

                    Dim newsItem As String

                    If fanaticLevel = 1 Then

                        newsItem = "The " & leaderName & " is glorified. "

                        ' A gain of 40 or more is reported as ecstatic. Below that, a period of at
                        ' least 20 rounds is reported as enthusiastic; otherwise no mood sentence
                        ' is added.
                        If virtusGain >= 40 Then
                            newsItem = newsItem & "The Populace is ecstatic. "
                        ElseIf period >= 20 Then
                            newsItem = newsItem & "The Populace is enthusiatic. "
                        End If

                        newsItem = newsItem & "Virtus +" & virtusGain.ToString & ". All hail the " & newTitle & "! Honor is loyalty! Loyalty is all!"
                    Else
                        newsItem = "The deification of the " & leaderName & " has reached Glorification Level " & fanaticLevel.ToString & ". "
                        If virtusGain >= 40 Then
                            newsItem = newsItem & "The Populace is ecstatic. "
                        ElseIf period >= 20 Then
                            newsItem = newsItem & "The Populace is enthusiatic. "
                        End If

                        ' From level 2 on, the gain is shown divided by 10 to one decimal, so 25
                        ' appears as 2.5. The level 1 text shows the raw number.
                        newsItem = newsItem & "Virtus +" & Math.Round(virtusGain / 10, 1).ToString & ". "
                        If fanaticLevel = 2 Then newsItem = newsItem & "All hail the " & newTitle & "! Honor is loyalty! Loyalty is all!"
                        If fanaticLevel = 3 Then newsItem = newsItem & "Praise the Ever-Wise " & newTitle & "! In loyalty we find strength, in obedience we find truth, in sacrifice we become pure!"
                        If fanaticLevel >= 4 Then newsItem = newsItem & "The " & newTitle & " is the light! Devotion is breath, obedience is salvation, and sacrifice is eternal glory! We are nothing. He is All!"

                    End If
                    ' The picture is chosen by level, for example fanatic2.jpg. The faction
                    ' sentences are appended only after this call, so they reach the regime report
                    ' but not the cinematic.
                    game.EventRelatedObj.Helper_AddCinematic(RndvlocId, "Glorification Level " & fanaticLevel.ToString, newsItem, "", "shadow/complex1/fanatic" & fanaticLevel.ToString & ".jpg", 3, -1, Nothing, -1, -1, "", "")

                    newsItem = newsItem & " " & fanaticFactionText

                    game.EventRelatedObj.Helper_AddDetailedReport(DetailType.RegimeNewsWithoutCinematic, regId, newsItem, -1)




                Else
                    'reject:
                    cooldown = game.Data.Round + game.EventRelatedObj.Helper_RollDice(20, 2)
                End If

            Else
                'AI-end event
                cooldown = game.Data.Round + game.EventRelatedObj.Helper_RollDice(20, 2)
            End If
        End If


        ' The save runs on every call that gets past the early exit, even when no stage fired. In
        ' that case it rewrites the values as read, apart from the decision, which is always
        ' zeroed.
        fanaticEventDecision = 0
        game.Data.StringListObj(regimeDataStringListId).SetData2(0, regId, 1, "cooldownFanaticLevel", 2, cooldown, True)
        game.Data.StringListObj(regimeDataStringListId).SetData2(0, regId, 1, "fanaticEvent", 2, isEventOccuring, True)
        game.Data.StringListObj(regimeDataStringListId).SetData2(0, regId, 1, "fanaticLevel", 2, fanaticLevel, True)
        game.Data.StringListObj(regimeDataStringListId).SetData2(0, regId, 1, "fanaticEventDecision", 2, fanaticEventDecision, True)

    End Sub


    ''' <summary>
    ''' Builds a percentage modifier and message for the regime whose turn it is. The modifier stays
    ''' 0 unless its compuLevel is at least 1, Helper_GetCharacterIdForCompu returns at least 1, and
    ''' that character's column 20 value is below 50. The modifier is then 100 minus twice that
    ''' value, so 30 gives 40 and a message of -40%. In every other case moddy is 0 and texty is not
    ''' set.
    ''' </summary>
    Public Function Helper_PPreduction() As ModifierPlusText
        Dim dataFolder As String = "SE_Data"
        Dim polFolder As String = "SE_Politics"
        Dim returnList As ModifierPlusText
        returnList.moddy = 0

        Dim turnFac As Integer = game.Data.RegimeObj(game.Data.Turn).id

        'get stringlists:
        Dim regimeDataStringListId As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(dataFolder, 210, 0, 0))
        Dim currentCompuLevel As Integer = Val(game.Data.StringListObj(regimeDataStringListId).GetData2(0, turnFac, 1, "compuLevel", 2))
        Dim syndicFac As Integer = Helper_GetSyndicFactionID(turnFac)

        If currentCompuLevel < 1 Then Return returnList
        Dim compuId As Integer = Helper_GetCharacterIdForCompu(turnFac)
        If compuId < 1 Then Return returnList

        'secondary stringlists:
        Dim factionCharListId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(dataFolder, 196, 0, 0))
        Dim compuObfuscation As Integer = Val(game.Data.StringListObj(factionCharListId).GetData(0, compuId, 20))
        If compuObfuscation < 50 Then
            Dim tempInt As Integer = 100 - (compuObfuscation * 2)
            returnList.moddy = tempInt
            returnList.texty = "Syndic Computer obfuscation reduced your PP with -" & tempInt.ToString & "%."
            Return returnList
        Else
            Return returnList

        End If


    End Function


    ''' <summary>
    ''' Gives the syndic faction of the current regime a random boost to column 13 of its faction
    ''' row, which the message calls election support points. It then posts a cinematic and a regime
    ''' report with the amount.
    ''' </summary>
    Public Sub CompuSelfReinfEffect()
        Dim dataFolder As String = "SE_Data"
        Dim polFolder As String = "SE_Politics"
        Dim dice As Integer
        Dim currentCompuLevel As Integer
        Dim cheatOn As Boolean = False
        Dim turnFac As Integer = game.Data.RegimeObj(game.Data.Turn).id
        Dim syndicFac As Integer
        Dim newsText As String

        'get stringlists:
        Dim regimeDataStringListId As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(dataFolder, 210, 0, 0))
        currentCompuLevel = Val(game.Data.StringListObj(regimeDataStringListId).GetData2(0, turnFac, 1, "compuLevel", 2))
        syndicFac = Helper_GetSyndicFactionID(turnFac)

        If syndicFac < 1 Then Exit Sub
        If currentCompuLevel < 1 Then Exit Sub

        'check for event execution
        dice = 5 + (2 * currentCompuLevel)
        If cheatOn = True Then dice = 100
        If RandyNumber.Next(0, 100) > dice Then Exit Sub

        'event is executed:
        Dim factionStringListId As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(dataFolder, 200, 0, 0))
        Dim oldVpContribution As Integer = Val(game.Data.StringListObj(factionStringListId).GetData(0, syndicFac, 13))
        ' Next(0, 11) gives 0 to 10, so each compu level adds between 100 and 200 in steps of 10.
        ' At level 2 the added amount is 200 to 400.
        Dim randomiser As Integer = (100 + (RandyNumber.Next(0, 11) * 10)) * currentCompuLevel
        Dim VpContribution As Integer = oldVpContribution + randomiser
        game.Data.StringListObj(factionStringListId).SetData(0, syndicFac, 13, VpContribution, False)

        'generate cinematic text:
        Dim provId As Integer = game.HandyFunctionsObj.GetStringListByID(game.Data.RuleVar(971))
        ' Same derivation of the cinematic's first argument as in FanaticalLevelEvent: the highest
        ' column 0 value divided by 10, plus 1, with a floor of 1.
        Dim maxTransId As Integer = game.Data.StringListObj(provId).GetHighestValue(0, False)
        maxTransId = maxTransId / 10
        If maxTransId < 0 Then maxTransId = 0
        maxTransId = maxTransId + 1
        If maxTransId < 1 Then maxTransId = 1

        newsText = "Syndic Computer has shared delicate information with the Syndic Faction."
        newsText = newsText & "Resulting in them getting +" & randomiser.ToString & " Support Points for the next election."
        game.EventRelatedObj.Helper_AddCinematic(maxTransId, "Syndic Computer helps Faction", newsText, "", "shadow/complex1/syndicsupport.jpg", 3, -1, Nothing, -1, -1, "", "")

        game.EventRelatedObj.Helper_AddDetailedReport(DetailType.RegimeNewsWithoutCinematic, turnFac, newsText, -1)

    End Sub


    ''' <summary>
    ''' For the regime whose turn it is, rewrites its stored hate and love toward each regime at
    ''' index 2 to RegimeCounter. A target is built from the other regime's political values and
    ''' compu level, scaled by how much border they share, and capped by this regime's compu level.
    ''' The stored values are then moved relative to that target in a way that depends on whether
    ''' this regime is AI-run. Nothing happens without a syndic faction and a compuLevel of at least
    ''' 1.
    ''' </summary>
    Public Sub CompuForeignRelations()
        Dim dataFolder As String = "SE_Data"
        Dim polFolder As String = "SE_Politics"
        Dim counter As Integer
        Dim counter2 As Integer
        Dim counter3 As Integer
        Dim nationProvId As Integer
        Dim provOwner As Integer
        Dim currentCompuLevel As Integer
        Dim cheatOn As Boolean = False
        Dim turnFac As Integer = game.Data.RegimeObj(game.Data.Turn).id
        Dim turnCounter As Integer = game.Data.Turn
        Dim syndicFac As Integer
        Dim FMAttitude As Integer
        Dim office As Boolean
        Dim provId As Integer

        'get stringlists:
        Dim regimeDataStringListId As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(dataFolder, 210, 0, 0))
        Dim foreignMemoryId As Integer = game.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(dataFolder, 275, 0, 0))
        Dim provinceListId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(dataFolder, 123, 0, 0))
        currentCompuLevel = Val(game.Data.StringListObj(regimeDataStringListId).GetData2(0, turnFac, 1, "compuLevel", 2))
        syndicFac = Helper_GetSyndicFactionID(turnFac)
        ' office holds the AI flag of the regime whose turn it is, and it decides below how
        ' existing hate and love are carried over.
        office = game.Data.RegimeObj(game.Data.Turn).AI

        If syndicFac < 1 Then Exit Sub
        If currentCompuLevel < 1 Then Exit Sub

        'check for event execution should not be needed, since this is based on effect.

        'event is executed:
        For counter = 2 To game.Data.RegimeCounter
            'get values:
            Dim irnr2 As Integer = counter
            Dim turnFac2 As Integer = game.Data.RegimeObj(irnr2).id
            ' Hate is taken as the larger of aiHate and aiHatred; both keys receive the same
            ' result at the end.
            Dim hate As Integer = Val(game.Data.StringListObj(foreignMemoryId).GetData3(0, turnFac, 1, turnFac2, 2, "aiHate", 3))
            Dim hatred As Integer = Val(game.Data.StringListObj(foreignMemoryId).GetData3(0, turnFac, 1, turnFac2, 2, "aiHatred", 3))
            hate = System.Math.Max(hate, hatred)
            Dim lovePoints As Integer = Val(game.Data.StringListObj(foreignMemoryId).GetData3(0, turnFac, 1, turnFac2, 2, "aiLove", 3))

            FMAttitude = 0
            Dim lovePointsAttitude As Integer = 0

            Dim bonusForProvincialBonus As Integer = 0
            Dim democracy As Integer = Val(game.Data.StringListObj(regimeDataStringListId).GetData2(0, turnFac2, 1, "democracy", 2))
            Dim government As Integer = Val(game.Data.StringListObj(regimeDataStringListId).GetData2(0, turnFac2, 1, "government", 2))
            Dim autocracy As Integer = Val(game.Data.StringListObj(regimeDataStringListId).GetData2(0, turnFac2, 1, "autocracy", 2))
            Dim meritocracy As Integer = Val(game.Data.StringListObj(regimeDataStringListId).GetData2(0, turnFac2, 1, "meritocracy", 2))
            Dim compuXLevel As Integer = Val(game.Data.StringListObj(regimeDataStringListId).GetData2(0, turnFac2, 1, "compuLevel", 2))
            Dim borderCount As Integer = 0

            'check if bordering:


            For counter2 = 0 To game.Data.StringListObj(provinceListId).Length

                provOwner = Val(game.Data.StringListObj(provinceListId).Data(counter2, 8))
                If provOwner = turnFac Then 'one of our provinces
                    nationProvId = Val(game.Data.StringListObj(provinceListId).Data(counter2, 0))
                    Dim neighbours As SimpleList = game.EventRelatedObj.helper_GetZoneNeighbourSlots(nationProvId)

                    For counter3 = 0 To neighbours.Counter
                        provId = Val(game.Data.StringListObj(provinceListId).Data(neighbours.Id(counter3), 8))
                        If provId = turnFac2 Then borderCount = borderCount + 1
                    Next counter3

                End If

            Next counter2

            ' The square root is rounded up: 1 contact gives 1, 2 to 4 give 2, and 5 to 9 give 3.
            ' The full effect below therefore needs at least 5 contacts.
            If borderCount > 0 Then borderCount = System.Math.Ceiling(Math.Sqrt(borderCount))


            'bonus for provincial bonus:
            bonusForProvincialBonus += (-35 + democracy)
            bonusForProvincialBonus += (-35 + government)
            If autocracy > 40 Then bonusForProvincialBonus = bonusForProvincialBonus - (autocracy - 40)
            If meritocracy > 40 Then bonusForProvincialBonus = bonusForProvincialBonus - (meritocracy - 40)
            If compuXLevel > 0 Then bonusForProvincialBonus += 25 * compuXLevel
            If compuXLevel > 0 Then bonusForProvincialBonus += 10

            ' A positive target becomes love and a negative one becomes hate by its magnitude;
            ' zero leaves both at 0.
            If bonusForProvincialBonus > 0 Then
                lovePointsAttitude = bonusForProvincialBonus
            ElseIf bonusForProvincialBonus < 0 Then
                FMAttitude = Math.Abs(bonusForProvincialBonus)
            End If

            ' Assigning back to an Integer rounds with halves to even. A target of 25 becomes 5
            ' with no border, 12 with one contact (from 12.5), 17 with 2 to 4 contacts, and stays
            ' 25 with more.
            If borderCount = 0 Then
                'no border upgrade
                FMAttitude = FMAttitude / 5
                lovePointsAttitude = lovePointsAttitude / 5
            ElseIf borderCount = 1 Then
                'single border:
                FMAttitude = FMAttitude / 2
                lovePointsAttitude = lovePointsAttitude / 2
            ElseIf borderCount = 2 Then
                'two borders:
                FMAttitude = FMAttitude / 1.5
                lovePointsAttitude = lovePointsAttitude / 1.5
            Else    'three or more- full effect
                FMAttitude = FMAttitude
                lovePointsAttitude = lovePointsAttitude
            End If

            ' Both targets are capped by this regime's own compu level: 10, 30, 60, then 100 from
            ' level 4 up.
            If currentCompuLevel = 1 And lovePointsAttitude > 10 Then lovePointsAttitude = 10
            If currentCompuLevel = 2 And lovePointsAttitude > 30 Then lovePointsAttitude = 30
            If currentCompuLevel = 3 And lovePointsAttitude > 60 Then lovePointsAttitude = 60
            If currentCompuLevel >= 4 And lovePointsAttitude > 100 Then lovePointsAttitude = 100

            If currentCompuLevel = 1 And FMAttitude > 10 Then FMAttitude = 10
            If currentCompuLevel = 2 And FMAttitude > 30 Then FMAttitude = 30
            If currentCompuLevel = 3 And FMAttitude > 60 Then FMAttitude = 60
            If currentCompuLevel >= 4 And FMAttitude > 100 Then FMAttitude = 100

            ' When stored hate exceeds the target, a human regime keeps 90% of it rounded down,
            ' while an AI regime keeps all of it. When stored hate is below the target, it rises
            ' to the larger of hate+10 and 110% rounded down, regardless of the gap. So 0 against
            ' a target of 25 becomes 10, and 20 against 25 becomes 30. If they are equal, the
            ' target stands. Love follows the same rules below.
            If hate > FMAttitude And office = False Then
                'the worse one counts:
                FMAttitude = System.Math.Floor(hate * 0.9)
            ElseIf hate > FMAttitude And office = True Then
                FMAttitude = hate
            ElseIf hate < FMAttitude Then
                FMAttitude = System.Math.Max(hate + 10, CInt(System.Math.Floor(hate * 1.1)))
            End If

            If lovePoints > lovePointsAttitude And office = False Then
                'the worse one counts:
                lovePointsAttitude = System.Math.Floor(lovePoints * 0.9)
            ElseIf lovePoints > lovePointsAttitude And office = True Then
                lovePointsAttitude = lovePoints
            ElseIf lovePoints < lovePointsAttitude Then
                lovePointsAttitude = System.Math.Max(lovePoints + 10, CInt(System.Math.Floor(lovePoints * 1.1)))
            End If


            ' Results are written with the final flag True, under the same keys that were read.
            game.Data.StringListObj(foreignMemoryId).SetData3(0, turnFac, 1, turnFac2, 2, "aiHate", 3, FMAttitude, True)
            game.Data.StringListObj(foreignMemoryId).SetData3(0, turnFac, 1, turnFac2, 2, "aiHatred", 3, FMAttitude, True)
            game.Data.StringListObj(foreignMemoryId).SetData3(0, turnFac, 1, turnFac2, 2, "aiLove", 3, lovePointsAttitude, True)


        Next counter

    End Sub

    ''' <summary>
    ''' Pushes the current regime's apparatchik value down toward a floor set by its compu level. It
    ''' runs on every call, with no roll, whenever there is a syndic faction and compuLevel is at
    ''' least 1.
    ''' </summary>
    Public Sub CompuApparatchikEffect()
        Dim dataFolder As String = "SE_Data"
        Dim polFolder As String = "SE_Politics"
        Dim currentApparatchik As Integer
        Dim currentCompuLevel As Integer
        Dim cheatOn As Boolean = False
        Dim turnFac As Integer = game.Data.RegimeObj(game.Data.Turn).id
        Dim syndicFac As Integer
        Dim newsText As String
        Dim desiredApparatchik As Integer
        Dim decreaseApp As Integer
        Dim currentTechLevel As Integer


        'get stringlists:
        Dim regimeDataStringListId As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(dataFolder, 210, 0, 0))
        Dim tempList As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(dataFolder, 372, 0, 0))

        currentCompuLevel = Val(game.Data.StringListObj(regimeDataStringListId).GetData2(0, turnFac, 1, "compuLevel", 2))
        currentTechLevel = Val(game.Data.StringListObj(regimeDataStringListId).GetData2(0, turnFac, 1, "techLevel", 2))

        syndicFac = Helper_GetSyndicFactionID(turnFac)


        If syndicFac < 1 Then Exit Sub
        If currentCompuLevel < 1 Then Exit Sub

        'currently, there is no dice. The Computer always succeeds to surpress you

        'event is executed:
        currentApparatchik = Val(game.Data.StringListObj(regimeDataStringListId).GetData2(0, turnFac, 1, "apparatchik", 2))

        ' The floor is 100 at compu level 1, 75 at level 2, 50 at level 3, and 25 from level 4 up.
        desiredApparatchik = 125 - (currentCompuLevel * 25)
        If desiredApparatchik < 25 Then desiredApparatchik = 25

        If currentApparatchik > desiredApparatchik Then
            ' Removes the excess times techLevel/50, rounded up. A value of 140 at level 2 (floor
            ' 75) with tech 20 loses 26, from 65 times 0.4. At tech 50 exactly the excess is
            ' removed; higher tech removes more than the excess and lower tech removes less. The
            ' news text shows the decrease divided by 10, so 26 appears as 2.6.
            decreaseApp = System.Math.Ceiling((currentApparatchik - desiredApparatchik) * (currentTechLevel / 50))
            newsText = "Apparatchik Score goes down -" & (Math.Round(decreaseApp / 10, 1)).ToString & " due to Syndic Computer surpression."
            ' Adds a row to list 372 holding the regime id, "6", the message, three zeros and
            ' empty fields.
            game.Data.StringListObj(tempList).AddRowWithData(turnFac.ToString, "6", newsText, "0", "0", "0", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
            currentApparatchik = currentApparatchik - decreaseApp

            game.Data.StringListObj(regimeDataStringListId).SetData2(0, turnFac, 1, "apparatchik", 2, currentApparatchik, False)
        End If

    End Sub


    ''' <summary>
    ''' Scans faction rows for the first one whose column 3 equals regId and whose column 4 name
    ''' contains "syndic" in any letter case, and returns that row's column 0. If nothing matches,
    ''' the function keeps its default of 0, which the callers treat as having no syndic faction.
    ''' </summary>
    Public Function Helper_GetSyndicFactionID(ByVal regId As Integer) As Integer '0 means no syndic faction present
        Dim dataFolder As String = "SE_Data"
        Dim polFolder As String = "SE_Politics"
        Dim foundRegime As Integer
        Dim counter As Integer
        Dim tempStr As String

        Dim factionListId As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(dataFolder, 200, 0, 0))
        For counter = 0 To game.Data.StringListObj(factionListId).Length
            foundRegime = Val(game.Data.StringListObj(factionListId).Data(counter, 3))
            If foundRegime = regId Then
                tempStr = game.Data.StringListObj(factionListId).Data(counter, 4)
                tempStr = tempStr.ToLower
                If InStr(tempStr, "syndic") > 0 Then
                    Helper_GetSyndicFactionID = Val(game.Data.StringListObj(factionListId).Data(counter, 0))
                    Exit Function
                End If
            End If
        Next counter

    End Function

End Class
