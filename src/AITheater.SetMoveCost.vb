' Builds, for each unit a front holds, grids that give the AP cost to reach every hex of the
' theater window and the hex it was reached from. There is one grid for plain moves and one for
' each of six attack directions. Unit numbers are first refreshed from AI ids. When extraAP is
' positive and RuleVar(848) is set, units are also switched into or out of march mode by their
' distance to the enemy. For regular and artillery units, the grids are cloned from cacheNoMove
' when its window matches; otherwise they are filled with 9999 for blocked units or copied from
' EditObj's shared temp prediction buffers. Org units get only move grids and never use the cache,
' and attack grids are always copied before a later prediction call overwrites those shared
' buffers.
Partial Public Class AITheater

#Region "used by AIFrontHandler"


    ''' <summary>
    ''' Replaces the per-unit grid arrays whenever a list is non-empty, so the grids read afterwards
    ''' come from this call. front2mode adds extra reasons to block regular units. A positive
    ''' extraAP enables the march-mode pass and changes which artillery and org units get a fresh
    ''' prediction.
    ''' </summary>
    Sub SetMoveCost(Optional ByVal extraAP As Integer = 0, Optional ByVal front2mode As Boolean = False)
        'manages movement

        'MoveFromMove() is the coordinate of the hex from which a unit moved to the hex. stores
        'MoveCostMove() is the ap cost to move to the theater, without enemy zoc restrictions
        'extraAP is the extra APs that are gained when attacking
        'it is to get a picture of what can move in to where when attacking with the air force

        Dim a, st, sx, sy As Integer, adjust As Boolean
        Dim d, tx, ty As Integer
        Dim f, g, H, i, j, k, l, m, n, o, p, temp, ud As Integer
        Dim testcoord As Coordinate
        Dim t, Printcost, x, y, ut, ux, uy As Integer
        Dim printstr As String
        Dim result As Boolean
        If front.FrontID = 2802 Then
            ud = ud
        End If
        ' Arrays are sized from the list counts as they stand now, before stale units are pruned
        ' below. An empty list (counter -1) leaves its arrays untouched; every loop over that list
        ' runs from 0 to -1 and never executes, so they are not read.
        If front.units.counter > -1 Then
            ReDim directInterceptFire(front.units.counter)
            ReDim MoveCostMove(front.units.counter)
            ReDim MoveCostMoveId(front.units.counter)
            ReDim MoveFromMove(front.units.counter)
            ' The second index, 0 to 5, holds one grid per hex direction of attack, matching the n
            ' loops further down.
            ReDim MoveCostAttack(front.units.counter, 5)
            ReDim MoveFromAttack(front.units.counter, 5)
        End If
        If front.artUnits.counter > -1 Then
            ReDim MoveCostArtMove(front.artUnits.counter)
            ReDim MoveCostArtMoveId(front.artUnits.counter)
            ReDim MoveFromArtMove(front.artUnits.counter)
            ReDim MoveCostArtAttack(front.artUnits.counter, 5)
            ReDim MoveFromArtAttack(front.artUnits.counter, 5)
        End If
        If front.orgUnits.counter > -1 Then
            ReDim MoveCostOrgMove(front.orgUnits.counter)
            ReDim MoveFromOrgMove(front.orgUnits.counter)
        End If

        ' Refreshes each stored unit number from its AI id. A negative result means the unit no
        ' longer exists, and its entry is dropped. Walking from the top down keeps the indices
        ' still to be visited unaffected if removal closes the gap.
        If front.units.counter > -1 Then
            For f = front.units.counter To 0 Step -1
                front.units.unr(f) = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(f))
                t = front.units.unr(f)
                If t < 0 Then front.units.removeAiId(front.units.AIid(f))
            Next
        End If
        If front.artUnits.counter > -1 Then
            For f = front.artUnits.counter To 0 Step -1
                front.artUnits.unr(f) = ai.game.HandyFunctionsObj.GetUnitByAIid(front.artUnits.AIid(f))
                t = front.artUnits.unr(f)
                If t < 0 Then front.artUnits.removeAiId(front.artUnits.AIid(f))
            Next
        End If
        ' Org units are only refreshed, never pruned. A missing one keeps a negative number and is
        ' skipped by the t > -1 test in the last loop.
        If front.orgUnits.counter > -1 Then
            For f = front.orgUnits.counter To 0 Step -1
                front.orgUnits.unr(f) = ai.game.HandyFunctionsObj.GetUnitByAIid(front.orgUnits.AIid(f))
            Next
        End If

        ' This pass runs only for attack planning (extraAP above zero), never touches org units,
        ' and relies on the unr values just refreshed.
        If extraAP > 0 AndAlso ai.game.Data.RuleVar(848) > 0 Then 'for normal infantry land units valid stop positions are near enemies only
            For f = 0 To front.units.counter
                t = front.units.unr(f)
                ' sx and sy are the unit's position in window coordinates; the row is Y minus Top,
                ' so with Top 10 a unit on Y 14 sits in row 4.
                sx = GetMatrixX(ai.game.Data.UnitObj(t).X)
                sy = ai.game.Data.UnitObj(t).Y - Top
                x = 0
                ' With no enemyDistance grid, x stays 0, which falls outside every distance band
                ' tested below.
                If IsNothing(enemyDistance) = False Then x = enemyDistance.Value(sx, sy)
                ' Units with TempCategory 2 have their enemy distance halved, pulling them into
                ' nearer bands. The Integer assignment rounds the quotient to even, so 5 becomes 2
                ' and 7 becomes 4.
                If ai.game.Data.UnitObj(t).TempCategory = 2 And x > 1 Then
                    x = x / 2
                End If
                ' A unit not yet in march mode is sent into it only when RuleVar(484) is positive.
                If DrawMod.TGame.Data.UnitObj(t).moveMode < 1 Then
                    If DrawMod.TGame.Data.RuleVar(484) > 0 Then
                        ' Both halves must hold, so a unit 1 or 2 hexes from the enemy is never
                        ' switched unless this is front type 1 with zero enemy power. At x 4 on a
                        ' hex of this front, the first half fails and the unit stays. At x 4 on
                        ' another front's hex, both halves pass and it marches. At x 2 on another
                        ' front's hex, the second half fails and it stays.
                        If (ai.frontMatrix.Value(ai.game.Data.UnitObj(t).X, ai.game.Data.UnitObj(t).Y) <> front.FrontID Or x < 1 Or x > 6 Or (front.FrontType = 1 And front.enemyPower = 0)) AndAlso (x < 1 Or x > 2 Or (front.FrontType = 1 And front.enemyPower = 0)) Then
                            DrawMod.TGame.ProcessingObj.GoToMarchMode(t)
                        End If
                    End If
                Else
                    ' A unit in march mode (moveMode 1) leaves it when its window hex belongs to
                    ' this front and it is 1 or 2 hexes from the enemy, or when FrontArea and
                    ' frontMatrix both place it on this front. On front type 1 with zero enemy
                    ' power, it keeps marching.
                    If DrawMod.TGame.Data.UnitObj(t).moveMode = 1 Then
                        If Not (front.FrontType = 1 And front.enemyPower = 0) Then
                            If FrontArea.Value(sx, sy) = front.FrontID And x > 0 And x < 3 Then
                                ai.game.Data.UnitObj(t).moveMode = 0
                            ElseIf FrontArea.Value(sx, sy) = front.FrontID And ai.frontMatrix.Value(ai.game.Data.UnitObj(t).X, ai.game.Data.UnitObj(t).Y) = front.FrontID Then
                                ai.game.Data.UnitObj(t).moveMode = 0
                            End If
                        End If
                    End If
                End If
            Next
            ' Artillery uses the same scheme with wider distance bands, no TempCategory halving
            ' and no front-type exception.
            For f = 0 To front.artUnits.counter
                t = front.artUnits.unr(f)
                sx = GetMatrixX(ai.game.Data.UnitObj(t).X)
                sy = ai.game.Data.UnitObj(t).Y - Top
                x = 0
                If IsNothing(enemyDistance) = False Then x = enemyDistance.Value(sx, sy)
                If DrawMod.TGame.Data.UnitObj(t).moveMode < 1 Then
                    ' Artillery marches only if it is off this front or outside distance 1 to 9,
                    ' and also outside 1 to 4. So x 6 on another front's hex marches, x 6 on this
                    ' front stays, and x 3 anywhere stays.
                    If ai.frontMatrix.Value(ai.game.Data.UnitObj(t).X, ai.game.Data.UnitObj(t).Y) <> front.FrontID Or x < 1 Or x > 9 Then
                        If x < 1 Or x > 4 Then
                            DrawMod.TGame.ProcessingObj.GoToMarchMode(t)
                        End If
                    End If
                Else
                    If DrawMod.TGame.Data.UnitObj(t).moveMode = 1 Then
                        ' Artillery leaves march mode when it is in this front's window area
                        ' within 1 to 4 hexes of the enemy, or when FrontArea and frontMatrix both
                        ' place it on this front.
                        If FrontArea.Value(sx, sy) = front.FrontID And x > 0 And x < 5 Then
                            ai.game.Data.UnitObj(t).moveMode = 0
                        ElseIf FrontArea.Value(sx, sy) = front.FrontID And ai.frontMatrix.Value(ai.game.Data.UnitObj(t).X, ai.game.Data.UnitObj(t).Y) = front.FrontID Then
                            ai.game.Data.UnitObj(t).moveMode = 0
                        End If
                    End If
                End If
            Next
        End If

        ' For each regular unit, the code either reuses cached grids, blocks the unit with
        ' unreachable grids, or runs path predictions and copies their results.
        For f = 0 To front.units.counter

            ' The unit is looked up again by AI id, and the AIid stored in MoveCostMoveId(f) is
            ' the key the cache lookup compares against.
            t = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(f))
            MoveCostMoveId(f) = ai.game.Data.UnitObj(t).AIid

            ' result first records a cache hit; further down, the same variable is reused as the
            ' flag that blocks a unit.
            result = False 'AI Speedup
            If IsNothing(cacheNoMove) = False Then
                ' The cache is valid only for a window of identical Width, Height, Left and Top.
                ' On any mismatch it is discarded, so every later unit, and the artillery loop
                ' too, skips it.
                If cacheNoMove.Width = Width And cacheNoMove.Height = Height And cacheNoMove.Left = Left And cacheNoMove.Top = Top Then
                ElseIf IsNothing(cacheNoMove) = False Then
                    cacheNoMove = Nothing
                End If
                If IsNothing(cacheNoMove) = False Then
                    ' Scans the whole cached id list, so if an id appears more than once the last
                    ' match wins. The move grid and all six attack grids are cloned together,
                    ' keeping the unit's seven grids from one source.
                    For o = 0 To cacheNoMove.MoveCostMoveId.GetUpperBound(0)
                        If cacheNoMove.MoveCostMoveId(o) = MoveCostMoveId(f) Then
                            MoveCostMove(f) = cacheNoMove.MoveCostMove(o).Clone()
                            MoveFromMove(f) = cacheNoMove.MoveFromMove(o).Clone()
                            For n = 0 To 5
                                MoveCostAttack(f, n) = cacheNoMove.MoveCostAttack(o, n).Clone()
                                MoveFromAttack(f, n) = cacheNoMove.MoveFromAttack(o, n).Clone()
                            Next
                            result = True
                        End If
                    Next
                End If
            End If
            If result = False Then

                ' Fresh grids are built on a cache miss. A unit whose id no longer resolves (t of
                ' -1) keeps these new grids as built.
                MoveCostMove(f) = New AIMatrix(ai, Width, Height, Top, Left)             'calculates movement path and cost
                MoveFromMove(f) = New AICoordinateMatrix(ai, Width, Height, Top, Left)
                For m = 0 To 5
                    MoveCostAttack(f, m) = New AIMatrix(ai, Width, Height, Top, Left)     'calculates attack path and cost
                    MoveFromAttack(f, m) = New AICoordinateMatrix(ai, Width, Height, Top, Left)
                Next

                If t > -1 Then
                    ' LastAP is reset to -1 for every unit whose grids are recalculated here.
                    ai.game.Data.UnitObj(t).LastAP = -1
                    result = False
                    ' A unit is blocked when it does not belong to the side whose turn it is.
                    If ai.game.Data.UnitObj(t).Regime <> ai.game.Data.Turn Then
                        result = True
                    End If
                    ' With fewer than 10 AP, this test overrides the turn test: FreeCombatX alone
                    ' decides, blocking the unit when it is negative and otherwise clearing the
                    ' block.
                    If ai.game.HandyFunctionsObj.GetLowestAp(t, False) < 10 Then
                        If ai.game.Data.UnitObj(t).FreeCombatX < 0 Then
                            result = True
                        Else
                            result = False
                        End If
                    End If
                    ' front2mode also blocks units that already moved or attacked, and units
                    ' within 4 hexes of the enemy unless they just arrived from reserve.
                    If front2mode = True Then
                        If ai.game.Data.UnitObj(t).DidMove Or ai.game.Data.UnitObj(t).DidAttack Then
                            result = True
                        End If
                        If enemyDistance.Value(GetMatrixX(ai.game.Data.UnitObj(t).X), ai.game.Data.UnitObj(t).Y - Top) <= 4 And ai.game.Data.UnitObj(t).TempJustArrivedFromReserve = False Then
                            result = True
                        End If
                    End If
                    ' A blocked unit gets 9999 in every cost cell and onmap False in every
                    ' came-from cell. 9999 is the same value the attack pass below treats as
                    ' unreachable.
                    If result = True Then

                        For g = 0 To Width
                            For H = 0 To Height
                                MoveCostMove(f).Value(g, H) = 9999
                                MoveFromMove(f).Value(g, H).onmap = False
                                For m = 0 To 5
                                    MoveCostAttack(f, m).Value(g, H) = 9999
                                    MoveFromAttack(f, m).Value(g, H).onmap = False
                                Next
                            Next
                        Next
                    Else
                        ' x and y now hold the unit's map position, the start hex passed to both
                        ' predictions.
                        x = ai.game.Data.UnitObj(t).X
                        y = ai.game.Data.UnitObj(t).Y
                        temp = 0

                        ' temp ends as 1 for any extraAP of zero or more and 0 for front types 4
                        ' and 5. Front types 8 and 9 run the prediction regardless, so types 4 and
                        ' 5 take the RedimTempValue branch.
                        If extraAP = 0 Then temp = 1
                        If extraAP > 0 Then
                            temp = 1
                        End If
                        If front.FrontType = 5 Or front.FrontType = 4 Then temp = 0
                        If temp = 1 Or (front.FrontType = 8 Or front.FrontType = 9) Then
                            If ai.game.HandyFunctionsObj.HasUnitAirSF(t, False, False, False) = True And (front.FrontType = 5 Or front.FrontType = 4) Then
                                ai.game.HandyFunctionsObj.MakeMovePrediction(t, x, y, 0, True, False, False, False, False, extraAP, False, True, False, False, False, False, False, -1, False, False, Nothing)
                            Else
                                ' This first prediction passes True in the ninth and sixteenth
                                ' arguments, unlike the move prediction further down. Its
                                ' TempAttack, TempValue and TempCameFrom buffers feed the attack
                                ' grids.
                                ai.game.HandyFunctionsObj.MakeMovePrediction3(t, x, y, 0, True, False, False, False, True, extraAP, True, True, False, False, False, True, False, -1, 0, Nothing, 9999, ai.CustomCalls, Me)
                            End If
                            t = t
                        Else
                            ' Without a prediction, the temp buffers are reset through
                            ' RedimTempValue with 9999, and the attack pass reads those buffers
                            ' instead.
                            ai.game.HandyFunctionsObj.RedimTempValue(9999, Nothing)
                        End If

                        ' Walks every window cell, 0 to Width and 0 to Height inclusive, and each
                        ' of six directions. GetRealX(g) and Top + H turn the cell back into map
                        ' coordinates for reading the temp buffers.
                        For g = 0 To Width
                            For H = 0 To Height

                                For n = 0 To 5
                                    l = 0

                                    ' TempAttack(0) holds a flag per map hex and direction n. Only
                                    ' flagged combinations get a real cost; all others get 9999.
                                    If IsNothing(ai.game.EditObj.TempAttack(0)) = False Then
                                        If ai.game.EditObj.TempAttack(0).Value(GetRealX(g), Top + H, n) = True Then l = 1
                                    End If
                                    If l = 1 Then

                                        m = n + 3
                                        If m > 5 Then m = m - 6

                                        ' Starts from the predicted cost and came-from hex of the
                                        ' target hex itself; both may be corrected below.
                                        MoveCostAttack(f, n).Value(g, H) = ai.game.EditObj.TempValue(0).Value(GetRealX(g), Top + H)
                                        MoveFromAttack(f, n).Value(g, H) = ai.game.EditObj.TempCameFrom(0).Value(GetRealX(g), Top + H)
                                        If MoveFromAttack(f, n).Value(g, H).onmap = True Then
                                            ' The came-from hex must lie inside the window before
                                            ' Owner can be read at its window position.
                                            If GetMatrixX(MoveFromAttack(f, n).Value(g, H).x) <= Width And MoveFromAttack(f, n).Value(g, H).y - Top <= Height Then
                                                If MoveFromAttack(f, n).Value(g, H).y - Top >= 0 And GetMatrixX(MoveFromAttack(f, n).Value(g, H).x) >= 0 Then
                                                    ' When the Owner value at the came-from hex is not
                                                    ' 1, or the target hex has regime -1, the approach
                                                    ' is rebuilt through the neighbour in direction n
                                                    ' instead.
                                                    If Owner.Value(GetMatrixX(MoveFromAttack(f, n).Value(g, H).x), MoveFromAttack(f, n).Value(g, H).y - Top) <> 1 Or ai.map.HexObj(GetRealX(g), H + Top).Regime = -1 Then
                                                        l = l
                                                        a = 9999

                                                        If GetRealX(g) = 15 And H + Top = 3 Then
                                                            g = g
                                                        End If
                                                        If ai.game.EditObj.TempAttack(0).Value(GetRealX(g), Top + H, n) = True Then
                                                            ' HexNeighbour takes directions 1 to 6, hence n + 1
                                                            ' for the 0-based loop index. a stays 9999 unless
                                                            ' the neighbour is on the map and inside the window.
                                                            testcoord = ai.game.HandyFunctionsObj.HexNeighbour(GetRealX(g), Top + H, 0, n + 1)
                                                            If testcoord.onmap = True Then
                                                                If GetMatrixX(testcoord.x) <= Width And testcoord.y - Top <= Height Then
                                                                    If GetMatrixX(testcoord.x) >= 0 And testcoord.y - Top >= 0 And GetMatrixX(testcoord.x) <= Width And testcoord.y - Top <= Height Then
                                                                        a = ai.game.EditObj.TempValue(0).Value(testcoord.x, testcoord.y)
                                                                        sx = testcoord.x
                                                                        sy = testcoord.y

                                                                    End If
                                                                End If
                                                            End If
                                                        End If

                                                        ' Worked example: if the neighbour costs 12 AP to
                                                        ' reach and MoveApCostPreview prices the step from
                                                        ' it into the target at 6, the attack cell gets 18
                                                        ' and its came-from points at the neighbour. sx and
                                                        ' sy are still map coordinates at this point.
                                                        If a < 9999 Then
                                                            MoveFromAttack(f, n).Value(g, H).onmap = True
                                                            MoveFromAttack(f, n).Value(g, H).x = sx
                                                            MoveFromAttack(f, n).Value(g, H).y = sy
                                                            MoveCostAttack(f, n).Value(g, H) = ai.game.EditObj.TempValue(0).Value(sx, sy) + ai.game.HandyFunctionsObj.MoveApCostPreview(t, sx, sy, sx, sy, 0, GetRealX(g), H + Top, 0, True, False, False, False, False, False, False, False, -1, 0, 0, False, 0, -1, False, 0).x
                                                        Else
                                                            ' An unreachable neighbour makes the attack from
                                                            ' this direction unavailable.
                                                            MoveCostAttack(f, n).Value(g, H) = 9999
                                                            MoveFromAttack(f, n).Value(g, H).onmap = False
                                                        End If
                                                    End If

                                                    ' The came-from position is converted from map to
                                                    ' window coordinates, and anything landing at a
                                                    ' negative index lies outside the window and is
                                                    ' marked off the map.
                                                    MoveFromAttack(f, n).Value(g, H).x = GetMatrixX(MoveFromAttack(f, n).Value(g, H).x)
                                                    MoveFromAttack(f, n).Value(g, H).y = MoveFromAttack(f, n).Value(g, H).y - Top
                                                    If DrawMod.TGame.HandyFunctionsObj.Distance(MoveFromAttack(f, n).Value(g, H).x, MoveFromAttack(f, n).Value(g, H).y, 0, g, H, 0, 9999) > 1 Then
                                                        g = g
                                                    End If
                                                    If MoveFromAttack(f, n).Value(g, H).x < 0 Or MoveFromAttack(f, n).Value(g, H).y < 0 Then
                                                        MoveFromAttack(f, n).Value(g, H).onmap = False

                                                    End If


                                                End If
                                            End If
                                        Else
                                            ' With no came-from hex on the map, this direction is
                                            ' unreachable.
                                            MoveCostAttack(f, n).Value(g, H) = 9999
                                        End If
                                    Else
                                        MoveCostAttack(f, n).Value(g, H) = 9999
                                    End If
                                Next
                            Next
                        Next

                        'update the ap matrixes
                        If ai.game.HandyFunctionsObj.HasUnitAirSF(t, False, False, False) = True And (front.FrontType = 5 Or front.FrontType = 4) Then
                            ai.game.HandyFunctionsObj.MakeMovePrediction(t, x, y, 0, True, False, False, False, False, extraAP, False, True, False, False, False, False, False, -1, False, False, Nothing)
                        Else
                            ' This second prediction runs only after all attack grids are copied,
                            ' and it overwrites the shared temp buffers. Swapping the order would
                            ' fill the attack grids with move results. It also runs whatever temp
                            ' was.
                            ai.game.HandyFunctionsObj.MakeMovePrediction3(t, x, y, 0, True, False, False, False, False, extraAP, True, True, False, False, False, False, False, -1, 0, Nothing, 9999, ai.CustomCalls, Me)
                        End If

                        For g = 0 To Width
                            For H = 0 To Height

                                ' Move grids take the predicted cost and came-from hex per cell,
                                ' with came-from converted into window coordinates the same way as
                                ' for attacks.
                                MoveCostMove(f).Value(g, H) = ai.game.EditObj.TempValue(0).Value(GetRealX(g), Top + H)
                                MoveFromMove(f).Value(g, H) = ai.game.EditObj.TempCameFrom(0).Value(GetRealX(g), Top + H)
                                If MoveFromMove(f).Value(g, H).onmap = True Then
                                    MoveFromMove(f).Value(g, H).x = GetMatrixX(MoveFromMove(f).Value(g, H).x)
                                    MoveFromMove(f).Value(g, H).y = MoveFromMove(f).Value(g, H).y - Top
                                    If MoveFromMove(f).Value(g, H).x < 0 Or MoveFromMove(f).Value(g, H).y < 0 Then
                                        MoveFromMove(f).Value(g, H).onmap = False

                                    End If
                                End If

                            Next
                        Next
                    End If

                End If
            End If
        Next

        ' Artillery follows the same pattern with its own id list and grids, but decides
        ' separately whether to build attack grids and move grids.
        For f = 0 To front.artUnits.counter
            t = DrawMod.TGame.HandyFunctionsObj.GetUnitByAIid(front.artUnits.AIid(f))
            MoveCostArtMoveId(f) = ai.game.Data.UnitObj(t).AIid
            result = False 'AI Speedup
            If IsNothing(cacheNoMove) = False Then
                ' Same cache validity rule as above. If the regular-unit loop already discarded
                ' the cache, this branch is skipped.
                If cacheNoMove.Width = Width And cacheNoMove.Height = Height And cacheNoMove.Left = Left And cacheNoMove.Top = Top Then

                ElseIf IsNothing(cacheNoMove) = False Then
                    cacheNoMove = Nothing

                End If
                If IsNothing(cacheNoMove) = False Then
                    ' Cache entries are matched through the artillery id list, which is kept apart
                    ' from the regular unit ids.
                    For o = 0 To cacheNoMove.MoveCostArtMoveId.GetUpperBound(0)
                        If cacheNoMove.MoveCostArtMoveId(o) = MoveCostArtMoveId(f) Then
                            MoveCostArtMove(f) = cacheNoMove.MoveCostArtMove(o).Clone()
                            MoveFromArtMove(f) = cacheNoMove.MoveFromArtMove(o).Clone()
                            For n = 0 To 5
                                MoveCostArtAttack(f, n) = cacheNoMove.MoveCostArtAttack(o, n).Clone()
                                MoveFromArtAttack(f, n) = cacheNoMove.MoveFromArtAttack(o, n).Clone()
                            Next
                            result = True
                        End If
                    Next
                End If
            End If
            If result = False Then
                MoveCostArtMove(f) = New AIMatrix(ai, Width, Height, Top, Left)
                MoveFromArtMove(f) = New AICoordinateMatrix(ai, Width, Height, Top, Left)
                For m = 0 To 5
                    MoveCostArtAttack(f, m) = New AIMatrix(ai, Width, Height, Top, Left)
                    MoveFromArtAttack(f, m) = New AICoordinateMatrix(ai, Width, Height, Top, Left)
                Next
                ' This section reads UnitObj(t) directly, so each artillery AI id must still
                ' resolve to a unit; the pruning at the top of the method arranges that.
                ai.game.Data.UnitObj(t).LastAP = -1
                result = False
                If ai.game.Data.UnitObj(t).Regime <> ai.game.Data.Turn Then
                    result = True
                End If
                ' Attack grids are blocked for off-turn units, units that cannot move, and units
                ' with any artillery range above 0. The low-AP FreeCombatX override then applies
                ' last, as for regular units.
                If ai.game.HandyFunctionsObj.CanUnitMove(t, False) = False Then
                    result = True
                End If
                If ai.game.HandyFunctionsObj.GetMaxArtRange(t, 0) > 0 Then

                    result = True
                End If
                If ai.game.HandyFunctionsObj.GetLowestAp(t, False) < 10 Then
                    If ai.game.Data.UnitObj(t).FreeCombatX < 0 Then
                        result = True
                    Else
                        result = False
                    End If
                End If
                If result = True Then

                    ' Only the six attack grids are blanked here; the move grid is decided
                    ' separately below.
                    For g = 0 To Width
                        For H = 0 To Height
                            For m = 0 To 5
                                MoveCostArtAttack(f, m).Value(g, H) = 9999
                                MoveFromArtAttack(f, m).Value(g, H).onmap = False
                            Next
                        Next
                    Next
                Else
                    x = ai.game.Data.UnitObj(t).X
                    y = ai.game.Data.UnitObj(t).Y
                    temp = 0
                    ' With a positive extraAP, no prediction runs for artillery already standing
                    ' on a hex of this front, or of its target front when TargetFrontID is above
                    ' 0, unless the front type is 8 or 9.
                    If extraAP = 0 Then temp = 1
                    If extraAP > 0 Then
                        temp = 1
                        If ai.frontMatrix.Value(x, y) = front.FrontID Then temp = 0
                        If front.TargetFrontID > 0 AndAlso ai.frontMatrix.Value(x, y) = front.TargetFrontID Then temp = 0
                    End If

                    'update the ap matrixes
                    If temp = 1 Or (front.FrontType = 8 Or front.FrontType = 9) Then
                        ' This call passes Nothing where the regular-unit predictions pass
                        ' ai.CustomCalls.
                        ai.game.HandyFunctionsObj.MakeMovePrediction3(t, x, y, 0, True, False, False, False, True, extraAP, True, True, False, False, False, True, False, -1, 0, Nothing, 9999, Nothing, Me)
                    Else
                        ai.game.HandyFunctionsObj.RedimTempValue(9999, Nothing)
                    End If

                    For g = 0 To Width
                        For H = 0 To Height
                            For n = 0 To 5
                                l = 0
                                If t = 82 And GetRealX(g) = 22 And H + Top = 8 Then
                                    l = l
                                End If

                                If IsNothing(ai.game.EditObj.TempAttack(0)) = False Then
                                    If ai.game.EditObj.TempAttack(0).Value(GetRealX(g), Top + H, n) = True Then l = 1
                                End If
                                If l = 1 Then

                                    m = n + 3
                                    If m > 5 Then m = m - 6

                                    ' Same copy-then-correct steps as for regular units: take the
                                    ' target's own cost and came-from, then possibly rebuild
                                    ' through the neighbour.
                                    MoveCostArtAttack(f, n).Value(g, H) = ai.game.EditObj.TempValue(0).Value(GetRealX(g), Top + H)
                                    MoveFromArtAttack(f, n).Value(g, H) = ai.game.EditObj.TempCameFrom(0).Value(GetRealX(g), Top + H)
                                    If MoveFromArtAttack(f, n).Value(g, H).onmap = True Then
                                        If GetMatrixX(MoveFromArtAttack(f, n).Value(g, H).x) <= Width And MoveFromArtAttack(f, n).Value(g, H).y - Top <= Height Then
                                            If MoveFromArtAttack(f, n).Value(g, H).y - Top >= 0 And GetMatrixX(MoveFromArtAttack(f, n).Value(g, H).x) >= 0 Then
                                                ' Here the neighbour rebuild happens when Owner at
                                                ' the came-from hex equals 1 or the target's regime
                                                ' is -1, the reverse of the Owner test in the
                                                ' regular-unit loop.
                                                If Owner.Value(GetMatrixX(MoveFromArtAttack(f, n).Value(g, H).x), MoveFromArtAttack(f, n).Value(g, H).y - Top) = 1 Or ai.map.HexObj(GetRealX(g), H + Top).Regime = -1 Then
                                                    l = l
                                                    a = 9999
                                                    If ai.game.EditObj.TempAttack(0).Value(GetRealX(g), Top + H, n) = True Then
                                                        testcoord = ai.game.HandyFunctionsObj.HexNeighbour(GetRealX(g), Top + H, 0, n + 1)
                                                        If testcoord.onmap = True Then
                                                            ' The neighbour must lie inside the window on both
                                                            ' axes before its cost is read.
                                                            If GetMatrixX(testcoord.x) >= 0 And testcoord.y - Top >= 0 And GetMatrixX(testcoord.x) <= Width And testcoord.y - Top <= Height Then
                                                                a = ai.game.EditObj.TempValue(0).Value(testcoord.x, testcoord.y)
                                                                sx = testcoord.x
                                                                sy = testcoord.y
                                                            End If
                                                        End If
                                                    End If

                                                    If a < 9999 Then
                                                        MoveFromArtAttack(f, n).Value(g, H).onmap = True
                                                        MoveFromArtAttack(f, n).Value(g, H).x = sx
                                                        MoveFromArtAttack(f, n).Value(g, H).y = sy
                                                        ' Cost is the neighbour's cost plus the previewed
                                                        ' step into the target, as for regular units.
                                                        MoveCostArtAttack(f, n).Value(g, H) = ai.game.EditObj.TempValue(0).Value(sx, sy) + ai.game.HandyFunctionsObj.MoveApCostPreview(t, sx, sy, sx, sy, 0, GetRealX(g), H + Top, 0, True, False, False, False, False, False, False, False, -1, 0, 0, False, 0, -1, False, 0).x
                                                    Else
                                                        MoveCostArtAttack(f, n).Value(g, H) = 9999
                                                        MoveFromArtAttack(f, n).Value(g, H).onmap = False
                                                    End If
                                                End If


                                                ' Converted to window coordinates; a negative index
                                                ' marks the came-from hex as off the map.
                                                MoveFromArtAttack(f, n).Value(g, H).x = GetMatrixX(MoveFromArtAttack(f, n).Value(g, H).x)
                                                MoveFromArtAttack(f, n).Value(g, H).y = MoveFromArtAttack(f, n).Value(g, H).y - Top
                                                If DrawMod.TGame.HandyFunctionsObj.Distance(MoveFromArtAttack(f, n).Value(g, H).x, MoveFromArtAttack(f, n).Value(g, H).y, 0, g, H, 0, 9999) > 1 Then
                                                    g = g
                                                End If
                                                If MoveFromArtAttack(f, n).Value(g, H).x < 0 Or MoveFromArtAttack(f, n).Value(g, H).y < 0 Then
                                                    MoveFromArtAttack(f, n).Value(g, H).onmap = False
                                                End If
                                            End If
                                        End If
                                    Else
                                        MoveCostArtAttack(f, n).Value(g, H) = 9999
                                    End If
                                Else

                                    MoveCostArtAttack(f, n).Value(g, H) = 9999
                                End If
                            Next
                        Next
                    Next
                End If

                ' For move grids, the unit is looked up afresh and a stricter set of blocks
                ' applies: at least 20 AP are needed and, when extraAP is positive, no move or
                ' attack may have been made yet.
                t = ai.game.HandyFunctionsObj.GetUnitByAIid(front.artUnits.AIid(f))
                If t > -1 Then
                    result = False
                    If ai.game.Data.UnitObj(t).Regime <> ai.game.Data.Turn Then
                        result = True
                    End If
                    If ai.game.HandyFunctionsObj.CanUnitMove(t, False) = False Then
                        result = True
                    End If
                    If ai.game.HandyFunctionsObj.GetLowestAp(t, False) < 20 Then
                        result = True
                    End If
                    If ai.game.Data.UnitObj(t).DidAttack = True And extraAP > 0 Then
                        result = True
                    End If
                    If ai.game.Data.UnitObj(t).DidMove = True And extraAP > 0 Then
                        result = True
                    End If
                    If result = True Then
                        For g = 0 To Width
                            For H = 0 To Height

                                MoveCostArtMove(f).Value(g, H) = 9999
                                MoveFromArtMove(f).Value(g, H).onmap = False

                            Next
                        Next
                    Else
                        x = ai.game.Data.UnitObj(t).X
                        y = ai.game.Data.UnitObj(t).Y
                        ' Same on-front rule as for the attack grids, but front types 8 and 9 get
                        ' no exception here.
                        If extraAP = 0 Then temp = 1
                        If extraAP > 0 Then
                            temp = 1
                            If ai.frontMatrix.Value(x, y) = front.FrontID Then temp = 0
                            If front.TargetFrontID > 0 AndAlso ai.frontMatrix.Value(x, y) = front.TargetFrontID Then temp = 0
                        End If
                        'update the ap matrixes
                        If temp = 1 Then
                            ' Ninth argument False, matching the regular-unit move prediction; its
                            ' buffers are copied straight into the move grids below.
                            ai.game.HandyFunctionsObj.MakeMovePrediction3(t, x, y, 0, True, False, False, False, False, extraAP, True, True, False, False, False, False, False, -1, 0, Nothing, 9999, Nothing, Me)
                            x = x
                        Else
                            ai.game.HandyFunctionsObj.RedimTempValue(9999, Nothing)
                        End If
                        For g = 0 To Width
                            For H = 0 To Height

                                ' A blocked prediction leaves the RedimTempValue buffers, so cells
                                ' get whatever that reset holds rather than a computed path.
                                MoveCostArtMove(f).Value(g, H) = ai.game.EditObj.TempValue(0).Value(GetRealX(g), Top + H)
                                MoveFromArtMove(f).Value(g, H) = ai.game.EditObj.TempCameFrom(0).Value(GetRealX(g), Top + H)
                                If MoveFromArtMove(f).Value(g, H).onmap = True Then
                                    MoveFromArtMove(f).Value(g, H).x = GetMatrixX(MoveFromArtMove(f).Value(g, H).x)
                                    MoveFromArtMove(f).Value(g, H).y = MoveFromArtMove(f).Value(g, H).y - Top
                                    If MoveFromArtMove(f).Value(g, H).x < 0 Or MoveFromArtMove(f).Value(g, H).y < 0 Then
                                        MoveFromArtMove(f).Value(g, H).onmap = False
                                    End If
                                End If

                            Next
                        Next
                    End If
                End If
            End If
        Next

        ' Org units get only a move grid and are always recalculated without the cache. When their
        ' AI id no longer resolves, they are skipped and keep the freshly made grids as built.
        For f = 0 To front.orgUnits.counter

            MoveCostOrgMove(f) = New AIMatrix(ai, Width, Height, Top, Left)
            MoveFromOrgMove(f) = New AICoordinateMatrix(ai, Width, Height, Top, Left)
            t = ai.game.HandyFunctionsObj.GetUnitByAIid(front.orgUnits.AIid(f))

            If t > -1 Then
                ' Blocking rules match the artillery move section: the unit is off-turn, unable to
                ' move, under 20 AP, or has already moved or attacked while extraAP is positive.
                result = False
                If ai.game.Data.UnitObj(t).Regime <> ai.game.Data.Turn Then
                    result = True
                End If
                If ai.game.HandyFunctionsObj.CanUnitMove(t, False) = False Then
                    result = True
                End If
                If ai.game.HandyFunctionsObj.GetLowestAp(t, False) < 20 Then
                    result = True
                End If
                If ai.game.Data.UnitObj(t).DidAttack = True And extraAP > 0 Then
                    result = True
                End If
                If ai.game.Data.UnitObj(t).DidMove = True And extraAP > 0 Then
                    result = True
                End If
                If result = True Then
                    For g = 0 To Width
                        For H = 0 To Height

                            MoveCostOrgMove(f).Value(g, H) = 9999
                            MoveFromOrgMove(f).Value(g, H).onmap = False


                        Next
                    Next
                Else
                    x = ai.game.Data.UnitObj(t).X
                    y = ai.game.Data.UnitObj(t).Y
                    ' Prediction is skipped for units on a hex of this front or its target front
                    ' when extraAP is positive; the copy loop then reads the reset buffers.
                    If extraAP = 0 Then temp = 1
                    If extraAP > 0 Then
                        temp = 1
                        If ai.frontMatrix.Value(x, y) = front.FrontID Then temp = 0
                        If front.TargetFrontID > 0 AndAlso ai.frontMatrix.Value(x, y) = front.TargetFrontID Then temp = 0
                    End If
                    'update the ap matrixes
                    If temp = 1 Then
                        ai.game.HandyFunctionsObj.MakeMovePrediction3(t, x, y, 0, True, False, False, False, False, extraAP, True, True, False, False, False, False, False, -1, 0, Nothing, 9999, Nothing, Me)
                    Else
                        ai.game.HandyFunctionsObj.RedimTempValue(9999, Nothing)
                    End If
                    For g = 0 To Width
                        For H = 0 To Height

                            ' Cost and came-from are copied per window cell, and came-from is
                            ' converted to window coordinates. Negative results are marked off the
                            ' map.
                            MoveCostOrgMove(f).Value(g, H) = ai.game.EditObj.TempValue(0).Value(GetRealX(g), Top + H)
                            MoveFromOrgMove(f).Value(g, H) = ai.game.EditObj.TempCameFrom(0).Value(GetRealX(g), Top + H)
                            If MoveFromOrgMove(f).Value(g, H).onmap = True Then
                                MoveFromOrgMove(f).Value(g, H).x = GetMatrixX(MoveFromOrgMove(f).Value(g, H).x)
                                MoveFromOrgMove(f).Value(g, H).y = MoveFromOrgMove(f).Value(g, H).y - Top
                                If MoveFromOrgMove(f).Value(g, H).x < 0 Or MoveFromOrgMove(f).Value(g, H).y < 0 Then
                                    MoveFromOrgMove(f).Value(g, H).onmap = False
                                End If
                            End If
                        Next
                    Next
                End If
            End If
        Next
    End Sub

#End Region

End Class
