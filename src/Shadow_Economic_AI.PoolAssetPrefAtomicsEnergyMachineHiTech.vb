' Builds ranked lists of candidate constructions for four production pools (atomics, energy,
' machine and hi-tech), each list entry holding an asset id, a weight and a map x and y. Each
' function starts an empty list and works through asset families in turn. For each family it
' either scans zoneList with an EventRelatedObj site helper or takes the top-weighted zone that
' lacks the family, and then checks GetPublicAssetsThatCanUpgradeToo for an existing asset to
' upgrade. Most sections only run when a regime value read from slotRegimeRes reaches 100. Every
' function ends by passing its list through RemoveImpossibleConstructionFromList before returning
' it.
Partial Public Class Shadow_Economic_AI
    Inherits Object


    Function GetPoolAssetPreference_AtomicsPool() As SimpleList
        Dim tempList As New SimpleList
        Dim bestZoneList As New SimpleList
        Dim covList As New CoordList
        Dim coord As Coordinate
        Dim assetWeight As Integer
        Dim famCustId As Integer
        Dim i As Integer
        Dim zoneId As Integer
        Dim bestConList As SimpleList
        Dim CoordList As CoordList

        bestConList = New SimpleList
        bestZoneList = New SimpleList

        ' Runs once per zone. bestZoneList is recreated on each pass, so each zone with a usable
        ' site adds its own entry for family 3251.
        For i = 0 To zoneList.Counter
            zoneId = zoneList.Id(i)
            bestZoneList = New SimpleList

            ' Collects the coordinates where family 3251 is already present in the zone and passes
            ' them to the site helper along with the zone.
            Coordlist = MakeCoordListFamilyAssetPresent(zoneId, 3251)
            coord = ai.game.EventRelatedObj.Helper_GetBestMine("SE_Data", "SE_Random", zoneId, 4, -1, -1, 999, CoordList, False)
            ' The helper's data1 score becomes the list weight, and its x and y go into Data1 and
            ' Data2. Zones where the helper finds no on-map site add nothing.
            If coord.onmap = True Then bestZoneList.Add(zoneId, coord.data1, coord.x, coord.y)
            bestZoneList.ReverseSort()
            If bestZoneList.Counter > -1 Then
                assetWeight = 300
                ' Starts from a base of 300 and adjusts it with the site coordinates and the
                ' family id. Whatever the helper returns is the weight that gets stored.
                assetWeight = ai.game.EventRelatedObj.Helper_ModifyWeightForNumberOfTurnOfReservesLeft(assetWeight, bestZoneList.Data1(0), bestZoneList.Data2(0), 3251)
                bestConList.Add(3251, assetWeight, bestZoneList.Data1(0), bestZoneList.Data2(0))
            End If
        Next

        ' Upgrade candidates use a different column layout from the zone lists: Id holds the asset
        ' id to build, and Data2 and Data3 hold x and y. The code below reads them that way.
        bestZoneList = GetPublicAssetsThatCanUpgradeToo(3251)
        If bestZoneList.Counter > -1 Then
            assetWeight = 400
            assetWeight = ai.game.EventRelatedObj.Helper_ModifyWeightForNumberOfTurnOfReservesLeft(assetWeight, bestZoneList.Data2(0), bestZoneList.Data3(0), bestZoneList.Id(0))
            bestConList.Add(bestZoneList.Id(0), assetWeight, bestZoneList.Data2(0), bestZoneList.Data3(0))
        End If


        'GetPoolAssetPreference of Spaceports
        Dim rusRes As Integer
        ' Regime value at index 115 gates the family 3071 section. Below 100, no new or upgraded
        ' 3071 is proposed.
        rusRes = Val(data.StringListObj(slotRegimeRes).GetData2(0, 115, 1, RegimeId, 2))
        If rusRes >= 100 Then
            bestZoneList = New SimpleList
            For i = 0 To zoneList.Counter
                ' Zones that already have a 3071 family asset are skipped. The rest keep their
                ' zoneList weight and coordinates, so the top-weighted remaining zone wins.
                If IsFamilyAssetTypePresentInZone(zoneList.Id(i), 3071) = False Then
                    bestZoneList.Add(zoneList.Id(i), zoneList.Weight(i), zoneList.Data1(i), zoneList.Data2(i))
                End If
            Next
            bestZoneList.ReverseSort()
            If bestZoneList.Counter > -1 Then
                assetWeight = 100
                bestConList.Add(3071, assetWeight, bestZoneList.Data1(0), bestZoneList.Data2(0))
            End If

            bestZoneList = GetPublicAssetsThatCanUpgradeToo(3071)
            If bestZoneList.Counter > -1 Then
                assetWeight = 125
                bestConList.Add(bestZoneList.Id(0), assetWeight, bestZoneList.Data2(0), bestZoneList.Data3(0))
            End If
        End If



        ' All four functions finish with this step, so callers only see what
        ' RemoveImpossibleConstructionFromList leaves in the list.
        Call RemoveImpossibleConstructionFromList(bestConList)
        GetPoolAssetPreference_AtomicsPool = bestConList


    End Function

    Function GetPoolAssetPreference_EnergyPool() As SimpleList
        Dim tempList As New SimpleList
        Dim bestZoneList As New SimpleList
        Dim covList As New CoordList
        Dim coord As Coordinate
        Dim assetWeight As Integer
        Dim famCustId As Integer
        Dim i As Integer
        Dim i2 As Integer
        Dim zoneId As Integer
        Dim bestConList As SimpleList
        Dim CoordList As CoordList
        Dim capital As Integer
        Dim lumberJakeMulti As Integer
        Dim yearNumber As Integer
        Dim eraNr As Integer
        Dim populationLevel As Integer
        Dim takenScience As Integer

        bestConList = New SimpleList
        bestZoneList = New SimpleList

        ' Reads three game-wide values: the population level, a count that zeroes the era
        ' multiplier when it is above 0, and the era number.
        populationLevel = Val(data.StringListObj(slotGameKeys).GetData(0, 65, 2))
        takenScience = Val(data.StringListObj(slotRandomKeys).GetData(0, 76, 2))

        eraNr = Val(data.StringListObj(slotRandomKeys).GetData(0, 67, 2))

        ' The multiplier grows with the square of the era. For era 2 it is 44 * 1.25 = 55, for era
        ' 3 it is 99 * 1.25 = 123.75, stored as 124, and for era 4 it is 220.
        lumberJakeMulti = (eraNr * eraNr) * 11

        lumberJakeMulti = lumberJakeMulti * 1.25

        If takenScience > 0 Then
            lumberJakeMulti = 0
        ElseIf lumberJakeMulti > 100 Then
            lumberJakeMulti = (lumberJakeMulti - 100) * 0.25
            lumberJakeMulti = lumberJakeMulti + 100
        End If

        ' The population steps stack. A level below 33 adds 30 in total, so even a zeroed
        ' multiplier can end at 30.
        If populationLevel < 66 Then lumberJakeMulti = lumberJakeMulti + 10
        If populationLevel < 50 Then lumberJakeMulti = lumberJakeMulti + 10
        If populationLevel < 33 Then lumberJakeMulti = lumberJakeMulti + 10

        Dim govDefenseTradition As Integer
        Dim govLiberty As Integer

        ' Index 7 is read here into govDefenseTradition. It is later reread into govLiberty to
        ' gate the family 271 section.
        govDefenseTradition = Val(data.StringListObj(slotRegimeRes).GetData2(0, 7, 1, RegimeId, 2))
        govLiberty = Val(data.StringListObj(slotRegimeRes).GetData2(0, 10, 1, RegimeId, 2))

        ' The family 966 section needs both regime index 10 at 100 or more and the numeric value
        ' of ai.game.Data.Designer at 184 or more.
        If govLiberty >= 100 And CInt(Val(ai.game.Data.Designer)) >= 184 Then
            'GetPoolAssetPreference of Farmer
            bestZoneList = New SimpleList
            ' bestZoneList is created before this loop rather than inside it. On each pass the
            ' code therefore sorts all sites found so far, and the entry added is the best among
            ' the zones scanned up to then.
            For i = 0 To zoneList.Counter
                zoneId = zoneList.Id(i)
                CoordList = MakeCoordListFamilyAssetPresent(zoneId, 966)
                coord = ai.game.EventRelatedObj.Helper_GetBestScavenge("SE_Data", "SE_Random", zoneId, -1, -1, 9999, CoordList)
                If coord.onmap = True Then bestZoneList.Add(zoneId, coord.data1, coord.x, coord.y)
                bestZoneList.ReverseSort()
                If bestZoneList.Counter > -1 Then
                    assetWeight = 100


                    ' Both cuts apply when both values reach 150: 100 * 0.8 = 80, then 80 * 0.8 =
                    ' 64.
                    If lumberJakeMulti >= 100 And govDefenseTradition >= 100 Then assetWeight = assetWeight * 0.8
                    If lumberJakeMulti >= 150 And govDefenseTradition >= 150 Then assetWeight = assetWeight * 0.8

                    ' The thresholds overlap and stack. A site score above 31500 gets 100 * 1.2 *
                    ' 1.1 = 132. A score below 7050 gets 100 * 0.8 = 80, then 56, then 33.6,
                    ' stored as 34.
                    If bestZoneList.Weight(0) > 31500 Then assetWeight = assetWeight * 1.2
                    If bestZoneList.Weight(0) > 21500 Then assetWeight = assetWeight * 1.1
                    If bestZoneList.Weight(0) < 11500 Then assetWeight = assetWeight * 0.8
                    If bestZoneList.Weight(0) < 9050 Then assetWeight = assetWeight * 0.7
                    If bestZoneList.Weight(0) < 7050 Then assetWeight = assetWeight * 0.6
                    ' The gate checks the site score, not the adjusted weight. Sites scoring 5000
                    ' or less are never added.
                    If bestZoneList.Weight(0) > 5000 Then
                        bestConList.Add(966, assetWeight, bestZoneList.Data1(0), bestZoneList.Data2(0))
                    End If
                End If
            Next
        End If


        ' Rereads the same regime index 10 value used for the gate above, so both families share
        ' one condition.
        govLiberty = Val(data.StringListObj(slotRegimeRes).GetData2(0, 10, 1, RegimeId, 2))
        If govLiberty >= 100 And CInt(Val(ai.game.Data.Designer)) >= 184 Then
            bestZoneList = New SimpleList
            For i = 0 To zoneList.Counter
                zoneId = zoneList.Id(i)
                CoordList = MakeCoordListFamilyAssetPresent(zoneId, 961)
                coord = ai.game.EventRelatedObj.Helper_GetBestForestry("SE_Data", "SE_Random", zoneId, 2, -1, -1, 9999, CoordList)
                ' Unlike the other site searches, this one uses the helper's data2 as the score
                ' for family 961.
                If coord.onmap = True Then bestZoneList.Add(zoneId, coord.data2, coord.x, coord.y)
                bestZoneList.ReverseSort()
                If bestZoneList.Counter > -1 Then
                    assetWeight = 175

                    If lumberJakeMulti >= 100 And govDefenseTradition >= 100 Then assetWeight = assetWeight * 0.66
                    If lumberJakeMulti >= 150 And govDefenseTradition >= 150 Then assetWeight = assetWeight * 0.66
                    If bestZoneList.Weight(0) >= 215 Then assetWeight = assetWeight * 1.1
                    If bestZoneList.Weight(0) >= 265 Then assetWeight = assetWeight * 1.15
                    If bestZoneList.Weight(0) >= 315 Then assetWeight = assetWeight * 1.25
                    ' The low-score cuts also stack. A score of 70 gives 175 * 0.75 = 131, then
                    ' 85, then 34, which fails the greater-than-50 check below, so the site is
                    ' dropped.
                    If bestZoneList.Weight(0) < 165 Then assetWeight = assetWeight * 0.75
                    If bestZoneList.Weight(0) < 125 Then assetWeight = assetWeight * 0.65
                    If bestZoneList.Weight(0) < 75 Then assetWeight = assetWeight * 0.4

                    If assetWeight > 50 Then bestConList.Add(961, assetWeight, bestZoneList.Data1(0), bestZoneList.Data2(0))
                End If
            Next
            bestZoneList = GetPublicAssetsThatCanUpgradeToo(961)
            If bestZoneList.Counter > -1 Then
                assetWeight = 200
                If lumberJakeMulti >= 100 And govDefenseTradition >= 100 Then assetWeight = assetWeight * 0.66
                If lumberJakeMulti >= 150 And govDefenseTradition >= 150 Then assetWeight = assetWeight * 0.66
                ' capital holds the forestry score at the upgrade site minus 50. For example, a
                ' raw score of 300 becomes 250, which meets the 215 step, so the weight goes from
                ' 200 to 240.
                capital = ai.game.EventRelatedObj.Helper_GetHexForestryScore("SE_Data", "SE_Random", 3, bestZoneList.Data2(0), bestZoneList.Data3(0))
                capital = capital - 50
                If capital >= 215 Then assetWeight = assetWeight * 1.2
                If capital >= 265 Then assetWeight = assetWeight * 1.3
                If capital >= 315 Then assetWeight = assetWeight * 1.3
                If capital < 165 Then assetWeight = assetWeight * 0.8
                If capital < 125 Then assetWeight = assetWeight * 0.7
                If capital < 75 Then assetWeight = assetWeight * 0.4
                ' The upgrade is only proposed when the reduced score exceeds 50, whatever the
                ' weight has become.
                If capital > 50 Then bestConList.Add(bestZoneList.Id(0), assetWeight, bestZoneList.Data2(0), bestZoneList.Data3(0))
            End If
        End If

        'GetPoolAssetPreference for Farm
        govLiberty = Val(data.StringListObj(slotRegimeRes).GetData2(0, 21, 1, RegimeId, 2))
        Dim farmGiftMulti As Integer
        farmGiftMulti = Val(data.StringListObj(slotRegimeRes).GetData2(0, 67, 1, RegimeId, 2))
        Dim rainTotal As Integer


        If govLiberty >= 100 Then
            bestZoneList = New SimpleList
            For i = 0 To zoneList.Counter
                zoneId = zoneList.Id(i)
                CoordList = MakeCoordListFamilyAssetPresent(zoneId, 361)
                coord = ai.game.EventRelatedObj.Helper_GetBestFarm("SE_Data", zoneId, True, -1, -1, 999, CoordList, True)
                If coord.onmap = True Then bestZoneList.Add(zoneId, coord.data1, coord.x, coord.y)
                bestZoneList.ReverseSort()
                If bestZoneList.Counter > -1 Then
                    ' The base weight scales with population level. With level 80 it is 132, and a
                    ' farmGiftMulti of 50 then adds 66, giving 198.
                    assetWeight = 165 * populationLevel / 100
                    assetWeight = assetWeight + CInt(assetWeight * farmGiftMulti / 100)
                    ' rainTotal is the average of the winter and summer rain values at the chosen
                    ' site.
                    rainTotal = (tempRainWinterMatrix.Value(bestZoneList.Data1(0), bestZoneList.Data2(0)) + tempRainSummerMatrix.Value(bestZoneList.Data1(0), bestZoneList.Data2(0))) / 2
                    If rainTotal > 1000 Then
                        ' The reduction grows with rain. At rainTotal 3000, 198 * 0.75 * 3000 /
                        ' 9000 = 49.5, which rounds to 50 and leaves 148. At 12000 or more rain
                        ' the reduction reaches or passes the whole weight.
                        assetWeight = assetWeight - CInt(assetWeight * 0.75F * rainTotal / 9000.0F) 'reduction is because rice don't sell so well
                    End If
                    bestConList.Add(361, assetWeight, bestZoneList.Data1(0), bestZoneList.Data2(0))
                End If

            Next
            bestZoneList = GetPublicAssetsThatCanUpgradeToo(361)
            If bestZoneList.Counter > -1 Then
                assetWeight = 200 * populationLevel / 100
                assetWeight = assetWeight + CInt(assetWeight * farmGiftMulti / 100)
                ' Upgrade entries read their coordinates from Data2 and Data3, matching the
                ' upgrade list layout.
                rainTotal = (tempRainWinterMatrix.Value(bestZoneList.Data2(0), bestZoneList.Data3(0)) + tempRainSummerMatrix.Value(bestZoneList.Data2(0), bestZoneList.Data3(0))) / 2
                If rainTotal > 1000 Then
                    assetWeight = assetWeight - CInt(assetWeight * 0.75F * rainTotal / 9000.0F) 'reduction is because rice don't sell so well
                End If
                bestConList.Add(bestZoneList.Id(0), assetWeight, bestZoneList.Data2(0), bestZoneList.Data3(0))
            End If
        End If


        'GetPoolAssetPreference for Coal
        govLiberty = Val(data.StringListObj(slotRegimeRes).GetData2(0, 7, 1, RegimeId, 2))

        If govLiberty >= 100 And lumberJakeMulti > 10 Then
            bestZoneList = New SimpleList
            For i = 0 To zoneList.Counter
                If IsFamilyAssetTypePresentInZone(zoneList.Id(i), 271) = False Then
                    bestZoneList.Add(zoneList.Id(i), zoneList.Weight(i), zoneList.Data1(i), zoneList.Data2(i))
                End If
            Next
            bestZoneList.ReverseSort()
            If bestZoneList.Counter > -1 Then
                ' Weight scales with the era multiplier. With 106, the base is 424.
                assetWeight = 400 * lumberJakeMulti / 100

                ' Weight depends on how far itemProduction(1) exceeds itemNeed(1). A surplus above
                ' 750 doubles it, and a surplus above 500 leaves it unchanged. Above 250 it is
                ' halved, and above 150 it is divided by 20, so 424 becomes 21. Anything less sets
                ' it to 0, but the entry is still added.
                If itemProduction(1) > itemNeed(1) + 750 Then
                    assetWeight = assetWeight * 2
                ElseIf itemProduction(1) > itemNeed(1) + 500 Then

                ElseIf itemProduction(1) > itemNeed(1) + 250 Then
                    assetWeight = assetWeight / 2
                ElseIf itemProduction(1) > itemNeed(1) + 150 Then
                    assetWeight = assetWeight / 20
                Else
                    assetWeight = 0
                End If
                bestConList.Add(271, assetWeight, bestZoneList.Data1(0), bestZoneList.Data2(0))
            End If

            bestZoneList = GetPublicAssetsThatCanUpgradeToo(271)
            If bestZoneList.Counter > -1 Then
                ' The upgrade uses the same surplus tiers as new builds, starting from a base of
                ' 500 instead of 400.
                assetWeight = 500 * lumberJakeMulti / 100

                If itemProduction(1) > itemNeed(1) + 750 Then
                    assetWeight = assetWeight * 2
                ElseIf itemProduction(1) > itemNeed(1) + 500 Then

                ElseIf itemProduction(1) > itemNeed(1) + 250 Then
                    assetWeight = assetWeight / 2
                ElseIf itemProduction(1) > itemNeed(1) + 150 Then
                    assetWeight = assetWeight / 20
                Else
                    assetWeight = 0
                End If

                bestConList.Add(bestZoneList.Id(0), assetWeight, bestZoneList.Data2(0), bestZoneList.Data3(0))
            End If
        End If


        ' Regime index 109 gates the family 3021 section.
        govLiberty = Val(data.StringListObj(slotRegimeRes).GetData2(0, 109, 1, RegimeId, 2))
        If govLiberty >= 100 Then
            bestZoneList = New SimpleList
            For i = 0 To zoneList.Counter
                If IsFamilyAssetTypePresentInZone(zoneList.Id(i), 3021) = False Then
                    bestZoneList.Add(zoneList.Id(i), zoneList.Weight(i), zoneList.Data1(i), zoneList.Data2(i))
                End If
            Next
            bestZoneList.ReverseSort()
            If bestZoneList.Counter > -1 Then
                assetWeight = 300
                ' Reads the weight of item 14 in the unit at shqUnitNr. Below 2 the new build is
                ' weighted 0, below 10 it gets 30, and below 20 it gets 150. At 20 or more it
                ' keeps the full 300.
                If data.UnitObj(shqUnitNr).items.list.FindWeight(14, -1, -1, -1, -1, -1) < 2 Then
                    assetWeight = 0

                ElseIf data.UnitObj(shqUnitNr).items.list.FindWeight(14, -1, -1, -1, -1, -1) < 10 Then
                    assetWeight = assetWeight / 10
                ElseIf data.UnitObj(shqUnitNr).items.list.FindWeight(14, -1, -1, -1, -1, -1) < 20 Then
                    assetWeight = assetWeight / 2
                End If
                bestConList.Add(3021, assetWeight, bestZoneList.Data1(0), bestZoneList.Data2(0))
            End If

            bestZoneList = GetPublicAssetsThatCanUpgradeToo(3021)
            If bestZoneList.Counter > -1 Then
                assetWeight = 350
                ' Upgrades need more item 14 than new builds. Below 10 the weight is 0, below 20
                ' it is 35, and below 40 it is 175. Below 80 it is 315, and otherwise it stays
                ' 350.
                If data.UnitObj(shqUnitNr).items.list.FindWeight(14, -1, -1, -1, -1, -1) < 10 Then
                    assetWeight = 0
                ElseIf data.UnitObj(shqUnitNr).items.list.FindWeight(14, -1, -1, -1, -1, -1) < 20 Then
                    assetWeight = assetWeight / 10
                ElseIf data.UnitObj(shqUnitNr).items.list.FindWeight(14, -1, -1, -1, -1, -1) < 40 Then
                    assetWeight = assetWeight / 2
                ElseIf data.UnitObj(shqUnitNr).items.list.FindWeight(14, -1, -1, -1, -1, -1) < 80 Then
                    assetWeight = assetWeight * 0.9
                End If
                bestConList.Add(bestZoneList.Id(0), assetWeight, bestZoneList.Data2(0), bestZoneList.Data3(0))
            End If
        End If


        ' Only entries that RemoveImpossibleConstructionFromList keeps are returned.
        Call RemoveImpossibleConstructionFromList(bestConList)
        GetPoolAssetPreference_EnergyPool = bestConList


    End Function

    Function GetPoolAssetPreference_MachinePool() As SimpleList
        Dim tempList As New SimpleList
        Dim bestZoneList As New SimpleList
        Dim covList As New CoordList
        Dim coord As Coordinate
        Dim assetWeight As Integer
        Dim famCustId As Integer
        Dim i As Integer
        Dim zoneId As Integer
        Dim bestConList As SimpleList
        Dim CoordList As CoordList
        Dim governmentTradition As Integer


        bestConList = New SimpleList
        bestZoneList = New SimpleList

        'GetPoolAssetPreference of ArmorFact
        governmentTradition = Val(data.StringListObj(slotRegimeRes).GetData2(0, 4, 1, RegimeId, 2))
        If governmentTradition >= 100 Then
            bestZoneList = New SimpleList
            For i = 0 To zoneList.Counter
                ' Zones already holding a family 251 asset are excluded, and the top-weighted
                ' remaining zone is chosen.
                If IsFamilyAssetTypePresentInZone(zoneList.Id(i), 251) = False Then
                    bestZoneList.Add(zoneList.Id(i), zoneList.Weight(i), zoneList.Data1(i), zoneList.Data2(i))
                End If
            Next
            bestZoneList.ReverseSort()
            If bestZoneList.Counter > -1 Then
                assetWeight = 400
                bestConList.Add(251, assetWeight, bestZoneList.Data1(0), bestZoneList.Data2(0))
            End If

            bestZoneList = GetPublicAssetsThatCanUpgradeToo(251)
            If bestZoneList.Counter > -1 Then
                assetWeight = 600
                bestConList.Add(bestZoneList.Id(0), assetWeight, bestZoneList.Data2(0), bestZoneList.Data3(0))
            End If
        End If

        'GetPoolAssetPreference of GernScavenge
        bestZoneList = New SimpleList
        ' bestZoneList is created before this loop, so each pass adds the best family 206 site
        ' found across all zones scanned so far.
        For i = 0 To zoneList.Counter
            zoneId = zoneList.Id(i)
            CoordList = MakeCoordListFamilyAssetPresent(zoneId, 206)
            coord = ai.game.EventRelatedObj.Helper_GetBestScavenge("SE_Data", "SE_Random", zoneId, -1, -1, 9999, CoordList)
            If coord.onmap = True Then bestZoneList.Add(zoneId, coord.data1, coord.x, coord.y)
            bestZoneList.ReverseSort()
            If bestZoneList.Counter > -1 Then
                assetWeight = 100
                ' The base weight of 100 is adjusted by the scavenge helper using the site
                ' coordinates and family 206.
                assetWeight = ai.game.EventRelatedObj.Helper_ModifyWeightForNumberOfTurnOfScavengeLeft(assetWeight, bestZoneList.Data1(0), bestZoneList.Data2(0), 206)
                bestConList.Add(206, assetWeight, bestZoneList.Data1(0), bestZoneList.Data2(0))
            End If
        Next
        ' The upgrade candidate starts at 125 and is adjusted with its own asset id rather than
        ' the constant 206.
        bestZoneList = GetPublicAssetsThatCanUpgradeToo(206)
        If bestZoneList.Counter > -1 Then
            assetWeight = 125
            assetWeight = ai.game.EventRelatedObj.Helper_ModifyWeightForNumberOfTurnOfScavengeLeft(assetWeight, bestZoneList.Data2(0), bestZoneList.Data3(0), bestZoneList.Id(0))
            bestConList.Add(bestZoneList.Id(0), assetWeight, bestZoneList.Data2(0), bestZoneList.Data3(0))
        End If

        ' The machine pool list is filtered the same way as the other pools before it is returned.
        Call RemoveImpossibleConstructionFromList(bestConList)
        GetPoolAssetPreference_MachinePool = bestConList


    End Function

    Function GetPoolAssetPreference_HiTechPool() As SimpleList
        Dim tempList As New SimpleList
        Dim bestZoneList As New SimpleList
        Dim covList As New CoordList
        Dim coord As Coordinate
        Dim assetWeight As Integer
        Dim famCustId As Integer
        Dim i As Integer
        Dim zoneId As Integer
        Dim bestConList As SimpleList
        Dim CoordList As CoordList
        Dim govermentGerman As Integer

        bestConList = New SimpleList
        bestZoneList = New SimpleList

        'GetPoolAssetPreference of GermanyWissenDom
        govermentGerman = Val(data.StringListObj(slotRegimeRes).GetData2(0, 324, 1, RegimeId, 2))
        If govermentGerman >= 100 Then
            bestZoneList = New SimpleList
            For i = 0 To zoneList.Counter
                ' Only zones without a family 3231 asset are considered. Their zoneList weight and
                ' coordinates carry over unchanged.
                If IsFamilyAssetTypePresentInZone(zoneList.Id(i), 3231) = False Then
                    bestZoneList.Add(zoneList.Id(i), zoneList.Weight(i), zoneList.Data1(i), zoneList.Data2(i))
                End If
            Next
            bestZoneList.ReverseSort()
            If bestZoneList.Counter > -1 Then
                assetWeight = 400
                bestConList.Add(3231, assetWeight, bestZoneList.Data1(0), bestZoneList.Data2(0))
            End If

            bestZoneList = GetPublicAssetsThatCanUpgradeToo(3231)
            If bestZoneList.Counter > -1 Then
                assetWeight = 600
                bestConList.Add(bestZoneList.Id(0), assetWeight, bestZoneList.Data2(0), bestZoneList.Data3(0))
            End If
        End If

        'GetPoolAssetPreference of GernScavenge
        bestZoneList = New SimpleList
        ' Repeats the family 206 scavenge scan from the machine pool. Family 206 can therefore be
        ' proposed in both pool lists with the same weights.
        For i = 0 To zoneList.Counter
            zoneId = zoneList.Id(i)
            CoordList = MakeCoordListFamilyAssetPresent(zoneId, 206)
            coord = ai.game.EventRelatedObj.Helper_GetBestScavenge("SE_Data", "SE_Random", zoneId, -1, -1, 9999, CoordList)
            If coord.onmap = True Then bestZoneList.Add(zoneId, coord.data1, coord.x, coord.y)
            bestZoneList.ReverseSort()
            If bestZoneList.Counter > -1 Then
                assetWeight = 100
                assetWeight = ai.game.EventRelatedObj.Helper_ModifyWeightForNumberOfTurnOfScavengeLeft(assetWeight, bestZoneList.Data1(0), bestZoneList.Data2(0), 206)
                bestConList.Add(206, assetWeight, bestZoneList.Data1(0), bestZoneList.Data2(0))
            End If
        Next
        ' Upgrades of family 206 are weighted from 125 through the scavenge helper, using the
        ' upgrade's Id, Data2 and Data3.
        bestZoneList = GetPublicAssetsThatCanUpgradeToo(206)
        If bestZoneList.Counter > -1 Then
            assetWeight = 125
            assetWeight = ai.game.EventRelatedObj.Helper_ModifyWeightForNumberOfTurnOfScavengeLeft(assetWeight, bestZoneList.Data2(0), bestZoneList.Data3(0), bestZoneList.Id(0))
            bestConList.Add(bestZoneList.Id(0), assetWeight, bestZoneList.Data2(0), bestZoneList.Data3(0))
        End If

        ' The hi-tech pool list is filtered before it is returned, like the other three.
        Call RemoveImpossibleConstructionFromList(bestConList)
        GetPoolAssetPreference_HiTechPool = bestConList


    End Function








End Class
