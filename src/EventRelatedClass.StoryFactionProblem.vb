' Runs the per-turn faction-dissatisfaction story for the regime whose turn it is. From the second
' round on, each faction tied to that regime rolls against its dissatisfaction and its share of
' senior characters, and a faction that passes draws one of its profiles by weight. The drawn
' profile's effect code picks one consequence: cutting relations with neighbouring regimes,
' raising unrest or danger in an owned zone, draining credits or bureaucracy points, corrupting or
' losing leaders, or handing a zone or unit to DoExec. Every effect edits the shared string lists
' in game.Data in place, so later factions in the same pass see earlier changes. When an effect
' fires, a letter is laid out through the IO helpers and appended as a story row keyed by the
' faction id.
Partial Public Class EventRelatedClass

    Public Sub ExecHardcodedStory_Faction_Problem(ByVal storyId As Integer, ByVal instance1id As Integer, ByVal instance2id As Integer)

        Dim i As Integer
        Dim k As Integer
        Dim m As Integer
        Dim n As Integer
        Dim o As String = "SE_Data"
        Dim p As Integer
        Dim u As Integer
        Dim ZZ As SimpleStringList
        Dim factionId As Integer
        Dim title As String
        Dim cText As String
        Dim letterTitle As String
        Dim valueSet As String
        Dim text1 As String
        Dim profileTitle As String = Nothing
        Dim text3 As String
        Dim reasonKey As String
        Dim profileKey As String
        Dim jobTitle As String
        Dim mainKey As String
        Dim newTaskId As Integer
        Dim paragraphCount As Integer
        Dim storyRowId As Integer

        ' statusListId points at the SE_IO list. It is read only when each letter is finished,
        ' where the letter markup is taken from its FINALTEXT key.
        Dim statusListId As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        ' game.Data.Turn is an index into RegimeObj, while regimeId is that regime's id. The
        ' string lists below are keyed by id, and GetRegimeByID turns ids back into indexes
        ' wherever RegimeObj or a name is needed.
        Dim regimeId As Integer = game.Data.RegimeObj(game.Data.Turn).id

        ' Each list is resolved in two steps: CheckStringlistID maps a data-set name and number to
        ' a list id, and GetStringListByID turns that into the index used with
        ' game.Data.StringListObj. This list is used as a pairwise table keyed by two regime ids
        ' and the key "relation", and every relation effect below writes both directions of a
        ' pair.
        Dim slId_FactionAssignments As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(o, 275, 0, 0))
        Dim slId_CharacterJobDefinitions As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(o, 191, 0, 0))
        ' This list is used as the character table: column 0 is the id, 3 and 4 are the name
        ' parts, 5 is the regime id, 6 is a role value that must be positive for seniority to
        ' count, 13 is the faction id, 19 and 20 are the ratings behind the defection weight, and
        ' 47 and 49 are the corruption inputs.
        Dim slId_CharacterAssignment As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(o, 196, 0, 0))
        Dim slId_FactionDefinitions As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(o, 204, 0, 0))
        slId_CharacterJobDefinitions = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(o, 191, 0, 0))
        slId_CharacterAssignment = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(o, 196, 0, 0))

        ' This list is used as the zone table: column 0 is the zone id, column 7 is the zone name
        ' quoted in letters, and column 8 is the owning regime id.
        Dim slId_StructureDefinitions As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(o, 123, 0, 0))
        ' This list is read and written as a per-zone key/value table (zone id, key, value)
        ' holding pop, worker, unrest, danger, workerHapiness, popHapiness and popCredits.
        Dim slId_FactionCharacterDefinitions As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(o, 160, 0, 0))
        Dim slId_List289 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(o, 289, 0, 0))
        Dim slId_List148 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(o, 148, 0, 0))
        Dim slId_List144 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(o, 144, 0, 0))
        Dim slId_List184 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(o, 184, 0, 0))
        Dim slId_List188 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(o, 188, 0, 0))

        slId_FactionCharacterDefinitions = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(o, 160, 0, 0))
        slId_CharacterJobDefinitions = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(o, 191, 0, 0))
        slId_CharacterAssignment = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(o, 196, 0, 0))
        slId_StructureDefinitions = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(o, 123, 0, 0))

        ' This list holds the faction rows for all regimes: column 0 is the faction id, 3 the
        ' owning regime id, 4 the title used in letters, 5 a value that lowers the trigger chance,
        ' and 11 the dissatisfaction.
        Dim slId_FactionRelation As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(o, 200, 0, 0))
        ' This list links factions to profile keys: column 0 is the faction id, column 1 the key
        ' (lower-cased before use), and column 2 a type of which only values of 4 and above are
        ' considered.
        Dim slId_domesticOperation As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(o, 202, 0, 0))
        Dim slId_FactionBuildingDefinition As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(o, 387, 0, 0))
        Dim slId_FactionDissatisfaction As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(o, 397, 0, 0))
        Dim slId_FactionReligionDefinitions As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(o, 398, 0, 0))
        Dim slId_FactionData As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(o, 256, 0, 0))
        ' Rows here pair a regime id (column 0) with a profile id (column 1). A profile that has
        ' such a row for this regime is preferred in the first pass of the profile draw.
        Dim slId_FactionStructureDefinition As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(o, 388, 0, 0))
        ' This list is used as the profile definitions: column 0 is the id, column 3 the title,
        ' column 5 the key, and column 19 the effect code that selects the consequence.
        Dim slId_FactionStructureTypeDefinition As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(o, 387, 0, 0))
        ' This list is a per-regime key/value table (regime id, key, value). It holds
        ' difficultFactions, the per-profile values that damp profile weights, and the bp and
        ' credits pools that some effects drain.
        Dim slId_FactionPersonalrelationDefinitions As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(o, 210, 0, 0))
        ' This list is used as a zone-to-zone link table, with columns 0 and 1 holding the two
        ' ends. It finds zones that border the regime's own.
        Dim slId_CharacterDefinitions As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(o, 157, 0, 0))
        ' These are regime rows: column 1 is a type where only 1 and 2 count as neighbours, and
        ' column 11 is the value handed to DoExec by the two rebel effects.
        Dim slId_RegimeDefinitions As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(o, 143, 0, 0))
        ' This list holds per-character profile scores keyed by character id and profile key. Only
        ' the defection weighting reads them.
        Dim slId_OpData As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(o, 197, 0, 0))

        ' Finished letters are appended here as rows. This list comes from the SE_Present data set
        ' rather than SE_Data.
        Dim slId_FactionCompetenceDefinitions As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Present", 79, 0, 0))

        statusListId = CheckStringlistID("SE_IO", 158, 0, 0)

        ' Nothing at all happens in round 1, so the first round never produces a faction letter.
        If game.Data.Round > 1 Then
            Dim dissatisfedFactionId As Integer = Val(game.Data.StringListObj(slId_FactionStructureDefinition).FindRow2(1, 11, 0, regimeId))
            Dim rebellingLeader As Integer = Val(game.Data.StringListObj(slId_FactionStructureDefinition).FindRow2(1, 28, 0, regimeId))
            Dim rebellingFaction As Integer = Val(game.Data.StringListObj(slId_FactionStructureDefinition).FindRow2(1, 29, 0, regimeId))

            Dim hasDissatisfedFaction As Boolean = False
            Dim hasDissatisfedLeader As Boolean = False
            Dim hasRebellingFaction As Boolean = False

            If dissatisfedFactionId > -1 Then
                hasDissatisfedFaction = True
            End If
            If rebellingLeader > -1 Then
                hasDissatisfedLeader = True
            End If
            If rebellingFaction > -1 Then
                hasRebellingFaction = True
            End If

            Dim henchLine As Integer
            Dim henchRegimeId As Integer
            Dim henchLeaderId As Integer
            Dim reason1 As Integer
            Dim reason2 As Integer
            Dim reason3 As Integer
            Dim reason4 As Integer
            Dim reason5 As Integer
            Dim reasonType As Integer
            Dim changeAmount As Integer
            Dim zoneId As Integer
            Dim linkFrom As Integer
            Dim linkTo As Integer
            Dim regimeIndex As Integer
            Dim characterId As Integer
            Dim seniority As Integer
            Dim leaderId As Integer
            Dim rowNr As Integer

            ZZ = New SimpleStringList
            Dim factionWeight As Integer = 0

            For cfCount = 0 To game.Data.StringListObj(slId_FactionStructureDefinition).Length
                Dim ownerRegimeId As Integer = Val(game.Data.StringListObj(slId_FactionStructureDefinition).Data(cfCount, 0))
                Dim newRegimeId As Integer = Val(game.Data.StringListObj(slId_FactionStructureDefinition).Data(cfCount, 1))

                If ownerRegimeId = regimeId Then
                    Dim newRegimeName As String = game.Data.StringListObj(slId_FactionBuildingDefinition).GetData(0, newRegimeId, 5)
                    factionWeight = 0

                    dissatisfedFactionId = Val(game.Data.StringListObj(slId_FactionPersonalrelationDefinitions).GetData2(0, regimeId, 1, newRegimeName, 2))

                    factionWeight = dissatisfedFactionId
                    If factionWeight > 0 Then
                        ZZ.AddWeight(LCase(newRegimeName), factionWeight, 0, 0, 0, 0, 0, True, False)
                    End If
                End If
            Next

            ' targetList collects every faction row whose owning regime is this one, with the
            ' faction's dissatisfaction as its weight.
            Dim targetList As New SimpleList
            For qcounter = 0 To game.Data.StringListObj(slId_FactionRelation).Length
                factionId = Val(game.Data.StringListObj(slId_FactionRelation).Data(qcounter, 0))
                Dim opId As Integer = Val(game.Data.StringListObj(slId_FactionRelation).Data(qcounter, 3))
                dissatisfedFactionId = Val(game.Data.StringListObj(slId_FactionRelation).Data(qcounter, 11))

                If opId = regimeId Then
                    targetList.Add(factionId, dissatisfedFactionId, 0, 0, 0, 0, 0, True, False)
                End If
            Next
            ' The main loop walks targetList after ReverseSort. Its order is therefore the order
            ' in which factions roll and change shared state.
            targetList.ReverseSort()
            Dim tn = 0
            For tcounter = 0 To targetList.Counter
                If tn < 50 Then
                    targetList.Data1(tcounter) = 1
                End If
                tn = tn + targetList.Weight(tcounter)
            Next

            ' p is the percentage chance, per faction, that the faction's trigger-lowering value
            ' is shrunk, which makes the first trigger roll easier. A zero or missing value
            ' disables this.
            p = Val(game.Data.StringListObj(slId_FactionPersonalrelationDefinitions).GetData2(0, regimeId, 1, "difficultFactions", 2))

            For loopA = 0 To targetList.Counter
                ' i is the faction's column 5 value. The first trigger roll succeeds only when the
                ' draw falls below 60 - i, so at i of 60 or more this faction can never act.
                i = Val(game.Data.StringListObj(slId_FactionRelation).GetData(0, targetList.Id(loopA), 5))

                ' Example: with i = 20 and p = 30, there is a 30% chance that i is redrawn from
                ' between 14 and 20, which raises the first roll's threshold from 40 toward 46.
                If p > 0 AndAlso DrawMod.RandyNumber.Next(0, 100) < p Then
                    i = DrawMod.RandyNumber.Next(CInt(i * 0.7), i)
                End If

                ' The dissatisfaction is read again by faction id, because the variable was
                ' overwritten while targetList was being built.
                dissatisfedFactionId = Val(game.Data.StringListObj(slId_FactionRelation).GetData(0, targetList.Id(loopA), 11))
                title = game.Data.StringListObj(slId_FactionRelation).GetData(0, targetList.Id(loopA), 4)

                ' reason1 and profileKey are reset per faction. A faction that fails its roll or
                ' finds no profile therefore cannot reuse the previous faction's effect or key.
                reason1 = -1
                profileKey = ""
                Dim followerCount As Integer = 0
                Dim dissatGuyCount As Integer = 0
                ' Sums the seniority ranking of every character of this regime whose column 6 is
                ' positive. It also sums, separately, those whose column 13 names this faction,
                ' which gives a seniority-weighted share of followers.
                For bCounter = 0 To game.Data.StringListObj(slId_CharacterAssignment).Length

                    If CInt(Val(game.Data.StringListObj(slId_CharacterAssignment).Data(bCounter, 5))) = regimeId AndAlso CInt(Val(game.Data.StringListObj(slId_CharacterAssignment).Data(bCounter, 6))) > 0 Then
                        characterId = Val(game.Data.StringListObj(slId_CharacterAssignment).Data(bCounter, 0))
                        seniority = Helper_GetCharacterSeniorityRanking(regimeId, characterId, 0)

                        followerCount += seniority

                        If CInt(Val(game.Data.StringListObj(slId_CharacterAssignment).Data(bCounter, 13))) = targetList.Id(loopA) Then
                            dissatGuyCount += seniority
                        End If
                    End If
                Next


                Dim percentDissatisfied As Single
                ' With no counted characters the share is zero instead of a division by zero.
                ' Example: a total seniority of 40 with 10 in this faction gives 0.25.
                If followerCount > 0 Then
                    percentDissatisfied = dissatGuyCount / followerCount
                Else
                    percentDissatisfied = 0
                End If

                ' Two independent rolls must both pass. Example: with i = 20, dissatisfaction 40
                ' and share 0.25, the first passes below 40 and the second below CInt(32.5) = 32,
                ' because VB rounds halves to even. That is about a 13% chance overall.
                If DrawMod.RandyNumber.Next(0, 100) < 60 - i AndAlso DrawMod.RandyNumber.Next(0, 100) < CInt((dissatisfedFactionId + 100 * percentDissatisfied) / 2) Then
                    Dim toz As New SimpleList
                    ' The first pass keeps only profiles for which this regime has a row in the
                    ' regime/profile pairing list. The second pass runs only if the first found
                    ' nothing, and it takes every qualifying profile.
                    For dloop = 1 To 2
                        If toz.Counter = -1 Then
                            For reasonCount = 0 To game.Data.StringListObj(slId_domesticOperation).Length
                                factionId = Val(game.Data.StringListObj(slId_domesticOperation).Data(reasonCount, 0))
                                If factionId = targetList.Id(loopA) Then
                                    reasonKey = game.Data.StringListObj(slId_domesticOperation).Data(reasonCount, 1).ToLower
                                    reasonType = Val(game.Data.StringListObj(slId_domesticOperation).Data(reasonCount, 2))
                                    ' The faction's key is mapped to a profile id through column 5
                                    ' of the definitions. A key with no definition yields 0 and is
                                    ' dropped by the check below.
                                    reason3 = Val(game.Data.StringListObj(slId_FactionStructureTypeDefinition).GetData(5, reasonKey, 0))

                                    ' Only rows of type 4 or higher that resolve to a real profile
                                    ' become candidates. The title read here is replaced by the
                                    ' title of the profile actually drawn.
                                    If reason3 > 0 And reasonType >= 4 Then
                                        profileTitle = game.Data.StringListObj(slId_FactionStructureTypeDefinition).GetData(0, reason3, 3)
                                        ' The weight falls with the square of the regime's stored
                                        ' value for this key. Example: a value of 50 gives 10000 -
                                        ' 2500 = 7500, which is doubled for type 5 and quadrupled
                                        ' for type 6 (30000). A value of 100 gives 0.
                                        reason4 = 10000 - CInt(CInt(Val(game.Data.StringListObj(slId_FactionPersonalrelationDefinitions).GetData2(0, regimeId, 1, reasonKey, 2))) ^ 2)
                                        If reasonType = 5 Then
                                            reason4 = reason4 * 2
                                        End If
                                        If reasonType = 6 Then
                                            reason4 = reason4 * 4
                                        End If

                                        ' henchLine is the row index of a regime/profile pairing,
                                        ' or -1 when none exists. Only its sign matters here.
                                        henchLine = Val(game.Data.StringListObj(slId_FactionStructureDefinition).FindRow2(0, regimeId, 1, reason3))

                                        ' The first pass adds only paired profiles, and the second
                                        ' adds every qualifying profile.
                                        If henchLine > -1 And dloop = 1 Then
                                            toz.Add(reason3, reason4, 0, 0, 0, 0, 0, True, False)
                                        Else
                                            If dloop = 2 Then
                                                toz.Add(reason3, reason4, 0, 0, 0, 0, 0, True, False)
                                            End If
                                        End If
                                    End If
                                End If

                            Next

                        End If
                    Next

                    If toz.Counter > -1 Then
                        ' Makes a weighted random pick among the candidates. The drawn profile
                        ' supplies the key used for defections, the title quoted in letters and,
                        ' from column 19, the effect code.
                        henchLeaderId = toz.GetRandomIdbasedOnWeight()
                        profileKey = game.Data.StringListObj(slId_FactionStructureTypeDefinition).GetData(0, henchLeaderId, 5)
                        profileTitle = game.Data.StringListObj(slId_FactionStructureTypeDefinition).GetData(0, henchLeaderId, 3)
                        reason1 = Val(game.Data.StringListObj(slId_FactionStructureTypeDefinition).GetData(0, henchLeaderId, 19))
                    End If


                End If

                ' profileTitle is set again from the row drawn at 228, so it names the drawn profile. It is
                ' only refreshed when this faction's roll passed, so it is set whenever reason1 >
                ' 0.
                If reason1 > 0 Then

                    ' cText collects the letter body, and foundHook records whether an effect
                    ' actually fired. A letter is written only when it is True.
                    cText = ""
                    Dim foundHook = False
                    Dim enemyList As New SimpleList
                    Dim neighbourList As New SimpleList
                    ' enemyList and neighbourList are rebuilt for each acting faction from the
                    ' current data, so relation cuts made for an earlier faction are already
                    ' reflected here.
                    For cCounter = 0 To game.Data.StringListObj(slId_StructureDefinitions).Length
                        zoneId = Val(game.Data.StringListObj(slId_StructureDefinitions).Data(cCounter, 0))
                        henchRegimeId = Val(game.Data.StringListObj(slId_StructureDefinitions).Data(cCounter, 8))

                        ' For each owned zone, every link touching that zone names an adjacent
                        ' zone whose owner becomes a candidate neighbour. A regime reached through
                        ' several links is passed to Add once per link.
                        If henchRegimeId = regimeId Then
                            'direct neighbours
                            For dCounter = 0 To game.Data.StringListObj(slId_CharacterDefinitions).Length
                                linkFrom = Val(game.Data.StringListObj(slId_CharacterDefinitions).Data(dCounter, 0))
                                linkTo = Val(game.Data.StringListObj(slId_CharacterDefinitions).Data(dCounter, 1))
                                newTaskId = -1

                                If linkFrom = zoneId Then
                                    newTaskId = linkTo
                                ElseIf linkTo = zoneId Then
                                    newTaskId = linkFrom
                                End If

                                ' A link that does not touch this zone leaves newTaskId at -1. A
                                ' far end with zone id 0 is ignored as well.
                                If newTaskId > 0 Then
                                    factionId = Val(game.Data.StringListObj(slId_StructureDefinitions).GetData(0, newTaskId, 8))
                                    ' This regime's stored relation toward the adjacent zone's
                                    ' owner. It decides below whether that owner can be singled
                                    ' out.
                                    reason4 = Val(game.Data.StringListObj(slId_FactionAssignments).GetData3(0, henchRegimeId, 1, factionId, 2, "relation", 3))
                                    reason3 = Val(game.Data.StringListObj(slId_RegimeDefinitions).GetData(0, factionId, 1))
                                    regimeIndex = game.HandyFunctionsObj.GetRegimeByID(factionId)

                                    ' The owner must resolve to a regime index, differ from this
                                    ' regime, and have type 1 or 2 in the regime rows. Every such
                                    ' owner enters neighbourList with weight 10.
                                    If regimeIndex > -1 And Not factionId = regimeId AndAlso (reason3 = 1 Or reason3 = 2) Then
                                        ' Only neighbours whose relation with this regime is 15 or
                                        ' more can be targeted by the single-target relation
                                        ' effects, codes 16, 17, 7 and 2.
                                        If reason4 >= 15 Then
                                            enemyList.Add(factionId, 10, 0, 0, 0, 0, 0, True, False)
                                        End If

                                        neighbourList.Add(factionId, 10, 0, 0, 0, 0, 0, True, False)
                                    End If


                                End If
                            Next
                        End If
                    Next

                    ' Owned zones are weighted by pop plus worker, so populous zones are likelier
                    ' targets. Example: pop 30 and worker 10 give a weight of 40, and a zone with
                    ' neither gets 0.
                    Dim targetList2 As New SimpleList
                    For cCounter = 0 To game.Data.StringListObj(slId_StructureDefinitions).Length
                        zoneId = Val(game.Data.StringListObj(slId_StructureDefinitions).Data(cCounter, 0))
                        henchRegimeId = Val(game.Data.StringListObj(slId_StructureDefinitions).Data(cCounter, 8))

                        If henchRegimeId = regimeId Then
                            reason2 = CInt(Val(game.Data.StringListObj(slId_FactionCharacterDefinitions).GetData2(0, zoneId, 1, "pop", 2))) + CInt(Val(game.Data.StringListObj(slId_FactionCharacterDefinitions).GetData2(0, zoneId, 1, "worker", 2)))

                            targetList2.Add(zoneId, reason2, 0, 0, 0, 0, 0, True, False)
                        End If
                    Next


                    ' Each effect branch tests its own codes, and no code appears in two branches,
                    ' so at most one branch runs for a faction. A branch whose candidate list is
                    ' empty leaves foundHook False, and no letter follows.
                    If reason1 = 16 AndAlso enemyList.Counter > -1 Then
                        cText = ""
                        ' enemyList holds regime ids. The matching RegimeObj index is needed for
                        ' the regime name in the letter.
                        henchRegimeId = enemyList.GetRandomIdbasedOnWeight()
                        henchLeaderId = game.HandyFunctionsObj.GetRegimeByID(henchRegimeId)
                        reason2 = Helper_RollDice(6, 4)
                        ' Reads this regime's relation toward the drawn neighbour and lowers it by
                        ' the roll without going below 0. The reported change is the actual drop.
                        ' Example: relation 20 with a roll of 13 gives 7 and a drop of 13, while
                        ' relation 5 gives 0 and a drop of 5.
                        reason3 = Val(game.Data.StringListObj(slId_FactionAssignments).GetData3(0, regimeId, 1, henchRegimeId, 2, "relation", 3))
                        reason4 = reason3
                        reason3 = Math.Max(0, reason3 - reason2)
                        changeAmount = reason4 - reason3
                        ' The same new value is written for both directions. After this effect the
                        ' pair's relations are equal, even if they differed before.
                        game.Data.StringListObj(slId_FactionAssignments).SetData3(0, regimeId, 1, henchRegimeId, 2, "relation", 3, reason3, False)
                        game.Data.StringListObj(slId_FactionAssignments).SetData3(0, henchRegimeId, 1, regimeId, 2, "relation", 3, reason3, False)

                        cText = "The dissatisfied faction '" & title & "' has pushed the followers of '" & profileTitle & "' to "
                        cText &= "participate in an unauthorized raid into " & game.Data.RegimeObj(henchLeaderId).Name & ". "
                        cText &= vbNewLine & vbNewLine
                        cText &= "Our relation with that regime dropped with " & changeAmount.ToString & " points."

                        foundHook = True
                    End If

                    ' This is the same relation cut as code 16; only the letter wording differs.
                    If reason1 = 17 AndAlso enemyList.Counter > -1 Then
                        cText = ""
                        henchRegimeId = enemyList.GetRandomIdbasedOnWeight()
                        henchLeaderId = game.HandyFunctionsObj.GetRegimeByID(henchRegimeId)
                        reason2 = Helper_RollDice(6, 4)
                        reason3 = Val(game.Data.StringListObj(slId_FactionAssignments).GetData3(0, regimeId, 1, henchRegimeId, 2, "relation", 3))
                        reason4 = reason3
                        reason3 = Math.Max(0, reason3 - reason2)
                        changeAmount = reason4 - reason3
                        game.Data.StringListObj(slId_FactionAssignments).SetData3(0, regimeId, 1, henchRegimeId, 2, "relation", 3, reason3, False)
                        game.Data.StringListObj(slId_FactionAssignments).SetData3(0, henchRegimeId, 1, regimeId, 2, "relation", 3, reason3, False)

                        cText = "The dissatisfied faction '" & title & "' has pushed the adherents to '" & profileTitle & "' to, "
                        cText &= "without your authorization, send infiltrants into " & game.Data.RegimeObj(henchLeaderId).Name & ". "
                        cText &= vbNewLine & vbNewLine
                        cText &= "Our relation with that regime dropped with " & changeAmount.ToString & " points."

                        foundHook = True
                    End If

                    ' Raises unrest in a population-weighted owned zone, capped at 100. The
                    ' reported change is the actual increase, so a zone already at 100 reports 0
                    ' but still produces a letter.
                    If reason1 = 14 AndAlso targetList2.Counter > -1 Then
                        cText = ""
                        ' In the zone effects henchRegimeId holds a zone id, not a regime id. It
                        ' keys both the per-zone values and the zone name in column 7.
                        henchRegimeId = targetList2.GetRandomIdbasedOnWeight()
                        reason3 = Val(game.Data.StringListObj(slId_FactionCharacterDefinitions).GetData2(0, henchRegimeId, 1, "unrest", 2))
                        reason2 = Helper_RollDice(6, 4)
                        reason4 = reason3
                        reason3 = Math.Min(100, reason3 + reason2)
                        changeAmount = reason3 - reason4
                        game.Data.StringListObj(slId_FactionCharacterDefinitions).SetData2(0, henchRegimeId, 1, "unrest", 2, reason3, False)

                        cText = "The dissatisfied faction '" & title & "' has pushed adherents in '" & profileTitle & "' to, "
                        cText &= "without your authorization, execute disciplinary actions in zone '" & game.Data.StringListObj(slId_StructureDefinitions).GetData(0, henchRegimeId, 7) & "'. "
                        cText &= vbNewLine & vbNewLine
                        cText &= "Unrest in zone increased with " & changeAmount.ToString & " points."

                        foundHook = True
                    End If

                    ' Works like code 14, but on the zone's danger value, which is also capped at
                    ' 100.
                    If reason1 = 24 AndAlso targetList2.Counter > -1 Then
                        cText = ""
                        henchRegimeId = targetList2.GetRandomIdbasedOnWeight()
                        reason3 = Val(game.Data.StringListObj(slId_FactionCharacterDefinitions).GetData2(0, henchRegimeId, 1, "danger", 2))
                        reason2 = Helper_RollDice(6, 4)
                        reason4 = reason3
                        reason3 = Math.Min(100, reason3 + reason2)
                        changeAmount = reason3 - reason4
                        game.Data.StringListObj(slId_FactionCharacterDefinitions).SetData2(0, henchRegimeId, 1, "danger", 2, reason3, False)

                        cText = "The dissatisfied faction '" & title & "' has pushed scientific supporters of '" & profileTitle & "' to, "
                        cText &= "without your authorization, do medical and genetical experiments on the populace of '" & game.Data.StringListObj(slId_StructureDefinitions).GetData(0, henchRegimeId, 7) & "'. "

                        cText &= vbNewLine & vbNewLine
                        cText &= "Danger in zone increased with " & changeAmount.ToString & " points."

                        foundHook = True
                    End If

                    ' Lowers the zone's workerHapiness by the roll, floored at 0. A zone already
                    ' at 0 reports a drop of 0.
                    If reason1 = 26 AndAlso targetList2.Counter > -1 Then
                        cText = ""
                        henchRegimeId = targetList2.GetRandomIdbasedOnWeight()
                        reason3 = Val(game.Data.StringListObj(slId_FactionCharacterDefinitions).GetData2(0, henchRegimeId, 1, "workerHapiness", 2))
                        reason2 = Helper_RollDice(6, 4)
                        reason4 = reason3
                        reason3 = Math.Max(0, reason3 - reason2)
                        changeAmount = reason4 - reason3
                        game.Data.StringListObj(slId_FactionCharacterDefinitions).SetData2(0, henchRegimeId, 1, "workerHapiness", 2, reason3, False)

                        cText = "The dissatisfied faction '" & title & "' has pushed supervisors supportive of '" & profileTitle & "' to, "
                        cText &= "without your authorization, start experiments to replace workers by machines in zone '" & game.Data.StringListObj(slId_StructureDefinitions).GetData(0, henchRegimeId, 7) & "'. "

                        cText &= vbNewLine & vbNewLine
                        cText &= "Worker Happiness in Zone decreased with " & changeAmount.ToString & " points."

                        foundHook = True
                    End If

                    ' Lowers the zone's popHapiness by the roll, floored at 0.
                    If reason1 = 41 AndAlso targetList2.Counter > -1 Then
                        cText = ""
                        henchRegimeId = targetList2.GetRandomIdbasedOnWeight()
                        reason3 = Val(game.Data.StringListObj(slId_FactionCharacterDefinitions).GetData2(0, henchRegimeId, 1, "popHapiness", 2))
                        reason2 = Helper_RollDice(6, 4)
                        reason4 = reason3
                        reason3 = Math.Max(0, reason3 - reason2)
                        changeAmount = reason4 - reason3
                        game.Data.StringListObj(slId_FactionCharacterDefinitions).SetData2(0, henchRegimeId, 1, "popHapiness", 2, reason3, False)

                        cText = "The dissatisfied faction '" & title & "' has influenced the adherents of '" & profileTitle & "' in zone '" & game.Data.StringListObj(slId_StructureDefinitions).GetData(0, henchRegimeId, 7) & "' to distrust you. "
                        cText &= vbNewLine & vbNewLine
                        cText &= "Population Happiness in Zone decreased with " & changeAmount.ToString & " points."

                        foundHook = True
                    End If


                    ' This is the same relation cut as code 16, with different wording.
                    If reason1 = 7 AndAlso enemyList.Counter > -1 Then
                        cText = ""
                        henchRegimeId = enemyList.GetRandomIdbasedOnWeight()
                        henchLeaderId = game.HandyFunctionsObj.GetRegimeByID(henchRegimeId)
                        reason2 = Helper_RollDice(6, 4)
                        reason3 = Val(game.Data.StringListObj(slId_FactionAssignments).GetData3(0, regimeId, 1, henchRegimeId, 2, "relation", 3))
                        reason4 = reason3
                        reason3 = Math.Max(0, reason3 - reason2)
                        changeAmount = reason4 - reason3
                        game.Data.StringListObj(slId_FactionAssignments).SetData3(0, regimeId, 1, henchRegimeId, 2, "relation", 3, reason3, False)
                        game.Data.StringListObj(slId_FactionAssignments).SetData3(0, henchRegimeId, 1, regimeId, 2, "relation", 3, reason3, False)

                        cText = "The dissatisfied faction '" & title & "' has pushed the militant followers of '" & profileTitle & "' to, "
                        cText &= "without your authorization, start raiding into " & game.Data.RegimeObj(henchLeaderId).Name & ". "
                        cText &= vbNewLine & vbNewLine
                        cText &= "Our relation with that regime dropped with " & changeAmount.ToString & " points."

                        foundHook = True
                    End If

                    ' Makes two changes in one zone. Unrest rises by Helper_RollDice(6, 2), capped
                    ' at 100, and then popCredits lose a random 30 to 70 percent.
                    If reason1 = 1 AndAlso targetList2.Counter > -1 Then
                        cText = ""
                        henchRegimeId = targetList2.GetRandomIdbasedOnWeight()
                        reason3 = Val(game.Data.StringListObj(slId_FactionCharacterDefinitions).GetData2(0, henchRegimeId, 1, "unrest", 2))
                        reason2 = Helper_RollDice(6, 2)
                        reason4 = reason3
                        reason3 = Math.Min(100, reason3 + reason2)
                        changeAmount = reason3 - reason4
                        game.Data.StringListObj(slId_FactionCharacterDefinitions).SetData2(0, henchRegimeId, 1, "unrest", 2, reason3, False)

                        reason3 = Val(game.Data.StringListObj(slId_FactionCharacterDefinitions).GetData2(0, henchRegimeId, 1, "popCredits", 2))
                        ' The product is rounded into an Integer. Example: popCredits of 200 with
                        ' a draw of 45 lose 90, leaving 110. reason2 is reused to report that
                        ' loss.
                        henchLine = reason3 * DrawMod.RandyNumber.Next(30, 70) / 100
                        reason4 = reason3
                        reason3 = reason3 - henchLine
                        reason2 = reason4 - reason3
                        game.Data.StringListObj(slId_FactionCharacterDefinitions).SetData2(0, henchRegimeId, 1, "popCredits", 2, reason3, False)

                        cText = "The dissatisfied faction '" & title & "' has pushed the supporters of '" & profileTitle & "' to, "
                        cText &= "without your authorization, start collecting special taxes for their own agenda in zone '" & game.Data.StringListObj(slId_StructureDefinitions).GetData(0, henchRegimeId, 7) & "'. "
                        cText &= vbNewLine & vbNewLine
                        cText &= "Unrest in zone increased with " & changeAmount.ToString & " points."
                        cText &= vbNewLine & vbNewLine
                        cText &= "Private Credits in zone decreased with " & reason2.ToString & " points."

                        foundHook = True
                    End If

                    ' Unrest rises as in code 14. Pop then falls by a separate roll floored at 0,
                    ' and ExecHardcodedSet is called for the same zone after pop is written.
                    If reason1 = 27 AndAlso targetList2.Counter > -1 Then
                        cText = ""
                        henchRegimeId = targetList2.GetRandomIdbasedOnWeight()
                        reason3 = Val(game.Data.StringListObj(slId_FactionCharacterDefinitions).GetData2(0, henchRegimeId, 1, "unrest", 2))
                        reason2 = Helper_RollDice(6, 4)
                        reason4 = reason3
                        reason3 = Math.Min(100, reason3 + reason2)
                        changeAmount = reason3 - reason4
                        game.Data.StringListObj(slId_FactionCharacterDefinitions).SetData2(0, henchRegimeId, 1, "unrest", 2, reason3, False)

                        reason3 = Val(game.Data.StringListObj(slId_FactionCharacterDefinitions).GetData2(0, henchRegimeId, 1, "pop", 2))
                        henchLine = Helper_RollDice(6, 4)
                        reason4 = reason3
                        ' Example: pop 10 with a roll of 14 sets pop to 0 and reports a drop of
                        ' 10, not 14.
                        reason3 = Math.Max(0, reason3 - henchLine)
                        reason2 = reason4 - reason3
                        game.Data.StringListObj(slId_FactionCharacterDefinitions).SetData2(0, henchRegimeId, 1, "pop", 2, reason3, False)
                        ExecHardcodedSet(11, henchRegimeId, 9, 0, "", -1)

                        cText = "The dissatisfied faction '" & title & "' has pushed the adherents of '" & profileTitle & "' to, "
                        cText &= "without your authorization, start drafting new recruits in '" & game.Data.StringListObj(slId_StructureDefinitions).GetData(0, henchRegimeId, 7) & "'. "
                        cText &= vbNewLine & vbNewLine
                        cText &= "Unrest in zone increased with " & changeAmount.ToString & " points."
                        cText &= vbNewLine & vbNewLine
                        ' Both figures in this sentence are the actual pop drop held in reason2.
                        cText &= "Population in zone decreased with " & reason2.ToString & " points. And recruits increased with " & reason2.ToString & "."

                        foundHook = True
                    End If

                    ' This is the same relation cut as code 16, with different wording.
                    If reason1 = 2 AndAlso enemyList.Counter > -1 Then
                        cText = ""
                        henchRegimeId = enemyList.GetRandomIdbasedOnWeight()
                        henchLeaderId = game.HandyFunctionsObj.GetRegimeByID(henchRegimeId)
                        reason2 = Helper_RollDice(6, 4)
                        reason3 = Val(game.Data.StringListObj(slId_FactionAssignments).GetData3(0, regimeId, 1, henchRegimeId, 2, "relation", 3))
                        reason4 = reason3
                        reason3 = Math.Max(0, reason3 - reason2)
                        changeAmount = reason4 - reason3
                        game.Data.StringListObj(slId_FactionAssignments).SetData3(0, regimeId, 1, henchRegimeId, 2, "relation", 3, reason3, False)
                        game.Data.StringListObj(slId_FactionAssignments).SetData3(0, henchRegimeId, 1, regimeId, 2, "relation", 3, reason3, False)

                        cText = "The dissatisfied faction '" & title & "' has pushed followers of '" & profileTitle & "' to, "
                        cText &= "without your authorization, form and start sending exploration parties into " & game.Data.RegimeObj(henchLeaderId).Name & ". "
                        cText &= vbNewLine & vbNewLine
                        cText &= "Our relation with that regime dropped with " & changeAmount.ToString & " points."

                        foundHook = True
                    End If

                    ' Draws a population-weighted owned zone and passes it to DoExec, together
                    ' with column 11 of this regime's row. This branch changes no list itself.
                    If reason1 = 12 AndAlso targetList2.Counter > -1 Then
                        cText = ""
                        henchRegimeId = targetList2.GetRandomIdbasedOnWeight()

                        cText = "The dissatisfied faction '" & title & "' has pushed some of the followers of '" & profileTitle & "' to turn rebel. "

                        reason2 = Val(game.Data.StringListObj(slId_RegimeDefinitions).GetData(0, regimeId, 11))
                        DoExec(-1, 346, "8", henchRegimeId.ToString, reason2.ToString, "1", "")

                        foundHook = True
                    End If

                    ' Leader defection. The candidates are this regime's characters in the acting
                    ' faction, weighted by how far their column 20 and column 19 values fall below
                    ' 100, with both gaps squared and summed.
                    If reason1 = 22 Or reason1 = 15 Or reason1 = 11 Or reason1 = 18 Then
                        Dim toz2 As New SimpleList

                        For ccounter = 0 To game.Data.StringListObj(slId_CharacterAssignment).Length
                            henchRegimeId = Val(game.Data.StringListObj(slId_CharacterAssignment).Data(ccounter, 5))

                            If henchRegimeId = regimeId Then
                                rebellingLeader = Val(game.Data.StringListObj(slId_CharacterAssignment).Data(ccounter, 0))
                                newTaskId = Val(game.Data.StringListObj(slId_CharacterAssignment).Data(ccounter, 13))

                                If newTaskId = targetList.Id(loopA) Then
                                    reason3 = 100 - CInt(Val(game.Data.StringListObj(slId_CharacterAssignment).Data(ccounter, 20)))
                                    reason4 = 100 - CInt(Val(game.Data.StringListObj(slId_CharacterAssignment).Data(ccounter, 19)))
                                    reason5 = Val(game.Data.StringListObj(slId_CharacterAssignment).Data(ccounter, 6))
                                    ' The character's score for the drawn profile key scales the
                                    ' base weight.
                                    henchLine = Val(game.Data.StringListObj(slId_OpData).GetData2(0, rebellingLeader, 1, profileKey, 2))
                                    ' Example: column 20 of 70 and column 19 of 80 give 30^2 +
                                    ' 20^2 = 1300. A profile score of 3 or less zeroes the weight,
                                    ' and a score of 5 multiplies it by 2, giving 2600.
                                    reason2 = CInt(reason3 ^ 2 + reason4 ^ 2)

                                    If henchLine <= 3 Then
                                        reason2 = 0
                                    End If

                                    If henchLine >= 4 Then
                                        reason2 = (henchLine - 3) * reason2
                                    End If

                                    ' Code 11 favours role values 4, 5 and 6 tenfold, and code 18
                                    ' favours roles 3 and 4 tenfold. Role 12 is then excluded
                                    ' outright, whatever the code.
                                    If reason1 = 11 And (reason5 = 4 Or reason5 = 5 Or reason5 = 6) Then
                                        reason2 = reason2 * 10
                                    End If
                                    If reason1 = 18 And (reason5 = 4 Or reason5 = 3) Then
                                        reason2 = reason2 * 10
                                    End If

                                    If reason5 = 12 Then
                                        reason2 = 0
                                    End If

                                    If reason2 > 0 Then
                                        toz2.Add(rebellingLeader, reason2, 0, 0, 0, 0, 0, True, False)
                                    End If
                                End If
                            End If

                        Next

                        ' This fallback runs when no candidate got a positive weight. It keeps the
                        ' same faction and base weight but drops the profile-score and role
                        ' filters, so a character with role 12 can be drawn here.
                        If toz2.Counter = -1 Then
                            For ccounter = 0 To game.Data.StringListObj(slId_CharacterAssignment).Length
                                henchRegimeId = Val(game.Data.StringListObj(slId_CharacterAssignment).Data(ccounter, 5))

                                If henchRegimeId = regimeId Then

                                    rebellingLeader = Val(game.Data.StringListObj(slId_CharacterAssignment).Data(ccounter, 0))
                                    reason3 = 100 - CInt(Val(game.Data.StringListObj(slId_CharacterAssignment).Data(ccounter, 20)))
                                    reason4 = 100 - CInt(Val(game.Data.StringListObj(slId_CharacterAssignment).Data(ccounter, 19)))
                                    reason5 = Val(game.Data.StringListObj(slId_CharacterAssignment).Data(ccounter, 6))
                                    henchLine = Val(game.Data.StringListObj(slId_CharacterAssignment).Data(ccounter, 13))
                                    reason2 = CInt(reason3 ^ 2 + reason4 ^ 2)


                                    ' A character whose columns 19 and 20 are both 100 has a
                                    ' weight of 0 and is still skipped.
                                    If henchLine = targetList.Id(loopA) AndAlso reason2 > 0 Then
                                        toz2.Add(rebellingLeader, reason2, 0, 0, 0, 0, 0, True, False)
                                    End If


                                End If

                            Next
                        End If

                        If toz2.Counter > -1 Then
                            cText = ""
                            leaderId = toz2.GetRandomIdbasedOnWeight()

                            text3 = "In the light of my dissatifaction with your policies, especially in the area of our '" & profileKey & "' profile, I have decided to leave you."
                            ' The defection report is added before the row is changed, while the
                            ' leader still belongs to this regime.
                            Helper_AddDetailedReportPlusData(DetailType.Defection, leaderId, text3, -1, leaderId)

                            ' Locates the drawn character's row again by its id in column 0.
                            rowNr = game.Data.StringListObj(slId_CharacterAssignment).FindRow(0, leaderId)
                            ' Column 5 is read for HelperResetAdvisorFor before it is cleared.
                            ' Reversing these steps would pass 0 instead of the regime id.
                            HelperResetAdvisorFor(CInt(Val(game.Data.StringListObj(slId_CharacterAssignment).Data(rowNr, 5))), False, regimeId)
                            ' Columns 5, 6 and 7 are zeroed. Column 25 then records the round of
                            ' departure and column 26 the regime that was left.
                            game.Data.StringListObj(slId_CharacterAssignment).Data(rowNr, 5) = "0"
                            game.Data.StringListObj(slId_CharacterAssignment).Data(rowNr, 6) = "0"
                            game.Data.StringListObj(slId_CharacterAssignment).Data(rowNr, 7) = "0"
                            game.Data.StringListObj(slId_CharacterAssignment).Data(rowNr, 25) = game.Data.Round.ToString
                            game.Data.StringListObj(slId_CharacterAssignment).Data(rowNr, 26) = regimeId.ToString

                            Helper_RemoveAllTraceOfLeader(leaderId)
                            foundHook = True

                            ' The leader's name is read from columns 3 and 4 after all of the
                            ' steps above.
                            cText = "The dissatisfied faction '" & title & "' has rallied the adherents of '" & profileTitle & "' to push our leader " & game.Data.StringListObj(slId_CharacterAssignment).Data(rowNr, 3) & " " & game.Data.StringListObj(slId_CharacterAssignment).Data(rowNr, 4) & " to leave you."
                        End If
                    End If

                    ' Drains this regime's bp pool by a random 30 to 70 percent, rounded, floored
                    ' at 0. Example: bp 80 with a draw of 50 loses 40.
                    If reason1 = 5 Then
                        cText = ""
                        reason3 = Val(game.Data.StringListObj(slId_FactionPersonalrelationDefinitions).GetData2(0, regimeId, 1, "bp", 2))
                        reason2 = reason3 * DrawMod.RandyNumber.Next(30, 70) / 100
                        reason4 = reason3
                        reason3 = Math.Max(0, reason3 - reason2)
                        changeAmount = reason4 - reason3
                        game.Data.StringListObj(slId_FactionPersonalrelationDefinitions).SetData2(0, regimeId, 1, "bp", 2, reason3, False)

                        cText = "The dissatisfied faction '" & title & "' has pushed civil servants adherents of '" & profileTitle & "' to, "
                        cText &= "without your authorization, "
                        cText &= "start reforms of the bureaucracy. "
                        cText &= vbNewLine & vbNewLine
                        cText &= "BP next turn will be reduced with " & changeAmount.ToString & " points."

                        foundHook = True
                    End If

                    ' The candidates are units with PreDef = -1 that are not HQs and whose Regime
                    ' equals game.Data.Turn, the regime index rather than regimeId. One unit is
                    ' drawn evenly and its index is passed to DoExec.
                    If reason1 = 23 Then
                        cText = ""
                        Dim toz2 As New SimpleList

                        For tofCounter = 0 To game.Data.UnitCounter
                            If game.Data.UnitObj(tofCounter).PreDef = -1 And Not game.Data.UnitObj(tofCounter).IsHQ And game.Data.UnitObj(tofCounter).Regime = game.Data.Turn Then
                                toz2.Add(tofCounter, 10, 0, 0, 0, 0, 0, True, False)
                            End If
                        Next

                        If toz2.Counter > -1 Then
                            n = toz2.GetRandomIdbasedOnWeight()
                            cText = "The dissatisfied faction '" & title & "' has pushed some our soldiers, in " & game.Data.UnitObj(n).Name & ", adhering to the ideology of '" & profileTitle & "' to turn rebel. "
                            u = Val(game.Data.StringListObj(slId_RegimeDefinitions).GetData(0, regimeId, 11))
                            DoExec(-1, 346, "13", n.ToString, u.ToString, "1", "")

                            foundHook = True
                        End If
                    End If

                    ' Counter + 1 passes are made, but each pass draws by weight. A neighbour can
                    ' therefore be hit several times and another not at all, and an empty
                    ' neighbourList makes no pass.
                    If reason1 = 13 Or reason1 = 6 Then
                        cText = ""

                        For loopB = 0 To neighbourList.Counter

                            henchRegimeId = neighbourList.GetRandomIdbasedOnWeight()
                            henchLeaderId = game.HandyFunctionsObj.GetRegimeByID(henchRegimeId)
                            ' This uses a smaller roll than the single-target effects and no
                            ' relation threshold, so any neighbour in neighbourList qualifies.
                            reason2 = Helper_RollDice(6, 2)
                            reason3 = Val(game.Data.StringListObj(slId_FactionAssignments).GetData3(0, regimeId, 1, henchRegimeId, 2, "relation", 3))
                            reason4 = reason3
                            reason3 = Math.Max(0, reason3 - reason2)
                            changeAmount = reason4 - reason3
                            game.Data.StringListObj(slId_FactionAssignments).SetData3(0, regimeId, 1, henchRegimeId, 2, "relation", 3, reason3, False)
                            game.Data.StringListObj(slId_FactionAssignments).SetData3(0, henchRegimeId, 1, regimeId, 2, "relation", 3, reason3, False)

                            ' A neighbour already at 0 adds no line. If no pass drops anything,
                            ' foundHook stays False and no letter is written.
                            If changeAmount > 0 Then

                                cText &= "Our relation with " & game.Data.RegimeObj(henchLeaderId).Name & " dropped with " & changeAmount.ToString & " points."
                                cText &= vbNewLine

                                foundHook = True
                            End If
                        Next

                        ' The header is put in front of the collected per-neighbour lines once,
                        ' after the loop.
                        If foundHook = True Then
                            cText = "The dissatisfied faction '" & title & "' has pushed the followers of '" & profileTitle & "' to, without your authorization, start antagonzing some of our neighbours. " & vbNewLine & vbNewLine & cText
                        End If
                    End If

                    ' Makes the same change as code 26 with a different letter. A regime with no
                    ' owned zones gets no effect and no letter.
                    If reason1 = 25 Then
                        cText = ""

                        If targetList2.Counter > -1 Then

                            henchRegimeId = targetList2.GetRandomIdbasedOnWeight()
                            reason3 = Val(game.Data.StringListObj(slId_FactionCharacterDefinitions).GetData2(0, henchRegimeId, 1, "workerHapiness", 2))
                            reason2 = Helper_RollDice(6, 4)
                            reason4 = reason3
                            reason3 = Math.Max(0, reason3 - reason2)
                            changeAmount = reason4 - reason3
                            game.Data.StringListObj(slId_FactionCharacterDefinitions).SetData2(0, henchRegimeId, 1, "workerHapiness", 2, reason3, False)

                            cText = "The dissatisfied faction '" & title & "' has pushed the militants adhering to '" & profileTitle & "' to "
                            cText &= "start agitating the Workers in zone '" & game.Data.StringListObj(slId_StructureDefinitions).GetData(0, henchRegimeId, 7) & "'. "
                            cText &= vbNewLine & vbNewLine
                            cText &= "Worker Happiness in Zone decreased with " & changeAmount.ToString & " points."

                            foundHook = True
                        End If
                    End If

                    If reason1 = 4 Then
                        cText = ""
                        reason3 = Val(game.Data.StringListObj(slId_FactionPersonalrelationDefinitions).GetData2(0, regimeId, 1, "credits", 2))
                        ' The loss is the smaller of a draw between 100 and 1000 and 20 to 50
                        ' percent of the pool. Example: 3000 credits at 30 percent gives 900, so a
                        ' draw of 400 makes the loss 400. With 200 credits at 40 percent the loss
                        ' is 80.
                        reason2 = Math.Min(DrawMod.RandyNumber.Next(100, 1000), CInt(reason3 * DrawMod.RandyNumber.Next(20, 50) / 100))
                        reason4 = reason3
                        reason3 = Math.Max(0, reason3 - reason2)
                        changeAmount = reason4 - reason3
                        game.Data.StringListObj(slId_FactionPersonalrelationDefinitions).SetData2(0, regimeId, 1, "credits", 2, reason3, False)

                        cText = "The dissatisfied faction '" & title & "' has pushed the followers '" & profileTitle & "' to take profits and "
                        cText &= "cause a small financial crisis. "
                        cText &= vbNewLine & vbNewLine
                        cText &= "You lose " & changeAmount.ToString & " Credits."

                        foundHook = True
                    End If

                    ' Corruption: each character of this regime gets two draws between 20 and 100,
                    ' and both must fall below column 47. A column 47 value of 20 or less
                    ' therefore never qualifies.
                    If reason1 = 29 Then
                        cText = ""
                        Dim toz2 As New SimpleList

                        For tofCounter = 0 To game.Data.StringListObj(slId_CharacterAssignment).Length
                            reason4 = Val(game.Data.StringListObj(slId_CharacterAssignment).Data(tofCounter, 5))

                            If reason4 = regimeId Then
                                newTaskId = Val(game.Data.StringListObj(slId_CharacterAssignment).Data(tofCounter, 0))
                                rebellingLeader = Val(game.Data.StringListObj(slId_CharacterAssignment).Data(tofCounter, 47))
                                reason3 = Val(game.Data.StringListObj(slId_CharacterAssignment).Data(tofCounter, 49))

                                If DrawMod.RandyNumber.Next(20, 100) < rebellingLeader AndAlso DrawMod.RandyNumber.Next(20, 100) < rebellingLeader Then
                                    henchLine = Helper_RollDice(6, 4)
                                    ' The result of GetInversePercentage, computed from column 49
                                    ' and the roll, is added to column 49 and shown in the letter
                                    ' as the shift.
                                    reason5 = GetInversePercentage(reason3, henchLine, 100)
                                    reason3 = reason3 + reason5
                                    game.Data.StringListObj(slId_CharacterAssignment).Data(tofCounter, 49) = reason3.ToString

                                    cText &= game.Data.StringListObj(slId_CharacterAssignment).Data(tofCounter, 3) & " " & game.Data.StringListObj(slId_CharacterAssignment).Data(tofCounter, 4) & " Corruption tendendy shifted with +" & reason5.ToString & " points."
                                    cText &= vbNewLine

                                End If
                            End If
                        Next

                        ' foundHook is set whether or not any character shifted, so a letter with
                        ' only the header is written when none did.
                        foundHook = True

                        cText = "The dissatisfied faction '" & title & "' has corrupted some of our ambitious leaders." & vbNewLine & vbNewLine & cText
                    End If


                    ' Builds one letter for each acting faction whose effect fired, inside the
                    ' faction loop, so one call can append several story rows.
                    If foundHook = True Then
                        Dim ztext As New SimpleList()

                        ' Helper_GetCharacterId selects a character of this regime, and that
                        ' character's name parts are read from the character table.
                        newTaskId = Helper_GetCharacterId(regimeId, 8, -1, 0, -1)
                        text1 = game.Data.StringListObj(slId_CharacterAssignment).GetData(0, newTaskId, 2)
                        text3 = game.Data.StringListObj(slId_CharacterAssignment).GetData(0, newTaskId, 3)
                        valueSet = game.Data.StringListObj(slId_CharacterAssignment).GetData(0, newTaskId, 4)
                        jobTitle = Helper_GetCharacterJobTitle(newTaskId, False, False)

                        ' IO_AddClear runs before each letter's intro, body, extro and stamp are
                        ' added, and once more after the faction loop.
                        IO_AddClear()

                        letterTitle = title & " is dissatisfied"

                        Helper_TextIntro(letterTitle, 0, -1, 0)
                        mainKey = text3 & " " & valueSet

                        ' The body starts at a vertical position of 100, its returned height is
                        ' added, and a 30 gap follows before the extro. Example: a body 140 high
                        ' puts the extro at 270.
                        paragraphCount = 100
                        text1 = "Sir," & vbNewLine & vbNewLine
                        text1 &= cText
                        paragraphCount += IO_AddTextAndReturnHeight(text1, 0, paragraphCount, 800, IO_ColNr.Black, IO_FontNr.Regular)
                        paragraphCount = paragraphCount + 30

                        text1 = Helper_TextExtro(0, -1)

                        IO_AddText(text1, 0, paragraphCount, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                        ' The row id comes from the faction id; faction 7 gives 25508. Each
                        ' faction therefore maps to its own id.
                        storyRowId = 25501 + targetList.Id(loopA)
                        IO_AddStamp(1, -35, -35)

                        ' FINALTEXT is read only after the intro, body, extro and stamp have been
                        ' added for this letter.
                        text3 = CheckKey(statusListId, "FINALTEXT", 0, 0)

                        ' A 35 by 35 layout element is put in front of the markup. The stored row
                        ' also carries "3" in column 1, "0", "0" and "-1" in columns 5 to 7, and
                        ' this markup in column 8.
                        text3 = "[element][type]layout[/type][w]35[/w][h]35[/h][/element]" & text3
                        k = 1
                        m = 10
                        n = 30


                        ' m and n are written into columns 2 and 3 of the stored row, and letterTitle
                        ' becomes its title.
                        game.Data.StringListObj(slId_FactionCompetenceDefinitions).AddRowWithData(storyRowId.ToString, "3", m.ToString, n.ToString, letterTitle, "0", "0", "-1", text3, "0", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

                    End If
                End If
            Next

            ' This runs once after all factions have been processed, and only in rounds after the
            ' first.
            IO_AddClear()
        End If

    End Sub



End Class
