' Picks map hexes for civilian sites in a zone and scales AI weights by how many turns of
' resources a hex has left. The three site pickers share one path. Each reads the "Zones" hex
' variable into a matrix and scans every hex of map 0, keeping those in the zone or only the one
' target hex. It adds qualifying hexes to a SimpleList keyed ix * 1000 + iy, passes the list
' through Helper_GetBestSafeHexes and reverse sorts it. It then returns entry 0 as a Coordinate
' carrying the weight in data1, or a Coordinate with onmap False when the list is empty. The CL
' argument, created when Nothing, names hexes to leave out. Helper_GetBestMine can also run a move
' prediction from the zone origin, so it saves and restores the shared EditObj TempValue(0) and
' TempCameFrom(0) arrays around its scan.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Every candidate gets the same weight of 100, so which hex wins depends only on what
    ''' Helper_GetBestSafeHexes returns and on ReverseSort. A hex qualifies when it has no location
    ''' and its landscape type is one of the fixed set tested below.
    ''' </summary>
    Public Function Helper_GetBestMountain(dataLib As String, randomLib As String, zoneId As Integer, Optional tarX As Integer = -1, Optional tarY As Integer = -1, Optional ByRef CL As CoordList = Nothing) As Coordinate
        Dim tmpInt As Integer
        Dim i As Integer
        Dim ix As Integer
        Dim iy As Integer
        Dim tmpSList As SimpleList
        Dim landType As Integer
        Dim ok As Integer
        Dim maxX As Integer
        Dim maxY As Integer
        Dim matZone As New AIMatrix(game.DC2AIObj)
        maxX = game.Data.MapObj(0).MapWidth
        maxY = game.Data.MapObj(0).MapHeight

        ' An empty CL excludes no hex, so callers that pass nothing get every qualifying hex
        ' considered.
        If IsNothing(CL) = True Then
            CL = New CoordList
        End If

        ' The loops run from 0 to MapWidth and 0 to MapHeight inclusive, so the matrix and the hex
        ' array are read at those upper indexes too.
        tmpInt = game.Data.FindLibVar("Zones", dataLib)
        For ix = 0 To maxX
            For iy = 0 To maxY
                matZone.Value(ix, iy) = game.Data.MapObj(0).HexObj(ix, iy).GetHexLibVarValue(tmpInt)
            Next
        Next

        tmpSList = New SimpleList
        For ix = 0 To maxX
            For iy = 0 To maxY
                ' With tarX at -1 every hex of the zone passes. Otherwise only the exact hex
                ' (tarX, tarY) passes, and only if it also lies in zoneId.
                If matZone.Value(ix, iy) = zoneId And (tarX = -1 Or (tarX = ix And tarY = iy)) Then
                    ' Hexes that already hold a location, meaning Location is not -1, are never
                    ' offered here, even when they are the requested target.
                    If game.Data.MapObj(0).HexObj(ix, iy).Location = -1 Then
                        landType = game.Data.MapObj(0).HexObj(ix, iy).LandscapeType
                        ok = 0

                        If landType = 6 Or landType = 7 Or landType = 16 Or landType = 17 Or landType = 18 Or landType = 25 Or landType = 26 Or landType = 29 Then
                            ok = 1
                        End If

                        If ok = 1 Then
                            If CL.Exists(ix, iy, 0) = False Then

                                ' The key packs both coordinates: hex (12, 7) gets 12007. The key
                                ' is unique while iy stays below 1000. Data1 and Data2 carry x and
                                ' y, so the result is read back without unpacking the key.
                                tmpSList.Add(ix * 1000 + iy, 100, ix, iy, 0, 0, 0, True, False)
                            End If
                        End If
                    End If
                End If
            Next
        Next

        ' The list is replaced by whatever Helper_GetBestSafeHexes returns, so only hexes it keeps
        ' can be chosen.
        tmpSList = Helper_GetBestSafeHexes(tmpSList)

        ' A Counter of -1 means the list is empty. After ReverseSort, index 0 is taken as the best
        ' entry.
        If tmpSList.Counter > -1 Then
            tmpSList.ReverseSort()
            ix = tmpSList.Data1(0)
            iy = tmpSList.Data2(0)
            Dim TmpCoord As New Coordinate
            TmpCoord.onmap = True
            TmpCoord.x = ix
            TmpCoord.y = iy
            ' data1 hands the winning weight back to the caller, here always 100.
            TmpCoord.data1 = tmpSList.Weight(0)
            Return TmpCoord
        Else
            Dim TmpCoord As New Coordinate
            ' onmap False is the only signal that no hex qualified. x and y stay at their defaults
            ' and must not be used.
            TmpCoord.onmap = False
            Return TmpCoord
        End If

    End Function

    ''' <summary>
    ''' Same scan as Helper_GetBestMountain, but the only test that admits a hex is IsHexNextToSea
    ''' on map 0, and the landscape type plays no part. Every candidate again gets weight 100.
    ''' </summary>
    Public Function Helper_GetBestWaterPurification(dataLib As String, randomLib As String, zoneId As Integer, Optional tarX As Integer = -1, Optional tarY As Integer = -1, Optional ByRef CL As CoordList = Nothing) As Coordinate
        Dim tmpInt As Integer
        Dim i As Integer
        Dim ix As Integer
        Dim iy As Integer
        Dim tmpSList As SimpleList
        Dim landType As Integer
        Dim ok As Integer
        Dim maxX As Integer
        Dim maxY As Integer
        Dim matZone As New AIMatrix(game.DC2AIObj)
        maxX = game.Data.MapObj(0).MapWidth
        maxY = game.Data.MapObj(0).MapHeight

        If IsNothing(CL) = True Then
            CL = New CoordList
        End If

        tmpInt = game.Data.FindLibVar("Zones", dataLib)
        For ix = 0 To maxX
            For iy = 0 To maxY
                matZone.Value(ix, iy) = game.Data.MapObj(0).HexObj(ix, iy).GetHexLibVarValue(tmpInt)
            Next
        Next

        tmpSList = New SimpleList
        Dim hasRiver As Boolean
        For ix = 0 To maxX
            For iy = 0 To maxY
                If matZone.Value(ix, iy) = zoneId And (tarX = -1 Or (tarX = ix And tarY = iy)) Then
                    ' When a target hex is given, it is accepted even if a location already stands
                    ' on it. In an open scan, occupied hexes are skipped.
                    If game.Data.MapObj(0).HexObj(ix, iy).Location = -1 Or tarX > -1 Then
                        landType = game.Data.MapObj(0).HexObj(ix, iy).LandscapeType
                        ok = 0
                        hasRiver = False
                        For i = 0 To 5
                            landType = game.Data.MapObj(0).HexObj(ix, iy).RiverType(i)
                            If landType >= 0 And landType <> 4 And landType <> 5 And landType <> 10 And landType <> 11 Then
                                hasRiver = True
                            End If
                        Next
                        ' ok becomes 1 only through this sea check, so an inland hex is never
                        ' returned, whatever its river sides hold.
                        If game.HandyFunctionsObj.IsHexNextToSea(ix, iy, 0) = True Then
                            ok = 1
                        End If

                        If ok = 1 Then
                            If CL.Exists(ix, iy, 0) = False Then

                                tmpSList.Add(ix * 1000 + iy, 100, ix, iy, 0, 0, 0, True, False)
                            End If
                        End If
                    End If
                End If
            Next
        Next

        tmpSList = Helper_GetBestSafeHexes(tmpSList)

        If tmpSList.Counter > -1 Then
            tmpSList.ReverseSort()
            ix = tmpSList.Data1(0)
            iy = tmpSList.Data2(0)
            Dim TmpCoord As New Coordinate
            TmpCoord.onmap = True
            TmpCoord.x = ix
            TmpCoord.y = iy
            TmpCoord.data1 = tmpSList.Weight(0)
            Return TmpCoord
        Else
            Dim TmpCoord As New Coordinate
            TmpCoord.onmap = False
            Return TmpCoord
        End If

    End Function

    ''' <summary>
    ''' Helper function for modifying the weight given to a civilian asset when its considering mine, well or such.
    ''' </summary>
    Public Function Helper_ModifyWeightForNumberOfTurnOfReservesLeft(weight As Integer, iX As Integer, iY As Integer, assetTypeId As Integer) As Integer
        ' Reads the hex's MiningReserve and the asset's draw count, then finds the asset's row in
        ' string list 147. Only a row whose column 2 equals 2 changes the weight. For that row,
        ' turns left is num = reserve / column 4, and the weight is multiplied once per draw by a
        ' factor chosen from num. Example: reserve 500 and 50 per draw give num 10 and factor 0.3,
        ' so with 2 draws a weight of 1000 becomes 300 and then 90. If no such row exists, the
        ' loop ends without Return and the function yields 0.
        Dim dataLib As String = "SE_Data"
        Dim cGang As Integer
        Dim i As Integer
        Dim tmpInt As Integer
        Dim tmpLoc As Integer
        Dim miningType As Integer
        Dim resAvailable As Integer
        Dim num As Integer
        Dim tmpDraw As Integer
        Dim tmpSList As Integer
        Dim tmpSList2 As Integer
        Dim tmpID As Integer
        Dim tmpPerDraw As Integer
        Dim tmpBonus As Integer
        Dim tmpSInt As Integer
        Dim tmpSInt2 As Integer
        Dim tmpSInt3 As Integer
        Dim miningTypeVarId As Integer = game.Data.FindLibVar("MiningType", dataLib)
        Dim miningReserveVarId As Integer = game.Data.FindLibVar("MiningReserve", dataLib)

        miningType = game.Data.MapObj(0).HexObj(iX, iY).GetHexLibVarValue(miningTypeVarId)
        resAvailable = game.Data.MapObj(0).HexObj(iX, iY).GetHexLibVarValue(miningReserveVarId)

        tmpBonus = 0
        ' CheckStringlistID resolves the library IDs 147 and 144 in SE_Data, and GetStringListByID
        ' turns them into indexes into StringListObj.
        tmpSList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 147, 0, 0))
        tmpSList2 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 144, 0, 0))

        ' The landscape table is consulted only when the reserve is below 1. A positive result,
        ' looked up with the asset's column 9 value and the hex's landscape type, later forces num
        ' to 100. That falls into the no-change tier, so an exhausted homeworld hex keeps its full
        ' weight.
        If resAvailable < 1 Then
            tmpSInt2 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 362, 0, 0))
            tmpSInt = Val(game.Data.StringListObj(tmpSList2).GetData(0, assetTypeId, 9)) 'Indoctrinated
            tmpBonus = Val(game.Data.StringListObj(tmpSInt2).GetData2(0, game.Data.MapObj(0).HexObj(iX, iY).LandscapeType, 1, tmpSInt, 2)) 'Is this a homeworld?

            If tmpBonus > 0 Then
                'Homeworlds provide long term mining
                tmpBonus = tmpBonus
            End If
        End If

        ' Column 2 of list 144 sets how many times the factor is applied. With 0 or fewer draws,
        ' the loop body never runs and the weight comes back unchanged.
        tmpDraw = Val(game.Data.StringListObj(tmpSList2).GetData(0, assetTypeId, 2))  'How many draws does it do?

        ' Rows 0 through Length inclusive are scanned. Rows for this asset with a column 2 other
        ' than 2 are passed over, and the first one equal to 2 decides the result.
        For i = 0 To game.Data.StringListObj(tmpSList).Length
            If assetTypeId = Val(game.Data.StringListObj(tmpSList).Data(i, 0)) Then
                'Found asset
                tmpID = Val(game.Data.StringListObj(tmpSList).Data(i, 2))

                If tmpID = 2 Then
                    tmpPerDraw = Val(game.Data.StringListObj(tmpSList).Data(i, 4))
                    ' The division gives a Double that is rounded into the Integer num, so a
                    ' quotient such as 9.8 lands in the 10 tier, not the 9 tier.
                    num = resAvailable / tmpPerDraw 'num = number of turns left

                    If tmpBonus > 0 Then
                        num = 100
                    End If

                    ' The tier is fixed before the loop, so the factor compounds. Three draws at
                    ' num 10 leave 0.3 × 0.3 × 0.3, about 2.7 percent of the weight.
                    For cGang = 1 To tmpDraw

                        ' Fewer than one turn left zeroes the weight, whatever the draw count, as
                        ' long as at least one draw runs. At 35 or more turns the weight is left
                        ' as it is.
                        If num < 1 Then
                            weight = 0
                        ElseIf num < 3 Then
                            weight = weight * 0.1
                        ElseIf num < 5 Then
                            weight = weight * 0.15
                        ElseIf num < 9 Then
                            weight = weight * 0.2
                        ElseIf num < 12 Then
                            weight = weight * 0.3
                        ElseIf num < 15 Then
                            weight = weight * 0.45
                        ElseIf num < 19 Then
                            weight = weight * 0.6
                        ElseIf num < 25 Then
                            weight = weight * 0.8
                        ElseIf num < 35 Then
                            weight = weight * 0.9
                        Else
                            weight = weight 'No change.
                        End If
                    Next cGang

                    Return weight
                End If
            End If
        Next


    End Function

    ''' <summary>
    ''' Helper function which checks how many turns of scavenge that is left. If few are left, then the weight is drastically reduced
    ''' </summary>
    Public Function Helper_ModifyWeightForNumberOfTurnOfScavengeLeft(weight As Integer, iX As Integer, iY As Integer, assetTypeId As Integer) As Integer
        ' Works like the reserves version, but turns left come from the hex's Scavenge variable
        ' and there is no landscape exception. Example: scavenge 30 at 10 per draw gives num 3, so
        ' each draw multiplies by 0.15. If no row for the asset has column 2 equal to 2, the
        ' function yields 0.
        Dim dataLib As String = "SE_Data"
        Dim cGang As Integer
        Dim i As Integer
        Dim tmpInt As Integer
        Dim tmpLoc As Integer
        Dim miningType As Integer
        Dim resAvailable As Integer
        Dim num As Integer
        Dim tmpDraw As Integer
        Dim tmpSList As Integer
        Dim tmpSList2 As Integer
        Dim tmpID As Integer
        Dim tmpPerDraw As Integer
        Dim tmpBonus As Integer
        Dim tmpSInt As Integer
        Dim tmpSInt2 As Integer
        Dim tmpSInt3 As Integer
        Dim scavengeVarId As Integer = game.Data.FindLibVar("Scavenge", dataLib)

        resAvailable = game.Data.MapObj(0).HexObj(iX, iY).GetHexLibVarValue(scavengeVarId)

        tmpSList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 147, 0, 0))
        tmpSList2 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 144, 0, 0))

        ' Draw counts come from the same column of list 144 as in the reserves helper, so both
        ' helpers compound the factor in the same way.
        tmpDraw = Val(game.Data.StringListObj(tmpSList2).GetData(0, assetTypeId, 2))  'How many draws does it do?

        For i = 0 To game.Data.StringListObj(tmpSList).Length
            If assetTypeId = Val(game.Data.StringListObj(tmpSList).Data(i, 0)) Then
                'Found asset
                tmpID = Val(game.Data.StringListObj(tmpSList).Data(i, 2))

                If tmpID = 2 Then
                    tmpPerDraw = Val(game.Data.StringListObj(tmpSList).Data(i, 4))
                    ' Each weight step is rounded back to Integer, so small weights can reach 0
                    ' after a few draws. For example, 5 × 0.1 rounds to 0.
                    num = resAvailable / tmpPerDraw 'num = number of turns left

                    For cGang = 1 To tmpDraw

                        If num < 1 Then
                            weight = 0
                        ElseIf num < 3 Then
                            weight = weight * 0.1
                        ElseIf num < 5 Then
                            weight = weight * 0.15
                        ElseIf num < 9 Then
                            weight = weight * 0.2
                        ElseIf num < 12 Then
                            weight = weight * 0.3
                        ElseIf num < 15 Then
                            weight = weight * 0.45
                        ElseIf num < 19 Then
                            weight = weight * 0.6
                        ElseIf num < 25 Then
                            weight = weight * 0.8
                        ElseIf num < 35 Then
                            weight = weight * 0.9
                        Else
                            weight = weight 'No change.
                        End If
                    Next cGang

                    ' Returns at the first row for this asset with column 2 equal to 2. Any later
                    ' matching rows are ignored.
                    Return weight
                End If
            End If
        Next


    End Function

    ''' <summary>
    ''' Scores every hex in the zone by mining ease, mine type, reserve, discovery, neighbouring
    ''' locations, distance from the zone origin and terrain ease, with a random spread. It returns
    ''' the top hex that survives Helper_GetBestSafeHexes. With roadCheck set and an origin known,
    ''' only hexes the move prediction reaches below 999 are scored.
    ''' </summary>
    Public Function Helper_GetBestMine(dataLib As String, randomLib As String, zoneId As Integer, Optional mustBeMineType As Integer = -1, Optional tarX As Integer = -1, Optional tarY As Integer = -1, Optional maxDistance As Integer = 999, Optional ByRef CL As CoordList = Nothing, Optional roadCheck As Boolean = False) As Coordinate
        Dim tmpInt As Integer
        Dim i As Integer
        Dim ix As Integer
        Dim iy As Integer
        Dim tmpSList As SimpleList
        Dim landType As Integer
        Dim tmpLoc As Integer
        Dim HexID As Integer
        Dim maxX As Integer
        Dim maxY As Integer
        Dim matZone As New AIMatrix(game.DC2AIObj)
        Dim matEase As New AIMatrix(game.DC2AIObj)
        Dim matMType As New AIMatrix(game.DC2AIObj)
        Dim matMineral As New AIMatrix(game.DC2AIObj)
        Dim matDiscovery As New AIMatrix(game.DC2AIObj)
        Dim tmpDraw As Integer
        Dim bestX As Integer
        Dim bestY As Integer
        Dim found As Integer
        Dim xPos As Integer
        Dim yPos As Integer
        Dim checkX As Integer
        Dim checkY As Integer
        Dim weight As Integer
        Dim stat As Integer
        Dim ZoneSL As Integer
        Dim LandID As Integer

        Dim oldID As Integer
        Dim oldX As Integer = -1
        Dim oldY As Integer = -1
        Dim newID As Integer
        Dim newX As Integer
        Dim newY As Integer
        Dim distance As Integer
        Dim miningEaseVarId As Integer
        Dim miningTypeVarId As Integer
        Dim miningReserveVarId As Integer
        Dim miningDiscoveryVarId As Integer
        Dim mostInterestingID As Integer
        Dim zoneVarId As Integer
        ' Both tables are resolved once. An index of -1 leaves landType and tmpLoc at 0 for every
        ' hex, which disables the terrain penalty and the homeworld override.
        Dim terrainEaseStringListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 371, 0, 0))
        Dim landscapeStringListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 362, 0, 0))
        Dim tmpBool As Boolean
        Dim toX As Integer
        Dim toY As Integer
        maxX = game.Data.MapObj(0).MapWidth
        maxY = game.Data.MapObj(0).MapHeight

        If IsNothing(CL) = True Then
            CL = New CoordList
        End If

        ' The five hex variables are cached into matrices so the scoring loop does not call
        ' GetHexLibVarValue repeatedly for each hex.
        miningEaseVarId = game.Data.FindLibVar("MiningEase", dataLib)
        miningTypeVarId = game.Data.FindLibVar("MiningType", dataLib)
        miningReserveVarId = game.Data.FindLibVar("MiningReserve", dataLib)
        miningDiscoveryVarId = game.Data.FindLibVar("MiningDiscovery", dataLib)
        zoneVarId = game.Data.FindLibVar("Zones", dataLib)
        For ix = 0 To maxX
            For iy = 0 To maxY
                matEase.Value(ix, iy) = game.Data.MapObj(0).HexObj(ix, iy).GetHexLibVarValue(miningEaseVarId)
                matMType.Value(ix, iy) = game.Data.MapObj(0).HexObj(ix, iy).GetHexLibVarValue(miningTypeVarId)
                matMineral.Value(ix, iy) = game.Data.MapObj(0).HexObj(ix, iy).GetHexLibVarValue(miningReserveVarId)
                matDiscovery.Value(ix, iy) = game.Data.MapObj(0).HexObj(ix, iy).GetHexLibVarValue(miningDiscoveryVarId)
                matZone.Value(ix, iy) = game.Data.MapObj(0).HexObj(ix, iy).GetHexLibVarValue(zoneVarId)
            Next
        Next

        ' The zone table is looked up in SE_Data whatever dataLib is. If it is missing, oldX stays
        ' -1, which turns off distance scoring and road checks.
        ZoneSL = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 123, 0, 0))

        If ZoneSL > -1 Then
            ' The origin for distance and road checks is the zone HQ location when column 6 holds
            ' one. After round 0 without an HQ, it is the safe x and y from columns 10 and 11. In
            ' every other case oldX and oldY stay -1.
            tmpInt = Val(game.Data.StringListObj(ZoneSL).GetData(0, zoneId, 6)) 'HQ loc id
            If tmpInt > 0 Then
                ' An HQ ID that no longer resolves to a location leaves oldX and oldY at -1. The
                ' safe coordinates are then not tried as a fallback.
                tmpLoc = game.HandyFunctionsObj.GetLocationByID(tmpInt)
                If tmpLoc > -1 Then
                    oldX = game.Data.LocObj(tmpLoc).X
                    oldY = game.Data.LocObj(tmpLoc).Y

                    newX = oldX
                    newY = oldY

                End If
            ElseIf game.Data.Round > 0 Then
                oldX = Val(game.Data.StringListObj(ZoneSL).GetData(0, zoneId, 10)) 'Safe x
                oldY = Val(game.Data.StringListObj(ZoneSL).GetData(0, zoneId, 11)) 'Safe y

                newX = oldX
                newY = oldY

            Else
                newX = newX
            End If
        End If

        ' A road check needs a start hex, so it is dropped when no origin was found.
        If oldX = -1 Then roadCheck = False
        ' Both snapshots are sized MapWidth + 1 by MapHeight + 1 so that they match the inclusive
        ' loops below.
        Dim oldTrials(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) As Integer
        Dim oldRet(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) As Coordinate
        ' MakeMovePrediction2 overwrites the shared TempValue(0) and TempCameFrom(0). Copying them
        ' first and writing them back after the scan keeps the caller's contents. The scan must
        ' read the prediction before that restore happens.
        If roadCheck Then
            For ix = 0 To game.Data.MapObj(0).MapWidth
                For iy = 0 To game.Data.MapObj(0).MapHeight
                    oldTrials(ix, iy) = game.EditObj.TempValue(0).Value(ix, iy)
                    oldRet(ix, iy) = game.EditObj.TempCameFrom(0).Value(ix, iy)
                Next
            Next
            ' The prediction runs from the origin (oldX, oldY). The filter below then treats a
            ' TempValue(0) below 999 as reachable.
            game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, 8, 0, 400, oldX, oldY, 0, False, True, False, True, True, True, True, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1, 0, 0, False, 0, -1)
        End If
        tmpSList = New SimpleList

        For ix = 0 To maxX
            For iy = 0 To maxY
                If ix = 48 And iy = 7 Then
                    ix = ix
                End If
                ' The reachability test counts only when roadCheck is on. Zone membership and the
                ' optional single target are required in every case.
                If (game.EditObj.TempValue(0).Value(ix, iy) < 999 Or roadCheck = False) AndAlso (matZone.Value(ix, iy) = zoneId And (tarX = -1 Or (tarX = ix And tarY = iy))) Then
                    landType = 0
                    If terrainEaseStringListID > -1 Then
                        ' landType here holds the terrain ease cost from list 371, column 1, not a
                        ' landscape type. A cost of 999 or more excludes the hex. Positive costs
                        ' later divide the weight by their square root, so a cost of 4 halves it.
                        landType = Val(game.Data.StringListObj(terrainEaseStringListID).GetData(0, game.Data.MapObj(0).HexObj(ix, iy).LandscapeType, 1))
                    End If

                    tmpLoc = 0

                    If landscapeStringListID > -1 Then
                        ' tmpLoc is reused as a flag. It is positive when the landscape table
                        ' marks this landscape type for mustBeMineType, and it then overrides the
                        ' normal scoring.
                        tmpLoc = Val(game.Data.StringListObj(landscapeStringListID).GetData2(0, game.Data.MapObj(0).HexObj(ix, iy).LandscapeType, 1, mustBeMineType, 2)) 'Is this a homeworld?
                    End If

                    ' Occupied hexes are allowed from round 2 on, or when a target hex is given.
                    ' Early on, only free hexes are scored.
                    If (game.Data.MapObj(0).HexObj(ix, iy).Location = -1 Or game.Data.Round > 1 Or tarX > -1) And landType < 999 Then
                        weight = 0

                        ' The base score is ease × 40, scaled by reserve / 20000 with the scale
                        ' capped at 1. Example: ease 5 and reserve 10000 give 200 × 0.5 = 100. A
                        ' reserve of 0 or less zeroes the score.
                        If matMType.Value(ix, iy) > 0 AndAlso (mustBeMineType = -1 OrElse matMType.Value(ix, iy) = mustBeMineType) Then  '7 = gold 8 = diamond
                            weight = matEase.Value(ix, iy) * 40

                            If matMineral.Value(ix, iy) > 0 Then
                                weight = weight * Math.Min(1, matMineral.Value(ix, iy) / 20000)
                            Else
                                weight = 0
                            End If
                        End If

                        If tmpLoc > 0 Then
                            ' The landscape flag sets 99 even when the hex has no mine type or no
                            ' reserve.
                            weight = 99 'Best location in the world! 
                        End If

                        If weight > 0 Then
                            ' Undiscovered hexes, meaning discovery 0 or below, and flagged hexes
                            ' are multiplied by 1000, so 100 becomes 100000. Discovered hexes
                            ' owned by a regime whose AI flag is False are dropped. Other
                            ' discovered hexes keep their score.
                            If matDiscovery.Value(ix, iy) <= 0 Or tmpLoc > 0 Then
                                weight = weight * 1000
                            Else
                                If game.Data.MapObj(0).HexObj(ix, iy).Regime > -1 AndAlso game.Data.RegimeObj(game.Data.MapObj(0).HexObj(ix, iy).Regime).AI = False Then
                                    weight = 0
                                End If
                            End If
                        End If
                        If weight > 0 Then
                            i = 1
                            ' Neighbours 1 through 6 are checked, and each one holding a location
                            ' halves the score with integer rounding. Two such neighbours turn
                            ' 100000 into 25000.
                            Do While i < 7
                                Dim tmpLoc2 As Coordinate = game.HandyFunctionsObj.HexNeighbour(ix, iy, 0, i)

                                If tmpLoc2.onmap = True AndAlso game.Data.MapObj(0).HexObj(tmpLoc2.x, tmpLoc2.y).Location > -1 Then
                                    weight = weight / 2
                                End If

                                i = i + 1
                            Loop

                            ' In round 0 the origin hex itself is never chosen.
                            If ix = oldX And iy = oldY And game.Data.Round < 1 Then
                                weight = 0
                            End If

                            ' With maxDistance 5, a distance of 6 or more divides by 64, 5 divides
                            ' by 16, 4 by 9 and 3 by 4, and nearer hexes are unchanged. From round
                            ' 1 on, anything beyond maxDistance is zeroed instead.
                            If oldX > -1 Then
                                distance = game.HandyFunctionsObj.Distance(oldX, oldY, 0, ix, iy, 0, 9999)
                                If distance > maxDistance Then
                                    weight = weight / 64
                                ElseIf distance > maxDistance - 1 Then
                                    weight = weight / 16
                                ElseIf distance > maxDistance - 2 Then
                                    weight = weight / 9
                                ElseIf distance > maxDistance - 3 Then
                                    weight = weight / 4
                                End If

                                If game.Data.Round > 0 AndAlso distance > maxDistance Then 'Dont mine too far away!
                                    weight = 0
                                End If
                            End If

                            ' Hexes already in CL are dropped after all other scoring.
                            If CL.Exists(ix, iy, 0) Then
                                weight = 0
                            End If

                            If weight > 0 Then
                                If landType > 0 And weight > 0 Then weight = weight / Math.Sqrt(landType)
                                ' Continuing the example, a terrain cost of 4 turns 25000 into
                                ' 12500. RandyNumber.Next then draws a value between 6250 and
                                ' 12500, which becomes the stored weight.
                                weight = RandyNumber.Next(weight / 2, weight)

                                tmpSList.Add(ix * 1000 + iy, weight, ix, iy, 0, 0, 0, True, False)
                            End If
                        End If
                    End If


                End If
            Next
        Next
        ' Filtering happens before the maps are restored, but the filter works only on the list.
        tmpSList = Helper_GetBestSafeHexes(tmpSList)

        ' Writes the saved arrays back so the prediction leaves no trace in EditObj for later
        ' code.
        If roadCheck Then
            For ix = 0 To game.Data.MapObj(0).MapWidth
                For iy = 0 To game.Data.MapObj(0).MapHeight
                    game.EditObj.TempValue(0).Value(ix, iy) = oldTrials(ix, iy)
                    game.EditObj.TempCameFrom(0).Value(ix, iy) = oldRet(ix, iy)
                Next
            Next
        End If

        ' As in the other pickers, entry 0 after ReverseSort wins and its randomized weight goes
        ' out in data1.
        If tmpSList.Counter > -1 Then
            tmpSList.ReverseSort()
            ix = tmpSList.Data1(0)
            iy = tmpSList.Data2(0)
            Dim TmpCoord As New Coordinate
            TmpCoord.onmap = True
            TmpCoord.x = ix
            TmpCoord.y = iy
            TmpCoord.data1 = tmpSList.Weight(0)
            Return TmpCoord
        Else
            Dim TmpCoord As New Coordinate
            TmpCoord.onmap = False
            Return TmpCoord
        End If
    End Function

End Class
