' Finds which zones border a given zone, and picks a hex of that zone lying next to a neighbouring
' zone whose connectivity is 2. The neighbour helpers scan the SE_Data zone-neighbour list (157)
' for pairs that contain the zone, and return the zones-list (123) row of each partner. The
' overseas variant also adds rows reached through SE_Navy ocean links that are active this round.
' helper_GetSeaZoneHex uses those rows to mark the qualifying neighbour zones, then scans map 0
' for bordering hexes of the zone and draws one at random, weighted. Every hex's zone id is read
' from the "Zones" hex library variable.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Returns a Coordinate with onmap True and x,y set when a candidate hex exists; otherwise
    ''' onmap stays False. With closeToCenter True, only hexes at distance 0 or 1 from (lx,ly) are
    ''' scanned.
    ''' </summary>
    Function helper_GetSeaZoneHex(ByVal curzoneId As Integer, ByVal closeToCenter As Boolean, ByVal lx As Integer, ByVal ly As Integer) As Coordinate
        'returns a hex of the zone that borders a neighbouring zone with connectivity 2
        Dim mybasecoordinates As Coordinate = Nothing
        ' onmap False is what the caller receives when the scan finds no hex.
        mybasecoordinates.onmap = False
        Dim tempdist As Integer
        Dim slot As Integer

        Dim i As Integer
        Dim j As Integer
        Dim d As Integer
        Dim z As Integer
        Dim zoneId As Integer
        Dim connectivity As Integer

        Dim myneighbours As SimpleList = helper_GetZoneNeighbourSlots(curzoneId)
        Dim slotid As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 123, 0, 0))
        Dim i_connectivity_column As Integer = 1
        Dim highestzoneid As Integer = Val(game.Data.StringListObj(slotid).GetData(0, curzoneId, i_connectivity_column))

        'check highest zone Id on map
        Dim maxentry As Integer = game.Data.StringListObj(slotid).GetHighestValue(0, False)
        ' validzones is indexed by zone id, so it is sized to the highest value reported by the
        ' zones list plus 1000. For example, a highest value of 40 gives indices 0 to 1040.
        maxentry = maxentry + 1000

        Dim validzones() As Integer
        ReDim validzones(maxentry)
        Dim w As Integer
        Dim q As Integer

        ' Counter is the last used index, so 0 To Counter visits every entry. For example, a
        ' neighbour row holding zone 17, whose column 1 reads 2, sets validzones(17) to 1; other
        ' zones stay 0.
        For q = 0 To myneighbours.Counter
            w = Val(game.Data.StringListObj(slotid).Data(myneighbours.Id(q), 0))
            connectivity = Val(game.Data.StringListObj(slotid).GetData(0, w, i_connectivity_column))
            If connectivity = 2 Then
                validzones(w) = 1
            End If
        Next
        Dim zoneLibVarID As Integer = game.Data.FindLibVar("Zones", "SE_Data")

        Dim mycoordinates As SimpleList = New SimpleList
        Dim onmap As Boolean = False
        ' Both bounds are inclusive, so the last column and row of the map are scanned too.
        For i = 0 To game.Data.MapObj(0).MapWidth
            For j = 0 To game.Data.MapObj(0).MapHeight
                onmap = False
                If closeToCenter = False Then
                    onmap = True
                Else
                    tempdist = game.HandyFunctionsObj.Distance(i, j, 0, lx, ly, 0, 9999)
                    ' A distance of 1 or less keeps the centre hex and the hexes next to it; every
                    ' other hex is skipped.
                    If tempdist <= 1 Then
                        onmap = True
                    End If
                End If

                If onmap = True Then
                    zoneId = game.Data.MapObj(0).HexObj(i, j).GetHexLibVarValue(zoneLibVarID)
                    If zoneId = curzoneId Then
                        ' Directions 1 to 6 are the six hex neighbours. Each direction that
                        ' reaches a marked zone calls Add once, so a hex touching such zones on
                        ' several sides is added several times.
                        For d = 1 To 6
                            Dim temppos As Coordinate = game.HandyFunctionsObj.HexNeighbour(i, j, 0, d)

                            If temppos.onmap = True Then
                                z = game.Data.MapObj(0).HexObj(temppos.x, temppos.y).GetHexLibVarValue(zoneLibVarID)
                                If zoneId <> z Then
                                    If validzones(z) > 0 Then
                                        If i = lx And j = ly And closeToCenter = True Then
                                            ' The id packs the hex as i*15000+j, so hex (3,7)
                                            ' gives 45007. Weight 2500 makes the exact centre hex
                                            ' 25 times as likely as each weight-100 entry.
                                            mycoordinates.Add((i * 15000 + j), 2500, i, j, 0, 0, 0, True, False)
                                        Else
                                            mycoordinates.Add((i * 15000 + j), 100, i, j, 0, 0, 0, True, False)
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If
            Next
        Next


        If mycoordinates.Counter > -1 Then
            ' The seed is drawn from RandyNumber between 1000 and 119000, and the chosen slot's
            ' Data1/Data2 give the hex.
            slot = mycoordinates.GetRandomSlotbasedOnWeightWithSeed(RandyNumber.Next(1000, 119000))
            mybasecoordinates.onmap = True
            mybasecoordinates.x = mycoordinates.Data1(slot)
            mybasecoordinates.y = mycoordinates.Data2(slot)
        End If

        Return mybasecoordinates
    End Function
    ''' <summary>
    ''' Returns the zones-list row of each partner of curzoneId found in the neighbour pairs. A
    ''' partner with no row in the zones list is skipped, and the result is empty if the zone has no
    ''' pairs.
    ''' </summary>
    Function helper_GetZoneNeighbourSlots(ByVal curzoneId As Integer) As SimpleList
        Dim mysection As String = "SE_Data"
        Dim slotneighbours As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(mysection, 157, 0, 0)) 'zone neighbours
        Dim slotid As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(mysection, 123, 0, 0)) 'zones

        Dim i As Integer
        Dim d As Integer
        Dim mybordertown As Integer


        Dim myneighbours As SimpleList = New SimpleList

        ' The loop runs to Length inclusive, the same bound as the ocean pass.
        For i = 0 To game.Data.StringListObj(slotneighbours).Length
            Dim zone1 As Integer = Val(game.Data.StringListObj(slotneighbours).Data(i, 0))
            Dim zone2 As Integer = Val(game.Data.StringListObj(slotneighbours).Data(i, 1))


            ' The zone may sit in either column. For example, pair (12, 30) with curzoneId 30 sets
            ' mybordertown to 12, and then its row is looked up.
            If curzoneId = zone1 Or curzoneId = zone2 Then

                If curzoneId = zone1 Then
                    mybordertown = zone2
                End If

                If curzoneId = zone2 Then
                    mybordertown = zone1
                End If

                d = game.Data.StringListObj(slotid).FindRow(0, mybordertown)
                If d > -1 Then
                    myneighbours.Add(d, 1, 0, 0, 0, 0, 0, True, False)
                End If

            End If
        Next

        Return myneighbours
    End Function

    ''' <summary>
    ''' Builds the same land-neighbour rows as helper_GetZoneNeighbourSlots, then appends the rows
    ''' of zones reached by ocean links.
    ''' </summary>
    Function helper_GetZoneNeighbourSlotsAndOverseas(ByVal curzoneId As Integer) As SimpleList
        Dim mysection As String = "SE_Data"
        Dim slotneighbours As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(mysection, 157, 0, 0)) 'zone neighbours
        Dim slotid As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(mysection, 123, 0, 0)) 'zones
        Dim slotNavy As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Navy", 555, 0, 0)) 'Ocean Neighbours

        Dim i As Integer
        Dim d As Integer
        Dim mybordertown As Integer


        Dim myneighbours As SimpleList = New SimpleList

        For i = 0 To game.Data.StringListObj(slotneighbours).Length
            Dim zone1 As Integer = Val(game.Data.StringListObj(slotneighbours).Data(i, 0))
            Dim zone2 As Integer = Val(game.Data.StringListObj(slotneighbours).Data(i, 1))

            If curzoneId = zone1 Or curzoneId = zone2 Then
                If curzoneId = zone1 Then
                    mybordertown = zone2
                End If

                If curzoneId = zone2 Then
                    mybordertown = zone1
                End If

                d = game.Data.StringListObj(slotid).FindRow(0, mybordertown)
                If d > -1 Then
                    myneighbours.Add(d, 1, 0, 0, 0, 0, 0, True, False)
                End If

            End If
        Next

        Dim zonelibvarid = game.Data.FindLibVar("Zones", mysection)
        ' The ocean list is matched against this regime value, taken from column 8 of the zone's
        ' row, not against the zone id.
        Dim curzoneregime As Integer = Val(game.Data.StringListObj(slotid).GetData(0, curzoneId, 8)) '8 = regime item


        For i = 0 To game.Data.StringListObj(slotNavy).Length

            Dim zone2 As Integer = Val(game.Data.StringListObj(slotNavy).Data(i, 1))

            ' A row qualifies only if column 1 equals the zone's regime value, column 2 is 2, and
            ' the current round lies within columns 6 to 7, both ends inclusive.
            If zone2 = curzoneregime Then
                Dim myconnectivity As Integer = Val(game.Data.StringListObj(slotNavy).Data(i, 2)) '2= connectivity type

                If myconnectivity = 2 Then
                    Dim fromx As Integer
                    Dim fromy As Integer
                    Dim tox As Integer
                    Dim toy As Integer
                    Dim zoneid_from As Integer
                    Dim seazoneid As Integer

                    Dim overseaszoneid As Integer

                    Dim startround As Integer = Val(game.Data.StringListObj(slotNavy).Data(i, 6))
                    Dim endround As Integer = Val(game.Data.StringListObj(slotNavy).Data(i, 7))

                    If game.Data.Round >= startround And game.Data.Round <= endround Then
                        fromx = Val(game.Data.StringListObj(slotNavy).Data(i, 3)) 'sea zone to - x
                        fromy = Val(game.Data.StringListObj(slotNavy).Data(i, 8)) 'sea zone to - y
                        ' Despite the column comments, the hex at (column 3, column 8) is the one
                        ' that must lie in curzoneId.
                        zoneid_from = game.Data.MapObj(0).HexObj(fromx, fromy).GetHexLibVarValue(zonelibvarid)

                        If zoneid_from = curzoneId Then
                            tox = Val(game.Data.StringListObj(slotNavy).Data(i, 4)) 'sea zone from - x
                            toy = Val(game.Data.StringListObj(slotNavy).Data(i, 9)) 'sea zone from - y
                            ' The far hex at (column 4, column 9) must currently belong to the
                            ' regime with that id; otherwise the link is ignored.
                            If game.Data.MapObj(0).HexObj(tox, toy).Regime = game.HandyFunctionsObj.GetRegimeByID(curzoneregime) Then
                                'only add if the naval town is currently controlled by the oceanregime
                                seazoneid = game.Data.MapObj(0).HexObj(tox, toy).GetHexLibVarValue(zonelibvarid)
                                ' A far hex with zone id 0 is skipped, as is a zone id with no row
                                ' in the zones list.
                                If seazoneid > 0 Then
                                    overseaszoneid = game.Data.StringListObj(slotid).FindRow(0, seazoneid)
                                    If overseaszoneid > -1 Then
                                        myneighbours.Add(overseaszoneid, 1, 0, 0, 0, 0, 0, True, False)
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next

        Return myneighbours
    End Function

End Class
