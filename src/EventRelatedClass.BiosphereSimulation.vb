' Runs a round-based food-chain model over the zones of map 0, keeps the resulting amounts per
' zone and being in VegProdList, then may pick one living being for a follow-up event. Each hex is
' mapped to a zone: land zones come from the hex library variable named Zones, and each sea that
' has no zone gets an extra zone. Each zone gets a resource total from the vegetation values of
' its hexes. An initial call seeds VegProdList rank by rank from those totals; every call then
' runs rounds in which rank-1 beings feed on the zone resources and each higher rank preys on the
' rank below. Afterwards beings with nothing left are flagged in HabitatList column 17, and
' settings rows 58 and 60 receive an event code and a being id, or 0.
Option Strict Off
Option Explicit On

Imports WindowsApplication1.EventHelperFunctions
Imports WindowsApplication1.DrawMod
Imports WindowsApplication1.DrawingTileFunctions
Imports System.Math


Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Nothing happens unless the library named libname exists. initialCall = 1 selects seeding and
    ''' lets the settings override numberOfRounds; datastring is not read in this sub.
    ''' </summary>
    Sub ExecMakeBiosphereSimulation(ByVal libname As String, ByVal dataLib As String, ByVal initialCall As Integer, ByVal numberOfRounds As Integer, ByVal datastring As String)
        Dim i, x, y As Integer

        If game.Data.FindLibrary(libname) = -1 Then Exit Sub

        Dim templist As New SimpleList

        Dim BiosphereWidth As Integer = game.Data.MapObj(0).MapWidth
        Dim BiosphereHeight As Integer = game.Data.MapObj(0).MapHeight
        ' Points the AI helper at map 0 before the AIMatrix objects below are built with it.
        game.DC2AIObj.map = game.Data.MapObj(0)
        game.DC2AIObj.SetTempHexNeighbours()

        ' Each list is resolved through CheckStringlistID by a fixed number in libname, except the
        ' settings list and the zone list, which come from dataLib.
        Dim AnimalList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 109, 0, 0))
        Dim AnimalPopLimit1 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 110, 0, 0))
        Dim AnimalLogList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 112, 0, 0))
        Dim VegTypesList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 100, 0, 0))
        Dim AniTypesList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 101, 0, 0))
        Dim AnimalPopList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 102, 0, 0))
        Dim VegProdList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 103, 0, 0))
        Dim HabitatList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 104, 0, 0))
        Dim GrassCount As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 105, 0, 0))
        Dim TempVegProdList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 106, 0, 0))
        Dim VegResList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 111, 0, 0))
        Dim NewAniList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 113, 0, 0))
        Dim HabSpecList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 114, 0, 0))
        Dim FoodChainList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 117, 0, 0))
        Dim ResourcesList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 118, 0, 0))
        Dim HarvestList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 119, 0, 0))
        Dim ROEList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 120, 0, 0))
        Dim GenerationLogList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 121, 0, 0))
        Dim HuntActionList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 122, 0, 0))
        Dim BiosphereSettingsList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 156, 0, 0))
        Dim ROESecondList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 86, 0, 0))
        Dim BiosphereLogList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 91, 0, 0))
        Dim Zone1MapDatalistID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 123, 0, 0))

        ' When settings row 7, column 2 is 1, an initial call runs 50 rounds, otherwise 1; a later
        ' call keeps the numberOfRounds it was given.
        If CInt(Val(game.Data.StringListObj(BiosphereSettingsList).GetData(0, 7, 2))) = 1 Then
            If initialCall = 1 Then numberOfRounds = 50
        Else
            If initialCall = 1 Then numberOfRounds = 1
        End If

        ' Length is the last row index and -1 when the list is empty, so an initial call empties
        ' VegProdList before it is rebuilt. A later call goes on from the stored amounts, which
        ' the end of this sub multiplied by 100, so they are first brought back to round units.
        If initialCall = 1 Then
            Do While game.Data.StringListObj(VegProdList).Length > -1
                game.Data.StringListObj(VegProdList).RemoveRow(0)
            Loop
        Else
            For i = 0 To game.Data.StringListObj(VegProdList).Length
                ' CInt rounds halves to the even number, so a stored 250 comes back as 2 and 350
                ' as 4.
                game.Data.StringListObj(VegProdList).Data(i, 2) = CInt(CInt(Val(game.Data.StringListObj(VegProdList).Data(i, 2))) / 100).ToString
            Next
        End If

        Dim VegetationMapID As Integer
        Dim VegZoneMapID As Integer

        Dim CurrentVegMap As New AIMatrix(game.DC2AIObj)
        Dim ZoneVegMap As New AIMatrix(game.DC2AIObj)
        VegetationMapID = game.Data.FindLibVar("VegetationMap", libname)
        VegZoneMapID = game.Data.FindLibVar("Zones", dataLib)
        ' Both loops include MapWidth and MapHeight themselves as indices, as every map scan in
        ' this sub does.
        For x = 0 To BiosphereWidth
            For y = 0 To BiosphereHeight
                CurrentVegMap.Value(x, y) = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(VegetationMapID)
                ZoneVegMap.Value(x, y) = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(VegZoneMapID)
            Next
        Next

        'Count number of veg types in Zone1 data
        Dim ZoneList As New SimpleList
        ' ZoneVegTypeCount ends as the highest zone id in column 0, not as a count; sea zone ids
        ' are built more than 100 above it, so they never clash with a land zone id.
        Dim ZoneVegTypeCount As Integer = 0
        Dim HighestZone1VegTypeID As Integer = 0
        For i = 0 To game.Data.StringListObj(Zone1MapDatalistID).Length
            Dim ZoneTypeID As Integer = Val(game.Data.StringListObj(Zone1MapDatalistID).Data(i, 0))
            Dim VegPerc As Integer = Val(game.Data.StringListObj(Zone1MapDatalistID).Data(i, 1))
            Dim LibID As Integer = Val(game.Data.StringListObj(Zone1MapDatalistID).Data(i, 2))
            Dim VegResID As Integer = Val(game.Data.StringListObj(Zone1MapDatalistID).Data(i, 3))
            If ZoneTypeID > ZoneVegTypeCount Then ZoneVegTypeCount = ZoneTypeID
            ' Per zone: Weight 1, Data1 from column 1 (later tested as zone type 1 or 2), Data2
            ' from column 2, Data3 from column 3.
            ZoneList.Add(ZoneTypeID, 1, VegPerc, LibID, VegResID, 0, 0, True, False)
        Next
        Dim CldSeaMatrix As AIMatrix = game.DC2AIObj.SetSeaIDMatrix(False)
        HighestZone1VegTypeID = ZoneVegTypeCount

        Dim NewVegTypeID As Integer
        Dim NearbySeaID As Integer
        Dim x2, y2 As Integer
        For x = 0 To BiosphereWidth
            For y = 0 To BiosphereHeight
                ' Only a hex without a land zone that lies in a sea (sea id above 0) starts a sea
                ' zone; with highest land zone 12 and sea id 3 the new zone id is 115.
                If ZoneVegMap.Value(x, y) < 1 Then
                    If CldSeaMatrix.Value(x, y) > 0 Then
                        NewVegTypeID = CldSeaMatrix.Value(x, y) + ZoneVegTypeCount + 100
                        If NewVegTypeID > HighestZone1VegTypeID Then HighestZone1VegTypeID = NewVegTypeID
                        ' NearbySeaID ends as the number of hexes on the whole map that share this
                        ' sea id, and it is stored as the sea zone's Data3.
                        NearbySeaID = 0
                        For x2 = 0 To BiosphereWidth
                            For y2 = 0 To BiosphereHeight
                                If CldSeaMatrix.Value(x, y) = CldSeaMatrix.Value(x2, y2) Then NearbySeaID += 1
                            Next
                        Next

                        ZoneVegMap.SetAllValuesToWithMask(NewVegTypeID, CldSeaMatrix, CldSeaMatrix.Value(x, y))
                        ' Sea zones get Data1 2, so seeding gives them habitat rows whose column
                        ' 15 is 1. Land zones whose column 1 is 1 take rows whose column 15 is 0.
                        ZoneList.Add(NewVegTypeID, 1, 2, 0, NearbySeaID, 0, 0, True, False)
                    End If
                End If
            Next
        Next

        ' Indexed directly by zone id, so it is sized from the highest land or sea zone id.
        Dim ResourceMap(HighestZone1VegTypeID + 1) As Integer
        For x = 0 To BiosphereWidth
            For y = 0 To BiosphereHeight
                If ZoneVegMap.Value(x, y) > 0 Then
                    ' The hex's vegetation value is looked up in VegTypesList, column 2. Values up
                    ' to 3 count as they are, 4 to 9 count double and 10 or more tenfold: 2 stays
                    ' 2, 5 gives 10, 12 gives 120.
                    NewVegTypeID = Val(game.Data.StringListObj(VegTypesList).GetData(0, CurrentVegMap.Value(x, y), 2))

                    If NewVegTypeID > 3 Then
                        If NewVegTypeID < 10 Then
                            NewVegTypeID *= 2
                        Else
                            NewVegTypeID *= 10
                        End If
                    End If

                    ResourceMap(ZoneVegMap.Value(x, y)) += NewVegTypeID
                End If
            Next
        Next

        Dim tID As Integer
        For i = 0 To ZoneList.Counter
            tID = ZoneList.Id(i)
            ' Each zone total is scaled down by 100 with rounding: 340 gives 3 and 360 gives 4,
            ' and a total of 50 or less ends at 0, leaving rank-1 beings in that zone no food.
            ResourceMap(tID) = ResourceMap(tID) / 100
        Next

        ' Seeding makes two passes over ranks 1 to 4. With x = 1 it counts the qualifying habitat
        ' rows per zone and rank; with x = 2 it gives each one an amount and appends a VegProdList
        ' row. The pass loop runs once.
        If initialCall = 1 Then
            Dim VegPerc(,) As Integer = New Integer(HighestZone1VegTypeID, 4) {}
            Dim RankBasedVal(,) As Integer = New Integer(HighestZone1VegTypeID, 4) {}
            Dim pass As Integer
            For pass = 0 To 0
                For x = 1 To 2
                    For y = 1 To 4
                        For i = 0 To ZoneList.Counter
                            Dim zoneID As Integer = ZoneList.Id(i)
                            Dim VegZoneType As Integer = ZoneList.Data1(i)
                            Dim VegZoneTypeID As Integer = ZoneList.Data2(i)
                            Dim VegZoneResID As Integer = ZoneList.Data3(i)

                            If x = 1 Then VegPerc(zoneID, y) = 0
                            If x = 1 Then RankBasedVal(zoneID, y) = 0
                            Dim k As Integer
                            For k = 0 To game.Data.StringListObj(HabitatList).Length
                                Dim AniID As Integer = Val(game.Data.StringListObj(HabitatList).Data(k, 0))
                                Dim Stage As Integer = Val(game.Data.StringListObj(HabitatList).Data(k, 2))
                                Dim AbsValue As Integer = Val(game.Data.StringListObj(HabitatList).Data(k, 3))
                                Dim LifeSpecID As Integer = Val(game.Data.StringListObj(HabitatList).Data(k, 4))
                                Dim LifeSpecRare As Integer = Val(game.Data.StringListObj(HabitatList).Data(k, 5))
                                Dim LifeSpecLibID As Integer = Val(game.Data.StringListObj(HabitatList).Data(k, 6))
                                Dim LifeSpecVegID As Integer = Val(game.Data.StringListObj(HabitatList).Data(k, 7))
                                Dim Resilience As Integer = Val(game.Data.StringListObj(HabitatList).Data(k, 8))
                                Dim ReqPercValUp As Integer = Val(game.Data.StringListObj(HabitatList).Data(k, 9))
                                Dim VegType As Integer = Val(game.Data.StringListObj(HabitatList).Data(k, 10))
                                Dim ReqSize As Integer = Val(game.Data.StringListObj(HabitatList).Data(k, 11))
                                Dim LifeSpecID2 As Integer = Val(game.Data.StringListObj(HabitatList).Data(k, 12))
                                Dim LifeSpecGrade2 As Integer = Val(game.Data.StringListObj(HabitatList).Data(k, 13))
                                Dim ReqPerc As Integer = Val(game.Data.StringListObj(HabitatList).Data(k, 15))
                                Dim SpecOption As Integer = Val(game.Data.StringListObj(HabitatList).Data(k, 16))
                                Dim CountedAlready As Integer = Val(game.Data.StringListObj(HabitatList).Data(k, 17))

                                ' A habitat row qualifies when column 13 equals the rank, column
                                ' 16 is above 0, column 17 is below 1 (not flagged as gone), and
                                ' column 15 fits the zone type: 0 for type 1, 1 for type 2.
                                If LifeSpecGrade2 = y And SpecOption > 0 And CountedAlready < 1 And ((VegZoneType = 1 And ReqPerc = 0) Or (VegZoneType = 2 And ReqPerc = 1)) Then
                                    If x = 1 Then VegPerc(zoneID, y) += 1
                                    If x = 2 Then
                                        If y = 1 Then
                                            ' Neither divisor can be 0, because the same test
                                            ' already counted this row in the x = 1 pass. Rank 1
                                            ' splits the zone resource total evenly: 60 over 3
                                            ' rows gives 20 each.
                                            NewVegTypeID = ((ResourceMap(zoneID) / VegPerc(zoneID, y)))
                                        Else
                                            ' Higher ranks split the previous rank's seeded total
                                            ' and scale it by column 9 as a percent: 60 over 2
                                            ' rows at 50 gives 30, then 15.
                                            NewVegTypeID = (RankBasedVal(zoneID, y - 1) / VegPerc(zoneID, y))
                                            NewVegTypeID = NewVegTypeID * ReqPercValUp / 100
                                        End If
                                        ' Appends a row holding zone, being and amount; RefNr is
                                        ' then the new last index.
                                        game.Data.StringListObj(VegProdList).AddRow(game.Data.StringListObj(VegProdList).Length)
                                        Dim RefNr As Integer = game.Data.StringListObj(VegProdList).Length
                                        game.Data.StringListObj(VegProdList).Data(RefNr, 0) = zoneID.ToString
                                        game.Data.StringListObj(VegProdList).Data(RefNr, 1) = AniID.ToString
                                        game.Data.StringListObj(VegProdList).Data(RefNr, 2) = NewVegTypeID.ToString

                                        ' This running total is what the next rank's split
                                        ' divides.
                                        RankBasedVal(zoneID, y) += NewVegTypeID
                                    End If
                                End If
                            Next k
                        Next i
                    Next y
                Next x
            Next pass
        End If


        Dim LivingBeingID, BodyMass As Integer
        Dim round, ZoneVegTypeID, ZoneVegType, ZoneLibID, ZoneResID, z2, ValueToDistribute As Integer
        Dim GrowthPerc As Integer
        Dim id, AniSize, TypeID, CarnRating, AniSpecialisation, GrowthMod As Integer
        Dim PreyMass, PreySpec, PreySize, PreyType, MassFactor As Integer
        ' Zones are handled one after another. Within a zone, every gain and loss comes from the
        ' amounts read at the start of the round, and VegProdList is rewritten only after all four
        ' ranks are settled.
        For round = 1 To numberOfRounds
            For i = 0 To ZoneList.Counter
                ZoneVegTypeID = ZoneList.Id(i)
                ZoneVegType = ZoneList.Data1(i)
                ZoneLibID = ZoneList.Data2(i)
                ZoneResID = ZoneList.Data3(i)

                ' templist holds the zone's beings with a positive amount: Id is the being and
                ' Weight its amount. Data2 gathers food gained this round and Data3 the amount
                ' eaten by predators.
                templist = New SimpleList
                Dim TotalProductionPerc As Integer = 0
                For id = 0 To game.Data.StringListObj(VegProdList).Length
                    If CInt(Val(game.Data.StringListObj(VegProdList).Data(id, 0))) = ZoneVegTypeID Then
                        If CInt(Val(game.Data.StringListObj(VegProdList).Data(id, 2))) > 0 Then
                            templist.Add(Val(game.Data.StringListObj(VegProdList).Data(id, 1)), Val(game.Data.StringListObj(VegProdList).Data(id, 2)), 0, 0, 0, 0, 0, True, False)
                        End If
                    End If
                Next

                ' A zone with no positive amounts is skipped, and its rows, zero ones included,
                ' stay as they are.
                If templist.Counter > -1 Then
                    Dim TotalFoodPerc(4) As Integer
                    For id = 0 To templist.Counter
                        LivingBeingID = templist.Id(id)
                        AniSize = Val(game.Data.StringListObj(HabitatList).GetData(0, LivingBeingID, 12))
                        TypeID = Val(game.Data.StringListObj(HabitatList).GetData(0, LivingBeingID, 13))

                        TotalFoodPerc(TypeID) += templist.Weight(id)
                    Next

                    ' Data1 becomes each being's percent share of its rank's total: amounts 30 and
                    ' 10 in one rank give 75 and 25. The divisor is positive whenever it is used,
                    ' because only rows of that rank are divided and every weight here is above 0.
                    For z2 = 1 To 4
                        TotalProductionPerc = 0
                        For id = 0 To templist.Counter
                            LivingBeingID = templist.Id(id)
                            AniSize = Val(game.Data.StringListObj(HabitatList).GetData(0, LivingBeingID, 12))
                            TypeID = Val(game.Data.StringListObj(HabitatList).GetData(0, LivingBeingID, 13))

                            If TypeID = z2 Then TotalProductionPerc += templist.Weight(id)
                        Next
                        For id = 0 To templist.Counter
                            LivingBeingID = templist.Id(id)
                            AniSize = Val(game.Data.StringListObj(HabitatList).GetData(0, LivingBeingID, 12))
                            TypeID = Val(game.Data.StringListObj(HabitatList).GetData(0, LivingBeingID, 13))

                            If TypeID = z2 Then templist.Data1(id) = (templist.Weight(id) * 100) / TotalProductionPerc
                        Next
                    Next

                    Dim MyCounter, TypeNonZeroCount, TypeAvgSize, TypeTotalWeight As Integer
                    ' For each rank, TypeNonZeroCount counts its beings and TypeAvgSize becomes
                    ' their amount-weighted mean of column 12, rounded.
                    For x2 = 1 To 4
                        TypeNonZeroCount = 0
                        TypeAvgSize = 0
                        TypeTotalWeight = 0
                        Dim ArrTypeWeightTotal(4) As Integer
                        For id = 0 To templist.Counter
                            LivingBeingID = templist.Id(id)
                            AniSize = Val(game.Data.StringListObj(HabitatList).GetData(0, LivingBeingID, 12))
                            TypeID = Val(game.Data.StringListObj(HabitatList).GetData(0, LivingBeingID, 13))

                            If TypeID = x2 Then
                                TypeNonZeroCount += 1
                                TypeAvgSize += AniSize * templist.Weight(id)
                                TypeTotalWeight += templist.Weight(id)
                            End If
                        Next

                        If TypeTotalWeight > 0 Then TypeAvgSize = TypeAvgSize / TypeTotalWeight

                        For id = 0 To templist.Counter
                            LivingBeingID = templist.Id(id)
                            GrowthPerc = Val(game.Data.StringListObj(HabitatList).GetData(0, LivingBeingID, 9))
                            MyCounter = Val(game.Data.StringListObj(HabitatList).GetData(0, LivingBeingID, 13))
                            CarnRating = Val(game.Data.StringListObj(HabitatList).GetData(0, LivingBeingID, 8))
                            BodyMass = Val(game.Data.StringListObj(HabitatList).GetData(0, LivingBeingID, 10))
                            AniSpecialisation = Val(game.Data.StringListObj(HabitatList).GetData(0, LivingBeingID, 11))
                            AniSize = Val(game.Data.StringListObj(HabitatList).GetData(0, LivingBeingID, 12))

                            If MyCounter = x2 Then
                                z2 = 0

                                If x2 = 1 Then
                                    z2 = 1000
                                Else
                                    z2 = 1000
                                End If

                                ' Each being starts from an equal per-mille share of its rank; the
                                ' count is at least 1 because this being is in the rank. Each
                                ' point of size above the rank mean adds 20 and each point below
                                ' subtracts 20. Ranks above 1 are then scaled by column 9 as a
                                ' percent, and the result is kept at 0 or more. Example: 4 beings,
                                ' size 5, mean 3, column 9 at 50 gives 250 + 40 = 290, then 145.
                                z2 = z2 / TypeNonZeroCount

                                GrowthMod = (AniSize - TypeAvgSize) * 20
                                z2 = z2 + GrowthMod

                                If x2 > 1 Then
                                    z2 = z2 * (GrowthPerc / 100)
                                End If
                                If z2 < 0 Then z2 = 0

                                If x2 = 1 Then
                                    ' Rank 1 takes its per-mille share of the zone resource total:
                                    ' 40 at 290 gives 11.6, stored as 12.
                                    ValueToDistribute = ResourceMap(ZoneVegTypeID) * (z2 / 1000)
                                    templist.Data2(id) += ValueToDistribute
                                Else
                                    For y2 = 0 To templist.Counter
                                        ' x, the map loop variable, is reused here for the prey's
                                        ' being id.
                                        x = templist.Id(y2)
                                        PreyMass = Val(game.Data.StringListObj(HabitatList).GetData(0, x, 10))
                                        PreySpec = Val(game.Data.StringListObj(HabitatList).GetData(0, x, 11))
                                        PreySize = Val(game.Data.StringListObj(HabitatList).GetData(0, x, 12))
                                        PreyType = Val(game.Data.StringListObj(HabitatList).GetData(0, x, 13))

                                        ' Prey are the beings exactly one rank below the predator.
                                        If PreyType = x2 - 1 Then
                                            ' From each prey the predator takes its per-mille
                                            ' share of the prey amount. That is scaled by
                                            ' MassFactor, which is 100 plus twice (column 11 minus
                                            ' prey column 10) and never below 0, and capped at a
                                            ' fifth of the prey amount plus 100. Prey 200 at share
                                            ' 145 gives 29; column 11 at 20 against mass 30 gives
                                            ' 80, so 23; the cap of 140 does not apply. What the
                                            ' predator gains, the prey records as eaten.
                                            ValueToDistribute = templist.Weight(y2) * (z2 / 1000)
                                            MassFactor = Max(0, 100 + ((AniSpecialisation - PreyMass) * 2))
                                            ValueToDistribute = ValueToDistribute * MassFactor / 100
                                            ValueToDistribute = Min(CInt(templist.Weight(y2) / 5) + 100, ValueToDistribute)
                                            templist.Data2(id) += ValueToDistribute
                                            templist.Data3(y2) += ValueToDistribute
                                        End If
                                    Next
                                End If
                            End If
                        Next
                    Next x2

                    ' Settles each being: grow by column 8 as a percent, add 1 if below 100
                    ' divided by column 8, subtract what was eaten, and if food gained falls
                    ' short, lose half the shortfall plus 1, never below 0. Example: 100 at column
                    ' 8 = 10 gives 110; eaten 20 leaves 90; food 50 leaves a shortfall of 40, so
                    ' 21 is lost and 69 kept.
                    For id = 0 To templist.Counter
                        LivingBeingID = templist.Id(id)
                        GrowthPerc = Val(game.Data.StringListObj(HabitatList).GetData(0, LivingBeingID, 9))
                        MyCounter = Val(game.Data.StringListObj(HabitatList).GetData(0, LivingBeingID, 13))
                        CarnRating = Val(game.Data.StringListObj(HabitatList).GetData(0, LivingBeingID, 8))
                        BodyMass = Val(game.Data.StringListObj(HabitatList).GetData(0, LivingBeingID, 10))
                        AniSpecialisation = Val(game.Data.StringListObj(HabitatList).GetData(0, LivingBeingID, 11))
                        AniSize = Val(game.Data.StringListObj(HabitatList).GetData(0, LivingBeingID, 12))

                        templist.Weight(id) = templist.Weight(id) * (100 + CarnRating) / 100
                        ' With column 8 at 0, 100 / 0 is a Double infinity in Visual Basic, so the
                        ' test holds and each such being gains 1.
                        If templist.Weight(id) < 100 / CarnRating Then templist.Weight(id) += 1
                        templist.Weight(id) = templist.Weight(id) - templist.Data3(id)
                        If templist.Data2(id) < templist.Weight(id) Then
                            x = templist.Weight(id) - templist.Data2(id)
                            ' Halves round to even, so a shortfall of 41 loses 21 and one of 43
                            ' loses 23.
                            x = CInt(x / 2) + 1
                            templist.Weight(id) -= x
                        End If
                        If templist.Weight(id) < 0 Then templist.Weight(id) = 0
                    Next

                    ' Runs backwards so that removing a row does not shift the rows still to be
                    ' checked.
                    For x = game.Data.StringListObj(VegProdList).Length To 0 Step -1
                        If CInt(Val(game.Data.StringListObj(VegProdList).Data(x, 0))) = ZoneVegTypeID Then
                            game.Data.StringListObj(VegProdList).RemoveRow(x)
                        End If
                    Next

                    ' All of templist is written back, zeros included, so a being that died out
                    ' keeps a row with 0, which the next round's filter skips.
                    For id = 0 To templist.Counter
                        game.Data.StringListObj(VegProdList).AddRow(game.Data.StringListObj(VegProdList).Length)
                        Dim RefNr As Integer = game.Data.StringListObj(VegProdList).Length
                        game.Data.StringListObj(VegProdList).Data(RefNr, 0) = ZoneVegTypeID.ToString
                        game.Data.StringListObj(VegProdList).Data(RefNr, 1) = templist.Id(id).ToString
                        game.Data.StringListObj(VegProdList).Data(RefNr, 2) = templist.Weight(id).ToString
                    Next
                End If
            Next
        Next

        ' Returns amounts to the stored scale, which the next call divides by 100 on entry.
        For i = 0 To game.Data.StringListObj(VegProdList).Length
            game.Data.StringListObj(VegProdList).Data(i, 2) = (CInt(Val(game.Data.StringListObj(VegProdList).Data(i, 2))) * 100).ToString
        Next

        ' A being with no amount left across all zones gets column 17 set to 1, keyed by its id.
        ' Both the seeding test and the event selection exclude flagged rows.
        For i = 0 To game.Data.StringListObj(HabitatList).Length
            LivingBeingID = Val(game.Data.StringListObj(HabitatList).Data(i, 0))
            Dim LifeSpecVegID As Integer = Val(game.Data.StringListObj(HabitatList).Data(i, 7))
            Dim CountedAlready As Integer = Val(game.Data.StringListObj(HabitatList).Data(i, 17))

            Dim VegProd As Integer = 0
            For y2 = 0 To game.Data.StringListObj(VegProdList).Length
                Dim AniID As Integer = Val(game.Data.StringListObj(VegProdList).Data(y2, 1))
                If AniID = LivingBeingID Then
                    Dim CurrProd As Integer = Val(game.Data.StringListObj(VegProdList).Data(y2, 2))
                    VegProd += CurrProd
                End If
            Next
            If CountedAlready < 1 And VegProd < 1 Then
                game.Data.StringListObj(HabitatList).SetData(0, LivingBeingID, 17, 1, False)
            End If
        Next

        ' Settings rows 58 and 60 are cleared first, so they stay 0 when no event is chosen. This
        ' loop reads columns 3, 7, 9, 12, 13, 15, 17 and 18, not the column layout used in
        ' seeding.
        Dim HuntEvent As New SimpleList
        Dim CivGov As Integer = Val(game.Data.StringListObj(BiosphereSettingsList).GetData(0, 42, 2))
        Dim LivingBeingCounter As Integer = 0
        Dim SelectedAniID As Integer = -1
        Dim SelectedVegID As Integer = 0
        game.Data.StringListObj(BiosphereSettingsList).SetData(0, 58, 2, 0, False)
        game.Data.StringListObj(BiosphereSettingsList).SetData(0, 60, 2, 0, False)
        For i = 0 To game.Data.StringListObj(HabitatList).Length
            Dim AniID As Integer = Val(game.Data.StringListObj(HabitatList).Data(i, 0))
            Dim Stage As Integer = Val(game.Data.StringListObj(HabitatList).Data(i, 3))
            Dim LifeSpecID As Integer = Val(game.Data.StringListObj(HabitatList).Data(i, 7))
            Dim LifeSpecRare As Integer = Val(game.Data.StringListObj(HabitatList).Data(i, 9))
            Dim LifeSpecLibID As Integer = Val(game.Data.StringListObj(HabitatList).Data(i, 12))
            Dim LifeSpecGrade2 As Integer = Val(game.Data.StringListObj(HabitatList).Data(i, 13))
            Dim RowNumber As Integer = Val(game.Data.StringListObj(HabitatList).Data(i, 15))
            Dim ReqPerc As Integer = Val(game.Data.StringListObj(HabitatList).Data(i, 17))
            Dim SpecOption As Integer = Val(game.Data.StringListObj(HabitatList).Data(i, 18))

            ' A candidate needs column 3 from 10 to 20, column 13 at least 2, column 15 below 1,
            ' column 17 at 0, column 18 at least 1000, column 7 at least 0, column 9 below 50 and
            ' column 12 above 0.
            If Stage >= 10 And Stage <= 20 And LifeSpecGrade2 >= 2 And RowNumber < 1 _
            And ReqPerc = 0 And SpecOption >= 1000 And LifeSpecID >= 0 And LifeSpecRare < 50 _
            And LifeSpecLibID > 0 Then
                ' SelectedVegID ends as the highest column 12 among the candidates.
                If LifeSpecLibID > SelectedVegID Then SelectedVegID = LifeSpecLibID
                ' Score is column 12 squared times column 18 times a RandyNumber draw between
                ' column 12 and three times it, then a random amount below the score is added.
                ' Example: column 12 at 5, column 18 at 1000 and a draw of 7 give 175000 before
                ' that addition.
                NewVegTypeID = LifeSpecLibID * LifeSpecLibID * SpecOption * RandyNumber.Next(LifeSpecLibID, LifeSpecLibID * 3)
                If NewVegTypeID > 0 Then
                    NewVegTypeID += RandyNumber.Next(0, NewVegTypeID)
                    HuntEvent.Add(AniID, NewVegTypeID, 0, 0, 0, 0, 0, True, False)
                End If
            End If
        Next

        Dim HuntEventYes As Boolean = False
        ' The event chance rises with the highest column 12: above 40 certain, above 30 at 80 in
        ' 100, above 20 at 60, above 10 at 40, otherwise 20.
        If SelectedVegID > 40 Then
            HuntEventYes = True
        ElseIf SelectedVegID > 30 Then
            If RandyNumber.Next(0, 100) < 80 Then HuntEventYes = True
        ElseIf SelectedVegID > 20 Then
            If RandyNumber.Next(0, 100) < 60 Then HuntEventYes = True
        ElseIf SelectedVegID > 10 Then
            If RandyNumber.Next(0, 100) < 40 Then HuntEventYes = True
        Else
            If RandyNumber.Next(0, 100) < 20 Then HuntEventYes = True
        End If

        ' Settings row 42 then adjusts the outcome: below 10 cancels a yes half the time, exactly
        ' 10 turns a no into a yes one time in five, above 10 half the time. Super-admin rights
        ' force an event.
        If CivGov < 10 Then
            If RandyNumber.Next(0, 100) < 50 Then HuntEventYes = False
        ElseIf CivGov = 10 Then
            If HuntEventYes = False And RandyNumber.Next(0, 100) < 20 Then HuntEventYes = True
        ElseIf CivGov > 10 Then
            If HuntEventYes = False And RandyNumber.Next(0, 100) < 50 Then HuntEventYes = True
        End If

        If game.SuperAdminRights = True Then HuntEventYes = True

        If HuntEvent.Counter > -1 And HuntEventYes = True Then
            ' After ReverseSortHighSpeed, the being at index 0 is the one chosen.
            HuntEvent.ReverseSortHighSpeed(False)
            LivingBeingID = HuntEvent.Id(0)
            SelectedAniID = LivingBeingID
            Dim Stage As Integer = Val(game.Data.StringListObj(HabitatList).GetData(0, LivingBeingID, 3))
            ' The FindRow2 result is compared with -1 to split stage 14 into two event codes.
            Dim FlagSpecLibRow As Integer = Val(game.Data.StringListObj(HarvestList).FindRow2(0, LivingBeingID, 1, 7))
            Dim NewEventHeaderID As String = ""
            ' Maps the chosen being's stage to an event code from 121 to 125; every stage from 10
            ' to 20 has a branch here.
            If Stage <= 13 Or Stage = 18 Then
                LivingBeingCounter = 121
                NewEventHeaderID = "Cephaloids"
            ElseIf Stage = 15 Or Stage = 16 Then
                LivingBeingCounter = 122
                NewEventHeaderID = "Vermoids"
            ElseIf Stage = 17 Or Stage = 19 Or Stage = 20 Then
                LivingBeingCounter = 123
                NewEventHeaderID = "Insectoids"
            ElseIf Stage = 14 And FlagSpecLibRow = -1 Then
                LivingBeingCounter = 124
                NewEventHeaderID = "Reptiloids"
            ElseIf Stage = 14 And FlagSpecLibRow > -1 Then
                LivingBeingCounter = 125
                NewEventHeaderID = "Felines"
            End If

            ' Row 58 receives the code and row 60 the being id; otherwise both keep the 0 written
            ' before the candidate loop.
            If LivingBeingCounter > 0 Then
                game.Data.StringListObj(BiosphereSettingsList).SetData(0, 58, 2, LivingBeingCounter, False)
                game.Data.StringListObj(BiosphereSettingsList).SetData(0, 60, 2, LivingBeingID, False)
            End If
        End If
    End Sub

End Class
