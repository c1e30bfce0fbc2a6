Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Runs one turn of upkeep for the regime whose turn it is. The steps, in order: per-unit
    ''' supply, hunger, morale, readiness, XP, hazards, pay and AP; removal of emptied units;
    ''' entrenchment; the simple upkeep modes; feat-source gains and losses; excess item
    ''' clearing; spreading soldier spending; and sending autonomous militia home. dat2, dat3,
    ''' dat4 and datastring are not read.
    ''' </summary>
    Public Sub ExecMakeUnitUpkeepCheck(ByVal dataLib As String, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        ' Every string list below is looked up through dataLib, so the whole upkeep is skipped
        ' when that library is not loaded.
        If game.Data.FindLibrary(dataLib) = -1 Then
            Exit Sub
        End If

        ' Every working variable of the method is declared here and shared by all the passes
        ' below. The scratch integers tmp1 to tmp7 change meaning from step to step: zone sums, HQ
        ' indexes, item amounts, skill rolls and random draws all pass through them. A value in
        ' one of them is only meaningful right after the assignment that comes before its use.
        ' Reading one across a step boundary picks up whatever the previous step left behind.
        Dim sfAp, baseAtmosphere, regimentId, shqId, baseBio, skillBonus As Integer
        Dim creditsValueMod As Single
        Dim aiLevel, otherFeatNr, fist As Integer
        Dim simpleUpkeep As Boolean
        Dim hexUnitNr As Integer
        Dim radiationRule As Boolean
        Dim hisNr, ohqChar, nr, mapHeight, incomeTax As Integer
        ' mapWidth and mapHeight are inclusive upper bounds, so every hex loop runs from 0 to
        ' MapWidth and from 0 to MapHeight, and the matrices cover the same range. Both are read
        ' again from map 0 just before the matrices are filled, so they hold the same values
        ' either way.
        Dim mapWidth As Integer = game.Data.MapObj(0).MapWidth
        mapHeight = game.Data.MapObj(0).MapHeight
        Dim hexX, hexY, nr2, nr3, homeLocId, homeLocNr, zoneVal, mor, lawRow, peopleNr, avgGrowth, qty As Integer
        Dim radMatrix, radPointsMatrix As AIMatrix
        Dim rdn, regimeId As Integer
        ' turn is the index of the regime whose turn it is. It is compared with each unit's Regime
        ' field and used to index RegimeObj. regimeId is that regime's id and is the key in every
        ' string list lookup. The two are different numbers in general, so a test against a unit's
        ' Regime must use turn and a list lookup must use regimeId.
        Dim turn As Integer = game.Data.Turn
        regimeId = game.Data.RegimeObj(turn).id
        Dim peopleGroup As Integer = game.Data.PeopleObj(game.Data.RegimeObj(turn).People).PeopleGroup
        ' creditsValueMod is read once per upkeep and used in one place only: the minimum pay of 5
        ' × this value (at least 1) in the low-spending branch of the soldier pay comparison.
        creditsValueMod = ForWorkers_CreditsValueModifier(regimeId, -1)
        If game.Data.Turn = 2 Then
            regimeId = regimeId
        End If

        Dim upkeepMode, rollValue, radPointsVar As Integer
        Dim exposureText As String
        Dim salesTax, sfNr, sfType, shqChar As Integer
        Dim hazardList, dynastyList, zoneList, itemTypeList, regimeVarList, zoneVarList, list157, upkeepModeList As Integer
        Dim list144, list150, list145, list146, list147, list156, tfNameList, taskforceList, unitLogList, tfVarList As Integer
        Dim settingsList, characterList, regimeRuleList, featSourceList, zoneDataList, regimeTechList, regimeStatList, regimeRuleList2, charTraitList, list298 As Integer
        Dim spendingTotal, zoneSpend, avgMor, soldierPay As Integer
        Dim tmp1, tmp2, tmp3, tmp4, tmp5, tmp6, tmp7, xpGain As Integer
        Dim tempMatrix As AIMatrix
        Dim popTotal, workerTotal, homeX, homeY, unitNr As Integer

        ' politicsEnabled caches the politics check for the maxMor cap and the character faction
        ' bonus. The virtus penalty, the pay side effects and the militia return call the helper
        ' again directly.
        Dim politicsEnabled As Boolean = False
        If game.EventRelatedObj.Helper_PolticsEnabled() Then
            politicsEnabled = True
        End If

        ' Cleared again after the unit passes, so cached skill rolls do not outlive this
        ' upkeep.
        Cache_SkillRoll = Nothing
        ' The AIMatrix objects below, and the neighbour table used for the militia path
        ' expansion, all work on map 0.
        game.DC2AIObj.map = game.Data.MapObj(0)
        game.DC2AIObj.SetTempHexNeighbours()

        ' settingsList and list156 resolve the same list ID, and so do regimeRuleList and
        ' regimeRuleList2.
        dynastyList = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(dataLib, 200, 0, 0))
        ' Each list is found in two steps. CheckStringlistID maps a numbered list in dataLib to a
        ' list ID, and GetStringListByID turns that ID into the index into game.Data.StringListObj
        ' that every later read and write uses. The variables hold the index form, which is why
        ' the taskforce check passes StringListObj(...).ID back when it needs the ID itself.
        zoneList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 123, 0, 0))
        itemTypeList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 149, 0, 0))
        regimeVarList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 210, 0, 0))
        zoneVarList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 160, 0, 0))
        list157 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 157, 0, 0))
        upkeepModeList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 143, 0, 0))
        hazardList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 148, 0, 0))
        list144 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 144, 0, 0))
        list150 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 150, 0, 0))
        list145 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 145, 0, 0))
        list146 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 146, 0, 0))
        list147 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 147, 0, 0))
        list156 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 156, 0, 0))
        tfNameList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 168, 0, 0))
        taskforceList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 277, 0, 0))
        unitLogList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 293, 0, 0))
        tfVarList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 169, 0, 0))
        settingsList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 156, 0, 0))
        characterList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 196, 0, 0))
        regimeRuleList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 187, 0, 0))
        featSourceList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 402, 0, 0))
        zoneDataList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 289, 0, 0))
        regimeTechList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 388, 0, 0))
        regimeStatList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 364, 0, 0))
        regimeRuleList2 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 187, 0, 0))
        charTraitList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 376, 0, 0))

        ' aiLevel (settings row 42) is compared with 0, 10, 20 and 30 or more by the AI morale
        ' steps.
        aiLevel = CInt(Val(game.Data.StringListObj(settingsList).GetData(0, 42, 2)))
        ' Tax rates are whole percentages looked up by regime and variable name in list 210, with
        ' the value in column 2. They only enter the soldier pay comparison for human regimes in
        ' upkeepMode 1, where they shrink the civilian reference income and the pay it is compared
        ' with.
        incomeTax = CInt(Val(game.Data.StringListObj(regimeVarList).GetData2(0, regimeId, 1, "incomeTax", 2)))
        salesTax = CInt(Val(game.Data.StringListObj(regimeVarList).GetData2(0, regimeId, 1, "salesTax", 2)))
        ' virtus drives the base-morale penalty, which only applies while virtus is under 700.
        ' fist comes from the same regime rows and is read as a percentage; when fist / 100 is
        ' above the penalty factor, it pulls that factor halfway up toward itself.
        Dim virtus As Integer = CInt(Val(game.Data.StringListObj(regimeVarList).GetData2(0, regimeId, 1, "virtus", 2)))
        fist = CInt(Val(game.Data.StringListObj(regimeVarList).GetData2(0, regimeId, 1, "fist", 2)))
        ' lawRow is 0 or more when list 388 has a row for this regime with column 1 at 29;
        ' that softens the virtus penalty.
        lawRow = CInt(Val(game.Data.StringListObj(regimeTechList).FindRow2(1, 29, 0, game.Data.RegimeObj(game.Data.Turn).id)))
        Dim avgZoneValue, xp As Integer
        ' One slot per zone row (upper bound Length). It is filled with paid soldier credits
        ' by zone row and summed at the end.
        Dim zoneSpending(game.Data.StringListObj(zoneList).Length) As Integer
        ' baseAtmosphere and baseBio (settings rows 1 and 2) are the levels every SF starts from.
        ' Shielding classes 21 and 23 lower them by 1 only while the base is under 3, and the
        ' stronger classes set them to 0. Hex hazards are then subtracted, the result is clamped
        ' at 0, and levels 1 to 4 are looked up in the penalty tables.
        baseAtmosphere = CInt(Val(game.Data.StringListObj(settingsList).GetData(0, 1, 2)))
        baseBio = CInt(Val(game.Data.StringListObj(settingsList).GetData(0, 2, 2)))
        zoneVal = 0
        Dim zoneId As Integer
        ' The four matrices copy hex library values for the whole of map 0, so the unit and SF
        ' loops can read zone, temperature, radiation and protection points by coordinate. After
        ' the fill, zoneMatrix, radMatrix and tempMatrix are only read. radPointsMatrix is also
        ' written when protection points are spent, so it remains the live copy of the hex value.
        Dim zoneMatrix As AIMatrix = New AIMatrix(DrawMod.TGame.DC2AIObj)
        radMatrix = New AIMatrix(DrawMod.TGame.DC2AIObj)
        radPointsMatrix = New AIMatrix(DrawMod.TGame.DC2AIObj)
        tempMatrix = New AIMatrix(DrawMod.TGame.DC2AIObj)
        mapWidth = DrawMod.TGame.Data.MapObj(0).MapWidth
        mapHeight = DrawMod.TGame.Data.MapObj(0).MapHeight

        Dim growth, zonePop, workers, workerHappiness, pass, locNr, landscape, entrenchGain, sfType2, unitGroup, casualties As Integer
        Dim hazardOwner, hazardStrength, hazardX, hazardY, hazardLevel, hazardReduction, hazardDisabled, hqCommander, hqUnit As Integer
        Dim ammoAmountVar, ammoStockVar, ammoItemVar, apBonus, armyHqId, charWealth, charData29, charData49, charData5, charData6, charData7 As Integer
        Dim baseMor, xpLimit, characterId, regimeRule406 As Integer
        Dim needList As ItemList
        Dim morGain, xpGainBase, upkeepWeighted, upkeepTotal, upkeepShort, upkeepCategory, upkeepPercent, unitId, raiderHis, ohqHis, ohqUnit, hqPower, hunger, spare, survivalRule As Integer
        Dim stockList As ItemList
        Dim governorLed, law401, law402, law403, law404 As Boolean
        Dim atmHazard, radHazard, bioHazard, tempHazard, governorId, moraleBonus, fuelWeighted, fuelTotal, fuelShort, fuelAmountVar, fuelCategory, fuelPercent, fuelStockVar, fuelItemVar, oldHunger As Integer
        Dim stockCopy As ItemList
        Dim promotionList As SimpleList
        Dim logText, ammoText, upkeepText, fuelText As String
        Dim shqHisId As Integer
        Dim infoText As String
        Dim maxMor, startSf, walkHis, totalQty, trainQty, expMor, expXpLimit, expMorGain, expXpGain As Integer
        Dim dynastyAsset As Boolean
        Dim amount, stolen, roll, xpLoss, halfQty, walkUnit, upkeepAmountVar, upkeepStockVar, upkeepItemVar As Integer
        Dim statList As SimpleList
        Dim statQty, corruptionScore, perUnit As Integer
        Dim itemsCopy As ItemList
        Dim itemSupplyPercent As Integer
        Dim itemName As String
        Dim maxHunger, peopleClass As Integer
        Dim troopType As PeopleType
        Dim virtusFactor, virtusMod As Single
        Dim morDelta, virtusValue, growthVal, payVal, zoneVal2 As Integer
        Dim spendingRatio As Single
        Dim minPay As Integer
        Dim lowRatio As Single
        Dim hazardFactor, peopleClass2 As Integer
        Dim troopType2, nextType As PeopleType
        Dim defMod, entrench, offMod, atmLevel, bioLevel, sfPeopleClass, maxRdn, startQty As Integer
        Dim sfTroopType As PeopleType
        Dim airFactor, radTreatment, radLevel, immuneClass, radPoints, hazardClass, sfBaseMor, tempLevel, sfMaxMor, sfUnitGroup As Integer
        Dim sfName As String
        Dim charFaction, factionBonus, radBefore, treatedQty, radBefore2, protectedQty, airPower, lostQty As Integer
        Dim keptRatio As Single
        Dim colonists, recruits, recruitLoss, qtyBefore As Integer
        Dim immune As Boolean
        Dim rdnBonus, trainingBonus, xpBonus As Integer
        Dim redirected As Boolean
        Dim oligarchyScore, charStat49, redirectedCredits As Integer
        Dim morFactor As Single
        Dim charStat40, charStat41, list228, seList363, seList229, stat363, oldStat363 As Integer
        Dim featCount40, featCount39, featSlots, featCount38, avgXp, featCount916, featCount914, featSlots2, featCount112, avgXp2, featCount25, featSlots3, avgXp3 As Integer
        Dim expAtm, expBio, expTemp, expRad, fedRatio As Single
        Dim skipRemove As Boolean
        Dim entrenchBonus, entrenchUnitId, entrenchOhqHis, entrenchOhqUnit, entrenchHqPower As Integer
        Dim entrenchText As String
        Dim entrenchShqId, entrenchMod, unitGroupS, peopleClassReq, row, featNr, techId, unitGroupReq, traitReq, qtyPerFeat, gainChance, lossChance As Integer
        Dim allowUnit, allowGovernor, allowHq, allowShq, techList, unitQty, featTotal, featTotal2 As Integer
        Dim allowed As Boolean
        Dim techVar As String
        Dim techLevel, featCount, featTarget, eligibleQty, sfGroup, otherFeatCount, gained, remaining As Integer
        Dim blocked As Boolean
        Dim chance As Integer
        Dim seededRandom, seededRandom2 As System.Random
        Dim techFactor, otherCount, currentFeat, supportedFeat As Integer
        Dim hasTech, allowed2 As Boolean
        Dim techVar2 As String
        Dim techLevel2, eligibleQty2, commander1, commander2, traitRow, hqUnit2, hqHis2, sfGroup2, lost, lossChance2, techFactor2 As Integer
        Dim reachMask As AIMatrix
        Dim militiaFlag, militiaOwner As Integer
        Dim pathMatrix As AIMatrix
        Dim historyText As String

        ' FindLibVar turns each named library variable into the index that GetHexLibVarValue and
        ' SetHexLibVarValue take. tmp2 to tmp5 hold these indexes only until the fill loop below
        ' ends. radPointsVar keeps the protection-point index for the write-back to the hex during
        ' the SF pass.
        Dim zonesVar As Integer = DrawMod.TGame.Data.FindLibVar("Zones", dataLib)
        tmp2 = zonesVar
        tmp3 = DrawMod.TGame.Data.FindLibVar("Temperature", dataLib)
        tmp4 = DrawMod.TGame.Data.FindLibVar("rad", dataLib)
        tmp5 = DrawMod.TGame.Data.FindLibVar("radProtectPoints", dataLib)
        radPointsVar = tmp5
        ' Hex values are read once per upkeep. radPointsMatrix is kept in step with the hex
        ' whenever protection points are spent.
        For hexX = 0 To mapWidth
            For hexY = 0 To mapHeight
                zoneMatrix.Value(hexX, hexY) = DrawMod.TGame.Data.MapObj(0).HexObj(hexX, hexY).GetHexLibVarValue(tmp2)
                tempMatrix.Value(hexX, hexY) = DrawMod.TGame.Data.MapObj(0).HexObj(hexX, hexY).GetHexLibVarValue(tmp3)
                radMatrix.Value(hexX, hexY) = DrawMod.TGame.Data.MapObj(0).HexObj(hexX, hexY).GetHexLibVarValue(tmp4)
                radPointsMatrix.Value(hexX, hexY) = DrawMod.TGame.Data.MapObj(0).HexObj(hexX, hexY).GetHexLibVarValue(tmp5)
            Next
        Next

        radiationRule = False
        ' radiationRule (regime rule 301 at 100 or more) raises hazard radiation and adds 200
        ' more shielding for protected classes.
        If game.Data.Turn > -1 AndAlso CInt(Val(game.Data.StringListObj(regimeRuleList).GetData2(0, 301, 1, regimeId, 2))) >= 100 Then
            radiationRule = True
        End If

        ' upkeepMode comes from list 143 column 1. Values 3 and 4 select the simple path;
        ' value 1 adds the pay comparison and the feat sources.
        upkeepMode = CInt(Val(game.Data.StringListObj(upkeepModeList).GetData(0, regimeId, 1)))
        simpleUpkeep = False
        If upkeepMode = 3 Or upkeepMode = 4 Then
            simpleUpkeep = True
        End If

        ' popTotal and workerTotal are only summed in upkeepMode 1. The weighted civilian
        ' reference income in the pay step needs both above 0; otherwise the plain mean of growth
        ' and zone value is used.
        popTotal = 0
        workerTotal = 0
        ' Regime-wide averages for the pay comparison. avgZoneValue is zone data weighted by
        ' workers; zones (20, 10 workers) and (40, 30 workers) give (200 + 1200) / 40 = 35.
        ' avgGrowth is ten times growth per head. avgMor is morale per man of non-governor
        ' units. Each stays 0 when its divisor is 0.
        If upkeepMode = 1 Then
            ' Accumulators for the regime averages: tmp1 sums zone data column 2 × workers, tmp2
            ' sums ten times the private credit growth, tmp3 sums workers, tmp4 sums population,
            ' tmp5 sums morale × men, and tmp6 sums men.
            tmp1 = 0
            tmp2 = 0
            tmp3 = 0
            tmp4 = 0
            tmp5 = 0
            tmp6 = 0
            ' Only zone rows whose column 8 holds this regime's id are counted. Column 0 of the
            ' row gives the zone id used to look up the zone's growth, population and workers.
            For nr = 0 To game.Data.StringListObj(zoneList).Length
                If CInt(Val(game.Data.StringListObj(zoneList).Data(nr, 8))) = regimeId Then
                    zoneId = CInt(Val(game.Data.StringListObj(zoneList).Data(nr, 0)))
                    growth = CInt(Val(game.Data.StringListObj(zoneVarList).GetData2(0, zoneId, 1, "privateCreditsGrowth", 2)))
                    zonePop = CInt(Val(game.Data.StringListObj(zoneVarList).GetData2(0, zoneId, 1, "pop", 2)))
                    workers = CInt(Val(game.Data.StringListObj(zoneVarList).GetData2(0, zoneId, 1, "worker", 2)))
                    workerHappiness = CInt(Val(game.Data.StringListObj(zoneVarList).GetData2(0, zoneId, 1, "workerHapiness", 2)))
                    tmp1 += CInt(Val(game.Data.StringListObj(zoneDataList).GetData(0, zoneId, 2))) * workers
                    tmp2 += growth * 10
                    tmp3 += workers
                    tmp4 += zonePop
                    popTotal += zonePop
                    workerTotal += workers
                End If
            Next
            ' Units count toward avgMor when their regime's id matches, they are not predefined
            ' and they have a historical record. Units whose his var 11 is 1 or more are skipped,
            ' so the average covers non-governor units only.
            For nr = 0 To game.Data.UnitCounter
                If game.Data.RegimeObj(game.Data.UnitObj(nr).Regime).id = regimeId And game.Data.UnitObj(nr).PreDef = -1 And game.Data.UnitObj(nr).Historical > -1 Then
                    If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).GiveHisVarValue(11) < 1 Then
                        For nr2 = 0 To game.Data.UnitObj(nr).SFCount
                            ' Morale is weighted by men: 20 men at 60 and 10 men at 30 give (1200
                            ' + 300) / 30 = 50.
                            tmp5 += game.Data.SFObj(game.Data.UnitObj(nr).SFList(nr2)).Mor * game.Data.SFObj(game.Data.UnitObj(nr).SFList(nr2)).Qty
                            tmp6 += game.Data.SFObj(game.Data.UnitObj(nr).SFList(nr2)).Qty
                        Next
                    End If
                End If
            Next
            If tmp3 > 0 Then
                avgZoneValue = CInt(tmp1 / tmp3)
            End If
            If tmp4 > 0 Then
                avgGrowth = CInt(tmp2 / tmp4)
            End If
            If tmp6 > 0 Then
                avgMor = CInt(tmp5 / tmp6)
            End If
            ' soldierPay is this regime's row 101 in list 364. It is read only here, so in any
            ' other upkeep mode it keeps its initial 0, and the pay step below owes every unit 0
            ' credits.
            soldierPay = CInt(Val(game.Data.StringListObj(regimeStatList).GetData2(0, regimeId, 1, 101, 2)))
        End If

        ' Everything from here through the entrenchment pass is skipped in upkeep modes 3 and 4,
        ' which use the simple branch further down instead.
        If Not simpleUpkeep Then
            ' Full upkeep covers non-predefined units of the regime whose turn it is that have
            ' a historical record.
            For unitNr = game.Data.UnitCounter To 0 Step -1
                casualties = 0
                If game.Data.UnitObj(unitNr).PreDef = -1 And game.Data.UnitObj(unitNr).Regime = game.Data.Turn And game.Data.UnitObj(unitNr).Historical > -1 Then
                    If game.Data.HistoricalUnitObj(game.Data.UnitObj(unitNr).Historical).ID = 57 Then
                        nr = nr
                    End If
                    ' The texts and HQ fields are reset for each unit because the variables are
                    ' shared across iterations. Without this, a unit with no operational HQ would
                    ' inherit the previous unit's ohqHis and, with it, all of that HQ's percentage
                    ' modifiers.
                    logText = ""
                    upkeepText = ""
                    ammoText = ""
                    fuelText = ""
                    shqHisId = -1
                    ohqUnit = -1
                    ohqHis = -1
                    raiderHis = -1
                    ' hqPower acts as the percent roll every commander skill bonus for this
                    ' unit must pass. HQ units count as 100.
                    hqPower = game.HandyFunctionsObj.Gethqpow(unitNr, False)
                    If game.Data.UnitObj(unitNr).IsHQ Then
                        hqPower = 100
                    End If
                    tmp1 = game.Data.UnitObj(unitNr).Historical
                    ' Pay counters 82 and 83 start again from 0 every turn.
                    game.Data.HistoricalUnitObj(tmp1).SetHisVarValue(82, 0)
                    game.Data.HistoricalUnitObj(tmp1).SetHisVarValue(83, 0)
                    ' Only two levels up are checked: the unit itself if it is type 8, else
                    ' its direct HQ, else that HQ's own HQ. When the direct HQ is not type 8,
                    ' ohqHis is its historical record. Its his vars 28–41 then modify this
                    ' unit's needs, morale, readiness, XP, AP and entrenchment.
                    If game.Data.HistoricalUnitObj(tmp1).Type = tHistUnitType.SHQ Then
                        shqHisId = game.Data.HistoricalUnitObj(tmp1).ID
                    Else
                        tmp2 = game.Data.UnitObj(unitNr).HQ
                        If tmp2 > -1 Then
                            tmp1 = game.Data.UnitObj(tmp2).Historical
                            If tmp1 > -1 Then
                                If game.Data.HistoricalUnitObj(tmp1).Type = tHistUnitType.SHQ Then
                                    shqHisId = game.Data.HistoricalUnitObj(tmp1).ID
                                Else
                                    tmp2 = game.Data.UnitObj(tmp2).HQ
                                    ohqUnit = tmp2
                                    ' ohqHis is taken from the direct HQ before that HQ's own HQ
                                    ' is looked at, so it stays valid even when the chain ends
                                    ' there.
                                    ohqHis = tmp1
                                    If tmp2 > -1 Then
                                        ohqUnit = tmp2
                                        tmp1 = game.Data.UnitObj(tmp2).Historical
                                        If tmp1 > -1 AndAlso game.Data.HistoricalUnitObj(tmp1).Type = tHistUnitType.SHQ Then
                                            shqHisId = game.Data.HistoricalUnitObj(tmp1).ID
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If

                    ' His var 21 holds a taskforce id. REGIMEID and ROUND are put into
                    ' tfVarList so the check on the taskforce's column-6 logic string can
                    ' refer to them. An empty logic string counts as passing.
                    tmp1 = game.Data.UnitObj(unitNr).Historical
                    If tmp1 > -1 Then
                        ' A taskforce id of 0 or below means the unit has no taskforce, and the
                        ' check is skipped.
                        tmp2 = game.Data.HistoricalUnitObj(tmp1).GiveHisVarValue(21)
                        If tmp2 > 0 Then
                            game.Data.StringListObj(tfVarList).SetData(0, "REGIMEID", 1, regimeId, True)
                            game.Data.StringListObj(tfVarList).SetData(0, "ROUND", 1, game.Data.Round, True)
                            tmp3 = 0
                            ' logText is borrowed here to hold the taskforce's logic string from
                            ' column 6. Consumption lines keep being appended to it afterwards,
                            ' and it is only cleared before the expected-morale log rows, so none
                            ' of this text reaches log row 1.
                            logText = game.Data.StringListObj(taskforceList).GetData(0, tmp2, 6)
                            If logText.Length > 0 Then
                                ' CheckLogicStringStart evaluates the string against the taskforce
                                ' name list and the variable list just filled. A result of 1 or
                                ' more passes.
                                tmp3 = CheckLogicStringStart(game.Data.StringListObj(tfNameList).ID, game.Data.StringListObj(tfVarList).ID, logText, 0, Nothing)
                            Else
                                tmp3 = 1
                            End If
                            ' A failing check clears the taskforce (var 21 set to 0, then
                            ' hardcoded set 46), except in debug mode.
                            If tmp3 < 1 And Not game.EventRelatedObj.Helper_IsDebug() Then
                                game.Data.HistoricalUnitObj(tmp1).SetHisVarValue(21, 0)
                                game.EventRelatedObj.ExecHardcodedSet(46, game.Data.HistoricalUnitObj(tmp1).ID, 0, 0, "", -1)
                            End If
                        End If
                    End If

                    statList = New SimpleList
                    ' characterId comes from the list-196 row whose column 5 is this regime and
                    ' whose column 7 equals raiderHis, which is −1 for every unit at this point;
                    ' the id is read from column 0. The same characterId drives both the
                    ' corruption step and the faction morale bonus in the SF pass.
                    characterId = CInt(Val(game.Data.StringListObj(characterList).GetData2(5, regimeId, 7, raiderHis, 0)))
                    If characterId > 0 Then
                        ' nr2 is the character's row in list 196. Wealth in column 28 is written
                        ' back into that row after each theft.
                        nr2 = game.Data.StringListObj(characterList).FindRow(0, characterId)
                        charData5 = CInt(Val(game.Data.StringListObj(characterList).Data(nr2, 5)))
                        charData6 = CInt(Val(game.Data.StringListObj(characterList).Data(nr2, 6)))
                        charData7 = CInt(Val(game.Data.StringListObj(characterList).Data(nr2, 7)))
                        charData49 = CInt(Val(game.Data.StringListObj(characterList).Data(nr2, 49)))
                        charData29 = CInt(Val(game.Data.StringListObj(characterList).Data(nr2, 29)))
                        charWealth = CInt(Val(game.Data.StringListObj(characterList).Data(nr2, 28)))
                        corruptionScore = 0
                        ' The corruption score is a fifth of the average of items 10 and 1,
                        ' rounded up: 40 and 60 give 50, so 10.
                        amount = CInt(Math.Ceiling((game.Data.UnitObj(unitNr).items.list.FindWeight(10, -1, -1, -1, -1, -1) + game.Data.UnitObj(unitNr).items.list.FindWeight(1, -1, -1, -1, -1, -1)) / 2))
                        stolen = CInt(amount / 5)
                        corruptionScore += stolen
                        ' The corruption test receives the score just built. All of the theft
                        ' below happens only when it returns True.
                        If Helper_CharCorruptionTest(characterId, corruptionScore, 0) Then
                            ' When the corruption test returns True, the character takes a
                            ' fifth of item 10 or of item 1. If neither applies, every SF
                            ' loses a fifth of its XP plus 1, never below 0, and the
                            ' character's wealth grows by half of each SF's quantity. Example:
                            ' XP 12 loses CInt(2.4) + 1 = 3. A branch whose item is absent
                            ' falls through to the next one.
                            roll = DrawMod.RandyNumber.Next(1, 100)
                            If roll <= 33 And game.Data.UnitObj(unitNr).items.list.FindWeight(10, -1, -1, -1, -1, -1) > 0 Then
                                amount = game.Data.UnitObj(unitNr).items.list.FindWeight(10, -1, -1, -1, -1, -1)
                                stolen = CInt(amount / 5)
                                charWealth += stolen * 1
                                ' stolen is a fifth of the holding, so a holding of 1 or 2 rounds
                                ' to 0. In that case nothing is taken, but the wealth column is
                                ' still rewritten.
                                game.Data.UnitObj(unitNr).items.list.RemoveWeight(10, stolen, 0, 0, 0, 0, 0, True, False, True)
                                game.Data.StringListObj(characterList).Data(nr2, 28) = charWealth.ToString()
                            ElseIf roll <= 66 And game.Data.UnitObj(unitNr).items.list.FindWeight(1, -1, -1, -1, -1, -1) > 0 Then
                                amount = game.Data.UnitObj(unitNr).items.list.FindWeight(1, -1, -1, -1, -1, -1)
                                stolen = CInt(amount / 5)
                                charWealth += stolen * 1
                                game.Data.UnitObj(unitNr).items.list.RemoveWeight(1, stolen, 0, 0, 0, 0, 0, True, False, True)
                                game.Data.StringListObj(characterList).Data(nr2, 28) = charWealth.ToString()
                            Else
                                ' Each SF loses XP. Its quantity only feeds the character's wealth
                                ' and is not reduced. Example: an SF of 9 men with XP 12 drops to
                                ' XP 9 and adds CInt(4.5) = 4 to wealth.
                                For nr = 0 To game.Data.UnitObj(unitNr).SFCount
                                    sfNr = game.Data.UnitObj(unitNr).SFList(nr)
                                    amount = game.Data.SFObj(sfNr).Xp
                                    stolen = game.Data.SFObj(sfNr).Qty
                                    xpLoss = CInt(amount / 5) + 1
                                    If xpLoss > amount Then
                                        xpLoss = amount
                                    End If
                                    amount -= xpLoss
                                    halfQty = CInt(stolen / 2)
                                    charWealth += halfQty
                                    game.Data.SFObj(sfNr).Xp = amount
                                    game.Data.StringListObj(characterList).Data(nr2, 28) = charWealth.ToString()
                                Next
                            End If
                        End If
                    End If

                    ' zoneId is the zone id stored on the unit's hex. The radiation treatment
                    ' points in the SF pass are drawn from this zone, and paid credits are later
                    ' booked to the zone row found from the same matrix.
                    zoneId = zoneMatrix.Value(game.Data.UnitObj(unitNr).X, game.Data.UnitObj(unitNr).Y)
                    zoneVal = CInt(Val(game.Data.StringListObj(zoneList).GetData(0, zoneId, 12)))
                    hisNr = game.Data.UnitObj(unitNr).Historical
                    unitId = game.Data.HistoricalUnitObj(hisNr).ID
                    ' hunger is the unit's carried hunger from his var 81, which the previous
                    ' upkeep left within 0 to 300. The new value goes back into the same var after
                    ' the SF pass.
                    hunger = game.Data.HistoricalUnitObj(hisNr).GiveHisVarValue(81)
                    governorLed = False
                    governorId = -1
                    dynastyAsset = False
                    ' Governor-led units (his var 11 above 0) use var 11 as their zone id.
                    ' governorId is set only when var 13 matches that zone's dynasty and the
                    ' dynasty's column 6 is positive. Dynasty asset 100932 then adds 1 XP
                    ' whenever XP is gained.
                    If game.Data.HistoricalUnitObj(hisNr).GiveHisVarValue(11) > 0 Then
                        governorLed = True
                        tmp2 = game.Data.HistoricalUnitObj(hisNr).GiveHisVarValue(11)
                        tmp1 = CInt(Val(game.Data.StringListObj(zoneVarList).GetData2(0, tmp2, 1, "dynasty", 2)))
                        If tmp1 > 0 AndAlso game.Data.HistoricalUnitObj(hisNr).GiveHisVarValue(13) = tmp1 Then
                            tmp3 = CInt(Val(game.Data.StringListObj(dynastyList).GetData(16, tmp1, 6)))
                            If tmp3 > 0 Then
                                governorId = tmp2
                                If Helper_HasDynastySSFasset(tmp3, 100932, -1) > 0 Then
                                    dynastyAsset = True
                                End If
                            End If
                        End If
                    End If
                    ' oldHunger keeps the start value so the change can be logged once the unit's
                    ' upkeep is done.
                    oldHunger = hunger
                    stockList = New ItemList
                    ' RuleVar(407) is the base index of nine SFTypeVar slots at fixed offsets:
                    ' +0 fuel item, +1 fuel amount, +2 ammo item, +3 ammo amount, +5 upkeep
                    ' item, +6 upkeep amount, +7 fuel stock, +8 ammo stock, +9 upkeep stock.
                    ' Each item slot must stay paired with its amount and stock slots.
                    upkeepItemVar = CInt(game.Data.RuleVar(eRuleVar.itemClassSetup)) + 5
                    upkeepStockVar = CInt(game.Data.RuleVar(eRuleVar.itemClassSetup)) + 9
                    fuelItemVar = CInt(game.Data.RuleVar(eRuleVar.itemClassSetup)) + 0
                    fuelStockVar = CInt(game.Data.RuleVar(eRuleVar.itemClassSetup)) + 7
                    ammoItemVar = CInt(game.Data.RuleVar(eRuleVar.itemClassSetup)) + 2
                    ammoStockVar = CInt(game.Data.RuleVar(eRuleVar.itemClassSetup)) + 8
                    upkeepAmountVar = CInt(game.Data.RuleVar(eRuleVar.itemClassSetup)) + 6
                    fuelAmountVar = CInt(game.Data.RuleVar(eRuleVar.itemClassSetup)) + 1
                    ammoAmountVar = CInt(game.Data.RuleVar(eRuleVar.itemClassSetup)) + 3
                    upkeepCategory = 7
                    fuelCategory = 1
                    fuelWeighted = 0
                    fuelTotal = 0
                    fuelShort = 0
                    upkeepWeighted = 0
                    upkeepTotal = 0
                    upkeepWeighted = 0
                    upkeepTotal = 0
                    upkeepShort = 0
                    upkeepPercent = 100
                    fuelPercent = 100
                    If game.Data.Turn = 2 Then
                        nr = nr
                    End If

                    ' needList holds what is consumed this turn; stockList holds what each SF
                    ' should keep on hand. Data5 tags the category: 1 upkeep, 2 fuel, 3 ammo.
                    ' The percentages below are split by these tags, so the tags and the
                    ' categories tested later must match.
                    needList = New ItemList
                    ' totalQty counts men before promotions, hazards and starvation. It is used
                    ' only to scale the survival skill's hunger reduction.
                    totalQty = 0
                    For nr = 0 To game.Data.UnitObj(unitNr).SFCount
                        sfNr = game.Data.UnitObj(unitNr).SFList(nr)
                        sfType = game.Data.SFObj(sfNr).Type
                        qty = game.Data.SFObj(sfNr).Qty
                        totalQty += qty
                        tmp1 = game.Data.SFTypeObj(sfType).SFTypeVar(upkeepItemVar)
                        ' The need is the per-man amount in SFTypeVar upkeepAmountVar times the
                        ' men in the SF.
                        tmp2 = game.Data.SFTypeObj(sfType).SFTypeVar(upkeepAmountVar) * qty
                        ' For item 7, an SF type with var 68 above 1 needs one item per var-68
                        ' men, rounded up and at least 1. Example: 1 per man for 25 men with
                        ' var 68 = 10 gives ceil(2.5) = 3.
                        If tmp1 = 7 And game.Data.SFTypeObj(sfType).SFTypeVar(68) > 1 Then
                            perUnit = CInt(Math.Ceiling(tmp2 / game.Data.SFTypeObj(sfType).SFTypeVar(68)))
                            If perUnit < 1 And tmp2 > 0 Then
                                perUnit = 1
                            End If
                            tmp2 = perUnit
                        End If
                        ' Only SFs with both an item and a positive need add to needList. The OHQ
                        ' var 37 change applies to the need only, never to the stock target.
                        If tmp1 > 0 And tmp2 > 0 Then
                            ' OHQ var 37 changes the upkeep need by that percent: −20 turns a
                            ' need of 80 into 64.
                            If ohqHis > -1 Then
                                tmp3 = game.Data.HistoricalUnitObj(ohqHis).GiveHisVarValue(37)
                                If tmp3 <> 0 Then
                                    tmp2 = CInt(tmp2 * (100 + tmp3) / 100)
                                End If
                            End If
                            needList.list.AddWeight(tmp1, tmp2, 0, 0, 0, 0, 1, True, False, False)
                        End If
                        ' A stock target is recorded for every SF with an upkeep item, even when
                        ' its need came out as 0, so such SFs still count toward upkeepPercent.
                        If tmp1 > 0 Then
                            tmp1 = game.Data.SFTypeObj(sfType).SFTypeVar(upkeepItemVar)
                            tmp2 = game.Data.SFTypeObj(sfType).SFTypeVar(upkeepStockVar) * qty
                            stockList.list.AddWeight(tmp1, tmp2, 0, 0, 0, 0, 1, True, False, False)
                        End If
                    Next

                    For nr = 0 To game.Data.UnitObj(unitNr).SFCount
                        sfNr = game.Data.UnitObj(unitNr).SFList(nr)
                        sfType = game.Data.SFObj(sfNr).Type
                        qty = game.Data.SFObj(sfNr).Qty
                        tmp1 = game.Data.SFTypeObj(sfType).SFTypeVar(fuelItemVar)
                        tmp2 = CInt(Math.Ceiling(game.Data.SFTypeObj(sfType).SFTypeVar(fuelAmountVar) * qty))
                        If tmp1 > 0 And tmp2 > 0 Then
                            If ohqHis > -1 Then
                                ' OHQ var 38 only applies when it is 0 or below, so it can only
                                ' cut fuel use. −25 turns a need of 40 into 30, and −100 removes
                                ' it, after which the positive check skips the entry. Positive
                                ' values are ignored, unlike var 37 for upkeep.
                                tmp3 = game.Data.HistoricalUnitObj(ohqHis).GiveHisVarValue(38)
                                If tmp3 <= 0 Then
                                    tmp2 = CInt(tmp2 * (100 + tmp3) / 100)
                                End If
                            End If
                            If tmp2 > 0 Then
                                needList.list.AddWeight(tmp1, tmp2, 0, 0, 0, 0, 2, True, False, False)
                            End If
                        End If
                        ' A fuel stock target is recorded for every SF that uses a fuel item,
                        ' whether or not any fuel is consumed. This target is what fuelPercent
                        ' is measured against.
                        If tmp1 > 0 Then
                            tmp1 = game.Data.SFTypeObj(sfType).SFTypeVar(fuelItemVar)
                            tmp2 = CInt(Math.Ceiling(game.Data.SFTypeObj(sfType).SFTypeVar(fuelStockVar) * qty))
                            stockList.list.AddWeight(tmp1, tmp2, 0, 0, 0, 0, 2, True, False, False)
                        End If
                    Next

                    ' Ammo has a need but no stock target. It is consumed and logged, but it never
                    ' enters upkeepPercent or fuelPercent.
                    For nr = 0 To game.Data.UnitObj(unitNr).SFCount
                        sfNr = game.Data.UnitObj(unitNr).SFList(nr)
                        sfType = game.Data.SFObj(sfNr).Type
                        qty = game.Data.SFObj(sfNr).Qty
                        tmp1 = game.Data.SFTypeObj(sfType).SFTypeVar(ammoItemVar)
                        tmp2 = CInt(Math.Ceiling(game.Data.SFTypeObj(sfType).SFTypeVar(ammoAmountVar) * qty))
                        If tmp1 > 0 And tmp2 > 0 Then
                            If ohqHis > -1 Then
                                ' OHQ var 41 works like var 38: only values of 0 or below change
                                ' the ammo need.
                                tmp3 = game.Data.HistoricalUnitObj(ohqHis).GiveHisVarValue(41)
                                If tmp3 <= 0 Then
                                    tmp2 = CInt(tmp2 * (100 + tmp3) / 100)
                                End If
                            End If
                            If tmp2 > 0 Then
                                needList.list.AddWeight(tmp1, tmp2, 0, 0, 0, 0, 3, True, False, False)
                            End If
                        End If
                    Next

                    ' stockCopy keeps the full targets, because stockList is cut down below to
                    ' the shortfall only.
                    stockCopy = stockList.Clone()
                    ' With no stock target at all, nothing is consumed, not even ammo.
                    ' upkeepPercent and fuelPercent then stay at their preset 100.
                    If stockList.list.Counter > -1 Then
                        ' A unit with no item list gets an empty one first, because the clone, the
                        ' lookups and the consumption below all read through it.
                        If IsNothing(game.Data.UnitObj(unitNr).items) Then
                            game.Data.UnitObj(unitNr).items = New ItemList
                        End If
                        ' itemsCopy is a clone with only positive holdings, used to net holdings
                        ' against targets. The unit's own list is not changed until consumption.
                        itemsCopy = game.Data.UnitObj(unitNr).items.Clone()
                        ' Only positive holdings are subtracted from the targets.
                        itemsCopy.list.removeWeight0orLower()
                        For nr = 0 To stockList.list.Counter
                            ' tmp1 is the position of the held item in the positive-only copy, or
                            ' −1 when the unit holds none of it.
                            tmp1 = itemsCopy.list.FindNr(stockList.list.Id(nr), -1, -1, -1, -1, -1)
                            If tmp1 > -1 Then
                                ' The held amount is taken off the target for the same item and
                                ' category tag, leaving only what is missing. A holding at or
                                ' above the target drives the entry to 0 or below.
                                stockList.list.RemoveWeight(stockList.list.Id(nr), itemsCopy.list.Weight(tmp1), 0, 0, 0, 0, stockList.list.Data5(nr), True, False, True)
                            End If
                        Next
                        ' After this, stockList holds only the shortfall per item. Data1
                        ' becomes the supplied share: a target of 200 with a shortfall of 50
                        ' gives 75.
                        stockList.list.removeWeight0orLower()
                        For nr = 0 To stockList.list.Counter
                            If stockList.list.Weight(nr) > 0 Then
                                stockList.list.Data1(nr) = 100 - CInt(Math.Max(0, stockList.list.Weight(nr)) * 100 / stockCopy.list.FindWeight(stockList.list.Id(nr), -1, -1, -1, -1, -1))
                                ' Items whose target was fully held were dropped just above, so
                                ' the weighted averages cover short items only. For example, 75
                                ' percent of a target of 200 and 25 percent of a target of 100
                                ' give (15000 + 2500) / 300 = 58.
                                If stockList.list.Data5(nr) = 1 Then
                                    upkeepWeighted += stockList.list.Data1(nr) * stockCopy.list.FindWeight(stockList.list.Id(nr), -1, -1, -1, -1, -1)
                                    upkeepTotal += stockCopy.list.FindWeight(stockList.list.Id(nr), -1, -1, -1, -1, -1)
                                    upkeepShort += 1
                                End If
                                If stockList.list.Data5(nr) = 2 Then
                                    fuelWeighted += stockList.list.Data1(nr) * stockCopy.list.FindWeight(stockList.list.Id(nr), -1, -1, -1, -1, -1)
                                    fuelTotal += stockCopy.list.FindWeight(stockList.list.Id(nr), -1, -1, -1, -1, -1)
                                    fuelShort += 1
                                End If
                            Else
                                stockList.list.Data1(nr) = 0
                                If stockList.list.Data5(nr) = 1 Then
                                    upkeepWeighted += stockList.list.Data1(nr) * stockCopy.list.FindWeight(stockList.list.Id(nr), -1, -1, -1, -1, -1)
                                    upkeepTotal += stockCopy.list.FindWeight(stockList.list.Id(nr), -1, -1, -1, -1, -1)
                                End If
                                If stockList.list.Data5(nr) = 2 Then
                                    fuelWeighted += stockList.list.Data1(nr) * stockCopy.list.FindWeight(stockList.list.Id(nr), -1, -1, -1, -1, -1)
                                    fuelTotal += stockCopy.list.FindWeight(stockList.list.Id(nr), -1, -1, -1, -1, -1)
                                End If
                            End If
                        Next
                        ' Each category-1 need entry sets itemSupplyPercent to its available
                        ' share (30 held of 40 needed gives 75). The last such entry wins, and
                        ' it replaces the stock-based percentage when it is higher.
                        itemSupplyPercent = 0
                        For nr = 0 To needList.list.Counter
                            tmp1 = needList.list.Id(nr)
                            tmp2 = needList.list.Weight(nr)
                            ' tmp3 is the unit's holding of the needed item before anything is
                            ' consumed. The logged consumption is the smaller of need and holding.
                            tmp3 = game.Data.UnitObj(unitNr).items.list.FindWeight(tmp1, -1, -1, -1, -1, -1)
                            itemName = game.Data.StringListObj(itemTypeList).GetData(0, tmp1, 1)
                            If needList.list.Data5(nr) = 1 Then
                                tmp4 = Math.Min(tmp2, tmp3)
                                logText = logText & "Consumed " & tmp4.ToString() & " " & itemName & " of " & tmp2.ToString() & " needed. (had available: " & tmp3.ToString() & ")" & vbCrLf
                                upkeepText = upkeepText & "Consumed " & tmp4.ToString() & " " & itemName & " of " & tmp2.ToString() & " needed. (had available: " & tmp3.ToString() & ")" & vbCrLf
                                ' Unit log type 104 records the amount actually consumed and type
                                ' 106 the amount needed, each keyed by item id. Fuel and ammo
                                ' entries write the same pair.
                                game.Data.UnitObj(unitNr).AddLog(104, tmp1, 0, tmp4)
                                game.Data.UnitObj(unitNr).AddLog(106, tmp1, 0, tmp2)
                                If tmp2 > 0 Then
                                    itemSupplyPercent = CInt(100 * (tmp4 / tmp2))
                                End If
                            End If
                            If needList.list.Data5(nr) = 2 Then
                                tmp4 = Math.Min(tmp2, tmp3)
                                logText = logText & "Consumed " & tmp4.ToString() & " " & itemName & " of " & tmp2.ToString() & " needed. (had available: " & tmp3.ToString() & ")" & vbCrLf
                                fuelText = fuelText & "Consumed " & tmp4.ToString() & " " & itemName & " of " & tmp2.ToString() & " needed. (had available: " & tmp3.ToString() & ")" & vbCrLf
                                game.Data.UnitObj(unitNr).AddLog(104, tmp1, 0, tmp4)
                                game.Data.UnitObj(unitNr).AddLog(106, tmp1, 0, tmp2)
                            End If
                            If needList.list.Data5(nr) = 3 Then
                                tmp4 = Math.Min(tmp2, tmp3)
                                logText = logText & "Consumed " & tmp4.ToString() & " " & itemName & " of " & tmp2.ToString() & " needed. (had available: " & tmp3.ToString() & ")" & vbCrLf
                                ammoText = ammoText & "Consumed " & tmp4.ToString() & " " & itemName & " of " & tmp2.ToString() & " needed. (had available: " & tmp3.ToString() & ")" & vbCrLf
                                game.Data.UnitObj(unitNr).AddLog(104, tmp1, 0, tmp4)
                                game.Data.UnitObj(unitNr).AddLog(106, tmp1, 0, tmp2)
                            End If
                        Next
                        ' Consumption happens once, after every need entry has been logged
                        ' with its pre-consumption amount. Zero or negative leftovers are then
                        ' dropped from the unit's items.
                        game.Data.UnitObj(unitNr).items.list.RemoveWeight(needList.list)
                        game.Data.UnitObj(unitNr).items.list.removeWeight0orLower()
                        ' With no shortfall entry, upkeepTotal and upkeepShort both stay 0,
                        ' which gives 100 percent.
                        If upkeepTotal > 0 Then
                            ' upkeepWeighted / upkeepTotal is the target-weighted average of the
                            ' supplied shares of the short items.
                            upkeepPercent = CInt(upkeepWeighted / upkeepTotal)
                        ElseIf upkeepShort > 0 Then
                            upkeepPercent = 0
                        Else
                            upkeepPercent = 100
                        End If
                        ' Example: a stock average of 40 with the last upkeep need fully covered
                        ' gives 100, because the higher of the two wins.
                        If itemSupplyPercent > upkeepPercent Then
                            upkeepPercent = itemSupplyPercent
                        End If
                        If upkeepPercent < 0 Then
                            upkeepPercent = 0
                        End If
                        fuelPercent = 100
                        ' fuelPercent has no consumption-based override. It is purely the weighted
                        ' stock share of short fuel items, and later scales every SF's AP.
                        If fuelTotal > 0 Then
                            fuelPercent = CInt(fuelWeighted / fuelTotal)
                        ElseIf fuelShort > 0 Then
                            fuelPercent = 0
                        End If
                        If fuelPercent < 0 Then
                            fuelPercent = 0
                        End If
                        If InStr(game.Data.UnitObj(unitNr).Name.ToLower(), "9th mechanized light") > 0 Then
                            tmp1 = tmp1
                        End If
                    End If

                    logText = logText & "Upkeep percentage: " & upkeepPercent.ToString() & vbCrLf
                    upkeepText = upkeepText & "Upkeep percentage: " & upkeepPercent.ToString() & vbCrLf
                    ' The fuel percentage line only appears when the stock targets include
                    ' item 1.
                    If stockCopy.list.FindWeight(1, -1, -1, -1, -1, -1) > 0 Then
                        logText = logText & "Fuel percentage: " & fuelPercent.ToString() & vbCrLf
                    End If
                    If stockCopy.list.FindWeight(1, -1, -1, -1, -1, -1) > 0 Then
                        fuelText = fuelText & "Fuel percentage: " & fuelPercent.ToString() & vbCrLf
                    End If
                    ' Full supply cuts hunger by half, but by at least 50 and never below 0:
                    ' 180 becomes 90 and 30 becomes 0. Short supply adds 100 − upkeepPercent.
                    ' It may only rise above its current value up to 300 × the shortfall
                    ' share. Example: at 60 percent supply and hunger 100 the cap is max(100,
                    ' 120), so 140 is cut back to 120.
                    If upkeepPercent >= 100 Then
                        tmp1 = Math.Min(hunger, Math.Max(50, CInt(hunger * 0.5)))
                        hunger -= tmp1
                    ElseIf upkeepPercent < 100 Then
                        maxHunger = Math.Max(hunger, CInt(300 * (100 - upkeepPercent) / 100))
                        ' Example: hunger 250 at 0 percent supply gives a cap of max(250, 300) =
                        ' 300, so 250 + 100 = 350 is cut to 300.
                        hunger += 100 - upkeepPercent
                        If hunger > maxHunger Then
                            hunger = maxHunger
                        End If
                    End If
                    If hunger < 0 Then
                        hunger = 0
                    End If
                    ' Hunger is kept within 0..300; 300 is also the scale shown in the upkeep
                    ' log.
                    hunger = Math.Min(300, hunger)

                    ' This walks the whole HQ chain, and each match overwrites the last.
                    ' regimentId and shqId therefore end up as the topmost type-5 and type-8
                    ' HQs. The walk stops only when HQ is −1.
                    spare = 0
                    walkUnit = unitNr
                    regimentId = -1
                    shqId = -1
                    While walkUnit > -1
                        walkHis = game.Data.UnitObj(walkUnit).Historical
                        If game.Data.UnitObj(walkUnit).IsHQ Then
                            If game.Data.HistoricalUnitObj(walkHis).Type = tHistUnitType.SHQ Then
                                shqId = game.Data.HistoricalUnitObj(walkHis).ID
                            ElseIf game.Data.HistoricalUnitObj(walkHis).Type = tHistUnitType.OHQ Then
                                regimentId = game.Data.HistoricalUnitObj(walkHis).ID
                            End If
                        End If
                        walkUnit = game.Data.UnitObj(walkUnit).HQ
                    End While
                    ' ohqChar, the kind-3 character of regimentId, drives the survival skill
                    ' roll here. The walk is repeated before the AP step, and the ohqChar
                    ' found there drives the AP, XP, readiness and morale skill rolls.
                    ohqChar = game.EventRelatedObj.Helper_GetCharacterId(regimeId, 3, regimentId, -1, -1)
                    ' survivalRule is settings row 44. At 0 or below the survival step is skipped
                    ' entirely, and no skill log is written.
                    survivalRule = CInt(Val(game.Data.StringListObj(settingsList).GetData(0, 44, 2)))
                    If survivalRule > 0 And hunger > 0 Then
                        ' The skill-7 roll is treated as neutral at 100; only the part above 100
                        ' turns into hunger reduction.
                        tmp1 = Helper_Cache_CheckHardcoded_SkillRoll(ohqChar, 7, True, 100, False)
                        rollValue = tmp1
                        skillBonus = 0
                        ' Next(0, 100) returns 0 to 99, so this test passes hqPower + 1 times in
                        ' 100, and always at 99 or more; HQ units, set to 100 above, always pass.
                        ' The same power gate guards every commander skill bonus in this unit's
                        ' upkeep.
                        If DrawMod.RandyNumber.Next(0, 100) <= hqPower AndAlso tmp1 > 100 Then
                            tmp1 -= 100
                            If tmp1 > 0 Then
                                ' The skill roll's excess over 100 is scaled by min(10, 10 /
                                ' totalQty) percent. When 10 / totalQty rounds to 0, no hunger
                                ' is removed even on a good roll.
                                tmp2 = Math.Min(10, CInt(10 / Math.Max(1, totalQty)))
                                ' Example: a roll of 180 for a unit of 4 men gives tmp2 =
                                ' CInt(2.5) = 2, so 80 × 2 / 100 rounds to 2 hunger removed.
                                tmp1 = CInt(tmp1 * tmp2 / 100)
                                skillBonus = tmp1
                                hunger -= tmp1
                                If tmp1 > 0 Then
                                    logText = logText & "OHQ Commander reduced Hunger with -" & tmp1.ToString() & " with Survival Skill." & vbCrLf
                                End If
                                If hunger < 0 Then
                                    hunger = 0
                                End If
                            End If
                        End If
                        ' SkillLog is written whenever the survival step runs, with a bonus of 0
                        ' when the power gate or the roll fails.
                        SkillLog(ohqChar, 7, rollValue, "Hunger reduction", skillBonus, 1, unitId, 0, "")
                    End If
                    ' SupplyConsume falls by 1 for every 3 hunger: hunger 0 gives 100, 150
                    ' gives 50, 300 gives 0.
                    game.Data.UnitObj(unitNr).SupplyConsume = 100 - CInt(hunger / 3)

                    ' The four militia laws are read once per unit. Each law held adds 10 expected
                    ' morale per militia-type man in the loop below.
                    law401 = False
                    law402 = False
                    law403 = False
                    law404 = False
                    If game.EventRelatedObj.Helper_HasLaw(401, regimeId) Then
                        law401 = True
                    End If
                    If game.EventRelatedObj.Helper_HasLaw(402, regimeId) Then
                        law402 = True
                    End If
                    If game.EventRelatedObj.Helper_HasLaw(403, regimeId) Then
                        law403 = True
                    End If
                    If game.EventRelatedObj.Helper_HasLaw(404, regimeId) Then
                        law404 = True
                    End If
                    ' Expected morale, morale gain, XP limit and XP gain are averaged per man
                    ' over trainQty. Regular and MilitiaSeasoned add 10/1/10/5, Seasoned and
                    ' MilitiaVeteran add 20/2/20/10, and Veteran adds 40/4/30/15. Each of laws
                    ' 401–404 adds 10 morale for Militia, MilitiaSeasoned and MilitiaVeteran.
                    ' Other types add men only, which pulls the averages down. Example: 10
                    ' Regular and 10 Veteran give expMor (100 + 400) / 20 = 25 and expMorGain
                    ' CInt(2.5) = 2.
                    expXpLimit = 0
                    expXpGain = 0
                    expMor = 0
                    expMorGain = 0
                    trainQty = 0
                    For nr = 0 To game.Data.UnitObj(unitNr).SFCount
                        sfNr = game.Data.UnitObj(unitNr).SFList(nr)
                        qty = game.Data.SFObj(sfNr).Qty
                        peopleNr = game.Data.SFObj(sfNr).People
                        peopleClass = game.Data.PeopleObj(peopleNr).tv0
                        troopType = game.Data.PeopleObj(peopleNr).tv1
                        If troopType = PeopleType.Regular Or troopType = PeopleType.MilitiaSeasoned Then
                            trainQty += qty
                            expXpLimit += qty * 10
                            expXpGain += qty * 5
                            expMor += qty * 10
                            expMorGain += qty * 1
                            If troopType = PeopleType.MilitiaSeasoned Then
                                If law401 Then
                                    expMor += qty * 10
                                End If
                                If law402 Then
                                    expMor += qty * 10
                                End If
                                If law403 Then
                                    expMor += qty * 10
                                End If
                                If law404 Then
                                    expMor += qty * 10
                                End If
                            End If
                        ElseIf troopType = PeopleType.Seasoned Or troopType = PeopleType.MilitiaVeteran Then
                            trainQty += qty
                            expXpLimit += qty * 20
                            expXpGain += qty * 10
                            expMor += qty * 20
                            expMorGain += qty * 2
                            If troopType = PeopleType.MilitiaVeteran Then
                                If law401 Then
                                    expMor += qty * 10
                                End If
                                If law402 Then
                                    expMor += qty * 10
                                End If
                                If law403 Then
                                    expMor += qty * 10
                                End If
                                If law404 Then
                                    expMor += qty * 10
                                End If
                            End If
                        ElseIf troopType = PeopleType.Veteran Then
                            trainQty += qty
                            expXpLimit += qty * 30
                            expXpGain += qty * 15
                            expMor += qty * 40
                            expMorGain += qty * 4
                        ElseIf troopType = PeopleType.Militia Then
                            If law401 Then
                                expMor += qty * 10
                            End If
                            If law402 Then
                                expMor += qty * 10
                            End If
                            If law403 Then
                                expMor += qty * 10
                            End If
                            If law404 Then
                                expMor += qty * 10
                            End If
                            trainQty += qty
                        Else
                            trainQty += qty
                        End If
                    Next
                    ' With no men at all, the sums stay 0 and are not divided, so every expected
                    ' value is 0.
                    If trainQty > 0 Then
                        expMor = CInt(expMor / trainQty)
                        expMorGain = CInt(expMorGain / trainQty)
                        expXpLimit = CInt(expXpLimit / trainQty)
                        expXpGain = CInt(expXpGain / trainQty)
                    End If
                    ' logText is cleared here. The consumption lines built above survive only
                    ' in upkeepText, fuelText and ammoText, and log row 1 starts from this
                    ' point.
                    logText = ""
                    ' Log rows 51 to 54 record the expected values, giving the regime, the unit
                    ' id, the row key, the text and the value. Unlike rows 1 and 11–13, they are
                    ' written for AI regimes too.
                    game.Data.StringListObj(unitLogList).AddRowWithDataFast(regimeId.ToString(), unitId.ToString(), (51).ToString(), logText, expMor.ToString())
                    game.Data.StringListObj(unitLogList).AddRowWithDataFast(regimeId.ToString(), unitId.ToString(), (52).ToString(), logText, expMorGain.ToString())
                    game.Data.StringListObj(unitLogList).AddRowWithDataFast(regimeId.ToString(), unitId.ToString(), (53).ToString(), logText, expXpLimit.ToString())
                    game.Data.StringListObj(unitLogList).AddRowWithDataFast(regimeId.ToString(), unitId.ToString(), (54).ToString(), logText, expXpGain.ToString())

                    ' baseMor starts at 50 plus expected morale. The 100 cap applies only
                    ' inside the moraleBonus branch; the feat and law steps after it can still
                    ' move baseMor past 100 or below 0.
                    baseMor = 50 + expMor
                    morGain = expMorGain
                    moraleBonus = CInt(Val(game.Data.StringListObj(regimeVarList).GetData2(0, regimeId, 1, "moraleBonus", 2)))
                    ' moraleBonus adds half its value, and only this branch caps baseMor at 100: a
                    ' bonus of 30 raises 80 to 95.
                    If moraleBonus > 0 Then
                        baseMor += CInt(moraleBonus / 2)
                        If baseMor > 100 Then
                            baseMor = 100
                        End If
                    End If
                    ' Feat 595 adds 20, laws 306 and 310 add 10 each, and laws 114, 115 and 201
                    ' take 10 each. None of these is clamped.
                    If game.EventRelatedObj.CheckHardHasRegimeFeat(regimeId, 595) > 0 Then
                        baseMor += 20
                    End If
                    If game.EventRelatedObj.Helper_HasLaw(114, regimeId) Then
                        baseMor -= 10
                    End If
                    If game.EventRelatedObj.Helper_HasLaw(115, regimeId) Then
                        baseMor -= 10
                    End If
                    If game.EventRelatedObj.Helper_HasLaw(306, regimeId) Then
                        baseMor += 10
                    End If
                    If game.EventRelatedObj.Helper_HasLaw(310, regimeId) Then
                        baseMor += 10
                    End If
                    If game.EventRelatedObj.Helper_HasLaw(201, regimeId) Then
                        baseMor -= 10
                    End If

                    ' Virtus below 700 scales baseMor by ((virtus + 300) / 1000)². lawRow and
                    ' governor leadership each move virtus halfway to 700 first. Example:
                    ' virtus 400 gives 0.49; with lawRow it becomes 550, giving 0.7225.
                    If game.EventRelatedObj.Helper_PolticsEnabled() And virtus < 700 Then
                        virtusFactor = 1.0F
                        virtusValue = virtus
                        If lawRow > -1 Then
                            ' Each halving step rounds down: virtus 401 with lawRow becomes
                            ' Floor(1101 / 2) = 550.
                            virtusValue = CInt(Math.Floor((virtusValue + 700) / 2))
                        End If
                        If governorLed Then
                            virtusValue = CInt(Math.Floor((virtusValue + 700) / 2))
                        End If
                        virtusFactor = (virtusValue + 300) / 1000.0F
                        virtusMod = virtusFactor * virtusFactor
                        ' AI regimes soften the factor by aiLevel. At level 0, 0.49 becomes
                        ' (0.25 + 0.49) / 1.25 = 0.592. Levels other than 0, 10 and 20 take
                        ' the midpoint between the factor and 1.
                        If game.Data.RegimeObj(game.Data.Turn).AI And virtusMod < 1.0F Then
                            If aiLevel = 0 Then
                                virtusMod = (0.25F + virtusMod) / 1.25F
                            ElseIf aiLevel = 10 Then
                                virtusMod = (0.33F + virtusMod) / 1.33F
                            ElseIf aiLevel = 20 Then
                                virtusMod = (0.5F + virtusMod) / 1.5F
                            Else
                                virtusMod = (1.0F + virtusMod) / 2.0F
                            End If
                        End If
                        ' A fist percentage above the factor replaces it with the average of
                        ' the two.
                        If fist / 100 > virtusMod Then
                            virtusMod = CSng((fist / 100 + virtusMod) / 2)
                        End If
                        morDelta = baseMor
                        ' Floor means a factor just below 1 still costs a point: baseMor 61 at
                        ' 0.99 becomes Floor(60.39) = 60. Only a loss is logged, as row 48 with
                        ' the change as its value.
                        baseMor = CInt(Math.Floor(baseMor * virtusMod))
                        morDelta = baseMor - morDelta
                        If morDelta < 0 Then
                            game.Data.StringListObj(unitLogList).AddRowWithDataFast(regimeId.ToString(), unitId.ToString(), (48).ToString(), "Base MOR Virtus Penalty = " & morDelta.ToString(), morDelta.ToString())
                        End If
                    End If

                    ' maxMor sits halfway between baseMor and 100. With politics it is capped
                    ' at max(baseMor + 20, baseMor × 1.5). Example: baseMor 40 gives 70,
                    ' capped to 60.
                    maxMor = CInt((100 + baseMor) / 2)
                    If politicsEnabled AndAlso maxMor > Math.Max(baseMor + 20, CInt(baseMor * 1.5)) Then
                        maxMor = Math.Max(baseMor + 20, CInt(baseMor * 1.5))
                    End If
                    If game.Data.Turn = 2 And Not governorLed Then
                        tmp1 = tmp1
                    End If
                    ' The SHQ commander percentage scales baseMor and maxMor alike.
                    ' Governor-led units and AI regimes never take it below 100.
                    tmp1 = Helper_GetSHQCommanderMoraleModifierPercentage(regimeId, shqHisId)
                    If governorLed And tmp1 < 100 Then
                        tmp1 = 100
                    End If
                    If game.Data.RegimeObj(game.Data.Turn).AI And tmp1 < 100 Then
                        tmp1 = 100
                    End If
                    ' Example: a commander percentage of 90 turns baseMor 60 into 54 and maxMor 80
                    ' into 72. Above 100 it raises both.
                    baseMor = CInt(baseMor * tmp1 / 100)
                    maxMor = CInt(maxMor * tmp1 / 100)
                    ' OHQ var 35 moves both values that percent of the way toward 100: baseMor
                    ' 60 with 25 gains 10 and becomes 70. Negative values move them away from
                    ' 100.
                    If ohqHis > -1 Then
                        tmp3 = game.Data.HistoricalUnitObj(ohqHis).GiveHisVarValue(35)
                        If tmp3 <> 0 Then
                            tmp2 = CInt((100 - baseMor) * tmp3 / 100)
                            baseMor += tmp2
                            tmp2 = CInt((100 - maxMor) * tmp3 / 100)
                            maxMor += tmp2
                        End If
                    End If

                    ' hqUnit is the unit itself when it is an HQ, otherwise its direct HQ, or −1
                    ' when it has none.
                    hqUnit = game.Data.UnitObj(unitNr).HQ
                    If game.Data.UnitObj(unitNr).IsHQ Then
                        hqUnit = unitNr
                    End If
                    hqCommander = -1
                    If hqUnit > -1 Then
                        ' The commander lookup matches column 6 to the kind and column 7 to the
                        ' HQ's historical ID, and returns column 0. The trait check below then
                        ' looks for that id in column 0 of the trait list with trait 930 in column
                        ' 1.
                        hqCommander = CInt(Val(game.Data.StringListObj(characterList).GetData2(6, 3, 7, game.Data.HistoricalUnitObj(game.Data.UnitObj(hqUnit).Historical).ID, 0)))
                        If hqCommander <= 0 Then
                            hqCommander = CInt(Val(game.Data.StringListObj(characterList).GetData2(6, 4, 7, game.Data.HistoricalUnitObj(game.Data.UnitObj(hqUnit).Historical).ID, 0)))
                        End If
                    End If
                    ' Trait 930 on the HQ commander adds to both values by hex distance to
                    ' that HQ: up to 2 gives +30, up to 4 gives +15, farther gives +5. The
                    ' commander is the HQ's kind-3 character, or its kind-4 one if there is
                    ' none.
                    If game.Data.StringListObj(charTraitList).FindRow2(0, hqCommander, 1, 930) > -1 AndAlso hqUnit > -1 Then
                        ' An HQ unit is its own hqUnit, so its distance is 0 and it always takes
                        ' the +30 step when its commander has the trait.
                        If game.HandyFunctionsObj.Distance(game.Data.UnitObj(unitNr).X, game.Data.UnitObj(unitNr).Y, 0, game.Data.UnitObj(hqUnit).X, game.Data.UnitObj(hqUnit).Y, 0, 10) <= 2 Then
                            maxMor += 30
                            baseMor += 30
                        ElseIf game.HandyFunctionsObj.Distance(game.Data.UnitObj(unitNr).X, game.Data.UnitObj(unitNr).Y, 0, game.Data.UnitObj(hqUnit).X, game.Data.UnitObj(hqUnit).Y, 0, 10) <= 4 Then
                            maxMor += 15
                            baseMor += 15
                        Else
                            maxMor += 5
                            baseMor += 5
                        End If
                    End If

                    ' Human regimes in upkeepMode 1 compare soldier pay with a civilian
                    ' reference income. game.Data.Designer picks the tax rules. From 60, sales
                    ' tax divides growth by (100 + salesTax)%. Below 243, income tax cuts zone
                    ' value and pay; from 243 on, it cuts growth instead.
                    If Not game.Data.RegimeObj(game.Data.Turn).AI And upkeepMode = 1 Then
                        ' spendingRatio scales every morale shift in the main comparison. At 0
                        ' that comparison changes nothing, and only the low-spending branch,
                        ' scaled by 1 − spendingRatio, still acts.
                        spendingRatio = GetSpendingWithPopRatio(regimeId, -1, False)
                        growthVal = avgGrowth
                        zoneVal2 = avgZoneValue
                        payVal = soldierPay
                        If CInt(Val(game.Data.Designer)) >= 60 Then
                            If CInt(Val(game.Data.Designer)) < 243 Then
                                zoneVal2 = CInt(zoneVal2 * ((100 - incomeTax) / 100))
                            End If
                            ' Example: growth 40 with 25 percent sales tax becomes CInt(40 × 100 /
                            ' 125) = 32.
                            growthVal = CInt(growthVal * (100 / (100 + salesTax)))
                            If CInt(Val(game.Data.Designer)) >= 243 Then
                                growthVal = CInt(growthVal * ((100 - incomeTax) / 100))
                            End If
                            If CInt(Val(game.Data.Designer)) < 243 Then
                                payVal = CInt(payVal * ((100 - incomeTax) / 100))
                            End If
                        End If
                        ' The plain reference is the mean of growth and zone value: 10 and 21 give
                        ' CInt(15.5) = 16.
                        tmp1 = CInt((growthVal + zoneVal2) / 2)
                        If CInt(Val(game.Data.Designer)) >= 60 And popTotal > 0 And workerTotal > 0 And game.Data.Round > 1 Then
                            ' The weighted form applies once there are people and workers and
                            ' round 1 is over. Growth is weighted by pop / 5, zone value by
                            ' workers, and the sum is divided by twice the total weight.
                            ' Example: growth 10, pop 500, zone value 20 and 50 workers give
                            ' (1000 + 1000) / 300 = 7.
                            tmp1 = CInt((Math.Max(1, growthVal) * (popTotal / 5) + Math.Max(1, zoneVal2) * workerTotal) / (2 * (popTotal / 5 + workerTotal)))
                        End If
                        ' The morale shift is √|100 × reference / (pay + 1) − 100|, capped at
                        ' 20, times spendingRatio. The + 1 keeps a pay of 0 from dividing by
                        ' zero. Example: reference 30 and pay 9 give 200, and √200 rounds to
                        ' 14, so −14 at ratio 1. Pay above the reference gives the mirrored
                        ' gain.
                        If tmp1 > payVal Then
                            tmp2 = CInt(100 * (tmp1 / (payVal + 1))) - 100
                            tmp2 = CInt(Math.Sqrt(Math.Abs(tmp2)))
                            If tmp2 > 20 Then
                                tmp2 = 20
                            End If
                            tmp2 = CInt(tmp2 * spendingRatio)
                            baseMor -= tmp2
                            maxMor -= tmp2
                        ElseIf tmp1 < payVal Then
                            ' Example: pay 30 against reference 9 gives CInt(100 × 3) − 100 = 200,
                            ' and √200 rounds to 14, so +14 at ratio 1. When reference and pay are
                            ' equal, neither branch applies and morale is left alone.
                            tmp2 = CInt(100 * (payVal / (tmp1 + 1))) - 100
                            tmp2 = CInt(Math.Sqrt(Math.Abs(tmp2)))
                            If tmp2 > 20 Then
                                tmp2 = 20
                            End If
                            tmp2 = CInt(tmp2 * spendingRatio)
                            baseMor += tmp2
                            maxMor += tmp2
                        End If
                        ' With spendingRatio below 1, a further shift compares pay with a
                        ' minimum of 5 × creditsValueMod, at least 1. Pay above 125 percent of
                        ' it gains morale; pay below 75 percent loses it. The shift is scaled
                        ' by 1 − spendingRatio and rounded up.
                        If spendingRatio < 1.0F Then
                            lowRatio = 1.0F - spendingRatio
                            minPay = CInt(5.0F * creditsValueMod)
                            If minPay < 1 Then
                                minPay = 1
                            End If
                            If payVal > minPay * 1.25 Then
                                ' Example: minPay 4 and pay 10 give tmp1 = CInt(5 × 2) − 2 = 8.
                                ' Then CInt(100 × 8 / 11) − 100 = −27, √27 rounds to 5, and at
                                ' spendingRatio 0.5 the gain is Ceiling(2.5) = 3.
                                tmp1 = CInt(5 * (payVal / (minPay * 1.25))) - 2
                                tmp2 = CInt(100 * (tmp1 / (payVal + 1))) - 100
                                tmp2 = CInt(Math.Sqrt(Math.Abs(tmp2)))
                                If tmp2 > 20 Then
                                    tmp2 = 20
                                End If
                                tmp2 = CInt(Math.Ceiling(tmp2 * lowRatio))
                                If tmp2 < 0 Then
                                    tmp2 = 0
                                End If
                                baseMor += tmp2
                                maxMor += tmp2
                            ElseIf payVal < minPay * 0.75 Then
                                ' This branch divides by avgGrowth instead of pay. Example: minPay
                                ' 4, pay 2 and avgGrowth 1 give tmp1 = 13. CInt(100 × 13 / 3) −
                                ' 100 = 333, √333 rounds to 18, and at spendingRatio 0.5 the loss
                                ' is 9.
                                tmp1 = CInt(5 * (minPay * 0.75) / Math.Max(1, avgGrowth)) - 2
                                tmp2 = CInt(100 * (tmp1 / (payVal + 1))) - 100
                                tmp2 = CInt(Math.Sqrt(Math.Abs(tmp2)))
                                If tmp2 > 20 Then
                                    tmp2 = 20
                                End If
                                tmp2 = CInt(Math.Ceiling(tmp2 * lowRatio))
                                baseMor -= tmp2
                                maxMor -= tmp2
                            End If
                        End If
                    End If
                    ' His var 52 keeps baseMor after the pay step, before the per-SF faction,
                    ' radiation and hazard scaling.
                    game.Data.HistoricalUnitObj(hisNr).SetHisVarValue(52, baseMor)

                    ' The XP limit is 20 plus the expected limit, +10 with regime rule 406 at
                    ' 100 or more, and +20 with feat 584. It is then scaled by the army
                    ' commander percentage, at least 100 for governor-led units. Stats 61 and
                    ' 62 hold the percentage above 100 and the resulting limit.
                    xpLimit = 20 + expXpLimit
                    ' Regime rule 406 is looked up in list 187 by rule number and regime id. Only
                    ' a value of 100 or more counts.
                    regimeRule406 = CInt(Val(game.Data.StringListObj(regimeRuleList2).GetData2(0, 406, 1, game.Data.RegimeObj(game.Data.Turn).id, 2)))
                    If regimeRule406 >= 100 Then
                        xpLimit += 10
                    End If
                    If game.EventRelatedObj.CheckHardHasRegimeFeat(regimeId, 584) > 0 Then
                        xpLimit += 20
                    End If
                    xpGainBase = expXpGain
                    armyHqId = -1
                    tmp1 = game.Data.UnitObj(unitNr).Historical
                    ' armyHqId is the unit itself when it is an HQ of type below 8, else its
                    ' direct HQ when that HQ qualifies; otherwise −1.
                    If game.Data.HistoricalUnitObj(tmp1).Type < tHistUnitType.SHQ And game.Data.UnitObj(unitNr).IsHQ Then
                        armyHqId = game.Data.HistoricalUnitObj(tmp1).ID
                    Else
                        tmp2 = game.Data.UnitObj(unitNr).HQ
                        If tmp2 > -1 Then
                            tmp1 = game.Data.UnitObj(tmp2).Historical
                            If tmp1 > -1 AndAlso (game.Data.HistoricalUnitObj(tmp1).Type < tHistUnitType.SHQ And game.Data.UnitObj(tmp2).IsHQ) Then
                                armyHqId = game.Data.HistoricalUnitObj(tmp1).ID
                            End If
                        End If
                    End If
                    ' The army commander percentage multiplies the whole limit: 60 at 150 percent
                    ' becomes 90. Only values under 100 for governor-led units are raised; higher
                    ' values are not capped.
                    tmp1 = Helper_GetArmyCommanderTraingXpLimitModifierPercentage(regimeId, armyHqId)
                    If governorLed And tmp1 < 100 Then
                        tmp1 = 100
                    End If
                    If tmp1 > 200 Then
                        tmp1 = tmp1
                    End If
                    xpLimit = CInt(xpLimit * tmp1 / 100)
                    statList.AddWeight(61, tmp1 - 100, 0, 0, 0, 0, 0, True, False, False)
                    statList.AddWeight(62, xpLimit, 0, 0, 0, 0, 0, True, False, False)

                    apBonus = 0
                    walkUnit = unitNr
                    walkHis = 0
                    regimentId = -1
                    shqId = -1
                    While walkUnit > -1
                        walkHis = game.Data.UnitObj(walkUnit).Historical
                        If game.Data.UnitObj(walkUnit).IsHQ Then
                            If game.Data.HistoricalUnitObj(walkHis).Type = tHistUnitType.SHQ Then
                                shqId = game.Data.HistoricalUnitObj(walkHis).ID
                            ElseIf game.Data.HistoricalUnitObj(walkHis).Type = tHistUnitType.OHQ Then
                                regimentId = game.Data.HistoricalUnitObj(walkHis).ID
                            End If
                        End If
                        walkUnit = game.Data.UnitObj(walkUnit).HQ
                    End While
                    ' This ohqChar also drives the OHQ readiness roll, the pay redirect and the
                    ' morale traits in the SF pass, and the characters found in the two walks
                    ' agree.
                    ohqChar = game.EventRelatedObj.Helper_GetCharacterId(regimeId, 3, regimentId, -1, -1)
                    ' Units without air SFs get an AP bonus of (skill 38 roll − 100) / 3
                    ' percent when the hqPower roll passes. A roll of 160 gives 20 percent,
                    ' applied after the fuel scaling.
                    If Not game.HandyFunctionsObj.HasUnitAirSF(unitNr, False, False, False) AndAlso ohqChar > 0 Then
                        If governorLed Then
                            tmp1 = tmp1
                        End If
                        ' Skill 38 is treated as neutral at 100; only the part above 100 becomes
                        ' AP bonus.
                        tmp1 = Helper_Cache_CheckHardcoded_SkillRoll(ohqChar, 38, True, 100, False)
                        rollValue = tmp1
                        apBonus = 0
                        ' When the power gate fails, apBonus stays 0 and no skill log is written
                        ' for AP.
                        If DrawMod.RandyNumber.Next(0, 100) <= hqPower Then
                            If tmp1 > 100 Then
                                ' Example: a roll of 130 gives CInt(30 / 3) = 10 percent more AP.
                                apBonus = CInt((tmp1 - 100) / 3)
                            End If
                            SkillLog(ohqChar, 38, rollValue, "AP Bonus", apBonus, 1, unitId, 0, "")
                        End If
                    End If
                    ' shqChar is the kind-4 character of shqId; it only feeds the skill 18
                    ' readiness bonus.
                    shqChar = game.EventRelatedObj.Helper_GetCharacterId(regimeId, 4, shqId, -1, -1)

                    radHazard = 0
                    atmHazard = 0
                    bioHazard = 0
                    tempHazard = 0
                    ' Each row of list 148 is a hazard. Columns 3 and 4 give its hex, 8 its
                    ' disabled flag, 5 its level, 11 its strength and 6 its reduction. A hex can
                    ' hold several, and each kind keeps its strongest value.
                    For nr = 0 To game.Data.StringListObj(hazardList).Length
                        hazardX = CInt(Val(game.Data.StringListObj(hazardList).Data(nr, 3)))
                        hazardY = CInt(Val(game.Data.StringListObj(hazardList).Data(nr, 4)))
                        ' hazardFactor is reset to 100 for every row, so one hazard's strength and
                        ' reduction never carry into the next.
                        hazardFactor = 100
                        ' Only hazards on the unit's own hex with column 8 below 1 count.
                        If hazardX = game.Data.UnitObj(unitNr).X And hazardY = game.Data.UnitObj(unitNr).Y Then
                            hazardOwner = CInt(Val(game.Data.StringListObj(hazardList).Data(nr, 1)))
                            hazardDisabled = CInt(Val(game.Data.StringListObj(hazardList).Data(nr, 8)))
                            If hazardDisabled < 1 Then
                                hazardLevel = CInt(Val(game.Data.StringListObj(hazardList).Data(nr, 5)))
                                hazardStrength = CInt(Val(game.Data.StringListObj(hazardList).Data(nr, 11)))
                                If hazardStrength < 0 Then
                                    hazardStrength = 0
                                End If
                                ' hazardFactor starts at 100. Strength (column 11, floored at
                                ' 0) keeps 50 percent plus half of the strength. Reduction
                                ' (column 6, per mille, capped at 1000) then removes that
                                ' share. Example: strength 60 gives 80, and reduction 250
                                ' brings it to 60.
                                hazardFactor = CInt(hazardFactor * 0.5 + hazardFactor * 0.5 * hazardStrength / 100)
                                hazardReduction = CInt(Val(game.Data.StringListObj(hazardList).Data(nr, 6)))
                                hazardFactor -= CInt(hazardFactor * Math.Min(1000, hazardReduction) / 1000)
                                tmp1 = 0
                                tmp2 = 0
                                tmp3 = 0
                                tmp4 = 0
                                ' Values at factor 100 by level. Level 0 or more: atm 3, bio
                                ' 3, temp 273, rad 500 (700 with radiationRule). Level −1: 2,
                                ' 2, 50, 300 (500). Level −2: 1, 1, 20, 100 (300). At factor
                                ' 60, level 0 gives atm CInt(1.8) = 2 and rad 300. Levels
                                ' below −2 add nothing. For each kind, the strongest value
                                ' among the hazards on the hex is kept.
                                If hazardLevel >= 0 Then
                                    tmp1 = CInt(3 * hazardFactor / 100)
                                    tmp2 = CInt(3 * hazardFactor / 100)
                                    tmp3 = CInt(273 * hazardFactor / 100)
                                    If radiationRule Then
                                        tmp4 = CInt(700 * hazardFactor / 100)
                                    Else
                                        tmp4 = CInt(500 * hazardFactor / 100)
                                    End If
                                ElseIf hazardLevel = -1 Then
                                    tmp1 = CInt(2 * hazardFactor / 100)
                                    tmp2 = CInt(2 * hazardFactor / 100)
                                    tmp3 = CInt(50 * hazardFactor / 100)
                                    If radiationRule Then
                                        tmp4 = CInt(500 * hazardFactor / 100)
                                    Else
                                        tmp4 = CInt(300 * hazardFactor / 100)
                                    End If
                                ElseIf hazardLevel = -2 Then
                                    tmp1 = CInt(1 * hazardFactor / 100)
                                    tmp2 = CInt(1 * hazardFactor / 100)
                                    tmp3 = CInt(20 * hazardFactor / 100)
                                    If radiationRule Then
                                        tmp4 = CInt(300 * hazardFactor / 100)
                                    Else
                                        tmp4 = CInt(100 * hazardFactor / 100)
                                    End If
                                End If
                                If tmp1 > atmHazard Then
                                    atmHazard = tmp1
                                End If
                                If tmp2 > bioHazard Then
                                    bioHazard = tmp2
                                End If
                                If tmp3 > tempHazard Then
                                    tempHazard = tmp3
                                End If
                                If tmp4 > radHazard Then
                                    radHazard = tmp4
                                End If
                            End If
                        End If
                    Next

                    ' Each man rolls separately, so an SF can be partly promoted. Green has
                    ' 5/10/20/40/80 percent chances at XP 30/34/38/42/46. Regular and Militia
                    ' use XP 50/54/58/62/66.
                    promotionList = New SimpleList
                    ' The scan only records how many men of each SF pass their rolls. The troops
                    ' themselves are not touched until the next loop.
                    For nr = 0 To game.Data.UnitObj(unitNr).SFCount
                        sfNr = game.Data.UnitObj(unitNr).SFList(nr)
                        sfType = game.Data.SFObj(sfNr).Type
                        qty = game.Data.SFObj(sfNr).Qty
                        mor = game.Data.SFObj(sfNr).Mor
                        rdn = game.Data.SFObj(sfNr).Rdn
                        xp = game.Data.SFObj(sfNr).Xp
                        peopleNr = game.Data.SFObj(sfNr).People
                        sfAp = game.Data.SFObj(sfNr).Ap
                        peopleNr = game.Data.SFObj(sfNr).People
                        peopleClass2 = game.Data.PeopleObj(peopleNr).tv0
                        troopType2 = game.Data.PeopleObj(peopleNr).tv1
                        ' tmp1 is the per-man chance. It stays 0 when XP is below the first band
                        ' or the troop type has no table here, such as Veteran or MilitiaVeteran.
                        ' Seasoned and MilitiaSeasoned use tighter steps at XP 70, 72, 74, 76 and
                        ' 78.
                        tmp1 = 0
                        If troopType2 = PeopleType.Green Then
                            If xp >= 46 Then
                                tmp1 = 80
                            ElseIf xp >= 42 Then
                                tmp1 = 40
                            ElseIf xp >= 38 Then
                                tmp1 = 20
                            ElseIf xp >= 34 Then
                                tmp1 = 10
                            ElseIf xp >= 30 Then
                                tmp1 = 5
                            End If
                            nextType = PeopleType.Regular
                        End If
                        If troopType2 = PeopleType.Regular Then
                            If xp >= 66 Then
                                tmp1 = 80
                            ElseIf xp >= 62 Then
                                tmp1 = 40
                            ElseIf xp >= 58 Then
                                tmp1 = 20
                            ElseIf xp >= 54 Then
                                tmp1 = 10
                            ElseIf xp >= 50 Then
                                tmp1 = 5
                            End If
                            nextType = PeopleType.Seasoned
                        End If
                        If troopType2 = PeopleType.Seasoned Then
                            If xp >= 78 Then
                                tmp1 = 80
                            ElseIf xp >= 76 Then
                                tmp1 = 40
                            ElseIf xp >= 74 Then
                                tmp1 = 20
                            ElseIf xp >= 72 Then
                                tmp1 = 10
                            ElseIf xp >= 70 Then
                                tmp1 = 5
                            End If
                            nextType = PeopleType.Veteran
                        End If
                        If troopType2 = PeopleType.Militia Then
                            If xp >= 66 Then
                                tmp1 = 80
                            ElseIf xp >= 62 Then
                                tmp1 = 40
                            ElseIf xp >= 58 Then
                                tmp1 = 20
                            ElseIf xp >= 54 Then
                                tmp1 = 10
                            ElseIf xp >= 50 Then
                                tmp1 = 5
                            End If
                            nextType = PeopleType.MilitiaSeasoned
                        End If
                        If troopType2 = PeopleType.MilitiaSeasoned Then
                            If xp >= 78 Then
                                tmp1 = 80
                            ElseIf xp >= 76 Then
                                tmp1 = 40
                            ElseIf xp >= 74 Then
                                tmp1 = 20
                            ElseIf xp >= 72 Then
                                tmp1 = 10
                            ElseIf xp >= 70 Then
                                tmp1 = 5
                            End If
                            nextType = PeopleType.MilitiaVeteran
                        End If
                        ' nextType is only set in branches that also set a chance, so other
                        ' troop types never reach the promotion lookup.
                        If tmp1 > 0 Then
                            tmp2 = 0
                            For nr2 = 1 To qty
                                ' Next(0, 100) returns 0 to 99 and the test is ≤, so the 5 percent
                                ' band passes 6 draws in 100 and the 80 band passes 81. tmp2 ends
                                ' as the number of men promoted; it can be 0, and the SF is still
                                ' listed.
                                If DrawMod.RandyNumber.Next(0, 100) <= tmp1 Then
                                    tmp2 += 1
                                End If
                            Next
                            ' A people entry of the same class with the next troop type is
                            ' required; −1 means this SF is not promoted.
                            tmp3 = Helper_GetPeople(peopleClass2, nextType, False, -1)
                            If tmp3 > -1 Then
                                ' promotionList keys the SF index to the number of men promoted
                                ' (the weight) and the new people entry (Data1).
                                promotionList.AddWeight(sfNr, tmp2, tmp3, 0, 0, 0, 0, True, False, False)
                            Else
                                tmp3 = tmp3
                            End If
                        End If
                    Next

                    ' Promotions are applied in their own loop after the scan, because
                    ' RemoveTroops and AddTroops3 change the unit's troops while the scan is
                    ' bounded by SFCount. Promoted men keep their XP, readiness, AP, morale,
                    ' entrenchment and offence and defence mods.
                    For nr = 0 To promotionList.Counter
                        sfNr = promotionList.Id(nr)
                        sfType = game.Data.SFObj(sfNr).Type
                        ' The SF's current values are read before RemoveTroops, so they can be
                        ' handed on to the troops that AddTroops3 creates.
                        qty = game.Data.SFObj(sfNr).Qty
                        mor = game.Data.SFObj(sfNr).Mor
                        rdn = game.Data.SFObj(sfNr).Rdn
                        xp = game.Data.SFObj(sfNr).Xp
                        peopleNr = game.Data.SFObj(sfNr).People
                        sfAp = game.Data.SFObj(sfNr).Ap
                        peopleNr = game.Data.SFObj(sfNr).People
                        entrench = game.Data.SFObj(sfNr).CurrentEntrench
                        offMod = game.Data.SFObj(sfNr).OffMod
                        defMod = game.Data.SFObj(sfNr).DefMod
                        ' The logged count is promoted men times the SF type ratio.
                        tmp1 = promotionList.Weight(nr) * game.Data.SFTypeObj(sfType).Ratio
                        If tmp1 > 0 Then
                            logText = logText & tmp1.ToString() & "x " & game.Data.PeopleObj(peopleNr).Name & " advanced to " & game.Data.PeopleObj(promotionList.Data1(nr)).Name & "." & vbCrLf
                        End If
                        ' RemoveTroops takes the promoted men out by SF type and people entry.
                        ' AddTroops3 then adds the same number back under the new people entry
                        ' with the saved values.
                        game.HandyFunctionsObj.RemoveTroops(unitNr, sfType, peopleNr, promotionList.Weight(nr), -1)
                        game.HandyFunctionsObj.AddTroops3(unitNr, sfType, promotionList.Data1(nr), promotionList.Weight(nr), xp, rdn, sfAp, mor, -1, entrench, offMod, defMod, -1, 0, 100)
                    Next

                    If InStr(game.Data.UnitObj(unitNr).Name, "1st MG") > 0 And game.Data.UnitObj(unitNr).IsHQ And game.Data.UnitObj(unitNr).Regime = 2 Then
                        nr = nr
                    End If

                    ' statQty counts men of real SFs after hazards and starvation. It is the
                    ' divisor for every per-man stat logged after the pass.
                    statQty = 0
                    startSf = 0
                    ' Type-8 units start at −1. That extra pass treats the unit's recruits
                    ' (item 9) and colonists (item 12) as one pseudo-SF, so hazards can thin
                    ' them too.
                    If game.Data.HistoricalUnitObj(hisNr).Type = tHistUnitType.SHQ Then
                        startSf = -1
                    End If
                    ' For type-8 units the pass starts at −1 for the recruits and colonists; for
                    ' every other unit it starts at 0.
                    For nr = startSf To game.Data.UnitObj(unitNr).SFCount
                        sfUnitGroup = -1
                        sfPeopleClass = -1
                        ' People of immuneClass (settings row 37) ignore every hazard and
                        ' starvation, and end with morale 100.
                        immuneClass = CInt(Val(game.Data.StringListObj(settingsList).GetData(0, 37, 2)))
                        ' hazardClass stays 0 for the pseudo-SF, so recruits and colonists get the
                        ' class-0 treatment below.
                        hazardClass = 0
                        If nr > -1 Then
                            sfNr = game.Data.UnitObj(unitNr).SFList(nr)
                            sfType = game.Data.SFObj(sfNr).Type
                            sfUnitGroup = game.Data.SFTypeObj(sfType).UnitGroup
                            qty = game.Data.SFObj(sfNr).Qty
                            mor = game.Data.SFObj(sfNr).Mor
                            rdn = game.Data.SFObj(sfNr).Rdn
                            xp = game.Data.SFObj(sfNr).Xp
                            peopleNr = game.Data.SFObj(sfNr).People
                            sfAp = game.Data.SFObj(sfNr).Ap
                            peopleNr = game.Data.SFObj(sfNr).People
                            sfTroopType = game.Data.PeopleObj(peopleNr).tv1
                            sfPeopleClass = game.Data.PeopleObj(peopleNr).tv0
                            hazardClass = game.Data.SFTypeObj(sfType).SFTypeVar(42)
                        End If
                        ' The pseudo-SF's quantity is recruits plus colonists, counted after
                        ' empty item entries are dropped.
                        If nr = -1 Then
                            game.Data.UnitObj(unitNr).items.list.removeWeight0orLower()
                            qty = game.Data.UnitObj(unitNr).items.list.FindWeight(9, -1, -1, -1, -1, -1)
                            qty += game.Data.UnitObj(unitNr).items.list.FindWeight(12, -1, -1, -1, -1, -1)
                        End If
                        ' startQty keeps the quantity before any hazard loss. The pseudo-SF uses
                        ' it to split its losses between recruits and colonists.
                        startQty = qty
                        atmLevel = baseAtmosphere
                        bioLevel = baseBio
                        ' radLevel starts as raw radiation points from the unit's hex and
                        ' tempLevel as the hex temperature. Both are adjusted by shielding,
                        ' treatment and hazards before radLevel is turned into a level from 0 to
                        ' 9.
                        radLevel = radMatrix.Value(game.Data.UnitObj(unitNr).X, game.Data.UnitObj(unitNr).Y)
                        tempLevel = tempMatrix.Value(game.Data.UnitObj(unitNr).X, game.Data.UnitObj(unitNr).Y)
                        ' sfBaseMor and sfMaxMor start from the unit's bounds. They are then
                        ' scaled per SF by faction, radiation, atmosphere, bio and temperature, in
                        ' that order.
                        sfBaseMor = baseMor
                        sfMaxMor = maxMor
                        ' A character faction whose dynasty column 17 is above 0 adds 10 per
                        ' point to both morale bounds of each SF.
                        If politicsEnabled AndAlso characterId > 0 Then
                            ' The faction is column 13 of the character's row, and column 17 of
                            ' that faction's dynasty row is the bonus. For example, 2 points add
                            ' 20 to both bounds.
                            charFaction = CInt(Val(game.Data.StringListObj(characterList).GetData(0, characterId, 13)))
                            If charFaction > 0 Then
                                factionBonus = CInt(Val(game.Data.StringListObj(dynastyList).GetData(0, charFaction, 17)))
                                If factionBonus > 0 Then
                                    sfBaseMor += factionBonus * 10
                                    sfMaxMor += factionBonus * 10
                                End If
                            End If
                        End If
                        If game.Data.Turn = 2 And InStr(game.Data.UnitObj(unitNr).Name, "SHQ") > 0 Then
                            unitNr = unitNr
                        End If

                        ' hazardClass (SFTypeVar 42) decides the shielding. Classes 21–23 give
                        ' partial relief. Classes 24–30, 200–239 and unit groups 2 and up
                        ' clear atmosphere and bio, offset temperature by 100, 150 or 273, and
                        ' cut radiation by 100, 300 or 500. radiationRule adds a further 200
                        ' off radiation. Classes 21–29 are tested before the unit group, so
                        ' they take precedence.
                        If hazardClass = 21 Then
                            If baseAtmosphere < 3 Then
                                atmLevel -= 1
                            End If
                            If baseBio < 3 Then
                                bioLevel -= 1
                            End If
                            tempLevel += 10
                            If radHazard >= 200 And radiationRule Then
                                radLevel -= 200
                            End If
                        ElseIf hazardClass = 22 Then
                            tempLevel += 40
                            If radHazard >= 200 And radiationRule Then
                                radLevel -= 200
                            End If
                        ElseIf hazardClass = 23 Then
                            If baseAtmosphere < 3 Then
                                atmLevel -= 1
                            End If
                            If baseBio < 3 Then
                                bioLevel -= 1
                            End If
                            tempLevel += 40
                            If radHazard >= 200 And radiationRule Then
                                radLevel -= 200
                            End If
                        ElseIf hazardClass = 24 Or hazardClass = 25 Or hazardClass = 30 Then
                            atmLevel = 0
                            bioLevel = 0
                            tempLevel += 100
                            radLevel -= 100
                            If radiationRule Then
                                radLevel -= 200
                            End If
                        ElseIf hazardClass = 26 Or hazardClass = 27 Then
                            atmLevel = 0
                            bioLevel = 0
                            tempLevel += 150
                            radLevel -= 300
                            If radiationRule Then
                                radLevel -= 200
                            End If
                        ElseIf hazardClass = 28 Or hazardClass = 29 Then
                            atmLevel = 0
                            bioLevel = 0
                            tempLevel += 273
                            radLevel -= 500
                            If radiationRule Then
                                radLevel -= 200
                            End If
                        ElseIf sfUnitGroup >= 2 Then
                            atmLevel = 0
                            bioLevel = 0
                            tempLevel += 273
                            radLevel -= 500
                            If radiationRule Then
                                radLevel -= 200
                            End If
                        ElseIf hazardClass >= 200 And hazardClass <= 239 Then
                            atmLevel = 0
                            bioLevel = 0
                            tempLevel += 273
                            radLevel -= 500
                            If radiationRule Then
                                radLevel -= 200
                            End If
                        ElseIf hazardClass = 0 Then
                            tempLevel += 10
                            If radHazard >= 200 And radiationRule Then
                                radLevel -= 200
                            End If
                        End If
                        If radLevel > 0 And game.Data.Turn = 2 Then
                            radLevel = radLevel
                        End If

                        ' Zone treatment points each cover one man. Full cover lowers radLevel
                        ' by 400; partial cover lowers it by the covered share (20 of 50 men
                        ' gives 160). Points spent are covered men × min(400, radLevel) / 400,
                        ' so radLevel 200 uses 10 of 20. The remainder is written back, so
                        ' later SFs in the zone see fewer points.
                        radTreatment = CInt(Val(game.Data.StringListObj(zoneVarList).GetData2(0, zoneId, 1, "radTreatmentPoints", 2)))
                        ' Example: 30 points for 50 men at radLevel 600 cover 30 men. radLevel
                        ' drops by CInt(400 × 30 / 50) = 240 to 360, and CInt(30 × 400 / 400) = 30
                        ' points are spent, leaving 0 for the zone.
                        If radTreatment > 0 And radLevel > 0 Then
                            treatedQty = Math.Min(qty, radTreatment)
                            radBefore = radLevel
                            If treatedQty >= qty Then
                                radLevel -= 400
                            ElseIf qty > 0 Then
                                radLevel -= CInt(400 * treatedQty / qty)
                            End If
                            If treatedQty > 0 Then
                                radTreatment -= CInt(treatedQty * Math.Min(400, radBefore) / 400)
                                If 0 > radTreatment Then
                                    radTreatment = 0
                                End If
                                game.Data.StringListObj(zoneVarList).SetData2(0, zoneId, 1, "radTreatmentPoints", 2, radTreatment, False)
                            End If
                        End If
                        ' Hex protection points work the same way at 800 per man. The
                        ' remainder goes to both radPointsMatrix and the hex, so later SFs and
                        ' units on the hex see it.
                        radPoints = radPointsMatrix.Value(game.Data.UnitObj(unitNr).X, game.Data.UnitObj(unitNr).Y)
                        If radPoints > 0 And radLevel > 0 Then
                            ' Example: 100 points for 40 men at radLevel 500 cover all 40 and
                            ' lower radLevel by 800. CInt(40 × 500 / 800) = 25 points are spent,
                            ' leaving 75 on the hex.
                            protectedQty = Math.Min(qty, radPoints)
                            radBefore2 = radLevel
                            If protectedQty >= qty Then
                                radLevel -= 800
                            ElseIf qty > 0 Then
                                radLevel -= CInt(800 * protectedQty / qty)
                            End If
                            If protectedQty > 0 Then
                                radPoints -= CInt(protectedQty * Math.Min(800, radBefore2) / 800)
                                If 0 > radPoints Then
                                    radPoints = 0
                                End If
                                radPointsMatrix.Value(game.Data.UnitObj(unitNr).X, game.Data.UnitObj(unitNr).Y) = radPoints
                                game.Data.MapObj(0).HexObj(game.Data.UnitObj(unitNr).X, game.Data.UnitObj(unitNr).Y).SetHexLibVarValue(radPointsVar, radPoints)
                            End If
                        End If

                        ' Hex hazards come last. Their temperature is added, and their atmosphere,
                        ' bio and radiation values are subtracted, after shielding and treatment.
                        tempLevel += tempHazard
                        atmLevel -= atmHazard
                        bioLevel -= bioHazard
                        radLevel -= radHazard
                        ' Atmosphere, bio and radiation are kept at 0 or more. Temperature is
                        ' capped at 0, so only values below 0 carry a penalty.
                        If atmLevel < 0 Then
                            atmLevel = 0
                        End If
                        If bioLevel < 0 Then
                            bioLevel = 0
                        End If
                        If tempLevel > 0 Then
                            tempLevel = 0
                        End If
                        If radLevel < 0 Then
                            radLevel = 0
                        End If
                        ' The immune people class and SFTypeVar 82 override all shielding and
                        ' hazards.
                        If sfPeopleClass = immuneClass Then
                            radLevel = 0
                            atmLevel = 0
                            bioLevel = 0
                            tempLevel = 0
                        ElseIf game.Data.SFTypeObj(sfType).SFTypeVar(82) > 0 Then
                            atmLevel = 0
                            radLevel = 0
                            bioLevel = 0
                            tempLevel = 0
                        End If

                        ' Radiation points map to levels in doubling bands: over 50 is level
                        ' 1, over 100 level 2, and so on up to over 12800 for level 9.
                        ' Example: 900 gives level 5.
                        If radLevel > 12800 Then
                            radLevel = 9
                        ElseIf radLevel > 6400 Then
                            radLevel = 8
                        ElseIf radLevel > 3200 Then
                            radLevel = 7
                        ElseIf radLevel > 1600 Then
                            radLevel = 6
                        ElseIf radLevel > 800 Then
                            radLevel = 5
                        ElseIf radLevel > 400 Then
                            radLevel = 4
                        ElseIf radLevel > 200 Then
                            radLevel = 3
                        ElseIf radLevel > 100 Then
                            radLevel = 2
                        ElseIf radLevel > 50 Then
                            radLevel = 1
                        Else
                            radLevel = 0
                        End If
                        If radLevel > 0 Then
                            radLevel = radLevel
                        End If
                        ' Exposure stats 81, 82, 83 and 86 are weighted by men and kept for real
                        ' SFs only, so the pseudo-SF does not enter the exposure log.
                        If nr > -1 Then
                            statList.AddWeight(81, qty * atmLevel, 0, 0, 0, 0, 0, True, False, False)
                            statList.AddWeight(82, qty * bioLevel, 0, 0, 0, 0, 0, True, False, False)
                            statList.AddWeight(83, qty * tempLevel, 0, 0, 0, 0, 0, True, False, False)
                            statList.AddWeight(86, qty * radLevel, 0, 0, 0, 0, 0, True, False, False)
                        End If
                        ' The casualty tally restarts for every SF.
                        casualties = 0
                        If tempLevel < 0 Then
                            atmLevel = atmLevel
                        End If
                        ' maxRdn starts again at 100 for each SF; hazards and air coverage
                        ' only lower it from here.
                        maxRdn = 100
                        ' sfName labels the loss lines; for the pseudo-SF it reads
                        ' Colonists/Recruits.
                        sfName = "Colonists/Recruits"
                        If nr > -1 Then
                            sfName = game.Data.SFTypeObj(sfType).Name
                        End If

                        ' Radiation level n multiplies both morale bounds by (10 − n) / 10 and
                        ' caps maxRdn at 10 × (10 − n). Levels 4 and up also kill men: 0–10
                        ' percent at 4, rising to 70–90 percent at 9, rounded up.
                        If radLevel = 9 Then
                            sfBaseMor = CInt(0.1 * sfBaseMor)
                            sfMaxMor = CInt(0.1 * sfMaxMor)
                            If 10 < maxRdn Then
                                maxRdn = 10
                                ' The upper bound of the second ceiling plus 1 makes the range
                                ' inclusive: 10 men at level 9 lose 7 to 9.
                                tmp1 = DrawMod.RandyNumber.Next(CInt(Math.Ceiling(qty * 0.7)), CInt(Math.Ceiling(qty * 0.9)) + 1)
                            End If
                            ' A real SF's losses count as casualties in men × SF type ratio; the
                            ' pseudo-SF only loses quantity.
                            If nr > -1 Then
                                casualties += tmp1 * game.Data.SFTypeObj(sfType).Ratio
                                qty -= tmp1
                            End If
                            If nr = -1 Then
                                qty -= tmp1
                            End If
                            If nr > -1 Then
                                logText = logText & game.Data.SFTypeObj(sfType).Name & " has lower base morale and maximum readiness due to exposure to radiation level 9." & vbCrLf
                            End If
                            If tmp1 > 0 Then
                                logText = logText & "-" & tmp1.ToString() & " " & sfName & " due to exposure to radiation level 9." & vbCrLf
                            End If
                        ElseIf radLevel = 8 Then
                            sfBaseMor = CInt(0.2 * sfBaseMor)
                            sfMaxMor = CInt(0.2 * sfMaxMor)
                            If 20 < maxRdn Then
                                maxRdn = 20
                                tmp1 = DrawMod.RandyNumber.Next(CInt(Math.Ceiling(qty * 0.45)), CInt(Math.Ceiling(qty * 0.65)) + 1)
                            End If
                            If nr > -1 Then
                                casualties += tmp1 * game.Data.SFTypeObj(sfType).Ratio
                                qty -= tmp1
                            End If
                            If nr = -1 Then
                                qty -= tmp1
                            End If
                            If nr > -1 Then
                                logText = logText & game.Data.SFTypeObj(sfType).Name & " has lower base morale and maximum readiness due to exposure to radiation level 8." & vbCrLf
                            End If
                            If tmp1 > 0 Then
                                logText = logText & "-" & tmp1.ToString() & " " & sfName & " due to exposure to radiation level 8." & vbCrLf
                            End If
                        ElseIf radLevel = 7 Then
                            sfBaseMor = CInt(0.3 * sfBaseMor)
                            sfMaxMor = CInt(0.3 * sfMaxMor)
                            If 30 < maxRdn Then
                                maxRdn = 30
                                tmp1 = DrawMod.RandyNumber.Next(CInt(Math.Ceiling(qty * 0.25)), CInt(Math.Ceiling(qty * 0.45)) + 1)
                            End If
                            If nr > -1 Then
                                casualties += tmp1 * game.Data.SFTypeObj(sfType).Ratio
                                qty -= tmp1
                            End If
                            If nr = -1 Then
                                qty -= tmp1
                            End If
                            If nr > -1 Then
                                logText = logText & game.Data.SFTypeObj(sfType).Name & " has lower base morale and maximum readiness due to exposure to radiation level 7." & vbCrLf
                            End If
                            If tmp1 > 0 Then
                                logText = logText & "-" & tmp1.ToString() & " " & sfName & " due to exposure to radiation level 7." & vbCrLf
                            End If
                        ElseIf radLevel = 6 Then
                            sfBaseMor = CInt(0.4 * sfBaseMor)
                            sfMaxMor = CInt(0.4 * sfMaxMor)
                            If 40 < maxRdn Then
                                maxRdn = 40
                                tmp1 = DrawMod.RandyNumber.Next(CInt(Math.Ceiling(qty * 0.1)), CInt(Math.Ceiling(qty * 0.3)) + 1)
                            End If
                            If nr > -1 Then
                                casualties += tmp1 * game.Data.SFTypeObj(sfType).Ratio
                                qty -= tmp1
                            End If
                            If nr = -1 Then
                                qty -= tmp1
                            End If
                            If nr > -1 Then
                                logText = logText & game.Data.SFTypeObj(sfType).Name & " has lower base morale and maximum readiness due to exposure to radiation level 6." & vbCrLf
                            End If
                            If tmp1 > 0 Then
                                logText = logText & "-" & tmp1.ToString() & " " & sfName & " due to exposure to radiation level 6." & vbCrLf
                            End If
                        ElseIf radLevel = 5 Then
                            sfBaseMor = CInt(0.5 * sfBaseMor)
                            sfMaxMor = CInt(0.5 * sfMaxMor)
                            If 50 < maxRdn Then
                                maxRdn = 50
                                ' Level 5 draws between 0 and Ceiling(20 percent): 12 men lose 0
                                ' to 3.
                                tmp1 = DrawMod.RandyNumber.Next(CInt(Math.Ceiling(qty * 0.0)), CInt(Math.Ceiling(qty * 0.2)) + 1)
                            End If
                            casualties += tmp1 * game.Data.SFTypeObj(sfType).Ratio
                            qty -= tmp1
                            If nr > -1 Then
                                logText = logText & game.Data.SFTypeObj(sfType).Name & " has lower base morale and maximum readiness due to exposure to radiation level 5." & vbCrLf
                            End If
                            If tmp1 > 0 Then
                                logText = logText & "-" & tmp1.ToString() & " " & sfName & " due to exposure to radiation level 5." & vbCrLf
                            End If
                        ElseIf radLevel = 4 Then
                            sfBaseMor = CInt(0.6 * sfBaseMor)
                            sfMaxMor = CInt(0.6 * sfMaxMor)
                            If 60 < maxRdn Then
                                maxRdn = 60
                                tmp1 = DrawMod.RandyNumber.Next(CInt(Math.Ceiling(qty * 0.0)), CInt(Math.Ceiling(qty * 0.1)) + 1)
                            End If
                            If nr > -1 Then
                                casualties += tmp1 * game.Data.SFTypeObj(sfType).Ratio
                                qty -= tmp1
                            End If
                            If nr = -1 Then
                                qty -= tmp1
                            End If
                            If nr > -1 Then
                                logText = logText & game.Data.SFTypeObj(sfType).Name & " has lower base morale and maximum readiness due to exposure to radiation level 4." & vbCrLf
                            End If
                            If tmp1 > 0 Then
                                logText = logText & "-" & tmp1.ToString() & " " & sfName & " due to exposure to radiation level 4." & vbCrLf
                            End If
                        ElseIf radLevel = 3 Then
                            ' Radiation levels 1 to 3 lower morale and the readiness cap only; no
                            ' men are lost.
                            sfBaseMor = CInt(0.7 * sfBaseMor)
                            sfMaxMor = CInt(0.7 * sfMaxMor)
                            If 70 < maxRdn Then
                                maxRdn = 70
                            End If
                            If nr > -1 Then
                                logText = logText & game.Data.SFTypeObj(sfType).Name & " has lower base morale and maximum readiness due to exposure to radiation level 3." & vbCrLf
                            End If
                        ElseIf radLevel = 2 Then
                            sfBaseMor = CInt(0.8 * sfBaseMor)
                            sfMaxMor = CInt(0.8 * sfMaxMor)
                            If 80 < maxRdn Then
                                maxRdn = 80
                            End If
                            If nr > -1 Then
                                logText = logText & game.Data.SFTypeObj(sfType).Name & " has lower base morale and maximum readiness due to exposure to radiation level 3." & vbCrLf
                            End If
                        ElseIf radLevel = 1 Then
                            sfBaseMor = CInt(0.9 * sfBaseMor)
                            sfMaxMor = CInt(0.9 * sfMaxMor)
                            If 90 < maxRdn Then
                                maxRdn = 90
                            End If
                            If nr > -1 Then
                                logText = logText & game.Data.SFTypeObj(sfType).Name & " has lower base morale and maximum readiness due to exposure to radiation level 3." & vbCrLf
                            End If
                        End If

                        ' Atmosphere levels 1–4 scale morale by 0.9, 0.8, 0.6 and 0.3. From
                        ' level 2 up, a random 0–5, 5–25 or 25–50 percent of the men, rounded
                        ' up, are lost.
                        If atmLevel = 1 Then
                            ' Atmosphere level 1 caps readiness at 80 and costs no men.
                            sfBaseMor = CInt(0.9 * sfBaseMor)
                            sfMaxMor = CInt(0.9 * sfMaxMor)
                            If 80 < maxRdn Then
                                maxRdn = 80
                            End If
                            If nr > -1 Then
                                logText = logText & game.Data.SFTypeObj(sfType).Name & " has lower base morale and maximum readiness due to exposure to atmosphere hazard level 1." & vbCrLf
                            End If
                        ElseIf atmLevel = 2 Then
                            sfBaseMor = CInt(0.8 * sfBaseMor)
                            sfMaxMor = CInt(0.8 * sfMaxMor)
                            If 60 < maxRdn Then
                                maxRdn = 60
                            End If
                            If nr > -1 Then
                                logText = logText & game.Data.SFTypeObj(sfType).Name & " has lower base morale and maximum readiness due to exposure to atmosphere hazard level 2." & vbCrLf
                            End If
                            ' Level 2 draws 0 to Ceiling(5 percent) losses: 30 men lose 0 to 2.
                            tmp1 = DrawMod.RandyNumber.Next(0, CInt(Math.Ceiling(qty * 0.05)) + 1)
                            If nr > -1 Then
                                casualties += tmp1 * game.Data.SFTypeObj(sfType).Ratio
                            End If
                            If tmp1 > 0 Then
                                logText = logText & "-" & tmp1.ToString() & " " & sfName & " due to exposure to atmosphere hazard level 2." & vbCrLf
                            End If
                            qty -= tmp1
                        ElseIf atmLevel = 3 Then
                            sfBaseMor = CInt(0.6 * sfBaseMor)
                            sfMaxMor = CInt(0.6 * sfMaxMor)
                            If 40 < maxRdn Then
                                maxRdn = 40
                            End If
                            If nr > -1 Then
                                logText = logText & game.Data.SFTypeObj(sfType).Name & " has lower base morale and maximum readiness due to exposure to atmosphere hazard level 3." & vbCrLf
                            End If
                            ' Level 3 draws between 5 and 25 percent, rounded up: 20 men lose 1 to
                            ' 5.
                            tmp1 = DrawMod.RandyNumber.Next(CInt(Math.Ceiling(qty * 0.05)), CInt(Math.Ceiling(qty * 0.25)) + 1)
                            If nr > -1 Then
                                casualties += tmp1 * game.Data.SFTypeObj(sfType).Ratio
                            End If
                            If tmp1 > 0 Then
                                logText = logText & "-" & tmp1.ToString() & " " & sfName & " due to exposure to atmosphere hazard level 3." & vbCrLf
                            End If
                            qty -= tmp1
                        ElseIf atmLevel = 4 Then
                            sfBaseMor = CInt(0.3 * sfBaseMor)
                            sfMaxMor = CInt(0.3 * sfMaxMor)
                            If 20 < maxRdn Then
                                maxRdn = 20
                            End If
                            If nr > -1 Then
                                logText = logText & game.Data.SFTypeObj(sfType).Name & " has lower base morale and maximum readiness due to exposure to atmosphere hazard level 4." & vbCrLf
                            End If
                            ' Level 4 draws between a quarter and a half, rounded up: 20 men lose
                            ' 5 to 10.
                            tmp1 = DrawMod.RandyNumber.Next(CInt(Math.Ceiling(qty * 0.25)), CInt(Math.Ceiling(qty * 0.5)) + 1)
                            If nr > -1 Then
                                casualties += tmp1 * game.Data.SFTypeObj(sfType).Ratio
                            End If
                            If tmp1 > 0 Then
                                logText = logText & "-" & tmp1.ToString() & " " & sfName & " due to exposure to atmosphere hazard level 4." & vbCrLf
                            End If
                            qty -= tmp1
                        End If

                        ' Bio levels use the same morale and loss table as atmosphere.
                        If bioLevel = 1 Then
                            sfBaseMor = CInt(0.9 * sfBaseMor)
                            sfMaxMor = CInt(0.9 * sfMaxMor)
                            If 80 < maxRdn Then
                                maxRdn = 80
                            End If
                            If nr > -1 Then
                                logText = logText & game.Data.SFTypeObj(sfType).Name & " has lower base morale and maximum readiness due to exposure to xenobiological hazard level 1." & vbCrLf
                            End If
                        ElseIf bioLevel = 2 Then
                            sfBaseMor = CInt(0.8 * sfBaseMor)
                            sfMaxMor = CInt(0.8 * sfMaxMor)
                            If 60 < maxRdn Then
                                maxRdn = 60
                            End If
                            If nr > -1 Then
                                logText = logText & game.Data.SFTypeObj(sfType).Name & " has lower base morale and maximum readiness due to exposure to xenobiological hazard level 2." & vbCrLf
                            End If
                            tmp1 = DrawMod.RandyNumber.Next(0, CInt(Math.Ceiling(qty * 0.05)) + 1)
                            If nr > -1 Then
                                casualties += tmp1 * game.Data.SFTypeObj(sfType).Ratio
                            End If
                            If tmp1 > 0 Then
                                logText = logText & "-" & tmp1.ToString() & " " & sfName & " due to exposure to xenobiological hazard level 2." & vbCrLf
                            End If
                            qty -= tmp1
                        ElseIf bioLevel = 3 Then
                            sfBaseMor = CInt(0.6 * sfBaseMor)
                            sfMaxMor = CInt(0.6 * sfMaxMor)
                            If 40 < maxRdn Then
                                maxRdn = 40
                            End If
                            If nr > -1 Then
                                logText = logText & game.Data.SFTypeObj(sfType).Name & " has lower base morale and maximum readiness due to exposure to xenobiological hazard level 3." & vbCrLf
                            End If
                            tmp1 = DrawMod.RandyNumber.Next(CInt(Math.Ceiling(qty * 0.05)), CInt(Math.Ceiling(qty * 0.25)) + 1)
                            If nr > -1 Then
                                casualties += tmp1 * game.Data.SFTypeObj(sfType).Ratio
                            End If
                            If tmp1 > 0 Then
                                logText = logText & "-" & tmp1.ToString() & " " & sfName & " due to exposure to xenobiological hazard level 3." & vbCrLf
                            End If
                            qty -= tmp1
                        ElseIf bioLevel = 4 Then
                            sfBaseMor = CInt(0.3 * sfBaseMor)
                            sfMaxMor = CInt(0.3 * sfMaxMor)
                            If 20 < maxRdn Then
                                maxRdn = 20
                            End If
                            If nr > -1 Then
                                logText = logText & game.Data.SFTypeObj(sfType).Name & " has lower base morale and maximum readiness due to exposure to xenobiological hazard level 4." & vbCrLf
                            End If
                            tmp1 = DrawMod.RandyNumber.Next(CInt(Math.Ceiling(qty * 0.25)), CInt(Math.Ceiling(qty * 0.5)) + 1)
                            If nr > -1 Then
                                casualties += tmp1 * game.Data.SFTypeObj(sfType).Ratio
                            End If
                            If tmp1 > 0 Then
                                logText = logText & "-" & tmp1.ToString() & " " & sfName & " due to exposure to xenobiological hazard level 4." & vbCrLf
                            End If
                            qty -= tmp1
                        End If

                        ' Temperature bands run in steps of 10 below 0. Under −70 every man
                        ' dies and morale goes to 0; under −60, 75 percent die. The bands
                        ' under −50, −40, −30 and −20 cancel the loss when a small roll
                        ' exceeds the head count. Example: at −35 with 3 men, a Next(0, 10)
                        ' roll above 3 cancels the ceil(0.3) = 1 loss. The bands down to −10
                        ' and just below 0 only cut morale and maxRdn.
                        If tempLevel < -70 Then
                            sfBaseMor = CInt(0.0 * sfBaseMor)
                            sfMaxMor = CInt(0.0 * sfMaxMor)
                            If 0 < maxRdn Then
                                maxRdn = 0
                            End If
                            If nr > -1 Then
                                logText = logText & game.Data.SFTypeObj(sfType).Name & " has lower base morale and maximum readiness due to exposure to temperature hazard level 8." & vbCrLf
                            End If
                            ' The loss here is the whole quantity, so a real SF ends at 0 men and
                            ' is removed after the pass.
                            tmp1 = CInt(Math.Ceiling(qty * 1))
                            If nr > -1 Then
                                casualties += tmp1 * game.Data.SFTypeObj(sfType).Ratio
                            End If
                            If tmp1 > 0 Then
                                logText = logText & "-" & tmp1.ToString() & " " & sfName & " due to exposure to temperature hazard level 8." & vbCrLf
                            End If
                            qty -= tmp1
                        ElseIf tempLevel < -60 Then
                            sfBaseMor = CInt(0.15 * sfBaseMor)
                            sfMaxMor = CInt(0.15 * sfMaxMor)
                            If 15 < maxRdn Then
                                maxRdn = 15
                            End If
                            If nr > -1 Then
                                logText = logText & game.Data.SFTypeObj(sfType).Name & " has lower base morale and maximum readiness due to exposure to temperature hazard level 7." & vbCrLf
                            End If
                            ' Example: 10 men lose Ceiling(7.5) = 8.
                            tmp1 = CInt(Math.Ceiling(qty * 0.75))
                            If nr > -1 Then
                                casualties += tmp1 * game.Data.SFTypeObj(sfType).Ratio
                            End If
                            If tmp1 > 0 Then
                                logText = logText & "-" & tmp1.ToString() & " " & sfName & " due to exposure to temperature hazard level 7." & vbCrLf
                            End If
                            qty -= tmp1
                        ElseIf tempLevel < -50 Then
                            sfBaseMor = CInt(0.3 * sfBaseMor)
                            sfMaxMor = CInt(0.3 * sfMaxMor)
                            If 30 < maxRdn Then
                                maxRdn = 30
                            End If
                            If nr > -1 Then
                                logText = logText & game.Data.SFTypeObj(sfType).Name & " has lower base morale and maximum readiness due to exposure to temperature hazard level 6." & vbCrLf
                            End If
                            tmp1 = CInt(Math.Ceiling(qty * 0.5))
                            ' Next(0, 2) returns 0 or 1, which never exceeds a head count of 1 or
                            ' more, so any group with men takes this loss.
                            If DrawMod.RandyNumber.Next(0, 2) > qty Then
                                tmp1 = 0
                            End If
                            If nr > -1 Then
                                casualties += tmp1 * game.Data.SFTypeObj(sfType).Ratio
                            End If
                            If tmp1 > 0 Then
                                logText = logText & "-" & tmp1.ToString() & " " & sfName & " due to exposure to temperature hazard level 6." & vbCrLf
                            End If
                            qty -= tmp1
                        ElseIf tempLevel < -40 Then
                            sfBaseMor = CInt(0.45 * sfBaseMor)
                            sfMaxMor = CInt(0.45 * sfMaxMor)
                            If 45 < maxRdn Then
                                maxRdn = 45
                            End If
                            If nr > -1 Then
                                logText = logText & game.Data.SFTypeObj(sfType).Name & " has lower base morale and maximum readiness due to exposure to temperature hazard level 5." & vbCrLf
                            End If
                            tmp1 = CInt(Math.Ceiling(qty * 0.25))
                            ' Next(0, 4) returns 0 to 3. Two men lose one man on 3 draws in 4, and
                            ' a single man on 2 draws in 4.
                            If DrawMod.RandyNumber.Next(0, 4) > qty Then
                                tmp1 = 0
                            End If
                            If nr > -1 Then
                                casualties += tmp1 * game.Data.SFTypeObj(sfType).Ratio
                            End If
                            If tmp1 > 0 Then
                                logText = logText & "-" & tmp1.ToString() & " " & sfName & " due to exposure to temperature hazard level 5." & vbCrLf
                            End If
                            qty -= tmp1
                        ElseIf tempLevel < -30 Then
                            sfBaseMor = CInt(0.6 * sfBaseMor)
                            sfMaxMor = CInt(0.6 * sfMaxMor)
                            If 60 < maxRdn Then
                                maxRdn = 60
                            End If
                            If nr > -1 Then
                                logText = logText & game.Data.SFTypeObj(sfType).Name & " has lower base morale and maximum readiness due to exposure to temperature hazard level 4." & vbCrLf
                            End If
                            tmp1 = CInt(Math.Ceiling(qty * 0.1))
                            If DrawMod.RandyNumber.Next(0, 10) > qty Then
                                tmp1 = 0
                            End If
                            If nr > -1 Then
                                casualties += tmp1 * game.Data.SFTypeObj(sfType).Ratio
                            End If
                            If tmp1 > 0 Then
                                logText = logText & "-" & tmp1.ToString() & " " & sfName & " due to exposure to temperature hazard level 4." & vbCrLf
                            End If
                            qty -= tmp1
                        ElseIf tempLevel < -20 Then
                            sfBaseMor = CInt(0.7 * sfBaseMor)
                            sfMaxMor = CInt(0.7 * sfMaxMor)
                            If 70 < maxRdn Then
                                maxRdn = 70
                            End If
                            If nr > -1 Then
                                logText = logText & game.Data.SFTypeObj(sfType).Name & " has lower base morale and maximum readiness due to exposure to temperature hazard level 3." & vbCrLf
                            End If
                            tmp1 = CInt(Math.Ceiling(qty * 0.05))
                            ' Next(0, 20) returns 0 to 19: 5 men lose Ceiling(0.25) = 1 only on
                            ' draws of 5 or less, 6 times in 20.
                            If DrawMod.RandyNumber.Next(0, 20) > qty Then
                                tmp1 = 0
                            End If
                            If nr > -1 Then
                                casualties += tmp1 * game.Data.SFTypeObj(sfType).Ratio
                            End If
                            If tmp1 > 0 Then
                                logText = logText & "-" & tmp1.ToString() & " " & sfName & " due to exposure to temperature hazard level 3." & vbCrLf
                            End If
                            qty -= tmp1
                        ElseIf tempLevel < -10 Then
                            sfBaseMor = CInt(0.8 * sfBaseMor)
                            sfMaxMor = CInt(0.8 * sfMaxMor)
                            If 80 < maxRdn Then
                                maxRdn = 80
                            End If
                            If nr > -1 Then
                                logText = logText & game.Data.SFTypeObj(sfType).Name & " has lower base morale and maximum readiness due to exposure to temperature hazard level 2." & vbCrLf
                            End If
                            tmp1 = CInt(Math.Ceiling(qty * 0))
                            If nr > -1 Then
                                casualties += tmp1 * game.Data.SFTypeObj(sfType).Ratio
                            End If
                            If tmp1 > 0 Then
                                logText = logText & "-" & tmp1.ToString() & " " & sfName & " due to exposure to temperature hazard level 2." & vbCrLf
                            End If
                            qty -= tmp1
                        ElseIf tempLevel < 0 Then
                            sfBaseMor = CInt(0.9 * sfBaseMor)
                            sfMaxMor = CInt(0.9 * sfMaxMor)
                            If 90 < maxRdn Then
                                maxRdn = 90
                            End If
                            If nr > -1 Then
                                logText = logText & game.Data.SFTypeObj(sfType).Name & " has lower base morale and maximum readiness due to exposure to temperature hazard level 1." & vbCrLf
                            End If
                            tmp1 = CInt(Math.Ceiling(qty * 0))
                            If nr > -1 Then
                                casualties += tmp1 * game.Data.SFTypeObj(sfType).Ratio
                            End If
                            If tmp1 > 0 Then
                                logText = logText & "-" & tmp1.ToString() & " " & sfName & " due to exposure to temperature hazard level 1." & vbCrLf
                            End If
                            qty -= tmp1
                        End If

                        ' Theater-2 SFs need airbase points on the hex covering the summed
                        ' power of all theater-2 SFs there (√var22 × quantity each). With less
                        ' than full coverage, airFactor becomes 50 + coverage / 2. maxRdn is
                        ' then either scaled by coverage (SFTypeVar 18 above 0) or set to 80 +
                        ' 20 × coverage%, never below 10. Example: 60 points for power 120
                        ' gives 50 percent coverage and airFactor 75. AI regimes skip this.
                        airFactor = 100
                        If Helper_AirEnabled() AndAlso game.Data.SFTypeObj(sfType).Theater = 2 Then
                            ' tmp1 holds the airbase points variable index here. tmp2 to tmp6 are
                            ' reused inside this block as unit, SF, type, power and point values.
                            tmp1 = DrawMod.TGame.Data.FindLibVar("airbasePoints", dataLib)
                            airPower = 0
                            ' Power is summed over every unit listed on the hex, whatever its
                            ' regime, and over all their theater-2 SFs. The floor of √var22 is
                            ' taken before multiplying by the men, so var22 of 10 gives 3 per man.
                            For hexUnitNr = 0 To game.Data.MapObj(0).HexObj(game.Data.UnitObj(unitNr).X, game.Data.UnitObj(unitNr).Y).UnitCounter
                                tmp2 = game.Data.MapObj(0).HexObj(game.Data.UnitObj(unitNr).X, game.Data.UnitObj(unitNr).Y).UnitList(hexUnitNr)
                                For nr3 = 0 To game.Data.UnitObj(tmp2).SFCount
                                    tmp3 = game.Data.UnitObj(tmp2).SFList(nr3)
                                    tmp4 = game.Data.SFObj(tmp3).Type
                                    If game.Data.SFTypeObj(tmp4).Theater = 2 Then
                                        tmp5 = game.Data.SFTypeObj(tmp4).SFTypeVar(22)
                                        airPower += CInt(Math.Floor(Math.Sqrt(tmp5)) * game.Data.SFObj(tmp3).Qty)
                                    End If
                                Next
                            Next
                            If airPower > 0 Then
                                tmp6 = game.Data.MapObj(0).HexObj(game.Data.UnitObj(unitNr).X, game.Data.UnitObj(unitNr).Y).GetHexLibVarValue(tmp1)
                                ' Points strictly above the power, or an AI regime, leave
                                ' readiness and airFactor untouched at 100. Points exactly equal
                                ' to the power fall into the coverage branch at 100 percent.
                                If tmp6 > airPower Or game.Data.RegimeObj(game.Data.Turn).AI Then
                                    tmp6 = tmp6
                                    airFactor = 100
                                Else
                                    tmp2 = CInt(tmp6 * 100 / airPower)
                                    If tmp2 > 100 Then
                                        tmp2 = 100
                                    End If
                                    If game.Data.SFTypeObj(sfType).SFTypeVar(18) > 0 Then
                                        maxRdn = CInt(maxRdn * tmp2 / 100)
                                        airFactor = 50 + CInt(tmp2 / 2)
                                    Else
                                        maxRdn = 80 + CInt(20 * tmp2 / 100)
                                        airFactor = 50 + CInt(tmp2 / 2)
                                    End If
                                    If maxRdn < 10 Then
                                        maxRdn = 10
                                    End If
                                    If airFactor < 50 Then
                                        airFactor = 50
                                    End If
                                End If
                            End If
                        End If

                        ' Pseudo-SF losses are split between the groups. With both present,
                        ' recruits lose their proportional share and colonists the rest.
                        ' Example: 60 recruits and 40 colonists going from 100 to 80 means
                        ' recruits lose 12 and colonists 8.
                        If nr = -1 And startQty > 0 And qty < startQty Then
                            recruits = game.Data.UnitObj(unitNr).items.list.FindWeight(9, -1, -1, -1, -1, -1)
                            colonists = game.Data.UnitObj(unitNr).items.list.FindWeight(12, -1, -1, -1, -1, -1)
                            keptRatio = CSng(qty / startQty)
                            lostQty = startQty - qty
                            If recruits > 0 And colonists = 0 Then
                                recruits -= lostQty
                            ElseIf colonists > 0 And recruits = 0 Then
                                colonists -= lostQty
                            ElseIf recruits > 0 And colonists > 0 Then
                                ' recruitLoss is what recruits lose at the kept ratio. Colonists
                                ' take whatever is left of the total loss.
                                recruitLoss = recruits - CInt(recruits * keptRatio)
                                If recruitLoss > lostQty Then
                                    recruitLoss = lostQty
                                End If
                                recruits -= recruitLoss
                                lostQty -= recruitLoss
                                colonists -= lostQty
                            End If
                            If recruits < 0 Then
                                recruits = 0
                            End If
                            If colonists < 0 Then
                                colonists = 0
                            End If
                            tmp1 = game.Data.UnitObj(unitNr).items.list.FindNr(9, -1, -1, -1, -1, -1)
                            If tmp1 > -1 Then
                                game.Data.UnitObj(unitNr).items.list.Weight(tmp1) = recruits
                            End If
                            tmp1 = game.Data.UnitObj(unitNr).items.list.FindNr(12, -1, -1, -1, -1, -1)
                            If tmp1 > -1 Then
                                game.Data.UnitObj(unitNr).items.list.Weight(tmp1) = colonists
                            End If
                        End If

                        ' The hazard-reduced quantity is stored here, before training.
                        If nr > -1 Then
                            ' Stat 84 collects hazard casualties in men × SF type ratio for the
                            ' exposure log.
                            statList.AddWeight(84, casualties, 0, 0, 0, 0, 0, True, False, False)
                            game.Data.SFObj(sfNr).Qty = qty
                            ' trainingBonus is a percent chance of repeating the base gain.
                            ' Next(0, 100) < trainingBonus passes exactly trainingBonus times in
                            ' 100.
                            trainingBonus = CInt(Val(game.Data.StringListObj(regimeVarList).GetData2(0, regimeId, 1, "trainingBonus", 2)))
                            statList.AddWeight(63, qty * xp, 0, 0, 0, 0, 0, True, False, False)
                            ' XP grows only below xpLimit. The steps are: 4 + xpGainBase; +1
                            ' with a dynasty asset; a trainingBonus percent chance of the same
                            ' gain again; OHQ var 36 percent of the first gain; then commander
                            ' skill bonuses. The total is capped at the limit. XP already
                            ' above the limit is not lowered. Stats 63–68 record the average
                            ' after each step.
                            If xp < xpLimit Then
                                ' Example: xpGainBase 5 gives 9 XP. With OHQ var 36 at 50, a
                                ' further CInt(4.5) = 4 is added, and a limit of 30 cuts XP 25 +
                                ' 13 = 38 back to 30, before any skill bonus.
                                xpGain = 4 + xpGainBase
                                xp += xpGain
                                tmp2 = xpGain
                                statList.AddWeight(64, qty * xp, 0, 0, 0, 0, 0, True, False, False)
                                If governorLed Then
                                    If dynastyAsset Then
                                        xp += 1
                                    End If
                                End If
                                If DrawMod.RandyNumber.Next(0, 100) < trainingBonus Then
                                    xpGain = 4 + xpGainBase
                                    xp += xpGain
                                End If
                                statList.AddWeight(65, qty * xp, 0, 0, 0, 0, 0, True, False, False)
                                If ohqHis > -1 Then
                                    tmp3 = game.Data.HistoricalUnitObj(ohqHis).GiveHisVarValue(36)
                                    If tmp3 <> 0 Then
                                        ' The OHQ var 36 share is taken from the first gain only,
                                        ' not from the trainingBonus repeat or the dynasty point.
                                        xpGain = CInt(tmp2 * tmp3 / 100)
                                        xp += xpGain
                                    End If
                                End If
                                statList.AddWeight(66, qty * xp, 0, 0, 0, 0, 0, True, False, False)
                                xpBonus = 0
                                ' The skill depends on unit group: 0 uses 33, 1 or 6 uses 32,
                                ' 2 or 3 uses 31. Each gives (roll − 100) / 10 + 1, but only
                                ' for rolls above 200. Skills 36 and 37 add (roll − 100) / 20
                                ' + 1 for any roll above 100. Examples: 250 gives 16; 140
                                ' gives 3.
                                If ohqChar > -1 And game.Data.SFTypeObj(sfType).Theater = 0 Then
                                    If game.Data.SFTypeObj(sfType).UnitGroup = 0 Then
                                        tmp5 = Helper_Cache_CheckHardcoded_SkillRoll(ohqChar, 33, True, 10, False)
                                        rollValue = tmp5
                                        If DrawMod.RandyNumber.Next(0, 100) <= hqPower Then
                                            tmp5 -= 100
                                            skillBonus = 0
                                            If tmp5 > 100 Then
                                                skillBonus = CInt(tmp5 / 10) + 1
                                                xpBonus += skillBonus
                                            End If
                                            SkillLog(ohqChar, 33, rollValue, "XP Bonus", skillBonus, 1, unitId, sfNr, "%")
                                        End If
                                    ElseIf game.Data.SFTypeObj(sfType).UnitGroup = 1 Or game.Data.SFTypeObj(sfType).UnitGroup = 6 Then
                                        tmp5 = Helper_Cache_CheckHardcoded_SkillRoll(ohqChar, 32, True, 10, False)
                                        rollValue = tmp5
                                        If DrawMod.RandyNumber.Next(0, 100) <= hqPower Then
                                            tmp5 -= 100
                                            skillBonus = 0
                                            If tmp5 > 100 Then
                                                skillBonus = CInt(tmp5 / 10) + 1
                                                xpBonus += skillBonus
                                            End If
                                            SkillLog(ohqChar, 32, rollValue, "XP Bonus", skillBonus, 1, unitId, sfNr, "%")
                                        End If
                                    ElseIf game.Data.SFTypeObj(sfType).UnitGroup = 2 Or game.Data.SFTypeObj(sfType).UnitGroup = 3 Then
                                        tmp5 = Helper_Cache_CheckHardcoded_SkillRoll(ohqChar, 31, True, 10, False)
                                        rollValue = tmp5
                                        If DrawMod.RandyNumber.Next(0, 100) <= hqPower Then
                                            tmp5 -= 100
                                            skillBonus = 0
                                            If tmp5 > 100 Then
                                                skillBonus = CInt(tmp5 / 10) + 1
                                                xpBonus += skillBonus
                                            End If
                                            SkillLog(ohqChar, 31, rollValue, "XP Bonus", skillBonus, 1, unitId, sfNr, "%")
                                        End If
                                    End If
                                    tmp5 = Helper_Cache_CheckHardcoded_SkillRoll(ohqChar, 36, True, 10, False)
                                    rollValue = tmp5
                                    If DrawMod.RandyNumber.Next(0, 100) <= hqPower Then
                                        tmp5 -= 100
                                        skillBonus = 0
                                        If tmp5 > 0 Then
                                            skillBonus = CInt(tmp5 / 20) + 1
                                            xpBonus += skillBonus
                                        End If
                                        SkillLog(ohqChar, 36, rollValue, "XP Bonus", skillBonus, 1, unitId, sfNr, "%")
                                    End If
                                    tmp5 = Helper_Cache_CheckHardcoded_SkillRoll(ohqChar, 37, True, 10, False)
                                    rollValue = tmp5
                                    If DrawMod.RandyNumber.Next(0, 100) <= hqPower Then
                                        tmp5 -= 100
                                        skillBonus = 0
                                        If tmp5 > 0 Then
                                            skillBonus = CInt(tmp5 / 20) + 1
                                            xpBonus += skillBonus
                                        End If
                                        SkillLog(ohqChar, 37, rollValue, "XP Bonus", skillBonus, 1, unitId, sfNr, "%")
                                    End If
                                End If
                                ' xpBonus is added in whole points, and the limit cap comes after
                                ' it, so skill bonuses cannot push XP past xpLimit.
                                xp += xpBonus
                                statList.AddWeight(67, qty * xp, 0, 0, 0, 0, 0, True, False, False)
                                If xp > xpLimit Then
                                    xp = xpLimit
                                End If
                            Else
                                statList.AddWeight(64, qty * xp, 0, 0, 0, 0, 0, True, False, False)
                                statList.AddWeight(65, qty * xp, 0, 0, 0, 0, 0, True, False, False)
                                statList.AddWeight(66, qty * xp, 0, 0, 0, 0, 0, True, False, False)
                                statList.AddWeight(67, qty * xp, 0, 0, 0, 0, 0, True, False, False)
                            End If
                            statList.AddWeight(68, qty * xp, 0, 0, 0, 0, 0, True, False, False)
                            ' Stats 31, 41 and 42 record readiness and the two morale bounds as
                            ' they stand before recovery, each weighted by men.
                            statList.AddWeight(31, rdn * qty, 0, 0, 0, 0, 0, True, False, False)
                            statList.AddWeight(41, sfMaxMor * qty, 0, 0, 0, 0, 0, True, False, False)
                            statList.AddWeight(42, sfBaseMor * qty, 0, 0, 0, 0, 0, True, False, False)

                            rdnBonus = 0
                            ' rdnBonus adds (roll − 100) / 2 percent from OHQ skill 24 and SHQ
                            ' skill 18, for theater-0 SFs only.
                            If ohqChar > 0 And game.Data.SFTypeObj(sfType).Theater = 0 Then
                                tmp1 = Helper_Cache_CheckHardcoded_SkillRoll(ohqChar, 24, True, 10, False)
                                rollValue = tmp1
                                If DrawMod.RandyNumber.Next(0, 100) <= hqPower Then
                                    tmp1 -= 100
                                    skillBonus = 0
                                    If tmp1 > 0 Then
                                        ' Example: a roll of 160 gives CInt(60 / 2) = 30 percent.
                                        skillBonus = CInt(tmp1 / 2)
                                        rdnBonus += skillBonus
                                    End If
                                    SkillLog(ohqChar, 24, rollValue, "RDN Bonus", skillBonus, 1, unitId, sfNr, "%")
                                End If
                            End If
                            ' Stat 32 records the OHQ part alone; stat 33 records the sum after
                            ' the SHQ part is added.
                            statList.AddWeight(32, rdnBonus * qty, 0, 0, 0, 0, 0, True, False, False)
                            If shqChar > 0 And game.Data.SFTypeObj(sfType).Theater = 0 Then
                                tmp1 = Helper_Cache_CheckHardcoded_SkillRoll(shqChar, 18, True, 10, False)
                                rollValue = tmp1
                                If DrawMod.RandyNumber.Next(0, 100) <= hqPower Then
                                    tmp1 -= 100
                                    skillBonus = 0
                                    If tmp1 > 0 Then
                                        skillBonus = CInt(tmp1 / 2)
                                        rdnBonus += skillBonus
                                    End If
                                    SkillLog(shqChar, 18, rollValue, "RDN Bonus", skillBonus, 1, unitId, sfNr, "%")
                                End If
                            End If
                            statList.AddWeight(33, rdnBonus * qty, 0, 0, 0, 0, 0, True, False, False)
                            statList.AddWeight(43, mor * qty, 0, 0, 0, 0, 0, True, False, False)

                            ' Pay per man is soldierPay / 10, and the fractional remainder
                            ' becomes a chance of one more credit. Example: pay 7 for 13 men
                            ' gives 9.1, which rounds to 9. The exact total is 91, so the
                            ' remainder is 1, and a Next(0, 10) roll under 1 adds a credit.
                            ' Pay is only worked out for human regimes and for units that are
                            ' not governor-led.
                            If Not game.Data.RegimeObj(turn).AI AndAlso Not governorLed Then
                                tmp1 = CInt(soldierPay / 10 * qty)
                                tmp3 = soldierPay * qty
                                tmp4 = tmp3 - tmp1 * 10
                                If DrawMod.RandyNumber.Next(0, 10) < tmp4 Then
                                    tmp1 += 1
                                End If
                                ' tmp2 is the regime's current credits. It is read fresh for each
                                ' SF, so payments made for earlier SFs and units are already taken
                                ' off.
                                tmp2 = CInt(Val(game.Data.StringListObj(regimeVarList).GetData2(0, regimeId, 1, "credits", 2)))
                                ' His var 83 collects the pay owed this turn, and var 82
                                ' collects the pay actually handed out. Both were set to 0 at
                                ' the start of this unit's upkeep.
                                tmp5 = game.Data.HistoricalUnitObj(hisNr).GiveHisVarValue(83)
                                tmp5 += tmp1
                                game.Data.HistoricalUnitObj(hisNr).SetHisVarValue(83, tmp5)
                                redirected = False
                                ' The oligarchy redirect, the trait and law morale changes
                                ' below all sit inside this block. They only happen when
                                ' politics is enabled and the unit is owed at least 1 credit
                                ' this turn.
                                If Helper_PolticsEnabled() AndAlso tmp1 > 0 Then
                                    ' Trait 100902 on the OHQ character enables the redirect. A
                                    ' regime oligarchyScore of 0 or below turns it off.
                                    If game.Data.StringListObj(charTraitList).FindRow2(0, ohqChar, 1, 100902) > -1 Then
                                        oligarchyScore = CInt(Val(game.Data.StringListObj(regimeVarList).GetData2(0, regimeId, 1, "oligarchyScore", 2)))
                                        If oligarchyScore > 0 Then
                                            charStat49 = CInt(Val(game.Data.StringListObj(characterList).GetData(0, ohqChar, 49)))
                                            ' The redirected share is pay × 0.75 ×
                                            ' oligarchyScore% × (10 + character column 49) /
                                            ' 110. Example: pay 20, oligarchyScore 40 and column
                                            ' 49 at 100 give 20 × 0.3 × 1 = 6 credits. Morale
                                            ' then scales by 1 − 0.2 × 6 / 20 = 0.94, but only
                                            ' when part of the pay is left after the redirect.
                                            redirectedCredits = CInt(tmp1 * (0.75 * oligarchyScore / 100) * (10 + charStat49) / 110)
                                            If redirectedCredits > 0 Then
                                                ' Columns 40 and 41 of the character row both grow
                                                ' by the redirected amount.
                                                charStat40 = CInt(Val(game.Data.StringListObj(characterList).GetData(0, ohqChar, 40)))
                                                charStat41 = CInt(Val(game.Data.StringListObj(characterList).GetData(0, ohqChar, 41)))
                                                charStat40 += redirectedCredits
                                                charStat41 += redirectedCredits
                                                ' The redirected credits are taken from the regime's
                                                ' credits even though the soldiers do not get them.
                                                ' redirected is set, so the normal payment further
                                                ' down is skipped.
                                                tmp2 -= redirectedCredits
                                                redirected = True
                                                game.Data.StringListObj(regimeVarList).SetData2(0, regimeId, 1, "credits", 2, tmp2, False)
                                                game.Data.StringListObj(characterList).SetData(0, ohqChar, 40, charStat40, False)
                                                game.Data.StringListObj(characterList).SetData(0, ohqChar, 41, charStat41, False)
                                                AddLeaderLog(ohqChar, "Redirected " & redirectedCredits.ToString() & " Credits from Soldiers' salaries to discretionary projects.")
                                                ' morFactor is computed from the full pay before the
                                                ' redirect is taken off it.
                                                morFactor = CSng(1 - 0.2 * redirectedCredits / tmp1)
                                                tmp1 -= redirectedCredits
                                                If tmp1 > 0 Then
                                                    tmp5 = game.Data.HistoricalUnitObj(hisNr).GiveHisVarValue(82)
                                                    tmp5 += tmp1
                                                    game.Data.HistoricalUnitObj(hisNr).SetHisVarValue(82, tmp5)
                                                    tmp2 -= tmp1
                                                    game.Data.StringListObj(regimeVarList).SetData2(0, regimeId, 1, "credits", 2, tmp2, False)
                                                    tmp6 = zoneMatrix.Value(game.Data.UnitObj(unitNr).X, game.Data.UnitObj(unitNr).Y)
                                                    tmp6 = game.Data.StringListObj(zoneList).FindRow(0, tmp6)
                                                    If tmp6 > -1 Then
                                                        zoneSpending(tmp6) = zoneSpending(tmp6) + tmp1
                                                    End If
                                                    mor = CInt(mor * morFactor)
                                                End If
                                            End If
                                        End If
                                    End If
                                    ' Trait 100960 takes 3 morale; otherwise trait 100959
                                    ' takes 1. After that, laws 106 and 203 each take 1 and
                                    ' laws 316 and 110 each add 1. Every step clamps morale to
                                    ' 0..100.
                                    If game.Data.StringListObj(charTraitList).FindRow2(0, ohqChar, 1, 100960) > -1 Then
                                        mor -= 3
                                        If 0 > mor Then
                                            mor = 0
                                        End If
                                        AddLeaderLog(ohqChar, "Sadist governor causes troops morale to drop with -3.")
                                    ElseIf game.Data.StringListObj(charTraitList).FindRow2(0, ohqChar, 1, 100959) > -1 Then
                                        mor -= 1
                                        If 0 > mor Then
                                            mor = 0
                                        End If
                                        AddLeaderLog(ohqChar, "Tyrant governor causes troops morale to drop with -1.")
                                    End If
                                    If game.EventRelatedObj.Helper_HasLaw(106, regimeId) Then
                                        mor -= 1
                                        If 0 > mor Then
                                            mor = 0
                                        End If
                                    End If
                                    If game.EventRelatedObj.Helper_HasLaw(203, regimeId) Then
                                        mor -= 1
                                        If 0 > mor Then
                                            mor = 0
                                        End If
                                    End If
                                    If game.EventRelatedObj.Helper_HasLaw(316, regimeId) Then
                                        mor += 1
                                        If mor > 100 Then
                                            mor = 100
                                        End If
                                    End If
                                    If game.EventRelatedObj.Helper_HasLaw(110, regimeId) Then
                                        mor += 1
                                        If mor > 100 Then
                                            mor = 100
                                        End If
                                    End If
                                End If
                                ' Without a redirect, pay goes out only when the treasury
                                ' credits exceed the amount due. Otherwise nothing is paid and
                                ' morale drops to 80 percent. Paid credits also count as
                                ' spending in the zone row the unit stands in.
                                If Not redirected Then
                                    ' Credits equal to the amount owed count as too few: nothing
                                    ' is paid, and morale falls to 80 percent, so 50 becomes 40.
                                    If tmp2 > tmp1 Then
                                        tmp5 = game.Data.HistoricalUnitObj(hisNr).GiveHisVarValue(82)
                                        tmp5 += tmp1
                                        game.Data.HistoricalUnitObj(hisNr).SetHisVarValue(82, tmp5)
                                        tmp2 -= tmp1
                                        game.Data.StringListObj(regimeVarList).SetData2(0, regimeId, 1, "credits", 2, tmp2, False)
                                        tmp6 = zoneMatrix.Value(game.Data.UnitObj(unitNr).X, game.Data.UnitObj(unitNr).Y)
                                        tmp6 = game.Data.StringListObj(zoneList).FindRow(0, tmp6)
                                        If tmp6 > -1 Then
                                            ' zoneSpending is indexed by the zone's row in
                                            ' zoneList (from FindRow), not by zone id.
                                            zoneSpending(tmp6) = zoneSpending(tmp6) + tmp1
                                        End If
                                    Else
                                        mor = CInt(mor * 0.8)
                                    End If
                                End If
                            End If

                            ' AI help by aiLevel 10, 20 or 30 and up. Morale under 30 gains 2,
                            ' 4 or 6. Under 50 it gains 1, 2 or 3. Under 70 it gains the same
                            ' on a roll above 66. Level 0 gets nothing.
                            If game.Data.RegimeObj(game.Data.Turn).AI Then
                                If mor < 30 Then
                                    If aiLevel = 10 Then
                                        mor += 2
                                    End If
                                    If aiLevel = 20 Then
                                        mor += 4
                                    End If
                                    If aiLevel >= 30 Then
                                        mor += 6
                                    End If
                                ElseIf mor < 50 Then
                                    If aiLevel = 10 Then
                                        mor += 1
                                    End If
                                    If aiLevel = 20 Then
                                        mor += 2
                                    End If
                                    If aiLevel >= 30 Then
                                        mor += 3
                                    End If
                                ElseIf mor < 70 And DrawMod.RandyNumber.Next(0, 100) > 66 Then
                                    If aiLevel = 10 Then
                                        mor += 1
                                    End If
                                    If aiLevel = 20 Then
                                        mor += 2
                                    End If
                                    If aiLevel >= 30 Then
                                        mor += 3
                                    End If
                                End If
                            End If
                            statList.AddWeight(48, mor * qty, 0, 0, 0, 0, 0, True, False, False)

                            immune = False
                            If sfPeopleClass = immuneClass Then
                                immune = True
                            End If
                            qtyBefore = qty
                            ' Morale and readiness recovery depend on hunger. Units of the
                            ' immune people class always take this well-fed branch. Morale
                            ' above sfMaxMor decays by 2 but not below sfMaxMor (85 with a
                            ' maximum of 70 becomes 83). Morale below sfBaseMor rises toward
                            ' it. Anything in between is left alone.
                            If hunger = 0 Or immune Then
                                If mor > sfMaxMor Then
                                    tmp5 = mor
                                    mor -= 2
                                    If mor < sfMaxMor Then
                                        mor = sfMaxMor
                                    End If
                                    statList.AddWeight(44, mor * qty, 0, 0, 0, 0, 0, True, False, False)
                                    statList.AddWeight(45, mor * qty, 0, 0, 0, 0, 0, True, False, False)
                                    statList.AddWeight(46, mor * qty, 0, 0, 0, 0, 0, True, False, False)
                                ElseIf mor < sfBaseMor Then
                                    ' The morale gain is 3 plus morGain. A zero or negative
                                    ' OHQ var 34 shrinks it by that percent. A successful
                                    ' skill 3 roll multiplies it by the roll / 100, rounded
                                    ' (gain 5 at roll 250: CInt(2.5) = 2, so 10). The result
                                    ' never lifts morale past sfBaseMor.
                                    tmp2 = 3 + morGain
                                    statList.AddWeight(44, (mor + tmp2) * qty, 0, 0, 0, 0, 0, True, False, False)
                                    tmp5 = tmp2
                                    If ohqHis > -1 Then
                                        tmp3 = game.Data.HistoricalUnitObj(ohqHis).GiveHisVarValue(34)
                                        ' Var 34 only acts at 0 or below: at −50 a gain of 6
                                        ' becomes 3.
                                        If tmp3 <= 0 Then
                                            tmp2 = CInt(tmp2 * (100 + tmp3) / 100)
                                        End If
                                    End If
                                    statList.AddWeight(45, (mor + tmp2) * qty, 0, 0, 0, 0, 0, True, False, False)
                                    tmp5 = tmp2
                                    tmp1 = 100
                                    If ohqChar > 0 Then
                                        tmp1 = Helper_Cache_CheckHardcoded_SkillRoll(ohqChar, 3, True, 10, False)
                                        rollValue = tmp1
                                        If DrawMod.RandyNumber.Next(0, 100) <= hqPower Then
                                            skillBonus = 0
                                            If tmp1 > 100 Then
                                                ' CInt rounds the multiplier first, so rolls from
                                                ' 101 to 149 leave the gain unchanged and rolls from
                                                ' 150 to 250 double it.
                                                skillBonus = tmp2 * CInt(tmp1 / 100)
                                                tmp2 = skillBonus
                                            Else
                                                tmp1 = 100
                                            End If
                                            SkillLog(ohqChar, 3, rollValue, "MOR Bonus", skillBonus, 1, unitId, sfNr, "")
                                        End If
                                    End If
                                    statList.AddWeight(46, (mor + tmp2) * qty, 0, 0, 0, 0, 0, True, False, False)
                                    mor += tmp2
                                    If mor > sfBaseMor Then
                                        mor = sfBaseMor
                                    End If
                                Else
                                    statList.AddWeight(44, mor * qty, 0, 0, 0, 0, 0, True, False, False)
                                    statList.AddWeight(45, mor * qty, 0, 0, 0, 0, 0, True, False, False)
                                    statList.AddWeight(46, mor * qty, 0, 0, 0, 0, 0, True, False, False)
                                End If
                                ' Readiness gains 20 scaled by airFactor, plus rdnBonus
                                ' percent of that. Example: airFactor 100 and rdnBonus 30 give
                                ' +20 and +6.
                                rdn += CInt(20 * airFactor / 100)
                                rdn += CInt(CInt(20 * airFactor / 100) * rdnBonus / 100)
                            ElseIf hunger <= 100 And Not immune Then
                                ' Hunger 1 to 100: morale loses a random 0 to 10 percent, rounded
                                ' up, and readiness still rises. Example: hunger 60 with airFactor
                                ' 100 gives 10 + 6 = 16, and rdnBonus 30 adds CInt(3) = 3.
                                tmp1 = CInt(Math.Ceiling(mor * DrawMod.RandyNumber.Next(0, 11) / 100))
                                mor -= tmp1
                                statList.AddWeight(44, mor * qty, 0, 0, 0, 0, 0, True, False, False)
                                statList.AddWeight(45, mor * qty, 0, 0, 0, 0, 0, True, False, False)
                                statList.AddWeight(46, mor * qty, 0, 0, 0, 0, 0, True, False, False)
                                rdn += CInt(10 * airFactor / 100)
                                rdn += CInt(CInt(hunger / 10) * airFactor / 100)
                                rdn += CInt(10 * airFactor / 100 * rdnBonus / 100)
                            ElseIf hunger <= 200 And Not immune Then
                                ' Hunger 101 to 200: morale takes two such cuts. Readiness above
                                ' 60 loses a tenth, rounded up, but not below 60, while readiness
                                ' at or below 60 recovers only up to 60. Up to a tenth of the men,
                                ' rounded up, may die: 25 men lose 0 to 3.
                                tmp1 = CInt(Math.Ceiling(mor * DrawMod.RandyNumber.Next(0, 11) / 100))
                                mor -= tmp1
                                tmp1 = CInt(Math.Ceiling(mor * DrawMod.RandyNumber.Next(0, 11) / 100))
                                mor -= tmp1
                                statList.AddWeight(44, mor * qty, 0, 0, 0, 0, 0, True, False, False)
                                statList.AddWeight(45, mor * qty, 0, 0, 0, 0, 0, True, False, False)
                                statList.AddWeight(46, mor * qty, 0, 0, 0, 0, 0, True, False, False)
                                statList.AddWeight(44, tmp1 * qty, 0, 0, 0, 0, 0, True, False, False)
                                If rdn > 60 Then
                                    tmp1 = CInt(Math.Ceiling(rdn * 0.1))
                                    rdn -= tmp1
                                    If rdn < 60 Then
                                        rdn = 60
                                    End If
                                Else
                                    rdn += CInt(5 * airFactor / 100)
                                    rdn += CInt(CInt(5 * airFactor / 100) * rdnBonus / 100)
                                    rdn += CInt((hunger - 100) / 20)
                                    If rdn > 60 Then
                                        rdn = 60
                                    End If
                                End If
                                qty -= DrawMod.RandyNumber.Next(0, CInt(Math.Ceiling(qty / 10)) + 1)
                            ElseIf Not immune Then
                                ' Hunger above 200: morale takes three cuts. Readiness above 30
                                ' loses a fifth, rounded up, but not below 30; at or below 30 it
                                ' only gains its bonus share, capped at 30. Up to a fifth of the
                                ' men may die: 12 men lose 0 to 3.
                                tmp1 = CInt(Math.Ceiling(mor * DrawMod.RandyNumber.Next(0, 11) / 100))
                                mor -= tmp1
                                tmp1 = CInt(Math.Ceiling(mor * DrawMod.RandyNumber.Next(0, 11) / 100))
                                mor -= tmp1
                                tmp1 = CInt(Math.Ceiling(mor * DrawMod.RandyNumber.Next(0, 11) / 100))
                                mor -= tmp1
                                statList.AddWeight(44, mor * qty, 0, 0, 0, 0, 0, True, False, False)
                                statList.AddWeight(45, mor * qty, 0, 0, 0, 0, 0, True, False, False)
                                statList.AddWeight(46, mor * qty, 0, 0, 0, 0, 0, True, False, False)
                                If rdn > 30 Then
                                    tmp1 = CInt(Math.Ceiling(rdn * 0.2))
                                    rdn -= tmp1
                                    If rdn < 30 Then
                                        rdn = 30
                                    End If
                                Else
                                    rdn += CInt(CInt((hunger - 100) / 20) * rdnBonus / 100)
                                    If rdn > 30 Then
                                        rdn = 30
                                    End If
                                End If
                                qty -= DrawMod.RandyNumber.Next(0, CInt(Math.Ceiling(qty / 5)) + 1)
                            End If

                            ' The order matters. Readiness is capped at 100, then at the
                            ' hazard and air maxRdn, and only then scaled by OHQ var 29. That
                            ' modifier can therefore take readiness above maxRdn and above
                            ' 100.
                            If rdn > 100 Then
                                rdn = 100
                            End If
                            ' Stat 85 counts starvation losses in men × SF type ratio; hazard
                            ' losses went to stat 84 before.
                            statList.AddWeight(85, (qtyBefore - qty) * game.Data.SFTypeObj(sfType).Ratio, 0, 0, 0, 0, 0, True, False, False)
                            statList.AddWeight(34, rdn * qty, 0, 0, 0, 0, 0, True, False, False)
                            If rdn > maxRdn Then
                                rdn = maxRdn
                            End If
                            statList.AddWeight(35, rdn * qty, 0, 0, 0, 0, 0, True, False, False)
                            If mor > 100 Then
                                mor = 100
                            End If
                            statList.AddWeight(47, mor * qty, 0, 0, 0, 0, 0, True, False, False)
                            If ohqHis > -1 Then
                                tmp2 = rdn
                                tmp3 = game.Data.HistoricalUnitObj(ohqHis).GiveHisVarValue(29)
                                If tmp3 <> 0 Then
                                    tmp2 = CInt(tmp2 * (100 + tmp3) / 100)
                                End If
                                rdn = tmp2
                            End If
                            statList.AddWeight(36, rdn * qty, 0, 0, 0, 0, 0, True, False, False)
                            ' Immune people are forced to morale 100 after stat 47 was
                            ' recorded, so the logged value is the one from before.
                            If sfPeopleClass = immuneClass Then
                                mor = 100
                            End If
                            ' AP is readiness plus 20, capped at 100, then scaled by
                            ' fuelPercent. Example: readiness 70 gives 90, and 50 percent fuel
                            ' makes it 45. The commander AP bonus, OHQ vars 31–33 and feat 594
                            ' come after the cap and can push AP past 100.
                            sfAp = rdn + 20
                            If sfAp > 100 Then
                                sfAp = 100
                            End If
                            ' statQty adds the men left after starvation, so a unit whose SFs all
                            ' reached 0 ends with statQty 0 and gets the placeholder log rows.
                            statQty += qty
                            statList.AddWeight(21, sfAp * qty, 0, 0, 0, 0, 0, True, False, False)
                            sfAp = CInt(sfAp * fuelPercent / 100)
                            statList.AddWeight(22, sfAp * qty, 0, 0, 0, 0, 0, True, False, False)

                            ' The SF quantity was already stored after hazard losses, so this
                            ' difference covers starvation losses only.
                            tmp1 = qty - game.Data.SFObj(sfNr).Qty
                            ' Negative differences print with their own minus sign, so 3 men lost
                            ' log as −3.
                            If tmp1 < 0 Then
                                logText = logText & tmp1.ToString() & " " & game.Data.SFTypeObj(sfType).Name & " due to starvation. " & vbCrLf
                            End If
                            ' The stored quantity now includes starvation losses. An SF at 0 is
                            ' removed after the pass.
                            game.Data.SFObj(sfNr).Qty = qty
                            tmp1 = mor - game.Data.SFObj(sfNr).Mor
                            If tmp1 < 0 Then
                                logText = logText & tmp1.ToString() & " morale for " & game.Data.SFTypeObj(sfType).Name & "." & vbCrLf
                            End If
                            If tmp1 > 0 Then
                                logText = logText & "+" & tmp1.ToString() & " morale for " & game.Data.SFTypeObj(sfType).Name & "." & vbCrLf
                            End If
                            game.Data.SFObj(sfNr).Mor = mor
                            tmp1 = rdn - game.Data.SFObj(sfNr).Rdn
                            If tmp1 < 0 Then
                                logText = logText & tmp1.ToString() & " readiness for " & game.Data.SFTypeObj(sfType).Name & "." & vbCrLf
                            End If
                            If tmp1 > 0 Then
                                logText = logText & "+" & tmp1.ToString() & " readiness for " & game.Data.SFTypeObj(sfType).Name & "." & vbCrLf
                            End If
                            game.Data.SFObj(sfNr).Rdn = rdn
                            tmp1 = xp - game.Data.SFObj(sfNr).Xp
                            If tmp1 < 0 Then
                                logText = logText & tmp1.ToString() & " xp for " & game.Data.SFTypeObj(sfType).Name & "." & vbCrLf
                            End If
                            If tmp1 > 0 Then
                                logText = logText & "+" & tmp1.ToString() & " xp for " & game.Data.SFTypeObj(sfType).Name & "." & vbCrLf
                            End If
                            game.Data.SFObj(sfNr).Xp = xp

                            If apBonus > 0 Then
                                If governorLed Then
                                    tmp1 = tmp1
                                End If
                                ' Example: AP 80 with a 20 percent bonus becomes 96.
                                sfAp += CInt(sfAp * apBonus / 100)
                            End If
                            statList.AddWeight(23, sfAp * qty, 0, 0, 0, 0, 0, True, False, False)
                            If ohqHis > -1 Then
                                tmp3 = game.Data.HistoricalUnitObj(ohqHis).GiveHisVarValue(31)
                                ' OHQ vars 31, 32 and 33 each scale AP for one set of unit groups:
                                ' 0 and 4, 1 and 6, and 2 and 3. Only a nonzero value acts, and
                                ' −50 halves AP.
                                If Not (tmp3 = 0) And (sfUnitGroup = 0 Or sfUnitGroup = 4) Then
                                    tmp2 = sfAp
                                    tmp2 = CInt(tmp2 * (100 + tmp3) / 100)
                                    sfAp = tmp2
                                End If
                                tmp3 = game.Data.HistoricalUnitObj(ohqHis).GiveHisVarValue(32)
                                If Not (tmp3 = 0) And (sfUnitGroup = 1 Or sfUnitGroup = 6) Then
                                    tmp2 = sfAp
                                    tmp2 = CInt(tmp2 * (100 + tmp3) / 100)
                                    sfAp = tmp2
                                End If
                                tmp3 = game.Data.HistoricalUnitObj(ohqHis).GiveHisVarValue(33)
                                If Not (tmp3 = 0) And (sfUnitGroup = 2 Or sfUnitGroup = 3) Then
                                    tmp2 = sfAp
                                    tmp2 = CInt(tmp2 * (100 + tmp3) / 100)
                                    sfAp = tmp2
                                End If
                            End If
                            If game.EventRelatedObj.CheckHardHasRegimeFeat(regimeId, 594) > 0 Then
                                sfAp += 20
                            End If
                            statList.AddWeight(24, sfAp * qty, 0, 0, 0, 0, 0, True, False, False)
                            ' Type-8 units always end with 0 AP, after every bonus; stat 25
                            ' records this.
                            If hisNr > -1 AndAlso game.Data.HistoricalUnitObj(hisNr).Type = tHistUnitType.SHQ Then
                                sfAp = 0
                            End If
                            statList.AddWeight(25, sfAp * qty, 0, 0, 0, 0, 0, True, False, False)
                            game.Data.SFObj(sfNr).Ap = sfAp

                            ' With feat 583, each man of an SF with XP 20 or more rolls twice
                            ' for a +1 on the stat of the list-228 entry whose column 5
                            ' matches the SF type. At most one success per SF per turn. The
                            ' odds use XP − 15 with shrinking steps, capped at 30, so XP 45
                            ' gives 21. When 120 + 10 × column 4 minus the stored value is
                            ' above 40, the rolls are out of 200; from 1 to 40 they are out of
                            ' 300; at 0 or less there is no gain.
                            If game.EventRelatedObj.CheckHardHasRegimeFeat(regimeId, 583) > 0 AndAlso game.Data.SFObj(sfNr).Xp >= 20 Then
                                ' Lists 363 and 229 come from the SE_Data library rather than
                                ' dataLib. List 228 from dataLib links the SF type to an entry
                                ' whose row supplies column 4.
                                seList363 = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 363, 0, 0))
                                seList229 = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 229, 0, 0))
                                list228 = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(dataLib, 228, 0, 0))
                                ' tmp1 is the list-228 entry whose column 5 equals the SF type's
                                ' id, read from column 0. An SF type without such an entry gains
                                ' nothing.
                                tmp1 = CInt(Val(game.Data.StringListObj(list228).GetData(5, game.Data.SFTypeObj(game.Data.SFObj(sfNr).Type).Id, 0)))
                                If tmp1 > 0 Then
                                    tmp3 = CInt(Val(game.Data.StringListObj(seList229).GetData2(0, tmp1, 1, 7, 2)))
                                    stat363 = CInt(Val(game.Data.StringListObj(seList363).GetData2(0, tmp1, 1, 7, 2)))
                                    oldStat363 = stat363
                                    tmp4 = CInt(Val(game.Data.StringListObj(list228).GetData(0, tmp1, 4)))
                                    ' Example: column 4 at 2 gives tmp5 = 140. A stored value of
                                    ' 110 leaves 30, so the rolls are out of 300.
                                    tmp5 = 120 + tmp4 * 10
                                    tmp2 = game.Data.SFObj(sfNr).Qty
                                    For nr2 = 1 To tmp2
                                        tmp6 = tmp5 - tmp3
                                        ' The XP term does not change inside the loop, so every
                                        ' man rolls with the same odds. At 21 out of 200 twice,
                                        ' each man succeeds about once in 91 tries.
                                        tmp7 = game.Data.SFObj(sfNr).Xp - 15
                                        If tmp7 > 10 Then
                                            tmp7 = 10 + CInt((tmp7 - 10) * 0.8)
                                        End If
                                        If tmp7 > 15 Then
                                            tmp7 = 15 + CInt((tmp7 - 15) * 0.6)
                                        End If
                                        If tmp7 > 20 Then
                                            tmp7 = 20 + CInt((tmp7 - 20) * 0.4)
                                        End If
                                        If tmp7 > 25 Then
                                            tmp7 = 25 + CInt((tmp7 - 25) * 0.2)
                                        End If
                                        If tmp7 > 30 Then
                                            tmp7 = 30
                                        End If
                                        If tmp6 > 40 Then
                                            If DrawMod.RandyNumber.Next(0, 200) < tmp7 Then
                                                If DrawMod.RandyNumber.Next(0, 200) < tmp7 Then
                                                    tmp3 += 1
                                                    stat363 += 1
                                                    Exit For
                                                End If
                                            End If
                                        ElseIf tmp6 > 0 AndAlso DrawMod.RandyNumber.Next(0, 300) < tmp7 AndAlso DrawMod.RandyNumber.Next(0, 300) < tmp7 Then
                                            tmp3 += 1
                                            stat363 += 1
                                            Exit For
                                        End If
                                    Next
                                    ' Both values are written back even when no roll succeeded.
                                    game.Data.StringListObj(seList229).SetData2(0, tmp1, 1, 7, 2, tmp3, False)
                                    game.Data.StringListObj(seList363).SetData2(0, tmp1, 1, 7, 2, stat363, False)
                                End If
                            End If
                        End If
                    Next

                    ' The feat 586 ladder uses slots of power points / 8, rounded (20 gives
                    ' 2), and only runs while power exceeds the unit's feat count. Feat 40
                    ' comes once feat 39 reaches 2 × slots and 40 is absent. Feat 39 comes
                    ' once 38 reaches 3 × slots. Otherwise feat 38. Each grant needs two rolls
                    ' under avgXp.
                    If game.EventRelatedObj.CheckHardHasRegimeFeat(regimeId, 586) > 0 Then
                        ' tmp1 is the unit's absolute power points and tmp2 its current total feat
                        ' count. A unit must have more power points than feats to gain one.
                        tmp1 = game.HandyFunctionsObj.GetPowerPtsAbsolute(unitNr, False, True)
                        tmp2 = CheckHardcoded_UnitFeatCount(unitId, -1, False)
                        featCount40 = CheckHardcoded_UnitFeatCount(unitId, 40, False)
                        featCount39 = CheckHardcoded_UnitFeatCount(unitId, 39, False)
                        featCount38 = CheckHardcoded_UnitFeatCount(unitId, 38, False)
                        avgXp = game.HandyFunctionsObj.GetAverageXp(unitNr)
                        featSlots = CInt(1.0F * tmp1 / 8.0F)
                        ' CInt rounds half to even, so 20 points give 2 slots and 28 give 4.
                        If tmp1 > tmp2 And featSlots >= 1 Then
                            If featCount39 >= 2 * featSlots And featCount40 = 0 Then
                                ' Feat 40 needs both draws under avgXp. At avgXp 50 that is one in
                                ' three out of 150 and one in two out of 100, about 17 percent a
                                ' turn.
                                If DrawMod.RandyNumber.Next(0, 150) < avgXp And DrawMod.RandyNumber.Next(0, 100) < avgXp Then
                                    DrawMod.TGame.EventRelatedObj.ExecHardcodedSet(25, unitId, 40, 1, "", -1)
                                End If
                            ElseIf featCount38 >= 3 * featSlots And featCount39 < 2 * featSlots Then
                                If DrawMod.RandyNumber.Next(0, 100) < avgXp And DrawMod.RandyNumber.Next(0, 100) < avgXp Then
                                    DrawMod.TGame.EventRelatedObj.ExecHardcodedSet(25, unitId, 39, 1, "", -1)
                                End If
                            ElseIf featCount38 <= 3 * featSlots AndAlso (DrawMod.RandyNumber.Next(0, 50) < avgXp And DrawMod.RandyNumber.Next(0, 100) < avgXp) Then
                                DrawMod.TGame.EventRelatedObj.ExecHardcodedSet(25, unitId, 38, 1, "", -1)
                            End If
                        End If
                    End If

                    ' Governor units with dynasty asset 100937 climb the same ladder with
                    ' feats 112, 914 and 916, behind an extra Next(0, 100) roll of 33 or less.
                    If governorId > 0 AndAlso game.EventRelatedObj.Helper_HasDynastySSFasset(-1, 100937, governorId) > 0 Then
                        tmp1 = game.HandyFunctionsObj.GetPowerPtsAbsolute(unitNr, False, True)
                        tmp2 = CheckHardcoded_UnitFeatCount(unitId, -1, False)
                        featCount916 = CheckHardcoded_UnitFeatCount(unitId, 916, False)
                        featCount914 = CheckHardcoded_UnitFeatCount(unitId, 914, False)
                        featCount112 = CheckHardcoded_UnitFeatCount(unitId, 112, False)
                        avgXp2 = game.HandyFunctionsObj.GetAverageXp(unitNr)
                        featSlots2 = CInt(1.0F * tmp1 / 8.0F)
                        ' The extra gate passes on draws 0 to 33, 34 times in 100.
                        If DrawMod.RandyNumber.Next(0, 100) <= 33 AndAlso (tmp1 > tmp2 And featSlots2 >= 1) Then
                            If featCount914 >= 2 * featSlots2 And featCount916 = 0 Then
                                If DrawMod.RandyNumber.Next(0, 150) < avgXp2 And DrawMod.RandyNumber.Next(0, 100) < avgXp2 Then
                                    DrawMod.TGame.EventRelatedObj.ExecHardcodedSet(25, unitId, 916, 1, "", -1)
                                End If
                            ElseIf featCount112 >= 3 * featSlots2 And featCount914 < 2 * featSlots2 Then
                                If DrawMod.RandyNumber.Next(0, 100) < avgXp2 And DrawMod.RandyNumber.Next(0, 100) < avgXp2 Then
                                    DrawMod.TGame.EventRelatedObj.ExecHardcodedSet(25, unitId, 914, 1, "", -1)
                                End If
                            ElseIf featCount112 <= 3 * featSlots2 AndAlso (DrawMod.RandyNumber.Next(0, 50) < avgXp2 And DrawMod.RandyNumber.Next(0, 100) < avgXp2) Then
                                DrawMod.TGame.EventRelatedObj.ExecHardcodedSet(25, unitId, 112, 1, "", -1)
                            End If
                        End If
                    End If

                    ' Law 302 grants feat 25 once, within the same slot limit, on a roll under
                    ' 10 and a second roll under avgXp.
                    If game.EventRelatedObj.Helper_HasLaw(302, regimeId) Then
                        tmp1 = game.HandyFunctionsObj.GetPowerPtsAbsolute(unitNr, False, True)
                        tmp2 = CheckHardcoded_UnitFeatCount(unitId, -1, False)
                        featCount25 = CheckHardcoded_UnitFeatCount(unitId, 25, False)
                        avgXp3 = game.HandyFunctionsObj.GetAverageXp(unitNr)
                        featSlots3 = CInt(1.0F * tmp1 / 8.0F)
                        ' Example: avgXp 40 gives 10 percent × 40 percent, about 4 percent a turn.
                        If (tmp1 > tmp2 And featSlots3 >= 1) AndAlso featCount25 = 0 AndAlso (DrawMod.RandyNumber.Next(0, 100) < 10 And DrawMod.RandyNumber.Next(0, 100) < avgXp3) Then
                            DrawMod.TGame.EventRelatedObj.ExecHardcodedSet(25, unitId, 25, 1, "", -1)
                        End If
                    End If

                    ' Stats are summed as value × men and divided by statQty to log per-man
                    ' averages; 61 and 62 are logged as stored. AI regimes get no log.
                    If statQty > 0 And Not game.Data.RegimeObj(turn).AI Then
                        ' Each logged value is the men-weighted sum over real SFs divided by
                        ' statQty and rounded with CInt. Rows are added in key order, except that
                        ' 36 comes before 35.
                        tmp1 = CInt(statList.FindWeight(21, -1, -1, -1, -1, -1) / statQty)
                        infoText = "Core AP from RDN = " & tmp1.ToString()
                        game.Data.StringListObj(unitLogList).AddRowWithDataFast(regimeId.ToString(), unitId.ToString(), (21).ToString(), infoText, tmp1.ToString())
                        tmp1 = CInt(statList.FindWeight(22, -1, -1, -1, -1, -1) / statQty)
                        infoText = "AP after Oil Modifier = " & tmp1.ToString()
                        game.Data.StringListObj(unitLogList).AddRowWithDataFast(regimeId.ToString(), unitId.ToString(), (22).ToString(), infoText, tmp1.ToString())
                        tmp1 = CInt(statList.FindWeight(23, -1, -1, -1, -1, -1) / statQty)
                        infoText = "AP after OHQ Skill Mod = " & tmp1.ToString()
                        game.Data.StringListObj(unitLogList).AddRowWithDataFast(regimeId.ToString(), unitId.ToString(), (23).ToString(), infoText, tmp1.ToString())
                        tmp1 = CInt(statList.FindWeight(24, -1, -1, -1, -1, -1) / statQty)
                        infoText = "AP after Stratagem/Feat = " & tmp1.ToString()
                        game.Data.StringListObj(unitLogList).AddRowWithDataFast(regimeId.ToString(), unitId.ToString(), (24).ToString(), infoText, tmp1.ToString())
                        tmp1 = CInt(statList.FindWeight(25, -1, -1, -1, -1, -1) / statQty)
                        infoText = "AP after Immob. rule = " & tmp1.ToString()
                        game.Data.StringListObj(unitLogList).AddRowWithDataFast(regimeId.ToString(), unitId.ToString(), (25).ToString(), infoText, tmp1.ToString())
                        tmp1 = CInt(statList.FindWeight(31, -1, -1, -1, -1, -1) / statQty)
                        infoText = "Previous RDN = " & tmp1.ToString()
                        game.Data.StringListObj(unitLogList).AddRowWithDataFast(regimeId.ToString(), unitId.ToString(), (31).ToString(), infoText, tmp1.ToString())
                        tmp1 = CInt(statList.FindWeight(32, -1, -1, -1, -1, -1) / statQty)
                        infoText = "After OHQ Skill Modifier = " & tmp1.ToString() & "%"
                        game.Data.StringListObj(unitLogList).AddRowWithDataFast(regimeId.ToString(), unitId.ToString(), (32).ToString(), infoText, tmp1.ToString())
                        tmp1 = CInt(statList.FindWeight(33, -1, -1, -1, -1, -1) / statQty)
                        infoText = "After SHQ Skill Modifier = " & tmp1.ToString() & "%"
                        game.Data.StringListObj(unitLogList).AddRowWithDataFast(regimeId.ToString(), unitId.ToString(), (33).ToString(), infoText, tmp1.ToString())
                        tmp1 = CInt(statList.FindWeight(34, -1, -1, -1, -1, -1) / statQty)
                        infoText = "RDN after Regain + Skill Mod = " & tmp1.ToString()
                        game.Data.StringListObj(unitLogList).AddRowWithDataFast(regimeId.ToString(), unitId.ToString(), (34).ToString(), infoText, tmp1.ToString())
                        tmp1 = CInt(statList.FindWeight(36, -1, -1, -1, -1, -1) / statQty)
                        infoText = "RDN after Stratagem = " & tmp1.ToString()
                        game.Data.StringListObj(unitLogList).AddRowWithDataFast(regimeId.ToString(), unitId.ToString(), (36).ToString(), infoText, tmp1.ToString())
                        tmp1 = CInt(statList.FindWeight(35, -1, -1, -1, -1, -1) / statQty)
                        infoText = "RDN after Maximization = " & tmp1.ToString()
                        game.Data.StringListObj(unitLogList).AddRowWithDataFast(regimeId.ToString(), unitId.ToString(), (35).ToString(), infoText, tmp1.ToString())
                        tmp1 = CInt(statList.FindWeight(41, -1, -1, -1, -1, -1) / statQty)
                        infoText = "Stable High MOR = " & tmp1.ToString()
                        game.Data.StringListObj(unitLogList).AddRowWithDataFast(regimeId.ToString(), unitId.ToString(), (41).ToString(), infoText, tmp1.ToString())
                        tmp1 = CInt(statList.FindWeight(42, -1, -1, -1, -1, -1) / statQty)
                        infoText = "Base MOR = " & tmp1.ToString()
                        game.Data.StringListObj(unitLogList).AddRowWithDataFast(regimeId.ToString(), unitId.ToString(), (42).ToString(), infoText, tmp1.ToString())
                        tmp1 = CInt(statList.FindWeight(43, -1, -1, -1, -1, -1) / statQty)
                        infoText = "Previous MOR = " & tmp1.ToString()
                        game.Data.StringListObj(unitLogList).AddRowWithDataFast(regimeId.ToString(), unitId.ToString(), (43).ToString(), infoText, tmp1.ToString())
                        tmp1 = CInt(statList.FindWeight(44, -1, -1, -1, -1, -1) / statQty)
                        infoText = "After MOR gain/losss = " & tmp1.ToString()
                        game.Data.StringListObj(unitLogList).AddRowWithDataFast(regimeId.ToString(), unitId.ToString(), (44).ToString(), infoText, tmp1.ToString())
                        tmp1 = CInt(statList.FindWeight(45, -1, -1, -1, -1, -1) / statQty)
                        infoText = "After Stratagem Modifier = " & tmp1.ToString()
                        game.Data.StringListObj(unitLogList).AddRowWithDataFast(regimeId.ToString(), unitId.ToString(), (45).ToString(), infoText, tmp1.ToString())
                        tmp1 = CInt(statList.FindWeight(46, -1, -1, -1, -1, -1) / statQty)
                        infoText = "After OHQ Skill Modifier = " & tmp1.ToString()
                        game.Data.StringListObj(unitLogList).AddRowWithDataFast(regimeId.ToString(), unitId.ToString(), (46).ToString(), infoText, tmp1.ToString())
                        tmp1 = CInt(statList.FindWeight(47, -1, -1, -1, -1, -1) / statQty)
                        infoText = "MOR after Maximization = " & tmp1.ToString()
                        game.Data.StringListObj(unitLogList).AddRowWithDataFast(regimeId.ToString(), unitId.ToString(), (47).ToString(), infoText, tmp1.ToString())
                        tmp1 = statList.FindWeight(61, -1, -1, -1, -1, -1)
                        infoText = "OHQ Training Limit incr = " & tmp1.ToString() & "%"
                        game.Data.StringListObj(unitLogList).AddRowWithDataFast(regimeId.ToString(), unitId.ToString(), (61).ToString(), infoText, tmp1.ToString())
                        tmp1 = statList.FindWeight(62, -1, -1, -1, -1, -1)
                        infoText = "OHQ Training Limit = " & tmp1.ToString()
                        game.Data.StringListObj(unitLogList).AddRowWithDataFast(regimeId.ToString(), unitId.ToString(), (62).ToString(), infoText, tmp1.ToString())
                        tmp1 = CInt(statList.FindWeight(63, -1, -1, -1, -1, -1) / statQty)
                        infoText = "Previous XP = " & tmp1.ToString()
                        game.Data.StringListObj(unitLogList).AddRowWithDataFast(regimeId.ToString(), unitId.ToString(), (63).ToString(), infoText, tmp1.ToString())
                        tmp1 = CInt(statList.FindWeight(64, -1, -1, -1, -1, -1) / statQty)
                        infoText = "After XP Increase = " & tmp1.ToString()
                        game.Data.StringListObj(unitLogList).AddRowWithDataFast(regimeId.ToString(), unitId.ToString(), (64).ToString(), infoText, tmp1.ToString())
                        tmp1 = CInt(statList.FindWeight(65, -1, -1, -1, -1, -1) / statQty)
                        infoText = "After Regime Training Mod = " & tmp1.ToString()
                        game.Data.StringListObj(unitLogList).AddRowWithDataFast(regimeId.ToString(), unitId.ToString(), (65).ToString(), infoText, tmp1.ToString())
                        tmp1 = CInt(statList.FindWeight(66, -1, -1, -1, -1, -1) / statQty)
                        infoText = "After Stratagem Modifier = " & tmp1.ToString()
                        game.Data.StringListObj(unitLogList).AddRowWithDataFast(regimeId.ToString(), unitId.ToString(), (66).ToString(), infoText, tmp1.ToString())
                        tmp1 = CInt(statList.FindWeight(67, -1, -1, -1, -1, -1) / statQty)
                        infoText = "After OHQ Skill Mod = " & tmp1.ToString()
                        game.Data.StringListObj(unitLogList).AddRowWithDataFast(regimeId.ToString(), unitId.ToString(), (67).ToString(), infoText, tmp1.ToString())
                        tmp1 = CInt(statList.FindWeight(68, -1, -1, -1, -1, -1) / statQty)
                        infoText = "XP after Maximization = " & tmp1.ToString()
                        game.Data.StringListObj(unitLogList).AddRowWithDataFast(regimeId.ToString(), unitId.ToString(), (68).ToString(), infoText, tmp1.ToString())
                        ' Exposure averages are kept as Single and rounded to one decimal for the
                        ' text.
                        expAtm = CSng(statList.FindWeight(81, -1, -1, -1, -1, -1) / statQty)
                        expBio = CSng(statList.FindWeight(82, -1, -1, -1, -1, -1) / statQty)
                        expTemp = CSng(statList.FindWeight(83, -1, -1, -1, -1, -1) / statQty)
                        expRad = CSng(statList.FindWeight(86, -1, -1, -1, -1, -1) / statQty)
                        tmp4 = statList.FindWeight(84, -1, -1, -1, -1, -1)
                        tmp5 = statList.FindWeight(85, -1, -1, -1, -1, -1)
                        exposureText = ""
                        exposureText = "Atm=" & Math.Round(expAtm, 1).ToString() & ", Bio=" & Math.Round(expBio, 1).ToString() & ", Rad=" & Math.Round(expRad, 1).ToString()
                        ' Temperature was capped at 0 for each SF, so the average is 0 or
                        ' negative, and 0 prints as None.
                        If expTemp >= 0.0F Then
                            exposureText &= ", Tmp=None"
                        Else
                            exposureText = exposureText & ", Tmp=" & Math.Round(expTemp, 1).ToString()
                        End If
                        ' Rows 37 and 38 carry their text only, with 0 as the value. The casualty
                        ' counts are totals, not per man.
                        game.Data.StringListObj(unitLogList).AddRowWithDataFast(regimeId.ToString(), unitId.ToString(), (37).ToString(), exposureText, (0).ToString())
                        exposureText = "Cas.Exposure=" & tmp4.ToString() & ", Cas.Starve=" & tmp5.ToString()
                        game.Data.StringListObj(unitLogList).AddRowWithDataFast(regimeId.ToString(), unitId.ToString(), (38).ToString(), exposureText, (0).ToString())
                    ElseIf Not game.Data.RegimeObj(game.Data.Turn).AI Then
                        infoText = "Core AP from RDN = " & (0).ToString()
                        game.Data.StringListObj(unitLogList).AddRowWithDataFast(regimeId.ToString(), unitId.ToString(), (21).ToString(), infoText, tmp1.ToString())
                        infoText = "Core RDN = " & (0).ToString()
                        game.Data.StringListObj(unitLogList).AddRowWithDataFast(regimeId.ToString(), unitId.ToString(), (31).ToString(), infoText, tmp1.ToString())
                        infoText = "Core MOR = " & (0).ToString()
                        game.Data.StringListObj(unitLogList).AddRowWithDataFast(regimeId.ToString(), unitId.ToString(), (43).ToString(), infoText, tmp1.ToString())
                    End If

                    ' The hunger value stored here is the starting hunger for next turn.
                    If hunger - oldHunger <> 0 Then
                        logText = logText & "Hunger change: " & (hunger - oldHunger).ToString() & vbCrLf
                        upkeepText = upkeepText & "Hunger change: " & (hunger - oldHunger).ToString() & vbCrLf & "Start of turn hunger level = " & hunger.ToString() & "/300" & vbCrLf
                    End If
                    game.Data.HistoricalUnitObj(hisNr).SetHisVarValue(81, hunger)

                    ' This walks backwards, so removing an emptied SF does not shift the
                    ' indexes still to be visited.
                    For nr = game.Data.UnitObj(unitNr).SFCount To 0 Step -1
                        sfNr = game.Data.UnitObj(unitNr).SFList(nr)
                        sfType = game.Data.SFObj(sfNr).Type
                        qty = game.Data.SFObj(sfNr).Qty
                        If qty < 1 Then
                            ' The SF is taken out of the unit's list and then out of the global SF
                            ' store.
                            game.Data.UnitObj(unitNr).RemoveSF(sfNr)
                            game.Data.RemoveSF(sfNr)
                        End If
                    Next

                    ' Recruits and colonists eat one item 7 each. When short, each group loses
                    ' a quarter of its unfed share. Example: 40 recruits, 20 colonists and 30
                    ' food means half are fed, so recruits lose 5 and colonists CInt(2.5) = 2.
                    ' The log shows the losses in hundreds.
                    tmp1 = game.Data.UnitObj(unitNr).items.list.FindWeight(9, -1, -1, -1, -1, -1)
                    tmp2 = game.Data.UnitObj(unitNr).items.list.FindWeight(12, -1, -1, -1, -1, -1)
                    ' tmp1, tmp2 and tmp3 are recruits, colonists and food (item 7) after the SF
                    ' pass and the pseudo-SF losses.
                    tmp3 = game.Data.UnitObj(unitNr).items.list.FindWeight(7, -1, -1, -1, -1, -1)
                    If tmp1 > 0 Or tmp2 > 0 Then
                        ' With enough food, recruits and colonists together use one item 7 each,
                        ' and the rest of the food is written back.
                        If tmp3 >= tmp1 + tmp2 Then
                            game.Data.UnitObj(unitNr).AddLog(302, 7, 0, tmp1 + tmp2)
                            game.Data.UnitObj(unitNr).AddLog(303, 7, 0, tmp1 + tmp2)
                            tmp3 -= tmp1 + tmp2
                            game.Data.UnitObj(unitNr).items.list.Add(7, tmp3, 0, 0, 0, 0, 0, True, False)
                            logText = logText & "Recruits and Colonists have been fully fed. Consumed " & (tmp1 + tmp2).ToString() & " food." & vbCrLf
                            upkeepText = upkeepText & "Recruits and Colonists have been fully fed. Consumed " & (tmp1 + tmp2).ToString() & " food." & vbCrLf
                        Else
                            game.Data.UnitObj(unitNr).AddLog(302, 7, 0, tmp3)
                            game.Data.UnitObj(unitNr).AddLog(303, 7, 0, tmp1 + tmp2)
                            fedRatio = CSng(tmp3 / (tmp1 + tmp2))
                            tmp4 = CInt(Math.Ceiling(tmp1 * (1.0F - fedRatio)))
                            ' CInt rounds half to even, so a quarter of 10 unfed is 2, and a
                            ' quarter of 6 is also 2.
                            tmp4 = CInt(tmp4 / 4)
                            tmp1 -= tmp4
                            tmp5 = tmp4
                            If 0 > tmp1 Then
                                tmp1 = 0
                            End If
                            game.Data.UnitObj(unitNr).items.list.Add(9, tmp1, 0, 0, 0, 0, 0, True, False)
                            tmp4 = CInt(Math.Ceiling(tmp2 * (1.0F - fedRatio)))
                            tmp4 = CInt(tmp4 / 4)
                            tmp2 -= tmp4
                            If 0 > tmp2 Then
                                tmp2 = 0
                            End If
                            game.Data.UnitObj(unitNr).items.list.Add(12, tmp2, 0, 0, 0, 0, 0, True, False)
                            ' All food is used up in this branch.
                            game.Data.UnitObj(unitNr).items.list.Add(7, 0, 0, 0, 0, 0, 0, True, False)
                            logText = logText & "Recruits and Colonists have been partially fed. Consumed " & tmp3.ToString() & " food of " & (tmp1 + tmp2).ToString() & " required. Lost " & (tmp5 + tmp4).ToString() & "00 of them." & vbCrLf
                            upkeepText = upkeepText & "Recruits and Colonists have been partially fed. Consumed " & tmp3.ToString() & " food of " & (tmp1 + tmp2).ToString() & " required. Lost " & (tmp5 + tmp4).ToString() & "00 of them." & vbCrLf
                        End If
                    End If

                    ' Log rows 1, 11, 12 and 13 are only written for human regimes.
                    If Not game.Data.RegimeObj(game.Data.Turn).AI Then
                        ' Row 1 carries the general log. Rows 11, 12 and 13 carry the upkeep, ammo
                        ' and fuel texts, with the upkeep and fuel percentages as their values.
                        game.Data.StringListObj(unitLogList).AddRowWithDataFast(regimeId.ToString(), unitId.ToString(), (1).ToString(), logText, (0).ToString())
                        game.Data.StringListObj(unitLogList).AddRowWithDataFast(regimeId.ToString(), unitId.ToString(), (11).ToString(), upkeepText, upkeepPercent.ToString())
                        game.Data.StringListObj(unitLogList).AddRowWithDataFast(regimeId.ToString(), unitId.ToString(), (12).ToString(), ammoText, (0).ToString())
                        game.Data.StringListObj(unitLogList).AddRowWithDataFast(regimeId.ToString(), unitId.ToString(), (13).ToString(), fuelText, fuelPercent.ToString())
                    End If
                End If
            Next

            ' Runs in two passes, HQs first and then other units. Empty units are removed
            ' unless they carry a log of type 10; empty type-8 HQs are kept. Children of a
            ' removed HQ are moved to that HQ's own HQ, so they are re-linked before the
            ' second pass.
            pass = 1
            Do
                For nr = game.Data.UnitCounter To 0 Step -1
                    ' This pass also requires the unit to be on the map (X above −1), unlike the
                    ' upkeep pass, and it accepts any PreDef of −1 or below.
                    If game.Data.UnitObj(nr).Regime = turn And game.Data.UnitObj(nr).X > -1 And game.Data.UnitObj(nr).PreDef <= -1 And game.Data.UnitObj(nr).Historical > -1 Then
                        unitNr = nr
                        hisNr = game.Data.UnitObj(nr).Historical
                        If (pass = 1 And game.Data.UnitObj(unitNr).IsHQ) Or (pass = 2 And Not game.Data.UnitObj(unitNr).IsHQ) Then
                            If game.Data.UnitObj(unitNr).SFCount = -1 And (Not game.Data.UnitObj(unitNr).IsHQ Or game.Data.HistoricalUnitObj(hisNr).Type < tHistUnitType.SHQ) Then
                                skipRemove = False
                                ' Any type-10 log entry keeps the unit, whatever its other log
                                ' entries are.
                                For nr2 = 0 To game.Data.UnitObj(unitNr).LogCounter
                                    If game.Data.UnitObj(unitNr).LogType(nr2) = 10 Then
                                        skipRemove = True
                                    End If
                                Next
                                If Not skipRemove Then
                                    hisNr = game.Data.UnitObj(unitNr).Historical
                                    tmp1 = game.Data.HistoricalUnitObj(hisNr).ID
                                    ' Character rows tied to this unit's historical ID under
                                    ' kinds 2, 3 and 4 are updated before the unit is removed.
                                    game.Data.StringListObj(characterList).SetData3(5, regimeId, 6, 2, 7, tmp1, 6, 1, False)
                                    game.Data.StringListObj(characterList).SetData3(5, regimeId, 6, 3, 7, tmp1, 6, 1, False)
                                    game.Data.StringListObj(characterList).SetData3(5, regimeId, 6, 4, 7, tmp1, 6, 1, False)
                                    If game.Data.UnitObj(unitNr).IsHQ Then
                                        ' Every unit whose HQ was this one is moved up to this
                                        ' HQ's own HQ, which may be −1.
                                        For nr3 = 0 To game.Data.UnitCounter
                                            If game.Data.UnitObj(nr3).HQ = unitNr Then
                                                game.Data.UnitObj(nr3).HQ = game.Data.UnitObj(unitNr).HQ
                                            End If
                                        Next
                                    End If
                                    game.Data.RemoveUnit(unitNr, Nothing, False)
                                End If
                            End If
                        End If
                    End If
                Next
                pass += 1
            Loop While pass <= 2

            ' Entrenchment runs for every unit of the regime that is on the map, after empty
            ' units are gone.
            For nr = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(nr).Regime = turn And game.Data.UnitObj(nr).X > -1 And game.Data.UnitObj(nr).PreDef <= -1 And game.Data.UnitObj(nr).Historical > -1 Then
                    ' entrenchOhqHis is the direct HQ's historical index whenever that HQ is not
                    ' type 8. It drives the defend percent and the var 39 changes below.
                    entrenchShqId = -1
                    entrenchOhqUnit = -1
                    entrenchOhqHis = -1
                    entrenchUnitId = -1
                    unitNr = nr
                    tmp1 = game.Data.UnitObj(unitNr).Historical
                    If game.Data.HistoricalUnitObj(tmp1).Type = tHistUnitType.SHQ Then
                        entrenchShqId = game.Data.HistoricalUnitObj(tmp1).ID
                    Else
                        tmp2 = game.Data.UnitObj(unitNr).HQ
                        If tmp2 > -1 Then
                            tmp1 = game.Data.UnitObj(tmp2).Historical
                            If tmp1 > -1 Then
                                If game.Data.HistoricalUnitObj(tmp1).Type = tHistUnitType.SHQ Then
                                    entrenchShqId = game.Data.HistoricalUnitObj(tmp1).ID
                                Else
                                    entrenchOhqUnit = tmp2
                                    entrenchOhqHis = game.Data.UnitObj(entrenchOhqUnit).Historical
                                    tmp2 = game.Data.UnitObj(tmp2).HQ
                                    If tmp2 > -1 Then
                                        entrenchOhqUnit = tmp2
                                        tmp1 = game.Data.UnitObj(tmp2).Historical
                                        If tmp1 > -1 AndAlso game.Data.HistoricalUnitObj(tmp1).Type = tHistUnitType.SHQ Then
                                            entrenchShqId = game.Data.HistoricalUnitObj(tmp1).ID
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                    entrenchBonus = 0
                    unitNr = nr
                    shqId = -1
                    regimentId = -1
                    ' The walk reuses unitNr as its cursor and leaves it at −1, so unitNr is set
                    ' back to nr before the defend-percent step.
                    While unitNr > -1
                        hisNr = game.Data.UnitObj(unitNr).Historical
                        If game.Data.UnitObj(unitNr).IsHQ Then
                            If game.Data.HistoricalUnitObj(hisNr).Type = tHistUnitType.SHQ Then
                                shqId = game.Data.HistoricalUnitObj(hisNr).ID
                            ElseIf game.Data.HistoricalUnitObj(hisNr).Type >= tHistUnitType.OHQ Then
                                regimentId = game.Data.HistoricalUnitObj(hisNr).ID
                            End If
                        End If
                        unitNr = game.Data.UnitObj(unitNr).HQ
                    End While
                    ' entrenchHqPower is the plain HQ power. Unlike the unit pass, HQ units are
                    ' not raised to 100 here.
                    entrenchHqPower = game.HandyFunctionsObj.Gethqpow(nr, False)
                    If game.Data.UnitObj(nr).Historical > -1 Then
                        entrenchUnitId = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).ID
                        ohqChar = game.EventRelatedObj.Helper_GetCharacterId(regimeId, 3, regimentId, -1, -1)
                        ' entrenchHqPower is used both as the gate and, below, as the scale on the
                        ' roll, so both must clear for a bonus.
                        If (ohqChar > 0 And Not game.HandyFunctionsObj.HasUnitAirSF(nr, False, False, False)) AndAlso DrawMod.RandyNumber.Next(0, 100) <= entrenchHqPower Then
                            tmp1 = game.EventRelatedObj.Helper_Cache_CheckHardcoded_SkillRoll(ohqChar, 39, True, 10, False)
                            rollValue = tmp1
                            ' The skill 39 roll is scaled by hqPower, and the excess over 100
                            ' is the bonus percent. Example: roll 150 at power 80 gives 120,
                            ' so 20.
                            tmp1 = CInt(tmp1 * entrenchHqPower / 100)
                            skillBonus = 0
                            If tmp1 > 100 Then
                                skillBonus = tmp1 - 100
                                entrenchBonus = skillBonus
                            End If
                            SkillLog(ohqChar, 39, rollValue, "ENTR Bonus", skillBonus, 1, entrenchUnitId, 0, "%")
                        End If
                        ' Rows 71, 72 and 73 are written for AI regimes too.
                        entrenchText = "OHQ Entrench Bonus = " & entrenchBonus.ToString() & "%"
                        game.Data.StringListObj(unitLogList).AddRowWithDataFast(regimeId.ToString(), entrenchUnitId.ToString(), (71).ToString(), entrenchText, entrenchBonus.ToString())
                        tmp1 = game.HandyFunctionsObj.GetAverageEntrench(nr)
                        entrenchText = "Previous Entrench = " & tmp1.ToString()
                        game.Data.StringListObj(unitLogList).AddRowWithDataFast(regimeId.ToString(), entrenchUnitId.ToString(), (72).ToString(), entrenchText, tmp1.ToString())
                    End If
                    unitNr = nr
                    ' OHQ var 28 sets SODefendPercent to 100 minus that value, or to 50 when
                    ' it is 0. Units without such an HQ keep their current setting.
                    If entrenchOhqHis > -1 Then
                        tmp3 = game.Data.HistoricalUnitObj(entrenchOhqHis).GiveHisVarValue(28)
                        If tmp3 <> 0 Then
                            game.Data.UnitObj(unitNr).SODefendPercent = 100 - tmp3
                        Else
                            game.Data.UnitObj(unitNr).SODefendPercent = 50
                        End If
                    End If
                    If game.Data.UnitObj(nr).SFCount > -1 Then
                        For nr2 = 0 To game.Data.UnitObj(nr).SFCount
                            sfNr = game.Data.UnitObj(nr).SFList(nr2)
                            sfAp = game.Data.SFObj(sfNr).Ap
                            sfType2 = game.Data.SFObj(sfNr).Type
                            unitGroup = game.Data.SFTypeObj(sfType2).UnitGroup
                            ' Only theater-0 SFs on non-sea hexes dig in. The gain is
                            ' EntrenchPower raised by the bonus and then by OHQ var 39
                            ' percent: 10 with 20 and 50 gives 12, then 18. The total is
                            ' capped by the landscape's DefBonusMax (plus the location's
                            ' landscape), scaled by var 39. It is then raised to at least
                            ' DefBonus; var 39 at −100 or less pins it to DefBonus. 9999 is
                            ' the hard ceiling.
                            If game.Data.SFTypeObj(sfType2).Theater = 0 Then
                                ' Landscape and location are read from the unit's own map, not
                                ' from map 0.
                                landscape = game.Data.MapObj(game.Data.UnitObj(nr).Map).HexObj(game.Data.UnitObj(nr).X, game.Data.UnitObj(nr).Y).LandscapeType
                                locNr = game.Data.MapObj(game.Data.UnitObj(nr).Map).HexObj(game.Data.UnitObj(nr).X, game.Data.UnitObj(nr).Y).Location
                                If Not game.Data.LandscapeTypeObj(landscape).IsSea Then
                                    entrenchGain = Int(game.Data.SFTypeObj(sfType2).EntrenchPower)
                                    If entrenchBonus > 0 Then
                                        entrenchGain += CInt(entrenchGain * entrenchBonus / 100)
                                    End If
                                    entrenchMod = 0
                                    If entrenchOhqHis > -1 Then
                                        tmp3 = game.Data.HistoricalUnitObj(entrenchOhqHis).GiveHisVarValue(39)
                                        If tmp3 <> 0 Then
                                            entrenchMod = tmp3
                                            tmp2 = entrenchGain
                                            tmp2 = CInt(tmp2 * (100 + tmp3) / 100)
                                            entrenchGain = tmp2
                                        End If
                                    End If
                                    ' The gain is added first and only then bounded, so an SF
                                    ' already above the cap is pulled down to it.
                                    game.Data.SFObj(sfNr).CurrentEntrench += entrenchGain
                                    ' The cap is the landscape's DefBonusMax for the SF's unit
                                    ' group. It is raised by the location landscape's value when
                                    ' the hex has a location whose type has a picture landscape.
                                    tmp1 = CInt(game.Data.LandscapeTypeObj(landscape).DefBonusMax(unitGroup))
                                    If locNr > -1 AndAlso game.Data.LocTypeObj(game.Data.LocObj(locNr).Type).PictureLT > -1 Then
                                        tmp1 += CInt(game.Data.LandscapeTypeObj(game.Data.LocTypeObj(game.Data.LocObj(locNr).Type).PictureLT).DefBonusMax(unitGroup))
                                    End If
                                    If entrenchOhqHis > -1 Then
                                        tmp3 = game.Data.HistoricalUnitObj(entrenchOhqHis).GiveHisVarValue(39)
                                        If tmp3 <> 0 Then
                                            tmp2 = tmp1
                                            tmp2 = CInt(tmp2 * (100 + tmp3) / 100)
                                            tmp1 = tmp2
                                        End If
                                    End If
                                    If tmp1 < game.Data.SFObj(sfNr).CurrentEntrench Then
                                        game.Data.SFObj(sfNr).CurrentEntrench = tmp1
                                    End If
                                    tmp1 = CInt(game.Data.LandscapeTypeObj(landscape).DefBonus(unitGroup))
                                    If locNr > -1 AndAlso game.Data.LocTypeObj(game.Data.LocObj(locNr).Type).PictureLT > -1 Then
                                        tmp1 += CInt(game.Data.LandscapeTypeObj(game.Data.LocTypeObj(game.Data.LocObj(locNr).Type).PictureLT).DefBonus(unitGroup))
                                    End If
                                    ' Example: DefBonus 10 and an SF at 6 after the cap is raised
                                    ' to 10.
                                    If tmp1 > game.Data.SFObj(sfNr).CurrentEntrench Or entrenchMod <= -100 Then
                                        game.Data.SFObj(sfNr).CurrentEntrench = tmp1
                                    End If
                                    If 9999 < game.Data.SFObj(sfNr).CurrentEntrench Then
                                        game.Data.SFObj(sfNr).CurrentEntrench = 9999
                                    End If
                                End If
                            End If
                        Next
                    End If
                    If game.Data.UnitObj(nr).Historical > -1 Then
                        tmp1 = game.HandyFunctionsObj.GetAverageEntrench(nr)
                        entrenchText = "After Entrench Gain = " & tmp1.ToString()
                        game.Data.StringListObj(unitLogList).AddRowWithDataFast(regimeId.ToString(), entrenchUnitId.ToString(), (73).ToString(), entrenchText, tmp1.ToString())
                    End If
                End If
            Next
        End If

        ' Modes 3 and 4 replace the full upkeep. Items are reset to the unit's request list,
        ' hunger goes to 0 and supply to 100. Readiness gains 25, capped at 100, and becomes
        ' the AP (0 for type 8). Morale gains 3 below 75 and XP gains 5 below 25. There are no
        ' hazards, pay, promotions or logs.
        If simpleUpkeep Then
            ' The simple branch visits every non-predefined unit of the regime, on or off the map.
            For unitNr = game.Data.UnitCounter To 0 Step -1
                If game.Data.UnitObj(unitNr).PreDef = -1 And game.Data.UnitObj(unitNr).Regime = game.Data.Turn Then
                    hisNr = game.Data.UnitObj(unitNr).Historical
                    If hisNr > -1 Then
                        ' The unit's items are replaced, not topped up: whatever it held is
                        ' discarded and only the request list is kept.
                        game.Data.UnitObj(unitNr).items = New ItemList
                        ' Helper_MakeListForUnitRequests fills the unit's tempRequestItems, which
                        ' is then copied item by item into the new list.
                        Helper_MakeListForUnitRequests(dataLib, game.Data.HistoricalUnitObj(hisNr).ID, True, False, False)
                        For nr2 = 0 To game.Data.UnitObj(unitNr).tempRequestItems.Counter
                            game.Data.UnitObj(unitNr).items.list.AddWeight(game.Data.UnitObj(unitNr).tempRequestItems.Id(nr2), game.Data.UnitObj(unitNr).tempRequestItems.Weight(nr2), 0, 0, 0, 0, 0, True, False, False)
                        Next
                        game.Data.HistoricalUnitObj(hisNr).SetHisVarValue(81, 0)
                    End If
                    ' SupplyConsume is set to 100 even for units without a historical record;
                    ' hunger and items are only reset for units that have one.
                    game.Data.UnitObj(unitNr).SupplyConsume = 100
                    For nr = 0 To game.Data.UnitObj(unitNr).SFCount
                        sfNr = game.Data.UnitObj(unitNr).SFList(nr)
                        sfType = game.Data.SFObj(sfNr).Type
                        unitGroupS = game.Data.SFTypeObj(sfType).UnitGroup
                        qty = game.Data.SFObj(sfNr).Qty
                        mor = game.Data.SFObj(sfNr).Mor
                        rdn = game.Data.SFObj(sfNr).Rdn
                        xp = game.Data.SFObj(sfNr).Xp
                        peopleNr = game.Data.SFObj(sfNr).People
                        sfAp = game.Data.SFObj(sfNr).Ap
                        ' Example: readiness 90 gives 100 AP. Morale 74 becomes 77 and XP 24
                        ' becomes 29, because the tests use the values before the gain.
                        rdn += 25
                        If rdn > 100 Then
                            rdn = 100
                        End If
                        sfAp = rdn
                        If mor < 75 Then
                            mor += 3
                        End If
                        If xp < 25 Then
                            xp += 5
                        End If
                        If hisNr > -1 AndAlso game.Data.HistoricalUnitObj(hisNr).Type = tHistUnitType.SHQ Then
                            sfAp = 0
                        End If
                        game.Data.SFObj(sfNr).Ap = sfAp
                        game.Data.SFObj(sfNr).Rdn = rdn
                        game.Data.SFObj(sfNr).Mor = mor
                        game.Data.SFObj(sfNr).Xp = xp
                    Next
                End If
            Next
        End If

        If game.Data.Turn = 2 Then
            tmp1 = tmp1
        End If

        ' Feat sources apply only in upkeepMode 1, to non-air units with SFs. His var featNr +
        ' 100 holds each feat's count, and featTotal sums them over every source row.
        If featSourceList > -1 Then
            ' Units are picked only in upkeepMode 1, so in every other mode this loop changes
            ' nothing.
            For unitNr = game.Data.UnitCounter To 0 Step -1
                If (Not game.HandyFunctionsObj.HasUnitAirSF(unitNr, False, False, False) And game.Data.UnitObj(unitNr).SFCount > -1) AndAlso (game.Data.UnitObj(unitNr).PreDef = -1 And game.Data.UnitObj(unitNr).Regime = game.Data.Turn And upkeepMode = 1 And game.Data.UnitObj(unitNr).Historical > -1) Then
                    hisNr = game.Data.UnitObj(unitNr).Historical
                    ' peopleClassReq (list 143, column 2) is the people class that counts toward
                    ' gains. techList (list 387) names each tech's regime variable in column 5.
                    peopleClassReq = CInt(Val(game.Data.StringListObj(upkeepModeList).GetData(0, regimeId, 2)))
                    techList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 387, 0, 0))
                    If game.Data.HistoricalUnitObj(hisNr).ID = 292 Then
                        nr = nr
                    End If
                    If InStr(game.Data.UnitObj(unitNr).Name, "Rocket") > 0 Then
                        tmp1 = tmp1
                    End If

                    featTotal = 0
                    For row = 0 To game.Data.StringListObj(featSourceList).Length
                        featNr = CInt(Val(game.Data.StringListObj(featSourceList).Data(row, 0)))
                        tmp1 = game.Data.HistoricalUnitObj(hisNr).GiveHisVarValue(featNr + 100)
                        featTotal += tmp1
                    Next
                    unitQty = 0
                    For row = 0 To game.Data.UnitObj(unitNr).SFCount
                        unitQty += game.Data.SFObj(game.Data.UnitObj(unitNr).SFList(row)).Qty
                    Next

                    For row = 0 To game.Data.StringListObj(featSourceList).Length
                        featNr = CInt(Val(game.Data.StringListObj(featSourceList).Data(row, 0)))
                        techId = CInt(Val(game.Data.StringListObj(featSourceList).Data(row, 1)))
                        ' A row only applies when list 388 has a row for this regime in column 0
                        ' and the row's tech in column 1.
                        If game.Data.StringListObj(regimeTechList).FindRow2(0, regimeId, 1, techId) > -1 Then
                            techVar = game.Data.StringListObj(techList).GetData(0, techId, 5)
                            techLevel = CInt(Val(game.Data.StringListObj(regimeVarList).GetData2(0, regimeId, 1, techVar, 2)))
                            ' Row columns: 3 is men per feat, 4 the gain chance, 5 the loss
                            ' chance, 6 to 9 whether plain units, governor-led units, HQs and
                            ' type-8 HQs may hold the feat, 11 the unit group, and 14 a linked
                            ' other feat.
                            qtyPerFeat = CInt(Val(game.Data.StringListObj(featSourceList).Data(row, 3)))
                            gainChance = CInt(Val(game.Data.StringListObj(featSourceList).Data(row, 4)))
                            lossChance = CInt(Val(game.Data.StringListObj(featSourceList).Data(row, 5)))
                            allowUnit = CInt(Val(game.Data.StringListObj(featSourceList).Data(row, 6)))
                            allowGovernor = CInt(Val(game.Data.StringListObj(featSourceList).Data(row, 7)))
                            allowHq = CInt(Val(game.Data.StringListObj(featSourceList).Data(row, 8)))
                            allowShq = CInt(Val(game.Data.StringListObj(featSourceList).Data(row, 9)))
                            unitGroupReq = CInt(Val(game.Data.StringListObj(featSourceList).Data(row, 11)))
                            otherFeatNr = CInt(Val(game.Data.StringListObj(featSourceList).Data(row, 14)))
                            allowed = True
                            hisNr = game.Data.UnitObj(unitNr).Historical
                            ' HQs are judged by columns 8 and 9, governor-led units by column 7
                            ' and other units by column 6. A value below 1 forbids.
                            If game.Data.UnitObj(unitNr).IsHQ Then
                                If game.Data.HistoricalUnitObj(hisNr).Type = tHistUnitType.SHQ Then
                                    If allowShq < 1 Then
                                        allowed = False
                                    End If
                                ElseIf allowHq < 1 Then
                                    allowed = False
                                End If
                            ElseIf game.Data.HistoricalUnitObj(hisNr).GiveHisVarValue(11) > 0 Then
                                If allowGovernor < 1 Then
                                    allowed = False
                                End If
                            ElseIf allowUnit < 1 Then
                                allowed = False
                            End If
                            If allowed Then
                                eligibleQty = 0
                                ' featCount is this feat's current count from his var featNr +
                                ' 100.
                                featCount = game.Data.HistoricalUnitObj(hisNr).GiveHisVarValue(featNr + 100)
                                For nr = 0 To game.Data.UnitObj(unitNr).SFCount
                                    sfNr = game.Data.UnitObj(unitNr).SFList(nr)
                                    sfType = game.Data.SFObj(sfNr).Type
                                    peopleNr = game.Data.SFObj(sfNr).People
                                    sfGroup = game.Data.SFTypeObj(sfType).UnitGroup
                                    qty = game.Data.SFObj(sfNr).Qty
                                    ' Only men of the people class in list 143 column 2 and of
                                    ' the row's unit group (−1 means any) count toward gains.
                                    If game.Data.PeopleObj(peopleNr).tv0 = peopleClassReq AndAlso (sfGroup = unitGroupReq Or unitGroupReq = -1) Then
                                        eligibleQty += qty
                                    End If
                                Next
                                ' The target is one feat per qtyPerFeat eligible men, rounded
                                ' up: 25 men at 10 gives 3. With a linked other feat, the
                                ' target can only exceed the current count by that feat's
                                ' count, and gains are taken from it.
                                featTarget = CInt(Math.Ceiling(eligibleQty / qtyPerFeat))
                                If otherFeatNr > 0 Then
                                    otherFeatCount = game.Data.HistoricalUnitObj(hisNr).GiveHisVarValue(otherFeatNr + 100)
                                    ' Example: target 5, a count of 2 and a linked feat at 1 give
                                    ' a new target of 3.
                                    If featTarget - featCount > otherFeatCount Then
                                        featTarget = otherFeatCount + featCount
                                    End If
                                End If
                                If game.HandyFunctionsObj.HasUnitAirSF(unitNr, False, False, False) Or game.Data.UnitObj(unitNr).SFCount = -1 Then
                                    featTarget = -1
                                End If
                                If featTarget > featCount Then
                                    ' remaining is the number of eligible men not yet backed by a
                                    ' feat, and each loop turn rolls for one block of qtyPerFeat
                                    ' men. Example: 25 men, 1 feat held and 10 per feat give
                                    ' blocks of 10 and 5, the second at half chance.
                                    remaining = eligibleQty - featCount * qtyPerFeat
                                    gained = 0
                                    While remaining > 0
                                        ' Chances are in hundredths of a percent: gainChance 5
                                        ' is 500 out of 10000.
                                        chance = gainChance * 100
                                        blocked = False
                                        If remaining < qtyPerFeat Then
                                            chance = CInt(chance * remaining / qtyPerFeat)
                                            ' A partial block scales the chance by its share (4
                                            ' of 10 men gives 40 percent of it). It then passes
                                            ' a gate seeded with unit ID × round, which draws
                                            ' the same number for this unit every time within a
                                            ' round.
                                            seededRandom = New System.Random(game.Data.HistoricalUnitObj(hisNr).ID * game.Data.Round)
                                            If seededRandom.Next(0, 10000) >= chance Then
                                                blocked = True
                                            End If
                                        End If
                                        ' With feats already held, this second gate, seeded the
                                        ' same way, passes only on a draw below 100 × featTotal /
                                        ' unitQty. For example, 5 feats over 50 men pass draws 0
                                        ' to 9.
                                        If featTotal > 0 And unitQty > 0 Then
                                            chance = CInt(100 * featTotal / unitQty)
                                            seededRandom2 = New System.Random(game.Data.HistoricalUnitObj(hisNr).ID * game.Data.Round)
                                            If seededRandom2.Next(0, 100) >= chance Then
                                                blocked = True
                                            End If
                                        End If
                                        If Not blocked Then
                                            ' Tech level weights the gain chance by 100 −
                                            ' 10√(100 − level): level 100 gives 100 percent, 64
                                            ' gives 40, 0 gives 0.
                                            techFactor = 100 - CInt(10 * Math.Sqrt(100 - techLevel))
                                            chance = CInt(chance * techFactor / 100)
                                            ' The draw is out of 10000, matching the hundredths of
                                            ' a percent used for chance.
                                            If DrawMod.RandyNumber.Next(0, 10000) < chance Then
                                                gained += 1
                                            End If
                                        End If
                                        remaining -= qtyPerFeat
                                    End While
                                    If gained > 0 Then
                                        ' Gains are stored in his var 100 + featNr. With a linked
                                        ' feat, the same number is taken off it, but never below
                                        ' 0.
                                        featCount += gained
                                        game.Data.HistoricalUnitObj(hisNr).SetHisVarValue(100 + featNr, featCount)
                                        If otherFeatNr > 0 Then
                                            otherCount = game.Data.HistoricalUnitObj(hisNr).GiveHisVarValue(otherFeatNr + 100)
                                            otherCount -= gained
                                            If 0 > otherCount Then
                                                otherCount = 0
                                            End If
                                            game.Data.HistoricalUnitObj(hisNr).SetHisVarValue(100 + otherFeatNr, otherCount)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next

                    ' featTotal2 is recounted after the gains so the forced-loss test sees them.
                    featTotal2 = 0
                    For row = 0 To game.Data.StringListObj(featSourceList).Length
                        featNr = CInt(Val(game.Data.StringListObj(featSourceList).Data(row, 0)))
                        tmp1 = game.Data.HistoricalUnitObj(hisNr).GiveHisVarValue(featNr + 100)
                        featTotal2 += tmp1
                    Next

                    ' Loss counts all men of the row's unit group, whatever their people
                    ' class. Support drops to 0 when the unit kind is not allowed or the
                    ' regime lacks the tech (a tech id below 1 counts as held). It also drops
                    ' to 0 when the list Width is 15 or more and the HQ commander lacks the
                    ' trait in column 15.
                    For row = 0 To game.Data.StringListObj(featSourceList).Length
                        featNr = CInt(Val(game.Data.StringListObj(featSourceList).Data(row, 0)))
                        currentFeat = game.Data.HistoricalUnitObj(hisNr).GiveHisVarValue(featNr + 100)
                        If currentFeat > 0 Then
                            techId = CInt(Val(game.Data.StringListObj(featSourceList).Data(row, 1)))
                            hasTech = False
                            If game.Data.StringListObj(regimeTechList).FindRow2(0, regimeId, 1, techId) > -1 Then
                                hasTech = True
                            End If
                            If techId < 1 Then
                                hasTech = True
                            End If
                            techVar2 = game.Data.StringListObj(techList).GetData(0, techId, 5)
                            techLevel2 = CInt(Val(game.Data.StringListObj(regimeVarList).GetData2(0, regimeId, 1, techVar2, 2)))
                            qtyPerFeat = CInt(Val(game.Data.StringListObj(featSourceList).Data(row, 3)))
                            gainChance = CInt(Val(game.Data.StringListObj(featSourceList).Data(row, 4)))
                            lossChance = CInt(Val(game.Data.StringListObj(featSourceList).Data(row, 5)))
                            allowUnit = CInt(Val(game.Data.StringListObj(featSourceList).Data(row, 6)))
                            allowGovernor = CInt(Val(game.Data.StringListObj(featSourceList).Data(row, 7)))
                            allowHq = CInt(Val(game.Data.StringListObj(featSourceList).Data(row, 8)))
                            allowShq = CInt(Val(game.Data.StringListObj(featSourceList).Data(row, 9)))
                            unitGroupReq = CInt(Val(game.Data.StringListObj(featSourceList).Data(row, 11)))
                            traitReq = 0
                            If game.Data.StringListObj(featSourceList).Width >= 15 Then
                                traitReq = CInt(Val(game.Data.StringListObj(featSourceList).Data(row, 15)))
                            End If
                            allowed2 = True
                            hisNr = game.Data.UnitObj(unitNr).Historical
                            If game.Data.UnitObj(unitNr).IsHQ Then
                                If game.Data.HistoricalUnitObj(hisNr).Type = tHistUnitType.SHQ Then
                                    If allowShq < 1 Then
                                        allowed2 = False
                                    End If
                                ElseIf allowHq < 1 Then
                                    allowed2 = False
                                End If
                            ElseIf game.Data.HistoricalUnitObj(hisNr).GiveHisVarValue(11) > 0 Then
                                If allowGovernor < 1 Then
                                    allowed2 = False
                                End If
                            ElseIf allowUnit < 1 Then
                                allowed2 = False
                            End If
                            ' The trait requirement reads the HQ's commander: the unit itself if
                            ' it is an HQ, else its direct HQ. The kind-3 commander wins over the
                            ' kind-4 one, and having no HQ or no commander also blocks support.
                            If traitReq > 0 Then
                                If game.Data.UnitObj(unitNr).IsHQ Then
                                    hqUnit2 = unitNr
                                Else
                                    hqUnit2 = game.Data.UnitObj(unitNr).HQ
                                End If
                                If hqUnit2 > -1 Then
                                    hqHis2 = game.Data.UnitObj(hqUnit2).Historical
                                    commander1 = CInt(Val(game.Data.StringListObj(characterList).GetData2(6, 3, 7, game.Data.HistoricalUnitObj(hqHis2).ID, 0)))
                                    commander2 = CInt(Val(game.Data.StringListObj(characterList).GetData2(6, 4, 7, game.Data.HistoricalUnitObj(hqHis2).ID, 0)))
                                    If commander1 > 0 Then
                                        commander2 = commander1
                                    End If
                                    If commander2 > 0 Then
                                        traitRow = game.Data.StringListObj(charTraitList).FindRow2(0, commander2, 1, traitReq)
                                        If traitRow = -1 Then
                                            allowed2 = False
                                        End If
                                    Else
                                        allowed2 = False
                                    End If
                                Else
                                    allowed2 = False
                                End If
                            End If
                            eligibleQty2 = 0
                            For nr = 0 To game.Data.UnitObj(unitNr).SFCount
                                sfNr = game.Data.UnitObj(unitNr).SFList(nr)
                                sfType = game.Data.SFObj(sfNr).Type
                                peopleNr = game.Data.SFObj(sfNr).People
                                sfGroup2 = game.Data.SFTypeObj(sfType).UnitGroup
                                qty = game.Data.SFObj(sfNr).Qty
                                If sfGroup2 = unitGroupReq Or unitGroupReq = -1 Then
                                    eligibleQty2 += qty
                                End If
                            Next
                            ' Example: 25 men of the group at 10 per feat support 3 feats. Holding
                            ' 5, the two excess feats each roll for loss.
                            supportedFeat = CInt(Math.Ceiling(eligibleQty2 / qtyPerFeat))
                            If Not allowed2 Then
                                supportedFeat = 0
                            End If
                            If Not hasTech Then
                                supportedFeat = 0
                            End If
                            ' Only counts above the supported level can be lost; a count at or
                            ' under it is left alone.
                            If supportedFeat < currentFeat Then
                                lost = 0
                                For nr = 1 To currentFeat - supportedFeat
                                    lossChance2 = lossChance * 100
                                    ' Each excess feat is lost with lossChance percent ×
                                    ' 10√(100 − level) / 100: never at level 100, half of
                                    ' lossChance at level 75. When the unit's feat total, less
                                    ' those already rolled, exceeds eligibleQty2, the loss is
                                    ' certain.
                                    techFactor2 = CInt(10 * Math.Sqrt(100 - techLevel2))
                                    lossChance2 = CInt(lossChance2 * techFactor2 / 100)
                                    ' Example: featTotal2 of 6 against 4 eligible men makes the
                                    ' first excess roll certain (6 > 4), and the second as well (5
                                    ' > 4).
                                    If featTotal2 + 1 - nr > eligibleQty2 Then
                                        lossChance2 = 999999
                                    End If
                                    If DrawMod.RandyNumber.Next(0, 10000) < lossChance2 Then
                                        lost += 1
                                    End If
                                Next
                                If lost > 0 Then
                                    currentFeat -= lost
                                    featTotal2 -= lost
                                    game.Data.HistoricalUnitObj(hisNr).SetHisVarValue(100 + featNr, currentFeat)
                                End If
                            End If
                        End If
                    Next
                    ' Helper_RemoveExcessUnitFeats runs for every unit that entered this block,
                    ' after both the gain and the loss passes.
                    Helper_RemoveExcessUnitFeats(unitNr)
                End If
            Next
        End If

        ' Runs in every upkeep mode for all of the regime's units.
        For unitNr = game.Data.UnitCounter To 0 Step -1
            If game.Data.UnitObj(unitNr).PreDef = -1 And game.Data.UnitObj(unitNr).Regime = game.Data.Turn Then
                ' LIS_ClearExcessUnitItems runs for every non-predefined unit of the regime, in
                ' the full and simple modes alike, after consumption and feeding.
                LIS_ClearExcessUnitItems(unitNr)
            End If
        Next

        list298 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 298, 0, 0))
        spendingTotal = 0
        ' Soldier pay recorded per zone row is summed here; a positive total is spread over
        ' the private population as soldiers' spending.
        For nr = 0 To game.Data.StringListObj(zoneList).Length
            tmp1 = CInt(Val(game.Data.StringListObj(zoneList).Data(nr, 0)))
            tmp3 = CInt(Val(game.Data.StringListObj(zoneVarList).GetData2(0, tmp1, 1, "pop", 2)))
            ' zoneSpending is indexed by zone row, matching this loop over zone rows.
            zoneSpend = zoneSpending(nr)
            spendingTotal += zoneSpend
        Next
        If spendingTotal > 0 Then
            ' Only the regime-wide total is passed on, under the label Soldiers spending.
            Helper_DivideCreditsOverPopPrivate("Soldiers spending", spendingTotal, True, -1, False)
        End If

        Cache_SkillRoll = Nothing

        ' The militia return only runs when politics is enabled.
        If game.EventRelatedObj.Helper_PolticsEnabled() Then
            ' reachMask marks the regime's own hexes and sea hexes with 1 and every other hex
            ' with 0.
            reachMask = New AIMatrix(game.DC2AIObj)
            For hexX = 0 To mapWidth
                For hexY = 0 To mapHeight
                    If game.Data.MapObj(0).HexObj(hexX, hexY).Regime = game.Data.Turn Then
                        reachMask.Value(hexX, hexY) = 1
                    ElseIf game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType).IsSea Then
                        reachMask.Value(hexX, hexY) = 1
                    Else
                        reachMask.Value(hexX, hexY) = 0
                    End If
                Next
            Next

            For nr = 0 To game.Data.UnitCounter
                unitNr = nr
                ' Only non-predefined units on the map (X above −1) are checked.
                If game.Data.UnitObj(nr).Regime = game.Data.Turn And game.Data.UnitObj(nr).PreDef = -1 And game.Data.UnitObj(nr).X > -1 Then
                    hisNr = game.Data.UnitObj(nr).Historical
                    If hisNr > -1 Then
                        ' militiaOwner and militiaFlag come from his vars 13 and 14; both must be
                        ' positive for a unit to be sent home.
                        militiaOwner = game.Data.HistoricalUnitObj(hisNr).GiveHisVarValue(13)
                        militiaFlag = game.Data.HistoricalUnitObj(hisNr).GiveHisVarValue(14)
                        ' A militia flag without an owner resets his var 13 to 0, so such
                        ' units are never sent home below.
                        If militiaFlag > 0 And militiaOwner < 1 Then
                            militiaOwner = 0
                            game.Data.HistoricalUnitObj(hisNr).SetHisVarValue(13, 0)
                        End If
                        If militiaFlag > 0 And militiaOwner > 0 Then
                            ' His var 51 holds the home zone id; that zone's column 6 gives
                            ' the location whose hex is home.
                            zoneId = game.Data.HistoricalUnitObj(hisNr).GiveHisVarValue(51)
                            If zoneId > 0 Then
                                homeLocId = CInt(Val(game.Data.StringListObj(zoneList).GetData(0, zoneId, 6)))
                                If homeLocId > 0 Then
                                    homeLocNr = game.HandyFunctionsObj.GetLocationByID(homeLocId)
                                    If homeLocNr > -1 Then
                                        homeX = game.Data.LocObj(homeLocNr).X
                                        homeY = game.Data.LocObj(homeLocNr).Y
                                        ' A unit already on its home hex is not moved, but it
                                        ' still loses its AP below.
                                        If Not (homeX = game.Data.UnitObj(nr).X And homeY = game.Data.UnitObj(nr).Y) Then
                                            pathMatrix = New AIMatrix(game.DC2AIObj)
                                            ' pathMatrix starts at 0 everywhere with 1 on the home
                                            ' hex, and the expansion spreads over the hexes marked
                                            ' in reachMask.
                                            pathMatrix.SetAllValuesTo(0)
                                            pathMatrix.Value(homeX, homeY) = 1
                                            ' Only a unit whose hex still holds a value below
                                            ' 9999 after expanding from home is moved; otherwise
                                            ' it stays where it is.
                                            pathMatrix.ExpandAndAddValueForAnyRegimeMask(9998, reachMask, False, 9999, False)
                                            If pathMatrix.Value(game.Data.UnitObj(nr).X, game.Data.UnitObj(nr).Y) < 9999 Then
                                                ' StepNr is advanced once for every militia unit
                                                ' that is moved.
                                                game.Data.StepNr += 1
                                                ' The unit is added to the home hex first, then
                                                ' taken off its old hex, and only then are X and Y
                                                ' overwritten. RemoveUnitFromList is reached through
                                                ' the unit's current X, Y and Map. If the
                                                ' coordinates were changed first, the removal would
                                                ' be aimed at the home hex and the unit would stay
                                                ' listed on its old one.
                                                game.Data.MapObj(0).HexObj(homeX, homeY).AddUnitToList(unitNr)
                                                game.Data.MapObj(game.Data.UnitObj(unitNr).Map).HexObj(game.Data.UnitObj(unitNr).X, game.Data.UnitObj(unitNr).Y).RemoveUnitFromList(unitNr)
                                                ' This history entry belongs to the old hex, so it
                                                ' is written while X and Y still point there.
                                                game.HandyFunctionsObj.HistoryAddHex(game.Data.UnitObj(unitNr).X, game.Data.UnitObj(unitNr).Y, game.Data.UnitObj(unitNr).Map, game.Data.UnitObj(unitNr).Regime, -1, -1, -1, Nothing, -1, "", -1, -1, True, "", "", -1)
                                                game.Data.UnitObj(unitNr).X = homeX
                                                game.Data.UnitObj(unitNr).Y = homeY
                                                game.Data.UnitObj(unitNr).Map = 0
                                                historyText = game.Data.UnitObj(unitNr).Name & " Autonomous Militia returns home...."
                                                ' The history text is written on the home hex after
                                                ' the move.
                                                game.HandyFunctionsObj.HistoryAddHex(homeX, homeY, 0, game.Data.UnitObj(unitNr).Regime, -1, -1, -1, Nothing, -1, historyText, -1, -1, True, "", "", -1)
                                                game.HandyFunctionsObj.SetHexReconAndZOCAround(homeX, homeY, 0, game.Data.UnitObj(unitNr).Regime)
                                            End If
                                        End If
                                        ' AP is zeroed and DidMove set for every militia unit
                                        ' whose home location was found, whether it was moved,
                                        ' was already home or could not be reached. A unit
                                        ' with no SFs keeps its DidMove value.
                                        For nr2 = 0 To game.Data.UnitObj(unitNr).SFCount
                                            game.Data.SFObj(game.Data.UnitObj(unitNr).SFList(nr2)).Ap = 0
                                            game.Data.UnitObj(unitNr).DidMove = True
                                        Next
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        End If
    End Sub

End Class
