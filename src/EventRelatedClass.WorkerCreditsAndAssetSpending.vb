' Models how workers' credits are valued and spent at traders. ForWorkers_CreditsValueModifier
' turns capital price indexes, a global scaling value and region or zone culture and commerce into
' one multiplier. The two SpendAssetCredits functions randomly choose a set of item triples by
' tech level, split the budget across them and merge the results into a weighted score and a tax
' ratio. ForWorkers_ZoneEconomy_Helper_CreditsBuyTraderItems does the buying: it draws down trader
' stock, credits the trader and the region's sales tax, and writes log rows. The base-price path
' of ZoneEconomy_Helper_SpendAssetCredits also settles rebates and debts on the HelperEconomyData
' it receives by reference.
Partial Public Class EventRelatedClass

    Public Function ForWorkers_CreditsValueModifier(regId As Integer, Optional specificZoneId As Integer = -1) As Single
        ' When the data's Designer value is below 243, the whole calculation is skipped and a
        ' neutral multiplier of 1 is returned.
        If CInt(Val(game.Data.Designer)) < 243 Then
            Return 1.0F
        End If
        Dim i As Integer
        Dim stringListFile As String = "SE_Data"
        Dim foodPriceIndex As Integer
        Dim waterPriceIndex As Integer
        Dim metalPriceIndex As Integer
        Dim oilPriceIndex As Integer
        Dim rareMetPriceIndex As Integer
        Dim machPriceIndex As Integer
        Dim techPriceIndex As Integer

        Dim foodWeight As Single
        Dim metalWeight As Single
        Dim oilWeight As Single
        Dim rareMetWeight As Single
        Dim techWeight As Single
        Dim machWeight As Single

        Dim pd_commerce As Integer
        Dim commerceQuotient As Single
        Dim pd_culture As Integer
        Dim pd_cultureLevelFraction As Integer
        Dim pd_regionCurrentCulture As Integer
        Dim pd_cultureGapTotal As Integer
        Dim pd_trmi As Integer
        Dim zoneId As Integer
        Dim regId2 As Integer
        Dim zw As Integer
        Dim pd_pop As Integer
        Dim pd_worker As Integer
        Dim pd_popTotal As Integer
        Dim com As Integer
        Dim pd_cm As Integer
        Dim rp As Integer

        Dim slotMainZoneData As Integer
        Dim slotRegionTechData As Integer
        Dim slotRegionPopData As Integer
        Dim regionPopData As Integer
        Dim slotRegData As Integer
        Dim slotCapitalPriceIndexes As Integer
        Dim slotSeStratData As Integer
        Dim slotregGovHelperData0 As Integer

        ' Every list is resolved from its numeric id before any read. The same ids are used as
        ' SE_Data 298, 160 and 210 in the helper below, so both sides read and write the same
        ' tables.
        Dim slotZoneList As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(stringListFile, 123, 0, 0))
        slotMainZoneData = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(stringListFile, 160, 0, 0))
        slotRegionTechData = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListFile, 147, 0, 0)) 'region tech data
        slotRegionPopData = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 298, 0, 0))
        regionPopData = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(stringListFile, 148, 0, 0))
        slotRegData = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(stringListFile, 144, 0, 0))
        slotCapitalPriceIndexes = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListFile, 292, 0, 0))
        slotSeStratData = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(stringListFile, 210, 0, 0))
        'REM ++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++

        Dim techLevel As Integer = CInt(Val(game.Data.StringListObj(slotSeStratData).GetData2(0, regId, 1, "techLevel", 2)))

        'REM we need price indexes
        rp = game.Data.Round
        ' Rounds above 2 read the previous round's column. Rounds 1 and 2 read their own, so the
        ' index lookups below are keyed by the current turn and this adjusted round.
        If rp > 2 Then
            rp -= 1
        End If

        foodPriceIndex = Val(game.Data.StringListObj(slotCapitalPriceIndexes).GetData4(0, "Capital Price Indexes", 1, game.Data.Turn.ToString, 2, "Food Price Index", 3, rp.ToString, 4))
        Dim priceSum As Integer
        Dim avgPriceIndex As Integer
        Dim totalWeightsUsed As Single
        Dim factor1 As Single
        Dim factor2 As Single
        waterPriceIndex = Val(game.Data.StringListObj(slotCapitalPriceIndexes).GetData4(0, "Capital Price Indexes", 1, game.Data.Turn.ToString, 2, "Water Price Index", 3, rp.ToString, 4))
        metalPriceIndex = Val(game.Data.StringListObj(slotCapitalPriceIndexes).GetData4(0, "Capital Price Indexes", 1, game.Data.Turn.ToString, 2, "Metal Price Index", 3, rp.ToString, 4))
        oilPriceIndex = Val(game.Data.StringListObj(slotCapitalPriceIndexes).GetData4(0, "Capital Price Indexes", 1, game.Data.Turn.ToString, 2, "Oil Price Index", 3, rp.ToString, 4))
        rareMetPriceIndex = Val(game.Data.StringListObj(slotCapitalPriceIndexes).GetData4(0, "Capital Price Indexes", 1, game.Data.Turn.ToString, 2, "Rare Metals Price Index", 3, rp.ToString, 4))
        machPriceIndex = Val(game.Data.StringListObj(slotCapitalPriceIndexes).GetData4(0, "Capital Price Indexes", 1, game.Data.Turn.ToString, 2, "Machines Price Index", 3, rp.ToString, 4))
        techPriceIndex = Val(game.Data.StringListObj(slotCapitalPriceIndexes).GetData4(0, "Capital Price Indexes", 1, game.Data.Turn.ToString, 2, "Hi-Tech Price Index", 3, rp.ToString, 4))

        'REM ++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++

        'REM first workers - set us some values
        oilWeight = 0.4F
        ' Base weights come to 1.3 (food 0.2, water 0.2, metal 0.45, oil 0.4, rare metals 0.05).
        ' Tech level 4 or 5 raises the total to 1.84, and level 6 and up raises it to 3.04. Water
        ' never gains weight.
        Dim waterWeight As Single = 0.2F
        metalWeight = 0.4F
        foodWeight = 0.2F

        metalWeight += 0.05F
        rareMetWeight += 0.05F

        If techLevel > 3 Then
            metalWeight += 0.2F
            rareMetWeight += 0.2F
            machWeight += 0.07F
            techWeight += 0.07F
        End If
        If techLevel > 5 Then
            metalWeight += 0.2F
            rareMetWeight += 0.2F
            foodWeight += 0.2F
            oilWeight += 0.2F
            machWeight += 0.2F
            techWeight += 0.2F
        End If
        'go
        priceSum += CInt(foodPriceIndex * foodWeight)
        ' Each weighted term is rounded to an integer before it is added, so a small weight times
        ' a small index can add nothing to priceSum while its weight still counts in
        ' totalWeightsUsed.
        totalWeightsUsed += foodWeight

        priceSum += CInt(waterPriceIndex * waterWeight)
        totalWeightsUsed += waterWeight

        priceSum += CInt(metalPriceIndex * metalWeight)
        totalWeightsUsed += metalWeight

        priceSum += CInt(oilPriceIndex * oilWeight)
        totalWeightsUsed += oilWeight

        priceSum += CInt(rareMetPriceIndex * rareMetWeight)
        totalWeightsUsed += rareMetWeight

        priceSum += CInt(machPriceIndex * machWeight)
        totalWeightsUsed += machWeight

        priceSum += CInt(techPriceIndex * techWeight)
        totalWeightsUsed += techWeight

        ' This is a weighted mean. With every index at 100 and base weights, priceSum is
        ' 20+20+45+40+5 = 130, and 130 / 1.3 = 100, so factor1 below becomes 1.
        avgPriceIndex = CInt(priceSum / totalWeightsUsed) 'average price index

        factor1 = 1.0F

        ' Prices above the 100 baseline give a factor below 1. For example, an average of 200
        ' gives 0.5. A zero or negative average falls back to 1.
        If avgPriceIndex > 0 Then
            factor1 = 100 / avgPriceIndex
        Else
            factor1 = 1
        End If

        ' Very small factors are lifted to stepped floors, so the result is never below 0.2. For
        ' example, 0.07 becomes 0.25, while anything from 0.3 up is left alone.
        If factor1 < 0.05 Then
            factor1 = 0.2
        ElseIf factor1 < 0.1 Then
            factor1 = 0.25
        ElseIf factor1 < 0.2 Then
            factor1 = 0.3
        ElseIf factor1 < 0.3 Then
            factor1 = 0.35
        End If


        ' Each band above 3 is compressed a little harder, then the result is capped at 10. For
        ' example, 6 becomes 3 + 3*0.8 = 5.4, and since that exceeds 5 it becomes 5 + 0.4*0.6 =
        ' 5.24.
        If factor1 > 3 Then factor1 = 3.0F + CSng((factor1 - 3.0F) * 0.8)
        If factor1 > 5 Then factor1 = 5.0F + CSng((factor1 - 5.0F) * 0.6)
        If factor1 > 7 Then factor1 = 7.0F + CSng((factor1 - 7.0F) * 0.4)
        If factor1 > 9 Then factor1 = 9.0F + CSng((factor1 - 9.0F) * 0.2)
        If factor1 > 10 Then factor1 = 10
        slotregGovHelperData0 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 156, 0, 0))
        ' Row 50, column 2 of this list is divided by 1000. A zero or negative result leaves
        ' factor1 as it is. Otherwise values above 5 are compressed (8 gives 4 + 2 = 6), values
        ' below 0.2 are raised to 0.2, and factor1 is divided by the result, so a larger factor2
        ' lowers factor1.
        factor2 = CInt(Val(game.Data.StringListObj(slotregGovHelperData0).GetData(0, 50, 2))) / 1000
        If factor2 > 0 Then
            If factor2 > 5 Then factor2 = 4.0F + CSng(Math.Sqrt(factor2 - 4.0F))
            If factor2 < 0.2F Then factor2 = 0.2F
            factor1 = factor1 * 1.0F / factor2
        End If

        ' The division can push factor1 back under 0.3, so the same stepped floors are applied
        ' again.
        If factor1 < 0.05 Then
            factor1 = 0.2
        ElseIf factor1 < 0.1 Then
            factor1 = 0.25
        ElseIf factor1 < 0.2 Then
            factor1 = 0.3
        ElseIf factor1 < 0.3 Then
            factor1 = 0.35
        End If

        ' Values under 0.8 are pulled halfway up to 0.8 (0.4 becomes 0.6, so the minimum is now
        ' 0.5). Values over 2 are square-root compressed (5 becomes 3). Because factor1 is at most
        ' 10 / 0.2 = 50 before this, it ends between 0.5 and 8.
        If factor1 < 0.8F Then factor1 = (0.8F + factor1) / 2.0F
        If factor1 > 2.0F Then factor1 = 1.0F + CSng(Math.Sqrt(factor1 - 1.0F))

        com = 0
        pd_cm = 0

        ' Each zone row whose column 8 equals regId is included, filtered to column 0 =
        ' specificZoneId unless that is -1. Culture is summed weighted by pop plus worker counts,
        ' and pd_cm totals those counts for the weighted average.
        For i = 0 To game.Data.StringListObj(slotZoneList).Length
            zoneId = Val(game.Data.StringListObj(slotZoneList).Data(i, 8))
            regId2 = Val(game.Data.StringListObj(slotZoneList).Data(i, 0))
            If zoneId = regId And (regId2 = specificZoneId Or specificZoneId = -1) Then
                zw = 0
                zw = Val(game.Data.StringListObj(slotMainZoneData).GetData2(0, regId2, 1, "culture", 2))

                pd_pop = Val(game.Data.StringListObj(slotMainZoneData).GetData2(0, regId2, 1, "pop", 2))
                pd_popTotal = pd_pop
                pd_worker = Val(game.Data.StringListObj(slotMainZoneData).GetData2(0, regId2, 1, "worker", 2))
                pd_popTotal += pd_worker
                com += zw * pd_popTotal
                pd_cm += pd_popTotal

            End If
        Next

        pd_trmi = regId
        pd_culture = Val(game.Data.StringListObj(slotSeStratData).GetData2(0, pd_trmi, 1, "cultureLevel", 2))
        pd_cultureLevelFraction = Val(game.Data.StringListObj(slotSeStratData).GetData2(0, pd_trmi, 1, "cultureLevelFraction", 2))
        ' The region's culture combines the level and its hundredths. For example, level 3 with
        ' fraction 45 gives 345, and the gap total is CInt(34.5) = 34 under banker's rounding.
        pd_regionCurrentCulture = pd_culture * 100 + pd_cultureLevelFraction
        pd_cultureGapTotal = CInt(pd_regionCurrentCulture / 10)
        ' For a single zone, the population-weighted zone culture replaces the region figure.
        ' Math.Max guards the division when no rows matched or the population is zero.
        If specificZoneId > -1 Then pd_cultureGapTotal = CInt(com / Math.Max(pd_cm, 1))

        pd_commerce = Val(game.Data.StringListObj(slotSeStratData).GetData2(0, pd_trmi, 1, "commerce", 2))
        ' The larger of commerce and 50 minus half the gap is scaled into a 0–1 share. For
        ' example, gap 40 and commerce 10 give max(30, 10) = 30, and (30*0.75 + 25)/100 = 0.475.
        commerceQuotient = (Math.Max(50 - CInt(pd_cultureGapTotal / 2), pd_commerce) * 0.75 + 25) / 100
        If commerceQuotient > 1.0F Then commerceQuotient = 1.0F
        If commerceQuotient < 0.0F Then commerceQuotient = 0.0F

        ' This blends the price factor toward 1 by the commerce share. At 0 the prices have no
        ' effect, and at 1 they count fully. With factor1 0.65 and share 0.475, the result is
        ' 0.30875 + 0.525 = 0.83375.
        factor1 = factor1 * commerceQuotient + (1.0F * (1.0F - commerceQuotient))

        ' The factor is inverted, so prices above the baseline make credits count for more.
        ' Because factor1 lies between 0.5 and 8 here, the returned value lies between 0.125 and
        ' 2. For example, 0.83375 returns about 1.2.
        If factor1 > 0 Then
            factor1 = 1 / factor1
        Else
            factor1 = 10
        End If

        Return factor1
    End Function

    Public Function ForWorkers_ZoneEconomy_Helper_SpendAssetCredits(regId As Integer, zoneId As Integer, crd As Integer, techLevel As Integer) As Coordinate
        'returns: x = weighted shortage score, data1 = wealth tax as percentage of credits
        Dim hungryCount As Integer = 0
        Dim thirstyCount As Integer = 0
        Dim otherCount As Integer = 0
        Dim hungrySum As Integer
        Dim crdBase As Integer
        Dim dueWealthTax As Integer
        Dim dd As Integer
        hungrySum = 0
        crdBase = crd
        dueWealthTax = 0

        ' And binds tighter than Or, so this reads as (techLevel <= 3 And roll < 80) Or roll < 25.
        ' And and Or do not short-circuit, so both Next calls draw from RandyNumber every time.
        ' The ElseIf draws two more numbers when it is reached.
        If techLevel <= 3 And DrawMod.RandyNumber.Next(0, 100) < 80 Or DrawMod.RandyNumber.Next(0, 100) < 25 Then
            Dim co As Coordinate
            ' crdBase / 2 is a Double that is converted to the Integer parameter with banker's
            ' rounding, so a budget of 7 passes 4 to each half. Only x and data1 of each result
            ' are used here.
            co = ForWorkers_ZoneEconomy_Helper_CreditsBuyTraderItems(regId, zoneId, crdBase / 2, 7, 1, 5)
            dd = co.x
            dueWealthTax += co.data1
            If dd > 0 Then hungryCount += dd

            co = ForWorkers_ZoneEconomy_Helper_CreditsBuyTraderItems(regId, zoneId, crdBase / 2, 1, 2, 2)
            dd = co.x
            dueWealthTax += co.data1
            If dd > 0 Then thirstyCount += dd

        ElseIf techLevel <= 5 And DrawMod.RandyNumber.Next(0, 100) < 70 Or DrawMod.RandyNumber.Next(0, 100) < 33 Then
            Dim co As Coordinate
            co = ForWorkers_ZoneEconomy_Helper_CreditsBuyTraderItems(regId, zoneId, crdBase / 2, 7, 1, 2)
            dd = co.x
            dueWealthTax += co.data1
            If dd > 0 Then hungryCount += dd

            co = ForWorkers_ZoneEconomy_Helper_CreditsBuyTraderItems(regId, zoneId, crdBase / 2, 2, 2, 3)
            dd = co.x
            dueWealthTax += co.data1
            If dd > 0 Then thirstyCount += dd
        Else
            Dim co As Coordinate
            ' The third branch splits the budget into thirds across three purchase groups instead
            ' of two halves.
            co = ForWorkers_ZoneEconomy_Helper_CreditsBuyTraderItems(regId, zoneId, crdBase / 3, 7, 1, 5)
            dd = co.x
            dueWealthTax += co.data1
            If dd > 0 Then hungryCount += dd

            co = ForWorkers_ZoneEconomy_Helper_CreditsBuyTraderItems(regId, zoneId, crdBase / 3, 2, 2, 3)
            dd = co.x
            dueWealthTax += co.data1
            If dd > 0 Then thirstyCount += dd

            co = ForWorkers_ZoneEconomy_Helper_CreditsBuyTraderItems(regId, zoneId, crdBase / 3, 4, 13, 14)
            dd = co.x
            dueWealthTax += co.data1
            If dd > 0 Then otherCount += dd
        End If
        ' Units bought by the first group count 10 each, the second 20 and the third 30. For
        ' example, 5, 3 and 2 units give 50 + 60 + 60 = 170.
        If hungryCount > 0 Then hungrySum += hungryCount * 10
        If thirstyCount > 0 Then hungrySum += thirstyCount * 20
        If otherCount > 0 Then hungrySum += otherCount * 30

        ForWorkers_ZoneEconomy_Helper_SpendAssetCredits.x = hungrySum
        ForWorkers_ZoneEconomy_Helper_SpendAssetCredits.y = 0
        ForWorkers_ZoneEconomy_Helper_SpendAssetCredits.data1 = 100
        ' data1 is the helper's dueWealthTax as a percentage of the full budget. For example, 60
        ' against 400 credits gives 15. It stays 100 when there is no tax or no budget.
        If dueWealthTax > 0 And crd > 0 And dueWealthTax > 0 Then ForWorkers_ZoneEconomy_Helper_SpendAssetCredits.data1 = 100 * dueWealthTax / crd
    End Function

    ''' <summary>
    ''' The budget is split across up to three item ids and bought from the zone's trader at the
    ''' trader's price plus the region sales tax. The trader's stock and credit total and the
    ''' region's credits are updated, and log rows are added. Early exits leave data1 and data2 at
    ''' 0.
    ''' </summary>
    Public Function ForWorkers_ZoneEconomy_Helper_CreditsBuyTraderItems(RegId As Integer, zoneId As Integer, crd As Integer, itm1 As Integer, itm2 As Integer, itm3 As Integer) As Coordinate
        Dim slotPopData As Integer
        Dim slotTradeItems As Integer
        slotPopData = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 298, 0, 0))

        slotTradeItems = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 251, 0, 0))

        Dim items As Integer
        Dim hungryCount As Integer
        Dim hungrySum As Integer
        Dim thirstySum As Integer
        Dim dueWealthTax As Integer
        Dim totalPuches As Integer
        Dim crdTotal As Integer
        Dim crdUsed As Integer
        Dim dueTax2 As Integer
        Dim credits As Integer
        Dim hin1 As Integer
        Dim trader_zone As Integer
        Dim inttemp As Integer
        Dim dd As Integer
        Dim slotMainZoneData As Integer
        Dim slotZoneHyperInfo As Integer
        Dim slotZoneTraderData As Integer
        Dim slotZonetraderSales As Integer
        Dim slottraderStocks As Integer
        Dim slotRegionTradeHelper0 As Integer
        Dim slot149 As Integer

        slotZoneTraderData = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Trade", 252, 0, 0))
        slotZonetraderSales = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Trade", 253, 0, 0))
        slottraderStocks = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Trade", 254, 0, 0))
        slotRegionTradeHelper0 = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 210, 0, 0))
        slot149 = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 149, 0, 0))

        ' Column 1 for this zone gives the trader to buy from. A value below 1 means there is
        ' none, and nothing is spent or written.
        trader_zone = Val(game.Data.StringListObj(slotZonetraderSales).GetData(0, zoneId, 1))

        slotMainZoneData = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 160, 0, 0))

        slotZoneHyperInfo = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 400, 0, 0))

        thirstySum = 0
        If trader_zone < 1 Then
            ForWorkers_ZoneEconomy_Helper_CreditsBuyTraderItems.x = 0
            ForWorkers_ZoneEconomy_Helper_CreditsBuyTraderItems.y = 0
            Exit Function
        End If

        ' The sales tax rate and region credits are read once here. Credits gathers tax across all
        ' three items and is written back at the end.
        dueTax2 = Val(game.Data.StringListObj(slotRegionTradeHelper0).GetData2(0, RegId, 1, "salesTax", 2))
        credits = Val(game.Data.StringListObj(slotRegionTradeHelper0).GetData2(0, RegId, 1, "credits", 2))
        items = 0
        ' Only positive item ids count toward the divisor used to split the budget.
        If itm1 > 0 Then items += 1
        If itm2 > 0 Then items += 1
        If itm3 > 0 Then items += 1

        hungryCount = 0
        hungrySum = 0
        dueWealthTax = 0

        If items < 1 Then
            ForWorkers_ZoneEconomy_Helper_CreditsBuyTraderItems.x = 0
            ForWorkers_ZoneEconomy_Helper_CreditsBuyTraderItems.y = 0
            Exit Function
        End If

        crdTotal = crd
        crdUsed = 0
        totalPuches = 0

        ' A positive occupation mode zeroes the sales tax for every item in this call. Negative
        ' stored values are clamped to 0.
        Dim occupationmode As Integer = Math.Max(0, CInt(Val(DrawMod.TGame.Data.StringListObj(slotMainZoneData).GetData2(0, zoneId, 1, "occupationMode", 2))))
        For dd = 1 To 3
            Dim itmName As String
            Dim itm As Integer = 0
            itmName = ""
            If dd = 1 Then itm = itm1
            If dd = 2 Then itm = itm2
            If dd = 3 Then itm = itm3

            Dim amount As Integer
            ' Each item gets an equal share. For example, 300 credits over 3 items gives 100 each,
            ' and any share left unspent is added to the next item's share.
            amount = crdTotal / items

            If crdUsed > 0 Then
                amount += crdUsed
                crdUsed = 0
            End If

            itmName = game.Data.StringListObj(slot149).GetData(0, itm, 1)
            Dim cre As Integer
            Dim hea As Integer
            Dim slemed As Integer
            Dim amoun As Integer
            cre = Val(game.Data.StringListObj(slottraderStocks).GetData2(0, trader_zone, 1, itm, 2)) 'sellfrom
            hea = Val(game.Data.StringListObj(slottraderStocks).GetData2(0, trader_zone, 1, itm, 3)) 'count
            hin1 = Val(game.Data.StringListObj(slottraderStocks).GetData2(0, trader_zone, 1, itm, 4)) 'base price

            ' Column 5 of the trade item list is doubled with a floor of 100. It feeds only
            ' dueWealthTax, per 100 units bought.
            slemed = Val(game.Data.StringListObj(slotTradeItems).GetData(0, itm, 5)) 'item price start, not base
            slemed *= 2
            If slemed < 100 Then slemed = 100
            amoun = hin1
            If occupationmode > 0 Then dueTax2 = 0
            Dim veryLast As Integer = amoun
            ' Tax is rounded up per price unit. For example, a price of 50 at 10% tax gives 50 + 5
            ' = 55.
            If dueTax2 > 0 Then veryLast += Math.Ceiling(amoun * dueTax2 / 100)

            Dim boughtAmount As Integer = 0
            ' Prices are per 100 units. For example, 300 credits at 55 buys Floor(300 / 0.55) =
            ' 545 units. A zero price buys nothing.
            If veryLast > 0 Then boughtAmount = Math.Floor(amount / (veryLast / 100))
            ' No more than a quarter of the trader's combined stock can be bought. For example,
            ' 1000 + 200 caps the 545 above at 300.
            If boughtAmount > CInt((cre + hea) / 4) Then boughtAmount = (cre + hea) / 4
            If boughtAmount > 0 Then
                ' Here crd is reused as the credits spent on this item, and wealthTax is the tax
                ' share of that cost. 300 units at 55 against a base of 50 cost 165, of which 15
                ' is tax.
                crd = Math.Ceiling(boughtAmount * veryLast / 100)
                Dim wealthTax As Integer = Math.Ceiling(boughtAmount * (veryLast - amoun) / 100)

                ' From Designer 251 on, the unit count is halved after the cost has been fixed.
                ' The full cost is still charged, but only half the units (rounded up) are logged,
                ' taxed and taken from stock.
                If CInt(Val(game.Data.Designer)) >= 251 Then
                    boughtAmount = Math.Ceiling(boughtAmount / 2)
                End If
                Helper_ZoneLog(zoneId, "Public Salaries bought " & boughtAmount.ToString & " special " & itmName & " with traders for " & crd.ToString & " credits. SalesTax part: " & wealthTax.ToString, LogType.PublicEconomy, -1, 0)

                dueWealthTax += CInt(boughtAmount * slemed / 100)
                ' Units come out of the column-3 count first, and only the excess is taken from
                ' column 2. Neither goes below 0.
                If boughtAmount > hea Then
                    cre -= boughtAmount - hea
                    If cre < 0 Then cre = 0
                    hea = 0
                Else
                    hea -= boughtAmount
                    If hea < 0 Then hea = 0

                End If
                totalPuches += crd
                thirstySum += boughtAmount
                game.Data.StringListObj(slottraderStocks).SetData2(0, trader_zone, 1, itm, 2, cre, False)
                game.Data.StringListObj(slottraderStocks).SetData2(0, trader_zone, 1, itm, 3, hea, False)
                ' The trader's column-1 total grows by the credits spent. A hyper-info row with
                ' code 30 records the trader, item, units, credits, zone and region.
                inttemp = Val(game.Data.StringListObj(slotZoneTraderData).GetData(0, trader_zone, 1))
                inttemp += crd

                If slotZoneHyperInfo > 0 Then
                    game.Data.StringListObj(slotZoneHyperInfo).AddRowWithData(trader_zone.ToString, game.Data.Round.ToString, game.Data.Turn.ToString, "30", "", itm.ToString, boughtAmount.ToString, crd.ToString, zoneId.ToString, RegId.ToString, "-1", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

                End If
                game.Data.StringListObj(slotZoneTraderData).SetData(0, trader_zone, 1, inttemp, False)
                ' The tax part goes to the region's running credits. A row in the SE_Data 298 list
                ' records region, zone, item and amount.
                If wealthTax > 0 Then
                    credits += wealthTax
                    game.Data.StringListObj(slotPopData).AddRowWithData(RegId.ToString, 1.ToString, zoneId.ToString, itm.ToString, wealthTax.ToString)

                End If

            Else
                ' Nothing was bought, so the whole share counts as unspent below.
                crd = 0
            End If

            ' The unspent part of this item's share is carried into the next item's budget.
            If crd < amount Then crdUsed += amount - crd

        Next dd
        ' Credits still unspent after the last item are also paid to the trader and logged as item
        ' 0 with 0 units. So, apart from rounding of the split, the trader receives the whole
        ' budget.
        If crdUsed > 0 Then

            inttemp = Val(game.Data.StringListObj(slotZoneTraderData).GetData(0, trader_zone, 1))
            inttemp += crdUsed
            If slotZoneHyperInfo > 0 Then
                game.Data.StringListObj(slotZoneHyperInfo).AddRowWithData(trader_zone.ToString, game.Data.Round.ToString, game.Data.Turn.ToString, "30", "", 0.ToString, 0.ToString, crdUsed.ToString, zoneId.ToString, RegId.ToString, "-1", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
            End If
            game.Data.StringListObj(slotZoneTraderData).SetData(0, trader_zone, 1, inttemp, False)
        End If

        ' The region's credits are written back even when no tax was added.
        game.Data.StringListObj(slotRegionTradeHelper0).SetData2(0, RegId, 1, "credits", 2, credits, True)
        ' x is the total units bought after any halving. y and penalty stay 0 here. data1 carries
        ' the slemed-based tax figure and data2 the credits spent on purchases, excluding
        ' leftovers.
        ForWorkers_ZoneEconomy_Helper_CreditsBuyTraderItems.x = thirstySum
        ForWorkers_ZoneEconomy_Helper_CreditsBuyTraderItems.y = hungryCount
        ForWorkers_ZoneEconomy_Helper_CreditsBuyTraderItems.penalty = hungrySum
        ForWorkers_ZoneEconomy_Helper_CreditsBuyTraderItems.data1 = dueWealthTax
        ForWorkers_ZoneEconomy_Helper_CreditsBuyTraderItems.data2 = totalPuches

    End Function

    ''' <summary>
    ''' This version works on a HelperEconomyData passed ByRef, so its popCredits, taxDebt and
    ''' privateDebt are changed for the caller. The branch choice and the budget splits match
    ''' ForWorkers_ZoneEconomy_Helper_SpendAssetCredits.
    ''' </summary>
    Public Function ZoneEconomy_Helper_SpendAssetCredits(ByRef hed As HelperEconomyData, crd As Integer, techLevel As Integer, deductFromPopCredits As Boolean, Optional useBasePriceInstead As Boolean = False) As Coordinate
        Dim hungryCount As Integer = 0
        Dim thirstyCount As Integer = 0
        Dim otherCount As Integer = 0
        Dim hungrySum As Integer
        Dim crdBase As Integer
        Dim totalGot As Integer
        Dim totalCost As Integer
        Dim dueWealthTax As Integer
        Dim totalPuches As Integer
        Dim dd As Integer
        hungrySum = 0
        crdBase = crd
        totalGot = 0
        totalCost = 0
        dueWealthTax = 0
        totalPuches = 0

        ' The same precedence applies here as in the ForWorkers version: both random draws are
        ' taken, and And groups before Or.
        If techLevel <= 3 And DrawMod.RandyNumber.Next(0, 100) < 80 Or DrawMod.RandyNumber.Next(0, 100) < 25 Then
            Dim co As Coordinate
            co = ZoneEconomy_Helper_CreditsBuyTraderItems(hed, crdBase / 2, 7, 1, 5, deductFromPopCredits, useBasePriceInstead)
            dd = co.x

            ' totalGot and totalCost are gathered only in base-price mode. dueWealthTax and
            ' totalPuches are gathered in both modes.
            If useBasePriceInstead Then
                totalGot += co.y
                totalCost += co.penalty
            End If
            dueWealthTax += co.data1
            totalPuches += co.data2
            If dd > 0 Then hungryCount += dd

            co = ZoneEconomy_Helper_CreditsBuyTraderItems(hed, crdBase / 2, 1, 2, 2, deductFromPopCredits, useBasePriceInstead)
            dd = co.x

            If useBasePriceInstead Then
                totalGot += co.y
                totalCost += co.penalty
            End If
            dueWealthTax += co.data1
            totalPuches += co.data2

            If dd > 0 Then thirstyCount += dd

        ElseIf techLevel <= 5 And DrawMod.RandyNumber.Next(0, 100) < 70 Or DrawMod.RandyNumber.Next(0, 100) < 33 Then
            Dim co As Coordinate
            co = ZoneEconomy_Helper_CreditsBuyTraderItems(hed, crdBase / 2, 7, 1, 2, deductFromPopCredits, useBasePriceInstead)
            dd = co.x

            If useBasePriceInstead Then
                totalGot += co.y
                totalCost += co.penalty
            End If
            dueWealthTax += co.data1
            totalPuches += co.data2

            If dd > 0 Then hungryCount += dd

            co = ZoneEconomy_Helper_CreditsBuyTraderItems(hed, crdBase / 2, 2, 2, 3, deductFromPopCredits, useBasePriceInstead)
            dd = co.x

            If useBasePriceInstead Then
                totalGot += co.y
                totalCost += co.penalty
            End If
            dueWealthTax += co.data1
            totalPuches += co.data2

            If dd > 0 Then thirstyCount += dd
        Else
            Dim co As Coordinate
            co = ZoneEconomy_Helper_CreditsBuyTraderItems(hed, crdBase / 3, 7, 1, 5, deductFromPopCredits, useBasePriceInstead)
            dd = co.x
            If useBasePriceInstead Then
                totalGot += co.y
                totalCost += co.penalty
            End If
            dueWealthTax += co.data1
            totalPuches += co.data2
            If dd > 0 Then hungryCount += dd

            co = ZoneEconomy_Helper_CreditsBuyTraderItems(hed, crdBase / 3, 2, 2, 3, deductFromPopCredits, useBasePriceInstead)
            dd = co.x
            If useBasePriceInstead Then
                totalGot += co.y
                totalCost += co.penalty
            End If
            dueWealthTax += co.data1
            totalPuches += co.data2
            If dd > 0 Then thirstyCount += dd


            co = ZoneEconomy_Helper_CreditsBuyTraderItems(hed, crdBase / 3, 4, 13, 14, deductFromPopCredits, useBasePriceInstead)
            dd = co.x
            If useBasePriceInstead Then
                totalGot += co.y
                totalCost += co.penalty
            End If
            dueWealthTax += co.data1
            totalPuches += co.data2
            If dd > 0 Then otherCount += dd

        End If
        ' Each group's units are weighted 10, 20 or 30, as in the ForWorkers version.
        If hungryCount > 0 Then hungrySum += hungryCount * 10
        If thirstyCount > 0 Then hungrySum += thirstyCount * 20
        If otherCount > 0 Then hungrySum += otherCount * 30


        ZoneEconomy_Helper_SpendAssetCredits.x = hungrySum
        ZoneEconomy_Helper_SpendAssetCredits.y = 0
        ' In base-price mode, the result settles the gap between totalGot and totalPuches and does
        ' not return a tax ratio. In that case data1 is left unset.
        If useBasePriceInstead Then
            Dim slotPopData As Integer
            Dim trader_zone As Integer = Val(game.Data.StringListObj(hed.slotTraderZones).GetData(0, hed.zoneId, 1))
            slotPopData = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 298, 0, 0))
            ZoneEconomy_Helper_SpendAssetCredits.y = 0
            ' When less was received than was spent, the difference is returned as y. For example,
            ' 500 spent against 420 gives a rebate of 80, which is added to popCredits and logged
            ' with code 28 when deductFromPopCredits is set.
            If totalGot < totalPuches Then
                ZoneEconomy_Helper_SpendAssetCredits.y = totalPuches - totalGot
                If deductFromPopCredits Then
                    hed.popCredits += ZoneEconomy_Helper_SpendAssetCredits.y
                    If hed.slotTradeLog > 0 And trader_zone > 0 Then
                        game.Data.StringListObj(hed.slotTradeLog).AddRowWithData(trader_zone.ToString, game.Data.Round.ToString, game.Data.Turn.ToString, "28", "", "0", "0", ZoneEconomy_Helper_SpendAssetCredits.y.ToString, hed.zoneId.ToString, hed.regid.ToString, "-1", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

                    End If

                End If
            Else
                ' Otherwise y is the budget minus totalGot and can be negative. For example, crd
                ' 550 with totalGot 600 gives -50, which is logged below as a debt.
                ZoneEconomy_Helper_SpendAssetCredits.y = crd - totalGot
            End If
            ' Each totalCost value is returned as penalty and also added to the caller's tax debt.
            ZoneEconomy_Helper_SpendAssetCredits.penalty = totalCost

            hed.taxDebt += totalCost

            ' Receiving more than was spent books the surplus as private debt. For example, 600
            ' against 500 adds 100, logged with code 26 when there is a trade log and a trader.
            If totalGot > totalPuches Then
                crdBase = totalGot - totalPuches
                hed.privateDebt += crdBase
                If hed.slotTradeLog > 0 And trader_zone > 0 Then
                    game.Data.StringListObj(hed.slotTradeLog).AddRowWithData(trader_zone.ToString, game.Data.Round.ToString, game.Data.Turn.ToString, "26", "", "0", "0", crdBase.ToString, hed.zoneId.ToString, hed.regid.ToString, "-1", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

                End If

            End If

            ' These zone log lines report a positive y as a rebate, a negative y as a debt and a
            ' positive penalty as sales-tax debt.
            If ZoneEconomy_Helper_SpendAssetCredits.y > 0 Then
                Helper_ZoneLog(hed.zoneId, "Population got a rebate from Traders of  " + ZoneEconomy_Helper_SpendAssetCredits.y.ToString + " Cr. due to low prices.", LogType.PrivateEconomy, -1, 0)
            End If
            If ZoneEconomy_Helper_SpendAssetCredits.y < 0 Then
                Helper_ZoneLog(hed.zoneId, "Population incurred a debt to Traders of  " + Math.Abs(ZoneEconomy_Helper_SpendAssetCredits.y).ToString + " Cr. due to high prices.", LogType.PrivateEconomy, -1, 0)
            End If
            If ZoneEconomy_Helper_SpendAssetCredits.penalty > 0 Then
                Helper_ZoneLog(hed.zoneId, "Population incurred a (sales) tax debt of  " + Math.Abs(ZoneEconomy_Helper_SpendAssetCredits.penalty).ToString + " Cr.", LogType.PrivateEconomy, -1, 0)
            End If

        Else
            ' Outside base-price mode, data1 is dueWealthTax as a percentage of crd, and it
            ' defaults to 100 when either is zero.
            ZoneEconomy_Helper_SpendAssetCredits.data1 = 100

            If dueWealthTax > 0 And crd > 0 And dueWealthTax > 0 Then ZoneEconomy_Helper_SpendAssetCredits.data1 = 100 * dueWealthTax / crd
        End If


    End Function
End Class
