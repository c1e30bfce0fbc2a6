' Spreads values across this hex matrix using the six-direction neighbour table
' ai.TempHexNeighbour, with map lookups shifted by Left and Top (x through ai.GetRealX). The
' supply-route methods treat Value as a cost field: cells already holding low values act as
' sources, and each step lowers a neighbour to source value plus a move cost built from landscape,
' road, river and owner rules. The unique-value methods are flood fills that copy a positive value
' into zero neighbours. Both kinds work in place on Value, so callers must seed sources low and
' unreached cells high, or non-zero and zero. The wave-based methods stamp each improved cell with
' a generation number, and only cells carrying the current generation are expanded in the next
' round.
Partial Public Class AIMatrix

    ''' <summary>
    ''' Runs two relaxation phases. Phase one starts from every cell below the supply range and
    ''' follows only edges that carry a road, into any hex with a positive owner; hexes not owned by
    ''' OWNER cost extraForEnemy more. Phase two starts again from road hexes and from cells
    ''' improved in phase one, and follows any edge, but only into OWNER hexes. A For loop reads its
    ''' upper bound once, so coordinates appended during a pass are not visited in that same pass.
    ''' </summary>
    Public Sub ExpandAsSimplifiedSupplyRouteMatrixFAST_IgnoreOwner(ByVal MoveType As Integer, ByRef ownerMatrix As AIMatrix, ByVal OWNER As Integer, ByVal extraForEnemy As Integer)
        Dim moveCost, xx, yy, x, y, dir, xt, yt As Integer
        With ai.game.Data.MapObj(0)
            Dim test As Boolean
            Dim maxRange = ai.VAR_SUPPLY_MAXIMUM_RANGE
            ' Capacity is twice the number of cells, so every cell can be added once as a seed and
            ' once more when it improves.
            Dim potentialList As New CoordList((Width + 1) * (Height + 1) * 2)
            ' Marks the cells that become phase-two seeds: starting cells that sit on a road hex,
            ' and every cell lowered during phase one.
            Dim allowRoadExpand(Width + 1, Height + 1) As Boolean

            ' Bounds span the whole matrix, and the neighbour checks below compare against them.
            xt = 0
            yt = 0
            xx = Width
            yy = Height

            For x = xt To xx
                For y = yt To yy

                    ' Only cells below maxRange are sources, so unreached cells must arrive
                    ' holding maxRange or more.
                    If Value(x, y) < maxRange Then
                        potentialList.AddCoord(x, y, 0)

                        If DrawMod.TGame.HandyFunctionsObj.HasHexRoad(ai.GetRealX(x, Left), y + Top, 0) Then
                            allowRoadExpand(x, y) = True
                        End If
                    End If

                Next
            Next

            For e = 0 To potentialList.counter

                x = potentialList.coord(e).x
                y = potentialList.coord(e).y

                ' Checked again because a coordinate can appear in the list more than once, and
                ' its value may have risen above the range test since the seed scan.
                If Value(x, y) < maxRange Then
                    For dir = 0 To 5
                        If Not ai.TempHexNeighbour(x, y, dir).onmap Then GoTo nextdir1
                        Dim cor = ai.TempHexNeighbour(x, y, dir)
                        ' A road index of -1 or less means that edge has no road, so phase one
                        ' leaves along roads only.
                        If cor.x < xt Or cor.y < yt Or cor.x > xx Or cor.y > yy OrElse .HexObj(x + Left, y + Top).RoadType(dir) <= -1 Then GoTo nextdir1

                        test = False
                        moveCost = 1

                        ' Any positive owner lets the move through, which includes enemies. A
                        ' landscape with AIBlock above zero then vetoes the move regardless of
                        ' owner.
                        If ownerMatrix.Value(cor.x, cor.y) > 0 Then test = True
                        If ai.game.Data.LandscapeTypeObj(ai.game.Data.MapObj(0).HexObj(ai.GetRealX(cor.x, Left), cor.y + Top).LandscapeType).AIBlock > 0 Then
                            test = False
                        End If
                        If test Then
                            ' The road's MoveCostOverrule replaces the landscape cost only when it
                            ' is lower. For example, landscape cost 4 and road overrule 1 give a
                            ' cost of 1.
                            If .HexObj(x + Left, y + Top).RoadType(dir) > -1 Then
                                moveCost = ai.game.Data.LandscapeTypeObj(.HexObj(ai.GetRealX(cor.x, Left), cor.y + Top).LandscapeType).MoveCost(MoveType)
                                If ai.game.Data.RoadTypeObj(.HexObj(x + Left, y + Top).RoadType(dir)).MoveCostOverrule(MoveType) < moveCost Then
                                    moveCost = ai.game.Data.RoadTypeObj(.HexObj(x + Left, y + Top).RoadType(dir)).MoveCostOverrule(MoveType)
                                End If
                            Else
                                moveCost = ai.game.Data.LandscapeTypeObj(.HexObj(ai.GetRealX(cor.x, Left), cor.y + Top).LandscapeType).MoveCost(MoveType)
                            End If
                            ' The floor of 1 makes every step add distance. The river penalty is
                            ' added after the floor, and only when the edge has a river and no
                            ' bridge.
                            moveCost = Math.Max(moveCost, 1)
                            If .HexObj(ai.GetRealX(x, Left), y + Top).RiverType(dir) > -1 AndAlso Not .HexObj(ai.GetRealX(x, Left), y + Top).Bridge(dir) Then moveCost += ai.game.Data.RiverTypeObj(.HexObj(ai.GetRealX(x, Left), y + Top).RiverType(dir)).MovePenalty(MoveType)

                            ' Hexes owned by anyone other than OWNER carry the surcharge. With
                            ' extraForEnemy 10, a road step of cost 1 into such a hex costs 11.
                            If ownerMatrix.Value(cor.x, cor.y) <> OWNER Then moveCost += extraForEnemy

                            ' Strict improvement only. If the source holds 3, the step costs 2 and
                            ' the target holds 6, the target becomes 5 and is queued; a target
                            ' holding 5 is left alone.
                            If Value(x, y) + moveCost < Value(cor.x, cor.y) Then
                                Value(cor.x, cor.y) = Value(x, y) + moveCost
                                potentialList.AddCoord(cor.x, cor.y, 0)
                                allowRoadExpand(cor.x, cor.y) = True
                            End If

                        End If
nextdir1:
                    Next
                End If
            Next

            ' A fresh list for phase two, so the seeds are exactly the cells marked in
            ' allowRoadExpand.
            potentialList = New CoordList((Width + 1) * (Height + 1) * 2)

            For x = xt To xx
                For y = yt To yy
                    If allowRoadExpand(x, y) Then
                        potentialList.AddCoord(x, y, 0)
                    End If
                Next
            Next

            For e = 0 To potentialList.counter

                x = potentialList.coord(e).x
                y = potentialList.coord(e).y

                If Value(x, y) < maxRange Then
                    For dir = 0 To 5
                        If Not ai.TempHexNeighbour(x, y, dir).onmap Then GoTo nextdir2
                        Dim cor = ai.TempHexNeighbour(x, y, dir)
                        ' Unlike phase one, roadless edges are allowed here; cost alone decides.
                        If cor.x < xt Or cor.y < yt Or cor.x > xx Or cor.y > yy Then GoTo nextdir2

                        test = False
                        moveCost = 1

                        ' Phase two enters only hexes owned by OWNER, so enemy hexes reached in
                        ' phase one are never expanded from again.
                        If ownerMatrix.Value(cor.x, cor.y) = OWNER Then test = True
                        If ai.game.Data.LandscapeTypeObj(ai.game.Data.MapObj(0).HexObj(ai.GetRealX(cor.x, Left), cor.y + Top).LandscapeType).AIBlock > 0 Then
                            test = False
                        End If
                        If test Then
                            If .HexObj(x + Left, y + Top).RoadType(dir) > -1 Then
                                moveCost = ai.game.Data.LandscapeTypeObj(.HexObj(ai.GetRealX(cor.x, Left), cor.y + Top).LandscapeType).MoveCost(MoveType)
                                If ai.game.Data.RoadTypeObj(.HexObj(x + Left, y + Top).RoadType(dir)).MoveCostOverrule(MoveType) < moveCost Then
                                    moveCost = ai.game.Data.RoadTypeObj(.HexObj(x + Left, y + Top).RoadType(dir)).MoveCostOverrule(MoveType)
                                End If
                            Else
                                moveCost = ai.game.Data.LandscapeTypeObj(.HexObj(ai.GetRealX(cor.x, Left), cor.y + Top).LandscapeType).MoveCost(MoveType)
                            End If
                            moveCost = Math.Max(moveCost, 1)
                            If .HexObj(ai.GetRealX(x, Left), y + Top).RiverType(dir) > -1 AndAlso Not .HexObj(ai.GetRealX(x, Left), y + Top).Bridge(dir) Then moveCost += ai.game.Data.RiverTypeObj(.HexObj(ai.GetRealX(x, Left), y + Top).RiverType(dir)).MovePenalty(MoveType)

                            If Value(x, y) + moveCost < Value(cor.x, cor.y) Then
                                Value(cor.x, cor.y) = Value(x, y) + moveCost
                                potentialList.AddCoord(cor.x, cor.y, 0)
                            End If
                        End If
nextdir2:
                    Next
                End If
            Next

            potentialList = Nothing

        End With

    End Sub
    ''' <summary>
    ''' Single pass of relaxation from every cell below a computed range, with many switches.
    ''' IgnoreOwner and NoNeutral change which owner transitions are allowed. useRoads and
    ''' NeverRoads control road use. nonRoadCostMod scales landscape cost. riverCostExtraAp turns on
    ''' a river-focused mode. extraForEnemy and enemyDist add surcharges. enmDist is read only in
    ''' the river mode. As in the other list-driven method, coordinates appended during the pass are
    ''' not revisited in it.
    ''' </summary>
    Public Sub ExpandAsSimplifiedSupplyRouteMatrix_dc5version(ByVal MoveType As Integer, ByRef enmDist As AIMatrix, ByRef ownerMatrix As AIMatrix, ByVal OWNER As Integer, Optional ByVal IgnoreOwner As Boolean = False, Optional ByVal NoNeutral As Boolean = False, Optional ByVal useRoads As Boolean = True, Optional ByVal extraForEnemy As Integer = 0, Optional ByVal NeverRoads As Boolean = False, Optional ByVal nonRoadCostMod As Single = 1, Optional ByVal riverCostExtraAp As Integer = 0, Optional ByVal enemyDist As AIMatrix = Nothing)
        Dim moveCost, xx, x, y, dir, e As Integer

        With ai.game.Data.MapObj(0)
            Dim test As Boolean
            Dim allowRoadExpand(Width, Height) As Boolean
            Dim custom(.MapWidth, .MapHeight) As Integer
            Dim maxRange As Integer

            ' The range is the base supply range when the game's Product value is 7 or more, and
            ' double otherwise. extraForEnemy then triples it, and the river mode replaces it with
            ' 5000. For example, a base of 100, Product 6 and extraForEnemy 5 give 600.
            If DrawMod.TGame.Data.Product >= 7 Then
                maxRange = ai.VAR_SUPPLY_MAXIMUM_RANGE
            Else
                maxRange = ai.VAR_SUPPLY_MAXIMUM_RANGE * 2
            End If

            If extraForEnemy > 0 Then maxRange *= 3
            If riverCostExtraAp > 0 Then maxRange = 5000

            Dim potentialList As New CoordList((Width + 1) * (Height + 1) * 2)

            For x = 0 To Width
                For y = 0 To Height

                    If Value(x, y) < maxRange Then
                        potentialList.AddCoord(x, y, 0)
                    End If
                Next
            Next

            ' Cells are processed in scan order, and a cell lowered earlier in the pass uses its
            ' new value when its own turn comes.
            For e = 0 To potentialList.counter

                x = potentialList.coord(e).x
                y = potentialList.coord(e).y

                If Value(x, y) < maxRange Then

                    For dir = 0 To 5

                        If Not ai.TempHexNeighbour(x, y, dir).onmap Then GoTo nextdir1
                        Dim cor = ai.TempHexNeighbour(x, y, dir)
                        If cor.x > Width Or cor.y > Height Then GoTo nextdir1

                        test = False
                        moveCost = 1

                        ' Moves between equal non-zero owners are always allowed, and so are moves
                        ' into any non-zero owner when IgnoreOwner is set. Crossing between owner
                        ' 0 and OWNER is allowed only through a port: at the target when entering
                        ' from 0, and at the source when leaving into 0. NoNeutral disables both
                        ' port crossings.
                        If (ownerMatrix.Value(x, y) = ownerMatrix.Value(cor.x, cor.y) OrElse IgnoreOwner) AndAlso ownerMatrix.Value(cor.x, cor.y) <> 0 Then
                            test = True
                        ElseIf ownerMatrix.Value(x, y) = 0 AndAlso (IgnoreOwner OrElse ownerMatrix.Value(cor.x, cor.y) = OWNER) AndAlso Not NoNeutral Then

                            If ai.game.HandyFunctionsObj.IsHexPort(ai.GetRealX(cor.x, Left), cor.y + Top, 0) Then 'changed to enemy taken ports can't be used for supply
                                test = True
                            Else
                                test = False
                            End If
                        ElseIf (IgnoreOwner OrElse ownerMatrix.Value(x, y) = OWNER) AndAlso ownerMatrix.Value(cor.x, cor.y) = 0 AndAlso Not NoNeutral Then
                            If ai.game.HandyFunctionsObj.IsHexPort(ai.GetRealX(x, Left), y + Top, 0) Then
                                test = True
                            Else
                                test = False
                            End If
                        End If

                        ' The AIBlock veto comes after the owner rules, so it overrides every case
                        ' above.
                        If ai.game.Data.LandscapeTypeObj(ai.game.Data.MapObj(0).HexObj(ai.GetRealX(cor.x, Left), cor.y + Top).LandscapeType).AIBlock > 0 Then
                            test = False
                        End If


                        ' In river mode, targets already at 9999 or more are never entered, so a
                        ' caller can wall off cells by seeding them that high.
                        If riverCostExtraAp > 0 AndAlso Value(cor.x, cor.y) >= 9999 Then
                            test = False
                        End If

                        If test Then
                            ' A road is used when NeverRoads is off and the edge has a road. With
                            ' useRoads False, roads still count when the source hex has owner
                            ' value 1.
                            If Not NeverRoads AndAlso .HexObj(ai.GetRealX(x, Left), y + Top).RoadType(dir) > -1 AndAlso Not (Not useRoads AndAlso ownerMatrix.Value(x, y) <> 1) Then

                                moveCost = ai.game.Data.LandscapeTypeObj(.HexObj(ai.GetRealX(cor.x, Left), cor.y + Top).LandscapeType).MoveCost(MoveType)
                                ' The product is stored in an Integer, so it is rounded. For
                                ' example, 3 * 1.5 = 4.5 rounds to 4 under round-half-to-even.
                                If nonRoadCostMod <> 1 Then moveCost = moveCost * nonRoadCostMod
                                If ai.game.Data.RoadTypeObj(.HexObj(ai.GetRealX(x, Left), y + Top).RoadType(dir)).MoveCostOverrule(MoveType) < moveCost Then
                                    moveCost = ai.game.Data.RoadTypeObj(.HexObj(ai.GetRealX(x, Left), y + Top).RoadType(dir)).MoveCostOverrule(MoveType)
                                End If
                                moveCost = Math.Max(moveCost, 1)
                            Else
                                moveCost = ai.game.Data.LandscapeTypeObj(.HexObj(ai.GetRealX(cor.x, Left), cor.y + Top).LandscapeType).MoveCost(MoveType)
                                If nonRoadCostMod <> 1 Then moveCost = moveCost * nonRoadCostMod

                                moveCost = Math.Max(moveCost, 1)
                            End If

                            ' With NeverRoads set, the jump lands just past the addition, so the
                            ' unbridged river is still crossed but adds no penalty.
                            If .HexObj(ai.GetRealX(x, Left), y + Top).RiverType(dir) > -1 AndAlso Not .HexObj(ai.GetRealX(x, Left), y + Top).Bridge(dir) Then
                                If NeverRoads Then
                                    GoTo skipthisone
                                Else
                                    moveCost += ai.game.Data.RiverTypeObj(.HexObj(ai.GetRealX(x, Left), y + Top).RiverType(dir)).MovePenalty(MoveType)
                                End If
                            End If
skipthisone:
                            ' A very large riverCostExtraAp shrinks the ordinary step tenfold,
                            ' with a floor of 1. For example, 25 becomes CInt(2.5) = 2, and 7
                            ' becomes 1.
                            If riverCostExtraAp >= 1000 Then
                                moveCost = Math.Max(1, CInt(moveCost / 10))
                            End If


                            ' The river surcharge is added after the tenfold shrink, so it counts
                            ' in full. It applies only to rivers whose TempDefenseBonus is above
                            ' 50, crossed from a cell with enmDist of 3 or less.
                            If riverCostExtraAp > 0 Then
                                If .HexObj(ai.GetRealX(x, Left), y + Top).RiverType(dir) > -1 Then
                                    If ai.game.Data.RiverTypeObj(.HexObj(ai.GetRealX(x, Left), y + Top).RiverType(dir)).TempDefenseBonus > 50 Then

                                        If enmDist.Value(x, y) <= 3 Then
                                            moveCost += riverCostExtraAp
                                        End If
                                    End If
                                End If
                            End If

                            xx = 0
                            ' Hexes not owned by OWNER pay extraForEnemy once. When their
                            ' UnitCounter is above -1 and NeverRoads is off, they pay
                            ' extraForEnemy again times the smaller of 3 and UnitCounter+1. With
                            ' extraForEnemy 10, UnitCounter 0 adds 20 in total, and UnitCounter 5
                            ' adds 40.
                            If ownerMatrix.Value(cor.x, cor.y) <> OWNER Then
                                moveCost += extraForEnemy
                                If Not NeverRoads Then
                                    If .HexObj(ai.GetRealX(cor.x, Left), cor.y + Top).UnitCounter > -1 Then moveCost += extraForEnemy * Math.Min(3, .HexObj(ai.GetRealX(cor.x, Left), cor.y + Top).UnitCounter + 1)
                                End If
                            ElseIf Not IsNothing(enemyDist) Then
                                If enemyDist.Value(cor.x, cor.y) = 1 Then moveCost += 40
                                If enemyDist.Value(cor.x, cor.y) = 2 Then moveCost += 20
                                If enemyDist.Value(cor.x, cor.y) = 3 Then moveCost += 10
                            End If

                            ' A target is lowered only on strict improvement, and it is then
                            ' appended to the list.
                            If Value(x, y) + moveCost - xx < Value(cor.x, cor.y) - custom(cor.x, cor.y) Then
                                Value(cor.x, cor.y) = Value(x, y) + moveCost
                                potentialList.AddCoord(cor.x, cor.y, 0)
                                custom(cor.x, cor.y) = xx
                                allowRoadExpand(cor.x, cor.y) = False
                            End If

                        End If
nextdir1:
                    Next

                End If
            Next

            potentialList = Nothing

        End With

    End Sub
    ''' <summary>
    ''' Relaxes Value in rounds, like a wave. wasMovedTop holds the round in which each cell last
    ''' improved, and each round expands only cells stamped with the current round, below twice the
    ''' supply range. Every cell starts stamped 0, so the first round expands all eligible cells.
    ''' The loop stops after a round with no improvement. Owner value 2 is charged by EnemySupply
    ''' and troops, and its road costs use enemyMoveType.
    ''' </summary>
    Public Sub ExpandAsSupplyIdealRouteMatrix(ByVal MoveType As Integer, ByVal enemyMoveType As Integer, ByRef ownerMatrix As AIMatrix, ByVal OWNER As Integer, ByVal EnemySupply As AIMatrix, ByVal troops As AIMatrix, Optional ByVal blockSea As Boolean = False)
        Dim moveCost, extraCost, x, y, dir, topMovedCount As Integer

        With ai.game.Data.MapObj(0)
            Dim test As Boolean
            Dim custom(.MapWidth, .MapHeight) As Integer
            Dim wasMovedTop(.MapWidth, .MapHeight) As Integer

            Dim cormovedcount As Integer
            Dim maxTurnMoved As Integer = -1


            Do
                topMovedCount = 0
                maxTurnMoved += 1

                For x = 0 To Width
                    For y = 0 To Height

                        If Value(x, y) < ai.VAR_SUPPLY_MAXIMUM_RANGE * 2 AndAlso wasMovedTop(x, y) = maxTurnMoved Then
                            For dir = 0 To 5
                                If Not ai.TempHexNeighbour(x, y, dir).onmap Then GoTo nextdir1
                                Dim cor = ai.TempHexNeighbour(x, y, dir)
                                If cor.x > Width Or cor.y > Height Then GoTo nextdir1

                                ' Moves are allowed unless a rule below clears test.
                                test = True
                                extraCost = 0

                                If ownerMatrix.Value(x, y) = ownerMatrix.Value(cor.x, cor.y) Then
                                    test = True

                                    ' An owner-2 target inside enemy supply range costs 25, plus
                                    ' 30, 20 or 10 for troop values above 30, 10 or 0. Outside
                                    ' enemy supply range it costs a flat 5. For example, troops of
                                    ' 15 give 45.
                                    If ownerMatrix.Value(cor.x, cor.y) = 2 Then
                                        test = True

                                        If EnemySupply.Value(cor.x, cor.y) < ai.VAR_SUPPLY_MAXIMUM_RANGE Then
                                            extraCost = 25
                                            If troops.Value(cor.x, cor.y) > 30 Then
                                                extraCost += 30
                                            ElseIf troops.Value(cor.x, cor.y) > 10 Then
                                                extraCost += 20
                                            ElseIf troops.Value(cor.x, cor.y) > 0 Then
                                                extraCost += 10
                                            End If

                                        Else
                                            extraCost = 5

                                        End If
                                    End If
                                    ' With blockSea set, moves between two owner-0 hexes are
                                    ' refused.
                                    If ownerMatrix.Value(cor.x, cor.y) = 0 Then
                                        If blockSea Then test = False
                                    End If

                                ElseIf ownerMatrix.Value(x, y) = 0 AndAlso ownerMatrix.Value(cor.x, cor.y) = OWNER Then

                                    If ai.game.HandyFunctionsObj.IsHexPort(ai.GetRealX(cor.x, Left), cor.y + Top, 0) Then
                                        test = True
                                    Else
                                        test = False
                                    End If
                                    ' Port crossings from owner 0 into OWNER, and from OWNER into
                                    ' 0 below, still need a port, and they are kept only when
                                    ' blockSea is True.
                                    If blockSea = False Then test = False
                                ElseIf ownerMatrix.Value(x, y) = OWNER AndAlso ownerMatrix.Value(cor.x, cor.y) = 0 Then
                                    If ai.game.HandyFunctionsObj.IsHexPort(ai.GetRealX(x, Left), y + Top, 0) Then
                                        test = True
                                    Else
                                        test = False
                                    End If

                                    If blockSea = False Then test = False
                                Else

                                    ' Every remaining owner pairing is allowed. Owner-2 targets
                                    ' get the same surcharge as above, and owner-0 targets are
                                    ' refused under blockSea.
                                    test = True
                                    If ownerMatrix.Value(cor.x, cor.y) = 2 Then
                                        test = True

                                        If EnemySupply.Value(cor.x, cor.y) < ai.VAR_SUPPLY_MAXIMUM_RANGE Then
                                            extraCost = 25

                                            If troops.Value(cor.x, cor.y) > 30 Then
                                                extraCost += 30
                                            ElseIf troops.Value(cor.x, cor.y) > 10 Then
                                                extraCost += 20
                                            ElseIf troops.Value(cor.x, cor.y) > 0 Then
                                                extraCost += 10
                                            End If


                                        Else
                                            extraCost = 5

                                        End If
                                    ElseIf ownerMatrix.Value(cor.x, cor.y) = 0 Then
                                        If blockSea Then test = False

                                    End If
                                End If

                                If test Then
                                    ' The landscape cost uses MoveType even for owner-2 targets;
                                    ' only the road overrule switches to enemyMoveType. The floor
                                    ' of 1 is applied only on the non-owner-2 road branch, so
                                    ' other steps keep whatever the landscape table gives.
                                    moveCost = ai.game.Data.LandscapeTypeObj(.HexObj(ai.GetRealX(cor.x, Left), cor.y + Top).LandscapeType).MoveCost(MoveType)
                                    If ownerMatrix.Value(cor.x, cor.y) = 2 Then
                                        If .HexObj(ai.GetRealX(x, Left), y + Top).RoadType(dir) > -1 Then
                                            If ai.game.Data.RoadTypeObj(.HexObj(ai.GetRealX(x, Left), y + Top).RoadType(dir)).MoveCostOverrule(enemyMoveType) < moveCost Then
                                                moveCost = ai.game.Data.RoadTypeObj(.HexObj(ai.GetRealX(x, Left), y + Top).RoadType(dir)).MoveCostOverrule(enemyMoveType)
                                            End If
                                        End If
                                    Else
                                        If .HexObj(ai.GetRealX(x, Left), y + Top).RoadType(dir) > -1 Then
                                            If ai.game.Data.RoadTypeObj(.HexObj(ai.GetRealX(x, Left), y + Top).RoadType(dir)).MoveCostOverrule(MoveType) < moveCost Then
                                                moveCost = ai.game.Data.RoadTypeObj(.HexObj(ai.GetRealX(x, Left), y + Top).RoadType(dir)).MoveCostOverrule(MoveType)
                                            End If
                                            moveCost = Math.Max(moveCost, 1)
                                        End If
                                    End If
                                    If .HexObj(ai.GetRealX(x, Left), y + Top).RiverType(dir) > -1 AndAlso Not .HexObj(ai.GetRealX(x, Left), y + Top).Bridge(dir) Then moveCost += ai.game.Data.RiverTypeObj(.HexObj(ai.GetRealX(x, Left), y + Top).RiverType(dir)).MovePenalty(MoveType)

                                    moveCost += extraCost
                                    cormovedcount = 0

                                    If Value(x, y) + moveCost - cormovedcount < Value(cor.x, cor.y) - custom(cor.x, cor.y) Then
                                        ' Counting improvements keeps the Do loop going; the new
                                        ' stamp makes this cell a source in the next round.
                                        topMovedCount += 1
                                        Value(cor.x, cor.y) = Value(x, y) + moveCost
                                        wasMovedTop(cor.x, cor.y) = maxTurnMoved + 1

                                        custom(cor.x, cor.y) = cormovedcount

                                    End If

                                End If
nextdir1:
                            Next
                        End If
                    Next
                Next

            Loop Until topMovedCount = 0

        End With

    End Sub
    ''' <summary>
    ''' Runs the same round-based relaxation as the ideal-route method, limited to one region: both
    ''' source and target must have id value MustHaveID. Sources must be below 9999, so cells seeded
    ''' at 9999 or more only receive values. Equal owners, including two owner-0 hexes, may always
    ''' connect. Crossing between 0 and OWNER needs a port. AIBlock landscape vetoes the target.
    ''' </summary>
    Public Sub ExpandAsSimplifiedSupplyRouteMatrixByID(ByVal MoveType As Integer, ByRef ownerMatrix As AIMatrix, ByVal OWNER As Integer, ByVal MustHaveID As Integer, ByVal id As AIMatrix)
        Dim moveCost, topMovedCount, dir As Integer

        With ai.game.Data.MapObj(0)
            Dim test As Boolean
            Dim custom(.MapWidth, .MapHeight) As Integer
            Dim wasMovedTop(.MapWidth, .MapHeight) As Integer

            Dim cormovedcount As Integer
            Dim maxTurnMoved As Integer = -1

            Do
                topMovedCount = 0
                maxTurnMoved += 1

                For x = 0 To Width
                    For y = 0 To Height

                        If id.Value(x, y) = MustHaveID AndAlso Value(x, y) < 9999 AndAlso wasMovedTop(x, y) = maxTurnMoved Then

                            For dir = 0 To 5
                                If Not ai.TempHexNeighbour(x, y, dir).onmap Then GoTo nextdir1
                                Dim cor = ai.TempHexNeighbour(x, y, dir)
                                ' A neighbour in another id region is skipped before any owner or
                                ' cost check.
                                If cor.x > Width OrElse cor.y > Height OrElse id.Value(cor.x, cor.y) <> MustHaveID Then GoTo nextdir1

                                test = False

                                If ownerMatrix.Value(x, y) = ownerMatrix.Value(cor.x, cor.y) Then
                                    test = True

                                ElseIf ownerMatrix.Value(x, y) = 0 AndAlso ownerMatrix.Value(cor.x, cor.y) = OWNER Then
                                    If ai.game.HandyFunctionsObj.IsHexPort(ai.GetRealX(cor.x, Left), cor.y + Top, 0) Then
                                        test = True
                                    Else
                                        test = False
                                    End If

                                ElseIf ownerMatrix.Value(x, y) = OWNER AndAlso ownerMatrix.Value(cor.x, cor.y) = 0 Then
                                    If ai.game.HandyFunctionsObj.IsHexPort(ai.GetRealX(x, Left), y + Top, 0) Then
                                        test = True
                                    Else
                                        test = False
                                    End If
                                End If


                                If ai.game.Data.LandscapeTypeObj(ai.map.HexObj(ai.GetRealX(cor.x, Left), cor.y + Top).LandscapeType).AIBlock > 0 Then
                                    test = False
                                End If
                                If test Then

                                    ' Only the road branch applies the floor of 1; a roadless step
                                    ' uses the landscape cost as it stands. The river penalty is
                                    ' added in both cases.
                                    If .HexObj(ai.GetRealX(x, Left), y + Top).RoadType(dir) > -1 Then
                                        moveCost = ai.game.Data.LandscapeTypeObj(.HexObj(ai.GetRealX(cor.x, Left), cor.y + Top).LandscapeType).MoveCost(MoveType)
                                        If ai.game.Data.RoadTypeObj(.HexObj(ai.GetRealX(x, Left), y + Top).RoadType(dir)).MoveCostOverrule(MoveType) < moveCost Then
                                            moveCost = ai.game.Data.RoadTypeObj(.HexObj(ai.GetRealX(x, Left), y + Top).RoadType(dir)).MoveCostOverrule(MoveType)
                                        End If
                                        moveCost = Math.Max(moveCost, 1)

                                    Else
                                        moveCost = ai.game.Data.LandscapeTypeObj(.HexObj(ai.GetRealX(cor.x, Left), cor.y + Top).LandscapeType).MoveCost(MoveType)
                                    End If

                                    If .HexObj(ai.GetRealX(x, Left), y + Top).RiverType(dir) > -1 AndAlso Not .HexObj(ai.GetRealX(x, Left), y + Top).Bridge(dir) Then moveCost += ai.game.Data.RiverTypeObj(.HexObj(ai.GetRealX(x, Left), y + Top).RiverType(dir)).MovePenalty(MoveType)

                                    cormovedcount = 0

                                    ' The target is lowered only on strict improvement and stamped
                                    ' for the next round.
                                    If Value(x, y) + moveCost - cormovedcount < Value(cor.x, cor.y) - custom(cor.x, cor.y) Then
                                        topMovedCount += 1
                                        Value(cor.x, cor.y) = Value(x, y) + moveCost
                                        wasMovedTop(cor.x, cor.y) = maxTurnMoved + 1

                                        custom(cor.x, cor.y) = cormovedcount

                                    End If

                                End If
nextdir1:
                            Next
                        End If
                    Next
                Next
            Loop Until topMovedCount = 0

        End With
    End Sub

    ''' <summary>
    ''' Flood-fills positive values outward into cells holding 0, one hex ring per round, ignoring
    ''' regimes. Each round scans x then y, so when two sources can reach the same empty cell, the
    ''' one scanned first claims it. The stop test runs after a round, so rounds 0 through MaxSteps
    ''' all run. For example, MaxSteps 2 runs three rounds, and values spread up to three hexes.
    ''' </summary>
    Public Sub ExpandUniquesValuesForAnyRegime(Optional ByVal MaxSteps As Integer = 9999, Optional ByVal allowSea As Boolean = False, Optional ByVal valueMustBeBelow As Integer = -1)
        Dim x, y, dir, topMovedCount As Integer
        Dim test As Boolean
        With ai.game.Data.MapObj(0)
            Dim wasMovedTop(.MapWidth, .MapHeight) As Integer
            Dim maxTurnMoved As Integer = -1

            Do
                topMovedCount = 0
                maxTurnMoved += 1

                For x = 0 To Width
                    For y = 0 To Height

                        ' Only positive cells stamped with the current round spread. Every cell
                        ' starts stamped 0, so all seeds spread in the first round, while cells
                        ' filled during a round wait for the next one.
                        If Value(x, y) > 0 AndAlso wasMovedTop(x, y) = maxTurnMoved AndAlso (valueMustBeBelow = -1 OrElse Value(x, y) < valueMustBeBelow) Then
                            For dir = 0 To 5

                                ' The AIBlock test reads the source hex, not the target. The
                                ' target must be inside the matrix and still 0.
                                If ai.TempHexNeighbour(x, y, dir).onmap AndAlso ai.TempHexNeighbour(x, y, dir).x <= Width And ai.TempHexNeighbour(x, y, dir).y <= Height And ai.TempHexNeighbour(x, y, dir).x >= 0 And ai.TempHexNeighbour(x, y, dir).y >= 0 _
                                    AndAlso ai.game.Data.LandscapeTypeObj(ai.map.HexObj(ai.GetRealX(x, Left), y + Top).LandscapeType).AIBlock < 1 AndAlso Value(ai.TempHexNeighbour(x, y, dir).x, ai.TempHexNeighbour(x, y, dir).y) = 0 And (valueMustBeBelow = -1 OrElse Value(ai.TempHexNeighbour(x, y, dir).x, ai.TempHexNeighbour(x, y, dir).y) < valueMustBeBelow) Then
                                    test = False

                                    ' Sea targets are filled only when allowSea is True.
                                    If Not ai.game.Data.LandscapeTypeObj(ai.map.HexObj(ai.GetRealX(ai.TempHexNeighbour(x, y, dir).x, Left), ai.TempHexNeighbour(x, y, dir).y + Top).LandscapeType).IsSea OrElse allowSea Then test = True

                                    If test Then
                                        topMovedCount += 1
                                        Value(ai.TempHexNeighbour(x, y, dir).x, ai.TempHexNeighbour(x, y, dir).y) = Value(x, y)
                                        wasMovedTop(ai.TempHexNeighbour(x, y, dir).x, ai.TempHexNeighbour(x, y, dir).y) = maxTurnMoved + 1
                                    End If
                                End If
                            Next
                        End If

                    Next
                Next

            Loop Until topMovedCount = 0 Or MaxSteps <= maxTurnMoved
        End With

    End Sub

    ''' <summary>
    ''' Does the same flood fill as ExpandUniquesValuesForAnyRegime, but a value crosses only
    ''' between hexes of the same Regime. When areaSlotMustBeSame2 is 0 or more, both hexes must
    ''' also share a VAR_MATRIX_SUPERFRONT value. The parameter acts only as an on/off switch, and
    ''' its own value is never compared. The stop condition matches the any-regime variant, so
    ''' MaxSteps+1 rounds run at most.
    ''' </summary>
    Public Sub ExpandUniquesValuesForSameRegime(Optional ByVal MaxSteps As Integer = 9999, Optional ByVal areaSlotMustBeSame2 As Integer = -1, Optional ByVal valueMustBeBelow As Integer = -1)
        Dim x, y, dir, topMovedCount As Integer
        Dim test As Boolean
        With ai.game.Data.MapObj(0)
            Dim wasMovedTop(.MapWidth, .MapHeight) As Integer
            Dim maxTurnMoved As Integer = -1

            Do
                topMovedCount = 0
                maxTurnMoved += 1

                For x = 0 To Width
                    For y = 0 To Height

                        If Value(x, y) > 0 AndAlso wasMovedTop(x, y) = maxTurnMoved AndAlso (valueMustBeBelow = -1 OrElse Value(x, y) < valueMustBeBelow) Then
                            For dir = 0 To 5

                                If ai.TempHexNeighbour(x, y, dir).onmap AndAlso ai.TempHexNeighbour(x, y, dir).x <= Width And ai.TempHexNeighbour(x, y, dir).y <= Height And ai.TempHexNeighbour(x, y, dir).x >= 0 And ai.TempHexNeighbour(x, y, dir).y >= 0 _
                                    AndAlso ai.game.Data.LandscapeTypeObj(ai.map.HexObj(ai.GetRealX(x, Left), y + Top).LandscapeType).AIBlock < 1 AndAlso Value(ai.TempHexNeighbour(x, y, dir).x, ai.TempHexNeighbour(x, y, dir).y) = 0 And (valueMustBeBelow = -1 OrElse Value(ai.TempHexNeighbour(x, y, dir).x, ai.TempHexNeighbour(x, y, dir).y) < valueMustBeBelow) AndAlso ai.game.Data.LandscapeTypeObj(ai.map.HexObj(ai.GetRealX(x, Left), y + Top).LandscapeType).AIBlock < 1 Then
                                    test = False

                                    If areaSlotMustBeSame2 = -1 Then test = True
                                    ' Compares the superfront values of source and target, not the
                                    ' parameter.
                                    If areaSlotMustBeSame2 > -1 AndAlso ai.VAR_MATRIX_SUPERFRONT.Value(x, y) = ai.VAR_MATRIX_SUPERFRONT.Value(ai.TempHexNeighbour(x, y, dir).x, ai.TempHexNeighbour(x, y, dir).y) Then test = True

                                    ' Regime is read from the real hex objects through GetRealX
                                    ' and Top, so the comparison uses map coordinates, not matrix
                                    ' coordinates.
                                    If test AndAlso .HexObj(ai.GetRealX(x, Left), y + Top).Regime = .HexObj(ai.GetRealX(ai.TempHexNeighbour(x, y, dir).x, Left), ai.TempHexNeighbour(x, y, dir).y + Top).Regime Then
                                        topMovedCount += 1
                                        Value(ai.TempHexNeighbour(x, y, dir).x, ai.TempHexNeighbour(x, y, dir).y) = Value(x, y)
                                        wasMovedTop(ai.TempHexNeighbour(x, y, dir).x, ai.TempHexNeighbour(x, y, dir).y) = maxTurnMoved + 1
                                    End If
                                End If
                            Next
                        End If

                    Next
                Next

            Loop Until topMovedCount = 0 Or MaxSteps <= maxTurnMoved
        End With

    End Sub
    ''' <summary>
    ''' Flood-fills positive values into cells below 1 (zero or negative), one ring per round. It
    ''' refuses land-to-sea and sea-to-land steps. Into hexes with MaxRecon above 0 it allows only
    ''' steps within the same Regime, and it keeps out of hexes whose LastLT for the current turn is
    ''' sea. The stop test uses maxTurnMoved + 1, so MaxSteps rounds run. MaxSteps 2 spreads two
    ''' hexes, and 0 or 1 gives one round.
    ''' </summary>
    Public Sub ExpandAllNonZeroValuesForAnyRegime(ByVal MaxSteps As Integer)
        Dim x, y, dir, topMovedCount As Integer
        Dim test As Boolean
        Dim wasMovedTop(Width, Height) As Integer
        Dim maxTurnMoved As Integer = -1

        With ai.game.Data.MapObj(0)
            ' The neighbour table is rebuilt when it is smaller than the map in either dimension,
            ' before any lookup below indexes it.
            If ai.tempHexNeighbour.GetUpperBound(0) < ai.game.Data.MapObj(0).MapWidth OrElse ai.tempHexNeighbour.GetUpperBound(1) < ai.game.Data.MapObj(0).MapHeight Then ai.SetTempHexNeighbours()

            Do
                topMovedCount = 0
                maxTurnMoved += 1

                For x = 0 To Width
                    For y = 0 To Height

                        If Value(x, y) > 0 AndAlso wasMovedTop(x, y) = maxTurnMoved Then
                            For dir = 0 To 5

                                Dim cor = ai.tempHexNeighbour(x, y, dir)
                                If cor.onmap AndAlso cor.x <= Width And cor.y <= Height AndAlso Value(cor.x, cor.y) < 1 Then
                                    test = True
                                    ' The sea mismatch applies only when both hexes have a LastLT
                                    ' index above -1 for the current turn. An unknown landscape on
                                    ' either side skips this check.
                                    If .HexObj(cor.x, cor.y).LastLT(DrawMod.TGame.Data.Turn) > -1 AndAlso .HexObj(x, y).LastLT(DrawMod.TGame.Data.Turn) > -1 AndAlso DrawMod.TGame.Data.LandscapeTypeObj(.HexObj(cor.x, cor.y).LastLT(DrawMod.TGame.Data.Turn)).IsSea <> DrawMod.TGame.Data.LandscapeTypeObj(.HexObj(x, y).LastLT(DrawMod.TGame.Data.Turn)).IsSea Then test = False

                                    ' Where the target has MaxRecon above 0, only the regime check
                                    ' applies. Otherwise a target whose current-turn LastLT is sea
                                    ' is refused, even from another sea hex.
                                    If .HexObj(cor.x, cor.y).MaxRecon > 0 Then
                                        If .HexObj(x, y).Regime <> .HexObj(cor.x, cor.y).Regime Then test = False


                                    ElseIf .HexObj(cor.x, cor.y).LastLT(DrawMod.TGame.Data.Turn) > -1 AndAlso DrawMod.TGame.Data.LandscapeTypeObj(.HexObj(cor.x, cor.y).LastLT(DrawMod.TGame.Data.Turn)).IsSea Then
                                        test = False
                                    End If


                                    If test Then
                                        topMovedCount += 1
                                        ' The value is copied unchanged, not incremented, so every
                                        ' filled cell carries the value of the seed that reached
                                        ' it first in scan order.
                                        Value(cor.x, cor.y) = Value(x, y)
                                        wasMovedTop(cor.x, cor.y) = maxTurnMoved + 1
                                    End If
                                End If
                            Next
                        End If

                    Next
                Next

            Loop Until topMovedCount = 0 Or MaxSteps <= maxTurnMoved + 1

        End With

    End Sub


End Class
