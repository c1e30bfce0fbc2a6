' Runs the economic turn for the regime on turn: it charges upkeep, construction and production
' costs to the assets of the selected zones, then adds the resulting items, regime keys, zone keys
' and hex values. ExecMakeProduction first builds per-hex matrices and per-asset arrays indexed by
' assetList row (environment modifiers, free water, areal bonus hexes, conversion and forest
' targets), which the zone loop reads later. Each zone runs two super-phases, upkeep first and
' construction/production second. Each super-phase has a demand-gathering pass and a
' paying-and-producing pass, so a shortage is shared out as one percentage. Asset removals are
' collected during the zone loop and applied afterwards, followed by cleanup of holdings, zoneless
' assets, zone flags and leader faction points.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Runs one production pass. dataLib names the data library whose string lists and hex
    ''' variables are used, and the call returns at once if that library is not found. dataId limits
    ''' zone work to the zone with that id; with -1 it covers every zone whose location hex belongs
    ''' to the regime on turn. With free 0, costs are gathered and paid and location logs are
    ''' written. Any other value skips cost handling, so assets run at a prodPct of 100. The value 1
    ''' also triggers the maximization and old-log resets at the end.
    ''' </summary>
    Public Sub ExecMakeProduction(ByVal dataLib As String, ByVal dataId As Integer, ByVal free As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim assetId As Integer
        Dim assetType As Integer
        Dim mapX As Integer
        Dim itemType As Integer
        Dim locRegime As Integer
        Dim itemName As String = ""
        Dim hasMetaFramework As Boolean
        Dim hasMetaHuman As Boolean
        Dim zoneRow As Integer
        Dim waterMiningMod As ModifierPlusText
        Dim snowIceMod As ModifierPlusText
        If game.Data.FindLibrary(dataLib) = -1 Then
            Exit Sub
        End If
        Dim zoneNr, seaX, seaY, zoneLocId, zoneOwner, seaAsset As Integer
        Dim arealBonusHexes(), envModifier() As Integer
        Dim conversionCoord() As Coordinate
        Dim assetProdType(), freeWater(), waterCostMod() As Integer
        Dim ruralVar34, ruralVar31, ruralVar33, ruralVar30, ruralVar32, ruralVar36, ruralVar35, sysLimRural, archeologyBonus As Integer
        Dim farmZone1, farmZone2 As AIMatrix
        Dim constrLevels, underConstr, damagePoints, production, publicAsset, miningCol, assetCategory, landMod As Integer
        Dim assetTypeName As String
        Dim assetZone, xcor, ycor, incomeTax, sysLimFarm As Integer
        Dim ssfLost As SimpleList
        Dim econCommerce, credits, aiLevel, dist, farmVar21, farmVar24, farmVar23, farmVar20, farmVar22, farmVar26, farmVar25, econEnforcement, logisticsBonus, repairBonus, repairBonus581 As Integer
        Dim farmMatrix As AIMatrix
        Dim farmLandscape, govFist As Integer
        Dim forestCoord() As Coordinate
        Dim forestNewLandscape(), forestNear(), forestMid(), forestFar() As Integer
        Dim econGovernment, dir, govHeart, idx, mapHeight, mapWidth, assetX, mapY, assetY, ring, k, assetLevel, locationId, loc, govMind, oligarchyScore As Integer
        Dim onlyPublic As Boolean
        Dim ownFlagVar, phase, forestResearch, amount, prodType, costType As Integer
        Dim radMatrix, rainMatrix As AIMatrix
        Dim regimeId As Integer
        Dim keyLabel, effText As String
        Dim actionList, list241, assetList, assetTypeList, artifactTypeList, leaderList, leaderAssignList, ssfTypeList, holdList, constrCostList, artifactOwnedList, logicVarList, logicLibList, aiSettingsList, itemTypeList, keyNameList, landscapeDataList, miningList, forestList, conversionList, list157, prodCostList, productionList, customPrefsList, regimeKeyList, zoneTypeList, list298, researchKeyList, upkeepList, zoneKeyList, list289, zoneList, superPhase As Integer
        Dim hasMetaSimchek As Boolean
        Dim tmp, ssfUpkeepType, conditionVal, upkeepTax, ssfUpkeep, rowNr, tmp2, prodBefore, prodChange, tmp3, tmp4, tmp5, tmp6, ssfTech, tempMod, keyRow, sysLimFarmScore As Integer
        Dim destroyedAssets As SimpleList
        Dim pumpDiscount As Integer
        Dim tempMatrix As AIMatrix
        Dim radVar As Integer
        Dim pctText As String
        ' polEnable is read once here and gates both the leader-assignment bonus inside production
        ' and the faction point pass at the end. The security governor check later calls
        ' Helper_PolticsEnabled again at that point.
        Dim polEnable As Boolean = game.EventRelatedObj.Helper_PolticsEnabled()
        ' Map bounds are inclusive last indexes: every grid loop below runs from 0 To mapWidth and
        ' from 0 To mapHeight.
        mapWidth = game.Data.MapObj(0).MapWidth
        mapHeight = game.Data.MapObj(0).MapHeight
        ' The AI object is pointed at map 0 and its neighbour data refreshed before the eight
        ' AIMatrix objects below are created on game.DC2AIObj.
        game.DC2AIObj.map = game.Data.MapObj(0)
        game.DC2AIObj.SetTempHexNeighbours()
        ' localRA is a new Random for this call. It drives the public production penalty roll and
        ' the machinery, hi-tech and artifact scavenging rolls, while the other chances in this
        ' method use DrawMod.RandyNumber.
        game.EventRelatedObj.localRA = New Random()
        Dim vegMatrix As AIMatrix
        Dim virtus, landingLocId, landingLoc, zoneId As Integer
        Dim keyName, zoneName As String
        Dim zoneMatrix As AIMatrix
        Dim keyAmount, landingX, landingY, temperature As Integer
        Dim doFarmeableScore As Boolean
        Dim rain, farmTemp, locType, farmScore, minX, maxX, minY, maxY, forX, forY, firstCharVal, seAssetLib, hexVar, hexVal, zoneCharVal, incomeTaxToUse, occupationMode, publicProdPenalty As Integer
        Dim costList As SimpleList
        Dim costKeyList As SimpleStringList
        Dim remainingPoints, possibleIdealPoints, maxIdealPoints, logisticsMod, constrDamage, levelDivisor, assetProdMod, startDamage, constrFactor, holdLimit, repairCost, holdLimit2, repairCost2, orgProdMod, prodPct, holdLimit3, repairCost3, holdLimit4, repairCost4, holdLimit5, repairCost5, holdLimit6, repairCost6, antiMod, roll As Integer
        Dim upkeepExists As Boolean
        Dim oldDamage, locTypeNr, hexLoc, formulaCount, prodLineCount, apothecariumBonus, envProdMod, bellatoriumBonus, consortiumBonus, damageMod, lawBonus2, lawBonus As Integer
        Dim useIceMining As Boolean
        Dim producedAmount, scholariumBonus, levelMod, ssfLeader, unusedVal, ssfProdBonus, tribunalBonus As Integer
        Dim rainMod, metalMod As ModifierPlusText
        Dim landscape As Integer
        Dim radMod As ModifierPlusText
        Dim riverWaterMod, seaWaterMod As Integer
        Dim riverMod, seaMod As ModifierPlusText
        Dim oldLevelMod As Integer
        Dim pumpShare As Single
        Dim waterMineMod, snowMod, miningTypeVar, miningType, landscapeMiningType As Integer
        Dim neighbour As Coordinate
        Dim origLandVar As Integer
        Dim ssfName As String
        Dim compResUsed As Boolean
        Dim idealAmount, lossPct As Integer
        Dim govFeedback As FunctionFeedback
        Dim govValue, idealAmount2, ssfShare, lossPct2, truckFreeAp As Integer
        Dim govFeedback2 As FunctionFeedback
        Dim govValue2, governorId, assignList, privateIncome, ssfShare2, hexKeyVar, hexKeyVal, seDataLib, origLandVar2, origLandVar3, scavengeBefore, hiTechChance, machineryChance, artRow As Integer
        Dim artifactList As SimpleList
        Dim constrProgress, tries, prevDamage, curDamage, maxDamage, list211, ownFlag, ownFlagVar2, cityLevel, downgradeChance, levelGroup, removedType As Integer
        Dim removedName As String
        Dim cinNr As Integer
        Dim cinText, cinTitle As String
        Dim cinList, cinRow, cinVal, removedType2 As Integer
        Dim removedName2 As String
        Dim cinNr2 As Integer
        Dim cinText2, cinTitle2 As String
        Dim cinList2, cinRow2, cinVal2, removedType3 As Integer
        Dim removedName3 As String
        Dim cinNr3 As Integer
        Dim cinText3, cinTitle3 As String
        Dim cinList3, cinRow3, cinVal3, constrDamage2, startDamage2, ownFlag2 As Integer
        Dim validCheck As Boolean
        Dim destroyedSSF, addSSP As SimpleList
        Dim ssfAsset, ssfAsset2, ssfAsset3, leaderNr, ssfAsset4 As Integer

        ' Clears, with the arguments shown, the logs of every location standing on a hex owned by
        ' the regime on turn. Locations with X of -1 are skipped before their hex is read. The
        ' cost, payment and production entries written below (203, 103, 204, 104, 801) go into
        ' these location logs.
        For idx = 0 To game.Data.LocCounter
            If game.Data.LocObj(idx).X > -1 AndAlso game.Data.MapObj(0).HexObj(game.Data.LocObj(idx).X, game.Data.LocObj(idx).Y).Regime = game.Data.Turn Then
                game.Data.LocObj(idx).ClearLogs(True, 800, 99999)
            End If
        Next
        ' Every string list is resolved once up front. CheckStringlistID maps a library name and
        ' list number to an id, and GetStringListByID turns that id into an index into
        ' game.Data.StringListObj. The first three lists come from SE_Data and the rest from
        ' dataLib, and all later code addresses lists only through these indexes.
        leaderAssignList = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 376, 0, 0))
        ssfTypeList = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 377, 0, 0))
        leaderList = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 196, 0, 0))
        keyNameList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 515, 0, 0))
        holdList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 500, 0, 0))
        list289 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 289, 0, 0))
        zoneList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 123, 0, 0))
        zoneKeyList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 160, 0, 0))
        regimeKeyList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 210, 0, 0))
        list157 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 157, 0, 0))
        zoneTypeList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 143, 0, 0))
        assetList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 148, 0, 0))
        assetTypeList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 144, 0, 0))
        constrCostList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 150, 0, 0))
        upkeepList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 145, 0, 0))
        prodCostList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 146, 0, 0))
        productionList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 147, 0, 0))
        landscapeDataList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 156, 0, 0))
        logicLibList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 168, 0, 0))
        logicVarList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 169, 0, 0))
        itemTypeList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 149, 0, 0))
        list241 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 241, 0, 0))
        actionList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 361, 0, 0))
        miningList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 362, 0, 0))
        list298 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 298, 0, 0))
        conversionList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 371, 0, 0))
        artifactTypeList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 277, 0, 0))
        researchKeyList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 187, 0, 0))
        forestList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 362, 0, 0))
        artifactOwnedList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 276, 0, 0))
        ' regimeId is the id stored on the turn regime and is the key used in every regime-keyed
        ' list. game.Data.Turn is the regime index compared against hex ownership, so both forms
        ' of the regime appear throughout.
        regimeId = game.Data.RegimeObj(game.Data.Turn).id
        ' Regime key values are stored as text and converted with Val, which yields 0 for
        ' non-numeric text. virtus and the six government and economy values are floored at 0 with
        ' Math.Max, while oligarchyScore, incomeTax, credits and archeologyBonus are used as read
        ' and may be negative.
        virtus = Math.Max(0, CInt(Val(DrawMod.TGame.Data.StringListObj(regimeKeyList).GetData2(0, regimeId, 1, "virtus", 2))))
        oligarchyScore = CInt(Val(game.Data.StringListObj(regimeKeyList).GetData2(0, regimeId, 1, "oligarchyScore", 2)))
        govFist = Math.Max(0, CInt(Val(DrawMod.TGame.Data.StringListObj(regimeKeyList).GetData2(0, regimeId, 1, "fist", 2))))
        govMind = Math.Max(0, CInt(Val(DrawMod.TGame.Data.StringListObj(regimeKeyList).GetData2(0, regimeId, 1, "mind", 2))))
        govHeart = Math.Max(0, CInt(Val(DrawMod.TGame.Data.StringListObj(regimeKeyList).GetData2(0, regimeId, 1, "heart", 2))))
        econCommerce = Math.Max(0, CInt(Val(DrawMod.TGame.Data.StringListObj(regimeKeyList).GetData2(0, regimeId, 1, "commerce", 2))))
        econGovernment = Math.Max(0, CInt(Val(DrawMod.TGame.Data.StringListObj(regimeKeyList).GetData2(0, regimeId, 1, "government", 2))))
        econEnforcement = Math.Max(0, CInt(Val(DrawMod.TGame.Data.StringListObj(regimeKeyList).GetData2(0, regimeId, 1, "enforcement", 2))))
        customPrefsList = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(dataLib, 388, 0, 0))
        ' A customPrefsList row whose column 1 is 11, 28 or 29 and whose column 0 is this regime
        ' sets the matching meta flag when found (row index above -1). Only hasMetaFramework and
        ' hasMetaHuman are read later: they raise the virtus multiplier of conditionVal 4 and 5
        ' faction leaders from 1 to 1.5.
        tmp = CInt(Val(game.Data.StringListObj(customPrefsList).FindRow2(1, 11, 0, regimeId)))
        tmp2 = CInt(Val(game.Data.StringListObj(customPrefsList).FindRow2(1, 28, 0, regimeId)))
        tmp3 = CInt(Val(game.Data.StringListObj(customPrefsList).FindRow2(1, 29, 0, regimeId)))
        If tmp > -1 Then
            hasMetaFramework = True
        End If
        If tmp2 > -1 Then
            hasMetaHuman = True
        End If
        If tmp3 > -1 Then
            hasMetaSimchek = True
        End If
        ' aiLevel is row 42, column 2 of list 156, the same list number used for
        ' landscapeDataList. For AI regimes, the values 10, 20 and 30 lower the scavenging odds
        ' for machinery and hi-tech.
        aiSettingsList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 156, 0, 0))
        aiLevel = CInt(Val(game.Data.StringListObj(aiSettingsList).GetData(0, 42, 2)))
        incomeTax = CInt(Val(game.Data.StringListObj(regimeKeyList).GetData2(0, regimeId, 1, "incomeTax", 2)))
        credits = CInt(Val(game.Data.StringListObj(regimeKeyList).GetData2(0, regimeId, 1, "credits", 2)))
        archeologyBonus = CInt(Val(game.Data.StringListObj(regimeKeyList).GetData2(0, regimeId, 1, "archeologyBonus", 2)))
        repairBonus = 0
        repairBonus581 = 0
        ' Regime feat 532 raises the damage repaired on full upkeep from 50 to 150 points. It also
        ' repairs 100 points scaled by the share paid on partial upkeep, and adds 50 to the repair
        ' of type 581 assets without upkeep rows.
        If game.EventRelatedObj.CheckHardHasRegimeFeat(regimeId, 532) > 0 Then
            repairBonus581 = 50
            repairBonus = 100
        End If
        logisticsBonus = 0
        ' Feat 536 adds 50% to zone-key and hex-key output named truckFreeAp or maglevFreeAp.
        If game.EventRelatedObj.CheckHardHasRegimeFeat(regimeId, 536) > 0 Then
            logisticsBonus = 50
        End If
        ' ssfLost records assets whose leader could not pay faction upkeep during this call. Later
        ' production lines of the same asset check it instead of charging the leader again.
        ssfLost = New SimpleList()
        ' onlyPublic is set to False here and not changed anywhere in this method, so the zone
        ' asset filter admits every asset of the zone.
        onlyPublic = False
        ' Each AIMatrix holds one integer per hex. The temperature, rain, zone, vegetation,
        ' farmeable and rad matrices copy hex library variables. farmZone1 and farmZone2 tag hexes
        ' with 1 + the assetList row that claims them, and use large sentinel values for hexes
        ' that cannot be claimed.
        vegMatrix = New AIMatrix(game.DC2AIObj)
        radMatrix = New AIMatrix(game.DC2AIObj)
        zoneMatrix = New AIMatrix(game.DC2AIObj)
        tempMatrix = New AIMatrix(game.DC2AIObj)
        rainMatrix = New AIMatrix(game.DC2AIObj)
        farmZone1 = New AIMatrix(game.DC2AIObj)
        farmZone2 = New AIMatrix(game.DC2AIObj)
        farmMatrix = New AIMatrix(game.DC2AIObj)
        ' Settings come from column 2 of landscapeDataList, by row. farmLandscape is the landscape
        ' type treated as cultivated. sysLimFarm, sysLimFarmScore and sysLimRural pick the
        ' 90/60/30/0 percent caps applied below. Rows 20 to 24 and 30 to 34 are thresholds
        ' compared with hex temperature, and rows 25, 26, 35 and 36 are water cost percentages for
        ' production types 11 and 12.
        farmLandscape = CInt(Val(game.Data.StringListObj(landscapeDataList).GetData(0, 9, 2)))
        sysLimFarmScore = CInt(Val(game.Data.StringListObj(landscapeDataList).GetData(0, 3, 2)))
        sysLimFarm = CInt(Val(game.Data.StringListObj(landscapeDataList).GetData(0, 2, 2)))
        sysLimRural = CInt(Val(game.Data.StringListObj(landscapeDataList).GetData(0, 4, 2)))
        farmVar20 = CInt(Val(game.Data.StringListObj(landscapeDataList).GetData(0, 20, 2)))
        farmVar21 = CInt(Val(game.Data.StringListObj(landscapeDataList).GetData(0, 21, 2)))
        farmVar22 = CInt(Val(game.Data.StringListObj(landscapeDataList).GetData(0, 22, 2)))
        farmVar23 = CInt(Val(game.Data.StringListObj(landscapeDataList).GetData(0, 23, 2)))
        farmVar24 = CInt(Val(game.Data.StringListObj(landscapeDataList).GetData(0, 24, 2)))
        farmVar25 = CInt(Val(game.Data.StringListObj(landscapeDataList).GetData(0, 25, 2)))
        farmVar26 = CInt(Val(game.Data.StringListObj(landscapeDataList).GetData(0, 26, 2)))
        ruralVar30 = CInt(Val(game.Data.StringListObj(landscapeDataList).GetData(0, 30, 2)))
        ruralVar31 = CInt(Val(game.Data.StringListObj(landscapeDataList).GetData(0, 31, 2)))
        ruralVar32 = CInt(Val(game.Data.StringListObj(landscapeDataList).GetData(0, 32, 2)))
        ruralVar33 = CInt(Val(game.Data.StringListObj(landscapeDataList).GetData(0, 33, 2)))
        ruralVar34 = CInt(Val(game.Data.StringListObj(landscapeDataList).GetData(0, 34, 2)))
        ruralVar35 = CInt(Val(game.Data.StringListObj(landscapeDataList).GetData(0, 35, 2)))
        ruralVar36 = CInt(Val(game.Data.StringListObj(landscapeDataList).GetData(0, 36, 2)))
        ' Hex variable indexes are looked up by name once, so the grid loop below only reads
        ' values; radVar comes from SE_Data rather than dataLib.
        tmp = game.Data.FindLibVar("Vegetation", dataLib)
        tmp2 = game.Data.FindLibVar("Zones", dataLib)
        tmp3 = game.Data.FindLibVar("Temperature", dataLib)
        tmp4 = game.Data.FindLibVar("Rain", dataLib)
        tmp5 = game.Data.FindLibVar("farmeable", dataLib)
        radVar = game.Data.FindLibVar("rad", "SE_Data")
        ' Copies six hex variables into the matrices and builds farmZone1. A hex is blocked with
        ' 9999999 when its vegetation is non-zero and outside 4 to 8, or when its farmeable value
        ' is 33 or less; any other hex starts at 0. A hex already of farmLandscape is reset to 0
        ' whatever its vegetation, so cultivated land stays claimable. farmZone2 starts at 0
        ' everywhere, and its candidates are checked with GetFarmeableScore instead.
        For mapX = 0 To mapWidth
            For mapY = 0 To mapHeight
                tempMatrix.Value(mapX, mapY) = game.Data.MapObj(0).HexObj(mapX, mapY).GetHexLibVarValue(tmp3)
                rainMatrix.Value(mapX, mapY) = game.Data.MapObj(0).HexObj(mapX, mapY).GetHexLibVarValue(tmp4)
                zoneMatrix.Value(mapX, mapY) = game.Data.MapObj(0).HexObj(mapX, mapY).GetHexLibVarValue(tmp2)
                vegMatrix.Value(mapX, mapY) = game.Data.MapObj(0).HexObj(mapX, mapY).GetHexLibVarValue(tmp)
                farmMatrix.Value(mapX, mapY) = game.Data.MapObj(0).HexObj(mapX, mapY).GetHexLibVarValue(tmp5)
                radMatrix.Value(mapX, mapY) = game.Data.MapObj(0).HexObj(mapX, mapY).GetHexLibVarValue(radVar)
                If Not (vegMatrix.Value(mapX, mapY) >= 4 And vegMatrix.Value(mapX, mapY) <= 8) And vegMatrix.Value(mapX, mapY) <> 0 Then
                    farmZone1.Value(mapX, mapY) = 9999999
                ElseIf farmMatrix.Value(mapX, mapY) <= 33 Then
                    farmZone1.Value(mapX, mapY) = 9999999
                Else
                    farmZone1.Value(mapX, mapY) = 0
                End If
                If game.Data.MapObj(0).HexObj(mapX, mapY).LandscapeType = farmLandscape Then
                    farmZone1.Value(mapX, mapY) = 0
                End If
                farmZone2.Value(mapX, mapY) = 0
            Next
        Next
        ' These arrays have one slot per assetList row, since the upper bound given is Length, the
        ' last row index. They are filled for owned assets and read through idx in the zone loop.
        ' No assetList row is removed before that loop ends, which keeps the row indexes valid.
        envModifier = New Integer(game.Data.StringListObj(assetList).Length) {}
        waterCostMod = New Integer(game.Data.StringListObj(assetList).Length) {}
        freeWater = New Integer(game.Data.StringListObj(assetList).Length) {}
        assetProdType = New Integer(game.Data.StringListObj(assetList).Length) {}
        ' pumpDiscount is one value for the whole call, not per asset. Every owned asset of
        ' production type 42 with an owned zone location overwrites it from research key 68, so
        ' the last such asset scanned decides the value used by all pumps.
        pumpDiscount = 0
        forestResearch = 0
        ' destroyedAssets collects asset ids to delete after the zone loop. Membership is also
        ' checked before artifacts are awarded and before later destruction rolls, so an asset is
        ' listed once.
        destroyedAssets = New SimpleList()
        ' First pass over the assets on hexes owned by the regime on turn. It fills envModifier,
        ' freeWater, waterCostMod and assetProdType, and claims each qualifying asset's own hex in
        ' both farm zone matrices.
        For idx = 0 To game.Data.StringListObj(assetList).Length
            assetZone = CInt(Val(game.Data.StringListObj(assetList).Data(idx, 0)))
            assetId = CInt(Val(game.Data.StringListObj(assetList).Data(idx, 9)))
            assetType = CInt(Val(game.Data.StringListObj(assetList).Data(idx, 1)))
            production = CInt(Val(game.Data.StringListObj(assetList).Data(idx, 5)))
            xcor = CInt(Val(game.Data.StringListObj(assetList).Data(idx, 3)))
            ycor = CInt(Val(game.Data.StringListObj(assetList).Data(idx, 4)))
            If game.Data.MapObj(0).HexObj(xcor, ycor).Regime = game.Data.Turn Then
                ' An asset with production 0 receives its asset type's default production (type
                ' column 11). The default is written back into assetList column 5, so the forest
                ' pass and the zone loop see it as well.
                If production = 0 Then
                    tmp = CInt(Val(game.Data.StringListObj(assetTypeList).GetData(0, assetType, 11)))
                    game.Data.StringListObj(assetList).Data(idx, 5) = tmp.ToString()
                    production = tmp
                End If
                locationId = CInt(Val(game.Data.StringListObj(zoneList).Data(zoneRow, 6)))
                locRegime = -1
                If locationId > 0 Then
                    loc = game.HandyFunctionsObj.GetLocationByID(locationId)
                    locRegime = game.Data.MapObj(0).HexObj(game.Data.LocObj(loc).X, game.Data.LocObj(loc).Y).Regime
                End If
                ' envModifier defaults to 100 for every owned asset; assets not owned by the
                ' regime on turn keep the array's 0. Production types 14, 11 and 12 change it
                ' below.
                envModifier(idx) = 100
                If production > 0 Then
                    prodType = CInt(Val(game.Data.StringListObj(productionList).GetData(0, production, 5)))
                    landMod = CInt(Val(game.Data.StringListObj(assetTypeList).GetData(0, assetType, 15)))
                    ' For production type 14, envModifier becomes 100 scaled by the smaller of two
                    ' Helper_MinimalToGoodMod results for the hex temperature. The zone loop uses
                    ' it to refund up to half of item 15 consumed. Example: results 80 and 60 give
                    ' 60, and an item 15 cost of 10 is reduced by CInt(10 * 0.5 * 60 / 100) = 3.
                    If prodType = 14 Then
                        temperature = tempMatrix.Value(xcor, ycor)
                        tmp = 100
                        tmp3 = Helper_MinimalToGoodMod(farmVar20, farmVar21, temperature)
                        tmp4 = Helper_MinimalToGoodMod(farmVar24, farmVar23, temperature)
                        tmp5 = Math.Min(tmp3, tmp4)
                        tmp = CInt(tmp * tmp5 / 100)
                        envModifier(idx) = tmp
                    End If
                    If prodType = 42 And locRegime > -1 Then
                        pumpDiscount = CInt(Val(game.Data.StringListObj(researchKeyList).GetData2(0, 68, 1, game.Data.RegimeObj(locRegime).id, 2)))
                    End If
                    ' Assets of production type 11 or 12, or whose type has landMod 1, claim their
                    ' own hex in farmZone1 and farmZone2 with idx + 1; the +1 keeps 0 free to mean
                    ' unclaimed. doFarmeableScore is set when research key 339 of the zone
                    ' location's owner is at least 100, and it waives the sysLimFarmScore cap
                    ' below.
                    If prodType = 11 Or prodType = 12 Or landMod = 1 Then
                        doFarmeableScore = False
                        If locRegime > -1 AndAlso CInt(Val(game.Data.StringListObj(researchKeyList).GetData2(0, 339, 1, game.Data.RegimeObj(locRegime).id, 2))) >= 100 Then
                            doFarmeableScore = True
                        End If
                        mapX = CInt(Val(game.Data.StringListObj(assetList).Data(idx, 3)))
                        mapY = CInt(Val(game.Data.StringListObj(assetList).Data(idx, 4)))
                        farmTemp = tempMatrix.Value(xcor, ycor)
                        rain = rainMatrix.Value(xcor, ycor)
                        farmZone1.Value(mapX, mapY) = idx + 1
                        farmZone2.Value(mapX, mapY) = idx + 1
                        envModifier(idx) = 100
                        assetProdType(idx) = prodType
                        freeWater(idx) = 0
                        waterCostMod(idx) = 100
                        ' Free water applies only to types 11 and 12 on asset types whose column 5
                        ' (read as publicAsset in the zone loop) is 1. It equals twice the hex
                        ' rain, scaled by the rain water modifier. Example: rain 300 and moddy 80
                        ' give CInt(300 * 2 * 80 / 100) = 480 water.
                        If (prodType = 11 Or prodType = 12) AndAlso CInt(Val(game.Data.StringListObj(assetTypeList).GetData(0, assetType, 5))) = 1 Then
                            freeWater(idx) = CInt(rain * 2 * GetHexRainWaterMod(xcor, ycor).moddy / 100)
                        End If
                        ' Type 11 temperature effects. envModifier is 100 scaled by the smaller
                        ' Helper_MinimalToGoodMod result. waterCostMod blends 100 with farmVar26
                        ' by how far the temperature lies above the midpoint of farmVar24 and
                        ' farmVar22, or with farmVar25 by how far it lies below farmVar22; the
                        ' +1000 terms cancel out. Example: farmVar22 10, farmVar24 30, temperature
                        ' 25 and farmVar26 150 give a hot share of 100 * 5 / 20 = 25 and
                        ' waterCostMod CInt((75 * 100 + 25 * 150) / 100) = 112.
                        If prodType = 11 Then
                            tmp = 100
                            tmp2 = 100
                            tmp3 = Helper_MinimalToGoodMod(farmVar20, farmVar21, farmTemp)
                            tmp4 = Helper_MinimalToGoodMod(farmVar24, farmVar23, farmTemp)
                            tmp5 = Math.Min(tmp3, tmp4)
                            tmp = CInt(tmp * tmp5 / 100)
                            tmp3 = 0
                            tmp4 = 0
                            If farmTemp > CInt(Math.Floor((farmVar24 + farmVar22) / 2)) Then
                                tmp3 = CInt(100 * ((farmTemp + 1000 - (CInt(Math.Floor((farmVar24 + farmVar22) / 2)) + 1000)) / (farmVar24 + 1000 - (farmVar22 + 1000))))
                            ElseIf farmTemp < farmVar22 Then
                                tmp4 = CInt(100 * ((farmVar22 + 1000 - (farmTemp + 1000)) / (farmVar22 + 1000 - (farmVar20 + 1000))))
                            End If
                            tmp5 = (100 - (tmp3 + tmp4)) * 100
                            tmp5 += tmp3 * farmVar26
                            tmp5 += tmp4 * farmVar25
                            tmp2 = CInt(tmp5 / 100)
                            envModifier(idx) = tmp
                            waterCostMod(idx) = tmp2
                        End If
                        ' Type 12 uses the ruralVar thresholds in the same way. Here the hot share
                        ' is measured against the distance from the midpoint to ruralVar34, and
                        ' the blended value multiplies the waterCostMod already set instead of
                        ' replacing it. Example: ruralVar32 10, ruralVar34 30 and temperature 25
                        ' give a hot share of 100 * 5 / 10 = 50; with ruralVar36 140 the
                        ' multiplier is (50 * 100 + 50 * 140) / 100 = 120.
                        If prodType = 12 Then
                            tmp = 100
                            tmp2 = 100
                            tmp3 = Helper_MinimalToGoodMod(ruralVar30, ruralVar31, farmTemp)
                            tmp4 = Helper_MinimalToGoodMod(ruralVar34, ruralVar33, farmTemp)
                            tmp5 = Math.Min(tmp3, tmp4)
                            tmp = CInt(tmp * tmp5 / 100)
                            tmp3 = 0
                            tmp4 = 0
                            If farmTemp > CInt(Math.Floor((ruralVar34 + ruralVar32) / 2)) Then
                                tmp3 = CInt(100 * ((farmTemp + 1000 - (CInt(Math.Floor((ruralVar34 + ruralVar32) / 2)) + 1000)) / (ruralVar34 + 1000 - (CInt(Math.Floor((ruralVar34 + ruralVar32) / 2)) + 1000))))
                            ElseIf farmTemp < ruralVar32 Then
                                tmp4 = CInt(100 * ((ruralVar32 + 1000 - (farmTemp + 1000)) / (ruralVar32 + 1000 - (ruralVar30 + 1000))))
                            End If
                            tmp5 = (100 - (tmp3 + tmp4)) * 100
                            tmp5 += tmp3 * ruralVar36
                            tmp5 += tmp4 * ruralVar35
                            tmp2 = CInt(tmp5 / 100)
                            envModifier(idx) = tmp
                            waterCostMod(idx) = CInt(waterCostMod(idx) * tmp2 / 100)
                        End If
                        ' System limits scale the type 11 envModifier: a limit of 1, 2, 3 or 4
                        ' keeps 90%, 60%, 30% or 0%. sysLimFarm always applies, and
                        ' sysLimFarmScore applies on top of it unless doFarmeableScore is set.
                        ' Example: envModifier 80 with sysLimFarm 2 becomes 48, and
                        ' sysLimFarmScore 1 without the research then makes it CInt(43.2) = 43.
                        If prodType = 11 Then
                            If sysLimFarm = 4 Then
                                envModifier(idx) = 0
                            End If
                            If sysLimFarm = 3 Then
                                envModifier(idx) = CInt(Val(envModifier(idx) * 0.3))
                            End If
                            If sysLimFarm = 2 Then
                                envModifier(idx) = CInt(Val(envModifier(idx) * 0.6))
                            End If
                            If sysLimFarm = 1 Then
                                envModifier(idx) = CInt(Val(envModifier(idx) * 0.9))
                            End If
                            If sysLimFarmScore = 4 And Not doFarmeableScore Then
                                envModifier(idx) = 0
                            End If
                            If sysLimFarmScore = 3 And Not doFarmeableScore Then
                                envModifier(idx) = CInt(Val(envModifier(idx) * 0.3))
                            End If
                            If sysLimFarmScore = 2 And Not doFarmeableScore Then
                                envModifier(idx) = CInt(Val(envModifier(idx) * 0.6))
                            End If
                            If sysLimFarmScore = 1 And Not doFarmeableScore Then
                                envModifier(idx) = CInt(Val(envModifier(idx) * 0.9))
                            End If
                        End If
                        ' sysLimRural scales the type 12 envModifier with the same four steps, and
                        ' no research waives it.
                        If prodType = 12 Then
                            If sysLimRural = 4 Then
                                envModifier(idx) = 0
                            End If
                            If sysLimRural = 3 Then
                                envModifier(idx) = CInt(Val(envModifier(idx) * 0.3))
                            End If
                            If sysLimRural = 2 Then
                                envModifier(idx) = CInt(Val(envModifier(idx) * 0.6))
                            End If
                            If sysLimRural = 1 Then
                                envModifier(idx) = CInt(Val(envModifier(idx) * 0.9))
                            End If
                        End If
                    End If
                End If
            End If
        Next
        ' Both claim matrices are passed through ExpandValueForSameRegime with 3 and 999999 before
        ' they are read. The passes below treat a hex value from 1 up to the sentinel as 1 + the
        ' row of the asset that claims the hex.
        farmZone1.ExpandValueForSameRegime(3, 999999)
        farmZone2.ExpandValueForSameRegime(3, 999999)
        ' From designer level 136, a type 11 or 12 asset that already has free water also collects
        ' water from every other hex of farmLandscape claimed for it in farmZone1. Each such hex
        ' adds half its rain, scaled by its own rain water modifier. Example: three such hexes
        ' with rain 200 and moddy 100 add 3 * 100 = 300 to freeWater.
        If CInt(Val(game.Data.Designer)) >= 136 Then
            For mapX = 0 To mapWidth
                For mapY = 0 To mapHeight
                    If farmZone1.Value(mapX, mapY) > 0 And farmZone1.Value(mapX, mapY) < 999999 Then
                        idx = farmZone1.Value(mapX, mapY) - 1
                        xcor = CInt(Val(game.Data.StringListObj(assetList).Data(idx, 3)))
                        ycor = CInt(Val(game.Data.StringListObj(assetList).Data(idx, 4)))
                        If (Not (xcor = mapX And ycor = mapY) And freeWater(idx) > 0) AndAlso game.Data.MapObj(0).HexObj(mapX, mapY).LandscapeType = farmLandscape Then
                            freeWater(idx) += CInt(rainMatrix.Value(mapX, mapY) / 2 * GetHexRainWaterMod(mapX, mapY).moddy / 100)
                        End If
                    End If
                Next
            Next
        End If
        ' arealBonusHexes counts cultivated hexes within three rings of each asset.
        ' conversionCoord holds at most one hex per asset to be turned into farmLandscape later,
        ' and data1 starts at 999 so that any conversion value below 999 qualifies.
        arealBonusHexes = New Integer(game.Data.StringListObj(assetList).Length) {}
        conversionCoord = New Coordinate(game.Data.StringListObj(assetList).Length) {}
        For idx = 0 To game.Data.StringListObj(assetList).Length
            conversionCoord(idx).data1 = 999
        Next
        ' Rings are visited outward from 0 to 3, and within a ring the grid is scanned column by
        ' column. The first qualifying hex therefore wins, because once conversionCoord is on the
        ' map no later hex replaces it. Cultivated hexes claimed in farmZone1 add to the areal
        ' bonus. Other hexes are conversion candidates when they share the asset's zone and
        ' conversionList gives their landscape a value below 999.
        For ring = 0 To 3
            For mapX = 0 To mapWidth
                For mapY = 0 To mapHeight
                    If farmZone1.Value(mapX, mapY) > 0 And farmZone1.Value(mapX, mapY) < 9999999 Then
                        assetX = CInt(Val(game.Data.StringListObj(assetList).Data(farmZone1.Value(mapX, mapY) - 1, 3)))
                        assetY = CInt(Val(game.Data.StringListObj(assetList).Data(farmZone1.Value(mapX, mapY) - 1, 4)))
                        dist = game.HandyFunctionsObj.Distance(mapX, mapY, 0, assetX, assetY, 0, 3)
                        If dist = ring Then
                            If game.Data.MapObj(0).HexObj(mapX, mapY).LandscapeType = farmLandscape Then
                                arealBonusHexes(farmZone1.Value(mapX, mapY) - 1) += 1
                            ElseIf Not conversionCoord(farmZone1.Value(mapX, mapY) - 1).onmap And zoneMatrix.Value(mapX, mapY) = zoneMatrix.Value(assetX, assetY) Then
                                tmp2 = CInt(Val(game.Data.StringListObj(conversionList).GetData(0, game.Data.MapObj(0).HexObj(mapX, mapY).LandscapeType, 2)))
                                If tmp2 < 999 And conversionCoord(farmZone1.Value(mapX, mapY) - 1).data1 > tmp2 Then
                                    conversionCoord(farmZone1.Value(mapX, mapY) - 1).onmap = True
                                    conversionCoord(farmZone1.Value(mapX, mapY) - 1).x = mapX
                                    conversionCoord(farmZone1.Value(mapX, mapY) - 1).y = mapY
                                    conversionCoord(farmZone1.Value(mapX, mapY) - 1).data1 = tmp2
                                End If
                            End If
                        End If
                    End If
                Next
            Next
        Next
        ' The second pass repeats this over farmZone2, whose claims were not blocked by vegetation
        ' or farmeable value. A cultivated hex adds to the areal bonus here only when farmZone1
        ' left it at 0 or a sentinel, so a hex counted in the first pass is not counted again.
        ' Conversion candidates also need GetFarmeableScore above 33, using mode 1 for type 11 and
        ' mode 3 for type 12. Assets of any other production type score 0 here and get no target.
        For ring = 0 To 3
            For mapX = 0 To mapWidth
                For mapY = 0 To mapHeight
                    If farmZone2.Value(mapX, mapY) > 0 And farmZone2.Value(mapX, mapY) < 9999999 Then
                        assetX = CInt(Val(game.Data.StringListObj(assetList).Data(farmZone2.Value(mapX, mapY) - 1, 3)))
                        assetY = CInt(Val(game.Data.StringListObj(assetList).Data(farmZone2.Value(mapX, mapY) - 1, 4)))
                        dist = game.HandyFunctionsObj.Distance(mapX, mapY, 0, assetX, assetY, 0, 3)
                        If dist = ring Then
                            If game.Data.MapObj(0).HexObj(mapX, mapY).LandscapeType = farmLandscape Then
                                If farmZone1.Value(mapX, mapY) >= 999999 Or farmZone1.Value(mapX, mapY) = 0 Then
                                    If game.Data.MapObj(0).HexObj(mapX, mapY).LandscapeType = farmLandscape Then
                                        arealBonusHexes(farmZone2.Value(mapX, mapY) - 1) += 1
                                    End If
                                End If
                            ElseIf Not conversionCoord(farmZone2.Value(mapX, mapY) - 1).onmap And zoneMatrix.Value(mapX, mapY) = zoneMatrix.Value(assetX, assetY) Then
                                tmp2 = CInt(Val(game.Data.StringListObj(conversionList).GetData(0, game.Data.MapObj(0).HexObj(mapX, mapY).LandscapeType, 2)))
                                If tmp2 < 999 And conversionCoord(farmZone2.Value(mapX, mapY) - 1).data1 > tmp2 Then
                                    locType = assetProdType(farmZone2.Value(mapX, mapY) - 1)
                                    farmScore = 0
                                    If locType = 11 Then
                                        farmScore = GetFarmeableScore(mapX, mapY, 1)
                                    End If
                                    If locType = 12 Then
                                        farmScore = GetFarmeableScore(mapX, mapY, 3)
                                    End If
                                    If farmScore > 33 Then
                                        conversionCoord(farmZone2.Value(mapX, mapY) - 1).onmap = True
                                        conversionCoord(farmZone2.Value(mapX, mapY) - 1).x = mapX
                                        conversionCoord(farmZone2.Value(mapX, mapY) - 1).y = mapY
                                        conversionCoord(farmZone2.Value(mapX, mapY) - 1).data1 = tmp2
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
            Next
        Next
        ' Forest scan for production type 13. forestNear, forestMid and forestFar keep the best
        ' forestList column 3 value found within the asset level, within 2 and within 3 hexes.
        ' forestCoord and forestNewLandscape record the near hex to cut and the landscape it
        ' becomes (column 4). When forestList is narrower than 4 columns these arrays stay 0, so
        ' forestry output and the forest depletion check find no forest.
        forestNear = New Integer(game.Data.StringListObj(assetList).Length) {}
        forestMid = New Integer(game.Data.StringListObj(assetList).Length) {}
        forestFar = New Integer(game.Data.StringListObj(assetList).Length) {}
        forestCoord = New Coordinate(game.Data.StringListObj(assetList).Length) {}
        forestNewLandscape = New Integer(game.Data.StringListObj(assetList).Length) {}
        If game.Data.StringListObj(forestList).Width >= 4 Then
            For idx = 0 To game.Data.StringListObj(assetList).Length
                assetZone = CInt(Val(game.Data.StringListObj(assetList).Data(idx, 0)))
                assetId = CInt(Val(game.Data.StringListObj(assetList).Data(idx, 9)))
                assetType = CInt(Val(game.Data.StringListObj(assetList).Data(idx, 1)))
                production = CInt(Val(game.Data.StringListObj(assetList).Data(idx, 5)))
                xcor = CInt(Val(game.Data.StringListObj(assetList).Data(idx, 3)))
                ycor = CInt(Val(game.Data.StringListObj(assetList).Data(idx, 4)))
                If game.Data.MapObj(0).HexObj(xcor, ycor).Regime = game.Data.Turn Then
                    If production = 0 Then
                        tmp = CInt(Val(game.Data.StringListObj(assetTypeList).GetData(0, assetType, 11)))
                        game.Data.StringListObj(assetList).Data(idx, 5) = tmp.ToString()
                        production = tmp
                    End If
                    locationId = CInt(Val(game.Data.StringListObj(zoneList).Data(zoneRow, 6)))
                    locRegime = -1
                    If locationId > 0 Then
                        loc = game.HandyFunctionsObj.GetLocationByID(locationId)
                        locRegime = game.Data.MapObj(0).HexObj(game.Data.LocObj(loc).X, game.Data.LocObj(loc).Y).Regime
                    End If
                    If production > 0 Or True Then
                        If production > 0 Then
                            prodType = CInt(Val(game.Data.StringListObj(productionList).GetData(0, production, 5)))
                        Else
                            tmp = CInt(Val(game.Data.StringListObj(assetTypeList).GetData(0, assetType, 11)))
                            prodType = CInt(Val(game.Data.StringListObj(productionList).GetData(0, tmp, 5)))
                        End If
                        If prodType = 13 Then
                            assetLevel = CInt(Val(game.Data.StringListObj(assetTypeList).GetData(0, assetType, 2)))
                            ' The search box reaches max(2, asset level) hexes in each direction.
                            ' Y is clamped to the map, while X wraps once around the map edges.
                            ' Example: with MapWidth 99, x = 101 becomes 1 and x = -2 becomes 98.
                            minX = xcor - Math.Max(2, assetLevel)
                            maxX = xcor + Math.Max(2, assetLevel)
                            minY = ycor - Math.Max(2, assetLevel)
                            maxY = ycor + Math.Max(2, assetLevel)
                            If minY < 0 Then
                                minY = 0
                            End If
                            If maxY > game.Data.MapObj(0).MapHeight Then
                                maxY = game.Data.MapObj(0).MapHeight
                            End If
                            For forX = minX To maxX
                                For forY = minY To maxY
                                    mapX = forX
                                    mapY = forY
                                    If mapX > game.Data.MapObj(0).MapWidth Then
                                        mapX -= game.Data.MapObj(0).MapWidth + 1
                                    End If
                                    If mapX < 0 Then
                                        mapX = game.Data.MapObj(0).MapWidth - (Math.Abs(mapX) - 1)
                                    End If
                                    ' Only hexes of the asset's regime and zone count. A hex
                                    ' updates the arrays only when its forest value beats the
                                    ' current forestNear. Within the asset level it becomes the
                                    ' near target and also raises forestMid; beyond that it fills
                                    ' forestMid within distance 2, or forestFar within distance 3.
                                    If game.Data.MapObj(0).HexObj(mapX, mapY).Regime = game.Data.MapObj(0).HexObj(xcor, ycor).Regime AndAlso zoneMatrix.Value(mapX, mapY) = zoneMatrix.Value(xcor, ycor) Then
                                        tmp2 = CInt(Val(game.Data.StringListObj(forestList).GetData(0, game.Data.MapObj(0).HexObj(mapX, mapY).LandscapeType, 3)))
                                        If tmp2 > forestNear(idx) Then
                                            tmp3 = CInt(Val(game.Data.StringListObj(forestList).GetData(0, game.Data.MapObj(0).HexObj(mapX, mapY).LandscapeType, 4)))
                                            If game.HandyFunctionsObj.Distance(xcor, ycor, 0, mapX, mapY, 0, 9999) <= assetLevel Then
                                                forestNear(idx) = tmp2
                                                forestMid(idx) = tmp2
                                                forestCoord(idx).x = mapX
                                                forestCoord(idx).y = mapY
                                                forestCoord(idx).onmap = True
                                                forestNewLandscape(idx) = tmp3
                                            ElseIf game.HandyFunctionsObj.Distance(xcor, ycor, 0, mapX, mapY, 0, 9999) <= 2 Then
                                                forestMid(idx) = tmp2
                                            ElseIf game.HandyFunctionsObj.Distance(xcor, ycor, 0, mapX, mapY, 0, 9999) <= 3 Then
                                                forestFar(idx) = tmp2
                                            End If
                                        End If
                                    End If
                                Next
                            Next
                        End If
                    End If
                End If
            Next
        End If
        ' Resets the processing log counter and writes a header, so the AddPLog trace of this call
        ' starts from the beginning.
        game.ProcessingObj.plogcounter = -1
        game.ProcessingObj.AddPLog("ExecMakeProduction")
        game.ProcessingObj.AddPLog("")

        'Reset logistical hex points in the zones handled
        For zoneRow = 0 To game.Data.StringListObj(zoneList).Length
            zoneId = CInt(Val(game.Data.StringListObj(zoneList).Data(zoneRow, 0)))
            zoneName = game.Data.StringListObj(zoneList).Data(zoneRow, 7)
            locationId = CInt(Val(game.Data.StringListObj(zoneList).Data(zoneRow, 6)))
            loc = -1
            If locationId > 0 Then
                loc = game.HandyFunctionsObj.GetLocationByID(locationId)
                If loc > -1 Then
                    locRegime = game.Data.MapObj(0).HexObj(game.Data.LocObj(loc).X, game.Data.LocObj(loc).Y).Regime
                    If locRegime = -1 Then
                        loc = -1
                    End If
                End If
            End If
            ' A zone is handled only when its location id resolves to a location whose hex has an
            ' owner; an unowned hex sets loc back to -1. The zone is then selected by dataId, or,
            ' with dataId -1, by its location hex belonging to the regime on turn. The production
            ' loop below uses the same test.
            If locationId > 0 And loc > -1 Then
                loc = game.HandyFunctionsObj.GetLocationByID(locationId)
                firstCharVal = CInt(Val(game.Data.StringListObj(zoneTypeList).GetData(0, game.Data.RegimeObj(locRegime).id, 1)))
                If zoneId = dataId Or (dataId = -1 And locRegime = game.Data.Turn) Then
                    seAssetLib = game.Data.FindLibrary("SE_Asset")
                    ' The hex resets run only when an SE_Asset library of version 2 or more is
                    ' loaded. They zero seven hex variables on every hex of the zone. This whole
                    ' loop ends before any production starts, so hex values that cost type 5
                    ' output adds to or maximises are rebuilt from 0 in this call.
                    If seAssetLib > -1 AndAlso game.Data.LibraryObj(seAssetLib).version >= 2 Then
                        For xcor = 0 To game.Data.MapObj(0).MapWidth
                            For ycor = 0 To game.Data.MapObj(0).MapHeight
                                If zoneMatrix.Value(xcor, ycor) = zoneId Then
                                    ' Variable indexes are looked up per hex inside the loop, and
                                    ' only positive values are written back as 0; values of 0 or
                                    ' below are left untouched.
                                    hexVar = game.Data.FindLibVar("truckPoints", dataLib)
                                    hexVal = game.Data.MapObj(0).HexObj(xcor, ycor).GetHexLibVarValue(hexVar)
                                    If hexVal > 0 Then
                                        game.Data.MapObj(0).HexObj(xcor, ycor).SetHexLibVarValue(hexVar, 0)
                                    End If
                                    hexVar = game.Data.FindLibVar("truckFreeAp", dataLib)
                                    hexVal = game.Data.MapObj(0).HexObj(xcor, ycor).GetHexLibVarValue(hexVar)
                                    If hexVal > 0 Then
                                        game.Data.MapObj(0).HexObj(xcor, ycor).SetHexLibVarValue(hexVar, 0)
                                    End If
                                    hexVar = game.Data.FindLibVar("maglevPoints", dataLib)
                                    hexVal = game.Data.MapObj(0).HexObj(xcor, ycor).GetHexLibVarValue(hexVar)
                                    If hexVal > 0 Then
                                        game.Data.MapObj(0).HexObj(xcor, ycor).SetHexLibVarValue(hexVar, 0)
                                    End If
                                    hexVar = game.Data.FindLibVar("maglevFreeAp", dataLib)
                                    hexVal = game.Data.MapObj(0).HexObj(xcor, ycor).GetHexLibVarValue(hexVar)
                                    If hexVal > 0 Then
                                        game.Data.MapObj(0).HexObj(xcor, ycor).SetHexLibVarValue(hexVar, 0)
                                    End If
                                    hexVar = game.Data.FindLibVar("radProtectPoints", dataLib)
                                    hexVal = game.Data.MapObj(0).HexObj(xcor, ycor).GetHexLibVarValue(hexVar)
                                    If hexVal > 0 Then
                                        game.Data.MapObj(0).HexObj(xcor, ycor).SetHexLibVarValue(hexVar, 0)
                                    End If
                                    hexVar = game.Data.FindLibVar("bunkerPoints", dataLib)
                                    hexVal = game.Data.MapObj(0).HexObj(xcor, ycor).GetHexLibVarValue(hexVar)
                                    If hexVal > 0 Then
                                        game.Data.MapObj(0).HexObj(xcor, ycor).SetHexLibVarValue(hexVar, 0)
                                    End If
                                    hexVar = game.Data.FindLibVar("portPoints", dataLib)
                                    hexVal = game.Data.MapObj(0).HexObj(xcor, ycor).GetHexLibVarValue(hexVar)
                                    If hexVal > 0 Then
                                        game.Data.MapObj(0).HexObj(xcor, ycor).SetHexLibVarValue(hexVar, 0)
                                    End If
                                End If
                            Next
                        Next
                    End If
                End If
            End If
        Next

        'Upkeep, construction and production per zone
        For zoneRow = 0 To game.Data.StringListObj(zoneList).Length
            zoneId = CInt(Val(game.Data.StringListObj(zoneList).Data(zoneRow, 0)))
            zoneName = game.Data.StringListObj(zoneList).Data(zoneRow, 7)
            locationId = CInt(Val(game.Data.StringListObj(zoneList).Data(zoneRow, 6)))
            loc = -1
            If locationId > 0 Then
                loc = game.HandyFunctionsObj.GetLocationByID(locationId)
                If loc > -1 Then
                    locRegime = game.Data.MapObj(0).HexObj(game.Data.LocObj(loc).X, game.Data.LocObj(loc).Y).Regime
                    If locRegime = -1 Then
                        loc = -1
                    End If
                End If
            End If
            If locationId > 0 And loc > -1 Then
                loc = game.HandyFunctionsObj.GetLocationByID(locationId)
                ' zoneCharVal is column 1 of zoneTypeList for the owning regime's id. The value 1
                ' selects the LIS move prediction here and, in super-phase 2, the logistics
                ' trajectory check for each asset.
                zoneCharVal = CInt(Val(game.Data.StringListObj(zoneTypeList).GetData(0, game.Data.RegimeObj(locRegime).id, 1)))
                If zoneId = dataId Or (dataId = -1 And locRegime = game.Data.Turn) Then
                    ' RedimTempValue and one move prediction from the zone location run once per
                    ' zone, before either super-phase, so all assets of the zone are evaluated
                    ' after the same prediction call.
                    game.HandyFunctionsObj.RedimTempValue(9999, Nothing)
                    If zoneCharVal = 1 Then
                        game.HandyFunctionsObj.MakeMovePredictionLIS(game.Data.LocObj(loc).X, game.Data.LocObj(loc).Y, 0, -1, True, False, False, 0, 999, False, False, False, -1)
                    Else
                        game.HandyFunctionsObj.MakeMovePrediction2(locRegime, 8, 0, 500, game.Data.LocObj(loc).X, game.Data.LocObj(loc).Y, 0, False, True, False, True, True, True, True, False, False, False, False, 0, False, True, False, False, -1, -1, -1, -1, 0, 39, -1, 0, False, False, False, False, False, 0, 1.0F, 0, 0, False, 0, -1)
                    End If
                    ' The zone's logistics keys are zeroed before its assets produce, so cost type
                    ' 3 output for these keys rebuilds them from 0 in this call. truckFreeAp
                    ' relies on this when later output is reduced by the amount already present.
                    game.Data.StringListObj(zoneKeyList).SetData2(0, zoneId, 1, "truckPoints", 2, 0, False)
                    game.Data.StringListObj(zoneKeyList).SetData2(0, zoneId, 1, "truckFreeAp", 2, 0, False)
                    game.Data.StringListObj(zoneKeyList).SetData2(0, zoneId, 1, "maglevPoints", 2, 0, False)
                    game.Data.StringListObj(zoneKeyList).SetData2(0, zoneId, 1, "maglevFreeAp", 2, 0, False)
                    game.Data.StringListObj(zoneKeyList).SetData2(0, zoneId, 1, "radTreatmentPoints", 2, 0, False)
                    ' occupationMode is floored at 0. The value 1 later zeroes private assets'
                    ' regime-key and item output in this zone.
                    occupationMode = Math.Max(0, CInt(Val(DrawMod.TGame.Data.StringListObj(zoneKeyList).GetData2(0, zoneId, 1, "occupationMode", 2))))
                    incomeTaxToUse = incomeTax
                    If occupationMode > 0 Then
                        incomeTaxToUse = 0
                    End If
                    ' publicProdPenalty is the zone's penalty percentage for public assets in
                    ' super-phase 2, clamped to 100 where it is applied. After all zones are done
                    ' it is copied to publicProdPenaltyApplied and reset to 0.
                    publicProdPenalty = Math.Max(0, CInt(Val(DrawMod.TGame.Data.StringListObj(zoneKeyList).GetData2(0, zoneId, 1, "publicProdPenalty", 2))))
                    game.ProcessingObj.AddPLog("Zone: " & zoneId.ToString() & ", " & zoneName)
                    ' Super-phase 1 handles upkeep and super-phase 2 handles construction and
                    ' production, each with fresh demand lists. Upkeep is paid for the whole zone
                    ' before any production demand is counted, so production sees only the stock
                    ' left after upkeep. An upkeep shortage affects production only through the
                    ' damage it causes.
                    For superPhase = 1 To 2
                        game.ProcessingObj.AddPLog("******SuperPhase: " & superPhase.ToString())
                        costList = New SimpleList()
                        costKeyList = New SimpleStringList()
                        ' Phase 1 only records demand: each asset's cost rows are summed by id as
                        ' weights into costList (items) or costKeyList (zone keys). Phase 2
                        ' compares the summed demand with the zone location's stock and the zone
                        ' key values, then lets each asset pay and produce at the resulting
                        ' percentage. Example: two assets needing 20 and 30 of an item with 25 in
                        ' stock both run at 50%.
                        For phase = 1 To 2
                            game.ProcessingObj.AddPLog("***Phase: " & phase.ToString())
                            If phase = 2 Then
                                ' The location's item list is created when missing, so the stock
                                ' lookups and the later payments and outputs have a list to work
                                ' on.
                                If IsNothing(game.Data.LocObj(loc).items) Then
                                    game.Data.LocObj(loc).items = New ItemList()
                                End If
                                ' For each demanded item, Data1 becomes the stock held and Data2
                                ' the supply percentage 100 * stock / demand, which may exceed
                                ' 100. Demand of 0 or less counts as fully supplied (100), and
                                ' positive demand with nothing in stock gives 0. Example: demand
                                ' 40 and stock 30 give 75, while stock 80 gives 200.
                                For k = 0 To costList.Counter
                                    tmp = game.Data.LocObj(loc).items.list.FindNr(costList.Id(k), -1, -1, -1, -1, -1)
                                    If tmp > -1 Then
                                        costList.Data1(k) = game.Data.LocObj(loc).items.list.Weight(tmp)
                                        If costList.Data1(k) > 0 Then
                                            If costList.Weight(k) <= 0 Then
                                                costList.Data2(k) = 100
                                            Else
                                                costList.Data2(k) = CInt(100 * costList.Data1(k) / costList.Weight(k))
                                            End If
                                        ElseIf costList.Weight(k) > 0 Then
                                            costList.Data1(k) = 0
                                            costList.Data2(k) = 0
                                        End If
                                    ElseIf costList.Weight(k) > 0 Then
                                        costList.Data1(k) = 0
                                        costList.Data2(k) = 0
                                    ElseIf costList.Weight(k) <= 0 Then
                                        costList.Data2(k) = 100
                                    End If
                                Next
                                ' Zone keys follow the same rule using the zone key value floored
                                ' at 0. With the key at 0, non-negative demand gives 0 and
                                ' negative demand gives 100.
                                For k = 0 To costKeyList.Counter
                                    tmp = Math.Max(0, CInt(Val(game.Data.StringListObj(zoneKeyList).GetData2(0, zoneId, 1, costKeyList.Id(k), 2))))
                                    If tmp > 0 Then
                                        costKeyList.Data1(k) = tmp
                                        If costKeyList.Weight(k) <= 0 Then
                                            costKeyList.Data2(k) = 100
                                        Else
                                            costKeyList.Data2(k) = CInt(100 * costKeyList.Data1(k) / costKeyList.Weight(k))
                                        End If
                                    ElseIf costKeyList.Weight(k) >= 0 Then
                                        costKeyList.Data1(k) = 0
                                        costKeyList.Data2(k) = 0
                                    ElseIf costKeyList.Weight(k) <= 0 Then
                                        costKeyList.Data2(k) = 100
                                    End If
                                Next
                                ' Writes each cost's demand, availability and supply percentage to
                                ' the processing log, for checking the shares used below.
                                game.ProcessingObj.AddPLog("TotalCosts:")
                                For k = 0 To costList.Counter
                                    game.ProcessingObj.AddPLog(costList.Id(k).ToString() & " = " & costList.Weight(k).ToString() & "x __ Available: " & costList.Data1(k).ToString() & "x ____ ModForItem: " & costList.Data2(k).ToString())
                                Next
                                For k = 0 To costKeyList.Counter
                                    game.ProcessingObj.AddPLog(costKeyList.Id(k) & " = " & costKeyList.Weight(k).ToString() & "x __ Available: " & costKeyList.Data1(k).ToString() & "x ____ ModForKey: " & costKeyList.Data2(k).ToString())
                                Next
                                game.ProcessingObj.AddPLog("-------")
                            End If
                            ' Assets are visited from the last row to the first. The order decides
                            ' who pays first, because every payment is capped by the stock still
                            ' left. When rounding up makes the shares add to more than the stock,
                            ' the rows visited first are served in full.
                            For idx = game.Data.StringListObj(assetList).Length To 0 Step -1
                                assetZone = CInt(Val(game.Data.StringListObj(assetList).Data(idx, 0)))
                                assetType = CInt(Val(game.Data.StringListObj(assetList).Data(idx, 1)))
                                publicAsset = CInt(Val(game.Data.StringListObj(assetTypeList).GetData(0, assetType, 5)))
                                ' With onlyPublic False the filter reduces to assetZone = zoneId.
                                If assetZone = zoneId And (Not onlyPublic Or onlyPublic And publicAsset = 0) Then
                                    assetId = CInt(Val(game.Data.StringListObj(assetList).Data(idx, 9)))
                                    assetLevel = CInt(Val(game.Data.StringListObj(assetTypeList).GetData(0, assetType, 2)))
                                    ' levelDivisor is asset type column 32 when the type list is
                                    ' that wide, and at least 1. It scales the city level in the
                                    ' downgrade check at the end of the loop.
                                    levelDivisor = 1
                                    If game.Data.StringListObj(assetTypeList).Width >= 32 Then
                                        levelDivisor = CInt(Val(game.Data.StringListObj(assetTypeList).GetData(0, assetType, 32)))
                                        If levelDivisor < 1 Then
                                            levelDivisor = 1
                                        End If
                                    End If
                                    xcor = CInt(Val(game.Data.StringListObj(assetList).Data(idx, 3)))
                                    ycor = CInt(Val(game.Data.StringListObj(assetList).Data(idx, 4)))
                                    production = CInt(Val(game.Data.StringListObj(assetList).Data(idx, 5)))
                                    damagePoints = CInt(Val(game.Data.StringListObj(assetList).Data(idx, 6)))
                                    startDamage = damagePoints
                                    underConstr = CInt(Val(game.Data.StringListObj(assetList).Data(idx, 8)))
                                    constrLevels = CInt(Val(game.Data.StringListObj(assetList).Data(idx, 7)))
                                    ' assetProdMod is assetList column 15 when present. A positive
                                    ' value is a percentage applied to costs, logistics needs,
                                    ' construction progress and output; 0 means no scaling.
                                    assetProdMod = 0
                                    If game.Data.StringListObj(assetList).Width >= 15 Then
                                        assetProdMod = CInt(Val(game.Data.StringListObj(assetList).Data(idx, 15)))
                                    End If
                                    assetTypeName = game.Data.StringListObj(assetTypeList).GetData(0, assetType, 1)
                                    publicAsset = CInt(Val(game.Data.StringListObj(assetTypeList).GetData(0, assetType, 5)))
                                    assetCategory = CInt(Val(game.Data.StringListObj(assetTypeList).GetData(0, assetType, 4)))
                                    miningCol = CInt(Val(game.Data.StringListObj(assetTypeList).GetData(0, assetType, 9)))
                                    ' Construction state: constrLevels is the number of 100-point
                                    ' levels still open and constrDamage the progress already made
                                    ' into the top one, so the work left is constrLevels * 100 -
                                    ' constrDamage. remainingPoints is the type's total
                                    ' (constrFactor * 100) minus that work, i.e. the points
                                    ' already built. maxIdealPoints is one turn's 100 points, or
                                    ' what is left on the last level.
                                    constrDamage = CInt(Val(game.Data.StringListObj(assetList).Data(idx, 12)))
                                    landMod = CInt(Val(game.Data.StringListObj(assetTypeList).GetData(0, assetType, 15)))
                                    constrFactor = CInt(Val(game.Data.StringListObj(assetTypeList).GetData(0, assetType, 13)))
                                    remainingPoints = constrFactor * 100 - (constrLevels * 100 - constrDamage)
                                    possibleIdealPoints = constrLevels * 100 - constrDamage
                                    maxIdealPoints = 100
                                    If constrLevels = 1 Then
                                        maxIdealPoints = 100 - constrDamage
                                    End If
                                    ' The landing location is the zone location, read again by
                                    ' zone id. Its coordinates decide later whether a finished
                                    ' asset away from it may found a new zone.
                                    landingLocId = CInt(Val(game.Data.StringListObj(zoneList).GetData(0, zoneId, 6)))
                                    landingLoc = -1
                                    landingX = -1
                                    landingY = -1
                                    If landingLocId > 0 Then
                                        landingLoc = game.HandyFunctionsObj.GetLocationByID(landingLocId)
                                        If landingLoc > -1 Then
                                            landingX = game.Data.LocObj(landingLoc).X
                                            landingY = game.Data.LocObj(landingLoc).Y
                                        End If
                                    End If
                                    ' logisticsMod stays 100 except in super-phase 2, for zones
                                    ' with zoneCharVal 1 and assets away from the zone location
                                    ' hex. The need is 50 points per asset level for private
                                    ' assets and 100 for public ones. It is scaled by assetProdMod
                                    ' and is 0 for types 561 to 569 and for private assets under
                                    ' construction. A private shortfall costs half the missing
                                    ' share: 30 of 100 points gives (30 + 100) / 2 = 65, while a
                                    ' public asset gets 30.
                                    logisticsMod = 100
                                    If (superPhase = 2 And zoneCharVal = 1) AndAlso Not (xcor = game.Data.LocObj(loc).X And ycor = game.Data.LocObj(loc).Y) Then
                                        tmp = game.ProcessingObj.LIS_GetLowestTotalHistoryTrajectory(xcor, ycor)
                                        tmp2 = Math.Max(1, CInt(Math.Floor(assetLevel / 1))) * 50
                                        If publicAsset > 0 Then
                                            tmp2 = Math.Max(1, CInt(Math.Floor(assetLevel / 1))) * 100
                                        End If
                                        If assetProdMod > 0 Then
                                            tmp2 = CInt(tmp2 * assetProdMod / 100)
                                        End If
                                        If assetType >= 561 And assetType <= 569 Then
                                            tmp2 = 0
                                        End If
                                        If publicAsset < 1 AndAlso underConstr > 0 Then
                                            tmp2 = 0
                                        End If
                                        If tmp < tmp2 Then
                                            If publicAsset < 1 Then
                                                logisticsMod = CInt((CInt(tmp / tmp2 * 100) + 100) / 2)
                                            Else
                                                logisticsMod = CInt(tmp / tmp2 * 100)
                                            End If
                                            If phase = 2 And production >= 0 Then
                                                Helper_AssetLog(assetId, "Asset needed " & tmp2.ToString() & " Logistical Points on trajectory.", False)
                                                Helper_AssetLog(assetId, "Only " & tmp.ToString() & " Logistical Points were available. Production -" & (100 - logisticsMod).ToString() & "%.", True)
                                            End If
                                        End If
                                        If logisticsMod = 100 AndAlso (phase = 2 And production >= 0) Then
                                            Helper_AssetLog(assetId, "Asset needed " & tmp2.ToString() & " Logistical Points and " & tmp.ToString() & " were present.", False)
                                        End If
                                    End If
                                    ' Phase 1 gathering runs only when costs are charged, that is
                                    ' when free is 0.
                                    If phase = 1 AndAlso free = 0 Then
                                        ' Upkeep demand is gathered in super-phase 1 for assets
                                        ' under construction or with production of -1 or more; an
                                        ' asset set to -2 adds none. An upkeep row of cost type 2
                                        ' adds an item need, cost type 3 a zone key need, and
                                        ' actionList gets one row per need.
                                        If superPhase = 1 AndAlso (underConstr > 0 Or production >= -1) Then
                                            For k = 0 To game.Data.StringListObj(upkeepList).Length
                                                If assetType = CInt(Val(game.Data.StringListObj(upkeepList).Data(k, 0))) Then
                                                    costType = CInt(Val(game.Data.StringListObj(upkeepList).Data(k, 1)))
                                                    If costType = 2 Then
                                                        itemType = CInt(Val(game.Data.StringListObj(upkeepList).Data(k, 2)))
                                                        amount = CInt(Val(game.Data.StringListObj(upkeepList).Data(k, 3)))
                                                        costList.AddWeight(itemType, amount, 0, 0, 0, 0, 0, True, False, False)
                                                        If free = 0 Then
                                                            game.Data.LocObj(loc).AddLog(203, itemType, 0, amount)
                                                        End If
                                                        game.ProcessingObj.AddPLog("UPKEEP Needs itemType:" & itemType.ToString() & " x" & amount.ToString())
                                                        game.Data.StringListObj(actionList).AddRowWithData(assetId.ToString(), (2).ToString(), (1).ToString(), itemType.ToString(), amount.ToString())
                                                    ElseIf costType = 3 Then
                                                        keyName = game.Data.StringListObj(upkeepList).Data(k, 2)
                                                        keyAmount = CInt(Val(game.Data.StringListObj(upkeepList).Data(k, 3)))
                                                        costKeyList.AddWeight(keyName, keyAmount, 0, 0, 0, 0, 0, True, False)
                                                        game.ProcessingObj.AddPLog("UPKEEP Needs ZoneKey:" & keyName & " x" & keyAmount.ToString())
                                                        game.Data.StringListObj(actionList).AddRowWithData(assetId.ToString(), (3).ToString(), (1).ToString(), keyName, keyAmount.ToString())
                                                    End If
                                                End If
                                            Next
                                        End If
                                        ' Super-phase 2 gathers construction costs only for public
                                        ' assets under construction, and production costs only for
                                        ' finished assets with a positive production.
                                        If superPhase = 2 Then
                                            If underConstr > 0 And publicAsset > 0 Then
                                                For k = 0 To game.Data.StringListObj(constrCostList).Length
                                                    If assetType = CInt(Val(game.Data.StringListObj(constrCostList).Data(k, 0))) Then
                                                        costType = CInt(Val(game.Data.StringListObj(constrCostList).Data(k, 1)))
                                                        If costType = 2 Then
                                                            itemType = CInt(Val(game.Data.StringListObj(constrCostList).Data(k, 2)))
                                                            amount = CInt(Val(game.Data.StringListObj(constrCostList).Data(k, 3)))
                                                            ' The construction item need is scaled by
                                                            ' logisticsMod first, and repairCost is taken from
                                                            ' that value before assetProdMod scales the need.
                                                            ' repairCost allows the amount per 100 points
                                                            ' already built plus one turn's share, minus what
                                                            ' holdList already holds for the asset. Example:
                                                            ' amount 10, remainingPoints 100, maxIdealPoints 100
                                                            ' and 15 held give ceil(10 * 200 / 100) - 15 = 5.
                                                            If logisticsMod < 100 Then
                                                                amount = CInt(Math.Ceiling(amount * logisticsMod / 100))
                                                            End If
                                                            repairCost = CInt(Math.Ceiling(amount * (remainingPoints + maxIdealPoints) / 100))
                                                            If assetProdMod > 0 Then
                                                                amount = CInt(Math.Ceiling(amount * assetProdMod / 100))
                                                            End If
                                                            holdLimit = CInt(Val(game.Data.StringListObj(holdList).GetData3(0, assetId, 1, 1, 2, itemType, 3)))
                                                            repairCost = Math.Max(0, repairCost - holdLimit)
                                                            If amount > repairCost Then
                                                                amount = repairCost
                                                            End If
                                                            costList.AddWeight(itemType, amount, 0, 0, 0, 0, 0, True, False, False)
                                                            If free = 0 Then
                                                                game.Data.LocObj(loc).AddLog(203, itemType, 0, amount)
                                                            End If
                                                            game.ProcessingObj.AddPLog("CONSTR Needs itemType:" & itemType.ToString() & " x" & amount.ToString())
                                                            game.Data.StringListObj(actionList).AddRowWithData(assetId.ToString(), (2).ToString(), (5).ToString(), itemType.ToString(), amount.ToString())
                                                        ElseIf costType = 3 Then
                                                            keyName = game.Data.StringListObj(constrCostList).Data(k, 2)
                                                            keyAmount = CInt(Val(game.Data.StringListObj(constrCostList).Data(k, 3)))
                                                            If logisticsMod < 100 Then
                                                                keyAmount = CInt(Math.Ceiling(keyAmount * logisticsMod / 100))
                                                            End If
                                                            repairCost2 = CInt(Math.Ceiling(keyAmount * (remainingPoints + maxIdealPoints) / 100))
                                                            If assetProdMod > 0 Then
                                                                keyAmount = CInt(Math.Ceiling(keyAmount * assetProdMod / 100))
                                                            End If
                                                            holdLimit2 = CInt(Val(game.Data.StringListObj(holdList).GetData3(0, assetId, 1, 2, 2, keyName, 3)))
                                                            repairCost2 = Math.Max(0, repairCost2 - holdLimit2)
                                                            If keyAmount > repairCost2 Then
                                                                keyAmount = repairCost2
                                                            End If
                                                            costKeyList.AddWeight(keyName, keyAmount, 0, 0, 0, 0, 0, True, False)
                                                            game.ProcessingObj.AddPLog("CONSTR Needs ZoneKey:" & keyName & " x" & keyAmount.ToString())
                                                            game.Data.StringListObj(actionList).AddRowWithData(assetId.ToString(), (3).ToString(), (5).ToString(), keyName, keyAmount.ToString())
                                                        End If
                                                    End If
                                                Next
                                            End If
                                            ' Production cost rows must match both the asset type
                                            ' (column 0) and the production (column 1).
                                            If underConstr < 1 And production > 0 Then
                                                For k = 0 To game.Data.StringListObj(prodCostList).Length
                                                    If production = CInt(Val(game.Data.StringListObj(prodCostList).Data(k, 1))) AndAlso assetType = CInt(Val(game.Data.StringListObj(prodCostList).Data(k, 0))) Then
                                                        costType = CInt(Val(game.Data.StringListObj(prodCostList).Data(k, 2)))
                                                        If costType = 2 Then
                                                            prodType = CInt(Val(game.Data.StringListObj(productionList).GetData(0, production, 5)))
                                                            itemType = CInt(Val(game.Data.StringListObj(prodCostList).Data(k, 3)))
                                                            amount = CInt(Val(game.Data.StringListObj(prodCostList).Data(k, 4)))
                                                            ' Item costs are scaled by logistics and
                                                            ' assetProdMod, rounding up. Item 5 for types 11 and
                                                            ' 12 is reduced by freeWater (not below 0) and then
                                                            ' scaled by waterCostMod; item 15 for type 14 is cut
                                                            ' by half the envModifier percentage. Example: need
                                                            ' 500 water, freeWater 480 and waterCostMod 112 give
                                                            ' CInt(20 * 1.12) = 22. The same sequence is
                                                            ' repeated when the percentage is checked and when
                                                            ' payment is taken, and all three copies must stay
                                                            ' in step.
                                                            If logisticsMod < 100 Then
                                                                amount = CInt(Math.Ceiling(amount * logisticsMod / 100))
                                                            End If
                                                            If assetProdMod > 0 Then
                                                                amount = CInt(Math.Ceiling(amount * assetProdMod / 100))
                                                            End If
                                                            If itemType = 5 AndAlso (prodType = 11 Or prodType = 12) Then
                                                                If freeWater(idx) > 0 Then
                                                                    amount -= freeWater(idx)
                                                                    If amount < 0 Then
                                                                        amount = 0
                                                                    End If
                                                                End If
                                                                amount = CInt(amount * waterCostMod(idx) / 100)
                                                            End If
                                                            If itemType = 15 AndAlso prodType = 14 Then
                                                                tmp = CInt(amount * 0.5 * envModifier(idx) / 100)
                                                                If tmp > 0 Then
                                                                    amount -= tmp
                                                                End If
                                                            End If
                                                            costList.AddWeight(itemType, amount, 0, 0, 0, 0, 0, True, False, False)
                                                            If free = 0 Then
                                                                game.Data.LocObj(loc).AddLog(203, itemType, 0, amount)
                                                            End If
                                                            game.ProcessingObj.AddPLog("PROD Needs itemType:" & itemType.ToString() & " x" & amount.ToString())
                                                            game.Data.StringListObj(actionList).AddRowWithData(assetId.ToString(), (2).ToString(), (3).ToString(), itemType.ToString(), amount.ToString())
                                                        ElseIf costType = 3 Then
                                                            keyName = game.Data.StringListObj(prodCostList).Data(k, 3)
                                                            keyAmount = CInt(Val(game.Data.StringListObj(prodCostList).Data(k, 4)))
                                                            If logisticsMod < 100 Then
                                                                keyAmount = CInt(Math.Ceiling(keyAmount * logisticsMod / 100))
                                                            End If
                                                            If assetProdMod > 0 Then
                                                                keyAmount = CInt(Math.Ceiling(keyAmount * assetProdMod / 100))
                                                            End If
                                                            costKeyList.AddWeight(keyName, keyAmount, 0, 0, 0, 0, 0, True, False)
                                                            game.ProcessingObj.AddPLog("PROD Needs ZoneKey:" & keyName & " x" & keyAmount.ToString())
                                                            game.Data.StringListObj(actionList).AddRowWithData(assetId.ToString(), (3).ToString(), (3).ToString(), keyName, keyAmount.ToString())
                                                        End If
                                                    End If
                                                Next
                                            End If
                                        End If
                                    End If
                                    ' Phase 2 starts each asset at prodPct 100 and lowers it to
                                    ' the worst supply percentage among its cost lines that need
                                    ' more than 0. Because it only ever takes a minimum,
                                    ' oversupply (Data2 above 100) never raises it. A zone key
                                    ' cost that phase 1 did not record sets it straight to 0.
                                    If phase = 2 Then
                                        prodPct = 100
                                        If free = 0 Then
                                            If superPhase = 1 Then
                                                If underConstr > 0 Or production >= -1 Then
                                                    For k = 0 To game.Data.StringListObj(upkeepList).Length
                                                        If assetType = CInt(Val(game.Data.StringListObj(upkeepList).Data(k, 0))) Then
                                                            costType = CInt(Val(game.Data.StringListObj(upkeepList).Data(k, 1)))
                                                            If costType = 2 Then
                                                                itemType = CInt(Val(game.Data.StringListObj(upkeepList).Data(k, 2)))
                                                                amount = CInt(Val(game.Data.StringListObj(upkeepList).Data(k, 3)))
                                                                ' Upkeep item lines read the item's supply
                                                                ' percentage from costList. Each check also adds a
                                                                ' 21-coded actionList row carrying that percentage.
                                                                tmp = costList.FindNr(itemType, -1, -1, -1, -1, -1)
                                                                If costList.Data2(tmp) < prodPct And amount > 0 Then
                                                                    prodPct = costList.Data2(tmp)
                                                                End If
                                                                game.Data.StringListObj(actionList).AddRowWithData(assetId.ToString(), (2).ToString(), (21).ToString(), itemType.ToString(), costList.Data2(tmp).ToString())
                                                            ElseIf costType = 3 Then
                                                                keyName = game.Data.StringListObj(upkeepList).Data(k, 2)
                                                                keyAmount = CInt(Val(game.Data.StringListObj(upkeepList).Data(k, 3)))
                                                                tmp = costKeyList.FindNr(keyName, -1, -1, -1, -1, -1)
                                                                If tmp > -1 Then
                                                                    If costKeyList.Data2(tmp) < prodPct And keyAmount > 0 Then
                                                                        prodPct = costKeyList.Data2(tmp)
                                                                    End If
                                                                    game.Data.StringListObj(actionList).AddRowWithData(assetId.ToString(), (3).ToString(), (21).ToString(), keyName, costKeyList.Data2(tmp).ToString())
                                                                Else
                                                                    prodPct = 0
                                                                    game.Data.StringListObj(actionList).AddRowWithData(assetId.ToString(), (3).ToString(), (21).ToString(), keyName, (0).ToString())
                                                                End If
                                                            End If
                                                        End If
                                                    Next
                                                    ' A prodPct of 0 after the upkeep checks is logged
                                                    ' as unpaid upkeep. An asset set to production -2
                                                    ' skips the checks and is forced to 0 as closing
                                                    ' down.
                                                    If prodPct = 0 Then
                                                        Helper_AssetLog(assetId, "Could not pay upkeep costs", True)
                                                    End If
                                                ElseIf production = -2 Then
                                                    prodPct = 0
                                                    Helper_AssetLog(assetId, "Asset set to closing down.", True)
                                                End If
                                            End If
                                            ' Production checks repeat the phase 1 cost
                                            ' adjustments exactly, and an item that costList does
                                            ' not hold sets prodPct to 0.
                                            If superPhase = 2 Then
                                                If underConstr < 1 And production > 0 Then
                                                    For k = 0 To game.Data.StringListObj(prodCostList).Length
                                                        If production = CInt(Val(game.Data.StringListObj(prodCostList).Data(k, 1))) AndAlso assetType = CInt(Val(game.Data.StringListObj(prodCostList).Data(k, 0))) Then
                                                            costType = CInt(Val(game.Data.StringListObj(prodCostList).Data(k, 2)))
                                                            If costType = 2 Then
                                                                prodType = CInt(Val(game.Data.StringListObj(productionList).GetData(0, production, 5)))
                                                                itemType = CInt(Val(game.Data.StringListObj(prodCostList).Data(k, 3)))
                                                                amount = CInt(Val(game.Data.StringListObj(prodCostList).Data(k, 4)))
                                                                If logisticsMod < 100 Then
                                                                    amount = CInt(Math.Ceiling(amount * logisticsMod / 100))
                                                                End If
                                                                If assetProdMod > 0 Then
                                                                    amount = CInt(Math.Ceiling(amount * assetProdMod / 100))
                                                                End If
                                                                If itemType = 5 AndAlso (prodType = 11 Or prodType = 12) Then
                                                                    If freeWater(idx) > 0 Then
                                                                        amount -= freeWater(idx)
                                                                        If amount < 0 Then
                                                                            amount = 0
                                                                        End If
                                                                    End If
                                                                    amount = CInt(amount * waterCostMod(idx) / 100)
                                                                End If
                                                                If itemType = 15 AndAlso prodType = 14 Then
                                                                    tmp = CInt(amount * 0.5 * envModifier(idx) / 100)
                                                                    If tmp > 0 Then
                                                                        Helper_AssetLog(assetId, "Good temperature energy rebate -" & tmp.ToString() & " Energy consumed", 2)
                                                                    End If
                                                                    If tmp > 0 Then
                                                                        amount -= tmp
                                                                    End If
                                                                End If
                                                                tmp = costList.FindNr(itemType, -1, -1, -1, -1, -1)
                                                                If tmp >= 0 Then
                                                                    If costList.Data2(tmp) < prodPct And amount > 0 Then
                                                                        prodPct = costList.Data2(tmp)
                                                                    End If
                                                                    game.Data.StringListObj(actionList).AddRowWithData(assetId.ToString(), (2).ToString(), (23).ToString(), itemType.ToString(), costList.Data2(tmp).ToString())
                                                                Else
                                                                    prodPct = 0
                                                                    game.Data.StringListObj(actionList).AddRowWithData(assetId.ToString(), (2).ToString(), (23).ToString(), itemType.ToString(), (0).ToString())
                                                                End If
                                                            ElseIf costType = 3 Then
                                                                keyName = game.Data.StringListObj(prodCostList).Data(k, 3)
                                                                keyAmount = CInt(Val(game.Data.StringListObj(prodCostList).Data(k, 4)))
                                                                If logisticsMod < 100 Then
                                                                    keyAmount = CInt(Math.Ceiling(keyAmount * logisticsMod / 100))
                                                                End If
                                                                If assetProdMod > 0 Then
                                                                    keyAmount = CInt(Math.Ceiling(keyAmount * assetProdMod / 100))
                                                                End If
                                                                tmp = costKeyList.FindNr(keyName, -1, -1, -1, -1, -1)
                                                                If tmp > -1 Then
                                                                    If costKeyList.Data2(tmp) < prodPct And keyAmount > 0 Then
                                                                        prodPct = costKeyList.Data2(tmp)
                                                                    End If
                                                                    game.Data.StringListObj(actionList).AddRowWithData(assetId.ToString(), (3).ToString(), (23).ToString(), keyName, costKeyList.Data2(tmp).ToString())
                                                                Else
                                                                    prodPct = 0
                                                                    game.Data.StringListObj(actionList).AddRowWithData(assetId.ToString(), (3).ToString(), (23).ToString(), keyName, (0).ToString())
                                                                End If
                                                            End If
                                                        End If
                                                    Next
                                                    If prodPct = 0 Then
                                                        Helper_AssetLog(assetId, "Could not pay production costs", True)
                                                    End If
                                                End If
                                                ' Construction checks recompute each capped amount
                                                ' as in phase 1. A line whose cap has dropped to 0
                                                ' because holdList is already full cannot lower
                                                ' prodPct.
                                                If underConstr > 0 And publicAsset > 0 Then
                                                    For k = 0 To game.Data.StringListObj(constrCostList).Length
                                                        If assetType = CInt(Val(game.Data.StringListObj(constrCostList).Data(k, 0))) Then
                                                            costType = CInt(Val(game.Data.StringListObj(constrCostList).Data(k, 1)))
                                                            If costType = 2 Then
                                                                itemType = CInt(Val(game.Data.StringListObj(constrCostList).Data(k, 2)))
                                                                amount = CInt(Val(game.Data.StringListObj(constrCostList).Data(k, 3)))
                                                                If logisticsMod < 100 Then
                                                                    amount = CInt(Math.Ceiling(amount * logisticsMod / 100))
                                                                End If
                                                                repairCost3 = CInt(Math.Ceiling(amount * (remainingPoints + maxIdealPoints) / 100))
                                                                If assetProdMod > 0 Then
                                                                    amount = CInt(Math.Ceiling(amount * assetProdMod / 100))
                                                                End If
                                                                holdLimit3 = CInt(Val(game.Data.StringListObj(holdList).GetData3(0, assetId, 1, 1, 2, itemType, 3)))
                                                                repairCost3 = Math.Max(0, repairCost3 - holdLimit3)
                                                                If amount > repairCost3 Then
                                                                    amount = repairCost3
                                                                End If
                                                                tmp = costList.FindNr(itemType, -1, -1, -1, -1, -1)
                                                                If costList.Data2(tmp) < prodPct And amount > 0 Then
                                                                    prodPct = costList.Data2(tmp)
                                                                End If
                                                                game.Data.StringListObj(actionList).AddRowWithData(assetId.ToString(), (2).ToString(), (25).ToString(), itemType.ToString(), costList.Data2(tmp).ToString())
                                                            ElseIf costType = 3 Then
                                                                keyName = game.Data.StringListObj(constrCostList).Data(k, 2)
                                                                keyAmount = CInt(Val(game.Data.StringListObj(constrCostList).Data(k, 3)))
                                                                If logisticsMod < 100 Then
                                                                    keyAmount = CInt(Math.Ceiling(keyAmount * logisticsMod / 100))
                                                                End If
                                                                repairCost4 = CInt(Math.Ceiling(keyAmount * (remainingPoints + maxIdealPoints) / 100))
                                                                If assetProdMod > 0 Then
                                                                    keyAmount = CInt(Math.Ceiling(keyAmount * assetProdMod / 100))
                                                                End If
                                                                holdLimit4 = CInt(Val(game.Data.StringListObj(holdList).GetData3(0, assetId, 1, 2, 2, keyName, 3)))
                                                                repairCost4 = Math.Max(0, repairCost4 - holdLimit4)
                                                                If keyAmount > repairCost4 Then
                                                                    keyAmount = repairCost4
                                                                End If
                                                                tmp = costKeyList.FindNr(keyName, -1, -1, -1, -1, -1)
                                                                If tmp > -1 Then
                                                                    If costKeyList.Data2(tmp) < prodPct And keyAmount > 0 Then
                                                                        prodPct = costKeyList.Data2(tmp)
                                                                    End If
                                                                    tmp2 = costKeyList.Data2(tmp)
                                                                    game.Data.StringListObj(actionList).AddRowWithData(assetId.ToString(), (3).ToString(), (25).ToString(), keyName, tmp2.ToString())
                                                                Else
                                                                    prodPct = 0
                                                                    game.Data.StringListObj(actionList).AddRowWithData(assetId.ToString(), (3).ToString(), (25).ToString(), keyName, (0).ToString())
                                                                End If
                                                            End If
                                                        End If
                                                    Next
                                                    If prodPct = 0 Then
                                                        Helper_AssetLog(assetId, "Could not pay construction costs", True)
                                                    End If
                                                End If
                                            End If
                                        End If
                                        ' Payment pass. Each payment is the adjusted need times
                                        ' prodPct / 100, rounded up, then capped by what the stock
                                        ' or zone key still holds, so a rounded-up share cannot
                                        ' take more than is there.
                                        game.ProcessingObj.AddPLog("PRODMOD = " & prodPct.ToString())
                                        If free = 0 Then
                                            ' Upkeep is paid only when prodPct is above 0. The
                                            ' percentage reached is then stored in assetList
                                            ' column 13 (at most 100), and a closing asset
                                            ' (production -2) stores 0.
                                            If superPhase = 1 Then
                                                If (underConstr > 0 Or production >= -1) And prodPct > 0 Then
                                                    For k = 0 To game.Data.StringListObj(upkeepList).Length
                                                        If assetType = CInt(Val(game.Data.StringListObj(upkeepList).Data(k, 0))) Then
                                                            costType = CInt(Val(game.Data.StringListObj(upkeepList).Data(k, 1)))
                                                            If costType = 2 Then
                                                                itemType = CInt(Val(game.Data.StringListObj(upkeepList).Data(k, 2)))
                                                                amount = CInt(Val(game.Data.StringListObj(upkeepList).Data(k, 3)))
                                                                ' Example: an upkeep need of 7 at prodPct 50 takes
                                                                ' ceil(3.5) = 4 items, or less if fewer are left in
                                                                ' the location.
                                                                amount = CInt(Math.Ceiling(amount * prodPct / 100))
                                                                tmp = game.Data.LocObj(loc).items.list.FindWeight(itemType, -1, -1, -1, -1, -1)
                                                                If amount > tmp Then
                                                                    amount = tmp
                                                                End If
                                                                game.Data.LocObj(loc).items.list.RemoveWeight(itemType, amount, 0, 0, 0, 0, 0, True, False, True)
                                                                game.ProcessingObj.AddPLog("UPKEEP Consumed itemType:" & itemType.ToString() & " x" & amount.ToString())
                                                                itemName = game.Data.StringListObj(itemTypeList).GetData(0, itemType, 1)
                                                                If free = 0 Then
                                                                    game.Data.LocObj(loc).AddLog(103, itemType, 0, amount)
                                                                End If
                                                                Helper_AssetLog(assetId, "Paid " & amount.ToString() & " " & itemName & " for upkeep", False)
                                                                game.Data.StringListObj(actionList).AddRowWithData(assetId.ToString(), (2).ToString(), (2).ToString(), itemType.ToString(), amount.ToString())
                                                            ElseIf costType = 3 Then
                                                                ' Zone key payments subtract from the zone key list
                                                                ' directly, floored at 0. The log shows the display
                                                                ' name from keyNameList column 1 when a row matches
                                                                ' the key.
                                                                keyName = game.Data.StringListObj(upkeepList).Data(k, 2)
                                                                keyAmount = CInt(Val(game.Data.StringListObj(upkeepList).Data(k, 3)))
                                                                keyAmount = CInt(Math.Ceiling(keyAmount * prodPct / 100))
                                                                tmp = Math.Max(0, CInt(Val(game.Data.StringListObj(zoneKeyList).GetData2(0, zoneId, 1, keyName, 2))))
                                                                If keyAmount > tmp Then
                                                                    keyAmount = tmp
                                                                End If
                                                                tmp = Math.Max(0, tmp - keyAmount)
                                                                game.Data.StringListObj(zoneKeyList).SetData2(0, zoneId, 1, keyName, 2, tmp, True)
                                                                game.ProcessingObj.AddPLog("UPKEEP Consumed ZoneKey:" & keyName & " x" & keyAmount.ToString())
                                                                keyLabel = keyName
                                                                If keyNameList > -1 Then
                                                                    keyRow = game.Data.StringListObj(keyNameList).FindRow(0, keyLabel)
                                                                    If keyRow > -1 Then
                                                                        keyLabel = game.Data.StringListObj(keyNameList).Data(keyRow, 1)
                                                                    End If
                                                                End If
                                                                Helper_AssetLog(assetId, "Paid " & keyAmount.ToString() & " " & keyLabel & " for upkeep", False)
                                                                game.Data.StringListObj(actionList).AddRowWithData(assetId.ToString(), (3).ToString(), (2).ToString(), keyName, keyAmount.ToString())
                                                            End If
                                                        End If
                                                    Next
                                                End If
                                                ' The log line sorts the result into nothing paid, a
                                                ' partial percentage or everything paid; the flag
                                                ' argument differs between them.
                                                If prodPct < 1 Then
                                                    Helper_AssetLog(assetId, "Paid NO upkeep costs.", True)
                                                ElseIf prodPct > 0 And prodPct < 100 Then
                                                    Helper_AssetLog(assetId, "Paid only for " & prodPct.ToString() & "% of upkeep costs.", True)
                                                Else
                                                    Helper_AssetLog(assetId, "Paid all upkeep costs.", False)
                                                End If
                                                If production = -2 Then
                                                    prodPct = 0
                                                End If
                                                game.Data.StringListObj(assetList).SetData(9, assetId, 13, Math.Min(100, prodPct), False)
                                            End If
                                            ' Production costs are paid only with prodPct above 0.
                                            ' The water and energy adjustments are applied again
                                            ' in the same order as when demand was counted, and
                                            ' water changes are also logged here.
                                            If superPhase = 2 And prodPct > 0 Then
                                                If underConstr < 1 And production > 0 Then
                                                    For k = 0 To game.Data.StringListObj(prodCostList).Length
                                                        If production = CInt(Val(game.Data.StringListObj(prodCostList).Data(k, 1))) AndAlso assetType = CInt(Val(game.Data.StringListObj(prodCostList).Data(k, 0))) Then
                                                            costType = CInt(Val(game.Data.StringListObj(prodCostList).Data(k, 2)))
                                                            If costType = 2 Then
                                                                itemType = CInt(Val(game.Data.StringListObj(prodCostList).Data(k, 3)))
                                                                amount = CInt(Val(game.Data.StringListObj(prodCostList).Data(k, 4)))
                                                                If logisticsMod < 100 Then
                                                                    amount = CInt(Math.Ceiling(amount * logisticsMod / 100))
                                                                End If
                                                                If assetProdMod > 0 Then
                                                                    amount = CInt(Math.Ceiling(amount * assetProdMod / 100))
                                                                End If
                                                                prodType = CInt(Val(game.Data.StringListObj(productionList).GetData(0, production, 5)))
                                                                If itemType = 5 AndAlso (prodType = 11 Or prodType = 12) Then
                                                                    If waterCostMod(idx) < 100 Then
                                                                        Helper_AssetLog(assetId, "Less water needed: " & (waterCostMod(idx) - 100).ToString() & "% water cost.", 2)
                                                                    End If
                                                                    If waterCostMod(idx) > 100 Then
                                                                        Helper_AssetLog(assetId, "More water needed: " & (waterCostMod(idx) - 100).ToString() & "% water cost.", 2)
                                                                    End If
                                                                    If freeWater(idx) > 0 Then
                                                                        Helper_AssetLog(assetId, "Freely available: " & freeWater(idx).ToString() & "x Water.", 2)
                                                                    End If
                                                                    If freeWater(idx) > 0 Then
                                                                        amount -= freeWater(idx)
                                                                        If amount < 0 Then
                                                                            amount = 0
                                                                        End If
                                                                    End If
                                                                    amount = CInt(amount * waterCostMod(idx) / 100)
                                                                End If
                                                                If itemType = 15 AndAlso prodType = 14 Then
                                                                    tmp = CInt(amount * 0.5 * envModifier(idx) / 100)
                                                                    If tmp > 0 Then
                                                                        amount -= tmp
                                                                    End If
                                                                End If
                                                                ' Example: an adjusted need of 22 at prodPct 75
                                                                ' takes ceil(16.5) = 17 water, or less if the stock
                                                                ' holds less.
                                                                amount = CInt(Math.Ceiling(amount * prodPct / 100))
                                                                tmp = game.Data.LocObj(loc).items.list.FindWeight(itemType, -1, -1, -1, -1, -1)
                                                                If amount > tmp Then
                                                                    amount = tmp
                                                                End If
                                                                game.Data.LocObj(loc).items.list.RemoveWeight(itemType, amount, 0, 0, 0, 0, 0, True, False, True)
                                                                game.ProcessingObj.AddPLog("PROD Consumed itemType:" & itemType.ToString() & " x" & amount.ToString())
                                                                itemName = game.Data.StringListObj(itemTypeList).GetData(0, itemType, 1)
                                                                Helper_AssetLog(assetId, "Paid " & amount.ToString() & " " & itemName & " for production", False)
                                                                If free = 0 Then
                                                                    game.Data.LocObj(loc).AddLog(103, itemType, 0, amount)
                                                                End If
                                                                game.Data.StringListObj(actionList).AddRowWithData(assetId.ToString(), (2).ToString(), (4).ToString(), itemType.ToString(), amount.ToString())
                                                            ElseIf costType = 3 Then
                                                                keyName = game.Data.StringListObj(prodCostList).Data(k, 3)
                                                                keyAmount = CInt(Val(game.Data.StringListObj(prodCostList).Data(k, 4)))
                                                                If logisticsMod < 100 Then
                                                                    keyAmount = CInt(Math.Ceiling(keyAmount * logisticsMod / 100))
                                                                End If
                                                                If assetProdMod > 0 Then
                                                                    keyAmount = CInt(Math.Ceiling(keyAmount * assetProdMod / 100))
                                                                End If
                                                                keyAmount = CInt(Math.Ceiling(keyAmount * prodPct / 100))
                                                                tmp = Math.Max(0, CInt(Val(game.Data.StringListObj(zoneKeyList).GetData2(0, zoneId, 1, keyName, 2))))
                                                                If keyAmount > tmp Then
                                                                    keyAmount = tmp
                                                                End If
                                                                tmp = Math.Max(0, tmp - keyAmount)
                                                                game.Data.StringListObj(zoneKeyList).SetData2(0, zoneId, 1, keyName, 2, tmp, True)
                                                                game.ProcessingObj.AddPLog("PROD Consumed ZoneKey:" & keyName & " x" & keyAmount.ToString())
                                                                keyLabel = keyName
                                                                If keyNameList > -1 Then
                                                                    keyRow = game.Data.StringListObj(keyNameList).FindRow(0, keyLabel)
                                                                    If keyRow > -1 Then
                                                                        keyLabel = game.Data.StringListObj(keyNameList).Data(keyRow, 1)
                                                                    End If
                                                                End If
                                                                Helper_AssetLog(assetId, "Paid " & keyAmount.ToString() & " " & keyLabel & " for production", False)
                                                                game.Data.StringListObj(actionList).AddRowWithData(assetId.ToString(), (3).ToString(), (4).ToString(), keyName, keyAmount.ToString())
                                                            End If
                                                        End If
                                                    Next
                                                    If prodPct > 0 And prodPct < 100 Then
                                                        Helper_AssetLog(assetId, "Paid only for " & prodPct.ToString() & "% of production costs.", True)
                                                    Else
                                                        Helper_AssetLog(assetId, "Paid all production costs.", False)
                                                    End If
                                                End If
                                                ' Construction payments are also added to the
                                                ' asset's holdList total, under type 1 for items and
                                                ' type 2 for keys. That running total caps later
                                                ' construction needs, and it is dropped once
                                                ' construction ends or the asset is gone.
                                                If underConstr > 0 And publicAsset > 0 Then
                                                    For k = 0 To game.Data.StringListObj(constrCostList).Length
                                                        If assetType = CInt(Val(game.Data.StringListObj(constrCostList).Data(k, 0))) Then
                                                            costType = CInt(Val(game.Data.StringListObj(constrCostList).Data(k, 1)))
                                                            If costType = 2 Then
                                                                itemType = CInt(Val(game.Data.StringListObj(constrCostList).Data(k, 2)))
                                                                amount = CInt(Val(game.Data.StringListObj(constrCostList).Data(k, 3)))
                                                                If logisticsMod < 100 Then
                                                                    amount = CInt(Math.Ceiling(amount * logisticsMod / 100))
                                                                End If
                                                                repairCost5 = CInt(Math.Ceiling(amount * (remainingPoints + maxIdealPoints) / 100))
                                                                If assetProdMod > 0 Then
                                                                    amount = CInt(Math.Ceiling(amount * assetProdMod / 100))
                                                                End If
                                                                holdLimit5 = CInt(Val(game.Data.StringListObj(holdList).GetData3(0, assetId, 1, 1, 2, itemType, 3)))
                                                                repairCost5 = Math.Max(0, repairCost5 - holdLimit5)
                                                                If amount > repairCost5 Then
                                                                    amount = repairCost5
                                                                End If
                                                                amount = CInt(Math.Ceiling(amount * prodPct / 100))
                                                                tmp = game.Data.LocObj(loc).items.list.FindWeight(itemType, -1, -1, -1, -1, -1)
                                                                If amount > tmp Then
                                                                    amount = tmp
                                                                End If
                                                                game.Data.LocObj(loc).items.list.RemoveWeight(itemType, amount, 0, 0, 0, 0, 0, True, False, True)
                                                                ' Adds the amount just paid to the held total for
                                                                ' this asset and item, so the next turn's cap is
                                                                ' lower by that amount.
                                                                tmp2 = CInt(Val(game.Data.StringListObj(holdList).GetData3(0, assetId, 1, 1, 2, itemType, 3)))
                                                                tmp2 += amount
                                                                game.Data.StringListObj(holdList).SetData3(0, assetId, 1, 1, 2, itemType, 3, tmp2, True)
                                                                game.ProcessingObj.AddPLog("CONSTR Consumed itemType:" & itemType.ToString() & " x" & amount.ToString())
                                                                itemName = game.Data.StringListObj(itemTypeList).GetData(0, itemType, 1)
                                                                Helper_AssetLog(assetId, "Paid " & amount.ToString() & " " & itemName & " for construction", False)
                                                                If free = 0 Then
                                                                    game.Data.LocObj(loc).AddLog(103, itemType, 0, amount)
                                                                End If
                                                                game.Data.StringListObj(actionList).AddRowWithData(assetId.ToString(), (2).ToString(), (6).ToString(), itemType.ToString(), amount.ToString())
                                                            ElseIf costType = 3 Then
                                                                keyName = game.Data.StringListObj(constrCostList).Data(k, 2)
                                                                keyAmount = CInt(Val(game.Data.StringListObj(constrCostList).Data(k, 3)))
                                                                If logisticsMod < 100 Then
                                                                    keyAmount = CInt(Math.Ceiling(keyAmount * logisticsMod / 100))
                                                                End If
                                                                repairCost6 = CInt(Math.Ceiling(keyAmount * (remainingPoints + maxIdealPoints) / 100))
                                                                If assetProdMod > 0 Then
                                                                    keyAmount = CInt(Math.Ceiling(keyAmount * assetProdMod / 100))
                                                                End If
                                                                holdLimit6 = CInt(Val(game.Data.StringListObj(holdList).GetData3(0, assetId, 1, 2, 2, keyName, 3)))
                                                                repairCost6 = Math.Max(0, repairCost6 - holdLimit6)
                                                                If keyAmount > repairCost6 Then
                                                                    keyAmount = repairCost6
                                                                End If
                                                                keyAmount = CInt(Math.Ceiling(keyAmount * prodPct / 100))
                                                                tmp = Math.Max(0, CInt(Val(game.Data.StringListObj(zoneKeyList).GetData2(0, zoneId, 1, keyName, 2))))
                                                                If keyAmount > tmp Then
                                                                    keyAmount = tmp
                                                                End If
                                                                tmp = Math.Max(0, tmp - keyAmount)
                                                                game.Data.StringListObj(zoneKeyList).SetData2(0, zoneId, 1, keyName, 2, tmp, True)
                                                                tmp2 = CInt(Val(game.Data.StringListObj(holdList).GetData3(0, assetId, 1, 2, 2, keyName, 3)))
                                                                tmp2 += keyAmount
                                                                game.Data.StringListObj(holdList).SetData3(0, assetId, 1, 2, 2, keyName, 3, tmp2, True)
                                                                game.ProcessingObj.AddPLog("CONSTR Consumed ZoneKey:" & keyName & " x" & keyAmount.ToString())
                                                                keyLabel = keyName
                                                                If keyNameList > -1 Then
                                                                    keyRow = game.Data.StringListObj(keyNameList).FindRow(0, keyLabel)
                                                                    If keyRow > -1 Then
                                                                        keyLabel = game.Data.StringListObj(keyNameList).Data(keyRow, 1)
                                                                    End If
                                                                End If
                                                                Helper_AssetLog(assetId, "Paid " & keyAmount.ToString() & " " & keyLabel & " for construction", False)
                                                                game.Data.StringListObj(actionList).AddRowWithData(assetId.ToString(), (3).ToString(), (6).ToString(), keyName, keyAmount.ToString())
                                                            End If
                                                        End If
                                                    Next
                                                    If prodPct > 0 And prodPct < 100 Then
                                                        Helper_AssetLog(assetId, "Paid only for " & prodPct.ToString() & "% of construction costs.", True)
                                                    Else
                                                        Helper_AssetLog(assetId, "Paid all construction costs.", False)
                                                    End If
                                                End If
                                            End If
                                        End If
                                        ' orgProdMod keeps the percentage before the public
                                        ' penalty, so regime-key and item output can measure how
                                        ' much the penalty cost them.
                                        orgProdMod = prodPct
                                        ' Public penalty, super-phase 2 only. Finished assets, and
                                        ' assets under construction with a penalty of 50 or more,
                                        ' lose the penalty share outright: 30 turns 80 into 56.
                                        ' Below 50, an asset under construction rolls 1 to 50 and
                                        ' is halved when the penalty is at least the roll. That is
                                        ' a chance of penalty / 50, so a penalty of 20 halves it
                                        ' 40% of the time.
                                        If superPhase = 2 And publicProdPenalty > 0 And publicAsset > 0 Then
                                            If publicProdPenalty > 100 Then
                                                publicProdPenalty = 100
                                            End If
                                            If underConstr < 1 Then
                                                prodPct = CInt(prodPct * ((100 - publicProdPenalty) / 100))
                                                Helper_AssetLog(assetId, "Suffered " & publicProdPenalty.ToString() & "% production penalty due to zone circumstances.", False)
                                            ElseIf publicProdPenalty >= 50 Then
                                                prodPct = CInt(prodPct * ((100 - publicProdPenalty) / 100))
                                                Helper_AssetLog(assetId, "Suffered " & publicProdPenalty.ToString() & "% production penalty due to zone circumstances.", False)
                                            Else
                                                antiMod = publicProdPenalty
                                                roll = localRA.Next(1, 51)
                                                If antiMod >= roll Then
                                                    antiMod = 50
                                                    prodPct = CInt(prodPct * 0.5)
                                                    Helper_AssetLog(assetId, "Suffered 50% production penalty due to roll (1d50=>" & roll.ToString() & ") on " & publicProdPenalty.ToString() & " % production penalty going badly.", False)
                                                Else
                                                    antiMod = 0
                                                    Helper_AssetLog(assetId, "Suffered NO production penalty due to roll (1d50=>" & roll.ToString() & ") on " & publicProdPenalty.ToString() & " % production penalty going well.", False)
                                                End If
                                            End If
                                        End If
                                        ' Negative production stops the output of finished assets
                                        ' in super-phase 2 whatever was paid.
                                        If superPhase = 2 And production < 0 And underConstr < 1 Then
                                            prodPct = 0
                                        End If
                                        ' Column 11 receives the effective output percentage:
                                        ' prodPct times logisticsMod / 100, then times
                                        ' assetProdMod / 100 when that is set. Example: prodPct 80
                                        ' and logisticsMod 65 give 52, and assetProdMod 50 makes
                                        ' it 26. The faction point pass reads this column as
                                        ' compound efficiency.
                                        If assetProdMod > 0 Then
                                            If superPhase = 2 Then
                                                game.Data.StringListObj(assetList).SetData2(0, zoneId, 9, assetId, 11, CInt(Math.Floor(CInt(prodPct * logisticsMod / 100) * assetProdMod / 100)), False)
                                            End If
                                        ElseIf superPhase = 2 Then
                                            game.Data.StringListObj(assetList).SetData2(0, zoneId, 9, assetId, 11, CInt(prodPct * logisticsMod / 100), False)
                                        End If
                                        If prodPct >= 0 Then
                                            ' Upkeep damage, super-phase 1. For each upkeep row of
                                            ' the type, full payment repairs 50 + repairBonus
                                            ' points, floored at 0. Partial payment adds 100 -
                                            ' prodPct and subtracts repairBonus * prodPct / 100.
                                            ' Example: 60% paid adds 40 with repairBonus 0, or
                                            ' removes 20 with repairBonus 100. The change is
                                            ' applied once per matching upkeep row, and each time
                                            ' the result is written to assetList column 6.
                                            If superPhase = 1 Then
                                                upkeepExists = False
                                                For k = 0 To game.Data.StringListObj(upkeepList).Length
                                                    If assetType = CInt(Val(game.Data.StringListObj(upkeepList).Data(k, 0))) Then
                                                        upkeepExists = True
                                                        If prodPct >= 100 Then
                                                            damagePoints = Math.Max(0, damagePoints - (50 + repairBonus))
                                                            game.ProcessingObj.AddPLog("Full upkeep")
                                                            If damagePoints < startDamage Then
                                                                Helper_AssetLog(assetId, "Full upkeep repaired " & (startDamage - damagePoints).ToString() & " damage points.", True)
                                                            End If
                                                        Else
                                                            oldDamage = damagePoints
                                                            damagePoints += 100 - prodPct
                                                            damagePoints -= CInt(repairBonus * prodPct / 100)
                                                            If 0 > damagePoints Then
                                                                damagePoints = 0
                                                            End If
                                                            game.ProcessingObj.AddPLog("Partial or no upkeep")
                                                            If oldDamage - damagePoints >= 0 Then
                                                                Helper_AssetLog(assetId, "Lack of upkeep increased with +" & (oldDamage - damagePoints).ToString() & " points.", True)
                                                            Else
                                                                Helper_AssetLog(assetId, "Lack of upkeep decreased (repairs) with " & (oldDamage - damagePoints).ToString() & " points.", True)
                                                            End If
                                                        End If
                                                        game.Data.StringListObj(assetList).SetData2(0, zoneId, 9, assetId, 6, damagePoints, False)
                                                    End If
                                                Next
                                                ' Asset type 581 without upkeep rows is repaired as
                                                ' if fully upkept, by 50 + repairBonus581 points.
                                                If Not upkeepExists AndAlso assetType = 581 Then
                                                    damagePoints = Math.Max(0, damagePoints - (50 + repairBonus581))
                                                    game.ProcessingObj.AddPLog("Full upkeep")
                                                    If damagePoints < startDamage Then
                                                        Helper_AssetLog(assetId, "Full upkeep repaired " & (startDamage - damagePoints).ToString() & " damage points.", True)
                                                    End If
                                                    game.Data.StringListObj(assetList).SetData2(0, zoneId, 9, assetId, 6, damagePoints, False)
                                                End If
                                                If prodPct = 100 Then
                                                    Helper_AssetLog(assetId, "Did full upkeep.", False)
                                                End If
                                            End If
                                            ' Production, super-phase 2. Each productionList row
                                            ' whose column 0 equals the asset's production is one
                                            ' output line. prodLineCount numbers them, so faction
                                            ' upkeep is charged on the first line only.
                                            If prodPct > 0 And superPhase = 2 Then
                                                If underConstr < 1 And production > 0 Then
                                                    formulaCount = 0
                                                    prodLineCount = 0
                                                    For k = 0 To game.Data.StringListObj(productionList).Length
                                                        If production = CInt(Val(game.Data.StringListObj(productionList).Data(k, 0))) Then
                                                            prodLineCount += 1
                                                            prodType = CInt(Val(game.Data.StringListObj(productionList).Data(k, 5)))
                                                            costType = CInt(Val(game.Data.StringListObj(productionList).Data(k, 2)))
                                                            levelMod = 100
                                                            envProdMod = 100
                                                            damageMod = 100
                                                            ' damageMod = 100 - 100 * damage / (200 * level),
                                                            ' clamped to 0..100. Example: 100 damage on a level
                                                            ' 2 asset gives 100 - CInt(10000 / 400) = 75.
                                                            If damagePoints > 0 Then
                                                                damageMod = 100 - CInt(100 * damagePoints / (200 * assetLevel))
                                                                If damageMod < 0 Then
                                                                    damageMod = 0
                                                                End If
                                                                If damageMod > 100 Then
                                                                    damageMod = 100
                                                                End If
                                                                If damageMod < 100 Then
                                                                    Helper_AssetLog(assetId, "Production was limited with " & (damageMod - 100).ToString() & "% due to " & damagePoints.ToString() & " damage to the Asset.", 2)
                                                                End If
                                                            End If
                                                            ' Areal bonus: each cultivated hex counted for the
                                                            ' asset adds 5% to levelMod, so 4 hexes give 100 +
                                                            ' CInt(100 * 4 / 20) = 120. envProdMod picks up
                                                            ' envModifier here, but it is read only by the
                                                            ' conversion gate further down; the output amounts
                                                            ' apply envModifier themselves.
                                                            If prodType = 11 Or prodType = 12 Then
                                                                levelMod += CInt(levelMod * arealBonusHexes(idx) / 20)
                                                                If levelMod <> 100 Then
                                                                    Helper_AssetLog(assetId, "Areal Bonus Modifier is " & (levelMod - 100).ToString() & "%", 2)
                                                                End If
                                                                envProdMod = CInt(envProdMod * envModifier(idx) / 100)
                                                                Helper_AssetLog(assetId, "Areal Bonues Hexes: " & arealBonusHexes(idx).ToString() & " Hex.", 2)
                                                                If envModifier(idx) <> 100 Then
                                                                    Helper_AssetLog(assetId, "Agricultural environment/exposure modifier " & (envModifier(idx) - 100).ToString() & "%.", 2)
                                                                End If
                                                            End If
                                                            ' Rain water modifier for type 11. Below 100 it is
                                                            ' blended toward 100 on hexes with rain under 500.
                                                            ' Example: moddy 60 with rain 200 gives (300 * 100 +
                                                            ' 200 * 60) / 500 = 84. From designer level 208 it
                                                            ' also scales levelMod, which is the value that
                                                            ' reaches the output.
                                                            If prodType = 11 Then
                                                                rainMod = GetHexRainWaterMod(xcor, ycor)
                                                                tmp3 = rainMod.moddy
                                                                tmp4 = rainMatrix.Value(xcor, ycor)
                                                                If tmp3 < 100 Then
                                                                    If tmp4 < 500 Then
                                                                        tmp3 = CInt(((500 - tmp4) * 100 + tmp4 * tmp3) / 500)
                                                                    End If
                                                                    envProdMod = CInt(envProdMod * tmp3 / 100)
                                                                    If CInt(Val(game.Data.Designer)) >= 208 Then
                                                                        levelMod = CInt(levelMod * tmp3 / 100)
                                                                    End If
                                                                    If tmp3 < 100 Then
                                                                        Helper_AssetLog(assetId, "PH modifier " & (tmp3 - 100).ToString() & "%.", 2)
                                                                    End If
                                                                End If
                                                            End If
                                                            ' The soil metal modifier for type 11 is applied the
                                                            ' same way when it is under 100, including levelMod
                                                            ' from designer level 208.
                                                            If prodType = 11 Then
                                                                metalMod = GetHexSoilMetalMod(xcor, ycor)
                                                                tmp3 = metalMod.moddy
                                                                If tmp3 < 100 Then
                                                                    envProdMod = CInt(envProdMod * tmp3 / 100)
                                                                    If CInt(Val(game.Data.Designer)) >= 208 Then
                                                                        levelMod = CInt(levelMod * tmp3 / 100)
                                                                    End If
                                                                    Helper_AssetLog(assetId, "Soil Heavy Metal modifier -" & (tmp3 - 100).ToString() & "%.", 2)
                                                                End If
                                                            End If
                                                            ' Rain above 1000 cuts type 44 output in steps. From
                                                            ' 1000 to 3000 it falls from 100 to 75, up to 6000
                                                            ' to 50, and up to 10000 to 25; beyond that it stays
                                                            ' at 25. Example: rain 2000 gives 25 - CInt(12.5) +
                                                            ' 75 = 88, as CInt rounds 12.5 to the even 12.
                                                            If prodType = 44 Then
                                                                tmp3 = rainMatrix.Value(xcor, ycor)
                                                                If tmp3 > 1000 Then
                                                                    If tmp3 <= 3000 Then
                                                                        tmp3 = 25 - CInt((tmp3 - 1000) / 2000 * 25) + 75
                                                                    ElseIf tmp3 <= 6000 Then
                                                                        tmp3 = 25 - CInt((tmp3 - 3000) / 3000 * 25) + 50
                                                                    ElseIf tmp3 <= 10000 Then
                                                                        tmp3 = 25 - CInt((tmp3 - 6000) / 4000 * 25) + 25
                                                                    Else
                                                                        tmp3 = 25
                                                                    End If
                                                                    If tmp3 < 100 Then
                                                                        envProdMod = CInt(envProdMod * tmp3 / 100)
                                                                        If CInt(Val(game.Data.Designer)) >= 208 Then
                                                                            levelMod = CInt(levelMod * tmp3 / 100)
                                                                        End If
                                                                        Helper_AssetLog(assetId, "Cloud modifier " & (tmp3 - 100).ToString() & "%.", 2)
                                                                    End If
                                                                End If
                                                            End If
                                                            ' Radiation modifier for types 11, 12 and 43. Type
                                                            ' 43 is also halved unless the hex has one of the
                                                            ' eight landscape types listed.
                                                            If prodType = 11 Or prodType = 12 Or prodType = 43 Then
                                                                radMod = GetHexRadMod(xcor, ycor)
                                                                tmp3 = radMod.moddy
                                                                If tmp3 < 100 Then
                                                                    envProdMod = CInt(envProdMod * tmp3 / 100)
                                                                    If CInt(Val(game.Data.Designer)) >= 208 Then
                                                                        levelMod = CInt(levelMod * tmp3 / 100)
                                                                    End If
                                                                    Helper_AssetLog(assetId, "Radiation modifier -" & (tmp3 - 100).ToString() & "%.", 2)
                                                                End If
                                                                landscape = game.Data.MapObj(0).HexObj(xcor, ycor).LandscapeType
                                                                If prodType = 43 Then
                                                                    If landscape = 6 Or landscape = 7 Or landscape = 16 Or landscape = 17 Or landscape = 18 Or landscape = 25 Or landscape = 26 Or landscape = 29 Then
                                                                    Else
                                                                        tmp3 = 50
                                                                        envProdMod = CInt(envProdMod * tmp3 / 100)
                                                                        If CInt(Val(game.Data.Designer)) >= 208 Then
                                                                            levelMod = CInt(levelMod * tmp3 / 100)
                                                                        End If
                                                                        Helper_AssetLog(assetId, "Lowland modifier " & (tmp3 - 100).ToString() & "%.", 2)
                                                                    End If
                                                                End If
                                                            End If
                                                            ' Water quality for type 42, from designer level
                                                            ' 186. The better of the river and sea modifiers
                                                            ' applies only to the part of levelMod not covered
                                                            ' by pumping, where pumpShare is 25% plus
                                                            ' pumpDiscount / 200. Example: pumpDiscount 50 gives
                                                            ' a 50% share, and with quality 60 a levelMod of 100
                                                            ' becomes 50 + CInt(50 * 0.6) = 80.
                                                            If prodType = 42 And xcor > -1 Then
                                                                riverWaterMod = 100
                                                                seaWaterMod = 100
                                                                If CInt(Val(game.Data.Designer)) >= 186 Then
                                                                    riverMod = GetHexRiverWaterMod(xcor, ycor)
                                                                    riverWaterMod = riverMod.moddy
                                                                    seaMod = GetHexSeaWaterMod(xcor, ycor)
                                                                    seaWaterMod = seaMod.moddy
                                                                    tmp3 = Math.Max(riverWaterMod, seaWaterMod)
                                                                    If tmp3 < 100 Then
                                                                        pumpShare = 0.25F
                                                                        pumpShare += CSng(pumpDiscount / 200)
                                                                        oldLevelMod = levelMod
                                                                        levelMod = CInt(levelMod * pumpShare) + CInt(levelMod * (1.0F - pumpShare) * tmp3 / 100.0F)
                                                                        If riverWaterMod >= seaWaterMod Then
                                                                            Helper_AssetLog(assetId, "River water quality modifier " & (levelMod - oldLevelMod).ToString() & "% (without purification: " & (tmp3 - 100).ToString() & "%)", 2)
                                                                            Helper_AssetLogMultiLine(assetId, riverMod.texty, 2)
                                                                        Else
                                                                            Helper_AssetLog(assetId, "Ocean water quality modifier " & (levelMod - oldLevelMod).ToString() & "%  (without purification: " & (tmp3 - 100).ToString() & "%)", 2)
                                                                            Helper_AssetLogMultiLine(assetId, seaMod.texty, 2)
                                                                        End If
                                                                    End If
                                                                End If
                                                            End If
                                                            useIceMining = False
                                                            ' Mining, type 41. levelMod is 10 * MiningEase + 10
                                                            ' for the hex, or 0 when MiningReserve is 0 or less.
                                                            ' If miningList gives the landscape and miningCol a
                                                            ' positive value, that value is scored the same way.
                                                            ' It replaces the ease score when its score times
                                                            ' the snow modifier beats levelMod times the
                                                            ' underground water modifier; that switches to ice
                                                            ' mining, which leaves the reserve untouched.
                                                            ' Example: ease 4 scores 50 and value 6 scores 70,
                                                            ' so with both modifiers at 100 ice mining wins at
                                                            ' 70.
                                                            If prodType = 41 And xcor > -1 Then
                                                                tmp3 = CInt(Val(game.Data.StringListObj(miningList).GetData2(0, game.Data.MapObj(0).HexObj(xcor, ycor).LandscapeType, 1, miningCol, 2)))
                                                                tmp = game.Data.FindLibVar("MiningEase", dataLib)
                                                                tmp2 = game.Data.MapObj(0).HexObj(xcor, ycor).GetHexLibVarValue(tmp)
                                                                levelMod = 10 * tmp2 + 10
                                                                tmp = game.Data.FindLibVar("MiningReserve", dataLib)
                                                                tmp2 = game.Data.MapObj(0).HexObj(xcor, ycor).GetHexLibVarValue(tmp)
                                                                waterMineMod = 100
                                                                snowMod = 100
                                                                ' From designer level 186, the underground water
                                                                ' modifier applies to hexes of mining type 5. The
                                                                ' snow/ice modifier applies to landscapes whose
                                                                ' mining list type is 5 when the landscape value is
                                                                ' positive.
                                                                If CInt(Val(game.Data.Designer)) >= 186 Then
                                                                    miningTypeVar = game.Data.FindLibVar("MiningType", dataLib)
                                                                    miningType = game.Data.MapObj(0).HexObj(xcor, ycor).GetHexLibVarValue(miningTypeVar)
                                                                    landscapeMiningType = CInt(Val(game.Data.StringListObj(miningList).GetData(0, game.Data.MapObj(0).HexObj(xcor, ycor).LandscapeType, 1)))
                                                                    If miningType = 5 Then
                                                                        waterMiningMod = GetHexWaterMiningMod(xcor, ycor)
                                                                        waterMineMod = waterMiningMod.moddy
                                                                    End If
                                                                    If landscapeMiningType = 5 And tmp3 > 0 Then
                                                                        snowIceMod = GetHexSnowIceMod(xcor, ycor)
                                                                        snowMod = snowIceMod.moddy
                                                                    End If
                                                                End If
                                                                If tmp2 <= 0 Then
                                                                    levelMod = 0
                                                                End If
                                                                If tmp3 > 0 Then
                                                                    tmp4 = 10 * tmp3 + 10
                                                                    If tmp4 * snowMod > levelMod * waterMineMod Then
                                                                        levelMod = tmp4
                                                                        useIceMining = True
                                                                    End If
                                                                End If
                                                                Helper_AssetLog(assetId, "Difficulty of mining results gives modifier of " & (levelMod - 100).ToString() & "%", 2)
                                                                ' Only the modifier of the chosen method scales
                                                                ' levelMod, and only when it is under 100.
                                                                If useIceMining Then
                                                                    If snowMod < 100 Then
                                                                        Helper_AssetLog(assetId, "Snow/Ice harvesting quality modifier " & (snowMod - 100).ToString() & "%", 2)
                                                                        Helper_AssetLogMultiLine(assetId, snowIceMod.texty, 2)
                                                                        levelMod = CInt(levelMod * snowMod / 100)
                                                                    End If
                                                                ElseIf waterMineMod < 100 Then
                                                                    Helper_AssetLog(assetId, "Underground Water/Ice harvesting quality modifier " & (waterMineMod - 100).ToString() & "%", 2)
                                                                    Helper_AssetLogMultiLine(assetId, waterMiningMod.texty, 2)
                                                                    levelMod = CInt(levelMod * waterMineMod / 100)
                                                                End If
                                                                If levelMod < 0 Then
                                                                    levelMod = 0
                                                                    Helper_AssetLog(assetId, "No Reserves left to mine", 2)
                                                                End If
                                                            End If
                                                            ' Scavenging, type 2. Each neighbour holding at
                                                            ' least 10% of this hex's Scavenge value adds 25%. A
                                                            ' hex with under 1000 points scales the result by
                                                            ' points / 1000, with a floor of 10. Example: 800
                                                            ' points and three rich neighbours give 175, then
                                                            ' CInt(175 * 0.8) = 140.
                                                            If prodType = 2 And xcor > -1 Then
                                                                tmp = game.Data.FindLibVar("Scavenge", dataLib)
                                                                tmp2 = game.Data.MapObj(0).HexObj(xcor, ycor).GetHexLibVarValue(tmp)
                                                                tmp3 = 0
                                                                For dir = 1 To 6
                                                                    neighbour = game.HandyFunctionsObj.HexNeighbour(xcor, ycor, 0, dir)
                                                                    If neighbour.onmap Then
                                                                        tmp4 = game.Data.MapObj(0).HexObj(neighbour.x, neighbour.y).GetHexLibVarValue(tmp)
                                                                        If tmp4 >= CInt(tmp2 * 0.1) Then
                                                                            tmp3 += 1
                                                                        End If
                                                                    End If
                                                                Next
                                                                levelMod = 100 + tmp3 * 25
                                                                If tmp3 > 0 Then
                                                                    Helper_AssetLog(assetId, "Rich scavenging area gives +" & (tmp3 * 25).ToString() & "% modifier.", 2)
                                                                End If
                                                                If tmp2 < 1000 Then
                                                                    levelMod = CInt(levelMod * tmp2 / 1000)
                                                                    Helper_AssetLog(assetId, "Reduced availability of scavengeable items in hex gives modifier of " & (levelMod - 100).ToString() & "%", 2)
                                                                End If
                                                                If levelMod < 10 Then
                                                                    levelMod = 10
                                                                End If
                                                            End If
                                                            ' Forestry, type 13, scales levelMod by the best
                                                            ' near forest value as a percentage, so with no
                                                            ' forest found the output becomes 0.
                                                            If prodType = 13 Then
                                                                levelMod = CInt(levelMod * forestNear(idx) / 100)
                                                                Helper_AssetLog(assetId, "Modified production with Forestry Modifier: " & (forestNear(idx) - 100).ToString() & "%", 2)
                                                            End If
                                                            ' Land conversion for landMod assets, when costs are
                                                            ' charged and envProdMod is above 0. With a target
                                                            ' hex chosen, it converts when a 0 to 99 roll is at
                                                            ' most prodPct and a second roll is under 25, a 25%
                                                            ' chance at full payment. The hex gets
                                                            ' farmLandscape, sprite 0 and a matching
                                                            ' originalLandscape value. The target is cleared
                                                            ' either way, so each asset gets at most one attempt
                                                            ' per call.
                                                            If landMod = 1 And free = 0 And envProdMod > 0 Then
                                                                If prodPct >= DrawMod.RandyNumber.Next(0, 100) AndAlso DrawMod.RandyNumber.Next(0, 100) < 25 AndAlso conversionCoord(idx).onmap Then
                                                                    game.Data.MapObj(0).HexObj(conversionCoord(idx).x, conversionCoord(idx).y).LandscapeType = farmLandscape
                                                                    game.Data.MapObj(0).HexObj(conversionCoord(idx).x, conversionCoord(idx).y).SpriteNr = 0
                                                                    origLandVar = game.Data.FindLibVar("originalLandscape", dataLib)
                                                                    game.Data.MapObj(0).HexObj(conversionCoord(idx).x, conversionCoord(idx).y).SetHexLibVarValue(origLandVar, farmLandscape)
                                                                End If
                                                                conversionCoord(idx).onmap = False
                                                            End If
                                                            ' Faction bonus from an assigned leader.
                                                            ' leaderAssignList rows hold the leader in column 0,
                                                            ' the SSF type in column 1 and the asset in column
                                                            ' 2, and only SSF types whose column 4 is 1 are
                                                            ' handled here. The SSP earned starts at
                                                            ' CONST_SSF_SSP * tech / 100 and is scaled by
                                                            ' prodPct. It is then scaled by virtus (or
                                                            ' oligarchy) on a 0 to 1000 scale, and by one regime
                                                            ' stat per conditionVal divided by 33.
                                                            ssfProdBonus = 0
                                                            unusedVal = 0
                                                            ssfLeader = 0
                                                            If polEnable AndAlso game.Data.StringListObj(leaderAssignList).FindRow(2, assetId) > -1 Then
                                                                tmp = CInt(Val(game.Data.StringListObj(leaderAssignList).GetData(2, assetId, 0)))
                                                                tmp2 = CInt(Val(game.Data.StringListObj(leaderAssignList).GetData(2, assetId, 1)))
                                                                tmp3 = CInt(Val(game.Data.StringListObj(ssfTypeList).GetData(0, tmp2, 4)))
                                                                If tmp3 = 1 Then
                                                                    compResUsed = False
                                                                    ssfTech = CInt(Val(game.Data.StringListObj(ssfTypeList).GetData(0, tmp2, 8)))
                                                                    conditionVal = CInt(Val(game.Data.StringListObj(ssfTypeList).GetData(0, tmp2, 11)))
                                                                    tmp4 = CInt(game.EventRelatedObj.republicaObj.CONST_SSF_SSP * ssfTech / 100)
                                                                    ssfName = game.Data.StringListObj(ssfTypeList).GetData(0, tmp2, 1)
                                                                    tmp4 = CInt(tmp4 * prodPct / 100)
                                                                    ' virtus is capped at 1000 in place, so the cap also
                                                                    ' holds for later assets and for the faction pass at
                                                                    ' the end.
                                                                    If virtus > 1000 Then
                                                                        virtus = 1000
                                                                    End If
                                                                    ' conditionVal 1 and 2 use the larger of 1000 -
                                                                    ' virtus and oligarchyScore * 10. Example for
                                                                    ' conditionVal 4 without the meta flag: virtus 600
                                                                    ' gives tempMod 600, so 20 SSP becomes ceil(12) =
                                                                    ' 12, and govHeart 66 then makes CInt(12 * 66 / 33)
                                                                    ' = 24.
                                                                    If conditionVal = 1 Then
                                                                        tempMod = Math.Max(1000 - virtus, oligarchyScore * 10)
                                                                        tmp4 = CInt(Math.Ceiling(tmp4 * tempMod / 1000))
                                                                    End If
                                                                    If conditionVal = 2 Then
                                                                        tempMod = Math.Max(1000 - virtus, oligarchyScore * 10)
                                                                        tmp4 = CInt(Math.Ceiling(tmp4 * tempMod / 1000))
                                                                    End If
                                                                    If conditionVal = 4 And hasMetaFramework Then
                                                                        tempMod = Math.Min(1000, CInt(virtus * 1.5))
                                                                        tmp4 = CInt(Math.Ceiling(tmp4 * tempMod / 1000))
                                                                    End If
                                                                    If conditionVal = 4 And Not hasMetaFramework Then
                                                                        tempMod = Math.Min(1000, virtus)
                                                                        tmp4 = CInt(Math.Ceiling(tmp4 * tempMod / 1000))
                                                                    End If
                                                                    If conditionVal = 5 And hasMetaHuman Then
                                                                        tempMod = Math.Min(1000, CInt(virtus * 1.5))
                                                                        tmp4 = CInt(Math.Ceiling(tmp4 * tempMod / 1000))
                                                                    End If
                                                                    If conditionVal = 5 And Not hasMetaHuman Then
                                                                        tempMod = Math.Min(1000, virtus)
                                                                        tmp4 = CInt(Math.Ceiling(tmp4 * tempMod / 1000))
                                                                    End If
                                                                    If conditionVal = 7 Then
                                                                        tempMod = virtus
                                                                        tmp4 = CInt(Math.Ceiling(tmp4 * tempMod / 1000))
                                                                    End If
                                                                    If conditionVal = 8 Then
                                                                        tempMod = virtus
                                                                        tmp4 = CInt(Math.Ceiling(tmp4 * tempMod / 1000))
                                                                    End If
                                                                    If conditionVal = 9 Then
                                                                        tempMod = virtus
                                                                        tmp4 = CInt(Math.Ceiling(tmp4 * tempMod / 1000))
                                                                    End If
                                                                    If conditionVal = 2 Then
                                                                        tmp4 = CInt(tmp4 * govFist / 33)
                                                                    End If
                                                                    If conditionVal = 4 Then
                                                                        tmp4 = CInt(tmp4 * govHeart / 33)
                                                                    End If
                                                                    If conditionVal = 5 Then
                                                                        tmp4 = CInt(tmp4 * econCommerce / 33)
                                                                    End If
                                                                    If conditionVal = 6 Then
                                                                        tmp4 = CInt(tmp4 * govMind / 33)
                                                                    End If
                                                                    If conditionVal = 7 Then
                                                                        tmp4 = CInt(tmp4 * econGovernment / 33)
                                                                    End If
                                                                    If conditionVal = 9 Then
                                                                        tmp4 = CInt(tmp4 * econEnforcement / 33)
                                                                    End If
                                                                    ' Only the first production line charges the leader.
                                                                    ' upkeepTax is CONST_SSF_UPKEEPCOST scaled by the
                                                                    ' SSF type's column 10 and is taken from leader
                                                                    ' column 40; the SSP goes to leader column 86. If
                                                                    ' the leader cannot pay, a 25% roll removes the
                                                                    ' assignment, and either way the asset enters
                                                                    ' ssfLost. Later lines of the asset use ssfLost to
                                                                    ' decide whether the faction bonus applies.
                                                                    If tmp4 > 0 And prodLineCount = 1 Then
                                                                        ssfUpkeepType = CInt(Val(game.Data.StringListObj(ssfTypeList).GetData(0, tmp2, 10)))
                                                                        upkeepTax = CInt(game.EventRelatedObj.republicaObj.CONST_SSF_UPKEEPCOST * ssfUpkeepType / 100)
                                                                        ssfUpkeep = CInt(Val(game.Data.StringListObj(leaderList).GetData(0, tmp, 40)))
                                                                        If ssfUpkeep >= upkeepTax Then
                                                                            compResUsed = True
                                                                            ssfUpkeep -= upkeepTax
                                                                            game.Data.StringListObj(leaderList).SetData(0, tmp, 40, ssfUpkeep, False)
                                                                            itemName = game.Data.StringListObj(ssfTypeList).GetData(0, tmp2, 1)
                                                                            tmp5 = CInt(Val(game.Data.StringListObj(leaderList).GetData(0, tmp, 86)))
                                                                            tmp5 += tmp4
                                                                            game.Data.StringListObj(leaderList).SetData(0, tmp, 86, tmp5, False)
                                                                            game.EventRelatedObj.AddLeaderLog(tmp, "Received " & tmp4.ToString() & " SSP from " & itemName & " at Asset: " & assetTypeName & " (" & xcor.ToString() & "," & ycor.ToString() & ")")
                                                                            Helper_AssetLog(assetId, itemName & " produced " & tmp4.ToString() & " SSP for " & GetLeaderName(tmp, True), False)
                                                                        Else
                                                                            compResUsed = False
                                                                            If DrawMod.RandyNumber.Next(0, 100) < 25 Then
                                                                                rowNr = game.Data.StringListObj(leaderAssignList).FindRow(2, assetId)
                                                                                game.EventRelatedObj.AddLeaderLog(tmp, "Due to inability to pay upkeep for " & itemName & " the SSF was lost.")
                                                                                game.Data.StringListObj(leaderAssignList).RemoveRow(rowNr)
                                                                                ssfLost.Add(assetId, 1, 0, 0, 0, 0, 0, True, False)
                                                                            Else
                                                                                game.EventRelatedObj.AddLeaderLog(tmp, "Was not able to pay upkeep for " & itemName & ".")
                                                                                ssfLost.Add(assetId, 1, 0, 0, 0, 0, 0, True, False)
                                                                            End If
                                                                        End If
                                                                    ElseIf tmp4 > 0 Then
                                                                        If ssfLost.FindNr(assetId, -1, -1, -1, -1, -1) > -1 Then
                                                                            compResUsed = False
                                                                        Else
                                                                            compResUsed = True
                                                                        End If
                                                                    End If
                                                                    ' conditionVal 5 with a paid-up leader raises output
                                                                    ' by commerce / 2 + (virtus - 500) / 20, not below
                                                                    ' 0. Example: commerce 40 and virtus 700 give 20 +
                                                                    ' 10 = 30%. For items and zone keys, half of the
                                                                    ' resulting share is passed to
                                                                    ' Helper_GetSSFsellItemEffect instead of being kept.
                                                                    If conditionVal = 5 And compResUsed Then
                                                                        ssfProdBonus = CInt(econCommerce / 2) + CInt((virtus - 500) / 20)
                                                                        If ssfProdBonus <= 0 Then
                                                                            ssfProdBonus = 0
                                                                        End If
                                                                        If ssfProdBonus > 0 Then
                                                                            Helper_AssetLog(assetId, "Production was increase with +" & ssfProdBonus.ToString() & "% due to " & ssfName & ". But only half so for items/crd.", 2)
                                                                        End If
                                                                        ssfLeader = tmp
                                                                    End If
                                                                    ' conditionVal 2 lowers output by 20 plus
                                                                    ' oligarchyScore / 4 plus (500 - virtus) / 20,
                                                                    ' clamped between -75 and 0. Example: oligarchy 40
                                                                    ' and virtus 300 give -20 - (10 + 10) = -40%.
                                                                    If conditionVal = 2 And compResUsed Then
                                                                        ssfProdBonus = -20 - Math.Max(0, CInt(oligarchyScore / 4) + CInt((500 - virtus) / 20))
                                                                        If ssfProdBonus > 0 Then
                                                                            ssfProdBonus = 0
                                                                        End If
                                                                        If ssfProdBonus < -75 Then
                                                                            ssfProdBonus = -75
                                                                        End If
                                                                        If ssfProdBonus < 0 Then
                                                                            Helper_AssetLog(assetId, "Production was decreased with " & ssfProdBonus.ToString() & "% due to " & ssfName & ".", 2)
                                                                        End If
                                                                        ssfLeader = tmp
                                                                    End If
                                                                End If
                                                            End If
                                                            ' Zone SSF bonuses for private assets. Ids are
                                                            ' checked from the top tier down, so only the
                                                            ' highest tier present counts: consortium
                                                            ' 100/75/50/25, bellatorium 400/300/200/100, and
                                                            ' apothecarium, scholarium and tribunal
                                                            ' 200/150/100/50. The cost-type branches below
                                                            ' decide which outputs each bonus affects.
                                                            consortiumBonus = 0
                                                            If publicAsset < 1 Then
                                                                If game.EventRelatedObj.Helper_HasSSFasset(zoneId, 100942) > 0 Then
                                                                    consortiumBonus += 100
                                                                ElseIf game.EventRelatedObj.Helper_HasSSFasset(zoneId, 100941) > 0 Then
                                                                    consortiumBonus += 75
                                                                ElseIf game.EventRelatedObj.Helper_HasSSFasset(zoneId, 100940) > 0 Then
                                                                    consortiumBonus += 50
                                                                ElseIf game.EventRelatedObj.Helper_HasSSFasset(zoneId, 100939) > 0 Then
                                                                    consortiumBonus += 25
                                                                End If
                                                            End If
                                                            bellatoriumBonus = 0
                                                            If publicAsset < 1 Then
                                                                If game.EventRelatedObj.Helper_HasSSFasset(zoneId, 100946) > 0 Then
                                                                    bellatoriumBonus += 400
                                                                ElseIf game.EventRelatedObj.Helper_HasSSFasset(zoneId, 100945) > 0 Then
                                                                    bellatoriumBonus += 300
                                                                ElseIf game.EventRelatedObj.Helper_HasSSFasset(zoneId, 100944) > 0 Then
                                                                    bellatoriumBonus += 200
                                                                ElseIf game.EventRelatedObj.Helper_HasSSFasset(zoneId, 100943) > 0 Then
                                                                    bellatoriumBonus += 100
                                                                End If
                                                            End If
                                                            apothecariumBonus = 0
                                                            If publicAsset < 1 Then
                                                                If game.EventRelatedObj.Helper_HasSSFasset(zoneId, 100950) > 0 Then
                                                                    apothecariumBonus += 200
                                                                ElseIf game.EventRelatedObj.Helper_HasSSFasset(zoneId, 100949) > 0 Then
                                                                    apothecariumBonus += 150
                                                                ElseIf game.EventRelatedObj.Helper_HasSSFasset(zoneId, 100948) > 0 Then
                                                                    apothecariumBonus += 100
                                                                ElseIf game.EventRelatedObj.Helper_HasSSFasset(zoneId, 100947) > 0 Then
                                                                    apothecariumBonus += 50
                                                                End If
                                                            End If
                                                            scholariumBonus = 0
                                                            If publicAsset < 1 Then
                                                                If game.EventRelatedObj.Helper_HasSSFasset(zoneId, 100954) > 0 Then
                                                                    scholariumBonus += 200
                                                                ElseIf game.EventRelatedObj.Helper_HasSSFasset(zoneId, 100953) > 0 Then
                                                                    scholariumBonus += 150
                                                                ElseIf game.EventRelatedObj.Helper_HasSSFasset(zoneId, 100952) > 0 Then
                                                                    scholariumBonus += 100
                                                                ElseIf game.EventRelatedObj.Helper_HasSSFasset(zoneId, 100951) > 0 Then
                                                                    scholariumBonus += 50
                                                                End If
                                                            End If
                                                            tribunalBonus = 0
                                                            If publicAsset < 1 Then
                                                                If game.EventRelatedObj.Helper_HasSSFasset(zoneId, 100958) > 0 Then
                                                                    tribunalBonus += 200
                                                                ElseIf game.EventRelatedObj.Helper_HasSSFasset(zoneId, 100957) > 0 Then
                                                                    tribunalBonus += 150
                                                                ElseIf game.EventRelatedObj.Helper_HasSSFasset(zoneId, 100956) > 0 Then
                                                                    tribunalBonus += 100
                                                                ElseIf game.EventRelatedObj.Helper_HasSSFasset(zoneId, 100955) > 0 Then
                                                                    tribunalBonus += 50
                                                                End If
                                                            End If
                                                            ' Law modifiers by regime. Public assets get +10
                                                            ' each for laws 105 and 209, and -10, -15, -20 and
                                                            ' -25 for 308, 313, 315 and 318. Private assets get
                                                            ' +25 for each of 318, 317, 313, 308, 304 and 302.
                                                            ' Example: a public asset under laws 105 and 313
                                                            ' nets -5%, while a private one under 313 gets +25%.
                                                            lawBonus = 0
                                                            If publicAsset = 1 Then
                                                                If game.EventRelatedObj.Helper_HasLaw(105, regimeId) Then
                                                                    lawBonus += 10
                                                                End If
                                                                If game.EventRelatedObj.Helper_HasLaw(209, regimeId) Then
                                                                    lawBonus += 10
                                                                End If
                                                                If game.EventRelatedObj.Helper_HasLaw(308, regimeId) Then
                                                                    lawBonus -= 10
                                                                End If
                                                                If game.EventRelatedObj.Helper_HasLaw(313, regimeId) Then
                                                                    lawBonus -= 15
                                                                End If
                                                                If game.EventRelatedObj.Helper_HasLaw(315, regimeId) Then
                                                                    lawBonus -= 20
                                                                End If
                                                                If game.EventRelatedObj.Helper_HasLaw(318, regimeId) Then
                                                                    lawBonus -= 25
                                                                End If
                                                            End If
                                                            lawBonus2 = 0
                                                            If publicAsset < 1 Then
                                                                If game.EventRelatedObj.Helper_HasLaw(318, regimeId) Then
                                                                    lawBonus2 += 25
                                                                End If
                                                                If game.EventRelatedObj.Helper_HasLaw(317, regimeId) Then
                                                                    lawBonus2 += 25
                                                                End If
                                                                If game.EventRelatedObj.Helper_HasLaw(313, regimeId) Then
                                                                    lawBonus2 += 25
                                                                End If
                                                                If game.EventRelatedObj.Helper_HasLaw(308, regimeId) Then
                                                                    lawBonus2 += 25
                                                                End If
                                                                If game.EventRelatedObj.Helper_HasLaw(304, regimeId) Then
                                                                    lawBonus2 += 25
                                                                End If
                                                                If game.EventRelatedObj.Helper_HasLaw(302, regimeId) Then
                                                                    lawBonus2 += 25
                                                                End If
                                                            End If
                                                            ' producedAmount records the line's output for
                                                            ' reserve and scavenge depletion and for the
                                                            ' scavenging rolls below; cost types 4 and 5 leave
                                                            ' it at 0.
                                                            producedAmount = 0
                                                            ' Cost type 1 produces a regime key. Multipliers are
                                                            ' applied one after another with Math.Floor each
                                                            ' time, so fractions are lost at every step.
                                                            ' Example: 7 at levelMod 120 and damageMod 75
                                                            ' becomes floor(8.4) = 8, then floor(6) = 6.
                                                            If costType = 1 Then
                                                                keyName = game.Data.StringListObj(productionList).Data(k, 3)
                                                                keyAmount = CInt(Val(game.Data.StringListObj(productionList).Data(k, 4)))
                                                                keyAmount = CInt(Math.Floor(keyAmount * levelMod / 100))
                                                                keyAmount = CInt(Math.Floor(keyAmount * damageMod / 100))
                                                                keyAmount = CInt(Math.Floor(keyAmount * (100 + ssfProdBonus) / 100))
                                                                If logisticsMod < 100 Then
                                                                    keyAmount = CInt(Math.Floor(keyAmount * logisticsMod / 100))
                                                                End If
                                                                If assetProdMod > 0 Then
                                                                    keyAmount = CInt(Math.Floor(keyAmount * assetProdMod / 100))
                                                                End If
                                                                ' A non-empty column 6 holds a formula. PROD,
                                                                ' ZONEID, REGIMEID and ROUND are written to
                                                                ' logicVarList, ExecSetLogic runs the formula, and
                                                                ' PROD is read back as the new amount. The change is
                                                                ' logged as a percentage only when the amount
                                                                ' changed and was positive before.
                                                                If game.Data.StringListObj(productionList).Data(k, 6).Length > 0 Then
                                                                    prodBefore = keyAmount
                                                                    game.Data.StringListObj(logicVarList).SetData(0, "PROD", 1, keyAmount, False)
                                                                    game.Data.StringListObj(logicVarList).SetData(0, "ZONEID", 1, zoneId, False)
                                                                    game.Data.StringListObj(logicVarList).SetData(0, "REGIMEID", 1, regimeId, False)
                                                                    game.Data.StringListObj(logicVarList).SetData(0, "ROUND", 1, game.Data.Round, False)
                                                                    ExecSetLogic(game.Data.StringListObj(logicLibList).ID, game.Data.StringListObj(logicVarList).ID, game.Data.StringListObj(productionList).Data(k, 6), 0, "")
                                                                    keyAmount = CInt(Val(game.Data.StringListObj(logicVarList).GetData(0, "PROD", 1)))
                                                                    If Not (prodBefore = keyAmount) And prodBefore > 0 Then
                                                                        prodChange = CInt(keyAmount * 100 / prodBefore)
                                                                        prodChange -= 100
                                                                        pctText = prodChange.ToString()
                                                                        If prodChange > 0 Then
                                                                            pctText = "+" & pctText
                                                                        End If
                                                                        If prodChange <> 0 Then
                                                                            formulaCount += 1
                                                                            Helper_AssetLog(assetId, "Modifiers & Tech <<formula" & formulaCount.ToString() & ";Formula;" & game.Data.StringListObj(productionList).Data(k, 6).Replace(";", ",") & ">> gives " & pctText & "%", 0)
                                                                        End If
                                                                    End If
                                                                End If
                                                                ' In unincorporated zones (occupationMode 1),
                                                                ' private assets produce no regime key.
                                                                If publicAsset = 0 And occupationMode = 1 Then
                                                                    keyAmount = 0
                                                                    Helper_AssetLog(assetId, "No " & keyName & " production for private Assets due to being an Unincorporated Zone", False)
                                                                End If
                                                                ' idealAmount is the output at the percentage before
                                                                ' the public penalty, and keyAmount the output at
                                                                ' the final percentage. When rounding loses more
                                                                ' than the penalty itself, a roll may grant the
                                                                ' ideal. Example: 7 at 100% before and 70% after
                                                                ' gives 7 and 4, a loss of 100 - CInt(57.1) = 43,
                                                                ' and with penalty 30 a 13% chance of getting 7.
                                                                idealAmount = keyAmount
                                                                idealAmount = CInt(Math.Floor(idealAmount * orgProdMod / 100))
                                                                keyAmount = CInt(Math.Floor(keyAmount * prodPct / 100))
                                                                If publicProdPenalty > 0 Then
                                                                    Helper_AssetLog(assetId, "Public Production Penalty is " & publicProdPenalty.ToString() & "%", False)
                                                                End If
                                                                If idealAmount > keyAmount And idealAmount > 0 Then
                                                                    lossPct = 100 - CInt(keyAmount * 100 / idealAmount)
                                                                    If lossPct > publicProdPenalty AndAlso DrawMod.RandyNumber.Next(0, 100) < lossPct - publicProdPenalty Then
                                                                        keyAmount = idealAmount
                                                                    End If
                                                                End If
                                                                ' For regime keys, laws are applied after prodPct,
                                                                ' whereas item output applies them before. The law
                                                                ' penalty rounds its cut with CInt.
                                                                If lawBonus > 0 Then
                                                                    Helper_AssetLog(assetId, "Bonus from Laws is " & lawBonus.ToString() & "%", False)
                                                                    keyAmount += CInt(keyAmount * lawBonus / 100)
                                                                End If
                                                                If lawBonus < 0 Then
                                                                    Helper_AssetLog(assetId, "Penalty from Laws is " & lawBonus.ToString() & "%", False)
                                                                    keyAmount -= CInt(keyAmount * Math.Abs(lawBonus) / 100)
                                                                End If
                                                                If lawBonus2 > 0 Then
                                                                    Helper_AssetLog(assetId, "Bonus from Laws is " & lawBonus2.ToString() & "%", False)
                                                                    keyAmount += CInt(keyAmount * lawBonus2 / 100)
                                                                End If
                                                                producedAmount = keyAmount
                                                                ' The final amount is passed to ExecDoubleKeyAdd for
                                                                ' this regime's key in regimeKeyList and recorded in
                                                                ' actionList.
                                                                ExecDoubleKeyAdd(game.Data.StringListObj(regimeKeyList).ID, regimeId, keyName, keyAmount.ToString(), "")
                                                                game.ProcessingObj.AddPLog("Produced RegimeKey:" & keyName & " x" & keyAmount.ToString())
                                                                keyLabel = keyName
                                                                If keyNameList > -1 Then
                                                                    keyRow = game.Data.StringListObj(keyNameList).FindRow(0, keyLabel)
                                                                    If keyRow > -1 Then
                                                                        keyLabel = game.Data.StringListObj(keyNameList).Data(keyRow, 1)
                                                                    End If
                                                                End If
                                                                Helper_AssetLog(assetId, "Produced " & keyAmount.ToString() & " " & keyLabel, False)
                                                                game.Data.StringListObj(actionList).AddRowWithData(assetId.ToString(), (1).ToString(), (14).ToString(), keyName.ToString(), keyAmount.ToString())
                                                            ElseIf costType = 2 Then
                                                                itemType = CInt(Val(game.Data.StringListObj(productionList).Data(k, 3)))
                                                                itemName = game.Data.StringListObj(itemTypeList).GetData(0, itemType, 1)
                                                                amount = CInt(Val(game.Data.StringListObj(productionList).Data(k, 4)))
                                                                amount = CInt(Math.Floor(amount * levelMod / 100))
                                                                amount = CInt(Math.Floor(amount * damageMod / 100))
                                                                If logisticsMod < 100 Then
                                                                    amount = CInt(Math.Floor(amount * logisticsMod / 100))
                                                                End If
                                                                If assetProdMod > 0 Then
                                                                    amount = CInt(Math.Floor(amount * assetProdMod / 100))
                                                                End If
                                                                If lawBonus > 0 Then
                                                                    Helper_AssetLog(assetId, "Bonus from Laws is " & lawBonus.ToString() & "%", False)
                                                                    amount += CInt(amount * lawBonus / 100)
                                                                End If
                                                                If lawBonus < 0 Then
                                                                    Helper_AssetLog(assetId, "Penalty from Laws is " & lawBonus.ToString() & "%", False)
                                                                    amount -= CInt(amount * Math.Abs(lawBonus) / 100)
                                                                End If
                                                                If lawBonus2 > 0 Then
                                                                    Helper_AssetLog(assetId, "Bonus from Laws is " & lawBonus2.ToString() & "%", False)
                                                                    amount += CInt(amount * lawBonus2 / 100)
                                                                End If
                                                                If consortiumBonus > 0 Then
                                                                    Helper_AssetLog(assetId, "Bonus from Consortium SSF is " & consortiumBonus.ToString() & "%", False)
                                                                    amount += CInt(amount * consortiumBonus / 100)
                                                                End If
                                                                If game.Data.StringListObj(productionList).Data(k, 6).Length > 0 Then
                                                                    prodBefore = amount
                                                                    game.Data.StringListObj(logicVarList).SetData(0, "PROD", 1, amount, False)
                                                                    game.Data.StringListObj(logicVarList).SetData(0, "ZONEID", 1, zoneId, False)
                                                                    game.Data.StringListObj(logicVarList).SetData(0, "REGIMEID", 1, regimeId, False)
                                                                    game.Data.StringListObj(logicVarList).SetData(0, "ROUND", 1, game.Data.Round, False)
                                                                    ExecSetLogic(game.Data.StringListObj(logicLibList).ID, game.Data.StringListObj(logicVarList).ID, game.Data.StringListObj(productionList).Data(k, 6), 0, "")
                                                                    amount = CInt(Val(game.Data.StringListObj(logicVarList).GetData(0, "PROD", 1)))
                                                                    If Not (prodBefore = amount) And prodBefore > 0 Then
                                                                        prodChange = CInt(amount * 100 / prodBefore)
                                                                        prodChange -= 100
                                                                        pctText = prodChange.ToString()
                                                                        If prodChange > 0 Then
                                                                            pctText = "+" & pctText
                                                                        End If
                                                                        If prodChange <> 0 Then
                                                                            formulaCount += 1
                                                                            Helper_AssetLog(assetId, "Modifiers & Tech <<formula" & formulaCount.ToString() & ";Formula;" & game.Data.StringListObj(productionList).Data(k, 6).Replace(";", ",") & ">> gives " & pctText & "%", 0)
                                                                        End If
                                                                    End If
                                                                End If
                                                                If prodType = 11 Or prodType = 12 Then
                                                                    amount = CInt(amount * envModifier(idx) / 100)
                                                                End If
                                                                ' The governor modifier is a percentage for the
                                                                ' asset's category: a value of 110 adds 10%, so 50
                                                                ' becomes CInt(50 * 110 / 100) = 55.
                                                                govFeedback = Helper_GetGovernorProductionItemPercentMod(regimeId, zoneId, assetCategory, False, "")
                                                                govValue = govFeedback.value
                                                                amount = CInt(amount * govValue / 100)
                                                                Helper_AssetLog(assetId, "Governor modifies " & itemName & " production result with " & (govValue - 100).ToString() & "% (" & govFeedback.texty & ")", 2)
                                                                ' A positive SSF bonus splits its share: half,
                                                                ' rounded, goes to Helper_GetSSFsellItemEffect and
                                                                ' the rest is added. A negative bonus passes half
                                                                ' the share on and removes the full share. Example:
                                                                ' 40 items at +30% give a share of 12, with 6 passed
                                                                ' on and 46 kept; at -40% the share is 16, with 8
                                                                ' passed on and 24 kept.
                                                                If ssfProdBonus <> 0 Then
                                                                    ssfShare = CInt(Math.Floor(amount * Math.Abs(ssfProdBonus) / 100))
                                                                    If ssfShare > 0 Then
                                                                        If ssfProdBonus > 1 Then
                                                                            game.EventRelatedObj.republicaObj.Helper_GetSSFsellItemEffect(assetId, zoneId, ssfLeader, itemType, "", CInt(ssfShare / 2), True)
                                                                            ssfShare -= CInt(ssfShare / 2)
                                                                            amount += ssfShare
                                                                        ElseIf ssfProdBonus < 0 Then
                                                                            game.EventRelatedObj.republicaObj.Helper_GetSSFsellItemEffect(assetId, zoneId, ssfLeader, itemType, "", CInt(ssfShare / 2), True)
                                                                            amount -= ssfShare
                                                                        End If
                                                                    End If
                                                                End If
                                                                ' Location log 204 records the amount before prodPct
                                                                ' and the public penalty, and log 104 records what
                                                                ' is finally added.
                                                                If free = 0 Then
                                                                    game.Data.LocObj(loc).AddLog(204, itemType, 0, amount)
                                                                End If
                                                                idealAmount2 = amount
                                                                idealAmount2 = CInt(Math.Floor(idealAmount2 * orgProdMod / 100))
                                                                amount = CInt(Math.Floor(amount * prodPct / 100))
                                                                If publicProdPenalty > 0 Then
                                                                    Helper_AssetLog(assetId, "Public Production Penalty is " & publicProdPenalty.ToString() & "%", False)
                                                                End If
                                                                ' When the penalty is in force and the rounding loss
                                                                ' exceeds it, one extra item is granted on a roll of
                                                                ' at least 100 * penalty / loss. Example: penalty 30
                                                                ' and loss 43 grant it on rolls 70 to 99, a 30%
                                                                ' chance.
                                                                If idealAmount2 > amount And idealAmount2 > 0 Then
                                                                    lossPct2 = 100 - CInt(amount * 100 / idealAmount2)
                                                                    If (lossPct2 > publicProdPenalty And publicProdPenalty > 0) AndAlso DrawMod.RandyNumber.Next(0, 100) >= 100 * (publicProdPenalty / lossPct2) Then
                                                                        amount += 1
                                                                    End If
                                                                End If
                                                                ' Private assets in unincorporated zones produce no
                                                                ' items; the 204 log entry above still holds the
                                                                ' amount before this cut.
                                                                If publicAsset = 0 And occupationMode = 1 Then
                                                                    amount = 0
                                                                    Helper_AssetLog(assetId, "No Item production for Private Assets due to Unincorporated Zone.", False)
                                                                End If
                                                                If free = 0 Then
                                                                    game.Data.LocObj(loc).AddLog(104, itemType, 0, amount)
                                                                End If
                                                                producedAmount = amount
                                                                If IsNothing(game.Data.LocObj(loc).items) Then
                                                                    game.Data.LocObj(loc).items = New ItemList()
                                                                End If
                                                                game.Data.LocObj(loc).items.list.AddWeight(itemType, amount, 0, 0, 0, 0, 0, True, False, False)
                                                                game.ProcessingObj.AddPLog("Produced itemType:" & itemType.ToString() & " x" & amount.ToString())
                                                                Helper_AssetLog(assetId, "Produced " & amount.ToString() & " " & itemName, False)
                                                                game.Data.StringListObj(actionList).AddRowWithData(assetId.ToString(), (2).ToString(), (14).ToString(), itemType.ToString(), amount.ToString())
                                                            ElseIf costType = 3 Then
                                                                keyName = game.Data.StringListObj(productionList).Data(k, 3)
                                                                keyAmount = CInt(Val(game.Data.StringListObj(productionList).Data(k, 4)))
                                                                keyAmount = CInt(Math.Floor(keyAmount * levelMod / 100))
                                                                keyAmount = CInt(Math.Floor(keyAmount * prodPct / 100))
                                                                keyAmount = CInt(Math.Floor(keyAmount * damageMod / 100))
                                                                If logisticsMod < 100 Then
                                                                    keyAmount = CInt(Math.Floor(keyAmount * logisticsMod / 100))
                                                                End If
                                                                If assetProdMod > 0 Then
                                                                    keyAmount = CInt(Math.Floor(keyAmount * assetProdMod / 100))
                                                                End If
                                                                If lawBonus > 0 Then
                                                                    Helper_AssetLog(assetId, "Bonus from Laws is " & lawBonus.ToString() & "%", False)
                                                                    keyAmount += CInt(keyAmount * lawBonus / 100)
                                                                End If
                                                                If lawBonus < 0 Then
                                                                    Helper_AssetLog(assetId, "Penalty from Laws is " & lawBonus.ToString() & "%", False)
                                                                    keyAmount -= CInt(keyAmount * Math.Abs(lawBonus) / 100)
                                                                End If
                                                                If lawBonus2 > 0 Then
                                                                    Helper_AssetLog(assetId, "Bonus from Laws is " & lawBonus2.ToString() & "%", False)
                                                                    keyAmount += CInt(keyAmount * lawBonus2 / 100)
                                                                End If
                                                                ' Zone SSF bonuses apply by key name. The consortium
                                                                ' bonus applies to popcredits and to names
                                                                ' containing 'private', the bellatorium bonus to
                                                                ' asset types 841 to 843, and the other three to
                                                                ' qol_health, qol_security and qol_education.
                                                                If consortiumBonus > 0 AndAlso (keyName.ToLower() = "popcredits" Or InStr(keyName, "private") > 0) Then
                                                                    Helper_AssetLog(assetId, "Bonus from Consortium SSF is " & consortiumBonus.ToString() & "%", False)
                                                                    keyAmount += CInt(keyAmount * consortiumBonus / 100)
                                                                End If
                                                                If bellatoriumBonus > 0 AndAlso (assetType >= 841 And assetType <= 843) Then
                                                                    Helper_AssetLog(assetId, "Bonus from Bellatorium SSF is " & bellatoriumBonus.ToString() & "%", False)
                                                                    keyAmount += CInt(keyAmount * bellatoriumBonus / 100)
                                                                End If
                                                                If apothecariumBonus > 0 AndAlso Trim(keyName.ToLower()) = "qol_health" Then
                                                                    Helper_AssetLog(assetId, "Bonus from Apothecarium SSF is " & apothecariumBonus.ToString() & "%", False)
                                                                    keyAmount += CInt(keyAmount * apothecariumBonus / 100)
                                                                End If
                                                                If tribunalBonus > 0 AndAlso Trim(keyName.ToLower()) = "qol_security" Then
                                                                    Helper_AssetLog(assetId, "Bonus from Tribunal SSF is " & tribunalBonus.ToString() & "%", False)
                                                                    keyAmount += CInt(keyAmount * tribunalBonus / 100)
                                                                End If
                                                                If scholariumBonus > 0 AndAlso Trim(keyName.ToLower()) = "qol_education" Then
                                                                    Helper_AssetLog(assetId, "Bonus from Scholarium SSF is " & scholariumBonus.ToString() & "%", False)
                                                                    keyAmount += CInt(keyAmount * scholariumBonus / 100)
                                                                End If
                                                                If game.Data.StringListObj(productionList).Data(k, 6).Length > 0 Then
                                                                    prodBefore = keyAmount
                                                                    game.Data.StringListObj(logicVarList).SetData(0, "PROD", 1, keyAmount, False)
                                                                    game.Data.StringListObj(logicVarList).SetData(0, "ZONEID", 1, zoneId, False)
                                                                    game.Data.StringListObj(logicVarList).SetData(0, "REGIMEID", 1, regimeId, False)
                                                                    game.Data.StringListObj(logicVarList).SetData(0, "ROUND", 1, game.Data.Round, False)
                                                                    ExecSetLogic(game.Data.StringListObj(logicLibList).ID, game.Data.StringListObj(logicVarList).ID, game.Data.StringListObj(productionList).Data(k, 6), 0, "")
                                                                    keyAmount = CInt(Val(game.Data.StringListObj(logicVarList).GetData(0, "PROD", 1)))
                                                                    If Not (prodBefore = keyAmount) And prodBefore > 0 Then
                                                                        prodChange = CInt(keyAmount * 100 / prodBefore)
                                                                        prodChange -= 100
                                                                        pctText = prodChange.ToString()
                                                                        If prodChange > 0 Then
                                                                            pctText = "+" & pctText
                                                                        End If
                                                                        If prodChange <> 0 Then
                                                                            formulaCount += 1
                                                                            Helper_AssetLog(assetId, "Modifiers & Tech <<formula" & formulaCount.ToString() & ";Formula;" & game.Data.StringListObj(productionList).Data(k, 6).Replace(";", ",") & ">> gives " & pctText & "%", 0)
                                                                        End If
                                                                    End If
                                                                End If
                                                                If prodType = 11 Or prodType = 12 Then
                                                                    keyAmount = CInt(keyAmount * envModifier(idx) / 100)
                                                                End If
                                                                ' Production type 101 caps the zone key at 100.
                                                                ' Example: with 90 held, 25 is cut to 10, and with
                                                                ' 100 or more held nothing is added.
                                                                If prodType = 101 Then
                                                                    tmp = CInt(Val(game.Data.StringListObj(zoneKeyList).GetData2(0, zoneId, 1, keyName, 2)))
                                                                    If tmp + keyAmount > 100 Then
                                                                        keyAmount = 100 - tmp
                                                                        If keyAmount < 0 Then
                                                                            keyAmount = 0
                                                                        End If
                                                                        Helper_AssetLog(assetId, "Production was limited due to " & keyName & " being close or equal to 100.", 2)
                                                                    End If
                                                                End If
                                                                ' producedAmount is taken before the truckFreeAp
                                                                ' reduction below.
                                                                producedAmount = keyAmount
                                                                ' truckFreeAp output only tops up the zone value:
                                                                ' the amount already present is subtracted, so
                                                                ' without the bonus the key ends at the larger of
                                                                ' the two. Example: with 30 present, 50 produced
                                                                ' adds 20 and leaves 50, while with 60 present it
                                                                ' adds 0. The logistics bonus is then applied to the
                                                                ' difference.
                                                                If keyName.ToLower() = "truckfreeap" Then
                                                                    truckFreeAp = CInt(Val(game.Data.StringListObj(zoneKeyList).GetData2(0, zoneId, 1, "truckFreeAp", 2)))
                                                                    keyAmount -= truckFreeAp
                                                                    If keyAmount < 0 Then
                                                                        keyAmount = 0
                                                                    End If
                                                                End If
                                                                If (keyName.ToLower() = "truckfreeap" Or keyName.ToLower() = "maglevfreeap") AndAlso logisticsBonus > 0 Then
                                                                    keyAmount += CInt(keyAmount * logisticsBonus / 100)
                                                                End If
                                                                ' popcredits gets its own governor modifier, and the
                                                                ' credited amount is also added to the zone's
                                                                ' privateAssetIncome.
                                                                If keyName.ToLower() = "popcredits" Then
                                                                    govFeedback2 = Helper_GetGovernorProductionItemPercentMod(regimeId, zoneId, assetCategory, False, "popcredits")
                                                                    govValue2 = govFeedback2.value
                                                                    keyAmount = CInt(keyAmount * govValue2 / 100)
                                                                    Helper_AssetLog(assetId, "Governor modifies Private Credits production result with " & (govValue2 - 100).ToString() & "% (" & govFeedback2.texty & ")", 2)
                                                                End If
                                                                ' With politics enabled, keys containing 'security'
                                                                ' are multiplied by 2.5 when the zone governor holds
                                                                ' assignment 100960, or by 2 when it holds 100959.
                                                                ' The governor is looked up through
                                                                ' Helper_GetCharacterId with role 10.
                                                                If game.EventRelatedObj.Helper_PolticsEnabled() AndAlso InStr(keyName.ToLower(), "security") > 0 Then
                                                                    assignList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 376, 0, 0))
                                                                    governorId = Helper_GetCharacterId(regimeId, 10, zoneId, -1, -1)
                                                                    tmp = CInt(Val(game.Data.StringListObj(assignList).FindRow2(0, governorId, 1, 100960)))
                                                                    If tmp > -1 Then
                                                                        keyAmount = CInt(keyAmount * 2.5)
                                                                        Helper_AssetLog(assetId, "Sadist Governor modifies security production result with +150%.", 2)
                                                                    Else
                                                                        tmp = CInt(Val(game.Data.StringListObj(assignList).FindRow2(0, governorId, 1, 100959)))
                                                                        If tmp > -1 Then
                                                                            keyAmount *= 2
                                                                            Helper_AssetLog(assetId, "Tyrant Governor modifies security production result with +100%.", 2)
                                                                        End If
                                                                    End If
                                                                End If
                                                                ' The key is added to the zone before the SSF share
                                                                ' is worked out below, and that later adjustment
                                                                ' changes only the amount logged and written to
                                                                ' actionList.
                                                                ExecDoubleKeyAdd(game.Data.StringListObj(zoneKeyList).ID, zoneId, keyName, keyAmount.ToString(), "")
                                                                game.ProcessingObj.AddPLog("Produced ZoneKey:" & keyName & " x" & keyAmount.ToString())
                                                                If keyName.ToLower() = "popcredits" Then
                                                                    privateIncome = CInt(Val(game.Data.StringListObj(zoneKeyList).GetData2(0, zoneId, 1, "privateAssetIncome", 2)))
                                                                    privateIncome += keyAmount
                                                                    game.Data.StringListObj(zoneKeyList).SetData2(0, zoneId, 1, "privateAssetIncome", 2, privateIncome, False)
                                                                End If
                                                                ' Population is logged in hundreds, as the key
                                                                ' amount followed by '00'.
                                                                If keyName.ToLower() = "pop" Then
                                                                    Helper_ZoneLog(zoneId, "Population increased with +" & keyAmount.ToString() & "00 due to Production of Asset '" & assetTypeName & "'.", LogType.PrivateEconomy, LogType.PopChange, -1, 0)
                                                                End If
                                                                If ssfProdBonus <> 0 Then
                                                                    ssfShare2 = CInt(Math.Floor(keyAmount * Math.Abs(ssfProdBonus) / 100))
                                                                    If ssfShare2 > 0 Then
                                                                        If ssfProdBonus > 1 Then
                                                                            game.EventRelatedObj.republicaObj.Helper_GetSSFsellItemEffect(assetId, zoneId, ssfLeader, -1, keyName, CInt(ssfShare2 / 2), True)
                                                                            ssfShare2 -= CInt(ssfShare2 / 2)
                                                                            keyAmount += ssfShare2
                                                                        ElseIf ssfProdBonus < 0 Then
                                                                            game.EventRelatedObj.republicaObj.Helper_GetSSFsellItemEffect(assetId, zoneId, ssfLeader, -1, keyName, CInt(ssfShare2 / 2), True)
                                                                            keyAmount -= ssfShare2
                                                                        End If
                                                                    End If
                                                                End If
                                                                keyLabel = keyName
                                                                If keyNameList > -1 Then
                                                                    keyRow = game.Data.StringListObj(keyNameList).FindRow(0, keyLabel)
                                                                    If keyRow > -1 Then
                                                                        keyLabel = game.Data.StringListObj(keyNameList).Data(keyRow, 1)
                                                                    End If
                                                                End If
                                                                Helper_AssetLog(assetId, "Produced " & keyAmount.ToString() & " " & keyLabel, False)
                                                                game.Data.StringListObj(actionList).AddRowWithData(assetId.ToString(), (3).ToString(), (14).ToString(), keyName.ToString(), keyAmount.ToString())
                                                            ElseIf costType = 4 Then
                                                                itemType = CInt(Val(game.Data.StringListObj(productionList).Data(k, 3)))
                                                                amount = CInt(Val(game.Data.StringListObj(productionList).Data(k, 4)))
                                                                amount = CInt(Math.Floor(amount * levelMod / 100))
                                                                amount = CInt(Math.Floor(amount * damageMod / 100))
                                                                amount = CInt(Math.Floor(amount * prodPct / 100))
                                                                amount = CInt(Math.Floor(amount * (100 + ssfProdBonus) / 100))
                                                                If logisticsMod < 100 Then
                                                                    amount = CInt(Math.Floor(amount * logisticsMod / 100))
                                                                End If
                                                                If assetProdMod > 0 Then
                                                                    amount = CInt(Math.Floor(amount * assetProdMod / 100))
                                                                End If
                                                                If lawBonus > 0 Then
                                                                    Helper_AssetLog(assetId, "Bonus from Laws is " & lawBonus.ToString() & "%", False)
                                                                    amount += CInt(amount * lawBonus / 100)
                                                                End If
                                                                If lawBonus < 0 Then
                                                                    Helper_AssetLog(assetId, "Penalty from Laws is " & lawBonus.ToString() & "%", False)
                                                                    amount -= CInt(amount * Math.Abs(lawBonus) / 100)
                                                                End If
                                                                If lawBonus2 > 0 Then
                                                                    Helper_AssetLog(assetId, "Bonus from Laws is " & lawBonus2.ToString() & "%", False)
                                                                    amount += CInt(amount * lawBonus2 / 100)
                                                                End If
                                                                If game.Data.StringListObj(productionList).Data(k, 6).Length > 0 Then
                                                                    prodBefore = amount
                                                                    game.Data.StringListObj(logicVarList).SetData(0, "PROD", 1, amount, False)
                                                                    game.Data.StringListObj(logicVarList).SetData(0, "ZONEID", 1, zoneId, False)
                                                                    game.Data.StringListObj(logicVarList).SetData(0, "REGIMEID", 1, regimeId, False)
                                                                    game.Data.StringListObj(logicVarList).SetData(0, "ROUND", 1, game.Data.Round, False)
                                                                    ExecSetLogic(game.Data.StringListObj(logicLibList).ID, game.Data.StringListObj(logicVarList).ID, game.Data.StringListObj(productionList).Data(k, 6), 0, "")
                                                                    amount = CInt(Val(game.Data.StringListObj(logicVarList).GetData(0, "PROD", 1)))
                                                                    If Not (prodBefore = amount) And prodBefore > 0 Then
                                                                        prodChange = CInt(amount * 100 / prodBefore)
                                                                        prodChange -= 100
                                                                        pctText = prodChange.ToString()
                                                                        If prodChange > 0 Then
                                                                            pctText = "+" & pctText
                                                                        End If
                                                                        If prodChange <> 0 Then
                                                                            formulaCount += 1
                                                                            Helper_AssetLog(assetId, "Modifiers & Tech <<formula" & formulaCount.ToString() & ";Formula;" & game.Data.StringListObj(productionList).Data(k, 6).Replace(";", ",") & ">> gives " & pctText & "%", 0)
                                                                        End If
                                                                    End If
                                                                End If
                                                                tmp = game.Data.MapObj(0).HexObj(xcor, ycor).Location
                                                                If tmp > -1 Then
                                                                    game.Data.LocObj(tmp).AddLog(801, 0, 0, amount)
                                                                    Helper_AssetLog(assetId, "Produced " & amount.ToString() & " Logistical Extension", False)
                                                                    game.Data.StringListObj(actionList).AddRowWithData(assetId.ToString(), (5).ToString(), (14).ToString(), "Logistical Extension", amount.ToString())
                                                                End If
                                                            ElseIf costType = 5 Then
                                                                keyName = game.Data.StringListObj(productionList).Data(k, 3)
                                                                amount = CInt(Val(game.Data.StringListObj(productionList).Data(k, 4)))
                                                                amount = CInt(Math.Floor(amount * levelMod / 100))
                                                                amount = CInt(Math.Floor(amount * damageMod / 100))
                                                                amount = CInt(Math.Floor(amount * prodPct / 100))
                                                                amount = CInt(Math.Floor(amount * (100 + ssfProdBonus) / 100))
                                                                ' For this cost type, laws and the logistics bonus
                                                                ' come before the logistics and assetProdMod
                                                                ' scaling, the reverse of the order used by the
                                                                ' other cost types.
                                                                If lawBonus > 0 Then
                                                                    Helper_AssetLog(assetId, "Bonus from Laws is " & lawBonus.ToString() & "%", False)
                                                                    amount += CInt(amount * lawBonus / 100)
                                                                End If
                                                                If lawBonus < 0 Then
                                                                    Helper_AssetLog(assetId, "Penalty from Laws is " & lawBonus.ToString() & "%", False)
                                                                    amount -= CInt(amount * Math.Abs(lawBonus) / 100)
                                                                End If
                                                                If lawBonus2 > 0 Then
                                                                    Helper_AssetLog(assetId, "Bonus from Laws is " & lawBonus2.ToString() & "%", False)
                                                                    amount += CInt(amount * lawBonus2 / 100)
                                                                End If
                                                                If (keyName.ToLower() = "truckfreeap" Or keyName.ToLower() = "maglevfreeap") AndAlso logisticsBonus > 0 Then
                                                                    amount += CInt(amount * logisticsBonus / 100)
                                                                    Helper_AssetLog(assetId, "+" & logisticsBonus.ToString() & "% due to Logistical Matrix.", 0)
                                                                End If
                                                                If logisticsMod < 100 Then
                                                                    amount = CInt(Math.Floor(amount * logisticsMod / 100))
                                                                End If
                                                                If assetProdMod > 0 Then
                                                                    amount = CInt(Math.Floor(amount * assetProdMod / 100))
                                                                End If
                                                                If game.Data.StringListObj(productionList).Data(k, 6).Length > 0 Then
                                                                    prodBefore = amount
                                                                    game.Data.StringListObj(logicVarList).SetData(0, "PROD", 1, amount, False)
                                                                    game.Data.StringListObj(logicVarList).SetData(0, "ZONEID", 1, zoneId, False)
                                                                    game.Data.StringListObj(logicVarList).SetData(0, "REGIMEID", 1, regimeId, False)
                                                                    game.Data.StringListObj(logicVarList).SetData(0, "ROUND", 1, game.Data.Round, False)
                                                                    ExecSetLogic(game.Data.StringListObj(logicLibList).ID, game.Data.StringListObj(logicVarList).ID, game.Data.StringListObj(productionList).Data(k, 6), 0, "")
                                                                    amount = CInt(Val(game.Data.StringListObj(logicVarList).GetData(0, "PROD", 1)))
                                                                    If Not (prodBefore = amount) And prodBefore > 0 Then
                                                                        prodChange = CInt(amount * 100 / prodBefore)
                                                                        prodChange -= 100
                                                                        pctText = prodChange.ToString()
                                                                        If prodChange > 0 Then
                                                                            pctText = "+" & pctText
                                                                        End If
                                                                        If prodChange <> 0 Then
                                                                            formulaCount += 1
                                                                            Helper_AssetLog(assetId, "Modifiers & Tech <<formula" & formulaCount.ToString() & ";Formula;" & game.Data.StringListObj(productionList).Data(k, 6).Replace(";", ",") & ">> gives " & pctText & "%", 0)
                                                                        End If
                                                                    End If
                                                                End If
                                                                tmp = game.Data.MapObj(0).HexObj(xcor, ycor).Location
                                                                If tmp > -1 Then
                                                                    hexKeyVar = game.Data.FindLibVar(keyName, dataLib)
                                                                    hexKeyVal = game.Data.MapObj(0).HexObj(xcor, ycor).GetHexLibVarValue(hexKeyVar)
                                                                    If hexKeyVar < 0 Then
                                                                        seDataLib = game.Data.FindLibrary("SE_Data")
                                                                        game.Data.AddLibVar(seDataLib)
                                                                        game.Data.LibVarObj(game.Data.LibVarCounter).name = keyName
                                                                        game.Data.LibVarObj(game.Data.LibVarCounter).type = NewEnums.LibVarType.Hex
                                                                        game.Data.LibVarObj(game.Data.LibVarCounter).valueType = NewEnums.LibVarValueType.Number
                                                                        hexKeyVar = game.Data.LibVarCounter
                                                                    End If
                                                                    If hexKeyVal < 1 Then
                                                                        hexKeyVal = 0
                                                                    End If
                                                                    tmp2 = hexKeyVal
                                                                    If InStr(keyName.ToLower(), "ap") > 0 Then
                                                                        If amount > hexKeyVal Then
                                                                            hexKeyVal = amount
                                                                        End If
                                                                    Else
                                                                        hexKeyVal += amount
                                                                    End If
                                                                    If hexKeyVal > 0 Then
                                                                        game.Data.MapObj(0).HexObj(xcor, ycor).SetHexLibVarValue(hexKeyVar, hexKeyVal)
                                                                    End If
                                                                    keyLabel = keyName
                                                                    If keyNameList > -1 Then
                                                                        keyRow = game.Data.StringListObj(keyNameList).FindRow(0, keyLabel)
                                                                        If keyRow > -1 Then
                                                                            keyLabel = game.Data.StringListObj(keyNameList).Data(keyRow, 1)
                                                                        End If
                                                                    End If
                                                                    If amount = hexKeyVal - tmp2 Then
                                                                        Helper_AssetLog(assetId, "Produced " & amount.ToString() & " " & keyLabel, False)
                                                                    Else
                                                                        Helper_AssetLog(assetId, "Produced " & amount.ToString() & " " & keyLabel & ", but only added " & (hexKeyVal - tmp2).ToString() & " due to prior AP present.", False)
                                                                    End If
                                                                    game.Data.StringListObj(actionList).AddRowWithData(assetId.ToString(), (6).ToString(), (14).ToString(), keyName.ToString(), amount.ToString())
                                                                End If
                                                            End If
                                                            ' Conventional mining depletes MiningReserve by the
                                                            ' output, floored at 0; ice mining leaves it alone.
                                                            If prodType = 41 And xcor > -1 And Not useIceMining Then
                                                                tmp = game.Data.FindLibVar("MiningReserve", dataLib)
                                                                tmp2 = game.Data.MapObj(0).HexObj(xcor, ycor).GetHexLibVarValue(tmp)
                                                                tmp2 -= producedAmount
                                                                If tmp2 < 0 Then
                                                                    tmp2 = 0
                                                                End If
                                                                game.Data.MapObj(0).HexObj(xcor, ycor).SetHexLibVarValue(tmp, tmp2)
                                                            End If
                                                            ' Forest cutting for type 13 with a near target.
                                                            ' After a roll against prodPct, the chance is
                                                            ' max(25, level * 25)% while research key 456 is
                                                            ' below 100, and max(10, level * 10)% once it
                                                            ' reaches 100. Example: a fully paid level 2 asset
                                                            ' converts the hex at 50% before the research and
                                                            ' 20% after.
                                                            If (prodType = 13 And xcor > -1) AndAlso (forestNear(idx) > 0 And forestCoord(idx).onmap And forestNewLandscape(idx) > 0) AndAlso prodPct >= DrawMod.RandyNumber.Next(0, 100) Then
                                                                tmp = CInt(Val(game.Data.StringListObj(assetTypeList).GetData(0, assetType, 2)))
                                                                forestResearch = CInt(Val(game.Data.StringListObj(researchKeyList).GetData2(0, 456, 1, game.Data.RegimeObj(locRegime).id, 2)))
                                                                If forestResearch < 100 Then
                                                                    If DrawMod.RandyNumber.Next(0, 100) < Math.Max(25, tmp * 25) Then
                                                                        game.Data.MapObj(0).HexObj(forestCoord(idx).x, forestCoord(idx).y).LandscapeType = forestNewLandscape(idx)
                                                                        origLandVar2 = game.Data.FindLibVar("originalLandscape", dataLib)
                                                                        game.Data.MapObj(0).HexObj(forestCoord(idx).x, forestCoord(idx).y).SetHexLibVarValue(origLandVar2, forestNewLandscape(idx))
                                                                    End If
                                                                ElseIf DrawMod.RandyNumber.Next(0, 100) < Math.Max(10, tmp * 10) Then
                                                                    game.Data.MapObj(0).HexObj(forestCoord(idx).x, forestCoord(idx).y).LandscapeType = forestNewLandscape(idx)
                                                                    origLandVar3 = game.Data.FindLibVar("originalLandscape", dataLib)
                                                                    game.Data.MapObj(0).HexObj(forestCoord(idx).x, forestCoord(idx).y).SetHexLibVarValue(origLandVar3, forestNewLandscape(idx))
                                                                End If
                                                            End If
                                                            ' Scavenging depletes the hex's Scavenge points by
                                                            ' the output: four points per unit for item 15 and
                                                            ' one point otherwise.
                                                            If prodType = 2 And xcor > -1 Then
                                                                tmp = game.Data.FindLibVar("Scavenge", dataLib)
                                                                tmp2 = game.Data.MapObj(0).HexObj(xcor, ycor).GetHexLibVarValue(tmp)
                                                                scavengeBefore = tmp2
                                                                If costType = 2 And itemType = 15 Then
                                                                    tmp2 -= producedAmount * 4
                                                                Else
                                                                    tmp2 -= producedAmount
                                                                End If
                                                                If tmp2 < 0 Then
                                                                    tmp2 = 0
                                                                End If
                                                                game.Data.MapObj(0).HexObj(xcor, ycor).SetHexLibVarValue(tmp, tmp2)
                                                                ' Only item output other than item 15 goes on to the
                                                                ' artifact checks, and only when the produced item
                                                                ' is 2.
                                                                If costType = 2 And Not (costType = 2 And itemType = 15) Then
                                                                    itemType = CInt(Val(game.Data.StringListObj(productionList).Data(k, 3)))
                                                                    If itemType = 2 Then
                                                                        tmp = game.Data.FindLibVar("artifactType", dataLib)
                                                                        tmp2 = game.Data.MapObj(0).HexObj(xcor, ycor).GetHexLibVarValue(tmp)
                                                                        tmp = game.Data.FindLibVar("artifactQty", dataLib)
                                                                        tmp3 = game.Data.MapObj(0).HexObj(xcor, ycor).GetHexLibVarValue(tmp)
                                                                        tmp = game.Data.FindLibVar("artifactDiscovered", dataLib)
                                                                        tmp4 = game.Data.MapObj(0).HexObj(xcor, ycor).GetHexLibVarValue(tmp)
                                                                        ' AI regimes may discover a hex artifact on their
                                                                        ' own with a 10% chance, 20% at AIHelpCombat 10 and
                                                                        ' 30% at 20.
                                                                        If game.Data.RegimeObj(game.Data.Turn).AI AndAlso (tmp2 > 0 And tmp4 < 1) Then
                                                                            tmp = 10
                                                                            If game.Data.RegimeObj(game.Data.Turn).AIHelpCombat = 10 Then
                                                                                tmp = 20
                                                                            End If
                                                                            If game.Data.RegimeObj(game.Data.Turn).AIHelpCombat = 20 Then
                                                                                tmp = 30
                                                                            End If
                                                                            If DrawMod.RandyNumber.Next(0, 100) < tmp Then
                                                                                tmp4 = 1
                                                                                tmp = game.Data.FindLibVar("artifactDiscovered", dataLib)
                                                                                game.Data.MapObj(0).HexObj(xcor, ycor).SetHexLibVarValue(tmp, tmp4)
                                                                            End If
                                                                        End If
                                                                        ' archeologyBonus widens the artifact roll range by
                                                                        ' 3% per point: a bonus of 10 turns a quantity of
                                                                        ' 200 into 260.
                                                                        tmp3 += CInt(tmp3 * 3 * archeologyBonus / 100)
                                                                        ' Machinery (item 13) and hi-tech (item 14) each
                                                                        ' arrive as one unit when Next(0, n) is at most the
                                                                        ' output, so output 9 against n = 500 succeeds 10
                                                                        ' times in 500, a 2% chance. Artifact types 3, 2 and
                                                                        ' 1 use 1000/250, 500/100 and 250/100 for
                                                                        ' hi-tech/machinery, and other types use 2000/500.
                                                                        ' AI regimes scale both by aiLevel 10, 20 or 30.
                                                                        If tmp4 > 0 And tmp2 > 0 Then
                                                                            hiTechChance = 2000
                                                                            machineryChance = 500
                                                                            If tmp2 = 3 Then
                                                                                hiTechChance = 1000
                                                                                machineryChance = 250
                                                                            End If
                                                                            If tmp2 = 2 Then
                                                                                hiTechChance = 500
                                                                                machineryChance = 100
                                                                            End If
                                                                            If tmp2 = 1 Then
                                                                                hiTechChance = 250
                                                                                machineryChance = 100
                                                                            End If
                                                                            If game.Data.RegimeObj(game.Data.Turn).AI Then
                                                                                If aiLevel = 10 Then
                                                                                    hiTechChance = CInt(hiTechChance * 0.5)
                                                                                    machineryChance = CInt(machineryChance * 0.65)
                                                                                End If
                                                                                If aiLevel = 20 Then
                                                                                    hiTechChance = CInt(hiTechChance * 0.3)
                                                                                    machineryChance = CInt(machineryChance * 0.45)
                                                                                End If
                                                                                If aiLevel = 30 Then
                                                                                    hiTechChance = CInt(hiTechChance * 0.2)
                                                                                    machineryChance = CInt(machineryChance * 0.3)
                                                                                End If
                                                                            End If
                                                                            If localRA.Next(0, machineryChance) <= producedAmount Then
                                                                                game.Data.LocObj(loc).AddLog(104, 13, 0, 1)
                                                                                If IsNothing(game.Data.LocObj(loc).items) Then
                                                                                    game.Data.LocObj(loc).items = New ItemList()
                                                                                End If
                                                                                game.Data.LocObj(loc).items.list.AddWeight(13, 1, 0, 0, 0, 0, 0, True, False, False)
                                                                                Helper_AssetLog(assetId, "Scavenged " & (1).ToString() & "x Machinery.", False)
                                                                                game.Data.StringListObj(actionList).AddRowWithData(assetId.ToString(), (2).ToString(), (14).ToString(), (13).ToString(), (1).ToString())
                                                                            End If
                                                                            If localRA.Next(0, hiTechChance) <= producedAmount Then
                                                                                game.Data.LocObj(loc).AddLog(104, 14, 0, 1)
                                                                                If IsNothing(game.Data.LocObj(loc).items) Then
                                                                                    game.Data.LocObj(loc).items = New ItemList()
                                                                                End If
                                                                                game.Data.LocObj(loc).items.list.AddWeight(14, 1, 0, 0, 0, 0, 0, True, False, False)
                                                                                Helper_AssetLog(assetId, "Scavenged " & (1).ToString() & "x Hi-Tech.", False)
                                                                                game.Data.StringListObj(actionList).AddRowWithData(assetId.ToString(), (2).ToString(), (14).ToString(), (14).ToString(), (1).ToString())
                                                                            End If
                                                                            ' A successful artifact roll picks one artifact
                                                                            ' type, weighted and seeded from turn, coordinates,
                                                                            ' game id and round. Candidates have column 11 equal
                                                                            ' to 10 and a tier (column 9) that suits the hex's
                                                                            ' artifact type: 1 takes tiers up to 2, 2 takes 2 or
                                                                            ' 3, 3 takes 3 and up, and 4 takes 4. The regime's
                                                                            ' owned count rises, a detailed report is added and
                                                                            ' an action card is created for the regime.
                                                                            If localRA.Next(0, tmp3) <= producedAmount Then
                                                                                artifactList = New SimpleList()
                                                                                For artRow = 0 To game.Data.StringListObj(artifactTypeList).Length
                                                                                    conditionVal = CInt(Val(game.Data.StringListObj(artifactTypeList).Data(artRow, 11)))
                                                                                    If conditionVal = 10 Then
                                                                                        ssfTech = CInt(Val(game.Data.StringListObj(artifactTypeList).Data(artRow, 0)))
                                                                                        tempMod = CInt(Val(game.Data.StringListObj(artifactTypeList).Data(artRow, 9)))
                                                                                        If tmp2 = 1 And tempMod <= 2 Or tmp2 = 2 And (tempMod = 2 Or tempMod = 3) Or tmp2 = 3 And tempMod >= 3 Or tmp2 = 4 And tempMod = 4 Then
                                                                                            artifactList.Add(ssfTech, 10, 0, 0, 0, 0, 0, True, False)
                                                                                        End If
                                                                                    End If
                                                                                Next
                                                                                tmp = -1
                                                                                If artifactList.Counter > -1 Then
                                                                                    tmp = artifactList.GetRandomIdbasedOnWeightWithSeed(game.Data.Turn * 5 + xcor * 100 + ycor + CInt(game.Data.GameID / (1 + game.Data.Round)))
                                                                                End If
                                                                                If tmp > 0 And destroyedAssets.FindNr(assetId, -1, -1, -1, -1, -1) = -1 Then
                                                                                    itemName = game.Data.StringListObj(artifactTypeList).GetData(0, tmp, 1)
                                                                                    tmp2 = CInt(Val(game.Data.StringListObj(artifactOwnedList).GetData2(0, regimeId, 1, tmp, 2)))
                                                                                    tmp2 += 1
                                                                                    game.Data.StringListObj(artifactOwnedList).SetData2(0, regimeId, 1, tmp, 2, tmp2, False)
                                                                                    Helper_AddDetailedReportPlusData(DetailType.Artifact, assetId, itemName, -1, tmp)
                                                                                    game.Data.AddActionCard()
                                                                                    tmp3 = game.Data.ActionCardCounter
                                                                                    game.Data.ActionCardObj(tmp3).Title = itemName
                                                                                    game.Data.ActionCardObj(tmp3).TempVar0 = tmp
                                                                                    game.Data.RegimeObj(game.Data.Turn).AddActionCard(tmp3)
                                                                                    artifactList.Remove(tmp)
                                                                                End If
                                                                            ElseIf producedAmount < 1 And scavengeBefore < 1 Then
                                                                                tmp = game.Data.FindLibVar("artifactType", dataLib)
                                                                                game.Data.MapObj(0).HexObj(xcor, ycor).SetHexLibVarValue(tmp, 0)
                                                                                tmp = game.Data.FindLibVar("artifactQty", dataLib)
                                                                                game.Data.MapObj(0).HexObj(xcor, ycor).SetHexLibVarValue(tmp, 0)
                                                                                tmp = game.Data.FindLibVar("artifactDiscovered", dataLib)
                                                                                game.Data.MapObj(0).HexObj(xcor, ycor).SetHexLibVarValue(tmp, 0)
                                                                            End If
                                                                        End If
                                                                    End If
                                                                End If
                                                            End If
                                                        End If
                                                    Next
                                                End If
                                                ssfUpkeepType = CInt(Val(game.Data.StringListObj(assetTypeList).GetData(0, assetType, 10)))
                                                hexLoc = game.Data.MapObj(0).HexObj(xcor, ycor).Location
                                                locTypeNr = -1
                                                If hexLoc > -1 Then
                                                    locTypeNr = game.Data.LocObj(hexLoc).Type
                                                End If
                                                ' Construction progress is the paid percentage
                                                ' scaled by logistics and assetProdMod. With two or
                                                ' more open levels, progress lowers the remaining
                                                ' work and the levels are recounted: 3 levels with
                                                ' 20 done and 50 progress leave 230 work, which is 3
                                                ' levels with 70 done. On the last level, progress
                                                ' completes the asset once it fills the level, and
                                                ' constrProgress is cut to the part used: 70 done
                                                ' plus 50 uses 30.
                                                If underConstr > 0 Then
                                                    game.ProcessingObj.AddPLog("Construction progress at " & prodPct.ToString() & "% of ideal")
                                                    constrProgress = prodPct
                                                    If logisticsMod < 100 Then
                                                        constrProgress = CInt(Math.Floor(constrProgress * logisticsMod / 100))
                                                    End If
                                                    If assetProdMod > 0 Then
                                                        constrProgress = CInt(Math.Floor(constrProgress * assetProdMod / 100))
                                                    End If
                                                    If constrProgress > 0 Then
                                                        tmp = 0
                                                        If constrLevels >= 2 Then
                                                            tmp = 100 * constrLevels
                                                            tmp -= constrDamage
                                                            tmp -= constrProgress
                                                            constrLevels = CInt(Math.Ceiling(tmp / 100))
                                                            constrDamage = constrLevels * 100 - tmp
                                                        ElseIf constrProgress >= 100 Then
                                                            constrLevels = 0
                                                            constrProgress = 100 - constrDamage
                                                            constrDamage = 0
                                                            underConstr = 0
                                                        Else
                                                            tmp = 100
                                                            tmp = CInt(Math.Floor(tmp * constrProgress / 100))
                                                            constrDamage += tmp
                                                            If constrDamage >= 100 Then
                                                                constrProgress = 100 - (constrDamage - tmp)
                                                                constrLevels = 0
                                                                constrDamage = 0
                                                                underConstr = 0
                                                            End If
                                                        End If
                                                        ' Construction columns 7, 8 and 12 are written back,
                                                        ' and actionList records the progress actually used.
                                                        game.Data.StringListObj(assetList).SetData(9, assetId, 7, constrLevels, False)
                                                        game.Data.StringListObj(assetList).SetData(9, assetId, 8, underConstr, False)
                                                        game.Data.StringListObj(assetList).SetData(9, assetId, 12, constrDamage, False)
                                                        game.Data.StringListObj(actionList).AddRowWithData(assetId.ToString(), (4).ToString(), (16).ToString(), "", constrProgress.ToString())
                                                    End If
                                                    ' On completion the asset looks for its previous
                                                    ' level: a type in the same level group (column 14)
                                                    ' one level lower, stepping further down up to 9
                                                    ' times when none exists. An asset of that type on
                                                    ' the same hex is retired. Its assetProdMod and
                                                    ' larger damage pass to the new asset, it joins
                                                    ' destroyedAssets, and list 211 rows of kind 22 and
                                                    ' leader assignments that point to it are moved to
                                                    ' the new id.
                                                    If underConstr = 0 Then
                                                        tmp = CInt(Val(game.Data.StringListObj(assetTypeList).GetData(0, assetType, 2)))
                                                        tmp2 = CInt(Val(game.Data.StringListObj(assetTypeList).GetData(0, assetType, 14)))
                                                        assetProdMod = 0
                                                        If tmp > 1 Then
                                                            tmp -= 1
                                                            tmp2 = CInt(Val(game.Data.StringListObj(assetTypeList).GetData2(14, tmp2, 2, tmp, 0)))
                                                            tries = 0
                                                            While tmp2 < 1 And tmp > 1 And tries < 9
                                                                tmp -= 1
                                                                tries += 1
                                                                tmp2 = CInt(Val(game.Data.StringListObj(assetTypeList).GetData2(14, tmp2, 2, tmp, 0)))
                                                            End While
                                                            If tmp2 > 0 Then
                                                                tmp3 = CInt(Val(game.Data.StringListObj(assetList).GetData3(3, xcor, 4, ycor, 1, tmp2, 9)))
                                                                If tmp3 > 0 Then
                                                                    assetProdMod = CInt(Val(game.Data.StringListObj(assetList).GetData(9, tmp3, 15)))
                                                                    prevDamage = CInt(Val(game.Data.StringListObj(assetList).GetData(9, tmp3, 6)))
                                                                    curDamage = CInt(Val(game.Data.StringListObj(assetList).GetData(9, assetId, 6)))
                                                                    maxDamage = Math.Max(prevDamage, curDamage)
                                                                    If prevDamage > 0 Then
                                                                        game.Data.StringListObj(assetList).SetData(9, assetId, 6, maxDamage, False)
                                                                    End If
                                                                    tmp4 = game.Data.StringListObj(assetList).FindRow(9, tmp3)
                                                                    destroyedAssets.Add(tmp3, 1, 0, 0, 0, 0, 0, True, False)
                                                                    list211 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 211, 0, 0))
                                                                    For tmp4 = 0 To game.Data.StringListObj(list211).Length
                                                                        If CInt(Val(game.Data.StringListObj(list211).Data(tmp4, 0))) = 22 AndAlso CInt(Val(game.Data.StringListObj(list211).Data(tmp4, 2))) = regimeId AndAlso CInt(Val(game.Data.StringListObj(list211).Data(tmp4, 1))) = tmp3 Then
                                                                            game.Data.StringListObj(list211).Data(tmp4, 1) = assetId.ToString()
                                                                        End If
                                                                    Next
                                                                    If game.Data.StringListObj(leaderAssignList).Width >= 2 Then
                                                                        For tmp4 = 0 To game.Data.StringListObj(leaderAssignList).Length
                                                                            If CInt(Val(game.Data.StringListObj(leaderAssignList).Data(tmp4, 2))) = tmp3 Then
                                                                                game.Data.StringListObj(leaderAssignList).Data(tmp4, 2) = assetId.ToString()
                                                                            End If
                                                                        Next
                                                                    End If
                                                                End If
                                                            End If
                                                        End If
                                                        ' Column 15 is written even when no predecessor was
                                                        ' found, which sets a new asset's assetProdMod to 0.
                                                        game.Data.StringListObj(assetList).SetData(9, assetId, 15, assetProdMod, False)
                                                        ' A finished asset away from the landing location,
                                                        ' on a hex with a location and a positive
                                                        ' ownZoneFlag, founds a new zone through
                                                        ' Helper_NewZone, and the flag is then cleared.
                                                        If landingX > -1 And Not (landingX = xcor And landingY = ycor) Then
                                                            ownFlagVar2 = game.Data.FindLibVar("ownZoneFlag", dataLib)
                                                            ownFlag = game.Data.MapObj(0).HexObj(xcor, ycor).GetHexLibVarValue(ownFlagVar2)
                                                            If hexLoc > -1 AndAlso ownFlag > 0 Then
                                                                Helper_NewZone(xcor, ycor)
                                                                game.Data.MapObj(0).HexObj(xcor, ycor).SetHexLibVarValue(ownFlagVar2, 0)
                                                            End If
                                                        End If
                                                        Helper_SetLocationTypeForHex(xcor, ycor, xcor, ycor)
                                                        Helper_AssetLog(assetId, "Finished construction", False)
                                                    End If
                                                    If prodPct = 0 Or constrProgress = 0 Then
                                                        game.ProcessingObj.AddPLog("No construction progress due to lack of items or logistics")
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                    ' From designer level 185, public assets above level 1 and
                                    ' above levelDivisor may downgrade when the zone's 'city' key
                                    ' times levelDivisor is below their level. The chance is 10%
                                    ' per step of ceil((level - city) / levelDivisor): level 4,
                                    ' divisor 1 and city 2 give 20%. A downgrade swaps the type
                                    ' for the next lower level in the same group, and a positive
                                    ' production column gets the same value.
                                    If (publicAsset > 0 And assetLevel > 1 And underConstr < 1) AndAlso CInt(Val(game.Data.Designer)) >= 185 AndAlso assetLevel > levelDivisor Then
                                        cityLevel = CInt(Val(game.Data.StringListObj(zoneKeyList).GetData2(0, zoneId, 1, "city", 2)))
                                        cityLevel *= levelDivisor
                                        downgradeChance = assetLevel - cityLevel
                                        If downgradeChance > 0 And levelDivisor > 0 Then
                                            downgradeChance = CInt(Math.Ceiling(downgradeChance / levelDivisor))
                                            If DrawMod.RandyNumber.Next(0, 100) < downgradeChance * 10 Then
                                                Helper_AssetLog(assetId, "Has a " & (downgradeChance * 10).ToString() & "% chance to downgrade a Level. Which materialized.", True)
                                                tmp4 = game.Data.StringListObj(assetList).FindRow(9, assetId)
                                                levelGroup = CInt(Val(game.Data.StringListObj(assetTypeList).GetData(0, assetType, 14)))
                                                tmp5 = CInt(Val(game.Data.StringListObj(assetTypeList).GetData2(14, levelGroup, 2, assetLevel - 1, 0)))
                                                If tmp5 > -1 Then
                                                    game.Data.StringListObj(assetList).Data(tmp4, 1) = tmp5.ToString()
                                                    If CInt(Val(game.Data.StringListObj(assetList).Data(tmp4, 5))) > 0 Then
                                                        game.Data.StringListObj(assetList).Data(tmp4, 5) = tmp5.ToString()
                                                    End If
                                                End If
                                            Else
                                                Helper_AssetLog(assetId, "Has a " & (downgradeChance * 10).ToString() & "% chance to downgrade a Level. Which did not happen this round.", True)
                                            End If
                                        End If
                                    End If
                                    ' An asset whose damage rose in this call above 200 per level
                                    ' risks destruction at ceil(excess / 10)%. Example: a level 2
                                    ' asset at 460 damage has a 6% chance. The removal is deferred
                                    ' through destroyedAssets.
                                    If startDamage < damagePoints AndAlso damagePoints > 200 * assetLevel Then
                                        tmp = damagePoints - 200 * assetLevel
                                        tmp = CInt(Math.Ceiling(tmp / 10))
                                        If DrawMod.RandyNumber.Next(0, 100) < tmp AndAlso destroyedAssets.FindNr(assetId, -1, -1, -1, -1, -1) = -1 Then
                                            game.ProcessingObj.AddPLog(tmp.ToString() & "% chance materialized. Asset was destroyed. Asset had " & damagePoints.ToString() & " damage points.")
                                            tmp4 = game.Data.StringListObj(assetList).FindRow(9, assetId)
                                            destroyedAssets.Add(assetId, 1, 0, 0, 0, 0, 0, True, False)
                                        End If
                                    End If
                                    ' Mining assets (category 2) are removed once the reserve is
                                    ' spent. From designer level 188 this needs a mining type
                                    ' above 0 other than 5 and MiningEase below 2. Before level
                                    ' 188 the landscape mining value must be 0 or less instead of
                                    ' the ease check.
                                    If assetCategory = 2 Then
                                        tmp = game.Data.FindLibVar("MiningReserve", dataLib)
                                        tmp4 = game.Data.FindLibVar("MiningType", dataLib)
                                        tmp5 = game.Data.FindLibVar("MiningEase", dataLib)
                                        tmp2 = game.Data.MapObj(0).HexObj(xcor, ycor).GetHexLibVarValue(tmp)
                                        tmp6 = game.Data.MapObj(0).HexObj(xcor, ycor).GetHexLibVarValue(tmp5)
                                        tmp4 = game.Data.MapObj(0).HexObj(xcor, ycor).GetHexLibVarValue(tmp4)
                                        tmp3 = CInt(Val(game.Data.StringListObj(miningList).GetData2(0, game.Data.MapObj(0).HexObj(xcor, ycor).LandscapeType, 1, miningCol, 2)))
                                        If destroyedAssets.FindNr(assetId, -1, -1, -1, -1, -1) = -1 AndAlso (CintVal(game.Data.Designer) >= 188 And tmp2 <= 0 And tmp4 > 0 And Not (tmp4 = 5) And (tmp6 < 2 And tmp2 <= 0) Or CintVal(game.Data.Designer) < 188 And tmp2 <= 0 And tmp3 <= 0 And tmp4 > 0 And Not (tmp4 = 5)) Then
                                            game.ProcessingObj.AddPLog("Asset was destroyed. Because of reserved depleted.")
                                            tmp4 = game.Data.StringListObj(assetList).FindRow(9, assetId)
                                            removedType = CInt(Val(game.Data.StringListObj(assetList).GetData(9, assetId, 1)))
                                            destroyedAssets.Add(assetId, 1, 0, 0, 0, 0, 0, True, False)
                                            ' Human regimes get a cinematic. cinNr is one above
                                            ' the highest column 0 value divided by 10 and at
                                            ' least 1: a highest value of 40 gives 5. With the new
                                            ' graphics, two rows at cinNr * 10 carry the zone id
                                            ' and cause code 1; the scavenge and forest removals
                                            ' use codes 2 and 3.
                                            If removedType > 0 And Not game.Data.RegimeObj(game.Data.Turn).AI Then
                                                cinList = game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(971)))
                                                cinNr = game.Data.StringListObj(cinList).GetHighestValue(0, False)
                                                cinNr = CInt(cinNr / 10)
                                                If cinNr < 0 Then
                                                    cinNr = 0
                                                End If
                                                cinNr += 1
                                                If cinNr < 1 Then
                                                    cinNr = 1
                                                End If
                                                removedName = game.Data.StringListObj(assetTypeList).GetData(0, removedType, 1)
                                                cinText = removedName & " (" & xcor.ToString() & "," & ycor.ToString() & ") was removed because of Resource reserves having been depleted."
                                                cinTitle = "Resource depletion"
                                                Helper_AddCinematic(cinNr, cinTitle, cinText, "", "shadow/complex1/121.jpg", 3, -1, Nothing, -1, -1, "", "")
                                                If game.HandyFunctionsObj.useNewGfxVidcom("", -1) Then
                                                    cinRow = cinNr * 10
                                                    cinVal = zoneId
                                                    If cinVal > 0 Then
                                                        game.Data.StringListObj(cinList).AddRowWithData(cinRow.ToString(), "", "", "101", "", "", "", "", cinVal.ToString(), "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                                    End If
                                                    cinVal = 1
                                                    If cinVal > 0 Then
                                                        game.Data.StringListObj(cinList).AddRowWithData(cinRow.ToString(), "", "", "111", "", "", "", "", cinVal.ToString(), "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                    ' Scavenging assets (category 3) are removed once their hex
                                    ' has no Scavenge points left.
                                    If assetCategory = 3 Then
                                        tmp = game.Data.FindLibVar("Scavenge", dataLib)
                                        tmp2 = game.Data.MapObj(0).HexObj(xcor, ycor).GetHexLibVarValue(tmp)
                                        If tmp2 <= 0 And destroyedAssets.FindNr(assetId, -1, -1, -1, -1, -1) = -1 Then
                                            game.ProcessingObj.AddPLog("Asset was destroyed. Because of reserves depleted.")
                                            tmp4 = game.Data.StringListObj(assetList).FindRow(9, assetId)
                                            removedType2 = CInt(Val(game.Data.StringListObj(assetList).GetData(9, assetId, 1)))
                                            destroyedAssets.Add(assetId, 1, 0, 0, 0, 0, 0, True, False)
                                            If removedType2 > 0 And Not game.Data.RegimeObj(game.Data.Turn).AI Then
                                                cinList2 = game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(971)))
                                                cinNr2 = game.Data.StringListObj(cinList2).GetHighestValue(0, False)
                                                cinNr2 = CInt(cinNr2 / 10)
                                                If cinNr2 < 0 Then
                                                    cinNr2 = 0
                                                End If
                                                cinNr2 += 1
                                                If cinNr2 < 1 Then
                                                    cinNr2 = 1
                                                End If
                                                removedName2 = game.Data.StringListObj(assetTypeList).GetData(0, removedType2, 1)
                                                cinText2 = removedName2 & " (" & xcor.ToString() & "," & ycor.ToString() & ") was removed because of Scavenge Points having been depleted."
                                                cinTitle2 = "Scavenge Points depleted"
                                                Helper_AddCinematic(cinNr2, cinTitle2, cinText2, "", "shadow/complex1/121.jpg", 3, -1, Nothing, -1, -1, "", "")
                                                If game.HandyFunctionsObj.useNewGfxVidcom("", -1) Then
                                                    cinRow2 = cinNr2 * 10
                                                    cinVal2 = zoneId
                                                    If cinVal2 > 0 Then
                                                        game.Data.StringListObj(cinList2).AddRowWithData(cinRow2.ToString(), "", "", "101", "", "", "", "", cinVal2.ToString(), "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                                    End If
                                                    cinVal2 = 2
                                                    If cinVal2 > 0 Then
                                                        game.Data.StringListObj(cinList2).AddRowWithData(cinRow2.ToString(), "", "", "111", "", "", "", "", cinVal2.ToString(), "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                    ' Finished, producing forestry assets (category 12) are
                                    ' removed when no forest is left in reach. Level 1 assets
                                    ' check the near and mid values, and higher levels also check
                                    ' the far value.
                                    If (assetCategory = 12 And production > 0 And underConstr < 1) AndAlso (assetLevel = 1 And forestNear(idx) <= 0 And forestMid(idx) <= 0 Or assetLevel >= 2 And forestNear(idx) <= 0 And forestMid(idx) <= 0 And forestFar(idx) <= 0) AndAlso destroyedAssets.FindNr(assetId, -1, -1, -1, -1, -1) = -1 Then
                                        game.ProcessingObj.AddPLog("Asset was destroyed. Because of forests depleted.")
                                        tmp4 = game.Data.StringListObj(assetList).FindRow(9, assetId)
                                        removedType3 = CInt(Val(game.Data.StringListObj(assetList).GetData(9, assetId, 1)))
                                        destroyedAssets.Add(assetId, 1, 0, 0, 0, 0, 0, True, False)
                                        If removedType3 > 0 And Not game.Data.RegimeObj(game.Data.Turn).AI Then
                                            cinList3 = game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(971)))
                                            cinNr3 = game.Data.StringListObj(cinList3).GetHighestValue(0, False)
                                            cinNr3 = CInt(cinNr3 / 10)
                                            If cinNr3 < 0 Then
                                                cinNr3 = 0
                                            End If
                                            cinNr3 += 1
                                            If cinNr3 < 1 Then
                                                cinNr3 = 1
                                            End If
                                            removedName3 = game.Data.StringListObj(assetTypeList).GetData(0, removedType3, 1)
                                            cinText3 = removedName3 & " (" & xcor.ToString() & "," & ycor.ToString() & ") was removed because of Forests having been depleted."
                                            cinTitle3 = "Forests depleted"
                                            Helper_AddCinematic(cinNr3, cinTitle3, cinText3, "", "shadow/complex1/121.jpg", 3, -1, Nothing, -1, -1, "", "")
                                            If game.HandyFunctionsObj.useNewGfxVidcom("", -1) Then
                                                cinRow3 = cinNr3 * 10
                                                cinVal3 = zoneId
                                                If cinVal3 > 0 Then
                                                    game.Data.StringListObj(cinList3).AddRowWithData(cinRow3.ToString(), "", "", "101", "", "", "", "", cinVal3.ToString(), "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                                End If
                                                cinVal3 = 3
                                                If cinVal3 > 0 Then
                                                    game.Data.StringListObj(cinList3).AddRowWithData(cinRow3.ToString(), "", "", "111", "", "", "", "", cinVal3.ToString(), "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        Next
                    Next
                End If
            End If
        Next

        'Remove assets at sea and assets marked as destroyed
        For idx = 0 To game.Data.StringListObj(assetList).Length
            seaAsset = CInt(Val(game.Data.StringListObj(assetList).Data(idx, 9)))
            seaX = CInt(Val(game.Data.StringListObj(assetList).Data(idx, 3)))
            seaY = CInt(Val(game.Data.StringListObj(assetList).Data(idx, 4)))
            ' Any asset standing on a sea hex is added to destroyedAssets as well.
            If seaAsset > 0 AndAlso seaX > -1 AndAlso game.HandyFunctionsObj.IsHexSea(seaX, seaY, 0) Then
                destroyedAssets.Add(seaAsset, 1, 0, 0, 0, 0, 0, True, False)
            End If
        Next
        ' Destroyed assets are removed by id rather than by row, because rows shift as earlier
        ' removals happen; ids already gone are skipped.
        For idx = 0 To destroyedAssets.Counter
            tmp = destroyedAssets.Id(idx)
            tmp2 = game.Data.StringListObj(assetList).FindRow(9, tmp)
            If tmp2 > -1 Then
                game.Data.StringListObj(assetList).RemoveRow(tmp2)
            End If
        Next
        ' Sea hexes lose their zone when that zone's column 1 is 1: the matrix entry is cleared
        ' and the Zones variable is removed from the hex.
        tmp3 = game.Data.FindLibVar("Zones", dataLib)
        For mapX = 0 To mapWidth
            For mapY = 0 To mapHeight
                If game.HandyFunctionsObj.IsHexSea(mapX, mapY, 0) Then
                    tmp = zoneMatrix.Value(mapX, mapY)
                    If tmp > 0 Then
                        tmp2 = CInt(Val(game.Data.StringListObj(zoneList).GetData(0, tmp, 1)))
                        If tmp2 = 1 Then
                            zoneMatrix.Value(mapX, mapY) = 0
                            game.Data.MapObj(0).HexObj(mapX, mapY).RemoveHexLibVar(tmp3)
                        End If
                    End If
                End If
            Next
        Next
        ' holdList rows are dropped for assets that no longer exist or are no longer under
        ' construction. Walking backwards keeps the indexes still to be visited valid while rows
        ' are removed.
        For idx = game.Data.StringListObj(holdList).Length To 0 Step -1
            tmp = CInt(Val(game.Data.StringListObj(holdList).Data(idx, 0)))
            tmp3 = 0
            tmp2 = game.Data.StringListObj(assetList).FindRow(9, tmp)
            If tmp2 > -1 Then
                tmp4 = CInt(Val(game.Data.StringListObj(assetList).Data(tmp2, 8)))
                If tmp4 < 1 Then
                    tmp3 = 1
                End If
            Else
                tmp3 = 1
            End If
            If tmp3 = 1 Then
                game.Data.StringListObj(holdList).RemoveRow(idx)
            End If
        Next
        ' With costs charged and all zones selected, assets without a zone on hexes of the regime
        ' on turn take 100 damage and have columns 11, 13 and 14 zeroed. They may then be
        ' destroyed by the same excess-damage rule, and those still under construction are removed
        ' outright. The backward walk keeps the indexes still to be visited valid.
        If free = 0 And dataId = -1 Then
            For idx = game.Data.StringListObj(assetList).Length To 0 Step -1
                assetZone = CInt(Val(game.Data.StringListObj(assetList).Data(idx, 0)))
                publicAsset = CInt(Val(game.Data.StringListObj(assetTypeList).GetData(0, assetType, 5)))
                If assetZone < 1 Then
                    assetId = CInt(Val(game.Data.StringListObj(assetList).Data(idx, 9)))
                    assetType = CInt(Val(game.Data.StringListObj(assetList).Data(idx, 1)))
                    assetLevel = CInt(Val(game.Data.StringListObj(assetList).Data(idx, 2)))
                    xcor = CInt(Val(game.Data.StringListObj(assetList).Data(idx, 3)))
                    ycor = CInt(Val(game.Data.StringListObj(assetList).Data(idx, 4)))
                    production = CInt(Val(game.Data.StringListObj(assetList).Data(idx, 5)))
                    damagePoints = CInt(Val(game.Data.StringListObj(assetList).Data(idx, 6)))
                    startDamage2 = damagePoints
                    underConstr = CInt(Val(game.Data.StringListObj(assetList).Data(idx, 8)))
                    constrLevels = CInt(Val(game.Data.StringListObj(assetList).Data(idx, 7)))
                    assetTypeName = game.Data.StringListObj(assetTypeList).GetData(0, assetType, 1)
                    publicAsset = CInt(Val(game.Data.StringListObj(assetTypeList).GetData(0, assetType, 5)))
                    assetCategory = CInt(Val(game.Data.StringListObj(assetTypeList).GetData(0, assetType, 4)))
                    miningCol = CInt(Val(game.Data.StringListObj(assetTypeList).GetData(0, assetType, 9)))
                    constrDamage2 = CInt(Val(game.Data.StringListObj(assetList).Data(idx, 12)))
                    landingLocId = -1
                    landingLoc = -1
                    landingX = -1
                    landingY = -1
                    If game.Data.MapObj(0).HexObj(xcor, ycor).Regime = game.Data.Turn Then
                        damagePoints += 100
                        game.Data.StringListObj(assetList).Data(idx, 6) = damagePoints.ToString()
                        game.Data.StringListObj(assetList).Data(idx, 11) = "0"
                        game.Data.StringListObj(assetList).Data(idx, 13) = "0"
                        game.Data.StringListObj(assetList).Data(idx, 14) = "0"
                        If startDamage2 < damagePoints AndAlso damagePoints > 200 * assetLevel Then
                            tmp = damagePoints - 200 * assetLevel
                            tmp = CInt(Math.Ceiling(tmp / 10))
                            If DrawMod.RandyNumber.Next(0, 100) < tmp Then
                                game.ProcessingObj.AddPLog("Asset was destroyed. At LackOfUpkeep = " & damagePoints.ToString())
                                tmp4 = game.Data.StringListObj(assetList).FindRow(9, assetId)
                                If tmp4 > -1 Then
                                    game.Data.StringListObj(assetList).RemoveRow(tmp4)
                                End If
                            End If
                        End If
                        If underConstr > 0 Then
                            game.ProcessingObj.AddPLog("Asset under construction was destroyed because of not in a Zone.")
                            tmp4 = game.Data.StringListObj(assetList).FindRow(9, assetId)
                            If tmp4 > -1 Then
                                game.Data.StringListObj(assetList).RemoveRow(tmp4)
                            End If
                        End If
                    End If
                End If
            Next
        End If
        ' ownZoneFlag is cleared on owned hexes that have no location, or no asset whose column 8
        ' is 1, so only hexes with such an asset keep the flag.
        ownFlagVar = game.Data.FindLibVar("ownZoneFlag", dataLib)
        For mapX = 0 To game.Data.MapObj(0).MapWidth
            For mapY = 0 To game.Data.MapObj(0).MapHeight
                If game.Data.MapObj(0).HexObj(mapX, mapY).Regime = game.Data.Turn Then
                    ownFlag2 = game.Data.MapObj(0).HexObj(mapX, mapY).GetHexLibVarValue(ownFlagVar)
                    If ownFlag2 > 0 Then
                        validCheck = True
                        If game.Data.MapObj(0).HexObj(mapX, mapY).Location = -1 Then
                            validCheck = False
                        Else
                            tmp = CInt(Val(game.Data.StringListObj(assetList).GetData3(3, mapX, 4, mapY, 8, 1, 9)))
                            If tmp < 1 Then
                                validCheck = False
                            End If
                        End If
                        If Not validCheck Then
                            game.Data.MapObj(0).HexObj(mapX, mapY).SetHexLibVarValue(ownFlagVar, 0)
                        End If
                    End If
                End If
            Next
        Next
        ' Writes the credits value read at the start of the call back to the regime key list, so
        ' the entry holds that value when the call ends.
        game.Data.StringListObj(regimeKeyList).SetData2(0, regimeId, 1, "credits", 2, credits, False)
        ' For zones owned by this regime (column 8), the penalty used in this call is kept as
        ' publicProdPenaltyApplied, and publicProdPenalty is reset to 0.
        For idx = 0 To game.Data.StringListObj(zoneList).Length
            zoneNr = CInt(Val(game.Data.StringListObj(zoneList).Data(idx, 0)))
            zoneLocId = CInt(Val(game.Data.StringListObj(zoneList).Data(idx, 6)))
            zoneOwner = CInt(Val(game.Data.StringListObj(zoneList).Data(idx, 8)))
            If zoneOwner = regimeId Then
                tmp = CInt(Val(game.Data.StringListObj(zoneKeyList).GetData2(0, zoneNr, 1, "publicProdPenalty", 2)))
                game.Data.StringListObj(zoneKeyList).SetData2(0, zoneNr, 1, "publicProdPenaltyApplied", 2, tmp, True)
                game.Data.StringListObj(zoneKeyList).SetData2(0, zoneNr, 1, "publicProdPenalty", 2, 0, False)
            End If
        Next
        ' With free set to 1, maximization points and the turn's old logs are reset after
        ' production.
        If free = 1 Then
            Helper_ClearMaximizationPoints()
            Helper_ResetAllOldLogsForTurn(False)
        End If

        'Special faction points for leaders
        If polEnable Then
            ' destroyedSSF lists leaders holding a type 2 SSF, and addSSP counts each leader's
            ' type 3 SSFs as a weight.
            destroyedSSF = New SimpleList()
            addSSP = New SimpleList()
            ' Two backward passes over the assignments keep the rows still to be visited in place
            ' as rows are removed. Phase 1 handles SSF types 3 and 4 and phase 2 handles type 2.
            ' Leaders must belong to this regime, checked through leader column 5.
            For phase = 1 To 2
                For idx = game.Data.StringListObj(leaderAssignList).Length To 0 Step -1
                    tmp = CInt(Val(game.Data.StringListObj(leaderAssignList).Data(idx, 0)))
                    tmp2 = CInt(Val(game.Data.StringListObj(leaderAssignList).Data(idx, 1)))
                    tmp3 = CInt(Val(game.Data.StringListObj(ssfTypeList).GetData(0, tmp2, 4)))
                    itemName = game.Data.StringListObj(ssfTypeList).GetData(0, tmp2, 1)
                    tmp4 = CInt(Val(game.Data.StringListObj(leaderList).GetData(0, tmp, 5)))
                    If tmp4 <> regimeId Then
                        tmp3 = 0
                    End If
                    If phase = 1 And tmp3 = 2 Then
                        tmp3 = 0
                    End If
                    If phase = 2 And Not (tmp3 = 2) Then
                        tmp3 = 0
                    End If
                    ' A type 2 SSF's asset is the one in the leader's assignment with SSF type
                    ' 100929. If that asset stands on a hex no longer owned by the regime on turn,
                    ' its row is removed and the SSF earns nothing.
                    If tmp3 = 2 Then
                        ssfAsset = CInt(Val(game.Data.StringListObj(leaderAssignList).GetData2(0, tmp, 1, 100929, 2)))
                        xcor = CInt(Val(game.Data.StringListObj(assetList).GetData(9, ssfAsset, 3)))
                        ycor = CInt(Val(game.Data.StringListObj(assetList).GetData(9, ssfAsset, 4)))
                        If (xcor > -1 And ycor > -1) AndAlso game.Data.MapObj(0).HexObj(xcor, ycor).Regime <> game.Data.Turn Then
                            conditionVal = game.Data.StringListObj(assetList).FindRow(9, ssfAsset)
                            game.Data.StringListObj(assetList).RemoveRow(conditionVal)
                            tmp3 = 0
                        End If
                    End If
                    If tmp3 = 4 Or tmp3 = 3 Or tmp3 = 2 Then
                        If tmp3 = 2 Then
                            destroyedSSF.Add(tmp, 1, 0, 0, 0, 0, 0, True, False)
                        End If
                        If tmp3 = 3 Then
                            addSSP.AddWeight(tmp, 1, 0, 0, 0, 0, 0, True, False, False)
                        End If
                        ssfAsset2 = CInt(Val(game.Data.StringListObj(leaderAssignList).GetData2(0, tmp, 1, 100929, 2)))
                        ssfTech = CInt(Val(game.Data.StringListObj(ssfTypeList).GetData(0, tmp2, 8)))
                        conditionVal = CInt(Val(game.Data.StringListObj(ssfTypeList).GetData(0, tmp2, 11)))
                        tmp4 = CInt(game.EventRelatedObj.republicaObj.CONST_SSF_SSP * ssfTech / 100)
                        effText = ""
                        ' Type 3 earnings are scaled by the compound asset's column 11 efficiency,
                        ' the output percentage stored during production: 20 SSP at 52% gives 10.
                        ' Without a compound the SSF earns 0.
                        If tmp3 = 3 Then
                            If ssfAsset2 > 0 Then
                                tempMod = CInt(Val(game.Data.StringListObj(assetList).GetData(9, ssfAsset2, 11)))
                                tmp4 = CInt(tmp4 * tempMod / 100)
                                effText = " Compound is operating at " & tempMod.ToString() & "% efficiency."
                            Else
                                tmp4 = 0
                            End If
                        End If
                        ' The virtus and stat scaling here matches the per-asset version in the
                        ' zone loop, but it rounds with CInt where that version rounds up.
                        If virtus > 1000 Then
                            virtus = 1000
                        End If
                        If conditionVal = 1 Then
                            tempMod = Math.Max(1000 - virtus, oligarchyScore * 10)
                            tmp4 = CInt(tmp4 * tempMod / 1000)
                        End If
                        If conditionVal = 2 Then
                            tempMod = Math.Max(1000 - virtus, oligarchyScore * 10)
                            tmp4 = CInt(tmp4 * tempMod / 1000)
                        End If
                        If conditionVal = 4 And hasMetaFramework Then
                            tempMod = Math.Min(1000, CInt(virtus * 1.5))
                            tmp4 = CInt(tmp4 * tempMod / 1000)
                        End If
                        If conditionVal = 4 And Not hasMetaFramework Then
                            tempMod = Math.Min(1000, virtus)
                            tmp4 = CInt(tmp4 * tempMod / 1000)
                        End If
                        If conditionVal = 5 And hasMetaHuman Then
                            tempMod = Math.Min(1000, CInt(virtus * 1.5))
                            tmp4 = CInt(tmp4 * tempMod / 1000)
                        End If
                        If conditionVal = 5 And Not hasMetaHuman Then
                            tempMod = Math.Min(1000, virtus)
                            tmp4 = CInt(tmp4 * tempMod / 1000)
                        End If
                        If conditionVal = 7 Then
                            tempMod = virtus
                            tmp4 = CInt(tmp4 * tempMod / 1000)
                        End If
                        If conditionVal = 8 Then
                            tempMod = virtus
                            tmp4 = CInt(tmp4 * tempMod / 1000)
                        End If
                        If conditionVal = 9 Then
                            tempMod = virtus
                            tmp4 = CInt(tmp4 * tempMod / 1000)
                        End If
                        If conditionVal = 2 Then
                            tmp4 = CInt(tmp4 * govFist / 33)
                        End If
                        If conditionVal = 4 Then
                            tmp4 = CInt(tmp4 * govHeart / 33)
                        End If
                        If conditionVal = 5 Then
                            tmp4 = CInt(tmp4 * econCommerce / 33)
                        End If
                        If conditionVal = 6 Then
                            tmp4 = CInt(tmp4 * govMind / 33)
                        End If
                        If conditionVal = 7 Then
                            tmp4 = CInt(tmp4 * econGovernment / 33)
                        End If
                        If conditionVal = 9 Then
                            tmp4 = CInt(tmp4 * econEnforcement / 33)
                        End If
                        ' Payment works as in the production loop: upkeep comes from leader column
                        ' 40, SSP goes to column 86, and a failed payment risks losing the SSF on
                        ' a 25% roll. Losing a type 2 SSF also removes its compound asset, unless
                        ' the leader has type 3 SSFs counted.
                        If tmp4 > 0 Then
                            ssfUpkeepType = CInt(Val(game.Data.StringListObj(ssfTypeList).GetData(0, tmp2, 10)))
                            upkeepTax = CInt(game.EventRelatedObj.republicaObj.CONST_SSF_UPKEEPCOST * ssfUpkeepType / 100)
                            ssfUpkeep = CInt(Val(game.Data.StringListObj(leaderList).GetData(0, tmp, 40)))
                            If ssfUpkeep >= upkeepTax Then
                                ssfUpkeep -= upkeepTax
                                game.Data.StringListObj(leaderList).SetData(0, tmp, 40, ssfUpkeep, False)
                                tmp5 = CInt(Val(game.Data.StringListObj(leaderList).GetData(0, tmp, 86)))
                                tmp5 += tmp4
                                game.Data.StringListObj(leaderList).SetData(0, tmp, 86, tmp5, False)
                                game.EventRelatedObj.AddLeaderLog(tmp, "Received " & tmp4.ToString() & " SSP from " & itemName & "." & effText)
                            ElseIf DrawMod.RandyNumber.Next(0, 100) < 25 Then
                                game.EventRelatedObj.AddLeaderLog(tmp, "Due to inability to pay upkeep for " & itemName & " the SSF was lost.")
                                If tmp3 = 2 And addSSP.FindWeight(tmp, -1, -1, -1, -1, -1) <= 0 Then
                                    rowNr = game.Data.StringListObj(assetList).FindRow(9, ssfAsset2)
                                    game.Data.StringListObj(assetList).RemoveRow(rowNr)
                                End If
                                game.Data.StringListObj(leaderAssignList).RemoveRow(idx)
                            Else
                                game.EventRelatedObj.AddLeaderLog(tmp, "Was not able to pay upkeep for " & itemName & ".")
                            End If
                        End If
                    End If
                Next
            Next
            ' Leaders with type 3 SSFs and a type 2 compound have the compound's asset type set to
            ' 190 plus a tier from their count. A count of 1 gives tier 1, 2 to 3 give 2, 4 to 7
            ' give 3, 8 to 15 give 4, and 16 or more give 5; 5 SSFs make type 193. Leaders with
            ' type 3 SSFs but no compound lose those assignments.
            For idx = 0 To addSSP.Counter
                tmp = addSSP.Id(idx)
                tmp2 = destroyedSSF.FindWeight(tmp, -1, -1, -1, -1, -1)
                If tmp2 > 0 Then
                    ssfAsset3 = CInt(Val(game.Data.StringListObj(leaderAssignList).GetData2(0, tmp, 1, 100929, 2)))
                    tmp3 = addSSP.Weight(idx)
                    tmp4 = 1
                    If tmp3 >= 2 Then
                        tmp4 = 2
                    End If
                    If tmp3 >= 4 Then
                        tmp4 = 3
                    End If
                    If tmp3 >= 8 Then
                        tmp4 = 4
                    End If
                    If tmp3 >= 16 Then
                        tmp4 = 5
                    End If
                    game.Data.StringListObj(assetList).SetData(9, ssfAsset3, 1, 190 + tmp4, False)
                Else
                    leaderNr = addSSP.Id(idx)
                    For k = game.Data.StringListObj(leaderAssignList).Length To 0 Step -1
                        tmp = CInt(Val(game.Data.StringListObj(leaderAssignList).Data(k, 0)))
                        If tmp = leaderNr Then
                            tmp2 = CInt(Val(game.Data.StringListObj(leaderAssignList).Data(k, 1)))
                            tmp3 = CInt(Val(game.Data.StringListObj(ssfTypeList).GetData(0, tmp2, 4)))
                            itemName = game.Data.StringListObj(ssfTypeList).GetData(0, tmp2, 1)
                            tmp4 = CInt(Val(game.Data.StringListObj(leaderList).GetData(0, tmp, 5)))
                            If tmp4 <> regimeId Then
                                tmp3 = 0
                            End If
                            If tmp3 = 3 Then
                                game.Data.StringListObj(leaderAssignList).RemoveRow(k)
                            End If
                        End If
                    Next
                End If
            Next
            ' A compound whose leader has no type 3 SSFs is set to asset type 191, the lowest
            ' tier.
            For idx = 0 To destroyedSSF.Counter
                tmp2 = destroyedSSF.Id(idx)
                tmp = addSSP.FindWeight(tmp2, -1, -1, -1, -1, -1)
                If tmp2 > 0 And tmp <= 0 Then
                    ssfAsset4 = CInt(Val(game.Data.StringListObj(leaderAssignList).GetData2(0, tmp2, 1, 100929, 2)))
                    game.Data.StringListObj(assetList).SetData(9, ssfAsset4, 1, 191, False)
                End If
            Next
        End If
    End Sub

End Class
