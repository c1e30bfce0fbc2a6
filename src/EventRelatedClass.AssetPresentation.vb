Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Fills the asset presentation list with the gains and costs of one asset, one zone or all
    ''' assets. It can also write need and actual rows to the asset log, and optionally applies
    ''' adjustment lists, efficiency, climate, terrain, governor and perk effects.
    ''' </summary>
    Public Sub ExecMakeAssetPresentation(ByVal dataLib As String, _
                                         ByVal assetRowNr As Integer, _
                                         ByVal modeNr As Integer, _
                                         ByVal onlyZoneId As Integer, _
                                         ByVal datastring As String, Optional ByVal presumeConstructionReady As Boolean = False, Optional ByVal modifyWithPreviousProdMod As Boolean = False, Optional ByVal presumeAllActive As Boolean = False, Optional ByVal dontDoGovReserves As Boolean = False, Optional ByVal modifyForFutureDepletion As Boolean = False, Optional ByVal onlyPublic As Boolean = False, Optional ByVal prodAdjustmentLists As Boolean = False, Optional ByRef itemsProdModList As SimpleList = Nothing, Optional ByRef itemsUpkeepModList As SimpleList = Nothing, Optional ByVal logNeed As Boolean = False, Optional ByVal logActual As Boolean = False, Optional ByVal clearLogs As Boolean = False)

        ' Most of these locals are shared by several separate scans below. temp1 to temp5, row,
        ' hx, hy, assetClass, assetTypeId and assetCategory are overwritten freely, so each block
        ' reads the values it needs again instead of relying on what an earlier block left behind.
        Dim constructionRounds As Integer
        Dim constructionState As Integer
        Dim row As Integer
        Dim hqLocationId As Integer
        Dim hqLocationNr As Integer
        Dim regimeID As Integer
        Dim temp1 As Integer
        Dim temp2 As Integer
        Dim temp3 As Integer
        Dim temp4 As Integer
        Dim temp5 As Integer
        Dim zoneID As Integer
        Dim zoneRow As Integer
        Dim perkMode As Integer
        Dim perkItemId As Integer
        Dim climateMod() As Integer
        Dim type12TempMin2 As Integer
        Dim type12TempGood1 As Integer
        Dim type12TempGood2 As Integer
        Dim type12TempMin1 As Integer
        Dim setting32 As Integer
        Dim setting36 As Integer
        Dim setting35 As Integer
        Dim transportLevel As Integer
        Dim assetColumn6 As Integer
        Dim assetNr As Integer
        Dim zoneMatchCount As Integer
        Dim assetTypeId As Integer
        Dim hasTransport As Integer
        Dim assetClass As Integer
        Dim otherZoneID As Integer
        Dim assetHexX As Integer
        Dim assetHexY As Integer
        Dim assetActiveCk As Integer
        Dim hx As Integer
        Dim hy As Integer
        Dim prodModMin() As Integer
        Dim cacheNr As Integer
        Dim modPositive As Boolean
        Dim type11TempMin2 As Integer
        Dim type11TempGood1 As Integer
        Dim type11TempGood2 As Integer
        Dim type11TempMin1 As Integer
        Dim setting22 As Integer
        Dim setting26 As Integer
        Dim setting25 As Integer
        Dim freeApBonus As Integer
        Dim counter As Integer
        Dim locationItemsList As SimpleStringList
        Dim mapWidth As Integer
        ' itemsList is keyed by item id. Its weight is the net amount, Data1 collects cost totals
        ' and Data2 gain totals, and these three feed columns 2, 3 and 4 of each presentation row.
        Dim itemsList As SimpleList = New SimpleList
        Dim upkeepItemsList As SimpleList
        Dim mapX As Integer
        Dim mapY As Integer
        Dim distanceStep As Integer
        Dim logicRow As Integer
        Dim adjustRow As Integer
        ' stockpileList uses the same net, cost and gain scheme as itemsList. It is keyed by the
        ' stockpile type string read from the logic tables rather than by an item id.
        Dim stockpileList As SimpleStringList = New SimpleStringList
        Dim stockpileUpkeepList As SimpleStringList
        Dim assetLevel As Integer
        Dim rainVar As Integer
        Dim tempVar As Integer
        Dim add As Boolean
        Dim originalAssetRowNr As Integer
        Dim baseHexX As Integer
        Dim baseHexY As Integer
        Dim pass As Integer
        Dim itemID As Integer
        Dim itemValue As Integer
        Dim assetCategory As Integer
        Dim logicMode As Integer
        Dim hqRegime As Integer
        ' productionList receives only logic-mode-1 production. Nothing in this method subtracts
        ' from it, so its rows appear among the gains.
        Dim productionList As SimpleStringList = New SimpleStringList
        ' locationItemsList collects logic-mode-5 output, keyed by the type string in the
        ' production table, and only from assets whose hex holds a location.
        locationItemsList = New SimpleStringList

        ' upkeepItemsList and stockpileUpkeepList record only positive upkeep amounts, kept apart
        ' from the net totals. Column 8 of a row can then show the upkeep share of an item's or
        ' stockpile's costs.
        upkeepItemsList = New SimpleList
        stockpileUpkeepList = New SimpleStringList

        ' When the library is missing, the call ends before the presentation list is cleared, so
        ' the list keeps its previous contents.
        If game.Data.FindLibrary(dataLib) = -1 Then
            Exit Sub
        End If

        ' Only map 0 is read anywhere in this method.
        mapWidth = game.Data.MapObj(0).MapWidth
        Dim mapHeight As Integer = game.Data.MapObj(0).MapHeight

        ' The AI helper is pointed at map 0 and its neighbour data is prepared before the AIMatrix
        ' objects below are built from it and expanded.
        game.DC2AIObj.map = game.Data.MapObj(0)
        game.DC2AIObj.SetTempHexNeighbours()

        Dim itemName As String
        Dim perkItemString As String
        Dim perkLogic As String
        Dim showFullProdImpact As Boolean = False

        ' datastring is read only for this flag, and the text may appear anywhere in it.
        If InStr(datastring, "ShowFullProdImpact") > 0 Then showFullProdImpact = True

        ' Each table is found by its number in dataLib through CheckStringlistID and turned into
        ' an index into game.Data.StringListObj. Only assetLogList is tested for -1 below, so the
        ' method relies on every other table being found.
        Dim landscapeList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 362, 0, 0))
        Dim perkValuesList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 381, 0, 0))
        ' This resolves the same table number as landscapeList. The mining block reads it by
        ' landscape type and resource type, while the forestry scan reads its columns 3 and 4.
        Dim miningLandscapeList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 362, 0, 0))
        Dim zonesList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 123, 0, 0))
        Dim zoneItemsList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 160, 0, 0))
        Dim itemCategoryList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 157, 0, 0))
        Dim gameMapList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 143, 0, 0))
        Dim assetsList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 148, 0, 0))
        Dim assetTypeList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 144, 0, 0))
        Dim assetUpkeepPeriodicList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 150, 0, 0))
        Dim assetUpkeepList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 145, 0, 0))
        Dim assetConstructionList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 146, 0, 0))
        Dim assetProductionList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 147, 0, 0))
        Dim settingsList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 156, 0, 0))
        Dim assetLogList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 513, 0, 0))
        Dim itemTypeList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 149, 0, 0))
        Dim assetPresentationList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 166, 0, 0))
        Dim regimeFeatList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 210, 0, 0))
        Dim setLogicList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 168, 0, 0))
        Dim setLogicTempList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 169, 0, 0))
        Dim regimeKeyList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 187, 0, 0))

        ' The net effect is that modPositive is True only when some logging is still on once
        ' assetLogList exists. The log is wiped unless logging continues without clearLogs, which
        ' lets repeated calls add to one log.
        modPositive = False
        If modifyWithPreviousProdMod = True Then modPositive = True
        If assetLogList = -1 Then modPositive = False : logNeed = False : logActual = False
        If logNeed = False And logActual = False Then modPositive = False
        If logNeed = True Or logActual = True Then modPositive = True
        If (clearLogs = True Or modPositive = False) AndAlso assetLogList > -1 Then game.Data.StringListObj(assetLogList).ClearAllRows()

        ' Settings are read with GetData, which matches the setting number in column 0 and returns
        ' column 2; Val turns non-numeric text into 0. transportLevel is setting 4 and scales
        ' category 12 climate mods further down.
        Dim assetTypeCk As Integer = CInt(Val(game.Data.StringListObj(settingsList).GetData(0, 3, 2)))
        assetActiveCk = CInt(Val(game.Data.StringListObj(settingsList).GetData(0, 2, 2)))
        transportLevel = CInt(Val(game.Data.StringListObj(settingsList).GetData(0, 4, 2)))

        ' Rows are removed until Length reaches -1, which means the list is empty. Every call
        ' rebuilds the presentation table from scratch.
        Do While game.Data.StringListObj(assetPresentationList).Length > -1
            game.Data.StringListObj(assetPresentationList).RemoveRow(0)
        Loop
        ' Adds the upkeep-cost column that the rows below fill in at index 8.
        If game.Data.StringListObj(assetPresentationList).Width < 8 Then game.Data.StringListObj(assetPresentationList).AddCol(7, "UpkeepCost")

        Dim regimeKeyValue As Integer
        Dim radVar As Integer
        Dim stockpileType As String
        Dim zoneName As String
        Dim stockpileValue As Integer
        Dim nearbyHexCount() As Integer
        Dim nearbyVegBonus() As Integer
        Dim firstVegHex() As Coordinate
        Dim ownVegBonus() As Integer
        Dim assetIndexMatrix As AIMatrix
        Dim assetUid As Integer
        Dim damagePercent As Integer
        Dim publicType As Integer
        Dim resourceType As Integer
        Dim targetLandscapeType As Integer
        Dim forestryMod() As Integer
        Dim efficiencyMod As Integer
        Dim prodFactor As Integer
        Dim vegetationMatrix As AIMatrix
        Dim forestStartX As Integer
        Dim forestEndX As Integer
        Dim forestStartY As Integer
        Dim forestEndY As Integer
        Dim forestX As Integer
        Dim forestY As Integer
        Dim distance As Integer
        Dim gx As Integer
        Dim startX As Integer
        Dim endX As Integer
        Dim gy As Integer
        Dim startY As Integer
        Dim endY As Integer
        Dim ownerX As Integer
        Dim ownerY As Integer
        Dim rainValue As Integer
        Dim temperatureValue As Integer
        Dim upkeepFactor As Integer
        Dim constructionFactor As Integer
        Dim periodicCap As Integer
        Dim periodicFactor As Integer
        Dim periodicStockCap As Integer
        Dim producedValue As Integer
        Dim prodPercent As Integer
        Dim sizeStep As Integer
        Dim vegLevel As Integer
        Dim riverMod As Integer
        Dim seaMod As Integer
        Dim waterShare As Single
        Dim iceOptimal As Boolean
        Dim waterMiningMod As Integer
        Dim snowIceMod As Integer
        Dim miningTypeVar As Integer
        Dim miningType As Integer
        Dim landscapeMiningType As Integer
        Dim neighbour As Coordinate
        Dim governorFeedback As FunctionFeedback
        Dim governorMod As Integer
        Dim prodModValue As Integer
        Dim perkVar As Integer
        Dim zonesVar As Integer
        Dim hexZone As Integer
        Dim hexPerk As Integer
        Dim perkValue As Integer
        Dim stockAdjusted As Boolean
        Dim locationAdjusted As Boolean
        Dim productionAdjusted As Boolean

        ' rainVar and tempVar index hex variables of dataLib, while radVar comes from the SE_Data
        ' library. GetHexLibVarValue reads a hex's value for such an index.
        rainVar = game.Data.FindLibVar("Rain", dataLib)
        tempVar = game.Data.FindLibVar("Temperature", dataLib)
        radVar = game.Data.FindLibVar("rad", "SE_Data")
        ' regimeKeyValue starts at 0 and changes only when a category 42 asset is processed. After
        ' that, the value carries on to every later asset in the same call.
        regimeKeyValue = 0
        zoneMatchCount = 0
        ' assetRowNr is overwritten with each processed row inside the loop. The caller's row is
        ' kept here for the mode tests and for the perk condition after the loop.
        originalAssetRowNr = assetRowNr

        ' An entry stays 0 unless the vegetation scan sets it, and a value of 0 zeroes category 11
        ' and 12 output in the production block.
        ReDim climateMod(game.Data.StringListObj(assetsList).Length)

        ' For category 11, settings 20 and 21 form one temperature minimum-and-good pair and 24
        ' and 23 the other. For category 12 the pairs are 30 and 31, and 34 and 33. Each pair goes
        ' to Helper_MinimalToGoodMod together with the hex temperature.
        type11TempMin1 = CInt(Val(game.Data.StringListObj(settingsList).GetData(0, 20, 2)))
        type11TempGood1 = CInt(Val(game.Data.StringListObj(settingsList).GetData(0, 21, 2)))
        setting22 = CInt(Val(game.Data.StringListObj(settingsList).GetData(0, 22, 2)))
        type11TempGood2 = CInt(Val(game.Data.StringListObj(settingsList).GetData(0, 23, 2)))
        type11TempMin2 = CInt(Val(game.Data.StringListObj(settingsList).GetData(0, 24, 2)))
        setting25 = CInt(Val(game.Data.StringListObj(settingsList).GetData(0, 25, 2)))
        setting26 = CInt(Val(game.Data.StringListObj(settingsList).GetData(0, 26, 2)))
        type12TempMin1 = CInt(Val(game.Data.StringListObj(settingsList).GetData(0, 30, 2)))
        type12TempGood1 = CInt(Val(game.Data.StringListObj(settingsList).GetData(0, 31, 2)))
        setting32 = CInt(Val(game.Data.StringListObj(settingsList).GetData(0, 32, 2)))
        type12TempGood2 = CInt(Val(game.Data.StringListObj(settingsList).GetData(0, 33, 2)))
        type12TempMin2 = CInt(Val(game.Data.StringListObj(settingsList).GetData(0, 34, 2)))
        setting35 = CInt(Val(game.Data.StringListObj(settingsList).GetData(0, 35, 2)))
        setting36 = CInt(Val(game.Data.StringListObj(settingsList).GetData(0, 36, 2)))
        ' freeApBonus is set again for each asset from its zone's regime, so this starting value
        ' matters only when no asset is processed.
        freeApBonus = 0

        ' prodModMin starts at 100 for every asset and only ever goes down.
        ReDim prodModMin(game.Data.StringListObj(assetsList).Length + 1)

        ' modeNr 0 or 1 takes only the given row, and -1 takes every row. With 2 or more, rows in
        ' the given row's zone are counted in list order, and everything from the modeNr-th match
        ' on is taken. With modeNr 2, the zone's first asset is skipped and all later ones are
        ' included.
        For assetNr = 0 To game.Data.StringListObj(assetsList).Length
            prodModMin(assetNr) = 100
            add = False
            ' With modeNr 0 or 1 and a row of -1, no asset is taken, and assets add nothing to the
            ' lists.
            If modeNr = 0 Or modeNr = 1 Then
                If originalAssetRowNr = assetNr Then add = True
            ElseIf modeNr = -1 Then
                add = True
            ElseIf modeNr >= 2 Then
                ' In modes 2 and up, the caller's row must be a valid row, because its zone in
                ' column 0 is compared with every row's zone. A row in another zone never counts
                ' toward zoneMatchCount.
                temp1 = CInt(Val(game.Data.StringListObj(assetsList).Data(originalAssetRowNr, 0)))
                temp2 = CInt(Val(game.Data.StringListObj(assetsList).Data(assetNr, 0)))
                If temp1 = temp2 Then
                    zoneMatchCount = zoneMatchCount + 1
                    If zoneMatchCount >= modeNr Then add = True
                End If
            End If

            If add = True Then
                ' From here on, assetRowNr is the row being processed. After the loop it holds the
                ' last row taken, which the final construction-rounds row depends on.
                assetRowNr = assetNr

                zoneID = CInt(Val(game.Data.StringListObj(assetsList).Data(assetRowNr, 0)))
                ' An onlyZoneId of -1 lets every zone through. Any other value drops assets of
                ' other zones, even when the mode selected them.
                If onlyZoneId = -1 Or zoneID = onlyZoneId Then
                    ' The zone's row is found by matching the id in column 0. If no row matches,
                    ' zoneRow keeps its earlier value, which is 0 before any zone has been found.
                    For row = 0 To game.Data.StringListObj(zonesList).Length
                        If CInt(Val(game.Data.StringListObj(zonesList).Data(row, 0))) = zoneID Then
                            zoneRow = row
                            Exit For
                        End If
                    Next

                    ' Asset rows hold the zone id in column 0, the class in 1, the level in 2, hex
                    ' x and y in 3 and 4, and the type in 5. Later reads add construction rounds
                    ' (7), construction state (8), uid (9), production factor (11), damage (12)
                    ' and efficiency (15).
                    assetClass = CInt(Val(game.Data.StringListObj(assetsList).Data(assetRowNr, 1)))
                    baseHexX = CInt(Val(game.Data.StringListObj(assetsList).Data(assetRowNr, 3)))
                    baseHexY = CInt(Val(game.Data.StringListObj(assetsList).Data(assetRowNr, 4)))
                    assetTypeId = CInt(Val(game.Data.StringListObj(assetsList).Data(assetRowNr, 5)))

                    ' For classes 571 to 598 whose stored type differs from the class, the type is
                    ' reset to the class default and written back into the asset list. This is a
                    ' persistent change to game data, not just to the local value.
                    If (assetClass > 570 And assetClass < 599) AndAlso (assetTypeId <> assetClass And assetTypeId >= 0) Then
                        temp1 = CInt(Val(game.Data.StringListObj(assetTypeList).GetData(0, assetClass, 11)))
                        assetTypeId = temp1
                        game.Data.StringListObj(assetsList).Data(assetRowNr, 5) = temp1.ToString
                    End If

                    ' And binds tighter than Or. A type of 0 therefore always takes the class
                    ' default from column 11 of the asset type table, while a negative type does
                    ' so only when presumeAllActive is set. The same test recurs in the vegetation
                    ' scan and before costing.
                    If assetTypeId = 0 Or assetTypeId < 0 And presumeAllActive = True Then
                        temp1 = CInt(Val(game.Data.StringListObj(assetTypeList).GetData(0, assetClass, 11)))
                        assetTypeId = temp1
                    End If

                    ' The category comes from column 5 of a production row whose column 0 is this
                    ' type. It selects the vegetation, water, mining, scavenging and forestry
                    ' rules further down.
                    assetCategory = CInt(Val(game.Data.StringListObj(assetProductionList).GetData(0, assetTypeId, 5)))
                    zoneName = game.Data.StringListObj(zonesList).Data(zoneRow, 7)
                    ' regimeID is the zone's regime id from column 8. Regime feat 536 gives
                    ' freeApBonus 50, which raises truck and maglev free-AP stockpile output in
                    ' logic mode 3.
                    regimeID = CInt(Val(game.Data.StringListObj(zonesList).Data(zoneRow, 8)))
                    freeApBonus = 0
                    If game.EventRelatedObj.CheckHardHasRegimeFeat(regimeID, 536) > 0 Then freeApBonus = 50

                    ' The HQ location id sits in column 6 of the zone row and is turned into a
                    ' location index. hqLocationNr is used again later for the stock columns of
                    ' the presentation rows.
                    hqLocationId = CInt(Val(game.Data.StringListObj(zonesList).Data(zoneRow, 6)))
                    hqLocationNr = game.HandyFunctionsObj.GetLocationByID(hqLocationId)

                    hqRegime = -1
                    ' Any of these checks ends the whole call rather than skipping one asset. The
                    ' presentation list stays empty, because it is cleared first and filled only
                    ' after the loop.
                    If hqLocationNr <= -1 Then
                        Exit Sub
                    End If
                    ' hqRegime is the regime index that owns the hex where the HQ stands. The
                    ' checks below require it to be at least 1, with an id that matches the zone's
                    ' regime.
                    hqRegime = game.Data.MapObj(0).HexObj(game.Data.LocObj(hqLocationNr).X, game.Data.LocObj(hqLocationNr).Y).Regime

                    If hqRegime < 1 Then
                        Exit Sub
                    End If

                    ' hqRegime is a regime index, while regimeID is an id from the zone table, so
                    ' the comparison goes through RegimeObj(hqRegime).id.
                    If game.Data.RegimeObj(hqRegime).id <> regimeID Then
                        Exit Sub
                    End If

                    ' For category 42, the regime key value comes from the row whose column 0 is
                    ' 68 and column 1 is the regime id. It widens the water-independent share
                    ' further down. Because the exits above leave hqRegime at 1 or more, the
                    ' second test here always holds.
                    If assetCategory = 42 And hqRegime > -1 Then
                        regimeKeyValue = CInt(Val(game.Data.StringListObj(regimeKeyList).GetData2(0, 68, 1, game.Data.RegimeObj(hqRegime).id, 2)))
                    End If

                    ' Both matrices are made from game.DC2AIObj, which was prepared on map 0.
                    ' vegetationMatrix holds vegetation values, and assetIndexMatrix holds
                    ' blocked, free or owning-asset markers.
                    vegetationMatrix = New AIMatrix(game.DC2AIObj)
                    assetIndexMatrix = New AIMatrix(game.DC2AIObj)

                    ' targetLandscapeType is setting 9. Only vegetated hexes of this landscape add
                    ' to an asset's nearby count and nearby bonus.
                    targetLandscapeType = CInt(Val(game.Data.StringListObj(settingsList).GetData(0, 9, 2)))

                    ' These per-asset arrays and the matrices above are rebuilt for each processed
                    ' asset, so bonuses from one asset never carry over to the next.
                    ReDim ownVegBonus(game.Data.StringListObj(assetsList).Length)
                    ReDim nearbyVegBonus(game.Data.StringListObj(assetsList).Length)
                    ReDim nearbyHexCount(game.Data.StringListObj(assetsList).Length)
                    ReDim firstVegHex(game.Data.StringListObj(assetsList).Length)
                    ReDim forestryMod(game.Data.StringListObj(assetsList).Length)

                    ' The forestry scan reads landscape columns 3 and 4, so it is skipped when the
                    ' landscape table is narrower. forestryMod then stays 0 for every row.
                    If game.Data.StringListObj(landscapeList).Width >= 4 Then

                        ' Every asset row is checked, not just the current one, and forestryMod is
                        ' filled per row. Production later reads only the entry of the asset being
                        ' presented.
                        For row = 0 To game.Data.StringListObj(assetsList).Length

                            otherZoneID = CInt(Val(game.Data.StringListObj(assetsList).Data(row, 0)))
                            assetClass = CInt(Val(game.Data.StringListObj(assetsList).Data(row, 1)))
                            assetTypeId = CInt(Val(game.Data.StringListObj(assetsList).Data(row, 5)))

                            hx = CInt(Val(game.Data.StringListObj(assetsList).Data(row, 3)))
                            hy = CInt(Val(game.Data.StringListObj(assetsList).Data(row, 4)))

                            ' On turn -1 or an AI regime's turn, only assets of the same zone are
                            ' considered. On a human turn, every asset standing in a hex of the
                            ' current regime counts.
                            If game.Data.Turn = -1 Then
                                If zoneID <> otherZoneID Then hx = -1
                            ElseIf game.Data.RegimeObj(game.Data.Turn).AI = True AndAlso zoneID <> otherZoneID Then
                                hx = -1
                            End If

                            ' game.Data.Turn serves as a regime index here and in the turn tests
                            ' above. Only assets standing in hexes of the regime whose turn it is
                            ' are scanned.
                            If hx > -1 AndAlso game.Data.MapObj(0).HexObj(hx, hy).Regime = game.Data.Turn Then

                                ' An asset row with type 0 gets its default type from column 11 of
                                ' the asset type table, and the default is written back into the
                                ' asset list. This scan therefore changes stored data for every
                                ' asset it reaches.
                                If assetTypeId = 0 Then
                                    temp1 = CInt(Val(game.Data.StringListObj(assetTypeList).GetData(0, assetClass, 11)))
                                    game.Data.StringListObj(assetsList).Data(row, 5) = temp1.ToString
                                    assetTypeId = temp1
                                End If

                                ' The HQ is looked up again from the presented asset's zone, not
                                ' from the scanned row's zone, so hqLocationNr ends up pointing at
                                ' the same location as before.
                                hqLocationId = CInt(Val(game.Data.StringListObj(zonesList).Data(zoneRow, 6)))

                                hqRegime = -1
                                If hqLocationId > 0 Then
                                    hqLocationNr = game.HandyFunctionsObj.GetLocationByID(hqLocationId)
                                    hqRegime = game.Data.MapObj(0).HexObj(game.Data.LocObj(hqLocationNr).X, game.Data.LocObj(hqLocationNr).Y).Regime
                                End If

                                If assetTypeId > 0 Then
                                    assetCategory = CInt(Val(game.Data.StringListObj(assetProductionList).GetData(0, assetTypeId, 5)))
                                    ' Category 13 assets, which the log below calls forestry, are
                                    ' the only ones this scan rates.
                                    If assetCategory = 13 Then

                                        ' The scan radius comes from column 2 of the class's row
                                        ' in the asset type table, not from the asset's own level
                                        ' in the asset list, which production uses later. For
                                        ' radius 2 around hex (10, 5), x runs from 8 to 12 and y
                                        ' from 3 to 7 before clamping.
                                        assetLevel = CInt(Val(game.Data.StringListObj(assetTypeList).GetData(0, assetClass, 2)))
                                        forestStartX = hx - assetLevel
                                        forestEndX = hx + assetLevel
                                        forestStartY = hy - assetLevel
                                        forestEndY = hy + assetLevel

                                        If forestStartY < 0 Then forestStartY = 0
                                        ' Only Y is clamped here. X may run off either side and is
                                        ' wrapped inside the loop.
                                        If forestEndY > game.Data.MapObj(0).MapHeight Then forestEndY = game.Data.MapObj(0).MapHeight

                                        For forestX = forestStartX To forestEndX
                                            For forestY = forestStartY To forestEndY

                                                mapX = forestX
                                                mapY = forestY
                                                ' X past either edge is folded back onto the map,
                                                ' while Y is clamped to the map's height. The same
                                                ' adjustment is used in every map scan below.
                                                If mapX > game.Data.MapObj(0).MapWidth Then mapX -= game.Data.MapObj(0).MapWidth + 1
                                                ' With MapWidth 99 there are 100 columns. So x 101
                                                ' becomes 1, x -1 becomes 99 and x -2 becomes 99 - 1
                                                ' = 98.
                                                If mapX < 0 Then mapX = game.Data.MapObj(0).MapWidth - (Math.Abs(mapX) - 1)

                                                ' Hexes of another regime never count, even inside
                                                ' the radius.
                                                If game.Data.MapObj(0).HexObj(mapX, mapY).Regime = game.Data.MapObj(0).HexObj(hx, hy).Regime Then

                                                    ' temp2 is the landscape's column-3 value for this
                                                    ' hex and is used as the forestry percent. A best
                                                    ' value of 120 later turns 100 percent production
                                                    ' into 120, logged as +20%.
                                                    temp2 = CInt(Val(game.Data.StringListObj(landscapeList).GetData(0, game.Data.MapObj(0).HexObj(mapX, mapY).LandscapeType, 3)))

                                                    ' Keeps the highest landscape column-3 value among
                                                    ' hexes of the asset's own regime within Distance of
                                                    ' assetLevel. The square scanned is wider than the
                                                    ' range, so the distance test does the real
                                                    ' filtering.
                                                    If temp2 > forestryMod(row) AndAlso game.HandyFunctionsObj.Distance(hx, hy, 0, mapX, mapY, 0, 9999) <= assetLevel Then
                                                        temp3 = CInt(Val(game.Data.StringListObj(landscapeList).GetData(0, game.Data.MapObj(0).HexObj(mapX, mapY).LandscapeType, 4)))
                                                        forestryMod(row) = temp2
                                                    End If
                                                End If
                                            Next
                                        Next

                                    End If
                                End If
                            End If
                        Next
                    End If

                    ' The scans above reuse assetClass, assetTypeId and row, so the current
                    ' asset's values are read again here.
                    assetClass = CInt(Val(game.Data.StringListObj(assetsList).Data(assetRowNr, 1)))
                    assetTypeId = CInt(Val(game.Data.StringListObj(assetsList).Data(assetRowNr, 5)))
                    assetCategory = CInt(Val(game.Data.StringListObj(assetProductionList).GetData(0, assetTypeId, 5)))

                    ' By the same precedence, category 11 always enters the vegetation block,
                    ' while category 12 enters only when the asset has a hex.
                    If assetCategory = 11 Or assetCategory = 12 And baseHexX > -1 Then

                        ' temp1 holds the Vegetation variable index until the marking scan ends.
                        temp1 = game.Data.FindLibVar("Vegetation", dataLib)

                        gx = baseHexX
                        gy = baseHexY
                        ' The marking scan covers a 13 by 13 square around the asset, clamped in Y
                        ' and wrapped in X like the forestry scan.
                        startX = baseHexX - 6
                        startY = baseHexY - 6
                        endX = baseHexX + 6
                        endY = baseHexY + 6

                        If startY < 0 Then startY = 0
                        If endY > game.Data.MapObj(0).MapHeight Then endY = game.Data.MapObj(0).MapHeight

                        For gx = startX To endX
                            For gy = startY To endY
                                mapX = gx
                                mapY = gy
                                If mapX > game.Data.MapObj(0).MapWidth Then mapX -= game.Data.MapObj(0).MapWidth + 1
                                If mapX < 0 Then mapX = game.Data.MapObj(0).MapWidth - (Math.Abs(mapX) - 1)

                                ' Only hexes of the base hex's regime within 6 columns and rows
                                ' are scanned. Vegetation 4 to 8 marks a hex as claimable (index
                                ' 0), and every other value blocks it with 9999999. The loop below
                                ' skips both 0 and 9999999, so only hexes carrying an asset index
                                ' are credited.
                                If game.Data.MapObj(0).HexObj(mapX, mapY).Regime = game.Data.MapObj(0).HexObj(baseHexX, baseHexY).Regime Then
                                    vegetationMatrix.Value(mapX, mapY) = game.Data.MapObj(0).HexObj(mapX, mapY).GetHexLibVarValue(temp1)

                                    If Not (vegetationMatrix.Value(mapX, mapY) >= 4 And vegetationMatrix.Value(mapX, mapY) <= 8) Then
                                        assetIndexMatrix.Value(mapX, mapY) = 9999999
                                    Else
                                        assetIndexMatrix.Value(mapX, mapY) = 0
                                    End If
                                End If
                            Next
                        Next

                        For row = 0 To game.Data.StringListObj(assetsList).Length
                            ' hx and hy are this row's hex. The regime test compares it with the
                            ' presented asset's hex, so only assets in that same regime's
                            ' territory can claim hexes.
                            hx = CintVal(game.Data.StringListObj(assetsList).Data(row, 3))
                            hy = CintVal(game.Data.StringListObj(assetsList).Data(row, 4))

                            If game.Data.MapObj(0).HexObj(baseHexX, baseHexY).Regime <> game.Data.MapObj(0).HexObj(hx, hy).Regime Then
                                hx = -1
                            End If

                            ' The same turn rules as in the forestry scan then limit rows to the
                            ' presented asset's zone on turn -1 or on an AI regime's turn.
                            otherZoneID = CInt(Val(game.Data.StringListObj(assetsList).Data(row, 0)))

                            If game.Data.Turn = -1 Then
                                If zoneID <> otherZoneID Then hx = -1
                            ElseIf game.Data.RegimeObj(game.Data.Turn).AI = True AndAlso zoneID <> otherZoneID Then
                                hx = -1
                            End If

                            If hx > -1 Then
                                assetClass = CInt(Val(game.Data.StringListObj(assetsList).Data(row, 1)))
                                assetTypeId = CInt(Val(game.Data.StringListObj(assetsList).Data(row, 5)))

                                If assetTypeId = 0 Or assetTypeId < 0 And presumeAllActive = True Then
                                    temp1 = CInt(Val(game.Data.StringListObj(assetTypeList).GetData(0, assetClass, 11)))
                                    assetTypeId = temp1
                                End If

                                If assetTypeId > 0 Then
                                    assetCategory = CInt(Val(game.Data.StringListObj(assetProductionList).GetData(0, assetTypeId, 5)))
                                    ' Column 15 of the class row marks transport assets. These
                                    ' also mark their own hex with their index and get a
                                    ' climateMod of 100, though only categories 11 and 12 change
                                    ' that value.
                                    hasTransport = CInt(Val(game.Data.StringListObj(assetTypeList).GetData(0, assetClass, 15)))

                                    If assetCategory = 11 Or assetCategory = 12 Or hasTransport = 1 Then

                                        ' The asset's own hex gets its row plus one, overwriting
                                        ' the 0 or 9999999 the marking scan left there. Even a hex
                                        ' with no usable vegetation thus becomes owned by the
                                        ' asset standing on it.
                                        mapX = CInt(Val(game.Data.StringListObj(assetsList).Data(row, 3)))
                                        mapY = CInt(Val(game.Data.StringListObj(assetsList).Data(row, 4)))

                                        ' Asset hexes store row + 1 so that 0 can still mean a
                                        ' free vegetated hex and 9999999 a blocked one. Readers of
                                        ' this matrix subtract 1 to get the asset row back.
                                        assetIndexMatrix.Value(mapX, mapY) = row + 1

                                        temp1 = vegetationMatrix.Value(mapX, mapY)

                                        ' Vegetation 4 gives a bonus of 1, 5 and 6 give 2, and 7
                                        ' and 8 give 3. Any other value gives nothing.
                                        temp2 = 0
                                        If temp1 = 4 Then temp2 = 1
                                        If temp1 = 5 Then temp2 = 2
                                        If temp1 = 6 Then temp2 = 2
                                        If temp1 = 7 Then temp2 = 3
                                        If temp1 = 8 Then temp2 = 3

                                        If temp2 > 0 Then
                                            ' ownVegBonus covers only the asset's own hex. Nearby
                                            ' hexes feed nearbyVegBonus in the distance passes.
                                            ownVegBonus(row) += temp2
                                        End If

                                        ' climateMod starts at 100 here for every asset reaching
                                        ' this block. The branches below replace it for categories
                                        ' 11 and 12.
                                        climateMod(row) = 100

                                        ' Climate is read from the asset's own hex, since hx and
                                        ' hy still hold its position.
                                        temperatureValue = game.Data.MapObj(0).HexObj(hx, hy).GetHexLibVarValue(tempVar)
                                        rainValue = game.Data.MapObj(0).HexObj(hx, hy).GetHexLibVarValue(rainVar)

                                        If assetCategory = 11 Then
                                            temp1 = 100
                                            temp2 = 100
                                            ' temp3 and temp4 are the Helper_MinimalToGoodMod
                                            ' results for the two category-11 setting pairs at
                                            ' this hex's temperature. Multiplying 100 by the lower
                                            ' one over 100 only rounds it, so results of 80 and 60
                                            ' give a climateMod of 60.
                                            temp3 = Helper_MinimalToGoodMod(type11TempMin1, type11TempGood1, temperatureValue)
                                            temp4 = Helper_MinimalToGoodMod(type11TempMin2, type11TempGood2, temperatureValue)
                                            ' The lower of the two temperature modifiers wins.
                                            temp5 = Math.Min(temp3, temp4)
                                            temp1 = CInt(temp1 * temp5 / 100.0)
                                            climateMod(row) = temp1
                                        End If

                                        If assetCategory = 12 Then
                                            temp1 = 100
                                            temp2 = 100
                                            ' Category 12 uses settings 30, 31, 33 and 34 in the
                                            ' same way.
                                            temp3 = Helper_MinimalToGoodMod(type12TempMin1, type12TempGood1, temperatureValue)
                                            temp4 = Helper_MinimalToGoodMod(type12TempMin2, type12TempGood2, temperatureValue)
                                            temp5 = Math.Min(temp3, temp4)
                                            temp1 = CInt(temp1 * temp5 / 100.0)
                                            climateMod(row) = temp1
                                        End If

                                        ' For category 12, the transport level scales the climate
                                        ' mod. Level 4 removes it entirely, and level 3 keeps 30
                                        ' percent, so 80 becomes 24.
                                        If assetCategory = 12 Then
                                            If transportLevel = 4 Then climateMod(row) = 0
                                            If transportLevel = 3 Then climateMod(row) = CInt(Val(climateMod(row) * 0.3))
                                            ' Level 2 keeps 60 percent and level 1 keeps 90
                                            ' percent, so 80 becomes 48 or 72. Levels other than 1
                                            ' to 4 leave the value as computed.
                                            If transportLevel = 2 Then climateMod(row) = CInt(Val(climateMod(row) * 0.6))
                                            If transportLevel = 1 Then climateMod(row) = CInt(Val(climateMod(row) * 0.9))
                                        End If

                                    End If
                                End If
                            End If
                        Next

                        ' After this call, the distance passes treat any value from 1 to 9999998
                        ' as an owning asset's row plus one. They check the hex's real distance to
                        ' that asset, so a hex counts only at a distance of 3 or less.
                        assetIndexMatrix.ExpandValueForAnyRegime(3, 999999, False)

                        gx = baseHexX
                        gy = baseHexY
                        ' The distance passes cover a 7 by 7 square around the presented asset,
                        ' which matches the range of 3.
                        startX = baseHexX - 3
                        startY = baseHexY - 3
                        endX = baseHexX + 3
                        endY = baseHexY + 3

                        If startY < 0 Then startY = 0
                        If endY > game.Data.MapObj(0).MapHeight Then endY = game.Data.MapObj(0).MapHeight

                        ' Each pass handles only hexes whose distance to their owning asset equals
                        ' distanceStep, so steps 0 to 3 run nearest first. firstVegHex therefore
                        ' keeps the closest vegetated hex off the target landscape, and only the
                        ' first one found at that distance.
                        For distanceStep = 0 To 3
                            For gx = startX To endX
                                For gy = startY To endY
                                    mapX = gx
                                    mapY = gy
                                    If mapX > game.Data.MapObj(0).MapWidth Then mapX -= game.Data.MapObj(0).MapWidth + 1
                                    If mapX < 0 Then mapX = game.Data.MapObj(0).MapWidth - (Math.Abs(mapX) - 1)

                                    If assetIndexMatrix.Value(mapX, mapY) > 0 And assetIndexMatrix.Value(mapX, mapY) < 9999999 Then

                                        ' The owner's hex comes from the asset row stored in the
                                        ' matrix, minus one.
                                        ownerX = CInt(Val(game.Data.StringListObj(assetsList).Data(assetIndexMatrix.Value(mapX, mapY) - 1, 3)))
                                        ownerY = CInt(Val(game.Data.StringListObj(assetsList).Data(assetIndexMatrix.Value(mapX, mapY) - 1, 4)))

                                        ' Distance is called with a limit of 3, matching the range
                                        ' of distanceStep.
                                        distance = game.HandyFunctionsObj.Distance(mapX, mapY, 0, ownerX, ownerY, 0, 3)

                                        If distance = distanceStep Then
                                            ' The bonus scale is the same as for the asset's own
                                            ' hex: 4 gives 1, 5 and 6 give 2, and 7 and 8 give 3.
                                            temp1 = vegetationMatrix.Value(mapX, mapY)

                                            temp2 = 0
                                            If temp1 = 4 Then temp2 = 1
                                            If temp1 = 5 Then temp2 = 2
                                            If temp1 = 6 Then temp2 = 2
                                            If temp1 = 7 Then temp2 = 3
                                            If temp1 = 8 Then temp2 = 3

                                            ' Only hexes of the target landscape add to the count
                                            ' and bonus. Other vegetated hexes can at most become
                                            ' the asset's first vegetation hex.
                                            If game.Data.MapObj(0).HexObj(mapX, mapY).LandscapeType = targetLandscapeType And temp2 > 0 Then
                                                ' Counts go to whichever asset owns the hex, so a
                                                ' scan for one asset also fills entries for its
                                                ' neighbours. Production reads only the presented
                                                ' asset's entries, which are rebuilt for each asset.
                                                ' The asset's own hex is met at distance 0, so if it
                                                ' is of the target landscape its vegetation also
                                                ' enters the nearby count and bonus.
                                                nearbyHexCount(assetIndexMatrix.Value(mapX, mapY) - 1) += 1
                                                nearbyVegBonus(assetIndexMatrix.Value(mapX, mapY) - 1) += temp2
                                            ElseIf firstVegHex(assetIndexMatrix.Value(mapX, mapY) - 1).onmap = False AndAlso temp2 > 0 Then
                                                firstVegHex(assetIndexMatrix.Value(mapX, mapY) - 1).onmap = True
                                                firstVegHex(assetIndexMatrix.Value(mapX, mapY) - 1).x = mapX
                                                firstVegHex(assetIndexMatrix.Value(mapX, mapY) - 1).y = mapY
                                            End If
                                        End If
                                    End If
                                Next
                            Next
                        Next

                    End If

                    ' row is reset to the asset being presented after the scans reused it.
                    row = assetRowNr

                    ' The asset's level now comes from its own column 2 in the asset list.
                    ' Production uses it as the size in the size scaling.
                    assetClass = CInt(Val(game.Data.StringListObj(assetsList).Data(row, 1)))
                    assetLevel = CInt(Val(game.Data.StringListObj(assetsList).Data(row, 2)))
                    assetHexX = CInt(Val(game.Data.StringListObj(assetsList).Data(row, 3)))
                    assetHexY = CInt(Val(game.Data.StringListObj(assetsList).Data(row, 4)))
                    ' assetUid comes from column 9 and identifies the asset in every log row.
                    assetUid = CInt(Val(game.Data.StringListObj(assetsList).Data(row, 9)))
                    assetTypeId = CInt(Val(game.Data.StringListObj(assetsList).Data(row, 5)))

                    If assetTypeId = 0 Or assetTypeId < 0 And presumeAllActive = True Then
                        temp1 = CInt(Val(game.Data.StringListObj(assetTypeList).GetData(0, assetClass, 11)))
                        assetTypeId = temp1
                    End If

                    assetColumn6 = CInt(Val(game.Data.StringListObj(assetsList).Data(row, 6)))
                    ' Column 8 is the construction state and column 7 the construction rounds. The
                    ' periodic block needs a state above 0. The construction and production blocks
                    ' need a state below 1 unless presumeConstructionReady is set.
                    constructionState = CInt(Val(game.Data.StringListObj(assetsList).Data(row, 8)))
                    constructionRounds = CInt(Val(game.Data.StringListObj(assetsList).Data(row, 7)))

                    efficiencyMod = 0
                    ' Efficiency is read only when the asset list has enough columns and assets
                    ' are not presumed active. A value of 0 leaves every amount unchanged, because
                    ' each use is guarded by efficiencyMod > 0.
                    If game.Data.StringListObj(assetsList).Width >= 15 AndAlso presumeAllActive = False Then
                        efficiencyMod = CInt(Val(game.Data.StringListObj(assetsList).Data(row, 15)))
                    End If

                    ' resourceType (class column 9) selects the ice or snow value for mining.
                    ' publicType (class column 5) gates onlyPublic and periodic upkeep, which runs
                    ' only for a public type of exactly 1.
                    resourceType = CInt(Val(game.Data.StringListObj(assetTypeList).GetData(0, assetClass, 9)))
                    ' Damage (column 12) lowers periodic upkeep only when constructionRounds is 1.
                    damagePercent = CInt(Val(game.Data.StringListObj(assetsList).Data(row, 12)))
                    publicType = CInt(Val(game.Data.StringListObj(assetTypeList).GetData(0, assetClass, 5)))

                    prodFactor = 100
                    ' Without modifyWithPreviousProdMod, all amounts use a factor of 100.
                    If modifyWithPreviousProdMod = True Then
                        ' Column 11 is used as a percent. A value of 50 halves costs, rounded up,
                        ' and outputs, rounded down.
                        prodFactor = CInt(Val(game.Data.StringListObj(assetsList).Data(row, 11)))
                    End If

                    ' When construction is presumed finished, a building asset is costed as its
                    ' default type.
                    If presumeConstructionReady = True And constructionState > 0 Then
                        temp1 = CInt(Val(game.Data.StringListObj(assetTypeList).GetData(0, assetClass, 11)))
                        assetTypeId = temp1
                    End If

                    If showFullProdImpact = True AndAlso assetTypeId = 0 Then
                        temp1 = CInt(Val(game.Data.StringListObj(assetTypeList).GetData(0, assetClass, 11)))
                        assetTypeId = temp1
                    End If

                    ' With onlyPublic set, assets whose public type is 0 or less add nothing.
                    If onlyPublic = False Or publicType > 0 Then

                        ' upkeep
                        If constructionState > 0 Or assetTypeId >= -1 Or presumeConstructionReady = True Then
                            ' Upkeep rows match on class in column 0. Column 1 is the logic mode,
                            ' column 2 the item or stockpile type and column 3 the amount. The
                            ' type test inside each row check passes for any type of -1 or above,
                            ' or for a state above 0.
                            For logicRow = 0 To game.Data.StringListObj(assetUpkeepList).Length
                                If assetClass = CInt(Val(game.Data.StringListObj(assetUpkeepList).Data(logicRow, 0))) And (assetTypeId >= -1 Or constructionState > 0) Then

                                    logicMode = CInt(Val(game.Data.StringListObj(assetUpkeepList).Data(logicRow, 1)))

                                    If logicMode = 2 Then
                                        itemID = CInt(Val(game.Data.StringListObj(assetUpkeepList).Data(logicRow, 2)))
                                        itemValue = CInt(Val(game.Data.StringListObj(assetUpkeepList).Data(logicRow, 3)))
                                        ' upkeepFactor starts at prodFactor and can only drop when
                                        ' adjustment lists apply.
                                        upkeepFactor = prodFactor
                                        If prodAdjustmentLists = True Then
                                            ' With prodAdjustmentLists set, itemsUpkeepModList
                                            ' must not be Nothing. The factor is capped by the
                                            ' weight that list holds for this row's item. The
                                            ' lookup always uses logicRow, so a cap is applied as
                                            ' long as the class has any mode-2 upkeep row, and
                                            ' this row is one.
                                            For adjustRow = 0 To game.Data.StringListObj(assetUpkeepList).Length
                                                If assetClass = CInt(Val(game.Data.StringListObj(assetUpkeepList).Data(adjustRow, 0))) And (assetTypeId >= -1 Or constructionState > 0) AndAlso 2 = CInt(Val(game.Data.StringListObj(assetUpkeepList).Data(adjustRow, 1))) Then
                                                    upkeepFactor = Math.Min(upkeepFactor, itemsUpkeepModList.FindWeight(CInt(Val(game.Data.StringListObj(assetUpkeepList).Data(logicRow, 2))), -1, -1, -1, -1, -1))
                                                End If
                                            Next
                                        End If
                                        ' prodModMin keeps the lowest factor applied to any upkeep
                                        ' or construction input of this asset, starting from 100.
                                        ' Production reads it when prodAdjustmentLists is set, so
                                        ' the upkeep and construction blocks must stay ahead of
                                        ' the production block.
                                        prodModMin(row) = Math.Min(prodModMin(row), upkeepFactor)
                                        ' Costs round up and outputs round down. A cost of 5 at
                                        ' factor 70 becomes Ceiling(3.5) = 4, while an output of 5
                                        ' at 70 becomes Floor(3.5) = 3.
                                        itemValue = CInt(Math.Ceiling(itemValue * upkeepFactor / 100.0))

                                        ' Net weight goes down by the cost and Data1 keeps the
                                        ' cost total. upkeepItemsList keeps the positive upkeep
                                        ' for column 8 of the table.
                                        itemsList.AddWeight(itemID, -itemValue, 0, 0, 0, 0, 0, True, False, False)
                                        itemsList.AddData(itemID, 1, itemValue)
                                        upkeepItemsList.AddWeight(itemID, itemValue, 0, 0, 0, 0, 0, True, False, False)

                                        ' Log rows hold the asset uid, 2 and a code: 1 for need
                                        ' and 2 for actual, with 21 carrying the applied factor.
                                        If logNeed = True Then
                                            game.Data.StringListObj(assetLogList).AddRowWithData(assetUid.ToString, 2.ToString, 1.ToString, itemID.ToString, itemValue.ToString)
                                        End If
                                        If logActual = True Then game.Data.StringListObj(assetLogList).AddRowWithData(assetUid.ToString, 2.ToString, 2.ToString, itemID.ToString, itemValue.ToString)
                                        If logActual = True Then game.Data.StringListObj(assetLogList).AddRowWithData(assetUid.ToString, 2.ToString, 21.ToString, upkeepFactor.ToString, itemValue.ToString)

                                    ElseIf logicMode = 3 Then
                                        ' Stockpile upkeep uses prodFactor only; adjustment lists,
                                        ' prodModMin and the asset log are not involved. A cost of
                                        ' 7 at factor 50 becomes Ceiling(3.5) = 4.
                                        stockpileType = game.Data.StringListObj(assetUpkeepList).Data(logicRow, 2)
                                        stockpileValue = CInt(Val(game.Data.StringListObj(assetUpkeepList).Data(logicRow, 3)))
                                        stockpileValue = CInt(Math.Ceiling(stockpileValue * prodFactor / 100.0))

                                        ' The net weight falls by the cost, Data1 keeps the cost
                                        ' total, and stockpileUpkeepList keeps the positive amount
                                        ' for column 8.
                                        stockpileList.AddWeight(stockpileType, -stockpileValue, 0, 0, 0, 0, 0, True, False)
                                        stockpileList.AddData(stockpileType, 1, stockpileValue)
                                        stockpileUpkeepList.AddWeight(stockpileType, stockpileValue, 0, 0, 0, 0, 0, True, False)
                                    End If
                                End If
                            Next
                        End If

                        ' construction costs
                        If assetTypeId >= -1 And constructionState < 1 Or presumeConstructionReady = True Then
                            For logicRow = 0 To game.Data.StringListObj(assetConstructionList).Length
                                ' Construction rows match both class (column 0) and type (column
                                ' 1). Column 2 is the logic mode, column 3 the item or stockpile
                                ' type and column 4 the amount.
                                If assetTypeId = CInt(Val(game.Data.StringListObj(assetConstructionList).Data(logicRow, 1))) AndAlso assetClass = CInt(Val(game.Data.StringListObj(assetConstructionList).Data(logicRow, 0))) Then

                                    logicMode = CInt(Val(game.Data.StringListObj(assetConstructionList).Data(logicRow, 2)))

                                    If logicMode = 2 Then
                                        itemID = CInt(Val(game.Data.StringListObj(assetConstructionList).Data(logicRow, 3)))
                                        itemValue = CInt(Val(game.Data.StringListObj(assetConstructionList).Data(logicRow, 4)))
                                        constructionFactor = prodFactor
                                        ' With prodAdjustmentLists set, construction is capped by
                                        ' itemsProdModList rather than the upkeep list, so that
                                        ' list must also not be Nothing.
                                        If prodAdjustmentLists = True Then
                                            ' The check matches class and mode 2 but not type, so
                                            ' rows of other types in the same class also trigger
                                            ' the cap. The weight looked up is always the current
                                            ' row's item.
                                            For adjustRow = 0 To game.Data.StringListObj(assetConstructionList).Length
                                                If assetClass = CInt(Val(game.Data.StringListObj(assetConstructionList).Data(adjustRow, 0))) AndAlso 2 = CInt(Val(game.Data.StringListObj(assetConstructionList).Data(adjustRow, 2))) Then
                                                    constructionFactor = Math.Min(constructionFactor, itemsProdModList.FindWeight(CInt(Val(game.Data.StringListObj(assetConstructionList).Data(logicRow, 3))), -1, -1, -1, -1, -1))
                                                End If
                                            Next
                                        End If
                                        prodModMin(row) = Math.Min(prodModMin(row), constructionFactor)
                                        ' Efficiency is applied after the factor. A cost of 10 at
                                        ' factor 80 becomes 8, and efficiency 50 turns that into
                                        ' 4.
                                        itemValue = CInt(Math.Ceiling(itemValue * constructionFactor / 100.0))
                                        If efficiencyMod > 0 Then
                                            itemValue = CInt(Math.Ceiling(itemValue * efficiencyMod / 100.0))
                                        End If

                                        itemsList.AddWeight(itemID, -itemValue, 0, 0, 0, 0, 0, True, False, False)
                                        itemsList.AddData(itemID, 1, itemValue)

                                        ' Construction log codes are 3 for need and 4 for actual.
                                        ' No factor row is written for construction.
                                        If logNeed = True Then
                                            game.Data.StringListObj(assetLogList).AddRowWithData(assetUid.ToString, 2.ToString, 3.ToString, itemID.ToString, itemValue.ToString)
                                        End If
                                        If logActual = True Then game.Data.StringListObj(assetLogList).AddRowWithData(assetUid.ToString, 2.ToString, 4.ToString, itemID.ToString, itemValue.ToString)

                                    ElseIf logicMode = 3 Then
                                        ' Stockpile construction costs scale by prodFactor and
                                        ' then by efficiency, rounding up each time. They are not
                                        ' added to stockpileUpkeepList, so column 8 of a stockpile
                                        ' row shows upkeep only.
                                        stockpileType = game.Data.StringListObj(assetConstructionList).Data(logicRow, 3)
                                        stockpileValue = CInt(Val(game.Data.StringListObj(assetConstructionList).Data(logicRow, 4)))
                                        stockpileValue = CInt(Math.Ceiling(stockpileValue * prodFactor / 100.0))
                                        If efficiencyMod > 0 Then
                                            stockpileValue = CInt(Math.Ceiling(stockpileValue * efficiencyMod / 100.0))
                                        End If

                                        stockpileList.AddWeight(stockpileType, -stockpileValue, 0, 0, 0, 0, 0, True, False)
                                        stockpileList.AddData(stockpileType, 1, stockpileValue)
                                    End If
                                End If
                            Next
                        End If

                        ' periodic upkeep
                        If constructionState > 0 And publicType = 1 And presumeConstructionReady = False Then
                            For logicRow = 0 To game.Data.StringListObj(assetUpkeepPeriodicList).Length
                                If assetClass = CInt(Val(game.Data.StringListObj(assetUpkeepPeriodicList).Data(logicRow, 0))) Then

                                    ' Periodic rows match on class in column 0. The mode is in
                                    ' column 1, the item or stockpile type in column 2 and the
                                    ' amount in column 3.
                                    logicMode = CInt(Val(game.Data.StringListObj(assetUpkeepPeriodicList).Data(logicRow, 1)))

                                    If logicMode = 2 Then
                                        itemID = CInt(Val(game.Data.StringListObj(assetUpkeepPeriodicList).Data(logicRow, 2)))
                                        itemValue = CInt(Val(game.Data.StringListObj(assetUpkeepPeriodicList).Data(logicRow, 3)))
                                        ' The cap is the base value, scaled by efficiency when
                                        ' efficiency is set. Damage then lowers the value only
                                        ' when constructionRounds is 1, and the factor is applied
                                        ' last. For base 20, efficiency 50 and damage 30: cap 10,
                                        ' damaged value Ceiling(14) = 14, Min gives 10, and factor
                                        ' 90 gives 9.
                                        periodicCap = itemValue
                                        If efficiencyMod > 0 Then
                                            periodicCap = CInt(Math.Ceiling(itemValue * efficiencyMod / 100.0))
                                        End If
                                        If constructionRounds = 1 AndAlso damagePercent > 0 Then
                                            itemValue = CInt(Math.Ceiling(itemValue * ((100 - damagePercent) / 100.0)))
                                        End If
                                        itemValue = Math.Min(itemValue, periodicCap)
                                        periodicFactor = prodFactor
                                        ' As with construction, the periodic cap reads
                                        ' itemsProdModList. Any mode-2 row of the class triggers a
                                        ' lookup of the current row's item.
                                        If prodAdjustmentLists = True Then
                                            For adjustRow = 0 To game.Data.StringListObj(assetUpkeepPeriodicList).Length
                                                If assetClass = CInt(Val(game.Data.StringListObj(assetUpkeepPeriodicList).Data(adjustRow, 0))) AndAlso 2 = CInt(Val(game.Data.StringListObj(assetUpkeepPeriodicList).Data(adjustRow, 1))) Then
                                                    periodicFactor = Math.Min(periodicFactor, itemsProdModList.FindWeight(CInt(Val(game.Data.StringListObj(assetUpkeepPeriodicList).Data(logicRow, 2))), -1, -1, -1, -1, -1))
                                                End If
                                            Next
                                        End If
                                        itemValue = CInt(Math.Ceiling(itemValue * periodicFactor / 100.0))

                                        itemsList.AddWeight(itemID, -itemValue, 0, 0, 0, 0, 0, True, False, False)
                                        itemsList.AddData(itemID, 1, itemValue)

                                        ' Periodic log codes are 5 for need and 6 for actual, and
                                        ' code 25 carries periodicFactor.
                                        If logNeed = True Then
                                            game.Data.StringListObj(assetLogList).AddRowWithData(assetUid.ToString, 2.ToString, 5.ToString, itemID.ToString, itemValue.ToString)
                                        End If
                                        If logActual = True Then game.Data.StringListObj(assetLogList).AddRowWithData(assetUid.ToString, 2.ToString, 6.ToString, itemID.ToString, itemValue.ToString)
                                        If logActual = True Then game.Data.StringListObj(assetLogList).AddRowWithData(assetUid.ToString, 2.ToString, 25.ToString, periodicFactor.ToString, itemValue.ToString)

                                    ElseIf logicMode = 3 Then
                                        ' Stockpile periodic upkeep follows the same cap, damage
                                        ' and factor order as the item branch, without adjustment
                                        ' lists or logging. Base 10 with efficiency 60 and damage
                                        ' 50 gives cap 6 and damaged value 5; Min gives 5, and
                                        ' factor 100 keeps 5.
                                        stockpileType = game.Data.StringListObj(assetUpkeepPeriodicList).Data(logicRow, 2)
                                        stockpileValue = CInt(Val(game.Data.StringListObj(assetUpkeepPeriodicList).Data(logicRow, 3)))
                                        periodicStockCap = stockpileValue
                                        If efficiencyMod > 0 Then
                                            periodicStockCap = CInt(Math.Ceiling(periodicStockCap * efficiencyMod / 100.0))
                                        End If
                                        If constructionRounds = 1 AndAlso damagePercent > 0 Then
                                            stockpileValue = CInt(Math.Ceiling(stockpileValue * ((100 - damagePercent) / 100.0)))
                                        End If
                                        stockpileValue = Math.Min(stockpileValue, periodicStockCap)
                                        stockpileValue = CInt(Math.Ceiling(stockpileValue * prodFactor / 100.0))

                                        stockpileList.AddWeight(stockpileType, -stockpileValue, 0, 0, 0, 0, 0, True, False)
                                        stockpileList.AddData(stockpileType, 1, stockpileValue)
                                    End If
                                End If
                            Next
                        End If

                        ' production
                        If constructionState < 1 And assetTypeId > 0 Or presumeConstructionReady = True Then
                            For logicRow = 0 To game.Data.StringListObj(assetProductionList).Length
                                ' Production rows match on type alone (column 0). Column 5 is the
                                ' category, 2 the logic mode, 3 the item or type, 4 the base
                                ' amount, and 6 an optional logic string.
                                If assetTypeId = CInt(Val(game.Data.StringListObj(assetProductionList).Data(logicRow, 0))) Then

                                    assetCategory = CInt(Val(game.Data.StringListObj(assetProductionList).Data(logicRow, 5)))
                                    logicMode = CInt(Val(game.Data.StringListObj(assetProductionList).Data(logicRow, 2)))
                                    ' prodPercent starts at 100 for each row. The category blocks
                                    ' below either scale it or replace it outright, and the mode
                                    ' branches apply it to the base amount first.
                                    prodPercent = 100

                                    If assetCategory = 11 Or assetCategory = 12 Then
                                        ' sizeStep is the percent added for each size level. It
                                        ' stays 100 up to the vegetation level and shrinks after
                                        ' that.
                                        sizeStep = 100
                                        vegLevel = ownVegBonus(row)
                                        ' The vegetation level is the asset's own hex bonus plus a
                                        ' third of the nearby bonus, rounded down. Own 2 and
                                        ' nearby 7 give 2 + 2 = 4.
                                        vegLevel += CInt(Math.Floor(nearbyVegBonus(row) / 3))
                                        ' Size scaling: each level from 2 up to the vegetation
                                        ' level adds a full 100 percent, and each level beyond it
                                        ' adds a step that shrinks by a quarter every time. Level
                                        ' 4 with vegetation 2 gives 100 + 100 = 200, then +75 =
                                        ' 275, then +56 = 331. CInt(56.25) is 56.
                                        For counter = 2 To Math.Min(assetLevel, vegLevel)
                                            prodPercent += sizeStep
                                        Next
                                        For counter = Math.Min(assetLevel, vegLevel) + 1 To assetLevel
                                            sizeStep = CInt(sizeStep * 0.75)
                                            prodPercent += sizeStep
                                        Next
                                        ' Each nearby hex of the target landscape adds 5 percent
                                        ' of the running total. With 4 hexes, 331 + CInt(331 * 4 /
                                        ' 20) = 331 + 66 = 397.
                                        prodPercent += CInt(prodPercent * nearbyHexCount(row) / 20)
                                    End If

                                    If assetCategory = 42 And assetHexX > -1 Then
                                        riverMod = 100
                                        seaMod = 100
                                        ' Water limits apply only when the Designer value is at
                                        ' least 186. The same check gates the mining modifiers
                                        ' below.
                                        If CInt(Val(game.Data.Designer)) >= 186 Then
                                            riverMod = GetHexRiverWaterMod(assetHexX, assetHexY).moddy
                                            seaMod = GetHexSeaWaterMod(assetHexX, assetHexY).moddy
                                            ' The better of the river and sea modifiers decides.
                                            ' When either of them reaches 100, the percent is left
                                            ' unchanged.
                                            temp3 = Math.Max(riverMod, seaMod)
                                            If temp3 < 100 Then
                                                waterShare = 0.25F
                                                waterShare += CSng(regimeKeyValue / 200)
                                                ' Only part of the output depends on water. The
                                                ' share that does not starts at 25 percent and grows
                                                ' by half a percent per regime key point. With key
                                                ' 20 the share is 0.35, so at a water mod of 60, 100
                                                ' percent becomes 35 + CInt(100 * 0.65 * 0.6) = 35 +
                                                ' 39 = 74.
                                                prodPercent = CInt(prodPercent * waterShare) + CInt(prodPercent * (1 - waterShare) * temp3 / 100)
                                            End If
                                        End If
                                    End If

                                    If assetCategory = 41 And assetHexX > -1 Then
                                        ' temp3 is found by the hex's landscape type in column 0
                                        ' and the class's resource type in column 1, and is read
                                        ' from column 2. A value above 0 makes the landscape an
                                        ' ice or snow source in the comparison further down.
                                        temp3 = CInt(Val(game.Data.StringListObj(miningLandscapeList).GetData2(0, game.Data.MapObj(0).HexObj(assetHexX, assetHexY).LandscapeType, 1, resourceType, 2)))
                                        temp1 = game.Data.FindLibVar("MiningEase", dataLib)
                                        temp2 = game.Data.MapObj(0).HexObj(assetHexX, assetHexY).GetHexLibVarValue(temp1)
                                        ' Mining ease e gives 10e + 10 percent, so ease 4 gives
                                        ' 50. A reserve of 0 or less stops production entirely.
                                        prodPercent = 10 * temp2 + 10
                                        temp1 = game.Data.FindLibVar("MiningReserve", dataLib)
                                        temp2 = game.Data.MapObj(0).HexObj(assetHexX, assetHexY).GetHexLibVarValue(temp1)
                                        If prodPercent < 0 Then prodPercent = 0
                                        If temp2 <= 0 Then prodPercent = 0
                                        ' The depletion adjustment needs the flag, logic mode 2
                                        ' and a resource type above 0. It uses the row's base
                                        ' amount from column 4.
                                        If modifyForFutureDepletion = True AndAlso logicMode = 2 AndAlso resourceType > 0 Then
                                            itemValue = CInt(Val(game.Data.StringListObj(assetProductionList).Data(logicRow, 4)))
                                            ' When depletion is anticipated and the reserve holds
                                            ' less than 9 times the base output, output is scaled
                                            ' by reserve / (9 * output). Output 10 with reserve 45
                                            ' turns 50 percent into 50 * 45 / 90 = 25.
                                            If temp2 < itemValue * 9 Then
                                                prodPercent = CInt(prodPercent * temp2 / (itemValue * 9))
                                            End If
                                        End If
                                        waterMiningMod = 100
                                        snowIceMod = 100
                                        If CInt(Val(game.Data.Designer)) >= 186 Then
                                            ' Hex mining type 5 brings in the water mining
                                            ' modifier. Landscape mining type 5, together with an
                                            ' ice or snow value above 0, brings in the snow and
                                            ' ice modifier. Both stay at 100 when the Designer
                                            ' value is below 186.
                                            miningTypeVar = game.Data.FindLibVar("MiningType", dataLib)
                                            miningType = game.Data.MapObj(0).HexObj(assetHexX, assetHexY).GetHexLibVarValue(miningTypeVar)
                                            landscapeMiningType = CInt(Val(game.Data.StringListObj(miningLandscapeList).GetData(0, game.Data.MapObj(0).HexObj(assetHexX, assetHexY).LandscapeType, 1)))
                                            If miningType = 5 Then
                                                waterMiningMod = GetHexWaterMiningMod(assetHexX, assetHexY).moddy
                                            End If
                                            If landscapeMiningType = 5 And temp3 > 0 Then
                                                snowIceMod = GetHexSnowIceMod(assetHexX, assetHexY).moddy
                                            End If
                                        End If
                                        If temp2 <= 0 Then prodPercent = 0
                                        iceOptimal = False
                                        If temp3 > 0 Then
                                            ' The landscape's ice or snow value t is rated 10t +
                                            ' 10. It replaces the mining-ease percent when it
                                            ' scores higher after each side is weighted by its own
                                            ' modifier. Only the modifier of the chosen source is
                                            ' then applied.
                                            temp4 = 10 * temp3 + 10
                                            ' Take ease percent 50 and ice value 4, which rates
                                            ' 50. With a snow modifier of 80 and a water modifier
                                            ' of 100, the test compares 4000 with 5000, so the
                                            ' ease percent is kept, and a water modifier of 100
                                            ' leaves it unchanged.
                                            If temp4 * snowIceMod > prodPercent * waterMiningMod Then
                                                prodPercent = temp4
                                                iceOptimal = True
                                            End If
                                        End If
                                        If iceOptimal Then
                                            If snowIceMod < 100 Then
                                                prodPercent = CInt(prodPercent * snowIceMod / 100.0)
                                            End If
                                        ElseIf waterMiningMod < 100 Then
                                            prodPercent = CInt(prodPercent * waterMiningMod / 100.0)
                                        End If
                                    End If

                                    If assetCategory = 2 And assetHexX > -1 Then
                                        temp1 = game.Data.FindLibVar("Scavenge", dataLib)
                                        temp2 = game.Data.MapObj(0).HexObj(assetHexX, assetHexY).GetHexLibVarValue(temp1)
                                        temp3 = 0
                                        ' The six neighbours are read through HexNeighbour with
                                        ' directions 1 to 6.
                                        For counter = 1 To 6
                                            neighbour = game.HandyFunctionsObj.HexNeighbour(assetHexX, assetHexY, 0, counter)
                                            If neighbour.onmap Then
                                                temp4 = game.Data.MapObj(0).HexObj(neighbour.x, neighbour.y).GetHexLibVarValue(temp1)
                                                ' A neighbour counts when its scavenge value is at
                                                ' least 10 percent of the centre hex's value, and
                                                ' off-map neighbours never count. Each counted
                                                ' neighbour adds 25 percent. A centre below 1000
                                                ' scales the result down in proportion: 4 neighbours
                                                ' give 200, and a centre of 600 turns that into 120.
                                                If temp4 >= CInt(temp2 * 0.1) Then
                                                    temp3 += 1
                                                End If
                                            End If
                                        Next
                                        ' With all six neighbours counted the percent is 250, and
                                        ' with none it stays 100, before any scaling for a weak
                                        ' centre.
                                        prodPercent = 100 + temp3 * 25
                                        If temp2 < 1000 Then
                                            prodPercent = CInt(prodPercent * temp2 / 1000.0)
                                        End If
                                    End If

                                    If assetCategory = 13 Then
                                        ' forestryMod starts at 0 and is raised only by hexes
                                        ' found in the forestry scan. A forestry asset with no
                                        ' qualifying hex in range therefore produces nothing.
                                        prodPercent = CInt(prodPercent * forestryMod(row) / 100.0)
                                        ' forestryMod is used as a percent. So 100 writes no log
                                        ' line, 130 logs +30%, and 80 logs -20%, where the minus
                                        ' sign comes from the negative number itself.
                                        If forestryMod(row) > 100 Then
                                            Helper_AssetLog(assetUid, "Modified production with Forestry Modifier: +" & (forestryMod(row) - 100).ToString & "%", 2)
                                        ElseIf forestryMod(row) < 100 Then
                                            Helper_AssetLog(assetUid, "Modified production with Forestry Modifier: " & (forestryMod(row) - 100).ToString & "%", 2)
                                        End If
                                    End If

                                    producedValue = 0
                                    ' Mode 1 feeds productionList, mode 2 the item list, mode 3
                                    ' the stockpile list, and mode 5 the location list.
                                    If logicMode = 1 Then
                                        ' Mode 1 applies prodPercent, prodFactor and efficiency in
                                        ' turn, each rounded down, and then the climate mod with
                                        ' CInt rounding. Base 10 at 331 percent gives 33, and a
                                        ' climate mod of 60 turns that into CInt(19.8) = 20.
                                        ' Adjustment lists do not touch this mode.
                                        stockpileType = game.Data.StringListObj(assetProductionList).Data(logicRow, 3)
                                        stockpileValue = CInt(Val(game.Data.StringListObj(assetProductionList).Data(logicRow, 4)))
                                        stockpileValue = CInt(Math.Floor(stockpileValue * prodPercent / 100.0))
                                        stockpileValue = CInt(Math.Floor(stockpileValue * prodFactor / 100.0))
                                        If efficiencyMod > 0 Then
                                            stockpileValue = CInt(Math.Floor(stockpileValue * efficiencyMod / 100.0))
                                        End If
                                        If assetCategory = 11 Or assetCategory = 12 Then
                                            stockpileValue = CInt(stockpileValue * climateMod(row) / 100.0)
                                        End If
                                        ' A non-empty column 6 holds a logic string. PROD, ZONEID,
                                        ' REGIMEID and ROUND are written into the temp table,
                                        ' ExecSetLogic runs the string, and PROD is read back as
                                        ' the amount. The string can therefore replace the
                                        ' computed value entirely.
                                        If game.Data.StringListObj(assetProductionList).Data(logicRow, 6).Length > 0 Then
                                            ' cacheAssetPresUsage and cacheAssetPresList are class
                                            ' members, not locals, so this call both reads and
                                            ' adds to a cache that is kept outside the call.
                                            If cacheAssetPresUsage Then
                                                ' The cache is keyed by the logic string alone. Once
                                                ' a string has a cached result, every later row
                                                ' using that string takes the cached value, and the
                                                ' PROD value computed here is not used.
                                                cacheNr = cacheAssetPresList.FindNr(game.Data.StringListObj(assetProductionList).Data(logicRow, 6), -1, -1, -1, -1, -1)
                                                If cacheNr > -1 Then
                                                    stockpileValue = cacheAssetPresList.Weight(cacheNr)
                                                Else
                                                    ' On a cache miss, the value is computed as in the
                                                    ' uncached path and then stored under the logic
                                                    ' string.
                                                    game.Data.StringListObj(setLogicTempList).SetData(0, "PROD", 1, stockpileValue, False)
                                                    game.Data.StringListObj(setLogicTempList).SetData(0, "ZONEID", 1, zoneID, False)
                                                    game.Data.StringListObj(setLogicTempList).SetData(0, "REGIMEID", 1, regimeID, False)
                                                    game.Data.StringListObj(setLogicTempList).SetData(0, "ROUND", 1, game.Data.Round, False)
                                                    ExecSetLogic(game.Data.StringListObj(setLogicList).ID, game.Data.StringListObj(setLogicTempList).ID, game.Data.StringListObj(assetProductionList).Data(logicRow, 6), 0, "")
                                                    stockpileValue = CInt(Val(game.Data.StringListObj(setLogicTempList).GetData(0, "PROD", 1)))
                                                    cacheAssetPresList.Add(game.Data.StringListObj(assetProductionList).Data(logicRow, 6), stockpileValue, 0, 0, 0, 0, 0, True, False)
                                                End If
                                            Else
                                                ' Without caching, the logic string runs for every
                                                ' matching row, so each row's own PROD value is
                                                ' used.
                                                game.Data.StringListObj(setLogicTempList).SetData(0, "PROD", 1, stockpileValue, False)
                                                game.Data.StringListObj(setLogicTempList).SetData(0, "ZONEID", 1, zoneID, False)
                                                game.Data.StringListObj(setLogicTempList).SetData(0, "REGIMEID", 1, regimeID, False)
                                                game.Data.StringListObj(setLogicTempList).SetData(0, "ROUND", 1, game.Data.Round, False)
                                                ExecSetLogic(game.Data.StringListObj(setLogicList).ID, game.Data.StringListObj(setLogicTempList).ID, game.Data.StringListObj(assetProductionList).Data(logicRow, 6), 0, "")
                                                stockpileValue = CInt(Val(game.Data.StringListObj(setLogicTempList).GetData(0, "PROD", 1)))
                                            End If
                                        End If
                                        ' productionList keeps the amount both as net weight and
                                        ' as a gain total in Data2.
                                        productionList.AddWeight(stockpileType, stockpileValue, 0, 0, 0, 0, 0, True, False)
                                        productionList.AddData(stockpileType, 2, stockpileValue)
                                        producedValue = stockpileValue

                                    ElseIf logicMode = 2 Then
                                        ' Mode 2 applies prodPercent, then a factor and
                                        ' efficiency, each rounded down. It then applies
                                        ' CInt-rounded climate, rain, soil, rain-band and
                                        ' radiation modifiers, then the logic string, and finally
                                        ' the governor percent. Base 10 at 397 percent gives 39,
                                        ' factor 90 gives 35, efficiency 80 gives 28, and climate
                                        ' 60 gives CInt(16.8) = 17.
                                        itemID = CInt(Val(game.Data.StringListObj(assetProductionList).Data(logicRow, 3)))
                                        itemValue = CInt(Val(game.Data.StringListObj(assetProductionList).Data(logicRow, 4)))
                                        itemValue = CInt(Math.Floor(itemValue * prodPercent / 100.0))
                                        ' Without adjustment lists the factor is prodFactor. With
                                        ' them it is prodModMin, so output follows the most
                                        ' reduced input: inputs at 90 and 60 make the output scale
                                        ' by 60.
                                        prodModValue = prodFactor
                                        If prodAdjustmentLists = True Then
                                            ' With adjustment lists, the output uses the lowest
                                            ' input factor recorded for this asset instead of
                                            ' prodFactor.
                                            prodModValue = prodModMin(row)
                                        End If
                                        itemValue = CInt(Math.Floor(itemValue * prodModValue / 100.0))
                                        If efficiencyMod > 0 Then
                                            itemValue = CInt(Math.Floor(efficiencyMod * itemValue / 100.0))
                                        End If
                                        If assetCategory = 11 Or assetCategory = 12 Then
                                            itemValue = CInt(itemValue * climateMod(row) / 100.0)
                                        End If
                                        If assetCategory = 11 Then
                                            ' GetHexRainWaterMod and GetHexSoilMetalMod give a
                                            ' modifier in .moddy. Only values below 100 change the
                                            ' output, so these steps can only lower it.
                                            temp3 = GetHexRainWaterMod(assetHexX, assetHexY).moddy
                                            temp4 = game.Data.MapObj(0).HexObj(assetHexX, assetHexY).GetHexLibVarValue(rainVar)
                                            ' Rain of 500 or more applies the rain-water mod
                                            ' unchanged.
                                            If temp3 < 100 Then
                                                If temp4 < 500 Then
                                                    ' Below a rain of 500, the rain-water mod is blended
                                                    ' back toward 100 in proportion to how dry the hex
                                                    ' is. Rain 250 with mod 40 gives (250 * 100 + 250 *
                                                    ' 40) / 500 = 70.
                                                    temp3 = CInt(((500 - temp4) * 100 + temp4 * temp3) / 500.0)
                                                End If
                                                itemValue = CInt(itemValue * temp3 / 100.0)
                                            End If
                                        End If
                                        If assetCategory = 11 Then
                                            temp3 = GetHexSoilMetalMod(assetHexX, assetHexY).moddy
                                            If temp3 < 100 Then
                                                itemValue = CInt(itemValue * temp3 / 100.0)
                                            End If
                                        End If
                                        If assetCategory = 44 Then
                                            temp3 = game.Data.MapObj(0).HexObj(assetHexX, assetHexY).GetHexLibVarValue(rainVar)
                                            ' Rain of 1000 or less leaves category 44 output
                                            ' unchanged.
                                            If temp3 > 1000 Then
                                                If temp3 <= 3000 Then
                                                    ' Rain above 1000 reduces output in bands. From 1000
                                                    ' to 3000 it falls from 100 to 75 percent, to 50 at
                                                    ' 6000, to 25 at 10000, and stays at 25 beyond that.
                                                    ' Rain 2000 gives 25 - CInt(12.5) + 75 = 88, because
                                                    ' CInt rounds half to even.
                                                    temp3 = 25 - CInt((temp3 - 1000) / 2000.0 * 25.0) + 75
                                                ElseIf temp3 <= 6000 Then
                                                    ' Rain 4500 gives 25 - CInt(12.5) + 50 = 63.
                                                    temp3 = 25 - CInt((temp3 - 3000) / 3000.0 * 25.0) + 50
                                                ElseIf temp3 <= 10000 Then
                                                    ' Rain 8000 gives 25 - CInt(12.5) + 25 = 38.
                                                    temp3 = 25 - CInt((temp3 - 6000) / 4000.0 * 25.0) + 25
                                                Else
                                                    temp3 = 25
                                                End If
                                                ' Rain just over 1000 can round back to 100, which
                                                ' leaves the value as it is.
                                                If temp3 < 100 Then
                                                    itemValue = CInt(itemValue * temp3 / 100.0)
                                                End If
                                            End If
                                        End If
                                        If assetCategory = 11 Or assetCategory = 12 Or assetCategory = 43 Then
                                            ' Radiation applies to categories 11, 12 and 43. Like
                                            ' the other hex modifiers, it only lowers output.
                                            temp3 = GetHexRadMod(assetHexX, assetHexY).moddy
                                            If temp3 < 100 Then
                                                itemValue = CInt(itemValue * temp3 / 100.0)
                                            End If
                                        End If
                                        ' Mode 2 logic strings receive only PROD and ZONEID, not
                                        ' REGIMEID and ROUND as in mode 1. They share the same
                                        ' cache, keyed by logic string.
                                        If game.Data.StringListObj(assetProductionList).Data(logicRow, 6).Length > 0 Then
                                            If cacheAssetPresUsage Then
                                                cacheNr = cacheAssetPresList.FindNr(game.Data.StringListObj(assetProductionList).Data(logicRow, 6), -1, -1, -1, -1, -1)
                                                If cacheNr > -1 Then
                                                    itemValue = cacheAssetPresList.Weight(cacheNr)
                                                Else
                                                    game.Data.StringListObj(setLogicTempList).SetData(0, "PROD", 1, itemValue, False)
                                                    game.Data.StringListObj(setLogicTempList).SetData(0, "ZONEID", 1, zoneID, False)
                                                    ExecSetLogic(game.Data.StringListObj(setLogicList).ID, game.Data.StringListObj(setLogicTempList).ID, game.Data.StringListObj(assetProductionList).Data(logicRow, 6), 0, "")
                                                    itemValue = CInt(Val(game.Data.StringListObj(setLogicTempList).GetData(0, "PROD", 1)))
                                                    cacheAssetPresList.Add(game.Data.StringListObj(assetProductionList).Data(logicRow, 6), itemValue, 0, 0, 0, 0, 0, True, False)
                                                End If
                                            Else
                                                game.Data.StringListObj(setLogicTempList).SetData(0, "PROD", 1, itemValue, False)
                                                game.Data.StringListObj(setLogicTempList).SetData(0, "ZONEID", 1, zoneID, False)
                                                ExecSetLogic(game.Data.StringListObj(setLogicList).ID, game.Data.StringListObj(setLogicTempList).ID, game.Data.StringListObj(assetProductionList).Data(logicRow, 6), 0, "")
                                                itemValue = CInt(Val(game.Data.StringListObj(setLogicTempList).GetData(0, "PROD", 1)))
                                            End If
                                        End If
                                        ' The governor percent is applied last, after any logic
                                        ' string has run. Output 50 at 80 percent becomes 40.
                                        governorFeedback = Helper_GetGovernorProductionItemPercentMod(regimeID, zoneID, -1, True, "")
                                        ' The governor feedback is fetched with the zone's regime
                                        ' id and zone id for every mode-2 row, and it scales only
                                        ' mode-2 items.
                                        governorMod = governorFeedback.value
                                        itemValue = CInt(itemValue * governorMod / 100.0)
                                        producedValue = itemValue

                                        ' Item production adds to the net weight and to the gain
                                        ' total in Data2. It offsets any costs of the same item
                                        ' recorded earlier in this call.
                                        itemsList.AddWeight(itemID, itemValue, 0, 0, 0, 0, 0, True, False, False)
                                        itemsList.AddData(itemID, 2, itemValue)

                                        ' Actual logging writes code 23 with the factor used and
                                        ' code 14 with the item and amount. Production writes no
                                        ' need rows.
                                        If logActual = True Then game.Data.StringListObj(assetLogList).AddRowWithData(assetUid.ToString, 2.ToString, 23.ToString, prodModValue.ToString, itemValue.ToString)
                                        If logActual = True Then game.Data.StringListObj(assetLogList).AddRowWithData(assetUid.ToString, 2.ToString, 14.ToString, itemID.ToString, itemValue.ToString)

                                    ElseIf logicMode = 3 Then
                                        ' Mode 3 applies prodPercent and prodFactor, then the
                                        ' free-AP bonus, then efficiency. No climate or hex
                                        ' modifier applies, and a logic string can still replace
                                        ' the amount.
                                        stockpileType = game.Data.StringListObj(assetProductionList).Data(logicRow, 3)
                                        stockpileValue = CInt(Val(game.Data.StringListObj(assetProductionList).Data(logicRow, 4)))
                                        stockpileValue = CInt(Math.Floor(stockpileValue * prodPercent / 100.0))
                                        stockpileValue = CInt(Math.Floor(stockpileValue * prodFactor / 100.0))
                                        ' freeApBonus is 50, so truck or maglev free-AP output
                                        ' grows by half: 40 becomes 60.
                                        If (stockpileType.ToLower = "truckfreeap" Or stockpileType.ToLower = "maglevfreeap") AndAlso freeApBonus > 0 Then
                                            stockpileValue += CInt(stockpileValue * freeApBonus / 100.0)
                                        End If
                                        If efficiencyMod > 0 Then
                                            stockpileValue = CInt(Math.Floor(stockpileValue * efficiencyMod / 100.0))
                                        End If
                                        If game.Data.StringListObj(assetProductionList).Data(logicRow, 6).Length > 0 Then
                                            If cacheAssetPresUsage Then
                                                cacheNr = cacheAssetPresList.FindNr(game.Data.StringListObj(assetProductionList).Data(logicRow, 6), -1, -1, -1, -1, -1)
                                                If cacheNr > -1 Then
                                                    stockpileValue = cacheAssetPresList.Weight(cacheNr)
                                                Else
                                                    game.Data.StringListObj(setLogicTempList).SetData(0, "PROD", 1, stockpileValue, False)
                                                    game.Data.StringListObj(setLogicTempList).SetData(0, "ZONEID", 1, zoneID, False)
                                                    ExecSetLogic(game.Data.StringListObj(setLogicList).ID, game.Data.StringListObj(setLogicTempList).ID, game.Data.StringListObj(assetProductionList).Data(logicRow, 6), 0, "")
                                                    stockpileValue = CInt(Val(game.Data.StringListObj(setLogicTempList).GetData(0, "PROD", 1)))
                                                    cacheAssetPresList.Add(game.Data.StringListObj(assetProductionList).Data(logicRow, 6), stockpileValue, 0, 0, 0, 0, 0, True, False)
                                                End If
                                            Else
                                                game.Data.StringListObj(setLogicTempList).SetData(0, "PROD", 1, stockpileValue, False)
                                                game.Data.StringListObj(setLogicTempList).SetData(0, "ZONEID", 1, zoneID, False)
                                                ExecSetLogic(game.Data.StringListObj(setLogicList).ID, game.Data.StringListObj(setLogicTempList).ID, game.Data.StringListObj(assetProductionList).Data(logicRow, 6), 0, "")
                                                stockpileValue = CInt(Val(game.Data.StringListObj(setLogicTempList).GetData(0, "PROD", 1)))
                                            End If
                                        End If
                                        stockpileList.AddWeight(stockpileType, stockpileValue, 0, 0, 0, 0, 0, True, False)
                                        stockpileList.AddData(stockpileType, 2, stockpileValue)
                                        producedValue = stockpileValue

                                    ElseIf logicMode = 5 Then
                                        ' Mode 5 applies prodPercent, prodFactor and efficiency,
                                        ' each rounded down. It has no logic string or governor
                                        ' step.
                                        stockpileType = game.Data.StringListObj(assetProductionList).Data(logicRow, 3)
                                        itemValue = CInt(Val(game.Data.StringListObj(assetProductionList).Data(logicRow, 4)))
                                        itemValue = CInt(Math.Floor(itemValue * prodPercent / 100.0))
                                        itemValue = CInt(Math.Floor(itemValue * prodFactor / 100.0))
                                        If efficiencyMod > 0 Then
                                            itemValue = CInt(Math.Floor(itemValue * efficiencyMod / 100.0))
                                        End If
                                        ' Location output is recorded only when the asset's hex
                                        ' holds a location. Otherwise it is dropped, and
                                        ' producedValue stays 0.
                                        temp1 = game.Data.MapObj(0).HexObj(assetHexX, assetHexY).Location
                                        If temp1 > -1 Then
                                            locationItemsList.AddWeight(stockpileType, itemValue, 0, 0, 0, 0, 0, True, False)
                                            locationItemsList.AddData(stockpileType, 2, itemValue)
                                            producedValue = itemValue
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If
            End If
        Next

        ' Perk gains are gathered only while logging, and never in single-asset mode 0. Every hex
        ' of the current regime within the zone filter is scanned, and only perk mode 3 adds an
        ' item.
        If Not (originalAssetRowNr > -1 And modeNr = 0) AndAlso (logActual Or logNeed) Then
            ' perkVar and zonesVar index the dataLib hex variables that hold each hex's perk
            ' number and zone id.
            perkVar = game.Data.FindLibVar("perk", dataLib)
            zonesVar = game.Data.FindLibVar("zones", dataLib)

            ' The map scan runs from 0 to MapWidth and 0 to MapHeight inclusive, which matches the
            ' column count assumed by the wrap-around in the scans above.
            For mapX = 0 To game.Data.MapObj(0).MapWidth
                For mapY = 0 To game.Data.MapObj(0).MapHeight
                    If game.Data.MapObj(0).HexObj(mapX, mapY).Regime = game.Data.Turn Then
                        hexZone = game.Data.MapObj(0).HexObj(mapX, mapY).GetHexLibVarValue(zonesVar)
                        ' Hexes with a zone of 0 or less never count.
                        If hexZone > 0 And (hexZone = onlyZoneId Or onlyZoneId = -1) Then
                            hexPerk = game.Data.MapObj(0).HexObj(mapX, mapY).GetHexLibVarValue(perkVar)
                            If hexPerk > 0 Then
                                ' The perk table is keyed by perk number in column 0. Column 2
                                ' gives the mode, column 3 the item id as text, and column 5 an
                                ' optional logic string.
                                perkMode = CInt(Val(game.Data.StringListObj(perkValuesList).GetData(0, hexPerk, 2)))
                                If perkMode <> 1 AndAlso perkMode <> 2 Then
                                    If perkMode = 3 Then
                                        perkItemString = game.Data.StringListObj(perkValuesList).GetData(0, hexPerk, 3)
                                        perkLogic = game.Data.StringListObj(perkValuesList).GetData(0, hexPerk, 5)

                                        perkValue = 0
                                        If perkLogic.Length > 0 Then
                                            ' ZONEID is set to the zone of the last asset
                                            ' processed, not the hex's own zone, before the perk's
                                            ' logic string is evaluated. With no logic string the
                                            ' perk contributes 0, but it still goes through the
                                            ' logging and adding steps.
                                            game.Data.StringListObj(setLogicTempList).SetData(0, "ZONEID", 1, zoneID, True)
                                            perkValue = CheckLogicStringStart(game.Data.StringListObj(setLogicList).ID, game.Data.StringListObj(setLogicTempList).ID, perkLogic, 0, Nothing)
                                        End If

                                        perkItemId = CInt(Val(perkItemString))

                                        ' The HQ is looked up for that same zoneID. A perk adds
                                        ' its item only when that HQ id is above 0 and resolves to
                                        ' a location.
                                        hqLocationId = CInt(Val(game.Data.StringListObj(zonesList).GetData(0, zoneID, 6)))
                                        If hqLocationId > 0 Then
                                            hqLocationNr = game.HandyFunctionsObj.GetLocationByID(hqLocationId)
                                            If hqLocationNr > -1 Then
                                                ' Perk rows are logged under 1000000 plus the perk
                                                ' number instead of an asset uid.
                                                If logActual = True Then game.Data.StringListObj(assetLogList).AddRowWithData((1000000 + hexPerk).ToString, 2.ToString, 14.ToString, perkItemString, perkValue.ToString, hexZone.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

                                                ' Perk values count as gains, so the net weight and
                                                ' Data2 both grow by perkValue.
                                                itemsList.AddWeight(perkItemId, perkValue, 0, 0, 0, 0, 0, True, False, False)
                                                itemsList.AddData(perkItemId, 2, perkValue)
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
            Next
        End If

        ' Each list is reordered by ReverseSort before the passes, so rows keep that order within
        ' each group and pass.
        itemsList.ReverseSort()
        stockpileList.ReverseSort()
        locationItemsList.ReverseSort()

        ' The worker reserve applies only in all-assets mode, and not when dontDoGovReserves is
        ' set. temp1 is the zone whose column 6 holds hqLocationId, so the HQ of the last asset
        ' processed decides which zone is used.
        If dontDoGovReserves = False AndAlso modeNr = -1 Then
            temp1 = CInt(Val(game.Data.StringListObj(zonesList).GetData(6, hqLocationId, 0)))
            ' temp2 is that zone's "worker" stock from zoneItemsList. It enters item 7's cost
            ' total in Data1 only; the net weight is not touched here.
            temp2 = CInt(Val(game.Data.StringListObj(zoneItemsList).GetData2(0, temp1, 1, "worker", 2)))
            If temp2 > 0 Then itemsList.AddData(7, 1, temp2)
        End If

        ' first pass adds gains, second pass adds costs
        For pass = 1 To 2

            ' Pass 1 writes gains and pass 2 writes costs. Within each pass, items come first,
            ' then stockpiles, location output and production, so every gain row is written before
            ' any cost row.
            For row = 0 To itemsList.Counter
                ' An item with zero net weight still shows among gains when it has any cost or
                ' gain total. Rows with nothing at all are left out.
                If pass = 1 And (itemsList.Weight(row) > 0 Or itemsList.Weight(row) = 0 And (itemsList.Data1(row) > 0 Or itemsList.Data2(row) > 0)) Or pass = 2 And itemsList.Weight(row) < 0 Then

                    ' temp1 is column 0 of the item type row for this item id, and it is written
                    ' to column 0 of the presentation row.
                    temp1 = CInt(Val(game.Data.StringListObj(itemTypeList).GetData(0, itemsList.Id(row), 0)))
                    itemName = game.Data.StringListObj(itemTypeList).GetData(0, itemsList.Id(row), 1)

                    ' Each write below targets the row just added. Columns hold the item type's
                    ' column 0, the name, net, cost total, gain total, HQ location stock, HQ unit
                    ' stock and upkeep.
                    game.Data.StringListObj(assetPresentationList).AddRow(game.Data.StringListObj(assetPresentationList).Length)
                    game.Data.StringListObj(assetPresentationList).Data(game.Data.StringListObj(assetPresentationList).Length, 0) = temp1.ToString
                    game.Data.StringListObj(assetPresentationList).Data(game.Data.StringListObj(assetPresentationList).Length, 1) = itemName
                    game.Data.StringListObj(assetPresentationList).Data(game.Data.StringListObj(assetPresentationList).Length, 2) = itemsList.Weight(row).ToString
                    game.Data.StringListObj(assetPresentationList).Data(game.Data.StringListObj(assetPresentationList).Length, 3) = itemsList.Data1(row).ToString
                    game.Data.StringListObj(assetPresentationList).Data(game.Data.StringListObj(assetPresentationList).Length, 4) = itemsList.Data2(row).ToString

                    ' Creates an empty item list at the HQ location when it has none. The HQ
                    ' belongs to the zone of the last asset processed.
                    If IsNothing(game.Data.LocObj(hqLocationNr).items) Then game.Data.LocObj(hqLocationNr).items = New ItemList
                    ' Column 5 is the HQ location's stock of the item.
                    game.Data.StringListObj(assetPresentationList).Data(game.Data.StringListObj(assetPresentationList).Length, 5) = game.Data.LocObj(hqLocationNr).items.list.FindWeight(itemsList.Id(row), -1, -1, -1, -1, -1).ToString

                    ' Column 6 comes from the HQ unit of that location, when there is one and it
                    ' carries items. Otherwise column 6 is 0.
                    temp1 = game.Data.LocObj(hqLocationNr).HQ
                    temp2 = 0
                    If temp1 > -1 AndAlso IsNothing(game.Data.UnitObj(temp1).items) = False Then
                        temp2 = game.Data.UnitObj(temp1).items.list.FindWeight(itemsList.Id(row), -1, -1, -1, -1, -1)
                    End If
                    game.Data.StringListObj(assetPresentationList).Data(game.Data.StringListObj(assetPresentationList).Length, 6) = temp2.ToString

                    ' Column 8 is the item's positive upkeep total, which leaves out construction
                    ' and periodic costs.
                    temp1 = upkeepItemsList.FindWeight(itemsList.Id(row), -1, -1, -1, -1, -1)
                    game.Data.StringListObj(assetPresentationList).Data(game.Data.StringListObj(assetPresentationList).Length, 8) = temp1.ToString
                End If
            Next

            For row = 0 To stockpileList.Counter
                ' Unlike item rows, a stockpile with a net of zero is left out, even when it had
                ' both costs and gains.
                If pass = 1 And stockpileList.Weight(row) > 0 Or pass = 2 And stockpileList.Weight(row) < 0 Then
                    stockAdjusted = False
                    temp1 = -1

                    game.Data.StringListObj(assetPresentationList).AddRow(game.Data.StringListObj(assetPresentationList).Length)
                    ' Column 0 is set to -1 for rows that are not items, and column 5 shows the
                    ' zone's stock of that stockpile type.
                    game.Data.StringListObj(assetPresentationList).Data(game.Data.StringListObj(assetPresentationList).Length, 0) = temp1.ToString
                    game.Data.StringListObj(assetPresentationList).Data(game.Data.StringListObj(assetPresentationList).Length, 1) = stockpileList.Id(row)
                    game.Data.StringListObj(assetPresentationList).Data(game.Data.StringListObj(assetPresentationList).Length, 2) = stockpileList.Weight(row).ToString
                    game.Data.StringListObj(assetPresentationList).Data(game.Data.StringListObj(assetPresentationList).Length, 3) = stockpileList.Data1(row).ToString
                    game.Data.StringListObj(assetPresentationList).Data(game.Data.StringListObj(assetPresentationList).Length, 4) = stockpileList.Data2(row).ToString
                    ' Column 5 is the zone's stock of this type, found in zoneItemsList by zone id
                    ' and type string. zoneID here is the zone of the last asset processed.
                    game.Data.StringListObj(assetPresentationList).Data(game.Data.StringListObj(assetPresentationList).Length, 5) = game.Data.StringListObj(zoneItemsList).GetData2(0, zoneID, 1, stockpileList.Id(row), 2)
                    game.Data.StringListObj(assetPresentationList).Data(game.Data.StringListObj(assetPresentationList).Length, 6) = 0.ToString

                    ' Column 8 holds the stockpile's upkeep total.
                    temp1 = stockpileUpkeepList.FindWeightById(stockpileList.Id(row))
                    game.Data.StringListObj(assetPresentationList).Data(game.Data.StringListObj(assetPresentationList).Length, 8) = temp1.ToString
                End If
            Next

            ' Location output rows write no upkeep column. Column 5 again shows the zone's stock
            ' of the type.
            For row = 0 To locationItemsList.Counter
                If pass = 1 And locationItemsList.Weight(row) > 0 Or pass = 2 And locationItemsList.Weight(row) < 0 Then
                    locationAdjusted = False
                    temp1 = -1

                    game.Data.StringListObj(assetPresentationList).AddRow(game.Data.StringListObj(assetPresentationList).Length)
                    game.Data.StringListObj(assetPresentationList).Data(game.Data.StringListObj(assetPresentationList).Length, 0) = temp1.ToString
                    game.Data.StringListObj(assetPresentationList).Data(game.Data.StringListObj(assetPresentationList).Length, 1) = locationItemsList.Id(row)
                    game.Data.StringListObj(assetPresentationList).Data(game.Data.StringListObj(assetPresentationList).Length, 2) = locationItemsList.Weight(row).ToString
                    game.Data.StringListObj(assetPresentationList).Data(game.Data.StringListObj(assetPresentationList).Length, 3) = locationItemsList.Data1(row).ToString
                    game.Data.StringListObj(assetPresentationList).Data(game.Data.StringListObj(assetPresentationList).Length, 4) = locationItemsList.Data2(row).ToString
                    game.Data.StringListObj(assetPresentationList).Data(game.Data.StringListObj(assetPresentationList).Length, 5) = game.Data.StringListObj(zoneItemsList).GetData2(0, zoneID, 1, locationItemsList.Id(row), 2)
                    game.Data.StringListObj(assetPresentationList).Data(game.Data.StringListObj(assetPresentationList).Length, 6) = 0.ToString
                End If
            Next

            ' Production rows show 0 in both stock columns and write no upkeep column.
            For row = 0 To productionList.Counter
                If pass = 1 And productionList.Weight(row) > 0 Or pass = 2 And productionList.Weight(row) < 0 Then
                    productionAdjusted = False
                    temp1 = -1

                    game.Data.StringListObj(assetPresentationList).AddRow(game.Data.StringListObj(assetPresentationList).Length)
                    game.Data.StringListObj(assetPresentationList).Data(game.Data.StringListObj(assetPresentationList).Length, 0) = temp1.ToString
                    game.Data.StringListObj(assetPresentationList).Data(game.Data.StringListObj(assetPresentationList).Length, 1) = productionList.Id(row)
                    game.Data.StringListObj(assetPresentationList).Data(game.Data.StringListObj(assetPresentationList).Length, 2) = productionList.Weight(row).ToString
                    game.Data.StringListObj(assetPresentationList).Data(game.Data.StringListObj(assetPresentationList).Length, 3) = productionList.Data1(row).ToString
                    game.Data.StringListObj(assetPresentationList).Data(game.Data.StringListObj(assetPresentationList).Length, 4) = productionList.Data2(row).ToString
                    game.Data.StringListObj(assetPresentationList).Data(game.Data.StringListObj(assetPresentationList).Length, 5) = 0.ToString
                    game.Data.StringListObj(assetPresentationList).Data(game.Data.StringListObj(assetPresentationList).Length, 6) = 0.ToString
                End If
            Next

        Next

        ' constructionState and constructionRounds come from the last asset processed, so this row
        ' describes that asset only.
        If assetRowNr > -1 And constructionState > 0 Then
            game.Data.StringListObj(assetPresentationList).AddRow(game.Data.StringListObj(assetPresentationList).Length)

            ' The row puts "25" in column 0 and that asset's remaining rounds from column 7 in
            ' column 2.
            game.Data.StringListObj(assetPresentationList).Data(game.Data.StringListObj(assetPresentationList).Length, 0) = "25"
            game.Data.StringListObj(assetPresentationList).Data(game.Data.StringListObj(assetPresentationList).Length, 1) = "Construction Rounds Left"
            game.Data.StringListObj(assetPresentationList).Data(game.Data.StringListObj(assetPresentationList).Length, 2) = constructionRounds.ToString
        End If

    End Sub


End Class
