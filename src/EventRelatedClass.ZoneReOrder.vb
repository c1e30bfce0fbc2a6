' Rebuilds the zone id of every map hex and keeps the zone table, spy data, trade list, zone
' adjacency list, army symbols and locations consistent with the result. The routine first builds
' masks: hexes that may hold a zone, current zone ids, and wall hexes around zone centers. It then
' seeds zones from their center locations and stored start hexes and spreads them over same-regime
' hexes inside the mask. Next it opens new zones for populated hexes still left unzoned, drops
' zones that ended up with no hexes, and names any unnamed zones. Last, it writes the ids back to
' the hexes, rebuilds the neighbour pairs, retargets army symbols and prunes unused locations.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' When firstCall is True, hex names are created without being deleted first. The double-mask
    ''' expansion and the army-symbol retargeting near the end are also skipped.
    ''' </summary>
    Public Sub ZoneReOrder(Optional ByVal firstCall As Boolean = False)
        'NOTE: here we basically add new zones for forts (no fort should be inside a zone)
        'and recalculate the zones as whole, with forts sucking others into it (maximum distance for sucking in hexes)

        Dim realNavActive As Integer = 0
        ' realNavActive acts as a 0/1 flag. When it is set, sea hexes are left out of the zoning
        ' mask and keep their previous zone id at the end. It also lets tension-1 regimes seed
        ' zones from army symbols.
        If Helper_NavyEnabled() Then
            realNavActive = 1
        End If
        'For firstCall = true, we dont remove all zones first, preparing for a reset...we just recalculate it
        'If we remove it, already the recalculation due to new technologies results in weird behaviour of forts (new colonists dont have a zone, until a fort is built...)
        If firstCall Then
            HexNameCreation(firstCall)
        ElseIf game.Data.Turn > -1 AndAlso game.Data.RegimeObj(game.Data.Turn).AI = False Then
            'no need to delete it for AI
            HexNameDeleting()
            HexNameCreation(firstCall)
        End If

        Dim mapWidth As Integer = game.Data.MapObj(0).MapWidth
        Dim mapHeight As Integer = game.Data.MapObj(0).MapHeight

        ' The AI helper is pointed at map 0 and its neighbour tables are filled before any
        ' AIMatrix below is built from game.DC2AIObj.
        game.DC2AIObj.map = game.Data.MapObj(0)
        game.DC2AIObj.SetTempHexNeighbours()

        Dim tempText As String

        ' Each string list index is resolved once up front. sThreatDefense and sThreatDefenseData
        ' resolve the same list id 157, so clearing sThreatDefenseData later empties that list.
        Dim sTrainedTroops As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Random", 84, 0, 0))
        Dim sResourcesLocal As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Random", 86, 0, 0))
        Dim sSpysLocal As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Random", 91, 0, 0))
        Dim sTroopTracking As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Random", 100, 0, 0))
        Dim sTroopTracking2 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Random", 100, 0, 0))
        Dim sHexZone As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 123, 0, 0))
        Dim sThreatDefense As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 157, 0, 0))
        Dim sThreatDefensePermanent As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 160, 0, 0))
        Dim sThreatDefenseData As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 157, 0, 0))
        Dim sArmiesFinal As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 143, 0, 0))
        Dim sArmiesSymbols As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 148, 0, 0))
        Dim sArmyZones As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 144, 0, 0))
        Dim sFolkHealthHex As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 288, 0, 0))
        Dim sRandom133 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Random", 133, 0, 0))
        Dim sRandom134 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Random", 134, 0, 0))
        Dim sRandom132 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Random", 132, 0, 0))
        Dim sRandom103 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Random", 103, 0, 0))
        Dim sRandom104 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Random", 104, 0, 0))
        Dim sData156 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 156, 0, 0))
        Dim sData327 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 327, 0, 0))
        Dim sData169 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 169, 0, 0))
        Dim sData168 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 168, 0, 0))
        Dim sData156Second As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 156, 0, 0))
        Dim sData306 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 306, 0, 0))
        Dim sData310 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 310, 0, 0))
        Dim sData311 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 311, 0, 0))
        Dim sData312 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 312, 0, 0))
        Dim sHexNames As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 382, 0, 0))
        Dim sTradeZones As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 253, 0, 0))
        '-------------------------------------get tension----------------------------------
        Dim Tension(game.Data.RegimeCounter + 1) As Integer
        Dim rr As Integer
        Dim locInt As Integer
        Dim TempRegime As Integer
        ' Loops here run to Length inclusive, so Length is treated as the last row index and -1
        ' means the list is empty.
        For rr = 0 To game.Data.StringListObj(sArmiesFinal).Length
            TempRegime = CInt(Val(game.Data.StringListObj(sArmiesFinal).Data(rr, 0)))
            locInt = CInt(Val(game.Data.StringListObj(sArmiesFinal).Data(rr, 1)))
            Dim tempR As Integer = game.HandyFunctionsObj.GetRegimeByID(TempRegime)
            If tempR > -1 Then
                Tension(tempR) = locInt
            End If
        Next rr

        '------------------------getting the zones done-------------------
        Dim NewZonesMask As New AIMatrix(game.DC2AIObj)
        Dim hChoose As New AIMatrix(game.DC2AIObj)
        Dim OldZonesMap As New AIMatrix(game.DC2AIObj)
        Dim GetThemZones As Integer = game.Data.FindLibVar("Zones", "SE_Data")
        Dim GetThemNonZones As Integer = game.Data.FindLibVar("nonZone", "SE_Data")
        Dim oldZoneMaskID As Integer = game.Data.FindLibVar("OwnZoneFlag", "SE_Data")

        ' Every simple zone row (column 1 = 1) that names a center location in column 6 marks that
        ' location's hex in walls. A center id whose location no longer exists is reset to "0" in
        ' the table.
        Dim walls As AIMatrix = New AIMatrix(game.DC2AIObj)
        For k3 As Integer = 0 To game.Data.StringListObj(sHexZone).Length
            If CInt(Val(game.Data.StringListObj(sHexZone).Data(k3, 1))) = 1 Then
                'a regular zone-hex
                If CInt(Val(game.Data.StringListObj(sHexZone).Data(k3, 6))) > 0 Then
                    Dim myLocationID As Integer = CInt(Val(game.Data.StringListObj(sHexZone).Data(k3, 6)))
                    Dim myLoc As Integer = game.HandyFunctionsObj.GetLocationByID(myLocationID)
                    If myLoc > -1 Then
                        Dim myX As Integer = game.Data.LocObj(myLoc).X
                        Dim Y As Integer = game.Data.LocObj(myLoc).Y
                        walls.Value(myX, Y) = 1
                    Else
                        game.Data.StringListObj(sHexZone).Data(k3, 6) = "0"
                    End If
                End If
            End If
        Next
        ' Later tests only look at whether a wall value is at most 1. Hexes with a larger value
        ' are never used as location seeds or as start hexes of new zones.
        walls.ExpandAndAddValueForAnyRegime(5, True, 9999, False)
        Dim loccheck As New SimpleList
        Dim KID As Integer
        Dim LocationRow As Integer
        Dim HexRegime As Integer
        Dim TempNR As Integer
        Dim i As Integer
        Dim k As Integer
        For i = 0 To game.Data.MapObj(0).MapWidth
            For k = 0 To game.Data.MapObj(0).MapHeight
                ' When the nonZone variable is missing, every hex counts as 0 here, so every land
                ' hex goes into the mask.
                If GetThemNonZones > -1 Then
                    HexRegime = game.Data.MapObj(0).HexObj(i, k).GetHexLibVarValue(GetThemNonZones)
                Else
                    HexRegime = 0
                End If
                KID = game.Data.MapObj(0).HexObj(i, k).GetHexLibVarValue(GetThemZones)
                NewZonesMask.Value(i, k) = KID
                TempNR = -1
                If KID > 0 Then
                    ' TempNR becomes the center location id of the hex's current zone, found by
                    ' zone id in column 0 and read from column 6. It stays -1 for hexes without a
                    ' zone.
                    TempNR = CInt(Val(game.Data.StringListObj(sHexZone).GetData(0, KID, 6)))
                End If

                '------old no hex, no landscape
                Dim HexLevel1 As Integer = game.Data.MapObj(0).HexObj(i, k).GetHexLibVarValue(oldZoneMaskID)
                ' The mask holds hexes whose nonZone value is below 1. With the navy active, sea
                ' hexes are then removed from it again.
                If HexRegime < 1 Then
                    OldZonesMap.Value(i, k) = 1
                End If
                If realNavActive > 0 And game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(i, k).LandscapeType).IsSea Then
                    OldZonesMap.Value(i, k) = 0
                End If
                ' HexRegime is reused here as the owner's regime index.
                HexRegime = game.Data.MapObj(0).HexObj(i, k).Regime
                If HexRegime >= 1 Then
                    LocationRow = game.Data.MapObj(0).HexObj(i, k).Location
                    ' A location seeds hChoose with its own id only if it is the center of the
                    ' zone the hex already belongs to. The owner index must be at least 2 and the
                    ' wall value at most 1. Each seeded id is recorded once in loccheck.
                    If LocationRow > -1 And HexRegime > 0 And walls.Value(i, k) <= 1 And HexRegime >= 2 Then
                        If game.Data.LocObj(LocationRow).ID = TempNR Then
                            KID = game.Data.LocObj(LocationRow).ID
                            hChoose.Value(i, k) = KID
                            loccheck.Add(KID, 1, 0, 0, 0, 0, 0, True, False)
                        End If
                    ElseIf HexRegime < 1 Then
                        hChoose.Value(i, k) = 999999
                    End If
                    ' Any hex whose regime index is above RegimeCounter is reset to -1 (no owner).
                    If game.Data.RegimeCounter < game.Data.MapObj(0).HexObj(i, k).Regime Then
                        'attention some leftover error, first free hex should be -1
                        'this line can be deleted, as this error got solved...as long as 
                        'AddObject but not SetObject is used for adding Regimes
                        game.Data.MapObj(0).HexObj(i, k).Regime = -1
                    End If
                End If
            Next
        Next
        ' Outside the first call, the seeds are expanded twice: first limited by both the zoning
        ' mask and the current zone ids, then by the mask alone. The first call uses only the
        ' mask.
        If firstCall = False Then
            hChoose.ExpandValueForSameRegimeWithinDoubleMask(OldZonesMap, NewZonesMask, 999999)
            hChoose.ExpandValueForSameRegimeWithinMask(OldZonesMap, 999999)
        Else
            hChoose.ExpandValueForSameRegimeWithinMask(OldZonesMap, 999999)
        End If


        '-------------------------------------new hexes with old names---------------------------
        '0: hChoose maximum expanded without mask...empty hexes got filled up by the names of the zones

        '1. step: fill in old names: bottleneck for zone: always 1 hex 

        Dim zoneCap As New AIMatrix(game.DC2AIObj)
        ' Each seeded location id is turned back into its zone id by finding the zone row whose
        ' column 6 equals it. Every hChoose hex holding that location id then gets the zone id.
        ' Example: if zone 7 has center location 42, all hChoose hexes with value 42 become 7. A
        ' zone id of 0 is skipped.
        For k = 0 To loccheck.Counter
            KID = loccheck.Id(k)
            LocationRow = CInt(Val(game.Data.StringListObj(sHexZone).GetData(6, KID, 0)))
            If LocationRow > 0 Then
                zoneCap.SetAllValuesToWithMask(LocationRow, hChoose, KID)
            End If
        Next

        '2. step: all hexes with an adjacent existent zone-hex get this name
        Dim loccheck2 As New SimpleList
        Dim stopLoop As Boolean = True
        Dim x As Integer
        Dim freeFolk As Integer
        Dim perk As Integer
        Dim counting2 As Integer
        ' Each pass seeds at most one zone that has no hexes yet and then grows it. The loop ends
        ' after a pass that seeds nothing.
        While stopLoop = True
            stopLoop = False

            ' loccheck2 is rebuilt on every pass, holding one entry per zone id with a weight from
            ' the hex count seen in zoneCap.
            loccheck2 = New SimpleList
            For i = 0 To game.Data.MapObj(0).MapWidth
                For k = 0 To game.Data.MapObj(0).MapHeight
                    If zoneCap.Value(i, k) > 0 Then
                        loccheck2.AddWeight(zoneCap.Value(i, k), 1, 0, 0, 0, 0, 0, True, False, False)
                    End If
                Next
            Next
            freeFolk = game.Data.FindLibVar("freeFolk", "SE_Data")
            perk = game.Data.FindLibVar("perk", "SE_Data")
            Dim newZoneID As Integer = -1
            For k3 As Integer = 0 To game.Data.StringListObj(sHexZone).Length
                If CInt(Val(game.Data.StringListObj(sHexZone).Data(k3, 1))) = 1 Then
                    '1= simple zone..2 = city...each zone must have at least one simple zone (which is in the zones list) - this is the start point for the other hexes
                    'this start hex is 1, 2 is saved to autoconvert it...
                    LocationRow = loccheck2.FindWeight(CInt(Val(game.Data.StringListObj(sHexZone).Data(k3, 0))), -1, -1, -1, -1, -1)
                    If LocationRow < 1 Then
                        Dim loccheck3 As New SimpleList
                        i = CInt(Val(game.Data.StringListObj(sHexZone).Data(k3, 10)))
                        k = CInt(Val(game.Data.StringListObj(sHexZone).Data(k3, 11)))
                        ' A start hex that has no owner, or whose owner's tension is at most 1, is
                        ' not re-seeded.
                        If game.Data.MapObj(0).HexObj(i, k).Regime > -1 AndAlso Tension(game.Data.MapObj(0).HexObj(i, k).Regime) > 1 Then
                            'only add new hexes to an existing zone, if the tension is above 1 (AI with less than 1 tension does not build it)
                            If zoneCap.Value(i, k) < 1 Then
                                ' The score is the hex's freeFolk value plus 50 if it has any perk
                                ' value.
                                Dim folkval As Integer = game.Data.MapObj(0).HexObj(i, k).GetHexLibVarValue(freeFolk)
                                Dim perkval As Integer = game.Data.MapObj(0).HexObj(i, k).GetHexLibVarValue(perk)
                                TempNR = 0
                                TempNR += folkval
                                If perkval > 0 Then
                                    TempNR += 50
                                End If
                                If TempNR > 0 Then

                                    ' Because i and k were just read from the same columns 10 and
                                    ' 11, this adds 250000 here. Example: folk 30 with a perk
                                    ' gives 80, and 250080 after the bonus.
                                    If i = CInt(Val(game.Data.StringListObj(sHexZone).Data(k3, 10))) And k = CInt(Val(game.Data.StringListObj(sHexZone).Data(k3, 11))) Then
                                        TempNR += 250000
                                    End If
                                    loccheck3.Add((i * 1000 + k), TempNR, i, k, 0, 0, 0, True, False)
                                Else
                                    ' A hex with no folk and no perk qualifies only if it holds
                                    ' the zone's own center location, and then it scores 350000.
                                    TempNR = CInt(Val(game.Data.StringListObj(sHexZone).Data(k3, 6)))
                                    LocationRow = game.Data.MapObj(0).HexObj(i, k).Location
                                    If LocationRow > -1 Then
                                        If game.Data.LocObj(LocationRow).ID = TempNR Then
                                            TempNR = 350000
                                            loccheck3.Add((i * 1000 + k), TempNR, i, k, 0, 0, 0, True, False)
                                        End If
                                    End If
                                End If

                            End If
                            ' loccheck3 holds at most this one candidate. The chosen hex is
                            ' written back as the zone's start hex and gets the zone id in
                            ' zoneCap. Exit For stops the scan, so only one zone is seeded per
                            ' pass.
                            If loccheck3.Counter > -1 Then
                                loccheck3.ReverseSort()
                                i = loccheck3.Data1(0)
                                k = loccheck3.Data2(0)
                                game.Data.StringListObj(sHexZone).Data(k3, 10) = i.ToString
                                game.Data.StringListObj(sHexZone).Data(k3, 11) = k.ToString
                                zoneCap.Value(i, k) = CInt(Val(game.Data.StringListObj(sHexZone).Data(k3, 0)))
                                stopLoop = True
                                newZoneID = zoneCap.Value(i, k)
                                Exit For
                            End If
                        End If
                    End If
                End If

            Next
            If newZoneID > -1 Then
                ' The new seed is expanded first on its own with the value 9, then all zones are
                ' expanded once with 1, both within the mask.
                zoneCap.ExpandSpecificValueForSameRegimeWithinMask(newZoneID, 9, OldZonesMap)
                zoneCap.ExpandValueForSameRegimeWithinMask(OldZonesMap, 1)
            End If
        End While
        ' After every empty zone has had its chance, the remaining growth runs with 999 inside the
        ' mask.
        zoneCap.ExpandValueForSameRegimeWithinMask(OldZonesMap, 999)
        '-----------------------------------------next zones already named -------------------------
        'old zones such as city or fort must be kept until they are destroyed
        stopLoop = True
        Dim maxZoneNR As Integer
        While stopLoop = True
            stopLoop = False
            Dim loccheck4 As New SimpleList
            maxZoneNR = -1
            For i = 0 To game.Data.MapObj(0).MapWidth
                For k = 0 To game.Data.MapObj(0).MapHeight
                    ' For unzoned land hexes owned by a regime with tension exactly 1, only an
                    ' army symbol row whose column 1 is in 570..599 and whose columns 3 and 4
                    ' match the hex adds a candidate. Such a candidate gets weight 999999 and has
                    ' Data5 set to 1. KID is reused as the row counter here.
                    If realNavActive > 0 AndAlso (zoneCap.Value(i, k) < 1 And Not game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(i, k).LandscapeType).IsSea) AndAlso game.Data.MapObj(0).HexObj(i, k).Regime > -1 AndAlso Tension(game.Data.MapObj(0).HexObj(i, k).Regime) = 1 Then
                        TempNR = 0
                        'tension is 1
                        For KID = 0 To game.Data.StringListObj(sArmiesSymbols).Length
                            x = CInt(Val(game.Data.StringListObj(sArmiesSymbols).Data(KID, 1)))
                            If x >= 570 And x <= 599 Then
                                Dim xData As Integer = CInt(Val(game.Data.StringListObj(sArmiesSymbols).Data(KID, 3)))
                                Dim yData As Integer = CInt(Val(game.Data.StringListObj(sArmiesSymbols).Data(KID, 4)))
                                If xData = i And yData = k Then
                                    If game.Data.MapObj(0).HexObj(i, k).Regime > -1 Then
                                        loccheck4.Add((i * 1000 + k), 999999, i, k, 0, 0, 1, True, False)
                                    End If
                                End If
                            End If
                        Next
                    End If
                    ' For regimes with tension above 1, an unzoned land hex with wall value at
                    ' most 1 becomes a candidate when its folk plus perk score is positive.
                    ' Example: no folk and a perk gives 50.
                    If walls.Value(i, k) <= 1 AndAlso game.Data.MapObj(0).HexObj(i, k).Regime > -1 AndAlso Tension(game.Data.MapObj(0).HexObj(i, k).Regime) > 1 AndAlso (zoneCap.Value(i, k) < 1 And Not game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(i, k).LandscapeType).IsSea) Then
                        Dim folkval As Integer = game.Data.MapObj(0).HexObj(i, k).GetHexLibVarValue(freeFolk)
                        Dim perkval As Integer = game.Data.MapObj(0).HexObj(i, k).GetHexLibVarValue(perk)
                        TempNR = 0
                        TempNR += folkval
                        If perkval > 0 Then
                            TempNR += 50
                        End If

                        If TempNR > 0 AndAlso game.Data.MapObj(0).HexObj(i, k).Regime > -1 Then
                            loccheck4.Add((i * 1000 + k), TempNR, i, k, 0, 0, 0, True, False)
                        End If
                    End If
                Next
            Next
            ' The highest-scoring candidate wins. The new zone id is the highest id in column 0
            ' plus one; for example, a highest id of 12 gives 13.
            If loccheck4.Counter > -1 Then
                loccheck4.ReverseSort()
                i = loccheck4.Data1(0)
                k = loccheck4.Data2(0)
                stopLoop = True
                counting2 = game.Data.StringListObj(sHexZone).GetHighestValue(0, False)
                counting2 += 1
                ' The name comes from the hex's HexName entry only if that sHexNames row has a
                ' positive column 2 and no zone already uses the name in column 7. Otherwise a
                ' generated linguistic name is used.
                Dim GetTemp As Integer = game.Data.FindLibVar("HexName", "SE_Data")
                Dim CheckHexName As Integer = game.Data.MapObj(0).HexObj(i, k).GetHexLibVarValue(GetTemp)
                Dim hexName As String = ""
                Dim SLnr As Integer = 0
                If CheckHexName > 0 Then
                    SLnr = CInt(Val(game.Data.StringListObj(sHexNames).GetData(0, CheckHexName, 2)))
                    hexName = game.Data.StringListObj(sHexNames).GetData(0, CheckHexName, 1)
                End If
                tempText = ""
                If SLnr > 0 And hexName.Length > 0 Then
                    tempText = hexName
                    locInt = game.Data.StringListObj(sHexZone).FindRow(7, tempText)
                    If locInt > -1 Then
                        tempText = ""
                    End If
                End If
                If tempText = "" Or Trim(tempText) = "" Then
                    tempText = Helper_GetLinguisticsName("SE_Linguistic", 31, 0, 0, 123, 7, 0)
                End If
                ' Candidates from army symbols (Data5 = 1) use the hex's existing location id and
                ' name. If there is no location, one is added at the hex and the id of the last
                ' location entry is used. Their permanent threat row for "city" is set to 1 unless
                ' it is already positive.
                If loccheck4.Data5(0) = 1 Then
                    'this is a city or fort
                    If game.Data.MapObj(0).HexObj(i, k).Location > -1 Then
                        TempNR = game.Data.LocObj(game.Data.MapObj(0).HexObj(i, k).Location).ID
                        tempText = game.Data.LocObj(game.Data.MapObj(0).HexObj(i, k).Location).Name
                    Else
                        game.Data.AddLoc(i, k, 0)
                        TempNR = game.Data.LocObj(game.Data.LocCounter).ID
                    End If
                    ' Zone row layout as used in this routine: column 0 id, 1 type, 3 hex count, 6
                    ' center location id, 7 name, 8 owner regime id, 10 and 11 start hex.
                    game.Data.StringListObj(sHexZone).AddRowWithData(counting2.ToString, "1", "3", "1", "0", "0", TempNR.ToString, tempText, game.Data.RegimeObj(game.Data.MapObj(0).HexObj(i, k).Regime).id.ToString, "-1", i.ToString, k.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                    TempNR = CInt(Val(game.Data.StringListObj(sThreatDefensePermanent).GetData2(0, counting2, 1, "city", 2)))
                    If TempNR < 1 Then
                        game.Data.StringListObj(sThreatDefensePermanent).SetData2(0, counting2, 1, "city", 2, 1, True)
                    End If

                Else
                    ' A zone opened from population has no center location, so column 6 is -1.
                    game.Data.StringListObj(sHexZone).AddRowWithData(counting2.ToString, "1", "3", "1", "0", "0", "-1", tempText, game.Data.RegimeObj(game.Data.MapObj(0).HexObj(i, k).Regime).id.ToString, "-1", i.ToString, k.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                End If
                ' The new zone's start hex is marked, then grown with 9 and all zones with 1.
                ' Because the hex is no longer below 1, the next pass cannot pick it again.
                zoneCap.Value(i, k) = counting2
                maxZoneNR = zoneCap.Value(i, k)
            End If

            If stopLoop Then
                zoneCap.ExpandSpecificValueForSameRegimeWithinMask(maxZoneNR, 9, OldZonesMap)
                zoneCap.ExpandValueForSameRegimeWithinMask(OldZonesMap, 1)
            End If
        End While
        ' The final growth runs with 999999 inside the mask.
        zoneCap.ExpandValueForSameRegimeWithinMask(OldZonesMap, 999999)
        ' Sea hexes were excluded from the mask, so with the navy active they get back the zone id
        ' they had before this routine.
        If realNavActive > 0 Then
            For i = 0 To game.Data.MapObj(0).MapWidth
                For k = 0 To game.Data.MapObj(0).MapHeight
                    If NewZonesMask.Value(i, k) > 0 And game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(i, k).LandscapeType).IsSea Then
                        zoneCap.Value(i, k) = NewZonesMask.Value(i, k)
                    End If
                Next
            Next
        End If
        ' nextaslist counts how many hexes each zone id holds in the finished map.
        Dim nextaslist As New SimpleList
        For i = 0 To game.Data.MapObj(0).MapWidth
            For k = 0 To game.Data.MapObj(0).MapHeight
                If zoneCap.Value(i, k) > 0 Then
                    nextaslist.AddWeight(zoneCap.Value(i, k), 1, 0, 0, 0, 0, 0, True, False, False)
                End If
            Next
        Next
        ' Rows are walked backwards so that RemoveRow does not shift rows not yet visited.
        For k3 As Integer = game.Data.StringListObj(sHexZone).Length To 0 Step -1
            If CInt(Val(game.Data.StringListObj(sHexZone).Data(k3, 1))) = 1 Then
                Dim candindex As Integer
                KID = CInt(Val(game.Data.StringListObj(sHexZone).Data(k3, 0)))
                candindex = nextaslist.FindNr(KID, -1, -1, -1, -1, -1)
                ' A simple zone left with no hexes is removed. zoneKey is the zone now covering
                ' its old start hex and is 0 if that hex is unzoned.
                If candindex < 0 Then
                    Dim k4 As Integer = CInt(Val(game.Data.StringListObj(sHexZone).Data(k3, 10)))
                    Dim k5 As Integer = CInt(Val(game.Data.StringListObj(sHexZone).Data(k3, 11)))
                    Dim zoneKey As Integer
                    zoneKey = zoneCap.Value(k4, k5)
                    Dim regimeID As Integer
                    If game.Data.MapObj(0).HexObj(k4, k5).Regime > -1 Then regimeID = game.Data.RegimeObj(game.Data.MapObj(0).HexObj(k4, k5).Regime).id
                    If zoneKey > 0 Then
                        ' Each regime's positive "spies" value for the removed zone is copied to
                        ' the zone that took over its start hex.
                        For a1 As Integer = 1 To game.Data.RegimeCounter
                            Dim folkval As Integer = CInt(Val(game.Data.StringListObj(sFolkHealthHex).GetData3(0, game.Data.RegimeObj(a1).id, 1, KID, 2, "spies", 3)))
                            If folkval > 0 Then
                                game.Data.StringListObj(sFolkHealthHex).SetData3(0, game.Data.RegimeObj(a1).id, 1, zoneKey, 2, "spies", 3, folkval, True)
                            End If
                        Next a1
                    End If
                    Dim firstIndexInTrade As Integer
                    firstIndexInTrade = game.Data.StringListObj(sTradeZones).FindRow(0, KID)
                    Dim secondIndexInTrade As Integer
                    secondIndexInTrade = game.Data.StringListObj(sTradeZones).FindRow(0, zoneKey)
                    ' If both zones have trade rows, TradeZoneRemoved receives their column 1
                    ' values. If only the removed zone has one, its trade row is deleted.
                    If firstIndexInTrade > -1 Then
                        If secondIndexInTrade > -1 Then
                            TradeZoneRemoved(CInt(Val(game.Data.StringListObj(sTradeZones).Data(firstIndexInTrade, 1))), CInt(Val(game.Data.StringListObj(sTradeZones).Data(secondIndexInTrade, 1))))
                        Else
                            Dim b2 As Integer = game.Data.StringListObj(sTradeZones).FindRow(0, KID)
                            game.Data.StringListObj(sTradeZones).RemoveRow(b2)
                        End If
                    End If
                    game.Data.StringListObj(sHexZone).RemoveRow(k3)
                Else
                    ' Surviving zones store their current hex count in column 3.
                    game.Data.StringListObj(sHexZone).Data(k3, 3) = nextaslist.Weight(candindex).ToString
                End If


            End If
        Next k3
        ' Any simple zone still without a name is named here, using the same order: the hex name,
        ' then a generated name, then a fixed fallback.
        For i = 0 To game.Data.StringListObj(sHexZone).Length
            If CInt(Val(game.Data.StringListObj(sHexZone).Data(i, 1))) = 1 Then
                tempText = game.Data.StringListObj(sHexZone).Data(i, 7)
                If tempText = "" Or Trim(tempText) = "" Then
                    Dim TempI As Integer = CInt(Val(game.Data.StringListObj(sHexZone).Data(i, 10)))
                    Dim TempK As Integer = CInt(Val(game.Data.StringListObj(sHexZone).Data(i, 11)))
                    Dim GetTemp As Integer = game.Data.FindLibVar("HexName", "SE_Data")
                    Dim CheckHexName As Integer = game.Data.MapObj(0).HexObj(TempI, TempK).GetHexLibVarValue(GetTemp)
                    Dim hexName As String = ""
                    Dim SLnr As Integer = 0
                    If CheckHexName > 0 Then
                        SLnr = CInt(Val(game.Data.StringListObj(sHexNames).GetData(0, CheckHexName, 2)))
                        hexName = game.Data.StringListObj(sHexNames).GetData(0, CheckHexName, 1)
                    End If
                    tempText = ""
                    If SLnr > 0 And hexName.Length > 0 Then
                        tempText = hexName
                        locInt = game.Data.StringListObj(sHexZone).FindRow(7, tempText)
                        If locInt > -1 Then
                            tempText = ""
                        End If
                    End If
                    If tempText = "" Then
                        tempText = Helper_GetLinguisticsName("SE_Linguistic", 31, 0, 0, 123, 7, 0)
                    End If
                    If tempText = "" Then
                        'totally unoriginal name
                        tempText = "Unnamed Zone"
                    End If
                    game.Data.StringListObj(sHexZone).Data(i, 7) = tempText
                End If
            End If
        Next
        Dim zoneValueID As Integer
        zoneValueID = game.Data.FindLibVar("zones", "SE_Data")
        ' The finished zone ids are stored in each hex's "zones" variable. This uses the map size
        ' read at the start.
        For i = 0 To mapWidth
            For k = 0 To mapHeight
                game.Data.MapObj(0).HexObj(i, k).SetHexLibVarValue(zoneValueID, zoneCap.Value(i, k))
            Next
        Next

        ' The adjacency list is emptied completely before it is rebuilt.
        While game.Data.StringListObj(sThreatDefenseData).Length > -1
            game.Data.StringListObj(sThreatDefenseData).RemoveRow(0)
        End While
        ' The highest zone id among all zone rows of any type sets the size of the per-zone
        ' arrays. Only indexes 1 and above are created, and later access is limited to ids above
        ' 0.
        Dim counterList As New SimpleList
        For kx1 As Integer = 0 To game.Data.StringListObj(sHexZone).Length
            counterList.Add(CInt(Val(game.Data.StringListObj(sHexZone).Data(kx1, 0))), 1, 0, 0, 0, 0, 0, True, False)
        Next
        i = 0
        For k = 0 To counterList.Counter
            If counterList.Id(k) > i Then
                i = counterList.Id(k)
            End If
        Next
        Dim zone(i) As SimpleList
        Dim zone2(i) As Integer
        For k = 1 To i
            zone2(k) = 0
            zone(k) = New SimpleList
        Next
        Dim upperZone As Integer = zone2.GetUpperBound(0)
        For i1 = 0 To mapWidth
            For k1 = 0 To mapHeight
                ' For each zoned hex, zone ids of its six on-map neighbours that differ from its
                ' own are collected once per zone. Ids above the array bound are ignored.
                If zoneCap.Value(i1, k1) > 0 And zoneCap.Value(i1, k1) <= upperZone Then
                    zone2(zoneCap.Value(i1, k1)) += 1
                    For k2 As Integer = 1 To 6
                        Dim theCoo As Coordinate = game.HandyFunctionsObj.HexNeighbour(i1, k1, 0, k2)
                        If theCoo.onmap = True Then
                            KID = zoneCap.Value(theCoo.x, theCoo.y)
                            If KID > 0 AndAlso KID <> zoneCap.Value(i1, k1) Then
                                zone(zoneCap.Value(i1, k1)).Add(KID, 1, 0, 0, 0, 0, 0, True, False)
                            End If
                        End If
                    Next
                End If
            Next
        Next

        Dim newRow As Integer
        For k = 0 To counterList.Counter
            KID = counterList.Id(k)
            If KID > 0 Then
                For x = 0 To zone(KID).Counter
                    LocationRow = zone(KID).Id(x)
                    ' Each adjacent pair is stored once, with the higher id in column 0 and the
                    ' lower in column 1. For example, neighbours 5 and 3 give the row "5","3", and
                    ' FindValue blocks repeats.
                    If KID > LocationRow And KID > 0 And LocationRow > 0 Then
                        If game.Data.StringListObj(sThreatDefenseData).FindValue(0, KID, 1, LocationRow) = False Then
                            ' After AddRow, Length is the index of the new last row, which
                            ' receives the pair.
                            game.Data.StringListObj(sThreatDefenseData).AddRow(game.Data.StringListObj(sThreatDefenseData).Length)
                            newRow = game.Data.StringListObj(sThreatDefenseData).Length
                            game.Data.StringListObj(sThreatDefenseData).Data(newRow, 0) = KID.ToString
                            game.Data.StringListObj(sThreatDefenseData).Data(newRow, 1) = LocationRow.ToString
                        End If
                    End If
                Next
            End If
        Next

        Dim tempNR2 As Integer

        ' Army symbols are retargeted only after the first call and only once Round is above 0.
        ' Column 0 holds a symbol's zone and column 14 its target zone.
        If firstCall = False Then
            If game.Data.Round > 0 Then
                For i = 0 To game.Data.StringListObj(sArmiesSymbols).Length
                    Dim xx As Integer = CInt(Val(game.Data.StringListObj(sArmiesSymbols).Data(i, 3)))
                    Dim yy As Integer = CInt(Val(game.Data.StringListObj(sArmiesSymbols).Data(i, 4)))
                    Dim myID As Integer = CInt(Val(game.Data.StringListObj(sArmiesSymbols).Data(i, 0)))
                    Dim targetZone As Integer = CInt(Val(game.Data.StringListObj(sArmiesSymbols).Data(i, 14)))
                    TempNR = zoneCap.Value(xx, yy)
                    ' Each symbol first takes the zone of its hex and has its target cleared. The
                    ' branches below may then restore either value.
                    game.Data.StringListObj(sArmiesSymbols).Data(i, 0) = TempNR.ToString
                    game.Data.StringListObj(sArmiesSymbols).Data(i, 14) = "0"
                    LocationRow = 0
                    ' LocationRow is reused as a flag: it is 1 when one of the zone slots
                    ' neighbouring the symbol's new zone has the old target id.
                    If TempNR > 0 AndAlso targetZone > 0 Then
                        counterList = helper_GetZoneNeighbourSlots(TempNR)
                        For k1 As Integer = 0 To counterList.Counter
                            If CInt(Val(game.Data.StringListObj(sHexZone).Data(counterList.Id(k1), 0))) = targetZone Then
                                LocationRow = 1
                            End If
                        Next
                    End If

                    Dim zoneCleanUp3 As Boolean = False
                    If game.Data.MapObj(0).HexObj(xx, yy).Regime > -1 Then
                        If game.Data.RegimeObj(game.Data.MapObj(0).HexObj(xx, yy).Regime).AI = True Then
                            zoneCleanUp3 = True
                        End If
                    End If
                    ' A symbol that left its old zone, has no target and is not on an AI-owned hex
                    ' may keep its old zone as both current zone and target. This happens when the
                    ' hex's owner has the regime id stored in column 8 of that old zone, unless
                    ' the symbol stands on the new zone's center location.
                    If myID <> TempNR And TempNR > 0 And targetZone < 1 And zoneCleanUp3 = False Then
                        Dim myTargetID As Integer = CInt(Val(game.Data.StringListObj(sHexZone).GetData(0, myID, 8)))
                        Dim targetZoneCenter As Integer = CInt(Val(game.Data.StringListObj(sHexZone).GetData(0, TempNR, 6)))
                        Dim cleanUp2 As Boolean = True
                        Dim locCenterX As Integer = -1
                        Dim locCenterY As Integer = -1
                        If targetZoneCenter > 0 AndAlso game.HandyFunctionsObj.GetLocationByID(targetZoneCenter) > -1 Then
                            locCenterX = game.Data.LocObj(game.HandyFunctionsObj.GetLocationByID(targetZoneCenter)).X
                            locCenterY = game.Data.LocObj(game.HandyFunctionsObj.GetLocationByID(targetZoneCenter)).Y
                            If xx = locCenterX And yy = locCenterY Then
                                cleanUp2 = False
                            End If
                        End If
                        'the ai has some target for this zone
                        'in addition there is no angriffsziel for the zone (which should be removed first)
                        If myTargetID > 0 And cleanUp2 AndAlso game.Data.MapObj(0).HexObj(xx, yy).Regime > -1 Then
                            If game.Data.RegimeObj(game.Data.MapObj(0).HexObj(xx, yy).Regime).id = myTargetID Then
                                'the hex is under his control, and it is attackable
                                game.Data.StringListObj(sArmiesSymbols).Data(i, 14) = myID.ToString
                                game.Data.StringListObj(sArmiesSymbols).Data(i, 0) = myID.ToString
                            End If
                        End If
                    ElseIf targetZone > 0 And targetZone = TempNR Then
                        'already in the target zone
                    ElseIf LocationRow = 1 Then
                        'basically the old number is already neightbrouing our target zone
                        'reset the angrifsziel, in this way then we can go on
                        game.Data.StringListObj(sArmiesSymbols).Data(i, 14) = targetZone.ToString
                        ' Because the new zone borders the target, the symbol keeps the target and
                        ' is also counted as being in it.
                        game.Data.StringListObj(sArmiesSymbols).Data(i, 0) = targetZone.ToString
                    End If
                Next
            End If
        End If
        'new according to changes done in new Update
        For i = game.Data.LocCounter To 0 Step -1

            TempNR = CInt(Val(game.Data.StringListObj(sArmiesSymbols).GetData2(3, game.Data.LocObj(i).X, 4, game.Data.LocObj(i).Y, 9)))
            tempNR2 = CInt(Val(game.Data.StringListObj(sHexZone).GetData(6, game.Data.LocObj(i).ID, 0)))
            If TempNR < 1 And tempNR2 < 1 Then
                game.Data.RemoveLoc(i)
            End If
        Next
        ' This is called only after the new zone ids are stored in the hexes and the zone table is
        ' final.
        Helper_FreeFolkToZoneKey(-1)

    End Sub
End Class
