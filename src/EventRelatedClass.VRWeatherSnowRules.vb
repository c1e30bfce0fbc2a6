' Applies cold-weather rules to the units of the regime whose turn it is, keeping
' per-historical-unit winter values in HisVar slots and changing subformation data directly. The
' main routine reads the weather library's variables, seeds winter stock strengths and counters in
' round 1, steps three temperature counters on each call, then applies readiness, AP and attrition
' losses taken from ExecHardcodedDC_VRWeatherLibrary_RulePercentage and reports them. Both
' routines end by deriving RuleVar(730) from a manpower-weighted average of that helper's mode-5
' value; the second routine recomputes only that figure and leaves units untouched. Both reseed
' the shared DrawMod.RandyNumber generator, and the main routine reruns itself as regime 1 when
' called for regime 0 in round 1.
Option Strict Off
Option Explicit On
Imports System.Math
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' libName selects the library whose variables and string lists drive the rules; mode is only
    ''' handed on to the recursive call at the end.
    ''' </summary>
    Public Sub ExecHardcodedDC_VRWeatherLibrary_SnowRules(ByVal libName As String, ByVal mode As Integer)

        ' RuleVar(727) below 1 switches the whole routine off before anything is read, so
        ' RuleVar(730) keeps whatever value it already had.
        If CInt(game.Data.RuleVar(727)) < 1 Then Exit Sub 'Disabled

        Dim tempSF As Integer
        Dim tempHis, tempRand As Integer

        'Establish variables
        Dim snowID, snowRemainID, waterID, versionID, recentsnowID As Integer
        Dim initialTemperatureType, initialWeatherType, dayType As Integer
        Dim levelsForTemperatureShift As Integer
        Dim levelOffset As Integer
        Dim temperatureType, weatherType As Integer
        Dim initialDayType As Integer
        Dim temperatureOffset As Integer
        Dim rainOffset As Integer
        Dim text As String
        Dim temp As Integer

        Dim stringlist_id_unauthorized As Integer
        Dim stringlist_id_repairorders As Integer
        Dim stringlist_id_unconstructed As Integer
        Dim stringlist_id_endofturnsnow As Integer
        Dim stringlist_id_constructionorders As Integer
        Dim stringlist_id_snowloss As Integer
        Dim stringlist_id_snowprep_time As Integer
        Dim stringlist_id_unconstructed_unauthorized As Integer
        Dim stringlist_id_unauthorized_repair As Integer
        Dim stringlist_id_winter_price_calc As Integer
        Dim stringlist_id_cmd_ignore_stockpile As Integer
        Dim stringlist_id_AI_Rules As Integer
        Dim stringlist_id_AI_Formations As Integer
        Dim stringlist_id_winterstock As Integer
        Dim stringlist_id_stockrules As Integer


        Dim cumulativeFreeze As Boolean
        Dim cumulativeFreezeVar As Integer

        Dim RandyNumber As System.Random

        ' Each string list index is resolved through the numbered slot the library registers for
        ' it.
        stringlist_id_unauthorized = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 1, 0, 0))
        stringlist_id_repairorders = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 2, 0, 0))
        stringlist_id_unconstructed = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 3, 0, 0))
        stringlist_id_endofturnsnow = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 4, 0, 0))
        stringlist_id_constructionorders = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 5, 0, 0))
        stringlist_id_snowloss = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 6, 0, 0))
        stringlist_id_snowprep_time = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 7, 0, 0))
        stringlist_id_unconstructed_unauthorized = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 15, 0, 0))
        stringlist_id_unauthorized_repair = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 8, 0, 0))
        stringlist_id_winter_price_calc = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 9, 0, 0))
        stringlist_id_cmd_ignore_stockpile = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 10, 0, 0))
        stringlist_id_AI_Rules = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 11, 0, 0))
        stringlist_id_AI_Formations = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 14, 0, 0))
        stringlist_id_winterstock = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 17, 0, 0))

        Dim weather_library As Integer
        weather_library = game.Data.FindLibrary("LORDETRA Weather Library")

        Dim winter_rules_vr_logic_enable As Integer = CInt(Val(game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("vr_logic_lib", 1, 0, 0))))
        Dim winter_rules_AI_movement_sides As Integer = CInt(Val(game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("vr_logic_lib", 5, 0, 0))))

        ' Library variable indexes; snowID is used later to read the snow value of the hex a unit
        ' stands on.
        snowID = game.Data.FindLibVar("Snow", libName)
        snowRemainID = game.Data.FindLibVar("SnowRemain", libName)
        waterID = game.Data.FindLibVar("Water", libName)
        versionID = game.Data.FindLibVar("Version", libName)
        recentsnowID = game.Data.FindLibVar("RecentSnow", libName)

        ' Globals are parsed with Val, so a missing or non-numeric value becomes 0;
        ' temperatureType, levelOffset and levelsForTemperatureShift feed the per-hex temperature
        ' below, and initialTemperatureType decides the round-1 seeding.
        initialTemperatureType = CInt(Val(CheckLibVarGlobal(libName, "initialTemperatureType", 0, 0)))
        initialWeatherType = CInt(Val(CheckLibVarGlobal(libName, "initialWeatherType", 0, 0)))
        levelsForTemperatureShift = CInt(Val(CheckLibVarGlobal(libName, "levelsForTemperatureShift", 0, 0)))
        levelOffset = CInt(Val(CheckLibVarGlobal(libName, "levelOffset", 0, 0)))
        temperatureType = CInt(Val(CheckLibVarGlobal(libName, "temperatureType", 0, 0)))
        weatherType = CInt(Val(CheckLibVarGlobal(libName, "weatherType", 0, 0)))
        dayType = CInt(Val(CheckLibVarGlobal(libName, "dayType", 0, 0)))
        initialDayType = CInt(Val(CheckLibVarGlobal(libName, "initialDayType", 0, 0)))
        temperatureOffset = CInt(Val(CheckLibVarGlobal(libName, "temperatureOffset", 0, 0)))
        rainOffset = CInt(Val(CheckLibVarGlobal(libName, "rainOffset", 0, 0)))


        cumulativeFreeze = False
        ' Only the presence of a cumulativeFreeze variable with an index above 0 enables the
        ' rules; its value, read into cumulativeFreezeVar, does not gate them.
        If game.Data.FindLibVar("cumulativeFreeze", libName) > 0 Then cumulativeFreeze = True
        cumulativeFreezeVar = CInt(Val(CheckLibVarGlobal(libName, "cumulativeFreeze", 0, 0)))

        ' Without that variable the routine leaves before any unit is touched and before
        ' RuleVar(730) is reset.
        If cumulativeFreeze = False Then Exit Sub

        ' Seeded deterministically from game id, round and turn.
        RandyNumber = New System.Random(game.Data.GameID * (game.Data.Round + 1) + 6700 + (game.Data.Turn * 1119))

        'MODE STOCKRULES (Winter Migration Rules)
        stringlist_id_stockrules = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 18, 0, 0))
        ' Round-1 setup: each row of the stock-rule table gives a historical unit, a desired
        ' percent and a random extra percent, used to set HisVar 4501 of matching historical
        ' units; the migration counters 4503 to 4505 are seeded afterwards.
        If stringlist_id_stockrules > 0 And cumulativeFreeze = True And game.Data.Round = 1 Then
            For ughh = 0 To game.Data.StringListObj(stringlist_id_stockrules).Length
                Dim tmp_histUnit As Integer = CInt(Val(game.Data.StringListObj(stringlist_id_stockrules).Data(ughh, 0)))
                Dim tmp_desiredStrength As Integer = CInt(Val(game.Data.StringListObj(stringlist_id_stockrules).Data(ughh, 1)))
                Dim tmp_desiredStrengthRandom As Integer = CInt(Val(game.Data.StringListObj(stringlist_id_stockrules).Data(ughh, 2)))
                Dim tmp_unitID As Integer = game.HandyFunctionsObj.GetUnitByHistorical(tmp_histUnit)
                ' Recreated for every table row, so a historical unit is written at most once per
                ' row, by the first unit found carrying it, while a later row can still overwrite
                ' it.
                Dim tmp_processed(game.Data.HistoricalUnitCounter) As Boolean
                ' A row whose historical unit is -1 applies to every eligible unit of the regime;
                ' otherwise the row is skipped when the lookup gives no unit index.
                If tmp_unitID > -1 Or tmp_histUnit = -1 Then
                    For tmp_scanUnit = 0 To game.Data.UnitCounter
                        ' Eligible units belong to the current regime, have PreDef -1, a map
                        ' position (X above -1) and a historical id.
                        If game.Data.UnitObj(tmp_scanUnit).Regime = game.Data.Turn And game.Data.UnitObj(tmp_scanUnit).PreDef = -1 And game.Data.UnitObj(tmp_scanUnit).X > -1 And game.Data.UnitObj(tmp_scanUnit).Historical > -1 Then
                            ' A unit matches when it lies in the HQ chain under the row's unit, is
                            ' that unit, shares its historical id, or the row is the -1 wildcard.
                            If game.HandyFunctionsObj.IsUnitInHQChain(tmp_scanUnit, tmp_unitID) Or tmp_histUnit = -1 Or tmp_scanUnit = tmp_unitID Or tmp_histUnit = game.Data.UnitObj(tmp_scanUnit).Historical Then
                                Dim tmp_hisunit As Integer = game.Data.UnitObj(tmp_scanUnit).Historical
                                If tmp_processed(tmp_hisunit) = False Then
                                    Dim tmp_currentStrength As Integer = ExecHardcodedDC_VRWeather_WinterStockNeed(tmp_scanUnit)
                                    tmp_processed(tmp_hisunit) = True
                                    Dim tmp_oldStrength As Integer = game.Data.HistoricalUnitObj(tmp_hisunit).GiveHisVarValue(4501)
                                    Dim tmp_newStrength As Integer = 0
                                    ' Strength is the current need scaled by the desired percent
                                    ' plus a random extra of 0 up to the random percent, then
                                    ' capped at the need and floored at 0; for need 200, desired
                                    ' 50 and random 20 it lands between 100 and 140.
                                    tmp_newStrength += CInt((tmp_currentStrength * tmp_desiredStrength) / 100)
                                    ' The extra draw uses the shared DrawMod.RandyNumber in
                                    ' whatever state it has here, since it is only reseeded
                                    ' further down.
                                    tmp_newStrength += CInt((tmp_currentStrength * DrawMod.RandyNumber.Next(0, (tmp_desiredStrengthRandom + 1))) / 100)
                                    If tmp_currentStrength < tmp_newStrength Then : tmp_newStrength = tmp_currentStrength : End If
                                    If tmp_newStrength < 0 Then : tmp_newStrength = 0 : End If
                                    game.Data.HistoricalUnitObj(tmp_hisunit).SetHisVarValue(4501, tmp_newStrength)
                                End If
                            End If
                        End If
                    Next tmp_scanUnit
                End If
            Next ughh

            ' Called once the 4501 strengths are written; the block below calls it again, so in
            ' round 1 it runs twice.
            ExecHardcodedDC_VRWeather_WinterPrepUpdateAll(game.Data.Turn)


            'mini-mode: Stock Rules - Migration Orders:
            Dim winstockPer As Integer = CInt(Val(game.Data.StringListObj(stringlist_id_unauthorized).GetData(0, 0, 2)))
            Dim winstockPer2 As Integer = CInt(Val(game.Data.StringListObj(stringlist_id_unauthorized).GetData(0, 1, 2)))
            winstockPer = Max(winstockPer, winstockPer2)
            Dim tmp_setAutoMoveOrders As Boolean = False
            If winstockPer > 0 And initialTemperatureType >= 4 Then
                tmp_setAutoMoveOrders = True
            End If

            Dim tmp_autoMoveConditionMet As Boolean = False
            ' Any initial temperature type of 1 or more starts counter 4505 at 9; with type 2, for
            ' example, only 4505 is seeded and the other two keep their stored values.
            If initialTemperatureType >= 1 Then
                tmp_autoMoveConditionMet = True
            End If

            For tmp_scanUnit = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(tmp_scanUnit).Regime = game.Data.Turn AndAlso (game.Data.UnitObj(tmp_scanUnit).PreDef = -1 And game.Data.UnitObj(tmp_scanUnit).X > -1 And game.Data.UnitObj(tmp_scanUnit).Historical > -1) Then
                    Dim tmp_hisunit As Integer = game.Data.UnitObj(tmp_scanUnit).Historical
                    If tmp_setAutoMoveOrders = True Then
                        game.Data.HistoricalUnitObj(tmp_hisunit).SetHisVarValue(4503, 9)
                    End If
                    If tmp_setAutoMoveOrders = True Then
                        game.Data.HistoricalUnitObj(tmp_hisunit).SetHisVarValue(4504, 9)
                    End If
                    If tmp_autoMoveConditionMet = True Then
                        game.Data.HistoricalUnitObj(tmp_hisunit).SetHisVarValue(4505, 9)
                    End If
                End If
            Next tmp_scanUnit

        End If

        ' Runs on every call once the rule table exists, including straight after the round-1
        ' seeding, so seeded values of 9 are stepped once more in the same call.
        If stringlist_id_stockrules > 0 And cumulativeFreeze = True Then

            'End Stock Rules Mini Mode.
            ExecHardcodedDC_VRWeather_WinterPrepUpdateAll(game.Data.Turn)


            'mode: Winter Weather Migration Move Option
            For tmp_scanUnit As Integer = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(tmp_scanUnit).Regime = game.Data.Turn AndAlso (game.Data.UnitObj(tmp_scanUnit).PreDef = -1 And game.Data.UnitObj(tmp_scanUnit).X > -1 And game.Data.UnitObj(tmp_scanUnit).Historical > -1) Then
                    Dim tmp_hisunit As Integer = game.Data.UnitObj(tmp_scanUnit).Historical
                    Dim tmp_level_cold As Integer = game.Data.HistoricalUnitObj(tmp_hisunit).GiveHisVarValue(4503)
                    Dim tmp_level_warm As Integer = game.Data.HistoricalUnitObj(tmp_hisunit).GiveHisVarValue(4504)
                    Dim tmp_level_frozen As Integer = game.Data.HistoricalUnitObj(tmp_hisunit).GiveHisVarValue(4505)
                    ' Snow value of the unit's hex; cold only counts where it is above 0.
                    Dim hex_frozen As Integer = game.Data.MapObj(0).HexObj(game.Data.UnitObj(tmp_scanUnit).X, game.Data.UnitObj(tmp_scanUnit).Y).GetHexLibVarValue(snowID)

                    Dim newC As Boolean = False              'cold conditions
                    Dim newW As Boolean = False              'warm conditions
                    Dim tmp_temperature As Integer

                    ' Local temperature rises one step per levelsForTemperatureShift height levels
                    ' above levelOffset; height 7, offset 3, shift 2 and base type 1 give 1 +
                    ' floor(4 / 2) = 3.
                    tempSF = game.Data.MapObj(0).HexObj(game.Data.UnitObj(tmp_scanUnit).X, game.Data.UnitObj(tmp_scanUnit).Y).HeightLevel - levelOffset
                    If tempSF < 0 Then : tempSF = 0 : End If
                    ' A shift below 1 is replaced by 2 to avoid dividing by zero, and the
                    ' replacement holds for the remaining units of the loop.
                    If levelsForTemperatureShift < 1 Then : levelsForTemperatureShift = 2 : End If
                    tmp_temperature = temperatureType + CInt(Math.Floor(tempSF / levelsForTemperatureShift))
                    ' Cold needs a temperature of 4 or more on a hex with snow, while warm needs
                    ' only 1 or more, so a cold unit is always warm too; the temperature 3 above
                    ' sets warm only.
                    If tmp_temperature >= 4 And hex_frozen > 0 Then : newC = True : End If
                    If tmp_temperature >= 1 Then : newW = True : End If

                    ' Cold and warm counters move together with hysteresis: cold climbs 0 to 4
                    ' then jumps from 5 to 9, and on the way down runs 9 to 5 then drops from 4 to
                    ' 0; warm climbs 0 to 8 then jumps to 17, and falls 17 to 9 before dropping
                    ' from 8 to 0.
                    If newC = True Then
                        'coldness
                        tmp_level_cold = tmp_level_cold + 1
                        tmp_level_warm = tmp_level_warm + 1
                        If tmp_level_cold = 5 Then : tmp_level_cold = 9 : End If
                        If tmp_level_warm = 9 Then : tmp_level_warm = 17 : End If
                        If tmp_level_cold > 9 Then : tmp_level_cold = 9 : End If
                        If tmp_level_warm > 17 Then : tmp_level_warm = 17 : End If
                    Else
                        'cooling off
                        tmp_level_cold = tmp_level_cold - 1
                        tmp_level_warm = tmp_level_warm - 1
                        If tmp_level_cold = 4 Then : tmp_level_cold = 0 : End If
                        If tmp_level_warm = 8 Then : tmp_level_warm = 0 : End If
                        If tmp_level_cold < 0 Then : tmp_level_cold = 0 : End If
                        If tmp_level_warm < 0 Then : tmp_level_warm = 0 : End If
                    End If

                    ' The frozen counter follows the same 0-4 and 9-5 bands as cold, but is driven
                    ' by the warm condition and needs no snow.
                    If newW = True Then
                        'warming
                        tmp_level_frozen = tmp_level_frozen + 1
                        If tmp_level_frozen = 5 Then : tmp_level_frozen = 9 : End If
                        If tmp_level_frozen > 9 Then : tmp_level_frozen = 9 : End If
                    Else
                        'cooling off
                        tmp_level_frozen = tmp_level_frozen - 1
                        If tmp_level_frozen = 4 Then : tmp_level_frozen = 0 : End If
                        If tmp_level_frozen < 0 Then : tmp_level_frozen = 0 : End If
                    End If

                    ' While the frozen counter is in its low band it caps the others: frozen 3
                    ' with cold 9 and warm 17 gives cold 3 and warm 6.
                    If tmp_level_frozen < 5 Then
                        tmp_level_cold = Min(tmp_level_frozen, tmp_level_cold)
                        tmp_level_warm = Min(tmp_level_frozen * 2, tmp_level_warm)
                    End If

                    ' Counters persist in HisVar slots, so each call moves them one step from the
                    ' stored value, apart from the band jumps and the frozen cap.
                    game.Data.HistoricalUnitObj(tmp_hisunit).SetHisVarValue(4503, tmp_level_cold)
                    game.Data.HistoricalUnitObj(tmp_hisunit).SetHisVarValue(4504, tmp_level_warm)
                    game.Data.HistoricalUnitObj(tmp_hisunit).SetHisVarValue(4505, tmp_level_frozen)

                End If
            Next tmp_scanUnit
        End If


        'Winter Manpower Impact
        temp = 0
        tempRand = 0

        'Randmoize History
        Randomize()
        ' Reseeds the shared DrawMod.RandyNumber from the timer-seeded Rnd, so the attrition rolls
        ' below differ between runs even for the same game position.
        Dim unitStack_selection As Integer = (CInt(Rnd() * 100000)) + 1
        DrawMod.RandyNumber = New System.Random(unitStack_selection)


        ' Collects lost quantities per subformation type for the report, with the lost count as
        ' weight.
        Dim newSFList As SimpleList
        newSFList = New SimpleList

        Dim WinterManpowerSkill As Integer
        Dim baseWinterManpower As Single
        Dim cumulativeWinterManpower As Integer
        Dim cumulativeManpower As Integer

        Dim tmp_Ready_Acc As Integer
        Dim tmp_Ready_Perc As Single
        Dim tmp_Ap_Acc As Integer
        Dim tmp_Ap_Perc As Single

        tmp_Ap_Acc = 0
        cumulativeManpower = 0
        tmp_Ready_Acc = 0
        cumulativeWinterManpower = 0


        ' For each eligible unit, every subformation's mode-5 value is weighted by type manpower
        ' times quantity for RuleVar(730), and modes 1 to 3 give the attrition, readiness and AP
        ' percentages applied to it.
        For ughScan = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(ughScan).Regime = game.Data.Turn AndAlso (game.Data.UnitObj(ughScan).PreDef = -1 And game.Data.UnitObj(ughScan).X > -1 And game.Data.UnitObj(ughScan).Historical > -1) Then
                ' Walked from the highest index down, so a removal through RemoveSF cannot shift
                ' the lower indexes still to be visited.
                For ughSF = game.Data.UnitObj(ughScan).SFCount To 0 Step -1
                    Dim sfIndex As Integer = game.Data.UnitObj(ughScan).SFList(ughSF)
                    WinterManpowerSkill = CInt(ExecHardcodedDC_VRWeatherLibrary_RulePercentage(ughScan, sfIndex, 5))
                    ' The weighted sums are taken before any loss below, so this turn's attrition
                    ' does not lower the subformation's weight.
                    temp += WinterManpowerSkill * (game.Data.SFTypeObj(game.Data.SFObj(sfIndex).Type).manpower * game.Data.SFObj(sfIndex).Qty)
                    tempRand += game.Data.SFTypeObj(game.Data.SFObj(sfIndex).Type).manpower * game.Data.SFObj(sfIndex).Qty
                    baseWinterManpower = ExecHardcodedDC_VRWeatherLibrary_RulePercentage(ughScan, sfIndex, 1)
                    tmp_Ready_Perc = ExecHardcodedDC_VRWeatherLibrary_RulePercentage(ughScan, sfIndex, 2)
                    tmp_Ap_Perc = ExecHardcodedDC_VRWeatherLibrary_RulePercentage(ughScan, sfIndex, 3)
                    cumulativeWinterManpower += game.Data.SFObj(sfIndex).Qty
                    If tmp_Ready_Perc > 0 Then
                        ' Readiness drops by the rounded-up percentage of itself: Rdn 80 at 15
                        ' percent loses ceil(12) = 12, leaving 68, and Rdn 5 at 15 percent still
                        ' loses ceil(0.75) = 1.
                        game.Data.SFObj(sfIndex).Rdn -= CInt(Math.Ceiling(CSng(game.Data.SFObj(sfIndex).Rdn * tmp_Ready_Perc) / 100))
                        ' Quantity times percentage is summed so that dividing by the total
                        ' quantity later gives a quantity-weighted average for the report.
                        tmp_Ready_Acc += CInt(CSng(game.Data.SFObj(sfIndex).Qty * tmp_Ready_Perc))
                    End If
                    cumulativeManpower += game.Data.SFObj(sfIndex).Qty
                    If tmp_Ap_Perc > 0 Then
                        ' AP drops by the same rounded-up rule; AP 30 at 10 percent loses 3.
                        game.Data.SFObj(sfIndex).Ap -= CInt(Math.Ceiling(CSng(game.Data.SFObj(sfIndex).Ap * tmp_Ap_Perc) / 100))
                        tmp_Ap_Acc += CInt(CSng(game.Data.SFObj(sfIndex).Qty * tmp_Ap_Perc))
                    End If
                    If baseWinterManpower > 0 Then
                        tempHis = 0
                        ' Each item of the subformation rolls 0.0 to 99.9 in steps of 0.1 and is
                        ' lost if the roll is at most the base percentage; at 2.5, rolls 0.0 to
                        ' 2.5 qualify, 26 of 1000 outcomes.
                        For counter2 = 1 To game.Data.SFObj(sfIndex).Qty
                            If CSng(DrawMod.RandyNumber.Next(0, 1000) / 10) <= baseWinterManpower Then
                                tempHis = tempHis + 1
                            End If
                        Next counter2
                        If tempHis > 0 Then
                            newSFList.AddWeight(game.Data.SFObj(sfIndex).Type, tempHis, 0, 0, 0, 0, 0, True, False, False)
                            game.Data.SFObj(sfIndex).Qty = game.Data.SFObj(sfIndex).Qty - tempHis
                            ' Losses are added to the regime's per-type loss tally for the current
                            ' round.
                            game.Data.RegimeObj(game.Data.Turn).SLoss(game.Data.SFObj(sfIndex).Type, game.Data.Round) = game.Data.RegimeObj(game.Data.Turn).SLoss(game.Data.SFObj(sfIndex).Type, game.Data.Round) + tempHis
                            ' A subformation emptied by the rolls is removed from the game data.
                            If game.Data.SFObj(sfIndex).Qty <= 0 Then
                                game.Data.RemoveSF(sfIndex)
                            End If
                        End If
                    End If
                Next ughSF
            End If
        Next ughScan
        ' Both divisors are the quantity summed before losses; quantities 10 and 30 at 20 and 0
        ' percent give 200 / 40 = 5.
        If cumulativeWinterManpower > 0 Then : tmp_Ready_Acc = CInt(tmp_Ready_Acc / cumulativeWinterManpower) : End If
        If cumulativeManpower > 0 Then : tmp_Ap_Acc = CInt(tmp_Ap_Acc / cumulativeManpower) : End If

        ' The report is built only when something was lost; text starts unset, which string
        ' concatenation treats as empty, so it holds just this section.
        If tmp_Ap_Acc > 0 Or tmp_Ready_Acc > 0 Or newSFList.Counter > -1 Then
            text = text & "Cold Level Effects" & vbNewLine & vbNewLine
            If tmp_Ap_Acc > 0 Then
                text = text & "On average our units lost " & tmp_Ap_Acc.ToString & " AP due to Cold." & vbNewLine & vbNewLine
            End If
            If tmp_Ready_Acc > 0 Then
                text = text & "On average our units lost " & tmp_Ready_Acc.ToString & " % of Readiness due to Cold." & vbNewLine & vbNewLine
            End If
            If newSFList.Counter > -1 Then
                text = text & "Losses due to frostbite or broken equipment:"
                For counter2 = 0 To newSFList.Counter
                    text = text & vbNewLine
                    ' Displayed counts are the lost quantity times the type's Ratio.
                    tempSF = newSFList.Weight(counter2) * game.Data.SFTypeObj(newSFList.Id(counter2)).Ratio
                    text = text & "• " & tempSF.ToString & "x " & game.Data.SFTypeObj(newSFList.Id(counter2)).Name
                Next counter2
            End If

            ' The message goes only to human-controlled regimes; AI regimes still take the losses.
            If game.Data.RegimeObj(game.Data.Turn).AI = False Then
                ExecMessage2(game.Data.Turn, -1, 0, -1, text)
            End If

        End If

        ' Cleared first, so RuleVar(730) ends at 0 unless the average below reaches 5.
        game.Data.RuleVar(730) = 0

        ' The manpower-weighted average of the mode-5 value is rounded up and capped at 16, and
        ' from 5 upward maps to 30 per step above 4: an average of 7 gives 90, 16 or more gives
        ' 360, and 4.2 rounds up to 5, giving 30.
        If tempRand > 0 Then
            temp = CInt(Math.Ceiling(CDbl(temp) / tempRand))
            If temp > 16 Then
                temp = 16
            End If
            If temp >= 5 Then
                tempSF = 30 * (temp - 4)
                game.Data.RuleVar(730) = tempSF
            End If
        End If

        ' Regime 0's call in round 1 reruns the whole routine as regime 1 and then restores Turn
        ' to 0; the nested call sees Turn 1, so it does not recurse again.
        If game.Data.Turn = 0 And game.Data.Round = 1 Then
            game.Data.Turn = 1
            ExecHardcodedDC_VRWeatherLibrary_SnowRules(libName, mode)
            game.Data.Turn = 0
        End If
    End Sub


    ''' <summary>
    ''' Recomputes RuleVar(730) for the current regime from the same weighted average as the main
    ''' routine, with the library name fixed, without changing any unit or sending messages.
    ''' </summary>
    Public Sub ExecHardcodedDC_VRWeatherLibrary_SnowRules730only()

        ' When disabled here RuleVar(730) is left as it is, while a library without
        ' cumulativeFreeze clears it to 0 before leaving.
        If CInt(game.Data.RuleVar(727)) < 1 Then Exit Sub 'Disabled


        'Establish variables
        Dim snowID, snowRemainID, waterID, versionID, recentsnowID As Integer
        Dim initialTemperatureType, initialWeatherType, dayType As Integer
        Dim levelsForTemperatureShift As Integer
        Dim levelOffset As Integer
        Dim temperatureType, weatherType As Integer
        Dim initialDayType As Integer
        Dim temperatureOffset As Integer
        Dim rainOffset As Integer

        Dim stringlist_id_unauthorized As Integer
        Dim stringlist_id_repairorders As Integer
        Dim stringlist_id_unconstructed As Integer
        Dim stringlist_id_endofturnsnow As Integer
        Dim stringlist_id_constructionorders As Integer
        Dim stringlist_id_snowloss As Integer
        Dim stringlist_id_snowprep_time As Integer
        Dim stringlist_id_stockrules As Integer
        Dim stringlist_id_unconstructed_unauthorized As Integer
        Dim stringlist_id_unauthorized_repair As Integer
        Dim stringlist_id_winter_price_calc As Integer
        Dim stringlist_id_cmd_ignore_stockpile As Integer
        Dim stringlist_id_AI_Rules As Integer
        Dim stringlist_id_AI_Formations As Integer
        Dim stringlist_id_unconstructed_season_exep As Integer

        Dim tempSF As Integer

        Dim libName As String = "LORDETRA Weather Library"

        stringlist_id_unauthorized = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 1, 0, 0))
        stringlist_id_repairorders = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 2, 0, 0))
        stringlist_id_unconstructed = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 3, 0, 0))
        stringlist_id_endofturnsnow = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 4, 0, 0))
        stringlist_id_constructionorders = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 5, 0, 0))
        stringlist_id_snowloss = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 6, 0, 0))
        stringlist_id_snowprep_time = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 7, 0, 0))
        stringlist_id_unconstructed_unauthorized = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 15, 0, 0))
        stringlist_id_unauthorized_repair = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 8, 0, 0))
        stringlist_id_winter_price_calc = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 9, 0, 0))
        stringlist_id_cmd_ignore_stockpile = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 10, 0, 0))
        stringlist_id_AI_Rules = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 11, 0, 0))
        stringlist_id_AI_Formations = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 14, 0, 0))
        stringlist_id_stockrules = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 17, 0, 0))
        stringlist_id_unconstructed_season_exep = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 18, 0, 0))

        Dim weather_library As Integer
        weather_library = game.Data.FindLibrary("LORDETRA Weather Library")

        Dim winter_rules_vr_logic_enable As Integer = CInt(Val(game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("vr_logic_lib", 1, 0, 0))))
        Dim winter_rules_AI_movement_sides As Integer = CInt(Val(game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("vr_logic_lib", 5, 0, 0))))

        snowID = game.Data.FindLibVar("Snow", libName)
        snowRemainID = game.Data.FindLibVar("SnowRemain", libName)
        waterID = game.Data.FindLibVar("Water", libName)
        versionID = game.Data.FindLibVar("Version", libName)
        recentsnowID = game.Data.FindLibVar("RecentSnow", libName)

        initialTemperatureType = CInt(Val(CheckLibVarGlobal(libName, "initialTemperatureType", 0, 0)))
        initialWeatherType = CInt(Val(CheckLibVarGlobal(libName, "initialWeatherType", 0, 0)))
        levelsForTemperatureShift = CInt(Val(CheckLibVarGlobal(libName, "levelsForTemperatureShift", 0, 0)))
        levelOffset = CInt(Val(CheckLibVarGlobal(libName, "levelOffset", 0, 0)))
        temperatureType = CInt(Val(CheckLibVarGlobal(libName, "temperatureType", 0, 0)))
        weatherType = CInt(Val(CheckLibVarGlobal(libName, "weatherType", 0, 0)))
        dayType = CInt(Val(CheckLibVarGlobal(libName, "dayType", 0, 0)))
        initialDayType = CInt(Val(CheckLibVarGlobal(libName, "initialDayType", 0, 0)))
        temperatureOffset = CInt(Val(CheckLibVarGlobal(libName, "temperatureOffset", 0, 0)))
        rainOffset = CInt(Val(CheckLibVarGlobal(libName, "rainOffset", 0, 0)))


        ' As in the main routine, the presence of the variable alone enables the calculation.
        Dim cumulativeFreeze As Boolean = False
        If game.Data.FindLibVar("cumulativeFreeze", libName) > 0 Then cumulativeFreeze = True
        Dim cumulativeFreezeVar As Integer = CInt(Val(CheckLibVarGlobal(libName, "cumulativeFreeze", 0, 0)))

        game.Data.RuleVar(730) = 0
        If cumulativeFreeze = False Then Exit Sub

        Dim RandyNumber As System.Random
        RandyNumber = New System.Random(game.Data.GameID * (game.Data.Round + 1) + 6700 + (game.Data.Turn * 1119))


        Dim ughBH As Integer
        Dim ughCB As Integer

        Dim WinterManpowerSkill As Integer

        ughBH = 0
        ughCB = 0

        'Randmoize History
        Randomize()
        Dim unitStack_selection As Integer = (CInt(Rnd() * 100000)) + 1
        ' Reseeds the shared DrawMod.RandyNumber from the timer-seeded Rnd, which also changes the
        ' sequence later users of that generator see.
        DrawMod.RandyNumber = New System.Random(unitStack_selection)

        ' ughBH sums the mode-5 value times manpower times quantity and ughCB sums manpower times
        ' quantity, over the same eligible units as the main routine.
        For ughScan = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(ughScan).Regime = game.Data.Turn AndAlso (game.Data.UnitObj(ughScan).PreDef = -1 And game.Data.UnitObj(ughScan).X > -1 And game.Data.UnitObj(ughScan).Historical > -1) Then
                For ughSF = game.Data.UnitObj(ughScan).SFCount To 0 Step -1
                    Dim sfIndex As Integer = game.Data.UnitObj(ughScan).SFList(ughSF)
                    WinterManpowerSkill = CInt(ExecHardcodedDC_VRWeatherLibrary_RulePercentage(ughScan, sfIndex, 5))
                    ughBH = ughBH + (WinterManpowerSkill * (game.Data.SFTypeObj(game.Data.SFObj(sfIndex).Type).manpower * game.Data.SFObj(sfIndex).Qty))
                    ughCB = ughCB + (game.Data.SFTypeObj(game.Data.SFObj(sfIndex).Type).manpower * game.Data.SFObj(sfIndex).Qty)
                Next ughSF
            End If
        Next ughScan

        ' Same mapping as the main routine: ceil(ughBH / ughCB) capped at 16, then 30 × (value −
        ' 4) from 5 upward; totals of 500 over 80 give ceil(6.25) = 7 and so 90.
        If ughCB > 0 Then
            ughBH = CInt(Math.Ceiling(ughBH / ughCB))
            If ughBH >= 5 Then
                If ughBH > 16 Then
                    ughBH = 16
                End If
                tempSF = 30 * (ughBH - 4)
                game.Data.RuleVar(730) = tempSF
            End If
        End If

    End Sub

End Class
