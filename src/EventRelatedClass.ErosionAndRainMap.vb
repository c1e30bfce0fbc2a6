Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Exec 292, a step of the random map generator after ExecMakeHeightMapBasedOnTectonics: turns the
    ''' tectonic heights (AreaCode 5) into the hex maps the later steps read from SE_Random. Erosion
    ''' moves a share of the height difference from each land hex to its lowest neighbour, erosions
    ''' times, and the result is the HeightMap. Temperatures fall from tropTemp at the middle row to
    ''' poleTemp at the top and bottom rows and by 6 degrees per 1000 height; the seasons swing more
    ''' towards the poles (TemperatureMap, -Winter, -Summer). Rain comes with the wind (settings list
    ''' dat1 entry 122, blowing east or west, -100 for none) from the sea: it rains more where the
    ''' air climbs and dries out over land (RainMap, -Winter, -Summer, 0 to 1000). Defaults: tropTemp
    ''' 30, poleTemp -20, erosions 3.
    ''' </summary>
    Public Sub ExecMakeErosionAndRainMap(ByVal dat1 As Integer, ByVal tropTemp As Integer, ByVal poleTemp As Integer, ByVal erosions As Integer, ByVal datastring As String)
        Dim mapWidth, mapHeight, x, y, dir, pass, lowest, lowX, lowY, diff, half, lat, baseTemp, swing, height, moisture, slope, rain, prevHeight, x2, stepX, climateVariance, windDirection As Integer
        Dim heightVar, tempVar, tempWinterVar, tempSummerVar, rainVar, rainWinterVar, rainSummerVar As Integer
        Dim neighbour As Coordinate
        Dim heightMatrix, newHeight As AIMatrix
        Dim rainMatrix As AIMatrix

        mapWidth = game.Data.MapObj(0).MapWidth
        mapHeight = game.Data.MapObj(0).MapHeight
        If tropTemp = 0 And poleTemp = 0 Then
            tropTemp = 30
            poleTemp = -20
        End If
        If erosions < 1 Then erosions = 3
        climateVariance = 0
        windDirection = 1
        If game.HandyFunctionsObj.GetStringListByID(dat1) > -1 Then
            climateVariance = CInt(Val(CheckStringlistQuick(dat1, "79", 2, 0)))
            windDirection = CInt(Val(CheckStringlistQuick(dat1, "122", climateVariance, 0)))
        End If
        game.DC2AIObj.map = game.Data.MapObj(0)
        game.DC2AIObj.SetTempHexNeighbours()
        heightMatrix = New AIMatrix(game.DC2AIObj)
        For x = 0 To mapWidth
            For y = 0 To mapHeight
                heightMatrix.Value(x, y) = game.Data.MapObj(0).HexObj(x, y).AreaCode(5)
            Next
        Next

        ' Erosion: each land hex hands a quarter of its height difference to its lowest neighbour.
        For pass = 1 To erosions
            newHeight = heightMatrix.Clone
            For x = 0 To mapWidth
                For y = 0 To mapHeight
                    If Not game.HandyFunctionsObj.IsHexSea(x, y, 0) Then
                        lowest = heightMatrix.Value(x, y)
                        lowX = -1
                        lowY = -1
                        For dir = 1 To 6
                            neighbour = game.HandyFunctionsObj.HexNeighbour(x, y, 0, dir)
                            If neighbour.onmap AndAlso heightMatrix.Value(neighbour.x, neighbour.y) < lowest Then
                                lowest = heightMatrix.Value(neighbour.x, neighbour.y)
                                lowX = neighbour.x
                                lowY = neighbour.y
                            End If
                        Next
                        If lowX > -1 Then
                            diff = CInt((heightMatrix.Value(x, y) - lowest) / 4)
                            newHeight.Value(x, y) -= diff
                            newHeight.Value(lowX, lowY) += diff
                        End If
                    End If
                Next
            Next
            heightMatrix = newHeight
        Next

        heightVar = game.Data.FindLibVar("HeightMap", "SE_Random")
        tempVar = game.Data.FindLibVar("TemperatureMap", "SE_Random")
        tempWinterVar = game.Data.FindLibVar("TemperatureMapWinter", "SE_Random")
        tempSummerVar = game.Data.FindLibVar("TemperatureMapSummer", "SE_Random")
        rainVar = game.Data.FindLibVar("RainMap", "SE_Random")
        rainWinterVar = game.Data.FindLibVar("RainMapWinter", "SE_Random")
        rainSummerVar = game.Data.FindLibVar("RainMapSummer", "SE_Random")

        ' Rain: the air crosses each row with the wind, picking up moisture over sea and losing it as
        ' rain over land, most where the ground climbs.
        rainMatrix = New AIMatrix(game.DC2AIObj)
        stepX = 1
        If windDirection < 0 Then stepX = -1
        For y = 0 To mapHeight
            moisture = 100
            prevHeight = 0
            For x2 = 0 To mapWidth
                x = x2
                If stepX = -1 Then x = mapWidth - x2
                height = heightMatrix.Value(x, y)
                If game.HandyFunctionsObj.IsHexSea(x, y, 0) Then
                    moisture = Math.Min(100, moisture + 20)
                    rain = 4 * moisture
                Else
                    slope = Math.Max(0, height - prevHeight)
                    rain = moisture * 4 + CInt(moisture * slope / 50)
                    moisture -= 5 + CInt(slope / 100)
                    If moisture < 5 Then moisture = 5
                End If
                If windDirection = -100 Then rain = 300
                rainMatrix.Value(x, y) = Math.Min(1000, Math.Max(0, rain))
                prevHeight = height
            Next
        Next

        half = Math.Max(1, CInt(mapHeight / 2))
        For x = 0 To mapWidth
            For y = 0 To mapHeight
                height = Math.Max(0, heightMatrix.Value(x, y))
                lat = CInt(Math.Abs(y - half) * 100 / half)
                baseTemp = tropTemp - CInt((tropTemp - poleTemp) * lat / 100) - CInt(height * 6 / 1000)
                swing = 2 + CInt(lat * (10 + climateVariance / 10) / 100)
                If heightVar > -1 Then game.Data.MapObj(0).HexObj(x, y).SetHexLibVarValue(heightVar, heightMatrix.Value(x, y))
                If tempVar > -1 Then game.Data.MapObj(0).HexObj(x, y).SetHexLibVarValue(tempVar, baseTemp)
                If tempWinterVar > -1 Then game.Data.MapObj(0).HexObj(x, y).SetHexLibVarValue(tempWinterVar, baseTemp - swing)
                If tempSummerVar > -1 Then game.Data.MapObj(0).HexObj(x, y).SetHexLibVarValue(tempSummerVar, baseTemp + swing)
                ' Towards the poles more of the rain falls in winter, in the tropics in summer.
                rain = rainMatrix.Value(x, y)
                If rainVar > -1 Then game.Data.MapObj(0).HexObj(x, y).SetHexLibVarValue(rainVar, rain)
                If rainWinterVar > -1 Then game.Data.MapObj(0).HexObj(x, y).SetHexLibVarValue(rainWinterVar, CInt(rain * (50 + lat / 4) / 100))
                If rainSummerVar > -1 Then game.Data.MapObj(0).HexObj(x, y).SetHexLibVarValue(rainSummerVar, CInt(rain * (150 - lat / 4) / 100))
            Next
        Next
    End Sub

End Class
