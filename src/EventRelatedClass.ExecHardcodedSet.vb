' Runs one scripted event action chosen by the numeric code in dat1; the remaining arguments are
' that action's parameters. Almost every action reads or writes the shared game state through
' `game.Data`: string lists found by ID through `CheckStringlistID` and `GetStringListByID`, hex
' library variables found through `FindLibVar`, and the unit, historical unit, location and regime
' arrays. Several actions hand off to the `Helper_` and `ExecHardcoded_` methods of this same
' class. Each action is a separate `If` block rather than an `ElseIf` chain, so one call can run
' more than one block when codes repeat; code 57 does this, running both its unit-spawning block
' and the later politics card block.
Partial Public Class EventRelatedClass
    ''' <summary>
    ''' dat1 selects the action and dat2, dat3 and dat4 mean something different in each block, so
    ''' read the comment at each block. datastring has several uses: its numeric value (`dataValue`,
    ''' 0 when it is Nothing) feeds codes 1, 8 and 44, while codes 10 and 57 read it as a zone
    ''' number. extra1 is read only by codes 7 and 32, where -1 means no unit filter.
    ''' </summary>
    Public Sub ExecHardcodedSet(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String, Optional ByVal extra1 As Integer = -1)
        Dim listVar As Integer
        Dim dataValue As Integer
        Dim seData As String

        ' This is the library name passed to `CheckStringlistID` and `FindLibVar` by most blocks.
        ' A few blocks repeat the same text inline instead of using this variable.
        seData = "SE_Data"

        ' Starts at 0 so actions that pass `dataValue` on get 0 when no string is supplied. `Val`
        ' of a numeric string such as "12" gives 12, and the result is rounded to Integer on
        ' assignment.
        dataValue = 0
        If IsNothing(datastring) <> True Then
            dataValue = Val(datastring)
        End If

        ' The AI helper's neighbour table is checked before any action runs. If either dimension's
        ' upper bound is smaller than the map's width or height, the table is rebuilt. This keeps
        ' it at least as large as the map that action 8 scans when it builds its `AIMatrix` from
        ' this object.
        If IsNothing(game.DC2AIObj) = False Then
            If game.DC2AIObj.TempHexNeighbour.GetUpperBound(0) < game.Data.MapObj(0).MapWidth Or game.DC2AIObj.TempHexNeighbour.GetUpperBound(1) < game.Data.MapObj(0).MapHeight Then
                game.DC2AIObj.SetTempHexNeighbours()
            End If
        End If

        ' Action 1 recruits a hero for the regime whose turn it is. The value read from column 2
        ' of list 143 for that regime's ID is passed on to `Helper_RollCharacter` as its first
        ' argument.
        If dat1 = 1 Then
            'this action recruits heroes
            Dim regimeValue As Integer
            listVar = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(seData, 143, 0, 0))

            regimeValue = Val(game.Data.StringListObj(listVar).GetData(0, game.Data.RegimeObj(game.Data.Turn).id, 2))

            Dim ActionType As Integer = 0
            ' dat2 carries a flag in its thousands. For example, 2005 becomes ActionType 2 with
            ' dat2 = 5, and 1500 becomes ActionType 1 with dat2 = 500. A value of exactly 2000
            ' fails the first test and falls to ActionType 1 with dat2 = 1000, and anything up to
            ' 1000 keeps ActionType 0.
            If dat2 > 2000 Then
                ActionType = 2
                dat2 -= 2000
            ElseIf dat2 > 1000 Then
                ActionType = 1
                dat2 -= 1000
            End If
            ' dat4 and dat3 are passed in swapped order relative to their names, and `dataValue`
            ' from datastring is passed as well.
            Helper_RollCharacter(regimeValue, game.Data.Turn, seData, 0, ActionType, "Was recruited into your service.", dat2, dat4, dat3, False, -1, dataValue, False, -1, False)
        End If

        If dat1 = 2 Then
            'this action declares war between two races
            'dat2=target race|dat3=skip naval war
            Helper_DeclareWar(dat2, dat3, True, False)
        End If

        ' Action 3 walks the zone list (123). For every zone whose column 8 equals dat2, it shifts
        ' the "workerHapiness" entry in zone data list 160 by dat3.
        If dat1 = 3 Then
            'this action adds or removes happiness to a worker based on occupation
            Dim zoneList As Integer
            Dim zoneDataList As Integer
            Dim zoneNr As Integer
            Dim civId As Integer
            Dim happiness As Integer
            zoneList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(seData, 123, 0, 0))
            zoneDataList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(seData, 160, 0, 0))

            ' Column 0 of each zone row is the zone number used as the key into list 160, and
            ' column 8 is the value compared with dat2.
            For j As Integer = 0 To game.Data.StringListObj(zoneList).Length
                zoneNr = Val(game.Data.StringListObj(zoneList).Data(j, 0))
                civId = Val(game.Data.StringListObj(zoneList).Data(j, 8))
                If civId = dat2 Then
                    happiness = Val(game.Data.StringListObj(zoneDataList).GetData2(0, zoneNr, 1, "workerHapiness", 2))
                    happiness += dat3
                    ' The result is clamped to 0..100. For example, 95 with dat3 = +10 stores 100,
                    ' and 5 with dat3 = -10 stores 0.
                    If happiness < 0 Then
                        happiness = 0
                    End If
                    If happiness > 100 Then
                        happiness = 100
                    End If

                    game.Data.StringListObj(zoneDataList).SetData2(0, zoneNr, 1, "workerHapiness", 2, happiness, False)
                    ' The log text quotes dat3 rather than the clamped change, so 95 + 10 logs
                    ' "+10" even though only 5 was gained. A dat3 of 0 rewrites the value but logs
                    ' nothing.
                    If dat3 > 0 Then
                        Helper_ZoneLog(zoneNr, "Worker Happiness increased with +" & dat3.ToString & " due to an event.", LogType.WorkerHapinessChange, -1, 0)
                    End If
                    If dat3 < 0 Then
                        Helper_ZoneLog(zoneNr, "Worker Happiness decreased with " & dat3.ToString & " due to an event.", LogType.WorkerHapinessChange, -1, 0)
                    End If
                End If
            Next
        End If

        ' Action 4 follows exactly the same steps as action 3, but on the "popHapiness" key and
        ' with the population log type.
        If dat1 = 4 Then
            'this action adds or removes happiness to a pop based on type
            Dim zoneList As Integer
            Dim zoneDataList As Integer
            Dim zoneNr As Integer
            Dim civId As Integer
            Dim happiness As Integer
            zoneList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(seData, 123, 0, 0))
            zoneDataList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(seData, 160, 0, 0))

            For j As Integer = 0 To game.Data.StringListObj(zoneList).Length
                zoneNr = Val(game.Data.StringListObj(zoneList).Data(j, 0))
                civId = Val(game.Data.StringListObj(zoneList).Data(j, 8))
                If civId = dat2 Then
                    happiness = Val(game.Data.StringListObj(zoneDataList).GetData2(0, zoneNr, 1, "popHapiness", 2))
                    happiness += dat3
                    If happiness < 0 Then
                        happiness = 0
                    End If
                    If happiness > 100 Then
                        happiness = 100
                    End If

                    game.Data.StringListObj(zoneDataList).SetData2(0, zoneNr, 1, "popHapiness", 2, happiness, False)
                    If dat3 > 0 Then
                        Helper_ZoneLog(zoneNr, "Population Happiness increased with +" & dat3.ToString & " due to an event.", LogType.PopHapinessChange, -1, 0)
                    End If
                    If dat3 < 0 Then
                        Helper_ZoneLog(zoneNr, "Population Happiness decreased with " & dat3.ToString & " due to an event.", LogType.PopHapinessChange, -1, 0)
                    End If
                End If
            Next
        End If

        ' Action 5 changes morale by dat3 for units of the regime with ID dat2. Only units with
        ' `PreDef` -1 and a historical record are considered.
        If dat1 = 5 Then
            'this action adds or removes elan/morale from all your units
            Dim b1 As Integer
            Dim c1 As Integer
            b1 = game.HandyFunctionsObj.GetRegimeByID(dat2)
            For j As Integer = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(j).PreDef = -1 And game.Data.UnitObj(j).Regime = b1 Then
                    c1 = game.Data.UnitObj(j).Historical
                    If c1 > -1 Then
                        ' In VB, `And` binds tighter than `Or`, so this reads as (variable 11 > 0
                        ' and dat4 < 1) or (dat4 > 0 and variable 11 = dat4). With dat4 = 0, every
                        ' unit with variable 11 above 0 qualifies. With dat4 = 3, only units whose
                        ' variable 11 is exactly 3 qualify.
                        If game.Data.HistoricalUnitObj(c1).GiveHisVarValue(11) > 0 And dat4 < 1 Or dat4 > 0 And game.Data.HistoricalUnitObj(c1).GiveHisVarValue(11) = dat4 Then
                            game.EventRelatedObj.ExecUnitMorModifier(j, dat3, -1, -1, "")
                        End If
                    End If
                End If
            Next

        End If

        ' Action 6 applies an experience change of dat3 to the same set of units as action 5 with
        ' dat4 = 0: units of regime ID dat2 whose historical variable 11 is above 0.
        If dat1 = 6 Then
            'this action adds or removes experience from all your units
            Dim b1 As Integer
            Dim c1 As Integer
            b1 = game.HandyFunctionsObj.GetRegimeByID(dat2)
            For j As Integer = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(j).PreDef = -1 And game.Data.UnitObj(j).Regime = b1 Then
                    c1 = game.Data.UnitObj(j).Historical
                    If c1 > -1 Then
                        If game.Data.HistoricalUnitObj(c1).GiveHisVarValue(11) > 0 Then
                            game.EventRelatedObj.ExecUnitXpModifier2(game, j, dat3, -1, -1, "")
                        End If
                    End If
                End If
            Next
        End If

        ' Actions 7 and 32 remove dat4 troops from units of regime ID dat3 standing in zone dat2.
        ' Action 32 narrows the search to the single hex of that zone's location.
        If dat1 = 7 Or dat1 = 32 Then
            'this action removes troops from the units in a zone
            Dim indexX As Integer
            Dim indexY As Integer
            Dim newRegime As Integer
            Dim d1 As Integer
            Dim unitNr As Integer
            Dim totalPower As Integer
            Dim itemVar As Integer
            Dim unitObj As SimpleList
            Dim zoneVar As Integer

            totalPower = 0
            ' `zoneVar` is briefly reused below to hold a location index, which is why the `Zones`
            ' library variable is looked up again after the action 32 step.
            zoneVar = game.Data.FindLibVar("Zones", "SE_Data")

            newRegime = game.HandyFunctionsObj.GetRegimeByID(dat3)

            indexX = -1
            indexY = -1
            If dat1 = 32 Then
                itemVar = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(seData, 123, 0, 0))

                ' Column 6 of the zone list holds the zone's location ID. When it is 0 or no
                ' location is found, indexX stays -1 and action 32 scans the whole zone just like
                ' action 7.
                d1 = Val(game.Data.StringListObj(itemVar).GetData(0, dat2, 6))
                If d1 > 0 Then
                    zoneVar = game.HandyFunctionsObj.GetLocationByID(d1)
                    If zoneVar > -1 Then
                        indexX = game.Data.LocObj(zoneVar).X
                        indexY = game.Data.LocObj(zoneVar).Y
                    End If
                End If
            End If

            zoneVar = game.Data.FindLibVar("Zones", "SE_Data")
            unitObj = New SimpleList()
            For x1 As Integer = 0 To game.Data.MapObj(0).MapWidth
                For y1 As Integer = 0 To game.Data.MapObj(0).MapHeight
                    ' indexX = -1 means any hex of the regime qualifies; otherwise only the one
                    ' hex at (indexX, indexY) does.
                    If game.Data.MapObj(0).HexObj(x1, y1).Regime = newRegime And (indexX = -1 Or (indexX = x1 And indexY = y1)) Then
                        d1 = game.Data.MapObj(0).HexObj(x1, y1).GetHexLibVarValue(zoneVar)
                        If d1 = dat2 Then
                            If game.Data.MapObj(0).HexObj(x1, y1).UnitCounter > -1 Then
                                For u1 As Integer = 0 To game.Data.MapObj(0).HexObj(x1, y1).UnitCounter
                                    unitNr = game.Data.MapObj(0).HexObj(x1, y1).UnitList(u1)
                                    ' With extra1 = -1, every unit on the hex is collected.
                                    ' Otherwise only unit extra1 itself and units whose HQ is
                                    ' extra1 are collected.
                                    If extra1 = -1 Or (extra1 = unitNr Or game.Data.UnitObj(unitNr).HQ = extra1) Then
                                        ' Each unit's power becomes its weight in the list, and
                                        ' the total is summed alongside.
                                        Dim power As Integer = game.HandyFunctionsObj.GetPower(unitNr, newRegime, False, False, True, -1, False, True)
                                        totalPower += power
                                        unitObj.Add(unitNr, power, 0, 0, 0, 0, 0, True, False)
                                    End If
                                Next
                            End If
                        End If
                    End If
                Next
            Next
            ' Each pass sorts by weight so the highest-powered unit sits in slot 0, then removes
            ' one random troop from it. The weights are the powers measured before the loop and
            ' are not recomputed here. dat4 is decremented on every path, so the loop runs exactly
            ' dat4 times even when the list is empty or slot 0 has weight 0.
            Do While dat4 > 0
                unitObj.ReverseSort()
                If unitObj.Counter > -1 Then
                    If unitObj.Weight(0) > 0 Then
                        game.HandyFunctionsObj.RemoveTroopsRandom(unitObj.Id(0), 1)
                        dat4 -= 1
                    Else
                        dat4 -= 1
                    End If
                Else
                    dat4 -= 1
                End If
            Loop

        End If

        ' Action 8 places a unit into zone dat2 through `Helper_PlaceUnit`. Only when dat4 is 1 or
        ' 6 does this method pick the hex itself; other dat4 values pass -1, -1 and leave hex
        ' choice to the helper.
        If dat1 = 8 Then
            'this action places a unit from the db in a zone
            If dat4 = 1 Or dat4 = 6 Then

                Dim x1 As Integer
                Dim y1 As Integer
                Dim d1 As Integer
                Dim zoneVar As Integer
                Dim counter As Integer
                Dim unitObj As SimpleList
                Dim aiObj As AIMatrix
                Dim foundHexnr As Integer

                zoneVar = game.Data.FindLibVar("Zones", "SE_Data")
                unitObj = New SimpleList()
                aiObj = New AIMatrix(game.DC2AIObj)

                ' Every hex of zone dat2 is marked 1 in the matrix and counted. The count sets how
                ' strongly hexes outside the zone are penalised below.
                foundHexnr = 0
                For x1 = 0 To game.Data.MapObj(0).MapWidth
                    For y1 = 0 To game.Data.MapObj(0).MapHeight
                        d1 = game.Data.MapObj(0).HexObj(x1, y1).GetHexLibVarValue(zoneVar)
                        If d1 = dat2 Then
                            aiObj.Value(x1, y1) = 1
                            foundHexnr += 1
                        End If
                    Next
                Next
                counter = 1
                ' Larger zones give a larger divisor. For example, 30 zone hexes give counter 4,
                ' and 150 give 20.
                If foundHexnr <= 12 Then
                    counter = 1
                ElseIf foundHexnr <= 24 Then
                    counter = 2
                ElseIf foundHexnr <= 40 Then
                    counter = 4
                ElseIf foundHexnr <= 100 Then
                    counter = 10
                Else
                    counter = 20
                End If

                ' The marked area is expanded before candidates are gathered, so hexes outside
                ' zone dat2 can also hold a positive value. Those are handled by the branches that
                ' divide by counter.
                aiObj.ExpandSpecificValueForSameRegime(1, 4)
                For x1 = 0 To game.Data.MapObj(0).MapWidth
                    For y1 = 0 To game.Data.MapObj(0).MapHeight
                        If aiObj.Value(x1, y1) > 0 Then
                            d1 = game.Data.MapObj(0).HexObj(x1, y1).GetHexLibVarValue(zoneVar)
                            ' Hexes without units draw weights of 10000 to 49999, while occupied
                            ' hexes draw only 10 to 99, so an empty hex is strongly preferred.
                            ' Outside the zone the draw is divided by counter: for example, 40000
                            ' / 4 gives 10000. Empty hexes keep a floor of 200.
                            If game.Data.MapObj(0).HexObj(x1, y1).UnitCounter = -1 Then
                                If d1 = dat2 Then
                                    ' The list key packs the hex as x * 1000 + y, so hex (12, 34)
                                    ' becomes 12034. The coordinates themselves are also stored in
                                    ' Data1 and Data2.
                                    unitObj.Add((x1 * 1000) + y1, DrawMod.RandyNumber.Next(10000, 50000), x1, y1, 0, 0, 0, True, False)
                                Else
                                    unitObj.Add((x1 * 1000) + y1, Math.Max(200, CInt(DrawMod.RandyNumber.Next(10000, 50000) / counter)), x1, y1, 0, 0, 0, True, False)
                                End If
                            Else
                                If d1 = dat2 Then
                                    unitObj.Add((x1 * 1000) + y1, DrawMod.RandyNumber.Next(10, 100), x1, y1, 0, 0, 0, True, False)
                                Else
                                    unitObj.Add((x1 * 1000) + y1, CInt(DrawMod.RandyNumber.Next(10, 100) / counter), x1, y1, 0, 0, 0, True, False)
                                End If
                            End If
                        End If
                    Next
                Next
                ' After the descending sort, slot 0 holds the highest random weight, and its
                ' stored coordinates become the placement hex.
                unitObj.ReverseSortHighSpeed(False)
                x1 = unitObj.Data1(0)
                y1 = unitObj.Data2(0)
                If x1 > -1 And y1 > -1 Then
                    Helper_PlaceUnit(dat2, dat3, dat4, (dataValue), 0, x1, y1, "")
                Else
                    Helper_PlaceUnit(dat2, dat3, dat4, (dataValue), 0, -1, -1, "")
                End If
            Else
                Helper_PlaceUnit(dat2, dat3, dat4, (dataValue), 0, -1, -1, "")
            End If

        End If

        ' Action 44 is given a hex packed as x * 1000 + y. For example, 12034 yields hexX = 12 and
        ' hexY = 34. The zone is read from that hex, and the unit is placed there.
        If dat1 = 44 Then
            'dat2= hexlink in game format 
            Dim hexX As Integer
            Dim hexY As Integer

            hexX = Math.Floor(dat2 / 1000)
            hexY = dat2 - (1000 * hexX)
            dat2 = game.Data.MapObj(0).HexObj(hexX, hexY).GetHexLibVarValue(game.Data.FindLibVar("Zones", "SE_Data"))

            Helper_PlaceUnit(dat2, dat3, dat4, (dataValue), 0, hexX, hexY, "")

        End If

        ' Actions 9 and 36 lower the morale of regime ID dat3's units by dat4 percent. They act on
        ' units in zone dat2, or on units anywhere when dat2 < 1.
        If dat1 = 9 Or dat1 = 36 Then
            'lowers the morale of the units in a zone by a percentage
            Dim newRegime As Integer
            Dim x1 As Integer
            Dim y1 As Integer
            Dim d1 As Integer
            Dim zoneVar As Integer
            Dim unitCounter2 As Integer

            newRegime = game.HandyFunctionsObj.GetRegimeByID(dat3)

            zoneVar = game.Data.FindLibVar("Zones", "SE_Data")

            For m1 As Integer = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(m1).PreDef = -1 And game.Data.UnitObj(m1).Regime = newRegime Then
                    unitCounter2 = game.Data.UnitObj(m1).Historical
                    If unitCounter2 > -1 Then
                        ' Because `And` binds before `Or`, action 9 affects every unit with a
                        ' historical record. Action 36 affects only those whose historical
                        ' variable 11 is below 1, which is the opposite set from the one actions 5
                        ' and 6 use.
                        If dat1 = 9 Or dat1 = 36 And game.Data.HistoricalUnitObj(unitCounter2).GiveHisVarValue(11) < 1 Then
                            x1 = game.Data.UnitObj(m1).X
                            y1 = game.Data.UnitObj(m1).Y
                            If x1 > -1 And y1 > -1 Then
                                d1 = game.Data.MapObj(0).HexObj(x1, y1).GetHexLibVarValue(zoneVar)
                                If d1 = dat2 Or dat2 < 1 Then
                                    game.EventRelatedObj.ExecUnitMorModifierPercentual(m1, -dat4, -1, -1, "")
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        End If

        ' Action 10 places a unit. When datastring holds a positive number, that number is the
        ' target zone. Otherwise the target is the zone with the highest "pop" among zones whose
        ' column 8 equals dat2.
        If dat1 = 10 Then
            'this action places a unit in a city
            Dim zoneNr As Integer
            Dim zoneList As Integer
            Dim zoneDataList As Integer
            Dim targetCiv As Integer
            Dim value As Integer

            zoneList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(seData, 123, 0, 0))
            zoneDataList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(seData, 160, 0, 0))

            targetCiv = -1
            If IsNothing(datastring) = False AndAlso datastring.Length > 0 Then
                targetCiv = Val(datastring)
            End If

            If targetCiv > 0 Then
                ' The argument order here is zone, dat2, dat4, dat3, which differs from actions 8
                ' and 44, where dat3 comes before dat4.
                Helper_PlaceUnit(targetCiv, dat2, dat4, dat3, 0, -1, -1, "")
            Else
                Dim highestCitizenship As SimpleList
                highestCitizenship = New SimpleList
                For n As Integer = 0 To game.Data.StringListObj(zoneList).Length
                    zoneNr = Val(game.Data.StringListObj(zoneList).Data(n, 0))
                    targetCiv = Val(game.Data.StringListObj(zoneList).Data(n, 8))
                    If targetCiv = dat2 Then
                        value = Val(game.Data.StringListObj(zoneDataList).GetData2(0, zoneNr, 1, "pop", 2))
                        ' dat3 is added to every candidate equally, so it does not change which
                        ' zone ranks first.
                        value += dat3
                        highestCitizenship.Add(zoneNr, value, 0, 0, 0, 0, 0, True, False)
                    End If
                Next
                highestCitizenship.ReverseSort()

                ' When no zone matches dat2, the list is empty and nothing is placed.
                If highestCitizenship.Counter > -1 Then
                    Helper_PlaceUnit(highestCitizenship.Id(0), dat2, dat4, dat3, 0, -1, -1, "")
                End If
            End If
        End If

        ' Action 57 builds a new unit for the current regime at the location of the zone given in
        ' datastring. This unit gets a troop type from list 228. The later `dat1 = 57` block still
        ' runs as well.
        If dat1 = 57 Then
            'this action places a new unit with troops in a zone
            Dim regimeList As Integer
            Dim sourceZone As Integer
            Dim zoneList As Integer
            Dim locId As Integer
            Dim locNr As Integer
            Dim x1 As Integer
            Dim y1 As Integer
            Dim unitTypeList As Integer
            Dim regimeId As Integer
            Dim baseRegimeId As Integer
            Dim regimeNr As Integer
            Dim peopleId As Integer
            Dim templateId As Integer
            Dim sfTypeId As Integer
            Dim foundCount As Integer
            Dim newUnit As Integer
            Dim historicalNr As Integer
            Dim quantity As Integer
            Dim sfTypeNr As Integer
            Dim peopleNr As Integer
            Dim troopXp As Integer
            Dim troopReadiness As Integer
            Dim troopMorale As Integer
            Dim troopSupply As Integer
            Dim troopEntrench As Integer
            Dim troopExtra As Integer
            Dim sfTypeList As SimpleList
            Dim itemList As SimpleList

            regimeList = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(seData, 143, 0, 0))
            sourceZone = -1
            If IsNothing(datastring) = False AndAlso datastring.Length > 0 Then
                sourceZone = Val(datastring)
            End If
            If sourceZone > -1 Then
                zoneList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(seData, 123, 0, 0))
                ' The zone row's column 6 gives the location ID. Without a positive ID or a found
                ' location, the whole action is skipped.
                locId = Val(game.Data.StringListObj(zoneList).GetData(0, sourceZone, 6))
                locNr = -1
                If locId > 0 Then
                    locNr = game.HandyFunctionsObj.GetLocationByID(locId)
                End If
                If locNr > -1 Then
                    x1 = game.Data.LocObj(locNr).X
                    y1 = game.Data.LocObj(locNr).Y
                    unitTypeList = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(seData, 228, 0, 0))
                    regimeId = game.Data.RegimeObj(game.Data.Turn).id
                    baseRegimeId = game.Data.RegimeObj(0).id
                    regimeNr = game.HandyFunctionsObj.GetRegimeByID(regimeId)
                    peopleId = Val(game.Data.StringListObj(regimeList).GetData(0, regimeId, 2))
                    templateId = game.HandyFunctionsObj.GetBattlegroupTemplate(regimeNr)
                    sfTypeId = -1
                    foundCount = 0
                    For j As Integer = 0 To game.Data.StringListObj(unitTypeList).Length
                        ' A row qualifies when column 1 equals dat2 and column 2 equals the ID of
                        ' regime slot 0. With dat3 = 0, the last qualifying row's type is kept.
                        ' With dat3 = 2, only the first two matches are taken, so the second
                        ' match's type is kept.
                        If CInt(Val(game.Data.StringListObj(unitTypeList).Data(j, 1))) = dat2 AndAlso CInt(Val(game.Data.StringListObj(unitTypeList).Data(j, 2))) = baseRegimeId AndAlso (foundCount < dat3 Or dat3 = 0) Then
                            sfTypeId = Val(game.Data.StringListObj(unitTypeList).Data(j, 5))
                            foundCount += 1
                        End If
                    Next
                    ' The new unit is read back as the highest unit index. This relies on the unit
                    ' just added being the last entry in the unit array.
                    game.ProcessingObj.AddNewUnitBasedOnHistorical(x1, y1, 0, regimeNr, templateId, -1, -1, True, False, False)
                    newUnit = game.Data.UnitCounter
                    game.Data.UnitObj(newUnit).tempRequestItems = New SimpleList()
                    historicalNr = game.Data.UnitObj(newUnit).Historical
                    ' The new unit's historical record gets fixed values: small graphic 68, battle
                    ' group 1, and variables 71 = 50 and 72 = 10. The unit is then attached to the
                    ' HQ of the location it starts at.
                    game.Data.HistoricalUnitObj(historicalNr).SmallGfx = 68
                    game.Data.HistoricalUnitObj(historicalNr).BattleGroup = 1
                    game.Data.HistoricalUnitObj(historicalNr).SetHisVarValue(71, 50)
                    game.Data.HistoricalUnitObj(historicalNr).SetHisVarValue(72, 10)
                    game.Data.UnitObj(newUnit).HQ = game.Data.LocObj(locNr).HQ
                    ' The troop count is dat4, with a minimum of 1. For types whose unit group is
                    ' 0, dat4 is ignored and a random 2 to 4 is used instead, since `Next(2, 5)`
                    ' excludes 5.
                    quantity = 1
                    If dat4 > quantity Then
                        quantity = dat4
                    End If
                    sfTypeNr = game.HandyFunctionsObj.GetSFTypeByID(sfTypeId)
                    If game.Data.SFTypeObj(sfTypeNr).UnitGroup = 0 Then
                        quantity = DrawMod.RandyNumber.Next(2, 5)
                    End If
                    peopleNr = Helper_GetPeople(peopleId, PeopleType.Regular, True, sfTypeNr)
                    troopXp = 10
                    troopReadiness = 100
                    troopMorale = 50
                    troopSupply = 100
                    troopEntrench = 0
                    troopExtra = 0
                    game.HandyFunctionsObj.AddTroops3(newUnit, sfTypeNr, peopleNr, quantity, troopXp, troopReadiness, 0, troopMorale, troopSupply, 0, troopEntrench, troopExtra, -1, 0, 100)
                    ' The supply items needed by this troop type and quantity are computed.
                    ' Entries of zero or less are dropped before being added to the unit's stock,
                    ' and the unit is then named after its troop type.
                    sfTypeList = New SimpleList()
                    sfTypeList.Add(sfTypeNr, quantity, 0, 0, 0, 0, 0, True, False)
                    itemList = Helper_SupplyItemList_ForSFTypeList(sfTypeList)
                    itemList.removeWeight0orLower()
                    game.Data.UnitObj(game.Data.UnitCounter).items.list.AddWeight(itemList)
                    game.Data.UnitObj(game.Data.UnitCounter).Name = game.Data.SFTypeObj(sfTypeNr).Name
                End If
            End If
        End If

        ' Action 11 changes the item stock of zone dat2's location. A positive dat4 adds dat4 of
        ' item dat3. Zero or a negative value removes |dat4| and then prunes entries left at zero
        ' or below.
        If dat1 = 11 Then
            'give items to city
            Dim locId As Integer
            Dim locNr As Integer
            listVar = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(seData, 123, 0, 0))

            locId = Val(game.Data.StringListObj(listVar).GetData(0, dat2, 6))
            If locId > 0 Then

                locNr = game.HandyFunctionsObj.GetLocationByID(locId)

                If dat4 > 0 Then
                    game.Data.LocObj(locNr).items.list.AddWeight(dat3, dat4, 0, 0, 0, 0, 0, True, False, False)
                Else
                    game.Data.LocObj(locNr).items.list.RemoveWeight(dat3, Math.Abs(dat4), 0, 0, 0, 0, 0, True, False, True)
                    game.Data.LocObj(locNr).items.list.removeWeight0orLower()
                End If
            End If
        End If

        ' Action 53 adds dat4 of item dat3 to the HQ assigned to zone dat2's location. It does
        ' nothing when the zone has no location or the location has no HQ.
        If dat1 = 53 Then
            'give items to HQ
            Dim locId As Integer
            Dim locNr As Integer
            Dim hqUnit As Integer

            listVar = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 123, 0, 0))

            locId = Val(game.Data.StringListObj(listVar).GetData(0, dat2, 6))
            If locId > 0 Then

                locNr = game.HandyFunctionsObj.GetLocationByID(locId)
                If locNr > -1 Then
                    hqUnit = game.Data.LocObj(locNr).HQ
                    If hqUnit > -1 Then
                        game.Data.UnitObj(hqUnit).items.list.AddWeight(dat3, dat4, 0, 0, 0, 0, 0, True, False, False)
                    End If
                End If
            End If
        End If

        ' Action 12 rescales the gift amount of the ware that ware list 253 maps dat2 to. It
        ' scales by dat3 percent and then adds dat4, so both parameters can be used in one call.
        If dat1 = 12 Then
            'add a certain amount to the add list of a ware
            Dim tempvar1 As Integer
            Dim tempvar2 As Integer
            Dim tempvar3 As Integer
            Dim wareId As Integer
            Dim amount As Integer

            tempvar1 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 252, 0, 0)) 'gift list
            tempvar3 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 253, 0, 0)) 'ware list
            tempvar2 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 254, 0, 0)) 'name list

            wareId = Val(game.Data.StringListObj(tempvar3).GetData(0, dat2, 1))

            If wareId > 0 Then
                amount = Val(game.Data.StringListObj(tempvar1).GetData(0, wareId, 1))

                If dat3 > 0 Then
                    ' For example, an amount of 200 with dat3 = 50 becomes 200 * 150 / 100 = 300.
                    ' With dat3 = -25 it becomes 200 + CInt(-50) = 150.
                    amount = (amount * (100 + dat3)) / 100
                ElseIf dat3 < 0 Then
                    amount = amount + CInt((amount * dat3) / 100)
                End If

                ' Both branches add dat4, so a negative dat4 subtracts. The result is then floored
                ' at 0; for example, 150 with dat4 = -200 stores 0.
                If dat4 > 0 Then
                    amount = amount + dat4
                Else
                    amount = amount + dat4
                End If

                If amount < 0 Then
                    amount = 0
                End If

                game.Data.StringListObj(tempvar1).SetData(0, wareId, 1, amount, False)
            End If
        End If

        If dat1 = 13 Then
            Helper_ChangeUnitToRebels(dat2, dat3, dat4)
        End If

        If dat1 = 14 Then
            'this action starts battles between enemy units
            Helper_StartBattles(dat2, dat3)
        End If

        If dat1 = 15 Then
            'this action spawns a neutral unit
            Helper_PlaceUnit(dat2, dat3, dat4, -1, 1, -1, -1, "")
        End If

        If dat1 = 16 Then
            'this action sets a specific kind of asset
            'asset, group, level
            ExecHardcoded_SetAssetInfo(dat2, dat3, dat4)
        End If

        If dat1 = 17 Then
            'increase level of an asset
            ExecHardcoded_AssetIncreaseLevel(dat2, dat3, -1, -1)
        End If

        If dat1 = 18 Then
            ExecHardcoded_addAsset(dat2, dat3)
        End If

        If dat1 = 19 Then
            ExecHardcoded_giveTech(dat2, dat3)
        End If

        If dat1 = 20 Then
            ExecHardcoded_GiveFeat(dat2, dat3)
        End If

        ' Action 21 removes up to dat4 spies. It first gathers, for each zone whose column 8
        ' equals dat3, the "spies" count in spy list 288 under the key dat2.
        If dat1 = 21 Then
            'this action reduces the number of spies in a zone
            'dat2=hexnr|dat3=target race|dat4=reduce amount
            Dim zoneNr As Integer
            Dim civId As Integer
            Dim spies As Integer
            Dim slot As Integer
            Dim value As Integer
            Dim spiesLost As Integer

            listVar = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(seData, 123, 0, 0))

            Dim spyListVar As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(seData, 288, 0, 0)) 'spylist

            Dim spyList As SimpleList
            spyList = New SimpleList
            For y As Integer = 0 To game.Data.StringListObj(listVar).Length
                zoneNr = Val(game.Data.StringListObj(listVar).Data(y, 0))
                civId = Val(game.Data.StringListObj(listVar).Data(y, 8))
                If civId = dat3 Then
                    ' The spy list is keyed by column 0 = dat2 and column 1 = zone, with the field
                    ' name in column 2 and the value in column 3.
                    spies = Val(game.Data.StringListObj(spyListVar).GetData3(0, dat2, 1, zoneNr, 2, "spies", 3))
                    If spies > 0 Then
                        spyList.Add(zoneNr, spies, 0, 0, 0, 0, 0, True, False)
                    End If
                End If
            Next
            spyList.ReverseSort()
            If spyList.Counter > -1 Then
                ' Each removal picks a zone weighted by its current spy count. That count is
                ' decremented both in the list and in the stored "spies" value, and the zone's
                ' "spiesLost" goes up by one. A zone brought to 0 cannot be picked again through
                ' the weight check.
                For y As Integer = 1 To dat4

                    slot = spyList.GetRandomSlotbasedOnWeightWithSeed(game.Data.Round * game.Data.Turn)
                    If slot > -1 Then
                        If spyList.Weight(slot) > 0 Then
                            spyList.Weight(slot) -= 1
                            value = spyList.Weight(slot)

                            game.Data.StringListObj(spyListVar).SetData3(0, dat2, 1, spyList.Id(slot), 2, "spies", 3, value, False)
                            spiesLost = Val(game.Data.StringListObj(spyListVar).GetData3(0, dat2, 1, spyList.Id(slot), 2, "spiesLost", 3))
                            spiesLost += 1

                            game.Data.StringListObj(spyListVar).SetData3(0, dat2, 1, spyList.Id(slot), 2, "spiesLost", 3, spiesLost, False)
                        End If
                    End If
                Next
            End If
        End If

        If dat1 = 22 Then
            Helper_MakePeace(dat2, dat3, True)
        End If

        ' Action 23 adds dat3 research points to regime ID dat2, floored at 0. For example, 10
        ' points with dat3 = -25 leaves 0.
        If dat1 = 23 Then
            'dat2=target regime|dat3=regime points
            Dim regimeNr As Integer
            regimeNr = game.HandyFunctionsObj.GetRegimeByID(dat2)
            If regimeNr > -1 Then
                game.Data.RegimeObj(regimeNr).ResPts += dat3
                If 0 > game.Data.RegimeObj(regimeNr).ResPts Then
                    game.Data.RegimeObj(regimeNr).ResPts = 0
                End If
            End If
        End If

        ' Action 24 places perk dat3 on one random hex of zone dat2. Only hexes that have an
        ' owning regime and a `Perk` value below 1 can be chosen.
        If dat1 = 24 Then
            'set hex perk
            'dat2=zone id|dat3=new value
            Dim zoneVar As Integer
            Dim perkVar As Integer
            Dim perkValue As Integer
            Dim perkListVar As Integer
            Dim modId As Integer
            Dim zoneValue As Integer
            Dim x As Integer
            Dim y As Integer

            Dim perkList As SimpleList

            zoneValue = 0

            zoneVar = game.Data.FindLibVar("Zones", "SE_Data")

            perkVar = game.Data.FindLibVar("Perk", "SE_Data")

            perkList = New SimpleList()

            For x = 0 To game.Data.MapObj(0).MapWidth
                For y = 0 To game.Data.MapObj(0).MapHeight
                    zoneValue = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(zoneVar)
                    If zoneValue = dat2 Then
                        If game.Data.MapObj(0).HexObj(x, y).Regime > -1 Then
                            perkValue = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(perkVar)
                            If perkValue < 1 Then
                                ' Each candidate gets a random weight of 10 to 99, and after the
                                ' descending sort slot 0 is the chosen hex. Its coordinates come
                                ' from Data1 and Data2.
                                perkList.Add((x * 1000) + y, DrawMod.RandyNumber.Next(10, 100), x, y, 0, 0, 0, True, False)
                            End If
                        End If
                    End If
                Next
            Next

            perkList.ReverseSortHighSpeed(False)

            If perkList.Weight(0) > 0 Then

                perkListVar = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(seData, 381, 0, 0)) 'perks
                game.Data.MapObj(0).HexObj(perkList.Data1(0), perkList.Data2(0)).SetHexLibVarValue(perkVar, dat3)

                ' Column 6 of perk list 381 gives a sprite ID. It fills the first of the three
                ' special sprite slots still at -1; when all three are used, no sprite is added.
                modId = Val(game.Data.StringListObj(perkListVar).GetData(0, dat3, 6))
                If modId > 0 Then

                    x = perkList.Data1(0)
                    y = perkList.Data2(0)
                    If game.Data.MapObj(0).HexObj(x, y).SpecialSprite = -1 Then
                        game.Data.MapObj(0).HexObj(x, y).SpecialSprite = modId
                    ElseIf game.Data.MapObj(0).HexObj(x, y).SpecialSprite2 = -1 Then
                        game.Data.MapObj(0).HexObj(x, y).SpecialSprite2 = modId
                    ElseIf game.Data.MapObj(0).HexObj(x, y).SpecialSprite3 = -1 Then
                        game.Data.MapObj(0).HexObj(x, y).SpecialSprite3 = modId
                    End If

                End If

                Dim quantity As Integer
                Dim perkHexVar As Integer
                Dim hexListVar As Integer
                Dim mtIdValue As Integer
                Dim newMtId As Integer
                Dim perkName As String

                hexListVar = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(seData, 382, 0, 0)) 'hexperk

                perkHexVar = game.Data.FindLibVar("hexname", seData)

                x = perkList.Data1(0)
                y = perkList.Data2(0)
                ' The hex's name entry in list 382 is checked. A new name row is made when the hex
                ' has none, or when the existing row's column 2 holds a value above 2.
                mtIdValue = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(perkHexVar)

                quantity = 0
                If mtIdValue > 0 Then
                    quantity = Val(game.Data.StringListObj(hexListVar).GetData(0, mtIdValue, 2))
                End If
                If mtIdValue < 1 Or quantity > 2 Then
                    ' The new row ID is one above the highest existing ID, or 1 when the list is
                    ' empty. For example, a highest ID of 17 gives 18. The row stores the perk's
                    ' name from column 1 and "2", and the hex is labelled with that name.
                    newMtId = game.Data.StringListObj(hexListVar).GetHighestValue(0, False)
                    If newMtId < 0 Then
                        newMtId = 0
                    End If
                    newMtId += 1
                    perkName = game.Data.StringListObj(perkListVar).GetData(0, dat3, 1)
                    game.Data.StringListObj(hexListVar).AddRowWithData(newMtId.ToString, perkName, "2", "0", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

                    x = perkList.Data1(0)
                    y = perkList.Data2(0)

                    game.Data.MapObj(0).HexObj(x, y).SetHexLibVarValue(perkHexVar, newMtId)
                    ExecSetSmallLabel(x, y, perkName, 10, "")

                End If

            End If
        End If

        ' Action 25 changes the level of ability dat3 on the troop with historical ID dat2.
        ' Ability levels are stored in historical variable 100 + ability ID, so ability 40 is
        ' variable 140.
        If dat1 = 25 Then
            'Set unit ability level
            'dat2=troopid|dat3=ability id|dat4=set to level

            Dim unitVar As Integer
            Dim abilityVar As Integer
            Dim abilityVar2 As Integer
            Dim modId As Integer
            Dim newVarValue As Integer

            unitVar = game.HandyFunctionsObj.GetHistoricalUnitByID(dat2)
            Dim localunit As Integer
            localunit = game.HandyFunctionsObj.GetUnitByHistorical(unitVar)

            abilityVar = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(seData, 402, 0, 0))

            ' Column 14 of ability list 402 names a linked ability, with fixed overrides for
            ' abilities 162 and 163. When dat4 is positive, the linked ability's variable is
            ' lowered by dat4, floored at 0, and only if it was above 0.
            abilityVar2 = Val(game.Data.StringListObj(abilityVar).GetData(0, dat3, 14))
            If dat3 = 162 Then
                abilityVar2 = 161
            End If
            If dat3 = 163 Then
                abilityVar2 = 162
            End If

            If abilityVar2 > 0 And dat4 > 0 Then
                abilityVar2 += 100
                newVarValue = game.Data.HistoricalUnitObj(unitVar).GiveHisVarValue(abilityVar2)
                If newVarValue > 0 Then
                    newVarValue -= dat4
                    If 0 > newVarValue Then
                        newVarValue = 0
                    End If
                    game.Data.HistoricalUnitObj(unitVar).SetHisVarValue(abilityVar2, newVarValue)
                End If
            End If

            modId = 100 + dat3
            ' A positive dat4 raises the level, first treating a negative stored value as 0. A
            ' negative dat4 lowers it only when the level is above 0, never going below 0. For
            ' example, 3 with dat4 = -5 becomes 0.
            If dat4 > 0 Then

                newVarValue = game.Data.HistoricalUnitObj(unitVar).GiveHisVarValue(modId)
                If newVarValue < 0 Then
                    newVarValue = 0
                End If
                newVarValue += dat4
                game.Data.HistoricalUnitObj(unitVar).SetHisVarValue(modId, newVarValue)
            ElseIf dat4 < 0 Then

                newVarValue = game.Data.HistoricalUnitObj(unitVar).GiveHisVarValue(modId)
                If newVarValue > 0 Then
                    newVarValue += dat4
                    If newVarValue < 0 Then
                        newVarValue = 0
                    End If
                    game.Data.HistoricalUnitObj(unitVar).SetHisVarValue(modId, newVarValue)
                End If
            End If

        End If

        ' Action 26 resolves historical ID dat2 to its unit on the map and applies dat3 experience
        ' to it.
        If dat1 = 26 Then
            'increase XP of a unit
            'dat2=datahis|dat3=xp value

            Dim unitVar As Integer

            unitVar = game.HandyFunctionsObj.GetHistoricalUnitByID(dat2)
            Dim localunit As Integer
            localunit = game.HandyFunctionsObj.GetUnitByHistorical(unitVar)

            ExecUnitXpModifier2(game, localunit, dat3, -1, -1, "")
        End If

        ' Action 58 resolves the unit the same way as action 26 and applies a dat3 morale change
        ' through the HQ-specific modifier.
        If dat1 = 58 Then
            'increase morale of a hq unit
            'dat2=datahis|dat3=morale

            Dim unitVar As Integer

            unitVar = game.HandyFunctionsObj.GetHistoricalUnitByID(dat2)
            Dim localunit As Integer
            localunit = game.HandyFunctionsObj.GetUnitByHistorical(unitVar)

            ExecUnitMorModifierHQ(game, localunit, dat3, -1, -1, "")

        End If

        If dat1 = 59 Then
            republicaObj.CompuUnplugEvent(game.Data.RegimeObj(game.Data.Turn).id, False, True)
        End If

        ' Action 60 changes the happiness stored in column 20 of list 196 by dat3 percent. It
        ' applies to rows whose column 5 equals the current regime's ID and whose hex has a row in
        ' list 376 with type dat2.
        If dat1 = 60 Then
            'changes the happiness of the pops of your regime that have a given type
            Dim peopleArray As Integer
            Dim popArray As Integer
            Dim peopleVar As Integer
            Dim hexNr As Integer
            Dim value As Integer
            Dim change As Integer

            peopleArray = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 196, 0, 0))
            popArray = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 376, 0, 0))

            For n As Integer = 0 To game.Data.StringListObj(peopleArray).Length
                If CInt(Val(game.Data.StringListObj(peopleArray).Data(n, 5))) = game.Data.RegimeObj(game.Data.Turn).id Then
                    hexNr = Val(game.Data.StringListObj(peopleArray).Data(n, 0)) 'hexnum

                    peopleVar = game.Data.StringListObj(popArray).FindRow2(0, hexNr, 1, dat2)
                    If peopleVar > -1 Then

                        value = Val(game.Data.StringListObj(peopleArray).Data(n, 20))

                        ' A negative dat3 removes that percentage of the current value; for
                        ' example, 60 with dat3 = -25 removes 15 to leave 45. A positive dat3 adds
                        ' `Helper_GetInversePercentage` of the value, capped at 100.
                        If dat3 < 0 Then
                            change = value * Math.Abs(dat3) / 100
                            value -= change
                            If value < 0 Then
                                value = 0
                            End If
                        Else
                            change = Helper_GetInversePercentage(value, dat3, 100)
                            value += change
                            If value > 100 Then
                                value = 100
                            End If
                        End If
                        game.Data.StringListObj(peopleArray).Data(n, 20) = value.ToString
                    End If
                End If
            Next
        End If

        ' Action 27 grants up to dat4 distinct artifacts for hex dat2. They are drawn from list
        ' 277 rows whose column 11 is 10 and whose rarity in column 9 passes the dat3 filter.
        If dat1 = 27 Then
            ' give unique items (artifacts)
            ' dat2=hexnr|dat3=max rarity|dat4=amount

            localTempText = ""
            Dim uniqueList As Integer
            Dim collectedList As Integer
            Dim riskValue As Integer
            Dim maxRarity As Integer
            Dim rarity As Integer
            Dim itemId As Integer
            Dim foundCount As Integer
            Dim collected As Integer
            Dim itemName As String

            uniqueList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(seData, 277, 0, 0)) 'unique neutral items scroll
            collectedList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(seData, 276, 0, 0))
            Dim lootList As SimpleList
            lootList = New SimpleList
            maxRarity = dat3
            For q As Integer = 0 To game.Data.StringListObj(uniqueList).Length
                riskValue = Val(game.Data.StringListObj(uniqueList).Data(q, 11))

                If riskValue = 10 Then
                    itemId = Val(game.Data.StringListObj(uniqueList).Data(q, 0))
                    rarity = Val(game.Data.StringListObj(uniqueList).Data(q, 9))

                    ' With `And` binding first, maxRarity 0 or below accepts any rarity. 1 accepts
                    ' rarity 1 to 2, 2 accepts 2 or 3, 3 accepts 3 and up, and 4 accepts only 4.
                    ' Every accepted item gets the same weight, 10.
                    If maxRarity <= 0 Or (maxRarity = 1 And rarity <= 2 Or maxRarity = 2 And (rarity = 2 Or rarity = 3) Or maxRarity = 3 And rarity >= 3 Or maxRarity = 4 And rarity = 4) Then
                        lootList.Add(itemId, 10, 0, 0, 0, 0, 0, True, False)
                    End If
                End If
            Next

            foundCount = 0
            ' Each draw bumps the item's collected count in list 276 for hex dat2 and removes the
            ' item from the pool, so one call never grants the same artifact twice. Drawing stops
            ' at dat4 items or when the pool runs out.
            Do While foundCount < dat4 And lootList.Counter > -1
                itemId = -1
                If lootList.Counter > -1 Then
                    itemId = lootList.GetRandomIdbasedOnWeightWithSeed(game.Data.Turn * 500 + CInt(game.Data.GameID / (1 + game.Data.Round)))
                End If
                If itemId > 0 Then
                    itemName = game.Data.StringListObj(uniqueList).GetData(0, itemId, 1)
                    collected = Val(game.Data.StringListObj(collectedList).GetData2(0, dat2, 1, itemId, 2))
                    collected += 1
                    game.Data.StringListObj(collectedList).SetData2(0, dat2, 1, itemId, 2, collected, True)
                    lootList.Remove(itemId)
                    foundCount += 1
                    ' The names are joined into `localTempText`. With dat4 = 3 the result is "A, B
                    ' and C"; with dat4 = 2 it is "A and B". If the pool runs out before dat4 is
                    ' reached, the last separator is a comma.
                    If foundCount > 1 And foundCount < dat4 Then
                        localTempText &= ", "
                    End If
                    If foundCount > 1 And foundCount = dat4 Then
                        localTempText &= " and "
                    End If
                    localTempText &= itemName
                End If
            Loop
            ' Action cards are rebuilt only when something was found. Otherwise the text becomes
            ' "no artifacts".
            If foundCount > 0 Then
                ExecMakeGiveActionCards(True)
            Else
                localTempText = "no artifacts"
            End If

        End If

        If dat1 = 28 Then
            'resource discovery
            ExecHardcoded_giveDiscoveryTech(dat2, dat3)
        End If

        ' Action 29 applies the same percentage rule as action 60 to list 196 rows. It uses rows
        ' whose column 5 equals dat2 and whose column 6 equals dat3; a dat3 of 0 or below matches
        ' every value of column 6. The change is dat4 percent, bounded to 0..100.
        If dat1 = 29 Then
            'this action changes the happiness of a specific pop in a zone
            'dat2=type|dat3=hexnr|dat4=value

            Dim peopleArray As Integer
            Dim typeID As Integer
            Dim hexNr As Integer
            Dim hexnr2 As Integer
            Dim value As Integer
            Dim change As Integer

            peopleArray = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(seData, 196, 0, 0))

            For n As Integer = 0 To game.Data.StringListObj(peopleArray).Length
                typeID = Val(game.Data.StringListObj(peopleArray).Data(n, 5))
                If typeID = dat2 Then
                    hexNr = Val(game.Data.StringListObj(peopleArray).Data(n, 0))
                    hexnr2 = Val(game.Data.StringListObj(peopleArray).Data(n, 6))
                    If hexnr2 = dat3 Or dat3 <= 0 Then
                        value = Val(game.Data.StringListObj(peopleArray).Data(n, 20))

                        If dat4 < 0 Then
                            change = value * Math.Abs(dat4) / 100
                            value -= change
                            If value < 0 Then
                                value = 0
                            End If
                        Else
                            change = Helper_GetInversePercentage(value, dat4, 100)
                            value += change
                            If value > 100 Then
                                value = 100
                            End If
                        End If
                        game.Data.StringListObj(peopleArray).Data(n, 20) = value.ToString

                    End If
                End If
            Next
        End If

        ' Action 37 applies the same percentage rule, with dat3 as the percentage, to every list
        ' 196 row whose column 0 equals dat2.
        If dat1 = 37 Then
            'this action changes the happiness of the pops in a zone
            'dat2=hexnr|dat3=value
            Dim peopleArray As Integer
            Dim hexNr As Integer
            Dim value As Integer
            Dim change As Integer

            peopleArray = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(seData, 196, 0, 0))

            For n As Integer = 0 To game.Data.StringListObj(peopleArray).Length
                hexNr = Val(game.Data.StringListObj(peopleArray).Data(n, 0))
                If hexNr = dat2 Then
                    value = Val(game.Data.StringListObj(peopleArray).Data(n, 20))

                    If dat3 < 0 Then
                        change = value * Math.Abs(dat3) / 100
                        value -= change
                        If value < 0 Then
                            value = 0
                        End If
                    Else
                        change = Helper_GetInversePercentage(value, dat3, 100)
                        value += change
                        If value > 100 Then
                            value = 100
                        End If
                    End If
                    game.Data.StringListObj(peopleArray).Data(n, 20) = value.ToString
                End If
            Next

        End If

        ' Action 30 selects rows the same way as action 29 but adds dat4 straight to column 17,
        ' with no percentage and no bounds.
        If dat1 = 30 Then
            'this action changes how much a pop loves the regime when it is in a specific hex nr
            'dat2=type|dat3=hexnr|dat4=value
            Dim peopleArray As Integer
            Dim typeID As Integer
            Dim hexNr As Integer
            Dim hexnr2 As Integer
            Dim value As Integer

            peopleArray = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(seData, 196, 0, 0))

            For n As Integer = 0 To game.Data.StringListObj(peopleArray).Length
                typeID = Val(game.Data.StringListObj(peopleArray).Data(n, 5))
                If typeID = dat2 Then
                    hexNr = Val(game.Data.StringListObj(peopleArray).Data(n, 0))
                    hexnr2 = Val(game.Data.StringListObj(peopleArray).Data(n, 6))
                    If hexnr2 = dat3 Or dat3 <= 0 Then
                        value = Val(game.Data.StringListObj(peopleArray).Data(n, 17))

                        value += dat4

                        game.Data.StringListObj(peopleArray).Data(n, 17) = value.ToString
                    End If

                End If
            Next

        End If

        If dat1 = 31 Then
            ExecHardcoded_AssetDecreaseLevel(dat2, dat3, dat4, -1, -1, -1)
        End If

        ' Action 33 appends a row to list 276 with dat3 in column 0, dat2 in column 1 and 1 in
        ' column 2. This matches the hex, item, count layout that action 27 reads. It does not
        ' check for an existing row.
        If dat1 = 33 Then
            'add variable to scrolllist
            Dim collectedList As Integer

            collectedList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(seData, 276, 0, 0))

            game.Data.StringListObj(collectedList).AddRowWithData(dat3.ToString, dat2.ToString, (1).ToString)

            ExecMakeGiveActionCards(True)
        End If

        ' Action 35 sets the relation between regime slots dat2 and dat3 to 1 in both directions.
        ' These are array indices, not IDs. When either regime's column 1 in list 143 is 2, the
        ' "dipClear" flag is also set to 1 both ways in list 275.
        If dat1 = 35 Then
            'dat2=regime to set relation to other regime|dat3=other regime
            Dim regimeList As Integer
            Dim relationList As Integer
            Dim civ1 As Integer
            Dim civ2 As Integer

            regimeList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(seData, 143, 0, 0))
            relationList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(seData, 275, 0, 0))

            civ1 = Val(game.Data.StringListObj(regimeList).GetData(0, game.Data.RegimeObj(dat2).id, 1))
            civ2 = Val(game.Data.StringListObj(regimeList).GetData(0, game.Data.RegimeObj(dat3).id, 1))

            If civ1 = 2 Or civ2 = 2 Then
                game.Data.StringListObj(relationList).SetData3(0, game.Data.RegimeObj(dat2).id, 1, game.Data.RegimeObj(dat3).id, 2, "dipClear", 3, 1, True)
                game.Data.StringListObj(relationList).SetData3(0, game.Data.RegimeObj(dat3).id, 1, game.Data.RegimeObj(dat2).id, 2, "dipClear", 3, 1, True)
            End If

            game.Data.RegimeObj(dat2).RegimeRel(dat3) = 1
            game.Data.RegimeObj(dat3).RegimeRel(dat2) = 1

        End If

        ' Action 38 keeps at most one row per zone and regime pair in list 388. A dat4 of 1
        ' removes an existing pair; any other value adds the pair only when it is missing.
        If dat1 = 38 Then
            'this action joins a zone into the regime group|dat2=hexnr|dat3=toregime|dat4=1 to remove
            Dim joinList As Integer
            Dim rowNr As Integer

            joinList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(seData, 388, 0, 0))

            rowNr = game.Data.StringListObj(joinList).FindRow2(0, dat2, 1, dat3)

            If dat4 = 1 Then
                If rowNr > -1 Then
                    game.Data.StringListObj(joinList).RemoveRow(rowNr)
                End If
            Else
                If rowNr < 0 Then
                    game.Data.StringListObj(joinList).AddRowWithData(dat2.ToString, dat3.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                End If
            End If

        End If

        If dat1 = 39 Then
            'corporation
            HardcodedLogic_Corporate(dat2)
        End If

        If dat1 = 40 Then
            'cult
            HardcodedLogic_Cult(dat2)
        End If

        If dat1 = 41 Then
            'dat2=hisID
            Helper_RemoveAllTraceOfLeader(dat2)
        End If

        If dat1 = 42 Then
            Helper_UnitFightsVariable(dat2, dat3, dat4, 0, -1, 1.0F)
        End If

        ' Action 55 is handled here only when dat2 is 1.
        If dat1 = 55 AndAlso dat2 = 1 Then
            'resources
            Helper_ResourceRumours(dat3, dat4, dataValue, 0, -1)
        End If

        ' Action 45 resets the advisor whose list 196 row has column 0 equal to dat2. The regime
        ' is taken from column 5 before that column is cleared, falling back to the current regime
        ' when it is below 1.
        If dat1 = 45 Then
            'advisors
            'reset
            Dim peopleArray As Integer
            Dim rowNr As Integer
            Dim leaderId As Integer
            Dim leaderRow As Integer
            Dim regimeId As Integer

            peopleArray = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(seData, 196, 0, 0))

            rowNr = game.Data.StringListObj(peopleArray).FindRow(0, dat2)

            If rowNr > -1 Then

                leaderId = dat2
                leaderRow = rowNr

                regimeId = Val(game.Data.StringListObj(peopleArray).Data(leaderRow, 5))

                If regimeId < 1 Then
                    regimeId = game.Data.RegimeObj(game.Data.Turn).id
                End If

                game.EventRelatedObj.HelperResetAdvisorFor(leaderId, False, regimeId)

                ' Columns 5 to 7 are cleared. Column 25 records the current round and column 26
                ' records the former regime, and only after that are the remaining traces removed.
                game.Data.StringListObj(peopleArray).Data(leaderRow, 5) = (0).ToString
                game.Data.StringListObj(peopleArray).Data(leaderRow, 6) = (0).ToString
                game.Data.StringListObj(peopleArray).Data(leaderRow, 7) = (0).ToString

                game.Data.StringListObj(peopleArray).Data(leaderRow, 25) = game.Data.Round.ToString
                game.Data.StringListObj(peopleArray).Data(leaderRow, 26) = regimeId.ToString

                game.EventRelatedObj.Helper_RemoveAllTraceOfLeader(leaderId)
            End If

        End If

        ' Action 46 strips historical variables 21 to 41 from the troop with historical ID dat2.
        ' When that troop is an HQ, the same is done to every non-HQ unit under it. Clearing
        ' variable 28 also resets the unit's `SODefendPercent` to 50.
        If dat1 = 46 Then
            'remove dragon/spirit/halfdragon status from troop
            'dat2=troopid
            Dim historicalNr As Integer
            Dim unitNr As Integer

            historicalNr = game.HandyFunctionsObj.GetHistoricalUnitByID(dat2)

            If historicalNr > -1 Then

                unitNr = game.HandyFunctionsObj.GetUnitByHistorical(historicalNr)

                If unitNr > -1 Then

                    For varNr As Integer = 21 To 41
                        ExecRemoveHisVar(dat2, varNr, 0, 0, "")
                        If varNr = 28 Then
                            game.Data.UnitObj(unitNr).SODefendPercent = 50
                        End If
                    Next

                    If game.Data.UnitObj(unitNr).IsHQ Then
                        For subUnit As Integer = 0 To game.Data.UnitCounter
                            If game.Data.UnitObj(subUnit).IsHQ = False Then
                                If game.Data.UnitObj(subUnit).HQ = unitNr And game.Data.UnitObj(subUnit).Historical > -1 And game.Data.UnitObj(subUnit).PreDef = -1 Then
                                    For varNr As Integer = 21 To 41
                                        ExecRemoveHisVar(game.Data.HistoricalUnitObj(game.Data.UnitObj(subUnit).Historical).ID, varNr, 0, 0, "")
                                        If varNr = 28 Then
                                            game.Data.UnitObj(subUnit).SODefendPercent = 50
                                        End If
                                    Next
                                End If
                            End If
                        Next
                    End If

                End If

            End If

        End If

        ' Action 47 calls the same helper as action 2, but with the last argument true instead of
        ' false.
        If dat1 = 47 Then
            'makes a regime declare war on another
            Helper_DeclareWar(dat2, dat3, True, True)
        End If

        ' Action 48 passes dat3 in the fourth argument slot of the asset helper, whereas action 31
        ' passes it in the second.
        If dat1 = 48 Then
            'remove asset happens to other regime
            ExecHardcoded_AssetDecreaseLevel(dat2, -1, dat4, dat3, -1, -1)
        End If

        If dat1 = 49 Then
            'dat2=hexnr
            Helper_ZoneKeyToFreeFolk(dat2)
        End If

        ' Action 50 shifts the value in list 199 for the row keyed by dat2 and dat3 by dat4. The
        ' result is floored at 0. Above 99, it is capped at 99 unless the previous value was
        ' already higher, in which case the previous value is kept: 95 + 10 stores 99, while 120 +
        ' 5 keeps 120.
        If dat1 = 50 Then
            'opinion change based on a specific cultural aspect
            Dim culVar As Integer
            Dim relationValue As Integer
            Dim accountedFor As Integer

            culVar = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(seData, 199, 0, 0))

            accountedFor = Val(game.Data.StringListObj(culVar).GetData2(0, dat2, 1, dat3, 2))
            relationValue = accountedFor

            relationValue += dat4
            If relationValue < 0 Then
                relationValue = 0
            End If
            If relationValue > 99 Then
                relationValue = Math.Max(99, accountedFor)
            End If

            game.Data.StringListObj(culVar).SetData2(0, dat2, 1, dat3, 2, relationValue, True)

        End If

        If dat1 = 51 Then
            'dat2=auction id
            Helper_MTH_AuctionStart(dat2, dat3)
        End If

        If dat1 = 52 Then
            Helper_Found_MTH(dat2, dat3)
        End If

        If dat1 = 54 Then
            Helper_Split_MTH(dat2, dat3)
        End If

        ' This second code 57 block runs after the unit-spawning block above, and only when
        ' politics are enabled.
        If dat1 = 57 AndAlso game.EventRelatedObj.Helper_PolticsEnabled() = True Then
            republicaObj.CheckRepublicaCard_Execute(game.Data.Turn, dat2, dat3, False, False, False, False)
        End If

        ' The choice and decision keys are written before the relieve procedure starts, so it
        ' reads them as already set.
        If dat1 = 61 Then
            'this one forces a relieve in spite of previous option
            'dat2=choice number
            SetUDSKey("CHOICE", dat2)
            SetUDSKey("DECISION", 3)
            game.EventRelatedObj.Hardcoded_Gui_Relieve_Commence(1)
        End If

        ' Action 62 removes dat4 troops from the leader unit with historical ID dat2 and from all
        ' units whose HQ is that leader, limited to units of regime ID dat3. It uses the same
        ' power-weighted loop as actions 7 and 32.
        If dat1 = 62 Then
            'kill units
            'dat2=datahis|dat3=target race|dat4=number of removals
            Dim historicalNr As Integer
            Dim unitNr As Integer
            Dim newRegime As Integer
            Dim counter As Integer
            Dim newPower As Integer
            Dim unitObj As SimpleList
            Dim leaderUnit As Integer

            newRegime = game.HandyFunctionsObj.GetRegimeByID(dat3)
            historicalNr = game.HandyFunctionsObj.GetHistoricalUnitByID(dat2)

            leaderUnit = game.HandyFunctionsObj.GetUnitByHistorical(historicalNr)

            unitObj = New SimpleList
            For x1 As Integer = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(x1).PreDef = -1 And game.Data.UnitObj(x1).Regime = newRegime Then
                    If game.Data.UnitObj(x1).HQ = leaderUnit Or x1 = leaderUnit Then
                        unitNr = x1
                        newPower = game.HandyFunctionsObj.GetPower(unitNr, newRegime, False, False, True, -1, False, True)
                        counter += newPower
                        unitObj.Add(unitNr, newPower, 0, 0, 0, 0, 0, True, False)

                    End If
                End If
            Next

            Do While dat4 > 0
                unitObj.ReverseSort()
                If unitObj.Counter > -1 Then
                    If unitObj.Weight(0) > 0 Then
                        game.HandyFunctionsObj.RemoveTroopsRandom(unitObj.Id(0), 1)
                        dat4 -= 1
                    Else
                        dat4 -= 1
                    End If
                Else
                    dat4 -= 1
                End If
            Loop
        End If

        ' Action 63 scales regime dat2's relation with every regime from index 3 upwards to dat3
        ' percent. It applies only where dat2 has a positive "recon" value toward that regime.
        If dat1 = 63 Then
            'addprejudice
            'dat2=regime id|dat3=relation percentage|dat4=aiHatred
            Dim regimeList As Integer
            Dim extraList As Integer
            Dim relationList As Integer
            Dim regimeId As Integer
            Dim value As Integer
            Dim hatred As Integer

            regimeList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(seData, 143, 0, 0))

            extraList = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(seData, 210, 0, 0))

            relationList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(seData, 275, 0, 0))

            For i1 As Integer = 3 To game.Data.RegimeCounter

                regimeId = game.Data.RegimeObj(i1).id
                value = Val(game.Data.StringListObj(relationList).GetData3(0, dat2, 1, regimeId, 2, "recon", 3))

                If value > 0 Then

                    value = Val(game.Data.StringListObj(relationList).GetData3(0, dat2, 1, regimeId, 2, "relation", 3))
                    ' For example, a relation of 80 with dat3 = 50 becomes 40. The same value is
                    ' written in both directions.
                    value = value * dat3 / 100

                    game.Data.StringListObj(relationList).SetData3(0, dat2, 1, regimeId, 2, "relation", 3, value, True)
                    game.Data.StringListObj(relationList).SetData3(0, regimeId, 1, dat2, 2, "relation", 3, value, True)

                    ' For AI regimes, "aiHatred" rises by dat4, but only on the dat2-to-regime
                    ' entry, not the reverse.
                    If game.Data.RegimeObj(i1).AI = True Then
                        hatred = Val(game.Data.StringListObj(relationList).GetData3(0, dat2, 1, regimeId, 2, "aiHatred", 3))
                        hatred += dat4
                        game.Data.StringListObj(relationList).SetData3(0, dat2, 1, regimeId, 2, "aiHatred", 3, hatred, True)
                    End If

                End If
            Next

        End If

        ' Action 64 adds dat3 to column 2 of the row for dat2 in list 289.
        If dat1 = 64 Then
            Dim varListNum As Integer
            Dim value As Integer

            varListNum = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(seData, 289, 0, 0)) 'gods

            value = Val(game.Data.StringListObj(varListNum).GetData(0, dat2, 2))

            value += dat3

            game.Data.StringListObj(varListNum).SetData(0, dat2, 2, value, True)

        End If

        ' Action 65 hides the list 196 row for zone dat2 in the vilayet at zone dat3. It requires
        ' both that row and a list 123 row for dat3 to exist.
        If dat1 = 65 Then
            'this action hides a zone in a vilayet and returns the zone that was hidden there before
            'dat2=zone to hide|dat3=vilayet hexnr|dat4=percentage lost by the returned zone
            Dim peopleArray As Integer
            Dim zoneList As Integer
            Dim zoneRow As Integer
            Dim vilayRow As Integer
            Dim oldZone As Integer
            Dim removedZone As Integer
            Dim removedVilay As Integer
            Dim oldRow As Integer
            Dim vilayRowCopy As Integer
            Dim regimeId As Integer
            Dim value As Integer
            Dim newRow As Integer

            peopleArray = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(seData, 196, 0, 0))

            zoneList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(seData, 123, 0, 0))

            zoneRow = game.Data.StringListObj(peopleArray).FindRow(0, dat2)
            vilayRow = game.Data.StringListObj(zoneList).FindRow(0, dat3)

            If zoneRow > -1 And vilayRow > -1 Then
                ' This finds the zone already hidden at dat3: the row whose column 6 is 10 and
                ' whose column 7 is dat3, with its column 0 read back. That zone is released with
                ' column 6 = 1 and column 7 = 0, unless it is dat2 itself.
                oldZone = Val(game.Data.StringListObj(peopleArray).GetData2(6, 10, 7, dat3, 0))
                If oldZone > 0 And oldZone <> dat2 Then
                    removedZone = oldZone
                    removedVilay = dat3
                    oldRow = game.Data.StringListObj(peopleArray).FindRow(0, oldZone)
                    vilayRowCopy = vilayRow
                    regimeId = Val(game.Data.StringListObj(peopleArray).Data(oldRow, 5)) 'regime
                    If regimeId < 1 Then
                        regimeId = game.Data.RegimeObj(game.Data.Turn).id
                    End If

                    game.Data.StringListObj(peopleArray).Data(oldRow, 6) = (1).ToString
                    game.Data.StringListObj(peopleArray).Data(oldRow, 7) = (0).ToString
                    ' The released zone loses dat4 percent of column 20; for example, 80 with dat4
                    ' = 25 becomes 60.
                    If dat4 > 0 Then
                        value = Val(game.Data.StringListObj(peopleArray).Data(oldRow, 20))
                        value -= CInt((value * dat4) / 100)
                        If value < 0 Then
                            value = 0
                        End If
                        game.Data.StringListObj(peopleArray).Data(oldRow, 20) = value.ToString
                    End If
                End If
                newRow = game.Data.StringListObj(peopleArray).FindRow(0, dat2)

                ' Column 6 = 10 marks the row as hidden, and column 7 records the vilayet's zone
                ' number. These are the same two fields read when looking for the previously
                ' hidden zone.
                game.Data.StringListObj(peopleArray).Data(newRow, 6) = (10).ToString 'Now hidden in vilay
                game.Data.StringListObj(peopleArray).Data(newRow, 7) = dat3.ToString 'Now in vilay hexnr
            End If

        End If

    End Sub


End Class
