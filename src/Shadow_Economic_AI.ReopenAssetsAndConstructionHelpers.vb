' Economic AI helpers for one regime. They pick an idle asset to bring back into production, total
' the worker points and items an asset type needs to build or run, estimate how many rounds its
' construction items take to gather, and list subformation types worth upgrading or replacing with
' other models. All of them read the game's string-list tables through slot indices held elsewhere
' in the class and compare columns parsed with Val. ReOpenMotballOrCloseAssets is the only one
' that writes, setting an asset's status column to 0 when asked; the others return counts or
' SimpleLists built fresh on each call. They also rely on state kept in the class: the regime id,
' the SHQ's unit number and historical id, zoneList, newItems and the item need and production
' arrays.
Imports Newtonsoft.Json
Partial Public Class Shadow_Economic_AI


    ''' <summary>
    ''' Scores each asset in the regime's zones that has a negative status and a flag column of 0,
    ''' and that matches either the item family or the requested transport pool. It then takes the
    ''' entry that ReverseSort leaves first. Returns True when any candidate exists. Only with
    ''' resetProd does it also write status 0 into that asset row; otherwise no table is changed.
    ''' </summary>
    Public Function ReOpenMotballOrCloseAssets(assetTypeFamilyId As Integer, resetProd As Boolean, tpoolNr As Integer) As Boolean
        Dim zoneid As Integer
        Dim hisZoneId As Integer
        Dim assetTypeId As Integer
        Dim prodId As Integer
        Dim i As Integer
        Dim a As Integer
        Dim tmpZonesA As SimpleList() = New SimpleList(99) {}

        Dim emptyAssetIdA As Integer
        Dim assetStatus As Integer
        Dim assetFlag As Integer
        Dim lowerProdA As Boolean() = New Boolean(99) {}
        Dim lowerProd As Boolean = False
        Dim pointsNeededA As Integer() = New Integer(99) {}
        Dim zoneCount As Integer
        Dim newTempZoneCount As Integer


        Dim stopFor As Boolean
        Dim setAsset As Boolean

        Dim productionT As String
        Dim itemId As Integer
        Dim airBaseX As Integer
        Dim airBaseY As Integer
        Dim j As Integer

        Dim sfCount As Integer = 0
        Dim unitstackId As Integer

        Dim hasSFTypeArr As Boolean
        Dim assetAirBaseAdd As Boolean
        Dim airBaseUnitCount As Integer
        Dim airBaseUnitNr As Integer
        ' Item ids run from 0 through itemcounter inclusive, so itemNeed and itemProduction must
        ' have at least itemcounter+1 entries.
        Dim length As Integer = itemcounter
        Dim k As Integer = 0

        While (k <= length)
            ' For item 7 only: when the SHQ stock is below need and CInt of one and a half times
            ' the need exceeds production, the shortfall is recorded as need minus production. For
            ' example, need 10 and production 4 gives 15 > 4, so 6 points are recorded.
            If data.UnitObj(shqUnitNr).items.list.FindWeight(k, -1, -1, -1, -1, -1) < itemNeed(k) Then
                If CInt((itemNeed(k) * 1.5)) > itemProduction(k) Then
                    If k = 7 Then
                        lowerProd = True
                        lowerProdA(k) = True
                        pointsNeededA(k) = itemNeed(k) - itemProduction(k)
                    End If
                End If
            End If
            k += 1
        End While

        Dim assetFound As Boolean
        ' Candidates are collected here with the asset row index as id and the score as the second
        ' value.
        Dim tmpTransportZones As SimpleList
        assetFound = False
        tmpTransportZones = New SimpleList()
        Dim n As Integer = 0
        ' zoneList gives the zone id in Id and the zones-table row in Data3; only zones whose
        ' column 8 equals RegimeId are searched.
        Dim o As Integer = zoneList.Counter
        While (n <= o)
            zoneid = zoneList.Id(n)
            hisZoneId = zoneList.Data3(n)
            zoneCount = CInt(Val(data.StringListObj(slotZones).Data(hisZoneId, 8)))
            If (zoneCount = RegimeId) Then
                Dim lastAssetRow As Integer = data.StringListObj(slotAssets).Length
                a = lastAssetRow
                ' Asset rows are scanned from last to first. Column 0 holds the zone id, 5 the
                ' status and 8 a flag, and only rows with a negative status, flag 0 and this zone
                ' are candidates.
                While (a >= 0)
                    emptyAssetIdA = CInt(Val(data.StringListObj(slotAssets).Data(a, 0)))
                    assetStatus = CInt(Val(data.StringListObj(slotAssets).Data(a, 5)))
                    assetFlag = CInt(Val(data.StringListObj(slotAssets).Data(a, 8)))
                    If (assetStatus < 0 And emptyAssetIdA = zoneid And assetFlag = 0) Then
                        assetTypeId = CInt(Val(data.StringListObj(slotAssets).Data(a, 1)))
                        prodId = CInt(Val(data.StringListObj(slotAssetTypes).GetData(0, assetTypeId, 11)))
                        ' Column 14 of the asset type gives the item whose production-type rows
                        ' decide pool membership below.
                        itemId = CInt(Val(data.StringListObj(slotAssetTypes).GetData(0, assetTypeId, 14)))
                        stopFor = False
                        assetAirBaseAdd = False
                        setAsset = False
                        i = 0
                        ' Every production-type row for this item is checked. Column 2 selects how
                        ' column 3 is read: 1 compares it with the text bp, 2 parses it as a pool
                        ' code, and 5 compares it with airbasepoints. Any match sets setAsset, and
                        ' a later row cannot clear it.
                        While (i <= data.StringListObj(slotProdType).Length)
                            If (CInt(Val(data.StringListObj(slotProdType).Data(i, 0))) = itemId) Then
                                ' Kind 1 with the text bp counts only when the requested pool is
                                ' 5.
                                If tpoolNr = 5 AndAlso CInt(Val(data.StringListObj(slotProdType).Data(i, 2))) = 1 Then
                                    productionT = data.StringListObj(slotProdType).Data(i, 3).ToLower()
                                    If (productionT = "bp") Then
                                        setAsset = True
                                    End If
                                End If
                                If (CInt(Val(data.StringListObj(slotProdType).Data(i, 2))) = 2) Then
                                    ' Kind 2 matches only the listed code/pool pairs, e.g. code 5
                                    ' with pool 6 or code 7 with pool 1; any other pairing leaves
                                    ' setAsset unchanged.
                                    j = CInt(Val(data.StringListObj(slotProdType).Data(i, 3).ToLower()))
                                    If tpoolNr = 6 And j = 5 Then
                                        setAsset = True
                                    End If
                                    If tpoolNr = 11 And j = 3 Then
                                        setAsset = True
                                    End If
                                    If tpoolNr = 4 And j = 1 Then
                                        setAsset = True
                                    End If
                                    If tpoolNr = 2 And j = 2 Then
                                        setAsset = True
                                    End If

                                    If tpoolNr = 12 And j = 13 Then
                                        setAsset = True
                                    End If
                                    If tpoolNr = 3 And j = 8 Then
                                        setAsset = True
                                    End If
                                    If tpoolNr = 13 And j = 14 Then
                                        setAsset = True
                                    End If
                                    If tpoolNr = 1 And j = 7 Then
                                        setAsset = True
                                    End If
                                    If tpoolNr = 10 And j = 15 Then
                                        setAsset = True
                                    End If
                                    If tpoolNr = 14 And j = 4 Then
                                        setAsset = True
                                    End If
                                End If


                                ' Kind 5 airbasepoints matches whatever tpoolNr is, and it also
                                ' inspects the map hex at the asset's columns 3 and 4.
                                If (CInt(Val(data.StringListObj(slotProdType).Data(i, 2))) = 5) Then
                                    productionT = data.StringListObj(slotProdType).Data(i, 3).ToLower()
                                    If (productionT.ToLower() = "airbasepoints") Then
                                        airBaseX = CInt(Val(data.StringListObj(slotAssets).Data(a, 3)))
                                        airBaseY = CInt(Val(data.StringListObj(slotAssets).Data(a, 4)))

                                        airBaseUnitCount = 0
                                        unitstackId = 0
                                        ' UnitCounter is used as the last index, so indices 0
                                        ' through UnitCounter are visited. Any unit there that
                                        ' HasUnitAirSF reports as having air subformations earns
                                        ' the air-base bonus.
                                        sfCount = DrawMod.TGame.Data.MapObj(0).HexObj(airBaseX, airBaseY).UnitCounter
                                        While (unitstackId <= sfCount)
                                            airBaseUnitNr = DrawMod.TGame.Data.MapObj(0).HexObj(airBaseX, airBaseY).UnitList(unitstackId)
                                            hasSFTypeArr = DrawMod.TGame.HandyFunctionsObj.HasUnitAirSF(airBaseUnitNr, False, False, False)
                                            If hasSFTypeArr = True Then
                                                assetAirBaseAdd = True
                                            End If
                                            unitstackId += 1
                                        End While

                                        setAsset = True
                                    End If
                                End If
                            End If
                            i += 1
                        End While
                        ' A candidate qualifies by matching the item family directly or through
                        ' the pool checks above. Its score is asset-type column 2, plus 100 when
                        ' the status is exactly -1, plus 200 when air units stand on its hex. For
                        ' example, base 30 with status -1 and air units gives 330, while status -2
                        ' without air units stays at 30.
                        If (assetTypeFamilyId = itemId Or setAsset = True) Then
                            newTempZoneCount = CInt(Val(data.StringListObj(slotAssetTypes).GetData(0, assetTypeId, 2)))
                            If assetStatus = -1 Then
                                newTempZoneCount += 100
                            End If
                            If assetAirBaseAdd = True Then
                                newTempZoneCount += 200
                            End If
                            tmpTransportZones.Add(a, newTempZoneCount, 0, 0, 0, 0, 0, True, False)
                        End If
                    End If
                    a -= 1
                End While
            End If
            n += 1
        End While
        ' Only the first entry after ReverseSort is used. A Counter of -1 means no candidate, so
        ' False is returned and nothing is written.
        tmpTransportZones.ReverseSort()
        If (tmpTransportZones.Counter > -1) Then
            ' Id(0) is the asset row index stored when the candidate was added.
            a = tmpTransportZones.Id(0)

            assetTypeId = CInt(Val(data.StringListObj(slotAssets).Data(a, 1)))
            If resetProd = True Then
                ' Status 0 takes the row out of the negative-status set that the scan above
                ' requires, so later calls will not pick it again.
                data.StringListObj(slotAssets).Data(a, 5) = 0.ToString()
            End If
            assetFound = True
        End If
        Return assetFound
    End Function


    ''' <summary>
    ''' Sums the worker points needed to build the asset type from construction-cost rows for this
    ''' type with column 1 equal to 3, column 2 equal to workerPoints and a positive column 3. For
    ''' example, rows of 5 and 3 give 8; no matching row gives 0.
    ''' </summary>
    Public Function GetWorkerForAssetConstruction(assetTypeId As Integer) As Integer
        Dim i As Integer
        Dim hisAssetTypeId As Integer
        Dim itemId As Integer
        Dim workNeed As Integer
        Dim itemName As String

        Dim tmpBuildNeeds As SimpleList = New SimpleList()

        Dim workerFamilyId As Integer
        Dim workerFamilyLevel As Integer
        workerFamilyId = Val(data.StringListObj(slotAssetTypes).GetData(0, assetTypeId, 13))
        workerFamilyLevel = Val(data.StringListObj(slotAssetTypes).GetData(0, assetTypeId, 14))
        Dim j As Integer = 0
        ' Length is treated as the last row index, so the loop runs inclusive of it; the same
        ' holds for the other table scans in this file.
        Dim lastCostRow As Integer = data.StringListObj(slotConstructionCost).Length
        For def As Integer = 0 To lastCostRow
            hisAssetTypeId = CInt((Val(data.StringListObj(slotConstructionCost).Data(def, 0))))
            If hisAssetTypeId = assetTypeId Then
                i = CInt(Val(data.StringListObj(slotConstructionCost).Data(def, 1)))
                itemName = data.StringListObj(slotConstructionCost).Data(def, 2)
                workNeed = CInt(Val(data.StringListObj(slotConstructionCost).Data(def, 3)))

                If i = 3 And itemName = "workerPoints" And workNeed > 0 Then
                    j = j + workNeed
                End If

            Else
            End If
        Next
        Return j
    End Function


    ''' <summary>
    ''' Same sum over the production-cost table, whose layout has one more column: column 2 must be
    ''' 3, column 3 must be the name workerPoints, and column 4 holds the amount. Rows with a zero
    ''' or negative amount add nothing.
    ''' </summary>
    Public Function GetWorkerForAssetProduction(assetTypeId As Integer) As Integer
        Dim i As Integer
        Dim hisAssetTypeId As Integer
        Dim itemId As Integer
        Dim workNeed As Integer
        Dim slotIttmName As String

        Dim tmpBuildNeeds As SimpleList = New SimpleList()

        Dim workerFamilyId As Integer
        Dim workerFamilyLevel As Integer
        workerFamilyId = Val(data.StringListObj(slotAssetTypes).GetData(0, assetTypeId, 13))
        workerFamilyLevel = Val(data.StringListObj(slotAssetTypes).GetData(0, assetTypeId, 14))
        Dim j As Integer = 0
        Dim lastCostRow As Integer = data.StringListObj(slotProdCost).Length
        For def As Integer = 0 To lastCostRow
            hisAssetTypeId = CInt((Val(data.StringListObj(slotProdCost).Data(def, 0))))
            If hisAssetTypeId = assetTypeId Then
                i = CInt(Val(data.StringListObj(slotProdCost).Data(def, 1)))
                itemId = CInt(Val(data.StringListObj(slotProdCost).Data(def, 2)))
                slotIttmName = data.StringListObj(slotProdCost).Data(def, 3)
                workNeed = CInt(Val(data.StringListObj(slotProdCost).Data(def, 4)))

                If itemId = 3 And slotIttmName = "workerPoints" And workNeed > 0 Then
                    j = j + workNeed
                End If

            Else

            End If
        Next

        Return j
    End Function


    ''' <summary>
    ''' Collects the items needed to build the asset type. Each construction-cost row of kind 2
    ''' (column 1) with a positive item id and quantity is passed to AddWeight as id and weight. An
    ''' asset type with no such rows yields an empty list with Counter -1.
    ''' </summary>
    Public Function GetItemsForAssetConstruction(assetTypeId As Integer) As SimpleList
        Dim hisAssetTypeId As Integer
        Dim i As Integer
        Dim itemId As Integer
        Dim itemQty As Integer

        Dim tmpBuildNeeds As SimpleList = New SimpleList()

        Dim workerFamilyId As Integer
        Dim workerFamilyLevel As Integer
        workerFamilyId = Val(data.StringListObj(slotAssetTypes).GetData(0, assetTypeId, 13))
        workerFamilyLevel = Val(data.StringListObj(slotAssetTypes).GetData(0, assetTypeId, 14))
        Dim num3 As Integer = 0
        Dim lastCostRow As Integer = data.StringListObj(slotConstructionCost).Length
        For def As Integer = 0 To lastCostRow
            hisAssetTypeId = CInt((Val(data.StringListObj(slotConstructionCost).Data(def, 0))))
            If hisAssetTypeId = assetTypeId Then
                i = CInt(Val(data.StringListObj(slotConstructionCost).Data(def, 1)))
                itemId = CInt(Val(data.StringListObj(slotConstructionCost).Data(def, 2)))
                itemQty = CInt(Val(data.StringListObj(slotConstructionCost).Data(def, 3)))

                itemQty = CInt(Val(data.StringListObj(slotConstructionCost).Data(def, 3)))

                If i = 2 And itemId > 0 And itemQty > 0 Then
                    tmpBuildNeeds.AddWeight(itemId, itemQty, 0, 0, 0, 0, 0, True, False, False)
                End If
            End If
        Next
        Return tmpBuildNeeds
    End Function


    ''' <summary>
    ''' Estimates construction time as the number of rounds needed to cover the item needs from pool
    ''' stock plus expected supply. Needs come from the same kind-2 construction rows as
    ''' GetItemsForAssetConstruction, but scaled. Returns 0 when the pool already covers everything,
    ''' and at most 21, because the loop stops once missingItems exceeds 20.
    ''' </summary>
    Public Function GetEstimatedTurnsForAssetConstruction(assetTypeId As Integer, usePoolNr As Pool) As Integer
        Dim hisAssetTypeId As Integer
        Dim i As Integer

        Dim itemId As Integer
        Dim itemQty As Integer
        Dim hisPoolNr As Integer
        Dim hisPoolId As Integer
        Dim hisItemId As Integer
        Dim hisItemQty As Integer
        Dim missingItems As Integer

        Dim allItemsFound As Boolean

        Dim tmpAddToNewItems As Integer
        Dim tmpBuildNeeds As SimpleList = New SimpleList()

        Dim hAssetTypeId As Integer
        Dim hAssetLevel As Integer
        ' Column 13 of the asset type multiplies every item quantity; if it is 0, every need is
        ' zero and the result is 0.
        hAssetTypeId = CInt((Val(data.StringListObj(slotAssetTypes).GetData(0, assetTypeId, 13))))
        hAssetLevel = CInt((Val(data.StringListObj(slotAssetTypes).GetData(0, assetTypeId, 14))))
        Dim buildpoints As Integer = 0
        Dim lastCostRow As Integer = data.StringListObj(slotConstructionCost).Length
        For def As Integer = 0 To lastCostRow
            hisAssetTypeId = CInt((Val(data.StringListObj(slotConstructionCost).Data(def, 0))))
            If hisAssetTypeId = assetTypeId Then
                i = CInt(Val(data.StringListObj(slotConstructionCost).Data(def, 1)))
                itemId = CInt(Val(data.StringListObj(slotConstructionCost).Data(def, 2)))
                itemQty = CInt(Val(data.StringListObj(slotConstructionCost).Data(def, 3)))

                If i = 2 And itemId > 0 And itemQty > 0 Then
                    tmpBuildNeeds.AddWeight(itemId, (itemQty * hAssetTypeId), 0, 0, 0, 0, 0, True, False, False)
                End If
            End If
        Next
        missingItems = 0
        allItemsFound = True
        Dim num10 As Integer = 0
        Dim lastPoolItemRow As Integer = data.StringListObj(slotPoolItems).Length
        ' Pool stock is subtracted: pool-item rows for shqHisId (column 0) and the requested pool
        ' (column 1), with column 2 equal to 1, reduce the matching need by column 4.
        For def As Integer = 0 To lastPoolItemRow
            hisAssetTypeId = CInt((Val(data.StringListObj(slotPoolItems).Data(def, 0))))
            If hisAssetTypeId = shqHisId Then
                hisPoolNr = CInt((Val(data.StringListObj(slotPoolItems).Data(def, 1))))
                If hisPoolNr = usePoolNr Then
                    hisPoolId = CInt((Val(data.StringListObj(slotPoolItems).Data(def, 2))))
                    hisItemId = CInt((Val(data.StringListObj(slotPoolItems).Data(def, 3))))
                    hisItemQty = CInt((Val(data.StringListObj(slotPoolItems).Data(def, 4))))
                    If hisPoolId = 1 Then
                        tmpBuildNeeds.RemoveWeight(hisItemId, hisItemQty, 0, 0, 0, 0, 0, True, False, True)
                    End If
                End If
            End If
        Next
        ' Each round first drops needs at zero or below, and an empty list ends the loop.
        ' Otherwise one more round is counted and each remaining need shrinks by half its item's
        ' newItems weight plus 1. CInt rounds halves to even, and the +1 guarantees progress when
        ' nothing is produced.
        While allItemsFound = True
            tmpBuildNeeds.removeWeight0orLower()
            If tmpBuildNeeds.Counter = -1 Then
                allItemsFound = False
                Exit While
            End If
            allItemsFound = True
            missingItems = missingItems + 1
            Dim num12 As Integer = 0
            Dim lastNeedIndex As Integer = tmpBuildNeeds.Counter
            For def As Integer = 0 To lastNeedIndex
                ' For example, need 10 with pool 4 leaves 6. With newItems 6, each round removes
                ' 3+1=4: round 1 leaves 2, round 2 leaves -2, and round 3 finds the list empty, so
                ' 2 is returned. With newItems 0, a need of 30 hits the cap and returns 21.
                tmpAddToNewItems = newItems.FindWeight(tmpBuildNeeds.Id(def), -1, -1, -1, -1, -1)
                tmpAddToNewItems = CInt((tmpAddToNewItems / 2))
                tmpAddToNewItems = tmpAddToNewItems + 1
                tmpBuildNeeds.RemoveWeight(tmpBuildNeeds.Id(def), tmpAddToNewItems, 0, 0, 0, 0, 0, True, False, True)
            Next
            If missingItems > 20 Then
                Exit While
            End If
        End While
        Return missingItems
    End Function


    ''' <summary>
    ''' Lists subformations of eligible units whose model has a better model of the same model type
    ''' available to this regime. Each hit is added with the current SF type index as id, the
    ''' subformation quantity as weight and the chosen SF type index, from GetSFTypeByID, as the
    ''' next value.
    ''' </summary>
    Public Function GetUpgradeableSFTypes() As SimpleList
        Dim unitIndex As Integer
        Dim i As Integer
        Dim j As Integer
        Dim sfCount As Integer
        Dim hisUnitNr As Integer
        Dim unitOnRegimeId As Integer
        Dim unitOnSFTypeId As Integer
        Dim hisSFNr As Integer
        Dim useModelId As Integer
        Dim hisUseAllowed As Boolean
        Dim hisSFTypeId As Integer
        Dim varValue As Integer
        Dim hasHQ As Boolean
        Dim useInf As Integer
        Dim flag As Boolean

        Dim returnList As SimpleList = New SimpleList()

        Dim upSFZone As Integer
        Dim upgradeChoosen As Integer
        Dim upCombatValueScore As Integer
        Dim upSFTypeId As Integer
        Dim newModelUpgCombValue As Integer

        Dim newModelCombatValue As Integer


        Dim unitCount As Integer = data.UnitCounter
        unitIndex = 0
        While (unitIndex <= unitCount)
            flag = True
            ' Only units of the regime whose turn it is and with PreDef -1 are checked.
            If data.UnitObj(unitIndex).Regime = data.Turn And data.UnitObj(unitIndex).PreDef = -1 Then

            Else
                flag = False
            End If
            If flag = True Then
                hisUnitNr = data.UnitObj(unitIndex).Historical
                ' Units are also skipped when Historical is -1 or when HasUnitHQSomewhereUp does
                ' not report shqUnitNr above them.
                hasHQ = DrawMod.TGame.HandyFunctionsObj.HasUnitHQSomewhereUp(unitIndex, shqUnitNr)
                If hisUnitNr > -1 Then

                    If hasHQ = True Then

                        ' Units with historical var 11 at 1 or more, and battlegroups, are
                        ' excluded.
                        If (data.HistoricalUnitObj(hisUnitNr).GiveHisVarValue(11) >= 1) Then
                            flag = False
                        End If

                        If DrawMod.TGame.HandyFunctionsObj.CheckIsBattlegroup(unitIndex) = True Then
                            flag = False
                        End If
                        If flag = True Then
                            Dim firstSFIndex As Integer = 0
                            Dim unitSFCount As Integer = data.UnitObj(unitIndex).SFCount

                            sfCount = unitSFCount
                            i = firstSFIndex
                            While (i <= sfCount)
                                hisSFNr = data.UnitObj(unitIndex).SFList(i)
                                hisSFTypeId = data.SFObj(hisSFNr).Type
                                ' SF type var 81 points to a regime-model row; a value of 0 or
                                ' less means there is no model, and the subformation is skipped.
                                useModelId = data.SFTypeObj(hisSFTypeId).SFTypeVar(81)
                                hisUseAllowed = False
                                If useModelId > 0 Then

                                    ' The model row must belong to this regime (column 2). Column
                                    ' 1 gives its model type, and column 4 gives the value a
                                    ' replacement must beat.
                                    unitOnRegimeId = Val(data.StringListObj(slotRegimeModels).GetData(0, useModelId, 2))
                                    If unitOnRegimeId = Me.RegimeId Then
                                        unitOnSFTypeId = Val(data.StringListObj(slotRegimeModels).GetData(0, useModelId, 1))
                                        varValue = Val(data.StringListObj(slotRegimeModels).GetData(0, useModelId, 4))


                                        upgradeChoosen = -1
                                        ' Only model types with a positive column 13 are searched
                                        ' for upgrades.
                                        If CInt(Val(data.StringListObj(slotModelTypes).GetData(0, unitOnSFTypeId, 13))) > 0 Then

                                            j = 0
                                            Dim length As Integer = data.StringListObj(slotRegimeModels).Length
                                            While (j <= length)
                                                ' A candidate is any regime-model row of this regime
                                                ' with the same model type and a positive SF type id
                                                ' in column 5 that differs from the current type's
                                                ' Id.
                                                If CInt(Val(data.StringListObj(slotRegimeModels).Data(j, 2))) = Me.RegimeId AndAlso CInt(Val(data.StringListObj(slotRegimeModels).Data(j, 1))) = unitOnSFTypeId And CInt(Val(data.StringListObj(slotRegimeModels).Data(j, 5))) > 0 And (Not CInt(Val(data.StringListObj(slotRegimeModels).Data(j, 5))) = data.SFTypeObj(hisSFTypeId).Id) Then
                                                    upSFTypeId = CInt(Val(data.StringListObj(slotRegimeModels).Data(j, 5)))
                                                    upSFZone = DrawMod.TGame.HandyFunctionsObj.GetSFTypeByID(upSFTypeId)
                                                    newModelUpgCombValue = CInt(Val(data.StringListObj(slotRegimeModels).Data(j, 4)))
                                                    ' Each accepted candidate raises varValue, so among
                                                    ' those passing the combat test the one kept has the
                                                    ' highest column 4, with ties going to the earlier
                                                    ' row.
                                                    If newModelUpgCombValue > varValue Then
                                                        upCombatValueScore = DrawMod.TGame.HandyFunctionsObj.GetSFTypeCombatValueScore(hisSFTypeId)
                                                        newModelCombatValue = DrawMod.TGame.HandyFunctionsObj.GetSFTypeCombatValueScore(upSFZone)
                                                        ' Experience sets the required gain in combat score.
                                                        ' Above 40, the new score times 0.8 must exceed the
                                                        ' current one (over 1.25 times); above 20, times 0.6
                                                        ' (about 1.67 times); at 20 or below, nothing is
                                                        ' chosen. For example, current 100 and new 130: 104
                                                        ' beats 100 but 78 does not, so only a subformation
                                                        ' above 40 upgrades.
                                                        If ai.game.Data.SFObj(hisSFNr).Xp > 40 Then
                                                            If newModelCombatValue * 0.8 > upCombatValueScore Then
                                                                varValue = newModelUpgCombValue
                                                                upgradeChoosen = upSFZone
                                                            End If
                                                        Else
                                                            If ai.game.Data.SFObj(hisSFNr).Xp > 20 Then
                                                                If newModelCombatValue * 0.6 > upCombatValueScore Then
                                                                    varValue = newModelUpgCombValue
                                                                    upgradeChoosen = upSFZone
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                                j += 1
                                            End While
                                        End If
                                        If upgradeChoosen > -1 Then
                                            useInf = 1
                                            returnList.AddWeight(hisSFTypeId, data.SFObj(hisSFNr).Qty, upgradeChoosen, 0, 0, 0, 0, True, False, False)
                                        End If
                                    End If
                                End If
                                i += 1
                            End While
                        End If
                    End If
                End If
            End If
            unitIndex += 1
        End While
        Return returnList
    End Function


    ''' <summary>
    ''' Lists subformations that can be swapped for another model with the same transport type and a
    ''' higher column 9. Unit selection matches GetUpgradeableSFTypes, except that historical var 90
    ''' is checked instead of battlegroup status. Results use the same layout: current SF type
    ''' index, quantity and chosen SF type index.
    ''' </summary>
    Public Function GetReplaceableSFTypes() As SimpleList
        Dim unitIndex As Integer
        Dim i As Integer
        Dim j As Integer
        Dim sfCount As Integer
        Dim hisUnitNr As Integer
        Dim unitOnRegimeId As Integer
        Dim unitOnSFTypeId As Integer
        Dim unitOnTransportType As Integer
        Dim newTransportType As Integer

        Dim hisSFNr As Integer
        Dim useModelId As Integer
        Dim hisUseAllowed As Boolean
        Dim hisSFTypeId As Integer
        Dim varValue As Integer
        Dim hasHQ As Boolean
        Dim useInf As Integer
        Dim flag As Boolean

        Dim returnList As SimpleList = New SimpleList()

        Dim upSFZone As Integer
        Dim upgradeChoosen As Integer
        Dim upCombatValueScore As Integer
        Dim upSFTypeId As Integer
        Dim newModelUpgCombValue As Integer

        Dim newModelCombatValue As Integer

        Dim unitSFMbp As Integer

        Dim unitCount As Integer = data.UnitCounter
        unitIndex = 0
        While (unitIndex <= unitCount)
            flag = True
            If data.UnitObj(unitIndex).Regime = data.Turn And data.UnitObj(unitIndex).PreDef = -1 Then

            Else
                flag = False
            End If
            If flag = True Then
                hisUnitNr = data.UnitObj(unitIndex).Historical
                hasHQ = DrawMod.TGame.HandyFunctionsObj.HasUnitHQSomewhereUp(unitIndex, shqUnitNr)
                If hisUnitNr > -1 Then

                    If hasHQ = True Then

                        If (data.HistoricalUnitObj(hisUnitNr).GiveHisVarValue(11) >= 1) Then
                            flag = False
                        End If

                        If (data.HistoricalUnitObj(hisUnitNr).GiveHisVarValue(90) >= 1) Then
                            flag = False
                        End If


                        If flag = True Then
                            Dim firstSFIndex As Integer = 0
                            Dim unitSFCount As Integer = data.UnitObj(unitIndex).SFCount

                            sfCount = unitSFCount
                            i = firstSFIndex
                            While (i <= sfCount)
                                hisSFNr = data.UnitObj(unitIndex).SFList(i)
                                hisSFTypeId = data.SFObj(hisSFNr).Type
                                useModelId = data.SFTypeObj(hisSFTypeId).SFTypeVar(81)
                                hisUseAllowed = False
                                If useModelId > 0 Then

                                    ' Only subformations with XP above 20 are considered.
                                    If ai.game.Data.SFObj(hisSFNr).Xp > 20 Then
                                        unitOnRegimeId = Val(data.StringListObj(slotRegimeModels).GetData(0, useModelId, 2))
                                        If unitOnRegimeId = Me.RegimeId Then

                                            unitOnSFTypeId = Val(data.StringListObj(slotRegimeModels).GetData(0, useModelId, 1))
                                            ' The current model's column 9 and its model type's
                                            ' columns 14 and 13 gate the search: the transport
                                            ' type must be positive, column 13 below 1 and column
                                            ' 9 below 5.
                                            unitSFMbp = Val(data.StringListObj(slotRegimeModels).GetData(0, useModelId, 9))
                                            unitOnTransportType = Val(data.StringListObj(slotModelTypes).GetData(0, unitOnSFTypeId, 14))
                                            useInf = Val(data.StringListObj(slotModelTypes).GetData(0, unitOnSFTypeId, 13))
                                            varValue = 0
                                            upgradeChoosen = -1
                                            If unitOnTransportType > 0 And useInf < 1 And unitSFMbp < 5 Then

                                                j = 0
                                                Dim length As Integer = data.StringListObj(slotRegimeModels).Length
                                                While (j <= length)
                                                    ' Unlike the upgrade search, the candidate need not
                                                    ' share the model type. It must belong to this
                                                    ' regime, have its own SF type in column 5 and,
                                                    ' below, share the transport type and have a higher
                                                    ' column 9.
                                                    If CInt(Val(data.StringListObj(slotRegimeModels).Data(j, 2))) = Me.RegimeId AndAlso CInt(Val(data.StringListObj(slotRegimeModels).Data(j, 5))) > 0 And (Not CInt(Val(data.StringListObj(slotRegimeModels).Data(j, 5))) = data.SFTypeObj(hisSFTypeId).Id) Then

                                                        'up but not original SFTypeId
                                                        newModelUpgCombValue = CInt(Val(data.StringListObj(slotRegimeModels).Data(j, 9)))
                                                        ' unitOnSFTypeId is reused for the candidate's model
                                                        ' type; the current model's type was already used
                                                        ' above.
                                                        unitOnSFTypeId = CInt(Val(data.StringListObj(slotRegimeModels).Data(j, 1)))
                                                        newTransportType = CInt(Val(data.StringListObj(slotModelTypes).GetData(0, unitOnSFTypeId, 14)))
                                                        If newTransportType = unitOnTransportType And newModelUpgCombValue > unitSFMbp Then

                                                            upSFTypeId = CInt(Val(data.StringListObj(slotRegimeModels).Data(j, 5)))
                                                            upSFZone = DrawMod.TGame.HandyFunctionsObj.GetSFTypeByID(upSFTypeId)

                                                            ' Column 4 is then reread as the ranking value.
                                                            ' varValue starts at 0 here, so any positive column
                                                            ' 4 clears the first comparison, and later
                                                            ' candidates must beat the last accepted one.
                                                            newModelUpgCombValue = CInt(Val(data.StringListObj(slotRegimeModels).Data(j, 4)))

                                                            If newModelUpgCombValue > varValue Then
                                                                upCombatValueScore = DrawMod.TGame.HandyFunctionsObj.GetSFTypeCombatValueScore(hisSFTypeId)

                                                                newModelCombatValue = DrawMod.TGame.HandyFunctionsObj.GetSFTypeCombatValueScore(upSFZone)

                                                                ' Required combat gain by experience: at 30 or more,
                                                                ' over 1.25 times the current score; below 30, over
                                                                ' about 1.67 times. For example, current 100 and new
                                                                ' 150: 120 beats 100, but 90 does not.
                                                                If ai.game.Data.SFObj(hisSFNr).Xp >= 30 Then
                                                                    If newModelCombatValue * 0.8 > upCombatValueScore Then
                                                                        varValue = newModelUpgCombValue
                                                                        upgradeChoosen = upSFZone
                                                                    End If
                                                                Else
                                                                    If ai.game.Data.SFObj(hisSFNr).Xp >= 20 Then
                                                                        If newModelCombatValue * 0.6 > upCombatValueScore Then
                                                                            varValue = newModelUpgCombValue
                                                                            upgradeChoosen = upSFZone
                                                                        End If
                                                                    Else
                                                                        If ai.game.Data.SFObj(hisSFNr).Xp >= 10 Then
                                                                            If newModelCombatValue * 0.4 > upCombatValueScore Then
                                                                                varValue = newModelUpgCombValue
                                                                                upgradeChoosen = upSFZone
                                                                            End If
                                                                        End If
                                                                    End If
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                    j += 1
                                                End While

                                            End If
                                            If upgradeChoosen > -1 Then
                                                useInf = 1
                                                returnList.AddWeight(hisSFTypeId, data.SFObj(hisSFNr).Qty, upgradeChoosen, 0, 0, 0, 0, True, False, False)
                                            End If
                                        End If
                                    End If
                                End If
                                i += 1
                            End While
                        End If
                    End If
                End If
            End If
            unitIndex += 1
        End While
        Return returnList
    End Function

End Class
