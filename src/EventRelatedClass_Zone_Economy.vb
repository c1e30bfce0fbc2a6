' Adjusts a zone's worker happiness each turn, resets per-turn economy totals, and splits regime
' credits between zone worker luxuries and the regime treasury. ZoneEconomy_PublicEconomy changes
' workerHapiness on the HelperEconomyData passed by reference. It applies, in order, a housing
' bonus, law modifiers, unrest, danger and fear losses, a fear cap and a virtus pull-down, and
' logs each change through Helper_ZoneLog. ZoneEconomy_EarlyPrivateEconomy zeroes the accumulators
' on that same structure. GetSpendingWithPopRatio and ActualPublicSpending read and write the
' SE_Data string lists keyed by regime and zone. With Option Strict Off, Double results are
' silently rounded into Integer variables throughout, using banker's rounding.
Option Strict Off
Option Explicit On

Imports System.Math
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Updates hed.workerHapiness in place. A zone whose locNr is -1 is left untouched. Each step
    ''' reads the value left by the previous one, so moving a step changes the result. For example,
    ''' the fear cap only limits what the law and housing steps produced before it.
    ''' </summary>
    Sub ZoneEconomy_PublicEconomy(ByRef hed As HelperEconomyData, ByVal datalib As String)
        If hed.locNr = -1 Then Exit Sub
        ' These are Integers, so Sqrt results, halvings and fractional products assigned to them
        ' are rounded, with .5 going to the even neighbour.
        Dim counter, tempi, sue, tempValue As Integer

        ' Only regtype 1 zones receive the housing bonus, and only those zones are capped at 100
        ' right after it.
        If hed.regtype = 1 Then
            With hed
                tempValue = .workerHapiness
                'WorkerHousing raises their happiness
                tempi = .workerHousingMod '0 to 100%

                ' Each full 25% band of housing gives one guaranteed point, and the progress into
                ' the current band is the chance of one more. Next(0, 25) yields 0 to 24. At 60%
                ' the bonus is 2 points, with a 10/25 = 40% chance of a third. At 100% or more it
                ' is a flat 4.
                counter = 0
                If tempi < 25 Then
                    If RandyNumber.Next(0, 25) < tempi Then
                        counter = 1
                    End If
                ElseIf tempi < 50 Then
                    counter = 1
                    If RandyNumber.Next(0, 25) < tempi - 25 Then
                        counter = 2
                    End If
                ElseIf tempi < 75 Then
                    counter = 2
                    If RandyNumber.Next(0, 25) < tempi - 50 Then
                        counter = 3
                    End If
                ElseIf tempi < 100 Then
                    counter = 3
                    If RandyNumber.Next(0, 25) < tempi - 75 Then
                        counter = 4
                    End If
                Else
                    counter = 4
                End If

                .workerHapiness += counter
                ' tempValue is turned from the old value into the gain, so the log reports the
                ' actual change.
                tempValue = hed.workerHapiness - tempValue
                If tempi > 0 Then
                    Helper_ZoneLog(hed.zoneId, "Worker happiness increased with " + tempValue.ToString + " points due to good Worker Housing (" + tempi.ToString + "%). ", LogType.PublicEconomy, LogType.WorkerHapinessChange, -1, 0)
                End If
            End With
            ' Law bonuses below can lift happiness above 100 again. The fear cap further down
            ' brings it back to at most 100 when fear is zero or more.
            If hed.workerHapiness > 100 Then hed.workerHapiness = 100
        End If

        'Laws that affect workerHapinessa
        If game.EventRelatedObj.Helper_HasLaw(105, hed.regid) = True Then
            ' Laws 105, 110, 113 and 205 each add 1 point and law 315 adds 2, if the zone's regime
            ' holds them. Each block measures its gain as new minus old so the log shows the real
            ' change.
            counter = 1
            tempValue = hed.workerHapiness
            hed.workerHapiness += counter
            tempValue = hed.workerHapiness - tempValue
            Dim lawname As String = game.EventRelatedObj.republicaObj.Helper_GetLawName(105)
            If tempValue > 0 Then
                Helper_ZoneLog(hed.zoneId, "Worker happiness increased with +" + tempValue.ToString + " due to " + lawname + ".", LogType.PublicEconomy, LogType.WorkerHapinessChange, -1, 0)
            End If
        End If
        If game.EventRelatedObj.Helper_HasLaw(110, hed.regid) = True Then
            counter = 1
            tempValue = hed.workerHapiness
            hed.workerHapiness += counter
            tempValue = hed.workerHapiness - tempValue
            Dim lawname As String = game.EventRelatedObj.republicaObj.Helper_GetLawName(110)
            If tempValue > 0 Then
                Helper_ZoneLog(hed.zoneId, "Worker happiness increased with +" + tempValue.ToString + " due to " + lawname + ".", LogType.PublicEconomy, LogType.WorkerHapinessChange, -1, 0)
            End If
        End If
        If game.EventRelatedObj.Helper_HasLaw(113, hed.regid) = True Then
            counter = 1
            tempValue = hed.workerHapiness
            hed.workerHapiness += counter
            tempValue = hed.workerHapiness - tempValue
            Dim lawname As String = game.EventRelatedObj.republicaObj.Helper_GetLawName(113)
            If tempValue > 0 Then
                Helper_ZoneLog(hed.zoneId, "Worker happiness increased with +" + tempValue.ToString + " due to " + lawname + ".", LogType.PublicEconomy, LogType.WorkerHapinessChange, -1, 0)
            End If
        End If
        If game.EventRelatedObj.Helper_HasLaw(205, hed.regid) = True Then
            counter = 1
            tempValue = hed.workerHapiness
            hed.workerHapiness += counter
            tempValue = hed.workerHapiness - tempValue
            Dim lawname As String = game.EventRelatedObj.republicaObj.Helper_GetLawName(205)
            If tempValue > 0 Then
                Helper_ZoneLog(hed.zoneId, "Worker happiness increased with +" + tempValue.ToString + " due to " + lawname + ".", LogType.PublicEconomy, LogType.WorkerHapinessChange, -1, 0)
            End If
        End If
        ' Law 315 is the only law here worth 2 points. The other positive laws give 1.
        If game.EventRelatedObj.Helper_HasLaw(315, hed.regid) = True Then
            counter = 2
            tempValue = hed.workerHapiness
            hed.workerHapiness += counter
            tempValue = hed.workerHapiness - tempValue
            Dim lawname As String = game.EventRelatedObj.republicaObj.Helper_GetLawName(315)
            If tempValue > 0 Then
                Helper_ZoneLog(hed.zoneId, "Worker happiness increased with +" + tempValue.ToString + " due to " + lawname + ".", LogType.PublicEconomy, LogType.WorkerHapinessChange, -1, 0)
            End If
        End If
        If game.EventRelatedObj.Helper_HasLaw(116, hed.regid) = True Then
            ' Laws 116, 201, 207, 209, 214, 216 and 217 each take 1 point. Here tempValue becomes
            ' old minus new, a positive loss. No floor is applied in these blocks, so the value
            ' can drop below 1 until a later step clamps it.
            counter = 1
            tempValue = hed.workerHapiness
            hed.workerHapiness -= counter
            tempValue -= hed.workerHapiness
            Dim lawname As String = game.EventRelatedObj.republicaObj.Helper_GetLawName(116)
            If tempValue > 0 Then
                Helper_ZoneLog(hed.zoneId, "Worker happiness decreased with -" + tempValue.ToString + " due to " + lawname + ".", LogType.PublicEconomy, LogType.WorkerHapinessChange, -1, 0)
            End If
        End If
        If game.EventRelatedObj.Helper_HasLaw(201, hed.regid) = True Then
            counter = 1
            tempValue = hed.workerHapiness
            hed.workerHapiness -= counter
            tempValue -= hed.workerHapiness
            Dim lawname As String = game.EventRelatedObj.republicaObj.Helper_GetLawName(201)
            If tempValue > 0 Then
                Helper_ZoneLog(hed.zoneId, "Worker happiness decreased with -" + tempValue.ToString + " due to " + lawname + ".", LogType.PublicEconomy, LogType.WorkerHapinessChange, -1, 0)
            End If
        End If
        If game.EventRelatedObj.Helper_HasLaw(207, hed.regid) = True Then
            counter = 1
            tempValue = hed.workerHapiness
            hed.workerHapiness -= counter
            tempValue -= hed.workerHapiness
            Dim lawname As String = game.EventRelatedObj.republicaObj.Helper_GetLawName(207)
            If tempValue > 0 Then
                Helper_ZoneLog(hed.zoneId, "Worker happiness decreased with -" + tempValue.ToString + " due to " + lawname + ".", LogType.PublicEconomy, LogType.WorkerHapinessChange, -1, 0)
            End If
        End If
        If game.EventRelatedObj.Helper_HasLaw(209, hed.regid) = True Then
            counter = 1
            tempValue = hed.workerHapiness
            hed.workerHapiness -= counter
            tempValue -= hed.workerHapiness
            Dim lawname As String = game.EventRelatedObj.republicaObj.Helper_GetLawName(209)
            If tempValue > 0 Then
                Helper_ZoneLog(hed.zoneId, "Worker happiness decreased with -" + tempValue.ToString + " due to " + lawname + ".", LogType.PublicEconomy, LogType.WorkerHapinessChange, -1, 0)
            End If
        End If
        If game.EventRelatedObj.Helper_HasLaw(214, hed.regid) = True Then
            counter = 1
            tempValue = hed.workerHapiness
            hed.workerHapiness -= counter
            tempValue -= hed.workerHapiness
            Dim lawname As String = game.EventRelatedObj.republicaObj.Helper_GetLawName(214)
            If tempValue > 0 Then
                Helper_ZoneLog(hed.zoneId, "Worker happiness decreased with -" + tempValue.ToString + " due to " + lawname + ".", LogType.PublicEconomy, LogType.WorkerHapinessChange, -1, 0)
            End If
        End If
        If game.EventRelatedObj.Helper_HasLaw(216, hed.regid) = True Then
            counter = 1
            tempValue = hed.workerHapiness
            hed.workerHapiness -= counter
            tempValue -= hed.workerHapiness
            Dim lawname As String = game.EventRelatedObj.republicaObj.Helper_GetLawName(216)
            If tempValue > 0 Then
                Helper_ZoneLog(hed.zoneId, "Worker happiness decreased with -" + tempValue.ToString + " due to " + lawname + ".", LogType.PublicEconomy, LogType.WorkerHapinessChange, -1, 0)
            End If
        End If
        If game.EventRelatedObj.Helper_HasLaw(217, hed.regid) = True Then
            counter = 1
            tempValue = hed.workerHapiness
            hed.workerHapiness -= counter
            tempValue -= hed.workerHapiness
            Dim lawname As String = game.EventRelatedObj.republicaObj.Helper_GetLawName(217)
            If tempValue > 0 Then
                Helper_ZoneLog(hed.zoneId, "Worker happiness decreased with -" + tempValue.ToString + " due to " + lawname + ".", LogType.PublicEconomy, LogType.WorkerHapinessChange, -1, 0)
            End If
        End If

        'Unrest reduces worker happiness
        If hed.unrest > 0 Then
            ' Sqrt(unrest) is rounded to an Integer, so unrest 4 gives 2 and unrest 100 gives 10.
            counter = Sqrt(hed.unrest) '1 to 10
            ' Next(0, 10) yields 0 to 9. A roll above the unrest value cancels the loss, so unrest
            ' 9 or more always applies it. At unrest 4 the loss is skipped on rolls 5 to 9, half
            ' the time.
            If RandyNumber.Next(0, 10) > hed.unrest Then counter = 0
            ' The halving rounds to even: 2 becomes 1, 3 becomes 2, 1 becomes 0 and 5 becomes 2.
            ' Unrest 100 therefore costs 5 points.
            counter /= 2
            tempValue = hed.workerHapiness
            hed.workerHapiness -= counter
            ' Happiness never drops below 1 from unrest, danger or fear.
            If 1 > hed.workerHapiness Then hed.workerHapiness = 1
            tempValue -= hed.workerHapiness
            If tempValue > 0 Then
                Helper_ZoneLog(hed.zoneId, "Worker happiness diminished with " + tempValue.ToString + " points due high unrest. ", LogType.PublicEconomy, LogType.WorkerHapinessChange, -1, 0)
            End If
        End If
        'danger can reduce worker  happiness
        If hed.danger > 0 Then
            ' Same square-root size and roll as unrest, driven by the zone's danger value instead.
            counter = Sqrt(hed.danger) '1 to 10
            If RandyNumber.Next(0, 10) > hed.danger Then counter = 0
            sue = 0
            ' The regime's "heart" value above 40 shields workers from danger in proportion,
            ' removing all of the loss at 80 or more. With danger 25 the loss is 5. With heart 60,
            ' tempi is 20 and sue = CInt(5 × 0.5) = 2, leaving 3. Halving 3 then gives 2.
            tempi = CInt(Val(game.Data.StringListObj(hed.slotRegimeKeys).GetData2(0, hed.regid, 1, "heart", 2))) - 40
            If tempi > 0 Then
                sue = CInt(counter * (tempi / 40))
                If sue > counter Then sue = counter
                counter -= sue
            End If
            counter /= 2
            tempValue = hed.workerHapiness
            hed.workerHapiness -= counter
            If 1 > hed.workerHapiness Then hed.workerHapiness = 1
            tempValue -= hed.workerHapiness
            If tempValue > 0 Then
                Helper_ZoneLog(hed.zoneId, "Worker happiness diminished with " + tempValue.ToString + " points due high danger. ", LogType.PublicEconomy, LogType.WorkerHapinessChange, -1, 0)
            End If
        End If
        'fear can reduce worker  happiness
        If RandyNumber.Next(1, 101) <= hed.fear Then
            ' The fear loss is a random 1 to 10 points, not scaled by how high fear is.
            counter = RandyNumber.Next(1, 11) '1 to 10
            sue = 0
            ' The regime's "autocracy" value above 40 reduces the fear loss in the same way heart
            ' reduces the danger loss. Unlike danger, the remainder is not halved.
            tempi = CInt(Val(game.Data.StringListObj(hed.slotRegimeKeys).GetData2(0, hed.regid, 1, "autocracy", 2))) - 40
            If tempi > 0 Then
                sue = CInt(counter * (tempi / 40))
                If sue > counter Then sue = counter
                counter -= sue
            End If
            tempValue = hed.workerHapiness
            hed.workerHapiness -= counter
            If 1 > hed.workerHapiness Then hed.workerHapiness = 1
            tempValue -= hed.workerHapiness
            If tempValue > 0 Then
                Helper_ZoneLog(hed.zoneId, "Worker happiness diminished with " + tempValue.ToString + " points due fear.  ", LogType.PublicEconomy, LogType.WorkerHapinessChange, -1, 0)
            End If
        End If
        ' Fear sets a hard ceiling of 100 minus half the fear. Fear 30 limits happiness to 85, and
        ' the note is logged every turn the cap cuts the value.
        If 100 - CInt(hed.fear / 2) < hed.workerHapiness Then
            tempValue = hed.workerHapiness
            hed.workerHapiness = 100 - CInt(hed.fear / 2)
            Helper_ZoneLog(hed.zoneId, "Worker happiness is limited to " + (100 - CInt(hed.fear / 2)).ToString + " points due to fear. ", LogType.PublicEconomy, LogType.WorkerHapinessChange, -1, 0)
        End If
        'low vir reduces workerhappiness (everyone likes to be fooled)
        If Helper_PolticsEnabled() = True Then
            ' Virtus below 700 lowers the ceiling linearly, from 100 at 700 to 80 at 0. Virtus 350
            ' gives 100 − CInt(20 × 0.5) = 90.
            If hed.virtus < 700 Then
                tempValue = 100 - CInt(20 * ((700 - hed.virtus) / 700))
                If hed.workerHapiness > tempValue Then
                    ' A quarter of the excess is removed, with a minimum of 1 point. Happiness 98
                    ' against a ceiling of 90 loses 2 points. The value moves toward the ceiling
                    ' over several turns rather than snapping to it.
                    counter = (hed.workerHapiness - tempValue) * 0.25
                    If 1 > counter Then counter = 1
                    hed.workerHapiness -= counter
                    If 0 > hed.workerHapiness Then hed.workerHapiness = 0
                    Helper_ZoneLog(hed.zoneId, "Worker happiness decreased with -" + counter.ToString + " points due to low Virtus.", LogType.PrivateEconomy, LogType.WorkerHapinessChange, -1, 0)
                End If
            End If
        End If

    End Sub
    ''' <summary>
    ''' Clears the per-turn counters on hed so the later economy steps of the turn start from zero.
    ''' popPoints is the exception: it is reseeded from pop rather than zeroed.
    ''' </summary>
    Sub ZoneEconomy_EarlyPrivateEconomy(ByRef hed As HelperEconomyData, ByVal datalib As String)
        'initial prepare all that does not need reaction

        Dim sheetId As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(datalib, 287, 0, 0))

        hed.popPoints = hed.pop
        hed.workerSalaryNeed = 0
        hed.workerSalaryGiven = 0
        hed.workerSalaryBuyFood = 0
        hed.colonistBonus = 0
        hed.recruitBonus = 0
        hed.publicBudgetGiven = 0
        hed.emergencyFoodGiven = 0

        hed.privateAssetIncome = 0
        hed.hiddenEconomyIncome = 0
        hed.sellingFoodIncome = 0
        hed.BuyingPopExpenses = 0
        hed.buyingLuxuriesExpenses = 0
        hed.buyingLuxuriesExpensesForWorkers = 0
        hed.buyingFoodExpenses = 0
        hed.BuyingAssetsExpenses = 0
        hed.netPrivateIncome = 0
        hed.debtExpenses = 0

        hed.qol_security = 0
        hed.qol_health = 0
        hed.qol_education = 0
        hed.qol_entertainment = 0
        hed.qol_luxury = 0

        ' The two housing point totals are reset only when the designer version number is 214 or
        ' higher.
        If CInt(Val(game.Data.Designer)) >= 214 Then
            hed.workerApartmentPoints = 0
            hed.socialHousingPoints = 0
        End If

    End Sub

    ''' <summary>
    ''' Returns a 0-to-1 ratio describing how much of the regime's social-class demand goes to
    ''' luxury buying compared with population upkeep, blended with how large the regime's pop share
    ''' of its zones is. It returns 1 for designer versions below 243, unknown regimes and AI
    ''' regimes. A specificZoneId limits the sums to one zone. onlyUncappedQOLratio returns the raw
    ''' luxury share instead of the blend.
    ''' </summary>
    Function GetSpendingWithPopRatio(RegimeId As Integer, Optional specificZoneId As Integer = -1, Optional onlyUncappedQOLratio As Boolean = False) As Single
        'this function calculates and return the ratio between spent on population and pointssum based on qol in locations having different social class population.
        Dim stringvz As String = "SE_Data"
        Dim planetstringlistkey As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(stringvz, 123, 0, 0))
        Dim PopSlotStringListkey As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(stringvz, 160, 0, 0))
        Dim socialClassNeedstringkey As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringvz, 147, 0, 0))
        Dim race_filterstringkey As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(stringvz, 148, 0, 0))
        Dim dynamicKeysstringkey As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(stringvz, 144, 0, 0))
        Dim manpowerstringkey As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringvz, 292, 0, 0))

        Dim tempi As Integer
        Dim counter As Integer = 0
        Dim tempzone, tempRegime As Integer
        Dim tint, tint2 As Integer
        Dim tSing, tSing2, tSing3, tSing4, tSing5, weight As Single
        Dim regimebuyingluxuries As Integer = 0
        Dim regimepoppoints As Integer = 0
        Dim zoneQolPoints As Integer = 0
        Dim zoneQolPointsFraction As Integer = 0

        'there is no way to adjust this to days, since the daychange procvar is not known at the time

        If CInt(Val(game.Data.Designer)) < 243 Then
            Return 1 'no change
        End If

        tempRegime = game.HandyFunctionsObj.GetRegimeByID(RegimeId)
        If tempRegime = -1 Then
            Return 1 'no change
        End If
        If game.Data.RegimeObj(tempRegime).AI = True Then 'not counting for computer players
            Return 1
        End If

        'get out buying luxury and pop spending

        For counter = 0 To game.Data.StringListObj(race_filterstringkey).Length
            ' Each race_filter row names a zone in column 0. The row counts only if the planet
            ' list, column 8, shows that zone owned by RegimeId.
            tempzone = CInt(Val(game.Data.StringListObj(race_filterstringkey).Data(counter, 0)))
            tint = CInt(Val(game.Data.StringListObj(planetstringlistkey).GetData(0, tempzone, 8)))
            If (specificZoneId = -1 Or tempzone = specificZoneId) And tint = RegimeId Then
                tint = CInt(Val(game.Data.StringListObj(race_filterstringkey).Data(counter, 1)))
                tint2 = CInt(Val(game.Data.StringListObj(race_filterstringkey).Data(counter, 3)))
                tSing = CInt(Val(game.Data.StringListObj(race_filterstringkey).Data(counter, 4)))
                tSing2 = CInt(Val(game.Data.StringListObj(race_filterstringkey).Data(counter, 5)))
                ' The dynamic-keys weight of the row's column-5 key decides which side the demand
                ' is counted on. A positive weight goes to population points, zero or less to
                ' luxury buying.
                weight = CInt(Val(game.Data.StringListObj(dynamicKeysstringkey).GetData(0, tSing2, 2)))
                tint2 = 0 '0 by default
                ' The row's social class, from column 1, is looked up in the social-class needs
                ' list. Its security, entertainment, health and education needs are summed.
                tint2 += CInt(Val(game.Data.StringListObj(socialClassNeedstringkey).GetData3(0, tint, 2, 3, 3, "qol_security", 4)))
                tint2 += CInt(Val(game.Data.StringListObj(socialClassNeedstringkey).GetData3(0, tint, 2, 3, 3, "qol_entertainment", 4)))
                tint2 += CInt(Val(game.Data.StringListObj(socialClassNeedstringkey).GetData3(0, tint, 2, 3, 3, "qol_health", 4)))
                tint2 += CInt(Val(game.Data.StringListObj(socialClassNeedstringkey).GetData3(0, tint, 2, 3, 3, "qol_education", 4)))
                tint = CInt(Val(game.Data.StringListObj(race_filterstringkey).Data(counter, 11))) 'reproduce percent
                ' The summed need is scaled by the row's reproduce percent. Needs of 10+5+5+0 = 20
                ' at 50% count as 10.
                tint2 = CInt(tint2 * tint / 100)
                If weight > 0 Then
                    regimepoppoints += tint2
                Else
                    regimebuyingluxuries += tint2
                End If
            End If
        Next

        For counter = 0 To game.Data.StringListObj(planetstringlistkey).Length
            tempzone = CInt(Val(game.Data.StringListObj(planetstringlistkey).Data(counter, 0)))
            tempRegime = CInt(Val(game.Data.StringListObj(planetstringlistkey).Data(counter, 8)))
            If (specificZoneId = -1 Or tempzone = specificZoneId) And tempRegime = RegimeId Then
                ' Worker slots count as full zone points and pop slots as the fraction side for
                ' every owned zone in scope.
                zoneQolPoints += CInt(Val(game.Data.StringListObj(PopSlotStringListkey).GetData2(0, tempzone, 1, "worker", 2)))
                zoneQolPointsFraction += CInt(Val(game.Data.StringListObj(PopSlotStringListkey).GetData2(0, tempzone, 1, "pop", 2)))
            End If
        Next

        tempi = game.Data.Round
        ' Manpower history is read for the previous round, except in rounds 0 and 1, which read
        ' their own round.
        If tempi > 1 Then tempi -= 1
        ' Soldiers, Recruits and Colonists manpower for the current turn, each divided by 100,
        ' count as worker-side zone points.
        zoneQolPoints += CInt((Val(game.Data.StringListObj(manpowerstringkey).GetData4(2, "Soldiers", 1, game.Data.Turn.ToString, 0, "Manpower", 3, tempi.ToString, 4) / 100)))
        zoneQolPoints += CInt((Val(game.Data.StringListObj(manpowerstringkey).GetData4(2, "Recruits", 1, game.Data.Turn.ToString, 0, "Manpower", 3, tempi.ToString, 4) / 100)))
        zoneQolPoints += CInt((Val(game.Data.StringListObj(manpowerstringkey).GetData4(2, "Colonists", 1, game.Data.Turn.ToString, 0, "Manpower", 3, tempi.ToString, 4) / 100)))

        ' Pop share of the zone totals, boosted by 10% and capped at 1. A fraction of 50 against
        ' 100 points gives 55/150 ≈ 0.37.
        tSing = CSng((zoneQolPointsFraction * 1.1) / Max(1, zoneQolPoints + zoneQolPointsFraction))
        If tSing > 1 Then tSing = 1
        tSing2 = CSng(regimebuyingluxuries / Max(1, regimebuyingluxuries + regimepoppoints))
        ' With no population-side demand the luxury share is forced to 1, the same as full luxury
        ' buying.
        If regimepoppoints = 0 Then tSing2 = 1 'it should be the same if there is no social capital. 

        tSing3 = CSng(1)
        tSing4 = CSng(1)
        tint = regimebuyingluxuries + regimepoppoints

        ' The luxury share's weight tSing4 shrinks when total demand is small beside the zone
        ' totals. Below 10% of the zone totals it is 0.2, rising in steps of 0.2 up to 40%. At 40%
        ' or more it stays 1.
        If tint < (zoneQolPoints + zoneQolPointsFraction) * 0.1 Then
            tSing4 = 0.2
        ElseIf tint < (zoneQolPoints + zoneQolPointsFraction) * 0.2 Then
            tSing4 = 0.4
        ElseIf tint < (zoneQolPoints + zoneQolPointsFraction) * 0.3 Then
            tSing4 = 0.6
        ElseIf tint < (zoneQolPoints + zoneQolPointsFraction) * 0.4 Then
            tSing4 = 0.8

        End If

        ' Weighted mean of the zone pop share (weight 1) and the luxury share (weight tSing4). The
        ' denominator is never below 1.2, so the Max has no effect. With shares 0.37 and 0.5 and
        ' tSing4 of 1, the result is (0.37 + 0.5) / 2 ≈ 0.43.
        tSing5 = CSng(((tSing * tSing3) + (tSing2 * tSing4)) / Max(CSng(1), tSing3 + tSing4))
        If onlyUncappedQOLratio Then Return tSing2
        'high zonefraction with little luxury buying halts economy.
        Return tSing5
        'zone pop makes regime pop more valuable. A small regime pop has great value on a large planet.
    End Function

    ''' <summary>
    ''' Splits Crd into a luxury part, spent on worker luxuries in each owned zone, and a remainder
    ''' that is added back to the regime's credits. Both parts are shared among zones by worker
    ''' points. Each zone's returned share is logged to the history list with code 10.
    ''' </summary>
    Sub ActualPublicSpending(RegimeId As Integer, Crd As Integer, Optional specificZoneId As Integer = -1)
        'this function calculates how much credits should be spent on public expences and how much should be spent on luxuries
        Dim stringvz As String = "SE_Data"
        Dim planetstringlistkey As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(stringvz, 123, 0, 0))
        Dim PopSlotStringListkey As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(stringvz, 160, 0, 0))
        Dim socialClassNeedstringkey As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringvz, 147, 0, 0))
        Dim historyId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 298, 0, 0))
        Dim race_filterstringkey As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(stringvz, 148, 0, 0))
        Dim dynamicKeysstringkey As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(stringvz, 144, 0, 0))
        Dim manpowerstringkey As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringvz, 292, 0, 0))
        Dim regimestringkey As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(stringvz, 210, 0, 0))


        Dim counter, planetId As Integer
        Dim tint, tint2 As Integer
        Dim tSing As Single
        Dim primaryPopPoints As Integer = 0

        Dim t1i, t2i, t4i, t5i, t6i As Integer
        t1i = 0
        t2i = 0
        t4i = 0
        t5i = 0
        t6i = 0

        ' The tech level is passed to the per-zone asset spending call below.
        Dim techLevel As Integer = CInt(Val(game.Data.StringListObj(regimestringkey).GetData2(0, RegimeId, 1, "techLevel", 2)))
        Dim wisdom, icons, wisdomLevel As Integer
        t1i = 0
        t2i = 0
        Dim popsum As New SimpleList
        Dim weight, W2 As Integer

        wisdomLevel = CInt(Val(game.Data.StringListObj(regimestringkey).GetData2(0, RegimeId, 1, "cultureLevel", 2)))
        icons = CInt(Val(game.Data.StringListObj(regimestringkey).GetData2(0, RegimeId, 1, "cultureLevelFraction", 2)))
        ' Combines cultureLevel and its fraction into one number, with level counting in hundreds.
        ' Level 3 with fraction 40 gives 340.
        W2 = (wisdomLevel * 100) + icons

        For counter = 0 To game.Data.StringListObj(planetstringlistkey).Length
            planetId = CInt(Val(game.Data.StringListObj(planetstringlistkey).Data(counter, 8)))
            tint = CInt(Val(game.Data.StringListObj(planetstringlistkey).Data(counter, 0)))
            If planetId = RegimeId And (tint = specificZoneId Or specificZoneId = -1) Then
                ' Each zone adds its culture weighted by pop plus worker points. t2i adds the
                ' zone weight, so the single-zone average divides by the total weight.
                wisdom = 0
                wisdom = CInt(Val(game.Data.StringListObj(PopSlotStringListkey).GetData2(0, tint, 1, "culture", 2)))
                primaryPopPoints = CInt(Val(game.Data.StringListObj(PopSlotStringListkey).GetData2(0, tint, 1, "pop", 2)))
                weight = primaryPopPoints
                icons = CInt(Val(game.Data.StringListObj(PopSlotStringListkey).GetData2(0, tint, 1, "worker", 2)))
                weight += icons
                t1i += (wisdom * weight)
                t2i += weight
                ' popsum is weighted by worker points only, unlike t2i, which also counts pop. The
                ' later split therefore follows workers alone.
                popsum.AddWeight(tint, icons, 0, 0, 0, 0, 0, True, False, False)
            End If
        Next

        ' Regime-wide spending uses a tenth of the combined culture value, so 340 becomes 34. A
        ' single zone uses its pop-and-worker weighted culture average instead.
        wisdom = CInt(W2 / 10)
        If specificZoneId > -1 Then
            wisdom = CInt(t1i / Max(t2i, 1))
        End If 'averaged wisdom
        tint2 = CInt(Val(game.Data.StringListObj(regimestringkey).GetData2(0, RegimeId, 1, "commerce", 2)))

        ' Higher culture lowers the luxury share, but never below the regime's commerce value.
        ' Culture 34 gives 50 − 17 = 33. With commerce 20, the higher value of 33 is kept.
        tSing = Max((50 - (CInt(wisdom / 2))), tint2)
        ' Continuing the example, 33 × 0.75 + 25 = 49.75, so 49.75% goes to luxuries. Values above
        ' 100 or below 0 are clamped.
        tSing = CSng(((tSing * 0.75) + CSng(25)) / CSng(100)) 'should take 25 percent of all credits first. The other 75 percent will go to wisdom/commerce ratio 
        If tSing > 1 Then tSing = 1
        If tSing < 0 Then tSing = 0

        ' The luxury part is floored and the remainder gets the rest, so the two always add up to
        ' Crd. With Crd 1000 and a share of 0.4975, the luxury part is 497 and the remainder 503.
        t1i = CInt(Math.Floor(Crd * tSing))
        t2i = Crd - t1i
        t5i = CInt(Val(game.Data.StringListObj(regimestringkey).GetData2(0, RegimeId, 1, "credits", 2)))

        ' Each zone receives its worker-weight share of both parts, each share rounded on its own.
        ' With weights 30 and 70, the remainder of 503 splits as 151 and 352.
        For counter = 0 To popsum.Counter
            planetId = popsum.Id(counter)
            wisdomLevel = popsum.Weight(counter)
            t4i = CInt((t1i * wisdomLevel) / Max(popsum.totalWeight, 1))
            If t4i > 0 Then
                ' A negative stored luxury total is treated as 0 before this turn's share is added
                ' to it.
                t6i = Math.Max(0, CInt(game.Data.StringListObj(PopSlotStringListkey).GetData2(0, planetId, 1, "buyingLuxuriesExpensesForWorkers", 2)))
                t6i += t4i
                game.Data.StringListObj(PopSlotStringListkey).SetData2(0, planetId, 1, "buyingLuxuriesExpensesForWorkers", 2, t6i, True)
                ForWorkers_ZoneEconomy_Helper_SpendAssetCredits(RegimeId, planetId, t4i, techLevel)
            End If
            ' Credits are re-read on every pass, so each zone's share is added to the value stored
            ' at that moment, including any change made by the spending call just before.
            t5i = CInt(Val(game.Data.StringListObj(regimestringkey).GetData2(0, RegimeId, 1, "credits", 2)))
            planetId = popsum.Id(counter)
            wisdomLevel = popsum.Weight(counter)
            t4i = CInt((t2i * wisdomLevel) / Max(popsum.totalWeight, 1))
            If t4i < 0 Then t4i = 0
            t5i += t4i
            game.Data.StringListObj(regimestringkey).SetData2(0, RegimeId, 1, "credits", 2, t5i, True)
            game.Data.StringListObj(historyId).AddRowWithData(RegimeId.ToString, 10.ToString, planetId.ToString, 0.ToString, t4i.ToString)
        Next

        ' Stores the last computed balance once more after the loop.
        game.Data.StringListObj(regimestringkey).SetData2(0, RegimeId, 1, "credits", 2, t5i, True)
    End Sub

End Class
