' Prices a leader's sale of goods from an asset and books the proceeds into that leader's
' financial stats, then later folds those proceeds into a smoothed wealth figure.
' Helper_GetSSFsellItemEffect first tries a capped SSF rebate for item types 8, 10 and 15, or a
' credit donation. Otherwise it sells to the Traders of the zone's trade zone, limited by their
' credits and remaining room, and falls back to a dump price. Every credited sale is added to
' leader columns 40 and 41. DowealthStats_WealthGainCalc blends column 41 into the average in
' column 43 and then zeroes 41, so proceeds booked after a run count toward the next run.
Option Strict Off
Option Explicit On

Partial Public Class RepublicaClass

    ''' <summary>
    ''' Returns the credits the sale earns. As side effects it writes leader logs and leader columns
    ''' 40 and 41, and on a Trader sale it also writes the trade zone's bought quantity and Trader
    ''' credit pool. With zoneKey popCredits it returns qty. With an item type of 0 or less and any
    ''' other key it returns 0 and writes nothing. Prices read from column 7 of the by-item trade
    ''' list are in hundredths of a credit, so 250 means 2.50 Cr.
    ''' </summary>
    Public Function Helper_GetSSFsellItemEffect(ByVal assetId As Integer, ByVal zoneId As Integer, ByVal leaderId As Integer, ByVal itemType As Integer, ByVal zoneKey As String, ByVal qty As Integer, ByVal ssfEffect As Boolean) As Integer
        'Get rebate to SSF from sale of surplus Military Produced items
        Dim assetName, cs, itemName As String
        Dim boughtQty, buyPrice, itemId, sellPrice, ssfCost, sumCost, sumQty As Integer
        Dim militaryChecked As Boolean

        'initialise
        cs = "SE_Data"
        Dim se_politics = "SE_Politics"
        Dim sl_name As Integer

        'get zone supply and demand for item related to specified zone
        Dim slguid_tradeZoneDemandSupplyAllZones As Integer = game.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Trade", 253, 0, 0))
        Dim slguid_tradeZoneDemandSupplyByItem As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Trade", 254, 0, 0))
        Dim sl_tradeItemAmounts As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Trade", 252, 0, 0))
        Dim sl_itemList As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(cs, 149, 0, 0))
        Dim sl_data As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(cs, 400, 0, 0))
        Dim sl_leader As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 196, 0, 0))
        ' leaderPolicy is only written into the trade data row further down.
        Dim leaderPolicy As Integer = CInt(Val(game.Data.StringListObj(sl_leader).GetData(0, leaderId, 5)))
        Dim sl_asset As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(cs, 148, 0, 0))
        Dim sl_stringName As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(cs, 144, 0, 0))
        Dim sl_zoneData As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(cs, 289, 0, 0))
        Dim sl_constants As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(cs, 156, 0, 0))
        Dim sl_info As Integer


        'item type provided only for pop crops MODIFIER
        If zoneKey = "privateMetal" Then itemType = 2
        If zoneKey = "privateWater" Then itemType = 5
        If zoneKey = "privateOil" Then itemType = 1
        If zoneKey = "privateRare" Then itemType = 3
        If zoneKey = "privateFood" Then itemType = 7


        'initialise
        Helper_GetSSFsellItemEffect = 0
        militaryChecked = True

        'get trade zone of specified zone
        Dim tradeZoneId As Integer = CInt(Val(game.Data.StringListObj(slguid_tradeZoneDemandSupplyAllZones).GetData(0, zoneId, 1)))

        ' The SSF block runs only when ssfEffect is set and every id and the quantity are
        ' positive. If it credits anything it exits early; otherwise it clears militaryChecked and
        ' control falls through to the Trader sale below.
        If (qty > 0 And leaderId > 0 And assetId > 0 And ssfEffect = True And tradeZoneId > 0) Then
            If zoneKey = "popCredits" Then
                itemType = 0
            End If

            'get asset string name description
            sl_name = CInt(Val(game.Data.StringListObj(sl_asset).GetData(9, assetId, 1)))
            ' The asset name joins string list column 1 with column 2 shown as a Roman numeral.
            assetName = game.Data.StringListObj(sl_stringName).GetData(0, sl_name, 1) & " " & game.HandyFunctionsObj.GetRomanNumerical(CInt(Val(game.Data.StringListObj(sl_stringName).GetData(0, sl_name, 2)))) & " " & assetName


            ' sl_info is the base of the per-unit caps: the rebate for item 8, 10 or 15 is capped
            ' at qty times a multiple of sl_info over 1000.
            sl_info = CInt(Val(game.Data.StringListObj(sl_constants).GetData(0, 50, 2)))
            ' Here boughtQty and sellPrice hold prices, not quantities. Item 8 averages 75% of the
            ' item 2 and item 7 prices and converts hundredths to credits, then adds a tenth of
            ' zone data column 2 per unit. With prices 200 and 300 and qty 4, the two values are
            ' 150 and 225, so CInt(375 / 200 * 4) = 8. A zone value of 20 then adds 8, for 16
            ' before the cap.
            If itemType = 8 Then
                'assume it is one steel SSF for 75% of two steel Traders (equal to 75% of one MIN and 75% of one MAX)
                boughtQty = CInt(0.75 * Val(game.Data.StringListObj(slguid_tradeZoneDemandSupplyByItem).GetData2(0, tradeZoneId, 1, 2, 7)))
                sellPrice = CInt(0.75 * Val(game.Data.StringListObj(slguid_tradeZoneDemandSupplyByItem).GetData2(0, tradeZoneId, 1, 7, 7)))
                sumCost = CInt((boughtQty + sellPrice) / (2 * 100.0) * qty)
                sumQty = CInt(Val(game.Data.StringListObj(sl_zoneData).GetData(0, zoneId, 2)))
                sumCost = sumCost + CInt((sumQty / 10.0) * qty)
                ' A cap that rounds to 0 zeroes the rebate, which sends the item on to the Trader
                ' sale.
                If sumCost > CInt(qty * (3 * sl_info) / 1000.0) Then sumCost = CInt(qty * (3 * sl_info) / 1000.0)
                Helper_GetSSFsellItemEffect = sumCost
            End If
            ' Item 10 weights the item 2 price twice and the item 7 price once, so 150, 150 and
            ' 225 over 300 give 1.75 Cr per unit, capped at sl_info / 1000 per unit.
            If itemType = 10 Then
                boughtQty = CInt(0.75 * Val(game.Data.StringListObj(slguid_tradeZoneDemandSupplyByItem).GetData2(0, tradeZoneId, 1, 2, 7)))
                sellPrice = CInt(0.75 * Val(game.Data.StringListObj(slguid_tradeZoneDemandSupplyByItem).GetData2(0, tradeZoneId, 1, 7, 7)))
                sumCost = CInt((boughtQty + boughtQty + sellPrice) / (3 * 100.0) * qty)
                If sumCost > CInt(qty * (1 * sl_info) / 1000.0) Then sumCost = CInt(qty * (1 * sl_info) / 1000.0)
                Helper_GetSSFsellItemEffect = sumCost
            End If
            ' Item 15 averages 75% of the item 7 price twice with the item 2 and item 1 prices,
            ' and sumQty holds the item 7 price. The cap is 5 * sl_info / 1000 per unit.
            If itemType = 15 Then
                boughtQty = CInt(0.75 * Val(game.Data.StringListObj(slguid_tradeZoneDemandSupplyByItem).GetData2(0, tradeZoneId, 1, 2, 7)))
                sellPrice = CInt(0.75 * Val(game.Data.StringListObj(slguid_tradeZoneDemandSupplyByItem).GetData2(0, tradeZoneId, 1, 1, 7)))
                sumQty = CInt(0.75 * Val(game.Data.StringListObj(slguid_tradeZoneDemandSupplyByItem).GetData2(0, tradeZoneId, 1, 7, 7)))
                sumCost = CInt((sumQty + sumQty + boughtQty + sellPrice) / (4 * 100.0) * qty)
                If sumCost > CInt(qty * (5 * sl_info) / 1000.0) Then sumCost = CInt(qty * (5 * sl_info) / 1000.0)
                Helper_GetSSFsellItemEffect = sumCost
            End If

            ' Other positive item types only get their name here. Their result stays 0, so they
            ' reach the Trader sale with militaryChecked False.
            If itemType = 0 And zoneKey = "popCredits" Then
                'pop credits donation
                itemName = "Private Credits"
                Helper_GetSSFsellItemEffect = qty
            ElseIf itemType > 0 Then
                'get item name
                itemName = game.Data.StringListObj(sl_itemList).GetData(0, itemType, 1)
            End If
            ' Both leader columns get the proceeds. Column 41 is zeroed by
            ' DowealthStats_WealthGainCalc after being averaged, so it holds earnings since the
            ' last run, while column 40 is only ever added to.
            If Helper_GetSSFsellItemEffect > 0 Then
                If itemType = 0 Then
                    game.EventRelatedObj.AddLeaderLog(leaderId, assetName + " earned " + Helper_GetSSFsellItemEffect.ToString + " Cr.")
                Else
                    game.EventRelatedObj.AddLeaderLog(leaderId, "Sold " & qty.ToString & "x " & itemName & " from " & assetName & " for " & Helper_GetSSFsellItemEffect.ToString & " Cr.")
                End If

                sumCost = CInt(Val(game.Data.StringListObj(sl_leader).GetData(0, leaderId, 40)))
                sumCost = sumCost + Helper_GetSSFsellItemEffect
                game.Data.StringListObj(sl_leader).SetData(0, leaderId, 40, sumCost, False)
                sumCost = CInt(Val(game.Data.StringListObj(sl_leader).GetData(0, leaderId, 41)))
                sumCost = sumCost + Helper_GetSSFsellItemEffect
                game.Data.StringListObj(sl_leader).SetData(0, leaderId, 41, sumCost, False)

                ' Exiting here means a credited SSF rebate or donation is never also sold to
                ' Traders.
                Exit Function
            Else
                'military checked = false could not complete full 
                militaryChecked = False
            End If


        End If


        ' Reached when the SSF block was skipped, for example with ssfEffect False or qty 0. A
        ' credit donation then returns qty with no log and no stats.
        If zoneKey = "popCredits" Then Helper_GetSSFsellItemEffect = qty : Exit Function
        ' Item types 8, 10 and 15 also land here when the SSF block was skipped, and are then sold
        ' at market like any other item.
        If itemType > 0 Then
            'get item name
            itemName = game.Data.StringListObj(sl_itemList).GetData(0, itemType, 1)

            'get asset string name description
            sl_name = CInt(Val(game.Data.StringListObj(sl_asset).GetData(9, assetId, 1)))
            assetName = game.Data.StringListObj(sl_stringName).GetData(0, sl_name, 1) & " " & game.HandyFunctionsObj.GetRomanNumerical(CInt(Val(game.Data.StringListObj(sl_stringName).GetData(0, sl_name, 2))))

            'get trade zone of specified zone
            tradeZoneId = CInt(Val(game.Data.StringListObj(slguid_tradeZoneDemandSupplyAllZones).GetData(0, zoneId, 1)))

            'zone local supply/demand from SSF 
            boughtQty = CInt(Val(game.Data.StringListObj(slguid_tradeZoneDemandSupplyByItem).GetData2(0, tradeZoneId, 1, itemType, 3)))

            'get price for selling at zone
            'zone local supply/demand price from SSF 
            buyPrice = CInt(0.75 * Val(game.Data.StringListObj(slguid_tradeZoneDemandSupplyByItem).GetData2(0, tradeZoneId, 1, itemType, 7)))

            'get traders zone credits
            sellPrice = CInt(Val(game.Data.StringListObj(slguid_tradeZoneDemandSupplyByItem).GetData2(0, tradeZoneId, 1, itemType, 5)))

            'get traders zone money at ZONE for buying item
            ssfCost = CInt(Val(game.Data.StringListObj(sl_tradeItemAmounts).GetData(0, tradeZoneId, 1)))
            ' Only a twelfth of the zone's Trader credit pool is available to this sale.
            ssfCost = CInt(ssfCost / 12)
            'how much QTY will SSF buy (includes move to Trader storage)
            itemId = 0

            ' The upper bound of Next is exclusive, so the threshold is 10 to 24. Prices of 10 or
            ' less never sell to Traders, 25 or more always pass, and 11 to 24 pass by chance.
            If buyPrice > DrawMod.RandyNumber.Next(10, 25) Then
                'max qty buy policy for trader at ZONE  
                itemId = CInt(Math.Floor(ssfCost / (buyPrice / 100.0)))
                If itemId > qty Then itemId = qty
                If itemId > sellPrice - boughtQty Then itemId = sellPrice - boughtQty
                ' When the SSF block ran but credited nothing, the whole qty is sold regardless of
                ' credits or room, and the Trader pool is not charged for it below.
                If militaryChecked = False And ssfEffect = True Then itemId = qty
                If itemId > 0 Then
                    ' qty shrinks to the sold amount, so the log, the bought count and the data
                    ' row use it; units beyond it earn nothing here.
                    qty = itemId
                    ' Continuing the example, 15 units at 250 give ceiling(37.5) = 38.
                    Helper_GetSSFsellItemEffect = CInt(Math.Ceiling(qty * buyPrice / 100.0))
                    'extra part
                    If (buyPrice + 100) Mod 100 > 0 Then
                        If DrawMod.RandyNumber.Next(0, 100) < (buyPrice + 100) Mod 100 Then Helper_GetSSFsellItemEffect = Helper_GetSSFsellItemEffect + 1
                    End If
                    game.EventRelatedObj.AddLeaderLog(leaderId, "Sold " & qty.ToString & "x " & itemName & " from " & assetName & " to Traders for " & Helper_GetSSFsellItemEffect.ToString & " Cr.")

                    'set traders zone buy record for buying PC at zone for leader
                    'zone local supply/demand from SSF 
                    boughtQty = boughtQty + qty
                    ' Recording the sold units in column 3 shrinks the room left for later sales
                    ' of this item in the same trade zone.
                    game.Data.StringListObj(slguid_tradeZoneDemandSupplyByItem).SetData2(0, tradeZoneId, 1, itemType, 3, boughtQty, False)
                    'zone trader money for buying item at zone 
                    If militaryChecked = True Then ssfCost = ssfCost - Helper_GetSSFsellItemEffect
                    ' The per-unit ceiling and the bonus credit can push the charge just past the
                    ' credits left, and this clamp keeps a negative pool from being stored.
                    If ssfCost < 0 Then ssfCost = 0
                    If militaryChecked = True Then game.Data.StringListObj(sl_tradeItemAmounts).SetData(0, tradeZoneId, 1, ssfCost, False)

                    ' The row logs trade zone, round, turn, a literal 21, item, qty, credits, zone
                    ' and leaderPolicy. It is skipped when the data list lookup gave no positive
                    ' id.
                    If sl_data > 0 Then
                        'trade region data collection
                        game.Data.StringListObj(sl_data).AddRowWithData(tradeZoneId.ToString, game.Data.Round.ToString, game.Data.Turn.ToString, "21", "", itemType.ToString, qty.ToString, Helper_GetSSFsellItemEffect.ToString, _
                    zoneId.ToString, leaderPolicy.ToString, "-1", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                    End If

                    'update leader financial wealth stats
                    If Helper_GetSSFsellItemEffect > 0 Then
                        ' Same wealth bookkeeping as the SSF path: both columns grow by the sale.
                        sumCost = CInt(Val(game.Data.StringListObj(sl_leader).GetData(0, leaderId, 40)))
                        sumCost = sumCost + Helper_GetSSFsellItemEffect
                        game.Data.StringListObj(sl_leader).SetData(0, leaderId, 40, sumCost, False)
                        sumCost = CInt(Val(game.Data.StringListObj(sl_leader).GetData(0, leaderId, 41)))
                        sumCost = sumCost + Helper_GetSSFsellItemEffect
                        game.Data.StringListObj(sl_leader).SetData(0, leaderId, 41, sumCost, False)
                    End If
                Else
                    'item not sold because trader could not buy (out of credits!)
                    game.EventRelatedObj.AddLeaderLog(leaderId, "No sell to Traders of " & itemName & " from " & assetName & " because Traders lack Credits to buy.")

                    'dump sale rate 0.1% per unit
                    Helper_GetSSFsellItemEffect = CInt(Math.Ceiling(qty * buyPrice / 1000.0))
                    'extra part
                    If (buyPrice + 1000) Mod 1000 > 0 Then
                        If DrawMod.RandyNumber.Next(0, 1000) < (buyPrice + 1000) Mod 1000 Then Helper_GetSSFsellItemEffect = Helper_GetSSFsellItemEffect + 1
                    End If
                    If Helper_GetSSFsellItemEffect > 0 Then
                        game.EventRelatedObj.AddLeaderLog(leaderId, "Sold " & qty.ToString & "x " & itemName & " for immediate consumption at dump price of " & Helper_GetSSFsellItemEffect.ToString + " Cr.")

                        'update leader financial wealth stats
                        sumCost = CInt(Val(game.Data.StringListObj(sl_leader).GetData(0, leaderId, 40)))
                        sumCost = sumCost + Helper_GetSSFsellItemEffect
                        game.Data.StringListObj(sl_leader).SetData(0, leaderId, 40, sumCost, False)
                        sumCost = CInt(Val(game.Data.StringListObj(sl_leader).GetData(0, leaderId, 41)))
                        sumCost = sumCost + Helper_GetSSFsellItemEffect
                        game.Data.StringListObj(sl_leader).SetData(0, leaderId, 41, sumCost, False)
                    End If
                End If
            Else
                ' The shown price is buyPrice / 100, so 18 shows as 0.18 Cr. The dump below then
                ' gives ceiling(qty * 18 / 1000), which is 1 credit for 1 to 55 units, plus an 18
                ' in 1000 chance of one more.
                game.EventRelatedObj.AddLeaderLog(leaderId, "No sell of " & itemName & " from " & assetName & " because price is too low (" & Math.Round(buyPrice / 100.0, 2).ToString + " Cr).")
                'dump sale rate 0.1% per unit
                Helper_GetSSFsellItemEffect = CInt(Math.Ceiling(qty * buyPrice / 1000.0))
                'extra part
                If (buyPrice + 1000) Mod 1000 > 0 Then
                    If DrawMod.RandyNumber.Next(0, 1000) < (buyPrice + 1000) Mod 1000 Then Helper_GetSSFsellItemEffect = Helper_GetSSFsellItemEffect + 1
                End If
                If Helper_GetSSFsellItemEffect > 0 Then
                    game.EventRelatedObj.AddLeaderLog(leaderId, "Sold " & qty.ToString & "x " & itemName & " for immediate consumption ad dump price of " & Helper_GetSSFsellItemEffect.ToString + " Cr.")

                    'update leader financial wealth stats
                    sumCost = CInt(Val(game.Data.StringListObj(sl_leader).GetData(0, leaderId, 40)))
                    sumCost = sumCost + Helper_GetSSFsellItemEffect
                    game.Data.StringListObj(sl_leader).SetData(0, leaderId, 40, sumCost, False)
                    sumCost = CInt(Val(game.Data.StringListObj(sl_leader).GetData(0, leaderId, 41)))
                    sumCost = sumCost + Helper_GetSSFsellItemEffect
                    game.Data.StringListObj(sl_leader).SetData(0, leaderId, 41, sumCost, False)
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Updates the smoothed wealth in column 43 for each leader whose column 5 equals the current
    ''' turn regime's id and whose column 6 is 1 to 10. The update uses the earnings gathered in
    ''' column 41, then zeroes 41 for those leaders only. Running it twice in one turn averages a
    ''' zero into column 43 the second time.
    ''' </summary>
    Public Sub DowealthStats_WealthGainCalc()
        Dim cs As String
        Dim leaderItemPrices As Boolean
        Dim leaderGold, leaderId, leaderPrevious, leaderRegimeId As Integer
        Dim leaderPolicy, leaderAssignment, leaderWorthPrevious As Integer
        Dim regimeId, sl_stats, sl_turnNo As Integer
        Dim row As Integer

        'initialise 
        cs = "SE_Data"
        Dim se_politics As String = "SE_Politics"

        'Leader financial stats
        sl_stats = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 196, 0, 0))

        'current turn regime id
        regimeId = game.Data.RegimeObj(game.Data.Turn).id

        'REGIME leaders total running average of total worth per turn financial stats
        sl_turnNo = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 376, 0, 0))
        ' Set False before the loop, so the averaging branch below is the one taken.
        leaderItemPrices = False

        For row = 0 To game.Data.StringListObj(sl_stats).Length
            leaderId = CInt(Val(game.Data.StringListObj(sl_stats).Data(row, 0)))
            leaderRegimeId = CInt(Val(game.Data.StringListObj(sl_stats).Data(row, 42)))
            leaderPolicy = CInt(Val(game.Data.StringListObj(sl_stats).Data(row, 5)))
            leaderAssignment = CInt(Val(game.Data.StringListObj(sl_stats).Data(row, 6)))

            'REGIME WEALTH ON CURRENT LEADER
            If leaderPolicy = regimeId And (leaderAssignment > 0 And leaderAssignment <= 10) Then
                'gold
                leaderGold = CInt(Val(game.Data.StringListObj(sl_stats).Data(row, 40)))
                'assets
                leaderPrevious = CInt(Val(game.Data.StringListObj(sl_stats).Data(row, 41)))
                ' Column 43 is the previous smoothed worth that the blend below updates.
                leaderWorthPrevious = CInt(Val(game.Data.StringListObj(sl_stats).Data(row, 43)))
                If leaderItemPrices = True Then
                    leaderWorthPrevious = leaderPrevious
                Else
                    'LEADER AVERAGE WEALTH IN REGIME
                    If game.Data.Round <= 10 Then
                        ' In rounds 1 to 10 the weight moves from this turn's earnings to the
                        ' history. Round 1 gives just column 41, and round 4 with history 40 and
                        ' earnings 60 gives ceiling((40 * 3 + 60 * 7) / 10) = 54. Round 10 gives
                        ' nine tenths history.
                        leaderWorthPrevious = CInt(Math.Ceiling(((leaderWorthPrevious * (game.Data.Round - 1)) + (leaderPrevious * (11 - game.Data.Round))) / 10.0))
                    Else
                        ' After round 10, current 55 and previous 44 give ceiling(495 / 11) = 45.
                        leaderWorthPrevious = CInt(Math.Ceiling((leaderPrevious + (leaderWorthPrevious * 10)) / 11.0))
                    End If
                End If
                'new wealth row
                game.Data.StringListObj(sl_stats).Data(row, 43) = leaderWorthPrevious.ToString
                'clear asset value at turn update
                game.Data.StringListObj(sl_stats).Data(row, 41) = 0.ToString
            End If
        Next row

    End Sub


End Class
