' Scores how well a lifeform fits its surroundings and rebuilds the climate data of map 0.
' Helper_GetExtraNicheCodeForLifeform, Helper_MinimalToGoodMod and Helper_TemperaturePercentage
' turn string-list rows and raw numbers into a code or a 0–100 percentage.
' Helper_SetRainAndTemperature blends the seasonal rain and temperature hex lib vars into the
' static "Rain", "Temperature" and "snow" lib vars. It then writes per-zone averages of those
' static values back into a string list, so the per-hex writes must come before the zone pass that
' reads them. The two Exec subs scale experience or morale of the subformations in one unit, or in
' an HQ and the units under it.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Scans every row of tslotlifeformprops whose column 0 equals tlifeformid and returns the
    ''' largest column-12 value found in tslotprops for that row's column-1 type. The function
    ''' starts at its default of 0, so no match, or only codes of 0 or below, returns 0.
    ''' </summary>
    Function Helper_GetExtraNicheCodeForLifeform(ByVal tlifeformid As Integer, ByVal tslotlifeformprops As Integer, ByVal tslotprops As Integer) As Integer
        Dim a As Integer
        For a = 0 To game.Data.StringListObj(tslotlifeformprops).Length
            If CInt(Val(game.Data.StringListObj(tslotlifeformprops).Data(a, 0))) = tlifeformid Then
                If CInt(Val(game.Data.StringListObj(tslotlifeformprops).Data(a, 0))) = tlifeformid Then
                    Dim tlifeformType As Integer = CInt(Val(game.Data.StringListObj(tslotlifeformprops).Data(a, 1)))

                    'should have code for lifeform here
                    Dim tCode As Integer = CInt(Val(game.Data.StringListObj(tslotprops).GetData(0, tlifeformType, 12)))
                    ' Keeps the running maximum, so a lifeform listed with several types gets the
                    ' highest code among them.
                    If tCode > Helper_GetExtraNicheCodeForLifeform Then
                        Helper_GetExtraNicheCodeForLifeform = tCode
                    End If
                End If
            End If
        Next
    End Function

    ''' <summary>
    ''' Maps ourValue onto 0–100 by where it lies between minValue (0%) and goodValue (100%). Either
    ''' direction works: a higher goodValue rewards larger values and a lower one rewards smaller
    ''' values. When the two are equal, the result is always 100.
    ''' </summary>
    Function Helper_MinimalToGoodMod(ByVal minValue As Integer, ByVal goodValue As Integer, ByVal ourValue As Integer) As Integer
        Dim posGed As Integer
        Dim maxGed As Integer
        Dim posGedPercent As Integer

        ' Rising scale: at or below minValue gives 0, at or above goodValue gives 100, and values
        ' in between are linear. For example, min 10, good 30, ours 20 gives posGed 10 and maxGed
        ' 20, so 50.
        If goodValue > minValue Then
            If ourValue <= minValue Then
                Helper_MinimalToGoodMod = 0
                Exit Function
            End If
            If ourValue < goodValue Then
                'value between
                posGed = ourValue - minValue
                maxGed = goodValue - minValue
                ' The division is Double, and CInt rounds half to even, so 12.5 becomes 12.
                posGedPercent = CInt(100 * posGed / maxGed)
                Helper_MinimalToGoodMod = posGedPercent
            Else
                Helper_MinimalToGoodMod = 100
            End If
            Exit Function
        Else
            ' Falling scale, where smaller is better. Adding the same 1000000 to all three values
            ' leaves every difference below unchanged.
            If minValue > goodValue Then
                'diffrent approach
                minValue = minValue + 1000000
                goodValue = goodValue + 1000000
                ourValue = ourValue + 1000000

                ' At or above minValue scores 0, and at or below goodValue scores 100.
                If ourValue >= minValue Then
                    Helper_MinimalToGoodMod = 0
                    Exit Function
                End If
                If ourValue > goodValue Then
                    'value between
                    posGed = minValue - goodValue
                    maxGed = minValue - ourValue
                    ' The expression reduces to 100 * maxGed / posGed. For example, min 30, good
                    ' 10, ours 20 gives posGed 20 and maxGed 10, so 50.
                    posGedPercent = CInt(100 * (posGed - (posGed - maxGed)) / posGed)
                    Helper_MinimalToGoodMod = posGedPercent
                Else
                    Helper_MinimalToGoodMod = 100
                End If
                Exit Function
            End If

        End If
        Helper_MinimalToGoodMod = 100
        Exit Function
    End Function

    ''' <summary>
    ''' Returns the share, 0–100, of the observed season temperature range that lies inside
    ''' minTemp..maxTemp. Each part of the range below minTemp or above maxTemp is subtracted as a
    ''' percentage.
    ''' </summary>
    Function Helper_TemperaturePercentage(ByVal slotSeasons As Integer, ByVal minTemp As Integer, ByVal maxTemp As Integer) As Integer
        Dim i As Integer
        Dim lowest As Integer = 9999
        Dim highest As Integer = -9999
        ' All three locals read column 4 of each row, so lowest and highest end up as the smallest
        ' and largest column-4 value across rows 0 to Length.
        For i = 0 To game.Data.StringListObj(slotSeasons).Length
            Dim msnsTempSpring As Integer = CInt(Val(game.Data.StringListObj(slotSeasons).Data(i, 4)))
            Dim msnsTempWinter As Integer = CInt(Val(game.Data.StringListObj(slotSeasons).Data(i, 4)))
            Dim msnsTempSummer As Integer = CInt(Val(game.Data.StringListObj(slotSeasons).Data(i, 4)))
            If msnsTempSpring > highest Then
                highest = msnsTempSpring
            End If
            If msnsTempSpring < lowest Then
                lowest = msnsTempSpring
            End If
            If msnsTempWinter > highest Then
                highest = msnsTempWinter
            End If
            If msnsTempWinter < lowest Then
                lowest = msnsTempWinter
            End If
            If msnsTempSummer > highest Then
                highest = msnsTempSummer
            End If
            If msnsTempSummer < lowest Then
                lowest = msnsTempSummer
            End If

        Next


        ' Widening by one on each side makes the divisor highest - lowest at least 2 whenever a
        ' row was read, even if all rows are equal.
        lowest = lowest - 1
        highest = highest + 1

        Dim tcoldMaliciousPercentage As Integer = 0
        Dim thotMaliciousPercentage As Integer = 0
        '9999 highest value min; -9999 lowest value min

        If lowest < minTemp Then
            'coldMalus
            tcoldMaliciousPercentage = CInt(100 * Math.Max(0, Math.Abs(minTemp - lowest)) / (highest - lowest))
        End If

        ' Example: temperatures 0..20 widen to -1..21, a range of 22. With minTemp 5, cold is
        ' 100*6/22, which rounds to 27. With maxTemp 15, hot is also 27. The result is 100 - 54 =
        ' 46.
        If highest > maxTemp Then
            thotMaliciousPercentage = CInt(100 * Math.Max(0, Math.Abs(highest - maxTemp)) / (highest - lowest))
        End If


        Dim tTempPercent As Integer
        ' Clamped because the cold and hot parts together can exceed 100 when the limits leave
        ' little or no overlap with the range.
        tTempPercent = 100 - (tcoldMaliciousPercentage + thotMaliciousPercentage)
        If 0 > tTempPercent Then
            tTempPercent = 0
        End If
        If tTempPercent > 100 Then
            tTempPercent = 100
        End If

        Helper_TemperaturePercentage = tTempPercent
    End Function

    ''' <summary>
    ''' Rebuilds the static rain, temperature and snow hex lib vars of map 0 from the seasonal rain
    ''' and temperature lib vars. Then it stores the average temperature and rain of each zone in
    ''' columns 12 and 13 of the rain/temperature string list.
    ''' </summary>
    Sub Helper_SetRainAndTemperature()
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim stringlistRainTemp As Integer
        Dim datastring As String
        Dim datastring_Rand As String
        Dim slotRainTemp As Integer = -1
        Dim tvalue As Integer
        Dim ttvalue As Integer
        Dim wIsSea As Integer = 0
        datastring = "SE_Data"
        datastring_Rand = "SE_Random"

        ' The string lists are resolved by ID through CheckStringlistID under the "SE_Data" or
        ' "SE_Random" library names. The returned slots index game.Data.StringListObj.
        stringlistRainTemp = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 123, 0, 0))
        Dim slotUserSettings As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 156, 0, 0))

        stringlistRainTemp = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 123, 0, 0))
        Dim slotLifeforms As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring_Rand, 91, 0, 0))

        Dim slotSpecies As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datastring, 242, 0, 0))

        Dim maxpSpeciesID As Integer
        ' Selects which row of the lifeform list supplies the seasonal weights read below.
        maxpSpeciesID = CInt(Val(game.Data.StringListObj(slotUserSettings).GetData(0, 12, 2)))

        ' The first matrix index runs over MapWidth and the second over MapHeight. Both loops
        ' include their upper bound.
        Dim ArHexHigh As Integer = game.Data.MapObj(0).MapWidth
        Dim ArHexWide As Integer = game.Data.MapObj(0).MapHeight


        ' The map is assigned to DC2AIObj, and its neighbours are set, before any AIMatrix is
        ' built from DC2AIObj.
        game.DC2AIObj.map = game.Data.MapObj(0)
        game.DC2AIObj.SetTempHexNeighbours()

        Dim wPMatrix As New AIMatrix(game.DC2AIObj)
        Dim wTMatrix As New AIMatrix(game.DC2AIObj)
        Dim wPMatrixWinter As New AIMatrix(game.DC2AIObj)
        Dim wPMatrixSpring As New AIMatrix(game.DC2AIObj)
        Dim wPMatrixSummer As New AIMatrix(game.DC2AIObj)
        Dim wTMatrixWinter As New AIMatrix(game.DC2AIObj)
        Dim wTMatrixSpring As New AIMatrix(game.DC2AIObj)
        Dim wTMatrixSummer As New AIMatrix(game.DC2AIObj)
        Dim wZoneMatrix_Archi As New AIMatrix(game.DC2AIObj)

        With game.Data
            Dim wPLibVar As Integer = .FindLibVar("RainMap", datastring_Rand)
            Dim wTLibVar As Integer = .FindLibVar("TemperatureMap", datastring_Rand)
            Dim wPLibVar_Win As Integer = .FindLibVar("RainMapWinter", datastring_Rand)
            Dim wTLibVar_Win As Integer = .FindLibVar("TemperatureMapWinter", datastring_Rand)
            Dim wPLibVar_Spring As Integer = .FindLibVar("RainMapSummer", datastring_Rand)
            Dim wTLibVar_Spring As Integer = .FindLibVar("TemperatureMapSummer", datastring_Rand)
            Dim wZoneLibVar_Static As Integer = .FindLibVar("Zones", datastring)
            Dim wSnowLibVar_Static As Integer = .FindLibVar("snow", datastring)
            Dim wPLibVar_Static As Integer = .FindLibVar("Rain", datastring)
            Dim wTLibVar_Static As Integer = .FindLibVar("Temperature", datastring)
            Dim wZoneLibVar_Map As Integer = .FindLibVar("Zones", datastring)
            Dim worginalLandscape As Integer = .FindLibVar("originalLandscape", datastring)

            Dim wPerlinZones(ArHexHigh, ArHexWide) As Integer

            ' Weights for the winter, base and summer maps come from columns 7, 8 and 9 of row
            ' maxpSpeciesID. The base map's weight is counted twice.
            Dim wTempRainWinter As Integer = CInt(Val(game.Data.StringListObj(slotLifeforms).GetData(0, maxpSpeciesID, 7)))
            Dim wTempRainSpring As Integer = CInt(Val(game.Data.StringListObj(slotLifeforms).GetData(0, maxpSpeciesID, 8)))
            Dim wTempRainSummer As Integer = CInt(Val(game.Data.StringListObj(slotLifeforms).GetData(0, maxpSpeciesID, 9)))

            ' The first pass copies the seasonal maps into matrices, writes the weighted averages
            ' to the static lib vars, and counts sea hexes.
            For i = 0 To ArHexHigh
                For j = 0 To ArHexWide
                    wZoneMatrix_Archi.Value(i, j) = game.Data.MapObj(0).HexObj(i, j).GetHexLibVarValue(wZoneLibVar_Static)


                    'original map temperature / rain - always usefull for mod maps etc
                    wPMatrix.Value(i, j) = game.Data.MapObj(0).HexObj(i, j).GetHexLibVarValue(wPLibVar)
                    wPMatrixWinter.Value(i, j) = game.Data.MapObj(0).HexObj(i, j).GetHexLibVarValue(wPLibVar_Win)
                    wPMatrixSummer.Value(i, j) = game.Data.MapObj(0).HexObj(i, j).GetHexLibVarValue(wPLibVar_Spring)
                    wTMatrix.Value(i, j) = game.Data.MapObj(0).HexObj(i, j).GetHexLibVarValue(wTLibVar)
                    wTMatrixWinter.Value(i, j) = game.Data.MapObj(0).HexObj(i, j).GetHexLibVarValue(wTLibVar_Win)
                    wTMatrixSummer.Value(i, j) = game.Data.MapObj(0).HexObj(i, j).GetHexLibVarValue(wTLibVar_Spring)

                    'rain based on weighted average between 3 months 1:2:1
                    tvalue = wPMatrixWinter.Value(i, j) * wTempRainWinter
                    tvalue = tvalue + wPMatrix.Value(i, j) * wTempRainSpring * 2
                    tvalue = tvalue + wPMatrixSummer.Value(i, j) * wTempRainSummer
                    ' Example: with weights 1, 1, 1 and rain 10, 20 and 30, the sum is 10 + 40 +
                    ' 30 = 80, divided by 4, giving 20. The weights must not sum to zero, as CInt
                    ' cannot convert the resulting non-finite quotient.
                    tvalue = CInt(tvalue / (wTempRainWinter + wTempRainSpring + wTempRainSpring + wTempRainSummer))
                    game.Data.MapObj(0).HexObj(i, j).SetHexLibVarValue(wPLibVar_Static, tvalue)
                    wPMatrixSpring.Value(i, j) = tvalue

                    'temp
                    ttvalue = wTMatrixWinter.Value(i, j) * wTempRainWinter
                    ttvalue = ttvalue + wTMatrix.Value(i, j) * wTempRainSpring * 2
                    ttvalue = ttvalue + wTMatrixSummer.Value(i, j) * wTempRainSummer
                    ttvalue = CInt(ttvalue / (wTempRainWinter + wTempRainSpring + wTempRainSpring + wTempRainSummer))
                    game.Data.MapObj(0).HexObj(i, j).SetHexLibVarValue(wTLibVar_Static, ttvalue)
                    wTMatrixSpring.Value(i, j) = ttvalue

                    ' Hexes of landscape type 44 count as sea here alongside IsHexSea.
                    If game.HandyFunctionsObj.IsHexSea(i, j, 0) Or game.Data.MapObj(0).HexObj(i, j).LandscapeType = 44 Then
                        wIsSea += 1
                    End If
                Next
            Next

            ' The count becomes a percentage of ArHexHigh * ArHexWide. For example, 30 sea hexes
            ' on a 10 by 10 map gives 30.
            wIsSea = CInt(wIsSea * 100 / (ArHexHigh * ArHexWide))

            Dim wSnowMatrix As New AIMatrix(game.DC2AIObj)

            ' Snow is only recomputed when game.Data.Designer parses to at least 186. Otherwise
            ' the snow lib var is left as it was.
            If CInt(Val(game.Data.Designer)) >= 186 Then
                'snow as inverted temp / percipitation map

                For i = 0 To ArHexHigh
                    For j = 0 To ArHexWide

                        Dim wzoneMalus As Boolean = False

                        wSnowMatrix.Value(i, j) = game.Data.MapObj(0).HexObj(i, j).GetHexLibVarValue(wSnowLibVar_Static)
                        Dim wOriginalTileType As Integer = game.Data.MapObj(0).HexObj(i, j).GetHexLibVarValue(worginalLandscape)

                        ' Unlike the first pass, these are plain 1:2:1 averages of the raw
                        ' seasonal maps, without the lifeform weights.
                        tvalue = wPMatrixWinter.Value(i, j)
                        tvalue = tvalue + wPMatrix.Value(i, j) * 2
                        tvalue = tvalue + wPMatrixSummer.Value(i, j)
                        tvalue = CInt(tvalue / 4)
                        ttvalue = wTMatrixWinter.Value(i, j)
                        ttvalue = ttvalue + wTMatrix.Value(i, j) + wTMatrix.Value(i, j)
                        ttvalue = ttvalue + wTMatrixSummer.Value(i, j)
                        ttvalue = CInt(ttvalue / 4)

                        'check cold malus
                        If wTMatrix.Value(i, j) <= 0 And wTMatrixWinter.Value(i, j) <= 0 And wTMatrixSummer.Value(i, j) <= 0 Then
                            wzoneMalus = True
                        End If

                        ' The cold branch is taken only when all three raw temperatures are at or
                        ' below 0. Its average temperature is therefore at or below 0 too.
                        If wzoneMalus Then

                            ' At an average of exactly 0, the rain average goes into the snow
                            ' value unscaled.
                            If ttvalue < 0 Then
                                Dim tbuilding As Integer = CInt(Val(game.Data.StringListObj(slotSpecies).GetData(0, wOriginalTileType, 1)))
                                ' The outer test already requires tvalue >= 10, so rain is always
                                ' scaled by the square root of the cold. For example, rain 40 at
                                ' -9 becomes 120.
                                If tvalue >= 10 Then
                                    If tvalue >= 10 Then
                                        tvalue = CInt(tvalue * Math.Sqrt(Math.Abs(ttvalue)))
                                    ElseIf tvalue < 30 Then
                                        tvalue = CInt(tvalue * Math.Sqrt(Math.Abs(ttvalue)) * Math.Sqrt(Math.Abs(Math.Max(1, ttvalue / 3))))
                                    Else
                                        tvalue = CInt(tvalue * Math.Sqrt(Math.Abs(ttvalue)) * Math.Sqrt(Math.Abs(ttvalue)))
                                    End If
                                End If

                                ' Snow grows toward both map edges of the second index. ftvalue
                                ' rises from 0 at the middle row to 1 at the edge. Sea share adds
                                ' wIsSea*10*ftvalue, and the total is then multiplied by at least
                                ' 1.
                                If tvalue >= 10 Then
                                    'newMalus from islands
                                    If j < CInt(game.Data.MapObj(0).MapHeight / 2) Then
                                        ' Example: height 100, j 10 gives ftvalue 1 - 10/50 = 0.8.
                                        ' With wIsSea 30, 120 becomes 360, times 8 gives 2880. A
                                        ' row exactly at CInt(MapHeight / 2) matches neither
                                        ' branch.
                                        Dim ftvalue As Single = 1 - CSng(j / (game.Data.MapObj(0).MapHeight / 2))
                                        tvalue = tvalue + (CInt(wIsSea * 10 * ftvalue))
                                        tvalue = CInt(tvalue * (Math.Max(1, ftvalue * 10)))
                                    End If
                                    If j > CInt(game.Data.MapObj(0).MapHeight / 2) Then
                                        Dim ftvalue As Single = CSng((j - (game.Data.MapObj(0).MapHeight / 2)) / (game.Data.MapObj(0).MapHeight / 2))
                                        tvalue = tvalue + (CInt(wIsSea * 10 * ftvalue))
                                        tvalue = CInt(tvalue * (Math.Max(1, ftvalue * 10)))
                                    End If
                                End If
                            End If

                            ' Stored snow is divided by 10, rounded up, and never lowered below
                            ' the value already on the hex. For example, 2880 becomes 288.
                            wSnowMatrix.Value(i, j) = Math.Max(wSnowMatrix.Value(i, j), CInt(Math.Ceiling(tvalue / 10)))
                        Else
                            ' Outside cold zones, a weighted average temperature at or below 0
                            ' adds ceil(rain / 10) to the existing snow. Any warmer hex has its
                            ' snow cleared to 0.
                            If wTMatrixSpring.Value(i, j) <= 0 Then
                                wSnowMatrix.Value(i, j) += CInt(Math.Ceiling(wPMatrixSpring.Value(i, j) / 10))
                            Else
                                wSnowMatrix.Value(i, j) = 0
                            End If
                        End If

                        game.Data.MapObj(0).HexObj(i, j).SetHexLibVarValue(wSnowLibVar_Static, wSnowMatrix.Value(i, j))
                    Next
                Next

            End If

            ' Each row's column 0 is a zone ID. Its hexes are matched against the "Zones" lib var
            ' captured in the first pass.
            For k = 0 To game.Data.StringListObj(stringlistRainTemp).Length
                Dim szone As Integer = CInt(Val(game.Data.StringListObj(stringlistRainTemp).Data(k, 0)))
                Dim scountTemp As Integer = 0
                Dim scountRain As Integer = 0
                Dim scountHexes As Integer = 0

                For i = 0 To ArHexHigh
                    For j = 0 To ArHexWide
                        If szone = wZoneMatrix_Archi.Value(i, j) Then
                            tvalue = game.Data.MapObj(0).HexObj(i, j).GetHexLibVarValue(wPLibVar_Static)
                            ttvalue = game.Data.MapObj(0).HexObj(i, j).GetHexLibVarValue(wTLibVar_Static)
                            scountRain += tvalue
                            scountTemp += ttvalue
                            scountHexes += 1
                        End If
                    Next
                Next
                ' Zones with no matching hexes keep their old columns 12 and 13. The averages use
                ' Double division rounded by CInt.
                If scountHexes > 0 Then
                    scountTemp = CInt(scountTemp / scountHexes)
                    scountRain = CInt(scountRain / scountHexes)

                    game.Data.StringListObj(stringlistRainTemp).SetData(0, szone, 12, scountTemp, False)
                    game.Data.StringListObj(stringlistRainTemp).SetData(0, szone, 13, scountRain, False)
                End If
            Next

        End With
    End Sub

    ''' <summary>
    ''' Changes the experience of each subformation in unit unr that matches people ppl and unit
    ''' group sftypegroup, where -1 matches any. The amount comes from Helper_GetInversePercentage
    ''' with Xp, moddy and 100. An out-of-range unit number does nothing.
    ''' </summary>
    Sub ExecUnitXpModifier2(ByVal tgame As GameClass, ByVal unr As Integer, ByVal moddy As Integer, ByVal ppl As Integer, ByVal sftypegroup As Integer, ByVal datastring As String)
        If unr < 0 Or unr > tgame.Data.UnitCounter Then
            Exit Sub
        End If
        Dim s As Integer
        Dim sf As Integer
        For s = 0 To tgame.Data.UnitObj(unr).SFCount
            sf = tgame.Data.UnitObj(unr).SFList(s)
            If tgame.Data.SFObj(sf).People = ppl Or (ppl = -1) Then
                If tgame.Data.SFTypeObj(tgame.Data.SFObj(sf).Type).UnitGroup = sftypegroup Or (sftypegroup = -1) Then
                    tgame.Data.SFObj(sf).Xp += tgame.EventRelatedObj.Helper_GetInversePercentage(tgame.Data.SFObj(sf).Xp, moddy, 100)
                    ' Experience is floored at 0 after the change.
                    If 0 > tgame.Data.SFObj(sf).Xp Then
                        tgame.Data.SFObj(sf).Xp = 0
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Scales morale by moddy percent for matching subformations in the unit hqNr itself and in
    ''' every unit whose HQ field equals hqNr. Filters use -1 as "any", as in ExecUnitXpModifier2.
    ''' </summary>
    Sub ExecUnitMorModifierHQ(ByVal tgame As GameClass, ByVal hqNr As Integer, ByVal moddy As Integer, ByVal ppl As Integer, ByVal sftypegroup As Integer, ByVal datastring As String)
        If hqNr < 0 Or hqNr > tgame.Data.UnitCounter Then
            Exit Sub
        End If
        Dim s As Integer
        Dim sf As Integer
        Dim u As Integer
        For u = 0 To game.Data.UnitCounter
            ' Only units that name hqNr directly as their HQ are included, plus hqNr itself.
            If game.Data.UnitObj(u).HQ = hqNr Or u = hqNr Then
                For s = 0 To tgame.Data.UnitObj(u).SFCount
                    sf = tgame.Data.UnitObj(u).SFList(s)
                    If tgame.Data.SFObj(sf).People = ppl Or (ppl = -1) Then
                        If tgame.Data.SFTypeObj(tgame.Data.SFObj(sf).Type).UnitGroup = sftypegroup Or (sftypegroup = -1) Then
                            ' Example: morale 60 with moddy 150 gives 90, and with moddy 50 gives
                            ' 30. A negative moddy would go below zero, so the result is floored
                            ' at 0.
                            tgame.Data.SFObj(sf).Mor = CInt(tgame.Data.SFObj(sf).Mor * moddy / 100)
                            If 0 > tgame.Data.SFObj(sf).Mor Then
                                tgame.Data.SFObj(sf).Mor = 0
                            End If
                        End If
                    End If
                Next
            End If
        Next
    End Sub

End Class
