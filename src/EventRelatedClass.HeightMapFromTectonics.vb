' Turns the per-hex area codes of map 0 into terrain heights and per-hex climate codes.
' ExecMakeHeightMapBasedOnTectonics reads tuning values from the string list with ID dat1. It
' gives each area a height range, raises hexes where AreaCode(3) points across an area border,
' adds shore-dependent relief, then blends, caps and stores the result in AreaCode(5). It also
' draws a fresh game.Data.GameID, which Helper_MakeMicroClimateMatrix uses as its seed, so the
' climate codes depend on whether and when that method ran. Helper_MakeMicroClimateMatrix packs
' seven small codes per seeded region into one ten-digit Integer per hex, and
' Helper_GetNumericCode reads one digit back out.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Reads AreaCode(2), (3) and (4) of every hex and writes AreaCode(5); it returns without
    ''' touching the map when no string list has ID dat1. The per-area arrays below are indexed by
    ''' AreaCode(2) and AreaCode(3) values, so those codes must lie in 0..NumberOfSubAreasPerArea.
    ''' </summary>
    Public Sub ExecMakeHeightMapBasedOnTectonics(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim StringListNr As Integer = game.HandyFunctionsObj.GetStringListByID(dat1)
        If StringListNr < 0 Then Exit Sub
        Dim xSize = game.Data.MapObj(0).MapWidth
        Dim ySize = game.Data.MapObj(0).MapHeight

        game.DC2AIObj.map = game.Data.MapObj(0)
        game.DC2AIObj.SetTempHexNeighbours()

        ' A new GameID in 1000..999998 is drawn on every call, so anything seeded from it
        ' afterwards changes too.
        game.Data.GameID = RandyNumber.Next(1000, 999999)
        Helper_ImplementGraphicSetLoading(True)
        Helper_ImplementGraphicSetLoading(False)

        Dim AreaBasedHeightMax As Integer = Val(CheckStringlistQuick(dat1, "38", 2, 0))
        Dim HillCount As Integer = Val(CheckStringlistQuick(dat1, "19", 2, 0))
        Dim MountainChanceSmallHill As Integer = Val(CheckStringlistQuick(dat1, "18", 2, 0))
        Dim HillyMultiplier As Integer = Val(CheckStringlistQuick(dat1, "78", 2, 0))
        Dim NumberOfSubAreasPerArea As Integer = Val(CheckStringlistQuick(dat1, "37", 2, 0))
        Dim AltitudeFactor As Integer = Val(CheckStringlistQuick(dat1, "41", 2, 0))
        Dim ClimateVariance As Integer = Val(CheckStringlistQuick(dat1, "79", 2, 0))
        Dim WindDirection As Integer = Val(CheckStringlistQuick(dat1, "122", ClimateVariance, 0))

        Dim AreaInfluenceMatrix As New AIMatrix(game.DC2AIObj)
        Dim HeightMatrix As New AIMatrix(game.DC2AIObj)

        ' VB array bounds are inclusive, so each array holds NumberOfSubAreasPerArea + 1 entries,
        ' one per code 0..NumberOfSubAreasPerArea.
        Dim AreaMinHeightPercent(NumberOfSubAreasPerArea) As Integer
        Dim AreaMinHeight(NumberOfSubAreasPerArea) As Integer
        Dim AreaRandomnessFactor(NumberOfSubAreasPerArea) As Integer
        Dim AreaMinOnShore(NumberOfSubAreasPerArea) As Integer
        Dim AreaMaxHeight(NumberOfSubAreasPerArea) As Integer

        Dim i As Integer
        Dim TempInt As Integer
        Dim minusX As Integer
        Dim TempValue As Integer
        Dim TempHill As Integer
        Dim MaxHeight As Integer
        Dim OppositeHill As Integer
        Dim TempCoor As Coordinate
        Dim LoopA, LoopB, LoopC As Integer

        ' Each area gets a floor percentage, a randomness chance, a minimum height, a maximum
        ' height (minusX) and a shore factor; minusX starts at AreaBasedHeightMax and is cut for
        ' the lower tiers.
        For i = 0 To NumberOfSubAreasPerArea
            minusX = AreaBasedHeightMax
            ' The percentage lies in 70..99 minus a penalty that grows with the square of
            ' HillCount/300, then is clamped to at least 20; for example, HillCount 900 gives a
            ' penalty of 0..9.
            AreaMinHeightPercent(i) = RandyNumber.Next(70, 100) - RandyNumber.Next(0, 1 + (HillCount / 300) ^ 2)
            AreaMinHeightPercent(i) = Math.Max(20, AreaMinHeightPercent(i))
            AreaRandomnessFactor(i) = 20 + RandyNumber.Next(0, HillCount / 20)
            AreaRandomnessFactor(i) = Math.Min(100, AreaRandomnessFactor(i))

            ' This roll picks the area's tier: below 40 gives minimum height 0, and the higher
            ' bands give 80, 150, 250, 350, 420 and 500. Within a tier the second AltitudeFactor
            ' test overrides the first, so with AreaBasedHeightMax 3500 and AltitudeFactor 55, a
            ' roll of 10 ends with minusX 10 rather than 500.
            TempInt = RandyNumber.Next(0, 100)
            If TempInt < 20 Then
                AreaMinHeight(i) = 0
                If AltitudeFactor > 40 Then minusX = AreaBasedHeightMax / 7
                If AltitudeFactor > 50 Then minusX = 10
            ElseIf TempInt < 40 Then
                AreaMinHeight(i) = 0
                If AltitudeFactor > 50 Then minusX = AreaBasedHeightMax / 3
                If AltitudeFactor > 60 Then minusX = AreaBasedHeightMax / 12
            ElseIf TempInt < 55 Then
                AreaMinHeight(i) = 80
                If AltitudeFactor > 70 Then minusX = AreaBasedHeightMax / 1.8
                If AltitudeFactor > 80 Then minusX = AreaBasedHeightMax / 7
            ElseIf TempInt < 70 Then
                AreaMinHeight(i) = 150
                If AltitudeFactor > 80 Then minusX = AreaBasedHeightMax / 1.5
                If AltitudeFactor > 85 Then minusX = AreaBasedHeightMax / 5
            ElseIf TempInt < 85 Then
                AreaMinHeight(i) = 250
                If AltitudeFactor > 85 Then minusX = AreaBasedHeightMax / 1.2
                If AltitudeFactor > 90 Then minusX = AreaBasedHeightMax / 3
            ElseIf TempInt < 90 Then
                AreaMinHeight(i) = 350
                minusX = AreaBasedHeightMax
                If AltitudeFactor > 90 Then minusX = AreaBasedHeightMax / 1.3
            ElseIf TempInt < 96 Then
                AreaMinHeight(i) = 420
                minusX = AreaBasedHeightMax
            Else
                AreaMinHeight(i) = 500
                minusX = AreaBasedHeightMax
            End If
            ' Either the maximum is halved (chance AreaRandomnessFactor percent) or, failing that,
            ' the minimum may rise by 100..399 with chance about AltitudeFactor percent; never
            ' both.
            If RandyNumber.Next(0, 100) < AreaRandomnessFactor(i) Then
                minusX = minusX / 2
            ElseIf AltitudeFactor > RandyNumber.Next(0, 100) Then
                AreaMinHeight(i) += RandyNumber.Next(100, 400)
            End If

            ' MountainChanceSmallHill is scaled down only for this area and restored from TempHill
            ' below, so each area starts from the configured value.
            TempHill = MountainChanceSmallHill
            If RandyNumber.Next(0, 100) < 50 Then
                MountainChanceSmallHill = MountainChanceSmallHill * 0.75
                If RandyNumber.Next(0, 100) < 33 Then
                    MountainChanceSmallHill = MountainChanceSmallHill * 0.6
                    If RandyNumber.Next(0, 100) < 25 Then
                        MountainChanceSmallHill = MountainChanceSmallHill * 0.5
                    End If
                End If
            End If
            ' Only when HillCount is below 1, and the tier roll still held in TempInt beats a
            ' 50..99 draw, can this pull minusX back toward AreaBasedHeightMax. The deeper the
            ' nested rolls go, the heavier the weight of AreaBasedHeightMax: 1/4, 1/3, 1/2, then
            ' 2/3. For example, minusX 600 and AreaBasedHeightMax 3000 give 1200, 1400, 1800 or
            ' 2200.
            If HillCount < 1 And MountainChanceSmallHill < 5000 And RandyNumber.Next(0, 5000) > MountainChanceSmallHill And TempInt > RandyNumber.Next(50, 100) Then
                If RandyNumber.Next(0, 4000) > MountainChanceSmallHill Then
                    If RandyNumber.Next(0, 3000) > MountainChanceSmallHill Then
                        If RandyNumber.Next(0, 2000) > MountainChanceSmallHill Then
                            minusX = (minusX + AreaBasedHeightMax + AreaBasedHeightMax) / 3
                        Else
                            minusX = (minusX + AreaBasedHeightMax) / 2
                        End If
                    Else
                        minusX = (minusX + minusX + AreaBasedHeightMax) / 3
                    End If
                Else
                    minusX = (minusX + minusX + minusX + AreaBasedHeightMax) / 4
                End If
            End If
            MountainChanceSmallHill = TempHill

            AreaMaxHeight(i) = minusX

            ' Shore factor roll: 0..119 minus HillCount/10 minus 30, plus minusX/200, banded to
            ' 16, 12, 8, 4 or 1. For example, roll 100, HillCount 0 and minusX 4000 give 100 - 30
            ' + 20 = 90, which is not above 90, so the factor is 4.
            TempInt = RandyNumber.Next(0, 120) - CInt(HillCount / 10)
            TempInt -= 30
            TempInt += CInt(minusX / 200)
            If TempInt > 130 Then
                AreaMinOnShore(i) = 16
            ElseIf TempInt > 110 Then
                AreaMinOnShore(i) = 12
            ElseIf TempInt > 90 Then
                AreaMinOnShore(i) = 8
            ElseIf TempInt > 70 Then
                AreaMinOnShore(i) = 4
            Else
                AreaMinOnShore(i) = 1
            End If
        Next
        ' LoopC records the highest height produced by the border pass; it later caps AreaCode(5).
        LoopC = 0

        ' Border pass: a hex gets height only from the one neighbour in the direction stored in
        ' its own AreaCode(3). That neighbour must be on the map, in a different AreaCode(2) area,
        ' and have a lower AreaCode(4); every other hex starts at 0.
        For LoopA = 0 To xSize
            For LoopB = 0 To ySize
                TempInt = 0
                TempHill = 1
                Do
                    TempCoor = game.HandyFunctionsObj.HexNeighbour(LoopA, LoopB, 0, TempHill)
                    If TempCoor.onmap AndAlso game.Data.MapObj(0).HexObj(LoopA, LoopB).AreaCode(3) = TempHill Then
                        If game.Data.MapObj(0).HexObj(LoopA, LoopB).AreaCode(2) <> game.Data.MapObj(0).HexObj(TempCoor.x, TempCoor.y).AreaCode(2) Then
                            If game.Data.MapObj(0).HexObj(LoopA, LoopB).AreaCode(4) > game.Data.MapObj(0).HexObj(TempCoor.x, TempCoor.y).AreaCode(4) Then
                                MaxHeight = AreaMaxHeight(game.Data.MapObj(0).HexObj(LoopA, LoopB).AreaCode(2))
                                ' The base height is MaxHeight times a random percentage from the
                                ' area's floor percentage to 119; with chance AreaRandomnessFactor
                                ' it is redrawn from 10 up to just below the floor percentage.
                                TempInt = MaxHeight * RandyNumber.Next(AreaMinHeightPercent(game.Data.MapObj(0).HexObj(LoopA, LoopB).AreaCode(2)), 120) / 100
                                If RandyNumber.Next(0, 100) < AreaRandomnessFactor(game.Data.MapObj(0).HexObj(LoopA, LoopB).AreaCode(2)) Then TempInt = MaxHeight * RandyNumber.Next(10, AreaMinHeightPercent(game.Data.MapObj(0).HexObj(LoopA, LoopB).AreaCode(2))) / 100
                                ' Directions run 1..6, so adding 3 and wrapping gives the opposite
                                ' side; for example, 5 becomes 2.
                                OppositeHill = TempHill + 3 : If OppositeHill > 6 Then OppositeHill -= 6
                                ' When the neighbour's AreaCode(3) points back at this hex, the
                                ' two face each other: the height is redrawn higher and then
                                ' scaled by (AreaCode(4) - 50)/50, clamped at 0. For example,
                                ' MaxHeight 2000, a draw of 110 and AreaCode(4) 75 give 2200 * 25
                                ' / 50 = 1100. An AreaCode(4) at or below 50 gives 0.
                                If game.Data.MapObj(0).HexObj(TempCoor.x, TempCoor.y).AreaCode(3) = OppositeHill Then
                                    TempValue = (AreaMinHeightPercent(game.Data.MapObj(0).HexObj(LoopA, LoopB).AreaCode(2)) + 100) / 2
                                    TempInt = MaxHeight * RandyNumber.Next(TempValue, 130) / 100

                                    TempInt = TempInt * Math.Max(0, game.Data.MapObj(0).HexObj(LoopA, LoopB).AreaCode(4) - 50) / 50
                                End If
                            End If
                        End If

                    End If
                    TempHill += 1
                Loop Until TempHill > 6
                ' The floor is looked up by the hex's AreaCode(3) value; an AreaCode(3) of 0
                ' applies no floor.
                TempValue = game.Data.MapObj(0).HexObj(LoopA, LoopB).AreaCode(3)
                If TempValue > 0 Then
                    If TempInt < AreaMinHeight(TempValue) Then TempInt = AreaMinHeight(TempValue)
                End If
                HeightMatrix.Value(LoopA, LoopB) = TempInt
                ' AreaInfluenceMatrix holds the opposite of each hex's AreaCode(3), wrapped into
                ' 1..6; an AreaCode(3) of 0 stores 3.
                AreaInfluenceMatrix.Value(LoopA, LoopB) = game.Data.MapObj(0).HexObj(LoopA, LoopB).AreaCode(3) + 3
                If AreaInfluenceMatrix.Value(LoopA, LoopB) > 6 Then AreaInfluenceMatrix.Value(LoopA, LoopB) -= 6
                If TempInt > LoopC Then LoopC = TempInt
            Next
        Next

        Dim TempMatrix As AIMatrix = HeightMatrix.Clone

        ' The clone's highest value selects two tuning values, and each later threshold overrides
        ' the earlier ones. Both are then jittered by -10..+9 and -150..+149; for example, a
        ' highest value of 3500 gives StartVar 30..49 and HillHeightBasedOnTotalValue 550..849.
        Dim TempTotalHeight As Integer = TempMatrix.ReturnHighestValueInMatrix
        Dim StartVar As Integer = 30
        Dim HillHeightBasedOnTotalValue As Integer = 800

        If TempTotalHeight > 2000 Then
            StartVar = 35
            HillHeightBasedOnTotalValue = 750
        End If
        If TempTotalHeight > 3000 Then
            StartVar = 40
            HillHeightBasedOnTotalValue = 700
        End If
        If TempTotalHeight > 4500 Then
            StartVar = 45
            HillHeightBasedOnTotalValue = 600
        End If
        If TempTotalHeight > 6000 Then
            StartVar = 50
            HillHeightBasedOnTotalValue = 500
        End If
        If TempTotalHeight > 7000 Then
            StartVar = 55
            HillHeightBasedOnTotalValue = 400
        End If
        StartVar = StartVar - 10 + RandyNumber.Next(0, 20)
        HillHeightBasedOnTotalValue = HillHeightBasedOnTotalValue - 150 + RandyNumber.Next(0, 300)

        ' After Percentify and AverageValuesForAnyRegime, TempMatrix supplies the per-hex
        ' multiplier used in the next pass, divided by StartVar.
        TempMatrix.Percentify()
        TempMatrix = TempMatrix.AverageValuesForAnyRegime(4, True, False)


        For LoopA = 0 To xSize
            For LoopB = 0 To ySize
                TempHill = game.Data.MapObj(0).HexObj(LoopA, LoopB).AreaCode(3)
                ' Relief pass for hexes above 30: the amount shrinks as the current height
                ' approaches HillHeightBasedOnTotalValue + 500 * shore factor. For example, 700 +
                ' 500 * 4 - 1000 = 1700, times a TempMatrix value of 50 over StartVar 40, gives
                ' 2125.
                If HeightMatrix.Value(LoopA, LoopB) > 30 Then
                    TempValue = HillHeightBasedOnTotalValue + 500 * AreaMinOnShore(TempHill) - HeightMatrix.Value(LoopA, LoopB)
                    TempValue = TempValue * TempMatrix.Value(LoopA, LoopB) / StartVar


                    ' A third of the time nothing is added, since Random.Next(0, 0) returns 0;
                    ' another third of the time the amount is doubled. The added value is drawn
                    ' from a third of the amount up to just below it.
                    If TempValue > 0 Then
                        TempInt = RandyNumber.Next(0, 100)
                        If TempInt < 33 Then
                            TempValue = 0
                        ElseIf TempInt > 66 Then
                            TempValue = TempValue * 2
                        End If

                        HeightMatrix.Value(LoopA, LoopB) += RandyNumber.Next(TempValue / 3, TempValue)
                    End If
                End If
            Next
        Next
        ' Smoothing with AreaInfluenceMatrix runs unless WindDirection is -100 or lower; its first
        ' argument is 2 or 3.
        If WindDirection > -100 Then
            HeightMatrix = HeightMatrix.AverageValuesWithWindDirection(RandyNumber.Next(2, 4), AreaInfluenceMatrix, game, False, True, -1)
        End If
        ' A more heavily smoothed copy is built here (first argument 10, then another regime
        ' average with chance HillCount/10 percent) and blended with the height matrix below.
        TempMatrix = HeightMatrix.Clone

        Dim Zones As New AIMatrix(game.DC2AIObj)
        TempMatrix = TempMatrix.AverageValuesWithWindDirection(10, AreaInfluenceMatrix, game, False, True, -1)
        If RandyNumber.Next(0, 100) < CInt(HillCount / 10) And HillCount > 0 Then
            TempMatrix = TempMatrix.AverageValuesForAnyRegime(3, True, False)
        End If


        For LoopA = 0 To xSize
            For LoopB = 0 To ySize
                TempHill = game.Data.MapObj(0).HexObj(LoopA, LoopB).AreaCode(3)
                ' The final height is three quarters of the height matrix value plus a quarter of
                ' the smoothed copy times the shore factor, capped at LoopC. For example, 1200 and
                ' 800 with factor 1 give (3600 + 800) / 4 = 1100.
                game.Data.MapObj(0).HexObj(LoopA, LoopB).AreaCode(5) = (HeightMatrix.Value(LoopA, LoopB) * 3 + TempMatrix.Value(LoopA, LoopB) * AreaMinOnShore(TempHill)) / 4
                If LoopC < game.Data.MapObj(0).HexObj(LoopA, LoopB).AreaCode(5) Then game.Data.MapObj(0).HexObj(LoopA, LoopB).AreaCode(5) = LoopC

                Zones.Value(LoopA, LoopB) = game.Data.MapObj(0).HexObj(LoopA, LoopB).AreaCode(5)
            Next
        Next
        ' Runs only after every hex's AreaCode(5) has been written.
        Helper_ImplementGraphicSetByMapChanges(1)

    End Sub

    ''' <summary>
    ''' Builds region codes for map 0: random land seeds get sequential IDs, the IDs are grown
    ''' across the map, and each region gets a ten-digit code from a generator seeded by GameID and
    ''' its ID. Given the same GameID, map and settings, the result repeats, since both generators
    ''' are seeded from GameID.
    ''' </summary>
    Public Function Helper_MakeMicroClimateMatrix(ByVal dat1 As Integer) As AIMatrix
        Dim LoopA, LoopC As Integer
        Dim TempMatrix, RainScale As New AIMatrix(game.DC2AIObj)
        Dim TemperatureVariation As Integer = Val(CheckStringlistQuick(dat1, "79", 2, 0))
        ' These are the same keys that ExecMakeHeightMapBasedOnTectonics reads as ClimateVariance
        ' and WindDirection; a value of -100 switches several codes to fixed values below.
        Dim Average_Cloudiness As Integer = Val(CheckStringlistQuick(dat1, "122", TemperatureVariation, 0))

        Dim LoopD, LoopE, LoopG As Integer
        Dim LoopF As Integer
        Dim LoopStart As Integer
        Dim TypeScale As Integer
        Dim TypeTemp, TypeMois, TypeCloudy, TypeRad, TypeRain, TypeWind, TypeVole As Integer

        Dim AreaSeedGen As New Random(game.Data.GameID + 122)
        ' Seed counts scale with map area: LoopD is one per 50 hexes and LoopE is a sixth of that.
        ' For example, a 40 by 30 map gives LoopD 24 and LoopE 4, so the three rounds seed IDs
        ' 1-4, 5-8 and 9-24.
        LoopD = Math.Ceiling(game.Data.MapObj(0).MapWidth * game.Data.MapObj(0).MapHeight / 50)
        LoopStart = 0 : LoopE = 0 : LoopC = 0


        LoopE = Math.Floor(LoopD / 6)
        LoopC = LoopE
        For LoopA = 1 To LoopC
1:          LoopG = AreaSeedGen.Next(0, game.Data.MapObj(0).MapWidth)
            LoopF = AreaSeedGen.Next(0, game.Data.MapObj(0).MapHeight)
            If game.HandyFunctionsObj.IsHexHarbourOrSea(LoopG, LoopF, 0) Then GoTo 1
            TempMatrix.Value(LoopG, LoopF) = LoopA
        Next

        ' Each round is followed by ExpandUniquesValuesForAnyRegime, so earlier IDs go through
        ' more expansion calls before later IDs are placed.
        TempMatrix.ExpandUniquesValuesForAnyRegime(3, False, -1)

        LoopStart = LoopC + 1
        LoopC = LoopC + LoopE

        For LoopA = LoopStart To LoopC
2:          LoopG = AreaSeedGen.Next(0, game.Data.MapObj(0).MapWidth)
            LoopF = AreaSeedGen.Next(0, game.Data.MapObj(0).MapHeight)
            If game.HandyFunctionsObj.IsHexHarbourOrSea(LoopG, LoopF, 0) Then GoTo 2
            TempMatrix.Value(LoopG, LoopF) = LoopA
        Next

        TempMatrix.ExpandUniquesValuesForAnyRegime(3, False, -1)

        LoopStart = LoopC + 1
        LoopC = LoopC + LoopE * 4

        For LoopA = LoopStart To LoopC
3:          LoopG = AreaSeedGen.Next(0, game.Data.MapObj(0).MapWidth)
            LoopF = AreaSeedGen.Next(0, game.Data.MapObj(0).MapHeight)
            If game.HandyFunctionsObj.IsHexHarbourOrSea(LoopG, LoopF, 0) Then GoTo 3
            TempMatrix.Value(LoopG, LoopF) = LoopA
        Next

        TempMatrix.ExpandUniquesValuesForAnyRegime(3, False, -1)


        TempMatrix.ExpandUniquesValuesForAnyRegime(5, False, -1)
        TempMatrix.ExpandUniquesValuesForAnyRegime(199, True, -1)



        Dim TypeGen As Random
        For LoopG = 0 To game.Data.MapObj(0).MapWidth
            For LoopF = 0 To game.Data.MapObj(0).MapHeight
                If TempMatrix.Value(LoopG, LoopF) > 0 Then
                    ' Seeding by GameID/1000 plus the region ID gives every hex of one region the
                    ' same draw sequence, and so the same code. Each TypeGen.Next call below
                    ' consumes one draw, so adding, removing or reordering a draw changes every
                    ' code after it.
                    TypeGen = New Random(Math.Floor(game.Data.GameID / 1000) + TempMatrix.Value(LoopG, LoopF))
                    TypeScale = TypeGen.Next(0, 100)
                    ' Base odds: 1 to 4 are 10 percent each, 5 is 20 percent and 0 is 40 percent.
                    If TypeScale < 10 Then
                        TypeTemp = 1
                    ElseIf TypeScale < 20 Then
                        TypeTemp = 2
                    ElseIf TypeScale < 30 Then
                        TypeTemp = 3
                    ElseIf TypeScale < 40 Then
                        TypeTemp = 4
                    ElseIf TypeScale < 60 Then
                        TypeTemp = 5
                    Else
                        TypeTemp = 0
                    End If

                    ' With positive Average_Cloudiness the later overrides win; at 50 the three
                    ' draws succeed with chances of 25, 12.5 and about 8.3 percent. A value of
                    ' -100 forces 0, and any other value keeps the base roll.
                    If Average_Cloudiness > 0 Then
                        If TypeGen.Next(0, 200) < Average_Cloudiness Then TypeTemp = 3
                        If TypeGen.Next(0, 400) < Average_Cloudiness Then TypeTemp = 4
                        If TypeGen.Next(0, 600) < Average_Cloudiness Then TypeTemp = 5
                    ElseIf Average_Cloudiness = -100 Then
                        TypeTemp = 0
                    End If

                    TypeScale = TypeGen.Next(0, 100)
                    If TypeScale < 10 Then
                        TypeMois = 1
                    ElseIf TypeScale < 20 Then
                        TypeMois = 2
                    ElseIf TypeScale < 30 Then
                        TypeMois = 3
                    ElseIf TypeScale < 40 Then
                        TypeMois = 4
                    ElseIf TypeScale < 60 Then
                        TypeMois = 5
                    Else
                        TypeMois = 0
                    End If

                    If Average_Cloudiness > 0 Then
                        If TypeGen.Next(0, 200) < Average_Cloudiness Then TypeMois = 4
                        If TypeGen.Next(0, 400) < Average_Cloudiness Then TypeMois = 5
                    ElseIf Average_Cloudiness = -100 Then
                        TypeMois = 0
                    End If

                    TypeScale = TypeGen.Next(0, 100)
                    If TypeScale < 10 Then
                        TypeCloudy = 1
                    ElseIf TypeScale < 20 Then
                        TypeCloudy = 2
                    ElseIf TypeScale < 30 Then
                        TypeCloudy = 3
                    ElseIf TypeScale < 40 Then
                        TypeCloudy = 4
                    ElseIf TypeScale < 60 Then
                        TypeCloudy = 5
                    Else
                        TypeCloudy = 0
                    End If

                    If Average_Cloudiness > 0 Then
                        If TypeGen.Next(0, 200) < Average_Cloudiness Then TypeCloudy = 4
                        If TypeGen.Next(0, 400) < Average_Cloudiness Then TypeCloudy = 5
                    ElseIf Average_Cloudiness = -100 Then
                        TypeCloudy = 0
                    End If

                    TypeScale = TypeGen.Next(0, 100)

                    ' TypeRad is 1 about two thirds of the time and otherwise 2; it has no
                    ' cloudiness override.
                    If TypeScale < 66 Then
                        TypeRad = 1
                    Else
                        TypeRad = 2
                    End If

                    ' Half the regions get TypeWind 0 and the rest 1..8; positive
                    ' Average_Cloudiness can override it to 6 and then 5, and -100 has no effect
                    ' here.
                    TypeScale = TypeGen.Next(0, 100)
                    If TypeScale < 50 Then
                        TypeWind = 0
                    Else
                        TypeWind = TypeGen.Next(1, 9)
                    End If

                    If Average_Cloudiness > 0 Then
                        If TypeGen.Next(0, 200) < Average_Cloudiness Then TypeWind = 6
                        If TypeGen.Next(0, 400) < Average_Cloudiness Then TypeWind = 5
                    End If

                    TypeScale = TypeGen.Next(0, 100)
                    If TypeScale < 10 Then
                        TypeRain = 1
                    ElseIf TypeScale < 20 Then
                        TypeRain = 2
                    ElseIf TypeScale < 30 Then
                        TypeRain = 3
                    ElseIf TypeScale < 40 Then
                        TypeRain = 4
                    Else
                        TypeRain = 0
                    End If

                    If Average_Cloudiness > 0 Then
                        If TypeGen.Next(0, 200) < Average_Cloudiness Then TypeRain = 3
                        If TypeGen.Next(0, 400) < Average_Cloudiness Then TypeRain = 4
                    ElseIf Average_Cloudiness = -100 Then
                        ' Unlike the other codes, -100 sets TypeRain to 2 rather than 0.
                        TypeRain = 2
                    End If

                    TypeScale = TypeGen.Next(0, 100)
                    If TypeScale < 10 Then
                        TypeVole = 1
                    ElseIf TypeScale < 20 Then
                        TypeVole = 2
                    Else
                        TypeVole = 0
                    End If

                    If Average_Cloudiness = -100 Then
                        TypeVole = 0
                    End If

                    ' Each code takes one decimal digit: TypeTemp in the units, then TypeMois,
                    ' TypeCloudy, TypeRad, TypeWind, TypeRain and TypeVole in the millions. No
                    ' code exceeds 8, so digits never carry, and the leading 1 fixes the length at
                    ' ten digits for Helper_GetNumericCode. For example, 5, 0, 4, 1, 6, 3, 0 packs
                    ' to 1000361405.
                    RainScale.Value(LoopG, LoopF) = 1000000000
                    RainScale.Value(LoopG, LoopF) += TypeTemp
                    RainScale.Value(LoopG, LoopF) += TypeMois * 10
                    RainScale.Value(LoopG, LoopF) += TypeCloudy * 100
                    RainScale.Value(LoopG, LoopF) += TypeRad * 1000
                    RainScale.Value(LoopG, LoopF) += TypeWind * 10000
                    RainScale.Value(LoopG, LoopF) += TypeRain * 100000
                    RainScale.Value(LoopG, LoopF) += TypeVole * 1000000
                End If
            Next
        Next

        ' Hexes whose region value is 0 or less are never written.
        Return RainScale

    End Function
    ''' <summary>
    ''' Returns the digit slotFromRight places from the right, counting from 1; for example,
    ''' 1000361405 with slot 5 gives 6. Mid needs a start of at least 1, so slotFromRight must not
    ''' exceed the digit count.
    ''' </summary>
    Public Function Helper_GetNumericCode(ByVal origValue As Integer, ByVal slotFromRight As Integer) As Integer
        Dim TempString As String = origValue.ToString
        Dim subString As String = Mid(TempString, TempString.Length + 1 - slotFromRight, 1)
        Dim Result As Integer = Val(subString)
        Return Result

    End Function

End Class
