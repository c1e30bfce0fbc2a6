' Runs one step of a weather model over map 0 for the library named by libName, chosen by mode.
' Per-hex snow, recent snow, water and landscape-class values are copied from hex libvars into
' arrays, changed, and written back near the end, while the day, temperature and weather types
' live in global libvars. Rules come from the library's string lists read as tables, so the order
' of steps matters: types are rolled, a forecast is saved, scripted rows override, snow melts and
' terrain classes are picked. Landscape, roads, rivers, rule vars, messages and graphics then
' follow from those results. Seeds built from game id, round and turn make a repeated call on the
' same state repeat its draws.
Imports System.Math

Partial Public Class EventRelatedClass
    'this function executes the DC vr_weather_library logic
    Public Sub ExecHardcodedDC_VRWeatherLibrary(ByVal libName As String, ByVal mode As Integer)

        'informational
        'mode indicates what part of the process is being executed.
        '1 : the base temperatureType and weatherType are set and the initial snow and water are calculated
        '2 : at the start of every round the conditions of this round and the forecast for the next rounds are calculated
        '3 : the snow and water data of the map are reset

        'declare all variables
        'these relate to the stringlist ids
        Dim heightLevelStringListID As Integer
        ' Each of these holds a StringListObj index returned by GetStringListByID for one numbered
        ' list. The vr_logic_lib pair and the graphics list are passed through Val before use.
        Dim dayTypeChangeStringListID As Integer
        Dim temperatureChangeStringListID As Integer
        Dim weatherChangeStringListID As Integer
        Dim monthlyChangeStringListID As Integer
        Dim snowChangeStringListID As Integer
        Dim moreImportantTerrainStringListID As Integer
        Dim landscapeTypeChangeStringListID As Integer
        Dim roadChangeStringListID As Integer
        Dim dayTypeStringListID As Integer
        Dim temperatureStringListID As Integer
        Dim weatherStringListID As Integer
        Dim LandscapeLibvarChangeStringListID As Integer
        Dim snowMovementChangeStringListID As Integer
        Dim landscapeTypeChangeStringListID2 As Integer
        Dim vrLogicLibPresentNumberStringListID As Integer
        Dim noManStartID As Integer
        Dim changeGraphicByWeatherConditionStringListID As Integer

        'libvar ids
        Dim snowID, snowRemainID, waterID, versionID, recentSnowID As Integer

        'global libvars
        Dim initialTemperatureType, initialWeatherType, levelsForTemperatureShift, levelOffset As Integer
        Dim initialDayType, temperatureOffset, rainOffset, enableFullTemperatureSpread As Integer
        Dim cumulativeFreeze As Integer

        ' These three start as the saved libvar values and are changed only in modes 1 and 2. They
        ' are saved back only in those modes, so mode 3 leaves the stored types untouched.
        Dim weatherType As Integer
        Dim temperatureType As Integer
        Dim dayType As Integer
        Dim maximumWeatherChangeTurn As Integer
        Dim actualmaximumWeatherChangeTurn As Integer
        Dim treatingSuperset As Boolean

        'map data
        Dim snow(,) As Integer
        ' The map arrays are indexed (hexX, hexY) like HexObj and are edited in place by every
        ' later step. None of the edits reaches the hexes until the write-back loop near the end.
        Dim recentSnow(,) As Integer
        Dim water(,) As Integer
        Dim newLandscapeType(,) As Integer

        'loop counters
        Dim row, hexX, hexY, direction As Integer

        'temporary variables
        Dim minHeight, maxHeight, snowAmount, recentSnowAmount, waterAmount As Integer
        Dim savedSnowAmount, snowPart1, snowPart2, rainAmount As Integer
        Dim divisor, rest, newDayType As Integer
        Dim fromDayType, fromTemperature, fromWeather, probability As Integer
        Dim newTemperature, newWeatherType As Integer
        Dim freezeChange As Integer
        Dim slotNumber, slotValue, targetRound As Integer
        Dim minWeather, maxWeather, minTemperature, maxTemperature As Integer
        Dim meltPercentage, snowChange, recentSnowChange, waterChange, meltAmount As Integer
        Dim reduceSnow, reduceRecentSnow, reduceWater, tempSnowAmount, tempRecentSnowAmount As Integer
        Dim minSnow, maxSnow, minRecentSnow, maxRecentSnow, minWater, maxWater, landscapeClass As Integer
        Dim column, conversionRow, rowLandscapeType, newLandscape As Integer
        Dim currentRoadType, newRoadType, roadType As Integer
        Dim riverType, newRiverType As Integer
        Dim unitIndex, unitNumber As Integer
        Dim minDayType, maxDayType As Integer
        ' These are Single because they are copied straight into RuleVar 420 to 422, which hold
        ' fractional values read from the table.
        Dim ruleValue420, ruleValue421, ruleValue422 As Single
        Dim dayTypeSound, coldLevel As Integer
        Dim landscapeIndex, graphicLayer, rowLayer, graphicLandscapeType As Integer
        Dim graphicApplies, conditionsMet, graphicNumber, graphicX, graphicY As Integer
        Dim regime As Integer

        Dim lowestLevel As Integer
        Dim maximumTemperatureFound As Integer
        Dim idString, idString2, idString3, remainText As String

        'forecast variables
        Dim certaintyLoss As Integer
        Dim certaintyGainFirstDay As Integer
        Dim certaintyweatherdecrease As Integer
        Dim certaintyTemperatureDecrease As Integer
        Dim treatsnowwrite As Boolean
        Dim futureSnowexclusion As Boolean
        Dim certaintyID As String
        Dim canAddWeather As Integer
        Dim futureCheck As Integer
        Dim rand3 As Integer

        ' The same variable is reused for library indices, event picture indices and the -1 reset
        ' of landscape graphics. Each use reads it only right after it is assigned.
        Dim LibraryCounter As Integer
        Dim rand As Random
        Dim rand2 As Random
        Dim currentAdvancedDate As Date
        Dim advancedDateFutureWeather As Date
        Dim span As TimeSpan


        'this function commences here
        heightLevelStringListID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 1, 0, 0))
        ' The list numbers passed to CheckStringlistID are not in table order (15 comes before 8,
        ' and 14, 17 and 18 follow 11). Each variable is tied to its list by this number, not by
        ' its position here.
        dayTypeChangeStringListID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 2, 0, 0))
        temperatureChangeStringListID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 3, 0, 0))
        weatherChangeStringListID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 4, 0, 0))
        monthlyChangeStringListID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 5, 0, 0))
        snowChangeStringListID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 6, 0, 0))
        moreImportantTerrainStringListID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 7, 0, 0))
        landscapeTypeChangeStringListID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 15, 0, 0))
        roadChangeStringListID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 8, 0, 0))
        dayTypeStringListID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 9, 0, 0))
        temperatureStringListID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 10, 0, 0))
        weatherStringListID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 11, 0, 0))
        LandscapeLibvarChangeStringListID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 14, 0, 0))
        snowMovementChangeStringListID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 17, 0, 0))
        landscapeTypeChangeStringListID2 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 18, 0, 0))

        LibraryCounter = game.Data.FindLibrary("VR Weather Library")

        ' These two indices belong to vr_logic_lib rather than libName. They are passed only to
        ' CheckLogicStringStart when a monthly row carries a condition id.
        vrLogicLibPresentNumberStringListID = Val(game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("vr_logic_lib", 1, 0, 0)))
        noManStartID = Val(game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("vr_logic_lib", 5, 0, 0)))


        ' These are hex libvar ids. The recentSnow array is read from and written to the
        ' SnowRemain libvar, and the landscape class array is stored under the Version libvar.
        snowID = game.Data.FindLibVar("Snow", libName)
        snowRemainID = game.Data.FindLibVar("SnowRemain", libName)
        waterID = game.Data.FindLibVar("Water", libName)
        versionID = game.Data.FindLibVar("Version", libName)
        recentSnowID = game.Data.FindLibVar("RecentSnow", libName)

        'get global vars
        initialTemperatureType = Val(CheckLibVarGlobal(libName, "initialTemperatureType", 0, 0))
        ' Val turns an empty or non-numeric libvar into 0, so any setting that was never written
        ' reads as 0 here.
        initialWeatherType = Val(CheckLibVarGlobal(libName, "initialWeatherType", 0, 0))
        levelsForTemperatureShift = Val(CheckLibVarGlobal(libName, "levelsForTemperatureShift", 0, 0))
        levelOffset = Val(CheckLibVarGlobal(libName, "levelOffset", 0, 0))

        'get Libvars
        temperatureType = Val(CheckLibVarGlobal(libName, "temperatureType", 0, 0))
        ' These are the values left by the previous call. In mode 2 the rolls below start from
        ' them, which makes each round's weather a chain on the last one.
        weatherType = Val(CheckLibVarGlobal(libName, "weatherType", 0, 0))
        dayType = Val(CheckLibVarGlobal(libName, "dayType", 0, 0))
        initialDayType = Val(CheckLibVarGlobal(libName, "initialDayType", 0, 0))
        temperatureOffset = Val(CheckLibVarGlobal(libName, "temperatureOffset", 0, 0))
        rainOffset = Val(CheckLibVarGlobal(libName, "rainOffset", 0, 0))


        ' When the flag is 1 or more, the rows of the temperature change list are cleared before
        ' any step reads them. Both temperature steps below use that table only while its Length
        ' is above -1, and otherwise call ExecHardcodedDC_VRWeather_SpreadHelper.
        enableFullTemperatureSpread = Val(CheckLibVarGlobal(libName, "EnableFullTemperatureSpread", 0, 0))
        If enableFullTemperatureSpread >= 1 Then
            game.Data.StringListObj(temperatureChangeStringListID).ClearAllRows()
        End If

        ' The superset handling (cumulative freezing, landscape 95 and frozen rivers) runs only
        ' when a cumulativeFreeze libvar exists. FindLibVar must return an index above 0 for this
        ' to count.
        treatingSuperset = False
        If game.Data.FindLibVar("cumulativeFreeze", libName) > 0 Then
            treatingSuperset = True
        End If


        ' cumulativeFreeze is read in every mode but changed only in mode 2. Mode 3 therefore
        ' keeps the stored freeze level.
        cumulativeFreeze = Val(CheckLibVarGlobal(libName, "cumulativeFreeze", 0, 0))

        ' New Date is midnight on day 1 of month 1 of year 1. Adding Year-1, Month-1 and Day-1
        ' then gives the start date, without the off-by-one that adding the raw values would
        ' cause.
        currentAdvancedDate = New Date
        currentAdvancedDate = currentAdvancedDate.AddYears(game.Data.StartData.Year - 1)
        currentAdvancedDate = currentAdvancedDate.AddMonths(game.Data.StartData.Month - 1)
        currentAdvancedDate = currentAdvancedDate.AddDays(game.Data.StartData.Day - 1)
        currentAdvancedDate = currentAdvancedDate.AddHours(game.Data.StartData.Hour)
        ' TimeSpan(0, h, 0, 0) is h hours, so AlternateRound2 is used as hours per round. For
        ' example, round 3 with 24 gives 48 hours, which lands two days after the start at the
        ' same hour.
        span = New TimeSpan(0, (game.Data.Round - 1) * game.Data.AlternateRound2, 0, 0)
        currentAdvancedDate = currentAdvancedDate.Add(span)

        ' Any value below 1, including an unset 0, becomes 2. This keeps the height-to-temperature
        ' division below from dividing by zero or by a negative count.
        If levelsForTemperatureShift < 1 Then
            levelsForTemperatureShift = 2
        End If

        ' ReDim upper bounds are inclusive. Each array therefore has (MapWidth+1) by (MapHeight+1)
        ' cells, matching the 0 To MapWidth and 0 To MapHeight loops used throughout.
        ReDim snow(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim recentSnow(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim water(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim newLandscapeType(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)


        ' The seed depends only on game id, round and turn, so calling again with the same state
        ' repeats every draw. The forecast loop rebuilds this same formula for later rounds.
        rand = New Random(game.Data.GameID * (game.Data.Round + 1) + 6700 + game.Data.Turn * 1119)

        'Check for vr Weather library
        game.Data.RuleVar(491) = 0
        ' RuleVar(491) is set to 1 only when the weather library is found with version 9 or
        ' higher. It later gates the whole landscape graphics step in mode 2.
        LibraryCounter = game.Data.FindLibraryLowCase("VR Weather Library".ToLower)
        If LibraryCounter > -1 Then
            If game.Data.LibraryObj(LibraryCounter).version >= 9 Then
                game.Data.RuleVar(491) = 1
            End If
        End If

        'read the current map data
        For hexX = 0 To game.Data.MapObj(0).MapWidth
            ' The current stored values are loaded in every mode. Modes and rounds that need a
            ' fresh start overwrite them right after.
            For hexY = 0 To game.Data.MapObj(0).MapHeight
                snow(hexX, hexY) = game.Data.MapObj(0).HexObj(hexX, hexY).GetHexLibVarValue(snowID)
                recentSnow(hexX, hexY) = game.Data.MapObj(0).HexObj(hexX, hexY).GetHexLibVarValue(snowRemainID)
                water(hexX, hexY) = game.Data.MapObj(0).HexObj(hexX, hexY).GetHexLibVarValue(waterID)
                newLandscapeType(hexX, hexY) = game.Data.MapObj(0).HexObj(hexX, hexY).GetHexLibVarValue(versionID)
            Next
        Next

        ' Mode 3 clears the snow and water arrays and sets every hex's landscape class to 10. The
        ' conversion and road steps below still run in mode 3 and apply whatever the tables give
        ' for class 10.
        If mode = 3 Then
            For hexX = 0 To game.Data.MapObj(0).MapWidth
                For hexY = 0 To game.Data.MapObj(0).MapHeight
                    snow(hexX, hexY) = 0
                    recentSnow(hexX, hexY) = 0
                    water(hexX, hexY) = 0
                    newLandscapeType(hexX, hexY) = 10
                Next
            Next
        End If

        'turn everything back to "normal"
        If mode = 3 And treatingSuperset Then
            ' This runs only in mode 3 with the superset present. The later superset block can
            ' still refreeze these hexes and rivers, because cumulativeFreeze is not reset.
            For hexX = 0 To game.Data.MapObj(0).MapWidth
                For hexY = 0 To game.Data.MapObj(0).MapHeight

                    ' This reverses the superset freezing: landscape 95 goes back to 1, and river
                    ' types 6, 7, 5 and 4 go back to 2, 3, 1 and 0.
                    If game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType = 95 Then
                        game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType = 1
                    End If

                    'convert back to normal temperature rivers
                    For direction = 0 To 5
                        ' Directions 0 to 5 are the six hex sides. A river type of -1 means no
                        ' river on that side, and any type outside the four frozen ones is left as
                        ' it is.
                        riverType = game.Data.MapObj(0).HexObj(hexX, hexY).RiverType(direction)
                        If riverType > -1 Then
                            newRiverType = -1
                            If riverType = 6 Then
                                newRiverType = 2
                            ElseIf riverType = 7 Then
                                newRiverType = 3
                            ElseIf riverType = 5 Then
                                newRiverType = 1
                            ElseIf riverType = 4 Then
                                newRiverType = 0
                            End If
                            If newRiverType > -1 Then
                                game.Data.MapObj(0).HexObj(hexX, hexY).RiverType(direction) = newRiverType
                            End If
                        End If
                    Next
                Next
            Next
        End If

        ' This runs in round 1 for every mode, not only mode 1. In round 1 it therefore also
        ' replaces the mode 3 reset with class 0 and fresh snow and water.
        If game.Data.Round = 1 Or mode = 1 Then

            'initialize the first weather pattern
            For hexX = 0 To game.Data.MapObj(0).MapWidth
                For hexY = 0 To game.Data.MapObj(0).MapHeight
                    snow(hexX, hexY) = 0
                    recentSnow(hexX, hexY) = 0
                    water(hexX, hexY) = 0
                    newLandscapeType(hexX, hexY) = 0
                Next
            Next

            temperatureType = initialTemperatureType
            weatherType = initialWeatherType

            'go through all the hexes of the map and create the initial terrain
            For row = 0 To game.Data.StringListObj(heightLevelStringListID).Length
                ' Each height band row reads min height, max height, snow, recent snow and water.
                ' Bands may overlap, and because amounts are added, a hex in two bands gets both.
                minHeight = Val(game.Data.StringListObj(heightLevelStringListID).Data(row, 0))
                maxHeight = Val(game.Data.StringListObj(heightLevelStringListID).Data(row, 1))
                snowAmount = Val(game.Data.StringListObj(heightLevelStringListID).Data(row, 2))
                recentSnowAmount = Val(game.Data.StringListObj(heightLevelStringListID).Data(row, 3))
                waterAmount = Val(game.Data.StringListObj(heightLevelStringListID).Data(row, 4))
                For hexX = 0 To game.Data.MapObj(0).MapWidth
                    For hexY = 0 To game.Data.MapObj(0).MapHeight
                        lowestLevel = game.Data.MapObj(0).HexObj(hexX, hexY).HeightLevel
                        ' The band test is inclusive at both ends. For example, a row of 3 to 5
                        ' covers height 5, and so does a next row of 5 to 7.
                        If lowestLevel >= minHeight And lowestLevel <= maxHeight Then
                            'do not receive all snow?
                            savedSnowAmount = snowAmount
                            ' For SubProduct 1 the snow added is 3/5 of the amount (rounded up)
                            ' plus a random share of the rest, and that share is at least the
                            ' smaller of the rest and 10. For 50: part2 is 30 and part1 is 20, a
                            ' 25 draw gives 5, raised to 10, so 40 is added.
                            If game.Data.SubProduct = 1 Then
                                snowPart2 = Ceiling(snowAmount * 3 / 5)
                                snowPart1 = snowAmount - snowPart2
                                ' The draw from rand is taken once for each matching hex. The
                                ' order of the row, column and band loops therefore decides which
                                ' hex gets which share.
                                rainAmount = snowPart1 * (rand.Next(0, 100) / 100)
                                If rainAmount < Min(snowPart1, 10) Then
                                    rainAmount = Min(snowPart1, 10)
                                End If

                                'increase the part of the snow that falls as rain
                                snowAmount = rainAmount + snowPart2
                            End If

                            snow(hexX, hexY) += snowAmount
                            recentSnow(hexX, hexY) += recentSnowAmount
                            water(hexX, hexY) += waterAmount
                            ' The row's amount is restored so the next hex in this band starts
                            ' from the table value, not from the reduced one.
                            snowAmount = savedSnowAmount
                        End If
                    Next
                Next
            Next

        End If

        'base DayType
        If mode = 2 Then
            ' The first day-type row whose test passes wins. If no row passes, dayType keeps last
            ' round's value.
            For row = 0 To game.Data.StringListObj(dayTypeChangeStringListID).Length
                divisor = Val(game.Data.StringListObj(dayTypeChangeStringListID).Data(row, 0))
                rest = Val(game.Data.StringListObj(dayTypeChangeStringListID).Data(row, 1))
                newDayType = Val(game.Data.StringListObj(dayTypeChangeStringListID).Data(row, 2))
                ' For divisor 3, rest 2, initialDayType 1 and round 4: (4+3+1) Mod 3 = 2, so the
                ' row matches. Adding divisor keeps the sum non-negative for small negative
                ' offsets. A divisor of 0 makes the integer Mod throw.
                If (game.Data.Round + divisor + initialDayType) Mod divisor = rest Then
                    dayType = newDayType
                    Exit For
                End If
            Next
        End If

        'temperature type
        If mode = 2 Then
            ' Rows are tried in order, and a draw is taken only for rows matching both the day
            ' type and the current temperature. The first such row that passes its roll sets the
            ' new temperature, and a failed roll moves on to the next matching row.
            If game.Data.StringListObj(temperatureChangeStringListID).Length > -1 Then
                For row = 0 To game.Data.StringListObj(temperatureChangeStringListID).Length

                    fromDayType = Val(game.Data.StringListObj(temperatureChangeStringListID).Data(row, 0))
                    fromTemperature = Val(game.Data.StringListObj(temperatureChangeStringListID).Data(row, 1))
                    probability = Val(game.Data.StringListObj(temperatureChangeStringListID).Data(row, 2))
                    newTemperature = Val(game.Data.StringListObj(temperatureChangeStringListID).Data(row, 3))

                    If fromDayType = dayType And fromTemperature = temperatureType Then
                        ' rand.Next(0, 101) returns 0 to 100. A probability of 100 therefore
                        ' always passes, while 0 passes only on a draw of 0, about 1 time in 101.
                        If probability >= rand.Next(0, 101) Then
                            temperatureType = newTemperature
                            Exit For
                        End If
                    End If
                Next
            Else
                ' Without table rows, the new temperature comes from the spread helper. It is
                ' given the current weather, temperature, date, day type, round, list 17 and
                ' temperatureOffset, and it shares this rand.
                temperatureType = ExecHardcodedDC_VRWeather_SpreadHelper(weatherType, temperatureType, currentAdvancedDate, dayType, game.Data.Round, snowMovementChangeStringListID, temperatureOffset, rand)
            End If

        End If

        'if we are dealing with the superset, calculate what happens to the cumulativeFreeze value
        If mode = 2 And treatingSuperset Then

            ' freezeChange is (3 - temperatureType) * 3. Type 1 gives 6, which is positive, so
            ' cumulativeFreeze drops by 18. Type 5 gives -6, so it rises by 6. Type 3 leaves it
            ' unchanged, so lowering is three times as fast as raising.
            freezeChange = ((temperatureType - 3) * 3) * -1

            If freezeChange > 0 Then
                cumulativeFreeze -= (freezeChange * 3)
            Else
                cumulativeFreeze -= freezeChange
            End If
            'max value for cumulativeFreeze = 1000
            If cumulativeFreeze > 1000 Then
                ' After clamping to 0 to 1000, the value is saved at once. This uses the rolled
                ' temperature, before the scripted monthly override below can replace it.
                cumulativeFreeze = 1000
            End If
            If cumulativeFreeze < 0 Then
                cumulativeFreeze = 0
            End If
            ExecSetLibvar(libName, "cumulativeFreeze", cumulativeFreeze.ToString, 0, "")
        End If

        'change the weather type
        If mode = 2 Then
            For row = 0 To game.Data.StringListObj(weatherChangeStringListID).Length

                fromDayType = Val(game.Data.StringListObj(weatherChangeStringListID).Data(row, 0))
                fromWeather = Val(game.Data.StringListObj(weatherChangeStringListID).Data(row, 1))
                probability = Val(game.Data.StringListObj(weatherChangeStringListID).Data(row, 2))
                newWeatherType = Val(game.Data.StringListObj(weatherChangeStringListID).Data(row, 3))

                ' Only rows that move toward weather 4, 5 or 6 from a lower type are adjusted.
                ' rainOffset 50 on probability 40 gives 40+Round(60*0.5)=70, while -50 gives
                ' 40-Round(20)=20. An offset of ±100 therefore makes the row certain or
                ' impossible.
                If (newWeatherType = 5 Or newWeatherType = 6 Or newWeatherType = 4) And fromWeather < newWeatherType Then
                    If rainOffset > 0 Then
                        probability += Round((100 - probability) * rainOffset / 100)
                    ElseIf rainOffset < 0 Then
                        probability -= Round(probability * Abs(rainOffset) / 100)
                    End If
                End If


                ' As with temperature, the first matching row whose roll passes sets the weather.
                ' Adjusting probability for rows that do not match has no effect.
                If fromDayType = dayType And fromWeather = weatherType Then
                    If probability >= rand.Next(0, 101) Then
                        weatherType = newWeatherType
                        Exit For
                    End If
                End If
            Next
        End If

        'figure out the weather forecast for the following rounds.
        treatsnowwrite = False

        ' By default six rounds ahead are forecast, with certainty rising by 10 per step. Product
        ' 6 with SubProduct 1 forecasts ten rounds at 5 per step.
        maximumWeatherChangeTurn = 6
        certaintyLoss = 0
        certaintyGainFirstDay = 10

        'make sure that for DC, more days are processed.
        If game.Data.Product = 6 And game.Data.SubProduct = 1 Then
            maximumWeatherChangeTurn = 10
            certaintyGainFirstDay = 5
        End If

        ' The arrays have 100 slots, while the horizon is at most 10. Slot k holds the forecast
        ' for round Round+k.
        Dim futureWeatherType(99) As Integer
        Dim futureDayType(99) As Integer
        Dim futureTemperatureType(99) As Integer

        ' Slot 0 holds this round's rolled values. The scripted monthly change for the current
        ' round is applied later, so the forecast chain starts from the values before that
        ' override.
        futureWeatherType(0) = weatherType
        futureDayType(0) = dayType
        futureTemperatureType(0) = temperatureType


        certaintyweatherdecrease = 0
        certaintyTemperatureDecrease = 0

        actualmaximumWeatherChangeTurn = 0

        advancedDateFutureWeather = currentAdvancedDate
        ' The forecast runs only in mode 2. In modes 1 and 3 the weather_plus libvars keep what
        ' the last mode 2 call wrote.
        If mode = 2 Then


            Do While actualmaximumWeatherChangeTurn < maximumWeatherChangeTurn

                actualmaximumWeatherChangeTurn += 1


                ' For step k the seed is GameID*(Round+1+k)+6700+Turn*1119, which is the seed the
                ' top of this method will build in round Round+k with the same Turn. When the
                ' earlier steps agree, the forecast draws the same sequence as the real roll
                ' later.
                rand = New Random(game.Data.GameID * (game.Data.Round + 1 + actualmaximumWeatherChangeTurn) + 6700 + game.Data.Turn * 1119)
                ' The "/" is floating division, and CInt rounds the whole seed expression to the
                ' nearest integer.
                rand2 = New Random(CInt(game.Data.GameID / 40 * (game.Data.Round + 1 + actualmaximumWeatherChangeTurn) + 123700 + game.Data.Turn * 12119))
                ' With chance certaintyLoss + k*certaintyGainFirstDay percent (about 10 in 101 for
                ' step 1 by default), the step switches to rand2. Later steps are then more likely
                ' to use draws that differ from the real roll.
                If rand2.Next(0, 101) < certaintyLoss + (actualmaximumWeatherChangeTurn * certaintyGainFirstDay) Then
                    rand = rand2
                End If

                'first handle day type
                For row = 0 To game.Data.StringListObj(dayTypeChangeStringListID).Length
                    divisor = Val(game.Data.StringListObj(dayTypeChangeStringListID).Data(row, 0))
                    rest = Val(game.Data.StringListObj(dayTypeChangeStringListID).Data(row, 1))
                    newDayType = Val(game.Data.StringListObj(dayTypeChangeStringListID).Data(row, 2))
                    ' This is the same rule as the current day type, shifted by k rounds. When no
                    ' row passes, futureDayType(k) stays at the array's default of 0 instead of
                    ' the previous step's value.
                    If (game.Data.Round + actualmaximumWeatherChangeTurn + divisor + initialDayType) Mod divisor = rest Then
                        futureDayType(actualmaximumWeatherChangeTurn) = newDayType
                        Exit For
                    End If
                Next

                'then the temperature type
                If game.Data.StringListObj(temperatureChangeStringListID).Length > -1 Then

                    For row = 0 To game.Data.StringListObj(temperatureChangeStringListID).Length

                        fromDayType = Val(game.Data.StringListObj(temperatureChangeStringListID).Data(row, 0))
                        fromTemperature = Val(game.Data.StringListObj(temperatureChangeStringListID).Data(row, 1))
                        probability = Val(game.Data.StringListObj(temperatureChangeStringListID).Data(row, 2))
                        newTemperature = Val(game.Data.StringListObj(temperatureChangeStringListID).Data(row, 3))

                        ' Each row first copies the previous step's temperature. If no row fires,
                        ' the forecast carries the previous temperature forward.
                        futureTemperatureType(actualmaximumWeatherChangeTurn) = futureTemperatureType(actualmaximumWeatherChangeTurn - 1)

                        If fromDayType = futureDayType(actualmaximumWeatherChangeTurn) And fromTemperature = futureTemperatureType(actualmaximumWeatherChangeTurn - 1) Then
                            rand3 = rand.Next(0, 101)
                            If probability >= rand3 Then
                                futureTemperatureType(actualmaximumWeatherChangeTurn) = newTemperature
                                Exit For
                            End If
                        End If
                    Next
                Else

                    ' The forecast date moves one round ahead only in this branch, because only
                    ' the spread helper needs a date.
                    advancedDateFutureWeather = advancedDateFutureWeather.Add(New TimeSpan(0, game.Data.AlternateRound2, 0, 0))
                    futureTemperatureType(actualmaximumWeatherChangeTurn) = ExecHardcodedDC_VRWeather_SpreadHelper(futureWeatherType(actualmaximumWeatherChangeTurn - 1), futureTemperatureType(actualmaximumWeatherChangeTurn - 1), advancedDateFutureWeather, futureDayType(actualmaximumWeatherChangeTurn), game.Data.Round + actualmaximumWeatherChangeTurn, snowMovementChangeStringListID, temperatureOffset, rand)
                End If

                'then the weather type
                For row = 0 To game.Data.StringListObj(weatherChangeStringListID).Length

                    fromDayType = Val(game.Data.StringListObj(weatherChangeStringListID).Data(row, 0))
                    fromWeather = Val(game.Data.StringListObj(weatherChangeStringListID).Data(row, 1))
                    probability = Val(game.Data.StringListObj(weatherChangeStringListID).Data(row, 2))
                    newWeatherType = Val(game.Data.StringListObj(weatherChangeStringListID).Data(row, 3))

                    ' The carry-forward of the previous weather is repeated for every row, so a
                    ' step with no passing row keeps the previous weather.
                    futureWeatherType(actualmaximumWeatherChangeTurn) = futureWeatherType(actualmaximumWeatherChangeTurn - 1)

                    If (newWeatherType = 5 Or newWeatherType = 6 Or newWeatherType = 4) And fromWeather < newWeatherType Then
                        If rainOffset > 0 Then
                            probability += Round((100 - probability) * rainOffset / 100)
                        ElseIf rainOffset < 0 Then
                            probability -= Round(probability * Abs(rainOffset) / 100)
                        End If
                    End If

                    If fromDayType = futureDayType(actualmaximumWeatherChangeTurn) And fromWeather = futureWeatherType(actualmaximumWeatherChangeTurn - 1) Then
                        rand3 = rand.Next(0, 101)
                        If probability >= rand3 Then
                            futureWeatherType(actualmaximumWeatherChangeTurn) = newWeatherType
                            Exit For
                        End If
                    End If
                Next

                'monthly change for the forecast
                futureSnowexclusion = False
                ' Monthly rows read slot, slot value, target round, weather and temperature, plus
                ' an optional condition id in column 5. The first allowed row whose target round
                ' is Round+k overrides both forecast values for that step.
                For row = 0 To game.Data.StringListObj(monthlyChangeStringListID).Length

                    slotNumber = Val(game.Data.StringListObj(monthlyChangeStringListID).Data(row, 0))
                    slotValue = Val(game.Data.StringListObj(monthlyChangeStringListID).Data(row, 1))
                    targetRound = Val(game.Data.StringListObj(monthlyChangeStringListID).Data(row, 2))
                    newWeatherType = Val(game.Data.StringListObj(monthlyChangeStringListID).Data(row, 3))
                    newTemperature = Val(game.Data.StringListObj(monthlyChangeStringListID).Data(row, 4))


                    certaintyID = ""
                    ' Width is the last column index, so 5 or more means column 5 exists.
                    ' Otherwise certaintyID stays empty and no logic check is made.
                    If game.Data.StringListObj(monthlyChangeStringListID).Width >= 5 Then
                        certaintyID = game.Data.StringListObj(monthlyChangeStringListID).Data(row, 5)
                    End If

                    canAddWeather = 1
                    ' Only slots 1 to 498 act as a condition, and the row then needs GameSlot to
                    ' equal slotValue. Slot 0 or 499 and above adds no slot condition.
                    If slotNumber > 0 And slotNumber < 499 Then
                        canAddWeather = 0
                        If game.Data.GameSlot(slotNumber) = slotValue Then
                            canAddWeather = 1
                        End If

                    End If

                    ' Ids of two or more characters are checked. The id is placed in
                    ' RealTempString(901) before CheckLogicStringStart runs, and a result of 0 or
                    ' less blocks the row. Without vr_logic_lib the forecast skips the check and
                    ' allows the row.
                    If certaintyID.Length > 1 Then
                        LibraryCounter = game.Data.FindLibrary("vr_logic_lib")
                        If LibraryCounter > -1 Then
                            game.Data.RealTempString(901) = certaintyID
                            futureCheck = CheckLogicStringStart(game.Data.StringListObj(vrLogicLibPresentNumberStringListID).ID, game.Data.StringListObj(noManStartID).ID, certaintyID, 0, Nothing)
                            If futureCheck <= 0 Then
                                canAddWeather = 0
                            End If
                        End If
                    End If


                    ' The override replaces the values from the table rolls for this step, and
                    ' Exit For stops the row scan after it.
                    If canAddWeather = 1 And targetRound = game.Data.Round + actualmaximumWeatherChangeTurn Then
                        futureSnowexclusion = True

                        futureWeatherType(actualmaximumWeatherChangeTurn) = newWeatherType
                        futureTemperatureType(actualmaximumWeatherChangeTurn) = newTemperature
                        Exit For
                    End If
                Next

                If futureSnowexclusion Then
                    certaintyweatherdecrease += 1
                Else
                    certaintyTemperatureDecrease += 1
                End If

                ' For k = 3 this writes weather_plus3_weather, weather_plus3_temp and
                ' weather_plus3_certainty. The certainty saved is the same percentage used above
                ' to choose rand2, for example 30 at step 3 by default.
                ExecSetLibvar(libName, "weather_plus" + actualmaximumWeatherChangeTurn.ToString + "_weather", futureWeatherType(actualmaximumWeatherChangeTurn).ToString, 0, "")
                ExecSetLibvar(libName, "weather_plus" + actualmaximumWeatherChangeTurn.ToString + "_temp", futureTemperatureType(actualmaximumWeatherChangeTurn).ToString, 0, "")
                ExecSetLibvar(libName, "weather_plus" + actualmaximumWeatherChangeTurn.ToString + "_certainty", (certaintyLoss + (actualmaximumWeatherChangeTurn * certaintyGainFirstDay)).ToString, 0, "")


            Loop

        End If


        If certaintyweatherdecrease > certaintyTemperatureDecrease Then
            treatsnowwrite = True
        Else
            treatsnowwrite = False
        End If


        'monthly change
        If mode = 2 Then

            ' These are the same monthly rows matched against the current Round. They run after
            ' the freeze update and after the forecast base was taken, but before melting,
            ' terrain, rule vars, messages and graphics.
            For row = 0 To game.Data.StringListObj(monthlyChangeStringListID).Length

                slotNumber = Val(game.Data.StringListObj(monthlyChangeStringListID).Data(row, 0))
                slotValue = Val(game.Data.StringListObj(monthlyChangeStringListID).Data(row, 1))
                targetRound = Val(game.Data.StringListObj(monthlyChangeStringListID).Data(row, 2))
                newWeatherType = Val(game.Data.StringListObj(monthlyChangeStringListID).Data(row, 3))
                newTemperature = Val(game.Data.StringListObj(monthlyChangeStringListID).Data(row, 4))


                certaintyID = ""
                If game.Data.StringListObj(monthlyChangeStringListID).Width >= 5 Then
                    certaintyID = game.Data.StringListObj(monthlyChangeStringListID).Data(row, 5)
                End If

                canAddWeather = 1
                If slotNumber > 0 And slotNumber < 499 Then
                    canAddWeather = 0
                    If game.Data.GameSlot(slotNumber) = slotValue Then
                        canAddWeather = 1
                    End If

                End If

                If certaintyID.Length > 1 Then
                    LibraryCounter = game.Data.FindLibrary("vr_logic_lib")
                    If LibraryCounter > -1 Then
                        game.Data.RealTempString(901) = certaintyID
                        futureCheck = CheckLogicStringStart(game.Data.StringListObj(vrLogicLibPresentNumberStringListID).ID, game.Data.StringListObj(noManStartID).ID, certaintyID, 0, Nothing)
                        If futureCheck <= 0 Then
                            canAddWeather = 0
                        End If
                    Else
                        ' When a row carries a condition id but vr_logic_lib is absent, a message
                        ' box is shown for that row. The row is still allowed.
                        MsgBox("vr_logic_lib is not present.", MsgBoxStyle.OkOnly, "Shadow Empire : Planetary Conquest")
                    End If
                End If


                ' The first allowed row for this round replaces both weatherType and
                ' temperatureType.
                If canAddWeather = 1 And targetRound = game.Data.Round Then

                    If certaintyweatherdecrease > certaintyTemperatureDecrease Then
                        treatsnowwrite = True
                    End If
                    weatherType = newWeatherType
                    temperatureType = newTemperature
                    Exit For
                End If
            Next
        End If

        'snow melting effect of the weather and temperature
        If mode = 2 Then

            ' Every row whose weather range holds weatherType is applied in row order. Several
            ' rows can therefore change the same hex in one call, each starting from the previous
            ' row's result.
            For row = 0 To game.Data.StringListObj(snowChangeStringListID).Length

                minWeather = Val(game.Data.StringListObj(snowChangeStringListID).Data(row, 0))
                maxWeather = Val(game.Data.StringListObj(snowChangeStringListID).Data(row, 1))
                minTemperature = Val(game.Data.StringListObj(snowChangeStringListID).Data(row, 2))
                maxTemperature = Val(game.Data.StringListObj(snowChangeStringListID).Data(row, 3))
                meltPercentage = Val(game.Data.StringListObj(snowChangeStringListID).Data(row, 4))
                snowChange = Val(game.Data.StringListObj(snowChangeStringListID).Data(row, 5))
                recentSnowChange = Val(game.Data.StringListObj(snowChangeStringListID).Data(row, 6))
                waterChange = Val(game.Data.StringListObj(snowChangeStringListID).Data(row, 7))

                ' Weather is tested once per row, while temperature is tested per hex, because
                ' temperature is shifted by height.
                If weatherType >= minWeather And weatherType <= maxWeather Then
                    For hexX = 0 To game.Data.MapObj(0).MapWidth
                        For hexY = 0 To game.Data.MapObj(0).MapHeight

                            'consider lower temperatures in higher locations
                            lowestLevel = game.Data.MapObj(0).HexObj(hexX, hexY).HeightLevel - levelOffset
                            ' Heights below levelOffset are treated as 0, so low hexes never lower
                            ' the temperature type.
                            If lowestLevel < 0 Then
                                lowestLevel = 0
                            End If

                            ' For height 7, levelOffset 2 and levelsForTemperatureShift 2:
                            ' Floor(5/2) = 2, so temperature type 3 is treated as 5 for this hex.
                            maximumTemperatureFound = temperatureType + Floor(lowestLevel / levelsForTemperatureShift)

                            ' The shifted value is capped at the highest value in column 0 of the
                            ' temperature list, so tall hexes do not go past the top type.
                            If maximumTemperatureFound > game.Data.StringListObj(temperatureStringListID).GetHighestValue(0, False) Then
                                maximumTemperatureFound = game.Data.StringListObj(temperatureStringListID).GetHighestValue(0, False)
                            End If

                            If maximumTemperatureFound >= minTemperature And maximumTemperatureFound <= maxTemperature Then

                                ' The melted share is snow*meltPercentage/100 rounded to an
                                ' integer (25 at 30% gives 8). It is added to recent snow, while
                                ' snow itself is lowered only by a negative snowChange.
                                meltAmount = snow(hexX, hexY) * meltPercentage / 100
                                recentSnow(hexX, hexY) += meltAmount

                                reduceSnow = 0
                                reduceRecentSnow = 0

                                'reduce snow
                                If snowChange < 0 Then
                                    ' The removal is capped at the snow present, and the removed
                                    ' amount goes into water. With snow 7 and snowChange -10, snow
                                    ' becomes 0 and water gains 7.
                                    reduceSnow = Abs(snowChange)
                                    tempSnowAmount = snow(hexX, hexY)
                                    If reduceSnow > snow(hexX, hexY) Then
                                        reduceSnow = snow(hexX, hexY)
                                    End If
                                    snow(hexX, hexY) -= reduceSnow
                                    If snow(hexX, hexY) < 0 Then
                                        snow(hexX, hexY) = 0
                                    End If

                                    reduceSnow = Min(tempSnowAmount, reduceSnow)
                                    water(hexX, hexY) += reduceSnow

                                End If

                                'reduce recent snow
                                If recentSnowChange < 0 Then
                                    ' This follows the same cap-and-transfer rule as snow: recent
                                    ' snow never goes below 0, and what is removed is added to
                                    ' water.
                                    reduceRecentSnow = Abs(recentSnowChange)
                                    tempRecentSnowAmount = recentSnow(hexX, hexY)
                                    If reduceRecentSnow > recentSnow(hexX, hexY) Then
                                        reduceRecentSnow = recentSnow(hexX, hexY)
                                    End If
                                    recentSnow(hexX, hexY) -= reduceRecentSnow
                                    If recentSnow(hexX, hexY) < 0 Then
                                        recentSnow(hexX, hexY) = 0
                                    End If
                                    reduceRecentSnow = Min(tempRecentSnowAmount, reduceRecentSnow)
                                    water(hexX, hexY) += reduceRecentSnow
                                End If

                                'reduce water
                                If waterChange < 0 Then
                                    ' A negative waterChange lowers water, clamped at 0. It does
                                    ' not go back into snow.
                                    reduceWater = Abs(waterChange)
                                    water(hexX, hexY) -= reduceWater
                                    If 0 > water(hexX, hexY) Then
                                        water(hexX, hexY) = 0
                                    End If
                                End If

                                ' Positive changes are added after all reductions, so a row adds
                                ' snow or recent snow on top of what remains.
                                If snowChange > 0 Then
                                    snow(hexX, hexY) += snowChange
                                End If
                                If recentSnowChange > 0 Then
                                    recentSnow(hexX, hexY) += recentSnowChange
                                End If
                                ' When waterChange is positive, the amounts already moved from
                                ' snow and recent snow are added to water again before
                                ' waterChange. With snow 10, snowChange -4 and waterChange 3,
                                ' water gains 4, then 4, then 3, for 11 in total.
                                If waterChange > 0 Then
                                    water(hexX, hexY) += reduceSnow
                                    water(hexX, hexY) += reduceRecentSnow
                                    water(hexX, hexY) += waterChange

                                End If
                            End If
                        Next
                    Next
                End If
            Next
        End If

        'most important terrain
        If mode = 1 Or mode = 2 Then

            ' Each row gives a temperature, snow, recent snow and water range and a landscape
            ' class, all bounds inclusive. Later matching rows overwrite earlier ones, so for a
            ' hex the last matching row wins.
            For row = 0 To game.Data.StringListObj(moreImportantTerrainStringListID).Length

                minTemperature = Val(game.Data.StringListObj(moreImportantTerrainStringListID).Data(row, 0))
                maxTemperature = Val(game.Data.StringListObj(moreImportantTerrainStringListID).Data(row, 1))
                minSnow = Val(game.Data.StringListObj(moreImportantTerrainStringListID).Data(row, 2))
                maxSnow = Val(game.Data.StringListObj(moreImportantTerrainStringListID).Data(row, 3))
                minRecentSnow = Val(game.Data.StringListObj(moreImportantTerrainStringListID).Data(row, 4))
                maxRecentSnow = Val(game.Data.StringListObj(moreImportantTerrainStringListID).Data(row, 5))
                minWater = Val(game.Data.StringListObj(moreImportantTerrainStringListID).Data(row, 6))
                maxWater = Val(game.Data.StringListObj(moreImportantTerrainStringListID).Data(row, 7))
                landscapeClass = Val(game.Data.StringListObj(moreImportantTerrainStringListID).Data(row, 8))

                For hexX = 0 To game.Data.MapObj(0).MapWidth
                    For hexY = 0 To game.Data.MapObj(0).MapHeight
                        lowestLevel = game.Data.MapObj(0).HexObj(hexX, hexY).HeightLevel - levelOffset
                        If lowestLevel < 0 Then
                            lowestLevel = 0
                        End If

                        maximumTemperatureFound = temperatureType + Floor(lowestLevel / levelsForTemperatureShift)

                        If maximumTemperatureFound > game.Data.StringListObj(temperatureStringListID).GetHighestValue(0, False) Then
                            maximumTemperatureFound = game.Data.StringListObj(temperatureStringListID).GetHighestValue(0, False)
                        End If
                        ' A hex that matches no row keeps its class from before this step. That is
                        ' the stored class, 0 after the first-round initialisation, or unchanged
                        ' in mode 3, where this step does not run.
                        If maximumTemperatureFound >= minTemperature And maximumTemperatureFound <= maxTemperature Then
                            If snow(hexX, hexY) >= minSnow And snow(hexX, hexY) <= maxSnow Then
                                If recentSnow(hexX, hexY) >= minRecentSnow And recentSnow(hexX, hexY) <= maxRecentSnow Then
                                    If water(hexX, hexY) >= minWater And water(hexX, hexY) <= maxWater Then
                                        newLandscapeType(hexX, hexY) = landscapeClass
                                    End If
                                End If
                            End If
                        End If
                    Next
                Next
            Next

        End If

        'change the landscape types according to the landscape class of each hex
        For hexX = 0 To game.Data.MapObj(0).MapWidth
            ' This runs in every mode, including mode 3, where every class was set to 10.
            For hexY = 0 To game.Data.MapObj(0).MapHeight
                ' Row 0 of the conversion list holds a landscape class in each column from 1 to
                ' Width. Rows 1 to Length hold a current landscape type in column 0 and the new
                ' type for each class column.
                For column = 1 To game.Data.StringListObj(landscapeTypeChangeStringListID).Width
                    landscapeClass = Val(game.Data.StringListObj(landscapeTypeChangeStringListID).Data(0, column))
                    If landscapeClass = newLandscapeType(hexX, hexY) Then
                        newLandscape = -1
                        ' The first row whose column 0 equals the hex's current landscape type
                        ' gives the new type. If the class appears in two columns, the second
                        ' lookup uses the type already changed by the first.
                        For conversionRow = 1 To game.Data.StringListObj(landscapeTypeChangeStringListID).Length
                            rowLandscapeType = Val(game.Data.StringListObj(landscapeTypeChangeStringListID).Data(conversionRow, 0))
                            If rowLandscapeType = game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType Then
                                newLandscape = Val(game.Data.StringListObj(landscapeTypeChangeStringListID).Data(conversionRow, column))
                                Exit For
                            End If
                        Next
                        ' An empty cell reads as 0 through Val, which is accepted. Only a negative
                        ' cell, or a landscape type missing from column 0, leaves the hex as it
                        ' is.
                        If newLandscape > -1 Then
                            game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType = newLandscape
                        End If
                    End If
                Next
            Next
        Next

        'last change roadtypes
        For row = 0 To game.Data.StringListObj(roadChangeStringListID).Length
            ' Each road row gives from road type, landscape class and new road type. Rows run in
            ' order over the whole map, so a row mapping A to B followed by one mapping B to C
            ' takes A to C in a single call.
            currentRoadType = Val(game.Data.StringListObj(roadChangeStringListID).Data(row, 0))
            landscapeClass = Val(game.Data.StringListObj(roadChangeStringListID).Data(row, 1))
            newRoadType = Val(game.Data.StringListObj(roadChangeStringListID).Data(row, 2))
            For hexX = 0 To game.Data.MapObj(0).MapWidth
                For hexY = 0 To game.Data.MapObj(0).MapHeight
                    For direction = 0 To 5
                        roadType = game.Data.MapObj(0).HexObj(hexX, hexY).RoadType(direction)
                        ' The class test uses the class chosen above for this hex. Each of the six
                        ' road directions is converted on its own.
                        If roadType = currentRoadType And newLandscapeType(hexX, hexY) = landscapeClass Then
                            game.Data.MapObj(0).HexObj(hexX, hexY).RoadType(direction) = newRoadType
                        End If
                    Next
                Next
            Next
        Next


        ' The superset block runs in every mode, with the freeze level left by the mode 2 update
        ' or read from the libvar.
        If treatingSuperset Then

            'gradual freezing and melting - on the superset
            For hexX = 0 To game.Data.MapObj(0).MapWidth
                For hexY = 0 To game.Data.MapObj(0).MapHeight

                    ' The freeze and thaw thresholds differ: landscape 1 becomes 95 at 600 or
                    ' more, and 95 returns to 1 only at 300 or less. Between 301 and 599 neither
                    ' change happens.
                    If game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType = 1 And cumulativeFreeze >= 600 Then
                        game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType = 95
                    ElseIf game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType = 95 And cumulativeFreeze <= 300 Then
                        game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType = 1

                        If mode = 2 Then
                            'units on the melting hex are removed
                            For unitIndex = game.Data.MapObj(0).HexObj(hexX, hexY).UnitCounter To 0 Step -1
                                ' The unit list is walked from UnitCounter down to 0. Each entry
                                ' is read, removed from the hex, and then removed from the game.
                                ' This happens only in mode 2.
                                unitNumber = game.Data.MapObj(0).HexObj(hexX, hexY).UnitList(unitIndex)
                                game.Data.MapObj(0).HexObj(hexX, hexY).RemoveUnitFromList(unitNumber)
                                game.Data.RemoveUnit(unitNumber, Nothing, False)
                            Next
                        End If
                    End If

                    'convert the rivers according to the temperature
                    For direction = 0 To 5
                        ' Each river type freezes and thaws at different thresholds. Type 2
                        ' freezes at 200 or more but thaws back only at 100 or less, so at 150 it
                        ' keeps whichever form it has.
                        riverType = game.Data.MapObj(0).HexObj(hexX, hexY).RiverType(direction)
                        If riverType > -1 Then
                            newRiverType = -1
                            If riverType = 2 And cumulativeFreeze >= 200 Then
                                newRiverType = 6
                            ElseIf riverType = 3 And cumulativeFreeze >= 300 Then
                                newRiverType = 7
                            ElseIf riverType = 1 And cumulativeFreeze >= 400 Then
                                newRiverType = 5
                            ElseIf riverType = 0 And cumulativeFreeze >= 500 Then
                                newRiverType = 4

                            ElseIf riverType = 6 And cumulativeFreeze <= 100 Then
                                newRiverType = 2
                            ElseIf riverType = 7 And cumulativeFreeze <= 150 Then
                                newRiverType = 3
                            ElseIf riverType = 5 And cumulativeFreeze <= 200 Then
                                newRiverType = 1
                            ElseIf riverType = 4 And cumulativeFreeze <= 250 Then
                                newRiverType = 0
                            End If
                            If newRiverType > -1 Then
                                game.Data.MapObj(0).HexObj(hexX, hexY).RiverType(direction) = newRiverType
                            End If
                        End If
                    Next
                Next
            Next

        End If


        'rule vars depending on weather and day type
        For row = 0 To game.Data.StringListObj(LandscapeLibvarChangeStringListID).Length
            ' Each row gives a weather type, an inclusive day type range and three values for
            ' RuleVar 420 to 422.
            fromWeather = Val(game.Data.StringListObj(LandscapeLibvarChangeStringListID).Data(row, 0))
            minDayType = Val(game.Data.StringListObj(LandscapeLibvarChangeStringListID).Data(row, 1))
            maxDayType = Val(game.Data.StringListObj(LandscapeLibvarChangeStringListID).Data(row, 2))
            ruleValue420 = CSng(Val(game.Data.StringListObj(LandscapeLibvarChangeStringListID).Data(row, 3)))
            ruleValue421 = CSng(Val(game.Data.StringListObj(LandscapeLibvarChangeStringListID).Data(row, 4)))
            ruleValue422 = CSng(Val(game.Data.StringListObj(LandscapeLibvarChangeStringListID).Data(row, 5)))
            ' Every matching row writes all three rule vars, so the last matching row wins. If no
            ' row matches, the values from the previous call remain.
            If fromWeather = weatherType Then
                If dayType >= minDayType And dayType <= maxDayType Then
                    game.Data.RuleVar(420) = ruleValue420
                    game.Data.RuleVar(421) = ruleValue421
                    game.Data.RuleVar(422) = ruleValue422
                End If
            End If
        Next

        ' Mode 3 skips this save, so the saved types stay as they were before the reset.
        If mode = 1 Or mode = 2 Then
            ExecSetLibvar(libName, "temperatureType", temperatureType.ToString, 0, "")
            ExecSetLibvar(libName, "weatherType", weatherType.ToString, 0, "")

            ExecSetLibvar(libName, "dayType", dayType.ToString, 0, "")
        End If

        ' All four arrays are written back in every mode. The reset and melt changes reach the
        ' hexes only here.
        For hexX = 0 To game.Data.MapObj(0).MapWidth
            For hexY = 0 To game.Data.MapObj(0).MapHeight
                game.Data.MapObj(0).HexObj(hexX, hexY).SetHexLibVarValue(snowID, snow(hexX, hexY))
                game.Data.MapObj(0).HexObj(hexX, hexY).SetHexLibVarValue(snowRemainID, recentSnow(hexX, hexY))
                game.Data.MapObj(0).HexObj(hexX, hexY).SetHexLibVarValue(waterID, water(hexX, hexY))
                game.Data.MapObj(0).HexObj(hexX, hexY).SetHexLibVarValue(versionID, newLandscapeType(hexX, hexY))
            Next
        Next


        'sound settings
        If mode <= 2 Then


            ' RuleVar(393) takes the value RuleVar(470) had before this call, and 470 is then set
            ' for the new day type. The pair thus holds the previous and the current sound flag.
            game.Data.RuleVar(393) = 0
            If game.Data.RuleVar(470) = 1 Then
                game.Data.RuleVar(393) = 1
            End If

            ' Width 2 or more means the day type list has column 2. When it does not, RuleVar(470)
            ' keeps its old value.
            If game.Data.StringListObj(dayTypeStringListID).Width >= 2 Then
                dayTypeSound = Val(game.Data.StringListObj(dayTypeStringListID).GetData(0, dayType, 2))
                If dayTypeSound >= 1 Then
                    game.Data.RuleVar(470) = 1
                Else
                    game.Data.RuleVar(470) = 0
                End If
            End If
        ElseIf mode = 3 Then
            ' Mode 3 turns the day-type sound flag off and leaves RuleVar(393) as it was.
            game.Data.RuleVar(470) = 0
        End If

        'And this turns the temperatureType, weatherType and dayType into messages.
        If mode = 2 Then

            ' The message text uses the names in column 1 of the day, weather and temperature
            ' lists for the final values of this call, after any scripted monthly override.
            idString = game.Data.Round.ToString
            idString2 = "Round " + idString + " Conditions" + vbNewLine + vbNewLine
            idString = game.Data.StringListObj(dayTypeStringListID).GetData(0, dayType, 1)
            idString2 = idString2 + "Day Type: " + idString + vbNewLine + vbNewLine
            idString = game.Data.StringListObj(weatherStringListID).GetData(0, weatherType, 1)
            idString2 = idString2 + "Weather Type: " + idString + vbNewLine + vbNewLine
            idString = game.Data.StringListObj(temperatureStringListID).GetData(0, temperatureType, 1)
            idString2 = idString2 + "Temperature Type: " + idString

            ' Only human regimes receive the message. Regimes are indexed from 0 to RegimeCounter
            ' inclusive.
            For regime = 0 To game.Data.RegimeCounter
                If Not game.Data.RegimeObj(regime).AI Then
                    ExecMessage2(regime, -1, 0, -1001, idString2)
                End If
            Next


            ' TempString 750 to 760 are cleared, so with no weather event picture those slots are
            ' empty. Slot 761 is set below but is not part of this clearing.
            For row = 750 To 760
                game.Data.TempString(row) = ""
            Next
            ' The three groups of four slots below each hold an event picture index, a picture
            ' number, a text from the type's list and a message. They are filled only when the
            ' library's event picture 0 is found.
            LibraryCounter = game.Data.FindEventPic(0, "VR Weather Library")
            If LibraryCounter > -1 Then
                idString3 = game.Data.StringListObj(weatherStringListID).GetData(0, weatherType, 2)
                idString = game.Data.StringListObj(weatherStringListID).GetData(0, weatherType, 1)

                remainText = "This turn the Weather Type is '" + idString + "'."


                game.Data.TempString(750) = LibraryCounter.ToString
                ' The weather picture number is 3 + weatherType, except weather 6, which uses 10
                ' instead of 9. Weather 2 gives "5".
                game.Data.TempString(751) = (3 + weatherType).ToString
                If weatherType = 6 Then
                    game.Data.TempString(751) = (4 + weatherType).ToString
                End If
                game.Data.TempString(752) = idString3
                game.Data.TempString(753) = remainText

                idString3 = game.Data.StringListObj(temperatureStringListID).GetData(0, temperatureType, 2)
                idString = game.Data.StringListObj(temperatureStringListID).GetData(0, temperatureType, 1)

                remainText = "This turn the Temperature Type is '" + idString + "'."
                ' When RuleVar(727) is above 0, the message adds a base cold level, shown as the
                ' temperature type with negatives shown as 0.
                If CInt(game.Data.RuleVar(727)) > 0 Then
                    remainText += vbNewLine + "Base Cold Level = " + Max(0, temperatureType).ToString + "."
                End If
                game.Data.TempString(754) = LibraryCounter.ToString
                ' The temperature picture is 10 + Ceiling((temperatureType + 7) / 3). Type 2 gives
                ' Ceiling(3) = 3, so 13, and type -1 gives Ceiling(2) = 2, so 12.
                coldLevel = temperatureType + 7

                coldLevel = Ceiling(coldLevel / 3)
                game.Data.TempString(755) = (10 + coldLevel).ToString

                game.Data.TempString(756) = idString3
                game.Data.TempString(757) = remainText


                idString3 = game.Data.StringListObj(dayTypeStringListID).GetData(0, dayType, 3)
                idString = game.Data.StringListObj(dayTypeStringListID).GetData(0, dayType, 1)

                remainText = "This turn the Day Type is '" + idString + "'."

                game.Data.TempString(758) = LibraryCounter.ToString
                ' The day type picture number is dayType - 1, so day type 1 gives "0". Its text
                ' comes from column 3 of the day type list rather than column 2.
                game.Data.TempString(759) = (dayType - 1).ToString
                game.Data.TempString(760) = idString3
                game.Data.TempString(761) = remainText
            End If
        End If

        If mode = 2 Then

            ' Landscape graphics are changed only in mode 2, and only when the weather library was
            ' found at version 9 or higher.
            If game.Data.RuleVar(491) > 0 Then
                ' List 16 is looked up under the literal "VR Weather Library", not libName, and
                ' passed through Val. An index of 0 or less skips the step.
                changeGraphicByWeatherConditionStringListID = Val(game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("VR Weather Library", 16, 0, 0)))
                If changeGraphicByWeatherConditionStringListID > 0 Then
                    ' Before the rows are scanned, every landscape type has all five layer
                    ' pictures reset to -1. A layer with no matching row ends up with no picture,
                    ' and its X and Y keep their old values.
                    For landscapeIndex = 0 To game.Data.LandscapeTypeCounter
                        LibraryCounter = -1
                        game.Data.LandscapeTypeObj(landscapeIndex).NewGfxSkyEventPic = LibraryCounter
                        game.Data.LandscapeTypeObj(landscapeIndex).NewGfxBackgroundEventPic = LibraryCounter
                        game.Data.LandscapeTypeObj(landscapeIndex).NewGfxWeatherBackgroundEventPic = LibraryCounter
                        game.Data.LandscapeTypeObj(landscapeIndex).NewGfxForegroundEventPic = LibraryCounter
                        game.Data.LandscapeTypeObj(landscapeIndex).NewGfxWeatherForegroundEventPic = LibraryCounter

                        ' Layers are 1 to 5: sky, background, weather background, foreground and
                        ' weather foreground, in the order of the fields set below. Within a layer
                        ' every matching row overwrites the last, so the last matching row wins.
                        For graphicLayer = 1 To 5
                            For row = 0 To game.Data.StringListObj(changeGraphicByWeatherConditionStringListID).Length
                                rowLayer = Val(game.Data.StringListObj(changeGraphicByWeatherConditionStringListID).Data(row, 0))
                                If rowLayer = graphicLayer Then
                                    graphicApplies = 0
                                    ' Rows for layers 2 and 4 apply only to the landscape type in
                                    ' column 1. Rows for layers 1, 3 and 5 apply to every
                                    ' landscape type.
                                    If graphicLayer = 2 Or graphicLayer = 4 Then
                                        graphicLandscapeType = Val(game.Data.StringListObj(changeGraphicByWeatherConditionStringListID).Data(row, 1))
                                        If graphicLandscapeType = landscapeIndex Then
                                            graphicApplies = 1
                                        End If
                                    Else
                                        graphicApplies = 1
                                    End If

                                    If graphicApplies = 1 Then
                                        minDayType = Val(game.Data.StringListObj(changeGraphicByWeatherConditionStringListID).Data(row, 2))
                                        maxDayType = Val(game.Data.StringListObj(changeGraphicByWeatherConditionStringListID).Data(row, 3))
                                        minWeather = Val(game.Data.StringListObj(changeGraphicByWeatherConditionStringListID).Data(row, 4))
                                        maxWeather = Val(game.Data.StringListObj(changeGraphicByWeatherConditionStringListID).Data(row, 5))
                                        minTemperature = Val(game.Data.StringListObj(changeGraphicByWeatherConditionStringListID).Data(row, 6))
                                        maxTemperature = Val(game.Data.StringListObj(changeGraphicByWeatherConditionStringListID).Data(row, 7))
                                        conditionsMet = 0

                                        ' A minimum of 1 or less and a maximum of 9 or more are
                                        ' widened to -99 and 99. Any temperature beyond those
                                        ' table bounds still matches the row.
                                        If minTemperature <= 1 Then
                                            minTemperature = -99
                                        End If
                                        If maxTemperature >= 9 Then
                                            maxTemperature = 99
                                        End If

                                        ' The temperature is compared as at least 1, so negative
                                        ' and zero types are treated as type 1 for graphics.
                                        If dayType >= minDayType And dayType <= maxDayType And weatherType >= minWeather And weatherType <= maxWeather And Max(1, temperatureType) >= minTemperature And Max(1, temperatureType) <= maxTemperature Then
                                            conditionsMet = 1
                                        End If


                                        If conditionsMet = 1 Then

                                            ' graphicNumber is 1-based. The event picture looked
                                            ' up below is graphicNumber - 1.
                                            graphicNumber = Val(game.Data.StringListObj(changeGraphicByWeatherConditionStringListID).Data(row, 8))


                                            'changes the graphic id for some types depending on the month
                                            LibraryCounter = game.Data.FindLibraryLowCase("VR Weather Library")
                                            ' The date-based swaps need the library at version 106
                                            ' or higher, SubProduct 1 and more than 96 landscape
                                            ' types.
                                            If game.Data.LibraryObj(LibraryCounter).version >= 106 Then


                                                If game.Data.SubProduct = 1 And game.Data.LandscapeTypeCounter > 96 Then
                                                    ' VB's And binds tighter than Or, so the ranges are:
                                                    ' months 5 to 7; month 8 or September before the
                                                    ' 15th; and October, September from the 15th, or
                                                    ' November before the 15th. Picture 11 is swapped
                                                    ' only in the first two ranges, and other dates keep
                                                    ' the table number.
                                                    If currentAdvancedDate.Month >= 5 And currentAdvancedDate.Month <= 7 Then
                                                        If graphicNumber = 5 Then
                                                            graphicNumber = 15
                                                        End If
                                                        If graphicNumber = 4 Then
                                                            graphicNumber = 18
                                                        End If
                                                        If graphicNumber = 11 Then
                                                            graphicNumber = 21
                                                        End If
                                                    ElseIf currentAdvancedDate.Month = 8 Or currentAdvancedDate.Month = 9 And currentAdvancedDate.Day < 15 Then
                                                        If graphicNumber = 5 Then
                                                            graphicNumber = 16
                                                        End If
                                                        If graphicNumber = 4 Then
                                                            graphicNumber = 18
                                                        End If
                                                        If graphicNumber = 11 Then
                                                            graphicNumber = 22
                                                        End If
                                                    ElseIf currentAdvancedDate.Month = 10 Or currentAdvancedDate.Month = 9 And currentAdvancedDate.Day >= 15 Or currentAdvancedDate.Month = 11 And currentAdvancedDate.Day < 15 Then
                                                        If graphicNumber = 5 Then
                                                            graphicNumber = 17
                                                        End If
                                                        If graphicNumber = 4 Then
                                                            graphicNumber = 19
                                                        End If

                                                    End If

                                                End If

                                            End If


                                            graphicX = Val(game.Data.StringListObj(changeGraphicByWeatherConditionStringListID).Data(row, 9))
                                            graphicY = Val(game.Data.StringListObj(changeGraphicByWeatherConditionStringListID).Data(row, 10))
                                            ' A missing picture yields whatever FindEventPic
                                            ' returns for it. The X and Y offsets from columns 9
                                            ' and 10 are stored with the picture either way.
                                            LibraryCounter = game.Data.FindEventPic(graphicNumber - 1, "VR Weather Library")
                                            If graphicLayer = 1 Then
                                                game.Data.LandscapeTypeObj(landscapeIndex).NewGfxSkyEventPic = LibraryCounter
                                                game.Data.LandscapeTypeObj(landscapeIndex).NewGfxSkyX = graphicX
                                                game.Data.LandscapeTypeObj(landscapeIndex).NewGfxSkyY = graphicY
                                            End If
                                            If graphicLayer = 2 Then
                                                game.Data.LandscapeTypeObj(landscapeIndex).NewGfxBackgroundEventPic = LibraryCounter
                                                game.Data.LandscapeTypeObj(landscapeIndex).NewGfxBackgroundX = graphicX
                                                game.Data.LandscapeTypeObj(landscapeIndex).NewGfxBackgroundY = graphicY
                                            End If
                                            If graphicLayer = 3 Then
                                                game.Data.LandscapeTypeObj(landscapeIndex).NewGfxWeatherBackgroundEventPic = LibraryCounter
                                                game.Data.LandscapeTypeObj(landscapeIndex).NewGfxWeatherBackgroundX = graphicX
                                                game.Data.LandscapeTypeObj(landscapeIndex).NewGfxWeatherBackgroundY = graphicY
                                            End If
                                            If graphicLayer = 4 Then
                                                game.Data.LandscapeTypeObj(landscapeIndex).NewGfxForegroundEventPic = LibraryCounter
                                                game.Data.LandscapeTypeObj(landscapeIndex).NewGfxForegroundX = graphicX
                                                game.Data.LandscapeTypeObj(landscapeIndex).NewGfxForegroundY = graphicY
                                            End If
                                            If graphicLayer = 5 Then
                                                game.Data.LandscapeTypeObj(landscapeIndex).NewGfxWeatherForegroundEventPic = LibraryCounter
                                                game.Data.LandscapeTypeObj(landscapeIndex).NewGfxWeatherForegroundX = graphicX
                                                game.Data.LandscapeTypeObj(landscapeIndex).NewGfxWeatherForegroundY = graphicY
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        Next
                    Next
                End If
            End If


        End If


        ' After the weather changes, recon and zone of control are recalculated in mode 2 for
        ' every regime except the one whose index equals Turn.
        If mode = 2 Then

            For regime = 0 To game.Data.RegimeCounter
                If Not game.Data.Turn = regime Then
                    game.ProcessingObj.SetInitialReconAndZOC(regime)
                End If
            Next
        End If

    End Sub
End Class
