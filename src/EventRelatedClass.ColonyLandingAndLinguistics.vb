' Rebuilds the map's mining layer for a colony landing, then picks the landing zone and town site
' from that result. ExecMakeColonyLanding copies per-hex library variables into AIMatrix objects
' and turns the sea share and planet data into chance thresholds. It rolls once per hex to place
' coded mining values, can grow lake and cavern clusters, and writes MiningMap back. It then
' scores the zones in the control stringlist and records the winner in the planet and landing
' stringlists. Helper_GetBestTownCoord costs every hex of that zone, reading the MiningMap values
' just written, and returns the first entry of its sorted list. The Helper_GetLinguisticsName
' overloads all delegate to Helper_GetLinguisticsName2 and differ in the list and group they pass
' and in how much of the result they return.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Returns at once when libname is not a loaded library. Row 0 of the planet list supplies
    ''' position, rain, energy and class inputs, and zoneErstellung from the creation-settings list
    ''' shifts most thresholds and levels below: 0 loosens them, while 10, 20 and 30 or more tighten
    ''' them step by step.
    ''' </summary>
    Public Sub ExecMakeColonyLanding(ByVal libname As String, ByVal dataLib As String, ByVal linguisticLib As String, ByVal dat4 As Integer, ByVal datastring As String) '-> altering land for a colonialized town
        If game.Data.FindLibrary(libname) = -1 Then Exit Sub

        Dim CounterZ As Integer
        Dim CounterI As Integer
        Dim mw As Integer = game.Data.MapObj(0).MapWidth
        Dim mh As Integer = game.Data.MapObj(0).MapHeight

        Dim tempValue As Integer
        Dim TempCoord As Coordinate
        Dim TempNeighbour As Coordinate
        Dim bl As Integer

        ' Every AIMatrix below is built from DC2AIObj, so its map and neighbour table are set to
        ' map 0 before any matrix is created.
        game.DC2AIObj.map = game.Data.MapObj(0)
        game.DC2AIObj.SetTempHexNeighbours()

        Dim tempMM1, tempMM2 As AIMatrix

        Dim posix As Integer
        Dim posiy As Integer
        Dim zoneID As Integer
        Dim zoneRID As Integer
        Dim zoneBiome As Integer
        Dim zoneHight As Integer
        Dim zoneZValue As Integer
        Dim zoneAsteroids As Integer
        Dim zoneEnergy As Integer
        Dim zoneTemp As Integer
        Dim zoneRain As Integer
        Dim zoneNotOnStart As Integer
        Dim height As Integer
        Dim width As Integer
        Dim mineChance As Integer
        Dim planetClass As Integer
        Dim planetFlag As Integer
        Dim planetFlag2 As Integer

        Dim planetID As Integer
        Dim nectarID As Integer
        Dim bigControlID As Integer
        Dim playerID As Integer
        Dim ExcentrityControlID As Integer
        Dim raceID As Integer
        Dim LastExcentrityControlID As Integer

        Dim harbourZoneID As Integer

        ' Each CheckStringlistID call resolves a library/number pair, and GetStringListByID turns
        ' the result into an index into StringListObj. The planet, race and landing lists come
        ' from libname, and the zone control and creation settings from dataLib.
        planetID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 86, 0, 0))
        nectarID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 91, 0, 0))
        bigControlID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 123, 0, 0))
        ExcentrityControlID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 156, 0, 0))
        playerID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 130, 0, 0))
        raceID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 131, 0, 0))
        LastExcentrityControlID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 132, 0, 0))

        ' Each setting is read from row 0, column 2 of the planet list, selected by the number in
        ' the second argument. Val gives 0 for a non-numeric cell, so a missing value falls back
        ' to zero instead of failing.
        posix = Val(game.Data.StringListObj(planetID).GetData(0, 76, 2))
        zoneID = Val(game.Data.StringListObj(planetID).GetData(0, 38, 2))
        height = Val(game.Data.StringListObj(planetID).GetData(0, 19, 2))
        width = Val(game.Data.StringListObj(planetID).GetData(0, 18, 2))
        posiy = Val(game.Data.StringListObj(planetID).GetData(0, 21, 2))
        harbourZoneID = Val(game.Data.StringListObj(planetID).GetData(0, 54, 2))
        zoneRID = Val(game.Data.StringListObj(planetID).GetData(0, 14, 2))
        zoneRain = Val(game.Data.StringListObj(planetID).GetData(0, 67, 2))
        zoneEnergy = Val(game.Data.StringListObj(planetID).GetData(0, 15, 2))
        zoneNotOnStart = Val(game.Data.StringListObj(planetID).GetData(0, 41, 2))
        ' zoneErstellung is read from the creation-settings list, not the planet list.
        Dim zoneErstellung As Integer = Val(game.Data.StringListObj(ExcentrityControlID).GetData(0, 42, 2))
        planetClass = Val(game.Data.StringListObj(planetID).GetData(0, 101, 2))
        planetFlag = Val(game.Data.StringListObj(planetID).GetData(0, 107, 2))
        planetFlag2 = Val(game.Data.StringListObj(planetID).GetData(0, 107, 2))

        Dim InnerCounter As Integer
        Dim messageText As String
        Dim zoneIDnew As Integer

        Dim dat1 As Integer
        Dim dat2 As Integer
        Dim dat3 As Integer

        Dim loopZ As Integer

        'Making the stringlist ready
        Do While game.Data.StringListObj(raceID).Length > -1
            ' Removing row 0 until Length reaches -1 empties the race list and the landing list,
            ' so the landing row appended near the end starts from an empty list.
            game.Data.StringListObj(raceID).RemoveRow(0)
        Loop
        Do While game.Data.StringListObj(LastExcentrityControlID).Length > -1
            game.Data.StringListObj(LastExcentrityControlID).RemoveRow(0)
        Loop

        ' Twelve working matrices cover map 0. Several receive library variables whose names
        ' differ from the matrix name (allRain gets HeightMap, allLinguistics gets Zones), so
        ' follow the FindLibVar index assigned to each matrix, not its name.
        Dim allLand As AIMatrix = New AIMatrix(game.DC2AIObj)
        Dim allLinguistics As AIMatrix = New AIMatrix(game.DC2AIObj)
        Dim zoneMiningMap As AIMatrix = New AIMatrix(game.DC2AIObj)
        Dim allRain As AIMatrix = New AIMatrix(game.DC2AIObj)
        Dim playerMatrix As AIMatrix = New AIMatrix(game.DC2AIObj)
        Dim humidityMatrix As AIMatrix = New AIMatrix(game.DC2AIObj)
        Dim allMineral3 As AIMatrix = New AIMatrix(game.DC2AIObj)
        Dim allRainMap As AIMatrix = New AIMatrix(game.DC2AIObj)
        Dim allMineral2 As AIMatrix = New AIMatrix(game.DC2AIObj)
        Dim allRainWinter As AIMatrix = New AIMatrix(game.DC2AIObj)
        Dim allMineral4 As AIMatrix = New AIMatrix(game.DC2AIObj)
        Dim allRainSummer As AIMatrix = New AIMatrix(game.DC2AIObj)

        Dim myZones As SimpleList

        Dim zoneLandIndex As Integer
        Dim zoneHeightIndex As Integer
        Dim zoneRainIndex As Integer
        Dim zoneHumidityIndex As Integer
        Dim zoneTempIndex As Integer
        Dim zoneTempIndex1 As Integer
        Dim zoneTempIndex2 As Integer
        Dim zoneTempIndex3 As Integer
        Dim zoneMineral1 As Integer
        Dim zoneMineral2 As Integer
        Dim zoneMineral4 As Integer
        Dim zoneSeaCount As Integer
        Dim zoneSeaPercentage As Integer
        Dim zoneMiningIndex As Integer

        Dim zoneRow As Integer
        Dim zoneNumber As Integer
        Dim zoneFlag As Integer
        Dim zoneKind As Integer
        Dim zoneHumidity As Integer
        Dim zoneScore As Integer
        Dim specialHexCount As Integer

        Dim waterDiv As Integer
        Dim result As Integer
        Dim result2 As Integer

        Dim desertiness As Single

        ' These are the indices of the per-hex library variables. Vegetation and the seasonal
        ' temperature and rain maps come from libname; Zones, HeightMap and Rain come from
        ' dataLib. The index variables reuse other names: zoneMineral1 holds the RainMap index and
        ' zoneTempIndex3 the RainMapWinter index.
        zoneLandIndex = game.Data.FindLibVar("VegetationMap", libname)
        zoneRainIndex = game.Data.FindLibVar("Zones", dataLib)
        zoneHeightIndex = game.Data.FindLibVar("HeightMap", dataLib)
        zoneHumidityIndex = game.Data.FindLibVar("Rain", dataLib)
        zoneTempIndex1 = game.Data.FindLibVar("TemperatureMapWinter", libname)
        zoneTempIndex = game.Data.FindLibVar("TemperatureMap", libname)
        zoneTempIndex2 = game.Data.FindLibVar("TemperatureMapSummer", libname)
        zoneTempIndex3 = game.Data.FindLibVar("RainMapWinter", libname)
        zoneMineral1 = game.Data.FindLibVar("RainMap", libname)
        zoneMineral4 = game.Data.FindLibVar("RainMapSummer", libname)

        zoneSeaCount = 0

        ' Both loops run 0 To mw and 0 To mh inclusive. Each hex's variables are copied once so
        ' later passes read the matrices, not the hexes. zoneMiningMap starts at 0, meaning no
        ' deposit, and sea hexes are counted for the sea share.
        For CounterZ = 0 To mw
            For CounterI = 0 To mh

                '1. Werte holen
                allLand.Value(CounterZ, CounterI) = game.Data.MapObj(0).HexObj(CounterZ, CounterI).GetHexLibVarValue(zoneLandIndex)
                allLinguistics.Value(CounterZ, CounterI) = game.Data.MapObj(0).HexObj(CounterZ, CounterI).GetHexLibVarValue(zoneRainIndex)
                allRain.Value(CounterZ, CounterI) = game.Data.MapObj(0).HexObj(CounterZ, CounterI).GetHexLibVarValue(zoneHeightIndex)
                zoneMiningMap.Value(CounterZ, CounterI) = 0
                playerMatrix.Value(CounterZ, CounterI) = game.Data.MapObj(0).HexObj(CounterZ, CounterI).GetHexLibVarValue(zoneHumidityIndex)
                humidityMatrix.Value(CounterZ, CounterI) = game.Data.MapObj(0).HexObj(CounterZ, CounterI).GetHexLibVarValue(zoneTempIndex1)
                allMineral2.Value(CounterZ, CounterI) = game.Data.MapObj(0).HexObj(CounterZ, CounterI).GetHexLibVarValue(zoneTempIndex1)
                allMineral3.Value(CounterZ, CounterI) = game.Data.MapObj(0).HexObj(CounterZ, CounterI).GetHexLibVarValue(zoneTempIndex)
                allMineral4.Value(CounterZ, CounterI) = game.Data.MapObj(0).HexObj(CounterZ, CounterI).GetHexLibVarValue(zoneTempIndex2)
                allRainWinter.Value(CounterZ, CounterI) = game.Data.MapObj(0).HexObj(CounterZ, CounterI).GetHexLibVarValue(zoneTempIndex3)
                allRainMap.Value(CounterZ, CounterI) = game.Data.MapObj(0).HexObj(CounterZ, CounterI).GetHexLibVarValue(zoneMineral1)
                allRainSummer.Value(CounterZ, CounterI) = game.Data.MapObj(0).HexObj(CounterZ, CounterI).GetHexLibVarValue(zoneMineral4)

                If game.HandyFunctionsObj.IsHexSea(CounterZ, CounterI, 0) = True Then
                    zoneSeaCount += 1
                End If
            Next
        Next

        ' The sea share is a whole-number percentage relative to mw*mh. For example, 3500 sea
        ' hexes with mw 100 and mh 50 give 70.
        zoneSeaPercentage = (zoneSeaCount * 100) / (mw * mh)
        ' zoneMineral2 saves the planet energy before the sea boost. The formulas below use it,
        ' and zoneEnergy is restored from it once the thresholds are fixed.
        zoneMineral2 = zoneEnergy

        ' A higher sea share multiplies energy by a larger random factor, and below 33 percent
        ' energy stays unchanged. Only the first matching band applies: 70 percent hits the >= 66
        ' band, so energy 100 becomes somewhere from 130 to about 170.
        If zoneSeaPercentage > 94 Then
            zoneEnergy = zoneEnergy * RandyNumber.Next(160, 200) / 100
        ElseIf zoneSeaPercentage > 80 Then
            zoneEnergy = zoneEnergy * RandyNumber.Next(150, 190) / 100
        ElseIf zoneSeaPercentage > 80 Then
            zoneEnergy = zoneEnergy * RandyNumber.Next(140, 180) / 100
        ElseIf zoneSeaPercentage >= 66 Then
            zoneEnergy = zoneEnergy * RandyNumber.Next(130, 170) / 100
        ElseIf zoneSeaPercentage >= 50 Then
            zoneEnergy = zoneEnergy * RandyNumber.Next(120, 150) / 100
        ElseIf zoneSeaPercentage >= 33 Then
            zoneEnergy = zoneEnergy * RandyNumber.Next(110, 130) / 100
        End If

        ' waterDiv stays 0 unless posix is below 1. In that case a positive rain value adds a
        ' small random base of 3 or more, plus three times rain squared; rain 2 gives the base
        ' plus 12.
        If posix < 1 Then
            If zoneRain > 0 Then
                waterDiv = 3 + RandyNumber.Next(0, 5)
            End If
            waterDiv = waterDiv + (zoneRain * zoneRain * 3)
        End If

        ' These thresholds are per thousand for the per-hex rolls below: zoneHight drives lakes,
        ' zoneZValue caverns, mineChance the 40000 codes and zoneAsteroids the 50000 codes. With
        ' boosted energy 150 and base energy 100, zoneHight is 8 plus a small random amount and
        ' zoneZValue is 3 plus 0 to 2.
        zoneHight = CInt(zoneEnergy / 18) + RandyNumber.Next(2, 6)

        zoneZValue = CInt(zoneEnergy / 45) + CInt(Math.Max(0, zoneMineral2 - 100) / 15) + RandyNumber.Next(0, 3)

        ' With navy enabled the energy divisor is 125 instead of 55, so this deposit type starts
        ' rarer; the navy block below can raise it again on watery maps.
        If game.EventRelatedObj.Helper_NavyEnabled() = True Then
            mineChance = CInt(zoneEnergy / 125) + CInt(Math.Max(0, zoneMineral2 - 125) / 15) + RandyNumber.Next(0, 2)
        Else
            mineChance = CInt(zoneEnergy / 55) + CInt(Math.Max(0, zoneMineral2 - 125) / 15) + RandyNumber.Next(0, 2)
        End If

        ' The asteroid threshold grows with height and with how far posiy lies below 1000. For
        ' example, posiy 600 adds CInt(400/100) = 4.
        zoneAsteroids = CInt(height / 50) + RandyNumber.Next(0, 4)

        zoneAsteroids = zoneAsteroids + CInt(Math.Max(0, 1000 - posiy) / 100)

        ' zoneErstellung 0 raises three thresholds, 10 raises them by one each, and any other
        ' value leaves them unchanged.
        If zoneErstellung = 0 Then
            zoneZValue = zoneZValue + 2
            zoneHight = zoneHight + 3
            zoneAsteroids = zoneAsteroids + 3
        ElseIf zoneErstellung = 10 Then
            zoneZValue = zoneZValue + 1
            zoneHight = zoneHight + 1
            zoneAsteroids = zoneAsteroids + 1
        End If
        ' The clamps run in this order: zoneHight at least 7, zoneZValue at most a quarter of
        ' zoneHight and then at least 2, mineChance at most a third of zoneZValue and then at
        ' least 2, and zoneAsteroids at least 10. Each lower bound is applied after its cap, so it
        ' wins when the cap is smaller: zoneZValue 5 caps mineChance at CInt(5/3) = 2.
        If zoneHight < 7 Then
            zoneHight = 7
        End If
        If zoneZValue > CInt(zoneHight / 4) Then
            zoneZValue = CInt(zoneHight / 4)
        End If
        If zoneZValue < 2 Then
            zoneZValue = 2
        End If

        If mineChance > CInt(zoneZValue / 3) Then
            mineChance = CInt(zoneZValue / 3)
        End If
        If mineChance < 2 Then
            mineChance = 2
        End If
        If zoneAsteroids < 10 Then
            zoneAsteroids = 10
        End If

        Dim currentNavyModifier As Single

        ' On navy maps only, the modifier is 100/max(5, 100 - sea%)/6, scaled by zoneErstellung
        ' (zero at 30 or more), minus 1, and thresholds grow only when the result is positive. Sea
        ' 95 with zoneErstellung 0 gives 20/6 - 1 ≈ 2.33, so zoneHight 10 becomes 10 + CInt(23.3)
        ' = 33. Sea 70 gives about -0.44 and changes nothing. The max(5, …) keeps the divisor
        ' above zero on an all-sea map.
        If game.EventRelatedObj.Helper_NavyEnabled() = True Then
            currentNavyModifier = CSng(100 / Math.Max(5, (100 - zoneSeaPercentage))) ' 1=100/100  0,5=100/200  0,25 =100/400
            currentNavyModifier = currentNavyModifier / 6 'x hier wird der unterteiler in sechs teile zerlegt

            If zoneErstellung = 10 Then
                currentNavyModifier = currentNavyModifier * 0.75
            End If
            If zoneErstellung = 20 Then
                currentNavyModifier = currentNavyModifier / 2
            End If
            If zoneErstellung >= 30 Then
                currentNavyModifier = 0
            End If

            currentNavyModifier = currentNavyModifier - 1
            If currentNavyModifier > 0 Then
                waterDiv = waterDiv + CInt(0.25 * waterDiv * currentNavyModifier)
                zoneZValue = zoneZValue + CInt(1.75 * zoneZValue * currentNavyModifier)
                zoneHight = zoneHight + CInt(zoneHight * currentNavyModifier)
                mineChance = mineChance + CInt(2.5 * mineChance * currentNavyModifier)
            End If
        End If

        ' Restores the unboosted energy; from here zoneEnergy only sets the cluster levels (dat3).
        zoneEnergy = zoneMineral2

        ' Hexes that receive a lake or cavern in the scatter pass are marked with 1 here, and
        ' these marks seed the cluster pass.
        Dim allLakes As AIMatrix = New AIMatrix(game.DC2AIObj)
        Dim allCaverns As AIMatrix = New AIMatrix(game.DC2AIObj)

        ' In the scatter pass, desertiness scales a roll of 1 to 1000, so each threshold acts as a
        ' chance per thousand and a larger desertiness makes a deposit less likely.
        For CounterZ = 0 To mw
            For CounterI = 0 To mh
                '2. Hier wird die Changes vorgenommen

                If game.HandyFunctionsObj.IsHexHarbourOrSea(CounterZ, CounterI, 0) = True Then
                    ' Sea and harbour hexes get 999, which lifts the scaled roll to at least 999,
                    ' so they pass a check only when its threshold reaches that. Land hexes use
                    ' allRain (the HeightMap values): above 999 halves the factor and below 300
                    ' doubles it.
                    desertiness = 999
                ElseIf allRain.Value(CounterZ, CounterI) > 999 Then
                    desertiness = 0.5
                ElseIf allRain.Value(CounterZ, CounterI) < 300 Then
                    desertiness = 2
                Else
                    desertiness = 1
                End If

                ' A hex with any on-map neighbour in a different Zones value doubles its factor
                ' once, and Exit For stops further doubling. As a result, zone borders are half as
                ' likely to get deposits.
                For InnerCounter = 1 To 6
                    TempNeighbour = game.HandyFunctionsObj.HexNeighbour(CounterZ, CounterI, 0, InnerCounter)
                    If TempNeighbour.onmap = True Then
                        If allLinguistics.Value(TempNeighbour.x, TempNeighbour.y) <> allLinguistics.Value(CounterZ, CounterI) Then
                            desertiness = desertiness * 2
                            Exit For
                        End If
                    End If
                Next

                ' Landscape type 44 is skipped. The checks cascade, with each failed roll drawing
                ' a fresh one for the next type, so a hex gets at most one deposit. The stored
                ' value is type × 10000 + level × 1000 + a random amount; a cavern with level 5
                ' and amount 150 stores 35150.
                If game.Data.MapObj(0).HexObj(CounterZ, CounterI).LandscapeType <> 44 Then
                    result = CInt(desertiness * RandyNumber.Next(1, 1000))
                    If result <= mineChance Then
                        result2 = RandyNumber.Next(2, 10)
                        zoneMiningMap.Value(CounterZ, CounterI) = 40000 + (result2 * 1000) + RandyNumber.Next(20, 120)
                    Else
                        result = CInt(desertiness * RandyNumber.Next(1, 1000))
                        If result <= zoneZValue Then
                            result2 = RandyNumber.Next(3, 10)
                            ' And evaluates both sides, so the 0 to 99 roll is drawn even when
                            ' zoneErstellung is below 10. At zoneErstellung 10 or more, a quarter
                            ' of caverns get a lower level.
                            If RandyNumber.Next(0, 100) < 25 And zoneErstellung >= 10 Then
                                result2 = RandyNumber.Next(1, 4)
                            End If
                            zoneMiningMap.Value(CounterZ, CounterI) = 30000 + (result2 * 1000) + RandyNumber.Next(100, 300)
                            allCaverns.Value(CounterZ, CounterI) = 1
                        Else
                            result = CInt(desertiness * RandyNumber.Next(1, 1000))
                            If result <= zoneHight Then
                                result2 = RandyNumber.Next(4, 10)
                                If RandyNumber.Next(0, 100) < 33 And zoneErstellung >= 10 Then
                                    result2 = RandyNumber.Next(1, 5)
                                End If
                                zoneMiningMap.Value(CounterZ, CounterI) = 20000 + (result2 * 1000) + RandyNumber.Next(200, 700)
                                allLakes.Value(CounterZ, CounterI) = 1
                            Else
                                result = CInt(desertiness * RandyNumber.Next(1, 1000))
                                If result <= waterDiv Then
                                    result2 = RandyNumber.Next(5, 10)
                                    zoneMiningMap.Value(CounterZ, CounterI) = 10000 + (result2 * 1000) + RandyNumber.Next(300, 999)
                                Else
                                    result = CInt(desertiness * RandyNumber.Next(1, 1000))
                                    If result <= zoneAsteroids Then
                                        result2 = RandyNumber.Next(6, 10)
                                        zoneMiningMap.Value(CounterZ, CounterI) = 50000 + (result2 * 1000) + RandyNumber.Next(600, 999)
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        Next

        ' The cluster pass runs only when planetFlag2 is below 1. loopZ 1 grows lakes (20000
        ' codes) and loopZ 2 grows caverns (30000 codes), each from its own marks.
        If planetFlag2 < 1 Then
            For loopZ = 1 To 2
                If loopZ = 1 Then
                    tempMM1 = allLakes.Clone
                End If
                If loopZ = 2 Then
                    tempMM1 = allCaverns.Clone
                End If
                ' tempMM2 keeps the matrix state that each placement restarts from.
                tempMM2 = tempMM1.Clone

                bl = 0
                tempMM1.ExpandAndAddValueForAnyRegime(199, False, 9999, True)

                Dim doLoop As Boolean = True
                ' A candidate needs an expanded value above minFillNumber. Lower zoneErstellung
                ' lowers this bar and raises cluster levels through zoneLimitModifier. Caverns
                ' double the bar, so 15 becomes 30.
                Dim minFillNumber As Integer = 15
                Dim zoneLimitModifier As Integer = 0
                If zoneErstellung <= 0 Then
                    minFillNumber = 13
                    zoneLimitModifier = 1
                End If
                If zoneErstellung >= 20 Then
                    minFillNumber = 18
                    zoneLimitModifier = -1
                End If
                If zoneErstellung >= 30 Then
                    minFillNumber = 25
                    zoneLimitModifier = -1
                End If
                If loopZ = 2 Then
                    minFillNumber = minFillNumber * 2
                End If
                Dim mover As Integer

                Dim tempList As New SimpleList
                mover = 0
                ' Each pass rebuilds the candidate list, places one site and re-expands. bl is
                ' reset only per loopZ, so it keeps growing by the land-hex count of every pass.
                Do While doLoop = True
                    doLoop = False
                    mover = mover + 1
                    tempList = New SimpleList
                    For CounterZ = 0 To mw
                        For CounterI = 0 To mh
                            If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(CounterZ, CounterI).LandscapeType).IsSea = False Then
                                If game.Data.MapObj(0).HexObj(CounterZ, CounterI).LandscapeType <> 44 Then
                                    bl = bl + 1

                                    If tempMM1.Value(CounterZ, CounterI) > minFillNumber Then

                                        If zoneMiningMap.Value(CounterZ, CounterI) <= 0 Then
                                            ' The key is x*1000 + y, and the weight is the
                                            ' expanded value plus a random 0 to 9 as a tiebreak.
                                            ' Only land hexes that are not type 44 and have no
                                            ' deposit yet qualify, so a placed hex drops out on
                                            ' the next pass.
                                            tempList.Add((CounterZ * 1000) + CounterI, (tempMM1.Value(CounterZ, CounterI)) + RandyNumber.Next(0, 10), CounterZ, CounterI, 0, 0, 0, True, False)
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    Next
                    ' Counter is -1 for an empty list. When candidates exist, the first entry
                    ' after ReverseSortHighSpeed becomes the next site.
                    If tempList.Counter > -1 Then
                        doLoop = True
                        tempList.ReverseSortHighSpeed(False)

                        dat1 = tempList.Data1(0)
                        dat2 = tempList.Data2(0)

                        ' The level dat3 is a random base plus zoneLimitModifier, +1 for each
                        ' energy step above 140, 190 and 250, and -1 below 75 and again below 50.
                        ' It is floored at 1, then up to two 33 percent rolls drop it to 1 at
                        ' higher zoneErstellung. Energy 200 with zoneErstellung 0 gives base + 3,
                        ' e.g. 6, so a lake stores 26000 plus a random 50 to 250.
                        dat3 = RandyNumber.Next(2, 4)
                        dat3 = dat3 + zoneLimitModifier
                        If zoneEnergy > 140 Then
                            dat3 = dat3 + 1
                        End If
                        If zoneEnergy > 190 Then
                            dat3 = dat3 + 1
                        End If
                        If zoneEnergy > 250 Then
                            dat3 = dat3 + 1
                        End If

                        If zoneEnergy < 75 Then
                            dat3 = dat3 - 1
                        End If

                        If zoneEnergy < 50 Then
                            dat3 = dat3 - 1
                        End If

                        If dat3 < 1 Then
                            dat3 = 1
                        End If
                        If RandyNumber.Next(0, 100) < 33 And zoneErstellung >= 10 And dat3 >= 2 Then
                            dat3 = 1
                        End If
                        If RandyNumber.Next(0, 100) < 33 And zoneErstellung >= 20 And dat3 >= 2 Then
                            dat3 = 1
                        End If

                        If loopZ = 1 Then
                            zoneMiningMap.Value(dat1, dat2) = 20000 + (dat3 * 1000) + CInt(RandyNumber.Next(50, 250) / 1)
                        End If
                        If loopZ = 2 Then
                            ' Cavern amounts are halved, so they come out at roughly 25 to 125.
                            zoneMiningMap.Value(dat1, dat2) = 30000 + (dat3 * 1000) + CInt(RandyNumber.Next(50, 250) / 2)
                        End If
                        ' The new site is marked in a copy of the saved state, which is
                        ' re-expanded and saved, so each placement shifts the candidate values of
                        ' the next pass.
                        tempMM1 = tempMM2.Clone

                        tempMM1.Value(dat1, dat2) = 1
                        tempMM1.ExpandAndAddValueForAnyRegime(199, False, 9999, True)
                        tempMM2 = tempMM1.Clone
                    End If
                    ' Passes stop after 51 passes, when no candidate remains, or when Counter
                    ' falls below both bl/100 and loopZ × 900.
                    If mover > 50 Then
                        doLoop = False
                    End If
                    If tempList.Counter < CInt(bl / 100) And tempList.Counter < (loopZ * 900) Then
                        doLoop = False
                    End If
                Loop
            Next
        End If

        'zoneMiningMap
        zoneMiningIndex = game.Data.FindLibVar("MiningMap", libname)
        ' Writes the mining layer to MiningMap on every hex, replacing what it held before.
        ' Helper_GetBestTownCoord reads these values later in this method.
        For CounterZ = 0 To mw
            For CounterI = 0 To mh
                game.Data.MapObj(0).HexObj(CounterZ, CounterI).SetHexLibVarValue(zoneMiningIndex, zoneMiningMap.Value(CounterZ, CounterI))
            Next
        Next

        ' tempValue starts from 6500 to 7800. It drops by 500 on a one-in-three roll, or otherwise
        ' by 1000 on a 5 percent roll. planetClass 1, planetFlag 1 and planetClass 10 then replace
        ' it with their own ranges, with later checks overriding earlier ones.
        tempValue = RandyNumber.Next(6500, 7800)
        If RandyNumber.Next(0, 100) < 33 Then
            tempValue = tempValue - 500
        ElseIf RandyNumber.Next(0, 100) < 5 Then
            tempValue = tempValue - 1000
        End If

        If planetClass = 1 Then
            tempValue = RandyNumber.Next(6600, 7840)
        End If
        If planetFlag = 1 Then
            tempValue = RandyNumber.Next(7700, 7840)
        End If

        If planetClass = 10 And planetFlag = 1 Then
            tempValue = RandyNumber.Next(6200, 6940)
        ElseIf planetClass = 10 Then
            tempValue = RandyNumber.Next(6600, 7240)
        End If

        ' zoneBiome and zoneTemp are plain random values, stored unchanged in columns 69 and 70.
        zoneBiome = RandyNumber.Next(7980, 8010)
        zoneTemp = RandyNumber.Next(8200, 8300)
        ' A new name from linguistics category 2, stored in column 72 of the planet row.
        messageText = game.EventRelatedObj.Helper_GetLinguisticsName(linguisticLib, 2, 0, 0, -1, -1)

        ' zoneIDnew stays -1 when no control row qualifies, and -1 is then what gets stored.
        zoneIDnew = -1

        myZones = New SimpleList
        ' Walks the zone control list from its last row down to 0, so RemoveRow does not shift
        ' rows that are still to be visited. A row whose zone number owns no hex in the Zones
        ' matrix is removed, which ensures the scoring loop below divides by a hex count of at
        ' least 1.
        zoneRow = game.Data.StringListObj(bigControlID).Length
        Do While zoneRow >= 0
            zoneNumber = CInt(Val(game.Data.StringListObj(bigControlID).Data(zoneRow, 0)))
            zoneFlag = CInt(Val(game.Data.StringListObj(bigControlID).Data(zoneRow, 1)))
            zoneKind = CInt(Val(game.Data.StringListObj(bigControlID).Data(zoneRow, 2)))
            zoneHumidity = CInt(Val(game.Data.StringListObj(bigControlID).Data(zoneRow, 3)))

            zoneTempIndex1 = 0
            zoneTempIndex2 = 0
            zoneTempIndex3 = 0
            For CounterZ = 0 To mw
                For CounterI = 0 To mh
                    If allLinguistics.Value(CounterZ, CounterI) = zoneNumber Then

                        zoneTempIndex1 = zoneTempIndex1 + CInt((allRainWinter.Value(CounterZ, CounterI) + allRainSummer.Value(CounterZ, CounterI) + allRainMap.Value(CounterZ, CounterI) + allRainMap.Value(CounterZ, CounterI)) / 4)
                        zoneTempIndex2 = zoneTempIndex2 + Math.Min(Math.Min(allMineral2.Value(CounterZ, CounterI), allMineral4.Value(CounterZ, CounterI)), allMineral3.Value(CounterZ, CounterI))

                        zoneTempIndex3 = zoneTempIndex3 + 1
                    End If
                Next
            Next

            If zoneTempIndex3 < 1 Then
                game.Data.StringListObj(bigControlID).RemoveRow(zoneRow)
            End If

            zoneRow = zoneRow - 1
        Loop

        'check landmass Zones
        For zoneRow = 0 To game.Data.StringListObj(bigControlID).Length
            ' Scores each remaining zone. zoneTempIndex1 becomes the average of (winter + summer +
            ' 2 × RainMap)/4, and zoneTempIndex2 the average of each hex's lowest value across the
            ' three temperature maps. Hexes of landscape type 44 are counted in specialHexCount.
            zoneNumber = CInt(Val(game.Data.StringListObj(bigControlID).Data(zoneRow, 0)))
            zoneFlag = CInt(Val(game.Data.StringListObj(bigControlID).Data(zoneRow, 1)))
            zoneKind = CInt(Val(game.Data.StringListObj(bigControlID).Data(zoneRow, 2)))
            zoneHumidity = CInt(Val(game.Data.StringListObj(bigControlID).Data(zoneRow, 3)))

            zoneTempIndex1 = 0
            zoneTempIndex2 = 0
            zoneTempIndex3 = 0
            specialHexCount = 0
            For CounterZ = 0 To mw
                For CounterI = 0 To mh
                    If allLinguistics.Value(CounterZ, CounterI) = zoneNumber Then

                        zoneTempIndex1 = zoneTempIndex1 + CInt((allRainWinter.Value(CounterZ, CounterI) + allRainSummer.Value(CounterZ, CounterI) + allRainMap.Value(CounterZ, CounterI) + allRainMap.Value(CounterZ, CounterI)) / 4)
                        zoneTempIndex2 = zoneTempIndex2 + Math.Min(Math.Min(allMineral2.Value(CounterZ, CounterI), allMineral4.Value(CounterZ, CounterI)), allMineral3.Value(CounterZ, CounterI))
                        If game.Data.MapObj(0).HexObj(CounterZ, CounterI).LandscapeType = 44 Then
                            specialHexCount = specialHexCount + 1
                        End If

                        zoneTempIndex3 = zoneTempIndex3 + 1
                    End If
                Next
            Next

            zoneTempIndex1 = CInt(zoneTempIndex1 / zoneTempIndex3)
            zoneTempIndex2 = CInt(zoneTempIndex2 / zoneTempIndex3)

            zoneScore = 0

            ' Rain term: above 15 adds 100 per point over 15, 0 to 15 gives 1500 minus 100 per
            ' point, and a negative value gives 1500 plus 350 per point.
            If zoneTempIndex1 > 15 Then
                zoneScore = zoneScore + ((zoneTempIndex1 - 15) * 100)
            ElseIf zoneTempIndex1 > -1 Then
                zoneScore = zoneScore + 1500 - (zoneTempIndex1 * 100)
            Else
                zoneScore = zoneScore + 1500 + (350 * Math.Abs(zoneTempIndex1))
            End If

            ' Temperature term: below 500 gives 500 plus 10 per point under 500, 500 to 1000 gives
            ' 1000 minus the value, and above 1000 gives a fifth of the excess. Rain 10 and
            ' temperature 600 give 500 + 400 = 900.
            If zoneTempIndex2 < 500 Then
                zoneScore = zoneScore + 500 + ((500 - zoneTempIndex2) * 10)
            ElseIf zoneTempIndex2 <= 1000 Then
                zoneScore = zoneScore + (500 - (zoneTempIndex2 - 500))
            Else
                zoneScore = zoneScore + CInt((zoneTempIndex2 - 1000) / 5)
            End If

            ' Zones of kind 2 add 250 and then double.
            If zoneKind = 2 Then
                zoneScore = zoneScore + 250
                zoneScore = zoneScore * 2
            End If

            ' The share of type 44 hexes raises the score. Two special hexes out of 19 with score
            ' 900 add ceil(900 × 8 / 20) = 360.
            zoneScore = zoneScore + CInt(Math.Ceiling((zoneScore * (specialHexCount * 4)) / (zoneTempIndex3 + 1)))

            If zoneScore < 0 Then
                zoneScore = 0
            End If
            ' Negatives are clipped first, then the score is divided by the square root of column
            ' 3, so 900 with 4 gives 450. Only rows flagged 1 in column 1 become candidates.
            zoneScore = CInt(zoneScore / Math.Sqrt(zoneHumidity))

            If zoneFlag = 1 Then
                myZones.Add(zoneNumber, zoneScore, 0, 0, 0, 0, 0, True, False)
            End If
        Next

        ' After Sort(), the zone number of the first candidate becomes the landing zone.
        myZones.Sort()

        If myZones.Counter > -1 Then
            zoneIDnew = myZones.Id(0)
        End If

        ' Results go to row 0 of the planet list, columns 68 to 72.
        game.Data.StringListObj(planetID).SetData(0, 68, 2, tempValue, False)
        game.Data.StringListObj(planetID).SetData(0, 69, 2, zoneBiome, False)
        game.Data.StringListObj(planetID).SetData(0, 70, 2, zoneTemp, False)
        game.Data.StringListObj(planetID).SetData(0, 71, 2, zoneIDnew, False)
        game.Data.StringListObj(planetID).SetData(0, 72, 2, messageText, False)

        ' Appends a row and puts the chosen zone in its column 0. The SetData calls then address
        ' the row whose column 0 equals zoneIDnew, storing the tag, a random value and, when a
        ' site was found, the town coordinates in columns 5 and 6.
        game.Data.StringListObj(LastExcentrityControlID).AddRow(game.Data.StringListObj(LastExcentrityControlID).Length)
        Dim last_plan_length As Integer
        last_plan_length = game.Data.StringListObj(LastExcentrityControlID).Length
        game.Data.StringListObj(LastExcentrityControlID).Data(last_plan_length, 0) = zoneIDnew.ToString
        game.Data.StringListObj(LastExcentrityControlID).SetData(0, zoneIDnew, 1, "Landing", False)
        game.Data.StringListObj(LastExcentrityControlID).SetData(0, zoneIDnew, 2, RandyNumber.Next(5, 20), False)
        ' Must run after the MiningMap write above, because the town search penalises hexes that
        ' hold deposits.
        TempCoord = Helper_GetBestTownCoord(zoneIDnew, libname, dataLib)

        If TempCoord.onmap = True Then
            game.Data.StringListObj(LastExcentrityControlID).SetData(0, zoneIDnew, 5, TempCoord.x, False)
            game.Data.StringListObj(LastExcentrityControlID).SetData(0, zoneIDnew, 6, TempCoord.y, False)
        End If

        ' Called last, after every map and stringlist write in this method.
        Helper_ImplementGraphicSetByMapChanges(1)

    End Sub

    ''' <summary>
    ''' Picks a town hex in zoneId. Each hex of the zone whose landscape type maps to a base value
    ''' below 999 in the SE_Data list gets a cost, and the first entry after SortHighSpeed is
    ''' returned. When the zone has no eligible hex, the result is 0,0 with onmap False.
    ''' </summary>
    Public Function Helper_GetBestTownCoord(ByVal zoneId As Integer, ByVal randomlibname As String, ByVal datalibname As String) As Coordinate
        Dim TempNeighbour As Coordinate
        Dim TempCoord2 As Coordinate

        Dim TempArray As AIMatrix
        Dim TempArray3 As AIMatrix

        Dim InnerCounter As Integer
        Dim InnerCounter2 As Integer
        Dim InnerInnerCounter As Integer
        Dim CounterZ As Integer
        Dim CounterI As Integer
        Dim DevidingValue As Integer
        Dim BaseLandId As Integer

        Dim LCoord As Coordinate 'lazy coord
        Dim data1 As Integer
        Dim data2 As Integer

        Dim LandscapeBuildDatatype As Integer
        Dim CurrentSorter As SimpleList

        Dim SearchID As Integer
        Dim LandBlockZone As Integer
        Dim LandBlockzone_tmp As Integer

        Dim mw As Integer
        Dim mh As Integer
        Dim dataX As Integer
        Dim dataY As Integer
        Dim TempArray4 As AIMatrix = New AIMatrix(game.DC2AIObj)
        Dim TempArray6 As AIMatrix

        TempArray3 = New AIMatrix(game.DC2AIObj)
        TempArray = New AIMatrix(game.DC2AIObj)
        TempArray6 = New AIMatrix(game.DC2AIObj)

        SearchID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 371, 0, 0))

        LandscapeBuildDatatype = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datalibname, 123, 0, 0))

        ' Columns 1 and 2 of the zone's control row. When both are 1, inland hexes get a large
        ' penalty below.
        LandBlockZone = Val(game.Data.StringListObj(LandscapeBuildDatatype).GetData(0, zoneId, 1))
        LandBlockzone_tmp = Val(game.Data.StringListObj(LandscapeBuildDatatype).GetData(0, zoneId, 2))

        ' dataY holds the width and dataX the height. The loops run x over dataY and y over dataX,
        ' both inclusive.
        dataY = game.Data.MapObj(0).MapWidth
        dataX = game.Data.MapObj(0).MapHeight

        'Get height
        Dim allHeight As Integer
        Dim allRain As Integer
        Dim allEnergy As Integer

        allHeight = game.Data.FindLibVar("HeightMap", randomlibname)
        data2 = game.Data.FindLibVar("Zones", datalibname)
        allRain = game.Data.FindLibVar("RainMap", randomlibname)
        ' allEnergy first holds the MiningMap variable index and is later reused as each hex's
        ' cost.
        allEnergy = game.Data.FindLibVar("MiningMap", randomlibname)

        For CounterZ = 0 To dataY
            For CounterI = 0 To dataX

                '1. Werte holen
                TempArray.Value(CounterZ, CounterI) = game.Data.MapObj(0).HexObj(CounterZ, CounterI).GetHexLibVarValue(allHeight)
                ' Besides loading the layers, this sums the zone's coordinates: mh collects x and
                ' mw collects y. After dividing by the count data1 they hold the zone's centroid,
                ' and with no hex they stay 0.
                TempArray4.Value(CounterZ, CounterI) = game.Data.MapObj(0).HexObj(CounterZ, CounterI).GetHexLibVarValue(data2)
                TempArray3.Value(CounterZ, CounterI) = game.Data.MapObj(0).HexObj(CounterZ, CounterI).GetHexLibVarValue(allRain)
                TempArray6.Value(CounterZ, CounterI) = game.Data.MapObj(0).HexObj(CounterZ, CounterI).GetHexLibVarValue(allEnergy)

                If TempArray4.Value(CounterZ, CounterI) = zoneId Then
                    mh = mh + CounterZ
                    mw = mw + CounterI
                    data1 = data1 + 1
                End If
            Next
        Next

        If data1 > 0 Then

            mh = mh / data1
            mw = mw / data1

        End If

        CurrentSorter = New SimpleList

        For CounterZ = 0 To dataY
            For CounterI = 0 To dataX
                If TempArray4.Value(CounterZ, CounterI) = zoneId Then

                    ' BaseLandId is looked up by the hex's landscape type in column 1 of the
                    ' SE_Data list. A value of 999 or more excludes the hex, and a positive value
                    ' multiplies the final cost.
                    BaseLandId = Val(game.Data.StringListObj(SearchID).GetData(0, game.Data.MapObj(0).HexObj(CounterZ, CounterI).LandscapeType, 1))

                    If BaseLandId < 999 Then
                        ' The cost starts at 250. Height above 500 adds up to 75, and height above
                        ' 2500 adds up to 125 more; height 1500 adds 50.
                        allEnergy = 250
                        InnerCounter = 0
                        If TempArray.Value(CounterZ, CounterI) > 500 Then
                            allEnergy = allEnergy + CInt(Math.Min(1500, TempArray.Value(CounterZ, CounterI) - 500) / 20)
                        End If
                        If TempArray.Value(CounterZ, CounterI) > 2500 Then
                            allEnergy = allEnergy + CInt(Math.Min(5000, TempArray.Value(CounterZ, CounterI) - 2500) / 40)

                        End If

                        ' Adds the squared distance from the centroid times 20, so distance 2 adds
                        ' 80 and distance 5 adds 500.
                        DevidingValue = game.HandyFunctionsObj.Distance(mh, mw, 0, CounterZ, CounterI, 0, 19)

                        allEnergy = allEnergy + (DevidingValue * DevidingValue * 20)

                        ' Coast hexes halve the cost. A hex with a deposit adds 100 and then
                        ' multiplies by 10, so 380 becomes 4800.
                        If game.HandyFunctionsObj.IsHexNextToSea(CounterZ, CounterI, 0) = True Then
                            allEnergy = CInt(allEnergy * 0.5)
                        End If

                        If TempArray6.Value(CounterZ, CounterI) > 0 Then
                            allEnergy = allEnergy + 100
                            allEnergy = allEnergy * 10
                        End If

                        ' Only non-coastal hexes get the 25000 penalty, and only when both control
                        ' flags are 1.
                        If game.HandyFunctionsObj.IsHexNextToSea(CounterZ, CounterI, 0) = True Then

                        ElseIf LandBlockZone = 1 And LandBlockzone_tmp = 1 Then
                            allEnergy = allEnergy + 25000
                        End If

                        ' Edge penalty: +1000 for each on-map neighbour outside the zone and +300
                        ' for each neighbour-of-neighbour outside it. Second-ring hexes are
                        ' counted once per path, so a hex reached from two neighbours counts
                        ' twice.
                        For InnerCounter2 = 1 To 6
                            TempCoord2 = game.HandyFunctionsObj.HexNeighbour(CounterZ, CounterI, 0, InnerCounter2)

                            If TempCoord2.onmap = True Then
                                If TempArray4.Value(TempCoord2.x, TempCoord2.y) <> zoneId Then
                                    allEnergy = allEnergy + 1000
                                End If
                                For InnerInnerCounter = 1 To 6
                                    TempNeighbour = game.HandyFunctionsObj.HexNeighbour(TempCoord2.x, TempCoord2.y, 0, InnerInnerCounter)
                                    If TempNeighbour.onmap = True Then
                                        If TempArray4.Value(TempNeighbour.x, TempNeighbour.y) <> zoneId Then
                                            allEnergy = allEnergy + 300
                                        End If
                                    End If
                                Next InnerInnerCounter
                            End If
                        Next InnerCounter2

                        ' Example: height 1500, distance 2, inland, no deposit and the whole ring
                        ' inside the zone give 250 + 50 + 80 = 380, and BaseLandId 2 makes that
                        ' 760.
                        If InnerCounter = 0 Then
                            If BaseLandId > 0 Then
                                allEnergy = allEnergy * BaseLandId
                            End If

                            CurrentSorter.Add((CounterZ * 1000) + CounterI, allEnergy, CounterZ, CounterI, 0, 0, 0, True, False)
                        End If
                    End If
                End If
            Next CounterI
        Next CounterZ

        ' The first entry after SortHighSpeed becomes the town site.
        CurrentSorter.SortHighSpeed()

        If CurrentSorter.Counter > -1 Then
            LCoord.x = CurrentSorter.Data1(0)
            LCoord.y = CurrentSorter.Data2(0)
            LCoord.map = 0
            LCoord.onmap = True
        Else
            LCoord.x = 0
            LCoord.y = 0
            LCoord.map = 0
            LCoord.onmap = False
        End If

        Return LCoord

    End Function

    ''' <summary>
    ''' Calls Helper_GetLinguisticsName2 with a new empty SimpleList, group 0 and dataId, and
    ''' returns only the first Id of the result.
    ''' </summary>
    Public Function Helper_GetLinguisticsName(ByVal libnameLing As String, ByVal category As Integer, ByVal language As Integer, ByVal sex As Integer, ByVal existStringlistID As Integer, ByVal existColumnNumber As Integer, Optional ByVal dataId As Integer = 0) As String

        Dim LinguisticsPushpool As SimpleList
        Dim PushpoolID As String

        LinguisticsPushpool = New SimpleList

        PushpoolID = Helper_GetLinguisticsName2(libnameLing, category, language, sex, existStringlistID, existColumnNumber, LinguisticsPushpool, 0, dataId).Id(0)

        Return PushpoolID

    End Function

    ''' <summary>
    ''' Same as the overload above, but passes the caller's own LTS list object instead of a new
    ''' one, with dataId 0.
    ''' </summary>
    Public Function Helper_GetLinguisticsName(ByVal libnameLing As String, ByVal category As Integer, ByVal language As Integer, ByVal sex As Integer, ByVal existStringlistID As Integer, ByVal existColumnNumber As Integer, ByVal LTS As SimpleList) As String

        Dim PushpoolID As String

        PushpoolID = Helper_GetLinguisticsName2(libnameLing, category, language, sex, existStringlistID, existColumnNumber, LTS, 0, 0).Id(0)

        Return PushpoolID

    End Function

    ''' <summary>
    ''' Passes cultureGroupId through and returns the whole SimpleStringList instead of only its
    ''' first Id.
    ''' </summary>
    Public Function Helper_GetLinguisticsNameRegime(ByVal libnameLing As String, ByVal category As Integer, ByVal language As Integer, ByVal sex As Integer, ByVal existStringlistID As Integer, ByVal existColumnNumber As Integer, ByVal LTS As SimpleList, ByVal cultureGroupId As Integer) As SimpleStringList
        Dim PushpoolIDSS As SimpleStringList
        PushpoolIDSS = Helper_GetLinguisticsName2(libnameLing, category, language, sex, existStringlistID, existColumnNumber, LTS, cultureGroupId, 0)
        Return PushpoolIDSS
    End Function

End Class
