' Runs a per-regime cycle of epochs. Each call reads the current regime's stored epoch id, phase,
' turn and force from the personality profile string list, advances them by one turn, applies the
' active epoch's effect to string-list data, queues a cinematic describing it and writes the state
' back. Phase lengths are never stored. Helper_RollEpochLengths rebuilds them on every call from
' seeded generators, so it must be called with the saved epochId, and called again whenever a new
' epoch is chosen before any length is read. Successive epochs alternate between two pools, ids
' 1-3 and 31-33 versus 11-13 and 21-23, weighted by profile ratings plus noise. The force rises
' through phases 1 and 2 and falls in phase 3, and it drives both the chance and the size of each
' effect.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Replaces each base length in column 1 of possibleEpochs (copied in epochBase) with the
    ''' three phase lengths of that epoch, seeded by GameID, the regime id and epochId.
    ''' </summary>
    Private Sub Helper_RollEpochLengths(ByVal possibleEpochs(,) As Integer, ByVal epochBase() As Integer, ByVal epochId As Integer)
        ' The three seeds mix GameID, the regime id and the epochId, so while an epoch lasts every
        ' turn re-rolls the same phase lengths. The lengths are never saved; only these inputs are.
        Dim rgen As New Random(Math.Floor(((game.Data.GameID / 1000) * game.Data.RegimeObj(game.Data.Turn).id) * epochId))
        ' rgen2 and rgen3 differ from rgen only in the divisor applied to GameID. With GameID
        ' 600000, regime id 2 and epochId 11, the seeds are 13200, 660 and 44. With epochId 0 all
        ' three seeds are 0; that happens only before an epoch is stored, and the caller rolls
        ' again once one is picked.
        Dim rgen2 As New Random(Math.Floor(((game.Data.GameID / 20000) * game.Data.RegimeObj(game.Data.Turn).id) * epochId))
        Dim rgen3 As New Random(Math.Floor(((game.Data.GameID / 300000) * game.Data.RegimeObj(game.Data.Turn).id) * epochId))
        Dim i As Integer
        Dim temps As Integer

        ' Slots match the first dimension of possibleEpochs. A slot whose base is 0 is an
        ' undefined epoch and keeps 0 in every column.
        For i = 0 To 99
            If epochBase(i) > 0 Then
                ' The base is read from epochBase rather than column 1, because the first
                ' assignment below overwrites column 1. A second call in the same turn would
                ' otherwise roll from an already rolled length.
                temps = epochBase(i)
                ' Random.Next excludes its upper bound. A base of 12 gives phase lengths 16-19,
                ' 6-17 and 4-7. A base of 8 gives 11-13, 4-11 and 3-5. A base of 4 gives exactly
                ' 6, then 2-5, then exactly 2. No phase is shorter than 2 turns, so the divisions
                ' in the force step never divide by zero.
                possibleEpochs(i, 1) = rgen.Next(Math.Ceiling(temps * 1.33), Math.Ceiling(temps * 1.66))
                ' Every defined slot draws from each generator in index order, so a slot's lengths
                ' depend on how many defined slots come before it. Adding an epoch at a lower id
                ' changes the rolled lengths of every epoch above it.
                possibleEpochs(i, 2) = rgen2.Next(Math.Ceiling(temps * 0.5), Math.Ceiling(temps * 1.5))
                possibleEpochs(i, 3) = rgen3.Next(Math.Ceiling(temps * 0.33), Math.Ceiling(temps * 0.66))
            End If
        Next
    End Sub


    ''' <summary>
    ''' Advances the epoch of the regime whose turn it is, applies the active effect, shows a
    ''' cinematic and saves the epoch state back to the personality profile list.
    ''' </summary>
    Public Sub RunHardcodedComplexStories_Epochs()
        Dim SEDataString As String = "SE_Data"
        ' dId is the row key in the personality profile list. It is also the value matched against
        ' column 3 of character rows and column 5 of conditions rows.
        Dim dId As Integer = game.Data.RegimeObj(game.Data.Turn).id

        ' Each list is found by its number under the SE_Data key and resolved to an index into
        ' game.Data.StringListObj.
        Dim dataListID As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(SEDataString, 123, 0, 0))
        Dim leadersListID As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(SEDataString, 333, 0, 0))
        Dim policiesListID As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(SEDataString, 160, 0, 0))
        Dim linksSeenlistID As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(SEDataString, 156, 0, 0))
        Dim linksDiscoveredListID As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(SEDataString, 157, 0, 0))
        Dim zonesListID As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(SEDataString, 143, 0, 0))
        Dim personalityprofileListID As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(SEDataString, 210, 0, 0))
        Dim personalityMetricsListID As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(SEDataString, 275, 0, 0))
        Dim conditionsListID As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(SEDataString, 196, 0, 0))
        Dim relationsListID As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(SEDataString, 306, 0, 0))
        Dim characterListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEDataString, 200, 0, 0))
        Dim opinionListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SEDataString, 202, 0, 0))
        Dim temps As Integer
        ' A positive value in row 0, column 53 of this list skips the whole routine before any
        ' state is read or reset, so the epoch stays frozen.
        temps = CInt(Val(game.Data.StringListObj(linksSeenlistID).GetData(0, 53, 2)))
        If temps > 0 Then
            Exit Sub
        End If

        ' Epoch state is kept as text in the regime's profile row and converted with Val. These
        ' four values and FP are written back at the end of the method.
        Dim epochId As Integer = CInt(Val(game.Data.StringListObj(personalityprofileListID).GetData2(0, dId, 1, "epochId", 2)))
        Dim epochphase As Integer = CInt(Val(game.Data.StringListObj(personalityprofileListID).GetData2(0, dId, 1, "epochPhase", 2)))
        Dim epochTurn As Integer = CInt(Val(game.Data.StringListObj(personalityprofileListID).GetData2(0, dId, 1, "epochTurn", 2)))
        Dim epochForce As Integer = CInt(Val(game.Data.StringListObj(personalityprofileListID).GetData2(0, dId, 1, "epochForce", 2)))
        ' FP gains 1 on the first turn of each new epoch from round 2 on, and it is saved together
        ' with the epoch state.
        Dim FP As Integer = CInt(Val(game.Data.StringListObj(personalityprofileListID).GetData2(0, dId, 1, "fp", 2)))
        ' The profile and rating values only feed the pool weights and the resistance rolls below;
        ' none of them is written back.
        Dim pdemo As Integer = CInt(Val(game.Data.StringListObj(personalityprofileListID).GetData2(0, dId, 1, "democracy", 2)))
        Dim pauto As Integer = CInt(Val(game.Data.StringListObj(personalityprofileListID).GetData2(0, dId, 1, "autocracy", 2)))
        Dim pmerit As Integer = CInt(Val(game.Data.StringListObj(personalityprofileListID).GetData2(0, dId, 1, "meritocracy", 2)))
        Dim penfor As Integer = CInt(Val(game.Data.StringListObj(personalityprofileListID).GetData2(0, dId, 1, "enforcement", 2)))
        Dim pcom As Integer = CInt(Val(game.Data.StringListObj(personalityprofileListID).GetData2(0, dId, 1, "commerce", 2)))
        Dim pgov As Integer = CInt(Val(game.Data.StringListObj(personalityprofileListID).GetData2(0, dId, 1, "government", 2)))
        Dim pFist As Integer = CInt(Val(game.Data.StringListObj(personalityprofileListID).GetData2(0, dId, 1, "fist", 2)))
        Dim pMind As Integer = CInt(Val(game.Data.StringListObj(personalityprofileListID).GetData2(0, dId, 1, "mind", 2)))
        Dim pHeart As Integer = CInt(Val(game.Data.StringListObj(personalityprofileListID).GetData2(0, dId, 1, "heart", 2)))

        Dim pWorkerPercent As Integer = CInt(Val(game.Data.StringListObj(personalityprofileListID).GetData2(0, dId, 1, "workerPercentRating", 2)))
        Dim pExpanse As Integer = CInt(Val(game.Data.StringListObj(personalityprofileListID).GetData2(0, dId, 1, "expanseRating", 2)))
        Dim pSize As Integer = CInt(Val(game.Data.StringListObj(personalityprofileListID).GetData2(0, dId, 1, "sizeRating", 2)))
        Dim pCasualties As Integer = CInt(Val(game.Data.StringListObj(personalityprofileListID).GetData2(0, dId, 1, "casualtiesRating", 2)))
        Dim pFriends As Integer = CInt(Val(game.Data.StringListObj(personalityprofileListID).GetData2(0, dId, 1, "friendsRating", 2)))

        ' These three modifiers are zeroed on every call before the effects run. Only epochs 2, 31
        ' and 32 set them again, so a modifier holds only for a turn in which its epoch passed its
        ' roll.
        game.Data.StringListObj(personalityprofileListID).SetData2(0, dId, 1, "epochDanger", 2, 0, True)
        game.Data.StringListObj(personalityprofileListID).SetData2(0, dId, 1, "epochUnrest", 2, 0, True)
        game.Data.StringListObj(personalityprofileListID).SetData2(0, dId, 1, "difficultFactions", 2, 0, True)

        ' The tables are indexed by epoch id. Column 1 starts as the base length and is replaced
        ' by the rolled phase 1 length; columns 2 and 3 receive the phase 2 and 3 lengths. Column
        ' 0 is not used.
        Dim possibleEpochs(99, 3) As Integer
        Dim pEpochTitle(99) As String
        Dim pEpochSummary(99) As String
        Dim pEpochBenefit(99) As Integer
        Dim pEpochSuccession(99) As String

        ' Ids 1-3 have the longest base of 12, and only they carry succession text.
        possibleEpochs(1, 1) = 12
        pEpochTitle(1) = "Decade of Corruption"
        pEpochSummary(1) = "The effect is your most powerful Faction will tend to get more corrupt."
        pEpochSuccession(1) = "A high Democracy Profile will help diminish the effects."

        possibleEpochs(2, 1) = 12
        pEpochTitle(2) = "Decade of Fanaticism"
        pEpochSummary(2) = "The effect is your factions will get more demanding and easier dissatisfied."
        pEpochSuccession(2) = "A high Meritocracy Profile will help diminish the effects."

        possibleEpochs(3, 1) = 12
        pEpochTitle(3) = "Decade of Revolution"
        pEpochSummary(3) = "The effect is your least powerful Faction will start to attract a lot of support."
        pEpochSuccession(3) = "A high Autocracy Profile will help diminish the effects."

        possibleEpochs(11, 1) = 8
        pEpochTitle(11) = "Time of relative Calm"
        pEpochSummary(11) = "The effect is you will gain extra Political Points every turn."

        possibleEpochs(12, 1) = 8
        pEpochTitle(12) = "Time of Bureaucracy"
        pEpochSummary(12) = "The effect is you will get extra Bureaucratic Bonus every turn."

        possibleEpochs(13, 1) = 8
        pEpochTitle(13) = "Time of Confidence"
        pEpochSummary(13) = "The effect is your Word score will go up every turn."

        possibleEpochs(21, 1) = 4
        pEpochTitle(21) = "Time of Culture"
        pEpochSummary(21) = "The effect is your Zones will get extra Private Investment."

        possibleEpochs(22, 1) = 4
        pEpochTitle(22) = "Time of Efficiency"
        pEpochSummary(22) = "The effect is your Public Industrial Assets will get a Production Bonus."

        possibleEpochs(23, 1) = 4
        pEpochTitle(23) = "Time of Learning"
        pEpochSummary(23) = "The effect is you'll get extra Research Bonus."

        possibleEpochs(31, 1) = 4
        pEpochTitle(31) = "Crisis of Violence"
        pEpochSummary(31) = "The effect is your Zones run the risk of suffering Danger related events."

        possibleEpochs(32, 1) = 4
        pEpochTitle(32) = "Crisis of Passion"
        pEpochSummary(32) = "The effect is your Zones run the risk of suffering Unrest related events."

        possibleEpochs(33, 1) = 4
        pEpochTitle(33) = "Crisis of Egoism"
        pEpochSummary(33) = "The effect is that your relation with most of your Leaders will drop."

        ' Class 1 covers ids 1-3 and 31-33, and class 2 covers ids 11-13 and 21-23. The class of
        ' the running epoch decides which class the next epoch is drawn from, so the two classes
        ' alternate.
        pEpochBenefit(1) = 1
        pEpochBenefit(2) = 1
        pEpochBenefit(3) = 1
        pEpochBenefit(11) = 2
        pEpochBenefit(12) = 2
        pEpochBenefit(13) = 2
        pEpochBenefit(21) = 2
        pEpochBenefit(22) = 2
        pEpochBenefit(23) = 2
        pEpochBenefit(31) = 1
        pEpochBenefit(32) = 1
        pEpochBenefit(33) = 1

        Dim i As Integer
        Dim j As Integer
        Dim i2 As Integer
        Dim i3 As Integer
        Dim epochBase(99) As Integer

        ' The lengths are rolled for the stored epoch here, and again whenever a new epoch is
        ' picked below, so its first turn already uses its own lengths.
        i = 0
        Do Until i > 99
            epochBase(i) = possibleEpochs(i, 1)
            i += 1
        Loop
        ' For a stored epoch this reproduces the lengths it had on earlier turns. With epochId 0
        ' the result is discarded once a new epoch is picked.
        Helper_RollEpochLengths(possibleEpochs, epochBase, epochId)

        ' fittingGurus scores each character row that belongs to this regime. Epochs 1 and 3 take
        ' their single target from it.
        Dim fittingGurus As New SimpleList

        Dim iOwner As Integer
        Dim thisName As String
        Dim iLeaderId As Integer
        Dim iLeaderType As Integer
        Dim iPolicyId As Integer
        Dim iPolicyZone As Integer

        ' Only character rows whose column 3 equals the regime id are scored. iOwner, their column
        ' 0, is the id stored in the list.
        For i = 0 To game.Data.StringListObj(characterListID).Length
            iOwner = CInt(Val(game.Data.StringListObj(characterListID).Data(i, 0)))
            iLeaderType = CInt(Val(game.Data.StringListObj(characterListID).Data(i, 3)))
            If iLeaderType = dId Then
                temps = 0
                For j = 0 To game.Data.StringListObj(conditionsListID).Length
                    iLeaderId = CInt(Val(game.Data.StringListObj(conditionsListID).Data(j, 0)))
                    iPolicyId = CInt(Val(game.Data.StringListObj(conditionsListID).Data(j, 5)))
                    iPolicyZone = CInt(Val(game.Data.StringListObj(conditionsListID).Data(j, 13)))
                    ' Each conditions row whose column 13 matches iOwner adds the helper's
                    ' seniority ranking of that row's leader plus a flat 10. Two matching rows
                    ' ranked 3 and 5 give 3+10+5+10 = 28; a character with no matching row scores
                    ' 0.
                    If iPolicyZone = iOwner Then
                        i2 = Me.Helper_GetCharacterSeniorityRanking(dId, iLeaderId, 0)
                        temps += i2
                        temps += 10
                    End If


                Next
                fittingGurus.Add(iOwner, temps, 0, 0, 0, 0, 0, True, False)
            End If
        Next

        Dim possibleEpochBenefits As New SimpleList
        Dim bu As Integer
        ' bu names the pool class. With no stored epoch it stays 2, so the first epoch always
        ' comes from ids 11-23.
        bu = 2
        If epochId > 0 Then
            If pEpochBenefit(epochId) = 1 Then
                bu = 2
            Else
                bu = 1
            End If
        End If

        If bu = 1 Then
            ' Each weight is one or two profile values plus Random.Next(1, 10), which adds 1 to 9.
            ' With workerPercentRating 30 and autocracy 20, the weight for id 1 is 51 to 59.
            temps = pWorkerPercent + pauto + DrawMod.RandyNumber.Next(1, 10)

            possibleEpochBenefits.Add(1, temps, 0, 0, 0, 0, 0, True, False)
            temps = pExpanse + pmerit + DrawMod.RandyNumber.Next(1, 10)
            possibleEpochBenefits.Add(2, temps, 0, 0, 0, 0, 0, True, False)
            temps = pSize + pdemo + DrawMod.RandyNumber.Next(1, 10)
            possibleEpochBenefits.Add(3, temps, 0, 0, 0, 0, 0, True, False)

        End If

        ' The pool is rebuilt on every call but is read only when a new epoch is picked.
        If bu = 2 Then
            temps = pSize + DrawMod.RandyNumber.Next(1, 10)
            possibleEpochBenefits.Add(11, temps, 0, 0, 0, 0, 0, True, False)
            temps = pWorkerPercent + DrawMod.RandyNumber.Next(1, 10)
            possibleEpochBenefits.Add(12, temps, 0, 0, 0, 0, 0, True, False)
            temps = pExpanse + DrawMod.RandyNumber.Next(1, 10)
            possibleEpochBenefits.Add(13, temps, 0, 0, 0, 0, 0, True, False)
            temps = pcom + DrawMod.RandyNumber.Next(1, 10)
            possibleEpochBenefits.Add(21, temps, 0, 0, 0, 0, 0, True, False)
            temps = penfor + DrawMod.RandyNumber.Next(1, 10)
            possibleEpochBenefits.Add(22, temps, 0, 0, 0, 0, 0, True, False)
            temps = pgov + DrawMod.RandyNumber.Next(1, 10)
            possibleEpochBenefits.Add(23, temps, 0, 0, 0, 0, 0, True, False)

        End If


        If bu = 1 Then
            temps = pCasualties + pFist + DrawMod.RandyNumber.Next(1, 10)

            possibleEpochBenefits.Add(31, temps, 0, 0, 0, 0, 0, True, False)
            temps = pExpanse + pHeart + DrawMod.RandyNumber.Next(1, 10)
            possibleEpochBenefits.Add(32, temps, 0, 0, 0, 0, 0, True, False)
            temps = pFriends + pMind + DrawMod.RandyNumber.Next(1, 10)
            possibleEpochBenefits.Add(33, temps, 0, 0, 0, 0, 0, True, False)

        End If

        ' With no stored epoch, one is picked using a seed from GameID and the round. epochTurn
        ' starts at 0 because it is incremented right after, so the new epoch's first turn is turn
        ' 1.
        If epochId < 1 Then
            temps = possibleEpochBenefits.GetRandomIdbasedOnWeightWithSeed(CInt(game.Data.GameID / 1000) * game.Data.Round)
            epochId = temps
            Helper_RollEpochLengths(possibleEpochs, epochBase, epochId)
            epochphase = 1
            epochTurn = 0
            epochForce = 0
        End If

        epochTurn += 1

        ' epochTurn counts turns inside the current phase. With lengths 17, 10 and 5, calls 1-17
        ' are phase 1 and the 18th call becomes phase 2 turn 1. The 33rd call ends phase 3 and
        ' starts a new epoch at turn 1 with force 0.
        If epochTurn > possibleEpochs(epochId, epochphase) Then
            epochphase += 1
            epochTurn = 1
            ' Past phase 3, the next epoch is drawn from the opposite pool built above, and its
            ' lengths are rolled before any of them is read below.
            If epochphase > 3 Then
                temps = possibleEpochBenefits.GetRandomIdbasedOnWeightWithSeed(CInt(game.Data.GameID / 1000) * game.Data.Round)
                epochId = temps
                Helper_RollEpochLengths(possibleEpochs, epochBase, epochId)
                epochphase = 1
                epochTurn = 1
                epochForce = 0
            End If

        End If

        ' Force grows by floor(100 / (1 + 2 * L1)) on each phase 1 turn. With L1 = 17 it adds 2 a
        ' turn, reaching 34 by the end of phase 1.
        If epochphase = 1 Then
            temps = Math.Floor(100 / (1 + (2 * possibleEpochs(epochId, 1))))
            epochForce += temps
            If epochForce > 100 Then
                epochForce = 100
            End If
        End If
        ' Phase 2 growth is also taken from the phase 1 length. With L1 = 17 it adds floor(200 /
        ' 17) = 11 a turn, so from 34 the force reaches the cap of 100 on the sixth turn of phase
        ' 2.
        If epochphase = 2 Then
            temps = Math.Floor(200 / possibleEpochs(epochId, 1))
            epochForce += temps
            If epochForce > 100 Then
                epochForce = 100
            End If
        End If
        ' Phase 3 subtracts floor(100 / (1 + L3)) a turn, floored at 0. With L3 = 5 it subtracts
        ' 16, taking 100 down to 20 over five turns; the force is set to 0 when the next epoch
        ' starts.
        If epochphase = 3 Then
            temps = Math.Floor(100 / (1 + possibleEpochs(epochId, 3)))
            epochForce -= temps
            If epochForce < 0 Then
                epochForce = 0
            End If


        End If


        ' aline collects the effect report shown in the cinematic. Several branches reuse
        ' affectedlist and affectedtwo as counters and amounts.
        Dim aline As String = ""
        Dim affectedlist As Integer = 0
        Dim affectedtwo As Integer = 0
        Dim affectedleaders As String

        If epochId = 1 Then
            ' After ReverseSort, Id(0) names the one character id whose conditions rows can gain
            ' corruption.
            fittingGurus.ReverseSort()
            affectedleaders = ""

            For j = 0 To game.Data.StringListObj(conditionsListID).Length
                iLeaderId = CInt(Val(game.Data.StringListObj(conditionsListID).Data(j, 0)))
                iPolicyId = CInt(Val(game.Data.StringListObj(conditionsListID).Data(j, 5)))
                iPolicyZone = CInt(Val(game.Data.StringListObj(conditionsListID).Data(j, 13)))

                ' Each matching row must pass two rolls. Random.Next(1, 100) gives 1 to 99, so the
                ' first roll passes with chance force/99, and the second fails more often as
                ' democracy rises.
                If iPolicyZone = fittingGurus.Id(0) Then
                    If DrawMod.RandyNumber.Next(1, 100) <= epochForce Then
                        If DrawMod.RandyNumber.Next(1, 100) > pdemo Then

                            ' The gain's ceiling grows with columns 49 and 47. Values of 20 and 40
                            ' give 20 + 20 + 10 = 50 and CInt(50 / 10) = 5, so the roll is 1 to 9.
                            ' While both columns are not negative, temps is at least 10, so the
                            ' upper bound is at least 2.
                            temps = CInt(Val(game.Data.StringListObj(conditionsListID).Data(j, 49)))
                            temps += Math.Floor(CInt(Val(game.Data.StringListObj(conditionsListID).Data(j, 47))) / 2)
                            temps += 10

                            i2 = CInt(Val(game.Data.StringListObj(conditionsListID).Data(j, 29)))

                            affectedtwo = DrawMod.RandyNumber.Next(1, 2 * CInt(temps / 10))
                            ' The rolled amount passes through Helper_GetInversePercentage with
                            ' the current column 29 value before it is added, and the sum is
                            ' capped at 100.
                            affectedtwo = Helper_GetInversePercentage(i2, affectedtwo, 100)
                            i2 += affectedtwo
                            If i2 > 100 Then
                                i2 = 100
                            End If
                            If affectedtwo > 0 Then
                                affectedlist += 1
                            End If

                            game.Data.StringListObj(conditionsListID).Data(j, 29) = i2.ToString
                            ' Only the first two leaders that gained are named, while the count in
                            ' the message includes all of them.
                            If affectedtwo > 0 And affectedlist = 1 Then
                                affectedleaders = "Among them " & game.Data.StringListObj(conditionsListID).Data(j, 3) & " " & game.Data.StringListObj(conditionsListID).Data(j, 4)
                            End If
                            If affectedtwo > 0 And affectedlist = 2 Then
                                affectedleaders = affectedleaders & " and " & game.Data.StringListObj(conditionsListID).Data(j, 3) & " " & game.Data.StringListObj(conditionsListID).Data(j, 4)
                            End If
                        End If

                    End If
                End If

            Next
            If affectedleaders.Length > 0 Then
                affectedleaders = affectedleaders & "."
            End If
            If affectedlist > 0 Then
                aline = affectedlist.ToString & " Leaders gained Corruption. " & affectedleaders
            End If

            ' The opinion shift needs two force rolls, a chance of about (force/99)^2, which is
            ' roughly 37 percent at force 60.
            If DrawMod.RandyNumber.Next(1, 100) <= epochForce Then
                If DrawMod.RandyNumber.Next(1, 100) <= epochForce Then
                    ' affectedleaders is reused here for the target's name, taken from column 4 of
                    ' the character row whose column 0 equals Id(0).
                    affectedleaders = game.Data.StringListObj(characterListID).GetData(0, fittingGurus.Id(0), 4)

                    Dim possibleSubjectsIds As New SimpleList
                    For j = 0 To game.Data.StringListObj(opinionListID).Length
                        iLeaderId = CInt(Val(game.Data.StringListObj(opinionListID).Data(j, 0)))
                        If iLeaderId = fittingGurus.Id(0) Then
                            thisName = game.Data.StringListObj(opinionListID).Data(j, 1)
                            iLeaderType = CInt(Val(game.Data.StringListObj(opinionListID).Data(j, 2)))
                            ' Only the target's opinion rows with a column 2 value from 2 to 5 are
                            ' candidates, each with weight 10.
                            If iLeaderType > 1 And iLeaderType < 6 Then
                                possibleSubjectsIds.Add(j, 10, 0, 0, 0, 0, 0, True, False)
                            End If
                        End If

                    Next

                    ' A pick is made only when the candidate list has entries.
                    If possibleSubjectsIds.Counter > -1 Then
                        j = possibleSubjectsIds.GetRandomIdbasedOnWeight()
                        thisName = game.Data.StringListObj(opinionListID).Data(j, 1)
                        iLeaderType = CInt(Val(game.Data.StringListObj(opinionListID).Data(j, 2)))
                        ' Moderating moves the end values inward: 2 becomes 3 and 5 becomes 4. A
                        ' picked 3 or 4 stays unchanged, but the sentence is still added.
                        If iLeaderType > 0 And iLeaderType < 3 Then
                            iLeaderType += 1
                        ElseIf iLeaderType > 4 And iLeaderType < 7 Then
                            iLeaderType -= 1
                        End If
                        game.Data.StringListObj(opinionListID).Data(j, 2) = iLeaderType.ToString
                        If aline.Length > 0 Then
                            aline = aline & " "
                        End If
                        aline = aline & affectedleaders & " became more moderate in its views on " & thisName & "."

                    End If
                End If
            End If

        End If


        If epochId = 2 Then
            ' If the roll is above meritocracy, difficultFactions is set to the current force for
            ' this turn, replacing the value read just before.
            If DrawMod.RandyNumber.Next(1, 100) > pmerit Then
                temps = CInt(Val(game.Data.StringListObj(personalityprofileListID).GetData2(0, dId, 1, "difficultFactions", 2)))
                If temps < 1 Then
                    temps = 0
                End If
                temps = epochForce
                game.Data.StringListObj(personalityprofileListID).SetData2(0, dId, 1, "difficultFactions", 2, temps, True)
            End If
        End If

        If epochId = 3 Then
            ' After Sort, Id(0) is the target whose character rows gain support.
            fittingGurus.Sort()

            For i = 0 To game.Data.StringListObj(characterListID).Length
                iOwner = CInt(Val(game.Data.StringListObj(characterListID).Data(i, 0)))
                iLeaderType = CInt(Val(game.Data.StringListObj(characterListID).Data(i, 3)))
                affectedleaders = game.Data.StringListObj(characterListID).Data(i, 4)
                If iLeaderType = dId And iOwner = fittingGurus.Id(0) Then
                    ' Support in column 13 rises by ceiling(force / 5): force 60 gives 12, and
                    ' force 1 gives 1. aline is overwritten here, not appended to.
                    If DrawMod.RandyNumber.Next(1, 100) > pauto Then
                        temps = CInt(Val(game.Data.StringListObj(characterListID).Data(i, 13)))
                        affectedlist = Math.Ceiling(epochForce / 5)
                        temps += affectedlist
                        aline = affectedleaders & " gained " & affectedlist.ToString & " support points from revolutionary sources."
                        game.Data.StringListObj(characterListID).Data(i, 13) = temps.ToString
                    End If


                    ' The extremist shift needs a roll above autocracy plus two force rolls.
                    If DrawMod.RandyNumber.Next(1, 100) > pauto Then
                        If DrawMod.RandyNumber.Next(1, 100) <= epochForce Then
                            If DrawMod.RandyNumber.Next(1, 100) <= epochForce Then

                                Dim possibleSubjectsIds As New SimpleList
                                For j = 0 To game.Data.StringListObj(opinionListID).Length
                                    iLeaderId = CInt(Val(game.Data.StringListObj(opinionListID).Data(j, 0)))
                                    If iLeaderId = fittingGurus.Id(0) Then
                                        thisName = game.Data.StringListObj(opinionListID).Data(j, 1)
                                        iLeaderType = CInt(Val(game.Data.StringListObj(opinionListID).Data(j, 2)))
                                        If iLeaderType > 1 And iLeaderType < 6 Then
                                            possibleSubjectsIds.Add(j, 10, 0, 0, 0, 0, 0, True, False)
                                        End If
                                    End If

                                Next

                                If possibleSubjectsIds.Counter > -1 Then
                                    j = possibleSubjectsIds.GetRandomIdbasedOnWeight()
                                    thisName = game.Data.StringListObj(opinionListID).Data(j, 1)
                                    iLeaderType = CInt(Val(game.Data.StringListObj(opinionListID).Data(j, 2)))
                                    ' Extremism moves values outward: 2 becomes 1, 3 becomes 2, 4
                                    ' becomes 5 and 5 becomes 6.
                                    If iLeaderType > 1 And iLeaderType < 4 Then
                                        iLeaderType -= 1
                                    ElseIf iLeaderType > 3 And iLeaderType < 6 Then
                                        iLeaderType += 1
                                    End If
                                    game.Data.StringListObj(opinionListID).Data(j, 2) = iLeaderType.ToString
                                    If aline.Length > 0 Then
                                        aline = aline & " "
                                    End If
                                    aline = aline & affectedleaders & " became more extemist in its views on " & thisName & "."

                                End If
                            End If
                        End If

                    End If


                End If
            Next

        End If

        ' Epochs 11, 12, 21, 22 and 23 add the force times a factor to a stored bonus on every
        ' call. Force 40 gives 1000 points with the factor of 25 and 4000 with the factor of 100.
        If epochId = 11 Then
            affectedlist = CInt(Val(game.Data.StringListObj(personalityprofileListID).GetData2(0, dId, 1, "politicalBonusPoints", 2)))
            temps = Math.Ceiling(epochForce * 25)
            affectedlist += temps
            aline = "Gained " & temps.ToString & " political Bonus Points."
            game.Data.StringListObj(personalityprofileListID).SetData2(0, dId, 1, "politicalBonusPoints", 2, affectedlist, True)
        End If
        If epochId = 12 Then
            affectedlist = CInt(Val(game.Data.StringListObj(personalityprofileListID).GetData2(0, dId, 1, "buroBonusPoints", 2)))
            temps = Math.Ceiling(epochForce * 25)
            affectedlist += temps
            aline = "Gained " & temps.ToString & " bureaucratic Bonus Points."
            game.Data.StringListObj(personalityprofileListID).SetData2(0, dId, 1, "buroBonusPoints", 2, affectedlist, True)
        End If
        ' Word rises only with chance force/99, and then by ceiling(force / 25), so force 60 gives
        ' 3. The message is added even when the gain is 0.
        If epochId = 13 Then
            affectedlist = CInt(Val(game.Data.StringListObj(personalityprofileListID).GetData2(0, dId, 1, "word", 2)))
            temps = 0
            If DrawMod.RandyNumber.Next(1, 100) <= epochForce Then
                temps = Math.Ceiling(epochForce / 25)
            End If
            affectedlist += temps
            aline = "Gained " & temps.ToString & " Word."
            game.Data.StringListObj(personalityprofileListID).SetData2(0, dId, 1, "word", 2, affectedlist, True)
        End If
        If epochId = 21 Then
            affectedlist = CInt(Val(game.Data.StringListObj(personalityprofileListID).GetData2(0, dId, 1, "privateBonusPoints", 2)))
            temps = Math.Ceiling(epochForce * 100)
            affectedlist += temps
            aline = "Gained " & temps.ToString & " private economy Bonus Points."
            game.Data.StringListObj(personalityprofileListID).SetData2(0, dId, 1, "privateBonusPoints", 2, affectedlist, True)
        End If
        If epochId = 22 Then
            affectedlist = CInt(Val(game.Data.StringListObj(personalityprofileListID).GetData2(0, dId, 1, "ecoBonusPoints", 2)))
            temps = Math.Ceiling(epochForce * 100)
            aline = "Gained " & temps.ToString & " Public Industrial Bonus Points."
            affectedlist += temps
            game.Data.StringListObj(personalityprofileListID).SetData2(0, dId, 1, "ecoBonusPoints", 2, affectedlist, True)
        End If
        If epochId = 23 Then
            affectedlist = CInt(Val(game.Data.StringListObj(personalityprofileListID).GetData2(0, dId, 1, "resBonusPoints", 2)))
            temps = Math.Ceiling(epochForce * 100)
            affectedlist += temps
            aline = "Gained " & temps.ToString & " research Bonus Points."
            game.Data.StringListObj(personalityprofileListID).SetData2(0, dId, 1, "resBonusPoints", 2, affectedlist, True)
        End If
        ' The unrest modifier is ceiling(force / 4), so force 50 gives 13. It replaces the value
        ' zeroed at the top, so it holds only for this turn.
        If epochId = 32 Then
            If DrawMod.RandyNumber.Next(1, 100) > pauto Then
                affectedlist = CInt(Val(game.Data.StringListObj(personalityprofileListID).GetData2(0, dId, 1, "epochUnrest", 2)))
                If affectedlist < 1 Then
                    affectedlist = 0
                End If
                affectedlist = Math.Ceiling(epochForce / 4)
                aline = "Unrest tests in Zones will be modified with +" & affectedlist.ToString & "."
                game.Data.StringListObj(personalityprofileListID).SetData2(0, dId, 1, "epochUnrest", 2, affectedlist, True)
            End If
        End If
        ' This works the same as epoch 32 but for the danger modifier; both are resisted with
        ' autocracy.
        If epochId = 31 Then
            If DrawMod.RandyNumber.Next(1, 100) > pauto Then
                affectedlist = CInt(Val(game.Data.StringListObj(personalityprofileListID).GetData2(0, dId, 1, "epochDanger", 2)))
                If affectedlist < 1 Then
                    affectedlist = 0
                End If
                affectedlist = Math.Ceiling(epochForce / 4)
                aline = "Danger tests in Zones will be modified with +" & affectedlist.ToString & "."
                game.Data.StringListObj(personalityprofileListID).SetData2(0, dId, 1, "epochDanger", 2, affectedlist, True)
            End If
        End If
        If epochId = 33 Then
            fittingGurus.ReverseSort()
            affectedlist = 0

            Dim iPolicyHA As Integer

            For j = 0 To game.Data.StringListObj(conditionsListID).Length
                iLeaderId = CInt(Val(game.Data.StringListObj(conditionsListID).Data(j, 0)))
                iPolicyId = CInt(Val(game.Data.StringListObj(conditionsListID).Data(j, 5)))
                iPolicyHA = CInt(Val(game.Data.StringListObj(conditionsListID).Data(j, 6)))
                iPolicyZone = CInt(Val(game.Data.StringListObj(conditionsListID).Data(j, 13)))

                ' Rows whose column 5 equals the regime id and whose column 6 is 1 to 10 may lose
                ' relation in column 20. Each such row is hit with chance force/99.
                If iPolicyId = dId And iPolicyHA >= 1 And iPolicyHA <= 10 Then
                    If DrawMod.RandyNumber.Next(1, 100) <= epochForce Then
                        temps = CInt(Val(game.Data.StringListObj(conditionsListID).Data(j, 49)))
                        affectedtwo = CInt(Val(game.Data.StringListObj(conditionsListID).Data(j, 20)))
                        ' The loss is 1 to 2 + CInt(column 49 / 10), so a column 49 of 20 gives 1
                        ' to 4. If column 20 is 2 and the roll is 4, column 20 becomes 0 and i2
                        ' becomes 2, so the log shows the actual loss.
                        i2 = DrawMod.RandyNumber.Next(1, 3 + CInt(temps / 10))
                        affectedtwo -= i2
                        ' The row is counted even when column 20 was already 0 and nothing was
                        ' lost or logged.
                        affectedlist += 1
                        If affectedtwo < 0 Then
                            i2 -= Math.Abs(affectedtwo)
                            affectedtwo = 0
                        End If
                        game.Data.StringListObj(conditionsListID).Data(j, 20) = affectedtwo.ToString
                        If i2 > 0 Then
                            Helper_LeaderRelationLog(iLeaderId, "-" & i2.ToString & " due to " & pEpochTitle(epochId) & ".")
                        End If


                    End If
                End If

            Next
            If affectedlist > 0 Then
                aline = "You lost relation score with " & affectedlist.ToString & " Leader(s)."
            End If

        End If


        ' The subtext is built in this order: phase sentence, summary, force label, effect report,
        ' turns left, succession advice and the FP notice.
        Dim thisText As String = pEpochTitle(epochId)
        Dim thisSubText As String = ""
        If epochphase = 1 Then
            If epochTurn = 1 Then
                thisSubText = thisSubText & "A new Zeitgeist wanders through the land. "
            End If
            thisSubText = thisSubText & "We are entering a " & thisText & ". "
        End If
        If epochphase = 2 Then
            thisSubText = thisSubText & "We are in a full blown " & thisText & ". "
        End If
        If epochphase = 3 Then
            thisSubText = thisSubText & "We are in the later phases of " & thisText & ". "
        End If

        thisSubText = thisSubText & pEpochSummary(epochId) & " "


        Dim thisForce As String = ""
        ' The thresholds are 0-19 Light, 20-39 Moderate, 40-59 Serious, and 60 or more Very
        ' Serious.
        If epochForce < 20 Then
            thisForce = "Light"
        ElseIf epochForce < 40 Then
            thisForce = "Moderate"
        ElseIf epochForce < 60 Then
            thisForce = "Serious"
        Else
            thisForce = "Very Serious"
        End If

        thisSubText = thisSubText & "The current strength of this effect is " & thisForce & " (" & epochForce.ToString & "). "

        If aline.Length > 0 Then
            thisSubText = thisSubText & aline & " "
        End If

        If epochphase = 1 Then
            ' Turns left in the phase include the current turn: a length of 17 gives 17 at turn 1
            ' and 1 at turn 17.
            temps = possibleEpochs(epochId, 1) - epochTurn + 1
            thisSubText = thisSubText & "In " & temps.ToString & " turns the effects of " & thisText & " will come into full force. "
        End If

        If epochphase = 2 Then
            temps = possibleEpochs(epochId, 2) - epochTurn + 1
            thisSubText = thisSubText & "In " & temps.ToString & " turns the effects of " & thisText & " will start diminishing. "
        End If
        If epochphase = 3 Then
            temps = possibleEpochs(epochId, 3) - epochTurn + 1
            thisSubText = thisSubText & "In " & temps.ToString & " turns the effects of " & thisText & " will have disappeared. "
        End If
        ' Only ids 1-3 have succession text; for the others the array entry is Nothing, so Length
        ' is checked only after IsNothing.
        If IsNothing(pEpochSuccession(epochId)) = False Then
            If pEpochSuccession(epochId).Length > 0 Then
                thisSubText = thisSubText & " " & pEpochSuccession(epochId)
            End If
        End If
        ' Round 1 is excluded, so the first epoch of a game grants no FP.
        If game.Data.Round >= 2 Then
            If epochphase = 1 Then

                If epochTurn = 1 Then
                    thisSubText = thisSubText & "You made it into a new Epoch. You gained +1 FP."
                    FP += 1
                End If
            End If
        End If

        ' Elapsed turns add the completed phase lengths to epochTurn. Lengths 17, 10 and 5 at
        ' phase 3 turn 2 give 2 + 17 + 10 = 29, shown as 29/32.
        temps = 0
        If epochphase > 2 Then
            temps = temps + possibleEpochs(epochId, 2)
        End If
        If epochphase > 1 Then
            temps = temps + possibleEpochs(epochId, 1)
        End If
        temps = temps + epochTurn
        affectedlist = possibleEpochs(epochId, 1) + possibleEpochs(epochId, 2) + possibleEpochs(epochId, 3)
        thisText = pEpochTitle(epochId) & " " & temps.ToString & "/" & affectedlist.ToString

        Dim artlin As Integer
        ' i3 is the value GetHighestValue returns for column 0 of the list named by rule variable
        ' 971, divided by 10 and rounded, kept at least 0, plus 1. A value of 47 gives CInt(4.7) +
        ' 1 = 6.
        artlin = game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(971)))
        i3 = game.Data.StringListObj(artlin).GetHighestValue(0, False)
        i3 = CInt(i3 / 10)
        If i3 < 0 Then
            i3 = 0
        End If
        i3 += 1

        ' The image path uses the epoch id, so id 11 loads shadow/complex1/decade11.jpg.
        Helper_AddCinematic(i3, thisText, thisSubText, "", "shadow/complex1/decade" & epochId.ToString & ".jpg", 3, -1, Nothing, -1, -1, "", "")

        ' Only these five values persist. The phase lengths are rebuilt on the next call from the
        ' saved epochId, so epochId must always be saved together with phase and turn.
        game.Data.StringListObj(personalityprofileListID).SetData2(0, dId, 1, "fp", 2, FP, True)
        game.Data.StringListObj(personalityprofileListID).SetData2(0, dId, 1, "epochId", 2, epochId, True)
        game.Data.StringListObj(personalityprofileListID).SetData2(0, dId, 1, "epochPhase", 2, epochphase, True)
        game.Data.StringListObj(personalityprofileListID).SetData2(0, dId, 1, "epochTurn", 2, epochTurn, True)
        game.Data.StringListObj(personalityprofileListID).SetData2(0, dId, 1, "epochForce", 2, epochForce, True)


    End Sub


End Class
