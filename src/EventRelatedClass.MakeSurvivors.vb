' Builds the starting world on map 0 from zone data that already exists. It labels landmasses,
' derives per-hex mining, scavenge and artifact layers, and wipes every earlier regime, location,
' culture, asset and zone variable. Scored zones then become player, major, minor and colony
' regimes, each with names, colours, settlements, assets and zone variables. After that it lays
' roads, picks zone centres, names sea groups, spreads regime ownership, places perks and free
' folk, and records whether a human player was left without a location. The stages share
' method-local AIMatrix layers and string lists: later stages read zone columns 6 (location ID), 8
' (owner regime ID), 9 (culture) and 10/11 (centre hex) written by earlier ones. The order of the
' candidate list decides the roles: indexes up to majorRegimes become majors, indexes below
' playerCount become non-AI regimes, and later indexes become single-zone minors.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' libname supplies the map-generation lists and hex layers: vegetation, height, rain,
    ''' temperature, colony and mining maps. dataLib supplies the game-state lists and hex variables
    ''' that are rebuilt here. linguisticLib is used only for the names given to sea groups; regime,
    ''' people and place names come from the fixed "SE_Linguistic" library.
    ''' </summary>
    Public Sub ExecMakeSurvivors(ByVal libname As String, ByVal dataLib As String, ByVal linguisticLib As String, ByVal dat4 As Integer, ByVal datastring As String)
        ' All working state is local. temp1 to temp11 and work1 to work5 are reused for unrelated
        ' values in every stage, so their meaning at any point must be read from the nearest
        ' assignment above, not from an earlier stage.
        Dim i, j, k, x, y, x2, y2, x3, y3, idx, oppositeFacing As Integer
        Dim list382Id, list308Id, landscapeListId, perkListId, regimeVarListId, setupListId, settingsListId As Integer
        Dim list91Id, list100Id, list100bId, zoneListId, zoneLinkListId, zoneVarListId, roadLinkListId, regimeListId As Integer
        Dim assetListId, assetTypeListId, list133Id, list134Id, zoneDataListId, list103Id, list104Id, list113Id, list119Id As Integer
        Dim gameVarListId, symbolListId, logicVarListId, logicListId, globalVarListId, cultureListId, cultureGroupListId, gfxSetListId, cultureRuleListId As Integer
        Dim difficulty, setting38, setting19, setting18, setting21, setting54, setting14, setting67, setting15, setting71 As Integer
        Dim setting68, setting69, setting70, setting64, setting65, worldType, gameVar2, gameVar3, gameVar4, startType, setting66 As Integer
        Dim setting101, setting102, setting103, setting104, setting105, setting108, setting109, setting110 As Integer
        Dim farmRatio, farmMode, startPopMin, startPopMax, soilMod, rainMod As Integer
        Dim setting72Text, popRangeText As String
        Dim temp1, temp2, temp3, temp4, temp5, temp6, temp7, temp8, temp9, temp10, temp11 As Integer
        Dim maxX, maxY, navy, landMassCounter, landMassSize, maxZone, highestZoneId, seaZone As Integer
        Dim neutralRegimeNr, neutralRegimeId, row, maxZoneId, itemId, flag, work1, work2, work3, work4, work5 As Integer
        Dim artifactCount, colonyCulture, colonyBonusLevel, startZones, freeColonies, colonyChance, majorRegimes, colonySlots, colonyCount As Integer
        Dim zoneId, zoneScore, zoneRadiation, centerX, centerY, zoneSize, zoneSizeBase, highNeighbours, validNeighbours As Integer
        Dim neighbourType, neighbourField16, populatedZones, playerCount, baseStartZones, zoneCounter, locCount As Integer
        Dim neighbourFlag, neighbourId, otherValue, slot, pick, sourceX, sourceY, distance, neighbourX, neighbourY As Integer
        Dim pop, basePop, zoneType, avgRain, scavengeWeight, huntWeight, mineWeight, farmWeight, zoneValue15, homeX, homeY As Integer
        Dim regimeType, secondaryType, regimeClass, regimeNr, regimeId As Integer
        Dim neighbourIdx, neighbourRegimeId, neighbourRegimeType, neighbourRegimeNr, pass, clanSlot, cultureResult, ruleId As Integer
        Dim cultureGroup, cultureNr, gfxSet, languageNr, languagePick, cultureType As Integer
        Dim nameRed, nameGreen, nameBlue, symbolGroup, symbol, zoneLocX, zoneLocY, nearZoneId As Integer
        Dim redMin, greenMin, blueMin, symbolNr, maxTemp, minTemp, gameVar21, gameVar23, gameVar31, gameVar33, firstX, firstY As Integer
        Dim totalWeight, siteCode, farmBudget, attempts, popCost, farmCost, assetType, dir As Integer
        Dim linguisticNr, attempt, locIdx, nameFree, wrapX, wrapY, loopX, loopY, targetX, targetY As Integer
        Dim extraWorkers, extraFreeFolk, startAssets, bonusLevel, extraAssets, militiaEquip, militiaMan As Integer
        Dim clanSlot2, weightIdx, totalColonyWeight, colonyLangPick, colonyCultureType, alienTech, freeFolk As Integer
        Dim roadType, locNr, zoneOwner, cultureOfZone, startX, startY, zoneCultureType, roadPass As Integer
        Dim areaZoneId, storedX, storedY, seaZoneId, bestDepth, bestX, bestY, islandZones, linkedZone, linkedRow As Integer
        Dim rollValue, islandGroup, firstAIRegime, ownerId, zoneX, zoneY As Integer
        Dim perkValue11, perkFlag, perkGroup, perkWeight, perkChance, colonyBonus, freeFolkVar, perkVar As Integer
        Dim perkBudget, perkTarget, perksPlaced, zonesVar, missingPlayers, colonyZoneVar, zoneIdVar As Integer
        Dim zoneName, ruleZones, ruleText, conditionText, chanceText, textValue, languageText As String
        Dim peopleName, regimeName, placeName, nearZoneName, nameAdjective, nameSuffix, nationWord, nationalWord, leaderWord As String
        Dim assetName, locName, colonyLangText, colonyPeopleName, islandName As String
        ' Both arrays hold the comma-separated language numbers of a culture group, one entry per
        ' language, after empty entries are dropped.
        Dim languages(), colonyLangs() As String
        Dim searchLand, allowed, humanNeighbour, landMassAdded, hasAssets, nameTaken, found, hasWorkSite As Boolean
        Dim isMajorStart, startFlag1, startFlag2, startFlag3, flagP, flagC, flagE, flagF, flagG As Boolean
        Dim colorRetry, assetExists, hasWorkerAsset, nearHome, hasCenter, isSeaZone, searching, sameGroup, bigIslandNamed, reachable As Boolean
        ' These arrays are indexed by zone ID, colony zone ID, regime number, zone-list row or
        ' perk group. Each is sized later, with spare slots, once the highest index it needs is
        ' known.
        Dim zoneNameUsed(), named(), visited(), toVisit(), allyRegime() As Boolean
        Dim humanRegimeSeen(), zoneHexCount(), zonePeople(), zoneRegime(), perkGroupCount() As Integer
        Dim hexCoord, prevCoord, neighbourHex, seaHex As Coordinate
        Dim zoneLoc() As Coordinate
        ' SimpleList entries carry an Id, a Weight and Data1 to Data5. Here Weight holds scores or
        ' processing order, and the Data fields hold raw values, coordinates or flags, as each use
        ' below states.
        Dim landMassList, forcedColonyZones, candidates, neighbours, neighbourList1, neighbourList2, neighbourList3 As SimpleList
        Dim swapList, nearList, ownNeighbours, secondNeighbours, zoneNeighbours, groupList, gfxList, symbolList, siteChoice As SimpleList
        Dim landscapeList, colonyGroups, colonyGfx, connectedZones, spotList, perkOptions, freeFolkHexes, perkChoices, perkHexes As SimpleList
        Dim nameParts, altNameParts As SimpleStringList
        ' Each AIMatrix is a per-hex integer layer over map 0 built from game.DC2AIObj. Most are
        ' loaded from, or written back to, hex library variables.
        Dim landMass, farmeable, miningType, miningReserve, miningEase, miningDiscovery, scavenge, artifactTypeMap, artifactQty As AIMatrix
        Dim vegetation, zones, miningMap, heightMap, colonyMap, radiation, tempSummer, tempWinter As AIMatrix
        Dim rainWinter, rainMap, rainSummer, zoneSpread, seaDepth, edgeDistance, regimeSpread, colonyZoneMap As AIMatrix
        Dim modifier As ModifierPlusText
        Dim zoneRandom As System.Random

        ' Nothing has been changed at this point, so an unknown libname leaves the world exactly
        ' as it was.
        If game.Data.FindLibrary(libname) = -1 Then
            Exit Sub
        End If

        ' List 382 of dataLib is emptied but kept, and only when it exists; no other list in this
        ' method is guarded this way.
        list382Id = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 382, 0, 0))
        If list382Id > -1 Then
            game.Data.StringListObj(list382Id).ClearAllRows()
        End If

        ' The pathing helper is pointed at map 0 and its neighbour table is refreshed before the
        ' first AIMatrix is built from it. The same two calls are repeated after the landmass
        ' pass.
        game.DC2AIObj.map = game.Data.MapObj(0)
        game.DC2AIObj.SetTempHexNeighbours()
        landMass = New AIMatrix(game.DC2AIObj)
        landMassCounter = 0
        searchLand = True
        landMassList = New SimpleList
        ' Landmass labelling runs only with the navy option on. Otherwise landMass stays empty,
        ' and no zone gets the landmass pseudo-landscapes that naming adds below.
        If game.EventRelatedObj.Helper_NavyEnabled() Then
            ' Each pass scans the whole map for an unlabelled land hex, gives it the next label,
            ' expands that label and counts the result. The outer loop repeats until a full scan
            ' finds no unlabelled land, so the cost is about one full scan plus one full count per
            ' landmass.
            Do While searchLand
                searchLand = False
                For x = 0 To game.Data.MapObj(0).MapWidth
                    For y = 0 To game.Data.MapObj(0).MapHeight
                        If landMass.Value(x, y) < 1 AndAlso Not game.HandyFunctionsObj.IsHexSea(x, y, 0) Then
                            landMassCounter += 1
                            landMass.Value(x, y) = landMassCounter
                            ' The new label is written on the seed hex and
                            ' ExpandUniquesValuesForAnyRegime is called on it; the count that
                            ' follows measures how many hexes ended up carrying this label.
                            landMass.ExpandUniquesValuesForAnyRegime(9999, False, -1)
                            searchLand = True
                            landMassSize = 0
                            For x2 = 0 To game.Data.MapObj(0).MapWidth
                                For y2 = 0 To game.Data.MapObj(0).MapHeight
                                    If landMass.Value(x2, y2) = landMassCounter Then
                                        landMassSize += 1
                                    End If
                                Next
                            Next
                            ' landMassList holds one entry per label with its hex count as Weight.
                            ' Naming later reads it back with FindWeight to give a zone a small,
                            ' medium or large landmass pseudo-type.
                            landMassList.Add(landMassCounter, landMassSize, 0, 0, 0, 0, 0, True, False)
                        End If
                    Next
                Next
            Loop
        End If

        ' maxX and maxY are inclusive last indexes, which is why every full-map loop below runs
        ' from 0 To maxX and 0 To maxY.
        maxX = game.Data.MapObj(0).MapWidth
        maxY = game.Data.MapObj(0).MapHeight
        game.DC2AIObj.map = game.Data.MapObj(0)
        game.DC2AIObj.SetTempHexNeighbours()

        ' navy is a 0/1 copy of the navy option. With 0, sea zones are stripped from the zone
        ' lists. With 1, zone hex counts are resynchronised, small zones are kept out of the
        ' candidate list, and harbour assets are placed.
        navy = 0
        'naval checks
        If Helper_NavyEnabled() Then
            navy = 1
        End If

        ' Each list is resolved through CheckStringlistID and GetStringListByID. Several names
        ' resolve to the same list: 157 as zoneLinkListId and roadLinkListId, 156 as gameVarListId
        ' and globalVarListId, 100 as list100Id and list100bId. A write through one name is
        ' therefore seen through the other.
        list308Id = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 308, 0, 0))
        landscapeListId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 371, 0, 0))
        perkListId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 381, 0, 0))
        regimeVarListId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 210, 0, 0))
        setupListId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 84, 0, 0))
        settingsListId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 86, 0, 0))
        list91Id = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 91, 0, 0))
        list100Id = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 100, 0, 0))
        list100bId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 100, 0, 0))
        zoneListId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 123, 0, 0))
        zoneLinkListId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 157, 0, 0))
        zoneVarListId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 160, 0, 0))
        roadLinkListId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 157, 0, 0))
        regimeListId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 143, 0, 0))
        assetListId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 148, 0, 0))
        assetTypeListId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 144, 0, 0))
        list133Id = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 133, 0, 0))
        list134Id = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 134, 0, 0))
        zoneDataListId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 132, 0, 0))
        list103Id = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 103, 0, 0))
        list104Id = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 104, 0, 0))
        list113Id = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 113, 0, 0))
        list119Id = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 119, 0, 0))
        gameVarListId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 156, 0, 0))
        symbolListId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 327, 0, 0))
        logicVarListId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 169, 0, 0))
        logicListId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 168, 0, 0))
        globalVarListId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 156, 0, 0))
        cultureListId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 306, 0, 0))
        cultureGroupListId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 310, 0, 0))
        gfxSetListId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 311, 0, 0))
        cultureRuleListId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 312, 0, 0))

        ' Values are read as column 2 of the row keyed by the given number, passed through Val, so
        ' a missing or non-numeric entry becomes 0. difficulty is compared later in steps of 0,
        ' 10, 20 and 30.
        difficulty = CInt(Val(game.Data.StringListObj(globalVarListId).GetData(0, 42, 2)))
        setting38 = CInt(Val(game.Data.StringListObj(settingsListId).GetData(0, 38, 2)))
        setting19 = CInt(Val(game.Data.StringListObj(settingsListId).GetData(0, 19, 2)))
        setting18 = CInt(Val(game.Data.StringListObj(settingsListId).GetData(0, 18, 2)))
        setting21 = CInt(Val(game.Data.StringListObj(settingsListId).GetData(0, 21, 2)))
        setting54 = CInt(Val(game.Data.StringListObj(settingsListId).GetData(0, 54, 2)))
        setting14 = CInt(Val(game.Data.StringListObj(settingsListId).GetData(0, 14, 2)))
        setting67 = CInt(Val(game.Data.StringListObj(settingsListId).GetData(0, 67, 2)))
        setting15 = CInt(Val(game.Data.StringListObj(settingsListId).GetData(0, 15, 2)))
        setting71 = CInt(Val(game.Data.StringListObj(settingsListId).GetData(0, 71, 2)))
        ' setting72Text is kept as raw text and copied unchanged into global row 16 near the end.
        setting72Text = game.Data.StringListObj(settingsListId).GetData(0, 72, 2)
        setting68 = CInt(Val(game.Data.StringListObj(settingsListId).GetData(0, 68, 2)))
        setting69 = CInt(Val(game.Data.StringListObj(settingsListId).GetData(0, 69, 2)))
        setting70 = CInt(Val(game.Data.StringListObj(settingsListId).GetData(0, 70, 2)))
        setting64 = CInt(Val(game.Data.StringListObj(settingsListId).GetData(0, 64, 2)))
        setting65 = CInt(Val(game.Data.StringListObj(settingsListId).GetData(0, 65, 2)))
        ' worldType selects the population-range column read below and the "[n]" tag that culture
        ' rules must carry to apply in this world.
        worldType = CInt(Val(game.Data.StringListObj(settingsListId).GetData(0, 79, 2)))
        gameVar2 = CInt(Val(game.Data.StringListObj(gameVarListId).GetData(0, 2, 2)))
        gameVar3 = CInt(Val(game.Data.StringListObj(gameVarListId).GetData(0, 3, 2)))
        gameVar4 = CInt(Val(game.Data.StringListObj(gameVarListId).GetData(0, 4, 2)))
        ' startType (game variable 15) is tested for 0, 1 and 2. It raises starting population,
        ' limits class-1 regimes to farming sites, changes starting assets and roads, and affects
        ' the home-zone perk.
        startType = CInt(Val(game.Data.StringListObj(gameVarListId).GetData(0, 15, 2)))
        setting66 = CInt(Val(game.Data.StringListObj(settingsListId).GetData(0, 66, 2)))

        farmRatio = 100
        ' Settings 101 to 110 switch later behaviour. 101 and 102 force fixed culture groups, 103
        ' doubles majors, and 104 and 105 cap majors by players and grant bonus start zones. 108
        ' biases where majors start, 109 scales mining, and 110 doubles start zones, militia, free
        ' folk and the perk budget.
        setting101 = CInt(Val(game.Data.StringListObj(settingsListId).GetData(0, 101, 2)))
        setting102 = CInt(Val(game.Data.StringListObj(settingsListId).GetData(0, 102, 2)))
        setting103 = CInt(Val(game.Data.StringListObj(settingsListId).GetData(0, 103, 2)))
        setting104 = CInt(Val(game.Data.StringListObj(settingsListId).GetData(0, 104, 2)))
        setting105 = CInt(Val(game.Data.StringListObj(settingsListId).GetData(0, 105, 2)))
        setting108 = CInt(Val(game.Data.StringListObj(settingsListId).GetData(0, 108, 2)))
        setting109 = CInt(Val(game.Data.StringListObj(settingsListId).GetData(0, 109, 2)))
        setting110 = CInt(Val(game.Data.StringListObj(settingsListId).GetData(0, 110, 2)))

        ' humanRegimeSeen is indexed by regime number, with room for far more regimes than are
        ' created.
        humanRegimeSeen = New Integer(9999) {}
        ' Column worldType of settings row 98 holds a "min@max" range for starting populations;
        ' for example "300@1500" gives startPopMin 300 and startPopMax 1500. Without an "@" the
        ' range is 400 to 2000.
        popRangeText = game.Data.StringListObj(settingsListId).GetData(0, 98, worldType)
        If InStr(popRangeText, "@", CompareMethod.Binary) > 0 Then
            startPopMin = CInt(Val(CheckStringPart(popRangeText, 1, 0, 0)))
            startPopMax = CInt(Val(CheckStringPart(popRangeText, 2, 0, 0)))
        Else
            startPopMin = 400
            startPopMax = 2000
        End If

        ' Mode 1 needs game variable 3 at most 2, variable 2 at most 1 and setting 54 on;
        ' farmRatio is then 100 / (1 + var3), so var3 = 1 gives 50. Mode 3 needs variable 4 at
        ' most 2 plus settings 66 and 67; farmRatio is 200 / (2 + var4), so var4 = 2 gives 50.
        ' Anything else is mode 2.
        If gameVar3 <= 2 And gameVar2 <= 1 And setting54 > 0 Then
            farmMode = 1
            farmRatio = CInt(100 / (1 + gameVar3))
        ElseIf gameVar4 <= 2 And setting66 > 0 And setting67 >= 2 Then
            farmMode = 3
            farmRatio = CInt(200 / (2 + gameVar4))
        Else
            farmMode = 2
        End If
        ' Map-wide soil and rain modifiers can only downgrade the choice to mode 2. Mode 1 needs
        ' both values at 66 or more; mode 3 needs soil at 50 or more.
        modifier = GetHexSoilMetalMod(-1, -1)
        soilMod = modifier.moddy
        If farmMode = 1 And soilMod < 66 Then
            farmMode = 2
        ElseIf farmMode = 3 And soilMod < 50 Then
            farmMode = 2
        End If
        modifier = GetHexRainWaterMod(-1, -1)
        rainMod = modifier.moddy
        If farmMode = 1 And rainMod < 66 Then
            farmMode = 2
        End If
        ' The final mode is stored in game variable 8, and the per-zone asset loop rereads it from
        ' there. The local farmMode cannot be trusted later because every farm found overwrites it
        ' with that hex's farming type.
        game.Data.StringListObj(gameVarListId).SetData(0, 8, 2, farmMode, False)
        game.Data.StringListObj(gameVarListId).SetData(0, 11, 2, setting67, False)

        ' These layers hold values computed here and written back to dataLib hex variables, or
        ' copies of generator layers that are only read. zones, heightMap, colonyMap, radiation
        ' and both temperature layers are loaded below.
        farmeable = New AIMatrix(game.DC2AIObj)
        miningType = New AIMatrix(game.DC2AIObj)
        miningReserve = New AIMatrix(game.DC2AIObj)
        miningEase = New AIMatrix(game.DC2AIObj)
        miningDiscovery = New AIMatrix(game.DC2AIObj)
        scavenge = New AIMatrix(game.DC2AIObj)
        artifactTypeMap = New AIMatrix(game.DC2AIObj)
        artifactQty = New AIMatrix(game.DC2AIObj)
        vegetation = New AIMatrix(game.DC2AIObj)
        zones = New AIMatrix(game.DC2AIObj)
        miningMap = New AIMatrix(game.DC2AIObj)
        heightMap = New AIMatrix(game.DC2AIObj)
        colonyMap = New AIMatrix(game.DC2AIObj)
        radiation = New AIMatrix(game.DC2AIObj)
        tempSummer = New AIMatrix(game.DC2AIObj)
        tempWinter = New AIMatrix(game.DC2AIObj)

        'hex based variables need to be pre-generated
        temp1 = game.Data.FindLibVar("VegetationMap", libname)
        ' temp1 to temp9 and zoneIdVar are hex library variable slots used by the load loop below.
        ' Zones comes from dataLib, rad and freefolk from SE_Data, and ColonyZoneId from
        ' SE_Random; temp1 to temp9 are reused for other values soon after.
        temp2 = game.Data.FindLibVar("Zones", dataLib)
        temp3 = game.Data.FindLibVar("HeightMap", libname)
        temp4 = game.Data.FindLibVar("MiningMap", libname)
        temp5 = game.Data.FindLibVar("ColonyMap", libname)
        temp6 = game.Data.FindLibVar("TemperatureMapSummer", libname)
        temp7 = game.Data.FindLibVar("TemperatureMapWinter", libname)
        temp8 = game.Data.FindLibVar("rad", "SE_Data")
        temp9 = game.Data.FindLibVar("freefolk", "SE_Data")
        zoneIdVar = game.Data.FindLibVar("ColonyZoneId", "SE_Random")

        ' maxZone is the highest zone ID on any hex. It is used only to size zoneLoc and
        ' zonePeople, with 25000 and 15000 spare slots.
        maxZone = 0
        For x = 0 To maxX
            For y = 0 To maxY
                zones.Value(x, y) = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(temp2)
                If zones.Value(x, y) > maxZone Then
                    maxZone = zones.Value(x, y)
                End If
            Next
        Next

        zoneLoc = New Coordinate(maxZone + 25000) {}
        zonePeople = New Integer(maxZone + 15000) {}

        ' Over hexes that carry a ColonyZoneId, highestZoneId tracks the largest ID and sizes
        ' zoneNameUsed. zoneLoc(zone) keeps the last such hex of each zone in scan order; naming
        ' reads the ColonyZoneId at that hex to name a regime after the colony zone inside its
        ' home zone.
        highestZoneId = 0
        For x = 0 To maxX
            For y = 0 To maxY
                If game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(zoneIdVar) > 0 Then
                    If game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(zoneIdVar) > highestZoneId Then
                        highestZoneId = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(zoneIdVar)
                    End If
                    If zones.Value(x, y) > 0 Then
                        zoneLoc(zones.Value(x, y)).x = x
                        zoneLoc(zones.Value(x, y)).y = y
                    End If
                End If
            Next
        Next

        ' zoneNameUsed is indexed by ColonyZoneId, so each colony zone name can be given to at
        ' most one regime.
        zoneNameUsed = New Boolean(highestZoneId + 25000) {}

        ' Without navy, any zone that contains a sea hex is erased: its hexes become zone 0 in the
        ' zones layer, its zone row is removed, and every link row naming it on either side is
        ' removed. Its hexes become 0 at once, so later sea hexes of the same zone fail the test
        ' and each zone is handled once.
        If navy < 1 Then
            For x = 0 To maxX
                For y = 0 To maxY
                    If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(x, y).LandscapeType).IsSea AndAlso zones.Value(x, y) > 0 Then
                        seaZone = zones.Value(x, y)
                        For x2 = 0 To maxX
                            For y2 = 0 To maxY
                                If seaZone = zones.Value(x2, y2) Then
                                    zones.Value(x2, y2) = 0
                                End If
                            Next
                        Next
                        idx = game.Data.StringListObj(zoneListId).FindRow(0, seaZone)
                        If idx > -1 Then
                            game.Data.StringListObj(zoneListId).RemoveRow(idx)
                            ' Link rows are scanned from the last index down, so RemoveRow never
                            ' shifts a row that is still to be checked. Length is the last row
                            ' index, and -1 means an empty list.
                            For i = game.Data.StringListObj(zoneLinkListId).Length To 0 Step -1
                                If CInt(Val(game.Data.StringListObj(zoneLinkListId).Data(i, 0))) = seaZone Or CInt(Val(game.Data.StringListObj(zoneLinkListId).Data(i, 1))) = seaZone Then
                                    game.Data.StringListObj(zoneLinkListId).RemoveRow(i)
                                End If
                            Next
                        End If
                    End If
                Next
            Next
        End If

        ' The zones layer is refreshed only where it is still positive, so zones erased above stay
        ' 0 while the other layers are copied fresh from their hex variables. Every hex also loses
        ' its SE_Data freefolk slot.
        For x = 0 To maxX
            For y = 0 To maxY
                vegetation.Value(x, y) = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(temp1)
                If zones.Value(x, y) > 0 Then zones.Value(x, y) = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(temp2)
                heightMap.Value(x, y) = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(temp3)
                miningMap.Value(x, y) = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(temp4)
                colonyMap.Value(x, y) = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(temp5)
                tempSummer.Value(x, y) = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(temp6)
                tempWinter.Value(x, y) = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(temp7)
                radiation.Value(x, y) = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(temp8)
                game.Data.MapObj(0).HexObj(x, y).RemoveHexLibVarSlotNr(temp9)
            Next
        Next

        ' Each list is emptied by removing row 0 until Length is -1. Locations are removed from
        ' the highest down to none. Regimes and people are removed down to, but not including,
        ' number 0.
        Do While game.Data.StringListObj(regimeListId).Length > -1
            game.Data.StringListObj(regimeListId).RemoveRow(0)
        Loop
        Do While game.Data.StringListObj(zoneVarListId).Length > -1
            game.Data.StringListObj(zoneVarListId).RemoveRow(0)
        Loop
        Do While game.Data.RegimeCounter > 0
            game.Data.RemoveRegime(game.Data.RegimeCounter)
        Loop
        Do While game.Data.StringListObj(assetListId).Length > -1
            game.Data.StringListObj(assetListId).RemoveRow(0)
        Loop
        Do While game.Data.LocCounter > -1
            game.Data.RemoveLoc(game.Data.LocCounter)
        Loop
        Do While game.Data.StringListObj(cultureListId).Length > -1
            game.Data.StringListObj(cultureListId).RemoveRow(0)
        Loop
        Do While game.Data.StringListObj(list308Id).Length > -1
            game.Data.StringListObj(list308Id).RemoveRow(0)
        Loop
        Do While game.Data.PeopleCounter > 0
            game.Data.RemovePeople(1)
        Loop

        ' With only regime 0 left, the regime read back as RegimeCounter is number 1. Later steps
        ' treat number 1 as neutral: zoneRegime defaults to 1, unzoned land gets regime 1, and
        ' zones whose regime type becomes 999 are given to it.
        game.Data.AddRegime(True, True)
        temp1 = game.Data.RegimeCounter
        game.Data.RegimeObj(temp1).Name = "Non-Aligned Forces"
        game.Data.RegimeObj(temp1).ReplaceBannerSprite("shadow/regime_banners/full.png")
        game.Data.RegimeObj(temp1).ReplaceRoundelSprite("shadow/regime_roundels/full.png")
        game.Data.RegimeObj(temp1).ReplaceSymbolSprite("shadow/regime_symbols/special1.png")
        game.Data.RegimeObj(temp1).ReplaceHQSprite("shadow/regime_flags/full.png")
        game.Data.RegimeObj(temp1).ReplaceHQSprite2("shadow/regime_flags/special1.png")
        ' Neutral colours are fixed: black secondary, white tertiary and a light grey main colour.
        ' The regime is AI-controlled.
        game.Data.RegimeObj(temp1).Red2 = 0
        game.Data.RegimeObj(temp1).Green2 = 0
        game.Data.RegimeObj(temp1).Blue2 = 0
        game.Data.RegimeObj(temp1).Red3 = 255
        game.Data.RegimeObj(temp1).Green3 = 255
        game.Data.RegimeObj(temp1).Blue3 = 255
        game.Data.RegimeObj(temp1).Red = 200
        game.Data.RegimeObj(temp1).Green = 200
        game.Data.RegimeObj(temp1).Blue = 200
        game.Data.RegimeObj(temp1).AI = True
        neutralRegimeNr = temp1
        neutralRegimeId = game.Data.RegimeObj(temp1).id

        ' AddRow(Length) followed by row = Length is the append idiom used throughout: the new row
        ' becomes the last index. For the neutral regime only the ID, class 4 and name columns are
        ' filled.
        game.Data.StringListObj(regimeListId).AddRow(game.Data.StringListObj(regimeListId).Length)
        row = game.Data.StringListObj(regimeListId).Length
        game.Data.StringListObj(regimeListId).Data(row, 0) = game.Data.RegimeObj(temp1).id.ToString()
        game.Data.StringListObj(regimeListId).Data(row, 1) = "4"
        game.Data.StringListObj(regimeListId).Data(row, 4) = game.Data.RegimeObj(temp1).Name

        ' zoneHexCount is indexed by zone ID, with 9000 spare slots above the highest ID in the
        ' zone list.
        maxZoneId = game.Data.StringListObj(zoneListId).GetHighestValue(0, False) + 9000
        zoneHexCount = New Integer(maxZoneId) {}
        ' A single pass computes hex counts per zone, farm scores, mining values and
        ' scavenge/artifact values. Farm scores are set only on land that is neither sea nor
        ' harbour, and only for farming types 1 and 3; other such land gets 0.
        For x = 0 To maxX
            For y = 0 To maxY
                If zones.Value(x, y) > 0 Then
                    zoneHexCount(zones.Value(x, y)) += 1
                End If
                If Not game.HandyFunctionsObj.IsHexHarbourOrSea(x, y, 0) Then
                    temp1 = vegetation.Value(x, y)
                    temp2 = GetFarmingType(x, y)
                    If temp2 = 1 Or temp2 = 3 Then
                        farmeable.Value(x, y) = GetFarmeableScore(x, y, temp2)
                    Else
                        farmeable.Value(x, y) = 0
                    End If
                End If
                If miningMap.Value(x, y) > 0 Then
                    ' miningMap packs type * 10000 + ease * 1000 + base; for example 21234 gives
                    ' type 2, ease 1 and a reserve of 234 * 10 = 2340. The reserve is then scaled
                    ' by type: x35 for type 5, x8 for type 1 (doubled again on a 33% roll), x7 for
                    ' type 2 and x3 for type 3. Type 2 therefore turns 2340 into 16380; other
                    ' types are not scaled.
                    temp1 = CInt(Math.Floor(miningMap.Value(x, y) / 10000))
                    temp2 = CInt(Math.Floor((miningMap.Value(x, y) - temp1 * 10000) / 1000))
                    temp3 = (miningMap.Value(x, y) - (temp1 * 10000 + temp2 * 1000)) * 10
                    miningType.Value(x, y) = temp1
                    If temp1 = 5 Then temp3 *= 35
                    If temp1 = 1 Then
                        temp3 *= 8
                        If RandyNumber.Next(0, 100) < 33 Then temp3 *= 2
                    End If
                    If temp1 = 2 Then temp3 *= 7
                    If temp1 = 3 Then temp3 *= 3
                    ' Setting 109 cuts types 1, 2, 3 and 5 by difficulty. Reserves are divided by
                    ' 2, 3, 5 or 7 for difficulty 0, 10, 20 and 30+, and type 5 is divided again
                    ' by 2 and, at 10, 20 or exactly 30, by 1.5, 2 or 2.5. Ease drops by 2 to 5
                    ' and is floored at 1, then redrawn; difficulty 20 turns 16380 and ease 1 into
                    ' 3276 and a fresh small ease.
                    If setting109 = 1 AndAlso (temp1 = 5 Or temp1 = 1 Or temp1 = 2 Or temp1 = 3) Then
                        If difficulty = 0 Then temp3 = CInt(temp3 / 2)
                        If difficulty = 10 Then temp3 = CInt(temp3 / 3)
                        If difficulty = 20 Then temp3 = CInt(temp3 / 5)
                        If difficulty >= 30 Then temp3 = CInt(temp3 / 7)
                        If temp1 = 5 Then temp3 = CInt(temp3 / 2)
                        If temp1 = 5 And difficulty = 10 Then temp3 = CInt(temp3 / 1.5)
                        If temp1 = 5 And difficulty = 20 Then temp3 = CInt(temp3 / 2)
                        If temp1 = 5 And difficulty = 30 Then temp3 = CInt(temp3 / 2.5)
                        If difficulty = 0 Then temp2 -= 2
                        If difficulty = 10 Then temp2 -= 3
                        If difficulty = 20 Then temp2 -= 4
                        If difficulty >= 30 Then temp2 -= 5
                        If temp2 < 1 Then temp2 = 1
                        If temp2 = 1 Then
                            If difficulty <= 10 Then temp2 = RandyNumber.Next(1, 4)
                            If difficulty >= 20 Then temp2 = RandyNumber.Next(1, 3)
                        End If
                    End If
                    miningReserve.Value(x, y) = temp3
                    miningEase.Value(x, y) = temp2
                    ' The discovery value is 20 times the product of two random draws, so it
                    ' spreads from a few hundred up to several thousand. It is set on every mined
                    ' hex.
                    miningDiscovery.Value(x, y) = 20 * CInt(Val(RandyNumber.Next(3, 20) * RandyNumber.Next(5, 30)))
                End If
                ' Hexes whose colony value lies between 1000 and 3000 get a scavenge value between
                ' 4000 and 24000 and may get an artifact tier. A richer hex narrows the tier roll:
                ' above 10000 the roll stays below 500, so tier 4 (roll above 500) cannot occur
                ' there.
                If colonyMap.Value(x, y) >= 1000 And colonyMap.Value(x, y) <= 3000 Then
                    scavenge.Value(x, y) = RandyNumber.Next(4000, 24000)
                    temp1 = RandyNumber.Next(0, 1000)
                    If scavenge.Value(x, y) > 7500 Then temp1 = RandyNumber.Next(0, 750)
                    If scavenge.Value(x, y) > 10000 Then temp1 = RandyNumber.Next(0, 500)
                    If scavenge.Value(x, y) > 13000 Then temp1 = RandyNumber.Next(0, 250)
                    If temp1 <= 50 Then
                        temp2 = 1
                    ElseIf temp1 <= 150 Then
                        temp2 = 2
                    ElseIf temp1 <= 500 Then
                        temp2 = 3
                    Else
                        temp2 = 4
                    End If
                    ' The tier is dropped when a draw up to 18000 exceeds the scavenge value, and
                    ' separately on a 75% roll, so most scavenge hexes end without an artifact.
                    temp1 = RandyNumber.Next(0, 18000)
                    If temp1 > scavenge.Value(x, y) Then temp2 = 0
                    If RandyNumber.Next(0, 100) < 75 Then temp2 = 0
                    ' At difficulty 10+ another 40% are dropped and survivors may rise one tier (3
                    ' to 4 at 35%, 2 to 3 at 42%, 1 to 2 at 50%). At 20+ a second block adds a 33%
                    ' drop and a weaker upgrade. The checks run from tier 3 down, so a tier rises
                    ' at most once per block, and tier 0 never rises.
                    If difficulty >= 10 Then
                        If RandyNumber.Next(0, 100) < 40 Then
                            temp2 = 0
                        Else
                            If temp2 = 3 And RandyNumber.Next(0, 100) < 35 Then temp2 = 4
                            If temp2 = 2 And RandyNumber.Next(0, 100) < 42 Then temp2 = 3
                            If temp2 = 1 And RandyNumber.Next(0, 100) < 50 Then temp2 = 2
                        End If
                    End If
                    If difficulty >= 20 Then
                        If RandyNumber.Next(0, 100) < 33 Then
                            temp2 = 0
                        Else
                            If temp2 = 3 And RandyNumber.Next(0, 100) < 20 Then temp2 = 4
                            If temp2 = 2 And RandyNumber.Next(0, 100) < 30 Then temp2 = 3
                            If temp2 = 1 And RandyNumber.Next(0, 100) < 40 Then temp2 = 2
                        End If
                    End If
                    artifactTypeMap.Value(x, y) = temp2
                    ' Quantity falls as scavenge richness rises (600-1500 at the low end, 250-750
                    ' above 10000). It is then raised by 40% and rounded to hundreds with a
                    ' minimum of 100. For example 700 becomes 980 and CInt(9.8) * 100 = 1000;
                    ' because CInt rounds halves to even, 1050 also becomes 1000.
                    If temp2 > 0 Then
                        artifactCount += 1
                        temp1 = RandyNumber.Next(600, 1500)
                        If scavenge.Value(x, y) > 5000 Then temp1 = RandyNumber.Next(500, 1200)
                        If scavenge.Value(x, y) > 7500 Then temp1 = RandyNumber.Next(400, 1000)
                        If scavenge.Value(x, y) > 10000 Then temp1 = RandyNumber.Next(250, 750)
                        temp1 = CInt(temp1 * 1.4)
                        temp1 = CInt(temp1 / 100) * 100
                        If temp1 < 100 Then temp1 = 100
                        artifactQty.Value(x, y) = temp1
                    End If
                End If
            Next
        Next

        ' With navy on, column 3 of each zone row is replaced by the real hex count, because
        ' scoring below reads zone size from that column.
        If navy > 0 Then
            For i = 0 To game.Data.StringListObj(zoneListId).Length
                itemId = CInt(Val(game.Data.StringListObj(zoneListId).Data(i, 0)))
                work2 = CInt(Val(game.Data.StringListObj(zoneListId).Data(i, 3)))
                If zoneHexCount(itemId) <> work2 Then
                    game.Data.StringListObj(zoneListId).Data(i, 3) = zoneHexCount(itemId).ToString()
                End If
            Next
        End If

        ' farmeable and vegetation are written to every hex. The layers after them are written
        ' only where the new or the stored value is positive: a hex that had a value but now has
        ' none is reset to 0, and a hex with 0 in both is left alone.
        temp1 = game.Data.FindLibVar("farmeable", dataLib)
        For x = 0 To maxX
            For y = 0 To maxY
                game.Data.MapObj(0).HexObj(x, y).SetHexLibVarValue(temp1, farmeable.Value(x, y))
            Next
        Next

        temp1 = game.Data.FindLibVar("vegetation", dataLib)
        For x = 0 To maxX
            For y = 0 To maxY
                game.Data.MapObj(0).HexObj(x, y).SetHexLibVarValue(temp1, vegetation.Value(x, y))
            Next
        Next

        temp1 = game.Data.FindLibVar("miningType", dataLib)
        For x = 0 To maxX
            For y = 0 To maxY
                temp2 = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(temp1)
                If miningType.Value(x, y) > 0 Or temp2 > 0 Then game.Data.MapObj(0).HexObj(x, y).SetHexLibVarValue(temp1, miningType.Value(x, y))
            Next
        Next

        temp1 = game.Data.FindLibVar("miningReserve", dataLib)
        For x = 0 To maxX
            For y = 0 To maxY
                temp2 = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(temp1)
                If miningReserve.Value(x, y) > 0 Or temp2 > 0 Then game.Data.MapObj(0).HexObj(x, y).SetHexLibVarValue(temp1, miningReserve.Value(x, y))
            Next
        Next

        temp1 = game.Data.FindLibVar("miningEase", dataLib)
        For x = 0 To maxX
            For y = 0 To maxY
                temp2 = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(temp1)
                If miningEase.Value(x, y) > 0 Or temp2 > 0 Then game.Data.MapObj(0).HexObj(x, y).SetHexLibVarValue(temp1, miningEase.Value(x, y))
            Next
        Next

        temp1 = game.Data.FindLibVar("miningDiscovery", dataLib)
        For x = 0 To maxX
            For y = 0 To maxY
                temp2 = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(temp1)
                If miningDiscovery.Value(x, y) > 0 Or temp2 > 0 Then game.Data.MapObj(0).HexObj(x, y).SetHexLibVarValue(temp1, miningDiscovery.Value(x, y))
            Next
        Next

        temp1 = game.Data.FindLibVar("scavenge", dataLib)
        For x = 0 To maxX
            For y = 0 To maxY
                temp2 = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(temp1)
                If scavenge.Value(x, y) > 0 Or temp2 > 0 Then game.Data.MapObj(0).HexObj(x, y).SetHexLibVarValue(temp1, scavenge.Value(x, y))
            Next
        Next

        temp1 = game.Data.FindLibVar("artifactType", dataLib)
        For x = 0 To maxX
            For y = 0 To maxY
                temp2 = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(temp1)
                If artifactTypeMap.Value(x, y) > 0 Or temp2 > 0 Then game.Data.MapObj(0).HexObj(x, y).SetHexLibVarValue(temp1, artifactTypeMap.Value(x, y))
            Next
        Next

        temp1 = game.Data.FindLibVar("artifactQty", dataLib)
        For x = 0 To maxX
            For y = 0 To maxY
                temp2 = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(temp1)
                If artifactQty.Value(x, y) > 0 Or temp2 > 0 Then game.Data.MapObj(0).HexObj(x, y).SetHexLibVarValue(temp1, artifactQty.Value(x, y))
            Next
        Next

        ' Global row 58 is the colony culture group, and 0 turns off the forced and bonus colony
        ' picks. Row 41 is the colony bonus level, used for population, farm budget and starting
        ' assets. Row 40 is the number of zones each starting regime should hold.
        colonyCulture = CInt(Val(game.Data.StringListObj(globalVarListId).GetData(0, 58, 2)))
        colonyBonusLevel = CInt(Val(game.Data.StringListObj(globalVarListId).GetData(0, 41, 2)))
        startZones = CInt(Val(game.Data.StringListObj(globalVarListId).GetData(0, 40, 2)))

        ' colonyChance starts at 10, 15 or 25 plus a random bonus by difficulty. freeColonies lets
        ' 2, 4 or 6 zero-score zones become colonies without a roll. The chance is then divided by
        ' 6 or by 4 (about a third of runs each) or by 2, with a floor of 7; difficulty 10 with
        ' bonus 5 gives 20, then 5, raised to 7.
        freeColonies = 0
        If difficulty < 10 Then
            colonyChance = 10
            freeColonies = 2
            colonyChance += RandyNumber.Next(0, 5)
        ElseIf difficulty = 10 Then
            colonyChance = 15
            freeColonies = 4
            colonyChance += RandyNumber.Next(0, 10)
        ElseIf difficulty > 10 Then
            colonyChance = 25
            freeColonies = 6
            colonyChance += RandyNumber.Next(0, 15)
        End If
        If RandyNumber.Next(0, 100) < 66 Then
            If RandyNumber.Next(0, 100) < 50 Then
                colonyChance = CInt(colonyChance / 6)
            Else
                colonyChance = CInt(colonyChance / 4)
            End If
        Else
            colonyChance = CInt(colonyChance / 2)
        End If
        If colonyChance < 7 Then colonyChance = 7

        ' colonySlots uses a provisional four majors so that zero-score zones can enter the
        ' candidate list when regimes need several start zones. majorRegimes is recomputed after
        ' scoring.
        majorRegimes = 4
        colonySlots = majorRegimes * (startZones - 1)
        colonyCount = 0
        candidates = New SimpleList
        forcedColonyZones = New SimpleList

        ' Zone column 4 is capped at 10000 in place, so the scoring below and every later read of
        ' that column see the capped value.
        For i = 0 To game.Data.StringListObj(zoneListId).Length
            For j = 4 To 4
                zoneScore = CInt(Val(game.Data.StringListObj(zoneListId).Data(i, j)))
                If zoneScore > 10000 Then
                    zoneScore = 10000
                    game.Data.StringListObj(zoneListId).Data(i, j) = zoneScore.ToString()
                End If
            Next
        Next

        ' Each zone row that passes the checks becomes a candidate with Weight = score, Data1 =
        ' raw column 4, and Data3 = 1 for forced colonies. Data5 is filled later with neighbour
        ' flags when majors pick their home.
        For i = 0 To game.Data.StringListObj(zoneListId).Length
            zoneId = CInt(Val(game.Data.StringListObj(zoneListId).Data(i, 0)))
            work3 = CInt(Val(game.Data.StringListObj(zoneListId).GetData(0, zoneId, 4)))
            zoneRadiation = CInt(Val(game.Data.StringListObj(zoneListId).GetData(0, zoneId, 5)))
            ' The centre is read from zone columns 10/11, falling back to zone data columns 5/6
            ' when both are 0. Radiation is then taken from the radiation layer at that hex,
            ' replacing the column 5 value just read.
            centerX = CInt(Val(game.Data.StringListObj(zoneListId).GetData(0, zoneId, 10)))
            centerY = CInt(Val(game.Data.StringListObj(zoneListId).GetData(0, zoneId, 11)))
            If centerX = 0 And centerY = 0 Then
                centerX = CInt(Val(game.Data.StringListObj(zoneDataListId).GetData(0, zoneId, 5)))
                centerY = CInt(Val(game.Data.StringListObj(zoneDataListId).GetData(0, zoneId, 6)))
            End If
            zoneRadiation = radiation.Value(centerX, centerY)
            ' zoneSize is the hex count from column 3; zoneSizeBase keeps that count for the navy
            ' size test below.
            zoneSize = CInt(Val(game.Data.StringListObj(zoneListId).Data(i, 3)))
            zoneSizeBase = zoneSize
            ' The score is column 4 x 100, drawn between 33% and 150% of that value, then cut
            ' cumulatively for small zones: by 5 under 4 hexes, by 2.5 under 15 and by 1.5 under
            ' 30. For example column 4 = 50 gives 5000; a draw of 6000 in a 10-hex zone ends at
            ' 6000 / 2.5 / 1.5 = 1600.
            zoneScore = CInt(Val(game.Data.StringListObj(zoneListId).Data(i, 4))) * 100
            If zoneScore < 0 Then zoneScore = 0
            zoneScore = RandyNumber.Next(CInt(zoneScore * 0.33), CInt(zoneScore * 1.5))
            If zoneSize < 4 Then zoneScore = CInt(zoneScore / 5)
            If zoneSize < 15 Then zoneScore = CInt(zoneScore / 2.5)
            If zoneSize < 30 Then zoneScore = CInt(zoneScore / 1.5)
            zoneSize *= work3
            highNeighbours = 0
            ' helper_GetZoneNeighbourSlots returns zone-list row indexes, which are used directly
            ' as Data rows, not zone IDs.
            neighbours = helper_GetZoneNeighbourSlots(zoneId)
            validNeighbours = 0
            For j = 0 To neighbours.Counter
                neighbourType = 1
                neighbourField16 = 1
                ' Type and column 16 default to 1 when a read fails, which counts that neighbour
                ' as valid.
                Try
                    neighbourType = CInt(Val(game.Data.StringListObj(zoneListId).Data(neighbours.Id(j), 1)))
                    neighbourField16 = CInt(Val(game.Data.StringListObj(zoneListId).Data(neighbours.Id(j), 16)))
                Catch ex As Exception
                End Try
                work3 = CInt(Val(game.Data.StringListObj(zoneListId).Data(neighbours.Id(j), 4)))
                work4 = CInt(Val(game.Data.StringListObj(zoneListId).Data(neighbours.Id(j), 5)))
                ' A neighbour with column 4 above 50 and column 5 below 50 counts as high, and
                ' each one adds a third of the score. For example 1600 with two such neighbours
                ' becomes 1600 + CInt(1066.7) = 2667.
                If work3 > 50 And work4 < 50 Then
                    highNeighbours += 1
                End If
                ' A type-2 neighbour (the type this method treats as sea) with column 16 below 1
                ' does not count toward validNeighbours.
                If Not (neighbourType = 2 And neighbourField16 < 1) Then
                    validNeighbours += 1
                End If
            Next
            If highNeighbours <> 0 Then
                zoneScore += CInt(zoneScore / 3 * highNeighbours)
            End If
            ' Radiation at the centre scales the score down in steps, from 0 above 1000 up to a
            ' third for any positive value of 50 or less.
            If zoneRadiation > 1000 Then
                zoneScore = 0
            ElseIf zoneRadiation > 500 Then
                zoneScore = CInt(zoneScore * 0.005)
            ElseIf zoneRadiation > 200 Then
                zoneScore = CInt(zoneScore * 0.01)
            ElseIf zoneRadiation > 100 Then
                zoneScore = CInt(zoneScore * 0.1)
            ElseIf zoneRadiation > 50 Then
                zoneScore = CInt(zoneScore * 0.2)
            ElseIf zoneRadiation > 0 Then
                zoneScore = CInt(zoneScore * 0.33)
            End If
            allowed = True
            ' With navy on, zones without neighbours or without a valid neighbour are skipped.
            ' VB's And binds tighter than Or, so this reads (navy and no neighbours) or (navy and
            ' no valid neighbour).
            If navy > 0 And neighbours.Counter = -1 Or navy > 0 And validNeighbours < 1 Then
                allowed = False
            End If
            If allowed Then
                ' A sea centre, or a zone under 4 hexes on a navy map, is not added. Otherwise the
                ' zone is added when it has a zone data row and has a positive score, or when
                ' colonySlots remain and regimes use several start zones. colonyCount counts every
                ' zone added by this branch, scored or not.
                If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(centerX, centerY).LandscapeType).IsSea Then
                    zoneScore = 0
                ElseIf navy > 0 And zoneSizeBase < 4 Then
                    zoneScore = 0
                ElseIf (zoneScore > 0 Or colonyCount < colonySlots And startZones > 1) And game.Data.StringListObj(zoneDataListId).FindValue(0, zoneId) Then
                    colonyCount += 1
                    candidates.Add(zoneId, zoneScore, CInt(Val(game.Data.StringListObj(zoneListId).Data(i, 4))), 0, 0, 0, 0, True, False)
                ElseIf zoneScore < 1 And colonyCulture > 0 And (freeColonies > 0 Or RandyNumber.Next(0, 100) < colonyChance) And game.Data.StringListObj(zoneDataListId).FindValue(0, zoneId) Then
                    freeColonies -= 1
                    candidates.Add(zoneId, 50, CInt(Val(game.Data.StringListObj(zoneListId).Data(i, 4))), 0, 1, 0, 0, True, False)
                    forcedColonyZones.Add(zoneId, 1, 0, 0, 0, 0, 0, True, False)
                End If
            End If
        Next

        ' Candidates are put in reverse weight order, so the walk below starts at the strongest
        ' zones.
        candidates.ReverseSort()
        populatedZones = 0
        playerCount = 1
        ' The player count is column 1 of the setup list's NUMBEROFPLAYERS row; the default of 1
        ' above is always overwritten.
        playerCount = CInt(Val(game.Data.StringListObj(setupListId).GetData(0, "NUMBEROFPLAYERS", 1)))
        ' populatedZones counts candidates with a positive score and a positive column 4. It sets
        ' the number of majors and later decides which zones keep population.
        For i = 0 To candidates.Counter
            If candidates.Weight(i) > 0 Then
                zoneId = candidates.Id(i)
                pop = CInt(Val(game.Data.StringListObj(zoneListId).GetData(0, zoneId, 4)))
                If pop > 0 Then
                    populatedZones += 1
                End If
            End If
        Next
        ' The square-root estimate is overwritten at once by a ladder: under 10 populated zones
        ' gives 2, under 40 gives 3, under 70 gives 4, under 100 gives 5, and otherwise 6. Map
        ' width then caps maps under 60, 90 and 120 at 2, 3 and 4, and raises wider maps to at
        ' least 5 under 150 and at least 6 beyond.
        majorRegimes = Math.Max(0, CInt(Math.Sqrt(populatedZones)) - 4)
        If populatedZones < 10 Then
            majorRegimes = 2
        ElseIf populatedZones < 40 Then
            majorRegimes = 3
        ElseIf populatedZones < 70 Then
            majorRegimes = 4
        ElseIf populatedZones < 100 Then
            majorRegimes = 5
        Else
            majorRegimes = 6
        End If
        If game.Data.MapObj(0).MapWidth < 60 Then
            If majorRegimes > 2 Then majorRegimes = 2
        ElseIf game.Data.MapObj(0).MapWidth < 90 Then
            If majorRegimes > 3 Then majorRegimes = 3
        ElseIf game.Data.MapObj(0).MapWidth < 120 Then
            If majorRegimes > 4 Then majorRegimes = 4
        ElseIf game.Data.MapObj(0).MapWidth < 150 Then
            If majorRegimes < 5 Then majorRegimes = 5
        ElseIf majorRegimes < 6 Then
            majorRegimes = 6
        End If
        ' majorRegimes is used as the last major index (i <= majorRegimes), so it is lowered by
        ' one: a value of 3 yields four majors at indexes 0 to 3. Setting 103 doubles it.
        majorRegimes -= 1
        If majorRegimes < 1 Then majorRegimes = 1
        If setting103 = 1 Then majorRegimes *= 2
        ' Outside the multiplayer limit, if players exceed two thirds of the majors, majors become
        ' 1.5 x players rounded up, capped by populated zones; 3 players against 3 majors gives 5.
        If Not game.MultiplayerLimit Then
            If playerCount > majorRegimes * 0.66 Then
                majorRegimes = CInt(Math.Ceiling(playerCount * 1.5))
                If populatedZones < majorRegimes Then majorRegimes = populatedZones
            End If
        End If
        ' The plan shrinks until candidates can supply every major's start zones. Majors drop
        ' while above the player count and above 2; after that startZones drops, stopping at 1.
        ' For example 20 candidates, 3 start zones, 8 majors and 2 players settle at 6 majors
        ' needing 18 zones.
        Do While startZones * majorRegimes > candidates.Counter + 1
            If playerCount < majorRegimes And majorRegimes > 2 Then
                majorRegimes -= 1
            Else
                If startZones <= 1 Then Exit Do
                startZones -= 1
            End If
        Loop

        ' With too few populated zones, candidates whose column 4 is negative get 100 until there
        ' are as many as majors. Zones with exactly 0 are not touched.
        If populatedZones < majorRegimes Then
            For i = 0 To candidates.Counter
                If candidates.Weight(i) > 0 Then
                    zoneId = candidates.Id(i)
                    pop = CInt(Val(game.Data.StringListObj(zoneListId).GetData(0, zoneId, 4)))
                    If pop < 0 Then
                        game.Data.StringListObj(zoneListId).SetData(0, zoneId, 4, 100, False)
                        populatedZones += 1
                        If populatedZones >= majorRegimes Then Exit For
                    End If
                End If
            Next
        End If
        ' With more than five populated zones per major plus ten, the list is re-sorted with
        ' SortHighSpeed and column 4 is zeroed on populated zones in that order until the limit is
        ' met. Reverse order is restored afterwards.
        If populatedZones > 5 * (majorRegimes + 2) Then
            candidates.SortHighSpeed()
            For i = 0 To candidates.Counter
                If candidates.Weight(i) > 0 Then
                    zoneId = candidates.Id(i)
                    pop = CInt(Val(game.Data.StringListObj(zoneListId).GetData(0, zoneId, 4)))
                    If pop > 0 Then
                        game.Data.StringListObj(zoneListId).SetData(0, zoneId, 4, 0, False)
                        populatedZones -= 1
                        If populatedZones <= 5 * (majorRegimes + 2) Then Exit For
                    End If
                End If
            Next
        End If
        candidates.ReverseSort()
        ' Majors are at least the player count, and a solo game has at least two. Setting 104 caps
        ' majors at the player count when 105 is also on, and otherwise at one below it.
        If playerCount > majorRegimes Then majorRegimes = playerCount
        If playerCount = 1 And majorRegimes < 2 Then majorRegimes = 2
        If setting104 = 1 And setting105 = 1 Then
            majorRegimes = Math.Min(majorRegimes, playerCount)
        ElseIf setting104 = 1 Then
            majorRegimes = Math.Min(playerCount - 1, majorRegimes)
        End If

        ' zoneRegime maps zone ID to regime number and starts at 1, the neutral regime. A value
        ' below 2 means unclaimed, which is how extra zones for multi-zone regimes are chosen.
        zoneRegime = New Integer(game.Data.StringListObj(zoneListId).GetHighestValue(0, True)) {}
        For i = 0 To game.Data.StringListObj(zoneListId).GetHighestValue(0, True)
            zoneRegime(i) = 1
        Next
        ' baseStartZones keeps the shrunk start-zone count; each candidate resets startZones from
        ' it before any bonus is applied.
        baseStartZones = startZones

        ' Main walk over candidates with a positive weight. Index i decides the role: below
        ' playerCount a non-AI regime, up to majorRegimes a major, later a minor with one zone.
        ' Each candidate may claim up to startZones zones for one regime.
        For i = 0 To candidates.Counter
            If candidates.Weight(i) > 0 Then
                startZones = baseStartZones
                ' Settings 110 and 105 together give majors from index playerCount on twice the
                ' zones, and four times for index playerCount itself. 110 alone doubles them; 105
                ' alone doubles only index playerCount. For example base 2 with 2 players and both
                ' settings gives index 2 eight zones and index 3 four.
                If setting110 = 1 Then
                    If setting105 = 1 Then
                        If i <= majorRegimes Then
                            If playerCount <= i Then
                                startZones *= 2
                                If playerCount = i Then startZones *= 2
                            End If
                        End If
                    ElseIf i <= majorRegimes AndAlso playerCount <= i Then
                        startZones *= 2
                    End If
                ElseIf setting105 = 1 AndAlso i <= majorRegimes AndAlso playerCount = i Then
                    startZones *= 2
                End If
                If i > majorRegimes Then startZones = 1
                languageNr = 0
                cultureGroup = -1
                cultureNr = -1
                gfxSet = -1
                ruleZones = ""
                humanNeighbour = False
                For zoneCounter = 1 To startZones
                    locCount = 0
                    zoneId = -1
                    ' The first zone is usually the candidate's own. A major after index 0, at
                    ' difficulty below 10 or with setting 108 on, draws from the remaining
                    ' candidates instead, with a strong bias away from zones next to owned ones.
                    If zoneCounter = 1 Then
                        If (difficulty >= 10 Or i > majorRegimes Or i = 0) And setting108 < 1 Then
                            zoneId = candidates.Id(i)
                        ElseIf i <= majorRegimes And i > 0 Then
                            ' Data5 of every remaining candidate is recomputed: 1 when a
                            ' neighbouring zone's owner (column 8) is a non-AI regime, 101 when
                            ' all owned neighbours are AI, 0 otherwise. A non-AI neighbour
                            ' overrides an earlier AI one, but not the reverse.
                            For j = i To candidates.Counter
                                candidates.Data5(j) = 0
                            Next
                            For j = i To candidates.Counter
                                neighbourList1 = helper_GetZoneNeighbourSlots(candidates.Id(j))
                                neighbourFlag = 0
                                For k = 0 To neighbourList1.Counter
                                    neighbourId = CInt(Val(game.Data.StringListObj(zoneListId).Data(neighbourList1.Id(k), 0)))
                                    otherValue = CInt(Val(game.Data.StringListObj(zoneListId).Data(neighbourList1.Id(k), 8)))
                                    If neighbourId > 0 And otherValue > 0 Then
                                        slot = game.HandyFunctionsObj.GetRegimeByID(otherValue)
                                        If slot > 0 Then
                                            If Not game.Data.RegimeObj(slot).AI Then
                                                neighbourFlag = 1
                                            ElseIf neighbourFlag = 0 Then
                                                neighbourFlag = 101
                                            End If
                                        End If
                                    End If
                                Next
                                candidates.Data5(j) = neighbourFlag
                            Next
                            ' Setting 108 adds two more rings. Unflagged zones next to a 1 get 2
                            ' and those next to a 101 get 102; then zones next to a 2 get 3 and
                            ' those next to a 102 get 103. A non-AI-derived flag replaces an
                            ' AI-derived one.
                            If setting108 > 0 Then
                                For j = i To candidates.Counter
                                    If candidates.Data5(j) <= 0 Then
                                        neighbourList2 = helper_GetZoneNeighbourSlots(candidates.Id(j))
                                        neighbourFlag = 0
                                        For k = 0 To neighbourList2.Counter
                                            slot = candidates.FindNr(neighbourList2.Id(k), -1, -1, -1, -1, -1)
                                            If slot > -1 Then
                                                If candidates.Data5(slot) = 1 And (neighbourFlag = 0 Or neighbourFlag = 102) Then
                                                    neighbourFlag = 2
                                                ElseIf candidates.Data5(slot) = 101 And neighbourFlag = 0 Then
                                                    neighbourFlag = 102
                                                End If
                                            End If
                                        Next
                                        candidates.Data5(j) = neighbourFlag
                                    End If
                                Next
                                For j = i To candidates.Counter
                                    If candidates.Data5(j) <= 0 Then
                                        neighbourList3 = helper_GetZoneNeighbourSlots(candidates.Id(j))
                                        neighbourFlag = 0
                                        For k = 0 To neighbourList3.Counter
                                            slot = candidates.FindNr(neighbourList3.Id(k), -1, -1, -1, -1, -1)
                                            If slot > -1 Then
                                                If candidates.Data5(slot) = 2 And (neighbourFlag = 0 Or neighbourFlag = 103) Then
                                                    neighbourFlag = 3
                                                ElseIf candidates.Data5(slot) = 102 And neighbourFlag = 0 Then
                                                    neighbourFlag = 103
                                                End If
                                            End If
                                        Next
                                        candidates.Data5(j) = neighbourFlag
                                    End If
                                Next
                            End If
                            ' A swap is considered only when the candidate's own zone is flagged.
                            ' Each remaining candidate is weighted by its flag plus raw column 4:
                            ' 10 for 1, 1000 for 2 or 101, 10000 for 3, 100000 for 102, 1000000
                            ' for 103 and 10000000 for unflagged. A flag-1 zone with Data1 40
                            ' therefore weighs 50 against 10000030 for an unflagged zone with
                            ' Data1 30.
                            If candidates.Data5(i) > 0 Then
                                swapList = New SimpleList
                                For j = i To candidates.Counter
                                    pick = 10000000
                                    If candidates.Data5(j) = 1 Then
                                        pick = 10
                                    ElseIf candidates.Data5(j) = 2 Then
                                        pick = 1000
                                    ElseIf candidates.Data5(j) = 3 Then
                                        pick = 10000
                                    ElseIf candidates.Data5(j) = 101 Then
                                        pick = 1000
                                    ElseIf candidates.Data5(j) = 102 Then
                                        pick = 100000
                                    ElseIf candidates.Data5(j) = 103 Then
                                        pick = 1000000
                                    End If
                                    pick += candidates.Data1(j)
                                    swapList.Add(j, pick, 0, 0, 0, 0, 0, True, False)
                                Next
                                ' The drawn index is swapped into position i: Id and Data1 are
                                ' exchanged, and the old Data5 moves to the drawn slot. Weight
                                ' stays with its position.
                                pick = swapList.GetRandomIdbasedOnWeight()
                                If Not (i = pick) And pick > -1 Then
                                    otherValue = candidates.Id(i)
                                    neighbourFlag = candidates.Data1(i)
                                    slot = candidates.Data5(i)
                                    candidates.Id(i) = candidates.Id(pick)
                                    candidates.Data1(i) = candidates.Data1(pick)
                                    candidates.Id(pick) = otherValue
                                    candidates.Data1(pick) = neighbourFlag
                                    candidates.Data5(pick) = slot
                                End If
                                zoneId = candidates.Id(i)
                            Else
                                zoneId = candidates.Id(i)
                            End If
                        Else
                            zoneId = candidates.Id(i)
                        End If
                    Else
                        ' For extra zones, a move-cost search (budget 2500) from the home zone's
                        ' centre fills game.EditObj.TempValue(0); values below 9999 are read as
                        ' reachable at that cost. Without a centre the temp layer is reset
                        ' instead. regimeNr still holds the number set for this candidate's first
                        ' zone.
                        sourceX = CInt(Val(game.Data.StringListObj(zoneListId).GetData(0, candidates.Id(i), 10)))
                        sourceY = CInt(Val(game.Data.StringListObj(zoneListId).GetData(0, candidates.Id(i), 11)))
                        If sourceX = 0 And sourceY = 0 Then
                            sourceX = CInt(Val(game.Data.StringListObj(zoneDataListId).GetData(0, candidates.Id(i), 5)))
                            sourceY = CInt(Val(game.Data.StringListObj(zoneDataListId).GetData(0, candidates.Id(i), 6)))
                        End If
                        If sourceX > 0 Or sourceY > 0 Then
                            game.HandyFunctionsObj.MakeMovePrediction2(regimeNr, 9, 0, 2500, sourceX, sourceY, 0, False, False, False, True, True, True, True, False, False, True, False, 0, False, True, False, False, -1, -1, -1, -1, 0, 49, -1, 0, False, False, False, False, False, 0, 1.0F, 0, 0, False, 0, -1)
                        Else
                            game.HandyFunctionsObj.RedimTempValue(0, Nothing)
                        End If
                        ' Neighbours of the home zone (candidates.Id(i), not the last zone added)
                        ' qualify when they are reachable, or have no centre (distance 1001), are
                        ' listed after i, and are still unclaimed. The nearest after Sort is
                        ' taken.
                        ownNeighbours = helper_GetZoneNeighbourSlots(candidates.Id(i))
                        nearList = New SimpleList
                        For j = 0 To ownNeighbours.Counter
                            neighbourId = CInt(Val(game.Data.StringListObj(zoneListId).Data(ownNeighbours.Id(j), 0)))
                            neighbourX = CInt(Val(game.Data.StringListObj(zoneListId).GetData(0, neighbourId, 10)))
                            neighbourY = CInt(Val(game.Data.StringListObj(zoneListId).GetData(0, neighbourId, 11)))
                            If neighbourX = 0 And neighbourY = 0 Then
                                neighbourX = CInt(Val(game.Data.StringListObj(zoneDataListId).GetData(0, neighbourId, 5)))
                                neighbourY = CInt(Val(game.Data.StringListObj(zoneDataListId).GetData(0, neighbourId, 6)))
                            End If
                            reachable = False
                            distance = 1001
                            If neighbourX > 0 Or neighbourY > 0 Then
                                If game.EditObj.TempValue(0).Value(neighbourX, neighbourY) < 9999 Then
                                    reachable = True
                                    distance = game.EditObj.TempValue(0).Value(neighbourX, neighbourY)
                                End If
                            Else
                                reachable = True
                            End If
                            If reachable Then
                                otherValue = candidates.FindNr(neighbourId, -1, -1, -1, -1, -1)
                                If neighbourId > 0 AndAlso (otherValue > i And zoneRegime(neighbourId) < 2) Then
                                    nearList.Add(neighbourId, distance, 0, 0, 0, 0, 0, True, False)
                                End If
                            End If
                        Next
                        If nearList.Counter > -1 Then
                            nearList.Sort()
                            zoneId = nearList.Id(0)
                        Else
                            zoneId = -1
                        End If
                        ' Fallback one ring further out: through any neighbour already owned by
                        ' the newest regime (by column 8 or by zoneRegime), take the first
                        ' unclaimed later candidate among that neighbour's own neighbours.
                        If zoneId = -1 Then
                            For j = 0 To ownNeighbours.Counter
                                neighbourId = CInt(Val(game.Data.StringListObj(zoneListId).Data(ownNeighbours.Id(j), 0)))
                                otherValue = CInt(Val(game.Data.StringListObj(zoneListId).Data(ownNeighbours.Id(j), 8)))
                                If game.Data.RegimeObj(game.Data.RegimeCounter).id = otherValue Or zoneRegime(neighbourId) = game.Data.RegimeCounter Then
                                    secondNeighbours = helper_GetZoneNeighbourSlots(neighbourId)
                                    For k = 0 To secondNeighbours.Counter
                                        neighbourFlag = CInt(Val(game.Data.StringListObj(zoneListId).Data(secondNeighbours.Id(k), 0)))
                                        slot = candidates.FindNr(neighbourFlag, -1, -1, -1, -1, -1)
                                        If neighbourFlag > 0 AndAlso (slot > i And zoneRegime(neighbourFlag) < 2) Then
                                            zoneId = neighbourFlag
                                            Exit For
                                        End If
                                    Next
                                End If
                            Next
                        End If
                        ' With no zone left to add, Exit For leaves the zoneCounter loop, so the
                        ' regime keeps fewer zones than planned.
                        If zoneId = -1 Then
                            zoneCounter = 9999
                            Exit For
                        End If
                    End If

                    ' Zone data supplies the name (column 1), the scavenge, hunt, mine and farm
                    ' weights (columns 11 to 14) and the home hex (columns 5/6). Population comes
                    ' from zone column 4.
                    zoneName = game.Data.StringListObj(zoneDataListId).GetData(0, zoneId, 1)
                    scavengeWeight = CInt(Val(game.Data.StringListObj(zoneDataListId).GetData(0, zoneId, 11)))
                    huntWeight = CInt(Val(game.Data.StringListObj(zoneDataListId).GetData(0, zoneId, 12)))
                    mineWeight = CInt(Val(game.Data.StringListObj(zoneDataListId).GetData(0, zoneId, 13)))
                    homeX = CInt(Val(game.Data.StringListObj(zoneDataListId).GetData(0, zoneId, 5)))
                    homeY = CInt(Val(game.Data.StringListObj(zoneDataListId).GetData(0, zoneId, 6)))
                    farmWeight = CInt(Val(game.Data.StringListObj(zoneDataListId).GetData(0, zoneId, 14)))
                    zoneValue15 = CInt(Val(game.Data.StringListObj(zoneDataListId).GetData(0, zoneId, 15)))
                    pop = CInt(Val(game.Data.StringListObj(zoneListId).GetData(0, zoneId, 4)))
                    ' A first zone loses its population when it sits past two thirds of the
                    ' populated count with Data1 at most 500, when Data1 is at most 150, or when
                    ' it is a forced colony (And binds before Or). With 30 populated zones, index
                    ' 25 and Data1 300 give 0. Majors are then clamped into the start range, so a
                    ' zeroed major still starts at startPopMin; extra zones get at least 100.
                    If zoneCounter = 1 Then
                        If i > CInt(populatedZones * 0.66) And candidates.Data1(i) <= 500 Or candidates.Data1(i) <= 150 Or candidates.Data3(i) = 1 Then
                            pop = 0
                        End If
                        If i <= majorRegimes Then
                            If pop > startPopMax Then
                                pop = startPopMax
                            ElseIf pop < startPopMin Then
                                pop = startPopMin
                            End If
                        End If
                    ElseIf pop < 100 Then
                        pop = 100
                    End If
                    basePop = pop
                    zoneType = CInt(Val(game.Data.StringListObj(zoneListId).GetData(0, zoneId, 1)))
                    ' Average rain over the zone's hexes, where each hex counts (winter + summer +
                    ' 2 x annual) / 4; for example 40, 80 and 60 give 60.
                    temp6 = 0
                    temp7 = 0
                    avgRain = 0
                    rainMap = New AIMatrix(game.DC2AIObj)
                    rainWinter = New AIMatrix(game.DC2AIObj)
                    rainSummer = New AIMatrix(game.DC2AIObj)
                    temp8 = game.Data.FindLibVar("RainMapWinter", libname)
                    temp9 = game.Data.FindLibVar("RainMap", libname)
                    temp10 = game.Data.FindLibVar("RainMapSummer", libname)
                    For x = 0 To maxX
                        For y = 0 To maxY
                            If zones.Value(x, y) = zoneId Then
                                rainWinter.Value(x, y) = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(temp8)
                                rainMap.Value(x, y) = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(temp9)
                                rainSummer.Value(x, y) = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(temp10)
                                temp6 += CInt((rainWinter.Value(x, y) + rainSummer.Value(x, y) + rainMap.Value(x, y) + rainMap.Value(x, y)) / 4)
                                temp7 += 1
                            End If
                        Next
                    Next
                    If temp7 > 0 Then
                        avgRain = CInt(temp6 / temp7)
                    End If
                    ' landscapeList counts the zone's hexes per landscape type and is passed to
                    ' the name generators. With navy, the first hex on a landmass of up to 100
                    ' hexes adds a pseudo-type by size: 101 (weight 6) under 10, 102 (16) from 10
                    ' to 50, and 103 (26) from 51 to 100.
                    landscapeList = New SimpleList
                    landMassAdded = False
                    For x = 0 To maxX
                        For y = 0 To maxY
                            If zones.Value(x, y) = zoneId Then
                                temp1 = game.Data.MapObj(0).HexObj(x, y).LandscapeType
                                landscapeList.AddWeight(temp1, 1, 0, 0, 0, 0, 0, True, False, False)
                                If navy > 0 And Not landMassAdded AndAlso landMass.Value(x, y) > 0 Then
                                    temp2 = landMassList.FindWeight(landMass.Value(x, y), -1, -1, -1, -1, -1)
                                    If temp2 > 0 And temp2 < 10 Then
                                        landMassAdded = True
                                        landscapeList.AddWeight(101, 6, 0, 0, 0, 0, 0, True, False, False)
                                    ElseIf temp2 >= 10 And temp2 <= 50 Then
                                        landMassAdded = True
                                        landscapeList.AddWeight(102, 16, 0, 0, 0, 0, 0, True, False, False)
                                    ElseIf temp2 >= 50 And temp2 <= 100 Then
                                        landMassAdded = True
                                        landscapeList.AddWeight(103, 26, 0, 0, 0, 0, 0, True, False, False)
                                    End If
                                End If
                            End If
                        Next
                    Next

                    ' Naming words and colour floors are reset per zone, so a zone without a new
                    ' culture keeps empty words and no colour floor.
                    hasAssets = False
                    nameAdjective = ""
                    nameSuffix = ""
                    nationWord = ""
                    nationalWord = ""
                    leaderWord = ""
                    symbolNr = 0
                    blueMin = 0
                    greenMin = 0
                    redMin = 0
                    If zoneCounter = 1 Then
                        ' For zone type 1 the regime type follows the largest activity weight,
                        ' with ties going mine, farm, hunt, scavenge in that order. Mine gives 1,
                        ' farm 2, hunt 3, and scavenge 1 with secondary type 2. Without a positive
                        ' weight, a zone with no people gets 0 and otherwise 1; forced colonies
                        ' always get 0.
                        If zoneType = 1 Then
                            If mineWeight >= scavengeWeight And mineWeight >= huntWeight And mineWeight >= farmWeight And mineWeight > 0 Then
                                regimeType = 1
                                secondaryType = 1
                            ElseIf farmWeight >= mineWeight And farmWeight >= huntWeight And farmWeight >= scavengeWeight And farmWeight > 0 Then
                                regimeType = 2
                                secondaryType = 1
                            ElseIf huntWeight >= mineWeight And huntWeight >= farmWeight And huntWeight >= scavengeWeight And huntWeight > 0 Then
                                regimeType = 3
                                secondaryType = 1
                            ElseIf scavengeWeight >= mineWeight And scavengeWeight >= farmWeight And scavengeWeight >= huntWeight And scavengeWeight > 0 Then
                                regimeType = 1
                                secondaryType = 2
                            ElseIf pop < 1 Then
                                regimeType = 0
                            Else
                                regimeType = 1
                                secondaryType = 1
                            End If
                            If candidates.Data3(i) = 1 Then
                                regimeType = 0
                            End If
                            ' Majors become class 1 with assets. After the shuffle every major is
                            ' type 2, except a type-3 zone that wins a roll above 50 and becomes
                            ' 1; majors at indexes up to playerCount end as type 1.
                            If i <= majorRegimes And regimeType <= 3 Then
                                regimeClass = 1
                                hasAssets = True
                                humanNeighbour = True
                                If regimeType = 1 Then
                                    regimeType = 2
                                ElseIf regimeType = 2 Then
                                    regimeType = 1
                                End If
                                If regimeType = 3 And RandyNumber.Next(0, 100) > 50 Then
                                    regimeType = 1
                                Else
                                    regimeType = 2
                                End If
                                If i <= playerCount Then
                                    regimeType = 1
                                End If
                            Else
                                ' Minors become class 2. humanNeighbour is set when a neighbouring
                                ' zone belongs to a non-AI regime that no earlier minor has
                                ' reported. humanRegimeSeen marks that regime, so each non-AI
                                ' regime flags only the first minor found next to it.
                                zoneNeighbours = helper_GetZoneNeighbourSlots(zoneId)
                                For neighbourIdx = 0 To zoneNeighbours.Counter
                                    neighbourRegimeId = CInt(Val(game.Data.StringListObj(zoneListId).Data(zoneNeighbours.Id(neighbourIdx), 8)))
                                    If neighbourRegimeId > 0 Then
                                        neighbourRegimeType = CInt(Val(game.Data.StringListObj(regimeListId).GetData(0, neighbourRegimeId, 1)))
                                        neighbourRegimeNr = game.HandyFunctionsObj.GetRegimeByID(neighbourRegimeId)
                                        If neighbourRegimeNr > 0 AndAlso (Not game.Data.RegimeObj(neighbourRegimeNr).AI And humanRegimeSeen(neighbourRegimeNr) = 0) Then
                                            humanNeighbour = True
                                            humanRegimeSeen(neighbourRegimeNr) = 1
                                        End If
                                    End If
                                Next
                                ' Class-2 type 1 becomes 101, 2 becomes 102 and 3 becomes 110,
                                ' each with assets. A zone without population becomes 999: it gets
                                ' no regime of its own and no assets.
                                regimeClass = 2
                                If basePop < 1 Or pop < 1 Then
                                    regimeType = 0
                                End If
                                If regimeType = 1 Then
                                    regimeType = 101
                                    hasAssets = True
                                ElseIf regimeType = 2 Then
                                    regimeType = 102
                                    hasAssets = True
                                ElseIf regimeType = 3 Then
                                    regimeType = 110
                                    hasAssets = True
                                ElseIf regimeType = 0 Then
                                    regimeType = 999
                                    hasAssets = False
                                End If
                            End If
                            ' Types below 999 get a new regime, created with a different second
                            ' AddRegime argument for player slots. A 999 zone goes to the neutral
                            ' regime instead; regimeNr and regimeId follow the owner either way.
                            If regimeType < 999 Then
                                If regimeClass = 1 And i < playerCount Then
                                    game.Data.AddRegime(True, False)
                                Else
                                    game.Data.AddRegime(True, True)
                                End If
                                temp1 = game.Data.RegimeCounter
                                zoneRegime(zoneId) = temp1
                                regimeId = game.Data.RegimeObj(temp1).id
                                regimeNr = temp1
                            Else
                                temp1 = neutralRegimeNr
                                zoneRegime(zoneId) = temp1
                                regimeId = neutralRegimeId
                                regimeNr = temp1
                            End If
                            If regimeType < 999 Then
                                ' Culture groups come from list 310. Column 2 must be 1 or 4 for
                                ' player slots, 3 or 4 for other majors and 2 for minors. A minor
                                ' next to a non-AI regime only accepts groups whose column 6 is
                                ' non-zero.
                                groupList = New SimpleList
                                For j = 0 To game.Data.StringListObj(cultureGroupListId).Length
                                    itemId = CInt(Val(game.Data.StringListObj(cultureGroupListId).Data(j, 0)))
                                    work1 = CInt(Val(game.Data.StringListObj(cultureGroupListId).Data(j, 2)))
                                    work5 = CInt(Val(game.Data.StringListObj(cultureGroupListId).Data(j, 6)))
                                    flag = 0
                                    If regimeClass = 1 And i < playerCount Then
                                        If work1 = 1 Or work1 = 4 Then flag = 1
                                    ElseIf regimeClass = 1 Then
                                        If work1 = 3 Or work1 = 4 Then flag = 1
                                    ElseIf regimeClass = 2 AndAlso work1 = 2 Then
                                        flag = 1
                                    End If
                                    If regimeClass = 2 And humanNeighbour And work5 = 0 Then
                                        flag = 0
                                    End If
                                    If flag = 1 Then
                                        ' A rule row for the group applies when its column 2
                                        ' carries "[worldType]" or "[all]". Pass 2 drops that tag
                                        ' test but runs only while groupList is still empty. The
                                        ' column 3 condition must evaluate above 0, and the column
                                        ' 1 formula sets how far the random weight, starting at
                                        ' 10, can reach.
                                        For pass = 1 To 2
                                            If pass = 1 Or groupList.Counter = -1 Then
                                                For k = 0 To game.Data.StringListObj(cultureRuleListId).Length
                                                    ruleId = CInt(Val(game.Data.StringListObj(cultureRuleListId).Data(k, 0)))
                                                    ruleZones = game.Data.StringListObj(cultureRuleListId).Data(k, 2)
                                                    If ruleId = itemId AndAlso (InStr(ruleZones, "[" & worldType.ToString() & "]", CompareMethod.Binary) > 0 Or InStr(ruleZones, "[all]", CompareMethod.Binary) > 0 Or pass = 2) Then
                                                        ruleText = game.Data.StringListObj(cultureRuleListId).Data(k, 1)
                                                        conditionText = game.Data.StringListObj(cultureRuleListId).Data(k, 3)
                                                        cultureResult = 1
                                                        ' ZONEID is written to the logic variable list
                                                        ' before each evaluation, so rule formulas see the
                                                        ' zone being settled.
                                                        game.Data.StringListObj(logicVarListId).SetData(0, "ZONEID", 1, zoneId, True)
                                                        If conditionText.Length > 0 Then
                                                            cultureResult = CheckLogicStringStart(game.Data.StringListObj(logicListId).ID, game.Data.StringListObj(logicVarListId).ID, conditionText, 0, Nothing)
                                                        End If
                                                        If cultureResult > 0 Then
                                                            temp2 = CheckLogicStringStart(game.Data.StringListObj(logicListId).ID, game.Data.StringListObj(logicVarListId).ID, ruleText, 0, Nothing)
                                                            groupList.AddWeight(itemId, RandyNumber.Next(10, 10 + temp2), 0, 0, 0, 0, 0, True, False, False)
                                                        End If
                                                    End If
                                                Next
                                            End If
                                        Next
                                    End If
                                Next
                                ' Setting 101 alone replaces the list with fixed groups: 1 for
                                ' player slots, 3 for other majors, 102 for minors, and 110 for
                                ' minors only if 110 had qualified by rule. Setting 102 alone
                                ' keeps the rule-based list, adds 2 for non-player majors and 101
                                ' for minors, then calls Remove with 3 or 102 when more than one
                                ' entry exists.
                                If setting101 = 1 And setting102 = 0 Then
                                    clanSlot = groupList.FindNr(110, -1, -1, -1, -1, -1)
                                    groupList = New SimpleList
                                    If regimeClass = 1 And i < playerCount Then
                                        If regimeClass = 1 Then
                                            groupList.Add(1, RandyNumber.Next(10, 40), 0, 0, 0, 0, 0, True, False)
                                        End If
                                    ElseIf regimeClass = 1 Then
                                        groupList.Add(3, RandyNumber.Next(10, 40), 0, 0, 0, 0, 0, True, False)
                                    End If
                                    If regimeClass = 2 Then
                                        groupList.Add(102, RandyNumber.Next(10, 40), 0, 0, 0, 0, 0, True, False)
                                    End If
                                    If regimeClass = 2 And clanSlot > -1 Then
                                        groupList.Add(110, RandyNumber.Next(10, 40), 0, 0, 0, 0, 0, True, False)
                                    End If
                                ElseIf setting102 = 1 And setting101 = 0 Then
                                    If regimeClass = 1 And i >= playerCount Then
                                        groupList.Add(2, RandyNumber.Next(10, 40), 0, 0, 0, 0, 0, True, False)
                                    End If
                                    If regimeClass = 2 Then
                                        groupList.Add(101, RandyNumber.Next(10, 40), 0, 0, 0, 0, 0, True, False)
                                    End If
                                    If regimeClass = 1 And groupList.Counter > 0 Then
                                        groupList.Remove(3)
                                    End If
                                    If regimeClass = 2 And groupList.Counter > 0 Then
                                        groupList.Remove(102)
                                    End If
                                End If
                                ' A group is drawn by weight, and groups 102 and 110 with fewer
                                ' than 150 people get a small population of 120 or more. The
                                ' language is a random entry of the group's comma list in column
                                ' 3, raised to at least 1.
                                If groupList.Counter > -1 Then
                                    groupList.ReverseSort()
                                    cultureGroup = groupList.GetRandomIdbasedOnWeight()
                                    If (cultureGroup = 102 Or cultureGroup = 110) AndAlso (pop < 150 And basePop < 150) Then
                                        pop = 120 + RandyNumber.Next(0, 80)
                                        basePop = pop
                                    End If
                                    languageText = game.Data.StringListObj(cultureGroupListId).GetData(0, cultureGroup, 3)
                                    languages = languageText.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
                                    languagePick = RandyNumber.Next(0, languages.GetUpperBound(0) + 1)
                                    languageNr = CInt(Val(languages(languagePick)))
                                    If languageNr < 1 Then languageNr = 1
                                    ' Graphics sets are the list 311 rows whose column 1 equals
                                    ' the group, and one is drawn with equal weight. Without one,
                                    ' the regime gets no culture and a message box is shown.
                                    gfxList = New SimpleList
                                    For j = 0 To game.Data.StringListObj(gfxSetListId).Length
                                        itemId = CInt(Val(game.Data.StringListObj(gfxSetListId).Data(j, 0)))
                                        flag = CInt(Val(game.Data.StringListObj(gfxSetListId).Data(j, 1)))
                                        If flag = cultureGroup Then
                                            gfxList.Add(itemId, 1, 0, 0, 0, 0, 0, True, False)
                                        End If
                                    Next
                                    If gfxList.Counter > -1 Then
                                        cultureResult = gfxList.GetRandomIdbasedOnWeight()
                                        gfxSet = cultureResult
                                        ' placeName is generated once per regime. The loop below
                                        ' redraws only the regime name and its parts, until no
                                        ' regime has that name compared case-insensitively.
                                        placeName = Helper_GetLinguisticsName("SE_Linguistic", 31, languageNr, 0, game.Data.StringListObj(zoneListId).ID, 7, landscapeList)
                                        peopleName = ""
                                        regimeName = ""
                                        nameTaken = True
                                        Do While nameTaken
                                            nameTaken = False
                                            ' Group 110 builds its own name parts: the place name
                                            ' plus "Territory" or "Clan", with fixed words for
                                            ' nation, national and leader.
                                            If cultureGroup = 110 Then
                                                nameParts = New SimpleStringList
                                                nameParts.Add("", 0, 0, 0, 0, 0, 0, False, False)
                                                nameParts.Add("", 0, 0, 0, 0, 0, 0, False, False)
                                                nameParts.Add("", 0, 0, 0, 0, 0, 0, False, False)
                                                nameParts.Add("", 0, 0, 0, 0, 0, 0, False, False)
                                                nameParts.Add("", 0, 0, 0, 0, 0, 0, False, False)
                                                nameParts.Add("", 0, 0, 0, 0, 0, 0, False, False)
                                                nameParts.Add("", 0, 0, 0, 0, 0, 0, False, False)
                                                nameParts.Add("", 0, 0, 0, 0, 0, 0, False, False)
                                                nameParts.Add("", 0, 0, 0, 0, 0, 0, False, False)
                                                nameParts.Add("", 0, 0, 0, 0, 0, 0, False, False)
                                                nameParts.Id(6) = placeName
                                                If RandyNumber.Next(0, 100) > 50 Then
                                                    regimeName = placeName & " Territory"
                                                    peopleName = placeName
                                                    nameParts.Id(7) = "Territory"
                                                Else
                                                    regimeName = placeName & " Clan"
                                                    peopleName = placeName
                                                    nameParts.Id(7) = "Clan"
                                                End If
                                                nameParts.Id(8) = "Clan"
                                                nameParts.Id(9) = "Clan"
                                                nameParts.Id(10) = "Chief"
                                            ElseIf RandyNumber.Next(0, 100) > 44 Then
                                                nameParts = Helper_GetLinguisticsNameRegime("SE_Linguistic", 32, languageNr, 0, 0, 0, landscapeList, cultureGroup)
                                                regimeName = placeName & " " & nameParts.Id(0)
                                                peopleName = placeName
                                                If RandyNumber.Next(0, 100) > 50 Then
                                                    zoneLocX = zoneLoc(zoneId).x
                                                    zoneLocY = zoneLoc(zoneId).y
                                                    If zoneLocX > -1 AndAlso zoneIdVar > -1 Then
                                                        nearZoneId = game.Data.MapObj(0).HexObj(zoneLocX, zoneLocY).GetHexLibVarValue(zoneIdVar)
                                                        If nearZoneId > 0 AndAlso Not zoneNameUsed(nearZoneId) Then
                                                            nearZoneName = game.Data.StringListObj(zoneDataListId).GetData(0, nearZoneId, 1)
                                                            regimeName = nearZoneName & " " & nameParts.Id(0)
                                                            peopleName = nearZoneName
                                                            nameParts.Id(6) = nearZoneName
                                                            zoneNameUsed(nearZoneId) = True
                                                        End If
                                                    End If
                                                End If
                                            Else
                                                nameParts = Helper_GetLinguisticsNameRegime("SE_Linguistic", 33, languageNr, 0, 0, 0, landscapeList, cultureGroup)
                                                regimeName = nameParts.Id(0)
                                                peopleName = regimeName
                                                If RandyNumber.Next(0, 100) > 60 Then
                                                    altNameParts = Helper_GetLinguisticsNameRegime("SE_Linguistic", 4, languageNr, 0, 0, 0, landscapeList, cultureGroup)
                                                    If altNameParts.Id(0).Length > 0 And nameParts.Id(7).Length > 0 Then
                                                        regimeName = altNameParts.Id(0) & "s" & nameParts.Id(7)
                                                        regimeName = regimeName.Replace("ss", "s")
                                                        peopleName = altNameParts.Id(0)
                                                        nameParts.Id(6) = altNameParts.Id(0)
                                                    End If
                                                End If
                                            End If
                                            ' Name parts 1 to 3 are colour floors, 4 and 5 the
                                            ' symbol group and symbol, 6 the adjective, 7 the
                                            ' suffix, and 8 to 10 the nation, national and leader
                                            ' words. An empty leader word becomes "Leader", and an
                                            ' empty adjective falls back to placeName.
                                            If nameParts.Counter > 0 Then
                                                nameRed = CInt(Val(nameParts.Id(1)))
                                                nameGreen = CInt(Val(nameParts.Id(2)))
                                                nameBlue = CInt(Val(nameParts.Id(3)))
                                                symbolGroup = CInt(Val(nameParts.Id(4)))
                                                symbol = CInt(Val(nameParts.Id(5)))
                                                nameAdjective = nameParts.Id(6)
                                                nameSuffix = nameParts.Id(7)
                                                nationWord = nameParts.Id(8)
                                                nationalWord = nameParts.Id(9)
                                                leaderWord = nameParts.Id(10)
                                                If leaderWord.Length < 1 Then
                                                    leaderWord = "Leader"
                                                End If
                                            End If
                                            If nameAdjective = "" Then
                                                nameAdjective = placeName
                                            End If
                                            symbolList = New SimpleList
                                            ' Without a symbol from the name parts, one is drawn
                                            ' from list 327 rows whose column 1 matches the symbol
                                            ' group, or from all rows when the group is below 1.
                                            If symbol < 1 Then
                                                For j = 0 To game.Data.StringListObj(symbolListId).Length
                                                    If CInt(Val(game.Data.StringListObj(symbolListId).Data(j, 1))) = symbolGroup Or symbolGroup < 1 Then
                                                        symbolList.Add(CInt(Val(game.Data.StringListObj(symbolListId).Data(j, 0))), 1, 0, 0, 0, 0, 0, True, False)
                                                    End If
                                                Next
                                                If symbolList.Counter = -1 Then
                                                    MsgBox("Error: No symbols!!")
                                                End If
                                                symbol = symbolList.GetRandomIdbasedOnWeight()
                                            End If
                                            ' The duplicate-name check runs over every regime,
                                            ' including the one being named.
                                            For j = 1 To game.Data.RegimeCounter
                                                If LCase(game.Data.RegimeObj(j).Name) = LCase(regimeName) Then
                                                    nameTaken = True
                                                End If
                                            Next
                                        Loop
                                        ' Trailing vowels are stripped from the people name before
                                        ' the demonym ending from set 34 is appended in lower
                                        ' case; "Varona" becomes "Varon" plus the ending.
                                        Do While Right(peopleName, 1) = "u" Or Right(peopleName, 1) = "a" Or Right(peopleName, 1) = "e" Or Right(peopleName, 1) = "i" Or Right(peopleName, 1) = "u" Or Right(peopleName, 1) = "o"
                                            peopleName = Left(peopleName, peopleName.Length - 1)
                                        Loop
                                        blueMin = nameBlue
                                        greenMin = nameGreen
                                        redMin = nameRed
                                        symbolNr = symbol
                                        peopleName &= LCase(Helper_GetLinguisticsName("SE_Linguistic", 34, languageNr, 0, 0, 0, landscapeList))
                                        ' The culture is created for the zone, and the regime
                                        ' takes its final name. Zone column 7 and the local
                                        ' zoneName both take placeName, so the first settlement is
                                        ' named after it.
                                        cultureNr = Helper_AddCulture(cultureGroup, gfxSet, zoneId, peopleName, languageNr, True)
                                        game.Data.RegimeObj(temp1).Name = regimeName
                                        game.Data.StringListObj(zoneListId).SetData(0, zoneId, 7, placeName, False)
                                        zoneName = placeName
                                        ' Minor cultures of type 7 or 5 swell the population. Type
                                        ' 7 multiplies by 1.25 + CInt(difficulty / 10), so x3.25
                                        ' at difficulty 20. Type 5 adds pop x (0.5 +
                                        ' CInt(difficulty / 20)), and CInt rounds halves to even,
                                        ' giving +50% at 10 and x3.5 at 30.
                                        If pop > 0 And cultureNr > 0 And regimeClass = 2 Then
                                            cultureType = CInt(Val(game.Data.StringListObj(cultureListId).GetData(0, cultureNr, 6)))
                                            If cultureType = 7 Then
                                                pop = CInt(pop * (1.25 + CInt(difficulty / 10)))
                                            End If
                                            If cultureType = 5 Then
                                                pop += CInt(pop * (0.5 + CInt(difficulty / 20)))
                                            End If
                                            If pop > basePop Then
                                                basePop = pop
                                            End If
                                        End If
                                    Else
                                        MsgBox("Serious Error. No Gfx Set found for regime")
                                    End If
                                Else
                                    MsgBox("Serious Error. No CultureGroup found for regime")
                                End If
                            End If
                            ' New regimes get full banners and roundels, a random partial overlay
                            ' on three quarters of them, and symbol and flag sprites named by
                            ' column 2 of the chosen symbol row.
                            If regimeType < 999 Then
                                game.Data.RegimeObj(temp1).ReplaceBannerSprite("shadow/regime_banners/full.png")
                                game.Data.RegimeObj(temp1).ReplaceRoundelSprite("shadow/regime_roundels/full.png")
                                flag = RandyNumber.Next(0, 100)
                                If flag < 25 Then
                                    game.Data.RegimeObj(temp1).ReplaceBannerSprite2("shadow/regime_banners/partial1.png")
                                    game.Data.RegimeObj(temp1).ReplaceRoundelSprite2("shadow/regime_roundels/partial1.png")
                                ElseIf flag < 50 Then
                                    game.Data.RegimeObj(temp1).ReplaceBannerSprite2("shadow/regime_banners/partial2.png")
                                    game.Data.RegimeObj(temp1).ReplaceRoundelSprite2("shadow/regime_roundels/partial2.png")
                                ElseIf flag < 75 Then
                                    game.Data.RegimeObj(temp1).ReplaceBannerSprite2("shadow/regime_banners/partial3.png")
                                    game.Data.RegimeObj(temp1).ReplaceRoundelSprite2("shadow/regime_roundels/partial3.png")
                                End If
                            End If
                            If regimeType < 999 Then
                                chanceText = game.Data.StringListObj(symbolListId).GetData(0, symbolNr, 2)
                                game.Data.RegimeObj(temp1).ReplaceSymbolSprite("shadow/regime_symbols/" & chanceText)
                                game.Data.RegimeObj(temp1).ReplaceHQSprite("shadow/regime_flags/full.png")
                                game.Data.RegimeObj(temp1).ReplaceHQSprite2("shadow/regime_flags/" & chanceText)
                            End If
                        End If
                    Else
                        ' Extra zones join the newest regime (RegimeCounter) as class 1 with
                        ' assets; this relies on no regime being created between a candidate's
                        ' first zone and its later ones.
                        regimeClass = 1
                        temp1 = game.Data.RegimeCounter
                        zoneRegime(zoneId) = temp1
                        hasAssets = True
                    End If

                    ' Class-1 first zones start with at least 200 people, plus 50 or 150 for start
                    ' types 1 and 2. Colony bonus levels 1 and 2 add 100 or 200 per start zone to
                    ' pop only, not basePop; 2 start zones at level 2 add 400.
                    If zoneCounter = 1 Then
                        If pop < 200 And regimeClass = 1 Then
                            pop = 200
                            basePop = 200
                        End If
                        If regimeClass = 1 Then
                            If startType = 1 Then
                                pop += 50
                                basePop += 50
                            End If
                            If startType = 2 Then
                                pop += 150
                                basePop += 150
                            End If
                            If colonyBonusLevel = 1 Then
                                pop += 100 * startZones
                            ElseIf colonyBonusLevel = 2 Then
                                pop += 200 * startZones
                            End If
                        End If
                    End If
                    ' Population is then capped: to 100-200 for clan culture above 200, and to
                    ' 450-600 for others above 600. Anything above 50 also gets a random +-20%
                    ' jitter.
                    If cultureGroup = 110 Then
                        If pop > 200 Then
                            pop = RandyNumber.Next(100, 200)
                            basePop = pop
                        End If
                    ElseIf pop > 600 Then
                        pop = RandyNumber.Next(450, 600)
                        basePop = pop
                    End If
                    If pop > 50 Then
                        pop = CInt(pop * RandyNumber.Next(80, 120) / 100)
                        basePop = pop
                    End If

                    isMajorStart = False
                    startFlag1 = False
                    startFlag3 = False
                    startFlag2 = False
                    flagP = False
                    hasWorkSite = False
                    flagE = False
                    flagF = False
                    flagC = False
                    flagG = False
                    ' isMajorStart marks a major's first zone. It triggers the scavenge site that
                    ' guarantees a work site once few people remain.
                    If zoneCounter = 1 AndAlso i <= majorRegimes Then
                        isMajorStart = True
                        If startType = 1 Then
                            startFlag1 = True
                            startFlag3 = True
                        ElseIf startType = 2 Then
                            startFlag2 = True
                            startFlag1 = True
                            startFlag3 = True
                        End If
                    End If
                    ' farmMode is reset from the stored game variable, because a found farm
                    ' overwrites it with that hex's farming type.
                    farmMode = CInt(Val(game.Data.StringListObj(gameVarListId).GetData(0, 8, 2)))
                    If farmMode = 1 Then
                        farmRatio = CInt(100 / (1 + gameVar3))
                    ElseIf farmMode = 3 Then
                        farmRatio = CInt(200 / (2 + gameVar4))
                    Else
                        farmMode = 2
                    End If
                    ' minTemp and maxTemp span both the summer and winter temperatures of the
                    ' zone's hexes.
                    minTemp = 999
                    maxTemp = -999
                    For x3 = 0 To maxX
                        For y3 = 0 To maxY
                            If zones.Value(x3, y3) = zoneId Then
                                If tempSummer.Value(x3, y3) > maxTemp Then maxTemp = tempSummer.Value(x3, y3)
                                If tempWinter.Value(x3, y3) > maxTemp Then maxTemp = tempWinter.Value(x3, y3)
                                If tempSummer.Value(x3, y3) < minTemp Then minTemp = tempSummer.Value(x3, y3)
                                If tempWinter.Value(x3, y3) < minTemp Then minTemp = tempWinter.Value(x3, y3)
                            End If
                        Next
                    Next
                    gameVar21 = CInt(Val(game.Data.StringListObj(gameVarListId).GetData(0, 21, 2)))
                    gameVar23 = CInt(Val(game.Data.StringListObj(gameVarListId).GetData(0, 23, 2)))
                    gameVar31 = CInt(Val(game.Data.StringListObj(gameVarListId).GetData(0, 31, 2)))
                    gameVar33 = CInt(Val(game.Data.StringListObj(gameVarListId).GetData(0, 33, 2)))
                    firstX = -1
                    firstY = -1

                    ' Activity weights become head counts in proportion to pop, and an all-zero
                    ' zone splits evenly between mine, scavenge and farm. A dominant scavenge or
                    ' mine weight gives half to farming. Hunting then folds into farming, except
                    ' for clan culture, which folds everything into hunting. pop 400 with mine 2,
                    ' scavenge 1 and hunt 1 gives 200/100/100, then mine 100 with farm 100, then
                    ' farm 200.
                    If hasAssets Then
                        totalWeight = mineWeight
                        totalWeight += scavengeWeight
                        totalWeight += huntWeight
                        totalWeight += farmWeight
                        If totalWeight = 0 Then
                            mineWeight = 1
                            scavengeWeight = 1
                            huntWeight = 0
                            farmWeight = 1
                            totalWeight = 3
                        End If
                        mineWeight = CInt(pop * mineWeight / totalWeight)
                        farmWeight = CInt(pop * farmWeight / totalWeight)
                        scavengeWeight = CInt(pop * scavengeWeight / totalWeight)
                        huntWeight = CInt(pop * huntWeight / totalWeight)
                        If scavengeWeight > farmWeight And scavengeWeight > huntWeight Then
                            farmWeight += CInt(scavengeWeight / 2)
                            scavengeWeight = CInt(scavengeWeight / 2)
                        End If
                        If mineWeight > farmWeight And mineWeight > huntWeight Then
                            farmWeight += CInt(mineWeight / 2)
                            mineWeight = CInt(mineWeight / 2)
                        End If
                        If cultureGroup = 110 Then
                            huntWeight += farmWeight
                            huntWeight += scavengeWeight
                            huntWeight += mineWeight
                            farmWeight = 0
                            scavengeWeight = 0
                            mineWeight = 0
                        Else
                            farmWeight += huntWeight
                            huntWeight = 0
                        End If
                        ' farmBudget is pop plus a quarter or a half for colony bonus levels 1 and
                        ' 2. Each farm spends 150 of it.
                        siteCode = 0
                        farmBudget = pop
                        If colonyBonusLevel >= 2 Then
                            farmBudget += CInt(pop / 2)
                        ElseIf colonyBonusLevel >= 1 Then
                            farmBudget += CInt(pop / 4)
                        End If
                        attempts = 0
                        ' Up to 12 site attempts are made while people remain. Class-1 regimes
                        ' with a start type are offered only farming; others draw each activity
                        ' with weight x a random factor, with hunting only for non-class-1. The
                        ' top entry after ReverseSort is the choice.
                        Do While attempts < 12 And pop > 0
                            siteChoice = New SimpleList
                            If startType >= 1 And regimeClass = 1 Then
                                siteChoice.Add(2, 1, 0, 0, 0, 0, 0, True, False)
                            Else
                                siteChoice.Add(1, mineWeight * RandyNumber.Next(21, 100), 0, 0, 0, 0, 0, True, False)
                                siteChoice.Add(2, farmWeight * RandyNumber.Next(21, 100), 0, 0, 0, 0, 0, True, False)
                                If regimeClass <> 1 Then
                                    siteChoice.Add(3, huntWeight * RandyNumber.Next(21, 100), 0, 0, 0, 0, 0, True, False)
                                End If
                                siteChoice.Add(4, scavengeWeight * RandyNumber.Next(21, 100), 0, 0, 0, 0, 0, True, False)
                            End If
                            siteChoice.ReverseSort()
                            temp3 = -1
                            attempts += 1
                            If siteChoice.Weight(0) > 0 Then
                                found = False
                                popCost = 120
                                farmCost = 0
                                siteCode = 0
                                ' The farm branch runs for any choice except hunting while farm
                                ' budget remains, on a class-1 regime's first attempt, or when
                                ' farming was drawn. Mines and scavenging are therefore tried only
                                ' once the budget is spent.
                                If Not (siteChoice.Id(0) = 3) And (siteChoice.Id(0) = 2 Or (attempts = 1 And regimeClass = 1 Or farmBudget > 0)) Then
                                    ' Mode 2 searches with the third argument True. If nothing is
                                    ' found near an anchor hex, each of its six neighbours is
                                    ' tried as the anchor instead; without an anchor, searches
                                    ' outside mode 2 retry with True.
                                    If farmMode = 2 Then
                                        hexCoord = Helper_GetBestFarm(dataLib, zoneId, True, firstX, firstY, 3, Nothing, False)
                                    Else
                                        hexCoord = Helper_GetBestFarm(dataLib, zoneId, False, firstX, firstY, 3, Nothing, False)
                                    End If
                                    If Not hexCoord.onmap And firstX > -1 Then
                                        For dir = 1 To 6
                                            If Not hexCoord.onmap And firstX > -1 Then
                                                neighbourHex = game.HandyFunctionsObj.HexNeighbour(firstX, firstY, 0, dir)
                                                If neighbourHex.onmap Then
                                                    If farmMode = 2 Then
                                                        hexCoord = Helper_GetBestFarm(dataLib, zoneId, True, neighbourHex.x, neighbourHex.y, 3, Nothing, False)
                                                    Else
                                                        hexCoord = Helper_GetBestFarm(dataLib, zoneId, False, neighbourHex.x, neighbourHex.y, 3, Nothing, False)
                                                    End If
                                                End If
                                            End If
                                        Next
                                    ElseIf Not (farmMode = 2) And Not hexCoord.onmap Then
                                        hexCoord = Helper_GetBestFarm(dataLib, zoneId, True, firstX, firstY, 3, Nothing, False)
                                    End If
                                    ' A found farm takes its asset type from the hex's farming
                                    ' type (1 gives 101, 2 gives 105, 3 gives 106) and costs 150
                                    ' people and 150 farm budget.
                                    If hexCoord.onmap Then
                                        assetName = "Farm"
                                        found = True
                                        farmMode = GetFarmingType(hexCoord.x, hexCoord.y)
                                        If farmMode = 1 Then assetType = 101
                                        If farmMode = 2 Then assetType = 105
                                        If farmMode = 3 Then assetType = 106
                                        siteCode = 10
                                        popCost = 150
                                        farmCost = 150
                                    ElseIf startType < 1 Then
                                        siteChoice.Id(0) = 4
                                    End If
                                ElseIf siteChoice.Id(0) = 1 Then
                                    ' A mine costs 150 people and counts as a work site.
                                    hexCoord = Helper_GetBestMine(dataLib, libname, zoneId, 2, firstX, firstY, 3, Nothing, False)
                                    If hexCoord.onmap Then
                                        hasWorkSite = True
                                        assetName = "Mine"
                                        found = True
                                        assetType = 102
                                        siteCode = 11
                                        popCost = 150
                                    Else
                                        siteChoice.Id(0) = 2
                                    End If
                                ElseIf siteChoice.Id(0) = 4 Then
                                    ' Scavenging costs 50 people and 10 farm budget and counts as
                                    ' a work site; hunting costs 150 people and 100 budget.
                                    hexCoord = Helper_GetBestScavenge(dataLib, libname, zoneId, firstX, firstY, 3, Nothing)
                                    If hexCoord.onmap Then
                                        hasWorkSite = True
                                        assetName = "Scavenge"
                                        found = True
                                        assetType = 103
                                        siteCode = 12
                                        farmCost = 10
                                        popCost = 50
                                    End If
                                ElseIf siteChoice.Id(0) = 3 Then
                                    hexCoord = Helper_GetBestHunting(libname, dataLib, zoneId, firstX, firstY, 3, Nothing)
                                    If hexCoord.onmap Then
                                        assetName = "Hunt"
                                        found = True
                                        assetType = 104
                                        siteCode = 13
                                        farmCost = 100
                                        popCost = 150
                                    End If
                                End If
                                ' A major's first zone with 200 people or fewer and no work site
                                ' gets a scavenge site, even if a farm was just found. It goes at
                                ' the anchor hex, or at the best farm hex when there is no anchor,
                                ' and that hex's Scavenge value is set between 6000 and 12000.
                                If pop <= 200 And isMajorStart And Not hasWorkSite Then
                                    If firstX = -1 Then
                                        hexCoord = Helper_GetBestFarm(dataLib, zoneId, True, firstX, firstY, 3, Nothing, False)
                                    Else
                                        hexCoord.x = firstX
                                        hexCoord.y = firstY
                                        hexCoord.onmap = True
                                    End If
                                    If hexCoord.onmap Then
                                        hasWorkSite = True
                                        assetName = "Scavenge"
                                        found = True
                                        assetType = 103
                                        siteCode = 12
                                        farmCost = 10
                                        popCost = 50
                                        temp2 = game.Data.FindLibVar("Scavenge", dataLib)
                                        temp3 = RandyNumber.Next(6000, 12000)
                                        game.Data.MapObj(0).HexObj(hexCoord.x, hexCoord.y).SetHexLibVarValue(temp2, temp3)
                                    End If
                                End If
                                ' If nothing was found, majors without a work site get the same
                                ' scavenge site; every other regime tries any farm, first with
                                ' False and then with True.
                                If Not found Then
                                    If isMajorStart And Not hasWorkSite Then
                                        If firstX = -1 Then
                                            hexCoord = Helper_GetBestFarm(dataLib, zoneId, True, firstX, firstY, 3, Nothing, False)
                                        Else
                                            hexCoord.x = firstX
                                            hexCoord.y = firstY
                                            hexCoord.onmap = True
                                        End If
                                        If hexCoord.onmap Then
                                            hasWorkSite = True
                                            assetName = "Scavenge"
                                            found = True
                                            assetType = 103
                                            siteCode = 12
                                            popCost = 50
                                            farmCost = 10
                                            temp2 = game.Data.FindLibVar("Scavenge", dataLib)
                                            temp3 = RandyNumber.Next(6000, 12000)
                                            game.Data.MapObj(0).HexObj(hexCoord.x, hexCoord.y).SetHexLibVarValue(temp2, temp3)
                                        End If
                                    Else
                                        hexCoord = Helper_GetBestFarm(dataLib, zoneId, False, firstX, firstY, 3, Nothing, False)
                                        If hexCoord.onmap Then
                                            assetName = "Farm"
                                            found = True
                                            assetType = 105
                                            farmMode = GetFarmingType(hexCoord.x, hexCoord.y)
                                            If farmMode = 1 Then assetType = 101
                                            If farmMode = 2 Then assetType = 105
                                            If farmMode = 3 Then assetType = 106
                                            siteCode = 10
                                            popCost = 150
                                            farmCost = 150
                                        Else
                                            hexCoord = Helper_GetBestFarm(dataLib, zoneId, True, firstX, firstY, 3, Nothing, False)
                                            If hexCoord.onmap Then
                                                assetName = "Farm"
                                                found = True
                                                assetType = 105
                                                siteCode = 10
                                                popCost = 150
                                                farmCost = 150
                                            End If
                                        End If
                                    End If
                                End If
                                ' pop pays the site cost. Class-1 regimes with a start type pay
                                ' 80%, so a cost of 150 becomes 120.
                                If found Then
                                    farmBudget -= farmCost
                                    candidates.Weight(0) = CInt(candidates.Weight(0) * 0.6)
                                    If startType >= 1 And regimeClass = 1 Then
                                        pop -= CInt(popCost * 0.8)
                                    Else
                                        pop -= popCost
                                    End If
                                    ' A starting mine is made easy and already discovered: ease is
                                    ' set to 7-9 and discovery to 0.
                                    If assetName = "Mine" Then
                                        temp2 = game.Data.FindLibVar("MiningEase", dataLib)
                                        temp3 = game.Data.MapObj(0).HexObj(hexCoord.x, hexCoord.y).GetHexLibVarValue(temp2)
                                        temp3 = 7 + RandyNumber.Next(0, 3)
                                        game.Data.MapObj(0).HexObj(hexCoord.x, hexCoord.y).SetHexLibVarValue(temp2, temp3)
                                        temp2 = game.Data.FindLibVar("MiningDiscovery", dataLib)
                                        temp3 = 0
                                        game.Data.MapObj(0).HexObj(hexCoord.x, hexCoord.y).SetHexLibVarValue(temp2, temp3)
                                    End If
                                    ' Only class-1 regimes with a single start zone fix an anchor
                                    ' at their first site, so their later sites are searched
                                    ' around it. All others keep -1 and search without an anchor.
                                    If firstX = -1 Then
                                        If regimeClass = 1 And startZones <= 1 Then
                                            firstX = hexCoord.x
                                            firstY = hexCoord.y
                                        Else
                                            firstX = -1
                                            firstY = -1
                                        End If
                                    End If
                                    ' A hex without a location gets one. The zone's first location
                                    ' takes the zone name and becomes home, setting zone columns
                                    ' 10/11 and column 6 (location ID). Later locations take a
                                    ' name from the asset type's linguistic set (column 19),
                                    ' redrawn up to 10 times to avoid another location's name; the
                                    ' tenth draw is kept regardless.
                                    If game.Data.MapObj(0).HexObj(hexCoord.x, hexCoord.y).Location = -1 Then
                                        game.Data.AddLoc(hexCoord.x, hexCoord.y, 0)
                                        temp2 = game.Data.LocCounter
                                        game.Data.MapObj(0).HexObj(hexCoord.x, hexCoord.y).Location = temp2
                                        locCount += 1
                                        If locCount = 1 Then
                                            game.Data.LocObj(temp2).Name = zoneName
                                            homeX = hexCoord.x
                                            homeY = hexCoord.y
                                            game.Data.StringListObj(zoneListId).SetData(0, zoneId, 10, hexCoord.x, False)
                                            game.Data.StringListObj(zoneListId).SetData(0, zoneId, 11, hexCoord.y, False)
                                            game.Data.StringListObj(zoneListId).SetData(0, zoneId, 6, game.Data.LocObj(temp2).ID, False)
                                        Else
                                            linguisticNr = CInt(Val(game.Data.StringListObj(assetTypeListId).GetData(0, assetType, 19)))
                                            For attempt = 0 To 9
                                                nameFree = 1
                                                locName = Helper_GetLinguisticsName("SE_Linguistic", linguisticNr, languageNr, 0, game.Data.StringListObj(assetListId).ID, 10, 0)
                                                For locIdx = 0 To game.Data.LocCounter
                                                    If locIdx <> temp2 AndAlso locName = game.Data.LocObj(locIdx).Name Then
                                                        nameFree = 0
                                                        Exit For
                                                    End If
                                                Next
                                                If nameFree = 1 Then
                                                    game.Data.LocObj(temp2).Name = locName
                                                    Exit For
                                                End If
                                                If attempt = 9 Then
                                                    game.Data.LocObj(temp2).Name = locName
                                                    Exit For
                                                End If
                                            Next
                                        End If
                                        game.Data.LocObj(temp2).People = 0
                                        ' temp2 ends as a location ID, not an index, in both
                                        ' branches.
                                        temp2 = game.Data.LocObj(temp2).ID
                                    Else
                                        temp2 = game.Data.MapObj(0).HexObj(hexCoord.x, hexCoord.y).Location
                                        temp2 = game.Data.LocObj(temp2).ID
                                    End If
                                    ' An asset of the same base type (asset type column 14)
                                    ' already in this zone is upgraded instead of adding a row. If
                                    ' its level (column 2) is below 3 and a next-level type
                                    ' exists, the row's type is replaced and the site moves to
                                    ' that asset's hex. Either way no second row is added.
                                    assetExists = False
                                    temp6 = 0
                                    For k = 0 To game.Data.StringListObj(assetListId).Length
                                        If CInt(Val(game.Data.StringListObj(assetListId).Data(k, 0))) = zoneId Then
                                            temp4 = CInt(Val(game.Data.StringListObj(assetListId).Data(k, 1)))
                                            temp8 = CInt(Val(game.Data.StringListObj(assetListId).Data(k, 3)))
                                            temp9 = CInt(Val(game.Data.StringListObj(assetListId).Data(k, 4)))
                                            temp5 = CInt(Val(game.Data.StringListObj(assetTypeListId).GetData(0, temp4, 14)))
                                            If temp5 = assetType Then
                                                temp6 = CInt(Val(game.Data.StringListObj(assetTypeListId).GetData(0, temp4, 2)))
                                                temp7 = CInt(Val(game.Data.StringListObj(assetTypeListId).GetData2(14, temp5, 2, temp6 + 1, 0)))
                                                If temp6 < 3 And temp7 > 0 Then
                                                    hexCoord.x = temp8
                                                    hexCoord.y = temp9
                                                    game.Data.StringListObj(assetListId).Data(k, 1) = temp7.ToString()
                                                    assetExists = True
                                                    Exit For
                                                End If
                                                assetExists = True
                                                Exit For
                                            End If
                                        End If
                                    Next
                                    ' A new row stores zone, type, 0, hex and name. Column 9 gets
                                    ' a unique number: one above the larger of game variable 10
                                    ' and the highest column 9 in use, written back to variable
                                    ' 10. Every asset row in this method is numbered the same way,
                                    ' and new farms of type 101 or 106 turn their hex into the
                                    ' landscape held in game variable 9.
                                    If Not assetExists Then
                                        game.Data.StringListObj(assetListId).AddRow(game.Data.StringListObj(assetListId).Length)
                                        row = game.Data.StringListObj(assetListId).Length
                                        game.Data.StringListObj(assetListId).Data(row, 0) = zoneId.ToString()
                                        game.Data.StringListObj(assetListId).Data(row, 1) = assetType.ToString()
                                        game.Data.StringListObj(assetListId).Data(row, 2) = "0"
                                        game.Data.StringListObj(assetListId).Data(row, 3) = hexCoord.x.ToString()
                                        game.Data.StringListObj(assetListId).Data(row, 4) = hexCoord.y.ToString()
                                        game.Data.StringListObj(assetListId).Data(row, 10) = assetName
                                        temp3 = CInt(Val(game.Data.StringListObj(gameVarListId).GetData(0, 10, 2)))
                                        If game.Data.StringListObj(assetListId).GetHighestValue(9, False) > temp3 Then
                                            temp3 = game.Data.StringListObj(assetListId).GetHighestValue(9, False)
                                        End If
                                        temp3 += 1
                                        temp6 = 0
                                        game.Data.StringListObj(gameVarListId).SetData(0, 10, 2, temp3, False)
                                        game.Data.StringListObj(assetListId).Data(row, 9) = temp3.ToString()
                                        temp3 = CInt(Val(game.Data.StringListObj(gameVarListId).GetData(0, 9, 2)))
                                        If assetType = 101 Or assetType = 106 Then
                                            game.Data.MapObj(0).HexObj(hexCoord.x, hexCoord.y).LandscapeType = temp3
                                            game.Data.MapObj(0).HexObj(hexCoord.x, hexCoord.y).SpriteNr = 0
                                        End If
                                    End If
                                    ' After an upgrade from level 1 or 2, farms of type 101 or 106
                                    ' spread that landscape to hexes of the same zone within a
                                    ' distance equal to the old level. Hexes whose landscape has
                                    ' 999 or more in column 2 are skipped. x wraps around the map
                                    ' edges (width 99: 101 becomes 1, -1 becomes 99), and rows off
                                    ' the map are skipped.
                                    If temp6 > 0 And temp6 < 3 Then
                                        temp3 = CInt(Val(game.Data.StringListObj(gameVarListId).GetData(0, 9, 2)))
                                        If assetType = 101 Or assetType = 106 Then
                                            For loopX = hexCoord.x - temp6 To hexCoord.x + temp6
                                                For loopY = hexCoord.y - temp6 To hexCoord.y + temp6
                                                    wrapX = loopX
                                                    wrapY = loopY
                                                    If wrapX > game.Data.MapObj(0).MapWidth Then
                                                        wrapX -= game.Data.MapObj(0).MapWidth + 1
                                                    End If
                                                    If wrapX < 0 Then
                                                        wrapX = game.Data.MapObj(0).MapWidth + 1 + wrapX
                                                    End If
                                                    If (wrapY >= 0 And wrapY <= game.Data.MapObj(0).MapHeight) AndAlso Not (wrapX = hexCoord.x And wrapY = hexCoord.y) AndAlso game.Data.MapObj(0).HexObj(wrapX, wrapY).LandscapeType <> temp3 AndAlso zones.Value(wrapX, wrapY) = zones.Value(hexCoord.x, hexCoord.y) AndAlso game.HandyFunctionsObj.Distance(hexCoord.x, hexCoord.y, 0, wrapX, wrapY, 0, 9999) <= temp6 Then
                                                        temp8 = CInt(Val(game.Data.StringListObj(landscapeListId).GetData(0, game.Data.MapObj(0).HexObj(wrapX, wrapY).LandscapeType, 2)))
                                                        If temp8 < 999 Then
                                                            game.Data.MapObj(0).HexObj(wrapX, wrapY).LandscapeType = temp3
                                                            game.Data.MapObj(0).HexObj(wrapX, wrapY).SpriteNr = 0
                                                        End If
                                                    End If
                                                Next
                                            Next
                                        End If
                                    End If
                                End If
                            End If
                            siteChoice.ReverseSort()
                        Loop
                    End If

                    ' A zone with assets but no location yet gets one at its zone-data home hex,
                    ' named after the zone. A zone without assets records -1 as its location.
                    If hasAssets And firstX = -1 And locCount < 1 Then
                        targetX = CInt(Val(game.Data.StringListObj(zoneDataListId).GetData(0, zoneId, 5)))
                        targetY = CInt(Val(game.Data.StringListObj(zoneDataListId).GetData(0, zoneId, 6)))
                        game.Data.AddLoc(targetX, targetY, 0)
                        temp2 = game.Data.LocCounter
                        game.Data.MapObj(0).HexObj(targetX, targetY).Location = temp2
                        locCount += 1
                        game.Data.LocObj(temp2).Name = zoneName
                        game.Data.LocObj(temp2).People = 0
                        temp2 = game.Data.LocObj(temp2).ID
                        game.Data.StringListObj(zoneListId).SetData(0, zoneId, 6, temp2, False)
                        If locCount = 1 Then
                            homeX = targetX
                            homeY = targetY
                            game.Data.StringListObj(zoneListId).SetData(0, zoneId, 10, targetX, False)
                            game.Data.StringListObj(zoneListId).SetData(0, zoneId, 11, targetY, False)
                        End If
                    ElseIf Not hasAssets Then
                        game.Data.StringListObj(zoneListId).SetData(0, zoneId, 6, -1, False)
                    End If
                    ' An anchor hex overrides home for the asset rows added below.
                    If firstX > -1 Then
                        homeX = firstX
                        homeY = firstY
                    End If

                    extraWorkers = 0
                    extraFreeFolk = 0
                    ' For class-1 regimes, index playerCount or higher is AI and indexes beyond
                    ' majorRegimes sleep. bonusLevel = startZones x (colonyBonusLevel - 1) sets
                    ' the number of starting and extra assets: 2 zones at level 2 give 2 and 1,
                    ' and 2 zones at level 3 give 2 and 2.
                    If regimeClass = 1 Then
                        If i > playerCount - 1 Then
                            game.Data.RegimeObj(temp1).AI = True
                        End If
                        If i > majorRegimes Then
                            game.Data.RegimeObj(temp1).Sleep = True
                        End If
                        bonusLevel = startZones * (colonyBonusLevel - 1)
                        startAssets = 1
                        extraAssets = 0
                        If startZones > 1 Then startAssets = 1
                        If startZones > 1 Then extraAssets = 1
                        If bonusLevel >= 2 Then
                            startAssets = 2
                            extraAssets = 1
                        End If
                        If bonusLevel >= 4 Then
                            startAssets = 2
                            extraAssets = 2
                        End If
                        hasWorkerAsset = False
                        ' Only non-AI regimes get these rows. With several start zones, the first
                        ' zone gets 3261 or 3262 (15 or 40 workers). Otherwise extra zones get
                        ' 3291 (3 workers), replaced by 941 or 942 while raising basePop to at
                        ' least 100 plus 30 or 60; first zones get 941/942 unless a start type
                        ' applies, in which case single-zone regimes get 201 or 2012 (20 or 40
                        ' workers).
                        If Not game.Data.RegimeObj(temp1).AI And (zoneCounter = 1 And startAssets > 0 Or zoneCounter > 1 And extraAssets > 0) Then
                            game.Data.StringListObj(assetListId).AddRow(game.Data.StringListObj(assetListId).Length)
                            row = game.Data.StringListObj(assetListId).Length
                            game.Data.StringListObj(assetListId).Data(row, 0) = zoneId.ToString()
                            If zoneCounter = 1 And startZones > 1 Then
                                If zoneCounter = 1 And startAssets = 1 Then
                                    game.Data.StringListObj(assetListId).Data(row, 1) = "3261"
                                    extraWorkers += 15
                                    hasWorkerAsset = True
                                End If
                                If zoneCounter = 1 And startAssets = 2 Then
                                    game.Data.StringListObj(assetListId).Data(row, 1) = "3262"
                                    extraWorkers += 40
                                    hasWorkerAsset = True
                                End If
                            Else
                                If zoneCounter > 1 And startAssets >= 1 Then
                                    game.Data.StringListObj(assetListId).Data(row, 1) = "3291"
                                    extraWorkers += 3
                                    hasWorkerAsset = True
                                End If
                                If Not (startType > 0 And zoneCounter = 1) Then
                                    If zoneCounter = 1 And startAssets = 1 Then
                                        game.Data.StringListObj(assetListId).Data(row, 1) = "941"
                                    End If
                                    If zoneCounter = 1 And startAssets = 2 Then
                                        game.Data.StringListObj(assetListId).Data(row, 1) = "942"
                                    End If
                                    If zoneCounter > 1 And extraAssets = 1 Then
                                        game.Data.StringListObj(assetListId).Data(row, 1) = "941"
                                        basePop = Math.Max(100, basePop)
                                        basePop += 30
                                    End If
                                    If zoneCounter > 1 And extraAssets = 2 Then
                                        game.Data.StringListObj(assetListId).Data(row, 1) = "942"
                                        basePop = Math.Max(100, basePop)
                                        basePop += 60
                                    End If
                                ElseIf startType > 0 And zoneCounter = 1 And startZones = 1 Then
                                    If zoneCounter = 1 And startAssets = 1 Then
                                        game.Data.StringListObj(assetListId).Data(row, 1) = "201"
                                        extraWorkers += 20
                                    End If
                                    If zoneCounter = 1 And startAssets = 2 Then
                                        game.Data.StringListObj(assetListId).Data(row, 1) = "2012"
                                        extraWorkers += 40
                                    End If
                                End If
                            End If
                            game.Data.StringListObj(assetListId).Data(row, 2) = "1"
                            game.Data.StringListObj(assetListId).Data(row, 3) = homeX.ToString()
                            game.Data.StringListObj(assetListId).Data(row, 4) = homeY.ToString()
                            game.Data.StringListObj(assetListId).Data(row, 5) = "0"
                            temp3 = CInt(Val(game.Data.StringListObj(gameVarListId).GetData(0, 10, 2)))
                            If game.Data.StringListObj(assetListId).GetHighestValue(9, False) > temp3 Then
                                temp3 = game.Data.StringListObj(assetListId).GetHighestValue(9, False)
                            End If
                            temp3 += 1
                            game.Data.StringListObj(gameVarListId).SetData(0, 10, 2, temp3, False)
                            game.Data.StringListObj(assetListId).Data(row, 9) = temp3.ToString()
                        End If
                        ' Extra zones of multi-zone non-AI regimes also get a separate 3291 row,
                        ' adding 3 more workers.
                        If Not game.Data.RegimeObj(temp1).AI And zoneCounter > 1 And startZones > 1 And startAssets > 0 Then
                            game.Data.StringListObj(assetListId).AddRow(game.Data.StringListObj(assetListId).Length)
                            row = game.Data.StringListObj(assetListId).Length
                            game.Data.StringListObj(assetListId).Data(row, 0) = zoneId.ToString()
                            game.Data.StringListObj(assetListId).Data(row, 1) = "3291"
                            extraWorkers += 3
                            hasWorkerAsset = True
                            game.Data.StringListObj(assetListId).Data(row, 2) = "1"
                            game.Data.StringListObj(assetListId).Data(row, 3) = homeX.ToString()
                            game.Data.StringListObj(assetListId).Data(row, 4) = homeY.ToString()
                            game.Data.StringListObj(assetListId).Data(row, 5) = "0"
                            temp3 = CInt(Val(game.Data.StringListObj(gameVarListId).GetData(0, 10, 2)))
                            If game.Data.StringListObj(assetListId).GetHighestValue(9, False) > temp3 Then
                                temp3 = game.Data.StringListObj(assetListId).GetHighestValue(9, False)
                            End If
                            temp3 += 1
                            game.Data.StringListObj(gameVarListId).SetData(0, 10, 2, temp3, False)
                            game.Data.StringListObj(assetListId).Data(row, 9) = temp3.ToString()
                        End If
                        ' For first zones, start type 0 with a worker asset adds a 941 or 942 row.
                        ' Every class-1 first zone, AI or not, gets a 601 row and a worker
                        ' variable of extraWorkers + 15, such as 40 + 15 = 55.
                        If zoneCounter = 1 Then
                            If i > playerCount - 1 Then
                                game.Data.RegimeObj(temp1).AI = True
                            End If
                            If i > majorRegimes Then
                                game.Data.RegimeObj(temp1).Sleep = True
                            End If
                            If hasWorkerAsset And (startType = 0 And zoneCounter = 1) Then
                                game.Data.StringListObj(assetListId).AddRow(game.Data.StringListObj(assetListId).Length)
                                row = game.Data.StringListObj(assetListId).Length
                                game.Data.StringListObj(assetListId).Data(row, 0) = zoneId.ToString()
                                game.Data.StringListObj(assetListId).Data(row, 1) = "941"
                                If startAssets = 2 Then
                                    game.Data.StringListObj(assetListId).Data(row, 1) = "942"
                                End If
                                game.Data.StringListObj(assetListId).Data(row, 2) = "1"
                                game.Data.StringListObj(assetListId).Data(row, 3) = homeX.ToString()
                                game.Data.StringListObj(assetListId).Data(row, 4) = homeY.ToString()
                                game.Data.StringListObj(assetListId).Data(row, 5) = "0"
                                temp3 = CInt(Val(game.Data.StringListObj(gameVarListId).GetData(0, 10, 2)))
                                If game.Data.StringListObj(assetListId).GetHighestValue(9, False) > temp3 Then
                                    temp3 = game.Data.StringListObj(assetListId).GetHighestValue(9, False)
                                End If
                                temp3 += 1
                                game.Data.StringListObj(gameVarListId).SetData(0, 10, 2, temp3, False)
                                game.Data.StringListObj(assetListId).Data(row, 9) = temp3.ToString()
                            End If
                            game.Data.StringListObj(assetListId).AddRow(game.Data.StringListObj(assetListId).Length)
                            row = game.Data.StringListObj(assetListId).Length
                            game.Data.StringListObj(assetListId).Data(row, 0) = zoneId.ToString()
                            game.Data.StringListObj(assetListId).Data(row, 1) = "601"
                            game.Data.StringListObj(assetListId).Data(row, 2) = "1"
                            game.Data.StringListObj(assetListId).Data(row, 3) = homeX.ToString()
                            game.Data.StringListObj(assetListId).Data(row, 4) = homeY.ToString()
                            game.Data.StringListObj(assetListId).Data(row, 5) = "0"
                            temp3 = CInt(Val(game.Data.StringListObj(gameVarListId).GetData(0, 10, 2)))
                            If game.Data.StringListObj(assetListId).GetHighestValue(9, False) > temp3 Then
                                temp3 = game.Data.StringListObj(assetListId).GetHighestValue(9, False)
                            End If
                            temp3 += 1
                            game.Data.StringListObj(gameVarListId).SetData(0, 10, 2, temp3, False)
                            game.Data.StringListObj(assetListId).Data(row, 9) = temp3.ToString()
                            game.Data.StringListObj(zoneVarListId).AddRow(game.Data.StringListObj(zoneVarListId).Length)
                            game.Data.StringListObj(zoneVarListId).Data(game.Data.StringListObj(zoneVarListId).Length, 0) = zoneId.ToString()
                            game.Data.StringListObj(zoneVarListId).Data(game.Data.StringListObj(zoneVarListId).Length, 1) = "worker"
                            game.Data.StringListObj(zoneVarListId).Data(game.Data.StringListObj(zoneVarListId).Length, 2) = (extraWorkers + 15).ToString()
                        End If
                        ' Every class-1 zone, first or extra, gets a worker happiness of 60.
                        game.Data.StringListObj(zoneVarListId).AddRow(game.Data.StringListObj(zoneVarListId).Length)
                        game.Data.StringListObj(zoneVarListId).Data(game.Data.StringListObj(zoneVarListId).Length, 0) = zoneId.ToString()
                        game.Data.StringListObj(zoneVarListId).Data(game.Data.StringListObj(zoneVarListId).Length, 1) = "workerHapiness"
                        game.Data.StringListObj(zoneVarListId).Data(game.Data.StringListObj(zoneVarListId).Length, 2) = "60"
                    End If

                    ' With navy on, class-1 zones with people, and other regimes above 160 people,
                    ' get a harbour asset (591) on a sea hex of the zone. The hex is searched near
                    ' home for non-AI or class-1 regimes when startType is 0. Success raises
                    ' basePop to at least 100 plus 40 and adds 25 to 60 free folk.
                    If (regimeClass = 1 Or regimeClass = 2) AndAlso (navy > 0 And (basePop > 160 And regimeType < 999 Or basePop > 0 And regimeClass = 1)) Then
                        nearHome = False
                        If Not game.Data.RegimeObj(temp1).AI Or regimeClass = 1 Then
                            If startType < 1 Then
                                nearHome = True
                            End If
                        ElseIf regimeClass = 2 Then
                            nearHome = False
                        End If
                        seaHex = helper_GetSeaZoneHex(zoneId, nearHome, homeX, homeY)
                        If seaHex.onmap Then
                            basePop = Math.Max(100, basePop)
                            basePop += 40
                            extraFreeFolk += RandyNumber.Next(25, 60)
                            Helper_AddAsset(zoneId, seaHex.x, seaHex.y, 591, False)
                        End If
                    End If

                    militiaMan = -1
                    militiaEquip = -1
                    ' A first zone without a culture, or left to the neutral regime, may become a
                    ' colony regime when populatedZones is at least i or it is a forced colony.
                    ' Only groups with column 2 = 5 qualify, weighted by rule with a random +-50%
                    ' and no tag-free second pass. Groups with column 6 = 0 are excluded next to
                    ' non-AI regimes.
                    If zoneCounter = 1 AndAlso ((cultureNr <= 0 Or regimeType = 999) And (populatedZones >= i Or candidates.Data3(i) = 1)) Then
                        cultureNr = 0
                        If RandyNumber.Next(0, 100) >= 0 Or humanNeighbour Then
                            colonyGroups = New SimpleList
                            For j = 0 To game.Data.StringListObj(cultureGroupListId).Length
                                itemId = CInt(Val(game.Data.StringListObj(cultureGroupListId).Data(j, 0)))
                                work1 = CInt(Val(game.Data.StringListObj(cultureGroupListId).Data(j, 2)))
                                work5 = CInt(Val(game.Data.StringListObj(cultureGroupListId).Data(j, 6)))
                                If humanNeighbour And work5 = 0 Then
                                    work1 = 0
                                End If
                                If work1 = 5 Then
                                    For k = 0 To game.Data.StringListObj(cultureRuleListId).Length
                                        ruleId = CInt(Val(game.Data.StringListObj(cultureRuleListId).Data(k, 0)))
                                        ruleZones = game.Data.StringListObj(cultureRuleListId).Data(k, 2)
                                        If ruleId = itemId AndAlso (InStr(ruleZones, "[" & worldType.ToString() & "]", CompareMethod.Binary) > 0 Or InStr(ruleZones, "[all]", CompareMethod.Binary) > 0) Then
                                            ruleText = game.Data.StringListObj(cultureRuleListId).Data(k, 1)
                                            conditionText = game.Data.StringListObj(cultureRuleListId).Data(k, 3)
                                            cultureResult = 1
                                            game.Data.StringListObj(logicVarListId).SetData(0, "ZONEID", 1, zoneId, True)
                                            If conditionText.Length > 0 Then
                                                cultureResult = CheckLogicStringStart(game.Data.StringListObj(logicListId).ID, game.Data.StringListObj(logicVarListId).ID, conditionText, 0, Nothing)
                                            End If
                                            If cultureResult > 0 Then
                                                temp2 = CheckLogicStringStart(game.Data.StringListObj(logicListId).ID, game.Data.StringListObj(logicVarListId).ID, ruleText, 0, Nothing)
                                                temp2 = CInt(temp2 * RandyNumber.Next(50, 150) / 100)
                                                colonyGroups.AddWeight(itemId, temp2, 0, 0, 0, 0, 0, True, False, False)
                                            End If
                                        End If
                                    Next
                                End If
                            Next
                            ' The same setting 101/102 overrides apply here; under setting 101
                            ' minors are offered 106, 105 and 108.
                            If setting101 = 1 And setting102 = 0 Then
                                clanSlot2 = colonyGroups.FindNr(110, -1, -1, -1, -1, -1)
                                colonyGroups = New SimpleList
                                If regimeClass = 1 And i < playerCount Then
                                    If regimeClass = 1 Then
                                        colonyGroups.Add(1, RandyNumber.Next(10, 40), 0, 0, 0, 0, 0, True, False)
                                    End If
                                ElseIf regimeClass = 1 Then
                                    colonyGroups.Add(3, RandyNumber.Next(10, 40), 0, 0, 0, 0, 0, True, False)
                                End If
                                If regimeClass = 2 Then
                                    colonyGroups.Add(106, RandyNumber.Next(10, 80), 0, 0, 0, 0, 0, True, False)
                                End If
                                If regimeClass = 2 Then
                                    colonyGroups.Add(105, RandyNumber.Next(10, 40), 0, 0, 0, 0, 0, True, False)
                                End If
                                If regimeClass = 2 Then
                                    colonyGroups.Add(108, RandyNumber.Next(10, 40), 0, 0, 0, 0, 0, True, False)
                                End If
                            ElseIf setting102 = 1 And setting101 = 0 Then
                                If regimeClass = 1 And i >= playerCount Then
                                    colonyGroups.Add(2, RandyNumber.Next(10, 40), 0, 0, 0, 0, 0, True, False)
                                End If
                                If regimeClass = 2 Then
                                    colonyGroups.Add(101, RandyNumber.Next(10, 40), 0, 0, 0, 0, 0, True, False)
                                End If
                                If regimeClass = 1 And colonyGroups.Counter > 0 Then
                                    colonyGroups.Remove(3)
                                End If
                                If regimeClass = 2 And colonyGroups.Counter > 0 Then
                                    colonyGroups.Remove(102)
                                End If
                            End If
                            ' For minors, when a colony culture is configured, forced colony zones
                            ' add it with weight 60 to 160. Other zones add it on a draw below 40
                            ' that falls under colonyChance, weighted at colonyChance percent of
                            ' the list's total and at least colonyChance. A total of 300 at chance
                            ' 10 adds weight 30.
                            If colonyCulture > 0 AndAlso regimeClass = 2 Then
                                If forcedColonyZones.FindNr(zoneId, -1, -1, -1, -1, -1) > -1 Then
                                    colonyGroups.Add(colonyCulture, RandyNumber.Next(60, 160), 0, 0, 0, 0, 0, True, False)
                                ElseIf RandyNumber.Next(0, 40) < colonyChance Then
                                    totalColonyWeight = 0
                                    For weightIdx = 0 To colonyGroups.Counter
                                        totalColonyWeight += colonyGroups.Weight(weightIdx)
                                    Next
                                    totalColonyWeight = CInt(totalColonyWeight * colonyChance / 100)
                                    If totalColonyWeight < colonyChance Then
                                        totalColonyWeight = colonyChance
                                    End If
                                    colonyGroups.Add(colonyCulture, totalColonyWeight, 0, 0, 0, 0, 0, True, False)
                                End If
                            End If
                            ' Any available group creates a new regime named "<zone> Territory",
                            ' which replaces the previous owner in zoneRegime. Culture, language
                            ' and graphics are drawn as for regimes, and the people name is the
                            ' zone name with trailing vowels stripped plus the demonym ending.
                            If colonyGroups.Counter > -1 Then
                                game.Data.AddRegime(True, True)
                                temp1 = game.Data.RegimeCounter
                                zoneRegime(zoneId) = temp1
                                regimeId = game.Data.RegimeObj(temp1).id
                                regimeNr = temp1
                                game.Data.RegimeObj(temp1).Name = zoneName & " Territory"
                                game.Data.RegimeObj(temp1).ReplaceBannerSprite("shadow/regime_banners/full.png")
                                game.Data.RegimeObj(temp1).ReplaceRoundelSprite("shadow/regime_roundels/full.png")
                                flag = RandyNumber.Next(0, 100)
                                If flag < 25 Then
                                    game.Data.RegimeObj(temp1).ReplaceBannerSprite2("shadow/regime_banners/partial1.png")
                                    game.Data.RegimeObj(temp1).ReplaceRoundelSprite2("shadow/regime_roundels/partial1.png")
                                ElseIf flag < 50 Then
                                    game.Data.RegimeObj(temp1).ReplaceBannerSprite2("shadow/regime_banners/partial2.png")
                                    game.Data.RegimeObj(temp1).ReplaceRoundelSprite2("shadow/regime_roundels/partial2.png")
                                ElseIf flag < 75 Then
                                    game.Data.RegimeObj(temp1).ReplaceBannerSprite2("shadow/regime_banners/partial3.png")
                                    game.Data.RegimeObj(temp1).ReplaceRoundelSprite2("shadow/regime_roundels/partial3.png")
                                End If
                                colonyGroups.ReverseSort()
                                cultureGroup = colonyGroups.GetRandomIdbasedOnWeight()
                                colonyLangText = game.Data.StringListObj(cultureGroupListId).GetData(0, cultureGroup, 3)
                                colonyLangs = colonyLangText.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
                                colonyLangPick = RandyNumber.Next(0, colonyLangs.GetUpperBound(0) + 1)
                                languageNr = CInt(Val(colonyLangs(colonyLangPick)))
                                If languageNr < 1 Then languageNr = 1
                                colonyGfx = New SimpleList
                                For j = 0 To game.Data.StringListObj(gfxSetListId).Length
                                    itemId = CInt(Val(game.Data.StringListObj(gfxSetListId).Data(j, 0)))
                                    flag = CInt(Val(game.Data.StringListObj(gfxSetListId).Data(j, 1)))
                                    If flag = cultureGroup Then
                                        colonyGfx.Add(itemId, 1, 0, 0, 0, 0, 0, True, False)
                                    End If
                                Next
                                If colonyGfx.Counter > -1 Then
                                    cultureResult = colonyGfx.GetRandomIdbasedOnWeight()
                                    gfxSet = cultureResult
                                    colonyPeopleName = zoneName
                                    Do While Right(colonyPeopleName, 1) = "u" Or Right(colonyPeopleName, 1) = "a" Or Right(colonyPeopleName, 1) = "e" Or Right(colonyPeopleName, 1) = "i" Or Right(colonyPeopleName, 1) = "u" Or Right(colonyPeopleName, 1) = "o"
                                        colonyPeopleName = Left(colonyPeopleName, colonyPeopleName.Length - 1)
                                    Loop
                                    colonyPeopleName &= LCase(Helper_GetLinguisticsName("SE_Linguistic", 34, languageNr, 0, 0, 0, landscapeList))
                                    cultureNr = Helper_AddCulture(cultureGroup, gfxSet, zoneId, colonyPeopleName, languageNr, True)
                                    colonyCultureType = CInt(Val(game.Data.StringListObj(cultureListId).GetData(0, cultureNr, 6)))
                                    ' Colony militia defaults to 20-70 men and no equipment.
                                    ' Groups 105 and 108 use small counts based on difficulty, and
                                    ' group 104 equips every man. Culture type 8 adds 24 + 24 x
                                    ' difficulty equipment (264 at 10). Group 108 with no culture
                                    ' type gets -2, which is later written as 0.
                                    militiaMan = 20 + RandyNumber.Next(0, 50)
                                    militiaEquip = 0
                                    If cultureGroup = 105 Then
                                        militiaMan = CInt(difficulty / 5) + RandyNumber.Next(2, 4)
                                    End If
                                    If cultureGroup = 108 Then
                                        militiaMan = 4 + CInt(difficulty / 10) + RandyNumber.Next(1, 10)
                                    End If
                                    If cultureGroup = 104 Then
                                        militiaEquip = militiaMan
                                    End If
                                    If colonyCultureType = 8 Then
                                        militiaEquip += 24 + difficulty * 24
                                    End If
                                    If cultureGroup = 108 And colonyCultureType < 1 Then
                                        militiaEquip = -2
                                    End If
                                    ' Setting 110 doubles the men and sets equipment to (equipment
                                    ' + 8) x 2. Groups 121 to 126 replace both with
                                    ' difficulty-based values and roll alienTech; each later
                                    ' success overwrites the last, so the result is the highest
                                    ' level whose roll succeeded. alienTech and alienMinor are
                                    ' stored as regime variables keyed by regime ID.
                                    If setting110 = 1 Then
                                        militiaMan *= 2
                                        militiaEquip += 8
                                        militiaEquip *= 2
                                    End If
                                    If cultureGroup >= 121 And cultureGroup <= 126 Then
                                        alienTech = 0
                                        militiaMan = CInt(difficulty * 1.5) + RandyNumber.Next(20, 40)
                                        militiaEquip = CInt(difficulty * 0.8) + RandyNumber.Next(6, 12)
                                        If difficulty < 10 Then
                                            If RandyNumber.Next(0, 100) < 40 Then alienTech = 1
                                        ElseIf difficulty = 10 Then
                                            If RandyNumber.Next(0, 100) < 40 Then alienTech = 1
                                            If RandyNumber.Next(0, 100) < 35 Then alienTech = 2
                                        ElseIf difficulty >= 20 Then
                                            If RandyNumber.Next(0, 100) < 66 Then alienTech = 1
                                            If RandyNumber.Next(0, 100) < 50 Then alienTech = 2
                                            If RandyNumber.Next(0, 100) < 35 Then alienTech = 3
                                        End If
                                        game.Data.StringListObj(regimeVarListId).SetData2(0, regimeId, 1, "alienTech", 2, alienTech, True)
                                        game.Data.StringListObj(regimeVarListId).SetData2(0, regimeId, 1, "alienMinor", 2, 1, True)
                                    End If
                                End If
                                ' pop and basePop are zeroed before the final population rules
                                ' below.
                                basePop = 0
                                pop = 0
                            End If
                        End If
                    End If

                    ' AI and sleep flags are set again here because temp1 may now be a colony
                    ' regime created just above.
                    If i > playerCount - 1 Then
                        game.Data.RegimeObj(temp1).AI = True
                    End If
                    If i > majorRegimes Then
                        game.Data.RegimeObj(temp1).Sleep = True
                    End If
                    ' Colours are drawn only for a regime's first zone and redrawn until they
                    ' differ enough. work3 is the minimum summed channel difference, and work5 the
                    ' largest single-channel difference below which the summed test applies:
                    ' 150/90 for class 1 and 120/70 for others.
                    colorRetry = True
                    flag = 0
                    work3 = 150
                    work5 = 90
                    If regimeClass > 1 Then
                        work3 = 120
                        work5 = 70
                    End If
                    If zoneCounter = 1 Then
                        Do While colorRetry
                            flag += 1
                            colorRetry = False
                            ' Secondary colours are dark (50-165), tertiary colours near white,
                            ' and the main colour mid-range. One of six random tilts then raises
                            ' one channel by 50 and sets another 70 lower, clamped to 0-255.
                            game.Data.RegimeObj(temp1).Red2 = RandyNumber.Next(50, 165)
                            game.Data.RegimeObj(temp1).Green2 = RandyNumber.Next(50, 165)
                            game.Data.RegimeObj(temp1).Blue2 = RandyNumber.Next(50, 165)
                            game.Data.RegimeObj(temp1).Red3 = RandyNumber.Next(245, 255)
                            game.Data.RegimeObj(temp1).Green3 = RandyNumber.Next(240, 255)
                            game.Data.RegimeObj(temp1).Blue3 = RandyNumber.Next(235, 255)
                            game.Data.RegimeObj(temp1).Red = RandyNumber.Next(100, 225)
                            game.Data.RegimeObj(temp1).Green = RandyNumber.Next(100, 225)
                            game.Data.RegimeObj(temp1).Blue = RandyNumber.Next(100, 225)
                            work4 = RandyNumber.Next(0, 100)
                            If work4 < 16 Then
                                game.Data.RegimeObj(temp1).Red = Math.Min(255, game.Data.RegimeObj(temp1).Red + 50)
                                game.Data.RegimeObj(temp1).Blue = Math.Max(0, game.Data.RegimeObj(temp1).Blue - 70)
                            ElseIf work4 < 33 Then
                                game.Data.RegimeObj(temp1).Green = Math.Min(255, game.Data.RegimeObj(temp1).Green + 50)
                                game.Data.RegimeObj(temp1).Red = Math.Max(0, game.Data.RegimeObj(temp1).Blue - 70)
                            ElseIf work4 < 50 Then
                                game.Data.RegimeObj(temp1).Green = Math.Min(255, game.Data.RegimeObj(temp1).Blue + 50)
                                game.Data.RegimeObj(temp1).Blue = Math.Max(0, game.Data.RegimeObj(temp1).Red - 70)
                            ElseIf work4 < 66 Then
                                game.Data.RegimeObj(temp1).Red = Math.Min(255, game.Data.RegimeObj(temp1).Red + 50)
                                game.Data.RegimeObj(temp1).Blue = Math.Max(0, game.Data.RegimeObj(temp1).Green - 70)
                            ElseIf work4 < 83 Then
                                game.Data.RegimeObj(temp1).Green = Math.Min(255, game.Data.RegimeObj(temp1).Green + 50)
                                game.Data.RegimeObj(temp1).Red = Math.Max(0, game.Data.RegimeObj(temp1).Red - 70)
                            Else
                                game.Data.RegimeObj(temp1).Green = Math.Min(255, game.Data.RegimeObj(temp1).Blue + 50)
                                game.Data.RegimeObj(temp1).Blue = Math.Max(0, game.Data.RegimeObj(temp1).Green - 70)
                            End If
                            ' A second roll tones the main colour. A third of the time the weaker
                            ' channels move halfway to the strongest; another third blends halfway
                            ' with 0.14R + 0.7G + 0.1B; the rest blend halfway toward (200, 150,
                            ' 100) or (200, 200, 0).
                            work4 = RandyNumber.Next(0, 100)
                            If work4 < 33 Then
                                If game.Data.RegimeObj(temp1).Red >= game.Data.RegimeObj(temp1).Green And game.Data.RegimeObj(temp1).Red >= game.Data.RegimeObj(temp1).Blue Then
                                    game.Data.RegimeObj(temp1).Blue += CInt((game.Data.RegimeObj(temp1).Red - game.Data.RegimeObj(temp1).Blue) / 2)
                                    game.Data.RegimeObj(temp1).Green += CInt((game.Data.RegimeObj(temp1).Red - game.Data.RegimeObj(temp1).Green) / 2)
                                ElseIf game.Data.RegimeObj(temp1).Green >= game.Data.RegimeObj(temp1).Red And game.Data.RegimeObj(temp1).Green >= game.Data.RegimeObj(temp1).Blue Then
                                    game.Data.RegimeObj(temp1).Blue += CInt((game.Data.RegimeObj(temp1).Green - game.Data.RegimeObj(temp1).Blue) / 2)
                                    game.Data.RegimeObj(temp1).Red += CInt((game.Data.RegimeObj(temp1).Green - game.Data.RegimeObj(temp1).Red) / 2)
                                ElseIf game.Data.RegimeObj(temp1).Blue >= game.Data.RegimeObj(temp1).Green And game.Data.RegimeObj(temp1).Blue >= game.Data.RegimeObj(temp1).Red Then
                                    game.Data.RegimeObj(temp1).Red += CInt((game.Data.RegimeObj(temp1).Blue - game.Data.RegimeObj(temp1).Red) / 2)
                                    game.Data.RegimeObj(temp1).Green += CInt((game.Data.RegimeObj(temp1).Blue - game.Data.RegimeObj(temp1).Green) / 2)
                                End If
                            ElseIf work4 < 66 Then
                                temp2 = CInt(game.Data.RegimeObj(temp1).Red * 0.14 + game.Data.RegimeObj(temp1).Green * 0.7 + game.Data.RegimeObj(temp1).Blue * 0.1)
                                game.Data.RegimeObj(temp1).Red = CInt((game.Data.RegimeObj(temp1).Red + temp2) / 2)
                                game.Data.RegimeObj(temp1).Green = CInt((game.Data.RegimeObj(temp1).Green + temp2) / 2)
                                game.Data.RegimeObj(temp1).Blue = CInt((game.Data.RegimeObj(temp1).Blue + temp2) / 2)
                            ElseIf work4 < 85 Then
                                game.Data.RegimeObj(temp1).Red = CInt((game.Data.RegimeObj(temp1).Red + 200) / 2)
                                game.Data.RegimeObj(temp1).Green = CInt((game.Data.RegimeObj(temp1).Green + 150) / 2)
                                game.Data.RegimeObj(temp1).Blue = CInt((game.Data.RegimeObj(temp1).Blue + 100) / 2)
                            Else
                                game.Data.RegimeObj(temp1).Red = CInt((game.Data.RegimeObj(temp1).Red + 200) / 2)
                                game.Data.RegimeObj(temp1).Green = CInt((game.Data.RegimeObj(temp1).Green + 200) / 2)
                                game.Data.RegimeObj(temp1).Blue = CInt((game.Data.RegimeObj(temp1).Blue + 0) / 2)
                            End If
                            ' Class-1 colours are pushed away from their average: channels above
                            ' it move toward 255 in proportion, and channels below it toward 0.
                            ' For example (200, 120, 100) has average 139 and becomes (229, 104,
                            ' 72).
                            If regimeClass = 1 Then
                                temp2 = CInt(game.Data.RegimeObj(temp1).Red * 0.33 + game.Data.RegimeObj(temp1).Green * 0.33 + game.Data.RegimeObj(temp1).Blue * 0.33)
                                If temp2 < game.Data.RegimeObj(temp1).Red Then
                                    game.Data.RegimeObj(temp1).Red += CInt((255 - game.Data.RegimeObj(temp1).Red) * ((game.Data.RegimeObj(temp1).Red - temp2) / (256 - temp2)))
                                Else
                                    game.Data.RegimeObj(temp1).Red -= CInt(game.Data.RegimeObj(temp1).Red * ((temp2 - game.Data.RegimeObj(temp1).Red) / temp2))
                                End If
                                If temp2 < game.Data.RegimeObj(temp1).Green Then
                                    game.Data.RegimeObj(temp1).Green += CInt((255 - game.Data.RegimeObj(temp1).Green) * ((game.Data.RegimeObj(temp1).Green - temp2) / (256 - temp2)))
                                Else
                                    game.Data.RegimeObj(temp1).Green -= CInt(game.Data.RegimeObj(temp1).Green * ((temp2 - game.Data.RegimeObj(temp1).Green) / temp2))
                                End If
                                If temp2 < game.Data.RegimeObj(temp1).Blue Then
                                    game.Data.RegimeObj(temp1).Blue += CInt((255 - game.Data.RegimeObj(temp1).Blue) * ((game.Data.RegimeObj(temp1).Blue - temp2) / (256 - temp2)))
                                Else
                                    game.Data.RegimeObj(temp1).Blue -= CInt(game.Data.RegimeObj(temp1).Blue * ((temp2 - game.Data.RegimeObj(temp1).Blue) / temp2))
                                End If
                            End If
                            ' Floors from the name parts apply last. A main colour within a summed
                            ' difference of 150 from the secondary colour forces a retry.
                            If game.Data.RegimeObj(temp1).Red < redMin Then game.Data.RegimeObj(temp1).Red = redMin
                            If game.Data.RegimeObj(temp1).Green < greenMin Then game.Data.RegimeObj(temp1).Green = greenMin
                            If game.Data.RegimeObj(temp1).Blue < blueMin Then game.Data.RegimeObj(temp1).Blue = blueMin
                            work1 = 0
                            work1 += Math.Abs(game.Data.RegimeObj(temp1).Red - game.Data.RegimeObj(temp1).Red2)
                            work1 += Math.Abs(game.Data.RegimeObj(temp1).Green - game.Data.RegimeObj(temp1).Green2)
                            work1 += Math.Abs(game.Data.RegimeObj(temp1).Blue - game.Data.RegimeObj(temp1).Blue2)
                            If work1 < 150 Then
                                colorRetry = True
                            End If
                            ' Class-1 regimes are checked against every earlier regime, and others
                            ' against regimes numbered up to majorRegimes, with the full
                            ' thresholds. Remaining earlier regimes use half thresholds. The
                            ' summed difference is halved for each non-AI side, so a player's
                            ' colour needs about twice the distance.
                            For work1 = 1 To game.Data.RegimeCounter
                                If work1 <> temp1 Then
                                    If regimeClass = 1 And work1 < temp1 Or regimeClass > 1 And work1 <= majorRegimes Then
                                        work2 = 0
                                        work2 = Math.Max(work2, Math.Abs(game.Data.RegimeObj(temp1).Red - game.Data.RegimeObj(work1).Red))
                                        work2 = Math.Max(work2, Math.Abs(game.Data.RegimeObj(temp1).Green - game.Data.RegimeObj(work1).Green))
                                        work2 = Math.Max(work2, Math.Abs(game.Data.RegimeObj(temp1).Blue - game.Data.RegimeObj(work1).Blue))
                                        If work2 < work5 Then
                                            work2 = 0
                                            work2 += Math.Abs(game.Data.RegimeObj(temp1).Red - game.Data.RegimeObj(work1).Red)
                                            work2 += Math.Abs(game.Data.RegimeObj(temp1).Green - game.Data.RegimeObj(work1).Green)
                                            work2 += Math.Abs(game.Data.RegimeObj(temp1).Blue - game.Data.RegimeObj(work1).Blue)
                                            If Not game.Data.RegimeObj(temp1).AI Then work2 = CInt(work2 / 2)
                                            If Not game.Data.RegimeObj(work1).AI Then work2 = CInt(work2 / 2)
                                            If work2 < work3 Then colorRetry = True
                                        End If
                                    ElseIf work1 < temp1 Then
                                        work2 = 0
                                        work2 = Math.Max(work2, Math.Abs(game.Data.RegimeObj(temp1).Red - game.Data.RegimeObj(work1).Red))
                                        work2 = Math.Max(work2, Math.Abs(game.Data.RegimeObj(temp1).Green - game.Data.RegimeObj(work1).Green))
                                        work2 = Math.Max(work2, Math.Abs(game.Data.RegimeObj(temp1).Blue - game.Data.RegimeObj(work1).Blue))
                                        If work2 < CInt(work5 / 2) Then
                                            work2 = 0
                                            work2 += Math.Abs(game.Data.RegimeObj(temp1).Red - game.Data.RegimeObj(work1).Red)
                                            work2 += Math.Abs(game.Data.RegimeObj(temp1).Green - game.Data.RegimeObj(work1).Green)
                                            work2 += Math.Abs(game.Data.RegimeObj(temp1).Blue - game.Data.RegimeObj(work1).Blue)
                                            If Not game.Data.RegimeObj(temp1).AI Then work2 = CInt(work2 / 2)
                                            If Not game.Data.RegimeObj(work1).AI Then work2 = CInt(work2 / 2)
                                            If work2 < CInt(work3 / 2) Then colorRetry = True
                                        End If
                                    End If
                                End If
                                ' Once more than nine attempts have been made, both thresholds
                                ' shrink by 10% for each regime compared, so the limits relax
                                ' quickly on a crowded map.
                                If flag > 9 Then
                                    work3 = CInt(work3 * 0.9)
                                    work5 = CInt(work5 * 0.9)
                                End If
                            Next
                        Loop
                        ' Cached counters and colour data of the regime are cleared once its final
                        ' colours are set.
                        game.Data.RegimeObj(temp1).TempCounter = Nothing
                        game.Data.RegimeObj(temp1).TempCounterBig = Nothing
                        game.Data.RegimeObj(temp1).TempCountersmall = Nothing
                        game.Data.RegimeObj(temp1).TempRegimeColor = Nothing
                        game.Data.RegimeObj(temp1).TempRegimeColorBig = Nothing
                        game.Data.RegimeObj(temp1).TempRegimeColorSmall = Nothing
                        ' Each first zone appends one regime row: ID, class, culture, type (0 for
                        ' class 2), name, symbol, adjective, suffix, nation, national and leader
                        ' words, and in column 12 the home zone's location ID. Class-1 words
                        ' shorter than two characters get defaults.
                        game.Data.StringListObj(regimeListId).AddRow(game.Data.StringListObj(regimeListId).Length)
                        row = game.Data.StringListObj(regimeListId).Length
                        If zoneCounter = 1 Then
                            If regimeClass = 1 Then
                                game.Data.StringListObj(regimeListId).Data(row, 0) = game.Data.RegimeObj(temp1).id.ToString()
                                game.Data.StringListObj(regimeListId).Data(row, 1) = regimeClass.ToString()
                                game.Data.StringListObj(regimeListId).Data(row, 2) = cultureNr.ToString()
                                game.Data.StringListObj(regimeListId).Data(row, 3) = regimeType.ToString()
                                game.Data.StringListObj(regimeListId).Data(row, 4) = game.Data.RegimeObj(temp1).Name
                                game.Data.StringListObj(regimeListId).Data(row, 5) = symbolNr.ToString()
                                game.Data.StringListObj(regimeListId).Data(row, 6) = nameAdjective
                                game.Data.StringListObj(regimeListId).Data(row, 7) = nameSuffix
                                If leaderWord.Length < 2 Then leaderWord = "Leader"
                                If nationWord.Length < 2 Then nationWord = "Nation"
                                If nationalWord.Length < 2 Then nationalWord = "national"
                                game.Data.StringListObj(regimeListId).Data(row, 8) = nationWord
                                game.Data.StringListObj(regimeListId).Data(row, 9) = nationalWord
                                game.Data.StringListObj(regimeListId).Data(row, 10) = leaderWord
                                game.Data.StringListObj(regimeListId).Data(row, 12) = game.Data.StringListObj(zoneListId).GetData(0, zoneId, 6)
                            Else
                                game.Data.StringListObj(regimeListId).Data(row, 0) = game.Data.RegimeObj(temp1).id.ToString()
                                game.Data.StringListObj(regimeListId).Data(row, 1) = regimeClass.ToString()
                                game.Data.StringListObj(regimeListId).Data(row, 2) = cultureNr.ToString()
                                game.Data.StringListObj(regimeListId).Data(row, 3) = "0"
                                game.Data.StringListObj(regimeListId).Data(row, 4) = game.Data.RegimeObj(temp1).Name
                                game.Data.StringListObj(regimeListId).Data(row, 5) = symbolNr.ToString()
                                game.Data.StringListObj(regimeListId).Data(row, 6) = nameAdjective
                                game.Data.StringListObj(regimeListId).Data(row, 7) = nameSuffix
                                game.Data.StringListObj(regimeListId).Data(row, 8) = nationWord
                                game.Data.StringListObj(regimeListId).Data(row, 9) = nationalWord
                                If leaderWord.Length < 1 Then leaderWord = "Leader"
                                game.Data.StringListObj(regimeListId).Data(row, 10) = leaderWord
                                game.Data.StringListObj(regimeListId).Data(row, 12) = game.Data.StringListObj(zoneListId).GetData(0, zoneId, 6)
                            End If
                        End If
                    End If

                    ' Zone column 9 records the culture. Neutral minors end with no population;
                    ' every other zone gets at least 100 and at least basePop.
                    game.Data.StringListObj(zoneListId).SetData(0, zoneId, 9, cultureNr, False)
                    If regimeClass = 2 And regimeType = 999 Then
                        pop = 0
                        basePop = 0
                    Else
                        pop = Math.Max(Math.Max(100, basePop), pop)
                    End If
                    ' Free folk are 10 to 100 in zones without population, and otherwise 1 to 2
                    ' times pop, with more added under setting 110. zonePeople keeps free folk
                    ' plus population for zone IDs below 9999, and perk placement reads it.
                    freeFolk = 0
                    If pop < 1 Then
                        freeFolk = RandyNumber.Next(10, 100)
                    Else
                        freeFolk = CInt(pop * RandyNumber.Next(100, 200) / 100)
                    End If
                    If setting110 = 1 Then
                        freeFolk += RandyNumber.Next(100, 200)
                        freeFolk += CInt(pop * RandyNumber.Next(100, 200) / 100)
                    End If
                    ' Column 7 takes the final name, and column 8 the owner's regime ID, which the
                    ' road and perk steps read as ownership.
                    game.Data.StringListObj(zoneListId).SetData(0, zoneId, 7, zoneName, False)
                    game.Data.StringListObj(zoneListId).SetData(0, zoneId, 8, regimeId, False)
                    game.Data.StringListObj(zoneVarListId).AddRow(game.Data.StringListObj(zoneVarListId).Length)
                    game.Data.StringListObj(zoneVarListId).Data(game.Data.StringListObj(zoneVarListId).Length, 0) = zoneId.ToString()
                    game.Data.StringListObj(zoneVarListId).Data(game.Data.StringListObj(zoneVarListId).Length, 1) = "pop"
                    game.Data.StringListObj(zoneVarListId).Data(game.Data.StringListObj(zoneVarListId).Length, 2) = pop.ToString()
                    game.Data.StringListObj(zoneVarListId).AddRow(game.Data.StringListObj(zoneVarListId).Length)
                    game.Data.StringListObj(zoneVarListId).Data(game.Data.StringListObj(zoneVarListId).Length, 0) = zoneId.ToString()
                    game.Data.StringListObj(zoneVarListId).Data(game.Data.StringListObj(zoneVarListId).Length, 1) = "freeFolk"
                    game.Data.StringListObj(zoneVarListId).Data(game.Data.StringListObj(zoneVarListId).Length, 2) = (freeFolk + extraFreeFolk).ToString()
                    If zoneId > 0 And zoneId < 9999 Then
                        zonePeople(zoneId) = freeFolk + extraFreeFolk + pop
                    End If
                    game.Data.StringListObj(zoneVarListId).AddRow(game.Data.StringListObj(zoneVarListId).Length)
                    game.Data.StringListObj(zoneVarListId).Data(game.Data.StringListObj(zoneVarListId).Length, 0) = zoneId.ToString()
                    game.Data.StringListObj(zoneVarListId).Data(game.Data.StringListObj(zoneVarListId).Length, 1) = "rad"
                    game.Data.StringListObj(zoneVarListId).Data(game.Data.StringListObj(zoneVarListId).Length, 2) = game.Data.StringListObj(zoneListId).GetData(0, zoneId, 5)
                    game.Data.StringListObj(zoneVarListId).AddRow(game.Data.StringListObj(zoneVarListId).Length)
                    game.Data.StringListObj(zoneVarListId).Data(game.Data.StringListObj(zoneVarListId).Length, 0) = zoneId.ToString()
                    game.Data.StringListObj(zoneVarListId).Data(game.Data.StringListObj(zoneVarListId).Length, 1) = "city"
                    ' City size grows with population. 250, 500, 1000, 2000, 3250 and 5500 are the
                    ' thresholds for sizes 2 to 7, so 600 people give size 3.
                    If pop > 0 Then
                        temp1 = 1
                        If pop >= 5500 Then
                            temp1 = 7
                        ElseIf pop >= 3250 Then
                            temp1 = 6
                        ElseIf pop >= 2000 Then
                            temp1 = 5
                        ElseIf pop >= 1000 Then
                            temp1 = 4
                        ElseIf pop >= 500 Then
                            temp1 = 3
                        ElseIf pop >= 250 Then
                            temp1 = 2
                        End If
                        game.Data.StringListObj(zoneVarListId).Data(game.Data.StringListObj(zoneVarListId).Length, 2) = temp1.ToString()
                    Else
                        game.Data.StringListObj(zoneVarListId).Data(game.Data.StringListObj(zoneVarListId).Length, 2) = "0"
                    End If
                    ' Class-1 zones get fixed morale values and militia derived from population: 5
                    ' + pop / 25 men and 5 + pop / 45 equipment, so 500 people give 25 and 16.
                    If regimeClass = 1 Then
                        game.Data.StringListObj(zoneVarListId).AddRow(game.Data.StringListObj(zoneVarListId).Length)
                        game.Data.StringListObj(zoneVarListId).Data(game.Data.StringListObj(zoneVarListId).Length, 0) = zoneId.ToString()
                        game.Data.StringListObj(zoneVarListId).Data(game.Data.StringListObj(zoneVarListId).Length, 1) = "popHapiness"
                        game.Data.StringListObj(zoneVarListId).Data(game.Data.StringListObj(zoneVarListId).Length, 2) = "80"
                        game.Data.StringListObj(zoneVarListId).AddRow(game.Data.StringListObj(zoneVarListId).Length)
                        game.Data.StringListObj(zoneVarListId).Data(game.Data.StringListObj(zoneVarListId).Length, 0) = zoneId.ToString()
                        game.Data.StringListObj(zoneVarListId).Data(game.Data.StringListObj(zoneVarListId).Length, 1) = "popLoyalty"
                        game.Data.StringListObj(zoneVarListId).Data(game.Data.StringListObj(zoneVarListId).Length, 2) = "80"
                        game.Data.StringListObj(zoneVarListId).AddRow(game.Data.StringListObj(zoneVarListId).Length)
                        game.Data.StringListObj(zoneVarListId).Data(game.Data.StringListObj(zoneVarListId).Length, 0) = zoneId.ToString()
                        game.Data.StringListObj(zoneVarListId).Data(game.Data.StringListObj(zoneVarListId).Length, 1) = "militancy"
                        game.Data.StringListObj(zoneVarListId).Data(game.Data.StringListObj(zoneVarListId).Length, 2) = "100"
                        game.Data.StringListObj(zoneVarListId).AddRow(game.Data.StringListObj(zoneVarListId).Length)
                        game.Data.StringListObj(zoneVarListId).Data(game.Data.StringListObj(zoneVarListId).Length, 0) = zoneId.ToString()
                        game.Data.StringListObj(zoneVarListId).Data(game.Data.StringListObj(zoneVarListId).Length, 1) = "militiaManpower"
                        temp1 = CInt(5 + pop / 25)
                        game.Data.StringListObj(zoneVarListId).Data(game.Data.StringListObj(zoneVarListId).Length, 2) = temp1.ToString()
                        game.Data.StringListObj(zoneVarListId).AddRow(game.Data.StringListObj(zoneVarListId).Length)
                        game.Data.StringListObj(zoneVarListId).Data(game.Data.StringListObj(zoneVarListId).Length, 0) = zoneId.ToString()
                        game.Data.StringListObj(zoneVarListId).Data(game.Data.StringListObj(zoneVarListId).Length, 1) = "militiaEquipment"
                        temp1 = CInt(5 + pop / 45)
                        game.Data.StringListObj(zoneVarListId).Data(game.Data.StringListObj(zoneVarListId).Length, 2) = temp1.ToString()
                        game.Data.StringListObj(zoneVarListId).AddRow(game.Data.StringListObj(zoneVarListId).Length)
                        game.Data.StringListObj(zoneVarListId).Data(game.Data.StringListObj(zoneVarListId).Length, 0) = zoneId.ToString()
                        game.Data.StringListObj(zoneVarListId).Data(game.Data.StringListObj(zoneVarListId).Length, 1) = "popCredits"
                        game.Data.StringListObj(zoneVarListId).Data(game.Data.StringListObj(zoneVarListId).Length, 2) = "100"
                    ElseIf regimeClass = 2 And cultureNr > 0 Then
                        game.Data.StringListObj(zoneVarListId).AddRow(game.Data.StringListObj(zoneVarListId).Length)
                        game.Data.StringListObj(zoneVarListId).Data(game.Data.StringListObj(zoneVarListId).Length, 0) = zoneId.ToString()
                        game.Data.StringListObj(zoneVarListId).Data(game.Data.StringListObj(zoneVarListId).Length, 1) = "popHapiness"
                        game.Data.StringListObj(zoneVarListId).Data(game.Data.StringListObj(zoneVarListId).Length, 2) = "80"
                        game.Data.StringListObj(zoneVarListId).AddRow(game.Data.StringListObj(zoneVarListId).Length)
                        game.Data.StringListObj(zoneVarListId).Data(game.Data.StringListObj(zoneVarListId).Length, 0) = zoneId.ToString()
                        game.Data.StringListObj(zoneVarListId).Data(game.Data.StringListObj(zoneVarListId).Length, 1) = "popLoyalty"
                        game.Data.StringListObj(zoneVarListId).Data(game.Data.StringListObj(zoneVarListId).Length, 2) = "80"
                        game.Data.StringListObj(zoneVarListId).AddRow(game.Data.StringListObj(zoneVarListId).Length)
                        game.Data.StringListObj(zoneVarListId).Data(game.Data.StringListObj(zoneVarListId).Length, 0) = zoneId.ToString()
                        game.Data.StringListObj(zoneVarListId).Data(game.Data.StringListObj(zoneVarListId).Length, 1) = "militiaManpower"
                        otherValue = CInt(40 + basePop / 14)
                        If setting110 = 1 Then otherValue *= 2
                        If difficulty = 0 Then otherValue = CInt(otherValue / 2)
                        If otherValue < 40 Then otherValue = 40
                        If militiaMan > 0 Then otherValue = militiaMan
                        If militiaMan = -2 Then otherValue = 0
                        game.Data.StringListObj(zoneVarListId).Data(game.Data.StringListObj(zoneVarListId).Length, 2) = otherValue.ToString()
                        game.Data.StringListObj(zoneVarListId).AddRow(game.Data.StringListObj(zoneVarListId).Length)
                        game.Data.StringListObj(zoneVarListId).Data(game.Data.StringListObj(zoneVarListId).Length, 0) = zoneId.ToString()
                        game.Data.StringListObj(zoneVarListId).Data(game.Data.StringListObj(zoneVarListId).Length, 1) = "militiaEquipment"
                        otherValue = CInt(10 + basePop / 30)
                        If otherValue < 10 Then otherValue = 10
                        If setting110 = 1 Then otherValue *= 2
                        If difficulty = 0 Then otherValue = CInt(otherValue / 2)
                        If militiaEquip = -2 Then otherValue = 0
                        If militiaEquip > 0 Then otherValue = militiaEquip
                        game.Data.StringListObj(zoneVarListId).Data(game.Data.StringListObj(zoneVarListId).Length, 2) = otherValue.ToString()
                    End If
                    ' Zones taken as extra zones are removed from candidates so they never become
                    ' a candidate of their own. They always sit after index i, so entries up to i
                    ' keep their positions.
                    If zoneCounter > 1 Then
                        neighbourId = candidates.FindNr(zoneId, -1, -1, -1, -1, -1)
                        candidates.RemoveNr(neighbourId)
                    End If
                Next
            End If
        Next

        ' Hex ownership follows zoneRegime. Land outside any zone goes to neutral regime 1, and
        ' sea outside zones keeps its owner.
        For x = 0 To maxX
            For y = 0 To maxY
                temp1 = zones.Value(x, y)
                If temp1 > 0 Then
                    If zoneRegime(temp1) > -1 Then
                        game.Data.MapObj(0).HexObj(x, y).Regime = zoneRegime(temp1)
                    End If
                ElseIf Not game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(x, y).LandscapeType).IsSea Then
                    game.Data.MapObj(0).HexObj(x, y).Regime = 1
                End If
            Next
        Next

        ' All six road sides of every hex are cleared to -1 before roads are laid.
        For x = 0 To maxX
            For y = 0 To maxY
                For idx = 0 To 5
                    game.Data.MapObj(0).HexObj(x, y).RoadType(idx) = -1
                Next
            Next
        Next

        ' Each zone with a location, or a culture-type-8 zone with a centre, is a road origin.
        ' CheckLocationSlot turns the stored location ID into a LocObj index, with -1 meaning
        ' none.
        roadType = 0
        For i = 0 To game.Data.StringListObj(zoneListId).Length
            zoneId = CInt(Val(game.Data.StringListObj(zoneListId).Data(i, 0)))
            ' zoneOwner is the zone's owner ID from column 8; comparing it with a linked zone's
            ' column 8 decides which road pass links them.
            locNr = CInt(Val(game.Data.StringListObj(zoneListId).Data(i, 6)))
            zoneOwner = CInt(Val(game.Data.StringListObj(zoneListId).Data(i, 8)))
            locNr = CheckLocationSlot(locNr, 0, 0, 0)
            x = -1
            y = -1
            zoneCultureType = 0
            cultureOfZone = CInt(Val(game.Data.StringListObj(zoneListId).GetData(0, zoneId, 9)))
            If cultureOfZone > 0 And regimeClass = 2 Then
                zoneCultureType = CInt(Val(game.Data.StringListObj(cultureListId).GetData(0, cultureOfZone, 6)))
            End If
            If locNr > -1 Then
                x = game.Data.LocObj(locNr).X
                y = game.Data.LocObj(locNr).Y
            ElseIf zoneCultureType = 8 Then
                x = CInt(Val(game.Data.StringListObj(zoneListId).Data(i, 10)))
                y = CInt(Val(game.Data.StringListObj(zoneListId).Data(i, 11)))
                If x = 0 And y = 0 Then
                    x = CInt(Val(game.Data.StringListObj(zoneDataListId).GetData(0, zoneId, 5)))
                    y = CInt(Val(game.Data.StringListObj(zoneDataListId).GetData(0, zoneId, 6)))
                End If
            End If
            startX = x
            startY = y
            If x > -1 Then
                ' tempZoneTest is rebuilt to mark only this zone's hexes before the search from
                ' the start hex. TempValue(0) then holds costs, and TempCameFrom(0) holds the step
                ' back toward the start.
                game.EditObj.tempZoneTest = New Integer(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) {}
                For x = 0 To game.Data.MapObj(0).MapWidth
                    For y = 0 To game.Data.MapObj(0).MapHeight
                        If zones.Value(x, y) = zoneId Then
                            game.EditObj.tempZoneTest(x, y) = 1
                        End If
                    Next
                Next
                x = startX
                y = startY
                regimeNr = game.Data.MapObj(0).HexObj(x, y).Regime
                game.HandyFunctionsObj.MakeMovePrediction2(regimeNr, 9, 0, 1000, x, y, 0, False, False, False, True, True, True, True, False, False, True, False, 0, False, True, False, False, -1, -1, -1, -1, 0, 59, -1, 0, True, False, False, False, False, 0, 1.0F, 0, 0, False, 0, -1)
                ' Each asset hex of the zone with cost 1000 or less is joined to the start by
                ' following TempCameFrom until it leaves the map, setting the road on both sides
                ' of each step. HexFacing gives 1 to 6 and the opposite side is three further on
                ' with wrap, so 5 pairs with 2.
                For j = 0 To game.Data.StringListObj(assetListId).Length
                    temp1 = CInt(Val(game.Data.StringListObj(assetListId).Data(j, 0)))
                    If zoneId = temp1 Then
                        targetX = CInt(Val(game.Data.StringListObj(assetListId).Data(j, 3)))
                        targetY = CInt(Val(game.Data.StringListObj(assetListId).Data(j, 4)))
                        If targetX > -1 And targetY > -1 Then
                            hexCoord.x = targetX
                            hexCoord.y = targetY
                            hexCoord.onmap = True
                            If game.EditObj.TempValue(0).Value(targetX, targetY) <= 1000 Then
                                Do While hexCoord.onmap
                                    prevCoord = hexCoord
                                    hexCoord = game.EditObj.TempCameFrom(0).Value(prevCoord.x, prevCoord.y)
                                    If hexCoord.onmap Then
                                        idx = game.HandyFunctionsObj.HexFacing(prevCoord.x, prevCoord.y, 0, hexCoord.x, hexCoord.y, 0)
                                        oppositeFacing = idx + 3
                                        If oppositeFacing > 6 Then oppositeFacing -= 6
                                        game.Data.MapObj(0).HexObj(prevCoord.x, prevCoord.y).RoadType(idx - 1) = roadType
                                        game.Data.MapObj(0).HexObj(hexCoord.x, hexCoord.y).RoadType(oppositeFacing - 1) = roadType
                                    End If
                                Loop
                                game.HandyFunctionsObj.MakeMovePrediction2(regimeNr, 9, 0, 1000, x, y, 0, False, False, False, True, True, True, True, False, False, True, False, 0, False, True, False, False, -1, -1, -1, -1, 0, 49, -1, 0, True, False, False, False, False, 0, 1.0F, 0, 0, False, 0, -1)
                            End If
                        End If
                    End If
                Next
                ' For links, the mask covers this zone and every zone linked to it in the road
                ' link list; for culture type 8 it also covers the zones linked to those.
                game.EditObj.tempZoneTest = New Integer(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) {}
                For j = 0 To game.Data.StringListObj(roadLinkListId).Length
                    temp1 = CInt(Val(game.Data.StringListObj(roadLinkListId).Data(j, 0)))
                    temp2 = CInt(Val(game.Data.StringListObj(roadLinkListId).Data(j, 1)))
                    temp3 = -1
                    If temp1 = zoneId Then temp3 = temp2
                    If temp2 = zoneId Then temp3 = temp1
                    If temp3 > 0 Then
                        For x = 0 To game.Data.MapObj(0).MapWidth
                            For y = 0 To game.Data.MapObj(0).MapHeight
                                If zones.Value(x, y) = temp3 Or zones.Value(x, y) = zoneId Then
                                    game.EditObj.tempZoneTest(x, y) = 1
                                End If
                            Next
                        Next
                        If zoneCultureType = 8 Then
                            For k = 0 To game.Data.StringListObj(roadLinkListId).Length
                                temp1 = CInt(Val(game.Data.StringListObj(roadLinkListId).Data(k, 0)))
                                temp2 = CInt(Val(game.Data.StringListObj(roadLinkListId).Data(k, 1)))
                                temp4 = -1
                                If temp1 = temp3 Then temp4 = temp2
                                If temp2 = temp3 Then temp4 = temp1
                                If temp4 > 0 Then
                                    For x = 0 To game.Data.MapObj(0).MapWidth
                                        For y = 0 To game.Data.MapObj(0).MapHeight
                                            If zones.Value(x, y) = temp4 Then
                                                game.EditObj.tempZoneTest(x, y) = 1
                                            End If
                                        Next
                                    Next
                                End If
                            Next
                        End If
                    End If
                Next
                ' Pass 1 joins linked zones with the same owner using road type 3, and pass 2
                ' joins those with another owner using type 0. Culture type 8 uses 0, or 1 when
                ' the target has a location. A target is joined only when its cost is 800 or less.
                For roadPass = 1 To 2
                    x = startX
                    y = startY
                    regimeNr = game.Data.MapObj(0).HexObj(x, y).Regime
                    If roadPass = 1 Then
                        game.HandyFunctionsObj.MakeMovePrediction2(regimeNr, 8, 0, 4800, x, y, 0, False, True, False, True, True, True, True, True, False, False, False, 0, False, True, False, False, -1, -1, -1, -1, 0, 49, -1, 0, False, False, False, False, False, 0, 1.0F, 0, 0, False, 0, -1)
                    End If
                    If roadPass = 2 Then
                        game.HandyFunctionsObj.MakeMovePrediction2(regimeNr, 9, 0, 800, x, y, 0, False, False, False, True, True, True, True, True, False, True, False, 0, False, True, False, False, -1, -1, -1, -1, 0, 49, -1, 0, True, False, False, False, False, 0, 1.0F, 0, 0, False, 0, -1)
                    End If
                    connectedZones = New SimpleList
                    For j = 0 To game.Data.StringListObj(roadLinkListId).Length
                        temp1 = CInt(Val(game.Data.StringListObj(roadLinkListId).Data(j, 0)))
                        temp2 = CInt(Val(game.Data.StringListObj(roadLinkListId).Data(j, 1)))
                        temp3 = -1
                        If temp1 = zoneId Then temp3 = temp2
                        If temp2 = zoneId Then temp3 = temp1
                        If temp3 > 0 Then
                            temp6 = CInt(Val(game.Data.StringListObj(zoneListId).GetData(0, temp3, 6)))
                            temp8 = CInt(Val(game.Data.StringListObj(zoneListId).GetData(0, temp3, 8)))
                            targetX = -1
                            targetY = -1
                            If temp6 > 0 Then
                                temp6 = CheckLocationSlot(temp6, 0, 0, 0)
                                targetX = game.Data.LocObj(temp6).X
                                targetY = game.Data.LocObj(temp6).Y
                            ElseIf zoneCultureType = 8 Then
                                targetX = CInt(Val(game.Data.StringListObj(zoneListId).GetData(0, temp3, 10)))
                                targetY = CInt(Val(game.Data.StringListObj(zoneListId).GetData(0, temp3, 11)))
                                If targetX = 0 And targetY = 0 Then
                                    targetX = CInt(Val(game.Data.StringListObj(zoneDataListId).GetData(0, temp3, 5)))
                                    targetY = CInt(Val(game.Data.StringListObj(zoneDataListId).GetData(0, temp3, 6)))
                                End If
                            End If
                            If targetX > -1 And (roadPass = 1 And zoneOwner = temp8 Or roadPass = 2 And Not (zoneOwner = temp8)) Then
                                hexCoord.x = targetX
                                hexCoord.y = targetY
                                hexCoord.onmap = True
                                If startType = 0 Then
                                    roadType = 3
                                    If roadPass = 2 Then roadType = 0
                                ElseIf startType = 1 Then
                                    roadType = 3
                                    If roadPass = 2 Then roadType = 0
                                ElseIf startType = 2 Then
                                    roadType = 3
                                    If roadPass = 2 Then roadType = 0
                                End If
                                If zoneCultureType = 8 Then
                                    roadType = 0
                                    If temp6 > 0 Then roadType = 1
                                End If
                                If game.EditObj.TempValue(0).Value(targetX, targetY) <= 800 Then
                                    connectedZones.AddWeight(temp3, 1, 0, 0, 0, 0, 0, True, False, False)
                                    Do While hexCoord.onmap
                                        prevCoord = hexCoord
                                        hexCoord = game.EditObj.TempCameFrom(0).Value(prevCoord.x, prevCoord.y)
                                        If hexCoord.onmap Then
                                            idx = game.HandyFunctionsObj.HexFacing(prevCoord.x, prevCoord.y, 0, hexCoord.x, hexCoord.y, 0)
                                            oppositeFacing = idx + 3
                                            If oppositeFacing > 6 Then oppositeFacing -= 6
                                            ' Road levels here are only raised, never lowered, so
                                            ' a higher road laid earlier survives later passes.
                                            If game.Data.MapObj(0).HexObj(prevCoord.x, prevCoord.y).RoadType(idx - 1) < roadType Then
                                                game.Data.MapObj(0).HexObj(prevCoord.x, prevCoord.y).RoadType(idx - 1) = roadType
                                            End If
                                            If game.Data.MapObj(0).HexObj(hexCoord.x, hexCoord.y).RoadType(oppositeFacing - 1) < roadType Then
                                                game.Data.MapObj(0).HexObj(hexCoord.x, hexCoord.y).RoadType(oppositeFacing - 1) = roadType
                                            End If
                                        End If
                                    Loop
                                    If roadPass = 1 Then
                                        game.HandyFunctionsObj.MakeMovePrediction2(regimeNr, 11, 0, 800, x, y, 0, False, True, False, True, True, True, True, True, False, False, False, 0, False, True, False, False, -1, -1, -1, -1, 0, 49, -1, 0, True, False, False, False, False, 0, 1.0F, 0, 0, False, 0, -1)
                                    End If
                                    If roadPass = 2 Then
                                        game.HandyFunctionsObj.MakeMovePrediction2(regimeNr, 9, 0, 800, x, y, 0, False, False, False, True, True, True, True, True, False, True, False, 0, False, True, False, False, -1, -1, -1, -1, 0, 49, -1, 0, False, False, False, False, False, 0, 1.0F, 0, 0, False, 0, -1)
                                    End If
                                End If
                            End If
                        End If
                    Next
                Next
            End If
        Next

        ' The zones layer is reloaded from the hex variable, so zones erased from it earlier (sea
        ' zones without navy) are present again for the steps below.
        temp2 = game.Data.FindLibVar("Zones", dataLib)
        For x = 0 To maxX
            For y = 0 To maxY
                zones.Value(x, y) = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(temp2)
            Next
        Next
        ' Location types are set over the whole map rectangle once every location exists.
        Helper_SetLocationTypeForHex(0, 0, maxX, maxY)

        ' Zones whose stored centre is not a location hex inside the zone get a new centre.
        ' zoneSpread marks this zone 0 and everything else 1, including land inside a sea zone.
        ' After the expansion, the best hex scores value x 10, halved on the first and last rows
        ' and cut to 75% on the rows next to them; 4 on row 1 scores 30.
        For i = 0 To game.Data.StringListObj(zoneListId).Length
            zoneSpread = zones.Clone()
            areaZoneId = CInt(Val(game.Data.StringListObj(zoneListId).Data(i, 0)))
            temp2 = CInt(Val(game.Data.StringListObj(zoneListId).Data(i, 1)))
            temp6 = CInt(Val(game.Data.StringListObj(zoneListId).Data(i, 6)))
            storedX = CInt(Val(game.Data.StringListObj(zoneListId).Data(i, 10)))
            storedY = CInt(Val(game.Data.StringListObj(zoneListId).Data(i, 11)))
            hasCenter = False
            If storedX > -1 AndAlso game.Data.MapObj(0).HexObj(storedX, storedY).Location > -1 AndAlso zones.Value(storedX, storedY) = areaZoneId Then
                hasCenter = True
            End If
            If Not hasCenter Then
                isSeaZone = False
                If CInt(Val(game.Data.StringListObj(zoneListId).Data(i, 1))) = 2 Then
                    isSeaZone = True
                End If
                zoneSpread.SetValueXToValueY(0, 9999)
                zoneSpread.SetValueXToValueY(areaZoneId, 0)
                zoneSpread.SetAllValuesHigherThenXTo(0, 1)
                If isSeaZone Then
                    For x = 0 To maxX
                        For y = 0 To maxY
                            If zones.Value(x, y) = areaZoneId AndAlso Not game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(x, y).LandscapeType).IsSea Then
                                zoneSpread.Value(x, y) = 1
                            End If
                        Next
                    Next
                End If
                zoneSpread.ExpandValueWithoutConditions(99, -1)
                candidates = New SimpleList
                For x = 0 To maxX
                    For y = 0 To maxY
                        If zoneSpread.Value(x, y) > 1 Or zones.Value(x, y) = areaZoneId Then
                            temp1 = zoneSpread.Value(x, y) * 10
                            If y = 0 Or y = game.Data.MapObj(0).MapHeight Then
                                temp1 = CInt(temp1 / 2)
                            End If
                            If y = 1 Or y = game.Data.MapObj(0).MapHeight - 1 Then
                                temp1 = CInt(temp1 * 0.75)
                            End If
                            If isSeaZone And Not game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(x, y).LandscapeType).IsSea Then
                                temp1 = 0
                            End If
                            If temp1 > 0 Then
                                candidates.Add(x * 5000 + y, temp1, x, y, 0, 0, 0, True, False)
                            End If
                        End If
                    Next
                Next
                candidates.ReverseSort()
                If candidates.Counter > -1 Then
                    x = candidates.Data1(0)
                    y = candidates.Data2(0)
                    game.Data.StringListObj(zoneListId).Data(i, 10) = x.ToString()
                    game.Data.StringListObj(zoneListId).Data(i, 11) = y.ToString()
                End If
            End If
        Next

        ' Sea zones (type 2) are grouped and named once each; named is indexed by zone-list row.
        named = New Boolean(game.Data.StringListObj(zoneListId).Length + 5000) {}
        bigIslandNamed = False
        islandGroup = 0
        For i = 0 To game.Data.StringListObj(zoneListId).Length
            If CInt(Val(game.Data.StringListObj(zoneListId).Data(i, 1))) = 2 And Not named(i) Then
                ' seaDepth marks land, the first and last rows and every hex of another zone with
                ' 1. After the additive expansion, the zone hex with the highest value becomes the
                ' sea zone's centre.
                seaDepth = New AIMatrix(game.DC2AIObj)
                seaZoneId = CInt(Val(game.Data.StringListObj(zoneListId).Data(i, 0)))
                For x = 0 To game.Data.MapObj(0).MapWidth
                    For y = 0 To game.Data.MapObj(0).MapHeight
                        If Not game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(x, y).LandscapeType).IsSea Then
                            seaDepth.Value(x, y) = 1
                        End If
                        If y = 0 Or y = game.Data.MapObj(0).MapHeight Then
                            seaDepth.Value(x, y) = 1
                        End If
                        If zones.Value(x, y) <> seaZoneId Then
                            seaDepth.Value(x, y) = 1
                        End If
                    Next
                Next
                seaDepth.ExpandAndAddValueForAnyRegime(999, False, 9999, False)
                bestDepth = 0
                For x = 0 To game.Data.MapObj(0).MapWidth
                    For y = 0 To game.Data.MapObj(0).MapHeight
                        If zones.Value(x, y) = seaZoneId AndAlso seaDepth.Value(x, y) > bestDepth Then
                            bestDepth = seaDepth.Value(x, y)
                            bestX = x
                            bestY = y
                        End If
                    Next
                Next
                If bestDepth > 0 Then
                    game.Data.StringListObj(zoneListId).Data(i, 10) = bestX.ToString()
                    game.Data.StringListObj(zoneListId).Data(i, 11) = bestY.ToString()
                End If
                ' Breadth-first walk over linked sea zones starting at row i. Without navy every
                ' linked sea zone joins; with navy only those whose column 16 matches row i's.
                islandZones = 0
                visited = New Boolean(game.Data.StringListObj(zoneListId).Length) {}
                toVisit = New Boolean(game.Data.StringListObj(zoneListId).Length) {}
                toVisit(i) = True
                searching = True
                Do While searching
                    searching = False
                    For j = 0 To game.Data.StringListObj(zoneListId).Length
                        areaZoneId = CInt(Val(game.Data.StringListObj(zoneListId).Data(j, 0)))
                        If Not visited(j) And toVisit(j) And Not named(j) Then
                            sameGroup = False
                            If navy < 1 Then
                                sameGroup = True
                            ElseIf CInt(Val(game.Data.StringListObj(zoneListId).Data(j, 16))) = CInt(Val(game.Data.StringListObj(zoneListId).Data(i, 16))) Then
                                sameGroup = True
                            End If
                            If sameGroup Then
                                islandZones += 1
                                toVisit(j) = False
                                visited(j) = True
                                ' zoneRandom is seeded with zone ID x 100, so rollValue is the
                                ' same for a given zone on every run.
                                zoneRandom = New System.Random(areaZoneId * 100)
                                rollValue = zoneRandom.Next(3, 7)
                                For k = 0 To game.Data.StringListObj(zoneLinkListId).Length
                                    neighbourId = CInt(Val(game.Data.StringListObj(zoneLinkListId).Data(k, 0)))
                                    otherValue = CInt(Val(game.Data.StringListObj(zoneLinkListId).Data(k, 1)))
                                    neighbourFlag = -1
                                    If game.Data.StringListObj(zoneLinkListId).Width >= 2 Then
                                        neighbourFlag = CInt(Val(game.Data.StringListObj(zoneLinkListId).Data(k, 2)))
                                    End If
                                    If areaZoneId = neighbourId Or areaZoneId = otherValue Then
                                        If areaZoneId = neighbourId Then linkedZone = otherValue
                                        If areaZoneId = otherValue Then linkedZone = neighbourId
                                        linkedRow = game.Data.StringListObj(zoneListId).FindRow(0, linkedZone)
                                        If CInt(Val(game.Data.StringListObj(zoneListId).Data(linkedRow, 1))) = 2 AndAlso (Not visited(linkedRow) And Not named(linkedRow)) Then
                                            toVisit(linkedRow) = True
                                            searching = True
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    Next
                Loop
                ' The size needed for the big name starts at 4, is one less under width 120, and
                ' rises by 2 above width 160 and by 4 more above 190. Only the first group to
                ' reach it uses name set 20.
                temp1 = 4
                If game.Data.MapObj(0).MapWidth < 120 Then temp1 -= 1
                If game.Data.MapObj(0).MapWidth > 160 Then temp1 += 2
                If game.Data.MapObj(0).MapWidth > 190 Then temp1 += 4
                If islandZones >= temp1 And Not bigIslandNamed Then
                    bigIslandNamed = True
                    islandName = Helper_GetLinguisticsName(linguisticLib, 20, 0, 0, game.Data.StringListObj(zoneListId).ID, 7, 0)
                ElseIf islandZones >= temp2 Then
                    islandName = Helper_GetLinguisticsName(linguisticLib, 21, 0, 0, game.Data.StringListObj(zoneListId).ID, 7, 0)
                Else
                    islandName = Helper_GetLinguisticsName(linguisticLib, 22, 0, 0, game.Data.StringListObj(zoneListId).ID, 7, 0)
                End If
                temp4 = 0
                If islandZones > 0 Then
                    islandGroup += 1
                End If
                ' A one-zone group gets the plain name. Larger groups get "Name (n)" on every zone
                ' with navy, but only on the first zone without navy. With navy, column 15 stores
                ' the group number.
                For j = 0 To game.Data.StringListObj(zoneListId).Length
                    If visited(j) Then
                        named(j) = True
                        temp4 += 1
                        If islandZones <= 1 Then
                            game.Data.StringListObj(zoneListId).Data(j, 7) = islandName
                        ElseIf temp4 = 1 Or navy > 0 Then
                            game.Data.StringListObj(zoneListId).Data(j, 7) = islandName & " (" & temp4.ToString() & ")"
                        End If
                        If navy > 0 Then
                            game.Data.StringListObj(zoneListId).Data(j, 15) = islandGroup.ToString()
                        End If
                    End If
                Next
            End If
        Next

        ' Hexes with a scavenge value above 999 are set to landscape 33 and record 33 as their
        ' original landscape.
        game.Data.StringListObj(globalVarListId).SetData(0, 16, 2, setting72Text, True)
        temp11 = game.Data.FindLibVar("scavenge", dataLib)
        temp10 = game.Data.FindLibVar("originalLandscape", "SE_Data")
        For x = 0 To maxX
            For y = 0 To maxY
                temp1 = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(temp11)
                If temp1 > 999 Then
                    game.Data.MapObj(0).HexObj(x, y).SetHexLibVarValue(temp10, 33)
                    game.Data.MapObj(0).HexObj(x, y).LandscapeType = 33
                End If
            Next
        Next

        ' Four fixed cultures are added with no home zone, and their numbers are stored in global
        ' rows 37, 38, 39 and 49.
        temp1 = Helper_AddCulture(105, 14, -1, "Robotic", 4, False)
        game.Data.StringListObj(globalVarListId).SetData(0, 37, 2, temp1, False)
        temp1 = Helper_AddCulture(201, 7, -1, "Shadow", 2, False)
        game.Data.StringListObj(globalVarListId).SetData(0, 38, 2, temp1, False)
        temp1 = Helper_AddCulture(202, 16, -1, "Free Folk", 1, False)
        game.Data.StringListObj(globalVarListId).SetData(0, 39, 2, temp1, False)
        temp1 = Helper_AddCulture(109, 13, -1, "Mutant", 1, False)
        game.Data.StringListObj(globalVarListId).SetData(0, 49, 2, temp1, False)

        ' startZones is reread from the global variable, undoing the shrinking done for the
        ' candidate walk. With setting 105 the first AI regime numbered 2 or above is exempt from
        ' the handover below; with setting 110 every AI regime is.
        startZones = CInt(Val(game.Data.StringListObj(globalVarListId).GetData(0, 40, 2)))
        firstAIRegime = -1
        allyRegime = New Boolean(game.Data.RegimeCounter + 9999) {}
        If setting105 = 1 Then
            For i = 2 To game.Data.RegimeCounter
                If game.Data.RegimeObj(i).AI Then
                    firstAIRegime = i
                    Exit For
                End If
            Next
        End If
        If setting110 = 1 Then
            For i = 2 To game.Data.RegimeCounter
                If game.Data.RegimeObj(i).AI Then
                    allyRegime(i) = True
                End If
            Next
        End If
        ' Seeds for redistributing ownership: regime numbers may spread and hexes set to 0 may be
        ' refilled. Non-AI hexes away from their own locations are set to 0 in single-zone games
        ' with start type 0. Hexes of non-exempt AI regimes 2 to 2 + majorRegimes are also set to
        ' 0 at difficulty 10 or less; unowned hexes get 9999.
        regimeSpread = New AIMatrix(game.DC2AIObj)
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                temp1 = game.Data.MapObj(0).HexObj(x, y).Regime
                If temp1 > 0 Then
                    If Not game.Data.RegimeObj(temp1).AI Then
                        If game.HandyFunctionsObj.IsHexNextOnOrNextToFriendlyLoc(x, y, 0) Then
                            regimeSpread.Value(x, y) = 9999
                        ElseIf startZones = 1 And startType < 1 Then
                            regimeSpread.Value(x, y) = 0
                        Else
                            regimeSpread.Value(x, y) = 9999
                        End If
                    ElseIf startZones = 1 And startType < 1 And temp1 >= 2 And temp1 <= 2 + majorRegimes And difficulty <= 10 And Not (temp1 = firstAIRegime Or allyRegime(temp1)) Then
                        If game.HandyFunctionsObj.IsHexNextOnOrNextToFriendlyLoc(x, y, 0) Then
                            regimeSpread.Value(x, y) = 9999
                        Else
                            regimeSpread.Value(x, y) = 0
                        End If
                    Else
                        regimeSpread.Value(x, y) = temp1
                    End If
                Else
                    regimeSpread.Value(x, y) = 9999
                End If
            Next
        Next
        ' After the expansion, any hex holding a value from 1 to 998 that differs from its owner
        ' is handed to that regime.
        regimeSpread.ExpandValueForAnyRegime(999, 998, False)
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                If (regimeSpread.Value(x, y) > 0 And regimeSpread.Value(x, y) < 999) AndAlso game.Data.MapObj(0).HexObj(x, y).Regime <> regimeSpread.Value(x, y) Then
                    game.Data.MapObj(0).HexObj(x, y).Regime = regimeSpread.Value(x, y)
                End If
            Next
        Next

        ' DC2AIObj is created here if it is Nothing, before more layers are built from it.
        If IsNothing(game.DC2AIObj) Then
            game.DC2AIObj = New DC2AIClass(game)
        End If
        ' Land zones without a location get a centre chosen by distance from the zone edge, with
        ' hexes still at 0 counted as 10. The score is distance x 1000 / max(10, move cost of type
        ' 2), only for move costs under 80, and is cut on edge rows. Distance 3 at cost 20 scores
        ' 150, or 75 on row 1.
        For i = 0 To game.Data.StringListObj(zoneListId).Length
            itemId = CInt(Val(game.Data.StringListObj(zoneListId).Data(i, 0)))
            flag = CInt(Val(game.Data.StringListObj(zoneListId).Data(i, 1)))
            zoneX = CInt(Val(game.Data.StringListObj(zoneListId).Data(i, 10)))
            zoneY = CInt(Val(game.Data.StringListObj(zoneListId).Data(i, 11)))
            work5 = CInt(Val(game.Data.StringListObj(zoneListId).Data(i, 6)))
            If work5 < 1 And flag = 1 Then
                edgeDistance = New AIMatrix(game.DC2AIObj)
                For x = 0 To maxX
                    For y = 0 To maxY
                        If zones.Value(x, y) <> itemId Then
                            edgeDistance.Value(x, y) = 1
                        End If
                    Next
                Next
                edgeDistance.ExpandAndAddValueForAnyRegime(9, False, 9999, False)
                edgeDistance.SetValueXToValueY(0, 10)
                spotList = New SimpleList
                For x = 0 To maxX
                    For y = 0 To maxY
                        If zones.Value(x, y) = itemId Then
                            temp1 = edgeDistance.Value(x, y) * 1000
                            temp2 = game.Data.MapObj(0).HexObj(x, y).LandscapeType
                            temp3 = game.Data.LandscapeTypeObj(temp2).MoveCost(2)
                            If temp3 < 80 Then
                                temp1 = CInt(temp1 / Math.Max(10, temp3))
                                If y = 0 Then temp1 = CInt(temp1 / 4)
                                If y = 1 Then temp1 = CInt(temp1 / 2)
                                If y = game.Data.MapObj(0).MapHeight Then temp1 = CInt(temp1 / 4)
                                If y = game.Data.MapObj(0).MapHeight - 1 Then temp1 = CInt(temp1 / 2)
                                spotList.Add(x * 1000 + y, temp1, x, y, 0, 0, 0, True, False)
                            End If
                        End If
                    Next
                Next
                spotList.ReverseSortHighSpeed(False)
                If spotList.Counter > -1 Then
                    x = spotList.Data1(0)
                    y = spotList.Data2(0)
                    game.Data.StringListObj(zoneListId).Data(i, 10) = x.ToString()
                    game.Data.StringListObj(zoneListId).Data(i, 11) = y.ToString()
                End If
            End If
        Next

        ' colonyZoneMap carries colony zone IDs outward with
        ' ExpandAllNonZeroValuesForAnyRegime(24). A hex's colonyBonus is the sum of the positive
        ' zone-data columns 2, 3, 7 and 8 of the colony zone it carries.
        colonyZoneVar = game.Data.FindLibVar("colonyZoneId", "SE_Random")
        colonyZoneMap = New AIMatrix(game.DC2AIObj)
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                pick = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(colonyZoneVar)
                If pick > 0 Then
                    colonyZoneMap.Value(x, y) = pick
                End If
            Next
        Next
        colonyZoneMap.ExpandAllNonZeroValuesForAnyRegime(24)

        ' Land zones without a location whose centre is neither sea nor landscape 44 get one perk
        ' at the centre.
        For i = 0 To game.Data.StringListObj(zoneListId).Length
            itemId = CInt(Val(game.Data.StringListObj(zoneListId).Data(i, 0)))
            flag = CInt(Val(game.Data.StringListObj(zoneListId).Data(i, 1)))
            work2 = CInt(Val(game.Data.StringListObj(zoneListId).Data(i, 10)))
            work3 = CInt(Val(game.Data.StringListObj(zoneListId).Data(i, 11)))
            work5 = CInt(Val(game.Data.StringListObj(zoneListId).Data(i, 6)))
            work1 = CInt(Val(game.Data.StringListObj(zoneListId).Data(i, 3)))
            If (work5 < 1 And (work3 > 0 Or work2 > 0) And flag = 1) AndAlso Not game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(work2, work3).LandscapeType).IsSea AndAlso game.Data.MapObj(0).HexObj(work2, work3).LandscapeType <> 44 Then
                temp1 = CInt(Val(game.Data.StringListObj(zoneVarListId).GetData2(0, itemId, 1, "freefolk", 2)))
                perkOptions = New SimpleList
                For j = 0 To game.Data.StringListObj(perkListId).Length
                    ruleId = CInt(Val(game.Data.StringListObj(perkListId).Data(j, 0)))
                    perkValue11 = CInt(Val(game.Data.StringListObj(perkListId).Data(j, 11)))
                    perkGroup = CInt(Val(game.Data.StringListObj(perkListId).Data(j, 8)))
                    chanceText = game.Data.StringListObj(perkListId).Data(j, 10)
                    perkFlag = 0
                    ' Column 14 marks perks meant for colony surroundings. Near a colony zone
                    ' (colonyBonus > 0) the mark is inverted, so only marked perks pass there and
                    ' only unmarked ones elsewhere.
                    If game.Data.StringListObj(perkListId).Width >= 14 Then
                        perkFlag = CInt(Val(game.Data.StringListObj(perkListId).Data(j, 14)))
                    End If
                    pick = colonyZoneMap.Value(work2, work3)
                    colonyBonus = 0
                    If pick > 0 Then
                        colonyBonus = Math.Max(0, CInt(Val(game.Data.StringListObj(zoneDataListId).GetData(0, pick, 7)))) + Math.Max(0, CInt(Val(game.Data.StringListObj(zoneDataListId).GetData(0, pick, 8))))
                        colonyBonus += Math.Max(0, CInt(Val(game.Data.StringListObj(zoneDataListId).GetData(0, pick, 2)))) + Math.Max(0, CInt(Val(game.Data.StringListObj(zoneDataListId).GetData(0, pick, 3))))
                    End If
                    If colonyBonus > 0 And game.Data.StringListObj(perkListId).Width >= 14 Then
                        If perkFlag > 0 Then
                            perkFlag = 0
                        Else
                            perkFlag = 1
                        End If
                    End If
                    ' Only perks of groups 0 and 1 are placed, and a perk with an empty chance
                    ' text is skipped. Column 12, evaluated with ZONEID, LANDSCAPE and RIVER,
                    ' gives the weight. A zone with at least as many hexes as the chance keeps the
                    ' perk; a smaller one keeps it when a draw below the chance does not exceed
                    ' its size, so chance 20 and size 8 need a draw of 8 or less.
                    If perkGroup < 2 And perkFlag < 1 Then
                        textValue = game.Data.StringListObj(perkListId).Data(j, 12)
                        perkWeight = 1
                        If textValue.Length > 0 Then
                            game.Data.StringListObj(logicVarListId).SetData(0, "ZONEID", 1, itemId, True)
                            temp5 = game.Data.MapObj(0).HexObj(work2, work3).LandscapeType
                            temp6 = 0
                            If game.HandyFunctionsObj.HasHexRiver(work2, work3, 0) Then
                                temp6 = 1
                            End If
                            game.Data.StringListObj(logicVarListId).SetData(0, "LANDSCAPE", 1, temp5, True)
                            game.Data.StringListObj(logicVarListId).SetData(0, "RIVER", 1, temp6, True)
                            perkWeight = CheckLogicStringStart(game.Data.StringListObj(logicListId).ID, game.Data.StringListObj(logicVarListId).ID, textValue, 0, Nothing)
                        End If
                        If perkWeight > 0 AndAlso chanceText.Length > 0 Then
                            game.Data.StringListObj(logicVarListId).SetData(0, "ZONEID", 1, itemId, True)
                            perkChance = CheckLogicStringStart(game.Data.StringListObj(logicListId).ID, game.Data.StringListObj(logicVarListId).ID, chanceText, 0, Nothing)
                            If work1 < perkChance AndAlso work1 < RandyNumber.Next(0, perkChance) Then
                                perkWeight = 0
                            End If
                            If perkWeight > 0 Then
                                perkOptions.Add(ruleId, perkWeight, 0, 0, 0, 0, 0, True, False)
                            End If
                        End If
                    End If
                Next
                If perkOptions.Counter > -1 Then
                    temp3 = perkOptions.GetRandomIdbasedOnWeight()
                    temp2 = game.Data.FindLibVar("perk", dataLib)
                    game.Data.MapObj(0).HexObj(work2, work3).SetHexLibVarValue(temp2, temp3)
                End If
            End If
        Next

        ' Each class-1 regime's most populous zone gets perk 13 at its centre when difficulty is
        ' below 10, when a start type is set, or when it is an AI regime above difficulty 10.
        ' Otherwise it gets perk 22.
        For j = 0 To game.Data.StringListObj(regimeListId).Length
            temp1 = CInt(Val(game.Data.StringListObj(regimeListId).Data(j, 0)))
            temp2 = CInt(Val(game.Data.StringListObj(regimeListId).Data(j, 1)))
            temp5 = game.HandyFunctionsObj.GetRegimeByID(temp1)
            If temp2 = 1 Then
                temp3 = temp1
                candidates = New SimpleList
                For i = 0 To game.Data.StringListObj(zoneListId).Length
                    itemId = CInt(Val(game.Data.StringListObj(zoneListId).Data(i, 0)))
                    ownerId = CInt(Val(game.Data.StringListObj(zoneListId).Data(i, 8)))
                    If ownerId = temp3 Then
                        temp1 = CInt(Val(game.Data.StringListObj(zoneVarListId).GetData2(0, itemId, 1, "pop", 2)))
                        candidates.Add(itemId, temp1, 0, 0, 0, 0, 0, True, False)
                    End If
                Next
                candidates.ReverseSort()
                If candidates.Counter > -1 Then
                    itemId = candidates.Id(0)
                    work2 = CInt(Val(game.Data.StringListObj(zoneListId).GetData(0, itemId, 10)))
                    work3 = CInt(Val(game.Data.StringListObj(zoneListId).GetData(0, itemId, 11)))
                    temp2 = game.Data.FindLibVar("perk", dataLib)
                    If difficulty < 10 Or startType > 0 Or game.Data.RegimeObj(temp5).AI And difficulty > 10 Then
                        game.Data.MapObj(0).HexObj(work2, work3).SetHexLibVarValue(temp2, 13)
                    Else
                        game.Data.MapObj(0).HexObj(work2, work3).SetHexLibVarValue(temp2, 22)
                    End If
                End If
            End If
        Next

        ' Each land zone's free folk are split over random hexes without a location or free folk.
        ' Each chunk is half the remainder but at least 99; the rest goes in one piece once it is
        ' below 50 per hex used or no hex is left. 400 splits into 200, 100 and 100.
        freeFolkVar = game.Data.FindLibVar("freeFolk", dataLib)
        perkVar = game.Data.FindLibVar("perk", dataLib)
        For i = 0 To game.Data.StringListObj(zoneListId).Length
            itemId = CInt(Val(game.Data.StringListObj(zoneListId).Data(i, 0)))
            flag = CInt(Val(game.Data.StringListObj(zoneListId).Data(i, 1)))
            work2 = CInt(Val(game.Data.StringListObj(zoneListId).Data(i, 10)))
            work3 = CInt(Val(game.Data.StringListObj(zoneListId).Data(i, 11)))
            work5 = CInt(Val(game.Data.StringListObj(zoneListId).Data(i, 6)))
            temp1 = CInt(Val(game.Data.StringListObj(zoneVarListId).GetData2(0, itemId, 1, "freefolk", 2)))
            temp11 = 0
            freeFolkHexes = New SimpleList
            If temp1 > 0 And flag = 1 Then
                For x = 0 To game.Data.MapObj(0).MapWidth
                    For y = 0 To game.Data.MapObj(0).MapHeight
                        If zones.Value(x, y) = itemId AndAlso game.Data.MapObj(0).HexObj(x, y).Location = -1 Then
                            otherValue = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(freeFolkVar)
                            neighbourFlag = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(perkVar)
                            If otherValue < 1 Then
                                freeFolkHexes.Add(x * 1000 + y, RandyNumber.Next(0, 10000), x, y, 0, 0, 0, True, False)
                            End If
                        End If
                    Next
                Next
            End If
            freeFolkHexes.SortHighSpeed()
            If temp1 > 0 And freeFolkHexes.Counter > -1 And flag = 1 Then
                Do While temp1 > 0
                    x = freeFolkHexes.Data1(0)
                    y = freeFolkHexes.Data2(0)
                    freeFolkHexes.RemoveNr(0)
                    temp11 += 1
                    temp3 = Math.Max(CInt(temp1 / 2), 99)
                    If temp3 > temp1 Then temp3 = temp1
                    If temp1 < 50 * temp11 Then temp3 = temp1
                    If freeFolkHexes.Counter = -1 Then temp3 = temp1
                    temp1 -= temp3
                    game.Data.MapObj(0).HexObj(x, y).SetHexLibVarValue(freeFolkVar, temp3)
                Loop
            End If
        Next

        ' Perk candidates are land hexes in zones that have no location, free folk or perk and are
        ' not landscape 44. Near colony zones a hex qualifies with chance colonyBonus in 10.
        ' Elsewhere it qualifies when a draw from 300 to 1000 is below the zone's people, so zones
        ' with 1000 or more always qualify. The random weights only set processing order.
        searching = True
        perkHexes = New SimpleList
        perkBudget = 0
        temp1 = 0
        temp2 = 0
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                If game.Data.MapObj(0).HexObj(x, y).Location = -1 Then
                    otherValue = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(freeFolkVar)
                    neighbourFlag = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(perkVar)
                    If (otherValue < 1 And neighbourFlag < 1 And zones.Value(x, y) > 0) AndAlso Not game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(x, y).LandscapeType).IsSea AndAlso game.Data.MapObj(0).HexObj(x, y).LandscapeType <> 44 Then
                        slot = zones.Value(x, y)
                        If slot > 0 And slot < 9999 Then
                            pick = colonyZoneMap.Value(x, y)
                            colonyBonus = 0
                            If pick > 0 Then
                                colonyBonus = Math.Max(0, CInt(Val(game.Data.StringListObj(zoneDataListId).GetData(0, pick, 7)))) + Math.Max(0, CInt(Val(game.Data.StringListObj(zoneDataListId).GetData(0, pick, 8))))
                                colonyBonus += Math.Max(0, CInt(Val(game.Data.StringListObj(zoneDataListId).GetData(0, pick, 2)))) + Math.Max(0, CInt(Val(game.Data.StringListObj(zoneDataListId).GetData(0, pick, 3))))
                            End If
                            If RandyNumber.Next(0, 10) < colonyBonus Then
                                perkHexes.Add(x * 1000 + y, RandyNumber.Next(0, 10000), x, y, 0, 0, 0, True, False)
                                perkBudget += 1
                                temp1 += 1
                            ElseIf RandyNumber.Next(300, 1000) < zonePeople(slot) Then
                                perkHexes.Add(x * 1000 + y, RandyNumber.Next(0, 3000), x, y, 0, 0, 0, True, False)
                                perkBudget += 1
                                temp2 += 1
                            End If
                        End If
                    End If
                End If
            Next
        Next
        ' The budget equals the candidate count, doubled with setting 110, or cut to 66%, 50% or
        ' 30% at difficulty 10, 20 and 30 or more.
        If setting110 = 1 Then
            perkBudget *= 2
        ElseIf difficulty > 0 Then
            If difficulty >= 30 Then
                perkBudget = CInt(perkBudget * 0.3)
            ElseIf difficulty >= 20 Then
                perkBudget = CInt(perkBudget * 0.5)
            ElseIf difficulty >= 10 Then
                perkBudget = CInt(perkBudget * 0.66)
            End If
        End If
        ' perkGroupCount is indexed by perk group, with 1000 spare slots above the highest group
        ' in the list.
        temp1 = game.Data.StringListObj(perkListId).GetHighestValue(8, True)
        perkGroupCount = New Integer(temp1 + 1000) {}
        perkHexes.SortHighSpeed()
        perksPlaced = 0
        ' Hexes are taken in order, and each gets one perk drawn by weight. The loop stops at the
        ' first hex where no perk qualifies, so the hexes after it get nothing.
        Do While searching And perkHexes.Counter > -1
            searching = False
            x = perkHexes.Data1(0)
            y = perkHexes.Data2(0)
            perkHexes.RemoveNr(0)
            perkChoices = New SimpleList
            For j = 0 To game.Data.StringListObj(perkListId).Length
                itemId = zones.Value(x, y)
                ruleId = CInt(Val(game.Data.StringListObj(perkListId).Data(j, 0)))
                perkGroup = CInt(Val(game.Data.StringListObj(perkListId).Data(j, 8)))
                perkValue11 = CInt(Val(game.Data.StringListObj(perkListId).Data(j, 11)))
                ruleText = game.Data.StringListObj(perkListId).Data(j, 9)
                chanceText = game.Data.StringListObj(perkListId).Data(j, 10)
                perkFlag = 1
                If game.Data.StringListObj(perkListId).Width >= 14 Then
                    perkFlag = CInt(Val(game.Data.StringListObj(perkListId).Data(j, 14)))
                End If
                If perkGroup < 2 Then
                    perkWeight = 1
                    perkChance = 0
                    temp5 = game.Data.MapObj(0).HexObj(x, y).LandscapeType
                    temp6 = 0
                    If game.HandyFunctionsObj.HasHexRiver(x, y, 0) Then
                        temp6 = 1
                    End If
                    game.Data.StringListObj(logicVarListId).SetData(0, "LANDSCAPE", 1, temp5, True)
                    game.Data.StringListObj(logicVarListId).SetData(0, "RIVER", 1, temp6, True)
                    If ruleText.Length > 0 Then
                        game.Data.StringListObj(logicVarListId).SetData(0, "ZONEID", 1, itemId, True)
                        perkWeight = CheckLogicStringStart(game.Data.StringListObj(logicListId).ID, game.Data.StringListObj(logicVarListId).ID, ruleText, 0, Nothing)
                    End If
                    If chanceText.Length > 0 Then
                        game.Data.StringListObj(logicVarListId).SetData(0, "ZONEID", 1, itemId, True)
                        perkChance = CheckLogicStringStart(game.Data.StringListObj(logicListId).ID, game.Data.StringListObj(logicVarListId).ID, chanceText, 0, Nothing)
                    End If
                    ' A perk qualifies when its rule (column 9) evaluates to exactly 1 and its
                    ' chance (column 10) is positive; target = budget / chance, and it stays
                    ' eligible while its group has fewer placements. Budget 300 and chance 30 give
                    ' target 10, so with 4 placed the weight is 60. Perks flagged in column 14,
                    ' the default when that column is missing, use a 10000 scale and get 6000.
                    If perkWeight = 1 And perkChance > 0 Then
                        perkTarget = CInt(perkBudget / perkChance)
                        If perkTarget > perkGroupCount(perkGroup) And perkTarget > 0 Then
                            If perkFlag < 1 Then
                                perkChoices.Add(ruleId, 100 - CInt(100 * perkGroupCount(perkGroup) / perkTarget), perkGroup, 0, 0, 0, 0, True, False)
                            Else
                                perkChoices.Add(ruleId, 10000 - CInt(10000 * perkGroupCount(perkGroup) / perkTarget), perkGroup, 0, 0, 0, 0, True, False)
                            End If
                        End If
                    End If
                End If
            Next
            If perkChoices.Counter > -1 Then
                ' The slot is drawn with a seed from RandyNumber, and its group, held in Data1, is
                ' counted toward that group's target.
                temp4 = perkChoices.GetRandomSlotbasedOnWeightWithSeed(RandyNumber.Next(0, 100))
                temp3 = perkChoices.Id(temp4)
                temp2 = game.Data.FindLibVar("perk", dataLib)
                game.Data.MapObj(0).HexObj(x, y).SetHexLibVarValue(temp2, temp3)
                perkGroup = perkChoices.Data1(temp4)
                perkGroupCount(perkGroup) += 1
                searching = True
                perksPlaced += 1
            End If
        Loop

        ' The final zone layer is copied to SE_Random's "zones" hex variable before ZoneReOrder
        ' runs on it.
        zonesVar = game.Data.FindLibVar("zones", "SE_Random")
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                game.Data.MapObj(0).HexObj(x, y).SetHexLibVarValue(zonesVar, zones.Value(x, y))
            Next
        Next
        ZoneReOrder(True)

        ' Counts non-AI regimes that own at least one location hex. When that is fewer than
        ' playerCount, global row 54 is set to 1 to flag a missing player.
        missingPlayers = 0
        temp1 = 0
        temp2 = 0
        For i = 0 To game.Data.RegimeCounter
            If Not game.Data.RegimeObj(i).AI Then
                temp1 = 0
                For x = 0 To game.Data.MapObj(0).MapWidth
                    For y = 0 To game.Data.MapObj(0).MapHeight
                        If game.Data.MapObj(0).HexObj(x, y).Regime = i AndAlso game.Data.MapObj(0).HexObj(x, y).Location > -1 Then
                            temp1 += 1
                        End If
                    Next
                Next
                If temp1 > 0 Then
                    temp2 += 1
                End If
            End If
        Next
        If playerCount > temp2 Then
            missingPlayers = 1
        End If
        game.Data.StringListObj(globalVarListId).SetData(0, 54, 2, missingPlayers, False)
    End Sub

End Class
