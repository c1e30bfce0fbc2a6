' Builds the per-front AI move lists: engineers, organisation units, retreating units, a single
' protector and naval units each get their own routine. Every routine replaces MoveList with a
' fresh AIMoveList, so only the last one called in a pass keeps its moves. Each routine scores
' tiles of the theater's local matrix using the per-unit reach tables MoveCostMove/MoveFromMove
' (or the attack variants), which must already be filled for the current front's unit order.
' Matrix x is turned into map x with GetRealX (GetMatrixX goes back), and matrix y plus Top gives
' map y.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Partial Public Class AITheater

    ''' <summary>
    ''' Picks a target tile for each engineer in front.units that has neither moved nor attacked, in
    ''' up to three stages. First it takes the cheapest reachable front tile that HasHexBrokenBridge
    ''' reports and that suits the owning front's stance. Failing that, it scores tiles around
    ''' bridged front hexes. If that still finds nothing, it heads for the front's own coordinates.
    ''' The unit index unr also indexes MoveCostMove, so front.units order must match the order used
    ''' to build those tables.
    ''' </summary>
    Public Sub SetEngineerMove()
        MoveList = New AIMoveList

        Dim unr As Integer
        Dim bestvalue As Integer
        Dim bestx As Integer
        Dim besty As Integer
        Dim bestmatch As Boolean
        Dim movefound As Boolean

        ' unr walks front.units from 0 to counter inclusive, so counter is the last valid index,
        ' not a count.
        For unr = 0 To front.units.counter
            Dim unid As Integer = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(unr))

            ' GetUnitByAIid returns -1 when the AI id no longer maps to a live unit, and such
            ' entries are skipped.
            If unid > -1 Then
                If Not ai.game.Data.UnitObj(unid).DidMove And Not ai.game.Data.UnitObj(unid).DidAttack Then
                    ' ##### SET BEST TILE TO ENGAGE ####
                    bestvalue = 99999
                    ' bestx = -1 marks "nothing chosen"; later stages and the fallback at the end
                    ' of the loop test this sentinel.
                    bestx = -1
                    ' bestmatch is set only by the assist and fallback stages, so it tells the
                    ' move-building code which stage produced the target.
                    bestmatch = False
                    movefound = False
                    Dim x As Integer
                    Dim y As Integer
                    Dim value As Integer
                    Dim match As Boolean
                    For x = 0 To Width
                        For y = 0 To Height
                            ' A costs above 9999 is treated as unreachable. The tile must lie in
                            ' some front area, belong to this front, and have a broken bridge
                            ' according to HasHexBrokenBridge.
                            If MoveCostMove(unr).Value(x, y) <= 9999 AndAlso (FrontArea.Value(x, y) > 0 And front.HasCoord(GetRealX(x), y + Top)) AndAlso ai.game.HandyFunctionsObj.HasHexBrokenBridge(GetRealX(x), Top + y, 0) Then
                                Dim newfront As AIFront = frontList.FindFront(FrontArea.Value(x, y))
                                match = False
                                ' Enemy-held tiles qualify only for a Grind front. Other tiles
                                ' qualify unless the front is in Attack or Support stance.
                                If Owner.Value(x, y) = aiOwner.enemy Then
                                    If newfront.Stance = believeStance.Grind Then
                                        match = True
                                    End If
                                Else
                                    match = True
                                    If newfront.Stance = believeStance.Attack Then match = False
                                    If newfront.Stance = believeStance.Support Then match = False
                                End If
                                If match Then
                                    value = MoveCostMove(unr).Value(x, y)
                                    ' The lowest movement cost wins, so among equally suitable
                                    ' tiles the engineer takes the nearest one.
                                    If value < bestvalue Then
                                        bestvalue = value
                                        bestx = x
                                        besty = y
                                    End If
                                End If
                            End If
                        Next
                    Next
                    ' The assist stage runs only when the first stage found no tile.
                    If bestx = -1 Then
                        Dim assistMatrix As New AIMatrix(ai, Width, Height, Top, Left)
                        bestvalue = -99999
                        bestx = -1
                        For x = 0 To Width
                            For y = 0 To Height
                                ' Seeds value 4 on reachable front tiles that HasHexBridge
                                ' reports, and any positive value after expansion counts as an
                                ' assist tile.
                                If MoveCostMove(unr).Value(x, y) <= 9999 AndAlso front.HasCoord(GetRealX(x), y + Top) AndAlso ai.game.HandyFunctionsObj.HasHexBridge(GetRealX(x), Top + y, 0) AndAlso front.HasCoord(GetRealX(x), Top + y) Then
                                    assistMatrix.Value(x, y) = 4
                                End If
                            Next
                        Next
                        ' Expands the seeds over the matrix. The scoring below multiplies whatever
                        ' value remains by 25.
                        assistMatrix.ExpandAndRemoveValueForAnyRegime(4 + 1, False)
                        For x = 0 To Width
                            For y = 0 To Height
                                ' A tighter reach cutoff (under 999) applies here than in the
                                ' first stage (9999).
                                If MoveCostMove(unr).Value(x, y) < 999 And assistMatrix.Value(x, y) > 0 Then
                                    Dim newfront As AIFront = frontList.FindFront(FrontArea.Value(x, y))
                                    value = 0
                                    ' Score = assist value × 25 − move cost, minus penalties. For
                                    ' example, cost 30 with assist 3 gives 45; at enemyDistance 2
                                    ' under an Attack front it drops to −455, and on a hex whose
                                    ' regime is not the current turn's it drops to −2055.
                                    value -= MoveCostMove(unr).Value(x, y)
                                    value += assistMatrix.Value(x, y) * 25
                                    ' Tiles outside any known front are never chosen here, because
                                    ' FindFront gives Nothing for them.
                                    If IsNothing(newfront) = False Then
                                        ' Attack and Support fronts are penalised twice as hard
                                        ' for being within 4 hexes of the enemy as other stances.
                                        If newfront.Stance = believeStance.Support Or newfront.Stance = believeStance.Attack Then
                                            If enemyDistance.Value(x, y) = 1 Then value -= 800
                                            If enemyDistance.Value(x, y) = 2 Then value -= 500
                                            If enemyDistance.Value(x, y) = 3 Then value -= 250
                                            If enemyDistance.Value(x, y) = 4 Then value -= 100
                                        Else
                                            If enemyDistance.Value(x, y) = 1 Then value -= 400
                                            If enemyDistance.Value(x, y) = 2 Then value -= 200
                                            If enemyDistance.Value(x, y) = 3 Then value -= 100
                                            If enemyDistance.Value(x, y) = 4 Then value -= 50
                                        End If
                                        ' Tiles whose hex regime differs from the turn being
                                        ' played lose 1600, which outweighs any enemy-distance
                                        ' penalty.
                                        If ai.game.HandyFunctionsObj.GetRegime(map.HexObj(GetRealX(x), y + Top).Regime) <> ai.GetGameDataTurn Then
                                            value -= 1600
                                        End If

                                        ' Here the highest score wins, unlike the first stage
                                        ' where the lowest cost wins. bestvalue was reset to
                                        ' −99999 so any scored tile can win.
                                        If value > bestvalue Then
                                            bestvalue = value
                                            bestx = x
                                            bestmatch = True
                                            besty = y
                                        End If

                                    End If
                                End If
                            Next
                        Next
                    End If
                    If bestx > -1 Then
                        ' forceBridge is the first hex side 0–5 of the target that has both a
                        ' river and a road but no bridge, or −1 if none. It is passed on as
                        ' BridgeToo.
                        Dim forceBridge As Integer = -1

                        Dim r As Integer
                        For r = 0 To 5
                            If ai.map.HexObj(GetRealX(bestx), besty + Top).RiverType(r) > -1 And ai.map.HexObj(GetRealX(bestx), besty + Top).RoadType(r) > -1 And ai.map.HexObj(GetRealX(bestx), besty + Top).Bridge(r) = False Then
                                forceBridge = r
                                Exit For
                            End If
                        Next


                        ' The path walk runs only when the target is not the unit's current hex.
                        ' Otherwise the Else branch below handles it.
                        If ai.game.Data.UnitObj(unid).X <> GetRealX(bestx) Or ai.game.Data.UnitObj(unid).Y <> besty + Top Then


                            Dim cord As Coordinate
                            cord.onmap = True
                            cord.x = bestx
                            cord.y = besty
                            Dim counter As Integer = 0
                            ' The walk steps back along MoveFromMove predecessors from the target.
                            ' counter caps it at 99 steps, which also ends it if a step leaves
                            ' cord unchanged.
                            While cord.onmap And cord.x <= Width And cord.y <= Height And counter < 99
                                counter += 1
                                ' While the tile costs more than the unit's lowest AP it cannot be
                                ' reached this turn, so the walk steps back toward the unit.
                                If MoveCostMove(unr).Value(cord.x, cord.y) > ai.game.HandyFunctionsObj.GetLowestAp(unid, False) Then
                                    cord = MoveFromMove(unr).Value(cord.x, cord.y)
                                    movefound = True
                                Else
                                    ' VB's And binds tighter than Or, so this reads: bestmatch And
                                    ' ((enemyDistance 1–2) Or hex not of the current turn's
                                    ' regime). It applies only to assist-stage targets.
                                    If bestmatch And (enemyDistance.Value(cord.x, cord.y) > 0 And enemyDistance.Value(cord.x, cord.y) <= 2 Or ai.game.HandyFunctionsObj.GetRegime(map.HexObj(GetRealX(cord.x), cord.y + Top).Regime) <> ai.GetGameDataTurn) Then
                                        Dim nextx As Coordinate = MoveFromMove(unr).Value(cord.x, cord.y)
                                        If nextx.onmap Then
                                            ' The walk keeps stepping back only while the
                                            ' predecessor's enemyDistance value is lower than the
                                            ' current tile's; otherwise it stops where it is.
                                            If enemyDistance.Value(nextx.x, nextx.y) < enemyDistance.Value(cord.x, cord.y) Then
                                                cord = MoveFromMove(unr).Value(cord.x, cord.y)
                                                movefound = True
                                            Else
                                                Exit While
                                            End If

                                        End If
                                    Else
                                        Exit While
                                    End If
                                End If
                            End While
                            bestx = cord.x
                            besty = cord.y
                            ' An off-map cord means the predecessor chain ran out, and then no
                            ' destination move is added.
                            If cord.onmap Then
                                Dim move As New AIMove
                                move.UnitAIid = ai.game.Data.UnitObj(unid).AIid
                                move.MoveTo.x = GetRealX(bestx)
                                move.MoveTo.y = besty + Top
                                move.MoveTo.onmap = True
                                move.BridgeToo = forceBridge
                                MoveList.AddMove(move)
                            End If
                            ' A move with no MoveTo is added only for first-stage targets where no
                            ' stepping back happened. It carries just the unit id and the bridge
                            ' side.
                            If movefound = False And bestmatch = False Then
                                Dim move As New AIMove
                                move.UnitAIid = ai.game.Data.UnitObj(unid).AIid
                                move.BridgeToo = forceBridge
                                MoveList.AddMove(move)

                            End If

                        Else
                            ' The unit already stands on its target. For a first-stage target, a
                            ' destination-less move still carries the bridge side.
                            If bestmatch = False Then
                                Dim move As New AIMove
                                move.UnitAIid = ai.game.Data.UnitObj(unid).AIid
                                move.BridgeToo = forceBridge
                                MoveList.AddMove(move)
                            End If
                        End If
                    End If

                End If
                ' Fallback for engineers that got no target. bestx is still −1 here, and the unit
                ' must still be free to act.
                If bestx = -1 And Not ai.game.Data.UnitObj(unid).DidMove And Not ai.game.Data.UnitObj(unid).DidAttack Then
                    Dim cityinner As New AIMatrix(ai, Width, Height, Top, Left)
                    ' Every tile starts at 9999 and the front's own coordinates at 0, so after the
                    ' expansion smaller values mean closer to the front along friendly movement.
                    cityinner.SetAllValuesTo(9999)
                    Dim x As Integer
                    Dim y As Integer
                    For x = 0 To front.coordCount
                        ' front.Coords holds map coordinates, so they are converted back to matrix
                        ' indices before being seeded.
                        cityinner.Value(GetMatrixX(front.Coords(x).x), front.Coords(x).y - Top) = 0
                    Next
                    bestvalue = 9999
                    cityinner.ExpandAsSimplifiedSupplyRouteMatrix(ai.VAR_SUPPLY_FRIENDLY_MOVETYPE, Owner, 1, True, True, True, 0, False, 1.0F, 0, Nothing, -1, -1, -1, -1)
                    For x = 0 To Width
                        For y = 0 To Height
                            ' Only tiles reachable this turn within the unit's lowest AP are
                            ' considered, and the smallest expanded value wins.
                            If MoveCostMove(unr).Value(x, y) <= ai.game.HandyFunctionsObj.GetLowestAp(unid, False) Then
                                If cityinner.Value(x, y) < bestvalue Then
                                    bestvalue = cityinner.Value(x, y)
                                    bestx = x
                                    bestmatch = True
                                    besty = y
                                End If
                            End If
                        Next
                    Next
                    If bestx > -1 Then
                        Dim move As New AIMove
                        move.UnitAIid = ai.game.Data.UnitObj(unid).AIid
                        move.MoveTo.x = GetRealX(bestx)
                        move.MoveTo.y = besty + Top
                        move.MoveTo.onmap = True
                        MoveList.AddMove(move)
                    End If
                End If
            End If
        Next
    End Sub


    ''' <summary>
    ''' For each organisation unit that is still free to act, picks the tile reachable within its
    ''' lowest AP with the best score. Tiles near the enemy are penalised and hexes with a location
    ''' or victory points get a bonus. k indexes both front.orgUnits and MoveCostOrgMove, which must
    ''' be built in the same order.
    ''' </summary>
    Public Sub SetOrgMove()
        MoveList = New AIMoveList
        Dim x As Integer
        Dim y As Integer
        Dim k As Integer
        Dim bestvalue As Integer
        Dim bestx As Integer
        Dim besty As Integer

        For k = 0 To front.orgUnits.counter
            Dim unid As Integer = ai.game.HandyFunctionsObj.GetUnitByAIid(front.orgUnits.AIid(k))
            If unid > -1 Then
                If Not ai.game.Data.UnitObj(unid).DidMove And Not ai.game.Data.UnitObj(unid).DidAttack Then

                    ' The start value of −9999 is below any possible score (the minimum is −270),
                    ' so the first reachable tile always sets bestx.
                    bestvalue = -9999
                    bestx = -1

                    For x = 0 To Width
                        For y = 0 To Height
                            If MoveCostOrgMove(k).Value(x, y) <= ai.game.HandyFunctionsObj.GetLowestAp(unid, False) Then
                                Dim value As Integer = 0
                                ' The enemy penalty is 30 × (10 − distance) for distances 1–10:
                                ' −270 at distance 1 and −0 at distance 10. A distance of 0 or
                                ' more than 10 carries no penalty.
                                If enemyDistance.Value(x, y) >= 1 And enemyDistance.Value(x, y) <= 10 Then value -= 30 * (10 - enemyDistance.Value(x, y))
                                ' A hex with a location (Location > −1) or any VP gains 50, enough
                                ' to outweigh the penalty at distances 9 down to 8.
                                If ai.map.HexObj(GetRealX(x), y + Top).Location > -1 Or ai.map.HexObj(GetRealX(x), y + Top).VP > 0 Then value += 50

                                If value > bestvalue Then
                                    bestvalue = value
                                    bestx = x
                                    besty = y
                                End If
                            End If
                        Next
                    Next
                    If bestx > -1 Then
                        ' No move is added when the best tile is the unit's own hex, so a unit
                        ' already on its best tile stays put.
                        If ai.game.Data.UnitObj(unid).X <> GetRealX(bestx) Or ai.game.Data.UnitObj(unid).Y <> besty + Top Then
                            Dim cord As Coordinate
                            cord.onmap = True
                            cord.x = bestx
                            cord.y = besty
                            If cord.onmap Then
                                Dim move As New AIMove
                                move.UnitAIid = ai.game.Data.UnitObj(unid).AIid
                                move.MoveTo.x = GetRealX(bestx)
                                move.MoveTo.y = besty + Top
                                move.MoveTo.onmap = True
                                MoveList.AddMove(move)
                            End If
                        End If
                    End If
                End If
            End If
        Next

    End Sub

    Public Sub SetEscapeAttack()

    End Sub
    ''' <summary>
    ''' Scores where each non-protector unit in front.units should fall back to. Each unit's current
    ''' hex is scored first as the bar to beat, so a unit moves only if some reachable tile scores
    ''' strictly higher. Scores combine bottleneck values, friendly supply distance and a stacking
    ''' penalty. The cords array carries planned arrivals and departures between units within this
    ''' call, so later units see crowding caused by earlier choices.
    ''' </summary>
    Public Sub SetEscapeMove()
        MoveList = New AIMoveList
        Dim x As Integer
        Dim y As Integer
        Dim k As Integer
        Dim bestvalue As Integer
        Dim bestx As Integer
        Dim besty As Integer

        ' cords is indexed by matrix x and y and starts at zero. It is discarded when the call
        ' ends.
        Dim cords(Width, Height) As Integer

        For k = 0 To front.units.counter
            Dim unid As Integer = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(k))
            If unid > -1 Then
                ' Units flagged TempProtector are left where they are.
                If ai.game.Data.UnitObj(unid).TempProtector = False Then

                    Dim px As Integer = GetMatrixX(ai.game.Data.UnitObj(unid).X)
                    Dim py As Integer = ai.game.Data.UnitObj(unid).Y - Top

                    ' The base score is 3 × the highest of the three bottleneck matrices at the
                    ' unit's own hex.
                    bestvalue = Math.Max(FriendlyBottleneck.Value(px, py), Math.Max(FriendlyBottleneckIdeal.Value(px, py), FriendlyBottleneckIdealOwnFrontOnly.Value(px, py))) * 3
                    ' Staying inside the maximum supply range adds 100 plus the remaining range,
                    ' so a hex 5 short of the limit gains 105.
                    If ai.friendlySupplyMatrix.Value(GetRealX(px), py + Top) <= ai.VAR_SUPPLY_MAXIMUM_RANGE Then

                        bestvalue += 100
                        bestvalue += ai.VAR_SUPPLY_MAXIMUM_RANGE - ai.friendlySupplyMatrix.Value(GetRealX(px), py + Top)
                    End If
                    ' The stack size counts units already on the hex, planned net arrivals, and
                    ' this unit. A hex with UnitCounter −1 (no units) and nothing planned gives 0.
                    Dim newCount As Integer = ai.map.HexObj(GetRealX(px), py + Top).UnitCounter
                    newCount += cords(px, py)
                    newCount += 1

                    ' The crowding multipliers are 0.85 above 3, 0.7 above 6, 0.5 above 9 and 0.3
                    ' above 12. Assigning the Double back to Integer rounds it, so 150 × 0.85
                    ' becomes 128.
                    If newCount > 12 Then
                        bestvalue = bestvalue * 0.3
                    ElseIf newCount > 9 Then
                        bestvalue = bestvalue * 0.5
                    ElseIf newCount > 6 Then
                        bestvalue = bestvalue * 0.7
                    ElseIf newCount > 3 Then
                        bestvalue = bestvalue * 0.85
                    End If

                    bestx = -1

                    For x = 0 To Width
                        For y = 0 To Height
                            ' Candidates may cost up to 100 more than the unit's lowest AP, which
                            ' allows tiles slightly beyond one turn's reach.
                            If MoveCostMove(k).Value(x, y) <= ai.game.HandyFunctionsObj.GetLowestAp(unid, False) + 100 Then
                                Dim hasOwnStackOnTile As Boolean = False
                                Dim tilePos As New Coordinate
                                tilePos.onmap = True
                                tilePos.x = x
                                tilePos.y = y
                                ' The predecessor chain from the candidate back toward the unit is
                                ' walked until MoveFromMove returns an off-map coordinate.
                                While tilePos.onmap And tilePos.x <= Width And tilePos.y <= Height
                                    ' If any tile on the path is enemy-owned and its hex holds
                                    ' units, the candidate is rejected.
                                    If Owner.Value(tilePos.x, tilePos.y) = aiOwner.enemy Then
                                        If ai.game.Data.MapObj(0).HexObj(GetRealX(tilePos.x), tilePos.y + Top).UnitCounter > -1 Then
                                            hasOwnStackOnTile = True
                                        End If
                                    End If
                                    tilePos = MoveFromMove(k).Value(tilePos.x, tilePos.y)
                                End While
                                If hasOwnStackOnTile = False Then
                                    ' Candidates use banded supply bonuses instead of the
                                    ' baseline's 100 + remaining range, so most in-range tiles
                                    ' outscore staying put.
                                    Dim value As Integer = Math.Max(FriendlyBottleneck.Value(x, y), Math.Max(FriendlyBottleneckIdeal.Value(x, y), FriendlyBottleneckIdealOwnFrontOnly.Value(x, y))) * 3
                                    ' The bands are checked from the tightest range outward. For
                                    ' example, a tile within the 75% range gets +700 and skips all
                                    ' the other bands.
                                    If ai.friendlySupplyMatrix.Value(GetRealX(x), y + Top) <= ai.VAR_SUPPLY_75PERCENT_RANGE Then
                                        value += 700
                                    ElseIf ai.friendlySupplyMatrix.Value(GetRealX(x), y + Top) <= ai.VAR_SUPPLY_50PERCENT_RANGE Then
                                        value += 450
                                    ElseIf ai.friendlySupplyMatrix.Value(GetRealX(x), y + Top) <= ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                        value += 250
                                        value += ai.VAR_SUPPLY_MAXIMUM_RANGE - ai.friendlySupplyMatrix.Value(GetRealX(x), y + Top)
                                    ElseIf ai.friendlySupplyMatrix.Value(GetRealX(x), y + Top) <= 998 Then
                                        value += 150
                                        ' Beyond the maximum range, Min(0, …) can only lower the
                                        ' score, by how far the tile lies past the limit. Tiles
                                        ' above 998 get no supply bonus at all.
                                        value += System.Math.Min(0, ai.VAR_SUPPLY_MAXIMUM_RANGE - ai.friendlySupplyMatrix.Value(GetRealX(x), y + Top))
                                    End If
                                    ' The crowding calculation is the same as for the unit's own
                                    ' hex, so the baseline and the candidates are penalised alike.
                                    Dim newCount2 As Integer = ai.map.HexObj(GetRealX(x), y + Top).UnitCounter
                                    newCount2 += cords(x, y)
                                    newCount2 += 1

                                    If newCount2 > 12 Then
                                        value = value * 0.3
                                    ElseIf newCount2 > 9 Then
                                        value = value * 0.5
                                    ElseIf newCount2 > 6 Then
                                        value = value * 0.7
                                    ElseIf newCount2 > 3 Then
                                        value = value * 0.85
                                    End If

                                    If value > bestvalue Then
                                        bestvalue = value
                                        bestx = x
                                        besty = y
                                    End If
                                End If

                            End If
                        Next
                    Next
                    If bestx > -1 Then
                        If ai.game.Data.UnitObj(unid).X <> GetRealX(bestx) Or ai.game.Data.UnitObj(unid).Y <> besty + Top Then
                            Dim cord As Coordinate
                            cord.onmap = True
                            cord.x = bestx
                            cord.y = besty
                            If cord.onmap Then
                                Dim move As New AIMove
                                move.UnitAIid = ai.game.Data.UnitObj(unid).AIid
                                move.MoveTo.x = GetRealX(bestx)
                                move.MoveTo.y = besty + Top
                                ' Records the destination as gaining one unit and the origin as
                                ' losing one, which changes the stacking counts for units handled
                                ' later in this loop.
                                cords(bestx, besty) += 1
                                cords(GetMatrixX(ai.game.Data.UnitObj(unid).X), ai.game.Data.UnitObj(unid).Y - Top) -= 1

                                move.MoveTo.onmap = True
                                MoveList.AddMove(move)

                            End If
                        End If
                    End If

                End If
            End If
        Next

    End Sub


    ''' <summary>
    ''' Builds a single move for unit index unr toward the tile bestx, besty. besti selects which
    ''' MoveCostMove/MoveFromMove tables describe that unit's reach. A target of −1, or the unit's
    ''' own hex, produces an empty list.
    ''' </summary>
    Public Sub SetProtectorMove(ByVal unr As Integer, ByVal besti As Integer, ByVal bestx As Integer, ByVal besty As Integer)
        MoveList = New AIMoveList

        Dim cords(Width, Height) As Integer

        If bestx > -1 Then

            If ai.game.Data.UnitObj(unr).X <> GetRealX(bestx) Or ai.game.Data.UnitObj(unr).Y <> besty + Top Then

                Dim cord As Coordinate
                cord.onmap = True
                cord.x = bestx
                cord.y = besty
                Dim counter As Integer = 0
                ' The walk steps back along predecessors until it reaches a tile within the unit's
                ' lowest AP. It also stops after 99 steps or if the coordinate leaves the matrix.
                While cord.onmap And cord.x > -1 And cord.y > -1 And cord.x <= Width And cord.y <= Height And counter < 99
                    counter += 1
                    If MoveCostMove(besti).Value(cord.x, cord.y) <= ai.game.HandyFunctionsObj.GetLowestAp(unr, False) Then
                        Exit While
                    Else
                        Dim previousX As Coordinate = MoveFromMove(besti).Value(cord.x, cord.y)

                        cord = previousX

                    End If
                End While
                bestx = cord.x
                besty = cord.y
                ' If the chain leaves the map before a reachable tile is found, no move is added.
                If cord.onmap Then
                    Dim move As New AIMove

                    move.UnitAIid = ai.game.Data.UnitObj(unr).AIid
                    move.MoveTo.x = GetRealX(bestx)
                    move.MoveTo.y = besty + Top
                    cords(bestx, besty) += 1
                    cords(GetMatrixX(ai.game.Data.UnitObj(unr).X), ai.game.Data.UnitObj(unr).Y - Top) -= 1
                    move.MoveTo.onmap = True
                    MoveList.AddMove(move)
                End If
            End If

        End If
    End Sub


    ''' <summary>
    ''' Gives each naval unit of the front either an attack on front.targetX/targetY or a move to
    ''' the reachable tile nearest that target. The target may first be moved to an adjacent hex
    ''' that holds units of another regime. A targetX of −1 means the front has no target, and the
    ''' list stays empty.
    ''' </summary>
    Public Sub SetNavyMove()
        MoveList = New AIMoveList
        'best value = lowest
        If front.targetX = -1 Then Exit Sub

        Dim x As Integer
        Dim y As Integer
        Dim bestvalue As Integer
        Dim bestx As Integer
        Dim besty As Integer
        Dim newDist As Integer
        Dim bestmatch As Boolean
        Dim k As Integer

        For k = 0 To front.units.counter
            Dim unid As Integer = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(k))
            If unid > -1 Then

                ' Per-unit reset: the lowest distance wins, so the start is a high sentinel, and
                ' bestx = −1 means no tile yet.
                bestvalue = 99999 : bestx = -1

                Dim foundMove As Boolean = False
                ' Retargeting is considered only when the target hex has no regime and is either
                ' empty or topped by a unit of the side whose turn it is.
                If ai.map.HexObj(front.targetX, front.targetY).Regime = -1 Then
                    Dim go As Boolean = True
                    If ai.map.HexObj(front.targetX, front.targetY).UnitCounter > -1 Then
                        If ai.game.Data.UnitObj(ai.map.HexObj(front.targetX, front.targetY).UnitList(0)).Regime = ai.game.Data.Turn Then go = False
                    Else
                        go = False
                    End If
                    If go = False Then
                        Dim r As Integer
                        Dim cord As Coordinate
                        ' HexNeighbour is called with sides 1–6. The loop does not exit on a hit,
                        ' so the last qualifying neighbour becomes the new target for this and all
                        ' later units.
                        For r = 1 To 6
                            cord = ai.game.HandyFunctionsObj.HexNeighbour(front.targetX, front.targetY, 0, r)
                            If cord.onmap And cord.x <= Width And cord.y <= Height Then
                                If ai.map.HexObj(cord.x, cord.y).UnitCounter > -1 Then
                                    If ai.game.Data.UnitObj(ai.map.HexObj(cord.x, cord.y).UnitList(0)).Regime <> ai.game.Data.Turn Then
                                        front.targetX = cord.x
                                        front.targetY = cord.y
                                        ' The current unit's DidMove is cleared when a new target
                                        ' is taken, so it passes the check below.
                                        ai.game.Data.UnitObj(unid).DidMove = False
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If


                If ai.game.Data.UnitObj(unid).DidMove = False Then
                    Dim nr As Integer
                    For nr = 0 To 5
                        ' The first of the six attack-approach tables that reaches the target
                        ' within the unit's lowest AP is used, and the loop exits after it.
                        If MoveCostAttack(k, nr).Value(front.targetX, front.targetY) <= ai.game.HandyFunctionsObj.GetLowestAp(unid, False) Then
                            Dim move As New AIMove
                            move.UnitAIid = ai.game.Data.UnitObj(unid).AIid
                            ' The attack coordinate is set only when the target hex holds a naval
                            ' unit; otherwise the move carries no attack.
                            If ai.game.HandyFunctionsObj.HasHexNavyUnit(front.targetX, front.targetY) = True Then
                                move.AttackOn.x = front.targetX
                                move.AttackOn.y = front.targetY
                                move.AttackOn.onmap = True
                            Else
                                move.AttackOn.onmap = False
                            End If
                            MoveList.AddMove(move)
                            ' MoveTo is the hex the attack approach comes from, taken from the
                            ' matching MoveFromAttack table.
                            Dim cord As Coordinate = MoveFromAttack(k, nr).Value(front.targetX, front.targetY)
                            If cord.onmap Then
                                move.MoveTo.x = cord.x
                                move.MoveTo.y = cord.y
                                move.MoveTo.onmap = True
                            End If
                            foundMove = True
                            Exit For
                        End If
                    Next

                    ' With no attack possible, the unit moves to the reachable tile with the
                    ' smallest hex Distance to the target.
                    If foundMove = False Then
                        For x = 0 To Width
                            For y = 0 To Height
                                If MoveCostMove(k).Value(x, y) <= ai.game.HandyFunctionsObj.GetLowestAp(unid, False) Then
                                    newDist = ai.game.HandyFunctionsObj.Distance(GetRealX(x), y + Top, 0, front.targetX, front.targetY, 0, 99)
                                    bestmatch = True
                                    ' Tiles whose top unit belongs to another regime are excluded
                                    ' as destinations.
                                    If map.HexObj(GetRealX(x), y + Top).UnitCounter > -1 Then
                                        If ai.game.Data.UnitObj(map.HexObj(GetRealX(x), y + Top).UnitList(0)).Regime <> ai.game.Data.Turn Then bestmatch = False
                                    End If
                                    If bestmatch = True Then
                                        If newDist < bestvalue Then
                                            bestvalue = newDist
                                            bestx = x
                                            besty = y
                                        End If
                                    End If
                                End If
                            Next
                        Next
                        If bestx > -1 Then
                            ' No move is produced when the nearest tile is the unit's own hex.
                            If ai.game.Data.UnitObj(unid).X <> GetRealX(bestx) Or ai.game.Data.UnitObj(unid).Y <> besty + Top Then
                                Dim cord As Coordinate
                                cord.onmap = True
                                cord.x = bestx
                                cord.y = besty
                                If cord.onmap Then
                                    Dim move As New AIMove
                                    move.UnitAIid = ai.game.Data.UnitObj(unid).AIid
                                    move.MoveTo.x = GetRealX(bestx)
                                    move.MoveTo.y = besty + Top
                                    move.MoveTo.onmap = True
                                    MoveList.AddMove(move)
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next

    End Sub


End Class
