' Runs one trade pass for the regime's shadow HQ unit against the trader linked to the first zone
' in zoneList. It first buys food, water and oil to cover a computed shortfall, then buys items
' that pools request, with a workshop fallback that turns bought item 3 and held item 8 into
' machines, and finally sells surplus stock for credits. The credit balance is read once into a
' local, changed by each trade and written back to the regime key list after each one, while the
' trader's stock and credits change in the trader lists. A local flag array marks items bought or
' attempted so the selling loop leaves them alone. When the navy helper event is on, up to 1000
' credits are held back during pool buying, and a contract shortfall on se1ai can block every
' purchase and add extra sales.
Partial Public Class Shadow_Economic_AI

    Public Sub ExecuteTrade(ByVal logAddition As String)
        Dim i As Integer
        Dim k As Integer
        Dim j As Integer
        Dim iCap As Integer
        Dim iHqId As Integer
        Dim b As Boolean
        Dim ItemId As Integer
        Dim LimitWeight As Integer
        Dim LimitWeight2 As Integer
        Dim iAvailableCredits As Integer
        Dim sTempLogString As String
        Dim CurrentItemWeight As Integer
        Dim sTempLog As String
        Dim bHasLogOfTrade As Boolean
        Dim lReqWeight As Integer
        Dim iOwnPopHunger As Integer
        Dim iSupWeight As Integer
        Dim iLoopCounter As Integer
        Dim lCost As Integer
        Dim iItemPrice As Integer
        Dim iTraderCredits As Integer
        Dim iProdWeight As Integer
        Dim iFinalCost As Integer
        Dim iCostDifference As Integer
        Dim lCostDifference As Integer
        Dim lIsWeight As Integer
        Dim lContractCreditsAvailable As Integer
        Dim lContractCreditsMissing As Integer
        Dim bIsMetMin As Boolean
        Dim lContractCreditsSpare As Integer
        Dim iWsEconomyResources As Integer
        Dim iWsMachineResources As Integer
        Dim iWsCost As Integer
        Dim lTempSearch2 As Integer
        Dim lTempSearch3 As Integer
        Dim lTempSearch As Integer
        Dim lTempSearch1Weight As Integer
        Dim lTempSearch2Weight As Integer
        Dim lTempSearch3Weight As Integer
        Dim lTempCurrentSearch As Integer
        Dim lTempCurrentSearchWeight As Integer
        Dim lShipyardCurrentMachinesWeight As Integer
        Dim lShipyardCurrentMachinesMissing As Integer
        Dim lShipyardCurrentMachinesTotal As Integer
        Dim lShipyardLimitValue As Integer
        Dim lShipyardPriority As Integer
        Dim lShipyardId As Integer
        Dim lShipyardMetalPriority As Integer
        Dim iContractBoost As Integer
        Dim FinalShipyardWorkshop As Integer
        Dim bWorkShopping As Boolean
        Dim lShipyardWorkshop As Integer
        Dim lShipyardWorkshopCont As Integer
        Dim iHasTradedInCurrentSub As Integer
        Dim iTraderNr As Integer
        Dim lSellWeight As Integer
        Dim lAssetType As Integer


        ' The tag is logged first and also names the log passed to WriteLog at the end, so both
        ' ends of one pass share it.
        sTempLog = "9045_" & logAddition & "_ExecuteTrade"

        ' Indexed by item id from 0 to 99. An entry is set when the item was bought or tried in
        ' this pass, or when the trade log shows it was bought from this trader this turn. The
        ' selling loop zeroes the sale amount of every flagged item, so nothing bought here is
        ' sold back in the same pass.
        Dim lHasTradedItem(99) As Boolean

        ' The log is cleared before anything is added, so the written log holds only this pass.
        AI.ClearLog()
        AI.AddLog(sTempLog)
        AI.AddLog("")

        AI.AddLog("SHQ: " & shqName)

        bHasLogOfTrade = True

        'get available credit
        iAvailableCredits = Val(data.StringListObj(slotRegimeKeys).GetData2(0, RegimeId, 1, "credits", 2))

        ' Mirrors the navy helper flag. It gates the contract reserve, the reserve boost during
        ' the first pool pass and the contract-driven extra selling further down.
        Dim AvailableForContracts As Boolean = False
        If DrawMod.TGame.EventRelatedObj.Helper_NavyEnabled = True Then
            AvailableForContracts = True
        End If
        'available for contracts?
        bIsMetMin = False
        If AvailableForContracts = True Then
            'is there a se1contract
            If Not IsNothing(ai.se1ai) Then
                ' Random.Next(0, 500) returns 0 to 499. A missing amount of 500 or more therefore
                ' always sets bIsMetMin, and an amount of 0 never does. For example, a missing
                ' amount of 250 sets it in about half of the passes. When it is set, every
                ' purchase below is skipped but selling still runs.
                If ai.se1ai.iContractCreditsMissing > (DrawMod.RandyNumber.Next(0, 500)) Then
                    bIsMetMin = True
                End If
            End If
        End If

        ' Logs the balance read from the regime's "credits" key before any trade. The closing log
        ' line shows it after all trades.
        AI.AddLog("Credit available = " & iAvailableCredits.ToString)
        'Food:
        iCap = 0

        Dim lZone As Integer

        ' The food cap starts as a sum over zones whose column 8 equals RegimeId and that are also
        ' in zoneList. Each zone adds its "worker" value, plus pop minus privateFood when
        ' popHunger is above zero. For example, worker 20, pop 300 and privateFood 250 add 70.
        For k = 0 To data.StringListObj(slotZones).Length

            iHqId = Val(data.StringListObj(slotZones).Data(k, 8))
            If iHqId = RegimeId Then
                lZone = Val(data.StringListObj(slotZones).Data(k, 0))

                'should we care?
                If zoneList.FindNr(lZone, -1, -1, -1, -1, -1) > -1 Then

                    'add workers on the way
                    lReqWeight = Val(data.StringListObj(slotZoneKeys).GetData2(0, lZone, 1, "worker", 2))
                    'add missing food
                    If CInt(Val(data.StringListObj(slotZoneKeys).GetData2(0, lZone, 1, "popHunger", 2))) > 0 Then
                        ' Math.Max stops a zone with more private food than population from
                        ' lowering the total.
                        lReqWeight += Math.Max(0, CInt(Val(data.StringListObj(slotZoneKeys).GetData2(0, lZone, 1, "pop", 2))) - CInt(Val(data.StringListObj(slotZoneKeys).GetData2(0, lZone, 1, "privateFood", 2))))
                    End If
                    iCap += lReqWeight

                End If

            End If
        Next

        Dim lUnitId As Integer
        ' Of the units that pass the Regime and PreDef test, only the SHQ unit adds to the cap. It
        ' adds its absolute power points, plus its weights of items 9 and 12 when its historical
        ' unit has type 8.
        For lUnitId = 0 To data.UnitCounter

            If data.UnitObj(lUnitId).Regime = data.Turn And
     data.UnitObj(lUnitId).PreDef = -1 Then


                If lUnitId = shqUnitNr Then
                    lReqWeight = DrawMod.TGame.HandyFunctionsObj.GetPowerPtsAbsolute(lUnitId, False, True)
                    If data.UnitObj(lUnitId).Historical > -1 Then
                        If data.HistoricalUnitObj(data.UnitObj(lUnitId).Historical).Type = 8 Then
                            lReqWeight += data.UnitObj(lUnitId).items.list.FindWeight(9, -1, -1, -1, -1, -1)
                            lReqWeight += data.UnitObj(lUnitId).items.list.FindWeight(12, -1, -1, -1, -1, -1)
                        End If
                    End If
                    iCap += lReqWeight

                End If

            End If
        Next

        ' The cap is raised to at least the food need. For example, zones at 70 plus the unit at
        ' 40 give 110, and a need of 150 lifts the cap to 150.
        If iCap < itemNeed(CInt(Item.Food)) Then iCap = itemNeed(CInt(Item.Food))


        'in case traders have no food/water/resources. do not take
        Dim lTraderSharePercentMulti As Single
        lTraderSharePercentMulti = 1

        ' The trader id comes from the trader-zone list keyed by the first zone in zoneList. It is
        ' reused for the water and oil multipliers. A value of 0 or a non-numeric value leaves the
        ' multiplier at 1.
        iTraderNr = Val(data.StringListObj(slotTraderZones).GetData(0, zoneList.Id(0), 1))

        If iTraderNr > 0 Then

            'get cost share
            iSupWeight = Val(data.StringListObj(slotTraderItems).GetData2(0, iTraderNr, 1, CInt(Item.Food), 4))

            ' Column 4 of the trader item list is the price per 100 units, as the cost formula
            ' below uses it. Cheaper food raises the cap and dearer food lowers it: under 25 gives
            ' x2, 25 to 49 gives x1.5, 50 to 100 gives x1, 101 to 250 gives x0.75, 251 to 500
            ' gives x0.5 and over 500 gives x0.2. The over-500 test comes before the over-250
            ' test, so the bands do not overlap.
            If iSupWeight < 25 Then
                lTraderSharePercentMulti = 2

            ElseIf iSupWeight < 50 Then
                lTraderSharePercentMulti = 1.5

            ElseIf iSupWeight > 500 Then
                lTraderSharePercentMulti = 0.2

            ElseIf iSupWeight > 250 Then
                lTraderSharePercentMulti = 0.5

            ElseIf iSupWeight > 100 Then
                lTraderSharePercentMulti = 0.75

            End If

        End If

        ' The Single product is stored back into an Integer with rounding. For example, a cap of
        ' 150 at multiplier 0.5 becomes 75.
        iCap = iCap * lTraderSharePercentMulti


        'current:
        'shq:
        lIsWeight = 7
        ' lIsWeight is reused here as an item id. Stock of item 7 already in the SHQ is subtracted
        ' in full, so a cap of 75 with 30 in stock leaves 45 to buy.
        lShipyardCurrentMachinesWeight = data.UnitObj(shqUnitNr).items.list.FindWeight(lIsWeight, -1, -1, -1, -1, -1)

        iCap = iCap - lShipyardCurrentMachinesWeight


        ItemId = CInt(Item.Food)
        iHasTradedInCurrentSub = 0

        ' iCostDifference is reused as the trader id and lIsWeight as the row index. The scan
        ' matches rows for this trader, round and turn that have type 24, the type written for
        ' purchases below. It flags the item in column 5, so items already bought from this trader
        ' this turn are not sold later.
        iCostDifference = Val(data.StringListObj(slotTraderZones).GetData(0, zoneList.Id(0), 1))

        If iCostDifference > 0 Then
            For lIsWeight = 0 To AI.game.Data.StringListObj(slotTradeLog).Length
                If Val(AI.game.Data.StringListObj(slotTradeLog).Data(lIsWeight, 0)) = iCostDifference Then
                    If Val(AI.game.Data.StringListObj(slotTradeLog).Data(lIsWeight, 1)) = AI.game.Data.Round Then
                        If Val(AI.game.Data.StringListObj(slotTradeLog).Data(lIsWeight, 2)) = AI.game.Data.Turn Then
                            If Val(AI.game.Data.StringListObj(slotTradeLog).Data(lIsWeight, 3)) = 24 Then
                                'have found this guy. we need to care if it has sold to us something
                                If Val(AI.game.Data.StringListObj(slotTradeLog).Data(lIsWeight, 5)) > 0 Then
                                    lReqWeight = Val(AI.game.Data.StringListObj(slotTradeLog).Data(lIsWeight, 5))
                                    lHasTradedItem(lReqWeight) = True

                                End If

                            End If
                        End If
                    End If

                End If
            Next
        End If

        ' Buying happens only when something is still missing and no contract block is set.
        If iCap > 0 And bIsMetMin = False Then

            iHasTradedInCurrentSub = iCap
            iCostDifference = Val(data.StringListObj(slotTraderZones).GetData(0, zoneList.Id(0), 1))


            ' Column 3 is the trader's stock. The amount is capped by that stock, so an empty
            ' trader means no purchase.
            lIsWeight = Val(data.StringListObj(slotTraderItems).GetData2(0, iCostDifference, 1, ItemId, 3))

            If lIsWeight < iHasTradedInCurrentSub Then
                iHasTradedInCurrentSub = lIsWeight

            End If

            If iHasTradedInCurrentSub > 0 Then
                'get cost

                lCost = Val(data.StringListObj(slotTraderItems).GetData2(0, iCostDifference, 1, ItemId, 4))

                'update log
                sTempLogString = data.StringListObj(slotItemType).GetData(0, ItemId, 1)

                iTraderCredits = Val(data.StringListObj(slotTraders).GetData(0, iCostDifference, 1))

                ' The price is per 100 units and the cost is rounded up. For example, price 40 for
                ' 45 units costs Ceiling(18) = 18.
                iFinalCost = CInt(Math.Ceiling(lCost * iHasTradedInCurrentSub / 100))


                AI.AddLog("Is missing" & iHasTradedInCurrentSub.ToString & "x " & itemName(ItemId) & ". Price is at " & lCost.ToString & " => total cost: " & iFinalCost.ToString & " credits.")


                ' The flag is set before the affordability check, so food is kept out of the
                ' selling loop even when it cannot be afforded.
                lHasTradedItem(ItemId) = True

                If iFinalCost > iAvailableCredits Then
                    ' The quantity is scaled down by the share of credits available, then reduced
                    ' by 1 so the rounded-up cost fits. For example, 45 units costing 18 with 10
                    ' credits give Floor(25) - 1 = 24, and 24 units cost Ceiling(9.6) = 10. A
                    ' result of 0 or less skips the purchase.
                    iHasTradedInCurrentSub = CInt(Math.Floor(iHasTradedInCurrentSub * (iAvailableCredits / iFinalCost))) - 1
                    iFinalCost = CInt(Math.Ceiling(lCost * iHasTradedInCurrentSub / 100))

                End If

                If iFinalCost <= iAvailableCredits And iHasTradedInCurrentSub > 0 Then

                    ' The stock is read again, reduced and written back before the SHQ receives
                    ' the goods. The trader's stock and the unit's holding therefore change by the
                    ' same amount.
                    lIsWeight = Val(data.StringListObj(slotTraderItems).GetData2(0, iCostDifference, 1, ItemId, 3))
                    lIsWeight = lIsWeight - iHasTradedInCurrentSub
                    data.StringListObj(slotTraderItems).SetData2(0, iCostDifference, 1, ItemId, 3, lIsWeight, False)

                    data.UnitObj(shqUnitNr).items.list.AddWeight(ItemId, iHasTradedInCurrentSub, 0, 0, 0, 0, 0, True, False, False)
                    iAvailableCredits = iAvailableCredits - iFinalCost

                    ' The credits move from regime to trader. Both balances are persisted at once
                    ' so that later reads in this pass see the new values.
                    iTraderCredits = iTraderCredits + iFinalCost

                    data.StringListObj(slotTraders).SetData(0, iCostDifference, 1, iTraderCredits, False)

                    data.StringListObj(slotRegimeKeys).SetData2(0, RegimeId, 1, "credits", 2, iAvailableCredits, False)

                    AI.AddLog("Just bought " & iHasTradedInCurrentSub.ToString & "x " & itemName(ItemId) & " for " & iFinalCost.ToString & " credits.")
                    lHasTradedItem(ItemId) = True


                    If slotTradeLog > 0 Then


                        ' The row layout is trader, round, turn, type "24", blank, item, quantity,
                        ' cost, zone, regime, "-1", then empty padding. It matches the columns
                        ' read by the scan earlier in this method.
                        AI.game.Data.StringListObj(slotTradeLog).AddRowWithData(iCostDifference.ToString, AI.game.Data.Round.ToString, AI.game.Data.Turn.ToString, "24", "", CInt(Item.Food).ToString, iHasTradedInCurrentSub.ToString, iFinalCost.ToString, zoneList.Id(0).ToString, RegimeId.ToString, "-1", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

                    End If

                End If

            End If

        End If

        'Water:
        iCap = itemNeed(CInt(Item.Water)) - itemProduction(CInt(Item.Water))

        'check other resources....

        ItemId = CInt(Item.Water)

        ' The water cap is need minus production. The price multiplier and the SHQ stock below
        ' adjust it in the same way as the food cap.
        iHasTradedInCurrentSub = 0


        lTraderSharePercentMulti = 1

        If iTraderNr > 0 Then

            'get cost share
            iSupWeight = Val(data.StringListObj(slotTraderItems).GetData2(0, iTraderNr, 1, CInt(Item.Water), 4))

            ' Eight price bands for water: under 15 gives x2, then x1.5, x1, x0.8, x0.6, x0.4 and
            ' x0.25, and 500 or more gives x0.1. For example, price 120 gives 0.6, so a cap of 200
            ' becomes 120.
            If iSupWeight < 15 Then
                lTraderSharePercentMulti = 2

            ElseIf iSupWeight < 30 Then
                lTraderSharePercentMulti = 1.5

            ElseIf iSupWeight < 60 Then
                lTraderSharePercentMulti = 1

            ElseIf iSupWeight < 90 Then
                lTraderSharePercentMulti = 0.8

            ElseIf iSupWeight < 150 Then
                lTraderSharePercentMulti = 0.6

            ElseIf iSupWeight < 300 Then
                lTraderSharePercentMulti = 0.4

            ElseIf iSupWeight < 500 Then
                lTraderSharePercentMulti = 0.25

            Else
                lTraderSharePercentMulti = 0.1

            End If

        End If

        iCap = iCap * lTraderSharePercentMulti

        'current:
        'shq:
        lIsWeight = 5
        lShipyardCurrentMachinesWeight = data.UnitObj(shqUnitNr).items.list.FindWeight(lIsWeight, -1, -1, -1, -1, -1)

        ' Only half of the SHQ's item 5 stock counts against the water cap. CInt rounds halves to
        ' even, so a stock of 45 gives 22.5 and then 22.
        iCap = iCap - CInt(lShipyardCurrentMachinesWeight / 2)


        If iCap > 0 And bIsMetMin = False Then

            iHasTradedInCurrentSub = iCap
            iCostDifference = Val(data.StringListObj(slotTraderZones).GetData(0, zoneList.Id(0), 1))


            lIsWeight = Val(data.StringListObj(slotTraderItems).GetData2(0, iCostDifference, 1, ItemId, 3))

            If lIsWeight < iHasTradedInCurrentSub Then
                iHasTradedInCurrentSub = lIsWeight

            End If

            If iHasTradedInCurrentSub > 0 Then
                'get cost

                lCost = Val(data.StringListObj(slotTraderItems).GetData2(0, iCostDifference, 1, ItemId, 4))

                'update log
                sTempLogString = data.StringListObj(slotItemType).GetData(0, ItemId, 1)

                iTraderCredits = Val(data.StringListObj(slotTraders).GetData(0, iCostDifference, 1))

                ' From here the water purchase follows the same steps as the food purchase: cap by
                ' stock, cost per 100 units rounded up, shrink to fit credits, then move goods and
                ' credits and log a type 24 row.
                iFinalCost = CInt(Math.Ceiling(lCost * iHasTradedInCurrentSub / 100))


                AI.AddLog("Is missing" & iHasTradedInCurrentSub.ToString & "x " & itemName(ItemId) & ". Price is at " & lCost.ToString & " => total cost: " & iFinalCost.ToString & " credits.")


                lHasTradedItem(ItemId) = True

                ' The minus 1 keeps the rounded-up cost within credits after scaling. The check
                ' below drops the trade if the quantity falls to 0.
                If iFinalCost > iAvailableCredits Then
                    iHasTradedInCurrentSub = CInt(Math.Floor(iHasTradedInCurrentSub * (iAvailableCredits / iFinalCost))) - 1
                    iFinalCost = CInt(Math.Ceiling(lCost * iHasTradedInCurrentSub / 100))

                End If

                If iFinalCost <= iAvailableCredits And iHasTradedInCurrentSub > 0 Then

                    lIsWeight = Val(data.StringListObj(slotTraderItems).GetData2(0, iCostDifference, 1, ItemId, 3))
                    lIsWeight = lIsWeight - iHasTradedInCurrentSub
                    data.StringListObj(slotTraderItems).SetData2(0, iCostDifference, 1, ItemId, 3, lIsWeight, False)

                    data.UnitObj(shqUnitNr).items.list.AddWeight(ItemId, iHasTradedInCurrentSub, 0, 0, 0, 0, 0, True, False, False)
                    iAvailableCredits = iAvailableCredits - iFinalCost

                    iTraderCredits = iTraderCredits + iFinalCost

                    data.StringListObj(slotTraders).SetData(0, iCostDifference, 1, iTraderCredits, False)

                    data.StringListObj(slotRegimeKeys).SetData2(0, RegimeId, 1, "credits", 2, iAvailableCredits, False)

                    AI.AddLog("Just bought " & iHasTradedInCurrentSub.ToString & "x " & itemName(ItemId) & " for " & iFinalCost.ToString & " credits.")
                    lHasTradedItem(ItemId) = True


                    If slotTradeLog > 0 Then

                        AI.game.Data.StringListObj(slotTradeLog).AddRowWithData(iCostDifference.ToString, AI.game.Data.Round.ToString, AI.game.Data.Turn.ToString, "24", "", CInt(Item.Water).ToString, iHasTradedInCurrentSub.ToString, iFinalCost.ToString, zoneList.Id(0).ToString, RegimeId.ToString, "-1", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                    End If
                End If
            End If
        End If


        'Fuel:
        iCap = itemNeed(CInt(Item.Oil)) - itemProduction(CInt(Item.Oil))

        'modify by amount of units
        iCap += VAR_UnitsIdealFuel - VAR_UnitsCurrentFuel


        'check other resources....

        ItemId = CInt(Item.Oil)

        ' The oil cap is need minus production, plus the gap between ideal and current unit fuel.
        ' A fuel surplus in the units can push the cap below zero, and then nothing is bought.
        iHasTradedInCurrentSub = 0


        lTraderSharePercentMulti = 1

        If iTraderNr > 0 Then

            'get cost share
            iSupWeight = Val(data.StringListObj(slotTraderItems).GetData2(0, iTraderNr, 1, CInt(Item.Oil), 4))

            ' The oil bands fall off faster than water above price 60: x0.6, x0.4, x0.2 and x0.1,
            ' and 500 or more gives x0.02. For example, price 200 gives 0.2, so a cap of 500
            ' becomes 100.
            If iSupWeight < 15 Then
                lTraderSharePercentMulti = 2

            ElseIf iSupWeight < 30 Then
                lTraderSharePercentMulti = 1.5

            ElseIf iSupWeight < 60 Then
                lTraderSharePercentMulti = 1

            ElseIf iSupWeight < 90 Then
                lTraderSharePercentMulti = 0.6

            ElseIf iSupWeight < 150 Then
                lTraderSharePercentMulti = 0.4

            ElseIf iSupWeight < 300 Then
                lTraderSharePercentMulti = 0.2

            ElseIf iSupWeight < 500 Then
                lTraderSharePercentMulti = 0.1

            Else
                lTraderSharePercentMulti = 0.02

            End If

        End If

        iCap = iCap * lTraderSharePercentMulti

        'current:
        'shq:
        lIsWeight = 1
        lShipyardCurrentMachinesWeight = data.UnitObj(shqUnitNr).items.list.FindWeight(lIsWeight, -1, -1, -1, -1, -1)

        ' Half of the SHQ's item 1 stock, rounded to even, is subtracted before the buy check.
        iCap = iCap - CInt(lShipyardCurrentMachinesWeight / 2)


        If iCap > 0 And bIsMetMin = False Then

            iHasTradedInCurrentSub = iCap
            iCostDifference = Val(data.StringListObj(slotTraderZones).GetData(0, zoneList.Id(0), 1))


            lIsWeight = Val(data.StringListObj(slotTraderItems).GetData2(0, iCostDifference, 1, ItemId, 3))

            If lIsWeight < iHasTradedInCurrentSub Then
                iHasTradedInCurrentSub = lIsWeight

            End If

            If iHasTradedInCurrentSub > 0 Then
                'get cost

                lCost = Val(data.StringListObj(slotTraderItems).GetData2(0, iCostDifference, 1, ItemId, 4))

                'update log
                sTempLogString = data.StringListObj(slotItemType).GetData(0, ItemId, 1)

                iTraderCredits = Val(data.StringListObj(slotTraders).GetData(0, iCostDifference, 1))

                ' The oil cost uses the same per-100 pricing, rounded up, as the food and water
                ' purchases.
                iFinalCost = CInt(Math.Ceiling(lCost * iHasTradedInCurrentSub / 100))


                AI.AddLog("Is missing" & iHasTradedInCurrentSub.ToString & "x " & itemName(ItemId) & ". Price is at " & lCost.ToString & " => total cost: " & iFinalCost.ToString & " credits.")


                lHasTradedItem(ItemId) = True

                If iFinalCost > iAvailableCredits Then
                    iHasTradedInCurrentSub = CInt(Math.Floor(iHasTradedInCurrentSub * (iAvailableCredits / iFinalCost))) - 1
                    iFinalCost = CInt(Math.Ceiling(lCost * iHasTradedInCurrentSub / 100))

                End If

                If iFinalCost <= iAvailableCredits And iHasTradedInCurrentSub > 0 Then

                    lIsWeight = Val(data.StringListObj(slotTraderItems).GetData2(0, iCostDifference, 1, ItemId, 3))
                    lIsWeight = lIsWeight - iHasTradedInCurrentSub
                    data.StringListObj(slotTraderItems).SetData2(0, iCostDifference, 1, ItemId, 3, lIsWeight, False)

                    data.UnitObj(shqUnitNr).items.list.AddWeight(ItemId, iHasTradedInCurrentSub, 0, 0, 0, 0, 0, True, False, False)
                    iAvailableCredits = iAvailableCredits - iFinalCost

                    iTraderCredits = iTraderCredits + iFinalCost

                    data.StringListObj(slotTraders).SetData(0, iCostDifference, 1, iTraderCredits, False)

                    data.StringListObj(slotRegimeKeys).SetData2(0, RegimeId, 1, "credits", 2, iAvailableCredits, False)

                    AI.AddLog("Just bought " & iHasTradedInCurrentSub.ToString & "x " & itemName(ItemId) & " for " & iFinalCost.ToString & " credits.")
                    lHasTradedItem(ItemId) = True


                    If slotTradeLog > 0 Then

                        AI.game.Data.StringListObj(slotTradeLog).AddRowWithData(iCostDifference.ToString, AI.game.Data.Round.ToString, AI.game.Data.Turn.ToString, "24", "", CInt(Item.Oil).ToString, iHasTradedInCurrentSub.ToString, iFinalCost.ToString, zoneList.Id(0).ToString, RegimeId.ToString, "-1", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                    End If
                End If
            End If
        End If

        ' Up to 1000 credits are held back while pools buy. For example, 2500 credits leave 1500
        ' to spend and 1000 in reserve, and 600 credits leave 0 to spend and 600 in reserve.
        lContractCreditsSpare = 0
        'keep up to 1000 credits aside for contracts
        If AvailableForContracts = True Then
            lContractCreditsSpare = Math.Min(iAvailableCredits, 1000)
            iAvailableCredits = iAvailableCredits - lContractCreditsSpare
            If iAvailableCredits < 0 Then iAvailableCredits = 0
        End If

        ' Spendable credits are snapshotted here, and each pool's budget is computed from this
        ' snapshot even as iAvailableCredits falls with each purchase.
        lShipyardLimitValue = iAvailableCredits

        'find the most important pool and the total importance of all pools
        lTempSearch = -1
        ' iItemPrice is reused as the running maximum. A pool counts when it has a preferred asset
        ' type or OOB and positive importance. lTempSearch becomes the first pool with the highest
        ' importance, because the strict comparison keeps ties on the lower index, and
        ' lTempSearch1Weight becomes the sum of all counted importances.
        iItemPrice = 0

        lTempSearch1Weight = 0

        For j = 1 To poolCounter

            If (poolPreferedAssetType(j) > 0 Or poolPreferedOob(j) > 0) And poolImportance(j) > 0 Then
                lTempSearch1Weight = lTempSearch1Weight + poolImportance(j)
                If poolImportance(j) > iItemPrice Then

                    iItemPrice = poolImportance(j)
                    lTempSearch = j

                End If
            End If

        Next

        'first pass: highest pool, second pass: the others

        For lTempSearch3 = 1 To 2

            For lTempSearch2 = 1 To poolCounter

                ' The first outer pass handles only the top pool and the second handles all other
                ' pools. Each pool must also exceed a fifth of the total importance: with 600, 300
                ' and 100 the threshold is 200, so the pool of 100 is skipped. lTempSearch > 0
                ' implies a positive total, so the divisions by it below are never by zero.
                If (lTempSearch3 = 1 And lTempSearch2 = lTempSearch) Or (lTempSearch3 = 2 And lTempSearch2 <> lTempSearch) Then

                    If lTempSearch > 0 And poolImportance(lTempSearch2) > (lTempSearch1Weight / 5) Then


                        lShipyardId = lTempSearch2

                        'ok. run thru poolrequest

                        For k = 0 To poolRequest(lShipyardId).Counter

                            b = False

                            'get current item weight
                            lReqWeight = data.UnitObj(shqUnitNr).items.list.FindWeight(poolRequest(lTempSearch2).Id(k), -1, -1, -1, -1, -1)
                            ' lReqWeight starts as the SHQ stock of the requested item and loses
                            ' what every other pool already holds. The floor at zero follows, and
                            ' subtracting this pool's own holding leaves the unclaimed stock. For
                            ' example, 100 in the SHQ, 30 held by others and 20 by this pool leave
                            ' 50 unclaimed.
                            For iLoopCounter = 1 To poolCounter

                                If iLoopCounter <> lTempSearch2 Then

                                    'look at pool:
                                    CurrentItemWeight = poolItems(iLoopCounter).FindWeight(poolRequest(lTempSearch2).Id(k), -1, -1, -1, -1, -1)
                                    'these are already assigned to be shared otherwhere;
                                    'no more needed so remove
                                    If CurrentItemWeight > 0 Then
                                        lReqWeight = lReqWeight - CurrentItemWeight

                                    End If

                                End If

                            Next


                            If lReqWeight < 0 Then lReqWeight = 0
                            lTempSearch2Weight = lReqWeight - poolItems(lTempSearch2).FindWeight(poolRequest(lTempSearch2).Id(k), -1, -1, -1, -1, -1)

                            If lTempSearch2Weight < 0 Then lTempSearch2Weight = 0

                            'what is missing? as has been requested, but is not here
                            lTempSearch3Weight = poolRequest(lTempSearch2).Weight(k) - poolItems(lTempSearch2).FindWeight(poolRequest(lTempSearch2).Id(k), -1, -1, -1, -1, -1)

                            ' The missing amount is the request minus what this pool holds. For
                            ' example, a request of 80 with 20 held leaves 60, and an over-filled
                            ' request counts as 0.
                            If lTempSearch3Weight < 0 Then

                                lTempSearch3Weight = 0
                                b = False
                            End If

                            'credits this pool may spend
                            lShipyardCurrentMachinesWeight = CInt((lShipyardLimitValue + lContractCreditsSpare / 2) * (poolImportance(lShipyardId) / lTempSearch1Weight))

                            ' The amount to buy is the missing amount minus this pool's importance
                            ' share of the unclaimed stock. Pools with an asset type also need
                            ' column 13 of that asset type to be above 0. For example, 60 missing
                            ' and 50 unclaimed at share 0.6 give 60 - 30 = 30, and b is set
                            ' because the result is positive.
                            If lTempSearch3Weight > 0 Then

                                If poolPreferedAssetType(lShipyardId) > 0 Then
                                    lShipyardMetalPriority = Val(data.StringListObj(slotAssetTypes).GetData(0, poolPreferedAssetType(lShipyardId), 13))
                                    If lShipyardMetalPriority > 0 Then
                                        If lTempSearch3Weight > 0 Then

                                            lTempCurrentSearch = lTempSearch3Weight

                                            lTempCurrentSearch = lTempCurrentSearch - CInt(lTempSearch2Weight * (poolImportance(lShipyardId) / lTempSearch1Weight))
                                            If lTempCurrentSearch > 0 Then
                                                b = True

                                            End If
                                        End If

                                    End If

                                ElseIf poolPreferedOob(lShipyardId) > 0 Then

                                    lTempCurrentSearch = lTempSearch3Weight

                                    lTempCurrentSearch = lTempCurrentSearch - CInt(lTempSearch2Weight * (poolImportance(lShipyardId) / lTempSearch1Weight))
                                    If lTempCurrentSearch > 0 Then
                                        b = True
                                    End If
                                End If
                            End If


                            ' Requiring b keeps a lTempCurrentSearch value left over from an
                            ' earlier request from starting a purchase.
                            If b = True And lTempCurrentSearch > 0 Then

                                lTempCurrentSearchWeight = lTempCurrentSearch
                                iCostDifference = 0
                                lIsWeight = 0
                                lCost = 0
                                iTraderCredits = 0
                                ItemId = poolRequest(lShipyardId).Id(k)

                                LimitWeight = lTempCurrentSearchWeight

                                iCostDifference = Val(data.StringListObj(slotTraderZones).GetData(0, zoneList.Id(0), 1))

                                ' A purchase takes at most a quarter of the trader's stock,
                                ' rounded up. LimitWeight2 keeps the full wanted amount for the
                                ' workshop fallback. For example, stock 100 and a want of 30 give
                                ' a buy limit of 25, with 30 kept in LimitWeight2.
                                lIsWeight = Val(data.StringListObj(slotTraderItems).GetData2(0, iCostDifference, 1, ItemId, 3))
                                'dont buy everything!
                                lIsWeight = Math.Ceiling(lIsWeight * 0.25)
                                LimitWeight2 = LimitWeight
                                If lIsWeight < LimitWeight Then
                                    'not enough for LimitWeight
                                    LimitWeight = lIsWeight

                                End If

                                If LimitWeight > 0 And bIsMetMin = False Then

                                    'get cost
                                    lCost = Val(data.StringListObj(slotTraderItems).GetData2(0, iCostDifference, 1, ItemId, 4))

                                    ' The trader's price for item 3 is read so that the machines
                                    ' purchase below can be compared with it.
                                    iWsCost = Val(data.StringListObj(slotTraderItems).GetData2(0, iCostDifference, 1, 3, 4))
                                    'update log
                                    sTempLogString = data.StringListObj(slotItemType).GetData(0, ItemId, 1)

                                    iTraderCredits = Val(data.StringListObj(slotTraders).GetData(0, iCostDifference, 1))

                                    iFinalCost = CInt(Math.Ceiling(lCost * LimitWeight / 100))

                                    AI.AddLog("Is missing" & LimitWeight.ToString & "x " & itemName(ItemId) & ". Price is at " & lCost.ToString & " => total cost: " & iFinalCost.ToString & " credits.")


                                    'MOD for contracts
                                    If AvailableForContracts = True And lTempSearch3 = 1 Then
                                        ' This applies only in the first pass, for the top pool.
                                        ' When the reserve is larger than the remaining credits
                                        ' and the cost is not covered, half the reserve moves into
                                        ' spendable credits. For example, reserve 1000, credits
                                        ' 200 and cost 500 leave credits 700 and reserve 500.
                                        If lContractCreditsSpare > iAvailableCredits Then
                                            If iFinalCost > iAvailableCredits Then
                                                'boost
                                                iContractBoost = CInt(lContractCreditsSpare / 2)
                                                iAvailableCredits = iAvailableCredits + iContractBoost
                                                lContractCreditsSpare = lContractCreditsSpare - iContractBoost
                                            End If

                                        End If
                                    End If


                                    ' The quantity is cut to whole units that are affordable, and
                                    ' the cost is recomputed with CInt instead of a ceiling. For
                                    ' example, 700 credits at price 40 allow Floor(700 / 0.4) =
                                    ' 1750 units.
                                    If iFinalCost > iAvailableCredits Then
                                        LimitWeight = CInt(Math.Floor(iAvailableCredits / (lCost / 100)))
                                        iFinalCost = CInt(LimitWeight * (lCost / 100))

                                    End If

                                    ' The same cut is applied to the pool's budget, so one pool
                                    ' cannot spend more than its importance share.
                                    If iFinalCost > lShipyardCurrentMachinesWeight Then
                                        LimitWeight = CInt(Math.Floor(lShipyardCurrentMachinesWeight / (lCost / 100)))
                                        iFinalCost = CInt(LimitWeight * (lCost / 100))

                                    End If


                                    ' When item 3 costs less than a thirtieth of the machines
                                    ' price, machines are not bought. LimitWeight2 is left
                                    ' untouched, so the workshop step below still tries to make
                                    ' the whole wanted amount.
                                    If ItemId = CInt(Item.Machines) And iWsCost * 30 < lCost Then
                                        'do not buy machinery in this case
                                        lHasTradedItem(ItemId) = True
                                        AI.AddLog("Did not buy Machinery because Rare Metals buying is cheaper")


                                    ElseIf iFinalCost <= iAvailableCredits And LimitWeight > 0 Then

                                        ' A further cap of a third of the trader's current stock,
                                        ' rounded up, applies at the moment of sale. If it leaves
                                        ' 0, the else branch logs that the traders lacked stock.
                                        lIsWeight = Math.Ceiling(CInt(Val(data.StringListObj(slotTraderItems).GetData2(0, iCostDifference, 1, ItemId, 3))) / 3)
                                        LimitWeight = Math.Min(LimitWeight, lIsWeight)

                                        If LimitWeight > 0 Then

                                            lIsWeight = Val(data.StringListObj(slotTraderItems).GetData2(0, iCostDifference, 1, ItemId, 3))
                                            lIsWeight = lIsWeight - LimitWeight
                                            data.StringListObj(slotTraderItems).SetData2(0, iCostDifference, 1, ItemId, 3, lIsWeight, False)

                                            data.UnitObj(shqUnitNr).items.list.AddWeight(ItemId, LimitWeight, 0, 0, 0, 0, 0, True, False, False)
                                            iAvailableCredits = iAvailableCredits - iFinalCost

                                            iTraderCredits = iTraderCredits + iFinalCost

                                            data.StringListObj(slotTraders).SetData(0, iCostDifference, 1, iTraderCredits, False)

                                            ' Unlike the earlier purchases, the stored balance
                                            ' adds the held-back reserve. The saved credits
                                            ' therefore stay the regime's full balance while the
                                            ' local value excludes the reserve.
                                            data.StringListObj(slotRegimeKeys).SetData2(0, RegimeId, 1, "credits", 2, iAvailableCredits + lContractCreditsSpare, False)
                                            lHasTradedItem(ItemId) = True

                                            AI.AddLog("Just bought " & LimitWeight.ToString & "x " & itemName(ItemId) & " for " & iFinalCost.ToString & " credits.")
                                            If slotTradeLog > 0 Then


                                                AI.game.Data.StringListObj(slotTradeLog).AddRowWithData(iCostDifference.ToString, AI.game.Data.Round.ToString, AI.game.Data.Turn.ToString, "24", "", ItemId.ToString, LimitWeight.ToString, iFinalCost.ToString, zoneList.Id(0).ToString, RegimeId.ToString, "-1", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                            End If

                                            ' LimitWeight2 is left with the part of the request
                                            ' that was not bought, which the workshop step may
                                            ' make.
                                            LimitWeight2 = LimitWeight2 - LimitWeight

                                        Else

                                            lHasTradedItem(ItemId) = True
                                            AI.AddLog("Traders did not have sufficient " & itemName(ItemId) & " to sell to Regime.")

                                        End If

                                    Else
                                        'did not have enough cash

                                        lHasTradedItem(ItemId) = True

                                        AI.AddLog("Did not have enough credits (" & iAvailableCredits.ToString & " to buy " & itemName(ItemId))

                                    End If

                                End If

                                'what could not be bought gets workshopped
                                If LimitWeight2 > 0 And bIsMetMin = False Then
                                    ' The workshop step applies only to machine requests while
                                    ' shqStage is below 5. It aims for 25 of item 3 per missing
                                    ' machine, buys at most 66% of the trader's item 3 stock, and
                                    ' then makes machines from held items 3 and 8.
                                    If poolRequest(lShipyardId).Id(k) = CInt(Item.Machines) Then
                                        If shqStage < 5 Then

                                            iWsEconomyResources = data.UnitObj(shqUnitNr).items.list.FindWeight(3, -1, -1, -1, -1, -1)
                                            iWsMachineResources = data.UnitObj(shqUnitNr).items.list.FindWeight(8, -1, -1, -1, -1, -1)

                                            ' When the stock falls short of 25 per machine, the
                                            ' target becomes the shortfall. For example, 4
                                            ' machines need 100, and a stock of 30 means 70 are
                                            ' bought. Otherwise the variable still holds the
                                            ' current stock, and that amount is what the next
                                            ' lines try to buy.
                                            If iWsEconomyResources < LimitWeight2 * 25 Then
                                                iWsEconomyResources = (LimitWeight2 * 25) - iWsEconomyResources

                                            End If
                                            'buy rare
                                            iCostDifference = Val(data.StringListObj(slotTraderZones).GetData(0, zoneList.Id(0), 1))
                                            lIsWeight = Val(data.StringListObj(slotTraderItems).GetData2(0, iCostDifference, 1, 3, 3))

                                            ' CInt of the product limits the buy to 66% of the
                                            ' trader's stock. For example, a stock of 200 allows
                                            ' 132.
                                            lIsWeight = CInt(lIsWeight * 0.66)

                                            If lIsWeight < iWsEconomyResources Then

                                                iWsEconomyResources = lIsWeight
                                            End If

                                            If iWsEconomyResources > 0 Then
                                                lCost = Val(data.StringListObj(slotTraderItems).GetData2(0, iCostDifference, 1, 3, 4))

                                                'update log
                                                sTempLogString = data.StringListObj(slotItemType).GetData(0, 3, 1)

                                                iTraderCredits = Val(data.StringListObj(slotTraders).GetData(0, iCostDifference, 1))

                                                iFinalCost = CInt(Math.Ceiling(lCost * iWsEconomyResources / 100))


                                                AI.AddLog("Is missing" & iWsEconomyResources.ToString & "x Rare. Price is at " & lCost.ToString & " => total cost: " & iFinalCost.ToString & " credits.")
                                                'MOD for contracts
                                                If AvailableForContracts = True And lTempSearch3 = 1 Then
                                                    ' This is the same first-pass reserve boost used for
                                                    ' the item purchase above, driven here by the cost
                                                    ' of item 3.
                                                    If lContractCreditsSpare > iAvailableCredits Then
                                                        If iFinalCost > iAvailableCredits Then
                                                            'boost
                                                            iContractBoost = CInt(lContractCreditsSpare / 2)
                                                            iAvailableCredits = iAvailableCredits + iContractBoost
                                                            lContractCreditsSpare = lContractCreditsSpare - iContractBoost
                                                        End If

                                                    End If
                                                End If


                                                ' The affordability cut and the pool-budget cut work
                                                ' as for the item purchase. The second cut also
                                                ' requires a positive quantity.
                                                If iFinalCost > iAvailableCredits Then
                                                    iWsEconomyResources = CInt(Math.Floor(iAvailableCredits / (lCost / 100)))
                                                    iFinalCost = CInt(iWsEconomyResources * (lCost / 100))

                                                End If
                                                If iFinalCost > lShipyardCurrentMachinesWeight And iWsEconomyResources > 0 Then
                                                    iWsEconomyResources = CInt(Math.Floor(lShipyardCurrentMachinesWeight / (lCost / 100)))
                                                    iFinalCost = CInt(iWsEconomyResources * (lCost / 100))

                                                End If
                                                If iFinalCost <= iAvailableCredits And iWsEconomyResources > 0 Then

                                                    lIsWeight = Val(data.StringListObj(slotTraderItems).GetData2(0, iCostDifference, 1, 3, 3))
                                                    lIsWeight = lIsWeight - iWsEconomyResources
                                                    data.StringListObj(slotTraderItems).SetData2(0, iCostDifference, 1, 3, 3, lIsWeight, False)

                                                    data.UnitObj(shqUnitNr).items.list.AddWeight(3, iWsEconomyResources, 0, 0, 0, 0, 0, True, False, False)
                                                    iAvailableCredits = iAvailableCredits - iFinalCost

                                                    iTraderCredits = iTraderCredits + iFinalCost

                                                    data.StringListObj(slotTraders).SetData(0, iCostDifference, 1, iTraderCredits, False)

                                                    ' As with the pool purchase, the stored balance
                                                    ' includes the reserve that is still held back.
                                                    data.StringListObj(slotRegimeKeys).SetData2(0, RegimeId, 1, "credits", 2, iAvailableCredits + lContractCreditsSpare, False)

                                                    AI.AddLog("Just bought " & iWsEconomyResources.ToString & "x rare for " & iFinalCost.ToString & " credits.")
                                                    If slotTradeLog > 0 Then


                                                        AI.game.Data.StringListObj(slotTradeLog).AddRowWithData(iCostDifference.ToString, AI.game.Data.Round.ToString, AI.game.Data.Turn.ToString, "24", "", 3.ToString, iWsEconomyResources.ToString, iFinalCost.ToString, zoneList.Id(0).ToString, RegimeId.ToString, "-1", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                                    End If
                                                Else
                                                    'did not have enough cash

                                                    AI.AddLog("Did not have enough credits (" & iAvailableCredits.ToString & " to buy..")

                                                End If
                                            End If

                                            ' Holdings are read again after the purchase and
                                            ' clamped to zero, so only what the unit actually has
                                            ' feeds the machine count.
                                            iWsEconomyResources = data.UnitObj(shqUnitNr).items.list.FindWeight(3, -1, -1, -1, -1, -1)
                                            iWsMachineResources = data.UnitObj(shqUnitNr).items.list.FindWeight(8, -1, -1, -1, -1, -1)

                                            If iWsEconomyResources < 0 Then
                                                iWsEconomyResources = 0

                                            End If
                                            If iWsMachineResources < 0 Then
                                                iWsMachineResources = 0

                                            End If
                                            'limit to 50 rare, 100 metal;
                                            If iWsEconomyResources > 50 Then iWsEconomyResources = 50 + CInt((iWsEconomyResources - 50) / 2)
                                            ' Amounts above 50 of item 3 and above 100 of item 8
                                            ' count only half. For example, 90 of item 3 counts as
                                            ' 70 and 300 of item 8 counts as 200.
                                            If iWsMachineResources > 100 Then iWsMachineResources = 100 + CInt((iWsMachineResources - 100) / 2)
                                            'share of this pool
                                            iWsEconomyResources = CInt(iWsEconomyResources * (poolImportance(lShipyardId) / lTempSearch1Weight))
                                            ' Both counts are scaled by the pool's importance
                                            ' share, and the smaller one decides the output at 20
                                            ' per machine. For example, 70 and 200 at share 0.6
                                            ' give 42 and 120, so 42 / 20 gives 2 machines, capped
                                            ' by LimitWeight2.
                                            iWsMachineResources = CInt(iWsMachineResources * (poolImportance(lShipyardId) / lTempSearch1Weight))

                                            lShipyardWorkshop = Math.Min(iWsEconomyResources, iWsMachineResources)

                                            'one machine takes 20 rare and 20 metal
                                            lShipyardWorkshopCont = CInt(Math.Floor(lShipyardWorkshop / 20))

                                            FinalShipyardWorkshop = Math.Min(LimitWeight2, lShipyardWorkshopCont)

                                            If FinalShipyardWorkshop > 0 Then
                                                lHasTradedItem(CInt(Item.Machines)) = True
                                                AI.AddLog("Workshopped " & FinalShipyardWorkshop.ToString & " of " & LimitWeight2.ToString & " Machinery.")

                                                ' The machines are added first, then 20 of item 3
                                                ' and 20 of item 8 are removed for each machine
                                                ' made.
                                                data.UnitObj(shqUnitNr).items.list.AddWeight(CInt(Item.Machines), FinalShipyardWorkshop, 0, 0, 0, 0, 0, True, False, False)

                                                data.UnitObj(shqUnitNr).items.list.RemoveWeight(3, FinalShipyardWorkshop * 20, 0, 0, 0, 0, 0, True, False, True)
                                                data.UnitObj(shqUnitNr).items.list.RemoveWeight(8, FinalShipyardWorkshop * 20, 0, 0, 0, 0, 0, True, False, True)

                                            Else
                                                AI.AddLog("Not enough items to workshop Machinery.")
                                                ' Machines are flagged whether or not any were made,
                                                ' so the selling loop never offers them in this
                                                ' pass.
                                                lHasTradedItem(CInt(Item.Machines)) = True
                                            End If

                                        End If

                                    End If

                                End If

                            End If

                        Next
                    End If
                End If
            Next
        Next

        ' The held-back reserve returns to the local balance before selling, and sale revenue is
        ' added on top of it.
        If AvailableForContracts = True Then iAvailableCredits = iAvailableCredits + lContractCreditsSpare


        'items needed for the construction of assets in our zones
        Dim lItemsAssigned As SimpleList = New SimpleList
        Dim lTempPoolList As SimpleList

        For i = 0 To data.StringListObj(slotAssets).Length

            lZone = Val(data.StringListObj(slotAssets).Data(i, 0))
            lAssetType = Val(data.StringListObj(slotAssets).Data(i, 1))

            If zoneList.FindNr(lZone, -1, -1, -1, -1, -1) > -1 Then

                'asset is in an area we care about

                lContractCreditsMissing = Val(data.StringListObj(slotAssets).Data(i, 7))
                lShipyardCurrentMachinesTotal = Val(data.StringListObj(slotAssets).Data(i, 12))

                If lContractCreditsMissing > 0 Then

                    lShipyardPriority = Val(data.StringListObj(slotAssetTypes).GetData(0, lAssetType, 13))

                    lShipyardLimitValue = (lContractCreditsMissing * 100) - lShipyardCurrentMachinesTotal

                    lTempPoolList = GetItemsForAssetConstruction(lAssetType)

                    For lTempSearch2Weight = 0 To lTempPoolList.Counter

                        lTempPoolList.Weight(lTempSearch2Weight) = CInt(Math.Ceiling(lTempPoolList.Weight(lTempSearch2Weight) * lShipyardLimitValue / 100))

                    Next

                    'add this list to the list of all needed items
                    lItemsAssigned.AddWeight(lTempPoolList)

                End If

            End If

        Next

        'determine itemneeds again:

        iSupWeight = itemNeed(CInt(Item.Water))
        ' iSupWeight and iOwnPopHunger are reused to hold the water and oil needs, and iCap holds
        ' 1.5 times the food need. These feed the reserves kept back from sale below.
        iOwnPopHunger = itemNeed(CInt(Item.Oil))

        iCap = CInt(itemNeed(CInt(Item.Food)) * 1.5)


        ' Each item id from 1 to itemcounter is considered for sale, starting from the SHQ stock.
        For ItemId = 1 To itemcounter

            'take current item weight
            lCostDifference = data.UnitObj(shqUnitNr).items.list.FindWeight(ItemId, -1, -1, -1, -1, -1)

            CurrentItemWeight = lCostDifference

            iCostDifference = 0

            'weight requested or held by the pools

            For lShipyardId = 1 To poolCounter
                ' Pool claims are weighted by importance. Above 500 they count at ×1.25, from 101
                ' to 500 at ×1, from 51 to 100 at ×0.25, and at 50 or below they are ignored. Held
                ' and requested amounts both count, so a pool of importance 200 holding 40 and
                ' requesting 60 claims 100.
                If poolImportance(lShipyardId) > 500 Then
                    iCostDifference += CInt(poolItems(lShipyardId).FindWeight(ItemId, -1, -1, -1, -1, -1) * 1.25)
                    iCostDifference += CInt(poolRequest(lShipyardId).FindWeight(ItemId, -1, -1, -1, -1, -1) * 1.25)
                ElseIf poolImportance(lShipyardId) > 100 Then
                    iCostDifference += poolItems(lShipyardId).FindWeight(ItemId, -1, -1, -1, -1, -1) * 1
                    iCostDifference += poolRequest(lShipyardId).FindWeight(ItemId, -1, -1, -1, -1, -1) * 1
                ElseIf poolImportance(lShipyardId) > 50 Then
                    iCostDifference += CInt(poolItems(lShipyardId).FindWeight(ItemId, -1, -1, -1, -1, -1) * 0.25)
                    iCostDifference += CInt(poolRequest(lShipyardId).FindWeight(ItemId, -1, -1, -1, -1, -1) * 0.25)

                End If

            Next

            iTraderNr = Val(data.StringListObj(slotTraderZones).GetData(0, zoneList.Id(0), 1))
            ' The sale price is 75% of column 7 of the trader's item row, and lCost is column 5 of
            ' the base value list. An item with base value 0 is never sold.
            iItemPrice = CInt(0.75 * Val(data.StringListObj(slotTraderItems).GetData2(0, iTraderNr, 1, ItemId, 7)))
            lCost = Val(data.StringListObj(slotBaseValues).GetData(0, ItemId, 5))

            ' The surplus is SHQ stock minus pool claims minus what asset construction needs. It
            ' may be negative at this point.
            lCostDifference = lCostDifference - iCostDifference

            'remove amount assigned to asset construction
            lCostDifference = lCostDifference - lItemsAssigned.FindWeight(ItemId, -1, -1, -1, -1, -1)

            bWorkShopping = False

            lTraderSharePercentMulti = 1


            ' For items other than machines and hitech, a high trader price proposes selling a
            ' fixed share of stock and sets a multiplier. For example, base 10 and price 250
            ' exceed 20×, giving 20% of stock and multiplier 2.5. If that share exceeds the
            ' surplus, it replaces the surplus and bWorkShopping is set, which skips the need
            ' reserve and later lowers the price.
            If Not (ItemId = CInt(Item.Machines) Or ItemId = CInt(Item.HiTech)) And lCost > 0 Then

                lShipyardCurrentMachinesWeight = 0

                'traders pay far above base value: sell part of the stock
                If lCost * 40 < iItemPrice Then
                    lShipyardCurrentMachinesWeight = CInt(Math.Ceiling(CurrentItemWeight * 0.2))
                    lTraderSharePercentMulti = 3.3


                ElseIf lCost * 30 < iItemPrice Then
                    lShipyardCurrentMachinesWeight = CInt(Math.Ceiling(CurrentItemWeight * 0.2))
                    lTraderSharePercentMulti = 2.9


                ElseIf lCost * 20 < iItemPrice Then
                    lShipyardCurrentMachinesWeight = CInt(Math.Ceiling(CurrentItemWeight * 0.2))
                    lTraderSharePercentMulti = 2.5


                ElseIf lCost * 15 < iItemPrice Then
                    lShipyardCurrentMachinesWeight = CInt(Math.Floor(CurrentItemWeight * 0.14))
                    lTraderSharePercentMulti = 2.1

                ElseIf lCost * 10 < iItemPrice Then
                    lShipyardCurrentMachinesWeight = CInt(Math.Floor(CurrentItemWeight * 0.08))
                    lTraderSharePercentMulti = 1.7

                ElseIf lCost * 5 < iItemPrice Then
                    lShipyardCurrentMachinesWeight = CInt(Math.Floor(CurrentItemWeight * 0.04))
                    lTraderSharePercentMulti = 1.3

                ElseIf lCost * 3 < iItemPrice Then
                    lShipyardCurrentMachinesWeight = CInt(Math.Floor(CurrentItemWeight * 0.02))
                    lTraderSharePercentMulti = 1.15

                End If

                If lShipyardCurrentMachinesWeight > lCostDifference Then
                    lCostDifference = lShipyardCurrentMachinesWeight
                    bWorkShopping = True
                End If

            End If


            lShipyardCurrentMachinesMissing = 0

            ' The surplus before reserves is kept here. It caps the extra amount that may be sold
            ' for a contract.
            lShipyardLimitValue = lCostDifference

            'reduce by the reserve we want to keep
            If ItemId = CInt(Item.Food) Then
                ' The reserves kept back are 100 + 3 × (1.5 × food need) for food, 1000 + 3 ×
                ' water need for water, and 200 + 4 × oil need for oil. For example, a food need
                ' of 200 keeps 1000 units.
                lCostDifference = lCostDifference - (100 + iCap * 3)
            ElseIf ItemId = CInt(Item.Water) Then
                lCostDifference = lCostDifference - (1000 + iSupWeight * 3)
            ElseIf ItemId = CInt(Item.Oil) Then
                lCostDifference = lCostDifference - (200 + iOwnPopHunger * 4)
            Else
                lTempSearch3Weight = 0

                ' If se1ai is short of credits and this item is needed from others, the code
                ' computes how many units at the sale price would cover the shortfall. For
                ' example, 300 missing at price 60 gives Ceiling(300 / 0.6) = 500 units.
                If AvailableForContracts = True And Not IsNothing(ai.se1ai) AndAlso ai.se1ai.iContractCreditsMissing > 0 Then
                    lContractCreditsMissing = ai.se1ai.iContractCreditsMissing
                    If itemNeedFromOther(ItemId) > 0 And lContractCreditsMissing > 0 Then
                        'need funds to pay for this..
                        lTempSearch3Weight = CInt(Math.Ceiling(ai.se1ai.iContractCreditsMissing / (iItemPrice / 100)))

                    End If
                End If

                ' Outside high-price mode, metal, radio, rare, machines and hitech keep 1.3 times
                ' their need, and all other items keep 3 times their need.
                If Not bWorkShopping = True Then

                    If ItemId = CInt(Item.Metal) Or ItemId = CInt(Item.Radio) Or ItemId = CInt(Item.Rare) Or ItemId = CInt(Item.Machines) Or ItemId = CInt(Item.HiTech) Then
                        lCostDifference = lCostDifference - CInt(itemNeed(ItemId) * 1.3)

                    Else
                        lCostDifference = lCostDifference - (itemNeed(ItemId) * 3)

                    End If


                End If

                If lCostDifference < 0 Then
                    lCostDifference = 0
                End If

                ' The sale may be raised toward the contract unit count, but never past the
                ' surplus before reserves. For example, a surplus of 400, an amount after reserve
                ' of 100 and a contract count of 500 raise the extra to 400, cut it to 300, and
                ' give an amount of 400.
                If lTempSearch3Weight > lCostDifference And lShipyardLimitValue > 0 Then
                    lContractCreditsAvailable = lTempSearch3Weight - lCostDifference

                    If lContractCreditsAvailable + lCostDifference > lShipyardLimitValue Then
                        lContractCreditsAvailable = lShipyardLimitValue - lCostDifference
                    End If
                    If lContractCreditsAvailable < 0 Then lContractCreditsAvailable = 0

                    lCostDifference = lCostDifference + lContractCreditsAvailable

                    lShipyardCurrentMachinesMissing = lContractCreditsAvailable

                End If
            End If


            ' Items flagged during buying are never sold in this pass, whatever their surplus.
            If lHasTradedItem(ItemId) = True Then lCostDifference = 0

            If lCostDifference > 0 And lCost > 0 Then
                ' Only half the computed amount is offered, with CInt rounding halves to even.
                lCostDifference = CInt(lCostDifference / 2)

                lSellWeight = lCostDifference
                iTraderNr = 0
                lIsWeight = 0
                iItemPrice = 0
                iTraderCredits = 0

                iTraderNr = Val(data.StringListObj(slotTraderZones).GetData(0, zoneList.Id(0), 1))

                iItemPrice = CInt(0.75 * Val(data.StringListObj(slotTraderItems).GetData2(0, iTraderNr, 1, ItemId, 7)))
                If bWorkShopping Then
                    ' In high-price mode the price is divided by the multiplier and rounded up, so
                    ' 250 at ×2.5 becomes 100.
                    iItemPrice = CInt(Math.Ceiling(iItemPrice / lTraderSharePercentMulti))
                End If

                sTempLogString = data.StringListObj(slotItemType).GetData(0, ItemId, 1)

                iTraderCredits = Val(data.StringListObj(slotTraders).GetData(0, iTraderNr, 1))

                lIsWeight = CInt(Val(data.StringListObj(slotTraderItems).GetData2(0, iTraderNr, 1, ItemId, 5))) - CInt(Val(data.StringListObj(slotTraderItems).GetData2(0, iTraderNr, 1, ItemId, 3)))

                If iItemPrice > 0 Then

                    'limit to what the trader can pay
                    If bWorkShopping Then
                        If lTraderSharePercentMulti >= 2 Then
                            ' The sale is limited to what the trader can pay with a share of its
                            ' credits: half when the multiplier is 2 or more, a third above 1.1,
                            ' and a quarter outside high-price mode. For example, 4000 trader
                            ' credits at price 100 allow 1000 units. lZone is reused for this
                            ' limit.
                            lZone = CInt(Math.Floor(iTraderCredits / 2 / (iItemPrice / 100)))
                        ElseIf lTraderSharePercentMulti > 1.1F Then
                            lZone = CInt(Math.Floor(iTraderCredits / 3 / (iItemPrice / 100)))
                        End If
                    Else
                        lZone = CInt(Math.Floor(iTraderCredits / 4 / (iItemPrice / 100)))
                    End If


                    If lSellWeight > lZone Then lSellWeight = lZone

                    ' The production surplus is floored at 0 and gains half of the contract extra.
                    ' It bounds sales of consumables below.
                    iProdWeight = itemProduction(ItemId) - itemNeed(ItemId)

                    If iProdWeight < 0 Then
                        iProdWeight = 0
                    End If
                    iProdWeight = iProdWeight + CInt(lShipyardCurrentMachinesMissing / 2)



                    If Not bWorkShopping = True Then
                        ' Outside high-price mode, selling food, oil, ammo, energy or water beyond
                        ' the production surplus is weighted 9 to 1 toward the surplus, then
                        ' capped at 5000 / price + 2 × surplus. For example, a surplus of 50 and
                        ' an amount of 400 give 85, under a cap of 150 at price 100.
                        If ItemId = CInt(Item.Food) Or ItemId = CInt(Item.Oil) Or ItemId = CInt(Item.Ammo) Or ItemId = CInt(Item.Energy) Or ItemId = CInt(Item.Water) Then

                            If lSellWeight > iProdWeight Then

                                lSellWeight = CInt(((iProdWeight * 9) + lSellWeight) / 10)
                                If lSellWeight > CInt(5000 / iItemPrice + (iProdWeight * 2)) Then
                                    lSellWeight = CInt(5000 / iItemPrice + (iProdWeight * 2))
                                End If

                            End If

                        End If
                    End If

                    ' Sales need a price of at least 10. Goods move from the SHQ to the trader's
                    ' stock, and the revenue, rounded up from price × quantity / 100, moves from
                    ' trader credits to the regime.
                    If lSellWeight > 0 And iItemPrice >= 10 Then
                        lIsWeight = Val(data.StringListObj(slotTraderItems).GetData2(0, iTraderNr, 1, ItemId, 3))
                        lIsWeight = lIsWeight + lSellWeight
                        data.StringListObj(slotTraderItems).SetData2(0, iTraderNr, 1, ItemId, 3, lIsWeight, False)

                        data.UnitObj(shqUnitNr).items.list.RemoveWeight(ItemId, lSellWeight, 0, 0, 0, 0, 0, True, False, True)

                        lContractCreditsMissing = CInt(Math.Ceiling(iItemPrice * lSellWeight / 100))


                        iAvailableCredits = iAvailableCredits + lContractCreditsMissing

                        iTraderCredits = iTraderCredits - lContractCreditsMissing

                        data.StringListObj(slotTraders).SetData(0, iTraderNr, 1, iTraderCredits, False)

                        data.StringListObj(slotRegimeKeys).SetData2(0, RegimeId, 1, "credits", 2, iAvailableCredits, False)

                        AI.AddLog("Just sold " & lSellWeight.ToString & "x " & itemName(ItemId) & " and gained " & lContractCreditsMissing.ToString & " credits.")


                        If slotTradeLog > 0 Then

                            ' Sales are logged with type "23", which the purchase scan earlier
                            ' does not match, so sold items are not flagged on a later pass.
                            AI.game.Data.StringListObj(slotTradeLog).AddRowWithData(iTraderNr.ToString, AI.game.Data.Round.ToString, AI.game.Data.Turn.ToString, "23", "", ItemId.ToString, lSellWeight.ToString, lContractCreditsMissing.ToString, zoneList.Id(0).ToString, RegimeId.ToString, "-1", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                        End If

                        'sold for contracts: reduce what is missing
                        If AvailableForContracts = True And lShipyardCurrentMachinesMissing > 0 Then
                            ' Contract sales lower se1ai's missing credits by the revenue, clamped
                            ' at 0. That shared value also decides the random purchase block at
                            ' the start of the next call.
                            lShipyardCurrentMachinesMissing = lShipyardCurrentMachinesMissing - lSellWeight
                            ai.se1ai.iContractCreditsMissing = ai.se1ai.iContractCreditsMissing - lContractCreditsMissing

                            If lShipyardCurrentMachinesMissing < 0 Then
                                lShipyardCurrentMachinesMissing = 0
                            End If
                            If ai.se1ai.iContractCreditsMissing < 0 Then
                                ai.se1ai.iContractCreditsMissing = 0
                            End If
                        End If

                    End If

                End If

            End If


        Next

        ' The closing balance includes all sale revenue and the returned reserve. WriteLog then
        ' stores the whole pass under the same tag.
        AI.AddLog("Credit available = " & iAvailableCredits.ToString)
        AI.WriteLog(sTempLog)

    End Sub

End Class
