' Rebuilds, at the start of a turn, which trade each map zone belongs to and how trade values,
' goods and ships are spread over those trades, working only on rows of string lists in game.Data.
' Touching zones with the same owner value and zone type are flood-filled into groups. Each group
' then keeps the trade of an existing route or gets a new trade row. In the ongoing mode, groups
' sharing a trade are split apart, each member's portion of goods and value is worked out, and the
' route and goods lists are wiped and rebuilt from those portions. When no trade ID exists
' anywhere, a first-time setup runs instead: it creates trade rows, routes and random starting
' goods, may split large flagged trades into new named ones, tops up their values and finally
' calls TradeAiMarket; both paths end by renaming duplicate flagged trade names.
Option Strict Off
Option Explicit On

Imports WindowsApplication1.DrawMod
Imports System.Math
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Partial Public Class EventRelatedClass


    ''' <summary>
    ''' Works only through side effects on game.Data string lists and the shared random generator.
    ''' Throughout, a list's Length is the index of its last row, so every 0 To Length loop skips an
    ''' empty list (Length -1) and ReDim with Length gives one slot per row.
    ''' </summary>
    Public Sub TradeStartTurn()
        Dim tempVal1 As Integer
        Dim tempVal2 As Integer
        Dim tempVal3 As Integer
        Dim tempVal4 As Integer
        Dim tempVal5 As Integer
        Dim tempVal6 As Integer
        Dim tempVal7 As Integer
        Dim tempVal8 As Integer
        Dim tempOwner As Integer
        Dim tempZone As Integer
        Dim tempType As Integer
        Dim tempType2 As Integer
        Dim tempOwner2 As Integer
        Dim tempZone3 As Integer
        Dim tempType3 As Integer
        Dim tempData10 As Integer
        Dim tempData11 As Integer
        Dim tempResourceMin As Integer
        Dim tempResourceMax As Integer
        Dim z As String = "SE_Data"
        Dim tempBoolRename As Boolean
        Dim tempBoolAiMarketTrade As Boolean
        Dim n As Integer
        Dim iii As Integer
        Dim zt As Integer
        Dim n2 As Integer
        ' Holds one list of neighbouring zone rows per zone row, indexed by zone row, built once
        ' so the flood fill does not ask for neighbours again on every sweep.
        Dim zoneNeighbourListList() As SimpleList
        ' Pool of names for newly created flagged trades. A name is removed when drawn, so no pool
        ' entry is handed out twice within one call.
        Dim ColorList As SimpleStringList

        Dim StringListAttitude As Integer
        Dim StringListZonePower As Integer
        Dim StringListSettings As Integer
        Dim StringListRandom As Integer
        Dim StringListMigration As Integer
        Dim StringListLocation As Integer
        Dim StringListTradeGoods As Integer
        Dim StringListTrades As Integer
        Dim StringListTradeRoute As Integer
        Dim StringListGrowth As Integer
        Dim StringListPowerRes As Integer
        Dim StringListZoneData As Integer

        Dim tempstring As String
        Dim tempParameter As String
        Dim tempString2 As String
        Dim tempFreefolk As Integer
        Dim tempLimit As Integer
        Dim tempSlot2 As Integer
        Dim tempSlot3 As Integer
        Dim tempCaseNr As Integer
        Dim tempTitleOwner As Integer
        Dim highestRouteTradeID As Integer
        Dim zTrade As String = "SE_Trade"

        Dim tempZoneType As Integer
        Dim tempSlot As Integer
        Dim tempTradeID As Integer
        Dim tempKey As Integer
        Dim tempZeroPop As Integer
        Dim tempPopZone As Integer
        Dim tempZone2 As Integer
        Dim tempFreefolkPop As Integer
        Dim tempWorkerPop As Integer
        Dim tempRegime As Integer
        Dim tempRegimeID As Integer
        Dim tempPopSum As Integer
        Dim tempBlocked As Integer
        Dim tempList As SimpleList
        Dim lastScan As Boolean
        Dim scanSlot As Integer
        Dim routeZone As Integer
        Dim routeType As Integer
        Dim Passed As Boolean
        Dim tempLoop As Integer
        Dim tempLoop2 As Integer
        Dim tempLoop3 As Integer
        Dim tempName As String
        Dim tempPop As Integer
        Dim tempListPop As SimpleList
        Dim tempPop2 As Integer
        Dim tempListPop2 As SimpleList
        Dim tempLoop4 As Integer
        Dim tempBool3 As Boolean
        Dim tempList2 As SimpleList
        Dim sourceTradeID As Integer
        Dim tempList3 As SimpleList
        Dim tempTradeValue As Integer
        Dim tempResourceMod As Single
        Dim u As Integer
        Dim goodsNr As Integer
        Dim tempLoop5 As Integer
        Dim tempSlot45 As Integer
        Dim tempGoodsList As SimpleList
        Dim lastMember As Integer
        Dim tempList3_2 As SimpleList
        Dim goodsRow As Integer
        Dim goodsNr2 As Integer
        Dim goodsNr3 As Integer
        Dim tempGoodsList2 As SimpleList
        Dim tradeValue2 As Integer
        Dim goodsRow2 As Integer
        Dim goodsNr4 As Integer
        Dim itinNr As Integer
        Dim checkValue As Boolean
        Dim tempSettingValue As Integer
        Dim highestTrade As Integer
        Dim tempNeighbourPop As Integer
        Dim tempListNeighbours As SimpleList
        Dim tempCount As Integer
        Dim tempAvg As Integer
        Dim seaNeighbours As SimpleList
        Dim ii As Integer
        Dim tempSum As Integer
        Dim tempID As Integer
        Dim tempList2_2 As SimpleList
        Dim tempPower As Integer
        Dim randomMode As Integer
        Dim candidateList As SimpleList
        Dim neighbourList As SimpleList
        Dim seaBonus As Integer
        Dim tempBool2 As Boolean
        Dim tempList2_3 As SimpleList
        Dim nb3 As Integer
        Dim tempList2_4 As SimpleList
        Dim goodsSplitList As SimpleList
        Dim newPower As Integer
        Dim tempColorName As String
        Dim tempShips As Integer
        Dim freeFolkBonus As Single
        Dim tempValueToMove As Integer
        Dim ShipsToMove As Integer
        Dim tempBool4 As Boolean
        Dim goodsRow3 As Integer
        Dim goodsNr5 As Integer
        Dim tempShipValue As Integer
        Dim tempSort As Boolean

        ' Each list is resolved by a library name and a numeric ID through CheckStringlistID, and
        ' GetStringListByID turns that into an index into game.Data.StringListObj; every later
        ' access goes through these indexes.
        StringListLocation = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 550, 0, 0))
        StringListZoneData = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(z, 123, 0, 0))
        StringListMigration = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(z, 143, 0, 0))
        StringListZonePower = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(z, 308, 0, 0))
        StringListGrowth = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(z, 160, 0, 0))
        StringListPowerRes = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(z, 157, 0, 0))
        StringListAttitude = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(zTrade, 251, 0, 0))
        StringListTrades = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(zTrade, 252, 0, 0))
        StringListTradeRoute = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(zTrade, 253, 0, 0))
        StringListTradeGoods = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(zTrade, 254, 0, 0))

        StringListRandom = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Random", 86, 0, 0))


        ' Every name enters the pool with weight 100 and no extra data; later code reads only the
        ' Id (the name text) and the count.
        ColorList = New SimpleStringList
        ColorList.Add("Azure", 100, 0, 0, 0, 0, 0, True, False)
        ColorList.Add("Crab and Shells", 100, 0, 0, 0, 0, 0, True, False)
        ColorList.Add("Islander", 100, 0, 0, 0, 0, 0, True, False)
        ColorList.Add("Faraway", 100, 0, 0, 0, 0, 0, True, False)
        ColorList.Add("Seabound", 100, 0, 0, 0, 0, 0, True, False)
        ColorList.Add("Blowfish", 100, 0, 0, 0, 0, 0, True, False)
        ColorList.Add("Iron Marines", 100, 0, 0, 0, 0, 0, True, False)
        ColorList.Add("Wavehold", 100, 0, 0, 0, 0, 0, True, False)
        ColorList.Add("Seafall", 100, 0, 0, 0, 0, 0, True, False)
        ColorList.Add("Boot", 100, 0, 0, 0, 0, 0, True, False)
        ColorList.Add("Lost Boys", 100, 0, 0, 0, 0, 0, True, False)
        ColorList.Add("Whalonia", 100, 0, 0, 0, 0, 0, True, False)
        ColorList.Add("Fishnight", 100, 0, 0, 0, 0, 0, True, False)
        ColorList.Add("Marine Realm", 100, 0, 0, 0, 0, 0, True, False)
        ColorList.Add("Crypton", 100, 0, 0, 0, 0, 0, True, False)

        ColorList.Add("Farshelf", 100, 0, 0, 0, 0, 0, True, False)
        ColorList.Add("Boatfolk", 100, 0, 0, 0, 0, 0, True, False)
        ColorList.Add("Floaters", 100, 0, 0, 0, 0, 0, True, False)
        ColorList.Add("Omega", 100, 0, 0, 0, 0, 0, True, False)
        ColorList.Add("Blacknight", 100, 0, 0, 0, 0, 0, True, False)

        ColorList.Add("Blue Star", 100, 0, 0, 0, 0, 0, True, False)
        ColorList.Add("Waterdown", 100, 0, 0, 0, 0, 0, True, False)
        ColorList.Add("Wrathland", 100, 0, 0, 0, 0, 0, True, False)
        ColorList.Add("Grayline", 100, 0, 0, 0, 0, 0, True, False)
        ColorList.Add("Metal Anchor", 100, 0, 0, 0, 0, 0, True, False)

        ColorList.Add("Salting", 100, 0, 0, 0, 0, 0, True, False)
        ColorList.Add("Bartertown", 100, 0, 0, 0, 0, 0, True, False)
        ColorList.Add("Fringers", 100, 0, 0, 0, 0, 0, True, False)
        ColorList.Add("Slooper", 100, 0, 0, 0, 0, 0, True, False)
        ColorList.Add("Tollmen", 100, 0, 0, 0, 0, 0, True, False)

        ColorList.Add("Deepfolk", 100, 0, 0, 0, 0, 0, True, False)
        ColorList.Add("Blotter", 100, 0, 0, 0, 0, 0, True, False)
        ColorList.Add("Blue Moon", 100, 0, 0, 0, 0, 0, True, False)
        ColorList.Add("Oceanus", 100, 0, 0, 0, 0, 0, True, False)
        ColorList.Add("Bulkhaul", 100, 0, 0, 0, 0, 0, True, False)

        ColorList.Add("Cargosh", 100, 0, 0, 0, 0, 0, True, False)
        ColorList.Add("Trans Maritime", 100, 0, 0, 0, 0, 0, True, False)
        ColorList.Add("Blue Hansa", 100, 0, 0, 0, 0, 0, True, False)
        ColorList.Add("Minoli Boys", 100, 0, 0, 0, 0, 0, True, False)
        ColorList.Add("Crimson Tide", 100, 0, 0, 0, 0, 0, True, False)

        ColorList.Add("Sandy Beach", 100, 0, 0, 0, 0, 0, True, False)
        ColorList.Add("Lost Atol", 100, 0, 0, 0, 0, 0, True, False)
        ColorList.Add("Gray Team", 100, 0, 0, 0, 0, 0, True, False)
        ColorList.Add("Captain's Crew", 100, 0, 0, 0, 0, 0, True, False)
        ColorList.Add("Sharrock Clan", 100, 0, 0, 0, 0, 0, True, False)

        ColorList.Add("Das Cargo", 100, 0, 0, 0, 0, 0, True, False)
        ColorList.Add("Battle Mode", 100, 0, 0, 0, 0, 0, True, False)
        ColorList.Add("Shiptide", 100, 0, 0, 0, 0, 0, True, False)


        ' With navy mode off only zones of type 1 (zone column 1) are grouped, given routes or
        ' split; type-2 zones take part only when it is on.
        Dim NavyEnabled As Boolean = False
        If Helper_NavyEnabled() = True Then NavyEnabled = True


        ' The array gets Length + 1 slots, one per zone row. Column 0 of a zone row is the zone ID
        ' that helper_GetZoneNeighbourSlots takes, and each result holds zone row indexes, not
        ' IDs.
        ReDim zoneNeighbourListList(game.Data.StringListObj(StringListZoneData).Length)
        For n = 0 To game.Data.StringListObj(StringListZoneData).Length
            zoneNeighbourListList(n) = helper_GetZoneNeighbourSlots(Val(game.Data.StringListObj(StringListZoneData).Data(n, 0)))
        Next

        Dim trueTradeList As SimpleList
        trueTradeList = New SimpleList
        Dim newTradeID As Integer
        newTradeID = 0
        Dim highestTradeID As Integer
        ' highestTradeID ends up as the largest trade ID either listed in the trades list (column
        ' 0) or named by a route (column 1). New trade rows are numbered upward from it, so they
        ' cannot collide with either list.
        highestTradeID = game.Data.StringListObj(StringListTrades).GetHighestValue(0, False)
        highestRouteTradeID = System.Math.Max(game.Data.StringListObj(StringListTrades).GetHighestValue(0, False), game.Data.StringListObj(StringListTradeRoute).GetHighestValue(1, False))
        If highestRouteTradeID > highestTradeID Then
            highestTradeID = highestRouteTradeID
        End If
        ' Without any positive trade ID the method takes the setup path (tempBoolAiMarketTrade).
        ' That flag changes how type-2 owners are derived below and selects which of the two large
        ' halves runs later.
        If highestTradeID < 1 Then highestTradeID = 0
        tempBoolAiMarketTrade = False
        If highestTradeID = 0 Then tempBoolAiMarketTrade = True


        ' Flood fill. trueTradeList entries use Id = zone row, Data1 = the seed's regime, Data2 =
        ' group number and Data3 = trade ID, which stays 0 until the assignment loop below sets
        ' it.
        For n = 0 To game.Data.StringListObj(StringListZoneData).Length
            tempVal1 = Val(game.Data.StringListObj(StringListZoneData).Data(n, 0))
            tempVal2 = Val(game.Data.StringListObj(StringListZoneData).Data(n, 1))
            tempOwner = Val(game.Data.StringListObj(StringListZoneData).Data(n, 8))
            tempRegimeID = game.HandyFunctionsObj.GetRegimeByID(tempOwner)
            tempRegime = tempRegimeID
            ' In navy mode a type-2 zone gets a synthetic owner value: in setup mode column 16
            ' plus 5000; otherwise its current route's trade ID plus 1000, falling back to column
            ' 16 plus 5000 when that gives less than 1001. Example: a zone on route trade 7 gets
            ' 1007, one with no route and column 16 = 3 gets 5003.
            If NavyEnabled = True And tempVal2 = 2 Then
                If tempBoolAiMarketTrade = True Then
                    tempOwner = Val(game.Data.StringListObj(StringListZoneData).Data(n, 16)) + 5000
                Else
                    tempOwner = Val(game.Data.StringListObj(StringListTradeRoute).GetData(0, tempVal1, 1)) + 1000
                    If tempOwner < 1001 Then
                        tempOwner = Val(game.Data.StringListObj(StringListZoneData).Data(n, 16)) + 5000
                    End If
                End If
            End If
            tempBlocked = 0
            tempPopSum = 0
            ' A positive owner is mapped through migration column 2 to a power row; a positive
            ' zeroPop there blocks the zone from seeding a group. For type-2 zones the population
            ' of the zone and all its neighbours is summed for the threshold test.
            If tempOwner > 0 Then
                tempKey = Val(game.Data.StringListObj(StringListMigration).GetData(0, tempOwner, 2))
                tempZeroPop = Val(game.Data.StringListObj(StringListZonePower).GetData2(0, tempKey, 1, "zeroPop", 2))
                If tempZeroPop > 0 Then tempBlocked = 1
                If tempVal2 = 2 Then
                    tempList = helper_GetZoneNeighbourSlots(tempVal1)
                    tempPopZone = Val(game.Data.StringListObj(StringListGrowth).GetData2(0, tempVal1, 1, "pop", 2))
                    tempPopSum += tempPopZone
                    For iii = 0 To tempList.Counter
                        tempZone2 = Val(game.Data.StringListObj(StringListZoneData).Data(tempList.Id(iii), 0))
                        tempPopZone = Val(game.Data.StringListObj(StringListGrowth).GetData2(0, tempZone2, 1, "pop", 2))
                        tempPopSum += tempPopZone
                    Next
                End If
            End If

            ' The seed test below already waives the population check from round 1 through its
            ' Round > 0 term; this also pushes the sum past 25 from round 2.
            If game.Data.Round > 1 Then tempPopSum = 99
            ' A zone seeds a group only if it is in no group yet, is not blocked, is type 1 or
            ' navy mode is on, and is type 1, has more than 25 population around it, or the round
            ' is past 0.
            If trueTradeList.FindNr(n, -1, -1, -1, -1, -1) = -1 And tempBlocked < 1 And (tempVal2 = 1 Or NavyEnabled) And (tempVal2 = 1 Or tempPopSum > 25 Or game.Data.Round > 0) Then

                ' Group numbers rise by one per seed; the loop raises the number further if an
                ' entry whose Data1 equals this owner value already carries a larger one.
                newTradeID += 1
                For iii = 0 To trueTradeList.Counter
                    If trueTradeList.Data1(iii) = tempOwner And trueTradeList.Data2(iii) > newTradeID Then
                        newTradeID = trueTradeList.Data2(iii)
                    End If
                Next

                trueTradeList.Add(n, 1, tempRegime, newTradeID, 0, 0, 0, True, False)
                lastScan = True

                ' tempBoolb is the frontier: rows added but whose neighbours have not yet been
                ' checked. It is made fresh for every seed.
                Dim tempBoolb(game.Data.StringListObj(StringListZoneData).Length) As Boolean

                tempBoolb(n) = True

                ' Sweeps repeat until one adds nothing. A row added during a sweep at a higher
                ' index than the current scan slot is expanded in that same sweep, so fewer sweeps
                ' than the group's depth are often needed.
                Do While lastScan = True
                    lastScan = False
                    For scanSlot = 0 To game.Data.StringListObj(StringListZoneData).Length
                        If tempBoolb(scanSlot) = True Then
                            For iii = 0 To zoneNeighbourListList(scanSlot).Counter

                                ' Only zones not yet in any group are considered, so each zone row
                                ' ends up in at most one group; this is what keeps trueTradeList
                                ' no longer than the zone list.
                                If trueTradeList.FindNr(zoneNeighbourListList(scanSlot).Id(iii), -1, -1, -1, -1, -1) = -1 Then
                                    tempZone = Val(game.Data.StringListObj(StringListZoneData).Data(zoneNeighbourListList(scanSlot).Id(iii), 0))
                                    tempType = Val(game.Data.StringListObj(StringListZoneData).Data(zoneNeighbourListList(scanSlot).Id(iii), 1))
                                    tempOwner2 = Val(game.Data.StringListObj(StringListZoneData).Data(zoneNeighbourListList(scanSlot).Id(iii), 8))

                                    If NavyEnabled = True And tempType = 2 Then
                                        If tempBoolAiMarketTrade = True Then
                                            tempOwner2 = Val(game.Data.StringListObj(StringListZoneData).Data(zoneNeighbourListList(scanSlot).Id(iii), 16)) + 5000
                                        Else
                                            tempOwner2 = Val(game.Data.StringListObj(StringListTradeRoute).GetData(0, tempZone, 1)) + 1000
                                            If tempOwner2 < 1001 Then
                                                tempOwner2 = Val(game.Data.StringListObj(StringListZoneData).Data(zoneNeighbourListList(scanSlot).Id(iii), 16)) + 5000
                                            End If
                                        End If
                                    End If

                                    ' A neighbour joins when its owner value equals the seed's,
                                    ' or, in navy mode, when the seed's is below 5000 and the
                                    ' neighbour's is 5000 or more, as with a routed type-2 seed
                                    ' and an unrouted type-2 neighbour. It must also be type 1 or
                                    ' in navy mode, the seed must have a positive owner, and both
                                    ' must have the same zone type.
                                    If (tempOwner2 = tempOwner Or NavyEnabled = True And tempOwner < 5000 And tempOwner2 >= 5000) AndAlso (tempType = 1 Or NavyEnabled = True) AndAlso (tempOwner > 0 And tempVal2 = tempType) Then
                                        tempKey = Val(game.Data.StringListObj(StringListMigration).GetData(0, tempOwner, 2))
                                        tempZeroPop = Val(game.Data.StringListObj(StringListZonePower).GetData2(0, tempKey, 1, "zeroPop", 2))

                                        ' Joined zones take the seed's regime and group number
                                        ' rather than their own owner, and go onto the frontier to
                                        ' be expanded next.
                                        If tempZeroPop < 1 Then
                                            trueTradeList.Add(zoneNeighbourListList(scanSlot).Id(iii), 1, tempRegime, newTradeID, 0, 0, 0, True, False)
                                            tempBoolb(zoneNeighbourListList(scanSlot).Id(iii)) = True
                                            lastScan = True
                                        End If
                                    End If

                                End If
                            Next
                            ' The flag is cleared after expansion, so each row's neighbours are
                            ' scanned once per seed.
                            tempBoolb(scanSlot) = False
                        End If
                    Next
                Loop

            End If
        Next

        ' trueSiteList records trades already on the map: one entry per route row whose zone still
        ' exists, with Id = zone row, Data1 = regime, Data3 = the route's trade ID and Data5 =
        ' zone type, forced to 1 without navy mode.
        Dim trueSiteList As SimpleList
        trueSiteList = New SimpleList
        For iii = 0 To game.Data.StringListObj(StringListTradeRoute).Length
            tempKey = Val(game.Data.StringListObj(StringListTradeRoute).Data(iii, 0))

            tempSlot = game.Data.StringListObj(StringListZoneData).FindRow(0, tempKey)

            If tempSlot > -1 Then


                routeType = Val(game.Data.StringListObj(StringListZoneData).Data(tempSlot, 1))
                If NavyEnabled = False Then routeType = 1

                routeZone = tempKey
                If tempSlot > -1 Then

                    tempTradeID = Val(game.Data.StringListObj(StringListTradeRoute).Data(iii, 1))
                    ' The regime comes from the zone's owner column 8, or from route column 2 when
                    ' that owner is not positive; only positive values are passed to
                    ' GetRegimeByID.
                    tempKey = Val(game.Data.StringListObj(StringListZoneData).GetData(0, routeZone, 8))

                    If tempKey < 1 Then
                        tempKey = Val(game.Data.StringListObj(StringListTradeRoute).Data(iii, 2))

                    End If

                    tempType = Val(game.Data.StringListObj(StringListZoneData).GetData(0, routeZone, 1))

                    If tempKey > 0 Then tempKey = game.HandyFunctionsObj.GetRegimeByID(tempKey)
                    trueSiteList.Add(tempSlot, 1, tempKey, -1, tempTradeID, 0, routeType, True, False)


                End If

            End If

        Next

        ' Trade assignment. An entry still without a trade first tries its own old route, accepted
        ' when the regimes match or the route lies on a type-2 zone. The accepted ID is then
        ' copied to every entry with the same regime and group number, which the Data3 < 1 test
        ' then skips.
        For n = 0 To trueTradeList.Counter
            tempZoneType = Val(game.Data.StringListObj(StringListZoneData).Data(trueTradeList.Id(n), 1))
            If (tempZoneType = 1 Or NavyEnabled = True) And trueTradeList.Data3(n) < 1 Then
                iii = trueSiteList.FindNr(trueTradeList.Id(n), -1, -1, -1, -1, -1)
                If iii = -1 Then
                    Passed = False
                ElseIf trueSiteList.Data1(iii) = trueTradeList.Data1(n) Or trueSiteList.Data5(iii) = 2 Then
                    Passed = True
                    trueTradeList.Data3(n) = trueSiteList.Data3(iii)
                    For tempLoop = 0 To trueTradeList.Counter
                        If tempLoop <> n And trueTradeList.Data1(tempLoop) = trueTradeList.Data1(n) And trueTradeList.Data2(tempLoop) = trueTradeList.Data2(n) Then
                            trueTradeList.Data3(tempLoop) = trueSiteList.Data3(iii)

                        End If
                    Next
                Else
                    Passed = False

                End If
                ' With no usable route of its own, the entry borrows the trade of another member
                ' of its regime and group whose route regime matches. The first match wins, and
                ' iii is left on that route entry, which the copy loop reads.
                If Passed = False Then
                    newTradeID = -1

                    For tempLoop2 = 0 To trueTradeList.Counter

                        If trueTradeList.Data1(tempLoop2) = trueTradeList.Data1(n) And trueTradeList.Data2(tempLoop2) = trueTradeList.Data2(n) And n <> tempLoop2 Then
                            iii = trueSiteList.FindNr(trueTradeList.Id(tempLoop2), -1, -1, -1, -1, -1)
                            If iii > -1 Then

                                If trueSiteList.Data1(iii) = trueTradeList.Data1(tempLoop2) Then
                                    newTradeID = trueSiteList.Data3(iii)
                                    Exit For
                                End If
                            End If
                        End If
                    Next

                    If newTradeID > 0 Then
                        trueTradeList.Data3(n) = newTradeID

                        For tempLoop3 = 0 To trueTradeList.Counter
                            If tempLoop3 <> n And trueTradeList.Data1(tempLoop3) = trueTradeList.Data1(n) And trueTradeList.Data2(tempLoop3) = trueTradeList.Data2(n) Then
                                trueTradeList.Data3(tempLoop3) = trueSiteList.Data3(iii)

                            End If
                        Next
                        Passed = True
                    End If

                    ' From round 2 a type-2 entry that found no trade keeps trade 0 instead of
                    ' getting a new row; every later step needs Data3 > 0, so such zones drop out
                    ' of trade.
                    If game.Data.Round > 1 Then
                        If tempZoneType = 2 Then
                            Passed = True
                        End If
                    End If

                    ' Otherwise a new trade row is made with the next ID above every known trade
                    ' ID.
                    If Passed = False Then
                        highestTradeID += 1


                        ' A type-2 trade takes the zone's name from column 7, cut before " (" when
                        ' present: in "Name (x)" the "(" is at position 6, so Left keeps 4
                        ' characters.
                        If tempZoneType = 2 Then
                            tempName = game.Data.StringListObj(StringListZoneData).Data(trueTradeList.Id(n), 7)
                            If InStr(tempName, "(") > 0 Then
                                tempName = Left(tempName, InStr(tempName, "(") - 2)
                            End If
                            ' Value for a type-2 trade is 200 plus the neighbours' population (99
                            ' from round 2), eased above 25000 and 50000 and capped at 99000.
                            ' Example: 99 gives 299; a raw 31000 becomes 25000 + 6000 / 3 = 27000.
                            ' With no neighbour population the value stays 0.
                            tempListPop = helper_GetZoneNeighbourSlots(Val(game.Data.StringListObj(StringListZoneData).Data(trueTradeList.Id(n), 0)))
                            tempPop = 0
                            For iii = 0 To tempListPop.Counter
                                tempZone2 = Val(game.Data.StringListObj(StringListZoneData).Data(tempListPop.Id(iii), 0))
                                tempPopZone = Val(game.Data.StringListObj(StringListGrowth).GetData2(0, tempZone2, 1, "pop", 2))
                                tempPop += tempPopZone
                            Next
                            If game.Data.Round > 1 Then tempPop = 99
                            If tempPop > 0 Then
                                newTradeID = 0
                                newTradeID += 200 + tempPop * 1
                                If newTradeID > 25000 Then
                                    newTradeID = 25000 + (newTradeID - 25000) / 3
                                End If

                                If newTradeID > 50000 Then
                                    newTradeID = 50000 + (newTradeID - 50000) / 10
                                End If

                                If newTradeID > 99000 Then
                                    newTradeID = 99000
                                End If
                                tempPop = newTradeID
                            End If

                            ' Trade rows hold ID, value, "1" in column 2 for type-2 trades and a
                            ' name. That "1" is what the later split, top-up and rename passes
                            ' test for.
                            game.Data.StringListObj(StringListTrades).AddRowWithData(highestTradeID.ToString, tempPop.ToString, "1", tempName, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                            If tempZoneType = 2 Then
                                MTH_Init(highestTradeID, False, "", False, False)
                            End If
                        Else
                            ' Type-1 trades start at 0 in setup mode and in rounds 0 and 1. Later,
                            ' pop + freefolk / 3 + workers is divided by 10, eased above 200, 400
                            ' and 600, capped at 800, floored at 50, and turned into 2x + 200,
                            ' giving 300 to 1800. Example: 3000, 600 and 400 give 3600, then 360,
                            ' then 280, so the value is 760.
                            newTradeID = 0
                            If tempBoolAiMarketTrade = False And game.Data.Round > 1 Then
                                tempListPop2 = helper_GetZoneNeighbourSlots(Val(game.Data.StringListObj(StringListZoneData).Data(trueTradeList.Id(n), 0)))
                                tempPop2 = 0
                                tempPopZone = Val(game.Data.StringListObj(StringListGrowth).GetData2(0, Val(game.Data.StringListObj(StringListZoneData).Data(trueTradeList.Id(n), 0)), 1, "pop", 2))
                                tempFreefolkPop = Val(game.Data.StringListObj(StringListGrowth).GetData2(0, Val(game.Data.StringListObj(StringListZoneData).Data(trueTradeList.Id(n), 0)), 1, "freefolk", 2)) / 3
                                tempWorkerPop = Val(game.Data.StringListObj(StringListGrowth).GetData2(0, Val(game.Data.StringListObj(StringListZoneData).Data(trueTradeList.Id(n), 0)), 1, "worker", 2))
                                tempPop2 += tempPopZone
                                tempPop2 += tempFreefolkPop
                                tempPop2 += tempWorkerPop


                                If tempPop2 > 0 Then
                                    ' Division results are rounded to the nearest whole number
                                    ' when stored back into the Integer, not truncated.
                                    tempPop2 = tempPop2 / 10
                                    If tempPop2 > 200 Then
                                        tempPop2 = 200 + (tempPop2 - 200) / 2
                                    End If

                                    If tempPop2 > 400 Then
                                        tempPop2 = 400 + (tempPop2 - 400) / 3
                                    End If

                                    If tempPop2 > 600 Then
                                        tempPop2 = 600 + (tempPop2 - 600) / 4
                                    End If

                                    If tempPop2 > 800 Then
                                        tempPop2 = 800
                                    End If
                                End If
                                If tempPop2 < 50 Then
                                    tempPop2 = 50
                                End If


                                newTradeID = tempPop2 * 2 + 200

                            End If
                            game.Data.StringListObj(StringListTrades).AddRowWithData(highestTradeID.ToString, newTradeID.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                        End If
                        ' The new ID goes to this entry and to every entry with the same regime
                        ' and group number, so the whole group shares one trade.
                        trueTradeList.Data3(n) = highestTradeID

                        For tempLoop4 = 0 To trueTradeList.Counter
                            If tempLoop4 <> n And trueTradeList.Data1(tempLoop4) = trueTradeList.Data1(n) And trueTradeList.Data2(tempLoop4) = trueTradeList.Data2(n) Then
                                trueTradeList.Data3(tempLoop4) = highestTradeID

                            End If
                        Next
                        Passed = True

                    End If
                End If
            End If

        Next

        ' Ongoing mode only: when several groups of one regime landed on the same trade, all but
        ' one get their own new trade, and goods and value are shared out by weight.
        If tempBoolAiMarketTrade = False Then

            tempBool3 = False
            For n = 0 To trueTradeList.Counter
                tempVal2 = Val(game.Data.StringListObj(StringListZoneData).Data(trueTradeList.Id(n), 1))
                ' Only type-1 entries start a split. Every entry on the same trade with a positive
                ' group number is recorded in tempList2 under its group number, weighted pop / 3 +
                ' workers + freefolk / 6 + 1.
                If tempVal2 < 2 And trueTradeList.Data3(n) > 0 Then
                    tempList2 = New SimpleList
                    For iii = 0 To trueTradeList.Counter
                        If trueTradeList.Data3(n) = trueTradeList.Data3(iii) And trueTradeList.Data2(iii) > 0 Then
                            tempLimit = Val(game.Data.StringListObj(StringListZoneData).Data(trueTradeList.Id(iii), 0))
                            tempFreefolk = Val(game.Data.StringListObj(StringListGrowth).GetData2(0, tempLimit, 1, "pop", 2)) / 3
                            tempFreefolk += CInt(Val(game.Data.StringListObj(StringListGrowth).GetData2(0, tempLimit, 1, "worker", 2)))
                            tempFreefolk += CInt(Val(game.Data.StringListObj(StringListGrowth).GetData2(0, tempLimit, 1, "freefolk", 2)) / 6)
                            tempList2.AddWeight(trueTradeList.Data2(iii), tempFreefolk + 1, 0, 0, 0, 0, 0, True, False, False)
                        End If
                    Next

                    ' At least two entries are needed. After sorting, each entry except the last
                    ' gets a new trade; its weight is zeroed after use, so each share comes out of
                    ' what remains and the shares end up proportional. Example: weights 100, 100,
                    ' 300 take 100 / 500 = 20%, then 100 / 400 = 25% of the rest (another 20%),
                    ' and 60% stays on the source.
                    If tempList2.Counter >= 1 Then
                        tempList2.SortHighSpeed()
                        sourceTradeID = trueTradeList.Data3(n)
                        For iii = 0 To tempList2.Counter - 1
                            ' The share is this entry's weight over the total of all weights not
                            ' yet zeroed.
                            tempResourceMod = tempList2.Weight(iii) / tempList2.totalWeight()

                            highestTradeID += 1
                            game.Data.StringListObj(StringListTrades).AddRowWithData(highestTradeID.ToString, 0.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

                            tempList3 = New SimpleList

                            ' The source trade's goods are gathered per good ID, weighted by
                            ' column 2 plus column 3, reading the goods list from its last row
                            ' down.
                            tempTradeValue = Val(game.Data.StringListObj(StringListTrades).GetData(0, sourceTradeID, 1))
                            For u = game.Data.StringListObj(StringListTradeGoods).Length To 0 Step -1
                                tempVal1 = Val(game.Data.StringListObj(StringListTradeGoods).Data(u, 0))
                                If tempVal1 = sourceTradeID Then
                                    tempVal2 = Val(game.Data.StringListObj(StringListTradeGoods).Data(u, 1))
                                    tempVal3 = Val(game.Data.StringListObj(StringListTradeGoods).Data(u, 2))
                                    tempVal4 = Val(game.Data.StringListObj(StringListTradeGoods).Data(u, 3))
                                    tempList3.AddWeight(tempVal2, tempVal3 + tempVal4, 0, 0, 0, 0, 0, True, False, False)
                                End If

                            Next
                            ' For each good the share of column 2 and of column 3 leaves the
                            ' source's goods row and is added to the new trade's row. Example:
                            ' share 0.2 of 47 moves 9 (9.4 rounds down) and leaves 38, so the
                            ' total is kept.
                            For goodsNr = 0 To tempList3.Counter
                                newTradeID = tempList3.Weight(goodsNr) * tempResourceMod

                                tempFreefolk = Val(game.Data.StringListObj(StringListTradeGoods).GetData2(0, sourceTradeID, 1, tempList3.Id(goodsNr), 2))
                                tempLimit = Val(game.Data.StringListObj(StringListTradeGoods).GetData2(0, sourceTradeID, 1, tempList3.Id(goodsNr), 3))
                                tempSlot2 = tempFreefolk * tempResourceMod
                                tempSlot3 = tempLimit * tempResourceMod
                                tempFreefolk -= tempSlot2
                                tempLimit -= tempSlot3


                                game.Data.StringListObj(StringListTradeGoods).SetData2(0, sourceTradeID, 1, tempList3.Id(goodsNr), 2, tempFreefolk, False)
                                game.Data.StringListObj(StringListTradeGoods).SetData2(0, sourceTradeID, 1, tempList3.Id(goodsNr), 3, tempLimit, False)

                                tempFreefolk = Val(game.Data.StringListObj(StringListTradeGoods).GetData2(0, highestTradeID, 1, tempList3.Id(goodsNr), 2))
                                tempLimit = Val(game.Data.StringListObj(StringListTradeGoods).GetData2(0, highestTradeID, 1, tempList3.Id(goodsNr), 3))

                                tempFreefolk += tempSlot2
                                tempLimit += tempSlot3
                                game.Data.StringListObj(StringListTradeGoods).SetData2(0, highestTradeID, 1, tempList3.Id(goodsNr), 2, tempFreefolk, True)
                                game.Data.StringListObj(StringListTradeGoods).SetData2(0, highestTradeID, 1, tempList3.Id(goodsNr), 3, tempLimit, True)
                            Next
                            ' The trade value moves by the same share, and the rounded moved
                            ' amount is what is subtracted, so source and new trade together still
                            ' hold the old value.
                            newTradeID = tempTradeValue * tempResourceMod
                            tempTradeValue -= newTradeID
                            game.Data.StringListObj(StringListTrades).SetData(0, sourceTradeID, 1, tempTradeValue, False)
                            tempFreefolk = Val(game.Data.StringListObj(StringListTrades).GetData(0, highestTradeID, 1))
                            tempFreefolk += newTradeID
                            game.Data.StringListObj(StringListTrades).SetData(0, highestTradeID, 1, tempFreefolk, False)

                            ' Entries of the split-off group and same regime switch to the new
                            ' trade, so later entries and loops see the split.
                            For tempLoop5 = 0 To trueTradeList.Counter
                                If trueTradeList.Data2(tempLoop5) = tempList2.Id(iii) And trueTradeList.Data1(tempLoop5) = trueTradeList.Data1(n) Then
                                    trueTradeList.Data3(tempLoop5) = highestTradeID

                                End If
                            Next
                            ' Zeroing the weight takes this entry out of totalWeight for the next
                            ' share.
                            tempList2.Weight(iii) = 0
                        Next
                    End If
                End If
            Next
        End If
        Dim tempItinerary As SimpleList()

        If tempBoolAiMarketTrade = False Then


            ' Each entry gets an itinerary listing its portion of its trade's goods (by good ID)
            ' and value (ID -2). Sizing by zone rows is enough because each zone row appears in
            ' trueTradeList at most once.
            ReDim tempItinerary(game.Data.StringListObj(StringListZoneData).Length)
            Dim tradeDone(game.Data.StringListObj(StringListZoneData).Length) As Boolean

            ' trueBoolb is indexed by trade ID and marks trades held by some entry, so the next
            ' pass can find trades nobody holds.
            Dim trueBoolb(highestTradeID + 9000) As Boolean

            For n = 0 To trueTradeList.Counter
                tempItinerary(n) = New SimpleList
            Next
            ' Each trade is handled once, at the first entry holding it: newTradeID counts the
            ' entries sharing it and all of them are marked done.
            For n = 0 To trueTradeList.Counter
                tempZoneType = Val(game.Data.StringListObj(StringListZoneData).Data(trueTradeList.Id(n), 1))
                If (tempZoneType = 1 Or NavyEnabled) And trueTradeList.Data3(n) > 0 And tradeDone(n) = False Then
                    tempSlot45 = Val(game.Data.StringListObj(StringListTrades).GetData(0, trueTradeList.Data3(n), 1))
                    newTradeID = 1
                    tradeDone(n) = True
                    trueBoolb(trueTradeList.Data3(n)) = True

                    For iii = 0 To trueTradeList.Counter
                        If trueTradeList.Data3(iii) = trueTradeList.Data3(n) And Not (n = iii) Then
                            tradeDone(iii) = True
                            newTradeID += 1
                        End If
                    Next
                    tempGoodsList = New SimpleList

                    ' The trade's goods rows are collected and deleted in one pass from the last
                    ' row down, so RemoveRow never shifts a row not yet visited.
                    For goodsRow = game.Data.StringListObj(StringListTradeGoods).Length To 0 Step -1
                        tempVal1 = Val(game.Data.StringListObj(StringListTradeGoods).Data(goodsRow, 0))
                        If tempVal1 = trueTradeList.Data3(n) Then
                            tempVal2 = Val(game.Data.StringListObj(StringListTradeGoods).Data(goodsRow, 1))
                            tempVal3 = Val(game.Data.StringListObj(StringListTradeGoods).Data(goodsRow, 2))
                            tempVal4 = Val(game.Data.StringListObj(StringListTradeGoods).Data(goodsRow, 3))
                            If tempVal1 = trueTradeList.Data3(n) Then
                                tempGoodsList.AddWeight(tempVal2, tempVal3 + tempVal4, 0, 0, 0, 0, 0, True, False, False)
                                game.Data.StringListObj(StringListTradeGoods).RemoveRow(goodsRow)
                            End If
                        End If
                    Next

                    ' The clone tracks what is left after each entry's equal share (weight /
                    ' count, rounded) is taken.
                    tempList3_2 = tempGoodsList.Clone()

                    lastMember = -1
                    For iii = 0 To trueTradeList.Counter
                        If trueTradeList.Data3(iii) = trueTradeList.Data3(n) Then

                            For goodsNr2 = 0 To tempGoodsList.Counter
                                tempFreefolk = tempGoodsList.Weight(goodsNr2) / newTradeID
                                tempItinerary(iii).AddWeight(tempGoodsList.Id(goodsNr2), tempFreefolk, 0, 0, 0, 0, 0, True, False, False)
                                tempList3_2.RemoveWeight(tempGoodsList.Id(goodsNr2), tempFreefolk, 0, 0, 0, 0, 0, True, False, True)
                                lastMember = iii
                            Next
                            tempFreefolk = tempSlot45 / newTradeID
                            tempFreefolk += 1

                            ' Each entry also gets value / count + 1 under ID -2, so the rebuilt
                            ' value is the old value plus about one per entry.
                            tempItinerary(iii).Add(-2, tempFreefolk, 0, 0, 0, 0, 0, True, False)

                        End If
                    Next
                    ' Rows at zero or below are dropped and any positive leftover goes to the last
                    ' entry. Example: 10 units over 3 entries give 3 each plus 1 more for the
                    ' last; 11 units give 4 each (3.67 rounds up), 12 in all, and nothing is
                    ' added.
                    tempList3_2.removeWeight0orLower()
                    If tempList3_2.Counter > -1 And lastMember > -1 Then
                        For goodsNr3 = 0 To tempList3_2.Counter
                            tempItinerary(lastMember).AddWeight(tempList3_2.Id(goodsNr3), tempList3_2.Weight(goodsNr3), 0, 0, 0, 0, 0, True, False, False)
                        Next
                    End If

                End If

            Next

            ' Trades that no entry holds but that some entry's old route still names are shared
            ' equally among those entries, goods and value alike, with no +1 and no leftover
            ' handling. The old routes can still be read because the route list is cleared only
            ' after this.
            For n = 0 To game.Data.StringListObj(StringListTrades).Length
                tempTradeID = Val(game.Data.StringListObj(StringListTrades).Data(n, 0))
                If tempTradeID > -1 Then
                    If trueBoolb(tempTradeID) = False Then


                        newTradeID = 0

                        For iii = 0 To trueTradeList.Counter

                            tempFreefolk = Val(game.Data.StringListObj(StringListZoneData).Data(trueTradeList.Id(iii), 0))
                            tempSlot = Val(game.Data.StringListObj(StringListTradeRoute).GetData(0, tempFreefolk, 1))

                            If tempSlot = tempTradeID Then
                                newTradeID += 1
                            End If

                        Next
                        If newTradeID > 0 Then
                            tempGoodsList2 = New SimpleList
                            tradeValue2 = Val(game.Data.StringListObj(StringListTrades).GetData(0, tempTradeID, 1))
                            For goodsRow2 = game.Data.StringListObj(StringListTradeGoods).Length To 0 Step -1
                                tempVal1 = Val(game.Data.StringListObj(StringListTradeGoods).Data(goodsRow2, 0))
                                If tempVal1 = tempTradeID Then
                                    tempVal2 = Val(game.Data.StringListObj(StringListTradeGoods).Data(goodsRow2, 1))
                                    tempVal3 = Val(game.Data.StringListObj(StringListTradeGoods).Data(goodsRow2, 2))
                                    tempVal4 = Val(game.Data.StringListObj(StringListTradeGoods).Data(goodsRow2, 3))
                                    If tempVal1 = tempTradeID Then
                                        tempGoodsList2.Add(tempVal2, tempVal3 + tempVal4, 0, 0, 0, 0, 0, True, False)
                                        game.Data.StringListObj(StringListTradeGoods).RemoveRow(goodsRow2)
                                    End If
                                End If
                            Next

                            For iii = 0 To trueTradeList.Counter
                                tempFreefolk = Val(game.Data.StringListObj(StringListZoneData).Data(trueTradeList.Id(iii), 0))
                                tempSlot = Val(game.Data.StringListObj(StringListTradeRoute).GetData(0, tempFreefolk, 1))
                                If tempSlot = tempTradeID Then


                                    For goodsNr4 = 0 To tempGoodsList2.Counter
                                        tempFreefolk = tempGoodsList2.Weight(goodsNr4) / newTradeID
                                        tempItinerary(iii).Add(tempGoodsList2.Id(goodsNr4), tempFreefolk, 0, 0, 0, 0, 0, True, False)
                                    Next
                                    tempFreefolk = tradeValue2 / newTradeID

                                    tempItinerary(iii).Add(-2, tempFreefolk, 0, 0, 0, 0, 0, True, False)
                                End If
                            Next
                        End If
                    End If
                End If
            Next


            ' Both lists are emptied by removing the last row until Length is -1, and all trade
            ' values go to 0, so the rebuild below is the only source of routes, goods and values.
            Do While game.Data.StringListObj(StringListTradeRoute).Length > -1
                game.Data.StringListObj(StringListTradeRoute).RemoveRow(game.Data.StringListObj(StringListTradeRoute).Length)
            Loop
            Do While game.Data.StringListObj(StringListTradeGoods).Length > -1
                game.Data.StringListObj(StringListTradeGoods).RemoveRow(game.Data.StringListObj(StringListTradeGoods).Length)
            Loop

            For n = 0 To game.Data.StringListObj(StringListTrades).Length
                game.Data.StringListObj(StringListTrades).Data(n, 1) = 0.ToString
            Next


            ' Each entry with a trade gets one route row (zone ID, trade ID, regime) unless that
            ' zone and trade pair already exists.
            For n = 0 To trueTradeList.Counter
                tempZone = Val(game.Data.StringListObj(StringListZoneData).Data(trueTradeList.Id(n), 0))
                tempZoneType = Val(game.Data.StringListObj(StringListZoneData).Data(trueTradeList.Id(n), 1))

                If (tempZoneType = 1 Or NavyEnabled) And trueTradeList.Data3(n) > 0 Then

                    If game.Data.StringListObj(StringListTradeRoute).FindRow2(0, tempZone, 1, trueTradeList.Data3(n)) = -1 Then

                        game.Data.StringListObj(StringListTradeRoute).AddRowWithData(tempZone.ToString, trueTradeList.Data3(n).ToString, trueTradeList.Data1(n).ToString)
                        ' MTH_Init runs for a type-2 trade each time a new route row is written
                        ' for it, so once per zone on that trade.
                        If tempZoneType = 2 Then
                            MTH_Init(trueTradeList.Data3(n), False, "", False, False)
                        End If
                    End If

                    ' ID -2 adds to the trade's value column; positive IDs add to goods column 2,
                    ' and the goods row is written fresh when missing. The portions handed out
                    ' were column 2 plus column 3, and all of it lands in column 2.
                    For itinNr = 0 To tempItinerary(n).Counter

                        If tempItinerary(n).Id(itinNr) = -2 Then

                            newTradeID = Val(game.Data.StringListObj(StringListTrades).GetData(0, trueTradeList.Data3(n), 1))
                            If newTradeID < 1 Then
                                newTradeID = 0
                            End If
                            newTradeID += tempItinerary(n).Weight(itinNr)
                            game.Data.StringListObj(StringListTrades).SetData(0, trueTradeList.Data3(n), 1, newTradeID, True)
                        ElseIf tempItinerary(n).Id(itinNr) > 0 Then
                            If game.Data.StringListObj(StringListTradeGoods).FindValue2(0, trueTradeList.Data3(n).ToString, 1, tempItinerary(n).Id(itinNr).ToString) = True Then
                                newTradeID = Val(game.Data.StringListObj(StringListTradeGoods).GetData2(0, trueTradeList.Data3(n), 1, tempItinerary(n).Id(itinNr), 2))
                                newTradeID += tempItinerary(n).Weight(itinNr)
                                game.Data.StringListObj(StringListTradeGoods).SetData2(0, trueTradeList.Data3(n), 1, tempItinerary(n).Id(itinNr), 2, newTradeID, False)
                            Else
                                newTradeID = tempItinerary(n).Weight(itinNr)
                                game.Data.StringListObj(StringListTradeGoods).SetData2(0, trueTradeList.Data3(n), 1, tempItinerary(n).Id(itinNr), 2, newTradeID, True)
                            End If
                        End If
                    Next
                End If

            Next


            ' Trades with no route row left are deleted, going from the last row down so removals
            ' don't shift rows still to be checked.
            For n = game.Data.StringListObj(StringListTrades).Length To 0 Step -1
                tempVal1 = Val(game.Data.StringListObj(StringListTrades).Data(n, 0))
                checkValue = False
                For iii = game.Data.StringListObj(StringListTradeRoute).Length To 0 Step -1
                    tempType = Val(game.Data.StringListObj(StringListTradeRoute).Data(iii, 1))
                    If tempVal1 = tempType Then
                        checkValue = True
                    End If
                Next
                If checkValue = False Then
                    game.Data.StringListObj(StringListTrades).RemoveRow(n)
                End If
            Next
        ElseIf tempBoolAiMarketTrade = True Then
            ' Setup mode. The flag array is sized to the largest assigned trade ID plus 100, and
            ' it makes each trade handled once, at its first entry.
            highestTrade = 0
            For n = 0 To trueTradeList.Counter
                If (trueTradeList.Data3(n) > highestTrade) Then highestTrade = trueTradeList.Data3(n)
            Next


            Dim tempBoolAiExistingTrade(highestTrade + 100) As Boolean

            For n = 0 To trueTradeList.Counter
                tempSlot = trueTradeList.Data3(n)
                If tempSlot > 0 Then
                    If tempBoolAiExistingTrade(tempSlot) = False Then
                        tempBoolAiExistingTrade(tempSlot) = True
                        ' FindRow gives the trade's row index or -1. A missing row is added, with
                        ' "1" in column 2 for type 2, and its index is then the new Length.
                        tempVal1 = Val(game.Data.StringListObj(StringListTrades).FindRow(0, tempSlot))
                        tempZone = Val(game.Data.StringListObj(StringListZoneData).Data(trueTradeList.Id(n), 0))

                        tempZoneType = Val(game.Data.StringListObj(StringListZoneData).Data(trueTradeList.Id(n), 1))

                        If tempZoneType = 1 Or NavyEnabled = True Then

                            If tempVal1 = -1 Then
                                If tempZoneType = 2 Then
                                    game.Data.StringListObj(StringListTrades).AddRowWithData(tempSlot.ToString, 0.ToString, "1")
                                Else
                                    game.Data.StringListObj(StringListTrades).AddRowWithData(tempSlot.ToString, 0.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

                                End If

                                tempVal1 = game.Data.StringListObj(StringListTrades).Length
                            End If

                            ' A type-1 trade gains 200 plus twice the first zone's population.
                            ' Example: pop 150 adds 500.
                            If tempZoneType = 1 Then
                                tempFreefolk = Val(game.Data.StringListObj(StringListGrowth).GetData2(0, tempZone, 1, "pop", 2))
                                If tempVal1 >= 0 Then
                                    newTradeID = Val(game.Data.StringListObj(StringListTrades).Data(tempVal1, 1))
                                    newTradeID += 200 + tempFreefolk * 2
                                    game.Data.StringListObj(StringListTrades).SetData(0, tempSlot, 1, newTradeID, True)
                                End If
                            ElseIf NavyEnabled = True And tempZoneType = 2 Then
                                tempFreefolk = 0
                                tempListNeighbours = helper_GetZoneNeighbourSlots(tempZone)
                                tempNeighbourPop = 0
                                For iii = 0 To tempListNeighbours.Counter
                                    tempZone2 = Val(game.Data.StringListObj(StringListZoneData).Data(tempListNeighbours.Id(iii), 0))

                                    tempPopZone = Val(game.Data.StringListObj(StringListGrowth).GetData2(0, tempZone2, 1, "pop", 2))
                                    tempNeighbourPop += tempPopZone
                                Next
                                If game.Data.Round > 1 Then tempNeighbourPop = 99
                                If tempNeighbourPop > 0 Then
                                    newTradeID = Val(game.Data.StringListObj(StringListTrades).Data(tempVal1, 1))
                                    newTradeID += 500 + CInt(tempNeighbourPop * 0.25)

                                    If newTradeID > 25000 Then
                                        newTradeID = 25000 + (newTradeID - 25000) / 3
                                    End If

                                    If newTradeID > 50000 Then
                                        newTradeID = 50000 + (newTradeID - 50000) / 10
                                    End If

                                    If newTradeID > 99000 Then
                                        newTradeID = 99000
                                    End If

                                    game.Data.StringListObj(StringListTrades).SetData(0, tempSlot, 1, newTradeID, True)
                                End If
                            End If


                            ' The first zone's route row is added. Then every entry on this trade
                            ' gets its route row and adds to newTradeID, which from here on is a
                            ' power figure that sizes the starting goods, not an ID.
                            If game.Data.StringListObj(StringListTradeRoute).FindRow2(0, tempZone, 1, tempSlot) = -1 Then
                                game.Data.StringListObj(StringListTradeRoute).AddRowWithData(tempZone.ToString, tempSlot.ToString, trueTradeList.Data1(n).ToString)
                            End If

                            newTradeID = 0

                            For iii = 0 To trueTradeList.Counter
                                If trueTradeList.Data3(iii) = trueTradeList.Data3(n) Then
                                    tempZone = Val(game.Data.StringListObj(StringListZoneData).Data(trueTradeList.Id(iii), 0))
                                    tempType = Val(game.Data.StringListObj(StringListZoneData).Data(trueTradeList.Id(iii), 1))
                                    tempFreefolk = 0
                                    ' Type-1 members add pop / 3 + workers + freefolk / 6; other
                                    ' types add 0 here.
                                    If tempType = 1 Then
                                        tempFreefolk = Val(game.Data.StringListObj(StringListGrowth).GetData2(0, tempZone, 1, "pop", 2)) / 3
                                        tempFreefolk += CInt(Val(game.Data.StringListObj(StringListGrowth).GetData2(0, tempZone, 1, "worker", 2)))
                                        tempFreefolk += CInt(Val(game.Data.StringListObj(StringListGrowth).GetData2(0, tempZone, 1, "freefolk", 2)) / 6)
                                    End If


                                    newTradeID += tempFreefolk

                                    If game.Data.StringListObj(StringListTradeRoute).FindRow2(0, tempZone, 1, tempSlot) = -1 Then
                                        game.Data.StringListObj(StringListTradeRoute).AddRowWithData(tempZone.ToString, tempSlot.ToString, trueTradeList.Data1(iii).ToString)
                                    End If

                                End If

                                ' Type-2 members add the average, rounded up, of power / 5 over
                                ' neighbouring type-1 zones whose figure is positive. Example:
                                ' neighbours of power 100 and 51 give 20 and 10 (10.2 rounds
                                ' down), so 15 is added. The running total is then eased above
                                ' 25000 and 50000 and capped at 99000.
                                If tempType = 2 And trueTradeList.Data3(iii) = trueTradeList.Data3(n) Then
                                    seaNeighbours = helper_GetZoneNeighbourSlots(tempZone)
                                    tempAvg = 0
                                    tempCount = 0
                                    For ii = 0 To seaNeighbours.Counter
                                        tempZone3 = Val(game.Data.StringListObj(StringListZoneData).Data(seaNeighbours.Id(ii), 0))
                                        tempType3 = Val(game.Data.StringListObj(StringListZoneData).Data(seaNeighbours.Id(ii), 1))
                                        tempFreefolk = 0
                                        If tempType3 = 1 Then
                                            tempFreefolk = Val(game.Data.StringListObj(StringListGrowth).GetData2(0, tempZone3, 1, "pop", 2)) / 3
                                            tempFreefolk += CInt(Val(game.Data.StringListObj(StringListGrowth).GetData2(0, tempZone3, 1, "worker", 2)))
                                            tempFreefolk += CInt(Val(game.Data.StringListObj(StringListGrowth).GetData2(0, tempZone3, 1, "freefolk", 2)) / 6)
                                            tempFreefolk = tempFreefolk / 5
                                        End If

                                        If tempVal1 >= -1 And tempFreefolk > 0 Then
                                            tempAvg += tempFreefolk
                                            tempCount += 1
                                        End If
                                    Next


                                    If tempAvg > 0 Then
                                        tempAvg = Ceiling(tempAvg / tempCount)
                                        tempLimit = Val(game.Data.StringListObj(StringListTrades).Data(tempVal1, 1))
                                        newTradeID += tempAvg
                                        tempLimit += tempAvg * 1
                                    End If

                                    If newTradeID > 25000 Then
                                        newTradeID = 25000 + (newTradeID - 25000) / 3
                                    End If

                                    If newTradeID > 50000 Then
                                        newTradeID = 50000 + (newTradeID - 50000) / 10
                                    End If

                                    If newTradeID > 99000 Then
                                        newTradeID = 99000
                                    End If
                                End If
                                ' Power is floored at 50 after every entry of the trade.
                                newTradeID = Max(50, newTradeID)
                            Next
                            ' tempType still holds the type of the last entry on this trade read
                            ' in the loop, so MTH_Init runs when that entry is type 2.
                            If tempType = 2 Then
                                MTH_Init(tempSlot, False, "", False, False)
                            End If

                            newTradeID = Max(25, newTradeID)
                            ' One starting goods row is written per attitude row. Its good ID is
                            ' column 0, and its amount is column 3 plus column 4 percent of power,
                            ' scaled by a random 20 to 65 percent. Example: 10 + 50% of 200 = 110,
                            ' and a roll of 40 gives 44.
                            For iii = 0 To game.Data.StringListObj(StringListAttitude).Length
                                tempVal1 = Val(game.Data.StringListObj(StringListAttitude).Data(iii, 0))
                                tempVal2 = Val(game.Data.StringListObj(StringListAttitude).Data(iii, 1))
                                tempVal3 = Val(game.Data.StringListObj(StringListAttitude).Data(iii, 2))
                                tempVal4 = Val(game.Data.StringListObj(StringListAttitude).Data(iii, 3))
                                tempVal5 = Val(game.Data.StringListObj(StringListAttitude).Data(iii, 4))
                                tempVal6 = Val(game.Data.StringListObj(StringListAttitude).Data(iii, 5))
                                tempVal7 = Val(game.Data.StringListObj(StringListAttitude).Data(iii, 6))
                                tempVal8 = Val(game.Data.StringListObj(StringListAttitude).Data(iii, 7))
                                tempFreefolk = tempVal4 + CInt(tempVal5 * newTradeID * 0.01)

                                tempFreefolk = tempFreefolk * DrawMod.RandyNumber.Next(20, 66) / 100
                                ' Type-2 trades get at least 1 of every good. The goods row's
                                ' column 3 starts at 0 and attitude column 5 is copied into the
                                ' next column.
                                If tempType = 2 And tempFreefolk < 1 Then tempFreefolk = 1
                                game.Data.StringListObj(StringListTradeGoods).AddRowWithData(tempSlot.ToString, tempVal1.ToString, tempFreefolk.ToString, 0.ToString, tempVal6.ToString)
                            Next
                        End If
                    End If
                End If
            Next

            ' Navy setup only: up to three passes split large flagged trades. A For bound is fixed
            ' when its loop starts, so trades created in one pass are examined only in the next.
            If NavyEnabled = True And tempBoolAiMarketTrade = True Then
                tempSum = 0
                zt = 1
                Do

                    For n = 0 To game.Data.StringListObj(StringListTrades).Length
                        tempVal1 = Val(game.Data.StringListObj(StringListTrades).Data(n, 0))
                        tempID = tempVal1
                        tempVal2 = Val(game.Data.StringListObj(StringListTrades).Data(n, 1))
                        tempVal3 = Val(game.Data.StringListObj(StringListTrades).Data(n, 2))
                        If tempVal3 = 1 Then
                            newTradeID = 0
                            tempFreefolk = 0
                            ' newTradeID counts routes on this trade; tempFreefolk counts routes
                            ' on any flagged trade, this one included.
                            For iii = 0 To game.Data.StringListObj(StringListTradeRoute).Length
                                tempZone = Val(game.Data.StringListObj(StringListTradeRoute).Data(iii, 0))
                                tempType = Val(game.Data.StringListObj(StringListTradeRoute).Data(iii, 1))
                                If tempType = tempVal1 Then
                                    newTradeID += 1
                                    tempFreefolk += 1
                                Else
                                    If tempType > 0 Then
                                        If CInt(Val(game.Data.StringListObj(StringListTrades).GetData(0, tempType, 2))) = 1 Then
                                            tempFreefolk += 1
                                        End If

                                    End If
                                End If
                            Next
                            ' A trade splits when it has more than 8 routes, or more than 3 and
                            ' more than a third of all flagged routes, since And binds tighter
                            ' than Or. Example: 5 of 12 flagged routes qualifies, 4 of 12 does
                            ' not.
                            If newTradeID > 8 Or newTradeID > 3 And newTradeID > tempFreefolk / 3 Then
                                candidateList = New SimpleList
                                ' randomMode is 1 or 2 and chooses whether column 11 or column 10
                                ' ranks the candidates.
                                randomMode = DrawMod.RandyNumber.Next(1, 3)
                                tempPower = 0
                                For iii = 0 To game.Data.StringListObj(StringListTradeRoute).Length
                                    tempZone = Val(game.Data.StringListObj(StringListTradeRoute).Data(iii, 0))
                                    tempType = Val(game.Data.StringListObj(StringListTradeRoute).Data(iii, 1))
                                    If tempType = tempVal1 Then
                                        tempData10 = Val(game.Data.StringListObj(StringListZoneData).GetData(0, tempZone, 10))
                                        tempData11 = Val(game.Data.StringListObj(StringListZoneData).GetData(0, tempZone, 11))
                                        seaBonus = 0
                                        ' Candidates are this trade's route zones with a positive
                                        ' column 10 or 11 that border a zone whose owner maps to
                                        ' regime 2 or higher. Each such neighbour adds pop / 3 +
                                        ' freefolk / 6 + workers to tempPower, the figure for the
                                        ' whole trade; other neighbours of type 2 add 1000 to the
                                        ' ranking bonus.
                                        If tempData10 > 0 Or tempData11 > 0 Then
                                            neighbourList = helper_GetZoneNeighbourSlots(tempZone)
                                            tempBool2 = False
                                            For n2 = 0 To neighbourList.Counter
                                                tempSlot3 = Val(game.Data.StringListObj(StringListZoneData).Data(neighbourList.Id(n2), 0))
                                                tempTitleOwner = Val(game.Data.StringListObj(StringListZoneData).GetData(0, tempSlot3, 8))
                                                tempTitleOwner = game.HandyFunctionsObj.GetRegimeByID(tempTitleOwner)
                                                If tempTitleOwner >= 2 Then
                                                    tempBool2 = True
                                                    tempPower += CInt(Val(game.Data.StringListObj(StringListGrowth).GetData2(0, tempSlot3, 1, "pop", 2)) / 3)
                                                    tempPower += CInt(Val(game.Data.StringListObj(StringListGrowth).GetData2(0, tempSlot3, 1, "freefolk", 2)) / 6)
                                                    tempPower += CInt(Val(game.Data.StringListObj(StringListGrowth).GetData2(0, tempSlot3, 1, "worker", 2)))
                                                Else
                                                    If CInt(Val(game.Data.StringListObj(StringListZoneData).GetData(0, tempSlot3, 1))) = 2 Then seaBonus += 1000
                                                End If
                                            Next
                                            ' The bonus from bordering type-2 zones is capped at
                                            ' 3000, so at most three such neighbours count toward
                                            ' the ranking.
                                            If seaBonus > 3000 Then seaBonus = 3000
                                            If tempBool2 = True Then
                                                If randomMode = 1 Then
                                                    candidateList.Add(tempZone, tempData11 + seaBonus, tempData10, tempData11, 0, 0, 0, True, False)
                                                End If
                                                If randomMode = 2 Then
                                                    candidateList.Add(tempZone, tempData10 + seaBonus, tempData10, tempData11, 0, 0, 0, True, False)
                                                End If
                                            End If

                                        End If
                                    End If
                                Next

                                ' The candidate that comes first after sorting seeds the cluster
                                ' with weight 1. Neighbours on the same trade join with weight 2,
                                ' their neighbours with weight 3 when the trade has more than 6
                                ' routes, and a further ring with weight 4 above 11 routes; FindNr
                                ' keeps each zone once.
                                candidateList.ReverseSortHighSpeed(False)
                                tempList2_2 = New SimpleList
                                tempList2_2.Add(candidateList.Id(0), 1, 0, 0, 0, 0, 0, True, False)
                                neighbourList = helper_GetZoneNeighbourSlots(candidateList.Id(0))

                                For iii = 0 To neighbourList.Counter
                                    tempLimit = Val(game.Data.StringListObj(StringListZoneData).Data(neighbourList.Id(iii), 0))

                                    If game.Data.StringListObj(StringListTradeRoute).FindRow2(0, tempLimit, 1, tempVal1) > -1 Then
                                        If tempList2_2.FindNr(tempLimit, -1, -1, -1, -1, -1) = -1 Then
                                            tempList2_2.Add(tempLimit, 2, 0, 0, 0, 0, 0, True, False)
                                            If newTradeID > 6 Then
                                                tempList2_3 = helper_GetZoneNeighbourSlots(tempLimit)
                                                For nb3 = 0 To tempList2_3.Counter
                                                    tempSlot2 = Val(game.Data.StringListObj(StringListZoneData).Data(tempList2_3.Id(nb3), 0))
                                                    If game.Data.StringListObj(StringListTradeRoute).FindRow2(0, tempSlot2, 1, tempVal1) > -1 Then
                                                        If tempList2_2.FindNr(tempSlot2, -1, -1, -1, -1, -1) = -1 Then
                                                            tempList2_2.Add(tempSlot2, 3, 0, 0, 0, 0, 0, True, False)
                                                            If newTradeID > 11 Then
                                                                tempList2_4 = helper_GetZoneNeighbourSlots(tempSlot2)
                                                                For n2 = 0 To tempList2_4.Counter

                                                                    tempSlot3 = Val(game.Data.StringListObj(StringListZoneData).Data(tempList2_4.Id(n2), 0))
                                                                    If game.Data.StringListObj(StringListTradeRoute).FindRow2(0, tempSlot3, 1, tempVal1) > -1 Then
                                                                        If tempList2_2.FindNr(tempSlot3, -1, -1, -1, -1, -1) = -1 Then
                                                                            tempList2_2.Add(tempSlot3, 4, 0, 0, 0, 0, 0, True, False)

                                                                        End If
                                                                    End If

                                                                Next

                                                            End If

                                                        End If
                                                    End If
                                                Next
                                            End If

                                        End If

                                    End If
                                Next
                                ' Only clusters of five or more zones split off. The cluster is
                                ' sorted, and the new trade takes the next ID above all others.
                                If tempList2_2.Counter >= 4 Then
                                    tempList2_2.SortHighSpeed()
                                    highestTradeID += 1
                                    tempColorName = game.Data.StringListObj(StringListZoneData).GetData(0, tempList2_2.Id(0), 7)
                                    If InStr(tempColorName, "(") > 0 Then
                                        tempColorName = Left(tempColorName, InStr(tempColorName, "(") - 2)
                                    End If
                                    ' The name comes at random from the pool (0 to Counter covers
                                    ' every entry) and is removed from it.
                                    tempCaseNr = DrawMod.RandyNumber.Next(0, ColorList.Counter + 1)
                                    tempColorName = ColorList.Id(tempCaseNr)
                                    ColorList.RemoveNr(tempCaseNr)
                                    ' Value and ships move in the ratio min(cluster size, routes /
                                    ' 2) / routes. Example: value 1000, 10 routes, cluster of 6:
                                    ' min(6, 5) = 5, so 500 value and half the ships move. At
                                    ' least 1 ship moves, and the source is set back to 1 if it
                                    ' would drop below that.
                                    tempValueToMove = tempVal2 * (Min(tempList2_2.Counter + 1, CInt(newTradeID / 2)) / newTradeID)
                                    tempShips = Val(game.Data.StringListObj(StringListLocation).GetData2(0, tempVal1, 1, "ships", 2))
                                    ShipsToMove = tempShips * (Min(tempList2_2.Counter + 1, CInt(newTradeID / 2)) / newTradeID)

                                    If ShipsToMove < 1 Then
                                        ShipsToMove = 1
                                    End If
                                    tempShips -= ShipsToMove
                                    If tempShips < 1 Then tempShips = 1

                                    game.Data.StringListObj(StringListLocation).SetData2(0, tempVal1, 1, "ships", 2, tempShips, True)
                                    game.Data.StringListObj(StringListLocation).SetData2(0, highestTradeID, 1, "ships", 2, ShipsToMove, True)
                                    tempVal2 -= tempValueToMove
                                    game.Data.StringListObj(StringListTrades).SetData(0, tempVal1, 1, tempVal2, False)


                                    game.Data.StringListObj(StringListTrades).AddRowWithData(highestTradeID.ToString, tempValueToMove.ToString, 1.ToString, tempColorName, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

                                    tempFreefolk = 0
                                    newPower = 0

                                    ' The first min(size, routes / 2) cluster zones in sorted
                                    ' order have their route row, found by zone ID, switched to
                                    ' the new trade. newPower sums pop / 3 + freefolk / 6 +
                                    ' workers of their neighbours whose raw owner column 8 is 2 or
                                    ' more.
                                    For iii = 0 To Math.Min(tempList2_2.Counter, CInt(newTradeID / 2) - 1)
                                        tempFreefolk += 1
                                        tempZone = tempList2_2.Id(iii)
                                        game.Data.StringListObj(StringListTradeRoute).SetData(0, tempZone, 1, highestTradeID, False)
                                        neighbourList = helper_GetZoneNeighbourSlots(tempZone)
                                        tempBool4 = False
                                        For n2 = 0 To neighbourList.Counter
                                            tempSlot3 = Val(game.Data.StringListObj(StringListZoneData).Data(neighbourList.Id(n2), 0))
                                            tempTitleOwner = Val(game.Data.StringListObj(StringListZoneData).GetData(0, tempSlot3, 8))
                                            If tempTitleOwner >= 2 Then
                                                tempBool4 = True
                                                newPower += CInt(Val(game.Data.StringListObj(StringListGrowth).GetData2(0, tempSlot3, 1, "pop", 2)) / 3)
                                                newPower += CInt(Val(game.Data.StringListObj(StringListGrowth).GetData2(0, tempSlot3, 1, "freefolk", 2)) / 6)
                                                newPower += CInt(Val(game.Data.StringListObj(StringListGrowth).GetData2(0, tempSlot3, 1, "worker", 2)))
                                            End If
                                        Next

                                    Next
                                    MTH_Init(highestTradeID, False, tempColorName, True, False)

                                    ' The source trade's goods are gathered per good ID for the
                                    ' split below.
                                    goodsSplitList = New SimpleList
                                    For goodsRow3 = game.Data.StringListObj(StringListTradeGoods).Length To 0 Step -1
                                        tempZone3 = Val(game.Data.StringListObj(StringListTradeGoods).Data(goodsRow3, 0))
                                        If tempZone3 = tempID Then
                                            tempType3 = Val(game.Data.StringListObj(StringListTradeGoods).Data(goodsRow3, 1))
                                            tempResourceMin = Val(game.Data.StringListObj(StringListTradeGoods).Data(goodsRow3, 2))
                                            tempResourceMax = Val(game.Data.StringListObj(StringListTradeGoods).Data(goodsRow3, 3))
                                            goodsSplitList.AddWeight(tempType3, tempResourceMin + tempResourceMax, 0, 0, 0, 0, 0, True, False, False)

                                        End If

                                    Next


                                    ' Goods move in the ratio newPower / tempPower, with tempPower
                                    ' at least 2 and newPower at least 1. The ratio applies to
                                    ' column 2 and column 3 alike. Example: 30 / 120 moves a
                                    ' quarter, so 40 units become 30 kept and 10 moved.
                                    If tempPower < 2 Then tempPower = 2

                                    If newPower < 1 Then newPower = 1
                                    freeFolkBonus = newPower / tempPower

                                    For goodsNr5 = 0 To goodsSplitList.Counter

                                        newTradeID = goodsSplitList.Weight(goodsNr5) * freeFolkBonus
                                        tempFreefolk = Val(game.Data.StringListObj(StringListTradeGoods).GetData2(0, tempID, 1, goodsSplitList.Id(goodsNr5), 2))
                                        tempLimit = Val(game.Data.StringListObj(StringListTradeGoods).GetData2(0, tempID, 1, goodsSplitList.Id(goodsNr5), 3))
                                        tempSlot2 = tempFreefolk * freeFolkBonus
                                        tempSlot3 = tempLimit * freeFolkBonus
                                        tempFreefolk -= tempSlot2
                                        tempLimit -= tempSlot3


                                        game.Data.StringListObj(StringListTradeGoods).SetData2(0, tempID, 1, goodsSplitList.Id(goodsNr5), 2, tempFreefolk, False)
                                        game.Data.StringListObj(StringListTradeGoods).SetData2(0, tempID, 1, goodsSplitList.Id(goodsNr5), 3, tempLimit, False)

                                        tempFreefolk = Val(game.Data.StringListObj(StringListTradeGoods).GetData2(0, highestTradeID, 1, goodsSplitList.Id(goodsNr5), 2))
                                        tempLimit = Val(game.Data.StringListObj(StringListTradeGoods).GetData2(0, highestTradeID, 1, goodsSplitList.Id(goodsNr5), 3))

                                        tempFreefolk += tempSlot2
                                        tempLimit += tempSlot3
                                        game.Data.StringListObj(StringListTradeGoods).SetData2(0, highestTradeID, 1, goodsSplitList.Id(goodsNr5), 2, tempFreefolk, True)
                                        game.Data.StringListObj(StringListTradeGoods).SetData2(0, highestTradeID, 1, goodsSplitList.Id(goodsNr5), 3, tempLimit, True)
                                    Next
                                End If

                            End If

                        End If
                    Next
                    ' Three passes in all.
                    zt += 1
                Loop Until zt > 3
            End If
            ' The settings row with key 42 (column 2) tunes the top-up below, which runs only when
            ' that value is 20 or less.
            StringListSettings = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(z, 156, 0, 0))
            tempSettingValue = Val(game.Data.StringListObj(StringListSettings).GetData(0, 42, 2))
            If NavyEnabled = True And tempBoolAiMarketTrade = True And tempSettingValue <= 20 Then
                For n = 0 To game.Data.StringListObj(StringListTrades).Length
                    tempVal1 = Val(game.Data.StringListObj(StringListTrades).Data(n, 0))
                    tempVal2 = Val(game.Data.StringListObj(StringListTrades).Data(n, 1))
                    tempVal3 = Val(game.Data.StringListObj(StringListTrades).Data(n, 2))
                    If tempVal3 = 1 Then
                        newTradeID = 0
                        For iii = 0 To game.Data.StringListObj(StringListTradeRoute).Length
                            tempZone = Val(game.Data.StringListObj(StringListTradeRoute).Data(iii, 0))
                            tempType = Val(game.Data.StringListObj(StringListTradeRoute).Data(iii, 1))
                            If tempType = tempVal1 Then
                                newTradeID += 1
                            End If
                        Next

                        ' Each flagged trade's value is raised to at least 250 + 250 ×
                        ' sqrt(routes), rounded. Example: 4 routes give a floor of 750.
                        tempShipValue = 250 + CInt(Math.Sqrt(newTradeID) * 250)
                        If tempShipValue > tempVal2 Then
                            tempVal2 = tempShipValue
                        End If
                        ' A random 0 to 99 is always added; a setting of 0 or below adds 250 to
                        ' 499 more, and exactly 10 adds 0 to 249 more.
                        tempVal2 += DrawMod.RandyNumber.Next(0, 100)
                        If tempSettingValue <= 0 Then tempVal2 += DrawMod.RandyNumber.Next(250, 500)
                        If tempSettingValue = 10 Then tempVal2 += DrawMod.RandyNumber.Next(0, 250)
                        game.Data.StringListObj(StringListTrades).Data(n, 1) = tempVal2.ToString
                    End If
                Next
            End If


        End If


        ' Flagged trades whose name matches another flagged trade's, ignoring case, take a random
        ' pool name, and passes repeat until one changes nothing. The first one visited from the
        ' end gets renamed, so its partner no longer matches. Renaming needs at least three pool
        ' names left (Counter > 1), so duplicates can stay once the pool runs that low.
        tempBoolRename = True
        Do While tempBoolRename = True
            tempBoolRename = False
            For n = game.Data.StringListObj(StringListTrades).Length To 0 Step -1
                tempVal1 = Val(game.Data.StringListObj(StringListTrades).Data(n, 0))
                tempVal3 = Val(game.Data.StringListObj(StringListTrades).Data(n, 2))
                tempstring = game.Data.StringListObj(StringListTrades).Data(n, 3)
                tempSort = False
                tempString2 = ""
                If tempVal3 = 1 Then
                    For iii = game.Data.StringListObj(StringListTrades).Length To 0 Step -1
                        tempZone = Val(game.Data.StringListObj(StringListTrades).Data(iii, 0))
                        tempType2 = Val(game.Data.StringListObj(StringListTrades).Data(iii, 2))
                        If tempType2 = 1 Then
                            tempParameter = game.Data.StringListObj(StringListTrades).Data(iii, 3)
                            If n <> iii Then
                                If LCase(tempstring) = LCase(tempParameter) And ColorList.Counter > 1 Then
                                    tempSort = True

                                    tempCaseNr = DrawMod.RandyNumber.Next(0, ColorList.Counter + 1)
                                    tempString2 = ColorList.Id(tempCaseNr)
                                    ColorList.RemoveNr(tempCaseNr)
                                    Exit For
                                End If
                            End If
                        End If

                    Next
                    If tempSort = True Then
                        tempBoolRename = True
                        game.Data.StringListObj(StringListTrades).Data(n, 3) = tempString2
                    End If

                End If
            Next

        Loop

        ' Setup mode hands over to TradeAiMarket once all trades, routes and goods exist.
        If tempBoolAiMarketTrade = True Then
            TradeAiMarket()
        End If


    End Sub


End Class
