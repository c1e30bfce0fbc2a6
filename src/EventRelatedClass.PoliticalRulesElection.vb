Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Runs one election for the regime at index useRegNr. With preview set, votes are
    ''' computed, but shares, poll rows from the result, skill and leader logs, the report, the
    ''' AI leader change, the snapshot and voteLast are not written. previewForPoll implies
    ''' preview and adds poll rows only when none exist yet for this turn and round.
    ''' </summary>
    Sub ExecPoliticalRules_Election(ByVal useRegNr As Integer, Optional ByVal preview As Boolean = False, Optional ByVal previewForPoll As Boolean = False)
        ' Each orig* value below resolves a library name and number through CheckStringlistID and
        ' GetStringListByID to an index into game.Data.StringListObj. All lookups happen once,
        ' before any reading, and every later read and write goes through these indexes. Adding a
        ' new data source means resolving it here in the same way and then using the index like
        ' the others.
        Dim iDB As String = "SE_Data"
        Dim iDBRandom As String = "SE_Random"
        ' Because previewForPoll forces preview, a poll run also hands False as Not preview to
        ' every skill roll and skips every write guarded by preview. The poll rows near the end
        ' are guarded by previewForPoll itself, so they are the only rows a poll run adds to
        ' origRound. Callers that want a silent dry run pass preview alone.
        If previewForPoll = True Then preview = True

        ' origRound is the list that receives the Political Polls rows, after a real election and
        ' in a poll preview. Each row holds the label, the turn, the faction name, the round and
        ' the percent. The index is resolved again just before the poll lookup, with the same
        ' library and number as here.
        Dim origRound As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(iDB, 292, 0, 0))
        Dim origTurn As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(iDB, 143, 0, 0))
        ' origRel is only searched with FindRow2 for rows of this regime. The three row numbers
        ' found decide which vote kinds are present and whether the sub runs at all. Nothing else
        ' reads this list.
        Dim origRel As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(iDB, 388, 0, 0))
        Dim origHistUnit As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(iDB, 184, 0, 0))
        Dim origHistChar As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(iDB, 123, 0, 0))
        Dim origChar As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(iDB, 160, 0, 0))
        Dim origVoteBlock As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(iDB, 169, 0, 0))
        Dim origFaction As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(iDB, 168, 0, 0))
        Dim origReg As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(iDB, 211, 0, 0))
        ' origCurrentRulers holds per-regime key and value rows: column 0 is the regime id, column
        ' 1 a key such as votePop, virtus or currentSystem, and column 2 the value. GetData2(0,
        ' regid, 1, key, 2) reads one value. The snapshot at the end copies columns 1 and 2 of
        ' this regime's rows, and voteLast is written back here.
        Dim origCurrentRulers As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(iDB, 210, 0, 0))
        ' origTempInstallations keeps the copy of this regime's origCurrentRulers rows made by the
        ' last real election. When the lookup gives -1, both the swing-bonus comparison and the
        ' snapshot write are skipped, because each tests origTempInstallations > -1 first.
        Dim origTempInstallations As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(iDB, 501, 0, 0))

        ' regid is the regime's id, used as the key in the data lists. useRegNr is the index
        ' into RegimeObj and is the value units store in Regime.
        Dim regid As Integer = game.Data.RegimeObj(useRegNr).id

        ' origCharDiplo is the character table. The leader block scans it for this regime's
        ' characters, and after a real AI election it is rewritten to swap the leader role. It is
        ' resolved with the literal SE_Data, the same library name that iDB holds.
        Dim origCharDiplo As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 196, 0, 0))
        ' origVoteBlockDiplo is the faction table the whole election turns on. The columns read
        ' here are 0 for faction id, 3 for regime id, 4 for name, 6 for the value passed as
        ' dynasty and as new leader, 11 for last share, 12 for the value paired with cult_AI, 13
        ' for event value, 15 for populism and 16 for the fief flag. Only rows whose column 3
        ' equals regid take part.
        Dim origVoteBlockDiplo As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(CheckStringlistID(iDB, 200, 0, 0))
        ' origFactions rows tie a place (column 0) to a profile row (column 1), a historical
        ' commander id (column 9) and a religion chance (column 11). The profile list below then
        ' gives that profile row its name in column 28, its numbers in column 2 and its hidden
        ' flag in column 5. Together they make up each place's assets.
        Dim origFactions As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(CheckStringlistID(iDB, 148, 0, 0))
        Dim origFactionProfiles As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(CheckStringlistID(iDB, 144, 0, 0))
        Dim origFactionOverTurn As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(CheckStringlistID(iDB, 201, 0, 0))
        ' origFactionOverAll is keyed by faction id and holds named values. Only meritocracy and
        ' autocracy are read from it, for the one-faction bonus in the population and worker
        ' blocks.
        Dim origFactionOverAll As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(CheckStringlistID(iDB, 202, 0, 0))
        ' origTraitsDiplo rows carry an id in column 0, a profile name in column 1 and a value in
        ' column 2. The same rows serve three uses: governor traits and commander traits, both
        ' matched on the character id, and the creed swap, matched on sect_creed.
        Dim origTraitsDiplo As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(CheckStringlistID(iDB, 197, 0, 0))

        Dim origData As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Random", 86, 0, 0))

        ' origPresent receives one row holding the human player's election report. It is written
        ' only when the regime is not AI and the run is not a preview.
        Dim origPresent As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Present", 79, 0, 0))

        ' origCpGData is keyed by character id. Only voteBlockTill is read from it, to bar a
        ' leader from voting up to a given round.
        Dim origCpGData As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(iDB, 340, 0, 0))

        ' origHistCom is searched on column 2 with a faction's historical commander id, and gives
        ' religion from column 1 and sect creed from column 0. origHistLeg maps a religion id in
        ' column 0 to its event value in column 11. Both feed only the creed swap, which runs with
        ' politics enabled.
        Dim origHistCom As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(iDB, 376, 0, 0))
        Dim origHistLeg As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(iDB, 377, 0, 0))

        ' This id is left unresolved, unlike the others; it is only passed to CheckKey.
        Dim origIO As Integer = CheckStringlistID("SE_IO", 158, 0, 0)

        Dim cult_AI As Integer = 0
        Dim cult_round As Integer = 0
        Dim cult_level As Integer = 0
        Dim politicsEnabled As Boolean = False
        Dim cult_blocked As Boolean = False
        Dim cult_Profile As Integer
        ' With politics off, the cult settings stay 0, so the AI boosts, mood pushes and
        ' religion swaps do not apply.
        If Helper_PolticsEnabled() = True Then
            politicsEnabled = True
            cult_Profile = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Politics", 574, 0, 0))
            ' cult_AI is the regime's currentSystem. It chooses which faction's column 12 value
            ' gets the AI event boost. cult_level enters those boosts squared, so level 3 adds
            ' nine times the per-level amount and level 0 adds nothing beyond the flat part.
            cult_AI = CInt(Val(game.Data.StringListObj(origCurrentRulers).GetData2(0, regid, 1, "currentSystem", 2)))
            cult_round = CInt(Val(game.Data.StringListObj(origCurrentRulers).GetData2(0, regid, 1, "currentSystemRounds", 2)))
            cult_level = CInt(Val(game.Data.StringListObj(origCurrentRulers).GetData2(0, regid, 1, "currentSystemLevel", 2)))
            ' Law 108 sets cult_blocked. This later clears the governors' and commanders'
            ' character ids, so they neither roll nor sway votes.
            If game.EventRelatedObj.Helper_HasLaw(108, regid) = True Then
                cult_blocked = True
            End If
        End If

        ' votePop, voteWorker and voteSoldiers open their blocks only at exactly 1, while the
        ' cabinet-only test treats any value above 0 as voting. voteLeader only decides cabinet
        ' mode, since the leader block runs for every regime. With voteSystem 1 the final tally
        ' gives each block equal weight.
        Dim voteSystem As Integer = CInt(Val(game.Data.StringListObj(origCurrentRulers).GetData2(0, regid, 1, "voteSystem", 2)))
        Dim votePop As Integer = CInt(Val(game.Data.StringListObj(origCurrentRulers).GetData2(0, regid, 1, "votePop", 2)))
        Dim voteWorker As Integer = CInt(Val(game.Data.StringListObj(origCurrentRulers).GetData2(0, regid, 1, "voteWorker", 2)))
        Dim voteSoldiers As Integer = CInt(Val(game.Data.StringListObj(origCurrentRulers).GetData2(0, regid, 1, "voteSoldier", 2)))
        Dim voteLeader As Integer = CInt(Val(game.Data.StringListObj(origCurrentRulers).GetData2(0, regid, 1, "voteLeader", 2)))
        ' voteLast is read here, but it is only written, as the current round, at the very end of
        ' a real election.
        Dim voteLast As Integer = CInt(Val(game.Data.StringListObj(origCurrentRulers).GetData2(0, regid, 1, "voteLast", 2)))
        Dim votePeriod As Integer = CInt(Val(game.Data.StringListObj(origCurrentRulers).GetData2(0, regid, 1, "votePeriod", 2)))

        Dim roundsToUse As Integer = CInt(Val(game.Data.StringListObj(origData).GetData(0, 10, 2)))

        ' tempSSSlist1 becomes the mood of the nation. It holds the nine profile names, each with
        ' the regime's current rating stored under the same key in origCurrentRulers. After the
        ' step table it holds -3 to +3 per profile. It feeds the population, worker and soldier
        ' preferences only when politics are enabled.
        Dim tempSSSlist1 As SimpleStringList = New SimpleStringList
        Dim tempS1 As String
        tempS1 = "democracy"
        tempSSSlist1.Add(tempS1, CInt(Val(game.Data.StringListObj(origCurrentRulers).GetData2(0, regid, 1, tempS1, 2))), 0, 0, 0, 0, 0, True, False)
        tempS1 = "meritocracy"
        tempSSSlist1.Add(tempS1, CInt(Val(game.Data.StringListObj(origCurrentRulers).GetData2(0, regid, 1, tempS1, 2))), 0, 0, 0, 0, 0, True, False)
        tempS1 = "autocracy"
        tempSSSlist1.Add(tempS1, CInt(Val(game.Data.StringListObj(origCurrentRulers).GetData2(0, regid, 1, tempS1, 2))), 0, 0, 0, 0, 0, True, False)
        tempS1 = "enforcement"
        tempSSSlist1.Add(tempS1, CInt(Val(game.Data.StringListObj(origCurrentRulers).GetData2(0, regid, 1, tempS1, 2))), 0, 0, 0, 0, 0, True, False)
        tempS1 = "government"
        tempSSSlist1.Add(tempS1, CInt(Val(game.Data.StringListObj(origCurrentRulers).GetData2(0, regid, 1, tempS1, 2))), 0, 0, 0, 0, 0, True, False)
        tempS1 = "commerce"
        tempSSSlist1.Add(tempS1, CInt(Val(game.Data.StringListObj(origCurrentRulers).GetData2(0, regid, 1, tempS1, 2))), 0, 0, 0, 0, 0, True, False)
        tempS1 = "heart"
        tempSSSlist1.Add(tempS1, CInt(Val(game.Data.StringListObj(origCurrentRulers).GetData2(0, regid, 1, tempS1, 2))), 0, 0, 0, 0, 0, True, False)
        tempS1 = "fist"
        tempSSSlist1.Add(tempS1, CInt(Val(game.Data.StringListObj(origCurrentRulers).GetData2(0, regid, 1, tempS1, 2))), 0, 0, 0, 0, 0, True, False)
        tempS1 = "mind"
        tempSSSlist1.Add(tempS1, CInt(Val(game.Data.StringListObj(origCurrentRulers).GetData2(0, regid, 1, tempS1, 2))), 0, 0, 0, 0, 0, True, False)

        ' Each rating is overwritten with a mood step from -3 to +3. Above 68 gives +3, 56–68
        ' gives +2, 40–55 gives +1, 33–39 gives 0, 25–32 gives -1, 18–24 gives -2, and 17 or
        ' less gives -3. Both the population and soldier blocks use these steps.
        For q = 0 To tempSSSlist1.Counter
            Dim tempWeight As Integer = tempSSSlist1.Weight(q)
            Dim tempWeight2 As Integer = 0

            If tempWeight > 68 Then
                tempWeight2 = 3
            ElseIf tempWeight > 55 Then
                tempWeight2 = 2
            ElseIf tempWeight > 39 Then
                tempWeight2 = 1
            ElseIf tempWeight > 32 Then
                tempWeight2 = 0
            ElseIf tempWeight > 24 Then
                tempWeight2 = -1
            ElseIf tempWeight > 17 Then
                tempWeight2 = -2
            Else
                tempWeight2 = -3
            End If
            ' Ratings 60, 35 and 10 become +2, 0 and -3. A step of 0 is skipped later by the
            ' Weight <> 0 tests, so it adds no report line. Negative steps are still added there,
            ' so they lower that profile's summed push.
            tempSSSlist1.Weight(q) = tempWeight2
        Next

        Dim cultActive As Integer = CInt(Val(game.Data.StringListObj(origCurrentRulers).GetData2(0, regid, 1, "cult_active", 2)))
        Dim currentLandslideFactionId As Integer = CInt(Val(game.Data.StringListObj(origCurrentRulers).GetData2(0, regid, 1, "landslideFactionId", 2)))

        ' Each FindRow2 returns the matching row number in origRel, or -1. After the early exit,
        ' only conductListVote is used again, to allow the feudal pool in the leader block. The
        ' other two flags matter only for deciding whether the election runs.
        Dim leaderVoting As Integer = CInt(Val(game.Data.StringListObj(origRel).FindRow2(1, 11, 0, regid)))
        Dim votingBlocks As Integer = CInt(Val(game.Data.StringListObj(origRel).FindRow2(1, 28, 0, regid)))
        Dim miscRoles As Integer = CInt(Val(game.Data.StringListObj(origRel).FindRow2(1, 29, 0, regid)))
        Dim conductVote As Boolean = False
        Dim conductListVote As Boolean = False
        Dim conductTypeVote As Boolean = False

        If leaderVoting > -1 Then conductVote = True
        If votingBlocks > -1 Then conductListVote = True
        If miscRoles > -1 Then conductTypeVote = True

        ' FindRow2 yields -1 when the regime has no such relation row. If none of the three
        ' rows exists, the sub exits before anything is written, including voteLast.
        If conductVote = False And conductListVote = False And conductTypeVote = False Then Exit Sub

        ' votingBlocksList and totalSupport use indexes 1 to 4, one per block, and index 0 stays
        ' unused. totalInfluence is reused as a scratch total by every block and by the final
        ' tally, so it is reset before each use. VotingText gathers the whole report, including
        ' <<label;title;details>> segments that carry the per-place and per-faction breakdowns.
        Dim votingBlocksList(4) As SimpleList
        Dim totalSupport(4) As Integer
        Dim totalInfluence As Integer = 0
        Dim VotingText As String = ""

        ' majorityPercentAreHappy gets one entry per faction of this regime. Id is the faction,
        ' Weight its last share, Data1 the majority flag, and Data2 to Data5 the swing bonus for
        ' population, workers, soldiers and leaders. Later code reads these fields with
        ' FindData(id, n). The list stays empty in round 1 or without the snapshot list.
        Dim majorityPercentAreHappy As SimpleList = New SimpleList
        Dim p2 As Integer = game.Data.Round - votePeriod
        If p2 < 1 Then p2 = 1

        ' This needs the snapshot list and a round after the first. In round 1 the majority
        ' list stays empty, so no faction gets a swing bonus or counts as majority.
        If game.Data.Round > 1 And origTempInstallations > -1 Then
            ' Column 11 holds the share that the previous real election stored. So the split into
            ' majority and minority always looks back exactly one real election, not at any poll.
            For q = 0 To game.Data.StringListObj(origVoteBlockDiplo).Length
                Dim factionId As Integer = CInt(Val(game.Data.StringListObj(origVoteBlockDiplo).Data(q, 0)))
                Dim factionRegId As Integer = CInt(Val(game.Data.StringListObj(origVoteBlockDiplo).Data(q, 3)))
                Dim factionShare As Integer = CInt(Val(game.Data.StringListObj(origVoteBlockDiplo).Data(q, 11)))
                If factionRegId = regid Then
                    majorityPercentAreHappy.Add(factionId, factionShare, 0, 0, 0, 0, 0, True, False)
                End If
            Next
            ' Factions are sorted by last share, highest first. A faction counts as majority
            ' while the shares above it sum to less than 50. Shares 40, 30, 20 and 10 mark 40
            ' and 30, so the faction that crosses 50 is included.
            majorityPercentAreHappy.ReverseSort()
            Dim c2 As Integer = 0
            For q = 0 To majorityPercentAreHappy.Counter
                ' c2 is tested before the faction's own share is added, so the top faction is
                ' always majority whenever any faction exists. Shares 60 and 40 mark only the 60.
                ' Shares 49, 30 and 21 mark 49 and 30, since the sum above 30 is still 49.
                If c2 < 50 Then majorityPercentAreHappy.Data1(q) = 1
                c2 += majorityPercentAreHappy.Weight(q)
            Next

            ' These four values come from the snapshot written by the last real election. The four
            ' below are the current values under the same keys in origCurrentRulers. Their
            ' differences are the swing since that election.
            Dim lastElectionPopSup As Integer = CInt(Val(game.Data.StringListObj(origTempInstallations).GetData2(0, regid, 1, "popSup", 2)))
            Dim lastElectionWorkerSup As Integer = CInt(Val(game.Data.StringListObj(origTempInstallations).GetData2(0, regid, 1, "workerSup", 2)))
            Dim lastElectionSoldiersMor As Integer = CInt(Val(game.Data.StringListObj(origTempInstallations).GetData2(0, regid, 1, "soldiersMorale", 2)))
            Dim lastElectionLeaderEspritDeCorps As Integer = CInt(Val(game.Data.StringListObj(origTempInstallations).GetData2(0, regid, 1, "espritDeCorps", 2)))

            Dim currentPopSup As Integer = CInt(Val(game.Data.StringListObj(origCurrentRulers).GetData2(0, regid, 1, "popSup", 2)))
            Dim currentWorkerSup As Integer = CInt(Val(game.Data.StringListObj(origCurrentRulers).GetData2(0, regid, 1, "workerSup", 2)))
            Dim currentSoldiersMor As Integer = CInt(Val(game.Data.StringListObj(origCurrentRulers).GetData2(0, regid, 1, "soldiersMorale", 2)))
            Dim currentLeaderEspritDeCorps As Integer = CInt(Val(game.Data.StringListObj(origCurrentRulers).GetData2(0, regid, 1, "espritDeCorps", 2)))

            Dim bonus(4) As Integer

            ' Each difference is in the rating's own points. popSup at 55 now against 52 at the
            ' last election gives bonus(1) = 3, which becomes 45 points for every majority faction
            ' below.
            bonus(1) = currentPopSup - lastElectionPopSup
            bonus(2) = currentWorkerSup - lastElectionWorkerSup
            bonus(3) = currentSoldiersMor - lastElectionSoldiersMor
            bonus(4) = currentLeaderEspritDeCorps - lastElectionLeaderEspritDeCorps
            ' Data2 to Data5 hold the swing bonus for population, workers, soldiers and
            ' leaders. A rise goes to every majority faction and a fall to every minority
            ' faction, each point worth 15. popSup up 3 gives the majority +45; down 2 gives
            ' the minority +30. The sign decides, so only one side gets a given category.
            For q = 1 To 4
                ' The bonus is stored with =, so each category writes only its own Data field and
                ' categories never pile into one field. It is stored even when that block does not
                ' vote. The vote flags only decide whether the report line appears, although the
                ' stored bonus still reaches the leader score through index 5 and the extra
                ' compatibility terms.
                If bonus(q) > 0 Then
                    bonus(q) = bonus(q) * 15
                    For w = 0 To majorityPercentAreHappy.Counter
                        If majorityPercentAreHappy.Data1(w) = 1 And q = 1 Then majorityPercentAreHappy.Data2(w) = bonus(q)
                        If majorityPercentAreHappy.Data1(w) = 1 And q = 2 Then majorityPercentAreHappy.Data3(w) = bonus(q)
                        If majorityPercentAreHappy.Data1(w) = 1 And q = 3 Then majorityPercentAreHappy.Data4(w) = bonus(q)
                        If majorityPercentAreHappy.Data1(w) = 1 And q = 4 Then majorityPercentAreHappy.Data5(w) = bonus(q)
                    Next
                    If q = 1 And bonus(q) > 0 And votePop > 0 Then
                        VotingText = VotingText & "Majority gets Support Bonus due to Population Support increase since last election: +" & bonus(q).ToString & " pts." & vbNewLine
                    End If
                    If q = 2 And bonus(q) > 0 And voteWorker > 0 Then
                        VotingText = VotingText & "Majority gets Support Bonus due to Worker Support increase since last election: +" & bonus(q).ToString & " pts." & vbNewLine
                    End If
                    If q = 3 And bonus(q) > 0 And voteSoldiers > 0 Then
                        VotingText = VotingText & "Majority gets Support Bonus due to Soldier Morale increase since last election: +" & bonus(q).ToString & " pts." & vbNewLine
                    End If
                    ' The leader swing text ignores voteLeader, because block 4 always runs.
                    If q = 4 And bonus(q) > 0 Then
                        VotingText = VotingText & "Majority gets Support Bonus due to Leader Esprit de Corps increase since last election: +" & bonus(q).ToString & " pts." & vbNewLine
                    End If
                ElseIf bonus(q) < 0 Then
                    ' Multiplying before Math.Abs keeps the stored bonus positive. A fall of 2
                    ' gives Abs(-30) = 30, which goes to every faction whose Data1 is 0. That is
                    ' why the following report tests on bonus(q) > 0 pass for falls too.
                    bonus(q) = Math.Abs(bonus(q) * 15)
                    For w = 0 To majorityPercentAreHappy.Counter
                        If majorityPercentAreHappy.Data1(w) = 0 And q = 1 Then majorityPercentAreHappy.Data2(w) = bonus(q)
                        If majorityPercentAreHappy.Data1(w) = 0 And q = 2 Then majorityPercentAreHappy.Data3(w) = bonus(q)
                        If majorityPercentAreHappy.Data1(w) = 0 And q = 3 Then majorityPercentAreHappy.Data4(w) = bonus(q)
                        If majorityPercentAreHappy.Data1(w) = 0 And q = 4 Then majorityPercentAreHappy.Data5(w) = bonus(q)
                    Next
                    If q = 1 And bonus(q) > 0 And votePop > 0 Then
                        VotingText = VotingText & "Minority gets Support Bonus due to Population Support decrease since last election: +" & bonus(q).ToString & " pts." & vbNewLine
                    End If
                    If q = 2 And bonus(q) > 0 And voteWorker > 0 Then
                        VotingText = VotingText & "Minority gets Support Bonus due to Worker Support decrease since last election: +" & bonus(q).ToString & " pts." & vbNewLine
                    End If
                    If q = 3 And bonus(q) > 0 And voteSoldiers > 0 Then
                        VotingText = VotingText & "Minority gets Support Bonus due to Soldier Morale decrease since last election: +" & bonus(q).ToString & " pts." & vbNewLine
                    End If
                    If q = 4 And bonus(q) > 0 Then
                        VotingText = VotingText & "Minority gets Support Bonus due to Leader Esprit de Corps decrease since last election: +" & bonus(q).ToString & " pts." & vbNewLine
                    End If
                End If
            Next
        End If

        ' SumAllEventsBonus totals the negative event values of this regime's factions.
        ' MaxEventsBonus counts the factions at 0 or above.
        Dim SumAllEventsBonus As Integer = 0
        Dim MaxEventsBonus As Integer = 0

        For q = 0 To game.Data.StringListObj(origVoteBlockDiplo).Length
            Dim factionId As Integer = CInt(Val(game.Data.StringListObj(origVoteBlockDiplo).Data(q, 0)))
            Dim factionRegId As Integer = CInt(Val(game.Data.StringListObj(origVoteBlockDiplo).Data(q, 3)))
            If factionRegId = regid Then
                Dim eventsValue As Integer = CInt(Val(game.Data.StringListObj(origVoteBlockDiplo).Data(q, 13)))
                If eventsValue < 0 Then
                    ' Each negative value adds its size to the pool. A faction at exactly 0 counts
                    ' toward MaxEventsBonus, so it shares the pool along with the positive ones.
                    SumAllEventsBonus += Math.Abs(eventsValue)
                Else
                    MaxEventsBonus += 1
                End If
            End If
        Next

        ' Negative event values are cleared and their total is shared evenly among the other
        ' factions, then written back to column 13. Values -100, 50 and 0 become 0, 100 and
        ' 50. From here on no faction of this regime has a negative event value.
        If SumAllEventsBonus > 0 Then
            For q = 0 To game.Data.StringListObj(origVoteBlockDiplo).Length
                Dim factionId As Integer = CInt(Val(game.Data.StringListObj(origVoteBlockDiplo).Data(q, 0)))
                Dim factionRegId As Integer = CInt(Val(game.Data.StringListObj(origVoteBlockDiplo).Data(q, 3)))
                If factionRegId = regid Then
                    Dim eventsValue As Integer = CInt(Val(game.Data.StringListObj(origVoteBlockDiplo).Data(q, 13)))
                    If eventsValue < 0 Then
                        game.Data.StringListObj(origVoteBlockDiplo).Data(q, 13) = "0"
                    ElseIf MaxEventsBonus > 0 Then
                        ' The share is rounded by CInt with halves to even, so the amount handed
                        ' out can differ from what was removed: 100 shared among 3 gives 33 each,
                        ' 99 in all. These writes to column 13 are not guarded by preview, so any
                        ' run of this sub, a preview included, performs the redistribution.
                        eventsValue += CInt(SumAllEventsBonus / MaxEventsBonus)
                        game.Data.StringListObj(origVoteBlockDiplo).Data(q, 13) = eventsValue.ToString
                    End If
                End If
            Next
        End If

        'add eventsBonus
        Dim eventsBonus As SimpleList = New SimpleList
        For q = 0 To game.Data.StringListObj(origVoteBlockDiplo).Length
            Dim factionId As Integer = CInt(Val(game.Data.StringListObj(origVoteBlockDiplo).Data(q, 0)))
            Dim factionRegId As Integer = CInt(Val(game.Data.StringListObj(origVoteBlockDiplo).Data(q, 3)))
            If factionRegId = regid Then
                Dim eventsValue As Integer = CInt(Val(game.Data.StringListObj(origVoteBlockDiplo).Data(q, 13)))
                ' Only a positive value gets the diminishing steps and a report line. A faction at
                ' 0 still gets an eventsBonus entry below, made of 0 plus any swing bonus and any
                ' AI boost.
                If eventsValue > 0 Then
                    ' These are diminishing returns applied in sequence, each step working on
                    ' the already reduced value, followed by a hard cap of 950. A raw 700
                    ' becomes 550. A raw 1000 becomes 700 and then 640.
                    If eventsValue > 400 Then eventsValue = 400 + CInt((eventsValue - 400) * 0.5)
                    If eventsValue > 600 Then eventsValue = 600 + CInt((eventsValue - 600) * 0.4)
                    If eventsValue > 800 Then eventsValue = 800 + CInt((eventsValue - 800) * 0.3)
                    If eventsValue > 900 Then eventsValue = 900 + CInt((eventsValue - 900) * 0.2)
                    If eventsValue > 950 Then eventsValue = 950
                    ' The report names the faction from column 4 and shows the value after the
                    ' steps and the cap.
                    Dim eventsBonusName As String = game.Data.StringListObj(origVoteBlockDiplo).Data(q, 4)
                    ' The report shows the value after the cap but before the AI boosts below.
                    VotingText = VotingText & eventsBonusName & " gets +" & eventsValue.ToString & " Support Bonus due to Events/Stratagems/Foreigning meddling." & vbNewLine
                End If

                ' AI regimes boost the faction whose column 12 pairs with cult_AI, and the
                ' boost grows with the square of cult_level. These additions come after the
                ' 950 cap, so they can exceed it, and they also apply to a faction whose event
                ' value was 0. With cult_AI 3, tfac1 32, level 2 and value 100: 150 + 2000 + 4
                ' × 500 = 4150.
                If game.Data.RegimeObj(useRegNr).AI = True Then
                    If politicsEnabled = True Then
                        Dim tfac1 As Integer = CInt(Val(game.Data.StringListObj(origVoteBlockDiplo).Data(q, 12)))
                        ' Each faction has one column 12 value and the regime one cult_AI, and no
                        ' pair below appears twice, so at most one boost applies to a faction.
                        ' With cult_AI 1, a faction at 31 with value 200 and level 1 gets
                        ' CInt(230) + 150 + 15 = 395.
                        If cult_AI = 1 And tfac1 = 31 Then
                            eventsValue = CInt(eventsValue * 1.15)
                            eventsValue += 150
                            eventsValue += cult_level * cult_level * 15
                        End If
                        If cult_AI = 2 And tfac1 = 33 Then
                            eventsValue = CInt(eventsValue * 1.5)
                            eventsValue += 500
                            eventsValue += cult_level * cult_level * 50
                        End If
                        If cult_AI = 2 And tfac1 = 32 Then
                            eventsValue = CInt(eventsValue * 1.25)
                            eventsValue += 250
                            eventsValue += cult_level * cult_level * 75
                        End If
                        If cult_AI = 3 And tfac1 = 32 Then
                            eventsValue = CInt(eventsValue * 1.5)
                            eventsValue += 2000
                            eventsValue += cult_level * cult_level * 500
                        End If
                        If cult_AI = 4 And tfac1 = 51 Then
                            eventsValue = CInt(eventsValue * 1.33)
                            eventsValue += 300
                            eventsValue += cult_level * cult_level * 30
                        End If
                        If cult_AI = 5 And tfac1 = 52 Then
                            eventsValue = CInt(eventsValue * 1.5)
                            eventsValue += 500
                            eventsValue += cult_level * cult_level * 50
                        End If
                        If cult_AI = 5 And tfac1 = 53 Then
                            eventsValue = CInt(eventsValue * 1.25)
                            eventsValue += 250
                            eventsValue += cult_level * cult_level * 75
                        End If
                        If cult_AI = 6 And tfac1 = 53 Then
                            eventsValue = CInt(eventsValue * 1.5)
                            eventsValue += 2000
                            eventsValue += cult_level * cult_level * 50
                        End If
                        If cult_AI = 7 And tfac1 = 23 Then
                            eventsValue = CInt(eventsValue * 1.25)
                            eventsValue += 250
                            eventsValue += cult_level * cult_level * 25
                        End If
                        If cult_AI = 8 And tfac1 = 21 Then
                            eventsValue = CInt(eventsValue * 1.5)
                            eventsValue += 500
                            eventsValue += cult_level * cult_level * 50
                        End If
                        If cult_AI = 8 And tfac1 = 22 Then
                            eventsValue = CInt(eventsValue * 1.25)
                            eventsValue += 250
                            eventsValue += cult_level * cult_level * 75
                        End If
                        If cult_AI = 9 And tfac1 = 22 Then
                            eventsValue = CInt(eventsValue * 1.5)
                            eventsValue += 2000
                            eventsValue += cult_level * cult_level * 500
                        End If
                    End If
                End If

                ' Weight and Data1 hold the event value. Data2 to Data5 add the swing bonus
                ' for population, workers, soldiers and leaders. These are read later through
                ' FindData with index 2, 3, 4 and 5.
                Dim majorityNr As Integer = majorityPercentAreHappy.FindNr(factionId, -1, -1, -1, -1, -1)
                If majorityNr > -1 Then
                    eventsBonus.AddWeight(factionId, eventsValue, eventsValue, eventsValue + majorityPercentAreHappy.Data2(majorityNr), eventsValue + majorityPercentAreHappy.Data3(majorityNr), eventsValue + majorityPercentAreHappy.Data4(majorityNr), eventsValue + majorityPercentAreHappy.Data5(majorityNr), True, False, False)
                Else
                    eventsBonus.AddWeight(factionId, eventsValue, eventsValue, eventsValue, eventsValue, eventsValue, eventsValue, True, False, False)
                End If
            End If
        Next

        ' Blocks 1 to 4 are population, workers, soldiers and leaders. Each fills
        ' votingBlocksList(x) with faction id and votes.
        For x = 1 To 4
            ' Only one of the three branches below can match a given x: population and workers for
            ' 1 and 2, soldiers for 3, leaders for 4. Each block list is therefore filled by
            ' exactly one kind of voter, and a block whose flag is off stays empty.
            votingBlocksList(x) = New SimpleList
            totalSupport(x) = 0

            'add the population profiles
            If (x = 1 And votePop = 1) Or (x = 2 And voteWorker = 1) Then
                ' This block is reached only when votePop or voteWorker is exactly 1. Other
                ' non-zero values leave the block empty.
                totalInfluence = 0
                For z = 0 To game.Data.StringListObj(origHistChar).Length
                    ' preferenceText collects this place's explanation: assets, sects, mood,
                    ' governor marks, influence and resulting levels. It becomes the details of
                    ' the place's link in the report.
                    Dim preferenceText As String = ""
                    ' The array is indexed by faction id, sized to the highest id in column 0
                    ' plus 100. It is recreated for each population row, so match details stay
                    ' per place.
                    Dim debug(game.Data.StringListObj(origVoteBlockDiplo).GetHighestValue(0, False) + 100) As String
                    ' Column 0 of origHistChar is the place id and serves as the key into
                    ' origChar. Column 8 is the place's regime id, and column 7 is its display
                    ' name, used in the report line.
                    Dim popId As Integer = CInt(Val(game.Data.StringListObj(origHistChar).Data(z, 0)))
                    Dim popRegId As Integer = CInt(Val(game.Data.StringListObj(origHistChar).Data(z, 8)))
                    If popRegId = regid Then

                        ' For x = 1 these are the place's population and population happiness. For
                        ' x = 2 they are its workers and worker happiness. Both are read from
                        ' origChar by place id.
                        Dim popGrowthMod As Integer
                        Dim popSize As Integer

                        If x = 1 Then
                            popGrowthMod = CInt(Val(game.Data.StringListObj(origChar).GetData2(0, popId, 1, "popHapiness", 2)))
                            popSize = CInt(Val(game.Data.StringListObj(origChar).GetData2(0, popId, 1, "pop", 2)))
                        ElseIf x = 2 Then
                            popGrowthMod = CInt(Val(game.Data.StringListObj(origChar).GetData2(0, popId, 1, "workerHapiness", 2)))
                            popSize = CInt(Val(game.Data.StringListObj(origChar).GetData2(0, popId, 1, "worker", 2)))
                        End If

                        Dim PersonalityVoterBlock As SimpleStringList = New SimpleStringList

                        ' -1 means no governor character for this place. An id of 0 still loads
                        ' traits, but the skill rolls below require an id above 0, so its share
                        ' tempInt1 stays 0.
                        Dim votingPatternCharacterId As Integer = Helper_GetCharacterId(regid, 10, popId, -1, -1)
                        If cult_blocked = True Then votingPatternCharacterId = -1
                        If votingPatternCharacterId > -1 Then
                            For q = 0 To game.Data.StringListObj(origTraitsDiplo).Length
                                Dim charId As Integer = CInt(Val(game.Data.StringListObj(origTraitsDiplo).Data(q, 0)))
                                ' A character may have several trait rows. Each matching row is
                                ' added under its own profile name, so one governor can push or
                                ' damp several profiles.
                                If charId = votingPatternCharacterId Then
                                    Dim traitProfile As String = game.Data.StringListObj(origTraitsDiplo).Data(q, 1)
                                    Dim value As Integer = CInt(Val(game.Data.StringListObj(origTraitsDiplo).Data(q, 2)))
                                    ' A trait value v maps to v - 4 when it is 3 or less and
                                    ' to v - 3 above that. So 3 gives -1, 4 gives +1, and no
                                    ' trait maps to 0.
                                    If value <= 3 Then
                                        PersonalityVoterBlock.AddWeight(traitProfile, -4 + value, 0, 0, 0, 0, 0, True, False)
                                    ElseIf value > 3 Then
                                        PersonalityVoterBlock.AddWeight(traitProfile, value - 3, 0, 0, 0, 0, 0, True, False)
                                    End If
                                End If
                            Next
                        End If

                        Dim temp1 As SimpleStringList = New SimpleStringList()
                        For q = 0 To game.Data.StringListObj(origFactions).Length
                            Dim rowPopId As Integer = CInt(Val(game.Data.StringListObj(origFactions).Data(q, 0)))
                            Dim profileRow As Integer = CInt(Val(game.Data.StringListObj(origFactions).Data(q, 1)))
                            Dim historicalComId As Integer = CInt(Val(game.Data.StringListObj(origFactions).Data(q, 9)))
                            Dim religionChance As Integer = CInt(Val(game.Data.StringListObj(origFactions).Data(q, 11)))

                            If rowPopId = popId Then
                                ' Each value is read from the origFactionProfiles row keyed by
                                ' profileRow. The creed swap below can replace both profileId and
                                ' numbers before the asset is stored.
                                Dim profileId As String = game.Data.StringListObj(origFactionProfiles).GetData(0, profileRow, 28)
                                Dim numbers As Integer = CInt(Val(game.Data.StringListObj(origFactionProfiles).GetData(0, profileRow, 2))) 'numbers
                                Dim hidden As Integer = CInt(Val(game.Data.StringListObj(origFactionProfiles).GetData(0, profileRow, 5))) 'hidden
                                ' numbers is floored at 1, so every qualifying asset counts at
                                ' least once. A creed swap below can overwrite numbers with a
                                ' creed row's value, and that value is not floored again.
                                If numbers < 1 Then numbers = 1
                                ' The population votes with visible profiles (hidden below 1)
                                ' and workers with hidden ones (hidden exactly 1). Profile
                                ' names of one character or fewer are skipped.
                                If profileId.Length > 1 And ((x = 1 And hidden < 1) Or (x = 2 And hidden = 1)) Then
                                    If politicsEnabled = True Then
                                        ' religion and sect_creed come from the origHistCom row
                                        ' whose column 2 holds this faction's historical commander
                                        ' id. Both must be above 0 before the religion chance is
                                        ' rolled.
                                        Dim religion As Integer = CInt(Val(game.Data.StringListObj(origHistCom).GetData(2, historicalComId, 1)))
                                        Dim sect_creed As Integer = CInt(Val(game.Data.StringListObj(origHistCom).GetData(2, historicalComId, 0)))
                                        If religion > 0 And sect_creed > 0 Then
                                            Dim religionEvent As Integer = CInt(Val(game.Data.StringListObj(origHistLeg).GetData(0, religion, 11)))
                                            ' Random.Next(0, 100) draws 0–99. A chance of 100
                                            ' always passes, and a chance of 0 still passes when
                                            ' the draw is 0.
                                            If religionEvent = 6 And religionChance >= DrawMod.RandyNumber.Next(0, 100) Then
                                                Dim religionSSS1 As SimpleStringList = New SimpleStringList
                                                ' Every matching creed row overwrites profileId and
                                                ' numbers, but only rows with a value above 3 become
                                                ' candidates. Each candidate rolls between 10 and
                                                ' its value × 10, and the highest roll wins. With no
                                                ' candidate, the last creed row's profile and value
                                                ' remain.
                                                For i4 = 0 To game.Data.StringListObj(origTraitsDiplo).Length
                                                    Dim creedId As Integer = CInt(Val(game.Data.StringListObj(origTraitsDiplo).Data(i4, 0)))
                                                    If creedId = sect_creed Then
                                                        profileId = game.Data.StringListObj(origTraitsDiplo).Data(i4, 1)
                                                        numbers = CInt(Val(game.Data.StringListObj(origTraitsDiplo).Data(i4, 2)))
                                                        If numbers > 3 Then
                                                            ' A creed value of 5 draws 10 to 49, and one of 9
                                                            ' draws 10 to 89. Stronger creeds therefore tend to
                                                            ' win the swap, but they are not certain to.
                                                            religionSSS1.AddWeight(profileId, DrawMod.RandyNumber.Next(10, numbers * 10), 0, 0, 0, 0, 0, True, False)
                                                        End If
                                                    End If
                                                Next
                                                ' The highest roll comes first after sorting, and
                                                ' Id(0) takes its profile. numbers still holds the
                                                ' last matching creed row's value, not the winner's,
                                                ' and that value becomes the asset weight.
                                                If religionSSS1.Counter > -1 Then
                                                    religionSSS1.ReverseSortHighSpeed(False)
                                                    profileId = religionSSS1.Id(0)
                                                End If
                                            End If
                                        End If
                                    End If
                                    ' The asset enters temp1 under the possibly swapped profile,
                                    ' with numbers as its weight.
                                    temp1.AddWeight(profileId, numbers, 0, 0, 0, 0, 0, True, False)
                                End If
                            End If
                        Next

                        ' If the strongest asset is below 5, all are lifted so it reaches 5.
                        ' Otherwise each weight w becomes w × w / top, is divided by its
                        ' position + 0.5 after the first, and is capped at 8. Weights 10 and 6
                        ' become 8 and 3. tempVar is not updated in between, so exactly one
                        ' branch runs. temp1 is unsorted, so the position follows insertion
                        ' order.
                        Dim tempVar As Integer = 0
                        ' tempVar ends as the strongest asset weight. With no assets it stays 0
                        ' and both following loops have no entries to touch.
                        For q = 0 To temp1.Counter
                            If temp1.Weight(q) > tempVar Then tempVar = temp1.Weight(q)
                        Next
                        If tempVar < 5 Then
                            For q = 0 To temp1.Counter
                                ' Weights 3 and 1 with top 3 are each lifted by 2, to 5 and 3. The
                                ' reshaping branch is then skipped, because tempVar itself is not
                                ' changed.
                                temp1.Weight(q) += 5 - tempVar
                            Next
                        End If
                        If tempVar > 4 Then
                            For q = 0 To temp1.Counter
                                temp1.Weight(q) = CInt(temp1.Weight(q) * (temp1.Weight(q) / tempVar))
                                If q > 0 Then temp1.Weight(q) = CInt(temp1.Weight(q) / (q + 0.5))
                                If temp1.Weight(q) > 8 Then temp1.Weight(q) = 8
                            Next
                        End If
                        Dim temp2 As SimpleStringList = New SimpleStringList
                        ' Sects count only when the regime's cult_active is above 0. Each of the
                        ' six sects present at this place pushes two profiles. Democracy,
                        ' autocracy and meritocracy are each pushed by two different sects.
                        If cultActive > 0 Then
                            For q = 1 To 6
                                Dim cultFollowers As Integer = CInt(Val(game.Data.StringListObj(origChar).GetData2(0, popId, 1, "cult" & q.ToString & "_follower", 2)))
                                If cultFollowers > 0 Then
                                    ' A sect gets one weight point per started 50 followers.
                                    ' 400 people at 30% give 120 followers and weight 3.
                                    Dim followers As Integer = CInt(Math.Ceiling(popSize * cultFollowers / 100.0))
                                    Dim sectWeight As Integer = CInt(Math.Ceiling(followers / 50.0))
                                    If q = 1 Then
                                        temp2.AddWeight("fist", sectWeight, 0, 0, 0, 0, 0, True, False)
                                        temp2.AddWeight("autocracy", sectWeight, 0, 0, 0, 0, 0, True, False)
                                    End If
                                    If q = 2 Then
                                        temp2.AddWeight("heart", sectWeight, 0, 0, 0, 0, 0, True, False)
                                        temp2.AddWeight("democracy", sectWeight, 0, 0, 0, 0, 0, True, False)
                                    End If
                                    If q = 3 Then
                                        temp2.AddWeight("democracy", sectWeight, 0, 0, 0, 0, 0, True, False)
                                        temp2.AddWeight("government", sectWeight, 0, 0, 0, 0, 0, True, False)
                                    End If
                                    If q = 4 Then
                                        temp2.AddWeight("autocracy", sectWeight, 0, 0, 0, 0, 0, True, False)
                                        temp2.AddWeight("enforcement", sectWeight, 0, 0, 0, 0, 0, True, False)
                                    End If
                                    If q = 5 Then
                                        temp2.AddWeight("mind", sectWeight, 0, 0, 0, 0, 0, True, False)
                                        temp2.AddWeight("meritocracy", sectWeight, 0, 0, 0, 0, 0, True, False)
                                    End If
                                    If q = 6 Then
                                        temp2.AddWeight("meritocracy", sectWeight, 0, 0, 0, 0, 0, True, False)
                                        temp2.AddWeight("commerce", sectWeight, 0, 0, 0, 0, 0, True, False)
                                    End If
                                End If
                            Next
                        End If

                        Dim election As SimpleStringList = New SimpleStringList
                        Dim tempInt1 As Integer
                        If x = 1 Then
                            ' The governor's share is half of population × happiness / 100 for
                            ' the population, and the full product for workers. Population 200
                            ' at happiness 60 gives 60 and 120. It is then scaled by the skill
                            ' roll percent, so with no character the roll stays 0 and so does
                            ' the share.
                            tempInt1 = CInt(0.5 * popSize * popGrowthMod / 100.0)
                        End If
                        If x = 2 Then
                            tempInt1 = CInt(1 * popSize * popGrowthMod / 100.0)
                        End If

                        Dim influencePower As Integer = 0
                        If votingPatternCharacterId > 0 And x = 1 Then
                            ' The roll is used as a percent. 120 turns a governor share of 60 into
                            ' 72, and 0, the value kept with no character, removes the share.
                            ' Skill 6 serves the population and 14 the workers, both with 50 as
                            ' the fourth argument. In previews, Not preview hands False to the
                            ' roll.
                            influencePower = CheckHardcoded_SkillRoll(votingPatternCharacterId, 6, True, 50, Not preview, False, False, False, False, False)
                        End If
                        If votingPatternCharacterId > 0 And x = 2 Then
                            influencePower = CheckHardcoded_SkillRoll(votingPatternCharacterId, 14, True, 50, Not preview, False, False, False, False, False)
                        End If
                        If votingPatternCharacterId > 0 And preview = False Then
                            ' SkillLog records the roll against the place id, with influencePower
                            ' - 100 as its change argument, so a roll of 120 passes 20. It runs
                            ' only for real elections.
                            If x = 1 Then SkillLog(votingPatternCharacterId, 6, influencePower, "Sway Population Vote", influencePower - 100, 2, popId, 0, "%")
                            If x = 2 Then SkillLog(votingPatternCharacterId, 14, influencePower, "Sway Worker Vote", influencePower - 100, 2, popId, 0, "%")
                        End If

                        tempInt1 = CInt(tempInt1 * influencePower / 100.0)
                        ' The cap at popSize keeps tempInt2, the voters free of the governor,
                        ' from going negative.
                        If tempInt1 > popSize Then tempInt1 = popSize
                        ' tempInt2 is the part of the place that follows assets and mood, and
                        ' tempInt1 follows the governor's traits. Sect pushes use both parts
                        ' together.
                        Dim tempInt2 As Integer = popSize - tempInt1

                        totalSupport(x) += popSize
                        ' Assets and national mood are weighted by the free voters, sects by
                        ' all voters, and positive governor traits by the governor's share.
                        For q = 0 To temp1.Counter
                            ' With asset weight 8 and 100 free voters, the profile gets 800. Every
                            ' sum is later divided by all voters of the place, so a larger
                            ' governor share dilutes the assets' effect on the level.
                            election.AddWeight(temp1.Id(q), temp1.Weight(q) * tempInt2, 0, 0, 0, 0, 0, True, False)
                            preferenceText = preferenceText & "Assets push Profile " & temp1.Id(q) & " upwards. (" & temp1.Weight(q).ToString & ")" & vbNewLine
                        Next
                        For q = 0 To temp2.Counter
                            election.AddWeight(temp2.Id(q), temp2.Weight(q) * (tempInt2 + tempInt1), 0, 0, 0, 0, 0, True, False)
                            preferenceText = preferenceText & "Sect(s) push Profile " & temp2.Id(q) & " upwards. (" & temp2.Weight(q).ToString & ")" & vbNewLine
                        Next
                        If politicsEnabled = True Then
                            For q = 0 To tempSSSlist1.Counter
                                If tempSSSlist1.Weight(q) <> 0 Then
                                    election.AddWeight(tempSSSlist1.Id(q), tempSSSlist1.Weight(q) * tempInt2, 0, 0, 0, 0, 0, True, False)
                                    preferenceText = preferenceText & "Mood of the Nation push Profile " & tempSSSlist1.Id(q) & " upwards. (" & tempSSSlist1.Weight(q).ToString & ")" & vbNewLine
                                End If
                            Next
                        End If

                        For q = 0 To PersonalityVoterBlock.Counter
                            If tempInt1 > 0 And PersonalityVoterBlock.Weight(q) = -3 Then preferenceText = preferenceText & "Governor Profile " & PersonalityVoterBlock.Id(q) & "---" & vbNewLine
                            If tempInt1 > 0 And PersonalityVoterBlock.Weight(q) = -2 Then preferenceText = preferenceText & "Governor Profile " & PersonalityVoterBlock.Id(q) & "--" & vbNewLine
                            If tempInt1 > 0 And PersonalityVoterBlock.Weight(q) = -1 Then preferenceText = preferenceText & "Governor Profile " & PersonalityVoterBlock.Id(q) & "-" & vbNewLine
                            If tempInt1 > 0 And PersonalityVoterBlock.Weight(q) = 1 Then preferenceText = preferenceText & "Governor Profile " & PersonalityVoterBlock.Id(q) & "+" & vbNewLine
                            If tempInt1 > 0 And PersonalityVoterBlock.Weight(q) = 2 Then preferenceText = preferenceText & "Governor Profile " & PersonalityVoterBlock.Id(q) & "++" & vbNewLine
                            If tempInt1 > 0 And PersonalityVoterBlock.Weight(q) = 3 Then preferenceText = preferenceText & "Governor Profile " & PersonalityVoterBlock.Id(q) & "+++" & vbNewLine
                            ' A positive trait adds its value times tempInt1, like the other
                            ' pushes. A negative trait only subtracts its mapped value, 1 to 3 for
                            ' trait values 3 down to 1, from the summed weight of a profile
                            ' already present, with no scaling by voters. A profile absent from
                            ' election is left untouched.
                            If PersonalityVoterBlock.Weight(q) > 0 Then
                                election.AddWeight(PersonalityVoterBlock.Id(q), PersonalityVoterBlock.Weight(q) * tempInt1, 0, 0, 0, 0, 0, True, False)
                            ElseIf PersonalityVoterBlock.Weight(q) < 0 Then
                                Dim electionNr As Integer = election.FindNr(PersonalityVoterBlock.Id(q), -1, -1, -1, -1, -1)
                                If electionNr > -1 Then
                                    election.Weight(electionNr) += PersonalityVoterBlock.Weight(q)
                                    If election.Weight(electionNr) < 0 Then election.Weight(electionNr) = 0
                                End If
                            End If
                        Next

                        ' The percent is the governor's share of all voters, or 0 when there are
                        ' none. 60 of 160 gives 37.5, which CInt rounds to 38.
                        preferenceText = preferenceText & "Governor Influence at: " & CInt(If(tempInt1 + tempInt2 = 0, 0.0, tempInt1 * 100 / (tempInt1 + tempInt2))).ToString & "%. Skill Roll = " & influencePower.ToString & "." & vbNewLine

                        ' The average push per voter plus 2.5, rounded by CInt with halves to
                        ' even, gives the preference level. 6 is the cap, 3 is lifted to 4,
                        ' and anything lower is dropped. An average of 0.2 gives 4, 2.5 gives
                        ' 5, 3.0 gives 5.5 and then 6. Exactly 0 gives 2.5, then 2, and is
                        ' dropped, so any positive average reaches at least level 4.
                        For q = 0 To election.Counter
                            ' Continuing the example, a sum of 800 over 160 voters averages 5.0.
                            ' 2.5 + 5.0 = 7.5 rounds to 8 and is capped at 6, the +++ level.
                            Dim tempFl As Single = CSng(If(tempInt1 + tempInt2 = 0, 0.0, election.Weight(q) / (tempInt1 + tempInt2)))
                            election.Weight(q) = CInt(2.5 + tempFl)
                            If election.Weight(q) > 6 Then election.Weight(q) = 6
                            If election.Weight(q) < 4 And election.Weight(q) >= 3 Then election.Weight(q) = 4
                            If election.Weight(q) < 4 Then election.Weight(q) = 0
                            If election.Weight(q) = 4 Then preferenceText = preferenceText & election.Id(q) & " preference at: + level" & vbNewLine
                            If election.Weight(q) = 5 Then preferenceText = preferenceText & election.Id(q) & " preference at: ++ level" & vbNewLine
                            If election.Weight(q) = 6 Then preferenceText = preferenceText & election.Id(q) & " preference at: +++ level" & vbNewLine
                        Next
                        ' After this, only profiles at level 4 to 6 remain. They are what
                        ' Helper_GetSimilarityWithFaction compares against each faction below.
                        election.removeWeight0orLower()

                        Dim assetWeight As SimpleList = New SimpleList
                        totalInfluence = 0
                        For q = 0 To game.Data.StringListObj(origVoteBlockDiplo).Length
                            Dim factionId As Integer = CInt(Val(game.Data.StringListObj(origVoteBlockDiplo).Data(q, 0)))
                            Dim factionRegId As Integer = CInt(Val(game.Data.StringListObj(origVoteBlockDiplo).Data(q, 3)))

                            If factionRegId = regid Then
                                ' The helper's result is scaled by 10 before the random points are
                                ' added, so one point of similarity outweighs a third of the
                                ' random range.
                                Dim similarity As Integer = Helper_GetSimilarityWithFaction(election, factionId) * 10
                                ' Random.Next(10, 40) adds 10 to 39 points.
                                Dim randomPts As Integer = DrawMod.RandyNumber.Next(10, 40)
                                similarity += randomPts

                                Dim supportBonus As Integer = 0
                                ' Index 2 is the event value plus the population swing, and index
                                ' 3 the event value plus the worker swing. Here they only feed the
                                ' detail text, and the weighting loop below reads them again to
                                ' scale the score.
                                If x = 1 Then supportBonus = eventsBonus.FindData(factionId, 2)
                                If x = 2 Then supportBonus = eventsBonus.FindData(factionId, 3)
                                If x = 1 Then debug(factionId) &= "Populaton Support Bonus is at: " & supportBonus.ToString & " pts." & vbNewLine
                                If x = 2 Then debug(factionId) &= "Worker Support Bonus is at: " & supportBonus.ToString & " pts." & vbNewLine

                                If x = 1 Then debug(factionId) &= "Populaton Profile similarity with Faction is: " & similarity.ToString & " pts + random " & randomPts.ToString & " pts." & vbNewLine
                                If x = 2 Then debug(factionId) &= "Worker Profile similarity with Faction is: " & similarity.ToString & " pts + random " & randomPts.ToString & " pts." & vbNewLine
                                ' assetWeight gets one entry per faction of this regime, keyed by
                                ' faction id. After all adjustments it becomes this place's vote
                                ' split.
                                assetWeight.Add(factionId, similarity, 0, 0, 0, 0, 0, True, False)
                            End If
                        Next

                        'Fuzzy
                        Dim highestWeight As Integer = -999999
                        ' If every faction scores below 10, all are lifted by 11 minus the
                        ' best, so the best becomes 11. A best of 4 adds 7 to every faction.
                        For q = 0 To assetWeight.Counter
                            If assetWeight.Weight(q) > highestWeight Then highestWeight = assetWeight.Weight(q)
                        Next
                        If highestWeight < 10 Then
                            Dim raise As Integer = 11 - highestWeight
                            For q = 0 To assetWeight.Counter
                                assetWeight.Weight(q) += raise
                            Next
                        End If

                        'normalize
                        Dim thirdMax As Integer = 1
                        ' thirdMax is the largest weight divided by 3, at least 1. Adding
                        ' thirdMax + 1 to every weight narrows the gaps: 60 and 30 become 81
                        ' and 51, moving from 2:1 to about 1.6:1.
                        For q = 0 To assetWeight.Counter
                            If CInt(assetWeight.Weight(q) / 3) > thirdMax Then
                                thirdMax = CInt(assetWeight.Weight(q) / 3)
                            End If
                        Next

                        For q = 0 To assetWeight.Counter
                            ' Every faction gets the same addition, so the order stays the same
                            ' while the ratios between factions shrink.
                            assetWeight.Weight(q) += Math.Abs(thirdMax) + 1
                            ' This applies to human regimes with politics only. Bonus = (4 ×
                            ' thirdMax + 4) × (last share + 10) / 100. thirdMax 20 with a 30%
                            ' share gives 84 × 40 / 100 = 34.
                            If Helper_PolticsEnabled() = True And game.Data.RegimeObj(useRegNr).AI = False Then
                                ' tempLoyalty is the share stored by the last real election plus
                                ' 10, so even a faction at 0% gets a tenth of the full loyalty
                                ' bonus.
                                Dim tempLoyalty As Integer = CInt(Val(game.Data.StringListObj(origVoteBlockDiplo).GetData(0, assetWeight.Id(q), 11)))
                                tempLoyalty += 10
                                assetWeight.Weight(q) += CInt((4 * Math.Abs(thirdMax) + 4) * tempLoyalty / 100.0) 'your loyalty to Faction bonus
                            End If
                            If x = 1 Then
                                ' The weight is scaled by (bonus + 100) / 100, so a bonus of
                                ' 50 multiplies it by 1.5. No event value or swing bonus is
                                ' negative at this point, so the factor is at least 1.
                                assetWeight.Weight(q) = CInt(assetWeight.Weight(q) * ((eventsBonus.FindData(assetWeight.Id(q), 2) + 100) / 100.0))
                            End If
                            If x = 2 Then
                                assetWeight.Weight(q) = CInt(assetWeight.Weight(q) * ((eventsBonus.FindData(assetWeight.Id(q), 3) + 100) / 100.0))
                            End If

                            If x = 1 Then debug(assetWeight.Id(q)) &= "After fuzzying the Profile Similarity and combining them with Population Support Bonus we are at: " & assetWeight.Weight(q).ToString & " Support Score Pts." & vbNewLine
                            If x = 2 Then debug(assetWeight.Id(q)) &= "After fuzzying the Profile Similarity and combining them with Worker Support Bonus we are at: " & assetWeight.Weight(q).ToString & " Support Score Pts." & vbNewLine
                        Next

                        If Helper_PolticsEnabled() = True And game.Data.RegimeObj(useRegNr).AI = False Then
                            ' VoterBlockSize holds this place's block sizes keyed by block number.
                            ' The loop below reads them with FindWeight for the two blocks that
                            ' belong to x.
                            Dim VoterBlockSize As SimpleList = republicaObj.Helper_VoterblockSize(regid, -1, popId, False, -1, False)

                            For q = 0 To assetWeight.Counter
                                Dim voterBlockSum1 As Integer
                                Dim voterBlockSum2 As Integer
                                Dim voterBlockSize1 As Integer
                                Dim voterBlockSize2 As Integer

                                If x = 1 Then
                                    ' cult_Profile holds per-faction compatibility by block
                                    ' column. Columns 1 and 5 are population and traders, 2
                                    ' and 3 workers and apparatchiks, 4 and 8 soldiers and
                                    ' militia, and 6 and 7 civil and military leaders.
                                    ' Helper_VoterblockSize keys its sizes by the same
                                    ' numbers.
                                    voterBlockSum1 = CInt(Val(game.Data.StringListObj(cult_Profile).GetData2(0, assetWeight.Id(q), 1, 1, 2)))
                                    voterBlockSum2 = CInt(Val(game.Data.StringListObj(cult_Profile).GetData2(0, assetWeight.Id(q), 1, 5, 2)))
                                    voterBlockSize1 = VoterBlockSize.FindWeight(1, -1, -1, -1, -1, -1)
                                    voterBlockSize2 = VoterBlockSize.FindWeight(5, -1, -1, -1, -1, -1)
                                ElseIf x = 2 Then
                                    voterBlockSum1 = CInt(Val(game.Data.StringListObj(cult_Profile).GetData2(0, assetWeight.Id(q), 1, 2, 2)))
                                    voterBlockSum2 = CInt(Val(game.Data.StringListObj(cult_Profile).GetData2(0, assetWeight.Id(q), 1, 3, 2)))
                                    voterBlockSize1 = VoterBlockSize.FindWeight(2, -1, -1, -1, -1, -1)
                                    voterBlockSize2 = VoterBlockSize.FindWeight(3, -1, -1, -1, -1, -1)
                                End If

                                ' This stretches the raw compatibility. A negative value loses
                                ' a further min(20, 2|v|) and is floored at -100. A positive
                                ' value gains min(20, 2v) and is then doubled, with no upper
                                ' cap. -5 becomes -15, 5 becomes 30, and 30 becomes 100.
                                If voterBlockSum1 < 0 Then
                                    voterBlockSum1 -= Math.Min(20, Math.Abs(voterBlockSum1) * 2)
                                    If voterBlockSum1 < -100 Then voterBlockSum1 = -100
                                ElseIf voterBlockSum1 > 0 Then
                                    voterBlockSum1 += Math.Min(20, Math.Abs(voterBlockSum1) * 2)
                                    voterBlockSum1 *= 2
                                End If

                                If voterBlockSum2 < 0 Then
                                    voterBlockSum2 -= Math.Min(20, Math.Abs(voterBlockSum2) * 2)
                                    If voterBlockSum2 < -100 Then voterBlockSum2 = -100
                                ElseIf voterBlockSum2 > 0 Then
                                    voterBlockSum2 += Math.Min(20, Math.Abs(voterBlockSum2) * 2)
                                    voterBlockSum2 *= 2
                                End If

                                If x = 1 Then debug(assetWeight.Id(q)) &= "Population "
                                If x = 2 Then debug(assetWeight.Id(q)) &= "Worker "
                                debug(assetWeight.Id(q)) &= "Voterblock size is " & voterBlockSize1.ToString & "00. Voterblock Compatibility is " & voterBlockSum1.ToString & "%." & vbNewLine
                                If x = 1 Then debug(assetWeight.Id(q)) &= "Trader "
                                If x = 2 Then debug(assetWeight.Id(q)) &= "Apparatchik "
                                debug(assetWeight.Id(q)) &= "Voterblock size is " & voterBlockSize2.ToString & "00. Voterblock Compatibility is " & voterBlockSum2.ToString & "%." & vbNewLine

                                'Adjust for Faction Virtus
                                Dim tempPopulism As Integer = CInt(Val(game.Data.StringListObj(origVoteBlockDiplo).GetData(0, assetWeight.Id(q), 15)))
                                ' Virtus is divided by 10 after flooring at 0, and populism is
                                ' scaled by (120 - social) / 100. Virtus 400 gives social 40
                                ' and populism × 0.8. From 1200 upward, populism drops to 0
                                ' before the one-faction bonus.
                                Dim tempSocial As Integer = Math.Max(0, CInt(Val(DrawMod.TGame.Data.StringListObj(origCurrentRulers).GetData2(0, regid, 1, "virtus", 2))))
                                tempSocial = CInt(tempSocial / 10)

                                ' At social 40, a populism of 50 becomes 40. At social 130 the
                                ' factor is 0, so only the one-faction bonus can give populism.
                                tempPopulism = CInt(tempPopulism * (Math.Max(0, 120 - tempSocial) / 100))

                                'One Faction - Bonus for Syndics & Autocrats
                                Dim IsOneFaction As Integer = CInt(Val(game.Data.StringListObj(origCurrentRulers).GetData2(0, regid, 1, "currentSystem", 2)))
                                Dim desc As String = game.Data.StringListObj(origVoteBlockDiplo).GetData(0, assetWeight.Id(q), 4)
                                Dim IsOneFactionBonus As Integer = 0

                                ' With currentSystem at 2 or less, a faction whose lowercased
                                ' name contains "syndic" gets 2 steps. Any other faction gets
                                ' max(meritocracy, autocracy) - 3 when either is 4 or more.
                                ' Each step is worth 33.3 populism plus social percent of
                                ' that. Two steps at social 40 give 67 + 27 = 94.
                                If InStr(desc.ToLower, "syndic") > 0 And IsOneFaction <= 2 Then
                                    IsOneFactionBonus = 2
                                ElseIf IsOneFaction <= 2 Then
                                    Dim meritValue As Integer = CInt(Val(game.Data.StringListObj(origFactionOverAll).GetData2(0, assetWeight.Id(q), 1, "meritocracy", 2)))
                                    Dim autoValue As Integer = CInt(Val(game.Data.StringListObj(origFactionOverAll).GetData2(0, assetWeight.Id(q), 1, "autocracy", 2)))
                                    ' Meritocracy 6 with autocracy 2 gives 6 - 3 = 3 steps. Values
                                    ' of 3 and 3 give none, because neither reaches 4.
                                    If meritValue >= 4 Or autoValue >= 4 Then
                                        IsOneFactionBonus = Math.Max(meritValue, autoValue) - 3
                                    End If
                                End If
                                If IsOneFactionBonus > 0 Then
                                    IsOneFactionBonus = CInt(IsOneFactionBonus * 33.3)
                                    IsOneFactionBonus += CInt(IsOneFactionBonus * tempSocial / 100)
                                    tempPopulism += IsOneFactionBonus
                                End If

                                'Additional Virtus Voterblock Compatibility
                                Dim variable As Integer = 0
                                ' The extra compatibility is this block's swing bonus (Data2
                                ' for population, Data3 for workers) plus social above 70 for
                                ' majority factions, or 80 minus social for minority factions.
                                ' It is never lower than that swing bonus.
                                If x = 1 Then
                                    ' FindData(id, 1) reads Data1, the majority flag set at the
                                    ' start. Minority factions get 80 - social, so low virtus
                                    ' helps them more: social 20 gives 60 and social 90 gives 0.
                                    ' Majority factions gain only above social 70.
                                    If majorityPercentAreHappy.FindData(assetWeight.Id(q), 1) = 1 Then
                                        variable = majorityPercentAreHappy.FindData(assetWeight.Id(q), 2) + Math.Max(0, tempSocial - 70)
                                        debug(assetWeight.Id(q)) &= "Extra Virtus Voterblock Compatibility due to part of Majority is " & variable.ToString & " pts." & vbNewLine
                                    Else
                                        variable = majorityPercentAreHappy.FindData(assetWeight.Id(q), 2) + Math.Max(0, 80 - tempSocial)
                                        debug(assetWeight.Id(q)) &= "Extra Virtus Voterblock Compatibility due to part of Minority is " & variable.ToString & " pts." & vbNewLine
                                    End If
                                ElseIf majorityPercentAreHappy.FindData(assetWeight.Id(q), 1) = 1 Then
                                    variable = majorityPercentAreHappy.FindData(assetWeight.Id(q), 3) + Math.Max(0, tempSocial - 70)
                                    debug(assetWeight.Id(q)) &= "Extra Virtus Voterblock Compatibility due to part of Majority is " & variable.ToString & " pts." & vbNewLine
                                Else
                                    variable = majorityPercentAreHappy.FindData(assetWeight.Id(q), 3) + Math.Max(0, 80 - tempSocial)
                                    debug(assetWeight.Id(q)) &= "Extra Virtus Voterblock Compatibility due to part of Minority is " & variable.ToString & " pts." & vbNewLine
                                End If

                                debug(assetWeight.Id(q)) &= "Adjusted (for Virtus) Faction effective Populism Score is " & tempPopulism.ToString & "." & vbNewLine

                                ' For majority factions, half of variable is kept and half is
                                ' scaled by populism / 50. For minority factions all of it is
                                ' scaled. At populism 50 both stay unchanged. Variable 40 at
                                ' populism 100 gives 60 for the majority and 80 for the
                                ' minority.
                                If majorityPercentAreHappy.FindData(assetWeight.Id(q), 1) = 1 Then
                                    variable = CInt(variable * 0.5 * tempPopulism / 50) + CInt(variable * 0.5)
                                Else
                                    'adjust score based on populism of faction
                                    variable = CInt(variable * tempPopulism / 50)
                                End If

                                debug(assetWeight.Id(q)) &= "Modified (with effective populism) Extra Virtus Voterblock Compatibility is " & variable.ToString & " pts." & vbNewLine

                                ' A negative compatibility is offset by adding variable. A
                                ' positive one keeps 33% and scales the other 66% by variable
                                ' / 50. 100 with variable 50 gives 33 + 66 = 99; with variable
                                ' 0 it falls to 33.
                                If voterBlockSum1 < 0 Then
                                    ' Here a negative compatibility can turn positive. -15 plus a
                                    ' variable of 40 gives 25, which the weighting below treats as
                                    ' a 25% gain. The soldier block clamps at 0 instead.
                                    voterBlockSum1 += variable
                                ElseIf voterBlockSum1 > 0 Then
                                    voterBlockSum1 = CInt(voterBlockSum1 * 0.33) + CInt(voterBlockSum1 * 0.66 * variable / 50)
                                End If

                                If voterBlockSum2 < 0 Then
                                    voterBlockSum2 += variable
                                ElseIf voterBlockSum2 > 0 Then
                                    voterBlockSum2 = CInt(voterBlockSum2 * 0.33) + CInt(voterBlockSum2 * 0.66 * variable / 50)
                                End If

                                If x = 1 Then debug(assetWeight.Id(q)) &= "Final Population "
                                If x = 2 Then debug(assetWeight.Id(q)) &= "Final Worker "
                                debug(assetWeight.Id(q)) &= "Voterblock Compatibility is " & voterBlockSum1.ToString & "%." & vbNewLine
                                If x = 1 Then debug(assetWeight.Id(q)) &= "Final Trader "
                                If x = 2 Then debug(assetWeight.Id(q)) &= "Final Apparatchik "
                                debug(assetWeight.Id(q)) &= "Voterblock Compatibility is " & voterBlockSum2.ToString & "%." & vbNewLine

                                ' Each compatibility changes the score by its percent times
                                ' the block's share of both blocks' size. The second one
                                ' applies to the already changed score. Score 200 at +50% with
                                ' sizes 3 and 1 gives 200 + 200 × 0.5 × 0.75 = 275.
                                If voterBlockSum1 < 0 Then assetWeight.Weight(q) -= CInt(assetWeight.Weight(q) * (Math.Abs(voterBlockSum1) / 100) * (voterBlockSize1 / (voterBlockSize1 + voterBlockSize2)))
                                If voterBlockSum1 > 0 Then assetWeight.Weight(q) += CInt(assetWeight.Weight(q) * (Math.Abs(voterBlockSum1) / 100) * (voterBlockSize1 / (voterBlockSize1 + voterBlockSize2)))
                                If voterBlockSum2 < 0 Then assetWeight.Weight(q) -= CInt(assetWeight.Weight(q) * (Math.Abs(voterBlockSum2) / 100) * (voterBlockSize2 / (voterBlockSize1 + voterBlockSize2)))
                                If voterBlockSum2 > 0 Then assetWeight.Weight(q) += CInt(assetWeight.Weight(q) * (Math.Abs(voterBlockSum2) / 100) * (voterBlockSize2 / (voterBlockSize1 + voterBlockSize2)))

                                If x = 1 Then debug(assetWeight.Id(q)) &= "After combining Voterblock Compatibility with Population Support Score we are at: " & assetWeight.Weight(q).ToString & " pts." & vbNewLine
                                If x = 2 Then debug(assetWeight.Id(q)) &= "After combining Voterblock Compatibility with Worker Support Score we are at: " & assetWeight.Weight(q).ToString & " pts." & vbNewLine
                            Next
                        End If

                        Dim weightSum As Integer = 0
                        For q = 0 To assetWeight.Counter
                            weightSum += assetWeight.Weight(q)
                        Next
                        Dim loopGuard As Integer = 0
                        ' With two or more factions and a total below 10, every weight rises
                        ' by 1 per pass until the total reaches 10, with at most 999 passes.
                        ' Three factions summing to 4 need two passes. A single faction is
                        ' left as it is.
                        Do While weightSum < 10 And assetWeight.Counter >= 1 And loopGuard < 999
                            weightSum = 0
                            For q = 0 To assetWeight.Counter
                                assetWeight.Weight(q) += 1
                                weightSum += assetWeight.Weight(q)
                            Next
                            loopGuard += 1
                        Loop

                        For q = 0 To assetWeight.Counter
                            ' The landslide faction adds the highest weight plus the rounded
                            ' average of all current weights, its own included. With weights
                            ' 50, 30 and 20 and the landslide faction at 30: 30 + 50 + 33 =
                            ' 113.
                            If assetWeight.Id(q) = currentLandslideFactionId AndAlso Helper_PolticsEnabled() = True Then
                                ' getHighestWeight and totalWeight are taken before the landslide
                                ' faction's own weight changes, since the assignment happens after
                                ' both calls.
                                assetWeight.Weight(q) = assetWeight.Weight(q) + assetWeight.getHighestWeight() + CInt(assetWeight.totalWeight() / (assetWeight.Counter + 1))
                                debug(assetWeight.Id(q)) &= "After receiving landslide bonus we are at : " & assetWeight.Weight(q).ToString & " pts." & vbNewLine
                            End If
                        Next

                        totalInfluence = 0
                        ' Only positive weights count, so a faction at 0 or below gets no
                        ' votes here.
                        For q = 0 To assetWeight.Counter
                            If assetWeight.Weight(q) > 0 Then totalInfluence += assetWeight.Weight(q)
                        Next

                        ' A place with no voters or no positive weights adds nothing to the block
                        ' and has no report line. Its popSize has still been added to
                        ' totalSupport.
                        If totalInfluence > 0 And popSize > 0 Then
                            ' Sorting puts the largest share first in the report. Votes are
                            ' computed per entry, so the order does not change them.
                            assetWeight.ReverseSort()

                            Dim placeName As String = game.Data.StringListObj(origHistChar).Data(z, 7)
                            Dim popRowId As Integer = CInt(Val(game.Data.StringListObj(origHistChar).Data(z, 0)))

                            ' Each << >> segment holds a link label, a title and detail text
                            ' separated by semicolons. Here the details are the place's
                            ' preferenceText.
                            If x = 1 Then VotingText = VotingText & vbNewLine & "Votes cast by <<Population in " & placeName & ";Population preferences details;" & preferenceText & ">>: "
                            If x = 2 Then VotingText = VotingText & vbNewLine & "Votes cast by <<Workers in " & placeName & ";Worker preferences details;" & preferenceText & ">>: "

                            Dim listedCount As Integer = 0
                            For q = 0 To assetWeight.Counter
                                If assetWeight.Weight(q) > 0 Then
                                    listedCount += 1
                                    ' Votes are the weight's share of popSize. The report
                                    ' appends "00", so one unit stands for a hundred. Weight
                                    ' 113 of 200 with popSize 40 gives 23. Each share is
                                    ' rounded on its own, so a block's sum can differ from
                                    ' popSize.
                                    Dim votes As Integer = CInt(assetWeight.Weight(q) / totalInfluence * popSize)
                                    votingBlocksList(x).Add(assetWeight.Id(q), votes, 0, 0, 0, 0, 0, True, False)
                                    Dim factionName As String = game.Data.StringListObj(origVoteBlockDiplo).GetData(0, assetWeight.Id(q), 4)
                                    ' The majority list is empty in round 1, so the Maj and Min
                                    ' tags appear only from round 2.
                                    If majorityPercentAreHappy.FindData(assetWeight.Id(q), 1) = 1 And game.Data.Round > 1 Then
                                        factionName &= " (Maj)"
                                    ElseIf game.Data.Round > 1 Then
                                        factionName &= " (Min)"
                                    End If
                                    If listedCount > 1 Then VotingText &= ", "
                                    ' The p or w tag with the place id tells population and worker
                                    ' entries apart. The details are the faction's debug text for
                                    ' this place.
                                    If x = 1 Then VotingText = VotingText & "<<" & factionName & "(p" & popRowId.ToString & ");Faction match details;" & debug(assetWeight.Id(q)) & ">> " & votes.ToString & "00 votes"
                                    If x = 2 Then VotingText = VotingText & "<<" & factionName & "(w" & popRowId.ToString & ");Faction match details;" & debug(assetWeight.Id(q)) & ">> " & votes.ToString & "00 votes"
                                End If
                            Next
                            If listedCount > 0 Then VotingText &= "."
                            VotingText &= vbNewLine
                        End If
                    End If
                Next
            End If

            'Soldiers Vote
            If x = 3 And voteSoldiers = 1 Then
                ' All HQs of historical type 5 or below vote first, then those of type 8.
                For y = 1 To 2
                    For unitNr = 0 To game.Data.UnitCounter
                        ' Regime holds the regime index useRegNr, not regid. Only units with
                        ' PreDef -1 are considered.
                        If game.Data.UnitObj(unitNr).PreDef = -1 And game.Data.UnitObj(unitNr).Regime = useRegNr Then
                            Dim hmilId As Integer = game.Data.UnitObj(unitNr).Historical
                            ' HQs whose historical type is above 5 and is not SHQ never vote. Each
                            ' qualifying HQ votes once, in the pass of y that its type matches.
                            If ((game.Data.HistoricalUnitObj(hmilId).Type = tHistUnitType.SHQ And y = 2) Or (game.Data.HistoricalUnitObj(hmilId).Type <= 5 And y = 1)) AndAlso game.Data.UnitObj(unitNr).IsHQ = True Then
                                ' historicalCommanderId is the same index as hmilId. Its
                                ' HistoricalUnitObj ID is the key for the commander lookup below.
                                Dim historicalCommanderId As Integer = game.Data.UnitObj(unitNr).Historical
                                Dim persistentSupportBonusSource As String = ""
                                Dim debug(game.Data.StringListObj(origVoteBlockDiplo).GetHighestValue(0, False) + 100) As String
                                Dim totalStrength As Integer = 0
                                Dim totalMorAdj As Integer = 0
                                ' Strength counts the HQ itself plus units whose HQ is this
                                ' unit, and morale is weighted by strength. Units of 100 at
                                ' morale 80 and 50 at morale 50 give (8000 + 2500) / 150 = 70.
                                For subUnitNr = 0 To game.Data.UnitCounter
                                    ' Only units whose HQ field equals this unit number are
                                    ' counted, plus the HQ itself. Units under a subordinate HQ
                                    ' are not added here, though that HQ may vote on its own.
                                    If game.Data.UnitObj(subUnitNr).HQ = unitNr Or subUnitNr = unitNr Then
                                        totalStrength += game.HandyFunctionsObj.GetPowerPtsAbsolute(subUnitNr, False, True)
                                        totalMorAdj += game.HandyFunctionsObj.GetAverageMor(subUnitNr) * game.HandyFunctionsObj.GetPowerPtsAbsolute(subUnitNr, False, True)
                                    End If
                                Next
                                If totalStrength > 0 Then
                                    totalMorAdj = CInt(Val(totalMorAdj / totalStrength))
                                End If

                                Dim PersonalityVoterBlock As SimpleStringList = New SimpleStringList

                                Dim votingPatternCharacterId As Integer = -1
                                If y = 1 Then votingPatternCharacterId = Helper_GetCharacterId(regid, 3, game.Data.HistoricalUnitObj(historicalCommanderId).ID, -1, -1)
                                If y = 2 Then votingPatternCharacterId = Helper_GetCharacterId(regid, 4, game.Data.HistoricalUnitObj(historicalCommanderId).ID, -1, -1)
                                If cult_blocked = True Then votingPatternCharacterId = -1
                                If votingPatternCharacterId > -1 Then
                                    For q = 0 To game.Data.StringListObj(origTraitsDiplo).Length
                                        Dim charId As Integer = CInt(Val(game.Data.StringListObj(origTraitsDiplo).Data(q, 0)))
                                        If charId = votingPatternCharacterId Then
                                            Dim traitProfile As String = game.Data.StringListObj(origTraitsDiplo).Data(q, 1)
                                            Dim value As Integer = CInt(Val(game.Data.StringListObj(origTraitsDiplo).Data(q, 2)))
                                            If value <= 3 Then
                                                PersonalityVoterBlock.AddWeight(traitProfile, -4 + value, 0, 0, 0, 0, 0, True, False)
                                            ElseIf value > 3 Then
                                                PersonalityVoterBlock.AddWeight(traitProfile, value - 3, 0, 0, 0, 0, 0, True, False)
                                            End If
                                        End If
                                    Next
                                End If

                                Dim RatingsVoterBlock As SimpleStringList = New SimpleStringList

                                Dim expanse As Integer = CInt(Val(game.Data.StringListObj(origCurrentRulers).GetData2(0, regid, 1, "expanseRating", 2)))
                                ' Round 1 uses 50 for every rating. Each rating is clamped to
                                ' 0–100 and divided by 10. The opposite profile gets 10 minus
                                ' that, and the middle profile gets their rounded average,
                                ' which is always 5. A rating of 73 gives fist 7, heart 5 and
                                ' mind 3.
                                If game.Data.Round = 1 Then expanse = 50
                                ' CInt rounds halves to even. 45 gives 4 and 55 gives 6, so
                                ' ratings equally far from 50 do not give mirrored steps.
                                expanse = CInt(Math.Max(0, Math.Min(expanse, 100)) / 10)
                                If expanse > 10 Then expanse = 10
                                Dim expanseOp As Integer = 10 - expanse
                                If expanseOp < 0 Then expanseOp = 0
                                RatingsVoterBlock.AddWeight("fist", expanse, 0, 0, 0, 0, 0, True, False)
                                RatingsVoterBlock.AddWeight("heart", CInt((expanse + expanseOp) / 2), 0, 0, 0, 0, 0, True, False)
                                RatingsVoterBlock.AddWeight("mind", expanseOp, 0, 0, 0, 0, 0, True, False)

                                Dim causatlies As Integer = CInt(Val(game.Data.StringListObj(origCurrentRulers).GetData2(0, regid, 1, "causaltiesRating", 2)))
                                If game.Data.Round = 1 Then causatlies = 50
                                causatlies = CInt(Math.Max(0, Math.Min(causatlies, 100)) / 10)
                                If causatlies > 10 Then causatlies = 10
                                Dim CausatliesOp As Integer = 10 - causatlies
                                If CausatliesOp < 0 Then CausatliesOp = 0
                                RatingsVoterBlock.AddWeight("enforcement", causatlies, 0, 0, 0, 0, 0, True, False)
                                RatingsVoterBlock.AddWeight("government", CInt((causatlies + CausatliesOp) / 2), 0, 0, 0, 0, 0, True, False)
                                RatingsVoterBlock.AddWeight("commerce", CausatliesOp, 0, 0, 0, 0, 0, True, False)

                                Dim laws As Integer = CInt(Val(game.Data.StringListObj(origCurrentRulers).GetData2(0, regid, 1, "wordRating", 2)))
                                If game.Data.Round = 1 Then laws = 50
                                laws = CInt(Math.Max(0, Math.Min(laws, 100)) / 10)
                                If laws > 10 Then laws = 10
                                Dim lawsOp As Integer = 10 - laws
                                If lawsOp < 0 Then lawsOp = 0
                                RatingsVoterBlock.AddWeight("democracy", laws, 0, 0, 0, 0, 0, True, False)
                                RatingsVoterBlock.AddWeight("meritocracy", CInt((laws + lawsOp) / 2), 0, 0, 0, 0, 0, True, False)
                                RatingsVoterBlock.AddWeight("autocracy", lawsOp, 0, 0, 0, 0, 0, True, False)

                                ' The list is sorted first, so the position divisor below
                                ' damps the weaker ratings. Weights 8, 7 and 5 become 8, then
                                ' 4 (49 / 8 gives 6, divided by 1.5), then 1 (25 / 8 gives 3,
                                ' divided by 2.5).
                                RatingsVoterBlock.ReverseSortHighSpeed(False)
                                Dim tempVar As Integer = 0
                                For q = 0 To RatingsVoterBlock.Counter
                                    If RatingsVoterBlock.Weight(q) > tempVar Then tempVar = RatingsVoterBlock.Weight(q)
                                Next
                                ' The middle profile of each pair is always 5, so tempVar is at
                                ' least 5 and this reshaping always runs. The soldier block has no
                                ' lift step like the places have.
                                If tempVar > 4 Then
                                    For q = 0 To RatingsVoterBlock.Counter
                                        RatingsVoterBlock.Weight(q) = CInt(RatingsVoterBlock.Weight(q) * (RatingsVoterBlock.Weight(q) / tempVar))
                                        If q > 0 Then RatingsVoterBlock.Weight(q) = CInt(RatingsVoterBlock.Weight(q) / (q + 0.5))
                                        If RatingsVoterBlock.Weight(q) > 8 Then RatingsVoterBlock.Weight(q) = 8
                                    Next
                                End If

                                Dim temp2 As SimpleStringList = New SimpleStringList()

                                ' The commander's share is half of strength × morale / 100,
                                ' scaled by the skill roll percent and capped at strength.
                                ' Without a commander it is 0.
                                Dim tempInt3 As Integer = CInt(0.5 * totalStrength * totalMorAdj / 100.0)
                                Dim influencePower As Integer = 0
                                ' Skill 3 with 70 as the fourth argument is used for every HQ,
                                ' both the y = 1 commanders and the y = 2 ones. Previews again
                                ' hand False through Not preview.
                                If votingPatternCharacterId > 0 Then influencePower = CheckHardcoded_SkillRoll(votingPatternCharacterId, 3, True, 70, Not preview, False, False, False, False, False)
                                If votingPatternCharacterId > 0 And preview = False Then SkillLog(votingPatternCharacterId, 3, influencePower, "Sway Soldier Vote", influencePower - 100, 2, game.Data.HistoricalUnitObj(historicalCommanderId).ID, 0, "%")
                                tempInt3 = CInt(tempInt3 * influencePower / 100.0)
                                If tempInt3 > totalStrength Then tempInt3 = totalStrength
                                Dim tempInt4 As Integer = totalStrength - tempInt3

                                totalSupport(x) += totalStrength
                                ' Commander traits, negative ones included, are multiplied by
                                ' the commander's share.
                                For q = 0 To PersonalityVoterBlock.Counter
                                    ' Unlike the population block, negative traits are scaled
                                    ' here. A -2 trait with share 126 adds -252, and a profile
                                    ' whose average stays low falls under level 4 and is dropped.
                                    temp2.AddWeight(PersonalityVoterBlock.Id(q), PersonalityVoterBlock.Weight(q) * tempInt3, 0, 0, 0, 0, 0, True, False)
                                    If tempInt3 > 0 And PersonalityVoterBlock.Weight(q) = -3 Then persistentSupportBonusSource = persistentSupportBonusSource & "Commander Profile " & PersonalityVoterBlock.Id(q) & "---" & vbNewLine
                                    If tempInt3 > 0 And PersonalityVoterBlock.Weight(q) = -2 Then persistentSupportBonusSource = persistentSupportBonusSource & "Commander Profile " & PersonalityVoterBlock.Id(q) & "--" & vbNewLine
                                    If tempInt3 > 0 And PersonalityVoterBlock.Weight(q) = -1 Then persistentSupportBonusSource = persistentSupportBonusSource & "Commander Profile " & PersonalityVoterBlock.Id(q) & "-" & vbNewLine
                                    If tempInt3 > 0 And PersonalityVoterBlock.Weight(q) = 1 Then persistentSupportBonusSource = persistentSupportBonusSource & "Commander Profile " & PersonalityVoterBlock.Id(q) & "+" & vbNewLine
                                    If tempInt3 > 0 And PersonalityVoterBlock.Weight(q) = 2 Then persistentSupportBonusSource = persistentSupportBonusSource & "Commander Profile " & PersonalityVoterBlock.Id(q) & "++" & vbNewLine
                                    If tempInt3 > 0 And PersonalityVoterBlock.Weight(q) = 3 Then persistentSupportBonusSource = persistentSupportBonusSource & "Commander Profile " & PersonalityVoterBlock.Id(q) & "+++" & vbNewLine
                                Next
                                For q = 0 To RatingsVoterBlock.Counter
                                    ' Ratings are weighted by the strength that votes freely, just
                                    ' as assets are for places.
                                    temp2.AddWeight(RatingsVoterBlock.Id(q), RatingsVoterBlock.Weight(q) * tempInt4, 0, 0, 0, 0, 0, True, False)
                                    persistentSupportBonusSource = persistentSupportBonusSource & "Ratings push Profile " & RatingsVoterBlock.Id(q) & " upwards. (" & RatingsVoterBlock.Weight(q).ToString & ")" & vbNewLine
                                Next
                                If politicsEnabled = True Then
                                    For q = 0 To tempSSSlist1.Counter
                                        If tempSSSlist1.Weight(q) <> 0 Then
                                            temp2.AddWeight(tempSSSlist1.Id(q), tempSSSlist1.Weight(q) * tempInt4, 0, 0, 0, 0, 0, True, False)
                                            persistentSupportBonusSource = persistentSupportBonusSource & "Mood of the Nation push Profile " & tempSSSlist1.Id(q) & " upwards. (" & tempSSSlist1.Weight(q).ToString & ")" & vbNewLine
                                        End If
                                    Next
                                End If

                                persistentSupportBonusSource = persistentSupportBonusSource & "Commander Influence at: " & CInt(If(tempInt3 + tempInt4 = 0, 0.0, tempInt3 * 100 / (tempInt3 + tempInt4))).ToString & "%. Skill Roll = " & influencePower.ToString & "." & vbNewLine

                                For q = 0 To temp2.Counter
                                    ' This is the same level conversion as for places. A sum of
                                    ' 1044 over 300 strength averages 3.48, and 2.5 + 3.48 rounds
                                    ' to 6.
                                    Dim tempFl As Single = CSng(If(tempInt3 + tempInt4 = 0, 0.0, temp2.Weight(q) / (tempInt3 + tempInt4)))
                                    temp2.Weight(q) = CInt(2.5 + tempFl)
                                    If temp2.Weight(q) > 6 Then temp2.Weight(q) = 6
                                    If temp2.Weight(q) < 4 And temp2.Weight(q) >= 3 Then temp2.Weight(q) = 4
                                    If temp2.Weight(q) < 4 Then temp2.Weight(q) = 0
                                    If temp2.Weight(q) = 4 Then persistentSupportBonusSource = persistentSupportBonusSource & temp2.Id(q) & " preference at: + level" & vbNewLine
                                    If temp2.Weight(q) = 5 Then persistentSupportBonusSource = persistentSupportBonusSource & temp2.Id(q) & " preference at: ++ level" & vbNewLine
                                    If temp2.Weight(q) = 6 Then persistentSupportBonusSource = persistentSupportBonusSource & temp2.Id(q) & " preference at: +++ level" & vbNewLine
                                Next
                                temp2.removeWeight0orLower()

                                Dim assetWeight As SimpleList = New SimpleList
                                totalInfluence = 0
                                For q = 0 To game.Data.StringListObj(origVoteBlockDiplo).Length
                                    Dim factionId As Integer = CInt(Val(game.Data.StringListObj(origVoteBlockDiplo).Data(q, 0)))
                                    Dim factionRegId As Integer = CInt(Val(game.Data.StringListObj(origVoteBlockDiplo).Data(q, 3)))

                                    If factionRegId = regid Then
                                        ' Similarity is floored at 0 and gets 30–59 random
                                        ' points, so every score starts at 30 or more. The
                                        ' population block's lift to 11 is absent here. The
                                        ' soldier bonus multiplies the score here and again
                                        ' after normalizing.
                                        Dim similarity As Integer = Helper_GetSimilarityWithFaction(temp2, factionId) * 10
                                        If similarity < 0 Then similarity = 0
                                        Dim randomPts As Integer = DrawMod.RandyNumber.Next(10, 40) + 20
                                        similarity += randomPts
                                        ' Similarity 60 with a soldier bonus of 50 becomes 90 at
                                        ' this point.
                                        similarity = CInt(similarity * (eventsBonus.FindData(factionId, 4) + 100) / 100.0)

                                        Dim supportBonus As Integer = 0
                                        supportBonus = eventsBonus.FindData(factionId, 4)

                                        debug(factionId) &= "Soldier Support Bonus is at: " & supportBonus.ToString & " pts." & vbNewLine
                                        debug(factionId) &= "Soldier Profile similarity with Faction is: " & similarity.ToString & " pts + random " & randomPts.ToString & " pts." & vbNewLine
                                        assetWeight.Add(factionId, similarity, 0, 0, 0, 0, 0, True, False)
                                    End If
                                Next

                                'Fuzzy
                                Dim thirdMax As Integer = 1
                                ' thirdMax is at least 10 here, because every score is 30 or
                                ' more.
                                For q = 0 To assetWeight.Counter
                                    If CInt(assetWeight.Weight(q) / 3) > thirdMax Then
                                        thirdMax = CInt(assetWeight.Weight(q) / 3)
                                    End If
                                Next
                                For q = 0 To assetWeight.Counter
                                    assetWeight.Weight(q) += Math.Abs(thirdMax) + 1
                                    If Helper_PolticsEnabled() = True And game.Data.RegimeObj(useRegNr).AI = False Then
                                        Dim tempLoyalty As Integer = CInt(Val(game.Data.StringListObj(origVoteBlockDiplo).GetData(0, assetWeight.Id(q), 11)))
                                        tempLoyalty += 10
                                        assetWeight.Weight(q) += CInt((4 * Math.Abs(thirdMax) + 4) * tempLoyalty / 100.0) 'your loyalty to Faction bonus
                                    End If

                                    ' Continuing that example without the loyalty bonus: thirdMax
                                    ' is 30, 90 + 31 = 121, and the second scaling gives 181.5,
                                    ' which rounds to 182.
                                    assetWeight.Weight(q) = CInt(assetWeight.Weight(q) * ((eventsBonus.FindData(assetWeight.Id(q), 4) + 100) / 100.0))

                                    debug(assetWeight.Id(q)) &= "After fuzzying the Profile Similarity and combining them with Soldier Support Bonus we are at: " & assetWeight.Weight(q).ToString & " Support Score Pts." & vbNewLine
                                Next

                                If Helper_PolticsEnabled() = True And game.Data.RegimeObj(useRegNr).AI = False Then
                                    ' Here the block sizes are taken for this HQ's unit number
                                    ' rather than for a place.
                                    Dim VoterBlockSize As SimpleList = republicaObj.Helper_VoterblockSize(regid, -1, -1, False, unitNr, False)

                                    For q = 0 To assetWeight.Counter
                                        Dim voterBlockSum1 As Integer = CInt(Val(game.Data.StringListObj(cult_Profile).GetData2(0, assetWeight.Id(q), 1, 4, 2)))
                                        Dim voterBlockSum2 As Integer = CInt(Val(game.Data.StringListObj(cult_Profile).GetData2(0, assetWeight.Id(q), 1, 8, 2)))
                                        Dim voterBlockSize1 As Integer = VoterBlockSize.FindWeight(4, -1, -1, -1, -1, -1)
                                        Dim voterBlockSize2 As Integer = VoterBlockSize.FindWeight(8, -1, -1, -1, -1, -1)

                                        If voterBlockSum1 < 0 Then
                                            voterBlockSum1 -= Math.Min(20, Math.Abs(voterBlockSum1) * 2)
                                            If voterBlockSum1 < -100 Then voterBlockSum1 = -100
                                        ElseIf voterBlockSum1 > 0 Then
                                            voterBlockSum1 += Math.Min(20, Math.Abs(voterBlockSum1) * 2)
                                            voterBlockSum1 *= 2
                                        End If

                                        If voterBlockSum2 < 0 Then
                                            voterBlockSum2 -= Math.Min(20, Math.Abs(voterBlockSum2) * 2)
                                            If voterBlockSum2 < -100 Then voterBlockSum2 = -100
                                        ElseIf voterBlockSum2 > 0 Then
                                            voterBlockSum2 += Math.Min(20, Math.Abs(voterBlockSum2) * 2)
                                            voterBlockSum2 *= 2
                                        End If

                                        debug(assetWeight.Id(q)) &= "Soldiers "
                                        debug(assetWeight.Id(q)) &= "Voterblock size is " & voterBlockSize1.ToString & "00. Voterblock Compatibility is " & voterBlockSum1.ToString & "%." & vbNewLine
                                        debug(assetWeight.Id(q)) &= "Militia "
                                        debug(assetWeight.Id(q)) &= "Voterblock size is " & voterBlockSize2.ToString & "00. Voterblock Compatibility is " & voterBlockSum2.ToString & "%." & vbNewLine

                                        'Adjust for Faction Virtus
                                        Dim tempPopulism As Integer = CInt(Val(game.Data.StringListObj(origVoteBlockDiplo).GetData(0, assetWeight.Id(q), 15)))
                                        Dim tempSocial As Integer = Math.Max(0, CInt(Val(DrawMod.TGame.Data.StringListObj(origCurrentRulers).GetData2(0, regid, 1, "virtus", 2))))
                                        tempSocial = CInt(tempSocial / 10)

                                        tempPopulism = CInt(tempPopulism * (Math.Max(0, 120 - tempSocial) / 100))
                                        Dim tempInt5 As Integer = 0

                                        'Additional Virtus Voterblock Compatibility
                                        If majorityPercentAreHappy.FindData(assetWeight.Id(q), 1) = 1 Then
                                            ' This is the same extra compatibility as the
                                            ' population block, taken from the soldier swing
                                            ' bonus in Data4, with the populism scaling applied
                                            ' straight away.
                                            tempInt5 = majorityPercentAreHappy.FindData(assetWeight.Id(q), 4) + Math.Max(0, tempSocial - 70)
                                            tempInt5 = CInt(tempInt5 * 0.5 * tempPopulism / 50) + CInt(tempInt5 * 0.5)
                                            debug(assetWeight.Id(q)) &= "Extra Virtus Voterblock Compatibility due to part of Majority is " & tempInt5.ToString & " pts." & vbNewLine
                                        Else
                                            tempInt5 = majorityPercentAreHappy.FindData(assetWeight.Id(q), 4) + Math.Max(0, 80 - tempSocial)
                                            tempInt5 = CInt(tempInt5 * tempPopulism / 50)
                                            debug(assetWeight.Id(q)) &= "Extra Virtus Voterblock Compatibility due to part of Minority is " & tempInt5.ToString & " pts." & vbNewLine
                                        End If

                                        debug(assetWeight.Id(q)) &= "Adjusted (for Virtus) Faction effective Populism Score is " & tempPopulism.ToString & "." & vbNewLine
                                        debug(assetWeight.Id(q)) &= "Modified (with effective populism) Extra Virtus Voterblock Compatibility is " & tempInt5.ToString & " pts." & vbNewLine

                                        ' Here a negative compatibility can be raised at most
                                        ' to 0.
                                        If voterBlockSum1 < 0 Then
                                            ' With -15 and tempInt5 40 the sum would be 25, but it
                                            ' is clamped to 0. So soldiers never gain from a
                                            ' faction's negative compatibility.
                                            voterBlockSum1 += tempInt5
                                            If voterBlockSum1 > 0 Then voterBlockSum1 = 0
                                        ElseIf voterBlockSum1 > 0 Then
                                            voterBlockSum1 = CInt(voterBlockSum1 * 0.33) + CInt(voterBlockSum1 * 0.66 * tempInt5 / 50)
                                        End If

                                        If voterBlockSum2 < 0 Then
                                            voterBlockSum2 += tempInt5
                                            If voterBlockSum2 > 0 Then voterBlockSum2 = 0
                                        ElseIf voterBlockSum2 > 0 Then
                                            voterBlockSum2 = CInt(voterBlockSum2 * 0.33) + CInt(voterBlockSum2 * 0.66 * tempInt5 / 50)
                                        End If

                                        debug(assetWeight.Id(q)) &= "Final Soldier "
                                        debug(assetWeight.Id(q)) &= "Voterblock Compatibility is " & voterBlockSum1.ToString & "%." & vbNewLine
                                        debug(assetWeight.Id(q)) &= "Final Militia "
                                        debug(assetWeight.Id(q)) &= "Voterblock Compatibility is " & voterBlockSum2.ToString & "%." & vbNewLine

                                        If voterBlockSum1 < 0 Then assetWeight.Weight(q) -= CInt(assetWeight.Weight(q) * (Math.Abs(voterBlockSum1) / 100) * (voterBlockSize1 / (voterBlockSize1 + voterBlockSize2)))
                                        If voterBlockSum1 > 0 Then assetWeight.Weight(q) += CInt(assetWeight.Weight(q) * (Math.Abs(voterBlockSum1) / 100) * (voterBlockSize1 / (voterBlockSize1 + voterBlockSize2)))
                                        If voterBlockSum2 < 0 Then assetWeight.Weight(q) -= CInt(assetWeight.Weight(q) * (Math.Abs(voterBlockSum2) / 100) * (voterBlockSize2 / (voterBlockSize1 + voterBlockSize2)))
                                        If voterBlockSum2 > 0 Then assetWeight.Weight(q) += CInt(assetWeight.Weight(q) * (Math.Abs(voterBlockSum2) / 100) * (voterBlockSize2 / (voterBlockSize1 + voterBlockSize2)))

                                        debug(assetWeight.Id(q)) &= "After combining Voterblock Compatibility with Soldier Support Score we are at: " & assetWeight.Weight(q).ToString & " pts." & vbNewLine
                                    Next
                                End If

                                Dim weightSum As Integer = 0
                                For q = 0 To assetWeight.Counter
                                    weightSum += assetWeight.Weight(q)
                                Next
                                Dim loopGuard As Integer = 0
                                Do While weightSum < 10 And assetWeight.Counter >= 1 And loopGuard < 999
                                    weightSum = 0
                                    For q = 0 To assetWeight.Counter
                                        assetWeight.Weight(q) += 1
                                        weightSum += assetWeight.Weight(q)
                                    Next
                                    loopGuard += 1
                                Loop

                                For q = 0 To assetWeight.Counter
                                    If assetWeight.Id(q) = currentLandslideFactionId AndAlso Helper_PolticsEnabled() = True Then
                                        assetWeight.Weight(q) = assetWeight.Weight(q) + assetWeight.getHighestWeight() + CInt(assetWeight.totalWeight() / (assetWeight.Counter + 1))
                                        debug(assetWeight.Id(q)) &= "After receiving landslide bonus we are at : " & assetWeight.Weight(q).ToString & " pts." & vbNewLine
                                    End If
                                Next

                                totalInfluence = 0
                                For q = 0 To assetWeight.Counter
                                    If assetWeight.Weight(q) > 0 Then totalInfluence += assetWeight.Weight(q)
                                Next

                                ' Soldier votes are the weight's share of HQ strength, each
                                ' rounded on its own.
                                If totalInfluence > 0 And totalStrength > 0 Then
                                    assetWeight.ReverseSort()

                                    VotingText = VotingText & vbNewLine & "Votes cast by <<Soldiers under " & game.Data.UnitObj(unitNr).Name & ";Soldiers preferences details;" & persistentSupportBonusSource & ">>: "

                                    Dim soldierVoteCounter As Integer = 0
                                    For q = 0 To assetWeight.Counter
                                        If assetWeight.Weight(q) > 0 Then
                                            soldierVoteCounter += 1
                                            ' Weight 90 of a total 150, with strength 300, gives
                                            ' 180 votes, shown as 18000.
                                            Dim votes As Integer = CInt(assetWeight.Weight(q) / totalInfluence * totalStrength)
                                            votingBlocksList(x).Add(assetWeight.Id(q), votes, 0, 0, 0, 0, 0, True, False)
                                            Dim factionName As String = game.Data.StringListObj(origVoteBlockDiplo).GetData(0, assetWeight.Id(q), 4)
                                            If game.Data.Round > 1 Then
                                                If majorityPercentAreHappy.FindData(assetWeight.Id(q), 1) = 1 Then
                                                    factionName &= " (Maj)"
                                                Else
                                                    factionName &= " (Min)"
                                                End If
                                            End If
                                            If soldierVoteCounter > 1 Then VotingText &= ", "
                                            ' The s tag carries the HQ unit number. The details
                                            ' are the faction's debug text for this HQ.
                                            VotingText = VotingText & "<<" & factionName & "(s" & unitNr.ToString & ");Soldier match details;" & debug(assetWeight.Id(q)) & ">> " & votes.ToString & "00 votes"
                                        End If
                                    Next
                                    If soldierVoteCounter > 0 Then VotingText &= "."
                                    VotingText &= vbNewLine
                                End If
                            End If
                        End If
                    Next
                Next
            End If

            'Leaders Vote
            If x = 4 Then
                Dim cabinetOnly As Boolean = False
                ' Cabinet-only mode needs voteLeader at 0 and no other block above 0. In every
                ' other case all leaders may vote, one vote each.
                If voteLeader = 0 And (voteSoldiers > 0 Or (votePop > 0 Or voteWorker > 0)) Then
                ElseIf voteLeader = 0 Then
                    cabinetOnly = True
                End If
                Dim leaderVotes As SimpleList = New SimpleList
                totalInfluence = 0
                Dim leaderText As String = ""
                ' leaderDetails is indexed by faction id. Its upper bound is the highest faction
                ' id plus 100, or 110 when the table gives no positive highest.
                Dim highestFactionId As Integer = 10
                If game.Data.StringListObj(origVoteBlockDiplo).GetHighestValue(0, False) > 0 Then
                    highestFactionId = game.Data.StringListObj(origVoteBlockDiplo).GetHighestValue(0, False)
                End If
                Dim leaderDetails(highestFactionId + 100) As String
                ' The origCharDiplo columns used here are 5 for regime, 6 for role, 13 for
                ' faction and 34 for power.
                For z = 0 To game.Data.StringListObj(origCharDiplo).Length
                    Dim charId As Integer = CInt(Val(game.Data.StringListObj(origCharDiplo).Data(z, 0)))
                    Dim leaderRegId As Integer = CInt(Val(game.Data.StringListObj(origCharDiplo).Data(z, 5)))
                    If leaderRegId = regid Then
                        Dim role As Integer = CInt(Val(game.Data.StringListObj(origCharDiplo).Data(z, 6)))
                        Dim leaderFaction As Integer = CInt(Val(game.Data.StringListObj(origCharDiplo).Data(z, 13)))
                        Dim leaderPower As Integer = CInt(Val(game.Data.StringListObj(origCharDiplo).Data(z, 34)))
                        Dim mayVote As Boolean = False
                        If cabinetOnly = False Then mayVote = True
                        ' Roles 4, 5, 6 and 8 may vote even in cabinet-only mode, and they use
                        ' the military modifier. Role 12 and roles of 0 or below never vote. A
                        ' voteBlockTill at or after the current round blocks any role.
                        If role = 4 Or role = 5 Or (role = 6 Or role = 8) Then mayVote = True
                        Dim voteBlockTill As Integer = CInt(Val(game.Data.StringListObj(origCpGData).GetData2(0, charId, 1, "voteBlockTill", 2)))
                        ' voteBlockTill 5 stops this character from voting through round 5. A
                        ' value of 0 or below never blocks.
                        If voteBlockTill > 0 And voteBlockTill >= game.Data.Round Then mayVote = False
                        If mayVote = True Then
                            ' A leader who may vote but has role 0 or below, or role 12, gets
                            ' neither a vote nor a log line.
                            If role > 0 And Not (role = 12) Then
                                ' A leader with a faction in column 13 votes for it directly,
                                ' without any scoring.
                                If leaderFaction > 0 Then
                                    Dim voteWeight As Integer = 1
                                    ' In cabinet-only mode a vote weighs leader power + 20, so
                                    ' power 35 gives 55.
                                    If cabinetOnly = True Then voteWeight = leaderPower + 20
                                    totalInfluence += voteWeight
                                    leaderVotes.AddWeight(leaderFaction, voteWeight, 0, 0, 0, 0, 0, True, False, False)
                                    Dim factionName As String = game.Data.StringListObj(origVoteBlockDiplo).GetData(0, leaderFaction, 4)
                                    If preview = False Then AddLeaderLog(charId, "Voted " & factionName & ".")
                                Else
                                    Dim bestFaction As Integer = 0
                                    ' bestScore starts at -999, so a faction can still win with a
                                    ' negative score after the modifiers.
                                    Dim bestScore As Integer = -999
                                    For q = 0 To game.Data.StringListObj(origVoteBlockDiplo).Length
                                        Dim factionId As Integer = CInt(Val(game.Data.StringListObj(origVoteBlockDiplo).Data(q, 0)))
                                        Dim factionRegId As Integer = CInt(Val(game.Data.StringListObj(origVoteBlockDiplo).Data(q, 3)))
                                        If factionRegId = regid Then
                                            Dim factionDynasty As Integer = CInt(Val(game.Data.StringListObj(origVoteBlockDiplo).Data(q, 6)))
                                            ' A leader without a faction votes for the
                                            ' best-scoring faction. The score is similarity × 10
                                            ' plus 30–59 random points, scaled by the leader
                                            ' bonus, then by the civil or military modifier in
                                            ' percent, and tripled when the dynasty asset is
                                            ' present. Ties keep the earlier faction. With no
                                            ' faction of this regime, no vote is cast.
                                            Dim score As Integer = Helper_GetSimilarityWithFaction(charId, factionId)
                                            score *= 10
                                            score += DrawMod.RandyNumber.Next(10, 40) + 20
                                            ' Index 5 is the event value plus the leader swing
                                            ' bonus.
                                            score = CInt(score * (eventsBonus.FindData(factionId, 5) + 100) / 100.0)
                                            Dim civilModifier As Integer = CInt(Val(game.Data.StringListObj(cult_Profile).GetData2(0, factionId, 1, 6, 2)))
                                            Dim militaryModifier As Integer = CInt(Val(game.Data.StringListObj(cult_Profile).GetData2(0, factionId, 1, 7, 2)))
                                            ' Score 100 with military modifier 20 becomes 120, and
                                            ' with -20 becomes 80. Other roles use the civil
                                            ' modifier from column 6 in the same way.
                                            If role = 4 Or role = 5 Or role = 6 Or role = 8 Then
                                                If militaryModifier > 0 Then
                                                    score += CInt(score * militaryModifier / 100.0)
                                                ElseIf militaryModifier < 0 Then
                                                    score -= CInt(score * Math.Abs(militaryModifier) / 100.0)
                                                End If
                                            ElseIf civilModifier > 0 Then
                                                score += CInt(score * civilModifier / 100.0)
                                            ElseIf civilModifier < 0 Then
                                                score -= CInt(score * Math.Abs(civilModifier) / 100.0)
                                            End If
                                            If Helper_HasDynastySSFasset(factionDynasty, 100931, -1) > 0 Then
                                                score *= 3
                                            End If
                                            If score > bestScore Then
                                                bestScore = score
                                                bestFaction = factionId
                                            End If
                                        End If
                                    Next
                                    ' Faction id 0 never receives a vote.
                                    If bestFaction > 0 Then
                                        Dim voteWeight As Integer = 1
                                        If cabinetOnly = True Then voteWeight = leaderPower + 20
                                        Dim factionName As String = game.Data.StringListObj(origVoteBlockDiplo).GetData(0, bestFaction, 4)
                                        If preview = False Then AddLeaderLog(charId, "Voted " & factionName & ".")
                                        leaderVotes.AddWeight(bestFaction, voteWeight, 0, 0, 0, 0, 0, True, False, False)
                                    End If
                                End If
                            End If
                        ElseIf preview = False Then
                            AddLeaderLog(charId, "Was not allowed to vote.")
                        End If
                    End If
                Next
                ' The pool is based on leader weight before any feudal points are added, so adding
                ' them does not enlarge it.
                Dim totalLeaderWeight As Integer = leaderVotes.totalWeight()
                If Helper_PolticsEnabled() = True And conductListVote = True Then
                    ' Values below 0 are raised to 0, so only a feudalLevel of 1 or more opens the
                    ' pool.
                    Dim feudalLevel As Integer = Math.Max(0, CInt(Val(DrawMod.TGame.Data.StringListObj(origCurrentRulers).GetData2(0, regid, 1, "feudalLevel", 2))))
                    If feudalLevel >= 1 Then
                        Dim fiefPopulace As SimpleList = New SimpleList
                        For z = 0 To game.Data.StringListObj(origVoteBlockDiplo).Length
                            Dim factionId As Integer = CInt(Val(game.Data.StringListObj(origVoteBlockDiplo).Data(z, 0)))
                            Dim factionRegId As Integer = CInt(Val(game.Data.StringListObj(origVoteBlockDiplo).Data(z, 3)))
                            Dim fiefFlag As Integer = CInt(Val(game.Data.StringListObj(origVoteBlockDiplo).Data(z, 16)))
                            ' Fief populace counts population plus workers of every place
                            ' whose dynasty equals the faction id. Only factions with column
                            ' 16 above 0 are counted.
                            If factionRegId = regid And fiefFlag > 0 Then
                                Dim fiefTotal As Integer = 0
                                For q = 0 To game.Data.StringListObj(origHistChar).Length
                                    Dim popId As Integer = CInt(Val(game.Data.StringListObj(origHistChar).Data(q, 0)))
                                    Dim popRegId As Integer = CInt(Val(game.Data.StringListObj(origHistChar).Data(q, 8)))
                                    If popRegId = regid Then
                                        Dim dynasty As Integer = CInt(Val(game.Data.StringListObj(origChar).GetData2(0, popId, 1, "dynasty", 2)))
                                        If dynasty = factionId Then
                                            Dim popCount As Integer = CInt(Val(game.Data.StringListObj(origChar).GetData2(0, popId, 1, "pop", 2)))
                                            Dim workerCount As Integer = CInt(Val(game.Data.StringListObj(origChar).GetData2(0, popId, 1, "worker", 2)))
                                            fiefTotal += popCount
                                            fiefTotal += workerCount
                                        End If
                                    End If
                                Next
                                ' A faction with column 16 above 0 gets an entry even when its
                                ' fief total is 0.
                                fiefPopulace.Add(factionId, fiefTotal, 0, 0, 0, 0, 0, True, False)
                            End If
                        Next
                        fiefPopulace.PercentifyReal1000s()
                        ' Only factions that already hold leader votes receive feudal points. The
                        ' fief share of a faction with no leader votes adds nothing.
                        For q = 0 To leaderVotes.Counter
                            ' The feudal pool is a third of all leader weight, rounded up,
                            ' split by each faction's per-thousand share of fief populace. A
                            ' weight of 12 gives a pool of 4, and a share of 500 gives 2
                            ' points at 50%.
                            Dim feudalPool As Integer = CInt(Math.Ceiling(totalLeaderWeight * 0.333))
                            Dim fiefShare As Integer = fiefPopulace.FindWeight(leaderVotes.Id(q), -1, -1, -1, -1, -1)
                            Dim feudalPts As Integer = CInt(feudalPool * fiefShare / 1000.0)
                            Dim fiefPercent As Integer = CInt(fiefShare / 10)
                            leaderVotes.Weight(q) += feudalPts
                            leaderDetails(leaderVotes.Id(q)) &= "Feudal Code gives +" & feudalPts.ToString & " Support Score Pts because " & fiefPercent.ToString & "% of Total Fief Populace controlled." & vbNewLine
                        Next
                    End If
                End If
                ' Each faction's total, feudal points included, goes into its leader details.
                If Helper_PolticsEnabled() = True Then
                    For q = 0 To leaderVotes.Counter
                        leaderDetails(leaderVotes.Id(q)) &= "Leader Support Bonus is at: " & leaderVotes.Weight(q).ToString & " Support Score Pts." & vbNewLine
                    Next
                Else
                    For q = 0 To leaderVotes.Counter
                        leaderDetails(leaderVotes.Id(q)) &= "Leader Support Bonus is at: " & leaderVotes.Weight(q).ToString & " Support Score Pts." & vbNewLine
                    Next
                End If
                ' totalInfluence already holds the weights of leaders who voted for their own
                ' faction, so its sum here serves only the positive check below.
                For q = 0 To leaderVotes.Counter
                    totalInfluence += leaderVotes.Weight(q)
                Next
                If totalInfluence > 0 Then
                    leaderVotes.ReverseSort()
                    ' Cabinet-only mode heads the list as influence, and normal mode as votes,
                    ' matching the weights: power + 20 against one per leader.
                    If cabinetOnly = False Then VotingText &= vbNewLine
                    If cabinetOnly = True Then VotingText &= "Influence wielded by your Cabinet members: " & vbNewLine
                    If cabinetOnly = False Then VotingText &= "Votes cast by your Leaders: " & vbNewLine
                    For q = 0 To leaderVotes.Counter
                        If leaderVotes.Weight(q) > 0 Then
                            ' Leader votes enter the block unscaled, one per leader or power + 20
                            ' in cabinet mode.
                            Dim votes As Integer = leaderVotes.Weight(q)
                            votingBlocksList(x).Add(leaderVotes.Id(q), votes, 0, 0, 0, 0, 0, True, False)
                            Dim factionName As String = game.Data.StringListObj(origVoteBlockDiplo).GetData(0, leaderVotes.Id(q), 4)
                            If game.Data.Round > 1 Then
                                If majorityPercentAreHappy.FindData(leaderVotes.Id(q), 1) = 1 Then
                                    factionName &= " (Maj)"
                                Else
                                    factionName &= " (Min)"
                                End If
                            End If
                            VotingText = VotingText & "• <<" & factionName & "(l);Leader Match Details;" & leaderDetails(leaderVotes.Id(q)) & ">> gets " & votes.ToString
                            If cabinetOnly = True Then VotingText &= " Influence Points." & vbNewLine
                            If cabinetOnly = False Then VotingText &= " vote(s)." & vbNewLine
                        End If
                    Next
                    VotingText &= vbNewLine
                End If
            End If
        Next

        VotingText &= "Final results:" & vbNewLine
        Dim totalValue As SimpleList = New SimpleList
        ' With voteSystem 1, every block is rescaled to a total of about 100, so each block
        ' counts equally. Otherwise blocks are added in their own units: hundreds of people,
        ' strength points, and single leader votes or influence.
        If voteSystem = 1 Then
            For q = 1 To 4
                totalInfluence = 0
                For w = 0 To votingBlocksList(q).Counter
                    totalInfluence += votingBlocksList(q).Weight(w)
                Next
                If totalInfluence > 0 Then
                    ' Population votes of 300 and 100 total 400 and are scaled to 75 and 25. A
                    ' block with a single faction becomes 100. Each weight is rounded on its own,
                    ' so a block can end at 99 or 101.
                    Dim blockScale As Single = CSng(100 / totalInfluence)
                    For w = 0 To votingBlocksList(q).Counter
                        votingBlocksList(q).Weight(w) = CInt(votingBlocksList(q).Weight(w) * blockScale)
                    Next
                End If
            Next
        End If

        For q = 1 To 4
            For w = 0 To votingBlocksList(q).Counter
                ' Entries of all four blocks are gathered by faction id into totalValue. The final
                ' percentages are shares of this combined total.
                totalValue.AddWeight(votingBlocksList(q).Id(w), votingBlocksList(q).Weight(w), 0, 0, 0, 0, 0, True, False, False)
            Next
        Next

        totalInfluence = 0
        For q = 0 To totalValue.Counter
            totalInfluence += totalValue.Weight(q)
        Next

        Dim totalValue2 As SimpleList = New SimpleList
        ' The copy is sorted, so totalValue keeps its insertion order.
        totalValue2 = totalValue.Clone()
        totalValue2.ReverseSort()

        ' This is the excess of the rounded shares over 100. The loop below takes one point
        ' from the second-placed faction and, if the excess was 2 or more, one from the third.
        ' The winner is never reduced, and at most two points are removed.
        Dim faultPercent As Integer = 0
        Dim percentSum As Integer
        For q = 0 To totalValue2.Counter
            ' Weights 336, 336 and 328 of 1000 round to 34, 34 and 33, which sum to 101. The
            ' excess of 1 takes a point from the second faction, so the result is 34, 33 and 33.
            Dim votePercent As Integer = CInt(totalValue2.Weight(q) * 100 / totalInfluence)
            percentSum += votePercent
        Next
        If percentSum > 100 Then faultPercent = percentSum - 100

        Dim winnerText As String
        For q = 0 To totalValue2.Counter
            Dim votePercent As Integer = CInt(totalValue2.Weight(q) * 100 / totalInfluence)
            If q > 0 And faultPercent > 0 Then
                faultPercent -= 1
                If faultPercent > 0 Then faultPercent = 1
                votePercent -= 1
            End If
            ' Column 11 holds the faction's share. The next election reads it at the start to
            ' split majority from minority. For human regimes with politics it is also the
            ' loyalty input of the support score.
            If preview = False Then game.Data.StringListObj(origVoteBlockDiplo).SetData(0, totalValue2.Id(q), 11, votePercent, False)
            Dim factionName As String = game.Data.StringListObj(origVoteBlockDiplo).GetData(0, totalValue2.Id(q), 4)
            If game.Data.Round > 1 Then
                If majorityPercentAreHappy.FindData(totalValue2.Id(q), 1) = 1 Then
                    factionName &= " (Old Majority)"
                Else
                    factionName &= " (Old Minority)"
                End If
            End If
            VotingText = VotingText & factionName & " " & votePercent.ToString & "% of the vote." & vbNewLine
            ' After ReverseSort, q = 0 is the top faction, so winnerText names the winner with its
            ' corrected share.
            If q = 0 Then winnerText = factionName & " won the elections with " & votePercent.ToString & "% of the vote."
            ' These rows use the corrected percent also stored in column 11. The name is read
            ' again so the row carries no Old Majority or Old Minority tag.
            If preview = False And CInt(Val(game.Data.Designer)) >= 234 Then
                factionName = game.Data.StringListObj(origVoteBlockDiplo).GetData(0, totalValue2.Id(q), 4)
                game.Data.StringListObj(origRound).AddRowWithDataFast("Political Polls", game.Data.Turn.ToString, factionName, game.Data.Round.ToString, votePercent.ToString)
            End If
        Next

        ' This allows at most one poll per turn and round: rows are added only when no faction
        ' already has one. These rows use the uncorrected percentages.
        If previewForPoll = True And game.Data.RegimeObj(useRegNr).AI = False And CInt(Val(game.Data.Designer)) >= 234 Then
            origRound = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(iDB, 292, 0, 0))
            Dim pollExists As Boolean = False
            For q = 0 To totalValue2.Counter
                Dim factionName As String = game.Data.StringListObj(origVoteBlockDiplo).GetData(0, totalValue2.Id(q), 4)
                ' GetData4 matches the Political Polls label, the turn, the faction name and the
                ' round in columns 0 to 3 and reads column 4. Only a value above 0 counts, so a
                ' faction polled at 0% does not block new rows.
                Dim existing As Integer = CInt(Val(game.Data.StringListObj(origRound).GetData4(0, "Political Polls", 1, game.Data.Turn.ToString, 2, factionName, 3, game.Data.Round.ToString, 4)))
                If existing > 0 Then pollExists = True
            Next
            If pollExists = False Then
                For q = 0 To totalValue2.Counter
                    Dim votePercent As Integer = CInt(totalValue2.Weight(q) * 100 / totalInfluence)
                    Dim factionName As String = game.Data.StringListObj(origVoteBlockDiplo).GetData(0, totalValue2.Id(q), 4)
                    game.Data.StringListObj(origRound).AddRowWithDataFast("Political Polls", game.Data.Turn.ToString, factionName, game.Data.Round.ToString, votePercent.ToString)
                Next
            End If
        End If

        ' After a real AI election, every voted faction's event value is halved, and the
        ' winner's column 12 goes to the regime's row in origTurn.
        If game.Data.RegimeObj(useRegNr).AI = True And preview = False AndAlso game.Data.StringListObj(origVoteBlockDiplo).Width >= 13 Then
            For q = 0 To totalValue2.Counter
                Dim halfValue As Integer = CInt(Val(game.Data.StringListObj(origVoteBlockDiplo).GetData(0, totalValue2.Id(q), 13)))
                ' CInt rounds halves to even, so 7 becomes 4 and 5 becomes 2.
                game.Data.StringListObj(origVoteBlockDiplo).SetData(0, totalValue2.Id(q), 13, CInt(halfValue / 2), False)
            Next
            Dim winnerLeader As Integer = CInt(Val(game.Data.StringListObj(origVoteBlockDiplo).GetData(0, totalValue2.Id(0), 12)))
            ' The winner's column 12 is written to column 13 of the regime's row in origTurn.
            game.Data.StringListObj(origTurn).SetData(0, regid, 13, winnerLeader, False)

            'delete current leader
            Dim oldLeader As Integer = CInt(Val(game.Data.StringListObj(origCharDiplo).GetData2(5, regid, 6, 11, 0)))
            ' The regime's current leader is the origCharDiplo row with column 5 equal to
            ' regid and role 11. It drops to role 1 with column 7 set to 0 before the winner's
            ' column 6 character gets role 11.
            If oldLeader > 0 Then
                game.Data.StringListObj(origCharDiplo).SetData(0, oldLeader, 6, 1, False)
                game.Data.StringListObj(origCharDiplo).SetData(0, oldLeader, 7, 0, False)
            End If
            'setCurrentLeader
            Dim newLeader As Integer = CInt(Val(game.Data.StringListObj(origVoteBlockDiplo).GetData(0, totalValue2.Id(0), 6)))
            game.Data.StringListObj(origCharDiplo).SetData(0, newLeader, 6, 11, False)
            game.Data.StringListObj(origCharDiplo).SetData(0, newLeader, 7, regid, False)
        End If

        'create Election Report
        If game.Data.RegimeObj(useRegNr).AI = False And preview = False Then
            ' IO_AddClear, IO_AddText and IO_AddStamp build the report in this order. CheckKey
            ' then reads FINALTEXT back from the SE_IO list through origIO.
            IO_AddClear()

            Dim reportTitle As String = "Election Results"
            ' introNr from Helper_TextIntro is passed into IO_AddText, and Helper_TextExtro adds
            ' the closing text to the body.
            Dim introNr As Integer = Helper_TextIntro(reportTitle, 0, -1, 0)
            Dim greeting As String = "It's a pleasure to announce you..."
            Dim reportText As String = "Sir," & vbNewLine & vbNewLine & greeting & vbNewLine & "the results of the election:" & vbNewLine & vbNewLine & VotingText

            reportText &= vbNewLine
            reportText &= Helper_TextExtro(0, -1)

            IO_AddText(reportText, 0, introNr, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

            Dim interfaceId As Integer = 24001
            Dim stampRow As Integer = 1
            Dim posX As Integer = 10
            Dim posY As Integer = 20
            IO_AddStamp(1, -35, -35)
            reportText = CheckKey(origIO, "FINALTEXT", 0, 0)
            reportText = "[element][type]layout[/type][w]35[/w][h]35[/h][/element]" & reportText
            ' The report row goes into origPresent with the interface id, the position, the title
            ' and the composed text, prefixed by a 35 by 35 layout element.
            game.Data.StringListObj(origPresent).AddRowWithData(interfaceId.ToString, "3", posX.ToString, posY.ToString, reportTitle, "0", "0", "-1", reportText, "0", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
            'create Leader Change Cinematic if not round 1
            If game.Data.Round > 1 Then
                ' The next cinematic number is the highest value in column 0 divided by 10,
                ' rounded, plus 1, and at least 1. A highest value of 47 gives 6.
                Dim cinematicList As Integer = game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(971)))
                Dim cinematicNr As Integer = game.Data.StringListObj(cinematicList).GetHighestValue(0, False)
                ' A highest value of 0 or less gives 0, then 1. A highest value of 5 gives
                ' CInt(0.5) = 0, then 1, because halves round to even.
                If cinematicNr < 1 Then cinematicNr = 0
                cinematicNr = CInt(cinematicNr / 10)
                If cinematicNr < 0 Then cinematicNr = 0
                cinematicNr += 1
                If cinematicNr < 1 Then cinematicNr = 1
                ' winnerText comes from the final results loop, and tempS1 is reused to carry the
                ' cinematic text.
                tempS1 = "Elections have been held and " & winnerText
                Helper_AddCinematic(cinematicNr, "Election results", tempS1, "", "shadow/complex1/101a.jpg", 3, -1, Nothing, -1, -1, "", "")
            End If
        End If

        If preview = False AndAlso origTempInstallations > -1 Then
            ' The loop runs backwards so RemoveRow does not shift rows still to be checked.
            ' The copied rows of this regime are what the next election compares against for
            ' its swing bonuses.
            For q = game.Data.StringListObj(origTempInstallations).Length To 0 Step -1
                If CInt(Val(game.Data.StringListObj(origTempInstallations).Data(q, 0))) = regid Then
                    game.Data.StringListObj(origTempInstallations).RemoveRow(q)
                End If
            Next
            For q = 0 To game.Data.StringListObj(origCurrentRulers).Length
                If CInt(Val(game.Data.StringListObj(origCurrentRulers).Data(q, 0))) = regid Then
                    ' Columns 1 and 2 are copied under regid, so the next election's GetData2
                    ' calls on popSup, workerSup, soldiersMorale and espritDeCorps find them.
                    game.Data.StringListObj(origTempInstallations).AddRowWithData(regid.ToString, game.Data.StringListObj(origCurrentRulers).Data(q, 1), game.Data.StringListObj(origCurrentRulers).Data(q, 2))
                End If
            Next
        End If

        If preview = False Then
            ' voteLast is set only for real elections.
            voteLast = game.Data.Round
            ' Because this write happens only here, previews and polls leave voteLast unchanged.
            game.Data.StringListObj(origCurrentRulers).SetData2(0, regid, 1, "voteLast", 2, voteLast, True)
            game.Data.StringListObj(origCurrentRulers).GetData2(0, regid, 1, "landslideFactionId", 0)
        End If

    End Sub

End Class
