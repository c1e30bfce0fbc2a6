' Models three steps of a zone's economy: a population spending credits with the trader of its
' zone on up to three item types; an early public-economy step that moves administrative strain
' and shifts people between population and public workers; and creation of an air command
' headquarters. Both economy routines share state through the HelperEconomyData passed ByRef
' (popCredits, regimeCredits, pop, worker, administrativeStrain) and through game string lists
' addressed by slot fields on it. The buying function returns its totals packed into a
' Coordinate's x, y, penalty, data1 and data2 fields. The public-economy step rebuilds the asset
' presentation list for the zone before reading popPoints and workerPoints from it.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Splits crd evenly across the requested item ids, buys each from the zone's trader, and
    ''' updates trader stock, trader credits, the trade log and the regime's sales-tax income. The
    ''' result carries x = units bought, y = trader goods value (base-price mode only), penalty =
    ''' tax on that value, data1 = base value of goods bought (normal mode only) and data2 = credits
    ''' spent. When deductFromPopCredits is set, hed.popCredits loses the whole requested crd,
    ''' floored at zero, whatever was actually spent. With no trader or no item, it returns early
    ''' with only x and y set to 0.
    ''' </summary>
    Public Function ZoneEconomy_Helper_CreditsBuyTraderItems(ByRef hed As HelperEconomyData, crd As Integer, itm1 As Integer, itm2 As Integer, itm3 As Integer, deductFromPopCredits As Boolean, Optional useBasePriceInstead As Boolean = False) As Coordinate
        Dim loc As Coordinate
        ' Column 1 of the zone's row in the trader zones list names the trader zone; a value below
        ' 1 means the zone has no trader and the function returns at once.
        Dim traderZone As Integer = Val(game.Data.StringListObj(hed.slotTraderZones).GetData(0, hed.zoneId, 1))
        ' Each sales-tax share collected below is appended as a row to this list.
        Dim slTradeTax As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 298, 0, 0)) 'trade tax
        Dim sl As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 251, 0, 0))

        Dim valueWithFoodCount As Integer = hed.privateFood

        Dim valueWithFoodLimit As Integer = hed.orig_privateFood
        Dim creditsLeft As Integer
        Dim creditsUsed As Integer
        Dim bought As Integer
        Dim totalBought As Integer = 0

        Dim traderCredits As Integer
        Dim tradeTaxNeg As Integer
        Dim baseValueCredits As Integer

        Dim traderResources As Integer
        Dim itemCount As Integer
        Dim leftoverCredits As Integer
        Dim creditLimit As Integer
        Dim credits As Integer
        Dim traderTotalCredits As Integer
        Dim itm(2) As Integer

        If traderZone < 1 Then
            loc.x = 0
            loc.y = 0
            Return loc
        End If

        ' Sales tax is read per regime; occupation mode later forces it to 0.
        Dim salesTax As Integer = Val(game.Data.StringListObj(hed.slotRegimeKeys).GetData2(0, hed.regid, 1, "salesTax", 2))

        itm(0) = itm1
        itm(1) = itm2
        itm(2) = itm3
        ' itemCount counts the ids above 0 and is the divisor for each item's share of the budget.
        For i As Integer = 0 To 2
            If itm(i) > 0 Then
                itemCount += 1
            End If
        Next

        traderCredits = 0
        tradeTaxNeg = 0
        baseValueCredits = 0

        If itemCount < 1 Then
            loc.x = 0
            loc.y = 0
            Return loc
        End If

        Dim traderItemsBought As Integer

        Dim tradeTaxNagPart As Integer

        ' credits is what popCredits becomes when deduction is on. For example, popCredits 300 and
        ' crd 500 give -200, clamped to 0.
        creditsLeft = crd
        credits = hed.popCredits - crd
        If credits < 0 Then
            credits = 0
        End If

        If game.Data.Turn = 2 Then
            creditLimit = creditLimit
        End If

        leftoverCredits = 0
        creditsUsed = 0

        For i As Integer = 0 To 2
            Dim itemName As String = ""
            ' crd is reused as this item's cost. It is reset so that an item where nothing is
            ' bought leaves its whole budget as leftover at the end of the loop.
            crd = 0
            If itm(i) < 1 Then Continue For

            ' The per-item budget is an even share, rounded to an integer, plus anything an
            ' earlier item left unspent. With crd 100 and three items the share is 33; if the
            ' first item spends 20, the second gets 33 + 13 = 46.
            creditLimit = creditsLeft / itemCount
            If leftoverCredits > 0 Then
                creditLimit += leftoverCredits
                leftoverCredits = 0
            End If

            itemName = game.Data.StringListObj(hed.slotItemType).GetData(0, itm(i), 1)

            ' Column 2 is the trader's resource stock, column 3 the units the trader bought, and
            ' column 4 serves as the trader's price per 100 units.
            traderResources = Val(game.Data.StringListObj(hed.slotTraderItems).GetData2(0, traderZone, 1, itm(i), 2))
            traderItemsBought = Val(game.Data.StringListObj(hed.slotTraderItems).GetData2(0, traderZone, 1, itm(i), 3))

            Dim traderOwnedQty As Integer = Val(game.Data.StringListObj(hed.slotTraderItems).GetData2(0, traderZone, 1, itm(i), 4))
            Dim baseValue As Integer = Val(game.Data.StringListObj(hed.slotBaseValues).GetData(0, itm(i), 5))
            Dim itemValue As Integer
            Dim basePrice As Integer

            ' The base value is doubled with a floor of 100, so 30 becomes 100 and 80 becomes 160.
            baseValue = baseValue * 2
            If baseValue < 100 Then
                baseValue = 100
            End If

            ' In base-price mode the price is the base value held between a tenth and twice the
            ' trader's column 4 value. The upper bound is applied last, so it wins when the two
            ' bounds conflict: base 160 with trader value 40 gives 80.
            If useBasePriceInstead Then
                itemValue = baseValue
                If itemValue < traderOwnedQty / 10 Then
                    itemValue = traderOwnedQty / 10
                End If

                If itemValue > traderOwnedQty * 2 Then 'Populations don't pay more than x2 the trader value
                    itemValue = traderOwnedQty * 2
                End If
            Else
                itemValue = traderOwnedQty
            End If

            ' Occupation zeroes salesTax for this and every later item, which also removes the tax
            ' counted in the base-price branch below.
            If hed.occupationMode > 0 Then
                salesTax = 0
            End If

            basePrice = itemValue
            ' The markup is only added in normal mode and is rounded up. Price 80 with 10% tax
            ' becomes 88.
            If salesTax > 0 And useBasePriceInstead = False Then
                basePrice += Math.Ceiling(itemValue * salesTax / 100)
            End If

            ' Prices are per 100 units, so units = budget / (price / 100), rounded down. A budget
            ' of 33 at price 88 gives floor(37.5) = 37.
            bought = Math.Floor(creditLimit / (basePrice / 100))

            ' When the trader's column 4 value exceeds three times the price, the quantity is
            ' scaled by the square root of that ratio and never reduced. A value of 240 against
            ' price 20 gives ratio 4, factor 2, so 37 becomes 74.
            If useBasePriceInstead Then
                If traderOwnedQty > itemValue * 3 And itemValue > 0 Then
                    Dim mod_ As Single = traderOwnedQty / (itemValue * 3)
                    mod_ = Math.Sqrt(mod_)

                    Dim bought2 As Integer = Math.Ceiling(bought * mod_)
                    If bought2 > bought Then
                        bought = bought2
                    End If
                End If
            End If

            ' With 30 in resources and 10 bought by the trader, at most 10 units are taken.
            If bought > (traderResources + traderItemsBought) / 4 Then 'prevent buying more than 25% of what trader has, like this a pop should only trade instead of buy when the trader has enough of needed items in good amounts
                bought = (traderResources + traderItemsBought) / 4
            End If

            If bought > 0 Then
                ' The cost is rounded up. The tax part is the markup over itemValue; in base-price
                ' mode basePrice equals itemValue, so it is 0.
                crd = Math.Ceiling(bought * basePrice / 100)
                tradeTaxNagPart = Math.Ceiling(bought * (basePrice - itemValue) / 100) ' salesTax

                If useBasePriceInstead Then 'Pick up trade goods
                    If game.Data.Turn = 2 Then
                        creditLimit = creditLimit
                    End If

                    ' The goods are valued at the trader's column 4 price, then compressed in
                    ' bands measured against the cost: above 2x cost only 85% of the excess is
                    ' kept, above 4x 70%, and so on, with a hard cap at 14x. Cost 10 with value 30
                    ' gives 20 + 10 * 0.85 = 28.5, stored as 28.
                    Dim mod__ As Integer = bought * (traderOwnedQty / 100)
                    If mod__ > crd * 2 Then
                        mod__ = crd * 2 + ((mod__ - crd * 2) * 0.85)
                    End If
                    If mod__ > crd * 4 Then
                        mod__ = crd * 4 + ((mod__ - crd * 4) * 0.7)
                    End If
                    If mod__ > crd * 6 Then
                        mod__ = crd * 6 + ((mod__ - crd * 6) * 0.55)
                    End If
                    If mod__ > crd * 8 Then
                        mod__ = crd * 8 + ((mod__ - crd * 8) * 0.4)
                    End If
                    If mod__ > crd * 10 Then
                        mod__ = crd * 10 + ((mod__ - crd * 10) * 0.25)
                    End If
                    If mod__ > crd * 12 Then
                        mod__ = crd * 12 + ((mod__ - crd * 12) * 0.1)
                    End If
                    If mod__ > crd * 14 Then
                        mod__ = crd * 14
                    End If
                    traderCredits += mod__

                    ' The regime's tax on that goods value is added to the penalty total only
                    ' while salesTax is positive.
                    Dim tradeTaxNeg2 As Integer = CInt(mod__ * salesTax / 100)
                    If salesTax > 0 Then
                        tradeTaxNeg += tradeTaxNeg2
                    End If

                    ' At Designer 251 or above, the unit count is halved and rounded up after the
                    ' cost has been fixed. The logged count, the stock reduction and totalBought
                    ' use the halved number, while the cost stays the same; 7 units become 4.
                    If CInt(Val(game.Data.Designer)) >= 251 Then
                        bought = Math.Ceiling(bought / 2)
                    End If

                    Helper_ZoneLog(hed.zoneId, "Population bought " & bought.ToString & " special " & itemName & " and services with traders for " & crd.ToString & " credits.", LogType.PrivateEconomy, -1, 0)

                Else
                    If CInt(Val(game.Data.Designer)) >= 251 Then
                        bought = Math.Ceiling(bought / 2)
                    End If

                    Helper_ZoneLog(hed.zoneId, "Population bought " & bought.ToString & " special " & itemName & " and services with traders for " & crd.ToString & " credits. SalesTax part: " & tradeTaxNagPart.ToString, LogType.PrivateEconomy, -1, 0)
                    ' This sum uses the doubled, floored base value, not the price paid.
                    baseValueCredits += CInt(bought * baseValue / 100)
                End If

                ' Units come out of the trader's bought stock first and then out of resources,
                ' with both floored at 0. Buying 12 with 5 bought and 30 in resources leaves 0 and
                ' 23.
                If bought > traderItemsBought Then
                    traderResources -= bought - traderItemsBought
                    If traderResources < 0 Then
                        traderResources = 0
                    End If
                    traderItemsBought = 0
                Else
                    traderItemsBought -= bought
                    If traderItemsBought < 0 Then
                        traderItemsBought = 0
                    End If
                End If
                creditsUsed += crd
                totalBought += bought

                game.Data.StringListObj(hed.slotTraderItems).SetData2(0, traderZone, 1, itm(i), 2, traderResources, False)
                game.Data.StringListObj(hed.slotTraderItems).SetData2(0, traderZone, 1, itm(i), 3, traderItemsBought, False)

                ' The trader's credit total in the traders list grows by the full cost, markup
                ' included. The trade-log row is only written when a trade log slot is set.
                traderTotalCredits = Val(game.Data.StringListObj(hed.slotTraders).GetData(0, traderZone, 1))
                traderTotalCredits += crd
                If hed.slotTradeLog > 0 Then
                    game.Data.StringListObj(hed.slotTradeLog).AddRowWithData(traderZone.ToString, game.Data.Round.ToString, game.Data.Turn.ToString, "22", "", itm(i).ToString, bought.ToString, crd.ToString, hed.zoneId.ToString, hed.regid.ToString, "-1", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                End If

                game.Data.StringListObj(hed.slotTraders).SetData(0, traderZone, 1, traderTotalCredits, False)

                ' The markup share goes to the regime's credits and is recorded as a row in the
                ' trade tax list.
                If tradeTaxNagPart > 0 Then
                    hed.regimeCredits += tradeTaxNagPart
                    game.Data.StringListObj(slTradeTax).AddRowWithData(hed.regid.ToString, 1.ToString, hed.zoneId.ToString, itm(i).ToString, tradeTaxNagPart.ToString)
                End If
            End If

            ' Any unspent part of this item's budget carries into the next item's limit; after the
            ' last item it stays in leftoverCredits.
            If crd < creditLimit Then
                leftoverCredits += creditLimit - crd
            End If

        Next

        If leftoverCredits > 0 Then
            traderTotalCredits = Val(game.Data.StringListObj(hed.slotTraders).GetData(0, traderZone, 1))
            traderTotalCredits += leftoverCredits
            If hed.slotTradeLog > 0 Then
                game.Data.StringListObj(hed.slotTradeLog).AddRowWithData(traderZone.ToString, game.Data.Round.ToString, game.Data.Turn.ToString, "29", "", 0.ToString, 0.ToString, leftoverCredits.ToString, hed.zoneId.ToString, hed.regid.ToString, "-1", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
            End If
            game.Data.StringListObj(hed.slotTraders).SetData(0, traderZone, 1, traderTotalCredits, False)
        End If

        If deductFromPopCredits Then
            hed.popCredits = credits
        End If

        ' Results are packed into the Coordinate fields for the caller.
        loc.x = totalBought
        loc.y = traderCredits
        loc.penalty = tradeTaxNeg
        loc.data1 = baseValueCredits
        loc.data2 = creditsUsed
        Return loc
    End Function

    ''' <summary>
    ''' Reads the zone's orders, sums population points from a freshly built asset presentation, and
    ''' for regtype 1 moves administrativeStrain toward a governor rating derived from nearby
    ''' assets. It then sets a target worker count from intStrain. Human regimes lose workers
    ''' through unhappiness and exposure losses. Excess workers are then cut, or missing workers are
    ''' hired from the population, and hed.workerPoints ends equal to hed.worker.
    ''' </summary>
    Public Sub ZoneEconomy_EarlyPublicEconomy(ByRef hed As HelperEconomyData, datalib As String)
        Dim hasAirOHQ As Integer
        Dim hasMinSF As Integer
        Dim extStrain As Integer
        Dim intStrain As Integer
        Dim intStrainEffective As Integer
        Dim minWorkers As Integer
        Dim resignChance As Integer
        Dim ratio As Integer
        Dim unrest As Integer
        Dim workerPayday As Integer
        Dim dispCount As Integer
        Dim maxStrain As Integer

        Dim defaultChanceToResign As Integer
        Dim dispProtection As Integer

        Dim popFactor As Integer
        Dim popChange As Integer
        Dim popPenalty As Single
        Dim dispModifier As Single

        ' This is private credit growth times 10 per population point, rounded to an integer; it
        ' later throttles hiring. Growth 50 with pop 100 gives 5.
        Dim popFactor2 As Integer = hed.privateCreditsGrowth * 10 / hed.pop

        ' Columns 2 to 9 of the zone's row in the zone orders list hold the per-zone settings read
        ' here.
        hasAirOHQ = Val(game.Data.StringListObj(hed.slotZoneOrders).GetData(0, hed.zoneId, 2))
        hasMinSF = Val(game.Data.StringListObj(hed.slotZoneOrders).GetData(0, hed.zoneId, 3))
        extStrain = Val(game.Data.StringListObj(hed.slotZoneOrders).GetData(0, hed.zoneId, 4))
        intStrain = Val(game.Data.StringListObj(hed.slotZoneOrders).GetData(0, hed.zoneId, 5))
        minWorkers = Val(game.Data.StringListObj(hed.slotZoneOrders).GetData(0, hed.zoneId, 6))
        resignChance = Val(game.Data.StringListObj(hed.slotZoneOrders).GetData(0, hed.zoneId, 7))
        ratio = Val(game.Data.StringListObj(hed.slotZoneOrders).GetData(0, hed.zoneId, 8))
        unrest = Val(game.Data.StringListObj(hed.slotZoneOrders).GetData(0, hed.zoneId, 9))

        Dim dangerTolerance As Integer

        If game.Data.Turn = 2 Then
            dangerTolerance = dangerTolerance
        End If

        ' The presentation list is rebuilt for this zone, so both scans of slotAssetPresentation
        ' below must come after this call.
        Call ExecMakeAssetPresentation(datalib, 0, -1, hed.zoneId, "", False, False, False, False, False, False, False, Nothing, Nothing, False, False, False)

        Dim totalPopPoints As Integer

        Dim j As Integer
        ' Every popPoints row adds the value in its column 3.
        For j = 0 To game.Data.StringListObj(hed.slotAssetPresentation).Length
            If game.Data.StringListObj(hed.slotAssetPresentation).Data(j, 1) = "popPoints" Then
                totalPopPoints += CInt(Val(game.Data.StringListObj(hed.slotAssetPresentation).Data(j, 3)))
            End If
        Next

        If hed.regtype = 1 Then
            Dim governorKeys As Integer
            Dim bestGovernorRating As Integer = 0
            Dim govRating As Integer 'Proximity from gov
            Dim bestLeaderScore As Integer = 0
            Dim farLeaderScore As Integer = 0
            Dim leaderScore As Integer
            Dim unitType As Integer
            Dim unitSize As Integer

            dispProtection = 0

            ' The governor's influence radius is 6, or 12 when the leader feat list holds feat 931
            ' for the governor's character.
            Dim maxDistance As Integer = 6
            If game.Data.StringListObj(hed.slotLeaderFeat).FindRow2(0, hed.governorCharId, 1, 931) > -1 Then 'Governor can extend influence
                maxDistance = 12
            End If

            If hed.locNr > -1 Then

                For j = 0 To game.Data.StringListObj(hed.slotAssets).Length

                    Dim isZoneOfAssetInfluence As Boolean = False

                    ' An asset counts when it is in this zone and is assigned here or unassigned
                    ' (column 14 below 1), or when it is in another zone but assigned here.
                    If CInt(Val(game.Data.StringListObj(hed.slotAssets).Data(j, 0))) = hed.zoneId Then
                        'Zone of asset is hed.zoneid
                        If CInt(Val(game.Data.StringListObj(hed.slotAssets).Data(j, 14))) = hed.zoneId Or CInt(Val(game.Data.StringListObj(hed.slotAssets).Data(j, 14))) < 1 Then
                            'Asset assigned to this zone => Include
                            isZoneOfAssetInfluence = True
                        End If
                    ElseIf CInt(Val(game.Data.StringListObj(hed.slotAssets).Data(j, 14))) = hed.zoneId Then
                        'Zone of asset is another zone id
                        isZoneOfAssetInfluence = True
                    End If

                    If isZoneOfAssetInfluence = True Then
                        unitType = Val(game.Data.StringListObj(hed.slotAssets).Data(j, 1))
                        leaderScore = Val(game.Data.StringListObj(hed.slotAssetTypes).GetData(0, unitType, 2))
                        unitSize = Val(game.Data.StringListObj(hed.slotAssetTypes).GetData(0, unitType, 5))
                        governorKeys = Val(game.Data.StringListObj(hed.slotAssets).Data(j, 11))
                        dispCount = Val(game.Data.StringListObj(hed.slotAssets).Data(j, 8))

                        Dim xx As Integer = Val(game.Data.StringListObj(hed.slotAssets).Data(j, 3))
                        Dim yy As Integer = Val(game.Data.StringListObj(hed.slotAssets).Data(j, 4))
                        ' Distance from the asset to the zone's location, used to compare against
                        ' the influence radius.
                        govRating = game.HandyFunctionsObj.Distance(xx, yy, 0, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, 0, 99)

                        ' Only assets with a column 8 count below 1 contribute. A far asset adds
                        ' (distance - radius) / radius * leaderScore * keys; a near one adds
                        ' leaderScore * keys to the near score. With radius 6, distance 9, score 2
                        ' and keys 50, the far term is 3/6 * 2 * 50 = 50.
                        If dispCount < 1 Then
                            If govRating > maxDistance Then
                                bestGovernorRating += CInt(Math.Max(govRating - maxDistance, 0) / maxDistance * 100 * Math.Max(leaderScore, 1) * governorKeys / 100) 'rating gets worse for every additional distance
                                farLeaderScore += Math.Max(leaderScore, 1)
                            Else
                                bestLeaderScore += CInt(100 * Math.Max(leaderScore, 1) * governorKeys / 100)
                                dispProtection += Math.Max(leaderScore, 1)
                            End If
                        End If
                    End If
                Next
            End If

            ' With near assets, the rating is 200 * far penalty / near score, capped at 100:
            ' penalty 50 against near score 100 gives 100. If only far assets exist, the rating is
            ' 100; with none it is 0.
            If dispProtection > 0 Then
                govRating = ((bestGovernorRating * 200) / Math.Max(1, bestLeaderScore))
                If govRating > 100 Then
                    govRating = 100
                End If

            ElseIf farLeaderScore > 0 Then
                govRating = 100

            Else
                govRating = 0

            End If

            If hed.administrativeStrain = 11 Then
                govRating = govRating
            End If

            If govRating > 100 Then
                govRating = 100
            End If

            ' Strain moves toward the rating without overshooting. It rises by a tenth of the gap
            ' (at least 1) or falls by a fifth (at least 2). Strain 20 toward rating 100 gives 28;
            ' strain 50 toward 0 gives 40.
            If govRating > hed.administrativeStrain Then
                hed.administrativeStrain += Math.Max(1, CInt((govRating - hed.administrativeStrain) / 10))

                If hed.administrativeStrain > govRating Then
                    hed.administrativeStrain = govRating
                End If

            ElseIf govRating < hed.administrativeStrain Then
                hed.administrativeStrain -= Math.Max(2, CInt((hed.administrativeStrain - govRating) / 5))

                If govRating > hed.administrativeStrain Then
                    hed.administrativeStrain = govRating
                End If
            End If

        Else
            hed.administrativeStrain = 0
        End If

        Dim workerPoints As Integer

        ' Unlike popPoints this is not summed: the last workerPoints row found sets the value.
        For j = 0 To game.Data.StringListObj(hed.slotAssetPresentation).Length
            If game.Data.StringListObj(hed.slotAssetPresentation).Data(j, 1) = "workerPoints" Then
                workerPoints = Val(game.Data.StringListObj(hed.slotAssetPresentation).Data(j, 3))
            End If
        Next

        Dim targetWorkerCount As Integer

        ' intStrain of 1 or less targets the presented worker points, 2 or 3 targets minWorkers,
        ' and higher values leave the target at 0.
        If intStrain <= 1 Then
            targetWorkerCount = workerPoints

        ElseIf intStrain <= 3 Then
            targetWorkerCount = minWorkers

        End If

        popChange = 0 'decide on this elsewhere
        ' maxStrain is reused here as the percentage of population not covered by pop points,
        ' capped at 100. Pop 100 with 60 points gives 100 * 40 / 101, stored as 40.
        maxStrain = Math.Min(100, CInt(100 * (Math.Max(0, hed.pop - totalPopPoints) / (1 + hed.pop))))

        popPenalty = 1
        dispModifier = 1

        If maxStrain > 0 Then
            ' popPenalty falls linearly to 0 at a strain of 25; dispModifier becomes 1 + CInt(2 *
            ' strain / 25), capped at 3. A strain of 10 gives a penalty of 0.6 and a modifier of
            ' 2.
            popPenalty = Math.Max(0.0F, 1.0F - CSng(maxStrain / 25))

            dispModifier += CInt(2 * CSng(maxStrain / 25))

            If dispModifier > 3 Then
                dispModifier = 3

            End If

        End If

        ' The penalty is scaled by the population's share of pop plus workers: pop 300 with 100
        ' workers gives a factor of 0.75.
        If hed.worker > 0 Then
            popPenalty *= hed.pop / (hed.worker + hed.pop)

        End If

        ' Worker departures are only computed for non-AI regimes.
        If game.Data.RegimeObj(hed.reg).AI = False Then

            ' Smaller exposure losses relative to the workforce give smaller departure bases. No
            ' loss, or a loss of at least a sixth of the workers, gives 0. With 200 workers, a
            ' loss of 3 is below 200/50 but not below 200/100, giving 10.
            If hed.tempExposureWorkerLoss > 0 Then
                If hed.tempExposureWorkerLoss < hed.worker / 100 Then
                    defaultChanceToResign = hed.worker * 0.025

                ElseIf hed.tempExposureWorkerLoss < hed.worker / 50 Then
                    defaultChanceToResign = hed.worker * 0.05

                ElseIf hed.tempExposureWorkerLoss < hed.worker / 30 Then
                    defaultChanceToResign = hed.worker * 0.1

                ElseIf hed.tempExposureWorkerLoss < hed.worker / 15 Then
                    defaultChanceToResign = hed.worker * 0.2

                ElseIf hed.tempExposureWorkerLoss < hed.worker / 6 Then
                    defaultChanceToResign = hed.worker * 0.3

                Else
                    defaultChanceToResign = 0
                End If
            Else
                defaultChanceToResign = 0
            End If

            popFactor = 0

            ' Only when workers are at most 66 happy and less happy than the population. Half the
            ' happiness gap, rounded up, is taken as a percent of workers, then scaled by
            ' popPenalty. A gap of 20 with 150 workers and a penalty of 0.6 gives 10% of 150 = 15,
            ' then 9.
            If hed.workerHapiness <= 66 And hed.popHapiness > hed.workerHapiness And hed.worker > 0 Then
                popChange = hed.popHapiness - hed.workerHapiness
                popChange = Math.Ceiling(popChange / 2)
                popFactor = Math.Ceiling(hed.worker * popChange / 100)
                popFactor = Math.Floor(popFactor * popPenalty)
                If popFactor > hed.worker Then
                    popFactor = hed.worker
                End If
            End If

            Dim str As String = ""

            ' Housing cuts happiness departures by up to 6.25%, scaled by the housing modifier
            ' over 100 and capped at 1. The note reports the change as a percent of the old value:
            ' 40 departures with modifier 100 lose CInt(2.5) = 2, shown as -5%.
            If hed.workerHousingMod > 0 Then

                Dim housingFactor As Single = Math.Min(1, hed.workerHousingMod / 100)

                Dim oldFactor As Integer = popFactor
                If popFactor > 0 Then
                    popFactor -= CInt(popFactor * 0.0625 * housingFactor)
                End If

                Dim correction As Integer = popFactor - oldFactor

                If correction <> 0 Then
                    correction = (correction * 100) / oldFactor   'correction becomes % modifier from housing bonus/penalty
                    str = "Housing gave "
                    If correction > 0 Then
                        str &= "+"
                    End If
                    str = str & correction.ToString & "% modifier. "
                End If

            End If

            ' Exposure departures are added after the housing cut, so housing never reduces them.
            popFactor += defaultChanceToResign

            ' This law divides all departures by 3, and the integer conversion rounds the result.
            If game.EventRelatedObj.Helper_HasLaw(214, hed.regid) = True Then
                Dim lawName As String = game.EventRelatedObj.republicaObj.Helper_GetLawName(214)
                popFactor = popFactor / 3
                str = str & lawName & " divided departures by 3. "
            End If

            ' Departing workers return to the population. The log shows counts in hundreds by
            ' appending "00" to the number.
            If popFactor > 0 Then
                If popFactor > hed.worker Then
                    popFactor = hed.worker
                End If

                hed.worker -= popFactor
                hed.pop += popFactor
                Helper_ZoneLog(hed.zoneId, popFactor.ToString & "00 workers left you to seek their happiness elsewhere. " & str, LogType.PublicEconomy, LogType.WorkerChange, -1, 0)
                Helper_ZoneLog(hed.zoneId, "Population increased with " & popFactor.ToString & "00 because of workers leaving pubic employment. ", LogType.PrivateEconomy, LogType.PopChange, -1, 0)
            End If

        End If

        If game.Data.Turn = 2 Then
            hasAirOHQ = hasAirOHQ
        End If

        ' From round 2, and only when intStrain is at most 0 or exactly 2, excess workers are cut.
        ' Up to 10% of the workforce plus 2 is removed, never going below the target: 50 workers
        ' with a target of 30 lose 7.
        If game.Data.Round > 1 AndAlso hed.worker > targetWorkerCount AndAlso (intStrain <= 0 Or intStrain = 2) Then
            ' Remove worker if already employed
            Dim workers2ChangePartA As Integer = hed.worker * 0.1
            workers2ChangePartA += 2

            Dim x As Integer = hed.worker
            popFactor = Math.Min(workers2ChangePartA, hed.worker - targetWorkerCount)
            hed.worker -= popFactor  'Takes away jobs to public economy
            If hed.worker < 0 Then
                hed.worker = 0
            End If

            hed.pop += popFactor
            ' maxStrain is reused as the change in worker count for the log lines.
            maxStrain = hed.worker - x
            If maxStrain < 0 Then
                Helper_ZoneLog(hed.zoneId, "Workforce decreased with " & (Math.Abs(maxStrain)).ToString & "00 workers due to cancellation of their jobs. ", LogType.PublicEconomy, LogType.WorkerChange, -1, 0)
            End If

            If maxStrain < 0 Then
                Helper_ZoneLog(hed.zoneId, "Population increased with " & (Math.Abs(maxStrain)).ToString & "00 due to cancellation of workers jobs. ", LogType.PrivateEconomy, LogType.PopChange, -1, 0)
            End If

        End If

        ' Hiring starts at 5% of the population, doubled by the same law checked above, then
        ' multiplied by dispModifier.
        If hed.worker < targetWorkerCount Then
            ' Employ 5% of population as workers to public economy
            Dim workersToHire As Integer = hed.pop * 0.05

            If game.EventRelatedObj.Helper_HasLaw(214, hed.regid) Then 'Recruitment drafts
                workersToHire *= 2
            End If

            workersToHire = workersToHire * dispModifier

            Dim happiness As Integer = hed.workerHapiness

            ' This minimum of 1 is applied before the happiness scaling for human regimes, so that
            ' scaling can bring it back to 0: 1 * 50 / 100 = 0.5 converts to 0.
            If hed.pop > 0 And workersToHire < 1 Then
                workersToHire = 1 'Always at least take a worker if population exists
            End If

            If game.Data.RegimeObj(hed.reg).AI = False Then

                workersToHire = workersToHire * hed.popHapiness / 100

                If hed.worker > 0 Then
                    workersToHire = workersToHire * hed.workerHapiness / 100
                End If

            End If

            If game.Data.RegimeObj(hed.reg).AI = False Then
                ' For human regimes hiring is also scaled by min(1, (hasAirOHQ + 5) / (popFactor2
                ' + 1)); hasAirOHQ 0 with popFactor2 9 halves it.
                workersToHire = workersToHire * Math.Min(1, (hasAirOHQ + 5) / (popFactor2 + 1))
            End If

            ' A housing modifier adds up to three times the hire count, so hiring can quadruple at
            ' a modifier of 100 or more.
            If hed.workerHousingMod > 0 Then
                Dim mod_ As Single = Math.Min(1, hed.workerHousingMod / 100)
                workersToHire += CInt(workersToHire * mod_ * 3)
            End If

            ' Hires are capped by the population here and by the remaining gap to the target on
            ' the next step.
            If workersToHire > hed.pop Then
                workersToHire = hed.pop
            End If

            Dim x As Integer = hed.worker

            'Employ municipal worker
            popFactor = Math.Min(targetWorkerCount - hed.worker, workersToHire)
            hed.worker += popFactor
            hed.pop -= popFactor
            maxStrain = hed.worker - x

            If maxStrain > 0 Then
                Helper_ZoneLog(hed.zoneId, "Workforce increased with " & maxStrain.ToString & "00 workers due to taking workers from population. ", LogType.PublicEconomy, LogType.WorkerChange, -1, 0)
            End If

            If maxStrain > 0 Then
                Helper_ZoneLog(hed.zoneId, "Population decreased with " & maxStrain.ToString & "00 population due to taking workers from population. ", LogType.PrivateEconomy, LogType.PopChange, -1, 0)
            End If

            ' Worker happiness is compared with the value captured before hiring.
            maxStrain = hed.workerHapiness - happiness
            If maxStrain > 0 Then
                Helper_ZoneLog(hed.zoneId, "Worker happiness increased with " & maxStrain.ToString & " pts due to higher morale of newly hireds from population.", LogType.PublicEconomy, LogType.WorkerHapinessChange, -1, 0)
            End If

            If maxStrain < 0 Then
                Helper_ZoneLog(hed.zoneId, "Worker happiness decreased with " & maxStrain.ToString & " pts due to lower morale of newly hireds from population.", LogType.PublicEconomy, LogType.WorkerHapinessChange, -1, 0)
            End If

        End If

        ' The final worker count becomes the zone's worker points.
        hed.workerPoints = hed.worker

    End Sub

    ''' <summary>
    ''' Increments the regime's air command counter and builds an ordinal name from it. It then
    ''' creates an unplaced unit whose PreDef number becomes the historical unit's sub part, the OHQ
    ''' historical unit itself, and a map unit at x, y linked to it. When a suitable subformation
    ''' type is found, each of the two units gets three of it. Returns the index of the map unit.
    ''' </summary>
    Public Function Helper_AddAirOHQ(regNr As Integer, x As Integer, y As Integer) As Integer
        Dim unitNr As Integer
        Dim sfNr As Integer
        Dim newHisUnitNr As Integer

        Dim sl_AirOHQData As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 210, 0, 0))  'airOHQCreationCount

        ' The counter is kept per regime id, and the new air command takes the next number.
        Dim qty As Integer = Val(game.Data.StringListObj(sl_AirOHQData).GetData2(0, game.Data.RegimeObj(regNr).id, 1, "airOHQCreationCount", 2))
        qty += 1

        ' The last digit selects st, nd or rd, and the last two digits exclude 11 to 13. So 21
        ' becomes "21st" and 112 becomes "112th".
        Dim modTest1 As Integer = (qty + 10) Mod 10
        Dim modTest2 As Integer = (qty + 100) Mod 100
        Dim suffix As String
        Dim character As Integer

        Dim ln As String = Trim(Str(qty))

        If modTest1 = 1 And modTest2 <> 11 Then
            suffix = "st"
        ElseIf modTest1 = 2 And modTest2 <> 12 Then
            suffix = "nd"
        ElseIf modTest1 = 3 And modTest2 <> 13 Then
            suffix = "rd"
        Else
            suffix = "th"
        End If
        ln += suffix

        ' The incremented count is stored back before any unit is created.
        game.Data.StringListObj(sl_AirOHQData).SetData2(0, game.Data.RegimeObj(regNr).id, 1, "airOHQCreationCount", 2, qty, True)

        ' The count is saved here because qty is reused in the loop below as a subformation type
        ' index.
        character = qty

        ' This first unit is created at -1, -1, and its PreDef number is used as SubParts(0) of
        ' the historical unit below.
        game.Data.AddUnit(-1, -1, 0)
        unitNr = game.Data.UnitCounter
        game.Data.UnitObj(unitNr).PreDef = game.HandyFunctionsObj.GetNextPreDefNr
        game.Data.UnitObj(unitNr).Regime = regNr
        game.Data.UnitObj(unitNr).IsHQ = True

        Dim sl_sf_qty As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 143, 0, 0)) '143 = sf_qty
        ' The regime's column 2 value in the sf_qty list is used only to pick the people for the
        ' new subformations.
        Dim originalSFTypeNr As Integer = Val(game.Data.StringListObj(sl_sf_qty).GetData(0, game.Data.RegimeObj(regNr).id, 2))


        Dim sl_sf_codes As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 299, 0, 0)) '299 = sf_codes

        Dim sl_historicalSF As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 228, 0, 0)) '228 = presetHisSF

        Dim sfPeople As Integer = Helper_GetPeople(originalSFTypeNr, PeopleType.Green, False, -1)

        Dim baseAirLandType As Integer = -1
        Dim fightersType As Integer = -1

        ' Scans preset historical subformations owned by the regime and on MTOE that have a type
        ' id in column 5. The first such type is kept as a fallback. The loop stops at the first
        ' type whose sf_codes entry for the regime is not 1.
        For j As Integer = 0 To game.Data.StringListObj(sl_historicalSF).Length
            If CInt(Val(game.Data.StringListObj(sl_historicalSF).Data(j, 2))) = game.Data.RegimeObj(regNr).id Then 'If player is the owner regime of the historical SF
                If CInt(Val(game.Data.StringListObj(sl_historicalSF).Data(j, 1))) = 1 Then 'Is on MTOE
                    If CInt(Val(game.Data.StringListObj(sl_historicalSF).Data(j, 5))) > 0 Then 'If type1 > 0
                        If fightersType = -1 Then
                            fightersType = game.HandyFunctionsObj.GetSFTypeByID(CInt(Val(game.Data.StringListObj(sl_historicalSF).Data(j, 5))))
                        End If
                        qty = game.HandyFunctionsObj.GetSFTypeByID(CInt(Val(game.Data.StringListObj(sl_historicalSF).Data(j, 5))))
                        If CInt(Val(game.Data.StringListObj(sl_sf_codes).GetData2(0, game.Data.SFTypeObj(qty).Id, 1, game.Data.RegimeObj(regNr).id, 2))) <> 1 Then
                            baseAirLandType = qty
                            Exit For
                        End If
                    End If

                End If
            End If
        Next
        If baseAirLandType = -1 Then
            baseAirLandType = fightersType
        End If
        ' The unplaced unit gets three of the chosen type, with the people found above.
        If baseAirLandType > -1 Then
            game.Data.AddSF(unitNr)
            sfNr = game.Data.SFCounter
            game.Data.SFObj(sfNr).Type = baseAirLandType
            game.Data.SFObj(sfNr).Qty = 3
            game.Data.SFObj(sfNr).People = sfPeople
        End If

        game.Data.AddHistoricalUnit()
        newHisUnitNr = game.Data.HistoricalUnitCounter
        game.Data.HistoricalUnitObj(newHisUnitNr).Name = ln & "  Air Command"
        game.Data.HistoricalUnitObj(newHisUnitNr).Model = False
        game.Data.HistoricalUnitObj(newHisUnitNr).ModelMaster = -1
        game.Data.HistoricalUnitObj(newHisUnitNr).People = 0
        game.Data.HistoricalUnitObj(newHisUnitNr).TempVar1 = 1 'This means that the unit is an air command
        game.Data.HistoricalUnitObj(newHisUnitNr).TempRegime = regNr
        game.Data.HistoricalUnitObj(newHisUnitNr).SmallGfx = -1
        game.Data.HistoricalUnitObj(newHisUnitNr).Type = tHistUnitType.OHQ
        ' The counter string uses the plain count, without the ordinal suffix.
        game.Data.HistoricalUnitObj(newHisUnitNr).CounterString = "Air." & character.ToString
        game.Data.HistoricalUnitObj(newHisUnitNr).StartSize = 0
        game.Data.HistoricalUnitObj(newHisUnitNr).SubParts(0) = game.Data.UnitObj(unitNr).PreDef
        game.Data.HistoricalUnitObj(newHisUnitNr).SetHisVarValue(71, 50) 'Morale
        game.Data.HistoricalUnitObj(newHisUnitNr).SetHisVarValue(72, 10) 'Readiness

        ' The returned unit is this placed one, linked to the historical unit created above.
        game.Data.AddUnit(x, y, 0)
        unitNr = game.Data.UnitCounter
        game.Data.UnitObj(unitNr).Regime = regNr
        game.Data.UnitObj(unitNr).Historical = newHisUnitNr
        game.Data.UnitObj(unitNr).SupplyConsume = 100
        game.Data.UnitObj(unitNr).Name = ln & " Air Command"
        game.Data.UnitObj(unitNr).IsHQ = True

        ' The placed unit's subformation also gets explicit morale, readiness, experience, action
        ' points and move type.
        If baseAirLandType > -1 Then
            game.Data.AddSF(unitNr)
            sfNr = game.Data.SFCounter
            game.Data.SFObj(sfNr).Type = baseAirLandType
            game.Data.SFObj(sfNr).Qty = 3
            game.Data.SFObj(sfNr).People = sfPeople
            game.Data.SFObj(sfNr).Mor = 50
            game.Data.SFObj(sfNr).Xp = 0
            game.Data.SFObj(sfNr).Rdn = 50
            game.Data.SFObj(sfNr).Ap = 0
            game.Data.SFObj(sfNr).MoveType = -1
        End If

        Return unitNr
    End Function

End Class
