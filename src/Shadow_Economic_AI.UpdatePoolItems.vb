' Shares the item stock of the strategic HQ unit among numbered pools, and keeps each pool's
' holding in the slotPoolItems string table. The table rows are keyed by kingdom, pool, row type
' and item. First it trims the holdings of pools ranked below the top one and rebuilds poolRequest
' for every pool. It lowers the importance of pools tied to surplus stock and, when the navy is
' enabled, writes demand figures into historical variables. New items then go out in proportion to
' unmet request times importance, construction costs are reserved, and holdings are taken back
' from pools that are unimportant, overstocked or unbalanced. Unassigned stock is handed out in
' five passes, and a final step cuts holdings so their total fits within stock minus the
' construction reserve. poolRequest, poolItems and poolImportance are overwritten and keep their
' new values after the call.
Option Strict Off
Imports System.Math
Partial Public Class Shadow_Economic_AI
    Public Sub UpdatePoolItems(ByVal logAddition As String)
        Dim aiLogString As String = "9040_" & logAddition & "_UpdatePoolItems"

        ' The log is cleared first and written only at the end under aiLogString, so every line
        ' logged by this method lands in that one log.
        ai.ClearLog()
        ai.AddLog(aiLogString)
        ai.AddLog("")
        ai.AddLog("SHQ: " & shqName)
        ai.AddLog("")

        Dim t As Integer
        Dim kingdom As Integer
        Dim zoneId As Integer
        Dim poolId As Integer
        Dim loop0 As Integer
        Dim zoneReceiverItemId As Integer
        Dim itemClass As Integer
        Dim i As Integer
        Dim zoneCandItemId As Integer
        Dim costList As SimpleList
        Dim zonePoolId As Integer

        ' Pool ids weighted by poolImportance and reverse sorted; a pool's position here drives
        ' the flexibility cut below. The order is built before the importance changes made further
        ' down, so those changes do not affect the cut.
        Dim poolOrder As New SimpleList
        For t = 1 To poolCounter
            poolOrder.Add(t, poolImportance(t))
        Next t
        poolOrder.ReverseSortHighSpeed()


        Dim assetType As Integer
        Dim score As Integer


        Dim itemId As Integer
        Dim qty As Integer
        Dim typus As Integer
        Dim weight As Integer


        Dim adjInt As Integer
        Dim totalWeight As Integer

        Dim searchId As Integer
        Dim sfList As SimpleList
        Dim oobSFlist As SimpleList
        Dim req As Integer
        Dim reduction As Integer
        Dim critical As Integer
        Dim loopInt As Integer
        Dim shqVpPool As Integer
        Dim repOob As Integer

        Dim oob As Integer
        Dim avail As Integer

        Dim used As Integer

        ' Columns used for each row: 0 kingdom, 1 pool id, 2 row type, 3 item id, 4 held quantity;
        ' 5 and 7 hold values that are moved into 6 and 8 below.
        For t = 0 To data.StringListObj(slotPoolItems).Length
            kingdom = Val(data.StringListObj(slotPoolItems).Data(t, 0))
            zoneId = Val(data.StringListObj(slotPoolItems).Data(t, 1))
            typus = Val(data.StringListObj(slotPoolItems).Data(t, 2))
            itemId = Val(data.StringListObj(slotPoolItems).Data(t, 3))

            If kingdom = shqHisId Then
                qty = Val(data.StringListObj(slotPoolItems).Data(t, 4))
                avail = Val(data.StringListObj(slotPoolItems).Data(t, 5))
                used = Val(data.StringListObj(slotPoolItems).Data(t, 7))

                ' The comparison chain reads as (Id(0) = zoneId) = False, so the first pool in
                ' poolOrder is exempt. The AndAlso ranks below And, so all three And tests are
                ' checked first. Counter > 0 means at least two pools are ranked.
                If poolOrder.Counter > 0 And typus = 1 And qty > 0 AndAlso poolOrder.Id(0) = zoneId = False Then
                    Dim poolPosition As Integer
                    poolPosition = poolOrder.FindNr(zoneId)
                    If poolPosition > 0 Then
                        ' From position 3 onward the cut rounds up, before that it rounds down.
                        ' Example with qty 40: position 3 gives Ceiling(6) = 6, position 1 gives
                        ' Floor(2) = 2, and position 2 with qty 9 gives Floor(0.9) = 0, so nothing
                        ' is cut.
                        If poolPosition >= 3 Then
                            weight = Ceiling(qty * poolPosition / 20)
                            If shqVpPool > Ceiling(qty / 3) Then
                                shqVpPool = Ceiling(qty / 3)
                            End If
                        Else
                            weight = Floor(qty * poolPosition / 20)
                            If shqVpPool > Ceiling(qty / 3) Then
                                shqVpPool = Ceiling(qty / 3)
                            End If
                        End If

                        If weight > 0 Then ai.AddLog(poolName(zoneId) & " just lost " & weight.ToString & "x " & itemName(itemId) & " due to flexibility re-assigning.")

                        If weight > 0 Then
                            qty -= weight
                        End If
                        ' The cut can exceed the holding once the position passes 20. For example,
                        ' qty 10 at position 25 gives Ceiling(12.5) = 13, which is then clamped to
                        ' 0.
                        If qty < 0 Then
                            qty = 0
                        End If
                        data.StringListObj(slotPoolItems).Data(t, 4) = qty.ToString
                    End If
                End If

                ' This runs for every row of this kingdom, including rows the cut skipped, so no
                ' negative holding stays in the table.
                If qty < 0 Then
                    qty = 0
                    data.StringListObj(slotPoolItems).Data(t, 4) = 0.ToString
                End If

                ' Column 5 is moved into 6 and column 7 into 8, then 5 and 7 are zeroed. Column 7
                ' is filled with the new requests in the loop below, and column 6 is overwritten
                ' with newly received items later on.
                data.StringListObj(slotPoolItems).Data(t, 5) = 0.ToString
                data.StringListObj(slotPoolItems).Data(t, 6) = avail.ToString
                data.StringListObj(slotPoolItems).Data(t, 7) = 0.ToString
                data.StringListObj(slotPoolItems).Data(t, 8) = used.ToString

            End If
        Next t

        ' Each pool's request list is rebuilt from scratch, from the first matching source:
        ' preferred asset type, preferred OOB with TOE, preferred OOB alone, or the special
        ' handling for pools 9 and 8. A pool that matches none of these keeps an empty request.
        For t = 1 To poolCounter

            poolRequest(t) = New SimpleList
            Dim preReq As New SimpleList
            If poolPreferedAssetType(t) > 0 Then
                ' The column 13 value of the preferred asset type scales each class 2 construction
                ' cost item. For example, a cost of 50 with a value of 3 requests 150.
                assetType = Val(data.StringListObj(slotAssetTypes).GetData(0, poolPreferedAssetType(t), 13))

                For i = 0 To data.StringListObj(slotConstructionCost).Length
                    zoneReceiverItemId = Val(data.StringListObj(slotConstructionCost).Data(i, 0))
                    If zoneReceiverItemId = poolPreferedAssetType(t) Then
                        itemClass = Val(data.StringListObj(slotConstructionCost).Data(i, 1))
                        zoneCandItemId = Val(data.StringListObj(slotConstructionCost).Data(i, 2))
                        weight = Val(data.StringListObj(slotConstructionCost).Data(i, 3))

                        If itemClass = 2 And zoneCandItemId > 0 And weight > 0 Then
                            preReq.AddWeight(zoneCandItemId, weight * assetType)
                        End If
                    End If
                Next i

            ElseIf poolPreferedOob(t) > 0 And poolPreferedToe(t) > 0 Then
                Dim reinfOobSfList As SimpleList
                Dim allowVehicle As Boolean = True
                Dim allowTrainedSoldier As Boolean = True
                Dim allowMilitia As Boolean = True
                Dim allowLocalSF As Boolean = True
                Dim equiDenied As Boolean = False
                Dim equiAllowed As Boolean = True

                reinfOobSfList = ai.game.EventRelatedObj.Helper_GetReinfListForOob(poolPreferedOob(t), poolPreferedToe(t))
                ' The quality settings narrow the allowed categories: quality 2 leaves only
                ' vehicles, 3 also allows trained soldiers, 4 allows everything except local SF,
                ' and any other value allows all four.
                If poolPreferedQuality(t) = 2 Then
                    allowTrainedSoldier = False
                    allowMilitia = False
                    allowLocalSF = False
                End If
                If poolPreferedQuality(t) = 3 Then
                    allowMilitia = False
                    allowLocalSF = False
                End If
                If poolPreferedQuality(t) = 4 Then
                    allowLocalSF = False
                End If
                sfList = ai.game.EventRelatedObj.Helper_GetSFtypes_ForReinfList(reinfOobSfList, allowVehicle, allowTrainedSoldier, allowMilitia, allowLocalSF, RegimeId, equiDenied, equiAllowed)

                preReq = ai.game.EventRelatedObj.Helper_ItemList_ForSFTypeList(sfList, False, 1)

                ' Only the OOB plus TOE branch multiplies its item list by 4; the OOB-only branch
                ' below uses the list unscaled.
                preReq.MultiplyWeight(4)

            ElseIf poolPreferedOob(t) > 0 Then

                Dim reinfOobSfList As SimpleList
                Dim allowVehicle As Boolean = True
                Dim allowTrainedSoldier As Boolean = True
                Dim allowMilitia As Boolean = True
                Dim allowLocalSF As Boolean = True
                Dim equiDenied As Boolean = False
                Dim equiAllowed As Boolean = True

                reinfOobSfList = ai.game.EventRelatedObj.Helper_GetReinfListForOob(poolPreferedOob(t))
                If poolPreferedQuality(t) = 2 Then
                    allowTrainedSoldier = False
                    allowMilitia = False
                    allowLocalSF = False
                End If
                If poolPreferedQuality(t) = 3 Then
                    allowMilitia = False
                    allowLocalSF = False
                End If
                If poolPreferedQuality(t) = 4 Then
                    allowLocalSF = False
                End If
                sfList = ai.game.EventRelatedObj.Helper_GetSFtypes_ForReinfList(reinfOobSfList, allowVehicle, allowTrainedSoldier, allowMilitia, allowLocalSF, RegimeId, equiDenied, equiAllowed)

                preReq = ai.game.EventRelatedObj.Helper_ItemList_ForSFTypeList(sfList, False, 1)


            ElseIf t = 9 Then
                Dim singleDivUnitReinfList As New SimpleList
                ' Pool 9 combines the reinforcement needs of every unit with PreDef -1 that
                ' belongs to the regime whose turn it is and sits in the HQ chain of the SHQ unit.
                For searchId = 0 To data.UnitCounter
                    If data.UnitObj(searchId).PreDef = -1 And data.UnitObj(searchId).Regime = data.Turn Then
                        If ai.game.HandyFunctionsObj.IsUnitInHQChain(searchId, shqUnitNr) Then
                            singleDivUnitReinfList.AddWeight(ai.game.EventRelatedObj.Helper_GetReinfListForUnit(searchId))
                        End If
                    End If
                Next searchId

                ' Counter holds the last index, so -1 means an empty list; in that case preReq
                ' stays empty.
                If singleDivUnitReinfList.Counter > -1 Then
                    sfList = ai.game.EventRelatedObj.Helper_GetSFtypes_ForReinfList(singleDivUnitReinfList, True, True, True, True, RegimeId, False, True)
                    preReq = ai.game.EventRelatedObj.Helper_ItemList_ForSFTypeList(sfList, False, 1)
                End If

            ElseIf t = 8 Then
                Dim unitsInInterRing As Integer = 2

                ' The ammo shortfall for two units at ideal level, less current unit ammo, less a
                ' quarter of the SHQ's item 10 stock. Example: ideal 100, current 150, stock 40
                ' gives 200 - 150 - 10 = 40.
                reduction = VAR_UnitsIdealAmmo * unitsInInterRing - VAR_UnitsCurrentAmmo
                reduction -= CInt(ai.game.Data.UnitObj(shqUnitNr).items.list.FindWeight(10) / 4)

                If reduction > 0 Then

                    ' Each division produces a Double that Option Strict Off rounds back into the
                    ' Integer. Traced with a start of 400 and designer value of at least 186: 40,
                    ' halved to 20, halved to 10 if ammoTpt is at least 100, stays 10 if ammoR is
                    ' below 100, halved to 5, and with ecoBonus 25 becomes 500 / 125 = 4.
                    reduction = reduction / 10
                    Dim ammoTpt As Integer = Val(data.StringListObj(slotRegimeRes).GetData2(0, 325, 1, RegimeId, 2))

                    Dim ammoR As Integer = Val(data.StringListObj(slotRegimeRes).GetData2(0, 127, 1, RegimeId, 2))
                    Dim ecoBonus As Integer = Val(data.StringListObj(slotRegimeKeys).GetData2(0, RegimeId, 1, "ecoBonus", 2))

                    If CInt(Val(DrawMod.TGame.Data.Designer)) >= 186 Then
                        reduction = reduction / 2

                        If ammoTpt >= 100 Then
                            reduction = reduction / 2
                        End If

                        If ammoR >= 100 Then
                            reduction = reduction / 2
                        End If

                        reduction = reduction / 2

                        If ecoBonus > 0 Then
                            reduction = (reduction * 100) / (100 + ecoBonus)
                        End If

                    End If
                    ' The same amount is requested for both item 2 and item 8, and only when the
                    ' shortfall was positive.
                    preReq.AddWeight(2, reduction)
                    preReq.AddWeight(8, reduction)
                End If
            End If


            For loopInt = 0 To preReq.Counter
                ' Each requested item is written into column 7 of the pool's row (kingdom, pool,
                ' type 1, item) and also added to poolRequest, which every later step reads.
                data.StringListObj(slotPoolItems).SetData4(0, shqHisId, 1, t, 2, 1, 3, preReq.Id(loopInt), 7, preReq.Weight(loopInt), True)
                poolRequest(t).AddWeight(preReq.Id(loopInt), preReq.Weight(loopInt))
            Next loopInt


        Next t

        Dim tmpList As New SimpleList
        ' After every pool request is subtracted from the SHQ stock, whatever stays positive is
        ' surplus that is not requested by any pool.
        tmpList = data.UnitObj(shqUnitNr).items.list.Clone
        For t = 1 To poolCounter
            If poolRequest(t).Counter > -1 Then tmpList.RemoveWeight(poolRequest(t))
        Next t

        For t = 0 To tmpList.Counter 'items left will be added to strat pool
            itemId = tmpList.Id(t)
            ' Only items 2, 3 and 4 are checked. Each maps to one pool (2 to pool 2, 3 to pool 11,
            ' 4 to pool 14) and to a minimum surplus below which nothing changes.
            If itemId = 2 Or itemId = 3 Or itemId = 4 Then
                oob = tmpList.FindWeight(itemId)
                reduction = 0

                'reduction for unimportant pools
                If itemId = 2 Then
                    reduction = 5000
                    zonePoolId = 2
                End If
                If itemId = 3 Then
                    reduction = 1500
                    zonePoolId = 11
                End If
                If itemId = 4 Then
                    reduction = 400
                    zonePoolId = 14
                End If

                If oob > 0 Then
                    ' Example for item 3 with a surplus of 2000: a need of 200 is below 2000 / 8 =
                    ' 250, so pool 11 drops to 0 importance. A need of 400 is not below 250 but is
                    ' below 500, so the importance is divided by 4 instead.
                    If itemNeed(itemId) < oob / 8 And oob >= reduction Then
                        poolImportance(zonePoolId) = 0
                        ai.AddLog(poolName(zonePoolId) & " set to 0 importance due to excess storage ")
                    ElseIf itemNeed(itemId) < oob / 4 And oob >= reduction Then
                        poolImportance(zonePoolId) = poolImportance(zonePoolId) / 4
                        ai.AddLog(poolName(zonePoolId) & " divided by 4 importance due to excess storage ")
                    End If
                End If

            End If
        Next t


        Dim shqCriticalItem As Integer = -1
        Dim bestPoolPoints As Integer = 1
        Dim poolAdaption As Integer = 0

        ' With the navy disabled, the historical variables are left untouched and poolAdaption
        ' stays 0. With it enabled, the 1025300-based block is zeroed either way, so the
        ' AddHisVarValue calls below start from zero on each call.
        If DrawMod.TGame.EventRelatedObj.Helper_NavyEnabled() And Not strategicAi.iNotUsingNavy Then
            If data.HistoricalUnitObj(shqHisNr).GiveHisVarValue(1025001) >= 1 Then

                poolAdaption = data.HistoricalUnitObj(shqHisNr).GiveHisVarValue(1025001)

                For loopInt = 1 To poolCounter
                    ' Despite its name, shqCriticalItem receives a pool index: the first pool with
                    ' the highest importance above 10. Ties keep the lower index.
                    If poolImportance(loopInt) > bestPoolPoints And poolImportance(loopInt) > 10 Then
                        bestPoolPoints = poolImportance(loopInt)
                        shqCriticalItem = loopInt
                    End If
                Next loopInt


                For t = 1025300 To 1025300 + itemcounter
                    data.HistoricalUnitObj(shqHisNr).SetHisVarValue(t, 0)
                Next t
            Else
                For t = 1025300 To 1025300 + itemcounter
                    data.HistoricalUnitObj(shqHisNr).SetHisVarValue(t, 0)
                Next t
            End If
        End If

        ' Each demand figure goes to 1025300 plus the item id, the same scheme used by the
        ' per-pool addition further down. Every figure is clamped at 0 before it is added.
        If poolAdaption >= 1 And poolAdaption <= 2 Then
            'set simple listTypes: food
            req = itemNeed(7) - itemProduction(7)

            ' Food request: net need, plus missing stock below twice the need, plus four times the
            ' unit food gap. Example: need 100, production 60, stock 150 and a gap of 10 give 40 +
            ' 50 + 40 = 130.
            req += Max(0, itemNeed(7) * 2 - data.UnitObj(shqUnitNr).items.list.FindWeight(7))
            req += Max(0, 4 * (VAR_UnitsIdealFood - VAR_UnitsCurrentFood))

            'prepare food
            req -= itemNeedFromOther(7)
            ' Stock above four times the request built so far is subtracted. With req 10 and stock
            ' 100, 60 is removed, the total goes negative, and it is then clamped to 0.
            req -= Max(0, data.UnitObj(shqUnitNr).items.list.FindWeight(7) - req * 4)

            If poolImportance(1) > 500 Then
                req = req * 2
            End If

            If 0 > req Then
                req = 0 'do not lower if too high
            End If
            data.HistoricalUnitObj(shqHisNr).AddHisVarValue(1025307, req)

            'set simple listTypes: Fuel
            req = itemNeed(1) - itemProduction(1)
            req += Max(0, 2 * (VAR_UnitsIdealFuel - VAR_UnitsCurrentFuel))

            req -= itemNeedFromOther(1)
            ' Fuel doubling happens before the second fuel gap and the stock deduction are
            ' applied, so those two terms are not doubled.
            If poolImportance(4) > 1000 Then
                req = req * 2
            End If
            req += Max(0, VAR_UnitsIdealFuel - VAR_UnitsCurrentFuel)
            req -= Max(0, data.UnitObj(shqUnitNr).items.list.FindWeight(1) - req * 4)
            If 0 > req Then
                req = 0 'do not lower if too high
            End If
            data.HistoricalUnitObj(shqHisNr).AddHisVarValue(1025301, req)


            'set simple listTypes: Energy
            req = itemNeed(15) - itemProduction(15)
            req += Max(0, VAR_UnitsIdealEnergy - VAR_UnitsCurrentEnergy)

            req -= itemNeedFromOther(15)
            ' The energy gap is added a second time here, so it counts twice in the energy
            ' request.
            req += Max(0, VAR_UnitsIdealEnergy - VAR_UnitsCurrentEnergy)
            req -= Max(0, data.UnitObj(shqUnitNr).items.list.FindWeight(15) - req * 4)
            If 0 > req Then
                req = 0 'do not lower if too high
            End If
            data.HistoricalUnitObj(shqHisNr).AddHisVarValue(1025315, req)


            'set simple listTypes: Ammo
            req = itemNeed(10) - itemProduction(10)
            req += Max(0, 2 * (VAR_UnitsIdealAmmo - VAR_UnitsCurrentAmmo))

            req -= itemNeedFromOther(10)
            ' The three thresholds stack, so an importance above 2000 multiplies the ammo request
            ' by 8.
            If poolImportance(8) > 500 Then
                req = req * 2
            End If
            If poolImportance(8) > 1000 Then
                req = req * 2
            End If
            If poolImportance(8) > 2000 Then
                req = req * 2
            End If
            req += Max(0, VAR_UnitsIdealAmmo - VAR_UnitsCurrentAmmo)
            req -= Max(0, data.UnitObj(shqUnitNr).items.list.FindWeight(10) - req * 4)
            If 0 > req Then
                req = 0 'do not lower if too high
            End If
            data.HistoricalUnitObj(shqHisNr).AddHisVarValue(1025310, req)

            'set simple listTypes: Soldier
            req = itemNeed(9) - itemProduction(9)
            req -= itemNeedFromOther(9)
            req += Max(0, VAR_SoldierMissing - itemQty(9))
            req -= Max(0, data.UnitObj(shqUnitNr).items.list.FindWeight(9) - req * 4)
            If 0 > req Then
                req = 0 'do not lower if too high
            End If
            data.HistoricalUnitObj(shqHisNr).AddHisVarValue(1025309, req)
        End If

        Dim usedPoolItems(99) As Integer

        For loopInt = 1 To poolCounter
            poolItems(loopInt) = New SimpleList
            ai.AddLog("")
            ai.AddLog(poolName(loopInt) & " items: ")
            For t = 0 To data.StringListObj(slotPoolItems).Length
                kingdom = Val(data.StringListObj(slotPoolItems).Data(t, 0))
                If kingdom = shqHisId Then
                    zonePoolId = Val(data.StringListObj(slotPoolItems).Data(t, 1))
                    If zonePoolId = loopInt Then
                        zoneCandItemId = Val(data.StringListObj(slotPoolItems).Data(t, 3))
                        req = poolRequest(loopInt).FindWeight(zoneCandItemId)

                        usedPoolItems(zoneCandItemId) += req
                    End If
                End If


            Next t
        Next loopInt

        ' poolItems is rebuilt from the table; only type 1 rows are counted, but every row of the
        ' pool is checked for the on-demand addition below.
        For loopInt = 1 To poolCounter
            poolItems(loopInt) = New SimpleList
            ai.AddLog("")
            ai.AddLog(poolName(loopInt) & " items: ")
            For t = 0 To data.StringListObj(slotPoolItems).Length
                kingdom = Val(data.StringListObj(slotPoolItems).Data(t, 0))
                If kingdom = shqHisId Then
                    zonePoolId = Val(data.StringListObj(slotPoolItems).Data(t, 1))
                    If zonePoolId = loopInt Then
                        typus = Val(data.StringListObj(slotPoolItems).Data(t, 2))
                        itemId = Val(data.StringListObj(slotPoolItems).Data(t, 3))
                        qty = Val(data.StringListObj(slotPoolItems).Data(t, 4))
                        req = poolRequest(loopInt).FindWeight(itemId)

                        avail = data.UnitObj(shqUnitNr).items.list.FindWeight(itemId)
                        If typus = 1 Then
                            ai.AddLog("   -" & itemName(itemId) & ": " & qty.ToString & " (poolRequest: " & req.ToString & ") .... SHQ Actual Reserv = " & avail.ToString)
                            poolItems(loopInt).AddWeight(itemId, qty)
                        End If

                        ' Precedence groups this as ((critical pool set and equal to this pool) Or
                        ' pool 9) And item > 0 And qty > 0. Without pool adaption, shqCriticalItem
                        ' stays -1 and only pool 9 qualifies.
                        If (shqCriticalItem > -1 And shqCriticalItem = loopInt Or loopInt = 9) And itemId > 0 And qty > 0 Then
                            'on demand
                            reduction = req - qty
                            reduction = reduction * 1.1
                            If loopInt = 9 And Not shqCriticalItem = loopInt Then
                                reduction = reduction / 3
                            End If

                            'adjusting pools priorities to pool Adaption policy
                            If reduction > 0 And poolImportance(loopInt) >= 10 Then
                                If poolImportance(loopInt) < 25 Then
                                    reduction = reduction * 0
                                ElseIf poolImportance(loopInt) < 75 Then
                                    reduction = reduction * 0.2
                                ElseIf poolImportance(loopInt) < 150 Then
                                    reduction = reduction * 0.4
                                ElseIf poolImportance(loopInt) < 300 Then
                                    reduction = reduction * 0.6
                                End If

                                If reduction > 0 And DrawMod.TGame.EventRelatedObj.Helper_NavyEnabled() And Not strategicAi.iNotUsingNavy Then
                                    data.HistoricalUnitObj(shqHisNr).AddHisVarValue(1025300 + itemId, reduction)
                                End If
                            End If
                        End If

                    End If
                End If
            Next t
        Next loopInt

        ai.AddLog("")

        ' For each item, a pool's score is its unmet request (floored at 0) times its importance.
        ' A pool listing the item more than once accumulates its scores.
        For itemId = 1 To itemcounter
            oobSFlist = New SimpleList

            For poolId = 1 To poolCounter
                For i = 0 To poolRequest(poolId).Counter
                    If poolRequest(poolId).Id(i) = itemId And poolRequest(poolId).Weight(i) > 0 Then
                        req = poolRequest(poolId).Weight(i) - poolItems(poolId).FindWeight(itemId)

                        If req <= 0 Then req = 0
                        req *= poolImportance(poolId)
                        oobSFlist.AddWeight(poolId, req)
                    End If
                Next i
            Next poolId

            'transfer power from other pools to HW pool
            If itemId = 14 Then
                qty = oobSFlist.FindWeight(7)
                avail = oobSFlist.FindWeight(9)

                ' The AndAlso keeps the division by poolImportance(9) from running when that
                ' importance is 0. reduction works out to about poolImportance(7), and each
                ' halving test halves both amounts.
                If poolImportance(9) <> 0 AndAlso poolImportance(7) > poolImportance(9) / 3 And poolImportance(7) > 500 Then
                    used = avail * (poolImportance(7) / poolImportance(9))
                    reduction = poolImportance(9) * (poolImportance(7) / poolImportance(9))
                    If poolRequest(7).FindWeight(14) > poolItems(9).FindWeight(14) Then
                        used = used / 2
                        reduction = reduction / 2
                    End If
                    If poolItems(7).FindWeight(14) > poolItems(9).FindWeight(14) Then
                        used = used / 2
                        reduction = reduction / 2
                    End If
                    ' Example: importance 9 = 400, importance 7 = 600, pool 9 score 1000, with
                    ' both halvings applied: 375 of score moves from pool 9 to pool 7, and
                    ' importance moves by 150, leaving 250 and 750. The change persists for all
                    ' later steps.
                    oobSFlist.AddWeight(9, 0 - used)
                    oobSFlist.AddWeight(7, used)
                    poolImportance(9) -= reduction
                    poolImportance(7) += reduction
                End If
            End If

            If oobSFlist.Counter > -1 Then

                req = 0
                For t = 0 To oobSFlist.Counter
                    req += oobSFlist.Weight(t)
                Next t

                qty = newItems.FindWeight(itemId)
                If qty > 0 Then
                    For poolId = 1 To poolCounter
                        avail = oobSFlist.FindWeight(poolId)
                        If avail > 0 Then
                            ' New items are split by score share and rounded down. For example,
                            ' 100 new items with scores 300 and 100 give 75 and 25, and rounding
                            ' leftovers are not assigned.
                            reduction = Floor(qty * (avail / req))
                            ai.AddLog(poolName(poolId) & " received new items " & reduction.ToString & " " & itemName(itemId) & ".")

                            weight = Val(data.StringListObj(slotPoolItems).GetData4(0, shqHisId, 1, poolId, 2, 1, 3, itemId, 4))
                            weight += reduction
                            adjInt = data.UnitObj(shqUnitNr).items.list.FindWeight(itemId)
                            ' No pool can hold more of an item than the SHQ actually has. Column 6
                            ' records what was received this time.
                            If weight > adjInt Then
                                weight = adjInt
                                ai.AddLog(poolName(poolId) & " due to real SHQ item count... has been diminished to " & weight.ToString & " " & itemName(itemId) & ".")
                            End If

                            data.StringListObj(slotPoolItems).SetData4(0, shqHisId, 1, poolId, 2, 1, 3, itemId, 4, weight, True)
                            data.StringListObj(slotPoolItems).SetData4(0, shqHisId, 1, poolId, 2, 1, 3, itemId, 6, reduction, True)

                        End If
                    Next poolId
                End If
            End If
        Next itemId

        Dim constructionList As New SimpleList

        ' Only asset rows whose kingdom is in zoneList count. Column 1 is used as the asset type
        ' key for the cost lookup.
        For t = 0 To data.StringListObj(slotAssets).Length
            kingdom = Val(data.StringListObj(slotAssets).Data(t, 0))
            zonePoolId = Val(data.StringListObj(slotAssets).Data(t, 1))

            If zoneList.FindNr(kingdom) > -1 Then
                score = Val(data.StringListObj(slotAssets).Data(t, 7))
                critical = Val(data.StringListObj(slotAssets).Data(t, 12))
                If score > 0 Then
                    assetType = Val(data.StringListObj(slotAssetTypes).GetData(0, zonePoolId, 13))
                    ' Example: cost 40, score 1, column 12 value 20 give req 80, so cost 32.
                    ' pathTech_Economy 110 gives Ceiling(35.2) = 36. A VAR_FORCERATIO of 0.5 then
                    ' gives 18.
                    req = score * 100 - critical
                    costList = GetItemsForAssetConstruction(zonePoolId)

                    For i = 0 To costList.Counter
                        costList.Weight(i) = Ceiling(costList.Weight(i) * req / 100)
                        costList.Weight(i) = Ceiling(costList.Weight(i) * strategicAi.pathTech_Economy / 100)

                        If VAR_FORCERATIO < 1 Then costList.Weight(i) = Ceiling(costList.Weight(i) * VAR_FORCERATIO)
                    Next i

                    constructionList.AddWeight(costList)

                End If
            End If
        Next t

        For itemId = 1 To itemcounter
            For loopInt = 1 To poolCounter
                ' Pools below importance 20 return part of every holding. Example: a holding of 60
                ' at importance 5 gives 45, divided by 3 is 15. The Max with 1 means a positive
                ' holding always returns at least one item.
                If poolImportance(loopInt) < 20 Then
                    avail = Val(data.StringListObj(slotPoolItems).GetData4(0, shqHisId, 1, loopInt, 2, 1, 3, itemId, 4))
                    oob = avail
                    If oob > 0 Then
                        oob = oob * ((20 - poolImportance(loopInt)) / 20)
                        oob = Max(1, CInt(oob / 3))

                        If oob > 0 Then
                            ai.AddLog(poolName(loopInt) & " gave back " & oob.ToString & " " & itemName(itemId) & " due to LOW IMPORTANCE.")
                            avail -= oob
                            If avail < 0 Then avail = 0
                            data.StringListObj(slotPoolItems).SetData4(0, shqHisId, 1, loopInt, 2, 1, 3, itemId, 4, avail, True)
                        End If
                    End If
                End If
            Next loopInt
        Next itemId


        For itemId = 1 To itemcounter
            For loopInt = 1 To poolCounter
                avail = Val(data.StringListObj(slotPoolItems).GetData4(0, shqHisId, 1, loopInt, 2, 1, 3, itemId, 4))
                ' A third of any excess over the request is returned. A pool with no request for
                ' the item has a request of 0, so a third of its whole holding goes back. Example:
                ' holding 100, request 40 returns 20.
                If avail > 0 AndAlso avail > poolRequest(loopInt).FindWeight(itemId) Then
                    oob = avail - poolRequest(loopInt).FindWeight(itemId)
                    oob = oob / 3
                    ai.AddLog(poolName(loopInt) & " gave back " & oob.ToString & " " & itemName(itemId) & " due to OVERSTOCKED for objective.")
                    avail -= oob
                    If avail < 0 Then avail = 0
                    data.StringListObj(slotPoolItems).SetData4(0, shqHisId, 1, loopInt, 2, 1, 3, itemId, 4, avail, True)
                End If
            Next loopInt
        Next itemId


        Dim itemFundamental As Single
        Dim itemPoints As Integer

        For loopInt = 1 To poolCounter
            For itemId = 1 To itemcounter

                oob = Val(data.StringListObj(slotPoolItems).GetData4(0, shqHisId, 1, loopInt, 2, 1, 3, itemId, 4))
                avail = poolRequest(loopInt).FindWeight(itemId)
                ' Adding one to both sides avoids division by zero. The ratio is scaled by 2 for
                ' item 9 and by 4 for other items, and floored at 0.1. A result below 1 marks the
                ' item as short for this pool.
                itemFundamental = (oob + 1) / (avail + 1)

                If itemId = 9 Then
                    itemFundamental = itemFundamental * 2
                Else
                    itemFundamental = itemFundamental * 4
                End If
                If itemFundamental < 0.1 Then itemFundamental = 0.1


                If itemFundamental < 1 Then


                    For itemClass = 1 To itemcounter
                        If itemClass <> itemId Then
                            qty = Val(data.StringListObj(slotPoolItems).GetData4(0, shqHisId, 1, loopInt, 2, 1, 3, itemClass, 4))
                            adjInt = poolRequest(loopInt).FindWeight(itemClass)

                            If qty > 0 Then
                                Dim fundamental As Single
                                fundamental = (qty + 1) / (adjInt + 1)
                                weight = 0
                                ' The unscaled ratio of the other item is compared with the scaled
                                ' short ratio. Example: item A with request 99 and holding 9 gives
                                ' 0.4. Item B with holding 50 and request 10 (ratio about 4.6)
                                ' then loses 50 * 0.6 / 2 = 15. Holdings are reread for each item,
                                ' so cuts from one short item carry over to the next.
                                If fundamental > itemFundamental Then
                                    weight = qty * Max(0, 1 - itemFundamental)
                                End If

                                If weight > 0 Then
                                    weight = weight / 2
                                    ai.AddLog(poolName(loopInt) & " gave back " & weight.ToString & " " & itemName(itemClass) & " due to LOW " & itemName(itemId).ToUpper & " Avail.")
                                    qty -= weight
                                    If qty < 0 Then qty = 0
                                    data.StringListObj(slotPoolItems).SetData4(0, shqHisId, 1, loopInt, 2, 1, 3, itemClass, 4, qty, True)
                                End If

                            End If
                        End If
                    Next itemClass


                End If
            Next itemId
        Next loopInt

        For t = 0 To constructionList.Counter
            If t = 0 Then
                ai.AddLog("")
                ai.AddLog("Construction Reserve:")
            End If
            ai.AddLog(itemName(constructionList.Id(t)) & ": " & constructionList.Weight(t).ToString)
        Next t
        ai.AddLog("")

        Dim poolItemAfterAdjustments As New SimpleList

        For loopInt = 1 To poolCounter
            poolItems(loopInt) = New SimpleList
            ai.AddLog("")
            ai.AddLog(poolName(loopInt) & " items AFTER Adjustments: ")
            For t = 0 To data.StringListObj(slotPoolItems).Length
                kingdom = Val(data.StringListObj(slotPoolItems).Data(t, 0))
                If kingdom = shqHisId Then
                    zonePoolId = Val(data.StringListObj(slotPoolItems).Data(t, 1))
                    If zonePoolId = loopInt Then
                        typus = Val(data.StringListObj(slotPoolItems).Data(t, 2))
                        itemId = Val(data.StringListObj(slotPoolItems).Data(t, 3))
                        qty = Val(data.StringListObj(slotPoolItems).Data(t, 4))
                        req = poolRequest(loopInt).FindWeight(itemId)
                        avail = data.UnitObj(shqUnitNr).items.list.FindWeight(itemId)

                        If typus = 1 Then
                            ai.AddLog("   -" & itemName(itemId) & ": " & qty.ToString & " (poolRequest: " & req.ToString & ") .... SHQ Actual Reserv = " & avail.ToString)
                            poolItems(loopInt).AddWeight(itemId, qty)
                            ' The holdings of all pools are summed per item, for type 1 rows only,
                            ' so that the unassigned reserve below can be computed.
                            poolItemAfterAdjustments.AddWeight(itemId, qty)
                        End If
                    End If
                End If
            Next t
        Next loopInt

        ai.AddLog("")

        'The following section can assign items to pool which was first given back due to "every item needed".
        'This section is not obsolete and should be unable to assign items to pools which should have been given back

        Dim excessItems As Integer = 0
        Dim tmpList2 As SimpleList = data.UnitObj(shqUnitNr).items.list.Clone
        ' Unassigned reserve is SHQ stock minus the construction reserve minus every pool holding,
        ' with non-positive entries removed.
        tmpList2.RemoveWeight(constructionList)
        tmpList2.RemoveWeight(poolItemAfterAdjustments)
        tmpList2.removeWeight0orLower()
        Dim maxPoolPoints As Integer = 0
        For loopInt = 1 To poolCounter
            If poolImportance(loopInt) > 0 Then
                If poolImportance(loopInt) > maxPoolPoints Then
                    maxPoolPoints = poolImportance(loopInt)
                End If
                excessItems += poolImportance(loopInt)
            End If
        Next loopInt

        Dim poolCount As Integer

        ' Five passes over every item. tmpList2 shrinks whenever items are handed out, so later
        ' passes have less to give.
        For loop0 = 1 To 5
            For itemId = 1 To itemcounter

                adjInt = tmpList2.FindWeight(itemId)
                avail = 0

                excessItems = 0

                poolCount = 0
                weight = 0

                For poolId = 1 To poolCounter
                    avail += Val(data.StringListObj(slotPoolItems).GetData4(0, shqHisId, 1, poolId, 2, 1, 3, itemId, 4))
                    If poolRequest(poolId).FindWeight(itemId) > 0 Then
                        oob = Val(data.StringListObj(slotPoolItems).GetData4(0, shqHisId, 1, poolId, 2, 1, 3, itemId, 4))
                        ' excessItems only decides whether any requesting pool exists with a
                        ' positive score; its value is reset for each item.
                        itemPoints = poolImportance(poolId) * (oob + 1) / poolRequest(poolId).FindWeight(itemId)
                        excessItems += itemPoints

                        If poolImportance(poolId) > 0 Then
                            weight += poolImportance(poolId)
                            poolCount += 1
                        End If
                    End If
                Next poolId

                avail = 0
                If poolCount > 0 Then
                    avail = weight / poolCount
                End If

                If excessItems > 0 Then

                    repOob = adjInt
                    oobSFlist = New SimpleList
                    totalWeight = 0
                    For poolId = 1 To poolCounter
                        If poolRequest(poolId).FindWeight(itemId) > 0 Then
                            oobSFlist.Add(poolId, poolImportance(poolId))
                            totalWeight += poolImportance(poolId)
                        End If
                    Next
                    ' Candidate pools are visited in reverse-sorted importance order, and
                    ' totalWeight sums the importance of every pool that has a request, including
                    ' pools under 10 that are skipped below.
                    oobSFlist.ReverseSort()
                    For i = 0 To oobSFlist.Counter
                        loopInt = oobSFlist.Id(i)
                        If poolRequest(loopInt).FindWeight(itemId) > 0 And poolImportance(loopInt) >= 10 Then

                            oob = Val(data.StringListObj(slotPoolItems).GetData4(0, shqHisId, 1, loopInt, 2, 1, 3, itemId, 4))
                            ' The fill-based score is capped at the pool's importance and then
                            ' averaged with it, so it lies between half and full importance. It
                            ' drops to 0 once the request is met.
                            itemPoints = poolImportance(loopInt) * (oob + 1) / poolRequest(loopInt).FindWeight(itemId)
                            If itemPoints > poolImportance(loopInt) Then itemPoints = poolImportance(loopInt)

                            itemPoints = (itemPoints + poolImportance(loopInt)) / 2

                            If poolRequest(loopInt).FindWeight(itemId) <= oob Then
                                itemPoints = 0
                                ai.AddLog(poolName(loopInt) & " has enough " & itemName(itemId) & "...")
                            End If
                            ' Example: reserve 100, totalWeight 500, importance 200, holding 19,
                            ' request 40. The score is 100, averaged to 150, so the share is 30.
                            ' 19 + 30 exceeds 40, so the share is capped to 21 for any pool other
                            ' than 7 or 9.
                            reduction = (repOob * itemPoints) / totalWeight

                            ' The minimum of 1 applies even when the score is 0, but for pools
                            ' other than 7 and 9 the cap below then brings it back to zero or
                            ' less, so nothing is given.
                            If reduction = 0 And repOob > 0 Then reduction = 1

                            If oob + reduction > poolRequest(loopInt).FindWeight(itemId) And loopInt <> 7 And loopInt <> 9 Then
                                reduction = poolRequest(loopInt).FindWeight(itemId) - oob
                            ElseIf loopInt = 7 And itemId <> 9 Then
                                If oob + reduction > poolRequest(loopInt).FindWeight(itemId) * 2 + adjInt / 5 Then
                                    reduction = CInt(poolRequest(loopInt).FindWeight(itemId) * 2 + adjInt / 5) - oob
                                End If

                            ElseIf loopInt = 9 And itemId <> 9 Then
                                If oob + reduction > poolRequest(loopInt).FindWeight(itemId) * 2 + adjInt / 10 Then
                                    reduction = CInt(poolRequest(loopInt).FindWeight(itemId) * 2 + adjInt / 10) - oob
                                End If
                            End If

                            If reduction > repOob Then reduction = repOob
                            If reduction > 0 Then
                                ai.AddLog(poolName(loopInt) & " received from unassigned reserves " & reduction.ToString & " " & itemName(itemId) & ".")
                                oob += reduction
                                repOob -= reduction
                                tmpList2.RemoveWeight(itemId, reduction, 0, 0, 0, 0, 0, True, False, True)
                                If repOob < 0 Then repOob = 0
                                data.StringListObj(slotPoolItems).SetData4(0, shqHisId, 1, loopInt, 2, 1, 3, itemId, 4, oob, True)

                            End If

                        End If

                    Next i

                End If
            Next itemId
        Next loop0


        Dim totalAvail As Integer = 0
        ' The construction reserve is subtracted here, but pool holdings are not, because this
        ' step checks whether the total of all pool holdings exceeds what is available.
        tmpList2 = data.UnitObj(shqUnitNr).items.list.Clone
        tmpList2.RemoveWeight(constructionList)
        tmpList2.removeWeight0orLower()

        For itemId = 1 To itemcounter

            adjInt = tmpList2.FindWeight(itemId)
            avail = 0
            For poolId = 1 To poolCounter
                avail += Val(data.StringListObj(slotPoolItems).GetData4(0, shqHisId, 1, poolId, 2, 1, 3, itemId, 4))
            Next poolId

            If avail > adjInt Then
                repOob = avail - adjInt
                ReDim usedPoolItems(poolCounter)
                totalAvail = 0
                For i = 1 To poolCounter
                    oob = Val(data.StringListObj(slotPoolItems).GetData4(0, shqHisId, 1, i, 2, 1, 3, itemId, 4))
                    If oob > 0 Then
                        ' Lower importance gives a larger share of the cut. Example: max 1000,
                        ' excess 30. An importance 1000 pool holding 50 scores 100 * 50 / 30,
                        ' about 167. An importance 200 pool holding 40 scores 900 * 40 / 30 =
                        ' 1200.
                        usedPoolItems(i) = ((maxPoolPoints - poolImportance(i) + (maxPoolPoints / 10)) * oob) / repOob
                        If usedPoolItems(i) > 0 Then
                            totalAvail += usedPoolItems(i)
                        End If
                    End If
                Next i

                For loopInt = 1 To poolCounter
                    ' Precedence reads (Not top-importance pool) Or (poolAdaption 1 or 2), so the
                    ' top pool is exempt unless adaption is active. Pools without a request for
                    ' the item are never cut here.
                    If poolRequest(loopInt).FindWeight(itemId) > 0 AndAlso (Not maxPoolPoints = poolImportance(loopInt) Or poolAdaption >= 1 And poolAdaption <= 2) Then

                        ' repOob falls after each cut, so later pools' cuts are computed from the
                        ' smaller remainder. Each cut is capped by both the remaining excess and
                        ' the pool's holding.
                        oob = Ceiling((repOob * usedPoolItems(loopInt)) / totalAvail)
                        avail = Val(data.StringListObj(slotPoolItems).GetData4(0, shqHisId, 1, loopInt, 2, 1, 3, itemId, 4))
                        If oob > 0 Then
                            If oob > repOob Then oob = repOob
                            If oob > avail Then oob = avail
                            If oob > 0 Then
                                ai.AddLog(poolName(loopInt) & " lost " & oob.ToString & " " & itemName(itemId) & " due to ADMINSTRATIVE RECALCULATION.")
                                avail = avail - oob
                                repOob = repOob - oob
                                If avail < 0 Then avail = 0
                                data.StringListObj(slotPoolItems).SetData4(0, shqHisId, 1, loopInt, 2, 1, 3, itemId, 4, avail, True)
                            End If
                        End If

                    End If
                Next loopInt
            End If
        Next itemId

        ' The final holdings are logged and poolItems is rebuilt to match the table as it stands
        ' after all adjustments.
        For loopInt = 1 To poolCounter
            poolItems(loopInt) = New SimpleList
            ai.AddLog("")
            ai.AddLog(poolName(loopInt) & " items: ")
            For t = 0 To data.StringListObj(slotPoolItems).Length
                kingdom = Val(data.StringListObj(slotPoolItems).Data(t, 0))
                If kingdom = shqHisId Then
                    zonePoolId = Val(data.StringListObj(slotPoolItems).Data(t, 1))
                    If zonePoolId = loopInt Then
                        typus = Val(data.StringListObj(slotPoolItems).Data(t, 2))
                        itemId = Val(data.StringListObj(slotPoolItems).Data(t, 3))
                        qty = Val(data.StringListObj(slotPoolItems).Data(t, 4))
                        req = poolRequest(loopInt).FindWeight(itemId)
                        adjInt = data.UnitObj(shqUnitNr).items.list.FindWeight(itemId)

                        If typus = 1 Then
                            ai.AddLog("   -" & itemName(itemId) & ": " & qty.ToString & " (poolRequest: " & req.ToString & ") .... SHQ Actual Reserv = " & adjInt.ToString)
                            poolItems(loopInt).AddWeight(itemId, qty)
                        End If
                    End If
                End If
            Next t
        Next loopInt

        ai.WriteLog(aiLogString)
    End Sub
End Class
