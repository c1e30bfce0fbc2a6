' Carries out a regime's decision to merge one zone (the source instance) into another (the target
' instance). It charges research points, works out how much of the population is willing to move,
' whether the source refuses, and how a Leadership roll by the governor softens refusal odds and
' penalties. On a merge it blends population statistics into the target and adds the private
' stocks together. People who do not move go to the old hex's free folk, and every reference to
' the source instance is rewritten to the target across string lists, map hexes and historical
' units. The triggering relation row is removed on every path, the outcome is shown to human
' players, and on a merge the governor's post is updated.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' storyId is matched together with the source instance id to find the relation row deleted
    ''' near the end. All other inputs come from UDS keys that must already be set when this runs.
    ''' </summary>
    Public Sub ExecHardcodedDecision_MergeZone(ByVal storyId As Integer)
        Dim i, characterId As Integer
        Dim stringListName As String = "SE_Data"
        Dim regimeDecision, k, instanceId As Integer
        Dim merge As Boolean
        Dim assignStr, characterName, characterSurname, characterTitle, instanceJobTitle, tmps As String

        Dim indexJobData As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim regimeId As Integer = game.Data.RegimeObj(game.Data.Turn).id
        Dim indexCharacterList, indexInstanceList, indexStoryList, indexPlayerlist, playerlistid, traitslistid, playerpAavailableslistid, indexRankList, indexStoryHookList As Integer
        ' Each list index comes from a stringlist id through CheckStringlistID and then
        ' GetStringListByID. Every read and write below goes through these indices, so changing an
        ' id here moves data across lists.
        Dim indexJobsList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 191, 0, 0))
        indexStoryList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 196, 0, 0))
        traitslistid = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 204, 0, 0))

        indexJobsList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 191, 0, 0))
        indexStoryList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 196, 0, 0))
        Dim indexRelationList, indexPopulationList, indexAssignmentList As Integer
        Dim indexInstance1List As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 123, 0, 0))
        indexAssignmentList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 289, 0, 0))

        indexCharacterList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 148, 0, 0))
        indexInstanceList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 144, 0, 0))
        indexPlayerlist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 184, 0, 0))
        playerlistid = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 188, 0, 0))
        indexRelationList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Present", 79, 0, 0))
        playerpAavailableslistid = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(stringListName, 210, 0, 0))
        indexPopulationList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 160, 0, 0))
        indexStoryHookList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 288, 0, 0))
        indexRankList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 143, 0, 0))

        ' INSTANCE1ID is the zone being merged away and FLAG holds the target instance id; a FLAG
        ' of 0 or less means no merge. The CHARID value is kept as is only on the no-merge path,
        ' because the merge path looks the character up again.
        characterId = CInt(Val(CheckUDSKey("CHARID", "", 0, 0)))
        instanceId = CInt(Val(CheckUDSKey("INSTANCE1ID", "", 0, 0)))
        regimeDecision = CInt(Val(CheckUDSKey("FLAG", "", 0, 0)))
        i = CInt(Val(CheckUDSKey("ABORT", "", 0, 0)))

        Dim tmp, tmp2, tmp3, tmp4 As Integer
        Dim setLoc As String
        Dim locname As String = ""
        merge = False
        setLoc = ""
        ' A positive ABORT forces the decision to 0, so the "stay at my post" branch runs and
        ' nothing is merged or charged.
        If i > 0 Then regimeDecision = 0

        Dim adminCP, regimeInstanceId, regimeInstanceLocId, sourceCas, sourceType, sourceLocId, sourceLoc, sourceLoyalty, popHitMax, workerHitMax, sourcePop, sourcePopHappy, movePercent, resPtCost As Integer
        Dim refused, avoidedRebellion As Boolean
        Dim statMod As Integer
        Dim peopleRatio As Single
        Dim freeType, relation, refuseChance As Integer
        Dim canRefuse As Boolean
        Dim diceroll, sourcePotential, targetCas, targetType, targetLocId, targetLoyalty, instanceCount, targetPop, targetPopHappy, targetRegime, targetPotential, targetWorkers, targetWorkerHappy, targetInstanceId, sourceUnrest, sourceWorkers, sourceWorkerHappy, sourceInstanceId, popWillingnessScore As Integer
        Dim popWillingness As Single
        Dim leftPop, movedPop, indexLinkList, freeFolkVar, zonesVar, sourceValue, targetValue As Integer
        Dim targetLoc As Integer
        Dim att As Coordinate
        Dim hexX, hexY As Integer
        Dim hookText As String

        If regimeDecision > 0 Then
            tmps = ""
            targetInstanceId = regimeDecision
            regimeInstanceId = CInt(Val(game.Data.StringListObj(indexRankList).GetData(0, regimeId, 12)))
            regimeInstanceLocId = -1
            If regimeInstanceId > 0 Then
                regimeInstanceLocId = CInt(Val(game.Data.StringListObj(indexInstance1List).GetData(6, regimeInstanceId, 0)))
            End If
            ' Replaces the CHARID value with the character Helper_GetCharacterId returns for this
            ' regime and source instance. The relation, skill roll, vidcom and post changes below
            ' all apply to this character, whom the report text calls the Governor.
            characterId = Helper_GetCharacterId(regimeId, 10, instanceId, 0, -1)
            characterName = game.Data.StringListObj(indexStoryList).GetData(0, characterId, 2)
            characterSurname = game.Data.StringListObj(indexStoryList).GetData(0, characterId, 3)
            characterTitle = game.Data.StringListObj(indexStoryList).GetData(0, characterId, 4)
            instanceJobTitle = Helper_GetCharacterJobTitle(characterId, False, False)
            locname = game.Data.StringListObj(indexInstance1List).GetData(0, instanceId, 7)
            sourceInstanceId = instanceId
            sourceLocId = CInt(Val(game.Data.StringListObj(indexInstance1List).GetData(0, sourceInstanceId, 6)))
            sourceLoc = -1
            If sourceLocId > 0 Then
                sourceLoc = game.HandyFunctionsObj.GetLocationByID(sourceLocId)
            End If

            'Research point cost depends on the number of zones the regime holds
            instanceCount = 0
            ' Counts the regime's zones: rows whose column 8 equals the regime id and whose column
            ' 6 (location id) is positive.
            For k = 0 To game.Data.StringListObj(indexInstance1List).Length
                tmp = CInt(Val(game.Data.StringListObj(indexInstance1List).Data(k, 8)))
                tmp2 = CInt(Val(game.Data.StringListObj(indexInstance1List).Data(k, 6)))
                If tmp2 > 0 And tmp = regimeId Then instanceCount += 1
            Next
            resPtCost = 20
            If instanceCount > 0 Then
                ' The cost falls with the square root of the zone count and never drops below 20.
                ' For example, 4 zones give 100/2 = 50, 9 zones give 33, and 25 or more zones give
                ' 20. With no zones the cost stays 20.
                resPtCost = CInt(100 / Math.Sqrt(instanceCount))
                If resPtCost < 20 Then resPtCost = 20
            End If

            sourcePop = CInt(Val(game.Data.StringListObj(indexPopulationList).GetData2(0, instanceId, 1, "pop", 2)))
            sourceWorkers = CInt(Val(game.Data.StringListObj(indexPopulationList).GetData2(0, instanceId, 1, "worker", 2)))

            ' Sparsely populated source zones are cheaper, with a per-band floor. For example, a
            ' cost of 33 with 30 people in total becomes 33/4 = 8, which the floor raises to 10.
            ' At 100 or more people the cost is unchanged.
            If sourcePop + sourceWorkers < 25 Then
                resPtCost = CInt(resPtCost / 8)
                resPtCost = Math.Max(5, resPtCost)
            ElseIf sourcePop + sourceWorkers < 50 Then
                resPtCost = CInt(resPtCost / 4)
                resPtCost = Math.Max(10, resPtCost)
            ElseIf sourcePop + sourceWorkers < 100 Then
                resPtCost = CInt(resPtCost / 2)
                resPtCost = Math.Max(15, resPtCost)
            End If

            ' The points are deducted without checking the balance first, and the total is clamped
            ' at zero, so a regime short of points still gets the merge.
            game.Data.RegimeObj(game.Data.Turn).ResPts -= resPtCost
            If 0 > game.Data.RegimeObj(game.Data.Turn).ResPts Then game.Data.RegimeObj(game.Data.Turn).ResPts = 0

            'Zone that will be merged away
            sourcePopHappy = CInt(Val(game.Data.StringListObj(indexPopulationList).GetData2(0, instanceId, 1, "popHapiness", 2)))
            sourceLoyalty = CInt(Val(game.Data.StringListObj(indexPopulationList).GetData2(0, instanceId, 1, "popLoyalty", 2)))
            sourceWorkerHappy = CInt(Val(game.Data.StringListObj(indexPopulationList).GetData2(0, instanceId, 1, "workerHapiness", 2)))
            sourceCas = CInt(Val(game.Data.StringListObj(indexPopulationList).GetData2(0, instanceId, 1, "cas", 2)))
            sourceUnrest = CInt(Val(game.Data.StringListObj(indexPopulationList).GetData2(0, instanceId, 1, "unrest", 2)))
            ' Negative potentials are treated as 0. This keeps the worker-hit formula below from
            ' dividing by a negative number.
            sourcePotential = Math.Max(0, CInt(Val(game.Data.StringListObj(indexAssignmentList).GetData(0, instanceId, 2))))
            sourceType = CInt(Val(game.Data.StringListObj(indexInstance1List).GetData(0, instanceId, 9)))
            freeType = CInt(Val(game.Data.StringListObj(indexRankList).GetData(0, regimeId, 2)))

            ' A zone of the regime's free type with no CAS value counts as fully CAS (100).
            If sourceCas <= 0 And sourceType = freeType Then
                sourceCas = 100
            End If

            'Zone that receives the merger
            targetRegime = CInt(Val(game.Data.StringListObj(indexInstance1List).GetData(0, targetInstanceId, 8)))
            setLoc = game.Data.StringListObj(indexInstance1List).GetData(0, targetInstanceId, 7)
            targetCas = CInt(Val(game.Data.StringListObj(indexPopulationList).GetData2(0, targetInstanceId, 1, "cas", 2)))
            targetLoyalty = CInt(Val(game.Data.StringListObj(indexPopulationList).GetData2(0, targetInstanceId, 1, "popLoyalty", 2)))
            targetType = CInt(Val(game.Data.StringListObj(indexInstance1List).GetData(0, targetInstanceId, 9)))
            targetPotential = Math.Max(0, CInt(Val(game.Data.StringListObj(indexAssignmentList).GetData(0, targetInstanceId, 2))))
            targetPop = CInt(Val(game.Data.StringListObj(indexPopulationList).GetData2(0, targetInstanceId, 1, "pop", 2)))
            targetPopHappy = CInt(Val(game.Data.StringListObj(indexPopulationList).GetData2(0, targetInstanceId, 1, "popHapiness", 2)))
            targetWorkerHappy = CInt(Val(game.Data.StringListObj(indexPopulationList).GetData2(0, targetInstanceId, 1, "workerHapiness", 2)))
            targetWorkers = CInt(Val(game.Data.StringListObj(indexPopulationList).GetData2(0, targetInstanceId, 1, "worker", 2)))
            targetLocId = CInt(Val(game.Data.StringListObj(indexInstance1List).GetData(0, targetInstanceId, 6)))
            targetLoc = -1
            If targetLocId > 0 Then
                targetLoc = game.HandyFunctionsObj.GetLocationByID(targetLocId)
            End If

            If targetCas <= 0 And targetType = freeType Then
                targetCas = 100
            End If

            tmp = 0
            canRefuse = False
            ' Sets movePercent, the share of source population that will move. A free-type source
            ' moves everyone and cannot refuse. A free-type target moves the source's CAS share.
            ' Different types move sourceCas*targetCas/100, and matching types move
            ' (100-sourceCas)*(100-targetCas)/100. Example with CAS values 60 and 80: different
            ' types give 48, matching types give 8.
            If sourceType = freeType And targetType = freeType Then
                tmp = 100
            ElseIf sourceType = freeType Then
                tmp = 100
            ElseIf targetType = freeType Then
                tmp = sourceCas
                canRefuse = True
            ElseIf sourceType <> targetType Then
                tmp = CInt(sourceCas * targetCas / 100)
                canRefuse = True
            ElseIf sourceType = targetType Then
                tmp = CInt((100 - sourceCas) * (100 - targetCas) / 100)
                canRefuse = True
            End If

            movePercent = tmp
            refuseChance = 0
            ' The refusal chance is 100 minus the smaller of movePercent and source loyalty, and
            ' it only applies when refusal is possible. Example: movePercent 48 and loyalty 70
            ' give a refusal chance of 52.
            tmp2 = Math.Min(tmp, sourceLoyalty)
            If tmp2 < 100 And canRefuse Then
                tmp2 = 100 - tmp2
                refuseChance = tmp2
            End If

            popHitMax = 0
            workerHitMax = 0
            ' The population happiness hit is twice the missing loyalty, capped at 75. Loyalty 70
            ' gives 60, loyalty 50 or lower gives 75, and full loyalty gives no hit.
            If sourceLoyalty < 100 Then
                tmp2 = 100 - sourceLoyalty
                tmp2 *= 2
                If tmp2 > 75 Then tmp2 = 75
                popHitMax = tmp2
            End If
            ' The worker hit scales with how much potential the workers lose by moving. Example:
            ' potentials 80 and 20 give 60/80*50 = 37.5, which CInt rounds to 38. Because
            ' targetPotential is at least 0, tmp3 > 0 guarantees sourcePotential > 0, so there is
            ' no division by zero.
            If sourceWorkers > 0 Then
                tmp3 = sourcePotential - targetPotential
                If tmp3 > 0 Then
                    tmp4 = CInt(tmp3 / sourcePotential * 50)
                    workerHitMax = tmp4
                End If
            End If

            assignStr = ""
            relation = CInt(Val(game.Data.StringListObj(indexStoryList).GetData(0, characterId, 20)))
            adminCP = CInt(Val(game.Data.StringListObj(indexStoryList).GetData(0, characterId, 47)))
            ' The relation loss is relation * (0.66*adminCP) / 100, reduced when the source is
            ' tiny compared with the target. The +1 terms keep the ratio defined when the target
            ' is empty. Example: adminCP 50 gives 33, and relation 60 gives a loss of 20. A ratio
            ' of 0.1 then caps the loss at min(20, 12) = 12, leaving relation 48. Ratios above
            ' 0.32 keep the full loss.
            tmp = CInt(adminCP * 0.66)
            tmp2 = CInt(relation * tmp / 100)
            peopleRatio = CSng((sourceWorkers + sourcePop + 1) / (targetWorkers + targetPop + 1))
            If peopleRatio <= 0.01 Then
                tmp2 = 0
            ElseIf peopleRatio <= 0.02 Then
                tmp2 = 0
            ElseIf peopleRatio <= 0.04 Then
                tmp2 = CInt(Math.Min(5.0, tmp2 * 0.2))
            ElseIf peopleRatio <= 0.08 Then
                tmp2 = CInt(Math.Min(10.0, tmp2 * 0.4))
            ElseIf peopleRatio <= 0.16 Then
                tmp2 = CInt(Math.Min(20.0, tmp2 * 0.6))
            ElseIf peopleRatio <= 0.32 Then
                tmp2 = CInt(Math.Min(30.0, tmp2 * 0.8))
            End If
            relation -= tmp2

            assignStr += "Relation with Governor reduced with -" + tmp2.ToString + " points. (new relation is " + relation.ToString + ")" + vbNewLine

            ' The new relation is stored before the roll, so the roll below already sees the
            ' reduced value if it reads this column.
            game.Data.StringListObj(indexStoryList).SetData(0, characterId, 20, relation, False)

            'Leadership roll against the expected negative effects
            diceroll = CheckHardcoded_SkillRoll(characterId, 3, True, 50, True, False, False, False, False, False)

            ' The difficulty is three times the larger of the two hit maxima. On success statMod
            ' becomes diceroll + 50 (a roll of 120 gives 170); on failure it stays 100. Every
            ' later penalty and the refusal chance are multiplied by 100/statMod, so a higher roll
            ' shrinks them more.
            tmp = Math.Max(popHitMax * 3, workerHitMax * 3)
            statMod = 100
            If diceroll >= tmp Then
                assignStr += "Succesful Leadership roll with " + diceroll.ToString + " versus difficulty " + tmp.ToString + ". Governor succeeds to reduce the negative effects and refusal chances." + vbNewLine
                statMod = 150 + (diceroll - 100)
            Else
                assignStr += "Failed Leadership roll with " + diceroll.ToString + " versus difficulty " + tmp.ToString + "." + vbNewLine
            End If

            refused = False
            ' Example: a refusal chance of 52 with statMod 170 becomes 31. Next(0, 100) returns
            ' 0–99, so a chance of 100 or more always refuses. AI regimes are never refused.
            refuseChance = CInt(refuseChance * 100 / statMod)
            If DrawMod.RandyNumber.Next(0, 100) < refuseChance Then refused = True
            If game.Data.RegimeObj(game.Data.Turn).AI Then refused = False

            avoidedRebellion = False
            If refused Then
                ' A refusing population gets a second chance to give in when it is small next to
                ' the target. At a ratio of 0.16 or less the chance is 25–100%; for example, a
                ' ratio of 0.05 gives 50%. Larger ratios get no second chance.
                popWillingness = CSng((sourceWorkers + sourcePop + 1) / (targetWorkers + targetPop + 1))
                popWillingnessScore = 0
                If popWillingness <= 0.01 Then
                    popWillingnessScore = 100
                ElseIf popWillingness <= 0.02 Then
                    popWillingnessScore = 100
                ElseIf popWillingness <= 0.04 Then
                    popWillingnessScore = 75
                ElseIf popWillingness <= 0.08 Then
                    popWillingnessScore = 50
                ElseIf popWillingness <= 0.16 Then
                    popWillingnessScore = 25
                End If
                If popWillingnessScore > 0 Then
                    assignStr += vbNewLine + "Populace is not willing. Rebellion hangs in the air, but Populace of Zone realizes it is only " + CInt(popWillingness * 100.0F).ToString + "% of target Zone and is hesitating if resistance will not be futile." + vbNewLine
                    assignStr += vbNewLine + "There is a " + popWillingnessScore.ToString + "% to avoid Rebellion."
                    If popWillingnessScore > DrawMod.RandyNumber.Next(0, 100) Then
                        avoidedRebellion = True
                        refused = False
                        assignStr += vbNewLine + "Rebellion was avoided, Populace accepts the inevitable." + vbNewLine
                    Else
                        assignStr += vbNewLine + "Rebellion could not be avoided this time." + vbNewLine
                    End If
                End If
            End If

            If refused Then
                assignStr += vbNewLine + "Alas... I have failed. There was much protest and mayhem. The population refuses to move out." + vbNewLine
                ' The refusal penalties hit the source zone, each divided through statMod. Unrest
                ' rises by Helper_GetInversePercentage applied to the current unrest and a random
                ' 15–44. Population happiness falls by 10–29% of its current value, and worker
                ' happiness by 5–14%. Example: happiness 80 with a roll of 20 and statMod 100
                ' loses 16.
                tmp = sourceUnrest
                tmp2 = DrawMod.RandyNumber.Next(15, 45)
                tmp3 = Helper_GetInversePercentage(sourceUnrest, tmp2, 100)
                tmp3 = CInt(tmp3 * 100 / statMod)
                sourceUnrest += tmp3
                assignStr += "Unrest went up with +" + tmp3.ToString + " points." + vbNewLine
                game.Data.StringListObj(indexPopulationList).SetData2(0, instanceId, 1, "unrest", 2, sourceUnrest, True)

                tmp = sourcePopHappy
                tmp2 = DrawMod.RandyNumber.Next(10, 30)
                tmp3 = CInt(sourcePopHappy * (tmp2 / 100))
                tmp3 = CInt(tmp3 * 100 / statMod)
                sourcePopHappy -= tmp3
                assignStr += "Population Happiness went down with -" + tmp3.ToString + " points." + vbNewLine
                game.Data.StringListObj(indexPopulationList).SetData2(0, instanceId, 1, "popHapiness", 2, sourcePopHappy, True)

                tmp = sourceWorkerHappy
                tmp2 = DrawMod.RandyNumber.Next(5, 15)
                tmp3 = CInt(sourceWorkerHappy * (tmp2 / 100))
                tmp3 = CInt(tmp3 * 100 / statMod)
                sourceWorkerHappy -= tmp3
                assignStr += "Worker Happiness went down with -" + tmp3.ToString + " points." + vbNewLine
                game.Data.StringListObj(indexPopulationList).SetData2(0, instanceId, 1, "workerHapiness", 2, sourceWorkerHappy, True)
            Else
                merge = True
                If avoidedRebellion Then
                    assignStr += vbNewLine + "So your wishes have been executed." + vbNewLine
                Else
                    assignStr += vbNewLine + "Understood, sir. Your wishes have been executed." + vbNewLine
                End If
                ' The moved population truncates toward CInt rounding. Example: pop 40 at 48%
                ' moves 19 and leaves 21, who become free folk further down.
                movedPop = CInt(sourcePop * movePercent / 100)
                leftPop = sourcePop - movedPop
                ' The guard keeps the divisors below positive as long as the counts are not
                ' negative.
                If movedPop > 0 Or sourceWorkers > 0 Then
                    For k = 1 To 3
                        tmps = ""
                        If k = 1 Then tmps = "danger"
                        If k = 2 Then tmps = "unrest"
                        If k = 3 Then tmps = "fear"
                        sourceValue = CInt(Val(game.Data.StringListObj(indexPopulationList).GetData2(0, instanceId, 1, tmps, 2)))
                        targetValue = CInt(Val(game.Data.StringListObj(indexPopulationList).GetData2(0, targetInstanceId, 1, tmps, 2)))
                        ' Danger, unrest and fear become weighted averages. Source values are
                        ' weighted by movers plus source workers, and target values by the
                        ' target's population plus workers. Example: source unrest 30 over 20
                        ' people and target unrest 10 over 80 people give (600+800)/100 = 14.
                        tmp2 = CInt((sourceValue * (movedPop + sourceWorkers) + targetValue * (targetPop + targetWorkers)) / (movedPop + targetPop + sourceWorkers + targetWorkers))
                        game.Data.StringListObj(indexPopulationList).SetData2(0, targetInstanceId, 1, tmps, 2, tmp2, True)
                    Next
                End If
                ' Private stocks and debt are added to the target in full, regardless of
                ' movePercent.
                For k = 1 To 5
                    tmps = ""
                    If k = 1 Then tmps = "popCredits"
                    If k = 2 Then tmps = "privateFood"
                    If k = 3 Then tmps = "privateMetal"
                    If k = 4 Then tmps = "privateOil"
                    If k = 5 Then tmps = "privateDebt"
                    sourceValue = CInt(Val(game.Data.StringListObj(indexPopulationList).GetData2(0, instanceId, 1, tmps, 2)))
                    targetValue = CInt(Val(game.Data.StringListObj(indexPopulationList).GetData2(0, targetInstanceId, 1, tmps, 2)))
                    tmp2 = sourceValue + targetValue
                    game.Data.StringListObj(indexPopulationList).SetData2(0, targetInstanceId, 1, tmps, 2, tmp2, True)
                Next
                ' The departure hits are applied before the blending below, so the target's new
                ' happiness averages in the already reduced source value. Each hit is a random
                ' percentage from one third of the maximum up to just below the maximum, scaled by
                ' statMod.
                If movedPop > 0 And popHitMax > 0 Then
                    tmp = sourcePopHappy
                    tmp2 = DrawMod.RandyNumber.Next(CInt(popHitMax / 3), popHitMax)
                    tmp3 = CInt(sourcePopHappy * (tmp2 / 100))
                    tmp3 = CInt(tmp3 * 100 / statMod)
                    sourcePopHappy -= tmp3
                    assignStr += "Departing Population Happiness went down with -" + tmp3.ToString + " points." + vbNewLine
                    game.Data.StringListObj(indexPopulationList).SetData2(0, instanceId, 1, "popHapiness", 2, sourcePopHappy, True)
                End If
                If sourceWorkers > 0 And workerHitMax > 0 Then
                    tmp = sourceWorkerHappy
                    tmp2 = DrawMod.RandyNumber.Next(CInt(workerHitMax / 3), workerHitMax)
                    tmp3 = CInt(sourceWorkerHappy * (tmp2 / 100))
                    tmp3 = CInt(tmp3 * 100 / statMod)
                    sourceWorkerHappy -= tmp3
                    assignStr += "Departing Worker Happiness went down with -" + tmp3.ToString + " points." + vbNewLine
                    game.Data.StringListObj(indexPopulationList).SetData2(0, instanceId, 1, "workerHapiness", 2, sourceWorkerHappy, True)
                End If

                If movedPop > 0 Or sourceWorkers > 0 Then
                    ' Loyalty uses the same weights as danger, unrest and fear, with the target
                    ' loyalty read before any change.
                    tmp2 = CInt((sourceLoyalty * (movedPop + sourceWorkers) + targetLoyalty * (targetPop + targetWorkers)) / (movedPop + targetPop + sourceWorkers + targetWorkers))
                    assignStr += "New Loyalty is " + tmp2.ToString + "." + vbNewLine
                    targetLoyalty = tmp2
                    game.Data.StringListObj(indexPopulationList).SetData2(0, targetInstanceId, 1, "popLoyalty", 2, targetLoyalty, True)
                End If

                If movedPop > 0 Then
                    assignStr += movedPop.ToString + "00 Population has moved to " + setLoc + "." + vbNewLine
                    ' CAS and population happiness are weighted by population only, not workers.
                    ' targetPop is raised only after both averages are computed, so they use the
                    ' old target population. The "00" appended to counts in the report shows them
                    ' in hundreds.
                    tmp = CInt((sourceCas * movedPop + targetCas * targetPop) / (movedPop + targetPop))
                    tmp3 = CInt((sourcePopHappy * movedPop + targetPopHappy * targetPop) / (movedPop + targetPop))
                    assignStr += "New CAS is " + tmp.ToString + "." + vbNewLine
                    targetCas = tmp
                    game.Data.StringListObj(indexPopulationList).SetData2(0, targetInstanceId, 1, "cas", 2, targetCas, True)
                    assignStr += "New Population Happiness is " + tmp3.ToString + "." + vbNewLine
                    targetPopHappy = tmp3
                    game.Data.StringListObj(indexPopulationList).SetData2(0, targetInstanceId, 1, "popHapiness", 2, targetPopHappy, True)
                    targetPop += movedPop
                    game.Data.StringListObj(indexPopulationList).SetData2(0, targetInstanceId, 1, "pop", 2, targetPop, True)
                End If
                If sourceWorkers > 0 Then
                    assignStr += sourceWorkers.ToString + "00 Workers have moved to " + setLoc + "." + vbNewLine
                    ' sourceWorkers > 0 keeps this divisor positive.
                    tmp3 = CInt((sourceWorkerHappy * sourceWorkers + targetWorkerHappy * targetWorkers) / (sourceWorkers + targetWorkers))
                    targetWorkerHappy = tmp3
                    game.Data.StringListObj(indexPopulationList).SetData2(0, targetInstanceId, 1, "workerHapiness", 2, targetWorkerHappy, True)
                    targetWorkers += sourceWorkers
                    game.Data.StringListObj(indexPopulationList).SetData2(0, targetInstanceId, 1, "worker", 2, targetWorkers, True)
                End If

                freeFolkVar = game.Data.FindLibVar("freeFolk", stringListName)
                zonesVar = game.Data.FindLibVar("zones", stringListName)

                'Population that does not move joins the free folk in the old zone
                If leftPop > 0 Then
                    assignStr += leftPop.ToString + "00 Population has melted away to join the Free Folk in the old Zone '" + locname + "'." + vbNewLine
                    ' The non-moving population is added to the freeFolk hex variable on the
                    ' source location's hex, and to the source instance's "freefolk" population
                    ' entry.
                    att.x = game.Data.LocObj(sourceLoc).X
                    att.y = game.Data.LocObj(sourceLoc).Y
                    att.onmap = True
                    If att.onmap Then
                        tmp2 = game.Data.MapObj(0).HexObj(att.x, att.y).GetHexLibVarValue(freeFolkVar)
                        tmp2 += leftPop
                        game.Data.MapObj(0).HexObj(att.x, att.y).SetHexLibVarValue(freeFolkVar, tmp2)
                        If sourceInstanceId > 0 Then
                            tmp = CInt(Val(game.Data.StringListObj(indexPopulationList).GetData2(0, sourceInstanceId, 1, "freefolk", 2)))
                            tmp += leftPop
                            game.Data.StringListObj(indexPopulationList).SetData2(0, sourceInstanceId, 1, "freefolk", 2, tmp, False)
                        End If
                    End If
                End If

                'Reassign all references from the old zone to the target zone
                For k = 0 To game.Data.StringListObj(indexCharacterList).Length
                    ' Characters pointing at the source instance in column 0 or column 14 are
                    ' moved to the target instance.
                    If CInt(Val(game.Data.StringListObj(indexCharacterList).Data(k, 0))) = sourceInstanceId Then
                        game.Data.StringListObj(indexCharacterList).Data(k, 0) = targetInstanceId.ToString
                    End If
                Next
                For k = 0 To game.Data.StringListObj(indexCharacterList).Length
                    If CInt(Val(game.Data.StringListObj(indexCharacterList).Data(k, 14))) = sourceInstanceId Then
                        game.Data.StringListObj(indexCharacterList).Data(k, 14) = targetInstanceId.ToString
                    End If
                Next
                ' Deletes the source zone's own instance row, found by its id in column 0.
                tmp = game.Data.StringListObj(indexInstance1List).FindRow(0, sourceInstanceId)
                game.Data.StringListObj(indexInstance1List).RemoveRow(tmp)

                ' Walks backwards so RemoveRow does not shift rows that have not been visited yet;
                ' this also clears the rows just updated for free folk.
                For k = game.Data.StringListObj(indexPopulationList).Length To 0 Step -1
                    If CInt(Val(game.Data.StringListObj(indexPopulationList).Data(k, 0))) = sourceInstanceId Then
                        game.Data.StringListObj(indexPopulationList).RemoveRow(k)
                    End If
                Next

                For k = game.Data.StringListObj(indexStoryHookList).Length To 0 Step -1
                    If CInt(Val(game.Data.StringListObj(indexStoryHookList).Data(k, 1))) = sourceInstanceId Then
                        ' For a "spies" hook on the source, the count in column 3 is added to the
                        ' matching target row (same column 0 key, target instance, "spies")
                        ' through GetData3/SetData3, and then the source row is dropped. All other
                        ' hooks on the source are simply dropped.
                        If game.Data.StringListObj(indexStoryHookList).Data(k, 2) = "spies" Then
                            tmp = CInt(Val(game.Data.StringListObj(indexStoryHookList).GetData3(0, CInt(Val(game.Data.StringListObj(indexStoryHookList).Data(k, 0))), 1, targetInstanceId, 2, "spies", 3)))
                            tmp += CInt(Val(game.Data.StringListObj(indexStoryHookList).Data(k, 3)))
                            game.Data.StringListObj(indexStoryHookList).SetData3(0, CInt(Val(game.Data.StringListObj(indexStoryHookList).Data(k, 0))), 1, targetInstanceId, 2, "spies", 3, tmp, True)
                            game.Data.StringListObj(indexStoryHookList).RemoveRow(k)
                        Else
                            game.Data.StringListObj(indexStoryHookList).RemoveRow(k)
                        End If
                    End If
                Next
                ' Every map hex whose zones variable holds the source id is reassigned to the
                ' target, so the source zone leaves no hexes behind.
                For hexX = 0 To game.Data.MapObj(0).MapWidth
                    For hexY = 0 To game.Data.MapObj(0).MapHeight
                        tmp2 = game.Data.MapObj(0).HexObj(hexX, hexY).GetHexLibVarValue(zonesVar)
                        If tmp2 = sourceInstanceId Then
                            game.Data.MapObj(0).HexObj(hexX, hexY).SetHexLibVarValue(zonesVar, targetInstanceId)
                        End If
                    Next
                Next
                ' Historical units store their zone in hisvar 51, which is remapped the same way.
                For k = 0 To game.Data.HistoricalUnitCounter
                    If game.Data.HistoricalUnitObj(k).GiveHisVarValue(51) = sourceInstanceId Then
                        game.Data.HistoricalUnitObj(k).SetHisVarValue(51, targetInstanceId)
                    End If
                Next
                indexLinkList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 157, 0, 0))
                ' Rewrites both ends of each link row that names the source instance.
                For k = game.Data.StringListObj(indexLinkList).Length To 0 Step -1
                    If CInt(Val(game.Data.StringListObj(indexLinkList).Data(k, 0))) = sourceInstanceId Then
                        game.Data.StringListObj(indexLinkList).Data(k, 0) = targetInstanceId.ToString
                    End If
                    If CInt(Val(game.Data.StringListObj(indexLinkList).Data(k, 1))) = sourceInstanceId Then
                        game.Data.StringListObj(indexLinkList).Data(k, 1) = targetInstanceId.ToString
                    End If
                Next

                'Move all items to the target location and clear the old one
                game.Data.LocObj(targetLoc).items.list.AddWeight(game.Data.LocObj(sourceLoc).items.list)
                ' The source list is replaced only after its items have been added to the target,
                ' so nothing is counted twice. The hex type is then recomputed for the source
                ' location's coordinates.
                game.Data.LocObj(sourceLoc).items.list = New SimpleList
                Helper_SetLocationTypeForHex(game.Data.LocObj(sourceLoc).X, game.Data.LocObj(sourceLoc).Y, game.Data.LocObj(sourceLoc).X, game.Data.LocObj(sourceLoc).Y)
            End If
        Else
            ' No merge happened: nothing is charged and the population lists are untouched.
            assignStr = "Happy to stay at my post, sir." + vbNewLine
        End If

        ' Runs on both paths and removes the relation row that matches this story id in column 11
        ' and the source instance in column 12.
        tmp = game.Data.StringListObj(indexRelationList).FindRow2(11, storyId, 12, instanceId)
        game.Data.StringListObj(indexRelationList).RemoveRow(tmp)

        'Remove all story hooks related to the merged zone
        If regimeDecision > 0 Then
            ' The loop runs backwards because rows are deleted. Among rows whose column 1 equals
            ' 3, rows with type 60 that point at the source instance are removed, and so are rows
            ' with type 70 whose column 4 text contains the old zone name, compared
            ' case-insensitively by lowering both.
            For k = game.Data.StringListObj(indexRelationList).Length To 0 Step -1
                tmp = CInt(Val(game.Data.StringListObj(indexRelationList).Data(k, 1)))
                If tmp = 3 Then
                    tmp2 = CInt(Val(game.Data.StringListObj(indexRelationList).Data(k, 2)))
                    If tmp2 = 60 Then
                        tmp3 = CInt(Val(game.Data.StringListObj(indexRelationList).Data(k, 12)))
                        If tmp3 = instanceId Then
                            game.Data.StringListObj(indexRelationList).RemoveRow(k)
                        End If
                    End If
                    If tmp2 = 70 Then
                        hookText = game.Data.StringListObj(indexRelationList).Data(k, 4).ToLower
                        If InStr(hookText, locname.ToLower, CompareMethod.Binary) > 0 Then
                            game.Data.StringListObj(indexRelationList).RemoveRow(k)
                        End If
                    End If
                End If
            Next
        End If

        ' Only human regimes see the vidcom report that carries the accumulated assignStr; for AI
        ' turns the text is built but never shown.
        If Not game.Data.RegimeObj(game.Data.Turn).AI Then
            Helper_PlayWav_Acknowledged(characterId, False)
            Helper_Vidcom_Setup(characterId, False)
            Helper_Vidcom_Text(assignStr, False)
            helper_vidcom_buttons(Nothing, False)
        End If

        ' After a merge the character's columns 6 and 7 in the story list are set to 1 and 0, and
        ' a leader log entry records the lost governorship.
        If merge Then
            game.Data.StringListObj(indexStoryList).SetData(0, characterId, 6, 1, False)
            game.Data.StringListObj(indexStoryList).SetData(0, characterId, 7, 0, False)
            AddLeaderLog(characterId, "Lost governorship of " + locname + " due to a merger.")
        End If
    End Sub
End Class
