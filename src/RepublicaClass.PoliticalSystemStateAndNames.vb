' Works out, stores and names a regime's political system. SetDSSrelatedStuff reads the regime's
' ruler-type flags and its per-regime values (levels, virtus, scores, stored system) from string
' lists. It picks a system id into EditObj.dssCustom1, updates the round count and level, and
' writes them back. It can also queue cinematics when virtus moves to a new band or the system
' shifts. Ids form three families: 1–3 under the first ruler flag, 4–6 under the second, and 7–9
' under the third. The two name helpers turn an id into text, and CheckCompuExtraPPCost scales a
' cost by compuLevel, reduced through the character that Helper_GetCharacterIdForCompu finds.
Partial Public Class RepublicaClass

    ''' <summary>
    ''' Recomputes the regime's system for the current turn and persists currentSystem,
    ''' currentSystemRounds and currentSystemLevel. increaseRound gates the per-round count increase
    ''' and all cinematics. dontChangeMusic restores EditObj.dssCustom1 and returns before
    ''' dssWeightMulti and dssEnd are touched.
    ''' </summary>
    Public Sub SetDSSrelatedStuff(Optional dontChangeMusic As Boolean = False, Optional increaseRound As Boolean = True)
        With Game

            ' Nothing is computed or written until both a turn and a round have started.
            If .Data.Turn < 1 Or .Data.Round < 1 Then Exit Sub
            Dim rtnI As Integer, oldRes As Integer, newRes As Integer, dssRegimeId As Integer, dssRoundCount As Integer
            Dim dssLevel As Integer, oldSystem As Integer
            Dim compuLevel As Integer, feudalLevel As Integer, fanaticLevel As Integer
            Dim tyrannyScore As Integer, oligarchyScore As Integer, dssCurrentSystem As Integer, dssCurrentSystemRounds As Integer
            Dim oldOldCurrentSystem As Integer, IsAI As Boolean, oldcss As Integer, rulerTypeId As Integer
            Dim calcValue As Boolean, hasAutocracy As Boolean, hasTyranny As Boolean
            Dim virtusL As Integer, lastVirtus As Integer, titleStr As String
            Dim regime As Integer, isMeritClass As Boolean
            Dim otherStringList As Integer, otherData As Integer
            Dim message As String, caption As String
            Dim virtusCinematic As Integer, virtusCinematicMessage As Integer
            Dim dssEventStringListTitle As String

            dssEventStringListTitle = "SE_Data"

            ' Per-regime values in this list are read and written by name through
            ' GetData2/SetData2 with the same column arguments, keyed on the regime id.
            otherStringList = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(dssEventStringListTitle, 210, 0, 0))
            dssRegimeId = .Data.RegimeObj(.Data.Turn).id
            rulerTypeId = .HandyFunctionsObj.GetStringListByID(.EventRelatedObj.CheckStringlistID(dssEventStringListTitle, 388, 0, 0))

            IsAI = .Data.RegimeObj(.Data.Turn).AI


            hasAutocracy = False
            hasTyranny = False
            calcValue = False


            ' Each FindRow2 looks for the regime id under a different value; any row index above
            ' -1 sets the flag. The branches below test the flags with ElseIf, so when several are
            ' set, autocracy wins over tyranny, which wins over calcValue.
            rtnI = Val(.Data.StringListObj(rulerTypeId).FindRow2(1, 11, 0, dssRegimeId))
            With .Data.StringListObj(rulerTypeId)
                hasAutocracy = (rtnI > -1)

                rtnI = Val(.FindRow2(1, 28, 0, dssRegimeId))
                hasTyranny = (rtnI > -1)

                rtnI = Val(.FindRow2(1, 29, 0, dssRegimeId))
                calcValue = (rtnI > -1)
            End With


            compuLevel = Val(.Data.StringListObj(otherStringList).GetData2(0, dssRegimeId, 1, "compuLevel", 2))
            rtnI = Val(.Data.StringListObj(otherStringList).GetData2(0, dssRegimeId, 1, "compuMaintenance", 2))
            ' A positive compuMaintenance value replaces compuLevel for every later check in this
            ' call.
            If rtnI > 0 Then compuLevel = rtnI
            feudalLevel = Val(.Data.StringListObj(otherStringList).GetData2(0, dssRegimeId, 1, "feudalLevel", 2))
            fanaticLevel = Val(.Data.StringListObj(otherStringList).GetData2(0, dssRegimeId, 1, "fanaticLevel", 2))

            virtusL = Val(.Data.StringListObj(otherStringList).GetData2(0, dssRegimeId, 1, "virtus", 2))
            tyrannyScore = Val(.Data.StringListObj(otherStringList).GetData2(0, dssRegimeId, 1, "tyrannyScore", 2))
            oligarchyScore = Val(.Data.StringListObj(otherStringList).GetData2(0, dssRegimeId, 1, "oligarchyScore", 2))
            dssCurrentSystem = Val(.Data.StringListObj(otherStringList).GetData2(0, dssRegimeId, 1, "currentSystem", 2))
            dssCurrentSystemRounds = Val(.Data.StringListObj(otherStringList).GetData2(0, dssRegimeId, 1, "currentSystemRounds", 2))

            ' Both copies keep the value dssCustom1 had on entry: oldSystem for the
            ' dontChangeMusic restore, oldOldCurrentSystem for the dssEnd test. The reset to -1 is
            ' what remains when no ruler flag is set and no system is stored.
            oldSystem = .EditObj.dssCustom1
            oldOldCurrentSystem = .EditObj.dssCustom1
            .EditObj.dssCustom1 = -1

            otherData = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(dssEventStringListTitle, 306, 0, 0))

            regime = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(dssEventStringListTitle, 143, 0, 0))
            ' The regime's column 2 value indexes otherData; a result of 4 marks the regime as
            ' merit class, which only the AI paths for the 4→5 and 7→8 moves consult.
            rtnI = Val(.Data.StringListObj(regime).GetData(0, dssRegimeId, 2))
            oldres = Val(.Data.StringListObj(otherData).GetData(0, rtnI, 1))
            isMeritClass = False
            If oldres = 4 Then isMeritClass = True


            ' The branches below may overwrite dssCurrentSystem with a fallback value, so the
            ' stored value is kept here and restored after them for the round and message logic.
            oldcss = dssCurrentSystem
            If dssCurrentSystem > 0 Then .EditObj.dssCustom1 = dssCurrentSystem


            ' Later assignments in each branch override earlier ones, so the order sets the
            ' priority: range reset, fallback, degrade or recover, then a positive level forcing
            ' the top id. Example: stored 1, virtus 600, compuLevel 0 gives 2; any compuLevel
            ' above 0 gives 3.
            If hasAutocracy Then

                If dssCurrentSystem < 1 Then .EditObj.dssCustom1 = 1
                If dssCurrentSystem > 3 Then .EditObj.dssCustom1 = 1


                If compuLevel < 1 And dssCurrentSystem = 3 Then
                    dssCurrentSystem = 1
                    .EditObj.dssCustom1 = 1
                End If


                ' The gap between the thresholds prevents flip-flopping. A Spoiled system (2)
                ' recovers only at virtus 750 or more, and a healthy one (1) degrades only at 650
                ' or less; between 651 and 749 the system stays as it is.
                If dssCurrentSystem = 2 And virtusL >= 750 Then .EditObj.dssCustom1 = 1

                If virtusL <= 650 And dssCurrentSystem = 1 Then

                    .EditObj.dssCustom1 = 2
                End If


                If compuLevel > 0 Then
                    .EditObj.dssCustom1 = 3
                End If

            ElseIf hasTyranny Then


                ' Any stored id outside 4–6, including 0, resets to 4 before the remaining checks.
                If dssCurrentSystem < 1 Then .EditObj.dssCustom1 = 4

                If dssCurrentSystem < 4 Or dssCurrentSystem > 6 Then .EditObj.dssCustom1 = 4


                If feudalLevel < 1 And dssCurrentSystem = 6 Then
                    dssCurrentSystem = 4
                    .EditObj.dssCustom1 = 4
                End If


                ' For a human player, 4 degrades to 5 on a high oligarchy score alone or on low
                ' virtus. Example: oligarchyScore 13 with virtus 900 still gives 5.
                If dssCurrentSystem = 4 And IsAI = False Then
                    If oligarchyScore > 12 Or virtusL <= 650 Then .EditObj.dssCustom1 = 5
                End If

                ' The AI path ignores oligarchyScore: it degrades only when the regime is not
                ' merit class and virtus is at most 650.
                If dssCurrentSystem = 4 And IsAI = True Then
                    If isMeritClass = False And virtusL <= 650 Then .EditObj.dssCustom1 = 5
                End If


                ' Recovering from 5 needs both a low oligarchy score (8 or less) and virtus of 750
                ' or more, so scores of 9–12 leave a human regime wherever it already is.
                If dssCurrentSystem = 5 And IsAI = False Then
                    If oligarchyScore <= 8 And virtusL >= 750 Then .EditObj.dssCustom1 = 4
                End If

                If dssCurrentSystem = 5 And IsAI = True Then
                    If virtusL >= 750 Then .EditObj.dssCustom1 = 4
                End If


                ' A positive feudalLevel overrides every choice above and forces 6.
                If feudalLevel > 0 Then
                    .EditObj.dssCustom1 = 6
                End If

            ElseIf calcValue = True Then


                ' Stored ids below 7, including 0, reset to 7; ids 7–9 are kept for the checks
                ' below.
                If dssCurrentSystem < 1 Then .EditObj.dssCustom1 = 7

                If dssCurrentSystem < 7 Then .EditObj.dssCustom1 = 7


                If fanaticLevel < 1 And dssCurrentSystem = 9 Then
                    dssCurrentSystem = 7
                    .EditObj.dssCustom1 = 7
                End If


                ' Same rule as the 4/5 pair, with tyrannyScore in place of oligarchyScore: above
                ' 12 or virtus of 650 or less degrades a human regime from 7 to 8.
                If dssCurrentSystem = 7 And IsAI = False Then
                    If tyrannyScore > 12 Or virtusL <= 650 Then .EditObj.dssCustom1 = 8
                End If

                If dssCurrentSystem = 7 And IsAI = True Then
                    If isMeritClass = False And virtusL <= 650 Then .EditObj.dssCustom1 = 8
                End If


                If dssCurrentSystem = 8 And IsAI = False Then
                    If tyrannyScore <= 8 And virtusL >= 750 Then .EditObj.dssCustom1 = 7
                End If

                ' The AI recovers from 8 on virtus alone, with no score test.
                If dssCurrentSystem = 8 And IsAI = True Then
                    If virtusL >= 750 Then .EditObj.dssCustom1 = 7
                End If


                ' A positive fanaticLevel overrides the choices above and forces 9.
                If fanaticLevel > 0 Then
                    .EditObj.dssCustom1 = 9
                End If
            End If


            ' From here on, dssCurrentSystem again means the system stored before this call and
            ' .EditObj.dssCustom1 means the newly chosen one.
            dssCurrentSystem = oldcss



            ' A count of 1 also covers the first call for a regime, when no system is stored (0)
            ' and neither branch below runs, so no last-system history is written.
            dssRoundCount = 1

            'now calculate current round
            If dssCurrentSystem = .EditObj.dssCustom1 Then

                ' The count goes up at most once per game round, because currentSystemLastRound
                ' records the round that last counted. Example: stored round 5 and current round 6
                ' adds 1 and stores 6; a second call in round 6 adds nothing.
                dssRoundCount = Val(.Data.StringListObj(otherStringList).GetData2(0, dssRegimeId, 1, "currentSystemRounds", 2))
                If increaseRound Then
                    Dim lastSystemRound As Integer = Val(.Data.StringListObj(otherStringList).GetData2(0, dssRegimeId, 1, "currentSystemLastRound", 2))
                    If lastSystemRound <> .Data.Round Then
                        dssRoundCount += 1
                        .Data.StringListObj(otherStringList).SetData2(0, dssRegimeId, 1, "currentSystemLastRound", 2, .Data.Round, True)
                    End If
                End If

            ElseIf dssCurrentSystem > 0 Then
                'we have changed system
                Dim lastDssSystemRounds As Integer
                Dim lastDssSystem As Integer

                ' These hold the system left at the previous change and how many rounds it had
                ' run.
                lastDssSystemRounds = Val(.Data.StringListObj(otherStringList).GetData2(0, dssRegimeId, 1, "lastCurrentSystemRounds", 2))
                lastDssSystem = Val(.Data.StringListObj(otherStringList).GetData2(0, dssRegimeId, 1, "lastCurrentSystem", 2))


                dssRoundCount = 1
                .Data.StringListObj(otherStringList).SetData2(0, dssRegimeId, 1, "currentSystemLastRound", 2, .Data.Round, True)
                ' Switching back to the system held just before the last change resumes its count
                ' minus one round. Example: 10 rounds in system 1, then a move to 2, then back to
                ' 1 gives 1 + (10 − 1) = 10.
                If (lastDssSystem > 0 And lastDssSystemRounds > 0) Then
                    If lastDssSystem = .EditObj.dssCustom1 Then
                        lastDssSystemRounds = lastDssSystemRounds - dssRoundCount
                        If lastDssSystemRounds > 0 Then dssRoundCount = dssRoundCount + lastDssSystemRounds
                    End If
                End If

                ' The outgoing system and its rounds are saved so that a later switch back to it
                ' can resume, as above; only one previous system is remembered.
                .Data.StringListObj(otherStringList).SetData2(0, dssRegimeId, 1, "lastCurrentSystemRounds", 2, dssCurrentSystemRounds, True)
                .Data.StringListObj(otherStringList).SetData2(0, dssRegimeId, 1, "lastCurrentSystem", 2, dssCurrentSystem, True)
            End If


            'finaly calculate dssLevel
            If dssRoundCount >= 4 Then dssLevel = 1
            ' The thresholds are tested in ascending order, so the last one met wins: 4, 10, 18,
            ' 28, 40 and 52 rounds give levels 1 to 6, and fewer than 4 rounds leave 0. Example:
            ' 20 rounds gives 3.
            If dssRoundCount >= 10 Then dssLevel = 2
            If dssRoundCount >= 18 Then dssLevel = 3
            If dssRoundCount >= 28 Then dssLevel = 4
            If dssRoundCount >= 40 Then dssLevel = 5
            If dssRoundCount >= 52 Then dssLevel = 6


            ' The active family's own level lifts dssLevel when it is higher. Example: 12 rounds
            ' gives level 2, but a compuLevel of 4 makes it 4.
            If hasAutocracy = True Then
                If compuLevel > 0 And compuLevel > dssLevel Then dssLevel = compuLevel
            ElseIf hasTyranny = True Then
                If feudalLevel > 0 And feudalLevel > dssLevel Then dssLevel = feudalLevel
            ElseIf calcValue = True Then
                If fanaticLevel > 0 And fanaticLevel > dssLevel Then dssLevel = fanaticLevel
            End If


            ' These writes happen whatever the flags are, so the next call reads the chosen id
            ' here as its stored system.
            .Data.StringListObj(otherStringList).SetData2(0, dssRegimeId, 1, "currentSystemRounds", 2, dssRoundCount, True)
            .Data.StringListObj(otherStringList).SetData2(0, dssRegimeId, 1, "currentSystemLevel", 2, dssLevel, True)
            .Data.StringListObj(otherStringList).SetData2(0, dssRegimeId, 1, "currentSystem", 2, .EditObj.dssCustom1, True)


            If increaseRound Then


                'now check if virtus or our current system has changed
                lastVirtus = Val(.Data.StringListObj(otherStringList).GetData2(0, dssRegimeId, 1, "lastVirtus", 2))
                ' On the first call no virtus is stored, so the previous value is taken as equal
                ' to the current one and no band change is reported.
                If lastVirtus < 1 Then lastVirtus = virtusL

                Dim lastNotifiedVirtusLevel As Integer = Val(.Data.StringListObj(otherStringList).GetData2(0, dssRegimeId, 1, "vidcomLastVirtusShow", 2))
                ' The new virtus is stored before the comparison; the comparison uses the local
                ' lastVirtus copy.
                .Data.StringListObj(otherStringList).SetData2(0, dssRegimeId, 1, "lastVirtus", 2, virtusL, True)

                Dim newVirtusLevel As Integer = 0
                caption = ""
                message = ""
                If virtusL < lastVirtus Then
                    ' Virtus falls into bands of 200: floor(v/200)+1. Example: 820 is band 5 and
                    ' 780 is band 4, so a drop from 820 to 780 reports band 4 with the text
                    ' "Virtus Score is now at 78." A change inside one band reports nothing.
                    oldres = Math.Floor(lastVirtus / 200) + 1
                    newres = Math.Floor(virtusL / 200) + 1
                    If oldres > newres Then
                        newVirtusLevel = newres
                        caption = "Virtus dropping"
                        message = "Virtus Score is now at " & Math.Round(virtusL / 10, 1).ToString & "."
                    End If
                ElseIf virtusL > lastVirtus Then
                    oldres = Math.Floor(lastVirtus / 200) + 1
                    newres = Math.Floor(virtusL / 200) + 1
                    If oldres < newres Then
                        newVirtusLevel = newres
                        caption = "Virtus rising"
                        message = "Virtus Score is now at " & Math.Round(virtusL / 10, 1).ToString & "."
                    End If
                End If

                ' The cinematic is skipped when the band reached is the one last shown, and the
                ' band that is shown is remembered.
                If newVirtusLevel > 0 AndAlso newVirtusLevel <> lastNotifiedVirtusLevel Then
                    .Data.StringListObj(otherStringList).SetData2(0, dssRegimeId, 1, "vidcomLastVirtusShow", 2, newVirtusLevel, True)

                    ' The message number is the highest column-0 value in the rule-selected list,
                    ' divided by 10, converted with CInt (which rounds halves to even), floored at
                    ' 0 and increased by 1. Example: 57 gives 6, then 7; 45 gives 4, then 5.
                    virtusCinematic = .HandyFunctionsObj.GetStringListByID(CInt(.Data.RuleVar(971)))
                    virtusCinematicMessage = .Data.StringListObj(virtusCinematic).GetHighestValue(0, False)
                    virtusCinematicMessage = CInt(virtusCinematicMessage / 10)
                    If virtusCinematicMessage < 0 Then virtusCinematicMessage = 0
                    virtusCinematicMessage += 1
                    If virtusCinematicMessage < 1 Then virtusCinematicMessage = 1

                    .EventRelatedObj.Helper_AddCinematic(virtusCinematicMessage, caption, message, "", _
                  "shadow/complex1/virtusDelta.jpg", 3, -1, Nothing, -1, -1, "", "")
                End If


                ' The comparison is between the stored system and the newly chosen one. Only the
                ' degrade pairs 1→2, 4→5 and 7→8 and the recovery pairs 2→1, 5→4 and 8→7 produce a
                ' message; moves to 3, 6 or 9 and range resets do not.
                titleStr = ""
                message = ""
                caption = ""
                If dssCurrentSystem = 1 And .EditObj.dssCustom1 = 2 Then titleStr = "Spoiled Democracy" : message = "Our Political System has degraded into a Spoiled Democracy. Do not ask what you can do for the nation, but ask what the nation can do for you." : caption = "systemSpoiled"
                If dssCurrentSystem = 4 And .EditObj.dssCustom1 = 5 Then titleStr = "Oligarchy" : message = "Our Political System has degraded into an Oligarchy. All for themselves and the allmighty for us all." : caption = "systemOligarchy"
                If dssCurrentSystem = 7 And .EditObj.dssCustom1 = 8 Then titleStr = "Tyranny" : message = "Our Political System has degraded into a Tyranny. Violence assures obedience." : caption = "systemTyranny"

                If dssCurrentSystem = 2 And .EditObj.dssCustom1 = 1 Then titleStr = "Healthy Democracy" : message = "Our Political System has upgraded to a healthy Democracy. May greatness follow swiftly." : caption = "101a"
                If dssCurrentSystem = 5 And .EditObj.dssCustom1 = 4 Then titleStr = "Healthy Meritocracy" : message = "Our Political System has upgraded to a healthy Meritocracy. May the light of wisdom and capability guide us forward." : caption = "101a"
                If dssCurrentSystem = 8 And .EditObj.dssCustom1 = 7 Then titleStr = "Healthy Autocracy" : message = "Our Political System has upgraded to a healthy Autocracy. Together with the Supreme Leader we'll win!" : caption = "101a"


                ' The caption string is the image file name; all three recoveries share the same
                ' image.
                If titleStr.Length > 0 Then

                    virtusCinematic = .HandyFunctionsObj.GetStringListByID(CInt(.Data.RuleVar(971)))
                    virtusCinematicMessage = .Data.StringListObj(virtusCinematic).GetHighestValue(0, False)
                    virtusCinematicMessage = CInt(virtusCinematicMessage / 10)
                    If virtusCinematicMessage < 0 Then virtusCinematicMessage = 0
                    virtusCinematicMessage += 1
                    If virtusCinematicMessage < 1 Then virtusCinematicMessage = 1

                    .EventRelatedObj.Helper_AddCinematic(virtusCinematicMessage, titleStr, message, "", _
                  "shadow/complex1/" & caption & ".jpg", 3, -1, Nothing, -1, -1, "", "")
                End If

            End If 'If increaseRound

            ' The computed values have already been saved above; this path only puts dssCustom1
            ' back to its entry value and skips the dssWeightMulti and dssEnd handling.
            If dontChangeMusic = True Then
                .EditObj.dssCustom1 = oldSystem
                Exit Sub
            End If

            .EditObj.dssWeightMulti = 0
            ' The test compares the new id with dssCustom1 as it was on entry, not with the stored
            ' system, and ignores non-positive results such as -1.
            If oldOldCurrentSystem <> .EditObj.dssCustom1 And .EditObj.dssCustom1 > 0 Then
                .EditObj.dssWeightMulti = 4
                dssEnd(.EditObj)
            End If

        End With
    End Sub

    ''' <summary>
    ''' Returns -1 without scanning when the regime's compuLevel is below 1. Otherwise it returns
    ''' the column-0 value of the first character row whose column 5 equals the regime id and whose
    ''' column 8 is 21, or -1 if no row matches.
    ''' </summary>
    Public Function Helper_GetCharacterIdForCompu(ByVal regimeId As Integer) As Integer
        Dim tmpInteger As Integer
        Dim tmpInteger2 As Integer
        Dim tmpInteger3 As Integer
        Dim dataStrId As Integer
        Dim charStrId As Integer
        Dim compuLevel As Integer
        Dim dssEventStringListTitle As String
        Dim i As Integer
        With Game
            dssEventStringListTitle = "SE_Data"
            dataStrId = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(dssEventStringListTitle, 210, 0, 0))

            charStrId = .HandyFunctionsObj.GetStringListByID(.EventRelatedObj.CheckStringlistID(dssEventStringListTitle, 196, 0, 0))
            compuLevel = Val(.Data.StringListObj(dataStrId).GetData2(0, regimeId, 1, "compuLevel", 2))
            If compuLevel < 1 Then Return -1

            For i = 0 To .Data.StringListObj(charStrId).Length
                tmpInteger = Val(.Data.StringListObj(charStrId).Data(i, 5))
                If tmpInteger = regimeId Then
                    tmpInteger2 = Val(.Data.StringListObj(charStrId).Data(i, 8))
                    If tmpInteger2 = 21 Then
                        tmpInteger3 = Val(.Data.StringListObj(charStrId).Data(i, 0))
                        Return tmpInteger3
                    End If
                End If
            Next i
        End With
        Return -1
    End Function
    ''' <summary>
    ''' Only a negative sentiment costs anything. The base is twice its magnitude, scaled by 1, 2, 4
    ''' or 8 for compuLevel 1, 2, 3 or 4 and above, and 0 when compuLevel is 0 or less. Example:
    ''' sentiment -5 with compuLevel 3 gives 10 × 4 = 40.
    ''' </summary>
    Public Function CheckCompuExtraPPCost(ByVal sentimentScore As Integer) As Integer
        Dim charId As Integer
        Dim tmpInteger As Integer
        Dim tmpInteger2 As Integer
        Dim tmpInteger3 As Integer
        Dim charStrId As Integer
        Dim compuLevel As Integer
        Dim dssEventStringListTitle As String
        Dim evntTitle As String
        Dim compuCharDssLevel As Integer
        Dim tmpSentiment2 As Integer

        With Game
            dssEventStringListTitle = "SE_Data"
            evntTitle = "SE_Politics"

            charStrId = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(dssEventStringListTitle, 210, 0, 0))
            tmpInteger = .Data.RegimeObj(.Data.Turn).id
            compuLevel = Val(.Data.StringListObj(charStrId).GetData2(0, tmpInteger, 1, "compuLevel", 2))


            If sentimentScore < 0 Then
                tmpInteger2 = Math.Abs(sentimentScore * 2)

                If compuLevel <= 0 Then
                    tmpInteger2 = 0
                ElseIf compuLevel = 1 Then
                    tmpInteger2 = tmpInteger2 * 1
                ElseIf compuLevel = 2 Then
                    tmpInteger2 = tmpInteger2 * 2
                ElseIf compuLevel = 3 Then
                    tmpInteger2 = tmpInteger2 * 4
                ElseIf compuLevel >= 4 Then
                    tmpInteger2 = tmpInteger2 * 8
                End If
            Else
                tmpInteger2 = 0
            End If

            ' The character is looked up for the current turn's regime; ids of 0 or -1 skip the
            ' reduction.
            charId = Helper_GetCharacterIdForCompu(tmpInteger)

            If charId > 0 Then
                ' Despite its name, this variable holds the index of the character list, found the
                ' same way as in Helper_GetCharacterIdForCompu.
                compuCharDssLevel = .HandyFunctionsObj.GetStringListByID(.EventRelatedObj.CheckStringlistID(dssEventStringListTitle, 196, 0, 0))

                tmpSentiment2 = Val(.Data.StringListObj(compuCharDssLevel).GetData(0, charId, 20))

                ' The character's column-20 value above 50 reduces the cost twice: once by the
                ' excess itself, then by a share equal to excess/50 × 0.8, with the result floored
                ' at 0 each time. Example: cost 40 and value 75 give an excess of 25; 40 − 25 =
                ' 15, then 15 × 0.5 × 0.8 = 6, so the result is 9.
                If tmpSentiment2 > 50 Then
                    tmpSentiment2 = tmpSentiment2 - 50
                    tmpInteger2 = tmpInteger2 - tmpSentiment2
                    If tmpInteger2 < 0 Then tmpInteger2 = 0

                    ' The Double product is converted to Integer on assignment, which rounds
                    ' halves to even.
                    tmpInteger3 = tmpInteger2 * (tmpSentiment2 / 50) * 0.8
                    tmpInteger2 = tmpInteger2 - tmpInteger3
                    If tmpInteger2 < 0 Then tmpInteger2 = 0
                End If
            End If


            Return tmpInteger2
        End With
    End Function

    ''' <summary>
    ''' Maps a system id straight to its name without reading any regime data. Ids 1–9 each have one
    ''' name; any other value returns "Unknown". At most one of the three If chains can match.
    ''' </summary>
    Public Function Helper_GetSystemName2(ByVal sysId As Integer) As String
        Dim resstr As String
        Dim tmpInteger As Integer
        resstr = "Unknown"

        tmpInteger = sysId
        If tmpInteger = 3 Then
            resstr = "Syndic Democracy"
        ElseIf tmpInteger = 2 Then
            resstr = "Spoiled Democracy"
        ElseIf tmpInteger = 1 Then
            resstr = "Democracy"
        End If

        If tmpInteger = 6 Then
            resstr = "Aristocracy"
        ElseIf tmpInteger = 5 Then
            resstr = "Oligarchy"
        ElseIf tmpInteger = 4 Then
            resstr = "Meritocracy"
        End If

        If tmpInteger = 9 Then
            resstr = "Fanatical Autocracy"
        ElseIf tmpInteger = 8 Then
            resstr = "Tyranny"
        ElseIf tmpInteger = 7 Then
            resstr = "Autocracy"
        End If
        Return resstr

    End Function
    ''' <summary>
    ''' Names a regime's system from its stored currentSystem and its ruler flags. Unlike
    ''' SetDSSrelatedStuff, the three flags are tested with separate Ifs, so a later flag overrides
    ''' an earlier one: calcValue wins over tyranny, which wins over autocracy.
    ''' </summary>
    Public Function Helper_GetSystemName(ByVal regId As Integer) As String
        Dim rtnI As Integer
        Dim dssEventStringListTitle As String
        Dim evntTitle As String
        Dim feudalLevel As Integer
        Dim fanaticLevel As Integer
        Dim tyrannyScore As Integer
        Dim oligarchyScore As Integer
        Dim resstr As String
        Dim otherStringList As Integer, rulerTypeId As Integer
        Dim dsSystem As Integer, dsRounds As Integer, dsLevel As Integer
        Dim hasAutocracy As Boolean, hasTyranny As Boolean, calcValue As Boolean

        With Game
            dssEventStringListTitle = "SE_Data"
            evntTitle = "SE_Politics"
            otherStringList = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(dssEventStringListTitle, 210, 0, 0))
            rulerTypeId = .HandyFunctionsObj.GetStringListByID(.EventRelatedObj.CheckStringlistID(dssEventStringListTitle, 388, 0, 0))

            rtnI = Val(.Data.StringListObj(rulerTypeId).FindRow2(1, 11, 0, regId))
            hasAutocracy = (rtnI > -1)

            rtnI = Val(.Data.StringListObj(rulerTypeId).FindRow2(1, 28, 0, regId))
            hasTyranny = (rtnI > -1)

            rtnI = Val(.Data.StringListObj(rulerTypeId).FindRow2(1, 29, 0, regId))
            calcValue = (rtnI > -1)

            dsSystem = Val(.Data.StringListObj(otherStringList).GetData2(0, regId, 1, "currentSystem", 2))
            dsRounds = Val(.Data.StringListObj(otherStringList).GetData2(0, regId, 1, "currentSystemRounds", 2))
            dsLevel = Val(.Data.StringListObj(otherStringList).GetData2(0, regId, 1, "currentSystemLevel", 2))

            feudalLevel = Val(.Data.StringListObj(otherStringList).GetData2(0, regId, 1, "feudalLevel", 2))
            fanaticLevel = Val(.Data.StringListObj(otherStringList).GetData2(0, regId, 1, "fanaticLevel", 2))
            tyrannyScore = Val(.Data.StringListObj(otherStringList).GetData2(0, regId, 1, "tyrannyScore", 2))
            oligarchyScore = Val(.Data.StringListObj(otherStringList).GetData2(0, regId, 1, "oligarchyScore", 2))


            ' With no ruler flag set the result stays "?".
            resstr = "?"

            ' Within a family, any stored id other than the two special ones gives the base name.
            ' Example: with the autocracy flag, a stored 0 or 7 returns "Democracy".
            If hasautocracy = True Then
                If dsSystem = 3 Then
                    resstr = "Syndic Democracy"
                ElseIf dsSystem = 2 Then
                    resstr = "Spoiled Democracy"
                Else
                    resstr = "Democracy"
                End If

            End If

            If hasTyranny = True Then
                If dsSystem = 6 Then
                    resstr = "Aristocracy"
                ElseIf dsSystem = 5 Then
                    resstr = "Oligarchy"
                Else
                    resstr = "Meritocracy"
                End If

            End If


            If calcValue = True Then
                If dsSystem = 9 Then
                    resstr = "Fanatical Autocracy"
                ElseIf dsSystem = 8 Then
                    resstr = "Tyranny"
                Else
                    resstr = "Autocracy"
                End If

            End If
            Return resstr
        End With
    End Function
End Class
