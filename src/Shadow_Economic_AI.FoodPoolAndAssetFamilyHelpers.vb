' Builds the food pool's ranked list of build and upgrade wishes for the AI, plus the asset-table
' lookups it relies on. GetPoolAssetPreference_FoodPool picks a food mode from game keys, then
' measures food and rain over the pool's zones and around the best farm spot. From these and the
' grain and item-15 balances it derives weight multipliers, then adds candidate new assets and
' upgrades for families 202, 203, 204 and 291. Upgrade candidates come from
' GetPublicAssetsThatCanUpgradeToo, which evaluates each asset in zoneList. The flag-instruction
' string list is written before each modifier string is checked. All members share the class state
' zoneList, the slot string lists, shqUnitNr and the item production and need arrays.
Imports System.Windows.Forms
Imports System.Math
Imports SharpDX
Imports ICSharpCode.SharpZipLib.Zip


Partial Public Class Shadow_Economic_AI

    ''' <summary>
    ''' Returns a SimpleList whose entries hold an asset family or asset type Id, a weight, and the
    ''' hex x and y in Data1 and Data2. Zero-weight entries are dropped, and the list is
    ''' reverse-sorted at the end. Changing the order of the steps changes the result: foodPoolMode
    ''' is rewritten several times before the family blocks read it. farmMod, cropMod and
    ''' pedigreeMod are fixed before any weights are computed.
    ''' </summary>
    Public Function GetPoolAssetPreference_FoodPool() As SimpleList
        Dim foodPoolMode, minFoodSummer, minFoodWinter, maxFoodSummer, maxFoodWinter As Integer
        Dim minHexRainSummer, minHexRainWinter, maxHexRainSummer, maxHexRainWinter As Integer
        Dim zoneId, i, i2, i3, LiqLevel, FarmLevel, FoodBalance As Integer
        Dim coordlist, reslist As CoordList
        Dim bestSpot, bestFarmPos As Coordinate
        Dim preferenceList, preferencedFarmList, tempList As SimpleList
        Dim maxFood, minFood, bestFarmMaxFood, bestFarmMinFood, bestFarmMinRain As Integer
        Dim minRainSummer, maxRainSummer As Integer
        Dim maxRainCurrent, minRainCurrent As Integer
        Dim bestFarmZoneSummer, bestFarmZoneWinter, bestFarmZoneRain, lastLogId, useMineralize, farmAutomatically As Integer
        Dim minFoodSummerNew, minFoodWinterNew, maxFoodSummerNew As Integer
        Dim hexRangeMin, hexRangeMax As Integer

        ' Mode values checked below: 1 allows families 204 and 202, 3 allows 203 and 204, and any
        ' value above 0 allows 204. Several checks can switch the mode to 2, which leaves only the
        ' family 204 block.
        foodPoolMode = Val(data.StringListObj(slotGameKeys).GetData(0, 8, 2)) 'general choices

        Dim refKeyNr As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Data", 125, 0, 0))
        ' maxEpoch is one more than the length of the string list found through CheckStringlistID.
        ' The "maxEpoch <= 2" and "<= 3" checks further down only fire while that list is short.
        Dim maxEpoch As Integer = TGame.Data.StringListObj(refKeyNr).Length + 1

        'Find out which tiles have recently been allocated to this pool 301

        Dim doNotUsefarmIds(99) As Boolean

        ' Marks every LogData1 id from type-301 log entries whose LogData3 is positive. The array
        ' holds ids 0 to 99, so a LogData1 above 99 would raise an IndexOutOfRangeException. Only
        ' index 5 is read later, where it raises farmMod and cropMod.
        For i = 0 To data.UnitObj(shqUnitNr).LogCounter
            If data.UnitObj(shqUnitNr).LogData1(i) > 0 Then
                If data.UnitObj(shqUnitNr).LogType(i) = 301 And data.UnitObj(shqUnitNr).LogData3(i) > 0 Then
                    doNotUsefarmIds(data.UnitObj(shqUnitNr).LogData1(i)) = True
                End If
            End If
        Next

        ' Food thresholds come from row 0 of the game-keys list, columns 20 to 26. Val turns a
        ' missing or non-numeric cell into 0.
        minFoodSummer = Val(data.StringListObj(slotGameKeys).GetData(0, 20, 2))
        minFoodWinter = Val(data.StringListObj(slotGameKeys).GetData(0, 21, 2))
        maxFoodSummer = Val(data.StringListObj(slotGameKeys).GetData(0, 22, 2))
        maxFoodWinter = Val(data.StringListObj(slotGameKeys).GetData(0, 23, 2))
        minFoodSummerNew = Val(data.StringListObj(slotGameKeys).GetData(0, 24, 2))
        minFoodWinterNew = Val(data.StringListObj(slotGameKeys).GetData(0, 25, 2))
        maxFoodSummerNew = Val(data.StringListObj(slotGameKeys).GetData(0, 26, 2))

        ' Rain thresholds and hex ranges come from columns 30 to 35. The mode-3 checks below
        ' compare the best farm's food values against these.
        minHexRainSummer = Val(data.StringListObj(slotGameKeys).GetData(0, 30, 2))
        maxHexRainSummer = Val(data.StringListObj(slotGameKeys).GetData(0, 31, 2))
        minHexRainWinter = Val(data.StringListObj(slotGameKeys).GetData(0, 32, 2))
        maxHexRainWinter = Val(data.StringListObj(slotGameKeys).GetData(0, 33, 2))
        hexRangeMin = Val(data.StringListObj(slotGameKeys).GetData(0, 34, 2))
        hexRangeMax = Val(data.StringListObj(slotGameKeys).GetData(0, 35, 2))
        lastLogId = Val(data.StringListObj(slotGameKeys).GetData(0, 36, 2))


        preferenceList = New SimpleList
        preferencedFarmList = New SimpleList
        tempList = New SimpleList
        coordlist = New CoordList

        ' minFood starts at 30 and the rain minima at 999, so the first hex scanned usually
        ' replaces them. bestFarmMinRain stays 999 when no best farm hex is matched during the map
        ' scan.
        minFood = 30
        maxFood = 0
        bestFarmMinFood = 30
        minRainSummer = 999
        minRainCurrent = 999
        bestFarmMinRain = 999
        bestSpot.onmap = False
        bestSpot.data1 = 0


        ' Each pass adds a zone's best spot to preferencedFarmList only if it beats the current
        ' bestFarmPos score. After sorting, index 0 is the highest score seen so far, so
        ' bestFarmPos ends up as the top spot across all zones.
        For i = 0 To zoneList.Counter
            zoneId = zoneList.Id(i)

            bestSpot = ai.game.EventRelatedObj.Helper_GetBestFarm("SE_Data", zoneId, False, -1, -1, 999, Nothing, True)

            ' onmap false means Helper_GetBestFarm found no spot in this zone. Its data1 is used
            ' as the spot's score.
            If bestSpot.onmap = True And bestSpot.data1 > bestFarmPos.data1 Then
                preferencedFarmList.Add(zoneId, bestSpot.data1, bestSpot.x, bestSpot.y, 0, 0, 0, True)
            End If
            preferencedFarmList.ReverseSort()

            ' Counter is the last index, so -1 means the list is empty. Weight holds the score,
            ' and Data1 and Data2 hold the hex.
            If preferencedFarmList.Counter > -1 And preferencedFarmList.Weight(0) > bestFarmPos.data1 Then
                bestFarmPos.onmap = True
                bestFarmPos.data1 = preferencedFarmList.Weight(0)
                bestFarmPos.x = preferencedFarmList.Data1(0)
                bestFarmPos.y = preferencedFarmList.Data2(0)
            End If
        Next


        ' Scans every map hex, inclusive of MapWidth and MapHeight. Only hexes whose zone value is
        ' in zoneList count. Summer and winter values are pooled into single minima and maxima, so
        ' a hex with summer 12 and winter 25 moves minFood to at most 12 and maxFood to at least
        ' 25.
        For i2 = 0 To ai.game.Data.MapObj(0).MapWidth
            For i3 = 0 To ai.game.Data.MapObj(0).MapHeight
                If zones.Value(i2, i3) > 0 Then
                    If zoneList.FindNr(zones.Value(i2, i3)) > -1 Then
                        If tempSummerMatrix.Value(i2, i3) > maxFood Then
                            maxFood = tempSummerMatrix.Value(i2, i3)
                        End If
                        If tempWinterMatrix.Value(i2, i3) > maxFood Then
                            maxFood = tempWinterMatrix.Value(i2, i3)
                        End If
                        If tempSummerMatrix.Value(i2, i3) < minFood Then
                            minFood = tempSummerMatrix.Value(i2, i3)
                        End If
                        If tempWinterMatrix.Value(i2, i3) < minFood Then
                            minFood = tempWinterMatrix.Value(i2, i3)
                        End If

                        If tempRainSummerMatrix.Value(i2, i3) > maxRainSummer Then
                            maxRainSummer = tempRainSummerMatrix.Value(i2, i3)
                        End If
                        If tempRainWinterMatrix.Value(i2, i3) > maxRainSummer Then
                            maxRainSummer = tempRainWinterMatrix.Value(i2, i3)
                        End If
                        If tempRainSummerMatrix.Value(i2, i3) < minRainSummer Then
                            minRainSummer = tempRainSummerMatrix.Value(i2, i3)
                        End If
                        If tempRainWinterMatrix.Value(i2, i3) < minRainSummer Then
                            minRainSummer = tempRainWinterMatrix.Value(i2, i3)
                        End If
                        ' maxRainCurrent starts at 0 and minRainCurrent at 999. The scan only
                        ' keeps their extremes.
                        If tempRainCurrentMatrix.Value(i2, i3) > maxRainCurrent Then
                            maxRainCurrent = tempRainCurrentMatrix.Value(i2, i3)
                        End If
                        If tempRainCurrentMatrix.Value(i2, i3) < minRainCurrent Then
                            minRainCurrent = tempRainCurrentMatrix.Value(i2, i3)
                        End If

                        'Only calculate BestFarmZone

                        If bestFarmPos.onmap = True Then
                            ' Only the single hex at bestFarmPos feeds the bestFarm values.
                            ' bestFarmMinFood, bestFarmMaxFood and bestFarmMinRain drive the mode
                            ' checks and farmMod below.
                            If bestFarmPos.x = i2 And bestFarmPos.y = i3 Then
                                If tempRainSummerMatrix.Value(i2, i3) > bestFarmZoneSummer Then
                                    bestFarmZoneSummer = tempRainSummerMatrix.Value(i2, i3)
                                End If
                                If tempRainWinterMatrix.Value(i2, i3) > bestFarmZoneSummer Then
                                    bestFarmZoneSummer = tempRainWinterMatrix.Value(i2, i3)
                                End If

                                If tempRainSummerMatrix.Value(i2, i3) < bestFarmMinRain Then
                                    bestFarmMinRain = tempRainSummerMatrix.Value(i2, i3)
                                End If
                                If tempRainWinterMatrix.Value(i2, i3) < bestFarmMinRain Then
                                    bestFarmMinRain = tempRainWinterMatrix.Value(i2, i3)
                                End If

                                If tempSummerMatrix.Value(i2, i3) > bestFarmMaxFood Then
                                    bestFarmMaxFood = tempSummerMatrix.Value(i2, i3)
                                End If
                                If tempWinterMatrix.Value(i2, i3) > bestFarmMaxFood Then
                                    bestFarmMaxFood = tempWinterMatrix.Value(i2, i3)
                                End If
                                If tempSummerMatrix.Value(i2, i3) < bestFarmMinFood Then
                                    bestFarmMinFood = tempSummerMatrix.Value(i2, i3)
                                End If
                                If tempWinterMatrix.Value(i2, i3) < bestFarmMinFood Then
                                    bestFarmMinFood = tempWinterMatrix.Value(i2, i3)
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        Next

        'Overwrite decisions when the shq has bonus food/kg.

        If foodPoolMode = 1 Then 'generalcase

            'Expand farm related stuff when is bonus for food is strong

            If bestFarmMinFood < minFoodWinter - 4 And bestFarmMaxFood < minFoodWinter + 10 Then
                ' Mode 1 switches to 2 when the best farm's food is low relative to minFoodWinter,
                ' or high relative to maxFoodWinter. For example, with minFoodWinter 20,
                ' bestFarmMinFood 15 and bestFarmMaxFood 28, 15 < 16 and 28 < 30 both hold, so the
                ' mode becomes 2.
                foodPoolMode = 2
            End If
            If bestFarmMinFood < minFoodWinter - 2 And bestFarmMaxFood < minFoodWinter + 5 Then
                foodPoolMode = 2
            End If
            If bestFarmMaxFood > maxFoodWinter And bestFarmMinFood > maxFoodWinter - 5 Then
                foodPoolMode = 2
            End If

            ' "/" yields a Double, so the midpoint is not truncated. With maxFoodWinter 40 and
            ' minFoodSummerNew 51, the threshold is 40 + 5.5 = 45.5, and a bestFarmMaxFood of 46
            ' switches the mode.
            If bestFarmMaxFood > maxFoodWinter + ((minFoodSummerNew - maxFoodWinter) / 2) Then
                foodPoolMode = 2
            End If

            ' These four checks tighten while maxEpoch is small. A bestFarmMinFood only 4 below
            ' minFoodWinter switches the mode when maxEpoch is 2, but not when it is 3.
            If bestFarmMinFood < minFoodWinter - 3 And maxEpoch <= 2 Then
                foodPoolMode = 2
            End If
            If bestFarmMinFood < minFoodWinter - 6 And maxEpoch <= 3 Then
                foodPoolMode = 2
            End If

            If bestFarmMaxFood > maxFoodWinter + 5 And maxEpoch <= 2 Then
                foodPoolMode = 2
            End If
            If bestFarmMaxFood > maxFoodWinter + 10 And maxEpoch <= 3 Then
                foodPoolMode = 2
            End If

        End If

        If foodPoolMode = 3 Then 'foodlimited

            'Expand farm related stuff when is bonus for food is strong

            If bestFarmMinFood < maxHexRainSummer - 4 And bestFarmMaxFood < maxHexRainSummer + 10 Then
                ' Mode 3 repeats the mode-1 pattern, with maxHexRainSummer, maxHexRainWinter and
                ' hexRangeMin in place of the food thresholds.
                foodPoolMode = 2
            End If
            If bestFarmMinFood < maxHexRainSummer - 2 And bestFarmMaxFood < maxHexRainSummer + 5 Then
                foodPoolMode = 2
            End If
            If bestFarmMaxFood > maxHexRainWinter And bestFarmMinFood > maxHexRainWinter - 5 Then
                foodPoolMode = 2
            End If

            If bestFarmMaxFood > maxHexRainWinter + ((hexRangeMin - maxHexRainWinter) / 2) Then
                foodPoolMode = 2
            End If

            If bestFarmMinFood < maxHexRainSummer - 3 And maxEpoch <= 2 Then
                foodPoolMode = 2
            End If
            If bestFarmMinFood < maxHexRainSummer - 6 And maxEpoch <= 3 Then
                foodPoolMode = 2
            End If

            If bestFarmMaxFood > maxHexRainWinter + 5 And maxEpoch <= 2 Then
                foodPoolMode = 2
            End If
            If bestFarmMaxFood > maxHexRainWinter + 10 And maxEpoch <= 3 Then
                foodPoolMode = 2
            End If

        End If

        ' Columns 1 to 4 of the game keys are read here. Columns 3 and 4 replace whatever
        ' bestFarmZoneRain and bestFarmZoneWinter held before.
        farmAutomatically = Val(data.StringListObj(slotGameKeys).GetData(0, 1, 2))
        useMineralize = Val(data.StringListObj(slotGameKeys).GetData(0, 2, 2))
        bestFarmZoneRain = Val(data.StringListObj(slotGameKeys).GetData(0, 3, 2))
        bestFarmZoneWinter = Val(data.StringListObj(slotGameKeys).GetData(0, 4, 2))


        If data.Turn = 6 Then
            i = i
        End If


        ' FoodBalance lowers the best farm's average food by 3 per unit of the chosen key. In mode
        ' 1, values of 9 or more are ignored. In mode 3, any positive value counts.
        FoodBalance = 0
        If foodPoolMode = 3 Then
            If bestFarmZoneWinter > 0 Then
                FoodBalance = FoodBalance - (bestFarmZoneWinter * 3)
            End If
        ElseIf foodPoolMode = 1 Then

            If useMineralize > 0 And useMineralize < 9 Then
                FoodBalance = FoodBalance - (useMineralize * 3)
            End If
            If bestFarmZoneRain > 0 And bestFarmZoneRain < 9 Then
                FoodBalance = FoodBalance - (bestFarmZoneRain * 3)
            End If
        End If


        If foodPoolMode = 3 Then
            If (bestFarmMinFood + bestFarmMaxFood + FoodBalance) / 2 < minHexRainSummer - 2 Then
                foodPoolMode = 2
            End If
        Else
            ' This branch covers every mode except 3, so a mode of 0 can also become 2 here. With
            ' min 10, max 20 and FoodBalance -6, the average is 12, which is below minFoodSummer
            ' 15 minus 2, so the mode switches.
            If (bestFarmMinFood + bestFarmMaxFood + FoodBalance) / 2 < minFoodSummer - 2 Then
                foodPoolMode = 2
            End If
        End If


        'Set how agressively/espansive AI will search for new Farming Land.

        Dim farmMod, cropMod, pedigreeMod As Single
        Dim grainProd As Integer
        'First year bonus-modifiers for special assets.

        farmMod = 1.0
        cropMod = 1.0
        pedigreeMod = 1.0

        ' grainProd is item 5 production less its need, minus a margin of 200. The stock of item 5
        ' held by the shq unit adds a tiered bonus.
        grainProd = itemProduction(5) - (itemNeed(5) + 200)

        ' i is reused here to hold the shq's stock of item 5.
        i = data.UnitObj(shqUnitNr).items.list.FindWeight(5)
        If i > 2000 Then
            grainProd = grainProd + 400
        ElseIf i > 1000 Then
            grainProd = grainProd + 200
        ElseIf i > 600 Then
            grainProd = grainProd + 150
        ElseIf i > 300 Then
            grainProd = grainProd + 75
        End If

        ' Example: production 500, need 250 and stock 1200 give 50 + 200 = 250. That falls in the
        ' "< 400" tier, so farmMod is 0.5, cropMod 0.6 and pedigreeMod 0.7.
        If grainProd < 50 Then
            farmMod = 0.0
            cropMod = 0.0
            pedigreeMod = 0.0
        ElseIf grainProd < 100 Then
            farmMod = 0.1
            cropMod = 0.2
            pedigreeMod = 0.4
        ElseIf grainProd < 200 Then
            farmMod = 0.2
            cropMod = 0.5
            pedigreeMod = 0.6
        ElseIf grainProd < 400 Then
            farmMod = 0.5
            cropMod = 0.6
            pedigreeMod = 0.7
        ElseIf grainProd < 600 Then
            farmMod = 0.8
            cropMod = 0.7
            pedigreeMod = 0.7
        ElseIf grainProd < 900 Then
            farmMod = 1.0
            cropMod = 0.9
            pedigreeMod = 0.8
        Else
            farmMod = 1.0
            cropMod = 0.9
            pedigreeMod = 0.95
        End If

        'Correct when base of water around shq field is low
        If bestFarmMinRain < 2 Then
            ' The rain adjustment adds a step and then scales. With farmMod 0.5 and
            ' bestFarmMinRain 75, the result is (0.5 + 0.3) × 1.1 = 0.88. When no best farm hex
            ' was matched, bestFarmMinRain is 999 and farmMod doubles.
            farmMod = farmMod * 0.5F
        ElseIf bestFarmMinRain < 10 Then
            farmMod = farmMod * 0.66F
        ElseIf bestFarmMinRain < 30 Then
            farmMod += 0.1F
            farmMod = farmMod * 0.8F
        ElseIf bestFarmMinRain < 60 Then
            farmMod += 0.2F
            farmMod = farmMod * 1.0F
        ElseIf bestFarmMinRain < 90 Then
            farmMod += 0.3F
            farmMod = farmMod * 1.1F
        ElseIf bestFarmMinRain < 140 Then
            farmMod += 0.4F
            farmMod = farmMod * 1.3F
        ElseIf bestFarmMinRain < 200 Then
            farmMod += 0.5F
            farmMod = farmMod * 1.5F
        ElseIf bestFarmMinRain < 300 Then
            farmMod += 0.6F
            farmMod = farmMod * 1.7F
        Else
            farmMod = farmMod * 2.0F
        End If

        ' A type-301 log entry with LogData1 5 raises farmMod and cropMod by 0.5. The caps below
        ' then keep them at or under 1.0.
        If doNotUsefarmIds(5) Then
            farmMod += 0.5F
            cropMod += 0.5F
            pedigreeMod += 0.0F
        End If


        ' Only an upper cap is applied. The tiers and the rain multipliers never produce a
        ' negative value.
        If farmMod > 1.0 Then farmMod = 1.0
        If cropMod > 1.0 Then cropMod = 1.0
        If pedigreeMod > 1.0 Then pedigreeMod = 1.0


        Dim pedigreeFieldMod As Single = 1.0

        'Boost increase for special assets.

        grainProd = itemProduction(15) - itemNeed(15) + newItems.FindWeight(15) + CInt(data.UnitObj(shqUnitNr).items.list.FindWeight(15) / 20)

        ' grainProd now means the item-15 balance. It is production minus need, plus the incoming
        ' newItems amount, plus the shq stock divided by 20 and rounded by CInt. For example, 100
        ' + 30 + 2000/20 = 230, which falls in the "< 240" tier, giving 0.5.
        If grainProd < 60 Then
            pedigreeFieldMod = 0.1
        ElseIf grainProd < 120 Then
            pedigreeFieldMod = 0.3
        ElseIf grainProd < 240 Then
            pedigreeFieldMod = 0.5
        ElseIf grainProd < 360 Then
            pedigreeFieldMod = 0.7
        ElseIf grainProd < 500 Then
            pedigreeFieldMod = 1.0
        Else
            pedigreeFieldMod = 1.2
        End If


        If foodPoolMode = 3 Then

            ' The list is reset so that mode-3 candidates do not inherit spots from the first zone
            ' scan.
            preferencedFarmList = New SimpleList

            For i = 0 To zoneList.Counter
                zoneId = zoneList.Id(i)
                'Only add if there is real produce untill for now.

                reslist = MakeCoordListFamilyAssetPresent(zoneId, 203)
                ' The coordinate list from MakeCoordListFamilyAssetPresent for family 203 is
                ' passed to Helper_GetBestFarm as an extra argument.
                bestSpot = ai.game.EventRelatedObj.Helper_GetBestFarm("SE_Data", zoneId, False, -1, -1, 999, reslist, True)

                If bestSpot.onmap = True Then
                    preferencedFarmList.Add(zoneId, bestSpot.data1, bestSpot.x, bestSpot.y, 0, 0, 0, True)
                End If
                ' The list accumulates across zones and is sorted each pass. Index 0 is therefore
                ' the best spot among zones seen so far, and the same hex can be added to
                ' preferenceList on several passes.
                preferencedFarmList.ReverseSort()

                If preferencedFarmList.Counter > -1 Then
                    i2 = 300
                    ' The integer weight is scaled by the hex's radius modifier as a percentage,
                    ' then by farmMod. For example, 300 × 80 / 100 = 240, and 240 × 0.5 = 120.
                    ' Each assignment to the Integer rounds.
                    i2 = i2 * TGame.EventRelatedObj.GetHexRadMod(preferencedFarmList.Data1(0), preferencedFarmList.Data2(0)).moddy / 100
                    i2 = i2 * farmMod
                    preferenceList.Add(203, i2, preferencedFarmList.Data1(0), preferencedFarmList.Data2(0))
                End If
            Next

            'Upgrade public farms
            preferencedFarmList = GetPublicAssetsThatCanUpgradeToo(203)  '(while using AssetId)

            ' Upgrade entries use the next asset type id as Id, with the hex in Data2 and Data3.
            ' The upgrade only counts when the hex's Farmeable value is at least 75.
            If preferencedFarmList.Counter > -1 Then
                i3 = data.FindLibVar("Farmeable", "SE_Data")
                FarmLevel = data.MapObj(0).HexObj(preferencedFarmList.Data2(0), preferencedFarmList.Data3(0)).GetHexLibVarValue(i3)
                If FarmLevel >= 75 Then
                    i2 = 400
                    i2 = i2 * TGame.EventRelatedObj.GetHexRadMod(preferencedFarmList.Data2(0), preferencedFarmList.Data3(0)).moddy / 100
                    i2 = i2 * farmMod
                    preferenceList.Add(preferencedFarmList.Id(0), i2, preferencedFarmList.Data2(0), preferencedFarmList.Data3(0))
                End If
            End If

        End If    'FoodMode=3

        If foodPoolMode > 0 Then

            preferencedFarmList = New SimpleList

            For i = 0 To zoneList.Counter
                zoneId = zoneList.Id(i)

                ' Unlike the 202 and 203 scans, this one passes True as the third argument. Its
                ' weights get no radius modifier and are scaled only by cropMod, so 150 × 0.6 =
                ' 90.
                bestSpot = ai.game.EventRelatedObj.Helper_GetBestFarm("SE_Data", zoneId, True, -1, -1, 999, Nothing, True)

                If bestSpot.onmap = True Then
                    preferencedFarmList.Add(zoneId, bestSpot.data1, bestSpot.x, bestSpot.y, 0, 0, 0, True)
                End If
                preferencedFarmList.ReverseSort()

                If preferencedFarmList.Counter > -1 Then
                    i2 = 150
                    i2 = i2 * cropMod
                    preferenceList.Add(204, i2, preferencedFarmList.Data1(0), preferencedFarmList.Data2(0))
                End If
            Next

            'Upgrade public farms
            preferencedFarmList = GetPublicAssetsThatCanUpgradeToo(204)  '(while using AssetId)

            ' The family 204 upgrade has no Farmeable check. Its base weight is 250 × cropMod.
            If preferencedFarmList.Counter > -1 Then
                i2 = 250
                i2 = i2 * cropMod
                preferenceList.Add(preferencedFarmList.Id(0), i2, preferencedFarmList.Data2(0), preferencedFarmList.Data3(0))
            End If


        End If

        If foodPoolMode = 1 Then 'generalcase

            preferencedFarmList = New SimpleList

            For i = 0 To zoneList.Counter
                zoneId = zoneList.Id(i)

                ' Same flow as family 203, but without the coordinate list. The new-farm base is
                ' 300, and the Farmeable-gated upgrade base is 500.
                bestSpot = ai.game.EventRelatedObj.Helper_GetBestFarm("SE_Data", zoneId, False, -1, -1, 999, Nothing, True)

                If bestSpot.onmap = True Then
                    preferencedFarmList.Add(zoneId, bestSpot.data1, bestSpot.x, bestSpot.y, 0, 0, 0, True)
                End If
                preferencedFarmList.ReverseSort()

                If preferencedFarmList.Counter > -1 Then
                    i2 = 300
                    i2 = i2 * TGame.EventRelatedObj.GetHexRadMod(preferencedFarmList.Data1(0), preferencedFarmList.Data2(0)).moddy / 100
                    i2 = i2 * farmMod
                    preferenceList.Add(202, i2, preferencedFarmList.Data1(0), preferencedFarmList.Data2(0))
                End If
            Next

            'Upgrade public farms
            preferencedFarmList = GetPublicAssetsThatCanUpgradeToo(202)  '(while using AssetId)

            If preferencedFarmList.Counter > -1 Then
                i3 = data.FindLibVar("Farmeable", "SE_Data")
                FarmLevel = data.MapObj(0).HexObj(preferencedFarmList.Data2(0), preferencedFarmList.Data3(0)).GetHexLibVarValue(i3)
                If FarmLevel >= 75 Then
                    i2 = 500
                    i2 = i2 * TGame.EventRelatedObj.GetHexRadMod(preferencedFarmList.Data2(0), preferencedFarmList.Data3(0)).moddy / 100
                    i2 = i2 * farmMod
                    preferenceList.Add(preferencedFarmList.Id(0), i2, preferencedFarmList.Data2(0), preferencedFarmList.Data3(0))
                End If
            End If

        End If

        'Build a esearch center.
        LiqLevel = Val(data.StringListObj(slotRegimeRes).GetData2(0, 42, 1, RegimeId, 2))

        ' LiqLevel is read from the regime-resource list at row 42 for this RegimeId. It must
        ' reach 42 before family 291 is considered at all.
        If LiqLevel >= 42 Then 'no building givees discount

            preferencedFarmList = New SimpleList
            For i = 0 To zoneList.Counter
                ' Only zones without any family 291 asset are candidates. They are ranked by
                ' zoneList's own weight, and Data1 and Data2 supply the hex.
                If IsFamilyAssetTypePresentInZone(zoneList.Id(i), 291) = False Then
                    preferencedFarmList.Add(zoneList.Id(i), zoneList.Weight(i), zoneList.Data1(i), zoneList.Data2(i), 0, 0, 0, True)
                End If
            Next
            preferencedFarmList.ReverseSort()

            If preferencedFarmList.Counter > -1 Then
                ' The base weight steps up with shqStage and is then scaled by pedigreeMod and
                ' pedigreeFieldMod. For example, at stage 4 with mods 0.7 and 0.5, 350 × 0.7 = 245
                ' and 245 × 0.5 = 122.5, which rounds to 122.
                i2 = 80
                If shqStage >= 3 Then i2 = 250
                If shqStage >= 4 Then i2 = 350
                If shqStage >= 5 Then i2 = 450
                If shqStage >= 6 Then i2 = 550

                'Only when research is possible, else it wont be viable

                i2 = i2 * pedigreeMod
                i2 = i2 * pedigreeFieldMod

                If pedigreeFieldMod > 0.5 Then
                    grainProd = grainProd
                End If

                ' Without item 14 production the weight is cut to a fifth. With a shq stock of
                ' item 14 below 5 it drops to 0, and the final pass then removes the entry.
                If itemProduction(14) < 1 Then
                    i2 = i2 * 0.2

                End If

                If data.UnitObj(shqUnitNr).items.list.FindWeight(14) < 5 Then
                    i2 = 0
                End If
                preferenceList.Add(291, i2, preferencedFarmList.Data1(0), preferencedFarmList.Data2(0))
            End If


            ' The family 291 upgrade uses higher stage bases. It cuts to a tenth without item 14
            ' production and needs a stock of at least 10.
            preferencedFarmList = GetPublicAssetsThatCanUpgradeToo(291)  '(while using AssetId)

            If preferencedFarmList.Counter > -1 Then
                i2 = 130
                If shqStage >= 3 Then i2 = 350
                If shqStage >= 4 Then i2 = 450
                If shqStage >= 5 Then i2 = 550
                If shqStage >= 6 Then i2 = 650

                i2 = i2 * pedigreeMod
                i2 = i2 * pedigreeFieldMod

                If itemProduction(14) < 1 Then
                    i2 = i2 * 0.1
                End If
                If data.UnitObj(shqUnitNr).items.list.FindWeight(14) < 10 Then
                    i2 = 0
                End If
                preferenceList.Add(preferencedFarmList.Id(0), i2, preferencedFarmList.Data2(0), preferencedFarmList.Data3(0))
            End If

        End If


        ' Walking from the last index down lets RemoveNr delete entries without skipping the next
        ' one.
        i3 = preferenceList.Counter
        While i3 >= 0 'counts backwards
            If preferenceList.Id(i3) > 0 Then
                grainProd = GetEstimatedTurnsForAssetConstruction(preferenceList.Id(i3), Pool.Food)
                If grainProd > 1 Then
                    ' Half the weight is divided by the estimated construction turns and the other
                    ' half is kept. With weight 400 and 4 turns, CInt(50) + CInt(200) = 250. One
                    ' turn or less leaves the weight unchanged.
                    preferenceList.Weight(i3) = CInt(preferenceList.Weight(i3) * 0.5 / grainProd) + CInt(preferenceList.Weight(i3) * 0.5)
                End If
            End If

            If preferenceList.Weight(i3) = 0 Then
                preferenceList.RemoveNr(i3)
            End If
            i3 -= 1
        End While

        ' Entries are reordered so that index 0 holds the top-ranked candidate for the caller.
        preferenceList.ReverseSort()

        Return preferenceList
    End Function

    ''' <summary>
    ''' Returns True at the first asset row whose zone column equals zoneId and whose asset type has
    ''' family column 14 equal to familyId. Otherwise it returns False after scanning every row.
    ''' </summary>
    Function IsFamilyAssetTypePresentInZone(ByVal zoneId As Integer, ByVal familyId As Integer) As Boolean
        Dim assets As SimpleList
        Dim i, i2, i3, i4 As Integer

        assets = New SimpleList
        For i2 = 0 To data.StringListObj(slotAssets).Length
            ' Column 0 of an asset row is its zone and column 1 its asset type number. The type
            ' number is the row key used to look up column 14 in the asset-type list.
            i = Val(data.StringListObj(slotAssets).Data(i2, 0))
            If i = zoneId Then
                i3 = Val(data.StringListObj(slotAssets).Data(i2, 1)) 'assettypenr
                i4 = Val(data.StringListObj(slotAssetTypes).GetData(0, i3, 14))
                If i4 = familyId Then
                    Return True
                End If
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Checks every zone in zoneList against every asset row and returns True on the first match of
    ''' the family. The work is zones × asset rows in the worst case.
    ''' </summary>
    Function IsFamilyAssetTypePresentInZoneList(ByVal familyId As Integer, ByVal countInConstr As Boolean) As Boolean
        Dim i, i2, i3, i4, i5, i6, i7 As Integer
        Dim Assets As SimpleList

        Assets = New SimpleList

        For i6 = 0 To zoneList.Counter
            i = zoneList.Id(i6)

            For i2 = 0 To data.StringListObj(slotAssets).Length

                i3 = Val(data.StringListObj(slotAssets).Data(i2, 0))

                If i3 = i Then
                    i5 = Val(data.StringListObj(slotAssets).Data(i2, 1)) 'assettypenr
                    i4 = Val(data.StringListObj(slotAssetTypes).GetData(0, i5, 14))
                    ' Column 8 of the asset type is checked against 1. With countInConstr False,
                    ' only types whose column 8 is below 1 can match.
                    i7 = Val(data.StringListObj(slotAssetTypes).GetData(0, i5, 8)) '0= counts both on construction

                    If countInConstr = True Or i7 < 1 Then 'Only list assets under construction when countInCostr=True.

                        If i4 = familyId Then
                            Return True
                        End If

                    End If

                End If

            Next
        Next

        Return False
    End Function

    ''' <summary>
    ''' Returns one entry per eligible asset in zoneList whose family matches. Each entry holds the
    ''' next type in the family as Id, the current typeNr as weight, the extra data, and the hex in
    ''' Data2 and Data3. If any matching asset has a positive column 8, the whole result is emptied.
    ''' </summary>
    Public Function GetPublicAssetsThatCanUpgradeToo(ByVal familyId As Integer) As SimpleList 'canbuild or connected to shq. But else conectmode.
        'assetcoming from public

        Dim assetId, i, i2, i4, unitId, i6, hexX, hexY, bestHexX, unitOwnerId, typeOwnerId, assetExtraData As Integer
        Dim typeNr, michel, isPublic, typeId, familyTypeId As Integer
        Dim familyId2, minimumSupportState As Integer
        Dim assettypenext, MiningReserve, Scavenge As Integer
        Dim goodToBuild As Boolean
        Dim midpointCheckAvailable As Boolean
        Dim midp_HexX, midp_HexY As Integer
        Dim newAssetList As SimpleList
        Dim constructList As SimpleStringList
        Dim modifierString As String
        Dim assetLimit As Boolean

        newAssetList = New SimpleList
        assetLimit = False
        constructList = New SimpleStringList
        ' These library-variable indices are read per hex below, for the michel 2 and 3 checks.
        MiningReserve = data.FindLibVar("MiningReserve", "SE_Data")
        Scavenge = data.FindLibVar("Scavenge", "SE_Data")


        ' The flag-instruction list supplies REGIMEID, ROUND and ZONEID to CheckLogicStringStart.
        ' ZONEID is rewritten for each asset before that asset's modifier string is evaluated.
        data.StringListObj(slotFlagInstructions).SetData(0, "REGIMEID", 1, RegimeId)
        data.StringListObj(slotFlagInstructions).SetData(0, "ROUND", 1, data.Round)

        For i6 = 0 To data.StringListObj(slotAssets).Length

            assetId = Val(data.StringListObj(slotAssets).Data(i6, 0)) 'zoneid

            ' assetId holds the asset row's zone column. Rows in zones outside zoneList are
            ' skipped.
            If zoneList.FindNr(assetId) > -1 Then

                data.StringListObj(slotFlagInstructions).SetData(0, "ZONEID", 1, assetId)

                unitId = Val(data.StringListObj(slotAssets).Data(i6, 1)) 'assettypenr
                hexX = Val(data.StringListObj(slotAssets).Data(i6, 3)) 'hexx
                hexY = Val(data.StringListObj(slotAssets).Data(i6, 4)) 'hexy
                unitOwnerId = Val(data.StringListObj(slotAssets).Data(i6, 5)) 'unitowner
                typeOwnerId = Val(data.StringListObj(slotAssets).Data(i6, 8)) 'constructionstate
                assetExtraData = Val(data.StringListObj(slotAssets).Data(i6, 9))
                isPublic = Val(data.StringListObj(slotAssets).Data(i6, 11)) '0=own 1=pool

                typeNr = Val(data.StringListObj(slotAssetTypes).GetData(0, unitId, 2)) 'nr within group
                michel = Val(data.StringListObj(slotAssetTypes).GetData(0, unitId, 4))
                assettypenext = Val(data.StringListObj(slotAssetTypes).GetData(0, unitId, 9))
                typeId = Val(data.StringListObj(slotAssetTypes).GetData(0, unitId, 5)) 'lvl
                minimumSupportState = Val(data.StringListObj(slotAssetTypes).GetData(0, unitId, 7)) 'support
                familyTypeId = Val(data.StringListObj(slotAssetTypes).GetData(0, unitId, 14)) 'familytype
                ' Column 6 of the zone row is a location id. It fills in the hex when the asset
                ' row stores -1 for x.
                bestHexX = Val(data.StringListObj(slotZones).GetData(0, assetId, 6))
                If bestHexX > 0 Then
                    bestHexX = TGame.HandyFunctionsObj.GetLocationByID(bestHexX)
                    If hexX = -1 Then
                        hexX = data.LocObj(bestHexX).X
                        hexY = data.LocObj(bestHexX).Y
                    End If
                End If

                ' CityPhase is read from the zone keys. Only level-1 assets whose typeNr is
                ' between 1 and CityPhase minus 1 can be upgraded, so with CityPhase 3, typeNr 1
                ' and 2 qualify.
                i4 = Val(data.StringListObj(slotZoneKeys).GetData2(0, assetId, 1, "city", 2)) 'CityPhase

                If familyTypeId = familyId Then
                    If typeId = 1 And typeNr > 0 And typeNr < i4 Then

                        ' Finds the asset type whose family column 14 is familyTypeId and whose
                        ' nr-within-group column 2 is typeNr + 1, and returns its column 0. A
                        ' result of 0 means no next type exists.
                        familyId2 = Val(data.StringListObj(slotAssetTypes).GetData2(14, familyTypeId, 2, typeNr + 1, 0))

                        If familyId2 > 0 Then

                            'midpointCheck
                            goodToBuild = True

                            modifierString = data.StringListObj(slotAssetTypes).GetData(0, familyId2, 6)
                            ' Modifier strings of length 0 or 1 are not evaluated. Longer ones
                            ' must return at least 1 from CheckLogicStringStart.
                            If modifierString.Length > 1 Then
                                If ai.game.EventRelatedObj.CheckLogicStringStart(data.StringListObj(slotFlags).ID, data.StringListObj(slotFlagInstructions).ID, modifierString, 0, Nothing) < 1 Then
                                    goodToBuild = False
                                End If
                            End If

                            If hexX >= 0 And hexY >= 0 Then
                                If data.MapObj(0).HexObj(hexX, hexY).Regime <> data.Turn Then
                                    goodToBuild = False
                                End If
                            End If

                            ' A positive column 8 on the asset row blocks this asset. It also sets
                            ' assetLimit, which empties the returned list after the loop.
                            If typeOwnerId > 0 Then
                                assetLimit = True
                                goodToBuild = False
                            End If

                            If goodToBuild = True Then
                                ' Zone columns 10 and 11 give the midpoint hex. The flag passed to
                                ' Helper_GetConstructList is True only when the asset sits on that
                                ' hex.
                                midp_HexX = Val(ai.game.Data.StringListObj(slotZones).GetData(0, assetId, 10))
                                midp_HexY = Val(ai.game.Data.StringListObj(slotZones).GetData(0, assetId, 11))
                                midpointCheckAvailable = False
                                If midp_HexX = hexX And midp_HexY = hexY Then
                                    midpointCheckAvailable = True
                                End If

                                constructList = TGame.EventRelatedObj.Helper_GetConstructList(RegimeId, hexX, hexY, familyId2, True, False, midpointCheckAvailable)

                                ' A construct list whose first Data2 is 0 blocks the upgrade.
                                If constructList.Data2(0) = 0 Then
                                    goodToBuild = False
                                End If
                            End If

                            If goodToBuild = True Then

                                ' This covers a -1 hex that was not filled earlier, because the
                                ' zone's column 6 was not positive there.
                                If hexX = -1 Or hexY = -1 Then
                                    i4 = Val(data.StringListObj(slotZones).GetData(0, assetId, 6))
                                    bestHexX = ai.game.HandyFunctionsObj.GetLocationByID(i4)
                                    hexX = data.LocObj(bestHexX).X
                                    hexY = data.LocObj(bestHexX).Y
                                End If

                                If michel = 2 Then 'researchcenter
                                    i2 = data.MapObj(0).HexObj(hexX, hexY).GetHexLibVarValue(MiningReserve)
                                    i = i2
                                    ' The MiningReserve needed depends on the assettypenext tier
                                    ' times typeNr. For example, tier 2 with typeNr 3 needs 7500,
                                    ' and a hex holding less blocks the upgrade. Tiers outside 1
                                    ' to 5 leave i equal to the hex value, so those assets pass.
                                    If assettypenext = 1 Then i = 5000 * typeNr
                                    If assettypenext = 2 Then i = 2500 * typeNr
                                    If assettypenext = 3 Then i = 1200 * typeNr
                                    If assettypenext = 4 Then i = 500 * typeNr
                                    If assettypenext = 5 Then i = 10000 * typeNr
                                    If i > i2 Then goodToBuild = False
                                End If

                                ' The scavenge requirement is 2000 × typeNr against the hex's
                                ' Scavenge value. For example, typeNr 2 needs 4000.
                                If michel = 3 Then 'scavenge
                                    i2 = data.MapObj(0).HexObj(hexX, hexY).GetHexLibVarValue(Scavenge)
                                    i = i2
                                    i = 2000 * typeNr
                                    If i > i2 Then goodToBuild = False
                                End If

                                If goodToBuild = True Then newAssetList.Add(familyId2, typeNr, assetExtraData, hexX, hexY)

                            End If

                        End If
                    End If

                End If

            End If
        Next


        ' A single matching asset in construction state clears every candidate, so the caller gets
        ' an empty list.
        If assetLimit = True Then
            newAssetList = New SimpleList
        End If

        If newAssetList.Counter > 0 Then
            newAssetList = newAssetList
        End If

        ' Sorted by weight, which is typeNr. Callers read only index 0.
        newAssetList.ReverseSort()

        Return newAssetList
    End Function

    ''' <summary>
    ''' Items 1, 5 and 7 get a floor of 100, and every other item number gets 2.
    ''' </summary>
    Public Function GetMinimumProdForShortageCalcs(ByVal itemNr As Integer) As Integer
        If itemNr = 1 Then Return 100
        If itemNr = 7 Then Return 100
        If itemNr = 5 Then Return 100
        Return 2
    End Function

End Class
