Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Whole-game part of the game setup pass of the zone economy, before the zones are set up:
    ''' regimes wake, the trade networks are built and the traders get their reserves and first
    ''' prices.
    ''' </summary>
    Public Sub GameSetupOverall()
        ResetSleep()
        TradeStartTurn()
        TradeReserveShop()
        TradeNewPrices()
    End Sub

    ''' <summary>
    ''' The regime-wide steps after a normal zone economy pass (the counterpart of
    ''' DoRegimeUpdatesBeforeZoneEconomy). For regime type 1 the militia that are not homed in a zone
    ''' (hisvar 51 at 9999 or more) get their supply; theirs is never cut off by distance, only the
    ''' enemy can stop it by destroying them.
    ''' </summary>
    Public Sub DoRegimeUpdatesAfterZoneEconomy(ByVal dataLib As String)
        Dim hed As HelperEconomyData = New HelperEconomyData(game, dataLib)
        Dim regNr As Integer

        If hed.regtype = 1 Then
            game.HandyFunctionsObj.RedimTempValue(0, Nothing)
            regNr = game.Data.Turn
            ZoneEconomy_NonZoneMilitiaSupply(regNr, dataLib)
        End If
    End Sub

    ''' <summary>
    ''' The zone's private economy for one day, on the totals ZoneEconomy_EarlyPrivateEconomy reset:
    ''' the income of private assets goes to the population's credits, a tenth of the private debt is
    ''' paid off, food that the population lacks is bought from the traders, a share of the credits
    ''' goes on goods (luxuries), and what is left may upgrade one private asset. A population that
    ''' goes hungry or thirsty loses happiness. netPrivateIncome is income less expenses.
    ''' </summary>
    Public Sub ZoneEconomy_PrivateEconomy(ByRef hed As HelperEconomyData, ByVal datalib As String)
        Dim techLevel, income, crd, foodNeed, foodShort, spent, payment, unhappiness, i, j, assetType, family, level, targetLevel, targetFamily As Integer
        Dim co As Coordinate
        Dim upgrades As SimpleList

        If hed.locNr = -1 Then Exit Sub
        techLevel = CInt(Val(game.Data.StringListObj(hed.slotRegimeKeys).GetData2(0, hed.regid, 1, "techLevel", 2)))

        ' Income of the private assets (gathered by ExecMakeProduction) and the hidden economy.
        income = hed.privateAssetIncome + hed.hiddenEconomyIncome + hed.sellingFoodIncome
        If income > 0 Then
            hed.popCredits += income
            Helper_ZoneLog(hed.zoneId, "Private assets earned the population " & income.ToString & " Cr.", LogType.PrivateEconomy, -1, 0)
        End If

        ' Debt is paid off by a tenth a day, as far as the credits reach.
        If hed.privateDebt > 0 And hed.popCredits > 0 Then
            payment = Math.Min(hed.popCredits, Math.Max(1, CInt(Math.Ceiling(hed.privateDebt / 10))))
            hed.privateDebt -= payment
            hed.popCredits -= payment
            hed.debtExpenses += payment
            Helper_ZoneLog(hed.zoneId, "Population paid " & payment.ToString & " Cr. of its private debt.", LogType.PrivateEconomy, -1, 0)
        End If

        ' Food: one food per population point. What the private stock lacks is bought (item 7).
        foodNeed = hed.pop
        foodShort = foodNeed - hed.privateFood
        unhappiness = 0
        ' The traders take the whole budget handed to them (ZoneEconomy_Helper_CreditsBuyTraderItems),
        ' so half of the credits at most go on food.
        If foodShort > 0 And hed.popCredits > 1 Then
            crd = CInt(Math.Floor(hed.popCredits / 2))
            co = ZoneEconomy_Helper_CreditsBuyTraderItems(hed, crd, 7, 0, 0, True)
            hed.privateFood += co.x
            hed.buyingFoodExpenses += crd
        End If
        If hed.privateFood < foodNeed Then unhappiness = 2
        hed.privateFood -= foodNeed
        If hed.privateFood < 0 Then hed.privateFood = 0

        ' A quarter of the remaining credits is spent on goods; hunger and thirst in what could not
        ' be bought cost happiness.
        crd = CInt(Math.Floor(hed.popCredits / 4))
        If crd > 0 Then
            spent = hed.popCredits
            co = ZoneEconomy_Helper_SpendAssetCredits(hed, crd, techLevel, True)
            spent = spent - hed.popCredits
            If spent > 0 Then hed.buyingLuxuriesExpenses += spent
            unhappiness += CInt(co.x / 10)
        End If
        If unhappiness > 0 Then
            hed.popHapiness -= unhappiness
            If hed.popHapiness < 0 Then hed.popHapiness = 0
            Helper_ZoneLog(hed.zoneId, "Population happiness decreased with -" & unhappiness.ToString & " due to shortages of goods.", LogType.PrivateEconomy, LogType.PopHapinessChange, -1, 0)
        End If

        ' Investment: with half of the credits the cheapest affordable upgrade of a private asset
        ' starts (the asset's column 8 holds the type it upgrades to).
        If hed.popCredits > 0 Then
            upgrades = Helper_GetPrivateAssetsThatCanUpgrade(hed, 0, CInt(Math.Floor(hed.popCredits / 2)))
            If upgrades.Counter > -1 Then
                targetFamily = CInt(Val(game.Data.StringListObj(hed.slotAssetTypes).GetData(0, upgrades.Id(0), 14)))
                targetLevel = CInt(Val(game.Data.StringListObj(hed.slotAssetTypes).GetData(0, upgrades.Id(0), 2)))
                For i = 0 To game.Data.StringListObj(hed.slotAssets).Length
                    If CInt(Val(game.Data.StringListObj(hed.slotAssets).Data(i, 0))) = hed.zoneId AndAlso CInt(Val(game.Data.StringListObj(hed.slotAssets).Data(i, 8))) < 1 Then
                        assetType = CInt(Val(game.Data.StringListObj(hed.slotAssets).Data(i, 1)))
                        family = CInt(Val(game.Data.StringListObj(hed.slotAssetTypes).GetData(0, assetType, 14)))
                        level = CInt(Val(game.Data.StringListObj(hed.slotAssetTypes).GetData(0, assetType, 2)))
                        If family = targetFamily And level = targetLevel - 1 Then
                            j = upgrades.Weight(0)
                            game.Data.StringListObj(hed.slotAssets).Data(i, 8) = upgrades.Id(0).ToString
                            hed.popCredits -= j
                            hed.BuyingAssetsExpenses += j
                            Helper_ZoneLog(hed.zoneId, "Private investors started an upgrade to " & game.Data.StringListObj(hed.slotAssetTypes).GetData(0, upgrades.Id(0), 1) & " for " & j.ToString & " Cr.", LogType.PrivateEconomy, -1, 0)
                            Exit For
                        End If
                    End If
                Next
            End If
        End If
        If hed.popCredits < 0 Then hed.popCredits = 0

        hed.netPrivateIncome = income - hed.debtExpenses - hed.buyingFoodExpenses - hed.buyingLuxuriesExpenses - hed.BuyingAssetsExpenses - hed.BuyingPopExpenses
    End Sub

End Class
