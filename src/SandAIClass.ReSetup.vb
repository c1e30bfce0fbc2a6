' Rebuilds the hex-to-area layout of the sand AI for the regime whose turn it is, then re-links
' that regime's units to their areas. First, area 1 temporarily covers every hex that has no area.
' Next, all area objectives are ranked, one HQ site is picked per area, and a cheapest path is
' traced from each objective toward its area's HQ site or earlier claims. The paths are merged
' with the previous layout from sandAreaMatrixOrig, trimmed to one patch per area, grown over
' friendly hexes and saved. The stored layout is read again on the next call, so each run builds
' on the last one.
Imports System.Math

Partial Public Class SandAIClass
    Implements System.Runtime.Serialization.ISerializable

    Public Sub ReSetup(Optional ByVal directlyAfterAuto As Boolean = False)
        ' Re-initialises the AI helpers and DC2AIObj before any matrix is built, so CustomCalls is
        ' recreated on every call.
        Init()
        ai.SetTempHexNeighbours()
        game.DC2AIObj.CustomCalls = New CustomDC2AICalls(game.DC2AIObj) 'field CustomCalls messes with serialization
        game.DC2AIObj.SetVars()
        game.DC2AIObj.SetTemp()

        ' Every map loop below runs 0 To mapMaxX and 0 To mapMaxY, so these values are used as the
        ' highest valid indexes, not as counts.
        Dim mapMaxX As Integer = map.MapWidth
        Dim mapMaxY As Integer = map.MapHeight
        Dim x, x2, y As Integer
        Dim ei As Integer
        Dim a, b, c, d, e As Integer
        Dim i, i2, ii, iii, x3, y3, y2, z, cycle As Integer
        Dim avgX, avgY, locationX, locationY, locationC, maxBFInt, maxBF, ef, objX, objY As Integer
        Dim defensiveRange, g, gold, silver, arraySize, xDummy, yDummy, highestAreaId As Integer
        Dim sandAreaTemp, sandAreaTemp2, sandAreaTemp3, sandAreaTemp4, sandAreaTemp5 As SandAreaClass
        Dim tempObjective, tempTuple2 As Coordinate
        Dim tempMatrix, pass, hqSupplyMatrix As AIMatrix
        Dim skipObjectives, takesVP As Boolean

        game.HandyFunctionsObj.MakeFuzzyOwner(True, False, game.Data.Turn, False)
        game.DC2AIObj.MakeEnemySupplyMatrix()

        'Re-Assign Units to areas in case some have moved
        'And does the same for the sub-front-state
        Dim sandStateRegime As SandStateClass = game.Data.RegimeObj(game.Data.Turn).sandAI.sandState
        ' In AUTO delegate mode, areas with no unit entries (unitCounter of -1) are dropped. The
        ' index walks downward, so if RemoveArea compacts the list, only entries already visited
        ' move.
        If game.EditObj.delegateMode = WindowsApplication1.FormMain.ModeEnum.AUTO Then
            x = sandStateRegime.sandAreaCounter
            Do Until x < 0
                If sandStateRegime.sandArea(x).unitCounter < 0 Then
                    sandStateRegime.RemoveArea(sandStateRegime.sandArea(x).Id)
                End If
                x -= 1
            Loop

        End If

        ' Re-links units to areas. Each stored entry is a historical unit ID plus a sub-part,
        ' resolved to a current unit index through GetHistoricalUnitByID and then
        ' GetUnitByHistorical. Entries that resolve to -1 are skipped here and removed further
        ' down.
        For x = 0 To sandStateRegime.sandAreaCounter
            sandAreaTemp = sandStateRegime.sandArea(x)
            If sandAreaTemp.unitCounter > -1 Then
                For y = 0 To sandAreaTemp.unitCounter
                    a = sandAreaTemp.unitListHisID(y)
                    b = sandAreaTemp.unitListHisSubPart(y)
                    c = game.HandyFunctionsObj.GetHistoricalUnitByID(a)
                    d = game.HandyFunctionsObj.GetUnitByHistorical(c, b)
                    If d > -1 Then game.Data.UnitObj(d).sandAIGroup = sandAreaTemp.Id
                Next y
            End If
        Next x

        '--Temporary "boundaries" hack
        'Borrowing sandAreaMatrix as a temp. multipurpose matrix
        'Replacing all values < 1 with 1
        Dim areaIsMain As Boolean = False
        ' Every hex below 1 in the area matrix, the stored original and the sub-front matrix is
        ' lifted to 1, so during this run area 1 stands for hexes without an area. areaIsMain
        ' becomes True only if at least one lifted hex belongs to the turn regime, and only then
        ' is a placeholder area 1 needed.
        Dim areaIs1 As Boolean = False
        Dim mainAreaId As Integer = 0
        For x = 0 To mapMaxX
            For y = 0 To mapMaxY
                areaIs1 = False
                If sandStateRegime.sandAreaMatrix.Value(x, y) < 1 Then
                    sandStateRegime.sandAreaMatrix.Value(x, y) = 1
                    areaIs1 = True
                End If
                If Not IsNothing(sandStateRegime.sandAreaMatrixOrig) Then
                    If sandStateRegime.sandAreaMatrixOrig.Value(x, y) < 1 Then
                        sandStateRegime.sandAreaMatrixOrig.Value(x, y) = 1
                    End If
                End If
                If Not IsNothing(subFrontState) Then
                    If subFrontState.sandAreaMatrix.Value(x, y) < 1 Then subFrontState.sandAreaMatrix.Value(x, y) = 1
                End If
                If areaIs1 = True AndAlso game.Data.MapObj(0).HexObj(x, y).Regime = game.Data.Turn Then areaIsMain = True
            Next y
        Next x
        ' If no area with Id 1 exists but own hexes had no area, a placeholder area with stance 5
        ' and level 5 is created to hold them. The block at the end of the method removes it
        ' again.
        Dim sandAreaMainTemp As SandAreaClass = sandStateRegime.FindArea(1)
        If IsNothing(sandAreaMainTemp) And areaIsMain = True Then
            sandAreaMainTemp = New SandAreaClass
            sandAreaMainTemp.stance = 5
            sandAreaMainTemp.level = 5
            sandAreaMainTemp.name = "Non-delegated placeholder"
            ' tempMatrix2 codes each hex as 1 for the turn regime, 2 for a regime whose RegimeRel
            ' entry from the turn regime is 0, and 0 for everything else, unowned hexes (Regime
            ' -1) included. tempMatrix1 is a copy of the lifted area matrix. Both are handed to
            ' autoAddObjectviesToVirtualArea1.
            Dim tempMatrix1 As New AIMatrix(ai)
            Dim tempMatrix2 As New AIMatrix(ai)
            For x = 0 To mapMaxX
                For y = 0 To mapMaxY
                    If map.HexObj(x, y).Regime = data.Turn Then
                        tempMatrix2.Value(x, y) = 1
                    Else
                        If map.HexObj(x, y).Regime > -1 Then
                            If data.RegimeObj(data.Turn).RegimeRel(map.HexObj(x, y).Regime) = 0 Then
                                tempMatrix2.Value(x, y) = 2
                            Else
                                tempMatrix2.Value(x, y) = 0
                            End If
                        Else
                            tempMatrix2.Value(x, y) = 0
                        End If
                    End If
                    tempMatrix1.Value(x, y) = sandStateRegime.sandAreaMatrix.Value(x, y)
                Next y
            Next x
            ' The Id is forced to 1 after AddArea, so the later FindArea(1) calls and the final
            ' RemoveArea(1) find this placeholder.
            sandStateRegime.AddArea(sandAreaMainTemp)
            sandAreaMainTemp.id = 1
            autoAddObjectviesToVirtualArea1(sandStateRegime, tempMatrix1, tempMatrix2)
            x2 = x2
        End If

        'Tempe Matrix for calculating distance, using historical units > id, subpart, pos
        Dim supplyMatrix As New AIMatrix(ai)
        Dim supplyMatrixMask1 As New AIMatrix(ai)
        Dim supplyMatrixMask2 As New AIMatrix(ai)
        Dim supplyMatrixMask3 As New AIMatrix(ai)
        Dim assignedUnitToArea(game.Data.UnitCounter) As Integer
        ' supplyMatrixMask1 uses the same coding as tempMatrix2 (1 own, 2 RegimeRel 0, 0
        ' otherwise). It is the own-territory mask for the rest of the method: the clean layout,
        ' the troop meshes, the merges and all later growth steps test its value 1.
        For x = 0 To mapMaxX
            For y = 0 To mapMaxY
                If map.HexObj(x, y).Regime = data.Turn Then
                    supplyMatrixMask1.Value(x, y) = 1
                    supplyMatrixMask3.Value(x, y) = 2
                Else
                    If map.HexObj(x, y).Regime > -1 Then
                        If data.RegimeObj(data.Turn).RegimeRel(map.HexObj(x, y).Regime) = 0 Then
                            supplyMatrixMask1.Value(x, y) = 2
                        Else
                            supplyMatrixMask1.Value(x, y) = 0
                        End If
                    Else
                        supplyMatrixMask1.Value(x, y) = 0
                    End If
                End If
                If map.HexObj(x, y).UnitCounter > -1 AndAlso map.HexObj(x, y).Regime = data.Turn Then
                    Dim unitList As New SimpleList
                    For ei = 0 To map.HexObj(x, y).UnitCounter
                        a = map.HexObj(x, y).UnitList(ei)
                        b = a
                        If data.UnitObj(b).isHQ = False Then
                            If data.UnitObj(b).HQ > -1 Then b = data.UnitObj(b).HQ
                        End If
                        c = data.UnitObj(b).Historical
                        If c > -1 Then
                            d = data.HistoricalUnitObj(c).type
                            If d = 5 Then
                                e = data.UnitObj(a).TempUnitPowerAbs
                                unitList.AddWeight(b, e, 0, 0, 0, 0, 0, True, False, False)
                                assignedUnitToArea(b) += e
                            End If
                        End If
                    Next ei
                    If unitList.Counter > 0 Then unitList.ReverseSortHighSpeed(False)
                    If unitList.Counter > -1 Then
                        supplyMatrix.Value(x, y) = unitList.Id(0)
                        supplyMatrixMask2.Value(x, y) = unitList.Weight(0)
                    End If
                End If
            Next y
        Next x

        'Distance Matrix for Supply range - which are areas allowed to build supply ranges?
        '---> those areas that are the magnitude of the distance of enemy units (and thus enemy supply).
        'Enemy too far away, defended too well, ... means not allowed (for now)
        'possible extension: if basically the whole enemy front is attacked, allow supply ranges again
        Dim distanceMatrix As New AIMatrix(ai)
        ' distanceMatrix starts at 999 everywhere and at 0 on own hexes, then grows outward as a
        ' supply route over supplyMatrixMask1. Objectives on own hexes therefore read 0, and the
        ' value rises for objectives farther from own territory.
        For x = 0 To mapMaxX
            For y = 0 To mapMaxY
                distanceMatrix.Value(x, y) = 999
                If supplyMatrixMask1.Value(x, y) = 1 Then distanceMatrix.Value(x, y) = 0
            Next y
        Next x
        distanceMatrix.ExpandAsSimplifiedSupplyRouteMatrix_SuperSpeed(ai.VAR_SUPPLY_FRIENDLY_MOVETYPE, supplyMatrixMask1, 1, True, True, True, 9999, 4)

        ' areaUnitStrength files each resolved unit's TempUnitPower under its area Id. FindWeight
        ' reads it back per area when objectives are weighted.
        Dim areaUnitStrength As New SimpleList
        For x = 0 To sandStateRegime.sandAreaCounter
            sandAreaTemp5 = sandStateRegime.sandArea(x)
            If sandAreaTemp5.unitCounter > -1 Then
                For y = 0 To sandAreaTemp5.unitCounter
                    a = sandAreaTemp5.unitListHisID(y)
                    b = sandAreaTemp5.unitListHisSubPart(y)
                    c = game.HandyFunctionsObj.GetHistoricalUnitByID(a)
                    d = game.HandyFunctionsObj.GetUnitByHistorical(c, b)
                    If d > -1 Then areaUnitStrength.AddWeight(sandAreaTemp5.Id, game.Data.UnitObj(d).TempUnitPower, 0, 0, 0, 0, 0, True, False, False)
                Next y
            End If
            ' Objectives with data1 = 1 are dropped once their hex is no longer held by the turn
            ' regime. The index runs downward, so a removal cannot disturb objectives not yet
            ' checked.
            If sandAreaTemp5.objectiveCounter > -1 Then
                For y = sandAreaTemp5.objectiveCounter To 0 Step -1
                    tempObjective = sandAreaTemp5.objective(y)
                    If tempObjective.data1 = 1 Then
                        If game.Data.MapObj(0).HexObj(tempObjective.x, tempObjective.y).Regime <> game.Data.Turn Then sandAreaTemp5.removeObjective(tempObjective.x, tempObjective.y)
                    End If
                Next y
            End If
        Next x

        'value
        'priority
        'distance
        Dim objectiveList As New SimpleList  'sort by value
        ' Three parallel lists share one key per objective: areaId * 10000 + a counter that keeps
        ' running across areas. For example, the third objective overall, in area 7, gets 70003,
        ' so FindWeight can pair entries. Going by the code, objectiveList weighs 1 + hex VP,
        ' objectiveDistanceList weighs 1 + the area's unit strength, and objectiveStrengthList
        ' weighs the distanceMatrix value. Data1 to Data3 carry the area Id and the hex x, y.
        Dim objectiveDistanceList As New SimpleList
        Dim objectiveStrengthList As New SimpleList
        Dim counter As Integer = 0
        For x = 0 To sandStateRegime.sandAreaCounter
            sandAreaTemp4 = sandStateRegime.sandArea(x)
            If sandAreaTemp4.objectiveCounter > -1 Then
                For y = 0 To sandAreaTemp4.objectiveCounter
                    counter += 1
                    a = 1 + map.HexObj(sandAreaTemp4.objective(y).x, sandAreaTemp4.objective(y).y).VP
                    objectiveList.Add(sandAreaTemp4.Id * 10000 + counter, a, sandAreaTemp4.Id, sandAreaTemp4.objective(y).x, sandAreaTemp4.objective(y).y, 0, 0, False, False)
                    a = 1 + areaUnitStrength.FindWeight(sandAreaTemp4.Id, -1, -1, -1, -1, -1)
                    objectiveDistanceList.Add(sandAreaTemp4.Id * 10000 + counter, a, sandAreaTemp4.Id, sandAreaTemp4.objective(y).x, sandAreaTemp4.objective(y).y, 0, 0, False, False)
                    a = distanceMatrix.Value(sandAreaTemp4.objective(y).x, sandAreaTemp4.objective(y).y)
                    objectiveStrengthList.Add(sandAreaTemp4.Id * 10000 + counter, a, sandAreaTemp4.Id, sandAreaTemp4.objective(y).x, sandAreaTemp4.objective(y).y, 0, 0, False, False)
                Next y
            End If
        Next x
        objectiveList.Percentify()
        objectiveDistanceList.Percentify()
        ' The distance list becomes a rank before it is rescaled. After the descending sort, entry
        ' y gets Counter - y, so distances 12, 5 and 0 become ranks 2, 1 and 0, and the objective
        ' nearest own territory gets the smallest weight.
        objectiveStrengthList.ReverseSortHighSpeed(False)
        For y = 0 To objectiveStrengthList.Counter
            objectiveStrengthList.Weight(y) = objectiveStrengthList.Counter - y
        Next y
        objectiveStrengthList.Percentify()
        'Add together weight and strength, multiply by 1000, divide by distance weight, then reverse-sort
        For x = 0 To objectiveList.Counter
            ' Final score = (value + strength) * 1000 / Max(1, distance rank). Max(1, …) keeps the
            ' nearest objective, whose rank is 0, from dividing by zero. With value 40, strength
            ' 30 and rank 2 the score is 35000. Area 1 objectives are divided by another 100, so
            ' they sort behind the real areas.
            a = objectiveDistanceList.FindWeight(objectiveList.Id(x), -1, -1, -1, -1, -1)
            objectiveList.Weight(x) += a
            objectiveList.Weight(x) *= 1000
            a = objectiveStrengthList.FindWeight(objectiveList.Id(x), -1, -1, -1, -1, -1)
            objectiveList.Weight(x) /= Max(1, a)
            If objectiveList.Data1(x) = 1 Then objectiveList.Weight(x) /= 100
        Next x
        objectiveList.ReverseSort()

        'Removes Objectives if another objective of the same area already exists in the list > prevents doubles
        Dim areaUsed((sandState.GetHighestAreaId + 100000)) As Boolean
        ' Nothing is removed here. Walking the sorted list, the first (best) objective of each
        ' area other than 1 has its weight multiplied by 100, so after the second sort each area's
        ' top objective moves toward the front. areaUsed is indexed by area Id, which is why its
        ' size comes from GetHighestAreaId.
        For x = 0 To objectiveList.Counter
            If areaUsed(objectiveList.Data1(x)) = False And objectiveList.Data1(x) <> 1 Then
                areaUsed(objectiveList.Data1(x)) = True
                objectiveList.Weight(x) = objectiveList.Weight(x) * 100
            End If
        Next x
        objectiveList.ReverseSort()

        'clean the areas, matching old area matrix
        Dim cleanAreaMatrix As New AIMatrix(ai)
        ' On the first run no layout is stored, so the current matrix is cloned as the baseline.
        ' cleanAreaMatrix is that baseline limited to own hexes (mask1 = 1). Any area Id that no
        ' longer exists is set to 0 across the whole matrix through SetValueXToValueY.
        If IsNothing(sandStateRegime.sandAreaMatrixOrig) Then
            sandStateRegime.sandAreaMatrixOrig = sandStateRegime.sandAreaMatrix.Clone
        End If
        cleanAreaMatrix.MapMatrix2import(sandStateRegime.sandAreaMatrixOrig)
        For x = 0 To mapMaxX
            For y = 0 To mapMaxY
                If supplyMatrixMask1.Value(x, y) <> 1 Then cleanAreaMatrix.Value(x, y) = 0
                If cleanAreaMatrix.Value(x, y) > 0 Then
                    If IsNothing(sandStateRegime.FindArea(cleanAreaMatrix.Value(x, y))) Then
                        cleanAreaMatrix.SetValueXToValueY(cleanAreaMatrix.Value(x, y), 0)
                    End If
                End If
            Next y
        Next x

        ' The new layout starts empty except for each objective hex, which gets its area's Id. The
        ' local sandAreaMatrixOrig keeps these seeds, so the target search can tell an objective
        ' seed from a hex claimed by a traced path.
        Dim sandAreaMatrix As New AIMatrix(ai)
        For i = 0 To objectiveList.Counter
            sandAreaTemp = sandStateRegime.FindArea(objectiveList.Data1(i))
            x = objectiveList.Data2(i)
            y = objectiveList.Data3(i)
            sandAreaMatrix.Value(x, y) = sandAreaTemp.Id
        Next i
        Dim sandAreaMatrixOrig As AIMatrix = sandAreaMatrix.Clone

        ai.MakeFriendlySupplyMatrix()
        ' supplyMatrixMask3 is rebuilt from mask1, and its earlier contents are discarded. Later
        ' code reads it as a small count per hex: values 1 to 4 earn the largest bonuses. A hex
        ' with 10 or more is left out of the bounding boxes, and a hex with 14 or more is left out
        ' of HQ sites for level 5 or lower.
        supplyMatrixMask3 = supplyMatrixMask1.Clone
        supplyMatrixMask3.RemoveValuesByMask(supplyMatrixMask1, 1, -1)
        supplyMatrixMask3.SetAllValuesHigherThenXTo(0, 1)
        supplyMatrixMask3.ExpandAndAddValueForAnyRegime(199, False, 9999, False)

        Dim districtMatrix As New AIMatrix(ai)
        Dim regimentMatrix As New AIMatrix(ai)
        ' These accumulators are indexed by area Id. supplyRLocation2 sums the friendly supply
        ' value at each unit's hex, supplyRCount2 counts the units, and the HQ loop turns the sum
        ' into an average.
        Dim supplyRLocation2((sandStateRegime.GetHighestAreaId + 1000)) As Integer
        Dim supplyRCount2((sandStateRegime.GetHighestAreaId + 1000)) As Integer

        Dim f As Integer = 0

        'Update all regiments in case they've moved etc etc
        For x = 0 To sandStateRegime.sandAreaCounter
            sandAreaTemp2 = sandStateRegime.sandArea(x)
            ' Unit entries whose historical unit no longer resolves are removed, walking downward,
            ' and f counts them. This must come before the HQ loop, whose supply lookup uses the
            ' resolved index directly.
            For y = sandAreaTemp2.unitCounter To 0 Step -1
                a = sandAreaTemp2.unitListHisID(y)
                b = sandAreaTemp2.unitListHisSubPart(y)

                c = game.HandyFunctionsObj.GetHistoricalUnitByID(a)
                d = game.HandyFunctionsObj.GetUnitByHistorical(c, b)
                If d = -1 Then
                    sandAreaTemp2.removeUnr(a, b)
                    f += 1
                End If
            Next y
        Next x

        ' hqList holds the area Ids that already got an HQ site, so a later area with the same Id
        ' is skipped. For each area the average unit position is found, and the units' supply
        ' values are averaged with a cap: a unit beyond VAR_SUPPLY_MAXIMUM_RANGE counts as twice
        ' that range. With a range of 10 and units at 4 and 15, the average is (4 + 20) / 2 = 12.
        Dim hqList As New SimpleList
        For x = 0 To sandStateRegime.sandAreaCounter
            sandAreaTemp3 = sandStateRegime.sandArea(x)
            If hqList.FindNr(sandAreaTemp3.Id, -1, -1, -1, -1, -1) = -1 Then
                avgX = 0
                avgY = 0
                counter = 0
                For y = 0 To sandAreaTemp3.unitCounter
                    a = sandAreaTemp3.unitListHisID(y)
                    b = sandAreaTemp3.unitListHisSubPart(y)

                    c = game.HandyFunctionsObj.GetHistoricalUnitByID(a)
                    d = game.HandyFunctionsObj.GetUnitByHistorical(c, b)
                    If ai.friendlySupplyMatrix.Value(data.UnitObj(d).X, data.UnitObj(d).Y) > ai.VAR_SUPPLY_MAXIMUM_RANGE Then
                        supplyRLocation2(sandAreaTemp3.Id) += ai.VAR_SUPPLY_MAXIMUM_RANGE * 2
                        supplyRCount2(sandAreaTemp3.Id) += 1
                    Else
                        supplyRLocation2(sandAreaTemp3.Id) += ai.friendlySupplyMatrix.Value(data.UnitObj(d).X, data.UnitObj(d).Y)
                        supplyRCount2(sandAreaTemp3.Id) += 1
                    End If
                    If d > -1 Then
                        avgX += game.Data.UnitObj(d).X
                        avgY += game.Data.UnitObj(d).Y
                        counter += 1
                        If sandAreaTemp3.level >= 7 Then
                            For ii = 1 To 10
                                avgX += game.Data.UnitObj(d).X
                                avgY += game.Data.UnitObj(d).Y
                                counter += 1
                            Next ii
                        End If
                    End If
                Next y
                If supplyRCount2(sandAreaTemp3.Id) > 0 Then supplyRLocation2(sandAreaTemp3.Id) /= supplyRCount2(sandAreaTemp3.Id)
                If sandAreaTemp3.level > 5 Then f = f
                If counter > 0 Then
                    avgX /= counter
                    avgY /= counter
                End If

                ' Scores every hex of this area in cleanAreaMatrix that passes the mask3 limit,
                ' which is 14, or 999 above level 5. The hex must also still be free in the matrix
                ' for its kind: districtMatrix for level 5 or lower, regimentMatrix for level 6
                ' and up. The lowest score wins, and a holds the best score found so far.
                a = 999999
                locationX = 0
                locationY = 0
                maxBFInt = 14
                If sandAreaTemp3.level > 5 Then maxBFInt = 999
                For x2 = 0 To mapMaxX
                    For y2 = 0 To mapMaxY
                        If cleanAreaMatrix.Value(x2, y2) = sandAreaTemp3.Id Then
                            If supplyMatrixMask3.Value(x2, y2) < maxBFInt Then
                                If (districtMatrix.Value(x2, y2) < 1 And sandAreaTemp3.level <= 5) OrElse (regimentMatrix.Value(x2, y2) < 1 And sandAreaTemp3.level >= 6) Then
                                    ' Score parts, where lower is better: base 200, plus friendly
                                    ' supply / 5, minus 2, 6 or 10 times the rounded square root
                                    ' of VP by level, minus the road count, minus 3 * Min(6,
                                    ' mask3), plus 100, 40, 10 or 3 for mask3 of 1 to 4. Example
                                    ' at level 5 with supply 10, VP 9, 2 roads and mask3 2: 200 +
                                    ' 2 − 6 − 2 − 6 + 40 = 228.
                                    b = 200
                                    b += ai.friendlySupplyMatrix.Value(x2, y2) / 5

                                    If sandAreaTemp3.level <= 5 Then
                                        If game.Data.MapObj(0).HexObj(x2, y2).VP > 0 Then
                                            b -= 2 * CInt(Math.Sqrt(game.Data.MapObj(0).HexObj(x2, y2).VP)) 'lots of roads...
                                        End If
                                    End If
                                    If sandAreaTemp3.level = 6 Then
                                        If game.Data.MapObj(0).HexObj(x2, y2).VP > 0 Then
                                            b -= 6 * CInt(Math.Sqrt(game.Data.MapObj(0).HexObj(x2, y2).VP)) 'lots of roads...
                                        End If
                                    End If
                                    If sandAreaTemp3.level >= 7 Then
                                        If game.Data.MapObj(0).HexObj(x2, y2).VP > 0 Then
                                            b -= 10 * CInt(Math.Sqrt(game.Data.MapObj(0).HexObj(x2, y2).VP)) 'lots of roads...
                                        End If
                                    End If
                                    b -= game.HandyFunctionsObj.HexRoadCount(x2, y2, 0)
                                    b -= 3 * Min(6, supplyMatrixMask3.Value(x2, y2))
                                    If supplyMatrixMask3.Value(x2, y2) = 1 Then b += 100
                                    If supplyMatrixMask3.Value(x2, y2) = 2 Then b += 40
                                    If supplyMatrixMask3.Value(x2, y2) = 3 Then b += 10
                                    If supplyMatrixMask3.Value(x2, y2) = 4 Then b += 3
                                    If counter > 0 Then
                                        ' The term for distance from the unit average is floored
                                        ' at 50, so every hex up to 5 away costs the same 50. In
                                        ' the example, distance 3 gives 50 and a total of 278.
                                        ei = game.HandyFunctionsObj.Distance(avgX, avgY, 0, x2, y2, 0, 24)
                                        b += Max(50, ei * 10)
                                    End If
                                    ' The scan over other areas' objectives runs only for a hex
                                    ' that could still win. A hex e steps from the nearest
                                    ' objective of another area gets +1000, +600, +250, +100 or
                                    ' +60 for e = 0 to 4. In the example, e = 2 raises 278 to 528,
                                    ' and the score is then compared again.
                                    If b < a Then
                                        e = 999
                                        For ii = 0 To sandStateRegime.sandAreaCounter
                                            If sandStateRegime.sandArea(ii).Id <> sandAreaTemp3.Id Then
                                                For iii = 0 To sandStateRegime.sandArea(ii).objectiveCounter
                                                    objX = sandStateRegime.sandArea(ii).objective(iii).x
                                                    objY = sandStateRegime.sandArea(ii).objective(iii).y
                                                    ef = game.HandyFunctionsObj.Distance(objX, objY, 0, x2, y2, 0, 9999)
                                                    If ef < e Then e = ef
                                                Next iii
                                            End If
                                        Next ii
                                        If e < 5 Then
                                            If e = 0 Then b += 1000
                                            If e = 1 Then b += 600
                                            If e = 2 Then b += 250
                                            If e = 3 Then b += 100
                                            If e = 4 Then b += 60
                                            If e = 5 Then b += 20
                                        End If
                                        If b < a Then
                                            a = b
                                            locationX = x2
                                            locationY = y2
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next y2
                Next x2
                ' A site is recorded only if some candidate scored below 9999. Otherwise the area
                ' gets no site, and a later area with the same Id may still try. Districts and
                ' regiments go into separate matrices, which later override plain area claims.
                If a < 9999 Then
                    hqList.AddWeight(sandAreaTemp3.Id, 1, 0, 0, 0, 0, 0, True, False, False)
                    If sandAreaTemp3.level <= 5 Then
                        districtMatrix.Value(locationX, locationY) = sandAreaTemp3.Id
                    Else
                        regimentMatrix.Value(locationX, locationY) = sandAreaTemp3.Id
                    End If
                End If
            End If
        Next x

        ' Each district site grows by one ring, one road step and another ring, then is cut back
        ' to hexes that the clean layout gives to the same area. Regiment sites grow by one ring
        ' with no cut.
        districtMatrix.ExpandValueForAnyRegime(1, -1, False)
        districtMatrix.ExpandValueForAnyRegimeOverRoadOnly(1, 1, -1)
        districtMatrix.ExpandValueForAnyRegime(1, -1, False)

        For x2 = 0 To mapMaxX
            For y2 = 0 To mapMaxY
                If districtMatrix.Value(x2, y2) > 0 And districtMatrix.Value(x2, y2) <> cleanAreaMatrix.Value(x2, y2) Then districtMatrix.Value(x2, y2) = 0
            Next y2
        Next x2

        regimentMatrix.ExpandValueForAnyRegime(1, -1, False)
        f = f

        ' Builds per-area bounding boxes indexed by area Id. Minimums start at the far map edge
        ' and maximums at 0, so the first qualifying hex sets both. Only own hexes with mask3
        ' below 10 count.
        highestAreaId = sandStateRegime.GetHighestAreaId
        Dim locationMinX((highestAreaId + 1)) As Integer
        Dim locationMaxX((highestAreaId + 1)) As Integer
        Dim locationMinY((highestAreaId + 1)) As Integer
        Dim locationMaxY((highestAreaId + 1)) As Integer
        Dim sizeX((highestAreaId + 1)) As Integer
        Dim sizeY((highestAreaId + 1)) As Integer
        For x = 0 To highestAreaId
            locationMinX(x) = mapMaxX
            locationMaxX(x) = 0
            locationMinY(x) = mapMaxY
            locationMaxY(x) = 0
            sizeX(x) = 0
            sizeY(x) = 0
        Next x
        For x = 0 To mapMaxX
            For y = 0 To mapMaxY

                If sandStateRegime.sandAreaMatrix.Value(x, y) > 0 Then
                    maxBFInt = sandStateRegime.sandAreaMatrix.Value(x, y)
                    If maxBFInt > 0 And maxBFInt <= highestAreaId Then
                        If supplyMatrixMask1.Value(x, y) = 1 AndAlso supplyMatrixMask3.Value(x, y) < 10 Then 'supply matrix and so require less than x BF 
                            If x < locationMinX(maxBFInt) Then locationMinX(maxBFInt) = x
                            If y < locationMinY(maxBFInt) Then locationMinY(maxBFInt) = y
                            If x > locationMaxX(maxBFInt) Then locationMaxX(maxBFInt) = x
                            If y > locationMaxY(maxBFInt) Then locationMaxY(maxBFInt) = y
                        End If
                    End If
                End If

            Next y
        Next x
        'to prevent that area is invisible by having no points that fulfil the > code above
        For i = 0 To objectiveList.Counter
            ' Every objective hex is added to its area's box, so an area with no qualifying hexes
            ' still gets a box that holds its objectives.
            sandAreaTemp4 = sandStateRegime.FindArea(objectiveList.Data1(i))
            x = objectiveList.Data2(i)
            y = objectiveList.Data3(i)
            ef = sandAreaTemp4.Id
            x2 = x
            y2 = y
            If x2 < locationMinX(ef) Then locationMinX(ef) = x2
            If y2 < locationMinY(ef) Then locationMinY(ef) = y2
            If x2 > locationMaxX(ef) Then locationMaxX(ef) = x2
            If y2 > locationMaxY(ef) Then locationMaxY(ef) = y2
        Next i
        ' Boxes are padded by 10 on each side and clamped to the map. An odd minimum X is raised
        ' by one, so local column x3 and map column minX + x3 share odd/even parity. Example: an X
        ' range of 13..20 pads to 3..30, becomes 4..30, and gives sizeX 26.
        For i = 1 To highestAreaId
            locationMinX(i) -= 10
            locationMaxX(i) += 10
            If (locationMinX(i) + 2) Mod 2 > 0 Then locationMinX(i) += 1
            If locationMinX(i) < 0 Then locationMinX(i) = 0
            If locationMaxX(i) > mapMaxX Then locationMaxX(i) = mapMaxX
            locationMinY(i) -= 10
            locationMaxY(i) += 10
            If locationMinY(i) < 0 Then locationMinY(i) = 0
            If locationMaxY(i) > mapMaxY Then locationMaxY(i) = mapMaxY
            If i = 1784 Then i = i
            sizeX(i) = locationMaxX(i) - locationMinX(i)
            sizeY(i) = locationMaxY(i) - locationMinY(i)
        Next i

        Dim troopMesh As AIMatrix
        Dim troopMesh2 As AIMatrix
        Dim troopMesh3 As AIMatrix
        Dim tempTuple As Coordinate
        Dim tempTuple1 As Coordinate
        ' The ranked objectives are walked twice. Pass 1 traces paths for areas with stance below
        ' 21. Pass 2 handles stance 21 and above, so their one-ring claims are written last and
        ' override pass-1 paths on the same hexes.
        For cycle = 1 To 2
            For i = 0 To objectiveList.Counter
                sandAreaTemp5 = sandStateRegime.FindArea(objectiveList.Data1(i))
                x = objectiveList.Data2(i)
                y = objectiveList.Data3(i)
                If sandAreaTemp5.stance >= 21 And cycle = 2 Then
                    ' At stance 21 and above, an objective on an own hex claims itself plus one
                    ' ring of neighbours. The area's district marks, its clean-layout hexes and,
                    ' at level 5 or lower, its regiment marks are wiped, so the later merge gives
                    ' the area nothing else from those matrices.
                    If supplyMatrixMask1.Value(x, y) = 1 Then
                        tempMatrix = New AIMatrix(ai)
                        tempMatrix.Value(x, y) = 1
                        tempMatrix.ExpandValueForAnyRegime(1, -1, False)

                        '--removes area/districts
                        For x3 = 0 To mapMaxX
                            For y3 = 0 To mapMaxY
                                If regimentMatrix.Value(x3, y3) = sandAreaTemp5.Id AndAlso sandAreaTemp5.level <= 5 Then regimentMatrix.Value(x3, y3) = 0
                                If districtMatrix.Value(x3, y3) = sandAreaTemp5.Id Then districtMatrix.Value(x3, y3) = 0
                                If cleanAreaMatrix.Value(x3, y3) = sandAreaTemp5.Id Then cleanAreaMatrix.Value(x3, y3) = 0
                                If tempMatrix.Value(x3, y3) > 0 Then sandAreaMatrix.Value(x3, y3) = sandAreaTemp5.Id
                            Next y3
                        Next x3
                    End If
                ElseIf sandAreaTemp5.stance < 21 And cycle = 1 Then
                    ' The three troop meshes cover only the area's box, and map hex (b, c) sits at
                    ' local (b − minX, c − minY). troopMesh starts at 9999 with 0 at the objective
                    ' and is then expanded into route costs that grow away from the objective.
                    troopMesh = New AIMatrix(ai, locationMaxX(sandAreaTemp5.Id) - locationMinX(sandAreaTemp5.Id), locationMaxY(sandAreaTemp5.Id) - locationMinY(sandAreaTemp5.Id), locationMinY(sandAreaTemp5.Id), locationMinX(sandAreaTemp5.Id))
                    troopMesh.SetAllValuesTo(9999)
                    troopMesh.Value(x - locationMinX(sandAreaTemp5.Id), y - locationMinY(sandAreaTemp5.Id)) = 0
                    troopMesh2 = New AIMatrix(ai, locationMaxX(sandAreaTemp5.Id) - locationMinX(sandAreaTemp5.Id), locationMaxY(sandAreaTemp5.Id) - locationMinY(sandAreaTemp5.Id), locationMinY(sandAreaTemp5.Id), locationMinX(sandAreaTemp5.Id))
                    'troopMesh3 = mask with own regime hexes = 1
                    troopMesh3 = New AIMatrix(ai, locationMaxX(sandAreaTemp5.Id) - locationMinX(sandAreaTemp5.Id), locationMaxY(sandAreaTemp5.Id) - locationMinY(sandAreaTemp5.Id), locationMinY(sandAreaTemp5.Id), locationMinX(sandAreaTemp5.Id))

                    ' troopMesh3 copies mask1 for the box. troopMesh2 is the pass mask given to
                    ' the expansion: 1 by default, 2 on own hexes of another area in the clean
                    ' layout, and 3 on RegimeRel-0 hexes when tracing for area 1. It is 0 on hexes
                    ' already claimed by another area's seed or path, or by another area's
                    ' district.
                    For x3 = 0 To sizeX(sandAreaTemp5.Id)
                        For y3 = 0 To sizeY(sandAreaTemp5.Id)
                            b = locationMinX(sandAreaTemp5.Id) + x3
                            c = locationMinY(sandAreaTemp5.Id) + y3
                            troopMesh3.Value(x3, y3) = supplyMatrixMask1.Value(b, c)
                            troopMesh2.Value(x3, y3) = 1
                            If supplyMatrixMask1.Value(b, c) = 1 And cleanAreaMatrix.Value(b, c) > 0 And cleanAreaMatrix.Value(b, c) <> sandAreaTemp5.Id AndAlso (sandAreaTemp5.Id > 1 Or cleanAreaMatrix.Value(b, c) > 1) Then
                                troopMesh2.Value(x3, y3) = 2
                            End If
                            If sandAreaTemp5.Id = 1 AndAlso supplyMatrixMask1.Value(b, c) = 2 Then
                                troopMesh2.Value(x3, y3) = 3
                            End If
                            If sandAreaMatrix.Value(b, c) > 0 And sandAreaMatrix.Value(b, c) <> sandAreaTemp5.Id Then troopMesh2.Value(x3, y3) = 0
                            If districtMatrix.Value(b, c) > 0 And districtMatrix.Value(b, c) <> sandAreaTemp5.Id Then troopMesh2.Value(x3, y3) = 0
                        Next y3
                    Next x3

                    defensiveRange = 0
                    ' defensiveRange = Max(0, VAR_SUPPLY_50PERCENT_RANGE − the area's average unit
                    ' supply value), and it is passed as the expansion's last argument. With a 50%
                    ' range of 20, an average of 12 gives 8 and an average of 25 gives 0.
                    b = ai.VAR_SUPPLY_50PERCENT_RANGE - supplyRLocation2(sandAreaTemp5.Id)
                    If b > 0 Then defensiveRange = b


                    If sandAreaTemp5.Id = 60 Then b = b
                    ' The route search runs on the box-sized meshes only, so it stays within the
                    ' area's box and its 10-hex margin.
                    troopMesh.ExpandAsSimplifiedSupplyRouteMatrix_SuperSpeed_WithMask_FreeAsRoad(ai.VAR_SUPPLY_FRIENDLY_MOVETYPE, troopMesh3, 1, troopMesh2, True, True, True, 9999, 4, 5, -1, False, defensiveRange)

                    ' The trace target is the box hex with the lowest troopMesh value that is this
                    ' area's district or already claimed by this area in sandAreaMatrix. The
                    ' area's objective seeds are excluded unless they are also its district, so a
                    ' lone objective cannot target itself at cost 0. g keeps that value, and 9999
                    ' means no target was reached.
                    g = 9999
                    For x3 = 0 To sizeX(sandAreaTemp5.Id)
                        For y3 = 0 To sizeY(sandAreaTemp5.Id)
                            b = locationMinX(sandAreaTemp5.Id) + x3
                            c = locationMinY(sandAreaTemp5.Id) + y3
                            maxBF = 0
                            '---> '--find best targets instead of all areas and check if more than one carry forward?
                            If districtMatrix.Value(b, c) = sandAreaTemp5.Id Then
                                maxBF = 1
                            End If
                            If sandAreaMatrix.Value(b, c) = sandAreaTemp5.Id Then
                                maxBF = 1
                            End If
                            If sandAreaMatrixOrig.Value(b, c) = sandAreaTemp5.Id AndAlso districtMatrix.Value(b, c) <> sandAreaTemp5.Id Then
                                maxBF = 0
                            End If
                            If maxBF = 1 Then
                                If troopMesh.Value(x3, y3) < g Then
                                    g = troopMesh.Value(x3, y3)
                                    tempTuple.x = b
                                    tempTuple.y = c
                                End If
                            End If
                        Next y3
                    Next x3


                    If sandAreaTemp5.Id = 59 Then b = b


                    locationX = tempTuple.x
                    locationY = tempTuple.y
                    Dim loopCounter As Integer = 0
                    gold = 0
                    silver = 0
                    If g < 9999 Then
                        ' For area 1 only, a first walk along the same path claims nothing. It
                        ' counts in gold the steps whose next hex has friendly supply below
                        ' VAR_SUPPLY_25PERCENT_RANGE.
                        If sandAreaTemp5.Id = 1 Then
                            tempTuple1.onmap = True
                            tempTuple1.x = tempTuple.x
                            tempTuple1.y = tempTuple.y
                            loopCounter = 0
                            ' Each step moves to the lowest of the six neighbours inside the box,
                            ' and only if that value is strictly lower. tempTuple.onmap is cleared
                            ' before the scan, so when no neighbour is lower, as at the objective
                            ' with value 0, the loop ends. The 299-step guard stops a runaway walk
                            ' with a message.
                            Do While tempTuple1.onmap = True
                                b = troopMesh.Value(tempTuple1.x - locationMinX(sandAreaTemp5.Id), tempTuple1.y - locationMinY(sandAreaTemp5.Id))
                                tempTuple.onmap = False
                                For i2 = 1 To 6
                                    tempTuple2 = game.HandyFunctionsObj.HexNeighbour(tempTuple1.x, tempTuple1.y, 0, i2)
                                    If tempTuple2.onmap = True AndAlso tempTuple2.x - locationMinX(sandAreaTemp5.Id) >= 0 And tempTuple2.x - locationMinX(sandAreaTemp5.Id) <= sizeX(sandAreaTemp5.Id) AndAlso tempTuple2.y - locationMinY(sandAreaTemp5.Id) >= 0 And tempTuple2.y - locationMinY(sandAreaTemp5.Id) <= sizeY(sandAreaTemp5.Id) Then
                                        If troopMesh.Value(tempTuple2.x - locationMinX(sandAreaTemp5.Id), tempTuple2.y - locationMinY(sandAreaTemp5.Id)) < b Then
                                            b = troopMesh.Value(tempTuple2.x - locationMinX(sandAreaTemp5.Id), tempTuple2.y - locationMinY(sandAreaTemp5.Id))
                                            tempTuple = tempTuple2
                                            If sandAreaTemp5.Id = 1 Then
                                                If ai.friendlySupplyMatrix.Value(tempTuple2.x, tempTuple2.y) < ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                                    gold += 1
                                                End If
                                            End If
                                        End If
                                    End If
                                Next i2
                                tempTuple1 = tempTuple
                                loopCounter += 1
                                If loopCounter > 299 Then
                                    MsgBox("Error in Re-Setup")
                                    Exit Do
                                End If
                            Loop
                        End If

                        'create header
                        tempTuple1.onmap = True
                        ' The second walk follows the same path from the target down to the
                        ' objective and writes the area Id into each hex it visits.
                        tempTuple1.x = locationX
                        tempTuple1.y = locationY
                        If sandAreaTemp5.Id = 1 Then
                            b = b
                        End If


                        loopCounter = 0
                        Do While tempTuple1.onmap = True
                            If sandAreaTemp5.Id = 1 Then
                                ' While painting, area 1 skips hexes on own territory that lie in
                                ' another old area (clean value above 1), as long as silver, this
                                ' walk's count so far, is at most Min(gold − 8, 0.75 * gold). With
                                ' gold 20 the limit is 12, so the first hexes stay with their old
                                ' areas. With gold 5 the limit is −3, so every hex is painted.
                                If silver <= Min(gold - 8, gold * 0.75) And cleanAreaMatrix.Value(tempTuple1.x, tempTuple1.y) > 1 And troopMesh3.Value(tempTuple1.x - locationMinX(sandAreaTemp5.Id), tempTuple1.y - locationMinY(sandAreaTemp5.Id)) = 1 Then
                                    b = b
                                Else
                                    sandAreaMatrix.Value(tempTuple1.x, tempTuple1.y) = sandAreaTemp5.Id
                                End If
                            Else
                                sandAreaMatrix.Value(tempTuple1.x, tempTuple1.y) = sandAreaTemp5.Id
                            End If
                            ' b is the current hex's cost, and a neighbour must beat it strictly.
                            ' The costs along the walk therefore only fall, so the walk cannot
                            ' stall on equal values or revisit a hex.
                            b = troopMesh.Value(tempTuple1.x - locationMinX(sandAreaTemp5.Id), tempTuple1.y - locationMinY(sandAreaTemp5.Id))
                            tempTuple.onmap = False
                            For i2 = 1 To 6
                                tempTuple2 = game.HandyFunctionsObj.HexNeighbour(tempTuple1.x, tempTuple1.y, 0, i2)
                                If tempTuple2.onmap = True AndAlso tempTuple2.x - locationMinX(sandAreaTemp5.Id) >= 0 And tempTuple2.x - locationMinX(sandAreaTemp5.Id) <= sizeX(sandAreaTemp5.Id) AndAlso tempTuple2.y - locationMinY(sandAreaTemp5.Id) >= 0 And tempTuple2.y - locationMinY(sandAreaTemp5.Id) <= sizeY(sandAreaTemp5.Id) Then
                                    If troopMesh.Value(tempTuple2.x - locationMinX(sandAreaTemp5.Id), tempTuple2.y - locationMinY(sandAreaTemp5.Id)) < b Then
                                        b = troopMesh.Value(tempTuple2.x - locationMinX(sandAreaTemp5.Id), tempTuple2.y - locationMinY(sandAreaTemp5.Id))
                                        tempTuple = tempTuple2
                                        If sandAreaTemp5.Id = 1 Then
                                            If ai.friendlySupplyMatrix.Value(tempTuple2.x, tempTuple2.y) < ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                                silver += 1
                                            End If
                                        End If
                                    End If
                                End If
                            Next i2
                            tempTuple1 = tempTuple
                            loopCounter += 1
                            If loopCounter > 299 Then
                                MsgBox("Error in Re-Setup")
                                Exit Do
                            End If
                        Loop
                    End If
                End If
            Next i
        Next cycle

        b = b
        ' Merge: areaSourceMatrix marks own hexes where a new path runs through a different old
        ' area, and those marks are then grown. Old-layout claims survive only away from the grown
        ' marks and only where no path claimed the hex. District sites then overwrite, and
        ' regiment sites overwrite last.
        Dim areaMatrix2 As AIMatrix = cleanAreaMatrix.Clone
        Dim areaSourceMatrix As New AIMatrix(ai)

        For x = 0 To mapMaxX
            For y = 0 To mapMaxY
                areaSourceMatrix.Value(x, y) = 0
                If cleanAreaMatrix.Value(x, y) > 0 Then
                    If cleanAreaMatrix.Value(x, y) <> sandAreaMatrix.Value(x, y) And sandAreaMatrix.Value(x, y) > 0 Then
                        If supplyMatrixMask1.Value(x, y) = 1 Then
                            areaMatrix2.Value(x, y) = cleanAreaMatrix.Value(x, y)
                            areaSourceMatrix.Value(x, y) = 1
                        End If
                    End If
                End If
            Next y
        Next x
        areaSourceMatrix.ExpandAndAddValueForAnyRegime(1, False, 9999, False)
        For x = 0 To mapMaxX
            For y = 0 To mapMaxY
                If areaSourceMatrix.Value(x, y) >= 1 Then areaMatrix2.Value(x, y) = 0
                If areaMatrix2.Value(x, y) > 0 And sandAreaMatrix.Value(x, y) = 0 Then sandAreaMatrix.Value(x, y) = areaMatrix2.Value(x, y)
                If districtMatrix.Value(x, y) > 0 Then sandAreaMatrix.Value(x, y) = districtMatrix.Value(x, y)
            Next y
        Next x
        For x = 0 To mapMaxX
            For y = 0 To mapMaxY
                If regimentMatrix.Value(x, y) > 0 Then
                    sandAreaMatrix.Value(x, y) = regimentMatrix.Value(x, y)
                End If
            Next y
        Next x
        b = b
        ' Each claimed hex is seeded with a code unique to its position, x * 1000 + y, so hex 12,
        ' 7 gives 12007. ExpandHighestValueForMatchingMask then spreads the highest code over
        ' hexes matching in sandAreaMatrix, and from here on a code names one patch of an area.
        Dim fastFillMatrix As New AIMatrix(ai)
        For x = 0 To mapMaxX
            For y = 0 To mapMaxY
                If sandAreaMatrix.Value(x, y) > 0 Then fastFillMatrix.Value(x, y) = (x * 1000) + y
            Next y
        Next x
        fastFillMatrix.ExpandHighestValueForMatchingMask(sandAreaMatrix, False, 9999)
        ' Each hex adds a weight under its patch code: 100, 40 or 20 where mask3 is 1, 2 or 3, and
        ' 5 otherwise. The weight is cut to a fifth (100 becomes 20, 5 becomes 1) where
        ' ai.enemySupplyMatrix exceeds VAR_SUPPLY_25PERCENT_RANGE. Data1 holds the area Id, and
        ' the descending sort puts heavy patches first.
        Dim supReMatrix As New SimpleList
        For x = 0 To mapMaxX
            For y = 0 To mapMaxY
                If fastFillMatrix.Value(x, y) > 0 Then
                    b = 5
                    If supplyMatrixMask3.Value(x, y) = 1 Then b = 100
                    If supplyMatrixMask3.Value(x, y) = 2 Then b = 40
                    If supplyMatrixMask3.Value(x, y) = 3 Then b = 20
                    If ai.enemySupplyMatrix.Value(x, y) > ai.VAR_SUPPLY_25PERCENT_RANGE Then b = CInt(b / 5)
                    supReMatrix.AddWeight(fastFillMatrix.Value(x, y), b, sandAreaMatrix.Value(x, y), 0, 0, 0, 0, True, False, False)
                End If
            Next y
        Next x
        supReMatrix.ReverseSortHighSpeed(False)
        Dim newList As New SimpleList

        ' Area 1 patches leave the list here, so the trimming below never clears area-1 hexes.
        For z = supReMatrix.Counter To 0 Step -1
            If supReMatrix.Data1(z) = 1 Then
                supReMatrix.RemoveNr(z)
            End If
        Next z

        'Remove area priority data chunk
        For i = 0 To sandStateRegime.sandAreaCounter
            ' After the sort, an area's first entry is its heaviest patch. b finds the index of
            ' the area's second entry, and every entry of that area from there on goes to newList,
            ' so each area keeps only its heaviest patch.
            sandAreaTemp2 = sandStateRegime.sandArea(i)
            b = 0
            If sandAreaTemp2.Id = 1761 Then b = b
            arraySize = 0
            For i2 = 0 To supReMatrix.Counter
                If supReMatrix.Data1(i2) = sandAreaTemp2.Id Then
                    arraySize += 1
                    If arraySize >= 2 And b = 0 Then b = i2
                End If
            Next i2
            If arraySize > 1 Then
                For i2 = 0 To supReMatrix.Counter
                    If supReMatrix.Data1(i2) = sandAreaTemp2.Id AndAlso i2 >= b Then newList.Add(supReMatrix.Id(i2), 1, 0, 0, 0, 0, 0, True, False)
                Next i2
            End If
        Next i

        'newList used to clip data out of sandAreaMatrix
        For x = 0 To mapMaxX
            For y = 0 To mapMaxY
                For z = 0 To newList.Counter
                    ' Every hex whose patch code is in newList is cleared. This holds only the
                    ' lesser patches of areas that had more than one.
                    If fastFillMatrix.Value(x, y) = newList.Id(z) Then sandAreaMatrix.Value(x, y) = 0
                Next z
            Next y
        Next x

        'Expand Areas - slightly
        sandAreaMatrix.ExpandValueForAnyRegimeSpecificMask(supplyMatrixMask1, 1, 7, -1, False)
        ' After the growth over own hexes above, the areas keep growing in turns: one free ring,
        ' one road step, then alternating growth over mask value 2 and road-only steps, and
        ' finally 999-step calls that reach much further.
        sandAreaMatrix.ExpandValueForAnyRegime(1, -1, False)
        sandAreaMatrix.ExpandValueForAnyRegimeOverRoadOnly(1, 1, -1)
        sandAreaMatrix.ExpandValueForAnyRegimeSpecificMask(supplyMatrixMask1, 2, 5, -1, False)
        sandAreaMatrix.ExpandValueForAnyRegimeOverRoadOnlyWithMask(supplyMatrixMask1, 2, 1, 2, -1)
        sandAreaMatrix.ExpandValueForAnyRegimeSpecificMask(supplyMatrixMask1, 2, 1, -1, False)
        sandAreaMatrix.ExpandValueForAnyRegimeOverRoadOnlyWithMask(supplyMatrixMask1, 2, 1, 2, -1)
        sandAreaMatrix.ExpandValueForAnyRegimeSpecificMask(supplyMatrixMask1, 2, 1, -1, False)
        sandAreaMatrix.ExpandValueForAnyRegimeOverRoadOnlyWithMask(supplyMatrixMask1, 2, 1, 3, -1)
        sandAreaMatrix.ExpandValueForAnyRegimeSpecificMask(supplyMatrixMask1, 2, 2, -1, False)
        sandAreaMatrix.ExpandValueForAnyRegimeOverRoadOnlyWithMask(supplyMatrixMask1, 2, 1, 6, -1)

        sandAreaMatrix.ExpandValueForAnyRegimeSpecificMask(supplyMatrixMask1, 2, 999, -1, False)
        sandAreaMatrix.ExpandValueForAnyRegime(999, -1, False)

        'save new area data
        sandAreaMatrix.MapMatrix2export(sandStateRegime.sandAreaMatrixOrig)

        'remove objectives from wrong area id
        autoAddObjectviesToArea(sandState, sandAreaMatrix, supplyMatrixMask1)
        ' The grown layout has just been stored as sandAreaMatrixOrig, the baseline read at the
        ' start of the next ReSetup. Each area's objectives are then checked against the live
        ' matrix. An objective on another area's hex pulls that hex back to its own area, except
        ' in stance-21 areas in AUTO mode, which drop the objective instead.
        For i = 0 To sandStateRegime.sandAreaCounter
            sandAreaTemp2 = sandStateRegime.sandArea(i)
            For i2 = sandAreaTemp2.objectiveCounter To 0 Step -1
                xDummy = sandAreaTemp2.objective(i2).x
                yDummy = sandAreaTemp2.objective(i2).y
                If sandAreaMatrix.Value(xDummy, yDummy) <> sandAreaTemp2.Id Then
                    If sandAreaTemp2.stance = 21 Then
                        If game.EditObj.delegateMode = WindowsApplication1.FormMain.ModeEnum.AUTO Then sandAreaTemp2.removeObjective(xDummy, yDummy) Else sandAreaMatrix.Value(xDummy, yDummy) = sandAreaTemp2.Id
                    Else
                        sandAreaMatrix.Value(xDummy, yDummy) = sandAreaTemp2.Id
                    End If
                End If
            Next i2
        Next i

        'make sure objectives in areas that want to take VP are only in dist 0-1
        For i = 0 To sandStateRegime.sandAreaCounter
            ' An area takes VP when it has an objective with data1 = 1. Its anchor is its own hex
            ' with the lowest friendly supply value under VAR_SUPPLY_50PERCENT_RANGE, and that
            ' value is halved on hexes holding an objective with data1 of 0 or less. So such a hex
            ' at 12 scores 6 and beats a plain hex at 8.
            sandAreaTemp = sandStateRegime.sandArea(i)
            takesVP = False
            For i2 = 0 To sandAreaTemp.objectiveCounter
                If sandAreaTemp.objective(i2).data1 = 1 Then takesVP = True
            Next i2
            ' Stance 3 or lower never counts as taking VP, even with data1 = 1 objectives.
            If sandAreaTemp.stance <= 3 Then takesVP = False
            If takesVP Then
                locationC = 999999
                locationX = -1
                For x = 0 To mapMaxX
                    For y = 0 To mapMaxY
                        If sandAreaMatrix.Value(x, y) = sandAreaTemp.Id AndAlso supplyMatrixMask1.Value(x, y) = 1 Then
                            If ai.friendlySupplyMatrix.Value(x, y) < ai.VAR_SUPPLY_50PERCENT_RANGE Then
                                b = ai.friendlySupplyMatrix.Value(x, y)
                                For i2 = 0 To sandAreaTemp.objectiveCounter
                                    If sandAreaTemp.objective(i2).data1 <= 0 AndAlso sandAreaTemp.objective(i2).x = x And sandAreaTemp.objective(i2).y = y Then
                                        b = CInt(b / 2)
                                    End If
                                Next i2
                                If b < locationC Then
                                    locationC = b
                                    locationX = x
                                    locationY = y
                                End If
                            End If
                        End If
                    Next y
                Next x

                ' locationX stays -1 when no hex qualified, and the area is then left unchanged.
                If locationX > -1 Then

                    Dim fastFillMatrix2 As New AIMatrix(ai)
                    Dim supplyMatrix2 As New AIMatrix(ai)
                    Dim objMatrix As New AIMatrix(ai)
                    ' fastFillMatrix2 marks VP objectives with 1, and supplyMatrix2 carries their
                    ' mask3 value. Other objectives go into objMatrix.
                    For i2 = 0 To sandAreaTemp.objectiveCounter
                        If sandAreaTemp.objective(i2).data1 = 1 Then
                            fastFillMatrix2.Value(sandAreaTemp.objective(i2).x, sandAreaTemp.objective(i2).y) = 1
                            supplyMatrix2.Value(sandAreaTemp.objective(i2).x, sandAreaTemp.objective(i2).y) = supplyMatrixMask3.Value(sandAreaTemp.objective(i2).x, sandAreaTemp.objective(i2).y)
                        Else
                            objMatrix.Value(sandAreaTemp.objective(i2).x, sandAreaTemp.objective(i2).y) = 1
                        End If
                    Next i2
                    ' Three growth passes run here. Pass i2 spreads from hexes holding i2 to
                    ' neighbours in the same area and on own territory. Growth happens if the
                    ' neighbour's mask3 is not below the carried value, the carried value is 0, or
                    ' the neighbour is an objective. Zones therefore reach up to 3 hexes out
                    ' (values 2 to 4), and the carried value travels with them.
                    For i2 = 1 To 3
                        For x = 0 To mapMaxX
                            For y = 0 To mapMaxY
                                If fastFillMatrix2.Value(x, y) = i2 Then
                                    For iii = 1 To 6
                                        tempTuple2 = game.HandyFunctionsObj.HexNeighbour(x, y, 0, iii)
                                        ' HexNeighbour directions run 1 to 6 while RiverType is
                                        ' indexed 0 to 5, hence iii - 1. A zone grows only across
                                        ' edges whose RiverType is -1.
                                        If tempTuple2.onmap = True AndAlso game.Data.MapObj(0).HexObj(x, y).RiverType(iii - 1) = -1 Then
                                            If fastFillMatrix2.Value(tempTuple2.x, tempTuple2.y) < 1 AndAlso sandAreaMatrix.Value(x, y) = sandAreaMatrix.Value(tempTuple2.x, tempTuple2.y) AndAlso supplyMatrixMask1.Value(tempTuple2.x, tempTuple2.y) = 1 Then
                                                If supplyMatrix2.Value(x, y) <= supplyMatrixMask3.Value(tempTuple2.x, tempTuple2.y) Or supplyMatrix2.Value(x, y) = 0 Or objMatrix.Value(tempTuple2.x, tempTuple2.y) = 1 Then
                                                    fastFillMatrix2.Value(tempTuple2.x, tempTuple2.y) = fastFillMatrix2.Value(x, y) + 1
                                                    supplyMatrix2.Value(tempTuple2.x, tempTuple2.y) = supplyMatrix2.Value(x, y)
                                                End If
                                            End If
                                        End If
                                    Next iii
                                End If
                            Next y
                        Next x
                    Next i2


                    ' pass lets the expansion through the area's hexes outside the zones, plus the
                    ' anchor. The anchor stays passable even inside a zone, so an expansion seeded
                    ' there can leave it.
                    pass = New AIMatrix(ai)
                    For x = 0 To mapMaxX
                        For y = 0 To mapMaxY
                            If sandAreaMatrix.Value(x, y) = sandAreaTemp.Id Then pass.Value(x, y) = 1
                            If fastFillMatrix2.Value(x, y) > 0 Then pass.Value(x, y) = 0
                            If locationX = x And locationY = y Then pass.Value(x, y) = 1
                        Next y
                    Next x

                    hqSupplyMatrix = New AIMatrix(ai)
                    hqSupplyMatrix.SetAllValuesTo(9999)
                    skipObjectives = False
                    ' Route costs start at 0 on non-VP objectives on own territory outside the
                    ' zones. Only when there is no such objective does the anchor seed the
                    ' expansion.
                    For i2 = 0 To sandAreaTemp.objectiveCounter
                        If sandAreaTemp.objective(i2).data1 <= 0 AndAlso supplyMatrixMask1.Value(sandAreaTemp.objective(i2).x, sandAreaTemp.objective(i2).y) = 1 AndAlso fastFillMatrix2.Value(sandAreaTemp.objective(i2).x, sandAreaTemp.objective(i2).y) < 1 Then
                            skipObjectives = True
                            hqSupplyMatrix.Value(sandAreaTemp.objective(i2).x, sandAreaTemp.objective(i2).y) = 0
                        End If
                    Next i2
                    If skipObjectives = False Then hqSupplyMatrix.Value(locationX, locationY) = 0
                    hqSupplyMatrix.ExpandAsSimplifiedSupplyRouteMatrix_SuperSpeed_WithMask(ai.VAR_SUPPLY_FRIENDLY_MOVETYPE, supplyMatrixMask1, 1, pass, True, True, True, 9999, 4, 5, -1, False)
                    ' Area hexes are kept when they lie inside a zone or their cost is below 1000
                    ' + VAR_SUPPLY_25PERCENT_RANGE. Every other hex of the area is released to 0.
                    For x = 0 To mapMaxX
                        For y = 0 To mapMaxY
                            If sandAreaMatrix.Value(x, y) = sandAreaTemp.Id Then
                                If hqSupplyMatrix.Value(x, y) < 1000 + ai.VAR_SUPPLY_25PERCENT_RANGE Or fastFillMatrix2.Value(x, y) > 0 Then Continue For
                                sandAreaMatrix.Value(x, y) = 0
                            End If
                        Next y
                    Next x

                End If
            End If
        Next i

        ' The final layout goes to the live sandAreaMatrix. The stored sandAreaMatrixOrig keeps
        ' the version from before the objective fixes and the VP trimming.
        sandAreaMatrix.MapMatrix2export(sandStateRegime.sandAreaMatrix)

        ' Group and sub-front links of all turn-regime units are cleared first, so a unit listed
        ' in no area ends with sandAIGroup -1. Links are then rebuilt from the area unit lists,
        ' skipping null areas and unresolved units.
        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).Regime = game.Data.Turn Then
                game.Data.UnitObj(i).sandAIGroup = -1
                game.Data.UnitObj(i).sandAISubfront = -1
            End If
        Next i

        For i = 0 To sandState.sandAreaCounter
            sandAreaTemp = sandState.sandArea(i)
            If IsNothing(sandAreaTemp) = False Then
                For i2 = 0 To sandAreaTemp.unitCounter
                    a = sandAreaTemp.unitListHisID(i2)
                    b = sandAreaTemp.unitListHisSubPart(i2)

                    c = game.HandyFunctionsObj.GetHistoricalUnitByID(a)
                    d = game.HandyFunctionsObj.GetUnitByHistorical(c, b)
                    If d > -1 Then game.Data.UnitObj(d).sandAIGroup = sandAreaTemp.Id
                Next i2
            End If
        Next i
        '--Removing (temporary) "boundaries" hack
        If Not IsNothing(sandAreaMainTemp) And areaIsMain = True Then
            ' Undoes the lift made at the start. Every hex still at 1 returns to 0 in the three
            ' matrices, and area 1 is removed. The block runs whenever FindArea(1) found or
            ' created an area and areaIsMain is set.
            For x = 0 To mapMaxX
                For y = 0 To mapMaxY
                    If sandStateRegime.sandAreaMatrix.Value(x, y) = 1 Then sandStateRegime.sandAreaMatrix.Value(x, y) = 0
                    If Not IsNothing(sandStateRegime.sandAreaMatrixOrig) Then
                        If sandStateRegime.sandAreaMatrixOrig.Value(x, y) = 1 Then sandStateRegime.sandAreaMatrixOrig.Value(x, y) = 0
                    End If
                    If Not IsNothing(subFrontState) Then
                        If subFrontState.sandAreaMatrix.Value(x, y) = 1 Then subFrontState.sandAreaMatrix.Value(x, y) = 0
                    End If
                Next y
            Next x
            sandStateRegime.RemoveArea(1)
        End If

    End Sub

End Class
