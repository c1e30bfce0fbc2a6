' Splits zones on the hex map. Helper_NewZone carves a fresh zone out of whichever zone owns a
' given hex, and Helper_NewZone_Extend grows an existing zone at the expense of the zone that owns
' a second hex. Zone membership is the per-hex "Zones" library variable, while per-zone tallies
' such as freeFolk, worker, pop and popCredits live in string-list rows keyed by zone ID, so every
' hex moved between zones also moves its freefolk count between those rows. Helper_NewZone runs
' either a widening ring search or a flood fill with data transfer, depending on whether the old
' zone's location resolves; the Extend variant runs both but changes only hex zones and freeFolk.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Creates a zone anchored at hex (useX, useY) and moves further hexes into it. The hex's Zones
    ''' value before the change is used as the old zone's key throughout, even after the anchor
    ''' itself has been reassigned.
    ''' </summary>
    Sub Helper_NewZone(ByVal useX As Integer, ByVal useY As Integer)
        'This does not deal with hq's in the new zone

        Dim locid As Integer
        Dim xsize As Integer = game.Data.MapObj(0).MapWidth
        Dim ysize As Integer = game.Data.MapObj(0).MapHeight

        Dim Info As String = "SE_Data"

        ' Each handle is resolved by CheckStringlistID inside the "SE_Data" library and then
        ' mapped to an index into game.Data.StringListObj.
        Dim newListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(Info, 289, 0, 0)) 'zoneInfo
        Dim zoneListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(Info, 123, 0, 0)) 'Zones
        Dim hexListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(Info, 160, 0, 0)) 'HexInfo
        Dim regimeListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(Info, 210, 0, 0)) 'regimeEventVar
        Dim nonRegimeHexListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(Info, 157, 0, 0)) 'nonRegimeHexInfo
        Dim locationsWithinHexListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(Info, 143, 0, 0)) 'locationsWithinZone
        Dim workerListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(Info, 148, 0, 0)) 'worker
        Dim pickupListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(Info, 144, 0, 0)) 'pickups
        Dim productionListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(Info, 150, 0, 0)) 'lociProduction
        Dim popListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(Info, 145, 0, 0)) 'population
        Dim foodListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(Info, 146, 0, 0)) 'foodListID
        Dim producedPerLocListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(Info, 147, 0, 0)) 'producedPerLocListID
        Dim tradeListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(Info, 156, 0, 0)) 'buyList
        Dim needsListingID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(Info, 168, 0, 0)) 'needsList
        Dim needsProgressListingID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(Info, 169, 0, 0)) 'needsProgress
        Dim perksListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(Info, 149, 0, 0)) 'Perks
        Dim unitListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(Info, 241, 0, 0)) 'Units
        Dim oilListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(Info, 361, 0, 0)) 'oil
        Dim governorListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(Info, 362, 0, 0)) 'governors
        Dim understudyListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(Info, 298, 0, 0)) '"understudy")
        Dim ZoneNeighbourListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(Info, 371, 0, 0)) '"ZoneNeighbours")

        ' The regime whose turn it is; it picks the filter regime for the new zone row when the
        ' anchor hex has no location.
        Dim regimeID As Integer = game.Data.RegimeObj(game.Data.Turn).id

        Dim libvarZones As Integer = game.Data.FindLibVar("Zones", Info)
        ' hexLibvarID is the old zone's ID; it keeps identifying the old zone's rows after the
        ' anchor hex switches to newZoneID.
        Dim hexLibvarID As Integer = game.Data.MapObj(0).HexObj(useX, useY).GetHexLibVarValue(libvarZones)
        ' Column 6 of a zone row holds its location ID, the same position where AddRowWithData
        ' writes the location ID further down.
        Dim oldLocationID As Integer = Val(game.Data.StringListObj(zoneListID).GetData(0, hexLibvarID, 6))
        Dim oldLocationNumber As Integer = game.HandyFunctionsObj.GetLocationByID(oldLocationID)
        Dim hasLocation As Boolean = False
        Dim oldLocationX As Integer
        Dim oldLocationY As Integer
        ' hasLocation ends up True only when the old zone's location ID does not resolve
        ' (GetLocationByID gives -1 or less), and the old location coordinates then become -1.
        ' Later steps branch on this flag: True runs the ring search and writes a zeroed zoneInfo
        ' row, False runs the flood fill and the worker, pop and attribute transfer.
        If oldLocationNumber > -1 Then
            oldLocationX = game.Data.LocObj(oldLocationNumber).X
            oldLocationY = game.Data.LocObj(oldLocationNumber).Y
        Else
            hasLocation = True
            oldLocationX = -1
            oldLocationY = -1
        End If

        ' The new ID is one above the highest column 0 value in the Zones list; for example, if
        ' the highest existing zone ID is 41, the new zone gets 42.
        Dim newZoneID As Integer = game.Data.StringListObj(zoneListID).GetHighestValue(0, False) + 1

        Dim hexX As Integer
        Dim hexY As Integer
        Dim locationNumber As Integer = game.Data.MapObj(0).HexObj(useX, useY).Location

        ' Column 9 of the old zone row is carried into the new row as its filter regime, unless
        ' the anchor hex has no location.
        Dim filterRegime As Integer = Val(game.Data.StringListObj(zoneListID).GetData(0, hexLibvarID, 9))
        ' With a location on the anchor hex, the new zone row takes that location's ID and name,
        ' and the zone's "city" entry is set to 1. Otherwise the location ID is "-1", the name
        ' comes from the hexNames list through the hex's hexName variable, the filter regime comes
        ' from the current regime's locationsWithinZone row, and "city" is 0. Columns 10 and 11
        ' record the anchor coordinates.
        If locationNumber > -1 Then
            game.Data.StringListObj(zoneListID).AddRowWithData(newZoneID.ToString, "1", "3", "1", "0", "0", game.Data.LocObj(locationNumber).ID.ToString, game.Data.LocObj(locationNumber).Name, game.Data.RegimeObj(game.Data.Turn).id.ToString, filterRegime.ToString, useX.ToString, useY.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
            game.Data.StringListObj(hexListID).SetData2(0, newZoneID, 1, "city", 2, 1, True)
        Else
            filterRegime = Val(game.Data.StringListObj(locationsWithinHexListID).GetData(0, regimeID, 2))
            Dim hexNameListID As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 382, 0, 0)) 'hexNames
            Dim libvar As Integer = game.Data.FindLibVar("hexName", "SE_Data")
            Dim value As Integer = game.Data.MapObj(0).HexObj(useX, useY).GetHexLibVarValue(libvar)
            Dim nameID As String = game.Data.StringListObj(hexNameListID).GetData(0, value, 1)
            game.Data.StringListObj(zoneListID).AddRowWithData(newZoneID.ToString, "1", "3", "1", "0", "0", "-1", nameID, game.Data.RegimeObj(game.Data.Turn).id.ToString, filterRegime.ToString, useX.ToString, useY.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
            game.Data.StringListObj(hexListID).SetData2(0, newZoneID, 1, "city", 2, 0, True)
        End If
        ' The anchor hex is reassigned only after its zone row exists. The ring search below grows
        ' from hexes whose Zones value equals newZoneID, so this hex is its starting point.
        game.Data.MapObj(0).HexObj(useX, useY).SetHexLibVarValue(libvarZones, newZoneID)
        Helper_SetLocationTypeForHex(useX, useY, useX, useY)

        Dim oldFreeFolk As Integer
        Dim newFreeFolk As Integer
        Dim tempLibvarValue As Integer
        ' Moving a hex between zones moves its freefolk from the old zone's "freeFolk" entry to
        ' the new zone's, and the old entry is floored at zero. For example, a hex with 5 freefolk
        ' and an old zone total of 3 adds 5 to the new zone and leaves the old zone at 0.
        Dim libvarFreefolk As Integer = game.Data.FindLibVar("freefolk", Info)
        ' Only the anchor hex's own freefolk is transferred here; the ring search and the flood
        ' fill transfer it for each further hex they move.
        If hasLocation Then
            libvarFreefolk = game.Data.FindLibVar("freefolk", Info)
            tempLibvarValue = game.Data.MapObj(0).HexObj(useX, useY).GetHexLibVarValue(libvarFreefolk)
            If tempLibvarValue > 0 Then
                oldFreeFolk = Val(game.Data.StringListObj(hexListID).GetData2(0, newZoneID, 1, "freeFolk", 2))
                oldFreeFolk += tempLibvarValue
                game.Data.StringListObj(hexListID).SetData2(0, newZoneID, 1, "freeFolk", 2, oldFreeFolk, False)
                newFreeFolk = Val(game.Data.StringListObj(hexListID).GetData2(0, hexLibvarID, 1, "freeFolk", 2))
                newFreeFolk -= tempLibvarValue
                If 0 > newFreeFolk Then
                    newFreeFolk = 0
                End If
                game.Data.StringListObj(hexListID).SetData2(0, hexLibvarID, 1, "freeFolk", 2, newFreeFolk, False)
            End If
        End If

        'check for hexes in the vicinity of location
        If hasLocation Then
            ' Each pass scans the whole map and claims old-zone hexes that meet three tests: they
            ' are strictly closer to the anchor than to the old location, they lie no farther than
            ' searchDistance from the anchor, and they touch a hex already in the new zone. Hexes
            ' are reassigned during the scan, so a hex claimed early in a pass can make later
            ' hexes in the same pass adjacent.
            Dim stillSearching As Boolean = True
            Dim searchDistance As Integer = 1
            Dim foundHex As Boolean
            Dim isLocationHex As Boolean
            ' The loop ends when a pass claims nothing, when an adjacent candidate carries a
            ' location, or once searchDistance passes 19, so at most 19 passes run.
            Do While stillSearching
                foundHex = False
                isLocationHex = False
                For hexX = 0 To game.Data.MapObj(0).MapWidth
                    For hexY = 0 To game.Data.MapObj(0).MapHeight
                        tempLibvarValue = game.Data.MapObj(0).HexObj(hexX, hexY).GetHexLibVarValue(libvarZones)
                        If tempLibvarValue = hexLibvarID Then
                            'this is a hex in the old zone
                            Dim distance As Integer = game.HandyFunctionsObj.Distance(hexX, hexY, 0, oldLocationX, oldLocationY, 0, searchDistance + 1)
                            Dim distance2 As Integer = game.HandyFunctionsObj.Distance(hexX, hexY, 0, useX, useY, 0, searchDistance + 1)
                            ' For example, on the first pass (searchDistance 1), a hex 2 from the
                            ' old location and 1 from the anchor qualifies. A hex equally far from
                            ' both never qualifies, because the comparison is strict.
                            If distance > distance2 And distance < 99 And distance2 <= searchDistance Then
                                Dim adjacent As Boolean = False
                                Dim tempResult As Coordinate
                                Dim tempValue As Integer
                                ' Directions 1 to 6 are the hex's neighbours; neighbours off the
                                ' map are ignored.
                                For i = 1 To 6
                                    tempResult = game.HandyFunctionsObj.HexNeighbour(hexX, hexY, 0, i)
                                    If tempResult.onmap Then
                                        tempValue = game.Data.MapObj(0).HexObj(tempResult.x, tempResult.y).GetHexLibVarValue(libvarZones)
                                        If tempValue = newZoneID Then
                                            adjacent = True
                                        End If
                                    End If
                                Next i
                                If adjacent Then
                                    ' A location hex stops the whole search instead of being
                                    ' skipped, so the ring search never moves a hex that has a
                                    ' location.
                                    If game.Data.MapObj(0).HexObj(hexX, hexY).Location > -1 Then
                                        isLocationHex = True
                                        ' Exit For leaves only the hexY loop; the isLocationHex
                                        ' check after that loop then leaves the hexX loop.
                                        Exit For
                                    Else
                                        foundHex = True
                                        game.Data.MapObj(0).HexObj(hexX, hexY).SetHexLibVarValue(libvarZones, newZoneID)
                                        tempLibvarValue = game.Data.MapObj(0).HexObj(hexX, hexY).GetHexLibVarValue(libvarFreefolk)
                                        If tempLibvarValue > 0 Then
                                            oldFreeFolk = Val(game.Data.StringListObj(hexListID).GetData2(0, newZoneID, 1, "freeFolk", 2))
                                            oldFreeFolk += tempLibvarValue
                                            game.Data.StringListObj(hexListID).SetData2(0, newZoneID, 1, "freeFolk", 2, oldFreeFolk, False)
                                            newFreeFolk = Val(game.Data.StringListObj(hexListID).GetData2(0, hexLibvarID, 1, "freeFolk", 2))
                                            newFreeFolk -= tempLibvarValue
                                            If 0 > newFreeFolk Then
                                                newFreeFolk = 0
                                            End If
                                            game.Data.StringListObj(hexListID).SetData2(0, hexLibvarID, 1, "freeFolk", 2, newFreeFolk, False)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next hexY
                    If isLocationHex Then
                        Exit For
                    End If
                Next hexX
                ' A pass that hit a location hex ends the search even if it also claimed hexes
                ' earlier in that pass.
                If foundHex = False Or isLocationHex Then
                    stillSearching = False
                Else
                    searchDistance += 1
                    If searchDistance > 19 Then
                        stillSearching = False
                    End If
                End If
            Loop
        End If

        ' checkMap marks every hex still in the old zone (the anchor is already excluded).
        ' resultMap is seeded at the old location and expanded by
        ' ExpandValueForSameRegimeWithinMask inside that mask. Every old-zone hex still below 1
        ' afterwards moves to the new zone, and alteredMap records those hexes for the worker
        ' pass.
        If Not hasLocation Then
            'find hexes not connected to the original locating and transfer them to another zone 

            game.DC2AIObj.map = game.Data.MapObj(0)
            ' The AI object is pointed at map 0 and its neighbour table is rebuilt before the
            ' three AIMatrix instances are built from it.
            game.DC2AIObj.SetTempHexNeighbours()
            Dim checkMap As New AIMatrix(game.DC2AIObj)
            Dim resultMap As New AIMatrix(game.DC2AIObj)
            Dim alteredMap As New AIMatrix(game.DC2AIObj)
            For hexX = 0 To game.Data.MapObj(0).MapWidth
                For hexY = 0 To game.Data.MapObj(0).MapHeight
                    tempLibvarValue = game.Data.MapObj(0).HexObj(hexX, hexY).GetHexLibVarValue(libvarZones)
                    checkMap.Value(hexX, hexY) = 0
                    alteredMap.Value(hexX, hexY) = 0
                    If tempLibvarValue = hexLibvarID Then checkMap.Value(hexX, hexY) = 1
                    resultMap.Value(hexX, hexY) = 0
                Next hexY
            Next hexX
            ' The seed decides which part stays in the old zone. It needs real coordinates, which
            ' this branch has because the old location resolved.
            resultMap.Value(oldLocationX, oldLocationY) = 1
            resultMap.ExpandValueForSameRegimeWithinMask(checkMap, 999999)

            For hexX = 0 To game.Data.MapObj(0).MapWidth
                For hexY = 0 To game.Data.MapObj(0).MapHeight
                    tempLibvarValue = game.Data.MapObj(0).HexObj(hexX, hexY).GetHexLibVarValue(libvarZones)
                    If tempLibvarValue = hexLibvarID AndAlso resultMap.Value(hexX, hexY) < 1 Then
                        game.Data.MapObj(0).HexObj(hexX, hexY).SetHexLibVarValue(libvarZones, newZoneID)
                        alteredMap.Value(hexX, hexY) = 1
                        tempLibvarValue = game.Data.MapObj(0).HexObj(hexX, hexY).GetHexLibVarValue(libvarFreefolk)
                        If tempLibvarValue > 0 Then
                            oldFreeFolk = Val(game.Data.StringListObj(hexListID).GetData2(0, newZoneID, 1, "freeFolk", 2))
                            oldFreeFolk += tempLibvarValue
                            game.Data.StringListObj(hexListID).SetData2(0, newZoneID, 1, "freeFolk", 2, oldFreeFolk, False)
                            newFreeFolk = Val(game.Data.StringListObj(hexListID).GetData2(0, hexLibvarID, 1, "freeFolk", 2))
                            newFreeFolk -= tempLibvarValue
                            If 0 > newFreeFolk Then
                                newFreeFolk = 0
                            End If
                            game.Data.StringListObj(hexListID).SetData2(0, hexLibvarID, 1, "freeFolk", 2, newFreeFolk, False)
                        End If
                    End If
                Next hexY
            Next hexX

            'if any locations are in the new zone then move specific location related variables (for now, just workers/pops, but could be other things like local garrisons
            'there are moments when locations could be duplicated this way, simply due to how long the changes might take place i.e. initially work on creating a new zone within an old zone, but then extend out to create a larger zone. Each time, zone infrastructure gets moved to the "new" zone, and at the end of the process, because all hexes are attributed to a single zone, only 1 copy of the location infrastructure will exist.
            Dim workerLoopA As Integer
            Dim workerZoneID As Integer
            Dim workerLocationID As Integer
            Dim workerX As Integer
            Dim workerY As Integer
            Dim workerLocationNumber As Integer
            Dim poolWorkers As Integer
            ' Worker rows are scanned by index. Columns 3 and 4 give the worker's hex, column 1
            ' its location ID, and column 9 is the key SetData uses to find the row to update.
            For workerLoopA = 0 To game.Data.StringListObj(workerListID).Length
                workerX = Val(game.Data.StringListObj(workerListID).Data(workerLoopA, 3))
                workerY = Val(game.Data.StringListObj(workerListID).Data(workerLoopA, 4))
                If workerX = useX And workerY = useY Then
                    'the worker is in the new zone
                    workerLocationID = Val(game.Data.StringListObj(workerListID).Data(workerLoopA, 1))
                    ' Column 5 of the pickups row for the worker's location selects what moves: a
                    ' value of 1 moves "worker" points, and any other value moves "pop" points.
                    workerLocationNumber = Val(game.Data.StringListObj(pickupListID).GetData(0, workerLocationID, 5))
                    workerZoneID = Val(game.Data.StringListObj(workerListID).Data(workerLoopA, 9))
                    ' The matched worker row gets newZoneID in column 0 and 0 in column 14.
                    game.Data.StringListObj(workerListID).SetData(9, workerZoneID, 0, newZoneID, False)
                    game.Data.StringListObj(workerListID).SetData(9, workerZoneID, 14, 0, False)
                    ' The amount to move is the workerPoints sum from the food list plus the
                    ' workerPoints sum from the population list for that location.
                    If workerLocationNumber = 1 Then
                        'military
                        poolWorkers = Val(game.Data.StringListObj(foodListID).GetData2(0, workerLocationID, 3, "workerPoints", 4)) 'pool (3) and od (4)
                        poolWorkers += CInt(Val(game.Data.StringListObj(popListID).GetData2(0, workerLocationID, 2, "workerPoints", 3))) 'pop pool (2) and sum od (3)
                        ' The move is capped at what the old zone holds. For example, 8 pool
                        ' points against an old zone worker total of 5 moves 5, leaving the old
                        ' zone at 0 and adding 5 to the new zone.
                        If poolWorkers > 0 Then
                            oldFreeFolk = Val(game.Data.StringListObj(hexListID).GetData2(0, hexLibvarID, 1, "worker", 2))
                            newFreeFolk = Val(game.Data.StringListObj(hexListID).GetData2(0, newZoneID, 1, "worker", 2))
                            If poolWorkers > oldFreeFolk Then poolWorkers = oldFreeFolk
                            If poolWorkers > 0 Then
                                newFreeFolk = newFreeFolk + poolWorkers
                                game.Data.StringListObj(hexListID).SetData2(0, newZoneID, 1, "worker", 2, newFreeFolk, True)
                                oldFreeFolk = oldFreeFolk - poolWorkers
                                game.Data.StringListObj(hexListID).SetData2(0, hexLibvarID, 1, "worker", 2, oldFreeFolk, True)
                            End If
                        End If
                    Else
                        ' Same transfer as the branch above, but it sums popPoints and moves the
                        ' zones' "pop" entries.
                        poolWorkers = Val(game.Data.StringListObj(foodListID).GetData2(0, workerLocationID, 3, "popPoints", 4)) 'pool (3) and od (4)
                        poolWorkers += CInt(Val(game.Data.StringListObj(popListID).GetData2(0, workerLocationID, 2, "popPoints", 3))) 'pop pool (2) and sum od (3)
                        If poolWorkers > 0 Then
                            oldFreeFolk = Val(game.Data.StringListObj(hexListID).GetData2(0, hexLibvarID, 1, "pop", 2))
                            newFreeFolk = Val(game.Data.StringListObj(hexListID).GetData2(0, newZoneID, 1, "pop", 2))
                            If poolWorkers > oldFreeFolk Then poolWorkers = oldFreeFolk
                            If poolWorkers > 0 Then
                                newFreeFolk = newFreeFolk + poolWorkers
                                game.Data.StringListObj(hexListID).SetData2(0, newZoneID, 1, "pop", 2, newFreeFolk, True)
                                oldFreeFolk = oldFreeFolk - poolWorkers
                                game.Data.StringListObj(hexListID).SetData2(0, hexLibvarID, 1, "pop", 2, oldFreeFolk, True)
                            End If
                        End If
                    End If
                    'and then rejiggy the object's role/spread to global
                ElseIf alteredMap.Value(workerX, workerY) > 0 Then
                    ' Workers on the other moved hexes switch zone and get
                    ' Helper_SetLocationTypeForHex rerun for their hex, but they carry no worker
                    ' or pop points with them.
                    workerZoneID = Val(game.Data.StringListObj(workerListID).Data(workerLoopA, 9))
                    game.Data.StringListObj(workerListID).SetData(9, workerZoneID, 0, newZoneID, False)
                    game.Data.StringListObj(workerListID).SetData(9, workerZoneID, 14, 0, False)
                    Helper_SetLocationTypeForHex(workerX, workerY, workerX, workerY)
                End If
            Next workerLoopA

            'try to share pop credits/food based upon mils in the new zone and in the area where the locations were before
            Dim oldValue As Integer
            Dim newValue As Integer
            Dim milsInArea As Integer
            ' The new zone's share is its pop as a percentage of both zones' pop. For example, old
            ' pop 30 and new pop 10 give 10*100/40 = 25, so a popCredits total of 200 becomes 150
            ' for the old zone and 50 for the new one. The / operator divides in floating point
            ' and the Integer assignment rounds the result. When the combined pop is zero, nothing
            ' is split.
            oldValue = Val(game.Data.StringListObj(hexListID).GetData2(0, hexLibvarID, 1, "pop", 2))
            newValue = Val(game.Data.StringListObj(hexListID).GetData2(0, newZoneID, 1, "pop", 2))
            If oldValue + newValue <> 0 Then
                milsInArea = newValue * 100 / (oldValue + newValue)
            Else
                milsInArea = 0
            End If
            If milsInArea > 0 Then
                oldValue = Val(game.Data.StringListObj(hexListID).GetData2(0, hexLibvarID, 1, "popCredits", 2))
                newValue = oldValue * milsInArea / 100
                oldValue -= newValue
                game.Data.StringListObj(hexListID).SetData2(0, hexLibvarID, 1, "popCredits", 2, oldValue, True)
                game.Data.StringListObj(hexListID).SetData2(0, newZoneID, 1, "popCredits", 2, newValue, True)

                oldValue = Val(game.Data.StringListObj(hexListID).GetData2(0, hexLibvarID, 1, "privateFood", 2))
                newValue = oldValue * milsInArea / 100
                oldValue -= newValue
                game.Data.StringListObj(hexListID).SetData2(0, hexLibvarID, 1, "privateFood", 2, oldValue, True)
                game.Data.StringListObj(hexListID).SetData2(0, newZoneID, 1, "privateFood", 2, newValue, True)
            End If

            ' These attributes are copied, not split, so the new zone starts with the same
            ' workerHapiness, popHapiness, cas, popLoyalty, militancy, culture, popHunger and
            ' workerHunger as the old zone.
            oldValue = Val(game.Data.StringListObj(hexListID).GetData2(0, hexLibvarID, 1, "workerHapiness", 2))
            game.Data.StringListObj(hexListID).SetData2(0, newZoneID, 1, "workerHapiness", 2, oldValue, True)

            oldValue = Val(game.Data.StringListObj(hexListID).GetData2(0, hexLibvarID, 1, "popHapiness", 2))
            game.Data.StringListObj(hexListID).SetData2(0, newZoneID, 1, "popHapiness", 2, oldValue, True)

            oldValue = Val(game.Data.StringListObj(hexListID).GetData2(0, hexLibvarID, 1, "cas", 2))
            game.Data.StringListObj(hexListID).SetData2(0, newZoneID, 1, "cas", 2, oldValue, True)

            oldValue = Val(game.Data.StringListObj(hexListID).GetData2(0, hexLibvarID, 1, "popLoyalty", 2))
            game.Data.StringListObj(hexListID).SetData2(0, newZoneID, 1, "popLoyalty", 2, oldValue, True)

            oldValue = Val(game.Data.StringListObj(hexListID).GetData2(0, hexLibvarID, 1, "militancy", 2))
            game.Data.StringListObj(hexListID).SetData2(0, newZoneID, 1, "militancy", 2, oldValue, True)

            oldValue = Val(game.Data.StringListObj(hexListID).GetData2(0, hexLibvarID, 1, "culture", 2))
            game.Data.StringListObj(hexListID).SetData2(0, newZoneID, 1, "culture", 2, oldValue, True)

            oldValue = Val(game.Data.StringListObj(hexListID).GetData2(0, hexLibvarID, 1, "popHunger", 2))
            game.Data.StringListObj(hexListID).SetData2(0, newZoneID, 1, "popHunger", 2, oldValue, True)
            oldValue = Val(game.Data.StringListObj(hexListID).GetData2(0, hexLibvarID, 1, "workerHunger", 2))
            game.Data.StringListObj(hexListID).SetData2(0, newZoneID, 1, "workerHunger", 2, oldValue, True)
            ' If the old zone row holds a positive location ID that resolves and the anchor hex
            ' has a location, the anchor's location inherits the old location's HQ.
            oldValue = Val(game.Data.StringListObj(zoneListID).GetData(0, hexLibvarID, 6))
            If oldValue > 0 Then
                oldValue = game.HandyFunctionsObj.GetLocationByID(oldValue)
                If oldValue > -1 And locationNumber > -1 Then
                    game.Data.LocObj(locationNumber).HQ = game.Data.LocObj(oldValue).HQ
                End If
            End If

            ' zoneInfo rows are keyed by zone ID in column 0. The new row's index is read as
            ' Length after the AddRow call. Columns 1 to 11 are copied from the old zone's row,
            ' then columns 6 to 8 are reset to "0"; if the old zone has no zoneInfo row, all
            ' eleven columns are "0".
            oldValue = game.Data.StringListObj(newListID).FindRow(0, hexLibvarID)
            game.Data.StringListObj(newListID).AddRow(game.Data.StringListObj(newListID).Length)
            newValue = game.Data.StringListObj(newListID).Length
            game.Data.StringListObj(newListID).Data(newValue, 0) = newZoneID.ToString
            If oldValue > -1 Then
                For locid = 1 To 11
                    game.Data.StringListObj(newListID).Data(newValue, locid) = game.Data.StringListObj(newListID).Data(oldValue, locid)
                Next locid
                game.Data.StringListObj(newListID).Data(newValue, 6) = "0"
                game.Data.StringListObj(newListID).Data(newValue, 7) = "0"
                game.Data.StringListObj(newListID).Data(newValue, 8) = "0"
            Else
                For locid = 1 To 11
                    game.Data.StringListObj(newListID).Data(newValue, locid) = "0"
                Next locid
            End If
        End If

        ' When the old location did not resolve, the new zone gets an all-zero zoneInfo row
        ' instead.
        If hasLocation Then
            game.Data.StringListObj(newListID).AddRow(game.Data.StringListObj(newListID).Length)
            Dim newValue As Integer = game.Data.StringListObj(newListID).Length
            game.Data.StringListObj(newListID).Data(newValue, 0) = newZoneID.ToString
            'initialise below
            'need a manual update list to support this
            For locid = 1 To 11
                game.Data.StringListObj(newListID).Data(newValue, locid) = "0"
            Next locid
        End If

    End Sub

    ''' <summary>
    ''' Grows the zone that owns (useX, useY) at the expense of the zone that owns (oldX, oldY). A
    ''' ring search first claims nearby old-zone land hexes, then a flood fill from (oldX, oldY)
    ''' hands any cut-off old-zone hexes to the growing zone. No zone row, worker, pop or zoneInfo
    ''' data is touched; only hex Zones values and freeFolk totals change.
    ''' </summary>
    Sub Helper_NewZone_Extend(ByVal useX As Integer, ByVal useY As Integer, ByVal oldX As Integer, ByVal oldY As Integer)
        'Might be some issues if a zone is created that has no hqs.

        Dim tempLibvarValue As Integer
        Dim xsize As Integer = game.Data.MapObj(0).MapWidth
        Dim ysize As Integer = game.Data.MapObj(0).MapHeight

        Dim Info As String = "SE_Data"

        Dim newListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(Info, 289, 0, 0)) 'zoneInfo
        Dim zoneListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(Info, 123, 0, 0)) 'Zones
        Dim hexListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(Info, 160, 0, 0)) 'HexInfo
        Dim regimeListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(Info, 210, 0, 0)) 'regimeEventVar
        Dim nonRegimeHexListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(Info, 157, 0, 0)) 'nonRegimeHexInfo
        Dim locationsWithinHexListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(Info, 143, 0, 0)) 'locationsWithinZone
        Dim workerListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(Info, 148, 0, 0)) 'worker
        Dim pickupListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(Info, 144, 0, 0)) 'pickups
        Dim productionListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(Info, 150, 0, 0)) 'lociProduction
        Dim popListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(Info, 145, 0, 0)) 'population
        Dim foodListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(Info, 146, 0, 0)) 'foodListID
        Dim producedPerLocListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(Info, 147, 0, 0)) 'producedPerLocListID
        Dim tradeListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(Info, 156, 0, 0)) 'buyList
        Dim needsListingID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(Info, 168, 0, 0)) 'needsList
        Dim needsProgressListingID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(Info, 169, 0, 0)) 'needsProgress
        Dim perksListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(Info, 149, 0, 0)) 'Perks
        Dim unitListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(Info, 241, 0, 0)) 'Units
        Dim oilListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(Info, 361, 0, 0)) 'oil
        Dim governorListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(Info, 362, 0, 0)) 'governors
        Dim understudyListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(Info, 298, 0, 0)) '"understudy")
        Dim ZoneNeighbourListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(Info, 371, 0, 0)) '"ZoneNeighbours")

        Dim regimeID As Integer = game.Data.RegimeObj(game.Data.Turn).id

        Dim libvarZones As Integer = game.Data.FindLibVar("Zones", Info)
        Dim oldValue As Integer
        ' Passing -1 for either old coordinate makes oldValue -1, so only hexes whose Zones value
        ' is -1 are treated as the old zone.
        If oldX = -1 Or oldY = -1 Then
            oldValue = -1
        Else
            oldValue = game.Data.MapObj(0).HexObj(oldX, oldY).GetHexLibVarValue(libvarZones)
        End If

        ' newValue is the growing zone's ID, read from the anchor hex, which this method never
        ' reassigns.
        Dim newValue As Integer = game.Data.MapObj(0).HexObj(useX, useY).GetHexLibVarValue(libvarZones)
        Dim locationNumber As Integer = game.Data.MapObj(0).HexObj(useX, useY).Location
        Dim libvarFreefolk As Integer = game.Data.FindLibVar("freefolk", Info)
        Dim libvarPerk As Integer = game.Data.FindLibVar("perk", Info)

        'check for hexes in the vicinity of location
        Dim searchDistance As Integer
        Dim hexX As Integer
        Dim hexY As Integer
        Dim stillSearching As Boolean = True
        Dim searchDistance2 As Integer = 1
        Dim foundHex As Boolean
        Dim isLocationHex As Boolean
        ' The ring search here works like the one in Helper_NewZone. searchDistance is the column
        ' index and searchDistance2 is the ring radius. Sea hexes are skipped as candidates and do
        ' not count as neighbours of the growing zone. The loop stops on a pass that claims
        ' nothing, on a blocking hex, or after radius 19.
        Do While stillSearching
            foundHex = False
            isLocationHex = False
            For searchDistance = 0 To game.Data.MapObj(0).MapWidth
                For hexY = 0 To game.Data.MapObj(0).MapHeight
                    If game.HandyFunctionsObj.IsHexSea(searchDistance, hexY, 0) Then Continue For
                    tempLibvarValue = game.Data.MapObj(0).HexObj(searchDistance, hexY).GetHexLibVarValue(libvarZones)
                    If tempLibvarValue = oldValue Then
                        'this is a hex in the old zone
                        Dim distance As Integer = game.HandyFunctionsObj.Distance(searchDistance, hexY, 0, oldX, oldY, 0, searchDistance2 + 1)
                        Dim distance2 As Integer = game.HandyFunctionsObj.Distance(searchDistance, hexY, 0, useX, useY, 0, searchDistance2 + 1)
                        ' The test is strict: a hex equally far from (oldX, oldY) and (useX, useY)
                        ' stays in the old zone.
                        If distance > distance2 And distance < 99 And distance2 <= searchDistance2 Then
                            Dim adjacent As Boolean = False
                            Dim tempResult As Coordinate
                            Dim tempValue As Integer
                            For i = 1 To 6
                                tempResult = game.HandyFunctionsObj.HexNeighbour(searchDistance, hexY, 0, i)
                                If tempResult.onmap Then
                                    tempValue = game.Data.MapObj(0).HexObj(tempResult.x, tempResult.y).GetHexLibVarValue(libvarZones)
                                    If tempValue = newValue And Not game.HandyFunctionsObj.IsHexSea(tempResult.x, tempResult.y, 0) Then
                                        adjacent = True
                                    End If
                                End If
                            Next i
                            If adjacent Then
                                'This is a hex which is adjacent to the location/hex which has been changed
                                Dim perkHexId As Integer = game.Data.MapObj(0).HexObj(searchDistance, hexY).GetHexLibVarValue(libvarPerk)
                                If game.Data.MapObj(0).HexObj(searchDistance, hexY).Location > -1 Then
                                    isLocationHex = True
                                    Exit For
                                Else
                                    If perkHexId > 0 Then
                                        isLocationHex = True
                                        Exit For
                                    Else
                                        foundHex = True
                                        game.Data.MapObj(0).HexObj(searchDistance, hexY).SetHexLibVarValue(libvarZones, newValue)
                                        tempLibvarValue = game.Data.MapObj(0).HexObj(searchDistance, hexY).GetHexLibVarValue(libvarFreefolk)
                                        If tempLibvarValue > 0 Then
                                            Dim oldFreeFolk As Integer = Val(game.Data.StringListObj(hexListID).GetData2(0, newValue, 1, "freeFolk", 2))
                                            oldFreeFolk += tempLibvarValue
                                            game.Data.StringListObj(hexListID).SetData2(0, newValue, 1, "freeFolk", 2, oldFreeFolk, False)
                                            Dim newFreeFolk As Integer = Val(game.Data.StringListObj(hexListID).GetData2(0, oldValue, 1, "freeFolk", 2))
                                            newFreeFolk -= tempLibvarValue
                                            If 0 > newFreeFolk Then
                                                newFreeFolk = 0
                                            End If
                                            game.Data.StringListObj(hexListID).SetData2(0, oldValue, 1, "freeFolk", 2, newFreeFolk, False)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next hexY
                If isLocationHex Then
                    Exit For
                End If
            Next searchDistance
            ' A blocking hex ends the search even if earlier hexes in the same pass were claimed.
            If foundHex = False Or isLocationHex Then
                stillSearching = False
            Else
                searchDistance2 += 1
                If searchDistance2 > 19 Then
                    stillSearching = False
                End If
            End If
        Loop

        'find hexes of the old zone no longer connected to it and transfer them to the new zone
        game.DC2AIObj.map = game.Data.MapObj(0)
        ' checkMap marks the hexes still in the old zone, and resultMap is seeded at (oldX, oldY)
        ' when oldX is not -1. Every old-zone hex left below 1 after the expansion moves to the
        ' growing zone.
        game.DC2AIObj.SetTempHexNeighbours()
        Dim checkMap As New AIMatrix(game.DC2AIObj)
        Dim resultMap As New AIMatrix(game.DC2AIObj)
        Dim alteredMap As New AIMatrix(game.DC2AIObj)
        For hexX = 0 To game.Data.MapObj(0).MapWidth
            For hexY = 0 To game.Data.MapObj(0).MapHeight
                tempLibvarValue = game.Data.MapObj(0).HexObj(hexX, hexY).GetHexLibVarValue(libvarZones)
                checkMap.Value(hexX, hexY) = 0
                alteredMap.Value(hexX, hexY) = 0
                If tempLibvarValue = oldValue Then checkMap.Value(hexX, hexY) = 1
                resultMap.Value(hexX, hexY) = 0
            Next hexY
        Next hexX
        If oldX > -1 Then
            resultMap.Value(oldX, oldY) = 1
        End If
        resultMap.ExpandValueForSameRegimeWithinMask(checkMap, 999999)

        For hexX = 0 To game.Data.MapObj(0).MapWidth
            For hexY = 0 To game.Data.MapObj(0).MapHeight
                tempLibvarValue = game.Data.MapObj(0).HexObj(hexX, hexY).GetHexLibVarValue(libvarZones)
                If tempLibvarValue = oldValue AndAlso resultMap.Value(hexX, hexY) < 1 Then
                    game.Data.MapObj(0).HexObj(hexX, hexY).SetHexLibVarValue(libvarZones, newValue)
                    alteredMap.Value(hexX, hexY) = 1
                    tempLibvarValue = game.Data.MapObj(0).HexObj(hexX, hexY).GetHexLibVarValue(libvarFreefolk)
                    ' Freefolk moves with each hex as in the ring search: it is added to the
                    ' growing zone and subtracted from the old zone, and the old zone is floored
                    ' at zero.
                    If tempLibvarValue > 0 Then
                        Dim oldFreeFolk As Integer = Val(game.Data.StringListObj(hexListID).GetData2(0, newValue, 1, "freeFolk", 2))
                        oldFreeFolk += tempLibvarValue
                        game.Data.StringListObj(hexListID).SetData2(0, newValue, 1, "freeFolk", 2, oldFreeFolk, False)
                        Dim newFreeFolk As Integer = Val(game.Data.StringListObj(hexListID).GetData2(0, oldValue, 1, "freeFolk", 2))
                        newFreeFolk -= tempLibvarValue
                        If 0 > newFreeFolk Then
                            newFreeFolk = 0
                        End If
                        game.Data.StringListObj(hexListID).SetData2(0, oldValue, 1, "freeFolk", 2, newFreeFolk, False)
                    End If
                End If
            Next hexY
        Next hexX

    End Sub

End Class
