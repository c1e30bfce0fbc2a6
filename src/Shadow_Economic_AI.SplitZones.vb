' Reshapes the zones headed by one strategic HQ of regime RegimeId in three stages that share some
' class fields and must run in this order. First it scores each of the HQ's zones with an
' admin-strain index, built from how far the zone's assets lie from its seat, its worker and
' population counts and its size in hexes. It then tries, in sorted order, to found one new zone
' at a distant asset and grow that zone hex by hex out of the old one. Next it merges up to four
' small zones into a suitable neighbouring zone through the game's merge decision. Only when no
' split happened does it let each scored zone take bordering hexes that lie much closer to its own
' seat than to a neighbouring seat. Every step writes to the AI log, which is saved under a per-HQ
' key and cleared at the end.
Imports System.Math

Partial Public Class Shadow_Economic_AI
    ''' <summary>
    ''' Index i selects the HQ row in ShqList and is read only at the start; the later loops reuse i
    ''' as an asset or neighbour row index.
    ''' </summary>
    Sub SplitZones(ByVal i As Int32)
        Dim cas As Int32
        Dim zoneId, cas2, workerAss, relation As Int32
        ' Several locals hold unrelated values in different stages: dist is a distance, a
        ' percentage or a zone id, and sal is a score or a location number. Read each use from its
        ' nearest assignment.
        Dim locNr, military, ranged, zoneLoyalty, locXS, locYS, local2Nr, sourceZoneNr, sourceZoneY, pop As Int32
        Dim targetZoneId, targetZoneNr, targetlocid, targetLocNr As Int32

        ' Nothing runs unless the designer value parses to at least 98 or the player has
        ' super-admin rights. Val reads only a leading number, so a non-numeric value counts as 0
        ' and exits.
        If CInt(Val(data.Designer)) < 98 And Not TGame.SuperAdminRights Then Exit Sub


        ' The HQ is resolved from its historical id to a unit number. Its stage, name and current
        ' zone go into class fields rather than locals.
        shqHisId = ShqList.Id(i)
        shqHisNr = ai.game.HandyFunctionsObj.GetHistoricalUnitByID(shqHisId)
        shqUnitNr = ai.game.HandyFunctionsObj.GetUnitByHistorical(shqHisNr)
        shqStage = ShqList.Data1(i)
        shqName = data.HistoricalUnitObj(shqHisNr).Name
        shqZoneId = zones.Value(data.UnitObj(shqUnitNr).X, data.UnitObj(shqUnitNr).Y)
        ' All log lines of this run are written under this key at the end, one log per HQ name.
        Dim logKey As String = "9002a_" & shqName & "_SplitZones"
        Dim assetTypeNr, supported, dist, sal, supp2Nr, supp2Weight As Int32
        Dim newZoneId, oldZoneId, minDist As Int32
        Dim neighbour As Coordinate
        Dim found As Boolean

        ai.AddLog("")
        ai.AddLog("SHQ: " & shqName)
        ai.AddLog("")

        Dim startMatrix As New AIMatrix(TGame.DC2AIObj)



        ' Marks the seat hex of every zone that has a location, whatever its relation. The matrix
        ' is then expanded with a range argument of 5; later, any asset hex where this matrix is
        ' above zero gets weight 0 and can never seat a new zone.
        For local2Nr = 0 To data.StringListObj(slotZones).Length
            zoneId = Val(data.StringListObj(slotZones).Data(local2Nr, 0))
            targetlocid = Val(data.StringListObj(slotZones).Data(local2Nr, 6))
            relation = Val(data.StringListObj(slotZones).Data(local2Nr, 8))
            If targetlocid > 0 Then
                locNr = ai.game.HandyFunctionsObj.GetLocationByID(targetlocid)
                If locNr > -1 Then
                    locXS = data.LocObj(locNr).X
                    locYS = data.LocObj(locNr).Y
                    startMatrix.Value(locXS, locYS) = 1
                End If
            End If
        Next
        startMatrix.ExpandAndAddValueForAnyRegime(5, True, 9999, False)


        Dim nonNatMil, natMil, nonNatCount, natCount, pos, zoneWeight, suppos, zoneDist, isNat, zonePop As Int32
        ' zoneList is a class field rebuilt on every call. The split stage reads it, and so does
        ' the growth stage, which still sees the entries scored before any merge.
        zoneList = New SimpleList
        ' Each hex stores its zone id in this library variable, and the hex scans below compare
        ' that value with zone ids.
        Dim zoneLibvar As Int32 = data.FindLibVar("Zones", "SE_Data")
        Dim zoneKey As String

        For local2Nr = 0 To data.StringListObj(slotZones).Length
            zoneId = Val(data.StringListObj(slotZones).Data(local2Nr, 0)) 'hexid
            targetlocid = Val(data.StringListObj(slotZones).Data(local2Nr, 6)) 'locationId
            relation = Val(data.StringListObj(slotZones).Data(local2Nr, 8))

            ' Only zones of this regime that have a location headed by this HQ are scored.
            If relation = RegimeId And targetlocid > 0 Then
                locNr = ai.game.HandyFunctionsObj.GetLocationByID(targetlocid)
                If locNr > -1 Then

                    If data.LocObj(locNr).HQ = shqUnitNr Then
                        locXS = data.LocObj(locNr).X
                        locYS = data.LocObj(locNr).Y
                        sourceZoneNr = locXS
                        sourceZoneY = locYS
                        nonNatMil = 0
                        nonNatCount = 0
                        natMil = 0
                        natCount = 0
                        Dim recap As Boolean
                        'Check assets
                        If locNr > -1 Then
                            ' An asset counts for the zone if column 0 names the zone and column
                            ' 14 names it too or is below 1, or if column 14 alone names the zone.
                            ' The split stage applies the same test.
                            For i = 0 To data.StringListObj(slotAssets).Length
                                recap = False
                                If CInt(Val(data.StringListObj(slotAssets).Data(i, 0))) = zoneId Then
                                    If CInt(Val(data.StringListObj(slotAssets).Data(i, 14))) = zoneId Or CInt(Val(data.StringListObj(slotAssets).Data(i, 14))) < 1 Then
                                        recap = True
                                    End If
                                ElseIf CInt(Val(data.StringListObj(slotAssets).Data(i, 14))) = zoneId Then
                                    recap = True
                                End If
                                If recap Then
                                    assetTypeNr = Val(data.StringListObj(slotAssets).Data(i, 1))
                                    military = Val(data.StringListObj(slotAssetTypes).GetData(0, assetTypeNr, 2))
                                    ranged = Val(data.StringListObj(slotAssetTypes).GetData(0, assetTypeNr, 5))
                                    cas = Val(data.StringListObj(slotAssets).Data(i, 11))
                                    cas2 = Val(data.StringListObj(slotAssets).Data(i, 8))
                                    locXS = Val(data.StringListObj(slotAssets).Data(i, 3))
                                    locYS = Val(data.StringListObj(slotAssets).Data(i, 4))
                                    dist = TGame.HandyFunctionsObj.Distance(locXS, locYS, 0, data.LocObj(locNr).X, data.LocObj(locNr).Y, 0, 99)
                                    ' Only assets with column 8 below 1 count. Assets more than 6
                                    ' hexes from the seat add to nonNatMil, scaled by their excess
                                    ' distance; nearer ones add to natMil at full weight. Example:
                                    ' military 2, column 11 = 50, 12 hexes away gives
                                    ' 6/6*100*2*50/100 = 100. A military value of 0 counts as 1.
                                    If cas2 < 1 Then
                                        If dist > 6 Then
                                            nonNatMil += CInt(Max(dist - 6, 0) / 6 * 100 * Max(military, 1) * cas / 100)
                                            nonNatCount += Max(military, 1)
                                        Else
                                            natMil += CInt(100 * Max(military, 1) * cas / 100)
                                            natCount += Max(military, 1)
                                        End If
                                    End If
                                End If
                            Next i
                        End If
                        ' Strain is the far-to-near ratio doubled and capped at 100: nonNatMil 30
                        ' against natMil 120 gives 30*200/120 = 50. With no near weight, any far
                        ' asset gives the full 100, and no assets at all give 0.
                        If natCount > 0 AndAlso natMil <> 0 Then
                            dist = CInt(nonNatMil * 200 / natMil)
                            If dist > 100 Then dist = 100
                        Else
                            If nonNatCount > 0 Then
                                dist = 100
                            Else
                                dist = 0
                            End If
                        End If


                        ' --- relations
                        zoneWeight = 0
                        ' zoneWeight counts every map hex that carries this zone's id, so it is
                        ' the zone's size in hexes. This full-map scan runs once per scored zone.
                        For pos = 0 To data.MapObj(0).MapWidth
                            For suppos = 0 To data.MapObj(0).MapHeight
                                zoneDist = data.MapObj(0).HexObj(pos, suppos).GetHexLibVarValue(zoneLibvar)
                                If zoneDist = zoneId Then
                                    zoneWeight += 1
                                End If
                            Next
                        Next

                        ' Workers and population are summed. Above 500 the excess is damped by the
                        ' power 0.85, so 1500 becomes 500 + 1000^0.85, about 855.
                        workerAss = Val(data.StringListObj(slotZoneKeys).GetData2(0, zoneId, 1, "worker", 2))
                        isNat = Val(data.StringListObj(slotZoneKeys).GetData2(0, zoneId, 1, "pop", 2))
                        workerAss += isNat
                        ' isNat is cleared here, so the log line below prints workerAss alone.
                        isNat = 0
                        If workerAss > 500 Then workerAss = 500 + CInt((workerAss - 500) ^ 0.85)

                        ' Larger zones scale the worker figure up and add a few points of strain;
                        ' zones of 400 hexes or fewer are left unchanged. Assigning the Double
                        ' result back to Int32 rounds it, so 855 at 700 hexes becomes 1112 (1111.5
                        ' rounded to even).
                        If zoneWeight > 1000 Then
                            workerAss = workerAss * 2.5
                            dist += 3
                        ElseIf zoneWeight > 800 Then
                            workerAss = workerAss * 1.7
                            dist += 2
                        ElseIf zoneWeight > 600 Then
                            workerAss = workerAss * 1.3
                            dist += 1
                        ElseIf zoneWeight > 400 Then
                            workerAss = workerAss * 1.1
                        ElseIf zoneWeight > 200 Then
                        End If

                        zoneKey = data.StringListObj(slotZones).GetData(0, zoneId, 7)
                        ' The index is the worker figure times strain percent: 1112 with strain
                        ' 101 gives 1123. Only entries whose index is above 10 become split
                        ' candidates.
                        sal = workerAss * dist / 100

                        ai.AddLog(zoneKey & " has admin strain " & dist.ToString & " ... workers+pop=" & (workerAss + isNat).ToString & " .... index = " & sal.ToString)

                        military = 0
                        ' Arguments map to Id = zone id, Weight = index, Data1/Data2 = seat hex,
                        ' Data3 = zone table row and Data4 = hex count.
                        zoneList.Add(zoneId, sal, sourceZoneNr, sourceZoneY, local2Nr, zoneWeight, 0, True, False)
                    End If
                End If
            End If
        Next local2Nr
        ai.AddLog("------------------------------------------------ ")
        ' Entries are ordered with ReverseSortHighSpeed and tried in that order. Once one split
        ' succeeds, stopped blocks the rest, so at most one new zone is founded per call.
        zoneList.ReverseSortHighSpeed(False)
        Dim stopped As Boolean = False
        Dim maxOps As Int32
        For local2Nr = 0 To zoneList.Counter
            If stopped = False AndAlso zoneList.Counter > -1 AndAlso zoneList.Weight(local2Nr) > 10 Then
                zoneId = zoneList.Id(local2Nr)
                zoneKey = data.StringListObj(slotZones).GetData(0, zoneId, 7)
                ai.AddLog("Attempting splitting " & zoneKey)

                ' Row data is looked up here by zone id in column 0, because the loop index now
                ' runs over zoneList, not the zone table.
                targetlocid = Val(data.StringListObj(slotZones).GetData(0, zoneId, 6)) 'locationId
                relation = Val(data.StringListObj(slotZones).GetData(0, zoneId, 8))

                If relation = RegimeId And targetlocid > 0 Then
                    locNr = ai.game.HandyFunctionsObj.GetLocationByID(targetlocid)
                End If
                ' nonEnemyZone marks with 1 every hex held by a regime other than the one whose
                ' turn it is. Those marks are then expanded with a range argument of 6.
                Dim nonEnemyZone As New AIMatrix(TGame.DC2AIObj)

                For supp2Nr = 0 To data.MapObj(0).MapWidth
                    For supp2Weight = 0 To data.MapObj(0).MapHeight
                        nonEnemyZone.Value(supp2Nr, supp2Weight) = 0
                        If data.MapObj(0).HexObj(supp2Nr, supp2Weight).Regime > 0 AndAlso data.MapObj(0).HexObj(supp2Nr, supp2Weight).Regime <> data.Turn Then
                            nonEnemyZone.Value(supp2Nr, supp2Weight) = 1
                        End If
                    Next supp2Weight
                Next supp2Nr
                nonEnemyZone.ExpandAndAddValueForAnyRegime(6, True, 9999, False)
                ' assets collects split candidates: Id = asset row, Weight = adjusted distance,
                ' Data1/Data2 = the asset's hex.
                Dim assets As New SimpleList
                For i = 0 To data.StringListObj(slotAssets).Length
                    found = False
                    If CInt(Val(data.StringListObj(slotAssets).Data(i, 0))) = zoneId Then
                        If CInt(Val(data.StringListObj(slotAssets).Data(i, 14))) = zoneId Or CInt(Val(data.StringListObj(slotAssets).Data(i, 14))) < 1 Then
                            found = True
                        End If
                    ElseIf CInt(Val(data.StringListObj(slotAssets).Data(i, 14))) = zoneId Then
                        found = True
                    End If
                    ' An asset without a hex (a negative coordinate) is no candidate.
                    If Val(data.StringListObj(slotAssets).Data(i, 3)) < 0 Or Val(data.StringListObj(slotAssets).Data(i, 4)) < 0 Then found = False
                    If found Then
                        cas2 = Val(data.StringListObj(slotAssets).Data(i, 8))
                        locXS = Val(data.StringListObj(slotAssets).Data(i, 3))
                        locYS = Val(data.StringListObj(slotAssets).Data(i, 4))
                        ' This is the plain distance from the asset to the seat of the zone being
                        ' split.
                        dist = TGame.HandyFunctionsObj.Distance(locXS, locYS, 0, data.LocObj(locNr).X, data.LocObj(locNr).Y, 0, 99)
                        ' Expansion values 2 to 6 shorten the distance, the lowest value the most:
                        ' 10 hexes at value 2 become 3, and at value 6 become 9 (9.2 rounded).
                        ' Values 0 and 1 leave the distance unchanged.
                        If nonEnemyZone.Value(locXS, locYS) = 2 Then
                            dist *= 0.3
                        ElseIf nonEnemyZone.Value(locXS, locYS) = 3 Then
                            dist *= 0.5
                        ElseIf nonEnemyZone.Value(locXS, locYS) = 4 Then
                            dist *= 0.7
                        ElseIf nonEnemyZone.Value(locXS, locYS) = 5 Then
                            dist *= 0.8
                        ElseIf nonEnemyZone.Value(locXS, locYS) = 6 Then
                            dist *= 0.92
                        End If
                        ' Bigger zones lengthen the distance, so their assets clear the threshold
                        ' sooner: 7 in a zone of over 600 hexes becomes 12 (11.9 rounded).
                        If zoneList.Data4(local2Nr) > 800 Then
                            dist *= 2
                        ElseIf zoneList.Data4(local2Nr) > 600 Then
                            dist *= 1.7
                        ElseIf zoneList.Data4(local2Nr) > 400 Then
                            dist *= 1.4
                        ElseIf zoneList.Data4(local2Nr) > 200 Then
                            dist *= 1.25
                        End If

                        ' Hexes marked in startMatrix drop to 0 here. Those hexes, and assets
                        ' whose column 8 is 1 or more, are never listed.
                        If startMatrix.Value(locXS, locYS) > 0 Then
                            dist = 0
                        End If
                        If cas2 < 1 And dist > 0 Then
                            assets.Add(i, dist, locXS, locYS, 0, 0, 0, True, False)
                        End If
                    End If

                Next i
                If assets.Counter > -1 Then
                    assets.ReverseSortHighSpeed(False)
                    ' Only the heaviest asset is tried, and only if its weight exceeds 6. Its hex
                    ' must already hold a location and lie at least 5 plain hexes from the old
                    ' seat; otherwise this zone is passed over and the next entry is tried.
                    If assets.Weight(0) > 6 Then
                        locXS = assets.Data1(0)
                        locYS = assets.Data2(0)
                        dist = TGame.HandyFunctionsObj.Distance(locXS, locYS, 0, data.LocObj(locNr).X, data.LocObj(locNr).Y, 0, 99)
                        If data.MapObj(0).HexObj(locXS, locYS).Location > -1 And dist >= 5 Then
                            ai.AddLog("Going to use asset at " & locXS.ToString & "," & locYS.ToString & " to found a new Zone.")
                            ' Helper_NewZone creates the zone on that hex, and sal then picks up
                            ' the location number there so it can be placed under this HQ.
                            TGame.EventRelatedObj.Helper_NewZone(locXS, locYS)
                            sal = TGame.Data.MapObj(0).HexObj(locXS, locYS).Location
                            data.LocObj(sal).HQ = shqUnitNr 'shq copies itself


                            ' From here on no other zone is split in this call, and the growth
                            ' stage at the end is skipped.
                            stopped = True
                            ' The new zone's id is read back from the hex after creation.
                            ' oldZoneId is the zone being split.
                            newZoneId = data.MapObj(0).HexObj(locXS, locYS).GetHexLibVarValue(zoneLibvar)
                            oldZoneId = zoneId
                            ' minDist protects the old seat's surroundings: with a seat-to-seat
                            ' distance of 10 it is Floor(14/2) = 7, so a hex must be at least 7
                            ' from the old seat to move.
                            minDist = Math.Floor((dist + 4) / 2)
                            ' usedHexes lets each new-zone hex scan its neighbours only once.
                            ' Sweeps repeat while anything moved, so hexes captured in one sweep
                            ' are scanned in a later sweep. The loop ends when a sweep finds no
                            ' unscanned new-zone hex or moves nothing.
                            Dim usedHexes(data.MapObj(0).MapWidth, data.MapObj(0).MapHeight) As Boolean
                            Dim hasExpanded As Boolean = True
                            Do While hasExpanded = True
                                hasExpanded = False
                                For supp2Nr = 0 To data.MapObj(0).MapWidth
                                    For supp2Weight = 0 To data.MapObj(0).MapHeight
                                        If usedHexes(supp2Nr, supp2Weight) = False Then


                                            zoneDist = data.MapObj(0).HexObj(supp2Nr, supp2Weight).GetHexLibVarValue(zoneLibvar)
                                            If zoneDist = newZoneId Then
                                                For suppos = 1 To 6
                                                    neighbour = TGame.HandyFunctionsObj.HexNeighbour(supp2Nr, supp2Weight, 0, suppos)
                                                    If neighbour.onmap Then
                                                        zoneDist = data.MapObj(0).HexObj(neighbour.x, neighbour.y).GetHexLibVarValue(zoneLibvar)
                                                        If zoneDist = oldZoneId Then
                                                            isNat = TGame.HandyFunctionsObj.Distance(neighbour.x, neighbour.y, 0, data.LocObj(locNr).X, data.LocObj(locNr).Y, 0, 99)
                                                            zoneLoyalty = TGame.HandyFunctionsObj.Distance(neighbour.x, neighbour.y, 0, locXS, locYS, 0, 99)
                                                            ' An old-zone neighbour moves when it is strictly
                                                            ' closer to the new seat than to the old one and at
                                                            ' least minDist from the old seat. With minDist 7, a
                                                            ' hex 8 from the old seat and 3 from the new moves;
                                                            ' one 6 from the old seat stays.
                                                            If isNat > zoneLoyalty AndAlso isNat >= minDist Then
                                                                ' The ownership change is called with the neighbour
                                                                ' as target and the scanning new-zone hex as source.
                                                                TGame.HandyFunctionsObj.UnitCausesHexOwnershipChange(data.Turn, neighbour.x, neighbour.y, supp2Nr, supp2Weight, True, False)
                                                                hasExpanded = True
                                                            End If
                                                        End If

                                                    End If
                                                Next suppos
                                                usedHexes(supp2Nr, supp2Weight) = True
                                            End If
                                        End If

                                    Next supp2Weight
                                Next supp2Nr
                            Loop

                        End If
                    End If
                End If

            End If
        Next local2Nr
        ai.AddLog(" ")
        ai.AddLog(" ---- Merge zones ? ----")
        ai.AddLog(" ")
        ' The capital's location id comes from regime column 12 and is matched against zone column
        ' 6 to find the capital zone, which is never merged. With no capital, capZoneId stays -1.
        Dim cap As Int32 = Val(TGame.Data.StringListObj(slotRegimes).GetData(0, RegimeId, 12))
        Dim capZoneId As Int32 = -1
        If cap > 0 Then
            capZoneId = Val(TGame.Data.StringListObj(slotZones).GetData(6, cap, 0))
        End If
        ' Each pass scans the zone table from the end and restarts after a merge, because the
        ' table has changed. Passes stop when one merges nothing, or after the fourth merge
        ' (maxOps > 3).
        Dim hasMerged As Boolean = True
        maxOps = 0
        Do While hasMerged
            hasMerged = False
            For local2Nr = data.StringListObj(slotZones).Length To 0 Step -1
                zoneId = Val(data.StringListObj(slotZones).Data(local2Nr, 0)) 'hexid
                targetlocid = Val(data.StringListObj(slotZones).Data(local2Nr, 6)) 'locationId
                relation = Val(data.StringListObj(slotZones).Data(local2Nr, 8))

                If relation = RegimeId And targetlocid > 0 Then
                    locNr = ai.game.HandyFunctionsObj.GetLocationByID(targetlocid)
                    If locNr > -1 Then

                        If data.LocObj(locNr).HQ = shqUnitNr And shqUnitNr > -1 Then
                            ' A zone qualifies as a merge source only if it belongs to this
                            ' regime, has a location, and that location is headed by this HQ.
                            zoneKey = data.StringListObj(slotZones).Data(local2Nr, 7)
                            locXS = data.LocObj(locNr).X
                            locYS = data.LocObj(locNr).Y
                            zonePop = Val(data.StringListObj(slotZoneKeys).GetData2(0, zoneId, 1, "pop", 2))
                            zoneLoyalty = Val(data.StringListObj(slotZoneKeys).GetData2(0, zoneId, 1, "popLoyalty", 2))
                            workerAss = Val(data.StringListObj(slotZoneKeys).GetData2(0, zoneId, 1, "worker", 2))
                            cas = Val(data.StringListObj(slotZoneKeys).GetData2(0, zoneId, 1, "cas", 2))
                            ' supported is clamped to 0 or more. Zone column 9 and regime column 2
                            ' are compared below to tell national from non-national zones, as the
                            ' merge notes call them. A national zone with cas 0 or less is treated
                            ' as cas 100.
                            supported = Max(0, CInt(Val(data.StringListObj(slotZoneOrders).GetData(0, zoneId, 2))))
                            supp2Nr = Val(data.StringListObj(slotZones).GetData(0, zoneId, 9))
                            suppos = Val(data.StringListObj(slotRegimes).GetData(0, RegimeId, 2))
                            If cas <= 0 And supp2Nr = suppos Then
                                cas = 100
                            End If


                            Dim canMerge As Boolean = True
                            If capZoneId = zoneId Then
                                canMerge = False
                                ai.AddLog("Cannot Merge Zone '" & zoneKey & "' because it is the Capital City.")
                            End If
                            If data.UnitObj(shqUnitNr).X = locXS And data.UnitObj(shqUnitNr).Y = locYS Then
                                canMerge = False
                                ai.AddLog("Cannot Merge Zone '" & zoneKey & "' because it is holding the SHQ.")
                            End If
                            Dim hasAssets As Int32 = 0
                            Dim hasAssetName As String = ""
                            ' Any asset in the zone (column 0 only) whose type has column 3 equal
                            ' to 0 blocks the merge. The log names the last such type found.
                            For i = 0 To data.StringListObj(slotAssets).Length
                                If CInt(Val(data.StringListObj(slotAssets).Data(i, 0))) = zoneId Then
                                    assetTypeNr = Val(data.StringListObj(slotAssets).Data(i, 1))
                                    pop = Val(data.StringListObj(slotAssetTypes).GetData(0, assetTypeNr, 3))
                                    military = Val(data.StringListObj(slotAssetTypes).GetData(0, assetTypeNr, 5))
                                    If pop = 0 Then
                                        hasAssets += 1
                                        hasAssetName = data.StringListObj(slotAssetTypes).GetData(0, assetTypeNr, 1)
                                    End If
                                End If
                            Next i
                            If hasAssets > 0 Then
                                canMerge = False
                                ai.AddLog("Cannot Merge Zone '" & zoneKey & "' because has City Asset '" & hasAssetName & "'.")
                            End If
                            If canMerge Then
                                ai.AddLog("Can Merge Zone '" & zoneKey & "' !")

                                Dim targetList As New SimpleList
                                ' Neighbour Ids are rows of the zone table. Only neighbours owned
                                ' by the regime whose turn it is are weighed.
                                Dim neighbours As SimpleList = TGame.EventRelatedObj.helper_GetZoneNeighbourSlots(zoneId)

                                For i = 0 To neighbours.Counter
                                    targetZoneId = Val(TGame.Data.StringListObj(slotZones).Data(neighbours.Id(i), 0))
                                    targetZoneNr = Val(TGame.Data.StringListObj(slotZones).Data(neighbours.Id(i), 8))
                                    If targetZoneNr = TGame.Data.RegimeObj(TGame.Data.Turn).id Then
                                        Dim tName As String = TGame.Data.StringListObj(slotZones).Data(neighbours.Id(i), 7)

                                        Dim targetCas As Int32 = Val(TGame.Data.StringListObj(slotZoneKeys).GetData2(0, targetZoneId, 1, "cas", 2))
                                        Dim targetLoyalty As Int32 = Val(TGame.Data.StringListObj(slotZoneKeys).GetData2(0, targetZoneId, 1, "popLoyalty", 2))
                                        Dim targetHQ As Int32 = Val(TGame.Data.StringListObj(slotZones).GetData(0, targetZoneId, 9))
                                        Dim targetSupport As Int32 = Max(0, CInt(Val(TGame.Data.StringListObj(slotZoneOrders).GetData(0, targetZoneId, 2))))

                                        Dim targetPopulation As Int32 = Val(TGame.Data.StringListObj(slotZoneKeys).GetData2(0, targetZoneId, 1, "pop", 2))
                                        Dim targetWorkers As Int32 = Val(TGame.Data.StringListObj(slotZoneKeys).GetData2(0, targetZoneId, 1, "worker", 2))
                                        If targetCas <= 0 And targetHQ = suppos Then
                                            targetCas = 100
                                        End If
                                        Dim goOn As Int32 = 0

                                        Dim mergeNotes As String = ""
                                        Dim targetPopFact As Int32 = Val(TGame.Data.StringListObj(slotZones).GetData(0, targetZoneId, 6)) 'locationId
                                        Dim targetPopFactNr As Int32 = -1
                                        ' A target whose location cannot be resolved is blocked,
                                        ' and its distance falls back to 5.
                                        If targetPopFact > 0 Then
                                            targetPopFactNr = TGame.HandyFunctionsObj.GetLocationByID(targetPopFact)
                                        End If
                                        ' Only goOn blocks a target. Text added to mergeNotes without
                                        ' setting goOn, such as the 12-hex note, does not block.
                                        If targetPopFactNr < 0 Then
                                            If mergeNotes.Length > 0 Then mergeNotes &= vbCrLf
                                            mergeNotes &= "• Target Zone does not have a City. It must have."
                                            goOn = 1
                                        End If


                                        Dim wResult As Int32
                                        If targetPopFactNr > -1 And locNr > -1 Then
                                            wResult = TGame.HandyFunctionsObj.Distance(TGame.Data.LocObj(targetPopFactNr).X, TGame.Data.LocObj(targetPopFactNr).Y, 0, TGame.Data.LocObj(locNr).X, TGame.Data.LocObj(locNr).Y, 0, 9999)
                                        Else
                                            wResult = 5
                                        End If
                                        If wResult > 12 Then
                                            If mergeNotes.Length > 0 Then mergeNotes &= vbCrLf
                                            mergeNotes &= "• Zone Cities are to far away (" & wResult.ToString & " hex instead of the maximum 12 hex)"

                                        End If

                                        ' Merging a source of over 150 workers plus population
                                        ' into a smaller target is blocked. The exception is when
                                        ' the HQ unit stands on the target's location; then only a
                                        ' note is added.
                                        If targetWorkers + targetPopulation < workerAss + zonePop And workerAss + zonePop > 150 And targetPopFactNr > -1 Then
                                            If data.UnitObj(shqUnitNr).X = data.LocObj(targetPopFactNr).X AndAlso data.UnitObj(shqUnitNr).Y = data.LocObj(targetPopFactNr).Y Then
                                                mergeNotes &= "• You cannot merge a larger Populace Zone , well AI can, if target Zone has the SHQ"
                                            Else
                                                If mergeNotes.Length > 0 Then mergeNotes &= vbCrLf
                                                mergeNotes &= "• You cannot merge a larger Populace Zone (" & (workerAss + zonePop).ToString & "00) into a smaller (" & (targetWorkers + targetPopulation).ToString & "00)."
                                                goOn = 1
                                            End If
                                        End If
                                        Dim ownDynasty As Int32 = Val(TGame.Data.StringListObj(slotZoneKeys).GetData2(0, zoneId, 1, "dynasty", 2))
                                        Dim targetDynasty As Int32 = Val(TGame.Data.StringListObj(slotZoneKeys).GetData2(0, targetZoneId, 1, "dynasty", 2))

                                        ' Target size per hex of distance must reach the source
                                        ' size. A target of 300 at 6 hexes gives 50, so a source
                                        ' of 60 is blocked and one of 40 passes. A distance of 0
                                        ' counts as 1.
                                        If (targetWorkers + targetPopulation) / Max(1, wResult) < workerAss + zonePop Then
                                            mergeNotes &= "• Does not seem opportune, we want to keep our small Zone. Its just not tiny enough or close enough."
                                            goOn = 1
                                        End If
                                        ' A dynasty value above 0 on either side blocks the merge.
                                        If ownDynasty > 0 OrElse targetDynasty > 0 Then
                                            mergeNotes &= "• Feudal Fiefs cannot be merged."
                                            goOn = 1
                                        End If
                                        dist = 0


                                        If mergeNotes.Length > 0 Then mergeNotes &= vbCrLf

                                        Dim revolt As Boolean = False
                                        ' dist becomes the percent of population that transfers.
                                        ' National source: 100. Only target national: cas.
                                        ' Different non-national: cas*targetCas/100, so 60 and 50
                                        ' give 30. Same non-national:
                                        ' (100-cas)*(100-targetCas)/100, so 60 and 50 give 20.
                                        ' Every case except a national source sets revolt.
                                        If supp2Nr = suppos And targetHQ = suppos Then
                                            dist = 100
                                            mergeNotes &= "• Both Zones national culture: " & dist.ToString & "% of population will transfer."
                                        ElseIf supp2Nr = suppos Then
                                            dist = 100
                                            mergeNotes &= "• Only source Zone is national culture: " & dist.ToString & "% of population will transfer."
                                        ElseIf targetHQ = suppos Then
                                            'only target is nat
                                            dist = cas
                                            revolt = True
                                            mergeNotes &= "• Only target Zone is national culture: " & dist.ToString & "% of population will transfer."
                                        ElseIf supp2Nr <> targetHQ Then
                                            'both nonnat but not same
                                            dist = cas * targetCas / 100
                                            revolt = True
                                            mergeNotes &= "• Both Zones are different non-national cultures: " & dist.ToString & "% of population will transfer."
                                        ElseIf supp2Nr = targetHQ Then
                                            'both nonnat and same
                                            dist = (100 - cas) * (100 - targetCas) / 100
                                            revolt = True
                                            mergeNotes &= "• Source and Target zone are same non-national culture: " & dist.ToString & "% of population will transfer."
                                        End If

                                        ' From here on, military only feeds note text. The revolt
                                        ' share is 100 minus the lower of transfer percent and
                                        ' loyalty. The happiness drop is twice the missing
                                        ' loyalty, capped at 75, so loyalty 70 gives 60.
                                        military = Min(dist, zoneLoyalty)
                                        Dim revoltPercTarget As Int32 = 0
                                        If military < 100 AndAlso revolt Then
                                            military = 100 - military
                                            If mergeNotes.Length > 0 Then mergeNotes &= vbCrLf
                                            revoltPercTarget = military
                                            mergeNotes &= "• " & military.ToString & "% on a revolt instead of a merger (loyalty is " & zoneLoyalty.ToString & ")."
                                        End If
                                        If zoneLoyalty < 100 Then
                                            military = 100 - zoneLoyalty
                                            military *= 2
                                            If military > 75 Then military = 75
                                            If mergeNotes.Length > 0 Then mergeNotes &= vbCrLf
                                            mergeNotes &= "• Maximum " & military.ToString & "% happiness drop for moving population."
                                        End If

                                        If workerAss > 0 Then
                                            natMil = supported - targetSupport
                                            ' natMil is positive only when supported exceeds
                                            ' targetSupport, so supported is above 0 whenever it
                                            ' is divided by.
                                            If natMil > 0 Then
                                                nonNatMil = natMil / supported * 50
                                                If mergeNotes.Length > 0 Then mergeNotes &= vbCrLf
                                                mergeNotes &= "• Maximum " & military.ToString & "% happiness drop for moving workers. (sal " & supported.ToString & " > " & targetSupport.ToString & ")"
                                            End If
                                        End If
                                        ' If either side has no population and no workers, the
                                        ' revolt flag is cleared, so a foreign culture alone no
                                        ' longer blocks the merge.
                                        If zonePop + workerAss < 1 Then
                                            revolt = False
                                        End If
                                        If targetPopulation + targetWorkers < 1 Then
                                            revolt = False
                                        End If
                                        ' A target is accepted only with no block and no revolt,
                                        ' and only if it is close enough: under 11 hexes, under 21
                                        ' when the source has under 100, or any distance when the
                                        ' source has under 5. Its weight favours large, near
                                        ' targets: 400 at 8 hexes gives 50.
                                        If goOn = 0 And revolt = False And (wResult < 11 Or (wResult < 21 And zonePop + workerAss < 100) Or (zonePop + workerAss < 5)) Then
                                            dist = (targetPopulation + targetWorkers) / Max(wResult, 1)
                                            targetList.Add(targetZoneId, dist, targetPopFactNr, 0, 0, 0, 0, True, False)
                                            ai.AddLog("--- Could add to " & tName & ". Weight=" & dist.ToString & ".")
                                        Else
                                            ai.AddLog("--- Could NOT add to " & tName & " for various reasons.")
                                        End If

                                    End If
                                Next

                                If targetList.Counter > -1 Then
                                    ' The top target after sorting wins. dist now carries that
                                    ' target's zone id, which becomes the FLAG input of the merge
                                    ' decision.
                                    targetList.ReverseSortHighSpeed(False)
                                    dist = targetList.Id(0)
                                    If targetList.Data1(0) > -1 Then
                                        targetLocNr = targetList.Data1(0)
                                        ' The target location is placed under this HQ before the
                                        ' merge runs.
                                        If data.LocObj(targetLocNr).HQ <> shqUnitNr And shqUnitNr > -1 Then
                                            ai.AddLog("--- loc " & data.LocObj(targetLocNr).Name & " gets same SHQ assigned: " & data.UnitObj(shqUnitNr).Name)
                                            data.LocObj(targetLocNr).HQ = shqUnitNr
                                        End If
                                    End If

                                    ' The merge runs through the game's hardcoded merge decision,
                                    ' fed by UDS inputs: FLAG is the target zone and INSTANCE1ID
                                    ' the source zone. Input is cleared before the call, IO after
                                    ' it, and some globals are reset before the table is scanned
                                    ' again.
                                    TGame.EditObj.UDSClearInput()
                                    TGame.EditObj.UDSAddInput("FLAG", dist)
                                    TGame.EditObj.UDSAddInput("INSTANCE1ID", zoneId.ToString, False)
                                    TGame.EventRelatedObj.ExecHardcodedDecision_MergeZone(1)
                                    TGame.EventRelatedObj.IO_AddClear()
                                    ResetSomeInitialGlobals()
                                    maxOps += 1
                                    hasMerged = True
                                    Exit For

                                End If

                            End If

                        End If
                    End If
                End If
            Next local2Nr
            If maxOps > 3 Then
                Exit Do
            End If
        Loop


        ' Growth runs only when no split happened and at least two zones were scored, because a
        ' hex moves only between zones that are both in zoneList.
        If stopped = False AndAlso zoneList.Counter > 0 Then
            For local2Nr = 0 To zoneList.Counter
                ' usedHexes starts fresh for each zone. A hex taken in this sweep is marked, so it
                ' never acts as a source in the same sweep and growth cannot chain outward from
                ' it.
                Dim usedHexes(data.MapObj(0).MapWidth, data.MapObj(0).MapHeight) As Boolean
                zoneId = zoneList.Id(local2Nr)
                zoneKey = data.StringListObj(slotZones).GetData(0, zoneId, 7)
                ai.AddLog("Attempting increasing territory for " & zoneKey)

                targetlocid = Val(data.StringListObj(slotZones).GetData(0, zoneId, 6)) 'locationId
                relation = Val(data.StringListObj(slotZones).GetData(0, zoneId, 8))

                If relation = RegimeId And targetlocid > 0 Then
                    locNr = ai.game.HandyFunctionsObj.GetLocationByID(targetlocid)
                End If
                For supp2Nr = 0 To data.MapObj(0).MapWidth
                    For supp2Weight = 0 To data.MapObj(0).MapHeight
                        If Not usedHexes(supp2Nr, supp2Weight) Then
                            Dim neighbourZoneId As Int32 = data.MapObj(0).HexObj(supp2Nr, supp2Weight).GetHexLibVarValue(zoneLibvar)
                            ' Sources are land hexes of this zone held by the regime whose turn it
                            ' is. Neighbours must also be held land, and must lie in another zone
                            ' on this HQ's list.
                            If neighbourZoneId = zoneList.Id(local2Nr) And neighbourZoneId > 0 AndAlso data.MapObj(0).HexObj(supp2Nr, supp2Weight).Regime = data.Turn AndAlso Not TGame.HandyFunctionsObj.IsHexSea(supp2Nr, supp2Weight, 0) Then
                                For suppos = 1 To 6
                                    neighbour = TGame.HandyFunctionsObj.HexNeighbour(supp2Nr, supp2Weight, 0, suppos)
                                    If neighbour.onmap Then
                                        zoneDist = data.MapObj(0).HexObj(neighbour.x, neighbour.y).GetHexLibVarValue(zoneLibvar)
                                        If zoneDist <> zoneList.Id(local2Nr) AndAlso Not TGame.HandyFunctionsObj.IsHexSea(neighbour.x, neighbour.y, 0) AndAlso data.MapObj(0).HexObj(neighbour.x, neighbour.y).Regime = data.Turn AndAlso zoneDist > 0 Then
                                            pos = zoneList.FindNr(zoneDist, -1, -1, -1, -1, -1)

                                            If pos > -1 Then
                                                locXS = zoneList.Data1(pos)
                                                locYS = zoneList.Data2(pos)
                                                isNat = TGame.HandyFunctionsObj.Distance(neighbour.x, neighbour.y, 0, data.LocObj(locNr).X, data.LocObj(locNr).Y, 0, 99)
                                                zoneDist = TGame.HandyFunctionsObj.Distance(neighbour.x, neighbour.y, 0, locXS, locYS, 0, 99)
                                                ' A neighbour moves only when the other seat is
                                                ' clearly farther. At 6 hexes from this seat the
                                                ' limit is Ceiling(6*1.33) + 1 = 9, so the hex moves
                                                ' if the other seat is 10 or more away.
                                                If zoneDist > Math.Ceiling(isNat * 1.33) + 1 Then
                                                    TGame.HandyFunctionsObj.UnitCausesHexOwnershipChange(data.Turn, neighbour.x, neighbour.y, supp2Nr, supp2Weight, True, False)
                                                    usedHexes(neighbour.x, neighbour.y) = True
                                                    ai.AddLog(" - Added " & neighbour.x.ToString & "," & neighbour.y.ToString & " to Zone.")
                                                End If

                                            End If
                                        End If

                                    End If
                                Next suppos
                                usedHexes(supp2Nr, supp2Weight) = True
                            End If

                        End If

                    Next supp2Weight
                Next supp2Nr
            Next local2Nr
        End If
        ' The collected log is saved under the per-HQ key and then cleared, so the next HQ's run
        ' starts with an empty log.
        ai.WriteLog(logKey)
        ai.ClearLog()
    End Sub
End Class
