' Derives, for one strategic HQ of the regime, the economic AI's planning figures. These cover
' population and worker counts, jobs, shortages and reserves across the zones that HQ commands,
' the item demand and stock of units in its chain, and target soldier and worker numbers. The
' zones are walked twice, building an asset presentation per zone and reading its population and
' worker points; a unit scan then sums soldiers, missing soldiers and item demand. Victory scores,
' past territory size, force ratio and enemies near the HQ set threat flags and at most one alarm.
' These push the soldier target through a series of ladders and caps before food, navy, recruit
' and stage limits apply. Results go to the VAR_ and LISTVAR_ fields, the alarm flags, shqStage,
' shqConstructionBlock, itemNeed and an HQ historical variable, and each step is traced to the AI
' log.
Partial Public Class Shadow_Economic_AI


    ''' <summary>
    ''' logAddition is only spliced into the log name. shqSlotNr indexes strategicAi's per-HQ arrays
    ''' and is ignored when it is past friendlyMilitaryValue's upper bound, which leaves the force
    ''' ratio at 1. The HQ itself comes from class fields such as shqUnitNr, shqHisNr, shqStage and
    ''' shqName, which are read as already set and partly rewritten.
    ''' </summary>
    Sub SetKeyEconomicAIVariables(ByVal logAddition As String, ByVal shqSlotNr As Integer)
        '==============================================================================================
        'Initialization
        '==============================================================================================
        Dim subLog As String = "9005_" & logAddition & "_SetKeyEconomicVariables"
        '============================================================
        'Turn off alarms.
        '============================================================
        useRedAlarm = False
        ' The alarm flags are class fields, and the threat chain further down sets at most one of
        ' them. Clearing all three here keeps an alarm from a previously processed HQ from leaking
        ' into this one.
        useOrangeAlarm = False
        useYellowAlarm = False
        ' The log is cleared per call and written out under subLog at the very end, so it holds
        ' only this HQ's trace.
        ai.ClearLog()
        ai.AddLog(subLog)
        ai.AddLog("")
        ai.AddLog("SHQ: " & shqName)

        Dim zoneId As Integer
        Dim zoneLoc As Integer
        Dim zoneLocId As Integer
        Dim zoneRegime As Integer
        Dim loc As Integer
        Dim shqX As Integer
        Dim shqY As Integer
        Dim popAmount As Integer
        Dim workerAmount As Integer
        Dim popReq As Integer
        Dim workerCreated As Integer
        Dim totalPop As Integer
        Dim totalPopReq As Integer
        Dim totalWorkerReq As Integer
        Dim totalWorkerCurrent As Integer
        Dim totalWorkerHunger As Integer
        Dim totalPopHunger As Integer
        Dim maxLoop As Integer
        Dim totalZoneCount As Integer
        Dim assetNr As Integer
        Dim assetZone As Integer
        Dim assetWorkers As Integer

        Dim unitNr As Integer
        Dim hisUnitNr As Integer
        Dim historical As Integer
        Dim unitHisVar As Integer
        Dim legion As Integer
        Dim subHisNr As Integer
        Dim preDefNr As Integer
        Dim unitRecruitSold As Integer
        Dim missingAir As Integer
        Dim i As Integer
        Dim sfIdNr As Integer
        Dim sfTypeNr As Integer
        Dim sfQty As Integer

        'Item productionCost.
        Dim checkFood As Integer
        Dim checkAmmo As Integer
        Dim checkFuel As Integer
        Dim requiredFood As Integer
        Dim requiredAmmo As Integer
        Dim requiredFuel As Integer

        Dim regimeNr As Integer
        Dim regimeScore As Integer
        Dim tFriendT As Integer
        Dim tEnemyT As Integer
        Dim islandNr As Integer
        Dim islandFriend As Integer
        Dim islandEnemy As Integer
        Dim checkX As Integer
        Dim checkY As Integer

        'Manpower check.
        Dim totalManpower As Integer
        Dim idealWorker As Integer
        Dim idealSoldier As Integer
        Dim soldierIncrease As Integer
        Dim soldierGap As Integer
        Dim navalThreat As Integer
        Dim recruiMod As Integer
        Dim foodSurplus As Integer
        Dim assetLoad As Integer
        Dim maxRecruits As Integer
        Dim newStage As Integer

        '==============================================================================================
        'Calculate current and maximal worker and pop amount across all controlled zones.
        '==============================================================================================
        Dim assetMaxCount As Integer = 0
        Dim zoneAssetCount As Integer = 0
        Dim testCount As Integer = 0
        ' VAR_WorkerJobsMax is summed in the first pass and VAR_WorkerJobsCurrent in the second,
        ' so both must start from zero here.
        VAR_WorkerJobsMax = 0
        VAR_WorkerJobsCurrent = 0

        ' Two passes run over the same zones. They differ only in one flag passed to
        ' ExecMakeAssetPresentation, and each pass reads the worker points the presentation
        ' produced. Pass 1 feeds LISTVAR_ZonePopJob, VAR_WorkerJobsMax and the VAR_ population and
        ' shortage fields; pass 2 feeds LISTVAR_ZoneWorkerJobs and VAR_WorkerJobsCurrent. The log
        ' labels the first-pass total as counting all assets active.
        For testCount = 1 To 2
            ' Per-pass totals restart here. Only pass 1 copies them into the VAR_ fields after the
            ' zone loop, so pass 2 affects only the worker-jobs list, VAR_WorkerJobsCurrent and
            ' the asset counts.
            totalWorkerReq = 0
            totalPopReq = 0
            totalWorkerCurrent = 0
            totalPop = 0
            totalWorkerHunger = 0
            totalPopHunger = 0
            ' Zone rows are read from index 0 through Length inclusive, taking columns 0, 1, 6 and
            ' 8 into the id, location, location id and regime variables.
            maxLoop = data.StringListObj(slotZones).Length
            For totalZoneCount = 0 To maxLoop
                zoneId = Val(data.StringListObj(slotZones).Data(totalZoneCount, 0))
                zoneLoc = Val(data.StringListObj(slotZones).Data(totalZoneCount, 1))
                zoneLocId = Val(data.StringListObj(slotZones).Data(totalZoneCount, 6))
                zoneRegime = Val(data.StringListObj(slotZones).Data(totalZoneCount, 8))


                ' A zone counts only when three things hold: it belongs to this regime, its
                ' location id resolves to a location, and that location's HQ is this strategic HQ.
                ' Every other zone contributes nothing to either pass.
                If zoneRegime = RegimeId Then
                    If zoneLocId > 0 Then
                        loc = ai.game.HandyFunctionsObj.GetLocationByID(zoneLocId)
                        If loc > -1 Then
                            If data.LocObj(loc).HQ = shqUnitNr Then
                                shqX = data.LocObj(loc).X
                                shqY = data.LocObj(loc).Y

                                If testCount = 1 Then
                                    ' Each zone's presentation is built before
                                    ' slotAssetPresentation is scanned for that same zone, so the
                                    ' popPoints and workerPoints rows are read right after the
                                    ' call.
                                    ai.game.EventRelatedObj.ExecMakeAssetPresentation("SE_Data", 0, -1, zoneId, "", True, False, True, False, False, False, False, Nothing, Nothing, False, False, False)
                                End If
                                If testCount = 2 Then
                                    ai.game.EventRelatedObj.ExecMakeAssetPresentation("SE_Data", 0, -1, zoneId, "", True, False, False, False, False, False, False, Nothing, Nothing, False, False, False)
                                End If

                                'Get total worker and pop amount in zone.
                                totalWorkerCurrent += Val(data.StringListObj(slotZoneKeys).GetData2(0, zoneId, 1, "worker", 2))
                                workerAmount = Val(data.StringListObj(slotZoneKeys).GetData2(0, zoneId, 1, "worker", 2))
                                totalPop += Val(data.StringListObj(slotZoneKeys).GetData2(0, zoneId, 1, "pop", 2))
                                popAmount = Val(data.StringListObj(slotZoneKeys).GetData2(0, zoneId, 1, "pop", 2))

                                popReq = 0
                                workerCreated = 0

                                ' popReq sums every popPoints row's column 3, so a zone with rows
                                ' of 20 and 15 gets popReq 35. The same amounts also go into
                                ' totalPopReq.
                                For people As Integer = 0 To data.StringListObj(slotAssetPresentation).Length
                                    If data.StringListObj(slotAssetPresentation).Data(people, 1) = "popPoints" Then
                                        totalPopReq += Val(data.StringListObj(slotAssetPresentation).Data(people, 3))
                                        popReq += Val(data.StringListObj(slotAssetPresentation).Data(people, 3))
                                    End If
                                Next

                                ' Unlike popReq, workerCreated is overwritten rather than summed.
                                ' It ends as the value of the last workerPoints row found, or 0
                                ' when there is none.
                                For people As Integer = 0 To data.StringListObj(slotAssetPresentation).Length
                                    If data.StringListObj(slotAssetPresentation).Data(people, 1) = "workerPoints" Then
                                        workerCreated = Val(data.StringListObj(slotAssetPresentation).Data(people, 3))
                                    End If
                                Next
                                totalWorkerReq += workerCreated

                                If testCount = 1 Then
                                    ' The second field is the pop fill percentage, with a floor of
                                    ' 1 on the divisor. popAmount 30 and popReq 40 give 75; popReq
                                    ' 0 gives popAmount times 100.
                                    LISTVAR_ZonePopJob.Add(zoneId, CInt(popAmount * 100 / Math.Max(1, popReq)), popReq, popAmount, 0, 0, 0, True, False)
                                End If

                                If testCount = 2 Then
                                    ' Pass 2 stores the same pop percentage alongside this pass's
                                    ' worker points and the zone's current worker count.
                                    LISTVAR_ZoneWorkerJobs.Add(zoneId, CInt(popAmount * 100 / Math.Max(1, popReq)), workerCreated, workerAmount, 0, 0, 0, True, False)
                                End If

                                ' Hunger is weighted by head count: 50 workers at hunger 4 add
                                ' 200. That total is later divided by the total population plus
                                ' one.
                                totalWorkerHunger += CInt(Val(data.StringListObj(slotZoneKeys).GetData2(0, zoneId, 1, "worker", 2))) * CInt(Val(data.StringListObj(slotZoneKeys).GetData2(0, zoneId, 1, "workerHunger", 2)))

                                totalPopHunger += CInt(Val(data.StringListObj(slotZoneKeys).GetData2(0, zoneId, 1, "pop", 2))) * CInt(Val(data.StringListObj(slotZoneKeys).GetData2(0, zoneId, 1, "popHunger", 2)))

                                'Get the total amount of assets the AI has in the zones under control.
                                For assetNr = 0 To data.StringListObj(slotAssets).Length
                                    assetZone = Val(data.StringListObj(slotAssets).Data(assetNr, 0))

                                    assetWorkers = Val(data.StringListObj(slotAssets).Data(assetNr, 7))
                                    If assetZone = zoneId And assetWorkers > 0 Then
                                        assetMaxCount += 1
                                    End If

                                    If assetZone = zoneId Then
                                        zoneAssetCount += 1
                                    End If
                                Next


                                If testCount = 1 Then
                                    VAR_WorkerJobsMax += workerCreated
                                End If

                                If testCount = 2 Then
                                    VAR_WorkerJobsCurrent += workerCreated
                                End If

                            End If
                        End If
                    End If
                End If

            Next

            If testCount = 2 Then
                ' Halving removes the double count from the two passes. Dividing by
                ' zoneList.Counter + 1 then gives an average per listed zone: 24 over both passes
                ' becomes 12, and with Counter 3 it becomes 3. Assigning each quotient to an
                ' Integer rounds it.
                assetMaxCount = assetMaxCount / 2

                If zoneList.Counter > -1 Then
                    assetMaxCount = assetMaxCount / (zoneList.Counter + 1)
                End If
            End If

            If testCount = 1 Then
                VAR_CurrentPop = totalPop
                VAR_CurrentWorker = totalWorkerCurrent

                ' Adding 1 to the divisor avoids division by zero when there is no population: a
                ' total of 200 over 99 pop gives 2. Both hunger averages are taken over the
                ' population total.
                VAR_WorkerHunger = totalWorkerHunger / (totalPop + 1)
                VAR_PopHunger = totalPopHunger / (totalPop + 1)
                ' These first-pass shortages and reserves are clipped at zero. VAR_WorkerShortage
                ' is recomputed later against VAR_WorkerJobsMax. VAR_PopShortage and
                ' VAR_FreePopReserve stay as set here and later steer popReq and the bonus for
                ' threatening human regimes.
                VAR_WorkerShortage = Math.Max(0, totalWorkerReq - totalWorkerCurrent)
                VAR_WorkerExcess = 0
                VAR_PopShortage = Math.Max(0, totalPopReq - totalPop)
                VAR_FreePopReserve = Math.Max(0, totalPop - totalPopReq)
                VAR_FreeWorkerReserve = Math.Max(0, totalWorkerCurrent - totalWorkerReq)
                ' The weight of item type 9 in the HQ unit's own items is taken as the current
                ' recruit pool, and the same type in newItems as its growth.
                VAR_CurrentRecruits = data.UnitObj(shqUnitNr).items.list.FindWeight(9, -1, -1, -1, -1, -1)
                VAR_RecruitGrowth = newItems.FindWeight(9, -1, -1, -1, -1, -1)

            End If

        Next

        Dim unitFriendlySold As Integer = 0
        Dim unitMissingSold As Integer = 0

        '==============================================================================================
        'Variables.
        '==============================================================================================
        checkFood = CInt(ai.game.Data.RuleVar(EventRelatedClass.eRuleVar.itemClassSetup)) + 5
        checkAmmo = CInt(ai.game.Data.RuleVar(EventRelatedClass.eRuleVar.itemClassSetup)) + 2
        checkFuel = CInt(ai.game.Data.RuleVar(EventRelatedClass.eRuleVar.itemClassSetup)) + 0
        requiredFood = CInt(ai.game.Data.RuleVar(EventRelatedClass.eRuleVar.itemClassSetup)) + 9
        requiredAmmo = CInt(ai.game.Data.RuleVar(EventRelatedClass.eRuleVar.itemClassSetup)) + 8
        requiredFuel = CInt(ai.game.Data.RuleVar(EventRelatedClass.eRuleVar.itemClassSetup)) + 7
        Dim itemType As Integer = 0
        Dim itemAmount As Integer = 0
        ' All unit item fields are rebuilt from zero for each HQ. VAR_UnitsFutureFuel is raised
        ' only by the air section below.
        VAR_UnitsCurrentAmmo = 0
        VAR_UnitsIdealAmmo = 0
        VAR_UnitsCurrentFuel = 0
        VAR_UnitsCurrentFood = 0
        VAR_UnitsIdealFood = 0
        VAR_UnitsIdealFuel = 0
        VAR_UnitsFutureFuel = 0
        VAR_UnitsCurrentEnergy = 0
        VAR_UnitsIdealEnergy = 0
        VAR_UnitsCurrentAtomics = 0
        VAR_UnitsIdealAtomics = 0
        VAR_SoldierHunger = 0
        VAR_SoldierMissing = 0
        Dim totalSoldierHunger As Integer = 0

        '==============================================================================================
        ' Count air units against land units and add future fuel need for missing air units.
        '==============================================================================================
        If ai.game.EventRelatedObj.Helper_AirEnabled() And strategicAi.Air_Yes Then

            Dim landUnitCount As Integer = 0
            Dim normLand As Integer = 0
            Dim supportLand As Integer = 0
            Dim attackLand As Integer = 0
            Dim otherLand As Integer = 0
            Dim totalAir As Integer = 0
            Dim stratAir As Integer = 0
            Dim longAir As Integer = 0
            Dim carrierAir As Integer = 0
            Dim reserveCount As Integer = 0

            For unitNr = 0 To data.UnitCounter
                ' Only units of the current turn's regime with PreDef -1 inside this HQ's chain
                ' are counted, the same filter the unit loop below uses.
                If data.UnitObj(unitNr).Regime = data.Turn And data.UnitObj(unitNr).PreDef = -1 Then
                    If ai.game.HandyFunctionsObj.IsUnitInHQChain(unitNr, shqUnitNr) Then
                        'AIRUNIT
                        If ai.game.HandyFunctionsObj.HasUnitAirSF(unitNr, False, False, False) Then
                            '=========================================================================
                            ' Count the air unit by its role.
                            '=========================================================================
                            If ai.GetAIRolePercent(unitNr, 13) > 50 Then
                                totalAir += 1
                                stratAir += 1
                            ElseIf ai.GetAIRolePercent(unitNr, 14) > 50 Then
                                totalAir += 1
                                longAir += 1
                            ElseIf ai.GetAIRolePercent(unitNr, 15) > 50 Then
                                totalAir += 1
                                carrierAir += 1
                            End If

                        ElseIf data.UnitObj(unitNr).AIAttack <> 1 Then
                            hisUnitNr = data.UnitObj(unitNr).Historical
                            If hisUnitNr > -1 Then

                                If data.HistoricalUnitObj(hisUnitNr).GiveHisVarValue(11) < 1 Then
                                    landUnitCount += 1

                                    If ai.GetAIRolePercent(unitNr, 8) > 33 Then
                                        normLand += 1
                                    ElseIf ai.GetAIRolePercent(unitNr, 10) > 33 Then
                                        attackLand += 1
                                    ElseIf ai.GetAIRolePercent(unitNr, 6) > 33 Then
                                        supportLand += 1
                                    Else
                                        otherLand += 1
                                    End If
                                    '===============================================================
                                    ' Count units that are not in reserve.
                                    '===============================================================
                                    unitMissingSold = -1
                                    If Not data.UnitObj(unitNr).AIReserve Then
                                        reserveCount += 1
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If

            Next unitNr

            'Send future fuel requirements for air units which don't exist yet.
            If totalAir + 1 < landUnitCount * strategicAi.Air_Aircraft_AsPercentage_Of_Land / 100 Then
                missingAir = landUnitCount * strategicAi.Air_Aircraft_AsPercentage_Of_Land / 100 - (totalAir + 1)
                If missingAir < 0 Then
                    missingAir = 0
                End If
                If missingAir > 2 Then
                    missingAir = 2
                End If
                VAR_UnitsFutureFuel += missingAir * 100

            End If

        End If


        Dim aiRegime As Integer
        ' aiRegime is this regime's column 1 value in slotRegimes; the same column is read further
        ' down as the player group of other regimes. A value of 1 lets the unit loop include units
        ' whose historical variable 11 is 1 or more.
        aiRegime = Val(DrawMod.TGame.Data.StringListObj(slotRegimes).GetData(0, RegimeId, 1))

        unitFriendlySold = 0
        '==============================================================================================
        ' UnitNeed
        '==============================================================================================
        For unitNr = 0 To data.UnitCounter
            If data.UnitObj(unitNr).PreDef = -1 And data.UnitObj(unitNr).Regime = data.Turn Then
                If ai.game.HandyFunctionsObj.IsUnitInHQChain(unitNr, shqUnitNr) Then

                    historical = data.UnitObj(unitNr).Historical
                    unitHisVar = 0
                    If historical > -1 Then unitHisVar = data.HistoricalUnitObj(historical).GiveHisVarValue(11)

                    ' Units with historical variable 11 below 1 add to the soldier, item and
                    ' hunger totals, and when aiRegime is 1 every unit does. Units with no
                    ' historical unit have unitHisVar 0 and always qualify.
                    If unitHisVar < 1 Or aiRegime = 1 Then

                        '==============================================================================================
                        ' Add soldier number.
                        '==============================================================================================
                        Dim tSQty As Integer = 0
                        ' A unit's soldiers are the summed Qty of its subformations, indexed 0
                        ' through SFCount.
                        For unitSfNr As Integer = 0 To data.UnitObj(unitNr).SFCount
                            tSQty += data.SFObj(data.UnitObj(unitNr).SFList(unitSfNr)).Qty
                        Next
                        unitFriendlySold += tSQty

                        'UnitRecruitSoldier.
                        unitRecruitSold = 0
                        legion = data.UnitObj(unitNr).Historical
                        If legion > -1 Then

                            ' The template strength sums the subformation Qty of the PreDef unit
                            ' behind each of the historical unit's ten SubParts. A template of 120
                            ' against 90 present adds 30 to unitMissingSold, while a unit above
                            ' its template adds nothing.
                            For subPartNr As Integer = 0 To 9
                                subHisNr = data.HistoricalUnitObj(legion).SubParts(subPartNr)
                                If subHisNr > -1 Then
                                    preDefNr = ai.game.HandyFunctionsObj.GetPreDef(subHisNr)
                                    For sfNr As Integer = 0 To data.UnitObj(preDefNr).SFCount
                                        unitRecruitSold += data.SFObj(data.UnitObj(preDefNr).SFList(sfNr)).Qty
                                    Next
                                End If
                            Next subPartNr
                        End If

                        If unitRecruitSold > tSQty Then
                            unitMissingSold += (unitRecruitSold - tSQty)
                        End If

                        Dim unitEnergyNeed As Integer = 0
                        Dim unitAmmoNeed As Integer = 0
                        Dim unitFuelNeed As Integer = 0
                        ' For each subformation, every slot pair gives an item type and an amount
                        ' equal to the per-Qty requirement times Qty. Only positive types and
                        ' amounts count, and the type decides which total receives the amount.
                        For i = 0 To ai.game.Data.UnitObj(unitNr).SFCount
                            sfIdNr = ai.game.Data.UnitObj(unitNr).SFList(i)
                            sfTypeNr = ai.game.Data.SFObj(sfIdNr).Type
                            sfQty = ai.game.Data.SFObj(sfIdNr).Qty
                            '==============================================================================================
                            ' Unit item need.
                            '==============================================================================================
                            itemType = ai.game.Data.SFTypeObj(sfTypeNr).SFTypeVar(checkFood)
                            itemAmount = ai.game.Data.SFTypeObj(sfTypeNr).SFTypeVar(requiredFood) * sfQty

                            ' From the food pair, type 7 counts at half toward food and type 15 at
                            ' half toward energy. requiredFood 2 on a Qty of 30 is 60, which adds
                            ' 30.
                            If itemType > 0 And itemAmount > 0 Then
                                If itemType = 7 Then
                                    VAR_UnitsIdealFood += CInt(itemAmount / 2)
                                End If
                                If itemType = 15 Then
                                    VAR_UnitsIdealEnergy += CInt(itemAmount / 2)
                                    unitEnergyNeed += CInt(itemAmount / 2)
                                End If
                            End If

                            itemType = ai.game.Data.SFTypeObj(sfTypeNr).SFTypeVar(checkAmmo)
                            itemAmount = ai.game.Data.SFTypeObj(sfTypeNr).SFTypeVar(requiredAmmo) * sfQty

                            ' From the ammo pair, types 10, 15 and 4 count at 66 percent, rounded
                            ' per subformation, so 60 becomes 40.
                            If itemType > 0 And itemAmount > 0 Then
                                If itemType = 10 Then
                                    VAR_UnitsIdealAmmo += CInt(itemAmount * 0.66)
                                    unitAmmoNeed += CInt(itemAmount * 0.66)
                                End If
                                If itemType = 15 Then
                                    VAR_UnitsIdealEnergy += CInt(itemAmount * 0.66)
                                    unitEnergyNeed += CInt(itemAmount * 0.66)
                                End If
                                If itemType = 4 Then
                                    VAR_UnitsIdealAtomics += CInt(itemAmount * 0.66)
                                End If
                            End If

                            itemType = ai.game.Data.SFTypeObj(sfTypeNr).SFTypeVar(checkFuel)
                            itemAmount = ai.game.Data.SFTypeObj(sfTypeNr).SFTypeVar(requiredFuel) * sfQty

                            ' From the fuel pair, types 1, 15 and 4 count in full. Energy and
                            ' atomics can therefore collect from all three pairs.
                            If itemType > 0 And itemAmount > 0 Then
                                If itemType = 1 Then
                                    VAR_UnitsIdealFuel += itemAmount
                                    unitFuelNeed += itemAmount
                                End If
                                If itemType = 15 Then
                                    VAR_UnitsIdealEnergy += itemAmount
                                    unitEnergyNeed += itemAmount
                                End If
                                If itemType = 4 Then
                                    VAR_UnitsIdealAtomics += itemAmount
                                End If
                            End If

                        Next

                        '######################################################################################
                        ' Calculate unit item stock available.
                        '######################################################################################
                        VAR_UnitsCurrentFood += ai.game.Data.UnitObj(unitNr).items.list.FindWeight(7, -1, -1, -1, -1, -1)
                        VAR_UnitsCurrentAmmo += Math.Min(unitAmmoNeed, ai.game.Data.UnitObj(unitNr).items.list.FindWeight(10, -1, -1, -1, -1, -1))
                        VAR_UnitsCurrentFuel += Math.Min(unitFuelNeed, ai.game.Data.UnitObj(unitNr).items.list.FindWeight(1, -1, -1, -1, -1, -1))
                        VAR_UnitsCurrentEnergy += Math.Min(unitEnergyNeed, ai.game.Data.UnitObj(unitNr).items.list.FindWeight(15, -1, -1, -1, -1, -1))
                        VAR_UnitsCurrentAtomics += ai.game.Data.UnitObj(unitNr).items.list.FindWeight(4, -1, -1, -1, -1, -1)

                        ' Soldier hunger is historical variable 81 weighted by the unit's
                        ' soldiers, and it is averaged below over all counted soldiers plus one.
                        If legion > -1 Then totalSoldierHunger += data.HistoricalUnitObj(legion).GiveHisVarValue(81) * tSQty

                    End If
                End If
            End If

        Next


        VAR_CurrentSoldier = unitFriendlySold
        VAR_SoldierMissing = unitMissingSold
        ' The plus one keeps the division away from zero when no soldiers were counted.
        VAR_SoldierHunger = totalSoldierHunger / (unitFriendlySold + 1)


        '==============================================================================================
        'Calculate victory score.
        '==============================================================================================
        Dim TILSlot As Integer
        ' TILSlot is the string list with id 292 from SE_Data. Its rows are keyed by National, the
        ' regime's turn, SizeHex and round, with the value in column 4. They give this regime's
        ' size at the current round and at 2, 5, 10, 20 and 100 rounds back.
        TILSlot = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 292, 0, 0))
        Dim bestRegimeScore As Integer = 0
        Dim ownRegimeScore As Integer = 0
        Dim roundOneSize As Integer = Val(data.StringListObj(TILSlot).GetData4(0, "National", 1, data.Turn.ToString, 2, "SizeHex", 3, data.Round.ToString, 4))
        Dim roundTwoSize As Integer = Val(data.StringListObj(TILSlot).GetData4(0, "National", 1, data.Turn.ToString, 2, "SizeHex", 3, (data.Round - 2).ToString, 4))
        Dim roundFiveSize As Integer = Val(data.StringListObj(TILSlot).GetData4(0, "National", 1, data.Turn.ToString, 2, "SizeHex", 3, (data.Round - 5).ToString, 4))
        Dim roundTenSize As Integer = Val(data.StringListObj(TILSlot).GetData4(0, "National", 1, data.Turn.ToString, 2, "SizeHex", 3, (data.Round - 10).ToString, 4))
        Dim roundTwentySize As Integer = Val(data.StringListObj(TILSlot).GetData4(0, "National", 1, data.Turn.ToString, 2, "SizeHex", 3, (data.Round - 20).ToString, 4))
        Dim roundHundredSize As Integer = Val(data.StringListObj(TILSlot).GetData4(0, "National", 1, data.Turn.ToString, 2, "SizeHex", 3, (data.Round - 100).ToString, 4))
        ' Regimes from 2 upward are scanned. The current turn's regime gives ownRegimeScore, the
        ' best of all the others gives bestRegimeScore, and both are then divided by 10 and
        ' rounded.
        For regimeNr = 2 To data.RegimeCounter
            regimeScore = Val(data.StringListObj(slotRegimeKeys).GetData2(0, data.RegimeObj(regimeNr).id, 1, "victoryScore", 2))
            If regimeNr = data.Turn Then
                ownRegimeScore = regimeScore
            Else
                If regimeScore > bestRegimeScore Then
                    bestRegimeScore = regimeScore
                End If
            End If
        Next

        ownRegimeScore = Math.Round(ownRegimeScore / 10)
        bestRegimeScore = Math.Round(bestRegimeScore / 10)
        Dim greatThreat As Boolean = False
        Dim middleThreat As Boolean = False
        ' With scaled scores of 62 and 48, 62 > 50 and 48 < 52 give greatThreat. With 40 and 20,
        ' 40 > 30 and 20 < 25 give middleThreat. Equal scores never raise either flag.
        If bestRegimeScore <> ownRegimeScore Then
            If bestRegimeScore > 50 And ownRegimeScore < bestRegimeScore - 10 Then
                greatThreat = True
            ElseIf bestRegimeScore > 30 And ownRegimeScore < bestRegimeScore - 15 Then
                middleThreat = True
            End If
        End If
        Dim tSizeMin2 As Integer = 0
        Dim tSizeMin5 As Integer = 0
        Dim tSizeMin10 As Integer = 0
        Dim tSizeMin20 As Integer = 0
        ' Each tSizeMin value is the percentage change from a past size to the current size,
        ' measured against the current one. Now 80 and 100 ten rounds ago give (80 - 100) * 100 /
        ' 80 = -25. Negative means shrinking, and the value stays 0 when either size is not
        ' positive.
        If roundTwoSize > 0 And roundOneSize > 0 Then
            tSizeMin2 = Math.Round(((roundOneSize - roundTwoSize) * 100) / roundOneSize)
        End If
        If roundFiveSize > 0 And roundOneSize > 0 Then
            tSizeMin5 = Math.Round(((roundOneSize - roundFiveSize) * 100) / roundOneSize)
        End If
        If roundTenSize > 0 And roundOneSize > 0 Then
            tSizeMin10 = Math.Round(((roundOneSize - roundTenSize) * 100) / roundOneSize)
        End If
        If roundTwentySize > 0 And roundOneSize > 0 Then
            tSizeMin20 = Math.Round(((roundOneSize - roundTwentySize) * 100) / roundOneSize)
        End If


        'Adjust VAR_FORCERATIO
        VAR_FORCERATIO = 1

        If shqSlotNr <= strategicAi.friendlyMilitaryValue.GetUpperBound(0) Then

            tFriendT = strategicAi.friendlyMilitaryValue(shqSlotNr)
            ' The smaller of the two enemy values is used, and a ratio is taken only when enemy
            ' exceeds friendly, so this branch never lifts the ratio above 1. The 0.75 power pulls
            ' it toward 1: 0.4 becomes about 0.50.
            tEnemyT = Math.Min(strategicAi.enemyTotalValueWeAtt(shqSlotNr), strategicAi.enemyTotalValueWeDef(shqSlotNr))

            If tEnemyT > tFriendT And tEnemyT > 0 And tFriendT > 0 Then
                VAR_FORCERATIO = tFriendT / tEnemyT
                VAR_FORCERATIO = VAR_FORCERATIO ^ 0.75
            End If

            ' With navy enabled, the ratio is rebuilt from per-island troop totals and replaces
            ' the value above. This version can exceed 1.
            If DrawMod.TGame.EventRelatedObj.Helper_NavyEnabled() Then
                Dim tMajorNations As Integer = 0

                'Check total number of major nations to adjust.
                For regimeNr = 2 To data.RegimeCounter
                    If Not data.RegimeObj(regimeNr).Sleep Then
                        tFriendT = Val(data.StringListObj(slotRegimes).GetData(0, data.RegimeObj(regimeNr).id, 1))
                        If tFriendT = 1 Then
                            tMajorNations += 1
                        End If
                    End If
                Next


                ' Group 1 regimes that are not asleep are counted, then reduced to the rounded-up
                ' square root with a floor of 1, so 5 such regimes give 3.
                If tMajorNations > 0 Then
                    tMajorNations = Math.Ceiling(Math.Sqrt(tMajorNations))
                End If
                If tMajorNations < 1 Then
                    tMajorNations = 1
                End If

                tFriendT = 0
                tEnemyT = 0
                VAR_FORCERATIO = 1
                ' Friendly troops count on every island. Enemy troops count in full where friendly
                ' troops are also present; elsewhere they are divided by tMajorNations + 1, so 400
                ' with tMajorNations 3 adds 100. With 900 friendly and 400 enemy the ratio is
                ' 2.25, about 1.84 after the power.
                For islandNr = 0 To strategicAi.islandEnemyTroops.GetUpperBound(0)

                    islandFriend = strategicAi.islandFriendlyTroops(islandNr)
                    islandEnemy = strategicAi.islandEnemyTroops(islandNr)

                    tFriendT += islandFriend

                    If islandFriend > 0 And islandEnemy > 0 Then
                        tEnemyT += islandEnemy
                    ElseIf islandEnemy > 0 Then
                        tEnemyT += CInt(islandEnemy / (tMajorNations + 1))
                    End If
                Next

                If tFriendT > 0 And tEnemyT > 0 Then
                    VAR_FORCERATIO = tFriendT / tEnemyT
                    VAR_FORCERATIO = VAR_FORCERATIO ^ 0.75
                End If


            End If
        End If

        Dim greatestEnemyThreat As Boolean = False
        Dim middleThreat2 As Boolean = False
        Dim smallestEnemyThreat As Boolean = False

        ' The nearby-enemy scan needs the HQ unit's position. It is skipped when shqUnitNr is -1,
        ' and all three proximity flags then stay false.
        If shqUnitNr > -1 Then
            Dim tX As Integer = data.UnitObj(shqUnitNr).X
            Dim tY As Integer = data.UnitObj(shqUnitNr).Y
            'Check for enemy units near the SHQ that border own territory.
            Dim otherEnemyDistance As Integer = 999
            Dim majorEnemyDistance As Integer = 999
            Dim adjHex As Coordinate
            Dim hexUnitNr As Integer
            Dim hexRegime As Integer
            Dim bordersOwnHex As Integer
            Dim enemyDistance As Integer
            Dim playerGroup As Integer

            ' An 11 by 11 box of hexes centred on the HQ is scanned. X wraps around the map's
            ' MapWidth + 1 columns, so with MapWidth 99 an x of 102 becomes 2 and -3 becomes 97.
            ' Rows outside 0 to MapHeight are skipped.
            For tX2 As Integer = tX - 5 To tX + 5

                For tY2 As Integer = tY - 5 To tY + 5
                    checkX = tX2
                    checkY = tY2
                    If checkY >= 0 And checkY <= data.MapObj(0).MapHeight Then
                        If checkX > data.MapObj(0).MapWidth Then
                            checkX -= data.MapObj(0).MapWidth + 1
                        End If
                        If checkX < 0 Then
                            checkX = data.MapObj(0).MapWidth + 1 + checkX
                        End If
                        If checkX >= 0 And checkY >= 0 Then
                            If checkX <= data.MapObj(0).MapWidth And checkY <= data.MapObj(0).MapHeight Then
                                ' Only the first unit in an occupied hex is checked. It counts
                                ' when its regime is above 0, the current turn's regime has
                                ' relation value 0 with it, and the hex touches at least one hex
                                ' owned by the current turn's regime.
                                If data.MapObj(0).HexObj(checkX, checkY).UnitCounter > -1 Then

                                    hexUnitNr = data.MapObj(0).HexObj(checkX, checkY).UnitList(0)
                                    hexRegime = data.UnitObj(hexUnitNr).Regime

                                    If hexRegime > 0 AndAlso data.RegimeObj(data.Turn).RegimeRel(hexRegime) = 0 Then
                                        bordersOwnHex = 0
                                        For openHex As Integer = 1 To 6
                                            adjHex = DrawMod.TGame.HandyFunctionsObj.HexNeighbour(checkX, checkY, 0, openHex)
                                            If adjHex.onmap AndAlso data.MapObj(0).HexObj(adjHex.x, adjHex.y).Regime = data.Turn Then
                                                bordersOwnHex = 1
                                            End If
                                        Next


                                        If hexRegime > 0 And bordersOwnHex > 0 Then
                                            ' The distance to the HQ goes to majorEnemyDistance
                                            ' for regimes in player group 1, and to
                                            ' otherEnemyDistance for regime 1 or group 2; other
                                            ' groups are ignored. Both distances start at 999,
                                            ' which passes no threshold below.
                                            enemyDistance = DrawMod.TGame.HandyFunctionsObj.Distance(checkX, checkY, 0, tX, tY, 0, 9999)
                                            If hexRegime = 1 Then
                                                If enemyDistance < otherEnemyDistance Then
                                                    otherEnemyDistance = enemyDistance
                                                End If

                                            Else
                                                playerGroup = Val(data.StringListObj(slotRegimes).GetData(0, data.RegimeObj(hexRegime).id, 1))

                                                If playerGroup = 1 Then
                                                    If enemyDistance < majorEnemyDistance Then
                                                        majorEnemyDistance = enemyDistance
                                                    End If

                                                ElseIf playerGroup = 2 Then
                                                    If enemyDistance < otherEnemyDistance Then
                                                        otherEnemyDistance = enemyDistance
                                                    End If

                                                End If
                                            End If
                                        End If

                                    End If
                                End If


                            End If
                        End If
                    End If

                Next
            Next

            ' Group 1 regimes raise a flag at one hex more distance than the others. Major within
            ' 2 or other within 1 is greatest, 3 or 2 is middle, and 5 or 3 is smallest. Only one
            ' flag is set here, but the ladder below can add more.
            If majorEnemyDistance <= 2 Then
                greatestEnemyThreat = True
            ElseIf otherEnemyDistance <= 1 Then
                greatestEnemyThreat = True
            ElseIf majorEnemyDistance <= 3 Then
                middleThreat2 = True
            ElseIf otherEnemyDistance <= 2 Then
                middleThreat2 = True
            ElseIf majorEnemyDistance <= 5 Then
                smallestEnemyThreat = True
            ElseIf otherEnemyDistance <= 3 Then
                smallestEnemyThreat = True
            End If

        End If


        ' Manpower counts population, recruits, soldiers and workers together. The base split
        ' targets 35 percent workers and 20 percent soldiers.
        totalManpower = VAR_CurrentPop + VAR_CurrentRecruits + VAR_CurrentSoldier + VAR_CurrentWorker

        idealWorker = Math.Round((totalManpower * 0.35))
        idealSoldier = Math.Round((totalManpower * 0.2))

        'Adjust workers and soldiers based on size changes and force ratio.

        If tSizeMin20 < -50 And tSizeMin10 < -50 Or VAR_FORCERATIO < 0.3 Then
            idealWorker = Math.Round((totalManpower * 0.35))
            idealSoldier = Math.Round((totalManpower * 0.6))
            greatestEnemyThreat = True
        ElseIf tSizeMin20 < -40 Or tSizeMin10 < -40 Or VAR_FORCERATIO < 0.4 Then
            idealWorker = Math.Round((totalManpower * 0.35))
            idealSoldier = Math.Round((totalManpower * 0.5))
            middleThreat2 = True
        ElseIf tSizeMin20 < -30 Or tSizeMin10 < -30 Or VAR_FORCERATIO < 0.5 Then
            idealWorker = Math.Round((totalManpower * 0.35))
            idealSoldier = Math.Round((totalManpower * 0.45))
            middleThreat2 = True
        ElseIf tSizeMin10 < -20 Or tSizeMin20 < -20 Or VAR_FORCERATIO < 0.66 Then
            idealWorker = Math.Round((totalManpower * 0.35))
            idealSoldier = Math.Round((totalManpower * 0.4))
            smallestEnemyThreat = True
        ElseIf tSizeMin10 < -10 Or tSizeMin5 < -10 Or VAR_FORCERATIO < 0.7 Then
            idealWorker = Math.Round((totalManpower * 0.35))
            idealSoldier = Math.Round((totalManpower * 0.4))
            smallestEnemyThreat = True
        ElseIf tSizeMin5 < -10 Or VAR_FORCERATIO < 0.75 Then
            idealWorker = Math.Round((totalManpower * 0.35))
            idealSoldier = Math.Round((totalManpower * 0.4))
        ElseIf tSizeMin5 < -5 Or VAR_FORCERATIO < 0.85 Then
            idealWorker = Math.Round((totalManpower * 0.35))
            idealSoldier = Math.Round((totalManpower * 0.35))
        ElseIf tSizeMin2 < -12 Or VAR_FORCERATIO < 0.92 Then
            idealWorker = Math.Round((totalManpower * 0.35))
            idealSoldier = Math.Round((totalManpower * 0.3))
        ElseIf tSizeMin2 < -5 Or VAR_FORCERATIO < 1 Then
            idealWorker = Math.Round((totalManpower * 0.35))
            idealSoldier = Math.Round((totalManpower * 0.25))
        ElseIf tSizeMin20 > 40 And tSizeMin10 > 20 And tSizeMin5 >= 2 And VAR_FORCERATIO >= 0.8 Then
            idealWorker = Math.Round((totalManpower * 0.35))
            idealSoldier = Math.Round((totalManpower * 0.13))
        ElseIf tSizeMin20 > 33 And tSizeMin10 > 17 And tSizeMin5 >= 1 And VAR_FORCERATIO >= 0.83 Then
            idealWorker = Math.Round((totalManpower * 0.35))
            idealSoldier = Math.Round((totalManpower * 0.14))
        ElseIf tSizeMin20 > 26 And tSizeMin10 > 13 And tSizeMin5 >= 0 And VAR_FORCERATIO >= 0.86 Then
            idealWorker = Math.Round((totalManpower * 0.35))
            idealSoldier = Math.Round((totalManpower * 0.15))
        ElseIf tSizeMin20 > 20 And tSizeMin10 > 10 And tSizeMin5 >= -1 And VAR_FORCERATIO >= 0.9 Then
            idealWorker = Math.Round((totalManpower * 0.35))
            idealSoldier = Math.Round((totalManpower * 0.16))
        ElseIf tSizeMin20 > 15 And tSizeMin10 > 7 And tSizeMin5 >= -2 And VAR_FORCERATIO >= 0.93 Then
            idealWorker = Math.Round((totalManpower * 0.35))
            idealSoldier = Math.Round((totalManpower * 0.17))
        ElseIf tSizeMin20 > 10 And tSizeMin10 > 5 And tSizeMin5 >= -3 And VAR_FORCERATIO >= 0.96 Then
            idealWorker = Math.Round((totalManpower * 0.35))
            idealSoldier = Math.Round((totalManpower * 0.18))
        ElseIf tSizeMin20 > 5 And tSizeMin10 > 3 And tSizeMin5 >= -4 And VAR_FORCERATIO >= 1 Then
            idealWorker = Math.Round((totalManpower * 0.35))
            idealSoldier = Math.Round((totalManpower * 0.19))

        End If


        ' Lower HQ stages scale the soldier target down, so 200 at stage 3 becomes 150. Stages
        ' above 5 keep it whole.
        If shqStage <= 1 Then
            idealSoldier = Math.Round(idealSoldier * 0.65)
        ElseIf shqStage <= 2 Then
            idealSoldier = Math.Round(idealSoldier * 0.7)
        ElseIf shqStage <= 3 Then
            idealSoldier = Math.Round(idealSoldier * 0.75)
        ElseIf shqStage <= 4 Then
            idealSoldier = Math.Round(idealSoldier * 0.82)
        ElseIf shqStage <= 5 Then
            idealSoldier = Math.Round(idealSoldier * 0.9)
        End If


        'Add free pop reserve towards human regimes that threaten us.
        For regimeNr = 2 To ai.game.Data.RegimeCounter
            If Not ai.game.Data.RegimeObj(regimeNr).AI Then

                regimeScore = Val(data.StringListObj(slotRegimeKeys).GetData2(0, data.RegimeObj(regimeNr).id, 1, "victoryScore", 2))

                If regimeScore / 10 > ownRegimeScore * 0.5 AndAlso ai.game.Data.RegimeObj(regimeNr).RegimeRel(ai.game.Data.Turn) = 0 Then
                    If regimeScore / 20 > ownRegimeScore Then
                        idealSoldier += CInt(VAR_FreePopReserve * 0.5)
                    ElseIf regimeScore / 10 > ownRegimeScore Then
                        idealSoldier += CInt(VAR_FreePopReserve * 0.4)
                    ElseIf regimeScore / 10 > ownRegimeScore * 0.8 Then
                        idealSoldier += CInt(VAR_FreePopReserve * 0.25)
                    ElseIf regimeScore / 10 > ownRegimeScore * 0.65 Then
                        idealSoldier += CInt(VAR_FreePopReserve * 0.1)
                    Else
                        idealSoldier += CInt(VAR_FreePopReserve * 0.05)
                    End If
                End If

            End If
        Next

        ' Only the first true flag in this order takes effect: score-based greatThreat, then
        ' middleThreat, then the proximity or ladder flags. It hands part of the unassigned
        ' manpower (total minus both targets) to soldiers: all, half, half, a third or a fifth. It
        ' also sets exactly one alarm, which boosts the soldier target again later.
        If greatThreat = True Then
            popAmount = totalManpower - (idealWorker + idealSoldier)
            If popAmount > 0 Then
                idealSoldier += popAmount
            End If
            useRedAlarm = True
        ElseIf middleThreat = True Then
            popAmount = totalManpower - (idealWorker + idealSoldier)
            If popAmount > 0 Then
                idealSoldier += CInt(popAmount / 2)
            End If
            useYellowAlarm = True
        ElseIf greatestEnemyThreat = True Then
            popAmount = totalManpower - (idealWorker + idealSoldier)
            If popAmount > 0 Then
                idealSoldier += CInt(popAmount / 2)
            End If
            useRedAlarm = True
        ElseIf middleThreat2 = True Then
            popAmount = totalManpower - (idealWorker + idealSoldier)
            If popAmount > 0 Then
                idealSoldier += CInt(popAmount / 3)
            End If
            useOrangeAlarm = True
        ElseIf smallestEnemyThreat = True Then
            popAmount = totalManpower - (idealWorker + idealSoldier)
            If popAmount > 0 Then
                idealSoldier += CInt(popAmount / 5)
            End If
            useYellowAlarm = True
        End If

        ' The score bonuses stack, so above 55 all three apply, each capped at 5 percent of
        ' manpower. With 4000 manpower that adds 150 + 200 + 200 = 550.
        If ownRegimeScore > 33 Then
            idealSoldier += Math.Min(150, CInt(totalManpower * 0.05))
        End If
        If ownRegimeScore > 42 Then
            idealSoldier += Math.Min(300, CInt(totalManpower * 0.05))
        End If
        If ownRegimeScore > 55 Then
            idealSoldier += Math.Min(450, CInt(totalManpower * 0.05))
        End If
        Dim setingValue As Integer = Val(data.StringListObj(slotGameKeys).GetData(0, 42, 2))
        ' When the two targets together exceed the manpower, both are scaled by the same factor.
        ' 1000 manpower against 350 + 900 gives 0.8, leaving 280 and 720.
        If totalManpower < (idealWorker + idealSoldier) And totalManpower > 0 Then
            Dim manpowerScale As Double = totalManpower / (idealWorker + idealSoldier)
            idealWorker = CInt(idealWorker * manpowerScale)
            idealSoldier = CInt(idealSoldier * manpowerScale)
        End If

        ' recruitListSlot is string list 156 from SE_Data. Its rows 15, 41 and 40 in column 2 give
        ' maxDevelopment, RoleCount and TurnsBeforeRecruitSf1Type.
        Dim recruitListSlot As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 156, 0, 0))

        Dim maxDevelopment As Integer = Val(ai.game.Data.StringListObj(recruitListSlot).GetData(0, 15, 2))
        Dim RoleCount As Integer = Val(ai.game.Data.StringListObj(recruitListSlot).GetData(0, 41, 2))
        Dim TurnsBeforeRecruitSf1Type As Integer
        TurnsBeforeRecruitSf1Type = Val(ai.game.Data.StringListObj(recruitListSlot).GetData(0, 40, 2))

        Dim buildAmount As Integer = 0
        Dim tSubRecru As Single = 0
        ' More roles raise both the share terms (0.15 for 2 roles, 0.3 for 3 or more) and
        ' buildAmount: 2 turns with 3 roles give 2 * 2 * 55 = 220 extra on the floor. A RoleCount
        ' of 0 or less can make buildAmount negative, which is clipped to 0.
        If RoleCount = 2 Then
            tSubRecru = 0.15
        End If

        If RoleCount >= 3 Then
            tSubRecru = 0.3
        End If

        buildAmount += (TurnsBeforeRecruitSf1Type * (RoleCount - 1) * 55)
        If 0 > buildAmount Then
            buildAmount = 0
        End If

        ' sizeMod2 keeps the target from before the round cap so the alarm boosts below can blend
        ' it back in. Each round band caps the target at the largest of a fixed floor plus
        ' buildAmount, a share of manpower, and a share of the target itself. At round 10 with no
        ' role extras, 2000 manpower and a target of 700 give max(110, 280, 154) = 280. A target
        ' already below the cap is kept.
        Dim sizeMod2 As Integer = idealSoldier
        If data.Round < 8 Then
            'Model: Increase Early game: 80 min, 10% and 20%.
            idealSoldier = Math.Min(idealSoldier, CInt(Math.Max(80 + buildAmount, Math.Max(totalManpower * (0.1 + tSubRecru), CInt(idealSoldier * (0.2 + tSubRecru))))))
        ElseIf data.Round < 14 Then
            'Model: Increase Early game: 110 min, 14% and 22%.
            idealSoldier = Math.Min(idealSoldier, CInt(Math.Max(110 + buildAmount, Math.Max(totalManpower * (0.14 + tSubRecru), CInt(idealSoldier * (0.22 + tSubRecru))))))
        ElseIf data.Round < 19 Then
            'Model: Increase Early game: 120 min, 15% and 23.5%.
            idealSoldier = Math.Min(idealSoldier, CInt(Math.Max(120 + buildAmount, Math.Max(totalManpower * (0.15 + tSubRecru), CInt(idealSoldier * (0.235 + tSubRecru))))))
        ElseIf data.Round < 25 Then
            'Model: Increase Early game: 130 min, 16% and 25%.
            idealSoldier = Math.Min(idealSoldier, CInt(Math.Max(130 + buildAmount, Math.Max(totalManpower * (0.16 + tSubRecru), CInt(idealSoldier * (0.25 + tSubRecru))))))
        ElseIf data.Round < 35 Then
            'Model: Increase Early game: 140 min, 17% and 30%.
            idealSoldier = Math.Min(idealSoldier, CInt(Math.Max(140 + buildAmount, Math.Max(totalManpower * (0.17 + tSubRecru), CInt(idealSoldier * (0.3 + tSubRecru))))))
        ElseIf data.Round < 45 Then
            'Model: Increase Early game: 170 min, 21% and 35%.
            idealSoldier = Math.Min(idealSoldier, CInt(Math.Max(170 + buildAmount, Math.Max(totalManpower * (0.21 + tSubRecru), CInt(idealSoldier * (0.35 + tSubRecru))))))
        ElseIf data.Round < 55 Then
            'Model: Increase Early game: 170 min, 25% and 40%.
            idealSoldier = Math.Min(idealSoldier, CInt(Math.Max(170 + buildAmount, Math.Max(totalManpower * (0.25 + tSubRecru), CInt(idealSoldier * (0.4 + tSubRecru))))))
        ElseIf data.Round < 77 Then
            'Model: Increase Early game: 170 min, 30% and 45%.
            idealSoldier = Math.Min(idealSoldier, CInt(Math.Max(170 + buildAmount, Math.Max(totalManpower * (0.3 + tSubRecru), CInt(idealSoldier * (0.45 + tSubRecru))))))
        ElseIf data.Round < 100 Then
            'Model: Increase Early game: 170 min, 35% and 50%.
            idealSoldier = Math.Min(idealSoldier, CInt(Math.Max(170 + buildAmount, Math.Max(totalManpower * (0.35 + tSubRecru), CInt(idealSoldier * (0.5 + tSubRecru))))))
        Else
            'Model: Increase Early game: 170 min, 40% and 50%.
            idealSoldier = Math.Min(idealSoldier, CInt(Math.Max(170 + buildAmount, Math.Max(totalManpower * (0.4 + tSubRecru), CInt(idealSoldier * (0.5 + tSubRecru))))))
        End If

        ' At most one alarm flag is set, so at most one boost applies. The red boost takes the
        ' larger of the target plus 15 percent of manpower and a blend with the uncapped target. A
        ' target of 280, sizeMod2 700 and 2000 manpower give max(580, 245) = 580.
        If useRedAlarm Then
            idealSoldier = Math.Max(CInt(idealSoldier + (totalManpower * 0.15)), CInt((sizeMod2 * 0.5 + idealSoldier * 0.5) / 2))
        End If
        If useOrangeAlarm Then
            idealSoldier = Math.Max(CInt(idealSoldier + (totalManpower * 0.1)), CInt((sizeMod2 * 0.7 + idealSoldier * 0.3) / 2))
        End If
        If useYellowAlarm Then
            idealSoldier = Math.Max(CInt(idealSoldier + (totalManpower * 0.05)), CInt((sizeMod2 * 0.85 + idealSoldier * 0.15) / 2))
        End If

        VAR_IdealWorker = idealWorker
        VAR_IdealSoldier = idealSoldier

        ' When the target is below the current soldiers, it is lifted to current plus a small
        ' growth step instead of shrinking. The step is larger the smaller the target's share of
        ' manpower. With 500 soldiers, a target of 150 and 2000 manpower, 150 is under 10 percent,
        ' so the step is max(20, min(35, 100)) = 35 and the target becomes 535.
        If VAR_IdealSoldier < VAR_CurrentSoldier Then
            soldierIncrease = 0
            If idealSoldier < totalManpower * 0.1 Then
                soldierIncrease = Math.Max(20, Math.Min(CInt(VAR_CurrentSoldier * 0.07), CInt(totalManpower * 0.05)))
            ElseIf idealSoldier < totalManpower * 0.16 Then
                soldierIncrease = Math.Max(15, Math.Min(CInt(VAR_CurrentSoldier * 0.06), CInt(totalManpower * 0.04)))
            ElseIf idealSoldier < totalManpower * 0.22 Then
                soldierIncrease = Math.Max(10, Math.Min(CInt(VAR_CurrentSoldier * 0.05), CInt(totalManpower * 0.03)))
            ElseIf idealSoldier < totalManpower * 0.28 Then
                soldierIncrease = Math.Max(5, Math.Min(CInt(VAR_CurrentSoldier * 0.04), CInt(totalManpower * 0.02)))
            ElseIf idealSoldier < totalManpower * 0.34 Then
                soldierIncrease = Math.Max(2, Math.Min(CInt(VAR_CurrentSoldier * 0.02), CInt(totalManpower * 0.01)))
            Else
                soldierIncrease = 0
            End If

            VAR_IdealSoldier = VAR_CurrentSoldier + soldierIncrease

        End If


        ' itemNeed(7) is compared with a tenth of itemQty(7) plus all or part of
        ' itemProduction(7). The tighter the margin, the more a target above current soldiers is
        ' pulled back toward the current count. In the 90 percent band, 400 soldiers and a target
        ' of 700 give 264 + 231 = 495. When need does not exceed a tenth of stock plus 70 percent
        ' of production, nothing changes.
        If itemNeed(7) > itemQty(7) / 10 + itemProduction(7) Then
            If VAR_IdealSoldier > VAR_CurrentSoldier Then
                VAR_IdealSoldier = VAR_CurrentSoldier
            End If
        ElseIf itemNeed(7) > itemQty(7) / 10 + CInt(0.9 * itemProduction(7)) Then
            If VAR_IdealSoldier > VAR_CurrentSoldier Then
                VAR_IdealSoldier = CInt(0.66 * VAR_CurrentSoldier) + CInt(0.33 * VAR_IdealSoldier)
            End If
        ElseIf itemNeed(7) > itemQty(7) / 10 + CInt(0.8 * itemProduction(7)) Then
            If VAR_IdealSoldier > VAR_CurrentSoldier Then
                VAR_IdealSoldier = CInt(0.5 * VAR_CurrentSoldier) + CInt(0.5 * VAR_IdealSoldier)
            End If
        ElseIf itemNeed(7) > itemQty(7) / 10 + CInt(0.7 * itemProduction(7)) Then
            If VAR_IdealSoldier > VAR_CurrentSoldier Then
                VAR_IdealSoldier = CInt(0.33 * VAR_CurrentSoldier) + CInt(0.66 * VAR_IdealSoldier)
            End If

        End If
        ' Growth is capped near three times the current soldiers, or near 65 more when that is
        ' larger. The value written differs slightly from the test: 100 soldiers with a target of
        ' 400 give 310, and 20 soldiers give 85.
        If VAR_IdealSoldier > Math.Max(65 + VAR_CurrentSoldier, VAR_CurrentSoldier * 3) Then
            VAR_IdealSoldier = Math.Max(65 + VAR_CurrentSoldier, 10 + VAR_CurrentSoldier * 3)
        End If

        ' With navy in use and the HQ's historical variable 1025001 below 3, the target may not
        ' exceed current soldiers plus VAR_SoldierMissing. 500 soldiers, a target of 700 and 80
        ' missing give 580.
        If DrawMod.TGame.EventRelatedObj.Helper_NavyEnabled() Then
            navalThreat = data.HistoricalUnitObj(shqHisNr).GiveHisVarValue(1025001)
            If navalThreat < 3 AndAlso Not strategicAi.iNotUsingNavy Then
                soldierGap = (VAR_IdealSoldier - VAR_CurrentSoldier)
                If soldierGap > VAR_SoldierMissing Then
                    VAR_IdealSoldier = VAR_CurrentSoldier + VAR_SoldierMissing
                End If
            End If
        End If


        '#################################################################################################
        ' Vars: REDUCE need if low pop or worker amount.
        '#################################################################################################
        popReq = Math.Min(100, CInt(VAR_CurrentPop / 2))

        If VAR_CurrentPop * 1 < popReq Then
            popReq = 0
        ElseIf VAR_CurrentPop * 0.75 < popReq Then
            popReq = Math.Round(popReq / 10)
        ElseIf VAR_CurrentPop * 0.66 < popReq Then
            popReq = Math.Round(popReq / 4)
        ElseIf VAR_CurrentPop * 0.5 < popReq Then
            popReq = Math.Round(popReq / 2)
        End If

        ' A large pop shortage relative to current population shrinks popReq. With 300 pop, a
        ' shortage of 120 is above 100, so popReq drops to a third; a shortage above 150 drops it
        ' to 0.
        If VAR_PopShortage > 0 Then
            popAmount = VAR_PopShortage
            If popAmount > VAR_CurrentPop / 2 Then
                popReq = 0
            ElseIf popAmount > VAR_CurrentPop / 3 Then
                popReq = Math.Round(popReq / 3)
            ElseIf popAmount > VAR_CurrentPop / 5 Then
                popReq = Math.Round(popReq / 1.5)
            End If
        End If

        ' Workers already above the ideal cut popReq further, down to zero once they exceed 130
        ' percent of VAR_IdealWorker.
        If VAR_CurrentWorker > VAR_IdealWorker * 1.3 Then
            popReq = 0
        ElseIf VAR_CurrentWorker > VAR_IdealWorker * 1.2 Then
            popReq = Math.Round(popReq / 9)
        ElseIf VAR_CurrentWorker > VAR_IdealWorker * 1.1 Then
            popReq = Math.Round(popReq / 6)
        ElseIf VAR_CurrentWorker > VAR_IdealWorker * 1 Then
            popReq = Math.Round(popReq / 3)
        End If

        ' A share of the free pop reserve is then always added, larger as the reserve grows
        ' against the population. A reserve of 90 with 300 pop is not above 90 but is above 60, so
        ' it adds 45.
        If VAR_FreePopReserve > VAR_CurrentPop * 0.5 Then
            popReq += CInt(VAR_FreePopReserve * 0.9)
        ElseIf VAR_FreePopReserve > VAR_CurrentPop * 0.4 Then
            popReq += CInt(VAR_FreePopReserve * 0.8)
        ElseIf VAR_FreePopReserve > VAR_CurrentPop * 0.3 Then
            popReq += CInt(VAR_FreePopReserve * 0.65)
        ElseIf VAR_FreePopReserve > VAR_CurrentPop * 0.2 Then
            popReq += CInt(VAR_FreePopReserve * 0.5)
        ElseIf VAR_FreePopReserve > VAR_CurrentPop * 0.1 Then
            popReq += CInt(VAR_FreePopReserve * 0.35)
        Else
            popReq += CInt(VAR_FreePopReserve * 0.2)
        End If

        '===============================================================
        ' Limit ideal workers by the new food income.
        '===============================================================
        recruiMod = newItems.FindWeight(7, -1, -1, -1, -1, -1)

        If recruiMod <= 0 Then
            VAR_IdealWorker = Math.Min(VAR_IdealWorker, VAR_CurrentWorker - VAR_FreeWorkerReserve)
            VAR_FreeWorkerReserve = 0
        ElseIf recruiMod > 0 Then
            foodSurplus = recruiMod / 2

            VAR_IdealWorker = Math.Min(VAR_IdealWorker, VAR_CurrentWorker - VAR_FreeWorkerReserve + foodSurplus)
            If VAR_IdealWorker - VAR_CurrentWorker > VAR_FreeWorkerReserve Then
                VAR_FreeWorkerReserve = VAR_IdealWorker - VAR_CurrentWorker
            End If

        End If

        '===============================================================
        ' New Shortage
        '===============================================================

        VAR_WorkerExcess = VAR_CurrentWorker - VAR_WorkerJobsMax
        If VAR_WorkerExcess < 0 Then
            VAR_WorkerExcess = 0
        End If

        VAR_WorkerShortage = VAR_WorkerJobsMax - VAR_CurrentWorker
        If VAR_WorkerShortage < 0 Then
            VAR_WorkerShortage = 0
        End If

        ' The reserve never stays below the gap between ideal and current workers.
        If VAR_FreeWorkerReserve < VAR_IdealWorker - VAR_CurrentWorker Then
            VAR_FreeWorkerReserve = VAR_IdealWorker - VAR_CurrentWorker
        End If

        '#################################################################################################
        ' Keep a minimum free worker reserve based on population.
        '#################################################################################################
        If data.Round <= 20 Then
            If VAR_FreeWorkerReserve < VAR_CurrentPop * 0.1 Then
                VAR_FreeWorkerReserve += Math.Round((VAR_CurrentPop * 0.1) - VAR_FreeWorkerReserve)
            End If
        ElseIf data.Round <= 40 Then
            If VAR_FreeWorkerReserve < VAR_CurrentPop * 0.15 Then
                VAR_FreeWorkerReserve += Math.Round((VAR_CurrentPop * 0.15) - VAR_FreeWorkerReserve)
            End If
        ElseIf data.Round <= 70 Then
            If VAR_FreeWorkerReserve < VAR_CurrentPop * 0.2 Then
                VAR_FreeWorkerReserve += Math.Round((VAR_CurrentPop * 0.2) - VAR_FreeWorkerReserve)
            End If
        ElseIf data.Round <= 110 Then
            If VAR_FreeWorkerReserve < VAR_CurrentPop * 0.25 Then
                VAR_FreeWorkerReserve += Math.Round((VAR_CurrentPop * 0.25) - VAR_FreeWorkerReserve)
            End If
        ElseIf data.Round <= 150 Then
            If VAR_FreeWorkerReserve < VAR_CurrentPop * 0.3 Then
                VAR_FreeWorkerReserve += Math.Round((VAR_CurrentPop * 0.3) - VAR_FreeWorkerReserve)
            End If
        Else
            If VAR_FreeWorkerReserve < VAR_CurrentPop * 0.35 Then
                VAR_FreeWorkerReserve += Math.Round((VAR_CurrentPop * 0.35) - VAR_FreeWorkerReserve)
            End If
        End If
        ' VAR_FreeWorkerReservePlus starts from the final reserve and then adds popReq divided by
        ' the asset load.
        VAR_FreeWorkerReservePlus = VAR_FreeWorkerReserve
        '#################################################################################################
        ' Reduce the extra reserve by the load of staffed assets in the zones.
        '#################################################################################################
        assetLoad = assetMaxCount / Math.Max(1, CInt(zoneAssetCount / 15))

        If assetMaxCount > 0 Then
            popReq = popReq / (assetLoad + 1)
        End If
        VAR_FreeWorkerReservePlus += popReq


        '#################################################################################################
        ' Limit soldier growth when the nation grows and holds the upper hand.
        '#################################################################################################

        If tSizeMin20 > 40 And tSizeMin10 > 20 And tSizeMin5 >= 0 And VAR_FORCERATIO >= 1 Then
            VAR_IdealSoldier = Math.Min(Math.Max(CInt(popReq * 0.05), VAR_CurrentSoldier + 40), VAR_IdealSoldier)
        ElseIf tSizeMin20 > 20 And tSizeMin10 > 10 And tSizeMin5 >= 0 And VAR_FORCERATIO >= 1 Then
            VAR_IdealSoldier = Math.Min(Math.Max(CInt(popReq * 0.05), VAR_CurrentSoldier + 40), VAR_IdealSoldier)
        ElseIf tSizeMin20 > 10 And tSizeMin10 > 5 And tSizeMin5 >= 0 And tSizeMin2 >= 0 And VAR_FORCERATIO >= 1 Then
            VAR_IdealSoldier = Math.Min(Math.Max(CInt(popReq * 0.05), VAR_CurrentSoldier + 40), VAR_IdealSoldier)
        End If

        ' When unit food need is more than 3.3 times unit food stock, the target is cut to 75
        ' percent of current soldiers and missing soldiers are dropped. Above 2.4 times, the
        ' target is held at the current count and missing soldiers are cut to a third.
        If VAR_UnitsIdealFood > VAR_UnitsCurrentFood * 3.3 Then
            VAR_IdealSoldier = Math.Min(VAR_IdealSoldier, CInt(VAR_CurrentSoldier * 0.75))
            VAR_SoldierMissing = 0

        ElseIf VAR_UnitsIdealFood > VAR_UnitsCurrentFood * 2.4 Then
            VAR_IdealSoldier = Math.Min(VAR_IdealSoldier, CInt(VAR_CurrentSoldier * 1.0F))
            VAR_SoldierMissing = CInt(VAR_SoldierMissing / 3)

        End If

        ' maxRecruits grows with the current soldier count, from 70 under 30 soldiers to 700 at
        ' 4000 or more.
        maxRecruits = 0
        If VAR_CurrentSoldier < 30 Then
            maxRecruits = 70
        ElseIf VAR_CurrentSoldier < 100 Then
            maxRecruits = 90
        ElseIf VAR_CurrentSoldier < 200 Then
            maxRecruits = 130
        ElseIf VAR_CurrentSoldier < 300 Then
            maxRecruits = 170
        ElseIf VAR_CurrentSoldier < 500 Then
            maxRecruits = 210
        ElseIf VAR_CurrentSoldier < 700 Then
            maxRecruits = 250
        ElseIf VAR_CurrentSoldier < 900 Then
            maxRecruits = 300
        ElseIf VAR_CurrentSoldier < 1200 Then
            maxRecruits = 350
        ElseIf VAR_CurrentSoldier < 1600 Then
            maxRecruits = 400
        ElseIf VAR_CurrentSoldier < 2000 Then
            maxRecruits = 450
        ElseIf VAR_CurrentSoldier < 3000 Then
            maxRecruits = 500
        ElseIf VAR_CurrentSoldier < 4000 Then
            maxRecruits = 600
        Else
            maxRecruits = 700
        End If
        ' The target is saved as it stands before the recruit check, so the log can show both
        ' values.
        VAR_IdealSoldier_BeforeMaxRecruit = VAR_IdealSoldier

        Dim tFrigate As Boolean = False
        ' When the navy is in use, tFrigate is set for a naval threat below 3. The HQ's historical
        ' variable 1025004 receives the free pop reserve, with a minimum of one percent of
        ' population, so 5000 pop with a reserve of 20 writes 50.
        If DrawMod.TGame.EventRelatedObj.Helper_NavyEnabled() Then
            navalThreat = data.HistoricalUnitObj(shqHisNr).GiveHisVarValue(1025001)
            If Not strategicAi.iNotUsingNavy Then
                If navalThreat < 3 Then
                    tFrigate = True
                End If
                popReq = VAR_FreePopReserve
                If popReq < VAR_CurrentPop / 100 Then
                    popReq = CInt(VAR_CurrentPop / 100)
                End If
                data.HistoricalUnitObj(shqHisNr).SetHisVarValue(1025004, popReq)
            End If
        End If

        ' When recruits exceed maxRecruits and tFrigate is not set, the target becomes soldiers
        ' plus recruits. 250 soldiers give a maxRecruits of 170, so 200 recruits set the target to
        ' 450.
        If VAR_CurrentRecruits > maxRecruits And Not tFrigate Then
            VAR_IdealSoldier = VAR_CurrentRecruits + VAR_CurrentSoldier
        End If

        ' An active construction block is lifted once there is any free worker reserve or the
        ' worker shortage is under 5; otherwise it stays and is logged.
        If shqConstructionBlock = True Then
            If (VAR_FreeWorkerReserve > 0 Or VAR_WorkerShortage < 5) Then
                shqConstructionBlock = False
            Else
                ai.AddLog("NO MORE CONSTRUCTION STARTS IN ZONE!")
            End If
        End If
        '=================================================================================================
        'DUE TO STAGING SYSTEM, EXPERIENCED GENERALS MAY NOT HAVE FULL PRODUCTION.
        '=================================================================================================


        Dim shqSldrPercent As Integer = 100 * VAR_CurrentSoldier / Math.Max(1, VAR_IdealSoldier)
        Dim shqStageReductor As Integer = 0

        If shqSldrPercent < 5 Then
            shqStageReductor = 3
        Else
            If shqSldrPercent < 11 Then
                shqStageReductor = 2
            Else
                If shqSldrPercent < 22 Then
                    shqStageReductor = 1
                End If
            End If
        End If


        If shqStageReductor > 0 Then
            newStage = shqStage - shqStageReductor
            If newStage < 1 Then
                newStage = 1
            End If
            ai.AddLog("REDUCED STAGE MODIFIED FROM " & shqStage.ToString & " to " & newStage.ToString & "!")
            shqStage = newStage

        End If

        '==============================================================================================
        ' Print to log the results for this SHQ.
        '==============================================================================================

        ai.AddLog("")
        ai.AddLog("VAR_CurrentPop = " & VAR_CurrentPop.ToString)
        ai.AddLog("VAR_FreePopReserve = " & VAR_FreePopReserve.ToString)
        ai.AddLog("")

        ai.AddLog("VAR_CurrentRecruits = " & VAR_CurrentRecruits.ToString)
        ai.AddLog("maxRecruits = " & maxRecruits.ToString)
        ai.AddLog("")

        ai.AddLog("VAR_CurrentSoldier = " & VAR_CurrentSoldier.ToString)
        ai.AddLog("VAR_IdealSoldier_BeforeMaxRecruit = " & VAR_IdealSoldier_BeforeMaxRecruit.ToString)

        ai.AddLog("VAR_IdealSoldier = " & VAR_IdealSoldier.ToString)
        ai.AddLog("VAR_SoldierMissing= " & VAR_SoldierMissing.ToString)
        ai.AddLog("")

        ai.AddLog("VAR_WorkerJobsMax (all assets active) = " & VAR_WorkerJobsMax.ToString)


        ai.AddLog("VAR_WorkerJobsCurrent = " & VAR_WorkerJobsCurrent.ToString)
        ai.AddLog("")

        ai.AddLog("VAR_CurrentWorker = " & VAR_CurrentWorker.ToString)
        ai.AddLog("VAR_IdealWorker= " & VAR_IdealWorker.ToString)
        ai.AddLog("VAR_WorkerShortage " & VAR_WorkerShortage.ToString)
        ai.AddLog("VAR_WorkerExcess " & VAR_WorkerExcess.ToString)
        ai.AddLog("VAR_FreeWorkerReserve = " & VAR_FreeWorkerReserve.ToString)
        ai.AddLog("VAR_FreeWorkerReservePlus = " & VAR_FreeWorkerReservePlus.ToString)
        ai.AddLog("")


        ai.AddLog("VAR_UnitCurrentFuel= " & VAR_UnitsCurrentFuel.ToString)
        ai.AddLog("VAR_UnitsIdealFuel= " & VAR_UnitsIdealFuel.ToString)

        ai.AddLog("VAR_UnitsFutureFuel= " & VAR_UnitsFutureFuel.ToString)
        ai.AddLog("")

        ai.AddLog("VAR_UnitsCurrentAmmo= " & VAR_UnitsCurrentAmmo.ToString)
        ai.AddLog("VAR_UnitsIdealAmmo= " & VAR_UnitsIdealAmmo.ToString)
        ai.AddLog("")

        ai.AddLog("VAR_UnitsCurrentFood= " & VAR_UnitsCurrentFood.ToString)
        ai.AddLog("VAR_UnitsIdealFood= " & VAR_UnitsIdealFood.ToString)
        ai.AddLog("")

        ai.AddLog("VAR_UnitsCurrentEnergy= " & VAR_UnitsCurrentEnergy.ToString)
        ai.AddLog("VAR_UnitsIdealEnergy= " & VAR_UnitsIdealEnergy.ToString)
        ai.AddLog("")

        ai.AddLog("VAR_UnitsCurrentAtomics= " & VAR_UnitsCurrentAtomics.ToString)
        ai.AddLog("VAR_UnitsIdealAtomics= " & VAR_UnitsIdealAtomics.ToString)
        ai.AddLog("")

        ai.AddLog("VAR_WorkerHunger= " & VAR_WorkerHunger.ToString)
        ai.AddLog("VAR_PopHunger= " & VAR_PopHunger.ToString)
        ai.AddLog("")

        ' Below 35, 50 or 66 percent of ideal unit fuel, a quarter, fifth or sixth of the ideal is
        ' added to itemNeed(1). An ideal of 800 with 200 held is under 280, so 200 is added. These
        ' steps add to the shared itemNeed entries rather than replacing them.
        If VAR_UnitsCurrentFuel < VAR_UnitsIdealFuel * 0.35 Then
            itemNeed(1) += CInt(VAR_UnitsIdealFuel / 4)
        ElseIf VAR_UnitsCurrentFuel < VAR_UnitsIdealFuel * 0.5 Then
            itemNeed(1) += CInt(VAR_UnitsIdealFuel / 5)
        ElseIf VAR_UnitsCurrentFuel < VAR_UnitsIdealFuel * 0.66 Then
            itemNeed(1) += CInt(VAR_UnitsIdealFuel / 6)
        End If

        ' Energy follows the same pattern at 40, 55 and 70 percent, adding a fifth, sixth or
        ' seventh of the ideal.
        If VAR_UnitsCurrentEnergy < VAR_UnitsIdealEnergy * 0.4 Then
            itemNeed(15) += CInt(VAR_UnitsIdealEnergy / 5)
        ElseIf VAR_UnitsCurrentEnergy < VAR_UnitsIdealEnergy * 0.55 Then
            itemNeed(15) += CInt(VAR_UnitsIdealEnergy / 6)
        ElseIf VAR_UnitsCurrentEnergy < VAR_UnitsIdealEnergy * 0.7 Then
            itemNeed(15) += CInt(VAR_UnitsIdealEnergy / 7)
        End If


        ' Atomics round the largest step up and the others down. An ideal of 10 with 2 held is
        ' under 3.3, so the ceiling of 10 / 6, which is 2, is added.
        If VAR_UnitsCurrentAtomics < VAR_UnitsIdealAtomics * 0.33 Then
            itemNeed(4) += CInt(Math.Ceiling(VAR_UnitsIdealAtomics / 6))
        ElseIf VAR_UnitsCurrentAtomics < VAR_UnitsIdealAtomics * 0.55 Then
            itemNeed(4) += CInt(Math.Floor(VAR_UnitsIdealAtomics / 8))
        ElseIf VAR_UnitsCurrentAtomics < VAR_UnitsIdealAtomics * 0.75 Then
            itemNeed(4) += CInt(Math.Floor(VAR_UnitsIdealAtomics / 10))
        End If
        ai.AddLog("Updated Fuel Need: " & itemNeed(1).ToString)
        ai.AddLog("Updated Energy Need: " & itemNeed(15).ToString)
        ai.AddLog("Updated Atomics Need: " & itemNeed(4).ToString)
        ' The log is written under subLog, the name built at the start from logAddition.
        ai.WriteLog(subLog)

    End Sub

End Class
