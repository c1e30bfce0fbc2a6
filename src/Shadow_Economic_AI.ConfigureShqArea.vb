' Builds the economic picture of one SHQ, the one at index i of ShqList, in the class's shared
' fields, which keep this SHQ's values after the call. It resets the pool arrays and the per-item
' arrays, then fills needs, production, public production, stock and mining reserves. These come
' from the SHQ unit's stock and log, sea-linked SHQs, zones whose location HQ is this unit, perk
' hexes, units in its HQ chain and hex mining values. It compares current stock against the
' slotOldShqItems snapshot to fill newItems and decreasedItems. It then builds ownerMatrix,
' supplyMatrix, frontlinesMatrix, borderMatrix and zoneList, trims the two planning matrices to
' the listed zones, and writes two logs.
Partial Public Class Shadow_Economic_AI

    Public Sub ConfigureSHQarea(ByVal i As Integer)
        'Configure the datastructure for a SHQ
        Dim RootLogDenominator As String
        Dim t As Integer
        Dim k As Integer
        Dim l As Integer
        Dim m As Integer
        Dim n As Integer
        Dim p As Integer
        Dim q As Integer
        Dim r As Integer
        Dim s As Integer
        Dim xPos As Integer
        Dim yPos As Integer
        Dim supplyZoneGiven As Boolean
        Dim v As Integer
        Dim z As Integer
        Dim zoneID As Integer
        Dim lZoneID As Integer
        Dim lZSP_XPos As Integer
        Dim lZSP_YPos As Integer
        Dim shqSea As Integer

        ' The asset-presentation cache is switched off and given an empty list here, and again at
        ' the end, so no cached presentation list from an earlier call carries into this SHQ's
        ' many ExecMakeAssetPresentation reads.
        DrawMod.TGame.EventRelatedObj.cacheAssetPresUsage = False
        DrawMod.TGame.EventRelatedObj.cacheAssetPresList = New SimpleStringList
        ' These shq* fields identify the SHQ being configured; every later step reads shqUnitNr
        ' and shqHisId, so they must be set first.
        shqHisId = ShqList.Id(i)
        shqHisNr = ai.game.HandyFunctionsObj.GetHistoricalUnitByID(shqHisId)
        shqUnitNr = ai.game.HandyFunctionsObj.GetUnitByHistorical(shqHisNr)
        shqStage = ShqList.Data1(i)
        shqName = data.HistoricalUnitObj(shqHisNr).Name
        shqZoneId = zones.Value(data.UnitObj(shqUnitNr).X, data.UnitObj(shqUnitNr).Y)
        Dim navyEnabled As Boolean = DrawMod.TGame.EventRelatedObj.Helper_NavyEnabled

        'Check whether the SHQ has a starting zone, set HQ in zone if Zone is empty
        Dim HisZone As Integer
        Dim StartLoc As Integer
        ' Column 6 of the SHQ's zone row holds a location ID; if that location has no HQ (-1),
        ' this SHQ takes it. The HQ-equals-shqUnitNr tests further down then accept this zone.
        If shqZoneId > 0 Then
            StartLoc = Val(data.StringListObj(slotZones).GetData(0, shqZoneId, 6))
            If StartLoc > 0 Then
                StartLoc = DrawMod.TGame.HandyFunctionsObj.GetLocationByID(StartLoc)
                If StartLoc > -1 Then
                    If data.LocObj(StartLoc).HQ = -1 Then
                        data.LocObj(StartLoc).HQ = shqUnitNr
                    End If
                End If
            End If

        End If

        If shqUnitNr > -1 Then
            ' Entries with weight zero or below are dropped before itemQty is read from this list.
            data.UnitObj(shqUnitNr).items.list.removeWeight0orLower()
        End If
        RootLogDenominator = "9002_" & shqName & "_ConfigureSHQarea"
        ai.AddLog("")
        ai.AddLog("SHQ: " & shqName)
        ai.AddLog("")

        itemRegimeKeyProdList = New SimpleStringList


        'Set the preface values from itemcounter, poolcounter, etc..
        For k = 1 To poolCounter
            poolPreferedAssetType(k) = 0
            poolMinimumStage(k) = 1
            poolConstrBlocked(k) = False
            poolRequest(k) = New SimpleList
            poolItems(k) = New SimpleList
        Next
        For k = 1 To itemcounter
            itemProduction(k) = 0
            itemProductionPublic(k) = 0
            itemNeed(k) = 0
            itemNeedFromOther(k) = 0
            itemMiningReserve(k) = 0
            ' itemQty snapshots the SHQ's current stock per item; it is only logged at the end of
            ' the item-delta loop.
            itemQty(k) = data.UnitObj(shqUnitNr).items.list.FindWeight(k, -1, -1, -1, -1, -1)
            itemName(k) = data.StringListObj(slotItemType).GetData(0, k, 1)
            ' Item 7 takes no log-return need here; its need is built later from emergency food
            ' and the hunger and worker counts.
            If k <> 7 Then
                itemNeed(k) += ai.game.Data.UnitObj(shqUnitNr).CheckLogReturnData3(103, k)
            End If

        Next

        'Add extra needs for Supply Zones
        If DrawMod.TGame.EventRelatedObj.Helper_NavyEnabled And strategicAi.iNotUsingNavy = False Then
            ' shqSea stays 0 when this navy block is skipped, and the later unit loop's shqSea < 3
            ' test then always holds.
            shqSea = data.HistoricalUnitObj(shqHisNr).GiveHisVarValue(1025001) ' variable 1025001
            'Check if SuppliedBySea
            If shqSea = 4 Then
                ' The scan covers every ShqList entry, including this one, but the SHQ can't match
                ' itself: with value 4 it only takes SHQs whose value is 1 or 2. Each positive
                ' per-item variable 1025300+p of a match is added both to itemNeed and to
                ' itemNeedFromOther.
                For q = 0 To ShqList.Counter
                    StartLoc = DrawMod.TGame.HandyFunctionsObj.GetHistoricalUnitByID(ShqList.Id(q))
                    If StartLoc > -1 Then
                        HisZone = data.HistoricalUnitObj(StartLoc).GiveHisVarValue(1025001)
                        If HisZone >= 1 And HisZone <= 2 Then
                            For p = 1 To itemcounter
                                z = data.HistoricalUnitObj(StartLoc).GiveHisVarValue(1025300 + p)
                                If z > 0 Then
                                    itemNeed(p) += z
                                    itemNeedFromOther(p) += z
                                End If
                            Next
                        End If
                    End If
                Next

            ElseIf shqSea >= 1 And shqSea <= 2 Then
                'Check SHQ is supplied by other SEA Historical
                For q = 0 To ShqList.Counter
                    StartLoc = DrawMod.TGame.HandyFunctionsObj.GetHistoricalUnitByID(ShqList.Id(q))
                    If StartLoc > -1 Then
                        HisZone = data.HistoricalUnitObj(StartLoc).GiveHisVarValue(1025001)
                        If HisZone = 4 Then
                            For p = 1 To itemcounter
                                z = data.HistoricalUnitObj(StartLoc).GiveHisVarValue(1025300 + p)
                                If z > 0 Then
                                    itemNeed(p) += z
                                    itemNeedFromOther(p) += z
                                End If
                            Next
                        End If
                    End If
                Next

            End If

        End If


        ' Each zone row is checked: column 8 must equal RegimeId and column 6 must give a location
        ' whose HQ is this SHQ. When the turn regime is AI and navy is enabled, the location must
        ' also lie on the same iMap value (island) as the SHQ unit. An exception in that
        ' comparison is swallowed and leaves supplyZoneGiven True.
        For t = 0 To data.StringListObj(slotZones).Length
            'Check if a zone is present with the shqStarting Position as X,Y start Position 
            zoneID = Val(data.StringListObj(slotZones).Data(t, 0))
            xPos = Val(data.StringListObj(slotZones).Data(t, 6))
            yPos = Val(data.StringListObj(slotZones).Data(t, 8))
            If yPos = RegimeId And xPos > 0 Then
                StartLoc = ai.game.HandyFunctionsObj.GetLocationByID(xPos)
                If StartLoc > -1 Then
                    supplyZoneGiven = True
                    If DrawMod.TGame.Data.RegimeObj(data.Turn).AI And DrawMod.TGame.EventRelatedObj.Helper_NavyEnabled Then
                        Try
                            If ai.se1ai.iMap.Value(data.LocObj(StartLoc).X, data.LocObj(StartLoc).Y) <> ai.se1ai.iMap.Value(data.UnitObj(shqUnitNr).X, data.UnitObj(shqUnitNr).Y) Then
                                supplyZoneGiven = False
                            End If
                        Catch
                        End Try
                    End If
                    If data.LocObj(StartLoc).HQ = shqUnitNr And supplyZoneGiven Then
                        'it is a supply zone for this SHQ, add supplies in the zone to the earlier generated needs
                        ai.game.EventRelatedObj.ExecMakeAssetPresentation("SE_Data", 0, -1, zoneID, "", False, False, False, True, False, False, False, Nothing, Nothing, False, False, False)
                        For q = 0 To data.StringListObj(slotAssetPresentation).Length
                            k = Val(data.StringListObj(slotAssetPresentation).Data(q, 0))
                            If k > 0 Then
                                StartLoc = Val(data.StringListObj(slotAssetPresentation).Data(q, 3))
                                itemNeed(k) += StartLoc
                            End If
                        Next
                        'added fix 2.0.3.1
                        StartLoc = Val(data.StringListObj(slotZoneKeys).GetData2(0, zoneID, 1, "emergencyFoodGiven", 2))
                        ' Emergency food adds half again to item 7's need, with CInt rounding to
                        ' even: 3 gives 4.5 and becomes 4, 5 gives 7.5 and becomes 8.
                        If StartLoc > 0 Then
                            itemNeed(7) += CInt(StartLoc * 1.5)
                        End If

                        Dim hasNavy As Boolean = False
                        If DrawMod.TGame.EventRelatedObj.Helper_NavyEnabled Then hasNavy = True
                        ' The second pass uses different flags and takes column 4 as production
                        ' per item.
                        ai.game.EventRelatedObj.ExecMakeAssetPresentation("SE_Data", 0, -1, zoneID, "", True, hasNavy, False, True, True, False, False, Nothing, Nothing, False, False, False)
                        For q = 0 To data.StringListObj(slotAssetPresentation).Length
                            k = Val(data.StringListObj(slotAssetPresentation).Data(q, 0))
                            If k > 0 Then
                                StartLoc = Val(data.StringListObj(slotAssetPresentation).Data(q, 4))
                                itemProduction(k) += StartLoc
                            End If
                        Next

                        ' The third pass sets one more flag; its column 4 goes to
                        ' itemProductionPublic, kept apart from itemProduction.
                        ai.game.EventRelatedObj.ExecMakeAssetPresentation("SE_Data", 0, -1, zoneID, "", True, hasNavy, False, True, True, True, False, Nothing, Nothing, False, False, False)

                        'Added Fix 1 2.0.3.1
                        For q = 0 To data.StringListObj(slotAssetPresentation).Length
                            k = Val(data.StringListObj(slotAssetPresentation).Data(q, 0))
                            If k > 0 Then
                                StartLoc = Val(data.StringListObj(slotAssetPresentation).Data(q, 4))
                                itemProductionPublic(k) += StartLoc
                            End If
                        Next
                    End If

                End If
            End If
        Next

        'Studying the LibVar Lists
        Dim perArrayIndex As Integer
        perArrayIndex = data.FindLibVar("perk", "SE_Data")
        Dim zoneArrayIndex As Integer
        zoneArrayIndex = data.FindLibVar("zones", "SE_Data")
        ' s indexes the stringlist with ID 381, whose rows are looked up by the hex's perk value.
        s = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 381, 0, 0))
        Dim cords As Integer
        Dim supplyZoneCounter As Integer
        Dim mapX As Integer
        Dim mapY As Integer
        ' Every hex owned by the turn regime that has a perk value above 0 is visited. The zone
        ' test here matches the zone loop above but starts from the hex's zone variable.
        For cords = 0 To data.MapObj(0).MapWidth
            For supplyZoneCounter = 0 To data.MapObj(0).MapHeight
                'Calculate if it's a supply Zone
                q = data.MapObj(0).HexObj(cords, supplyZoneCounter).GetHexLibVarValue(perArrayIndex)
                If q > 0 AndAlso data.MapObj(0).HexObj(cords, supplyZoneCounter).Regime = data.Turn Then
                    l = data.MapObj(0).HexObj(cords, supplyZoneCounter).GetHexLibVarValue(zoneArrayIndex)
                    If l > 0 Then

                        k = Val(data.StringListObj(slotZones).GetData(0, l, 6))
                        yPos = Val(data.StringListObj(slotZones).GetData(0, l, 8))
                        If yPos = RegimeId And k > 0 Then
                            StartLoc = ai.game.HandyFunctionsObj.GetLocationByID(k)
                            If StartLoc > -1 Then
                                supplyZoneGiven = True

                                If DrawMod.TGame.Data.RegimeObj(data.Turn).AI And DrawMod.TGame.EventRelatedObj.Helper_NavyEnabled Then
                                    Try
                                        If ai.se1ai.iMap.Value(data.LocObj(StartLoc).X, data.LocObj(StartLoc).Y) <> ai.se1ai.iMap.Value(data.UnitObj(shqUnitNr).X, data.UnitObj(shqUnitNr).Y) Then
                                            supplyZoneGiven = False
                                        End If
                                    Catch
                                    End Try
                                End If


                                If data.LocObj(StartLoc).HQ = shqUnitNr And supplyZoneGiven Then
                                    'it is a supply zone for this SHQ, add supplies in the zone to the earlier generated needs
                                    Dim perArrayValue As Integer = CInt(Val(data.StringListObj(s).GetData(0, q, 2)))
                                    Dim perName As String = data.StringListObj(s).GetData(0, q, 3)
                                    Dim zoneArrayValue As Integer = CInt(Val(data.StringListObj(s).GetData(0, q, 4)))
                                    Dim zoneName As String = data.StringListObj(s).GetData(0, q, 5)
                                    Dim selectedPers As Integer = 0
                                    'Call Logic
                                    If perArrayValue = 3 Then
                                        If zoneName.Length > 0 Then
                                            ' ZONEID is written into the flag instructions before
                                            ' the logic string runs, so the string is evaluated
                                            ' against this zone.
                                            data.StringListObj(slotFlagInstructions).SetData(0, "ZONEID", 1, l, True)
                                            selectedPers = DrawMod.TGame.EventRelatedObj.CheckLogicStringStart(data.StringListObj(slotFlags).ID, data.StringListObj(slotFlagInstructions).ID, zoneName, 0, Nothing)
                                        End If
                                        If selectedPers > 0 Then
                                            StartLoc = CInt(Val(perName))

                                            ' This runs once per perk hex, not once per zone: two
                                            ' such hexes in one zone, each returning 4, add 8 to
                                            ' that item's production.
                                            itemProduction(StartLoc) += selectedPers
                                        End If

                                    End If

                                End If

                            End If
                        End If
                    End If
                End If
            Next

        Next

        'Zone Needs Counter
        Dim LatestAmount As Integer = 0
        Dim lPopHunger As Integer = 0
        Dim popCounter As Integer = 0
        Dim lZonePop As Integer
        Dim locZoneID As Integer
        ' The same zone-and-HQ test picks this SHQ's supply zones again, this time to count
        ' consumers for item 7.
        For lZonePop = 0 To data.StringListObj(slotZones).Length
            lZoneID = Val(data.StringListObj(slotZones).Data(lZonePop, 8))
            k = Val(data.StringListObj(slotZones).Data(lZonePop, 6))
            If lZoneID = RegimeId AndAlso k > 0 Then
                StartLoc = ai.game.HandyFunctionsObj.GetLocationByID(k)
                If StartLoc > -1 Then
                    supplyZoneGiven = True

                    If DrawMod.TGame.Data.RegimeObj(data.Turn).AI And DrawMod.TGame.EventRelatedObj.Helper_NavyEnabled Then
                        Try
                            If ai.se1ai.iMap.Value(data.LocObj(StartLoc).X, data.LocObj(StartLoc).Y) <> ai.se1ai.iMap.Value(data.UnitObj(shqUnitNr).X, data.UnitObj(shqUnitNr).Y) Then
                                supplyZoneGiven = False
                            End If
                        Catch
                        End Try
                    End If

                    If data.LocObj(StartLoc).HQ = shqUnitNr And supplyZoneGiven Then
                        'we have found a zone, and now to count the pop in that started to see how it's doing.
                        locZoneID = Val(data.StringListObj(slotZones).Data(lZonePop, 0))
                        If CInt(Val(data.StringListObj(slotZoneKeys).GetData2(0, locZoneID, 1, "popHunger", 2))) > 0 Then
                            ' Only zones flagged with popHunger add unfed population, pop minus
                            ' privateFood, floored at 0: pop 100 and privateFood 70 add 30.
                            ' Workers are added for every accepted zone, hungry or not.
                            lPopHunger = Math.Max(0, (CInt(Val(data.StringListObj(slotZoneKeys).GetData2(0, locZoneID, 1, "pop", 2))) - CInt(Val(data.StringListObj(slotZoneKeys).GetData2(0, locZoneID, 1, "privateFood", 2)))))
                            popCounter += lPopHunger
                        End If
                        popCounter += Math.Max(0, CInt(Val(data.StringListObj(slotZoneKeys).GetData2(0, locZoneID, 1, "worker", 2))))
                    End If

                End If
            End If

        Next

        ' Every unit of the turn regime with PreDef -1 that sits in this SHQ's HQ chain adds its
        ' subformation quantities. For historical type 8 units, the weights of items 9 and 12 are
        ' added too.
        For lZonePop = 0 To data.UnitCounter
            If data.UnitObj(lZonePop).Regime = data.Turn And data.UnitObj(lZonePop).PreDef = -1 Then
                If DrawMod.TGame.HandyFunctionsObj.IsUnitInHQChain(lZonePop, shqUnitNr) Then
                    LatestAmount = 0
                    'Check If HQ or not in sea
                    If data.UnitObj(lZonePop).IsHQ Or data.UnitObj(lZonePop).Historical < 0 OrElse data.HistoricalUnitObj(data.UnitObj(lZonePop).Historical).GiveHisVarValue(11) < 1 Or shqSea < 3 Then
                        For t = 0 To data.UnitObj(lZonePop).SFCount
                            LatestAmount += data.SFObj(data.UnitObj(lZonePop).SFList(t)).Qty
                        Next
                    End If
                    If data.UnitObj(lZonePop).Historical > -1 AndAlso data.HistoricalUnitObj(data.UnitObj(lZonePop).Historical).Type = 8 Then
                        LatestAmount += data.UnitObj(lZonePop).items.list.FindWeight(9, -1, -1, -1, -1, -1)
                        LatestAmount += data.UnitObj(lZonePop).items.list.FindWeight(12, -1, -1, -1, -1, -1)
                    End If
                    popCounter += LatestAmount
                End If

            End If

        Next
        'Get Self Hunger Need
        itemNeed(7) += popCounter

        newItems = New SimpleList
        decreasedItems = New SimpleList
        ' Each item's change is current weight minus the weight stored in slotOldShqItems for this
        ' SHQ, plus LogData3 of each log entry of type 301 for that item. For example, 50 now, 40
        ' stored and one 301 entry of 5 gives 15 in newItems; 30 now and 40 stored give 10 in
        ' decreasedItems.
        For t = 1 To itemcounter
            LatestAmount = data.UnitObj(shqUnitNr).items.list.FindWeight(t, -1, -1, -1, -1, -1)
            l = Val(data.StringListObj(slotOldShqItems).GetData2(0, shqHisId, 2, t, 3))
            k = LatestAmount - l
            'Look at the current Log, add logtype 301 items during activity
            For q = 0 To data.UnitObj(shqUnitNr).LogCounter
                If data.UnitObj(shqUnitNr).LogType(q) = 301 And data.UnitObj(shqUnitNr).LogData1(q) = t Then
                    k += data.UnitObj(shqUnitNr).LogData3(q)
                End If
            Next
            ' An item whose change is exactly 0 goes to neither list.
            If k > 0 Then
                'always add the actuallist, easier
                newItems.AddWeight(t, k, 0, 0, 0, 0, 0, True, False, False)
                ai.AddLog("New + " & itemName(t) & " : " & k.ToString)
            ElseIf k < 0 Then
                k = Math.Abs(k)
                'add the item to the decreasedItems list
                decreasedItems.AddWeight(t, k, 0, 0, 0, 0, 0, True, False, False)
                ai.AddLog("Decreased Stocks with -" & itemName(t) & " : " & k.ToString)
            End If

            ai.AddLog("Current " & itemName(t) & ": " & itemQty(t).ToString)

        Next

        ' This matrix will make an image of the zone where an SHQ is in control
        ownerMatrix = New AIMatrix(ai.game.DC2AIObj)
        ' ownerMatrix marks each hex 1 if the turn regime owns it, 0 if unowned (-1), and 2 for
        ' any other regime. This is the mask used by the supply, frontline and border matrices
        ' below.
        For mapX = 0 To data.MapObj(0).MapWidth
            For mapY = 0 To data.MapObj(0).MapHeight
                If data.MapObj(0).HexObj(mapX, mapY).Regime = data.Turn Then
                    ownerMatrix.Value(mapX, mapY) = 1
                ElseIf data.MapObj(0).HexObj(mapX, mapY).Regime = -1 Then
                    ownerMatrix.Value(mapX, mapY) = 0
                Else
                    ownerMatrix.Value(mapX, mapY) = 2
                End If
            Next
        Next

        ' supplyMatrix will be made and used for other configuration later.
        supplyMatrix = New AIMatrix(ai.game.DC2AIObj)
        supplyCameFromMatrix = New AICoordinateMatrix(ai.game.DC2AIObj)

        ' Every hex starts at 9999 and the SHQ hex at 0, so the expansion measures outward from
        ' the SHQ. Hexes it never reaches keep 9999, and supplyCameFromMatrix receives the
        ' matching origins.
        supplyMatrix.SetAllValuesTo(9999)
        mapX = data.UnitObj(shqUnitNr).X
        mapY = data.UnitObj(shqUnitNr).Y
        supplyMatrix.Value(mapX, mapY) = 0
        supplyMatrix.ExpandAsSimplifiedSupplyMatrix(ai.VAR_SUPPLY_ENEMY_MOVETYPE, ownerMatrix, 2, supplyCameFromMatrix, -1, -1, -1, -1)


        Dim tempMatrix As AIMatrix
        ' Make the frontline infantry screen
        tempMatrix = ai.SetMatrixEnemyUnitsAndRoadHexes()
        tempMatrix.ExpandValueForSameRegime(9999, -1)
        frontlinesMatrix = tempMatrix.DetectAndMakeEdgeMatrix(False)
        frontlinesMatrix.RemoveValuesByMask(ownerMatrix, 0, -1)
        frontlinesMatrix.RemoveValuesByMask(ownerMatrix, 3, -1)
        frontlinesMatrix.RemoveValuesByLandscapeAIBlock(0)
        frontlinesMatrix.ExpandSpecificValueForAnyRegime(1, 1, False)

        ' Make the border to be used to establish the raw resources production
        borderMatrix = New AIMatrix(ai.game.DC2AIObj)

        ' borderMatrix is seeded with 1 on hexes where ownerMatrix is 1, reduced to its edge,
        ' cleared on AI-blocked landscape and widened by one step.
        borderMatrix.SetAllValuesToWithMask(1, ownerMatrix, 1)
        borderMatrix = borderMatrix.DetectAndMakeEdgeMatrix(False)
        borderMatrix.RemoveValuesByLandscapeAIBlock(0)
        'I need to see ahead, so I can plan proper logistic rear areas.
        borderMatrix.ExpandSpecificValueForAnyRegime(1, 1, False)

        ' End of configuring the matrix

        ' Getting all economy zones in the pocket, so the planning comes properly in their areas.
        zoneList = New SimpleList
        Dim shqConstructionCounter As Integer = 0
        For t = 0 To data.StringListObj(slotZones).Length
            zoneID = Val(data.StringListObj(slotZones).Data(t, 0))
            k = Val(data.StringListObj(slotZones).Data(t, 6))
            yPos = Val(data.StringListObj(slotZones).Data(t, 8))
            'Eerst alle zones vullen
            If yPos = RegimeId And k > 0 Then
                ' This call runs for every zone of the regime, before the HQ check, so
                ' itemRegimeKeyProdList receives a bp entry from each of them and not only from
                ' this SHQ's zones.
                ai.game.EventRelatedObj.ExecMakeAssetPresentation("SE_Data", 0, -1, zoneID, "", False, False, False, False, False, False, False, Nothing, Nothing, False, False, False)

                p = Val(data.StringListObj(slotResult).GetData(1, "bp", 4))
                itemRegimeKeyProdList.AddWeight("bp", p, 0, 0, 0, 0, 0, True, False)


                StartLoc = ai.game.HandyFunctionsObj.GetLocationByID(k)
                If StartLoc > -1 Then
                    If data.LocObj(StartLoc).HQ = shqUnitNr Then
                        ' The zone's location coordinates are kept for the island test and stored
                        ' in zoneList.
                        lZSP_XPos = data.LocObj(StartLoc).X
                        lZSP_YPos = data.LocObj(StartLoc).Y

                        ai.game.EventRelatedObj.ExecMakeAssetPresentation("SE_Data", 0, -1, zoneID, "", False, False, False, False, False, False, False, Nothing, Nothing, False, False, False)

                        p = 0
                        k = 0
                        ' If no presentation row carries workerPoints or popPoints, p or k stays
                        ' 0; if several do, the last one wins.
                        For q = 0 To data.StringListObj(slotAssetPresentation).Length
                            If data.StringListObj(slotAssetPresentation).Data(q, 1) = "workerPoints" Then
                                p = Val(data.StringListObj(slotAssetPresentation).Data(q, 3))
                            End If
                            If data.StringListObj(slotAssetPresentation).Data(q, 1) = "popPoints" Then
                                k = Val(data.StringListObj(slotAssetPresentation).Data(q, 3))
                            End If
                        Next
                        l = CInt(Val(data.StringListObj(slotZoneKeys).GetData2(0, zoneID, 1, "worker", 2)))
                        r = CInt(Val(data.StringListObj(slotZoneKeys).GetData2(0, zoneID, 1, "pop", 2)))
                        ' s is reused here, since the stringlist index it held is not needed after
                        ' the perk loop. The zone weight n is four times the worker gap plus the
                        ' pop gap: workerPoints 10, worker 6, popPoints 20 and pop 25 give 16 - 5
                        ' = 11.
                        s = (p - l) * 4
                        m = k - r
                        n = s + m
                        v = Val(data.StringListObj(slotAssets).GetData2(0, zoneID, 8, 1, 1))
                        ' Any listed zone with a positive value in this slotAssets lookup sets the
                        ' construction block. Nothing in this method sets it back to False.
                        If v > 0 Then
                            shqConstructionCounter = 1
                        End If

                        'Island that have no level zones should not be added to the list to gather data
                        If navyEnabled AndAlso Not IsNothing(ai.se1ai) AndAlso ai.se1ai.iMap.Value(lZSP_XPos, lZSP_YPos) > 0 AndAlso ai.se1ai.islandEconomicLevel(ai.se1ai.iMap.Value(lZSP_XPos, lZSP_YPos)) <= 1 Then
                            zoneID = -1
                        End If

                        If zoneID > 0 Then
                            ' zoneList stores the zone ID with weight n, the location X and Y, and
                            ' the zone's row index t.
                            zoneList.Add(zoneID, n, lZSP_XPos, lZSP_YPos, t, 0, 0, True, False)
                        End If
                    End If
                End If

            End If

        Next
        If shqConstructionCounter = 1 Then
            shqConstructionBlock = True
        End If
        ' Free some stuff we do not need
        For k = 0 To data.MapObj(0).MapWidth
            For yPos = 0 To data.MapObj(0).MapHeight
                l = zones.Value(k, yPos)
                If Not (zoneList.FindNr(l, -1, -1, -1, -1, -1) > -1) Then
                    frontlinesMatrix.Value(k, yPos) = 0
                    borderMatrix.Value(k, yPos) = 0
                End If
            Next
        Next


        ' getting the county area resources to feed the pocket.
        Dim lLandscapeStringList As Integer
        lLandscapeStringList = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 362, 0, 0))
        Dim lWidth As Integer
        Dim lHeight As Integer
        Dim xZone As Integer
        Dim yZone As Integer
        Dim zHex As Integer
        Dim Scavenge As Integer
        Dim locMiningType As Integer
        Dim locMiningEase As Integer
        Dim locMiningReserve As Integer
        Dim locScavenge As Integer
        Dim miningType As Integer
        Dim miningEase As Integer
        Dim miningReserve As Integer
        Dim locMiningReserveReductionOnHQ As Integer
        lWidth = data.MapObj(0).MapWidth
        lHeight = data.MapObj(0).MapHeight
        zHex = data.FindLibVar("Zones", "SE_Data")
        locMiningType = data.FindLibVar("MiningType", "SE_Data")
        locMiningEase = data.FindLibVar("MiningEase", "SE_Data")
        locMiningReserve = data.FindLibVar("MiningReserve", "SE_Data")
        locScavenge = data.FindLibVar("Scavenge", "SE_Data")

        For xZone = 0 To lWidth
            For yZone = 0 To lHeight
                ' Resource reserves are summed only over hexes owned by the turn regime whose zone
                ' is in zoneList.
                If data.MapObj(0).HexObj(xZone, yZone).Regime = data.Turn Then
                    zoneID = data.MapObj(0).HexObj(xZone, yZone).GetHexLibVarValue(zHex)

                    If zoneList.FindNr(zoneID, -1, -1, -1, -1, -1) > -1 Then
                        'Check Mining value
                        miningType = data.MapObj(0).HexObj(xZone, yZone).GetHexLibVarValue(locMiningType)
                        miningEase = data.MapObj(0).HexObj(xZone, yZone).GetHexLibVarValue(locMiningEase)
                        miningReserve = data.MapObj(0).HexObj(xZone, yZone).GetHexLibVarValue(locMiningReserve)
                        Scavenge = data.MapObj(0).HexObj(xZone, yZone).GetHexLibVarValue(locScavenge)
                        ' Mining types 1 to 5 add the hex reserve to the item with that same
                        ' number; any other type adds nothing. Type 3 with reserve 500 adds 500 to
                        ' item 3.
                        If miningType > 0 And miningReserve > 0 Then
                            q = 0
                            If miningType = 1 Then
                                q = 1
                            End If
                            If miningType = 2 Then
                                q = 2
                            End If
                            If miningType = 3 Then
                                q = 3
                            End If
                            If miningType = 4 Then
                                q = 4
                            End If
                            If miningType = 5 Then
                                q = 5
                            End If
                            If q > 0 Then
                                itemMiningReserve(q) += miningReserve
                            End If
                        End If
                        If Scavenge > 0 Then
                            ' Scavenge adds one twentieth to item 2, with CInt rounding to even:
                            ' 30 gives 1.5 and becomes 2, 10 gives 0.5 and becomes 0.
                            itemMiningReserve(2) += CInt(Scavenge / 20)
                        End If
                        'Groundwater
                        locMiningReserveReductionOnHQ = Val(data.StringListObj(lLandscapeStringList).GetData2(0, data.MapObj(0).HexObj(xZone, yZone).LandscapeType, 1, 5, 2))
                        If locMiningReserveReductionOnHQ > 0 Then
                            itemMiningReserve(5) += CInt(30000 * locMiningReserveReductionOnHQ / 10)
                        End If
                    End If
                End If
            Next
        Next

        'Added Free Water Production to the ItemMiningReserve
        Dim FreeWaterProd As Integer
        Dim ZoneCounter As Integer
        For ZoneCounter = 0 To zoneList.Counter
            ' A new HelperEconomyData is built and read for each listed zone. Its free water
            ' production adds thirty times the amount to item 5's reserve and the plain amount to
            ' item 5's production: 10 gives 300 and 10.
            Dim TZone As New HelperEconomyData(DrawMod.TGame, "SE_Data")
            TZone.zoneId = zoneList.Id(ZoneCounter)
            TZone.Input(-1)
            FreeWaterProd = DrawMod.TGame.EventRelatedObj.Helper_GetZoneFreeWaterProduction(TZone, "SE_Data", TZone.zoneId)
            itemMiningReserve(5) += FreeWaterProd * 30
            itemProduction(5) += FreeWaterProd
            TZone = Nothing
        Next

        DrawMod.TGame.EventRelatedObj.cacheAssetPresUsage = False
        DrawMod.TGame.EventRelatedObj.cacheAssetPresList = New SimpleStringList
        'For Logging Matrixes and Matrixcalues.
        ai.WriteLog(RootLogDenominator)
        ai.ClearLog()
        RootLogDenominator = "9002_" & shqName & "_ItemNeed_ItemProd_MiningRes"

        ai.AddLog("")
        ai.AddLog("SHQ: " & shqName)
        ai.AddLog("")
        ai.AddLog("NEED:")
        ' These summary loops start at index 0 and print only items with positive values.
        For t = 0 To itemcounter
            If itemNeed(t) > 0 Then
                ai.AddLog(itemName(t) & " Need: " & itemNeed(t).ToString)
            End If

        Next
        ai.AddLog("")
        ai.AddLog("PROD:")
        For t = 0 To itemcounter
            If itemProduction(t) > 0 Then
                ai.AddLog(itemName(t) & " Prod: " & itemProduction(t).ToString)
            End If
        Next
        ai.AddLog("")
        ai.AddLog("RESV:")
        For t = 0 To itemcounter
            If itemMiningReserve(t) > 0 Then
                ai.AddLog(itemName(t) & " MiningReserve: " & itemMiningReserve(t).ToString)
            End If
        Next
        ai.WriteLog(RootLogDenominator)

    End Sub

End Class
