' Builds two AI map grids for the regime whose turn it is. MakeBottleNeckMatrix finds hexes on or
' next to the front and, for each one, hands that hex, then its ring, then six-hex rays beyond the
' ring to the largest enemy in TempCounterOwner. It weighs the resulting
' GetOurSelvesEncircledScore against a supply-weighted tally of own OpGroup units, and stores the
' best hex value in AIBottleneck for own units in the move matrix list. MakeSupplyMatrix merges
' movement-cost predictions from friendly supply sources into minimum-cost grids. It then spreads
' combat-group indices from group HQs back along came-from paths and out to nearby hexes, and
' measures how far unowned hexes lie from supplied own hexes. Both methods rewrite map-sized
' class-level arrays on every call.
Partial Public Class NewAIClass

    ''' <summary>
    ''' Scores each candidate hex by how much worse the encirclement score gets when the largest
    ''' enemy is assumed to hold it, and writes the scores into BottleNeckMatrix.
    ''' </summary>
    Sub MakeBottleNeckMatrix()

        ' Bounds are inclusive, so the grid has MapWidth+1 by MapHeight+1 cells, matching the
        ' 0-to-MapWidth loops below; ReDim without Preserve also resets it, which is what callers
        ' see if the method exits early.
        ReDim BottleNeckMatrix(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)

        Dim i, j, k As Integer
        Dim tCoord, tCoord2 As Coordinate
        Dim tEnemy, tDist, tHostile As Integer
        Dim tBest, tScore As Integer
        Dim tCoordList As New CoordList

        Dim tEnemyTotal As Integer

        ' When tEnemy is -1 the method returns with a freshly reset matrix and leaves every unit's
        ' AIBottleneck untouched.
        tEnemy = GetRegime(GetLargestEnemy())
        tBest = 0

        If tEnemy = -1 Then
            Exit Sub
        End If

        Dim tMod As Integer


        tEnemyTotal = 0

        ' TempX/TempY are reset to the real position for every unit, not just OpGroup ones.
        ' tEnemyTotal adds a weight for each own on-map OpGroup unit: 600 base, times 2.5 when
        ' incoming supply is under a quarter of need, times 1.5 when stock is under a tenth of
        ' need, and times 3 for an HQ, so an HQ meeting both supply tests counts 600 -> 1500 ->
        ' 2250 -> 6750.
        For k = 0 To game.Data.UnitCounter
            game.Data.UnitObj(k).TempX = game.Data.UnitObj(k).X
            game.Data.UnitObj(k).TempY = game.Data.UnitObj(k).Y
            If game.Data.UnitObj(k).AIGroup = OpGroup And game.Data.UnitObj(k).Regime = game.Data.Turn And game.Data.UnitObj(k).X > -1 Then
                tMod = 600
                If game.Data.UnitObj(k).SupplyIn < game.Data.UnitObj(k).SupplyInReq * 0.25 Then tMod = CInt(tMod * 2.5)
                If game.Data.UnitObj(k).Supply < game.Data.UnitObj(k).SupplyInReq * 0.1 Then tMod = CInt(tMod * 1.5)
                If game.Data.UnitObj(k).IsHQ Then tMod = tMod * 3
                tEnemyTotal += tMod
            End If
        Next

        ' TempCounterOwner starts as a copy of real ownership; every trial below alters it and
        ' puts it back.
        For i = 0 To game.Data.MapObj(0).MapWidth
            For j = 0 To game.Data.MapObj(0).MapHeight
                TempOwner(i, j) = game.Data.MapObj(0).HexObj(i, j).Regime
                TempCounterOwner(i, j) = game.Data.MapObj(0).HexObj(i, j).Regime
                BottleNeckMatrix(i, j) = 0
            Next
        Next

        For i = 0 To game.Data.MapObj(0).MapWidth
            For j = 0 To game.Data.MapObj(0).MapHeight

                tHostile = 0
                If i = 47 And j = 34 Then
                    i = 47
                End If
                If i = 49 And j = 33 Then
                    i = 49
                End If
                ' A hex is tested if it lies in FrontlineArea, or if its tArea code is 2, 3 or 6
                ' and any on-map neighbour is hostile to the current turn.
                If FrontlineArea(i, j) > 0 Then tHostile = 1
                If tHostile = 0 And ((tArea(i, j) = 2 Or tArea(i, j) = 6) Or tArea(i, j) = 3) Then
                    For k = 1 To 6
                        tCoord = game.HandyFunctionsObj.HexNeighbour(i, j, 0, k)
                        If tCoord.onmap Then
                            If game.HandyFunctionsObj.IsHostileNotSelf(game.Data.Turn, game.Data.MapObj(0).HexObj(tCoord.x, tCoord.y).Regime) Then
                                tHostile = 1
                            End If
                        End If
                    Next
                End If

                If tHostile > 0 Then ' no ally or self, frontline or Area enemy


                    ' A new list for each hex records every hex handed to the enemy, so all of
                    ' them can be restored afterwards.
                    tCoordList = New CoordList
                    tCoordList.AddCoord(i, j, 0)
                    TempCounterOwner(i, j) = tEnemy
                    ' GetOurSelvesEncircledScore gets the same arguments each time, so
                    ' TempCounterOwner is the only input that changes between the three calls.
                    ' Example: a score of 1200 with tEnemyTotal 6000 adds CInt(1200 * 100 / 6000)
                    ' = 20.
                    tScore = GetOurSelvesEncircledScore(New SimpleList, False, True)
                    If tScore > 0 Then tScore = tScore
                    BottleNeckMatrix(i, j) = CInt(tScore * 100 / tEnemyTotal)

                    ' Second trial keeps the centre hex enemy-held and adds its six neighbours;
                    ' that score is weighted at 33.
                    For k = 1 To 6
                        tCoord = game.HandyFunctionsObj.HexNeighbour(i, j, 0, k)
                        If tCoord.onmap Then
                            tCoordList.AddCoord(tCoord.x, tCoord.y, 0)
                            TempCounterOwner(tCoord.x, tCoord.y) = tEnemy

                        End If
                    Next

                    tScore = GetOurSelvesEncircledScore(New SimpleList, False, True)
                    If tScore > 0 Then tScore = tScore
                    BottleNeckMatrix(i, j) += CInt(tScore * 33 / tEnemyTotal)


                    ' Third trial runs a straight line in direction k from each neighbour for up
                    ' to six more hexes. A line stops at the map edge because tCoord2 is no longer
                    ' advanced once it is off map. Its ROLEAA-weighted score still includes the
                    ' earlier enemy hexes, so the three weights apply to nested, growing areas.
                    For k = 1 To 6
                        tCoord = game.HandyFunctionsObj.HexNeighbour(i, j, 0, k)
                        If tCoord.onmap Then

                            tCoord2 = tCoord
                            For tDist = 1 To 6

                                If tCoord2.onmap Then tCoord2 = game.HandyFunctionsObj.HexNeighbour(tCoord2.x, tCoord2.y, 0, k)
                                If tCoord2.onmap Then
                                    tCoordList.AddCoord(tCoord2.x, tCoord2.y, 0)
                                    TempCounterOwner(tCoord2.x, tCoord2.y) = tEnemy

                                End If
                            Next

                        End If
                    Next

                    tScore = GetOurSelvesEncircledScore(New SimpleList, False, True)
                    If CInt(tScore * ROLEAA / tEnemyTotal) > 0 Then tScore = tScore
                    BottleNeckMatrix(i, j) += CInt(tScore * ROLEAA / tEnemyTotal)

                    ' tBest keeps the highest value over all tested hexes; it stays 0 if none
                    ' scores above 0.
                    If BottleNeckMatrix(i, j) > tBest Then tBest = BottleNeckMatrix(i, j)

                    ' Restores every changed hex, centre included, from the real hex regime, so
                    ' the next tested hex starts from true ownership.
                    For k = 0 To tCoordList.counter
                        TempCounterOwner(tCoordList.coord(k).x, tCoordList.coord(k).y) = game.Data.MapObj(0).HexObj(tCoordList.coord(k).x, tCoordList.coord(k).y).Regime
                    Next

                End If

            Next
        Next

        If tBest > 0 Then tBest = tBest
        ' MoveMatrixUnit is read from index 1 to MoveMatrixCounter. Both branches store the same
        ' map-wide tBest, so each unit of the current turn with TempGroup -1 or higher gets it,
        ' whatever its own position.
        For k = 1 To MoveMatrixCounter
            If game.Data.UnitObj(MoveMatrixUnit(k)).Regime = game.Data.Turn And game.Data.UnitObj(MoveMatrixUnit(k)).TempGroup = -1 Then
                game.Data.UnitObj(MoveMatrixUnit(k)).AIBottleneck = tBest
            ElseIf game.Data.UnitObj(MoveMatrixUnit(k)).Regime = game.Data.Turn And game.Data.UnitObj(MoveMatrixUnit(k)).TempGroup > -1 Then
                game.Data.UnitObj(MoveMatrixUnit(k)).AIBottleneck = tBest
            End If
        Next

    End Sub



    ''' <summary>
    ''' Fills the supply grids for the current turn. With OnlyReal set, the method returns right
    ''' after merging the first qualifying source into SupplyMatrixReal, skipping the other grids
    ''' and all later passes; tlog only controls the screenshots at the end.
    ''' </summary>
    Sub MakeSupplyMatrix(ByVal tlog As Boolean, ByVal OnlyReal As Boolean)
        Dim i, j, i2 As Integer
        Dim tCoordList(,) As Integer
        Dim TempCoordList(,) As Integer
        Dim cc As Integer
        Dim k, tTurn As Integer
        Dim tCoord As Coordinate
        Dim tHQ, tHQx, tHQy As Integer
        Dim tOwner As Integer

        ' tCoordList and TempCoordList are local level grids for the breadth-first passes below; a
        ' cell holds the pass on which it was reached, and 0 means not yet reached.
        ReDim tCoordList(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim TempCoordList(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)

        ReDim SupplyMatrix(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim SupplyMatrixPrognosis(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim SupplyMatrixPrognosisEasyRoads(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim SupplyMatrixReal(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)

        ReDim SupplyMatrixPrognosisCameFrom(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim SupplyMatrixRealCameFrom(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)

        ReDim DistanceFromSuppliedHex(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)

        ReDim SupplyMatrixDistance(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ' SupplyMatrix holds a group index, with -1 meaning none. The three cost grids start at
        ' 9999, so any lower predicted cost replaces them, and a SupplyMatrixDistance of -1 means
        ' not reached.
        For i = 0 To game.Data.MapObj(0).MapWidth
            For j = 0 To game.Data.MapObj(0).MapHeight
                SupplyMatrix(i, j) = -1
                SupplyMatrixReal(i, j) = 9999
                SupplyMatrixPrognosis(i, j) = 9999
                SupplyMatrixPrognosisEasyRoads(i, j) = 9999
                SupplyMatrixDistance(i, j) = -1
                tCoordList(i, j) = 0
            Next
        Next


        ' RuleVar(335) is a base index into the regime's RegimeSlot values, read as four blocks of
        ' four. base+0 and base+1 are the hex x and y, and base+3 must be above 0 for the block to
        ' be used.
        If game.Data.RuleVar(335) > 0 Then  ' multihq


            For k = 0 To 3


                If game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot(CInt(game.Data.RuleVar(335) + 3 + k * 4)) > 0 Then

                    tOwner = game.Data.MapObj(0).HexObj(game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot(CInt(game.Data.RuleVar(335) + 0 + k * 4)), game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot(CInt(game.Data.RuleVar(335) + 1 + k * 4))).Regime

                    ' A source only counts while its hex is held by the turn regime or an ally.
                    If game.HandyFunctionsObj.IsAlliedOrSelf(tOwner, GetGameDataTurn(), False) Then

                        ' Each MakeMovePrediction2 call leaves its cost grid in
                        ' game.EditObj.TempValue(0) and its came-from grid in TempCameFrom(0).
                        ' Each result is folded into the class grids right after the call, before
                        ' the next call overwrites it, and the three calls differ only in boolean
                        ' flags.
                        game.HandyFunctionsObj.MakeMovePrediction2(GetGameDataTurn(), game.Data.RuleVar(99), 99, game.Data.RuleVar(3), game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot(CInt(game.Data.RuleVar(335) + 0 + k * 4)), game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot(CInt(game.Data.RuleVar(335) + 1 + k * 4)), 0, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1.0F, 0, 0, False, 0, -1)

                        For i = 0 To game.Data.MapObj(0).MapWidth
                            For j = 0 To game.Data.MapObj(0).MapHeight
                                ' Keeping the lower cost for each hex merges all sources, so each
                                ' hex ends with the cost from its cheapest source and that
                                ' source's came-from.
                                If SupplyMatrixReal(i, j) > game.EditObj.TempValue(0).Value(i, j) Then
                                    SupplyMatrixReal(i, j) = game.EditObj.TempValue(0).Value(i, j)
                                    SupplyMatrixRealCameFrom(i, j) = game.EditObj.TempCameFrom(0).Value(i, j)
                                End If

                            Next
                        Next

                        If OnlyReal Then
                            Exit Sub
                        End If

                        game.HandyFunctionsObj.MakeMovePrediction2(GetGameDataTurn(), game.Data.RuleVar(99), 99, game.Data.RuleVar(3), game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot(CInt(game.Data.RuleVar(335) + 0 + k * 4)), game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot(CInt(game.Data.RuleVar(335) + 1 + k * 4)), 0, True, False, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1.0F, 0, 0, False, 0, -1)

                        For i = 0 To game.Data.MapObj(0).MapWidth
                            For j = 0 To game.Data.MapObj(0).MapHeight
                                ' The EasyRoads grid keeps only the cost; no came-from is stored
                                ' for it.
                                If SupplyMatrixPrognosisEasyRoads(i, j) > game.EditObj.TempValue(0).Value(i, j) Then
                                    SupplyMatrixPrognosisEasyRoads(i, j) = game.EditObj.TempValue(0).Value(i, j)
                                End If
                            Next
                        Next

                        game.HandyFunctionsObj.MakeMovePrediction2(GetGameDataTurn(), game.Data.RuleVar(99), 99, game.Data.RuleVar(3), game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot(CInt(game.Data.RuleVar(335) + 0 + k * 4)), game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot(CInt(game.Data.RuleVar(335) + 1 + k * 4)), 0, True, False, False, True, False, False, False, False, False, False, False, 0, True, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1.0F, 0, 0, False, 0, -1)

                        For i = 0 To game.Data.MapObj(0).MapWidth
                            For j = 0 To game.Data.MapObj(0).MapHeight
                                If SupplyMatrixPrognosis(i, j) > game.EditObj.TempValue(0).Value(i, j) Then
                                    SupplyMatrixPrognosis(i, j) = game.EditObj.TempValue(0).Value(i, j)
                                    SupplyMatrixPrognosisCameFrom(i, j) = game.EditObj.TempCameFrom(0).Value(i, j)

                                End If
                            Next
                        Next
                    End If
                End If

            Next

        Else

            ' Without multi-HQ slots, every area that IsAreaSupplySource accepts for the turn is a
            ' source, run from its AreaCenter and merged as above; i2 is the column counter here
            ' because i holds the area index.
            For i = 0 To AreaCount
                If IsAreaSupplySource(i, game.Data.Turn) Then

                    game.HandyFunctionsObj.MakeMovePrediction2(GetGameDataTurn(), game.Data.RuleVar(99), 99, game.Data.RuleVar(3), AreaCenter(i).x, AreaCenter(i).y, 0, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1.0F, 0, 0, False, 0, -1)

                    For i2 = 0 To game.Data.MapObj(0).MapWidth
                        For j = 0 To game.Data.MapObj(0).MapHeight
                            If SupplyMatrixReal(i2, j) > game.EditObj.TempValue(0).Value(i2, j) Then
                                SupplyMatrixReal(i2, j) = game.EditObj.TempValue(0).Value(i2, j)
                                SupplyMatrixRealCameFrom(i2, j) = game.EditObj.TempCameFrom(0).Value(i2, j)
                            End If
                        Next
                    Next

                    If OnlyReal Then
                        Exit Sub
                    End If

                    game.HandyFunctionsObj.MakeMovePrediction2(GetGameDataTurn(), game.Data.RuleVar(99), 99, game.Data.RuleVar(3), AreaCenter(i).x, AreaCenter(i).y, 0, True, False, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1.0F, 0, 0, False, 0, -1)

                    For i2 = 0 To game.Data.MapObj(0).MapWidth
                        For j = 0 To game.Data.MapObj(0).MapHeight
                            If SupplyMatrixPrognosisEasyRoads(i2, j) > game.EditObj.TempValue(0).Value(i2, j) Then
                                SupplyMatrixPrognosisEasyRoads(i2, j) = game.EditObj.TempValue(0).Value(i2, j)
                            End If
                        Next
                    Next

                    game.HandyFunctionsObj.MakeMovePrediction2(GetGameDataTurn(), game.Data.RuleVar(99), 99, game.Data.RuleVar(3), AreaCenter(i).x, AreaCenter(i).y, 0, True, False, False, True, False, False, False, False, False, False, False, 0, True, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1.0F, 0, 0, False, 0, -1)
                    For i2 = 0 To game.Data.MapObj(0).MapWidth
                        For j = 0 To game.Data.MapObj(0).MapHeight
                            If SupplyMatrixPrognosis(i2, j) > game.EditObj.TempValue(0).Value(i2, j) Then
                                SupplyMatrixPrognosis(i2, j) = game.EditObj.TempValue(0).Value(i2, j)
                                SupplyMatrixPrognosisCameFrom(i2, j) = game.EditObj.TempCameFrom(0).Value(i2, j)

                            End If
                        Next
                    Next

                End If

            Next
        End If

        ' Seeds SupplyMatrix with the group index at the HQ hex of each combat group with
        ' GroupType 5 or lower. If the HQ has a defend area, stands outside both its defend and
        ' attack areas, and the defend area is in 1..AreaCount, the seed moves to that area's
        ' centre. When two groups seed the same hex, the higher index wins.
        For k = 0 To GroupCounter
            tHQ = GetGroupHQ(k)
            If tHQ > -1 Then
                If GroupType(k) <= 5 Then  ' Only for combat groups to defend

                    tHQx = game.Data.UnitObj(tHQ).X
                    tHQy = game.Data.UnitObj(tHQ).Y

                    If game.Data.UnitObj(tHQ).AIDefend > -1 Then  'defensive areas
                        If AreaMatrixWide(tHQx, tHQy) <> game.Data.UnitObj(tHQ).AIDefend And AreaMatrixWide(tHQx, tHQy) <> game.Data.UnitObj(tHQ).AIAttack Then
                            If game.Data.UnitObj(tHQ).AIDefend > 0 And game.Data.UnitObj(tHQ).AIDefend <= AreaCount Then

                                tHQx = AreaCenter(game.Data.UnitObj(tHQ).AIDefend).x
                                tHQy = AreaCenter(game.Data.UnitObj(tHQ).AIDefend).y

                            End If

                        End If

                    End If

                    SupplyMatrix(tHQx, tHQy) = k
                    tCoordList(tHQx, tHQy) = 1
                    TempCoordList(tHQx, tHQy) = 1

                End If

            End If
        Next

        tTurn = 0

        ' Walks back from each seed along game.EditObj.TempCameFrom(0), which holds the grid of
        ' the last MakeMovePrediction2 call made above, numbering each step in tCoordList. A
        ' numbered hex is never renumbered, so paths merge, and the loop ends once a pass adds
        ' nothing.
        Do
            cc = 0
            tTurn = tTurn + 1

            For i = 0 To game.Data.MapObj(0).MapWidth
                For j = 0 To game.Data.MapObj(0).MapHeight
                    If tCoordList(i, j) = tTurn Then
                        tCoord = game.EditObj.TempCameFrom(0).Value(i, j)
                        If tCoord.onmap = True And tCoordList(tCoord.x, tCoord.y) = 0 Then
                            tCoordList(tCoord.x, tCoord.y) = tTurn + 1
                            cc = 1
                        End If
                    End If
                Next
            Next
        Loop Until cc = 0

        tTurn = 0
        ' Spreads group indices from the seeds through hexes on those paths only, ring by ring in
        ' TempCoordList order, so each path hex takes the index of the seed that reaches it first;
        ' ties go to the hex the scan visits first.
        Do
            cc = 0
            tTurn = tTurn + 1

            For i = 0 To game.Data.MapObj(0).MapWidth
                For j = 0 To game.Data.MapObj(0).MapHeight


                    If TempCoordList(i, j) = tTurn And tCoordList(i, j) > 0 Then
                        For k = 1 To 6


                            tCoord = game.HandyFunctionsObj.HexNeighbour(i, j, 0, k)
                            If tCoord.onmap = True And tCoordList(tCoord.x, tCoord.y) > 0 And TempCoordList(tCoord.x, tCoord.y) = 0 Then
                                TempCoordList(tCoord.x, tCoord.y) = tTurn + 1
                                SupplyMatrix(tCoord.x, tCoord.y) = SupplyMatrix(i, j)
                                cc = 1

                            End If
                        Next
                    End If
                Next
            Next

        Loop Until cc = 0

        ' Every hex that has a group becomes a level-1 start with distance 0 for the next spread.
        For i = 0 To game.Data.MapObj(0).MapWidth
            For j = 0 To game.Data.MapObj(0).MapHeight
                tCoordList(i, j) = 0
                If SupplyMatrix(i, j) > -1 Then
                    tCoordList(i, j) = 1
                    SupplyMatrixDistance(i, j) = 0
                End If
            Next
        Next

        tTurn = 0
        ' Extends group indices up to four hexes beyond the paths. Only hexes owned by the turn
        ' regime pass their index on, so an enemy or neutral hex can receive an index but never
        ' relays it. Because the loop stops after tTurn = 4, reached hexes end with a
        ' SupplyMatrixDistance of 0 to 4 and all others keep -1.
        Do
            cc = 0
            tTurn = tTurn + 1

            For i = 0 To game.Data.MapObj(0).MapWidth
                For j = 0 To game.Data.MapObj(0).MapHeight
                    If tCoordList(i, j) = tTurn Then
                        For k = 1 To 6
                            tCoord = game.HandyFunctionsObj.HexNeighbour(i, j, 0, k)
                            If tCoord.onmap Then
                                If game.Data.MapObj(0).HexObj(i, j).Regime = GetGameDataTurn() And tCoordList(tCoord.x, tCoord.y) = 0 Then
                                    tCoordList(tCoord.x, tCoord.y) = tTurn + 1
                                    SupplyMatrix(tCoord.x, tCoord.y) = SupplyMatrix(i, j)
                                    SupplyMatrixDistance(tCoord.x, tCoord.y) = tTurn
                                    cc = 1
                                End If
                            End If
                        Next
                    End If

                Next
            Next
        Loop Until cc = 0 Or tTurn = 4


        For i = 0 To game.Data.MapObj(0).MapWidth
            For j = 0 To game.Data.MapObj(0).MapHeight
                tCoordList(i, j) = 0

                If i = 45 And j = 35 Then
                    j = j
                End If

                ' Own hexes whose real cost is within RuleVar(53) count as supplied and get
                ' distance 1; all others start at 9999.
                If SupplyMatrixReal(i, j) <= game.Data.RuleVar(53) And game.Data.MapObj(0).HexObj(i, j).Regime = GetGameDataTurn() Then
                    tCoordList(i, j) = 1
                    DistanceFromSuppliedHex(i, j) = 1
                Else
                    DistanceFromSuppliedHex(i, j) = 9999
                End If
            Next
        Next

        tTurn = 0
        ' Spreads from supplied hexes into hexes not owned by the turn regime, for up to six
        ' steps. A neighbour of a supplied hex also gets 1 and a hex two steps out gets 2, while
        ' unsupplied own hexes keep 9999 because the spread never enters own hexes.
        Do
            cc = 0
            tTurn = tTurn + 1

            For i = 0 To game.Data.MapObj(0).MapWidth
                For j = 0 To game.Data.MapObj(0).MapHeight
                    If tCoordList(i, j) = tTurn Then
                        For k = 1 To 6
                            tCoord = game.HandyFunctionsObj.HexNeighbour(i, j, 0, k)
                            If tCoord.onmap Then
                                If game.Data.MapObj(0).HexObj(tCoord.x, tCoord.y).Regime <> GetGameDataTurn() And tCoordList(tCoord.x, tCoord.y) = 0 Then
                                    tCoordList(tCoord.x, tCoord.y) = tTurn + 1
                                    DistanceFromSuppliedHex(tCoord.x, tCoord.y) = tTurn
                                    cc = 1
                                End If
                            End If
                        Next
                    End If

                Next
            Next
        Loop Until cc = 0 Or tTurn = 6

        ' Screenshots are written only when the caller asks for logging and ScreenyLog is on.
        If tlog = True And ScreenyLog = True Then
            AddLog("MAKE SUPPLY MATRIX")
            AddLog("")
            AddLog("Screenshots have been made")
            Screenshot(1, "MakeSupplyMatrix_Real", SupplyMatrixReal)
            Screenshot(1, "MakeSupplyMatrix_Prognosis", SupplyMatrixPrognosis)
            Screenshot(1, "MakeSupplyMatrix", SupplyMatrix)
            Screenshot(1, "MakeSupplyMatrix_Distance", SupplyMatrixDistance)
            Screenshot(1, "DistanceFromSuppliedHex", DistanceFromSuppliedHex)
        End If

    End Sub

End Class
