Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Recomputes each zone's freeFolk total in the zone production list from the hex values. A
    ''' specificZoneId of -1 processes every zone in the zone list. Hexes with zero or negative
    ''' freeFolk add nothing to the sum.
    ''' </summary>
    Public Sub Helper_FreeFolkToZoneKey(ByVal specificZoneId As Integer)
        Dim zoneid, zoneexists As Integer
        Dim seDataLib As String = "SE_Data"
        Dim seRandom As String = "SE_Random"

        Dim sl1ID, sl1ID_zoneName, SL1_zoneproduction_id As Integer 'SL1 = key to several zone names
        Dim sl2start, sl2startZone1, sl2startZone2 As Integer
        Dim zoneproduction As Integer

        Dim x1, y1, x2, y2 As Integer

        Dim mapVarZones, mapVarFreeFolk As Integer


        Dim i, maximum_value As Integer
        Dim hex_x, hex_y, maxy, maxx As Integer

        maxx = game.Data.MapObj(0).MapWidth
        maxy = game.Data.MapObj(0).MapHeight


        game.DC2AIObj.map = game.Data.MapObj(0)
        game.DC2AIObj.SetTempHexNeighbours()

        'get all lists here. 
        sl1ID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(seDataLib, 123, 0, 0))
        sl2start = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(seDataLib, 157, 0, 0))
        SL1_zoneproduction_id = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(seDataLib, 160, 0, 0))

        Dim ac As New AIMatrix(game.DC2AIObj)

        'iterate over all zones in the first list OR the given zone
        mapVarZones = game.Data.FindLibVar("zones", seDataLib)
        mapVarFreeFolk = game.Data.FindLibVar("freeFolk", seDataLib)

        For i = 0 To game.Data.StringListObj(sl1ID).Length
            zoneid = Val(game.Data.StringListObj(sl1ID).Data(i, 0))
            zoneproduction = Val(game.Data.StringListObj(sl1ID).Data(i, 8)) 'what does this mean? always stays the same??

            If zoneid = specificZoneId Or specificZoneId = -1 Then
                'search the complete map: sum the freefolk value of each hex of this zone.
                maximum_value = 0
                For hex_x = 0 To game.Data.MapObj(0).MapWidth
                    For hex_y = 0 To game.Data.MapObj(0).MapHeight

                        zoneexists = game.Data.MapObj(0).HexObj(hex_x, hex_y).GetHexLibVarValue(mapVarZones)
                        If zoneexists = zoneid Then
                            zoneproduction = game.Data.MapObj(0).HexObj(hex_x, hex_y).GetHexLibVarValue(mapVarFreeFolk)
                            If zoneproduction > 0 Then
                                maximum_value += zoneproduction
                            End If
                        End If
                    Next
                Next

                game.Data.StringListObj(SL1_zoneproduction_id).SetData2(0, zoneid, 1, "freeFolk", 2, maximum_value, True)

            End If


        Next


    End Sub

    ''' <summary>
    ''' Pushes the list totals back onto the hexes. A zone with no free folk gets the list value in
    ''' one random eligible hex. Otherwise every positive hex is rescaled so the hexes follow the
    ''' list total. A specificZoneId of -1 processes every zone.
    ''' </summary>
    Public Sub Helper_ZoneKeyToFreeFolk(ByVal specificZoneId As Integer)
        Dim seDataLib As String = "SE_Data"
        Dim seRandom As String = "SE_Random"

        Dim sl1ID, sl1ID_zoneName, SL1_zoneproduction_id As Integer 'SL1 = key to several zone names
        Dim sl2start, sl2startZone1, sl2startZone2 As Integer
        Dim zoneid, zoneproduction, zoneexists, StrategicValue As Integer
        Dim x1, y1, x2, y2 As Integer

        Dim mapVarZones, mapVarFreeFolk, mapvarperk As Integer

        Dim maxy, maxx As Integer
        Dim i, zonefreefolk, zoneAlreadySetInStringList, maximum_value As Integer
        Dim hex_x, hex_y, zp1, zp2 As Integer
        Dim previous_freefolk As Single
        Dim set_sl, raise_zone_prod As Boolean
        Dim current_highest, random_size As Integer
        Dim zp_alllist As SimpleList

        maxx = game.Data.MapObj(0).MapWidth
        maxy = game.Data.MapObj(0).MapHeight


        game.DC2AIObj.map = game.Data.MapObj(0)
        game.DC2AIObj.SetTempHexNeighbours()


        'get all lists here. 
        sl1ID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(seDataLib, 123, 0, 0))
        sl2start = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(seDataLib, 157, 0, 0))
        SL1_zoneproduction_id = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(seDataLib, 160, 0, 0))

        Dim ac As New AIMatrix(game.DC2AIObj)

        'iterate over all zones in SL1 OR the one zone id
        mapVarZones = game.Data.FindLibVar("zones", seDataLib)
        mapVarFreeFolk = game.Data.FindLibVar("freeFolk", seDataLib)
        mapvarperk = game.Data.FindLibVar("perk", seDataLib)

        For i = 0 To game.Data.StringListObj(sl1ID).Length
            zoneid = Val(game.Data.StringListObj(sl1ID).Data(i, 0))
            zp1 = Val(game.Data.StringListObj(sl1ID).Data(i, 1))
            zp2 = Val(game.Data.StringListObj(sl1ID).Data(i, 8)) 'what does this mean? always stays the same??
            If zoneid = specificZoneId Or specificZoneId = -1 Then
                'search the complete map: sum the freefolk value of each hex of this zone.
                maximum_value = 0
                For hex_x = 0 To game.Data.MapObj(0).MapWidth
                    For hex_y = 0 To game.Data.MapObj(0).MapHeight

                        zoneexists = game.Data.MapObj(0).HexObj(hex_x, hex_y).GetHexLibVarValue(mapVarZones)
                        If zoneexists = zoneid Then
                            zonefreefolk = game.Data.MapObj(0).HexObj(hex_x, hex_y).GetHexLibVarValue(mapVarFreeFolk)
                            If zonefreefolk > 0 Then
                                ' A column 1 value of 2 zeroes every positive freeFolk hex of the
                                ' zone, so it adds nothing to the sum.
                                If zp1 = 2 Then
                                    'reset all freefolk values, this zone is depleted
                                    game.Data.MapObj(0).HexObj(hex_x, hex_y).SetHexLibVarValue(mapVarFreeFolk, 0)
                                    zonefreefolk = 0
                                End If
                                maximum_value += zonefreefolk
                            End If
                        End If
                    Next
                Next

                zoneAlreadySetInStringList = Val(game.Data.StringListObj(SL1_zoneproduction_id).GetData2(0, zoneid, 1, "freeFolk", 2))
                ' The list total is cleared too, so the placement step below writes 0 and the
                ' depleted zone stays empty.
                If zp1 = 2 And zoneAlreadySetInStringList > 0 Then
                    zoneAlreadySetInStringList = 0
                    game.Data.StringListObj(SL1_zoneproduction_id).SetData2(0, zoneid, 1, "freeFolk", 2, 0, False)
                End If

                If maximum_value = 0 Then
                    'no free folk exist for this zone, yet. Pick randomly one zone of that type, and set the production there:
                    zp_alllist = New SimpleList()
                    If zoneid > 0 Then
                        For hex_x = 0 To game.Data.MapObj(0).MapWidth
                            For hex_y = 0 To game.Data.MapObj(0).MapHeight
                                ' Only hexes of this zone with Location -1 are candidates, and
                                ' only if they have neither free folk nor a perk.
                                If game.Data.MapObj(0).HexObj(hex_x, hex_y).GetHexLibVarValue(mapVarZones) = zoneid AndAlso game.Data.MapObj(0).HexObj(hex_x, hex_y).Location = -1 Then
                                    zonefreefolk = game.Data.MapObj(0).HexObj(hex_x, hex_y).GetHexLibVarValue(mapVarFreeFolk)
                                    StrategicValue = game.Data.MapObj(0).HexObj(hex_x, hex_y).GetHexLibVarValue(mapvarperk)

                                    If zonefreefolk < 1 And StrategicValue < 1 Then
                                        ' The key packs the coordinates, e.g. hex (12,7) gives
                                        ' 12007. The random weight from 0 to 9999 decides which
                                        ' candidate ends up first after sorting.
                                        zp_alllist.Add(hex_x * 1000 + hex_y, DrawMod.RandyNumber.Next(0, 10000), hex_x, hex_y, 0, 0, 0, True, False)
                                    End If
                                End If
                            Next
                        Next
                    End If
                    zp_alllist.SortHighSpeed()
                    If zp_alllist.Counter > -1 Then
                        hex_x = zp_alllist.Data1(0)
                        hex_y = zp_alllist.Data2(0)
                        ' The hex receives the whole list total, not a share of it.
                        game.Data.MapObj(0).HexObj(hex_x, hex_y).SetHexLibVarValue(mapVarFreeFolk, zoneAlreadySetInStringList)
                    End If
                ElseIf zoneAlreadySetInStringList <> maximum_value Then
                    'we need to adjust the values in the hexes 
                    'new_production = old_production * (current_stringlist_value/Sum_of_hex_value)
                    previous_freefolk = zoneAlreadySetInStringList / maximum_value
                    ' This branch runs only when maximum_value is above 0, so the division above
                    ' cannot be by zero. Example: hexes holding 3 and 5 sum to 8, and a list value
                    ' of 12 gives a factor of 1.5.
                    For hex_x = 0 To game.Data.MapObj(0).MapWidth
                        For hex_y = 0 To game.Data.MapObj(0).MapHeight
                            If game.Data.MapObj(0).HexObj(hex_x, hex_y).GetHexLibVarValue(mapVarZones) = zoneid Then
                                zonefreefolk = game.Data.MapObj(0).HexObj(hex_x, hex_y).GetHexLibVarValue(mapVarFreeFolk)

                                'current_value = zonefreefolk * previous_freefolk
                                If zonefreefolk > 0 Then
                                    ' Storing into an Integer rounds half to even: 4.5 becomes 4
                                    ' and 7.5 becomes 8, giving 12. With other values the rounded
                                    ' hexes need not add up exactly to the list total.
                                    zonefreefolk = zonefreefolk * previous_freefolk

                                    game.Data.MapObj(0).HexObj(hex_x, hex_y).SetHexLibVarValue(mapVarFreeFolk, zonefreefolk)
                                End If

                            End If

                        Next
                    Next
                End If
            End If
        Next


    End Sub

    ''' <summary>
    ''' Hexes whose freeFolk is below 1 lose their hex name. If the name's row in the hexname list
    ''' is marked 1 in column 2, that row is removed so the name can be handed out again.
    ''' </summary>
    Public Sub HexNameDeleting()
        'delete hexnames from hexes which don't actually have any freefolk. Make the name removable again.

        Dim seDataLib As String = "SE_Data"
        Dim slStrings As String = "SE_Linguistics"
        Dim seRandom As String = "SE_Random"
        Dim zoneid, zoneexists, hexname_id As Integer
        Dim x1, y1, x2, y2 As Integer
        Dim ac As AIMatrix

        Dim mapVarZones, mapVarFreeFolk, mapvarperk, mapvarHexName, maxPerk As Integer

        Dim maxy, maxx As Integer
        Dim j, z, inUseTagFile As Integer
        Dim hex_x, hex_y, zp1, zp2, lastHexProcessed As Integer
        Dim previous_freefolk As Single
        Dim set_sl, raise_zone_prod As Boolean
        Dim current_highest, random_size As Integer

        maxx = game.Data.MapObj(0).MapWidth
        maxy = game.Data.MapObj(0).MapHeight

        ' The AIMatrix built below comes from DC2AIObj and is indexed by hex coordinates, so its
        ' map is pointed at map 0 first.
        game.DC2AIObj.map = game.Data.MapObj(0)
        game.DC2AIObj.SetTempHexNeighbours()

        'get all lists here. 
        inUseTagFile = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(seRandom, 84, 0, 0))
        lastHexProcessed = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(seRandom, 86, 0, 0))
        hexname_id = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(seDataLib, 382, 0, 0))


        mapVarFreeFolk = game.Data.FindLibVar("freeFolk", seDataLib)
        mapvarperk = game.Data.FindLibVar("perk", seDataLib)
        mapVarZones = game.Data.FindLibVar("zones", seDataLib)
        mapvarHexName = game.Data.FindLibVar("hexname", seDataLib)

        z = game.Data.StringListObj(hexname_id).GetHighestValue(0, True)
        If z < 0 Then
            z = 0
        End If

        'first, get the hexnames in a temp matrix. Then, change the value there. THEN chhange the value in the hexes. otherwise, if perks/zones have the same name... double trouble, as the 2nd will not be in the in_use list and will be removed. first read the hexes, then set the hexes. 
        ac = New AIMatrix(game.DC2AIObj)

        ' Every hex name is copied, including hexes that keep theirs. The write-back at the end
        ' overwrites all hexes from this matrix.
        For hex_x = 0 To maxx
            For hex_y = 0 To maxy
                ac.Value(hex_x, hex_y) = game.Data.MapObj(0).HexObj(hex_x, hex_y).GetHexLibVarValue(mapvarHexName)
            Next
        Next


        'check if hexname is even existing, and delete it from the map
        For hex_x = 0 To maxx
            For hex_y = 0 To maxy
                zoneexists = game.Data.MapObj(0).HexObj(hex_x, hex_y).GetHexLibVarValue(mapVarFreeFolk)
                ' The freeFolk value is checked, not the zone. A hex with a name but no free folk
                ' is a candidate whatever its zone or perk.
                If zoneexists < 1 And ac.Value(hex_x, hex_y) > 0 Then
                    'check for inuse tag, then remove it
                    zoneid = Val(game.Data.StringListObj(hexname_id).GetData(0, ac.Value(hex_x, hex_y), 2))
                    ' Only names marked 1 in column 2 are removed. Names with any other mark stay
                    ' on the hex.
                    If zoneid = 1 Then
                        maxPerk = game.Data.StringListObj(hexname_id).FindRow(0, ac.Value(hex_x, hex_y))
                        If maxPerk > -1 Then
                            game.Data.StringListObj(hexname_id).RemoveRow(maxPerk)
                        End If
                        ' The hex name is cleared even when FindRow finds no row to remove.
                        ac.Value(hex_x, hex_y) = 0
                    End If
                End If
            Next
        Next

        'write the names back to the hexes
        For hex_x = 0 To maxx
            For hex_y = 0 To maxy
                game.Data.MapObj(0).HexObj(hex_x, hex_y).SetHexLibVarValue(mapvarHexName, ac.Value(hex_x, hex_y))
            Next
        Next
    End Sub

End Class
