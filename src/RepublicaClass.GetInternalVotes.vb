' Simulates an internal faction vote in the current regime. Each active member of the chosen
' faction, or of every faction when facId is -1, scores every other active member of their own
' faction and backs the highest scorer. A score combines a capped personal-compatibility term with
' seniority, ideology, suitability, standing-rank and patronage terms, each weighted by regime and
' faction variables read from string lists. Per-voter picks and their explanation text are cached
' on the class for the current game, round and turn, so repeated calls within a turn reuse earlier
' picks. The method appends that text to logS and returns either the full tally or one candidate's
' votes, as a raw count or as a percentage of eligible voters.
Partial Public Class RepublicaClass

    ''' <summary>
    ''' logS is both input and output, and each voter's explanation is appended to it. forCharId
    ''' selects the candidate whose votes are returned and whose support is logged. specialMode 1
    ''' switches the log to raw score breakdowns, and specialMode is also part of the cache key.
    ''' With forCharId -1 and allChars set, the whole tally list is returned instead.
    ''' </summary>
    Public Function GetInternalVotes(ByRef logS As String, facId As Integer, forCharId As Integer, Optional notPercentified As Boolean = False, Optional specialMode As Integer = -1, Optional allChars As Boolean = False) As SimpleList
        Dim voterId, voterFacId, voterRegimeId, voterActive As Integer
        Dim candidateId, candidateFacId, candidateActive As Integer
        Dim suitabilityList, voteList As SimpleList
        Dim compuLevel As Integer
        Dim dataLib As String
        Dim democracyBonus, leaderCharId As Integer
        Dim isSpecialFaction As Boolean
        Dim feudalLevel, row, row2, oligarchyScore As Integer
        Dim regimeId As Integer
        Dim result As New SimpleList()
        Dim tempNr1, tempNr2, tempNr3 As Integer
        Dim pctSsr, pctPatr, total, voterCount As Integer
        Dim voteLog As String
        Dim foundInCache As Boolean
        Dim candidateList As SimpleList
        Dim compareId1, compareId2 As Integer
        Dim voterSsRank, voterSsWeight, candidateSsRank As Integer
        Dim candidateTraitB, candidateTraitA As Integer
        Dim score, penalty, personalScore, seniorityScore, ideologyScore As Integer
        Dim suitabilityScore, ssrScore, patronageScore As Integer
        Dim patronage1, patronage2 As Integer
        Dim syndicFacId As Integer
        Dim voterFirstName, voterLastName, candidateFirstName, candidateLastName As String
        Dim altVoterFirstName, altVoterLastName As String

        ' A null log becomes an empty string so the later concatenations always start from a
        ' value.
        If IsNothing(logS) Then
            logS = ""
        End If
        dataLib = "SE_Data"
        ' The cache holds votes for one game, round and turn only. As soon as any of the three
        ' differs from the current state it is replaced by an empty list, so picks from an earlier
        ' turn are never reused.
        If Not IsNothing(cacheInternalVotes) AndAlso (Not cacheInternalVoteGameId = game.Data.GameID Or Not cacheInternalVoteRound = game.Data.Round Or Not cacheInternalVoteTurn = game.Data.Turn) Then
            cacheInternalVotes = New SimpleStringList()
        End If
        ' Each table is located by data library name and number and resolved to an index into
        ' game.Data.StringListObj. All later lookups go through these indexes.
        Dim factionListId As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(dataLib, 200, 0, 0))
        Dim regimeVarListId As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(dataLib, 210, 0, 0))
        Dim factionVarListId As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(dataLib, 202, 0, 0))
        Dim characterListId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 196, 0, 0))
        Dim characterTraitListId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 376, 0, 0))
        regimeId = game.Data.RegimeObj(game.Data.Turn).id
        Dim characterVarListId As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 340, 0, 0))
        Dim relationListId As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Politics", 593, 0, 0))
        Dim regimeOptionListId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(dataLib, 388, 0, 0))

        Dim hasVirtusOption As Boolean = False
        Dim hasMeritOption As Boolean = False
        ' The regime option list is searched for this regime in two option rows. A result above -1
        ' means the row exists and turns the option on. These two flags choose which formulas
        ' weight seniority, ideology, suitability and patronage below.
        tempNr1 = CInt(Val(game.Data.StringListObj(regimeOptionListId).FindRow2(1, 11, 0, regimeId)))
        tempNr2 = CInt(Val(game.Data.StringListObj(regimeOptionListId).FindRow2(1, 28, 0, regimeId)))
        If tempNr1 > -1 Then
            hasVirtusOption = True
        End If
        If tempNr2 > -1 Then
            hasMeritOption = True
        End If
        ' Regime-wide modifiers are read by name. Virtus is applied as a fraction of 1000 in the
        ' seniority and patronage terms and picks the ideology tier. The other three scale the
        ' ideology, suitability, standing-rank and patronage terms.
        Dim virtus As Integer = CInt(Val(game.Data.StringListObj(regimeVarListId).GetData2(0, regimeId, 1, "virtus", 2)))
        compuLevel = CInt(Val(game.Data.StringListObj(regimeVarListId).GetData2(0, regimeId, 1, "compuLevel", 2)))
        feudalLevel = CInt(Val(game.Data.StringListObj(regimeVarListId).GetData2(0, regimeId, 1, "feudalLevel", 2)))
        oligarchyScore = CInt(Val(game.Data.StringListObj(regimeVarListId).GetData2(0, regimeId, 1, "oligarchyScore", 2)))
        isSpecialFaction = False
        ' A positive value in column 16 of the faction's row marks it as special, which raises
        ' patronage and enables a heavy trait penalty later. Column 6 holds the faction leader,
        ' who gets a small score bonus.
        If CInt(Val(game.Data.StringListObj(factionListId).GetData(0, facId, 16))) > 0 Then
            isSpecialFaction = True
        End If
        leaderCharId = CInt(Val(game.Data.StringListObj(factionListId).GetData(0, facId, 6)))
        ' A faction democracy of 4 or more yields a bonus of democracy minus 3, so 4 gives 1 and 6
        ' gives 3. Lower values give no bonus.
        democracyBonus = 0
        tempNr1 = CInt(Val(game.Data.StringListObj(factionVarListId).GetData2(0, facId, 1, "democracy", 2)))
        If tempNr1 >= 4 Then
            democracyBonus = tempNr1 - 3
        End If
        ' suitabilityList memoises each candidate's suitability rating for this call, since every
        ' voter re-scores the same candidates. voteList collects the tally keyed by character id.
        suitabilityList = New SimpleList()
        voteList = New SimpleList()
        voterCount = 0

        ' Voters must belong to the current regime and either to facId or, when facId is -1, to
        ' any faction with an id above 0.
        For row = 0 To game.Data.StringListObj(characterListId).Length
            voterFacId = CInt(Val(game.Data.StringListObj(characterListId).Data(row, 13)))
            voterRegimeId = CInt(Val(game.Data.StringListObj(characterListId).Data(row, 5)))
            If voterRegimeId = regimeId AndAlso (facId = voterFacId Or (facId = -1 And voterFacId > 0)) Then
                ' voterCount includes inactive members too, so they lower a candidate's percentage
                ' even though they cast no vote.
                voterCount += 1
                voterId = CInt(Val(game.Data.StringListObj(characterListId).Data(row, 0)))
                ' Every eligible voter is entered once with weight 0, so the tally lists all
                ' faction members even if nobody votes for them.
                If voteList.FindNr(voterId, -1, -1, -1, -1, -1) = -1 Then
                    voteList.AddWeight(voterId, 0, 0, 0, 0, 0, 0, True, False, False)
                End If
                voterActive = CInt(Val(game.Data.StringListObj(characterListId).Data(row, 6)))
                If voterActive > 0 Then
                    voteLog = ""
                    foundInCache = False
                    ' A cached pick is reused only when voter, faction, specialMode and forCharId
                    ' all match, because the stored log text depends on forCharId and specialMode.
                    If Not IsNothing(cacheInternalVotes) AndAlso cacheInternalVoteGameId = game.Data.GameID AndAlso cacheInternalVoteRound = game.Data.Round AndAlso cacheInternalVoteTurn = game.Data.Turn Then
                        For row2 = 0 To cacheInternalVotes.Counter
                            If cacheInternalVotes.Data1(row2) = voterId AndAlso cacheInternalVotes.Data2(row2) = facId AndAlso cacheInternalVotes.Data3(row2) = specialMode AndAlso cacheInternalVotes.Data5(row2) = forCharId Then
                                voteLog = cacheInternalVotes.Id(row2)
                                ' Data4 holds the cached pick and Id holds its log text. The pick
                                ' is credited with one vote, just as a fresh computation would
                                ' credit it.
                                voteList.AddWeight(cacheInternalVotes.Data4(row2), 1, 0, 0, 0, 0, 0, True, False, False)
                                foundInCache = True
                                Exit For
                            End If
                        Next
                    End If
                    If Not foundInCache Then
                        candidateList = New SimpleList()
                        ' Candidates are drawn from the voter's own faction, not from facId. With
                        ' facId -1, each voter therefore only chooses within their own faction.
                        For row2 = 0 To game.Data.StringListObj(characterListId).Length
                            candidateId = CInt(Val(game.Data.StringListObj(characterListId).Data(row2, 0)))
                            candidateFacId = CInt(Val(game.Data.StringListObj(characterListId).Data(row2, 13)))
                            If voterFacId = candidateFacId Then
                                If candidateId <> voterId Then
                                    candidateActive = CInt(Val(game.Data.StringListObj(characterListId).Data(row2, 6)))
                                    If candidateActive > 0 Then
                                        ' FindRow2 gives a row above -1 when the candidate has the
                                        ' trait. Trait B softens the personal penalty and boosts
                                        ' the final score, while trait A cuts the score sharply in
                                        ' special factions.
                                        candidateTraitA = CInt(Val(game.Data.StringListObj(characterTraitListId).FindRow2(0, candidateId, 1, 100902)))
                                        candidateTraitB = CInt(Val(game.Data.StringListObj(characterTraitListId).FindRow2(0, candidateId, 1, 100971)))
                                        ' Each score starts at 100. The personal term subtracts a
                                        ' compatibility penalty built from five character columns
                                        ' of voter and candidate.
                                        score = 100
                                        penalty = 0
                                        compareId1 = voterId
                                        compareId2 = candidateId
                                        tempNr1 = CInt(Val(game.Data.StringListObj(characterListId).GetData(0, compareId1, 45)))
                                        tempNr2 = CInt(Val(game.Data.StringListObj(characterListId).GetData(0, compareId2, 45)))
                                        ' Max minus (max minus min) equals the smaller of the two
                                        ' values, so this adds half of the lower column-45 value,
                                        ' never below 0. Voter 40 and candidate 60 add 20.
                                        tempNr3 = CInt(Math.Max(0, Math.Max(tempNr1, tempNr2) - (Math.Max(tempNr1, tempNr2) - Math.Min(tempNr1, tempNr2))) / 2)
                                        penalty += tempNr3
                                        tempNr1 = CInt(Val(game.Data.StringListObj(characterListId).GetData(0, compareId1, 46)))
                                        tempNr2 = CInt(Val(game.Data.StringListObj(characterListId).GetData(0, compareId2, 46)))
                                        ' Only a voter value above the candidate's counts here.
                                        ' Voter 70 and candidate 50 add 10, while the reverse adds
                                        ' nothing.
                                        tempNr3 = CInt(Math.Max(0, tempNr1 - tempNr2) / 2)
                                        penalty += tempNr3
                                        tempNr1 = CInt(Val(game.Data.StringListObj(characterListId).GetData(0, compareId1, 47)))
                                        tempNr2 = CInt(Val(game.Data.StringListObj(characterListId).GetData(0, compareId2, 47)))
                                        ' Same form as column 45 but not halved: the lower of the
                                        ' two column-47 values is added in full.
                                        tempNr3 = Math.Max(0, Math.Max(tempNr1, tempNr2) - (Math.Max(tempNr1, tempNr2) - Math.Min(tempNr1, tempNr2)))
                                        penalty += tempNr3
                                        tempNr1 = CInt(Val(game.Data.StringListObj(characterListId).GetData(0, compareId1, 48)))
                                        tempNr2 = CInt(Val(game.Data.StringListObj(characterListId).GetData(0, compareId2, 48)))
                                        tempNr3 = Math.Max(0, tempNr1 - tempNr2)
                                        penalty += tempNr3
                                        tempNr1 = CInt(Val(game.Data.StringListObj(characterListId).GetData(0, compareId1, 29)))
                                        tempNr2 = CInt(Val(game.Data.StringListObj(characterListId).GetData(0, compareId2, 29)))
                                        ' Column 29 counts in the opposite direction: the
                                        ' candidate's excess over the voter adds half of that
                                        ' excess.
                                        tempNr3 = CInt(Math.Max(0, tempNr2 - tempNr1) / 2)
                                        penalty += tempNr3
                                        ' The raw penalty is quartered and scaled by the voter's
                                        ' column-47 value as a percentage, so raw 80 with voter 50
                                        ' becomes 80/4 × 0.5 = 10. A raw penalty of 0 or 1 is left
                                        ' as it is. The result is then capped at 50 and quartered
                                        ' again for trait B.
                                        tempNr1 = CInt(Val(game.Data.StringListObj(characterListId).GetData(0, compareId1, 47)))
                                        If penalty > 1 Then
                                            penalty = CInt(penalty / 4 * (tempNr1 / 100))
                                        End If
                                        If penalty > 50 Then
                                            penalty = 50
                                        End If
                                        If candidateTraitB > -1 Then
                                            penalty = CInt(penalty / 4)
                                        End If
                                        score -= penalty
                                        ' personalScore keeps 100 minus the penalty for the log
                                        ' breakdown, before the other terms are added.
                                        personalScore = score

                                        ' With the virtus option, the seniority rank is scaled by
                                        ' virtus per mille, so virtus 600 keeps 60 percent.
                                        ' Without the option the rank is halved. Each CInt here
                                        ' rounds halves to even.
                                        tempNr1 = game.EventRelatedObj.Helper_GetCharacterSeniorityRanking(regimeId, candidateId, 0)
                                        If hasVirtusOption Then
                                            tempNr1 = CInt(tempNr1 * virtus / 1000)
                                        Else
                                            tempNr1 = CInt(tempNr1 / 2)
                                        End If
                                        seniorityScore = tempNr1
                                        score += tempNr1

                                        ' Ideology starts as ten times the candidate's similarity
                                        ' to the voter's faction. With the virtus option, high
                                        ' virtus shrinks it to as little as half and low virtus
                                        ' enlarges it up to 1.66 times. Otherwise a positive
                                        ' oligarchy score removes 3 percent per point, up to all
                                        ' of it; failing both, the value is halved.
                                        tempNr1 = game.EventRelatedObj.Helper_GetSimilarityWithFaction(candidateId, voterFacId)
                                        tempNr1 *= 10
                                        If hasVirtusOption Then
                                            If virtus > 900 Then
                                                tempNr1 = CInt(tempNr1 / 2)
                                            ElseIf virtus > 700 Then
                                                tempNr1 = CInt(tempNr1 * 0.55)
                                            ElseIf virtus > 600 Then
                                                tempNr1 = CInt(tempNr1 * 0.6)
                                            ElseIf virtus > 500 Then
                                                tempNr1 = CInt(tempNr1 * 0.8)
                                            ElseIf virtus > 400 Then
                                                tempNr1 *= 1
                                            ElseIf virtus > 300 Then
                                                tempNr1 = CInt(tempNr1 * 1.33)
                                            Else
                                                tempNr1 = CInt(tempNr1 * 1.66)
                                            End If
                                        ElseIf oligarchyScore > 0 Then
                                            tempNr2 = Math.Min(100, oligarchyScore * 3)
                                            tempNr1 = CInt(tempNr1 * (100 - tempNr2) / 100)
                                        Else
                                            tempNr1 = CInt(tempNr1 / 2)
                                        End If
                                        ' The democracy bonus adds (bonus+1)/4 of the term, so
                                        ' bonus 1 adds half and bonus 3 doubles it. A value of 40
                                        ' with bonus 2 becomes 40 + 30 = 70.
                                        If democracyBonus > 0 Then
                                            tempNr1 += CInt(tempNr1 * ((democracyBonus + 1) / 4))
                                        End If
                                        ideologyScore = tempNr1
                                        score += tempNr1
                                        ' With a positive compuLevel, similarity to the regime's
                                        ' syndic faction is added to ideology, at double weight
                                        ' when the voter belongs to that faction. Similarity 3 at
                                        ' level 2 adds 84 for such a voter and 42 for others.
                                        syndicFacId = Helper_GetSyndicFactionID(regimeId)
                                        If compuLevel > 0 Then
                                            tempNr1 = game.EventRelatedObj.Helper_GetSimilarityWithFaction(candidateId, syndicFacId)
                                            If syndicFacId = voterFacId Then
                                                tempNr1 *= 14 * compuLevel
                                            Else
                                                tempNr1 *= 7 * compuLevel
                                            End If
                                            score += tempNr1
                                            ideologyScore += tempNr1
                                        End If

                                        ' The suitability rating is computed once per candidate
                                        ' per call and reused from suitabilityList for later
                                        ' voters.
                                        If suitabilityList.FindNr(candidateId, -1, -1, -1, -1, -1) > -1 Then
                                            tempNr1 = suitabilityList.FindWeight(candidateId, -1, -1, -1, -1, -1)
                                        Else
                                            tempNr1 = game.EventRelatedObj.Helper_GetCharacterSuitabilityRating(candidateId, 6, -1)
                                            suitabilityList.Add(candidateId, tempNr1, 0, 0, 0, 0, 0, True, False)
                                        End If
                                        ' With the merit option, feudal regimes halve suitability
                                        ' and other regimes lose 3 percent per oligarchy point, up
                                        ' to all of it. Without the option only a third counts.
                                        If hasMeritOption Then
                                            If feudalLevel > 0 Then
                                                tempNr1 = CInt(tempNr1 / 2)
                                            Else
                                                tempNr2 = Math.Min(100, oligarchyScore * 3)
                                                tempNr1 = CInt(tempNr1 * (100 - tempNr2) / 100)
                                            End If
                                        Else
                                            tempNr1 = CInt(tempNr1 / 3)
                                        End If
                                        suitabilityScore = tempNr1
                                        score += tempNr1

                                        ' The standing-rank term is the candidate's rank minus the
                                        ' voter's, scaled by the voter's column-42 weight as a
                                        ' percentage, then raised twice by the oligarchy
                                        ' percentage. A difference of 10 at weight 100 with
                                        ' oligarchy 20 goes 10, 12, then 14. A negative difference
                                        ' lowers the score in the same way.
                                        candidateSsRank = CInt(Val(game.Data.StringListObj(characterVarListId).GetData2(0, candidateId, 1, "ssRank", 2)))
                                        voterSsWeight = CInt(Val(game.Data.StringListObj(characterListId).Data(row, 42)))
                                        voterSsRank = CInt(Val(game.Data.StringListObj(characterVarListId).GetData2(0, voterId, 1, "ssRank", 2)))
                                        tempNr1 = candidateSsRank - voterSsRank
                                        tempNr1 = CInt(tempNr1 * voterSsWeight / 100)
                                        tempNr1 += CInt(tempNr1 * oligarchyScore / 100)
                                        tempNr1 += CInt(tempNr1 * oligarchyScore / 100)
                                        ssrScore = tempNr1
                                        score += tempNr1

                                        ' Two relation values between candidate and voter are read
                                        ' from the politics relation list. The first grows by the
                                        ' oligarchy percentage, then by the share of virtus
                                        ' missing from 1000. The second is multiplied by feudal
                                        ' level plus one, which zeroes it at feudal level -1 or
                                        ' below, and a special faction multiplies it again by at
                                        ' least 2.
                                        patronage1 = CInt(Val(game.Data.StringListObj(relationListId).GetData2(0, candidateId, 1, voterId, 2)))
                                        patronage2 = CInt(Val(game.Data.StringListObj(relationListId).GetData2(0, candidateId, 1, voterId, 3)))
                                        patronage1 += CInt(patronage1 * oligarchyScore / 100)
                                        patronage1 += CInt(patronage1 * (1000 - virtus) / 1000)
                                        patronage2 *= Math.Max(0, feudalLevel + 1)
                                        If isSpecialFaction Then
                                            patronage2 *= Math.Max(2, feudalLevel + 1)
                                        End If
                                        ' The combined patronage is divided by 40, so 400 relation
                                        ' points are worth 10 score.
                                        tempNr1 = CInt((patronage1 + patronage2) / 40)
                                        patronageScore = tempNr1
                                        score += tempNr1

                                        ' Final multipliers apply to the whole score in this
                                        ' order. The floor of 2 keeps every active rival above the
                                        ' voter's self entry of weight 1.
                                        If isSpecialFaction And candidateTraitA > -1 Then
                                            score = CInt(score * 0.1)
                                        End If
                                        If leaderCharId = candidateId Then
                                            score = CInt(score * 1.05)
                                        End If
                                        If candidateTraitB > -1 Then
                                            score = CInt(score * 1.25)
                                        End If
                                        If score < 2 Then
                                            score = 2
                                        End If
                                        ' Data1 to Data5 hold the personal, ideology,
                                        ' suitability-plus-seniority, standing-rank and patronage
                                        ' terms, and the log reads them back in that order.
                                        candidateList.Add(candidateId, score, personalScore, ideologyScore, suitabilityScore + seniorityScore, ssrScore, patronageScore, True, False)
                                    End If
                                Else
                                    ' The voter's own row always matches here, so the list is
                                    ' never empty. At weight 1 with no breakdown, the self entry
                                    ' wins only when no other active member of the faction was
                                    ' scored.
                                    candidateList.Add(candidateId, 1, 0, 0, 0, 0, 0, True, False)
                                End If
                            End If
                        Next

                        If candidateList.Counter > -1 Then
                            ' After the sort, the code treats entry 0 as the voter's pick.
                            candidateList.ReverseSortHighSpeed(False)
                            tempNr1 = candidateList.Id(0)
                            ' Only a real pick of forCharId is logged. A weight of 1 marks a self
                            ' vote and is skipped.
                            If tempNr1 = forCharId And candidateList.Weight(0) > 1 Then
                                voterFirstName = game.Data.StringListObj(characterListId).Data(row, 3)
                                voterLastName = game.Data.StringListObj(characterListId).Data(row, 4)
                                candidateFirstName = game.Data.StringListObj(characterListId).GetData(0, tempNr1, 3)
                                candidateLastName = game.Data.StringListObj(characterListId).GetData(0, tempNr1, 4)
                                ' Percentages use absolute values so negative terms still show
                                ' their share, and total is floored at 1 against division by zero.
                                ' Pers 50, Ideo 30, Suit 20, SSR -10 and Patr 0 give a total of
                                ' 110 and shares of 45, 27, 18, 9 and 0 percent.
                                total = Math.Abs(candidateList.Data1(0)) + Math.Abs(candidateList.Data2(0)) + Math.Abs(candidateList.Data3(0)) + Math.Abs(candidateList.Data4(0)) + Math.Abs(candidateList.Data5(0))
                                If total < 1 Then
                                    total = 1
                                End If
                                tempNr1 = CInt(100 * Math.Abs(candidateList.Data1(0)) / total)
                                tempNr2 = CInt(100 * Math.Abs(candidateList.Data2(0)) / total)
                                tempNr3 = CInt(100 * Math.Abs(candidateList.Data3(0)) / total)
                                pctSsr = CInt(100 * Math.Abs(candidateList.Data4(0)) / total)
                                pctPatr = CInt(100 * Math.Abs(candidateList.Data5(0)) / total)
                                If specialMode = 1 Then
                                    voteLog = voteLog & "• Is FAVORITE of " & voterFirstName & " " & voterLastName & " at score: " & candidateList.Weight(0).ToString() & "." & vbCrLf
                                Else
                                    voteLog = voteLog & "• " & voterFirstName & " " & voterLastName & " votes for " & candidateFirstName & " " & candidateLastName & "." & vbCrLf
                                End If
                                ' Mode 1 lists raw values and omits terms that are zero or
                                ' negative. Other modes print the percentage line instead.
                                If specialMode = 1 Then
                                    voteLog &= "("
                                    If candidateList.Data1(0) > 0 Then
                                        voteLog = voteLog & "Pers=" & candidateList.Data1(0).ToString() & ". "
                                    End If
                                    If candidateList.Data2(0) > 0 Then
                                        voteLog = voteLog & "Ideo=" & candidateList.Data2(0).ToString() & ". "
                                    End If
                                    If candidateList.Data3(0) > 0 Then
                                        voteLog = voteLog & "Suit-Sen.=" & candidateList.Data3(0).ToString() & ". "
                                    End If
                                    If candidateList.Data4(0) > 0 Then
                                        voteLog = voteLog & "SSR=" & candidateList.Data4(0).ToString() & ". "
                                    End If
                                    If candidateList.Data5(0) > 0 Then
                                        voteLog = voteLog & "Patr=" & candidateList.Data5(0).ToString() & ". "
                                    End If
                                    voteLog &= ")" & vbCrLf
                                Else
                                    voteLog = voteLog & "(Reasons: " & tempNr1.ToString() & "% Pers, " & tempNr2.ToString() & "% Ideo, " & tempNr3.ToString() & "% Suit/Sen, " & pctSsr.ToString() & "% SSR, " & pctPatr.ToString() & "% Pat)" & vbCrLf
                                End If
                            End If
                            ' In mode 1 the remaining entries are also scanned, so the log shows
                            ' voters who ranked forCharId below first, with the same breakdown.
                            If specialMode = 1 Then
                                For row2 = 1 To candidateList.Counter
                                    tempNr1 = candidateList.Id(row2)
                                    If tempNr1 = forCharId And candidateList.Weight(row2) > 1 Then
                                        altVoterFirstName = game.Data.StringListObj(characterListId).Data(row, 3)
                                        altVoterLastName = game.Data.StringListObj(characterListId).Data(row, 4)
                                        If specialMode = 1 Then
                                            voteLog = voteLog & "• Is not favorite of " & altVoterFirstName & " " & altVoterLastName & " at score: " & candidateList.Weight(row2).ToString() & "." & vbCrLf
                                        End If
                                        If specialMode = 1 Then
                                            voteLog &= "("
                                            If candidateList.Data1(row2) > 0 Then
                                                voteLog = voteLog & "Pers=" & candidateList.Data1(row2).ToString() & ". "
                                            End If
                                            If candidateList.Data2(row2) > 0 Then
                                                voteLog = voteLog & "Ideo=" & candidateList.Data2(row2).ToString() & ". "
                                            End If
                                            If candidateList.Data3(row2) > 0 Then
                                                voteLog = voteLog & "Suit-Sen=" & candidateList.Data3(row2).ToString() & ". "
                                            End If
                                            If candidateList.Data4(row2) > 0 Then
                                                voteLog = voteLog & "SSR=" & candidateList.Data4(row2).ToString() & ". "
                                            End If
                                            If candidateList.Data5(row2) > 0 Then
                                                voteLog = voteLog & "Patr=" & candidateList.Data5(row2).ToString() & ". "
                                            End If
                                            voteLog &= ")" & vbCrLf
                                        End If
                                    End If
                                Next
                            End If
                            ' Entry 0 is credited with one vote in the tally.
                            voteList.AddWeight(candidateList.Id(0), 1, 0, 0, 0, 0, 0, True, False, False)
                        End If
                        ' The fresh result is stored under voter, faction, specialMode and
                        ' forCharId, with the pick in Data4 (0 when there is no candidate) and the
                        ' log text as its id. The cache is then stamped with the current game,
                        ' round and turn.
                        If IsNothing(cacheInternalVotes) Then
                            cacheInternalVotes = New SimpleStringList()
                        End If
                        cacheInternalVoteGameId = game.Data.GameID
                        cacheInternalVoteRound = game.Data.Round
                        cacheInternalVoteTurn = game.Data.Turn
                        tempNr1 = 0
                        If candidateList.Counter > -1 Then
                            tempNr1 = candidateList.Id(0)
                        End If
                        cacheInternalVotes.AddAlwaysNew(voteLog, 1, voterId, facId, specialMode, tempNr1, forCharId)
                        ' Fresh and cached paths both append the voter's text to logS, so the log
                        ' reads the same whether or not the cache hit.
                        logS = logS & voteLog
                    Else
                        logS = logS & voteLog
                    End If
                End If
            End If
        Next

        ' With no target and allChars set, the full tally is returned: every eligible voter
        ' entered at 0, plus the votes each pick received.
        If forCharId = -1 And allChars Then
            Return voteList
        End If
        ' A non-empty tally implies at least one eligible voter, so voterCount is not zero in the
        ' division below.
        If voteList.Counter > -1 Then
            tempNr1 = voteList.FindWeight(forCharId, -1, -1, -1, -1, -1)
            ' With notPercentified, the raw vote count is returned. Otherwise votes become a share
            ' of all eligible voters, inactive ones included, so 3 votes among 12 voters give 25.
            If notPercentified Then
                result.Add(forCharId, tempNr1, 0, 0, 0, 0, 0, True, False)
                Return result
            End If
            tempNr2 = CInt(100 * tempNr1 / voterCount)
            result.Add(forCharId, tempNr2, 0, 0, 0, 0, 0, True, False)
            Return result
        End If
        ' With no eligible voters, the result is a single entry for forCharId at weight 1.
        result.Add(forCharId, 1, 0, 0, 0, 0, 0, True, False)
        Return result
    End Function

End Class
