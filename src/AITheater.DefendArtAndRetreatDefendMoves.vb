' Chooses moves for the AI's units on one front in three ways: placing artillery at a chosen
' distance from the enemy, pulling a unit back from the most pressured friendly hex, and sending a
' single unit to reinforce a weak hex. Each method starts a fresh MoveList, scores hexes in the
' theater's matrix coordinates, and converts the winner to map coordinates with GetRealX and Top
' before adding an AIMove. They share the pass lists supplied by the caller: a target that yields
' no move is added to passList or tempPassList, so later calls skip it. Each method leaves its
' result in Score, and the artillery and retreat methods also record the chosen hex in
' triedX/triedY.
Partial Public Class AITheater


    ''' <summary>
    ''' Finds the best hex for artillery on this front, then picks the artillery unit that can reach
    ''' it most cheaply and gains from moving there. Lower hex scores are better. Score ends as 200
    ''' minus the winning hex score minus twice stimulateDefend, floored at 0. For example, hex
    ''' score 22 with stimulateDefend 10 gives 158. With MoveToFrontline set, only units that have
    ''' neither moved nor attacked qualify, and they stop at the farthest point on their path they
    ''' can reach this turn.
    ''' </summary>
    Public Sub SetDefendArtMove(ByRef passList As PassHexList, ByRef tempPassList As PassHexList, ByRef tryPassList As PassHexList, ByVal stimulateDefend As Integer, Optional ByVal MoveToFrontline As Boolean = False)
        Dim moveX, moveY, rangeToEnemy, hexy, hexx, score1, moveScore, unitScore, i, tempi, range As Integer
        Dim triedOk As Boolean
        Dim isOK As Boolean

        MoveList = New AIMoveList

        ' 9999 means no hex found yet. Any hex that scores lower replaces it, and the end of the
        ' scan tests against the same value.
        moveScore = 9999
        triedX = -1 : triedY = -1

        ' Preferred distance from the enemy for the hex search: 2, or 12 when Product is 6 or
        ' more.
        range = 2
        If DrawMod.TGame.Data.Product >= 6 Then
            range = 12
            If range < 1 Then range = 1
        End If

        For hexx = 0 To Width
            For hexy = 0 To Height

                ' Candidate hexes are friendly-owned and either in this front's area or in its
                ' attack area with no troops on them.
                If Owner.Value(hexx, hexy) = 1 AndAlso (FrontArea.Value(hexx, hexy) = front.FrontID Or (FrontAreaForAttack.Value(hexx, hexy) = front.FrontID And allTroops.Value(hexx, hexy) = 0)) Then


                    isOK = False
                    ' A hex qualifies only if at least one artillery unit of the front has a move
                    ' cost below 9999 to it.
                    For i = 0 To front.artUnits.counter
                        If MoveCostArtMove(i).Value(hexx, hexy) < 9999 Then
                            isOK = True
                        End If
                    Next
                    If isOK Then
                        ' Sitting exactly at range scores 0, and one, two or three hexes closer
                        ' score 150, 250 and 400. Every other distance costs 600 plus 200 per hex
                        ' of deviation. With range 2, a hex at distance 5 scores 600 + 200*3 =
                        ' 1200.
                        If enemyDistance.Value(hexx, hexy) = range Then
                            score1 = 0
                        ElseIf enemyDistance.Value(hexx, hexy) = range - 1 Then
                            score1 = 150
                        ElseIf enemyDistance.Value(hexx, hexy) = range - 2 Then
                            score1 = 250
                        ElseIf enemyDistance.Value(hexx, hexy) = range - 3 Then
                            score1 = 400
                        ElseIf enemyDistance.Value(hexx, hexy) > range Then
                            score1 = 600 + 200 * (enemyDistance.Value(hexx, hexy) - range)
                        ElseIf enemyDistance.Value(hexx, hexy) < range Then
                            score1 = 600 + 200 * (range - enemyDistance.Value(hexx, hexy)) ' dist to range goes down
                        Else
                            score1 = 999999
                        End If

                        ' Bonuses divide the score, so they stack multiplicatively. For example,
                        ' 800 minus importance 200/10 gives 780. A road halves it to 390, VP
                        ' halves it to 195, and meeting both garrison VP thresholds cuts it to 65
                        ' and then 22. Supply sources divide by 16 and hexes whose landscape has
                        ' FuzzyOwnerAssured divide by 8.
                        score1 = score1 - CInt(HexDefendImportance(hexx, hexy) / 10)
                        If ai.game.HandyFunctionsObj.HasHexRoad(GetRealX(hexx), hexy + Top, 0) Then
                            score1 = CInt(score1 / 2)
                        End If

                        If ai.game.Data.MapObj(0).HexObj(GetRealX(hexx), hexy + Top).VP > 0 Then
                            score1 = CInt(score1 / 2)
                            If ai.game.Data.MapObj(0).HexObj(GetRealX(hexx), hexy + Top).VP >= ai.VAR_GARRISON_RULE1_MIN_VP Then
                                score1 = CInt(score1 / 3)
                            End If
                            If ai.game.Data.MapObj(0).HexObj(GetRealX(hexx), hexy + Top).VP >= ai.VAR_GARRISON_RULE2_MIN_VP Then
                                score1 = CInt(score1 / 3)
                            End If

                        End If

                        If ai.game.Data.MapObj(0).HexObj(GetRealX(hexx), hexy + Top).Location2 > -1 Then
                            If ai.game.Data.LocTypeObj(ai.game.Data.LocObj(ai.game.Data.MapObj(0).HexObj(GetRealX(hexx), hexy + Top).Location2).Type).isSupplySource Then
                                score1 = CInt(score1 / 16)
                            End If
                        End If
                        If ai.game.Data.LandscapeTypeObj(ai.game.Data.MapObj(0).HexObj(GetRealX(hexx), hexy + Top).LandscapeType).FuzzyOwnerAssured Then
                            score1 = CInt(score1 / 8)
                        End If
                        ' The comparison is strict, so on equal scores the first hex scanned wins.
                        ' Hexes already in any pass list with tag 2 are skipped.
                        If score1 < moveScore AndAlso Not passList.Exists(hexx, hexy, 2) AndAlso Not tempPassList.Exists(hexx, hexy, 2) AndAlso Not tryPassList.Exists(hexx, hexy, 2) Then
                            moveScore = score1
                            moveX = hexx
                            moveY = hexy
                        End If

                    End If


                End If
            Next
        Next hexx


        ' A target was found. It is recorded in triedX/triedY whether or not a unit ends up taking
        ' it.
        If moveScore < 9999 Then
            triedX = moveX : triedY = moveY

            Dim tempList As UnitList = New UnitList
            Dim lowestCost, moveI, moveUnit As Integer
            Dim tempCoord, fromCoord As Coordinate
            Dim move As AIMove
            Dim tempTempI As Integer
            Dim matrix(,) As Integer
            Dim unit, hexX1, hexY1, radius As Integer

            ReDim matrix(Me.Width, Me.Height)

            'pick arty unit that is closest to moveX/moveY
            Do

                triedOk = False
                lowestCost = 9999

                ' Each pass over the artillery units keeps the one with the lowest artillery move
                ' cost to the target that passes every check below. tempList prevents picking the
                ' same unit twice.
                For tempTempI = 0 To front.artUnits.counter

                    'find closest unit stack
                    unit = ai.game.HandyFunctionsObj.GetUnitByAIid(front.artUnits.AIid(tempTempI))
                    If unit > -1 Then
                        ' Per-unit preferred distance. It is 2, or for Product 6 or more the
                        ' unit's maximum artillery range, raised to at least 1 and then shortened
                        ' in steps. For example, range 12 becomes 11, 10, 8, and range 4 becomes
                        ' 3.
                        radius = 2
                        If DrawMod.TGame.Data.Product >= 6 Then

                            radius = DrawMod.TGame.HandyFunctionsObj.GetMaxArtRange(unit, 0)
                            If radius < 1 Then radius = 1
                            If radius > 3 Then radius -= 1
                            If radius > 5 Then radius -= 1
                            If radius > 7 Then radius -= 2
                            If radius > 9 Then radius -= 2
                        End If

                        If Not tempList.CheckIfPresent(unit) AndAlso MoveCostArtMove(tempTempI).Value(moveX, moveY) < lowestCost Then

                            If Not MoveToFrontline Or (Not ai.game.Data.UnitObj(unit).DidMove And Not ai.game.Data.UnitObj(unit).DidAttack) Then

                                hexX1 = GetMatrixX(ai.game.Data.UnitObj(unit).X)
                                hexY1 = ai.game.Data.UnitObj(unit).Y - Top

                                ' A unit already standing on the target is not considered.
                                If Not (hexX1 = moveX And hexY1 = moveY) Then


                                    ' Same distance table as the hex search, with per-unit radius
                                    ' and gentler slopes. Farther costs 600 plus 150 per hex and
                                    ' closer costs 500 plus 100 per hex. The target and the unit's
                                    ' current hex are both scored so they can be compared.
                                    If enemyDistance.Value(moveX, moveY) = radius Then
                                        score1 = 0
                                    ElseIf enemyDistance.Value(moveX, moveY) = radius - 1 Then
                                        score1 = 150
                                    ElseIf enemyDistance.Value(moveX, moveY) = radius - 2 Then
                                        score1 = 250
                                    ElseIf enemyDistance.Value(moveX, moveY) = radius - 3 Then
                                        score1 = 400
                                    ElseIf enemyDistance.Value(moveX, moveY) > radius Then
                                        score1 = 600 + ((enemyDistance.Value(moveX, moveY) - radius) * 150)
                                    ElseIf enemyDistance.Value(moveX, moveY) < radius Then
                                        score1 = 500 + ((radius - enemyDistance.Value(moveX, moveY)) * 100) ' dist to range goes down
                                    Else
                                        score1 = 999999
                                    End If

                                    If enemyDistance.Value(hexX1, hexY1) = radius Then
                                        unitScore = 0
                                    ElseIf enemyDistance.Value(hexX1, hexY1) = radius - 1 Then
                                        unitScore = 150
                                    ElseIf enemyDistance.Value(hexX1, hexY1) = radius - 2 Then
                                        unitScore = 250
                                    ElseIf enemyDistance.Value(hexX1, hexY1) = radius - 3 Then
                                        unitScore = 400
                                    ElseIf enemyDistance.Value(hexX1, hexY1) > radius Then
                                        unitScore = 600 + ((enemyDistance.Value(hexX1, hexY1) - radius) * 150)
                                    ElseIf enemyDistance.Value(hexX1, hexY1) < radius Then
                                        unitScore = 500 + ((radius - enemyDistance.Value(hexX1, hexY1)) * 100) ' dist to range goes down
                                    Else
                                        unitScore = 999999
                                    End If

                                    unitScore = unitScore - CInt(HexDefendImportance(hexX1, hexY1) / 10)
                                    score1 = score1 - CInt(HexDefendImportance(moveX, moveY) / 10)

                                    ' Half the artillery move cost is added only to the target
                                    ' side. A unit is moved only if the target still beats its
                                    ' current position after travel.
                                    score1 = score1 + CInt((MoveCostArtMove(tempTempI).Value(moveX, moveY) / 2)) ' (using this instead of regular movecost as artillery has bigger ETA to cronsider!


                                    tempi = unitScore
                                    rangeToEnemy = score1
                                    ' Both conditions must hold: the target beats the current hex,
                                    ' and the cost is the lowest seen so far in this pass.
                                    If rangeToEnemy < tempi And lowestCost > MoveCostArtMove(tempTempI).Value(moveX, moveY) Then
                                        'save data for move
                                        lowestCost = MoveCostArtMove(tempTempI).Value(moveX, moveY)
                                        moveUnit = unit
                                        fromCoord = MoveFromArtMove(tempTempI).Value(moveX, moveY)
                                        moveI = tempTempI
                                    End If
                                End If
                            End If
                        End If
                    End If

                Next tempTempI
                ' The best cost must also be under 999, not just under 9999. Otherwise the target
                ' goes into tempPassList so later calls in the same round skip it.
                If lowestCost < 999 Then 'pick move
                    tempList.add(moveUnit, moveI, -1, -1)
                Else 'keep looking
                    tempPassList.AddCoord(moveX, moveY, 2)
                End If

                triedOk = False

            Loop While triedOk

            ' Every unit in tempList gets a move to the target. If none was picked, the target
            ' goes into the permanent passList.
            If tempList.counter > -1 Then

                'found move
                For tempTempI = 0 To tempList.counter
                    unit = tempList.unr(tempTempI)
                    moveI = tempList.data(tempTempI)
                    tempCoord.onmap = True
                    tempCoord.x = moveX
                    tempCoord.y = moveY
                    ' Walks backwards along the unit's path from the target using MoveFromArtMove
                    ' until it reaches a hex whose cost is within the unit's lowest AP, for at
                    ' most 99 steps. The unit then advances as far toward the target as it can
                    ' this turn.
                    If MoveToFrontline Then
                        'check how far we can move up
                        score1 = 0
                        Do While tempCoord.onmap And score1 < 99
                            score1 = score1 + 1
                            If MoveCostArtMove(moveI).Value(tempCoord.x, tempCoord.y) <= ai.game.HandyFunctionsObj.GetLowestAp(unit, False) Then
                                Exit Do
                            Else
                                tempCoord = MoveFromArtMove(moveI).Value(tempCoord.x, tempCoord.y)
                            End If
                        Loop
                        moveX = tempCoord.x
                        moveY = tempCoord.y
                    End If

                    ' If the backward walk leaves the map, no move is added for this unit.
                    If tempCoord.onmap Then
                        move = New AIMove

                        move.UnitAIid = ai.game.Data.UnitObj(unit).AIid
                        move.IsArt = True
                        move.MoveTo.x = GetRealX(moveX)
                        move.MoveTo.y = moveY + Top
                        move.MoveTo.onmap = True
                        MoveList.AddMove(move)
                        ' ArtPresent tells users of MoveList that it contains an artillery move.
                        MoveList.ArtPresent = True

                    End If

                Next tempTempI

            Else ' no arty unit could move there
                passList.AddCoord(moveX, moveY, 2)
            End If
        End If
        ' Score is set only when a move was produced. Otherwise the value from before the call is
        ' left in place.
        If MoveList.Counter > -1 Then
            Score = 200 - moveScore - (stimulateDefend * 2)
            If Score < 0 Then Score = 0
        End If
    End Sub

    ''' <summary>
    ''' Picks the friendly hex under the most enemy pressure and moves one unit standing there to
    ''' the hex that scores best for holding the line. The choice weighs distance to the enemy,
    ''' troop strength, evacuation flags, a smoothed defence-value map and retreat-backup values.
    ''' Lower destination scores are better. The method exits as soon as one move is made. Score is
    ''' 1000 minus the compressed destination score, or 0 when no move results.
    ''' </summary>
    Public Sub SetRetreatDefendMove(ByRef passList As PassHexList, ByRef tempPassList As PassHexList, ByRef tryPassList As PassHexList, ByVal stimulateDefend As Integer, Optional ByVal MoveToFrontline As Boolean = False, Optional ByVal MaxDist As Integer = 3, Optional ByVal blockAlreadyMoved As Boolean = False)
        Dim Defend1 As AIMatrix

        Dim unit, moveTo, moveFrom, hexX, hexY, moveDef, unit1, mtx, mty, moveScore, i, moveX, moveY, bestX, bestY, tempi, tempTempI As Integer
        Dim moveToCoord As Coordinate
        Dim move As AIMove

        MoveList = New AIMoveList

        moveScore = -9999 'best defense move, score
        triedX = -1 : triedY = -1


        ' Defend1 becomes a defence-value map. Fronts with stance 1 or 4 are merged into this
        ' front's ID, all other IDs are cleared, and the front's own hexes are set to 1. The map
        ' is then expanded, enemy hexes are removed, values are scaled by 1000, hexes without
        ' enemy distance are removed, and values are averaged within each regime over radius 5.
        Defend1 = ai.SetFrontAreaMatrix(Me, Owner, front.FrontID, True, False, False)

        For i = 0 To frontList.Counter
            If frontList.Front(i).Stance = 1 Or frontList.Front(i).Stance = 4 Then 'attack or defend
                Defend1.SetValueXToValueY(frontList.Front(i).FrontID, front.FrontID)
            End If
        Next

        Defend1.SetAllValuesNotValueXTo(0, front.FrontID)
        Defend1.SetValueXToValueY(front.FrontID, 1)

        Defend1.ExpandAndAddValueForSameRegime(99)

        Defend1.RemoveValuesByMask(Owner, 2, -1) 'remove all enemy hexes
        Defend1.MultiplyAllValues(1000)
        Defend1.RemoveValuesByMask(enemyDistance, 1, -1) ' remove all hexes without enemy distance


        Defend1 = Defend1.AverageValuesForSameRegime(5, Owner, False, -1) 'average values
        Dim MaxValue, maxValue1, maxValue2, Counter2, minimum As Integer

        MaxValue = 0
        minimum = 999999

        maxValue1 = 0
        maxValue2 = 0
        Counter2 = 0

        Dim x, y As Integer

        ' Measures the Defend1 levels in supplied hexes 1 to 5 from the enemy. MaxValue and
        ' minimum come from this front's hexes only, maxValue1 from all of these hexes, and
        ' maxValue2 sums values at distance 1 so it can be averaged.
        For x = 0 To Width
            For y = 0 To Height
                If FriendlySupply.Value(x, y) < ai.VAR_SUPPLY_25PERCENT_RANGE AndAlso enemyDistance.Value(x, y) >= 1 And enemyDistance.Value(x, y) <= 5 Then
                    If FrontArea.Value(x, y) = front.FrontID Then
                        If Defend1.Value(x, y) > MaxValue Then MaxValue = Defend1.Value(x, y)
                        If Defend1.Value(x, y) > 0 And Defend1.Value(x, y) < minimum Then minimum = Defend1.Value(x, y)
                    End If
                    If Defend1.Value(x, y) > maxValue1 Then maxValue1 = Defend1.Value(x, y)
                    If enemyDistance.Value(x, y) = 1 And Defend1.Value(x, y) > 0 Then
                        maxValue2 = maxValue2 + Defend1.Value(x, y)
                        Counter2 = Counter2 + 1
                    End If
                End If

            Next
        Next x

        ' If none of this front's hexes passed the supply and distance filter, the scan is
        ' repeated over the whole matrix without that filter.
        If MaxValue = 0 Then
            For x = 0 To Width
                For y = 0 To Height
                    If FrontArea.Value(x, y) = front.FrontID Then
                        If Defend1.Value(x, y) > MaxValue Then MaxValue = Defend1.Value(x, y)
                        If Defend1.Value(x, y) > 0 And Defend1.Value(x, y) < minimum Then minimum = Defend1.Value(x, y)
                    End If
                    If Defend1.Value(x, y) > maxValue1 Then maxValue1 = Defend1.Value(x, y)
                Next
            Next
        End If

        If Counter2 > 0 Then maxValue2 = CInt(maxValue2 / Counter2)

        ' minimum is raised to a quarter of the front's peak, then to a quarter of the distance-1
        ' average. It is raised to 1/24 of the overall peak when that peak is more than three
        ' times the front's. For example, a peak of 8000, a found minimum of 1200, an average of
        ' 6000 and an overall peak of 30000 give 2000, plus 100, so 2100.
        If minimum < MaxValue / 4 Then minimum = CInt(MaxValue / 4)
        If minimum < maxValue2 / 4 Then minimum = CInt(maxValue2 / 4)
        If minimum < maxValue1 / 24 And MaxValue * 3 < maxValue1 Then minimum = CInt(maxValue1 / 24)

        minimum = minimum + 100

        moveScore = -9999
        ' Chooses the source hex. The unit must stand within MaxDist of the enemy, on a hex owned
        ' 1, or owned 3 if it is not a TempProtector. If blockAlreadyMoved is set, the unit must
        ' not have moved.
        For i = 0 To front.units.counter
            unit = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(i))
            If unit = -1 Then Continue For

            hexX = GetMatrixX(ai.game.Data.UnitObj(unit).X)
            hexY = ai.game.Data.UnitObj(unit).Y - Top

            If (Not blockAlreadyMoved Or (Not ai.game.Data.UnitObj(unit).DidMove)) AndAlso (Owner.Value(hexX, hexY) = 1 Or (Owner.Value(hexX, hexY) = 3 And Not ai.game.Data.UnitObj(unit).TempProtector)) AndAlso enemyDistance.Value(hexX, hexY) < MaxDist Then

                ' Pressure score: full pressure plus half the pressure, then scaled up by
                ' retreatBackup/400 and by 0.25*sqrt(UnitCounter+1). For example, 100 and 60 give
                ' 130; retreatBackup 40 adds 13 for 143; UnitCounter 3 adds CInt(71.5) = 72 for
                ' 215.
                moveDef = enemyPressureFull.Value(hexX, hexY)
                moveDef = moveDef + CInt(EnemyPressure.Value(hexX, hexY) / 2)
                moveDef = moveDef + CInt(moveDef * retreatBackup.Value(hexX, hexY) / 400)

                If ai.game.Data.MapObj(0).HexObj(GetRealX(hexX), hexY + Top).UnitCounter >= 0 Then
                    moveDef = moveDef + CInt(moveDef * 0.25 * Math.Sqrt(ai.game.Data.MapObj(0).HexObj(GetRealX(hexX), hexY + Top).UnitCounter + 1))
                End If

                ' The highest pressure score wins, excluding hexes in any pass list. moveTo and
                ' moveFrom hold the chosen hex's x and y.
                If moveDef > moveScore AndAlso Not passList.Exists(hexX, hexY, 2) AndAlso Not tempPassList.Exists(hexX, hexY, 2) AndAlso Not tryPassList.Exists(hexX, hexY, 2) Then
                    moveScore = moveDef
                    moveTo = hexX
                    moveFrom = hexY
                End If
            End If
        Next

        moveDef = 0

        If moveScore > -9999 Then 'OK, move there with all possible units
            moveDef = moveScore
            triedX = moveTo : triedY = moveFrom

            ' The index i selects both the unit and its MoveCostMove and MoveFromMove matrices, so
            ' they must stay aligned with front.units.
            For i = 0 To front.units.counter
                unit = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(i))

                If unit > -1 Then
                    mtx = GetMatrixX(ai.game.Data.UnitObj(unit).X)
                    mty = ai.game.Data.UnitObj(unit).Y - Top

                    bestY = -1
                    bestX = -1

                    ' Only units standing on the chosen source hex are moved, and TempProtector
                    ' units are never moved.
                    If (Not blockAlreadyMoved Or (Not ai.game.Data.UnitObj(unit).DidMove)) AndAlso mtx = moveTo And mty = moveFrom And Not ai.game.Data.UnitObj(unit).TempProtector Then
                        moveScore = 99999999 'lowest score is best
                        bestY = -1 : bestX = -1

                        'find best hex to move to
                        For moveX = 0 To Width
                            For moveY = 0 To Height

                                ' Each friendly hex this unit can reach at a cost of 999 or less
                                ' is a candidate destination.
                                If Owner.Value(moveX, moveY) = 1 AndAlso MoveCostMove(i).Value(moveX, moveY) <= 999 Then

                                    moveToCoord = New Coordinate
                                    moveToCoord.x = moveX : moveToCoord.y = moveY
                                    moveToCoord.onmap = True
                                    moveToCoord.map = 0
                                    ' Follows MoveFromMove back from the destination, at most 98
                                    ' steps, and stops on the hex whose predecessor is the unit's
                                    ' own hex. moveToCoord then holds the first hex of the path.
                                    ' If the chain leaves the map, the last hex reached is kept
                                    ' instead.
                                    For unit1 = 0 To 99
                                        If moveToCoord.onmap AndAlso unit1 < 99 AndAlso moveToCoord.x <= Width AndAlso moveToCoord.y <= Height Then
                                            If MoveFromMove(i).Value(moveToCoord.x, moveToCoord.y).x = mtx AndAlso MoveFromMove(i).Value(moveToCoord.x, moveToCoord.y).y = mty Then
                                                moveToCoord.onmap = False
                                            Else
                                                If MoveFromMove(i).Value(moveToCoord.x, moveToCoord.y).onmap AndAlso MoveFromMove(i).Value(moveToCoord.x, moveToCoord.y).x <= Width AndAlso MoveFromMove(i).Value(moveToCoord.x, moveToCoord.y).y <= Height Then
                                                    moveToCoord = MoveFromMove(i).Value(moveToCoord.x, moveToCoord.y)
                                                Else
                                                    moveToCoord.onmap = False
                                                End If
                                            End If
                                        End If
                                    Next unit1

                                    ' The first step must be reachable and lie within MaxDist of
                                    ' the enemy.
                                    If MoveCostMove(i).Value(moveToCoord.x, moveToCoord.y) <= 999 AndAlso enemyDistance.Value(moveToCoord.x, moveToCoord.y) <= MaxDist Then
                                        ' Base score falls from 250 at enemy distance 1 to 210 at
                                        ' distance 5 or more, so nearer destinations start
                                        ' slightly worse.
                                        tempi = 250

                                        If enemyDistance.Value(moveX, moveY) = 1 Then
                                            tempi = 250
                                        ElseIf enemyDistance.Value(moveX, moveY) = 2 Then
                                            tempi = 240
                                        ElseIf enemyDistance.Value(moveX, moveY) = 3 Then
                                            tempi = 230
                                        ElseIf enemyDistance.Value(moveX, moveY) = 4 Then
                                            tempi = 220
                                        ElseIf enemyDistance.Value(moveX, moveY) >= 5 Then
                                            tempi = 210
                                        End If

                                        If tempi < 100 Then tempi = 100
                                        If tempi > 400 Then tempi = 400

                                        ' Troops already on the first step add the fourth root of
                                        ' their strength. The moving unit's own power is not
                                        ' counted when that step is its current hex.
                                        tempTempI = troopsstrength.Value(moveToCoord.x, moveToCoord.y)
                                        If moveToCoord.x = mtx And moveToCoord.y = mty Then
                                            tempTempI = tempTempI - ai.game.Data.UnitObj(unit).TempUnitPowerAbs
                                            If tempTempI < 0 Then tempTempI = 0
                                        End If
                                        If tempTempI > 0 Then tempi = tempi + CInt(Math.Sqrt(Math.Sqrt(tempTempI)))

                                        ' An evacuating destination triples the score. An
                                        ' evacuating first step multiplies it by 1.3.
                                        If EvacuateHex(moveX, moveY) Then
                                            tempi = tempi * 3
                                        End If
                                        If EvacuateHex(moveToCoord.x, moveToCoord.y) Then
                                            tempi = CInt(tempi * 1.3)
                                        End If

                                        ' Scales by the destination's Defend1 value relative to
                                        ' minimum. The cheapest band is 2.5 to 3.5 times minimum
                                        ' at x0.5, and values far below or far above cost more.
                                        ' For example, minimum 2100 and Defend1 6000 fall under
                                        ' 7350, so a base of 230 becomes 115.
                                        If minimum > 0 Then
                                            If Defend1.Value(moveX, moveY) < minimum * 0.5 Then
                                                tempi = tempi * 21
                                            ElseIf Defend1.Value(moveX, moveY) < minimum * 0.65 Then
                                                tempi = tempi * 16
                                            ElseIf Defend1.Value(moveX, moveY) < minimum * 0.8 Then
                                                tempi = tempi * 13
                                            ElseIf Defend1.Value(moveX, moveY) < minimum * 0.95 Then
                                                tempi = tempi * 9
                                            ElseIf Defend1.Value(moveX, moveY) < minimum * 1.1 Then
                                                tempi = tempi * 5
                                            ElseIf Defend1.Value(moveX, moveY) < minimum * 1.25 Then
                                                tempi = CInt(tempi * 4.25)
                                            ElseIf Defend1.Value(moveX, moveY) < minimum * 1.5 Then
                                                tempi = CInt(tempi * 3.5)
                                            ElseIf Defend1.Value(moveX, moveY) < minimum * 1.75 Then
                                                tempi = CInt(tempi * 2.75)
                                            ElseIf Defend1.Value(moveX, moveY) < minimum * 2 Then
                                                tempi = tempi * 2
                                            ElseIf Defend1.Value(moveX, moveY) < minimum * 2.5 Then
                                                tempi = CInt(tempi * 1.25)
                                            ElseIf Defend1.Value(moveX, moveY) < minimum * 3.5 Then
                                                tempi = CInt(tempi * 0.5)
                                            ElseIf Defend1.Value(moveX, moveY) < minimum * 4.5 Then
                                                tempi = tempi * 1
                                            ElseIf Defend1.Value(moveX, moveY) < minimum * 6 Then
                                                tempi = CInt(tempi * 1.5)
                                            ElseIf Defend1.Value(moveX, moveY) < minimum * 8 Then
                                                tempi = CInt(tempi * 2.5)
                                            Else
                                                tempi = tempi * 4
                                            End If
                                        Else
                                            tempi = tempi * 5
                                        End If

                                        If Not front.RealRetreat Then ' for the really retreating, do not use automated RetreatBackup modifiers, use only calculated roads
                                            ' Low retreat-backup values on the first step add
                                            ' 200%, 100% or 50% at thresholds of 25, 50 and 75.
                                            If retreatBackup.Value(moveToCoord.x, moveToCoord.y) <= 25 Then
                                                tempi = tempi + (Math.Abs(tempi) * 2)
                                            ElseIf retreatBackup.Value(moveToCoord.x, moveToCoord.y) <= 50 Then
                                                tempi = tempi + (Math.Abs(tempi) * 1)
                                            ElseIf retreatBackup.Value(moveToCoord.x, moveToCoord.y) <= 75 Then
                                                tempi = tempi + (Math.Abs(CInt(tempi * 0.5)))
                                            End If

                                            ' A score of -99999 removes the destination, because
                                            ' only scores above -9999 can win. This happens when
                                            ' the first step has more retreat backup than the
                                            ' source, which is at most 50, the allowed modifier is
                                            ' at most 50, and the front meets any of its ratio,
                                            ' strength or length conditions.
                                            If retreatBackup.Value(moveTo, moveFrom) < retreatBackup.Value(moveToCoord.x, moveToCoord.y) AndAlso retreatBackup.Value(moveTo, moveFrom) <= 50 And LowestRetreatModifierAllowed <= 50 And (front.UnitCountRatio >= 0.4 Or front.Strength <> 1 Or front.units.counter >= ai.VAR_FRONTLINE_MAX_LENGTH) Then
                                                tempi = -99999
                                            End If

                                        End If
                                        ' Moving to a hex with a higher Defend1 value that is
                                        ' farther from the enemy adds a penalty based on the stack
                                        ' at the first step. With no other units there (n 0), 115
                                        ' grows by CInt(115*sqrt(2)) = 163 to 278.
                                        If Defend1.Value(moveX, moveY) > Defend1.Value(mtx, mty) AndAlso enemyDistance.Value(moveX, moveY) > enemyDistance.Value(mtx, mty) And enemyDistance.Value(moveTo, moveFrom) >= 1 Then
                                            tempTempI = ai.game.Data.MapObj(0).HexObj(GetRealX(moveToCoord.x), moveToCoord.y + Top).UnitCounter
                                            If moveToCoord.x = mtx And moveToCoord.y = mty Then tempTempI = tempTempI - 1
                                            If tempTempI >= 0 AndAlso tempi > -9999 Then tempi = tempi + Math.Abs(CInt(tempi * Math.Sqrt(1 * (tempTempI + 2))))
                                        End If

                                        ' Twice the move cost is added, so among equal hexes
                                        ' nearer ones win.
                                        tempi = tempi + (MoveCostMove(i).Value(moveX, moveY) * 2)

                                        If tempi > -9999 And tempi < moveScore Then
                                            bestX = moveX
                                            bestY = moveY
                                            moveScore = tempi
                                        End If
                                    End If

                                End If 'legal move to hex for unit

                            Next moveY
                        Next moveX

                        ' The move targets the best destination itself, not the first step.
                        ' Staying in place produces no move.
                        If bestX > -1 And Not (mtx = bestX And mty = bestY) Then 'move
                            moveToCoord = New Coordinate
                            moveToCoord.x = bestX : moveToCoord.y = bestY
                            moveToCoord.onmap = True
                            moveToCoord.map = 0
                            unit1 = 0
                            If moveToCoord.x = mtx And moveToCoord.y = mty Then
                                'skip this loop as unit does not need to move
                            Else


                                move = New AIMove
                                move.UnitAIid = ai.game.Data.UnitObj(unit).AIid

                                move.MoveTo.x = GetRealX(moveToCoord.x)
                                move.MoveTo.y = moveToCoord.y + Top
                                move.MoveTo.onmap = True


                                ' Compresses scores above 500 piecewise and caps them at 1000, so
                                ' Score stays between 0 and 1000. For example, 1200 becomes 1025
                                ' and then 700 + CInt(162.5) = 862, giving Score 138.
                                If moveScore > 500 Then
                                    moveScore = 500 + CInt((moveScore - 500) * 0.75)
                                End If
                                If moveScore > 700 Then
                                    moveScore = 700 + CInt((moveScore - 700) * 0.5)
                                End If
                                If moveScore > 900 Then
                                    moveScore = 900 + CInt((moveScore - 900) * 0.25)
                                End If
                                If moveScore > 950 Then
                                    moveScore = 950 + CInt((moveScore - 950) * 0.1)
                                End If
                                If moveScore > 1000 Then
                                    moveScore = 1000
                                End If
                                Score = 1000 - moveScore
                                MoveList.AddMove(move)

                                Exit Sub
                            End If
                        End If
                    End If
                End If
            Next
            ' No unit on the source hex found a destination, so the hex is added to passList and
            ' will be skipped by later calls.
            passList.AddCoord(moveTo, moveFrom, 2)
        End If
        Score = 0
    End Sub

    ''' <summary>
    ''' Picks the friendly hex on this front with the lowest force ratio under enemy pressure. It
    ''' then sends the cheapest-to-arrive unit whose departure leaves its own hex no weaker,
    ''' relative to pressure, than the target becomes. Score is the target's score, doubled when the
    ''' front's stance is 2.
    ''' </summary>
    Public Sub SetDefendMoveBACKUP(ByRef passList As PassHexList)
        Dim unit, moveTo, moveFrom, hexX, hexY, moveDef, unit1, mtx, mty, moveScore, bestUnit, bestIndex As Integer
        Dim foundUnit, unitOk As Boolean
        Dim moveToCoord As Coordinate
        Dim move As AIMove

        MoveList = New AIMoveList
        Dim maxMoveUnits As Integer = 1

        moveScore = -9999

        Dim unitPower, matrixPower, unitCounter, maxUnitLoop, unitMoveCounter As Integer
        Dim moveList2 As UnitList
        Dim UnitMatrix(,) As Integer
        Dim unitpower2, matrixPower2, targetPressure As Integer

        For hexX = 0 To Width
            For hexY = 0 To Height
                If Owner.Value(hexX, hexY) = 1 AndAlso FrontArea.Value(hexX, hexY) = front.FrontID AndAlso EnemyPressure.Value(hexX, hexY) > 0 Then
                    moveDef = 0
                    ' Score is 1000/ForceRatio as an integer. For example, ratio 50 gives 20, so
                    ' weaker hexes score higher.
                    moveDef = moveDef + CInt(100 * (10 / ForceRatio.Value(hexX, hexY)))

                    ' Evacuation hexes and hexes in passList are never chosen as targets.
                    If moveDef > moveScore AndAlso Not passList.Exists(hexX, hexY, 2) AndAlso Not EvacuateHex(hexX, hexY) Then
                        moveScore = moveDef
                        moveTo = hexX
                        moveFrom = hexY
                    End If
                End If
            Next
        Next


        If moveScore > -1 Then 'OK, setup to move from here

            moveList2 = New UnitList
            unitpower2 = troopsstrength.Value(moveTo, moveFrom)
            ReDim UnitMatrix(Width, Height)

            ' Each pass of this loop adds the unit with the lowest move cost to the target that
            ' passes the donor check. UnitMatrix and matrixPower2 accumulate the power already
            ' taken from source hexes and committed to the target.
            Do
                foundUnit = False
                unitPower = 9999
                For unit1 = 0 To front.units.counter
                    unit = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(unit1))
                    If unit > -1 AndAlso Not moveList2.CheckIfPresent(unit) Then
                        If MoveCostMove(unit1).Value(moveTo, moveFrom) < unitPower Then
                            mtx = GetMatrixX(ai.game.Data.UnitObj(unit).X)
                            mty = ai.game.Data.UnitObj(unit).Y - Top
                            If Not (mtx = moveTo And mty = moveFrom) Then

                                unitOk = True
                                matrixPower = EnemyPressure.Value(mtx, mty)
                                ' Compares strength per pressure after the unit leaves its hex
                                ' against the target after it arrives. For example, source 300
                                ' minus unit 100 over pressure 100 gives 200. Target 50 plus 100
                                ' over pressure 100 gives 150, so the unit may go.
                                unitMoveCounter = troopsstrength.Value(mtx, mty)
                                unitMoveCounter = unitMoveCounter - ai.game.Data.UnitObj(unit).TempUnitPower
                                unitMoveCounter = unitMoveCounter - UnitMatrix(mtx, mty)
                                If matrixPower > 0 Then
                                    unitCounter = CInt(unitMoveCounter / matrixPower * 100)
                                Else
                                    unitCounter = 999
                                End If
                                targetPressure = EnemyPressure.Value(moveTo, moveFrom)
                                unitpower2 = troopsstrength.Value(moveTo, moveFrom)
                                unitpower2 = unitpower2 + matrixPower2
                                unitpower2 = unitpower2 + ai.game.Data.UnitObj(unit).TempUnitPower
                                If targetPressure > 0 Then
                                    maxUnitLoop = CInt(unitpower2 / targetPressure * 100)
                                Else
                                    maxUnitLoop = 999
                                End If
                                If unitCounter < maxUnitLoop Then
                                    unitOk = False
                                End If
                                ' Overrides are applied in order, so later ones win. An empty
                                ' target accepts a unit whose source keeps some strength, or one
                                ' moving from a less bottlenecked hex. An occupied, heavily
                                ' bottlenecked target with a ratio below 50 can also take the
                                ' unit.
                                If troopsstrength.Value(moveTo, moveFrom) = 0 And unitMoveCounter > 0 Then
                                    unitOk = True
                                End If
                                If troopsstrength.Value(moveTo, moveFrom) = 0 And unitMoveCounter = 0 Then
                                    If FriendlyBottleneck.Value(moveTo, moveFrom) > FriendlyBottleneck.Value(mtx, mty) Then
                                        unitOk = True
                                    End If
                                End If
                                If troopsstrength.Value(moveTo, moveFrom) > 0 And FriendlyBottleneck.Value(moveTo, moveFrom) > 35 And unitMoveCounter = 0 Then
                                    If FriendlyBottleneck.Value(moveTo, moveFrom) / 3 > FriendlyBottleneck.Value(mtx, mty) AndAlso ForceRatio.Value(moveTo, moveFrom) < 50 Then
                                        unitOk = True
                                    End If
                                End If
                                ' A strongly bottlenecked source with a ratio below 50 refuses to
                                ' send a unit to an empty target unless the source is being
                                ' evacuated and nothing is committed yet.
                                If troopsstrength.Value(moveTo, moveFrom) = 0 Then
                                    If FriendlyBottleneck.Value(mtx, mty) > 35 Then
                                        If FriendlyBottleneck.Value(mtx, mty) / 3 > FriendlyBottleneck.Value(moveTo, moveFrom) AndAlso ForceRatio.Value(mtx, mty) < 50 Then
                                            unitOk = False
                                        End If
                                    End If
                                End If
                                If EvacuateHex(mtx, mty) And matrixPower2 = 0 Then
                                    unitOk = True
                                End If
                                If unitOk Then
                                    unitPower = MoveCostMove(unit1).Value(moveTo, moveFrom)
                                    bestUnit = unit
                                    moveToCoord = MoveFromMove(unit1).Value(moveTo, moveFrom)
                                    bestIndex = unit1

                                End If
                            End If
                        End If
                    End If
                Next unit1
                ' A unit is added only if its cost is below 999. UnitMatrix is charged only when
                ' the unit's first step is not its own hex.
                If unitPower < 999 Then 'found closest unit with most power for defense, is not put as already moved. Update unit powercount matrix

                    moveList2.add(bestUnit, bestIndex, -1, -1)
                    mtx = GetMatrixX(ai.game.Data.UnitObj(bestUnit).X)
                    mty = ai.game.Data.UnitObj(bestUnit).Y - Top

                    If Not (moveToCoord.x = mtx And moveToCoord.y = mty) Then UnitMatrix(mtx, mty) = UnitMatrix(mtx, mty) + ai.game.Data.UnitObj(bestUnit).TempUnitPower
                    matrixPower2 = matrixPower2 + ai.game.Data.UnitObj(bestUnit).TempUnitPower
                    foundUnit = True

                End If
                ' maxMoveUnits is 1, so the loop ends after the first unit is added.
                If moveList2.counter + 1 >= maxMoveUnits Then
                    foundUnit = False
                End If

            Loop While foundUnit

            ' Each selected unit is moved directly to the target hex. If none was selected, the
            ' target goes into passList.
            If moveList2.counter > -1 Then
                For unit = 0 To moveList2.counter
                    unit1 = moveList2.unr(unit)
                    bestIndex = moveList2.data(unit)
                    move = New AIMove
                    move.UnitAIid = ai.game.Data.UnitObj(unit1).AIid

                    move.MoveTo.x = GetRealX(moveTo)
                    move.MoveTo.y = moveFrom + Top
                    move.MoveTo.onmap = True

                    MoveList.AddMove(move)
                Next unit

            Else
                passList.AddCoord(moveTo, moveFrom, 2)
            End If
        End If
        If MoveList.Counter > -1 Then
            Score = moveScore
            If front.Stance = 2 Then Score = Score * 2
        End If
    End Sub

End Class
