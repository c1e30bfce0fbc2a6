' Runs a regime's economic AI turn by grouping its territory under SHQs and passing each SHQ
' through a fixed chain of steps that read and write shared stringlists and map data. The
' constructor ties the object to the regime whose turn it is, resolves every stringlist index it
' needs once, builds per-hex matrices through ResetSomeInitialGlobals, and names the pools. Run1
' only rebuilds the SHQ groups and each SHQ's key variables, while Run2 runs the whole chain from
' SplitZones to MakeLogs for every SHQ and on some turns also calls CleanUpRoads. The steps pass
' data through public fields rather than parameters: the shq fields, pool and item arrays and VAR_
' figures hold whatever the most recent step wrote, so the call order inside each loop matters.
' ManualZoneManagement groups several zone actions under one AI log, and its mine step triggers at
' most one hardcoded decision per call.
Partial Public Class Shadow_Economic_AI
#Region "Vars"
    Public ai As DC2AIClass
    ''' <summary>
    ''' Read by index from 0 through its Counter in Run1 and Run2, right after GetSHQgroupsAndStages
    ''' is called.
    ''' </summary>
    Public ShqList As SimpleList
    Public data As DataClass
    ''' <summary>
    ''' Id of the regime whose turn it was when the constructor ran. It is not refreshed afterwards,
    ''' so one instance serves a single regime.
    ''' </summary>
    Public RegimeId As Integer
    ''' <summary>
    ''' Each slot field holds an index into data.StringListObj. The constructor resolves it once,
    ''' and it stays 0 until then.
    ''' </summary>
    Public slotMilitiaUnits As Integer
    Public slotZoneOrders As Integer
    Public slotResult As Integer
    Public slotMilitiaTroops As Integer
    Public slotMilitiaNames As Integer
    Public slotProdType As Integer
    Public slotZones As Integer
    Public slotZoneKeys As Integer
    Public slotAssetTypes As Integer
    Public slotAssets As Integer
    Public slotNeighbours As Integer
    Public slotRegimes As Integer
    Public slotConstructionCost As Integer
    Public slotUpkeepCost As Integer
    Public slotProdCost As Integer
    Public slotBaseValues As Integer
    Public slotSHQitems As Integer
    Public slotPoolItems As Integer
    Public slotOldRegimeKeys As Integer
    Public slotAssetPresentation As Integer
    Public slotRegimeRes As Integer
    Public slotResearchTypes As Integer
    Public slotFlags As Integer
    Public slotFlagInstructions As Integer
    Public slotRandomKeys As Integer
    Public slotGameKeys As Integer
    Public slotTraders As Integer
    Public slotTraderZones As Integer
    Public slotTraderItems As Integer
    Public slotRegimeKeys As Integer
    Public slotItemType As Integer
    Public slotToeTypes As Integer
    Public slotTradeLog As Integer
    Public slotOldShqItems As Integer
    Public slotZoneSeasons As Integer
    Public slotRegimeOobs As Integer
    Public slotOobTypes As Integer
    Public slotModelTypes As Integer
    Public slotRegimeModels As Integer

    'temp matrix
    Public zones As AIMatrix

    'shared in the shq area
    Public shqStage As Integer
    ''' <summary>
    ''' Per-SHQ working state, overwritten as the loops in Run1 and Run2 move to the next SHQ.
    ''' shqName is passed to every step straight after ConfigureSHQarea(i).
    ''' </summary>
    Public shqHisId As Integer
    Public shqZoneId As Integer
    Public shqUnitNr As Integer
    Public shqHisNr As Integer
    Public shqName As String
    ''' <summary>
    ''' ManualZoneManagement_ExtendMine only acts on zones whose id FindNr locates in this list, so
    ''' it limits that step to the current SHQ's zones.
    ''' </summary>
    Public zoneList As SimpleList
    Public shqConstructionBlock As Boolean

    'pool vars
    Public poolName(99) As String
    Public poolPreferedAssetType(99) As Integer
    Public poolPreferedOob(99) As Integer
    Public poolPreferedToe(99) As Integer
    Public poolPreferedOobUpgradeHisId(99) As Integer
    Public poolPreferedQuality(99) As Integer
    Public poolImportance(99) As Integer
    Public poolOrigImportance(99) As Integer
    Public poolMinimumStage(99) As Integer
    Public poolCounter As Integer
    Public poolConstrBlocked(99) As Boolean
    Public poolRequest(99) As SimpleList
    Public poolItems(99) As SimpleList

    'ITEM VARS
    Public itemProduction(99) As Integer
    Public itemProductionPublic(99) As Integer
    Public itemNeed(99) As Integer
    Public itemNeedFromOther(99) As Integer
    Public itemMiningReserve(99) As Integer
    Public itemName(99) As String
    Public itemQty(99) As Integer
    Public itemcounter As Integer = 16
    Public itemRegimeKeyProdList As SimpleStringList
    ''' <summary>
    ''' Created at declaration, so these lists exist before any step runs.
    ''' </summary>
    Public newItems As New SimpleList
    Public decreasedItems As New SimpleList

    'Manpower
    Public VAR_FreeWorkerReserve As Integer
    Public VAR_FreePopReserve As Integer
    Public VAR_FreeWorkerReservePlus As Integer
    Public VAR_CurrentPop As Integer
    Public VAR_CurrentWorker As Integer
    Public VAR_CurrentSoldier As Integer
    Public VAR_WorkerShortage As Integer
    Public VAR_WorkerHunger As Integer
    Public VAR_PopHunger As Integer
    Public VAR_SoldierHunger As Integer
    Public VAR_IdealWorker As Integer
    Public VAR_WorkerExcess As Integer
    Public VAR_WorkerJobsMax As Integer
    Public VAR_WorkerJobsCurrent As Integer
    Public VAR_IdealSoldier As Integer
    Public VAR_IdealSoldier_BeforeMaxRecruit As Integer
    Public VAR_CurrentRecruits As Integer
    Public VAR_RecruitGrowth As Integer
    Public VAR_SoldierMissing As Integer
    Public VAR_UnitsIdealAmmo As Integer
    Public VAR_UnitsCurrentAmmo As Integer
    Public VAR_UnitsIdealEnergy As Integer
    Public VAR_UnitsCurrentEnergy As Integer
    Public VAR_UnitsIdealAtomics As Integer
    Public VAR_UnitsCurrentAtomics As Integer
    Public VAR_UnitsIdealFuel As Integer
    Public VAR_UnitsFutureFuel As Integer
    Public VAR_UnitsCurrentFuel As Integer
    Public VAR_UnitsIdealFood As Integer
    Public VAR_UnitsCurrentFood As Integer
    Public VAR_PopShortage As Integer
    Public VAR_BoostHeavyOOB As Boolean = False
    ''' <summary>
    ''' These Single multipliers start at 1, so they leave a product unchanged until a step sets
    ''' them.
    ''' </summary>
    Public var_worstOOBoilMod As Single = 1
    Public var_siTank As Single = 1
    Public VAR_FORCERATIO As Single = 1
    Public VAR_UnitsPerFrontHex As Single

    'temp matrix
    Public supplyMatrix As AIMatrix
    Public ownerMatrix As AIMatrix
    Public frontlinesMatrix As AIMatrix
    Public borderMatrix As AIMatrix
    Public supplyCameFromMatrix As AICoordinateMatrix
    ''' <summary>
    ''' Filled hex by hex in ResetSomeInitialGlobals from the seasonal temperature and rain library
    ''' variables.
    ''' </summary>
    Public tempSummerMatrix As AIMatrix
    Public tempWinterMatrix As AIMatrix
    Public tempRainCurrentMatrix As AIMatrix
    Public tempRainSummerMatrix As AIMatrix
    Public tempRainWinterMatrix As AIMatrix

    'temp list for imaging overview
    Public LISTVAR_ZonePopJob As New SimpleList
    Public LISTVAR_ZoneWorkerJobs As New SimpleList

    Public strategicAi As Shadow_Strategic_AI

    ''' <summary>
    ''' All three alarm flags start False.
    ''' </summary>
    Public useRedAlarm As Boolean = False
    Public useOrangeAlarm As Boolean = False
    Public useYellowAlarm As Boolean = False

#End Region
    ''' <summary>
    ''' Takes its regime from the current turn, so it must be built during that regime's turn. It
    ''' resolves all stringlist slots, fills the hex matrices and names the pools.
    ''' </summary>
    Public Sub New(ByRef tai As DC2AIClass, ByRef tStrategicAi As Shadow_Strategic_AI)
        ai = tai
        data = tai.game.Data
        RegimeId = tai.game.Data.RegimeObj(tai.game.Data.Turn).id
        strategicAi = tStrategicAi

        ' Each slot is looked up by dataset name plus a fixed id and then converted to a
        ' stringlist index, so later code can index data.StringListObj directly without searching
        ' again.
        Dim datasetname As String = "SE_Data"
        Dim tradeset As String = "SE_Trade"
        'common list for the ai
        slotOldShqItems = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(datasetname, 284))
        slotZones = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(datasetname, 123))
        slotTradeLog = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(datasetname, 400))
        slotZoneOrders = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(datasetname, 289))
        slotZoneKeys = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(datasetname, 160))
        slotGameKeys = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(datasetname, 156))
        ' The random-keys slot is resolved from the SE_Random set rather than SE_Data.
        slotRandomKeys = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Random", 86))
        slotNeighbours = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(datasetname, 157))
        slotRegimes = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(datasetname, 143))
        slotAssets = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(datasetname, 148))
        slotAssetTypes = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(datasetname, 144))

        slotConstructionCost = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(datasetname, 150))
        slotUpkeepCost = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(datasetname, 145))
        slotProdCost = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(datasetname, 146))
        slotProdType = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(datasetname, 147))

        slotMilitiaUnits = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(datasetname, 170))
        slotMilitiaTroops = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(datasetname, 171))
        slotMilitiaNames = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(datasetname, 172))

        ' These four trader-related slots come from the SE_Trade set.
        slotBaseValues = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(tradeset, 251))
        slotTraders = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(tradeset, 252))
        slotTraderZones = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(tradeset, 253))
        slotTraderItems = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(tradeset, 254))

        slotRegimeKeys = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(datasetname, 210))
        slotOldRegimeKeys = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(datasetname, 255))

        slotItemType = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(datasetname, 149))
        slotFlagInstructions = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(datasetname, 169))
        slotFlags = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(datasetname, 168))
        slotAssetPresentation = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(datasetname, 166))
        slotZoneSeasons = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(datasetname, 124))
        slotRegimeRes = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(datasetname, 187))
        slotResearchTypes = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(datasetname, 190))
        slotResult = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(datasetname, 166))
        slotSHQitems = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(datasetname, 273))
        slotPoolItems = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(datasetname, 274))
        slotModelTypes = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(datasetname, 225))
        slotRegimeModels = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(datasetname, 228))
        slotOobTypes = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(datasetname, 236))
        slotRegimeOobs = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(datasetname, 238))
        slotToeTypes = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(datasetname, 237))

        ' The matrices are built after ai and data are set above, because ResetSomeInitialGlobals
        ' reads both.
        ResetSomeInitialGlobals()
        'reset pool
        poolCounter = 14
        poolName(1) = "Food Pool"
        poolName(2) = "Metal Pool"
        poolName(3) = "IP Pool"
        poolName(4) = "Oil Pool"
        poolName(5) = "BP Pool"
        poolName(6) = "Water Pool"
        poolName(7) = "OOB Pool"
        poolName(8) = "Ammo Pool"
        poolName(9) = "Replacements Pool"
        poolName(10) = "Energy Pool"
        poolName(11) = "Rare Pool"
        poolName(12) = "Machines Pool"
        poolName(13) = "Hi-Tech Pool"
        poolName(14) = "Atomics Pool"
    End Sub

    ''' <summary>
    ''' Creates new matrices on every call and copies six per-hex library variables from map 0 into
    ''' them: zone id, winter and summer temperature, and current, winter and summer rain.
    ''' </summary>
    Public Sub ResetSomeInitialGlobals()
        'define stringlists
        Dim datasetname As String = "SE_Data"
        'define matrix variable
        zones = New AIMatrix(ai)
        Dim zoneMapSizeX As Integer = data.MapObj(0).MapWidth
        Dim zoneMapSizeY As Integer = data.MapObj(0).MapHeight

        'define libvar id
        Dim varZoneId As Integer = data.FindLibVar("Zones", datasetname)
        Dim varTempMapWinter As Integer = data.FindLibVar("temperatureMapWinter", "SE_Random")
        Dim varTempMapSummer As Integer = data.FindLibVar("temperatureMapSummer", "SE_Random")
        Dim varRainMapCurrent As Integer = data.FindLibVar("rain", datasetname)
        Dim varRainMapWinter As Integer = data.FindLibVar("rainMapWinter", "SE_Random")
        Dim varRainMapSummer As Integer = data.FindLibVar("rainMapSummer", "SE_Random")
        tempWinterMatrix = New AIMatrix(ai)
        tempRainCurrentMatrix = New AIMatrix(ai)
        tempRainWinterMatrix = New AIMatrix(ai)
        tempRainSummerMatrix = New AIMatrix(ai)
        tempSummerMatrix = New AIMatrix(ai)

        ' Both loops include their upper bound. For example, a MapWidth of 40 visits x values 0
        ' through 40.
        For xPos As Integer = 0 To zoneMapSizeX
            For yPos As Integer = 0 To zoneMapSizeY
                zones.Value(xPos, yPos) = data.MapObj(0).HexObj(xPos, yPos).GetHexLibVarValue(varZoneId)
                tempWinterMatrix.Value(xPos, yPos) = data.MapObj(0).HexObj(xPos, yPos).GetHexLibVarValue(varTempMapWinter)
                tempSummerMatrix.Value(xPos, yPos) = data.MapObj(0).HexObj(xPos, yPos).GetHexLibVarValue(varTempMapSummer)
                tempRainCurrentMatrix.Value(xPos, yPos) = data.MapObj(0).HexObj(xPos, yPos).GetHexLibVarValue(varRainMapCurrent)
                tempRainWinterMatrix.Value(xPos, yPos) = data.MapObj(0).HexObj(xPos, yPos).GetHexLibVarValue(varRainMapWinter)
                tempRainSummerMatrix.Value(xPos, yPos) = data.MapObj(0).HexObj(xPos, yPos).GetHexLibVarValue(varRainMapSummer)
            Next
        Next
    End Sub

    ''' <summary>
    ''' A lighter pass than Run2. It rebuilds the SHQ groups and, for each SHQ, only configures the
    ''' area and sets the key variables, with no trade, pool, zone or asset actions.
    ''' </summary>
    Public Sub Run1()

        GetSHQgroupsAndStages()
        ' Fresh lists here keep entries from earlier runs out of this run's per-zone job figures.
        Me.LISTVAR_ZoneWorkerJobs = New SimpleList
        Me.LISTVAR_ZonePopJob = New SimpleList()
        ' Counter is used as the last index, so the loop includes it. ConfigureSHQarea must come
        ' first because shqName is read straight after it.
        For i As Integer = 0 To ShqList.Counter
            Me.ConfigureSHQarea(i)
            Me.SetKeyEconomicAIVariables(shqName, i)
        Next
    End Sub

    ''' <summary>
    ''' Full per-SHQ pass. Each step takes the SHQ name and works on the shared fields that the
    ''' steps before it have filled, so reordering the calls changes what later steps see.
    ''' </summary>
    Public Sub Run2()
        GetSHQgroupsAndStages()
        Me.LISTVAR_ZoneWorkerJobs = New SimpleList
        Me.LISTVAR_ZonePopJob = New SimpleList()
        For i As Integer = 0 To ShqList.Counter
            ' SplitZones runs before ConfigureSHQarea, so the area is configured from the result
            ' of the split.
            Me.SplitZones(i)
            Me.ConfigureSHQarea(i)
            Me.SetKeyEconomicAIVariables(shqName, i)

            Me.DoFreeRoads(shqName)

            ' Pool preference and importance are set before UpdatePoolItems, and all three run
            ' before the trade, pool and leftover-replacement steps.
            Me.GetPoolPreference(shqName)
            Me.GetPoolImportance(shqName)
            Me.UpdatePoolItems(shqName)

            Me.ExecuteTrade(shqName)
            Me.ExecutePools(shqName)
            Me.ExecuteLeftOverReplacements(shqName)
            Me.ManualZoneManagement(shqName)

            ' Closing or mothballing assets and logging come last for each SHQ, after every step
            ' that spends or moves resources.
            Me.MotballOrCloseAssets(shqName)
            Me.MakeLogs(shqName)
        Next

        ' Road cleanup runs once for all SHQs, outside the loop. For example, Round 6 and Turn 2
        ' give 12 Mod 4 = 0, so it runs; Round 6 and Turn 1 give 11 Mod 4 = 3, so it is skipped.
        If (data.Round + data.Turn + 4) Mod 4 = 0 Then
            CleanUpRoads("ForAllSHQ")
        End If

    End Sub

    ''' <summary>
    ''' Writes a debug snapshot of regime resources and the current SHQ's VAR_ figures as rows in a
    ''' stringlist. It only does so in debug mode and only when a non-AI, non-sleeping regime
    ''' exists.
    ''' </summary>
    Public Sub MakeLogs(logAddition As String)
        Dim logHead As String
        Dim tTestRegimeId As Integer = -1
        Dim baseRegimeSetup As String = "SE_Data"
        Dim toDebug As String

        ' Outside debug mode it returns before any lookup, so normal turns pay no logging cost.
        If Not ai.game.EventRelatedObj.Helper_IsDebug() Then
            Return
        End If

        ' Every row head starts with AI_, the current regime's name and the caller's tag, which in
        ' Run2 is the SHQ name.
        toDebug = "AI_" & data.RegimeObj(data.Turn).Name & "_" & logAddition

        'tell me one of my resources
        Dim ROkeyId As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(baseRegimeSetup, 292))
        'tell me status of a regime
        Dim rrKeyId As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(baseRegimeSetup, 210))
        ' The loop keeps overwriting tTestRegimeId, so the highest-numbered regime that is neither
        ' AI nor asleep wins. If no regime qualifies, the id stays -1 and nothing is written.
        For tId As Integer = 1 To data.RegimeCounter
            If data.RegimeObj(tId).AI = False And data.RegimeObj(tId).Sleep = False Then
                tTestRegimeId = tId
            End If
        Next
        Dim currentValue As Integer
        If tTestRegimeId > -1 Then

            logHead = toDebug + " Regime"
            ' Each row holds the head, the chosen regime id, a label, the round and the value. PP
            ' is taken straight from the current regime's ResPts.
            data.StringListObj(ROkeyId).AddRowWithDataFast(logHead,
                                                           tTestRegimeId.ToString,
                                                           "PP", data.Round.ToString, data.RegimeObj(data.Turn).ResPts.ToString)
            ' The values are read for the regime whose turn it is, while the rows carry
            ' tTestRegimeId. Val turns non-numeric text into 0 before CInt.
            currentValue = CInt(Val(data.StringListObj(rrKeyId).GetData2(0, data.RegimeObj(data.Turn).id, 1, "bp", 2)))
            data.StringListObj(ROkeyId).AddRowWithDataFast(logHead,
                                                           tTestRegimeId.ToString,
                                                           "BP", data.Round.ToString, currentValue.ToString)
            currentValue = CInt(Val(data.StringListObj(rrKeyId).GetData2(0, data.RegimeObj(data.Turn).id, 1, "techLevel", 2)))
            data.StringListObj(ROkeyId).AddRowWithDataFast(logHead,
                                                           tTestRegimeId.ToString,
                                                           "techLevel", data.Round.ToString, currentValue.ToString)
            currentValue = CInt(Val(data.StringListObj(rrKeyId).GetData2(0, data.RegimeObj(data.Turn).id, 1, "cultureLevel", 2)))
            data.StringListObj(ROkeyId).AddRowWithDataFast(logHead,
                                                           tTestRegimeId.ToString,
                                                           "cultureLevel", data.Round.ToString, currentValue.ToString)
            currentValue = CInt(Val(data.StringListObj(rrKeyId).GetData2(0, data.RegimeObj(data.Turn).id, 1, "popularity", 2)))
            data.StringListObj(ROkeyId).AddRowWithDataFast(logHead,
                                                           tTestRegimeId.ToString,
                                                           "popularity", data.Round.ToString, currentValue.ToString)


            ' The remaining groups write the shared VAR_ fields as the current SHQ's steps left
            ' them, split under Current, Free, Ideal and Unit Items heads.
            logHead = toDebug + " Current"
            data.StringListObj(ROkeyId).AddRowWithDataFast(logHead,
                                                           tTestRegimeId.ToString,
                                                           "CurrentPop", data.Round.ToString, VAR_CurrentPop.ToString)

            data.StringListObj(ROkeyId).AddRowWithDataFast(logHead,
                                                           tTestRegimeId.ToString,
                                                           "CurrentRecruits", data.Round.ToString, VAR_CurrentRecruits.ToString)
            data.StringListObj(ROkeyId).AddRowWithDataFast(logHead,
                                                           tTestRegimeId.ToString,
                                                           "CurrentSoldier", data.Round.ToString, VAR_CurrentSoldier.ToString)
            data.StringListObj(ROkeyId).AddRowWithDataFast(logHead,
                                                           tTestRegimeId.ToString,
                                                           "CurrentWorker", data.Round.ToString, VAR_CurrentWorker.ToString)

            logHead = toDebug + " Free"
            data.StringListObj(ROkeyId).AddRowWithDataFast(logHead,
                                                           tTestRegimeId.ToString,
                                                           "FreePopReserve", data.Round.ToString, VAR_FreePopReserve.ToString)
            data.StringListObj(ROkeyId).AddRowWithDataFast(logHead,
                                                           tTestRegimeId.ToString,
                                                           "FreeWorkerReserve", data.Round.ToString, VAR_FreeWorkerReserve.ToString)
            data.StringListObj(ROkeyId).AddRowWithDataFast(logHead,
                                                           tTestRegimeId.ToString,
                                                           "FreeWorkerReservePlus", data.Round.ToString, VAR_FreeWorkerReservePlus.ToString)

            logHead = toDebug + " Ideal"
            data.StringListObj(ROkeyId).AddRowWithDataFast(logHead,
                                                           tTestRegimeId.ToString,
                                                           "IdealSoldier", data.Round.ToString, VAR_IdealSoldier.ToString)
            data.StringListObj(ROkeyId).AddRowWithDataFast(logHead,
                                                           tTestRegimeId.ToString,
                                                           "IdealWorker", data.Round.ToString, VAR_IdealWorker.ToString)
            data.StringListObj(ROkeyId).AddRowWithDataFast(logHead,
                                                           tTestRegimeId.ToString,
                                                           "WorkerExcess", data.Round.ToString, VAR_WorkerExcess.ToString)
            data.StringListObj(ROkeyId).AddRowWithDataFast(logHead,
                                                           tTestRegimeId.ToString,
                                                           "RecruitGrowth", data.Round.ToString, VAR_RecruitGrowth.ToString)
            data.StringListObj(ROkeyId).AddRowWithDataFast(logHead,
                                                           tTestRegimeId.ToString,
                                                           "SoldierMissing", data.Round.ToString, VAR_SoldierMissing.ToString)

            logHead = toDebug + " Unit Items"
            data.StringListObj(ROkeyId).AddRowWithDataFast(logHead,
                                                           tTestRegimeId.ToString,
                                                           "UnitsCurrentAmmo", data.Round.ToString, VAR_UnitsCurrentAmmo.ToString)
            data.StringListObj(ROkeyId).AddRowWithDataFast(logHead,
                                                           tTestRegimeId.ToString,
                                                           "UnitsCurrentFood", data.Round.ToString, VAR_UnitsCurrentFood.ToString)
            data.StringListObj(ROkeyId).AddRowWithDataFast(logHead,
                                                           tTestRegimeId.ToString,
                                                           "UnitsCurrentFuel", data.Round.ToString, VAR_UnitsCurrentFuel.ToString)
            data.StringListObj(ROkeyId).AddRowWithDataFast(logHead,
                                                           tTestRegimeId.ToString,
                                                           "UnitsCurrentEnergy", data.Round.ToString, VAR_UnitsCurrentEnergy.ToString)
            data.StringListObj(ROkeyId).AddRowWithDataFast(logHead,
                                                           tTestRegimeId.ToString,
                                                           "UnitsCurrentAtomics", data.Round.ToString, VAR_UnitsCurrentAtomics.ToString)

            data.StringListObj(ROkeyId).AddRowWithDataFast(logHead,
                                                           tTestRegimeId.ToString,
                                                           "UnitsIdealAmmo", data.Round.ToString, VAR_UnitsIdealAmmo.ToString)
            data.StringListObj(ROkeyId).AddRowWithDataFast(logHead,
                                                           tTestRegimeId.ToString,
                                                           "UnitsIdealFood", data.Round.ToString, VAR_UnitsIdealFood.ToString)
            data.StringListObj(ROkeyId).AddRowWithDataFast(logHead,
                                                           tTestRegimeId.ToString,
                                                           "UnitsIdealFuel", data.Round.ToString, VAR_UnitsIdealFuel.ToString)
            data.StringListObj(ROkeyId).AddRowWithDataFast(logHead,
                                                           tTestRegimeId.ToString,
                                                           "UnitsIdealEnergy", data.Round.ToString, VAR_UnitsIdealEnergy.ToString)
            data.StringListObj(ROkeyId).AddRowWithDataFast(logHead,
                                                           tTestRegimeId.ToString,
                                                           "UnitsIdealAtomics", data.Round.ToString, VAR_UnitsIdealAtomics.ToString)
        End If
    End Sub

    ''' <summary>
    ''' Runs the manual zone actions for the current SHQ inside one AI log. The log is cleared first
    ''' and written at the end under a head starting with 9200_ and the SHQ tag.
    ''' </summary>
    Public Sub ManualZoneManagement(logAddition As String)
        Dim logHead As String
        Dim sList(99) As SimpleList
        logHead = "9200_" & logAddition & "_ManualZoneManagement"
        ' Clearing first means the written log holds only this call's entries, not lines left by
        ' an earlier step.
        ai.ClearLog()
        ai.AddLog(logHead)
        ai.AddLog("")
        ai.AddLog("SHQ: " & Me.shqName)

        ' The sub-steps run in a fixed order: moving recruit workers, founding a city,
        ' incorporation and happiness, then the optional mine step.
        Me.ManualZoneManagement_MoveRecruitWorkers()
        Me.ManualZoneManagement_FoundNewCity()
        Me.ManualZoneManagement_IncorporationAndHappiness()
        ' Mine extension runs only when Designer parses to 188 or more. Val returns 0 for
        ' non-numeric text, which skips the step.
        If CInt(Val(DrawMod.TGame.Data.Designer)) >= 188 Then

            Me.ManualZoneManagement_ExtendMine()
        End If

        ai.WriteLog(logHead)
    End Sub


    ''' <summary>
    ''' Scans the zones list for zones owned by this regime in the current SHQ that have a valid
    ''' location and an available hardcoded decision. For each such zone it rolls a chance, and on
    ''' the first success it executes the extend-mine decision and stops.
    ''' </summary>
    Public Sub ManualZoneManagement_ExtendMine()
        Dim zoneId, hisId, loc, decisionId, terr As Integer
        ' The chance is read once from the game keys list and used for every zone in the scan.
        Dim chance As Integer = CInt(Val(data.StringListObj(slotGameKeys).GetData(0, 42, 2)))

        ' Length is treated as the last row index, so the loop includes it.
        For zoneRunner As Integer = 0 To data.StringListObj(slotZones).Length
            zoneId = CInt(Val(data.StringListObj(slotZones).Data(zoneRunner, 0)))
            hisId = CInt(Val(data.StringListObj(slotZones).Data(zoneRunner, 1)))
            terr = CInt(Val(data.StringListObj(slotZones).Data(zoneRunner, 6)))
            Dim tTestRegimeId As Integer = CInt(Val(data.StringListObj(slotZones).Data(zoneRunner, 8)))
            ' Column 8 must equal this regime, and the zone id from column 0 must be in the
            ' current SHQ's zoneList; any other zone is passed over.
            If tTestRegimeId = Me.RegimeId And zoneList.FindNr(zoneId) > -1 Then
                ' Column 6 must hold a positive value that GetLocationByID resolves to a location.
                ' Zero, or a value with no location, skips the zone.
                If terr > 0 Then
                    loc = ai.game.HandyFunctionsObj.GetLocationByID(terr)
                    If loc > -1 Then
                        ' Only a decision id above 0 lets the zone go on to the roll.
                        decisionId = ai.game.EventRelatedObj.checkHardcodedIF(49, zoneId, Me.RegimeId, 0, -1)
                        If decisionId > 0 Then
                            ' The threshold is chance * 2 + 10. With chance 5 a roll under 20
                            ' succeeds, with chance 0 a roll under 10 still does, and with chance
                            ' 45 or more any roll from 0 to 99 passes.
                            If DrawMod.RandyNumber.Next(0, 100) < chance * 2 + 10 Then
                                ' Input is cleared before the choice and zone id are added, so no
                                ' value from an earlier decision is carried into this one.
                                DrawMod.TGame.EditObj.UDSClearInput()
                                DrawMod.TGame.EditObj.UDSAddInput("CHOICE", decisionId)
                                DrawMod.TGame.EditObj.UDSAddInput("INSTANCE1ID", zoneId.ToString, False)
                                DrawMod.TGame.EventRelatedObj.ExecHardcodedDecision_SetExtendMine(1)
                                DrawMod.TGame.EventRelatedObj.IO_AddClear()
                                ' Leaving here limits the step to one extended mine per call,
                                ' taken from the first qualifying zone in list order.
                                Exit Sub
                            End If
                        End If
                    End If
                End If

            End If
        Next
    End Sub

End Class
