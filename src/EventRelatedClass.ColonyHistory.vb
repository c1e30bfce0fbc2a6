' Builds a colony's simulated history on the map in one pass. It may first let plants take root,
' which shifts the carbon and oxygen stats. It then replays years from the start year to the end
' year. Each step picks at most one weighted event that has not been used yet and spreads that
' event's mining, population and extra points across the active regions. Shared state is a set of
' per-zone counter arrays indexed by zone id, plus hex matrices loaded from map variables. The
' counters are finally written back to the region list and turned into marked hexes on a colony
' map, and summary population, agriculture and movement values go to the flags list.
Partial Public Class EventRelatedClass

    Public Sub ExecMakeColonyHistory(ByVal libname As String, ByVal dataLib As String, ByVal linguisticLib As String, ByVal dat4 As Integer, ByVal datastring As String)
        ' Returns at once when the named library is absent, before any list or map is touched, so
        ' a missing library leaves every stat and map variable unchanged.
        If game.Data.FindLibrary(libname) = -1 Then Exit Sub

        Dim AddCmpData As String
        Dim plantsTookRoot As Boolean
        Dim basicrequirement, extraMiningPoints, mineralPoints, popMiningPoints As Integer
        Dim regionModifier(), extraMining(), mineralCount(), popMining(), regionActive(), miningHexCount(), eventBonus() As Integer
        Dim atmosphereFactor, eventFilter, alienMicrobes, plantsRooted, climateFlag, developmentLevel, microbeStrength, microbeHostility As Integer
        Dim zoneNr, amountA, amountB, amountC, MineralVein As Integer
        Dim carbonPressure, carbonLevel, originalCarbon, oxygenProduced, spareValue As Integer
        Dim paceRoll, bonusRoll As Integer
        Dim townCoord As Coordinate
        Dim regionId, agriculture, endYear, plantLevel, startYear, attempts, altitude As Integer
        Dim specialMode, setting110, ecologyReset, fastHistory, rowIndex, subIndex As Integer
        Dim alreadytaken As SimpleList
        Dim MapWidthX, MapHeightY, mapX, mapY As Integer
        Dim eventId, mineralGain, popGain, extraGain, bonusIndex1, bonusAdd1, bonusPercent1, bonusIndex2, bonusAdd2, bonusPercent2 As Integer
        Dim minYears, maxYears, minPlanetClass, maxPlanetClass, minDevelopment, maxDevelopment, baseWeight, minVegetation, minOxygen, maxAtmosphere, maxMicrobes, eventCondition As Integer
        Dim eventName, eventText As String
        Dim setting38, population, newRow As Integer
        Dim colonyMatrix, heightMatrix, miningMatrix, vegetationMatrix, zoneMatrix, specialMatrix As AIMatrix
        Dim baseDistance, historyColumn As Integer
        Dim ModisSize As String
        Dim acidLake, vegetationLevel, rainPh As Integer
        Dim historyWritten As Boolean
        Dim modi As Integer
        Dim eventList, historyList, regionList, flagsListOut, flagsList, statsList, backupList, infoList, colonyList, resourceList As Integer
        Dim heavyMetals, movement As Integer
        Dim tempValue, tempValue2, tempValue3, tempValue4 As Integer
        Dim specialVar, atmosphereQuality, colonyZoneVar, oxygenLevel, ecology, flag6, planetClass As Integer
        Dim currentYear, yearsPassed, totalYears As Integer
        Dim newPlantLevel, phdivider, heavymetaldivider, newCarbonPressure, townX, townY, mineChance As Integer
        Dim candidates As SimpleList
        Dim regionMinerals, lowestValue, medianWeight, centerX, centerY, plantMode As Integer
        Dim hexList As SimpleList

        MapWidthX = game.Data.MapObj(0).MapWidth
        MapHeightY = game.Data.MapObj(0).MapHeight

        ' The map must be assigned before SetTempHexNeighbours so the neighbour tables are built
        ' for map 0, the same map every matrix below reads from.
        game.DC2AIObj.map = game.Data.MapObj(0)
        game.DC2AIObj.SetTempHexNeighbours()

        ' Clears this shared field of the class before the run, so nothing held from an earlier
        ' call is carried into this one.
        tempDissolutionData = Nothing

        ' Every list is resolved from a library name and a fixed list number through
        ' CheckStringlistID, so every key and column index read below depends on these list
        ' numbers matching the library's layout.
        infoList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 86, 0, 0))
        colonyList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 91, 0, 0))
        resourceList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 123, 0, 0))
        eventList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 130, 0, 0))
        historyList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 131, 0, 0))
        regionList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 132, 0, 0))
        flagsList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 156, 0, 0))
        statsList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 102, 0, 0))
        backupList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 516, 0, 0))

        ' modi is read once here and used only in the event loop, where it damps events whose
        ' first bonus index is 1.
        modi = Val(game.Data.StringListObj(infoList).GetData(0, 41, 2))

        ' Length is the last row index, -1 when the list is empty, as every 0 To Length loop below
        ' assumes. When the backup holds rows it is passed first with the stats list second;
        ' otherwise the stats list is passed first toward the empty backup, so the pair is synced
        ' from whichever side has data before the stats are read.
        If game.Data.StringListObj(backupList).Length > -1 Then
            ExecCopyStringList(game.Data.StringListObj(backupList).ID, game.Data.StringListObj(statsList).ID, game.Data.StringListObj(statsList).Width, 1, "")
        Else
            ExecCopyStringList(game.Data.StringListObj(statsList).ID, game.Data.StringListObj(backupList).ID, game.Data.StringListObj(statsList).Width, 1, "")
        End If

        setting38 = Val(game.Data.StringListObj(infoList).GetData(0, 38, 2))
        regionId = Val(game.Data.StringListObj(infoList).GetData(0, 19, 2))
        baseDistance = Val(game.Data.StringListObj(infoList).GetData(0, 18, 2))
        atmosphereFactor = Val(game.Data.StringListObj(infoList).GetData(0, 21, 2))
        vegetationLevel = Val(game.Data.StringListObj(infoList).GetData(0, 54, 2))
        oxygenLevel = Val(game.Data.StringListObj(infoList).GetData(0, 14, 2))

        acidLake = Val(game.Data.StringListObj(infoList).GetData(0, 67, 2))
        altitude = Val(game.Data.StringListObj(infoList).GetData(0, 15, 2))
        MineralVein = Val(game.Data.StringListObj(infoList).GetData(0, 71, 2))
        ModisSize = game.Data.StringListObj(infoList).GetData(0, 72, 2)

        ' startYear and endYear bound the replay loop, and their span also scales the plant
        ' budget; an endYear not above startYear gives no loop passes.
        startYear = Val(game.Data.StringListObj(infoList).GetData(0, 68, 2))
        endYear = Val(game.Data.StringListObj(infoList).GetData(0, 69, 2))
        planetClass = Val(game.Data.StringListObj(infoList).GetData(0, 64, 2))

        alienMicrobes = Val(game.Data.StringListObj(infoList).GetData(0, 66, 2))

        acidLake = Val(game.Data.StringListObj(infoList).GetData(0, 67, 2))
        historyColumn = Val(game.Data.StringListObj(infoList).GetData(0, 79, 2))
        ' historyColumn chooses which column of row 96 holds the ecology value, so unlike the
        ' other settings ecology is not always read from column 2.
        ecology = Val(game.Data.StringListObj(infoList).GetData(0, 96, historyColumn))

        developmentLevel = Val(game.Data.StringListObj(infoList).GetData(0, 65, 2))
        ' microbeHostility and microbeStrength are read from the same cell: the first steers the
        ' plant rules and the closing plant mode, the second is compared with each event's microbe
        ' maximum.
        microbeHostility = Val(game.Data.StringListObj(flagsList).GetData(0, 2, 2))
        flag6 = Val(game.Data.StringListObj(flagsList).GetData(0, 6, 2))
        atmosphereQuality = Val(game.Data.StringListObj(flagsList).GetData(0, 3, 2))
        climateFlag = Val(game.Data.StringListObj(flagsList).GetData(0, 4, 2))
        microbeStrength = Val(game.Data.StringListObj(flagsList).GetData(0, 2, 2))
        heavyMetals = Val(game.Data.StringListObj(flagsList).GetData(0, 68, 2))
        rainPh = Val(game.Data.StringListObj(flagsList).GetData(0, 69, 2))

        ecologyReset = Val(game.Data.StringListObj(infoList).GetData(0, 106, 2))
        ' A reset forces ecology to 2, which turns off both ecology = 1 shortcuts in the plant
        ' block.
        If ecologyReset = 1 Then
            ecology = 2
        End If

        specialMode = Val(game.Data.StringListObj(infoList).GetData(0, 101, 2))
        setting110 = Val(game.Data.StringListObj(infoList).GetData(0, 110, 2))
        fastHistory = Val(game.Data.StringListObj(infoList).GetData(0, 107, 2))

        ' yearsPassed starts at zero and is recomputed at the top of each loop pass, so event year
        ' windows are relative to startYear, not absolute years.
        currentYear = startYear
        yearsPassed = currentYear - startYear
        totalYears = endYear - startYear
        plantLevel = 0
        plantsRooted = Val(game.Data.StringListObj(infoList).GetData(0, 76, 2))

        carbonLevel = Val(game.Data.StringListObj(statsList).GetData(0, 7, 1))
        oxygenProduced = Val(game.Data.StringListObj(statsList).GetData(0, 15, 1))

        ' Carbon pressure scales the carbon stat by the atmosphere factor per thousand;
        ' carbonLevel 400 and atmosphereFactor 600 give CInt(240000 / 1000) = 240, which clears
        ' the 200 threshold the plant block checks.
        carbonPressure = CInt(carbonLevel * atmosphereFactor / 1000)

        originalCarbon = carbonLevel

        spareValue = 0

        ' Column 67 is read as acidLake but is overwritten with plantLevel when plants root, and
        ' column 76 is set to 1 at the same moment; on later runs that flag zeroes acidLake here,
        ' so the stored plant level does not block the plant block.
        If plantsRooted > 0 Then acidLake = 0

        ' Both rolls are drawn once per call and kept for the whole replay, so the pace of years
        ' stays consistent within one history: paceRoll picks the short or long step tables, and
        ' bonusRoll picks the early table or adds 50 years.
        paceRoll = DrawMod.RandyNumber.Next(0, 100)
        bonusRoll = DrawMod.RandyNumber.Next(0, 100)
        historyWritten = False

        ' The plant block runs only when acidLake is below 1 and microbes are either absent or of
        ' hostility under 4; if any condition fails, plantsTookRoot stays False and no plant line
        ' reaches the history.
        If acidLake < 1 And (microbeHostility < 4 Or alienMicrobes = 0) Then

            ' Lower atmosphereQuality is harsher here. Quality 3 sets a 1000 budget at level 1,
            ' quality 2 sets 4000 at level 2, and quality 1 or below sets 20000 at level 3; the
            ' same branch picks the opening clause of the history text.
            If atmosphereQuality < 4 Then

                If atmosphereQuality = 3 Then
                    basicrequirement = 1000
                    plantLevel = 1
                    AddCmpData = "Albeit a very difficult atmosphere "
                End If
                If atmosphereQuality = 2 Then
                    basicrequirement = 4000
                    plantLevel = 2
                    AddCmpData = "Albeit a difficult atmosphere "
                End If
                If atmosphereQuality <= 1 Then
                    basicrequirement = 20000
                    plantLevel = 3
                    AddCmpData = "Even though planet has an alien atmosphere "
                End If

                ' Microbes cap plantLevel and shrink the budget. For quality 2 with hostility 3,
                ' plantLevel becomes Min(1, 2) = 1 and basicrequirement becomes CInt(4000 * 0.25)
                ' = 1000. Hostility 1 keeps the level and uses 75% of the budget.
                If alienMicrobes > 0 Then
                    AddCmpData = AddCmpData & "and pressence of "
                    If microbeHostility = 3 Then
                        plantLevel = System.Math.Min(1, plantLevel)
                        basicrequirement = CInt(basicrequirement * 0.25)
                        AddCmpData = AddCmpData & "aggressive alien microbes "
                    End If
                    If microbeHostility = 2 Then
                        plantLevel = System.Math.Min(2, plantLevel)
                        basicrequirement = CInt(basicrequirement * 0.5)
                        AddCmpData = AddCmpData & "hostile alien microbes "
                    End If
                    If microbeHostility = 1 Then
                        basicrequirement = CInt(basicrequirement * 0.75)
                        AddCmpData = AddCmpData & "alien microbes "
                    End If
                End If

                AddCmpData = AddCmpData & "earth plant life managed to take root on this planet. "

                ' And binds tighter than Or, so plants try to root when vegetationLevel beats a
                ' roll from Next(5, 20), or when any vegetation exists while ecology is 1.
                If vegetationLevel > DrawMod.RandyNumber.Next(5, 20) Or vegetationLevel > 0 And ecology = 1 Then

                    ' Without ecology 1, a carbon pressure of at least 200 is also required;
                    ' otherwise the Else branch wipes the history text and clears the rooted flag
                    ' in column 76.
                    If carbonPressure >= 200 Or ecology = 1 Then

                        ' plantsTookRoot is set before the budget check, so a span too short to
                        ' give any budget still qualifies for the closing plant entry, which then
                        ' lacks the oxygen sentence.
                        plantsTookRoot = True

                        ' The budget is the requirement times whole centuries, and CInt rounds
                        ' half to even: 4000 over 1000 years gives 4000 * 10 = 40000, while a
                        ' 250-year span counts CInt(2.5) = 2 centuries.
                        tempValue = basicrequirement * CInt(totalYears / 100)

                        tempValue3 = carbonLevel
                        If tempValue > 0 Then

                            ' Both modifiers are turned into integer percentages, and values below
                            ' 100 lower the plant level that can be reached.
                            phdivider = GetAcidityMod(rainPh) * 100
                            heavymetaldivider = GetHeavyMetalMod(heavyMetals) * 100

                            ' The level is reduced by both percentages and rounded up, never below
                            ' 1. Level 3 with 50 and 100 gives Ceiling(1.5) = 2, and the budget is
                            ' then cut in the same ratio, so 40000 becomes CInt(40000 * 2 / 3) =
                            ' 26667.
                            newPlantLevel = CInt(Math.Ceiling(plantLevel * (phdivider / 100) * (heavymetaldivider / 100)))
                            If newPlantLevel < 1 Then
                                newPlantLevel = 1
                            End If

                            If plantLevel > newPlantLevel Then
                                tempValue = CInt(tempValue * newPlantLevel / plantLevel)

                                If phdivider < 100 Then
                                    AddCmpData = AddCmpData & " Due to rain PH " & (rainPh / 10).ToString & " plant growth is hampered. "
                                End If
                                If heavymetaldivider < 100 Then
                                    AddCmpData = AddCmpData & " Beacause dissolved heavy metals (" & heavyMetals.ToString & "ppb) in the soil plant growth is reduced. "
                                End If
                                AddCmpData = AddCmpData & " Plant level is " & (plantLevel - newPlantLevel).ToString & " level(s) lower than ideal. "
                            End If

                            ' The whole budget moves from carbon into oxygen. The next three
                            ' clamps then keep carbon from falling too far.
                            plantLevel = newPlantLevel
                            oxygenProduced = oxygenProduced + tempValue
                            carbonLevel = carbonLevel - tempValue

                            ' Carbon is held at least at oxygen per thousand. If it then sits
                            ' below half its starting value, it is reset to that half plus a
                            ' random part of the other half.
                            If CInt(oxygenProduced / 1000) > carbonLevel Then carbonLevel = CInt(oxygenProduced / 1000)

                            If CInt(originalCarbon / 2) > carbonLevel Then carbonLevel = CInt(originalCarbon / 2) + DrawMod.RandyNumber.Next(0, CInt(originalCarbon / 2))

                            newCarbonPressure = CInt(carbonLevel * atmosphereFactor / 1000)

                            ' A resulting pressure under 200 is re-rolled from 170 plus Next(0,
                            ' 100), and carbon is back-computed with the factor capped at 1000;
                            ' for factor 500 and a rolled 220, carbonLevel becomes 220000 / 500 =
                            ' 440.
                            If 200 > newCarbonPressure Then
                                newCarbonPressure = 170 + DrawMod.RandyNumber.Next(0, 100)
                                carbonLevel = CInt((newCarbonPressure * 1000) / Math.Min(1000, atmosphereFactor))
                            End If

                            ' Carbon, oxygen and plant level are stored, and column 76 is set to 1
                            ' so later runs treat the plants as rooted and ignore the acid value.
                            game.Data.StringListObj(statsList).SetData(0, 7, 1, carbonLevel, False)
                            game.Data.StringListObj(statsList).SetData(0, 15, 1, oxygenProduced, True)
                            game.Data.StringListObj(infoList).SetData(0, 67, 2, plantLevel, False)
                            game.Data.StringListObj(infoList).SetData(0, 76, 2, 1, False)

                            tempValue2 = tempValue
                            historyWritten = True

                            ' The oxygen figure is oxygenProduced / 10000 rounded to two decimals,
                            ' so 450000 reads as 45%.
                            AddCmpData = AddCmpData & "In the " & totalYears.ToString & " years that the planet was colonised this increased the oxygen level by " & Math.Round(oxygenProduced / 10000, 2).ToString & "%."

                            ' Called only after the new carbon, oxygen and plant values have been
                            ' stored.
                            ExecMakeBiosphereAndAtmosphere_RESET("SE_Random", "SE_Data", 0, 0, "")

                        End If

                    Else

                        AddCmpData = ""
                        plantsTookRoot = False
                        game.Data.StringListObj(infoList).SetData(0, 76, 2, 0, False)

                    End If

                End If

            End If

        End If


        ' Empties the history completely by removing row 0 until Length drops to -1.
        Do While game.Data.StringListObj(historyList).Length > -1

            game.Data.StringListObj(historyList).RemoveRow(0)

        Loop

        ' Removal starts at row 1 while Length exceeds 0, so row 0 of the region list survives and
        ' every other region row is rebuilt below.
        Do While game.Data.StringListObj(regionList).Length > 0

            game.Data.StringListObj(regionList).RemoveRow(1)

        Loop


        ' Appends one region row for each resource row except the one whose zone id equals
        ' MineralVein, which is not re-added. Each new row gets the zone id, a generated name and,
        ' when one is found on the map, the best town hex in columns 5 and 6.
        For rowIndex = 0 To game.Data.StringListObj(resourceList).Length

            If CInt(Val(game.Data.StringListObj(resourceList).Data(rowIndex, 0))) <> MineralVein Then

                ' AddRow at the current Length appends after the last row, and Length then gives
                ' the new row's index.
                game.Data.StringListObj(regionList).AddRow(game.Data.StringListObj(regionList).Length)
                newRow = game.Data.StringListObj(regionList).Length
                game.Data.StringListObj(regionList).Data(newRow, 0) = (CInt(Val(game.Data.StringListObj(resourceList).Data(rowIndex, 0)))).ToString
                game.Data.StringListObj(regionList).Data(newRow, 1) = Helper_GetLinguisticsName(linguisticLib, 1, 0, 0, regionList, 1, 0)

                townCoord = Helper_GetBestTownCoord(CInt(Val(game.Data.StringListObj(resourceList).Data(rowIndex, 0))), libname, dataLib)

                If townCoord.onmap Then
                    game.Data.StringListObj(regionList).Data(newRow, 5) = townCoord.x.ToString
                    game.Data.StringListObj(regionList).Data(newRow, 6) = townCoord.y.ToString
                End If

            Else
                rowIndex = rowIndex
            End If

        Next rowIndex


        ' The MineralVein zone's row gets a fresh mineral start from Next(5, 20), and its extra
        ' and population counts are zeroed, since the rebuild loop did not write that zone.
        game.Data.StringListObj(regionList).SetData(0, MineralVein, 2, DrawMod.RandyNumber.Next(5, 20), False)
        game.Data.StringListObj(regionList).SetData(0, MineralVein, 3, 0, False)
        game.Data.StringListObj(regionList).SetData(0, MineralVein, 4, 0, False)

        ' Six working matrices mirror the map. Five are loaded from hex variables, colonyMatrix
        ' starts at 0 and collects the final markers, and specialMatrix keeps hexes out of every
        ' placement.
        vegetationMatrix = New AIMatrix(game.DC2AIObj)
        zoneMatrix = New AIMatrix(game.DC2AIObj)
        miningMatrix = New AIMatrix(game.DC2AIObj)
        heightMatrix = New AIMatrix(game.DC2AIObj)
        colonyMatrix = New AIMatrix(game.DC2AIObj)
        specialMatrix = New AIMatrix(game.DC2AIObj)

        tempValue = game.Data.FindLibVar("VegetationMap", libname)
        tempValue2 = game.Data.FindLibVar("Zones", dataLib)
        tempValue3 = game.Data.FindLibVar("HeightMap", libname)
        tempValue4 = game.Data.FindLibVar("MiningMap", libname)
        specialVar = game.Data.FindLibVar("Special", dataLib)
        colonyZoneVar = game.Data.FindLibVar("ColonyZoneId", libname)

        ' Both bounds are inclusive. Besides loading the matrices, this pass zeroes ColonyZoneId
        ' on every hex, so only hexes placed in this run carry a zone id afterwards.
        For mapX = 0 To MapWidthX

            For mapY = 0 To MapHeightY
                vegetationMatrix.Value(mapX, mapY) = game.Data.MapObj(0).HexObj(mapX, mapY).GetHexLibVarValue(tempValue)
                zoneMatrix.Value(mapX, mapY) = game.Data.MapObj(0).HexObj(mapX, mapY).GetHexLibVarValue(tempValue2)
                heightMatrix.Value(mapX, mapY) = game.Data.MapObj(0).HexObj(mapX, mapY).GetHexLibVarValue(tempValue3)
                miningMatrix.Value(mapX, mapY) = game.Data.MapObj(0).HexObj(mapX, mapY).GetHexLibVarValue(tempValue4)
                colonyMatrix.Value(mapX, mapY) = 0
                specialMatrix.Value(mapX, mapY) = game.Data.MapObj(0).HexObj(mapX, mapY).GetHexLibVarValue(specialVar)
                game.Data.MapObj(0).HexObj(mapX, mapY).SetHexLibVarValue(colonyZoneVar, 0)
            Next mapY

        Next mapX

        ' alreadytaken holds every event id already placed in the history, so no event occurs
        ' twice in a run. eventBonus holds accumulated bonuses, indexed 0 to 99 by an event's
        ' bonus index.
        alreadytaken = New SimpleList
        eventBonus = New Integer(99) {}

        ' Each per-zone array is sized to the highest zone id in the resource list and indexed
        ' directly by zone id, so zone ids in the region list and the zone map must stay within
        ' that value.
        extraMining = New Integer(game.Data.StringListObj(resourceList).GetHighestValue(0, False)) {}
        regionActive = New Integer(game.Data.StringListObj(resourceList).GetHighestValue(0, False)) {}
        popMining = New Integer(game.Data.StringListObj(resourceList).GetHighestValue(0, False)) {}
        mineralCount = New Integer(game.Data.StringListObj(resourceList).GetHighestValue(0, False)) {}
        miningHexCount = New Integer(game.Data.StringListObj(resourceList).GetHighestValue(0, False)) {}
        regionModifier = New Integer(game.Data.StringListObj(resourceList).GetHighestValue(0, False)) {}

        ' Seeds the per-zone counters from columns 2, 3 and 4 of the region list. A zone is marked
        ' active when column 1 of the resource list is 1, and its base modifier is set from the
        ' zone found at the town hex.
        For rowIndex = 0 To game.Data.StringListObj(regionList).Length

            zoneNr = CInt(Val(game.Data.StringListObj(regionList).Data(rowIndex, 0)))

            amountA = CInt(Val(game.Data.StringListObj(regionList).Data(rowIndex, 2)))
            amountB = CInt(Val(game.Data.StringListObj(regionList).Data(rowIndex, 3)))
            amountC = CInt(Val(game.Data.StringListObj(regionList).Data(rowIndex, 4)))
            tempValue = CInt(Val(game.Data.StringListObj(resourceList).GetData(0, zoneNr, 1)))

            extraMining(zoneNr) += amountB
            mineralCount(zoneNr) += amountA
            popMining(zoneNr) += amountC
            If tempValue = 1 Then regionActive(zoneNr) = 1

            townX = CInt(Val(game.Data.StringListObj(regionList).Data(rowIndex, 5)))
            townY = CInt(Val(game.Data.StringListObj(regionList).Data(rowIndex, 6)))

            ' A town hex with height 2000 or more, or landscape type 44, sets that zone's modifier
            ' to -999. That drops the zone to the bottom of the extra-mining ranking and makes its
            ' mineral weight negative; otherwise the modifier starts at 0.
            If heightMatrix.Value(townX, townY) >= 2000 Then

                regionModifier(zoneMatrix.Value(townX, townY)) = -999

            ElseIf game.Data.MapObj(0).HexObj(townX, townY).LandscapeType = 44 Then

                regionModifier(zoneMatrix.Value(townX, townY)) = -999

            Else
                regionModifier(zoneMatrix.Value(townX, townY)) = 0
            End If

        Next rowIndex


        ' In active zones each hex adjusts the modifier: -2 for special or high (2000 or more)
        ' hexes, -5 for landscape type 44, and +1 for vegetation 5 to 9 below height 1000. Hexes
        ' with mining above 0 and vegetation above 1 are counted as the zone's mining capacity.
        For mapX = 0 To MapWidthX

            For mapY = 0 To MapHeightY

                ' AndAlso stops before regionActive is indexed when the zone is 0 or below, so
                ' hexes outside any zone never touch the arrays.
                If zoneMatrix.Value(mapX, mapY) > 0 AndAlso regionActive(zoneMatrix.Value(mapX, mapY)) = 1 Then

                    If specialMatrix.Value(mapX, mapY) > 0 Or heightMatrix.Value(mapX, mapY) >= 2000 Then
                        regionModifier(zoneMatrix.Value(mapX, mapY)) -= 2
                    ElseIf game.Data.MapObj(0).HexObj(mapX, mapY).LandscapeType = 44 Then

                        regionModifier(zoneMatrix.Value(mapX, mapY)) -= 5

                    ElseIf vegetationMatrix.Value(mapX, mapY) >= 5 And vegetationMatrix.Value(mapX, mapY) <= 9 And heightMatrix.Value(mapX, mapY) < 1000 Then

                        regionModifier(zoneMatrix.Value(mapX, mapY)) += 1

                    End If

                    If miningMatrix.Value(mapX, mapY) > 0 And vegetationMatrix.Value(mapX, mapY) > 1 Then

                        miningHexCount(zoneMatrix.Value(mapX, mapY)) += 1

                    End If

                End If

            Next mapY

        Next mapX


        ' eventFilter decides which conditional events may occur: condition 1 needs a filter of 1
        ' or more, and condition 2 needs a filter below 1.
        eventFilter = Val(game.Data.StringListObj(flagsList).GetData(0, 58, 2))

        ' Each pass is one history step. It picks at most one event, grows the regional counters,
        ' spreads the new points over the regions, then advances the year.
        Do While currentYear < endYear

            yearsPassed = currentYear - startYear

            candidates = New SimpleList

            For rowIndex = 0 To game.Data.StringListObj(eventList).Length

                eventId = CInt(Val(game.Data.StringListObj(eventList).Data(rowIndex, 0)))

                ' Events already in alreadytaken are skipped entirely, so the candidate pool
                ' shrinks as the run goes on.
                If alreadytaken.FindNr(eventId, -1, -1, -1, -1, -1) = -1 Then

                    eventName = game.Data.StringListObj(eventList).Data(rowIndex, 1)
                    eventText = game.Data.StringListObj(eventList).Data(rowIndex, 2)
                    mineralGain = CInt(Val(game.Data.StringListObj(eventList).Data(rowIndex, 3)))
                    popGain = CInt(Val(game.Data.StringListObj(eventList).Data(rowIndex, 4)))
                    extraGain = CInt(Val(game.Data.StringListObj(eventList).Data(rowIndex, 5)))
                    bonusIndex1 = CInt(Val(game.Data.StringListObj(eventList).Data(rowIndex, 6)))
                    bonusAdd1 = CInt(Val(game.Data.StringListObj(eventList).Data(rowIndex, 7)))
                    bonusPercent1 = CInt(Val(game.Data.StringListObj(eventList).Data(rowIndex, 8)))
                    bonusIndex2 = CInt(Val(game.Data.StringListObj(eventList).Data(rowIndex, 9)))
                    bonusAdd2 = CInt(Val(game.Data.StringListObj(eventList).Data(rowIndex, 10)))
                    bonusPercent2 = CInt(Val(game.Data.StringListObj(eventList).Data(rowIndex, 11)))
                    minYears = CInt(Val(game.Data.StringListObj(eventList).Data(rowIndex, 12)))
                    maxYears = CInt(Val(game.Data.StringListObj(eventList).Data(rowIndex, 13)))
                    minPlanetClass = CInt(Val(game.Data.StringListObj(eventList).Data(rowIndex, 14)))
                    maxPlanetClass = CInt(Val(game.Data.StringListObj(eventList).Data(rowIndex, 15)))
                    minDevelopment = CInt(Val(game.Data.StringListObj(eventList).Data(rowIndex, 16)))
                    maxDevelopment = CInt(Val(game.Data.StringListObj(eventList).Data(rowIndex, 17)))
                    baseWeight = CInt(Val(game.Data.StringListObj(eventList).Data(rowIndex, 18)))
                    minVegetation = CInt(Val(game.Data.StringListObj(eventList).Data(rowIndex, 19)))
                    minOxygen = CInt(Val(game.Data.StringListObj(eventList).Data(rowIndex, 20)))
                    maxAtmosphere = CInt(Val(game.Data.StringListObj(eventList).Data(rowIndex, 21)))
                    maxMicrobes = CInt(Val(game.Data.StringListObj(eventList).Data(rowIndex, 22)))
                    eventCondition = CInt(Val(game.Data.StringListObj(eventList).Data(rowIndex, 23)))

                    If eventCondition = 1 Then

                        tempValue = tempValue

                    End If

                    tempValue = 0

                    ' An event qualifies only when years passed, planet class, development,
                    ' vegetation, oxygen, atmosphere and microbes all fall within its bounds, with
                    ' every bound inclusive.
                    If yearsPassed >= minYears And yearsPassed <= maxYears Then
                        If planetClass >= minPlanetClass And planetClass <= maxPlanetClass Then
                            If developmentLevel >= minDevelopment And developmentLevel <= maxDevelopment Then

                                If vegetationLevel >= minVegetation AndAlso oxygenLevel >= minOxygen AndAlso atmosphereQuality <= maxAtmosphere AndAlso microbeStrength <= maxMicrobes Then

                                    ' The weight is the event's base weight plus its share of
                                    ' bonuses earned by earlier events, followed by a random draw
                                    ' below that total; an eventBonus of 40 at 50% plus a base of
                                    ' 20 gives Next(0, 40).
                                    If bonusIndex1 > 0 Then tempValue = tempValue + CInt(eventBonus(bonusIndex1) * bonusPercent1 / 100)
                                    If bonusIndex2 > 0 Then tempValue = tempValue + CInt(eventBonus(bonusIndex2) * bonusPercent2 / 100)

                                    tempValue = tempValue + baseWeight
                                    tempValue = DrawMod.RandyNumber.Next(0, tempValue)

                                    ' A draw of 0, or a condition that does not match eventFilter,
                                    ' drops the event for this step.
                                    If eventCondition = 1 And eventFilter < 1 Then
                                        tempValue = 0
                                    End If
                                    If eventCondition = 2 And eventFilter > 0 Then
                                        tempValue = 0
                                    End If
                                    If tempValue > 0 Then
                                        ' In specialMode 1 the draw is scaled by extraGain / 10,
                                        ' with extraGain capped at 30 so at most triple. It also
                                        ' gains one point per started 10 of popGain, at most 3. An
                                        ' extraGain of 0 zeroes the draw, but the event still
                                        ' joins the list.
                                        If specialMode = 1 Then

                                            tempValue2 = extraGain

                                            If tempValue2 > 30 Then tempValue2 = 30

                                            tempValue = CInt(tempValue * tempValue2 / 10)

                                            tempValue2 = popGain

                                            If tempValue2 > 30 Then tempValue2 = 30
                                            If tempValue2 > 0 Then
                                                tempValue = tempValue + CInt(System.Math.Ceiling(tempValue2 / 10))
                                            End If

                                        End If
                                        ' In fastHistory the random weight is replaced outright:
                                        ' 43 minus the total gain, or 1 when the gains sum above
                                        ' 40, so low-gain events win; gains of 10, 5 and 3 give 43
                                        ' - 18 = 25.
                                        If fastHistory = 1 Then
                                            If (mineralGain + popGain + extraGain) > 40 Then
                                                tempValue = 1
                                            Else
                                                tempValue = 43 - (mineralGain + popGain + extraGain)
                                            End If
                                        End If
                                        ' Events whose first bonus index is 1 are damped once modi
                                        ' passes 33: 10% of the weight is kept plus 90% scaled by
                                        ' (66 - (modi - 33)) / 66. modi 66 leaves 10% + 45% = 55%
                                        ' of the weight, and modi 99 or above leaves 10%.
                                        If bonusIndex1 = 1 And modi > 33 Then
                                            tempValue = CInt(tempValue * 0.1) + CInt(tempValue * 0.9 * System.Math.Max(0, (66 - (modi - 33))) / 66)
                                        End If
                                        candidates.Add(eventId, tempValue, rowIndex, 0, 0, 0, 0, True, False)
                                    End If

                                End If

                            End If
                        End If
                    End If

                End If

            Next rowIndex

            ' After a descending sort the heaviest candidate is taken. Its row is re-read in full
            ' because the scan variables still hold the values of the last row examined.
            candidates.ReverseSort()
            If candidates.Counter > -1 Then
                eventId = candidates.Id(0)
                rowIndex = candidates.Data1(0)
                eventName = game.Data.StringListObj(eventList).Data(rowIndex, 1)
                eventText = game.Data.StringListObj(eventList).Data(rowIndex, 2)
                mineralGain = CInt(Val(game.Data.StringListObj(eventList).Data(rowIndex, 3)))
                popGain = CInt(Val(game.Data.StringListObj(eventList).Data(rowIndex, 4)))
                extraGain = CInt(Val(game.Data.StringListObj(eventList).Data(rowIndex, 5)))
                bonusIndex1 = CInt(Val(game.Data.StringListObj(eventList).Data(rowIndex, 6)))
                bonusAdd1 = CInt(Val(game.Data.StringListObj(eventList).Data(rowIndex, 7)))
                bonusPercent1 = CInt(Val(game.Data.StringListObj(eventList).Data(rowIndex, 8)))
                bonusIndex2 = CInt(Val(game.Data.StringListObj(eventList).Data(rowIndex, 9)))
                bonusAdd2 = CInt(Val(game.Data.StringListObj(eventList).Data(rowIndex, 10)))
                bonusPercent2 = CInt(Val(game.Data.StringListObj(eventList).Data(rowIndex, 11)))
                minYears = CInt(Val(game.Data.StringListObj(eventList).Data(rowIndex, 12)))
                maxYears = CInt(Val(game.Data.StringListObj(eventList).Data(rowIndex, 13)))
                minPlanetClass = CInt(Val(game.Data.StringListObj(eventList).Data(rowIndex, 14)))
                maxPlanetClass = CInt(Val(game.Data.StringListObj(eventList).Data(rowIndex, 15)))
                minDevelopment = CInt(Val(game.Data.StringListObj(eventList).Data(rowIndex, 16)))
                maxDevelopment = CInt(Val(game.Data.StringListObj(eventList).Data(rowIndex, 17)))

                ' The chosen id is recorded so it is never picked again. Its bonus additions raise
                ' eventBonus, which later events with a matching bonus index draw on for weight.
                alreadytaken.Add(eventId, 1, 0, 0, 0, 0, 0, True, False)

                'adding the multipliers from previous events to the new event
                If bonusIndex1 > 0 Then
                    eventBonus(bonusIndex1) += bonusAdd1
                End If
                If bonusIndex2 > 0 Then
                    eventBonus(bonusIndex2) += bonusAdd2
                End If

                ' When an event is chosen, its gains replace the points left over from earlier
                ' steps; in a step with no event, any leftovers carry over into the distribution
                ' below.
                mineralPoints = mineralGain
                popMiningPoints = popGain
                extraMiningPoints = extraGain

                ' Each history row stores the current year and the event text. Rows stay in year
                ' order because currentYear never decreases, even when it is clamped near the end.
                game.Data.StringListObj(historyList).AddRow(game.Data.StringListObj(historyList).Length)
                newRow = game.Data.StringListObj(historyList).Length
                game.Data.StringListObj(historyList).Data(newRow, 0) = currentYear.ToString
                game.Data.StringListObj(historyList).Data(newRow, 1) = eventText
            End If

            ' regionMinerals totals all three counters over the active regions and is used only to
            ' throttle mineChance.
            regionMinerals = 0

            For rowIndex = 0 To game.Data.StringListObj(regionList).Length

                zoneNr = CInt(Val(game.Data.StringListObj(regionList).Data(rowIndex, 0)))

                If regionActive(zoneNr) = 1 Then
                    regionMinerals = regionMinerals + mineralCount(zoneNr)
                    regionMinerals = regionMinerals + extraMining(zoneNr)
                    regionMinerals = regionMinerals + popMining(zoneNr)
                End If

            Next rowIndex

            ' mineChance falls as years pass, halves above 100000, halves again above 300000 and
            ' drops to 1 above 1000000; 700 years with a total of 150000 gives 40, halved to 20.
            If yearsPassed < 250 Then
                mineChance = 80
            ElseIf yearsPassed < 600 Then
                mineChance = 60
            ElseIf yearsPassed < 950 Then
                mineChance = 40
            ElseIf yearsPassed < 1450 Then
                mineChance = 30
            ElseIf yearsPassed < 2100 Then
                mineChance = 20
            Else
                mineChance = 10
            End If

            If regionMinerals > 100000 Then
                mineChance = CInt(mineChance / 2)
            End If

            If regionMinerals > 300000 Then
                mineChance = CInt(mineChance / 2)
            End If

            If regionMinerals > 1000000 Then
                mineChance = 1
            End If

            ' The chance is then scaled by (development + 2) / 10 and raised by up to half for
            ' vegetation up to 1000. Continuing the example, development 3 gives CInt(20 * 0.5) =
            ' 10, and vegetation 1000 adds CInt(10 * 0.5) = 5, for 15.
            mineChance = CInt(mineChance * ((developmentLevel + 2) / 10))
            mineChance = mineChance + CInt(mineChance * (System.Math.Min(1000, vegetationLevel) / 2000))

            ' Each active region returns a random percentage of its counts as new points. Its
            ' mineral and population counts feed mineralPoints at up to mineChance percent, and
            ' its extra count feeds extraMiningPoints at up to twice that.
            For rowIndex = 0 To game.Data.StringListObj(regionList).Length

                zoneNr = CInt(Val(game.Data.StringListObj(regionList).Data(rowIndex, 0)))

                If regionActive(zoneNr) = 1 Then
                    mineralPoints += CInt(mineralCount(zoneNr) * DrawMod.RandyNumber.Next(0, mineChance) / 100)
                    extraMiningPoints += CInt(extraMining(zoneNr) * DrawMod.RandyNumber.Next(0, mineChance * 2) / 100)
                    mineralPoints += CInt(popMining(zoneNr) * DrawMod.RandyNumber.Next(0, mineChance) / 100)
                End If

            Next rowIndex


            ' Extra points go first to the regions whose weight, modifier * 5 minus current extra
            ' count, is highest, so undeveloped regions with good modifiers fill up before the
            ' others.
            attempts = 0

            Do While extraMiningPoints > 0

                attempts = attempts + 1

                candidates = New SimpleList

                lowestValue = 9999

                For rowIndex = 0 To game.Data.StringListObj(regionList).Length

                    zoneNr = CInt(Val(game.Data.StringListObj(regionList).Data(rowIndex, 0)))

                    If regionActive(zoneNr) = 1 Then

                        tempValue = regionModifier(zoneNr) * 5 - extraMining(zoneNr)
                        candidates.Add(zoneNr, tempValue, 0, 0, 0, 0, 0, False, False)

                        If tempValue < lowestValue Then lowestValue = tempValue

                    End If

                Next rowIndex

                candidates.ReverseSortHighSpeed(False)

                ' Each pass hands out at most half the remaining points and at least 1. The loop
                ' stops after 100 passes even if points remain.
                tempValue = System.Math.Max(1, CInt(extraMiningPoints / 2))

                If candidates.Counter > -1 Then

                    ' medianWeight is the weight at the middle index after sorting. In specialMode
                    ' 1 every weight is raised by twice its magnitude, which keeps the order but
                    ' lifts the per-region cap below by the same amount.
                    medianWeight = candidates.Weight(CInt(candidates.Counter / 2))

                    If specialMode = 1 Then
                        For subIndex = 0 To candidates.Counter

                            candidates.Weight(subIndex) += System.Math.Abs(medianWeight) * 2

                        Next subIndex
                    End If

                    candidates.ReverseSortHighSpeed(False)

                    ' Only the top one or two candidates are served per pass. tempValue is not
                    ' reset between them, so once the first region's cap lowers it, the second
                    ' region can receive no more than the first.
                    For subIndex = 0 To System.Math.Min(1, candidates.Counter)

                        zoneNr = candidates.Id(subIndex)
                        amountA = regionModifier(zoneNr) * 5 - extraMining(zoneNr)

                        If specialMode = 1 Then
                            amountA += System.Math.Abs(medianWeight) * 2
                        End If

                        If specialMode = 10 Then
                            amountA += System.Math.Abs(medianWeight) * 2
                        End If

                        ' The grant is capped at the region's own weight, its remaining room; a
                        ' modifier of 4 and an extra count of 12 leave room for 20 - 12 = 8, so a
                        ' grant of 25 is cut to 8.
                        If tempValue > amountA Then tempValue = amountA

                        extraMining(zoneNr) += tempValue

                        extraMiningPoints -= tempValue

                    Next subIndex

                End If

                If attempts > 99 Then Exit Do

            Loop

            attempts = 0

            ' Population points favour regions with many mining hexes relative to their population
            ' count. The modifier is added unscaled, and a random factor from Next(50, 400)
            ' percent reshuffles the ranking on every pass.
            Do While popMiningPoints > 0

                attempts = attempts + 1

                candidates = New SimpleList

                For rowIndex = 0 To game.Data.StringListObj(regionList).Length

                    zoneNr = CInt(Val(game.Data.StringListObj(regionList).Data(rowIndex, 0)))

                    If regionActive(zoneNr) = 1 Then

                        tempValue = miningHexCount(zoneNr) * 30 - popMining(zoneNr)

                        tempValue += regionModifier(zoneNr)

                        tempValue = CInt(tempValue * DrawMod.RandyNumber.Next(50, 400) / 100)

                        candidates.Add(zoneNr, tempValue, 0, 0, 0, 0, 0, False, False)
                    End If

                Next rowIndex

                candidates.ReverseSortHighSpeed(False)

                tempValue = System.Math.Max(1, CInt(popMiningPoints / 2))

                If candidates.Counter > -1 Then

                    For subIndex = 0 To System.Math.Min(1, candidates.Counter)

                        zoneNr = candidates.Id(subIndex)

                        ' The cap uses 10 per mining hex while the ranking uses 30, so a region
                        ' with 4 mining hexes and 25 population ranks on 120 - 25 = 95 plus its
                        ' modifier but can take only 40 - 25 = 15.
                        amountA = miningHexCount(zoneNr) * 10 - popMining(zoneNr)

                        If tempValue > amountA Then tempValue = amountA

                        popMining(zoneNr) += tempValue

                        popMiningPoints -= tempValue

                    Next subIndex

                End If

                If attempts > 99 Then Exit Do

            Loop

            attempts = 0

            ' Mineral weight grows with the region's extra and population counts, less a random
            ' share of its current minerals, plus 1 to 5. It is then multiplied by the rounded
            ' square root of the region's capacity, column 3 of the resource list, divided by 4.
            Do While mineralPoints > 0

                attempts = attempts + 1

                candidates = New SimpleList

                For rowIndex = 0 To game.Data.StringListObj(regionList).Length

                    zoneNr = CInt(Val(game.Data.StringListObj(regionList).Data(rowIndex, 0)))

                    amountB = CInt(Val(game.Data.StringListObj(resourceList).GetData(0, zoneNr, 3)))

                    If regionActive(zoneNr) = 1 Then

                        tempValue = extraMining(zoneNr) + popMining(zoneNr) - DrawMod.RandyNumber.Next(0, mineralCount(zoneNr))

                        If tempValue < 0 Then tempValue = 0

                        tempValue += DrawMod.RandyNumber.Next(1, 6)
                        ' CInt(modifier / 20) is rounded to a whole factor, so modifiers from -10
                        ' to 10 have no effect, while -999 gives -50 and turns the weight strongly
                        ' negative.
                        tempValue += tempValue * CInt(regionModifier(zoneNr) / 20)

                        ' A capacity of 4 or less gives CInt(Sqrt(amountB) / 4) = 0 and wipes the
                        ' weight; a capacity of 64 gives a factor of 2.
                        tempValue *= CInt(System.Math.Sqrt(amountB) / 4)

                        ' A region whose minerals in thousands already exceed its capacity gets
                        ' weight 0. The MineralVein zone, while it still has weight, gets a random
                        ' extra below 500 plus half its weight.
                        If CInt(mineralCount(zoneNr) / 1000) > amountB Then tempValue = 0

                        If tempValue > 0 AndAlso MineralVein = zoneNr Then tempValue += DrawMod.RandyNumber.Next(0, 500 + CInt(tempValue / 2))

                        candidates.Add(zoneNr, tempValue, 0, 0, 0, 0, 0, False, False)

                    End If

                Next rowIndex

                candidates.ReverseSortHighSpeed(False)
                ' No cap applies here: each of the top one or two regions receives half the
                ' remaining points, at least 1.
                tempValue = System.Math.Max(1, CInt(mineralPoints / 2))

                If candidates.Counter > -1 Then

                    For subIndex = 0 To System.Math.Min(1, candidates.Counter)

                        zoneNr = candidates.Id(subIndex)

                        mineralCount(zoneNr) += tempValue

                        mineralPoints -= tempValue

                    Next subIndex

                End If

                ' After each pass all three counters are floored at 0 for every region in the
                ' list, active or not.
                For rowIndex = 0 To game.Data.StringListObj(regionList).Length

                    zoneNr = CInt(Val(game.Data.StringListObj(regionList).Data(rowIndex, 0)))

                    If extraMining(zoneNr) < 0 Then extraMining(zoneNr) = 0
                    If mineralCount(zoneNr) < 0 Then mineralCount(zoneNr) = 0
                    If popMining(zoneNr) < 0 Then popMining(zoneNr) = 0

                Next rowIndex

                If attempts > 99 Then Exit Do

            Loop

            ' The year step depends on fastHistory, the two rolls drawn at the start and the map
            ' width; a map wider than 190 always takes the first range of whichever table is used.
            If fastHistory = 1 Then
                currentYear += DrawMod.RandyNumber.Next(45, 100)
            Else

                ' paceRoll below 50 selects the shorter tables. Within the first 400 years, if
                ' bonusRoll is also below 50, steps are shortest, for example Next(10, 40) on a
                ' map wider than 190.
                If paceRoll < 50 Then
                    If startYear + 400 > currentYear And bonusRoll < 50 Then
                        If game.Data.MapObj(0).MapWidth > 190 Or paceRoll < 10 Then
                            currentYear += DrawMod.RandyNumber.Next(10, 40)
                        ElseIf game.Data.MapObj(0).MapWidth > 160 Or paceRoll < 15 Then
                            currentYear += DrawMod.RandyNumber.Next(20, 60)
                        ElseIf game.Data.MapObj(0).MapWidth > 120 Or paceRoll < 20 Then
                            currentYear += DrawMod.RandyNumber.Next(30, 70)
                        ElseIf game.Data.MapObj(0).MapWidth > 80 Or paceRoll < 25 Then
                            currentYear += DrawMod.RandyNumber.Next(40, 80)
                        Else
                            currentYear += DrawMod.RandyNumber.Next(50, 90)
                        End If
                    Else
                        If game.Data.MapObj(0).MapWidth > 190 Or paceRoll < 10 Then
                            currentYear += DrawMod.RandyNumber.Next(40, 70)
                        ElseIf game.Data.MapObj(0).MapWidth > 160 Or paceRoll < 15 Then
                            currentYear += DrawMod.RandyNumber.Next(45, 100)
                        ElseIf game.Data.MapObj(0).MapWidth > 120 Or paceRoll < 20 Then
                            currentYear += DrawMod.RandyNumber.Next(50, 120)
                        ElseIf game.Data.MapObj(0).MapWidth > 80 Or paceRoll < 25 Then
                            currentYear += DrawMod.RandyNumber.Next(50, 150)
                        Else
                            currentYear += DrawMod.RandyNumber.Next(75, 150)
                        End If
                    End If
                Else
                    ' paceRoll of 50 or more uses the long table, and a bonusRoll above 50 adds 50
                    ' more years to every step.
                    If game.Data.MapObj(0).MapWidth > 190 Or paceRoll < 60 Then
                        currentYear += DrawMod.RandyNumber.Next(50, 120)
                    ElseIf game.Data.MapObj(0).MapWidth > 160 Or paceRoll < 65 Then
                        currentYear += DrawMod.RandyNumber.Next(50, 150)
                    ElseIf game.Data.MapObj(0).MapWidth > 120 Or paceRoll < 70 Then
                        currentYear += DrawMod.RandyNumber.Next(75, 150)
                    ElseIf game.Data.MapObj(0).MapWidth > 80 Or paceRoll < 75 Then
                        currentYear += DrawMod.RandyNumber.Next(100, 150)
                    Else
                        currentYear += DrawMod.RandyNumber.Next(125, 150)
                    End If
                    If bonusRoll > 50 Then currentYear += 50
                End If
            End If
            ' Overshooting snaps the year to endYear, which ends the loop. Landing within the last
            ' 50 years pulls back to endYear - 35: with endYear 2000 a step to 1960 becomes 1965,
            ' and the run repeats at 1965 until a step passes 2000.
            If currentYear > endYear Then
                currentYear = endYear
            ElseIf currentYear > endYear - 50 Then
                currentYear = endYear - 35
            End If

        Loop

        ' Writes each zone's final counters back to its region row and stamps its town hex with
        ' the zone id. A town whose zone has any activity becomes a 1000 marker on the colony map.
        For rowIndex = 0 To game.Data.StringListObj(regionList).Length

            zoneNr = CInt(Val(game.Data.StringListObj(regionList).Data(rowIndex, 0)))

            game.Data.StringListObj(regionList).SetData(0, zoneNr, 2, mineralCount(zoneNr), False)
            game.Data.StringListObj(regionList).SetData(0, zoneNr, 3, extraMining(zoneNr), False)
            game.Data.StringListObj(regionList).SetData(0, zoneNr, 4, popMining(zoneNr), False)
            centerX = CInt(Val(game.Data.StringListObj(regionList).GetData(0, zoneNr, 5)))
            centerY = CInt(Val(game.Data.StringListObj(regionList).GetData(0, zoneNr, 6)))

            game.Data.MapObj(0).HexObj(centerX, centerY).SetHexLibVarValue(colonyZoneVar, zoneNr)

            If mineralCount(zoneNr) + extraMining(zoneNr) + popMining(zoneNr) > 0 Then

                colonyMatrix.Value(centerX, centerY) = 1000

            End If

            ' Population hexes: one per 10 population points, chosen in random order from mining
            ' hexes in the zone that are neither marked nor special, and marked 3000. The key mapX
            ' * 1000 + mapY stays unique while mapY is below 1000.
            hexList = New SimpleList
            hexList = New SimpleList
            tempValue = CInt(popMining(zoneNr) / 10)
            If tempValue > 0 Then
                For mapX = 0 To MapWidthX
                    For mapY = 0 To MapHeightY
                        If zoneMatrix.Value(mapX, mapY) = zoneNr Then
                            If miningMatrix.Value(mapX, mapY) > 0 And colonyMatrix.Value(mapX, mapY) = 0 And specialMatrix.Value(mapX, mapY) < 1 Then
                                hexList.Add((mapX * 1000) + mapY, DrawMod.RandyNumber.Next(0, 1000), mapX, mapY, 0, 0, 0, True, False)
                            End If
                        End If
                    Next mapY
                Next mapX
                hexList.ReverseSort()
                If hexList.Counter > -1 Then
                    ' Taking indexes up to Min(Counter, count - 1) places exactly count hexes, or
                    ' every candidate when there are fewer.
                    For subIndex = 0 To System.Math.Min(hexList.Counter, tempValue - 1)
                        mapX = hexList.Data1(subIndex)
                        mapY = hexList.Data2(subIndex)
                        colonyMatrix.Value(mapX, mapY) = 3000
                        game.Data.MapObj(0).HexObj(mapX, mapY).SetHexLibVarValue(colonyZoneVar, zoneNr)
                    Next subIndex
                End If
            End If


            hexList = New SimpleList
            ' Mineral hexes: one per 1000 minerals, marked 2000. The nearest hexes to the town
            ' come first, because 54000 minus the distance ranks the closest highest, and hexes
            ' already taken for population are skipped.
            tempValue = CInt(mineralCount(zoneNr) / 1000)
            If tempValue > 0 Then
                For mapX = 0 To MapWidthX
                    For mapY = 0 To MapHeightY
                        If zoneMatrix.Value(mapX, mapY) = zoneNr Then
                            If colonyMatrix.Value(mapX, mapY) = 0 And specialMatrix.Value(mapX, mapY) < 1 Then
                                tempValue2 = game.HandyFunctionsObj.Distance(mapX, mapY, 0, centerX, centerY, 0, 9999)
                                hexList.Add((mapX * 1000) + mapY, (54000 - tempValue2), mapX, mapY, 0, 0, 0, True, False)
                            End If
                        End If
                    Next mapY
                Next mapX
                hexList.ReverseSort()
                If hexList.Counter > -1 Then
                    For subIndex = 0 To System.Math.Min(hexList.Counter, tempValue - 1)
                        mapX = hexList.Data1(subIndex)
                        mapY = hexList.Data2(subIndex)
                        colonyMatrix.Value(mapX, mapY) = 2000
                        game.Data.MapObj(0).HexObj(mapX, mapY).SetHexLibVarValue(colonyZoneVar, zoneNr)
                    Next subIndex
                End If
            End If

            ' plantMode decides whether plant hexes are placed. Mode 1 needs atmosphere quality up
            ' to 2, hostility up to 1 and some vegetation; mode 3 needs climate flag up to 2,
            ' hostility up to 1 and microbes present; mode 2 places none.
            plantMode = 0

            If atmosphereQuality <= 2 And microbeHostility <= 1 And vegetationLevel > 0 Then
                plantMode = 1
            ElseIf climateFlag <= 2 And microbeHostility <= 1 And alienMicrobes > 0 Then
                plantMode = 3
            Else
                plantMode = 2
            End If

            hexList = New SimpleList
            ' Plant hexes: one per 5 extra points, on unmarked non-special hexes with vegetation 5
            ' to 9 and height up to 1000, nearest first, marked 4000.
            tempValue = CInt(extraMining(zoneNr) / 5)
            If (plantMode = 1 Or plantMode = 3) AndAlso tempValue > 0 Then

                For mapX = 0 To MapWidthX
                    For mapY = 0 To MapHeightY
                        If zoneMatrix.Value(mapX, mapY) = zoneNr And specialMatrix.Value(mapX, mapY) < 1 Then
                            If colonyMatrix.Value(mapX, mapY) = 0 And vegetationMatrix.Value(mapX, mapY) >= 5 And vegetationMatrix.Value(mapX, mapY) <= 9 AndAlso heightMatrix.Value(mapX, mapY) <= 1000 Then
                                tempValue2 = game.HandyFunctionsObj.Distance(mapX, mapY, 0, centerX, centerY, 0, 9999)
                                hexList.Add((mapX * 1000) + mapY, (54000 - tempValue2), mapX, mapY, 0, 0, 0, True, False)
                            End If
                        End If
                    Next mapY
                Next mapX

                hexList.ReverseSort()
                If hexList.Counter > -1 Then
                    For subIndex = 0 To System.Math.Min(hexList.Counter, tempValue - 1)
                        mapX = hexList.Data1(subIndex)
                        mapY = hexList.Data2(subIndex)
                        colonyMatrix.Value(mapX, mapY) = 4000
                        game.Data.MapObj(0).HexObj(mapX, mapY).SetHexLibVarValue(colonyZoneVar, zoneNr)
                    Next subIndex
                End If

            End If

        Next rowIndex


        ' Copies the whole colony matrix into ColonyMap, so every hex gets a value: 0 where
        ' nothing was placed, otherwise its marker.
        tempValue = game.Data.FindLibVar("ColonyMap", libname)

        For mapX = 0 To MapWidthX

            For mapY = 0 To MapHeightY

                game.Data.MapObj(0).HexObj(mapX, mapY).SetHexLibVarValue(tempValue, colonyMatrix.Value(mapX, mapY))

            Next mapY

        Next mapX

        ' The plant text is appended with 9999 in the year column, after all dated rows, and only
        ' if plants took root with a plant level above 0.
        If plantLevel > 0 And plantsTookRoot Then
            game.Data.StringListObj(historyList).AddRow(game.Data.StringListObj(historyList).Length)
            newRow = game.Data.StringListObj(historyList).Length
            game.Data.StringListObj(historyList).Data(newRow, 0) = (9999).ToString
            game.Data.StringListObj(historyList).Data(newRow, 1) = AddCmpData
        End If

        flagsListOut = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 156, 0, 0))

        population = 0
        agriculture = 0
        movement = 0

        ' Population grows with the square root of the stats value above 250, is tapered in bands
        ' and capped at 500, then has 50 added; 1250 gives Sqrt(100) * 20 = 200, tapered to
        ' CInt(150 + 50 * 0.95) = 198, for 248 in total. Values below 250 give 0.
        tempValue = Val(game.Data.StringListObj(statsList).GetData(0, 8, 1))

        If tempValue < 250 Then

            population = 0

        Else
            tempValue2 = CInt((tempValue - 250) / 10)

            tempValue4 = CInt(Math.Sqrt(tempValue2) * 100 / 5)

            tempValue3 = tempValue4

            If tempValue3 > 150 Then tempValue3 = CInt(150 + ((tempValue3 - 150) * 0.95))
            If tempValue3 > 200 Then tempValue3 = CInt(200 + ((tempValue3 - 200) * 0.88))
            If tempValue3 > 250 Then tempValue3 = CInt(250 + ((tempValue3 - 250) * 0.8))
            If tempValue3 > 300 Then tempValue3 = CInt(300 + ((tempValue3 - 300) * 0.7))
            If tempValue3 > 350 Then tempValue3 = CInt(350 + ((tempValue3 - 350) * 0.6))
            If tempValue3 > 400 Then tempValue3 = CInt(400 + ((tempValue3 - 400) * 0.5))
            If tempValue3 > 450 Then tempValue3 = CInt(450 + ((tempValue3 - 450) * 0.3))
            If tempValue3 > 500 Then tempValue3 = 500

            population = tempValue3
            population += 50

        End If

        ' Agriculture is set only when regionId is 0 or less and otherwise stays 0. It falls with
        ' the squared ratio of the distance to 2500: 2500 gives 100, 1250 gives 400 tapered to
        ' 326, and 5000 gives 25 boosted step by step to 74, with a floor of 50 and a cap of 525.
        If regionId <= 0 Then

            tempValue = CInt(100 * (baseDistance / 2500) * (baseDistance / 2500))

            tempValue2 = CInt(100 / tempValue * 100)

            If tempValue2 > 250 Then tempValue2 = CInt(250 + ((tempValue2 - 250) * 0.75))
            If tempValue2 > 300 Then tempValue2 = CInt(300 + ((tempValue2 - 300) * 0.42))
            If tempValue2 > 370 Then tempValue2 = CInt(370 + ((tempValue2 - 370) * 0.25))
            If tempValue2 > 430 Then tempValue2 = CInt(430 + ((tempValue2 - 430) * 0.125))
            If tempValue2 > 500 Then tempValue2 = CInt(500 + ((tempValue2 - 500) * 0.05))
            If tempValue2 > 525 Then tempValue2 = 525

            If tempValue2 < 33 Then tempValue2 = CInt(tempValue2 * 1.5)
            If tempValue2 < 50 Then tempValue2 = CInt(tempValue2 * 1.35)
            If tempValue2 < 66 Then tempValue2 = CInt(tempValue2 * 1.25)
            If tempValue2 < 80 Then tempValue2 = CInt(tempValue2 * 1.15)
            If tempValue2 < 50 Then tempValue2 = 50

            agriculture = tempValue2

        End If

        tempValue = Val(game.Data.StringListObj(infoList).GetData(0, 52, 2))

        tempValue4 = CInt(Val(game.Data.StringListObj(infoList).GetData(0, 17, 2)))
        tempValue2 = CInt(Val(game.Data.StringListObj(infoList).GetData(0, 21, 2)))
        tempValue3 = CInt(Val(game.Data.StringListObj(infoList).GetData(0, 54, 2)))

        ' Movement compares the value in column 52 with 1367: it is linear below that, and squared
        ' above it with tapering bands and a cap of 300. 1000 gives 73, and 2734 gives 400,
        ' tapered to 265, then 177, and finally 156.
        If tempValue > 1367 Then

            movement = CInt((tempValue / 1367) * (tempValue / 1367) * 100)

            If movement > 100 Then movement = CInt(100 + ((movement - 100) * 0.55))
            If movement > 125 Then movement = CInt(125 + ((movement - 125) * 0.37))
            If movement > 150 Then movement = CInt(150 + ((movement - 150) * 0.23))
            If movement > 180 Then movement = CInt(180 + ((movement - 180) * 0.12))
            If movement > 250 Then movement = CInt(250 + ((movement - 250) * 0.05))
            If movement > 300 Then movement = 300

        Else
            movement = CInt((tempValue / 1367) * 100)
        End If

        ' The three results go to columns 63 to 65 of the flags list, with agriculture left at 0
        ' when regionId is positive.
        game.Data.StringListObj(flagsListOut).SetData(0, 63, 2, population, False)
        game.Data.StringListObj(flagsListOut).SetData(0, 64, 2, agriculture, False)
        game.Data.StringListObj(flagsListOut).SetData(0, 65, 2, movement, False)

        ' Called last, after the colony map and every zone id have been written to the hexes.
        Helper_ImplementGraphicSetByMapChanges(1)

    End Sub

End Class
