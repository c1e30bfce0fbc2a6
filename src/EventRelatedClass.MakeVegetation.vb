' Turns the climate, terrain and life data of map 0 into vegetation landscape types, then reshapes
' the map around that result: ice, tundra and forest edges, sand, height levels, havens, river
' networks, sea salinity, snow, and the graphic set flags. Landscapes are first reset from the
' originalLandscape hex variable. Per-hex temperature and rain matrices are turned into a severity
' value through the dat2 table, and dat3 maps each landscape and severity pair to a new landscape.
' The class-level VegCallCount limits the vegetation-property block, haven carving and salinity to
' the first call. Results go back into hex lib vars and several string lists. The final landscape
' and river remap reads the snow matrix, so snow must be computed before it.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' dat1, dat2 and dat3 are string list IDs. dat1 holds the world settings read by key, dat2 is
    ''' a severity table indexed as Data(rainIndex, tempIndex), and dat3 holds replacement rows read
    ''' by column: 0 current landscape, 1 severity, 2 new landscape, 3 minimum habitat, 4
    ''' river-clearing flag. When writeVegToOrigLandscapes is 1, the vegetation result is also
    ''' stored in the originalLandscape variable, so a later call starts from it.
    ''' </summary>
    Public Sub ExecMakeVegetation(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal writeVegToOrigLandscapes As Integer, ByVal datastring As String)
        Dim hexY As Integer = 0
        Dim neighbour As Coordinate = Nothing
        Dim extraRange As Integer = 0
        Dim bestX As Integer = 0
        Dim bestY As Integer = 0
        Dim nextY As Integer = 0
        Dim nextDir As Integer = 0
        Dim hexX As Integer
        Dim aiObj As DC2AIClass
        Dim limit1, limit2, limit3, limit4, limit5, limit6, limit7 As Integer
        Dim valueA, valueB, valueC, valueD, valueE, valueF, valueG, valueH, valueI As Integer
        Dim valueK, valueL, valueM, valueN, valueO As Integer
        Dim levelLow As Integer
        Dim idx, idx2, idx3, dir, oppositeDir, sideDir As Integer
        Dim neighbour2 As Coordinate

        ' Each ID is turned into an index into game.Data.StringListObj. Only slDat1 is checked for
        ' a negative result before use; the fixed SE_Random and SE_Data lists are looked up by
        ' library name and number.
        Dim slDat1 As Integer = game.HandyFunctionsObj.GetStringListByID(dat1) ' red datastring
        Dim slDat2 As Integer = game.HandyFunctionsObj.GetStringListByID(dat2)
        Dim slDat3 As Integer = game.HandyFunctionsObj.GetStringListByID(dat3)
        Dim slRandom85 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Random", 85, 0, 0))
        Dim slRandom110 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Random", 110, 0, 0))
        Dim slData156 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 156, 0, 0))
        Dim slData242 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 242, 0, 0))
        Dim slData367 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 367, 0, 0))
        Dim slData369 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 369, 0, 0))
        Dim slRandom86 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Random", 86, 0, 0))
        Dim slRandom102 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Random", 102, 0, 0))
        Dim slData156Alt As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_data", 156, 0, 0))
        If slDat1 < 0 Then ' no datastring 1 found - nothing to do
            Exit Sub
        End If
        ' Every map loop below runs from 0 to these values inclusive, so a pass touches (MapWidth
        ' + 1) × (MapHeight + 1) hexes. The percentage formulas divide by MapWidth × MapHeight
        ' instead.
        Dim mapWidth As Integer = game.Data.MapObj(0).MapWidth
        Dim mapHeight As Integer = game.Data.MapObj(0).MapHeight

        Dim navyOn As Integer = 0
        ' navyOn picks between two ways of removing small land masses later on: a plain size
        ' cutoff when it is 0, or a test of which seas each mass borders when it is 1.
        If Helper_NavyEnabled() Then
            navyOn = 1
        End If
        ' The AI object must point at map 0 and have its neighbour table rebuilt before any
        ' AIMatrix is created from it. The river walk also reads TempHexNeighbour from it.
        game.DC2AIObj.map = game.Data.MapObj(0)
        game.DC2AIObj.SetTempHexNeighbours()
        ' The micro-climate value of each hex is later split into numeric codes at positions 1 to
        ' 4 by Helper_GetNumericCode.
        Dim microClimate As AIMatrix = Helper_MakeMicroClimateMatrix(dat1)
        ' VegCallCount persists between calls. A value of 1 marks the first call, which alone
        ' computes the vegetation properties and carves havens; salinity is also only computed
        ' while it is below 2.
        VegCallCount += 1 ' counts the number of calls

        ' Settings are read from dat1 by key text in column 2. Val turns non-numeric or missing
        ' text into 0, so an absent key behaves like a zero setting.
        Dim value38 As Integer = CInt(Val(CheckStringlistQuick(dat1, "38", 2, 0)))
        Dim habitat As Integer = CInt(Val(CheckStringlistQuick(dat1, "67", 2, 0)))
        Dim value19 As Integer = CInt(Val(CheckStringlistQuick(dat1, "19", 2, 0)))
        Dim value15 As Integer = CInt(Val(CheckStringlistQuick(dat1, "15", 2, 0)))
        Dim value53 As Integer = CInt(Val(CheckStringlistQuick(dat1, "53", 2, 0)))
        Dim value21 As Integer = CInt(Val(CheckStringlistQuick(dat1, "21", 2, 0)))
        Dim value18 As Integer = CInt(Val(CheckStringlistQuick(dat1, "18", 2, 0)))
        Dim value24 As Integer = CInt(Val(CheckStringlistQuick(dat1, "24", 2, 0)))
        Dim value17 As Integer = CInt(Val(CheckStringlistQuick(dat1, "17", 2, 0)))
        Dim value21b As Integer = CInt(Val(CheckStringlistQuick(dat1, "21", 2, 0)))
        Dim value89 As Integer = CInt(Val(CheckStringlistQuick(dat1, "89", 2, 0)))
        Dim value78 As Integer = CInt(Val(CheckStringlistQuick(dat1, "78", 2, 0)))
        Dim value89b As Integer = CInt(Val(CheckStringlistQuick(dat1, "89", 2, 0)))
        Dim value1 As Integer = CInt(Val(CheckStringlistQuick(dat1, "1", 2, 0)))
        Dim value54 As Integer = CInt(Val(CheckStringlistQuick(dat1, "54", 2, 0)))
        Dim value66 As Integer = CInt(Val(CheckStringlistQuick(dat1, "66", 2, 0)))
        Dim value76 As Integer = CInt(Val(CheckStringlistQuick(dat1, "76", 2, 0)))
        Dim value41 As Integer = CInt(Val(CheckStringlistQuick(dat1, "41", 2, 0)))
        Dim value84 As Integer = CInt(Val(CheckStringlistQuick(dat1, "84", 2, 0)))
        ' Rows 1 to 4 of the SE_Data 156 list. Rows 2 to 4 later decide whether farm colours are
        ' enabled.
        Dim data156Row1 As Integer = CInt(Val(game.Data.StringListObj(slData156).GetData(0, 1, 2)))
        Dim data156Row2 As Integer = CInt(Val(game.Data.StringListObj(slData156).GetData(0, 2, 2)))
        Dim data156Row3 As Integer = CInt(Val(game.Data.StringListObj(slData156).GetData(0, 3, 2)))
        Dim data156Row4 As Integer = CInt(Val(game.Data.StringListObj(slData156).GetData(0, 4, 2)))

        '-----------------------------------------------------------------------------
        ' load environmental conditions & determine vegetation properties.
        '-----------------------------------------------------------------------------
        If VegCallCount = 1 Then
            Dim landscapeA, landscapeB, coveragePercent, heightMapVar As Integer
            Dim seaCount, seaHeightSum, seaPercent, seaTempSum As Integer
            Dim metalRoll, vegSize, vegHeight, tempScore, vegTemperature, tempScore2, nutrition, layers, layers2 As Integer
            Dim metalMod As Single
            Dim value7, roll, value42 As Integer
            Dim modA, modB, modC, modD, modE, modF As Single
            Dim treeLevel As Single

            valueA = 0
            landscapeA = CInt(Val(game.Data.StringListObj(slRandom86).GetData(0, 44, 2)))
            landscapeB = CInt(Val(game.Data.StringListObj(slRandom86).GetData(0, 45, 2)))
            ' Counts hexes whose type is either of the two landscape IDs stored in rows 44 and 45
            ' of SE_Random 86, or one of types 16 to 18, 25, 26 or 29. The total feeds
            ' coveragePercent.
            For hexX = 0 To mapWidth
                For hexY = 0 To mapHeight
                    If game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType = landscapeA Then
                        valueA += 1
                    ElseIf game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType = landscapeB Then
                        valueA += 1
                    ElseIf game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType >= 16 And game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType <= 18 Then
                        valueA += 1
                    ElseIf game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType = 25 Or game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType = 26 Then
                        valueA += 1
                    ElseIf game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType = 29 Then
                        valueA += 1
                    End If
                Next
            Next
            ' coveragePercent is the share of the map held by the counted types. Example: 300
            ' counted hexes on a 100 by 50 map give CInt(30000 / 5000) = 6.
            coveragePercent = CInt(100 * valueA / (mapWidth * mapHeight))

            heightMapVar = game.Data.FindLibVar("HeightMap", "SE_Random")
            seaCount = 0
            seaHeightSum = 0
            seaPercent = 0
            seaTempSum = 0
            For hexX = 0 To mapWidth
                For hexY = 0 To mapHeight
                    ' Sea hexes add the absolute HeightMap value and the mean of AreaCode 1 to 3.
                    ' These are the same three codes later used for the minimum and maximum
                    ' temperature matrices.
                    If game.HandyFunctionsObj.IsHexSea(hexX, hexY, 0) Then
                        seaCount += 1
                        valueD = game.Data.MapObj(0).HexObj(hexX, hexY).GetHexLibVarValue(heightMapVar)
                        seaHeightSum += Math.Abs(valueD)
                        valueE = CInt((game.Data.MapObj(0).HexObj(hexX, hexY).AreaCode(3) + game.Data.MapObj(0).HexObj(hexX, hexY).AreaCode(1) + game.Data.MapObj(0).HexObj(hexX, hexY).AreaCode(2)) / 3)
                        seaTempSum += valueE
                    End If
                Next
            Next
            ' Averages are only taken when some sea exists. Otherwise all three stay 0, and the
            ' sea-based height scaling of the vegetation is skipped.
            If seaCount > 0 Then
                seaPercent = CInt(seaCount * 100 / (mapWidth * mapHeight))
                ' Sea coverage is capped at 95 percent, which keeps later (100 - percent) factors
                ' above zero.
                If seaPercent > 95 Then seaPercent = 95
                seaHeightSum = CInt(seaHeightSum / seaCount)
                seaTempSum = CInt(seaTempSum / seaCount)
            End If
            ' seaHeightSum now contains average sea height, seaPercent contains % of map covered by sea
            ' seaTempSum now contains average sea temperature

            metalRoll = 0
            vegSize = 0
            vegHeight = 0
            tempScore = 0
            vegTemperature = 0
            tempScore2 = 0
            nutrition = 0
            layers = 0
            layers2 = 0
            If value15 < 70 + DrawMod.RandyNumber.Next(0, 20) Then
                metalRoll = DrawMod.RandyNumber.Next(1, 21)
            ElseIf value15 < 90 + DrawMod.RandyNumber.Next(0, 20) Then
                metalRoll = DrawMod.RandyNumber.Next(1, 18)
            ElseIf value15 < 110 + DrawMod.RandyNumber.Next(0, 20) Then
                metalRoll = DrawMod.RandyNumber.Next(1, 15)
            Else
                metalRoll = DrawMod.RandyNumber.Next(1, 12)
            End If
            metalRoll = DrawMod.RandyNumber.Next(1, 21)
            ' Rolls of 11 or more become 0 before HeavyMetalMod turns the roll into the size
            ' multiplier metalMod.
            If metalRoll >= 11 Then metalRoll = 0
            metalMod = HeavyMetalMod(metalRoll)

            ' [1] get size of vegetation
            vegSize = CInt(value15 / 4)
            If DrawMod.RandyNumber.Next(0, 100) > 25 Then
                If value15 >= 110 Then vegSize += CInt(vegSize * DrawMod.RandyNumber.Next(0, 100) / 100)
                If value15 >= 120 Then vegSize += CInt(vegSize * DrawMod.RandyNumber.Next(0, 100) / 100)
                If value15 >= 130 Then vegSize += CInt(vegSize * DrawMod.RandyNumber.Next(0, 100) / 100)
                If value15 >= 140 Then vegSize += CInt(vegSize * DrawMod.RandyNumber.Next(0, 100) / 100)
                If value15 >= 150 Then vegSize += CInt(vegSize * DrawMod.RandyNumber.Next(0, 100) / 100)
                If value15 >= 160 Then vegSize += CInt(vegSize * DrawMod.RandyNumber.Next(0, 100) / 100)
            End If
            ' Settings above 100 add directly to the size and settings below 100 subtract. The
            ' clamp keeps the result from going negative before the random base of 1 or more is
            ' added.
            vegSize += value15 - 100
            If 0 > vegSize Then vegSize = 0
            vegSize += DrawMod.RandyNumber.Next(1, 10)
            ' A random factor of 0.5 to 2, then metalMod, then a 22 to 44 percent scale. With
            ' value15 = 120, the size from the steps above is also multiplied by up to 1.25 and up
            ' to 1.33 by the two thresholds that follow.
            vegSize = CInt(vegSize * DrawMod.RandyNumber.Next(50, 200) / 100)
            vegSize = CInt(vegSize * metalMod)
            vegSize = CInt(vegSize * DrawMod.RandyNumber.Next(22, 44) / 100)
            If value15 > 100 Then vegSize = CInt(vegSize * DrawMod.RandyNumber.Next(100, 125) / 100)
            If value15 > 120 Then vegSize = CInt(vegSize * DrawMod.RandyNumber.Next(100, 133) / 100)
            If value15 > 130 Then vegSize = CInt(vegSize * DrawMod.RandyNumber.Next(100, 140) / 100)
            If value15 > 140 Then vegSize = CInt(vegSize * DrawMod.RandyNumber.Next(100, 150) / 100)
            ' Rare outliers. About 15 percent of worlds get a 1.4 to 2.7 times larger size. If
            ' that check fails, a second draw below 21 shrinks the size to 20 to 70 percent.
            If DrawMod.RandyNumber.Next(0, 100) < 15 Then
                vegSize = CInt(vegSize * DrawMod.RandyNumber.Next(140, 270) / 100)
            ElseIf DrawMod.RandyNumber.Next(0, 100) < 21 Then
                vegSize = CInt(vegSize * DrawMod.RandyNumber.Next(20, 70) / 100)
            End If
            ' A low value18 adds up to its shortfall from 2000 as a fraction of the size. Example:
            ' value18 = 500 adds up to 75 percent, scaled by a random percentage.
            If value18 < 2000 Then
                vegSize += CInt(vegSize * (2000 - value18) / 2000 * DrawMod.RandyNumber.Next(0, 100) / 100)
            End If

            ' [2] get average height of vegetation
            vegHeight = CInt(vegSize * 2 * (value54 / 1000))
            vegHeight += CInt(vegHeight * Math.Min(3000, value18) / 3000)
            If DrawMod.RandyNumber.Next(0, 100) < 15 Then
                vegHeight = CInt(vegHeight * DrawMod.RandyNumber.Next(140, 200) / 100)
            ElseIf DrawMod.RandyNumber.Next(0, 100) < 21 Then
                vegHeight = CInt(vegHeight * DrawMod.RandyNumber.Next(40, 70) / 100)
            End If

            ' [3] get height range of vegetation
            If value19 > 0 Then
                ' value19 raises height by min(value18 capped at 4000, value19) per mille. In the
                ' same branch a higher value54 cuts the size step by step. Example: value54 = 800
                ' applies 0.66 three times, leaving about 29 percent.
                vegHeight += CInt(vegHeight * Math.Min(Math.Min(4000, value18), value19) / 1000)
                If value54 > 50 Then vegSize = CInt(vegSize * 0.66)
                If value54 > 200 Then vegSize = CInt(vegSize * 0.66)
                If value54 > 700 Then vegSize = CInt(vegSize * 0.66)
                If value54 > 1200 Then vegSize = CInt(vegSize * 0.5)
                If value54 > 1800 Then vegSize = CInt(vegSize * 0.33)
            End If
            If seaHeightSum <> 0 And seaPercent > 0 Then
                ' More and deeper sea lowers the height, with a floor factor of 0.1. Example:
                ' average sea height 2000 and 66 percent sea give 132000 / (2000 × 66) = 1, so no
                ' change; doubling either input halves the height.
                vegHeight = CInt(vegHeight * Math.Max(0.1F, 132000 / (Math.Abs(seaHeightSum) * Math.Max(5, seaPercent))))
            End If
            If value18 < 1000 Then
                vegSize += CInt(vegSize * (1000 - value18) / 1000 * DrawMod.RandyNumber.Next(50, 200) / 100)
            End If

            ' [4] determine vegetation height band
            valueA = CInt(Val(game.Data.StringListObj(slRandom102).GetData(0, 7, 1)))
            value7 = valueA
            valueB = CInt(Val(game.Data.StringListObj(slRandom102).GetData(0, 10, 1)))
            valueC = CInt(Val(game.Data.StringListObj(slRandom102).GetData(0, 19, 1)))
            valueD = CInt(Val(game.Data.StringListObj(slRandom102).GetData(0, 9, 1)))
            valueE = CInt(Val(game.Data.StringListObj(slRandom102).GetData(0, 16, 1)))
            valueF = CInt(Val(game.Data.StringListObj(slRandom102).GetData(0, 8, 1)))
            ' Each mod is the squared log10 of its input, with inputs below 1 treated as 1. For
            ' modA the square is divided by 4 and then square-rooted, giving half the log.
            ' Example: 10000 gives log 4, so modA = 2.
            modA = Math.Pow(Math.Log10(Math.Max(valueA, 1)), 2) / 4
            modB = Math.Pow(Math.Log10(Math.Max(1, valueB)), 2) / 1
            modC = Math.Pow(Math.Log10(Math.Max(1, valueC)), 2) / 1
            modD = Math.Pow(Math.Log10(Math.Max(1, valueD)), 2) / 1
            modE = Math.Pow(Math.Log10(Math.Max(1, valueE)), 2) / 1
            modF = Math.Pow(Math.Log10(Math.Max(1, valueF)), 2) / 1
            modA = Math.Sqrt(modA)
            ' Subtracting fixed offsets and clamping at zero means only inputs above a floor
            ' count. Example: modA 2 minus 1.5 leaves 0.5, and the weight of 1.33 makes it 0.665.
            modA -= 1.5F
            modB -= 1.75F
            modC -= 1.75F
            modD -= 1.5F
            modE -= 3.0F
            modF -= 3.0F
            If modA < 0 Then modA = 0
            If modB < 0 Then modB = 0
            If modC < 0 Then modC = 0
            If modD < 0 Then modD = 0
            If modE < 0 Then modE = 0
            If modF < 0 Then modF = 0
            modA *= 1.33F
            modB *= 0.5F
            modC *= 0.5F
            modD *= 1.33F
            modE *= 0.33F
            modF *= 0.33F
            ' The two smallest-weighted terms together may subtract at most 2 before scaling,
            ' because both are reset to 1 once their sum passes 2.
            If modE + modF > 2 Then
                modE = 1
                modF = 1
            End If
            ' All terms are scaled by value21b per mille, so value21b = 0 leaves treeLevel at
            ' exactly 7. modD is the only term that raises the level; the others lower it.
            modA = modA * value21b / 1000.0F
            modB = modB * value21b / 1000.0F
            modC = modC * value21b / 1000.0F
            modD = modD * value21b / 1000.0F
            modE = modE * value21b / 1000.0F
            modF = modF * value21b / 1000.0F
            treeLevel = 7.0F - (modA + modB + modC + (modE + modF)) + modD
            ' range from 0 (poor) to 7+ (good)

            roll = DrawMod.RandyNumber.Next(0, 100)
            value42 = CInt(Val(game.Data.StringListObj(slData156Alt).GetData(0, 42, 2)))
            If value42 = 20 Then roll -= 10
            If value42 >= 30 Then roll -= 20
            ' With row 42 at 10 or more and a roll of 50 or less, levels at or below 7 shrink to
            ' 60 percent and levels above 7 grow by a third, pushing values away from the middle.
            ' A roll below 15 applies the factor twice.
            If value42 >= 10 And roll <= 50 And treeLevel <= 7 Then
                treeLevel = CInt(treeLevel * 0.6)
                If roll < 15 Then treeLevel = CInt(treeLevel * 0.6)
            ElseIf value42 >= 10 And roll <= 50 And treeLevel > 7 Then
                treeLevel = CInt(treeLevel * 1.33)
                If roll < 15 Then treeLevel = CInt(treeLevel * 1.33)
            End If
            ' The level is clamped to 0 to 12 and stored as tempScore on a 0 to 120 scale before
            ' the coverage adjustment changes it.
            If treeLevel < 0 Then treeLevel = 0
            If treeLevel > 12 Then treeLevel = 12 ' tree level temperature range from 0 (very poor) to 12 (very good)
            tempScore = CInt(treeLevel * 10.0F)

            ' Coverage can only raise the level. Example: coveragePercent 36 gives sqrt 6 / 3 = 2,
            ' so the level becomes 0.5 + 0.5 × 2 = 1.5 times itself; coverage of 9 or less leaves
            ' it unchanged.
            treeLevel = Math.Max(treeLevel, CSng(treeLevel * 0.5) + CSng(treeLevel * 0.5 * (Math.Sqrt(Math.Max(1, coveragePercent)) / 3)))
            If value42 >= 10 And roll <= 50 And treeLevel <= 7 Then
                treeLevel = CInt(treeLevel * 0.8)
                If roll < 15 Then treeLevel = CInt(treeLevel * 0.8)
            ElseIf value42 >= 10 And roll <= 50 And treeLevel > 7 Then
                treeLevel = CInt(treeLevel * 1.2)
                If roll < 15 Then treeLevel = CInt(treeLevel * 1.2)
            End If
            ' Each step compresses only the part above its threshold. Example: 12 becomes 9 +
            ' CInt(2.4) = 11, then 10 + CInt(0.6) = 11, and the remaining checks leave it at 11.
            ' Nothing above 13 survives.
            If treeLevel > 9 Then treeLevel = 9 + CInt((treeLevel - 9) * 0.8)
            If treeLevel > 10 Then treeLevel = 10 + CInt((treeLevel - 10) * 0.6)
            If treeLevel > 11 Then treeLevel = 11 + CInt((treeLevel - 11) * 0.4)
            If treeLevel > 12 Then treeLevel = 12 + CInt((treeLevel - 12) * 0.2)
            If treeLevel > 13 Then treeLevel = 13

            ' Each value18 threshold the setting stays under adds a random 0.125 to 0.75 step, so
            ' low values collect up to six bonuses.
            If value18 < 1000 Then treeLevel += 0.5F * DrawMod.RandyNumber.Next(25, 50) / 100.0F
            If value18 < 1500 Then treeLevel += 0.5F * DrawMod.RandyNumber.Next(25, 60) / 100.0F
            If value18 < 2000 Then treeLevel += 0.5F * DrawMod.RandyNumber.Next(25, 70) / 100.0F
            If value18 < 3000 Then treeLevel += 0.5F * DrawMod.RandyNumber.Next(25, 90) / 100.0F
            If value18 < 4000 Then treeLevel += 0.5F * DrawMod.RandyNumber.Next(25, 120) / 100.0F
            If value18 < 5000 Then treeLevel += 0.5F * DrawMod.RandyNumber.Next(25, 150) / 100.0F

            ' A second, gentler compression with a hard cap of 14, giving tempScore2 a range of 0
            ' to 140.
            If treeLevel > 9 Then treeLevel = 9 + CInt((treeLevel - 9) * 0.9)
            If treeLevel > 10 Then treeLevel = 10 + CInt((treeLevel - 10) * 0.75)
            If treeLevel > 11 Then treeLevel = 11 + CInt((treeLevel - 11) * 0.6)
            If treeLevel > 12 Then treeLevel = 12 + CInt((treeLevel - 12) * 0.45)
            If treeLevel > 13 Then treeLevel = 13 + CInt((treeLevel - 13) * 0.3)
            If treeLevel > 14 Then treeLevel = 14

            tempScore2 = CInt(treeLevel * 10.0F)
            ' A weighted mean with the pre-coverage score counting four times as much. Example:
            ' tempScore 50 and tempScore2 70 give (400 + 140) / 10 = 54.
            vegTemperature = CInt((tempScore * 8 + tempScore2 * 2) / 10)
            ' vegTemperature now contains average vegetation temperature

            If value7 <= 100 Then
                nutrition = CInt(10 * value7 / 100)
            ElseIf value7 <= 150 Then
                nutrition = 10 + CInt(15 * (value7 - 100) / 150)
            ElseIf value7 <= 300 Then
                nutrition = 25 + CInt(75 * (value7 - 150) / 150)
            ElseIf value7 <= 600 Then
                nutrition = 100 + CInt(25 * (value7 - 300) / 300)
            ElseIf value7 <= 1200 Then
                nutrition = 125 + CInt(25 * (value7 - 600) / 600)
            Else
                nutrition = 150
            End If
            ' nutrition now contains nutrition level

            ' vegetation layers
            layers = CInt(value21b / 10)
            layers = CInt(layers * 1.125)
            layers = CInt(Math.Sqrt(layers) * 10)
            If value21b < 100 Then
                layers = CInt(layers * value21b / 100)
            End If
            If layers <= 10 Then
                layers = 0
            End If
            If layers > 100 Then layers = 100 + CInt((layers - 100) * 0.5)
            If layers > 110 Then layers = 110 + CInt((layers - 110) * 0.5)
            If layers > 120 Then layers = 120 + CInt((layers - 120) * 0.5)
            If layers > 130 Then layers = 130
            ' The second layer count multiplies by a random factor before the root, is scaled down
            ' below 300, is zeroed at 30 or less and is capped at 100.
            layers2 = CInt(value21b / 10) * DrawMod.RandyNumber.Next(3, 10)
            layers2 = CInt(layers2 * 1.125)
            layers2 = CInt(Math.Sqrt(layers2) * 10)
            If value21b < 300 Then
                layers2 = CInt(layers2 * value21b / 300)
            End If
            If layers2 <= 30 Then
                layers2 = 0
            End If
            If layers2 > 100 Then layers2 = 100
            ' The first-call properties are written to rows 66 to 74, column 2, of the SE_data 156
            ' list.
            game.Data.StringListObj(slData156Alt).SetData(0, 66, 2, metalRoll, False)
            game.Data.StringListObj(slData156Alt).SetData(0, 67, 2, vegHeight, False)
            game.Data.StringListObj(slData156Alt).SetData(0, 68, 2, vegSize, False)
            game.Data.StringListObj(slData156Alt).SetData(0, 69, 2, tempScore, False)
            game.Data.StringListObj(slData156Alt).SetData(0, 70, 2, vegTemperature, False)
            game.Data.StringListObj(slData156Alt).SetData(0, 71, 2, tempScore2, False)
            game.Data.StringListObj(slData156Alt).SetData(0, 72, 2, nutrition, False)
            game.Data.StringListObj(slData156Alt).SetData(0, 73, 2, layers, False)
            game.Data.StringListObj(slData156Alt).SetData(0, 74, 2, layers2, False)
        End If

        Dim value79 As Integer = CInt(Val(CheckStringlistQuick(dat1, "79", 2, 0)))
        ' value122 is read from the column named by value79, not from column 2.
        Dim value122 As Integer = CInt(Val(CheckStringlistQuick(dat1, "122", value79, 0)))
        ' Without life or habitat, value89 is forced to 1. That disables the ice breakpoints, the
        ' fertility blocks and the habitat override in the main loop, and selects the value89 = 1
        ' branch of the index adjustments.
        If value66 < 1 Or habitat < 1 Then
            value89 = 1
        End If
        Dim minTemp As New AIMatrix(game.DC2AIObj)
        Dim maxTemp As New AIMatrix(game.DC2AIObj)
        Dim rainMatrix As New AIMatrix(game.DC2AIObj) ' used as rain map from now on
        Dim origLandscapeVar As Integer = game.Data.FindLibVar("originalLandscape", "SE_Data")
        Dim specialVar As Integer = game.Data.FindLibVar("Special", "SE_Data")
        Dim low, high, mid As Integer
        For hexX = 0 To mapWidth
            For hexY = 0 To mapHeight
                ' Every hex is reset to its originalLandscape value first, so repeated calls do
                ' not build on the previous vegetation unless writeVegToOrigLandscapes stored it.
                game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType = game.Data.MapObj(0).HexObj(hexX, hexY).GetHexLibVarValue(origLandscapeVar)
                ' minTemp ends up as the lowest of AreaCode 1 to 3 and maxTemp as the highest.
                ' Rain takes the highest of AreaCode 4 to 6.
                low = Math.Min(game.Data.MapObj(0).HexObj(hexX, hexY).AreaCode(3), Math.Min(game.Data.MapObj(0).HexObj(hexX, hexY).AreaCode(1), game.Data.MapObj(0).HexObj(hexX, hexY).AreaCode(2)))
                high = Math.Max(game.Data.MapObj(0).HexObj(hexX, hexY).AreaCode(3), Math.Max(game.Data.MapObj(0).HexObj(hexX, hexY).AreaCode(1), game.Data.MapObj(0).HexObj(hexX, hexY).AreaCode(2)))
                mid = Math.Min(low, high)
                minTemp.Value(hexX, hexY) = mid
                maxTemp.Value(hexX, hexY) = Math.Max(Math.Max(game.Data.MapObj(0).HexObj(hexX, hexY).AreaCode(1), game.Data.MapObj(0).HexObj(hexX, hexY).AreaCode(2)), game.Data.MapObj(0).HexObj(hexX, hexY).AreaCode(3))
                low = Math.Min(game.Data.MapObj(0).HexObj(hexX, hexY).AreaCode(4), Math.Min(game.Data.MapObj(0).HexObj(hexX, hexY).AreaCode(5), game.Data.MapObj(0).HexObj(hexX, hexY).AreaCode(6)))
                high = Math.Max(game.Data.MapObj(0).HexObj(hexX, hexY).AreaCode(4), Math.Max(game.Data.MapObj(0).HexObj(hexX, hexY).AreaCode(5), game.Data.MapObj(0).HexObj(hexX, hexY).AreaCode(6)))
                rainMatrix.Value(hexX, hexY) = high
            Next
        Next
        For hexX = 0 To mapWidth
            ' The upper half is swept downward and the lower half upward. A row whose value
            ' exceeds the next row's copies it inward, so values never fall toward the middle.
            ' Example: a column with -10, -20, 5 from the top becomes -10, -10, 5.
            For hexY = 0 To CInt(mapHeight / 2) - 1
                If minTemp.Value(hexX, hexY) > minTemp.Value(hexX, hexY + 1) Then
                    minTemp.Value(hexX, hexY + 1) = minTemp.Value(hexX, hexY)
                End If
                If maxTemp.Value(hexX, hexY) > maxTemp.Value(hexX, hexY + 1) Then
                    maxTemp.Value(hexX, hexY + 1) = maxTemp.Value(hexX, hexY)
                End If
            Next
            For hexY = mapHeight To CInt(mapHeight / 2) + 1 Step -1
                If minTemp.Value(hexX, hexY) > minTemp.Value(hexX, hexY - 1) Then
                    minTemp.Value(hexX, hexY - 1) = minTemp.Value(hexX, hexY)
                End If
                If maxTemp.Value(hexX, hexY) > maxTemp.Value(hexX, hexY - 1) Then
                    maxTemp.Value(hexX, hexY - 1) = maxTemp.Value(hexX, hexY)
                End If
            Next
        Next
        For hexX = 0 To mapWidth
            For hexY = 0 To mapHeight
                valueD = 3
                ' Column 3 of SE_Data 242 gives a replacement for each landscape type; -1 keeps
                ' the type. The same table is used again at the end with columns 1 to 3 chosen by
                ' frost and snow.
                valueA = CInt(Val(game.Data.StringListObj(slData242).GetData(0, game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType, valueD)))
                If valueA > -1 And game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType <> valueA Then
                    game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType = valueA
                End If
            Next
        Next
        ' Minimum temperatures are smoothed only after the inward propagation, so the averaging
        ' works on the raised values.
        minTemp.AverageValuesForAnyRegime(2, False, False)

        Dim vegMatrix As New AIMatrix(game.DC2AIObj)
        Dim rawVegMatrix As New AIMatrix(game.DC2AIObj)
        ' These flags mark whether any life form has the numbered property. They shift the
        ' temperature breakpoints, the per-hex temperature and the rain below.
        Dim hasLife10 As Boolean = Helper_ExistLifeFormWithProperty(10)
        Dim hasLife12 As Boolean = Helper_ExistLifeFormWithProperty(12)
        Dim hasLife13 As Boolean = Helper_ExistLifeFormWithProperty(13)
        Dim hasLife14 As Boolean = Helper_ExistLifeFormWithProperty(14)
        Dim hasLife15 As Boolean = Helper_ExistLifeFormWithProperty(15)
        Dim hasLife16 As Boolean = Helper_ExistLifeFormWithProperty(16)
        Dim hasLife17 As Boolean = Helper_ExistLifeFormWithProperty(17)
        Dim data156Row6 As Integer = CInt(Val(game.Data.StringListObj(slData156).GetData(0, 6, 2)))
        ' ice and pressure vegetation
        Dim iceLow As Integer = CInt(Val(game.Data.StringListObj(slRandom110).GetData(0, value89, 5)))
        Dim iceHigh As Integer = CInt(Val(game.Data.StringListObj(slRandom110).GetData(0, value89, 6)))
        levelLow = 1
        valueA = 10
        valueB = 20
        valueC = 30
        valueD = 60
        valueE = 50
        valueF = 100
        ' Default breakpoints are written to rows 20 to 26 before any adjustment. The adjusted set
        ' goes to rows 30 to 36 further down.
        game.Data.StringListObj(slData156).SetData(0, 20, 2, levelLow, False)
        game.Data.StringListObj(slData156).SetData(0, 21, 2, valueA, False)
        game.Data.StringListObj(slData156).SetData(0, 22, 2, valueB, False)
        game.Data.StringListObj(slData156).SetData(0, 23, 2, valueC, False)
        game.Data.StringListObj(slData156).SetData(0, 24, 2, valueD, False)
        game.Data.StringListObj(slData156).SetData(0, 25, 2, valueE, False)
        game.Data.StringListObj(slData156).SetData(0, 26, 2, valueF, False)
        levelLow = 1
        valueA = 10
        valueB = 20
        valueC = 30
        valueD = 60
        valueE = 50
        valueF = 100
        If value89 > 1 Then
            ' For value89 above 1 the cold breakpoints are placed at fixed fractions between
            ' iceLow and iceHigh. Example: -40 and 40 give -30, -24, 0, 24 and 30.
            levelLow = CInt(iceLow + Math.Abs(iceHigh - iceLow) / 8)
            valueA = CInt(iceLow + Math.Abs(iceHigh - iceLow) / 5)
            valueB = CInt(iceLow + Math.Abs(iceHigh - iceLow) / 2)
            valueC = CInt(iceLow + Math.Abs(iceHigh - iceLow) * 4 / 5)
            valueD = CInt(iceLow + Math.Abs(iceHigh - iceLow) * 7 / 8)
        End If
        ' Property 12 or 10 lowers the two coldest breakpoints, and 14 or 13 raises the two
        ' warmest. Only the stronger property of each pair applies because of the ElseIf.
        If hasLife12 Then
            levelLow -= 20
            valueA -= 10
        ElseIf hasLife10 Then
            levelLow -= 10
            valueA -= 5
        End If
        If hasLife14 Then
            valueD += 20
            valueC += 10
        ElseIf hasLife13 Then
            valueD += 10
            valueC += 5
        End If
        ' Property 16 gives 50 and 33 and property 15 gives 66 and 50 for the last two
        ' breakpoints, both computed from valueF's default of 100.
        If hasLife16 Then
            valueE = CInt(valueF * 0.5)
            valueF = CInt(valueF * 0.33)
        ElseIf hasLife15 Then
            valueE = CInt(valueF * 0.66)
            valueF = CInt(valueF * 0.5)
        End If
        ' Property 17 shrinks the last two breakpoints further by 50 to 80 percent, depending on
        ' row 6 of SE_Data 156 being 0 to 3; other row values leave them alone.
        If hasLife17 Then
            If data156Row6 = 0 Then
                valueE = CInt(valueE * 0.5)
                valueF = CInt(valueF * 0.5)
            End If
            If data156Row6 = 1 Then
                valueE = CInt(valueE * 0.6)
                valueF = CInt(valueF * 0.6)
            End If
            If data156Row6 = 2 Then
                valueE = CInt(valueE * 0.7)
                valueF = CInt(valueF * 0.7)
            End If
            If data156Row6 = 3 Then
                valueE = CInt(valueE * 0.8)
                valueF = CInt(valueF * 0.8)
            End If
        End If
        ' value89 of 2 to 4 zeroes the last two breakpoints, and 5 halves them.
        If value89 >= 2 And value89 < 5 Then
            valueE = 0
            valueF = 0
        ElseIf value89 = 5 Then
            valueE = CInt(valueE / 2)
            valueF = CInt(valueF / 2)
        End If

        Dim value106 As Integer = CInt(Val(game.Data.StringListObj(slRandom86).GetData(0, 106, 2)))
        Dim minValue, maxValue As Integer
        ' When row 106 of SE_Random 86 is 1 and the middle band lies outside the map's actual
        ' temperatures, the breakpoints are spread across the real range. Example: min -30 and max
        ' 30 give -12, -6, 0, 6 and 12.
        If value106 = 1 Then
            minValue = 999
            maxValue = -999
            For hexX = 0 To mapWidth
                For hexY = 0 To mapHeight
                    If minTemp.Value(hexX, hexY) < minValue Then
                        minValue = minTemp.Value(hexX, hexY)
                    End If
                    If maxTemp.Value(hexX, hexY) > maxValue Then
                        maxValue = maxTemp.Value(hexX, hexY)
                    End If
                Next
            Next
            If (valueB + valueA) / 2 > maxValue Or (valueB + valueC) / 2 < minValue Then
                levelLow = CInt(minValue * 0.7 + maxValue * 0.3)
                valueA = CInt(minValue * 0.6 + maxValue * 0.4)
                valueB = CInt((minValue + maxValue) / 2)
                valueC = CInt(minValue * 0.4 + maxValue * 0.6)
                valueD = CInt(minValue * 0.3 + maxValue * 0.7)
            End If
        End If
        ' The middle breakpoint is always reset to the midpoint of its neighbours, overriding any
        ' value computed above.
        valueB = CInt((valueA + valueC) / 2)
        game.Data.StringListObj(slData156).SetData(0, 30, 2, levelLow, False)
        game.Data.StringListObj(slData156).SetData(0, 31, 2, valueA, False)
        game.Data.StringListObj(slData156).SetData(0, 32, 2, valueB, False)
        game.Data.StringListObj(slData156).SetData(0, 33, 2, valueC, False)
        game.Data.StringListObj(slData156).SetData(0, 34, 2, valueD, False)
        game.Data.StringListObj(slData156).SetData(0, 35, 2, valueE, False)
        game.Data.StringListObj(slData156).SetData(0, 36, 2, valueF, False)
        ' The copies limit1 to limit7 are what the severity capping by temperature reads, since
        ' the value variables are reused later.
        limit1 = levelLow
        limit2 = valueA
        limit3 = valueB
        limit4 = valueC
        limit5 = valueD
        limit6 = valueE
        limit7 = valueF

        '-----------------------------------------------------------------------------
        ' vegetation generating point values
        '-----------------------------------------------------------------------------
        Dim fertileMatrix As New AIMatrix(game.DC2AIObj)
        Dim fertileMode As Integer = 0
        ' Seeding from habitat, value89 and row 6 makes every climateRandom draw in this method
        ' repeat for the same settings.
        Dim climateRandom As New System.Random(habitat * 1000 + value89 * 100 + data156Row6 * 10)
        Dim rainAmount As Integer = 0
        ' Rain for the fertility model: 100 to 299 when the first draw is below 33 or habitat is 3
        ' or more, 50 to 149 for some habitat-2 worlds, otherwise 10 to 49.
        If climateRandom.Next(0, 100) < 33 Or habitat >= 3 Then
            rainAmount = climateRandom.Next(100, 300)
        ElseIf climateRandom.Next(0, 100) < 50 And habitat >= 2 Then
            rainAmount = climateRandom.Next(50, 150)
        Else
            rainAmount = climateRandom.Next(10, 50)
        End If
        ' The result is discarded, but the draw still advances climateRandom, so every later draw
        ' depends on it.
        climateRandom.Next(50, 250)

        Dim fertileCount, attempts, plateMode As Integer
        Dim valleyMatrix As AIMatrix
        Dim plateRandom As System.Random
        ' Fertile areas are only built for worlds with value89 above 1 and value76 below 1.
        ' Otherwise fertileMatrix is left as created.
        If value89 > 1 And value76 < 1 Then ' if generating vegetation blocks
            fertileCount = 0
            attempts = 0
            ' The layout is retried up to 10 times until more than a twentieth of the map scores
            ' above 10. Example: a 100 by 50 map needs over 250 such hexes.
            Do While fertileCount < CInt(mapWidth * mapHeight / 20) And attempts < 10
                fertileCount = 0
                attempts += 1
                ' fertileMode 1 links fertility to low ground, mode 2 to high ground, and mode 3
                ' keeps the per-hex random value. plateMode picks a plate-wide factor range.
                If climateRandom.Next(0, 100) > 50 Then
                    fertileMode = 1
                ElseIf climateRandom.Next(0, 100) > 50 Then
                    fertileMode = 2
                Else
                    fertileMode = 3
                End If
                plateMode = 0
                If climateRandom.Next(0, 100) > 66 Then
                    plateMode = 1
                ElseIf climateRandom.Next(0, 100) > 50 Then
                    plateMode = 2
                Else
                    plateMode = 3
                End If

                valueA = game.Data.FindLibVar("HeightMap", "SE_Random")
                valueB = game.Data.FindLibVar("TectonicPlates", "SE_Random")
                game.DC2AIObj.map = game.Data.MapObj(0)
                game.DC2AIObj.SetTempHexNeighbours()
                ' Valley points are scattered, with one for each valueE hexes plus one. Example:
                ' valueE 100 on 100 by 50 places 51 points with values drawn from valueF up to
                ' valueG - 1.
                valleyMatrix = New AIMatrix(game.DC2AIObj, mapWidth, mapHeight, 0, 0)
                valueE = climateRandom.Next(50, 200)
                valueF = climateRandom.Next(1, 3)
                valueG = climateRandom.Next(3, 8)
                For hexX = 0 To CInt(mapWidth * mapHeight / valueE)
                    valueC = climateRandom.Next(0, mapWidth)
                    valueD = climateRandom.Next(0, mapHeight)
                    valleyMatrix.Value(valueC, valueD) = climateRandom.Next(valueF, valueG)
                Next
                valleyMatrix.ExpandAndRemoveValueForAnyRegime(4, True)
                For hexX = 0 To mapWidth
                    For hexY = 0 To mapHeight
                        valueC = game.Data.MapObj(0).HexObj(hexX, hexY).GetHexLibVarValue(valueA)
                        ' When value78 is set, heights below 200 count as 200, which caps mode 1
                        ' at 100 - CInt(2 × sqrt 200) = 72.
                        If value78 > 0 And valueC < 200 Then
                            valueC = 200
                        End If
                        valueD = game.Data.MapObj(0).HexObj(hexX, hexY).GetHexLibVarValue(valueB)
                        valueE = climateRandom.Next(0, 90) + 10
                        valueF = 100
                        If fertileMode = 1 Then
                            ' Mode 1 example: height 400 gives 100 - 40 = 60. Deeper or lower
                            ' ground scores higher, clamped to 0 to 100.
                            valueE = 100 - CInt(2 * Math.Sqrt(valueC))
                            If valueE > 100 Then valueE = 100
                            If valueE < 0 Then valueE = 0
                        End If
                        If fertileMode = 2 Then
                            ' Mode 2 example: height 800 gives sqrt(300 × 3) = 30. Anything at or
                            ' below 500 scores 0, and the cap of 100 is reached at about 3833.
                            valueE = -500 + valueC
                            If valueE < 0 Then valueE = 0
                            valueE = CInt(Math.Sqrt(valueE * 3))
                            If valueE > 100 Then valueE = 100
                        End If
                        If plateMode = 1 Then
                            ' Seeding by the plate value gives every hex of a plate the same
                            ' factor. The ranges are 0 to 99, 30 to 89 and 50 to 89 for the three
                            ' modes.
                            plateRandom = New System.Random(valueD)
                            valueF = plateRandom.Next(0, 100)
                            If valueF > 100 Then valueF = 100
                        End If
                        If plateMode = 2 Then
                            plateRandom = New System.Random(valueD)
                            valueF = plateRandom.Next(0, 60) + 30
                            If valueF > 100 Then valueF = 100
                        End If
                        If plateMode = 3 Then
                            plateRandom = New System.Random(valueD)
                            valueF = plateRandom.Next(0, 40) + 50
                            If valueF > 100 Then valueF = 100
                        End If
                        ' Fertility is the product of the terrain and plate percentages scaled by
                        ' rainAmount. Example: 60, 70 and 200 give 60 × 70 / 100 × 2 = 84.
                        fertileMatrix.Value(hexX, hexY) = CInt(valueE * valueF / 100 * rainAmount / 100)
                        ' Hexes are counted toward the retry target before valley division, so
                        ' valleys do not affect the retry loop.
                        If fertileMatrix.Value(hexX, hexY) > 10 Then fertileCount += 1
                        ' Valley hexes are divided by one plus their valley value, so a value of 3
                        ' leaves a quarter of the fertility.
                        If valleyMatrix.Value(hexX, hexY) > 0 Then
                            fertileMatrix.Value(hexX, hexY) = CInt(fertileMatrix.Value(hexX, hexY) / (1 + valleyMatrix.Value(hexX, hexY)))
                        End If
                    Next
                Next
            Loop
            ' fertileMatrix now contains random data - represents random fertile areas
        End If

        Dim rain, temperature, rainIndex, tempIndex, code4, codeIndex, code As Integer
        For hexX = 0 To mapWidth
            For hexY = 0 To mapHeight
                rain = rainMatrix.Value(hexX, hexY)
                ' The hex temperature is the midpoint of min and max. A positive midpoint of at
                ' least 1 is forced when the maximum exceeds 8.
                temperature = CInt((minTemp.Value(hexX, hexY) + maxTemp.Value(hexX, hexY)) / 2)
                If maxTemp.Value(hexX, hexY) > 8 And temperature < 1 Then
                    temperature = 1
                End If
                ' A random cooling of at least 4 is applied to every hex before the life
                ' adjustments.
                temperature -= 4 + DrawMod.RandyNumber.Next(0, 9)
                valueA = Helper_MinimalToGoodMod(-20, 0, temperature)
                valueB = Helper_MinimalToGoodMod(20, 10, temperature)
                ' valueC is valueA scaled by valueB as a percentage. With properties 12 or 10 it
                ' warms the hex by up to 20 or 10 degrees, capped at 25 when any warming applies.
                valueC = CInt(valueA * (valueB / 100))
                If hasLife12 Then
                    temperature += CInt(20 * valueC / 100)
                    If valueC > 0 And temperature > 25 Then temperature = 25
                ElseIf hasLife10 Then
                    temperature += CInt(10 * valueC / 100)
                    If valueC > 0 And temperature > 25 Then temperature = 25
                End If
                ' Properties 14 or 13 cool hot hexes by up to 20 or 10 degrees. Property 13 only
                ' applies above 25.
                valueC = Helper_MinimalToGoodMod(15, 40, temperature)
                If hasLife14 Then
                    temperature -= CInt(20 * valueC / 100)
                ElseIf hasLife13 And temperature > 25 Then
                    temperature -= CInt(10 * valueC / 100)
                End If
                ' Property 16 adds five times the rain up to 100 and property 15 adds 2.5 times.
                ' Property 17 adds 15 per step below 4 of row 6.
                If hasLife16 Then
                    rain += 5 * Math.Min(100, rain)
                ElseIf hasLife15 Then
                    rain += CInt(2.5 * Math.Min(100, rain))
                End If
                If hasLife17 Then
                    rain += (4 - data156Row6) * 15
                End If
                ' Ice-habitat worlds replace rain and temperature from the ice range and
                ' fertility. Example: valueC 50 and fertility 80 give rain 1000, then 800, and
                ' temperature 10, then 10 - CInt(0.2 × 10) = 8.
                If habitat >= 1 And value89 > 1 Then
                    rain = 500
                    valueA = Helper_MinimalToGoodMod(iceLow, iceLow + 20, temperature)
                    valueB = Helper_MinimalToGoodMod(iceHigh, iceHigh - 20, temperature)
                    valueC = CInt(valueA * (valueB / 100))
                    rain = CInt(2000 * (valueC / 100))
                    temperature = CInt(40 * valueC / 100) - 10
                    rain = CInt(fertileMatrix.Value(hexX, hexY) / 100 * rain)
                    temperature -= CInt((100 - fertileMatrix.Value(hexX, hexY)) / 100 * Math.Abs(temperature))
                End If
                ' Rain is turned into a table row. Bands from 40 to 300 mix neighbouring rows at
                ' random, and above 300 the row grows every 200 units. Example: rain 800 gives 5 +
                ' CInt(3) = 8, capped at 48.
                If rain <= 0 Then
                    rainIndex = 1
                ElseIf rain <= 20 Then
                    rainIndex = 2
                ElseIf rain <= 40 Then
                    rainIndex = 3
                ElseIf rain <= 80 Then
                    If DrawMod.RandyNumber.Next(0, 100) < 50 Then
                        rainIndex = 3
                    Else
                        rainIndex = 4
                    End If
                ElseIf rain <= 110 Then
                    If DrawMod.RandyNumber.Next(0, 100) < 33 Then
                        rainIndex = 5
                    Else
                        rainIndex = 4
                    End If
                ElseIf rain <= 200 Then
                    If DrawMod.RandyNumber.Next(0, 100) < 50 Then
                        rainIndex = 4
                    Else
                        rainIndex = 5
                    End If
                ElseIf rain <= 300 Then
                    If DrawMod.RandyNumber.Next(0, 100) < 33 Then
                        rainIndex = 4
                    Else
                        rainIndex = 5
                    End If
                Else
                    rainIndex = 5 + CInt((rain - 200) / 200)
                    If rainIndex > 48 Then rainIndex = 48
                End If

                ' Temperature becomes a column in steps of 5 from -15. Example: 10 gives 2 +
                ' CInt(5) = 7. Values at -15 or below map to 1 and values from 70 map to 19.
                If temperature <= -15 Then
                    tempIndex = 1
                ElseIf temperature >= 70 Then
                    tempIndex = 19
                Else
                    tempIndex = 2 + CInt((temperature + 15) / 5)
                End If

                ' Worlds without ice habitat and with value76 below 1 shift warm columns down. A
                ' positive value122 raises the rain row, with extra steps for rivers and sometimes
                ' coasts. Other worlds only get the river and coast steps, with a higher coast
                ' chance.
                If value76 < 1 And value89 = 1 Then
                    If tempIndex > 6 Then tempIndex -= 1
                    If tempIndex > 7 And value41 < 50 Then tempIndex -= 1
                    If value122 > 0 Then
                        If rainIndex < 20 Then rainIndex += 1
                        If game.HandyFunctionsObj.HasHexRiver(hexX, hexY, 0) Then rainIndex += 1
                        If DrawMod.RandyNumber.Next(0, 100) < 25 AndAlso game.HandyFunctionsObj.IsHexNextToSea(hexX, hexY, 0) Then rainIndex += 1
                    End If
                Else
                    If game.HandyFunctionsObj.HasHexRiver(hexX, hexY, 0) Then rainIndex += 1
                    If DrawMod.RandyNumber.Next(0, 100) < 45 AndAlso game.HandyFunctionsObj.IsHexNextToSea(hexX, hexY, 0) Then rainIndex += 1
                End If
                If rainIndex > 48 Then rainIndex = 48
                ' The dat2 table maps the rain row and temperature column to a severity type. The
                ' code below treats 0 and 4 to 8 plus 21 as the ordered severity steps.
                valueA = CInt(Val(game.Data.StringListObj(slDat2).Data(rainIndex, tempIndex)))
                code4 = Helper_GetNumericCode(microClimate.Value(hexX, hexY), 4)
                ' Micro-climate codes are applied when position 4 is 1, or on a random half of
                ' hexes. Positions 1 to 3 are read in turn; position 2 only counts on river hexes
                ' and position 3 only next to sea.
                If code4 = 1 Or DrawMod.RandyNumber.Next(0, 100) < 50 Then
                    codeIndex = 1
                    codeIndex = 1
                    Do
                        code = Helper_GetNumericCode(microClimate.Value(hexX, hexY), codeIndex)
                        If codeIndex = 2 Then
                            If Not game.HandyFunctionsObj.HasHexRiver(hexX, hexY, 0) Then code = 0
                        End If
                        If codeIndex = 3 AndAlso Not game.HandyFunctionsObj.IsHexNextToSea(hexX, hexY, 0) Then
                            code = 0
                        End If
                        If code = 1 And 0 Then
                            If valueA = 3 And codeIndex >= 2 Then
                                valueA = 4 ' if immature climate then replace with a lower severity step
                            ElseIf valueA = 5 Then
                                valueA = 6
                            ElseIf valueA = 6 Then
                                valueA = 7
                            ElseIf valueA = 7 Then
                                valueA = 8
                            ElseIf valueA = 8 Then
                                valueA = 21
                            End If
                            If valueA = 5 Then
                                valueA = 6
                            ElseIf valueA = 6 Then
                                valueA = 7
                            ElseIf valueA = 7 Then
                                valueA = 8
                            ElseIf valueA = 8 Then
                                valueA = 21
                            End If
                        ElseIf code = 2 Then
                            ' Code 2 moves severity one step up the chain 5, 6, 7, 8, 21. Type 3
                            ' becomes 4, but only from the river or coast position.
                            If valueA = 3 And codeIndex >= 2 Then
                                valueA = 4
                            ElseIf valueA = 5 Then
                                valueA = 6
                            ElseIf valueA = 6 Then
                                valueA = 7
                            ElseIf valueA = 7 Then
                                valueA = 8
                            ElseIf valueA = 8 Then
                                valueA = 21
                            End If
                        ElseIf code = 3 Then
                            ' Code 3 moves severity one step down the same chain, with 5 falling
                            ' to 4.
                            If valueA = 5 Then
                                valueA = 4
                            ElseIf valueA = 6 Then
                                valueA = 5
                            ElseIf valueA = 7 Then
                                valueA = 6
                            ElseIf valueA = 8 Then
                                valueA = 7
                            ElseIf valueA = 21 Then
                                valueA = 8
                            End If
                        ElseIf code = 4 Then
                            ' Code 4 moves two steps down, stopping at 4. Example: 7 becomes 5 and
                            ' 6 becomes 4.
                            If valueA = 5 Then
                                valueA = 4
                            ElseIf valueA = 6 Then
                                valueA = 4
                            ElseIf valueA = 7 Then
                                valueA = 5
                            ElseIf valueA = 8 Then
                                valueA = 6
                            ElseIf valueA = 21 Then
                                valueA = 7
                            End If
                        ElseIf code = 5 Then
                            ' Code 5 pulls every step from 5 to 8 down to 4 and turns 21 into 5.
                            If valueA = 5 Then
                                valueA = 4
                            ElseIf valueA = 6 Then
                                valueA = 4
                            ElseIf valueA = 7 Then
                                valueA = 4
                            ElseIf valueA = 8 Then
                                valueA = 4
                            ElseIf valueA = 21 Then
                                valueA = 5
                            End If
                        End If
                        codeIndex += 1
                    Loop While codeIndex <= 3
                End If
                ' The uncapped severity is kept here; it is written to AreaCode 7 after the
                ' landscape lookup.
                rawVegMatrix.Value(hexX, hexY) = valueA
                ' Habitat caps severity. Level 3 turns 21 into 8, level 2 turns 7 and above into
                ' 6, level 1 turns 5 and above into 4, and level 0 turns 4 and above into 0.
                If habitat = 3 And valueA = 21 Then valueA = 8
                If habitat = 2 And (valueA = 21 Or valueA = 8 Or valueA = 7) Then valueA = 6
                If habitat = 1 And (valueA = 21 Or valueA = 8 Or valueA = 7 Or valueA = 6 Or valueA = 5) Then valueA = 4
                If habitat = 0 And (valueA = 21 Or valueA = 8 Or valueA = 7 Or valueA = 6 Or valueA = 5 Or valueA = 4) Then valueA = 0
                vegMatrix.Value(hexX, hexY) = valueA
            Next
        Next ' = severity type associated with each hexagon

        For hexX = 0 To mapWidth
            For hexY = 0 To mapHeight
                valueA = 0
                ' Each hex is rated against the breakpoints. Very warm minima and very cold maxima
                ' give 0, the edge bands give 4 to 6, and 99 marks hexes inside the middle range,
                ' which no rule below lowers.
                If minTemp.Value(hexX, hexY) > limit5 + 15 Then
                    valueA = 0
                ElseIf minTemp.Value(hexX, hexY) > limit5 Then
                    valueA = 4
                ElseIf minTemp.Value(hexX, hexY) > (limit4 + limit5) / 2 Then
                    valueA = 5
                ElseIf minTemp.Value(hexX, hexY) > limit4 Then
                    valueA = 6
                ElseIf minTemp.Value(hexX, hexY) >= limit2 Or maxTemp.Value(hexX, hexY) > limit2 Then
                    valueA = 99
                ElseIf maxTemp.Value(hexX, hexY) >= (limit1 + limit2) / 2 Then
                    valueA = 6
                ElseIf maxTemp.Value(hexX, hexY) >= limit1 Then
                    valueA = 5
                ElseIf maxTemp.Value(hexX, hexY) >= limit1 - 15 Then
                    valueA = 4
                Else
                    valueA = 0
                End If
                ' The checks run from the highest severity down and each compares the current
                ' value, so one hex can drop several steps. Example: 21 with a rating of 0 drops
                ' straight to 0; 6 with a rating of 4 becomes 4 and then stops, since 4 is not 3
                ' or less.
                If vegMatrix.Value(hexX, hexY) = 21 And valueA <= 6 Then
                    vegMatrix.Value(hexX, hexY) = valueA
                End If
                If vegMatrix.Value(hexX, hexY) = 8 And valueA <= 6 Then
                    vegMatrix.Value(hexX, hexY) = valueA
                End If
                If vegMatrix.Value(hexX, hexY) = 7 And valueA <= 6 Then
                    vegMatrix.Value(hexX, hexY) = valueA
                End If
                If vegMatrix.Value(hexX, hexY) = 6 And valueA <= 5 Then
                    vegMatrix.Value(hexX, hexY) = valueA
                End If
                If vegMatrix.Value(hexX, hexY) = 5 And valueA <= 4 Then
                    vegMatrix.Value(hexX, hexY) = valueA
                End If
                If vegMatrix.Value(hexX, hexY) = 4 And valueA <= 3 Then
                    vegMatrix.Value(hexX, hexY) = valueA
                End If
            Next
        Next

        For hexX = 0 To mapWidth
            For hexY = 0 To mapHeight
                valueA = game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType
                valueB = vegMatrix.Value(hexX, hexY)
                valueC = -1
                ' The whole dat3 list is scanned without stopping, so the last matching row for
                ' the landscape and severity wins. Rows needing a higher habitat than the world
                ' has are ignored.
                For idx = 0 To game.Data.StringListObj(slDat3).Length
                    If CInt(Val(game.Data.StringListObj(slDat3).Data(idx, 0))) = valueA AndAlso CInt(Val(game.Data.StringListObj(slDat3).Data(idx, 1))) = valueB AndAlso CInt(Val(game.Data.StringListObj(slDat3).Data(idx, 3))) <= habitat Then
                        valueC = CInt(Val(game.Data.StringListObj(slDat3).Data(idx, 2)))
                    End If
                Next
                If valueC > -1 Then
                    game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType = valueC
                End If
                ' AreaCode 7 receives the severity from before the habitat cap and the temperature
                ' downgrade.
                game.Data.MapObj(0).HexObj(hexX, hexY).AreaCode(7) = rawVegMatrix.Value(hexX, hexY)
            Next
        Next
        ' now do here additional overrides
        For hexX = 0 To mapWidth
            ' A second lookup on the already replaced types lets dat3 chain two replacements, such
            ' as A to B in the first pass and B to C here.
            For hexY = 0 To mapHeight
                valueA = game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType
                valueB = vegMatrix.Value(hexX, hexY)
                valueC = -1
                For idx = 0 To game.Data.StringListObj(slDat3).Length
                    If CInt(Val(game.Data.StringListObj(slDat3).Data(idx, 0))) = valueA AndAlso CInt(Val(game.Data.StringListObj(slDat3).Data(idx, 1))) = valueB AndAlso CInt(Val(game.Data.StringListObj(slDat3).Data(idx, 3))) <= habitat Then ' only replace if we have enough tech / habitat
                        valueC = CInt(Val(game.Data.StringListObj(slDat3).Data(idx, 2)))
                    End If
                Next
                If valueC > -1 Then
                    game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType = valueC
                End If
            Next
        Next

        For hexX = 0 To mapWidth
            For hexY = 0 To mapHeight
                valueA = game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType
                valueB = vegMatrix.Value(hexX, hexY)
                valueC = -1
                For idx = 0 To game.Data.StringListObj(slDat3).Length
                    ' Rows with severity 0 and column 4 set to 1 mark a landscape type as one that
                    ' may not carry rivers.
                    If CInt(Val(game.Data.StringListObj(slDat3).Data(idx, 0))) = valueA AndAlso CInt(Val(game.Data.StringListObj(slDat3).Data(idx, 1))) = 0 AndAlso CInt(Val(game.Data.StringListObj(slDat3).Data(idx, 4))) = 1 Then
                        valueC = 1
                    End If
                Next
                If valueC > -1 Then
                    ' clears restricted rivers
                    dir = 1
                    Do
                        ' Removing a river clears both halves of the edge. Directions here run 1
                        ' to 6 with array index dir - 1, so direction 2 pairs with the neighbour's
                        ' direction 5, index 4.
                        If game.Data.MapObj(0).HexObj(hexX, hexY).RiverType(dir - 1) > -1 Then
                            game.Data.MapObj(0).HexObj(hexX, hexY).RiverType(dir - 1) = -1
                            neighbour = game.HandyFunctionsObj.HexNeighbour(hexX, hexY, 0, dir)
                            If neighbour.onmap Then
                                oppositeDir = dir + 3
                                If oppositeDir > 6 Then oppositeDir -= 6
                                game.Data.MapObj(0).HexObj(neighbour.x, neighbour.y).RiverType(oppositeDir - 1) = -1
                            End If
                        End If
                        dir += 1
                    Loop Until dir > 6
                End If
            Next
        Next

        '---------------------------------------------------------------------------------------
        ' remove variety from landscapes
        '---------------------------------------------------------------------------------------
        If value54 < 1 Or value41 < 1 Then
            For hexX = 0 To mapWidth
                For hexY = 0 To mapHeight
                    valueA = game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType
                    valueC = -1
                    If valueA = 8 Then valueC = 0
                    If valueA = 14 Then valueC = 10
                    If valueC > -1 Then
                        game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType = valueC
                    End If
                Next
            Next
        End If

        If writeVegToOrigLandscapes = 1 Then
            For hexX = 0 To mapWidth
                For hexY = 0 To mapHeight
                    ' The current types become the new originalLandscape, so the next call's reset
                    ' starts from this vegetation.
                    game.Data.MapObj(0).HexObj(hexX, hexY).SetHexLibVarValue(origLandscapeVar, game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType)
                Next
            Next
            For hexX = 0 To mapWidth
                For hexY = 0 To mapHeight
                    ' Edges of type-44 hexes that face any other type get river type 11. Here dir
                    ' runs 0 to 5, matching RiverType directly, and HexNeighbour is called with
                    ' dir + 1.
                    If game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType = 44 Then
                        dir = 0
                        Do
                            neighbour = game.HandyFunctionsObj.HexNeighbour(hexX, hexY, 0, dir + 1)
                            If neighbour.onmap AndAlso game.Data.MapObj(0).HexObj(neighbour.x, neighbour.y).LandscapeType <> 44 Then
                                game.Data.MapObj(0).HexObj(hexX, hexY).RiverType(dir) = 11
                            End If
                            dir += 1
                        Loop Until dir > 5
                    End If
                Next
            Next
        End If

        Dim plantColor As Integer = 5
        Dim seaColor As Integer = 5
        Dim farmColor As Boolean = False
        ' The plant colour is chosen only for worlds with life and habitat and value76 below 1.
        ' value1 picks a band, value89 of 2, 3 or 5 overrides it, and climateRandom then varies
        ' some colours.
        If value66 > 0 And habitat > 0 And value76 < 1 Then
            If value1 <= 10 Then
                plantColor = 1
                If value89 = 5 Then plantColor = 1 ' typical arctic = desert type climate
            ElseIf value1 <= 20 Then
                plantColor = 2
                If value89 = 5 Then plantColor = 1
            ElseIf value1 <= 30 Then
                plantColor = 3
                If value89 = 2 Then plantColor = 1
                If value89 = 3 Then plantColor = 1
                If value89 = 5 Then plantColor = 1
            ElseIf value1 <= 40 Then
                plantColor = 4
                If value89 = 2 Then plantColor = 8
                If value89 = 5 Then plantColor = 1
            ElseIf value1 <= 50 Then
                plantColor = 5
                If value89 = 2 Then plantColor = 6
                If value89 = 3 Then plantColor = 3
                If value89 = 5 Then plantColor = 1
            ElseIf value1 <= 60 Then
                plantColor = 5
                If value89 = 2 Then plantColor = 6
                If value89 = 3 Then plantColor = 3
                If value89 = 5 Then plantColor = 1
            ElseIf value1 <= 70 Then
                plantColor = 6
                If value89 = 2 Then plantColor = 7
                If value89 = 3 Then plantColor = 2
                If value89 = 5 Then plantColor = 1
            ElseIf value1 <= 80 Then
                plantColor = 6
                If value89 = 2 Then plantColor = 7
                If value89 = 3 Then plantColor = 2
                If value89 = 5 Then plantColor = 1
            ElseIf value1 <= 90 Then
                plantColor = 7
                If value89 = 3 Then plantColor = 1
            ElseIf value1 <= 100 Then
                plantColor = 8
                If value89 = 3 Then plantColor = 3
                If value89 = 5 Then plantColor = 7
            ElseIf value1 <= 110 Then
                plantColor = 9
                If value89 = 3 Then plantColor = 1
                If value89 = 5 Then plantColor = 7
            End If
            ' Each colour has a fixed pair of alternatives. Example: 7 becomes 8 when the first
            ' draw exceeds 66, 9 when a second draw exceeds 50, and otherwise stays 7.
            If plantColor = 7 Then
                If climateRandom.Next(0, 100) > 66 Then
                    plantColor = 8
                ElseIf climateRandom.Next(0, 100) > 50 Then
                    plantColor = 9
                End If
            ElseIf plantColor = 1 Then
                If climateRandom.Next(0, 100) > 66 Then
                    plantColor = 2
                ElseIf climateRandom.Next(0, 100) > 50 Then
                    plantColor = 3
                End If
            ElseIf plantColor = 3 Then
                If climateRandom.Next(0, 100) > 66 Then
                    plantColor = 2
                ElseIf climateRandom.Next(0, 100) > 50 Then
                    plantColor = 4
                End If
            ElseIf plantColor = 2 Then
                If climateRandom.Next(0, 100) > 66 Then
                    plantColor = 1
                ElseIf climateRandom.Next(0, 100) > 50 Then
                    plantColor = 3
                End If
            ElseIf plantColor = 6 Then
                If climateRandom.Next(0, 100) > 66 Then
                    plantColor = 4
                ElseIf climateRandom.Next(0, 100) > 50 Then
                    plantColor = 7
                End If
            End If
            ' None of the variations produces 5, and 5 itself is split evenly into 4 and 6, so
            ' inside this branch plantColor never ends as 5.
            If plantColor = 5 Then
                If climateRandom.Next(0, 100) > 50 Then
                    plantColor = 4
                Else
                    plantColor = 6
                End If
            End If
        Else
            plantColor = 5
        End If
        ' Sea colour is only set when value84 is below 1. Worlds with life derive it from the
        ' plant colour; others take it from the value1 band, and bands above 110 keep the default
        ' of 5.
        If value84 < 1 Then
            If value66 > 0 Or habitat > 0 Then
                If plantColor = 1 Then
                    seaColor = 6
                ElseIf plantColor = 2 Then
                    seaColor = 4
                ElseIf plantColor = 3 Then
                    seaColor = 3
                ElseIf plantColor = 4 Then
                    seaColor = 3
                ElseIf plantColor = 5 Then
                    seaColor = 5
                ElseIf plantColor = 6 Then
                    seaColor = 5
                ElseIf plantColor = 7 Then
                    seaColor = 1
                ElseIf plantColor = 8 Then
                    seaColor = 4
                ElseIf plantColor = 9 Then
                    seaColor = 4
                End If
            ElseIf value1 <= 10 Then
                seaColor = 1
            ElseIf value1 <= 20 Then
                seaColor = 1
            ElseIf value1 <= 30 Then
                seaColor = 1
            ElseIf value1 <= 40 Then
                seaColor = 1
            ElseIf value1 <= 50 Then
                seaColor = 2
            ElseIf value1 <= 60 Then
                seaColor = 2
            ElseIf value1 <= 70 Then
                seaColor = 2
            ElseIf value1 <= 80 Then
                seaColor = 2
            ElseIf value1 <= 90 Then
                seaColor = 3
            ElseIf value1 <= 100 Then
                seaColor = 3
            ElseIf value1 <= 110 Then
                seaColor = 4
            End If
        End If
        ' Farm colours need rows 2 to 4 of SE_Data 156 all at 1 or less, plus life and habitat.
        If data156Row2 <= 1 And data156Row3 <= 1 And data156Row4 <= 1 AndAlso value66 > 0 And habitat > 0 Then
            farmColor = True
        End If
        Dim rockColor As Boolean = False
        Dim rockColorNr As Integer = 0
        ' The rock colour needs value78 and value19 set, no life, and a map under 40 rows tall.
        If value78 > 0 AndAlso value66 < 1 AndAlso value19 > 0 AndAlso game.Data.MapObj(0).MapHeight < 40 Then
            rockColor = True
            rockColorNr = 1
        End If

        Dim rusty1 As Boolean = False
        Dim rusty2 As Boolean = False
        Dim cracked1 As Boolean = False
        Dim cracked2 As Boolean = False
        Dim morgana1 As Boolean = False
        Dim morgana2 As Boolean = False
        Dim hydra1 As Boolean = False
        Dim alien1, alien2, alien3 As Boolean
        ' The rusty threshold is drawn from 100 to 119. value15 more than 40 above it sets both
        ' flags, more than 20 above sets rusty2, and just above sets one of the two at random.
        valueA = climateRandom.Next(0, 20) + 100
        If value15 > valueA + 40 Then
            rusty1 = True
            rusty2 = True
        ElseIf value15 > valueA + 20 Then
            rusty2 = True
        ElseIf value15 > valueA Then
            If climateRandom.Next(0, 100) > 50 Then
                rusty2 = True
            Else
                rusty1 = True
            End If
        End If

        ' Cracked flags compare value19 with 1, 3 and 5 times a draw from 0 to 499. Example: a
        ' draw of 100 and value19 350 set cracked2 only.
        valueB = climateRandom.Next(0, 500)
        If value19 > valueB * 5 Then
            cracked2 = True
            cracked1 = True
        ElseIf value19 > valueB * 3 Then
            cracked2 = True
        ElseIf value19 > valueB Then
            cracked1 = True
        End If
        ' When both cracked flags are set, one rusty and cracked pair is dropped together.
        ' Afterwards a cracked flag always clears the rusty flag of the same number.
        If cracked2 And cracked1 Then
            If rusty2 Then
                rusty2 = False
                cracked2 = False
            ElseIf rusty1 Then
                rusty1 = False
                cracked1 = False
            End If
        End If
        If cracked1 Then rusty1 = False
        If cracked2 Then rusty2 = False

        alien1 = False
        alien2 = False
        alien3 = False
        If habitat > 0 And value66 > 0 Then
            ' One draw from 0 to 139 picks at most one alien variant or morgana mix. Draws of 90
            ' and above set none of these.
            valueA = climateRandom.Next(0, 140)
            If valueA < 20 Then
                alien1 = True
            ElseIf valueA < 40 Then
                alien2 = True
            ElseIf valueA < 60 Then
                alien3 = True
            ElseIf valueA < 80 Then
                morgana1 = True
                If DrawMod.RandyNumber.Next(0, 100) < 20 Then
                    morgana2 = True
                End If
            ElseIf valueA < 90 Then
                morgana2 = True
                If DrawMod.RandyNumber.Next(0, 100) < 50 Then
                    morgana1 = True
                End If
            End If
        ElseIf valueA < 110 Then
            hydra1 = True
        End If
        If value79 = 23 Then
            morgana1 = True
            morgana2 = True
        ElseIf value54 < DrawMod.RandyNumber.Next(0, 400) Or value54 > 100 And DrawMod.RandyNumber.Next(0, 100) < 10 Then
            If Not (alien1 Or alien2 Or alien3) Then
                If DrawMod.RandyNumber.Next(0, 100) < 50 Then
                    morgana1 = True
                End If
                If DrawMod.RandyNumber.Next(0, 100) < 20 Then
                    morgana2 = True
                End If
            End If
        End If
        ' value79 of 22 forces hydra1 and picks plant colour 2, 3 or 5. A 5 chosen here is kept,
        ' since the split of 5 into 4 and 6 already ran.
        If value79 = 22 Then
            hydra1 = True
            If DrawMod.RandyNumber.Next(0, 100) < 33 Then
                plantColor = 2
            ElseIf DrawMod.RandyNumber.Next(0, 100) < 50 Then
                plantColor = 3
            Else
                plantColor = 5
            End If
        ElseIf value54 > DrawMod.RandyNumber.Next(1500, 6000) Or value54 > 1200 And DrawMod.RandyNumber.Next(0, 100) < 10 Then
            If Not (alien1 Or alien2 Or alien3) Then
                If DrawMod.RandyNumber.Next(0, 100) < 50 Then
                    hydra1 = True
                End If
            End If
        End If
        ' morgana2 clears every rusty and cracked flag, so those never appear together with it.
        If morgana2 Then
            cracked1 = False
            cracked2 = False
            rusty1 = False
            rusty2 = False
        End If
        For idx = 0 To game.Data.StringListObj(slData369).Length
            ' Every row of SE_Data 369 is first switched off in column 0, then switched on if its
            ' lowercased column 8 contains any active tag. Tags are matched as substrings.
            game.Data.StringListObj(slData369).Data(idx, 0) = "0"
            If hydra1 AndAlso InStr(LCase(game.Data.StringListObj(slData369).Data(idx, 8)), "hydra1") > 0 Then
                game.Data.StringListObj(slData369).Data(idx, 0) = "1"
            End If
            If morgana1 AndAlso InStr(LCase(game.Data.StringListObj(slData369).Data(idx, 8)), "morgana1") > 0 Then
                game.Data.StringListObj(slData369).Data(idx, 0) = "1"
            End If
            If morgana2 AndAlso InStr(LCase(game.Data.StringListObj(slData369).Data(idx, 8)), "morgana2") > 0 Then
                game.Data.StringListObj(slData369).Data(idx, 0) = "1"
            End If
            If rusty1 AndAlso InStr(LCase(game.Data.StringListObj(slData369).Data(idx, 8)), "rusty1") > 0 Then
                game.Data.StringListObj(slData369).Data(idx, 0) = "1"
            End If
            If cracked1 AndAlso InStr(LCase(game.Data.StringListObj(slData369).Data(idx, 8)), "cracked1") > 0 Then
                game.Data.StringListObj(slData369).Data(idx, 0) = "1"
            End If
            If alien1 AndAlso InStr(LCase(game.Data.StringListObj(slData369).Data(idx, 8)), "alien1") > 0 Then
                game.Data.StringListObj(slData369).Data(idx, 0) = "1"
            End If
            If rusty2 AndAlso InStr(LCase(game.Data.StringListObj(slData369).Data(idx, 8)), "rusty2") > 0 Then
                game.Data.StringListObj(slData369).Data(idx, 0) = "1"
            End If
            If cracked2 AndAlso InStr(LCase(game.Data.StringListObj(slData369).Data(idx, 8)), "cracked2") > 0 Then
                game.Data.StringListObj(slData369).Data(idx, 0) = "1"
            End If
            If alien2 AndAlso InStr(LCase(game.Data.StringListObj(slData369).Data(idx, 8)), "alien2") > 0 Then
                game.Data.StringListObj(slData369).Data(idx, 0) = "1"
            End If
            If alien3 AndAlso InStr(LCase(game.Data.StringListObj(slData369).Data(idx, 8)), "alien3") > 0 Then
                game.Data.StringListObj(slData369).Data(idx, 0) = "1"
            End If
            ' Colour tags combine a fixed word with the chosen number. Example: plantColor 4
            ' switches on rows whose tag text contains plantcolor4.
            If InStr(LCase(game.Data.StringListObj(slData369).Data(idx, 8)), "plantcolor" & plantColor.ToString()) > 0 Then
                game.Data.StringListObj(slData369).Data(idx, 0) = "1"
            End If
            If InStr(LCase(game.Data.StringListObj(slData369).Data(idx, 8)), "seacolor" & seaColor.ToString()) > 0 Then
                game.Data.StringListObj(slData369).Data(idx, 0) = "1"
            End If
            If farmColor AndAlso InStr(LCase(game.Data.StringListObj(slData369).Data(idx, 8)), "farmcolor" & plantColor.ToString()) > 0 Then
                game.Data.StringListObj(slData369).Data(idx, 0) = "1"
            End If
            If rockColor AndAlso InStr(LCase(game.Data.StringListObj(slData369).Data(idx, 8)), "rockcolor" & rockColorNr.ToString()) > 0 Then
                game.Data.StringListObj(slData369).Data(idx, 0) = "1"
            End If
        Next

        valueA = game.Data.FindLibVar("GeologicalRain", "SE_Random")
        ' Without value78, landscape-0 hexes whose GeologicalRain value beats a threshold become
        ' type 2. A value above half the threshold can still pass a random test.
        If value78 < 1 Then
            For hexX = 0 To mapWidth
                For hexY = 0 To mapHeight
                    valueC = game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType
                    If valueC = 0 Then
                        ' determine if there is rain
                        valueB = game.Data.MapObj(0).HexObj(hexX, hexY).GetHexLibVarValue(valueA)
                        ' Threshold example: value18 1200, value53 30 and value24 15 give 600 × 2
                        ' × 1 = 1200, then 1.25 times for value18 of 1000 or more, so 1500. A hex
                        ' at 1600 always converts; one at 900 converts only when the draw from 0
                        ' to 4499 falls below 900.
                        valueD = CInt(value18 / 2 * (Math.Max(15, value53) / 15) * (15 / Math.Max(15, value24)))
                        If value18 >= 1000 Then valueD = CInt(valueD * 1.25)
                        If value18 >= 2000 Then valueD = CInt(valueD * 1.45)
                        If value18 >= 3000 Then valueD = CInt(valueD * 1.65)
                        If value18 >= 4000 Then valueD = CInt(valueD * 1.85)
                        If valueB > valueD Then
                            game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType = 2
                        ElseIf valueB > climateRandom.Next(0, valueD * 3) And valueB > valueD / 2 Then
                            game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType = 2
                        End If
                    End If
                Next
            Next
        End If

        Dim varA As Integer = game.Data.FindLibVar("HeightMap", "SE_Random")
        Dim varB As Integer = game.Data.FindLibVar("TectonicPlates", "SE_Random")
        Dim count6, count7 As Integer
        Dim plateRandom2 As System.Random
        For hexX = 0 To mapWidth
            For hexY = 0 To mapHeight
                ' Neighbours of type 6 and 7 are counted first, because they add to the score of
                ' open hexes and decide whether the random plate effects apply.
                count6 = 0
                count7 = 0
                dir = 1
                Do
                    neighbour = game.HandyFunctionsObj.HexNeighbour(hexX, hexY, 0, dir)
                    If neighbour.onmap Then
                        If game.Data.MapObj(0).HexObj(neighbour.x, neighbour.y).LandscapeType = 6 Then
                            count6 += 1
                        End If
                        If game.Data.MapObj(0).HexObj(neighbour.x, neighbour.y).LandscapeType = 7 Then
                            count7 += 1
                        End If
                    End If
                    dir += 1
                Loop Until dir > 6
                valueC = game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType
                If valueC = 0 Or valueC = 40 Then
                    valueB = game.Data.MapObj(0).HexObj(hexX, hexY).GetHexLibVarValue(varA)
                    valueE = game.Data.MapObj(0).HexObj(hexX, hexY).GetHexLibVarValue(varB)
                    valueF = CInt(Val(game.Data.StringListObj(slRandom85).GetData(0, valueE, 3)))
                    ' The score mixes height and a plate value from SE_Random 85. Example: height
                    ' 800 and plate value 20 give 80 + 40 = 120; one type-6 neighbour adds 30 and
                    ' value19 500 subtracts 100, leaving 50, short of the 125 needed for type 4.
                    valueG = CInt(valueB / 10 + valueF * 2)
                    ' The seed depends on the game ID and the plate value, so every hex with the
                    ' same plate value gets the same roll within one game.
                    plateRandom2 = New System.Random(game.Data.GameID * valueF)
                    valueH = plateRandom2.Next(0, 100)
                    ' Only hexes without type 6 or 7 neighbours get the roll effects: sharp cuts
                    ' for high draws and boosts of up to 1500 for low ones.
                    If count6 < 1 And count7 < 1 Then
                        If valueH >= 80 Then
                            valueG = CInt(valueG / 10)
                        ElseIf valueH >= 60 Then
                            valueG = CInt(valueG / 2)
                        ElseIf valueH < 10 Then
                            valueG += 1500
                        ElseIf valueH < 20 Then
                            valueG += 300
                        ElseIf valueH < 30 Then
                            valueG += 50
                        End If
                    End If
                    valueG += count6 * 30
                    valueG += count7 * 60
                    valueG -= CInt(value19 / 5)
                    If valueG >= 125 Then
                        game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType = 4
                    End If
                End If
            Next
        Next

        varA = game.Data.FindLibVar("TemperatureMapWinter", "SE_Random")
        varB = game.Data.FindLibVar("TemperatureMapSummer", "SE_Random")
        Dim varC As Integer = game.Data.FindLibVar("TemperatureMap", "SE_Random")
        Dim varD As Integer = game.Data.FindLibVar("Special", "SE_Data")
        Dim specialValue, side As Integer
        Dim doSide As Boolean
        For hexX = 0 To mapWidth
            ' Rows are visited in pairs, one from the top edge and one from the bottom, moving
            ' toward the middle. Sea hexes then see frozen neighbours nearer the edges before they
            ' are tested.
            For row As Integer = 0 To CInt(Math.Ceiling(mapHeight / 2))
                side = 0
                Do
                    doSide = True
                    If side = 0 Then hexY = row
                    If side = 1 Then hexY = mapHeight - row
                    If mapHeight Mod 2 > 0 AndAlso (row = mapHeight - row And side = 1) Then
                        doSide = False
                    End If
                    If doSide Then
                        valueC = game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType
                        ' Only these land and water types can freeze into type 44.
                        If valueC = 2 Or valueC = 4 Or valueC = 38 Or valueC = 6 Or valueC = 7 Or valueC = 23 Or valueC = 25 Or valueC = 26 Or valueC = 40 Or valueC = 35 Or valueC = 50 Or valueC = 49 Or valueC = 1 Then
                            valueD = game.Data.MapObj(0).HexObj(hexX, hexY).GetHexLibVarValue(varA)
                            valueE = game.Data.MapObj(0).HexObj(hexX, hexY).GetHexLibVarValue(varB)
                            valueF = game.Data.MapObj(0).HexObj(hexX, hexY).GetHexLibVarValue(varC)
                            specialValue = game.Data.MapObj(0).HexObj(hexX, hexY).GetHexLibVarValue(varD)
                            ' The cold score starts from the warmest of the winter, summer and
                            ' annual temperatures, plus a value18 term scaled by 100 / value17.
                            valueG = Math.Max(valueD, Math.Max(valueE, valueF))
                            valueG += CInt(value18 * (100 / value17) / 500)
                            valueI = 0
                            ' valueI is the row distance from the nearest top or bottom edge.
                            ' valueH adds a warming that grows from 0 at the edge to its full size
                            ' in the middle. Example: value18 1000 and value17 100 give (4 + 12) ×
                            ' 0.5 = 8 at a quarter of the map height.
                            If hexY < mapHeight / 2 Then
                                valueH = CInt((CInt(value18 * (100 / value17) / 250) + 12) * (hexY / (mapHeight / 2)))
                                valueI = hexY
                            Else
                                valueH = CInt((CInt(value18 * (100 / value17) / 250) + 12) * ((mapHeight / 2 - (hexY - mapHeight / 2)) / (mapHeight / 2)))
                                valueI = CInt(mapHeight / 2 - (hexY - mapHeight / 2))
                            End If
                            valueG += valueH
                            ' Distance from the edge measured in fractions of value24 adds up to
                            ' 44 points for types up to 4 and up to 22 for the others.
                            If valueC <= 4 Then
                                If valueI >= CInt(value24 / 15) Then valueG += 1
                                If valueI >= CInt(value24 / 10) Then valueG += 1
                                If valueI >= CInt(value24 / 8) Then valueG += 2
                                If valueI >= CInt(value24 / 5) Then valueG += 3
                                If valueI >= CInt(value24 / 4) Then valueG += 5
                                If valueI >= CInt(value24 / 3) Then valueG += 8
                                If valueI >= CInt(value24 / 2) Then valueG += 11
                                If valueI >= value24 Then valueG += 13
                            Else
                                If valueI >= CInt(value24 / 8) Then valueG += 1
                                If valueI >= CInt(value24 / 5) Then valueG += 1
                                If valueI >= CInt(value24 / 4) Then valueG += 2
                                If valueI >= CInt(value24 / 3) Then valueG += 4
                                If valueI >= CInt(value24 / 2) Then valueG += 6
                                If valueI >= value24 Then valueG += 8
                            End If
                            valueG += climateRandom.Next(0, 5)
                            valueG += CInt(value18 / 700 * value53)
                            If Not game.Data.LandscapeTypeObj(valueC).IsSea Then
                                ' Open types freeze when the score drops below 0. Type 6 needs a
                                ' score below -value18 / 400 and type 7 below -value18 / 200.
                                ' Example: value18 2000 gives -5 and -10.
                                If valueC <= 4 Or valueC = 38 Or valueC = 40 Then
                                    If valueG < 0 Then
                                        game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType = 44
                                    End If
                                ElseIf valueC = 6 Then
                                    If valueG < value18 / -400 Then
                                        game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType = 44
                                    End If
                                ElseIf valueC = 7 Then
                                    If valueG < value18 / -200 Then
                                        game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType = 44
                                    End If
                                End If
                            Else
                                ' For sea hexes every own river edge is cleared. The sea then
                                ' freezes if its warmest temperature is below 0 and a frozen
                                ' neighbour exists, or if it is below -8 on its own.
                                valueK = 0
                                dir = 1
                                Do
                                    game.Data.MapObj(0).HexObj(hexX, hexY).RiverType(dir - 1) = -1
                                    neighbour = game.HandyFunctionsObj.HexNeighbour(hexX, hexY, 0, dir)
                                    If neighbour.onmap AndAlso game.Data.MapObj(0).HexObj(neighbour.x, neighbour.y).LandscapeType = 44 Then
                                        valueK += 1
                                    End If
                                    dir += 1
                                Loop Until dir > 6
                                If Math.Max(valueD, Math.Max(valueE, valueF)) < 0 And valueK > 0 Then
                                    game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType = 44
                                ElseIf Math.Max(valueD, Math.Max(valueE, valueF)) < -8 Then
                                    game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType = 44
                                End If
                            End If
                        End If
                    End If
                    side += 1
                Loop Until side > 1
            Next
        Next
        For hexX = 0 To mapWidth
            For hexY = 0 To mapHeight
                ' Both halves of each river edge around type-44 hexes are removed, which also
                ' covers hexes frozen in the sea branch.
                If game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType = 44 Then
                    dir = 1
                    Do
                        game.Data.MapObj(0).HexObj(hexX, hexY).RiverType(dir - 1) = -1
                        neighbour = game.HandyFunctionsObj.HexNeighbour(hexX, hexY, 0, dir)
                        If neighbour.onmap Then
                            oppositeDir = dir + 3
                            If oppositeDir > 6 Then oppositeDir -= 6
                            game.Data.MapObj(0).HexObj(neighbour.x, neighbour.y).RiverType(oppositeDir - 1) = -1
                        End If
                        dir += 1
                    Loop Until dir > 6
                End If
            Next
        Next

        Dim value86 As Integer = CInt(Val(CheckStringlistQuick(dat1, "86", 2, 0))) ' trees add grass
        Dim value84b As Integer = CInt(Val(CheckStringlistQuick(dat1, "84", 2, 0))) ' grass

        Dim pass As Integer
        Dim changed As Boolean
        ' Without navy, each land mass from the AI land-ID matrix with fewer than 400 hexes is
        ' turned into type 1. It also gets originalLandscape 1 and height level -1, and its IDs
        ' are cleared.
        If navyOn < 1 Then
            Dim landIds As AIMatrix
            pass = 1
            Do
                changed = False
                landIds = game.DC2AIObj.SetLandIDMatrix()
                valueA = landIds.ReturnHighestValueInMatrix()
                For valueB = 1 To valueA
                    valueC = 0
                    For hexX = 0 To mapWidth
                        For hexY = 0 To mapHeight
                            If landIds.Value(hexX, hexY) = valueB Then valueC += 1
                        Next
                    Next
                    If valueC < 400 Then
                        For hexX = 0 To mapWidth
                            For hexY = 0 To mapHeight
                                If landIds.Value(hexX, hexY) = valueB Then
                                    game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType = 1
                                    game.Data.MapObj(0).HexObj(hexX, hexY).SetHexLibVarValue(origLandscapeVar, 1)
                                    landIds.Value(hexX, hexY) = 0
                                    game.Data.MapObj(0).HexObj(hexX, hexY).HeightLevel = -1
                                End If
                            Next
                        Next
                    End If
                Next
                If Not changed Then Exit Do
                pass += 1
            Loop While pass <= 99
        End If

        ' removes small land masses next to small seas
        If navyOn > 0 Then
            ' With navy, land masses are tested for the size of the seas they touch. Sea sizes are
            ' counted per sea ID first.
            Dim landIds2 As AIMatrix = game.DC2AIObj.SetLandIDMatrix()
            Dim seaIdMatrix As AIMatrix = game.DC2AIObj.SetSeaIDMatrix(False)
            Dim seaSizes() As Integer
            Dim value87 As Integer
            Dim smallSeaNear, bigSeaNear As Boolean
            Dim neighbour3 As Coordinate
            valueA = seaIdMatrix.ReturnHighestValueInMatrix()
            ' The size array is padded by 100 past the highest sea ID, so every ID from the matrix
            ' is a valid index.
            ReDim seaSizes(valueA + 100)
            For hexX = 0 To mapWidth
                For hexY = 0 To mapHeight
                    If seaIdMatrix.Value(hexX, hexY) > 0 Then
                        seaSizes(seaIdMatrix.Value(hexX, hexY)) = seaSizes(seaIdMatrix.Value(hexX, hexY)) + 1
                    End If
                Next
            Next
            value87 = CInt(Val(game.Data.StringListObj(slRandom86).GetData(0, 87, 2)))
            valueA = landIds2.ReturnHighestValueInMatrix()
            For valueB = 1 To valueA
                valueC = 0
                smallSeaNear = False
                bigSeaNear = False
                For hexX = 0 To mapWidth
                    For hexY = 0 To mapHeight
                        If landIds2.Value(hexX, hexY) = valueB Then
                            valueC += 1 ' total hexes in mass
                            dir = 1
                            Do
                                neighbour3 = game.HandyFunctionsObj.HexNeighbour(hexX, hexY, 0, dir)
                                If neighbour3.onmap AndAlso seaIdMatrix.Value(neighbour3.x, neighbour3.y) > 0 Then
                                    ' A touching sea is small when it has fewer than value87 + 100
                                    ' hexes. One large neighbour sea is enough to keep the mass.
                                    If seaSizes(seaIdMatrix.Value(neighbour3.x, neighbour3.y)) < value87 + 100 Then
                                        smallSeaNear = True
                                    Else
                                        bigSeaNear = True
                                    End If
                                End If
                                dir += 1
                            Loop Until dir > 6
                        End If
                    Next
                Next
                If bigSeaNear Then smallSeaNear = False
                ' Masses over a tenth of the map or over 200 hexes are never removed by this rule.
                If CSng(valueC / (mapWidth * mapHeight)) > 0.1 Or valueC > 200 Then smallSeaNear = False
                If smallSeaNear Then
                    For hexX = 0 To mapWidth
                        For hexY = 0 To mapHeight
                            If landIds2.Value(hexX, hexY) = valueB Then
                                game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType = 1
                                game.Data.MapObj(0).HexObj(hexX, hexY).SetHexLibVarValue(origLandscapeVar, 1)
                                landIds2.Value(hexX, hexY) = 0
                                game.Data.MapObj(0).HexObj(hexX, hexY).HeightLevel = -1
                            End If
                        Next
                    Next
                End If
            Next
        End If

        ' A repeated cleanup removes masses of at most pass hexes, single-hex masses, and masses
        ' touching only small seas. It runs until a pass changes nothing, or for 299 passes.
        If navyOn > 0 Then
            Dim landIds3, seaIdMatrix2 As AIMatrix
            Dim seaSizes2() As Integer
            Dim limit87, landMassCount As Integer
            Dim found2, smallSea2, bigSea2 As Boolean
            Dim neighbour4 As Coordinate
            pass = 1
            Do
                changed = False
                landIds3 = game.DC2AIObj.SetLandIDMatrix()
                seaIdMatrix2 = game.DC2AIObj.SetSeaIDMatrix(False)
                valueA = seaIdMatrix2.ReturnHighestValueInMatrix()
                ReDim seaSizes2(valueA + 100)
                For hexX = 0 To mapWidth
                    For hexY = 0 To mapHeight
                        If seaIdMatrix2.Value(hexX, hexY) > 0 Then
                            seaSizes2(seaIdMatrix2.Value(hexX, hexY)) = seaSizes2(seaIdMatrix2.Value(hexX, hexY)) + 1
                        End If
                    Next
                Next
                limit87 = CInt(Val(game.Data.StringListObj(slRandom86).GetData(0, 87, 2)))
                If navyOn > 0 Then
                    ' The small-sea limit is a sixteenth of row 87 of SE_Random 86, raised to 25,
                    ' to 40 on maps wider than 140, and to 60 on maps wider than 180.
                    limit87 = CInt(limit87 / 16)
                    If limit87 < 25 Then limit87 = 25
                    If game.Data.MapObj(0).MapWidth > 140 AndAlso limit87 < 40 Then limit87 = 40
                    If game.Data.MapObj(0).MapWidth > 180 AndAlso limit87 < 60 Then limit87 = 60
                End If
                valueA = landIds3.ReturnHighestValueInMatrix()
                landMassCount = 0
                For valueB = 1 To valueA
                    found2 = False
                    For hexX = 0 To mapWidth
                        For hexY = 0 To mapHeight
                            If landIds3.Value(hexX, hexY) = valueB Then
                                found2 = True
                                Exit For
                            End If
                        Next
                    Next
                    If found2 Then landMassCount += 1
                Next
                ' After the first pass, removal continues only while the number of land masses
                ' exceeds a sixth of the map width. Example: a width of 120 stops once 20 or fewer
                ' remain.
                If landMassCount > game.Data.MapObj(0).MapWidth / 6 Or pass = 1 Then
                    For valueB = 1 To valueA
                        valueC = 0
                        smallSea2 = False
                        bigSea2 = False
                        For hexX = 0 To mapWidth
                            For hexY = 0 To mapHeight
                                If landIds3.Value(hexX, hexY) = valueB Then
                                    valueC += 1
                                    dir = 1
                                    Do
                                        neighbour4 = game.HandyFunctionsObj.HexNeighbour(hexX, hexY, 0, dir)
                                        If neighbour4.onmap AndAlso seaIdMatrix2.Value(neighbour4.x, neighbour4.y) > 0 Then
                                            If seaSizes2(seaIdMatrix2.Value(neighbour4.x, neighbour4.y)) < limit87 Then
                                                smallSea2 = True
                                            Else
                                                bigSea2 = True
                                            End If
                                        End If
                                        dir += 1
                                    Loop Until dir > 6
                                End If
                            Next
                        Next
                        If bigSea2 Then smallSea2 = False
                        ' The pass number is the size cutoff, so each pass may remove masses one
                        ' hex larger than the pass before.
                        If valueC <= pass Or smallSea2 Or valueC = 1 Then
                            For hexX = 0 To mapWidth
                                For hexY = 0 To mapHeight
                                    If landIds3.Value(hexX, hexY) = valueB Then
                                        game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType = 1
                                        game.Data.MapObj(0).HexObj(hexX, hexY).SetHexLibVarValue(origLandscapeVar, 1)
                                        landIds3.Value(hexX, hexY) = 0
                                        changed = True
                                    End If
                                Next
                            Next
                        End If
                    Next
                End If
                If Not changed Then Exit Do
                pass += 1
            Loop While pass <= 299
        End If

        Dim chance As Integer = climateRandom.Next(0, 50)
        ' landscapes keeps a snapshot so neighbour tests below read the state before each step's
        ' own changes.
        Dim landscapes(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) As Integer
        For hexX = 0 To mapWidth
            For hexY = 0 To mapHeight
                valueA = game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType
                ' Types 4 and 40 are folded into 38 and 0 before the ice steps rebuild them.
                If valueA = 4 Then ' tundra -> snow
                    valueA = 38
                End If
                If valueA = 40 Then
                    valueA = 0
                End If
                game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType = valueA
                landscapes(hexX, hexY) = game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType
            Next
        Next

        ' snow and ice mechanic
        Dim iceLimit As Integer = 1000
        ' iceLimit sets how rarely an open hex turns to type 4. Example: value21 100 gives 650,
        ' and value19 1000 multiplies it by 1.05 to 682, so roughly 317 of 1000 draws succeed. A
        ' limit of 1000 never triggers.
        If value21 < 50 Then
            iceLimit = 500
        ElseIf value21 < 150 Then
            iceLimit = 650
        ElseIf value21 < 200 Then
            iceLimit = 800
        ElseIf value21 < 300 Then
            iceLimit = 900
        ElseIf value21 < 400 Then
            iceLimit = 950
        End If
        If value19 > 3000 Then
            iceLimit = CInt(iceLimit * 1.5)
        ElseIf value19 > 2000 Then
            iceLimit = CInt(iceLimit * 1.2)
        ElseIf value19 > 1500 Then
            iceLimit = CInt(iceLimit * 1.1)
        ElseIf value19 > 500 Then
            iceLimit = CInt(iceLimit * 1.05)
        ElseIf value19 > 50 Then
            iceLimit *= 1
        Else
            iceLimit = CInt(iceLimit * 0.98)
        End If
        For hexX = 0 To mapWidth
            For hexY = 0 To mapHeight
                valueA = game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType
                If valueA = 40 Or valueA = 0 Then
                    If iceLimit < climateRandom.Next(0, 1000) Then
                        ' A triggered hex turns its open neighbours to type 4 as well. Those
                        ' neighbours are no longer type 0 or 40, so they cannot trigger again
                        ' later in this pass.
                        game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType = 4
                        dir = 1
                        Do
                            neighbour = game.HandyFunctionsObj.HexNeighbour(hexX, hexY, 0, dir)
                            If neighbour.onmap Then
                                If game.Data.MapObj(0).HexObj(neighbour.x, neighbour.y).LandscapeType = 0 Or game.Data.MapObj(0).HexObj(neighbour.x, neighbour.y).LandscapeType = 40 Then
                                    game.Data.MapObj(0).HexObj(neighbour.x, neighbour.y).LandscapeType = 4
                                End If
                            End If
                            dir += 1
                        Loop Until dir > 6
                    End If
                End If
            Next
        Next

        Dim countA, countB As Integer
        For hexX = 0 To mapWidth
            For hexY = 0 To mapHeight
                valueC = landscapes(hexX, hexY)
                ' The test uses the snapshot, so it can reset hexes that the ice step just turned
                ' to 4. A hex next to any non-open type becomes 40, and one with such a hex two
                ' steps away becomes 40 with the chance drawn earlier.
                If valueC = 0 Then
                    countA = 0
                    countB = 0
                    dir = 1
                    Do
                        neighbour = game.HandyFunctionsObj.HexNeighbour(hexX, hexY, 0, dir)
                        If neighbour.onmap Then
                            If landscapes(neighbour.x, neighbour.y) <> 0 And landscapes(neighbour.x, neighbour.y) <> 40 Then
                                countA += 1
                            End If
                            oppositeDir = 1
                            Do
                                neighbour2 = game.HandyFunctionsObj.HexNeighbour(neighbour.x, neighbour.y, 0, oppositeDir)
                                If neighbour2.onmap Then
                                    If landscapes(neighbour2.x, neighbour2.y) <> 0 And landscapes(neighbour2.x, neighbour2.y) <> 40 Then
                                        countB += 1
                                    End If
                                End If
                                oppositeDir += 1
                            Loop Until oppositeDir > 6
                        End If
                        dir += 1
                    Loop Until dir > 6
                    If countA > 0 Then
                        game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType = 40
                    ElseIf countB > 0 And climateRandom.Next(0, 100) < chance Then
                        game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType = 40
                    End If
                End If
            Next
        Next

        For hexX = 0 To mapWidth
            For hexY = 0 To mapHeight
                ' The snapshot is refreshed so the forest test sees the 40 edges just placed.
                landscapes(hexX, hexY) = game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType
            Next
        Next

        ' forest and tundra percentage
        chance = climateRandom.Next(0, 80)
        ' Type 4 or 38 hexes without a type 6 or 7 neighbour become 4, unless type 6 or 7 lies two
        ' steps away and a draw below the new chance of 0 to 79 spares them.
        For hexX = 0 To mapWidth
            For hexY = 0 To mapHeight
                valueC = landscapes(hexX, hexY)
                If valueC = 4 Or valueC = 38 Then
                    countA = 0
                    countB = 0
                    dir = 1
                    Do
                        neighbour = game.HandyFunctionsObj.HexNeighbour(hexX, hexY, 0, dir)
                        If neighbour.onmap Then
                            If landscapes(neighbour.x, neighbour.y) = 6 Or landscapes(neighbour.x, neighbour.y) = 7 Then
                                countA += 1
                            End If
                            oppositeDir = 1
                            Do
                                neighbour2 = game.HandyFunctionsObj.HexNeighbour(neighbour.x, neighbour.y, 0, oppositeDir)
                                If neighbour2.onmap Then
                                    If landscapes(neighbour2.x, neighbour2.y) = 6 Or landscapes(neighbour2.x, neighbour2.y) = 7 Then
                                        countB += 1
                                    End If
                                End If
                                oppositeDir += 1
                            Loop Until oppositeDir > 6
                        End If
                        dir += 1
                    Loop Until dir > 6
                    If countA <= 0 Then
                        If Not (countB > 0 And climateRandom.Next(0, 100) < chance) Then
                            game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType = 4
                        End If
                    End If
                End If
            Next
        Next

        For hexX = 0 To mapWidth
            For hexY = 0 To mapHeight
                If game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType = 38 Then
                    ' A type-38 hex becomes 40 only when the first draw is at least 10 and the
                    ' second is below 4, which is 3.6 percent.
                    If climateRandom.Next(0, 100) >= 10 Then
                        If climateRandom.Next(0, 100) < 4 Then
                            game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType = 40
                        End If
                    End If
                End If
                landscapes(hexX, hexY) = game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType
            Next
        Next

        For hexX = 0 To mapWidth
            For hexY = 0 To mapHeight
                valueC = landscapes(hexX, hexY)
                valueD = 0
                valueE = 0
                valueF = 0
                dir = 1
                Do
                    neighbour = game.HandyFunctionsObj.HexNeighbour(hexX, hexY, 0, dir)
                    If neighbour.onmap Then
                        ' Neighbours of type 40 are counted along with own river edges of types 5
                        ' and 4, because each count triggers a different conversion.
                        If landscapes(neighbour.x, neighbour.y) = 40 Then
                            valueD += 1
                        End If
                    End If
                    If game.Data.MapObj(0).HexObj(hexX, hexY).RiverType(dir - 1) = 5 Then valueE += 1
                    If game.Data.MapObj(0).HexObj(hexX, hexY).RiverType(dir - 1) = 4 Then valueF += 1
                    dir += 1
                Loop Until dir > 6
                If valueC = 4 Or valueC = 38 Then
                    If valueD > 0 And climateRandom.Next(0, 100) < 90 Then
                        game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType = 4
                    End If
                End If
                ' Any own edge of river type 5 makes the hex type 54, whatever type it had. The
                ' river-4 rule then cannot apply, because 54 is not 0 or 40.
                If valueE > 0 Then
                    game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType = 54
                End If
                If valueF > 0 And value78 < 1 Then
                    If game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType = 40 Or game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType = 0 Then
                        game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType = 38
                    End If
                End If
            Next
        Next

        Dim newLandscapes(,) As Integer
        ' New types are staged here and applied in a separate pass, so this step's changes do not
        ' affect the neighbour counts of later hexes.
        ReDim newLandscapes(mapWidth, mapHeight)
        For hexX = 0 To mapWidth
            For hexY = 0 To mapHeight
                newLandscapes(hexX, hexY) = -1
                valueC = game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType
                If valueC = 40 Or valueC = 0 Then
                    valueD = 0
                    valueE = 0
                    dir = 1
                    Do
                        neighbour = game.HandyFunctionsObj.HexNeighbour(hexX, hexY, 0, dir)
                        If neighbour.onmap Then
                            oppositeDir = dir + 3
                            If oppositeDir > 6 Then oppositeDir -= 6
                            If game.Data.MapObj(0).HexObj(neighbour.x, neighbour.y).RiverType(oppositeDir - 1) = 5 Then
                                valueE += 1
                            End If
                            If game.Data.MapObj(0).HexObj(neighbour.x, neighbour.y).LandscapeType = 4 Or game.Data.MapObj(0).HexObj(neighbour.x, neighbour.y).LandscapeType = 54 Then
                                valueD += 1
                            End If
                        End If
                        dir += 1
                    Loop Until dir > 6
                    ' Open hexes next to type 4 or 54, with no facing type-5 river, become 40 or
                    ' 4. Example: with one such neighbour the draw from 1 to 3 exceeds 1 two times
                    ' in three, giving 40; three or more neighbours always give 4.
                    If valueD > 0 And valueE = 0 Then
                        If valueD < climateRandom.Next(1, 4) Then
                            newLandscapes(hexX, hexY) = 40
                        Else
                            newLandscapes(hexX, hexY) = 4
                        End If
                    End If
                End If
            Next
        Next
        For hexX = 0 To mapWidth
            For hexY = 0 To mapHeight
                If newLandscapes(hexX, hexY) > -1 Then
                    game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType = newLandscapes(hexX, hexY)
                End If
            Next
        Next

        ' big mountains
        varA = game.Data.FindLibVar("HeightMap", "SE_Random")
        Dim heightPercent As New AIMatrix(game.DC2AIObj)
        For hexX = 0 To mapWidth
            For hexY = 0 To mapHeight
                valueA = game.Data.MapObj(0).HexObj(hexX, hexY).GetHexLibVarValue(varA)
                heightPercent.Value(hexX, hexY) = valueA
            Next
        Next
        ' After Percentify, heights are compared with a cutoff of 20 to 59 plus a tenth of
        ' value19. Type-4 hexes above the cutoff become 38.
        heightPercent.Percentify()
        valueA = climateRandom.Next(20, 60) + CInt(value19 / 10)
        For hexX = 0 To mapWidth
            For hexY = 0 To mapHeight
                If game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType = 4 AndAlso heightPercent.Value(hexX, hexY) > valueA Then
                    game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType = 38
                End If
            Next
        Next
        ' Higher value122 lowers the sand factor, which shrinks the temperature part of the
        ' dryness test.
        Dim sandFactor As Single = 1
        If value122 >= 200 Then
            sandFactor = 0.15F
        ElseIf value122 >= 100 Then
            sandFactor = 0.3F
        ElseIf value122 >= 50 Then
            sandFactor = 0.6F
        End If
        For hexX = 0 To mapWidth
            For hexY = 0 To mapHeight
                ' Example: maxTemp 30 and factor 0.3 give a limit of 50 + 180 = 230. A type-8 hex
                ' with rain 200 and no river becomes 4 when value78 is set, otherwise 2.
                If rainMatrix.Value(hexX, hexY) < 50.0F + Math.Max(0.0F, maxTemp.Value(hexX, hexY) * 20 * sandFactor) And game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType = 8 AndAlso Not game.HandyFunctionsObj.HasHexRiver(hexX, hexY, 0) Then ' prevent non-arid areas from assuming sand type terrain
                    If value78 > 0 Then
                        game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType = 4
                    Else
                        game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType = 2
                    End If
                End If
                ' With value78 set, every remaining type-2 hex becomes 4.
                If value78 > 0 AndAlso game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType = 2 Then
                    game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType = 4
                End If
            Next
        Next

        ' height levels
        Dim seaDepthScale As Integer = 650
        Dim heightVar As Integer = game.Data.FindLibVar("HeightMap", "SE_Random")
        Dim rainVar As Integer = game.Data.FindLibVar("RainMap", "SE_Random")
        Dim landLevels() As Integer
        Dim seaLevels() As Integer
        ReDim landLevels(9)
        ReDim seaLevels(9)
        Dim landLevelCount As Integer = 0
        Dim seaLevelCount As Integer = 0
        Dim depthValue, listA, listB, listC, listD, iterations, level As Integer
        Dim neighbour5 As Coordinate
        ' seaDepthScale is fixed at 650, so this block always runs. The land thresholds are 100,
        ' 200, 300 and 585.
        If seaDepthScale > 200 Then
            landLevelCount = 4
            seaLevelCount = 1
            seaLevels(1) = 50
            landLevels(1) = 100
            landLevels(2) = 200
            landLevels(3) = 300
            landLevels(4) = CInt(seaDepthScale * 0.9)
            ' The deepest value in row 40 of SE_Random 86 adds sea thresholds. Example: 5000 adds
            ' 100, 300, 700, 1200 and 2000 after the base of 50, giving six levels.
            depthValue = Math.Abs(CInt(Val(game.Data.StringListObj(slRandom86).GetData(0, 40, 2))))
            If depthValue > 8000 Then
                seaLevels(seaLevelCount + 1) = 150
                seaLevels(seaLevelCount + 2) = 400
                seaLevels(seaLevelCount + 3) = 900
                seaLevels(seaLevelCount + 4) = 1600
                seaLevels(seaLevelCount + 5) = 3200
                seaLevelCount += 5
            ElseIf depthValue > 6000 Then
                seaLevels(seaLevelCount + 1) = 100
                seaLevels(seaLevelCount + 2) = 300
                seaLevels(seaLevelCount + 3) = 700
                seaLevels(seaLevelCount + 4) = 1500
                seaLevels(seaLevelCount + 5) = 2500
                seaLevelCount += 5
            ElseIf depthValue > 4000 Then
                seaLevels(seaLevelCount + 1) = 100
                seaLevels(seaLevelCount + 2) = 300
                seaLevels(seaLevelCount + 3) = 700
                seaLevels(seaLevelCount + 4) = 1200
                seaLevels(seaLevelCount + 5) = 2000
                seaLevelCount += 5
            ElseIf depthValue > 2000 Then
                seaLevels(seaLevelCount + 1) = 100
                seaLevels(seaLevelCount + 2) = 300
                seaLevels(seaLevelCount + 3) = 700
                seaLevels(seaLevelCount + 4) = 1000
                seaLevelCount += 4
            ElseIf depthValue > 1000 Then
                seaLevels(seaLevelCount + 1) = 100
                seaLevels(seaLevelCount + 2) = 300
                seaLevels(seaLevelCount + 3) = 600
                seaLevelCount += 3
            ElseIf depthValue > 500 Then
                seaLevels(seaLevelCount + 1) = 80
                seaLevels(seaLevelCount + 2) = 220
                seaLevelCount += 2
            Else
                seaLevels(seaLevelCount + 1) = 80
                seaLevelCount += 1
            End If

            For hexX = 0 To mapWidth
                For hexY = 0 To mapHeight
                    valueA = game.Data.MapObj(0).HexObj(hexX, hexY).GetHexLibVarValue(heightVar)
                    valueB = 0
                    ' A hex gets the highest level whose threshold it exceeds. Example: height 250
                    ' gives land level 2, and depth 800 with the thresholds above gives sea level
                    ' 4. Hexes stay at 0 when the matching rule variable is not set.
                    If valueA > 0 And game.Data.RuleVar(415) > 0 Then
                        For idx = landLevelCount To 1 Step -1
                            If valueA > landLevels(idx) Then
                                valueB = idx
                                Exit For
                            End If
                        Next
                    ElseIf valueA < 0 And game.Data.RuleVar(416) > 0 Then
                        For idx = seaLevelCount To 1 Step -1
                            If Math.Abs(valueA) > seaLevels(idx) Then
                                valueB = idx
                                Exit For
                            End If
                        Next
                    End If
                    game.Data.MapObj(0).HexObj(hexX, hexY).HeightLevel = valueB
                Next
            Next
            If game.Data.RuleVar(415) > 0 Then
                valueA = 10 + climateRandom.Next(0, 4)
                If value78 > 0 And game.Data.MapObj(0).MapHeight < 40 Then
                    valueA = 12 + climateRandom.Next(0, 8)
                End If
                listA = game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(415)))
                ' The rule list is emptied by removing row 0 until Length drops to -1, then
                ' refilled with ten rows.
                Do While game.Data.StringListObj(listA).Length > -1
                    game.Data.StringListObj(listA).RemoveRow(0)
                Loop
                idx = 0
                Do
                    valueB = 0
                    valueC = 0
                    valueD = 0
                    ' Column 3 falls by valueA per level and is clamped at 0. Example: valueA 12
                    ' and four land levels give 48, 36, 24, 12 and then zeros.
                    valueE = landLevelCount * valueA - idx * valueA
                    If valueE < 0 Then valueE = 0
                    valueK = 255
                    valueL = 255
                    valueM = 255
                    valueN = 0
                    game.Data.StringListObj(listA).AddRowWithData(valueB.ToString(), valueC.ToString(), valueD.ToString(), valueE.ToString(), valueK.ToString(), valueL.ToString(), valueM.ToString(), valueN.ToString(), "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                    idx += 1
                Loop While idx <= 9
            End If
            If game.Data.RuleVar(416) > 0 Then
                ' The sea step is 100 divided by the number of levels, capped at 20. Example: six
                ' levels give 17, so column 3 runs 0, 17, 34 and onward to 153.
                valueA = CInt(100 / seaLevelCount)
                If valueA > 20 Then valueA = 20
                listB = game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(416)))
                Do While game.Data.StringListObj(listB).Length > -1
                    game.Data.StringListObj(listB).RemoveRow(0)
                Loop
                idx = 0
                Do
                    valueB = 0
                    valueC = 0
                    valueD = 0
                    valueE = idx * valueA
                    If valueE < 0 Then valueE = 0
                    valueK = 0
                    valueL = 0
                    valueM = 0
                    valueN = 0
                    game.Data.StringListObj(listB).AddRowWithData(valueB.ToString(), valueC.ToString(), valueD.ToString(), valueE.ToString(), valueK.ToString(), valueL.ToString(), valueM.ToString(), valueN.ToString(), "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                    idx += 1
                Loop While idx <= 9
            End If
            If game.Data.RuleVar(417) > 0 Then
                listC = game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(417)))
                Do While game.Data.StringListObj(listC).Length > -1
                    game.Data.StringListObj(listC).RemoveRow(0)
                Loop
                valueB = 210
                valueC = 200
                valueD = 160
                valueE = 225
                If valueE < 0 Then valueE = 0
                valueK = 0
                valueL = 0
                valueM = 0
                valueN = 0
                game.Data.StringListObj(listC).AddRowWithData(valueB.ToString(), valueC.ToString(), valueD.ToString(), valueE.ToString(), valueK.ToString(), valueL.ToString(), valueM.ToString(), valueN.ToString(), "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
            End If
            If game.Data.RuleVar(418) > 0 Then
                listD = game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(418)))
                Do While game.Data.StringListObj(listD).Length > -1
                    game.Data.StringListObj(listD).RemoveRow(0)
                Loop
                game.Data.StringListObj(listD).AddRowWithData("0", "0", "9")
                game.Data.StringListObj(listD).AddRowWithData("1", "0", "9")
                game.Data.StringListObj(listD).AddRowWithData("2", "0", "9")
                game.Data.StringListObj(listD).AddRowWithData("3", "0", "9")
                game.Data.StringListObj(listD).AddRowWithData("6", "0", "9")
                game.Data.StringListObj(listD).AddRowWithData("7", "0", "9")
                game.Data.StringListObj(listD).AddRowWithData("8", "0", "9")
                game.Data.StringListObj(listD).AddRowWithData("9", "0", "9")
            End If

            ' Coast hexes are forced to level 0, and any level more than 3 above a neighbour of
            ' the same sign is lowered one step at a time. The loop repeats until nothing changes
            ' or 199 rounds pass.
            changed = True
            iterations = 0
            Do While changed And iterations < 199
                iterations += 1
                changed = False
                For level = 1 To 9
                    For hexX = 0 To mapWidth
                        For hexY = 0 To mapHeight
                            valueA = game.Data.MapObj(0).HexObj(hexX, hexY).GetHexLibVarValue(heightVar)
                            If game.Data.MapObj(0).HexObj(hexX, hexY).HeightLevel = level Then
                                For dir = 1 To 6
                                    neighbour5 = game.HandyFunctionsObj.HexNeighbour(hexX, hexY, 0, dir)
                                    If neighbour5.onmap Then
                                        valueB = game.Data.MapObj(0).HexObj(neighbour5.x, neighbour5.y).GetHexLibVarValue(heightVar)
                                        If valueB < 0 And valueA > 0 Then
                                            game.Data.MapObj(0).HexObj(hexX, hexY).HeightLevel = 0
                                            changed = True
                                        ElseIf (valueA < 0 Or game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(neighbour5.x, neighbour5.y).LandscapeType).IsSea) And (valueB > 0 Or Not game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(neighbour5.x, neighbour5.y).LandscapeType).IsSea) Then
                                            game.Data.MapObj(0).HexObj(hexX, hexY).HeightLevel = 0
                                            changed = True
                                        ElseIf ((valueB > 0 And valueA > 0) Or (valueA < 0 And valueB < 0)) AndAlso game.Data.MapObj(0).HexObj(hexX, hexY).HeightLevel > game.Data.MapObj(0).HexObj(neighbour5.x, neighbour5.y).HeightLevel + 3 Then
                                            game.Data.MapObj(0).HexObj(hexX, hexY).HeightLevel = game.Data.MapObj(0).HexObj(hexX, hexY).HeightLevel - 1
                                            changed = True
                                        End If
                                    End If
                                Next
                            End If
                        Next
                    Next
                Next
            Loop

            ' sea tiles get a negative height and land tiles a positive height
            For hexX = 0 To mapWidth
                For hexY = 0 To mapHeight
                    valueA = game.Data.MapObj(0).HexObj(hexX, hexY).GetHexLibVarValue(heightVar)
                    ' Heights are only replaced when their sign disagrees with IsSea, giving later
                    ' sign tests the same answer as the landscape type.
                    If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType).IsSea Then
                        If valueA >= 0 Then
                            valueA = 0 - DrawMod.RandyNumber.Next(10, 50)
                            game.Data.MapObj(0).HexObj(hexX, hexY).SetHexLibVarValue(heightVar, valueA)
                        End If
                    ElseIf valueA <= 0 Then
                        valueA = DrawMod.RandyNumber.Next(5, 25)
                        game.Data.MapObj(0).HexObj(hexX, hexY).SetHexLibVarValue(heightVar, valueA)
                    End If
                Next
            Next

            changed = True
            iterations = 0
            Do While changed And iterations < 199
                iterations += 1
                changed = False
                ' Only sea levels 0 to 4 are revisited, and each step raises a level by one until
                ' no sea neighbour is more than 3 levels above it.
                For level = 0 To 4
                    For hexX = 0 To mapWidth
                        For hexY = 0 To mapHeight
                            valueA = game.Data.MapObj(0).HexObj(hexX, hexY).GetHexLibVarValue(heightVar)
                            ' raises the sea hex if its neighbour is more than 3 levels deeper
                            If game.Data.MapObj(0).HexObj(hexX, hexY).HeightLevel = level Then
                                For dir = 1 To 6
                                    neighbour5 = game.HandyFunctionsObj.HexNeighbour(hexX, hexY, 0, dir)
                                    If neighbour5.onmap Then
                                        valueB = game.Data.MapObj(0).HexObj(neighbour5.x, neighbour5.y).GetHexLibVarValue(heightVar)
                                        If valueA < 0 And valueB < 0 AndAlso game.Data.MapObj(0).HexObj(hexX, hexY).HeightLevel < game.Data.MapObj(0).HexObj(neighbour5.x, neighbour5.y).HeightLevel - 3 Then
                                            game.Data.MapObj(0).HexObj(hexX, hexY).HeightLevel = game.Data.MapObj(0).HexObj(hexX, hexY).HeightLevel + 1
                                            changed = True
                                        End If
                                    End If
                                Next
                            End If
                        Next
                    Next
                Next
            Loop
        End If

        ' calculate lakes
        Dim neighbour6 As Coordinate
        For hexX = 0 To mapWidth
            For hexY = 0 To mapHeight
                If game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType = 0 Or game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType = 40 Then
                    ' Open hexes with a river become type 2 unless value78 is set.
                    If game.HandyFunctionsObj.HasHexRiver(hexX, hexY, 0) And value78 < 1 Then
                        game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType = 2
                    End If
                End If
                If game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType = 44 Then
                    ' Frozen type-44 hexes and their land neighbours get level 3. Open hexes then
                    ' get level 1, so a neighbour scanned later in the row order ends at 1 again.
                    game.Data.MapObj(0).HexObj(hexX, hexY).HeightLevel = 3
                    idx = 1
                    Do
                        neighbour6 = game.HandyFunctionsObj.HexNeighbour(hexX, hexY, 0, idx)
                        If neighbour6.onmap AndAlso Not game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(neighbour6.x, neighbour6.y).LandscapeType).IsSea Then
                            game.Data.MapObj(0).HexObj(neighbour6.x, neighbour6.y).HeightLevel = 3
                        End If
                        idx += 1
                    Loop Until idx > 6
                End If
                If game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType = 0 Or game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType = 40 Then
                    game.Data.MapObj(0).HexObj(hexX, hexY).HeightLevel = 1
                End If
                If game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType = 0 Then
                    valueA = 0
                    idx = 1
                    Do
                        neighbour6 = game.HandyFunctionsObj.HexNeighbour(hexX, hexY, 0, idx)
                        ' An open hex next to anything above type 1 other than 40 becomes 40.
                        If neighbour6.onmap AndAlso (game.Data.MapObj(0).HexObj(neighbour6.x, neighbour6.y).LandscapeType > 1 And game.Data.MapObj(0).HexObj(neighbour6.x, neighbour6.y).LandscapeType <> 40) Then
                            valueA += 1
                        End If
                        idx += 1
                    Loop Until idx > 6
                    If valueA > 0 Then
                        game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType = 40
                    End If
                End If
            Next
        Next

        aiObj = DrawMod.TGame.DC2AIObj
        ' riverGrade maps a river type to a size grade: types 0 and 6 give 4, 1 and 7 give 3, 2
        ' and 8 give 2, 3 and 9 give 1, and any other type gives 0.
        Dim riverGrade(99) As Integer
        riverGrade(0) = 4
        riverGrade(1) = 3
        riverGrade(2) = 2
        riverGrade(3) = 1
        riverGrade(6) = 4
        riverGrade(7) = 3
        riverGrade(8) = 2
        riverGrade(9) = 1
        Dim gradeRiver(9) As Integer
        ' gradeRiver maps back from grade to type, with grade 4 giving type 0 and grades 0 and 3
        ' giving types 0 and 1. Example: type 7 has grade 3, which maps back to type 1.
        gradeRiver(1) = 3
        gradeRiver(2) = 2
        gradeRiver(3) = 1
        gradeRiver(4) = 0
        Dim seaMask As New AIMatrix(game.DC2AIObj)
        Dim landMask As New AIMatrix(game.DC2AIObj)
        For hexX = 0 To game.Data.MapObj(0).MapWidth
            For hexY = 0 To game.Data.MapObj(0).MapHeight
                If game.HandyFunctionsObj.IsHexSea(hexX, hexY, 0) Then
                    seaMask.Value(hexX, hexY) = 1
                Else
                    landMask.Value(hexX, hexY) = 1
                End If
            Next
        Next
        Dim seaZones As New AIMatrix(game.DC2AIObj)
        Dim seaCounter As Integer = 0
        Dim rainMapVar As Integer = game.Data.FindLibVar("RainMap", "SE_Random")
        Dim hasRiverMouth As Boolean = False
        Dim seas As New SimpleList()
        Dim rainSum, hexCount As Integer
        For x2 As Integer = 0 To game.Data.MapObj(0).MapWidth
            For y2 As Integer = 0 To game.Data.MapObj(0).MapHeight
                ' Each sea hex not yet labelled starts a new sea ID. The masked expansion is
                ' relied on to label the rest of that body, so each body is counted once.
                If game.HandyFunctionsObj.IsHexSea(x2, y2, 0) And seaZones.Value(x2, y2) < 1 Then
                    seaCounter += 1
                    seaZones.Value(x2, y2) = seaCounter
                    seaZones.ExpandSpecificValueForAnyRegimeMasked(seaCounter, 199, landMask, True)
                    valueA = seaZones.CountHexes(seaCounter, seaCounter)
                    ' The code below reads Weight as the body's hex count, Data1 as the largest
                    ' river grade at its coast and Data2 as its mean RainMap value. Counter is
                    ' used as the index of the entry just added.
                    seas.AddWeight(seaCounter, valueA, 0, 0, 0, 0, 0, True, False, False)
                    rainSum = 0
                    hexCount = 0
                    For hexX = 0 To game.Data.MapObj(0).MapWidth
                        For hexY = 0 To game.Data.MapObj(0).MapHeight
                            If seaZones.Value(hexX, hexY) = seaCounter Then
                                hexCount += 1
                                rainSum += game.Data.MapObj(0).HexObj(hexX, hexY).GetHexLibVarValue(rainMapVar)
                                dir = 0
                                Do
                                    ' For each neighbour of a sea hex, the edge facing back and
                                    ' the two edges beside it are checked for rivers. Any hit sets
                                    ' hasRiverMouth and may raise the sea's grade.
                                    neighbour = game.HandyFunctionsObj.HexNeighbour(hexX, hexY, 0, dir + 1)
                                    If neighbour.onmap Then
                                        oppositeDir = dir + 3
                                        If oppositeDir > 5 Then oppositeDir -= 6
                                        valueA = game.Data.MapObj(0).HexObj(neighbour.x, neighbour.y).RiverType(oppositeDir)
                                        If valueA > -1 Then
                                            hasRiverMouth = True ' record the freshwater sources meeting each sea body's coast
                                            valueB = riverGrade(valueA)
                                            If valueB > seas.Data1(seas.Counter) Then
                                                seas.Data1(seas.Counter) = valueB
                                            End If
                                        End If
                                        sideDir = oppositeDir + 1
                                        If sideDir > 5 Then sideDir = 0
                                        valueA = game.Data.MapObj(0).HexObj(neighbour.x, neighbour.y).RiverType(sideDir)
                                        If valueA > -1 Then
                                            hasRiverMouth = True
                                            valueB = riverGrade(valueA)
                                            If valueB > seas.Data1(seas.Counter) Then
                                                seas.Data1(seas.Counter) = valueB
                                            End If
                                        End If
                                        sideDir = oppositeDir - 1
                                        If sideDir < 0 Then sideDir = 5
                                        valueA = game.Data.MapObj(0).HexObj(neighbour.x, neighbour.y).RiverType(sideDir)
                                        If valueA > -1 Then
                                            hasRiverMouth = True
                                            valueB = riverGrade(valueA)
                                            If valueB > seas.Data1(seas.Counter) Then
                                                seas.Data1(seas.Counter) = valueB
                                            End If
                                        End If
                                    End If
                                    dir += 1
                                Loop Until dir > 5
                            End If
                        Next
                    Next
                    ' hexCount is at least 1, since the starting hex carries the new ID.
                    rainSum = CInt(rainSum / hexCount)
                    seas.Data2(seas.Counter) = rainSum
                End If
            Next
        Next

        ' havens and rivers
        Dim links As New SimpleList()
        Dim allLinks As New SimpleList()
        ' Havens and new rivers are only built when some river meets a coast and value84 is below
        ' 1.
        If hasRiverMouth And value84 < 1 Then
            Dim doHavens As Boolean = True
            Dim range0 As Integer = 2
            Dim range1 As Integer = 3
            Dim range2 As Integer = 4
            ' Example: width 150, value54 2000 and value19 600 give an extra range of 4, so the
            ' bands become 6, 8 and 10.
            If game.Data.MapObj(0).MapWidth > 130 Then extraRange += 1
            If game.Data.MapObj(0).MapWidth > 160 Then extraRange += 1
            If game.Data.MapObj(0).MapWidth > 190 Then extraRange += 1
            If game.Data.MapObj(0).MapWidth > 220 Then extraRange += 1
            If game.Data.MapObj(0).MapWidth < 70 Then extraRange -= 1
            If game.Data.MapObj(0).MapWidth < 50 Then extraRange -= 1
            If value54 > 4500 Then extraRange += 1
            If value54 > 3000 Then extraRange += 1
            If value54 > 1500 Then extraRange += 1
            If value19 > 0 Then extraRange += 1
            If value19 > 500 Then extraRange += 1
            If value19 > 1000 Then extraRange += 1
            If value19 > 1500 Then extraRange += 1
            If value19 > 2000 Then extraRange += 1
            range0 += extraRange
            range1 += CInt(extraRange * 1.3)
            range2 += CInt(extraRange * 1.6)
            ' Haven carving needs a positive extra range and runs on the first call only.
            If doHavens And extraRange > 0 And VegCallCount = 1 Then
                Dim seaCountLimit, seaRange, connections, best, steps As Integer
                Dim havenRandom As System.Random
                Dim distance, pathMatrix As AIMatrix
                Dim found As Boolean
                Dim path As CoordList
                seas.ReverseSortHighSpeed(False)
                ' The cutoff loop assumes the sort left the largest Weight first. The count is a
                ' fifth of the seas, stops before the first sea under 20 hexes, and is capped at 2
                ' plus a fortieth of the width.
                seaCountLimit = CInt((seas.Counter + 1) / 5)
                For idx = 0 To seas.Counter
                    If seas.Weight(idx) < 20 Then
                        seaCountLimit = idx - 1
                        Exit For
                    End If
                Next
                If seaCountLimit > 2 + CInt(game.Data.MapObj(0).MapWidth / 40) Then seaCountLimit = 2 + CInt(game.Data.MapObj(0).MapWidth / 40)
                seaRange = seaCountLimit * 4
                If seaRange > seas.Counter Then seaRange = seas.Counter
                ' The game-ID seed keeps the cut the same for a game. Draws from 75 to 99 keep the
                ' counts, lower draws scale them down, and draws under 10 set the limit to 0.
                havenRandom = New System.Random(game.Data.GameID)
                valueA = havenRandom.Next(1, 100)
                If valueA < 75 Then
                    If valueA >= 50 Then
                        seaCountLimit = CInt(seaCountLimit * 0.8)
                        seaRange = CInt(seaRange * 0.8)
                    ElseIf valueA >= 25 Then
                        seaCountLimit = CInt(seaCountLimit * 0.5)
                        seaRange = CInt(seaRange * 0.5)
                    ElseIf valueA >= 10 Then
                        seaCountLimit = CInt(seaCountLimit * 0.3)
                        seaRange = CInt(seaRange * 0.3)
                    Else
                        seaCountLimit = 0
                    End If
                End If
                If seaCountLimit > 1 Then
                    For idx = 0 To seaCountLimit
                        connections = 0
                        For idx2 = 0 To seaRange ' amount of sea that can be looked at
                            ' Each pair is tried once, with the larger sea index looking back at
                            ' an earlier sea.
                            If idx <> idx2 And idx > idx2 Then
                                For pass = 0 To 3
                                    ' The distance matrix starts at 1 on the source sea and grows
                                    ' outward. The pass number is the height allowance for the
                                    ' expansion.
                                    distance = seaZones.Clone()
                                    distance.SetAllValuesNotValueXTo(0, seas.Id(idx))
                                    distance.SetValueXToValueY(seas.Id(idx), 1)
                                    distance.ExpandAndAddValueForAnyRegimeMaxHeightLevel(39, pass, True)
                                    found = False
                                    best = 999
                                    For hexX = 0 To mapWidth
                                        For hexY = 0 To mapHeight
                                            If distance.Value(hexX, hexY) > 0 AndAlso seaZones.Value(hexX, hexY) = seas.Id(idx2) Then
                                                found = True
                                                If distance.Value(hexX, hexY) < best Then
                                                    best = distance.Value(hexX, hexY)
                                                    bestX = hexX
                                                    bestY = hexY
                                                End If
                                            End If
                                        Next
                                    Next
                                    ' If the target is reached in pass 0, the seas already connect
                                    ' and the pair is skipped. Later passes carve a path when the
                                    ' nearest target hex lies between 3 and 98 steps away.
                                    If found And best > 2 And best < 99 And pass > 0 Then
                                        path = New CoordList()
                                        neighbour.onmap = True
                                        neighbour.x = bestX
                                        neighbour.y = bestY
                                        steps = 0
                                        ' The path is traced back from the nearest target hex,
                                        ' each step moving to a neighbour with a lower positive
                                        ' distance. It stops on reaching 1, on finding no lower
                                        ' neighbour, or after 99 steps.
                                        Do While neighbour.onmap And steps < 99
                                            steps += 1
                                            path.AddCoord(neighbour.x, neighbour.y, 0)
                                            best = distance.Value(neighbour.x, neighbour.y)
                                            bestX = -1
                                            dir = 0
                                            Do
                                                neighbour2 = aiObj.game.HandyFunctionsObj.HexNeighbour(neighbour.x, neighbour.y, 0, dir + 1)
                                                If neighbour2.onmap AndAlso (distance.Value(neighbour2.x, neighbour2.y) < best And distance.Value(neighbour2.x, neighbour2.y) > 0) Then
                                                    best = distance.Value(neighbour2.x, neighbour2.y)
                                                    bestX = neighbour2.x
                                                    bestY = neighbour2.y
                                                End If
                                                dir += 1
                                            Loop Until dir > 5
                                            If bestX > -1 Then
                                                neighbour.onmap = True
                                                neighbour.x = bestX
                                                neighbour.y = bestY
                                            Else
                                                neighbour.onmap = False
                                                Exit Do
                                            End If
                                            If best = 1 Then
                                                Exit Do
                                            End If
                                        Loop
                                        If path.counter > 2 Then
                                            pathMatrix = New AIMatrix(game.DC2AIObj)
                                            For valueA = 0 To path.counter ' includes start and end hex
                                                pathMatrix.Value(path.coord(valueA).x, path.coord(valueA).y) = 1
                                            Next
                                            pathMatrix.ExpandAndAddValueForAnyRegime(4, False, 9999, True)
                                            For hexX = 0 To mapWidth
                                                For hexY = 0 To mapHeight
                                                    If pathMatrix.Value(hexX, hexY) > 0 Then
                                                        valueA = DrawMod.TGame.Data.LandscapeTypeObj(DrawMod.TGame.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType).BuildGround
                                                        If valueA <> 1 AndAlso Not DrawMod.TGame.HandyFunctionsObj.IsHexSea(hexX, hexY, 0) Then
                                                            ' Around the path, levels are capped by band: within
                                                            ' range0 to 0, within range1 to 1, within range2 to
                                                            ' 2. Each boundary band also applies in its first
                                                            ' two outer rings with 50 and 25 percent chances.
                                                            ' Build-ground type 1 and sea are left alone.
                                                            If pathMatrix.Value(hexX, hexY) <= range0 Then
                                                                If DrawMod.TGame.Data.MapObj(0).HexObj(hexX, hexY).HeightLevel > 0 Then
                                                                    DrawMod.TGame.Data.MapObj(0).HexObj(hexX, hexY).HeightLevel = 0
                                                                End If
                                                            ElseIf pathMatrix.Value(hexX, hexY) = range0 + 1 And DrawMod.RandyNumber.Next(0, 100) < 50 Then
                                                                If DrawMod.TGame.Data.MapObj(0).HexObj(hexX, hexY).HeightLevel > 0 Then
                                                                    DrawMod.TGame.Data.MapObj(0).HexObj(hexX, hexY).HeightLevel = 0
                                                                End If
                                                            ElseIf pathMatrix.Value(hexX, hexY) = range0 + 2 And DrawMod.RandyNumber.Next(0, 100) < 25 Then
                                                                If DrawMod.TGame.Data.MapObj(0).HexObj(hexX, hexY).HeightLevel > 0 Then
                                                                    DrawMod.TGame.Data.MapObj(0).HexObj(hexX, hexY).HeightLevel = 0
                                                                End If
                                                            ElseIf pathMatrix.Value(hexX, hexY) <= range1 Then
                                                                If DrawMod.TGame.Data.MapObj(0).HexObj(hexX, hexY).HeightLevel > 1 Then
                                                                    DrawMod.TGame.Data.MapObj(0).HexObj(hexX, hexY).HeightLevel = 1
                                                                End If
                                                            ElseIf pathMatrix.Value(hexX, hexY) = range1 + 1 And DrawMod.RandyNumber.Next(0, 100) < 50 Then
                                                                If DrawMod.TGame.Data.MapObj(0).HexObj(hexX, hexY).HeightLevel > 1 Then
                                                                    DrawMod.TGame.Data.MapObj(0).HexObj(hexX, hexY).HeightLevel = 1
                                                                End If
                                                            ElseIf pathMatrix.Value(hexX, hexY) = range1 + 2 And DrawMod.RandyNumber.Next(0, 100) < 25 Then
                                                                If DrawMod.TGame.Data.MapObj(0).HexObj(hexX, hexY).HeightLevel > 1 Then
                                                                    DrawMod.TGame.Data.MapObj(0).HexObj(hexX, hexY).HeightLevel = 1
                                                                End If
                                                            ElseIf pathMatrix.Value(hexX, hexY) <= range2 Then
                                                                If DrawMod.TGame.Data.MapObj(0).HexObj(hexX, hexY).HeightLevel > 2 Then
                                                                    DrawMod.TGame.Data.MapObj(0).HexObj(hexX, hexY).HeightLevel = 2
                                                                End If
                                                            ElseIf pathMatrix.Value(hexX, hexY) = range2 + 1 And DrawMod.RandyNumber.Next(0, 100) < 50 Then
                                                                If DrawMod.TGame.Data.MapObj(0).HexObj(hexX, hexY).HeightLevel > 2 Then
                                                                    DrawMod.TGame.Data.MapObj(0).HexObj(hexX, hexY).HeightLevel = 2
                                                                End If
                                                            ElseIf pathMatrix.Value(hexX, hexY) = range2 + 2 And DrawMod.RandyNumber.Next(0, 100) < 25 AndAlso DrawMod.TGame.Data.MapObj(0).HexObj(hexX, hexY).HeightLevel > 2 Then
                                                                DrawMod.TGame.Data.MapObj(0).HexObj(hexX, hexY).HeightLevel = 2
                                                            End If
                                                        End If
                                                    End If
                                                Next
                                            Next
                                        End If
                                        ' Setting pass to 99 ends the pass loop. The connection
                                        ' count then limits how many links each sea gets, and
                                        ' setting idx2 to 9999 ends the partner loop.
                                        pass = 99
                                        connections += 1
                                        ' Seas in the top sixth of the limit may link up to four
                                        ' times, the top quarter three, and the top half twice;
                                        ' the rest stop after one link.
                                        If idx < seaCountLimit / 6 Then
                                            If connections >= 4 Then idx2 = 9999
                                        ElseIf idx < seaCountLimit / 4 Then
                                            If connections >= 3 Then idx2 = 9999
                                        ElseIf idx < seaCountLimit / 2 Then
                                            If connections >= 2 Then idx2 = 9999
                                        Else
                                            idx2 = 9999
                                        End If
                                    ElseIf found And pass = 0 Then
                                        pass = 99
                                    End If
                                Next
                            End If
                        Next
                    Next
                End If

                Dim changed2 As Boolean = True
                Dim iter2 As Integer = 0
                Dim neighbour8 As Coordinate
                ' Carving can leave steep edges, so any hex more than 3 levels above a neighbour
                ' is lowered one step per round, for up to 199 rounds.
                Do While changed2 And iter2 < 199
                    iter2 += 1
                    changed2 = False
                    For level = 1 To 9
                        For hexX = 0 To mapWidth
                            For hexY = 0 To mapHeight
                                valueA = game.Data.MapObj(0).HexObj(hexX, hexY).GetHexLibVarValue(heightVar)
                                If game.Data.MapObj(0).HexObj(hexX, hexY).HeightLevel = level Then
                                    For dir = 1 To 6
                                        neighbour8 = game.HandyFunctionsObj.HexNeighbour(hexX, hexY, 0, dir)
                                        If neighbour8.onmap AndAlso game.Data.MapObj(0).HexObj(hexX, hexY).HeightLevel > game.Data.MapObj(0).HexObj(neighbour8.x, neighbour8.y).HeightLevel + 3 Then
                                            game.Data.MapObj(0).HexObj(hexX, hexY).HeightLevel = game.Data.MapObj(0).HexObj(hexX, hexY).HeightLevel - 1
                                            changed2 = True
                                        End If
                                    Next
                                End If
                            Next
                        Next
                    Next
                Loop

                If landLevelCount > 0 Then
                    Dim heightAvg As New AIMatrix(game.DC2AIObj)
                    Dim seaMask2 As New AIMatrix(game.DC2AIObj)
                    For hexX = 0 To mapWidth
                        For hexY = 0 To mapHeight
                            If game.HandyFunctionsObj.IsHexSea(hexX, hexY, 0) Then
                                If game.Data.MapObj(0).HexObj(hexX, hexY).HeightLevel = 0 Then
                                    valueA = 10
                                End If
                                If game.Data.MapObj(0).HexObj(hexX, hexY).HeightLevel = 1 Then
                                    valueA = seaLevels(1) + 10
                                End If
                                If game.Data.MapObj(0).HexObj(hexX, hexY).HeightLevel = 2 Then
                                    valueA = seaLevels(2) + 10
                                End If
                                If game.Data.MapObj(0).HexObj(hexX, hexY).HeightLevel = 3 Then
                                    valueA = seaLevels(3) + 10
                                End If
                                If game.Data.MapObj(0).HexObj(hexX, hexY).HeightLevel < 4 Then
                                    seaMask2.Value(hexX, hexY) = 1
                                End If
                            End If
                            heightAvg.Value(hexX, hexY) = game.Data.MapObj(0).HexObj(hexX, hexY).GetHexLibVarValue(heightVar)
                        Next
                    Next
                    heightAvg = heightAvg.AverageValuesForAnyRegimeWithMask(6, seaMask2, True)
                End If
            End If

            Dim riverLength As Integer = 10
            Dim riverCount As Integer = 0
            Dim riverMatrix, riverMatrix2 As AIMatrix
            Dim riverRange As Integer
            Dim riverResult, riverResult2 As MapMatrix2Plus6int
            Dim connected, goOn As Boolean
            Dim candidates As SimpleList
            Dim steps2, curX, curY, curDir, curValue, riverType, newRiverType, nextX, nextValue As Integer
            allLinks = New SimpleList()
            For pass2 As Integer = 1 To riverLength + 3
                For idx = 0 To seas.Counter
                    ' Pass p handles seas of exactly p hexes, pass 11 seas of 10 to 20, pass 12
                    ' seas of 21 or more, and pass 13 every sea. A sea can be handled in more than
                    ' one pass, and at most 200 attempts are made.
                    If riverCount < 200 AndAlso (seas.Weight(idx) = pass2 Or pass2 = riverLength + 3 Or (pass2 = riverLength + 1 And seas.Weight(idx) >= 10 And seas.Weight(idx) <= 20) Or (pass2 = riverLength + 2 And seas.Weight(idx) >= 21)) Then
                        riverCount += 1
                        riverMatrix = New AIMatrix(game.DC2AIObj)
                        riverMatrix2 = New AIMatrix(game.DC2AIObj)
                        For hexX = 0 To game.Data.MapObj(0).MapWidth
                            For hexY = 0 To game.Data.MapObj(0).MapHeight
                                If seaZones.Value(hexX, hexY) = seas.Id(idx) Then ' mark sea hexes of this sea
                                    ' The sea's own hexes are marked 111111 in both matrices and
                                    ' serve as the expansion source.
                                    riverMatrix.Value(hexX, hexY) = 111111
                                    riverMatrix2.Value(hexX, hexY) = 111111
                                End If
                            Next
                        Next
                        riverRange = 99
                        ' Seas without a river mouth get a range from their size; a mouth grade of
                        ' 1 to 4 gives 10 to 22 plus a size bonus. Example: grade 2 and 30 hexes
                        ' give 14 + 4 = 18.
                        If seas.Data1(idx) < 1 And seas.Weight(idx) > 3 Then riverRange = 4
                        If seas.Data1(idx) < 1 And seas.Weight(idx) > 6 Then riverRange = 6
                        If seas.Data1(idx) < 1 And seas.Weight(idx) > 20 Then riverRange = 8
                        If seas.Data1(idx) < 1 And seas.Weight(idx) > 45 Then riverRange = 10
                        If seas.Data1(idx) < 1 And seas.Weight(idx) > 125 Then riverRange = 12
                        If seas.Data1(idx) >= 1 Then
                            If seas.Data1(idx) = 1 Then riverRange = 10
                            If seas.Data1(idx) = 2 Then riverRange = 14
                            If seas.Data1(idx) = 3 Then riverRange = 18
                            If seas.Data1(idx) = 4 Then riverRange = 22
                            If seas.Weight(idx) > 50 Then
                                riverRange += 8
                            ElseIf seas.Weight(idx) > 25 Then
                                riverRange += 4
                            ElseIf seas.Weight(idx) > 10 Then
                                riverRange += 2
                            ElseIf seas.Weight(idx) > 5 Then
                                riverRange += 1
                            End If
                        End If
                        ' Mean rain then scales the range. Example: 18 at rain 200 becomes CInt(18
                        ' / 1.66) = 11. A range still at 99 stays at or above 99 only when the
                        ' mean rain is 600 or more, so drier small seas get a finite range from
                        ' it.
                        If seas.Data2(idx) < 50 Then
                            riverRange = CInt(riverRange / 4)
                        ElseIf seas.Data2(idx) < 120 Then
                            riverRange = CInt(riverRange / 2.5)
                        ElseIf seas.Data2(idx) < 300 Then
                            riverRange = CInt(riverRange / 1.66)
                        ElseIf seas.Data2(idx) < 600 Then
                            riverRange = CInt(riverRange / 1.34)
                        ElseIf seas.Data2(idx) >= 2000 Then
                            If seas.Data2(idx) < 4000 Then
                                riverRange = CInt(riverRange * 1.4)
                            ElseIf seas.Data2(idx) < 7000 Then
                                riverRange = CInt(riverRange * 1.7)
                            Else
                                riverRange *= 2
                            End If
                        End If
                        If riverRange < 99 Then
                            riverResult = riverMatrix.ExpandRiver(Nothing, riverRange, True, True)
                            links = New SimpleList()
                            For hexX = 0 To game.Data.MapObj(0).MapWidth
                                For hexY = 0 To game.Data.MapObj(0).MapHeight
                                    If seaZones.Value(hexX, hexY) <> seas.Id(idx) AndAlso seaZones.Value(hexX, hexY) > 0 Then
                                        dir = 0
                                        Do
                                            If riverResult.Value(hexX, hexY, dir) > 0 Then
                                                ' Every edge value above 0 on another sea records a
                                                ' link in links and allLinks. allLinks is later read
                                                ' by the salinity chains.
                                                links.AddWeight(seas.Id(idx), 1, seaZones.Value(hexX, hexY), 0, 0, 0, 0, True, True, False)
                                                allLinks.AddWeight(seas.Id(idx), 1, seaZones.Value(hexX, hexY), 0, 0, 0, 0, True, True, False)
                                            End If
                                            dir += 1
                                        Loop Until dir > 5
                                    End If
                                Next
                            Next
                            ' see if an alternative route to a bigger sea can be found
                            connected = False
                            For idx2 = 0 To links.Counter
                                ' A sea is connected when one of its links leads to a sea with a
                                ' larger Weight; FindWeight is used to read that sea's size.
                                If links.Id(idx2) = seas.Id(idx) AndAlso seas.FindWeight(links.Data1(idx2), -1, -1, -1, -1, -1) > seas.Weight(idx) Then
                                    connected = True
                                End If
                            Next
                            If Not connected And Not (pass2 = riverLength + 3) Then
                                riverResult2 = riverMatrix2.ExpandRiver(Nothing, riverRange, False, True)
                                candidates = New SimpleList()
                                For hexX = 0 To game.Data.MapObj(0).MapWidth
                                    For hexY = 0 To game.Data.MapObj(0).MapHeight
                                        If seaZones.Value(hexX, hexY) <> seas.Id(idx) AndAlso seaZones.Value(hexX, hexY) > 0 Then
                                            dir = 0
                                            Do
                                                If riverResult2.Value(hexX, hexY, dir) > 0 Then
                                                    valueA = riverResult2.Value(hexX, hexY, dir)
                                                    ' A candidate's score is its edge value times 100
                                                    ' over the square root of the target's size.
                                                    ' Example: edge value 9 and a target of 100 hexes
                                                    ' give 90. The lowest score per target sea is kept.
                                                    valueA *= 100
                                                    valueC = seas.FindWeight(seaZones.Value(hexX, hexY), -1, -1, -1, -1, -1)
                                                    If valueC >= seas.Weight(idx) And links.FindNr(seas.Id(idx), seaZones.Value(hexX, hexY), -1, -1, -1, -1) = -1 Then
                                                        valueC = CInt(Math.Sqrt(valueC))
                                                        valueA = CInt(valueA / valueC)
                                                        valueB = candidates.FindNr(seas.Id(idx), seaZones.Value(hexX, hexY), -1, -1, -1, -1)
                                                        If valueB = -1 Then
                                                            candidates.Add(seas.Id(idx), valueA, seaZones.Value(hexX, hexY), hexX, hexY, dir, riverResult2.Value(hexX, hexY, dir), False, False)
                                                        ElseIf valueA < candidates.Weight(valueB) Then
                                                            candidates.Weight(valueB) = valueA
                                                            candidates.Data2(valueB) = hexX
                                                            candidates.Data3(valueB) = hexY
                                                            candidates.Data4(valueB) = dir
                                                            candidates.Data5(valueB) = riverResult2.Value(hexX, hexY, dir)
                                                        End If
                                                    End If
                                                End If
                                                dir += 1
                                            Loop Until dir > 5
                                        End If
                                    Next
                                Next
                                candidates.SortHighSpeed()
                                If candidates.Counter > -1 Then
                                    ' Entry 0 after sorting is the chosen target. Adding its size
                                    ' to this sea's Weight makes this sea count as bigger in later
                                    ' passes.
                                    seas.Weight(idx) = seas.Weight(idx) + seas.FindWeight(candidates.Data1(0), -1, -1, -1, -1, -1)
                                    For hexX = 0 To game.Data.MapObj(0).MapWidth
                                        For hexY = 0 To game.Data.MapObj(0).MapHeight
                                            If seaZones.Value(hexX, hexY) <> seas.Id(idx) Then
                                                dir = 0
                                                Do
                                                    ' Zero edges outside this sea become -1, so they
                                                    ' fail the positive-value tests of the walk.
                                                    If riverResult2.Value(hexX, hexY, dir) = 0 Then
                                                        riverResult2.Value(hexX, hexY, dir) = -1
                                                    End If
                                                    dir += 1
                                                Loop Until dir > 5
                                            End If
                                        Next
                                    Next
                                    goOn = True
                                    steps2 = 0
                                    curX = candidates.Data2(0)
                                    curY = candidates.Data3(0)
                                    curDir = candidates.Data4(0)
                                    curValue = candidates.Data5(0)
                                    riverType = -1
                                    ' The river type starts from the sea's mouth grade and is
                                    ' upgraded by size. Example: over 250 hexes gives grade 4,
                                    ' type 0; over 100 gives type 1 unless the type is already 0.
                                    riverType = gradeRiver(seas.Data1(idx))
                                    newRiverType = riverType
                                    If seas.Weight(idx) > 250 Then
                                        newRiverType = gradeRiver(4)
                                    ElseIf seas.Weight(idx) > 100 And Not riverType = 0 Then
                                        newRiverType = gradeRiver(3)
                                    ElseIf seas.Weight(idx) > 25 And Not (riverType = 0 Or riverType = 1) Then
                                        newRiverType = gradeRiver(2)
                                    ElseIf seas.Weight(idx) > 5 And Not (riverType = 0 Or riverType = 1 Or riverType = 2) Then
                                        newRiverType = gradeRiver(1)
                                    End If
                                    If riverType <> newRiverType Then
                                        riverType = newRiverType
                                    End If
                                    Do While goOn
                                        goOn = False
                                        steps2 += 1
                                        nextX = -1
                                        dir = curDir + 1 ' check the sides next to the current direction
                                        If dir > 5 Then dir -= 6
                                        ' The walk looks for a lower positive edge value, first on
                                        ' the two side edges of the current hex. Because curValue
                                        ' drops with each hit, the last accepted edge has the
                                        ' lowest value among those checked.
                                        If riverResult2.Value(curX, curY, dir) < curValue And riverResult2.Value(curX, curY, dir) > 0 Then
                                            nextX = curX
                                            nextY = curY
                                            nextDir = dir
                                            nextValue = riverResult2.Value(curX, curY, dir)
                                            curValue = nextValue
                                        End If
                                        dir = curDir - 1
                                        If dir < 0 Then dir = 5
                                        If riverResult2.Value(curX, curY, dir) < curValue And riverResult2.Value(curX, curY, dir) > 0 Then
                                            nextX = curX
                                            nextY = curY
                                            nextDir = dir
                                            nextValue = riverResult2.Value(curX, curY, dir)
                                            curValue = nextValue
                                        End If
                                        If nextX = -1 Then
                                            ' Only if neither side edge is lower does the walk
                                            ' cross the current edge and test the facing edge of
                                            ' the neighbour and its two side edges.
                                            dir = curDir
                                            If aiObj.TempHexNeighbour(curX, curY, dir).onmap Then
                                                oppositeDir = dir + 3
                                                If oppositeDir > 5 Then oppositeDir -= 6
                                                If aiObj.TempHexNeighbour(curX, curY, dir).x <= DrawMod.TGame.Data.MapObj(0).MapWidth And aiObj.TempHexNeighbour(curX, curY, dir).y <= DrawMod.TGame.Data.MapObj(0).MapHeight Then
                                                    sideDir = oppositeDir
                                                    If riverResult2.Value(aiObj.TempHexNeighbour(curX, curY, dir).x, aiObj.TempHexNeighbour(curX, curY, dir).y, sideDir) < curValue And riverResult2.Value(aiObj.TempHexNeighbour(curX, curY, dir).x, aiObj.TempHexNeighbour(curX, curY, dir).y, sideDir) > 0 Then
                                                        nextX = aiObj.TempHexNeighbour(curX, curY, dir).x
                                                        nextY = aiObj.TempHexNeighbour(curX, curY, dir).y
                                                        nextDir = sideDir
                                                        nextValue = riverResult2.Value(aiObj.TempHexNeighbour(curX, curY, dir).x, aiObj.TempHexNeighbour(curX, curY, dir).y, sideDir)
                                                        curValue = nextValue
                                                    End If
                                                    sideDir = oppositeDir + 1
                                                    If sideDir > 5 Then sideDir = 0
                                                    If riverResult2.Value(aiObj.TempHexNeighbour(curX, curY, dir).x, aiObj.TempHexNeighbour(curX, curY, dir).y, sideDir) < curValue And riverResult2.Value(aiObj.TempHexNeighbour(curX, curY, dir).x, aiObj.TempHexNeighbour(curX, curY, dir).y, sideDir) > 0 Then
                                                        nextX = aiObj.TempHexNeighbour(curX, curY, dir).x
                                                        nextY = aiObj.TempHexNeighbour(curX, curY, dir).y
                                                        nextDir = sideDir
                                                        nextValue = riverResult2.Value(aiObj.TempHexNeighbour(curX, curY, dir).x, aiObj.TempHexNeighbour(curX, curY, dir).y, sideDir)
                                                        curValue = nextValue
                                                    End If
                                                    sideDir = oppositeDir - 1
                                                    If sideDir < 0 Then sideDir = 5
                                                    If riverResult2.Value(aiObj.TempHexNeighbour(curX, curY, dir).x, aiObj.TempHexNeighbour(curX, curY, dir).y, sideDir) < curValue And riverResult2.Value(aiObj.TempHexNeighbour(curX, curY, dir).x, aiObj.TempHexNeighbour(curX, curY, dir).y, sideDir) > 0 Then
                                                        nextX = aiObj.TempHexNeighbour(curX, curY, dir).x
                                                        nextY = aiObj.TempHexNeighbour(curX, curY, dir).y
                                                        nextDir = sideDir
                                                        nextValue = riverResult2.Value(aiObj.TempHexNeighbour(curX, curY, dir).x, aiObj.TempHexNeighbour(curX, curY, dir).y, sideDir)
                                                        curValue = nextValue
                                                    End If
                                                End If
                                            End If
                                        End If
                                        If nextX > -1 Then
                                            goOn = True
                                            ' Each step draws the river on the current and the
                                            ' next edge, on both hexes sharing each edge, but
                                            ' never on sea hexes.
                                            If Not DrawMod.TGame.HandyFunctionsObj.IsHexSea(curX, curY, 0) Then
                                                DrawMod.TGame.Data.MapObj(0).HexObj(curX, curY).RiverType(curDir) = riverType
                                                oppositeDir = curDir + 3
                                                If oppositeDir > 5 Then oppositeDir -= 6
                                                neighbour = game.HandyFunctionsObj.HexNeighbour(curX, curY, 0, curDir + 1)
                                                If neighbour.onmap Then
                                                    DrawMod.TGame.Data.MapObj(0).HexObj(neighbour.x, neighbour.y).RiverType(oppositeDir) = riverType
                                                End If
                                            End If
                                            If Not DrawMod.TGame.HandyFunctionsObj.IsHexSea(nextX, nextY, 0) Then
                                                DrawMod.TGame.Data.MapObj(0).HexObj(nextX, nextY).RiverType(nextDir) = riverType
                                                oppositeDir = nextDir + 3
                                                If oppositeDir > 5 Then oppositeDir -= 6
                                                neighbour = game.HandyFunctionsObj.HexNeighbour(nextX, nextY, 0, nextDir + 1)
                                                If neighbour.onmap Then
                                                    DrawMod.TGame.Data.MapObj(0).HexObj(neighbour.x, neighbour.y).RiverType(oppositeDir) = riverType
                                                End If
                                            End If
                                            curX = nextX
                                            curY = nextY
                                            curValue = riverResult2.Value(nextX, nextY, nextDir)
                                            curDir = nextDir
                                        End If
                                        ' The walk ends when a step finds nothing lower, when the
                                        ' value falls to 1 or less, or after 999 steps.
                                        If steps2 > 999 Then goOn = False
                                        If curValue <= 1 Then goOn = False
                                    Loop
                                End If
                            End If
                        End If
                    End If
                Next
            Next

            ' bridges around water features
            Dim changed3 As Boolean = True
            Dim finalPass As Boolean = False
            Dim rounds As Integer = 0
            ' The branch rain limit starts at a fifteenth of value54 with a floor of 50. Example:
            ' value54 1500 gives 100; value122 120 divides it by 2.5 to 40, and a game-seeded draw
            ' of 30 multiplies it by 4 to 160.
            Dim rainLimit As Integer = Math.Max(50, CInt(value54 / 15))
            Dim bridgeRandom As System.Random
            Dim side0, side1, side2, side3, side4, side5, side6, side11, side12, side13, side14 As CoordinateZ
            Dim baseHeight, otherHeight, bestHeight, bestSide, rainValue, newType, riverValue As Integer
            If value122 >= 200 Then
                rainLimit = CInt(rainLimit / 3.5)
            ElseIf value122 >= 100 Then
                rainLimit = CInt(rainLimit / 2.5)
            ElseIf value122 >= 50 Then
                rainLimit = CInt(rainLimit / 1.6)
            End If
            bridgeRandom = New System.Random(game.Data.GameID)
            valueA = bridgeRandom.Next(1, 100)
            If valueA < 66 Then
                If valueA >= 40 Then
                    rainLimit *= 2
                ElseIf valueA >= 25 Then
                    rainLimit *= 4
                ElseIf valueA >= 10 Then
                    rainLimit *= 6
                Else
                    rainLimit *= 15
                End If
            End If
            ' Rounds repeat while branches are added, for up to 99 rounds. After a round without
            ' changes one more final round runs and then the loop ends.
            Do While changed3 And rounds < 99
                rounds += 1
                changed3 = False
                For hexX = 0 To game.Data.MapObj(0).MapWidth
                    For hexY = 0 To game.Data.MapObj(0).MapHeight
                        dir = 0
                        Do
                            If game.Data.MapObj(0).HexObj(hexX, hexY).RiverType(dir) > -1 Then
                                ' The HexNeighbourRiver positions are read as pairs: 1 and 4 with
                                ' land hex 5, and 2 and 3 with land hex 6. The far positions 11 to
                                ' 14 are the hexes a branch may climb to.
                                side0 = game.HandyFunctionsObj.HexNeighbourRiver(hexX, hexY, dir, 0)
                                If side0.onmap Then
                                    side1 = game.HandyFunctionsObj.HexNeighbourRiver(hexX, hexY, dir, 1)
                                    side2 = game.HandyFunctionsObj.HexNeighbourRiver(hexX, hexY, dir, 2)
                                    side3 = game.HandyFunctionsObj.HexNeighbourRiver(hexX, hexY, dir, 3)
                                    side4 = game.HandyFunctionsObj.HexNeighbourRiver(hexX, hexY, dir, 4)
                                    side5 = game.HandyFunctionsObj.HexNeighbourRiver(hexX, hexY, dir, 5)
                                    side6 = game.HandyFunctionsObj.HexNeighbourRiver(hexX, hexY, dir, 6)
                                    baseHeight = game.Data.MapObj(0).HexObj(side5.x, side5.y).GetHexLibVarValue(heightVar)
                                    otherHeight = -1
                                    bestHeight = -1
                                    bestSide = -1
                                    ' A branch side needs both flanking edges free of rivers and
                                    ' its side hex on land.
                                    If side1.onmap And side4.onmap And side5.onmap AndAlso Not game.HandyFunctionsObj.IsHexSea(side5.x, side5.y, 0) AndAlso game.Data.MapObj(0).HexObj(side1.x, side1.y).RiverType(side1.z) = -1 AndAlso game.Data.MapObj(0).HexObj(side4.x, side4.y).RiverType(side4.z) = -1 Then
                                        ' In the final round every edge meeting these conditions
                                        ' is re-typed to gradeRiver(1), type 3, on both sides.
                                        If finalPass Then
                                            newType = gradeRiver(1)
                                            game.Data.MapObj(0).HexObj(hexX, hexY).RiverType(dir) = newType
                                            side1 = game.HandyFunctionsObj.HexNeighbourRiver(hexX, hexY, dir, 0)
                                            If side1.onmap Then
                                                game.Data.MapObj(0).HexObj(side1.x, side1.y).RiverType(side1.z) = newType
                                            End If
                                        ElseIf Not game.HandyFunctionsObj.HasHexRiver(side5.x, side5.y, 0) Then
                                            ' Otherwise a far hex without rivers, higher than the
                                            ' side hex and with rain above the limit, can be the
                                            ' target. The lowest such height wins.
                                            side11 = game.HandyFunctionsObj.HexNeighbourRiver(hexX, hexY, dir, 11)
                                            If side11.onmap AndAlso Not game.HandyFunctionsObj.HasHexRiver(side11.x, side11.y, 0) Then
                                                otherHeight = game.Data.MapObj(0).HexObj(side11.x, side11.y).GetHexLibVarValue(heightVar)
                                                If otherHeight > baseHeight Then
                                                    rainValue = game.Data.MapObj(0).HexObj(side11.x, side11.y).GetHexLibVarValue(rainVar)
                                                    If rainValue > rainLimit AndAlso (bestHeight = -1 Or otherHeight < bestHeight) Then
                                                        bestHeight = otherHeight
                                                        bestSide = 1
                                                    End If
                                                End If
                                            End If
                                            side14 = game.HandyFunctionsObj.HexNeighbourRiver(hexX, hexY, dir, 14)
                                            If side14.onmap AndAlso Not game.HandyFunctionsObj.HasHexRiver(side14.x, side14.y, 0) Then
                                                otherHeight = game.Data.MapObj(0).HexObj(side14.x, side14.y).GetHexLibVarValue(heightVar)
                                                If otherHeight > baseHeight Then
                                                    rainValue = game.Data.MapObj(0).HexObj(side14.x, side14.y).GetHexLibVarValue(rainVar)
                                                    If rainValue > rainLimit AndAlso (bestHeight = -1 Or otherHeight < bestHeight) Then
                                                        bestHeight = otherHeight
                                                        bestSide = 4
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                    If side2.onmap And side3.onmap And side6.onmap AndAlso Not game.HandyFunctionsObj.IsHexSea(side6.x, side6.y, 0) AndAlso game.Data.MapObj(0).HexObj(side2.x, side2.y).RiverType(side2.z) = -1 AndAlso game.Data.MapObj(0).HexObj(side3.x, side3.y).RiverType(side3.z) = -1 Then
                                        If finalPass Then
                                            newType = gradeRiver(1)
                                            game.Data.MapObj(0).HexObj(hexX, hexY).RiverType(dir) = newType
                                            side1 = game.HandyFunctionsObj.HexNeighbourRiver(hexX, hexY, dir, 0)
                                            If side1.onmap Then
                                                game.Data.MapObj(0).HexObj(side1.x, side1.y).RiverType(side1.z) = newType
                                            End If
                                        ElseIf Not game.HandyFunctionsObj.HasHexRiver(side6.x, side6.y, 0) Then
                                            side12 = game.HandyFunctionsObj.HexNeighbourRiver(hexX, hexY, dir, 12)
                                            If side12.onmap AndAlso Not game.HandyFunctionsObj.HasHexRiver(side12.x, side12.y, 0) Then
                                                otherHeight = game.Data.MapObj(0).HexObj(side12.x, side12.y).GetHexLibVarValue(heightVar)
                                                If otherHeight > baseHeight Then
                                                    rainValue = game.Data.MapObj(0).HexObj(side12.x, side12.y).GetHexLibVarValue(rainVar)
                                                    If rainValue > rainLimit AndAlso (bestHeight = -1 Or otherHeight < bestHeight) Then
                                                        bestHeight = otherHeight
                                                        bestSide = 2
                                                    End If
                                                End If
                                            End If
                                            side13 = game.HandyFunctionsObj.HexNeighbourRiver(hexX, hexY, dir, 13)
                                            If side13.onmap AndAlso Not game.HandyFunctionsObj.HasHexRiver(side13.x, side13.y, 0) Then
                                                otherHeight = game.Data.MapObj(0).HexObj(side13.x, side13.y).GetHexLibVarValue(heightVar)
                                                If otherHeight > baseHeight Then
                                                    rainValue = game.Data.MapObj(0).HexObj(side13.x, side13.y).GetHexLibVarValue(rainVar)
                                                    If rainValue > rainLimit AndAlso (bestHeight = -1 Or otherHeight < bestHeight) Then
                                                        bestHeight = otherHeight
                                                        bestSide = 3
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                    If bestSide > 0 Then
                                        changed3 = True
                                        riverValue = game.Data.MapObj(0).HexObj(hexX, hexY).RiverType(dir)
                                        ' The branch is one grade smaller than its river, but
                                        ' never below grade 1. Example: type 0 has grade 4, giving
                                        ' grade 3 and type 1; type 3 stays type 3.
                                        valueA = riverGrade(riverValue)
                                        If valueA > 1 Then
                                            valueA -= 1
                                        End If
                                        riverValue = gradeRiver(valueA)
                                        If bestSide = 1 Then side0 = side1
                                        If bestSide = 2 Then side0 = side2
                                        If bestSide = 3 Then side0 = side3
                                        If bestSide = 4 Then side0 = side4
                                        If side0.onmap Then
                                            game.Data.MapObj(0).HexObj(side0.x, side0.y).RiverType(side0.z) = riverValue
                                            side1 = game.HandyFunctionsObj.HexNeighbourRiver(side0.x, side0.y, side0.z, 0)
                                            changed3 = True
                                            If side1.onmap Then
                                                game.Data.MapObj(0).HexObj(side1.x, side1.y).RiverType(side1.z) = riverValue
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                            dir += 1
                        Loop Until dir > 5
                    Next
                Next
                If finalPass Then
                    changed3 = False
                ElseIf Not changed3 Then
                    changed3 = True
                    finalPass = True
                End If
            Loop
        End If

        '-------------------------------------------------------
        ' calculate salinity
        '-------------------------------------------------------
        If value84 < 1 And VegCallCount < 2 Then
            ' Salinity is only computed when value84 is below 1 and on the first or an earlier
            ' call. The three summary rows are reset to 0 so they read 0 when no sea exists.
            Dim salinityVar As Integer = game.Data.FindLibVar("Salinity", "SE_Random")
            Dim slRandom84 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Random", 84, 0, 0))
            Dim landscapeC, landscapeD, coverage2, tolerance1, tolerance2, slRandom104, slRandom111, lifeId, lifePresent, heightVar3 As Integer
            Dim seaMatrix As AIMatrix
            Dim seaMax As Integer
            Dim seaHexes(), seaScore(), seaDepth(), coastHeight(), coastCount(), seaTemp() As Integer
            Dim seaHexTotal, seaPercent2, avgSeaTemp As Integer
            game.Data.StringListObj(slRandom86).SetData(0, 130, 2, 0, False)
            game.Data.StringListObj(slRandom86).SetData(0, 131, 2, 0, False)
            game.Data.StringListObj(slRandom86).SetData(0, 132, 2, 0, False)
            For hexX = 0 To mapWidth
                For hexY = 0 To mapHeight
                    ' Old salinity values are removed from every hex first, so land never keeps a
                    ' value from an earlier run.
                    game.Data.MapObj(0).HexObj(hexX, hexY).RemoveHexLibVarSlotNr(salinityVar)
                Next
            Next
            valueA = 0
            landscapeC = CInt(Val(game.Data.StringListObj(slRandom86).GetData(0, 44, 2)))
            landscapeD = CInt(Val(game.Data.StringListObj(slRandom86).GetData(0, 45, 2)))
            For hexX = 0 To mapWidth
                For hexY = 0 To mapHeight
                    If game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType = landscapeC Then
                        valueA += 1
                    ElseIf game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType = landscapeD Then
                        valueA += 1
                    ElseIf game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType >= 16 And game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType <= 18 Then
                        valueA += 1
                    ElseIf game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType = 25 Or game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType = 26 Then
                        valueA += 1
                    ElseIf game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType = 29 Then
                        valueA += 1
                    End If
                Next
            Next
            coverage2 = CInt(100 * valueA / (mapWidth * mapHeight))
            tolerance1 = 0
            tolerance2 = 0
            slRandom104 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Random", 104, 0, 0))
            slRandom111 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Random", 111, 0, 0))
            For idx = 0 To game.Data.StringListObj(slRandom104).Length
                ' Column 16 of SE_Random 104 gives a tolerance for each life form present in
                ' SE_Random 111. The second maximum only counts forms with column 18 above 250 and
                ' column 3 of 2 or more.
                lifeId = CInt(Val(game.Data.StringListObj(slRandom104).Data(idx, 2)))
                valueF = CInt(Val(game.Data.StringListObj(slRandom104).Data(idx, 3)))
                valueG = CInt(Val(game.Data.StringListObj(slRandom104).Data(idx, 16)))
                valueC = CInt(Val(game.Data.StringListObj(slRandom104).Data(idx, 3)))
                valueH = CInt(Val(game.Data.StringListObj(slRandom104).Data(idx, 18)))
                lifePresent = CInt(Val(game.Data.StringListObj(slRandom111).GetData(0, lifeId, 2)))
                If lifePresent > 0 Then
                    If valueG > tolerance1 And valueH > 1 Then
                        tolerance1 = valueG
                    End If
                    If valueG > tolerance2 And valueH > 250 And valueC >= 2 Then
                        tolerance2 = valueG
                    End If
                End If
            Next
            ' Both maxima are cut to 66 percent and averaged. Example: 600 and 300 become 396 and
            ' 198, so tolerance1 is 297.
            tolerance1 = CInt(tolerance1 * 0.66)
            tolerance2 = CInt(tolerance2 * 0.66)
            tolerance1 = CInt((tolerance1 + tolerance2) / 2)
            heightVar3 = game.Data.FindLibVar("HeightMap", "SE_Random")
            ' Seas are taken from the river stage's sea IDs. Per-sea arrays are padded by 100 past
            ' the highest ID.
            seaMatrix = seaZones.Clone()
            seaMax = seaMatrix.ReturnHighestValueInMatrix()
            ReDim seaHexes(seaMatrix.ReturnHighestValueInMatrix() + 100)
            ReDim seaScore(seaMatrix.ReturnHighestValueInMatrix() + 100)
            ReDim seaDepth(seaMatrix.ReturnHighestValueInMatrix() + 100)
            ReDim coastHeight(seaMatrix.ReturnHighestValueInMatrix() + 100)
            ReDim coastCount(seaMatrix.ReturnHighestValueInMatrix() + 100)
            ReDim seaTemp(seaMax + 100)
            seaHexTotal = 0
            seaPercent2 = 0
            avgSeaTemp = 0
            For hexX = 0 To mapWidth
                For hexY = 0 To mapHeight
                    If seaMatrix.Value(hexX, hexY) > 0 Then
                        seaHexTotal += 1
                        seaHexes(seaMatrix.Value(hexX, hexY)) = seaHexes(seaMatrix.Value(hexX, hexY)) + 1
                        dir = 1
                        Do
                            neighbour = game.HandyFunctionsObj.HexNeighbour(hexX, hexY, 0, dir)
                            valueB = 0
                            valueC = 0
                            ' Each land neighbour adds its own height to the sea's coast total,
                            ' since the sums restart for every direction.
                            If neighbour.onmap AndAlso (seaMatrix.Value(neighbour.x, neighbour.y) < 1 And Not game.HandyFunctionsObj.IsHexSea(neighbour.x, neighbour.y, 0)) Then
                                valueD = game.Data.MapObj(0).HexObj(neighbour.x, neighbour.y).GetHexLibVarValue(heightVar3)
                                valueB += valueD
                                valueC += 1
                            End If
                            If valueC > 0 Then
                                valueE = CInt(valueB / valueC)
                                coastHeight(seaMatrix.Value(hexX, hexY)) = coastHeight(seaMatrix.Value(hexX, hexY)) + valueE
                                coastCount(seaMatrix.Value(hexX, hexY)) = coastCount(seaMatrix.Value(hexX, hexY)) + 1
                            End If
                            dir += 1
                        Loop Until dir > 6
                        valueD = game.Data.MapObj(0).HexObj(hexX, hexY).GetHexLibVarValue(heightVar3)
                        seaDepth(seaMatrix.Value(hexX, hexY)) = seaDepth(seaMatrix.Value(hexX, hexY)) + Math.Abs(valueD)
                        valueE = CInt((game.Data.MapObj(0).HexObj(hexX, hexY).AreaCode(3) + game.Data.MapObj(0).HexObj(hexX, hexY).AreaCode(1) + game.Data.MapObj(0).HexObj(hexX, hexY).AreaCode(2)) / 3)
                        seaTemp(seaMatrix.Value(hexX, hexY)) = seaTemp(seaMatrix.Value(hexX, hexY)) + valueE
                        avgSeaTemp += valueE
                    End If
                Next
            Next
            If seaHexTotal > 0 Then
                Dim salinity, salinityRoll, maxLevel As Integer
                Dim seaList As SimpleList
                Dim seaSalinity() As Integer
                Dim hexIds, tempMatrix, salinityMatrix As AIMatrix
                Dim chainLevel(), chainParent() As Integer
                Dim chainDone() As Boolean
                Dim again As Boolean
                Dim scoreA, scoreB As Integer
                Dim ratio, smallness, factor, tempWeight As Single
                ' The totals become per-sea averages of depth, coast height and temperature,
                ' divided by each sea's hex count.
                seaPercent2 = CInt(seaHexTotal * 100 / (mapWidth * mapHeight))
                If seaPercent2 > 95 Then seaPercent2 = 95
                avgSeaTemp = CInt(avgSeaTemp / seaHexTotal)
                For idx = 1 To seaMax
                    seaDepth(idx) = CInt(seaDepth(idx) / seaHexes(idx))
                    coastHeight(idx) = CInt(coastHeight(idx) / seaHexes(idx))
                    seaTemp(idx) = CInt(seaTemp(idx) / seaHexes(idx))
                Next
                ' Example: value18 1000, tolerance1 300, 50 percent sea and coverage 9 give 1700 ×
                ' 3 × 0.5 × 1.5 / 10 = 382. With a roll of 3000 the part above 100 becomes 93 +
                ' 186 × 0.9, giving 361.
                salinity = CInt((value18 - tolerance1 + 1000) * 3 * ((100 - seaPercent2) / 100) * (0.5 + Math.Sqrt(coverage2) / 3) / 10)
                salinityRoll = DrawMod.RandyNumber.Next(2000, 4000)
                If salinity > 100 Then
                    salinity = 100 + CInt(CSng((salinity - 100) * 0.33) + CSng((salinity - 100) * 0.66 * Math.Max(0, salinityRoll - tolerance1) / salinityRoll))
                End If
                ' A random factor of 0.75 to 1.33 follows, then a chance of doubling to
                ' quadrupling or of cutting to a third to two thirds.
                salinity = CInt(salinity * DrawMod.RandyNumber.Next(75, 133) / 100)
                If DrawMod.RandyNumber.Next(0, 100) > 80 Then
                    salinity = CInt(salinity * DrawMod.RandyNumber.Next(200, 400) / 100)
                ElseIf DrawMod.RandyNumber.Next(0, 100) < 33 Then
                    salinity = CInt(salinity * DrawMod.RandyNumber.Next(33, 66) / 100)
                End If
                ' A warm average sea divides salinity by a twentieth of its temperature. Averages
                ' up to 20 leave it unchanged.
                If avgSeaTemp > 0 Then
                    salinity = CInt(salinity / Math.Max(1, avgSeaTemp / 20))
                End If
                ' The value18 scale is applied twice. Example: 1000 multiplies by two thirds
                ' twice, about 0.44.
                If value18 < 1500 Then
                    salinity = CInt(salinity * value18 / 1500)
                    salinity = CInt(salinity * value18 / 1500)
                End If
                seaList = New SimpleList()
                ReDim seaSalinity(seaMax)
                hexIds = seaMatrix.Clone()
                For idx = 1 To seaMax
                    ' Each sea is ranked by hex count times depth over coast height, and every sea
                    ' starts with the base salinity.
                    valueA = seaHexes(idx) * seaDepth(idx)
                    valueA = CInt(valueA / Math.Max(1, coastHeight(idx)))
                    seaList.Add(idx, valueA, 0, 0, 0, 0, 0, True, False)
                    seaScore(idx) = valueA
                    seaSalinity(idx) = salinity
                Next
                ReDim chainLevel(seaMax)
                ReDim chainDone(seaMax)
                ReDim chainParent(seaMax)
                maxLevel = 0
                seaList.ReverseSortHighSpeed(False)
                again = True
                ' Chains start at the highest-ranked sea. Across 10 rounds, a linked sea joins as
                ' a child when the parent's adjusted score is below its own. Any sea left over
                ' starts a new chain at level 1 until all are placed.
                Do While again
                    again = False
                    chainLevel(seaList.Id(0)) = 1
                    idx2 = 1
                    Do
                        For idx = 0 To seaList.Counter
                            valueA = seaList.Id(idx)
                            If chainLevel(valueA) > 0 Then
                                For idx3 = 0 To allLinks.Counter
                                    ' A link counts when this sea is its target, or when this sea
                                    ' is its source and the link's Weight exceeds 1.
                                    If allLinks.Data1(idx3) = valueA Or (allLinks.Id(idx3) = valueA And allLinks.Weight(idx3) > 1) Then
                                        If allLinks.Data1(idx3) = valueA Then
                                            valueB = allLinks.Id(idx3)
                                        ElseIf allLinks.Id(idx3) = valueA Then
                                            valueB = allLinks.Data1(idx3)
                                        End If
                                        If valueB > 0 AndAlso (chainLevel(valueB) < 1 And Not chainDone(valueB)) Then
                                            scoreA = coastHeight(valueA) - CInt(seaDepth(valueA) / 50 + Math.Sqrt(seaHexes(valueA) * 5))
                                            scoreB = coastHeight(valueB) - CInt(seaDepth(valueB) / 50 + Math.Sqrt(seaHexes(valueB) * 5))
                                            ' Parents much larger than the child lose score, from
                                            ' 150 at 1.5 times the size up to 2000 at 25 times,
                                            ' which makes joining easier. Later rounds subtract up
                                            ' to 6000 more.
                                            If seaHexes(valueB) * 25 < seaHexes(valueA) Then
                                                scoreA -= 2000
                                            ElseIf seaHexes(valueB) * 10 < seaHexes(valueA) Then
                                                scoreA -= 1300
                                            ElseIf seaHexes(valueB) * 7 < seaHexes(valueA) Then
                                                scoreA -= 1000
                                            ElseIf seaHexes(valueB) * 4 < seaHexes(valueA) Then
                                                scoreA -= 700
                                            ElseIf seaHexes(valueB) * 2.5 < seaHexes(valueA) Then
                                                scoreA -= 400
                                            ElseIf seaHexes(valueB) * 1.5 < seaHexes(valueA) Then
                                                scoreA -= 150
                                            End If
                                            If idx2 = 5 Then scoreA -= 250
                                            If idx2 = 6 Then scoreA -= 500
                                            If idx2 = 7 Then scoreA -= 1000
                                            If idx2 = 8 Then scoreA -= 2000
                                            If idx2 = 9 Then scoreA -= 3500
                                            If idx2 = 10 Then scoreA -= 6000
                                            If scoreA < scoreB Then
                                                chainLevel(valueB) = chainLevel(valueA) + 1
                                                chainParent(valueB) = valueA
                                                If chainLevel(valueB) > maxLevel Then
                                                    maxLevel = chainLevel(valueB)
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                        Next
                        idx2 += 1
                    Loop While idx2 <= 10
                    For idx = 1 To seaMax
                        If chainLevel(idx) > 0 Then
                            chainDone(idx) = True
                        End If
                    Next
                    For idx = 0 To seaList.Counter
                        valueA = seaList.Id(idx)
                        If Not chainDone(valueA) Then
                            again = True
                            chainLevel(valueA) = 1
                            Exit For
                        End If
                    Next
                Loop
                If maxLevel > 0 Then
                    ' Salinity flows from the deepest level upward. Example: a child with a tenth
                    ' of its parent's volume has ratio 0.1 and root 0.32, so it loses 68 percent
                    ' of its salinity and the parent gains a tenth of that amount.
                    For idx2 = maxLevel To 1 Step -1
                        For idx = 1 To seaMax
                            If chainLevel(idx) = idx2 And chainParent(idx) > 0 And idx <> chainParent(idx) Then
                                valueB = idx
                                valueA = chainParent(idx)
                                ratio = (seaDepth(valueB) * seaHexes(valueB)) / (seaDepth(valueA) * (1 + seaHexes(valueA)))
                                If chainLevel(idx) > 1 Then
                                    ratio = ratio / chainLevel(idx)
                                End If
                                If ratio > 1 Then ratio = 1
                                ratio = Math.Sqrt(ratio)
                                valueC = CInt(seaSalinity(valueB) * Math.Max(0.0F, 1.0F - ratio))
                                valueD = CInt((valueC * (seaDepth(valueB) * seaHexes(valueB))) / (seaDepth(valueA) * seaHexes(valueA)))
                                seaSalinity(valueB) = seaSalinity(valueB) - valueC
                                seaSalinity(valueA) = seaSalinity(valueA) + valueD
                            End If
                        Next
                    Next
                End If
                For idx = 1 To seaMax
                    If chainParent(idx) = 0 Or chainLevel(idx) = 1 Then
                        ' Root and level-1 seas up to about 123 hexes get a boost. Example: 16
                        ' hexes give a fourth root of 2, so 1.33 × (20 + salinity / 3.33); very
                        ' small seas add further random increases.
                        smallness = Math.Sqrt(Math.Sqrt(seaHexes(idx)))
                        If smallness <= 3.33 Then
                            smallness = 3.33F - smallness
                            seaSalinity(idx) = seaSalinity(idx) + CInt((20 + salinity / 3.33) * smallness)
                            If seaHexes(idx) <= 3 Then
                                seaSalinity(idx) = seaSalinity(idx) + CInt(seaSalinity(idx) * DrawMod.RandyNumber.Next(0, 100) / 100)
                            End If
                            If seaHexes(idx) <= 6 Then
                                seaSalinity(idx) = seaSalinity(idx) + CInt(seaSalinity(idx) * DrawMod.RandyNumber.Next(0, 50) / 100)
                            End If
                            If seaHexes(idx) <= 12 Then
                                seaSalinity(idx) = seaSalinity(idx) + CInt(seaSalinity(idx) * DrawMod.RandyNumber.Next(0, 20) / 100)
                            End If
                        End If
                    End If
                Next
                tempMatrix = seaMatrix.Clone()
                For hexX = 0 To mapWidth
                    For hexY = 0 To mapHeight
                        If seaMatrix.Value(hexX, hexY) > 0 Then
                            valueA = CInt((game.Data.MapObj(0).HexObj(hexX, hexY).AreaCode(3) + game.Data.MapObj(0).HexObj(hexX, hexY).AreaCode(1) + game.Data.MapObj(0).HexObj(hexX, hexY).AreaCode(2)) / 3)
                            ' Hex temperatures are shifted by 40 and floored at 0, so negative
                            ' means still give a usable spread.
                            tempMatrix.Value(hexX, hexY) = Math.Max(0, 40 + valueA)
                        End If
                    Next
                Next
                salinityMatrix = seaMatrix.Clone()
                salinityMatrix.SetAllValuesTo(0)
                For idx = 1 To seaMax
                    valueA = 0
                    valueB = 9999
                    For hexX = 0 To mapWidth
                        For hexY = 0 To mapHeight
                            If seaMatrix.Value(hexX, hexY) = idx Then
                                If valueA < tempMatrix.Value(hexX, hexY) Then
                                    valueA = tempMatrix.Value(hexX, hexY)
                                End If
                                If valueB > tempMatrix.Value(hexX, hexY) Then
                                    valueB = tempMatrix.Value(hexX, hexY)
                                End If
                            End If
                        Next
                    Next
                    ' A temperature spread under 30 is widened evenly on both sides. Example: 50
                    ' to 60 becomes 40 to 70.
                    valueC = Math.Abs(valueA - valueB)
                    If valueC < 30 Then
                        valueC = 30 - valueC
                        valueC = CInt(valueC / 2)
                        valueA += valueC
                        valueB -= valueC
                        If valueB < 0 Then valueB = 0
                    End If
                    For hexX = 0 To mapWidth
                        For hexY = 0 To mapHeight
                            If seaMatrix.Value(hexX, hexY) = idx Then
                                valueC = tempMatrix.Value(hexX, hexY)
                                factor = 1
                                ' Warmer hexes within a sea get more salinity, weighted by the
                                ' sea's mean temperature. Example: a weight of 0.2 turns a
                                ' position factor of 0.5 into 0.1 + 0.9 = 1.0.
                                factor = (valueC - valueB) / (valueA - valueB)
                                tempWeight = Math.Min(1, seaTemp(idx) / 100)
                                factor = factor * tempWeight + (1.0F - tempWeight / 2.0F)
                                salinityMatrix.Value(hexX, hexY) = CInt(seaSalinity(idx) * factor)
                            End If
                        Next
                    Next
                Next
                valueA = 0
                valueB = 0
                valueC = 999999
                valueD = 0
                For hexX = 0 To mapWidth
                    For hexY = 0 To mapHeight
                        hexIds.Value(hexX, hexY) = 0
                        If seaMatrix.Value(hexX, hexY) > 0 Then
                            valueA += 1
                            If salinityMatrix.Value(hexX, hexY) < valueC Then
                                valueC = salinityMatrix.Value(hexX, hexY)
                            End If
                            If salinityMatrix.Value(hexX, hexY) > valueB Then
                                valueB = salinityMatrix.Value(hexX, hexY)
                            End If
                            valueD += salinityMatrix.Value(hexX, hexY)
                            hexIds.Value(hexX, hexY) = hexX * 1000 + hexY
                            game.Data.MapObj(0).HexObj(hexX, hexY).SetHexLibVarValue(salinityVar, salinityMatrix.Value(hexX, hexY))
                        End If
                    Next
                Next
                ' The mean, maximum and minimum salinity over all sea hexes go to rows 130, 131
                ' and 132 of SE_Random 86.
                valueD = CInt(valueD / valueA)
                game.Data.StringListObj(slRandom86).SetData(0, 130, 2, valueD, False)
                game.Data.StringListObj(slRandom86).SetData(0, 131, 2, valueB, False)
                game.Data.StringListObj(slRandom86).SetData(0, 132, 2, valueC, False)
            End If
        End If

        ' snow cover
        Dim snowMatrix As New AIMatrix(game.DC2AIObj)
        ' Snow is only modelled when the Designer value is 186 or more; otherwise snowMatrix stays
        ' as created for the remap below.
        If CInt(Val(game.Data.Designer)) >= 186 Then
            Dim snowVar As Integer = game.Data.FindLibVar("snow", "SE_Data")
            Dim snowAmount As AIMatrix = rainMatrix.Clone()
            ' Snow starts from rain scaled by 10 plus a hundredth of value18, then is averaged
            ' over a radius that grows with value18.
            snowAmount.MultiplyAllValues(10 + CInt(value18 / 100))
            snowAmount.AverageValuesForAnyRegime(4 + Math.Max(1, CInt(value18 / 500)), False, False)
            ' The number of extra rounds is 1 plus the smaller of value18 / 1000 (clamped to 1 to
            ' 5) and value54 / 150 rounded down. Example: value18 2500 and value54 200 give 2
            ' rounds.
            valueC = Math.Max(1, Math.Min(5, CInt(value18 / 1000)))
            valueC = 1 + Math.Min(valueC, CInt(Math.Floor(value54 / 150)))
            If valueC > 0 Then
                For valueD = 1 To valueC
                    valueA = 0
                    valueB = 0
                    For hexX = 0 To mapWidth
                        For hexY = 0 To mapHeight
                            ' Frozen, rocky and type-19 hexes get minimum snow values from
                            ' value54, which the averaging then spreads to their neighbours.
                            If game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType = 44 Then
                                snowAmount.Value(hexX, hexY) = Math.Max(CInt(value54 / 2) * 10, snowAmount.Value(hexX, hexY))
                            End If
                            If game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType = 8 Or game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType = 14 Then
                                snowAmount.Value(hexX, hexY) = Math.Max(CInt(value54 / 4) * 10, snowAmount.Value(hexX, hexY))
                            End If
                            If game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType = 19 Then
                                snowAmount.Value(hexX, hexY) = Math.Max(CInt(value54 / 4) * 10, snowAmount.Value(hexX, hexY))
                            End If
                            valueB += 1
                            valueA += snowAmount.Value(hexX, hexY)
                        Next
                    Next
                    valueA = CInt(valueA / valueB)
                    For hexX = 0 To mapWidth
                        For hexY = 0 To mapHeight
                            valueB = snowAmount.Value(hexX, hexY)
                            ' Hexes below a tenth of the map mean are moved halfway up to it
                            ' before the next averaging.
                            If valueB < valueA * 0.1 Then
                                valueB += CInt((valueA * 0.1 - valueB) * 0.5)
                                snowAmount.Value(hexX, hexY) = valueB
                            End If
                        Next
                    Next
                    snowAmount.AverageValuesForAnyRegime(2 + Math.Min(5, Math.Max(1, CInt(value18 / 500))), False, False)
                Next
            End If
            For hexX = 0 To mapWidth
                For hexY = 0 To mapHeight
                    snowMatrix.Value(hexX, hexY) = 0
                    valueB = maxTemp.Value(hexX, hexY)
                    valueC = snowAmount.Value(hexX, hexY)
                    ' Only hexes whose maximum temperature is below 0 keep snow, both in the hex
                    ' variable and in snowMatrix.
                    If valueB < 0 Then
                        valueD = valueC
                        game.Data.MapObj(0).HexObj(hexX, hexY).SetHexLibVarValue(snowVar, valueD)
                        snowMatrix.Value(hexX, hexY) = valueD
                    End If
                Next
            Next
        End If

        valueK = 0
        For hexX = 0 To mapWidth
            For hexY = 0 To mapHeight
                valueB = maxTemp.Value(hexX, hexY)
                valueC = rainMatrix.Value(hexX, hexY)
                valueD = 0
                valueE = snowMatrix.Value(hexX, hexY)
                ' Each hex gets a column for the final remap: 1 for frozen and dry (rain plus ten
                ' times snow below 10), 2 for frozen with water or snow, 3 for above freezing.
                If valueB < 0 Then
                    If valueC + valueE * 10 < 10 Then
                        valueD = 1
                    Else
                        valueD = 2
                    End If
                Else
                    valueD = 3
                End If
                ' The same SE_Data 242 table as the earlier remap now uses the frost column, so
                ' one landscape can have different frozen and thawed forms.
                valueA = CInt(Val(game.Data.StringListObj(slData242).GetData(0, game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType, valueD)))
                If valueA > -1 And game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType <> valueA Then
                    game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType = valueA
                End If
                dir = 0
                Do
                    valueA = game.Data.MapObj(0).HexObj(hexX, hexY).RiverType(dir)
                    If valueA > -1 Then
                        ' River types are remapped from SE_Data 367 in the same column. Column 4
                        ' names a dat1 row whose value must equal column 5 for the remap to apply;
                        ' 0 means no condition.
                        valueB = CInt(Val(game.Data.StringListObj(slData367).GetData(0, valueA, valueD)))
                        If valueB > -1 Then
                            valueO = CInt(Val(game.Data.StringListObj(slData367).GetData(0, valueA, 4)))
                            valueK = CInt(Val(game.Data.StringListObj(slData367).GetData(0, valueA, 5)))
                            If valueO > 0 Then
                                valueC = CInt(Val(game.Data.StringListObj(slDat1).GetData(0, valueO, 2)))
                                If valueC = valueK Then
                                    valueO = 0
                                End If
                            End If
                            If valueO = 0 Then
                                game.Data.MapObj(0).HexObj(hexX, hexY).RiverType(dir) = valueB
                                ' The remapped type is copied to the neighbour's facing edge
                                ' unless the original river type draws inside its hex only.
                                If Not game.Data.RiverTypeObj(valueA).drawInteriorOnly Then
                                    oppositeDir = dir + 3
                                    If oppositeDir > 5 Then oppositeDir -= 6
                                    neighbour = game.HandyFunctionsObj.HexNeighbour(hexX, hexY, 0, dir + 1)
                                    If neighbour.onmap Then
                                        game.Data.MapObj(0).HexObj(neighbour.x, neighbour.y).RiverType(oppositeDir) = valueB
                                    End If
                                End If
                            End If
                        End If
                    End If
                    dir += 1
                Loop Until dir > 5
            Next
        Next
        ' The chosen colour numbers go to rows 134 to 137 of SE_Random 86, with the plant colour
        ' written twice.
        game.Data.StringListObj(slRandom86).SetData(0, 134, 2, plantColor, False)
        game.Data.StringListObj(slRandom86).SetData(0, 135, 2, seaColor, False)
        game.Data.StringListObj(slRandom86).SetData(0, 136, 2, rockColorNr, False)
        game.Data.StringListObj(slRandom86).SetData(0, 137, 2, plantColor, False)
        Dim colorRed, colorGreen, colorBlue As Integer
        ' The tint depends on exact value1 values; any value not listed, including those between
        ' the steps, gets the default 140, 170, 220.
        If value1 = 10 Or value1 = 20 Or value1 = 30 Or value1 = 40 Then
            colorRed = 100
            colorGreen = 140
            colorBlue = 250
        ElseIf value1 = 70 Or value1 = 80 Then
            colorRed = 210
            colorGreen = 250
            colorBlue = 250
        ElseIf value1 = 90 Or value1 = 100 Then
            colorRed = 220
            colorGreen = 190
            colorBlue = 150
        ElseIf value1 = 110 Then
            colorRed = 255
            colorGreen = 155
            colorBlue = 100
        Else
            colorRed = 140
            colorGreen = 170
            colorBlue = 220
        End If
        game.Data.StringListObj(slRandom86).SetData(0, 141, 2, colorRed, False)
        game.Data.StringListObj(slRandom86).SetData(0, 142, 2, colorGreen, False)
        game.Data.StringListObj(slRandom86).SetData(0, 143, 2, colorBlue, False)
        ' The graphic set is applied from the map changes and then loaded in two stages, the
        ' second reading the flags and colours set above.
        Helper_ImplementGraphicSetByMapChanges(1)
        Helper_ImplementGraphicSetLoading(True)
        Helper_ImplementGraphicSetLoading(False)
    End Sub

End Class
