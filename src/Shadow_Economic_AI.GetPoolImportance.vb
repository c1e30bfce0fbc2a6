' Scores how strongly each resource pool of the strategic HQ should be favoured this turn and
' stores the results in poolImportance and poolOrigImportance, indexed by pool number. One loop
' runs over pools 1 to poolCounter. Each pass builds a fresh SimpleList, lets the block for that
' pool number compute a score from production, need, stock, soldier and stage figures, and then
' copies the score into the arrays. Later passes read scores that earlier passes wrote, so the
' pool order is part of the logic. Some passes also rewrite asset rows in the shared string tables
' to their upgrade type and write per-HQ regime keys. After the loop, score moves between pools 7
' and 9 according to unit density on the front, and navy island situations can zero or boost
' pools.
Imports System.Math

Partial Public Class Shadow_Economic_AI

    ''' <summary>
    ''' logAddition only names the log. Every other input comes from class fields: shqUnitNr,
    ''' shqHisId, shqStage, the itemProduction, itemNeed and itemQty arrays, the VAR_ figures and
    ''' the strategicAi path weights. All of these must already hold this HQ's values before the
    ''' call.
    ''' </summary>
    Public Sub GetPoolImportance(ByVal logAddition As String)

        Dim frontHexCount As Integer
        Dim borderHexCount As Integer
        Dim usedProdTurns As Integer
        Dim tmpImportance As Integer
        Dim t, pn, row, zoneNr, j, mapX, mapY As Integer
        Dim rowHisId, rowPoolId, itemId, qtyToAdd As Integer
        Dim zoneId, rowZoneId, assetType, underConstruction, hisNr, upgradeType, upgradeCost As Integer
        Dim foodBalance, foodDivisor, foodStockTurns As Integer
        Dim avgProduction As Integer
        Dim fuelBalance, rawOilImportance As Integer
        Dim neededRecruits, warSuccess As Integer
        Dim shiftPercent, shiftedImportance As Integer
        Dim stock, partnerStock As Integer
        Dim regimeRes, regimeResFuel, regimeResAlt As Integer
        Dim replaceFactor, needFactor, upgradeRatio As Single
        Dim t17Prio, t18Prio, t20Prio As Boolean
        Dim rawText, modText, keyName As String
        Dim writeKey As Boolean
        Dim itemNr, iplusImp, newItemsPro, reserveTurns, rawImportance As Integer
        Dim moveToOob, moveToReplacements As Integer
        Dim iborderMod As Single
        Dim sl As SimpleList
        Dim reinfInfRegim As SimpleList
        Dim reinfInfSfTypes As SimpleList
        Dim reinfInfItems As SimpleList
        Dim upgradeListT9 As SimpleList
        Dim replaceListT9 As SimpleList

        ' The log is cleared first and written under the same name at the end, so each call leaves
        ' one log holding only this pass's reasoning.
        Dim fullLog As String = "9030_" & logAddition & "_PoolsImportance"
        ai.ClearLog()
        ai.AddLog(fullLog)
        ai.AddLog("")
        ai.AddLog("SHQ: " & shqName)

        ' Flags each item number for which the HQ unit has a log entry of type 301 with a positive
        ' third value; entries whose first value is zero or below are skipped. A set flag later
        ' forces the matching pool score to zero for items 7, 8, 1, 5 and 15, and it also blocks
        ' the asset upgrades tied to items 5 and 1.
        Dim thereIsEnoughOilProductionForSomePlane(99) As Boolean
        For t = 0 To data.UnitObj(shqUnitNr).LogCounter
            If data.UnitObj(shqUnitNr).LogData1(t) > 0 Then
                If data.UnitObj(shqUnitNr).LogType(t) = 301 And data.UnitObj(shqUnitNr).LogData3(t) > 0 Then
                    thereIsEnoughOilProductionForSomePlane(data.UnitObj(shqUnitNr).LogData1(t)) = True
                End If
            End If
        Next

        ' Totals, per item id, the quantity allocated to add (column 8) over the pool-item rows
        ' owned by this HQ (column 0 equal to shqHisId) whose pool id in column 1 lies in
        ' 1..poolCounter. The outer pool loop only filters rows, so each matching row is counted
        ' once. Scores for items 2, 3, 8, 13 and 14 later compare production with fractions of
        ' these totals.
        Dim tmpDeliverItems(poolCounter + 9) As Integer
        For pn = 1 To poolCounter
            For row = 0 To data.StringListObj(slotPoolItems).Length
                rowHisId = CInt(Val(data.StringListObj(slotPoolItems).Data(row, 0)))
                If rowHisId = shqHisId Then
                    rowPoolId = CInt(Val(data.StringListObj(slotPoolItems).Data(row, 1))) ' pool id
                    If rowPoolId = pn Then
                        itemId = CInt(Val(data.StringListObj(slotPoolItems).Data(row, 3))) ' item id
                        qtyToAdd = CInt(Val(data.StringListObj(slotPoolItems).Data(row, 8))) ' qty allocated to add
                        tmpDeliverItems(itemId) += qtyToAdd
                    End If
                End If
            Next
        Next

        ' Each pass owns a new list, so the sort and lookup at the end only see the entry the
        ' matching block added. A pass whose block condition fails adds nothing and leaves that
        ' pool's array slots as they were.
        For t = 1 To poolCounter
            sl = New SimpleList
            ' Pool 1 scores item 7 from three angles: how far the balance falls below fractions of
            ' the current population, how many turns the stock lasts, and how need compares with
            ' production plus a tenth of stock. Tiers written as separate Ifs stack, so the worst
            ' shortages collect every smaller bonus too.
            If t = 1 And shqStage >= 1 Then
                tmpImportance = 0

                ' A deficit widens the divisor, so stock turns shrink faster. For example, stock
                ' 600 with balance -30 gives divisor 80, and 600/80 = 7.5, which CInt rounds to 8.
                foodBalance = itemProduction(7) - itemNeed(7)
                If foodBalance < 0 Then
                    foodDivisor = Abs(foodBalance) + 50
                Else
                    foodDivisor = 50
                End If
                foodStockTurns = CInt(data.UnitObj(shqUnitNr).items.list.FindWeight(7, -1, -1, -1, -1, -1) / foodDivisor)
                ' Stock turns are capped at a third of the round number and halved before round
                ' 20, then halved again before round 10, so early games read as short of stock. At
                ' round 12 the 8 above is capped to 4 and halved to 2.
                foodStockTurns = Min(foodStockTurns, CInt(data.Round / 3))
                If data.Round < 10 Then foodStockTurns = CInt(foodStockTurns / 2)
                If data.Round < 20 Then foodStockTurns = CInt(foodStockTurns / 2)

                ' These thresholds are cumulative: a balance below a tenth of population also
                ' passes the eighth, sixth, quarter and half tests, adding 385 in total.
                If foodBalance < CInt(VAR_CurrentPop / 10) Then tmpImportance += 200
                If foodBalance < CInt(VAR_CurrentPop / 8) Then tmpImportance += 100
                If foodBalance < CInt(VAR_CurrentPop / 6) Then tmpImportance += 50
                If foodBalance < CInt(VAR_CurrentPop / 4) Then tmpImportance += 25
                If foodBalance < CInt(VAR_CurrentPop / 2) Then tmpImportance += 10
                ' Compares stock plus one turn's balance with a share of workers, soldiers and
                ' recruits, each share capped at a fixed amount. A next-turn supply at or below
                ' the smallest cap collects all six bonuses, 3750 in all.
                If data.UnitObj(shqUnitNr).items.list.FindWeight(7, -1, -1, -1, -1, -1) + foodBalance <= Min(0.2 * (VAR_CurrentWorker + VAR_CurrentSoldier + VAR_CurrentRecruits), 25) Then tmpImportance += 1600
                If data.UnitObj(shqUnitNr).items.list.FindWeight(7, -1, -1, -1, -1, -1) + foodBalance <= Min(0.5 * (VAR_CurrentWorker + VAR_CurrentSoldier + VAR_CurrentRecruits), 75) Then tmpImportance += 1200
                If data.UnitObj(shqUnitNr).items.list.FindWeight(7, -1, -1, -1, -1, -1) + foodBalance <= Min(1 * (VAR_CurrentWorker + VAR_CurrentSoldier + VAR_CurrentRecruits), 100) Then tmpImportance += 600
                If data.UnitObj(shqUnitNr).items.list.FindWeight(7, -1, -1, -1, -1, -1) + foodBalance <= Min(1.33 * (VAR_CurrentWorker + VAR_CurrentSoldier + VAR_CurrentRecruits), 150) Then tmpImportance += 200
                If data.UnitObj(shqUnitNr).items.list.FindWeight(7, -1, -1, -1, -1, -1) + foodBalance <= Min(1.66 * (VAR_CurrentWorker + VAR_CurrentSoldier + VAR_CurrentRecruits), 200) Then tmpImportance += 100
                If data.UnitObj(shqUnitNr).items.list.FindWeight(7, -1, -1, -1, -1, -1) + foodBalance <= Min(2 * (VAR_CurrentWorker + VAR_CurrentSoldier + VAR_CurrentRecruits), 250) Then tmpImportance += 50

                ' Each tier pairs a production-to-need ratio with a stock-turn limit, so a tier
                ' counts only when production is low and the stock also runs out soon.
                If itemProduction(7) < CInt(itemNeed(7) * 1.5) And foodStockTurns < 5 Then tmpImportance += 30
                If itemProduction(7) <= CInt(itemNeed(7) * 1.3) And foodStockTurns < 8 Then tmpImportance += 70
                If itemProduction(7) <= CInt(itemNeed(7) * 1.1) And foodStockTurns < 11 Then tmpImportance += 200
                If itemProduction(7) <= itemNeed(7) * 1 And foodStockTurns < 14 Then tmpImportance += 400
                If itemProduction(7) < CInt(itemNeed(7) * 0.75) And foodStockTurns < 20 Then tmpImportance += 500
                If itemProduction(7) < CInt(itemNeed(7) * 0.5) And foodStockTurns < 40 Then tmpImportance += 700

                ' These are absolute margins over need. Production within 25 of need with fewer
                ' than 14 stock turns adds all four, 1300.
                If itemProduction(7) <= itemNeed(7) + 100 And foodStockTurns < 14 Then tmpImportance += 100
                If itemProduction(7) <= itemNeed(7) + 75 And foodStockTurns < 14 Then tmpImportance += 200
                If itemProduction(7) <= itemNeed(7) + 50 And foodStockTurns < 14 Then tmpImportance += 400
                If itemProduction(7) <= itemNeed(7) + 25 And foodStockTurns < 14 Then tmpImportance += 600

                ' Only the first matching tier applies here, unlike the stacked Ifs above, so this
                ' adds at most 1000.
                If itemNeed(7) > (itemQty(7) / 10) + itemProduction(7) Then
                    tmpImportance += 1000
                ElseIf itemNeed(7) > (itemQty(7) / 10) + CInt(itemProduction(7) * 0.9) Then
                    tmpImportance += 750
                ElseIf itemNeed(7) > (itemQty(7) / 10) + CInt(itemProduction(7) * 0.8) Then
                    tmpImportance += 500
                ElseIf itemNeed(7) > (itemQty(7) / 10) + CInt(itemProduction(7) * 0.7) Then
                    tmpImportance += 250
                End If

                ' The strategic path weight scales the score around 33: a weight of 33 keeps it,
                ' 66 doubles it and 0 erases it. The same scaling recurs in other pools with other
                ' path weights.
                tmpImportance = CInt(tmpImportance * strategicAi.pathEco_American / 33)

                ' This comes after scaling, so nothing can raise the score again before the list
                ' entry is added.
                If thereIsEnoughOilProductionForSomePlane(7) = True Then
                    tmpImportance = 0
                End If

                sl.Add(1, tmpImportance, 0, 0, 0, 0, 0, True, False)
            End If
            ' Pool 2 scores item 2 against fixed production floors, stage floors, item 7 and item
            ' 8 production, the delivery totals gathered above and an asset family check.
            If t = 2 And shqStage >= 2 Then
                tmpImportance = 0
                ' With the navy helper on, a quarter of the need reported from other places is
                ' added first. The pools for items 8, 15, 3, 13, 14 and 4 do the same with their
                ' own fractions or multipliers.
                If DrawMod.TGame.EventRelatedObj.Helper_NavyEnabled() = True Then
                    tmpImportance += CInt(itemNeedFromOther(2) / 4)
                End If

                ' These floors stack, so production under 40 adds 500 in total.
                If itemProduction(2) < 160 Then tmpImportance += 50
                If itemProduction(2) < 120 Then tmpImportance += 100
                If itemProduction(2) < 80 Then tmpImportance += 150
                If itemProduction(2) < 40 Then tmpImportance += 200

                ' Stage floors stack on top of the fixed ones. At stage 5 with production 350,
                ' this adds 100 + 200 + 100 + 200 + 100 = 700.
                If shqStage >= 3 And itemProduction(2) < 200 Then tmpImportance += 200
                If shqStage >= 3 And itemProduction(2) < 400 Then tmpImportance += 100
                If shqStage >= 4 And itemProduction(2) < 400 Then tmpImportance += 200
                If shqStage >= 4 And itemProduction(2) < 600 Then tmpImportance += 100
                If shqStage >= 5 And itemProduction(2) < 600 Then tmpImportance += 200
                If shqStage >= 5 And itemProduction(2) < 800 Then tmpImportance += 100

                ' Ratios to item 7 production stack to 1500 when item 2 production is under a
                ' twelfth of it.
                If itemProduction(2) < CInt(itemProduction(7) / 4) Then tmpImportance += 100
                If itemProduction(2) < CInt(itemProduction(7) / 6) Then tmpImportance += 200
                If itemProduction(2) < CInt(itemProduction(7) / 9) Then tmpImportance += 400
                If itemProduction(2) < CInt(itemProduction(7) / 12) Then tmpImportance += 800

                ' Ratios to item 8 production stack to 2150 when item 2 production is under 0.55
                ' of it.
                If itemProduction(2) < 3 * itemProduction(8) Then tmpImportance += 50
                If itemProduction(2) < 2 * itemProduction(8) Then tmpImportance += 150
                If itemProduction(2) < 1 * itemProduction(8) Then tmpImportance += 250
                If itemProduction(2) < 0.85 * itemProduction(8) Then tmpImportance += 400
                If itemProduction(2) < 0.7 * itemProduction(8) Then tmpImportance += 600
                If itemProduction(2) < 0.55 * itemProduction(8) Then tmpImportance += 700

                ' With 640 allocated to add, the divisors give 64, 40, 28 and 20. Production of 15
                ' then collects all four tiers, 1000.
                If itemProduction(2) < CInt(tmpDeliverItems(2) / 10) Then tmpImportance += 100
                If itemProduction(2) < CInt(tmpDeliverItems(2) / 16) Then tmpImportance += 200
                If itemProduction(2) < CInt(tmpDeliverItems(2) / 23) Then tmpImportance += 300
                If itemProduction(2) < CInt(tmpDeliverItems(2) / 32) Then tmpImportance += 400

                ' If the asset family is absent from the zone list, a flat 400 is added.
                If IsFamilyAssetTypePresentInZoneList(205, True) = False Then ' Small Factory
                    tmpImportance += 400
                End If

                ' A stock above 3000 that also exceeds four turns of production cancels the score
                ' built so far.
                If DrawMod.TGame.Data.UnitObj(shqUnitNr).items.list.FindWeight(2, -1, -1, -1, -1, -1) > 3000 Then
                    If DrawMod.TGame.Data.UnitObj(shqUnitNr).items.list.FindWeight(2, -1, -1, -1, -1, -1) > itemProduction(2) * 4 Then
                        tmpImportance = 0
                    End If
                End If

                ' At stage 2 or below, production under 200 adds 50 and doubles the score, so even
                ' a score zeroed by the stock check becomes 100. A soldier shortfall then damps
                ' the score twice in a row. With 1000 and soldiers at half the ideal, the first
                ' step gives 400 + 200 = 600 and the second gives 150 + 300 = 450.
                If shqStage <= 2 Then
                    If itemProduction(2) < 200 Then
                        tmpImportance += 50
                        tmpImportance *= 2
                    End If
                    If VAR_CurrentSoldier < VAR_IdealSoldier And VAR_IdealSoldier > 0 Then
                        tmpImportance = CInt(tmpImportance * 0.8 * VAR_CurrentSoldier / VAR_IdealSoldier) + CInt(tmpImportance * 0.2)
                    End If
                    If VAR_CurrentSoldier < VAR_IdealSoldier And VAR_IdealSoldier > 0 Then
                        tmpImportance = CInt(tmpImportance * 0.5 * VAR_CurrentSoldier / VAR_IdealSoldier) + CInt(tmpImportance * 0.5)
                    End If
                Else
                    If VAR_CurrentSoldier < VAR_IdealSoldier And VAR_IdealSoldier > 0 Then
                        tmpImportance = CInt(tmpImportance * 0.5 * VAR_CurrentSoldier / VAR_IdealSoldier) + CInt(tmpImportance * 0.5)
                    End If
                End If
                ' A force ratio below 1 keeps a third of the score and scales the rest by the
                ' ratio squared. For example, 900 at ratio 0.5 gives 297 + 151 = 448.
                If VAR_FORCERATIO < 1 Then
                    tmpImportance = CInt(tmpImportance * 0.33) + CInt(tmpImportance * 0.67 * VAR_FORCERATIO * VAR_FORCERATIO)
                End If

                ' Only half the score follows the path weight, so a weight of 0 still leaves half.
                ' For example, 600 with weight 66 gives 300 + 600 = 900.
                tmpImportance = CInt(tmpImportance * 0.5) + CInt(tmpImportance * 0.5 * strategicAi.pathEco_American / 33)

                sl.Add(2, tmpImportance, 0, 0, 0, 0, 0, True, False)
            End If
            ' Pool 5 compares the regime key production stored under "bp" with the mean of item 2
            ' and item 8 production and with worker counts, then raises the score as rounds pass.
            If t = 5 And shqStage >= 2 Then
                tmpImportance = 0

                ' Production of 300 and 100 gives a mean of 200. A "bp" value of 15 is under 20,
                ' 40 and 100, so the three tiers add 650.
                avgProduction = CInt((itemProduction(2) + itemProduction(8)) / 2)
                If itemRegimeKeyProdList.FindWeightById("bp") < avgProduction / 10 Then tmpImportance += 400
                If itemRegimeKeyProdList.FindWeightById("bp") < avgProduction / 5 Then tmpImportance += 200
                If itemRegimeKeyProdList.FindWeightById("bp") < avgProduction / 2 Then tmpImportance += 50

                If itemRegimeKeyProdList.FindWeightById("bp") < VAR_CurrentWorker / 2 Then tmpImportance += 100
                If itemRegimeKeyProdList.FindWeightById("bp") < VAR_CurrentWorker / 3.5 Then tmpImportance += 200
                If itemRegimeKeyProdList.FindWeightById("bp") < VAR_CurrentWorker / 5 Then tmpImportance += 300

                ' Below ratio 1, a fifth of the score is kept fixed and the rest falls with the
                ' cube of the ratio. For example, 1000 at 0.5 gives 200 + 100 = 300.
                If VAR_FORCERATIO < 1 Then
                    tmpImportance = CInt(tmpImportance * 0.2) + CInt(tmpImportance * 0.8 * VAR_FORCERATIO * VAR_FORCERATIO * VAR_FORCERATIO)
                End If

                ' Only the highest passed round tier applies: over 50 multiplies by 1.25, over 100
                ' by 1.5, over 150 by 1.75 and over 200 by 2.
                If ai.game.Data.Round > 200 Then
                    tmpImportance *= 2
                ElseIf ai.game.Data.Round > 150 Then
                    tmpImportance = CInt(tmpImportance * 1.75)
                ElseIf ai.game.Data.Round > 100 Then
                    tmpImportance = CInt(tmpImportance * 1.5)
                ElseIf ai.game.Data.Round > 50 Then
                    tmpImportance = CInt(tmpImportance * 1.25)
                End If

                ' This pool is scaled by a different path weight from the other production pools.
                tmpImportance = CInt(tmpImportance * strategicAi.pathEco_German / 33)

                sl.Add(5, tmpImportance, 0, 0, 0, 0, 0, True, False)
            End If
            ' Pool 3 scores item 8 against fixed floors, the "bp" value, item 2 and item 1
            ' production, soldier and worker counts, stage floors and delivery totals, with every
            ' tier stacking.
            If t = 3 And shqStage >= 2 Then
                tmpImportance = 0
                If DrawMod.TGame.EventRelatedObj.Helper_NavyEnabled() = True Then
                    tmpImportance += CInt(itemNeedFromOther(8) / 2)
                End If

                ' Item 8 production under 25 adds both 200 and 300, and falling below the "bp"
                ' value adds 200 more.
                If itemProduction(8) < 25 Then tmpImportance += 200
                If itemProduction(8) < 50 Then tmpImportance += 300
                If itemProduction(8) < itemRegimeKeyProdList.FindWeightById("bp") Then
                    tmpImportance += 200
                End If

                ' Relative to item 2 production, the tiers stack to 1450 when item 8 production is
                ' under a seventh of it.
                If itemProduction(8) < itemProduction(2) Then tmpImportance += 50
                If itemProduction(8) < itemProduction(2) / 1.5 Then tmpImportance += 150
                If itemProduction(8) < itemProduction(2) / 2.0 Then tmpImportance += 200
                If itemProduction(8) < itemProduction(2) / 3.0 Then tmpImportance += 250
                If itemProduction(8) < itemProduction(2) / 5.0 Then tmpImportance += 300
                If itemProduction(8) < itemProduction(2) / 7.0 Then tmpImportance += 500

                ' Relative to item 1 production, the tiers stack to 850 when item 8 production is
                ' under a tenth of it.
                If itemProduction(8) < itemProduction(1) / 3.0 Then tmpImportance += 50
                If itemProduction(8) < itemProduction(1) / 5.0 Then tmpImportance += 150
                If itemProduction(8) < itemProduction(1) / 7.0 Then tmpImportance += 250
                If itemProduction(8) < itemProduction(1) / 10.0 Then tmpImportance += 400

                ' The soldier gap and the worker gap each stack to 600.
                If itemProduction(8) < VAR_CurrentSoldier / 1 Then tmpImportance += 100
                If itemProduction(8) < VAR_CurrentSoldier / 1.5 Then tmpImportance += 200
                If itemProduction(8) < VAR_CurrentSoldier / 2 Then tmpImportance += 300

                If itemProduction(8) < VAR_CurrentWorker / 1 Then tmpImportance += 100
                If itemProduction(8) < VAR_CurrentWorker / 1.5 Then tmpImportance += 200
                If itemProduction(8) < VAR_CurrentWorker / 2 Then tmpImportance += 300

                ' Stage floors add up to 300 at stage 3 and another 300 at stage 4 or higher.
                If shqStage >= 3 And itemProduction(8) < 300 Then tmpImportance += 100
                If shqStage >= 3 And itemProduction(8) < 200 Then tmpImportance += 200
                If shqStage >= 4 And itemProduction(8) < 600 Then tmpImportance += 100
                If shqStage >= 4 And itemProduction(8) < 400 Then tmpImportance += 200

                If itemProduction(8) < CInt(tmpDeliverItems(8) / 10) Then tmpImportance += 100
                If itemProduction(8) < CInt(tmpDeliverItems(8) / 16) Then tmpImportance += 200
                If itemProduction(8) < CInt(tmpDeliverItems(8) / 23) Then tmpImportance += 300
                If itemProduction(8) < CInt(tmpDeliverItems(8) / 32) Then tmpImportance += 400

                ' Path scaling happens before the flat 500 for a missing asset family, so that
                ' bonus is not scaled.
                tmpImportance = CInt(tmpImportance * strategicAi.pathEco_American / 33)

                If IsFamilyAssetTypePresentInZoneList(401, True) = False Then
                    tmpImportance += 500
                End If

                ' Reads pool 1's unmodified score written earlier in this call, so pool 1 must be
                ' processed first. A strong pool 1 divides this score by 2, 6 or 20.
                If poolOrigImportance(1) > 2000 Then
                    tmpImportance = CInt(tmpImportance / 20)
                ElseIf poolOrigImportance(1) > 1000 Then
                    tmpImportance = CInt(tmpImportance / 6)
                ElseIf poolOrigImportance(1) > 500 Then
                    tmpImportance = CInt(tmpImportance / 2)
                End If

                ' With a stock over 3000, the score is cut to a third past two turns of
                ' production, to a ninth past three turns, and to zero past four turns.
                If DrawMod.TGame.Data.UnitObj(shqUnitNr).items.list.FindWeight(8, -1, -1, -1, -1, -1) > 3000 Then
                    If DrawMod.TGame.Data.UnitObj(shqUnitNr).items.list.FindWeight(8, -1, -1, -1, -1, -1) > itemProduction(8) * 2 Then
                        tmpImportance = CInt(tmpImportance / 3)
                    End If
                    If DrawMod.TGame.Data.UnitObj(shqUnitNr).items.list.FindWeight(8, -1, -1, -1, -1, -1) > itemProduction(8) * 3 Then
                        tmpImportance = CInt(tmpImportance / 3)
                    End If
                    If DrawMod.TGame.Data.UnitObj(shqUnitNr).items.list.FindWeight(8, -1, -1, -1, -1, -1) > itemProduction(8) * 4 Then
                        tmpImportance = 0
                    End If
                End If

                ' At stage 2 or below, item 2 production under 150 cuts the score to a tenth. The
                ' soldier-plus-recruit shortfall then keeps a fifth of the score fixed and scales
                ' the rest by the fill ratio; later stages keep half fixed instead.
                If shqStage <= 2 Then
                    If itemProduction(2) < 150 Then
                        tmpImportance = CInt(tmpImportance / 10)
                    End If
                    If VAR_CurrentSoldier + VAR_CurrentRecruits < VAR_IdealSoldier And VAR_IdealSoldier > 0 Then
                        tmpImportance = CInt(tmpImportance * 0.8 * (VAR_CurrentSoldier + VAR_CurrentRecruits) / VAR_IdealSoldier) + CInt(tmpImportance * 0.2)
                    End If
                Else
                    If VAR_CurrentSoldier + VAR_CurrentRecruits < VAR_IdealSoldier And VAR_IdealSoldier > 0 Then
                        tmpImportance = CInt(tmpImportance * 0.5 * (VAR_CurrentSoldier + VAR_CurrentRecruits) / VAR_IdealSoldier) + CInt(tmpImportance * 0.5)
                    End If
                End If
                If VAR_FORCERATIO < 1 Then
                    tmpImportance = CInt(tmpImportance * 0.33) + CInt(tmpImportance * 0.67 * VAR_FORCERATIO * VAR_FORCERATIO)
                End If

                If thereIsEnoughOilProductionForSomePlane(8) = True Then
                    tmpImportance = 0
                End If

                sl.Add(3, tmpImportance, 0, 0, 0, 0, 0, True, False)
            End If

            ' Pool 4 scores item 1 from production against need, a balance that counts an eighth
            ' of stock against the ideal and future fuel of units, and var_worstOOBoilMod through
            ' a stage-dependent table.
            If t = 4 And shqStage >= 2 Then ' OIL
                tmpImportance = 0

                ' Production under half the need adds 175 in total.
                If itemProduction(1) < CInt(itemNeed(1) * 1.5) Then tmpImportance += 25
                If itemProduction(1) < itemNeed(1) * 1 Then tmpImportance += 50
                If itemProduction(1) < CInt(itemNeed(1) * 0.5) Then tmpImportance += 100

                ' Production 40, need 70 and stock 400 give -30 + 50 = 20. With VAR_UnitsIdealFuel
                ' at 150, that is under 150/7 but not under 150/10, so 600 is added.
                fuelBalance = itemProduction(1) - itemNeed(1)

                fuelBalance += CInt(data.UnitObj(shqUnitNr).items.list.FindWeight(1, -1, -1, -1, -1, -1) / 8)
                If fuelBalance < VAR_UnitsIdealFuel / 10 Then
                    tmpImportance += 800
                ElseIf fuelBalance < VAR_UnitsIdealFuel / 7 Then
                    tmpImportance += 600
                ElseIf fuelBalance < VAR_UnitsIdealFuel / 4 Then
                    tmpImportance += 400
                ElseIf fuelBalance < VAR_UnitsIdealFuel / 3 Then
                    tmpImportance += 200
                ElseIf fuelBalance < VAR_UnitsIdealFuel / 2 Then
                    tmpImportance += 100
                ElseIf fuelBalance < VAR_UnitsIdealFuel Then
                    tmpImportance += 50
                End If

                ' The same tiers are tested against ideal plus future fuel. Both chains add, so a
                ' deep shortage can reach 1600 here.
                If fuelBalance < (VAR_UnitsIdealFuel + VAR_UnitsFutureFuel) / 10 Then
                    tmpImportance += 800
                ElseIf fuelBalance < (VAR_UnitsIdealFuel + VAR_UnitsFutureFuel) / 7 Then
                    tmpImportance += 600
                ElseIf fuelBalance < (VAR_UnitsIdealFuel + VAR_UnitsFutureFuel) / 4 Then
                    tmpImportance += 400
                ElseIf fuelBalance < (VAR_UnitsIdealFuel + VAR_UnitsFutureFuel) / 3 Then
                    tmpImportance += 200
                ElseIf fuelBalance < (VAR_UnitsIdealFuel + VAR_UnitsFutureFuel) / 2 Then
                    tmpImportance += 100
                ElseIf fuelBalance < VAR_UnitsIdealFuel + VAR_UnitsFutureFuel Then
                    tmpImportance += 50
                End If

                ' A small total need damps the score. Need plus half the future fuel under 30
                ' keeps a tenth of the score; under 240 keeps at least half.
                If itemNeed(1) + VAR_UnitsFutureFuel / 2 < 30 Then
                    tmpImportance = CInt(tmpImportance / 10)
                ElseIf itemNeed(1) + VAR_UnitsFutureFuel / 2 < 60 Then
                    tmpImportance = CInt(tmpImportance / 7)
                ElseIf itemNeed(1) + VAR_UnitsFutureFuel / 2 < 120 Then
                    tmpImportance = CInt(tmpImportance / 4)
                ElseIf itemNeed(1) + VAR_UnitsFutureFuel / 2 < 240 Then
                    tmpImportance = CInt(tmpImportance / 2)
                End If

                ' Only modifiers below 1 are adjusted, and the field itself is overwritten, so the
                ' change persists for anything reading var_worstOOBoilMod afterwards. The
                ' var_siTank tier picks the multiplier: 0.3 with var_siTank 0.6 becomes 0.9, which
                ' passes none of the thresholds below, while var_siTank under 0.05 resets the
                ' field to 1.
                If var_worstOOBoilMod < 1 Then
                    If var_siTank >= 3 Then
                        var_worstOOBoilMod = CSng(var_worstOOBoilMod * 0.8)
                    ElseIf var_siTank >= 2 Then
                        var_worstOOBoilMod = CSng(var_worstOOBoilMod * 0.9)
                    ElseIf var_siTank >= 1.25F Then
                        var_worstOOBoilMod = CSng(var_worstOOBoilMod * 1)
                    ElseIf var_siTank >= 1 Then
                        var_worstOOBoilMod = CSng(var_worstOOBoilMod * 1.5)
                    ElseIf var_siTank >= 0.75F Then
                        var_worstOOBoilMod = CSng(var_worstOOBoilMod * 2)
                    ElseIf var_siTank >= 0.5F Then
                        var_worstOOBoilMod = var_worstOOBoilMod * 3
                    ElseIf var_siTank >= 0.05F Then
                        var_worstOOBoilMod = var_worstOOBoilMod * 4
                    Else
                        var_worstOOBoilMod = 1
                    End If
                    ' The stage picks a table whose thresholds stack. A modifier of 0.2 at stage 3
                    ' adds 700 + 500 + 300 + 200 + 100 = 1800.
                    If shqStage = 2 Then
                        If var_worstOOBoilMod <= 0.05 Then tmpImportance += 900
                        If var_worstOOBoilMod <= 0.1 Then tmpImportance += 700
                        If var_worstOOBoilMod <= 0.25 Then tmpImportance += 500
                        If var_worstOOBoilMod <= 0.45 Then tmpImportance += 400
                        If var_worstOOBoilMod <= 0.55 Then tmpImportance += 300
                        If var_worstOOBoilMod <= 0.65 Then tmpImportance += 200
                        If var_worstOOBoilMod <= 0.75 Then tmpImportance += 100
                    End If
                    If shqStage = 3 Then
                        If var_worstOOBoilMod <= 0.05 Then tmpImportance += 1500
                        If var_worstOOBoilMod <= 0.1 Then tmpImportance += 1100
                        If var_worstOOBoilMod <= 0.25 Then tmpImportance += 700
                        If var_worstOOBoilMod <= 0.45 Then tmpImportance += 500
                        If var_worstOOBoilMod <= 0.55 Then tmpImportance += 300
                        If var_worstOOBoilMod <= 0.65 Then tmpImportance += 200
                        If var_worstOOBoilMod <= 0.75 Then tmpImportance += 100
                    End If
                    If shqStage = 4 Then
                        If var_worstOOBoilMod <= 0.05 Then tmpImportance += 2500
                        If var_worstOOBoilMod <= 0.1 Then tmpImportance += 2100
                        If var_worstOOBoilMod <= 0.25 Then tmpImportance += 1700
                        If var_worstOOBoilMod <= 0.45 Then tmpImportance += 1300
                        If var_worstOOBoilMod <= 0.55 Then tmpImportance += 900
                        If var_worstOOBoilMod <= 0.65 Then tmpImportance += 600
                        If var_worstOOBoilMod <= 0.75 Then tmpImportance += 400
                    End If
                    If shqStage >= 5 Then
                        If var_worstOOBoilMod <= 0.05 Then tmpImportance += 3500
                        If var_worstOOBoilMod <= 0.1 Then tmpImportance += 2500
                        If var_worstOOBoilMod <= 0.25 Then tmpImportance += 2000
                        If var_worstOOBoilMod <= 0.45 Then tmpImportance += 1500
                        If var_worstOOBoilMod <= 0.55 Then tmpImportance += 1100
                        If var_worstOOBoilMod <= 0.65 Then tmpImportance += 900
                        If var_worstOOBoilMod <= 0.75 Then tmpImportance += 500
                    End If
                End If

                ' At stage 2 or below, weak item 8 or item 2 production cuts the score to a tenth.
                ' Only at stage 2, with both strong enough, does low item 1 production add up to
                ' 800.
                If shqStage <= 2 Then
                    If itemProduction(8) < 40 Then
                        tmpImportance = CInt(tmpImportance / 10)
                    ElseIf itemProduction(2) < 150 Then
                        tmpImportance = CInt(tmpImportance / 10)
                    ElseIf shqStage = 2 And itemProduction(8) >= 50 And itemProduction(2) >= 200 Then
                        If itemProduction(1) < 20 Then
                            tmpImportance += 800
                        ElseIf itemProduction(1) < 40 Then
                            tmpImportance += 400
                        ElseIf itemProduction(1) < 75 Then
                            tmpImportance += 50
                        End If
                    End If

                    ' With more than 25000 in stock, the score is cut to a third past two turns of
                    ' production, to a ninth past four turns, and to zero past six turns.
                    If DrawMod.TGame.Data.UnitObj(shqUnitNr).items.list.FindWeight(1, -1, -1, -1, -1, -1) > 25000 Then
                        If DrawMod.TGame.Data.UnitObj(shqUnitNr).items.list.FindWeight(1, -1, -1, -1, -1, -1) > itemProduction(1) * 2 Then
                            tmpImportance = CInt(tmpImportance / 3)
                        End If
                        If DrawMod.TGame.Data.UnitObj(shqUnitNr).items.list.FindWeight(1, -1, -1, -1, -1, -1) > itemProduction(1) * 4 Then
                            tmpImportance = CInt(tmpImportance / 3)
                        End If
                        If DrawMod.TGame.Data.UnitObj(shqUnitNr).items.list.FindWeight(1, -1, -1, -1, -1, -1) > itemProduction(1) * 6 Then
                            tmpImportance = 0
                        End If
                    End If

                    If VAR_CurrentSoldier + VAR_CurrentRecruits < VAR_IdealSoldier And VAR_IdealSoldier > 0 Then
                        tmpImportance = CInt(tmpImportance * 0.8 * (VAR_CurrentSoldier + VAR_CurrentRecruits) / VAR_IdealSoldier) + CInt(tmpImportance * 0.2)
                    End If
                End If

                ' The unscaled score is kept so that the two path weights only move half the final
                ' value. For example, raw 800 with weights 50 and 40 scales to 1212, then to 1469;
                ' averaging with 800 gives 1134.5, which CInt rounds to 1134.
                rawOilImportance = tmpImportance

                tmpImportance = CInt(tmpImportance * strategicAi.pathEco_American / 33)
                tmpImportance = CInt(tmpImportance * strategicAi.pathWar_Offensive / 33)

                tmpImportance = CInt((tmpImportance + rawOilImportance) / 2)

                If thereIsEnoughOilProductionForSomePlane(1) = True Then
                    tmpImportance = 0
                End If
                sl.Add(4, tmpImportance, 0, 0, 0, 0, 0, True, False)
            End If

            ' Pool 6 scores item 5 from fixed floors, production against need, and, when pool 1's
            ' earlier score is high, production plus newly added item 5 against need plus margins.
            If t = 6 And shqStage >= 1 Then
                tmpImportance = 0

                ' Fixed floors stack to 850 under 200, and production against need can add up to
                ' 850 more.
                If itemProduction(5) < 600 Then tmpImportance += 50
                If itemProduction(5) < 400 Then tmpImportance += 200
                If itemProduction(5) < 200 Then tmpImportance += 600

                If itemProduction(5) < CInt(itemNeed(5) * 1.15) Then tmpImportance += 50
                If itemProduction(5) < itemNeed(5) * 1 Then tmpImportance += 200
                If itemProduction(5) < CInt(itemNeed(5) * 0.5) Then tmpImportance += 600

                ' The three guards are separate, so a pool 1 score above 3000 runs all three
                ' groups. Each lower group counts new items more heavily (dividing by 0.5 doubles
                ' them), so its tests pass less easily.
                If poolOrigImportance(1) > 3000 Then
                    If itemProduction(5) + newItems.FindWeight(5, -1, -1, -1, -1, -1) / 2 < itemNeed(5) + 200 Then tmpImportance += 600
                    If itemProduction(5) + newItems.FindWeight(5, -1, -1, -1, -1, -1) / 2 < itemNeed(5) + 400 Then tmpImportance += 400
                    If itemProduction(5) + newItems.FindWeight(5, -1, -1, -1, -1, -1) / 2 < itemNeed(5) + 600 Then tmpImportance += 200
                End If

                If poolOrigImportance(1) > 2000 Then
                    If itemProduction(5) + newItems.FindWeight(5, -1, -1, -1, -1, -1) / 1 < itemNeed(5) + 200 Then tmpImportance += 500
                    If itemProduction(5) + newItems.FindWeight(5, -1, -1, -1, -1, -1) / 1 < itemNeed(5) + 400 Then tmpImportance += 400
                    If itemProduction(5) + newItems.FindWeight(5, -1, -1, -1, -1, -1) / 1 < itemNeed(5) + 600 Then tmpImportance += 300
                End If
                If poolOrigImportance(1) > 1000 Then
                    If itemProduction(5) + newItems.FindWeight(5, -1, -1, -1, -1, -1) / 0.5 < itemNeed(5) + 200 Then tmpImportance += 250
                    If itemProduction(5) + newItems.FindWeight(5, -1, -1, -1, -1, -1) / 0.5 < itemNeed(5) + 400 Then tmpImportance += 200
                    If itemProduction(5) + newItems.FindWeight(5, -1, -1, -1, -1, -1) / 0.5 < itemNeed(5) + 600 Then tmpImportance += 150
                End If

                ' The deficit tier multiplies the whole score. For example, need exceeding
                ' production by 500 triples it.
                If itemNeed(5) - itemProduction(5) > 3200 Then
                    tmpImportance = tmpImportance * 6
                ElseIf itemNeed(5) - itemProduction(5) > 1600 Then
                    tmpImportance = tmpImportance * 5
                ElseIf itemNeed(5) - itemProduction(5) > 800 Then
                    tmpImportance = tmpImportance * 4
                ElseIf itemNeed(5) - itemProduction(5) > 400 Then
                    tmpImportance = tmpImportance * 3
                ElseIf itemNeed(5) - itemProduction(5) > 200 Then
                    tmpImportance = tmpImportance * 2
                End If

                ' The score is zeroed before path scaling, which cannot revive it.
                If thereIsEnoughOilProductionForSomePlane(5) = True Then
                    tmpImportance = 0
                End If

                tmpImportance = CInt(tmpImportance * strategicAi.pathEco_American / 33)

                sl.Add(6, tmpImportance, 0, 0, 0, 0, 0, True, False)
            End If

            ' When pool 6 scored above 999 and no 301 log flag exists for item 5, every idle asset
            ' of types 781 to 783 in the zone list is rewritten in place to its upgrade type.
            If t = 6 And shqStage >= 1 And thereIsEnoughOilProductionForSomePlane(5) = False Then
                If sl.FindWeight(6, -1, -1, -1, -1, -1) > 999 Then
                    For zoneNr = 0 To zoneList.Counter
                        zoneId = zoneList.Id(zoneNr)
                        For row = 0 To data.StringListObj(slotAssets).Length
                            rowZoneId = CInt(Val(data.StringListObj(slotAssets).Data(row, 0)))
                            If rowZoneId = zoneId Then
                                underConstruction = CInt(Val(data.StringListObj(slotAssets).Data(row, 8))) ' UnderConstruction
                                assetType = CInt(Val(data.StringListObj(slotAssets).Data(row, 1))) ' Asset Type
                                hisNr = CInt(Val(data.StringListObj(slotAssets).Data(row, 9))) ' HIS NR

                                ' Assets marked under construction in column 8, or reported busy
                                ' by the helper, are skipped, so an asset is not sent into a
                                ' second upgrade.
                                If assetType >= 781 And assetType <= 783 And underConstruction < 1 Then
                                    If DrawMod.TGame.EventRelatedObj.Helper_IsAssetUnderConstructionOrUpgrade(hisNr) = False Then
                                        ' Column 25 of the asset type row gives the target type,
                                        ' and column 11 of the target's row gives its cost. The
                                        ' asset row then takes the new type in column 1 and the
                                        ' cost in column 5.
                                        upgradeType = CInt(Val(data.StringListObj(slotAssetTypes).GetData(0, assetType, 25))) ' Upgrade to asset type id
                                        upgradeCost = CInt(Val(data.StringListObj(slotAssetTypes).GetData(0, upgradeType, 11)))
                                        data.StringListObj(slotAssets).Data(row, 1) = upgradeType.ToString
                                        data.StringListObj(slotAssets).Data(row, 5) = upgradeCost.ToString
                                    End If
                                End If
                            End If
                        Next
                    Next
                End If
            End If

            ' The same in-place upgrade applies to types 771 to 773 when pool 4 scored above 799
            ' without its 301 flag.
            If t = 4 And shqStage >= 2 And thereIsEnoughOilProductionForSomePlane(1) = False Then
                If sl.FindWeight(4, -1, -1, -1, -1, -1) > 799 Then
                    For zoneNr = 0 To zoneList.Counter
                        zoneId = zoneList.Id(zoneNr)
                        For row = 0 To data.StringListObj(slotAssets).Length
                            rowZoneId = CInt(Val(data.StringListObj(slotAssets).Data(row, 0)))
                            If rowZoneId = zoneId Then
                                underConstruction = CInt(Val(data.StringListObj(slotAssets).Data(row, 8))) ' UnderConstruction
                                assetType = CInt(Val(data.StringListObj(slotAssets).Data(row, 1))) ' Asset Type
                                hisNr = CInt(Val(data.StringListObj(slotAssets).Data(row, 9))) ' HIS NR

                                If assetType >= 771 And assetType <= 773 And underConstruction < 1 Then
                                    If DrawMod.TGame.EventRelatedObj.Helper_IsAssetUnderConstructionOrUpgrade(hisNr) = False Then
                                        upgradeType = CInt(Val(data.StringListObj(slotAssetTypes).GetData(0, assetType, 25))) ' Upgrade to asset type id
                                        upgradeCost = CInt(Val(data.StringListObj(slotAssetTypes).GetData(0, upgradeType, 11)))
                                        data.StringListObj(slotAssets).Data(row, 1) = upgradeType.ToString
                                        data.StringListObj(slotAssets).Data(row, 5) = upgradeCost.ToString
                                    End If
                                End If
                            End If
                        Next
                    Next
                End If
            End If

            ' A pool 2 score above 699 upgrades idle assets of types 102, 1022 and 1023.
            If t = 2 And shqStage >= 2 Then
                If sl.FindWeight(2, -1, -1, -1, -1, -1) > 699 Then
                    For zoneNr = 0 To zoneList.Counter
                        zoneId = zoneList.Id(zoneNr)
                        For row = 0 To data.StringListObj(slotAssets).Length
                            rowZoneId = CInt(Val(data.StringListObj(slotAssets).Data(row, 0)))
                            If rowZoneId = zoneId Then
                                assetType = CInt(Val(data.StringListObj(slotAssets).Data(row, 1)))
                                underConstruction = CInt(Val(data.StringListObj(slotAssets).Data(row, 8))) ' UnderConstruction
                                hisNr = CInt(Val(data.StringListObj(slotAssets).Data(row, 9))) ' HIS NR
                                If underConstruction < 1 Then
                                    If assetType = 102 Or assetType = 1022 Or assetType = 1023 Then
                                        If DrawMod.TGame.EventRelatedObj.Helper_IsAssetUnderConstructionOrUpgrade(hisNr) = False Then
                                            upgradeType = CInt(Val(data.StringListObj(slotAssetTypes).GetData(0, assetType, 25))) ' Upgrade to asset type id
                                            upgradeCost = CInt(Val(data.StringListObj(slotAssetTypes).GetData(0, upgradeType, 11)))
                                            data.StringListObj(slotAssets).Data(row, 1) = upgradeType.ToString
                                            data.StringListObj(slotAssets).Data(row, 5) = upgradeCost.ToString
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    Next
                End If
            End If

            ' Type 103 upgrades start at a lower pool 2 score (499) than the block above.
            If t = 2 And shqStage >= 2 Then
                If sl.FindWeight(2, -1, -1, -1, -1, -1) > 499 Or sl.FindWeight(11, -1, -1, -1, -1, -1) > 899 Then
                    For zoneNr = 0 To zoneList.Counter
                        zoneId = zoneList.Id(zoneNr)
                        For row = 0 To data.StringListObj(slotAssets).Length
                            rowZoneId = CInt(Val(data.StringListObj(slotAssets).Data(row, 0)))
                            If rowZoneId = zoneId Then
                                assetType = CInt(Val(data.StringListObj(slotAssets).Data(row, 1)))
                                underConstruction = CInt(Val(data.StringListObj(slotAssets).Data(row, 8))) ' UnderConstruction
                                hisNr = CInt(Val(data.StringListObj(slotAssets).Data(row, 9))) ' HIS NR
                                If underConstruction < 1 And assetType = 103 Then
                                    If DrawMod.TGame.EventRelatedObj.Helper_IsAssetUnderConstructionOrUpgrade(hisNr) = False Then
                                        upgradeType = CInt(Val(data.StringListObj(slotAssetTypes).GetData(0, assetType, 25))) ' Upgrade to asset type id
                                        upgradeCost = CInt(Val(data.StringListObj(slotAssetTypes).GetData(0, upgradeType, 11)))
                                        data.StringListObj(slotAssets).Data(row, 1) = upgradeType.ToString
                                        data.StringListObj(slotAssets).Data(row, 5) = upgradeCost.ToString
                                    End If
                                End If
                            End If
                        Next
                    Next
                End If
            End If

            ' Pool 7 needs a preferred OOB. Without one, the score stays 0 and only the damping by
            ' pools 2 to 4 below applies.
            If t = 7 Then
                tmpImportance = 0
                ' A preferred TOE, when set, is passed along with the OOB; otherwise -1 is passed.
                If poolPreferedOob(t) > 0 Then
                    If poolPreferedToe(t) > 0 Then
                        reinfInfRegim = ai.game.EventRelatedObj.Helper_GetReinfListForOob(poolPreferedOob(t), poolPreferedToe(t))
                    Else
                        reinfInfRegim = ai.game.EventRelatedObj.Helper_GetReinfListForOob(poolPreferedOob(t), -1)
                    End If
                    ' Builds the reinforcement list for the OOB, turns it into subformation types
                    ' and then into an item list. That list's item 9 weight is taken as the number
                    ' of recruits needed.
                    reinfInfSfTypes = ai.game.EventRelatedObj.Helper_GetSFtypes_ForReinfList(reinfInfRegim, True, True, True, True, RegimeId, False, True, Nothing, False)
                    reinfInfItems = ai.game.EventRelatedObj.Helper_ItemList_ForSFTypeList(reinfInfSfTypes, False, 1.0F, -1)
                    ' The floor of 33 keeps the recruit ratios meaningful for small or empty
                    ' lists.
                    neededRecruits = reinfInfItems.FindWeight(9, -1, -1, -1, -1, -1)
                    If neededRecruits < 33 Then neededRecruits = 33
                    ' Stacked tiers reward recruits on hand relative to that need. For example,
                    ' 2.5 times the need adds 10 + 20 + … + 90 = 450.
                    If VAR_CurrentRecruits > neededRecruits * 0.1 Then tmpImportance += 10
                    If VAR_CurrentRecruits > neededRecruits * 0.5 Then tmpImportance += 20
                    If VAR_CurrentRecruits > neededRecruits * 0.7 Then tmpImportance += 30
                    If VAR_CurrentRecruits > neededRecruits * 0.9 Then tmpImportance += 40
                    If VAR_CurrentRecruits > neededRecruits * 1.1 Then tmpImportance += 50
                    If VAR_CurrentRecruits > neededRecruits * 1.3 Then tmpImportance += 60
                    If VAR_CurrentRecruits > neededRecruits * 1.5 Then tmpImportance += 70
                    If VAR_CurrentRecruits > neededRecruits * 1.8 Then tmpImportance += 80
                    If VAR_CurrentRecruits > neededRecruits * 2.2 Then tmpImportance += 90
                    If VAR_CurrentRecruits > neededRecruits * 2.7 Then tmpImportance += 100
                    If VAR_CurrentRecruits > neededRecruits * 4 Then tmpImportance += 120
                    If VAR_CurrentRecruits > neededRecruits * 7 Then tmpImportance += 150
                    If VAR_CurrentRecruits > neededRecruits * 12 Then tmpImportance += 190
                    If VAR_CurrentRecruits > neededRecruits * 20 Then tmpImportance += 240
                    ' Each alarm flag multiplies separately, so several set flags compound.
                    If useRedAlarm = True Then
                        tmpImportance = tmpImportance * 4
                    End If
                    If useOrangeAlarm = True Then
                        tmpImportance = tmpImportance * 3
                    End If
                    If useYellowAlarm = True Then
                        tmpImportance = tmpImportance * 2
                    End If
                    ' Without the heavy-OOB boost, the score shrinks as soldiers near the ideal.
                    ' With the boost, the same divisors only start at higher soldier counts.
                    If VAR_BoostHeavyOOB = False Then
                        If VAR_CurrentSoldier > 1 * VAR_IdealSoldier Then
                            tmpImportance = CInt(tmpImportance / 12)
                        ElseIf VAR_CurrentSoldier > 0.95 * VAR_IdealSoldier Then
                            tmpImportance = CInt(tmpImportance / 6)
                        ElseIf VAR_CurrentSoldier > 0.88 * VAR_IdealSoldier Then
                            tmpImportance = CInt(tmpImportance / 2)
                        ElseIf VAR_CurrentSoldier > 0.8 * VAR_IdealSoldier Then
                            tmpImportance = CInt(tmpImportance / 1.5)
                        End If
                    Else
                        If VAR_CurrentSoldier > 1.2 * VAR_IdealSoldier Then
                            tmpImportance = CInt(tmpImportance / 12)
                        ElseIf VAR_CurrentSoldier > 1.1 * VAR_IdealSoldier Then
                            tmpImportance = CInt(tmpImportance / 6)
                        ElseIf VAR_CurrentSoldier > 1 * VAR_IdealSoldier Then
                            tmpImportance = CInt(tmpImportance / 2)
                        ElseIf VAR_CurrentSoldier > 0.95 * VAR_IdealSoldier Then
                            tmpImportance = CInt(tmpImportance / 1.5)
                        End If
                    End If

                    ' Absolute and relative soldier gaps both stack. For example, 500 soldiers
                    ' against an ideal of 1000 add 25 + 50 + 100 + 10 + 20 + 50 + 100 + 150 + 200
                    ' = 705.
                    If VAR_CurrentSoldier < VAR_IdealSoldier Then tmpImportance += 25
                    If VAR_CurrentSoldier < 0.8 * VAR_IdealSoldier Then tmpImportance += 50
                    If VAR_CurrentSoldier < 0.6 * VAR_IdealSoldier Then tmpImportance += 100
                    If VAR_CurrentSoldier < 0.4 * VAR_IdealSoldier Then tmpImportance += 150
                    If VAR_CurrentSoldier < 0.3 * VAR_IdealSoldier Then tmpImportance += 200
                    If VAR_CurrentSoldier < 0.2 * VAR_IdealSoldier Then tmpImportance += 300
                    If VAR_CurrentSoldier < 0.1 * VAR_IdealSoldier Then tmpImportance += 500
                    If VAR_CurrentSoldier < -20 + VAR_IdealSoldier Then tmpImportance += 10
                    If VAR_CurrentSoldier < -60 + VAR_IdealSoldier Then tmpImportance += 20
                    If VAR_CurrentSoldier < -120 + VAR_IdealSoldier Then tmpImportance += 50
                    If VAR_CurrentSoldier < -200 + VAR_IdealSoldier Then tmpImportance += 100
                    If VAR_CurrentSoldier < -300 + VAR_IdealSoldier Then tmpImportance += 150
                    If VAR_CurrentSoldier < -450 + VAR_IdealSoldier Then tmpImportance += 200

                    ' The boost adds 300 plus force ratio tiers, up to 1350 when the ratio is
                    ' under 0.7.
                    If VAR_BoostHeavyOOB = True Then
                        tmpImportance += 300
                        If VAR_FORCERATIO < 0.7 Then tmpImportance += 400
                        If VAR_FORCERATIO < 1.0F Then tmpImportance += 300
                        If VAR_FORCERATIO < 1.3 Then tmpImportance += 200
                        If VAR_FORCERATIO < 1.6 Then tmpImportance += 100
                        If VAR_FORCERATIO < 2.0F Then tmpImportance += 50
                    End If

                    ' Few units per front hex both multiply and add. Under 0.05, a score of 300
                    ' becomes 1400.
                    If VAR_UnitsPerFrontHex < 0.05 Then
                        tmpImportance *= 2
                        tmpImportance += 800
                    ElseIf VAR_UnitsPerFrontHex < 0.1 Then
                        tmpImportance = CInt(tmpImportance * 1.66)
                        tmpImportance += 400
                    ElseIf VAR_UnitsPerFrontHex < 0.2 Then
                        tmpImportance = CInt(tmpImportance * 1.4)
                        tmpImportance += 150
                    ElseIf VAR_UnitsPerFrontHex < 0.3 Then
                        tmpImportance = CInt(tmpImportance * 1.2)
                        tmpImportance += 75
                    End If
                    ' Uses the pool 1 and pool 6 scores from earlier passes; either one being high
                    ' cuts this score.
                    If VAR_BoostHeavyOOB = False Then
                        If poolOrigImportance(1) > 2500 Or poolOrigImportance(6) > 2500 Then
                            tmpImportance = CInt(tmpImportance / 6)
                        ElseIf poolOrigImportance(1) > 900 Or poolOrigImportance(6) > 900 Then
                            tmpImportance = CInt(tmpImportance / 3)
                        ElseIf poolOrigImportance(1) > 500 Or poolOrigImportance(6) > 500 Then
                            tmpImportance = CInt(tmpImportance * 0.66)
                        ElseIf poolOrigImportance(1) > 200 Or poolOrigImportance(6) > 200 Then
                            tmpImportance = CInt(tmpImportance * 0.8)
                        End If
                    End If

                    ' When soldiers exceed the ideal, the score scales by ideal over current, so
                    ' 1200 soldiers against 1000 ideal keep five sixths. Math.Max(1, …) prevents a
                    ' zero divisor.
                    If VAR_BoostHeavyOOB = False Then
                        tmpImportance = CInt(tmpImportance * Min(1.0, VAR_IdealSoldier / Math.Max(1, VAR_CurrentSoldier)))
                    End If

                    tmpImportance = CInt(tmpImportance * strategicAi.pathEco_Soviet / 33)

                    ' Within 2, 8 or 15 soldiers of the ideal, the score keeps only a tenth, a
                    ' fifth or three tenths.
                    If VAR_CurrentSoldier + 2 >= VAR_IdealSoldier Then
                        tmpImportance = CInt(tmpImportance * 0.1)
                    ElseIf VAR_CurrentSoldier + 8 >= VAR_IdealSoldier Then
                        tmpImportance = CInt(tmpImportance * 0.2)
                    ElseIf VAR_CurrentSoldier + 15 >= VAR_IdealSoldier Then
                        tmpImportance = CInt(tmpImportance * 0.3)
                    End If

                    ' War success is pulled toward 100, compressed above it, and then divides the
                    ' score. For example, 40 becomes 60, so the score grows by 100/60, while 250
                    ' becomes 175. A result of 0 still becomes 33.
                    warSuccess = GetWarSuccesPercentage()
                    If warSuccess < 100 Then warSuccess = CInt((100 - warSuccess) / 3) + warSuccess
                    If warSuccess > 100 Then warSuccess = 100 + CInt((warSuccess - 100) / 2)
                    If warSuccess > 200 Then warSuccess = 200 + CInt((warSuccess - 200) / 3)
                    If warSuccess > 300 Then warSuccess = 300
                    tmpImportance = CInt(tmpImportance * 100 / warSuccess)
                End If

                ' Outside alarms, high scores for pools 2, 3 and 4 from earlier passes cut this
                ' score. The tiers stack, and fewer cuts apply as the alarms get more severe.
                If (useRedAlarm = False) And (useOrangeAlarm = False) And (useYellowAlarm = False) Then
                    If poolImportance(2) > 400 Then tmpImportance = CInt(tmpImportance * 0.66)
                    If poolImportance(3) > 400 Then tmpImportance = CInt(tmpImportance * 0.66)
                    If poolImportance(4) > 400 Then tmpImportance = CInt(tmpImportance * 0.9)
                    If poolImportance(2) > 800 Then tmpImportance = CInt(tmpImportance * 0.33)
                    If poolImportance(3) > 800 Then tmpImportance = CInt(tmpImportance * 0.33)
                    If poolImportance(4) > 800 Then tmpImportance = CInt(tmpImportance * 0.7)
                End If
                If (useRedAlarm = False) And (useOrangeAlarm = False) Then
                    If poolImportance(2) > 1200 Then tmpImportance = CInt(tmpImportance * 0.5)
                    If poolImportance(3) > 1200 Then tmpImportance = CInt(tmpImportance * 0.5)
                    If poolImportance(4) > 1200 Then tmpImportance = CInt(tmpImportance * 0.6)
                End If
                If useRedAlarm = False Then
                    If poolImportance(2) > 1700 Then tmpImportance = CInt(tmpImportance * 0.5)
                    If poolImportance(3) > 1700 Then tmpImportance = CInt(tmpImportance * 0.5)
                End If

                sl.Add(7, tmpImportance, 0, 0, 0, 0, 0, True, False)
            End If

            ' Pool 9 starts at 50 and grows with missing soldiers. shiftPercent collects the share
            ' of pool 7's score that will move here, reaching 79 at most before the cap of 66.
            If t = 9 Then
                tmpImportance = 50
                If VAR_CurrentSoldier > 0 Then
                    ' Missing 30 against 120 soldiers adds 200 × 0.25 = 50. The guard keeps a zero
                    ' soldier count from dividing.
                    tmpImportance += CInt(200 * Min(1.0, VAR_SoldierMissing / VAR_CurrentSoldier))
                End If
                shiftPercent = 0

                If VAR_SoldierMissing > 0 Then tmpImportance += 25
                If VAR_SoldierMissing > 20 Then tmpImportance += 75
                If VAR_SoldierMissing > 40 Then tmpImportance += 125
                If VAR_SoldierMissing > 80 Then tmpImportance += 150
                If VAR_SoldierMissing > 160 Then tmpImportance += 75
                If VAR_SoldierMissing > VAR_CurrentSoldier * 0.05 Then
                    tmpImportance += 50
                    shiftPercent += 5
                End If
                If VAR_SoldierMissing > VAR_CurrentSoldier * 0.1 Then
                    tmpImportance += 100
                    shiftPercent += 8
                End If
                If VAR_SoldierMissing > VAR_CurrentSoldier * 0.15 Then
                    tmpImportance += 200
                    shiftPercent += 12
                End If
                If VAR_SoldierMissing > VAR_CurrentSoldier * 0.25 Then
                    tmpImportance += 300
                    shiftPercent += 15
                End If
                If VAR_SoldierMissing > VAR_CurrentSoldier * 0.4 Then
                    tmpImportance += 300
                    shiftPercent += 18
                End If
                If VAR_SoldierMissing > VAR_CurrentSoldier * 0.6 Then
                    tmpImportance += 200
                    shiftPercent += 21
                End If

                ' replaceFactor and needFactor climb with soldiers measured against the ideal.
                ' Each later If overrides the earlier ones, so the highest passed tier wins.
                replaceFactor = 0.2F
                needFactor = 1.0F
                If VAR_CurrentSoldier > VAR_IdealSoldier * 0.3 Then
                    replaceFactor = 0.3F
                End If
                If VAR_CurrentSoldier > VAR_IdealSoldier * 0.4 Then
                    replaceFactor = 0.4F
                End If
                If VAR_CurrentSoldier > VAR_IdealSoldier * 0.5 Then
                    replaceFactor = 0.5F
                    needFactor = 1.1F
                End If
                If VAR_CurrentSoldier > VAR_IdealSoldier * 0.6 Then
                    replaceFactor = 0.6F
                    needFactor = 1.25F
                End If
                If VAR_CurrentSoldier > VAR_IdealSoldier * 0.7 Then
                    replaceFactor = 0.8F
                    needFactor = 1.5F
                End If
                If VAR_CurrentSoldier > VAR_IdealSoldier * 0.8 Then
                    replaceFactor = 0.9F
                    needFactor = 2.0F
                End If
                If VAR_CurrentSoldier > VAR_IdealSoldier * 0.9 Then
                    replaceFactor = 1.0F
                    needFactor = 2.0F
                End If
                ' Above the ideal, the score is also divided by 10 at each tier, so beyond 1.4
                ' times the ideal it keeps one ten-thousandth.
                If VAR_CurrentSoldier > VAR_IdealSoldier * 1 Then
                    tmpImportance = CInt(tmpImportance / 10)
                    replaceFactor = 1.05F
                    needFactor = 4.0F
                End If
                If VAR_CurrentSoldier > VAR_IdealSoldier * 1.1 Then
                    tmpImportance = CInt(tmpImportance / 10)
                    replaceFactor = 1.1F
                    needFactor = 8.0F
                End If
                If VAR_CurrentSoldier > VAR_IdealSoldier * 1.2 Then
                    tmpImportance = CInt(tmpImportance / 10)
                    replaceFactor = 1.15F
                    needFactor = 12.0F
                End If
                If VAR_CurrentSoldier > VAR_IdealSoldier * 1.4 Then
                    tmpImportance = CInt(tmpImportance / 10)
                    replaceFactor = 1.2F
                    needFactor = 16.0F
                End If
                If VAR_CurrentSoldier > VAR_IdealSoldier * 1.5 Then
                    replaceFactor = 1.25F
                End If
                ' Recruit tiers stack multiplicatively. Above 0.6 of the ideal, replaceFactor
                ' shrinks to 0.7 × 0.6 × 0.5 × 0.4 × 0.3 = 0.0252 of its value.
                If VAR_CurrentRecruits > VAR_IdealSoldier * 0.2 Then
                    replaceFactor = CSng(replaceFactor * 0.7)
                End If
                If VAR_CurrentRecruits > VAR_IdealSoldier * 0.3 Then
                    replaceFactor = CSng(replaceFactor * 0.6)
                End If
                If VAR_CurrentRecruits > VAR_IdealSoldier * 0.4 Then
                    replaceFactor = CSng(replaceFactor * 0.5)
                End If
                If VAR_CurrentRecruits > VAR_IdealSoldier * 0.5 Then
                    replaceFactor = CSng(replaceFactor * 0.4)
                End If
                If VAR_CurrentRecruits > VAR_IdealSoldier * 0.6 Then
                    replaceFactor = CSng(replaceFactor * 0.3)
                End If
                upgradeListT9 = GetUpgradeableSFTypes()
                replaceListT9 = GetReplaceableSFTypes()
                ' Weights of replaceable types are multiplied by a share of the subformation
                ' type's weight for theater 2 and for unit groups 2 to 4, and both adjustments can
                ' apply to one entry. A type weight of 1 gives CInt(0.5) = 0, which zeroes that
                ' entry.
                For j = 0 To replaceListT9.Counter
                    If data.SFTypeObj(replaceListT9.Id(j)).Theater = 2 Then replaceListT9.Weight(j) = replaceListT9.Weight(j) * CInt(0.25 * data.SFTypeObj(replaceListT9.Id(j)).Weight)
                    If data.SFTypeObj(replaceListT9.Id(j)).UnitGroup = 2 Then replaceListT9.Weight(j) = replaceListT9.Weight(j) * CInt(0.5 * data.SFTypeObj(replaceListT9.Id(j)).Weight)
                    If data.SFTypeObj(replaceListT9.Id(j)).UnitGroup = 3 Then replaceListT9.Weight(j) = replaceListT9.Weight(j) * CInt(0.5 * data.SFTypeObj(replaceListT9.Id(j)).Weight)
                    If data.SFTypeObj(replaceListT9.Id(j)).UnitGroup = 4 Then replaceListT9.Weight(j) = replaceListT9.Weight(j) * CInt(0.5 * data.SFTypeObj(replaceListT9.Id(j)).Weight)
                Next
                ' Ratio of upgradeable plus replaceable weight to a denominator of at least 200,
                ' scaled by needFactor and capped at 1. For example, weight 150 with ideal 1000
                ' and 850 soldiers gives 150/851 ≈ 0.18, and times 2 that is 0.35.
                upgradeRatio = CSng((upgradeListT9.totalWeight() + replaceListT9.totalWeight()) / Math.Max(VAR_IdealSoldier / 2, Math.Max(200, VAR_CurrentSoldier + 1)))
                upgradeRatio = upgradeRatio * needFactor
                If upgradeRatio > 1 Then
                    upgradeRatio = 1
                End If

                ' When either list has entries and soldiers exceed the ideal by 5, 25 or 50
                ' percent, the ratio gets a floor set by the total weight. This keeps some
                ' replacement score even with a surplus army.
                If upgradeListT9.Counter > -1 Or replaceListT9.Counter > -1 Then
                    If VAR_CurrentSoldier > VAR_IdealSoldier * 1.5 Then
                        If (upgradeListT9.totalWeight() + replaceListT9.totalWeight()) > 10 Then
                            upgradeRatio = Math.Max(upgradeRatio, 0.4F)
                        ElseIf (upgradeListT9.totalWeight() + replaceListT9.totalWeight()) > 5 Then
                            upgradeRatio = Math.Max(upgradeRatio, 0.3F)
                        ElseIf (upgradeListT9.totalWeight() + replaceListT9.totalWeight()) > 2 Then
                            upgradeRatio = Math.Max(upgradeRatio, 0.2F)
                        Else
                            upgradeRatio = Math.Max(upgradeRatio, 0.1F)
                        End If
                    ElseIf VAR_CurrentSoldier > VAR_IdealSoldier * 1.25 Then
                        If (upgradeListT9.totalWeight() + replaceListT9.totalWeight()) > 15 Then
                            upgradeRatio = Math.Max(upgradeRatio, 0.3F)
                        ElseIf (upgradeListT9.totalWeight() + replaceListT9.totalWeight()) > 8 Then
                            upgradeRatio = Math.Max(upgradeRatio, 0.2F)
                        ElseIf (upgradeListT9.totalWeight() + replaceListT9.totalWeight()) > 4 Then
                            upgradeRatio = Math.Max(upgradeRatio, 0.1F)
                        Else
                            upgradeRatio = Math.Max(upgradeRatio, 0.05F)
                        End If
                    ElseIf VAR_CurrentSoldier > VAR_IdealSoldier * 1.05 Then
                        If (upgradeListT9.totalWeight() + replaceListT9.totalWeight()) > 20 Then
                            upgradeRatio = Math.Max(upgradeRatio, 0.2F)
                        ElseIf (upgradeListT9.totalWeight() + replaceListT9.totalWeight()) > 10 Then
                            upgradeRatio = Math.Max(upgradeRatio, 0.15F)
                        ElseIf (upgradeListT9.totalWeight() + replaceListT9.totalWeight()) > 5 Then
                            upgradeRatio = Math.Max(upgradeRatio, 0.05F)
                        Else
                            upgradeRatio = Math.Max(upgradeRatio, 0.025F)
                        End If
                    End If
                End If

                ' The ratio tier picks a base of 50 to 2500, which replaceFactor scales. For
                ' example, 0.35 lands in the 0.3 tier, and with replaceFactor 0.9 it adds 900.
                If upgradeRatio >= 2 Then
                    tmpImportance += CInt(2500 * replaceFactor)
                ElseIf upgradeRatio >= 1 Then
                    tmpImportance += CInt(2500 * replaceFactor)
                ElseIf upgradeRatio >= 0.6 Then
                    tmpImportance += CInt(2000 * replaceFactor)
                ElseIf upgradeRatio >= 0.4 Then
                    tmpImportance += CInt(1500 * replaceFactor)
                ElseIf upgradeRatio >= 0.3 Then
                    tmpImportance += CInt(1000 * replaceFactor)
                ElseIf upgradeRatio >= 0.2 Then
                    tmpImportance += CInt(500 * replaceFactor)
                ElseIf upgradeRatio >= 0.1 Then
                    tmpImportance += CInt(250 * replaceFactor)
                ElseIf upgradeRatio >= 0.05 Then
                    tmpImportance += CInt(150 * replaceFactor)
                ElseIf upgradeRatio >= 0.025 Then
                    tmpImportance += CInt(50 * replaceFactor)
                End If

                ' Path scaling and the same war-success division as pool 7 follow.
                tmpImportance = CInt(tmpImportance * strategicAi.pathEco_Soviet / 33)

                warSuccess = GetWarSuccesPercentage()

                If warSuccess < 100 Then warSuccess = CInt((100 - warSuccess) / 3) + warSuccess
                If warSuccess > 100 Then warSuccess = 100 + CInt((warSuccess - 100) / 2)
                If warSuccess > 200 Then warSuccess = 200 + CInt((warSuccess - 200) / 3)
                If warSuccess > 300 Then warSuccess = 300
                tmpImportance = CInt(tmpImportance * 100 / warSuccess)

                If shiftPercent > 66 Then shiftPercent = 66

                If shiftPercent > 0 Then
                    ' Moves the capped share out of pool 7's score from this call's earlier pass.
                    ' For example, 40 percent of 1000 adds 400 here and leaves 600 in pool 7.
                    shiftedImportance = CInt(poolImportance(7) * shiftPercent / 100)
                    tmpImportance += shiftedImportance
                    poolImportance(7) -= shiftedImportance
                End If

                ' With the navy helper on and no soldiers missing, the score becomes 0, including
                ' any share just moved from pool 7.
                If VAR_SoldierMissing < 1 And DrawMod.TGame.EventRelatedObj.Helper_NavyEnabled() = True Then
                    tmpImportance = 0
                End If

                ' This is the same damping as for pool 7, with thresholds twice as high.
                If (useRedAlarm = False) And (useOrangeAlarm = False) And (useYellowAlarm = False) Then
                    If poolImportance(2) > 800 Then tmpImportance = CInt(tmpImportance * 0.66)
                    If poolImportance(3) > 800 Then tmpImportance = CInt(tmpImportance * 0.66)
                    If poolImportance(4) > 800 Then tmpImportance = CInt(tmpImportance * 0.9)
                    If poolImportance(2) > 1600 Then tmpImportance = CInt(tmpImportance * 0.33)
                    If poolImportance(3) > 1600 Then tmpImportance = CInt(tmpImportance * 0.33)
                    If poolImportance(4) > 1600 Then tmpImportance = CInt(tmpImportance * 0.7)
                End If

                If (useRedAlarm = False) And (useOrangeAlarm = False) Then
                    If poolImportance(2) > 2400 Then tmpImportance = CInt(tmpImportance * 0.5)
                    If poolImportance(3) > 2400 Then tmpImportance = CInt(tmpImportance * 0.5)
                    If poolImportance(4) > 2400 Then tmpImportance = CInt(tmpImportance * 0.6)
                End If

                If useRedAlarm = False Then
                    If poolImportance(2) > 3600 Then tmpImportance = CInt(tmpImportance * 0.5)
                    If poolImportance(3) > 3600 Then tmpImportance = CInt(tmpImportance * 0.5)
                End If

                sl.Add(9, tmpImportance, 0, 0, 0, 0, 0, True, False)
            End If

            ' Pool 8 scores the HQ's item 10 stock against VAR_UnitsIdealAmmo, first with additive
            ' tiers and then with stacked multipliers. Stock at 0.15 of the ideal adds 985 to the
            ' base 5, and the multipliers take 990 through 1485, 2970, 7425 and 22275 to 77962.
            If t = 8 Then
                tmpImportance = 5

                If DrawMod.TGame.EventRelatedObj.Helper_NavyEnabled() = True Then
                    tmpImportance += CInt(itemNeedFromOther(10) / 10)
                End If
                stock = data.UnitObj(shqUnitNr).items.list.FindWeight(10, -1, -1, -1, -1, -1)
                If stock < VAR_UnitsIdealAmmo * 6 Then tmpImportance += 5
                If stock < VAR_UnitsIdealAmmo * 3 Then tmpImportance += 10
                If stock < VAR_UnitsIdealAmmo * 2 Then tmpImportance += 20
                If stock < VAR_UnitsIdealAmmo * 1 Then tmpImportance += 50
                If stock < VAR_UnitsIdealAmmo * 0.75 Then tmpImportance += 100
                If stock < VAR_UnitsIdealAmmo * 0.5 Then tmpImportance += 300
                If stock < VAR_UnitsIdealAmmo * 0.25 Then tmpImportance += 500
                If stock < VAR_UnitsIdealAmmo * 0.1 Then tmpImportance += 1200

                If stock < VAR_UnitsIdealAmmo * 1 Then tmpImportance = CInt(tmpImportance * 1.5)
                If stock < VAR_UnitsIdealAmmo * 0.75 Then tmpImportance *= 2
                If stock < VAR_UnitsIdealAmmo * 0.5 Then tmpImportance = CInt(tmpImportance * 2.5)
                If stock < VAR_UnitsIdealAmmo * 0.33 Then tmpImportance *= 3
                If stock < VAR_UnitsIdealAmmo * 0.2 Then tmpImportance = CInt(tmpImportance * 3.5)

                ' A stock above six times the ideal zeroes the score; with an ideal of 0, any
                ' positive stock does so.
                If stock > VAR_UnitsIdealAmmo * 6 Then
                    tmpImportance = 0
                End If

                sl.Add(8, tmpImportance, 0, 0, 0, 0, 0, True, False)
            End If

            ' Pool 10 runs from stage 3, or earlier when 0.66 times item 15 production is below
            ' need, that is, when production is under about 1.5 times need.
            If t = 10 And (shqStage >= 3 Or (itemProduction(15) * 0.66) < itemNeed(15)) Then
                tmpImportance = 5
                If DrawMod.TGame.EventRelatedObj.Helper_NavyEnabled() = True Then
                    tmpImportance += CInt(itemNeedFromOther(15) / 2)
                End If
                ' Item 15 production floors grow with the stage, and only the tier for the exact
                ' stage applies.
                If itemProduction(15) < 30 Then tmpImportance += 50
                If itemProduction(15) < 10 Then tmpImportance += 50
                If shqStage = 4 And itemProduction(15) < 100 Then tmpImportance += 100
                If shqStage = 5 And itemProduction(15) < 200 Then tmpImportance += 150
                If shqStage = 6 And itemProduction(15) < 300 Then tmpImportance += 200

                stock = data.UnitObj(shqUnitNr).items.list.FindWeight(15, -1, -1, -1, -1, -1)

                ' Each tier pairs a need-to-production ratio with a stock limit. The tiers stack,
                ' and each one needs both conditions.
                If itemNeed(15) * 1.4 > itemProduction(15) And stock < 500 Then tmpImportance += 25
                If itemNeed(15) * 1.3 > itemProduction(15) And stock < 1000 Then tmpImportance += 50
                If itemNeed(15) * 1.2 > itemProduction(15) And stock < 1500 Then tmpImportance += 100
                If itemNeed(15) * 1.1 > itemProduction(15) And stock < 2500 Then tmpImportance += 150
                If itemNeed(15) * 1 > itemProduction(15) And stock < 4000 Then tmpImportance += 200
                If itemNeed(15) * 0.8 > itemProduction(15) And stock < 8000 Then tmpImportance += 300
                If itemNeed(15) * 0.6 > itemProduction(15) And stock < 12000 Then tmpImportance += 600

                ' Stock measured against the units' ideal stacks up to 2725 when it falls below
                ' 0.32 of the ideal.
                If stock < VAR_UnitsIdealEnergy * 2 Then tmpImportance += 25
                If stock < VAR_UnitsIdealEnergy * 1.5 Then tmpImportance += 100
                If stock < VAR_UnitsIdealEnergy * 1 Then tmpImportance += 200
                If stock < VAR_UnitsIdealEnergy * 0.75 Then tmpImportance += 600
                If stock < VAR_UnitsIdealEnergy * 0.32 Then tmpImportance += 1800

                ' With more than 9000 in stock, four, six and eight turns of production cut the
                ' score to a third, a ninth and zero.
                If DrawMod.TGame.Data.UnitObj(shqUnitNr).items.list.FindWeight(15, -1, -1, -1, -1, -1) > 9000 Then
                    If DrawMod.TGame.Data.UnitObj(shqUnitNr).items.list.FindWeight(15, -1, -1, -1, -1, -1) > itemProduction(15) * 4 Then
                        tmpImportance = CInt(tmpImportance / 3)
                    End If
                    If DrawMod.TGame.Data.UnitObj(shqUnitNr).items.list.FindWeight(15, -1, -1, -1, -1, -1) > itemProduction(15) * 6 Then
                        tmpImportance = CInt(tmpImportance / 3)
                    End If
                    If DrawMod.TGame.Data.UnitObj(shqUnitNr).items.list.FindWeight(15, -1, -1, -1, -1, -1) > itemProduction(15) * 8 Then
                        tmpImportance = 0
                    End If
                End If
                ' Only when all three asset families are absent does the stage add 125 per level.
                If IsFamilyAssetTypePresentInZoneList(271, True) = False AndAlso IsFamilyAssetTypePresentInZoneList(361, True) = False AndAlso IsFamilyAssetTypePresentInZoneList(3011, True) = False Then
                    tmpImportance += shqStage * 125
                End If

                ' Keeps 0.8 of the score and adds 0.8 times need over production, with the ratio
                ' capped at 3. For example, 500 with need 90 and production 30 gives 400 + 1200 =
                ' 1600; with no production, the divisor is 1.
                tmpImportance = CInt(tmpImportance * 0.8) + CInt(tmpImportance * 0.8 * Min(3.0, itemNeed(15) / Math.Max(1, itemProduction(15))))

                If thereIsEnoughOilProductionForSomePlane(15) = True Then
                    tmpImportance = 0
                End If

                sl.Add(10, tmpImportance, 0, 0, 0, 0, 0, True, False)
            End If

            ' Pool 11 uses the same item 15 gate as pool 10 but scores item 3 against item 2
            ' production, an asset family, the item 15 shortage and delivery totals.
            If t = 11 And (shqStage >= 3 Or (itemProduction(15) * 0.66) < itemNeed(15)) Then
                tmpImportance = 10
                If DrawMod.TGame.EventRelatedObj.Helper_NavyEnabled() = True Then
                    tmpImportance += CInt(itemNeedFromOther(3) / 4)
                End If

                ' Item 3 production under a fifteenth of item 2 production stacks all four tiers,
                ' 750.
                If itemProduction(3) < CInt(itemProduction(2) / 15) Then tmpImportance += 400
                If itemProduction(3) < CInt(itemProduction(2) / 10) Then tmpImportance += 200
                If itemProduction(3) < CInt(itemProduction(2) / 6) Then tmpImportance += 100
                If itemProduction(3) < CInt(itemProduction(2) / 3) Then tmpImportance += 50
                If IsFamilyAssetTypePresentInZoneList(211, True) = False Then
                    tmpImportance += 300
                End If

                ' Only the first matching item 15 shortage tier applies.
                If itemProduction(15) * 4 < itemNeed(15) Then
                    tmpImportance += 800
                ElseIf itemProduction(15) * 3 < itemNeed(15) Then
                    tmpImportance += 400
                ElseIf itemProduction(15) * 2 < itemNeed(15) Then
                    tmpImportance += 200
                ElseIf (itemProduction(15) * 1.5) < itemNeed(15) Then
                    tmpImportance += 100
                ElseIf itemProduction(15) < itemNeed(15) Then
                    tmpImportance += 50
                End If
                ' These tiers use <=, so with an allocation total of 0 and no production, all four
                ' fire and add 1000.
                If itemProduction(3) <= CInt(tmpDeliverItems(3) / 12) Then tmpImportance += 100
                If itemProduction(3) <= CInt(tmpDeliverItems(3) / 28) Then tmpImportance += 200
                If itemProduction(3) <= CInt(tmpDeliverItems(3) / 40) Then tmpImportance += 300
                If itemProduction(3) <= CInt(tmpDeliverItems(3) / 60) Then tmpImportance += 400

                tmpImportance = CInt(tmpImportance * strategicAi.pathEco_American / 33)

                If VAR_FORCERATIO < 1 Then
                    tmpImportance = CInt(tmpImportance * 0.2) + CInt(tmpImportance * 0.8 * VAR_FORCERATIO * VAR_FORCERATIO * VAR_FORCERATIO)
                End If

                sl.Add(11, tmpImportance, 0, 0, 0, 0, 0, True, False)
            End If

            ' Pools 12 to 14 are gated by regime values looked up in the regime table by row key
            ' and RegimeId; a value of 100 or more opens a block.
            regimeRes = CInt(Val(data.StringListObj(slotRegimeRes).GetData2(0, 4, 1, RegimeId, 2)))
            If regimeRes >= 100 Then
                ' Pool 12 scores item 13 from stage 4: production plus stock against fractions of
                ' item 8 production, an asset family and delivery totals.
                If t = 12 And shqStage >= 4 Then
                    tmpImportance = 4
                    If DrawMod.TGame.EventRelatedObj.Helper_NavyEnabled() = True Then
                        tmpImportance += itemNeedFromOther(13) * 3
                    End If
                    stock = data.UnitObj(shqUnitNr).items.list.FindWeight(13, -1, -1, -1, -1, -1)
                    t17Prio = False
                    ' t17Prio records the deepest shortage tier so that stages 5 and 6 can double
                    ' the score again.
                    If itemProduction(13) + stock < CInt(itemProduction(8) / 120) Then
                        tmpImportance += 600
                        t17Prio = True
                    End If
                    If itemProduction(13) + stock < CInt(itemProduction(8) / 60) Then tmpImportance += 350
                    If itemProduction(13) + stock < CInt(itemProduction(8) / 40) Then tmpImportance += 150
                    If itemProduction(13) + stock < CInt(itemProduction(8) / 24) Then tmpImportance += 80
                    If itemProduction(13) + stock < CInt(itemProduction(8) / 12) Then tmpImportance += 40
                    If IsFamilyAssetTypePresentInZoneList(251, True) = False Then tmpImportance += 300 ' Fabrik
                    ' Only half the stock counts against the delivery totals.
                    stock = CInt(stock / 2)
                    If itemProduction(13) + stock <= CInt(tmpDeliverItems(13) / 12) Then tmpImportance += 100
                    If itemProduction(13) + stock <= CInt(tmpDeliverItems(13) / 24) Then tmpImportance += 200
                    If itemProduction(13) + stock <= CInt(tmpDeliverItems(13) / 36) Then tmpImportance += 300
                    If itemProduction(13) + stock <= CInt(tmpDeliverItems(13) / 48) Then tmpImportance += 400

                    ' Stages 5 and 6 each multiply by 1.5 and, with t17Prio set, by 2 more, so
                    ' stage 6 at the top tier multiplies by 9.
                    tmpImportance = CInt(tmpImportance * strategicAi.pathEco_American / 33)
                    If shqStage >= 5 Then tmpImportance = CInt(tmpImportance * 1.5)
                    If shqStage >= 6 Then tmpImportance = CInt(tmpImportance * 1.5)
                    If shqStage >= 5 And t17Prio = True Then tmpImportance = tmpImportance * 2
                    If shqStage >= 6 And t17Prio = True Then tmpImportance = tmpImportance * 2

                    If VAR_FORCERATIO < 1 Then
                        tmpImportance = CInt(tmpImportance * 0.2) + CInt(tmpImportance * 0.8 * VAR_FORCERATIO * VAR_FORCERATIO * VAR_FORCERATIO)
                    End If

                    sl.Add(12, tmpImportance, 0, 0, 0, 0, 0, True, False)
                End If
            End If
            regimeRes = CInt(Val(data.StringListObj(slotRegimeRes).GetData2(0, 324, 1, RegimeId, 2)))
            If regimeRes >= 100 Then
                If t = 13 And shqStage >= 5 Then
                    tmpImportance = 2
                    If DrawMod.TGame.EventRelatedObj.Helper_NavyEnabled() = True Then
                        tmpImportance += itemNeedFromOther(14) * 8
                    End If
                    stock = data.UnitObj(shqUnitNr).items.list.FindWeight(14, -1, -1, -1, -1, -1)
                    ' Pool 13 measures item 14 against item 13 production plus a third of item 13
                    ' stock. t18Prio marks the deepest tier for the stage-dependent boosts below.
                    partnerStock = CInt(data.UnitObj(shqUnitNr).items.list.FindWeight(13, -1, -1, -1, -1, -1) / 3)
                    t18Prio = False
                    If itemProduction(14) + stock < CInt((partnerStock + itemProduction(13)) / 15) Then
                        tmpImportance += 600
                        t18Prio = True
                    End If
                    If itemProduction(14) + stock < CInt((partnerStock + itemProduction(13)) / 12) Then tmpImportance += 400
                    If itemProduction(14) + stock < CInt((partnerStock + itemProduction(13)) / 9) Then tmpImportance += 150
                    If itemProduction(14) + stock < CInt((partnerStock + itemProduction(13)) / 6) Then tmpImportance += 60
                    If itemProduction(14) + stock < CInt((partnerStock + itemProduction(13)) / 3) Then tmpImportance += 30

                    tmpImportance = CInt(tmpImportance * strategicAi.pathEco_American / 33)

                    stock = CInt(stock / 2)
                    If itemProduction(14) + stock <= CInt(tmpDeliverItems(14) / 6) Then tmpImportance += 100
                    If itemProduction(14) + stock <= CInt(tmpDeliverItems(14) / 12) Then tmpImportance += 200
                    If itemProduction(14) + stock <= CInt(tmpDeliverItems(14) / 18) Then tmpImportance += 300
                    If itemProduction(14) + stock <= CInt(tmpDeliverItems(14) / 24) Then tmpImportance += 400
                    If shqStage >= 6 Then tmpImportance = CInt(tmpImportance * 1.5)
                    If shqStage >= 7 Then tmpImportance = CInt(tmpImportance * 1.5)
                    ' The halved stock is tested, and CInt(1/2) rounds to 0, so a stock of 0 or 1
                    ' doubles the score.
                    If stock = 0 Then tmpImportance = tmpImportance * 2
                    If shqStage >= 5 And t18Prio = True Then tmpImportance = CInt(tmpImportance * 1.25)
                    If shqStage >= 6 And t18Prio = True Then tmpImportance = CInt(tmpImportance * 1.5)
                    If shqStage >= 7 And t18Prio = True Then tmpImportance = CInt(tmpImportance * 1.5)

                    If VAR_FORCERATIO < 1 Then
                        tmpImportance = CInt(tmpImportance * 0.2) + CInt(tmpImportance * 0.8 * VAR_FORCERATIO * VAR_FORCERATIO * VAR_FORCERATIO)
                    End If

                    sl.Add(13, tmpImportance, 0, 0, 0, 0, 0, True, False)
                End If
            End If
            ' Pool 14 opens when any of three regime values reaches 100. The last two values also
            ' double the score and choose the mining-reserve multipliers below.
            regimeRes = CInt(Val(data.StringListObj(slotRegimeRes).GetData2(0, 318, 1, RegimeId, 2)))
            regimeResFuel = CInt(Val(data.StringListObj(slotRegimeRes).GetData2(0, 336, 1, RegimeId, 2)))
            regimeResAlt = CInt(Val(data.StringListObj(slotRegimeRes).GetData2(0, 320, 1, RegimeId, 2)))
            If regimeRes >= 100 Or regimeResFuel >= 100 Or regimeResAlt >= 100 Then
                ' Pool 14 scores item 4 from stage 6 against fractions of item 13 plus item 14
                ' production; t20Prio marks the deepest tier.
                If t = 14 And shqStage >= 6 Then
                    tmpImportance = 0
                    If DrawMod.TGame.EventRelatedObj.Helper_NavyEnabled() = True Then
                        tmpImportance += itemNeedFromOther(4) * 12
                    End If
                    t20Prio = False
                    If itemProduction(4) < CInt((itemProduction(13) + itemProduction(14)) / 40) Then
                        tmpImportance += 500
                        t20Prio = True
                    End If
                    If itemProduction(4) < CInt((itemProduction(13) + itemProduction(14)) / 24) Then tmpImportance += 350
                    If itemProduction(4) < CInt((itemProduction(13) + itemProduction(14)) / 16) Then tmpImportance += 200
                    If itemProduction(4) < CInt((itemProduction(13) + itemProduction(14)) / 12) Then tmpImportance += 100
                    If itemProduction(4) < CInt((itemProduction(13) + itemProduction(14)) / 8) Then tmpImportance += 40
                    If itemProduction(4) < CInt((itemProduction(13) + itemProduction(14)) / 4) Then tmpImportance += 20
                    ' Two path weights scale the score in turn, and at stage 7 with t20Prio set
                    ' the score then quadruples.
                    tmpImportance = CInt(tmpImportance * strategicAi.pathEco_American / 33)
                    tmpImportance = CInt(tmpImportance * strategicAi.pathTech_Artillery / 33)
                    If shqStage >= 6 And t20Prio = True Then tmpImportance = tmpImportance * 2
                    If shqStage >= 7 And t20Prio = True Then tmpImportance = tmpImportance * 2

                    ' Each of the two extra regime values that reaches 100 doubles the score
                    ' again.
                    If regimeResAlt >= 100 Then
                        tmpImportance = tmpImportance * 2
                    End If
                    If regimeResFuel >= 100 Then
                        tmpImportance = tmpImportance * 2
                    End If
                    ' With a mining reserve of 20 or more, low item 4 production multiplies the
                    ' score up to 8 times when the regimeResFuel value qualifies, and otherwise up
                    ' to 3 times. Below 20, the multiplier is 1.5 for production up to 6.
                    If itemMiningReserve(4) >= 20 Then
                        If regimeResFuel >= 100 Then ' Fuel
                            If itemProduction(4) <= 4 Then
                                tmpImportance = tmpImportance * 8
                            ElseIf itemProduction(4) <= 8 Then
                                tmpImportance = tmpImportance * 4
                            ElseIf itemProduction(4) <= 12 Then
                                tmpImportance = tmpImportance * 2
                            End If
                        ElseIf regimeResAlt >= 100 Then
                            If itemProduction(4) <= 2 Then
                                tmpImportance = tmpImportance * 3
                            ElseIf itemProduction(4) <= 4 Then
                                tmpImportance = tmpImportance * 2
                            ElseIf itemProduction(4) <= 6 Then
                                tmpImportance = CInt(tmpImportance * 1.5)
                            End If
                        End If
                    Else
                        If regimeResFuel >= 100 Or regimeResAlt >= 100 Then
                            If itemProduction(4) <= 2 Then
                                tmpImportance = CInt(tmpImportance * 1.5)
                            ElseIf itemProduction(4) <= 4 Then
                                tmpImportance = CInt(tmpImportance * 1.5)
                            ElseIf itemProduction(4) <= 6 Then
                                tmpImportance = CInt(tmpImportance * 1.5)
                            End If
                        End If
                    End If

                    If VAR_FORCERATIO < 1 Then
                        tmpImportance = CInt(tmpImportance * 0.2) + CInt(tmpImportance * 0.8 * VAR_FORCERATIO * VAR_FORCERATIO * VAR_FORCERATIO)
                    End If

                    sl.Add(14, tmpImportance, 0, 0, 0, 0, 0, True, False)
                End If
            End If

            ' Pool 4 with no preferred asset type hands its score to pool 1, whose entry was set
            ' in pass 1. poolOrigImportance(1) keeps the earlier value, so pools 6 and 7, which
            ' read it, see the score without this transfer. Pool 4 itself is zeroed further down
            ' unless it has a preferred OOB.
            If t = 4 AndAlso poolPreferedAssetType(4) < 1 Then
                If sl.FindWeight(4, -1, -1, -1, -1, -1) > 0 Then
                    ai.AddLog("Transferred Oil Importance to Food Pool: +" & sl.FindWeight(4, -1, -1, -1, -1, -1).ToString & ".")
                    poolImportance(1) += sl.FindWeight(4, -1, -1, -1, -1, -1)
                End If
            End If

            sl.Sort()
            If sl.Counter > -1 Then
                ' The score is clamped at 0 before it is stored in both arrays.
                poolImportance(t) = sl.FindWeight(t, -1, -1, -1, -1, -1)
                If poolImportance(t) < 0 Then
                    poolImportance(t) = 0
                End If
                ' poolOrigImportance keeps the score from before the target-asset rule below;
                ' later passes read this value for pools 1 and 6.
                poolOrigImportance(t) = poolImportance(t)
                rawText = poolImportance(t).ToString
                rawImportance = poolImportance(t)
                ' A pool without a preferred asset type or OOB is zeroed, except pools 8 and 9.
                If poolPreferedAssetType(t) < 1 And poolPreferedOob(t) < 1 And t <> 9 And t <> 8 Then
                    poolImportance(t) = 0
                End If
                modText = poolImportance(t).ToString

                ai.AddLog("Pool: " & poolName(t) & "[" & t.ToString & "], Raw Importance: " & rawText & ", After Target Asset Mod: " & modText)

                ' Pools 1, 2, 4, 6, 11 and 14 write a regime key built from the HQ's historical id
                ' and a suffix.
                keyName = "aiShq" & shqHisId.ToString & "_"
                writeKey = False
                If t = 1 Then keyName &= "food" : writeKey = True
                If t = 2 Then keyName &= "metal" : writeKey = True
                If t = 4 Then keyName &= "oil" : writeKey = True
                If t = 6 Then keyName &= "water" : writeKey = True
                If t = 11 Then keyName &= "rare" : writeKey = True
                If t = 14 Then keyName &= "radio" : writeKey = True

                ' Maps pools to the mined item they track: pool 4 to item 1, 2 to 2, 11 to 3, 14
                ' to 4 and 6 to 5. Other pools get 0 and skip the reserve check.
                itemNr = 0
                If t = 4 Then itemNr = 1
                If t = 2 Then itemNr = 2
                If t = 11 Then itemNr = 3
                If t = 14 Then itemNr = 4
                If t = 6 Then itemNr = 5
                ' Demand counts need plus a fifth of the delivery total.
                iplusImp = itemNeed(itemNr)
                If itemNr > 0 Then
                    iplusImp += CInt(tmpDeliverItems(itemNr) / 5)
                End If
                newItemsPro = 0
                If itemNr > 0 And iplusImp > 0 Then
                    ' Works out how many turns the mining reserve lasts. For example, reserve 1200
                    ' against demand 80 + 300/5 = 140 gives 1200/141 ≈ 8.5, which rounds to 9 and
                    ' so scores 3000; pool 4 quarters this to 750.
                    reserveTurns = CInt(itemMiningReserve(itemNr) / (iplusImp + 1))
                    If reserveTurns <= 5 Then
                        newItemsPro = 5000
                    ElseIf reserveTurns <= 10 Then
                        newItemsPro = 3000
                    ElseIf reserveTurns <= 17 Then
                        newItemsPro = 1500
                    ElseIf reserveTurns <= 25 Then
                        newItemsPro = 600
                    ElseIf reserveTurns <= 35 Then
                        newItemsPro = 200
                    Else
                        newItemsPro = 0
                    End If
                    If t = 4 Then
                        newItemsPro = CInt(newItemsPro / 4)
                    End If
                End If
                If writeKey = True Then
                    ' The key holds the importance lost to the target-asset rule (the raw score
                    ' when the pool was zeroed, else 0) plus the reserve bonus, never below 0.
                    tmpImportance = rawImportance - poolImportance(t)
                    tmpImportance += newItemsPro
                    If tmpImportance < 0 Then
                        tmpImportance = 0
                    End If
                    data.StringListObj(slotRegimeKeys).SetData2(0, RegimeId, 1, keyName, 2, tmpImportance, True)
                End If
            End If
        Next

        ' Counts front and border hexes over the whole map with inclusive bounds. The front count
        ' is then raised to a third of the border count and to at least 3, so the ratio below
        ' never divides by zero.
        For mapX = 0 To data.MapObj(0).MapWidth
            For mapY = 0 To data.MapObj(0).MapHeight
                If frontlinesMatrix.Value(mapX, mapY) > 0 Then
                    frontHexCount += 1
                End If
            Next
        Next
        For mapX = 0 To data.MapObj(0).MapWidth
            For mapY = 0 To data.MapObj(0).MapHeight
                If borderMatrix.Value(mapX, mapY) > 0 Then
                    borderHexCount += 1
                End If
            Next
        Next
        If borderHexCount / 3 > frontHexCount Then
            frontHexCount = CInt(borderHexCount / 3)
        End If
        If 3 > frontHexCount Then
            frontHexCount = 3
        End If
        ' Counts units of the regime whose turn it is that have PreDef -1, sit inside this HQ's
        ' chain and have AIAttack other than 1.
        For t = 0 To data.UnitCounter
            If data.UnitObj(t).Regime = data.Turn And data.UnitObj(t).PreDef = -1 Then
                If ai.game.HandyFunctionsObj.IsUnitInHQChain(t, shqUnitNr) = True Then
                    If data.UnitObj(t).AIAttack <> 1 Then
                        usedProdTurns += 1
                    End If
                End If
            End If
        Next
        ' Units per front hex decide how much score moves between pools 7 and 9. For example, 12
        ' units over 40 hexes gives 0.3, which moves 32 percent of pool 7 to pool 9.
        iborderMod = CSng(usedProdTurns / frontHexCount)

        moveToOob = 0
        moveToReplacements = 0
        ' Below 0.07, half of pool 9 moves to pool 7; from 0.07 to 0.18, nothing moves.
        If iborderMod < 0.07 Then
            moveToOob = CInt(poolImportance(9) * 0.5)
            moveToReplacements = 0
        ElseIf iborderMod < 0.18 Then
        ElseIf iborderMod < 0.32 Then
            moveToOob = 0
            moveToReplacements = CInt(poolImportance(7) * 0.32)
        ElseIf iborderMod < 0.45 Then
            moveToOob = 0
            moveToReplacements = CInt(poolImportance(7) * 0.42)
        ElseIf iborderMod < 0.8F Then
            moveToOob = 0
            moveToReplacements = CInt(poolImportance(7) * 0.54)
        ElseIf iborderMod < 1.5 Then
            moveToOob = 0
            moveToReplacements = CInt(poolImportance(7) * 0.66)
        Else
            moveToOob = 0
            moveToReplacements = CInt(poolImportance(7) * 0.8)
        End If

        ' Pool 9 loses exactly what pool 7 gains, so the sum of the two stays the same.
        If moveToOob > 0 Then
            poolImportance(9) -= moveToOob
            poolImportance(7) += moveToOob
            ai.AddLog("Moved " & moveToOob.ToString & " Importance from REPLACEMENTS to OOB.")
        End If

        ' The move to pool 9 happens only when pool 7 has no preferred TOE.
        If moveToReplacements > 0 Then
            If poolPreferedToe(7) < 1 Then
                poolImportance(9) += moveToReplacements
                poolImportance(7) -= moveToReplacements
                ai.AddLog("Moved " & moveToReplacements.ToString & " Importance from OOB to REPLACEMENTS.")
            End If
        End If

        ' Navy situations apply only while the navy helper is on and iNotUsingNavy is False. The
        ' situation is read from the HQ's historical unit, and situation 1 zeroes every pool
        ' except 8 and 9.
        If DrawMod.TGame.EventRelatedObj.Helper_NavyEnabled() = True And strategicAi.iNotUsingNavy = False Then
            Dim sitType As Integer
            sitType = data.HistoricalUnitObj(shqHisNr).GiveHisVarValue(1025001)
            If sitType = 1 Then
                For t = 1 To poolCounter
                    If t <> 9 And t <> 8 Then
                        poolImportance(t) = 0
                        ai.AddLog("Set " & poolName(t) & " to 0 because MINIMAL ISLAND.")
                    End If
                Next
            End If

            ' Situation 2 zeroes all pools except 2, 4, 8, 9 and 11. Of those, pools 2, 4 and 11
            ' keep a score only when itemNeedFromOther at the pool index is at least 1, and then
            ' get +100 plus a multiple of it; for example, need 30 for pool 11 adds 100 + 120.
            If sitType = 2 Then
                For t = 1 To poolCounter
                    If t <> 9 And t <> 2 And t <> 11 And t <> 4 And t <> 8 Then
                        poolImportance(t) = 0
                        ai.AddLog("Set " & poolName(t) & " to 0 because RESOURCE ISLAND.")
                    ElseIf t = 2 Or t = 11 Or t = 4 Then
                        If itemNeedFromOther(t) < 1 Then
                            poolImportance(t) = 0
                            ai.AddLog("Set " & poolName(t) & " to 0 because NO SHORTAGE AT CORE ISLAND.")
                        Else
                            poolImportance(t) += 100

                            If t = 2 Then
                                poolImportance(t) += itemNeedFromOther(t) * 2
                            End If
                            If t = 4 Then
                                poolImportance(t) += itemNeedFromOther(t)
                            End If
                            If t = 11 Then
                                poolImportance(t) += itemNeedFromOther(t) * 4
                            End If

                            ai.AddLog("Increased" & poolName(t) & " +100 because RESOURCE ISLAND.")
                        End If
                    End If
                Next
            End If
        End If

        ' Writes the log gathered since ClearLog under the same name.
        ai.WriteLog(fullLog)

    End Sub

End Class
