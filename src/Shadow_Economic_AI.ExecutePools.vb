' Plans and carries out one SHQ's pool spending in repeated rounds. It first derives importance
' statistics and reinfListFinal, the sf types and counts the SHQ chain still needs. Each round
' visits every pool in importance order and tests it against its own poolItems stock, newItems,
' the SHQ stock and the worker reserves. It stores what each candidate would consume in
' prepoolGoals and lists executable pools in poolList. Only the top poolList entry acts per round,
' and its goals are subtracted from newItems, poolItems and slotPoolItems. Rounds repeat while a
' pool acts or drops its preference, and at least maxRounds times, before the log is written.
Partial Public Class Shadow_Economic_AI

    ''' <summary>
    ''' Executes pools if possible and adds log text behind it.
    ''' </summary>
    ''' <param name="logAddition">Text that is added to the name of the log.</param>
    Public Sub ExecutePools(logAddition As String)
        Dim i As Integer
        Dim j As Integer
        Dim stepNr As Integer = 0
        Dim z As Integer
        Dim count As Integer
        Dim cost As Integer
        Dim x As Integer
        Dim y As Integer
        Dim lastMili As Integer
        Dim assetTypeNr As Integer
        ' Sized 0 to 99, so every pool number indexed into it must stay at or below 99. Each round
        ' sets a visited pool's entry to Nothing before re-testing it, and the execution step
        ' reads only the entry of the chosen pool.
        Dim prepoolGoals(99) As SimpleList
        ' Sized to poolCounter after the importance pass. A True entry stops the construction
        ' branch and the pool 8 branch from listing that pool again during this call.
        Dim poolDone As Boolean()
        Dim prepoolFound As Boolean
        Dim newValue As Integer
        Dim newValue2 As Integer
        ' Holds every pool number weighted by importance; it fixes the order in which pools are
        ' visited in every round.
        Dim poolOrder As SimpleList
        ' Rebuilt each round with the pools that passed their tests; Data1 carries the worker
        ' requirement or the pool 9 mode.
        Dim poolList As SimpleList
        Dim readyList As SimpleList
        Dim buildable As Boolean
        Dim pHisId As Integer
        Dim preferedPoolItems As SimpleList
        Dim preferedPoolItems2 As SimpleList
        Dim preferedPoolItemsCeiling As SimpleList
        Dim basePoolItems As SimpleList
        Dim itemsReady As Boolean
        Dim tim As Integer
        Dim qual As Integer
        Dim workerReserveBlocked As Boolean
        Dim currentUnit As Integer
        Dim currentOob As Integer
        Dim oldSF As SimpleList
        Dim maxCE As Integer
        Dim highNr As Integer
        Dim highestItem As Integer
        Dim missing As Integer
        Dim missing2 As Integer
        Dim missing3 As Integer
        Dim present As Integer
        Dim present2 As Integer
        Dim present3 As Integer
        Dim upgradeMultiFactor As Integer
        Dim maxUpgradeFactor As Integer
        Dim possibleSets As Integer
        Dim upgradeGoals As SimpleList
        Dim workerPointsReq As Integer
        Dim logName As String
        Dim assetTypeName As String
        Dim str1 As String
        Dim coordinates1 As SimpleList
        Dim oobSl As SimpleList
        Dim x1 As Integer
        Dim y1 As Integer
        Dim zoneID As Integer
        Dim nextAssetTypeReOpen As Integer
        Dim reOpenMotball As Boolean
        Dim replaceGoals As SimpleList
        Dim UpgradeGoals2 As SimpleList
        Dim itemsmissing As SimpleList
        Dim completeList As SimpleList
        Dim reinfList As SimpleList
        Dim oobReinfList As SimpleList
        Dim oobSFList As SimpleList
        Dim seList As SimpleList
        Dim seList2 As SimpleList
        Dim punR As Integer
        Dim uID As Integer
        Dim reinfListFinal As SimpleList
        Dim oldSFtypes As SimpleList
        Dim itemsfound As Boolean
        Dim stockPile As Integer
        Dim bestRatio As Integer
        Dim presentSales As Boolean
        Dim presentTreasury As Boolean
        Dim goalList As SimpleList
        Dim maxRounds As Integer


        'Workflow
        '1) create log, add generell stuff on log
        '2) Get Maximum Pool importance value, count total importance value
        '3) Create List of Pools that can execute
        '4) gather needed assets to execute pool and needed items
        '5) Check of every item that needs to be consumed if the pool and the SHQ have them available
        '6) Execute the most important pool that can execute and consume its items
        '7) After every pool was checked see if another round is needed


        lastMili = 0
        ' The prefix plus logAddition names the log; the log is cleared before the header lines
        ' are added, and the same logName is passed to WriteLog at the end.
        logName = "9050_" + logAddition + "_ExecutePools"
        ai.ClearLog()
        ai.AddLog(logName)
        ai.AddLog("")
        ai.AddLog("SHQ: " + shqName)
        ' Starts True so the round loop runs at least once; each round clears it, and only an
        ' execution, a dropped preference or the round minimum sets it again.
        Dim repeat As Boolean = True


        'List for upgradeable sf-types for the repl pool
        oldSF = GetUpgradeableSFTypes()

        'Importance factors
        maxCE = 0
        ' maxCE sums every pool's importance, highNr keeps the highest importance among pools with
        ' a preferred asset type, and highestItem the highest of all. E.g. importances 10, 30 and
        ' 20 where only the first pool has an asset type give maxCE 60, highNr 10 and highestItem
        ' 30.
        highNr = 0
        highestItem = 0
        ' highNr later sets the worker-block thresholds, while highestItem lets the single most
        ' important pool pass the oob checks with a partly filled stock.
        For i = 1 To poolCounter
            maxCE += poolImportance(i)
            If poolPreferedAssetType(i) > 0 And poolImportance(i) > highNr Then
                highNr = poolImportance(i)
            End If
            If poolImportance(i) > highestItem Then
                highestItem = poolImportance(i)
            End If
        Next i

        'Highest, second highest and median importance
        Dim firstImp As Integer = 0
        ' firstImp and secondImp track the two largest importances in one pass; a value equal to
        ' firstImp becomes secondImp, so importances 50, 50 and 20 give 50 for both. secondImp
        ' gates the reserve bonus for construction pools.
        Dim secondImp As Integer = 0
        Dim medianImp As Integer = 0
        ' Only pools with positive importance enter goalList, so the median describes the active
        ' pools and ignores those at zero.
        goalList = New SimpleList
        For i = 1 To poolCounter
            If poolImportance(i) > 0 Then
                goalList.AddWeight(i, poolImportance(i), 0, 0, 0, 0, 0, True, False, False)
            End If
            If poolImportance(i) > firstImp Then
                secondImp = firstImp
                firstImp = poolImportance(i)
            ElseIf poolImportance(i) > secondImp Then
                secondImp = poolImportance(i)
            End If
        Next i
        If goalList.Counter > 1 Then
            goalList.Sort()
            ' Counter is the last index, so four entries give Floor(3/2) = index 1 after sorting;
            ' with one entry or none the If is skipped and medianImp stays 0. Pools above
            ' medianImp count as in need for the food rule and as vital for the worker checks.
            medianImp = goalList.Weight(Math.Floor(goalList.Counter / 2))
        End If


        'Count the important pools and sort the pools by importance
        Dim baseAverageBP As Integer = 0
        ' For each pool the inner loop finds the lowest percentage of a requested amount already
        ' present in poolItems, e.g. 30 present of 60 requested gives 50; a pool without requests
        ' keeps 999999.
        Dim realAverageBP As Integer
        Dim effAverageBP As Integer
        poolOrder = New SimpleList
        For i = 1 To poolCounter
            realAverageBP = 999999
            For j = 0 To poolRequest(i).Counter
                present = poolItems(i).FindWeight(poolRequest(i).Id(j), -1, -1, -1, -1, -1)
                effAverageBP = present * 100 / poolRequest(i).Weight(j)
                If realAverageBP > effAverageBP Then
                    realAverageBP = effAverageBP
                End If
            Next j
            ' baseAverageBP counts the pools with positive importance; it divides maxCE below and
            ' scales the reserve bonus given to important construction pools.
            If poolImportance(i) > 0 Then
                baseAverageBP += 1
            End If
            ' Every pool enters poolOrder, even at zero importance, so a pool whose importance is
            ' zeroed during a round is still visited and filtered out by the branch tests.
            poolOrder.Add(i, poolImportance(i), 0, 0, 0, 0, 0, True, False)
        Next i
        ' Ordered with ReverseSort, the same call later used to put the chosen pool at index 0 of
        ' poolList. Visiting order matters because the food rule can zero other pools' importance
        ' before they are visited.
        poolOrder.ReverseSort()

        ' Average importance per active pool; Math.Max keeps the divisor at 1 when no pool is
        ' active. newValue is reused as scratch later, so this value does not survive the first
        ' round.
        newValue = maxCE / Math.Max(1, baseAverageBP)
        ' ReDim sizes the flags 0 to poolCounter, matching the 1-based pool numbers, and starts
        ' every flag at False.
        ReDim poolDone(poolCounter)
        ' Starts the combined reinforcement needs of the SHQ's chain.
        reinfList = New SimpleList
        For punR = 0 To data.UnitCounter
            ' Only non-predefined units of the regime whose turn it is, and that sit in the SHQ's
            ' command chain, add their reinforcement lists.
            If data.UnitObj(punR).PreDef = -1 And data.UnitObj(punR).Regime = data.Turn AndAlso ai.game.HandyFunctionsObj.IsUnitInHQChain(punR, shqUnitNr) Then
                reinfList.AddWeight(ai.game.EventRelatedObj.Helper_GetReinfListForUnit(punR))
            End If
        Next punR

        'Subtract reinforcements of the shq from the final list
        For j = 0 To data.UnitObj(shqUnitNr).SFCount
            punR = data.UnitObj(shqUnitNr).SFList(j)
            uID = data.SFObj(punR).Type
            ' Types with ReinforcementType -1, or whose mapped id is 0 or less, are skipped and
            ' never reduce the list.
            z = data.SFTypeObj(uID).ReinforcementType
            If z > -1 Then
                z = data.ReinfLibId(z).id
                If z > 0 Then
                    reinfList.RemoveWeight(z, data.SFObj(punR).Qty, 0, 0, 0, 0, 0, True, False, True)
                End If
            End If
        Next j
        ' Needs fully or over-covered by the SHQ drop out here, so they produce no sf types below.
        reinfList.removeWeight0orLower()


        'Get the sf types needed for the shq to reinforce
        If reinfList.Counter > -1 Then
            reinfListFinal = ai.game.EventRelatedObj.Helper_GetSFtypes_ForReinfList(reinfList, True, True, True, True, RegimeId, False, True, Nothing, True)
            ' Walks backwards so RemoveNr shifts only entries already checked. A type whose
            ' slotRegimeModels lookup for this regime and the type's Id yields less than 1 is
            ' dropped, so only types with a model entry remain.
            For j = reinfListFinal.Counter To 0 Step -1
                uID = data.SFTypeObj(reinfListFinal.Id(j)).Id
                punR = Val(data.StringListObj(slotRegimeModels).GetData2(2, RegimeId, 5, uID, 0))
                If punR < 1 Then
                    reinfListFinal.RemoveNr(j)
                End If
            Next j
        End If

        ' Guarantees a list object for the Counter tests and Clone calls that follow.
        If IsNothing(reinfListFinal) Then
            reinfListFinal = New SimpleList
        End If


        'Check which sf type list covers more of its items with the repl pool
        If reinfListFinal.Counter > -1 Then
            Dim oldList As SimpleList
            Dim basicSFList As SimpleList
            Dim basicItems As SimpleList
            ' oldList is the item cost of the current reinfListFinal.
            oldList = ai.game.EventRelatedObj.Helper_ItemList_ForSFTypeList(reinfListFinal, False, 1, -1)
            basicSFList = ai.game.EventRelatedObj.Helper_GetSFtypes_ForReinfList(reinfList, True, False, False, False, RegimeId, False, True, Nothing, True)
            ' Same backwards removal of types without a positive regime model value as above.
            For j = basicSFList.Counter To 0 Step -1
                uID = data.SFTypeObj(basicSFList.Id(j)).Id
                punR = Val(data.StringListObj(slotRegimeModels).GetData2(2, RegimeId, 5, uID, 0))
                If punR < 1 Then
                    basicSFList.RemoveNr(j)
                End If
            Next j
            ' When the basic list is empty, reinfListFinal is kept as it is.
            If basicSFList.Counter > -1 Then
                basicItems = ai.game.EventRelatedObj.Helper_ItemList_ForSFTypeList(basicSFList, False, 1, -1)
                Dim numMissing As Integer = 0
                Dim numMissing2 As Integer = 0
                Dim numPresent As Integer = 0
                Dim numPresent2 As Integer = 0
                ' Only items held by pool 9 are compared. For each, the amounts each list needs
                ' are summed into numPresent and numPresent2, and any need above pool 9's stock
                ' adds its excess to numMissing or numMissing2.
                For j = 0 To poolItems(9).Counter
                    punR = poolItems(9).Id(j)
                    z = poolItems(9).Weight(j)
                    missing = oldList.FindWeight(punR, -1, -1, -1, -1, -1)
                    missing2 = basicItems.FindWeight(punR, -1, -1, -1, -1, -1)
                    numPresent += missing
                    numPresent2 += missing2
                    If missing > z Then
                        numMissing += (missing - z)
                    End If

                    If missing2 > z Then
                        numMissing2 += (missing2 - z)
                    End If
                Next j

                ' Shortfall ratios decide the list. E.g. the full list needs 50 of an item and
                ' pool 9 holds 20, giving CInt(30*100/51) = 59, while the basic list needs 30,
                ' giving CInt(10*133/31) = 43; 59 > 43 switches to the basic list. The +1 keeps
                ' the divisors above 0.
                If CInt(numMissing * 100 / (numPresent + 1)) > CInt(numMissing2 * 133 / (numPresent2 + 1)) Then
                    reinfListFinal = basicSFList.Clone
                End If
            End If
        End If


        'Weight the reinforcement needs by the preferred oobs
        reinfList = GetPoolAssetPreference_oobPool("", True)
        ' Snapshot of the weights before scaling; the loop after the filter copies them back.
        oldSFtypes = reinfListFinal.Clone
        ' Each entry with positive weight and a reinforcement type gets weight Floor(weight *
        ' count) when the oob preference holds a positive count for that reinforcement id,
        ' otherwise 1. E.g. weight 3 and count 2 give 6.
        For j = 0 To reinfListFinal.Counter
            If reinfListFinal.Weight(j) > 0 Then
                punR = reinfListFinal.Id(j)
                If punR > -1 Then
                    punR = DrawMod.TGame.Data.SFTypeObj(punR).ReinforcementType
                    If punR > -1 Then
                        count = reinfList.FindWeight(DrawMod.TGame.Data.ReinfId(punR), -1, -1, -1, -1, -1)
                        If count > 0 Then
                            missing = Math.Floor(reinfListFinal.Weight(j) * count)
                        Else
                            missing = 1
                        End If
                        reinfListFinal.Weight(j) = missing
                    End If
                End If
            End If
        Next j
        ' Scaled entries are at least 1, so only entries already at 0 or lower are removed here.
        reinfListFinal.removeWeight0orLower()
        ' FindNr locates each surviving id in the snapshot and restores its original weight, so
        ' later code works with the unscaled counts; with duplicate ids the first match is used.
        For j = 0 To reinfListFinal.Counter
            punR = oldSFtypes.FindNr(reinfListFinal.Id(j), -1, -1, -1, -1, -1)
            If punR > -1 Then
                reinfListFinal.Weight(j) = oldSFtypes.Weight(punR)
            End If
        Next j
        ' Counter is the last index, so four entries give maxRounds 3, and one entry or none gives
        ' 1. The loop runs at least this many rounds even when nothing executes.
        maxRounds = Math.Max(1, reinfListFinal.Counter)


        ' Set when a vital construction pool fails for lack of workers while its importance is
        ' high. It stays set over all rounds and triggers the workforce shift after the loop.
        workerReserveBlocked = False
        Do While repeat
            ' Cleared at the start of each round; any execution or dropped preference below sets
            ' it again, so the next round re-tests with the reduced stocks.
            repeat = False


            'Pools that can execute this round
            poolList = New SimpleList
            For i = 0 To poolOrder.Counter
                z = poolOrder.Id(i)
                ' Resetting the goal first means a pool that fails its tests this round carries no
                ' stale goal into the execution step.
                prepoolGoals(z) = Nothing
                ' Branches are tried in order and only the first match runs: construction
                ' (preferred asset type, positive importance, not done), oob restore, oob
                ' creation, oob upgrade, pool 8, then pool 9.
                If poolPreferedAssetType(z) > 0 And poolImportance(z) > 0 And Not poolDone(z) Then
                    preferedPoolItems = New SimpleList

                    'Check if an asset of the same family can be reopened instead
                    pHisId = Val(data.StringListObj(slotAssetTypes).GetData(0, poolPreferedAssetType(z), 13))
                    count = Val(data.StringListObj(slotAssetTypes).GetData(0, poolPreferedAssetType(z), 14))
                    ' A True result skips all tests and reaches the Else branch further down,
                    ' which marks the pool done for this call without listing it.
                    buildable = ReOpenMotballOrCloseAssets(count, True, z)


                    'List wanted results (stockpiles)
                    If buildable = False Then
                        ' Stays 0 when the cost table has no workerPoints row for this asset type,
                        ' which skips the worker tests.
                        workerPointsReq = 0

                        ' Scans the construction cost table for rows of the preferred asset type.
                        ' Type 2 rows with a positive item id and amount add that item's per-turn
                        ' cost, and a type 3 row naming workerPoints sets the worker requirement.
                        For j = 0 To data.StringListObj(slotConstructionCost).Length
                            assetTypeNr = Val(data.StringListObj(slotConstructionCost).Data(j, 0))
                            If assetTypeNr = poolPreferedAssetType(z) Then
                                x = Val(data.StringListObj(slotConstructionCost).Data(j, 1))
                                y = Val(data.StringListObj(slotConstructionCost).Data(j, 2))
                                newValue = Val(data.StringListObj(slotConstructionCost).Data(j, 3))

                                If x = 2 And y > 0 And newValue > 0 Then
                                    preferedPoolItems.AddWeight(y, newValue, 0, 0, 0, 0, 0, True, False, False)
                                ElseIf x = 3 And data.StringListObj(slotConstructionCost).Data(j, 2) = "workerPoints" Then
                                    workerPointsReq = newValue
                                End If
                            End If
                        Next j

                        ' Starts passing; any failed item or worker test below clears it.
                        prepoolFound = True
                        ' Goal = per-turn cost times pHisId, e.g. 5 per turn with pHisId 4 gives
                        ' 20. This total is what executing the pool removes from newItems and the
                        ' pool stocks.
                        prepoolGoals(z) = preferedPoolItems.Clone

                        'Total cost over the construction time
                        For j = 0 To prepoolGoals(z).Counter
                            prepoolGoals(z).Weight(j) = prepoolGoals(z).Weight(j) * pHisId
                        Next j

                        If buildable = False Then
                            For j = 0 To preferedPoolItems.Counter

                                presentSales = False
                                presentTreasury = False
                                ' First test: this turn's new amount of the item plus the SHQ
                                ' stock not already held by pools 7, 9 and 8, spread over pHisId
                                ' turns, must cover the per-turn cost.
                                newValue = newItems.FindWeight(preferedPoolItems.Id(j), -1, -1, -1, -1, -1)
                                cost = data.UnitObj(shqUnitNr).items.list.FindWeight(preferedPoolItems.Id(j), -1, -1, -1, -1, -1)

                                cost -= poolItems(7).FindWeight(preferedPoolItems.Id(j), -1, -1, -1, -1, -1) 'wager
                                cost -= poolItems(9).FindWeight(preferedPoolItems.Id(j), -1, -1, -1, -1, -1) 'upgrade
                                cost -= poolItems(8).FindWeight(preferedPoolItems.Id(j), -1, -1, -1, -1, -1) 'replacement

                                ' Assigning the division to an Integer rounds halves to even: 30 /
                                ' 4 = 7.5 becomes 8, and 26 / 4 = 6.5 becomes 6. Math.Max keeps
                                ' the divisor at least 1 when pHisId is 0.
                                cost = cost / (Math.Max(1, pHisId * 1))

                                ' E.g. new 3, SHQ stock 40 and 10 held by pools 7, 9 and 8, with
                                ' pHisId 4, give cost 8 and present 11, which must reach the
                                ' per-turn cost.
                                present = newValue + cost
                                ai.AddLog(poolName(z) & " current new + stock " & itemName(preferedPoolItems.Id(j)) & ": new." & newValue.ToString & "+ shq/t." & cost.ToString & " = " & present.ToString & " >= constr cost per turn: " & preferedPoolItems.Weight(j).ToString)
                                If present < preferedPoolItems.Weight(j) Then
                                    prepoolFound = False

                                    ' presentSales and presentTreasury record a shortfall of item
                                    ' 2 or item 8 for the current item only. They spare pools 2
                                    ' and 3 from the food rule further down.
                                    If preferedPoolItems.Id(j) = 2 Then
                                        presentSales = True
                                    End If
                                    If preferedPoolItems.Id(j) = 8 Then
                                        presentTreasury = True
                                    End If
                                End If

                                'Calculate the reserve of the pool per turn
                                newValue = poolItems(z).FindWeight(preferedPoolItems.Id(j), -1, -1, -1, -1, -1)
                                present2 = cost
                                If preferedPoolItems.Id(j) = 2 Then
                                    cost = present2 * 2
                                End If
                                If preferedPoolItems.Id(j) = 8 Then
                                    cost = present2 * 2
                                End If
                                If preferedPoolItems.Id(j) = 13 Then
                                    cost = present2 * 2
                                End If
                                If preferedPoolItems.Id(j) = 14 Then
                                    cost = present2 * 2
                                End If
                                ' Pool reserve per turn: the pool's stock of the item over max(1,
                                ' pHisId), with the same half-to-even rounding as the first test.
                                cost = newValue / (Math.Max(1, pHisId))

                                ' Pools still passing and at least as important as secondImp get a
                                ' bonus: pools 1 and 6 add cost*baseAverageBP/3, the others /6.
                                ' E.g. cost 6 with 9 active pools gives 24 for pool 1 and 15 for
                                ' the rest.
                                If prepoolFound And poolImportance(z) >= secondImp Then
                                    If z = 1 Or z = 6 Then
                                        cost += (cost * baseAverageBP / 3)
                                    Else
                                        cost += (cost * baseAverageBP / 6)
                                    End If
                                End If


                                ai.AddLog(poolName(z) & " pool reserve " & itemName(preferedPoolItems.Id(j)) & ":  res/t." & cost.ToString & " >= constr cost per turn: " & preferedPoolItems.Weight(j).ToString)
                                ' A reserve below the per-turn cost fails the pool even when the
                                ' first test passed.
                                If cost < preferedPoolItems.Weight(j) Then
                                    ' When pool 1 fails here while above medianImp, other pools
                                    ' below a share of its importance are zeroed: 0.66 for 2
                                    ' (unless item 2 was short), 0.5 for 6, 0.75 for 3 (unless
                                    ' item 8 was short), 0.85 for 4, 0.55 for 7, 0.45 for 9. E.g.
                                    ' pool 1 at 100 and pool 2 at 60 zeroes pool 2. The zero stays
                                    ' for the rest of the call, so the construction branch skips
                                    ' those pools.
                                    prepoolFound = False

                                    'Pool needs assets badly
                                    If poolImportance(z) > medianImp Then
                                        'food pool is badly needed
                                        If z = 1 And poolImportance(z) * 0.66 > poolImportance(2) And presentSales = False Then

                                            poolImportance(2) = 0
                                            ai.AddLog("Food is VITAL. Set METAL pool to 0 importance.")
                                        End If
                                        If z = 1 And poolImportance(z) * 0.5 > poolImportance(6) Then

                                            poolImportance(6) = 0
                                            ai.AddLog("Food is VITAL. Set WATER pool to 0 importance.")
                                        End If
                                        If (z = 1) And poolImportance(z) * 0.75 > poolImportance(3) And presentTreasury = False Then

                                            poolImportance(3) = 0
                                            ai.AddLog("Food is VITAL. Set IP pool to 0 importance.")
                                        End If
                                        If (z = 1) And poolImportance(z) * 0.85 > poolImportance(4) Then

                                            poolImportance(4) = 0
                                            ai.AddLog("Food is VITAL. Set OIL pool to 0 importance.")
                                        End If
                                        If (z = 1) And poolImportance(z) * 0.55 > poolImportance(7) Then

                                            poolImportance(7) = 0
                                            ai.AddLog("Food is VITAL. Set OOB pool to 0 importance.")
                                        End If
                                        If (z = 1) And poolImportance(z) * 0.45 > poolImportance(9) Then

                                            poolImportance(9) = 0
                                            ai.AddLog("Food is VITAL. Set REPL pool to 0 importance.")
                                        End If
                                    End If
                                End If
                            Next j
                        End If

                        'if there are workerpoint needs then check it
                        If workerPointsReq > 0 Then
                            'And if VITAL
                            If poolImportance(z) > medianImp And (z = 1 Or z = 6 Or z = 10 Or z = 11 Or z = 4 Or z = 14) Then

                                ' Vital means above medianImp and one of pools 1, 6, 10, 11, 4 or
                                ' 14. The first five need VAR_FreeWorkerReservePlus to cover the
                                ' requirement, while pool 14 uses a worker-count rule instead.
                                ai.AddLog(poolName(z) & " VITAL... Is... worker reserve PLUS points: " & VAR_FreeWorkerReservePlus.ToString & "  >= " & workerPointsReq.ToString & " work pts req.")
                                If z = 6 Or z = 1 Or z = 10 Or z = 11 Or z = 4 Then
                                    ' A shortfall fails the pool and marks poolConstrBlocked. If
                                    ' importance also exceeds 0.66 of highNr, workerReserveBlocked
                                    ' is set; e.g. highNr 90 gives a threshold of 59.4.
                                    If VAR_FreeWorkerReservePlus < workerPointsReq Then
                                        prepoolFound = False
                                        poolConstrBlocked(z) = True

                                        If poolImportance(z) > highNr * 0.66 Then
                                            workerReserveBlocked = True

                                        End If
                                    End If
                                ElseIf z = 14 Then
                                    ' Pool 14 is not compared with its requirement; it fails only
                                    ' while VAR_CurrentWorker exceeds twice VAR_IdealWorker, e.g.
                                    ' ideal 40 blocks it above 80 current workers.
                                    If VAR_IdealWorker * 2 < VAR_CurrentWorker Then
                                        prepoolFound = False
                                        poolConstrBlocked(z) = True

                                        If poolImportance(z) > highNr * 0.66 Then
                                            workerReserveBlocked = True

                                        End If
                                    End If
                                Else
                                    If VAR_FreeWorkerReserve + Math.Max(0, CInt((VAR_IdealWorker - VAR_CurrentWorker) / 2)) < workerPointsReq Then


                                        prepoolFound = False
                                        poolConstrBlocked(z) = True
                                        If poolImportance(z) > highNr * 0.9 Then
                                            workerReserveBlocked = True
                                        End If
                                    End If
                                End If
                            Else
                                ' Non-vital pools compare against VAR_FreeWorkerReserve and never
                                ' set poolConstrBlocked or workerReserveBlocked.
                                ai.AddLog(poolName(z) & " Non-Vital... Is...  worker reserve points: " & VAR_FreeWorkerReserve.ToString & "  >= " & workerPointsReq.ToString & " work pts req.")
                                If VAR_FreeWorkerReserve < workerPointsReq Then
                                    prepoolFound = False
                                End If
                            End If
                        End If

                        'At his point is the pool buildable or he has no preferences
                        If prepoolFound Then
                            ' Reaching here with prepoolFound True means every item, reserve and
                            ' worker test passed.
                            ai.AddLog(poolName(z) & " can execute.")
                            ' Data1 carries workerPointsReq, which the execution step subtracts
                            ' from both worker reserves if this pool is chosen.
                            poolList.Add(z, poolImportance(z), workerPointsReq, 0, 0, 0, 0, True, False)
                        Else
                            ai.AddLog(poolName(z) & " can not execute.")
                        End If
                    Else
                        'If the unit was reopened then the pool is done for this turn
                        poolDone(z) = True
                    End If

                ElseIf poolPreferedOob(z) > 0 And poolPreferedOobUpgradeHisId(z) > 0 And poolPreferedToe(z) > 0 Then
                    'Should restore an oob up to its toe
                    oobReinfList = DrawMod.TGame.EventRelatedObj.Helper_GetReinfListForOob(poolPreferedOob(z), poolPreferedToe(z))
                    ' Quality picks one flag of the four: 5 sets the fourth, 4 the third, 3 the
                    ' second, 2 the first, and any other value sets all four.
                    If poolPreferedQuality(z) = 5 Then

                        itemsmissing = DrawMod.TGame.EventRelatedObj.Helper_GetSFtypes_ForReinfList(oobReinfList, False, False, False, True, RegimeId, False, True, Nothing, False)
                    ElseIf poolPreferedQuality(z) = 4 Then
                        itemsmissing = DrawMod.TGame.EventRelatedObj.Helper_GetSFtypes_ForReinfList(oobReinfList, False, False, True, False, RegimeId, False, True, Nothing, False)
                    ElseIf poolPreferedQuality(z) = 3 Then

                        itemsmissing = DrawMod.TGame.EventRelatedObj.Helper_GetSFtypes_ForReinfList(oobReinfList, False, True, False, False, RegimeId, False, True, Nothing, False)
                    ElseIf poolPreferedQuality(z) = 2 Then

                        itemsmissing = DrawMod.TGame.EventRelatedObj.Helper_GetSFtypes_ForReinfList(oobReinfList, True, False, False, False, RegimeId, False, True, Nothing, False)
                    Else

                        itemsmissing = DrawMod.TGame.EventRelatedObj.Helper_GetSFtypes_ForReinfList(oobReinfList, True, True, True, True, RegimeId, False, True, Nothing, False)
                    End If
                    preferedPoolItems = DrawMod.TGame.EventRelatedObj.Helper_ItemList_ForSFTypeList(itemsmissing, False, 1, -1)
                    prepoolFound = True

                    ' Clone keeps the goal separate from preferedPoolItems, which is reassigned
                    ' later in the round.
                    prepoolGoals(z) = preferedPoolItems.Clone


                    ' newValue is the pool's stock and cost the SHQ stock of each needed item.
                    For j = 0 To preferedPoolItems.Counter
                        newValue = poolItems(z).FindWeight(preferedPoolItems.Id(j), -1, -1, -1, -1, -1)
                        cost = data.UnitObj(shqUnitNr).items.list.FindWeight(preferedPoolItems.Id(j), -1, -1, -1, -1, -1)

                        ai.AddLog(poolName(z) & " has " & itemName(preferedPoolItems.Id(j)) & ": pool." & newValue.ToString & " and shq." & cost.ToString & " >=? restore Unit cost " & preferedPoolItems.Weight(j).ToString)

                        ' The top pool (importance at highestItem) needs only CInt(66%) of each
                        ' item in its own stock, e.g. 20 of 30, but the SHQ must still hold the
                        ' full amount. Any other pool needs the full amount in both.
                        If poolImportance(z) >= highestItem Then
                            If newValue < CInt(preferedPoolItems.Weight(j) * 0.66) Or cost < preferedPoolItems.Weight(j) Then
                                prepoolFound = False
                            End If
                        ElseIf newValue < preferedPoolItems.Weight(j) Or cost < preferedPoolItems.Weight(j) Then
                            prepoolFound = False

                        End If
                    Next j
                    If prepoolFound Then
                        ai.AddLog(poolName(z) & " can execute.")
                        poolList.Add(z, poolImportance(z), 0, 0, 0, 0, 0, True, False)
                    Else
                        ai.AddLog(poolName(z) & " can not execute.")
                    End If

                ElseIf poolPreferedOob(z) > 0 And poolPreferedOobUpgradeHisId(z) <= 0 Then
                    'Should create an oob
                    reinfList = ai.game.EventRelatedObj.Helper_GetReinfListForOob(poolPreferedOob(z), -1)
                    itemsfound = True

                    If poolPreferedQuality(z) = 5 Then

                        oobSFList = DrawMod.TGame.EventRelatedObj.Helper_GetSFtypes_ForReinfList(reinfList, False, False, False, True, RegimeId, False, True, Nothing, False)
                    ElseIf poolPreferedQuality(z) = 4 Then
                        oobSFList = DrawMod.TGame.EventRelatedObj.Helper_GetSFtypes_ForReinfList(reinfList, False, False, True, False, RegimeId, False, True, Nothing, False)
                    ElseIf poolPreferedQuality(z) = 3 Then

                        oobSFList = DrawMod.TGame.EventRelatedObj.Helper_GetSFtypes_ForReinfList(reinfList, False, True, False, False, RegimeId, False, True, Nothing, False)
                    ElseIf poolPreferedQuality(z) = 2 Then

                        oobSFList = DrawMod.TGame.EventRelatedObj.Helper_GetSFtypes_ForReinfList(reinfList, True, False, False, False, RegimeId, False, True, Nothing, False)
                    Else

                        oobSFList = DrawMod.TGame.EventRelatedObj.Helper_GetSFtypes_ForReinfList(reinfList, True, True, True, True, RegimeId, False, True, Nothing, False)
                    End If

                    preferedPoolItems = ai.game.EventRelatedObj.Helper_ItemList_ForSFTypeList(oobSFList, False, 1, -1)

                    prepoolGoals(z) = preferedPoolItems.Clone

                    For j = 0 To preferedPoolItems.Counter
                        newValue = poolItems(z).FindWeight(preferedPoolItems.Id(j), -1, -1, -1, -1, -1)
                        cost = data.UnitObj(shqUnitNr).items.list.FindWeight(preferedPoolItems.Id(j), -1, -1, -1, -1, -1)

                        ai.AddLog(poolName(z) & " has " & itemName(preferedPoolItems.Id(j)) & ": pool." & newValue.ToString & " and shq." & cost.ToString & " >=? raise OOB cost " & preferedPoolItems.Weight(j).ToString)

                        ' Same rule as restore: 66% of the pool stock for the top pool, full
                        ' amounts otherwise, and always the full amount at the SHQ.
                        If poolImportance(z) >= highestItem Then
                            If newValue < CInt(preferedPoolItems.Weight(j) * 0.66) Or cost < preferedPoolItems.Weight(j) Then
                                itemsfound = False
                            End If
                        ElseIf newValue < preferedPoolItems.Weight(j) Or cost < preferedPoolItems.Weight(j) Then
                            itemsfound = False

                        End If
                    Next j
                    If itemsfound Then
                        ai.AddLog(poolName(z) & " can execute.")
                        poolList.Add(z, poolImportance(z), 0, 0, 0, 0, 0, True, False)
                    Else
                        ai.AddLog(poolName(z) & " can not execute.")
                    End If
                ElseIf poolPreferedOob(z) > 0 And poolPreferedOobUpgradeHisId(z) > 0 Then
                    'Should upgrade an oob

                    'Find out what the oob should be upgraded to
                    currentUnit = DrawMod.TGame.HandyFunctionsObj.GetHistoricalUnitByID(poolPreferedOobUpgradeHisId(z))

                    ' Upgrade branch runs only when the historical unit is found and its oob (his
                    ' var 1) is positive and differs from the preferred oob.
                    If currentUnit > -1 Then
                        currentOob = data.HistoricalUnitObj(currentUnit).GiveHisVarValue(1)

                        'Get oobType for this
                        If currentOob > 0 And currentOob <> poolPreferedOob(z) Then

                            'Get selected unit
                            oobSl = ai.game.EventRelatedObj.Helper_GetReinfListForOob(poolPreferedOob(z), -1)

                            'Get the needs of the current oob
                            replaceGoals = ai.game.EventRelatedObj.Helper_GetReinfListForOob(currentOob, -1)

                            'Remove from oobSl all entrys that need less than replaceGoals
                            oobSl.RemoveWeight(replaceGoals)
                            ' After subtracting the current oob's needs and dropping entries at 0
                            ' or lower, only what the target oob needs beyond the current one
                            ' remains to be costed.
                            oobSl.removeWeight0orLower()

                            ' Same quality-to-flag choice as the restore branch.
                            If poolPreferedQuality(z) = 5 Then

                                UpgradeGoals2 = DrawMod.TGame.EventRelatedObj.Helper_GetSFtypes_ForReinfList(oobSl, False, False, False, True, RegimeId, False, True, Nothing, False)
                            ElseIf poolPreferedQuality(z) = 4 Then
                                UpgradeGoals2 = DrawMod.TGame.EventRelatedObj.Helper_GetSFtypes_ForReinfList(oobSl, False, False, True, False, RegimeId, False, True, Nothing, False)
                            ElseIf poolPreferedQuality(z) = 3 Then

                                UpgradeGoals2 = DrawMod.TGame.EventRelatedObj.Helper_GetSFtypes_ForReinfList(oobSl, False, True, False, False, RegimeId, False, True, Nothing, False)
                            ElseIf poolPreferedQuality(z) = 2 Then

                                UpgradeGoals2 = DrawMod.TGame.EventRelatedObj.Helper_GetSFtypes_ForReinfList(oobSl, True, False, False, False, RegimeId, False, True, Nothing, False)
                            Else

                                UpgradeGoals2 = DrawMod.TGame.EventRelatedObj.Helper_GetSFtypes_ForReinfList(oobSl, True, True, True, True, RegimeId, False, True, Nothing, False)
                            End If
                            preferedPoolItems = ai.game.EventRelatedObj.Helper_ItemList_ForSFTypeList(UpgradeGoals2, False, 1, -1)
                            itemsReady = True

                            ' The goal is this round's extra cost of the upgrade, consumed if the
                            ' pool is chosen.
                            prepoolGoals(z) = preferedPoolItems.Clone


                            For j = 0 To preferedPoolItems.Counter

                                newValue = poolItems(z).FindWeight(preferedPoolItems.Id(j), -1, -1, -1, -1, -1)
                                cost = data.UnitObj(shqUnitNr).items.list.FindWeight(preferedPoolItems.Id(j), -1, -1, -1, -1, -1)

                                ai.AddLog(poolName(z) & " has " & itemName(preferedPoolItems.Id(j)) & ": pool." & newValue.ToString & " and shq." & cost.ToString & " >=? raise OOB cost " & preferedPoolItems.Weight(j).ToString)
                                ' The top pool needs only CInt(half) of each item in its own
                                ' stock, e.g. 15 of 30, or 12 of 25 because 12.5 rounds to even.
                                ' The SHQ must still hold the full amount.
                                If poolImportance(z) >= highestItem Then
                                    If newValue < CInt(preferedPoolItems.Weight(j) / 2) Or cost < preferedPoolItems.Weight(j) Then
                                        itemsReady = False
                                    End If
                                ElseIf newValue < preferedPoolItems.Weight(j) Or cost < preferedPoolItems.Weight(j) Then
                                    itemsReady = False
                                End If
                            Next j
                            If itemsReady Then
                                ai.AddLog(poolName(z) & " can execute.")
                                poolList.Add(z, poolImportance(z), 0, 0, 0, 0, 0, True, False)
                            Else
                                ai.AddLog(poolName(z) & " can not execute.")
                            End If
                        End If
                    Else
                        ' Unit not found: clearing the upgrade id makes later rounds treat the
                        ' pool as oob creation while poolPreferedOob stays positive.
                        poolPreferedOobUpgradeHisId(z) = -1
                    End If
                ElseIf z = 8 And Not poolDone(8) Then
                    'Prepare for salvo
                    'Find maximum salvos preparable
                    count = poolItems(z).FindWeight(8, -1, -1, -1, -1, -1)
                    ' Pool 8 check: the number of sets is the smaller of its stock of items 8 and
                    ' 2, e.g. 7 and 4 give 4.
                    cost = poolItems(z).FindWeight(2, -1, -1, -1, -1, -1)
                    ' Any positive count makes pool 8 executable; the loop below only writes the
                    ' numbers to the log.
                    missing3 = Math.Min(count, cost)

                    'Check how many can be created
                    If missing3 > 0 Then
                        preferedPoolItems = New SimpleList
                        'Consume this many
                        preferedPoolItems.AddWeight(8, missing3, 0, 0, 0, 0, 0, True, False, False)
                        ' The goal takes one of each item per set, so 4 sets consume 4 of item 8
                        ' and 4 of item 2.
                        preferedPoolItems.AddWeight(2, missing3, 0, 0, 0, 0, 0, True, False, False)
                        prepoolGoals(z) = preferedPoolItems.Clone

                        For j = 0 To preferedPoolItems.Counter


                            newValue = newItems.FindWeight(preferedPoolItems.Id(j), -1, -1, -1, -1, -1)

                            cost = data.UnitObj(shqUnitNr).items.list.FindWeight(preferedPoolItems.Id(j), -1, -1, -1, -1, -1)

                            ' The SHQ stock is scaled by pool 8's share of total importance for
                            ' the log only, e.g. 100 stock at importance 20 of 80 shows 25.
                            cost = cost * poolImportance(z) / maxCE

                            present = newValue + cost

                            ai.AddLog(poolName(z) & " current new + stock " & itemName(preferedPoolItems.Id(j)) & ": " & newValue.ToString & "+" & cost.ToString & " = " & present.ToString & " >=? Get " & missing3.ToString & " Ammo Cost: " & preferedPoolItems.Weight(j).ToString)
                        Next j
                        ai.AddLog(poolName(z) & " can execute.")
                        poolList.Add(z, poolImportance(z), 0, 0, 0, 0, 0, True, False)
                    Else
                        ai.AddLog(poolName(z) & " can not execute.")
                    End If
                ElseIf z = 9 Then

                    'Raise a new SfType (only the first one of the reinforcement list)
                    itemsmissing = reinfListFinal.Clone
                    ' Pool 9 raise check: only the heaviest remaining reinforcement sf type is
                    ' tested. ReverseSortHighSpeed puts it at index 0, and the While deletes every
                    ' entry after it.
                    itemsmissing.removeWeight0orLower()
                    itemsmissing.ReverseSortHighSpeed(False)
                    While itemsmissing.Counter > 0
                        itemsmissing.RemoveNr(1)
                    End While


                    ' Its weight is the number needed and caps the sets. Setting it to 1 makes the
                    ' item list the cost of a single sf.
                    maxUpgradeFactor = itemsmissing.Weight(0)

                    itemsmissing.Weight(0) = 1

                    preferedPoolItems = ai.game.EventRelatedObj.Helper_ItemList_ForSFTypeList(itemsmissing, False, 1, -1)
                    ' basePoolItems keeps the one-set cost so each factor is computed from it, not
                    ' from an already multiplied list.
                    basePoolItems = preferedPoolItems.Clone

                    'repeat tests with more needed than 1 until all prepools are running out
                    upgradeMultiFactor = 1
                    ' Set search tries factors 1, 2, … up to maxUpgradeFactor and stops at the
                    ' first whose cost pool 9 cannot cover. E.g. 4 needed at 10 of one item each,
                    ' with 25 in pool 9: 10 and 20 pass, 30 fails, so possibleSets is 2 with a
                    ' ceiling of 20.
                    possibleSets = 0
                    ' The loop also ends at once on an empty item list, leaving possibleSets at 0.
                    itemsReady = True

                    'Calculate how many sets of costs are available (all sets must be available)
                    Do While itemsReady And preferedPoolItems.Counter > -1

                        'Loop trough all needed items
                        For j = 0 To preferedPoolItems.Counter
                            newValue = newItems.FindWeight(preferedPoolItems.Id(j), -1, -1, -1, -1, -1)
                            cost = data.UnitObj(shqUnitNr).items.list.FindWeight(preferedPoolItems.Id(j), -1, -1, -1, -1, -1)

                            ' The log shows newValue, but only pool 9's own stock decides whether
                            ' a set fits.
                            cost = poolItems(z).FindWeight(preferedPoolItems.Id(j), -1, -1, -1, -1, -1)

                            present = cost

                            ai.AddLog(poolName(z) & " current new + stock " & itemName(preferedPoolItems.Id(j)) & ": " & newValue.ToString & "+" & cost.ToString & " = " & present.ToString & " >=? raise " & upgradeMultiFactor.ToString & "x SFType cost " & preferedPoolItems.Weight(j).ToString)
                            If present < preferedPoolItems.Weight(j) Then
                                itemsReady = False
                            End If
                        Next j
                        If itemsReady Then
                            possibleSets = upgradeMultiFactor
                            preferedPoolItemsCeiling = preferedPoolItems.Clone
                        End If

                        ' The factor grows only while every set so far fitted; reaching
                        ' maxUpgradeFactor ends the search with all needed sets covered.
                        If upgradeMultiFactor < maxUpgradeFactor And itemsReady Then
                            upgradeMultiFactor += 1
                            preferedPoolItems = basePoolItems.Clone
                            preferedPoolItems.MultiplyWeight(upgradeMultiFactor)
                        Else
                            itemsReady = False
                        End If
                    Loop
                    ' Without a full set the goal is the last tried cost; it is not consumed
                    ' because the pool is not listed from this step.
                    If possibleSets > 0 Then
                        prepoolGoals(z) = preferedPoolItemsCeiling.Clone
                    Else
                        prepoolGoals(z) = preferedPoolItems.Clone
                    End If

                    If possibleSets > 0 Then
                        ai.AddLog(poolName(z) & " can execute.")
                        poolList.Add(z, poolImportance(z), 0, 0, 0, 0, 0, True, False)

                    Else
                        ai.AddLog(poolName(z) & " can not execute.")
                        ' A failed raise drops entry 0 of reinfListFinal, shortening the list for
                        ' later rounds and for the execution step.
                        reinfListFinal.RemoveNr(0)
                    End If

                    'Work on elite upgrades
                    If possibleSets < 1 Then
                        ' Elite upgrade is tried only when no raise set fits. readyList refers to
                        ' the oldSF object, so sorting it also reorders oldSF.
                        readyList = oldSF

                        If readyList.Counter > -1 Then
                            readyList.ReverseSort()
                            itemsmissing = New SimpleList
                            ' Entry 0 gives the source type (Id), the count (Weight) and the
                            ' target type (Data1); the new list's Id is the target.
                            itemsmissing.Add(readyList.Data1(0), readyList.Weight(0), readyList.Id(0), 0, 0, 0, 0, True, False)
                            maxUpgradeFactor = itemsmissing.Weight(0)
                            itemsmissing.Weight(0) = 1

                            ' The last argument passes the source type, where raising passes -1.
                            preferedPoolItems = ai.game.EventRelatedObj.Helper_ItemList_ForSFTypeList(itemsmissing, False, 1, readyList.Id(0))
                            preferedPoolItemsCeiling = New SimpleList
                            basePoolItems = preferedPoolItems.Clone
                            upgradeMultiFactor = 1
                            possibleSets = 0
                            itemsReady = True

                            'Calculate how many sets of costs are available (all sets must be available)
                            Do While itemsReady And preferedPoolItems.Counter > -1

                                'Loop trough all needed items
                                For j = 0 To preferedPoolItems.Counter
                                    newValue = newItems.FindWeight(preferedPoolItems.Id(j), -1, -1, -1, -1, -1)
                                    cost = data.UnitObj(shqUnitNr).items.list.FindWeight(preferedPoolItems.Id(j), -1, -1, -1, -1, -1)

                                    cost = poolItems(z).FindWeight(preferedPoolItems.Id(j), -1, -1, -1, -1, -1)

                                    present = cost

                                    ai.AddLog(poolName(z) & " current new + stock " & itemName(preferedPoolItems.Id(j)) & ": " & newValue.ToString & "+" & cost.ToString & " = " & present.ToString & " >=? upgrade " & upgradeMultiFactor.ToString & "x SFType cost " & preferedPoolItems.Weight(j).ToString)
                                    If present < preferedPoolItems.Weight(j) Then
                                        itemsReady = False
                                    End If
                                Next j
                                If itemsReady Then
                                    possibleSets = upgradeMultiFactor
                                    preferedPoolItemsCeiling = preferedPoolItems.Clone
                                End If


                                If upgradeMultiFactor < maxUpgradeFactor And itemsReady Then
                                    upgradeMultiFactor += 1
                                    preferedPoolItems = basePoolItems.Clone
                                    preferedPoolItems.MultiplyWeight(upgradeMultiFactor)
                                Else
                                    itemsReady = False
                                End If
                            Loop
                            prepoolGoals(z) = preferedPoolItemsCeiling.Clone

                            If possibleSets > 0 Then
                                ai.AddLog(poolName(z) & " can execute upgrade.")
                                ' Listed at a quarter of pool 9's importance with Data1 1 marking
                                ' an upgrade, e.g. importance 40 enters as 10, so it ranks below
                                ' pools of similar importance.
                                poolList.Add(z, poolImportance(z) / 4, 1, 0, 0, 0, 0, True, False)

                            Else
                                ai.AddLog(poolName(z) & " can not execute upgrade.")
                                ' A failed upgrade also drops entry 0 of reinfListFinal.
                                reinfListFinal.RemoveNr(0)
                            End If
                        End If
                    End If


                    'Check for replacement
                    If possibleSets < 1 Then
                        ' Replacement is tried only when neither raising nor elite upgrading fits.
                        ' It uses GetReplaceableSFTypes with the same layout but costs the target
                        ' without a source type.
                        readyList = GetReplaceableSFTypes()
                        If readyList.Counter > -1 Then
                            readyList.ReverseSort()
                            itemsmissing = New SimpleList
                            itemsmissing.Add(readyList.Data1(0), readyList.Weight(0), readyList.Id(0), 0, 0, 0, 0, True, False)
                            maxUpgradeFactor = itemsmissing.Weight(0)
                            itemsmissing.Weight(0) = 1

                            preferedPoolItems = ai.game.EventRelatedObj.Helper_ItemList_ForSFTypeList(itemsmissing, False, 1, -1)
                            preferedPoolItemsCeiling = New SimpleList
                            basePoolItems = preferedPoolItems.Clone
                            upgradeMultiFactor = 1
                            possibleSets = 0
                            itemsReady = True

                            'Calculate how many sets of costs are available (all sets must be available)
                            Do While itemsReady And preferedPoolItems.Counter > -1

                                'Loop trough all needed items
                                For j = 0 To preferedPoolItems.Counter
                                    newValue = newItems.FindWeight(preferedPoolItems.Id(j), -1, -1, -1, -1, -1)
                                    cost = data.UnitObj(shqUnitNr).items.list.FindWeight(preferedPoolItems.Id(j), -1, -1, -1, -1, -1)

                                    cost = poolItems(z).FindWeight(preferedPoolItems.Id(j), -1, -1, -1, -1, -1)

                                    present = cost

                                    ai.AddLog(poolName(z) & " current new + stock " & itemName(preferedPoolItems.Id(j)) & ": " & newValue.ToString & "+" & cost.ToString & " = " & present.ToString & " >=? replace " & upgradeMultiFactor.ToString & "x SFType cost " & preferedPoolItems.Weight(j).ToString)
                                    If present < preferedPoolItems.Weight(j) Then
                                        itemsReady = False
                                    End If
                                Next j
                                If itemsReady Then
                                    possibleSets = upgradeMultiFactor
                                    preferedPoolItemsCeiling = preferedPoolItems.Clone
                                End If


                                If upgradeMultiFactor < maxUpgradeFactor And itemsReady Then
                                    upgradeMultiFactor += 1
                                    preferedPoolItems = basePoolItems.Clone
                                    preferedPoolItems.MultiplyWeight(upgradeMultiFactor)
                                Else
                                    itemsReady = False
                                End If
                            Loop

                            ' The goal is the covered ceiling, or an empty list when no set fits.
                            prepoolGoals(z) = preferedPoolItemsCeiling.Clone

                            If possibleSets > 0 Then
                                ai.AddLog(poolName(z) & " can execute replace.")
                                ' Listed at a tenth of the importance (40 becomes 4) with Data1 2
                                ' marking a replacement.
                                poolList.Add(z, poolImportance(z) / 10, 2, 0, 0, 0, 0, True, False)

                            Else
                                ai.AddLog(poolName(z) & " can not execute replace.")
                                ' A failed replacement drops one more entry of reinfListFinal.
                                reinfListFinal.RemoveNr(0)
                            End If
                        End If
                    End If
                End If
            Next i

            ' Execution step: only one pool acts per round. After ReverseSort entry 0 is the pool
            ' with the largest listed weight.
            If poolList.Counter > -1 Then
                poolList.ReverseSort()
                ' Its Data1 holds the construction worker requirement, or for pool 9 the mode: 0
                ' raise, 1 upgrade, 2 replace.
                i = poolList.Id(0)

                tim = poolPreferedAssetType(i)
                ' stepNr counts rounds that reached execution and labels the oob preference
                ' request for pool 7.
                stepNr += 1

                qual = poolPreferedOob(i)
                assetTypeName = data.StringListObj(slotAssetTypes).GetData(0, poolPreferedAssetType(i), 1)
                str1 = data.StringListObj(slotAssetTypes).GetData(0, poolPreferedOob(i), 1)

                ' Both lists start empty so pools without a matching getter fall through to the
                ' branches for pools 8 and 9.
                preferedPoolItems = New SimpleList
                coordinates1 = New SimpleList

                ' Construction pools fetch candidate assets, with Id as asset type and Data1/Data2
                ' as map position. Pool 7 fetches an oob plan into coordinates1, and pools 8 and 9
                ' get neither.
                If i = 1 Then 'Food
                    preferedPoolItems = GetPoolAssetPreference_FoodPool()
                End If
                If i = 3 Then 'Industry
                    preferedPoolItems = GetPoolAssetPreference_IndustryPointsPool()
                End If
                If i = 4 Then 'Oil
                    preferedPoolItems = GetPoolAssetPreference_OilPool()
                End If
                If i = 6 Then 'Water
                    preferedPoolItems = GetPoolAssetPreference_WaterPool()
                End If
                If i = 2 Then 'Metal
                    preferedPoolItems = GetPoolAssetPreference_MetalPool()
                End If
                If i = 7 Then 'Oob
                    coordinates1 = GetPoolAssetPreference_oobPool("Step" & stepNr.ToString, False)
                End If
                If i = 5 Then 'Bp
                    preferedPoolItems = GetPoolAssetPreference_BPPool()

                End If
                If i = 10 Then 'Energry
                    preferedPoolItems = GetPoolAssetPreference_EnergyPool()
                End If

                If i = 11 Then 'Rare
                    preferedPoolItems = GetPoolAssetPreference_RarePool()
                End If
                If i = 12 Then 'Machine
                    preferedPoolItems = GetPoolAssetPreference_MachinePool()
                End If
                If i = 13 Then 'Hitech
                    preferedPoolItems = GetPoolAssetPreference_HiTechPool()
                End If
                If i = 14 Then
                    preferedPoolItems = GetPoolAssetPreference_AtomicsPool()
                End If

                ' Entry 0 after ReverseSort becomes the chosen candidate, replacing tim and qual
                ' taken from the pool arrays above; an empty list gives tim -1 and no
                ' construction.
                preferedPoolItems.ReverseSort()
                If preferedPoolItems.Counter > -1 Then
                    tim = preferedPoolItems.Id(0)
                Else
                    tim = -1
                End If
                If coordinates1.Counter > -1 Then
                    qual = coordinates1.Id(0)
                Else
                    qual = -1
                End If


                ' If any zone in zoneList already has an asset of type tim with a positive column
                ' 8 in slotAssets, the construction is dropped. The list is emptied, the pool's
                ' asset type cleared so it fails the construction test later, and repeat lets
                ' another pool try.
                If tim > -1 And preferedPoolItems.Counter > -1 Then
                    'Skip if the same construction is still in progress
                    x1 = preferedPoolItems.Data1(0)
                    y1 = preferedPoolItems.Data2(0)

                    z = zones.Value(x1, y1)
                    For j = 0 To zoneList.Counter
                        x = Val(data.StringListObj(slotAssets).GetData2(0, tim, 0, zoneList.Id(j), 8))
                        If x > 0 Then
                            preferedPoolItems = New SimpleList
                            ai.AddLog("!!xxxx-----------------xxxx!!")
                            assetTypeName = data.StringListObj(slotAssetTypes).GetData(0, tim, 1)
                            ai.AddLog(poolName(i) & " ABORTED construction of " & assetTypeName & " in zone#" & zoneList.Id(j).ToString & ". DUE TO EXACTLY THE SAME CONSTRUCTION still in progress.")
                            ai.AddLog("!!xxxx-----------------xxxx!!")
                            poolPreferedAssetType(i) = -1

                            'and clear pool
                            preferedPoolItems.Counter = -1
                            repeat = True
                        End If
                    Next j
                End If

                ' Still non-empty means no duplicate was found and a construction can be
                ' attempted.
                If preferedPoolItems.Counter > -1 Then

                    'Find location
                    x1 = preferedPoolItems.Data1(0)
                    y1 = preferedPoolItems.Data2(0)

                    ' The zone comes from the zones map at the candidate position.
                    z = zones.Value(x1, y1)
                    x = zoneList.FindNr(z, -1, -1, -1, -1, -1)
                    nextAssetTypeReOpen = Val(data.StringListObj(slotAssetTypes).GetData(0, tim, 14))
                    ' Re-checks reopening for the asset family of tim (column 14); a possible
                    ' reopen aborts the construction in the Else branch below.
                    reOpenMotball = ReOpenMotballOrCloseAssets(nextAssetTypeReOpen, True, i)
                    If reOpenMotball = False Then
                        'Action is not cued in, is not blocked by a failed construction, create order and set type to -1
                        itemsReady = False
                        ' GetWorkerForAssetConstruction gives the workers tim needs; when
                        ' VAR_FreeWorkerReservePlus covers it, the construction may go ahead even
                        ' while shqConstructionBlock is set.
                        newValue = GetWorkerForAssetConstruction(tim)

                        If newValue <= VAR_FreeWorkerReservePlus Then
                            itemsReady = True
                        End If
                        If shqConstructionBlock = False Or itemsReady Then

                            assetTypeName = data.StringListObj(slotAssetTypes).GetData(0, tim, 1)
                            ai.AddLog("-------------------")
                            ai.AddLog(poolName(i) & " executed construction of " & assetTypeName & " on " & x1.ToString & "," & y1.ToString & " in zone#" & z.ToString & ".")
                            ai.AddLog("-------------------")
                            ' Starts the construction in zone z at the candidate position.
                            ai.game.EventRelatedObj.Helper_StartAssetConstruction(z, x1, y1, tim)


                            ' The goal from the check step leaves newItems, both worker reserves
                            ' drop by the requirement listed in poolList, and the pool is marked
                            ' done. That requirement comes from the cost table, not from
                            ' GetWorkerForAssetConstruction.
                            newItems.RemoveWeight(prepoolGoals(i))
                            VAR_FreeWorkerReservePlus -= poolList.Data1(0)
                            VAR_FreeWorkerReserve -= poolList.Data1(0)
                            poolDone(i) = True

                            ' Keeps the stored amount for this SHQ, pool and item in step with
                            ' poolItems: stored value minus goal, floored at 0, e.g. 12 stored
                            ' with a goal of 20 stores 0.
                            For j = 0 To prepoolGoals(i).Counter

                                newValue = Val(data.StringListObj(slotPoolItems).GetData4(0, shqHisId, 1, i, 2, 1, 3, prepoolGoals(i).Id(j), 4))
                                newValue -= prepoolGoals(i).Weight(j)
                                poolItems(i).RemoveWeight(prepoolGoals(i).Id(j), prepoolGoals(i).Weight(j), 0, 0, 0, 0, 0, True, False, True)
                                If newValue < 0 Then
                                    newValue = 0
                                End If
                                data.StringListObj(slotPoolItems).SetData4(0, shqHisId, 1, i, 2, 1, 3, prepoolGoals(i).Id(j), 4, newValue, True)
                            Next j
                            repeat = True

                            ' After one construction, further ones in this call need
                            ' VAR_FreeWorkerReservePlus to cover their workers to pass the test
                            ' above.
                            shqConstructionBlock = True

                        Else


                            'Action is blocked by another construction, cannot create order and set type to -1
                            ai.AddLog("!!xxxx-----------------xxxx!!")

                            ' Blocked by another construction: the logged name is the one read
                            ' from the pool's preferred asset type at the start of this step.
                            ai.AddLog(poolName(i) & " CUED construction of " & assetTypeName & " on " & x1.ToString & "," & y1.ToString & " in zone#" & z.ToString & ". DUE TO OTHER CONSTRUCTION still in progress.")

                            ai.AddLog("!!xxxx-----------------xxxx!!")
                            preferedPoolItems = New SimpleList

                            ' Clearing the preference keeps the pool out of the construction
                            ' branch for the rest of the call, and repeat gives other pools a
                            ' round.
                            poolPreferedAssetType(i) = -1
                            repeat = True
                        End If
                    Else
                        'An asset of the same family can be reopened, cannot create order and set type to -1
                        ai.AddLog("!!xxxx-----------------xxxx!!")

                        ' A reopen is possible, so the construction is aborted, the preference
                        ' cleared and another round allowed.
                        ai.AddLog(poolName(i) & " ABORTED construction of " & assetTypeName & " on " & x1.ToString & "," & y1.ToString & " in zone#" & z.ToString & ". DUE TO POSSIBILITY TO RE-OPEN ASSET OF SAME FAMILY")

                        ai.AddLog("!!xxxx-----------------xxxx!!")
                        preferedPoolItems = New SimpleList

                        poolPreferedAssetType(i) = -1
                        repeat = True
                    End If
                Else
                    ' Pool 7 plan, entry 0: oob type (Id), position (Data1, Data2), historical
                    ' unit id (Data3), toe (Data4) and quality (Data5). Data3 and Data4 positive
                    ' extends an existing unit, Data3 alone upgrades its oob, and neither raises a
                    ' new oob.
                    If coordinates1.Counter > -1 Then
                        If coordinates1.Data3(0) > 0 And coordinates1.Data4(0) > 0 Then
                            ' The plan is copied into the pool arrays so later check rounds see
                            ' this pool through the matching oob branch.
                            poolPreferedOob(i) = coordinates1.Id(0)
                            poolPreferedOobUpgradeHisId(i) = coordinates1.Data3(0)
                            poolPreferedToe(i) = coordinates1.Data4(0)
                            poolPreferedQuality(i) = coordinates1.Data5(0)
                            currentUnit = DrawMod.TGame.HandyFunctionsObj.GetHistoricalUnitByID(coordinates1.Data3(0))

                            'Get an unit that has the same type of oob and is lower in quality
                            If currentUnit > -1 Then
                                currentOob = data.HistoricalUnitObj(currentUnit).GiveHisVarValue(1)
                                If currentOob > 0 Then
                                    ' newValue is the current unit number of the historical unit;
                                    ' its position and number feed the produce request below.
                                    newValue = DrawMod.TGame.HandyFunctionsObj.GetUnitByHistorical(currentUnit)

                                    'Get the SfObjTypes for the oob
                                    seList = DrawMod.TGame.EventRelatedObj.Helper_GetReinfListForOob(coordinates1.Id(0), coordinates1.Data4(0))

                                    'Find new sf types or strengthen existing one
                                    If coordinates1.Data5(0) = 5 Then

                                        ' Quality picks the sf type flags as in the restore check:
                                        ' 5 the fourth, 4 the third, 3 the second, 2 the first,
                                        ' any other value all four.
                                        seList2 = DrawMod.TGame.EventRelatedObj.Helper_GetSFtypes_ForReinfList(seList, False, False, False, True, RegimeId, False, True, Nothing, False)
                                    ElseIf coordinates1.Data5(0) = 4 Then
                                        seList2 = DrawMod.TGame.EventRelatedObj.Helper_GetSFtypes_ForReinfList(seList, False, False, True, False, RegimeId, False, True, Nothing, False)
                                    ElseIf coordinates1.Data5(0) = 3 Then

                                        seList2 = DrawMod.TGame.EventRelatedObj.Helper_GetSFtypes_ForReinfList(seList, False, True, False, False, RegimeId, False, True, Nothing, False)
                                    ElseIf coordinates1.Data5(0) = 2 Then

                                        seList2 = DrawMod.TGame.EventRelatedObj.Helper_GetSFtypes_ForReinfList(seList, True, False, False, False, RegimeId, False, True, Nothing, False)
                                    Else

                                        seList2 = DrawMod.TGame.EventRelatedObj.Helper_GetSFtypes_ForReinfList(seList, True, True, True, True, RegimeId, False, True, Nothing, False)
                                    End If
                                    ' itemsmissing is the item cost of these sf types; it is
                                    ' subtracted from the SHQ stock once the request has been
                                    ' issued.
                                    itemsmissing = DrawMod.TGame.EventRelatedObj.Helper_ItemList_ForSFTypeList(seList2, False, 1, -1)
                                    ' Packs unit number and toe into one value, e.g. unit 37 with
                                    ' toe 5 gives 370005. The two stay apart only while the toe is
                                    ' below 10000.
                                    newValue2 = newValue * 10000 + coordinates1.Data4(0)
                                    ' The SE_Present string list id is looked up, and ExecKey sets
                                    ' its SHQNR key before the UDS inputs are filled.
                                    y = DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Present", 165, 0, 0)
                                    DrawMod.TGame.EventRelatedObj.ExecKey(y, "SHQNR", shqUnitNr.ToString, "", "")
                                    ' UDSClearInput first drops inputs left by earlier requests;
                                    ' the named inputs that follow are read by the produce call.
                                    DrawMod.TGame.EditObj.UDSClearInput()
                                    DrawMod.TGame.EditObj.UDSAddInput("SHQNR", shqUnitNr)
                                    DrawMod.TGame.EditObj.UDSAddInput("UNR", -1)
                                    DrawMod.TGame.EditObj.UDSAddInput("CHOICE", 0)
                                    DrawMod.TGame.EditObj.UDSAddInput("CHOICE2", 0)
                                    DrawMod.TGame.EditObj.UDSAddInput("CHOICE4", 0)
                                    DrawMod.TGame.EditObj.UDSAddInput("CHOICE3", newValue2)
                                    ' TABQUALITY2 to 5 are switched by quality: 4 enables 2 to 4,
                                    ' 3 enables 2 and 3, 2 only 2, 5 only 5, and any other value
                                    ' all four.
                                    If coordinates1.Data5(0) = 4 Then
                                        DrawMod.TGame.EditObj.UDSAddInput("TABQUALITY2", 1)
                                        DrawMod.TGame.EditObj.UDSAddInput("TABQUALITY3", 1)
                                        DrawMod.TGame.EditObj.UDSAddInput("TABQUALITY4", 1)
                                        DrawMod.TGame.EditObj.UDSAddInput("TABQUALITY5", 0)
                                    ElseIf coordinates1.Data5(0) = 3 Then
                                        DrawMod.TGame.EditObj.UDSAddInput("TABQUALITY2", 1)
                                        DrawMod.TGame.EditObj.UDSAddInput("TABQUALITY3", 1)
                                        DrawMod.TGame.EditObj.UDSAddInput("TABQUALITY4", 0)
                                        DrawMod.TGame.EditObj.UDSAddInput("TABQUALITY5", 0)
                                    ElseIf coordinates1.Data5(0) = 2 Then
                                        DrawMod.TGame.EditObj.UDSAddInput("TABQUALITY2", 1)
                                        DrawMod.TGame.EditObj.UDSAddInput("TABQUALITY3", 0)
                                        DrawMod.TGame.EditObj.UDSAddInput("TABQUALITY4", 0)
                                        DrawMod.TGame.EditObj.UDSAddInput("TABQUALITY5", 0)
                                    ElseIf coordinates1.Data5(0) = 5 Then
                                        DrawMod.TGame.EditObj.UDSAddInput("TABQUALITY2", 0)
                                        DrawMod.TGame.EditObj.UDSAddInput("TABQUALITY3", 0)
                                        DrawMod.TGame.EditObj.UDSAddInput("TABQUALITY4", 0)
                                        DrawMod.TGame.EditObj.UDSAddInput("TABQUALITY5", 1)
                                    Else
                                        DrawMod.TGame.EditObj.UDSAddInput("TABQUALITY2", 1)
                                        DrawMod.TGame.EditObj.UDSAddInput("TABQUALITY3", 1)
                                        DrawMod.TGame.EditObj.UDSAddInput("TABQUALITY4", 1)
                                        DrawMod.TGame.EditObj.UDSAddInput("TABQUALITY5", 1)
                                    End If
                                    'Find zoneID
                                    DrawMod.TGame.SelectX = data.UnitObj(newValue).X
                                    DrawMod.TGame.SelectY = data.UnitObj(newValue).Y


                                    ' The request's zone starts as the unit's zone. Column 6 of
                                    ' that zone's row is a location id; if the location is missing
                                    ' or its HQ is not this SHQ, selection moves to the SHQ's
                                    ' position and zone. A zone value of 0 or less is passed on
                                    ' unchanged.
                                    x = zones.Value(DrawMod.TGame.SelectX, DrawMod.TGame.SelectY)
                                    If x > 0 Then
                                        z = Val(data.StringListObj(slotZones).GetData(0, x, 6))
                                        x1 = DrawMod.TGame.HandyFunctionsObj.GetLocationByID(z)
                                        y1 = -1
                                        If x1 > -1 Then
                                            y1 = data.LocObj(x1).HQ
                                        End If
                                        If y1 <> shqUnitNr Then
                                            'set to the city if another than the shq
                                            DrawMod.TGame.SelectX = data.UnitObj(shqUnitNr).X
                                            DrawMod.TGame.SelectY = data.UnitObj(shqUnitNr).Y
                                            x = zones.Value(DrawMod.TGame.SelectX, DrawMod.TGame.SelectY)
                                        End If
                                    End If

                                    ' ZONE is set last, then the produce request runs with the
                                    ' plan's quality and IO_AddClear follows it.
                                    DrawMod.TGame.EventRelatedObj.ExecKey(y, "ZONE", x.ToString, "", "")
                                    DrawMod.TGame.EventRelatedObj.Hardcoded_Gui_ProduceOob_Commence(0, coordinates1.Data5(0))
                                    DrawMod.TGame.EventRelatedObj.IO_AddClear()
                                    ' The SHQ stock loses the full item cost of the sf types,
                                    ' while newItems and the pool lose prepoolGoals from the check
                                    ' step.
                                    data.UnitObj(shqUnitNr).items.list.RemoveWeight(itemsmissing)

                                    newItems.RemoveWeight(prepoolGoals(i))
                                    For j = 0 To prepoolGoals(i).Counter

                                        newValue = Val(data.StringListObj(slotPoolItems).GetData4(0, shqHisId, 1, i, 2, 1, 3, prepoolGoals(i).Id(j), 4))
                                        newValue -= prepoolGoals(i).Weight(j)
                                        poolItems(i).RemoveWeight(prepoolGoals(i).Id(j), prepoolGoals(i).Weight(j), 0, 0, 0, 0, 0, True, False, True)
                                        If newValue < 0 Then
                                            newValue = 0
                                        End If
                                        data.StringListObj(slotPoolItems).SetData4(0, shqHisId, 1, i, 2, 1, 3, prepoolGoals(i).Id(j), 4, newValue, True)
                                    Next j
                                    ' Execution happened, so another round re-tests the pools
                                    ' against the reduced stocks.
                                    repeat = True

                                    'Add to log


                                    ai.AddLog("-------------------")
                                    ai.AddLog(poolName(i) & " executed ADDING NEW UNIT to " & data.HistoricalUnitObj(currentUnit).Name)


                                    ai.AddLog("-------------------")
                                End If
                            End If
                        ElseIf coordinates1.Data3(0) > 0 Then

                            ' Upgrade: toe is reset to 0 and the plan copied into the pool arrays.
                            poolPreferedOob(i) = coordinates1.Id(0)
                            poolPreferedToe(i) = 0
                            poolPreferedOobUpgradeHisId(i) = coordinates1.Data3(0)
                            poolPreferedQuality(i) = coordinates1.Data5(0)
                            currentUnit = DrawMod.TGame.HandyFunctionsObj.GetHistoricalUnitByID(coordinates1.Data3(0))

                            'Get an unit that has the same type of oob and is lower in quality
                            If currentUnit > -1 Then
                                ' His var 1 gives the current oob and his var 3 the first argument
                                ' of Helper_UpgradeOrDowngradeOOB; the upgrade runs only when the
                                ' current oob is positive.
                                x = data.HistoricalUnitObj(currentUnit).GiveHisVarValue(1)
                                y = data.HistoricalUnitObj(currentUnit).GiveHisVarValue(3)
                                If x > 0 Then

                                    'Get unitNr for histo unit
                                    newValue = DrawMod.TGame.HandyFunctionsObj.GetUnitByHistorical(currentUnit)

                                    DrawMod.TGame.EventRelatedObj.Helper_UpgradeOrDowngradeOOB(y, x, RegimeId, poolPreferedOob(i))

                                    'Get the needs of the new and the old oob
                                    seList = ai.game.EventRelatedObj.Helper_GetReinfListForOob(poolPreferedOob(i), -1)
                                    seList2 = ai.game.EventRelatedObj.Helper_GetReinfListForOob(x, -1)

                                    'Remove from seList all entrys that need less than seList2
                                    seList.RemoveWeight(seList2)
                                    ' After subtraction and removal of entries at 0 or lower,
                                    ' seList holds only what the target oob needs beyond the
                                    ' current one.
                                    seList.removeWeight0orLower()


                                    str1 = data.StringListObj(slotOobTypes).GetData(0, poolPreferedOob(i), 1)
                                    ai.AddLog("-------------------")
                                    ai.AddLog(poolName(i) & " executed OOB UPGRADING to " & str1 & " on " & data.HistoricalUnitObj(currentUnit).Name)
                                    ai.AddLog("-------------------")

                                    'Move the consumed items to the repl pool
                                    newItems.RemoveWeight(prepoolGoals(i))
                                    ' Consumed items move to pool 9. Pool i's stored amount drops
                                    ' by the goal, floored at 0, and pool 9 gains the smaller of
                                    ' stored amount and goal; e.g. stored 12 with goal 20 moves
                                    ' 12, while poolItems(i) is asked to remove 20.
                                    For x1 = 0 To prepoolGoals(i).Counter

                                        newValue = Val(data.StringListObj(slotPoolItems).GetData4(0, shqHisId, 1, i, 2, 1, 3, prepoolGoals(i).Id(x1), 4))
                                        missing = Math.Min(newValue, prepoolGoals(i).Weight(x1))
                                        newValue -= prepoolGoals(i).Weight(x1)
                                        poolItems(i).RemoveWeight(prepoolGoals(i).Id(x1), prepoolGoals(i).Weight(x1), 0, 0, 0, 0, 0, True, False, True)
                                        If newValue < 0 Then
                                            newValue = 0
                                        End If
                                        data.StringListObj(slotPoolItems).SetData4(0, shqHisId, 1, i, 2, 1, 3, prepoolGoals(i).Id(x1), 4, newValue, True)

                                        ' Pool 9's stored amount and in-memory list both gain the
                                        ' moved amount, so its later raise, upgrade or replace
                                        ' checks can use it.
                                        newValue = Val(data.StringListObj(slotPoolItems).GetData4(0, shqHisId, 1, 9, 2, 1, 3, prepoolGoals(i).Id(x1), 4))
                                        newValue += missing
                                        poolItems(9).AddWeight(prepoolGoals(i).Id(x1), missing, 0, 0, 0, 0, 0, True, False, False)
                                        data.StringListObj(slotPoolItems).SetData4(0, shqHisId, 1, 9, 2, 1, 3, prepoolGoals(i).Id(x1), 4, newValue, True)
                                    Next x1
                                    repeat = True
                                End If
                            End If

                        Else

                            ' Raising a new oob: position from Data1/Data2, zone from the zones
                            ' map, toe 0 and quality from the plan.
                            poolPreferedOob(i) = coordinates1.Id(0)
                            poolPreferedQuality(i) = coordinates1.Data5(0)
                            poolPreferedToe(i) = 0
                            x1 = coordinates1.Data1(0)
                            y1 = coordinates1.Data2(0)
                            z = zones.Value(x1, y1)

                            str1 = data.StringListObj(slotOobTypes).GetData(0, poolPreferedOob(i), 1)
                            ai.AddLog("-------------------")
                            ai.AddLog(poolName(i) & " executed OOB raising of " & str1 & " on " & x1.ToString & "," & y1.ToString & " in zone#" & z.ToString & ".")
                            ai.AddLog("-------------------")

                            ai.game.EventRelatedObj.Helper_RaiseOOB(poolPreferedOob(i), RegimeId, z, x1, y1, True, -1, -1, -1, False, Nothing, Nothing, Nothing, 100, coordinates1.Data5(0), 0)

                            'Subtract sfTypes from items needed to place the oob

                            completeList = DrawMod.TGame.EventRelatedObj.Helper_GetReinfListForOob(coordinates1.Id(0), -1)

                            ' Quality 4 sets the first three flags and 3 the first two; 5, 2 and
                            ' other values match the restore mapping. The SHQ deduction follows
                            ' this list, while newItems and the pool lose prepoolGoals from the
                            ' check step.
                            If coordinates1.Data5(0) = 5 Then

                                oobSFList = DrawMod.TGame.EventRelatedObj.Helper_GetSFtypes_ForReinfList(completeList, False, False, False, True, RegimeId, False, True, Nothing, False)
                            ElseIf coordinates1.Data5(0) = 4 Then
                                oobSFList = DrawMod.TGame.EventRelatedObj.Helper_GetSFtypes_ForReinfList(completeList, True, True, True, False, RegimeId, False, True, Nothing, False)
                            ElseIf coordinates1.Data5(0) = 3 Then

                                oobSFList = DrawMod.TGame.EventRelatedObj.Helper_GetSFtypes_ForReinfList(completeList, True, True, False, False, RegimeId, False, True, Nothing, False)
                            ElseIf coordinates1.Data5(0) = 2 Then

                                oobSFList = DrawMod.TGame.EventRelatedObj.Helper_GetSFtypes_ForReinfList(completeList, True, False, False, False, RegimeId, False, True, Nothing, False)
                            Else

                                oobSFList = DrawMod.TGame.EventRelatedObj.Helper_GetSFtypes_ForReinfList(completeList, True, True, True, True, RegimeId, False, True, Nothing, False)
                            End If


                            'List items needed for oob
                            preferedPoolItems = DrawMod.TGame.EventRelatedObj.Helper_ItemList_ForSFTypeList(oobSFList, False, 1, -1)
                            'Subtract them from the shq items
                            data.UnitObj(shqUnitNr).items.list.RemoveWeight(preferedPoolItems)
                            ' Entries driven to 0 or lower leave the SHQ stock.
                            data.UnitObj(shqUnitNr).items.list.removeWeight0orLower()

                            'List items of the sf types to be produced
                            preferedPoolItems2 = ai.game.EventRelatedObj.Helper_ItemList_ForSFTypeList(oobSFList, True, 1, -1)
                            'Add the needed items to the item needs
                            missing = preferedPoolItems2.FindWeight(15, -1, -1, -1, -1, -1)
                            ' Items 15 and 1 of the sf types to be produced (second argument True)
                            ' are added to itemNeed when positive.
                            missing2 = preferedPoolItems2.FindWeight(1, -1, -1, -1, -1, -1)
                            If missing2 > 0 Then
                                itemNeed(1) += missing2
                            End If
                            If missing > 0 Then
                                itemNeed(15) += missing
                            End If

                            newItems.RemoveWeight(prepoolGoals(i))
                            ' newItems also drops entries at 0 or lower here.
                            newItems.removeWeight0orLower()
                            For j = 0 To prepoolGoals(i).Counter

                                newValue = Val(data.StringListObj(slotPoolItems).GetData4(0, shqHisId, 1, i, 2, 1, 3, prepoolGoals(i).Id(j), 4))
                                newValue -= prepoolGoals(i).Weight(j)
                                poolItems(i).RemoveWeight(prepoolGoals(i).Id(j), prepoolGoals(i).Weight(j), 0, 0, 0, 0, 0, True, False, True)
                                If newValue < 0 Then
                                    newValue = 0
                                End If
                                data.StringListObj(slotPoolItems).SetData4(0, shqHisId, 1, i, 2, 1, 3, prepoolGoals(i).Id(j), 4, newValue, True)
                            Next j
                            repeat = True
                        End If
                    Else
                        ' Pool 8 conversion: the sets are re-read now as the smaller of its stock
                        ' of items 8 and 2.
                        If i = 8 Then
                            count = poolItems(i).FindWeight(8, -1, -1, -1, -1, -1)
                            cost = poolItems(i).FindWeight(2, -1, -1, -1, -1, -1)
                            missing2 = Math.Min(count, cost)

                            ' Multiplier inputs are regime resource rows 325 and 127 and the
                            ' regime key ecoBonus, used as a percent.
                            present3 = Val(data.StringListObj(slotRegimeRes).GetData2(0, 325, 1, RegimeId, 2))
                            present2 = Val(data.StringListObj(slotRegimeRes).GetData2(0, 127, 1, RegimeId, 2))
                            bestRatio = Val(data.StringListObj(slotRegimeKeys).GetData2(0, RegimeId, 1, "ecoBonus", 2))
                            missing = missing2
                            ' With a Designer value of 186 or more, sets double, double again for
                            ' each resource at 100 or more, double once more, then rise by
                            ' ecoBonus percent. E.g. 5 sets, both resources at 100 and ecoBonus 20
                            ' go 10, 20, 40, 80, 96, adding 960 of item 10. Below 186, 5 sets add
                            ' 50.
                            If CInt(Val(DrawMod.TGame.Data.Designer)) >= 186 Then
                                missing = missing * 2
                                If present3 >= 100 Then
                                    missing = missing * 2
                                End If
                                If present2 >= 100 Then
                                    missing = missing * 2
                                End If
                                missing *= 2
                                If bestRatio > 0 Then
                                    missing += (missing * bestRatio / 100)
                                End If
                            End If

                            ai.AddLog("-------------------")
                            ai.AddLog(poolName(i) & " produced " & (missing * 10).ToString & " ammo.")
                            ai.AddLog("-------------------")

                            data.UnitObj(shqUnitNr).items.list.AddWeight(10, missing * 10, 0, 0, 0, 0, 0, True, False, False)

                            ' The SHQ and pool 8 each lose one of items 2 and 8 per set, while the
                            ' stored pool amounts lose prepoolGoals from the check step.
                            data.UnitObj(shqUnitNr).items.list.RemoveWeight(2, missing2, 0, 0, 0, 0, 0, True, False, True)
                            data.UnitObj(shqUnitNr).items.list.RemoveWeight(8, missing2, 0, 0, 0, 0, 0, True, False, True)


                            newItems.RemoveWeight(prepoolGoals(i))
                            poolItems(i).RemoveWeight(8, missing2, 0, 0, 0, 0, 0, True, False, True)
                            poolItems(i).RemoveWeight(2, missing2, 0, 0, 0, 0, 0, True, False, True)

                            For j = 0 To prepoolGoals(i).Counter

                                newValue = Val(data.StringListObj(slotPoolItems).GetData4(0, shqHisId, 1, i, 2, 1, 3, prepoolGoals(i).Id(j), 4))
                                newValue -= prepoolGoals(i).Weight(j)

                                If newValue < 0 Then
                                    newValue = 0
                                End If
                                data.StringListObj(slotPoolItems).SetData4(0, shqHisId, 1, i, 2, 1, 3, prepoolGoals(i).Id(j), 4, newValue, True)
                            Next j
                            repeat = True
                            ' poolDone stops pool 8 from listing again in this call.
                            poolDone(i) = True

                        ElseIf i = 9 And poolList.Data1(0) = 0 Then
                            'Raise a new SfType

                            'Get the itemreq. for the sf type list (only the first item)
                            itemsmissing = reinfListFinal.Clone
                            ' Raise mode repeats the check step's set search on the current pool 9
                            ' stock, again taking only the heaviest reinfListFinal entry.
                            itemsmissing.removeWeight0orLower()
                            itemsmissing.ReverseSortHighSpeed(False)
                            While itemsmissing.Counter > 0
                                itemsmissing.RemoveNr(1)
                            End While


                            maxUpgradeFactor = itemsmissing.Weight(0)

                            itemsmissing.Weight(0) = 1

                            preferedPoolItems = ai.game.EventRelatedObj.Helper_ItemList_ForSFTypeList(itemsmissing, False, 1, -1)
                            basePoolItems = preferedPoolItems.Clone

                            'repeat tests with more needed than 1 until all prepools are running out
                            upgradeMultiFactor = 1
                            possibleSets = 0
                            itemsReady = True

                            'Calculate how many sets of costs are available (all sets must be available)
                            Do While itemsReady

                                'Loop trough all needed items
                                For j = 0 To preferedPoolItems.Counter
                                    newValue = newItems.FindWeight(preferedPoolItems.Id(j), -1, -1, -1, -1, -1)
                                    cost = data.UnitObj(shqUnitNr).items.list.FindWeight(preferedPoolItems.Id(j), -1, -1, -1, -1, -1)

                                    ' Only pool 9's own stock decides whether each set fits.
                                    cost = poolItems(i).FindWeight(preferedPoolItems.Id(j), -1, -1, -1, -1, -1)

                                    present = cost

                                    If present < preferedPoolItems.Weight(j) Then
                                        itemsReady = False
                                    End If
                                Next j
                                If itemsReady Then
                                    possibleSets = upgradeMultiFactor
                                    preferedPoolItemsCeiling = preferedPoolItems.Clone
                                End If


                                If upgradeMultiFactor < maxUpgradeFactor And itemsReady Then
                                    upgradeMultiFactor += 1
                                    preferedPoolItems = basePoolItems.Clone
                                    preferedPoolItems.MultiplyWeight(upgradeMultiFactor)
                                Else
                                    itemsReady = False
                                End If
                            Loop

                            ' Request: CHOICE is this regime's model value for the sf type's Id
                            ' and SLIDER1 the number of sets. The replacement troops call then
                            ' runs, followed by IO_AddClear.
                            If possibleSets > 0 Then

                                ai.AddLog("-------------------")
                                ai.AddLog(poolName(i) & " executed raising of " & possibleSets.ToString & "x " & data.SFTypeObj(itemsmissing.Id(0)).Name & ".")
                                ai.AddLog("-------------------")
                                zoneID = data.SFTypeObj(itemsmissing.Id(0)).Id
                                present = Val(data.StringListObj(slotRegimeModels).GetData2(2, RegimeId, 5, zoneID, 0))

                                missing2 = DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Present", 165, 0, 0)
                                DrawMod.TGame.EventRelatedObj.ExecKey(missing2, "SHQNR", shqUnitNr.ToString, "", "")
                                DrawMod.TGame.EditObj.UDSClearInput()
                                DrawMod.TGame.EditObj.UDSAddInput("SHQNR", shqUnitNr)
                                DrawMod.TGame.EditObj.UDSAddInput("UNR", -1)
                                DrawMod.TGame.EditObj.UDSAddInput("CHOICE", present)
                                DrawMod.TGame.EditObj.UDSAddInput("SLIDER1", possibleSets)

                                DrawMod.TGame.EventRelatedObj.Hardcoded_Gui_ReplacementTroops_Commence(0)
                                DrawMod.TGame.EventRelatedObj.IO_AddClear()
                                ' Entry 0 of reinfListFinal is dropped so a later raise works on
                                ' what remains.
                                reinfListFinal.RemoveNr(0)
                                ' The goal from the check step is consumed, not a cost rebuilt
                                ' from the set count found here.
                                newItems.RemoveWeight(prepoolGoals(i))
                                For j = 0 To prepoolGoals(i).Counter

                                    newValue = Val(data.StringListObj(slotPoolItems).GetData4(0, shqHisId, 1, i, 2, 1, 3, prepoolGoals(i).Id(j), 4))
                                    newValue -= prepoolGoals(i).Weight(j)
                                    poolItems(i).RemoveWeight(prepoolGoals(i).Id(j), prepoolGoals(i).Weight(j), 0, 0, 0, 0, 0, True, False, True)
                                    If newValue < 0 Then
                                        newValue = 0
                                    End If
                                    data.StringListObj(slotPoolItems).SetData4(0, shqHisId, 1, i, 2, 1, 3, prepoolGoals(i).Id(j), 4, newValue, True)
                                Next j
                                repeat = True

                            End If
                        ElseIf i = 9 And poolList.Data1(0) = 1 Then
                            'Upgrade an Elite

                            'Get the itemreq. for the first upgradeable sf type
                            readyList = oldSF
                            ' Upgrade mode re-sorts oldSF; entry 0 gives source type (Id), target
                            ' type (Data1) and count (Weight).
                            readyList.ReverseSortHighSpeed(False)
                            upgradeGoals = New SimpleList
                            upgradeGoals.AddWeight(readyList.Data1(0), readyList.Weight(0), 0, 0, 0, 0, 0, True, False, False)
                            maxUpgradeFactor = upgradeGoals.Weight(0)
                            upgradeGoals.Weight(0) = 1

                            ' Cost of one upgrade from the source type, multiplied per set in the
                            ' search below.
                            preferedPoolItems = ai.game.EventRelatedObj.Helper_ItemList_ForSFTypeList(upgradeGoals, False, 1, readyList.Id(0))
                            basePoolItems = preferedPoolItems.Clone

                            upgradeMultiFactor = 1
                            possibleSets = 0
                            itemsReady = True

                            'Calculate how many sets of costs are available (all sets must be available)
                            Do While itemsReady

                                'Loop trough all needed items
                                For j = 0 To preferedPoolItems.Counter
                                    newValue = newItems.FindWeight(preferedPoolItems.Id(j), -1, -1, -1, -1, -1)
                                    cost = data.UnitObj(shqUnitNr).items.list.FindWeight(preferedPoolItems.Id(j), -1, -1, -1, -1, -1)

                                    cost = poolItems(i).FindWeight(preferedPoolItems.Id(j), -1, -1, -1, -1, -1)

                                    present = cost

                                    If present < preferedPoolItems.Weight(j) Then
                                        itemsReady = False
                                    End If
                                Next j
                                If itemsReady Then
                                    possibleSets = upgradeMultiFactor
                                    preferedPoolItemsCeiling = preferedPoolItems.Clone
                                End If


                                If upgradeMultiFactor < maxUpgradeFactor And itemsReady Then
                                    upgradeMultiFactor += 1
                                    preferedPoolItems = basePoolItems.Clone
                                    preferedPoolItems.MultiplyWeight(upgradeMultiFactor)
                                Else
                                    itemsReady = False
                                End If
                            Loop

                            If possibleSets > 0 Then

                                ai.AddLog("-------------------")
                                ai.AddLog(poolName(i) & " executed upgrading total of " & possibleSets.ToString & "x " & data.SFTypeObj(readyList.Id(0)).Name & " to " & data.SFTypeObj(upgradeGoals.Id(0)).Name & ".")
                                zoneID = data.SFTypeObj(upgradeGoals.Id(0)).Id
                                present = Val(data.StringListObj(slotRegimeModels).GetData2(2, RegimeId, 5, zoneID, 0))


                                missing2 = DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Present", 165, 0, 0)
                                UpgradeGoals2 = New SimpleList
                                ' Collects each sf of the source type in non-predefined units of
                                ' the current turn's regime inside the SHQ chain, scored Xp*Rdn +
                                ' Xp*100. E.g. Xp 30 and Rdn 80 score 5400.
                                For j = data.UnitCounter To 0 Step -1
                                    If data.UnitObj(j).Regime = data.Turn And data.UnitObj(j).PreDef = -1 Then
                                        For x = data.UnitObj(j).SFCount To 0 Step -1
                                            x1 = data.UnitObj(j).SFList(x)
                                            If possibleSets > 0 AndAlso data.SFObj(x1).Type = readyList.Id(0) AndAlso DrawMod.TGame.HandyFunctionsObj.IsUnitInHQChain(j, shqUnitNr) Then

                                                present = data.SFObj(x1).Xp * data.SFObj(x1).Rdn + data.SFObj(x1).Xp * 100
                                                UpgradeGoals2.Add(x1, present, j, 0, 0, 0, 0, True, False)
                                            End If
                                        Next x
                                    End If
                                Next j

                                ' Highest score first, each sf upgrades min(remaining sets, Qty),
                                ' e.g. 5 sets over sf of 3 and 4 upgrade 3 then 2.
                                UpgradeGoals2.ReverseSortHighSpeed(False)
                                For x = 0 To UpgradeGoals2.Counter
                                    stockPile = UpgradeGoals2.Id(x)
                                    j = UpgradeGoals2.Data1(x)

                                    If possibleSets > 0 AndAlso data.SFObj(stockPile).Type = readyList.Id(0) Then

                                        z = Math.Min(possibleSets, data.SFObj(stockPile).Qty)
                                        possibleSets -= z

                                        ai.AddLog("-" & z.ToString & "x in " & data.UnitObj(j).Name)

                                        ' Each upgrade request clears the inputs, then sets SFNR,
                                        ' UNR, CHOICE (target type) and QTY before the upgrade
                                        ' call and IO_AddClear.
                                        DrawMod.TGame.EditObj.UDSClearInput()
                                        DrawMod.TGame.EditObj.UDSAddInput("SFNR", stockPile)
                                        DrawMod.TGame.EditObj.UDSAddInput("UNR", j)
                                        DrawMod.TGame.EditObj.UDSAddInput("CHOICE", readyList.Data1(0))
                                        DrawMod.TGame.EditObj.UDSAddInput("QTY", z)
                                        DrawMod.TGame.EventRelatedObj.Hardcoded_Gui_Upgrade_Commence(0)
                                        DrawMod.TGame.EventRelatedObj.IO_AddClear()
                                        If z > 0 Then
                                            ' oldSF is refreshed after each non-empty upgrade so
                                            ' later rounds test the changed sf.
                                            oldSF = GetUpgradeableSFTypes()
                                        End If
                                    End If
                                Next x

                                ' Consumes the check step's goal from newItems, poolItems and the
                                ' stored pool amounts.
                                newItems.RemoveWeight(prepoolGoals(i))
                                For j = 0 To prepoolGoals(i).Counter

                                    newValue = Val(data.StringListObj(slotPoolItems).GetData4(0, shqHisId, 1, i, 2, 1, 3, prepoolGoals(i).Id(j), 4))
                                    newValue -= prepoolGoals(i).Weight(j)
                                    poolItems(i).RemoveWeight(prepoolGoals(i).Id(j), prepoolGoals(i).Weight(j), 0, 0, 0, 0, 0, True, False, True)
                                    If newValue < 0 Then
                                        newValue = 0
                                    End If
                                    data.StringListObj(slotPoolItems).SetData4(0, shqHisId, 1, i, 2, 1, 3, prepoolGoals(i).Id(j), 4, newValue, True)
                                Next j
                                repeat = True

                                ai.AddLog("-------------------")
                            End If
                        ElseIf i = 9 And poolList.Data1(0) = 2 Then
                            'Replace

                            'Get the itemreq. for the first replaceable sf type
                            readyList = GetReplaceableSFTypes()
                            ' Replace mode: entry 0 of GetReplaceableSFTypes gives source (Id),
                            ' target (Data1) and count (Weight).
                            readyList.ReverseSortHighSpeed(False)
                            replaceGoals = New SimpleList
                            replaceGoals.AddWeight(readyList.Data1(0), readyList.Weight(0), 0, 0, 0, 0, 0, True, False, False)
                            maxUpgradeFactor = replaceGoals.Weight(0)
                            replaceGoals.Weight(0) = 1
                            preferedPoolItems = ai.game.EventRelatedObj.Helper_ItemList_ForSFTypeList(replaceGoals, False, 1, -1)
                            basePoolItems = preferedPoolItems.Clone

                            upgradeMultiFactor = 1
                            possibleSets = 0
                            itemsReady = True

                            'Calculate how many sets of costs are available (all sets must be available)
                            Do While itemsReady

                                'Loop trough all needed items
                                For j = 0 To preferedPoolItems.Counter
                                    newValue = newItems.FindWeight(preferedPoolItems.Id(j), -1, -1, -1, -1, -1)
                                    cost = data.UnitObj(shqUnitNr).items.list.FindWeight(preferedPoolItems.Id(j), -1, -1, -1, -1, -1)

                                    cost = poolItems(i).FindWeight(preferedPoolItems.Id(j), -1, -1, -1, -1, -1)

                                    present = cost

                                    If present < preferedPoolItems.Weight(j) Then
                                        itemsReady = False
                                    End If
                                Next j
                                If itemsReady Then
                                    possibleSets = upgradeMultiFactor
                                    preferedPoolItemsCeiling = preferedPoolItems.Clone
                                End If


                                If upgradeMultiFactor < maxUpgradeFactor And itemsReady Then
                                    upgradeMultiFactor += 1
                                    preferedPoolItems = basePoolItems.Clone
                                    preferedPoolItems.MultiplyWeight(upgradeMultiFactor)
                                Else
                                    itemsReady = False
                                End If
                            Loop

                            If possibleSets > 0 Then

                                ai.AddLog("-------------------")
                                ai.AddLog(poolName(i) & " trying (not actually yet) replacing of " & possibleSets.ToString & "x " & data.SFTypeObj(readyList.Id(0)).Name & " to " & data.SFTypeObj(replaceGoals.Id(0)).Name & ".")
                                zoneID = data.SFTypeObj(replaceGoals.Id(0)).Id
                                present = Val(data.StringListObj(slotRegimeModels).GetData2(2, RegimeId, 5, zoneID, 0))


                                missing2 = DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Present", 165, 0, 0)

                                UpgradeGoals2 = New SimpleList
                                For j = data.UnitCounter To 0 Step -1
                                    ' Candidates are non-predefined units of the current turn's
                                    ' regime with a historical unit whose his var 90 is below 1.
                                    ' They must sit in the SHQ chain and hold sf of the source
                                    ' type above 20 Xp.
                                    If data.UnitObj(j).Regime = data.Turn And data.UnitObj(j).PreDef = -1 And data.UnitObj(j).Historical > -1 AndAlso data.HistoricalUnitObj(data.UnitObj(j).Historical).GiveHisVarValue(90) < 1 Then
                                        For x = data.UnitObj(j).SFCount To 0 Step -1
                                            x1 = data.UnitObj(j).SFList(x)
                                            If possibleSets > 0 AndAlso data.SFObj(x1).Type = readyList.Id(0) AndAlso DrawMod.TGame.HandyFunctionsObj.IsUnitInHQChain(j, shqUnitNr) AndAlso data.SFObj(x1).Xp > 20 Then
                                                ' The sf's type and the target type are each
                                                ' compared by column 9 of the regime model row
                                                ' picked through SFTypeVar 81; only a lower value
                                                ' for the current type qualifies.
                                                missing = Val(data.StringListObj(slotRegimeModels).GetData(0, data.SFTypeObj(data.SFObj(x1).Type).SFTypeVar(81), 9))
                                                missing2 = Val(data.StringListObj(slotRegimeModels).GetData(0, data.SFTypeObj(replaceGoals.Id(0)).SFTypeVar(81), 9))
                                                If missing < missing2 Then

                                                    ' Same Xp*Rdn + Xp*100 score as for upgrades, so
                                                    ' experienced sf are replaced first.
                                                    present = data.SFObj(x1).Xp * data.SFObj(x1).Rdn + data.SFObj(x1).Xp * 100
                                                    UpgradeGoals2.Add(x1, present, j, 0, 0, 0, 0, True, False)
                                                End If
                                            End If
                                        Next x
                                    End If
                                Next j

                                UpgradeGoals2.ReverseSortHighSpeed(False)
                                For x = 0 To UpgradeGoals2.Counter
                                    stockPile = UpgradeGoals2.Id(x)
                                    j = UpgradeGoals2.Data1(x)

                                    ' The second pass repeats the historical, Xp and type tests
                                    ' and also requires an HQ; sets are spent highest score first,
                                    ' min(remaining, Qty) per sf.
                                    If DrawMod.TGame.Data.UnitObj(j).HQ > -1 And DrawMod.TGame.Data.UnitObj(j).Historical > -1 AndAlso data.HistoricalUnitObj(data.UnitObj(j).Historical).GiveHisVarValue(90) < 1 AndAlso possibleSets > 0 AndAlso (data.SFObj(stockPile).Type = readyList.Id(0) And data.SFObj(stockPile).Xp > 20) Then

                                        z = Math.Min(possibleSets, data.SFObj(stockPile).Qty)
                                        possibleSets -= z

                                        ai.AddLog("-replaced " & z.ToString & "x in " & data.UnitObj(j).Name)

                                        DrawMod.TGame.EditObj.UDSClearInput()
                                        DrawMod.TGame.EditObj.UDSAddInput("SFNR", stockPile)
                                        DrawMod.TGame.EditObj.UDSAddInput("UNR", j)
                                        DrawMod.TGame.EditObj.UDSAddInput("CHOICE", readyList.Data1(0))
                                        DrawMod.TGame.EditObj.UDSAddInput("QTY", z)
                                        ' Each replacement sets SFNR, UNR, CHOICE (target type)
                                        ' and QTY, runs the replace call, then IO_AddClear.
                                        DrawMod.TGame.EventRelatedObj.Hardcoded_Gui_Replace_Commence(0)
                                        DrawMod.TGame.EventRelatedObj.IO_AddClear()
                                    End If
                                Next x

                                ' Consumes the check step's goal as in the other modes.
                                newItems.RemoveWeight(prepoolGoals(i))
                                For j = 0 To prepoolGoals(i).Counter

                                    newValue = Val(data.StringListObj(slotPoolItems).GetData4(0, shqHisId, 1, i, 2, 1, 3, prepoolGoals(i).Id(j), 4))
                                    newValue -= prepoolGoals(i).Weight(j)
                                    poolItems(i).RemoveWeight(prepoolGoals(i).Id(j), prepoolGoals(i).Weight(j), 0, 0, 0, 0, 0, True, False, True)
                                    If newValue < 0 Then
                                        newValue = 0
                                    End If
                                    data.StringListObj(slotPoolItems).SetData4(0, shqHisId, 1, i, 2, 1, 3, prepoolGoals(i).Id(j), 4, newValue, True)
                                Next j
                                repeat = True

                                ai.AddLog("-------------------")
                            End If
                        End If
                    End If
                End If
            End If

            ' lastMili counts rounds. With maxRounds 3, rounds 1 and 2 always repeat and round 3
            ' repeats only when something set repeat.
            lastMili += 1
            If lastMili < maxRounds Then
                repeat = True
            End If
        Loop

        'Move free folk into the workforce if the worker reserve blocked vital constructions
        If workerReserveBlocked Then
            ' Each zone in zoneList moves round(freefolk/15) free folk into workers and also adds
            ' min(pop/10, 10) workers not taken from free folk. E.g. pop 200, worker 50, freefolk
            ' 45: 3 move, freefolk becomes 42 and worker 50 + 10 + 3 = 63.
            For j = 0 To zoneList.Counter
                i = zoneList.Id(j)
                cost = Val(data.StringListObj(slotZoneKeys).GetData2(0, i, 1, "pop", 2))
                x = Val(data.StringListObj(slotZoneKeys).GetData2(0, i, 1, "worker", 2))
                y = Val(data.StringListObj(slotZoneKeys).GetData2(0, i, 1, "freefolk", 2))
                z = Math.Round(y / 15)
                y -= z
                ' CInt rounds halves to even, so pop 25 adds 2 and pop 35 adds 4; a pop of 100 or
                ' more adds the cap of 10.
                x += Math.Min(CInt(cost / 10), 10)

                x += z

                data.StringListObj(slotZoneKeys).SetData2(0, i, 1, "worker", 2, x, False)
                data.StringListObj(slotZoneKeys).SetData2(0, i, 1, "freefolk", 2, y, False)
            Next j
        End If

        ' Writes the entries collected since the ClearLog call at the start under logName.
        ai.WriteLog(logName)

    End Sub

End Class
