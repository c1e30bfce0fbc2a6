' Three routines of this partial class run zone management for the regime RegimeId, mostly by
' reading and rewriting per-zone values such as "pop" and "worker" in the string list at
' slotZoneKeys. MoveRecruitWorkers shifts people between "pop" and "worker" to cover the worker
' shortage or release excess workers. It then repeatedly moves workers from better-covered zones
' to worse-covered ones and writes each zone's order columns, including a recruit quota.
' IncorporationAndHappiness hands regime credits to zones as public credits, raises happiness,
' lowers unrest and danger, and can end occupation mode. FoundNewCity may found towns in
' neighbouring empty zones and raises city levels from head counts.
Imports System.Math
Partial Public Class Shadow_Economic_AI





    ''' <summary>
    ''' Works in three phases. First it converts item 9 held by the SHQ unit into workers for
    ''' shqZoneId. Then a loop, repeated until nothing moves or the search budget runs out, recruits
    ''' or fires workers per zone and moves one batch of workers between zones. Last, it writes the
    ''' order columns for each owned zone. It relies on the VAR_ fields, zoneList and the slot
    ''' indices already holding this turn's values.
    ''' </summary>
    Public Sub ManualZoneManagement_MoveRecruitWorkers()
        Dim x As Integer
        Dim zoneid As Integer
        Dim tempint As Integer
        Dim tempint2 As Integer
        Dim templist As SimpleList

        Dim cutter(99) As SimpleList

        Dim zonepop As Integer
        Dim needWorker As Integer
        Dim zoneJobs As Integer
        Dim totalNeed As Integer
        Dim excessBudget As Integer
        Dim t As Integer
        Dim tpop As Integer
        Dim searchnr As Integer


        ' Two views of demand, each floored at 0, and the larger one wins. Example: ideal 500 and
        ' current 450 give 50; 520 jobs minus (450 + 30 reserve) gives 40; totalNeed is 50.
        needWorker = VAR_IdealWorker - VAR_CurrentWorker
        zoneJobs = VAR_WorkerJobsCurrent - (VAR_CurrentWorker + VAR_FreeWorkerReservePlus)
        If needWorker < 0 Then
            needWorker = 0
        End If
        If zoneJobs < 0 Then
            zoneJobs = 0
        End If
        totalNeed = System.Math.Max(needWorker, zoneJobs)

  
        Dim worked As Boolean
        Dim searchCounter As Integer
        Dim smallNeed As Integer
        Dim zonestat_need As Integer
        Dim zonestat_currentworker As Integer
        Dim zonestat_pop As Integer

        ' Demand is capped at VAR_WorkerShortage. The excess budget is only kept when there is no
        ' demand at all, so a turn that recruits never fires; the firing branch then releases 0.
        excessBudget = VAR_WorkerExcess
        If totalNeed > VAR_WorkerShortage Then
            totalNeed = VAR_WorkerShortage
        End If
        If totalNeed > 0 Then
            excessBudget = 0
        End If

        ' Only the part of the SHQ's item 9 stock beyond the unfilled soldier places is used, and
        ' only half of it. Example: stock 100 and a soldier gap of 40 leave 60, so 30 workers are
        ' added to the SHQ's zone. The 30 are taken off the shortage and removed from the unit's
        ' stock.
        zonestat_need = data.UnitObj(shqUnitNr).items.list.FindWeight(9, -1, -1, -1, -1, -1)
        If zonestat_need > VAR_IdealSoldier - VAR_CurrentSoldier And zonestat_need > 0 And shqZoneId > 0 Then
            tempint = zonestat_need - System.Math.Max(0, VAR_IdealSoldier - VAR_CurrentSoldier)
            tempint = tempint / 2
            If tempint > 0 Then
                ai.AddLog("Zone #" & shqZoneId.ToString & " has gotten " & tempint.ToString & " recruits from SHQ to act as workers.")
                Dim ts As String = data.StringListObj(slotZoneKeys).GetData2(0, shqZoneId, 1, "worker", 2)
                zonestat_currentworker = CInt(Val(ts))
                zonestat_currentworker = zonestat_currentworker + tempint
                VAR_WorkerShortage = VAR_WorkerShortage - tempint
                ' The shortage just fell, so demand is capped again and cannot go below 0.
                If totalNeed > VAR_WorkerShortage Then
                    totalNeed = System.Math.Max(0, VAR_WorkerShortage)
                End If
                data.StringListObj(slotZoneKeys).SetData2(0, shqZoneId, 1, "worker", 2, zonestat_currentworker, False)
                data.UnitObj(shqUnitNr).items.list.RemoveWeight(9, tempint, 0, 0, 0, 0, 0, True, False, True)
            End If
        End If

        templist = New SimpleList()

        worked = True
        ' The move budget is two moves per zone, changed by the regime's ProdBonus. Example with 5
        ' zones (Counter 4): 10 moves. With ProdBonus <= 0 this becomes Max(10/5, 2) = 2. With
        ' ProdBonus = 100 it becomes Max(10/3, 4) = 4.
        searchCounter = (zoneList.Counter + 1) * 2

        If (TGame.Data.RegimeObj(TGame.Data.Turn).ProdBonus <= 0) Then
            searchCounter = System.Math.Max((searchCounter / 5), 2)
        End If
        If TGame.Data.RegimeObj(TGame.Data.Turn).ProdBonus = 100 Then
            searchCounter = System.Math.Max((searchCounter / 3), 4)
        End If

        ' Every pass rebuilds the coverage table from the current values, makes at most one
        ' transfer and starts again. Recruiting and firing also run inside every pass, so
        ' totalNeed and excessBudget shrink from pass to pass.
        While worked
            Dim tempList2 As New SimpleList()
            ' The slotZones columns read here are the zone id (0), the population (1), the
            ' location id (6) and the owning regime (8). Only zones of this regime that are also
            ' in zoneList, with a location that resolves, take part.
            For x = 0 To data.StringListObj(slotZones).Length
                zoneid = CInt(Val(data.StringListObj(slotZones).Data(x, 0)))
                zonepop = CInt(Val(data.StringListObj(slotZones).Data(x, 1)))
                tempint = CInt(Val(data.StringListObj(slotZones).Data(x, 6)))
                tempint2 = CInt(Val(data.StringListObj(slotZones).Data(x, 8)))

                If tempint2 = RegimeId And zoneList.FindNr(zoneid, -1, -1, -1, -1, -1) > -1 Then
                    If tempint > 0 Then
                        Dim lSpot As Integer = ai.game.HandyFunctionsObj.GetLocationByID(tempint)
                        If lSpot > -1 Then
                            Dim sx As Integer = data.LocObj(lSpot).X
                            Dim sy As Integer = data.LocObj(lSpot).Y
                            ' The scan below reads slotAssetPresentation right after this call for
                            ' zoneid, and adds up column 3 of its "workerPoints" rows as the
                            ' zone's worker need.
                            ai.game.EventRelatedObj.ExecMakeAssetPresentation("SE_Data", 0, -1, zoneid, "", False, False, False, False, False, False, False, Nothing, Nothing, False, False, False)

                            zonestat_need = 0
                            zonestat_currentworker = 0
                            zonestat_pop = 0
                            For searchnr = 0 To data.StringListObj(slotAssetPresentation).Length
                                If data.StringListObj(slotAssetPresentation).Data(searchnr, 1) = "workerPoints" Then
                                    zonestat_need = zonestat_need + CInt(Val(data.StringListObj(slotAssetPresentation).Data(searchnr, 3)))
                                End If
                            Next
                            zonestat_pop = zonestat_pop + CInt(Val(data.StringListObj(slotZoneKeys).GetData2(0, zoneid, 1, "pop", 2)))
                            templist.AddWeight(zoneid, zonestat_pop, 0, 0, 0, 0, 0, True, False, False)
                            zonestat_currentworker = zonestat_currentworker + CInt(Val(data.StringListObj(slotZoneKeys).GetData2(0, zoneid, 1, "worker", 2)))
                            ' Score = workers minus need. It is then adjusted by any hiring or
                            ' firing below and logged as the zone's workerExcess score.
                            tempint = zonestat_currentworker - zonestat_need
                            ' A zone can give at most an eighth of its "pop" to recruiting per
                            ' pass. Example: pop 400 caps recruiting at 50. With totalNeed 80, the
                            ' zone recruits 50 and 30 remain for later zones or passes.
                            zonestat_pop = zonestat_pop / 8
                            smallNeed = totalNeed
                            t = LISTVAR_ZoneWorkerJobs.FindWeight(zoneid, -1, -1, -1, -1, -1)

                            If smallNeed > zonestat_pop Then
                                smallNeed = zonestat_pop
                            End If

                            If smallNeed > 0 Then
                                tpop = CInt(Val(data.StringListObj(slotZoneKeys).GetData2(0, zoneid, 1, "pop", 2)))
                                tpop = tpop - smallNeed
                                data.StringListObj(slotZoneKeys).SetData2(0, zoneid, 1, "pop", 2, tpop, False)
                                tpop = CInt(Val(data.StringListObj(slotZoneKeys).GetData2(0, zoneid, 1, "worker", 2)))
                                tpop = tpop + smallNeed
                                tempint = tempint + smallNeed
                                VAR_WorkerShortage = VAR_WorkerShortage - smallNeed
                                totalNeed = totalNeed - smallNeed
                                data.StringListObj(slotZoneKeys).SetData2(0, zoneid, 1, "worker", 2, tpop, False)
                                ai.AddLog("Zone #" & zoneid.ToString & " has recruited " & smallNeed.ToString & " workers.")
                            ElseIf VAR_CurrentWorker > 0 Then
                                ' Zones with nothing to recruit give back excess workers in
                                ' proportion to their share of the regime's workers. Example:
                                ' budget 60, zone workers 200, regime workers 600 gives 20. The
                                ' result is capped by the remaining budget and by the zone's own
                                ' workers. The VAR_CurrentWorker > 0 test avoids dividing by zero.
                                zonestat_pop = CInt(excessBudget * (CDbl(zonestat_currentworker) / CDbl(VAR_CurrentWorker)))
                                If zonestat_pop > excessBudget Then
                                    zonestat_pop = excessBudget
                                End If
                                If zonestat_pop > zonestat_currentworker Then
                                    zonestat_pop = zonestat_currentworker
                                End If
                                tpop = CInt(Val(data.StringListObj(slotZoneKeys).GetData2(0, zoneid, 1, "pop", 2)))
                                tpop = tpop + zonestat_pop
                                data.StringListObj(slotZoneKeys).SetData2(0, zoneid, 1, "pop", 2, tpop, False)
                                tpop = CInt(Val(data.StringListObj(slotZoneKeys).GetData2(0, zoneid, 1, "worker", 2)))
                                tpop = tpop - zonestat_pop
                                tempint = tempint - zonestat_pop
                                excessBudget = excessBudget - zonestat_pop
                                data.StringListObj(slotZoneKeys).SetData2(0, zoneid, 1, "worker", 2, tpop, False)
                                ai.AddLog("Zone #" & zoneid.ToString & " has fired " & zonestat_pop.ToString & " workers.")
                            End If
                            ai.AddLog("Zone #" & zoneid.ToString & " has a workerExcess score of " & tempint.ToString)

                            ' Coverage is the percentage of need that is staffed. Example: 90
                            ' workers for a need of 120 gives 75. A zone with no need gets
                            ' coverage 0, and its stored need becomes 1.
                            If zonestat_need > 0 Then
                                tpop = CInt(100 * zonestat_currentworker / zonestat_need)
                            Else
                                tpop = 0
                                zonestat_need = 1
                            End If
                            ' Each entry is keyed by zone id and weighted by coverage. The values
                            ' stored after the weight are, in argument order: excess score, need,
                            ' current workers, and need minus workers.
                            tempList2.Add(zoneid, tpop, tempint, zonestat_need, zonestat_currentworker, zonestat_need - zonestat_currentworker, 0, True, False)
                        End If
                    End If
                End If
            Next

            ' The list is sorted in reverse by weight. The outer loop then walks it from the last
            ' entry back, and only entries under 100% coverage act as receivers.
            tempList2.ReverseSort()

            worked = False
            For tempint = tempList2.Counter To 0 Step -1
                If tempList2.Weight(tempint) < 100 Then
                    For x = 0 To tempList2.Counter
                        ' A donor must beat the receiver's coverage by more than 10 percent.
                        ' Example: a receiver at 60 needs a donor above 66.
                        If tempList2.Weight(x) > tempList2.Weight(tempint) * 1.1 Then
                            ' The batch is the coverage gap, taken as a fraction, applied to a
                            ' receiver value and to a donor value; the smaller result wins. It is
                            ' then capped by two more receiver values. Example: a gap of 50 points
                            ' on 120 gives 60 and on 200 gives 100, so 60 is kept. If it still
                            ' exceeds 90% of the donor amount, it is cut to the smaller of 10% of
                            ' that amount and half of itself.
                            zonestat_need = CInt(tempList2.Data2(tempint) * ((tempList2.Weight(x) - tempList2.Weight(tempint)) / 100))
                            zonestat_pop = CInt(tempList2.Data3(x) * ((tempList2.Weight(x) - tempList2.Weight(tempint)) / 100))
                            If zonestat_need > zonestat_pop Then
                                zonestat_need = zonestat_pop
                            End If
                            If zonestat_need > tempList2.Data4(tempint) Then
                                zonestat_need = tempList2.Data4(tempint)
                            End If
                            If zonestat_need > tempList2.Data3(tempint) Then
                                zonestat_need = tempList2.Data3(tempint)
                            End If
                            If zonestat_need > zonestat_pop * 0.9 Then
                                zonestat_need = System.Math.Min((zonestat_pop * 0.1), (zonestat_need / 2))
                            End If


                            ' Batches of one worker or fewer are ignored. A pass that moves
                            ' nothing leaves worked False, which ends the outer loop.
                            If zonestat_need > 1 Then
                                zonestat_pop = CInt(Val(data.StringListObj(slotZoneKeys).GetData2(0, tempList2.Id(tempint), 1, "worker", 2)))
                                zonestat_pop = zonestat_pop + zonestat_need
                                data.StringListObj(slotZoneKeys).SetData2(0, tempList2.Id(tempint), 1, "worker", 2, zonestat_pop, True)
                                zonestat_pop = CInt(Val(data.StringListObj(slotZoneKeys).GetData2(0, tempList2.Id(x), 1, "worker", 2)))
                                zonestat_pop = zonestat_pop - zonestat_need
                                ' The donor's worker count is floored at 0 before it is written
                                ' back.
                                If 0 > zonestat_pop Then
                                    zonestat_pop = 0
                                End If
                                data.StringListObj(slotZoneKeys).SetData2(0, tempList2.Id(x), 1, "worker", 2, zonestat_pop, True)
                                searchCounter = searchCounter - 1
                                worked = True
                                ai.AddLog("Moved " & zonestat_need.ToString & " workers from zone#" & tempList2.Id(x).ToString & " to zone#" & tempList2.Id(tempint).ToString & ".")
                            End If
                        End If
                        ' After one transfer both loops stop, because the table's coverage values
                        ' are out of date. The next pass recomputes them.
                        If worked Then
                            Exit For
                        End If
                    Next

                    If worked Then Exit For
                End If
            Next
            If searchCounter < 1 Then
                Exit While
            End If

        End While

        ' Second phase: every owned zone in zoneList gets fixed values in order columns 2 to 6, 8
        ' and 9. Column 7 gets a recruit quota worked out from soldier targets.
        For x = 0 To data.StringListObj(slotZones).Length
            zoneid = CInt(Val(data.StringListObj(slotZones).Data(x, 0)))
            tempint2 = CInt(Val(data.StringListObj(slotZones).Data(x, 8)))

            If tempint2 = RegimeId And zoneList.FindNr(zoneid, -1, -1, -1, -1, -1) > -1 Then
                data.StringListObj(slotZoneOrders).SetData(0, zoneid, 2, 0, False)
                data.StringListObj(slotZoneOrders).SetData(0, zoneid, 3, 0, False)
                data.StringListObj(slotZoneOrders).SetData(0, zoneid, 4, 0, False)
                data.StringListObj(slotZoneOrders).SetData(0, zoneid, 5, 1, False)
                data.StringListObj(slotZoneOrders).SetData(0, zoneid, 6, 0, False)

                ' The zone's LISTVAR_ZonePopJob weight sets how far the soldier target moves from
                ' the current count toward the ideal. Example: ideal 200, current 100, weight 70
                ' gives 0.6 * 200 + 0.4 * 100 = 160. Weights of 105 or more use the full ideal.
                t = LISTVAR_ZonePopJob.FindWeight(zoneid, -1, -1, -1, -1, -1)

                tpop = VAR_IdealSoldier

                If t < 50 Then
                    tpop = CInt(VAR_IdealSoldier * 0.2 + VAR_CurrentSoldier * 0.8)
                ElseIf t < 65 Then
                    tpop = CInt(VAR_IdealSoldier * 0.4 + VAR_CurrentSoldier * 0.6)
                ElseIf t < 80 Then
                    tpop = CInt(VAR_IdealSoldier * 0.6 + VAR_CurrentSoldier * 0.4)

                ElseIf t < 105 Then
                    tpop = CInt(VAR_IdealSoldier * 0.75 + VAR_CurrentSoldier * 0.25)
                End If


                ' Alarm factor is 1, 2, 4 or 6. The checks run from lowest to highest, so the
                ' highest alarm that is set wins.
                zonestat_currentworker = 1
                If useYellowAlarm = True Then
                    zonestat_currentworker = 2
                End If
                If useOrangeAlarm = True Then
                    zonestat_currentworker = 4
                End If
                If useRedAlarm = True Then
                    zonestat_currentworker = 6
                End If



                ' Recruits already in training count toward the target together with soldiers. A
                ' quota is only set while their sum is below the target.
                zonestat_pop = VAR_CurrentRecruits + VAR_CurrentSoldier
                If tpop > zonestat_pop Then
                    ' The shortage, divided by the alarm factor, is compared with 10% of pop plus
                    ' workers. Example: shortage 300 with orange (4) gives 75, against 10% of 1000
                    ' = 100, so the lighter-shortage divisors are used.
                    If VAR_WorkerShortage / zonestat_currentworker <= (VAR_CurrentPop + VAR_CurrentWorker) * 0.1 Then
                        If zonestat_pop < tpop Then
                            ' The quota is a share of the zone's pop plus workers, larger under
                            ' stronger alarms, at least 1, and never more than the remaining
                            ' soldier gap. Example: 600 people with no alarm gives 600 / 20 = 30;
                            ' a gap of 20 lowers it to 20.
                            zonestat_need = CInt(Val(data.StringListObj(slotZoneKeys).GetData2(0, zoneid, 1, "pop", 2))) + CInt(Val(data.StringListObj(slotZoneKeys).GetData2(0, zoneid, 1, "worker", 2)))
                            If useRedAlarm = True Then
                                zonestat_need = CInt(zonestat_need / 8)
                            ElseIf useOrangeAlarm = True Then
                                zonestat_need = CInt(zonestat_need / 12)
                            ElseIf useYellowAlarm = True Then
                                zonestat_need = CInt(zonestat_need / 16)
                            Else
                                zonestat_need = CInt(zonestat_need / 20)
                            End If
                            If zonestat_need < 1 Then zonestat_need = 1

                            If zonestat_need > tpop - zonestat_pop Then
                                zonestat_need = tpop - zonestat_pop
                            End If
                            data.StringListObj(slotZoneOrders).SetData(0, zoneid, 7, zonestat_need, False)
                        ElseIf zonestat_pop < tpop * 1.25 Then
                            zonestat_need = CInt(Val(data.StringListObj(slotZoneKeys).GetData2(0, zoneid, 1, "pop", 2))) + CInt(Val(data.StringListObj(slotZoneKeys).GetData2(0, zoneid, 1, "worker", 2)))

                            zonestat_need = CInt(zonestat_need / 40)
                            If zonestat_need < 1 Then zonestat_need = 1

                            If zonestat_need > tpop - zonestat_pop Then
                                zonestat_need = tpop - zonestat_pop
                            End If
                            data.StringListObj(slotZoneOrders).SetData(0, zoneid, 7, zonestat_need, False)
                        Else
                            data.StringListObj(slotZoneOrders).SetData(0, zoneid, 7, 0, False)
                        End If
                    Else
                        ' With a heavy worker shortage the divisors are larger, so zones give
                        ' fewer people to recruiting. Example: 600 people with no alarm gives 600
                        ' / 30 = 20.
                        If zonestat_pop < tpop Then
                            zonestat_need = CInt(Val(data.StringListObj(slotZoneKeys).GetData2(0, zoneid, 1, "pop", 2))) + CInt(Val(data.StringListObj(slotZoneKeys).GetData2(0, zoneid, 1, "worker", 2)))
                            If useRedAlarm = True Then
                                zonestat_need = CInt(zonestat_need / 14)
                            ElseIf useOrangeAlarm = True Then
                                zonestat_need = CInt(zonestat_need / 18)
                            ElseIf useYellowAlarm = True Then
                                zonestat_need = CInt(zonestat_need / 24)
                            Else
                                zonestat_need = CInt(zonestat_need / 30)
                            End If
                            If zonestat_need < 1 Then zonestat_need = 1

                            If zonestat_need > tpop - zonestat_pop Then
                                zonestat_need = tpop - zonestat_pop
                            End If
                            data.StringListObj(slotZoneOrders).SetData(0, zoneid, 7, zonestat_need, False)
                        Else
                            data.StringListObj(slotZoneOrders).SetData(0, zoneid, 7, 0, False)
                        End If
                    End If
                Else
                    data.StringListObj(slotZoneOrders).SetData(0, zoneid, 7, 0, False)
                End If

                data.StringListObj(slotZoneOrders).SetData(0, zoneid, 8, 0, False)
                data.StringListObj(slotZoneOrders).SetData(0, zoneid, 9, 1, False)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Handles each zone in zoneList in turn. It hands out public credits, moves happiness, unrest
    ''' and danger, and may end occupation mode, then writes the zone's keys. The regime's "credits"
    ''' total is taken from as it goes and stored once after the loop.
    ''' </summary>
    Public Sub ManualZoneManagement_IncorporationAndHappiness()
        Dim x As Integer
        Dim zoneid As Integer
        Dim publicCredits As Integer
        Dim zonePublicCredits As Integer
        Dim statInt(17) As Integer
        Dim tstr As String
        Dim vx As Integer
        Dim searchnr As Integer
        Dim addX As Integer
        Dim aLevel As Integer
        Dim wLevel As Integer
        Dim happAdd As Integer
        Dim popHappAdd As Integer
        Dim workerHappAdd As Integer
        Dim idNr As Integer
        Dim regimePeople As Integer
        Dim zonePeople As Integer
        Dim traditionLevel As Integer



        ' Resolved once before the loop; the tradition lookup for each zone's people reads this
        ' list.
        idNr = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Data", 308, 0, 0))

        ' Regime credits below 0 count as 0 for the split.
        vx = CInt(Val(data.StringListObj(slotRegimeKeys).GetData2(0, RegimeId, 1, "credits", 2)))
        If vx < 0 Then vx = 0


        ' One share is credits split over SHQs, then over zones, then divided by 8. Example: 48000
        ' credits, 2 SHQs and 3 zones give 24000, then 8000, then 1000.
        publicCredits = vx / System.Math.Max(1, ShqList.Counter + 1)
        publicCredits = publicCredits / System.Math.Max(zoneList.Counter + 1, 1)
        If publicCredits < 0 Then
            publicCredits = 0
        End If
        publicCredits = CInt(publicCredits / 8)

        For x = 0 To zoneList.Counter
            zoneid = zoneList.Id(x)
            aLevel = CInt(Val(data.StringListObj(slotZoneKeys).GetData2(0, zoneid, 1, "occupationMode", 2)))
            popHappAdd = CInt(Val(data.StringListObj(slotZoneKeys).GetData2(0, zoneid, 1, "popHapiness", 2)))
            wLevel = CInt(Val(data.StringListObj(slotZoneKeys).GetData2(0, zoneid, 1, "popLoyalty", 2)))

            statInt(0) = CInt(Val(data.StringListObj(slotZoneKeys).GetData2(0, zoneid, 1, "pop", 2)))
            happAdd = CInt(Val(data.StringListObj(slotZoneKeys).GetData2(0, zoneid, 1, "unrest", 2)))
            statInt(3) = CInt(Val(data.StringListObj(slotZoneKeys).GetData2(0, zoneid, 1, "danger", 2)))
            workerHappAdd = CInt(Val(data.StringListObj(slotZoneKeys).GetData2(0, zoneid, 1, "workerHapiness", 2)))
            statInt(1) = CInt(Val(data.StringListObj(slotZoneKeys).GetData2(0, zoneid, 1, "popCredits", 2)))
            zonePublicCredits = CInt(Val(data.StringListObj(slotZoneKeys).GetData2(0, zoneid, 1, "publicCredits", 2)))

            ' This game key value, addX, sets how fast happiness rises and how fast unrest and
            ' danger fall.
            addX = CInt(Val(data.StringListObj(slotGameKeys).GetData(0, 42, 2)))

            ' The zone's raw "pop" text is used as the prefix of the log lines below.
            tstr = data.StringListObj(slotZoneKeys).GetData2(0, zoneid, 1, "pop", 2)

            ' Column 2 of the "privateFood" rows is summed after this presentation call for the
            ' zone. statInt(4) keeps the total, because statInt(16) is reused for the happiness
            ' gain.
            TGame.EventRelatedObj.ExecMakeAssetPresentation("SE_Data", 0, -1, zoneid, "", False, False, False, False, False, False, False, Nothing, Nothing, False, False, False)
            statInt(16) = 0
            For searchnr = 0 To data.StringListObj(slotAssetPresentation).Length
                If data.StringListObj(slotAssetPresentation).Data(searchnr, 1) = "privateFood" Then
                    statInt(16) = statInt(16) + CInt(Val(data.StringListObj(slotAssetPresentation).Data(searchnr, 2)))
                End If
            Next

            statInt(4) = statInt(16)

            ' When food is below pop + 40 and the zone holds at most 3000 public credits, it gets
            ' two shares, both taken from the regime. In round 1 or earlier it also gets 2000 that
            ' are not taken from the regime.
            If statInt(16) < statInt(0) + 40 AndAlso zonePublicCredits <= 3000 Then
                zonePublicCredits = zonePublicCredits + publicCredits
                zonePublicCredits = zonePublicCredits + publicCredits
                vx = vx - publicCredits
                vx = vx - publicCredits
                If data.Round <= 1 Then
                    zonePublicCredits = zonePublicCredits + 2000
                End If
                ai.AddLog(tstr & " has received an amount of public credits of investment due to food shortage.")
            End If

            ' The general share is checked after the food grant. Example: share 1000, zone at 1500
            ' with a food shortage reaches 3500 and then gets no general share.
            If zonePublicCredits <= 3000 Then
                zonePublicCredits = zonePublicCredits + publicCredits
                vx = vx - publicCredits

                ai.AddLog(tstr & " has received an amount of public credits of investment as general policy.")
            End If

            ' Occupied zones (occupationMode > 0) gain happiness faster. Example: addX 10 gives
            ' CInt(5) + 2 = 7 when occupied and CInt(2) + 1 = 3 otherwise.
            If aLevel > 0 Then
                statInt(16) = CInt(addX / 2) + 2
                statInt(17) = CInt(addX / 2) + 2
            Else
                statInt(16) = CInt(addX / 5) + 1
                statInt(17) = CInt(addX / 5) + 1
            End If
            ' The GetInversePercentage result is added to each happiness value, and both are
            ' capped at 100 below.
            popHappAdd = popHappAdd + TGame.EventRelatedObj.GetInversePercentage(popHappAdd, statInt(16), 100)

            workerHappAdd = workerHappAdd + TGame.EventRelatedObj.GetInversePercentage(workerHappAdd, statInt(17), 100)

            ' Unrest and danger each drop by 2 + addX / 3, rounded, and are floored at 0. Example:
            ' addX 10 gives a drop of 2 + 3 = 5.
            happAdd = happAdd - CInt(2 + (addX / 3))
            statInt(3) = statInt(3) - CInt(2 + (addX / 3))

            If happAdd < 0 Then
                happAdd = 0
            End If
            If statInt(3) < 0 Then
                statInt(3) = 0
            End If

            If popHappAdd > 100 Then
                popHappAdd = 100
            End If
            If workerHappAdd > 100 Then
                workerHappAdd = 100
            End If

            ' Compares the people of the regime (slotRegimes column 2) with the people of the zone
            ' (slotZones column 9). The zone's people also select its tradition value.
            regimePeople = CInt(Val(TGame.Data.StringListObj(slotRegimes).GetData(0, RegimeId, 2)))
            zonePeople = CInt(Val(TGame.Data.StringListObj(slotZones).GetData(0, zoneid, 9)))
            traditionLevel = CInt(Val(data.StringListObj(idNr).GetData2(0, zonePeople, 1, "tradition", 2)))
            ' Occupation ends when the zone has enough food with loyalty above 50, or happiness
            ' above 80 with loyalty above 60. In both cases tradition must be under 66 + addX and
            ' happiness above 66. It also ends whenever the zone's people match the regime's.
            If aLevel > 0 And ((statInt(4) > statInt(0) And wLevel > 50) Or (popHappAdd > 80 And wLevel > 60)) AndAlso traditionLevel < 66 + addX AndAlso popHappAdd > 66 Then
                aLevel = 0
                ai.AddLog(tstr & " has been integrated. Unincorporated status has ended.")
            ElseIf aLevel > 0 And regimePeople = zonePeople Then
                aLevel = 0
                ai.AddLog(tstr & " has been integrated. Unincorporated status has ended.")
            End If

            data.StringListObj(slotZoneKeys).SetData2(0, zoneid, 1, "popHapiness", 2, popHappAdd, False)
            data.StringListObj(slotZoneKeys).SetData2(0, zoneid, 1, "workerHapiness", 2, workerHappAdd, False)
            data.StringListObj(slotZoneKeys).SetData2(0, zoneid, 1, "occupationMode", 2, aLevel, False)
            data.StringListObj(slotZoneKeys).SetData2(0, zoneid, 1, "publicCredits", 2, zonePublicCredits, False)
            data.StringListObj(slotZoneKeys).SetData2(0, zoneid, 1, "unrest", 2, happAdd, False)
            data.StringListObj(slotZoneKeys).SetData2(0, zoneid, 1, "danger", 2, statInt(3), False)
        Next

        ' Written once after all zones, so every grant in the loop has already been taken off.
        data.StringListObj(slotRegimeKeys).SetData2(0, RegimeId, 1, "credits", 2, vx, False)
    End Sub


    ''' <summary>
    ''' Works out colonists, blocks founding when food is low, and collects unpopulated regime-owned
    ''' neighbours of the regime's zones as candidates, in random order. A town is founded where the
    ''' SHQ's movement check passes. Afterwards every owned zone with a location has its "city"
    ''' level raised to match pop plus workers.
    ''' </summary>
    Public Sub ManualZoneManagement_FoundNewCity()
        Dim x As Integer
        Dim tempid As Integer
        Dim tempint As Integer
        Dim tempint2 As Integer
        Dim tempint3 As Integer
        Dim tempint4 As Integer
        Dim tempint5 As Integer
        Dim tempint6 As Integer
        Dim tempint7 As Integer
        Dim lSpot As Integer
        Dim searchCounter As Integer
        Dim foundCheck As Boolean
        Dim check(6) As Boolean


        ' Available colonists come from the free population reserve, floored at 0. Below colNeed a
        ' random bonus from current population is added. Example: pop 600 and a roll of 85 add 600
        ' / 5 = 120.
        Dim avCol As Integer = VAR_FreePopReserve
        If 0 > avCol Then avCol = 0


        Const colNeed As Integer = 50
        Dim minStock As Integer = 0

        Dim y As Integer
        Dim candidateList As SimpleList
        Dim searchSpot As Coordinate
        Dim foundNr As Integer
        Dim useHappNr As Integer


        If avCol < colNeed Then
            x = RandyNumber.Next(0, 100)
            If x > 95 Then
                avCol = avCol + CInt(VAR_CurrentPop / 3)
            ElseIf x > 80 Then
                avCol = avCol + CInt(VAR_CurrentPop / 5)
            ElseIf x > 50 Then
                avCol = avCol + CInt(VAR_CurrentPop / 10)
            Else
                avCol = avCol + CInt(VAR_CurrentPop / 20)
            End If
        End If


        ' Founding is blocked when the SHQ holds less than 250 of item 7, or when production of
        ' item 7 does not exceed need by 20% plus 50. Both cases are logged as low food.
        check(0) = False
        If data.UnitObj(shqUnitNr).items.list.FindWeight(7, -1, -1, -1, -1, -1) < 250 Then
            check(0) = True
            ai.AddLog("Block new city due low food")
        End If

        If itemNeed(7) * 1.2 + 50 > itemProduction(7) Then
            check(0) = True
            ai.AddLog("Block new city due low food")
        End If

        If check(0) = False Then
            ai.AddLog("")
            ai.AddLog("Colonist needed = " & colNeed.ToString & ", Colonist available = " & avCol.ToString)
            candidateList = New SimpleList()

            ' A neighbour pair in slotNeighbours counts in either direction. The other zone must
            ' belong to this regime with no location and pop under 2. The current zone must also
            ' have pop under 2 and a location. Random weights followed by Sort give a random
            ' candidate order.
            For x = 0 To zoneList.Counter
                tempid = zoneList.Id(x)
                For y = 0 To data.StringListObj(slotNeighbours).Length
                    tempint = CInt(Val(data.StringListObj(slotNeighbours).Data(y, 0)))
                    tempint2 = CInt(Val(data.StringListObj(slotNeighbours).Data(y, 1)))
                    tempint3 = -1
                    If tempint = tempid Then tempint3 = tempint2
                    If tempint2 = tempid Then tempint3 = tempint

                    If tempint3 > -1 Then
                        tempint4 = CInt(Val(data.StringListObj(slotZones).GetData(0, tempint3, 6)))
                        tempint5 = CInt(Val(data.StringListObj(slotZones).GetData(0, tempint3, 8)))

                        tempint6 = CInt(Val(data.StringListObj(slotZones).GetData(0, tempint3, 1))) 'pop
                        tempint7 = CInt(Val(data.StringListObj(slotZones).GetData(0, tempid, 1))) 'pop
                        lSpot = CInt(Val(data.StringListObj(slotZones).GetData(0, tempid, 6))) 'location
                        If tempint5 = RegimeId And tempint4 < 1 And tempint6 < 2 And tempint7 < 2 And lSpot > 0 Then
                            candidateList.Add(tempint3, RandyNumber.Next(0, 100), 0, 0, 0, 0, 0, True, False)
                        End If
                    End If
                Next
            Next
            ai.AddLog("")
            ai.AddLog("Colonist needed = " & colNeed.ToString & ", Colonist available = " & avCol.ToString & ", Possible new colony towns: " & (candidateList.Counter + 1).ToString)
            ai.AddLog("")

            If candidateList.Counter > -1 Then
                candidateList.Sort()
                For x = 0 To candidateList.Counter

                    tempint2 = candidateList.Id(x)
                    foundCheck = True
                    ' A movement prediction is run from the best town spot. The value it leaves at
                    ' the SHQ's tile must be under 999 for the candidate to be used.
                    searchSpot = TGame.EventRelatedObj.Helper_GetBestTownCoord(tempint2, "SE_Random", "SE_Data")
                    useHappNr = 8
                    tempint = useHappNr

                    TGame.HandyFunctionsObj.MakeMovePrediction2(data.Turn, tempint, 0, 200, searchSpot.x, searchSpot.y, 0, False, True, False, True, True, True, True, False, False, False, True, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1.0F, 0, 0, False, 0, -1)
                    foundNr = TGame.EditObj.TempValue(0).Value(data.UnitObj(shqUnitNr).X, data.UnitObj(shqUnitNr).Y)

                    If IsNothing(data.UnitObj(shqUnitNr).items) Then
                        data.UnitObj(shqUnitNr).items = New ItemList
                    End If
                    ' tempint3 takes the SHQ's item 2 weight only when that item is found, and it
                    ' is checked against minStock.
                    tempint = data.UnitObj(shqUnitNr).items.list.FindNr(2, -1, -1, -1, -1, -1)
                    If tempint > -1 Then
                        tempint3 = data.UnitObj(shqUnitNr).items.list.Weight(tempint)
                    End If
                    ' avCol is not lowered in this loop, so every candidate that passes is
                    ' founded. Each founding adds colNeed of item 12 to the SHQ and sets the ZONE,
                    ' X and Y keys before the found-city command runs with the SHQ as CHOICE.
                    If foundNr < 999 And tempint3 >= minStock AndAlso avCol >= colNeed Then
                        data.UnitObj(shqUnitNr).items.list.Add(12, colNeed, 0, 0, 0, 0, 0, True, False)
                        tempint6 = TGame.EventRelatedObj.CheckStringlistID("SE_Present", 165, 0, 0)
                        TGame.EventRelatedObj.ExecKey(tempint6, "ZONE", tempint2.ToString, "", "")
                        TGame.EventRelatedObj.ExecKey(tempint6, "X", searchSpot.x.ToString, "", "")
                        TGame.EventRelatedObj.ExecKey(tempint6, "Y", searchSpot.y.ToString, "", "")

                        TGame.EditObj.UDSClearInput()
                        TGame.EditObj.UDSAddInput("CHOICE", shqUnitNr)
                        TGame.EventRelatedObj.Hardcoded_Gui_FoundCity_Commence(0)

                        TGame.EventRelatedObj.IO_AddClear()
                        ai.AddLog("Placed new town at " & searchSpot.x.ToString & ", " & searchSpot.y.ToString & ".")
                    End If

                Next
            End If
        End If

        ' City levels only rise, and they rise through several steps in one call. Example: level 1
        ' with pop plus workers of 1200 passes the 250, 500 and 1000 thresholds and ends at 4. A
        ' level-5 zone with 300 people stays at 5.
        For x = 0 To zoneList.Counter
            tempid = zoneList.Id(x)
            tempint4 = CInt(Val(data.StringListObj(slotZones).GetData(0, tempid, 6)))
            tempint5 = CInt(Val(data.StringListObj(slotZones).GetData(0, tempid, 8)))

            If tempint5 = RegimeId And tempint4 > 0 Then
                tempint = CInt(Val(data.StringListObj(slotZoneKeys).GetData2(0, zoneList.Id(x), 1, "city", 2)))
                tempint6 = CInt(Val(data.StringListObj(slotZoneKeys).GetData2(0, zoneList.Id(x), 1, "pop", 2)))
                tempint7 = CInt(Val(data.StringListObj(slotZoneKeys).GetData2(0, zoneList.Id(x), 1, "worker", 2)))
                searchCounter = tempint6 + tempint7
                If tempint <= 1 And searchCounter > 250 Then
                    tempint = 2
                End If
                If tempint <= 2 And searchCounter > 500 Then
                    tempint = 3
                End If
                If tempint <= 3 And searchCounter > 1000 Then
                    tempint = 4
                End If
                If tempint <= 4 And searchCounter > 2000 Then
                    tempint = 5
                End If
                If tempint <= 5 And searchCounter > 3250 Then
                    tempint = 6
                End If
                If tempint <= 6 And searchCounter > 5500 Then
                    tempint = 7
                End If
                data.StringListObj(slotZoneKeys).SetData2(0, tempid, 1, "city", 2, tempint, False)
            End If
        Next
    End Sub
End Class
