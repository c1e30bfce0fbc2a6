' Plans moves for the units of one AI front. Each routine clears MoveList and fills it with AIMove
' entries that send a unit to a chosen hex. The routines share the front's state: the per-unit
' cost grids MoveCostMove and MoveCostArtMove, indexed in the same order as front.units and
' front.artUnits; the predecessor grids MoveFromMove and MoveFromArtMove; and the enemyDistance,
' FrontArea, FriendlySupply and Owner matrices. All of these use matrix coordinates, which
' GetRealX(x) and y + Top turn into map coordinates. The ground routines seed a distance matrix
' with 0 at goal hexes, spread it outward, and score every hex a unit can reach; the air routines
' score airfields inside the front area instead.
Imports WindowsApplication1.MapClass
Imports WindowsApplication1.AlphaCalculationClass
Imports WindowsApplication1.SucheClass
Imports WindowsApplication1.HandyFunctionsClass
Imports WindowsApplication1.PbemClass

Partial Public Class AITheater


    ''' <summary>
    ''' Gives each idle unit of the front one move toward the front's target hex, landing on the
    ''' best hex it can reach this turn.
    ''' </summary>
    Public Sub SetStrategicMove()
        Dim x, y, i, lowestAp As Integer
        Dim hexScore, bestScore, bestX, bestY As Integer
        MoveList = New AIMoveList

        ' Every hex starts at 9999 and only the target hex is 0, so after the expansion lower
        ' values mark hexes nearer the target; hexes the expansion never reaches keep 9999.
        Dim DistanceMatrix As New AIMatrix(ai, Width, Height, Top, Left)
        DistanceMatrix.SetAllValuesTo(9999)
        DistanceMatrix.Value(front.targetX, front.targetY) = 0
        DistanceMatrix.ExpandAsSimplifiedSupplyRouteMatrix(ai.VAR_SUPPLY_FRIENDLY_MOVETYPE, Owner, 1, False, False, True, 0, False, 1.0, 0)

        If front.targetX = 64 And front.targetY = 89 Then
            lowestAp = lowestAp
        End If

        Dim UnitID As Integer
        ' The same index i selects both the unit and its MoveCostMove grid, so the grids must have
        ' been built in front.units order.
        For i = 0 To front.units.counter
            UnitID = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(i))
            If UnitID > -1 Then
                ' Units that already moved or attacked this turn get no new move.
                If ai.game.Data.UnitObj(UnitID).DidMove = False And ai.game.Data.UnitObj(UnitID).DidAttack = False Then
                    ' A unit already standing on the target hex is left where it is.
                    If ai.game.Data.UnitObj(UnitID).X = front.targetX And ai.game.Data.UnitObj(UnitID).Y = front.targetY Then
                        Continue For
                    End If

                    bestScore = 9999999
                    bestX = -1
                    For x = 0 To Width
                        For y = 0 To Height
                            lowestAp = ai.game.HandyFunctionsObj.GetLowestAp(UnitID, False)
                            ' Only hexes whose move cost fits within the unit's lowest AP are
                            ' considered, so the move can be finished this turn.
                            If MoveCostMove(i).Value(x, y) <= lowestAp Then
                                ' Distance dominates the score and move cost only breaks ties. For
                                ' example, distance 1 at cost 90 scores 190 and beats distance 2
                                ' at cost 15, which scores 215.
                                hexScore = DistanceMatrix.Value(x, y) * 100 + MoveCostMove(i).Value(x, y)
                                ' With a strict comparison, the first hex in x-then-y scan order
                                ' wins a tie.
                                If hexScore < bestScore Then
                                    bestScore = DistanceMatrix.Value(x, y) * 100
                                    bestScore += MoveCostMove(i).Value(x, y)
                                    bestX = x
                                    bestY = y
                                End If
                            End If
                        Next
                    Next

                    ' If bestX is still -1, no hex was within reach and the unit gets no move.
                    If bestX > -1 Then
                        Dim move As New AIMove
                        move.UnitAIid = ai.game.Data.UnitObj(UnitID).AIid
                        move.MoveTo.x = GetRealX(bestX)
                        move.MoveTo.y = bestY + Top
                        move.MoveTo.onmap = True
                        MoveList.AddMove(move)
                    End If
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Chooses at most one move for the whole front: the single unit and hex pair with the lowest
    ''' score across all idle units. Hexes found in any of the three pass lists are never chosen.
    ''' Score returns the weight of the chosen kind of hex, and triedX and triedY return the chosen
    ''' matrix coordinates.
    ''' </summary>
    Public Sub SetDefensiveZoneMove(ByRef passList As PassHexList, ByRef tempPassList As PassHexList, ByRef tryPassList As PassHexList)
        Dim x, y, i, lowestAp, unitID As Integer
        Dim bestMoveCostMod, bestScore, bestX, bestY, canUnitID, moveCostMod, tempScore As Integer
        MoveList = New AIMoveList
        ' These are reset first, so when no hex qualifies the caller sees Score 0 and triedX and
        ' triedY at -1.
        Score = 0
        triedX = -1
        triedY = -1

        Dim DistanceMatrix As New AIMatrix(ai, Width, Height, Top, Left)

        For x = 0 To Width
            For y = 0 To Height
                DistanceMatrix.Value(x, y) = 9999
                ' A hex belongs to this front's zone when its VAR_MATRIX_ZONES value plus 1000000
                ' equals FrontID. Only owned zone hexes (Owner 1) are seeded with distance 0.
                If ai.VAR_MATRIX_ZONES.Value(GetRealX(x), y + Top) + 1000000 = front.FrontID Then
                    If Owner.Value(x, y) = 1 Then
                        DistanceMatrix.Value(x, y) = 0
                    End If
                End If
            Next
        Next


        DistanceMatrix.ExpandAsSimplifiedSupplyRouteMatrix(ai.VAR_SUPPLY_FRIENDLY_MOVETYPE, Owner, 1, False, True, True, 0, False, 1.0, 0)

        ' bestScore and bestX are set once, before the unit loop, so candidates from all units
        ' compete for the single move.
        bestScore = 99999
        bestX = -1
        For i = 0 To front.units.counter
            unitID = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(i))
            If unitID > -1 Then
                If ai.game.Data.UnitObj(unitID).DidMove = False And ai.game.Data.UnitObj(unitID).DidAttack = False Then
                    For x = 0 To Width
                        For y = 0 To Height
                            ' The unit's own hex is skipped, since staying put is not a move.
                            If GetRealX(x) <> ai.game.Data.UnitObj(unitID).X Or y + Top <> ai.game.Data.UnitObj(unitID).Y Then


                                lowestAp = ai.game.HandyFunctionsObj.GetLowestAp(unitID, False)
                                If MoveCostMove(i).Value(x, y) <= lowestAp Then
                                    ' Each pass list is queried with the same argument 3, and a
                                    ' hex must be absent from all three lists to be scored.
                                    If passList.Exists(x, y, 3) = False Then
                                        If tempPassList.Exists(x, y, 3) = False Then
                                            If tryPassList.Exists(x, y, 3) = False Then
                                                ' In-zone owned hexes were seeded with distance 0,
                                                ' so this base score is 0 for them and rises by 100
                                                ' per distance step for other hexes.
                                                tempScore = DistanceMatrix.Value(x, y) * 100
                                                'multiply by 100 in line above, to better assess locations which are close

                                                Dim canAddUnit As Boolean = True
                                                If ai.VAR_MATRIX_ZONES.Value(GetRealX(x), y + Top) + 1000000 = front.FrontID Then
                                                    moveCostMod = 700
                                                    ' When a unit already inside the zone moves to
                                                    ' another zone hex, the move is allowed only if its
                                                    ' current hex's UnitCounter minus 1 exceeds the
                                                    ' destination's UnitCounter. For example, a source
                                                    ' holding 3 units (counter 2) may move to a hex
                                                    ' holding 1 unit (counter 0), but not to one holding
                                                    ' 2 units (counter 1).
                                                    If ai.VAR_MATRIX_ZONES.Value(ai.game.Data.UnitObj(unitID).X, ai.game.Data.UnitObj(unitID).Y) + 1000000 = front.FrontID Then
                                                        If ai.game.Data.MapObj(0).HexObj(ai.game.Data.UnitObj(unitID).X, ai.game.Data.UnitObj(unitID).Y).UnitCounter - 1 <= ai.game.Data.MapObj(0).HexObj(GetRealX(x), y + Top).UnitCounter Then
                                                            canAddUnit = False
                                                        End If
                                                    End If

                                                    If canAddUnit = True Then
                                                        ' UnitCounter is the last index of the hex's unit
                                                        ' list, so -1 means the hex is empty and 0 means it
                                                        ' holds one unit. Emptier hexes get a larger divisor
                                                        ' and a larger bonus. For example, a base score of
                                                        ' 300 becomes 43 - 10 = 33 on an empty hex (VB
                                                        ' rounds on the assignment), but 150 - 4 = 146 on a
                                                        ' hex holding 3 or more units.
                                                        If ai.game.Data.MapObj(0).HexObj(GetRealX(x), y + Top).UnitCounter = -1 Then
                                                            tempScore = tempScore / 7.0#
                                                            tempScore = tempScore - 10
                                                            moveCostMod = 2000
                                                        ElseIf ai.game.Data.MapObj(0).HexObj(GetRealX(x), y + Top).UnitCounter = 0 Then
                                                            tempScore = tempScore / 5.0#
                                                            tempScore = tempScore - 8
                                                            moveCostMod = 1700
                                                        ElseIf ai.game.Data.MapObj(0).HexObj(GetRealX(x), y + Top).UnitCounter = 1 Then
                                                            tempScore = tempScore / 3.0#
                                                            tempScore = tempScore - 6
                                                            moveCostMod = 1300
                                                        ElseIf ai.game.Data.MapObj(0).HexObj(GetRealX(x), y + Top).UnitCounter >= 2 Then
                                                            tempScore = tempScore / 2.0#
                                                            tempScore = tempScore - 4
                                                            moveCostMod = 1000
                                                        End If


                                                    End If

                                                Else
                                                    ' A hex outside the zone keeps its plain distance
                                                    ' score and the lowest weight, 500. A unit already
                                                    ' inside the zone may not be pulled out to it.
                                                    moveCostMod = 500
                                                    If ai.VAR_MATRIX_ZONES.Value(ai.game.Data.UnitObj(unitID).X, ai.game.Data.UnitObj(unitID).Y) + 1000000 = front.FrontID Then
                                                        canAddUnit = False
                                                    End If
                                                End If


                                                ' The comparison is strict, so on a tie the earlier
                                                ' unit in front.units order, and within a unit the
                                                ' earlier hex in scan order, keeps the slot.
                                                If tempScore < bestScore And canAddUnit = True Then
                                                    bestScore = tempScore
                                                    bestX = x
                                                    bestY = y
                                                    bestMoveCostMod = moveCostMod
                                                    canUnitID = unitID
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    Next
                End If
            End If
        Next

        ' triedX and triedY stay in matrix coordinates, while the move itself gets map
        ' coordinates.
        If bestX > -1 Then
            triedX = bestX
            triedY = bestY
            Dim move As New AIMove
            move.UnitAIid = ai.game.Data.UnitObj(canUnitID).AIid
            move.MoveTo.x = GetRealX(bestX)
            move.MoveTo.y = bestY + Top
            move.MoveTo.onmap = True
            MoveList.AddMove(move)
            Score = bestMoveCostMod
        End If


    End Sub

    ''' <summary>
    ''' Moves reserve units toward this front's own hexes, or toward the target front's hexes when
    ''' TargetFrontID is positive, then does the same for the artillery units. Each move is cut back
    ''' along the unit's route to the last point it can reach within its lowest AP.
    ''' </summary>
    Public Sub SetReserveMove()
        Dim i, unitID, x, y, lowestAp, LowestAP2 As Integer
        Dim hexScore, bestScore, canUnitID, bestX, bestY, DistAgg, nrUnits As Integer
        MoveList = New AIMoveList

        Dim DistanceMatrix As New AIMatrix(ai, Width, Height, Top, Left)


        For x = 0 To Width
            For y = 0 To Height
                DistanceMatrix.Value(x, y) = 9999
                ' A TargetFrontID of 0 or less means the goal is this front's own owned hexes in
                ' frontMatrix; otherwise the goal is the target front's owned hexes.
                If front.TargetFrontID <= 0 Then
                    If ai.frontMatrix.Value(GetRealX(x), y + Top) = front.FrontID Then
                        If Owner.Value(x, y) = 1 Then
                            DistanceMatrix.Value(x, y) = 0
                        End If
                    End If

                Else
                    If ai.frontMatrix.Value(GetRealX(x), y + Top) = front.TargetFrontID Then
                        If Owner.Value(x, y) = 1 Then
                            DistanceMatrix.Value(x, y) = 0
                        End If
                    End If
                End If
            Next
        Next

        If front.TargetFrontID > 0 Then
            Dim targetFront As AIFront = frontList.FindFront(front.TargetFrontID)
            If IsNothing(targetFront) = False Then
                ' When the target front has stance 4 or front type 12, the zero goal area is
                ' widened before the per-unit expansion. It grows by VAR_FRONTLINE_DEPTH hexes
                ' only when every neighbour front also has stance 4 (oow equals Counter + 1,
                ' because Counter is the last index) and the target front has no friendly zero
                ' border; otherwise it grows by just 1.
                If targetFront.Stance = 4 Or targetFront.FrontType = 12 Then
                    Dim oow As Integer = 0
                    Dim nrFronts As SimpleList = targetFront.GetNeighbourFrontList
                    Dim ffront As AIFront
                    For i = 0 To nrFronts.Counter
                        ffront = frontList.FindFront(nrFronts.Id(i))
                        If ffront.Stance = 4 Then
                            oow = oow + 1
                        End If
                    Next
                    If oow = nrFronts.Counter + 1 And targetFront.HasFriendlyZeroBorder() = False Then
                        DistanceMatrix.ExpandSpecificValueForSameRegime(0, ai.VAR_FRONTLINE_DEPTH)
                    Else
                        DistanceMatrix.ExpandSpecificValueForSameRegime(0, 1)
                    End If
                End If
            End If
        End If

        ' The seeded matrix is kept aside so that each unit's expansion, which depends on its own
        ' move type, starts from the same goal seeds.
        Dim InitialDistanceMatrix As AIMatrix = DistanceMatrix.Clone


        For i = 0 To front.units.counter
            unitID = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(i))
            If unitID > -1 Then
                DistanceMatrix = InitialDistanceMatrix.Clone
                ' Each unit gets its own distance matrix expanded with its own move type, so the
                ' same terrain can give different distances to different units.
                DistanceMatrix.ExpandAsSimplifiedSupplyRouteMatrix(ai.game.Data.SFTypeObj(ai.game.Data.UnitObj(unitID).TempType).MoveType, Owner, 1, True, False, True, 999, False, 1.0, 0)

                ' A unit already inside the target front's goal area (distance 0 at its own hex,
                ' converted with GetMatrixX and Y - Top) is skipped.
                If front.TargetFrontID > 0 And DistanceMatrix.Value(GetMatrixX(ai.game.Data.UnitObj(unitID).X), ai.game.Data.UnitObj(unitID).Y - Top) = 0 Then
                    Continue For
                End If

                ' Unless the front type is 2, a unit already standing on one of its own front's
                ' hexes stays put. Here frontMatrix is read with the unit's map coordinates
                ' directly.
                If front.FrontType <> 2 And ai.frontMatrix.Value(ai.game.Data.UnitObj(unitID).X, ai.game.Data.UnitObj(unitID).Y) = front.FrontID Then
                    Continue For
                End If

                bestScore = 99999999
                bestX = -1
                For x = 0 To Width
                    For y = 0 To Height
                        ' A cost of 999 or more marks a hex the unit cannot reach at all, even
                        ' over several turns.
                        If MoveCostMove(i).Value(x, y) < 999 Then
                            hexScore = DistanceMatrix.Value(x, y) * 2
                            ' enemyDistance is clamped to the range 1 to 10 before the bands below
                            ' are tested.
                            Dim distance As Integer = Math.Min(10, Math.Max(1, enemyDistance.Value(x, y)))
                            ' Example: distance 5 and move cost 30 give 5*2 + CInt(15) = 25. That
                            ' becomes 50 when an enemy is 1 to 2 hexes away, stays 25 at 3 hexes,
                            ' and becomes 100 (the score times 4) at 4 hexes or more, so hexes
                            ' three hexes from the enemy are preferred.
                            hexScore = hexScore + CInt(MoveCostMove(i).Value(x, y) / 2.0#)
                            nrUnits = ai.game.Data.MapObj(0).HexObj(GetRealX(x), y + Top).UnitCounter + 1
                            If distance >= 1 And distance <= 2 Then
                                hexScore = hexScore * 2
                            ElseIf distance >= 1 And distance <= 3 Then
                                hexScore = hexScore + 0

                            Else
                                hexScore = hexScore + (hexScore * (3))
                            End If
                            If hexScore < bestScore Then
                                bestScore = hexScore
                                bestX = x
                                bestY = y
                            End If

                        End If
                    Next
                Next

                If bestX > -1 Then
                    Dim move As New AIMove
                    move.UnitAIid = ai.game.Data.UnitObj(unitID).AIid
                    Dim moveTo2 As Coordinate
                    moveTo2.x = bestX
                    moveTo2.y = bestY
                    moveTo2.onmap = True
                    Dim keepLooking As Boolean = True
                    LowestAP2 = ai.game.HandyFunctionsObj.GetLowestAp(unitID, False)


                    Dim TempScore2 As Integer = 9999

                    ' Walks back from the best hex along the predecessor grid until it reaches a
                    ' hex whose cost fits within the unit's lowest AP, so the move ends where the
                    ' unit can get this turn. For example, a target costing 25 with 10 AP steps
                    ' back through costs 18 and 9 and stops at the hex costing 9.
                    While moveTo2.onmap = True And keepLooking = True
                        ' A predecessor outside the matrix ends the walk, and the check after the
                        ' loop then adds no move.
                        If moveTo2.x > Width Or moveTo2.y > Height Then
                            keepLooking = False
                        ElseIf MoveCostMove(i).Value(moveTo2.x, moveTo2.y) > LowestAP2 And MoveCostMove(i).Value(moveTo2.x, moveTo2.y) < TempScore2 Then
                            TempScore2 = MoveCostMove(i).Value(moveTo2.x, moveTo2.y)
                            moveTo2 = MoveFromMove(i).Value(moveTo2.x, moveTo2.y)
                        Else
                            keepLooking = False
                        End If

                    End While
                    ' If the walk ended because the predecessor left the map (onmap False),
                    ' keepLooking stays True and no move is added.
                    If keepLooking = False Then
                        If moveTo2.x > Width Or moveTo2.y > Height Then

                        ElseIf MoveCostMove(i).Value(moveTo2.x, moveTo2.y) > 0 Then
                            move.MoveTo.x = GetRealX(moveTo2.x)
                            move.MoveTo.y = moveTo2.y + Top
                            move.MoveTo.onmap = True
                            MoveList.AddMove(move)
                        End If
                    End If


                End If
            End If
        Next

        ' Artillery uses the same goal matrix and skip rules, but its own cost and predecessor
        ' grids, and a scoring that penalises crowded hexes.
        For i = 0 To front.artUnits.counter
            unitID = ai.game.HandyFunctionsObj.GetUnitByAIid(front.artUnits.AIid(i))
            If unitID > -1 Then
                DistanceMatrix = InitialDistanceMatrix.Clone
                DistanceMatrix.ExpandAsSimplifiedSupplyRouteMatrix(ai.game.Data.SFTypeObj(ai.game.Data.UnitObj(unitID).TempType).MoveType, Owner, 1, True, False, True, 999, False, 1.0, 0)

                If front.TargetFrontID > 0 And DistanceMatrix.Value(GetMatrixX(ai.game.Data.UnitObj(unitID).X), ai.game.Data.UnitObj(unitID).Y - Top) = 0 Then
                    Continue For
                End If

                If front.FrontType <> 2 And ai.frontMatrix.Value(ai.game.Data.UnitObj(unitID).X, ai.game.Data.UnitObj(unitID).Y) = front.FrontID Then
                    Continue For
                End If

                bestScore = 99999999
                bestX = -1
                ' The artillery grids may be absent or shorter than the artillery list, and in
                ' that case the unit gets no move.
                If IsNothing(MoveCostArtMove) = False Then
                    If i <= MoveCostArtMove.GetUpperBound(0) Then
                        For x = 0 To Width
                            For y = 0 To Height
                                If MoveCostArtMove(i).Value(x, y) < 999 Then
                                    hexScore = DistanceMatrix.Value(x, y) * 2
                                    Dim distance As Integer = Math.Min(10, Math.Max(1, enemyDistance.Value(x, y)))
                                    hexScore = hexScore + CInt(MoveCostArtMove(i).Value(x, y) / 2.0#)
                                    ' nrUnits is the number of units already on the hex, because
                                    ' UnitCounter is the last index.
                                    nrUnits = ai.game.Data.MapObj(0).HexObj(GetRealX(x), y + Top).UnitCounter + 1

                                    If nrUnits > 3 And front.TargetFrontID = 200 Then
                                        i = i
                                    End If

                                    ' The crowding penalty grows with closeness to the enemy. For
                                    ' 2 units already on a hex, it adds 2*10*3 = 60 within 3
                                    ' hexes, 2*4*3 = 24 at 4 to 5 hexes, and 20 further away; an
                                    ' empty hex adds nothing.
                                    If distance >= 1 And distance <= 3 Then
                                        hexScore = hexScore + nrUnits * 10 * (nrUnits + 1)
                                    ElseIf distance >= 1 And distance <= 5 Then
                                        hexScore = hexScore + nrUnits * 4 * (nrUnits + 1)
                                    Else
                                        hexScore = hexScore + nrUnits * 10
                                    End If

                                    If hexScore < bestScore Then
                                        bestScore = hexScore
                                        bestX = x
                                        bestY = y
                                    End If
                                End If
                            Next
                        Next
                    End If
                End If
                If bestX > -1 Then
                    Dim move As New AIMove
                    move.UnitAIid = ai.game.Data.UnitObj(unitID).AIid
                    Dim moveTo2 As Coordinate
                    moveTo2.x = bestX
                    moveTo2.y = bestY
                    moveTo2.onmap = True
                    Dim keepLooking As Boolean = True
                    LowestAP2 = ai.game.HandyFunctionsObj.GetLowestAp(unitID, False)

                    Dim x0 As Integer = 0

                    ' Artillery has no falling-cost guard, so the walk is capped instead. After
                    ' 100 steps it exits with keepLooking still True, and no move is added.
                    While moveTo2.onmap = True And keepLooking = True
                        x0 = x0 + 1
                        If moveTo2.x > Width Or moveTo2.y > Height Then
                            keepLooking = False
                        ElseIf MoveCostArtMove(i).Value(moveTo2.x, moveTo2.y) > LowestAP2 Then

                            moveTo2 = MoveFromArtMove(i).Value(moveTo2.x, moveTo2.y)
                        Else
                            keepLooking = False
                        End If
                        If x0 > 99 Then
                            Exit While
                        End If

                    End While
                    If keepLooking = False Then
                        If moveTo2.x > Width Or moveTo2.y > Height Then

                        ElseIf MoveCostArtMove(i).Value(moveTo2.x, moveTo2.y) > 0 Then
                            move.MoveTo.x = GetRealX(moveTo2.x)
                            move.MoveTo.y = moveTo2.y + Top
                            move.MoveTo.onmap = True
                            MoveList.AddMove(move)
                        End If
                    End If


                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Positions each idle air unit on the highest-scoring airfield in the front area, or on a road
    ''' hex if the unit needs no airfield. The score weighs enemy distance, supply, travel cost,
    ''' crowding and how many target-front units lie within reach.
    ''' </summary>
    Public Sub SetAirMove()
        Dim x, y, i, j, lowestAp As Integer
        Dim hexScore, bestScore, bestX, bestY As Integer
        MoveList = New AIMoveList
        Dim targetFront As AIFront

        If front.TargetFrontID > 0 Then
            targetFront = frontList.FindFront(front.TargetFrontID)
        End If

        Dim UnitID As Integer
        For i = 0 To front.units.counter
            UnitID = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(i))
            If UnitID > -1 Then
                If ai.game.Data.UnitObj(UnitID).DidMove = False And ai.game.Data.UnitObj(UnitID).DidAttack = False Then

                    ' Only 60% of the unit's maximum air range, rounded down, counts as reach for
                    ' the interception score below.
                    Dim maxAirRange As Integer = Math.Floor(ai.game.HandyFunctionsObj.GetMaxAirRange(UnitID) * 0.6)
                    ' Any minimum airfield level below 1 is treated as 0, meaning the unit may
                    ' also use road hexes.
                    Dim baseLevel As Integer = ai.game.HandyFunctionsObj.SE1_GetUnitMinimumAirfieldLevel(UnitID)
                    If baseLevel < 1 Then
                        baseLevel = 0
                    End If

                    ' Starting at 0 with a strict comparison means a hex scoring 0 is never
                    ' chosen, so if every candidate is clamped to 0 the unit gets no move.
                    bestScore = 0
                    bestX = -1
                    For x = 0 To Width
                        For y = 0 To Height
                            lowestAp = ai.game.HandyFunctionsObj.GetLowestAp(UnitID, False)
                            ' Air units may target hexes costing up to twice their lowest AP.
                            If MoveCostMove(i).Value(x, y) <= lowestAp * 2 Then
                                If FrontArea.Value(x, y) > 0 Then
                                    If ai.game.HandyFunctionsObj.IsHexAirfield(GetRealX(x), Top + y, 0) Or (baseLevel < 1 And ai.game.HandyFunctionsObj.HasHexRoad(GetRealX(x), y + Top, 0)) Then
                                        hexScore = 50 * FrontArea.Value(x, y)
                                        ' Units that need an airfield get a bonus for distance
                                        ' from the enemy (+1000 at distance 0, else +50 per hex)
                                        ' and heavy penalties within 4 hexes. For example, with
                                        ' FrontArea 3 and an enemy 2 hexes away, the score is 150
                                        ' + 100 - 1000 = -750, which is later clamped to 0.
                                        If baseLevel > 0 Then
                                            If enemyDistance.Value(x, y) = 0 Then
                                                hexScore = hexScore + 1000
                                            Else
                                                hexScore = hexScore + enemyDistance.Value(x, y) * 50
                                            End If
                                            If enemyDistance.Value(x, y) = 1 Then
                                                hexScore = hexScore - 2000
                                            End If
                                            If enemyDistance.Value(x, y) = 2 Then
                                                hexScore = hexScore - 1000
                                            End If
                                            If enemyDistance.Value(x, y) = 3 Then
                                                hexScore = hexScore - 300
                                            End If
                                            If enemyDistance.Value(x, y) = 4 Then
                                                hexScore = hexScore - 80
                                            End If
                                        Else
                                            If enemyDistance.Value(x, y) = 1 Then
                                                hexScore = hexScore - 2000
                                            End If
                                            If enemyDistance.Value(x, y) = 2 Then
                                                hexScore = hexScore - 1200
                                            End If
                                            If enemyDistance.Value(x, y) = 3 Then
                                                hexScore = hexScore - 800
                                            End If
                                            If enemyDistance.Value(x, y) = 4 Then
                                                hexScore = hexScore - 400
                                            End If
                                            If enemyDistance.Value(x, y) = 5 Then
                                                hexScore = hexScore - 100
                                            End If

                                        End If
                                        ' The supply penalties add up: a hex beyond all three
                                        ' range thresholds loses 3000 in total.
                                        If FriendlySupply.Value(x, y) > ai.VAR_SUPPLY_75PERCENT_RANGE Then
                                            hexScore = hexScore - 500
                                        End If
                                        If FriendlySupply.Value(x, y) > ai.VAR_SUPPLY_50PERCENT_RANGE Then
                                            hexScore = hexScore - 1000
                                        End If
                                        If FriendlySupply.Value(x, y) > ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                            hexScore = hexScore - 1500
                                        End If
                                        ' Travel cost shrinks the score proportionally. A cost of
                                        ' 50 removes 10%, and a cost of 100 removes 20%.
                                        hexScore = hexScore - CInt(hexScore * 0.2 * MoveCostMove(i).Value(x, y) / 100.0)
                                        If hexScore < 0 Then
                                            hexScore = 0
                                        End If

                                        ' The unit's current hex gets a +100 bonus, so it stays
                                        ' put when scores are nearly equal.
                                        If ai.game.Data.UnitObj(UnitID).X = GetRealX(x) And ai.game.Data.UnitObj(UnitID).Y = y + Top Then
                                            hexScore = hexScore + 100
                                        End If

                                        ' Counts other air units already on the hex, plus moves
                                        ' planned to the same hex earlier in this call. Units
                                        ' processed earlier therefore spread later ones across
                                        ' airfields.
                                        Dim nrSameMove As Integer = 0
                                        For j = 0 To ai.game.Data.MapObj(0).HexObj(GetRealX(x), y + Top).UnitCounter
                                            Dim airUnit As Integer = ai.game.Data.MapObj(0).HexObj(GetRealX(x), y + Top).UnitList(j)
                                            If ai.game.HandyFunctionsObj.HasUnitAirSF(airUnit, False, False, False) And airUnit <> UnitID Then
                                                nrSameMove = nrSameMove + 1
                                            End If
                                        Next

                                        For j = 0 To MoveList.Counter
                                            If MoveList.Move(j).MoveTo.x = GetRealX(x) And MoveList.Move(j).MoveTo.y = y + Top Then
                                                nrSameMove = nrSameMove + 1
                                            End If
                                        Next

                                        If ai.game.Data.Turn = 4 Then
                                            i = i
                                        End If

                                        If nrSameMove > 0 Then
                                            ' With crowding, 62% of the score is kept and the
                                            ' other 38% is divided by the stack size plus one. For
                                            ' example, 1000 with one other unit becomes 620 + 190
                                            ' = 810.
                                            hexScore = CInt(hexScore * 0.62) + CInt(hexScore * 0.38 / (nrSameMove + 1))
                                        End If

                                        If IsNothing(targetFront) = False Then
                                            Dim interceptCount As Integer = 0
                                            If targetFront.units.counter > -1 Or targetFront.artUnits.counter > -1 Then
                                                ' nrEnenyUnits equals the total unit count of the
                                                ' target front, because each counter is a last
                                                ' index.
                                                Dim nrEnenyUnits As Integer = 2 + targetFront.units.counter + targetFront.artUnits.counter
                                                For j = 0 To targetFront.units.counter
                                                    Dim unitID2 As Integer = ai.game.HandyFunctionsObj.GetUnitByAIid(targetFront.units.AIid(j))
                                                    If unitID2 > -1 Then
                                                        Dim dist As Integer = ai.game.HandyFunctionsObj.Distance(GetRealX(x), y + Top, 0, ai.game.Data.UnitObj(unitID2).X, ai.game.Data.UnitObj(unitID2).Y, 0, maxAirRange)
                                                        If dist <= maxAirRange Then
                                                            interceptCount = interceptCount + 1
                                                        End If
                                                    End If
                                                Next
                                                For j = 0 To targetFront.artUnits.counter
                                                    Dim unitID2 As Integer = ai.game.HandyFunctionsObj.GetUnitByAIid(targetFront.artUnits.AIid(j))
                                                    If unitID2 > -1 Then
                                                        Dim dist As Integer = ai.game.HandyFunctionsObj.Distance(GetRealX(x), y + Top, 0, ai.game.Data.UnitObj(unitID2).X, ai.game.Data.UnitObj(unitID2).Y, 0, maxAirRange)
                                                        If dist <= maxAirRange Then
                                                            interceptCount = interceptCount + 1
                                                        End If
                                                    End If
                                                Next
                                                ' The score keeps 15% outright and scales the rest
                                                ' by the share of target-front units within reach.
                                                ' For example, 1000 with 3 of 4 units in reach gives
                                                ' 150 + 638 = 788.
                                                hexScore = CInt(hexScore * 0.15) + CInt((hexScore * 0.85) * (interceptCount / nrEnenyUnits))
                                            End If
                                        End If

                                        If hexScore > bestScore Then
                                            bestScore = hexScore
                                            bestX = x
                                            bestY = y
                                        End If
                                    End If

                                End If
                            End If
                        Next
                    Next

                    If bestX > -1 Then
                        Dim move As New AIMove
                        move.UnitAIid = ai.game.Data.UnitObj(UnitID).AIid
                        move.MoveTo.x = GetRealX(bestX)
                        move.MoveTo.y = bestY + Top
                        move.MoveTo.onmap = True
                        MoveList.AddMove(move)
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Sends each idle air transport unit to the best airfield it can reach this turn inside the
    ''' front area. When the target front gives a centre point, the move is marked as an air
    ''' transport mission, with its destination chosen near that point.
    ''' </summary>
    Public Sub SetAirTransportMove()
        Dim x, y, i, j, lowestAp As Integer
        Dim lowestscore, bestScore, bestX, bestY As Integer
        MoveList = New AIMoveList

        Dim UnitID As Integer
        For i = 0 To front.units.counter
            UnitID = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(i))
            If UnitID > -1 Then
                If ai.game.Data.UnitObj(UnitID).DidMove = False And ai.game.Data.UnitObj(UnitID).DidAttack = False Then

                    bestScore = 0
                    bestX = -1
                    For x = 0 To Width
                        For y = 0 To Height
                            lowestAp = ai.game.HandyFunctionsObj.GetLowestAp(UnitID, False)
                            ' Unlike SetAirMove, the hex must be reachable within one lowest-AP
                            ' turn and must be an airfield.
                            If MoveCostMove(i).Value(x, y) <= lowestAp Then
                                If FrontArea.Value(x, y) > 0 Then
                                    If ai.game.HandyFunctionsObj.IsHexAirfield(GetRealX(x), Top + y, 0) Then
                                        Dim hexScore As Integer = 50 * FrontArea.Value(x, y)
                                        If enemyDistance.Value(x, y) = 0 Then
                                            hexScore = hexScore + 1000
                                        Else
                                            hexScore = hexScore + enemyDistance.Value(x, y) * 50
                                        End If
                                        If enemyDistance.Value(x, y) = 1 Then
                                            hexScore = hexScore - 2000
                                        End If
                                        If enemyDistance.Value(x, y) = 2 Then
                                            hexScore = hexScore - 1000
                                        End If
                                        If enemyDistance.Value(x, y) = 3 Then
                                            hexScore = hexScore - 500
                                        End If
                                        If FriendlySupply.Value(x, y) > ai.VAR_SUPPLY_75PERCENT_RANGE Then
                                            hexScore = hexScore - 500
                                        End If
                                        If FriendlySupply.Value(x, y) > ai.VAR_SUPPLY_50PERCENT_RANGE Then
                                            hexScore = hexScore - 1000
                                        End If
                                        If FriendlySupply.Value(x, y) > ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                            hexScore = hexScore - 1500
                                        End If

                                        ' The airfield stack modifier is scaled by 1000, so it can
                                        ' outweigh the distance and supply terms, and the move
                                        ' cost is then subtracted point for point.
                                        hexScore = hexScore + CInt(ai.game.HandyFunctionsObj.GetAirFieldStackModifier(GetRealX(x), y + Top, UnitID) * 1000.0F)
                                        hexScore = hexScore - MoveCostMove(i).Value(x, y)

                                        If ai.game.Data.UnitObj(UnitID).X = GetRealX(x) And ai.game.Data.UnitObj(UnitID).Y = y + Top Then
                                            hexScore = hexScore + 100
                                        End If

                                        ' As in SetAirMove, a hex must score above 0 to be chosen.
                                        If hexScore > bestScore Then
                                            bestScore = hexScore
                                            bestX = x
                                            bestY = y
                                        End If
                                    End If

                                End If
                            End If
                        Next
                    Next


                    If bestX > -1 Then
                        Dim move As New AIMove
                        move.UnitAIid = ai.game.Data.UnitObj(UnitID).AIid
                        move.MoveTo.x = GetRealX(bestX)
                        move.MoveTo.y = bestY + Top
                        move.MoveTo.onmap = True

                        ' coo stays at its default (onmap False) when there is no target front,
                        ' and the move is then added without a mission target.
                        Dim targetFront As AIFront = frontList.FindFront(front.TargetFrontID)
                        Dim coo As Coordinate
                        If IsNothing(targetFront) = False Then
                            coo = targetFront.GetAverageFrontCoordinate(-1)
                        End If
                        If coo.onmap = True Then
                            Dim units As New SimpleList
                            ' Scans a 13 by 13 box around the target front's average coordinate.
                            ' Here x and y are used directly as map coordinates, and each box hex
                            ' is checked against Width and Height.
                            For x = coo.x - 6 To coo.x + 6
                                For y = coo.y - 6 To coo.y + 6
                                    If x >= 0 And y >= 0 And x <= Width And y <= Height Then

                                        For j = 0 To ai.map.HexObj(x, y).UnitCounter
                                            If ai.game.Data.UnitObj(ai.map.HexObj(x, y).UnitList(j)).AIGroup = front.TargetFrontID Then
                                                If ai.game.HandyFunctionsObj.IsHexAirfield(x, y, 0) Then
                                                    ' Each unit of the target front adds an entry keyed
                                                    ' by its distance to the centre; airfield hexes are
                                                    ' shifted down by 1000. The hex x and y are stored
                                                    ' as the entry's Data1 and Data2.
                                                    units.Add(j, -1000 + ai.game.HandyFunctionsObj.Distance(x, y, 0, coo.x, coo.y, 0, 9), x, y, 0, 0, 0, True, False)
                                                Else
                                                    units.Add(j, ai.game.HandyFunctionsObj.Distance(x, y, 0, coo.x, coo.y, 0, 9), x, y, 0, 0, 0, True, False)
                                                End If

                                            End If
                                        Next
                                    End If
                                Next
                            Next
                            ' After sorting, the entry at the last index supplies the mission hex.
                            ' When no target-front unit lies in the box, the average coordinate
                            ' itself is used.
                            If units.Counter > -1 Then
                                units.Sort()
                                coo.x = units.Data1(units.Counter)
                                coo.y = units.Data2(units.Counter)
                            End If

                            ' AttackOn holds the mission hex, and the two flags mark the move as
                            ' an air transport move.
                            move.AttackOn.onmap = True
                            move.AttackOn.x = coo.x
                            move.AttackOn.y = coo.y
                            move.IsTransportAir = True
                            move.IsAir = True
                        End If

                        MoveList.AddMove(move)
                    End If
                End If
            End If
        Next
    End Sub

End Class
