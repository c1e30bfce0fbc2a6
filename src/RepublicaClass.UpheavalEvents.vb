' Runs three round-scheduled regime upheaval events (landslide election, purge and crusade) and a
' round-one reseeding of zone faction and character attitudes. Each event reads its trigger round
' from the regime's record in the upheaval list and exits unless it equals the current round. It
' then needs a FindRow2 hit for the regime in the conflict-factions list, resolves an outcome,
' raises "virtus" (capped at 1000), and adds a cinematic plus a regime news report. Finally it
' sets its trigger back to 0 so it fires once. InitialAdaptFactionsToRegime does nothing after
' round 1 and rewrites faction and characteristic rows from the regime's attitude weights.
Partial Public Class RepublicaClass


#Region "Upheaval Event Functions"

    Sub UpheavalEvent_Landslide(ByVal regId As Integer)
        Dim i As Integer
        Dim tString As String
        Dim z As Integer
        Dim zRel As Integer
        Dim rawNum As Integer
        Dim facotrNumer As Integer
        Dim k As Integer
        Dim z1 As Integer
        Dim tSng As Single
        Dim ancientRegimeId As Integer

        Dim government_factionData As SimpleList


        Dim manageData As String = "SE_Data"
        Dim rList_SE_Politics As String = "SE_Politics"

        ' Each list id comes from CheckStringlistID for a numbered list in the SE_Data or
        ' SE_Politics group, and GetStringListByID turns it into the index that StringListObj
        ' takes; several of these ids are looked up in every method even where they are not read.
        Dim logListId As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(manageData, 200, 0, 0))
        Dim reportListID As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(manageData, 143, 0, 0))
        Dim regimeUpheavalListID As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(manageData, 210, 0, 0))
        Dim rList_LoyalistFactionId As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(manageData, 306, 0, 0))

        Dim rList_RaiseCharId As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(rList_SE_Politics, 572, 0, 0))
        Dim rList_DeposeCharId As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(rList_SE_Politics, 573, 0, 0))

        Dim politics_CharacteristicsId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(manageData, 169, 0, 0))
        Dim politics_FactionsId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(manageData, 168, 0, 0))

        Dim politics_ConflictsId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(manageData, 372, 0, 0))
        Dim politics_GovernmentId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(manageData, 255, 0, 0))


        Dim election As Integer
        ' The record holds the round in which the landslide is due; 0 or any other round makes the
        ' method return at once.
        election = Val(game.Data.StringListObj(regimeUpheavalListID).GetData2(0, regId, 1, "landslide", 2))

        Dim scandalCount As Integer
        scandalCount = Val(game.Data.StringListObj(regimeUpheavalListID).GetData2(0, regId, 1, "scandalCount", 2))

        Dim landslideFactionId As Integer = 0
        If election <> game.Data.Round Then Exit Sub

        'check if running for election
        Dim politics_ConflictFactionsID As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(manageData, 388, 0, 0))
        Dim z2 As Integer = 10

        Dim isRunningForElection As Boolean
        Dim isElection As Boolean
        Dim isCoup As Boolean
        ' FindRow2 returns -1 when no row matches regId. All three event methods compute the same
        ' three flags, but this one only continues when the first lookup hits.
        Dim isRunningForElection_Faction As Integer = Val(game.Data.StringListObj(politics_ConflictFactionsID).FindRow2(1, 11, 0, regId))
        Dim isRunningForElection_Which As Integer = Val(game.Data.StringListObj(politics_ConflictFactionsID).FindRow2(1, 28, 0, regId))
        Dim isRunningForElection_regId As Integer = Val(game.Data.StringListObj(politics_ConflictFactionsID).FindRow2(1, 29, 0, regId))
        If isRunningForElection_Faction > -1 Then isRunningForElection = True
        If isRunningForElection_Which > -1 Then isElection = True
        If isRunningForElection_regId > -1 Then isCoup = True

        If isRunningForElection = False Then Exit Sub

        'create government faction selection and store all suitable government members
        government_factionData = New SimpleList
        ' The loop runs to Length inclusive and keeps rows whose column 3 is this regime,
        ' collecting column 0 as the candidate id and column 11 as its sort weight.
        For i = 0 To game.Data.StringListObj(logListId).Length
            zRel = Val(game.Data.StringListObj(logListId).Data(i, 3))
            If zRel = regId Then
                z = Val(game.Data.StringListObj(logListId).Data(i, 0))
                z1 = Val(game.Data.StringListObj(logListId).Data(i, 11))

                government_factionData.Add(z, z1, 0, 0, 0, 0, 0, True, False)
            End If
        Next

        ' Counter is the last index, and -1 when empty, so this returns unless at least two
        ' candidates exist; the weighting below divides by Counter.
        If government_factionData.Counter < 1 Then Exit Sub

        government_factionData.SortHighSpeed()

        ' Replaces each weight with ((Counter - i) / Counter)² times a random 300 to 1000,
        ' favouring early entries of the sorted order. With Counter = 2, the factors are 1, 0.25
        ' and 0, so index 0 scores at least 300 against at most 250 and always wins; from Counter
        ' = 3 (factor 0.444 for index 1) an upset becomes possible.
        For i = 0 To government_factionData.Counter
            tSng = (government_factionData.Counter - i) / government_factionData.Counter
            tSng = tSng * tSng
            government_factionData.Weight(i) = tSng * RandyNumber.Next(300, 1000)
        Next

        ' After the descending sort, Id(0) holds the highest randomized weight and becomes the
        ' landslide faction.
        government_factionData.ReverseSortHighSpeed(False)

        landslideFactionId = government_factionData.Id(0)

        game.Data.StringListObj(regimeUpheavalListID).SetData2(0, regId, 1, "voteLast", 2, 0, False)

        rawNum = Val(game.Data.StringListObj(regimeUpheavalListID).GetData2(0, regId, 1, "virtus", 2))

        ' The gain is a dice roll with parameters 20 and 2 plus 5. Repeat scandals divide it by
        ' the square root of scandalCount, and the Integer assignment rounds: a raw 30 with
        ' scandalCount 4 becomes 15, adding 150 virtus.
        facotrNumer = game.EventRelatedObj.Helper_RollDice(20, 2) + 5
        If scandalCount > 1 Then
            facotrNumer = facotrNumer / Math.Sqrt(scandalCount)
        End If

        ' Virtus moves in steps of ten per gain point and never exceeds 1000, while the report
        ' text shows the unscaled gain.
        rawNum = rawNum + (facotrNumer * 10)
        If rawNum > 1000 Then rawNum = 1000

        game.Data.StringListObj(regimeUpheavalListID).SetData2(0, regId, 1, "virtus", 2, rawNum, False)

        ' k is the highest value in the list named by rule variable 971, divided by ten with
        ' Integer rounding, floored at 0 and raised by one, so it is at least 1; 47 gives 4.7,
        ' rounded to 5, then 6. It is passed as the first cinematic argument.
        ancientRegimeId = game.HandyFunctionsObj.GetStringListByID(game.Data.RuleVar(971))

        k = game.Data.StringListObj(ancientRegimeId).GetHighestValue(0, False)
        k = k / 10
        If k < 0 Then k = 0
        k = k + 1

        If k < 1 Then k = 1

        ' The faction's display text is read from column 4 of the same list the candidates were
        ' collected from, keyed by the winning id.
        tString = "In the wake of the recent scandal, the " & game.Data.StringListObj(logListId).GetData(0, landslideFactionId, 4)
        tString = tString & " is about to score a landslide election result! "
        tString = tString & "The Populace is very hopeful this surprise election result will re-invigorate the <nation>. "
        tString = tString & "Virtus +" & facotrNumer.ToString & "."
        game.EventRelatedObj.Helper_AddCinematic(k, "Landslide Election Result", tString, "", "shadow/complex1/landslide.jpg", 3, -1, Nothing, -1, -1, "", "")
        game.EventRelatedObj.Helper_AddDetailedReport(DetailType.RegimeNewsWithoutCinematic, regId, tString, -1)
        ' Clearing the trigger round stops the landslide from firing again next round; the winner
        ' is stored for other code to read.
        game.Data.StringListObj(regimeUpheavalListID).SetData2(0, regId, 1, "landslide", 2, 0, False)
        game.Data.StringListObj(regimeUpheavalListID).SetData2(0, regId, 1, "landslideFactionId", 2, landslideFactionId, True)


    End Sub

    Sub UpheavalEvent_Purge(regId As Integer, Optional ByVal useAI As Boolean = False)

        Dim i As Integer
        Dim valZoneReg As Integer
        Dim mainZoneId As Integer

        Dim k As Integer
        Dim z As Integer
        Dim tString As String

        Dim govFactionId As Integer
        Dim ancientRegimeId As Integer
        Dim ancientLordId As Integer

        Dim rList_LoyalistFactionId As Integer

        Dim manageData As String = "SE_Data"
        Dim rList_SE_Politics As String = "SE_Politics"

        Dim logListId As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(manageData, 200, 0, 0))
        Dim reportListID As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(manageData, 143, 0, 0))
        Dim regimeUpheavalListID As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(manageData, 210, 0, 0))
        rList_LoyalistFactionId = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(manageData, 306, 0, 0))

        Dim rList_RaiseCharId As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(rList_SE_Politics, 572, 0, 0))
        Dim rList_DeposeCharId As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(rList_SE_Politics, 573, 0, 0))

        Dim politics_CharacteristicsId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(manageData, 169, 0, 0))
        Dim politics_FactionsId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(manageData, 168, 0, 0))

        Dim politics_ConflictsId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(manageData, 372, 0, 0))
        Dim politics_GovernmentId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(manageData, 255, 0, 0))

        Dim politics_ZoneInfluencesID As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(manageData, 123, 0, 0))
        Dim politics_PopulationId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(manageData, 160, 0, 0))

        rList_LoyalistFactionId = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(manageData, 306, 0, 0))


        ' The regime's government faction comes from column 2 of its row in the report list, and
        ' column 1 of that faction's loyalist row decides the special outcome: value 4 adds 100 to
        ' the gain and skips the purgeCount damping.
        govFactionId = Val(game.Data.StringListObj(reportListID).GetData(0, regId, 2))
        ancientLordId = Val(game.Data.StringListObj(rList_LoyalistFactionId).GetData(0, govFactionId, 1))

        Dim useGoodEnd As Boolean = False
        If ancientLordId = 4 Then useGoodEnd = True

        Dim purge As Integer
        Dim purgeCount As Integer
        purge = Val(game.Data.StringListObj(regimeUpheavalListID).GetData2(0, regId, 1, "purge", 2))
        purgeCount = Val(game.Data.StringListObj(regimeUpheavalListID).GetData2(0, regId, 1, "purgeCount", 2))


        ' The purge only runs in the round stored under "purge", and only when the second
        ' conflict-faction lookup finds the regime.
        If purge <> game.Data.Round Then Exit Sub

        'check if running for election
        Dim politics_ConflictFactionsID As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(manageData, 388, 0, 0))
        Dim z2 As Integer = 10

        Dim isRunningForElection As Boolean
        Dim isElection As Boolean
        Dim isCoup As Boolean
        Dim isRunningForElection_Faction As Integer = Val(game.Data.StringListObj(politics_ConflictFactionsID).FindRow2(1, 11, 0, regId))
        Dim isRunningForElection_Which As Integer = Val(game.Data.StringListObj(politics_ConflictFactionsID).FindRow2(1, 28, 0, regId))
        Dim isRunningForElection_regId As Integer = Val(game.Data.StringListObj(politics_ConflictFactionsID).FindRow2(1, 29, 0, regId))
        If isRunningForElection_Faction > -1 Then isRunningForElection = True
        If isRunningForElection_Which > -1 Then isElection = True
        If isRunningForElection_regId > -1 Then isCoup = True

        If isElection = False Then Exit Sub

        Dim countCorruptZones As Integer = 0
        Dim countAffectedZones As Integer = 0
        Dim affectedZones As Integer = 0
        Dim unaffectedZones As Integer = 0
        Dim counterCriticsMain As Integer = 0
        Dim counterSoldierMain As Integer = 0

        ' Walks every zone-influence row whose column 8 is this regime; only zones with pop plus
        ' worker of at least 20 in the population list count toward the outcome.
        For i = 0 To game.Data.StringListObj(politics_ZoneInfluencesID).Length
            valZoneReg = Val(game.Data.StringListObj(politics_ZoneInfluencesID).Data(i, 8))
            If valZoneReg = regId Then
                mainZoneId = Val(game.Data.StringListObj(politics_ZoneInfluencesID).Data(i, 0))

                Dim zonePop As Integer = Val(game.Data.StringListObj(politics_PopulationId).GetData2(0, mainZoneId, 1, "pop", 2))
                Dim zoneWorker As Integer = Val(game.Data.StringListObj(politics_PopulationId).GetData2(0, mainZoneId, 1, "worker", 2))

                countCorruptZones += 1

                If zonePop + zoneWorker >= 20 Then

                    countAffectedZones += 1

                    'check for dissidents and purge
                    game.EventRelatedObj.localTempText = ""
                    ' Both branches make the same call, so useGoodEnd does not change how zones
                    ' are fought, only the virtus gain below.
                    If useGoodEnd = True Then
                        game.EventRelatedObj.Helper_UnitFightsVariable(801, mainZoneId, 0, 0, -1, 1.0)
                    Else
                        game.EventRelatedObj.Helper_UnitFightsVariable(801, mainZoneId, 0, 0, -1, 1.0)
                    End If

                    If game.EventRelatedObj.localTempVariableBoolean1 = True Then
                        affectedZones += 1
                    Else
                        unaffectedZones += 1
                    End If
                    counterCriticsMain += game.EventRelatedObj.localTempVariableInt2
                    counterSoldierMain += game.EventRelatedObj.localTempVariableInt1

                End If
            End If
        Next

        Dim facotrNumer As Integer

        ancientRegimeId = game.HandyFunctionsObj.GetStringListByID(game.Data.RuleVar(971))

        k = game.Data.StringListObj(ancientRegimeId).GetHighestValue(0, False)
        k = k / 10
        If k < 0 Then k = 0
        k = k + 1

        If k < 1 Then k = 1

        z = 20

        tString = "A regime-wide Purge has been launched to remove the conspirationist elements."
        ' Maps zone results to the dice size z. All successes give 20; more successes than
        ' failures give 14; failures above twice the successes give 0; anything else gives 5. For
        ' example, 3 vs 2 gives 14, 1 vs 3 gives 0, 2 vs 3 gives 5, and no qualifying zones at all
        ' (0 vs 0) falls through to 5.
        If affectedZones > 0 And unaffectedZones < 1 Then
            tString = tString & " OVERWHELMING SUCCESS !"
            z = 20
        ElseIf affectedZones > unaffectedZones Then
            tString = tString & " OPERATION SUCCESSFUL !"
            z = 14
        ElseIf unaffectedZones > affectedZones * 2 Then
            tString = tString & " OPERATION TOTAL FAILURE !"
            z = 0
        Else
            tString = tString & " OPERATION FAILED !"
            z = 5
        End If

        tString = tString & " Operations where successful in " & affectedZones.ToString & " Zones out of " & countAffectedZones.ToString & ". "
        ' The counters are printed with "00" appended, so a count of 3 reads as 300.
        tString = tString & counterCriticsMain.ToString & "00 critics have been removed or killed. "

        If counterSoldierMain > 0 Then
            tString = tString & counterSoldierMain.ToString & "00 soldiers have been lost during the operations. "
        End If

        Dim virtus As Integer = Val(game.Data.StringListObj(regimeUpheavalListID).GetData2(0, regId, 1, "virtus", 2))

        ' Traced for z = 14, a roll of 20 and purgeCount 4: 25, divided by 2, is 12.5, which
        ' rounds to 12, giving +120 virtus. z = 0 forces 0, z = 5 halves the roll, and the good
        ' end adds 100, which alone reaches the 1000 cap after scaling.
        facotrNumer = game.EventRelatedObj.Helper_RollDice(z, 2) + 5
        If useGoodEnd = True Then facotrNumer += 100
        If z <= 0 Then facotrNumer = 0
        If z <= 5 Then facotrNumer = facotrNumer / 2
        If purgeCount > 1 And useGoodEnd = False Then
            facotrNumer = facotrNumer / Math.Sqrt(purgeCount)
        End If
        virtus = virtus + (facotrNumer * 10)
        If virtus > 1000 Then virtus = 1000
        game.Data.StringListObj(regimeUpheavalListID).SetData2(0, regId, 1, "virtus", 2, virtus, False)


        tString = tString & "Virtus +" & facotrNumer.ToString & "."
        game.EventRelatedObj.Helper_AddCinematic(k, "Purge", tString, "", "shadow/complex1/purge.jpg", 3, -1, Nothing, -1, -1, "", "")
        game.EventRelatedObj.Helper_AddDetailedReport(DetailType.RegimeNewsWithoutCinematic, regId, tString, -1)
        ' Only the trigger round is cleared; purgeCount is read here but not changed.
        game.Data.StringListObj(regimeUpheavalListID).SetData2(0, regId, 1, "purge", 2, 0, False)


    End Sub

    Sub UpheavalEvent_Crusade(regId As Integer)

        Dim i As Integer
        Dim k As Integer
        Dim q As Integer
        Dim z As Integer
        Dim mainZoneId As Integer
        Dim targetedFaction As Integer
        Dim tString As String

        Dim ancientRegimeId As Integer

        Dim manageData As String = "SE_Data"
        Dim rList_SE_Politics As String = "SE_Politics"

        Dim logListId As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(manageData, 200, 0, 0))
        Dim reportListID As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(manageData, 143, 0, 0))
        Dim regimeUpheavalListID As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(manageData, 210, 0, 0))
        Dim rList_LoyalistFactionId As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(manageData, 306, 0, 0))

        Dim rList_RaiseCharId As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(rList_SE_Politics, 572, 0, 0))
        Dim rList_DeposeCharId As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(rList_SE_Politics, 573, 0, 0))

        Dim politics_CharacteristicsId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(manageData, 169, 0, 0))
        Dim politics_FactionsId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(manageData, 168, 0, 0))

        Dim politics_ConflictsId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(manageData, 372, 0, 0))
        Dim politics_GovernmentId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(manageData, 255, 0, 0))

        Dim politics_RegimeRelationsID As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(manageData, 275, 0, 0))
        Dim politics_ZoneInfluencesID As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(manageData, 123, 0, 0))
        Dim politics_PopulationId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(manageData, 160, 0, 0))


        Dim crusade As Integer
        crusade = Val(game.Data.StringListObj(regimeUpheavalListID).GetData2(0, regId, 1, "crusade", 2))

        Dim crusadeCount As Integer = Val(game.Data.StringListObj(regimeUpheavalListID).GetData2(0, regId, 1, "crusadeCount", 2))

        If crusade <> game.Data.Round Then Exit Sub

        Dim isOk As Boolean

        'check if running for election
        Dim politics_ConflictFactionsID As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(manageData, 388, 0, 0))
        Dim z2 As Integer = 10

        Dim isRunningForElection As Boolean
        Dim isElection As Boolean
        Dim isCoup As Boolean
        Dim isRunningForElection_Faction As Integer = Val(game.Data.StringListObj(politics_ConflictFactionsID).FindRow2(1, 11, 0, regId))
        Dim isRunningForElection_Which As Integer = Val(game.Data.StringListObj(politics_ConflictFactionsID).FindRow2(1, 28, 0, regId))
        Dim isRunningForElection_regId As Integer = Val(game.Data.StringListObj(politics_ConflictFactionsID).FindRow2(1, 29, 0, regId))
        If isRunningForElection_Faction > -1 Then isRunningForElection = True
        If isRunningForElection_Which > -1 Then isElection = True
        If isRunningForElection_regId > -1 Then isCoup = True

        ' The crusade continues only when the third conflict-faction lookup finds the regime.
        If isCoup = False Then Exit Sub

        isOk = False

        Dim regim_SimpList_defaultOrder As New SimpleList
        Dim regim_SimpList_finalOrder As SimpleList
        Dim targetZoneId As Integer

        'Below are detailed definitons for reference
        Dim zoneRegId As Integer 'the regId of the corrupt ruler in that zone
        Dim outerZoneRegId As Integer 'the regId of the surrounding ruler to be checked
        Dim finalTargetRegime_Data3 As Integer 'this is the score used to sort the potential targets
        Dim regimGroup As Integer 'this is the affected regimeId (the enemy being targeted)

        ' For each zone of this regime, neighbour slot ids are used as row indexes into the
        ' zone-influence list to find each neighbour's zone id, and then its owning regime through
        ' column 8.
        For z = 0 To game.Data.StringListObj(politics_ZoneInfluencesID).Length
            zoneRegId = Val(game.Data.StringListObj(politics_ZoneInfluencesID).Data(z, 8))
            If zoneRegId = regId Then
                mainZoneId = Val(game.Data.StringListObj(politics_ZoneInfluencesID).Data(z, 0))

                'roll thorugh the neighbour zone to determine the potential increase by regime
                Dim tempzones As SimpleList = game.EventRelatedObj.helper_GetZoneNeighbourSlots(mainZoneId)

                For q = 0 To tempzones.Counter
                    targetZoneId = Val(game.Data.StringListObj(politics_ZoneInfluencesID).Data(tempzones.Id(q), 0))

                    outerZoneRegId = Val(game.Data.StringListObj(politics_ZoneInfluencesID).GetData(0, targetZoneId, 8))

                    'if zone is occupied and is not mainRegime
                    If Not (outerZoneRegId = regId) And outerZoneRegId > 2 Then
                        regim_SimpList_defaultOrder.AddWeight(outerZoneRegId, 1, 0, 0, 0, 0, 0, True, False, False)
                    End If
                Next
            End If
        Next

        regim_SimpList_finalOrder = New SimpleList

        'analyise potential enemy regimes and choose the worst or most relavant in that situation
        If regim_SimpList_defaultOrder.Counter > -1 Then
            For z = 0 To regim_SimpList_defaultOrder.Counter
                regimGroup = regim_SimpList_defaultOrder.Id(z)
                ' GetRegimeByID converts the stored id into the RegimeObj index used for
                ' relations, unit ownership, names and the war declaration; results of 2 or less
                ' are skipped.
                targetedFaction = game.HandyFunctionsObj.GetRegimeByID(regimGroup)


                If targetedFaction > 2 Then
                    ' The score starts at the square root of the border weight times 100, so a
                    ' weight of 4 starts at 200.
                    finalTargetRegime_Data3 = Math.Sqrt(regim_SimpList_defaultOrder.Weight(z)) * 100

                    Dim weakRegPowerMulti As Integer = 0

                    ' currentRel comes from column 1 of the target's report-list row. Only values
                    ' 1 and 2 survive the filter further down, and 2 halves the score.
                    Dim currentRel As Integer = Val(game.Data.StringListObj(reportListID).GetData(0, regimGroup, 1))

                    ' weakRegPowerMulti is set when the target's RegimeRel toward the current
                    ' turn's regime is 0. For currentRel 2 it is cleared again when this regime's
                    ' dipClear entry toward the target is below 1.
                    If game.Data.RegimeObj(targetedFaction).RegimeRel(game.Data.Turn) = 0 Then
                        weakRegPowerMulti = 1
                    End If

                    Dim tempRel As Integer
                    Dim currentOwnRel As Integer

                    currentOwnRel = Val(game.Data.StringListObj(politics_RegimeRelationsID).GetData3(0, regId, 1, regimGroup, 2, "dipClear", 3))
                    tempRel = Val(game.Data.StringListObj(politics_RegimeRelationsID).GetData3(0, regId, 1, regimGroup, 2, "relation", 3))

                    If currentRel = 2 And currentOwnRel < 1 Then
                        weakRegPowerMulti = 0
                    End If

                    Dim sng_ownPower As Integer = 0
                    Dim sng_regimPower As Integer = 0
                    Dim sng_ownPowerPer As Integer

                    'get the military power of the own regime compared to the target regime
                    For i = 0 To game.Data.UnitCounter
                        If game.Data.UnitObj(i).PreDef = -1 Then
                            If game.Data.UnitObj(i).Regime = targetedFaction Then
                                sng_regimPower += game.HandyFunctionsObj.GetPowerPtsAbsolute(i, False, True)
                            ElseIf game.Data.UnitObj(i).Regime = game.Data.Turn Then
                                sng_ownPower += game.HandyFunctionsObj.GetPowerPtsAbsolute(i, False, True)
                            End If
                        End If
                    Next

                    ' Target power as a percent of own power, with own power floored at 100:
                    ' target 500 vs own 1000 gives 50, and an own power of 0 is treated as 100.
                    sng_ownPowerPer = (100 * sng_regimPower) / Math.Max(sng_ownPower, 100)

                    'weaken the precent power proportional to the factions relation
                    finalTargetRegime_Data3 = finalTargetRegime_Data3 * sng_ownPowerPer / 100
                    finalTargetRegime_Data3 = finalTargetRegime_Data3 * 100 / Math.Max(10, tempRel + 10)

                    If weakRegPowerMulti > 0 Then
                        finalTargetRegime_Data3 = finalTargetRegime_Data3 / 10
                    End If

                    ' Targets with any currentRel other than 1 or 2 are dropped here, after the
                    ' unit scan has already been paid for.
                    If currentRel = 1 Or currentRel = 2 Then
                        If currentRel = 2 Then
                            finalTargetRegime_Data3 = finalTargetRegime_Data3 / 2
                        End If
                    Else

                        Continue For

                    End If


                    'note target to list
                    regim_SimpList_finalOrder.Add(regimGroup, finalTargetRegime_Data3, sng_ownPowerPer, weakRegPowerMulti, currentRel, targetedFaction, 0, True, False)


                End If
            Next
        End If

        ' Both variables now refer to the same list, and the descending sort puts the highest
        ' score at index 0.
        regim_SimpList_defaultOrder = regim_SimpList_finalOrder
        regim_SimpList_finalOrder.ReverseSort()

        'get decsription variable
        ancientRegimeId = game.HandyFunctionsObj.GetStringListByID(game.Data.RuleVar(971))
        k = game.Data.StringListObj(ancientRegimeId).GetHighestValue(0, False)
        k = k / 10
        If k < 0 Then k = 0
        k = k + 1

        If k < 1 Then k = 1

        Dim baseChance As Integer = 20
        Dim chancePower As Integer = 2
        Dim factorA As Integer = 5


        'check if there are targets
        If regim_SimpList_finalOrder.Counter = -1 Then

            'report adn flavour text - Cancelation of Crusade
            tString = "The ceremony for the Crusade was gathered, but finally turned into a regular service. No enemies could be found. "
            baseChance = 0
            factorA = 5

        Else

            'check if there were already targets and report different events
            If regim_SimpList_finalOrder.Data2(0) > 0 Then
                tString = "The preperations for the Crusade were difficult as no worthy fresh enemy could be found. So we renewed our vows of obliteration on " & game.Data.RegimeObj(regim_SimpList_finalOrder.Data4(0)).Name & ". "
                chancePower = 1
            Else

                tString = "A Crusade on the traiterous arch enemies of " & game.Data.RegimeObj(regim_SimpList_finalOrder.Data4(0)).Name & " has been declared. May they be obliterated! "

                'declare war
                game.EventRelatedObj.Helper_DeclareWar(game.Data.Turn, regim_SimpList_finalOrder.Data4(0), True, False)

                chancePower = 3
            End If
        End If

        Dim rawNum As Integer = Val(game.Data.StringListObj(regimeUpheavalListID).GetData2(0, regId, 1, "virtus", 2))

        'generate random virtus boost with weighted blow factors
        Dim facotrNumer As Integer = game.EventRelatedObj.Helper_RollDice(baseChance, chancePower) + factorA
        If baseChance <= 0 Then facotrNumer = 0
        If baseChance <= 5 Then facotrNumer = facotrNumer / 2
        If crusadeCount > 1 Then
            facotrNumer = facotrNumer / Math.Sqrt(crusadeCount)
            If facotrNumer < 1 Then facotrNumer = 1
        End If
        rawNum = rawNum + (facotrNumer * 10)
        If rawNum > 1000 Then rawNum = 1000
        game.Data.StringListObj(regimeUpheavalListID).SetData2(0, regId, 1, "virtus", 2, rawNum, False)

        'report text generator
        tString = tString & "Virtus +" & facotrNumer.ToString & "."

        'add cinematics
        game.EventRelatedObj.Helper_AddCinematic(k, "Crusade", tString, "", "shadow/complex1/crusade.jpg", 3, -1, Nothing, -1, -1, "", "")

        'add report
        game.EventRelatedObj.Helper_AddDetailedReport(DetailType.RegimeNewsWithoutCinematic, regId, tString, -1)

        'reset event setting
        game.Data.StringListObj(regimeUpheavalListID).SetData2(0, regId, 1, "crusade", 2, 0, False)
    End Sub

    ''' <summary>
    ''' Seeds the zone of this regime from its nine attitude weights in the upheaval record. Only
    ''' attitudes that land at level 4 to 6 become faction rows, and each of them also gets a
    ''' characteristic row for every character of that zone.
    ''' </summary>
    Sub InitialAdaptFactionsToRegime(ByVal regId As Integer)

        'fixed fac attitudes for most leaders -> clean 4+ entries
        'create flexile attitudes for rest of leaders

        'actually delete these initial attitudes, let most factions land in 4 and randomize the play in strength between four - six

        Dim i As Integer
        Dim k As Integer
        Dim q As Integer
        Dim z As Integer
        Dim z2 As Integer
        Dim valZoneChara As Integer
        Dim charLevel As Integer
        Dim temp As String


        Dim manageData As String = "SE_Data"
        Dim rList_SE_Politics As String = "SE_Politics"
        Dim ownRegId As Integer = regId

        Dim listZone As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(manageData, 200, 0, 0))
        Dim listZoneFaction As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(manageData, 202, 0, 0))
        Dim regimeUpheavalListID As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(manageData, 210, 0, 0))

        Dim listZoneChara As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(manageData, 196, 0, 0))
        Dim listZoneCharactertistic As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(manageData, 197, 0, 0))

        Dim s2 As Integer = 0

        Dim chara1 As Integer = 0


        'ONLY WORK ON ROUND 1
        If game.Data.Round > 1 Then Exit Sub


        Dim zone As Integer
        Dim valRegion As Integer

        Dim zone2 As Integer

        Dim charId As Integer

        For i = 0 To game.Data.StringListObj(listZone).Length
            valRegion = Val(game.Data.StringListObj(listZone).Data(i, 3))

            ' Only the first zone row whose column 3 is this regime is handled, because the Exit
            ' Sub at the end of its body returns before later rows are visited.
            If valRegion = regId Then

                zone = Val(game.Data.StringListObj(listZone).Data(i, 0))

                ' Rows are removed from the end toward index 0 so that RemoveRow does not shift
                ' rows that have not been checked yet.
                For k = game.Data.StringListObj(listZoneFaction).Length To 0 Step -1
                    zone2 = Val(game.Data.StringListObj(listZoneFaction).Data(k, 0))

                    If zone2 = zone Then game.Data.StringListObj(listZoneFaction).RemoveRow(k)
                Next

                ' Characters are matched to the zone by column 13, and all their characteristic
                ' rows are removed before new ones are added.
                For z2 = 0 To game.Data.StringListObj(listZoneChara).Length
                    charId = Val(game.Data.StringListObj(listZoneChara).Data(z2, 0))
                    zone2 = Val(game.Data.StringListObj(listZoneChara).Data(z2, 13))

                    If zone2 = zone Then

                        For k = game.Data.StringListObj(listZoneCharactertistic).Length To 0 Step -1
                            q = Val(game.Data.StringListObj(listZoneCharactertistic).Data(k, 0))

                            If q = charId Then game.Data.StringListObj(listZoneCharactertistic).RemoveRow(k)

                        Next
                    End If

                Next

                Dim list1 As SimpleStringList
                list1 = New SimpleStringList

                'democracy meritocracy autocracy enforcement government commerce
                'heart fist mind

                temp = "democracy"
                list1.Add(temp, Val(game.Data.StringListObj(regimeUpheavalListID).GetData2(0, ownRegId, 1, temp, 2)), 0, 0, 0, 0, 0, True, False)
                temp = "meritocracy"
                list1.Add(temp, Val(game.Data.StringListObj(regimeUpheavalListID).GetData2(0, ownRegId, 1, temp, 2)), 0, 0, 0, 0, 0, True, False)

                temp = "autocracy"
                list1.Add(temp, Val(game.Data.StringListObj(regimeUpheavalListID).GetData2(0, ownRegId, 1, temp, 2)), 0, 0, 0, 0, 0, True, False)
                temp = "enforcement"
                list1.Add(temp, Val(game.Data.StringListObj(regimeUpheavalListID).GetData2(0, ownRegId, 1, temp, 2)), 0, 0, 0, 0, 0, True, False)

                temp = "government"
                list1.Add(temp, Val(game.Data.StringListObj(regimeUpheavalListID).GetData2(0, ownRegId, 1, temp, 2)), 0, 0, 0, 0, 0, True, False)
                temp = "commerce"
                list1.Add(temp, Val(game.Data.StringListObj(regimeUpheavalListID).GetData2(0, ownRegId, 1, temp, 2)), 0, 0, 0, 0, 0, True, False)

                temp = "heart"
                list1.Add(temp, Val(game.Data.StringListObj(regimeUpheavalListID).GetData2(0, ownRegId, 1, temp, 2)), 0, 0, 0, 0, 0, True, False)
                temp = "fist"
                list1.Add(temp, Val(game.Data.StringListObj(regimeUpheavalListID).GetData2(0, ownRegId, 1, temp, 2)), 0, 0, 0, 0, 0, True, False)
                temp = "mind"
                list1.Add(temp, Val(game.Data.StringListObj(regimeUpheavalListID).GetData2(0, ownRegId, 1, temp, 2)), 0, 0, 0, 0, 0, True, False)

                For k = 0 To list1.Counter
                    s2 = list1.Weight(k)

                    z = 0

                    ' Maps the weight to a level: above 68 gives 6, 56 to 68 gives 5, 40 to 55
                    ' gives 4, 33 to 39 gives 0, 25 to 32 gives 3, 18 to 24 gives 2, and lower
                    ' gives 1. So 33 to 39 never produces rows.
                    If s2 > 68 Then
                        z = 6
                    ElseIf s2 > 55 Then
                        z = 5
                    ElseIf s2 > 39 Then
                        z = 4
                    ElseIf s2 > 32 Then
                        z = 0
                    ElseIf s2 > 24 Then
                        z = 3
                    ElseIf s2 > 17 Then
                        z = 2
                    Else
                        z = 1
                    End If

                    ' Levels 4, 5 and 6 each shift by one step with roughly even odds (5 moves
                    ' down, 4 up, 6 down); afterwards any level 5, including one just reached, has
                    ' about a 5 percent chance of becoming 6.
                    If z = 5 Then
                        If RandyNumber.Next(0, 100) > 50 Then
                            z = 4
                        End If
                    Else
                        If z = 4 And RandyNumber.Next(0, 100) > 50 Then
                            z = 5
                        End If
                        If z = 6 And RandyNumber.Next(0, 100) > 50 Then
                            z = 5
                        End If
                    End If

                    If z = 5 And RandyNumber.Next(0, 100) > 94 Then
                        z = 6
                    End If

                    list1.Weight(k) = z
                    ' Levels below 4 are only written back into list1, which is discarded, so they
                    ' leave no rows behind.
                    If z >= 4 Then

                        game.Data.StringListObj(listZoneFaction).AddRowWithData(zone.ToString, list1.Id(k), z.ToString)
                        For valZoneChara = 0 To game.Data.StringListObj(listZoneChara).Length
                            charId = Val(game.Data.StringListObj(listZoneChara).Data(valZoneChara, 0))
                            zone2 = Val(game.Data.StringListObj(listZoneChara).Data(valZoneChara, 13))
                            If zone2 = zone Then
                                charLevel = z

                                ' A character's level is the attitude level plus one with about 33
                                ' percent odds, capped at 6, or else minus one on a second even
                                ' roll, floored at 4. So a 4 either stays 4 or becomes 5, and all
                                ' levels stay within 4 to 6.
                                If RandyNumber.Next(0, 100) < 33 Then
                                    charLevel += 1
                                    If charLevel > 6 Then charLevel = 6

                                ElseIf RandyNumber.Next(0, 100) < 50 Then
                                    charLevel -= 1
                                    If charLevel < 4 Then charLevel = 4

                                End If

                                game.Data.StringListObj(listZoneCharactertistic).AddRowWithData(charId.ToString, list1.Id(k), charLevel.ToString)
                            End If
                        Next
                    End If
                Next

                ' Returning here ends the method after the first matching zone, even if later rows
                ' of the zone list belong to the same regime.
                Exit Sub
            End If
        Next
    End Sub

#End Region

End Class
