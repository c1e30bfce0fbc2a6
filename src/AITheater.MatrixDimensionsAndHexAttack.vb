Partial Public Class AITheater


    '^^^ Important functions BELOW ^^^
    Public Sub SetEnemyMoveCost(ByVal extraAP As Integer, ByVal maxAp As Integer)
        ' Collects enemy unit AIids from Owner 2 hexes in the window and counts weighted enemy
        ' and friendly units in this front's area. It then fills one predicted move-cost
        ' matrix per enemy unit, reusing cacheNoMove where the window matches, and sums these
        ' into BaseEnemyMoveLimit weighted by unit power.
        Dim Mp, Ap, Ap2, tx, ty, tz, art As Integer
        Dim un, hexattackedfrom As Integer
        Dim hasMove As Boolean
        Dim enemyunitregimecount(DrawMod.TGame.Data.RegimeCounter) As Integer
        Dim eregime As Integer

        If front.FrontID = 1362 Then
            tx = tx
        End If

        EnemyUnitCounter = -1
        enemyUnitsInFrontArea = 0
        friendlyUnitsInFrontArea = 0
        ReDim EnemyUnitId(999)
        For tx = 0 To Width
            For ty = 0 To Height
                art = GetRealX(tx)
                tz = ty + Top
                If Owner.Value(tx, ty) = 2 Then
                    For un = 0 To ai.game.Data.MapObj(0).HexObj(art, tz).UnitCounter
                        hexattackedfrom = ai.game.Data.MapObj(0).HexObj(art, tz).UnitList(un)
                        ' Only units inside this front's area whose ai.friendlyDistance is 1
                        ' to 3 are counted. Minor regimes count 1 and others count 2.
                        If Me.FrontArea.Value(GetMatrixX(ai.game.Data.UnitObj(hexattackedfrom).X), ai.game.Data.UnitObj(hexattackedfrom).Y - Top) = front.FrontID Then
                            If ai.friendlyDistance.Value(ai.game.Data.UnitObj(hexattackedfrom).X, ai.game.Data.UnitObj(hexattackedfrom).Y) > 0 AndAlso ai.friendlyDistance.Value(ai.game.Data.UnitObj(hexattackedfrom).X, ai.game.Data.UnitObj(hexattackedfrom).Y) < 4 Then
                                If ai.CustomCalls.CustomIsMinor(ai.game.Data.UnitObj(hexattackedfrom).Regime) Then
                                    enemyUnitsInFrontArea += 1
                                    enemyunitregimecount(ai.game.Data.UnitObj(hexattackedfrom).Regime) += 1
                                Else
                                    enemyUnitsInFrontArea += 2
                                    enemyunitregimecount(ai.game.Data.UnitObj(hexattackedfrom).Regime) += 2
                                End If
                            End If
                        End If

                        ' EnemyUnitId takes every unit on an Owner 2 hex, whether or not it
                        ' passed the front area test above. Units beyond the 1000th are
                        ' dropped.
                        If EnemyUnitCounter < 999 Then
                            EnemyUnitCounter += 1
                            EnemyUnitId(EnemyUnitCounter) = ai.game.Data.UnitObj(hexattackedfrom).AIid
                        End If


                    Next un
                ElseIf Owner.Value(tx, ty) = 1 Then
                    For un = 0 To ai.game.Data.MapObj(0).HexObj(art, tz).UnitCounter
                        hexattackedfrom = ai.game.Data.MapObj(0).HexObj(art, tz).UnitList(un)

                        If Me.FrontArea.Value(GetMatrixX(ai.game.Data.UnitObj(hexattackedfrom).X), ai.game.Data.UnitObj(hexattackedfrom).Y - Top) = front.FrontID Then
                            friendlyUnitsInFrontArea += 1
                        End If

                    Next un
                End If
            Next ty
        Next tx

        '** Dampen the effect if there are many of one particular regime
        If enemyUnitsInFrontArea > 0 Then
            ' The largest single-regime count can never exceed the total, so this keeps that
            ' regime's count and halves it, rounding up. E.g. regime counts 6 and 4 give a
            ' total of 10, reduced to 6, then 3.
            eregime = 0
            For tx = 0 To DrawMod.TGame.Data.RegimeCounter
                If enemyunitregimecount(tx) > eregime Then
                    eregime = enemyunitregimecount(tx)
                End If
            Next tx
            If eregime < enemyUnitsInFrontArea Then
                enemyUnitsInFrontArea = eregime
            End If
            enemyUnitsInFrontArea = Math.Ceiling(enemyUnitsInFrontArea / 2)
        End If
        '*** don't actually calculate the move cost if we have cache available

        If EnemyUnitCounter > -1 Then
            ReDim EnemyMoveCost(EnemyUnitCounter)
            ReDim EnemyMoveCostId(EnemyUnitCounter)
        End If

        ' EnemyUnitId, EnemyMoveCostId and EnemyMoveCost share the index un.
        For un = 0 To EnemyUnitCounter
            hexattackedfrom = ai.game.HandyFunctionsObj.GetUnitByAIid(EnemyUnitId(un))
            EnemyMoveCostId(un) = ai.game.Data.UnitObj(hexattackedfrom).AIid

            'check if available in cache
            hasMove = False
            ' Cached matrices use matrix coordinates, so they only fit if the window is
            ' identical. On any mismatch the cache field itself is cleared, so the remaining
            ' units and later calls no longer use it.
            If Not IsNothing(cacheNoMove) Then
                If cacheNoMove.Width = Width And cacheNoMove.Height = Height And cacheNoMove.Left = Left And cacheNoMove.Top = Top Then
                    'fine
                Else
                    cacheNoMove = Nothing
                End If
            End If

            If Not IsNothing(cacheNoMove) Then

                ' All cached entries are scanned, so with duplicate AIids the last match wins.
                For tz = 0 To cacheNoMove.EnemyMoveCostId.GetUpperBound(0)
                    If cacheNoMove.EnemyMoveCostId(tz) = EnemyMoveCostId(un) Then
                        EnemyMoveCost(un) = cacheNoMove.EnemyMoveCost(tz).Clone
                        hasMove = True
                    End If
                Next tz

            End If

            'if not we have to calculate it
            If Not hasMove Then
                ' If the AIid no longer resolves to a unit, the matrix stays as freshly built
                ' and no prediction is made.
                EnemyMoveCost(un) = New AIMatrix(ai, Width, Height, Top, Left)

                If hexattackedfrom > -1 Then
                    'get Ap for unit
                    Mp = ai.game.HandyFunctionsObj.GetLowestAp(hexattackedfrom, False)
                    Ap = Mp
                    Ap2 = ai.game.HandyFunctionsObj.GetAverageRdn(hexattackedfrom)
                    Ap2 = Ap2 + 20
                    If Ap2 > Ap Then
                        Ap = Ap2
                    End If
                    If maxAp < Ap Then
                        Ap = maxAp
                    End If

                    'and subtract his cost to move to this hex into account

                    'AI does not consider terrain


                    Ap -= Mp

                    'also if enemy has a production bonus, take that into account
                    If ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus > 0 Then
                        Ap += 25
                    End If

                    'divide it by the strength penalty the enemy has 
                    'But not when the enemy is occupying front, because then stancemodifier is 0 so we would set enemy ZOC way too high
                    If front.strengthModifier < 100 And front.Stance = 3 Then
                        ' Averages Ap with Ap scaled by strengthModifier. E.g. Ap 60 at
                        ' modifier 50 gives (60 + 30) / 2 = 45.
                        Ap = (Ap + CInt(front.strengthModifier / 100 * Ap)) / 2
                    End If



                    ' In stance 3 this scaling applies after the blend above. E.g. Ap 45 with
                    ' AverageStrength 4.6 and VAR_ZONES_TYPE 1 gives Math.Round(22.5) = 22.
                    If ai.VAR_ZONES_TYPE = 1 And front.Stance = 3 Then
                        If front.AverageStrength >= 4.85 Then
                            Ap = Math.Round(Ap * (4 / 10))
                        ElseIf front.AverageStrength >= 4.55 Then
                            Ap = Math.Round(Ap * (5 / 10))
                        ElseIf front.AverageStrength >= 4.0 Then
                            Ap = Math.Round(Ap * (6 / 10))
                        Else
                            Ap = CInt(Ap * (7 / 10))
                        End If
                    ElseIf front.Stance = 3 Then
                        'lower numbers for offensive zones
                        If front.AverageStrength >= 4.85 Then
                            Ap = Math.Round(Ap * (6 / 10))
                        ElseIf front.AverageStrength >= 4.55 Then
                            Ap = Math.Round(Ap * (7 / 10))
                        ElseIf front.AverageStrength >= 4.0 Then
                            Ap = Math.Round(Ap * (8 / 10))
                        Else
                            Ap = Math.Round(Ap * (9 / 10))
                        End If
                    End If

                    'adjusting for relations
                    If ai.game.Data.RegimeObj(ai.game.Data.Turn).RegimeRel(ai.game.Data.UnitObj(hexattackedfrom).Regime) > 0 Then
                        Ap = Math.Round(Ap * 0.33)
                    ElseIf ai.game.Data.UnitObj(hexattackedfrom).Regime < 2 Then
                        Ap = Math.Round(Ap * (4 / 10))
                    ElseIf ai.CustomCalls.tempIsMinor(ai.game.Data.UnitObj(hexattackedfrom).Regime) Then
                        Ap = Math.Round(Ap * (7 / 10))
                    End If


                    'enemy MoveCost counts all conceivable moves, without region or supply  constraints.
                    'reduce movecost of enemy if he has high supply
                    'decreasement of enemy ZOC is taken out of movecost.
                    'CostMove reduced by 60% when our front does not have regional or supply constraints

                    art = ai.game.Data.UnitObj(hexattackedfrom).X
                    tz = ai.game.Data.UnitObj(hexattackedfrom).Y


                    hasMove = 0
                    If un >= 8 And front.FrontID = 2381 Then
                        un = un
                    End If
                    ' The prediction is limited to Ap and leaves its result in
                    ' EditObj.TempValue(0) in real map coordinates. It is copied right away,
                    ' because the next unit's call uses the same buffer.
                    ai.game.HandyFunctionsObj.MakeMovePrediction3(hexattackedfrom, art, tz, 0, True, False, False, False, True, Ap, True, True, False, False, False, False, False, -1, 0, Nothing, 9999, Nothing, Me)

                    For tx = 0 To Width
                        For ty = 0 To Height
                            EnemyMoveCost(un).Value(tx, ty) = ai.game.EditObj.TempValue(0).Value(GetRealX(tx), Top + ty)
                        Next ty
                    Next tx

                End If
            End If
        Next un


        'now calculate base movecost limits of enemy
        BaseEnemyMoveLimit = New AIMatrix(ai, Width, Height, Top, Left)
        If EnemyUnitCounter > -1 Then
            For un = 0 To EnemyUnitCounter
                hexattackedfrom = ai.game.HandyFunctionsObj.GetUnitByAIid(EnemyUnitId(un))
                art = ai.game.Data.UnitObj(hexattackedfrom).X
                tz = ai.game.Data.UnitObj(hexattackedfrom).Y

                For tz = 1 To 1
                    For tx = 0 To Width
                        For ty = 0 To Height
                            If EnemyMoveCost(un).Value(tx, ty) < 999 Then
                                ' Cheaper hexes weigh more, with a floor of 10. E.g. cost 30
                                ' with TempUnitPower 200 adds 140, while cost 95 adds 20. A
                                ' cost of 999 or more marks an unreachable hex, which adds
                                ' nothing.
                                Ap = 100 - EnemyMoveCost(un).Value(tx, ty)
                                If Ap < 10 Then
                                    Ap = 10
                                End If
                                BaseEnemyMoveLimit.Value(tx, ty) += Math.Round(ai.game.Data.UnitObj(hexattackedfrom).TempUnitPower * Ap / 100)
                            End If
                        Next ty
                    Next tx
                Next tz
            Next un

        End If

        BaseEnemyMoveLimit.Percentify()


    End Sub

    Public Sub SetMatrixDimensionsAir()
        'for now we are not going to make it complicated for AI
        'the full area of the map is used 

        Left = 0
        Top = 0
        Right = map.MapWidth
        Bottom = map.MapHeight
        Width = map.MapWidth
        Height = map.MapHeight

    End Sub

    Public Sub SetMatrixDimensions()
        Dim tz As Integer
        Dim tx, ty, un As Integer


        If map.MapLoop Then
            SetMatrixDimensionsWithMapLoop()
            Exit Sub
        End If


        ' Bounds start inverted so the first position found replaces them. If nothing is
        ' found, Left > Right remains and is caught below.
        Left = map.MapWidth
        Top = map.MapHeight
        Right = 0
        Bottom = 0


        'find the largest area occupied by units in the Front and the hexes they can reach
        'dimensions cannot be larger than a front outline + move range of an individual unit
        'the not actually occuring moves are taken out by the seacrchrange of the enemy

        For tz = 0 To front.units.counter
            un = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(tz))
            If un > -1 Then
                If ai.game.Data.UnitObj(un).X > -1 Then
                    tx = ai.game.Data.UnitObj(un).X
                    ty = ai.game.Data.UnitObj(un).Y
                    If Left > tx Then
                        Left = tx
                    End If
                    If Right < tx Then
                        Right = tx
                    End If
                    If Top > ty Then
                        Top = ty
                    End If
                    If Bottom < ty Then
                        Bottom = ty
                    End If
                End If
            End If
        Next tz

        If front.FrontType = AIFrontType.DefendCoordinates AndAlso front.coordCount > -1 Then
            For tz = 0 To front.coordCount
                tx = front.Coords(tz).x
                ty = front.Coords(tz).y
                If Left > tx Then
                    Left = tx
                End If
                If Right < tx Then
                    Right = tx
                End If
                If Top > ty Then
                    Top = ty
                End If
                If Bottom < ty Then
                    Bottom = ty
                End If
            Next tz
        End If

        ' This is tested before artillery units are added, so a front with only artillery
        ' units gets the full map.
        If front.units.counter = -1 Or Left > Right Or Top > Bottom Then
            Left = 0
            Top = 0
            Right = map.MapWidth
            Bottom = map.MapHeight
        End If
        For tz = 0 To front.artUnits.counter
            un = ai.game.HandyFunctionsObj.GetUnitByAIid(front.artUnits.AIid(tz))
            If un > -1 Then
                If ai.game.Data.UnitObj(un).X > -1 Then
                    tx = ai.game.Data.UnitObj(un).X
                    ty = ai.game.Data.UnitObj(un).Y
                    If Left > tx Then
                        Left = tx
                    End If
                    If Right < tx Then
                        Right = tx
                    End If
                    If Top > ty Then
                        Top = ty
                    End If
                    If Bottom < ty Then
                        Bottom = ty
                    End If
                End If
            End If
        Next tz

        If Left < 0 Then
            Left = 0
        End If
        If Top < 0 Then
            Top = 0
        End If
        If Right > ai.map.MapWidth Then
            Right = ai.map.MapWidth
        End If
        If Bottom > ai.map.MapHeight Then
            Bottom = ai.map.MapHeight
        End If
        ' The swap only matters if clamping inverted the bounds.
        If Right < Left Then
            tz = Left
            Left = Right
            Right = tz
        End If
        If Bottom < Top Then
            tz = Top
            Top = Bottom
            Bottom = tz
        End If


        'include all hexes that are at 
        'a maximum of an average unit's movement ability 
        ' from a hex with the front number. It is okay if a unit from the other front
        ' can never reach it because it is on a wrong side of the front, because the enemy
        ' will not have to reach it either.


        For tx = 0 To ai.map.MapWidth
            For ty = 0 To ai.map.MapHeight
                If ai.frontMatrix.Value(tx, ty) = front.FrontID Then
                    If Left > tx Then
                        Left = tx
                    End If
                    If Right < tx Then
                        Right = tx
                    End If
                    If Top > ty Then
                        Top = ty
                    End If
                    If Bottom < ty Then
                        Bottom = ty
                    End If
                End If
                If front.TargetFrontID > 0 AndAlso ai.frontMatrix.Value(tx, ty) = front.TargetFrontID Then
                    If Left > tx Then
                        Left = tx
                    End If
                    If Right < tx Then
                        Right = tx
                    End If
                    If Top > ty Then
                        Top = ty
                    End If
                    If Bottom < ty Then
                        Bottom = ty
                    End If
                End If
            Next ty
        Next tx

        'add maximum range for movement
        'I do not add maximum artillery range here, because I test every artillery unit and then reach the maximum enemy pin he can move....(usually 1 2 or 3....)
        'this turns out to be more efficient this way because this should give a smaller matrixset
        'the effects of this may be more important than the extra hex the artillery can attack difference.....
        'which means OVERRULED.

        tz = ai.VAR_MOVE_MAXIMUM_RANGE
        If ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus = 0 Then
            tz = CInt(tz * 0.5)
        End If

        Left -= tz
        Right += tz
        Top -= tz
        Bottom += tz

        'add 2 buffer hexes
        'This should downgrade the hexes casting zoc on them though with a value.
        'stancemodifier should go up from -10 to 0 at least on the outer ring
        Left -= 2
        Right += 2
        Top -= 2
        Bottom += 2

        'think about including the movement area of the front to prevent massive regionoverruns for AttackMajorCityDefenceRegionOutsideSupply
        If front.FrontType = AIFrontType.AttackMajorCityDefenceRegionOutsideSupply Then
            Left -= 1 * tz
            Right += 1 * tz
            Top -= 1 * tz
            Bottom += 1 * tz
        ElseIf front.FrontType = AIFrontType.IsolateRegionPocket Then
            Left -= CInt(1 * tz / 2)
            Right += CInt(1 * tz / 2)
            Top -= CInt(1 * tz / 2)
            Bottom += CInt(1 * tz / 2)
        End If

        If map.MapLoop And (Left <= 0 Or Right > map.MapWidth) Then
            Left = 0
            Top = 0
            Right = map.MapWidth
            Bottom = map.MapHeight
            Width = map.MapWidth
            Height = map.MapHeight
            Exit Sub
        End If

        Left = Math.Max(0, Left)
        Top = Math.Max(0, Top)
        Right = Math.Min(map.MapWidth, Right)
        Bottom = Math.Min(map.MapHeight, Bottom)
        'even out, as AIMatrix left/right/top/bottom must be even
        If (Left + 2) Mod 2 > 0 Then
            Left -= 1
        End If
        If (Top + 2) Mod 2 > 0 Then
            Top -= 1
        End If

        ' Width and Height are the last matrix index, not a count. Loops run 0 To Width,
        ' covering Width + 1 columns.
        Width = Right - Left
        Height = Bottom - Top

    End Sub

    Public Sub SetMatrixDimensionsWithMapLoop()
        Dim tbnul1() As Boolean
        Dim s, blank, best1, bestblankbegin, curblank, tx2 As Integer
        Dim tx, ty, un, tr As Integer
        Dim MovePoints, smallestApInFront, MinimumCostToMoveOnPlain, maxminimum As Integer

        ' tbnul1 holds one flag per map column. A column is flagged if it holds a front unit,
        ' a defended coordinate, an artillery unit, or a hex of this front or the target
        ' front. Columns wrap, so only the vertical extent is kept as numbers.
        ReDim tbnul1(map.MapWidth)
        Left = map.MapWidth
        Top = map.MapHeight
        Right = 0
        Bottom = 0

        For tr = 0 To front.units.counter
            un = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(tr))
            If un > -1 Then
                If ai.game.Data.UnitObj(un).X > -1 Then
                    tx = ai.game.Data.UnitObj(un).X
                    ty = ai.game.Data.UnitObj(un).Y
                    tbnul1(tx) = True

                    If Top > ty Then
                        Top = ty
                    End If
                    If Bottom < ty Then
                        Bottom = ty
                    End If
                End If
            End If
        Next tr

        If front.FrontType = AIFrontType.DefendCoordinates AndAlso front.coordCount > -1 Then
            For tr = 0 To front.coordCount
                tx = front.Coords(tr).x
                ty = front.Coords(tr).y
                tbnul1(tx) = True
                If Top > ty Then
                    Top = ty
                End If
                If Bottom < ty Then
                    Bottom = ty
                End If

            Next tr
        End If

        For tr = 0 To front.artUnits.counter
            un = ai.game.HandyFunctionsObj.GetUnitByAIid(front.artUnits.AIid(tr))
            If un > -1 Then
                If ai.game.Data.UnitObj(un).X > -1 Then
                    tx = ai.game.Data.UnitObj(un).X
                    ty = ai.game.Data.UnitObj(un).Y
                    tbnul1(tx) = True
                    If Top > ty Then
                        Top = ty
                    End If
                    If Bottom < ty Then
                        Bottom = ty
                    End If
                End If
            End If
        Next tr


        If front.units.counter = -1 Or Top > Bottom Then
            Top = 0
            Bottom = map.MapHeight
        End If

        If Top < 0 Then
            Top = 0
        End If

        If Bottom > ai.map.MapHeight Then
            Bottom = ai.map.MapHeight
        End If

        If Bottom < Top Then
            tr = Top
            Top = Bottom
            Bottom = tr
        End If


        'include all hexes that are at 
        'a maximum of an average unit's movement ability 
        ' from a hex with the front number. It is okay if a unit from the other front
        ' can never reach it because it is on a wrong side of the front, because the enemy
        ' will not have to reach it either.


        For tx = 0 To ai.map.MapWidth
            For ty = 0 To ai.map.MapHeight
                If ai.frontMatrix.Value(tx, ty) = front.FrontID Then
                    tbnul1(tx) = True

                    If Top > ty Then
                        Top = ty
                    End If
                    If Bottom < ty Then
                        Bottom = ty
                    End If
                End If
                If front.TargetFrontID > 0 AndAlso ai.frontMatrix.Value(tx, ty) = front.TargetFrontID Then
                    tbnul1(tx) = True

                    If Top > ty Then
                        Top = ty
                    End If
                    If Bottom < ty Then
                        Bottom = ty
                    End If
                End If
            Next ty
        Next tx

        'calculate Mp of lowest Ap unit in front
        'This is what he would need to exit the zone by foot.....

        maxminimum = 20
        smallestApInFront = 0
        MovePoints = 0
        MinimumCostToMoveOnPlain = 10
        blank = 30
        For tr = 0 To front.units.counter
            un = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(tr))
            If un > -1 Then
                If Not DrawMod.TGame.HandyFunctionsObj.HasUnitAirSF(un, False, False, False) Then
                    smallestApInFront = DrawMod.TGame.HandyFunctionsObj.GetLowestAp(un, True)
                    ' maximum at prevents incredibly easy to move ships creating a vast opportunity movearea. This means big ships wil have about doubel that max.
                    If smallestApInFront > maxminimum And smallestApInFront < 9999 Then
                        maxminimum = smallestApInFront
                    End If
                    'find minimum Cost for all units to move to a plain(or Greenwood) hex
                    MovePoints = DrawMod.TGame.HandyFunctionsObj.GetLowestMoveCostForAI(un, True)
                    If MovePoints < blank Then
                        blank = MovePoints
                    End If
                End If
            End If
        Next tr

        'what is maximum movement range an average enemy unit can make?
        'may be an understatement in sea-air zones
        MinimumCostToMoveOnPlain = Math.Ceiling(maxminimum / blank) + 1

        If MinimumCostToMoveOnPlain < 6 Then
            curblank = curblank
        End If

        MinimumCostToMoveOnPlain -= 2  'A front does not need to go as far as enemy units can reach, it's own units cannot either
        If DrawMod.TGame.Data.RegimeObj(DrawMod.TGame.Data.Turn).AIHelpMove > 0 Then
            ' AIHelpMove raises the range by that percentage. E.g. 5 with AIHelpMove 50 gives
            ' Math.Round(7.5) = 8, since halves round to even.
            MinimumCostToMoveOnPlain = Math.Round(MinimumCostToMoveOnPlain * (100 + DrawMod.TGame.Data.RegimeObj(DrawMod.TGame.Data.Turn).AIHelpMove) / 100)
        End If
        If MinimumCostToMoveOnPlain < 6 Then
            MinimumCostToMoveOnPlain = 6
        End If

        If DrawMod.TGame.Data.RegimeObj(DrawMod.TGame.Data.Turn).ProdBonus >= 250 Then
            If MinimumCostToMoveOnPlain < 8 Then
                MinimumCostToMoveOnPlain = 8
            End If
        End If

        If MinimumCostToMoveOnPlain > ai.VAR_MOVE_MAXIMUM_RANGE Then
            MinimumCostToMoveOnPlain = ai.VAR_MOVE_MAXIMUM_RANGE
        End If


        ' Ranges above 9 and above 12 are compressed, then capped at 14. E.g. 17 becomes 9 + 4
        ' = 13, then 12 + Math.Round(0.5) = 12.
        If MinimumCostToMoveOnPlain > 9 Then
            MinimumCostToMoveOnPlain = 9 + Math.Round((MinimumCostToMoveOnPlain - 9) / 2)
        End If
        If MinimumCostToMoveOnPlain > 12 Then
            MinimumCostToMoveOnPlain = 12 + Math.Round((MinimumCostToMoveOnPlain - 12) / 2)
        End If
        If MinimumCostToMoveOnPlain > 14 Then
            MinimumCostToMoveOnPlain = 14
        End If


        ' Only the vertical extent uses this range. The horizontal margin below uses
        ' VAR_MOVE_MAXIMUM_RANGE.
        Top -= MinimumCostToMoveOnPlain
        Bottom += MinimumCostToMoveOnPlain

        bestblankbegin = -1
        best1 = 0
        ' For each flagged column, count the unflagged columns that follow it, wrapping past
        ' MapWidth. tx2 visits every other column once, so a lone flagged column yields a gap
        ' of MapWidth. best1 is the longest gap and bestblankbegin is the flagged column just
        ' before it.
        For tx = 0 To map.MapWidth
            If tbnul1(tx) = True Then
                curblank = 0
                For tx2 = tx + 1 To tx + map.MapWidth
                    s = tx2
                    If s > map.MapWidth Then
                        s -= (map.MapWidth + 1)
                    End If
                    If tbnul1(s) Then
                        Exit For
                    Else
                        curblank += 1
                        If curblank > best1 Then
                            best1 = curblank
                            bestblankbegin = tx
                        End If
                    End If
                Next tx2
            End If
        Next tx

        ' The window is cut only if the empty arc is wider than twice the maximum move range,
        ' which leaves room for the margin on both sides. Otherwise, or when no column is
        ' flagged, the full width is used.
        If best1 > ai.VAR_MOVE_MAXIMUM_RANGE * 2 And bestblankbegin > -1 Then
            ' Left becomes the first column after the widest gap, wrapped if past MapWidth.
            ' Right = Left + (MapWidth - best1) spans the occupied arc and may pass MapWidth,
            ' which GetRealX wraps back. E.g. MapWidth 99 with flagged columns 10..29: the gap
            ' 30..99 gives best1 70 and bestblankbegin 29, so Left 100 wraps to 0 and Right is
            ' 29.
            Left = bestblankbegin + best1 + 1
            If Left > map.MapWidth Then
                Left -= (map.MapWidth + 1)
            End If
            Right = Left + (map.MapWidth - best1)

            ' Widening by the move range keeps the arc contiguous. With range 5, Left 0
            ' becomes -5 and wraps to 95 while Right moves up one map width to 129, then grows
            ' to 134. Width 39 then covers real columns 95..99 and 0..34.
            Left -= ai.VAR_MOVE_MAXIMUM_RANGE
            If Left < 0 Then
                Left = map.MapWidth + Left + 1
                Right = map.MapWidth + Right + 1
            End If
            Right += ai.VAR_MOVE_MAXIMUM_RANGE
            If Right > map.MapWidth Then
                curblank = curblank
            End If

            curblank = curblank
        Else
            Left = 0
            Right = map.MapWidth
        End If

        ' Only Top and Bottom are clamped. Left and Right may lie past the map edge because
        ' columns wrap.
        Top = Math.Max(0, Top)
        Bottom = Math.Min(map.MapHeight, Bottom)

        If (Left + 2) Mod 2 > 0 Then
            Left -= 1
        End If
        If (Top + 2) Mod 2 > 0 Then
            Top -= 1
        End If

        Width = Right - Left
        Height = Bottom - Top


    End Sub

    Public Function GetRealX(ByVal tx As Integer) As Integer
        'returns the real x -coordinate in the actual map, for matrices 
        If Not map.MapLoop Then
            tx += Left
        ElseIf map.MapLoop Then
            tx += Left
            ' On looped maps Right may exceed MapWidth, so tx can fall past the edge.
            ' Subtracting one map width (MapWidth + 1 columns) up to twice brings it back.
            ' E.g. Left 95, MapWidth 99: matrix x 10 gives 105, which becomes real x 5.
            If tx > map.MapWidth Then
                tx -= (map.MapWidth + 1)
                If tx > map.MapWidth Then
                    tx -= (map.MapWidth + 1)
                End If
            End If
        End If
        Return tx
    End Function

    Public Function GetMatrixX(ByVal tx As Integer) As Integer
        'if given an Realx for a map with Maploop, it can calculate the equivalent x-Matrixposition
        If Not map.MapLoop Then
            tx -= Left
        ElseIf map.MapLoop Then
            ' Inverse of GetRealX. A real x left of Left lies past the wrap, so it is moved up
            ' one map width first. E.g. Left 95, MapWidth 99: real x 5 becomes 105, which is
            ' matrix x 10.
            If tx < Left Then
                tx += (map.MapWidth + 1)
            End If
            tx -= Left
        End If
        Return tx
    End Function

    Public Function HexAttackOpportunity(ByVal x As Integer, ByVal y As Integer) As Integer
        'WARNING: NO BOUNDSCHECKS
        Dim i, tx, nr, tz As Integer
        Dim ntype As Coordinate
        Dim hqcount As Integer
        'HexAttackOpportunity is the quality of the hex to be attacked.
        'Most important is that an enemy could be attacked here
        'Second most is that it can be attacked with a high oppurtunity

        i = 0
        ' Advance counts 1.5 times, or 2.5 times in stance 3.
        i += TroopsReach.Value(x, y)
        i += CInt(1.5 * Advance.Value(x, y))
        If front.Stance = 3 Then
            i += Advance.Value(x, y)
        End If

        'high score for easy to take supply hub here
        'whoops, impossible hexes are getting a bonus here, unneccesary
        'also watch out for multiplication of movecost, in Hammer out pockets enemy may have reachvalue for more than 1 hex
        nr = 0
        Dim su As Integer
        ' x and y are matrix coordinates, so the hex is looked up through GetRealX and Top. su
        ' starts at 0 on each call.
        For tz = 0 To Me.ai.game.Data.MapObj(0).HexObj(GetRealX(x), Me.Top + y).UnitCounter
            tx = Me.ai.game.Data.MapObj(0).HexObj(GetRealX(x), Me.Top + y).UnitList(tz)
            nr += 1
            su += Me.ai.game.Data.UnitObj(tx).SupplyConsume
            If Me.ai.game.Data.UnitObj(tx).IsHQ Then
                hqcount += 1
            End If
        Next tz

        If front.FrontType <> AIFrontType.IsolateRegionPocket Then
            If hqcount > 0 Then
                ' E.g. score 50 with two HQs becomes 250, then 750.
                i += 100 * hqcount
                i = i * (hqcount + 1)
            End If

            ' The score is scaled by the average SupplyConsume of the hex's units. E.g. score
            ' 40 with an average of 8 gives (40 + 50) * 20 = 1800. Averages 67 to 75 leave it
            ' unchanged, and above 75 it changes only beyond VAR_SUPPLY_25PERCENT_RANGE.
            If nr > 0 Then
                su = CInt(su / nr)
                If su <= 10 Then
                    i += 50
                    i = i * 20
                ElseIf su <= 33 Then
                    i += 30
                    i = i * 10
                ElseIf su <= 66 Then
                    i += 20
                    i = i * 3
                ElseIf su > 75 And Me.enemySupply.Value(x, y) > Me.ai.VAR_SUPPLY_25PERCENT_RANGE And Me.ai.VAR_HAMMER_OUT_POCKETS = True Then
                    i += 10
                    i = i * 2
                ElseIf su > 75 And Me.enemySupply.Value(x, y) > Me.ai.VAR_SUPPLY_25PERCENT_RANGE And Me.ai.VAR_HAMMER_OUT_POCKETS = False Then
                    i = CInt(i / 6)
                End If
            End If
        End If

        ' An empty hex (troopsstrength 0) carrying map VP or AIVP is tripled.
        If troopsstrength.Value(x, y) = 0 AndAlso (Me.ai.game.Data.MapObj(0).HexObj(GetRealX(x), y + Top).VP > 0 Or Me.ai.game.Data.RegimeObj(Me.ai.game.Data.Turn).AIVP(0).Value(GetRealX(x), y + Top) > 0) Then
            i = i * 3
        End If

        'to gradually decrease the attack oppotunity of units that get stranded in an enemy communitycentre
        'a rule can be added that this is canceled as soon as the enemy blockades the hex
        'has not been done yet 

        'reward hexes with enemy units next to it multiple friends could go to (would be insufficent in only or)
        nr = 0
        ' Neighbours outside the window are skipped. Each neighbour counts once, either as
        ' friendly-owned or as an empty hex that some front unit can reach.
        For tx = 0 To 5
            ntype = Me.ai.game.HandyFunctionsObj.HexNeighbour(x, y, 0, tx + 1)
            If ntype.onmap And ntype.x <= Me.Width And ntype.y <= Me.Height Then
                If Owner.Value(ntype.x, ntype.y) = 1 Then
                    nr += 1
                ElseIf Me.ai.game.Data.MapObj(0).HexObj(GetRealX(ntype.x), ntype.y + Top).UnitCounter = -1 Then
                    'cannot use frontarea here because the frontarea polling is done after ZOCLIMIT, adding calls will override existing matrix value
                    For tz = 0 To Me.front.units.counter
                        ' MoveCostMove is indexed by front.units position, so it must have an
                        ' entry for each front unit.
                        If Me.MoveCostMove(tz).Value(ntype.x, ntype.y) < 999 Then
                            nr += 1
                            Exit For
                        End If
                    Next tz
                End If
            End If
        Next tx

        If nr = 0 Then
            nr = 1
        End If
        ' nr is at least 1, so the factor is at least 1. E.g. four neighbours double the
        ' score.
        If troopsstrength.Value(x, y) > 0 Then
            i = CInt(i * Math.Sqrt(nr))
        End If


        Return i

    End Function

    ''' <summary>
    ''' Returns the river type on a hexside facing a neighbour of different owner, choosing the
    ''' highest TempDefenseBonus. Returns -1 if there is none or no bonus is above 0.
    ''' ownerMatrix must share this theater's Left, since GetRealX uses Me.Left.
    ''' </summary>
    Public Function GetBestRiver(ByVal x As Integer, ByVal y As Integer, ByVal ownerMatrix As AIMatrix) As Integer
        Dim c, tx, t, tv As Integer
        Dim ntype As Coordinate

        c = 0
        t = -1
        For tx = 0 To 5
            ntype = Me.ai.TempHexNeighbour(x, y, tx)
            If ntype.onmap AndAlso ntype.x <= ownerMatrix.Width And ntype.y <= ownerMatrix.Height Then
                If ownerMatrix.Value(ntype.x, ntype.y) <> ownerMatrix.Value(x, y) Then
                    If map.HexObj(GetRealX(x), y + ownerMatrix.Top).RiverType(tx) > -1 Then
                        'Attack protected by the best river attacked from.
                        tv = Me.ai.game.Data.RiverTypeObj(map.HexObj(GetRealX(x), y + ownerMatrix.Top).RiverType(tx)).TempDefenseBonus
                        If tv > c Then
                            c = tv
                            t = map.HexObj(GetRealX(x), y + ownerMatrix.Top).RiverType(tx)
                        End If
                    End If
                End If
            End If
        Next tx
        Return t

    End Function

    Public Function HexAttackImportance(ByVal x As Integer, ByVal y As Integer) As Integer
        Dim i, r As Integer

        'HexAttackImportance is the intrinsic VP value of the hex + (Importance * numberofhexes / 100)

        i = 0
        ' Each bottleneck value counts only above its threshold of 5 or 10. E.g.
        ' EnemyBottleneck 12 adds 7.
        r = Me.FriendlyBottleneckIdeal.Value(x, y) - 5
        If r > 0 Then i += r
        r = Me.FriendlyBottleneckIdealOwnFrontOnly.Value(x, y) - 10
        If r > 0 Then i += r
        r = Me.EnemyBottleneck.Value(x, y) - 5
        If r > 0 Then i += r
        r = Me.EnemyBottleneckOwnFrontOnly.Value(x, y) - 10
        If r > 0 Then i += r

        If Me.enemySupply.Value(x, y) > ai.VAR_SUPPLY_MAXIMUM_RANGE Then
            If allTroops.Value(x, y) > 0 And front.enemyPower > 0 Then
                ' E.g. allTroops 20 against enemyPower 100 adds 60.
                r = 300 * (allTroops.Value(x, y) / Math.Max(1, front.enemyPower))
                i += r
            End If
        End If

        'Add VP of the Frontarea to attack halfly.Needed for frontareaselection and importance of units taking this hex in targeting

        r = vpMatrix.Value(x, y)

        If ai.CustomCalls.HasCustumCalls Then
            r = CInt(r * ai.CustomCalls.CustomRuleTheaterModifiers_VpModifier(x, y))
        End If


        ' VP counts half, after any custom modifier.
        r = CInt(r / 2)

        i += r


        ' Only stance 3 hexes in this front's attack area get advance bonuses. Mode 2 adds 1.5
        ' times Advance plus a step of 25 to 300 taken from origAdvance, and mode 1 adds half
        ' of Advance.
        If front.Stance = 3 Then
            If FrontAreaForAttack.Value(x, y) = front.FrontID Then
                If ai.VAR_OFFENSIVE_ZONE_IS_ALL_OUT_MODE = 2 Then
                    i += CInt(Advance.Value(x, y) * 1.5)
                    If origAdvance.Value(x, y) >= 100 Then
                        i += 300
                    ElseIf origAdvance.Value(x, y) >= 85 Then
                        i += 200
                    ElseIf origAdvance.Value(x, y) >= 70 Then
                        i += 150
                    ElseIf origAdvance.Value(x, y) >= 55 Then
                        i += 100
                    ElseIf origAdvance.Value(x, y) >= 40 Then
                        i += 65
                    ElseIf origAdvance.Value(x, y) >= 25 Then
                        i += 25
                    End If
                ElseIf ai.VAR_OFFENSIVE_ZONE_IS_ALL_OUT_MODE = 1 Then
                    i += CInt(Advance.Value(x, y) * 0.5)
                End If
            End If

        End If
        Return i
    End Function

    ''' <summary>
    ''' Returns the share of the unit's subformation quantity whose type has AIRoleScore(10)
    ''' &gt; 0. E.g. 30 of 120 gives 0.25.
    ''' </summary>
    Public Function UnitOffensiveModifier(ByVal unr As Integer) As Single
        Dim type, sf, i As Integer
        Dim power2 As Single
        Dim sfqty2, sfqty As Integer


        sfqty = 0
        sfqty2 = 0
        For i = 0 To ai.game.Data.UnitObj(unr).SFCount
            sf = ai.game.Data.UnitObj(unr).SFList(i)
            type = ai.game.Data.SFObj(sf).Type
            If ai.game.Data.SFTypeObj(type).AIRoleScore(10) > 0 Then
                sfqty2 += ai.game.Data.SFObj(sf).Qty
                sfqty += ai.game.Data.SFObj(sf).Qty
            Else
                sfqty += ai.game.Data.SFObj(sf).Qty
            End If
        Next i

        power2 = CType(sfqty2 / sfqty, Single)
        Return power2
    End Function

    ''' <summary>
    ''' UL.unr holds unit indices, and each one whose Historical equals his is counted.
    ''' </summary>
    Public Function CountUnitsWithSameHistoricalPresent(ByVal his As Integer, ByVal UL As UnitList) As Integer
        Dim i, un, count As Integer

        count = 0
        For i = 0 To UL.counter
            un = UL.unr(i)
            If ai.game.Data.UnitObj(un).Historical = his Then
                count += 1
            End If
        Next i
        Return count
    End Function

    ''' <summary>
    ''' Other front units sharing forunr's Historical add 2 when within 1 hex and 1 when within
    ''' 2 hexes. AIids that do not resolve are skipped.
    ''' </summary>
    Public Function CountUnitsWithSameHistoricalNearHex(ByVal forunr As Integer, ByVal forx As Integer, ByVal fory As Integer) As Integer
        Dim i, i2, h, t As Integer

        h = 0
        For i = 0 To front.units.counter
            i2 = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(i))
            If i2 > -1 And i2 <> forunr Then
                If ai.game.Data.UnitObj(i2).Historical = ai.game.Data.UnitObj(forunr).Historical Then
                    t = ai.game.HandyFunctionsObj.Distance(ai.game.Data.UnitObj(i2).X, ai.game.Data.UnitObj(i2).Y, 0, forx, fory, 0, 9999)
                    If t <= 1 Then
                        h += 2
                    ElseIf t <= 2 Then
                        h += 1
                    End If
                End If
            End If
        Next i
        ' Halved with CInt, so halves round to even. E.g. one adjacent unit and one at range 2
        ' give 3, so the result is 2.
        Return CInt(h / 2)
    End Function

End Class
